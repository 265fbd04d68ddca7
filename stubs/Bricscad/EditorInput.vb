' Stand-in for the CAD host's API (not the host): the command-line editor.
' Prompts are written to standard output and answered by one line each from standard input;
' messages go to standard output as they are.

Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices

Namespace Bricscad.EditorInput

    ''' <summary>The outcome of a prompt.</summary>
    Public Enum PromptStatus
        None = 5000
        OK = 5100
        Cancel = -5002
        [Error] = -5001
    End Enum

    ''' <summary>The document's command line: prompts, messages and selection.</summary>
    Public Class Editor
        Private ReadOnly _doc As Document

        Friend Sub New(doc As Document)
            _doc = doc
        End Sub

        ''' <summary>Writes the message as it is (no formatting).</summary>
        Public Sub WriteMessage(message As String)
            Console.Out.Write(message)
            Console.Out.Flush()
        End Sub

        ''' <summary>Prints the prompt and reads one line; Nothing at end of input.</summary>
        Private Function Ask(prompt As String) As String
            Console.Out.Write(prompt)
            Console.Out.Flush()
            Dim line = Console.In.ReadLine()
            If line IsNot Nothing Then Console.Out.WriteLine()
            Return line
        End Function

        ''' <summary>Asks for a string; an empty line gives OK with "", end of input Cancel.</summary>
        Public Function GetString(prompt As String) As PromptResult
            Dim line = Ask(prompt)
            If line Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
            Return New PromptResult(PromptStatus.OK, line)
        End Function

        ''' <summary>Asks for an integer; empty line → None, not an integer → Error, end of input → Cancel.</summary>
        Public Function GetInteger(prompt As String) As PromptIntegerResult
            Dim line = Ask(prompt)
            If line Is Nothing Then Return New PromptIntegerResult(PromptStatus.Cancel, "", 0)
            Dim text = line.Trim()
            If text = "" Then Return New PromptIntegerResult(PromptStatus.None, line, 0)
            Dim value As Integer
            If Not Integer.TryParse(text, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, value) Then
                Return New PromptIntegerResult(PromptStatus.Error, line, 0)
            End If
            Return New PromptIntegerResult(PromptStatus.OK, line, value)
        End Function

        ''' <summary>Asks the user to pick an entity by typing its handle (hex).
        ''' Empty line → None, end of input → Cancel, no such (or erased, or non-entity) object → Error.</summary>
        Public Function GetEntity(prompt As String) As PromptEntityResult
            Dim line = Ask(prompt)
            If line Is Nothing Then Return New PromptEntityResult(PromptStatus.Cancel, "", ObjectId.Null)
            Dim text = line.Trim()
            If text = "" Then Return New PromptEntityResult(PromptStatus.None, line, ObjectId.Null)
            Dim value As Long
            If Not Long.TryParse(text, Globalization.NumberStyles.AllowHexSpecifier, Globalization.CultureInfo.InvariantCulture, value) Then
                Return New PromptEntityResult(PromptStatus.Error, line, ObjectId.Null)
            End If
            Dim db = _doc.Database
            Dim id As ObjectId
            Try
                id = db.GetObjectId(False, New Handle(value), 0)
            Catch ex As System.Exception
                Return New PromptEntityResult(PromptStatus.Error, line, ObjectId.Null)
            End Try
            If Not id.IsValid OrElse id.IsErased Then Return New PromptEntityResult(PromptStatus.Error, line, ObjectId.Null)
            Using tr = db.TransactionManager.StartTransaction()
                If Not TypeOf tr.GetObject(id, OpenMode.ForRead) Is Entity Then
                    Return New PromptEntityResult(PromptStatus.Error, line, ObjectId.Null)
                End If
            End Using
            Return New PromptEntityResult(PromptStatus.OK, line, id)
        End Function

        ''' <summary>Selects the model-space entities (not erased) of the document's database that match every value of the filter:
        ''' DxfCode.Start = DXF type name, DxfCode.LayerName = layer, DxfCode.BlockName = an INSERT's block name;
        ''' each value a comma list of case-insensitive patterns with * and ?. Nothing found → Status Error, Value Nothing.</summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim conditions As New List(Of KeyValuePair(Of Integer, System.Text.RegularExpressions.Regex))
            If filter IsNot Nothing Then
                For Each tv In filter.Values
                    Select Case CInt(tv.TypeCode)
                        Case DxfCode.Start, DxfCode.LayerName, DxfCode.BlockName
                            conditions.Add(New KeyValuePair(Of Integer, System.Text.RegularExpressions.Regex)(tv.TypeCode, WildcardRegex(CStr(tv.Value))))
                        Case Else
                            Throw New ArgumentException("The stand-in's SelectAll filters on DXF codes 0, 2 and 8 only, not " & tv.TypeCode & ".")
                    End Select
                Next
            End If

            Dim db = _doc.Database
            Dim found As New List(Of ObjectId)
            Using tr = db.TransactionManager.StartTransaction()
                Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
                Dim ms As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
                For Each id As ObjectId In ms
                    If id.IsErased Then Continue For
                    Dim ok = True
                    For Each cond In conditions
                        Dim subject As String
                        Select Case cond.Key
                            Case DxfCode.Start
                                subject = id.ObjectClass.DxfName
                            Case DxfCode.LayerName
                                subject = DirectCast(tr.GetObject(id, OpenMode.ForRead), Entity).Layer
                            Case Else
                                Dim br = TryCast(tr.GetObject(id, OpenMode.ForRead), BlockReference)
                                subject = If(br Is Nothing, Nothing, br.Name)
                        End Select
                        If subject Is Nothing OrElse Not cond.Value.IsMatch(subject) Then
                            ok = False
                            Exit For
                        End If
                    Next
                    If ok Then found.Add(id)
                Next
            End Using
            If found.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(found.ToArray()))
        End Function

        ''' <summary>A regex matching the whole string against any of the comma-separated patterns (* any run, ? one character), ignoring case.</summary>
        Private Shared Function WildcardRegex(patterns As String) As System.Text.RegularExpressions.Regex
            Dim parts As New List(Of String)
            For Each p In If(patterns, "").Split(","c)
                parts.Add(System.Text.RegularExpressions.Regex.Escape(p).Replace("\*", ".*").Replace("\?", "."))
            Next
            Return New System.Text.RegularExpressions.Regex("^(?:" & String.Join("|", parts) & ")$",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline Or System.Text.RegularExpressions.RegexOptions.CultureInvariant)
        End Function
    End Class

    ''' <summary>The filter of a selection: a list of (DXF code, value) pairs.</summary>
    Public Class SelectionFilter
        Private ReadOnly _values As TypedValue()

        Public Sub New(values As TypedValue())
            _values = If(values, New TypedValue() {})
        End Sub

        Friend ReadOnly Property Values As TypedValue()
            Get
                Return _values
            End Get
        End Property
    End Class

    ''' <summary>The selected objects.</summary>
    Public Class SelectionSet
        Private ReadOnly _ids As ObjectId()

        Friend Sub New(ids As ObjectId())
            _ids = ids
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _ids.Length
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return CType(_ids.Clone(), ObjectId())
        End Function
    End Class

    ''' <summary>The answer to a prompt.</summary>
    Public Class PromptResult
        Private ReadOnly _status As PromptStatus
        Private ReadOnly _stringResult As String

        Friend Sub New(status As PromptStatus, stringResult As String)
            _status = status
            _stringResult = stringResult
        End Sub

        Public ReadOnly Property Status As PromptStatus
            Get
                Return _status
            End Get
        End Property

        ''' <summary>The line typed ("" when just Enter was pressed).</summary>
        Public ReadOnly Property StringResult As String
            Get
                Return _stringResult
            End Get
        End Property
    End Class

    ''' <summary>The answer to an integer prompt.</summary>
    Public Class PromptIntegerResult
        Inherits PromptResult

        Private ReadOnly _value As Integer

        Friend Sub New(status As PromptStatus, stringResult As String, value As Integer)
            MyBase.New(status, stringResult)
            _value = value
        End Sub

        Public ReadOnly Property Value As Integer
            Get
                Return _value
            End Get
        End Property
    End Class

    ''' <summary>The answer to an entity prompt.</summary>
    Public Class PromptEntityResult
        Inherits PromptResult

        Private ReadOnly _objectId As ObjectId

        Friend Sub New(status As PromptStatus, stringResult As String, id As ObjectId)
            MyBase.New(status, stringResult)
            _objectId = id
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return _objectId
            End Get
        End Property
    End Class

    ''' <summary>The outcome of a selection.</summary>
    Public Class PromptSelectionResult
        Private ReadOnly _status As PromptStatus
        Private ReadOnly _value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            _status = status
            _value = value
        End Sub

        Public ReadOnly Property Status As PromptStatus
            Get
                Return _status
            End Get
        End Property

        ''' <summary>The selection (Nothing when nothing was selected).</summary>
        Public ReadOnly Property Value As SelectionSet
            Get
                Return _value
            End Get
        End Property
    End Class

End Namespace
