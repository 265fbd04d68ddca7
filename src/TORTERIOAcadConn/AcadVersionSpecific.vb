Imports Bricscad.ApplicationServices
Imports BricscadApp

Namespace TORTERIOAcadConn

    ''' <summary>
    ''' Host calls whose form depends on the host version: the COM document and closing a drawing.
    ''' </summary>
    Public Class AcadVersionSpecific

        ''' <summary>
        ''' The COM document (IAcadDocument) of doc. arg2 is accepted for the callers' parameter
        ''' form; its meaning is not derivable from the calls, and it is not used.
        ''' </summary>
        Public Shared Function getAcadDocCOM(ByVal doc As Document, ByVal arg2 As Boolean) As IAcadDocument
            Return CType(doc.GetAcadDocument(), IAcadDocument)
        End Function

        ''' <summary>
        ''' Closes doc: with save it is saved under its own name first, otherwise its changes are
        ''' discarded. docs and discard are accepted for the callers' parameter form.
        ''' </summary>
        Public Shared Sub closeAcadDocument(ByVal docs As DocumentCollection, ByVal doc As Document, ByVal save As Boolean, ByVal discard As Boolean)
            If save Then doc.CloseAndSave(doc.Name) Else doc.CloseAndDiscard()
        End Sub

    End Class

End Namespace
