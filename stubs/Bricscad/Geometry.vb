' Stand-in for the CAD host's API (not the host): the geometry types the plug-in calls, with real math.

Namespace Teigha.Geometry

    ''' <summary>A point in 3D space.</summary>
    Public Structure Point3d
        Private ReadOnly _x As Double, _y As Double, _z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

        ''' <summary>The origin (0,0,0).</summary>
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property

        Public Function DistanceTo(p As Point3d) As Double
            Return GetVectorTo(p).Length
        End Function

        ''' <summary>Returns the point transformed by m (the point itself is not changed).</summary>
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(Me)
        End Function

        ''' <summary>
        ''' GetVectorTo is private in this stub and only serves DistanceTo and the minus operator,
        ''' whereas the host library's Point3d offers GetVectorTo as a public method.
        ''' </summary>
        Private Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p.X - _x, p.Y - _y, p.Z - _z)
        End Function

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return b.GetVectorTo(a)
        End Operator

        Public Overrides Function ToString() As String
            Return "(" & _x.ToString(Globalization.CultureInfo.InvariantCulture) & "," &
                _y.ToString(Globalization.CultureInfo.InvariantCulture) & "," &
                _z.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        End Function
    End Structure

    ''' <summary>A point in the plane.</summary>
    Public Structure Point2d
        Private ReadOnly _x As Double, _y As Double

        Public Sub New(x As Double, y As Double)
            _x = x : _y = y
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property

        Public Function GetDistanceTo(p As Point2d) As Double
            Return Math.Sqrt((p.X - _x) ^ 2 + (p.Y - _y) ^ 2)
        End Function
    End Structure

    ''' <summary>A vector in the plane.</summary>
    Public Structure Vector2d
        Private ReadOnly _x As Double, _y As Double

        Public Sub New(x As Double, y As Double)
            _x = x : _y = y
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
    End Structure

    ''' <summary>A vector in 3D space.</summary>
    Public Structure Vector3d
        Private ReadOnly _x As Double, _y As Double, _z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(_x * _x + _y * _y + _z * _z)
            End Get
        End Property

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
    End Structure

    ''' <summary>A 4x4 transformation matrix, row-major, acting on column vectors (p' = M·p).
    ''' The default value (New Matrix3d) is all zeros; use Identity for "no transform".</summary>
    Public Structure Matrix3d
        Private _m As Double(,)

        Friend Sub New(m As Double(,))
            _m = m
        End Sub

        Private Function Cells() As Double(,)
            If _m Is Nothing Then Return New Double(3, 3) {}
            Return _m
        End Function

        ''' <summary>The element at the given row and column (0..3).</summary>
        Default Public ReadOnly Property Item(row As Integer, col As Integer) As Double
            Get
                If row < 0 OrElse row > 3 OrElse col < 0 OrElse col > 3 Then Throw New ArgumentOutOfRangeException("row/col")
                Return Cells()(row, col)
            End Get
        End Property

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Dim m(3, 3) As Double
                For i As Integer = 0 To 3
                    m(i, i) = 1
                Next
                Return New Matrix3d(m)
            End Get
        End Property

        ''' <summary>Plain matrix product a·b.</summary>
        Private Shared Function Mul(a As Double(,), b As Double(,)) As Double(,)
            Dim r(3, 3) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Dim s As Double = 0
                    For k As Integer = 0 To 3
                        s += a(i, k) * b(k, j)
                    Next
                    r(i, j) = s
                Next
            Next
            Return r
        End Function

        ''' <summary>The matrix product a·b: p.TransformBy(a * b) = p.TransformBy(b).TransformBy(a).</summary>
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Return New Matrix3d(Mul(a.Cells(), b.Cells()))
        End Operator

        ''' <summary>The inverse matrix (Gauss-Jordan); throws for a singular matrix.</summary>
        Public ReadOnly Property Inverse As Matrix3d
            Get
                ' Inverse is a read-only property in this stub, while the host library's Matrix3d
                ' has Inverse as a method; Visual Basic callers can write m.Inverse either way,
                ' but code written against this stub alone would not show that difference.
                Dim a = CType(Cells().Clone(), Double(,))
                Dim inv = Identity.Cells()
                For col As Integer = 0 To 3
                    Dim piv = col
                    For r As Integer = col + 1 To 3
                        If Math.Abs(a(r, col)) > Math.Abs(a(piv, col)) Then piv = r
                    Next
                    If Math.Abs(a(piv, col)) < 1.0E-300 Then Throw New InvalidOperationException("The matrix is singular.")
                    If piv <> col Then
                        For k As Integer = 0 To 3
                            Dim t = a(col, k) : a(col, k) = a(piv, k) : a(piv, k) = t
                            t = inv(col, k) : inv(col, k) = inv(piv, k) : inv(piv, k) = t
                        Next
                    End If
                    Dim d = a(col, col)
                    For k As Integer = 0 To 3
                        a(col, k) /= d : inv(col, k) /= d
                    Next
                    For r As Integer = 0 To 3
                        If r <> col AndAlso a(r, col) <> 0 Then
                            Dim f = a(r, col)
                            For k As Integer = 0 To 3
                                a(r, k) -= f * a(col, k) : inv(r, k) -= f * inv(col, k)
                            Next
                        End If
                    Next
                Next
                Return New Matrix3d(inv)
            End Get
        End Property

        ''' <summary>Applies the matrix to a point (homogeneous, w = 1).</summary>
        Friend Function Apply(p As Point3d) As Point3d
            Dim m = Cells()
            Dim x = m(0, 0) * p.X + m(0, 1) * p.Y + m(0, 2) * p.Z + m(0, 3)
            Dim y = m(1, 0) * p.X + m(1, 1) * p.Y + m(1, 2) * p.Z + m(1, 3)
            Dim z = m(2, 0) * p.X + m(2, 1) * p.Y + m(2, 2) * p.Z + m(2, 3)
            Dim w = m(3, 0) * p.X + m(3, 1) * p.Y + m(3, 2) * p.Z + m(3, 3)
            If w <> 0 AndAlso w <> 1 Then Return New Point3d(x / w, y / w, z / w)
            Return New Point3d(x, y, z)
        End Function
    End Structure

    ''' <summary>Scale factors in X, Y, Z.</summary>
    Public Structure Scale3d
        Private ReadOnly _x As Double, _y As Double, _z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            _x = x : _y = y : _z = z
        End Sub

        Public ReadOnly Property X As Double
            Get
                Return _x
            End Get
        End Property
        Public ReadOnly Property Y As Double
            Get
                Return _y
            End Get
        End Property
        Public ReadOnly Property Z As Double
            Get
                Return _z
            End Get
        End Property
    End Structure

    ''' <summary>An axis-aligned box. The default value (Nothing) is the empty box; AddPoint/AddExtents on it start from the added box.</summary>
    Public Structure Extents3d
        Private _min As Point3d, _max As Point3d
        Private _set As Boolean

        Public Sub New(min As Point3d, max As Point3d)
            _min = New Point3d(Math.Min(min.X, max.X), Math.Min(min.Y, max.Y), Math.Min(min.Z, max.Z))
            _max = New Point3d(Math.Max(min.X, max.X), Math.Max(min.Y, max.Y), Math.Max(min.Z, max.Z))
            _set = True
        End Sub

        Public ReadOnly Property MinPoint As Point3d
            Get
                Return _min
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return _max
            End Get
        End Property

        ''' <summary>Grows the box (in place) to contain p.</summary>
        Public Sub AddPoint(p As Point3d)
            If Not _set Then
                _min = p : _max = p : _set = True
            Else
                _min = New Point3d(Math.Min(_min.X, p.X), Math.Min(_min.Y, p.Y), Math.Min(_min.Z, p.Z))
                _max = New Point3d(Math.Max(_max.X, p.X), Math.Max(_max.Y, p.Y), Math.Max(_max.Z, p.Z))
            End If
        End Sub

        ''' <summary>Grows the box (in place) to contain e.</summary>
        Public Sub AddExtents(e As Extents3d)
            If Not e._set Then Return
            AddPoint(e.MinPoint)
            AddPoint(e.MaxPoint)
        End Sub

        ''' <summary>Equal when both corners are equal.</summary>
        Public Shared Operator =(a As Extents3d, b As Extents3d) As Boolean
            Return a._min.X = b._min.X AndAlso a._min.Y = b._min.Y AndAlso a._min.Z = b._min.Z AndAlso
                a._max.X = b._max.X AndAlso a._max.Y = b._max.Y AndAlso a._max.Z = b._max.Z
        End Operator
        Public Shared Operator <>(a As Extents3d, b As Extents3d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Extents3d AndAlso Me = DirectCast(obj, Extents3d)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return _min.GetHashCode() Xor (_max.GetHashCode() * 31)
        End Function
    End Structure

    ''' <summary>A list of 3D points.</summary>
    Public Class Point3dCollection
        Implements IEnumerable(Of Point3d)

        Private ReadOnly _items As New List(Of Point3d)

        Public Sub New()
        End Sub

        Public Function Add(p As Point3d) As Integer
            _items.Add(p)
            Return _items.Count - 1
        End Function

        Public Sub Insert(index As Integer, p As Point3d)
            _items.Insert(index, p)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>The point at index; throws ArgumentOutOfRangeException for a bad index.</summary>
        Default Public Property Item(index As Integer) As Point3d
            Get
                Return _items(index)
            End Get
            Set(value As Point3d)
                _items(index) = value
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Point3d) Implements IEnumerable(Of Point3d).GetEnumerator
            Return _items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ''' <summary>A list of 2D points.</summary>
    Public Class Point2dCollection
        Implements IEnumerable(Of Point2d)

        Private ReadOnly _items As New List(Of Point2d)

        Public Sub New()
        End Sub

        Public Sub New(pts As Point2d())
            If pts IsNot Nothing Then _items.AddRange(pts)
        End Sub

        Public Function Add(p As Point2d) As Integer
            _items.Add(p)
            Return _items.Count - 1
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>The point at index; throws ArgumentOutOfRangeException for a bad index.</summary>
        Default Public Property Item(index As Integer) As Point2d
            Get
                Return _items(index)
            End Get
            Set(value As Point2d)
                _items(index) = value
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Point2d) Implements IEnumerable(Of Point2d).GetEnumerator
            Return _items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

End Namespace
