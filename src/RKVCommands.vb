Imports Teigha.Runtime
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

''' <summary>
''' The plug-in's start: the host runs the command on the active drawing.
''' </summary>
Public Class RKVCommands
    ''' <summary>
    ''' Asks for the add-on function ID on the command line and runs it with the plug-in's
    ''' settings; whether xref drawings are written is the user setting RKVImport_SaveXrefs.
    ''' </summary>
    <CommandMethod("RKVADDFUNC")>
    Public Sub RKVAddFunc()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim res As PromptIntegerResult = doc.Editor.GetInteger(vbLf & "ID der Zusatzfunktion: ")
        If res.Status = PromptStatus.OK Then
            RKV.RKVAddFunc.StartAddFunc(res.Value, New RKV.RKVBase.RKVSettings With {.RKVImport_SaveXrefs = My.Settings.RKVImport_SaveXrefs})
        End If
    End Sub
End Class
