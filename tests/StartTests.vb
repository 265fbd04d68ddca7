''' <summary>Job 25: StartAddFunc itself.</summary>
Public Class StartTests
    <Fact>
    Public Sub UnknownIdDoesNothing()
        Using b As New Bench
            b.AddFunc("BRABELIX_SUB_CALCCELLID")
            Dim out As New StringWriter
            Console.SetOut(out)
            RKVAddFunc.StartAddFunc(99, b.Settings)
            Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
            Assert.Equal("", out.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub NotImplementedFunctionShowsItsMessage()
        Using b As New Bench
            b.AddFunc("BRABELIX_SUB_GROUPCELLS")
            Assert.Contains("noch nicht implementiert", b.Run())
        End Using
    End Sub
End Class
