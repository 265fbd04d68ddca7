Imports Bricscad.ApplicationServices
Imports BricscadApp

Namespace TORTERIOAcadConn

    ''' <summary>
    ''' Host calls whose form depends on the host version: the COM document and closing a drawing.
    ''' </summary>
    Public Class AcadVersionSpecific

        ''' <summary>
        ''' The COM document (IAcadDocument) of doc, whether or not it is the active one.
        ''' </summary>
        Public Shared Function getAcadDocCOM(ByVal doc As Document, ByVal activeDocument As Boolean) As IAcadDocument
            Return CType(doc.GetAcadDocument(), IAcadDocument)
        End Function

        ''' <summary>
        ''' Closes doc: with save it is saved under its own name first, otherwise its changes are
        ''' discarded. doc is closed on its own, so docs and discard change nothing.
        ''' </summary>
        Public Shared Sub closeAcadDocument(ByVal docs As DocumentCollection, ByVal doc As Document, ByVal save As Boolean, ByVal discard As Boolean)
            If save Then doc.CloseAndSave(doc.Name) Else doc.CloseAndDiscard()
        End Sub

    End Class

End Namespace
