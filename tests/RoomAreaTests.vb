Imports Teigha.DatabaseServices

''' <summary>Room area check, net room area and perimeter into the room label.</summary>
Public Class RoomAreaTests
    ''' <summary>Rooms on RAUM (trade 1, label RAUM_ID/RAUM_FLAECHE blocks on RAUM_TXT), shafts on SCHACHT (trade 2).</summary>
    Private Shared Function Setup(internal As String, Optional replaceAtt As String = "RAUM_FLAECHE") As Bench
        ' Returns the Bench undisposed; each test owns it through its Using block. Trade 1 is the
        ' room trade with labels on RAUM_TXT, trade 2 holds the shafts, and they are passed as
        ' base and destination of the function.
        Dim b As New Bench
        b.AddFunc(internal, baseId:=1, destId:=2, replaceAtt:=replaceAtt)
        b.Gewerk(1, 3, "RAUM", "RAUM_TXT", isRoom:=True)
        b.Gewerk(2, 3, "SCHACHT", "")
        Return b
    End Function

    ''' <summary>
    ''' Draws a w x h rectangle from (x,0) and puts its label inside it at (x+1,1), carrying RAUM_ID
    ''' and the value under tag.
    ''' </summary>
    Private Shared Function Room(b As Bench, x As Double, w As Double, h As Double, id As String, value As String, Optional tag As String = "RAUM_FLAECHE") As ObjectId
        b.Poly("RAUM", True, x, 0, x + w, 0, x + w, h, x, h)
        Return b.Block("RAUMSTEMPEL", "RAUM_TXT", x + 1, 1, "RAUM_ID=" & id, tag & "=" & value)
    End Function

    <Fact>
    Public Sub CalcRoomAreaMarksTheLabelOfTheDeviatingRoom()
        Using b = Setup("BRABELIX_SUB_CALC_ROOMAREA")
            ' R1: 100 minus the 1 x 1 shaft is 99, equal to the stored 99. R2: 10 x 5 = 50 against
            ' a stored 40, which is 20 % off, so only R2's label at x = 21 gets a circle, and the
            ' stored value stays.
            Room(b, 0, 10, 10, "R1", "99")
            Dim bad = Room(b, 20, 10, 5, "R2", "40")
            b.Poly("SCHACHT", True, 2, 2, 3, 2, 3, 3, 2, 3)
            b.Run()
            Dim marks = b.OnLayer(b.Settings.RKVErrObjLayer_Label)
            Assert.Single(marks)
            Dim c As Circle = Assert.IsType(Of Circle)(marks(0))
            Assert.InRange(c.Center.X, 21.0, 22.0)
            Assert.Equal("40", b.Att(bad, "RAUM_FLAECHE"))
        End Using
    End Sub

    <Fact>
    Public Sub SetRoomAreaWritesTheNetArea()
        Using b = Setup("BRABELIX_SUB_SET_ROOMAREA")
            Dim r1 = Room(b, 0, 10, 10, "R1", "1")
            Dim r2 = Room(b, 20, 10, 5, "R2", "1")
            b.Poly("SCHACHT", True, 2, 2, 4, 2, 4, 3, 2, 3)
            b.Poly("SCHACHT", True, 22, 1, 23, 1, 23, 2, 22, 2)
            b.Run()
            ' Net areas are 100 - 2 = 98 and 50 - 1 = 49, expected in the #.00 format with the m2
            ' suffix.
            Assert.Equal(98.0.ToString("#.00") & "m2", b.Att(r1, "RAUM_FLAECHE"))
            Assert.Equal(49.0.ToString("#.00") & "m2", b.Att(r2, "RAUM_FLAECHE"))
        End Using
    End Sub

    <Fact>
    Public Sub SetUmfangWritesThePerimeter()
        Using b = Setup("BRABELIX_SUB_SET_UMFANG", "RAUM_UMFANG")
            Dim r1 = Room(b, 0, 10, 10, "R1", "", "RAUM_UMFANG")
            Dim r2 = Room(b, 20, 12, 4, "R2", "", "RAUM_UMFANG")
            b.Run()
            ' Perimeters are 2 * (10 + 10) = 40 and 2 * (12 + 4) = 32, with no unit suffix.
            Assert.Equal(40.0.ToString("#.00"), b.Att(r1, "RAUM_UMFANG"))
            Assert.Equal(32.0.ToString("#.00"), b.Att(r2, "RAUM_UMFANG"))
        End Using
    End Sub

    ''' <summary>Net area 100: a decimal comma value within RKVAddFunc_RoomAreaDiffPercent (2) passes; no positive value is flagged.</summary>
    <Theory>
    <InlineData("98,5", 0)>
    <InlineData("", 1)>
    Public Sub AreaDeviationIsFlaggedAbovePercent(stored As String, marks As Integer)
        Using b = Setup("BRABELIX_SUB_CALC_ROOMAREA")
            ' 98,5 is read with a decimal comma: it is 1.5 % below 100, inside the 2 % limit, so
            ' there is no mark. An empty value is flagged.
            Room(b, 0, 10, 10, "R1", stored)
            b.Run()
            Assert.Equal(marks, b.OnLayer(b.Settings.RKVErrObjLayer_Label).Count)
        End Using
    End Sub

    ''' <summary>
    ''' A shaft only touching the 10 x 10 room is not subtracted (one inside is, see
    ''' SetRoomAreaWritesTheNetArea), and none is while the label holds no positive value.
    ''' </summary>
    <Theory>
    <InlineData(10, 4, "1", 100)>
    <InlineData(2, 2, "", 100)>
    Public Sub ShaftsTouchingOrWithoutStoredAreaAreNotSubtracted(x As Double, y As Double, stored As String, net As Double)
        Using b = Setup("BRABELIX_SUB_SET_ROOMAREAOM2")
            Dim r = Room(b, 0, 10, 10, "R1", stored)
            ' In the first case the shaft spans x 10..11 and only touches the room's right edge,
            ' so 100 stays. In the second it lies inside, but with nothing stored nothing is
            ' subtracted.
            b.Poly("SCHACHT", True, x, y, x + 1, y, x + 1, y + 1, x, y + 1)
            b.Run()
            Assert.Equal(net.ToString("#.00"), b.Att(r, "RAUM_FLAECHE"))
        End Using
    End Sub

    ''' <summary>A room needs exactly one label: rooms with none or two are reported, the others are still written.</summary>
    <Fact>
    Public Sub RoomWithoutOrWithTwoLabelsIsReported()
        Using b = Setup("BRABELIX_SUB_SET_UMFANG", "RAUM_UMFANG")
            ' The room at 0 has no label, the room at 20 gets a second label at (22,5), and the
            ' room at 40 is the control that must still be written.
            b.Poly("RAUM", True, 0, 0, 10, 0, 10, 10, 0, 10)
            Dim l1 = Room(b, 20, 10, 10, "R2", "", "RAUM_UMFANG")
            Dim l2 = b.Block("RAUMSTEMPEL", "RAUM_TXT", 22, 5, "RAUM_ID=R3", "RAUM_UMFANG=")
            Dim good = Room(b, 40, 10, 10, "R4", "", "RAUM_UMFANG")
            Dim out = b.Run()
            Assert.Contains("hat kein Labelobjekt", out)
            Assert.Contains("hat mehr als ein Labelobjekt", out)
            Assert.Contains("konnte nicht fehlerfrei", out)
            Assert.Equal("", b.Att(l1, "RAUM_UMFANG") & b.Att(l2, "RAUM_UMFANG"))
            Assert.Equal(40.0.ToString("#.00"), b.Att(good, "RAUM_UMFANG"))
        End Using
    End Sub
End Class
