-- Schema of the RKV configuration database (SQLite). RKVConfigDb opens the file named by
-- RKVConfig_MdbFullFileName, by default RKVConfig.mdb beside the plug-in. Make it with
--   sqlite3 RKVConfig.mdb < RKVConfig.sql
-- then add the rows of your configuration (add functions, trades, attribute translations).

-- Configuration: the add functions (RKVAddFuncItem). getAddFuncItems(200) reads the rows with
-- FUNC_TYPE 200 in ID order; the first row of a FUNC_ID wins.
CREATE TABLE T_RKV_ADDFUNC (
    ID                INTEGER PRIMARY KEY AUTOINCREMENT,
    FUNC_TYPE         INTEGER NOT NULL DEFAULT 200,
    FUNC_ID           INTEGER NOT NULL,
    FUNC_BEZ          TEXT NOT NULL DEFAULT '',
    FUNC_INTERNAL     TEXT NOT NULL DEFAULT '',
    CONFIG_ID         INTEGER NOT NULL DEFAULT 0,
    GEWERK_BASE_ID    INTEGER NOT NULL DEFAULT 0,
    GEWERK_DEST_ID    INTEGER NOT NULL DEFAULT 0,
    FUNC_REPLACE_ATT  TEXT NOT NULL DEFAULT '',
    DESTINATION_BLOCK TEXT NOT NULL DEFAULT '',
    DESTINATION_LAYER TEXT NOT NULL DEFAULT ''
);

-- Configuration: the trades (Gewerke) of a configuration (RKVGewerkItem), read by
-- getGewerkItems(ConfigID). Layer lists are ";"-separated Like patterns. GEOM_TYPE: 1 point,
-- 2 line, 3 area. An ID_VAR starting with "@@" is looked up through GetRkvIdFromDB.
CREATE TABLE T_RKV_GEWERK (
    ID                    INTEGER PRIMARY KEY AUTOINCREMENT,
    CONFIG_ID             INTEGER NOT NULL,
    GEWERK_ID             INTEGER NOT NULL,
    GEWERK_UNTERGRUPPE    TEXT NOT NULL DEFAULT '',
    GEWERK_TYPE           INTEGER NOT NULL DEFAULT 0,
    GEWERK_TYPE_IS_ROOM   INTEGER NOT NULL DEFAULT 0,
    CHECK_GEOMETRY_TYPE   INTEGER NOT NULL DEFAULT 0,
    RESULT_LAYER          TEXT NOT NULL DEFAULT '',
    IMPORT_GEOM_LAYERS    TEXT NOT NULL DEFAULT '',
    IMPORT_LABEL_LAYERS   TEXT NOT NULL DEFAULT '',
    IMPORT_ID_VAR         TEXT NOT NULL DEFAULT '',
    GEOM_TYPE             INTEGER NOT NULL DEFAULT 3,
    GEOM_OBJECT_NAME      TEXT NOT NULL DEFAULT '',
    LABEL_OBJECT_NAME     TEXT NOT NULL DEFAULT '',
    ID_VAR                TEXT NOT NULL DEFAULT '',
    ID_VAR_HID            TEXT NOT NULL DEFAULT '',
    ERR_HYPERLINK         TEXT NOT NULL DEFAULT ''
);

-- Configuration: attribute name translations, read by getAttTranslateStrings
-- (key: ATT_NAME in upper case, value: ATT_NAME_TRANSLATED).
CREATE TABLE T_RKV_ATT_TRANSLATE (
    ID                  INTEGER PRIMARY KEY AUTOINCREMENT,
    ATT_NAME            TEXT NOT NULL,
    ATT_NAME_TRANSLATED TEXT NOT NULL
);

-- Result items (RKVDataTableNames 0, 1, 2). A new row is an open row: END_DATE '30001231'.
-- DWG_NAME compares without case, as in Access: rows are written with the file name as it is
-- and looked up with it in upper case.
CREATE TABLE T_ITEMS_POINT (
    ID          INTEGER PRIMARY KEY AUTOINCREMENT,
    GEWERK_ID   INTEGER,
    CONFIG_ID   INTEGER,
    RKV_ID      TEXT,
    DWG_NAME    TEXT COLLATE NOCASE,
    HANDLE      TEXT,
    LAYERNAME   TEXT,
    UPDATE_DATE TEXT,
    UPDATE_TIME TEXT,
    UPDATE_USER TEXT,
    END_DATE    TEXT DEFAULT '30001231',
    AREA_X1     REAL,
    AREA_X2     REAL,
    AREA_Y1     REAL,
    AREA_Y2     REAL,
    ATTRIBUTES  TEXT,
    BL_NAME     TEXT,
    BL_LAYER    TEXT,
    X           REAL,
    Y           REAL,
    Z           REAL,
    ROTATE      REAL,
    SCALE_X     REAL,
    SCALE_Y     REAL,
    SCALE_Z     REAL,
    FMS_EDIT    TEXT,
    RKV_EDIT    TEXT,
    METADATA    TEXT
);

CREATE TABLE T_ITEMS_LINE (
    ID           INTEGER PRIMARY KEY AUTOINCREMENT,
    GEWERK_ID    INTEGER,
    CONFIG_ID    INTEGER,
    RKV_ID       TEXT,
    DWG_NAME     TEXT COLLATE NOCASE,
    HANDLE       TEXT,
    LAYERNAME    TEXT,
    UPDATE_DATE  TEXT,
    UPDATE_TIME  TEXT,
    UPDATE_USER  TEXT,
    END_DATE     TEXT DEFAULT '30001231',
    AREA_X1      REAL,
    AREA_X2      REAL,
    AREA_Y1      REAL,
    AREA_Y2      REAL,
    START_X      REAL,
    START_Y      REAL,
    START_Z      REAL,
    END_X        REAL,
    END_Y        REAL,
    END_Z        REAL,
    ATTRIBUTES   TEXT,
    FMS_EDIT     TEXT,
    RKV_EDIT     TEXT,
    METADATA     TEXT
);

