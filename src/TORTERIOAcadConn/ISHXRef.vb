Namespace TORTERIOAcadConn

    ''' <summary>
    ''' Xref helpers; RKVAddFunc imports the type's members.
    ''' </summary>
    Public Class ISHXRef
    End Class

End Namespace
