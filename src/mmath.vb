Imports Teigha.Geometry

''' <summary>
''' Small geometry helpers for point comparison and a plain point-in-polygon test.
''' </summary>
Public Module mmath

    ''' <summary>
    ''' Fixed tolerance (drawing units) for CmpPoint.
    ''' </summary>
    Private Const PointTolerance As Double = 0.0001

    ''' <summary>
    ''' True when the two points are equal within a small fixed tolerance (distance in 3D, at most
    ''' 0.0001 drawing units).
    ''' </summary>
    Public Function CmpPoint(ByVal p1 As Point3d, ByVal p2 As Point3d) As Boolean
        Return p1.DistanceTo(p2) <= PointTolerance
    End Function

    ''' <summary>
    ''' Plain 2D point-in-polygon test by ray casting (even-odd rule); Z is ignored. The polygon is
    ''' closed implicitly, so the last point need not repeat the first. Points exactly on the
    ''' boundary may count either way. Fewer than three points give False.
    ''' </summary>
    Public Function PointInArea(ByVal pnt As Point3d, ByVal poly As Point2dCollection) As Boolean
        If poly.Count < 3 Then Return False
        Dim inside As Boolean = False
        Dim j As Integer = poly.Count - 1
        For i As Integer = 0 To poly.Count - 1
            Dim pi As Point2d = poly(i)
            Dim pj As Point2d = poly(j)
            ' The edge (pj, pi) is crossed by the ray from pnt towards +X.
            If (pi.Y > pnt.Y) <> (pj.Y > pnt.Y) Then
                Dim xCross As Double = pj.X + (pnt.Y - pj.Y) * (pi.X - pj.X) / (pi.Y - pj.Y)
                If pnt.X < xCross Then inside = Not inside
            End If
            j = i
        Next
        Return inside
    End Function

End Module
