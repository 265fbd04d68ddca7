Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports TORTERIO.RKV.RKVBase

''' <summary>
''' The ISLAND_GENERATE add-on function.
''' </summary>
Public Module IslandGen
    ''' <summary>
    ''' For each base area, the other base areas lying inside it within the tolerance are its
    ''' islands. Each area that has islands gets a solid hatch on its own layer, the outer loop its
    ''' outline and the inner loops the islands' outlines. Returns False, with a message, when a
    ''' hatch cannot be made.
    ''' </summary>
    Public Function GenIslandByLayers(ByVal doc As Document, ByVal objs As List(Of RKVResultObj), ByVal tol As Double) As Boolean
        Dim result As Boolean = True
        If doc Is Nothing OrElse objs Is Nothing Then Return False

        Dim areas As New List(Of RKVResultArea)
        For Each obj As RKVResultObj In objs
            If TypeOf obj Is RKVResultArea Then areas.Add(obj)
        Next

        Using trAct As Transaction = doc.TransactionManager.StartTransaction()
            Try
                Dim modelSpace As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct:=trAct, Database:=doc.Database, openOpt:=OpenMode.ForWrite)
                For Each outer As RKVResultArea In areas
                    Dim outerPoly As Polyline = outer.getRkvPoly(trAct:=trAct, openMode:=OpenMode.ForRead)
                    If outerPoly Is Nothing Then Continue For

                    Dim islands As New List(Of Polyline)
                    For Each inner As RKVResultArea In areas
                        If inner Is outer Then Continue For
                        Dim innerPoly As Polyline = inner.getRkvPoly(trAct:=trAct, openMode:=OpenMode.ForRead)
                        If innerPoly IsNot Nothing AndAlso liesInside(innerPoly, outerPoly, tol) Then islands.Add(innerPoly)
                    Next
                    ' An island inside a larger island lies in that island's hole: it is no loop here.
                    Dim islandIds As New ObjectIdCollection
                    For Each isl As Polyline In islands
                        If Not islands.Exists(Function(o) o.Area > isl.Area AndAlso liesInside(isl, o, tol)) Then islandIds.Add(isl.ObjectId)
                    Next

                    If islandIds.Count > 0 Then
                        Dim outerIds As New ObjectIdCollection
                        outerIds.Add(outerPoly.ObjectId)
                        Dim hatch As New Hatch
                        hatch.AppendLoop(HatchLoopTypes.External, outerIds)
                        For Each islandId As ObjectId In islandIds
                            Dim islandLoop As New ObjectIdCollection
                            islandLoop.Add(islandId)
                            hatch.AppendLoop(HatchLoopTypes.Default, islandLoop)
                        Next
                        hatch.Associative = False
                        hatch.HatchStyle = HatchStyle.Normal
                        hatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
                        hatch.EvaluateHatch(True)
                        hatch.Layer = outer.getLayerName(trAct)
                        modelSpace.AppendEntity(hatch)
                        trAct.AddNewlyCreatedDBObject(hatch, True)
                    End If
                Next
                trAct.Commit()
            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd(msg:="Inseln konnten nicht erzeugt werden", addmsg:="TORTERIO.IslandGen.GenIslandByLayers", Exc:=ex)
                result = False
            End Try
        End Using
        Return result
    End Function

    ''' <summary>True when every vertex of inner lies inside outer, within the tolerance.</summary>
    Private Function liesInside(ByVal inner As Polyline, ByVal outer As Polyline, ByVal tol As Double) As Boolean
        For i As Integer = 0 To inner.NumberOfVertices - 1
            If Not RKVResultObj.isInsidePolygon(outer, inner.GetPoint3dAt(i), tol, tol, 5, 5) Then Return False
        Next
        Return True
    End Function
End Module
