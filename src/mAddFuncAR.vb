' Declares one module function that takes an AutoCAD document, a list of RKVResultObj, an
' RKVAddFuncItem, a tolerance and RKVSettings, and returns a Boolean.
Imports TORTERIO.RKV.RKVBase

Module mAddFuncAR
    ''' <summary>
    ''' Every parameter except Tolerance is ByRef, so reassigning one inside would replace the
    ''' caller's variable.
    ''' </summary>
    Public Function ADDFunc_GenerateARNavPoints(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, _
                                                ByRef RKVObjects As List(Of RKVResultObj), _
                                                ByRef AddFuncItem As RKVAddFuncItem, _
                                                ByVal Tolerance As Double, _
                                                ByRef RkvSettings As RKVSettings) As Boolean
    End Function

End Module
