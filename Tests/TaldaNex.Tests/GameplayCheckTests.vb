''' <summary>The CLI's gameplay checks: combat and weapons, NPCs, decals, armor, navigation and
''' angled walls.</summary>
Public Class GameplayCheckTests
    <Fact>
    Public Sub WeaponsCheckPasses()
        Assert.Equal(0, Cli.Run("check-weapons"))
    End Sub

    <Fact>
    Public Sub NpcsCheckPasses()
        Assert.Equal(0, Cli.Run("check-npcs"))
    End Sub

    <Fact>
    Public Sub DecalsCheckPasses()
        Assert.Equal(0, Cli.Run("check-decals"))
    End Sub

    <Fact>
    Public Sub ArmorCheckPasses()
        Assert.Equal(0, Cli.Run("check-armor"))
    End Sub

    <Fact>
    Public Sub NavigationCheckPasses()
        Assert.Equal(0, Cli.Run("check-navigation"))
    End Sub

    <Fact>
    Public Sub AngledWallsCheckPasses()
        Assert.Equal(0, Cli.Run("check-angled-walls"))
    End Sub
End Class
