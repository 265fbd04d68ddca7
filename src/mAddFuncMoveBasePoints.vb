' Replaces room blocks with new AR_RA_RAUMBLOCK references, moved along matching guide polylines,
' and carries their attribute data across. One function selects source block references and
' lightweight polylines using the two halves of the parameter string. It pairs each block with the
' first polyline whose first or last segment midpoint lies near the block's RAUMNUTZUNG/RAUMF
' text, and records the pairing in a cBlkMInfo list. A second pass inserts the new block at the
' polyline's far end, draws a guide line back to the old position, and fills eight attributes.
' Polylines selected with M_F_POLYL_RF are then cloned onto another layer, all inside one
' transaction that is committed only at the very end.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports TORTERIO.RKV.RKVBase
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Module mAddFuncMoveBasePoints

    ''' <summary>
    ''' Returns False without touching the drawing when FuncReplaceAtt has no ';', and False when
    ''' any step throws, in which case nothing is committed; otherwise True.
    ''' </summary>
    Function AddFunc_MoveBasePointsBlRep(ByRef AcadDoc As Document, ByRef AddFuncItem As RKVAddFuncItem) As Boolean
        '=========================================================================================================
        Dim erg As Boolean = True
        ' First part of FuncReplaceAtt, e.g. "A;B" gives "A"; it is used in both selections.
        Dim attSrc As String = ""
        ' Second part, e.g. "A;B" gives "B"; parts after a second ';' are ignored, and "A;" leaves
        ' this empty.
        Dim attTrg As String = ""
        ' Name of the block inserted for each source block.
        Dim BlNameRep As String = "AR_RA_RAUMBLOCK"
        ' Layer that receives the newly inserted blocks.
        Dim LayCopy As String = "ARTREINF-B-----B-F--"
        ' Layer for the lines drawn from each new block back to the old block position.
        Dim LayBLMove As String = "RKV_BlockBaseMove"
        '----------------------------------------------------------------------------------------------------
        ' Prüfen, ob der Parameterstring gefüllt ist
        If AddFuncItem.FuncReplaceAtt.Contains(";") = True Then
            attSrc = AddFuncItem.FuncReplaceAtt.Split(";".ToCharArray)(0)
            attTrg = AddFuncItem.FuncReplaceAtt.Split(";".ToCharArray)(1)
        Else
            ' No separator means no usable parameters, so the whole drawing step is skipped.
            erg = False
        End If
        '----------------------------------------------------------------------------------------------------
        ' Blöcke mit Wert in attTrg selektieren
        If erg = True Then
            ' Declared outside Try so Finally can dispose whatever was started.
            Dim acTrans As Transaction = Nothing
            Try
                acTrans = AcadDoc.TransactionManager.StartTransaction()

                Dim setfromblk As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, attTrg, attSrc, True, False, "")
                Dim setToline As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "LWPOLYLINE", attSrc, True, False, "")

                ' Opened for write within the transaction; these blocks are read for position,
                ' rotation and attributes.
                Dim OBCFBlk As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(setfromblk, acTrans, OpenMode.ForWrite)
                ' Polylines are removed from this collection once matched, so each polyline serves
                ' at most one block.
                Dim OBCToLines As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(setToline, acTrans, OpenMode.ForWrite)
                Dim lstMovePointerInfos As New List(Of cBlkMInfo)
                ' Consumes the blocks from the front, so each block is handled exactly once.
                While OBCFBlk.Count > 0
                    Dim BlkCWork As BlockReference = CType(OBCFBlk.Item(0), BlockReference)
                    Dim FoundCorrespPLine As Boolean = False

                    ' Removing LineCWork is only tolerated because Exit For follows at once and
                    ' the enumeration never continues.
                    For Each LineCWork As Polyline In OBCToLines
                        ' Midpoints of the first and last segments; e.g. vertices
                        ' (0,0),(10,0),(10,10) give Begp (5,0) and Endp (10,5). A polyline with
                        ' fewer than two vertices throws here and fails the whole run.
                        Dim Begp As Point2d = midpnt(LineCWork.GetPoint2dAt(0), LineCWork.GetPoint2dAt(1))
                        Dim Endp As Point2d = midpnt(LineCWork.GetPoint2dAt(LineCWork.NumberOfVertices - 2), LineCWork.GetPoint2dAt(LineCWork.NumberOfVertices - 1))
                        Dim DestPt As Point2d
                        ' A match at the start sends the block to the opposite end: in the example
                        ' above, DestPt becomes (10,10).
                        If PntMatchBlk(Begp, BlkCWork, acTrans) = True Then DestPt = LineCWork.GetPoint2dAt(LineCWork.NumberOfVertices - 1) : FoundCorrespPLine = True
                        ' Checked second, so when both midpoints match, the start vertex wins as
                        ' destination.
                        If PntMatchBlk(Endp, BlkCWork, acTrans) = True Then DestPt = LineCWork.GetPoint2dAt(0) : FoundCorrespPLine = True

                        If FoundCorrespPLine = True Then
                            lstMovePointerInfos.Add(New cBlkMInfo(BlkCWork, LineCWork, DestPt))
                            OBCToLines.Remove(LineCWork)
                            Exit For
                        End If
                    Next
                    If FoundCorrespPLine = False Then
                        ' Without a matching polyline the destination is the block's own position,
                        ' so the new block is placed on top of the old one and no guide line is
                        ' drawn.
                        lstMovePointerInfos.Add(New cBlkMInfo(BlkCWork, Nothing, New Point2d(BlkCWork.Position.X, BlkCWork.Position.Y)))
                    End If

                    OBCFBlk.RemoveAt(0)
                End While
                ' Ziel-Layer generieren
                Dim BTR As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(acTrans, AcadDoc.Database, OpenMode.ForWrite)
                Dim LayerId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(acTrans, AcadDoc.Database, LayCopy, 0, -1, 0, "", False, True, 0)
                Dim LayerIdBLMove As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(acTrans, AcadDoc.Database, LayBLMove, 0, -1, 0, "", False, True, 0)

                For Each BlkMoveInfo As cBlkMInfo In lstMovePointerInfos
                    If BlkMoveInfo.line IsNot Nothing Then
                        ' Runs from the destination at Z=0 to the old insertion point and marks
                        ' where each block came from.
                        Dim Line As New Line(New Point3d(BlkMoveInfo.destpnt.X, BlkMoveInfo.destpnt.Y, 0), BlkMoveInfo.Block.Position)
                        Line.LayerId = LayerIdBLMove
                        BTR.AppendEntity(Line)
                        acTrans.AddNewlyCreatedDBObject(Line, True)
                    End If

                    ' Unit scale and the source block's rotation, on layer LayCopy.
                    Dim NewBlockId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(acTrans, BTR, BlNameRep, New Point3d(BlkMoveInfo.destpnt.X, BlkMoveInfo.destpnt.Y, 0), LayerId, New Scale3d(1.0, 1.0, 1.0), BlkMoveInfo.Block.Rotation, True, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error)
                    Dim NewBLk As BlockReference = CType(acTrans.GetObject(NewBlockId, OpenMode.ForRead), BlockReference)
                    ' All attribute values come from the source block; the new block only receives
                    ' them.
                    Dim OBNR As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "OBNR")
                    Dim OT As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "OT")
                    Dim GS As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "GS")
                    Dim RMNR As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "RMNR")
                    Dim RT As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "RT")
                    Dim RNR As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "RNR")
                    Dim RAUMNUTZUNG As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "RAUMNUTZUNG")
                    Dim RAUMF As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "RAUMF")
                    Dim RAUMU As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "RAUMU")
                    Dim BODENBELAG As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "BODENBELAG")
                    Dim RH As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "RH")
                    Dim AMT As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "AMT")
                    Dim FAB As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(acTrans, BlkMoveInfo.Block.AttributeCollection, "FAB")

                    ' Zero-padded parts joined by '-'. For example OBNR "12", OT "5", GS "O2",
                    ' RMNR "7", RNR "15" gives "000012-005-102-007-015".
                    Dim RaumID As String = fixstr(OBNR, 6) & "-" & fixstr(OT, 3) & "-" & DecodeGesch(GS) & "-" & fixstr(RMNR, 3) & "-" & fixstr(RNR, 3)
                    ' RT is appended only when it is neither empty nor "0", e.g. RT "b" gives
                    ' "...-015-b".
                    If RT <> String.Empty AndAlso RT <> "0" Then RaumID += "-" & RT

                    ' Old position minus destination. For example, old (100,50) and destination
                    ' (120,80) give (-20,-30), which moves attribute text back toward where the
                    ' old block stood.
                    Dim OffsetVect As New Vector2d(BlkMoveInfo.Block.Position.X - BlkMoveInfo.destpnt.X, BlkMoveInfo.Block.Position.Y - BlkMoveInfo.destpnt.Y)
                    ' Alle attributes leeren
                    For Each idRef As ObjectId In NewBLk.AttributeCollection
                        Dim attRef As AttributeReference = CType(acTrans.GetObject(idRef, OpenMode.ForWrite), AttributeReference)
                        attRef.Position = New Point3d(attRef.Position.X + OffsetVect.X, attRef.Position.Y + OffsetVect.Y, 0)
                        attRef.TextString = ""
                    Next
                    Dim NewATR As AttributeReference

                    ' Each of the eight target attributes gets a source value, the source block's
                    ' rotation, and the exact position of the corresponding source attribute. The
                    ' text therefore stays where it was in the drawing, overriding the shift
                    ' applied above.
                    NewATR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, NewBLk.AttributeCollection, "RAUM_ID", OpenMode.ForRead)
                    NewATR.TextString = RaumID : NewATR.Rotation = BlkMoveInfo.Block.Rotation
                    ' RAUM_ID sits where the source OBNR text was, because RAUM_ID has no
                    ' attribute of the same name on the source block.
                    NewATR.Position = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, BlkMoveInfo.Block.AttributeCollection, "OBNR", OpenMode.ForRead).Position
                    NewATR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, NewBLk.AttributeCollection, "RAUM_BEZEICHNUNG", OpenMode.ForRead)
                    NewATR.TextString = RAUMNUTZUNG : NewATR.Rotation = BlkMoveInfo.Block.Rotation
                    NewATR.Position = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, BlkMoveInfo.Block.AttributeCollection, "RAUMNUTZUNG", OpenMode.ForRead).Position
                    NewATR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, NewBLk.AttributeCollection, "RAUM_FLAECHE", OpenMode.ForRead)
                    NewATR.TextString = RAUMF : NewATR.Rotation = BlkMoveInfo.Block.Rotation
                    NewATR.Position = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, BlkMoveInfo.Block.AttributeCollection, "RAUMF", OpenMode.ForRead).Position
                    NewATR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, NewBLk.AttributeCollection, "RAUM_UMFANG", OpenMode.ForRead)
                    NewATR.TextString = RAUMU : NewATR.Rotation = BlkMoveInfo.Block.Rotation
                    NewATR.Position = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, BlkMoveInfo.Block.AttributeCollection, "RAUMU", OpenMode.ForRead).Position
                    NewATR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, NewBLk.AttributeCollection, "RAUM_BODENBELAG", OpenMode.ForRead)
                    NewATR.TextString = BODENBELAG : NewATR.Rotation = BlkMoveInfo.Block.Rotation
                    NewATR.Position = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, BlkMoveInfo.Block.AttributeCollection, "BODENBELAG", OpenMode.ForRead).Position
                    NewATR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, NewBLk.AttributeCollection, "RAUM_TUERSCHILD_NUMMER", OpenMode.ForRead)
                    NewATR.TextString = RNR : NewATR.Rotation = BlkMoveInfo.Block.Rotation
                    NewATR.Position = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, BlkMoveInfo.Block.AttributeCollection, "RNR", OpenMode.ForRead).Position
                    ' The room height RH goes into V_HOEHE_F, and AMT and FAB go below into
                    ' ZUSATZINFORMATION_1 and _2.
                    NewATR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, NewBLk.AttributeCollection, "V_HOEHE_F", OpenMode.ForRead)
                    NewATR.TextString = RH : NewATR.Rotation = BlkMoveInfo.Block.Rotation
                    NewATR.Position = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, BlkMoveInfo.Block.AttributeCollection, "RH", OpenMode.ForRead).Position
                    NewATR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, NewBLk.AttributeCollection, "ZUSATZINFORMATION_1", OpenMode.ForRead)
                    NewATR.TextString = AMT : NewATR.Rotation = BlkMoveInfo.Block.Rotation
                    NewATR.Position = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, BlkMoveInfo.Block.AttributeCollection, "AMT", OpenMode.ForRead).Position
                    NewATR = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, NewBLk.AttributeCollection, "ZUSATZINFORMATION_2", OpenMode.ForRead)
                    NewATR.TextString = FAB : NewATR.Rotation = BlkMoveInfo.Block.Rotation
                    NewATR.Position = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(acTrans, BlkMoveInfo.Block.AttributeCollection, "FAB", OpenMode.ForRead).Position

                Next

                ' Linien kopieren
                Dim setFromCopyline As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, "LWPOLYLINE", "M_F_POLYL_RF", True, False, "")

                ' Read-only is enough here because only clones are added; the source polylines are
                ' left as they are.
                Dim OBCFCopy As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(setFromCopyline, acTrans, OpenMode.ForRead)
                ' Clones go to this layer, which is created (or fetched) the same way as the
                ' layers above.
                Dim LayerIDCopied As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(acTrans, AcadDoc.Database, "ARRARAID-G-----B-F--", 0, -1, 0, "", False, True, 0)
                ' Each selected entity is cast to Curve, cloned, and appended to model space as a
                ' new object.
                For Each Dbent As Curve In OBCFCopy
                    Dim Entwork As Curve = CType(Dbent.Clone(), Curve)
                    Entwork.LayerId = LayerIDCopied
                    BTR.AppendEntity(Entwork)
                    acTrans.AddNewlyCreatedDBObject(Entwork, True)
                Next

                ' The only commit: every insertion, attribute change and clone above becomes
                ' permanent here, or not at all.
                acTrans.Commit()
                erg = True

            Catch ex As System.Exception
                ' Reports the exception as an error message; the uncommitted transaction is then
                ' discarded by Dispose.
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei Berechnung von IDs", "TORTERIO.RKV.RKVAddFunc.AddFunc_CalcIDs", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                erg = False
            Finally
                ' Disposing an uncommitted transaction rolls back its changes.
                If Not acTrans Is Nothing Then acTrans.Dispose() : acTrans = Nothing
            End Try
        End If
        '----------------------------------------------------------------------------------------------------
        Return erg
    End Function


    ''' <summary>
    ''' Left-pads with zeros and keeps the last len characters: ("7",3) gives "007", and
    ''' ("1234567",6) gives "234567"; Nothing concatenates as empty and yields all zeros.
    ''' </summary>
    Private Function fixstr(ByVal str As String, ByVal len As Integer) As String
        Return Right("000000000000000000000000000000000000" & str, len)
    End Function

    ''' <summary>
    ''' Turns a floor code into a three-digit number around 100, case-insensitively. "EG" gives
    ''' "100", "O2" gives "102", and "U1" gives "099". Val stops at the first non-digit, so "OG2" or
    ''' "" yields 0 and gives "100".
    ''' </summary>
    Private Function DecodeGesch(ByVal gesch As String) As String
        If gesch.ToUpper = "EG" Then Return "100"

        If gesch.ToUpper.StartsWith("O") = True Then
            Dim num As Integer = CInt(Val(gesch.ToUpper.Replace("O", "")))
            Return (100 + num).ToString
        End If
        Dim num2 As Integer = CInt(Val(gesch.ToUpper.Replace("U", "")))
        Return fixstr((100 - num2).ToString, 3)
    End Function

    ''' <summary>
    ''' Plain average of the two points.
    ''' </summary>
    Private Function midpnt(ByVal p1 As Point2d, ByVal p2 As Point2d) As Point2d
        Return New Point2d((p1.X + p2.X) / 2, (p1.Y + p2.Y) / 2)
    End Function

    ''' <summary>
    ''' Tests whether a point lies in the combined box of the RAUMNUTZUNG and RAUMF attribute text,
    ''' widened by 1 unit on each side. With extents (10,10)-(20,15), the point (9.5,15.8) matches,
    ''' but (9,12) does not, because the comparisons are strict. Z is ignored.
    ''' </summary>
    Private Function PntMatchBlk(Pnt2d As Point2d, Blk As BlockReference, ByVal ta As Transaction) As Boolean
        Dim Extents3d As Extents3d = Blk.GeometricExtents
        ' The block's own extents read above are replaced; only the two attribute boxes count.
        Extents3d = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(ta, Blk.AttributeCollection, "RAUMNUTZUNG", OpenMode.ForRead).GeometricExtents
        Extents3d.AddExtents(TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(ta, Blk.AttributeCollection, "RAUMF", OpenMode.ForRead).GeometricExtents)

        If Extents3d.MinPoint.X - 1 < Pnt2d.X AndAlso Pnt2d.X < Extents3d.MaxPoint.X + 1 AndAlso
           Extents3d.MinPoint.Y - 1 < Pnt2d.Y AndAlso Pnt2d.Y < Extents3d.MaxPoint.Y + 1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Holds one block's move: the source block, the matched polyline (Nothing if none was found)
    ''' and the 2D destination.
    ''' </summary>
    Private Class cBlkMInfo
        Public Sub New(ByVal tblk As BlockReference, ByVal tLine As Polyline, ByVal tDestpnt As Point2d)
            Block = tblk : line = tLine : destpnt = tDestpnt
        End Sub
        Public Block As BlockReference
        Public line As Polyline
        Public destpnt As Point2d
    End Class
End Module
