' Stand-in for the CAD host's API (not the host): reads the plain ASCII DXF subset (HEADER, TABLES,
' BLOCKS, ENTITIES, OBJECTS) into a Database. Unknown sections, entities and group codes are skipped.
Imports System.Globalization
Imports Teigha.DatabaseServices.Filters
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Friend Class DxfReader

        ''' <summary>One DXF record: the type (group 0) and its groups.</summary>
        Private Class Rec
            Friend Type As String
            Friend Groups As New List(Of KeyValuePair(Of Integer, String))
        End Class

        Private ReadOnly _db As Database
        Private ReadOnly _extDicts As New List(Of KeyValuePair(Of DBObject, Long))
        Private ReadOnly _dictEntries As New Dictionary(Of DBDictionary, List(Of KeyValuePair(Of String, Long)))
        Private ReadOnly _dictOwner As New Dictionary(Of DBDictionary, Long)
        Private ReadOnly _layoutBtr As New Dictionary(Of Layout, Long)
        Private ReadOnly _insertName As New Dictionary(Of BlockReference, String)
        Private ReadOnly _byHandle As New Dictionary(Of Long, DBObject)
        Private _maxHandle As Long

        Private Sub New(db As Database)
            _db = db
        End Sub

        ''' <summary>Fills the (cleared) database from DXF text; returns the file's $ACADVER as a version.</summary>
        Friend Shared Function Read(db As Database, text As String) As DwgVersion
            Return New DxfReader(db).ReadAll(text)
        End Function

        Private Shared Function D(v As String) As Double
            Return Double.Parse(v.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function I(v As String) As Integer
            Return CInt(Math.Round(D(v)))
        End Function

        Private Shared Function Hx(v As String) As Long
            Return Long.Parse(v.Trim(), NumberStyles.HexNumber, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Rad(degrees As Double) As Double
            Return degrees * Math.PI / 180
        End Function

        ''' <summary>Splits the text into records, grouped by section name.</summary>
        Private Shared Function Sections(text As String) As Dictionary(Of String, List(Of Rec))
            Dim lines = text.Replace(vbCrLf, vbLf).Split(ChrW(10))
            Dim res As New Dictionary(Of String, List(Of Rec))(StringComparer.OrdinalIgnoreCase)
            Dim cur As List(Of Rec) = Nothing
            Dim rec As Rec = Nothing
            Dim expectName = False
            Dim k = 0
            While k + 1 < lines.Length
                Dim codeText = lines(k).Trim()
                If codeText = "" Then k += 1 : Continue While
                Dim code = Integer.Parse(codeText, CultureInfo.InvariantCulture)
                Dim value = lines(k + 1).TrimEnd(ChrW(13))
                k += 2
                If code = 0 Then
                    Dim t = value.Trim()
                    If t = "SECTION" Then
                        expectName = True : rec = Nothing
                    ElseIf t = "ENDSEC" OrElse t = "EOF" Then
                        cur = Nothing : rec = Nothing
                    ElseIf cur IsNot Nothing Then
                        rec = New Rec With {.Type = t}
                        cur.Add(rec)
                    End If
                ElseIf code = 2 AndAlso expectName Then
                    cur = New List(Of Rec)
                    res(value.Trim()) = cur
                    expectName = False
                ElseIf rec IsNot Nothing Then
                    rec.Groups.Add(New KeyValuePair(Of Integer, String)(code, value))
                ElseIf cur IsNot Nothing AndAlso cur.Count = 0 Then
                    ' Groups before the first record (HEADER variables) go to a record of their own.
                    rec = New Rec With {.Type = ""}
                    cur.Add(rec)
                    rec.Groups.Add(New KeyValuePair(Of Integer, String)(code, value))
                End If
            End While
            Return res
        End Function

        Private Function ReadAll(text As String) As DwgVersion
            Dim secs = Sections(text)
            Dim version = DwgVersion.Current
            Dim handSeed As Long = 1

            If secs.ContainsKey("HEADER") Then
                For Each r In secs("HEADER")
                    Dim var = ""
                    For Each g In r.Groups
                        ' Of the header variables this stub reads only $ACADVER and $HANDSEED.
                        ' Others, such as $INSUNITS, $EXTMIN or $LTSCALE, are ignored, whereas a
                        ' real DXF import applies them to the database.
                        If g.Key = 9 Then
                            var = g.Value.Trim()
                        ElseIf var = "$ACADVER" AndAlso g.Key = 1 Then
                            [Enum].TryParse(g.Value.Trim(), version)
                            If Not [Enum].IsDefined(GetType(DwgVersion), version) Then version = DwgVersion.Current
                        ElseIf var = "$HANDSEED" AndAlso g.Key = 5 Then
                            handSeed = Hx(g.Value)
                        End If
                    Next
                Next
            End If

            ' Tables
            Dim blockTbl As New BlockTable, layerTbl As New LayerTable, regAppTbl As New RegAppTable
            Dim layers As New List(Of LayerTableRecord), apps As New List(Of RegAppTableRecord)
            If secs.ContainsKey("TABLES") Then
                Dim tableName = ""
                For Each r In secs("TABLES")
                    Select Case r.Type
                        Case "TABLE"
                            tableName = Str(r, 2)
                            Dim h = Handle(r)
                            Select Case tableName
                                Case "LAYER" : SetHandle(layerTbl, h)
                                Case "APPID" : SetHandle(regAppTbl, h)
                                Case "BLOCK_RECORD" : SetHandle(blockTbl, h)
                            End Select
                        Case "LAYER"
                            Dim l As New LayerTableRecord
                            SetHandle(l, Handle(r))
                            For Each g In r.Groups
                                Select Case g.Key
                                    Case 2 : l.Name = g.Value
                                    ' In DXF a negative layer color means the layer is off. This
                                    ' stub keeps only the absolute value and never turns the layer
                                    ' off. It also ignores the layer flags (70: frozen, locked),
                                    ' linetype (6) and lineweight (370), which a real import
                                    ' reads.
                                    Case 62 : l.ColorIdx = CShort(Math.Abs(I(g.Value)))
                                    Case 290 : l.IsPlottable = I(g.Value) <> 0
                                    Case 440 : l.Transparency = New Teigha.Colors.Transparency(CByte(I(g.Value) And &HFF))
                                End Select
                            Next
                            ReadXData(l, r)
                            layers.Add(l)
                        Case "APPID"
                            Dim a As New RegAppTableRecord
                            SetHandle(a, Handle(r))
                            a.Name = Str(r, 2)
                            apps.Add(a)
                    End Select
                Next
            End If

            ' Blocks
            Dim btrs As New List(Of BlockTableRecord)
            Dim btrByName As New Dictionary(Of String, BlockTableRecord)(StringComparer.OrdinalIgnoreCase)
            If secs.ContainsKey("BLOCKS") Then
                Dim cur As BlockTableRecord = Nothing
                Dim ents As New List(Of Rec)
                For Each r In secs("BLOCKS")
                    Select Case r.Type
                        Case "BLOCK"
                            cur = New BlockTableRecord
                            SetHandle(cur, Handle(r))
                            cur.Name = Str(r, 2)
                            Dim flags = 0
                            Dim bx, by, bz As Double
                            For Each g In r.Groups
                                Select Case g.Key
                                    Case 70 : flags = I(g.Value)
                                    Case 10 : bx = D(g.Value)
                                    Case 20 : by = D(g.Value)
                                    Case 30 : bz = D(g.Value)
                                    Case 1 : cur.XrefPath = g.Value
                                End Select
                            Next
                            cur.Origin = New Point3d(bx, by, bz)
                            If (flags And 4) <> 0 AndAlso cur.XrefPath = "" Then cur.XrefPath = cur.Name & ".dwg"
                            cur.Overlay = (flags And 8) <> 0
                            If (flags And 4) = 0 Then cur.XrefPath = ""
                            ReadExtDict(cur, r)
                            ReadXData(cur, r)
                            ents.Clear()
                        Case "ENDBLK"
                            If cur IsNot Nothing Then
                                ReadEntities(ents, cur, Nothing)
                                If Not btrByName.ContainsKey(cur.Name) Then
                                    btrs.Add(cur)
                                    btrByName(cur.Name) = cur
                                End If
                            End If
                            cur = Nothing
                        Case Else
                            If cur IsNot Nothing Then ents.Add(r)
                    End Select
                Next
            End If
            If Not btrByName.ContainsKey(BlockTableRecord.ModelSpace) Then
                Dim ms As New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace}
                btrs.Insert(0, ms) : btrByName(ms.Name) = ms
            End If
            If Not btrByName.ContainsKey(BlockTableRecord.PaperSpace) Then
                Dim ps As New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace}
                btrs.Insert(1, ps) : btrByName(ps.Name) = ps
            End If

            ' Entities: model space, paper space (67 = 1)
            If secs.ContainsKey("ENTITIES") Then
                ReadEntities(secs("ENTITIES"), btrByName(BlockTableRecord.ModelSpace), btrByName(BlockTableRecord.PaperSpace))
            End If

            ' Objects
            Dim dicts As New List(Of DBDictionary)
            If secs.ContainsKey("OBJECTS") Then
                For Each r In secs("OBJECTS")
                    Dim o As DBObject = Nothing
                    Select Case r.Type
                        Case "DICTIONARY"
                            Dim dct As New DBDictionary
                            Dim entries As New List(Of KeyValuePair(Of String, Long))
                            Dim key As String = Nothing
                            Dim n330 = 0
                            For Each g In Plain(r)
                                Select Case g.Key
                                    Case 3 : key = g.Value
                                    Case 350, 360
                                        If key IsNot Nothing Then entries.Add(New KeyValuePair(Of String, Long)(key, Hx(g.Value)))
                                        key = Nothing
                                    Case 330
                                        If n330 = 0 Then _dictOwner(dct) = Hx(g.Value)
                                        n330 += 1
                                End Select
                            Next
                            _dictEntries(dct) = entries
                            dicts.Add(dct)
                            o = dct
                        Case "LAYOUT"
                            Dim lay As New Layout
                            Dim n330 = 0
                            For Each g In Plain(r)
                                Select Case g.Key
                                    Case 1 : lay.LayoutName = g.Value
                                    Case 71 : lay.TabOrder = I(g.Value)
                                    Case 330
                                        If n330 = 1 Then _layoutBtr(lay) = Hx(g.Value)
                                        n330 += 1
                                End Select
                            Next
                            o = lay
                        Case "SPATIAL_FILTER"
                            o = ReadSpatialFilter(r)
                    End Select
                    If o Is Nothing Then Continue For
                    SetHandle(o, Handle(r))
                    ReadExtDict(o, r)
                    ReadXData(o, r)
                Next
            End If

            ' Link the objects to each other.
            For Each kv In _dictEntries
                For Each e In kv.Value
                    Dim target As DBObject = Nothing
                    If _byHandle.TryGetValue(e.Value, target) AndAlso target.m_owner Is Nothing AndAlso Not TypeOf target Is Entity Then
                        kv.Key.Entries.Add(New KeyValuePair(Of String, DBObject)(e.Key, target))
                        target.m_owner = kv.Key
                    End If
                Next
            Next
            For Each kv In _extDicts
                Dim target As DBObject = Nothing
                If _byHandle.TryGetValue(kv.Value, target) AndAlso TypeOf target Is DBDictionary AndAlso target.m_owner Is Nothing Then
                    kv.Key.m_extDict = CType(target, DBDictionary)
                    target.m_owner = kv.Key
                End If
            Next
            For Each kv In _insertName
                Dim b As BlockTableRecord = Nothing
                If btrByName.TryGetValue(kv.Value, b) Then kv.Key.Btr = b
            Next

            ' Handles: free ones above everything read.
            _db.HandSeed = Math.Max(handSeed, _maxHandle + 1)

            _db.BlockTbl = blockTbl : _db.Register(blockTbl, Nothing)
            _db.LayerTbl = layerTbl : _db.Register(layerTbl, Nothing)
            _db.RegAppTbl = regAppTbl : _db.Register(regAppTbl, Nothing)
            For Each l In layers
                If layerTbl.Find(l.Name) Is Nothing Then layerTbl.AddRecord(l)
            Next
            If layerTbl.Find("0") Is Nothing Then layerTbl.AddRecord(New LayerTableRecord With {.Name = "0"})
            ' Layers the entities name but the file does not list are added.
            For Each b In btrs
                For Each e In b.Entities.Concat(b.Entities.OfType(Of BlockReference).SelectMany(Function(x) x.Attribs))
                    If layerTbl.Find(e.Layer) Is Nothing Then layerTbl.AddRecord(New LayerTableRecord With {.Name = e.Layer})
                Next
            Next
            ' The current layer is always "0" here, whatever $CLAYER names in the header, unlike a
            ' real import, which restores the saved current layer.
            _db.ClayerRec = layerTbl.Find("0")
            For Each a In apps
                If regAppTbl.Find(a.Name) Is Nothing Then regAppTbl.AddRecord(a)
            Next
            If regAppTbl.Find("ACAD") Is Nothing Then regAppTbl.AddRecord(New RegAppTableRecord With {.Name = "ACAD"})
            For Each b In btrs
                blockTbl.AddRecord(b)
            Next

            ' The named-objects dictionary: the first dictionary owned by nothing.
            Dim nod = dicts.FirstOrDefault(Function(x) x.m_owner Is Nothing AndAlso (Not _dictOwner.ContainsKey(x) OrElse _dictOwner(x) = 0 OrElse Not _byHandle.ContainsKey(_dictOwner(x))))
            If nod Is Nothing Then nod = New DBDictionary
            _db.NamedDict = nod
            _db.Register(nod, Nothing)
            Dim layoutDictObj = nod.Entries.Where(Function(e) String.Equals(e.Key, "ACAD_LAYOUT", StringComparison.OrdinalIgnoreCase)).Select(Function(e) e.Value).FirstOrDefault()
            If TypeOf layoutDictObj Is DBDictionary Then
                _db.LayoutDict = CType(layoutDictObj, DBDictionary)
            Else
                _db.LayoutDict = New DBDictionary
                nod.SetAt("ACAD_LAYOUT", _db.LayoutDict)
            End If
            For Each kv In _layoutBtr
                Dim b As DBObject = Nothing
                If _byHandle.TryGetValue(kv.Value, b) AndAlso TypeOf b Is BlockTableRecord Then
                    kv.Key.Btr = CType(b, BlockTableRecord)
                    kv.Key.Btr.LayoutObj = kv.Key
                End If
            Next
            ' Layout blocks without a layout object get one.
            Dim tab = 0
            For Each b In btrs
                If b.LayoutObj IsNot Nothing OrElse Not b.IsLayout Then Continue For
                Dim isModel = String.Equals(b.Name, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase)
                Dim name = If(isModel, "Model", "Layout" & (tab + 1))
                While _db.LayoutDict.Contains(name)
                    tab += 1 : name = "Layout" & (tab + 1)
                End While
                _db.AddLayout(name, b, If(isModel, 0, tab + 1))
                If Not isModel Then tab += 1
            Next
            Return version
        End Function

        Private Sub SetHandle(o As DBObject, h As Long)
            If h <= 0 OrElse _byHandle.ContainsKey(h) Then Return
            o.m_handle = h
            _byHandle(h) = o
            _maxHandle = Math.Max(_maxHandle, h)
        End Sub

        Private Shared Function Handle(r As Rec) As Long
            For Each g In r.Groups
                If g.Key = 5 OrElse g.Key = 105 Then Return Hx(g.Value)
            Next
            Return 0
        End Function

        Private Shared Function Str(r As Rec, code As Integer) As String
            For Each g In r.Groups
                If g.Key = code Then Return g.Value
            Next
            Return ""
        End Function

        ''' <summary>The groups before the extended data, without those inside 102 {...} groups.</summary>
        Private Shared Iterator Function Plain(r As Rec) As IEnumerable(Of KeyValuePair(Of Integer, String))
            Dim in102 = False
            For Each g In r.Groups
                If g.Key >= 1000 Then Exit Function
                If g.Key = 102 Then
                    in102 = g.Value.Trim().StartsWith("{")
                    Continue For
                End If
                If Not in102 Then Yield g
            Next
        End Function

        Private Sub ReadExtDict(o As DBObject, r As Rec)
            Dim inX = False
            For Each g In r.Groups
                If g.Key >= 1000 Then Exit For
                If g.Key = 102 Then
                    inX = g.Value.Trim().ToUpperInvariant() = "{ACAD_XDICTIONARY"
                ElseIf inX AndAlso g.Key = 360 Then
                    _extDicts.Add(New KeyValuePair(Of DBObject, Long)(o, Hx(g.Value)))
                End If
            Next
        End Sub

        ''' <summary>Extended data (1001 and after); PE_URL becomes the entity's hyperlinks.</summary>
        Private Sub ReadXData(o As DBObject, r As Rec)
            Dim app As String = Nothing
            Dim depth = 0
            Dim link As HyperLink = Nothing
            Dim inLink = 0
            For Each g In r.Groups
                If g.Key < 1000 Then
                    If app IsNot Nothing Then Exit For
                    Continue For
                End If
                If g.Key = 1001 Then
                    app = g.Value.Trim()
                    depth = 0 : link = Nothing
                    If Not (TypeOf o Is Entity AndAlso app.Equals("PE_URL", StringComparison.OrdinalIgnoreCase)) Then
                        o.m_xdata.Add(New TypedValue(1001, app))
                    End If
                    Continue For
                End If
                If app Is Nothing Then Continue For
                If TypeOf o Is Entity AndAlso app.Equals("PE_URL", StringComparison.OrdinalIgnoreCase) Then
                    Dim ent = CType(o, Entity)
                    If g.Key = 1002 Then
                        depth += If(g.Value.Trim() = "{", 1, -1)
                        inLink = 0
                    ElseIf g.Key = 1000 AndAlso depth = 0 Then
                        link = New HyperLink With {.Name = g.Value}
                        ent.Links.Add(link)
                    ElseIf g.Key = 1000 AndAlso link IsNot Nothing Then
                        If inLink = 0 Then link.Description = g.Value
                        inLink += 1
                    End If
                    Continue For
                End If
                Dim v As Object
                Select Case g.Key
                    Case 1010 To 1059 : v = D(g.Value)
                    Case 1060 To 1070 : v = CShort(I(g.Value))
                    Case 1071 : v = I(g.Value)
                    Case Else : v = g.Value
                End Select
                o.m_xdata.Add(New TypedValue(g.Key, v))
            Next
        End Sub

        ''' <summary>Builds the entities of a list of records (INSERT followed by ATTRIB... SEQEND) into a block;
        ''' with paper given, entities with 67 = 1 go there.</summary>
        Private Sub ReadEntities(recs As List(Of Rec), target As BlockTableRecord, paper As BlockTableRecord)
            Dim lastInsert As BlockReference = Nothing
            For Each r In recs
                If r.Type = "SEQEND" Then lastInsert = Nothing : Continue For
                Dim isPaper = False
                Dim e = ReadEntity(r, isPaper)
                If e Is Nothing Then Continue For
                If TypeOf e Is AttributeReference Then
                    If lastInsert IsNot Nothing Then
                        lastInsert.Attribs.Add(CType(e, AttributeReference))
                        e.m_owner = lastInsert
                    End If
                    Continue For
                End If
                lastInsert = TryCast(e, BlockReference)
                Dim b = If(isPaper AndAlso paper IsNot Nothing, paper, target)
                b.Entities.Add(e)
                e.m_owner = b
            Next
        End Sub

        Private Function ReadEntity(r As Rec, ByRef isPaper As Boolean) As Entity
            Dim e As Entity
            ' Only these eleven record types become entities. MTEXT, ELLIPSE, SPLINE, DIMENSION,
            ' SOLID and the old POLYLINE with its VERTEX records are dropped, whereas a real DXF
            ' import creates them.
            Select Case r.Type
                Case "LINE" : e = New Line
                Case "ARC" : e = New Arc
                Case "CIRCLE" : e = New Circle
                Case "LWPOLYLINE" : e = New Polyline
                Case "TEXT" : e = New DBText
                Case "ATTDEF" : e = New AttributeDefinition
                Case "ATTRIB" : e = New AttributeReference
                Case "INSERT" : e = New BlockReference(Point3d.Origin, ObjectId.Null)
                Case "POINT" : e = New DBPoint
                Case "HATCH" : e = New Hatch
                Case "VIEWPORT" : e = New Viewport
                Case Else : Return Nothing
            End Select
            SetHandle(e, Handle(r))
            ' Coordinates by group code (10..39 and 210..230), the rest handled per type.
            Dim c As New Dictionary(Of Integer, Double)
            Dim plVerts As New List(Of PlVertex)
            Dim hatchLoops As New List(Of KeyValuePair(Of HatchLoopTypes, List(Of BulgeVertex)))
            Dim inLoops = False, polyLoop = False
            For Each g In Plain(r)
                Select Case g.Key
                    ' Besides the layer and color index, common entity groups are not applied in
                    ' this stub: linetype (6), lineweight (370), true color (420) and thickness
                    ' (39). A real import sets them on the entity.
                    Case 8 : e.m_layer = g.Value
                    Case 62 : e.m_color = CShort(I(g.Value))
                    Case 67 : isPaper = I(g.Value) = 1
                End Select
                If TypeOf e Is Polyline Then
                    Dim pl = CType(e, Polyline)
                    Select Case g.Key
                        ' For lightweight polylines only the vertices, bulges, per-vertex widths,
                        ' closed bit and elevation are read. Constant width (43) and the extrusion
                        ' direction (210–230) are ignored here, unlike a real import.
                        Case 10 : plVerts.Add(New PlVertex With {.Pt = New Point2d(D(g.Value), 0)})
                        Case 20 : SetLast(plVerts, Function(v) New PlVertex With {.Pt = New Point2d(v.Pt.X, D(g.Value)), .Bulge = v.Bulge, .StartWidth = v.StartWidth, .EndWidth = v.EndWidth})
                        Case 40 : SetLast(plVerts, Function(v) New PlVertex With {.Pt = v.Pt, .Bulge = v.Bulge, .StartWidth = D(g.Value), .EndWidth = v.EndWidth})
                        Case 41 : SetLast(plVerts, Function(v) New PlVertex With {.Pt = v.Pt, .Bulge = v.Bulge, .StartWidth = v.StartWidth, .EndWidth = D(g.Value)})
                        Case 42 : SetLast(plVerts, Function(v) New PlVertex With {.Pt = v.Pt, .Bulge = D(g.Value), .StartWidth = v.StartWidth, .EndWidth = v.EndWidth})
                        Case 70 : pl.Closed = (I(g.Value) And 1) <> 0
                        Case 38 : pl.Elevation = D(g.Value)
                    End Select
                    Continue For
                End If
                If TypeOf e Is Hatch Then
                    Dim ht = CType(e, Hatch)
                    Select Case g.Key
                        Case 91 : inLoops = True : Continue For
                        Case 75
                            inLoops = False
                            ht.HatchStyle = CType(I(g.Value), HatchStyle)
                            Continue For
                    End Select
                    If inLoops Then
                        Select Case g.Key
                            Case 92
                                polyLoop = (I(g.Value) And 2) <> 0
                                ' Only polyline boundary loops (bit 2 of group 92) are kept. Loops
                                ' made of edges (lines, arcs, ellipses, splines) are dropped whole
                                ' in this stub, while a real import keeps every loop.
                                If polyLoop Then hatchLoops.Add(New KeyValuePair(Of HatchLoopTypes, List(Of BulgeVertex))(CType(I(g.Value), HatchLoopTypes), New List(Of BulgeVertex)))
                            Case 10
                                If polyLoop Then hatchLoops.Last().Value.Add(New BulgeVertex(New Point2d(D(g.Value), 0), 0))
                            Case 20
                                If polyLoop Then
                                    Dim lst = hatchLoops.Last().Value
                                    lst(lst.Count - 1) = New BulgeVertex(New Point2d(lst(lst.Count - 1).Vertex.X, D(g.Value)), 0)
                                End If
                            Case 42
                                If polyLoop Then
                                    Dim lst = hatchLoops.Last().Value
                                    lst(lst.Count - 1) = New BulgeVertex(lst(lst.Count - 1).Vertex, D(g.Value))
                                End If
                        End Select
                        Continue For
                    End If
                    ' This stub does not read a hatch's pattern angle (52), pattern scale (41),
                    ' solid-fill flag (70) or pattern definition lines; a real import restores
                    ' them.
                    Select Case g.Key
                        Case 2 : ht.SetHatchPattern(ht.PatType, g.Value)
                        Case 71 : ht.Associative = I(g.Value) <> 0
                        Case 76 : ht.SetHatchPattern(CType(I(g.Value), HatchPatternType), ht.PatternName)
                        Case 30 : ht.Elev = D(g.Value)
                    End Select
                    Continue For
                End If
                Select Case g.Key
                    Case 10 To 39, 41 To 43, 210 To 239 : c(g.Key) = D(g.Value)
                End Select
                If TypeOf e Is DBText Then
                    Dim t = CType(e, DBText)
                    Select Case g.Key
                        Case 1 : t.TextString = g.Value
                        Case 40 : t.Height = D(g.Value)
                        Case 41 : t.WidthFactor = D(g.Value)
                        Case 50 : t.Rotation = Rad(D(g.Value))
                        Case 72 : t.HorizontalMode = CType(I(g.Value), TextHorizontalMode)
                        Case 73 : If r.Type = "TEXT" Then t.VerticalMode = CType(I(g.Value), TextVerticalMode)
                        Case 74 : If r.Type <> "TEXT" Then t.VerticalMode = CType(I(g.Value), TextVerticalMode)
                        Case 2
                            If TypeOf t Is AttributeDefinition Then CType(t, AttributeDefinition).Tag = g.Value
                            If TypeOf t Is AttributeReference Then CType(t, AttributeReference).Tag = g.Value
                        Case 70
                            Dim f = I(g.Value)
                            If TypeOf t Is AttributeDefinition Then
                                CType(t, AttributeDefinition).Invisible = (f And 1) <> 0
                                CType(t, AttributeDefinition).Constant = (f And 2) <> 0
                            End If
                            If TypeOf t Is AttributeReference Then CType(t, AttributeReference).Invisible = (f And 1) <> 0
                    End Select
                ElseIf TypeOf e Is BlockReference Then
                    Dim br = CType(e, BlockReference)
                    Select Case g.Key
                        Case 2 : _insertName(br) = g.Value
                        Case 50 : br.Rotation = Rad(D(g.Value))
                    End Select
                ElseIf TypeOf e Is Arc Then
                    Select Case g.Key
                        Case 40 : CType(e, Arc).Radius = D(g.Value)
                        Case 50 : CType(e, Arc).StartAngle = Rad(D(g.Value))
                        Case 51 : CType(e, Arc).EndAngle = Rad(D(g.Value))
                    End Select
                ElseIf TypeOf e Is Circle Then
                    If g.Key = 40 Then CType(e, Circle).Radius = D(g.Value)
                ElseIf TypeOf e Is Viewport Then
                    Dim vp = CType(e, Viewport)
                    Select Case g.Key
                        Case 40 : vp.Width = D(g.Value)
                        Case 41 : vp.Height = D(g.Value)
                        Case 45 : vp.ViewHeight = D(g.Value)
                        Case 51 : vp.TwistAngle = Rad(D(g.Value))
                    End Select
                End If
            Next
            Dim Pt = Function(code As Integer) New Point3d(Get0(c, code), Get0(c, code + 10), Get0(c, code + 20))
            Select Case True
                Case TypeOf e Is Line
                    CType(e, Line).StartPoint = Pt(10) : CType(e, Line).EndPoint = Pt(11)
                Case TypeOf e Is Arc
                    ' Arcs, text and inserts ignore the extrusion direction (210–230) here,
                    ' although their DXF points are in object coordinates; only circles take a
                    ' normal. A real import converts them: with normal (0,0,-1) an OCS center
                    ' (5,0) becomes (-5,0) in world coordinates there, but stays (5,0) here.
                    CType(e, Arc).Center = Pt(10)
                Case TypeOf e Is Circle
                    CType(e, Circle).Center = Pt(10)
                    If c.ContainsKey(230) Then CType(e, Circle).Normal = New Vector3d(Get0(c, 210), Get0(c, 220), Get0(c, 230))
                Case TypeOf e Is Polyline
                    CType(e, Polyline).Verts.AddRange(plVerts)
                Case TypeOf e Is DBText
                    CType(e, DBText).Position = Pt(10)
                    CType(e, DBText).AlignmentPoint = If(c.ContainsKey(11), Pt(11), Pt(10))
                Case TypeOf e Is BlockReference
                    Dim br = CType(e, BlockReference)
                    br.Position = Pt(10)
                    ' Array inserts are read as single inserts. Column and row counts (70, 71) and
                    ' their spacings (44, 45) are ignored, which a real import keeps.
                    br.ScaleFactors = New Scale3d(If(c.ContainsKey(41), c(41), 1), If(c.ContainsKey(42), c(42), 1), If(c.ContainsKey(43), c(43), 1))
                Case TypeOf e Is DBPoint
                    CType(e, DBPoint).Position = Pt(10)
                Case TypeOf e Is Hatch
                    For Each l In hatchLoops
                        CType(e, Hatch).Loops.Add(New HatchLoop(l.Key, l.Value))
                    Next
                Case TypeOf e Is Viewport
                    ' For viewports only the view center, size, view height and twist are set. The
                    ' viewport's center point on the sheet (10/20/30) and its status groups are
                    ' not applied, unlike a real import.
                    CType(e, Viewport).ViewCenter = New Point2d(Get0(c, 12), Get0(c, 22))
            End Select
            ReadExtDict(e, r)
            ReadXData(e, r)
            Return e
        End Function

        Private Shared Function Get0(c As Dictionary(Of Integer, Double), code As Integer) As Double
            Dim v As Double
            If c.TryGetValue(code, v) Then Return v
            Return 0
        End Function

        Private Shared Sub SetLast(lst As List(Of PlVertex), f As Func(Of PlVertex, PlVertex))
            If lst.Count > 0 Then lst(lst.Count - 1) = f(lst(lst.Count - 1))
        End Sub

        ''' <summary>SPATIAL_FILTER: 70 count, 10/20 points, 210.. normal, 31 elevation, 71 enabled,
        ''' 72/40 front and 73/41 back clip, then 12 + 12 values (40) of the two matrices (3 rows of 4).</summary>
        Private Function ReadSpatialFilter(r As Rec) As SpatialFilter
            Dim pts As New Point2dCollection
            Dim nx As Double = 0, ny As Double = 0, nz As Double = 1, elev As Double = 0, front As Double = 0, back As Double = 0
            Dim enabled = True, frontFlag = False
            Dim x As Double = 0
            Dim mats As New List(Of Double)
            For Each g In Plain(r)
                Select Case g.Key
                    Case 10 : x = D(g.Value)
                    Case 20 : pts.Add(New Point2d(x, D(g.Value)))
                    Case 210 : nx = D(g.Value)
                    Case 220 : ny = D(g.Value)
                    Case 230 : nz = D(g.Value)
                    Case 31 : elev = D(g.Value)
                    Case 71 : enabled = I(g.Value) <> 0
                    Case 72 : frontFlag = I(g.Value) <> 0
                    Case 41 : back = D(g.Value)
                    Case 40
                        If frontFlag Then
                            front = D(g.Value) : frontFlag = False
                        Else
                            mats.Add(D(g.Value))
                        End If
                End Select
            Next
            Dim f As New SpatialFilter
            f.Definition = New SpatialFilterDefinition(pts, New Vector3d(nx, ny, nz), elev, front, back, enabled)
            If mats.Count >= 24 Then
                f.OriginalInverseBlockTransform = ToMatrix(mats, 0)
                f.ClipTransform = ToMatrix(mats, 12)
            End If
            Return f
        End Function

        Private Shared Function ToMatrix(v As List(Of Double), start As Integer) As Matrix3d
            Dim a(15) As Double
            For k = 0 To 11
                a(k) = v(start + k)
            Next
            a(15) = 1
            Return MatrixFrom(a)
        End Function
    End Class

End Namespace
