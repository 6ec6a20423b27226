Public Class LightingTests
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
            Assert.Equal(0, Cli.RunIn(folder, command))
            Assert.Equal(0, Cli.RunIn(folder, "validate-game", "--pak", Path.Combine("Samples", sample, "Build", "game.crpak")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
