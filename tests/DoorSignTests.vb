Imports System.Configuration
Imports Teigha.DatabaseServices

''' <summary>Door-sign numbers, workplace numbers and IDs, room number from the door sign.</summary>
Public Class DoorSignTests
    ''' <summary>Trade 1: room areas on RAUM labelled by RAUMSTEMPEL blocks; trade 2: workplace blocks on AP.</summary>
    Private Shared Sub Trades(b As Bench, internal As String, baseId As Integer, destId As Integer, Optional replaceAtt As String = "")
        ' Trade 2 keeps its IDs in APNR; baseId and destId pick which trades the add function
        ' works from and on.
        b.Gewerk(1, 3, "RAUM", "RAUMSTEMPEL")
        b.Gewerk(2, 1, "AP", "AP", idVar:="APNR")
        b.AddFunc(internal, baseId, destId, replaceAtt)
    End Sub

    Private Shared Function Room(b As Bench, x As Double, raumId As String, Optional schild As String = "") As ObjectId
        ' A 4 by 4 room at x with its label block in the middle at (x + 2, 2); rooms placed 10
        ' apart never touch, and TUERSCHILDNUMMER starts empty unless schild is given.
        b.Poly("RAUM", True, x, 0, x + 4, 0, x + 4, 4, x, 4)
        Return b.Block("RAUMSTEMPEL", "RAUMSTEMPEL", x + 2, 2, "RAUM_ID=" & raumId, "TUERSCHILDNUMMER=" & schild)
    End Function

    <Fact>
    Public Sub DoorSignsFromRoomIds()
        ' SavedDefaults comes first, so it takes its snapshot before Bench changes the database
        ' path, and it is disposed after the bench, restoring the settings last.
        Using s As New SavedDefaults, b As New Bench
            Trades(b, "BRABELIX_SUB_SETTUERSCHILDIDBYID_A", 1, 1)
            Dim r1 = Room(b, 0, "W-1-A-01-012-2")
            Dim r2 = Room(b, 10, "W-1-A-01-013")
            Dim r3 = Room(b, 20, "W-1-A-01-014-1", "X9")
            ' Two answers, "T" and ".", one per line.
            Dim out = b.Run("T" & vbLf & "." & vbLf)
            ' Trace: W-1-A-01-012-2 has six parts; T, the fifth part 012, the "." and the sixth
            ' part turned into a letter give T012.B. The room with no sixth part gives T013, and
            ' X9 was already set and stays.
            Assert.Equal({"T012.B", "T013", "X9"}, {b.Att(r1, "TUERSCHILDNUMMER"), b.Att(r2, "TUERSCHILDNUMMER"), b.Att(r3, "TUERSCHILDNUMMER")})
            Assert.Contains("2 Blöcke aktualisiert", out)
        End Using
    End Sub

    <Fact>
    Public Sub WorkplaceNumbersContinuePerRoom()
        Using b As New Bench
            Trades(b, "SUB_APNR_VON_ZURAUMNR", 2, 2, "APNR")
            Const r12 = "W01-1-A-01-012-000", r13 = "W01-1-A-01-013-000"
            ' This block already holds 007 for r12 and is not among the updated ones.
            b.Block("APBLK", "AP", 1, 1, "ZU_RAUM_ID=" & r12 & "-X", "APNR=" & r12 & "-AP007")
            Dim ids = {b.Block("APBLK", "AP", 2, 1, "ZU_RAUM_ID=" & r12, "APNR="),
                       b.Block("APBLK", "AP", 3, 1, "ZU_RAUM_ID=" & r13, "APNR="),
                       b.Block("APBLK", "AP", 4, 1, "ZU_RAUM_ID=" & r12, "APNR="),
                       b.Block("APBLK", "AP", 5, 1, "ZU_RAUM_ID=", "APNR=")}
            Dim out = b.Run()
            ' Numbers are handed out in drawing order: r12 goes on with 008 and 009, r13 starts at
            ' 001, and the block with no room id stays blank, three updates in all.
            Assert.Equal({r12 & "-AP008", r13 & "-AP001", r12 & "-AP009", ""}, ids.Select(Function(id) b.Att(id, "APNR")))
            Assert.Contains("3 Attribute aktualisiert", out)
        End Using
    End Sub

    <Fact>
    Public Sub WorkplaceIdsFromRoomIdAndNumber()
        Using b As New Bench
            ' "APNR;AP_ID" names the source attribute and the target attribute.
            Trades(b, "SUB_APNR_VON_ZURAUMNRAPNR", 2, 2, "APNR;AP_ID")
            Dim ids = {b.Block("APBLK", "AP", 1, 1, "ZU_RAUM_ID=R12", "APNR=004", "AP_ID=alt"),
                       b.Block("APBLK", "AP", 2, 1, "ZU_RAUM_ID=R13", "APNR=1", "AP_ID="),
                       b.Block("APBLK", "AP", 3, 1, "ZU_RAUM_ID=R14", "APNR=", "AP_ID=alt")}
            Dim out = b.Run()
            ' AP_ID becomes the room id, "-AP" and APNR exactly as written, so 004 keeps its zeros
            ' and 1 stays 1; an empty APNR leaves the old AP_ID in place.
            Assert.Equal({"R12-AP004", "R13-AP1", "alt"}, ids.Select(Function(id) b.Att(id, "AP_ID")))
            Assert.Contains("2 Attribute aktualisiert", out)
        End Using
    End Sub

    <Fact>
    Public Sub RoomNumberFromDoorSign()
        Using b As New Bench
            ' destId 0, and the pair is split by "|": the door-sign number is copied into
            ' RAUM_NUMMER of the door blocks.
            Trades(b, "SUB_RNR_VON_TUERSCHILD", 1, 0, "TUERSCHILDNUMMER|RAUM_NUMMER")
            Room(b, 0, "W-1-A-01-012", "T012")
            Room(b, 10, "W-1-A-01-013", "T013")
            ' The first door lies inside room 1 (x 0 to 4), the second inside room 2 (x 10 to 14)
            ' and the third in neither, so only the first two get a value, overwriting "alt" in
            ' the second.
            Dim ids = {b.Block("TUER", "TUER", 1, 1, "ZU_RAUM_ID=", "RAUM_NUMMER="),
                       b.Block("TUER", "TUER", 13, 3, "ZU_RAUM_ID=", "RAUM_NUMMER=alt"),
                       b.Block("TUER", "TUER", 50, 50, "ZU_RAUM_ID=", "RAUM_NUMMER=")}
            Dim out = b.Run()
            Assert.Equal({"T012", "T013", ""}, ids.Select(Function(id) b.Att(id, "RAUM_NUMMER")))
            Assert.Contains("2 Attribute aktualisiert", out)
        End Using
    End Sub

    ''' <summary>
    ''' Answers are split at "|": "||" keeps P and / and gives P012/2; "Q|-|" gives Q012-2 and saves
    ''' Q and -; "Q|" ends the input at the separator prompt, so nothing is written and only Q is
    ''' saved.
    ''' </summary>
    <Theory>
    <InlineData("||", "P012/2", "P", "/")>
    <InlineData("Q|-|", "Q012-2", "Q", "-")>
    <InlineData("Q|", "", "Q", "/")>
    Public Sub EmptyAnswerKeepsDefaultNewAnswerIsSaved(answers As String, expected As String, praef As String, trenn As String)
        Using s As New SavedDefaults, b As New Bench
            ' The stored defaults are set and saved before the run, so the prompts offer them.
            s.Settings("addFunc_TurschID_Praef") = "P"
            s.Settings("addFunc_TurschID_Trenn") = "/"
            s.Settings.Save()
            Trades(b, "BRABELIX_SUB_SETTUERSCHILDIDBYID_N", 1, 1)
            Dim r = Room(b, 0, "W-1-A-01-012-2")
            Dim out = b.Run(answers.Replace("|", vbLf))
            Assert.Contains("Präfix eingeben <P>", out)
            Assert.Equal(expected, b.Att(r, "TUERSCHILDNUMMER"))
            ' Reload reads the stored values back, so the check sees what was saved and not just
            ' the in-memory object.
            s.Settings.Reload()
            Assert.Equal({praef, trenn}, {s.Settings("addFunc_TurschID_Praef"), s.Settings("addFunc_TurschID_Trenn")})
        End Using
    End Sub

    ''' <summary>
    ''' In the numeric variant the six-part W-1-A-01-012-3 becomes T012.3, while the four-part
    ''' W-1-012-3 leaves the attribute empty.
    ''' </summary>
    <Theory>
    <InlineData("W-1-A-01-012-3", "T012.3")>
    <InlineData("W-1-012-3", "")>
    Public Sub SuffixNumericalFromSixthPartOfLongIdsOnly(raumId As String, expected As String)
        Using s As New SavedDefaults, b As New Bench
            Trades(b, "BRABELIX_SUB_SETTUERSCHILDIDBYID_N", 1, 1)
            Dim r = Room(b, 0, raumId)
            b.Run("T" & vbLf & "." & vbLf)
            Assert.Equal(expected, b.Att(r, "TUERSCHILDNUMMER"))
        End Using
    End Sub

    <Fact>
    Public Sub AlphabeticWithNonNumericSuffixDropsTheRun()
        Using s As New SavedDefaults, b As New Bench
            Trades(b, "BRABELIX_SUB_SETTUERSCHILDIDBYID_A", 1, 1)
            Dim r1 = Room(b, 0, "W-1-A-01-012-2")
            ' The non-numeric suffix X makes the calculation fail, and the whole run is dropped:
            ' the valid room r1 stays empty as well.
            Dim r2 = Room(b, 10, "W-1-A-01-013-X")
            Dim out = b.Run("T" & vbLf & "." & vbLf)
            Assert.Equal({"", ""}, {b.Att(r1, "TUERSCHILDNUMMER"), b.Att(r2, "TUERSCHILDNUMMER")})
            Assert.Contains("Unbekannter Fehler bei Berechnung von IDs", out)
        End Using
    End Sub

    <Fact>
    Public Sub ShortRoomKeyDropsTheWorkplaceNumbering()
        Using b As New Bench
            Trades(b, "SUB_APNR_VON_ZURAUMNR", 2, 2, "APNR")
            Dim ok = b.Block("APBLK", "AP", 1, 1, "ZU_RAUM_ID=W01-1-A-01-012-000", "APNR=")
            ' A room key with only two parts stops the numbering for every block, so the valid
            ' block keeps an empty APNR.
            b.Block("APBLK", "AP", 2, 1, "ZU_RAUM_ID=W01-1", "APNR=")
            Dim out = b.Run()
            Assert.Equal("", b.Att(ok, "APNR"))
            Assert.Contains("Unbekannter Fehler bei AP ID-Übertragung", out)
        End Using
    End Sub

    ''' <summary>
    ''' Each row gives a single attribute name where a pair is expected: APNR without ";" fails
    ''' during the transfer and TUERSCHILDNUMMER without "|" fails before it. Each gives its own
    ''' message plus the general failure line, and the block keeps its values.
    ''' </summary>
    <Theory>
    <InlineData("SUB_APNR_VON_ZURAUMNRAPNR", 2, 2, "APNR", "Unbekannter Fehler bei AP ID-Übertragung")>
    <InlineData("SUB_RNR_VON_TUERSCHILD", 1, 0, "TUERSCHILDNUMMER", "Keine Attributsbezeichnungen für ID-Übertragung angegeben")>
    Public Sub AttributePairWithoutSeparatorFails(internal As String, baseId As Integer, destId As Integer, replaceAtt As String, message As String)
        Using b As New Bench
            Trades(b, internal, baseId, destId, replaceAtt)
            Room(b, 0, "W-1-A-01-012", "T012")
            Dim ap = b.Block("APBLK", "AP", 1, 1, "ZU_RAUM_ID=R12", "APNR=004", "RAUM_NUMMER=")
            Dim out = b.Run()
            Assert.Contains(message, out)
            Assert.Contains("konnte nicht fehlerfrei durchgeführt werden", out)
            Assert.Equal({"004", ""}, {b.Att(ap, "APNR"), b.Att(ap, "RAUM_NUMMER")})
        End Using
    End Sub
End Class

''' <summary>
''' The plug-in's user settings as saved in the test host's user config (the door-sign function saves
''' them all, the database path a Bench sets included), saved back on Dispose.
''' </summary>
Friend Class SavedDefaults
    Implements IDisposable
    ''' <summary>
    ''' The same object Bench uses, so values a Bench sets are seen here.
    ''' </summary>
    Public ReadOnly Settings As ApplicationSettingsBase = Bench.UserSettings
    ''' <summary>
    ''' The three snapshotted values; saved holds them in the same order.
    ''' </summary>
    Private ReadOnly names As String() = {"addFunc_TurschID_Praef", "addFunc_TurschID_Trenn", "RKVConfig_MdbFullFileName"}
    Private ReadOnly saved As Object()

    Public Sub New()
        ' Reload first, so the snapshot holds the stored values and not changes left in memory.
        Settings.Reload()
        saved = names.Select(Function(n) Settings(n)).ToArray
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Writes the snapshot back and saves it, so the stored user config ends as it was before,
        ' database path included.
        For i = 0 To names.Length - 1
            Settings(names(i)) = saved(i)
        Next
        Settings.Save()
    End Sub
End Class
