' Stand-in for the CAD host's API (not the host): values, ids, collections, transactions and the
' in-memory drawing Database of Teigha.DatabaseServices. Drawings are read and written as an
' ASCII DXF subset (DxfReader.vb / DxfWriter.vb) whatever the file extension.
Imports System.IO
Imports System.Reflection
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum DxfCode
        Start = 0
        BlockName = 2
        LayerName = 8
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
        ExtendedDataHandle = 1005
    End Enum

    ''' <summary>Drawing format versions; a read file keeps the $ACADVER it had.</summary>
    Public Enum DwgVersion
        Current = 0
        AC1015 = 1015
        AC1024 = 1024
        AC1027 = 1027
        AC1032 = 1032
    End Enum

    ''' <summary>One group of a result buffer: a DXF group code and its value.</summary>
    Public Structure TypedValue
        Private _code As Short
        Private _value As Object

        Public Sub New(typeCode As Integer, value As Object)
            _code = CShort(typeCode)
            _value = value
        End Sub

        Public ReadOnly Property TypeCode As Short
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return _value
            End Get
        End Property
    End Structure

    ''' <summary>A list of typed values (extended data, selection filters).</summary>
    Public Class ResultBuffer

        Private ReadOnly _items As New List(Of TypedValue)

        Public Sub New(ParamArray values As TypedValue())
            If values IsNot Nothing Then _items.AddRange(values)
        End Sub

        Public Sub Add(value As TypedValue)
            _items.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return _items.ToArray()
        End Function
    End Class

    ''' <summary>A database handle (unique per database).</summary>
    Public Structure Handle
        Private _value As Long

        Public Sub New(value As Long)
            _value = value
        End Sub

        Public ReadOnly Property Value As Long
            Get
                Return _value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _value.ToString("X")
        End Function
    End Structure

    ''' <summary>Refers to a database-resident object; wraps the object itself.</summary>
    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject

        Friend Sub New(o As DBObject)
            Obj = o
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId(Nothing)
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property

        ''' <summary>False for Null and for objects no longer in a database (rolled back).</summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.m_db IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.m_erased
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                If Obj Is Nothing Then Return New Handle(0)
                Return New Handle(Obj.m_handle)
            End Get
        End Property

        Public ReadOnly Property ObjectClass As Teigha.Runtime.RXClass
            Get
                If Obj Is Nothing Then Return Nothing
                Return New Teigha.Runtime.RXClass(Obj.ClassName, Obj.DxfName)
            End Get
        End Property

        ''' <summary>Opens the object through the top transaction of its database.</summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            If Obj Is Nothing OrElse Obj.m_db Is Nothing Then Throw New InvalidOperationException("The object id is not valid.")
            Dim tr = Obj.m_db.TransactionManager.TopTransaction
            If tr Is Nothing Then Throw New InvalidOperationException("No transaction is active on the object's database.")
            Return tr.GetObject(Me, mode)
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator

        Public Overrides Function Equals(o As Object) As Boolean
            Return TypeOf o Is ObjectId AndAlso DirectCast(o, ObjectId).Obj Is Obj
        End Function

        Public Overrides Function GetHashCode() As Integer
            If Obj Is Nothing Then Return 0
            Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Obj)
        End Function

        ''' <summary>"(n)" with a number unique per object in this process.</summary>
        Public Overrides Function ToString() As String
            If Obj Is Nothing Then Return "(0)"
            Return "(" & Obj.m_serial & ")"
        End Function
    End Structure

    Public Class ObjectIdCollection
        Implements IEnumerable(Of ObjectId)

        Private ReadOnly _ids As New List(Of ObjectId)

        Public Sub New()
        End Sub

        Public Function Add(id As ObjectId) As Integer
            _ids.Add(id)
            Return _ids.Count - 1
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _ids.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return _ids.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _ids.GetEnumerator()
        End Function
    End Class

    ''' <summary>A list of (live) objects.</summary>
    Public Class DBObjectCollection
        Implements IEnumerable

        Private ReadOnly _items As New List(Of DBObject)

        Public Sub New()
        End Sub

        Public Function Add(value As DBObject) As Integer
            _items.Add(value)
            Return _items.Count - 1
        End Function

        Public Sub Remove(value As DBObject)
            _items.Remove(value)
        End Sub

        Public Sub RemoveAt(index As Integer)
            _items.RemoveAt(index)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public Property Item(index As Integer) As DBObject
            Get
                Return _items(index)
            End Get
            Set(value As DBObject)
                _items(index) = value
            End Set
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ''' <summary>The transactions of one database (a stack; the last started is the top one).</summary>
    Public Class TransactionManager
        Friend ReadOnly Stack As New List(Of Transaction)

        Public Function StartTransaction() As Transaction
            Dim tr As New Transaction(Me)
            Stack.Add(tr)
            Return tr
        End Function

        ''' <summary>The innermost open transaction, Nothing if none.</summary>
        Public ReadOnly Property TopTransaction As Transaction
            Get
                If Stack.Count = 0 Then Return Nothing
                Return Stack(Stack.Count - 1)
            End Get
        End Property

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            Dim tr = TopTransaction
            If tr IsNot Nothing Then tr.AddNewlyCreatedDBObject(obj, add)
        End Sub

        ''' <summary>Records the state of obj in the top transaction before it changes.</summary>
        Friend Sub Touch(obj As DBObject)
            Dim tr = TopTransaction
            If tr IsNot Nothing Then tr.Touch(obj)
        End Sub

        Friend Sub MarkNew(obj As DBObject)
            Dim tr = TopTransaction
            If tr IsNot Nothing Then tr.MarkNew(obj)
        End Sub
    End Class

    ''' <summary>Commit keeps the changes; Dispose without Commit restores every object
    ''' opened through it to its state at first open and removes the objects added meanwhile.</summary>
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly _tm As TransactionManager
        Private ReadOnly _snapshots As New Dictionary(Of DBObject, DBObject)(ReferenceComparer.Instance)
        Private ReadOnly _order As New List(Of DBObject)
        Private ReadOnly _new As New List(Of DBObject)
        Private ReadOnly _newSet As New HashSet(Of DBObject)(ReferenceComparer.Instance)
        Private _ended As Boolean

        Friend Sub New(tm As TransactionManager)
            _tm = tm
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _tm
            End Get
        End Property

        ''' <summary>Returns the live object. Open modes are not enforced; locked layers do not matter.</summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode, Optional openErased As Boolean = False, Optional forceOpenOnLockedLayer As Boolean = True) As DBObject
            If id.Obj Is Nothing OrElse id.Obj.m_db Is Nothing Then Throw New InvalidOperationException("The object id is not valid.")
            If id.Obj.m_erased AndAlso Not openErased Then Throw New InvalidOperationException("The object is erased.")
            Touch(id.Obj)
            Return id.Obj
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add AndAlso obj.m_db IsNot Nothing Then MarkNew(obj)
        End Sub

        Friend Sub Touch(obj As DBObject)
            If _ended OrElse _snapshots.ContainsKey(obj) OrElse _newSet.Contains(obj) Then Return
            _snapshots.Add(obj, obj.TakeSnapshot())
            _order.Add(obj)
        End Sub

        Friend Sub MarkNew(obj As DBObject)
            If _ended OrElse Not _newSet.Add(obj) Then Return
            _new.Add(obj)
        End Sub

        ''' <summary>Keeps the changes. A nested transaction hands its records to the one below it,
        ''' so that an abort of the outer one still undoes them.</summary>
        Public Sub Commit()
            If _ended Then Return
            _ended = True
            Dim idx = _tm.Stack.IndexOf(Me)
            If idx > 0 Then
                Dim parent = _tm.Stack(idx - 1)
                For Each o In _order
                    If Not parent._snapshots.ContainsKey(o) AndAlso Not parent._newSet.Contains(o) Then
                        parent._snapshots.Add(o, _snapshots(o))
                        parent._order.Add(o)
                    End If
                Next
                For Each o In _new
                    If parent._newSet.Add(o) Then parent._new.Add(o)
                Next
            End If
            _tm.Stack.Remove(Me)
        End Sub

        ''' <summary>Drops the record of obj, so that an abort leaves it as it is now.</summary>
        Friend Sub Forget(obj As DBObject)
            If _snapshots.Remove(obj) Then _order.Remove(obj)
        End Sub

        ''' <summary>Undoes every change made through this transaction.</summary>
        Private Sub Abort()
            If _ended Then Return
            _ended = True
            For i = _order.Count - 1 To 0 Step -1
                _order(i).RestoreFrom(_snapshots(_order(i)))
            Next
            For i = _new.Count - 1 To 0 Step -1
                Dim o = _new(i)
                If o.m_db IsNot Nothing Then o.m_db.Unregister(o)
            Next
            _tm.Stack.Remove(Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _ended Then Abort()
        End Sub
    End Class

    ''' <summary>Compares objects by reference (dictionary keys for snapshots).</summary>
    Friend Class ReferenceComparer
        Implements IEqualityComparer(Of DBObject)
        Public Shared ReadOnly Instance As New ReferenceComparer

        Public Overloads Function Equals(x As DBObject, y As DBObject) As Boolean Implements IEqualityComparer(Of DBObject).Equals
            Return x Is y
        End Function

        Public Overloads Function GetHashCode(obj As DBObject) As Integer Implements IEqualityComparer(Of DBObject).GetHashCode
            Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class

    ''' <summary>An in-memory drawing: tables, blocks, dictionaries and entities, addressed by handle.</summary>
    Public Class Database
        Implements IDisposable

        Friend ReadOnly Objects As New Dictionary(Of Long, DBObject)
        Friend HandSeed As Long = 1
        Friend BlockTbl As BlockTable
        Friend LayerTbl As LayerTable
        Friend RegAppTbl As RegAppTable
        Friend NamedDict As DBDictionary
        Friend LayoutDict As DBDictionary
        Friend ClayerRec As LayerTableRecord
        Private ReadOnly _tm As TransactionManager
        Private _fileName As String = ""
        Private _version As DwgVersion = DwgVersion.Current
        Friend Shared NextSerial As Long = 8000000

        ''' <summary>buildDefaultDrawing: layer "0", model space and one paper-space layout "Layout1".</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            _tm = New TransactionManager()
            If buildDefaultDrawing Then BuildDefault()
        End Sub

        ''' <summary>Makes the tables and dictionaries every drawing has, with model space and layer "0".</summary>
        Friend Sub BuildDefault()
            BlockTbl = New BlockTable() : Register(BlockTbl, Nothing)
            LayerTbl = New LayerTable() : Register(LayerTbl, Nothing)
            RegAppTbl = New RegAppTable() : Register(RegAppTbl, Nothing)
            Dim l0 As New LayerTableRecord() With {.Name = "0"}
            LayerTbl.AddRecord(l0)
            ClayerRec = l0
            RegAppTbl.AddRecord(New RegAppTableRecord() With {.Name = "ACAD"})
            NamedDict = New DBDictionary() : Register(NamedDict, Nothing)
            LayoutDict = New DBDictionary()
            NamedDict.SetAt("ACAD_LAYOUT", LayoutDict)
            Dim ms As New BlockTableRecord() With {.Name = BlockTableRecord.ModelSpace}
            BlockTbl.AddRecord(ms)
            AddLayout("Model", ms, 0)
            Dim ps As New BlockTableRecord() With {.Name = BlockTableRecord.PaperSpace}
            BlockTbl.AddRecord(ps)
            AddLayout("Layout1", ps, 1)
        End Sub

        Friend Function AddLayout(name As String, btr As BlockTableRecord, tabOrder As Integer) As Layout
            Dim lay As New Layout() With {.LayoutName = name, .TabOrder = tabOrder}
            lay.Btr = btr
            LayoutDict.SetAt(name, lay)
            btr.LayoutObj = lay
            Return lay
        End Function

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _tm
            End Get
        End Property

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return BlockTbl.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return LayerTbl.ObjectId
            End Get
        End Property

        Public ReadOnly Property RegAppTableId As ObjectId
            Get
                Return RegAppTbl.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return LayoutDict.ObjectId
            End Get
        End Property

        ''' <summary>The file the drawing was read from or last saved as.</summary>
        Public ReadOnly Property Filename As String
            Get
                Return _fileName
            End Get
        End Property

        Public ReadOnly Property OriginalFileVersion As DwgVersion
            Get
                Return _version
            End Get
        End Property

        Friend ReadOnly Property ModelSpaceRecord As BlockTableRecord
            Get
                Return BlockTbl.Find(BlockTableRecord.ModelSpace)
            End Get
        End Property

        ''' <summary>Reads a drawing (the DXF subset, whatever the extension) into this database, replacing its content.</summary>
        Public Sub ReadDwgFile(fileName As String, fileShare As FileShare, allowCPConversion As Boolean, password As String)
            Dim full = Path.GetFullPath(fileName)
            Dim text = File.ReadAllText(full)
            Clear()
            _version = DxfReader.Read(Me, text)
            _fileName = full
            LoadXrefs(Nothing)
        End Sub

        Friend Sub Clear()
            Objects.Clear()
            HandSeed = 1
            BlockTbl = Nothing : LayerTbl = Nothing : RegAppTbl = Nothing
            NamedDict = Nothing : LayoutDict = Nothing : ClayerRec = Nothing
        End Sub

        ''' <summary>Writes the drawing to fileName in the DXF subset; the database takes that file name.</summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            Dim full = Path.GetFullPath(fileName)
            File.WriteAllText(full, DxfWriter.Write(Me, version))
            _fileName = full
        End Sub

        Public Sub Save()
            SaveAs(_fileName, _version)
        End Sub

        ''' <summary>Makes a block definition blockName holding copies of sourceDb's model-space entities
        ''' (with the blocks and layers they use); returns the existing definition if blockName exists.</summary>
        Public Function Insert(blockName As String, sourceDb As Database, preserveSourceDatabase As Boolean) As ObjectId
            Dim existing = BlockTbl.Find(blockName)
            If existing IsNot Nothing Then Return existing.ObjectId
            Dim btr As New BlockTableRecord() With {.Name = blockName}
            BlockTbl.Add(btr)
            CopyEntities(sourceDb.ModelSpaceRecord, btr, Nothing)
            Return btr.ObjectId
        End Function

        ''' <summary>Appends copies of the entities of src (another database's block) to target. Block references
        ''' get definitions of the same name in this database. For an xref's content (xrefName given) those are named
        ''' "xrefName|block" and not saved, and no layers are added; otherwise missing layers are copied.</summary>
        Friend Sub CopyEntities(src As BlockTableRecord, target As BlockTableRecord, xrefName As String)
            For Each ent In src.Entities
                If ent.m_erased Then Continue For
                Dim c = CType(ent.Clone(), Entity)
                If xrefName Is Nothing Then CopyLayer(ent)
                If TypeOf c Is BlockReference Then
                    Dim br = CType(c, BlockReference)
                    br.Btr = CopyBlockDefinition(CType(ent, BlockReference).Btr, xrefName)
                End If
                target.AppendEntity(c)
                If TypeOf ent Is BlockReference Then
                    For Each a In CType(ent, BlockReference).Attribs
                        If a.m_erased Then Continue For
                        If xrefName Is Nothing Then CopyLayer(a)
                        CType(c, BlockReference).AttributeCollection.AppendAttribute(CType(a.Clone(), AttributeReference))
                    Next
                End If
            Next
        End Sub

        Private Function CopyBlockDefinition(srcBtr As BlockTableRecord, xrefName As String) As BlockTableRecord
            If srcBtr Is Nothing Then Return Nothing
            Dim name = If(xrefName Is Nothing, srcBtr.Name, xrefName & "|" & srcBtr.Name)
            Dim existing = BlockTbl.Find(name)
            If existing IsNot Nothing Then Return existing
            Dim btr As New BlockTableRecord() With {.Name = name, .Origin = srcBtr.Origin}
            btr.XrefPath = srcBtr.XrefPath
            btr.Overlay = srcBtr.Overlay
            btr.XrefDependent = xrefName IsNot Nothing
            BlockTbl.Add(btr)
            If btr.XrefPath = "" Then CopyEntities(srcBtr, btr, xrefName)
            Return btr
        End Function

        Private Sub CopyLayer(ent As Entity)
            If LayerTbl.Find(ent.Layer) IsNot Nothing Then Return
            Dim srcRec As LayerTableRecord = Nothing
            If ent.m_db IsNot Nothing Then srcRec = ent.m_db.LayerTbl.Find(ent.Layer)
            Dim rec As LayerTableRecord
            If srcRec IsNot Nothing Then
                rec = CType(srcRec.Clone(), LayerTableRecord)
            Else
                rec = New LayerTableRecord() With {.Name = ent.Layer}
            End If
            LayerTbl.Add(rec)
        End Sub

        ''' <summary>Re-reads the drawing files of the given xref definitions.</summary>
        Public Sub ReloadXrefs(ids As ObjectIdCollection)
            LoadXrefs(ids.Select(Function(id) TryCast(id.Obj, BlockTableRecord)).ToList())
        End Sub

        ''' <summary>Fills xref definitions (all when btrs is Nothing) with the model-space entities of their files.
        ''' Missing or unreadable files leave the definition empty. Not recorded in transactions, nor undone by them.</summary>
        Friend Sub LoadXrefs(btrs As List(Of BlockTableRecord))
            If btrs Is Nothing Then btrs = BlockTbl.Records.OfType(Of BlockTableRecord).ToList()
            Dim saved = _tm.Stack.ToList()
            _tm.Stack.Clear()
            Try
                For Each btr In btrs
                    If btr Is Nothing OrElse btr.XrefPath = "" Then Continue For
                    saved.ForEach(Sub(t) t.Forget(btr))
                    For Each ent In btr.Entities.ToList()
                        Unregister(ent)
                    Next
                    btr.Entities.Clear()
                    For Each dep In BlockTbl.Records.OfType(Of BlockTableRecord).Where(Function(r) r.XrefDependent AndAlso r.Name.StartsWith(btr.Name & "|", StringComparison.OrdinalIgnoreCase)).ToList()
                        Unregister(dep)
                    Next
                    Dim p = btr.XrefPath.Replace("\"c, Path.DirectorySeparatorChar)
                    If Not Path.IsPathRooted(p) AndAlso _fileName <> "" Then p = Path.Combine(Path.GetDirectoryName(_fileName), p)
                    If Not File.Exists(p) Then Continue For
                    Try
                        Dim xdb As New Database(False, True)
                        xdb._fileName = Path.GetFullPath(p)
                        xdb._version = DxfReader.Read(xdb, File.ReadAllText(p))
                        CopyEntities(xdb.ModelSpaceRecord, btr, btr.Name)
                    Catch ex As System.Exception
                        ' An unreadable xref file leaves the definition empty.
                    End Try
                Next
            Finally
                _tm.Stack.AddRange(saved)
            End Try
        End Sub

        ''' <summary>The id of the object with handle h, Null if there is none.</summary>
        Public Function GetObjectId(createIfNotFound As Boolean, h As Handle, identifier As Integer) As ObjectId
            Dim o As DBObject = Nothing
            If Objects.TryGetValue(h.Value, o) Then Return o.ObjectId
            Return ObjectId.Null
        End Function

        ''' <summary>Makes obj resident: keeps its handle if free, else takes the next one; records it as new in the top transaction.</summary>
        Friend Sub Register(obj As DBObject, owner As DBObject)
            If obj.m_db IsNot Nothing AndAlso obj.m_db IsNot Me Then Throw New InvalidOperationException("The object belongs to another database.")
            If obj.m_db Is Me Then
                obj.m_owner = owner
                Return
            End If
            If obj.m_handle <= 0 OrElse Objects.ContainsKey(obj.m_handle) Then
                obj.m_handle = HandSeed
            End If
            If obj.m_handle >= HandSeed Then HandSeed = obj.m_handle + 1
            obj.m_db = Me
            obj.m_owner = owner
            NextSerial += 1
            obj.m_serial = NextSerial
            Objects(obj.m_handle) = obj
            _tm.MarkNew(obj)
            obj.OnRegistered()
        End Sub

        ''' <summary>Takes obj (and what it owns) out of the database, e.g. on rollback.</summary>
        Friend Sub Unregister(obj As DBObject)
            If obj.m_db IsNot Me Then Return
            If obj.m_owner IsNot Nothing Then obj.m_owner.RemoveChild(obj)
            For Each child In obj.OwnedObjects().ToList()
                Unregister(child)
            Next
            Objects.Remove(obj.m_handle)
            obj.m_db = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
