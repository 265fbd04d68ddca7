Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>Room label blocks moved to their leader ends, blocks over viewports, curves chained into polylines, islands and repaired polylines, and the rules they rest on.</summary>
Public Class GeometryFunctionTests
    ''' <summary>
    ''' Comma-separated TAG=VALUE pairs; Split(","c) turns them into the attribute strings handed to
    ''' b.Block. The expected RAUM_IDs show the padding applied: OBNR 1234 becomes 001234, OT 7
    ''' becomes 007, RMNR 12 becomes 012 and RNR 5 becomes 005, while RT=A adds a trailing -A and
    ''' RT=0 adds nothing.
    ''' </summary>
    Private Const Stempel As String = "OBNR=1234,OT=7,GS=U1,RMNR=12,RT=A,RNR=5,RAUMNUTZUNG=Buero,RAUMF=20.00,RAUMU=18.00,BODENBELAG=Parkett,RH=2.80,AMT=Bau,FAB=X"

    ''' <summary>
    ''' Picks the replacement label blocks off the result layer and sorts them by X, so indexes 0, 1
    ''' and 2 in the assertions are the labels from left to right, whatever order the database
    ''' returns them in.
    ''' </summary>
    Private Shared Function Rooms(b As Bench) As List(Of BlockReference)
        Return b.OnLayer("ARTREINF-B-----B-F--").OfType(Of BlockReference).OrderBy(Function(r) r.Position.X).ToList
    End Function

    ''' <summary>
    ''' Renders each vertex as x,y and joins them with spaces; with whole-number coordinates "10,0"
    ''' is the point x = 10, y = 0, which keeps the expected strings short.
    ''' </summary>
    Private Shared Function Verts(pl As Polyline) As String
        Return String.Join(" ", Enumerable.Range(0, pl.NumberOfVertices).Select(Function(i) pl.GetPoint2dAt(i).X & "," & pl.GetPoint2dAt(i).Y))
    End Function

    <Fact>
    Public Sub MoveBasePoint_ReplacesLabelsAtTheFarEndOfTheirLeaders()
        Using b As New Bench
            ' This label at (10,10) has a leader that starts close to it at (10.5,10.1) and ends
            ' at (20,5), so the label is expected at (20,5,0).
            b.Block("RAUMSTEMPEL", "RAUMTXT", 10, 10, Stempel.Split(","c))
            b.Block("RAUMSTEMPEL", "RAUMTXT", 40, 10, Stempel.Replace("RNR=5", "RNR=6").Replace("GS=U1", "GS=O2").Replace("RT=A", "RT=0").Split(","c))
            ' The third label has no leader and keeps (70,10). The fourth sits on layer ANDERS,
            ' not RAUMTXT, so it gets no replacement and Rooms returns three blocks.
            b.Block("RAUMSTEMPEL", "RAUMTXT", 70, 10, Stempel.Split(","c))
            b.Block("RAUMSTEMPEL", "ANDERS", 100, 10, Stempel.Split(","c))
            b.Poly("RAUMTXT", False, 10.5, 10.1, 11, 9, 20, 5)
            ' This leader runs the other way: its last vertex (40.4,10.2) lies by the label at
            ' (40,10), so its far end is the first vertex (50,0), which is where the second label
            ' is expected.
            b.Poly("RAUMTXT", False, 50, 0, 45, 5, 40.6, 10.1, 40.4, 10.2)
            ' replaceAtt holds the source layer and the block name, separated by a semicolon; the
            ' next test shows that without the semicolon the run fails.
            b.AddFunc("SUB_MOVEBASEPNT", replaceAtt:="RAUMTXT;RAUMSTEMPEL")
            b.Run()

            Dim r = Rooms(b)
            Assert.Equal({"(20,5,0)", "(50,0,0)", "(70,10,0)"}, r.Select(Function(x) x.Position.ToString))
            ' The second label's GS=O2 comes out as 102 where GS=U1 gives 099, and its RT=0 leaves
            ' no suffix.
            Assert.Equal({"001234-007-099-012-005-A", "001234-007-102-012-006", "001234-007-099-012-005-A"}, r.Select(Function(x) b.Att(x.ObjectId, "RAUM_ID")))
            Assert.Equal("Buero", b.Att(r(0).ObjectId, "RAUM_BEZEICHNUNG"))
            ' Exactly two objects are expected on this layer, matching the two labels that had a
            ' leader.
            Assert.Equal(2, b.OnLayer("RKV_BlockBaseMove").Count)
        End Using
    End Sub

    <Fact>
    Public Sub MoveBasePoint_WithoutSemicolonFailsAndInsertsNothing()
        Using b As New Bench
            b.Block("RAUMSTEMPEL", "RAUMTXT", 10, 10, Stempel.Split(","c))
            b.AddFunc("SUB_MOVEBASEPNT", replaceAtt:="RAUMSTEMPEL")
            ' Run returns the output text; the failure message is expected there, and no
            ' replacement block may appear.
            Assert.Contains("konnte nicht fehlerfrei", b.Run())
            Assert.Empty(Rooms(b))
        End Using
    End Sub

    ''' <summary>
    ''' Adds the given viewports to the paper space of Layout1 in one transaction.
    ''' AddNewlyCreatedDBObject ties each new viewport to the transaction, and without Commit the
    ''' additions would be rolled back when the transaction is disposed.
    ''' </summary>
    Private Shared Sub Viewports(b As Bench, ParamArray vps() As Viewport)
        Using tr = b.Doc.TransactionManager.StartTransaction()
            Dim dict As DBDictionary = tr.GetObject(b.Doc.Database.LayoutDictionaryId, OpenMode.ForRead)
            Dim lay As Layout = tr.GetObject(dict.GetAt("Layout1"), OpenMode.ForRead)
            Dim ps As BlockTableRecord = tr.GetObject(lay.BlockTableRecordId, OpenMode.ForWrite)
            For Each vp In vps
                ps.AppendEntity(vp)
                tr.AddNewlyCreatedDBObject(vp, True)
            Next
            tr.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub GenAfBlocks_CoversEachViewportAndNamesItsLayout()
        Using b As New Bench
            Dim frame = Path.Combine(b.Folder, "AF_RAHMEN.dwg")
            ' A separate Database(True, True) builds a default drawing that belongs to no document
            ' and holds only the LAYOUTNAME attribute definition; saved as AF_RAHMEN.dwg, it is
            ' the block file the function inserts.
            Using db As New Database(True, True), tr = db.TransactionManager.StartTransaction()
                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                Dim ad As New AttributeDefinition With {.Tag = "LAYOUTNAME", .Height = 0.1}
                ms.AppendEntity(ad)
                tr.AddNewlyCreatedDBObject(ad, True)
                tr.Commit()
                db.SaveAs(frame, DwgVersion.Current)
            End Using
            ' The expected scale is the viewport's model-space extent. X = ViewHeight * Width /
            ' Height gives 50 * 200 / 100 = 100 and 200 * 100 / 100 = 200, and Y = ViewHeight. The
            ' block sits at ViewCenter and takes TwistAngle as its rotation.
            Viewports(b, New Viewport With {.Width = 200, .Height = 100, .ViewCenter = New Point2d(50, 25), .ViewHeight = 50},
                      New Viewport With {.Width = 100, .Height = 100, .ViewCenter = New Point2d(500, 500), .ViewHeight = 200, .TwistAngle = 0.5})
            b.AddFunc("SUB_GEN_AFBLOCKS", replaceAtt:="LAYOUTNAME", destBlock:=frame, destLayer:="AF")
            ' One attribute is written per viewport, so two in all.
            Assert.Contains("2 Attribute aktualisiert", b.Run())

            Dim r = b.OnLayer("AF").OfType(Of BlockReference).OrderBy(Function(x) x.Position.X).ToList
            Assert.Equal({"(50,25,0) 100x50 0", "(500,500,0) 200x200 0.5"}, r.Select(Function(x) x.Position.ToString & " " & x.ScaleFactors.X & "x" & x.ScaleFactors.Y & " " & x.Rotation))
            Assert.Equal({"Layout1", "Layout1"}, r.Select(Function(x) b.Att(x.ObjectId, "LAYOUTNAME")))
            Using tr = b.Doc.TransactionManager.StartTransaction()
                ' The destination layer AF is expected to be non-plottable.
                Assert.False(CType(tr.GetObject(r(0).LayerId, OpenMode.ForRead), LayerTableRecord).IsPlottable)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GenAfBlocks_MissingBlockFileIsReportedPerViewport()
        Using b As New Bench
            ' There is one viewport, and no block file exists under the given name; the error is
            ' expected in the output, and nothing may land on AF.
            Viewports(b, New Viewport With {.Width = 10, .Height = 10, .ViewHeight = 10})
            b.AddFunc("SUB_GEN_AFBLOCKS", replaceAtt:="LAYOUTNAME", destBlock:="FEHLT.dwg", destLayer:="AF")
            Assert.Contains("Block wurde nicht gefunden", b.Run())
            Assert.Empty(b.OnLayer("AF"))
        End Using
    End Sub

    <Fact>
    Public Sub RaumGen_ChainsTouchingCurvesIncludingReversedOnesIntoOneRing()
        Using b As New Bench
            ' Four two-point lines around a 10 x 10 square. Only this first one runs in chain
            ' order; the other three point the wrong way, e.g. (10,10) to (10,0) where the chain
            ' needs (10,0) to (10,10).
            b.Poly("F_R1", False, 0, 0, 10, 0)
            b.Poly("F_R1", False, 10, 10, 10, 0)
            b.Poly("F_R1", False, 0, 10, 10, 10)
            b.Poly("F_R1", False, 0, 0, 0, 10)
            ' A line on X_R1 is not picked up and survives the run, while the F_R1 sources are
            ' removed once chained.
            b.Poly("X_R1", False, 0, 0, 5, 5)
            b.AddFunc("SOLVALIX_RAUMGEN")
            b.Run()

            Dim pl = b.OnLayer("ARRARAID-G-------0--").OfType(Of Polyline).Single
            Assert.Equal(100, pl.Area, 6)
            ' The ring ends on its start point, so the first and last vertices coincide.
            Assert.Equal(pl.GetPoint2dAt(0), pl.GetPoint2dAt(pl.NumberOfVertices - 1))
            Assert.Empty(b.OnLayer("F_R1"))
            Assert.Single(b.OnLayer("X_R1"))
        End Using
    End Sub

    <Fact>
    Public Sub RaumGen_SegmentsArcsAndBulges()
        Using b As New Bench
            ' The lowercase layer f_r2 is picked up as well. Bulge 1 turns the first segment into
            ' a half circle of radius 5 below the chord (0,0)-(10,0); the arc centred at (5,10)
            ' from 0 to π is the half circle above the top edge.
            Dim bottom = b.Poly("f_r2", False, 0, 0, 10, 0, 10, 10)
            Using tr = b.Doc.TransactionManager.StartTransaction()
                CType(tr.GetObject(bottom, OpenMode.ForWrite), Polyline).SetBulgeAt(0, 1)
                Dim ms As BlockTableRecord = tr.GetObject(CType(tr.GetObject(b.Doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                Dim top As New Arc(New Point3d(5, 10, 0), 5, 0, Math.PI) With {.Layer = "f_r2"}
                ms.AppendEntity(top)
                tr.AddNewlyCreatedDBObject(top, True)
                tr.Commit()
            End Using
            b.Poly("f_r2", False, 0, 0, 0, 10)
            b.AddFunc("SOLVALIX_RAUMGEN")
            b.Run()

            Dim pl = b.OnLayer("ARRARAID-G-------0--").OfType(Of Polyline).Single
            ' Expected area 100 + 2 * (π * 25 / 2) = 100 + 25π ≈ 178.54. The arcs come out as many
            ' short straight segments, hence more than 100 vertices and a check to two decimals
            ' only.
            Assert.Equal(100 + 25 * Math.PI, pl.Area, 2)
            Assert.True(pl.NumberOfVertices > 100)
        End Using
    End Sub

    ''' <summary>Runs ISLAND_GENERATE on the areas of layer RAUM; returns the hatches, largest first.</summary>
    Private Shared Function Islands(b As Bench) As List(Of Hatch)
        b.Gewerk(1, 3, "RAUM", "RAUMTXT")
        b.AddFunc("ISLAND_GENERATE", baseId:=1)
        b.Run()
        ' Only areas that contain an island get a hatch, as the tests below expect; an area with
        ' no island adds nothing to this list.
        Return b.OnLayer("RAUM").OfType(Of Hatch).OrderByDescending(Function(h) h.Area).ToList
    End Function

    <Fact>
    Public Sub IslandGenerate_HatchesAreaMinusItsIslands()
        Using b As New Bench
            ' The 20 x 20 area holds two islands of 5 x 5 and 3 x 3, giving 400 - 25 - 9 = 366 and
            ' three loops (the outer one plus two).
            b.Poly("RAUM", True, 0, 0, 20, 0, 20, 20, 0, 20)
            b.Poly("RAUM", True, 5, 5, 10, 5, 10, 10, 5, 10)
            b.Poly("RAUM", True, 12, 12, 15, 12, 15, 15, 12, 15)
            ' The square spanning 39..41 crosses this area's edge x = 40, so it is no island. With
            ' no island, this area gets no hatch, hence Single.
            b.Poly("RAUM", True, 30, 0, 40, 0, 40, 10, 30, 10)
            b.Poly("RAUM", True, 39, 2, 41, 2, 41, 4, 39, 4)
            Dim h = Islands(b).Single
            Assert.Equal(3, h.NumberOfLoops)
            Assert.Equal(400 - 25 - 9, h.Area, 6)
        End Using
    End Sub

    <Fact>
    Public Sub IslandGenerate_IslandMayJutOutOnlyWithinTolerance()
        Using b As New Bench
            b.Poly("RAUM", True, 0, 0, 20, 0, 20, 20, 0, 20)
            ' This island reaches 0.005 past the outer edge x = 20 and still counts, so the
            ' tolerance is at least that wide.
            b.Poly("RAUM", True, 15, 12, 20.005, 12, 20.005, 15, 15, 15)
            Assert.Equal(1, Islands(b).Count)
        End Using
    End Sub

    <Fact>
    Public Sub IslandGenerate_IslandInAnIslandIsNoHoleOfTheOuterArea()
        Using b As New Bench
            b.Poly("RAUM", True, 0, 0, 20, 0, 20, 20, 0, 20)
            ' The 2 x 2 square sits in the 10 x 10 island, so the outer hatch is 400 - 100 = 300
            ' and not 296. The 10 x 10 square gets its own hatch of 100 - 4 = 96, and the 2 x 2
            ' square, which holds nothing, gets none.
            b.Poly("RAUM", True, 5, 5, 15, 5, 15, 15, 5, 15)
            b.Poly("RAUM", True, 8, 8, 10, 8, 10, 10, 8, 10)
            Assert.Equal({300.0, 96.0}, Islands(b).Select(Function(h) Math.Round(h.Area, 6)))
        End Using
    End Sub

    <Fact>
    Public Sub RepairPolys_RemovesDuplicateAndRepeatedStartVertices()
        Using b As New Bench
            ' Open, with a doubled (10,0) and a last vertex equal to the first: four vertices and
            ' a closed polyline are expected.
            b.Poly("FLAECHE", False, 0, 0, 10, 0, 10, 0, 10, 10, 0, 10, 0, 0)
            ' (30.00005,10) lies within tolerance of (30,10) and is dropped.
            b.Poly("FLAECHE", True, 20, 0, 30, 0, 30, 10, 30.00005, 10, 20, 10)
            ' Already clean, so it must come out unchanged.
            b.Poly("FLAECHE", True, 40, 0, 50, 0, 50, 10, 40, 10)
            ' The repeated start vertex (60,0) collapses, leaving a closed triangle of three
            ' vertices.
            b.Poly("FLAECHE", True, 60, 0, 60, 0, 70, 0, 70, 10)
            b.Gewerk(2, 3, "FLAECHE", "RAUMTXT")
            ' Base and destination are the same trade 2, so the results are read back from FLAECHE
            ' itself.
            b.AddFunc("REPAIRPOLYS", baseId:=2, destId:=2)
            b.Run()

            Dim pls = b.OnLayer("FLAECHE").OfType(Of Polyline).ToList
            Assert.Equal({"0,0 10,0 10,10 0,10", "20,0 30,0 30,10 20,10", "40,0 50,0 50,10 40,10", "60,0 70,0 70,10"}, pls.Select(AddressOf Verts))
            Assert.All(pls, Sub(p) Assert.True(p.Closed))
        End Using
    End Sub
End Class
