Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' ID numbering in base areas (AddFunc_CalcFromBaseIDs) and the functions not yet
''' implemented; the inside test and the area IDs they rest on.
''' </summary>
Public Class IdNumberingTests

    ''' <summary>Rooms (trade 1, stamps with RAUM_ID) and doors (trade 2, blocks with TUER_ID).</summary>
    Private Shared Sub RoomsAndDoors(b As Bench, internal As String, replaceAtt As String)
        b.Gewerk(1, 3, "RAUM", "STEMPEL")
        b.Gewerk(2, 1, "TUER", "", idVar:="TUER_ID")
        b.AddFunc(internal, 1, 2, replaceAtt)
    End Sub

    <Theory>
    <InlineData("BRABELIX_SUB_CALCDOORID", "TUER_ID", "T")>
    <InlineData("SUB_CALCALLGID", "TUER_ID;X", "X")>
    Public Sub DoorsInsideRoomsAreNumberedAfterTheHighestId(internal As String, replaceAtt As String, typ As String)
        Using b As New Bench
            RoomsAndDoors(b, internal, replaceAtt)
            b.Poly("RAUM", True, 0, 0, 12, 0, 12, 12, 0, 12)
            b.Poly("RAUM", True, 20, 0, 30, 0, 30, 10, 20, 10)
            b.Block("STEMPEL", "STEMPEL", 6, 6, "RAUM_ID=R01")
            b.Block("STEMPEL", "STEMPEL", 25, 5, "RAUM_ID=R02")
            Dim d1 = b.Block("TUER", "TUER", 2, 2, "TUER_ID=")
            Dim kept = b.Block("TUER", "TUER", 3, 3, "TUER_ID=R01-" & typ & "004")
            Dim d3 = b.Block("TUER", "TUER", 8, 8, "TUER_ID=")
            Dim d4 = b.Block("TUER", "TUER", 25, 2, "TUER_ID=")
            Dim outside = b.Block("TUER", "TUER", 50, 50, "TUER_ID=")

            Dim out = b.Run()

            Assert.Contains("3 Blöcke aktualisiert", out)
            Assert.Equal({"R01-" & typ & "005", "R01-" & typ & "006"}, {b.Att(d1, "TUER_ID"), b.Att(d3, "TUER_ID")}.OrderBy(Function(s) s))
            Assert.Equal("R01-" & typ & "004", b.Att(kept, "TUER_ID"))
            Assert.Equal("R02-" & typ & "007", b.Att(d4, "TUER_ID"))
            Assert.Equal("", b.Att(outside, "TUER_ID"))
        End Using
    End Sub

    ''' <summary>
    ''' Room stamps (labels) inside a floor get floor ID + "-000-" + number in their own ID
    ''' attribute; a stamp without that attribute uses up no number.
    ''' </summary>
    <Fact>
    Public Sub RoomLabelsAreNumberedInTheirIdAttribute()
        Using b As New Bench
            b.Gewerk(1, 3, "GESCHOSS", "GESCHTXT", idVar:="GESCH_ID")
            b.Gewerk(2, 3, "RAUM", "RAUMTXT")
            b.AddFunc("BRABELIX_SUB_CALCROOMID", 1, 2)
            b.Poly("GESCHOSS", True, 0, 0, 40, 0, 40, 20, 0, 20)
            b.Block("GESCHLABEL", "GESCHTXT", 1, 19, "GESCH_ID=EG")
            Dim s1 = b.Block("STEMPEL", "RAUMTXT", 5, 5, "RAUM_ID=")
            b.Block("STEMPEL2", "RAUMTXT", 15, 5, "NAME=ohne")
            Dim s2 = b.Block("STEMPEL", "RAUMTXT", 25, 5, "RAUM_ID=")

            Assert.Contains("2 Blöcke aktualisiert", b.Run())
            Assert.Equal({"EG-000-001", "EG-000-002"}, {b.Att(s1, "RAUM_ID"), b.Att(s2, "RAUM_ID")}.OrderBy(Function(s) s))
        End Using
    End Sub

    <Fact>
    Public Sub CellIdIsNotYetImplemented()
        Using b As New Bench
            b.AddFunc("BRABELIX_SUB_CALCCELLID")
            Assert.Contains("Funktion 'BRABELIX_SUB_CALCCELLID' noch nicht implementiert", b.Run())
        End Using
    End Sub

    ''' <summary>Inside test: a door on the outline or within the tolerance (0.01) of it is inside.</summary>
    <Fact>
    Public Sub DoorOnTheOutlineOrWithinToleranceIsInside()
        Using b As New Bench
            RoomsAndDoors(b, "BRABELIX_SUB_CALCDOORID", "TUER_ID")
            b.Poly("RAUM", True, 0, 0, 10, 0, 10, 10, 0, 10)
            b.Block("STEMPEL", "STEMPEL", 2, 2, "RAUM_ID=R01")
            Dim door = b.Block("TUER", "TUER", 10.009, 5, "TUER_ID=")
            b.Run()
            Assert.Equal("R01-T001", b.Att(door, "TUER_ID"))
        End Using
    End Sub

    ''' <summary>
    ''' An area holding two labels (the outer of two nested rooms) gets no ID, is reported and
    ''' numbers nothing; the inner room still numbers its doors.
    ''' </summary>
    <Fact>
    Public Sub AreaWithoutUniqueIdIsReportedAndSkipped()
        Using b As New Bench
            RoomsAndDoors(b, "BRABELIX_SUB_CALCDOORID", "TUER_ID")
            b.Poly("RAUM", True, 0, 0, 20, 0, 20, 20, 0, 20)
            b.Poly("RAUM", True, 2, 2, 8, 2, 8, 8, 2, 8)
            b.Block("STEMPEL", "STEMPEL", 15, 15, "RAUM_ID=R01")
            b.Block("STEMPEL", "STEMPEL", 5, 5, "RAUM_ID=R02")
            Dim ring = b.Block("TUER", "TUER", 15, 5, "TUER_ID=")
            Dim inner = b.Block("TUER", "TUER", 4, 4, "TUER_ID=")

            Dim out = b.Run()

            Assert.Contains("Basisgewerk hat unvollständige ID-Vergabe", out)
            Assert.Equal("", b.Att(ring, "TUER_ID"))
            Assert.Equal("R02-T001", b.Att(inner, "TUER_ID"))
        End Using
    End Sub

    <Fact>
    Public Sub NoDestinationObjectsIsAnError()
        Using b As New Bench
            RoomsAndDoors(b, "BRABELIX_SUB_CALCDOORID", "TUER_ID")
            b.Poly("RAUM", True, 0, 0, 10, 0, 10, 10, 0, 10)
            b.Block("STEMPEL", "STEMPEL", 2, 2, "RAUM_ID=R01")
            Dim out = b.Run()
            Assert.Contains("Keine Zielobjekte für ID-Übertragung", out)
            Assert.Contains("konnte nicht fehlerfrei durchgeführt werden", out)
        End Using
    End Sub
End Class
