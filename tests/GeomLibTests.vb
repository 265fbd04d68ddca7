Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices

''' <summary>The public calls of RKVGeomLib, called as an import caller does.</summary>
Public Class GeomLibTests

    ''' <summary>Trade 1: room i (8 x 5 at x = 10 i) on RAUM, its label block on LABEL at (10 i + 4, 2).</summary>
    Private Shared Sub Rooms(b As Bench, ParamArray ids() As String)
        ' Each room is 8 by 5, giving area 40 and perimeter 26; a Nothing id draws the room with
        ' no label, and "" draws a label whose RAUM_ID is empty.
        b.Gewerk(1, 3, "RAUM", "LABEL", importIdVar:="RAUM_ID")
        For i = 0 To ids.Length - 1
            b.Poly("RAUM", True, i * 10, 0, i * 10 + 8, 0, i * 10 + 8, 5, i * 10, 5)
            If ids(i) IsNot Nothing Then b.Block("STEMPEL", "LABEL", i * 10 + 4, 2, "RAUM_ID=" & ids(i), "NUTZUNG=Buero")
        Next
    End Sub

    Private Shared Function Collect(b As Bench) As List(Of RKVResultObj)
        Dim res As List(Of RKVResultObj) = Nothing
        ' Config 1's trades and attribute translations are read from the database; the list comes
        ' back through res, and the call must report success.
        Assert.True(RKVGeomLib.getResultGeomObjects(b.Doc, RKVConfigDb.getGewerkItems(1), 1, True, Nothing, RKVConfigDb.getAttTranslateStrings(), res, b.Settings))
        Return res
    End Function

    Private Shared Function AreasOf(res As List(Of RKVResultObj)) As List(Of RKVResultArea)
        ' Sorting by left edge lines the areas up with drawing order: rooms at x 0, 10 and 20
        ' become indexes 0, 1 and 2.
        Return res.OfType(Of RKVResultArea).OrderBy(Function(a) a.getExtents(Nothing, False).MinPoint.X).ToList
    End Function

    ''' <summary>A new import run: the unchanged-object caches are cleared.</summary>
    Private Shared Function Save(b As Bench, res As List(Of RKVResultObj)) As Boolean
        RKVGeomLib.lastTableName = ""
        RKVGeomLib.DTDrawingRef = Nothing
        Return RKVGeomLib.saveGeomToDB(b.Doc, RKVConfigDb.getAttTranslateStrings(), res, b.Settings)
    End Function

    Private Shared Function Rows(sql As String) As DataRow()
        ' Select() with no filter returns every row of the query's table as an array.
        Return RKVConfigDb.RunQuery(sql, False).Select()
    End Function

    Private Shared Sub ShowOn(res As List(Of RKVResultObj), layout As String)
        For Each o In res
            ' Each object gets a fresh dictionary with one layout; Val 2 and the dwf name come
            ' back in T_ITEMS_DRAWING_REF as LAYOUT_QUAL and DWF_NAME.
            o.Layouts = New Dictionary(Of String, TORTERIOLayoutBewert) From {{layout, New TORTERIOLayoutBewert With {.LayoutName = layout, .dwfName = "plan.dwf", .Val = 2}}}
        Next
    End Sub

    ''' <summary>Host room R1; x.dwg at (100,0) turned by 90 degrees with X1, and y.dwg nested in it at (0,10) with Y1.</summary>
    <Fact>
    Public Sub GetResultGeomObjectsReadsHostAndXrefAreas()
        ' Trace of the expected left edges: x.dwg is inserted at (100,0) turned a quarter turn
        ' counterclockwise, so its room, spanning y 0 to 4 locally, covers x 96 to 100 in the
        ' host. y.dwg sits at (0,10) in x.dwg, spans y 10 to 14 there and covers x 86 to 90 in the
        ' host. Sorted, that gives R1, Y1, X1.
        Using b As New Bench
            Rooms(b, "R1")
            Dim host = b.Doc, xfile = Path.Combine(b.Folder, "x.dwg"), yfile = Path.Combine(b.Folder, "y.dwg")
            Using db As New Database(True, True)
                ' Both xref files start as the same empty drawing.
                db.SaveAs(xfile, DwgVersion.Current)
                db.SaveAs(yfile, DwgVersion.Current)
            End Using
            ' Opening a file makes it the drawing the Bench helpers draw into; CloseAndSave writes
            ' it to disk before anything attaches it.
            b.Doc = Application.DocumentManager.Open(yfile)
            b.Poly("RAUM", True, 0, 0, 6, 0, 6, 4, 0, 4)
            b.Block("STEMPEL", "LABEL", 3, 2, "RAUM_ID=Y1")
            b.Doc.CloseAndSave(yfile)
            b.Doc = Application.DocumentManager.Open(xfile)
            b.Poly("RAUM", True, 0, 0, 6, 0, 6, 4, 0, 4)
            b.Block("STEMPEL", "LABEL", 3, 2, "RAUM_ID=X1")
            ' A second block on the label layer without attributes; the count check below finds
            ' only one block for the xref.
            b.Block("PFEIL", "LABEL", 5, 1)
            ' The name is relative to x.dwg, and both files share the bench folder.
            b.AttachXref("y.dwg", 0, 10)
            b.Doc.CloseAndSave(xfile)
            b.Doc = host
            ' Opening the other files changed the active document, so the host is made active
            ' again before the attach.
            Application.DocumentManager.MdiActiveDocument = host
            Dim xref = b.AttachXref("x.dwg", 100, 0, Math.PI / 2)
            ' The xref database cache is emptied before and after the run, and Finally ends the
            ' xref transactions even when an assertion fails.
            RKVConfigDb.XrefDbs = Nothing
            ' With this on, areas from both xrefs are collected alongside the host's.
            b.Settings.RKVConfig_Xref2DB = True
            Try
                Dim areas = AreasOf(Collect(b))
                Assert.Equal({"R1", "Y1", "X1"}, areas.Select(Function(a) a.IDValue))
                Assert.Equal({86.0, 96.0}, areas.Skip(1).Select(Function(a) Math.Round(a.getExtents(Nothing, False).MinPoint.X, 6)))
                ' X1 keeps the full path of the file it came from.
                Assert.Equal(xfile, areas(2).XRefDwgName)
                Using tr = host.TransactionManager.StartTransaction()
                    Dim rb = tr.GetObject(areas(0).pRkvEntID, OpenMode.ForRead).GetXDataForApplication("RKV")
                    ' The first value of the "RKV" xdata is the application name, so index 1 holds
                    ' the stored id.
                    Assert.Equal("R1", rb.AsArray()(1).Value)
                    Dim br As BlockReference = tr.GetObject(xref, OpenMode.ForRead)
                    ' Results are keyed by file path, then by the xref's handle as a decimal
                    ' string.
                    Dim found = RKVGeomLib.LoadBlockswithAttFromFile(tr, host, xfile, "LABEL", "RAUM_ID", br.BlockTransform, False, Nothing, br)
                    Assert.Equal(1, found(xfile)(br.Handle.Value.ToString).Count)
                End Using
            Finally
                RKVConfigDb.CloseAllXrefTrAct()
                RKVConfigDb.XrefDbs = Nothing
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CheckMarksErrorAreasAndHatchesGoodAreas()
        Using b As New Bench
            Rooms(b, "R1", "R2")
            b.Block("STEMPEL", "LABEL", 6, 2, "RAUM_ID=R9", "NUTZUNG=Buero")
            Dim res = Collect(b)
            ' The extra label R9 lies inside room 1 (x 0 to 8), giving it two labels; room 1 gets
            ' an error hatch of its full 8 by 5 area, 40, while room 2, starting at x 10, gets the
            ' hatch on RKV_GUT.
            Assert.True(RKVGeomLib.checkRKVResultObjects(b.Doc, res, RKVConfigDb.getGewerkItems(1), Nothing, True, b.Settings, True, "RKV_GUT"))
            Assert.Contains("Mehr als ein Label", AreasOf(res)(0).pErrString)
            Assert.Equal(40, b.OnLayer("RKV_FEHLER_FLAECHE").OfType(Of Hatch).Single.Area, 6)
            Assert.Equal(10, b.OnLayer("RKV_GUT").OfType(Of Hatch).Single.GeometricExtents.MinPoint.X, 6)
        End Using
    End Sub

    <Fact>
    Public Sub CreateErrorGeometryMarksByKind()
        Using b As New Bench
            b.Gewerk(1, 3, "RAUM", "LABEL")
            ' The open polyline on the trade layer is the only error object collected; the other
            ' three entities are on layer X, outside the trade.
            b.Poly("RAUM", False, 0, 0, 4, 0, 4, 3)
            Dim closed = b.Poly("X", True, 10, 0, 14, 0, 14, 3, 10, 3)
            Dim point = b.Text("X", 20, 0, "P")
            Dim gone = b.Poly("X", False, 0, 0, 1, 1)
            Dim err = Collect(b).OfType(Of RKVResultErrorObj).Single
            Assert.Contains("nicht geschlossen", err.pErrString)
            Using tr = b.Doc.TransactionManager.StartTransaction()
                Dim ms = TORTERIO.TORTERIOAcadConn.getModelSpace(tr, b.Doc.Database, OpenMode.ForWrite)
                Dim lay = TORTERIO.TORTERIOAcadConn.createLayer(tr, b.Doc.Database, "ERR")
                ' Erased inside the same transaction, so the last call finds no entity and returns
                ' False.
                tr.GetObject(gone, OpenMode.ForWrite).Erase()
                Assert.True(RKVGeomLib.createErrorGeometry(b.Doc, tr, err, ms, lay, "", False))
                ' Kind 3 on the closed 4 by 3 polyline yields a hatch of area 12 carrying the last
                ' argument as its hyperlink.
                Assert.True(RKVGeomLib.createErrorGeometry(b.Doc, tr, 3, closed, ms, lay, "http://fehler"))
                Assert.True(RKVGeomLib.createErrorGeometry(b.Doc, tr, 9, point, ms, lay, ""))
                Assert.False(RKVGeomLib.createErrorGeometry(b.Doc, tr, 3, gone, ms, lay, ""))
                tr.Commit()
            End Using
            ' The three successful calls leave one hatch and two circles, the first circle with
            ' radius 2.5.
            Dim marks = b.OnLayer("ERR")
            Assert.Equal(2.5, marks.OfType(Of Circle).First.Radius, 6)
            Dim h = marks.OfType(Of Hatch).Single
            Assert.Equal(12, h.Area, 6)
            Assert.Equal("http://fehler", h.Hyperlinks(0).Name)
            Assert.Equal(2, marks.OfType(Of Circle).Count)
        End Using
    End Sub

    ''' <summary>Attribute value rules on block TUER_A, layer TUEREN, tag NUMMER.</summary>
    <Theory>
    <InlineData("X1", False, "FENSTER", "", "T\d+")>
    <InlineData("X1", True, "", "TUE*", "T\d+")>
    <InlineData("X1", False, "TUER_A", "", "T\d+", "X\d")>
    <InlineData("T1X", True, "", "", "T\d")>
    Public Sub AttValueRules(value As String, bad As Boolean, blockPat As String, layerPat As String, ParamArray patterns() As String)
        ' Row by row: FENSTER does not match block TUER_A, so no rule applies; TUE* matches layer
        ' TUEREN and X1 fails T\d+; X1 passes X\d, one matching pattern being enough; T1X fails
        ' T\d although it starts with a match, so a pattern has to cover the whole value. An empty
        ' block or layer pattern restricts nothing.
        Using b As New Bench
            ' With an empty label object name, the TUER_A block comes back as a single point
            ' object; the only trade is taken by index 0.
            b.Gewerk(2, 1, "TUEREN", "", labelObject:="")
            b.Block("TUER_A", "TUEREN", 0, 0, "NUMMER=" & value)
            Dim res As List(Of RKVResultObj) = Nothing
            RKVGeomLib.getResultGeomObjects(b.Doc, RKVConfigDb.getGewerkItems(1)(0), 1, False, Nothing, Nothing, res, b.Settings)
            Dim pnt = res.OfType(Of RKVResultPoint).Single
            Dim rules = patterns.Select(Function(p) New RKVCheckAttValueItem With {.BlockName = blockPat, .LayerName = layerPat, .AttName = "NUMMER", .ValuePattern = p}).ToList
            Using tr = b.Doc.TransactionManager.StartTransaction()
                ' The rules only set pErrString, and the transaction is not committed.
                RKVGeomLib.doExtendedAttValueTest(tr, pnt, rules)
            End Using
            Assert.Equal(If(bad, "Attributwert '" & value & "' für 'NUMMER' nicht zulässig", ""), pnt.pErrString)
        End Using
    End Sub

    <Fact>
    Public Sub LabelAndAreaRules()
        Using b As New Bench
            ' Room 0 has no label, room 1 has a label with an empty id, and room 2 has the id R3.
            Rooms(b, Nothing, "", "R3")
            b.Block("STEMPEL", "LABEL", 50, 50, "RAUM_ID=R4")
            ' A 2 by 2 area inside room 2, with label R5 on its lower edge; AreasOf puts it at
            ' index 3, after room 2 at index 2, and the label goes to this inner area.
            b.Poly("RAUM", True, 21, 1, 23, 1, 23, 3, 21, 3)
            b.Block("STEMPEL", "LABEL", 22, 1, "RAUM_ID=R5")
            ' Trade 2 takes its labels from text contents, so the text R7 at (104,2) names the
            ' area at index 4.
            b.Gewerk(2, 3, "FLAECHE", "TEXT", labelObject:="TEXTINHALT")
            b.Poly("FLAECHE", True, 100, 0, 108, 0, 108, 5, 100, 5)
            b.Text("TEXT", 104, 2, "R7")
            Dim res = Collect(b)
            RKVGeomLib.checkRKVResultObjects(b.Doc, res, RKVConfigDb.getGewerkItems(1), Nothing, False, b.Settings, False, "")
            Dim areas = AreasOf(res)
            Assert.Equal("Kein Label für Flächenobjekt vorhanden", areas(0).pErrString)
            Assert.Equal("Flächenlabel verfügt über keinen ID-Wert", areas(1).pErrString)
            ' Keyed by id; ToDictionary throws if two labels share one.
            Dim labels = res.OfType(Of RKVResultLabel).ToDictionary(Function(l) l.IDValue)
            Assert.Equal("Label verfügt über keinen ID-Wert", labels("").pErrString)
            ' R4 at (50,50) lies in no area.
            Assert.Equal("Label konnte keinem Flächenobjekt zugeordnet werden", labels("R4").pErrString)
            Assert.Same(areas(3), labels("R5").pAreaObj)
            Assert.Equal("R5", areas(3).IDValue)
            Assert.Equal("R7", areas(4).IDValue)
        End Using
    End Sub

    <Fact>
    Public Sub DoubleIdsAreErrorsAndStoredWithoutId()
        Using b As New Bench
            ' Rooms 0 and 1 share R1: both get the double-id error and are stored with an empty
            ' RKV_ID, while R2 is stored as is; ORDER BY AREA_X1 keeps the drawing order.
            Rooms(b, "R1", "R1", "R2")
            Dim res = Collect(b)
            RKVGeomLib.checkRKVResultObjects(b.Doc, res, RKVConfigDb.getGewerkItems(1), Nothing, False, b.Settings, False, "")
            Dim dbl = "ID-Wert doppelt/mehrfach in Zeichnung"
            Assert.Equal({dbl, dbl, ""}, AreasOf(res).Select(Function(a) a.pErrString))
            Assert.True(Save(b, res))
            Assert.Equal({"", "", "R2"}, Rows("SELECT RKV_ID FROM T_ITEMS_AREA ORDER BY AREA_X1").Select(Function(r) r(0).ToString))
        End Using
    End Sub

    <Fact>
    Public Sub SaveGeomToDBWritesItemsAndDrawingRefs()
        Using b As New Bench
            Rooms(b, "R1", "R2")
            Dim res = Collect(b)
            ShowOn(res, "Layout1")
            Assert.True(Save(b, res))
            Dim items = Rows("SELECT * FROM T_ITEMS_AREA ORDER BY RKV_ID")
            Assert.Equal({"R1", "R2"}, items.Select(Function(r) r("RKV_ID").ToString))
            ' 8 times 5 gives 40.
            Assert.Equal(40.0, CDbl(items(0)("AREA")), 6)
            ' Each attribute is stored as name:value followed by a literal backslash and n, since
            ' VB strings have no escapes; UfLinieLaenge is the perimeter 2 x (8 + 5) = 26 with
            ' three decimals.
            Assert.Equal("RAUM_ID:R1\nNUTZUNG:Buero\nUfLinieLaenge:26.000\n", items(0)("ATTRIBUTES"))
            ' The item row keeps only the drawing's file name.
            Assert.Equal("plan.dwg", items(0)("DWG_NAME"))
            Dim refs = Rows("SELECT * FROM T_ITEMS_DRAWING_REF ORDER BY RKV_ID")
            ' Each drawing reference carries the ID and HANDLE of its item row, matched in RKV_ID
            ' order.
            Assert.Equal(items.Select(Function(r) r("ID").ToString & r("HANDLE").ToString), refs.Select(Function(r) r("ITEM_ID").ToString & r("HANDLE").ToString))
            Assert.Equal("Layout1|2|A|plan.dwf", String.Join("|", refs(0)("LAYOUT"), refs(0)("LAYOUT_QUAL"), refs(0)("OBJTYPE"), refs(0)("DWF_NAME")))
            ' Only areas were collected, so there are no point rows.
            Assert.Empty(Rows("SELECT * FROM T_ITEMS_POINT"))
        End Using
    End Sub

    <Fact>
    Public Sub UnchangedObjectsOnlyGetTheirStampsRefreshed()
        Using b As New Bench
            Rooms(b, "R1", "R2")
            Dim res = Collect(b)
            ShowOn(res, "Layout1")
            Save(b, res)
            ' Ages the stamps of all rows and alters R2's stored attributes, so on the second save
            ' R1 matches the drawing and R2 does not.
            b.Sql("UPDATE T_ITEMS_AREA SET UPDATE_DATE = '20000101', ATTRIBUTES = REPLACE(ATTRIBUTES, 'R2', 'R2 alt')")
            b.Sql("UPDATE T_ITEMS_DRAWING_REF SET UPDATE_DATE = '20000101'")
            Assert.True(Save(b, res))
            ' R1 keeps its single row with a new stamp; R2's old row keeps the old stamp and a new
            ' R2 row is added, three in all. The drawing references also grow to three, one of
            ' them still with the old stamp.
            Dim items = Rows("SELECT RKV_ID, UPDATE_DATE, END_DATE FROM T_ITEMS_AREA ORDER BY ID")
            Assert.Equal({"R1", "R2", "R2"}, items.Select(Function(r) r("RKV_ID").ToString))
            Assert.NotEqual("20000101", items(0)("UPDATE_DATE").ToString)
            Assert.Equal("20000101", items(1)("UPDATE_DATE").ToString)
            Assert.Equal(3, Rows("SELECT * FROM T_ITEMS_DRAWING_REF").Length)
            Assert.Single(Rows("SELECT * FROM T_ITEMS_DRAWING_REF WHERE UPDATE_DATE = '20000101'"))
        End Using
    End Sub

    ''' <summary>A block rotated by 90 degrees, stored through convertRotation.</summary>
    <Theory>
    <InlineData(1, 0.0, True, 90.0)>
    <InlineData(1, 0.0, False, 270.0)>
    <InlineData(1, 120.0, True, 330.0)>
    <InlineData(0, 0.0, True, Math.PI / 2)>
    <InlineData(2, 0.0, True, 100.0)>
    Public Sub RotationIsStoredInConfiguredUnits(units As Integer, base As Double, dirAsAcad As Boolean, expected As Double)
        ' Trace for a quarter turn: 90 under units 1; 270 when the direction is reversed; with
        ' base 120, 90 − 120 = −30, which wraps to 330; π/2 under units 0; 100 under units 2.
        Using b As New Bench
            b.Gewerk(1, 1, "TUEREN", "", labelObject:="")
            Dim id = b.Block("TUER", "TUEREN", 3, 4, "NUMMER=T1")
            Using tr = b.Doc.TransactionManager.StartTransaction()
                ' The block is rotated after insertion, in radians.
                CType(tr.GetObject(id, OpenMode.ForWrite), BlockReference).Rotation = Math.PI / 2
                tr.Commit()
            End Using
            b.Settings.RKVConfig_AngleUnits = units
            b.Settings.RKVConfig_AngleBase = base
            b.Settings.RKVConfig_AngleDirAsAcad = dirAsAcad
            Assert.True(Save(b, Collect(b)))
            Dim row = Rows("SELECT ROTATE, X, Y, BL_NAME, ATTRIBUTES FROM T_ITEMS_POINT").Single
            Assert.Equal(expected, CDbl(row("ROTATE")), 6)
            ' Insertion point, block name and the attribute in name:value form.
            Assert.Equal("3|4|TUER|NUMMER:T1\n", String.Join("|", row("X"), row("Y"), row("BL_NAME"), row("ATTRIBUTES")))
        End Using
    End Sub

    <Fact>
    Public Sub WebdefWritesInMemoryRows()
        Using b As New Bench
            Rooms(b, "R1", "R2")
            b.Gewerk(2, 2, "WAND", "", labelObject:="")
            b.Poly("WAND", False, 0, 10, 8, 10)
            Dim res = Collect(b)
            ShowOn(res, "Layout1")
            ' With a path ending in .webdef, the rows land in RKVGeomLib's in-memory tables, which
            ' are read back below.
            Bench.UserSettings("RKVConfig_MdbFullFileName") = Path.Combine(b.Folder, "plan.webdef")
            b.Settings.RKVConfig_WriteGeometrytable = True
            Assert.True(Save(b, res))
            Dim geom = RKVGeomLib.inMemoryTableGeom.Select("RKV_ID = 'R1'").Single
            ' The ring of room R1 (8 by 5) repeats its first point at the end.
            Assert.Equal("POLYGON ((0 0, 8 0, 8 5, 0 5, 0 0))", geom("GEOM_TEXT"))
            Assert.Equal({"plan.dwg"}, RKVGeomLib.inMemoryTableDrawingRef.Rows.Cast(Of DataRow).Concat({geom}).Select(Function(r) r("DWG_NAME")).Distinct)
            ' R1's label sits at (4,2).
            Assert.Equal("POINT (4 2)", geom("GEOMANN_TEXT"))
            Assert.Equal(RKVGeomLib.inMemoryTableAreas.Select("RKV_ID = 'R1'").Single()("ID"), geom("ID"))
            ' One reference each for R1, R2 and the wall.
            Assert.Equal(3, RKVGeomLib.inMemoryTableDrawingRef.Rows.Count)
            ' The trade with geometry type 2 comes out as a LINESTRING.
            Assert.Equal("LINESTRING (0 10, 8 10)", RKVGeomLib.inMemoryTableGeom.Select("GEOM_TYPE = 'L'").Single()("GEOM_TEXT"))
            RKVGeomLib.saveLog(b.Doc, res, b.Settings, RKVConfigDb.getGewerkItems(1), True, False, "Layout1", "plan.dwf", "20240102", "0930", New TORTERIODrawingKonfig, "")
            ' saveLog also writes to the in-memory log table.
            Assert.Equal("plan.dwf", RKVGeomLib.inMemoryTableUebernahme_LOG.Rows(0)("DWF_NAME"))
        End Using
    End Sub

    <Fact>
    Public Sub SaveLogWritesOneRow()
        Using b As New Bench
            ' The third room has no label, which gives the one error in the log.
            Rooms(b, "R1", "R2", Nothing)
            Dim res = Collect(b)
            RKVGeomLib.checkRKVResultObjects(b.Doc, res, RKVConfigDb.getGewerkItems(1), Nothing, False, b.Settings, False, "")
            Dim cfg As New TORTERIODrawingKonfig With {.FMSPlanname = "EG"}
            RKVGeomLib.saveLog(b.Doc, res, b.Settings, RKVConfigDb.getGewerkItems(1), True, False, "Layout1", "plan.dwf", "20240102", "0930", cfg, "C:\dwf")
            Dim row = Rows("SELECT * FROM T_UEBERNAHME_LOG").Single
            ' The True and False arguments show up as DBEXPORT 1 and RKVVIEWEXPORT 0; unlike
            ' T_ITEMS_AREA, DWG_NAME here holds the full path.
            Assert.Equal("20240102|0930|1;|4|1|Kein Label für Flächenobjekt vorhanden;|1|0|Layout1|EG|C:\dwf|" & b.DwgFile,
                         String.Join("|", row("UEB_DATE"), row("UEB_TIME"), row("CONFIG_IDS"), row("RKVOBJECTS"), row("ERROR_COUNT"), row("ERROR_TEXT"),
                                     row("DBEXPORT"), row("RKVVIEWEXPORT"), row("LAYOUT_NAME"), row("FMSPLANNAME"), row("DWF_PATH"), row("DWG_NAME")))
        End Using
    End Sub

    <Fact>
    Public Sub DeleteCallsEraseTheirLayersOnly()
        Using b As New Bench
            b.Gewerk(1, 3, "RAUM", "LABEL")
            Dim layers = {"RKV_FEHLER_FLAECHE", "RKV_FEHLER_LABEL", "RKV_RESULT_1", "RKV_GUT", "RKV_A_AECPOLY", "RKV_B_AEC", "RAUM"}
            For Each lay In layers
                ' One square per layer; the four delete calls together have to clear every layer
                ' except RAUM, the trade's source layer.
                b.Poly(lay, True, 0, 0, 1, 0, 1, 1)
            Next
            Assert.True(RKVGeomLib.deleteErrorObjects(b.Doc, b.Settings))
            Assert.True(RKVGeomLib.deletePreviousResultObjects(b.Doc, RKVConfigDb.getGewerkItems(1)))
            Assert.True(RKVGeomLib.deleteSuccessHatch(b.Doc, "RKV_GUT"))
            Assert.True(RKVGeomLib.deleteAECTempObjs(b.Doc))
            Assert.Equal({"RAUM"}, layers.Where(Function(l) b.OnLayer(l).Count > 0))
        End Using
    End Sub

    <Fact>
    Public Sub PrepareRegisterFinalizeAndCleanTmpDir()
        Using b As New Bench
            Dim com As BricscadApp.IAcadDocument = b.Doc.GetAcadDocument()
            ' Makes Layout1 the active layout and TORTERIOWorld the active UCS; an unknown layout
            ' gives False.
            Assert.True(RKVGeomLib.prepareDwgForHandling(b.Doc, "Layout1"))
            Assert.Equal("Layout1", CType(com.ActiveLayout, BricscadDb.IAcadLayout).Name)
            Assert.Equal("TORTERIOWorld", CType(com.ActiveUCS, BricscadDb.IAcadUCS).Name)
            Assert.False(RKVGeomLib.prepareDwgForHandling(b.Doc, "Keines"))
            ' Registers the "RKV" application name whose xdata the xref test reads.
            Assert.True(RKVGeomLib.registerEedAppNames(b.Doc))
            Using tr = b.Doc.TransactionManager.StartTransaction()
                Assert.True(CType(tr.GetObject(b.Doc.Database.RegAppTableId, OpenMode.ForRead), RegAppTable).Has("RKV"))
            End Using
            b.Poly("NEU", True, 0, 0, 1, 0, 1, 1)
            b.Settings.RKVConfig_AutoSave = True
            b.Settings.RKVConfig_AutoRegen = True
            ' With AutoSave set, finalize writes the drawing to disk, so the new layer name shows
            ' up in the file; passing True also closes the document.
            Assert.True(RKVGeomLib.finalizeDwgAfterHandling(b.Doc, False, b.Settings))
            Assert.Contains("NEU", File.ReadAllText(b.DwgFile))
            b.Poly("ZWEI", True, 0, 0, 1, 0, 1, 1)
            Assert.True(RKVGeomLib.finalizeDwgAfterHandling(b.Doc, True, b.Settings))
            Assert.DoesNotContain(b.Doc, Application.DocumentManager.Cast(Of Document))
            Assert.Contains("ZWEI", File.ReadAllText(b.DwgFile))
            ' Cleared so Bench.Dispose does not try to close the document again.
            b.Doc = Nothing
            Dim tmp = Path.Combine(b.Folder, "tmp")
            Directory.CreateDirectory(Path.Combine(tmp, "a", "b"))
            File.WriteAllText(Path.Combine(tmp, "a", "b", "f.txt"), "x")
            ' Empties the folder, nested folders included, but keeps the folder itself, since
            ' GetFileSystemEntries would throw on a deleted one.
            RKVGeomLib.CleanTmpDir(tmp)
            Assert.Empty(Directory.GetFileSystemEntries(tmp))
        End Using
    End Sub
End Class
