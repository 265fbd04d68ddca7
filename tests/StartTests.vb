''' <summary>StartAddFunc through the start command, with the plug-in's settings.</summary>
Public Class StartTests
    ''' <summary>
    ''' Runs RKVAddFunc with answer fed in as console input through Bench.OnConsole and returns that
    ''' call's result as a string.
    ''' </summary>
    Private Shared Function RunCommand(answer As String) As String
        Return Bench.OnConsole(answer, Sub() Call New TORTERIO.RKVCommands().RKVAddFunc())
    End Function

    <Fact>
    Public Sub UnknownIdDoesNothing()
        Using b As New Bench
            b.AddFunc("BRABELIX_SUB_GROUPCELLS")
            ' With 99 as the answer, the expected output is only the ID prompt between line feeds,
            ' with nothing added after it.
            Assert.Equal(vbLf & "ID der Zusatzfunktion: " & vbLf, RunCommand("99" & vbLf))
        End Using
    End Sub

    <Fact>
    Public Sub FailingFunctionShowsItsMessages()
        Using b As New Bench
            ' The baseId of 7 reappears as "GewerkID = 7" in the message asserted below.
            b.AddFunc("BRABELIX_SUB_SET_UMFANG", baseId:=7)
            Dim out = RunCommand("1" & vbLf)
            Assert.Contains("Keine Elemente für Basisgewerk abrufbar (GewerkID = 7)", out)
            Assert.Contains("konnte nicht fehlerfrei durchgeführt werden", out)
        End Using
    End Sub
End Class
