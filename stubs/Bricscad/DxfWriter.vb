' Stand-in for the CAD host's API (not the host): writes a Database as the plain ASCII DXF subset
' this stand-in reads back (DxfReader.vb). Used for every drawing file, whatever its extension.
Imports System.Globalization
Imports System.Text
Imports Teigha.DatabaseServices.Filters

Namespace Teigha.DatabaseServices

    Friend Class DxfWriter
        Private ReadOnly _sb As New StringBuilder
        Private ReadOnly _db As Database
        Private ReadOnly _objects As New List(Of DBObject)
        Private _maxHandle As Long

        Private Sub New(db As Database)
            _db = db
        End Sub

        ''' <summary>The drawing as DXF text; version gives $ACADVER (Current = AC1032).</summary>
        Friend Shared Function Write(db As Database, version As DwgVersion) As String
            Dim w As New DxfWriter(db)
            w.WriteAll(If(version = DwgVersion.Current, DwgVersion.AC1032, version))
            Return w._sb.ToString()
        End Function

        Private Sub G(code As Integer, value As String)
            _sb.Append(code.ToString(CultureInfo.InvariantCulture).PadLeft(3)).Append(vbCrLf).Append(value).Append(vbCrLf)
        End Sub

        Private Sub G(code As Integer, value As Double)
            G(code, value.ToString("R", CultureInfo.InvariantCulture))
        End Sub

        Private Sub G(code As Integer, value As Integer)
            G(code, value.ToString(CultureInfo.InvariantCulture))
        End Sub

        Private Sub H(code As Integer, obj As DBObject)
            If code = 5 AndAlso obj IsNot Nothing Then _maxHandle = Math.Max(_maxHandle, obj.m_handle)
            G(code, If(obj Is Nothing, "0", obj.m_handle.ToString("X")))
        End Sub

        Private Sub P(code As Integer, pt As Geometry.Point3d)
            G(code, pt.X) : G(code + 10, pt.Y) : G(code + 20, pt.Z)
        End Sub

        Private Shared Function Deg(radians As Double) As Double
            Return radians * 180 / Math.PI
        End Function

        Private Sub WriteAll(version As DwgVersion)
            ' The TABLES section holds only BLOCK_RECORD, LAYER and APPID tables in this stub,
            ' whereas a DXF file saved by BricsCAD also carries tables such as LTYPE, STYLE and
            ' VPORT.
            G(0, "SECTION") : G(2, "TABLES")
            ' The BLOCK_RECORD table is written with a count of 0 and no records, unlike
            ' BricsCAD's DXF output, which lists one record per block.
            G(0, "TABLE") : G(2, "BLOCK_RECORD") : H(5, _db.BlockTbl) : G(70, 0) : G(0, "ENDTAB")
            Dim layers = _db.LayerTbl.Records.Where(Function(r) Not r.m_erased).Cast(Of LayerTableRecord)().ToList()
            G(0, "TABLE") : G(2, "LAYER") : H(5, _db.LayerTbl) : G(70, layers.Count)
            For Each l In layers
                G(0, "LAYER") : Common(l) : G(2, l.Name)
                ' Layer flags are always written as 0 here, so frozen or locked states are not
                ' written, unlike BricsCAD, which writes the layer's state in these flags.
                G(70, 0)
                G(62, CInt(l.ColorIdx))
                ' Every layer gets linetype CONTINUOUS whatever linetype it has in the database,
                ' whereas BricsCAD writes the layer's own linetype name.
                G(6, "CONTINUOUS")
                G(290, If(l.IsPlottable, 1, 0))
                If l.HasTransparency Then G(440, &H2000000 Or l.Transparency.Alpha)
            Next
            G(0, "ENDTAB")
            Dim apps = _db.RegAppTbl.Records.Where(Function(r) Not r.m_erased).ToList()
            G(0, "TABLE") : G(2, "APPID") : H(5, _db.RegAppTbl) : G(70, apps.Count)
            For Each a In apps
                G(0, "APPID") : Common(a) : G(2, a.Name) : G(70, 0)
            Next
            G(0, "ENDTAB")
            G(0, "ENDSEC")

            Dim ms As BlockTableRecord = Nothing, ps As BlockTableRecord = Nothing
            G(0, "SECTION") : G(2, "BLOCKS")
            For Each b In _db.BlockTbl.Records.Where(Function(r) Not r.m_erased).Cast(Of BlockTableRecord)().Where(Function(r) Not r.XrefDependent)
                If String.Equals(b.Name, BlockTableRecord.ModelSpace, StringComparison.OrdinalIgnoreCase) Then ms = b
                If String.Equals(b.Name, BlockTableRecord.PaperSpace, StringComparison.OrdinalIgnoreCase) Then ps = b
                G(0, "BLOCK") : Common(b) : G(8, "0") : G(2, b.Name)
                G(70, If(b.HasAttributeDefinitions, 2, 0) + If(b.IsFromExternalReference, 4, 0) + If(b.IsFromOverlayReference, 8, 0))
                P(10, b.Origin)
                G(3, b.Name)
                If b.IsFromExternalReference Then G(1, b.PathName)
                ' Model space and the first paper space go to ENTITIES; an xref's content comes from its file.
                If b IsNot ms AndAlso b IsNot ps AndAlso Not b.IsFromExternalReference Then
                    For Each e In b.Entities
                        If Not e.m_erased Then WriteEntity(e, False)
                    Next
                End If
                G(0, "ENDBLK") : G(8, "0")
            Next
            G(0, "ENDSEC")

            ' No CLASSES section is written before ENTITIES in this stub, unlike DXF files saved
            ' by BricsCAD.
            G(0, "SECTION") : G(2, "ENTITIES")
            For Each b In {ms, ps}
                If b Is Nothing Then Continue For
                For Each e In b.Entities
                    If Not e.m_erased Then WriteEntity(e, b Is ps)
                Next
            Next
            G(0, "ENDSEC")

            G(0, "SECTION") : G(2, "OBJECTS")
            _objects.Insert(0, _db.NamedDict)
            Dim i = 0
            While i < _objects.Count
                WriteObject(_objects(i))
                i += 1
            End While
            G(0, "ENDSEC")
            G(0, "EOF")
            ' The header last known: $HANDSEED lies above every handle written.
            Dim body = _sb.ToString()
            _sb.Clear()
            ' The header carries only $ACADVER and $HANDSEED in this stub, while BricsCAD writes
            ' many more header variables.
            G(0, "SECTION") : G(2, "HEADER")
            G(9, "$ACADVER") : G(1, version.ToString())
            G(9, "$HANDSEED") : G(5, (_maxHandle + 1).ToString("X"))
            G(0, "ENDSEC")
            _sb.Append(body)
        End Sub

        ''' <summary>Handle, extension dictionary reference and owner.</summary>
        Private Sub Common(o As DBObject)
            H(5, o)
            If o.m_extDict IsNot Nothing AndAlso Not o.m_extDict.m_erased Then
                G(102, "{ACAD_XDICTIONARY") : H(360, o.m_extDict) : G(102, "}")
                _objects.Add(o.m_extDict)
            End If
            H(330, o.m_owner)
        End Sub

        Private Sub WriteEntity(e As Entity, paper As Boolean)
            G(0, e.DxfName)
            Common(e)
            If paper Then G(67, 1)
            G(8, e.Layer)
            If e.m_color <> 256 Then G(62, CInt(e.m_color))
            Select Case True
                Case TypeOf e Is Line
                    Dim l = CType(e, Line)
                    P(10, l.StartPoint) : P(11, l.EndPoint)
                Case TypeOf e Is Arc
                    Dim a = CType(e, Arc)
                    P(10, a.Center) : G(40, a.Radius) : G(50, Deg(a.StartAngle)) : G(51, Deg(a.EndAngle))
                Case TypeOf e Is Circle
                    Dim c = CType(e, Circle)
                    P(10, c.Center) : G(40, c.Radius)
                    G(210, c.Normal.X) : G(220, c.Normal.Y) : G(230, c.Normal.Z)
                Case TypeOf e Is Polyline
                    Dim pl = CType(e, Polyline)
                    G(90, pl.NumberOfVertices) : G(70, If(pl.Closed, 1, 0))
                    If pl.Elevation <> 0 Then G(38, pl.Elevation)
                    For Each v In pl.Verts
                        G(10, v.Pt.X) : G(20, v.Pt.Y)
                        If v.StartWidth <> 0 OrElse v.EndWidth <> 0 Then G(40, v.StartWidth) : G(41, v.EndWidth)
                        If v.Bulge <> 0 Then G(42, v.Bulge)
                    Next
                Case TypeOf e Is DBText
                    WriteText(CType(e, DBText))
                Case TypeOf e Is BlockReference
                    Dim br = CType(e, BlockReference)
                    Dim atts = br.Attribs.Where(Function(a) Not a.m_erased).ToList()
                    If atts.Count > 0 Then G(66, 1)
                    G(2, br.Name) : P(10, br.Position)
                    G(41, br.ScaleFactors.X) : G(42, br.ScaleFactors.Y) : G(43, br.ScaleFactors.Z)
                    G(50, Deg(br.Rotation))
                    WriteXData(e)
                    If atts.Count > 0 Then
                        For Each a In atts
                            WriteEntity(a, paper)
                        Next
                        G(0, "SEQEND") : G(8, e.Layer)
                    End If
                    Return
                Case TypeOf e Is DBPoint
                    P(10, CType(e, DBPoint).Position)
                Case TypeOf e Is Hatch
                    Dim ht = CType(e, Hatch)
                    P(10, New Geometry.Point3d(0, 0, ht.Elev))
                    G(210, 0.0) : G(220, 0.0) : G(230, 1.0)
                    G(2, ht.PatternName)
                    G(70, If(String.Equals(ht.PatternName, "SOLID", StringComparison.OrdinalIgnoreCase), 1, 0))
                    G(71, If(ht.Associative, 1, 0))
                    G(91, ht.NumberOfLoops)
                    For Each lp In ht.Loops
                        G(92, CInt(lp.LoopType)) : G(72, 1) : G(73, 1) : G(93, lp.Polyline.Count)
                        For Each v In lp.Polyline
                            G(10, v.Vertex.X) : G(20, v.Vertex.Y) : G(42, v.Bulge)
                        Next
                        G(97, 0)
                    Next
                    G(75, CInt(ht.HatchStyle)) : G(76, CInt(ht.PatType)) : G(98, 0)
                Case TypeOf e Is Viewport
                    Dim vp = CType(e, Viewport)
                    G(40, vp.Width) : G(41, vp.Height)
                    G(12, vp.ViewCenter.X) : G(22, vp.ViewCenter.Y)
                    G(45, vp.ViewHeight) : G(51, Deg(vp.TwistAngle))
            End Select
            WriteXData(e)
        End Sub

        Private Sub WriteText(t As DBText)
            P(10, t.Position) : G(40, t.Height) : G(1, t.TextString)
            If t.Rotation <> 0 Then G(50, Deg(t.Rotation))
            If t.WidthFactor <> 1 Then G(41, t.WidthFactor)
            If t.HorizontalMode <> TextHorizontalMode.TextLeft Then G(72, CInt(t.HorizontalMode))
            If t.HorizontalMode <> TextHorizontalMode.TextLeft OrElse t.VerticalMode <> TextVerticalMode.TextBase Then P(11, t.AlignmentPoint)
            If TypeOf t Is AttributeDefinition Then
                Dim ad = CType(t, AttributeDefinition)
                G(2, ad.Tag) : G(70, If(ad.Invisible, 1, 0) + If(ad.Constant, 2, 0))
                If t.VerticalMode <> TextVerticalMode.TextBase Then G(74, CInt(t.VerticalMode))
            ElseIf TypeOf t Is AttributeReference Then
                Dim ar = CType(t, AttributeReference)
                G(2, ar.Tag) : G(70, If(ar.Invisible, 1, 0))
                If t.VerticalMode <> TextVerticalMode.TextBase Then G(74, CInt(t.VerticalMode))
            ElseIf t.VerticalMode <> TextVerticalMode.TextBase Then
                G(73, CInt(t.VerticalMode))
            End If
        End Sub

        ''' <summary>Extended data as stored, then the hyperlinks as application PE_URL.</summary>
        Private Sub WriteXData(o As DBObject)
            Dim ent = TryCast(o, Entity)
            Dim hasLinks = ent IsNot Nothing AndAlso ent.Links.Count > 0
            For Each grp In DBObject.SplitXData(o.m_xdata.ToArray())
                If hasLinks AndAlso String.Equals(CStr(grp(0).Value), "PE_URL", StringComparison.OrdinalIgnoreCase) Then Continue For
                For Each tv In grp
                    Dim v As String
                    If TypeOf tv.Value Is Handle Then
                        v = CType(tv.Value, Handle).ToString()
                    ElseIf TypeOf tv.Value Is Double Then
                        v = CDbl(tv.Value).ToString("R", CultureInfo.InvariantCulture)
                    Else
                        v = Convert.ToString(tv.Value, CultureInfo.InvariantCulture)
                    End If
                    G(tv.TypeCode, v)
                Next
            Next
            If hasLinks Then
                G(1001, "PE_URL")
                For Each l In ent.Links
                    G(1000, l.Name) : G(1002, "{") : G(1000, l.Description)
                    G(1002, "}")
                Next
            End If
        End Sub

        Private Sub WriteObject(o As DBObject)
            If o Is Nothing OrElse o.m_erased Then Return
            G(0, o.DxfName)
            Common(o)
            Select Case True
                Case TypeOf o Is DBDictionary
                    G(100, "AcDbDictionary")
                    For Each kv In CType(o, DBDictionary).Entries
                        If kv.Value.m_erased Then Continue For
                        G(3, kv.Key) : H(350, kv.Value)
                        _objects.Add(kv.Value)
                    Next
                Case TypeOf o Is Layout
                    Dim l = CType(o, Layout)
                    G(100, "AcDbLayout") : G(1, l.LayoutName) : G(71, l.TabOrder) : H(330, l.Btr)
                Case TypeOf o Is SpatialFilter
                    Dim f = CType(o, SpatialFilter)
                    G(100, "AcDbFilter") : G(100, "AcDbSpatialFilter")
                    Dim d = f.Definition
                    If d Is Nothing Then d = New SpatialFilterDefinition(New Geometry.Point2dCollection(), Geometry.Vector3d.ZAxis, 0, 0, 0, False)
                    G(70, d.Points.Length)
                    For Each q In d.Points
                        G(10, q.X) : G(20, q.Y)
                    Next
                    G(210, d.Normal.X) : G(220, d.Normal.Y) : G(230, d.Normal.Z)
                    G(11, 0.0) : G(21, 0.0) : G(31, d.Elevation)
                    G(71, If(d.Enabled, 1, 0))
                    If d.FrontClip <> 0 Then G(72, 1) : G(40, d.FrontClip) Else G(72, 0)
                    If d.BackClip <> 0 Then G(73, 1) : G(41, d.BackClip) Else G(73, 0)
                    For Each m In {f.OriginalInverseBlockTransform, f.ClipSpaceToWorldCoordinateSystemTransform}
                        For r = 0 To 2
                            For c = 0 To 3
                                G(40, m(r, c))
                            Next
                        Next
                    Next
            End Select
            WriteXData(o)
        End Sub
    End Class

End Namespace
