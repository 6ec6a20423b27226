' Packs a project session into one package file. Build compiles every level's visual scripts
' first. It then stages each level's files, baked lighting data and referenced assets into a
' GUID-named directory under Build, and writes the game manifest. It packs that directory to a
' temporary file and reopens the result to validate it. Only then does it move the temporary file,
' and any client config, over the final paths. CopyAsset and AssetDestination share the copied set
' and keep each asset inside the stage. The outer Finally removes the temporary package and the
' stage on success or failure.
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Packaging
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Rendering.Lighting
Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json

Namespace Core.Projects

Public Module GameProjectBuilder
    Public Function Build(
        ByVal session As GameProjectSession,
        Optional ByVal outputPath As String = Nothing) As String

        ' Save runs before anything is staged, because the scene, map and level manifest below are
        ' copied from disk rather than taken from the in-memory documents.
        session.Save()
        Dim buildRoot = Path.Combine(Path.GetDirectoryName(session.ManifestPath), "Build")
        Directory.CreateDirectory(buildRoot)
        ' With no outputPath the package is Build/game.crpak beside the project manifest;
        ' GetFullPath makes either choice absolute for the later Move and error message.
        Dim packagePath = Path.GetFullPath(
            If(outputPath, Path.Combine(buildRoot, "game.crpak")))
        Directory.CreateDirectory(Path.GetDirectoryName(packagePath))

        ' A GUID-named stage keeps separate builds apart; the '.stage-' prefix is what the cleanup
        ' in Finally checks before deleting.
        Dim stage = Path.GetFullPath(Path.Combine(buildRoot,
            ".stage-" & Guid.NewGuid().ToString("N")))
        ' The package is packed under a random name beside the target, so a failure before the
        ' final Move leaves an existing package untouched.
        Dim temporaryPackage = packagePath & "." & Guid.NewGuid().ToString("N") & ".crpak"
        Try
            Directory.CreateDirectory(stage)
            ' When exporting, the client config is named after the package, e.g. game.crpak gives
            ' game.client.json; otherwise the name is empty and ClientDefaults is Nothing.
            Dim game As New GamePackageManifest With {
                .Name = session.Project.Name,
                .StartingLevel = session.Project.StartingLevel,
                .Ui = session.Project.Ui.Copy(),
                .ClientConfigFile = If(session.Project.ExportClientConfig,
                    Path.GetFileNameWithoutExtension(packagePath) & ".client.json", ""),
                .ClientDefaults =
                    If(session.Project.ExportClientConfig, session.Project.ClientConfig, Nothing)}
            ' The project's content folder is mounted as 'proj', which is why AssetDestination
            ' demands the proj:/ prefix.
            Dim source As New SimpleVfs()
            source.Mount("proj", session.ContentRoot)
            ' These sets and the cache live across all levels, so an asset used by several levels
            ' is copied, and music validated, only once.
            Dim copiedAssets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim environmentMaps As New EnvironmentMapCache()
            Dim copiedMusic As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim compiledScripts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            ' First pass: every graph in every level is compiled before anything is staged, so a
            ' broken graph stops the build early and the compiled text is ready for the second
            ' pass.
            For Each level In session.Project.Levels
                Try
                    Dim proto As New ECS.World()
                    SceneEcsBridge.Instantiate(proto, session.Documents(level.Id).Scene)
                    For Each script In proto.Query(Of TaldaNex.Engine.Core.Components.ScriptComponent)()
                        ' Scripts with no graph asset are left for the second pass, which
                        ' validates and copies them as plain script files.
                        If script.Item2.GraphAsset = "" Then Continue For
                        Dim graph = VisualScriptAssets.Load(source, script.Item2.GraphAsset)
                        VisualScriptAssets.ValidateOwner(
                            graph,
                            proto.HasComponent(Of TaldaNex.Engine.Core.Components.TriggerVolumeComponent)(script.Item1),
                            script.Item2.TargetDoorId,
                            script.Item2.Bindings,
                            script.Item2.ManagedKeys,
                            proto)
                        ' Keyed by the script's Asset path, not its graph path; if two entities
                        ' share an Asset, the later compile replaces the earlier one.
                        compiledScripts(script.Item2.Asset) = VisualScriptCompiler.Compile(graph)
                    Next
                Catch ex As Exception
                    ' The level name and 'visual script' locate the failure for the user; the
                    ' original exception stays as InnerException.
                    Throw New InvalidDataException(
                        $"Level '{level.Name}', visual script: {ex.Message}", ex)
                End Try
            Next

            For Each level In session.Project.Levels
                Try
                    Dim levelStage = Path.Combine(stage, "levels", level.Id)
                    Directory.CreateDirectory(levelStage)
                    ' File.Copy without overwrite throws if two levels share an Id, because the
                    ' level folder would already hold these files.
                    File.Copy(session.ScenePath(level.Id), Path.Combine(levelStage, "scene.crscene"))
                    File.Copy(session.MapPath(level.Id), Path.Combine(levelStage, "map.crmap"))
                    File.Copy(
                        Path.Combine(Path.GetDirectoryName(session.ScenePath(level.Id)), "level.crlevel.json"),
                        Path.Combine(levelStage, "level.crlevel.json"))
                    ' Each level entry names its staged manifest by a forward-slash package path,
                    ' independent of the host separator.
                    game.Levels.Add(New GamePackageLevel With {
                        .Id = level.Id,
                        .Name = level.Name,
                        .Manifest = $"levels/{level.Id}/level.crlevel.json"})
                    Dim document = session.Documents(level.Id)
                    WorldMaterialAssets.ValidateMaps(source, document.Map)
                    For Each asset In WorldMaterialAssets.Dependencies(source, document.Map)
                        CopyAsset(asset, source, stage, copiedAssets)
                    Next
                    ' A fresh world built from the scene document drives lighting capture, baking
                    ' and the component queries that find this level's assets.
                    Dim checkWorld As New ECS.World()
                    SceneEcsBridge.Instantiate(checkWorld, document.Scene)
                    Dim scene = SceneLighting.Capture(checkWorld, document.Map.Width, document.Map.Height)
                    If scene.Settings IsNot Nothing AndAlso scene.Settings.EnvironmentPath <> "" Then
                        environmentMaps.Load(source, scene.Settings.EnvironmentPath)
                        CopyAsset(scene.Settings.EnvironmentPath, source, stage, copiedAssets)
                    End If
                    Dim lightProbes As ProbeGrid = Nothing
                    Dim changedLevel As Boolean = False
                    ' A new manifest holding only Scene and Map; it replaces the copied
                    ' level.crlevel.json only when a bake adds probe paths, otherwise the copied
                    ' file stays as it was.
                    Dim levelManifest As New LevelManifest With {
                        .Scene = $"levels/{level.Id}/scene.crscene",
                        .Map = $"levels/{level.Id}/map.crmap"}
                    If scene.Enabled Then
                        ' Light probes are baked when indirect lighting is on, or when ray tracing
                        ' and ray global illumination are both on; RayTracingEnabled alone bakes
                        ' nothing.
                        If scene.Settings.IndirectLighting OrElse
                                (scene.Settings.RayTracingEnabled AndAlso
                                 scene.Settings.RayGlobalIllumination) Then
                            lightProbes = ProbeBaker.Bake(document.Map, checkWorld, source, Nothing)
                            File.WriteAllText(Path.Combine(levelStage, "lighting.crgi"), lightProbes.ToJson())
                            levelManifest.LightProbes = $"levels/{level.Id}/lighting.crgi"
                            changedLevel = True
                        End If
                    End If
                    If scene.Enabled AndAlso scene.Settings.ReflectionProbes Then
                        ' Reflection baking receives the light probes from above, which are
                        ' Nothing when that bake was skipped.
                        Dim reflections = ReflectionProbeBaker.Bake(document.Map, checkWorld, source, lightProbes, Nothing)
                        File.WriteAllBytes(Path.Combine(levelStage, "reflections.crrp"), reflections.ToBytes())
                        levelManifest.ReflectionProbes = $"levels/{level.Id}/reflections.crrp"
                        changedLevel = True
                    End If
                    ' Nothing as options means serializer defaults, so property names keep their
                    ' declared casing, unlike the camel-case game manifest written later.
                    If changedLevel Then
                        File.WriteAllText(
                            Path.Combine(levelStage, "level.crlevel.json"),
                            JsonSerializer.Serialize(levelManifest, DirectCast(Nothing, JsonSerializerOptions)))
                    End If

                    WeaponViewAssets.Load(source, checkWorld)
                    For Each asset In WeaponViewAssets.Paths(checkWorld)
                        CopyAsset(asset, source, stage, copiedAssets)
                    Next

                    For Each sprite In checkWorld.Query(Of TaldaNex.Engine.Core.Components.SpriteComponent)()
                        CopyAsset(sprite.Item2.TexturePath, source, stage, copiedAssets)
                    Next

                    For Each script In checkWorld.Query(Of TaldaNex.Engine.Core.Components.ScriptComponent)()
                        Dim compiled As String = Nothing
                        ' A compiled graph is written, as UTF-8 without a byte-order mark, to the
                        ' script's Asset path, once per path through copiedAssets; scripts with no
                        ' compiled entry are validated and copied as source.
                        If compiledScripts.TryGetValue(script.Item2.Asset, compiled) Then
                            If copiedAssets.Add(script.Item2.Asset) Then
                                Dim scriptDestination = AssetDestination(script.Item2.Asset, stage)
                                Directory.CreateDirectory(Path.GetDirectoryName(scriptDestination))
                                File.WriteAllText(
                                    scriptDestination, compiled, New System.Text.UTF8Encoding(False))
                            End If
                        Else
                            ScriptAssets.Validate(source, script.Item2.Asset)
                            CopyAsset(script.Item2.Asset, source, stage, copiedAssets)
                        End If
                    Next

                    For Each sounds In checkWorld.Query(Of TaldaNex.Engine.Core.Components.GameSoundsComponent)()
                        ' Music is validated once per distinct path across all levels, then every
                        ' path from the component's AllPaths is copied.
                        If sounds.Item2.Music <> "" AndAlso copiedMusic.Add(sounds.Item2.Music) Then
                            TaldaNex.Engine.Core.Audio.MusicDecoder.Validate(
                                source.OpenRead(sounds.Item2.Music),
                                Path.GetExtension(sounds.Item2.Music),
                                True)
                        End If
                        For Each asset In sounds.Item2.AllPaths()
                            CopyAsset(asset, source, stage, copiedAssets)
                        Next
                    Next

                    ' Ambient sounds share copiedMusic with music, so a file already validated as
                    ' music is not decoded again as a loop.
                    For Each ambient In checkWorld.Query(Of TaldaNex.Engine.Core.Components.AmbientSoundComponent)() _
                        .Where(Function(item) item.Item2.Sound <> "")
                        If copiedMusic.Add(ambient.Item2.Sound) Then
                            Using clipStream = source.OpenRead(ambient.Item2.Sound)
                                TaldaNex.Engine.Core.Audio.WaveClip.DecodeLoop(
                                    clipStream,
                                    Path.GetExtension(ambient.Item2.Sound))
                            End Using
                        End If
                        CopyAsset(ambient.Item2.Sound, source, stage, copiedAssets)
                    Next

                    For Each asset In TaldaNex.Engine.Core.Runtime.MaterialAssets.Paths(checkWorld)
                        CopyAsset(asset, source, stage, copiedAssets)
                    Next
                    For Each static3D In checkWorld.Query(Of TaldaNex.Engine.Core.Components.MeshComponent)()
                        CopyAsset(static3D.Item2.ModelPath, source, stage, copiedAssets)
                    Next

                    ' Map cells with blank texture paths are skipped; the rest are copied like any
                    ' other asset.
                    For Each layer In document.Map.Layers
                        For Each cell In layer.Cells
                            If Not String.IsNullOrWhiteSpace(cell.TexturePath) Then CopyAsset(cell.TexturePath, source, stage, copiedAssets)
                        Next
                    Next
                Catch ex As Exception
                    ' Any failure in this level, from a file copy or a validator, is rethrown with
                    ' the level name in front.
                    Throw New InvalidDataException($"Level '{level.Name}': {ex.Message}", ex)
                End Try
            Next

            ' UI images are decoded in full to check their size; a width or height over 8192, e.g.
            ' 8193 by 10, stops the build.
            For Each screen In game.Ui.Screens
                For Each widget In screen.Widgets.Where(Function(item) item.Image <> "")
                    Using stream = source.OpenRead(widget.Image)
                        Dim image = StbImageSharp.ImageResult.FromStream(
                            stream, StbImageSharp.ColorComponents.RedGreenBlueAlpha)
                        If image.Width > 8192 OrElse image.Height > 8192 _
                           Then Throw New InvalidDataException(
                               "UI image exceeds 8192 pixels: " & widget.Image)
                    End Using
                    CopyAsset(widget.Image, source, stage, copiedAssets)
                Next
            Next

            ' The game manifest is validated before it is written and packed.
            GameCampaign.ValidateManifest(game)
            File.WriteAllText(Path.Combine(stage, "game.crgame.json"),
                JsonSerializer.Serialize(game, New JsonSerializerOptions With {
                    .WriteIndented = True,
                    .PropertyNamingPolicy = JsonNamingPolicy.CamelCase}))
            ' The stage is packed with LZ4 into the temporary file, which is mounted and opened as
            ' a campaign; a failure there aborts before the real package is touched, and the mount
            ' is always removed.
            CrPak.Pack(stage, temporaryPackage, CompressionKind.Lz4)
            Dim validationFileSystem As New SimpleVfs()
            validationFileSystem.Mount("proj", temporaryPackage)
            Try
                Using GameCampaign.Open(validationFileSystem, "proj", Nothing)
                End Using
            Finally
                validationFileSystem.Unmount("proj")
            End Try
            ' Built even when export is off and ClientConfigFile is empty; it is used only inside
            ' the export branch and the rollback.
            Dim clientPath = Path.Combine(Path.GetDirectoryName(packagePath), game.ClientConfigFile)
            ' The old config bytes are kept so the config can be restored if replacing the package
            ' fails after the config was already replaced.
            Dim previousClient As Byte() = Nothing
            Dim clientReplaced = False
            Try
                If session.Project.ExportClientConfig Then
                    If File.Exists(clientPath) _
                        Then previousClient = File.ReadAllBytes(clientPath)
                    Dim clientTemporary = temporaryPackage & ".json"
                    Try
                        File.WriteAllText(clientTemporary, session.Project.ClientConfig.ToJson())
                        ' The config goes to a temporary file and is moved over the target with
                        ' overwrite; the Finally deletes the temporary file if the move never
                        ' happened.
                        File.Move(clientTemporary, clientPath, True)
                        clientReplaced = True
                    Finally
                        If File.Exists(clientTemporary) Then File.Delete(clientTemporary)
                    End Try
                End If
                ' Replacing the package is the last step; an IO or access error here rolls back
                ' the client config, deleting it if none existed before, else rewriting its old
                ' bytes.
                File.Move(temporaryPackage, packagePath, True)
            Catch ex As Exception When TypeOf ex Is IOException OrElse
                                       TypeOf ex Is UnauthorizedAccessException
                If clientReplaced Then
                    If previousClient Is Nothing _
                        Then File.Delete(clientPath) _
                        Else File.WriteAllBytes(clientPath, previousClient)
                End If
                ' Other exception types pass through unchanged; these two are rewrapped with a
                ' message saying the previous package remains.
                Throw New IOException(
                    $"Unable to replace '{packagePath}': {ex.Message} " &
                    "The previous package is intact. If this package is running, close the game and build again.",
                    ex)
            End Try
            Return packagePath
        Finally
            ' Runs on success and failure; after a successful Move the temporary file no longer
            ' exists, so only an abandoned one is deleted.
            If File.Exists(temporaryPackage) Then File.Delete(temporaryPackage)
            Dim buildPrefix = Path.TrimEndingDirectorySeparator(
                Path.GetFullPath(buildRoot)) & Path.DirectorySeparatorChar
            ' The stage is deleted recursively only if it lies under the Build folder and carries
            ' the '.stage-' name, so no other directory is removed.
            If stage.StartsWith(buildPrefix, StringComparison.OrdinalIgnoreCase) _
                AndAlso Path.GetFileName(stage).StartsWith(".stage-", StringComparison.Ordinal) _
                AndAlso Directory.Exists(stage) _
                    Then Directory.Delete(stage, True)
        End Try
    End Function

    ''' <summary>
    ''' Copies each virtual path at most once, using the case-insensitive set; FileMode.CreateNew
    ''' throws if the destination exists, so two different paths resolving to one file stop the
    ''' build instead of overwriting.
    ''' </summary>
    Private Sub CopyAsset(
        ByVal virtualPath As String,
        ByVal source As IVirtualFileSystem,
        ByVal stage As String,
        ByVal copied As HashSet(Of String))

        If Not copied.Add(virtualPath) Then Return
        Dim destination = AssetDestination(virtualPath, stage)
        Directory.CreateDirectory(Path.GetDirectoryName(destination))
        Using input = source.OpenRead(virtualPath), output =
            New FileStream(destination, FileMode.CreateNew)
            input.CopyTo(output)
        End Using
    End Sub

    ''' <summary>
    ''' Maps proj:/textures/wall.png to stage/textures/wall.png, rejecting paths outside the mount,
    ''' paths that leave the stage, and paths that would overwrite builder output.
    ''' </summary>
    Private Function AssetDestination(
        ByVal virtualPath As String,
        ByVal stage As String) As String

        If Not virtualPath.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) Then _
            Throw New InvalidDataException(
                $"Asset '{virtualPath}' must use the project mount.")
        ' Forward slashes become the host separator, e.g. proj:/a/b.png gives a\b.png on Windows.
        Dim relative = virtualPath.Substring("proj:/".Length).
            Replace("/"c, Path.DirectorySeparatorChar)
        Dim destination = Path.GetFullPath(Path.Combine(stage, relative))
        Dim root = Path.TrimEndingDirectorySeparator(stage) & Path.DirectorySeparatorChar
        ' Both checks must pass; the '..' segment test rejects even a/../b, which would resolve
        ' inside the stage.
        If Not destination.StartsWith(root, StringComparison.OrdinalIgnoreCase) _
            OrElse relative.Split(Path.DirectorySeparatorChar).Any(Function(part) part = "..") _
                Then Throw New InvalidDataException(
                    $"Invalid asset path '{virtualPath}'.")
        ' The levels folder and game.crgame.json are written by Build itself, so assets may not
        ' claim those paths.
        If relative.StartsWith("levels" & Path.DirectorySeparatorChar,
                StringComparison.OrdinalIgnoreCase) OrElse
            relative.Equals("game.crgame.json", StringComparison.OrdinalIgnoreCase) _
                Then Throw New InvalidDataException(
                    $"Asset '{virtualPath}' conflicts with game metadata.")
        Return destination
    End Function
End Module
End Namespace
