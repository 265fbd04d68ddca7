Imports Bricscad.ApplicationServices

Namespace TORTERIOAcadConn

    ''' <summary>
    ''' Access to the host application: the active document, the document collection and the
    ''' command line.
    ''' </summary>
    Public Class TORTERIOAcConn

        ''' <summary>
        ''' The active document, or Nothing when no drawing is open.
        ''' </summary>
        Public Shared ReadOnly Property AcadDocument_Current As Document
            Get
                Return Application.DocumentManager.MdiActiveDocument
            End Get
        End Property

        ''' <summary>
        ''' The host's document collection.
        ''' </summary>
        Public Shared ReadOnly Property AcadDocCOLL As DocumentCollection
            Get
                Return Application.DocumentManager
            End Get
        End Property

        ''' <summary>
        ''' Writes msg as is to the command line of the active document, or to the console when no
        ''' document is open. With clearEditor the message starts on a fresh line.
        ''' </summary>
        Public Shared Sub AcSendMessage(ByVal msg As String, Optional ByVal clearEditor As Boolean = False)
            Dim text As String = If(clearEditor, vbLf, "") & msg
            Dim doc As Document = AcadDocument_Current
            If doc IsNot Nothing Then
                doc.Editor.WriteMessage(text)
            Else
                Console.Write(text)
            End If
        End Sub

        ''' <summary>
        ''' Shows the command prompt again on a new line after a function has written to the command
        ''' line.
        ''' </summary>
        Public Shared Sub AcSendCommandPrompt()
            AcSendMessage(vbLf & "Command: ")
        End Sub

        ''' <summary>
        ''' Gives the focus to the drawing before interactive picks; picks are answered on the
        ''' command line, which needs no focus, so it does nothing.
        ''' </summary>
        Public Shared Sub AcSetFocus()
        End Sub

    End Class

End Namespace
