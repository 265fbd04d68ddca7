Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace TORTERIOAcadConn

    ''' <summary>
    ''' Turns curves into point lists with the arcs segmented.
    ''' </summary>
    Public Class TORTERIOCurveSegmented

        ''' <summary>
        ''' The points of crv in curve order, start point first. Arcs (Arc, Circle and the bulged
        ''' segments of a Polyline) are split into equal pieces no longer than arcStep along the arc
        ''' (every 5 degrees when arcStep is not positive); straight parts give only their end
        ''' points. A closed polyline ends with its start point again. Points equal (mmath.CmpPoint)
        ''' to the point before are left out. Other curves give their start and end point. Only
        ''' arcStep sets the pieces; maxDeviation is not applied.
        ''' </summary>
        Public Shared Function CurveToPoints_SegArcsOnly(ByVal crv As Curve, ByVal arcStep As Double, ByVal maxDeviation As Double) As Point3dCollection
            Dim pnts As New Point3dCollection

            If TypeOf crv Is Polyline Then
                Dim pl As Polyline = CType(crv, Polyline)
                Dim n As Integer = pl.NumberOfVertices
                If n = 0 Then Return pnts
                addPoint(pnts, pl.GetPoint3dAt(0))
                Dim segCount As Integer = If(pl.Closed, n, n - 1)
                For i As Integer = 0 To segCount - 1
                    Dim p1 As Point3d = pl.GetPoint3dAt(i)
                    Dim p2 As Point3d = pl.GetPoint3dAt((i + 1) Mod n)
                    Dim bulge As Double = pl.GetBulgeAt(i)
                    If bulge <> 0 AndAlso Not mmath.CmpPoint(p1, p2) Then
                        addBulgeArc(pnts, p1, p2, bulge, arcStep)
                    Else
                        addPoint(pnts, p2)
                    End If
                Next

            ElseIf TypeOf crv Is Arc Then
                Dim a As Arc = CType(crv, Arc)
                Dim sweep As Double = a.EndAngle - a.StartAngle
                If sweep <= 0 Then sweep += 2 * Math.PI
                addPoint(pnts, a.StartPoint)
                addArcInner(pnts, a.Center, a.Radius, a.StartAngle, sweep, arcStep)
                addPoint(pnts, a.EndPoint)

            ElseIf TypeOf crv Is Circle Then
                Dim c As Circle = CType(crv, Circle)
                Dim p0 As New Point3d(c.Center.X + c.Radius, c.Center.Y, c.Center.Z)
                addPoint(pnts, p0)
                addArcInner(pnts, c.Center, c.Radius, 0, 2 * Math.PI, arcStep)
                pnts.Add(p0)

            Else
                addPoint(pnts, crv.StartPoint)
                addPoint(pnts, crv.EndPoint)
            End If

            Return pnts
        End Function

        ''' <summary>
        ''' Adds the points of the polyline arc segment p1-p2 with the given bulge, without p1. The
        ''' bulge is tan(included angle / 4), positive counter-clockwise.
        ''' </summary>
        Private Shared Sub addBulgeArc(ByVal pnts As Point3dCollection, ByVal p1 As Point3d, ByVal p2 As Point3d, ByVal bulge As Double, ByVal arcStep As Double)
            Dim theta As Double = 4 * Math.Atan(bulge)
            Dim dx As Double = p2.X - p1.X, dy As Double = p2.Y - p1.Y
            Dim chord As Double = Math.Sqrt(dx * dx + dy * dy)
            ' Signed radius; the centre lies left of the chord for a counter-clockwise arc.
            Dim r As Double = chord / (2 * Math.Sin(theta / 2))
            Dim d As Double = r * Math.Cos(theta / 2)
            Dim center As New Point3d((p1.X + p2.X) / 2 - dy / chord * d, (p1.Y + p2.Y) / 2 + dx / chord * d, p1.Z)
            Dim startAngle As Double = Math.Atan2(p1.Y - center.Y, p1.X - center.X)
            addArcInner(pnts, center, Math.Abs(r), startAngle, theta, arcStep)
            addPoint(pnts, p2)
        End Sub

        ''' <summary>
        ''' Adds the inner points of an arc around center from startAngle over the signed angle
        ''' sweep, split into equal pieces no longer than arcStep (or of 5 degrees). The caller adds
        ''' the end points.
        ''' </summary>
        Private Shared Sub addArcInner(ByVal pnts As Point3dCollection, ByVal center As Point3d, ByVal radius As Double, ByVal startAngle As Double,
                                       ByVal sweep As Double, ByVal arcStep As Double)
            Dim length As Double = Math.Abs(sweep) * radius
            Dim count As Integer = Math.Max(1, CInt(Math.Ceiling(If(arcStep > 0, length / arcStep, Math.Abs(sweep) / (Math.PI / 36)) - 0.000000001)))
            For k As Integer = 1 To count - 1
                Dim ang As Double = startAngle + sweep * k / count
                addPoint(pnts, New Point3d(center.X + radius * Math.Cos(ang), center.Y + radius * Math.Sin(ang), center.Z))
            Next
        End Sub

        Private Shared Sub addPoint(ByVal pnts As Point3dCollection, ByVal pnt As Point3d)
            If pnts.Count = 0 OrElse Not mmath.CmpPoint(pnts(pnts.Count - 1), pnt) Then pnts.Add(pnt)
        End Sub

    End Class

End Namespace
