Public Class CheckTests
    <Theory>
    <InlineData("check-ambient")>
    <InlineData("check-ui")>
    Public Sub CheckPasses(command As String)
        Assert.Equal(0, Cli.Run(command))
    End Sub
End Class
