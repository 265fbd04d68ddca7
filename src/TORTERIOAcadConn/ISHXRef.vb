Imports Teigha.DatabaseServices

Namespace TORTERIOAcadConn

    ''' <summary>
    ''' Xref helpers. Kept minimal: the first-commit files only import this type, they call none of
    ''' its members.
    ''' </summary>
    Public Class ISHXRef

        ''' <summary>
        ''' True when bref is a reference to an external drawing (xref).
        ''' </summary>
        Public Shared Function IsXRefReference(ByVal trAct As Transaction, ByVal bref As BlockReference) As Boolean
            Dim btr As BlockTableRecord = CType(trAct.GetObject(bref.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
            Return btr.IsFromExternalReference
        End Function

    End Class

End Namespace
