Imports TORTERIO.TORTERIOAcadConn
Imports BricscadApp
Imports BricscadDb
Imports Teigha
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOTools
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports System.Text.RegularExpressions


Namespace RKV
''' <summary>
''' Every member is Shared, so the class keeps no instance state. Its Shared fields act as
''' process-wide state that persists between calls and between drawings.
''' </summary>
Public Class RKVGeomLib
    ''' <summary>
    ''' Decimal separator that Dbl2Str writes. Both ',' and '.' in a formatted number are replaced
    ''' by it, so the text written into attribute strings does not depend on the current culture.
    ''' </summary>
    Private Const DbOutDecimalChar As String = "."

    ''' <summary>
    ''' The INSERT prefixes are built once, when the class is first used, from RKVDataTableNames:
    ''' index 2 for areas, 1 for lines and 0 for points. saveGeomToDB appends the column list and
    ''' the VALUES part to them, and maps the same indices back when it writes layout and geometry
    ''' rows.
    ''' </summary>
    Private Shared pSqlSaveStr_Area As String = "INSERT INTO " & RKVDataTableNames(2)
    Private Shared pSqlSaveStr_Line As String = "INSERT INTO " & RKVDataTableNames(1)
    Private Shared pSqlSaveStr_Point As String = "INSERT INTO " & RKVDataTableNames(0)

    ''' <summary>
    ''' These tables are used only in '.webdef' mode. saveGeomToDB replaces all six with new empty
    ''' tables at the start of each save, so they hold the rows of the last save only. saveLog
    ''' creates the log table only when it is missing.
    ''' </summary>
    Public Shared inMemoryTableAreas As System.Data.DataTable = Nothing
    Public Shared inMemoryTableLine As System.Data.DataTable = Nothing
    Public Shared inMemoryTablePoint As System.Data.DataTable = Nothing
    Public Shared inMemoryTableGeom As System.Data.DataTable = Nothing
    Public Shared inMemoryTableDrawingRef As System.Data.DataTable = Nothing
    Public Shared inMemoryTableUebernahme_LOG As System.Data.DataTable = Nothing
    ''' <summary>
    ''' Full xref paths already loaded in the current pass, separated by ';'. The string starts and
    ''' ends with ';', so a lookup for ';' &amp; path &amp; ';' matches whole entries only. For
    ''' example, after loading one file the string is ';X.dwg;'. Paths without a folder part would
    ''' not match a longer path that merely ends the same way.
    ''' </summary>
    Private Shared LoadedXRef_files As String = ";"
    ''' <summary>
    ''' Table whose rows IsAlreadyinDB holds in its Static cache. When an object maps to a different
    ''' table, the cache is rebuilt. Setting this field to an empty string forces the next
    ''' IsAlreadyinDB call to query again.
    ''' </summary>
    Public Shared lastTableName As String = ""

    ''' <summary>
    ''' Overload that works from a document. It forwards the document's database and its name, and
    ''' that name is recorded as the drawing name of the result.
    ''' </summary>
    Private Shared Function Ent2Label(acaddoc As Document,
                                 TrAct As Teigha.DatabaseServices.Transaction,
                                 selfilter As RKVSelectFilter,
                                 tent As Entity,
                                 ByRef ModSp As BlockTableRecord,
                                 GewerkItem As RKVGewerkItem,
                                 ConfigID As Integer,
                                 ByRef AttTransColl As Collection,
                                 ByRef RKVSettings As RKVSettings,
                                 tTol As Double,
                                 XRefMatrix As Geometry.Matrix3d) As RKVResultObj
        Return Ent2Label(acaddoc.Database, acaddoc.Name, TrAct, selfilter, tent, ModSp, GewerkItem, ConfigID, AttTransColl, RKVSettings, tTol, XRefMatrix)
    End Function


    ''' <summary>
    ''' Turns one entity into a label result. A block reference supplies its position plus an ID
    ''' taken from attributes, from the configuration database or from its block name, depending on
    ''' pLabelObjectName. A DBText supplies its text position and, for TEXTINHALT, its text string.
    ''' Any other type, and a text met under a non-text label kind, yields an error object when the
    ''' item's CheckGeometryType is set, and Nothing otherwise. Callers drop Nothing results.
    ''' </summary>
    Private Shared Function Ent2Label(db As Database,
                                      docName As String,
                                      TrAct As Teigha.DatabaseServices.Transaction,
                                      selfilter As RKVSelectFilter,
                                      tent As Entity,
                                      ByRef ModSp As BlockTableRecord,
                                      GewerkItem As RKVGewerkItem,
                                      ConfigID As Integer,
                                      ByRef AttTransColl As Collection,
                                      ByRef RKVSettings As RKVSettings,
                                      tTol As Double,
                                      XRefMatrix As Geometry.Matrix3d) As RKVResultObj


        ' The flag before XRefMatrix is True only when the entity is owned directly by the host
        ' model space. Entities from xrefs or from block definitions get False, and error markers
        ' are drawn only for True.
        Dim tresult As RKVResultLabel = New RKVResultLabel(tent.ObjectId, tent.ObjectId, GewerkItem.GewerkID, ConfigID, docName, tent.OwnerId.ToString = ModSp.ObjectId.ToString, XRefMatrix)

        ' Types are compared by their full type-name strings, so only these exact classes match. A
        ' class derived from BlockReference or DBText falls into Case Else and is handled as an
        ' undefined type.
        Select Case tent.GetType.ToString
            '---------------------------------------------------------------------------------------------------------------------
            Case GetType(BlockReference).ToString
                '---------------------------------------------------------------------------------------------------------------------
                Dim tblref As BlockReference = tent
                ' The position is set before the attribute checks. On the attribute path, however,
                ' a block without attributes turns the whole result into Nothing, so that position
                ' is then discarded.
                tresult.Pnt = tblref.Position
                ' With a pLabelObjectName other than the three block kinds tested here, a block
                ' reference still returns a label that carries only its position, with no ID and
                ' no tag string.
                If selfilter.pLabelObjectName = "BLOCK-ATTRIBUTNAME" OrElse
                    selfilter.pLabelObjectName = "ARCH_BLOCK" Then

                    If tblref.AttributeCollection IsNot Nothing Then
                        If tblref.AttributeCollection.Count > 0 Then

                            'setzen von IDVar und IDVar_HID entsprechend der Konfiguration
                            If selfilter.pIDVar.StartsWith("@@") Then
                                Dim attString As String = tresult.getAttributesSqlStr(TrAct, AttTransColl)
                                tresult.pIDResultValue = RKVConfigDb.GetRkvIdFromDB(selfilter.pIDVar.TrimStart("@@".ToCharArray), attString, GewerkItem.CfgID, "")
                            Else
                                ' Otherwise the ID and the HID come straight from the attributes
                                ' named by pIDVar and pIDVar_HID, translated through AttTransColl.
                                tresult.pIDResultValue = RKVResultObj.getTranslatedAttValue(TrAct, tblref, selfilter.pIDVar, AttTransColl)
                                tresult.pIDResultValue_HID = RKVResultObj.getTranslatedAttValue(TrAct, tblref, selfilter.pIDVar_HID, AttTransColl)
                            End If

                            ' The tag string records where the ID came from. BLOCKNAME labels and
                            ' text labels store the markers '<BLOCKNAME>' and '<TEXTINHALT>' here
                            ' instead.
                            tresult.pIDAttTagString = selfilter.pIDVar
                            tresult.getAttributes(TrAct, AttTransColl)
                        Else

                            tresult = Nothing
                        End If
                    Else

                        tresult = Nothing
                    End If
                ElseIf selfilter.pLabelObjectName = "BLOCKNAME" Then
                    ' For BLOCKNAME the block's name is the ID. No attributes are read on this
                    ' path, so the label carries no attribute list.
                    tresult.pIDResultValue = getBlockName(TrAct, tblref)
                    tresult.pIDAttTagString = "<BLOCKNAME>"
                End If
                '---------------------------------------------------------------------------------------------------------------------
            Case GetType(DBText).ToString
                '---------------------------------------------------------------------------------------------------------------------
                If selfilter.pLabelObjectName = "DBTEXT" OrElse selfilter.pLabelObjectName = "TEXTINHALT" Then
                    ' txtLabel and tresult refer to the same object. The position comes from
                    ' getTextPositionPoint rather than from the text's insertion point.
                    Dim txtLabel As RKVResultLabel = tresult
                    Dim txt As DBText = tent
                    txtLabel.Pnt = getTextPositionPoint(txt)
                    ' DBTEXT only marks the text as a label and sets no ID here. TEXTINHALT uses
                    ' the text string as the ID. Both kinds record the '<TEXTINHALT>' tag and read
                    ' the attributes.
                    If selfilter.pLabelObjectName = "TEXTINHALT" Then
                        tresult.pIDResultValue = CType(tent, DBText).TextString
                    End If
                    tresult.pIDAttTagString = "<TEXTINHALT>"
                    tresult.getAttributes(TrAct, AttTransColl)
                Else
                    ' A text met under a block label kind is reported only when geometry type
                    ' checks are on. The message shows the handle in hexadecimal, so handle 255
                    ' appears as '&hFF'.
                    If GewerkItem.CheckGeometryType Then
                        Dim tRes As RKVResultErrorObj = New RKVResultErrorObj(tent.ObjectId, GewerkItem.GewerkID, ConfigID, docName, tent.OwnerId.ToString = ModSp.ObjectId.ToString, XRefMatrix)
                        tRes.pErrString = "Undefinierter AutoCAD-Geometrietyp '" & tent.GetType.ToString & "' für Objekttyp '" &
                                                selfilter.pLabelObjectName & "' (Handle: &h" & Hex(tent.Handle.Value) & ")"
                        Return tRes
                    Else
                        Return Nothing
                    End If
                End If
                '---------------------------------------------------------------------------------------------------------------------
            Case Else
                '---------------------------------------------------------------------------------------------------------------------
                If GewerkItem.CheckGeometryType Then
                    Dim tRes As RKVResultErrorObj = New RKVResultErrorObj(tent.ObjectId, GewerkItem.GewerkID, ConfigID, docName, tent.OwnerId.ToString = ModSp.ObjectId.ToString, XRefMatrix)
                    tRes.pErrString = "Undefinierter AutoCAD-Geometrietyp '" & tent.GetType.ToString & "' für Objekttyp 'Block' (Handle: &h" & Hex(tent.Handle.Value) & ")"
                    Return tRes
                Else
                    Return Nothing
                End If
                '---------------------------------------------------------------------------------------------------------------------
        End Select
        Return tresult
    End Function

    '---------------------------------------------------------------------------------------------------------------------
    Private Shared Function SelFilter2RKVLabels(acaddoc As Document,
                                     TrAct As Teigha.DatabaseServices.Transaction,
                                     selfilter As RKVSelectFilter,
                                     ByRef ModSp As BlockTableRecord,
                                     GewerkItem As RKVGewerkItem,
                                     ConfigID As Integer,
                                     ByRef AttTransColl As Collection,
                                     ByRef RKVSettings As RKVSettings,
                                     tTol As Double) As List(Of RKVResultObj)
        '---------------------------------------------------------------------------------------------------------------------
        Dim tObjArr As ObjectId() = selfilter.getOrigLabelObjects(acaddoc)
        ' Collects labels from the host drawing only. Each entity the filter selects goes to
        ' Ent2Label with a default Matrix3d rather than a connection matrix. Nothing results are
        ' skipped, and an empty or missing selection gives an empty list, never Nothing.
        Dim RkvLabels As New List(Of RKVResultObj)
        If tObjArr IsNot Nothing AndAlso tObjArr.Length > 0 Then

            For Each tid As ObjectId In tObjArr
                Dim tent As Entity = getObjectByObjectID(TrAct, tid, OpenMode.ForRead)
                Dim rkvlabel As RKVResultObj = Ent2Label(acaddoc, TrAct, selfilter, tent, ModSp, GewerkItem, ConfigID, AttTransColl, RKVSettings, tTol, New Geometry.Matrix3d)
                If rkvlabel IsNot Nothing Then
                    RkvLabels.Add(rkvlabel)
                End If
            Next
        End If
        Return RkvLabels
    End Function

    '---------------------------------------------------------------------------------------------------------------------
    Private Shared Function Ent2Geom(acaddoc As Document,
                                     TrAct As Teigha.DatabaseServices.Transaction,
                                     selfilter As RKVSelectFilter,
                                     tent As Entity,
                                     ByRef ModSp As BlockTableRecord,
                                     GewerkItem As RKVGewerkItem,
                                     ConfigID As Integer,
                                     ByRef AttTransColl As Collection,
                                     ByRef RKVSettings As RKVSettings,
                                     tTol As Double,
                                     XRefMatrix As Geometry.Matrix3d) As List(Of RKVResultObj)
        '---------------------------------------------------------------------------------------------------------------------
        Return Ent2Geom(acaddoc.Database, acaddoc.Name, TrAct, selfilter, tent, ModSp, GewerkItem, ConfigID, AttTransColl, RKVSettings, tTol, XRefMatrix)
    End Function
    '---------------------------------------------------------------------------------------------------------------------
    Private Shared Function Ent2Geom(db As Database,
                                    docName As String,
                                     TrAct As Teigha.DatabaseServices.Transaction,
                                     selfilter As RKVSelectFilter,
                                     tent As Entity,
                                     ByRef ModSp As BlockTableRecord,
                                     GewerkItem As RKVGewerkItem,
                                     ConfigID As Integer,
                                     ByRef AttTransColl As Collection,
                                     ByRef RKVSettings As RKVSettings,
                                     tTol As Double,
                                     XRefMatrix As Geometry.Matrix3d) As List(Of RKVResultObj)
        '---------------------------------------------------------------------------------------------------------------------
        '---------------------------------------------------------------------------------------------------------------------
        Dim resLayerID As ObjectId = createLayer(TrAct, db, GewerkItem.RKVResultLayerName, 7, -1, 0, "", False, True, 0)
        ' createLayer runs against db, which for xref entities is the connection's database rather
        ' than the host's. createRkvObj then turns the entity into zero or more results, using the
        ' segment distance from the settings. The first result may be an error object.
        Dim rkvGeoms As List(Of RKVResultObj) = RKVResultObj.createRkvObj(TrAct, ModSp, tent, selfilter, resLayerID, GewerkItem.GewerkID,
                                                                          ConfigID, RKVSettings.RKVImport_Hatch2OutlineSegDist, tTol, docName, AttTransColl, XRefMatrix)
        If rkvGeoms IsNot Nothing AndAlso rkvGeoms.Count > 0 Then
            ' Only point filters (pGeomType 1) that name a label object kind get their ID filled
            ' here, and only on the first result. The cast to RKVResultPoint requires that, for
            ' type 1, the first non-error result is a point.
            If selfilter.pGeomType = 1 AndAlso selfilter.pLabelObjectName IsNot Nothing AndAlso selfilter.pLabelObjectName.Length > 0 Then
                If TypeOf rkvGeoms(0) IsNot RKVResultErrorObj Then
                    Dim ptro As RKVResultPoint = rkvGeoms(0)
                    Select Case tent.GetType.ToString
                        Case GetType(BlockReference).ToString
                            ' Unlike Ent2Label, this path reads the ID attribute named by pIDVar
                            ' directly, sets no HID and passes False to getBlockName. A text adds
                            ' its attributes even when it is not a TEXTINHALT label.
                            If selfilter.pLabelObjectName = "BLOCK-ATTRIBUTNAME" Then
                                ptro.pIDResultValue = RKVResultObj.getTranslatedAttValue(TrAct,
                                                                                         CType(tent, BlockReference),
                                                                                         selfilter.pIDVar,
                                                                                         AttTransColl)
                                ptro.getAttributes(TrAct, AttTransColl)
                            Else
                                If selfilter.pLabelObjectName = "BLOCKNAME" Then
                                    ptro.pIDResultValue = getBlockName(TrAct, CType(tent, BlockReference), False)
                                End If
                            End If
                        Case GetType(DBText).ToString
                            If selfilter.pLabelObjectName = "TEXTINHALT" Then
                                ptro.pIDResultValue = CType(tent, DBText).TextString
                            End If
                            ptro.getAttributes(TrAct, AttTransColl)
                    End Select
                End If
            End If
        End If
        Return rkvGeoms
    End Function

    '---------------------------------------------------------------------------------------------------------------------
    Private Shared Function SelFilter2RKVGeoms(acaddoc As Document,
                                              TrAct As Teigha.DatabaseServices.Transaction,
                                              selfilter As RKVSelectFilter,
                                              ByRef ModSp As BlockTableRecord,
                                              GewerkItem As RKVGewerkItem,
                                              ConfigID As Integer,
                                              ByRef AttTransColl As Collection,
                                              ByRef RKVSettings As RKVSettings,
                                              tTol As Double) As List(Of RKVResultObj)

        '---------------------------------------------------------------------------------------------------------------------
        Dim tObjArr As ObjectId() = selfilter.getOrigGeomObjects(acaddoc)
        ' Collects host geometry: the results for all selected entities are concatenated into one
        ' list that is never Nothing.
        Dim rkvGeoms As New List(Of RKVResultObj)
        If tObjArr IsNot Nothing AndAlso tObjArr.Length > 0 Then

            For Each tid As ObjectId In tObjArr
                Dim tent As Entity = getObjectByObjectID(TrAct, tid, OpenMode.ForRead)
                Dim rkvGeomsEnt As List(Of RKVResultObj) =
                    Ent2Geom(acaddoc, TrAct, selfilter, tent, ModSp, GewerkItem, ConfigID, AttTransColl, RKVSettings, tTol, New Geometry.Matrix3d)
                rkvGeoms.AddRange(rkvGeomsEnt)
            Next

            If rkvGeoms IsNot Nothing AndAlso rkvGeoms.Count > 1 Then
                ' The size sort runs only for two or more results and covers host geometry only.
                ' Xref results that createRKVResultObjects appends later keep the order in which
                ' they were loaded, after all host results.
                rkvGeoms.Sort(New RkvObjectSizeComparer)
            End If
        End If

        Return rkvGeoms
    End Function

    '---------------------------------------------------------------------------------------------------------------------
    Private Shared Function SelFilterXRef2RKVGeoms(acaddoc As Document,
                                               TrAct As Teigha.DatabaseServices.Transaction,
                                               selfilter As RKVSelectFilter,
                                               ByRef ModSp As BlockTableRecord,
                                               GewerkItem As RKVGewerkItem,
                                               ConfigID As Integer,
                                               ByRef AttTransColl As Collection,
                                               ByRef RKVSettings As RKVSettings,
                                               tTol As Double) As List(Of RKVResultObj)
        '---------------------------------------------------------------------------------------------------------------------
        Dim rkvGeoms As New List(Of RKVResultObj)
        ' The list is reset for each geometry and label pass, so nested files are read again on every call.
        LoadedXRef_files = ";"
        ' Only top-level inserts in the host model space are scanned. Nested xrefs are reached
        ' through LoadFromFile's recursion, which is switched off for overlay references by
        ' passing Not IsFromOverlayReference as the recursive flag.
        For Each tid As ObjectId In ModSp
            '---------------------------------------------------------------------------------------------------------------------
            Dim tent As Entity = TrAct.GetObject(tid, Teigha.DatabaseServices.OpenMode.ForRead)
            If TypeOf (tent) Is BlockReference Then
                Dim TBlkRef = CType(tent, BlockReference)
                Dim TBtr As BlockTableRecord = TrAct.GetObject(TBlkRef.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForRead)
                ' Xref blocks whose PathName is empty are skipped without a message.
                If TBtr.IsFromExternalReference AndAlso TBtr.PathName.Length > 0 Then
                    Dim xrefPath As String = TBtr.PathName
                    ' The path is resolved in up to three steps: the stored path as it is, then
                    ' the host drawing's folder joined with it, then that folder joined with the
                    ' path after removing '.\'. If none of these exists, LoadFromFile logs the
                    ' missing file and returns Nothing, and this insert adds no results.
                    If System.IO.File.Exists(xrefPath) = False Then
                        Dim testPath As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(acaddoc.Name), xrefPath)
                        If System.IO.File.Exists(testPath) = True Then xrefPath = testPath
                    End If

                    If System.IO.File.Exists(xrefPath) = False Then
                        xrefPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(acaddoc.Name) & "\", xrefPath.Replace(".\", ""))
                    End If
                    ' The connection is registered under the path and the insert's handle before
                    ' loading. LoadFromFile files its results under the same pair, and the loop
                    ' below looks the connection up again with those keys.
                    RKVConfigDb.AddToXrefDbs(xrefPath, TBlkRef.Handle.Value.ToString, TBlkRef.BlockTransform)
                    acaddoc.Editor.WriteMessage("Lade aus XRef: " & xrefPath)
                    ' The geometry layer list (ImportGeomLayerNames) selects what is taken from
                    ' the xref. The connection registered just above is passed in, so LoadFromFile
                    ' does not register one of its own. These outermost calls pass True as
                    ' isFirstLevel.
                    Dim tXRefEntsDict As Dictionary(Of String, Dictionary(Of String, DBObjectCollection)) = LoadFromFile(TrAct, acaddoc, xrefPath, GewerkItem.ImportGeomLayerNames, TBlkRef.BlockTransform, Not TBtr.IsFromOverlayReference, RKVConfigDb.GetXrefConnection(xrefPath, TBlkRef.Handle.Value.ToString), TBlkRef, True)

                    ' The result nests three levels: file name, then insert-handle key, then
                    ' entities. The two keys together identify the XrefConnection whose database
                    ' owns each entity.
                    If tXRefEntsDict IsNot Nothing AndAlso tXRefEntsDict.Count > 0 Then
                        For Each keyWithItemXRef As KeyValuePair(Of String, Dictionary(Of String, DBObjectCollection)) In tXRefEntsDict
                            For Each keyWithItemDwg As KeyValuePair(Of String, DBObjectCollection) In keyWithItemXRef.Value
                                For Each item As Entity In keyWithItemDwg.Value
                                    Dim xrefConnItem As RKVConfigDb.XrefConnection = RKVConfigDb.GetXrefConnection(keyWithItemXRef.Key, keyWithItemDwg.Key)
                                    ' The entity belongs to the xref database and is moved into
                                    ' host coordinates only for the Ent2Geom call; the inverse
                                    ' after it puts it back. Both calls must stay paired, because the
                                    ' same entity objects are transformed again in later passes
                                    ' and would otherwise stay displaced.
                                    item.TransformBy(xrefConnItem.Matrix)
                                    ' Ent2Geom reads through the xref connection's database and
                                    ' transaction, but uses the host model space and the host
                                    ' document name. The connection matrix is passed as the xref
                                    ' matrix of the result.
                                    Dim RkvXRefGeoms As List(Of RKVResultObj) = Ent2Geom(xrefConnItem.Database, acaddoc.Name, xrefConnItem.TrAct, selfilter, item, ModSp, GewerkItem, ConfigID, AttTransColl, RKVSettings, tTol, xrefConnItem.Matrix)
                                    ' Each result is tagged with the file key and the handle key.
                                    ' createRKVResultObjects, checkRKVResultObjects and
                                    ' saveGeomToDB later find the xref transaction through
                                    ' RKVConfigDb.GetXrefTrAct using these tags.
                                    For Each rkvObj As RKVResultObj In RkvXRefGeoms
                                        rkvObj.XRefDwgName = keyWithItemXRef.Key
                                        rkvObj.XRefHandle = keyWithItemDwg.Key
                                        rkvGeoms.Add(rkvObj)
                                    Next
                                    item.TransformBy(xrefConnItem.Matrix.Inverse)
                                Next
                            Next
                        Next
                    End If
                End If
            End If
        Next
        Return rkvGeoms
    End Function

    '---------------------------------------------------------------------------------------------------------------------
    Private Shared Function SelFilterXRef2RKVLabels(acaddoc As Document,
                                           TrAct As Teigha.DatabaseServices.Transaction,
                                           selfilter As RKVSelectFilter,
                                           ByRef ModSp As BlockTableRecord,
                                           GewerkItem As RKVGewerkItem,
                                           ConfigID As Integer,
                                           ByRef AttTransColl As Collection,
                                           ByRef RKVSettings As RKVSettings,
                                           tTol As Double) As List(Of RKVResultObj)

        '---------------------------------------------------------------------------------------------------------------------
        Dim rkvLabels As New List(Of RKVResultObj)
        LoadedXRef_files = ";"
        For Each tid As ObjectId In ModSp
            '---------------------------------------------------------------------------------------------------------------------
            Dim tent As Entity = TrAct.GetObject(tid, Teigha.DatabaseServices.OpenMode.ForRead)
            If TypeOf (tent) Is BlockReference Then
                Dim TBlkRef = CType(tent, BlockReference)
                Dim TBtr As BlockTableRecord = TrAct.GetObject(TBlkRef.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForRead)
                If TBtr.IsFromExternalReference AndAlso TBtr.PathName.Length > 0 Then
                    Dim xrefPath As String = TBtr.PathName
                    ' Path resolution here is shorter than in the geometry pass. A missing stored
                    ' path is joined once with the host drawing's folder, without the '.\'
                    ' fallback, and no progress message is written.
                    If System.IO.File.Exists(xrefPath) = False Then xrefPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(acaddoc.Name), xrefPath)
                    RKVConfigDb.AddToXrefDbs(xrefPath, TBlkRef.Handle.Value.ToString, TBlkRef.BlockTransform)
                    ' Label layers (ImportLabelLayerNames) are read here instead of geometry
                    ' layers. The rest of the traversal matches the geometry pass, so each xref
                    ' file is loaded a second time in this pass.
                    Dim tXRefEntsDict As Dictionary(Of String, Dictionary(Of String, DBObjectCollection)) = LoadFromFile(TrAct, acaddoc, xrefPath, GewerkItem.ImportLabelLayerNames, TBlkRef.BlockTransform, Not TBtr.IsFromOverlayReference, RKVConfigDb.GetXrefConnection(xrefPath, TBlkRef.Handle.Value.ToString), TBlkRef, True)

                    If tXRefEntsDict IsNot Nothing AndAlso tXRefEntsDict.Count > 0 Then
                        For Each keyWithItemXRef As KeyValuePair(Of String, Dictionary(Of String, DBObjectCollection)) In tXRefEntsDict
                            For Each keyWithItemDwg As KeyValuePair(Of String, DBObjectCollection) In keyWithItemXRef.Value
                                For Each item As Entity In keyWithItemDwg.Value
                                    Dim xrefConnItem As RKVConfigDb.XrefConnection = RKVConfigDb.GetXrefConnection(keyWithItemXRef.Key, keyWithItemDwg.Key)
                                    ' This is the same paired transform as in
                                    ' SelFilterXRef2RKVGeoms: into host coordinates for Ent2Label,
                                    ' and back again after it.
                                    item.TransformBy(xrefConnItem.Matrix)
                                    Dim RkvXrefLabel As RKVResultObj = Ent2Label(xrefConnItem.Database, acaddoc.Name, xrefConnItem.TrAct, selfilter, item, ModSp, GewerkItem, ConfigID, AttTransColl, RKVSettings, tTol, xrefConnItem.Matrix)
                                    ' Labels that Ent2Label rejects are dropped, but the inverse
                                    ' transform below still runs for them, so the entity is
                                    ' restored either way.
                                    If RkvXrefLabel IsNot Nothing Then
                                        RkvXrefLabel.XRefDwgName = keyWithItemXRef.Key
                                        RkvXrefLabel.XRefHandle = keyWithItemDwg.Key
                                        rkvLabels.Add(RkvXrefLabel)
                                    End If
                                    item.TransformBy(xrefConnItem.Matrix.Inverse)
                                Next
                            Next
                        Next
                    End If
                End If
            End If
        Next
        Return rkvLabels
    End Function
    '---------------------------------------------------------------------------------------------------------------------
    Private Shared Function CheckIfLayerisInList(Layers As String, Layername As String) As Boolean
        '---------------------------------------------------------------------------------------------------------------------
        Dim result As Boolean = False
        ' Each ';'-separated entry is matched against the layer name with VB's Like operator,
        ' after upper-casing both, so entries may use '*', '?', '#' and bracket lists. Empty
        ' entries, such as those produced by the ';' padding, are skipped. For example, 'WAND_*'
        ' matches 'wand_aussen'. An empty list returns False.
        Dim LayerList As String() = Layers.Split(";".ToCharArray)
        For Each Layer As String In LayerList

            If (Layer <> String.Empty) Then
                If (Layername.ToUpper Like Layer.ToUpper) Then
                    result = True
                    Exit For
                End If
            End If
        Next
        Return result
    End Function

    '---------------------------------------------------------------------------------------------------------------------
    Private Shared Function LoadFromFile(ta As Teigha.DatabaseServices.Transaction, doc As Document, filename As String, Layers As String, XRefmat As Matrix3d, recursive As Boolean, xrefConn As RKVConfigDb.XrefConnection, xrefBlockRef As BlockReference, isFirstLevel As Boolean) As Dictionary(Of String, Dictionary(Of String, DBObjectCollection))
        '---------------------------------------------------------------------------------------------------------------------

        Dim result As Dictionary(Of String, Dictionary(Of String, DBObjectCollection))
        ' Loads one xref file through its RKVConfigDb connection. It returns file name, then
        ' insert key, then the entities on the listed layers that pass the insert's clip bounds,
        ' and it recurses into nested xrefs when recursive is True. A missing file or any
        ' exception is logged and yields Nothing.
        Try
            ' The layer list is padded with ';' on both ends. The padded string is what the
            ' recursive calls receive, so the padding grows with each level, for example 'A;B'
            ' becomes ';A;B;' and then ';;A;B;;'. CheckIfLayerisInList skips the empty entries
            ' this creates.
            Layers = ";" & Layers & ";"
            If System.IO.File.Exists(filename) Then

                ' When no connection is passed, one is registered under this file and the insert's
                ' own handle. Callers that registered one already pass it in, so it is not
                ' registered twice.
                If xrefConn Is Nothing Then xrefConn = RKVConfigDb.AddToXrefDbs(filename, xrefBlockRef.Handle.Value.ToString, XRefmat)
                Dim xrefFileName As New System.IO.FileInfo(filename)
                ' This file's full path is recorded in the shared list before the recursion, so
                ' nested references back to it are not loaded again within this pass.
                LoadedXRef_files &= xrefFileName.FullName & ";"
                Dim XrefTrAct As Transaction = xrefConn.TrAct
                ' The xref model space and its entities are opened for write because matching
                ' entities are transformed in place below and then restored.
                Dim xrefMs As BlockTableRecord = getModelSpace(XrefTrAct, xrefConn.Database, OpenMode.ForWrite)
                Dim subresult As Dictionary(Of String, Dictionary(Of String, DBObjectCollection)) = Nothing
                Dim ResultList As New Dictionary(Of String, Dictionary(Of String, DBObjectCollection))
                If ResultList.ContainsKey(filename) = False Then
                    ResultList.Add(filename, New Dictionary(Of String, DBObjectCollection))
                End If
                ' The bucket for this file and insert is created up front. This lets the last loop
                ' add to it without checks, and callers always get an entry even when nothing matched.
                If ResultList(filename).ContainsKey(xrefBlockRef.Handle.Value.ToString) = False Then
                    ResultList(filename).Add(xrefBlockRef.Handle.Value.ToString, New DBObjectCollection)
                End If

                Dim hasClipBound As Boolean = False
                Dim XClipBounds As Point2dCollection = Nothing
                ' Clip bounds are read from the insert's extension dictionary, first its
                ' ACAD_FILTER entry and then a SPATIAL filter inside it. They are read through the
                ' caller's transaction ta, because the insert belongs to the calling drawing. When
                ' several filters are enabled, the last one read sets the bounds.
                If xrefBlockRef.ExtensionDictionary.IsNull = False Then
                    Dim XrefdbExtensionDictionary As Teigha.DatabaseServices.DBDictionary = ta.GetObject(xrefBlockRef.ExtensionDictionary, Teigha.DatabaseServices.OpenMode.ForRead, False, True)
                    For Each ent As Teigha.DatabaseServices.DBDictionaryEntry In XrefdbExtensionDictionary
                        If ent.ToString.Contains("ACAD_FILTER") Then
                            Dim filterDictionary As Teigha.DatabaseServices.DBDictionary = ent.Value.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)
                            For Each clipent As Teigha.DatabaseServices.DBDictionaryEntry In filterDictionary

                                If clipent.ToString.Contains("SPATIAL") Then
                                    Dim spatialFilter As Teigha.DatabaseServices.Filters.SpatialFilter = Nothing
                                    spatialFilter = clipent.Value.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)
                                    hasClipBound = spatialFilter.Definition.Enabled
                                    If hasClipBound Then
                                        XClipBounds = spatialFilter.Definition.GetPoints()
                                        ' A two-point definition gives opposite corners of a
                                        ' rectangle. It is expanded to four corners so PointInArea
                                        ' receives a closed outline. Definitions with more points
                                        ' are kept as the filter returns them, without being
                                        ' transformed.
                                        If XClipBounds.Count = 2 Then
                                            Dim p1 As Point2d = XClipBounds.Item(0)
                                            Dim p2 As Point2d = XClipBounds.Item(1)

                                            Dim leftcornerMs As New Point3d(p1.X, p1.Y, 0)
                                            Dim rightcornerMs As New Point3d(p2.X, p2.Y, 0)
                                            ' The two other corners combine the X of one point
                                            ' with the Y of the other. With p1 = (0,0) and p2 =
                                            ' (10,5), the outline becomes (0,0), (10,0), (10,5),
                                            ' (0,5).
                                            Dim rightUpperCornerMs As New Point3d(rightcornerMs.X, leftcornerMs.Y, 0)
                                            Dim leftUpperCornerMs As New Point3d(leftcornerMs.X, rightcornerMs.Y, 0)

                                            ' Each corner goes from clip space to world, then
                                            ' through the filter's original inverse block
                                            ' transform, then through the insert's current
                                            ' BlockTransform into host coordinates. These are the
                                            ' coordinates the entities reach after being moved by
                                            ' XRefmat.
                                            Dim leftcornerModelSpace As Point3d = leftcornerMs.TransformBy(spatialFilter.ClipSpaceToWorldCoordinateSystemTransform)
                                            leftcornerModelSpace = leftcornerModelSpace.TransformBy(spatialFilter.OriginalInverseBlockTransform)
                                            leftcornerMs = leftcornerModelSpace.TransformBy(xrefBlockRef.BlockTransform)

                                            Dim rightUpperCornerModelSpace As Point3d = rightUpperCornerMs.TransformBy(spatialFilter.ClipSpaceToWorldCoordinateSystemTransform)
                                            rightUpperCornerModelSpace = rightUpperCornerModelSpace.TransformBy(spatialFilter.OriginalInverseBlockTransform)
                                            rightUpperCornerMs = rightUpperCornerModelSpace.TransformBy(xrefBlockRef.BlockTransform)

                                            Dim rightcornerModelSpace As Point3d = rightcornerMs.TransformBy(spatialFilter.ClipSpaceToWorldCoordinateSystemTransform)
                                            rightcornerModelSpace = rightcornerModelSpace.TransformBy(spatialFilter.OriginalInverseBlockTransform)
                                            rightcornerMs = rightcornerModelSpace.TransformBy(xrefBlockRef.BlockTransform)

                                            Dim leftUpperCornerModelSpace As Point3d = leftUpperCornerMs.TransformBy(spatialFilter.ClipSpaceToWorldCoordinateSystemTransform)
                                            leftUpperCornerModelSpace = leftUpperCornerModelSpace.TransformBy(spatialFilter.OriginalInverseBlockTransform)
                                            leftUpperCornerMs = leftUpperCornerModelSpace.TransformBy(xrefBlockRef.BlockTransform)

                                            ' Z is dropped, so the clip test is purely
                                            ' two-dimensional.
                                            XClipBounds = New Point2dCollection(New Point2d() {
                                                                                    New Point2d(leftcornerMs.X, leftcornerMs.Y),
                                                                                    New Point2d(rightUpperCornerMs.X, rightUpperCornerMs.Y),
                                                                                    New Point2d(rightcornerMs.X, rightcornerMs.Y),
                                                                                    New Point2d(leftUpperCornerMs.X, leftUpperCornerMs.Y)
                                                                                })
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If

                ' Every xref insert inside this file is resolved, registered and, if it is not yet
                ' listed, loaded. Each one is registered with the combined matrix and with a key
                ' that joins the outer and inner insert handles.
                If recursive Then
                    ' Iterate over all objects in the modelspace.
                    For Each Objid As ObjectId In xrefMs
                        Dim TEnts As Entity = XrefTrAct.GetObject(Objid, Teigha.DatabaseServices.OpenMode.ForRead)
                        If TypeOf TEnts Is BlockReference Then
                            Dim TBlkRef = CType(TEnts, BlockReference)
                            Dim TBtr = CType(XrefTrAct.GetObject(TBlkRef.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForRead), BlockTableRecord)
                            If TBtr.IsFromExternalReference Then
                                Dim xrefPath As String = TBtr.PathName
                                ' Nested relative paths are resolved against this xref's folder,
                                ' not against the host drawing's folder.
                                If System.IO.File.Exists(xrefPath) = False Then xrefPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(filename) & "\", xrefPath)

                                Dim xrefFile As New System.IO.FileInfo(xrefPath)
                                ' The path is normalised to its full form so the check below
                                ' compares the same form that LoadFromFile records for its file. Otherwise a relative
                                ' and an absolute spelling of one file would both be loaded.
                                xrefPath = xrefFile.FullName

                                ' With this order the inner insert's transform applies first and
                                ' the outer matrix after it, so nested coordinates map straight
                                ' into host coordinates.
                                Dim xrefTransformationMatrix As Matrix3d = XRefmat * TBlkRef.BlockTransform
                                Dim xRefHandle As String = xrefBlockRef.Handle.Value.ToString & "_" & TBlkRef.Handle.Value.ToString
                                Dim xrefConnNestedConnItem As RKVConfigDb.XrefConnection = RKVConfigDb.AddToXrefDbs(xrefPath, xRefHandle, xrefTransformationMatrix)
                                ' The path list stops reference cycles: a file already listed is
                                ' not read again, so a drawing that references itself, directly or
                                ' through a chain, ends the recursion. A file inserted twice is
                                ' loaded only for its first insert, although each insert is still
                                ' registered just above.
                                If System.IO.File.Exists(xrefPath) = True AndAlso Not LoadedXRef_files.Contains(";" & xrefPath & ";") Then
                                    LoadedXRef_files &= xrefPath & ";"
                                    ' The nested call receives this file's transaction as its host
                                    ' transaction, because the nested insert and its extension
                                    ' dictionary live in this xref's database. It also receives
                                    ' False as isFirstLevel.
                                    subresult = LoadFromFile(XrefTrAct, doc, xrefPath, Layers, xrefTransformationMatrix, recursive, xrefConnNestedConnItem, TBlkRef, False)
                                    ' The merge creates buckets for each nested file under the
                                    ' composite key, clip-tests each entity against this level's
                                    ' bounds and files it by the rules below. An exception while
                                    ' merging one file is swallowed, so the other files still
                                    ' merge.
                                    If subresult IsNot Nothing AndAlso subresult.Count > 0 Then
                                        For Each xrefkeyWithItemXRef As KeyValuePair(Of String, Dictionary(Of String, DBObjectCollection)) In subresult
                                            Try
                                                If ResultList.ContainsKey(xrefkeyWithItemXRef.Key) = False Then
                                                    ResultList.Add(xrefkeyWithItemXRef.Key, New Dictionary(Of String, DBObjectCollection))
                                                End If
                                                If ResultList(xrefkeyWithItemXRef.Key).ContainsKey(xRefHandle) = False Then
                                                    ResultList(xrefkeyWithItemXRef.Key).Add(xRefHandle, New DBObjectCollection)
                                                End If
                                                For Each keyWithItemDwg As KeyValuePair(Of String, DBObjectCollection) In xrefkeyWithItemXRef.Value
                                                    For Each item As Entity In keyWithItemDwg.Value
                                                        ' The nested result arrives in its own file's
                                                        ' coordinates. It is moved with the combined matrix
                                                        ' for this level's clip test and moved back after it.
                                                        item.TransformBy(xrefTransformationMatrix)
                                                        ' Each enclosing level tests again against its own
                                                        ' clip, so an entity from a deep xref must pass
                                                        ' every clip on its way up. Entity types that
                                                        ' CheckClip does not handle never pass.
                                                        If (CheckClip(item, XClipBounds)) Then
                                                            If ResultList.ContainsKey(xrefkeyWithItemXRef.Key) Then
                                                                ' A nested LoadFromFile call files its entities
                                                                ' under the inner insert's handle alone, for example
                                                                ' "5678". The connection for that file, however, was
                                                                ' registered above under "1234_5678". When this
                                                                ' level has no bucket for the inner handle, the
                                                                ' items are filed under the composite key instead,
                                                                ' so the lookup by file and handle in the callers finds the
                                                                ' registered connection. Contains is a plain
                                                                ' substring test.
                                                                If ResultList(xrefkeyWithItemXRef.Key).ContainsKey(keyWithItemDwg.Key) Then
                                                                    ResultList(xrefkeyWithItemXRef.Key)(keyWithItemDwg.Key).Add(item)
                                                                Else
                                                                    If xRefHandle.Contains(keyWithItemDwg.Key) Then
                                                                        ResultList(xrefkeyWithItemXRef.Key)(xRefHandle).Add(item)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                        item.TransformBy(xrefTransformationMatrix.Inverse)
                                                    Next
                                                Next
                                            Catch ex As Exception

                                            End Try
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                ' Final pass over this file's own model space. Entities are opened without erased
                ' objects but with forceOpenOnLockedLayer set, so entities on locked layers are
                ' included as well.
                For Each Objid As ObjectId In xrefMs
                    Dim TEnts As Entity = XrefTrAct.GetObject(Objid, OpenMode.ForWrite, False, True)
                    ' Block references are tested like any other entity here, so an xref insert on
                    ' a listed layer is returned as an entity in addition to being recursed into.
                    If CheckIfLayerisInList(Layers, TEnts.Layer) Then
                        TEnts.TransformBy(XRefmat)
                        If (CheckClip(TEnts, XClipBounds)) Then
                            ' Entities are stored in their own xref coordinates, because the
                            ' transform is undone after the test. Every consumer must therefore apply the
                            ' connection matrix itself, as SelFilterXRef2RKVGeoms does.
                            ResultList(filename).Item(xrefBlockRef.Handle.Value.ToString).Add(TEnts)
                        End If
                        TEnts.TransformBy(XRefmat.Inverse)
                    End If
                Next

                result = ResultList

            Else
                ' A missing file is logged and yields Nothing. The xref passes check the result
                ' before use, so that insert simply contributes nothing.
                MessageAdd("XRef nicht gefunden(" & filename & ")", "LoadFromFile", Nothing, MsgTypes.Error)
                result = Nothing
            End If

        Catch ex As Exception
            MessageAdd("Fehler beim importieren aus xRef(" & filename & ")", "LoadFromFile", ex, MsgTypes.Error)
            result = Nothing
        End Try
        Return result

    End Function

    ''' <summary>
    ''' Variant of LoadFromFile that keeps only block references on the listed layers that carry an
    ''' attribute named Attributename, and that clears the shared loaded-file list first. Nested
    ''' xrefs are loaded through LoadFromFile and are filtered by layer only. It returns Nothing on
    ''' a missing file or on any exception.
    ''' </summary>
    Public Shared Function LoadBlockswithAttFromFile(ta As Teigha.DatabaseServices.Transaction, doc As Document, filename As String, Layers As String, Attributename As String, XRefmat As Matrix3d, recursive As Boolean, xrefConn As RKVConfigDb.XrefConnection, xrefBlockRef As BlockReference) As Dictionary(Of String, Dictionary(Of String, DBObjectCollection))

        Dim result As Dictionary(Of String, Dictionary(Of String, DBObjectCollection))
        Try
            ' The list is reset for each call, as for each geometry and label pass, so nested files are read
            ' again on every call.
            LoadedXRef_files = ";"
            Layers = ";" & Layers & ";"
            If System.IO.File.Exists(filename) Then
                If xrefConn Is Nothing Then xrefConn = RKVConfigDb.AddToXrefDbs(filename, xrefBlockRef.Handle.Value.ToString, XRefmat)
                Dim XrefTrAct As Transaction = xrefConn.TrAct
                Dim xrefMs As BlockTableRecord = getModelSpace(XrefTrAct, xrefConn.Database, OpenMode.ForWrite)
                Dim subresult As Dictionary(Of String, Dictionary(Of String, DBObjectCollection)) = Nothing
                Dim ResultList As New Dictionary(Of String, Dictionary(Of String, DBObjectCollection))
                If ResultList.ContainsKey(filename) = False Then
                    ResultList.Add(filename, New Dictionary(Of String, DBObjectCollection))
                End If
                If ResultList(filename).ContainsKey(xrefBlockRef.Handle.Value.ToString) = False Then
                    ResultList(filename).Add(xrefBlockRef.Handle.Value.ToString, New DBObjectCollection)
                End If

                Dim hasClipBound As Boolean = False
                Dim XClipBounds As Point2dCollection = Nothing

                ' Clip bounds are handled as in LoadFromFile: an enabled two-point definition
                ' becomes four corners in host coordinates.
                If xrefBlockRef.ExtensionDictionary.IsNull = False Then
                    Dim XrefdbExtensionDictionary As Teigha.DatabaseServices.DBDictionary = ta.GetObject(xrefBlockRef.ExtensionDictionary, Teigha.DatabaseServices.OpenMode.ForRead, False, True)
                    For Each ent As Teigha.DatabaseServices.DBDictionaryEntry In XrefdbExtensionDictionary
                        If ent.ToString.Contains("ACAD_FILTER") Then
                            Dim filterDictionary As Teigha.DatabaseServices.DBDictionary = ent.Value.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)
                            For Each clipent As Teigha.DatabaseServices.DBDictionaryEntry In filterDictionary

                                If clipent.ToString.Contains("SPATIAL") Then
                                    Dim spatialFilter As Teigha.DatabaseServices.Filters.SpatialFilter = Nothing

                                    spatialFilter = clipent.Value.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)

                                    hasClipBound = spatialFilter.Definition.Enabled
                                    If hasClipBound Then
                                        XClipBounds = spatialFilter.Definition.GetPoints()
                                        If XClipBounds.Count = 2 Then
                                            Dim p1 As Point2d = XClipBounds.Item(0)
                                            Dim p2 As Point2d = XClipBounds.Item(1)

                                            Dim leftcornerMs As New Point3d(p1.X, p1.Y, 0)
                                            Dim rightcornerMs As New Point3d(p2.X, p2.Y, 0)
                                            Dim rightUpperCornerMs As New Point3d(rightcornerMs.X, leftcornerMs.Y, 0)
                                            Dim leftUpperCornerMs As New Point3d(leftcornerMs.X, rightcornerMs.Y, 0)

                                            Dim leftcornerModelSpace As Point3d = leftcornerMs.TransformBy(spatialFilter.ClipSpaceToWorldCoordinateSystemTransform)
                                            leftcornerModelSpace = leftcornerModelSpace.TransformBy(spatialFilter.OriginalInverseBlockTransform)
                                            leftcornerMs = leftcornerModelSpace.TransformBy(xrefBlockRef.BlockTransform)

                                            Dim rightUpperCornerModelSpace As Point3d = rightUpperCornerMs.TransformBy(spatialFilter.ClipSpaceToWorldCoordinateSystemTransform)
                                            rightUpperCornerModelSpace = rightUpperCornerModelSpace.TransformBy(spatialFilter.OriginalInverseBlockTransform)
                                            rightUpperCornerMs = rightUpperCornerModelSpace.TransformBy(xrefBlockRef.BlockTransform)

                                            Dim rightcornerModelSpace As Point3d = rightcornerMs.TransformBy(spatialFilter.ClipSpaceToWorldCoordinateSystemTransform)
                                            rightcornerModelSpace = rightcornerModelSpace.TransformBy(spatialFilter.OriginalInverseBlockTransform)
                                            rightcornerMs = rightcornerModelSpace.TransformBy(xrefBlockRef.BlockTransform)

                                            Dim leftUpperCornerModelSpace As Point3d = leftUpperCornerMs.TransformBy(spatialFilter.ClipSpaceToWorldCoordinateSystemTransform)
                                            leftUpperCornerModelSpace = leftUpperCornerModelSpace.TransformBy(spatialFilter.OriginalInverseBlockTransform)
                                            leftUpperCornerMs = leftUpperCornerModelSpace.TransformBy(xrefBlockRef.BlockTransform)

                                            XClipBounds = New Point2dCollection(New Point2d() {
                                                                                    New Point2d(leftcornerMs.X, leftcornerMs.Y),
                                                                                    New Point2d(rightUpperCornerMs.X, rightUpperCornerMs.Y),
                                                                                    New Point2d(rightcornerMs.X, rightcornerMs.Y),
                                                                                    New Point2d(leftUpperCornerMs.X, leftUpperCornerMs.Y)
                                                                                })
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
                If recursive Then
                    For Each Objid As ObjectId In xrefMs
                        Dim TEnts As Entity = XrefTrAct.GetObject(Objid, Teigha.DatabaseServices.OpenMode.ForRead)
                        If TypeOf TEnts Is BlockReference Then
                            Dim TBlkRef = CType(TEnts, BlockReference)
                            Dim TBtr = CType(XrefTrAct.GetObject(TBlkRef.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForRead), BlockTableRecord)
                            If TBtr.IsFromExternalReference Then
                                Dim xrefPath As String = TBtr.PathName
                                If System.IO.File.Exists(xrefPath) = False Then
                                    ' Unlike LoadFromFile, the nested paths at this first level
                                    ' are resolved against the host document's folder, not against
                                    ' the xref's own folder.
                                    xrefPath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(doc.Name) & "\", xrefPath)
                                End If

                                Dim xrefTransformationMatrix As Matrix3d = XRefmat * TBlkRef.BlockTransform
                                Dim xRefHandle As String = xrefBlockRef.Handle.Value.ToString & "_" & TBlkRef.Handle.Value.ToString
                                Dim XrefConnItem As RKVConfigDb.XrefConnection = RKVConfigDb.AddToXrefDbs(xrefPath, xRefHandle, xrefTransformationMatrix)
                                If System.IO.File.Exists(xrefPath) = True AndAlso Not LoadedXRef_files.Contains(";" & xrefPath & ";") Then
                                    LoadedXRef_files &= xrefPath & ";"
                                    ' Nested files are read with LoadFromFile, so their entities
                                    ' are filtered by layer only, not by the attribute test
                                    ' below.
                                    subresult = LoadFromFile(XrefTrAct, doc, xrefPath, Layers, xrefTransformationMatrix, recursive, XrefConnItem, TBlkRef, True)
                                    If subresult IsNot Nothing AndAlso subresult.Count > 0 Then
                                        For Each keyWithItemXRef As KeyValuePair(Of String, Dictionary(Of String, DBObjectCollection)) In subresult
                                            Try
                                                If ResultList.ContainsKey(keyWithItemXRef.Key) = False Then
                                                    ResultList.Add(keyWithItemXRef.Key, New Dictionary(Of String, DBObjectCollection))
                                                End If
                                                If ResultList(keyWithItemXRef.Key).ContainsKey(xRefHandle) = False Then
                                                    ResultList(keyWithItemXRef.Key).Add(xRefHandle, New DBObjectCollection)
                                                End If
                                                For Each keyWithItemDwg As KeyValuePair(Of String, DBObjectCollection) In keyWithItemXRef.Value
                                                    For Each item As Entity In keyWithItemDwg.Value
                                                        item.TransformBy(xrefTransformationMatrix)
                                                        If (CheckClip(item, XClipBounds)) Then
                                                            If ResultList.ContainsKey(keyWithItemXRef.Key) Then
                                                                If ResultList(keyWithItemXRef.Key).ContainsKey(keyWithItemDwg.Key) Then
                                                                    ResultList(keyWithItemXRef.Key)(keyWithItemDwg.Key).Add(item)
                                                                Else
                                                                    If xRefHandle.Contains(keyWithItemDwg.Key) Then
                                                                        ResultList(keyWithItemXRef.Key)(xRefHandle).Add(item)
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                        item.TransformBy(xrefTransformationMatrix.Inverse)
                                                    Next
                                                Next
                                            Catch ex As Exception

                                            End Try
                                        Next
                                    End If
                                End If
                            End If
                        End If

                    Next
                End If
                For Each Objid As ObjectId In xrefMs
                    Dim TEnts As Entity = XrefTrAct.GetObject(Objid, OpenMode.ForWrite, False, True)
                    ' The block-reference test comes first, and AndAlso stops at the first failing
                    ' test, so the cast in DoesBlockcontainAtt only runs for block references.
                    If TypeOf TEnts Is BlockReference AndAlso CheckIfLayerisInList(Layers, TEnts.Layer) AndAlso DoesBlockcontainAtt(CType(TEnts, BlockReference), XrefTrAct, Attributename) Then

                        TEnts.TransformBy(XRefmat)
                        If CheckClip(TEnts, XClipBounds) Then
                            ResultList(filename).Item(xrefBlockRef.Handle.Value.ToString).Add(TEnts)
                        End If
                        TEnts.TransformBy(XRefmat.Inverse)

                    End If
                Next
                result = ResultList
            Else
                MessageAdd("Datei nicht gefunden(" & filename & ")", "LoadFromFile", Nothing, MsgTypes.Error)
                result = Nothing
            End If
        Catch ex As Exception
            MessageAdd("Fehler beim importieren aus xRef(" & filename & ")", "LoadFromFile", ex, MsgTypes.Error)
            result = Nothing
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Clip test in host coordinates. A block reference passes when its insertion point lies inside
    ''' the bounds. A polyline or hatch passes when both corners of its extents do; only those two
    ''' corners are tested. Any other type returns False even without bounds. Nothing as bounds
    ''' means no clip, so the supported types always pass.
    ''' </summary>
    Private Shared Function CheckClip(ent As Entity, XClipBounds As Geometry.Point2dCollection) As Boolean
        Dim result As Boolean = False

        If (TypeOf ent Is BlockReference) Then
            Dim br As BlockReference = CType(ent, BlockReference)

            If XClipBounds Is Nothing OrElse mmath.PointInArea(br.Position, XClipBounds) Then
                result = True
            End If
        ElseIf (TypeOf ent Is Polyline OrElse TypeOf ent Is Hatch) Then
            Dim Bu As Extents3d = ent.GeometricExtents
            If Bu <> Nothing Then
                If XClipBounds Is Nothing OrElse (mmath.PointInArea(Bu.MinPoint, XClipBounds) AndAlso
                     mmath.PointInArea(Bu.MaxPoint, XClipBounds)) Then

                    result = True
                End If
            End If

        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns True when BlockRefGetAttRef finds an attribute reference with the given tag among
    ''' the insert's attributes, opened for read through TrAct.
    ''' </summary>
    Private Shared Function DoesBlockcontainAtt(blk As BlockReference, TrAct As Teigha.DatabaseServices.Transaction, Attname As String) As Boolean
        Dim result As Boolean = False
        Dim attrf As AttributeReference = BlockRefGetAttRef(TrAct, blk.AttributeCollection, Attname, OpenMode.ForRead)
        If attrf IsNot Nothing Then
            result = True
        End If

        Return result

    End Function
    '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function createRKVResultObjects(ByRef AcadDoc As Document,
                                                ByRef TrAct As Transaction,
                                                ByRef ModSp As BlockTableRecord,
                                                ByRef SelFilter As RKVSelectFilter,
                                                GewerkItem As RKVGewerkItem,
                                                ConfigID As Integer,
                                                DrawIdErrors As Boolean,
                                                ByRef CheckAttValueItems As List(Of RKVCheckAttValueItem),
                                                ByRef AttTransColl As Collection,
                                                ByRef RKVSettings As RKVSettings) As List(Of RKVResultObj)
        '------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Dim ReturnResObjs As List(Of RKVResultObj) = Nothing
        ' Builds every result for one item. It gathers labels and geometry from the host and from
        ' xrefs, assigns labels to areas by a point-in-polygon test and, for GewerkType 2, to
        ' lines, copies a single label's IDs onto its area and draws error markers. It returns
        ' Nothing when the document or the filter is Nothing; otherwise it returns geometries
        ' followed by labels.
        If AcadDoc IsNot Nothing AndAlso SelFilter IsNot Nothing Then

            Dim rkvgeoms As New List(Of RKVResultObj)
            Dim rkvlabels As New List(Of RKVResultObj)
            Dim tTol As Double = RKVSettings.RKVImport_Tolerance
            Dim tSegDist As Double = RKVSettings.RKVImport_Hatch2OutlineSegDist

            '----------------
            If SelFilter.pGeomType = 3 OrElse
                SelFilter.pGeomType = 2 Then

                ' Host labels are collected for geometry types 2 and 3, but labels from xrefs only
                ' for type 3 (below).
                rkvlabels = SelFilter2RKVLabels(AcadDoc, TrAct, SelFilter, ModSp, GewerkItem, ConfigID, AttTransColl, RKVSettings, tTol)
            End If
            ' Geometry is always collected. For pGeomType 1 there is no label pass, so no area or
            ' line ever receives a label in that case.
            rkvgeoms = SelFilter2RKVGeoms(AcadDoc, TrAct, SelFilter, ModSp, GewerkItem, ConfigID, AttTransColl, RKVSettings, tTol)
            ' Xref content is read when it goes either to the view or to the database.
            ' saveGeomToDB later filters xref results by RKVConfig_Xref2DB alone.
            If RKVSettings.RKVConfig_Xref2RkvView OrElse RKVSettings.RKVConfig_Xref2DB Then
                Dim rkvgeomsXref As List(Of RKVResultObj) = SelFilterXRef2RKVGeoms(AcadDoc, TrAct, SelFilter, ModSp, GewerkItem, ConfigID, AttTransColl, RKVSettings, tTol)
                rkvgeoms.AddRange(rkvgeomsXref)
                If SelFilter.pGeomType = 3 Then
                    Dim rkvlabelsXref As List(Of RKVResultObj) = SelFilterXRef2RKVLabels(AcadDoc, TrAct, SelFilter, ModSp, GewerkItem, ConfigID, AttTransColl, RKVSettings, tTol)
                    rkvlabels.AddRange(rkvlabelsXref)
                End If

            End If

            Dim cnt As Integer = 1
            ' Matching runs only when both lists are non-empty. Otherwise no area has labels, and
            ' checkRKVResultObjects reports each area as unlabelled when an ID variable is
            ' configured.
            If rkvgeoms IsNot Nothing AndAlso rkvgeoms.Count > 0 AndAlso
                 rkvlabels IsNot Nothing AndAlso rkvlabels.Count > 0 Then
                '---------------------
                For Each rkvobj As RKVResultObj In rkvgeoms
                    If TypeOf rkvobj Is RKVResultArea Then
                        ' For xref results, the polygon and the label positions are read through
                        ' the xref's transaction, found by the file and handle tags set during
                        ' collection.
                        Dim xrefTrAct = TrAct
                        If rkvobj.pIsFromXRef Then
                            xrefTrAct = RKVConfigDb.GetXrefTrAct(rkvobj.XRefDwgName, rkvobj.XRefHandle)
                        End If
                        Dim areaobj As RKVResultArea = rkvobj
                        Dim apoly As Polyline = areaobj.getRkvPoly(xrefTrAct, Teigha.DatabaseServices.OpenMode.ForRead)
                        cnt += 1
                        If apoly IsNot Nothing Then
                            For i As Integer = 0 To rkvlabels.Count - 1
                                ' The label list can also hold error objects from Ent2Label; only
                                ' RKVResultLabel instances take part in matching.
                                If TypeOf rkvlabels(i) Is RKVResultLabel Then
                                    Dim tLab As RKVResultLabel = rkvlabels(i)
                                    ' AndAlso binds more tightly than OrElse, so a pair qualifies
                                    ' when both come from the host drawing, or when their xref
                                    ' file names are equal.
                                    If tLab.pIsFromXRef = False AndAlso areaobj.pIsFromXRef = False OrElse tLab.XRefDwgName = areaobj.XRefDwgName Then
                                        ' The label position is read with the area's transaction.
                                        ' The tolerance and segment distance from the settings are
                                        ' passed to the inside test.
                                        If RKVResultObj.isInsidePolygon(areaobj, tLab.getPosition(xrefTrAct), tTol, tSegDist, 5, 5) Then
                                            ' A label inside several overlapping areas is added to
                                            ' each of them. pAreaObj ends up on the last area
                                            ' processed, so the size order from SelFilter2RKVGeoms decides which one
                                            ' that is.
                                            areaobj.addLabel(tLab)
                                            tLab.pAreaObj = areaobj
                                        End If
                                    End If
                                End If
                            Next
                            ' For ARCH_SPACE areas, the first assigned label is replaced by the
                            ' first label in the whole list, host or xref, that has the same
                            ' IDValue. The new label then points back to this area. The loop stops
                            ' at the first such match.
                            If SelFilter.pGeomObjectName.ToUpper = "ARCH_SPACE" AndAlso areaobj.Labels.Count > 0 Then
                                For Each newlabel As RKVResultLabel In rkvlabels
                                    If newlabel.IDValue = areaobj.Labels(0).IDValue Then
                                        Dim oldlabel As RKVResultLabel = areaobj.Labels(0)
                                        areaobj.removeLabel(oldlabel)
                                        areaobj.addLabel(newlabel)
                                        newlabel.pAreaObj = areaobj
                                        Exit For
                                    End If
                                Next

                            End If

                            ' A polyline with more than 1000 vertices only triggers a message. The
                            ' area is still processed and saved.
                            If apoly.NumberOfVertices > 1000 Then
                                '' Performance Optimierung in RKVView
                                MessageAdd("Es wurde eine Polylinie mit mehr als 1000 Punkten gefunden. Bitte kontrollieren Sie ob das beabsichtigt ist. Durch Zu viele Pukte kann die Performance von RKVView beeinträchtigt werden")
                            End If

                        End If
                        ' IDs are copied to the area only when it has exactly one label. Zero or
                        ' several labels leave the area's ID unchanged; checkRKVResultObjects
                        ' reports those cases. The copy also writes EED linking the area and label
                        ' entities and, for room items, a hyperlink carrying the ID.
                        If areaobj.pLabelObjs IsNot Nothing AndAlso areaobj.pLabelObjs.Count = 1 Then
                            areaobj.pIDResultValue = areaobj.pLabelObjs.Item(0).pIDResultValue
                            areaobj.pIDResultValue_HID = areaobj.pLabelObjs.Item(0).pIDResultValue_HID
                            'SetEedValues
                            RKVResultObj.setEedValues(xrefTrAct, areaobj.pRkvEntID, areaobj.pLabelObjs.Item(0).pRkvEntID, areaobj.pIDResultValue)
                            'hyperlink bei Entity anhängen
                            If GewerkItem.GewerkTypeIsRoom Then
                                RKVResultObj.setHyperlink(xrefTrAct, areaobj.pRkvEntID, areaobj.pIDResultValue)
                            End If
                        End If
                        '--------------------------------------------------------------------------------------------------------------------
                    Else
                        '--------------------------------------------------------------------------------------------------------------------
                        If GewerkItem.GewerkType = 2 AndAlso TypeOf rkvobj Is RKVResultLine Then
                            Dim xrefTrAct = TrAct

                            If rkvobj.pIsFromXRef Then
                                xrefTrAct = RKVConfigDb.GetXrefTrAct(rkvobj.XRefDwgName, rkvobj.XRefHandle)
                            End If
                            Dim lineobj As RKVResultLine = rkvobj
                            Dim apoly As Polyline = lineobj.getRkvPoly(xrefTrAct, Teigha.DatabaseServices.OpenMode.ForRead)


                            For i As Integer = 0 To rkvlabels.Count - 1
                                If TypeOf rkvlabels(i) Is RKVResultLabel Then
                                    Dim tLab As RKVResultLabel = rkvlabels(i)
                                    If tLab.pIsFromXRef = False AndAlso lineobj.pIsFromXRef = False OrElse tLab.XRefDwgName = lineobj.XRefDwgName Then
                                        ' The on-line test uses the same tolerance and segment
                                        ' distance as the area test. Labels are only ever added
                                        ' here; none are removed.
                                        If RKVResultObj.isonLine(lineobj, tLab.getPosition(xrefTrAct), tTol, tSegDist, 5, 5) Then
                                            lineobj.addLabel(tLab)
                                            tLab.pLineObj = lineobj
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                    '--------------------------------------------------------------------------------------------------------------------
                Next
            End If
            ' cnt starts at 1 and grows by one per area result. With 499 areas it reaches 500, and
            ' a full collection followed by a finalizer wait runs once, after all matching is
            ' done.
            If cnt Mod 500 = 0 Then
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End If

            '--------------------

            '---------------------

            If (DrawIdErrors = True AndAlso
                (SelFilter.pGeomType = 1 OrElse
                 SelFilter.pGeomType = 3)) AndAlso
                 GewerkItem.ImportIDVar <> "" Then

                ' Markers are drawn here only for point or area-and-label filters, only when an ID
                ' variable is configured, and only for geometry error objects whose source entity
                ' lies directly in host model space.
                Dim errlayerIDA As ObjectId = ObjectId.Null

                If rkvgeoms IsNot Nothing AndAlso rkvgeoms.Count > 0 Then
                    For Each rkvobj As RKVResultObj In rkvgeoms
                        If TypeOf rkvobj Is RKVResultErrorObj Then
                            If rkvobj.pOrigEntInModelSpace Then
                                ' The error layer is created on the first error object and then
                                ' reused for the rest of the loop.
                                If errlayerIDA.IsValid = False Then errlayerIDA = createLayer(TrAct, AcadDoc.Database, RKVSettings.RKVErrObjLayer_Area,
                                                                             RKVSettings.RKVErrObjLayerColor_Area, -1, 0, "", False, True, 0)
                                ' Error objects that ended up in the label list are returned but
                                ' get no marker here.
                                createErrorGeometry(AcadDoc, TrAct, CType(rkvobj, RKVResultErrorObj), ModSp, errlayerIDA, GewerkItem.getErrHypLnkStr(), RKVSettings.RKVImport_IgnoreXRefErrors)
                            End If
                        End If
                    Next
                End If

            End If


            ' The returned list holds geometries first and labels after them; callers check both
            ' kinds in one pass.
            If ReturnResObjs Is Nothing Then ReturnResObjs = New List(Of RKVResultObj)
            If rkvgeoms IsNot Nothing Then ReturnResObjs.AddRange(rkvgeoms)
            If rkvlabels IsNot Nothing Then ReturnResObjs.AddRange(rkvlabels)
        End If
        Return ReturnResObjs
    End Function

    '============================================================================================================
    Public Shared Function createErrorGeometry(ByRef AcadDoc As Document,
                                               ByRef TrAct As Transaction,
                                               ByRef ErrObj As RKVResultErrorObj,
                                               ByRef ModSp As BlockTableRecord,
                                               ByRef ErrLayerID As ObjectId,
                                               HyperLinkStr As String,
                                               ignoreXRefErrors As Boolean) As Boolean
        '============================================================================================================
        Dim result As Boolean = True
        ' Draws a marker for an error object in host model space. Points and lines get a circle
        ' around their extents, other curves a solid hatch, and curves that cannot bound a hatch a
        ' circle instead. Other types get nothing yet still return True. False comes only from an
        ' invalid or erased source or from an exception.
        Try
            ' With ignoreXRefErrors set, an error object that carries an xref file name is skipped
            ' and True is returned.
            If ignoreXRefErrors AndAlso ErrObj.XRefDwgName <> String.Empty Then
                'Fehlerobjekte in XRefs nicht zeichnen
            Else


                If ErrObj.pOrigEntID.IsValid AndAlso ErrObj.pOrigEntID.IsErased = False Then
                    Dim tent As Entity = getObjectByObjectID(TrAct, ErrObj.pOrigEntID, OpenMode.ForRead)
                    '---------------------------------------------------------------------------------------------------------------------

                    If TypeOf (tent) Is DBPoint Then
                        Dim pt1 As Geometry.Point3d, pt2 As Geometry.Point3d
                        If getObjectExtents(tent, pt1, pt2) Then
                            ' The circle is centred on the midpoint of the extents with half the
                            ' diagonal as radius, so it passes through both corners. For example,
                            ' extents (0,0)–(6,8) give centre (3,4) and radius 5. Z is set to 0.
                            Dim tCircle As New Circle(New Geometry.Point3d((pt1.X + pt2.X) / 2, (pt1.Y + pt2.Y) / 2, 0),
                                                 New Geometry.Vector3d(0, 0, 1),
                                                 pt1.DistanceTo(pt2) / 2)
                            tCircle.LayerId = ErrLayerID
                            ' Colour index 256 means ByLayer, so the marker takes the colour of
                            ' the error layer.
                            tCircle.ColorIndex = 256
                            ModSp.AppendEntity(tCircle)
                            ' The circle is appended to the model space first and then registered
                            ' with the transaction, so it is saved when that transaction commits.
                            TrAct.AddNewlyCreatedDBObject(tCircle, True)
                        Else
                            MessageAdd("Fehler bei Evaluierung der CAD_Geometry-Extents (Handle: '" &
                                            Hex(tent.ObjectId.Handle.Value) & "')",
                                            "TORTERIO.RKV.RKVGeomLib.createErrorGeometry", Nothing, MsgTypes.Error)
                        End If
                    ElseIf TypeOf (tent) Is Line Then
                        Dim pt1 As Geometry.Point3d, pt2 As Geometry.Point3d
                        If getObjectExtents(tent, pt1, pt2) Then
                            Dim tCircle As New Circle(New Geometry.Point3d((pt1.X + pt2.X) / 2, (pt1.Y + pt2.Y) / 2, 0),
                                                 New Geometry.Vector3d(0, 0, 1),
                                                 pt1.DistanceTo(pt2) / 2)
                            tCircle.LayerId = ErrLayerID
                            tCircle.ColorIndex = 256
                            ModSp.AppendEntity(tCircle)
                            TrAct.AddNewlyCreatedDBObject(tCircle, True)
                        Else
                            MessageAdd("Fehler bei Evaluierung der CAD_Geometry-Extents (Handle: '" &
                                            Hex(tent.ObjectId.Handle.Value) & "')",
                                            "TORTERIO.RKV.RKVGeomLib.createErrorGeometry", Nothing, MsgTypes.Error)
                        End If
                    ElseIf TypeOf (tent) Is Curve Then
                        Dim hatch As Hatch = Nothing
                        If tent.GetType.Equals(GetType(Hatch)) Then
                            hatch = CType(CType(tent, Hatch).Clone, Hatch)
                        Else
                            ' The hatch boundary is the source curve itself, added by ObjectId as
                            ' an external loop. When AppendLoop throws, the catch discards the
                            ' hatch and draws a circle from the extents instead.
                            Dim coll As New Teigha.DatabaseServices.ObjectIdCollection
                            Try
                                hatch = New Hatch
                                coll.Add(tent.ObjectId)
                                hatch.AppendLoop(HatchLoopTypes.External, coll)

                                ' Associativity is switched off so the marker does not follow
                                ' later edits of the source curve.
                                hatch.Associative = False
                            Catch ex As Exception
                                hatch = Nothing
                                Dim pt1 As Geometry.Point3d, pt2 As Geometry.Point3d
                                If getObjectExtents(tent, pt1, pt2) Then
                                    Dim tCircle As New Circle(New Geometry.Point3d((pt1.X + pt2.X) / 2, (pt1.Y + pt2.Y) / 2, 0),
                                                         New Geometry.Vector3d(0, 0, 1),
                                                         pt1.DistanceTo(pt2) / 2)
                                    tCircle.LayerId = ErrLayerID
                                    tCircle.ColorIndex = 256
                                    ModSp.AppendEntity(tCircle)
                                    TrAct.AddNewlyCreatedDBObject(tCircle, True)
                                End If
                            End Try
                        End If

                        If hatch IsNot Nothing Then
                            hatch.HatchObjectType = HatchObjectType.HatchObject
                            hatch.HatchStyle = HatchStyle.Outer

                            ' Pattern, style and evaluation are all set before the hatch is
                            ' appended; EvaluateHatch(True) computes the fill from the loop.
                            hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
                            hatch.EvaluateHatch(True)

                            hatch.LayerId = ErrLayerID
                            hatch.ColorIndex = 256
                            ' A hyperlink is attached only when the string is not blank.
                            If HyperLinkStr IsNot Nothing AndAlso HyperLinkStr.Trim.Length > 0 Then
                                RKVResultObj.setHyperlink(hatch, HyperLinkStr)
                            End If

                            ModSp.AppendEntity(hatch)

                            TrAct.AddNewlyCreatedDBObject(hatch, True)
                        End If
                    End If
                    '---------------------------------------------------------------------------------------------------------------------
                Else
                    MessageAdd("Fehler bei Erstellung des Fehlerobjekts, übergebenes Objekt bereits geloescht",
                               "TORTERIO.RKV.RKVGeomLib.createErrorGeometry", Nothing, MsgTypes.Error)
                    result = False
                End If
            End If
        Catch ex As Exception
            MessageAdd("Fehler bei Erstellung des Fehlerobjekts",
                        "TORTERIO.RKV.RKVGeomLib.createErrorGeometry", Nothing, MsgTypes.Error)
            result = False
        End Try
        Return result
    End Function
    '============================================================================================================
    Public Shared Function createErrorGeometry(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal GeomType As Integer, ByRef ObjID As ObjectId,
                                                            ByRef ModSp As BlockTableRecord,
                                                            ByRef ErrLayerID As ObjectId,
                                                            HyperLinkStr As String,
                                                            Optional xrefConn As RKVConfigDb.XrefConnection = Nothing) As Boolean
        '============================================================================================================
        Dim result As Boolean = True
        ' Variant driven by a shape type: 1 and 9 draw a circle, 3 a solid hatch, and 2 draws
        ' nothing. The source is opened through the connection's transaction when one is given.
        ' Unlike the other variant, a failing hatch loop is not caught locally; it lands in the
        ' outer catch and returns False.
        Try

            If ObjID.IsValid AndAlso ObjID.IsErased = False Then
                Dim xrefTrAct As Transaction = TrAct
                If xrefConn IsNot Nothing AndAlso xrefConn.TrAct IsNot Nothing Then
                    xrefTrAct = xrefConn.TrAct
                End If
                Dim tent As Entity = getObjectByObjectID(xrefTrAct, ObjID, OpenMode.ForWrite)
                '---------------------------------------------------------------------------------------------------------------------
                Select Case GeomType
                    Case 1, 9 ' = Block / Label
                        '---------------------------------------------------------------------------------------------------------------------
                        Dim pt1 As Geometry.Point3d, pt2 As Geometry.Point3d
                        If getObjectExtents(tent, pt1, pt2) Then
                            Dim tCircle As New Circle(New Geometry.Point3d((pt1.X + pt2.X) / 2, (pt1.Y + pt2.Y) / 2, 0),
                                                      New Geometry.Vector3d(0, 0, 1),
                                                      pt1.DistanceTo(pt2) / 2)
                            tCircle.LayerId = ErrLayerID
                            tCircle.ColorIndex = 256
                            ModSp.AppendEntity(tCircle)
                            ' The circle is computed from the source's extents and, when a
                            ' connection is passed, moved by its matrix into host coordinates.
                            ' Without a connection no transform is applied.
                            If xrefConn IsNot Nothing Then
                                tCircle.TransformBy(xrefConn.Matrix)
                            End If


                            TrAct.AddNewlyCreatedDBObject(tCircle, True)
                        Else

                            MessageAdd("Fehler bei Evaluierung der CAD_Geometry-Extents (Handle: '" &
                                        Hex(ObjID.Handle.Value) & "')",
                                        "TORTERIO.RKV.RKVGeomLib.createErrorGeometry", Nothing, MsgTypes.Error)
                        End If
                        '---------------------------------------------------------------------------------------------------------------------
                    Case 2 ' = Line
                        '---------------------------------------------------------------------------------------------------------------------
                    Case 3 ' = Area
                        '---------------------------------------------------------------------------------------------------------------------
                        Dim hatch As Hatch = Nothing
                        If tent.GetType.Equals(GetType(Hatch)) Then
                            hatch = CType(CType(tent, Hatch).Clone, Hatch)
                        Else
                            Dim coll As New Teigha.DatabaseServices.ObjectIdCollection
                            hatch = New Hatch
                            coll.Add(tent.ObjectId)
                            hatch.AppendLoop(HatchLoopTypes.External, coll)

                            hatch.Associative = False
                        End If
                        hatch.HatchObjectType = HatchObjectType.HatchObject
                        hatch.HatchStyle = HatchStyle.Outer

                        hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
                        hatch.EvaluateHatch(True)
                        hatch.LayerId = ErrLayerID
                        If (xrefConn IsNot Nothing) Then
                            ' The hatch is moved from xref into host coordinates, as the circle is
                            ' for types 1 and 9.
                            hatch.TransformBy(xrefConn.Matrix)
                        End If
                        hatch.ColorIndex = 256
                        If HyperLinkStr IsNot Nothing AndAlso HyperLinkStr.Trim.Length > 0 Then
                            RKVResultObj.setHyperlink(hatch, HyperLinkStr)
                        End If

                        ModSp.AppendEntity(hatch)

                        TrAct.AddNewlyCreatedDBObject(hatch, True)
                        '---------------------------------------------------------------------------------------------------------------------
                End Select
            Else
                MessageAdd("Fehler bei Erstellung des Fehlerobjekts, übergebenes Objekt bereits geloescht",
                           "TORTERIO.RKV.RKVGeomLib.createErrorGeometry", Nothing, MsgTypes.Error)
                result = False
            End If
        Catch ex As Exception
            MessageAdd("Fehler bei Erstellung des Fehlerobjekts",
                        "TORTERIO.RKV.RKVGeomLib.createErrorGeometry", Nothing, MsgTypes.Error)
            result = False
        End Try
        Return result
    End Function
    '============================================================================================================
    Public Shared Function deleteErrorObjects(ByRef AcadDoc As Document,
                                              ByRef RKVSettings As RKVSettings) As Boolean
        '============================================================================================================
        Dim RetVal As Boolean = False
        ' Erases every entity on the area and label error layers, selected with '*' and both layer
        ' names joined by a comma. True is returned when nothing matched or when everything was
        ' erased; False only after an exception.
        Dim TrAct As Teigha.DatabaseServices.Transaction = Nothing
        Try
            Dim SelSet = getSelectionSet_ByObjectType(AcadDoc.Editor, "*", RKVSettings.RKVErrObjLayer_Area & "," & RKVSettings.RKVErrObjLayer_Label, False)

            If SelSet IsNot Nothing AndAlso SelSet.Count > 0 Then
                ' The transaction starts only when something was selected. Finally disposes it
                ' whether or not Commit ran, so the erasures are discarded after an exception.
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()
                For Each id In SelSet.GetObjectIds()
                    getObjectByObjectID(TrAct, id, OpenMode.ForWrite).Erase()
                Next
                TrAct.Commit()
                RetVal = True
            Else
                RetVal = True
            End If
        Catch ex As System.Exception
            MessageAdd("Fehler beim Löschen der LabelFehlerObjekte (Zeichnung: '" &
                       getAcadDocFileName(AcadDoc) & "')",
                       "TORTERIO.RKV.RKVImport.deleteErrorObjects", ex, MsgTypes.Error)
        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try
        Return RetVal
    End Function
    '============================================================================================================
    Public Shared Function checkRKVResultObjects(ByRef AcadDoc As Document,
                                           ByRef RKVResObjs As List(Of RKVResultObj),
                                           ByRef GewerkItems As List(Of RKVGewerkItem),
                                           ByRef CheckAttValueItems As List(Of RKVCheckAttValueItem),
                                           DrawErrorMarker As Boolean,
                                           ByRef RKVSettings As RKVSettings,
                                           DrawGoodAreas As Boolean,
                                           GoodAreasLayer As String) As Boolean
        '============================================================================================================
        Dim RetVal As Boolean = True
        ' Runs the checks for all results in one transaction: duplicate IDs, label-to-area
        ' assignment, missing IDs, extended attribute tests and area label counts. It can also
        ' draw success hatches and error markers. It returns False only after an exception, and it
        ' reports the number of objects with errors in a message.
        If AcadDoc IsNot Nothing AndAlso RKVResObjs IsNot Nothing AndAlso RKVResObjs.Count > 0 Then
            Dim TrAct As Transaction = Nothing
            Dim ModSp As BlockTableRecord = Nothing
            Dim beLayer As ObjectId = ObjectId.Null
            Dim doExtAttTest As Boolean = (CheckAttValueItems IsNot Nothing AndAlso CheckAttValueItems.Count > 0)
            Dim ErrCnt As Integer = 0
            Try
                TrAct = AcadDoc.TransactionManager.StartTransaction()
                ModSp = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
                For Each resobj As RKVResultObj In RKVResObjs

                    ' The duplicate search is called for every object against the whole list, so
                    ' each object sets its own duplicate flag.
                    resobj.getDoubleIDs(RKVResObjs, True, True)
                    Dim tGewerkItem As RKVGewerkItem = RKVGewerkItem.getGewerkItem(GewerkItems, resobj.pGewerkID)

                    ' Errors present before this pass are remembered, so a marker is drawn only
                    ' for objects whose first error arises here.
                    Dim hasErrBefore As Boolean = resobj.hasErrors

                    Dim ShapeType As Integer = 0
                    Dim XrefTrAct As Transaction = TrAct

                    If resobj.pIsFromXRef Then
                        XrefTrAct = RKVConfigDb.GetXrefTrAct(resobj.XRefDwgName, resobj.XRefHandle)
                    End If
                    ' An exact type test: only RKVResultLabel itself takes this branch. Other
                    ' types are dispatched by type name below.
                    If GetType(RKVResultLabel).Equals(resobj.GetType) Then
                        Dim lab As RKVResultLabel = resobj
                        If lab.pAreaObj Is Nothing Then
                            lab.addErrString("Label konnte keinem Flächenobjekt zugeordnet werden")

                        End If

                        ' A label needs an ID only when its item has an ID variable; a missing
                        ' area assignment is reported in either case.
                        If tGewerkItem.ImportIDVar.Trim.Length > 0 AndAlso
                        lab.pIDResultValue.Trim.Length = 0 Then
                            lab.addErrString("Label verfügt über keinen ID-Wert")
                        End If

                        If doExtAttTest Then
                            Dim rkvpnt As RKVResultPoint = resobj
                            Call doExtendedAttValueTest(XrefTrAct, rkvpnt, CheckAttValueItems)
                        End If

                        ' ShapeType selects the marker drawn in createErrorGeometry: 1 and 9 a
                        ' circle, 3 a hatch, 2 nothing.
                        ShapeType = 9


                    Else
                        Select Case resobj.GetType.ToString
                            Case GetType(RKVResultArea).ToString
                                Dim Areaobj As RKVResultArea = resobj
                                ' The label count rules apply only when ImportIDVar is set; the
                                ' duplicate test below runs regardless.
                                If tGewerkItem.ImportIDVar.Trim.Length > 0 Then
                                    ' A missing list and an empty list produce the same message.
                                    If Areaobj.pLabelObjs Is Nothing Then
                                        Areaobj.addErrString("Kein Label für Flächenobjekt vorhanden")
                                    Else
                                        If Areaobj.pLabelObjs.Count = 0 Then
                                            Areaobj.addErrString("Kein Label für Flächenobjekt vorhanden")
                                        Else
                                            If Areaobj.pLabelObjs.Count >= 2 Then
                                                Areaobj.addErrString("Mehr als ein Label für Flächenobjekt vorhanden")
                                            Else
                                                Dim tlabel As RKVResultLabel = Areaobj.pLabelObjs.Item(0)
                                                If tlabel.pIDResultValue.Trim.Length = 0 Then
                                                    Areaobj.addErrString("Flächenlabel verfügt über keinen ID-Wert")
                                                Else
                                                    ' Success hatches are drawn only for correctly
                                                    ' labelled areas that lie in host model space and do
                                                    ' not come from an xref. The fill uses the object's
                                                    ' colour on a layer marked non-plotting with a
                                                    ' transparency.
                                                    If DrawGoodAreas AndAlso resobj.pOrigEntInModelSpace AndAlso Not resobj.pIsFromXRef Then
                                                        Dim coll As New Teigha.DatabaseServices.ObjectIdCollection
                                                        Dim hatch As Hatch = New Hatch
                                                        Try
                                                            coll.Add(resobj.pRkvEntID)
                                                            hatch.AppendLoop(HatchLoopTypes.External, coll)
                                                            hatch.Associative = False
                                                            hatch.HatchObjectType = HatchObjectType.HatchObject
                                                            hatch.HatchStyle = HatchStyle.Outer
                                                            hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
                                                            hatch.EvaluateHatch(True)

                                                            ' On this branch XrefTrAct is always the host
                                                            ' transaction, because xref results are excluded
                                                            ' above.
                                                            Dim Layer As ObjectId = createLayer(XrefTrAct, AcadDoc.Database, GoodAreasLayer, 7, -1, 0, "", True, True, 0)
                                                            Dim RecLayer As LayerTableRecord = XrefTrAct.GetObject(Layer, Teigha.DatabaseServices.OpenMode.ForWrite)
                                                            Dim tTrsp As Colors.Transparency = New Colors.Transparency(40)
                                                            RecLayer.Transparency = tTrsp
                                                            hatch.LayerId = RecLayer.Id
                                                            RecLayer.IsPlottable = False

                                                            ' GetColor returns an ARGB integer that is turned
                                                            ' into a CAD colour through System.Drawing.Color.
                                                            Dim colo As System.Drawing.Color = System.Drawing.Color.FromArgb(resobj.GetColor(XrefTrAct, AcadDoc))

                                                            hatch.Color = Teigha.Colors.Color.FromColor(colo)
                                                            ModSp.AppendEntity(hatch)

                                                            XrefTrAct.AddNewlyCreatedDBObject(hatch, True)
                                                        Catch ex As Exception
                                                            MessageAdd("Fehler beim erstellen der Flächenmarkierungen.",
                                                                        "RKVGeomLib-->checkRKVResultObjects", ex, MsgTypes.Error)

                                                        End Try
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                End If
                                ' Duplicate IDs are flagged on areas, lines and points regardless
                                ' of ImportIDVar. Labels are not checked for duplicates.
                                If resobj.IDisDoubled Then
                                    Areaobj.addErrString("ID-Wert doppelt/mehrfach in Zeichnung")
                                End If
                                ShapeType = 3
                            Case GetType(RKVResultLine).ToString
                                Dim Lineobj As RKVResultLine = resobj
                                If resobj.IDisDoubled Then
                                    Lineobj.addErrString("ID-Wert doppelt/mehrfach in Zeichnung")
                                End If
                                ShapeType = 2
                            Case GetType(RKVResultPoint).ToString
                                Dim Pntobj As RKVResultPoint = resobj
                                If tGewerkItem.ImportIDVar.Trim.Length > 0 Then
                                    If Pntobj.pIDResultValue.Trim.Length = 0 Then
                                        Pntobj.addErrString("Punkt verfügt über keinen ID-Wert")
                                    End If
                                End If
                                If doExtAttTest Then
                                    Dim rkvpnt As RKVResultPoint = resobj
                                    Call doExtendedAttValueTest(XrefTrAct, rkvpnt, CheckAttValueItems)
                                End If

                                If resobj.IDisDoubled Then
                                    Pntobj.addErrString("ID-Wert doppelt/mehrfach in Zeichnung")
                                End If
                                ShapeType = 1
                        End Select
                    End If

                    ' A marker is drawn only for objects whose errors first appear in this pass.
                    ' It is drawn for host model-space objects and for xref objects; entities
                    ' inside block definitions get none.
                    If DrawErrorMarker AndAlso hasErrBefore = False AndAlso resobj.hasErrors Then
                        If resobj.pOrigEntInModelSpace OrElse resobj.pIsFromXRef Then
                            'Fehlerobjekt zeichnen wenn Object NICHT aus AnmerkungsEbene UND NICHT ignorierter Fehler
                            '==================================================================================================================
                            Dim connXRef As RKVConfigDb.XrefConnection = RKVConfigDb.GetXrefConnection(resobj.XRefDwgName, resobj.XRefHandle)
                            If ModSp Is Nothing Then ModSp = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
                            '------------------------------
                            Dim layerErrArea As LayerTableRecord = getLayerDef(TrAct, AcadDoc.Database, RKVSettings.RKVErrObjLayer_Area, OpenMode.ForRead)
                            If layerErrArea Is Nothing Then
                                If beLayer.IsValid = False Then beLayer = createLayer(TrAct, AcadDoc.Database, RKVSettings.RKVErrObjLayer_Area, RKVSettings.RKVErrObjLayerColor_Area, -1, 0, "", False, True, 0)
                                layerErrArea = TrAct.GetObject(beLayer, Teigha.DatabaseServices.OpenMode.ForWrite)
                                Dim tTrsp As Colors.Transparency = New Colors.Transparency(40)
                                layerErrArea.Transparency = tTrsp
                            Else
                                beLayer = layerErrArea.ObjectId
                                layerErrArea = TrAct.GetObject(beLayer, Teigha.DatabaseServices.OpenMode.ForWrite)
                            End If
                            '------------------------------
                            '==================================================================================================================
                            If RKVSettings.RKVImport_IgnoreXRefErrors AndAlso resobj.XRefDwgName <> String.Empty Then
                                'Fehlerobjekt in xRef nicht zeichnen
                            Else

                                ' The marker is added to the host model space through the host
                                ' transaction, while the source entity is read through the
                                ' connection's transaction when there is one.
                                Call createErrorGeometry(AcadDoc, TrAct, ShapeType, resobj.pOrigEntID, ModSp, beLayer, "", connXRef)
                            End If
                        End If
                    End If
                    ' ErrCnt counts every object that has errors, including those whose errors
                    ' existed before this pass.
                    If resobj.hasErrors Then ErrCnt += 1
                Next
                If TrAct IsNot Nothing Then
                    TrAct.Commit()
                End If
                If ErrCnt > 0 Then
                    TORTERIOAcConn.AcSendMessage(ControlChars.NewLine & ErrCnt.ToString & " Fehler gefunden")
                End If
            Catch ex As System.Exception
                MessageAdd("Unbekannter Fehler bei  Geometrieprüfung", "TORTERIO.RKV.RKVGeomLib.checkRKVResultObjects", ex, MsgTypes.Error)
                RetVal = False
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        End If
        Return RetVal
    End Function
    '============================================================================================================
    Public Shared Function deletePreviousResultObjects(ByRef AcadDoc As Document, ByRef GewerkItems As List(Of RKVGewerkItem)) As Boolean
        '============================================================================================================
        Dim RetVal As Boolean = False
        Dim TrAct As Teigha.DatabaseServices.Transaction = Nothing
        Try
            ' Builds a comma list of result layer names. Each name is prefixed with ',' and the
            ' first comma is then cut with Mid. For example, 'A' and 'B' give ',A,B' and then
            ' 'A,B'. When every name is blank, nothing is selected and True is returned.
            Dim sltr As String = ""
            For Each gitm As RKVGewerkItem In GewerkItems
                sltr &= "," & gitm.RKVResultLayerName.Trim
            Next
            If sltr.Replace(",", "").Trim.Length > 0 Then
                sltr = Mid(sltr, 2)
                Dim SelSet = getSelectionSet_ByObjectType(AcadDoc.Editor, "*", sltr, False)

                If SelSet IsNot Nothing AndAlso SelSet.Count > 0 Then
                    TrAct = AcadDoc.Database.TransactionManager.StartTransaction()
                    For Each id In SelSet.GetObjectIds()
                        getObjectByObjectID(TrAct, id, OpenMode.ForWrite).Erase()
                    Next
                    TrAct.Commit()
                    RetVal = True
                Else
                    RetVal = True
                End If
            Else
                RetVal = True
            End If
        Catch ex As System.Exception
            MessageAdd("Fehler beim Löschen der RKV-ErgebnisObjekte (Zeichnung: '" &
                       getAcadDocFileName(AcadDoc) & "')",
                       "TORTERIO.RKV.RKVImport.deleteRKVResultObjects", ex, MsgTypes.Error)
        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try
        Return RetVal
    End Function
    ''' <summary>
    ''' Erases every entity on the given layer in its own transaction. It returns True when nothing
    ''' matched or when everything was erased, and False only after an exception.
    ''' </summary>
    Public Shared Function deleteSuccessHatch(ByRef AcadDoc As Document, Layername As String) As Boolean
        '============================================================================================================
        Dim RetVal As Boolean = False
        Dim TrAct As Teigha.DatabaseServices.Transaction = Nothing
        Try
            Dim SelSet = getSelectionSet_ByObjectType(AcadDoc.Editor, "*", Layername, False)

            If SelSet IsNot Nothing AndAlso SelSet.Count > 0 Then
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()
                For Each id In SelSet.GetObjectIds()
                    getObjectByObjectID(TrAct, id, OpenMode.ForWrite).Erase()
                Next
                TrAct.Commit()
                RetVal = True
            Else
                RetVal = True
            End If

        Catch ex As System.Exception
            MessageAdd("Fehler beim Löschen der RKV-ErgebnisObjekte (Zeichnung: '" &
                       getAcadDocFileName(AcadDoc) & "')",
                       "TORTERIO.RKV.RKVImport.deleteRKVResultObjects", ex, MsgTypes.Error)
        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Erases all entities on layers matching 'RKV_*_AECPOLY' or 'RKV_*_AEC'. Return values follow
    ''' the same rules as the other delete helpers.
    ''' </summary>
    Public Shared Function deleteAECTempObjs(ByRef AcadDoc As Document) As Boolean
        '============================================================================================================
        Dim RetVal As Boolean = False
        Dim TrAct As Teigha.DatabaseServices.Transaction = Nothing
        Try

            Dim sltr As String = "RKV_*_AECPOLY,RKV_*_AEC"
            Dim SelSet = getSelectionSet_ByObjectType(AcadDoc.Editor, "*", sltr, False)

            If SelSet IsNot Nothing AndAlso SelSet.Count > 0 Then
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()
                For Each id In SelSet.GetObjectIds()
                    getObjectByObjectID(TrAct, id, OpenMode.ForWrite).Erase()
                Next
                TrAct.Commit()
                RetVal = True
            Else
                RetVal = True
            End If

        Catch ex As System.Exception
            MessageAdd("Fehler beim Löschen der RKV-ErgebnisObjekte (Zeichnung: '" &
                       getAcadDocFileName(AcadDoc) & "')",
                       "TORTERIO.RKV.RKVImport.deleteRKVResultObjects", ex, MsgTypes.Error)
        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try
        Return RetVal
    End Function
    '===========================================================================================================================
    Public Shared Sub doExtendedAttValueTest(ByRef TrAct As Transaction,
                                             ByRef RkvResObj As RKVResultPoint,
                                             ByRef CheckAttValueItems As List(Of RKVCheckAttValueItem))
        '===========================================================================================================================
        Dim tBlkname As String = RkvResObj.getBlockName(TrAct).ToUpper
        ' Blocks with an empty name are not checked. Block and layer names are upper-cased before
        ' searchMatchingItems, which also receives the translated attribute name.
        If tBlkname.Length > 0 Then
            Dim tLayername As String = RkvResObj.getLayerName(TrAct).ToUpper
            Dim tRkvResAttItems As List(Of RKVResultAttItem) = RkvResObj.Attributes
            If tRkvResAttItems IsNot Nothing AndAlso tRkvResAttItems.Count > 0 Then
                For Each resItem As RKVResultAttItem In tRkvResAttItems
                    Dim tRkvCheckAttValueItemList As List(Of RKVCheckAttValueItem) = RKVCheckAttValueItem.searchMatchingItems(CheckAttValueItems, tBlkname, tLayername, resItem.pNameTranslated)
                    If tRkvCheckAttValueItemList IsNot Nothing AndAlso tRkvCheckAttValueItemList.Count > 0 Then
                        Dim ErrString As String = ""
                        ' An attribute passes when any matching rule accepts its value. The text
                        ' of the last failing rule is kept only when no rule accepts. With two
                        ' rules where the second matches, ErrString is cleared and no error is
                        ' added.
                        For Each attck As RKVCheckAttValueItem In tRkvCheckAttValueItemList
                            If attck.isMatching(resItem.pValue, ErrString) Then
                                ErrString = ""
                                Exit For
                            End If
                        Next
                        If ErrString <> "" Then

                            ' Fehler
                            RkvResObj.addErrString(ErrString)
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reports whether an object's current state is already stored. The cached row for its
    ''' ID-and-handle key must match in handle, ID and attribute string, and for areas also in area
    ''' to two decimals. A drawing-ref row with the same handle and ID must also exist. Labels and
    ''' error objects map to no table and return False.
    ''' </summary>
    Private Shared Function IsAlreadyinDB(rkvObj As RKVResultObj, acaddoc As Document, ta As Teigha.DatabaseServices.Transaction) As Boolean
        Dim sqlquery As String = "SELECT * FROM "
        ' Rows are limited to this drawing, by upper-cased file name with single quotes doubled,
        ' and to END_DATE '30001231'. A name such as a'b.dwg becomes 'A''B.DWG' in the SQL text.
        Dim sqlquery2 As String = " where DWG_NAME='" & getAcadDocFileName(acaddoc).ToUpper.Replace("'", "''") & "' AND END_DATE='30001231'"
        Dim tabl As String = ""
        ' Static locals persist across calls. The row cache is rebuilt only when the table differs
        ' from lastTableName.
        Static dtblG As DataTable = Nothing
        Static dtblD As SortedList(Of String, System.Data.DataRow)

        Dim attXstr As String = ""
        Select Case rkvObj.GetType.ToString
            '===================================================================================================================================
            Case (GetType(RKVResultArea).ToString)
                '===================================================================================================================================
                Dim sObj As RKVResultArea = rkvObj
                attXstr = sObj.getAttributesSqlStr(ta)
                ' Areas get the 'UfLinieLaenge:' suffix with three decimals, the same suffix
                ' saveGeomToDB writes. '\n' is two literal characters, because VB strings have no
                ' escape sequences.
                attXstr &= "UfLinieLaenge:" & Dbl2Str(sObj.getLength(ta), 3) & "\n"
                tabl = "T_ITEMS_AREA"
                '===================================================================================================================================
            Case (GetType(RKVResultLine).ToString)
                '===================================================================================================================================
                attXstr = ""
                tabl = "T_ITEMS_LINE"
                '===================================================================================================================================
            Case (GetType(RKVResultPoint).ToString)
                '===================================================================================================================================
                Dim sObj As RKVResultPoint = rkvObj
                attXstr = sObj.getAttributesSqlStr(ta)
                tabl = "T_ITEMS_POINT"
                '===================================================================================================================================

        End Select
        If (tabl <> String.Empty) Then
            ' Only rows whose FMS_EDIT is NULL are loaded, so rows with FMS_EDIT set are never
            ' reported as present.
            Dim sqlqueryx As String = sqlquery & tabl & sqlquery2 & " And FMS_EDIT Is NULL"

            If lastTableName <> tabl Then
                dtblG = RKVConfigDb.RunQuery(sqlqueryx, True)
                lastTableName = tabl
                dtblD = New SortedList(Of String, DataRow)
                ' When several rows share an ID-and-handle key, the first one is cached and the
                ' later ones are ignored.
                For Each dtR As DataRow In dtblG.Rows
                    If Not dtblD.ContainsKey(dtR("RKV_ID").ToString & "_" & dtR("HANDLE").ToString) Then
                        dtblD.Add(dtR("RKV_ID").ToString & "_" & dtR("HANDLE").ToString, dtR)
                    End If
                Next
            End If
            If dtblD.ContainsKey(rkvObj.pIDResultValue & "_" & rkvObj.AcadHandle) Then
                Dim found As Boolean = False
                Dim dr As DataRow = dtblD(rkvObj.pIDResultValue & "_" & rkvObj.AcadHandle)

                If dr("HANDLE").ToString = Hex(rkvObj.pOrigEntID.Handle.Value) AndAlso
                    dr("RKV_ID").ToString = rkvObj.pIDResultValue AndAlso
                    dr("ATTRIBUTES").ToString = attXstr Then
                    If TypeOf (rkvObj) Is RKVResultArea Then
                        Dim Areaobj As RKVResultArea = rkvObj

                        ' Stored and current areas are both formatted with two decimals. For
                        ' example, 12.351 and 12.348 both give '12.35' and count as equal.
                        If Areaobj.Area.ToString("0.00") = Val(dr("Area").ToString).ToString("0.00") Then
                            found = True
                        End If
                    Else
                        found = True
                    End If
                End If
                If found Then
                    ' The drawing-ref table is loaded once, for the drawing current at that
                    ' moment, and reused until the field is set to Nothing. The inserts made by
                    ' saveGeomToDB are not added to it.
                    If DTDrawingRef Is Nothing Then
                        Dim sqlqueryx2 As String = sqlquery & RKVDataTableNames(4) & sqlquery2
                        DTDrawingRef = RKVConfigDb.RunQuery(sqlqueryx2, True)
                    End If
                    found = False
                    For Each dr2 As DataRow In DTDrawingRef.Rows
                        If dr2("HANDLE").ToString = Hex(rkvObj.pOrigEntID.Handle.Value) AndAlso
                            dr2("RKV_ID").ToString = rkvObj.pIDResultValue Then
                            found = True
                            Exit For
                        End If

                    Next
                End If
                If found Then

                    Return True
                End If
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Cache of drawing-ref rows for IsAlreadyinDB. Setting it to Nothing makes the next check
    ''' query it again.
    ''' </summary>
    Public Shared DTDrawingRef As DataTable = Nothing


    '============================================================================================================
    Public Shared Sub saveLog(ByRef AcadDoc As Document,
                              ByRef ResultObjects As List(Of RKVResultObj),
                              ByRef RKVSettings As RKVSettings,
                              ByRef GewerkItems As List(Of RKVGewerkItem),
                              doDBExport As Boolean,
                              doRKVViewExport As Boolean,
                              Layoutname As String,
                              DWFName As String,
                              LogDate As String,
                              Logtime As String,
                              tdrawingconfig As TORTERIODrawingKonfig,
                              DWFPath As String)
        '============================================================================================================
        Dim ConfIdStr As String = ""
        Dim ConfNameStr As String = ""
        Dim RKVObjectCount As Integer = 0
        Dim FehlerObjectCount As Integer = 0
        Dim ErrMsg As String = ""

        ' Item IDs and sub-group names are each followed by ';', for example '3;7;'. Objects are
        ' counted as error or good, and the error texts are joined with ';'.
        For Each aitem As RKVGewerkItem In GewerkItems
            ConfIdStr &= aitem.GewerkID & ";"
            ConfNameStr &= aitem.GewerkUntergruppe & ";"
        Next

        If ResultObjects IsNot Nothing Then
            For Each rObj As RKVResultObj In ResultObjects
                If rObj.hasErrors = True Then
                    FehlerObjectCount += 1
                    ErrMsg &= rObj.pErrString & ";"
                Else
                    RKVObjectCount += 1
                End If
            Next
        End If
        ' The joined error text is cut to its first 200 characters.
        If ErrMsg.Length > 200 Then
            ErrMsg = ErrMsg.Substring(0, 200)
        End If

        ' The placeholders are positional, so this list must stay in the same order as the column
        ' list of the INSERT below.
        Dim sqlpa As New List(Of System.Data.Common.DbParameter) From {
            RKVConfigDb.GetNewParameter("UEB_DATE", LogDate),
            RKVConfigDb.GetNewParameter("UEB_TIME", Logtime),
            RKVConfigDb.GetNewParameter("DWG_NAME", AcadDoc.Name),
            RKVConfigDb.GetNewParameter("Username", Environment.UserName),
            RKVConfigDb.GetNewParameter("Computername", My.Computer.Name),
            RKVConfigDb.GetNewParameter("RKVViewExport", If(doRKVViewExport, 1, 0)),
            RKVConfigDb.GetNewParameter("DBExport", If(doDBExport, 1, 0)),
            RKVConfigDb.GetNewParameter("CONFIG_IDS", ConfIdStr),
            RKVConfigDb.GetNewParameter("CONFIG_NAMES", ConfNameStr),
            RKVConfigDb.GetNewParameter("RKVObjects", RKVObjectCount),
            RKVConfigDb.GetNewParameter("ERROR_COUNT", FehlerObjectCount),
            RKVConfigDb.GetNewParameter("ERROR_TEXT", ErrMsg),
            RKVConfigDb.GetNewParameter("DWF_NAME", DWFName),
            RKVConfigDb.GetNewParameter("LAYOUT_NAME", Layoutname),
            RKVConfigDb.GetNewParameter("FMSANLEGEN", tdrawingconfig.FMSAnlegen),
            RKVConfigDb.GetNewParameter("FMSLiegID", tdrawingconfig.FMSLiegID),
            RKVConfigDb.GetNewParameter("FMSLiegName", tdrawingconfig.FMSLiegName),
            RKVConfigDb.GetNewParameter("FMSOBJID", tdrawingconfig.FMSOBJID),
            RKVConfigDb.GetNewParameter("FMSOBJNAME", tdrawingconfig.FMSOBJName),
            RKVConfigDb.GetNewParameter("FMSPLANNAMEID", tdrawingconfig.FMSPlannameID),
            RKVConfigDb.GetNewParameter("FMSPlanname", tdrawingconfig.FMSPlanname),
            RKVConfigDb.GetNewParameter("FMSPlanArt", tdrawingconfig.FMSPlanArt),
            RKVConfigDb.GetNewParameter("FMSPFAD", tdrawingconfig.FMSPFAD),
            RKVConfigDb.GetNewParameter("DWF_PATH", DWFPath),
            RKVConfigDb.GetNewParameter("FMSORGNAME", tdrawingconfig.FMSORGNAME)
                                    }

        ' A configured file name ending in '.webdef', ignoring case, selects the in-memory tables
        ' instead of the database. saveGeomToDB makes the same choice.
        If Not RKVConfigDb.RKVConfig_MdbFullFileName.ToLower Like "*.webdef" Then
            ' The table name carries the %SCHEMA% placeholder and is passed as it is. The
            ' positional parameters follow the column order, as the comment above the list
            ' requires.
            RKVConfigDb.RunNonQueryParams("INSERT INTO %SCHEMA%T_UEBERNAHME_LOG " &
                        "(UEB_DATE,UEB_TIME,DWG_NAME,Username,Computername,RKVViewExport,DBExport,CONFIG_IDS,CONFIG_NAMES,RKVObjects,ERROR_COUNT,ERROR_TEXT,DWF_NAME,LAYOUT_NAME,FMSANLEGEN,FMSLiegID,FMSLiegName,FMSOBJID,FMSObjName,FMSPlannameID,FMSPlanname,FMSPlanArt,FMSPFAD,DWF_PATH,FMSORGNAME) VALUES " &
                        "(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                        False,
                        sqlpa.ToArray)

        Else
            ' The log table is created on first use. saveGeomToDB replaces it on every save, so
            ' log rows added before a later save are dropped.
            If inMemoryTableUebernahme_LOG Is Nothing Then
                inMemoryTableUebernahme_LOG = InMemoryCreateTable_T_UEBERNAHME_LOG()
            End If
            Dim newRow As System.Data.DataRow = inMemoryTableUebernahme_LOG.NewRow()
            newRow("UEB_DATE") = LogDate
            newRow("UEB_TIME") = Logtime
            newRow("DWG_NAME") = AcadDoc.Name
            newRow("Username") = Environment.UserName
            newRow("Computername") = My.Computer.Name
            newRow("RKVViewExport") = If(doRKVViewExport, 1, 0)
            newRow("DBExport") = If(doDBExport, 1, 0)
            newRow("CONFIG_IDS") = ConfIdStr
            newRow("CONFIG_NAMES") = ConfNameStr
            newRow("RKVObjects") = RKVObjectCount
            newRow("ERROR_COUNT") = FehlerObjectCount
            newRow("ERROR_TEXT") = ErrMsg
            newRow("DWF_NAME") = DWFName
            newRow("LAYOUT_NAME") = Layoutname
            newRow("FMSANLEGEN") = tdrawingconfig.FMSAnlegen
            newRow("FMSLiegID") = tdrawingconfig.FMSLiegID
            newRow("FMSLiegName") = tdrawingconfig.FMSLiegName
            newRow("FMSOBJID") = tdrawingconfig.FMSOBJID
            newRow("FMSOBJNAME") = tdrawingconfig.FMSOBJName
            newRow("FMSPLANNAMEID") = tdrawingconfig.FMSPlannameID
            newRow("FMSPlanname") = tdrawingconfig.FMSPlanname
            newRow("FMSPlanArt") = tdrawingconfig.FMSPlanArt
            newRow("FMSPFAD") = tdrawingconfig.FMSPFAD
            newRow("DWF_PATH") = DWFPath
            newRow("FMSORGNAME") = tdrawingconfig.FMSORGNAME
            inMemoryTableUebernahme_LOG.Rows.Add(newRow)
        End If

    End Sub
    ''' <summary>
    ''' Schema of the in-memory area table, with the column names saveGeomToDB writes for areas. ID
    ''' auto-increments from 1, and saveGeomToDB reads it back after Rows.Add as the item id for the
    ''' drawing-ref and geometry rows.
    ''' </summary>
    Public Shared Function InMemoryCreateTable_T_ITEMS_AREAS() As DataTable
        Dim newTable As New DataTable("T_ITEMS_AREA")

        newTable.Columns.Add("ID", GetType(Integer))
        newTable.Columns("ID").AutoIncrement = True
        newTable.Columns("ID").AutoIncrementSeed = 1
        newTable.Columns("ID").AutoIncrementStep = 1
        newTable.Columns.Add("GEWERK_ID", GetType(Integer))
        newTable.Columns.Add("CONFIG_ID", GetType(Integer))
        newTable.Columns.Add("RKV_ID", GetType(String))
        newTable.Columns.Add("DWG_NAME", GetType(String))
        newTable.Columns.Add("HANDLE", GetType(String))
        newTable.Columns.Add("LAYERNAME", GetType(String))
        newTable.Columns.Add("UPDATE_DATE", GetType(String))
        newTable.Columns.Add("UPDATE_TIME", GetType(String))
        newTable.Columns.Add("UPDATE_USER", GetType(String))
        newTable.Columns.Add("END_DATE", GetType(String))
        newTable.Columns.Add("AREA_X1", GetType(Double))
        newTable.Columns.Add("AREA_X2", GetType(Double))
        newTable.Columns.Add("AREA_Y1", GetType(Double))
        newTable.Columns.Add("AREA_Y2", GetType(Double))
        newTable.Columns.Add("ATTRIBUTES", GetType(String))
        newTable.Columns.Add("AREA", GetType(Double))
        newTable.Columns.Add("FMS_EDIT", GetType(String))
        newTable.Columns.Add("RKV_EDIT", GetType(String))
        newTable.Columns.Add("METADATA", GetType(String))

        Return newTable
    End Function
    ''' <summary>
    ''' Point table: the shared item columns plus the block's layer, position, rotation, scale and
    ''' name. ID auto-increments from 1.
    ''' </summary>
    Public Shared Function InMemoryCreateTable_T_ITEMS_Point() As DataTable
        Dim newTable As New DataTable("T_ITEMS_POINT")
        Dim colID As New DataColumn("ID", GetType(Integer))
        colID.AutoIncrement = True
        colID.AutoIncrementSeed = 1
        colID.AutoIncrementStep = 1
        newTable.Columns.Add(colID)
        newTable.Columns.Add("GEWERK_ID", GetType(Integer))
        newTable.Columns.Add("CONFIG_ID", GetType(Integer))
        newTable.Columns.Add("RKV_ID", GetType(String))
        newTable.Columns.Add("DWG_NAME", GetType(String))
        newTable.Columns.Add("HANDLE", GetType(String))
        newTable.Columns.Add("LAYERNAME", GetType(String))
        newTable.Columns.Add("UPDATE_DATE", GetType(String))
        newTable.Columns.Add("UPDATE_TIME", GetType(String))
        newTable.Columns.Add("UPDATE_USER", GetType(String))
        newTable.Columns.Add("END_DATE", GetType(String))
        newTable.Columns.Add("AREA_X1", GetType(Double))
        newTable.Columns.Add("AREA_X2", GetType(Double))
        newTable.Columns.Add("AREA_Y1", GetType(Double))
        newTable.Columns.Add("AREA_Y2", GetType(Double))
        newTable.Columns.Add("ATTRIBUTES", GetType(String))
        newTable.Columns.Add("BL_NAME", GetType(String))
        newTable.Columns.Add("BL_LAYER", GetType(String))
        newTable.Columns.Add("X", GetType(Double))
        newTable.Columns.Add("Y", GetType(Double))
        newTable.Columns.Add("Z", GetType(Double))
        newTable.Columns.Add("ROTATE", GetType(Double))
        newTable.Columns.Add("SCALE_X", GetType(Double))
        newTable.Columns.Add("SCALE_Y", GetType(Double))
        newTable.Columns.Add("SCALE_Z", GetType(Double))
        newTable.Columns.Add("FMS_EDIT", GetType(String))
        newTable.Columns.Add("RKV_EDIT", GetType(String))
        newTable.Columns.Add("METADATA", GetType(String))

        Return newTable
    End Function
    ''' <summary>
    ''' Line table: the shared item columns plus start and end coordinates. ID auto-increments from
    ''' 1.
    ''' </summary>
    Public Shared Function InMemoryCreateTable_T_ITEMS_Line() As DataTable
        Dim newTable As New DataTable("T_ITEMS_LINE")
        Dim colID As New DataColumn("ID", GetType(Integer))
        colID.AutoIncrement = True
        colID.AutoIncrementSeed = 1
        colID.AutoIncrementStep = 1
        newTable.Columns.Add(colID)
        newTable.Columns.Add("GEWERK_ID", GetType(Integer))
        newTable.Columns.Add("CONFIG_ID", GetType(Integer))
        newTable.Columns.Add("RKV_ID", GetType(String))
        newTable.Columns.Add("DWG_NAME", GetType(String))
        newTable.Columns.Add("HANDLE", GetType(String))
        newTable.Columns.Add("LAYERNAME", GetType(String))
        newTable.Columns.Add("UPDATE_DATE", GetType(String))
        newTable.Columns.Add("UPDATE_TIME", GetType(String))
        newTable.Columns.Add("UPDATE_USER", GetType(String))
        newTable.Columns.Add("END_DATE", GetType(String))
        newTable.Columns.Add("AREA_X1", GetType(Double))
        newTable.Columns.Add("AREA_X2", GetType(Double))
        newTable.Columns.Add("AREA_Y1", GetType(Double))
        newTable.Columns.Add("AREA_Y2", GetType(Double))
        newTable.Columns.Add("START_HANDLE", GetType(String))
        newTable.Columns.Add("START_X", GetType(Double))
        newTable.Columns.Add("START_Y", GetType(Double))
        newTable.Columns.Add("START_Z", GetType(Double))
        newTable.Columns.Add("END_HANDLE", GetType(String))
        newTable.Columns.Add("END_X", GetType(Double))
        newTable.Columns.Add("END_Y", GetType(Double))
        newTable.Columns.Add("END_Z", GetType(Double))
        newTable.Columns.Add("ATTRIBUTES", GetType(String))
        newTable.Columns.Add("FMS_EDIT", GetType(String))
        newTable.Columns.Add("RKV_EDIT", GetType(String))
        newTable.Columns.Add("METADATA", GetType(String))
        Return newTable
    End Function
    ''' <summary>
    ''' The column names differ from saveLog's only in case, for example USERNAME and Username. A
    ''' DataTable finds a column by name regardless of case as long as no two names differ only in
    ''' case.
    ''' </summary>
    Public Shared Function InMemoryCreateTable_T_UEBERNAHME_LOG() As DataTable
        Dim newTable As New DataTable("T_UEBERNAHME_LOG")
        newTable.Columns.Add("UEB_DATE", GetType(String))
        newTable.Columns.Add("UEB_TIME", GetType(String))
        newTable.Columns.Add("DWG_NAME", GetType(String))
        newTable.Columns.Add("USERNAME", GetType(String))
        newTable.Columns.Add("COMPUTERNAME", GetType(String))
        newTable.Columns.Add("RKVVIEWEXPORT", GetType(Boolean))
        newTable.Columns.Add("DBEXPORT", GetType(Boolean))
        newTable.Columns.Add("CONFIG_IDS", GetType(String))
        newTable.Columns.Add("CONFIG_NAMES", GetType(String))
        newTable.Columns.Add("RKVOBJECTS", GetType(Integer))
        newTable.Columns.Add("ERROR_COUNT", GetType(Integer))
        newTable.Columns.Add("ERROR_TEXT", GetType(String))
        newTable.Columns.Add("LAYOUT_NAME", GetType(String))
        newTable.Columns.Add("DWF_NAME", GetType(String))
        newTable.Columns.Add("FMSAnlegen", GetType(String))
        newTable.Columns.Add("FMSLiegID", GetType(String))
        newTable.Columns.Add("FMSLiegName", GetType(String))
        newTable.Columns.Add("FMSOBJID", GetType(String))
        newTable.Columns.Add("FMSOBJName", GetType(String))
        newTable.Columns.Add("FMSPlanname", GetType(String))
        newTable.Columns.Add("FMSPlanArt", GetType(String))
        newTable.Columns.Add("FMSPFAD", GetType(String))
        newTable.Columns.Add("FMSPlanNameID", GetType(String))
        newTable.Columns.Add("DWF_PATH", GetType(String))
        newTable.Columns.Add("FMSORGNAME", GetType(String))
        Return newTable
    End Function

    ''' <summary>
    ''' ID is the primary key and auto-increments. GEWERK_ID, CONFIG_ID, DWG_NAME, DWF_NAME,
    ''' LAYOUT_QUAL and ITEM_ID do not allow DBNull, so a row that lacks any of them is rejected
    ''' when it is added.
    ''' </summary>
    Public Shared Function InMemoryCreateTable_T_ITEMS_DrawingRef() As DataTable
        Dim newTable As New DataTable("T_ITEMS_DRAWING_REF")
        Dim idCol As New DataColumn("ID", GetType(Integer))
        idCol.AutoIncrement = True
        idCol.AutoIncrementSeed = 1
        idCol.AutoIncrementStep = 1
        idCol.AllowDBNull = False
        newTable.Columns.Add(idCol)
        newTable.Columns.Add("HID", GetType(String))
        newTable.Columns.Add("GEWERK_ID", GetType(Integer)).AllowDBNull = False
        newTable.Columns.Add("CONFIG_ID", GetType(Integer)).AllowDBNull = False
        newTable.Columns.Add("RKV_ID", GetType(String))
        newTable.Columns.Add("DWG_NAME", GetType(String)).AllowDBNull = False
        newTable.Columns.Add("DWF_NAME", GetType(String)).AllowDBNull = False
        newTable.Columns.Add("HANDLE", GetType(String))
        newTable.Columns.Add("END_DATE", GetType(String))
        newTable.Columns.Add("UPDATE_DATE", GetType(String))
        newTable.Columns.Add("UPDATE_TIME", GetType(String))
        newTable.Columns.Add("UPDATE_USER", GetType(String))
        newTable.Columns.Add("LAYOUT", GetType(String))
        newTable.Columns.Add("LAYOUT_QUAL", GetType(Integer)).AllowDBNull = False
        newTable.Columns.Add("OBJTYPE", GetType(String))
        newTable.Columns.Add("ITEM_ID", GetType(Integer)).AllowDBNull = False
        newTable.Columns.Add("METADATA", GetType(String))
        ' Primärschlüssel festlegen
        newTable.PrimaryKey = New DataColumn() {idCol}
        Return newTable
    End Function
    ''' <summary>
    ''' GEOM_TYPE holds one character, written as 'P', 'L' or 'A' by saveGeomToDB. ID is not
    ''' generated; the caller sets it to the item's id.
    ''' </summary>
    Public Shared Function InMemoryCreateTable_T_ITEMS_Geom() As DataTable
        Dim newTable As New DataTable("T_ITEMS_GEOM")
        newTable.Columns.Add("ID", GetType(Integer)).AllowDBNull = False
        Dim geometryTypeColumn As New DataColumn("GEOM_TYPE", GetType(String))
        geometryTypeColumn.MaxLength = 1
        geometryTypeColumn.AllowDBNull = False
        newTable.Columns.Add(geometryTypeColumn)
        newTable.Columns.Add("GEOM_TEXT", GetType(String)).AllowDBNull = False
        newTable.Columns.Add("GEOMANN_TEXT", GetType(String))
        newTable.Columns.Add("RKV_ID", GetType(String))
        newTable.Columns.Add("DWG_NAME", GetType(String))
        newTable.Columns.Add("ATTRIBUTES", GetType(String))
        newTable.Columns.Add("GEWERK_ID", GetType(Integer))
        newTable.Columns.Add("EBENE", GetType(String))
        Return newTable
    End Function
    ''' <summary>
    ''' Splits on commas while keeping single-quoted fields whole. A quoted match loses its quotes
    ''' and keeps its inner text untrimmed; an unquoted run is trimmed. "a,'b,c',d" gives a | b,c |
    ''' d. Consecutive commas produce no empty field.
    ''' </summary>
    Private Shared Function SplitCsvRespectingQuotes(input As String) As List(Of String)
        Dim fields As New List(Of String)()


        ' Regular Expression, um CSV-Felder aufzuteilen
        Dim pattern As String = "'([^']*)'|([^,]+)"

        Dim matches As MatchCollection = Regex.Matches(input, pattern)

        ' Füge alle übereinstimmenden Felder zur Liste hinzu
        For Each m As Match In matches
            If m.Groups(1).Success Then
                ' Feld mit Anführungszeichen
                fields.Add(m.Groups(1).Value)
            ElseIf m.Groups(2).Success Then
                ' Feld ohne Anführungszeichen
                fields.Add(m.Groups(2).Value.Trim())
            End If
        Next

        Return fields

    End Function
    '============================================================================================================
    Public Shared Function saveGeomToDB(ByRef AcadDoc As Document,
                                        ByRef AttTransColl As Collection,
                                        ByRef ResultObjects As List(Of RKVResultObj),
                                        ByRef RKVSettings As RKVSettings) As Boolean
        '============================================================================================================
        Dim result As Boolean = True
        ' Saves all results of a run. New or changed host objects are inserted, and xref objects
        ' too when RKVConfig_Xref2DB is set, each with its item row, layout references and an
        ' optional geometry row. Objects found unchanged get new update stamps and END_DATE
        ' cleared. Failures are logged, set the result to False and let the loop continue.
        Dim db As Database = Nothing
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Try

            ' Date and time are formatted once per save, as 'yyyyMMdd' and 'HHmm', and shared by
            ' every row written.
            Dim CDateStr As String = Format(Now, "yyyyMMdd")
            Dim CTimeStr As String = Format(Now, "HHmm")
            ' In '.webdef' mode all six in-memory tables, including the log, are replaced with
            ' empty ones.
            If RKVConfigDb.RKVConfig_MdbFullFileName.ToLower Like "*.webdef" Then
                inMemoryTableAreas = InMemoryCreateTable_T_ITEMS_AREAS()
                inMemoryTableGeom = InMemoryCreateTable_T_ITEMS_Geom()
                inMemoryTableLine = InMemoryCreateTable_T_ITEMS_Line()
                inMemoryTablePoint = InMemoryCreateTable_T_ITEMS_Point()
                inMemoryTableDrawingRef = InMemoryCreateTable_T_ITEMS_DrawingRef()
                inMemoryTableUebernahme_LOG = InMemoryCreateTable_T_UEBERNAHME_LOG()
            End If
            db = AcadDoc.Database
            ' The host transaction is used for reading only. It is never committed, and Finally
            ' disposes it.
            ta = db.TransactionManager.StartTransaction()

            For Each resObj As RKVResultObj In ResultObjects
                Dim xrefTrAct = ta
                If resObj.pIsFromXRef Then
                    xrefTrAct = RKVConfigDb.GetXrefTrAct(resObj.XRefDwgName, resObj.XRefHandle)
                End If
                ' In '.webdef' mode every eligible object is inserted without checking for earlier
                ' rows.
                If Not resObj.pIsFromXRef OrElse (resObj.pIsFromXRef AndAlso RKVSettings.RKVConfig_Xref2DB) Then
                    Dim doInsert As Boolean = False
                    If Not RKVConfigDb.RKVConfig_MdbFullFileName.ToLower Like "*.webdef" Then
                        doInsert = Not IsAlreadyinDB(resObj, AcadDoc, xrefTrAct)
                    Else
                        doInsert = True
                    End If
                    If doInsert Then
                        Dim tExtents As Extents3d = resObj.getExtents(xrefTrAct, GetType(RKVResultPoint).Equals(resObj.GetType))
                        Dim doSave As Boolean = True
                        Dim sqlInsert As String = ""
                        ' The list starts with " (" and gets its closing ")" before the insert. Column names
                        ' and sqlVals must stay in the same order, index by index.
                        Dim sqlIdx As String = " (GEWERK_ID,CONFIG_ID,DWG_NAME,HANDLE,LAYERNAME,UPDATE_DATE,UPDATE_TIME,AREA_X1,AREA_Y1,AREA_X2,AREA_Y2,UPDATE_USER,RKV_EDIT,METADATA"
                        ' The 14 base values match the 14 base columns one to one, and each case
                        ' below appends columns and values in the same order. An area, for
                        ' instance, adds ',AREA,ATTRIBUTES' with two values, then ',RKV_ID' with
                        ' one more when IDisOK.
                        Dim sqlVals As New List(Of Object) From {
                            resObj.pGewerkID, resObj.pConfigID,
                            DbText(getAcadDocFileName(AcadDoc)), Hex(resObj.pOrigEntID.Handle.Value), DbText(resObj.getLayerName(xrefTrAct)),
                            CDateStr, CTimeStr, tExtents.MinPoint.X, tExtents.MinPoint.Y,
                            tExtents.MaxPoint.X, tExtents.MaxPoint.Y, DbText(Environment.UserName), "N", DbText(resObj.Metadata)
                        }
                        Select Case resObj.GetType.ToString
                            '===================================================================================================================================
                            Case GetType(RKVResultArea).ToString
                                '===================================================================================================================================
                                sqlInsert = pSqlSaveStr_Area
                                Dim Areaobj As RKVResultArea = resObj
                                sqlIdx &= ",AREA,ATTRIBUTES"
                                ' An area's ATTRIBUTES always ends with its boundary length. A
                                ' length of 12.5 adds 'UfLinieLaenge:12.500\n', where '\n' is two
                                ' literal characters.
                                sqlVals.Add(Areaobj.getArea(xrefTrAct))
                                Dim attXstr As String = Areaobj.getAttributesSqlStr(xrefTrAct, AttTransColl)
                                If attXstr IsNot Nothing AndAlso attXstr.Length > 0 Then
                                    sqlVals.Add(attXstr & "UfLinieLaenge:" & Dbl2Str(Areaobj.getLength(xrefTrAct), 3) & "\n")
                                Else
                                    sqlVals.Add("UfLinieLaenge:" & Dbl2Str(Areaobj.getLength(xrefTrAct), 3) & "\n")
                                End If

                                ' When IDisOK is False, RKV_ID is left out of the column list
                                ' entirely.
                                If Areaobj.IDisOK Then
                                    sqlIdx &= ",RKV_ID"
                                    sqlVals.Add(DbText(Areaobj.pIDResultValue))
                                End If
                                '===================================================================================================================================
                            Case GetType(RKVResultLine).ToString
                                '===================================================================================================================================
                                sqlInsert = pSqlSaveStr_Line
                                Dim Lineobj As RKVResultLine = resObj
                                ' The returned array must hold at least two points: index 0 is the
                                ' start and index 1 the end.
                                Dim startEndAry As Geometry.Point3d() = Lineobj.getPntsStartEnd(xrefTrAct)
                                sqlIdx &= ",START_X,START_Y,START_Z,END_X,END_Y,END_Z"
                                sqlVals.AddRange(New Object() {startEndAry(0).X, startEndAry(0).Y, startEndAry(0).Z})
                                sqlVals.AddRange(New Object() {startEndAry(1).X, startEndAry(1).Y, startEndAry(1).Z})
                                '===================================================================================================================================
                            Case GetType(RKVResultPoint).ToString
                                '===================================================================================================================================
                                sqlInsert = pSqlSaveStr_Point
                                Dim Ptobj As RKVResultPoint = resObj
                                Dim tPosition As Geometry.Point3d = Ptobj.getPosition(xrefTrAct)
                                Dim tRotation As Double = Ptobj.getRotation(xrefTrAct)
                                Dim tScale As Geometry.Scale3d = Ptobj.getScale(xrefTrAct)
                                sqlIdx &= ",BL_LAYER,X,Y,Z,ROTATE,SCALE_X,SCALE_Y,SCALE_Z,BL_NAME,ATTRIBUTES"
                                sqlVals.Add(DbText(resObj.getLayerName(xrefTrAct)))
                                sqlVals.AddRange(New Object() {tPosition.X, tPosition.Y, tPosition.Z})
                                ' Rotation is converted to the configured unit and direction by
                                ' convertRotation.
                                sqlVals.Add(convertRotation(tRotation, RKVSettings))
                                sqlVals.AddRange(New Object() {tScale.X, tScale.Y, tScale.Z})
                                sqlVals.Add(DbText(Ptobj.getBlockName(xrefTrAct)))
                                Dim attXstr As String = Ptobj.getAttributesSqlStr(xrefTrAct, AttTransColl)
                                If attXstr IsNot Nothing AndAlso attXstr.Length > 0 Then
                                    sqlVals.Add(attXstr)
                                Else

                                    sqlVals.Add("")
                                End If
                                If Ptobj.IDisOK Then
                                    sqlIdx &= ",RKV_ID"
                                    sqlVals.Add(DbText(Ptobj.pIDResultValue))
                                End If

                                '===================================================================================================================================
                            Case GetType(RKVResultLabel).ToString
                                '===================================================================================================================================
                                doSave = False
                                '===================================================================================================================================
                            Case GetType(RKVResultErrorObj).ToString
                                '===================================================================================================================================
                                doSave = False
                                '===================================================================================================================================
                            Case Else
                                '===================================================================================================================================
                                MessageAdd("Fehler beim Speichern in Datenbank, unbekanntes Geometrieelement",
                                           "TORTERIO.RKV.RKVGeomLib.saveGeomToDB", Nothing, MsgTypes.Error)
                                doSave = False
                                '===================================================================================================================================
                        End Select


                        ' Only points, lines and areas arrive here with doSave True. Labels and
                        ' error objects are skipped silently, and unknown types are skipped after
                        ' a logged message.
                        If doSave = True Then
                            sqlIdx &= ")"
                            '-----------------------------
                            Try

                                ' The column names are recovered by cutting the leading ' (' and
                                ' the trailing ')': for ' (A,B)' the substring is 'A,B'.
                                Dim cols() As String = sqlIdx.Substring(2, sqlIdx.Length - 3).Split(",")
                                Dim res As Boolean = False
                                Dim newId As Integer
                                If Not RKVConfigDb.RKVConfig_MdbFullFileName.ToLower Like "*.webdef" Then
                                    Dim sqlMarks As String = ""
                                    Dim sqlPa As New List(Of System.Data.Common.DbParameter)
                                    For i As Integer = 0 To cols.Length - 1
                                        ' One positional '?' per column. The parameters are added
                                        ' in column order because positional markers bind by
                                        ' position.
                                        sqlMarks &= If(i = 0, "?", ",?")
                                        sqlPa.Add(RKVConfigDb.GetNewParameter(cols(i), sqlVals(i)))
                                    Next
                                    Dim sql As String = sqlInsert & " " & sqlIdx & " VALUES (" & sqlMarks & ")"
                                    res = RKVConfigDb.RunNonQueryParams(sql, True, sqlPa.ToArray)
                                Else
                                    Dim tt() As Object = sqlVals.ToArray
                                    Dim typ As String = resObj.GetType.ToString
                                    If GetType(RKVResultArea).ToString = typ Then
                                        Dim newRow As System.Data.DataRow = inMemoryTableAreas.NewRow()
                                        ' In-memory rows are filled from the same aligned lists.
                                        ' The row's ID already holds its auto-increment value.
                                        For i As Integer = 0 To cols.Count - 1
                                            newRow(cols(i)) = tt(i)
                                        Next
                                        inMemoryTableAreas.Rows.Add(newRow)
                                        newId = newRow("ID")
                                    ElseIf GetType(RKVResultLine).ToString = typ Then
                                        Dim newRow As System.Data.DataRow = inMemoryTableLine.NewRow()
                                        For i As Integer = 0 To cols.Count - 1
                                            newRow(cols(i)) = tt(i)
                                        Next
                                        inMemoryTableLine.Rows.Add(newRow)
                                        newId = newRow("ID")
                                    ElseIf GetType(RKVResultPoint).ToString = typ Then
                                        Dim newRow As System.Data.DataRow = inMemoryTablePoint.NewRow()
                                        For i As Integer = 0 To cols.Count - 1
                                            newRow(cols(i)) = tt(i)
                                        Next
                                        inMemoryTablePoint.Rows.Add(newRow)
                                        newId = newRow("ID")
                                    End If
                                    res = True

                                End If
                                If res = False Then
                                    MessageAdd("Fehler beim Speichern in Datenbank, SQL-INSERT ergab 0 Anfügungen",
                                                          "TORTERIO.RKV.RKVGeomLib.saveGeomToDB", Nothing, MsgTypes.Error)
                                Else
                                    Dim typeTable As String = ""


                                    Select Case resObj.GetType.ToString
                                        '===================================================================================================================================
                                        Case GetType(RKVResultPoint).ToString
                                            '===================================================================================================================================
                                            typeTable = RKVDataTableNames(0)
                                        Case GetType(RKVResultLine).ToString
                                            typeTable = RKVDataTableNames(1)
                                        Case GetType(RKVResultArea).ToString
                                            typeTable = RKVDataTableNames(2)
                                    End Select
                                    Dim itemNewId As Integer = 0
                                    If Not RKVConfigDb.RKVConfig_MdbFullFileName.ToLower Like "*.webdef" Then
                                        ' Outside '.webdef' mode, the new item id is the highest
                                        ' ID in the item table just after the insert.
                                        itemNewId = Val(RKVConfigDb.RunSkalar("Select MAX(ID) from " & typeTable))
                                    Else
                                        itemNewId = newId
                                    End If
                                    ' One drawing-ref row is written per layout entry. Each points
                                    ' to the item id and carries the layout name, the DWF name,
                                    ' and Val as LAYOUT_QUAL.
                                    If resObj.Layouts IsNot Nothing AndAlso resObj.Layouts.Count > 0 Then
                                        '' Drawing-Ref Tabelle belegen

                                        For Each itemKvp As KeyValuePair(Of String, TORTERIOLayoutBewert) In resObj.Layouts
                                            Dim tLayout As TORTERIOLayoutBewert = itemKvp.Value
                                            Dim sqlRef As String = "insert into " & RKVDataTableNames(4) & "(ITEM_ID, HID, GEWERK_ID, CONFIG_ID, RKV_ID, DWG_NAME, DWF_NAME, HANDLE, UPDATE_DATE, UPDATE_TIME, UPDATE_USER, LAYOUT, LAYOUT_QUAL,OBJTYPE) "
                                            sqlRef &= " VALUES "
                                            sqlRef &= "(?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                                            If Not RKVConfigDb.RKVConfig_MdbFullFileName.ToLower Like "*.webdef" Then
                                                RKVConfigDb.RunNonQueryParams(sqlRef, True, New System.Data.Common.DbParameter() {
                                                    RKVConfigDb.GetNewParameter("ITEM_ID", itemNewId),
                                                    RKVConfigDb.GetNewParameter("HID", DbText(resObj.IDValue_HID)),
                                                    RKVConfigDb.GetNewParameter("GEWERK_ID", resObj.GewerkID),
                                                    RKVConfigDb.GetNewParameter("CONFIG_ID", resObj.ConfigID),
                                                    RKVConfigDb.GetNewParameter("RKV_ID", DbText(resObj.IDValue)),
                                                    RKVConfigDb.GetNewParameter("DWG_NAME", DbText(resObj.pAcadDocName)),
                                                    RKVConfigDb.GetNewParameter("DWF_NAME", DbText(tLayout.dwfName)),
                                                    RKVConfigDb.GetNewParameter("HANDLE", Hex(resObj.pOrigEntID.Handle.Value)),
                                                    RKVConfigDb.GetNewParameter("UPDATE_DATE", CDateStr),
                                                    RKVConfigDb.GetNewParameter("UPDATE_TIME", CTimeStr),
                                                    RKVConfigDb.GetNewParameter("UPDATE_USER", DbText(Environment.UserName)),
                                                    RKVConfigDb.GetNewParameter("LAYOUT", DbText(tLayout.LayoutName)),
                                                    RKVConfigDb.GetNewParameter("LAYOUT_QUAL", tLayout.Val),
                                                    RKVConfigDb.GetNewParameter("OBJTYPE", DbText(resObj.Type))
                                                })
                                            Else
                                                itemNewId = newId
                                                Dim row As DataRow = inMemoryTableDrawingRef.NewRow()
                                                row("ITEM_ID") = itemNewId
                                                row("HID") = resObj.IDValue_HID
                                                row("GEWERK_ID") = resObj.GewerkID
                                                row("CONFIG_ID") = resObj.ConfigID
                                                row("RKV_ID") = resObj.IDValue
                                                row("DWG_NAME") = resObj.pAcadDocName
                                                row("DWF_NAME") = tLayout.dwfName
                                                row("HANDLE") = Hex(resObj.pOrigEntID.Handle.Value)
                                                row("UPDATE_DATE") = CDateStr
                                                row("UPDATE_TIME") = CTimeStr
                                                row("UPDATE_USER") = Environment.UserName
                                                row("LAYOUT") = tLayout.LayoutName
                                                row("LAYOUT_QUAL") = tLayout.Val
                                                row("OBJTYPE") = resObj.Type
                                                inMemoryTableDrawingRef.Rows.Add(row)
                                            End If
                                        Next
                                    End If
                                    ' Geometry rows use WKT with '.' as decimal separator, so the
                                    ' commas of culture formatting are replaced: 12,5 becomes
                                    ' 12.5. Points keep Z; lines and polygons use X and Y only.
                                    If RKVSettings.RKVConfig_WriteGeometrytable Then
                                        Dim sqlGeom As String = ""
                                        ' geometry::STGeomFromText('POLYGON ((10 10, 10 20, 20 20))', 0)

                                        Select Case resObj.GetType.ToString
                                            '===================================================================================================================================
                                            Case GetType(RKVResultPoint).ToString
                                                '===================================================================================================================================
                                                If Not RKVConfigDb.RKVConfig_MdbFullFileName.ToLower Like "*.webdef" Then
                                                    typeTable = RKVDataTableNames(0)
                                                    ' For the database, the coordinates are concatenated
                                                    ' into the SQL text as a geometry::STPointFromText
                                                    ' call with SRID 0. Only RKV_ID and DWG_NAME are
                                                    ' passed as parameters.
                                                    sqlGeom = "INSERT INTO " & RKVDataTableNames(5) & " (ID ,GEOM_TYPE, GEOM,RKV_ID,DWG_NAME) VALUES (" & itemNewId & ", 'P', geometry::STPointFromText('POINT ("
                                                    Dim tPnt As Point3d = CType(resObj, RKVResultPoint).Point
                                                    sqlGeom &= tPnt.X.ToString.Replace(",", ".") & " " & tPnt.Y.ToString.Replace(",", ".") & " " & tPnt.Z.ToString.Replace(",", ".")
                                                    sqlGeom &= ")', 0), ?, ?);"
                                                    RKVConfigDb.RunNonQueryParams(sqlGeom, True, New System.Data.Common.DbParameter() {
                                                        RKVConfigDb.GetNewParameter("RKV_ID", DbText(resObj.IDValue)),
                                                        RKVConfigDb.GetNewParameter("DWG_NAME", DbText(resObj.pAcadDocName))
                                                    })
                                                Else
                                                    Dim tPnt As Point3d = CType(resObj, RKVResultPoint).Point
                                                    ' In-memory points are built as 'Point(x y z) ' text
                                                    ' and normalised through SqlGeometry. GEOMANN_TEXT
                                                    ' stays empty for points and lines.
                                                    Dim Pointst As String = "Point("
                                                    Pointst &= tPnt.X.ToString.Replace(",", ".") & " " & tPnt.Y.ToString.Replace(",", ".") & " " & tPnt.Z.ToString.Replace(",", ".")
                                                    Pointst &= ") "

                                                    Dim newRow As System.Data.DataRow = inMemoryTableGeom.NewRow()
                                                    newRow("ID") = itemNewId
                                                    newRow("GEOM_TYPE") = "P"
                                                    ' SqlGeometry parses the WKT and stores its
                                                    ' normalised text. Invalid text throws and is caught
                                                    ' by the Catch of this object below.
                                                    newRow("GEOM_TEXT") = Microsoft.SqlServer.Types.SqlGeometry.STGeomFromText(New SqlTypes.SqlChars(New SqlTypes.SqlString(Pointst)),
                                                                                                              0).ToString
                                                    newRow("GEOMANN_TEXT") = ""
                                                    newRow("RKV_ID") = resObj.IDValue
                                                    newRow("DWG_NAME") = resObj.pAcadDocName

                                                    inMemoryTableGeom.Rows.Add(newRow)
                                                End If

                                                '---------------------------------------------------------------------------------------------------------------------------------------------------------------
                                            Case GetType(RKVResultLine).ToString
                                                '---------------------------------------------------------------------------------------------------------------------------------------------------------------
                                                typeTable = RKVDataTableNames(1)
                                                ' The database statement and the in-memory text are
                                                ' built in the same loop, and the trailing comma is
                                                ' cut from each before the closing parenthesis.
                                                ' Vertices (0,0) and (3,4) give 'LINESTRING (0 0,3
                                                ' 4)'.
                                                sqlGeom = "INSERT INTO " & RKVDataTableNames(5) & " (ID ,GEOM_TYPE, GEOM,RKV_ID,DWG_NAME) VALUES (" & itemNewId & ", 'L', geometry::STGeomFromText('LINESTRING ("
                                                Dim trkvColl As Teigha.Geometry.Point3dCollection = resObj.getSegmentedVertizes(xrefTrAct, RKVSettings.RKVImport_Hatch2OutlineSegDist)
                                                Dim Linest As String = "LINESTRING ("
                                                For Each trkvPt As Teigha.Geometry.Point3d In trkvColl
                                                    sqlGeom &= trkvPt.X.ToString.Replace(",", ".") & " " & trkvPt.Y.ToString.Replace(",", ".") & ","
                                                    Linest &= trkvPt.X.ToString.Replace(",", ".") & " " & trkvPt.Y.ToString.Replace(",", ".") & ","
                                                Next
                                                sqlGeom = sqlGeom.Substring(0, sqlGeom.Length - 1)
                                                sqlGeom &= ")', 0), ?, ?);"
                                                If Not RKVConfigDb.RKVConfig_MdbFullFileName.ToLower Like "*.webdef" Then
                                                    RKVConfigDb.RunNonQueryParams(sqlGeom, True, New System.Data.Common.DbParameter() {
                                                        RKVConfigDb.GetNewParameter("RKV_ID", DbText(resObj.IDValue)),
                                                        RKVConfigDb.GetNewParameter("DWG_NAME", DbText(resObj.pAcadDocName))
                                                    })
                                                Else
                                                    Dim newRow As System.Data.DataRow = inMemoryTableGeom.NewRow()
                                                    newRow("ID") = itemNewId
                                                    newRow("GEOM_TYPE") = "L"
                                                    newRow("GEOM_TEXT") = Microsoft.SqlServer.Types.SqlGeometry.STGeomFromText(New SqlTypes.SqlChars(New SqlTypes.SqlString(Linest.Substring(0, Linest.Length - 1) & ")")),
                                                                                                              0).ToString
                                                    newRow("GEOMANN_TEXT") = ""
                                                    newRow("RKV_ID") = resObj.IDValue
                                                    newRow("DWG_NAME") = resObj.pAcadDocName
                                                    inMemoryTableGeom.Rows.Add(newRow)
                                                End If

                                                '----------------------------------------------------------------------------------------------------------------------------------------------------------------
                                            Case GetType(RKVResultArea).ToString
                                                '----------------------------------------------------------------------------------------------------------------------------------------------------------------
                                                typeTable = RKVDataTableNames(2)
                                                ' Area geometry is written only when the area has a
                                                ' label. The first label's point becomes the
                                                ' annotation point; unlabelled areas get no geometry
                                                ' row.
                                                If CType(resObj, RKVResultArea).Labels IsNot Nothing AndAlso CType(resObj, RKVResultArea).Labels.Count > 0 Then
                                                    If Not RKVConfigDb.RKVConfig_MdbFullFileName.ToLower Like "*.webdef" Then
                                                        sqlGeom = "INSERT INTO " & RKVDataTableNames(5) & " (ID ,GEOM_TYPE, GEOM,GEOMANN,RKV_ID,DWG_NAME) VALUES (" & itemNewId & ", 'A', geometry::STGeomFromText('POLYGON (("
                                                        Dim trkvColl As Teigha.Geometry.Point3dCollection = resObj.getSegmentedVertizes(xrefTrAct, RKVSettings.RKVImport_Hatch2OutlineSegDist)
                                                        For Each trkvPt As Teigha.Geometry.Point3d In trkvColl
                                                            sqlGeom &= trkvPt.X.ToString.Replace(",", ".") & " " & trkvPt.Y.ToString.Replace(",", ".") & ","
                                                        Next
                                                        ' The first vertex is repeated to close the ring.
                                                        ' (0,0), (4,0), (4,3) give 'POLYGON ((0 0,4 0,4 3,0
                                                        ' 0))'.
                                                        sqlGeom &= trkvColl(0).X.ToString.Replace(",", ".") & " " & trkvColl(0).Y.ToString.Replace(",", ".")
                                                        sqlGeom &= "))', 0),"
                                                        sqlGeom &= " geometry::STPointFromText('POINT (" & CType(resObj, RKVResultArea).Labels(0).Point.X.ToString.Replace(",", ".") & " " & CType(resObj, RKVResultArea).Labels(0).Point.Y.ToString.Replace(",", ".") & ")', 0),  ?, ?);"
                                                        RKVConfigDb.RunNonQueryParams(sqlGeom, True, New System.Data.Common.DbParameter() {
                                                            RKVConfigDb.GetNewParameter("RKV_ID", DbText(resObj.IDValue)),
                                                            RKVConfigDb.GetNewParameter("DWG_NAME", DbText(resObj.pAcadDocName))
                                                        })
                                                    Else
                                                        Dim Labelst As String = "POINT ("
                                                        Labelst &= CType(resObj, RKVResultArea).Labels(0).Point.X.ToString.Replace(",", ".") & " " & CType(resObj, RKVResultArea).Labels(0).Point.Y.ToString.Replace(",", ".")
                                                        Labelst &= ")"
                                                        Dim Geomst As String = "POLYGON (("
                                                        Dim trkvColl As Teigha.Geometry.Point3dCollection = resObj.getSegmentedVertizes(xrefTrAct, RKVSettings.RKVImport_Hatch2OutlineSegDist)
                                                        For Each trkvPt As Teigha.Geometry.Point3d In trkvColl
                                                            Geomst &= trkvPt.X.ToString.Replace(",", ".") & " " & trkvPt.Y.ToString.Replace(",", ".") & ","
                                                        Next
                                                        Geomst &= trkvColl(0).X.ToString.Replace(",", ".") & " " & trkvColl(0).Y.ToString.Replace(",", ".")
                                                        Geomst &= "))"

                                                        Dim newRow As System.Data.DataRow = inMemoryTableGeom.NewRow()
                                                        newRow("ID") = itemNewId
                                                        newRow("GEOM_TYPE") = "A"
                                                        newRow("GEOM_TEXT") = Microsoft.SqlServer.Types.SqlGeometry.STGeomFromText(New SqlTypes.SqlChars(New SqlTypes.SqlString(Geomst)),
                                                                                                              0).ToString
                                                        newRow("GEOMANN_TEXT") = Microsoft.SqlServer.Types.SqlGeometry.STGeomFromText(New SqlTypes.SqlChars(New SqlTypes.SqlString(Labelst)),
                                                                                                              0).ToString

                                                        newRow("RKV_ID") = resObj.IDValue
                                                        newRow("DWG_NAME") = resObj.pAcadDocName

                                                        inMemoryTableGeom.Rows.Add(newRow)
                                                    End If
                                                    '----------------------------------------------------------------------------------------------------------------------------------------------------------------
                                                End If
                                        End Select
                                    End If
                                End If
                            Catch ex As Exception
                                ' The message lists the values joined with ',' for diagnosis. This
                                ' object is skipped and the result becomes False, but the loop
                                ' goes on.
                                MessageAdd("Fehler beim Speichern in Datenbank, SQL-Statement hat Fehler ausgeloest" & ControlChars.NewLine & sqlInsert & " " & sqlIdx & " VALUES (" & String.Join(",", sqlVals) & ")",
                                           "TORTERIO.RKV.RKVGeomLib.saveGeomToDB",
                                           ex, MsgTypes.Error)
                                result = False
                            End Try
                        End If
                    Else
                        ' This branch runs only outside '.webdef' mode, for objects that
                        ' IsAlreadyinDB reported as stored. Labels and error objects never arrive
                        ' here, because IsAlreadyinDB returns False for them.
                        Dim sql As String
                        Dim typeTable As String = ""
                        Dim sqlIdx As String = ""
                        Select Case resObj.GetType.ToString
                            '===================================================================================================================================
                            Case GetType(RKVResultArea).ToString
                                '===================================================================================================================================
                                Dim Areaobj As RKVResultArea = resObj

                                sqlIdx = Areaobj.getAttributesSqlStr(xrefTrAct)
                                typeTable = RKVDataTableNames(2)
                                '===================================================================================================================================
                            Case GetType(RKVResultLine).ToString
                                '===================================================================================================================================
                                sqlIdx = ""
                                typeTable = RKVDataTableNames(1)
                                '===================================================================================================================================
                            Case GetType(RKVResultPoint).ToString
                                '===================================================================================================================================
                                typeTable = RKVDataTableNames(0)
                                Dim Pntobj As RKVResultPoint = resObj
                                sqlIdx = Pntobj.getAttributesSqlStr(xrefTrAct)
                                '===================================================================================================================================
                        End Select
                        '-----------------------------
                        sql = "Update " & typeTable & " SET UPDATE_DATE=?,UPDATE_TIME=?,UPDATE_USER=?" &
                        ",END_DATE=NULL WHERE HANDLE=? AND END_DATE='30001231' AND DWG_NAME=?" & " AND FMS_EDIT IS NULL"

                        ' The item row is matched by hex handle, upper-cased file name (as
                        ' IsAlreadyinDB queries it), END_DATE '30001231' and FMS_EDIT NULL. Its
                        ' update stamps are refreshed and END_DATE is set to NULL.
                        RKVConfigDb.RunNonQueryParams(sql, True, New System.Data.Common.DbParameter() {
                            RKVConfigDb.GetNewParameter("UPDATE_DATE", CDateStr),
                            RKVConfigDb.GetNewParameter("UPDATE_TIME", CTimeStr),
                            RKVConfigDb.GetNewParameter("UPDATE_USER", DbText(Environment.UserName)),
                            RKVConfigDb.GetNewParameter("HANDLE", Hex(resObj.pOrigEntID.Handle.Value)),
                            RKVConfigDb.GetNewParameter("DWG_NAME", DbText(getAcadDocFileName(AcadDoc)).ToUpper)
                        })
                        If resObj.Layouts IsNot Nothing AndAlso resObj.Layouts.Count > 0 Then
                            For Each itemKvp As KeyValuePair(Of String, TORTERIOLayoutBewert) In resObj.Layouts

                                Dim tLayout As TORTERIOLayoutBewert = itemKvp.Value
                                ' The drawing-ref update matches by handle, drawing and END_DATE
                                ' only, so every layout entry issues the same statement.
                                sql = "Update " & RKVDataTableNames(4) & " SET UPDATE_DATE=?,UPDATE_TIME=?,UPDATE_USER=?" &
                        ",END_DATE=NULL WHERE HANDLE=? AND END_DATE='30001231' AND DWG_NAME=?"

                                RKVConfigDb.RunNonQueryParams(sql, True, New System.Data.Common.DbParameter() {
                                    RKVConfigDb.GetNewParameter("UPDATE_DATE", CDateStr),
                                    RKVConfigDb.GetNewParameter("UPDATE_TIME", CTimeStr),
                                    RKVConfigDb.GetNewParameter("UPDATE_USER", DbText(Environment.UserName)),
                                    RKVConfigDb.GetNewParameter("HANDLE", Hex(resObj.pOrigEntID.Handle.Value)),
                                    RKVConfigDb.GetNewParameter("DWG_NAME", DbText(getAcadDocFileName(AcadDoc)).ToUpper)
                                })
                            Next
                        End If

                    End If
                End If


            Next
        Catch ex As Exception
            MessageAdd("Fehler bei Zugriff auf Zugriff auf Geometriedaten",
                       "TORTERIO.RKV.RKVGeomLib.saveGeomToDB", ex, MsgTypes.Error)
            result = False
        Finally
            If ta IsNot Nothing Then
                ta.Dispose()
                ta = Nothing
            End If
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Maps Nothing to an empty string; any other string passes unchanged.
    ''' </summary>
    Private Shared Function DbText(Val As String) As String
        Return If(Val, "")
    End Function
    ''' <summary>
    ''' With Digits of zero or more, the value is formatted with that many decimals, the pattern
    ''' being '0.' plus that many zeros, for example '0.000' for 3. With a negative Digits the
    ''' default ToString is used. The separator is then forced to DbOutDecimalChar, so 2.5 with 3
    ''' digits gives '2.500' in any culture.
    ''' </summary>
    Private Shared Function Dbl2Str(Val As Double, Optional Digits As Integer = -1) As String
        If Digits >= 0 Then
            Return Format(Val, "0." & StrDup(Digits, "0")).ToString.Replace(",", DbOutDecimalChar).Replace(".", DbOutDecimalChar)
        Else
            Return Val.ToString.Replace(",", DbOutDecimalChar).Replace(".", DbOutDecimalChar)
        End If
    End Function
    '===========================================================================
    Private Shared Function convertRotation(RotAcad As Double, ByRef RKVSettings As RKVSettings) As Double
        '===========================================================================
        Dim ResRot As Double
        ' Converts a CAD rotation in radians to the configured unit (0 radians, 1 degrees, 2 gon
        ' at 400 per turn) and subtracts the base angle. The sign is flipped unless the direction
        ' follows CAD, and the result is wrapped into one turn. Ninety degrees, given in radians,
        ' with unit 1, base 0 and the opposite direction gives -90, wrapped to 270.
        Dim tBaseRot As Double = RKVSettings.RKVConfig_AngleBase
        ' Any other unit value leaves ResRot at 0 before the sign flip and the wrapping.
        Select Case RKVSettings.RKVConfig_AngleUnits
            Case 0 ' Rad
                ResRot = RotAcad - tBaseRot
            Case 1 ' Deg
                ResRot = RotAcad / Math.PI * 180 - tBaseRot
            Case 2 ' Grad
                ResRot = RotAcad / Math.PI * 200 - tBaseRot
        End Select
        If RKVSettings.RKVConfig_AngleDirAsAcad = False Then
            ResRot = -ResRot
        End If
        Select Case RKVSettings.RKVConfig_AngleUnits
            Case 0 ' Rad
                ' Only values above a full turn are reduced, so exactly 2π, 360 or 400 stays as it
                ' is.
                While ResRot < 0
                    ResRot += 2 * Math.PI
                End While
                While ResRot > 2 * Math.PI
                    ResRot -= 2 * Math.PI
                End While
            Case 1 ' Deg
                While ResRot < 0
                    ResRot += 360
                End While
                While ResRot > 360
                    ResRot -= 360
                End While
            Case 2 ' Grad
                While ResRot < 0
                    ResRot += 400
                End While
                While ResRot > 400
                    ResRot -= 400
                End While
        End Select
        Return ResRot
    End Function
    '===========================================================================
    Private Shared Function replaceSpecialAcadChars(Str As String) As String
        '===========================================================================
        Dim RetVal As String = Str
        ' '%%p' and '%%P' are the CAD control codes for the plus-minus sign. Chr(177) yields that
        ' sign in the system's ANSI code page.
        RetVal = RetVal.Replace("%%p", Chr(177))
        RetVal = RetVal.Replace("%%P", Chr(177))
        Return RetVal
    End Function
    '============================================================================================================
    Public Shared Function prepareDwgForHandling(ByRef AcadDoc As Document, Optional LayoutName As String = "Model") As Boolean
        '============================================================================================================
        Dim RetVal As Boolean = False
        ' Switches to the named layout through COM, only when it is not already active, and makes
        ' a UCS named 'TORTERIOWorld' with axes along world X and Y the active one. A Nothing
        ' document returns False without a message; exceptions are logged.
        Dim tmpDocName As String = ""
        Try
            If AcadDoc IsNot Nothing Then
                tmpDocName = getAcadDocFileName(AcadDoc)
                Dim COMDoc As IAcadDocument = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)
                If CType(COMDoc.ActiveLayout, BricscadDb.IAcadLayout).Name <> LayoutName Then COMDoc.ActiveLayout = CType(COMDoc.Layouts, BricscadDb.IAcadLayouts).Item(LayoutName)
                ' New Double(2) {} is a three-element zero array, used as the origin. The UCS is
                ' added under the same name on every call.
                COMDoc.ActiveUCS = CType(COMDoc.UserCoordinateSystems, BricscadDb.IAcadUCSs).Add((New Double(2) {}), (New Double() {1, 0, 0}), (New Double() {0, 1, 0}), "TORTERIOWorld")
                RetVal = True
            End If
        Catch ex As System.Exception
            MessageAdd("Unbekannter Fehler beim Initialisieren der Zeichnung vor Import/Export-Vorgang (Zeichnung: '" &
                       tmpDocName & "')",
                       "TORTERIO.RKV.RKVImport.prepareDwgForHandling", ex, MsgTypes.Error)
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' Creates the folder if needed, then deletes all files in all subfolders and then each
    ''' subfolder recursively. A file that cannot be deleted silently ends the whole cleanup. A
    ''' subfolder that fails is skipped, including one already removed together with its parent.
    ''' </summary>
    Public Shared Sub CleanTmpDir(folder As String)
        Try
            If Not IO.Directory.Exists(folder) Then
                IO.Directory.CreateDirectory(folder)
            End If
            Dim files() As String = System.IO.Directory.GetFiles(folder, "*", System.IO.SearchOption.AllDirectories)
            For Each file As String In files
                IO.File.Delete(file)
            Next
            Dim subdirs() As String = System.IO.Directory.GetDirectories(folder, "*", System.IO.SearchOption.AllDirectories)
            For Each dir As String In subdirs

                Try
                    IO.Directory.Delete(dir, True)
                Catch ex As Exception
                End Try

            Next
        Catch ex As Exception
        End Try
    End Sub
    '============================================================================================================
    Public Shared Function finalizeDwgAfterHandling(ByRef AcadDoc As Document, CloseDrawing As Boolean, ByRef RKVSettings As RKVSettings) As Boolean
        '============================================================================================================
        Dim RetVal As Boolean = False
        ' Either closes the document through closeAcadDocument, passing both flags as True, or
        ' keeps it open and regenerates the active viewport and saves, as the settings ask.
        Dim tmpDocName As String = ""
        Try
            If AcadDoc IsNot Nothing Then
                tmpDocName = getAcadDocFileName(AcadDoc)
                If CloseDrawing Then
                    AcadVersionSpecific.closeAcadDocument(TORTERIOAcConn.AcadDocCOLL, AcadDoc, True, True)
                Else
                    If RKVSettings.RKVConfig_AutoRegen Then AcadVersionSpecific.getAcadDocCOM(AcadDoc, True).Regen(BricscadDb.AcRegenType.acActiveViewport)
                    If RKVSettings.RKVConfig_AutoSave Then AcadDoc.Database.Save()
                End If
                RetVal = True
            End If
        Catch ex As System.Exception
            MessageAdd("Unbekannter Fehler beim Beenden des Import/Export-Vorgangs (Zeichnung: '" &
                       tmpDocName & "')",
                       "TORTERIO.RKV.RKVImport.finalizeDwgAfterHandling", ex, MsgTypes.Error)
        End Try
        Return RetVal
    End Function

    '============================================================================================================
    Public Shared Function registerEedAppNames(ByRef AcadDoc As Document) As Boolean
        '============================================================================================================
        Dim RetVal As Boolean = False
        ' Makes sure the registered application 'RKV' exists, which extended entity data under
        ' that name requires. It is added only when missing, and the change is committed.
        Dim ta As Teigha.DatabaseServices.Transaction = Nothing
        Try
            ta = AcadDoc.TransactionManager.StartTransaction
            Dim EedRegTable As RegAppTable = CType(ta.GetObject(AcadDoc.Database.RegAppTableId, OpenMode.ForWrite, False), RegAppTable)
            If EedRegTable.Has("RKV") = False Then
                Dim tRegAppTableRec As New RegAppTableRecord
                tRegAppTableRec.Name = "RKV"
                EedRegTable.Add(tRegAppTableRec)
                ta.TransactionManager.AddNewlyCreatedDBObject(tRegAppTableRec, True)
            End If
            ta.Commit()
            RetVal = True
        Catch ex As System.Exception
            MessageAdd("Could not register EED-AppName in Drawing",
                       "TORTERIO.RKV.RKVImport.registerEEDAppNames", ex, MsgTypes.Error)
        Finally
            If ta IsNot Nothing Then
                ta.Dispose()
                ta = Nothing
            End If
        End Try
        Return RetVal
    End Function
    '============================================================================================================
    Public Shared Function getResultGeomObjects(ByRef AcadDoc As Document,
                                                ByRef GewerkItem As RKVGewerkItem,
                                                ConfigID As Integer,
                                                DrawIdErrors As Boolean,
                                                ByRef CheckAttValueItems As List(Of RKVCheckAttValueItem),
                                                ByRef AttTransColl As Collection,
                                                ByRef ReturnResultObjects As List(Of RKVResultObj),
                                                ByRef RKVSettings As RKVSettings) As Boolean
        '============================================================================================================
        Dim tGewerkItemsExpl As New List(Of RKVGewerkItem)
        ' Wraps the single item in a list and delegates, so both overloads share one transaction
        ' and the same result handling.
        tGewerkItemsExpl.Add(GewerkItem)
        Return getResultGeomObjects(AcadDoc,
                                    tGewerkItemsExpl,
                                    ConfigID,
                                    DrawIdErrors,
                                    CheckAttValueItems,
                                    AttTransColl,
                                    ReturnResultObjects,
                                    RKVSettings)
    End Function
    '============================================================================================================
    Public Shared Function getResultGeomObjects(ByRef AcadDoc As Document,
                                                ByRef GewerkItems As List(Of RKVGewerkItem),
                                                ConfigID As Integer,
                                                DrawIdErrors As Boolean,
                                                ByRef CheckAttValueItems As List(Of RKVCheckAttValueItem),
                                                ByRef AttTransColl As Collection,
                                                ByRef ReturnResultObjects As List(Of RKVResultObj),
                                                ByRef RKVSettings As RKVSettings) As Boolean
        '============================================================================================================
        Dim RetVal As Boolean = False
        ' A Nothing list is created; an existing one is appended to, so repeated calls accumulate
        ' results in the caller's list.
        If ReturnResultObjects Is Nothing Then ReturnResultObjects = New List(Of RKVResultObj)
        If AcadDoc IsNot Nothing AndAlso GewerkItems IsNot Nothing AndAlso GewerkItems.Count > 0 Then

            Dim TrAct As Transaction = Nothing
            Try
                TrAct = AcadDoc.TransactionManager.StartTransaction()
                Dim ModSp As BlockTableRecord = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
                ' All items share the host model space, opened for write once.
                For Each GewerkItem As RKVGewerkItem In GewerkItems
                    ' Items whose filter names 'FDO' as geometry object are skipped entirely.
                    Dim SelFilter As New RKVSelectFilter(GewerkItem)
                    If SelFilter.pGeomObjectName = "FDO" Then
                    Else
                        Dim tresults As List(Of RKVResultObj) = createRKVResultObjects(AcadDoc, TrAct, ModSp, SelFilter, GewerkItem, ConfigID, DrawIdErrors, CheckAttValueItems, AttTransColl, RKVSettings)
                        If tresults IsNot Nothing Then
                            ReturnResultObjects.AddRange(tresults)
                        End If
                    End If
                Next
                ' One transaction covers all items. On an exception it is discarded, the error is
                ' logged and False is returned, but results added before the failure stay in
                ' ReturnResultObjects.
                TrAct.Commit()
                RetVal = True
            Catch ex As Exception
                MessageAdd("Unbekannter Fehler beim Ermitteln der RKV-Objekte", "TORTERIO.RKV.RKVGeomLib.getResultGeomObjects", ex, MsgTypes.Error)
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        End If
        Return RetVal
    End Function

End Class
End Namespace
