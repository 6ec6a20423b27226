Imports TaldaNex.Engine.Core.Assets
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing

''' <summary>The content pipeline CLI's jobs, each on data made in a temp folder.</summary>
Public Class ContentPipelineTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder, because xUnit makes a new instance per test; Dispose
    ''' removes it together with everything the CLI wrote there.
    ''' </summary>
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "taldanex_cli_" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The folder exists only once Write or a test has created it, so a test that never wrote
        ' anything has nothing to delete.
        If Directory.Exists(work) Then Directory.Delete(work, True)
    End Sub

    ''' <summary>
    ''' Writes text at a path relative to the work folder, creates any missing folders, and returns
    ''' the full path for use as a CLI argument.
    ''' </summary>
    Private Function Write(relative As String, text As String) As String
        Dim target = Path.Combine(work, relative)
        Directory.CreateDirectory(Path.GetDirectoryName(target))
        File.WriteAllText(target, text)
        Return target
    End Function

    <Fact>
    Public Sub ImportCopiesChangedFilesAndCleans()
        ' One file at the top and one in a subfolder, so the import has to recreate the nested
        ' layout.
        Write("src/a.txt", "a") : Write("src/sub/b.txt", "b")
        Dim src = Path.Combine(work, "src"), out = Path.Combine(work, "out")
        ' The first run copies both files, and the whole output is exactly one line with the
        ' counts.
        Assert.Equal((0, "Import complete. Copied 2, skipped 0." & Environment.NewLine), Cli.Capture("import", "--src", src, "--out", out))
        ' A second run with nothing changed skips both files.
        Assert.Contains("Copied 0, skipped 2.", Cli.Capture("import", "--src", src, "--out", out).Text)
        Write("src/a.txt", "changed")
        ' After a.txt is edited, only that file is copied and b.txt is still skipped.
        Assert.Contains("Copied 1, skipped 1.", Cli.Capture("import", "--src", src, "--out", out).Text)
        Assert.Equal("changed", File.ReadAllText(Path.Combine(out, "a.txt")))
        File.Delete(Path.Combine(src, "sub", "b.txt"))
        ' b.txt is gone from the source, so --clean removes it from the output; the next line
        ' checks that only a.txt and the importer's .crcache.json remain.
        Assert.Equal(0, Cli.Capture("import", "--src", src, "--out", out, "--clean").Code)
        ' Order() sorts the relative paths, so the comparison does not depend on the order in
        ' which the file system lists them.
        Assert.Equal({".crcache.json", "a.txt"}, Directory.GetFiles(out, "*", SearchOption.AllDirectories).Select(Function(f) Path.GetRelativePath(out, f)).Order())
    End Sub

    <Theory>
    <InlineData("none")>
    <InlineData("lz4")>
    Public Sub PackListMountAndBuild(compression As String)
        ' a.txt is one byte while b.txt is 500 repeated characters, which gives the lz4 run
        ' something to compress.
        Write("src/a.txt", "a") : Write("src/sub/b.txt", String.Concat(Enumerable.Repeat("b", 500)))
        Dim src = Path.Combine(work, "src"), pak = Path.Combine(work, "game.crpak"), built = Path.Combine(work, "built.crpak")
        ' The expected listing has one entry per line, with forward slashes and in this order, for
        ' every listing below.
        Dim names = "a.txt" & Environment.NewLine & "sub/b.txt" & Environment.NewLine
        Assert.Equal(0, Cli.Capture("pack", "--input", src, "--pak", pak, "--compression", compression).Code)
        Assert.Equal((0, names), Cli.Capture("list", "--pak", pak))
        ' vfs-list gives the same names whether the mount points at the pak file or, on the next
        ' line, at the source folder.
        Assert.Equal((0, names), Cli.Capture("vfs-list", "--mount", "game", "--path", pak))
        Assert.Equal((0, names), Cli.Capture("vfs-list", "--mount", "game", "--path", src))
        ' build stages the source and packs it in one command, and the result lists the same as
        ' the pak made by the pack command.
        Assert.Equal(0, Cli.Capture("build", "--src", src, "--staging", Path.Combine(work, "stage"), "--pak", built, "--compression", compression).Code)
        Assert.Equal((0, names), Cli.Capture("list", "--pak", built))
    End Sub

    <Fact>
    Public Sub EncodeTextureWritesEachFormatAndRefusesUnknown()
        ' An 8x8 32-bit BMP: file header, info header, then the pixels.
        Dim image = Path.Combine(work, "art.bmp")
        ' Nothing has created the work folder yet in this test, and File.Create needs it to exist.
        Directory.CreateDirectory(work)
        Using w As New BinaryWriter(File.Create(image))
            ' File header: the signature bytes, a total size of 54 + 256, a reserved field of 0,
            ' and pixel data at offset 54, which is 14 header bytes plus 40 info header bytes.
            w.Write(New Byte() {66, 77}) : w.Write(54 + 256) : w.Write(0) : w.Write(54)
            ' Info header: size 40, width 8, height 8, one plane, 32 bits per pixel, then 24 zero
            ' bytes for the remaining fields (4+4+4+2+2+24 = 40).
            w.Write(40) : w.Write(8) : w.Write(8) : w.Write(CShort(1)) : w.Write(CShort(32)) : w.Write(New Byte(23) {})
            ' 8 × 8 pixels × 4 bytes = 256 bytes of pixel data.
            w.Write(Enumerable.Range(0, 256).Select(Function(i) CByte(i)).ToArray())
        End Using
        For Each kind In {"bc7", "bc3", "bc1", "bc5", "rgba8"}
            Dim output = Path.Combine(work, kind & ".ktx2")
            Assert.Equal(0, Cli.Capture("encode-texture", "--in", image, "--out", output, "--format", kind).Code)
            Dim texture = Ktx2Texture.Load(output)
            ' An 8 × 8 image gives a full chain of 4 mip levels (8, 4, 2, 1), and every format is
            ' sRGB except bc5.
            Assert.Equal((kind, 4, kind <> "bc5"), (texture.Encoding.ToString().ToLowerInvariant(), texture.Levels.Count, texture.IsSrgb))
        Next
        ' With no --format given, the encoding comes out as Bc7. --linear clears sRGB, --no-mips
        ' leaves a single level, and --zstd sets Zstd supercompression.
        Assert.Equal(0, Cli.Capture("encode-texture", "--in", image, "--out", Path.Combine(work, "z.ktx2"), "--linear", "--no-mips", "--zstd").Code)
        Dim linear = Ktx2Texture.Load(Path.Combine(work, "z.ktx2"))
        Assert.Equal((Ktx2Encoding.Bc7, 1, False, Ktx2Texture.SupercompressionZstd), (linear.Encoding, linear.Levels.Count, linear.IsSrgb, linear.Supercompression))
        ' An unknown format exits with 1 and prints a single error line that lists the accepted
        ' formats.
        Assert.Equal((1, "Texture encode failed: Unknown --format; use bc7, bc3, bc1, bc5 or rgba8." & Environment.NewLine),
                     Cli.Capture("encode-texture", "--in", image, "--out", Path.Combine(work, "x.ktx2"), "--format", "bc9"))
    End Sub

    <Fact>
    Public Sub ProjectPackageValidatesAndReleaseBuildIsRefused()
        Dim projectPath = Path.Combine(work, "Game.crproject")
        Dim session = ProjectTemplates.CreateProject(projectPath, "Shooter", "shooter")
        ' With no output path, Build returns the path of the package it wrote, and the validate
        ' commands read that package.
        Dim pak = GameProjectBuilder.Build(session, Nothing)
        Dim first = session.Project.Levels(0).Id
        ' The manifest path inside the package is built from the first level's id.
        Assert.StartsWith("Valid level: Combat arena; ", Cli.Capture("validate-level", "--pak", pak, "--manifest", $"levels/{first}/level.crlevel.json").Text)
        ' The shooter template produces two levels.
        Assert.Equal((0, "Valid game: Shooter; 2 levels" & Environment.NewLine), Cli.Capture("validate-game", "--pak", pak))
        Assert.Equal(0, Cli.Capture("check-reachability", "--project", projectPath).Code)
        ' Deleting the package lets the final assertion show that the refused build writes no new
        ' one.
        File.Delete(pak)
        Dim refused = Cli.Capture("build-project", "--project", projectPath)
        Assert.Equal(1, refused.Code)
        ' Without a licence, build-project exits with 1 and its output begins with the refusal
        ' message.
        Assert.StartsWith("Project build failed: Building a release game package requires an active TaldaNex licence.", refused.Text)
        Assert.False(File.Exists(pak))
    End Sub

    <Fact>
    Public Sub ReachabilityLeavesAKeyWithAnNpcBehindItsDoor()
        ' A wall at x = 5 with a "gold" door; the only gold is carried by an NPC east of it.
        Dim map As New GridMap(10, 10)
        map.AddLayer("Floor")
        WorldBuilding.Apply(map, 0, WorldBrush.Floor, 0, 0, 9, 9, Nothing, 0, Nothing, Nothing)
        WorldBuilding.Apply(map, 0, WorldBrush.Wall, 5, 0, 5, 9, Nothing, 0, Nothing, Nothing)
        WorldBuilding.Apply(map, 0, WorldBrush.EraseWalls, 5, 5, 5, 5, Nothing, 0, Nothing, Nothing)
        Dim level As New Scene("Keys")
        level.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1UI, 1.5F, 1.5F, 0))
        Dim door = GameplayAuthoring.CreateItem(GameplayItemKind.Door, 2UI, 5.5F, 5.5F, 0)
        ' The transform is held as a dictionary here, so the door's rotation is set through its ry
        ' key.
        CType(door.Components("TransformComponent"), Dictionary(Of String, Object))("ry") = 90.0F
        level.Entities.Add(door)
        Dim npc = GameplayAuthoring.CreateItem(GameplayItemKind.NPC, 3UI, 8.5F, 2.5F, 0)
        ' The NPC at (8.5, 2.5) is east of the wall and carries the only gold key.
        CType(npc.Components("InventoryComponent"), InventoryComponent).Keys.Add("gold")
        level.Entities.Add(npc)
        ' The health pickup at (8.5, 8.5) is also east of the wall.
        level.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.HealthPickup, 4UI, 8.5F, 8.5F, 0))
        Dim report = LevelReachability.Analyze(level, map, Nothing)
        ' Exactly two issues are reported, in this order: the pickup (4) and then the door (2).
        Assert.Equal({4UI, 2UI}, report.Issues.Select(Function(issue) issue.EntityId))
    End Sub

    <Fact>
    Public Sub HelpListsEveryCommand()
        Dim help = Cli.Capture("--help")
        Assert.Equal(0, help.Code)
        For Each name In ("import pack build list vfs-list validate-level validate-game build-project encode-texture check-reachability generate-lua console-send " &
                "create-lighting-sample create-raytracing-sample smoke check-visual-scripts check-weapon-animations check-weapons check-bindings check-console check-npcs " &
                "check-decals check-armor check-templates check-reflections check-angled-walls check-ambient check-navigation check-textures check-materials " &
                "check-world-materials check-lighting check-raytracing check-animations check-ui").Split(" "c)
            ' Each name must start a line after two spaces and be followed by a space, the layout
            ' of the help table.
            Assert.Matches("(?m)^  " & name & " ", help.Text)
        Next
    End Sub
End Class
