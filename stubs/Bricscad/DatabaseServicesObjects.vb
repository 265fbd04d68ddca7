' Stand-in for the CAD host's API (not the host): the database objects of Teigha.DatabaseServices
' (DBObject, symbol tables and records, dictionaries, layouts, hyperlinks, spatial filters).
Imports System.Reflection
Imports Teigha.Colors
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>Base of everything a database holds. A transaction snapshots an object's fields on first open
    ''' (TakeSnapshot) and writes them back on rollback (RestoreFrom).</summary>
    Public MustInherit Class DBObject

        Friend m_db As Database
        Friend m_handle As Long
        Friend m_owner As DBObject
        Friend m_erased As Boolean
        Friend m_extDict As DBDictionary
        Friend m_xdata As New List(Of TypedValue)
        Friend m_serial As Long

        ''' <summary>The DXF type name (e.g. "INSERT").</summary>
        Public Overridable ReadOnly Property DxfName As String
            Get
                Return "OBJECT"
            End Get
        End Property

        Friend Overridable ReadOnly Property ClassName As String
            Get
                Return "AcDb" & Me.GetType().Name
            End Get
        End Property

        Public ReadOnly Property ObjectId As ObjectId
            Get
                If m_db Is Nothing Then Return ObjectId.Null
                Return New ObjectId(Me)
            End Get
        End Property

        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                If m_owner Is Nothing OrElse m_db Is Nothing Then Return ObjectId.Null
                Return New ObjectId(m_owner)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(m_handle)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return m_db
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return m_erased
            End Get
        End Property

        ''' <summary>The extension dictionary's id; Null when there is none.</summary>
        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                If m_extDict Is Nothing Then Return ObjectId.Null
                Return m_extDict.ObjectId
            End Get
        End Property

        ''' <summary>Erases (or, with False, unerases) the object; undone by a rollback.</summary>
        Public Sub [Erase](Optional erasing As Boolean = True)
            Touch()
            m_erased = erasing
        End Sub

        ''' <summary>
        ''' Empty body in this stub, which has no read or write open modes; the host's UpgradeOpen
        ''' switches an object opened for read into write mode.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub

        ''' <summary>Extended data of all applications (get); set replaces the data of each application named by a 1001 value.</summary>
        Public Property XData As ResultBuffer
            Get
                If m_xdata.Count = 0 Then Return Nothing
                Return New ResultBuffer(m_xdata.ToArray())
            End Get
            Set(value As ResultBuffer)
                ' This setter does not check that each 1001 application name is registered in the
                ' RegApp table; the host throws when it is not.
                If value Is Nothing Then Return
                Dim groups = SplitXData(value.AsArray().Select(AddressOf Normalize).ToArray())
                For Each g In groups
                    Dim app = CStr(g(0).Value)
                    Dim cur = SplitXData(m_xdata.ToArray())
                    m_xdata.Clear()
                    For Each c In cur
                        If Not String.Equals(CStr(c(0).Value), app, StringComparison.OrdinalIgnoreCase) Then m_xdata.AddRange(c)
                    Next
                    If g.Count > 1 Then m_xdata.AddRange(g)
                Next
            End Set
        End Property

        ''' <summary>Values stored with the type their group code has (1070 Short, 1071 Integer, 1010..1059 Double).</summary>
        Private Shared Function Normalize(tv As TypedValue) As TypedValue
            Select Case tv.TypeCode
                Case 1070 : Return New TypedValue(tv.TypeCode, CShort(tv.Value))
                Case 1071 : Return New TypedValue(tv.TypeCode, CInt(tv.Value))
                Case 1010 To 1059 : Return New TypedValue(tv.TypeCode, CDbl(tv.Value))
            End Select
            Return tv
        End Function

        ''' <summary>The data of one application (starting with its 1001 value); Nothing when none.</summary>
        Public Function GetXDataForApplication(appName As String) As ResultBuffer
            For Each g In SplitXData(m_xdata.ToArray())
                If String.Equals(CStr(g(0).Value), appName, StringComparison.OrdinalIgnoreCase) Then Return New ResultBuffer(g.ToArray())
            Next
            Return Nothing
        End Function

        ''' <summary>Groups typed values by their 1001 application name (values before any 1001 are dropped).</summary>
        Friend Shared Function SplitXData(values As TypedValue()) As List(Of List(Of TypedValue))
            Dim res As New List(Of List(Of TypedValue))
            For Each tv In values
                If tv.TypeCode = DxfCode.ExtendedDataRegAppName Then
                    res.Add(New List(Of TypedValue) From {tv})
                ElseIf res.Count > 0 Then
                    res(res.Count - 1).Add(tv)
                End If
            Next
            Return res
        End Function

        ''' <summary>A copy that is not in any database (same data, no handle, owner or extension dictionary).</summary>
        Public Overridable Function Clone() As Object
            Dim c = CType(MemberwiseClone(), DBObject)
            CopyContainers(c)
            c.m_db = Nothing
            c.m_handle = 0
            c.m_owner = Nothing
            c.m_erased = False
            c.m_extDict = Nothing
            c.m_serial = 0
            c.OnCloned()
            Return c
        End Function

        ''' <summary>Lets a clone drop what it must not share (owned objects).</summary>
        Friend Overridable Sub OnCloned()
        End Sub

        ''' <summary>Records this object's state in the top transaction of its database before a change.</summary>
        Friend Sub Touch()
            If m_db IsNot Nothing Then m_db.TransactionManager.Touch(Me)
        End Sub

        Friend Function TakeSnapshot() As DBObject
            Dim c = CType(MemberwiseClone(), DBObject)
            CopyContainers(c)
            Return c
        End Function

        ''' <summary>Writes every field of snap back into this object.</summary>
        Friend Sub RestoreFrom(snap As DBObject)
            Dim t = Me.GetType()
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each f In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    If Not f.IsInitOnly Then f.SetValue(Me, f.GetValue(snap))
                Next
                t = t.BaseType
            End While
        End Sub

        ''' <summary>Gives c its own copies of the List/Dictionary fields (shallow copies of their items).</summary>
        Private Shared Sub CopyContainers(c As DBObject)
            Dim t = c.GetType()
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each f In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    Dim v = f.GetValue(c)
                    If v IsNot Nothing AndAlso v.GetType().IsGenericType Then
                        Dim gt = v.GetType().GetGenericTypeDefinition()
                        If gt Is GetType(List(Of )) OrElse gt Is GetType(Dictionary(Of ,)) Then
                            f.SetValue(c, Activator.CreateInstance(v.GetType(), v))
                        End If
                    End If
                Next
                t = t.BaseType
            End While
        End Sub

        ''' <summary>The objects this one owns (made resident together with it).</summary>
        Friend Overridable Function OwnedObjects() As IEnumerable(Of DBObject)
            If m_extDict Is Nothing Then Return New DBObject() {}
            Return New DBObject() {m_extDict}
        End Function

        ''' <summary>Called after the object became resident: makes the owned objects resident too.</summary>
        Friend Overridable Sub OnRegistered()
            For Each child In OwnedObjects().ToList()
                m_db.Register(child, Me)
            Next
        End Sub

        ''' <summary>Drops an owned object (rollback of its creation).</summary>
        Friend Overridable Sub RemoveChild(child As DBObject)
            If m_extDict Is child Then m_extDict = Nothing
        End Sub
    End Class

    ''' <summary>Common base of the symbol tables (records looked up by name, case-insensitive).</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)

        Friend Records As New List(Of SymbolTableRecord)

        Public Function Has(name As String) As Boolean
            Return Find(name) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim r = Find(name)
                If r Is Nothing Then Throw New ArgumentException("No record named '" & name & "'.")
                Return r.ObjectId
            End Get
        End Property

        ''' <summary>
        ''' This adds the record even when a non-erased record of the same name already exists; the
        ''' host's SymbolTable.Add throws on a duplicate record name.
        ''' </summary>
        Public Function Add(record As SymbolTableRecord) As ObjectId
            Touch()
            AddRecord(record)
            Return record.ObjectId
        End Function

        Friend Sub AddRecord(record As SymbolTableRecord)
            Records.Add(record)
            If m_db IsNot Nothing Then m_db.Register(record, Me) Else record.m_owner = Me
        End Sub

        Friend Function Find(name As String) As SymbolTableRecord
            For Each r In Records
                If Not r.m_erased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then Return r
            Next
            Return Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Where(Function(r) Not r.m_erased).Select(Function(r) r.ObjectId).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Friend Overrides Function OwnedObjects() As IEnumerable(Of DBObject)
            Return MyBase.OwnedObjects().Concat(Records)
        End Function

        Friend Overrides Sub RemoveChild(child As DBObject)
            MyBase.RemoveChild(child)
            Records.Remove(TryCast(child, SymbolTableRecord))
        End Sub

        Friend Overrides Sub OnCloned()
            Records = New List(Of SymbolTableRecord)
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "TABLE"
            End Get
        End Property
    End Class

    ''' <summary>Common base of the symbol-table records.</summary>
    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Private _name As String = ""

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property
    End Class

    Public Class BlockTable
        Inherits SymbolTable

        Friend Shadows Function Find(name As String) As BlockTableRecord
            Return CType(MyBase.Find(name), BlockTableRecord)
        End Function
    End Class

    Public Class LayerTable
        Inherits SymbolTable

        Friend Shadows Function Find(name As String) As LayerTableRecord
            Return CType(MyBase.Find(name), LayerTableRecord)
        End Function
    End Class

    Public Class RegAppTable
        Inherits SymbolTable
    End Class

    ''' <summary>A block definition: model space, a paper-space layout block, a block or an xref.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)

        Public Shared ReadOnly ModelSpace As String = "*Model_Space"
        Public Shared ReadOnly PaperSpace As String = "*Paper_Space"

        Friend Entities As New List(Of Entity)
        Friend XrefPath As String = ""
        Friend Overlay As Boolean
        ''' <summary>A block of an xref's content ("xref|name"); not saved.</summary>
        Friend XrefDependent As Boolean
        Friend LayoutObj As Layout
        Private _origin As Point3d

        Public Sub New()
        End Sub

        ''' <summary>Adds the entity to this block (and to the database, recorded as new in the top transaction).</summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            Touch()
            ' This does not check whether the entity already belongs to a database; the host's
            ' AppendEntity throws for an entity that is already database-resident.
            Entities.Add(entity)
            If entity.m_layer Is Nothing AndAlso m_db IsNot Nothing AndAlso m_db.ClayerRec IsNot Nothing Then entity.m_layer = m_db.ClayerRec.Name
            If m_db IsNot Nothing Then m_db.Register(entity, Me) Else entity.m_owner = Me
            Return entity.ObjectId
        End Function

        ''' <summary>The ids of the (not erased) entities.</summary>
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Where(Function(e) Not e.m_erased).Select(Function(e) e.ObjectId).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Friend ReadOnly Property IsLayout As Boolean
            Get
                Return LayoutObj IsNot Nothing OrElse Name.StartsWith("*Model_Space", StringComparison.OrdinalIgnoreCase) OrElse
                    Name.StartsWith("*Paper_Space", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return XrefPath <> ""
            End Get
        End Property

        Public ReadOnly Property IsFromOverlayReference As Boolean
            Get
                Return XrefPath <> "" AndAlso Overlay
            End Get
        End Property

        ''' <summary>The xref's file path as stored (may be relative); setting it makes the record an xref definition.</summary>
        Public Property PathName As String
            Get
                Return XrefPath
            End Get
            Set(value As String)
                XrefPath = If(value, "")
            End Set
        End Property

        Public Property Origin As Point3d
            Get
                Return _origin
            End Get
            Set(value As Point3d)
                _origin = value
            End Set
        End Property

        Public ReadOnly Property HasAttributeDefinitions As Boolean
            Get
                Return Entities.Any(Function(e) TypeOf e Is AttributeDefinition AndAlso Not e.m_erased)
            End Get
        End Property

        Friend Overrides Function OwnedObjects() As IEnumerable(Of DBObject)
            Return MyBase.OwnedObjects().Concat(Entities)
        End Function

        Friend Overrides Sub RemoveChild(child As DBObject)
            MyBase.RemoveChild(child)
            Entities.Remove(TryCast(child, Entity))
        End Sub

        Friend Overrides Sub OnCloned()
            Entities = New List(Of Entity)
            LayoutObj = Nothing
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "BLOCK_RECORD"
            End Get
        End Property
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        Friend ColorIdx As Short = 7
        Friend HasTransparency As Boolean
        Private _transparency As Transparency
        Private _plottable As Boolean = True

        Public Sub New()
        End Sub

        Public Property Color As Color
            Get
                Return Color.FromColorIndex(ColorMethod.ByAci, ColorIdx)
            End Get
            Set(value As Color)
                ' Only the color index is kept, so a true (RGB) or color-book color set here comes
                ' back from the getter as an ACI color; the host's layer record keeps the full
                ' color.
                ColorIdx = value.ColorIndex
            End Set
        End Property

        Public Property IsPlottable As Boolean
            Get
                Return _plottable
            End Get
            Set(value As Boolean)
                _plottable = value
            End Set
        End Property

        Public Property Transparency As Transparency
            Get
                Return _transparency
            End Get
            Set(value As Transparency)
                _transparency = value
                HasTransparency = True
            End Set
        End Property

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYER"
            End Get
        End Property
    End Class

    Public Class RegAppTableRecord
        Inherits SymbolTableRecord

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "APPID"
            End Get
        End Property
    End Class

    ''' <summary>A dictionary of named objects (keys case-insensitive, kept in insertion order).</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)

        Friend Entries As New List(Of KeyValuePair(Of String, DBObject))

        Public Sub New()
        End Sub

        Private Function IndexOf(key As String) As Integer
            Return Entries.FindIndex(Function(e) String.Equals(e.Key, key, StringComparison.OrdinalIgnoreCase) AndAlso Not e.Value.m_erased)
        End Function

        Public Function Contains(key As String) As Boolean
            Return IndexOf(key) >= 0
        End Function

        Public Function GetAt(key As String) As ObjectId
            Dim i = IndexOf(key)
            If i < 0 Then Throw New ArgumentException("No entry '" & key & "'.")
            Return Entries(i).Value.ObjectId
        End Function

        ''' <summary>Stores obj under key (replacing an entry of that key) and makes it resident.</summary>
        Public Function SetAt(key As String, obj As DBObject) As ObjectId
            Touch()
            Dim i = IndexOf(key)
            If i >= 0 Then
                Entries(i) = New KeyValuePair(Of String, DBObject)(key, obj)
            Else
                Entries.Add(New KeyValuePair(Of String, DBObject)(key, obj))
            End If
            If m_db IsNot Nothing Then m_db.Register(obj, Me) Else obj.m_owner = Me
            Return obj.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return Entries.Where(Function(e) Not e.Value.m_erased).Select(Function(e) New DBDictionaryEntry(e.Key, e.Value.ObjectId)).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Friend Overrides Function OwnedObjects() As IEnumerable(Of DBObject)
            Return MyBase.OwnedObjects().Concat(Entries.Select(Function(e) e.Value))
        End Function

        Friend Overrides Sub RemoveChild(child As DBObject)
            MyBase.RemoveChild(child)
            Entries.RemoveAll(Function(e) e.Value Is child)
        End Sub

        Friend Overrides Sub OnCloned()
            Entries = New List(Of KeyValuePair(Of String, DBObject))
        End Sub

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "DICTIONARY"
            End Get
        End Property
    End Class

    ''' <summary>A dictionary entry: key and object id.</summary>
    Public Structure DBDictionaryEntry
        ''' <summary>
        ''' In this stub the key is used only by ToString; the host's DBDictionaryEntry also exposes
        ''' it through a public Key property.
        ''' </summary>
        Private ReadOnly _key As String
        Public m_value As ObjectId

        Public Sub New(key As String, value As ObjectId)
            _key = key
            m_value = value
        End Sub

        Public ReadOnly Property Value As ObjectId
            Get
                Return m_value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return "[" & _key & ", " & m_value.ToString() & "]"
        End Function
    End Structure

    ''' <summary>A layout (entry of the ACAD_LAYOUT dictionary) and its block.</summary>
    Public Class Layout
        Inherits DBObject

        Friend Btr As BlockTableRecord
        Private _name As String = ""
        Private _tabOrder As Integer

        Public Property LayoutName As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property

        Public ReadOnly Property BlockTableRecordId As ObjectId
            Get
                If Btr Is Nothing Then Return ObjectId.Null
                Return Btr.ObjectId
            End Get
        End Property

        Public Property TabOrder As Integer
            Get
                Return _tabOrder
            End Get
            Set(value As Integer)
                _tabOrder = value
            End Set
        End Property

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYOUT"
            End Get
        End Property
    End Class

    ''' <summary>A hyperlink of an entity.</summary>
    Public Class HyperLink
        Public Property Name As String = ""
        Public Property Description As String = ""

        Public Sub New()
        End Sub
    End Class

    ''' <summary>The hyperlinks of one entity (a view of the entity's list).</summary>
    Public Class HyperLinkCollection

        Private ReadOnly _ent As Entity

        Friend Sub New(ent As Entity)
            _ent = ent
        End Sub

        Public Sub Add(h As HyperLink)
            _ent.Links.Add(h)
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As HyperLink
            Get
                Return _ent.Links(index)
            End Get
        End Property

        Public Sub Clear()
            _ent.Links.Clear()
        End Sub
    End Class

End Namespace

Namespace Teigha.DatabaseServices.Filters

    ''' <summary>The boundary of an xref clip (points in clip space).</summary>
    Public Class SpatialFilterDefinition
        Friend ReadOnly Points As Point2d()
        Friend ReadOnly Normal As Vector3d
        Friend ReadOnly Elevation As Double
        Friend ReadOnly FrontClip As Double
        Friend ReadOnly BackClip As Double
        Private ReadOnly _enabled As Boolean

        Public Sub New(points As Point2dCollection, normal As Vector3d, elevation As Double, frontClip As Double, backClip As Double, enabled As Boolean)
            Me.Points = points.ToArray()
            Me.Normal = normal
            Me.Elevation = elevation
            Me.FrontClip = frontClip
            Me.BackClip = backClip
            _enabled = enabled
        End Sub

        Public ReadOnly Property Enabled As Boolean
            Get
                Return _enabled
            End Get
        End Property

        Public Function GetPoints() As Point2dCollection
            Return New Point2dCollection(Points)
        End Function
    End Class

    ''' <summary>An xref clip: the SPATIAL entry of the ACAD_FILTER dictionary in a block reference's extension dictionary.</summary>
    Public Class SpatialFilter
        Inherits DBObject

        Private _definition As SpatialFilterDefinition
        Friend ClipTransform As Matrix3d = Matrix3d.Identity
        Private _inverseBlock As Matrix3d = Matrix3d.Identity

        Public Sub New()
        End Sub

        Public Property Definition As SpatialFilterDefinition
            Get
                Return _definition
            End Get
            Set(value As SpatialFilterDefinition)
                _definition = value
            End Set
        End Property

        ''' <summary>Clip space to world (identity unless read otherwise from a file).</summary>
        Public ReadOnly Property ClipSpaceToWorldCoordinateSystemTransform As Matrix3d
            Get
                Return ClipTransform
            End Get
        End Property

        ''' <summary>The inverse of the block reference's transform when the clip was made.</summary>
        Public Property OriginalInverseBlockTransform As Matrix3d
            Get
                Return _inverseBlock
            End Get
            Set(value As Matrix3d)
                _inverseBlock = value
            End Set
        End Property

        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "SPATIAL_FILTER"
            End Get
        End Property

        Friend Overrides ReadOnly Property ClassName As String
            Get
                Return "AcDbSpatialFilter"
            End Get
        End Property
    End Class

End Namespace
