''' <summary>
''' The facility-management data of a drawing that saveLog writes into the import log.
''' </summary>
Public Class TORTERIODrawingKonfig
    Public FMSAnlegen As String = ""
    Public FMSLiegID As String = ""
    Public FMSLiegName As String = ""
    Public FMSOBJID As String = ""
    Public FMSOBJName As String = ""
    Public FMSPlannameID As String = ""
    Public FMSPlanname As String = ""
    Public FMSPlanArt As String = ""
    Public FMSPFAD As String = ""
    Public FMSORGNAME As String = ""
End Class

''' <summary>
''' How an object appears in one layout: the layout, its DWF file and a rating (LAYOUT_QUAL).
''' </summary>
Public Class TORTERIOLayoutBewert
    Public dwfName As String = ""
    Public LayoutName As String = ""
    Public Val As Integer = 0
End Class
