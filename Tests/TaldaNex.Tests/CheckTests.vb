Public Class CheckTests
    <Fact>
    Public Sub AmbientSoundsCheckPasses()
        Assert.Equal(0, Cli.Run("check-ambient"))
    End Sub
End Class
