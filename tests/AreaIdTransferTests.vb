Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices

''' <summary>Area ID into blocks (host and xref), into attributes by text position, picked blocks numbered.</summary>
Public Class AreaIdTransferTests
    ''' <summary>Area R001 over 0..10 with its stamp; the function writes the given attribute(s).</summary>
    Private Shared Function Room(func As String, att As String) As Bench
        Dim b As New Bench
        b.Gewerk(1, 3, "RAUM", "RAUMSTEMPEL")
        b.AddFunc(func, baseId:=1, replaceAtt:=att)
        ' The area is the closed square from 0 to 10 in x and y; the tests count a point as inside
        ' when it falls in this square, for example 2,2 or 8,8, and as outside at 20 or more.
        b.Poly("RAUM", True, 0, 0, 10, 0, 10, 10, 0, 10)
        ' The stamp sits at 5,5, inside the square, and its RAUM_ID value R001 is the value the
        ' tests expect to find copied into blocks and attributes.
        b.Block("STEMPEL", "RAUMSTEMPEL", 5, 5, "RAUM_ID=R001")
        Return b
    End Function

    ''' <summary>Writes an xref drawing with an INV block (ZU_RAUM_ID "alt") at each x,y; returns their handles.</summary>
    Private Shared Function Xref(file As String, ParamArray xy() As Double) As Long()
        Dim res As New List(Of Long)
        Using db As New Database(True, True)
            Using tr = db.TransactionManager.StartTransaction()
                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForWrite)
                Dim def As New BlockTableRecord With {.Name = "INV"}
                bt.Add(def)
                tr.AddNewlyCreatedDBObject(def, True)
                Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                ' The xy values are read in pairs; an odd count makes xy(i + 1) run past the end
                ' and throw, and no values at all write only the INV definition with no
                ' references.
                For i = 0 To xy.Length - 1 Step 2
                    Dim br As New BlockReference(New Point3d(xy(i), xy(i + 1), 0), def.ObjectId)
                    ms.AppendEntity(br)
                    tr.AddNewlyCreatedDBObject(br, True)
                    ' The attribute starts at the block's insertion point, so when a test computes
                    ' where a block shows in the host, that point also holds for the attribute.
                    Dim ar As New AttributeReference With {.Tag = "ZU_RAUM_ID", .TextString = "alt", .Position = br.Position}
                    br.AttributeCollection.AppendAttribute(ar)
                    tr.AddNewlyCreatedDBObject(ar, True)
                    ' Handle values are kept because this database is disposed after saving; the
                    ' tests reopen the file and find each block again by its handle, in the order
                    ' the pairs were given.
                    res.Add(br.Handle.Value)
                Next
                tr.Commit()
            End Using
            db.SaveAs(file, DwgVersion.Current)
        End Using
        Return res.ToArray
    End Function

    ''' <summary>The first attribute's value of the block with the given handle, as the file holds it.</summary>
    Private Shared Function XrefAtt(file As String, handle As Long) As String
        ' A fresh database reads the file from disk, so the assertion sees only what was saved to
        ' xref.dwg, not what an open document may still hold in memory.
        Using db As New Database(False, True)
            db.ReadDwgFile(file, FileShare.Read, True, "")
            Using tr = db.TransactionManager.StartTransaction()
                Dim br As BlockReference = tr.GetObject(db.GetObjectId(False, New Handle(handle), 0), OpenMode.ForRead)
                ' Index 0 is enough because Xref gives each INV block exactly one attribute,
                ' ZU_RAUM_ID.
                Return CType(tr.GetObject(br.AttributeCollection(0), OpenMode.ForRead), AttributeReference).TextString
            End Using
        End Using
    End Function

    ''' <summary>Sets an attribute's alignment, position and alignment point.</summary>
    Private Shared Sub PlaceAtt(b As Bench, blockId As ObjectId, tag As String, mode As TextHorizontalMode, pos As Point3d, align As Point3d)
        Using tr = b.Doc.TransactionManager.StartTransaction()
            Dim br As BlockReference = tr.GetObject(blockId, OpenMode.ForRead)
            For Each id As ObjectId In br.AttributeCollection
                ' Every attribute is opened for write, but only the one with the matching tag is
                ' changed.
                Dim ar As AttributeReference = tr.GetObject(id, OpenMode.ForWrite)
                If ar.Tag = tag Then
                    ar.HorizontalMode = mode
                    ' Position and alignment point are set separately, so a test can put them on
                    ' different sides of the area border and see which one the command goes by.
                    ar.Position = pos
                    ar.AlignmentPoint = align
                End If
            Next
            tr.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub RoomIdToBlocksWritesBlocksInsideTheArea()
        Using b = Room("BRABELIX_SUB_ROOMIDTOBLOCKS", "ZU_RAUM_ID")
            Dim inside = b.Block("INV", "INV", 2, 2, "ZU_RAUM_ID=")
            Dim outside = b.Block("INV", "INV", 20, 2, "ZU_RAUM_ID=alt")
            ' Only the inside block is updated; the block at 20,2 is outside the square and keeps
            ' "alt".
            Assert.Contains("1 Attribute aktualisiert", b.Run())
            Assert.Equal("R001", b.Att(inside, "ZU_RAUM_ID"))
            Assert.Equal("alt", b.Att(outside, "ZU_RAUM_ID"))
        End Using
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub RoomIdToBlocksWritesXrefFileOnlyWithSaveXrefs(saveXrefs As Boolean)
        Using b = Room("BRABELIX_SUB_ROOMIDTOBLOCKS", "ZU_RAUM_ID")
            Dim file = Path.Combine(b.Folder, "xref.dwg")
            ' Xref blocks at 25,3 and 2,3 attached at -20,0 show at 5,3 (inside the area) and
            ' -18,3 (outside), so only h(0) may change.
            Dim h = Xref(file, 25, 3, 2, 3)
            b.AttachXref("xref.dwg", -20, 0)
            Dim hostBlock = b.Block("INV", "INV", 8, 8, "ZU_RAUM_ID=")
            b.Settings.RKVImport_SaveXrefs = saveXrefs
            b.Run()
            Assert.Equal("R001", b.Att(hostBlock, "ZU_RAUM_ID"))
            ' The inside xref block gets R001 in the file only when SaveXrefs is on; otherwise the
            ' file keeps "alt".
            Assert.Equal(If(saveXrefs, "R001", "alt"), XrefAtt(file, h(0)))
            Assert.Equal("alt", XrefAtt(file, h(1)))
        End Using
    End Sub

    <Fact>
    Public Sub RoomIdToBlocksSavesChangesOfTwoInsertsOfOneXref()
        Using b = Room("BRABELIX_SUB_ROOMIDTOBLOCKS", "ZU_RAUM_ID")
            b.Poly("RAUM", True, 100, 0, 110, 0, 110, 10, 100, 10)
            b.Block("STEMPEL", "RAUMSTEMPEL", 105, 5, "RAUM_ID=R002")
            Dim file = Path.Combine(b.Folder, "xref.dwg")
            ' Through the insert at 0,0, the blocks show at 2,2 (area R001) and 52,2 (no area);
            ' through the insert at 50,0 they show at 52,2 (no area) and 102,2 (area R002 at
            ' 100..110). Each block is therefore written once, giving two updates, and both must
            ' end up in the one saved file.
            Dim h = Xref(file, 2, 2, 52, 2)
            b.AttachXref("xref.dwg", 0, 0)
            b.AttachXref("xref.dwg", 50, 0)
            b.Settings.RKVImport_SaveXrefs = True
            Assert.Contains("2 Attribute aktualisiert", b.Run())
            Assert.Equal("R001", XrefAtt(file, h(0)))
            Assert.Equal("R002", XrefAtt(file, h(1)))
        End Using
    End Sub

    ''' <summary>y.dwg nested at (3,0) in xref.dwg, which sits at (10,0) turned by 90 degrees: its block at (2,1) shows at (9,5).</summary>
    <Fact>
    Public Sub RoomIdToBlocksWritesNestedXrefOnEveryRun()
        Using b = Room("BRABELIX_SUB_ROOMIDTOBLOCKS", "ZU_RAUM_ID")
            Dim host = b.Doc, xfile = Path.Combine(b.Folder, "xref.dwg"), yfile = Path.Combine(b.Folder, "y.dwg")
            ' With no points, xref.dwg gets only the INV definition; it is then opened so y.dwg
            ' can be attached inside it at 3,0 and saved.
            Xref(xfile)
            b.Doc = Application.DocumentManager.Open(xfile)
            b.AttachXref("y.dwg", 3, 0)
            b.Doc.CloseAndSave(xfile)
            b.Doc = host
            ' b.Doc and the active document are both set back to the host before xref.dwg is
            ' attached to it and the command runs.
            Application.DocumentManager.MdiActiveDocument = host
            b.AttachXref("xref.dwg", 10, 0, Math.PI / 2)
            b.Settings.RKVImport_SaveXrefs = True
            For Each run In {1, 2}
                ' y.dwg is rewritten with "alt" before each run, so the second run passes only if
                ' the nested file is written again. Its block at 2,1 lies at 5,1 in xref.dwg;
                ' turned by 90 degrees this becomes -1,5, and moved by 10,0 it becomes 9,5, inside
                ' the square.
                Dim h = Xref(yfile, 2, 1)
                b.Run()
                Assert.Equal("R001", XrefAtt(yfile, h(0)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub RoomIdToAttsTestsEachAttributeAtItsTextPosition()
        Using b = Room("BRABELIX_SUB_ROOMIDTOATT", "ZU_RAUM_ID;TUER_RAUM_ID")
            ' The block itself stands at 20,20, outside the area, but its left-aligned ZU_RAUM_ID
            ' text is moved to 3,3, inside. Its alignment point at 20,20 is left out of the test,
            ' since the expected R001 follows from the position.
            Dim blk = b.Block("TUER", "TUER", 20, 20, "ZU_RAUM_ID=", "TUER_RAUM_ID=alt")
            PlaceAtt(b, blk, "ZU_RAUM_ID", TextHorizontalMode.TextLeft, New Point3d(3, 3, 0), New Point3d(20, 20, 0))
            ' The block at 4,4 is inside, but its ZU_RAUM_ID text is moved to 30,3, outside, so
            ' that attribute stays "alt" while TUER_RAUM_ID is written. Together with the first
            ' block's ZU_RAUM_ID, this makes two updates.
            Dim other = b.Block("TUER", "TUER", 4, 4, "ZU_RAUM_ID=alt", "TUER_RAUM_ID=")
            PlaceAtt(b, other, "ZU_RAUM_ID", TextHorizontalMode.TextLeft, New Point3d(30, 3, 0), New Point3d(30, 3, 0))
            Assert.Contains("2 Attribute aktualisiert", b.Run())
            Assert.Equal("R001", b.Att(blk, "ZU_RAUM_ID"))
            Assert.Equal("alt", b.Att(blk, "TUER_RAUM_ID"))
            Assert.Equal("alt", b.Att(other, "ZU_RAUM_ID"))
            Assert.Equal("R001", b.Att(other, "TUER_RAUM_ID"))
        End Using
    End Sub

    <Theory>
    <InlineData(TextHorizontalMode.TextCenter, 30, 5, "R001")>
    Public Sub RoomIdToAttsUsesTheAlignmentPointOfAlignedText(mode As TextHorizontalMode, posX As Double, alignX As Double, expected As String)
        Using b = Room("BRABELIX_SUB_ROOMIDTOATT", "ZU_RAUM_ID")
            Dim blk = b.Block("TUER", "TUER", 40, 40, "ZU_RAUM_ID=alt")
            ' For centred text the position at x 30 is outside and the alignment point at x 5 is
            ' inside, so R001 shows that the alignment point decides.
            PlaceAtt(b, blk, "ZU_RAUM_ID", mode, New Point3d(posX, 2, 0), New Point3d(alignX, 2, 0))
            b.Run()
            Assert.Equal(expected, b.Att(blk, "ZU_RAUM_ID"))
        End Using
    End Sub

    <Fact>
    Public Sub RoomIdToAttsWithoutAttributeNamesFails()
        ' The attribute list holds only separators and spaces, so there is no name to write; the
        ' run reports the error and the block keeps "alt".
        Using b = Room("BRABELIX_SUB_ROOMIDTOATT", " ;, ")
            Dim blk = b.Block("TUER", "TUER", 2, 2, "ZU_RAUM_ID=alt")
            Dim out = b.Run()
            Assert.Contains("Keine Attributsbezeichnungen", out)
            Assert.Contains("nicht fehlerfrei", out)
            Assert.Equal("alt", b.Att(blk, "ZU_RAUM_ID"))
        End Using
    End Sub

    Private Shared Function SetAndCount() As Bench
        Dim b As New Bench
        b.AddFunc("BRABELIX_SUB_SETANDCOUNTID", replaceAtt:="RAUM_ID")
        Return b
    End Function

    <Fact>
    Public Sub SetAndCountIdNumbersPickedBlocks()
        Using b = SetAndCount()
            Dim ids = {b.Block("R", "R", 0, 0, "RAUM_ID="), b.Block("R", "R", 5, 0, "RAUM_ID="), b.Block("R", "R", 9, 0, "RAUM_ID=x")}
            ' The input lines are the start value, then the hex handles that the editor's entity
            ' prompt parses, then an empty line that ends picking. The first pick, ids(1), gets
            ' T006 and the second, ids(0), gets T007, so the number goes up before each write; the
            ' unpicked ids(2) keeps "x".
            b.Run("B01-T005" & vbLf & Hex(ids(1).Handle.Value) & vbLf & Hex(ids(0).Handle.Value) & vbLf & vbLf)
            Assert.Equal({"B01-T007", "B01-T006", "x"}, ids.Select(Function(i) b.Att(i, "RAUM_ID")).ToArray)
        End Using
    End Sub

    ''' <summary>A digit right after the last dash starts the number; it keeps its width, so 999 wraps to 000.</summary>
    <Fact>
    Public Sub SetAndCountIdCountsOnFromTheNumberAfterTheLastDash()
        Using b = SetAndCount()
            Dim blk = b.Block("R", "R", 0, 0, "RAUM_ID=")
            ' Counting on from 999 keeps the three digits and gives 000 rather than 1000.
            b.Run("G-999" & vbLf & Hex(blk.Handle.Value) & vbLf)
            Assert.Equal("G-000", b.Att(blk, "RAUM_ID"))
        End Using
    End Sub

    <Fact>
    Public Sub SetAndCountIdSkipsPicksThatAreNoBlock()
        Using b = SetAndCount()
            Dim blk = b.Block("R", "R", 0, 0, "RAUM_ID=")
            Dim pl = b.Poly("RAUM", True, 0, 0, 1, 0, 1, 1)
            ' A polyline pick gives the wrong-type message and FFFFF gives the no-object message;
            ' neither uses up a number, so the block picked last gets 6, one above the start value
            ' 5. The end of input then ends the picking.
            Dim out = b.Run("5" & vbLf & Hex(pl.Handle.Value) & vbLf & "FFFFF" & vbLf & Hex(blk.Handle.Value) & vbLf)
            Assert.Contains("Falscher Objekttyp", out)
            Assert.Contains("Kein Objekt gefunden", out)
            Assert.Equal("6", b.Att(blk, "RAUM_ID"))
        End Using
    End Sub
End Class
