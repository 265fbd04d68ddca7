Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports System.Text.RegularExpressions

Namespace RKV
''' <summary>
''' The RKV domain types: settings, configured add functions and trades, the select filter and the
''' result objects made from drawing entities. As a Module its nested types are visible
''' unqualified in namespace TORTERIO.RKV.
''' </summary>
Public Module RKVBase

    ''' <summary>
    ''' Data table names: 0 points, 1 lines, 2 areas, 3 unused, 4 drawing references, 5 geometry.
    ''' It is plain data, not constants, so a schema prefix can be put in front before first use.
    ''' </summary>
    Public RKVDataTableNames As String() = {"T_ITEMS_POINT", "T_ITEMS_LINE", "T_ITEMS_AREA", "", "T_ITEMS_DRAWING_REF", "T_ITEMS_GEOM"}

    '==============================================================================================
    ''' <summary>
    ''' Settings of an import or add-function run. A new instance holds working defaults.
    ''' </summary>
    Public Class RKVSettings
        ''' <summary>Geometric tolerance in drawing units.</summary>
        Public RKVImport_Tolerance As Double = 0.01
        ''' <summary>Xref drawings changed by an add function are saved in their original version.</summary>
        Public RKVImport_SaveXrefs As Boolean = False
        ''' <summary>Step at which arcs, circles and bulges are split into points.</summary>
        Public RKVImport_Hatch2OutlineSegDist As Double = 0.1
        ''' <summary>Number of rays cast by the inside tests.</summary>
        Public RKVImport_RayNumberOfPasses As Integer = 5
        ''' <summary>Number of rays that may hit a vertex (undecided) before the inside test gives False.</summary>
        Public RKVImport_RayNumberOfAllowedFails As Integer = 1
        ''' <summary>Errors of objects from xrefs get no error mark.</summary>
        Public RKVImport_IgnoreXRefErrors As Boolean = False
        ''' <summary>Allowed deviation of the net room area from the stored value, in percent.</summary>
        Public RKVAddFunc_RoomAreaDiffPercent As Double = 2
        ''' <summary>Layer and ACI colour of label error marks.</summary>
        Public RKVErrObjLayer_Label As String = "RKV_FEHLER_LABEL"
        Public RKVErrObjLayerColor_Label As Short = 1
        ''' <summary>Layer and ACI colour of area error marks.</summary>
        Public RKVErrObjLayer_Area As String = "RKV_FEHLER_FLAECHE"
        Public RKVErrObjLayerColor_Area As Short = 1
        ''' <summary>Xref content is read for the view or stored in the database.</summary>
        Public RKVConfig_Xref2RkvView As Boolean = False
        Public RKVConfig_Xref2DB As Boolean = False
        ''' <summary>Rows are also written to the geometry table (RKVDataTableNames(5)).</summary>
        Public RKVConfig_WriteGeometrytable As Boolean = False
        ''' <summary>Base angle, in the target unit, subtracted from stored rotations.</summary>
        Public RKVConfig_AngleBase As Double = 0
        ''' <summary>Unit of stored rotations: 0 radians, 1 degrees, 2 grads.</summary>
        Public RKVConfig_AngleUnits As Integer = 1
        ''' <summary>Stored rotations turn counter-clockwise as in the CAD; False negates them.</summary>
        Public RKVConfig_AngleDirAsAcad As Boolean = True
        ''' <summary>Regen and save after handling a drawing that stays open.</summary>
        Public RKVConfig_AutoRegen As Boolean = False
        Public RKVConfig_AutoSave As Boolean = False
    End Class

    '==============================================================================================
    ''' <summary>
    ''' One configured add function. RKVConfigDb.getAddFuncItems makes the instances.
    ''' </summary>
    Public Class RKVAddFuncItem
        ''' <summary>The item that is running now.</summary>
        Public Shared SelectedItem As RKVAddFuncItem = Nothing

        Public FuncID As Integer = 0
        Public ConfigID As Integer = 0
        Public FuncBez As String = ""
        ''' <summary>Base and destination trade IDs; 0 means none.</summary>
        Public GewerkBaseID As Integer = 0
        Public GewerkDestID As Integer = 0
        ''' <summary>Dispatch key of the function.</summary>
        Public FuncInternal As String = ""
        ''' <summary>The function's parameter (attribute tag, "source;target", layer filter ...).</summary>
        Public FuncReplaceAtt As String = ""
        Public Destinationblock As String = ""
        Public Destinationlayer As String = ""

        Public Overrides Function ToString() As String
            Return FuncID.ToString & " " & FuncBez & " (" & FuncInternal & ")"
        End Function
    End Class

    '==============================================================================================
    ''' <summary>
    ''' One trade (Gewerk) of a configuration. RKVConfigDb.getGewerkItems makes the instances.
    ''' </summary>
    Public Class RKVGewerkItem
        Public GewerkID As Integer = 0
        Public CfgID As Integer = 0
        Public GewerkUntergruppe As String = ""
        ''' <summary>Kind of trade; labels are matched to lines only for 2.</summary>
        Public GewerkType As Integer = 0
        Public GewerkTypeIsRoom As Boolean = False
        ''' <summary>Entities of a wrong type become error objects instead of being dropped.</summary>
        Public CheckGeometryType As Boolean = False
        ''' <summary>Layer of the created result geometry.</summary>
        Public RKVResultLayerName As String = ""
        ''' <summary>';'-separated Like patterns, matched case-insensitively.</summary>
        Public ImportGeomLayerNames As String = ""
        Public ImportLabelLayerNames As String = ""
        ''' <summary>A missing ID is an error only when this is set.</summary>
        Public ImportIDVar As String = ""
        ''' <summary>
        ''' Select-filter values: geometry type (1 point, 2 line, 3 area), geometry object name
        ''' ("ARCH_SPACE", "FDO" ...), label kind, and the ID and HID attribute names ("@@name" looks
        ''' the ID up in the database).
        ''' </summary>
        Public GeomType As Integer = 3
        Public GeomObjectName As String = ""
        Public LabelObjectName As String = ""
        Public IDVar As String = ""
        Public IDVar_HID As String = ""
        ''' <summary>Hyperlink put on error hatches of this trade.</summary>
        Public ErrHyperlink As String = ""

        ''' <summary>
        ''' The first item with this trade ID, or Nothing.
        ''' </summary>
        Public Shared Function getGewerkItem(items As List(Of RKVGewerkItem), gewerkId As Integer) As RKVGewerkItem
            If items Is Nothing Then Return Nothing
            For Each item As RKVGewerkItem In items
                If item IsNot Nothing AndAlso item.GewerkID = gewerkId Then Return item
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Hyperlink text for error hatches: the trade's configured ErrHyperlink, "" when none.
        ''' </summary>
        Public Function getErrHypLnkStr() As String
            Return If(ErrHyperlink, "")
        End Function
    End Class

    '==============================================================================================
    ''' <summary>
    ''' A rule for attribute values. Block, layer and attribute names are Like patterns (empty means
    ''' any, compared in upper case); ValuePattern is a regular expression the whole value must match.
    ''' </summary>
    Public Class RKVCheckAttValueItem
        Public BlockName As String = ""
        Public LayerName As String = ""
        Public AttName As String = ""
        Public ValuePattern As String = ""

        ''' <summary>
        ''' The rules for this block, layer and attribute name; Nothing when there are no rules.
        ''' </summary>
        Public Shared Function searchMatchingItems(items As List(Of RKVCheckAttValueItem), blockName As String, layerName As String, attName As String) As List(Of RKVCheckAttValueItem)
            If items Is Nothing Then Return Nothing
            Dim result As New List(Of RKVCheckAttValueItem)
            For Each item As RKVCheckAttValueItem In items
                If item IsNot Nothing AndAlso likeOrEmpty(blockName, item.BlockName) AndAlso
                    likeOrEmpty(layerName, item.LayerName) AndAlso likeOrEmpty(attName, item.AttName) Then
                    result.Add(item)
                End If
            Next
            Return result
        End Function

        Private Shared Function likeOrEmpty(value As String, pattern As String) As Boolean
            If pattern Is Nothing OrElse pattern.Trim.Length = 0 Then Return True
            Return If(value, "").ToUpper Like pattern.Trim.ToUpper
        End Function

        ''' <summary>
        ''' True when the value is allowed. Otherwise errString receives the error text.
        ''' </summary>
        Public Function isMatching(value As String, ByRef errString As String) As Boolean
            If Regex.IsMatch(If(value, ""), "^(?:" & If(ValuePattern, "") & ")$") Then Return True
            errString = "Attributwert '" & value & "' für '" & AttName & "' nicht zulässig"
            Return False
        End Function
    End Class

    '==============================================================================================
    ''' <summary>
    ''' Sorts result objects by size, larger areas first, so a label inside several areas ends on the
    ''' smallest area that holds it (it is assigned to each area in turn). Other objects count as 0.
    ''' </summary>
    Public Class RkvObjectSizeComparer
        Implements IComparer(Of RKVResultObj)

        Public Function Compare(x As RKVResultObj, y As RKVResultObj) As Integer Implements IComparer(Of RKVResultObj).Compare
            Return sizeOf(y).CompareTo(sizeOf(x))
        End Function

        Private Shared Function sizeOf(o As RKVResultObj) As Double
            If TypeOf o Is RKVResultArea Then Return CType(o, RKVResultArea).Area
            Return 0
        End Function
    End Class

    '==============================================================================================
    ''' <summary>
    ''' One attribute of a point or label: the original tag, the translated name and the value.
    ''' </summary>
    Public Class RKVResultAttItem
        Public ReadOnly Property pNameOrig As String
        Public ReadOnly Property pNameTranslated As String
        Public ReadOnly Property pValue As String

        Public Sub New(nameOrig As String, nameTranslated As String, value As String)
            pNameOrig = If(nameOrig, "")
            pNameTranslated = If(nameTranslated, "")
            pValue = If(value, "")
        End Sub
    End Class

    '==============================================================================================
    ''' <summary>
    ''' Builds from a trade the filter that finds its geometry and label entities.
    ''' </summary>
    Public Class RKVSelectFilter
        Private ReadOnly pGewerkItem As RKVGewerkItem
        ''' <summary>1 point/block, 2 line, 3 area .</summary>
        Public ReadOnly pGeomType As Integer
        Public ReadOnly pGeomObjectName As String
        ''' <summary>Label kind in upper case: BLOCK-ATTRIBUTNAME, ARCH_BLOCK, BLOCKNAME, DBTEXT, TEXTINHALT.</summary>
        Public ReadOnly pLabelObjectName As String
        Public ReadOnly pIDVar As String
        Public ReadOnly pIDVar_HID As String

        Public Sub New(GewerkItem As RKVGewerkItem)
            pGewerkItem = GewerkItem
            pGeomType = GewerkItem.GeomType
            pGeomObjectName = If(GewerkItem.GeomObjectName, "").Trim
            pLabelObjectName = If(GewerkItem.LabelObjectName, "").Trim.ToUpper
            pIDVar = If(GewerkItem.IDVar, "").Trim
            pIDVar_HID = If(GewerkItem.IDVar_HID, "").Trim
        End Sub

        ''' <summary>
        ''' Model-space entities on the trade's geometry layers whose kind can be geometry of the
        ''' trade's type (blocks, texts and points; curves; curves and hatches). Nothing when none.
        ''' Entities of a fitting kind that still cannot be one become error objects in createRkvObj.
        ''' </summary>
        Public Function getOrigGeomObjects(acaddoc As Document) As ObjectId()
            Return collectIds(acaddoc, pGewerkItem.ImportGeomLayerNames, False)
        End Function

        ''' <summary>
        ''' Model-space block references and texts on the trade's label layers. Nothing when none.
        ''' </summary>
        Public Function getOrigLabelObjects(acaddoc As Document) As ObjectId()
            Return collectIds(acaddoc, pGewerkItem.ImportLabelLayerNames, True)
        End Function

        Private Function collectIds(acaddoc As Document, layers As String, labels As Boolean) As ObjectId()
            If acaddoc Is Nothing OrElse layers Is Nothing OrElse layers.Trim.Length = 0 Then Return Nothing
            Dim db As Database = acaddoc.Database
            Dim ids As New List(Of ObjectId)
            ' The caller's open transaction is used when there is one; otherwise a short one.
            Dim tr As Transaction = db.TransactionManager.TopTransaction
            Dim ownTr As Boolean = (tr Is Nothing)
            If ownTr Then tr = db.TransactionManager.StartTransaction()
            Try
                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead)
                Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), Teigha.DatabaseServices.OpenMode.ForRead)
                For Each id As ObjectId In ms
                    Dim ent As Entity = TryCast(tr.GetObject(id, Teigha.DatabaseServices.OpenMode.ForRead), Entity)
                    If ent IsNot Nothing AndAlso Not ent.IsErased AndAlso layerInList(layers, ent.Layer) AndAlso kindFits(ent, labels) Then
                        ids.Add(id)
                    End If
                Next
                If ownTr Then tr.Commit()
            Finally
                If ownTr Then tr.Dispose()
            End Try
            If ids.Count = 0 Then Return Nothing
            Return ids.ToArray
        End Function

        Private Function kindFits(ent As Entity, labels As Boolean) As Boolean
            If labels Then Return TypeOf ent Is BlockReference OrElse TypeOf ent Is DBText
            Select Case pGeomType
                Case 1
                    Return TypeOf ent Is BlockReference OrElse TypeOf ent Is DBText OrElse TypeOf ent Is DBPoint
                Case 2
                    Return TypeOf ent Is Curve
                Case 3
                    Return TypeOf ent Is Curve OrElse TypeOf ent Is Hatch
            End Select
            Return False
        End Function

        ''' <summary>
        ''' True when the layer matches an entry of the ';'-separated Like pattern list, in upper case.
        ''' </summary>
        Friend Shared Function layerInList(layers As String, layerName As String) As Boolean
            For Each pattern As String In layers.Split(";"c)
                If pattern.Trim.Length > 0 AndAlso If(layerName, "").ToUpper Like pattern.Trim.ToUpper Then Return True
            Next
            Return False
        End Function
    End Class

    '==============================================================================================
    ''' <summary>
    ''' Base of all result objects, with the shared helpers. Geometry (outline points, area, length,
    ''' position) is taken when the object is made, in host coordinates: xref entities are moved
    ''' into the host while they are converted, and are moved back afterwards. Names, attributes and
    ''' colours are read from the source entity through the transaction the caller passes.
    ''' </summary>
    Public MustInherit Class RKVResultObj
        Private pIdValue As String = ""
        Private pIdValueHID As String = ""
        Private pIdDoubled As Boolean = False
        ''' <summary>Outline or line points in host coordinates (empty for points and labels).</summary>
        Friend pGeomPnts As New List(Of Point3d)

        ''' <summary>Key 1 of the xref connection (the xref file path); "" for host objects.</summary>
        Public XRefDwgName As String = ""
        ''' <summary>Key 2 of the xref connection (the insert handle or a composite "1234_5678").</summary>
        Public XRefHandle As String = ""
        ''' <summary>Layouts that show the object, each with its rating; a caller fills it. May be Nothing.</summary>
        Public Layouts As Dictionary(Of String, TORTERIOLayoutBewert) = Nothing

        Protected Sub New(origEntID As ObjectId, rkvEntID As ObjectId, GewerkID As Integer, ConfigID As Integer, docName As String, inModelSpace As Boolean, XRefMatrix As Matrix3d)
            pOrigEntID = origEntID
            pRkvEntID = rkvEntID
            pGewerkID = GewerkID
            pConfigID = ConfigID
            pAcadDocName = System.IO.Path.GetFileName(If(docName, ""))
            pOrigEntInModelSpace = inModelSpace
        End Sub

        '------------------------------------------------------------------------------------------
        ' Identity
        '------------------------------------------------------------------------------------------
        ''' <summary>The source entity (block, text, polyline, hatch ...).</summary>
        Public ReadOnly Property pOrigEntID As ObjectId
        ''' <summary>The created result entity; for points and labels the source entity itself.</summary>
        Public Property pRkvEntID As ObjectId
        ''' <summary>True when the source entity is owned directly by the host model space.</summary>
        Public ReadOnly Property pOrigEntInModelSpace As Boolean
        Public ReadOnly Property pIsFromXRef As Boolean
            Get
                Return XRefDwgName IsNot Nothing AndAlso XRefDwgName.Length > 0
            End Get
        End Property
        ''' <summary>Handle of the source entity in the same form as Hex(Handle.Value).</summary>
        Public ReadOnly Property AcadHandle As String
            Get
                Return Hex(pOrigEntID.Handle.Value)
            End Get
        End Property
        Public ReadOnly Property pGewerkID As Integer
        Public ReadOnly Property GewerkID As Integer
            Get
                Return pGewerkID
            End Get
        End Property
        Public ReadOnly Property pConfigID As Integer
        Public ReadOnly Property ConfigID As Integer
            Get
                Return pConfigID
            End Get
        End Property
        ''' <summary>The host drawing's file name.</summary>
        Public ReadOnly Property pAcadDocName As String
        ''' <summary>METADATA column: the xref drawing the object comes from, "" for host objects.</summary>
        Public ReadOnly Property Metadata As String
            Get
                Return If(XRefDwgName, "")
            End Get
        End Property
        ''' <summary>OBJTYPE column, the same letters as GEOM_TYPE: P point, L line, A area (E error).</summary>
        Public MustOverride ReadOnly Property Type As String

        '------------------------------------------------------------------------------------------
        ' ID and errors
        '------------------------------------------------------------------------------------------
        ''' <summary>The ID value; never Nothing (Nothing is stored as "").</summary>
        Public Property pIDResultValue As String
            Get
                Return pIdValue
            End Get
            Set(value As String)
                pIdValue = If(value, "")
            End Set
        End Property
        Public Property pIDResultValue_HID As String
            Get
                Return pIdValueHID
            End Get
            Set(value As String)
                pIdValueHID = If(value, "")
            End Set
        End Property
        Public ReadOnly Property IDValue As String
            Get
                Return pIdValue
            End Get
        End Property
        Public ReadOnly Property IDValue_HID As String
            Get
                Return pIdValueHID
            End Get
        End Property
        ''' <summary>A valid ID: not empty and not doubled (see getDoubleIDs).</summary>
        Public ReadOnly Property IDisOK As Boolean
            Get
                Return pIdValue.Trim.Length > 0 AndAlso Not pIdDoubled
            End Get
        End Property
        ''' <summary>Set by getDoubleIDs.</summary>
        Public ReadOnly Property IDisDoubled As Boolean
            Get
                Return pIdDoubled
            End Get
        End Property

        ''' <summary>
        ''' Marks the object as doubled when another object of the list has the same non-empty ID,
        ''' only among objects of the same trade (sameGewerk) and of the same class (sameType) when
        ''' asked. Error objects are not compared. Returns IDisDoubled.
        ''' </summary>
        Public Function getDoubleIDs(objs As List(Of RKVResultObj), sameGewerk As Boolean, sameType As Boolean) As Boolean
            pIdDoubled = False
            Dim myId As String = pIdValue.Trim
            If myId.Length > 0 AndAlso Not TypeOf Me Is RKVResultErrorObj Then
                For Each o As RKVResultObj In objs
                    If o IsNot Me AndAlso Not TypeOf o Is RKVResultErrorObj AndAlso
                        o.pIDResultValue.Trim = myId AndAlso
                        (Not sameGewerk OrElse o.pGewerkID = pGewerkID) AndAlso
                        (Not sameType OrElse o.GetType.Equals(Me.GetType)) Then
                        pIdDoubled = True
                        Exit For
                    End If
                Next
            End If
            Return pIdDoubled
        End Function

        ''' <summary>The error text; several errors are joined with "; ".</summary>
        Public Property pErrString As String = ""

        Public Sub addErrString(msg As String)
            If msg Is Nothing OrElse msg.Length = 0 Then Return
            If pErrString.Length > 0 Then
                pErrString &= "; " & msg
            Else
                pErrString = msg
            End If
        End Sub

        Public ReadOnly Property hasErrors As Boolean
            Get
                Return pErrString.Length > 0 OrElse TypeOf Me Is RKVResultErrorObj
            End Get
        End Property

        '------------------------------------------------------------------------------------------
        ' Read from the source entity
        '------------------------------------------------------------------------------------------
        Protected Function openOrig(trAct As Transaction, mode As Teigha.DatabaseServices.OpenMode) As DBObject
            If trAct Is Nothing OrElse Not pOrigEntID.IsValid OrElse pOrigEntID.IsErased Then Return Nothing
            Return trAct.GetObject(pOrigEntID, mode)
        End Function

        ''' <summary>The result polyline of an area or line, or Nothing when there is none.</summary>
        Public Function getRkvPoly(trAct As Transaction, openMode As Teigha.DatabaseServices.OpenMode) As Polyline
            If trAct Is Nothing OrElse Not pRkvEntID.IsValid OrElse pRkvEntID.IsErased Then Return Nothing
            Return TryCast(trAct.GetObject(pRkvEntID, openMode), Polyline)
        End Function

        ''' <summary>Layer of the source entity, "" when it cannot be read.</summary>
        Public Function getLayerName(trAct As Transaction) As String
            Dim ent As Entity = TryCast(openOrig(trAct, Teigha.DatabaseServices.OpenMode.ForRead), Entity)
            If ent Is Nothing Then Return ""
            Return If(ent.Layer, "")
        End Function

        ''' <summary>
        ''' The source entity's colour as ARGB; ByLayer takes the layer's colour.
        ''' </summary>
        Public Function GetColor(trAct As Transaction, doc As Document) As Integer
            Dim ent As Entity = TryCast(openOrig(trAct, Teigha.DatabaseServices.OpenMode.ForRead), Entity)
            If ent Is Nothing Then Return System.Drawing.Color.White.ToArgb
            If ent.ColorIndex = 256 Then
                Dim ltr As LayerTableRecord = TryCast(trAct.GetObject(ent.LayerId, Teigha.DatabaseServices.OpenMode.ForRead), LayerTableRecord)
                If ltr IsNot Nothing Then Return ltr.Color.ColorValue.ToArgb
            End If
            Return ent.Color.ColorValue.ToArgb
        End Function

        ''' <summary>
        ''' The ATTRIBUTES string: "NAME:value\n" per attribute ("\n" as two characters, as after
        ''' UfLinieLaenge in saveGeomToDB). "" for objects without attributes.
        ''' </summary>
        Public Overridable Function getAttributesSqlStr(trAct As Transaction, Optional AttTransColl As Collection = Nothing) As String
            Return ""
        End Function

        ''' <summary>
        ''' Extents in host coordinates: of the outline or line points, or the point itself for a
        ''' point (isPoint) or an object without points.
        ''' </summary>
        Public Function getExtents(trAct As Transaction, isPoint As Boolean) As Extents3d
            Dim p As Point3d = If(isPoint OrElse pGeomPnts.Count = 0, refPoint(), pGeomPnts(0))
            Dim ext As New Extents3d(p, p)
            If isPoint Then Return ext
            For Each q As Point3d In pGeomPnts
                ext.AddPoint(q)
            Next
            Return ext
        End Function

        ''' <summary>The point used for extents when there are no outline points.</summary>
        Protected Overridable Function refPoint() As Point3d
            Return Point3d.Origin
        End Function

        ''' <summary>
        ''' Outline (area, without repeating the first point) or line points, with arcs already split
        ''' at the segment distance given when the object was made.
        ''' </summary>
        Public Function getSegmentedVertizes(trAct As Transaction, segDist As Double) As Point3dCollection
            Dim coll As New Point3dCollection()
            For Each p As Point3d In pGeomPnts
                coll.Add(p)
            Next
            Return coll
        End Function

        ''' <summary>
        ''' Is the point inside this object (tolerance as for the inside tests)? Only areas have an
        ''' inside; every other object gives False.
        ''' </summary>
        Public Overridable Function isInsidePolygon(pnt As Point3d, tol As Double) As Boolean
            Return False
        End Function

        '------------------------------------------------------------------------------------------
        ' Shared helpers
        '------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Translated name of an attribute tag: the collection's value under the upper-case tag, or
        ''' the tag itself.
        ''' </summary>
        Friend Shared Function translateAttName(tag As String, AttTransColl As Collection) As String
            tag = If(tag, "")
            If AttTransColl IsNot Nothing AndAlso tag.Length > 0 AndAlso AttTransColl.Contains(tag.ToUpper) Then
                Return CStr(AttTransColl(tag.ToUpper))
            End If
            Return tag
        End Function

        ''' <summary>
        ''' Value of the block's attribute whose translated name is attName (case-insensitive).
        ''' Nothing when there is no such attribute.
        ''' </summary>
        Public Shared Function getTranslatedAttValue(trAct As Transaction, blkRef As BlockReference, attName As String, AttTransColl As Collection) As String
            If blkRef Is Nothing OrElse attName Is Nothing OrElse attName.Trim.Length = 0 OrElse blkRef.AttributeCollection Is Nothing Then Return Nothing
            For Each attId As ObjectId In blkRef.AttributeCollection
                Dim att As AttributeReference = TryCast(trAct.GetObject(attId, Teigha.DatabaseServices.OpenMode.ForRead), AttributeReference)
                If att IsNot Nothing AndAlso String.Equals(translateAttName(att.Tag, AttTransColl), attName.Trim, StringComparison.OrdinalIgnoreCase) Then
                    Return If(att.TextString, "")
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Is the point inside the area? A point within tol of the outline counts as inside.
        ''' Otherwise rayPasses rays in different directions count outline crossings; a ray through a
        ''' vertex is undecided (a fail). More than rayAllowedFails fails, or no decided ray, give
        ''' False; else the majority of the decided rays wins. segDist is unused: the outline was
        ''' split when the area was made.
        ''' </summary>
        Public Shared Function isInsidePolygon(area As RKVResultArea, pnt As Point3d, tol As Double, segDist As Double, rayPasses As Integer, rayAllowedFails As Integer) As Boolean
            Return pointInPoly(area.pOutline, pnt, tol, rayPasses, rayAllowedFails)
        End Function

        ''' <summary>
        ''' The same test against a polyline; its arcs are split at segDist.
        ''' </summary>
        Public Shared Function isInsidePolygon(poly As Polyline, pnt As Point3d, tol As Double, segDist As Double, rayPasses As Integer, rayAllowedFails As Integer) As Boolean
            If poly Is Nothing Then Return False
            Return pointInPoly(polylinePoints(poly, segDist, True), pnt, tol, rayPasses, rayAllowedFails)
        End Function

        ''' <summary>
        ''' Is the point on the line, within tol of it?
        ''' </summary>
        Public Shared Function isonLine(line As RKVResultLine, pnt As Point3d, tol As Double, segDist As Double, rayPasses As Integer, rayAllowedFails As Integer) As Boolean
            Return distToPath(to2d(line.pGeomPnts), False, pnt.X, pnt.Y) <= tol
        End Function

        ''' <summary>
        ''' Makes the result objects for one entity, with their result polyline on resLayerID
        ''' appended to ModSp through TrAct: an area per closed polyline, circle or outer hatch loop
        ''' (3); a line from a polyline, line or arc (2); a point from a block, text or point (1, no
        ''' new geometry). Arcs are split at segDist. An entity that cannot be one gives a single
        ''' RKVResultErrorObj with its text. Never Nothing.
        ''' </summary>
        Public Shared Function createRkvObj(TrAct As Transaction, ModSp As BlockTableRecord, tent As Entity, selfilter As RKVSelectFilter,
                                            resLayerID As ObjectId, GewerkID As Integer, ConfigID As Integer, segDist As Double, tTol As Double,
                                            docName As String, AttTransColl As Collection, XRefMatrix As Matrix3d) As List(Of RKVResultObj)
            Dim result As New List(Of RKVResultObj)
            Dim inMs As Boolean = ModSp IsNot Nothing AndAlso tent.OwnerId = ModSp.ObjectId
            Dim handleStr As String = " (Handle: &h" & Hex(tent.Handle.Value) & ")"
            Dim errText As String = ""
            Try
                Select Case selfilter.pGeomType
                    Case 3
                        Dim loops As New List(Of AreaOutline)
                        errText = areaOutlines(tent, segDist, tTol, loops)
                        For Each lp As AreaOutline In loops
                            Dim a As New RKVResultArea(tent.ObjectId, ObjectId.Null, GewerkID, ConfigID, docName, inMs, XRefMatrix)
                            a.setOutline(lp.Pnts, lp.Z, lp.Area, lp.Length)
                            a.pRkvEntID = appendResultPoly(TrAct, ModSp, lp.Pnts, True, resLayerID)
                            result.Add(a)
                        Next
                    Case 2
                        Dim z As Double = 0
                        Dim pts As List(Of Point2d) = linePoints(tent, segDist, z)
                        If pts IsNot Nothing AndAlso pts.Count >= 2 Then
                            Dim l As New RKVResultLine(tent.ObjectId, ObjectId.Null, GewerkID, ConfigID, docName, inMs, XRefMatrix)
                            l.pGeomPnts = to3d(pts, z)
                            l.pRkvEntID = appendResultPoly(TrAct, ModSp, pts, False, resLayerID)
                            result.Add(l)
                        ElseIf pts IsNot Nothing Then
                            errText = "Linie ohne Länge"
                        End If
                    Case 1
                        Dim p As New RKVResultPoint(tent.ObjectId, tent.ObjectId, GewerkID, ConfigID, docName, inMs, XRefMatrix)
                        If TypeOf tent Is BlockReference Then
                            Dim bref As BlockReference = tent
                            p.Pnt = bref.Position
                            p.pRotation = bref.Rotation
                            p.pScale = bref.ScaleFactors
                            p.getAttributes(TrAct, AttTransColl)
                            result.Add(p)
                        ElseIf TypeOf tent Is DBText AndAlso Not TypeOf tent Is AttributeDefinition Then
                            Dim txt As DBText = tent
                            p.Pnt = getTextPositionPoint(txt)
                            p.pRotation = txt.Rotation
                            result.Add(p)
                        ElseIf TypeOf tent Is DBPoint Then
                            p.Pnt = CType(tent, DBPoint).Position
                            result.Add(p)
                        End If
                    Case Else
                        errText = "Unbekannter Geometrietyp " & selfilter.pGeomType.ToString & " im Gewerk"
                End Select
            Catch ex As Exception
                result.Clear()
                errText = "Fehler bei Geometrieableitung: " & ex.Message
            End Try
            If result.Count = 0 Then
                Dim eo As New RKVResultErrorObj(tent.ObjectId, GewerkID, ConfigID, docName, inMs, XRefMatrix)
                If errText.Length = 0 Then
                    errText = "Undefinierter AutoCAD-Geometrietyp '" & tent.GetType.ToString & "' für Objekttyp '" & selfilter.pGeomObjectName & "'"
                End If
                eo.pErrString = errText & handleStr
                result.Add(eo)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Writes EED under the app name "RKV" (registered by registerEedAppNames): the ID value and
        ''' the label entity's handle.
        ''' </summary>
        Public Shared Sub setEedValues(trAct As Transaction, entId As ObjectId, labelEntId As ObjectId, idValue As String)
            If Not entId.IsValid Then Return
            Dim ent As DBObject = trAct.GetObject(entId, Teigha.DatabaseServices.OpenMode.ForWrite)
            Dim rb As New ResultBuffer(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "RKV"),
                                       New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), If(idValue, "")))
            If labelEntId.IsValid Then
                rb.Add(New TypedValue(CInt(DxfCode.ExtendedDataHandle), Hex(labelEntId.Handle.Value)))
            End If
            ent.XData = rb
        End Sub

        ''' <summary>
        ''' Puts the hyperlink on the entity, replacing its hyperlinks.
        ''' </summary>
        Public Shared Sub setHyperlink(trAct As Transaction, entId As ObjectId, hyperlink As String)
            If Not entId.IsValid Then Return
            Dim ent As Entity = TryCast(trAct.GetObject(entId, Teigha.DatabaseServices.OpenMode.ForWrite), Entity)
            If ent IsNot Nothing Then setHyperlink(ent, hyperlink)
        End Sub

        ''' <summary>
        ''' Puts the hyperlink (name and description) on an entity, which need not be in the
        ''' database yet; its earlier hyperlinks are replaced. An empty text changes nothing.
        ''' </summary>
        Public Shared Sub setHyperlink(ent As Entity, hyperlink As String)
            If ent Is Nothing OrElse hyperlink Is Nothing OrElse hyperlink.Trim.Length = 0 Then Return
            Dim hl As New HyperLink()
            hl.Name = hyperlink
            hl.Description = hyperlink
            ent.Hyperlinks.Clear()
            ent.Hyperlinks.Add(hl)
        End Sub

        '------------------------------------------------------------------------------------------
        ' Geometry helpers
        '------------------------------------------------------------------------------------------
        Friend Class AreaOutline
            Public Pnts As List(Of Point2d)
            Public Z As Double
            Public Area As Double
            Public Length As Double
        End Class

        ''' <summary>
        ''' Outlines of an area entity. Returns an error text ("" when fine).
        ''' </summary>
        Private Shared Function areaOutlines(tent As Entity, segDist As Double, tTol As Double, loops As List(Of AreaOutline)) As String
            If TypeOf tent Is Polyline Then
                Dim pl As Polyline = tent
                Dim n As Integer = pl.NumberOfVertices
                Dim isClosed As Boolean = pl.Closed OrElse
                    (n >= 3 AndAlso pl.GetPoint2dAt(0).GetDistanceTo(pl.GetPoint2dAt(n - 1)) <= tTol)
                If Not isClosed Then Return "Polylinie nicht geschlossen"
                Dim verts As New List(Of Point2d), bulges As New List(Of Double)
                For i As Integer = 0 To n - 1
                    verts.Add(pl.GetPoint2dAt(i))
                    bulges.Add(pl.GetBulgeAt(i))
                Next
                Return addLoop(loops, verts, bulges, segDist, pl.Elevation)
            ElseIf TypeOf tent Is Circle Then
                Dim c As Circle = tent
                If c.Radius <= 0 Then Return "Kreis ohne Radius"
                ' At least 8 pieces, so a small circle keeps its area.
                Dim pts As List(Of Point2d) = curvePoints(c, If(segDist > 0, Math.Min(segDist, Math.PI * c.Radius / 4), segDist))
                pts.RemoveAt(pts.Count - 1)
                loops.Add(New AreaOutline With {.Pnts = pts, .Z = c.Center.Z, .Area = Math.PI * c.Radius * c.Radius, .Length = 2 * Math.PI * c.Radius})
            ElseIf TypeOf tent Is Hatch Then
                ' Every outer loop is an area; inner loops lying inside it are subtracted from its
                ' area value. A hatch without flagged outer loops takes every loop as outer.
                Dim h As Hatch = tent
                Dim outer As New List(Of AreaOutline), inner As New List(Of AreaOutline)
                For i As Integer = 0 To h.NumberOfLoops - 1
                    Dim hl As HatchLoop = h.GetLoopAt(i)
                    If hl.IsPolyline Then
                        Dim verts As New List(Of Point2d), bulges As New List(Of Double)
                        For Each bv As BulgeVertex In hl.Polyline
                            verts.Add(bv.Vertex)
                            bulges.Add(bv.Bulge)
                        Next
                        Dim isOuter As Boolean = (hl.LoopType And (HatchLoopTypes.External Or HatchLoopTypes.Outermost)) <> 0
                        addLoop(If(isOuter, outer, inner), verts, bulges, segDist, 0)
                    End If
                Next
                If outer.Count = 0 Then
                    outer = inner
                    inner = New List(Of AreaOutline)
                End If
                If outer.Count = 0 Then Return "Schraffur ohne Umgrenzung"
                For Each o As AreaOutline In outer
                    For Each hole As AreaOutline In inner
                        Dim p As Point2d = hole.Pnts(0)
                        If pointInPoly(o.Pnts, New Point3d(p.X, p.Y, 0), 0, 5, 5) Then o.Area -= hole.Area
                    Next
                    loops.Add(o)
                Next
            End If
            Return ""
        End Function

        Private Shared Function addLoop(loops As List(Of AreaOutline), verts As List(Of Point2d), bulges As List(Of Double), segDist As Double, z As Double) As String
            ' A last vertex repeating the first is dropped; the loop is closed anyway.
            If verts.Count > 1 AndAlso verts(verts.Count - 1).GetDistanceTo(verts(0)) < 0.000000001 Then
                verts.RemoveAt(verts.Count - 1)
                bulges.RemoveAt(bulges.Count - 1)
            End If
            If verts.Count < 2 OrElse (verts.Count < 3 AndAlso bulges.TrueForAll(Function(b) b = 0)) Then Return "Fläche mit weniger als 3 Punkten"
            Dim pl As New Polyline
            For i As Integer = 0 To verts.Count - 1
                pl.AddVertexAt(i, verts(i), bulges(i), 0, 0)
            Next
            pl.Closed = True
            If pl.Area <= 0 Then Return "Fläche ohne Flächeninhalt"
            loops.Add(New AreaOutline With {.Pnts = polylinePoints(pl, segDist, True), .Z = z, .Area = pl.Area, .Length = pl.Length})
            Return ""
        End Function

        ''' <summary>
        ''' Points of a line-like entity (polyline, line, arc), arcs split at segDist; Nothing for
        ''' other entities.
        ''' </summary>
        Private Shared Function linePoints(tent As Entity, segDist As Double, ByRef z As Double) As List(Of Point2d)
            If Not (TypeOf tent Is Polyline OrElse TypeOf tent Is Line OrElse TypeOf tent Is Arc) Then Return Nothing
            Dim crv As Curve = tent
            z = crv.StartPoint.Z
            Return curvePoints(crv, segDist)
        End Function

        ''' <summary>
        ''' Points of a polyline with its bulges split at segDist. As an outline (asLoop) a closed
        ''' polyline does not repeat its first point; as a line a closed polyline ends on its start.
        ''' </summary>
        Friend Shared Function polylinePoints(pl As Polyline, segDist As Double, asLoop As Boolean) As List(Of Point2d)
            Dim pts As List(Of Point2d) = curvePoints(pl, segDist)
            If pl.Closed AndAlso asLoop AndAlso pts.Count > 1 Then pts.RemoveAt(pts.Count - 1)
            Return pts
        End Function

        ''' <summary>The 2D points of a curve with its arcs split at segDist (TORTERIOCurveSegmented).</summary>
        Private Shared Function curvePoints(crv As Curve, segDist As Double) As List(Of Point2d)
            Dim pts As New List(Of Point2d)
            For Each p As Point3d In TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(crv, segDist, segDist)
                pts.Add(New Point2d(p.X, p.Y))
            Next
            Return pts
        End Function

        Private Shared Function appendResultPoly(TrAct As Transaction, ModSp As BlockTableRecord, pts As List(Of Point2d), closed As Boolean, resLayerID As ObjectId) As ObjectId
            Dim pl As New Polyline()
            For i As Integer = 0 To pts.Count - 1
                pl.AddVertexAt(i, pts(i), 0, 0, 0)
            Next
            pl.Closed = closed
            If resLayerID.IsValid Then pl.LayerId = resLayerID
            pl.ColorIndex = 256
            ModSp.AppendEntity(pl)
            TrAct.AddNewlyCreatedDBObject(pl, True)
            Return pl.ObjectId
        End Function

        Friend Shared Function to2d(pts As List(Of Point3d)) As List(Of Point2d)
            Dim res As New List(Of Point2d)
            For Each p As Point3d In pts
                res.Add(New Point2d(p.X, p.Y))
            Next
            Return res
        End Function

        Friend Shared Function to3d(pts As List(Of Point2d), z As Double) As List(Of Point3d)
            Dim res As New List(Of Point3d)
            For Each p As Point2d In pts
                res.Add(New Point3d(p.X, p.Y, z))
            Next
            Return res
        End Function

        ''' <summary>Distance from (x, y) to the path through pts, closed or open.</summary>
        Friend Shared Function distToPath(pts As List(Of Point2d), closed As Boolean, x As Double, y As Double) As Double
            Dim best As Double = Double.MaxValue
            Dim n As Integer = pts.Count
            Dim segs As Integer = If(closed, n, n - 1)
            For i As Integer = 0 To segs - 1
                Dim a As Point2d = pts(i)
                Dim b As Point2d = pts((i + 1) Mod n)
                Dim ex As Double = b.X - a.X, ey As Double = b.Y - a.Y
                Dim l2 As Double = ex * ex + ey * ey
                Dim t As Double = 0
                If l2 > 0 Then t = Math.Max(0, Math.Min(1, ((x - a.X) * ex + (y - a.Y) * ey) / l2))
                Dim dx As Double = a.X + t * ex - x, dy As Double = a.Y + t * ey - y
                best = Math.Min(best, Math.Sqrt(dx * dx + dy * dy))
            Next
            Return best
        End Function

        ''' <summary>
        ''' Inside test of isInsidePolygon: within tol of the outline counts as inside, otherwise the
        ''' ray vote decides.
        ''' </summary>
        Friend Shared Function pointInPoly(pts As List(Of Point2d), pnt As Point3d, tol As Double, rayPasses As Integer, rayAllowedFails As Integer) As Boolean
            If pts.Count < 3 Then Return False
            If distToPath(pts, True, pnt.X, pnt.Y) <= tol Then Return True
            Return insideByRays(pts, pnt.X, pnt.Y, rayPasses, rayAllowedFails)
        End Function

        ''' <summary>
        ''' Ray vote: rays at evenly spread, non-axis angles; each decided ray counts crossings
        ''' (odd = inside); a ray through a vertex is a fail.
        ''' </summary>
        Friend Shared Function insideByRays(pts As List(Of Point2d), x As Double, y As Double, rayPasses As Integer, rayAllowedFails As Integer) As Boolean
            Dim passes As Integer = Math.Max(1, rayPasses)
            Dim fails As Integer = 0, inVotes As Integer = 0, outVotes As Integer = 0
            Dim n As Integer = pts.Count
            Const eps As Double = 0.000000001
            For k As Integer = 0 To passes - 1
                Dim ang As Double = 0.3 + k * 2 * Math.PI / passes
                Dim dx As Double = Math.Cos(ang), dy As Double = Math.Sin(ang)
                Dim crossings As Integer = 0
                Dim undecided As Boolean = False
                For i As Integer = 0 To n - 1
                    Dim a As Point2d = pts(i)
                    Dim b As Point2d = pts((i + 1) Mod n)
                    Dim ex As Double = b.X - a.X, ey As Double = b.Y - a.Y
                    Dim den As Double = dx * ey - dy * ex
                    If Math.Abs(den) < eps * (Math.Abs(ex) + Math.Abs(ey) + eps) Then Continue For
                    Dim wx As Double = a.X - x, wy As Double = a.Y - y
                    Dim t As Double = (wx * ey - wy * ex) / den
                    Dim s As Double = (wx * dy - wy * dx) / den
                    If t > 0 Then
                        If s > eps AndAlso s < 1 - eps Then
                            crossings += 1
                        ElseIf s >= -eps AndAlso s <= 1 + eps Then
                            undecided = True
                        End If
                    End If
                Next
                If undecided Then
                    fails += 1
                ElseIf crossings Mod 2 = 1 Then
                    inVotes += 1
                Else
                    outVotes += 1
                End If
            Next
            If fails > rayAllowedFails OrElse inVotes + outVotes = 0 Then Return False
            Return inVotes > outVotes
        End Function
    End Class

    '==============================================================================================
    ''' <summary>
    ''' A point object: a block reference, text or point. Its position, rotation and scale are taken
    ''' when it is made (host coordinates).
    ''' </summary>
    Public Class RKVResultPoint
        Inherits RKVResultObj

        ''' <summary>Insertion or text position, in host coordinates.</summary>
        Public Pnt As Point3d = Point3d.Origin
        Friend pRotation As Double = 0
        Friend pScale As New Scale3d(1, 1, 1)
        Private pAtts As New List(Of RKVResultAttItem)
        ''' <summary>The translation collection last passed in, so attribute strings do not depend on it being passed again.</summary>
        Friend pAttTransColl As Collection = Nothing

        Public Sub New(origEntID As ObjectId, rkvEntID As ObjectId, GewerkID As Integer, ConfigID As Integer, docName As String, inModelSpace As Boolean, XRefMatrix As Matrix3d)
            MyBase.New(origEntID, rkvEntID, GewerkID, ConfigID, docName, inModelSpace, XRefMatrix)
        End Sub

        Public Overrides ReadOnly Property Type As String
            Get
                Return "P"
            End Get
        End Property

        Public ReadOnly Property Point As Point3d
            Get
                Return Pnt
            End Get
        End Property

        Protected Overrides Function refPoint() As Point3d
            Return Pnt
        End Function

        Public Function getPosition(trAct As Transaction) As Point3d
            Return Pnt
        End Function

        ''' <summary>Rotation in radians.</summary>
        Public Function getRotation(trAct As Transaction) As Double
            Return pRotation
        End Function

        Public Function getScale(trAct As Transaction) As Scale3d
            Return pScale
        End Function

        ''' <summary>The block name; "" for texts and points.</summary>
        Public Function getBlockName(trAct As Transaction) As String
            Dim bref As BlockReference = TryCast(openOrig(trAct, Teigha.DatabaseServices.OpenMode.ForRead), BlockReference)
            If bref Is Nothing Then Return ""
            Return If(bref.Name, "")
        End Function

        ''' <summary>The attributes read by getAttributes (empty before).</summary>
        Public ReadOnly Property Attributes As List(Of RKVResultAttItem)
            Get
                Return pAtts
            End Get
        End Property
        Public ReadOnly Property pAttributes As List(Of RKVResultAttItem)
            Get
                Return pAtts
            End Get
        End Property

        ''' <summary>
        ''' Reads the block's attributes with their translated names; a text has none.
        ''' </summary>
        Public Sub getAttributes(trAct As Transaction, AttTransColl As Collection)
            If AttTransColl IsNot Nothing Then pAttTransColl = AttTransColl
            pAtts = readAttributes(trAct)
        End Sub

        Private Function readAttributes(trAct As Transaction) As List(Of RKVResultAttItem)
            Dim res As New List(Of RKVResultAttItem)
            Dim bref As BlockReference = TryCast(openOrig(trAct, Teigha.DatabaseServices.OpenMode.ForRead), BlockReference)
            If bref Is Nothing OrElse bref.AttributeCollection Is Nothing Then Return res
            For Each attId As ObjectId In bref.AttributeCollection
                Dim att As AttributeReference = TryCast(trAct.GetObject(attId, Teigha.DatabaseServices.OpenMode.ForRead), AttributeReference)
                If att IsNot Nothing Then
                    res.Add(New RKVResultAttItem(att.Tag, translateAttName(att.Tag, pAttTransColl), att.TextString))
                End If
            Next
            Return res
        End Function

        ''' <summary>
        ''' "NAME:value\n" per attribute, read now from the block; the translation is the one passed
        ''' here or earlier, so the string is the same whether AttTransColl is passed or not.
        ''' </summary>
        Public Overrides Function getAttributesSqlStr(trAct As Transaction, Optional AttTransColl As Collection = Nothing) As String
            If AttTransColl IsNot Nothing Then pAttTransColl = AttTransColl
            Dim sb As New System.Text.StringBuilder
            For Each item As RKVResultAttItem In readAttributes(trAct)
                sb.Append(item.pNameTranslated & ":" & item.pValue & "\n")
            Next
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Is this point inside the area (see RKVResultObj.isInsidePolygon)?
        ''' </summary>
        Public Overloads Function isInsidePolygon(area As RKVResultArea, tol As Double, segDist As Double, rayPasses As Integer, rayAllowedFails As Integer) As Boolean
            Return RKVResultObj.isInsidePolygon(area, Pnt, tol, segDist, rayPasses, rayAllowedFails)
        End Function
    End Class

    '==============================================================================================
    ''' <summary>
    ''' A label (block or text) that gives an area or line its ID.
    ''' </summary>
    Public Class RKVResultLabel
        Inherits RKVResultPoint

        ''' <summary>The ID attribute's (translated) name, or "&lt;BLOCKNAME&gt;" / "&lt;TEXTINHALT&gt;".</summary>
        Public pIDAttTagString As String = ""
        ''' <summary>The area the label was assigned to last, or Nothing.</summary>
        Public pAreaObj As RKVResultArea = Nothing
        Public pLineObj As RKVResultLine = Nothing

        Public Sub New(origEntID As ObjectId, rkvEntID As ObjectId, GewerkID As Integer, ConfigID As Integer, docName As String, inModelSpace As Boolean, XRefMatrix As Matrix3d)
            MyBase.New(origEntID, rkvEntID, GewerkID, ConfigID, docName, inModelSpace, XRefMatrix)
        End Sub

        ''' <summary>
        ''' Writes a new ID into the label: into the block attribute named by pIDAttTagString, or the
        ''' text itself for "&lt;TEXTINHALT&gt;". True on success, which also sets pIDResultValue.
        ''' A block-name or database ID ("@@") cannot be written and gives False.
        ''' </summary>
        Public Function setIDValue(trAct As Transaction, ValueID As String, AttTransColl As Collection) As Boolean
            If AttTransColl IsNot Nothing Then pAttTransColl = AttTransColl
            Try
                Dim obj As DBObject = openOrig(trAct, Teigha.DatabaseServices.OpenMode.ForWrite)
                If TypeOf obj Is BlockReference Then
                    If pIDAttTagString.Length = 0 OrElse pIDAttTagString.StartsWith("<") OrElse pIDAttTagString.StartsWith("@@") Then Return False
                    For Each attId As ObjectId In CType(obj, BlockReference).AttributeCollection
                        Dim att As AttributeReference = TryCast(trAct.GetObject(attId, Teigha.DatabaseServices.OpenMode.ForWrite), AttributeReference)
                        If att IsNot Nothing AndAlso String.Equals(translateAttName(att.Tag, pAttTransColl), pIDAttTagString, StringComparison.OrdinalIgnoreCase) Then
                            att.TextString = ValueID
                            pIDResultValue = ValueID
                            Return True
                        End If
                    Next
                ElseIf TypeOf obj Is DBText AndAlso pIDAttTagString = "<TEXTINHALT>" Then
                    CType(obj, DBText).TextString = ValueID
                    pIDResultValue = ValueID
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function
    End Class

    '==============================================================================================
    ''' <summary>
    ''' A line object made from a polyline, line or arc, with its open result polyline.
    ''' </summary>
    Public Class RKVResultLine
        Inherits RKVResultObj

        Private ReadOnly pLabels As New List(Of RKVResultLabel)

        Public Sub New(origEntID As ObjectId, rkvEntID As ObjectId, GewerkID As Integer, ConfigID As Integer, docName As String, inModelSpace As Boolean, XRefMatrix As Matrix3d)
            MyBase.New(origEntID, rkvEntID, GewerkID, ConfigID, docName, inModelSpace, XRefMatrix)
        End Sub

        Public Overrides ReadOnly Property Type As String
            Get
                Return "L"
            End Get
        End Property

        Public Sub addLabel(lab As RKVResultLabel)
            If lab IsNot Nothing AndAlso Not pLabels.Contains(lab) Then pLabels.Add(lab)
        End Sub

        ''' <summary>Start and end point (host coordinates).</summary>
        Public Function getPntsStartEnd(trAct As Transaction) As Point3d()
            If pGeomPnts.Count = 0 Then Return New Point3d() {Point3d.Origin, Point3d.Origin}
            Return New Point3d() {pGeomPnts(0), pGeomPnts(pGeomPnts.Count - 1)}
        End Function
    End Class

    '==============================================================================================
    ''' <summary>
    ''' An area made from a closed polyline, a circle or a hatch loop, with its closed result
    ''' polyline. Area and length are exact (arcs included); the outline points have arcs split.
    ''' </summary>
    Public Class RKVResultArea
        Inherits RKVResultObj

        Private ReadOnly pLabels As New List(Of RKVResultLabel)
        Private pArea As Double = 0
        Private pLength As Double = 0
        Friend pOutline As New List(Of Point2d)

        Public Sub New(origEntID As ObjectId, rkvEntID As ObjectId, GewerkID As Integer, ConfigID As Integer, docName As String, inModelSpace As Boolean, XRefMatrix As Matrix3d)
            MyBase.New(origEntID, rkvEntID, GewerkID, ConfigID, docName, inModelSpace, XRefMatrix)
        End Sub

        Friend Sub setOutline(pts As List(Of Point2d), z As Double, area As Double, length As Double)
            pOutline = pts
            pGeomPnts = to3d(pts, z)
            pArea = area
            pLength = length
        End Sub

        Public Overrides ReadOnly Property Type As String
            Get
                Return "A"
            End Get
        End Property

        ''' <summary>The labels inside the area; never Nothing.</summary>
        Public ReadOnly Property Labels As List(Of RKVResultLabel)
            Get
                Return pLabels
            End Get
        End Property
        ''' <summary>The same list as Labels.</summary>
        Public ReadOnly Property pLabelObjs As List(Of RKVResultLabel)
            Get
                Return pLabels
            End Get
        End Property

        Public Sub addLabel(lab As RKVResultLabel)
            If lab IsNot Nothing AndAlso Not pLabels.Contains(lab) Then pLabels.Add(lab)
        End Sub

        Public Sub removeLabel(lab As RKVResultLabel)
            pLabels.Remove(lab)
        End Sub

        Public ReadOnly Property Area As Double
            Get
                Return pArea
            End Get
        End Property

        Public Function getArea(trAct As Transaction) As Double
            Return pArea
        End Function

        ''' <summary>Outline length.</summary>
        Public Function getLength(trAct As Transaction) As Double
            Return pLength
        End Function

        ''' <summary>The outline points (arcs split), without repeating the first.</summary>
        Public ReadOnly Property Pnts As Point2dCollection
            Get
                Return New Point2dCollection(pOutline.ToArray)
            End Get
        End Property

        Public Overrides Function isInsidePolygon(pnt As Point3d, tol As Double) As Boolean
            Return pointInPoly(pOutline, pnt, tol, 5, 5)
        End Function

        ''' <summary>
        ''' The attribute strings of the area's labels (normally exactly one).
        ''' </summary>
        Public Overrides Function getAttributesSqlStr(trAct As Transaction, Optional AttTransColl As Collection = Nothing) As String
            Dim res As String = ""
            For Each lab As RKVResultLabel In pLabels
                res &= lab.getAttributesSqlStr(trAct, AttTransColl)
            Next
            Return res
        End Function

        ''' <summary>
        ''' Is this area inside the polyline or crossing it? True when one of its points lies
        ''' inside farther than tol from the outline, an edge properly crosses the outline, or its
        ''' centre lies inside (an area on the outline). Touching areas (shared edges or corners)
        ''' give False.
        ''' </summary>
        Public Function isInsidePolylineCrossing(trAct As Transaction, poly As Polyline, tol As Double, segDist As Double, rayPasses As Integer, rayAllowedFails As Integer) As Boolean
            If poly Is Nothing OrElse pOutline.Count < 3 Then Return False
            Dim other As List(Of Point2d) = polylinePoints(poly, segDist, True)
            If other.Count < 3 Then Return False
            For Each p As Point2d In pOutline
                If strictlyInside(other, p.X, p.Y, tol, rayPasses, rayAllowedFails) Then Return True
            Next
            Dim n As Integer = pOutline.Count, m As Integer = other.Count
            For i As Integer = 0 To n - 1
                Dim a As Point2d = pOutline(i), b As Point2d = pOutline((i + 1) Mod n)
                For j As Integer = 0 To m - 1
                    If properCross(a, b, other(j), other((j + 1) Mod m), tol) Then Return True
                Next
            Next
            Dim c As Point2d = centroid()
            Return strictlyInside(other, c.X, c.Y, tol, rayPasses, rayAllowedFails)
        End Function

        Private Shared Function strictlyInside(pts As List(Of Point2d), x As Double, y As Double, tol As Double, rayPasses As Integer, rayAllowedFails As Integer) As Boolean
            Return distToPath(pts, True, x, y) > tol AndAlso insideByRays(pts, x, y, rayPasses, rayAllowedFails)
        End Function

        ''' <summary>True when the segments cross at a point farther than tol from all four ends.</summary>
        Private Shared Function properCross(a As Point2d, b As Point2d, c As Point2d, d As Point2d, tol As Double) As Boolean
            Dim rx As Double = b.X - a.X, ry As Double = b.Y - a.Y
            Dim sx As Double = d.X - c.X, sy As Double = d.Y - c.Y
            Dim den As Double = rx * sy - ry * sx
            If Math.Abs(den) < 0.000000000001 Then Return False
            Dim qx As Double = c.X - a.X, qy As Double = c.Y - a.Y
            Dim t As Double = (qx * sy - qy * sx) / den
            Dim u As Double = (qx * ry - qy * rx) / den
            If t <= 0 OrElse t >= 1 OrElse u <= 0 OrElse u >= 1 Then Return False
            Dim ip As New Point2d(a.X + t * rx, a.Y + t * ry)
            Return ip.GetDistanceTo(a) > tol AndAlso ip.GetDistanceTo(b) > tol AndAlso ip.GetDistanceTo(c) > tol AndAlso ip.GetDistanceTo(d) > tol
        End Function

        ''' <summary>Area centroid of the outline (its first point for a degenerate outline).</summary>
        Private Function centroid() As Point2d
            Dim a2 As Double = 0, cx As Double = 0, cy As Double = 0
            Dim n As Integer = pOutline.Count
            For i As Integer = 0 To n - 1
                Dim p As Point2d = pOutline(i), q As Point2d = pOutline((i + 1) Mod n)
                Dim cr As Double = p.X * q.Y - q.X * p.Y
                a2 += cr
                cx += (p.X + q.X) * cr
                cy += (p.Y + q.Y) * cr
            Next
            If Math.Abs(a2) < 0.000000000001 Then Return pOutline(0)
            Return New Point2d(cx / (3 * a2), cy / (3 * a2))
        End Function
    End Class

    '==============================================================================================
    ''' <summary>
    ''' An entity that could not become a result object; pErrString says why.
    ''' </summary>
    Public Class RKVResultErrorObj
        Inherits RKVResultObj

        Public Sub New(origEntID As ObjectId, GewerkID As Integer, ConfigID As Integer, docName As String, inModelSpace As Boolean, XRefMatrix As Matrix3d)
            MyBase.New(origEntID, ObjectId.Null, GewerkID, ConfigID, docName, inModelSpace, XRefMatrix)
        End Sub

        Public Overrides ReadOnly Property Type As String
            Get
                Return "E"
            End Get
        End Property
    End Class

End Module
End Namespace
