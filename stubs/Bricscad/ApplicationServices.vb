' Stand-in for the CAD host's API (not the host): the document manager and documents.
' A document is a drawing file read into an in-memory Database (see Teigha.DatabaseServices).

Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput

Namespace Bricscad.ApplicationServices

    ''' <summary>The host application: its open documents.</summary>
    Public NotInheritable Class Application
        Private Shared ReadOnly _documentManager As New DocumentCollection()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return _documentManager
            End Get
        End Property
    End Class

    ''' <summary>The open documents; one of them is the active one.</summary>
    Public Class DocumentCollection
        Implements IEnumerable(Of Document)

        Private ReadOnly _docs As New List(Of Document)
        Private _active As Document

        Friend Sub New()
        End Sub

        ''' <summary>The active document (Nothing when none is open).</summary>
        Public Property MdiActiveDocument As Document
            Get
                Return _active
            End Get
            Set(value As Document)
                If value IsNot Nothing AndAlso Not _docs.Contains(value) Then
                    Throw New ArgumentException("The document is not open in this document manager.")
                End If
                _active = value
            End Set
        End Property

        ''' <summary>Reads the drawing file, adds it to the open documents and makes it the active one.</summary>
        Public Function Open(fileName As String) As Document
            Dim fullName = System.IO.Path.GetFullPath(fileName)
            If Not System.IO.File.Exists(fullName) Then Throw New System.IO.FileNotFoundException("Drawing file not found.", fullName)
            Dim db As New Database(False, True)
            db.ReadDwgFile(fullName, System.IO.FileShare.ReadWrite, True, "")
            Dim doc As New Document(Me, fullName, db)
            _docs.Add(doc)
            _active = doc
            Return doc
        End Function

        ''' <summary>Takes a closed document out; another open document (or Nothing) becomes active.</summary>
        Friend Sub Remove(doc As Document)
            _docs.Remove(doc)
            If _active Is doc Then _active = If(_docs.Count > 0, _docs(_docs.Count - 1), Nothing)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Document) Implements IEnumerable(Of Document).GetEnumerator
            Return _docs.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>An open drawing: its file name, database, editor and COM object.</summary>
    Public Class Document
        Private ReadOnly _manager As DocumentCollection
        Private ReadOnly _name As String
        Private ReadOnly _database As Database
        Private ReadOnly _editor As Editor
        Private _acadDocument As BricscadApp.AcadDocument
        Private _lockCount As Integer

        Friend Sub New(manager As DocumentCollection, fullName As String, db As Database)
            _manager = manager
            _name = fullName
            _database = db
            _editor = New Editor(Me)
            CurrentLayoutName = "Model"
        End Sub

        ''' <summary>The full path of the drawing file.</summary>
        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>The drawing's database (always the same instance).</summary>
        Public ReadOnly Property Database As Database
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property Editor As Editor
            Get
                Return _editor
            End Get
        End Property

        ''' <summary>The database's transaction manager.</summary>
        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _database.TransactionManager
            End Get
        End Property

        ''' <summary>The name of the current layout ("Model" or a paper-space layout), switched through the COM document.</summary>
        Friend Property CurrentLayoutName As String

        ''' <summary>Locks the document; re-entrant (each lock is released by its own Dispose).</summary>
        Public Function LockDocument() As DocumentLock
            _lockCount += 1
            Return New DocumentLock(Me)
        End Function

        Friend Sub ReleaseLock()
            If _lockCount > 0 Then _lockCount -= 1
        End Sub

        ''' <summary>The document's COM object (BricscadApp.AcadDocument), always the same instance.</summary>
        Public Function GetAcadDocument() As Object
            If _acadDocument Is Nothing Then _acadDocument = New BricscadApp.AcadDocument(Me)
            Return _acadDocument
        End Function

        ''' <summary>Saves the drawing to fileName (in its original version) and closes the document.</summary>
        Public Sub CloseAndSave(fileName As String)
            _database.SaveAs(fileName, _database.OriginalFileVersion)
            Close()
        End Sub

        ''' <summary>Closes the document without saving.</summary>
        Public Sub CloseAndDiscard()
            Close()
        End Sub

        Private Sub Close()
            _manager.Remove(Me)
            _database.Dispose()
        End Sub
    End Class

    ''' <summary>A lock on a document, released by Dispose.</summary>
    Public Class DocumentLock
        Implements IDisposable

        Private _doc As Document

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _doc IsNot Nothing Then
                _doc.ReleaseLock()
                _doc = Nothing
            End If
        End Sub
    End Class

End Namespace
