Imports Bricscad.ApplicationServices

Namespace TORTERIOTools

    ''' <summary>
    ''' The plug-in's message list. Messages get increasing IDs; a run remembers the last ID before
    ''' it starts and later checks and shows only the messages added after it.
    ''' </summary>
    Public Module TORTERIOMessaging

        ''' <summary>
        ''' Kind of a message. Only Error messages make MessagesErrOccured return True.
        ''' </summary>
        Public Enum MsgTypes
            NotSet = 0
            Warning = 1
            [Error] = 2
        End Enum

        ''' <summary>
        ''' One entry of the message list.
        ''' </summary>
        Private Class MessageItem
            Public ID As Long
            Public Msg As String
            Public AddMsg As String
            Public Exc As System.Exception
            Public MsgType As MsgTypes
        End Class

        Private ReadOnly Messages As New List(Of MessageItem)
        Private LastID As Long = 0

        ''' <summary>
        ''' Adds a message to the list. addmsg is the source location (e.g.
        ''' "TORTERIO.RKV.RKVAddFunc.execAddFunc"), Exc an optional exception whose text is shown
        ''' with the message. Without MsgType a message counts as an error. Messages are shown
        ''' together at the end of a run, so showNow and tag change nothing.
        ''' </summary>
        Public Sub MessageAdd(ByVal msg As String, Optional ByVal addmsg As String = "", Optional ByVal Exc As System.Exception = Nothing,
                              Optional ByVal MsgType As MsgTypes = MsgTypes.[Error], Optional ByVal showNow As Boolean = False, Optional ByVal tag As Object = Nothing)
            LastID += 1
            Messages.Add(New MessageItem With {.ID = LastID, .Msg = msg, .AddMsg = addmsg, .Exc = Exc, .MsgType = MsgType})
        End Sub

        ''' <summary>
        ''' ID of the last message added, 0 when there is none yet.
        ''' </summary>
        Public Function MessagesLastID() As Long
            Return LastID
        End Function

        ''' <summary>
        ''' True when an Error message was added after the given message ID.
        ''' </summary>
        Public Function MessagesErrOccured(ByVal MessageVal As Long) As Boolean
            For Each item As MessageItem In Messages
                If item.ID > MessageVal AndAlso item.MsgType = MsgTypes.[Error] Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Lists the messages added after the given message ID on the command line of the active
        ''' document, or on the console when no document is open. Nothing is written when there
        ''' are none.
        ''' </summary>
        Public Sub MessagesShow(ByVal MessageVal As Long)
            Dim sb As New System.Text.StringBuilder
            For Each item As MessageItem In Messages
                If item.ID > MessageVal Then
                    sb.Append(vbLf)
                    Select Case item.MsgType
                        Case MsgTypes.[Error] : sb.Append("Fehler: ")
                        Case MsgTypes.Warning : sb.Append("Warnung: ")
                        Case Else : sb.Append("Hinweis: ")
                    End Select
                    sb.Append(item.Msg)
                    If item.AddMsg <> String.Empty Then sb.Append(" [" & item.AddMsg & "]")
                    If item.Exc IsNot Nothing Then sb.Append(" (" & item.Exc.Message & ")")
                End If
            Next
            If sb.Length = 0 Then Return
            sb.Append(vbLf)

            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            If doc IsNot Nothing Then
                doc.Editor.WriteMessage(sb.ToString)
            Else
                Console.Write(sb.ToString)
            End If
        End Sub

    End Module

End Namespace
