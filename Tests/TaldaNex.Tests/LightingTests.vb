Public Class LightingTests
    <Theory>
    <InlineData("check-lighting")>
    <InlineData("check-raytracing")>
    <InlineData("check-reflections")>
    <InlineData("check-materials")>
    <InlineData("check-world-materials")>
    Public Sub LightingAndMaterialChecksPass(command As String)
        Assert.Equal(0, Cli.Run(command))
    End Sub

    ' The sample commands write Samples/<name> under the working directory, so they run in a temp
    ' folder holding the material maps they copy.
    <Theory>
    <InlineData("create-lighting-sample", "Lighting")>
    <InlineData("create-raytracing-sample", "RayTracing")>
    Public Sub SamplePackageOpensAsAGame(command As String, sample As String)
        Dim folder = Path.Combine(Path.GetTempPath(), "taldanex_sample_" & Guid.NewGuid().ToString("N"))
        Dim maps = Path.Combine(folder, "Samples", "Materials", "Content", "materials")
        Directory.CreateDirectory(maps)
        For Each map In Directory.GetFiles(Path.Combine(Cli.Root, "Samples", "Materials", "Content", "materials"))
            File.Copy(map, Path.Combine(maps, Path.GetFileName(map)))
        Next
        Try
            Assert.Equal(0, RunIn(folder, command))
            Assert.Equal(0, RunIn(folder, "validate-game", "--pak", Path.Combine("Samples", sample, "Build", "game.crpak")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    Private Function RunIn(folder As String, ParamArray args As String()) As Integer
        Try
            Environment.CurrentDirectory = folder
            Environment.ExitCode = 0
            Return ContentPipeline.CLI.Program.Main(args)
        Finally
            Environment.ExitCode = 0
            Environment.CurrentDirectory = Cli.Root
        End Try
    End Function
End Class
