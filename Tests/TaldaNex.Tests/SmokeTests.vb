Imports ContentPipeline.CLI

''' <summary>The CLI's smoke run, and each check module it runs that no command names, from the
''' project's root where the samples lie.</summary>
Public Class SmokeTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test first moves the process's working
    ''' directory to Cli.Root, where the samples are.
    ''' </summary>
    Public Sub New()
        Environment.CurrentDirectory = Cli.Root
    End Sub

    <Fact>
    Public Sub SmokePasses()
        ' Run returns the smoke command's exit code, and 0 means it passed.
        Assert.Equal(0, Cli.Run("smoke"))
    End Sub

    <Fact>
    Public Sub GridGeometryChecksPass()
        ' Each check module passes by returning from Run without throwing.
        GridGeometryChecks.Run()
    End Sub

    <Fact>
    Public Sub WorldBuildingChecksPass()
        WorldBuildingChecks.Run()
    End Sub

    <Fact>
    Public Sub AmmunitionChecksPass()
        AmmunitionChecks.Run()
    End Sub

    <Fact>
    Public Sub CombatEffectsChecksPass()
        CombatEffectsChecks.Run()
    End Sub

    <Fact>
    Public Sub InteractionChecksPass()
        InteractionChecks.Run()
    End Sub

    <Fact>
    Public Sub ProjectChecksPass()
        ProjectChecks.Run()
    End Sub

    <Fact>
    Public Sub CampaignChecksPass()
        CampaignChecks.Run()
    End Sub

    <Fact>
    Public Sub CheckpointChecksPass()
        CheckpointChecks.Run()
    End Sub

    <Fact>
    Public Sub ProgressChecksPass()
        ProgressChecks.Run()
    End Sub

    <Fact>
    Public Sub GamepadChecksPass()
        GamepadChecks.Run()
    End Sub

    <Fact>
    Public Sub InputActionChecksPass()
        InputActionChecks.Run()
    End Sub

    <Fact>
    Public Sub PhysicsChecksPass()
        PhysicsChecks.Run()
    End Sub

    <Fact>
    Public Sub PlatformChecksPass()
        PlatformChecks.Run()
    End Sub

    <Fact>
    Public Sub TriggerChecksPass()
        TriggerChecks.Run()
    End Sub

    <Fact>
    Public Sub AudioChecksPass()
        AudioChecks.Run()
    End Sub
End Class
