' Stand-in for the CAD host's API (not the host): the entities of Teigha.DatabaseServices with their
' geometry (areas, lengths, extents, transformations). All entities lie in planes parallel to XY.
Imports Teigha.Colors
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>Plane geometry shared by the entities.</summary>
    Friend Module Geo
        Friend Const TwoPi As Double = 2 * Math.PI

        Friend Function NormAngle(a As Double) As Double
            a = a Mod TwoPi
            If a < 0 Then a += TwoPi
            Return a
        End Function

        ''' <summary>The image of the direction (dx,dy,dz) under m's linear part.</summary>
        Friend Function XfDir(m As Matrix3d, dx As Double, dy As Double, dz As Double) As Vector3d
            Return New Point3d(dx, dy, dz).TransformBy(m) - Point3d.Origin.TransformBy(m)
        End Function

        ''' <summary>True when m mirrors the XY plane.</summary>
        Friend Function Mirrors(m As Matrix3d) As Boolean
            Dim vx = XfDir(m, 1, 0, 0), vy = XfDir(m, 0, 1, 0)
            Return vx.X * vy.Y - vx.Y * vy.X < 0
        End Function

        Friend Function ScaleOf(m As Matrix3d) As Double
            Return XfDir(m, 1, 0, 0).Length
        End Function

        ''' <summary>The new angle of a direction with angle a after m.</summary>
        Friend Function XfAngle(m As Matrix3d, a As Double) As Double
            Dim v = XfDir(m, Math.Cos(a), Math.Sin(a), 0)
            Return NormAngle(Math.Atan2(v.Y, v.X))
        End Function

        ''' <summary>Adds to ext the points of the arc (centre c, radius r, from angle a1 sweeping the signed angle sweep).</summary>
        Friend Sub AddArc(ByRef ext As Extents3d, cx As Double, cy As Double, z As Double, r As Double, a1 As Double, sweep As Double)
            ext.AddPoint(New Point3d(cx + r * Math.Cos(a1), cy + r * Math.Sin(a1), z))
            ext.AddPoint(New Point3d(cx + r * Math.Cos(a1 + sweep), cy + r * Math.Sin(a1 + sweep), z))
            Dim lo = Math.Min(a1, a1 + sweep), hi = Math.Max(a1, a1 + sweep)
            Dim k = Math.Ceiling(lo / (Math.PI / 2))
            While k * Math.PI / 2 <= hi
                Dim q = k * Math.PI / 2
                ext.AddPoint(New Point3d(cx + r * Math.Cos(q), cy + r * Math.Sin(q), z))
                k += 1
            End While
        End Sub

        ''' <summary>The arc of a bulged segment p1-p2: centre, radius, start angle and signed sweep (4·atan(bulge)).</summary>
        Friend Sub BulgeArc(x1 As Double, y1 As Double, x2 As Double, y2 As Double, bulge As Double,
                            ByRef cx As Double, ByRef cy As Double, ByRef r As Double, ByRef a1 As Double, ByRef sweep As Double)
            sweep = 4 * Math.Atan(bulge)
            Dim dx = x2 - x1, dy = y2 - y1
            Dim c = Math.Sqrt(dx * dx + dy * dy)
            r = Math.Abs(c / (2 * Math.Sin(sweep / 2)))
            Dim f = 0.5 / Math.Tan(sweep / 2)
            ' centre = midpoint + left normal · (c/2)·cot(sweep/2)
            cx = (x1 + x2) / 2 - dy * f
            cy = (y1 + y2) / 2 + dx * f
            a1 = Math.Atan2(y1 - cy, x1 - cx)
        End Sub

        ''' <summary>Signed area (counter-clockwise positive) of a closed ring of bulged vertices.</summary>
        Friend Function RingArea(pts As IList(Of Point2d), bulges As IList(Of Double), closed As Boolean) As Double
            Dim n = pts.Count
            Dim a As Double = 0
            For i = 0 To n - 1
                Dim j = (i + 1) Mod n
                a += pts(i).X * pts(j).Y - pts(j).X * pts(i).Y
            Next
            a /= 2
            Dim last = If(closed, n - 1, n - 2)
            For i = 0 To last
                Dim b = bulges(i)
                If b = 0 Then Continue For
                Dim j = (i + 1) Mod n
                Dim cx, cy, r, a1, sw As Double
                BulgeArc(pts(i).X, pts(i).Y, pts(j).X, pts(j).Y, b, cx, cy, r, a1, sw)
                a += r * r / 2 * (sw - Math.Sin(sw))
            Next
            Return a
        End Function

        ''' <summary>Length of a polyline of bulged vertices.</summary>
        Friend Function RingLength(pts As IList(Of Point2d), bulges As IList(Of Double), closed As Boolean) As Double
            Dim n = pts.Count
            Dim l As Double = 0
            Dim last = If(closed, n - 1, n - 2)
            For i = 0 To last
                Dim j = (i + 1) Mod n
                Dim c = pts(i).GetDistanceTo(pts(j))
                If bulges(i) = 0 OrElse c = 0 Then
                    l += c
                Else
                    Dim sw = Math.Abs(4 * Math.Atan(bulges(i)))
                    l += sw * c / (2 * Math.Sin(sw / 2))
                End If
            Next
            Return l
        End Function

        Friend Sub AddRing(ByRef ext As Extents3d, pts As IList(Of Point2d), bulges As IList(Of Double), closed As Boolean, z As Double)
            Dim n = pts.Count
            For i = 0 To n - 1
                ext.AddPoint(New Point3d(pts(i).X, pts(i).Y, z))
            Next
            Dim last = If(closed, n - 1, n - 2)
            For i = 0 To last
                If bulges(i) = 0 Then Continue For
                Dim j = (i + 1) Mod n
                Dim cx, cy, r, a1, sw As Double
                BulgeArc(pts(i).X, pts(i).Y, pts(j).X, pts(j).Y, bulges(i), cx, cy, r, a1, sw)
                AddArc(ext, cx, cy, z, r, a1, sw)
            Next
        End Sub

        ''' <summary>A matrix from 16 values, row-major.</summary>
        Friend Function MatrixFrom(a As Double()) As Matrix3d
            Dim m(3, 3) As Double
            For k = 0 To 15
                m(k \ 4, k Mod 4) = a(k)
            Next
            Return New Matrix3d(m)
        End Function

        Friend Function NoGeometry() As System.Exception
            Return New InvalidOperationException("The entity has no geometric extents.")
        End Function
    End Module

    ''' <summary>A drawing entity: layer (by name), colour, hyperlinks, extents and transformation.</summary>
    Public MustInherit Class Entity
        Inherits DBObject

        Friend m_layer As String
        Friend m_color As Short = 256
        Friend Links As New List(Of HyperLink)

        ''' <summary>The layer name ("0" until set; the current layer when appended without one).</summary>
        Public Property Layer As String
            Get
                Return If(m_layer, "0")
            End Get
            Set(value As String)
                m_layer = value
            End Set
        End Property

        Public Property LayerId As ObjectId
            Get
                If m_db Is Nothing Then Return ObjectId.Null
                Dim r = m_db.LayerTbl.Find(Layer)
                If r Is Nothing Then Return ObjectId.Null
                Return r.ObjectId
            End Get
            Set(value As ObjectId)
                m_layer = CType(value.Obj, LayerTableRecord).Name
            End Set
        End Property

        ''' <summary>ACI colour: 256 ByLayer, 0 ByBlock, 1..255.</summary>
        Public Property ColorIndex As Integer
            Get
                Return m_color
            End Get
            Set(value As Integer)
                m_color = CShort(value)
            End Set
        End Property

        Public Property Color As Color
            Get
                If m_color = 256 Then Return Color.FromColorIndex(ColorMethod.ByLayer, 256)
                If m_color = 0 Then Return Color.FromColorIndex(ColorMethod.ByBlock, 0)
                Return Color.FromColorIndex(ColorMethod.ByAci, m_color)
            End Get
            Set(value As Color)
                ' Only the colour's index is stored. The host's Color property keeps a true colour
                ' or a colour-book colour as it was set, which this setter does not.
                m_color = value.ColorIndex
            End Set
        End Property

        Public ReadOnly Property Hyperlinks As HyperLinkCollection
            Get
                Return New HyperLinkCollection(Me)
            End Get
        End Property

        ''' <summary>The axis-aligned box around the entity; throws when it has no geometry.</summary>
        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw NoGeometry()
            End Get
        End Property

        ''' <summary>Transforms the entity in place.</summary>
        Public MustOverride Sub TransformBy(transform As Matrix3d)
    End Class

    ''' <summary>A curve: start and end point.</summary>
    Public MustInherit Class Curve
        Inherits Entity

        Public Overridable Property StartPoint As Point3d
            Get
                Return Point3d.Origin
            End Get
            Set(value As Point3d)
            End Set
        End Property

        Public Overridable Property EndPoint As Point3d
            Get
                Return Point3d.Origin
            End Get
            Set(value As Point3d)
            End Set
        End Property
    End Class

    Public Class Line
        Inherits Curve

        Private _start, _end As Point3d

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            _start = pointer1
            _end = pointer2
        End Sub

        Public Overrides Property StartPoint As Point3d
            Get
                Return _start
            End Get
            Set(value As Point3d)
                _start = value
            End Set
        End Property

        Public Overrides Property EndPoint As Point3d
            Get
                Return _end
            End Get
            Set(value As Point3d)
                _end = value
            End Set
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(_start, _end)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            _start = _start.TransformBy(transform)
            _end = _end.TransformBy(transform)
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "LINE"
            End Get
        End Property
    End Class

    ''' <summary>A circular arc counter-clockwise from StartAngle to EndAngle.</summary>
    Public Class Arc
        Inherits Curve

        Private _center As Point3d
        Private _radius, _startAngle, _endAngle As Double

        Public Sub New()
        End Sub

        Public Sub New(center As Point3d, radius As Double, startAngle As Double, endAngle As Double)
            _center = center
            _radius = radius
            _startAngle = NormAngle(startAngle)
            _endAngle = NormAngle(endAngle)
        End Sub

        Public Property Center As Point3d
            Get
                Return _center
            End Get
            Set(value As Point3d)
                _center = value
            End Set
        End Property

        Public Property Radius As Double
            Get
                Return _radius
            End Get
            Set(value As Double)
                _radius = value
            End Set
        End Property

        Public Property StartAngle As Double
            Get
                Return _startAngle
            End Get
            Set(value As Double)
                _startAngle = NormAngle(value)
            End Set
        End Property

        Public Property EndAngle As Double
            Get
                Return _endAngle
            End Get
            Set(value As Double)
                _endAngle = NormAngle(value)
            End Set
        End Property

        ''' <summary>The swept angle (0..2π].</summary>
        Private ReadOnly Property TotalAngle As Double
            Get
                Dim t = NormAngle(_endAngle - _startAngle)
                If t = 0 Then t = TwoPi
                Return t
            End Get
        End Property

        Public Overrides Property StartPoint As Point3d
            Get
                Return New Point3d(_center.X + _radius * Math.Cos(_startAngle), _center.Y + _radius * Math.Sin(_startAngle), _center.Z)
            End Get
            Set(value As Point3d)
            End Set
        End Property

        Public Overrides Property EndPoint As Point3d
            Get
                Return New Point3d(_center.X + _radius * Math.Cos(_endAngle), _center.Y + _radius * Math.Sin(_endAngle), _center.Z)
            End Get
            Set(value As Point3d)
            End Set
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim e As New Extents3d
                AddArc(e, _center.X, _center.Y, _center.Z, _radius, _startAngle, TotalAngle)
                Return e
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim sp = StartPoint.TransformBy(transform), ep = EndPoint.TransformBy(transform)
            _center = _center.TransformBy(transform)
            _radius *= ScaleOf(transform)
            Dim a1 = NormAngle(Math.Atan2(sp.Y - _center.Y, sp.X - _center.X))
            Dim a2 = NormAngle(Math.Atan2(ep.Y - _center.Y, ep.X - _center.X))
            If Mirrors(transform) Then
                _startAngle = a2 : _endAngle = a1
            Else
                _startAngle = a1 : _endAngle = a2
            End If
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "ARC"
            End Get
        End Property
    End Class

    Public Class Circle
        Inherits Curve

        Private _center As Point3d
        Private _normal As Vector3d = Vector3d.ZAxis
        Private _radius As Double

        Public Sub New()
        End Sub

        Public Sub New(center As Point3d, normal As Vector3d, radius As Double)
            _center = center
            _normal = normal
            _radius = radius
        End Sub

        Public Property Center As Point3d
            Get
                Return _center
            End Get
            Set(value As Point3d)
                _center = value
            End Set
        End Property

        Public Property Radius As Double
            Get
                Return _radius
            End Get
            Set(value As Double)
                _radius = value
            End Set
        End Property

        ''' <summary>
        ''' Circle.Normal is Friend here, while the host's Circle exposes Normal as a public
        ''' property.
        ''' </summary>
        Friend Property Normal As Vector3d
            Get
                Return _normal
            End Get
            Set(value As Vector3d)
                _normal = value
            End Set
        End Property

        Public Overrides Property StartPoint As Point3d
            Get
                Return New Point3d(_center.X + _radius, _center.Y, _center.Z)
            End Get
            Set(value As Point3d)
            End Set
        End Property

        Public Overrides Property EndPoint As Point3d
            Get
                Return StartPoint
            End Get
            Set(value As Point3d)
            End Set
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(New Point3d(_center.X - _radius, _center.Y - _radius, _center.Z),
                                     New Point3d(_center.X + _radius, _center.Y + _radius, _center.Z))
            End Get
        End Property

        ''' <summary>
        ''' This leaves the normal unchanged and scales the radius by the length of the transformed
        ''' X axis. The host's Circle carries its normal through the transform, so a rotation out of
        ''' the XY plane gives a different circle there than here.
        ''' </summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            _center = _center.TransformBy(transform)
            _radius *= ScaleOf(transform)
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "CIRCLE"
            End Get
        End Property
    End Class

    ''' <summary>One vertex of a lightweight polyline.</summary>
    Friend Structure PlVertex
        Friend Pt As Point2d
        Friend Bulge, StartWidth, EndWidth As Double
    End Structure

    ''' <summary>The lightweight polyline (DXF LWPOLYLINE) with bulged (arc) segments.</summary>
    Public Class Polyline
        Inherits Curve

        Friend Verts As New List(Of PlVertex)
        Private _closed As Boolean
        Private _elevation As Double

        Public Sub New()
        End Sub

        ''' <summary>Inserts a vertex before the one at index (index = count appends).</summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Verts.Insert(index, New PlVertex With {.Pt = pt, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub

        Public Sub RemoveVertexAt(index As Integer)
            Verts.RemoveAt(index)
        End Sub

        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return Verts(index).Pt
        End Function

        Public Function GetPoint3dAt(index As Integer) As Point3d
            Dim p = Verts(index).Pt
            Return New Point3d(p.X, p.Y, _elevation)
        End Function

        Public Function GetBulgeAt(index As Integer) As Double
            Return Verts(index).Bulge
        End Function

        Public Sub SetBulgeAt(index As Integer, bulge As Double)
            Dim v = Verts(index)
            v.Bulge = bulge
            Verts(index) = v
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Verts.Count
            End Get
        End Property

        Public Property Closed As Boolean
            Get
                Return _closed
            End Get
            Set(value As Boolean)
                _closed = value
            End Set
        End Property

        Public Property Elevation As Double
            Get
                Return _elevation
            End Get
            Set(value As Double)
                _elevation = value
            End Set
        End Property

        Public Overrides Property StartPoint As Point3d
            Get
                Return GetPoint3dAt(0)
            End Get
            Set(value As Point3d)
            End Set
        End Property

        ''' <summary>The last vertex; for a closed polyline the start point.</summary>
        Public Overrides Property EndPoint As Point3d
            Get
                If _closed Then Return GetPoint3dAt(0)
                Return GetPoint3dAt(Verts.Count - 1)
            End Get
            Set(value As Point3d)
            End Set
        End Property

        Private ReadOnly Property Pts As List(Of Point2d)
            Get
                Return Verts.Select(Function(v) v.Pt).ToList()
            End Get
        End Property

        Private ReadOnly Property Bulges As List(Of Double)
            Get
                Return Verts.Select(Function(v) v.Bulge).ToList()
            End Get
        End Property

        ''' <summary>Enclosed area including arc segments (absolute; the closing segment is straight when not Closed).</summary>
        Public ReadOnly Property Area As Double
            Get
                If Verts.Count < 2 Then Return 0
                Return Math.Abs(RingArea(Pts, Bulges, _closed))
            End Get
        End Property

        ''' <summary>Length including arc segments and, when Closed, the closing segment.</summary>
        Public ReadOnly Property Length As Double
            Get
                If Verts.Count < 2 Then Return 0
                Return RingLength(Pts, Bulges, _closed)
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                If Verts.Count = 0 Then Throw NoGeometry()
                Dim e As New Extents3d
                AddRing(e, Pts, Bulges, _closed, _elevation)
                Return e
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim mir = Mirrors(transform), s = ScaleOf(transform)
            For i = 0 To Verts.Count - 1
                Dim v = Verts(i)
                Dim p = New Point3d(v.Pt.X, v.Pt.Y, _elevation).TransformBy(transform)
                v.Pt = New Point2d(p.X, p.Y)
                If mir Then v.Bulge = -v.Bulge
                v.StartWidth *= s : v.EndWidth *= s
                Verts(i) = v
            Next
            _elevation = New Point3d(0, 0, _elevation).TransformBy(transform).Z
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "LWPOLYLINE"
            End Get
        End Property

        Friend Overrides ReadOnly Property ClassName As String
            Get
                Return "AcDbPolyline"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Only some of the host's loop flags are defined here. The host's enumeration has further
    ''' flags, such as Derived and NotClosed, that this one lacks.
    ''' </summary>
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
        Polyline = 2
        Outermost = 16
    End Enum

    ''' <summary>
    ''' The host also has a gradient object type (GradientObject), which this enumeration lacks.
    ''' </summary>
    Public Enum HatchObjectType
        HatchObject = 0
    End Enum

    ''' <summary>
    ''' The host's HatchStyle also has Ignore, which this enumeration lacks.
    ''' </summary>
    Public Enum HatchStyle
        Normal = 0
        Outer = 1
    End Enum

    ''' <summary>
    ''' The host also defines UserDefined and CustomDefined pattern types; only PreDefined exists
    ''' here.
    ''' </summary>
    Public Enum HatchPatternType
        PreDefined = 1
    End Enum

    Public Class BulgeVertex
        Private ReadOnly _vertex As Point2d
        Private ReadOnly _bulge As Double

        Public Sub New(vertex As Point2d, bulge As Double)
            _vertex = vertex
            _bulge = bulge
        End Sub

        Public ReadOnly Property Vertex As Point2d
            Get
                Return _vertex
            End Get
        End Property

        Public ReadOnly Property Bulge As Double
            Get
                Return _bulge
            End Get
        End Property
    End Class

    Public Class BulgeVertexCollection
        Implements IEnumerable(Of BulgeVertex)

        Friend ReadOnly Items As New List(Of BulgeVertex)

        Public Function GetEnumerator() As IEnumerator(Of BulgeVertex) Implements IEnumerable(Of BulgeVertex).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    ''' <summary>A closed boundary of a hatch (always a polyline loop; closed implicitly).</summary>
    Public Class HatchLoop
        Private ReadOnly _type As HatchLoopTypes
        Private ReadOnly _poly As New BulgeVertexCollection

        Friend Sub New(loopType As HatchLoopTypes, vertices As IEnumerable(Of BulgeVertex))
            _type = loopType Or HatchLoopTypes.Polyline
            _poly.Items.AddRange(vertices)
        End Sub

        Public ReadOnly Property LoopType As HatchLoopTypes
            Get
                Return _type
            End Get
        End Property

        ''' <summary>
        ''' This is True for every loop, including one built from a circle, and the constructor adds
        ''' the Polyline flag to every loop type. In the host, a circle boundary gives an edge loop,
        ''' whose IsPolyline is False and whose type has no Polyline flag.
        ''' </summary>
        Public ReadOnly Property IsPolyline As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Polyline As BulgeVertexCollection
            Get
                Return _poly
            End Get
        End Property

        Friend ReadOnly Property IsOuter As Boolean
            Get
                Return (_type And (HatchLoopTypes.External Or HatchLoopTypes.Outermost)) <> 0
            End Get
        End Property

        Friend ReadOnly Property Pts As List(Of Point2d)
            Get
                Return _poly.Items.Select(Function(v) v.Vertex).ToList()
            End Get
        End Property

        Friend ReadOnly Property Bulges As List(Of Double)
            Get
                Return _poly.Items.Select(Function(v) v.Bulge).ToList()
            End Get
        End Property
    End Class

    ''' <summary>A hatch with polyline loops; Area = outer loops minus inner loops.</summary>
    Public Class Hatch
        Inherits Entity

        Friend Loops As New List(Of HatchLoop)
        Friend Elev As Double
        Private _associative As Boolean
        Private _objectType As HatchObjectType = HatchObjectType.HatchObject
        Private _style As HatchStyle = HatchStyle.Normal
        Friend PatType As HatchPatternType = HatchPatternType.PreDefined
        Private _patternName As String = "SOLID"

        Public Sub New()
        End Sub

        ''' <summary>Appends one loop per boundary entity; each must be a closed polyline or a circle.</summary>
        Public Sub AppendLoop(loopType As HatchLoopTypes, ids As ObjectIdCollection)
            ' Only closed polylines with at least two vertices and circles are accepted here, one
            ' loop per id; anything else throws ArgumentException. The host also builds loops from
            ' other closed curves, such as ellipses and splines, and from chains of lines and arcs
            ' that together close a boundary.
            Dim newLoops As New List(Of HatchLoop)
            For Each bid In ids
                Dim o = bid.Obj
                If TypeOf o Is Polyline AndAlso CType(o, Polyline).Closed AndAlso CType(o, Polyline).NumberOfVertices >= 2 Then
                    Dim pl = CType(o, Polyline)
                    newLoops.Add(New HatchLoop(loopType, pl.Verts.Select(Function(v) New BulgeVertex(v.Pt, v.Bulge))))
                    Elev = pl.Elevation
                ElseIf TypeOf o Is Circle Then
                    Dim c = CType(o, Circle)
                    newLoops.Add(New HatchLoop(loopType, {New BulgeVertex(New Point2d(c.Center.X + c.Radius, c.Center.Y), 1),
                                                          New BulgeVertex(New Point2d(c.Center.X - c.Radius, c.Center.Y), 1)}))
                    Elev = c.Center.Z
                Else
                    Throw New ArgumentException("The hatch boundary is not a closed curve.")
                End If
            Next
            Loops.AddRange(newLoops)
        End Sub

        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return Loops.Count
            End Get
        End Property

        Public Function GetLoopAt(index As Integer) As HatchLoop
            Return Loops(index)
        End Function

        Public Property Associative As Boolean
            Get
                Return _associative
            End Get
            Set(value As Boolean)
                _associative = value
            End Set
        End Property

        Public Property HatchObjectType As HatchObjectType
            Get
                Return _objectType
            End Get
            Set(value As HatchObjectType)
                _objectType = value
            End Set
        End Property

        Public Property HatchStyle As HatchStyle
            Get
                Return _style
            End Get
            Set(value As HatchStyle)
                _style = value
            End Set
        End Property

        Public Sub SetHatchPattern(patternType As HatchPatternType, patternName As String)
            PatType = patternType
            _patternName = patternName
        End Sub

        Friend ReadOnly Property PatternName As String
            Get
                Return _patternName
            End Get
        End Property

        ''' <summary>
        ''' The body is empty, so nothing is computed. In the host this computes the hatch's pattern
        ''' lines from its loops and pattern, and this class never builds such lines.
        ''' </summary>
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
        End Sub

        Public ReadOnly Property Area As Double
            Get
                Dim a As Double = 0
                For Each l In Loops
                    Dim la = Math.Abs(RingArea(l.Pts, l.Bulges, True))
                    a += If(l.IsOuter, la, -la)
                Next
                Return Math.Abs(a)
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                If Loops.Count = 0 Then Throw NoGeometry()
                Dim e As New Extents3d
                For Each l In Loops
                    AddRing(e, l.Pts, l.Bulges, True, Elev)
                Next
                Return e
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim mir = Mirrors(transform)
            For i = 0 To Loops.Count - 1
                Dim l = Loops(i)
                Loops(i) = New HatchLoop(l.LoopType, l.Polyline.Items.Select(Function(v)
                                                                                 Dim p = New Point3d(v.Vertex.X, v.Vertex.Y, Elev).TransformBy(transform)
                                                                                 Return New BulgeVertex(New Point2d(p.X, p.Y), If(mir, -v.Bulge, v.Bulge))
                                                                             End Function).ToList())
            Next
            Elev = New Point3d(0, 0, Elev).TransformBy(transform).Z
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "HATCH"
            End Get
        End Property
    End Class

    Public Class DBPoint
        Inherits Entity

        Private _position As Point3d

        Public Sub New()
        End Sub

        Public Property Position As Point3d
            Get
                Return _position
            End Get
            Set(value As Point3d)
                _position = value
            End Set
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(_position, _position)
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            _position = _position.TransformBy(transform)
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "POINT"
            End Get
        End Property

        Friend Overrides ReadOnly Property ClassName As String
            Get
                Return "AcDbPoint"
            End Get
        End Property
    End Class

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    ''' <summary>
    ''' The host also has TextBottom with value 1, which this enumeration lacks, so the values here
    ''' skip from 0 to 2.
    ''' </summary>
    Public Enum TextVerticalMode
        TextBase = 0
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    ''' <summary>Single-line text. Position is the insertion point; AlignmentPoint the justification point
    ''' (used when the modes are not left/base).</summary>
    Public Class DBText
        Inherits Entity

        ''' <summary>Character width as a fraction of the height, for the text box (no fonts here).</summary>
        Friend Const CharWidth As Double = 0.8

        Private _text As String = ""
        Private _position, _alignment As Point3d
        Private _hMode As TextHorizontalMode
        Private _vMode As TextVerticalMode
        Private _height As Double = 2.5
        Private _rotation As Double
        Private _widthFactor As Double = 1

        Public Sub New()
        End Sub

        Public Property TextString As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, "")
            End Set
        End Property

        Public Property Position As Point3d
            Get
                Return _position
            End Get
            Set(value As Point3d)
                _position = value
            End Set
        End Property

        Public Property AlignmentPoint As Point3d
            Get
                Return _alignment
            End Get
            Set(value As Point3d)
                _alignment = value
            End Set
        End Property

        Public Property HorizontalMode As TextHorizontalMode
            Get
                Return _hMode
            End Get
            Set(value As TextHorizontalMode)
                _hMode = value
            End Set
        End Property

        Public Property VerticalMode As TextVerticalMode
            Get
                Return _vMode
            End Get
            Set(value As TextVerticalMode)
                _vMode = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                _height = value
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return _rotation
            End Get
            Set(value As Double)
                _rotation = value
            End Set
        End Property

        Public Property WidthFactor As Double
            Get
                Return _widthFactor
            End Get
            Set(value As Double)
                _widthFactor = value
            End Set
        End Property

        ''' <summary>The text box (CharWidth·Height per character), placed by the justification and rotated.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                ' The box width is estimated as characters × height × width factor × CharWidth.
                ' For example, "AB" at height 2.5 and width factor 1 gives 2 × 2.5 × 1 × 0.8 = 4.
                ' The host measures the text with its font, so its boxes differ from these for
                ' most strings.
                Dim w = _text.Length * _height * _widthFactor * CharWidth
                Dim h = _height
                Dim x0 As Double = 0, y0 As Double = 0
                Select Case _hMode
                    Case TextHorizontalMode.TextCenter, TextHorizontalMode.TextMid : x0 = -w / 2
                    Case TextHorizontalMode.TextRight : x0 = -w
                End Select
                Select Case _vMode
                    Case TextVerticalMode.TextVerticalMid : y0 = -h / 2
                    Case TextVerticalMode.TextTop : y0 = -h
                End Select
                If _hMode = TextHorizontalMode.TextMid AndAlso _vMode = TextVerticalMode.TextBase Then y0 = -h / 2
                Dim anchor = If(_hMode = TextHorizontalMode.TextLeft AndAlso _vMode = TextVerticalMode.TextBase, _position, _alignment)
                Dim c = Math.Cos(_rotation), s = Math.Sin(_rotation)
                Dim e As New Extents3d
                For Each p In {New Double() {x0, y0}, New Double() {x0 + w, y0}, New Double() {x0 + w, y0 + h}, New Double() {x0, y0 + h}}
                    e.AddPoint(New Point3d(anchor.X + p(0) * c - p(1) * s, anchor.Y + p(0) * s + p(1) * c, anchor.Z))
                Next
                Return e
            End Get
        End Property

        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim hv = XfDir(transform, -Math.Sin(_rotation), Math.Cos(_rotation), 0)
            _position = _position.TransformBy(transform)
            _alignment = _alignment.TransformBy(transform)
            _rotation = XfAngle(transform, _rotation)
            _height *= hv.Length
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "TEXT"
            End Get
        End Property

        Friend Overrides ReadOnly Property ClassName As String
            Get
                Return "AcDbText"
            End Get
        End Property
    End Class

    Public Class AttributeDefinition
        Inherits DBText

        Private _tag As String = ""
        Private _constant, _invisible As Boolean

        Public Sub New()
        End Sub

        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                _tag = value
            End Set
        End Property

        Public Property Constant As Boolean
            Get
                Return _constant
            End Get
            Set(value As Boolean)
                _constant = value
            End Set
        End Property

        Friend Property Invisible As Boolean
            Get
                Return _invisible
            End Get
            Set(value As Boolean)
                _invisible = value
            End Set
        End Property

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTDEF"
            End Get
        End Property

        Friend Overrides ReadOnly Property ClassName As String
            Get
                Return "AcDbAttributeDefinition"
            End Get
        End Property
    End Class

    Public Class AttributeReference
        Inherits DBText

        Private _tag As String = ""
        Private _invisible As Boolean

        Public Sub New()
        End Sub

        Public Property Tag As String
            Get
                Return _tag
            End Get
            Set(value As String)
                _tag = value
            End Set
        End Property

        Friend Property Invisible As Boolean
            Get
                Return _invisible
            End Get
            Set(value As Boolean)
                _invisible = value
            End Set
        End Property

        ''' <summary>Copies tag, text, text properties, layer, colour and modes from the definition and places it with blockTransform.</summary>
        Public Sub SetAttributeFromBlock(attDef As AttributeDefinition, blockTransform As Matrix3d)
            Tag = attDef.Tag
            TextString = attDef.TextString
            Invisible = attDef.Invisible
            Height = attDef.Height
            Rotation = attDef.Rotation
            WidthFactor = attDef.WidthFactor
            HorizontalMode = attDef.HorizontalMode
            VerticalMode = attDef.VerticalMode
            Position = attDef.Position
            AlignmentPoint = attDef.AlignmentPoint
            m_layer = attDef.m_layer
            m_color = attDef.m_color
            TransformBy(blockTransform)
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property

        Friend Overrides ReadOnly Property ClassName As String
            Get
                Return "AcDbAttribute"
            End Get
        End Property
    End Class

    ''' <summary>The attribute references of a block reference, in order.</summary>
    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)

        Private ReadOnly _br As BlockReference

        Friend Sub New(br As BlockReference)
            _br = br
        End Sub

        Private ReadOnly Property Live As List(Of AttributeReference)
            Get
                Return _br.Attribs.Where(Function(a) Not a.m_erased).ToList()
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Live.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return Live(index).ObjectId
            End Get
        End Property

        ''' <summary>Adds the attribute to the block reference (and to its database).</summary>
        Public Function AppendAttribute(attributeToAppend As AttributeReference) As ObjectId
            _br.Touch()
            _br.Attribs.Add(attributeToAppend)
            If _br.m_db IsNot Nothing Then _br.m_db.Register(attributeToAppend, _br) Else attributeToAppend.m_owner = _br
            Return attributeToAppend.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Live.Select(Function(a) a.ObjectId).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>An insert of a block definition (position, rotation about Z, scale factors) with its attributes.</summary>
    Public Class BlockReference
        Inherits Entity

        Friend Btr As BlockTableRecord
        Friend Attribs As New List(Of AttributeReference)
        Private _position As Point3d
        Private _rotation As Double
        Private _sx As Double = 1, _sy As Double = 1, _sz As Double = 1

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            _position = position
            Btr = CType(blockTableRecord.Obj, BlockTableRecord)
        End Sub

        Public Property Position As Point3d
            Get
                Return _position
            End Get
            Set(value As Point3d)
                _position = value
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return _rotation
            End Get
            Set(value As Double)
                _rotation = value
            End Set
        End Property

        Public Property ScaleFactors As Scale3d
            Get
                Return New Scale3d(_sx, _sy, _sz)
            End Get
            Set(value As Scale3d)
                _sx = value.X : _sy = value.Y : _sz = value.Z
            End Set
        End Property

        ''' <summary>
        ''' This is always the Z axis here. The host returns the reference's stored normal, which
        ''' need not be the Z axis.
        ''' </summary>
        Public ReadOnly Property Normal As Vector3d
            Get
                Return Vector3d.ZAxis
            End Get
        End Property

        ''' <summary>The definition's name.</summary>
        Public ReadOnly Property Name As String
            Get
                If Btr Is Nothing Then Return ""
                Return Btr.Name
            End Get
        End Property

        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                If Btr Is Nothing Then Return ObjectId.Null
                Return Btr.ObjectId
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>Definition coordinates to world: p' = Position + R(Rotation)·S(scale)·(p − Origin).</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim o = If(Btr Is Nothing, Point3d.Origin, Btr.Origin)
                Dim c = Math.Cos(_rotation), s = Math.Sin(_rotation)
                Dim a = c * _sx, b = -s * _sy, d = s * _sx, e = c * _sy
                Return MatrixFrom(New Double() {
                    a, b, 0, _position.X - (a * o.X + b * o.Y),
                    d, e, 0, _position.Y - (d * o.X + e * o.Y),
                    0, 0, _sz, _position.Z - _sz * o.Z,
                    0, 0, 0, 1})
            End Get
        End Property

        ''' <summary>Box of the definition's entities (constant attribute definitions, not the others) and the visible attributes.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim ext As New Extents3d
                Dim found = False
                If Btr IsNot Nothing Then
                    Dim m = BlockTransform
                    For Each ent In Btr.Entities
                        If ent.m_erased Then Continue For
                        If TypeOf ent Is AttributeDefinition AndAlso Not CType(ent, AttributeDefinition).Constant Then Continue For
                        Try
                            Dim c = CType(ent.Clone(), Entity)
                            c.TransformBy(m)
                            If TypeOf ent Is BlockReference Then CType(c, BlockReference).Btr = CType(ent, BlockReference).Btr
                            ext.AddExtents(c.GeometricExtents)
                            found = True
                        Catch ex As InvalidOperationException
                            ' An entity without geometry adds nothing.
                        End Try
                    Next
                End If
                For Each a In Attribs
                    If a.m_erased OrElse a.Invisible OrElse a.TextString = "" Then Continue For
                    ext.AddExtents(a.GeometricExtents)
                    found = True
                Next
                If Not found Then Throw NoGeometry()
                Return ext
            End Get
        End Property

        ''' <summary>Moves, rotates and scales the reference (and its attribute references) by transform.</summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            ' Directions of the reference's X and Y axes (unit) after the transform; the scale factors keep their signs.
            Dim vx = XfDir(transform, Math.Cos(_rotation), Math.Sin(_rotation), 0)
            Dim vy = XfDir(transform, -Math.Sin(_rotation), Math.Cos(_rotation), 0)
            Dim vz = XfDir(transform, 0, 0, 1)
            _position = _position.TransformBy(transform)
            Dim newRot = Math.Atan2(vx.Y, vx.X)
            ' A rotation change within rounding leaves the stored angle as it was.
            If Math.Abs(NormAngle(newRot - _rotation + Math.PI) - Math.PI) > 0.000000000001 Then _rotation = NormAngle(newRot)
            _sx *= vx.Length
            _sy *= If(vx.X * vy.Y - vx.Y * vy.X < 0, -vy.Length, vy.Length)
            _sz *= If(vz.Z < 0, -vz.Length, vz.Length)
            For Each a In Attribs
                a.Touch()
                a.TransformBy(transform)
            Next
        End Sub

        Friend Overrides Function OwnedObjects() As IEnumerable(Of DBObject)
            Return MyBase.OwnedObjects().Concat(Attribs)
        End Function

        Friend Overrides Sub RemoveChild(child As DBObject)
            MyBase.RemoveChild(child)
            Attribs.Remove(TryCast(child, AttributeReference))
        End Sub

        ''' <summary>A clone has no attribute references (they are objects of their own).</summary>
        Friend Overrides Sub OnCloned()
            Attribs = New List(Of AttributeReference)
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property
    End Class

    ''' <summary>A paper-space viewport showing a part of model space.</summary>
    Public Class Viewport
        Inherits Entity

        Private _width, _height As Double
        Private _viewCenter As Point2d
        Private _viewHeight As Double = 1
        Private _twist As Double

        Public Sub New()
        End Sub

        Public Property Width As Double
            Get
                Return _width
            End Get
            Set(value As Double)
                _width = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return _height
            End Get
            Set(value As Double)
                _height = value
            End Set
        End Property

        Public Property ViewCenter As Point2d
            Get
                Return _viewCenter
            End Get
            Set(value As Point2d)
                _viewCenter = value
            End Set
        End Property

        Public Property ViewHeight As Double
            Get
                Return _viewHeight
            End Get
            Set(value As Double)
                _viewHeight = value
            End Set
        End Property

        Public Property TwistAngle As Double
            Get
                Return _twist
            End Get
            Set(value As Double)
                _twist = value
            End Set
        End Property

        ''' <summary>
        ''' Only Width and Height change here, each scaled by the length of the transformed X axis.
        ''' The host's Viewport also moves its centre point under the transform. GeometricExtents,
        ''' inherited from Entity, throws here, while the host's viewport has extents.
        ''' </summary>
        Public Overrides Sub TransformBy(transform As Matrix3d)
            Dim s = ScaleOf(transform)
            _width *= s
            _height *= s
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "VIEWPORT"
            End Get
        End Property
    End Class

End Namespace
