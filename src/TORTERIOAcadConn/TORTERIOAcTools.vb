Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports TORTERIO.TORTERIOTools

Namespace TORTERIOAcadConn

    ''' <summary>
    ''' Drawing helpers: selection sets, opening objects, layers, block inserts and attribute access.
    ''' Its members are promoted into the namespace TORTERIO.TORTERIOAcadConn.
    ''' </summary>
    Public Module TORTERIOAcTools

        Private Const SrcName As String = "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools."

        '============================================================================================================
        ' Selection sets
        '============================================================================================================

        ''' <summary>
        ''' Selects the block references (INSERT) whose block name matches blockNames and whose layer
        ''' matches layerNames, in model space. Both are comma lists of patterns with "*" and "?";
        ''' an empty list does not filter. Returns Nothing when nothing is found. addMsg adds a
        ''' warning to the message list when nothing is found. The selection is always made without
        ''' the user; userSelect and userPrompt do not change it.
        ''' </summary>
        Public Function getSelectionSet_ByBlockNames(ByVal ed As Editor, ByVal blockNames As String, ByVal layerNames As String,
                                                     Optional ByVal addMsg As Boolean = False, Optional ByVal userSelect As Boolean = False,
                                                     Optional ByVal userPrompt As String = "") As SelectionSet
            Dim filter As New List(Of TypedValue) From {New TypedValue(DxfCode.Start, "INSERT")}
            If Not String.IsNullOrEmpty(blockNames) Then filter.Add(New TypedValue(DxfCode.BlockName, blockNames))
            If Not String.IsNullOrEmpty(layerNames) Then filter.Add(New TypedValue(DxfCode.LayerName, layerNames))
            Return selectAllFiltered(ed, filter, addMsg, "getSelectionSet_ByBlockNames",
                                     "Keine Blöcke gefunden (Block: '" & blockNames & "', Layer: '" & layerNames & "')")
        End Function

        ''' <summary>
        ''' Selects the model-space objects of DXF type objectType ("INSERT", "TEXT", "LWPOLYLINE",
        ''' "*" for all, or a comma list) on the layers layerNames (comma list of patterns with "*"
        ''' and "?"; an empty list does not filter). Returns Nothing when nothing is found. addMsg,
        ''' userSelect and userPrompt as in getSelectionSet_ByBlockNames.
        ''' </summary>
        Public Function getSelectionSet_ByObjectType(ByVal ed As Editor, ByVal objectType As String, ByVal layerNames As String,
                                                     Optional ByVal addMsg As Boolean = False, Optional ByVal userSelect As Boolean = False,
                                                     Optional ByVal userPrompt As String = "") As SelectionSet
            Dim filter As New List(Of TypedValue)
            If Not String.IsNullOrEmpty(objectType) Then filter.Add(New TypedValue(DxfCode.Start, objectType))
            If Not String.IsNullOrEmpty(layerNames) Then filter.Add(New TypedValue(DxfCode.LayerName, layerNames))
            Return selectAllFiltered(ed, filter, addMsg, "getSelectionSet_ByObjectType",
                                     "Keine Objekte gefunden (Typ: '" & objectType & "', Layer: '" & layerNames & "')")
        End Function

        ''' <summary>
        ''' Selects every model-space object on the layer layerName. Returns Nothing when nothing is
        ''' found; addMsg then adds a warning to the message list.
        ''' </summary>
        Public Function getSelectionSet(ByVal ed As Editor, ByVal layerName As String, ByVal addMsg As Boolean) As SelectionSet
            Dim filter As New List(Of TypedValue) From {New TypedValue(DxfCode.LayerName, layerName)}
            Return selectAllFiltered(ed, filter, addMsg, "getSelectionSet", "Keine Objekte auf Layer '" & layerName & "' gefunden")
        End Function

        ''' <summary>
        ''' Editor.SelectAll with the given filter values; Nothing unless the status is OK.
        ''' </summary>
        Private Function selectAllFiltered(ByVal ed As Editor, ByVal filter As List(Of TypedValue), ByVal addMsg As Boolean,
                                           ByVal funcName As String, ByVal notFoundMsg As String) As SelectionSet
            Dim res As PromptSelectionResult = ed.SelectAll(New SelectionFilter(filter.ToArray))
            If res.Status = PromptStatus.OK AndAlso res.Value IsNot Nothing AndAlso res.Value.Count > 0 Then
                Return res.Value
            End If
            If addMsg Then MessageAdd(notFoundMsg, SrcName & funcName, Nothing, MsgTypes.Warning)
            Return Nothing
        End Function

        ''' <summary>
        ''' Opens every object of the selection set through trAct in the given mode. Erased objects
        ''' are skipped. For Nothing an empty collection is returned, never Nothing.
        ''' </summary>
        Public Function SelectionSet_to_DBObjectCollection(ByVal poSSet As SelectionSet, ByVal trAct As Transaction, ByVal openMode As OpenMode) As DBObjectCollection
            Dim coll As New DBObjectCollection
            If poSSet Is Nothing Then Return coll
            For Each id As ObjectId In poSSet.GetObjectIds()
                If id.IsValid AndAlso Not id.IsErased Then
                    coll.Add(trAct.GetObject(id, openMode))
                End If
            Next
            Return coll
        End Function

        '============================================================================================================
        ' Database objects
        '============================================================================================================

        ''' <summary>
        ''' Model space of the given database (which may be an xref side database), opened through
        ''' TrAct in the mode openOpt.
        ''' </summary>
        Public Function getModelSpace(ByVal TrAct As Transaction, ByVal Database As Database, ByVal openOpt As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = CType(TrAct.GetObject(Database.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead), BlockTable)
            Return CType(TrAct.GetObject(bt(BlockTableRecord.ModelSpace), openOpt), BlockTableRecord)
        End Function

        ''' <summary>
        ''' Returns the id of the layer LayerName, creating it first when it does not exist. A new
        ''' layer gets the ACI colour colorIndex; the other layer properties are not set. An
        ''' existing layer keeps its settings.
        ''' </summary>
        Public Function createLayer(ByVal TrAct As Transaction, ByVal Database As Database, ByVal LayerName As String,
                                    Optional ByVal colorIndex As Integer = 7, Optional ByVal lineWeight As Integer = -1, Optional ByVal transparency As Integer = 0,
                                    Optional ByVal lineTypeName As String = "", Optional ByVal updateExisting As Boolean = False, Optional ByVal isPlottable As Boolean = True,
                                    Optional ByVal plotStyleIndex As Integer = 0) As ObjectId
            Dim lt As LayerTable = CType(TrAct.GetObject(Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead), LayerTable)
            If lt.Has(LayerName) Then Return lt(LayerName)

            Dim ltr As New LayerTableRecord
            ltr.Name = LayerName
            ltr.Color = Color.FromColorIndex(ColorMethod.ByAci, CShort(colorIndex))
            lt.UpgradeOpen()
            Dim id As ObjectId = lt.Add(ltr)
            TrAct.AddNewlyCreatedDBObject(ltr, True)
            Return id
        End Function

        ''' <summary>
        ''' The layer record layerName of db opened in the given mode, or Nothing when the layer does
        ''' not exist.
        ''' </summary>
        Public Function getLayerDef(ByVal trAct As Transaction, ByVal db As Database, ByVal layerName As String, ByVal openMode As OpenMode) As LayerTableRecord
            Dim lt As LayerTable = CType(trAct.GetObject(db.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead), LayerTable)
            If Not lt.Has(layerName) Then Return Nothing
            Return CType(trAct.GetObject(lt(layerName), openMode), LayerTableRecord)
        End Function

        ''' <summary>
        ''' Opens the object through trAct in the given mode.
        ''' </summary>
        Public Function getObjectByObjectID(ByVal trAct As Transaction, ByVal AcadObjID As ObjectId, ByVal openMode As OpenMode) As DBObject
            Return trAct.GetObject(AcadObjID, openMode)
        End Function

        ''' <summary>
        ''' The point a text stands at: its alignment point when it is justified, its position for
        ''' left/baseline text and for Align and Fit texts (whose position is the first point).
        ''' </summary>
        Public Function getTextPositionPoint(ByVal txt As DBText) As Point3d
            If (txt.HorizontalMode = TextHorizontalMode.TextLeft AndAlso txt.VerticalMode = TextVerticalMode.TextBase) OrElse
               txt.HorizontalMode = TextHorizontalMode.TextAlign OrElse txt.HorizontalMode = TextHorizontalMode.TextFit Then
                Return txt.Position
            End If
            Return txt.AlignmentPoint
        End Function

        ''' <summary>
        ''' Extents of the entity in minPt and maxPt. False (and the points unchanged) when the entity
        ''' has no extents.
        ''' </summary>
        Public Function getObjectExtents(ByVal ent As Entity, ByRef minPt As Point3d, ByRef maxPt As Point3d) As Boolean
            Dim ext As Extents3d
            Try
                ext = ent.GeometricExtents
            Catch ex As System.Exception
                Return False
            End Try
            minPt = ext.MinPoint
            maxPt = ext.MaxPoint
            Return True
        End Function

        '============================================================================================================
        ' Blocks and attributes
        '============================================================================================================

        ''' <summary>
        ''' Name of the block definition of bref, whatever effectiveName says.
        ''' </summary>
        Public Function getBlockName(ByVal trAct As Transaction, ByVal bref As BlockReference, Optional ByVal effectiveName As Boolean = True) As String
            Dim btr As BlockTableRecord = CType(trAct.GetObject(bref.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForRead), BlockTableRecord)
            Return btr.Name
        End Function

        ''' <summary>
        ''' Inserts a block reference into modelSpace at pnt with the given scale, rotation and layer,
        ''' with an attribute reference for each non-constant attribute definition of the block.
        ''' symbolDWG is a drawing file (its name without extension is the block name; the file is
        ''' read into a side database and inserted as a block definition) or the name of a block
        ''' already defined in the drawing or of a drawing in the plug-in's Symbols\RKV\OENorm_6241. With checkExisting an existing definition of that name is
        ''' used instead of reading the file. When the block can be found neither way: with MsgType
        ''' NotSet a FileNotFoundException is thrown, otherwise a message of type MsgType is added
        ''' and ObjectId.Null returned. Returns the id of the new block reference.
        ''' </summary>
        Public Function BlockRefInsert(ByVal TrAct As Transaction, ByVal modelSpace As BlockTableRecord, ByVal symbolDWG As String, ByVal pnt As Point3d,
                                       ByVal layerId As ObjectId, ByVal scale As Scale3d, ByVal dRotation As Double, ByVal checkExisting As Boolean,
                                       ByVal MsgType As MsgTypes) As ObjectId
            Dim db As Database = modelSpace.Database
            Dim bt As BlockTable = CType(TrAct.GetObject(db.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead), BlockTable)
            ' A bare name that the drawing does not define is read from the plug-in's symbol folder.
            Dim symbolFile As String = System.IO.Path.Combine(New System.IO.DirectoryInfo(My.Application.Info.DirectoryPath).Parent.Parent.FullName, "Symbols\RKV\OENorm_6241\" & symbolDWG & ".dwg")
            If Not System.IO.File.Exists(symbolDWG) AndAlso Not bt.Has(symbolDWG) AndAlso System.IO.File.Exists(symbolFile) Then symbolDWG = symbolFile
            Dim fileExists As Boolean = System.IO.File.Exists(symbolDWG)

            ' A bare block name is used as is; a file name gives its name without extension.
            Dim blockName As String = symbolDWG
            If fileExists OrElse Not bt.Has(blockName) Then blockName = System.IO.Path.GetFileNameWithoutExtension(symbolDWG)

            Dim btrId As ObjectId = ObjectId.Null
            If bt.Has(blockName) AndAlso (checkExisting OrElse Not fileExists) Then
                btrId = bt(blockName)
            ElseIf fileExists Then
                Using sideDb As New Database(False, True)
                    sideDb.ReadDwgFile(symbolDWG, System.IO.FileShare.Read, True, "")
                    btrId = db.Insert(blockName, sideDb, False)
                End Using
            Else
                Dim msg As String = "Symbol nicht gefunden (" & symbolDWG & ")"
                If MsgType = MsgTypes.NotSet Then Throw New System.IO.FileNotFoundException(msg, symbolDWG)
                MessageAdd(msg, SrcName & "BlockRefInsert", Nothing, MsgType)
                Return ObjectId.Null
            End If

            Dim bref As New BlockReference(pnt, btrId)
            bref.ScaleFactors = scale
            bref.Rotation = dRotation
            bref.LayerId = layerId
            Dim brefId As ObjectId = modelSpace.AppendEntity(bref)
            TrAct.AddNewlyCreatedDBObject(bref, True)

            ' The attribute references follow the definitions, in their order in the block.
            Dim btr As BlockTableRecord = CType(TrAct.GetObject(btrId, Teigha.DatabaseServices.OpenMode.ForRead), BlockTableRecord)
            If btr.HasAttributeDefinitions Then
                For Each entId As ObjectId In btr
                    Dim obj As DBObject = TrAct.GetObject(entId, Teigha.DatabaseServices.OpenMode.ForRead)
                    If TypeOf obj Is AttributeDefinition Then
                        Dim attDef As AttributeDefinition = CType(obj, AttributeDefinition)
                        If Not attDef.Constant Then
                            Dim attRef As New AttributeReference
                            attRef.SetAttributeFromBlock(attDef, bref.BlockTransform)
                            bref.AttributeCollection.AppendAttribute(attRef)
                            TrAct.AddNewlyCreatedDBObject(attRef, True)
                        End If
                    End If
                Next
            End If
            Return brefId
        End Function

        ''' <summary>
        ''' Text of the attribute tagName (case ignored) in att; "" when the tag is missing.
        ''' </summary>
        Public Function BlockRefGetAttValue(ByVal TrAct As Transaction, ByVal att As AttributeCollection, ByVal tagName As String) As String
            Dim attRef As AttributeReference = BlockRefGetAttRef(TrAct, att, tagName, Teigha.DatabaseServices.OpenMode.ForRead)
            If attRef Is Nothing Then Return ""
            Return attRef.TextString
        End Function

        ''' <summary>
        ''' Sets the text of the attribute aTag (case ignored) in att to aValue. Returns False when
        ''' the tag is missing. The attribute's alignment and display are left as they are, whatever
        ''' adjustAlignment and regen say.
        ''' </summary>
        Public Function BlockRefSetAttValue(ByVal TrAct As Transaction, ByVal att As AttributeCollection, ByVal aTag As String, ByVal aValue As String,
                                            Optional ByVal adjustAlignment As Boolean = True, Optional ByVal regen As Boolean = True) As Boolean
            Dim attRef As AttributeReference = BlockRefGetAttRef(TrAct, att, aTag, Teigha.DatabaseServices.OpenMode.ForWrite)
            If attRef Is Nothing Then Return False
            attRef.TextString = If(aValue, "")
            Return True
        End Function

        ''' <summary>
        ''' The attribute reference tagName (case ignored) of att, opened through TrAct in the given
        ''' mode; Nothing when the tag is missing.
        ''' </summary>
        Public Function BlockRefGetAttRef(ByVal TrAct As Transaction, ByVal att As AttributeCollection, ByVal tagName As String,
                                          Optional ByVal openMode As OpenMode = Teigha.DatabaseServices.OpenMode.ForRead) As AttributeReference
            For Each attId As ObjectId In att
                If attId.IsValid AndAlso Not attId.IsErased Then
                    Dim attRef As AttributeReference = TryCast(TrAct.GetObject(attId, openMode), AttributeReference)
                    If attRef IsNot Nothing AndAlso String.Equals(attRef.Tag, tagName, StringComparison.OrdinalIgnoreCase) Then Return attRef
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The attribute reference tagName of the block reference blockRefId; Nothing when the tag is
        ''' missing or the object is not a block reference.
        ''' </summary>
        Public Function BlockRefGetAttRef(ByVal TrAct As Transaction, ByVal blockRefId As ObjectId, ByVal tagName As String, ByVal openMode As OpenMode) As AttributeReference
            Dim bref As BlockReference = TryCast(TrAct.GetObject(blockRefId, Teigha.DatabaseServices.OpenMode.ForRead), BlockReference)
            If bref Is Nothing Then Return Nothing
            Return BlockRefGetAttRef(TrAct, bref.AttributeCollection, tagName, openMode)
        End Function

        '============================================================================================================
        ' Interaction and documents
        '============================================================================================================

        ''' <summary>
        ''' Lets the user pick one object whose class name (e.g. "AcDbBlockReference", case ignored)
        ''' is dxfClassName and opens it through trAct. A pick of another class or an unknown object
        ''' is answered with a note and asked again, as the callers ask (askAgain). Nothing on an empty
        ''' answer or cancel.
        ''' </summary>
        Public Function selectSingle_byGeomName(ByVal trAct As Transaction, ByVal doc As Document, ByVal prompt As String, ByVal dxfClassName As String,
                                                ByVal openMode As OpenMode, ByVal askAgain As Boolean) As DBObject
            Do
                Dim res As PromptEntityResult = doc.Editor.GetEntity(prompt)
                Select Case res.Status
                    Case PromptStatus.OK
                        If String.Equals(res.ObjectId.ObjectClass.Name, dxfClassName, StringComparison.OrdinalIgnoreCase) Then
                            Return trAct.GetObject(res.ObjectId, openMode)
                        End If
                        doc.Editor.WriteMessage(vbLf & "Falscher Objekttyp, erwartet: " & dxfClassName)
                    Case PromptStatus.Error
                        doc.Editor.WriteMessage(vbLf & "Kein Objekt gefunden")
                    Case Else
                        Return Nothing
                End Select
            Loop
        End Function

        ''' <summary>
        ''' File name of the document's drawing (without folder, with extension).
        ''' </summary>
        Public Function getAcadDocFileName(ByVal doc As Document) As String
            Return System.IO.Path.GetFileName(doc.Name)
        End Function

    End Module

End Namespace
