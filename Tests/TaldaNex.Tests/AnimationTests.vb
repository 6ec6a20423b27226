Public Class AnimationTests
    <Fact>
    Public Sub AnimationsCheckPasses()
        Assert.Equal(0, Cli.Run("check-animations"))
    End Sub

    <Fact>
    Public Sub WeaponAnimationsCheckPasses()
        Assert.Equal(0, Cli.Run("check-weapon-animations"))
    End Sub
End Class
