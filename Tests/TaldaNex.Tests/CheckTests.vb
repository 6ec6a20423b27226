''' <summary>Each of the CLI's check commands, run as its user starts it.</summary>
Public Class CheckTests
    ''' <summary>
    ''' Each InlineData runs the whole CLI once with that command, and the check counts as passed
    ''' only when Main returns 0.
    ''' </summary>
    <Theory>
    <InlineData("check-ambient")>
    <InlineData("check-ui")>
    <InlineData("check-weapons")>
    <InlineData("check-weapon-animations")>
    <InlineData("check-npcs")>
    <InlineData("check-decals")>
    <InlineData("check-armor")>
    <InlineData("check-navigation")>
    <InlineData("check-angled-walls")>
    <InlineData("check-animations")>
    <InlineData("check-lighting")>
    <InlineData("check-raytracing")>
    <InlineData("check-reflections")>
    <InlineData("check-materials")>
    <InlineData("check-world-materials")>
    <InlineData("check-textures")>
    <InlineData("check-templates")>
    <InlineData("check-visual-scripts")>
    <InlineData("check-bindings")>
    <InlineData("check-console")>
    Public Sub CheckPasses(command As String)
        ' Only the exit code is checked; whatever the check prints goes to the real console.
        Assert.Equal(0, Cli.Run(command))
    End Sub
End Class