CREATE TABLE T_ITEMS_AREA (
    ID          INTEGER PRIMARY KEY AUTOINCREMENT,
    GEWERK_ID   INTEGER,
    CONFIG_ID   INTEGER,
    RKV_ID      TEXT,
    DWG_NAME    TEXT COLLATE NOCASE,
    HANDLE      TEXT,
    LAYERNAME   TEXT,
    UPDATE_DATE TEXT,
    UPDATE_TIME TEXT,
    UPDATE_USER TEXT,
    END_DATE    TEXT DEFAULT '30001231',
    AREA_X1     REAL,
    AREA_X2     REAL,
    AREA_Y1     REAL,
    AREA_Y2     REAL,
    ATTRIBUTES  TEXT,
    AREA        REAL,
    FMS_EDIT    TEXT,
    RKV_EDIT    TEXT,
    METADATA    TEXT
);

-- Drawing references of the items per layout (RKVDataTableNames 4).
CREATE TABLE T_ITEMS_DRAWING_REF (
    ID          INTEGER PRIMARY KEY AUTOINCREMENT,
    ITEM_ID     INTEGER NOT NULL,
    HID         TEXT,
    GEWERK_ID   INTEGER NOT NULL,
    CONFIG_ID   INTEGER NOT NULL,
    RKV_ID      TEXT,
    DWG_NAME    TEXT NOT NULL COLLATE NOCASE,
    DWF_NAME    TEXT NOT NULL,
    HANDLE      TEXT,
    END_DATE    TEXT DEFAULT '30001231',
    UPDATE_DATE TEXT,
    UPDATE_TIME TEXT,
    UPDATE_USER TEXT,
    LAYOUT      TEXT,
    LAYOUT_QUAL INTEGER NOT NULL,
    OBJTYPE     TEXT
);

-- Geometry of the items (RKVDataTableNames 5). ID is the item's ID; GEOM_TYPE 'P', 'L' or 'A'.
CREATE TABLE T_ITEMS_GEOM (
    ID        INTEGER NOT NULL,
    GEOM_TYPE TEXT NOT NULL,
    GEOM      BLOB,
    GEOMANN   BLOB,
    RKV_ID    TEXT,
    DWG_NAME  TEXT
);

-- One row per import run (saveLog).
CREATE TABLE T_UEBERNAHME_LOG (
    ID            INTEGER PRIMARY KEY AUTOINCREMENT,
    UEB_DATE      TEXT,
    UEB_TIME      TEXT,
    DWG_NAME      TEXT,
    USERNAME      TEXT,
    COMPUTERNAME  TEXT,
    RKVVIEWEXPORT INTEGER,
    DBEXPORT      INTEGER,
    CONFIG_IDS    TEXT,
    CONFIG_NAMES  TEXT,
    RKVOBJECTS    INTEGER,
    ERROR_COUNT   INTEGER,
    ERROR_TEXT    TEXT,
    DWF_NAME      TEXT,
    LAYOUT_NAME   TEXT,
    FMSANLEGEN    TEXT,
    FMSLIEGID     TEXT,
    FMSLIEGNAME   TEXT,
    FMSOBJID      TEXT,
    FMSOBJNAME    TEXT,
    FMSPLANNAMEID TEXT,
    FMSPLANNAME   TEXT,
    FMSPLANART    TEXT,
    FMSPFAD       TEXT,
    DWF_PATH      TEXT,
    FMSORGNAME    TEXT
);

-- Location (IFLOT_TPLNR) to RKV ID.
CREATE TABLE T_OEBBDW_RKVMAP (
    IFLOT_TPLNR TEXT,
    RKV_ID      TEXT
);

-- Functional locations (rooms, floors); MERKMAL_BEZ and MARKMAL are parallel "#"-separated
-- lists of characteristic names and values.
CREATE TABLE T_OEBBDW_CSV_ZPRTPRKV (
    IFLO_OBJNR  TEXT,
    IFLOT_TPLNR TEXT,
    IFLOT_PLTXT TEXT,
    EARTX       TEXT,
    ILOA_KOKRS  INTEGER,
    MERKMAL_BEZ TEXT,
    MARKMAL     TEXT
);

CREATE TABLE T_OEBBDW_CSV_ZPRTPRKV_Merkmal (
    IFLO_OBJNR  TEXT,
    RAUMFLAECHE TEXT,
    BODENBELAG  TEXT
);

-- Equipment (windows, doors) and its characteristics.
CREATE TABLE T_OEBBDW_CSV_ZPREQRKV (
    EQUI_OBJNR TEXT,
    EQUI_EQUNR TEXT
);

CREATE TABLE T_OEBBDW_CSV_ZPREQRKV_MERKMAL (
    EQUI_OBJNR               TEXT,
    FENSTERBREITE            TEXT,
    FENSTERHOEHE             TEXT,
    FENSTERNUMMER            TEXT,
    TUERLICHTBREITE          TEXT,
    TUERLICHTHOEHE           TEXT,
    BRANDSCHUTZKLASSE_TUEREN TEXT,
    TUER_NR                  TEXT
);
