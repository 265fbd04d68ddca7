Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices

''' <summary>Floor and room data from the SAP tables.</summary>
Public Class SolvalixTests
    ''' <summary>
    ''' Layer of the floor blocks made by Floors and searched by the floor functions; RoomLayer
    ''' holds the room blocks.
    ''' </summary>
    Private Const Floor As String = "ARFMGEID-B-------4--"
    Private Const RoomLayer As String = "ARRAEINF-B-------0--"

    ''' <summary>Saves the drawing under name (its parts split at "_" are read) and makes it the active one.</summary>
    Private Shared Sub Rename(b As Bench, name As String)
        ' The parts of the name feed the IDs: ABC_EG.dwg yields the prefix ABC and the floor EG,
        ' as in ABC-007-EG.
        Dim file = Path.Combine(b.Folder, name)
        ' Save first, then close the document and reopen the file, replacing b.Doc so that later
        ' Bench calls act on the renamed drawing; closing before saving would lose the drawing.
        b.Doc.Database.SaveAs(file, DwgVersion.Current)
        b.Doc.CloseAndDiscard()
        b.Doc = Application.DocumentManager.Open(file)
    End Sub

    ''' <summary>Answers the next dialog (after 3 s, or once it is shown): types text (when given) and presses Return.</summary>
    Private Shared Function Answer(Optional text As String = Nothing) As Process
        ' Needs sh and xdotool. It waits 3 s, then up to 60 s for a visible window, focuses it,
        ' types the text with a 50 ms delay when text is given, and presses Return. Starting it
        ' before Run lets the keystrokes reach the dialog that Run shows.
        Dim typing = If(text Is Nothing, "", " type --delay 50 '" & text & "'")
        Return Process.Start("sh", "-c ""sleep 3; timeout 60 xdotool search --sync --onlyvisible --name . windowfocus --sync" & typing & "; sleep 0.5; xdotool key Return""")
    End Function

    Private Shared Function Value(sql As String) As String
        ' First column of the first row, as text; a query that returns no rows throws at Rows(0).
        Return RKVConfigDb.RunQuery(sql, True).Rows(0)(0).ToString
    End Function

    Private Shared Function Floors(b As Bench, ParamArray aBgf() As String) As ObjectId()
        ' Makes one floor block per A_BGF value at x = 5, 25, 45 and so on, each with GESCHOSS_ID
        ' alt and empty BEZEICHNUNG and ID, so the tests can see which attributes a run changed.
        Return aBgf.Select(Function(a, i) b.Block("AR_FM_GESCHOSS", Floor, i * 20 + 5, 5, "A_BGF=" & a, "GESCHOSS_ID=alt", "BEZEICHNUNG=", "ID=")).ToArray
    End Function

    <Fact>
    Public Sub GeschIdFoundOrNumbered()
        Using b As New Bench
            Rename(b, "ABC_EG.dwg")
            ' F1 already maps to ABC-007, F2 has an empty RKV_ID, and X9 carries another prefix,
            ' which does not count for ABC numbering.
            b.Sql("INSERT INTO T_OEBBDW_RKVMAP VALUES ('F1', 'ABC-007'), ('F2', ''), ('X9', 'XYZ-999')")
            b.AddFunc("SOLVALIX_GESCHID")
            ' The second floor's A_BGF is "F2 EG". It is expected to be cut back to the key F2,
            ' and the floor is numbered ABC-008, one above the highest ABC ID 007, with the map
            ' row updated to match.
            Dim fl = Floors(b, "F1", "F2 EG")
            b.Run()
            Assert.Equal("ABC-007-EG", b.Att(fl(0), "GESCHOSS_ID"))
            Assert.Equal("ABC-008-EG", b.Att(fl(1), "GESCHOSS_ID"))
            Assert.Equal("F2", b.Att(fl(1), "A_BGF"))
            Assert.Equal("ABC-008", Value("SELECT RKV_ID FROM T_OEBBDW_RKVMAP WHERE IFLOT_TPLNR='F2'"))
        End Using
    End Sub

    <Fact>
    Public Sub GeschNrIntoRoomBlocksOfItsFloor()
        Using b As New Bench
            ' Two floor areas hold floor blocks with A_BGF 01 and 02. The room blocks inside them
            ' get that value in GESCHOSS_NR; the second sits on a layer differing in one character
            ' and is still written, while the one at (50,50) lies in no area and keeps x, hence
            ' two updates.
            b.Gewerk(1, 3, "GESCHOSS", Floor, idVar:="GESCHOSS_ID")
            b.AddFunc("SOLVALIX_GESCHNR2RAUM", baseId:=1, replaceAtt:="GESCHOSS_NR")
            b.Poly("GESCHOSS", True, 0, 0, 10, 0, 10, 10, 0, 10)
            b.Poly("GESCHOSS", True, 20, 0, 30, 0, 30, 10, 20, 10)
            b.Block("AR_FM_GESCHOSS", Floor, 5, 5, "A_BGF=01", "GESCHOSS_ID=G1")
            b.Block("AR_FM_GESCHOSS", Floor, 25, 5, "A_BGF=02", "GESCHOSS_ID=G2")
            Dim rooms = {b.Block("RB", RoomLayer, 2, 2, "GESCHOSS_NR="), b.Block("RB", "ARRAEINF-B-------1--", 22, 8, "GESCHOSS_NR="),
                         b.Block("RB", RoomLayer, 50, 50, "GESCHOSS_NR=x")}
            Assert.Contains("2 Attribute aktualisiert", b.Run())
            Assert.Equal({"01", "02", "x"}, rooms.Select(Function(r) b.Att(r, "GESCHOSS_NR")))
        End Using
    End Sub

    <Fact>
    Public Sub RaumBlockFromTexts()
        Using b As New Bench
            b.Gewerk(1, 3, "RAUM", "RAUMTEXT")
            b.AddFunc("SOLVALIX_RAUMBLKFROMTXT", 1, 1, replaceAtt:="RAUMTEXT")
            ' Three areas: the first holds a name text and a number text, the second only a name,
            ' and the third only the number 8,00; the text at x = 60 lies in none.
            b.Poly("RAUM", True, 0, 0, 10, 0, 10, 10, 0, 10)
            b.Poly("RAUM", True, 20, 0, 30, 0, 30, 10, 20, 10)
            b.Poly("RAUM", True, 40, 0, 50, 0, 50, 10, 40, 10)
            b.Text("RAUMTEXT", 2, 5, "1 - Büro")
            b.Text("RAUMTEXT", 2, 3, "12,50")
            b.Text("RAUMTEXT", 22, 5, "2 - Lager")
            b.Text("RAUMTEXT", 42, 5, "8,00")
            b.Text("RAUMTEXT", 60, 5, "3 - Außen")
            b.Run()
            Dim made = b.OnLayer(RoomLayer).Cast(Of BlockReference).OrderBy(Function(r) r.Position.X).ToList
            ' Only areas with a name text get an AR_RA_RAUMBLOCK, so two blocks are made. The name
            ' goes to RAUM_BEZEICHNUNG and the number text goes unchanged to RAUM_FLAECHE, which
            ' is empty when there is no number text.
            Assert.Equal(2, made.Count)
            Assert.Equal("AR_RA_RAUMBLOCK", made(0).Name)
            Assert.Equal({"1 - Büro", "12,50", "2 - Lager", ""},
                         {b.Att(made(0).Id, "RAUM_BEZEICHNUNG"), b.Att(made(0).Id, "RAUM_FLAECHE"), b.Att(made(1).Id, "RAUM_BEZEICHNUNG"), b.Att(made(1).Id, "RAUM_FLAECHE")})
        End Using
    End Sub

    ''' <summary>Rooms W1 with two room blocks; the level is typed into the InputBox.</summary>
    <Fact>
    Public Sub Sap2RaumFillsRoomBlocks()
        Using b As New Bench
            b.Gewerk(1, 3, "RAUM", "RAUMTEXT")
            b.AddFunc("SOLVALIX_SAP2RAUMBLK", 1, 1)
            b.Poly("RAUM", True, 0, 0, 10, 0, 10, 10, 0, 10)
            ' Property names and values are '#'-separated lists paired by position, so Raumfläche
            ' gets 24,5 and Bodenbelag gets Parkett.
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPRTPRKV VALUES ('O1', 'W1 E1 00012', '', 'RAUM', 3000, 'Raumfläche#Bodenbelag', '24,5#Parkett'), ('O2', 'W1 E1 000-3', '', 'RAUM', 3000, 'Bodenbelag', 'Fliesen')")
            ' The key is built from ZUSATZINFORMATION_1, the level typed in, and the number before
            ' " - " in the name padded to five characters: W1 + E1 + 12 gives W1 E1 00012, and -3
            ' gives 000-3.
            Dim rooms = {b.Block("AR_RA_RAUMBLOCK", RoomLayer, 2, 2, "ZUSATZINFORMATION_1=W1", "RAUM_BEZEICHNUNG=12 - Büro", "ZUSATZINFORMATION_2=", "RAUM_BODENBELAG=", "RAUM_FLAECHE_1800="),
                         b.Block("AR_RA_RAUMBLOCK", RoomLayer, 4, 4, "ZUSATZINFORMATION_1=W1", "RAUM_BEZEICHNUNG=-3 - Lager", "ZUSATZINFORMATION_2=", "RAUM_BODENBELAG=", "RAUM_FLAECHE_1800=")}
            Using Answer("E1")
                b.Run()
            End Using
            Assert.Equal({"W1 E1 00012", "Parkett", "24,5"}, {"ZUSATZINFORMATION_2", "RAUM_BODENBELAG", "RAUM_FLAECHE_1800"}.Select(Function(t) b.Att(rooms(0), t)))
            ' The second row lists only Bodenbelag, so the area attribute stays empty.
            Assert.Equal({"W1 E1 000-3", "Fliesen", ""}, {"ZUSATZINFORMATION_2", "RAUM_BODENBELAG", "RAUM_FLAECHE_1800"}.Select(Function(t) b.Att(rooms(1), t)))
        End Using
    End Sub

    <Fact>
    Public Sub RaumBlockFromRaumBlocks()
        Using b As New Bench
            b.AddFunc("SOLVALIX_RAUMBLKFROMBLOCK")
            ' MARKMAL is a '#'-delimited list. R12 appears in it, so the room whose number
            ' attribute holds R12 gets NE-1 in ZUSATZINFORMATION_2.
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPRTPRKV (IFLOT_TPLNR, MARKMAL) VALUES ('NE-1', '#X#R12#')")
            ' The third source block has no NAME attribute and yields no new block, so two are
            ' made. RAUM_NUMMER is expected to hold the tag name (NR12, NR99), not its value.
            b.Block("RAUM", "RAUMALT", 5, 5, "GEB=A", "NR12=R12", "NAME=Büro")
            b.Block("RAUM", "RAUMALT", 25, 5, "GEB=A", "NR99=R99", "NAME=Lager")
            b.Block("RAUM", "RAUMALT", 45, 5, "GEB=A", "NR1=R1")
            b.Run()
            Dim made = b.OnLayer(RoomLayer).Cast(Of BlockReference).OrderBy(Function(r) r.Position.X).ToList
            Assert.Equal(2, made.Count)
            Assert.Equal({"Büro", "NR12", "NE-1", ""}, {"RAUM_BEZEICHNUNG", "RAUM_NUMMER", "ZUSATZINFORMATION_2", "RAUM_FLAECHE"}.Select(Function(t) b.Att(made(0).Id, t)))
            Assert.Equal({"R99", "NR99", "", "Lager"}, {"RAUM_BEZEICHNUNG", "RAUM_NUMMER", "ZUSATZINFORMATION_2", "RAUM_FLAECHE"}.Select(Function(t) b.Att(made(1).Id, t)))
        End Using
    End Sub

    <Fact>
    Public Sub WindowAndDoorFromSap()
        Using b As New Bench
            ' Two layer patterns with wildcards, separated by ';', select the window and door
            ' blocks.
            b.Gewerk(1, 1, "AROFEINF*;AROTEINF*", "")
            b.AddFunc("SOLVALIX_TUERFENSTERFROMSAP", 1, 1)
            ' Equipment numbers are 18 digits with leading zeros; the blocks hold 12345 and 777
            ' and are expected to match them.
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPREQRKV VALUES ('O1', '000000000000012345'), ('O2', '000000000000000777')")
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPREQRKV_MERKMAL VALUES ('O1', '120 cm', '140cm', 'F-1', '', '', '', ''), ('O2', '', '', '', '90 cm', '210', 'EI30', 'T-7')")
            Dim win = b.Block("FE", "AROFEINF-B-------1--", 5, 5, "ZUSATZINFORMATION_2=12345", "DIM_BREITE=", "DIM_HOEHE=", "ZUSATZINFORMATION_1=")
            Dim door = b.Block("TU", "AROTEINF-B-------2--", 15, 5, "ZUSATZINFORMATION_2=777", "DIM_BREITE=", "DIM_HOEHE=", "BRANDWIDERSTANDSKLASSE=", "ZUSATZINFORMATION_1=")
            b.Run()
            ' For the window, "120 cm" and "140cm" are expected as 120 and 140, while the door
            ' keeps "90 cm". No error marks are drawn.
            Assert.Equal({"120", "140", "F-1"}, {"DIM_BREITE", "DIM_HOEHE", "ZUSATZINFORMATION_1"}.Select(Function(t) b.Att(win, t)))
            Assert.Equal({"90 cm", "210", "EI30", "T-7"}, {"DIM_BREITE", "DIM_HOEHE", "BRANDWIDERSTANDSKLASSE", "ZUSATZINFORMATION_1"}.Select(Function(t) b.Att(door, t)))
            Assert.Empty(b.OnLayer("RKV_SAP_ERROR"))
        End Using
    End Sub

    <Fact>
    Public Sub IdRepRenamesFloorAndRoomIds()
        Using b As New Bench
            Rename(b, "ABC_EG.dwg")
            ' F1 maps to ABC-007 and room R1 to ABC-100; ZPRTPRKV supplies the floor name
            ' Erdgeschoss.
            b.Sql("INSERT INTO T_OEBBDW_RKVMAP VALUES ('F1', 'ABC-007'), ('R1', 'ABC-100')")
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPRTPRKV (IFLOT_TPLNR, IFLOT_PLTXT) VALUES ('F1', 'Erdgeschoss')")
            b.AddFunc("SOLVALIX_IDREP")
            Dim fl = Floors(b, "F1")(0)
            Dim room = b.Block("AR_RA_RAUMBLOCK", RoomLayer, 2, 2, "ZUSATZINFORMATION_1=R1", "RAUM_ID=XYZ-999-OG-001-R012")
            b.Run()
            Assert.Equal({"ABC-007-EG", "Erdgeschoss", "ABC-007-EG"}, {"GESCHOSS_ID", "BEZEICHNUNG", "ID"}.Select(Function(t) b.Att(fl, t)))
            ' Only the last segment R012 of the old RAUM_ID is kept: the mapped ID, the floor EG
            ' from the file name and R012 form ABC-100-EG-R012.
            Assert.Equal("ABC-100-EG-R012", b.Att(room, "RAUM_ID"))
        End Using
    End Sub

    <Fact>
    Public Sub GeschIdUnknownIsMarkedOncePerRun()
        Using b As New Bench
            Rename(b, "ABC_EG.dwg")
            b.AddFunc("SOLVALIX_GESCHID")
            ' F9 has no map row, so a dialog appears; Answer() only presses Return.
            Dim fl = Floors(b, "F9")(0)
            For run = 1 To 2
                Using Answer()
                    b.Run()
                End Using
            Next
            ' After two runs there is still a single circle, centred on the floor block at x = 5
            ' with radius 5, and the ID stays alt.
            Dim mark = Assert.IsType(Of Circle)(Assert.Single(b.OnLayer("__TORTERIO_FEHLERMARK")))
            Assert.Equal({5.0, 5.0}, {mark.Center.X, mark.Radius})
            Assert.Equal("alt", b.Att(fl, "GESCHOSS_ID"))
        End Using
    End Sub

    ''' <summary>Without ABC- IDs numbering starts at 1; a location with several rows gets the next number too.</summary>
    <Theory>
    <InlineData("ABC-001", "")>
    <InlineData("ABC-007", "ABC-005", "ABC-006")>
    Public Sub GeschIdNumbering(expected As String, ParamArray rkvIds() As String)
        Using b As New Bench
            Rename(b, "ABC_EG.dwg")
            For Each rkvId In rkvIds
                ' The ? parameter keeps the value out of the SQL text. With a single empty row,
                ' numbering starts at ABC-001; with rows ABC-005 and ABC-006, the floor gets
                ' ABC-007.
                b.Sql("INSERT INTO T_OEBBDW_RKVMAP VALUES ('F2', ?)", rkvId)
            Next
            b.AddFunc("SOLVALIX_GESCHID")
            Dim fl = Floors(b, "F2")(0)
            b.Run()
            Assert.Equal(expected & "-EG", b.Att(fl, "GESCHOSS_ID"))
            ' group_concat(DISTINCT ...) yields a single value only when all F2 rows now hold the
            ' same ID.
            Assert.Equal(expected, Value("SELECT group_concat(DISTINCT RKV_ID) FROM T_OEBBDW_RKVMAP WHERE IFLOT_TPLNR='F2'"))
        End Using
    End Sub

    <Fact>
    Public Sub GeschIdNeedsFloorInFileName()
        Using b As New Bench
            ' There is no Rename, so the drawing's file name carries no floor part; the run fails,
            ' and GESCHOSS_ID keeps alt.
            b.Sql("INSERT INTO T_OEBBDW_RKVMAP VALUES ('F1', 'ABC-007')")
            b.AddFunc("SOLVALIX_GESCHID")
            Dim fl = Floors(b, "F1")(0)
            Dim out As String
            Using Answer()
                out = b.Run()
            End Using
            Assert.Contains("konnte nicht fehlerfrei", out)
            Assert.Equal("alt", b.Att(fl, "GESCHOSS_ID"))
        End Using
    End Sub

    ''' <summary>No row or several rows leave IDs alone; the floor name comes from ZPRTPRKV anyway; a short RAUM_ID is skipped.</summary>
    <Fact>
    Public Sub IdRepLeavesUnmatchedAlone()
        Using b As New Bench
            Rename(b, "ABC_EG.dwg")
            ' F2 has two rows, so its floor is left alone. F0 has no map row, but its ZPRTPRKV
            ' name still reaches BEZEICHNUNG.
            b.Sql("INSERT INTO T_OEBBDW_RKVMAP VALUES ('F2', 'ABC-001'), ('F2', 'ABC-002'), ('R1', 'ABC-100')")
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPRTPRKV (IFLOT_TPLNR, IFLOT_PLTXT) VALUES ('F0', 'Keller')")
            b.AddFunc("SOLVALIX_IDREP")
            Dim fl = Floors(b, "F0", "F2")
            ' R0 has no map row, so its ID stays. R1 has one, yet kurz is left as it is.
            Dim rooms = {b.Block("AR_RA_RAUMBLOCK", RoomLayer, 2, 2, "ZUSATZINFORMATION_1=R0", "RAUM_ID=XYZ-999-OG-001-R012"),
                         b.Block("AR_RA_RAUMBLOCK", RoomLayer, 4, 4, "ZUSATZINFORMATION_1=R1", "RAUM_ID=kurz")}
            b.Run()
            ' Three values per floor (GESCHOSS_ID, BEZEICHNUNG, ID): F0 gives alt, Keller and
            ' empty; F2 gives alt, empty and empty.
            Assert.Equal({"alt", "Keller", "", "alt", "", ""}, fl.SelectMany(Function(f) {"GESCHOSS_ID", "BEZEICHNUNG", "ID"}.Select(Function(t) b.Att(f, t))))
            Assert.Equal({"XYZ-999-OG-001-R012", "kurz"}, rooms.Select(Function(r) b.Att(r, "RAUM_ID")))
        End Using
    End Sub

    ''' <summary>Keys and values with quotes: floor, window and RAUM blocks in one drawing, one run.</summary>
    <Theory>
    <InlineData("SOLVALIX_IDREP", Floor, "GESCHOSS_ID", "A'B-007-EG")>
    <InlineData("SOLVALIX_TUERFENSTERFROMSAP", "AROFEINF-B-------1--", "ZUSATZINFORMATION_1", "F'1")>
    <InlineData("SOLVALIX_RAUMBLKFROMBLOCK", RoomLayer, "ZUSATZINFORMATION_2", "N'E")>
    Public Sub QuotesInValuesAreKept(func As String, layer As String, tag As String, expected As String)
        Using b As New Bench
            Rename(b, "ABC_EG.dwg")
            ' The same drawing serves all three functions; each InlineData row checks only the
            ' layer and tag its function writes.
            b.Gewerk(1, 1, "AROFEINF*", "")
            b.AddFunc(func, 1, 1)
            ' In SQL literals a doubled quote stands for one, so the keys and values are O'F,
            ' A'B-007, 1'2, F'1, N'E and R'1.
            b.Sql("INSERT INTO T_OEBBDW_RKVMAP VALUES ('O''F', 'A''B-007')")
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPREQRKV VALUES ('O1', '0000000000000001''2')")
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPREQRKV_MERKMAL (EQUI_OBJNR, FENSTERNUMMER) VALUES ('O1', 'F''1')")
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPRTPRKV (IFLOT_TPLNR, MARKMAL) VALUES ('N''E', '#R''1#')")
            Floors(b, "O'F")
            b.Block("FE", "AROFEINF-B-------1--", 5, 25, "ZUSATZINFORMATION_2=1'2", "ZUSATZINFORMATION_1=")
            b.Block("RAUM", "RAUMALT", 5, 45, "GEB=A", "NR=R'1", "NAME=Büro")
            b.Run()
            ' Contains rather than Equal, since the layer can hold other blocks from the setup.
            Assert.Contains(expected, b.OnLayer(layer).Select(Function(r) b.Att(r.Id, tag)))
        End Using
    End Sub

    <Fact>
    Public Sub WindowOrDoorWithoutSingleRowIsMarked()
        Using b As New Bench
            b.Gewerk(1, 1, "AROFEINF*;AROTEINF*", "")
            b.AddFunc("SOLVALIX_TUERFENSTERFROMSAP", 1, 1)
            ' Two rows share 777, and no row carries 12345, so neither block has a unique match
            ' and both keep alt.
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPREQRKV VALUES ('O1', '000000000000000777'), ('O2', '000000000000000777')")
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPREQRKV_MERKMAL (EQUI_OBJNR, TUER_NR) VALUES ('O1', 'T-1'), ('O2', 'T-2')")
            Dim win = b.Block("FE", "AROFEINF-B-------1--", 5, 5, "ZUSATZINFORMATION_2=12345", "ZUSATZINFORMATION_1=alt")
            Dim door = b.Block("TU", "AROTEINF-B-------2--", 15, 5, "ZUSATZINFORMATION_2=777", "ZUSATZINFORMATION_1=alt")
            b.Run()
            Assert.Equal({"alt", "alt"}, {b.Att(win, "ZUSATZINFORMATION_1"), b.Att(door, "ZUSATZINFORMATION_1")})
            ' Each block gets a circle of radius 2 at its X; ordering by string length puts "5 2"
            ' before "15 2".
            Assert.Equal({"5 2", "15 2"}, b.OnLayer("RKV_SAP_ERROR").Cast(Of Circle).Select(Function(c) c.Center.X & " " & c.Radius).OrderBy(Function(s) s.Length))
        End Using
    End Sub

    ''' <summary>No row: circle on RKV_SAP_ERROR; several rows: all locations and a circle on layer 0; no dash in the name: skipped.</summary>
    <Fact>
    Public Sub Sap2RaumMarksUnmatchedRooms()
        Using b As New Bench
            b.Gewerk(1, 3, "RAUM", "RAUMTEXT")
            b.AddFunc("SOLVALIX_SAP2RAUMBLK", 1, 1)
            b.Poly("RAUM", True, 0, 0, 10, 0, 10, 10, 0, 10)
            ' 00012A and 00012B both start with the key W1 E1 00012. The 00013 row has the type
            ' LAGER instead of RAUM and is not matched.
            b.Sql("INSERT INTO T_OEBBDW_CSV_ZPRTPRKV VALUES ('O1', 'W1 E1 00012A', '', 'RAUM', 3000, '', ''), ('O2', 'W1 E1 00012B', '', 'RAUM', 3000, '', ''), ('O3', 'W1 E1 00013', '', 'LAGER', 3000, '', '')")
            Dim rooms = {"12 - Büro", "13 - Lager", "Flur"}.Select(Function(n, i) b.Block("AR_RA_RAUMBLOCK", RoomLayer, i * 20, 0, "ZUSATZINFORMATION_1=W1", "RAUM_BEZEICHNUNG=" & n, "ZUSATZINFORMATION_2=alt")).ToArray
            Using Answer("E1")
                b.Run()
            End Using
            ' Room 12 gets both keys joined with no separator, and its circle at x = 0 lands on
            ' layer 0. Room 13 finds no usable row, hence its circle at x = 20. Flur has no " - "
            ' and is left alone.
            Assert.Equal({"W1 E1 00012AW1 E1 00012B", "alt", "alt"}, rooms.Select(Function(r) b.Att(r, "ZUSATZINFORMATION_2")))
            Assert.Equal(20.0, Assert.IsType(Of Circle)(Assert.Single(b.OnLayer("RKV_SAP_ERROR"))).Center.X)
            Assert.Equal(0.0, Assert.IsType(Of Circle)(Assert.Single(b.OnLayer("0"))).Center.X)
        End Using
    End Sub
End Class
