' Loads a packaged level from a virtual file system and rejects any level whose data is
' inconsistent. A version-1 JSON manifest names the scene and grid map, both read relative to the
' mount. The map's vertical links and every asset the map cells and scene components reference are
' checked before a PackagedLevel is built. Optional baked light and reflection probes are
' attached. A separate ECS world built from the scene then captures lighting, so that probes the
' lighting settings depend on are confirmed present.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Serialization
Imports TaldaNex.Engine.Rendering.Lighting

Namespace Core.Runtime
Public Module PackagedLevelLoader

    ''' <summary>
    ''' Shared by every manifest read; matching is case-insensitive, so "version" and "Version" keys
    ''' bind the same property.
    ''' </summary>
    Private ReadOnly JsonOptions As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

    ''' <summary>
    ''' inheritedKeys adds key names that count as available when doors and exits are checked, on
    ''' top of the keys the scene itself provides; Nothing means none.
    ''' </summary>
    Public Function Load(vfs As IVirtualFileSystem, mount As String, manifestPath As String, Optional inheritedKeys As IEnumerable(Of String) = Nothing) As PackagedLevel
        If vfs Is Nothing Then Throw New ArgumentNullException(NameOf(vfs))
        Dim manifest = JsonSerializer.Deserialize(Of LevelManifest)(ReadText(vfs, mount, manifestPath), JsonOptions)
        ' Only version 1 is accepted, and a blank scene or map path rejects the manifest before
        ' any other file is opened.
        If manifest Is Nothing OrElse manifest.Version <> 1 OrElse String.IsNullOrWhiteSpace(manifest.Scene) OrElse String.IsNullOrWhiteSpace(manifest.Map) Then
            Throw New InvalidDataException("Level manifest must specify version 1, a scene, and a map.")
        End If
        Dim sceneValue = SceneSerializer.Deserialize(ReadText(vfs, mount, manifest.Scene))
        Dim mapValue = GridMapJson.Deserialize(ReadText(vfs, mount, manifest.Map))
        ' Runs before asset validation, so a broken floor link is reported without touching any
        ' asset file.
        ValidateLayerLinks(mapValue)
        Dim visuals As EntityVisualResources = Nothing
        ' visuals is filled through the ByRef parameter, and the return value holds script sources
        ' keyed by asset path.
        Dim scripts = ValidateAssets(vfs, mount, sceneValue, mapValue, inheritedKeys, visuals)
        Dim level As New PackagedLevel(sceneValue, mapValue, scripts, visuals)
        ' IsNullOrEmpty lets a whitespace-only path through to ReadText, which then throws "Level
        ' path is missing."
        If Not String.IsNullOrEmpty(manifest.LightProbes) Then level.LightingProbes = ProbeGrid.FromJson(ReadText(vfs, mount, manifest.LightProbes))
        If Not String.IsNullOrEmpty(manifest.ReflectionProbes) Then
            ' Reflection probes are read as a stream, so the mount prefix and backslash-to-slash
            ' conversion are done here the same way ReadText does them.
            Using s = vfs.OpenRead($"{mount}:/{manifest.ReflectionProbes.Replace("\", "/")}")
                level.ReflectionProbes = ReflectionProbeSet.Read(s)
            End Using
        End If
        ' A fresh world separate from the one ValidateAssets builds; it is used only to capture
        ' lighting for a map of the loaded width and height.
        Dim lightWorld As New ECS.World()
        SceneEcsBridge.Instantiate(lightWorld, sceneValue)
        Dim lighting = SceneLighting.Capture(lightWorld, mapValue.Width, mapValue.Height)
        ' The cache instance is discarded after Load; when Settings is Nothing the path passed is
        ' Nothing.
        Call New EnvironmentMapCache().Load(vfs, lighting.Settings?.EnvironmentPath)
        ' Indirect lighting, or ray-traced global illumination with ray tracing on, needs baked
        ' light probes; RayGlobalIllumination set with RayTracingEnabled off does not require
        ' them.
        If lighting.Enabled AndAlso (lighting.Settings.IndirectLighting OrElse (lighting.Settings.RayTracingEnabled AndAlso lighting.Settings.RayGlobalIllumination)) AndAlso level.LightingProbes Is Nothing Then
            Throw New InvalidDataException("Level enables indirect lighting but its baked probes are missing. Rebuild the game.")
        End If
        ' The reflection probe setting needs the baked reflection set that the manifest's
        ' ReflectionProbes entry supplies.
        If lighting.Enabled AndAlso lighting.Settings.ReflectionProbes AndAlso level.ReflectionProbes Is Nothing Then
            Throw New InvalidDataException("Level enables reflection probes but its baked reflections are missing. Rebuild the game.")
        End If
        Return level
    End Function

    ''' <summary>
    ''' Checks every cell of every layer so vertical moves land somewhere. A portal needs a portal
    ''' at the same x,y on any layer with a different Z. Stairs need the adjacent layer: StairUp at
    ''' Z needs StairDown at Z+1, and StairDown needs StairUp at Z-1.
    ''' </summary>
    Private Sub ValidateLayerLinks(mapValue As GridMap)
        ' ToDictionary throws ArgumentException when two layers share a Z, so duplicate depths
        ' reject the map.
        Dim byDepth = mapValue.Layers.ToDictionary(Function(layer) layer.Z)

        For Each layer In mapValue.Layers
            For y = 0 To mapValue.Height - 1
                For x = 0 To mapValue.Width - 1
                    Dim flags = layer.GetCell(x, y).Flags
                    ' For example, a portal at (3,4) on Z 0 passes if Z 2 has a portal at (3,4),
                    ' even when Z 1 has none.
                    If (flags And CellFlags.Portal) <> 0 AndAlso
                       Not mapValue.Layers.Any(Function(other) other.Z <> layer.Z AndAlso (other.GetCell(x, y).Flags And CellFlags.Portal) <> 0) Then
                        Throw New InvalidDataException($"Ladder at ({x},{y}) on layer '{layer.Name}' has no linked ladder end on another floor.")
                    End If
                    If (flags And CellFlags.StairUp) <> 0 Then
                        Dim above As GridLayer = Nothing
                        ' OrElse short-circuits, so above is never read when no layer exists at
                        ' Z+1.
                        If Not byDepth.TryGetValue(layer.Z + 1, above) OrElse (above.GetCell(x, y).Flags And CellFlags.StairDown) = 0 Then
                            Throw New InvalidDataException($"Stair up at ({x},{y}) on layer '{layer.Name}' has no matching stair down above.")
                        End If
                    End If
                    If (flags And CellFlags.StairDown) <> 0 Then
                        Dim below As GridLayer = Nothing
                        If Not byDepth.TryGetValue(layer.Z - 1, below) OrElse (below.GetCell(x, y).Flags And CellFlags.StairUp) = 0 Then
                            Throw New InvalidDataException($"Stair down at ({x},{y}) on layer '{layer.Name}' has no matching stair up below.")
                        End If
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Walks map cells, then builds an ECS world from the scene and checks each component type's
    ''' references and authored starting state. One checked set is shared across all calls, so a
    ''' path referenced several times is looked up once. Returns script sources keyed
    ''' case-insensitively by asset path and sets visuals from the same world.
    ''' </summary>
    Private Function ValidateAssets(vfs As IVirtualFileSystem, mount As String,
                                    sceneValue As Scene.Scene,
                                    mapValue As GridMap,
                                    inheritedKeys As IEnumerable(Of String),
                                    ByRef visuals As EntityVisualResources) As IReadOnlyDictionary(Of String, String)
        Dim checked As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        WorldMaterialAssets.ValidateMaps(vfs, mapValue)
        For Each layer In mapValue.Layers
            For Each cell In layer.Cells
                ValidateAsset(vfs, mount, cell.TexturePath, checked)
            Next
        Next
        Dim sceneWorld As New ECS.World
        SceneEcsBridge.Instantiate(sceneWorld, sceneValue)
        Projects.GameplayPlacement.ValidateActors(mapValue, sceneValue, sceneWorld, 0UI)
        ' The key pool is the inherited keys plus inventory keys, script-managed keys and key
        ' pickups, and doors and exits are checked against this union.
        Dim levelKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If inheritedKeys IsNot Nothing Then levelKeys.UnionWith(inheritedKeys)
        For Each item In sceneWorld.Query(Of Components.InventoryComponent)()
            levelKeys.UnionWith(item.Item2.Keys)
        Next
        For Each script In sceneWorld.Query(Of Components.ScriptComponent)()
            levelKeys.UnionWith(script.Item2.ManagedKeys)
        Next
        For Each item In sceneWorld.Query(Of Components.PickupComponent)()
            If item.Item2.Kind = Components.PickupKind.Key Then levelKeys.Add(item.Item2.Key)
        Next
        For Each door In sceneWorld.Query(Of Components.DoorComponent)()
            ' Trigger-activated doors skip the key check even when they name a RequiredKey.
            If door.Item2.Activation <> Components.DoorActivation.Trigger AndAlso
               Not String.IsNullOrWhiteSpace(door.Item2.RequiredKey) AndAlso
               Not levelKeys.Contains(door.Item2.RequiredKey) Then
                Throw New InvalidDataException($"Door {door.Item1.Id} requires missing key '{door.Item2.RequiredKey}'.")
            End If
        Next
        For Each [exit] In sceneWorld.Query(Of Components.ExitComponent)()
            If Not String.IsNullOrWhiteSpace([exit].Item2.RequiredKey) AndAlso Not levelKeys.Contains([exit].Item2.RequiredKey) Then
                Throw New InvalidDataException($"Exit {[exit].Item1.Id} requires missing key '{[exit].Item2.RequiredKey}'.")
            End If
        Next
        For Each checkpoint In sceneWorld.Query(Of Components.CheckpointComponent)()
            ' Checkpoints must start unactivated in the authored level.
            If checkpoint.Item2.Activated Then Throw New InvalidDataException($"Checkpoint {checkpoint.Item1.Id} is already activated in the authored level.")
        Next
        For Each sprite In sceneWorld.Query(Of Components.SpriteComponent)()
            ValidateAsset(vfs, mount, sprite.Item2.TexturePath, checked)
        Next
        ' Deduplicates sound clips, so a clip listed by several GameSounds components is decoded
        ' and counted toward the budget once.
        Dim soundPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Ambient sounds are only checked for existence; they are not decoded or counted toward
        ' the budget.
        For Each ambient In sceneWorld.Query(Of Components.AmbientSoundComponent)().Where(Function(item) item.Item2.Sound <> "")
            ValidateAsset(vfs, mount, ambient.Item2.Sound, checked)
        Next
        Dim soundBytes As Long
        For Each game In sceneWorld.Query(Of Components.GameSoundsComponent)()
            If game.Item2.Music <> "" Then
                ValidateAsset(vfs, mount, game.Item2.Music, checked)
                Try
                    ' Music is opened by its full path, which ValidateAsset has just required to
                    ' carry the mount prefix, and it is not counted toward the sound budget.
                    Audio.MusicDecoder.Validate(vfs.OpenRead(game.Item2.Music), Path.GetExtension(game.Item2.Music), False)
                Catch ex As Exception
                    Throw New InvalidDataException($"Music '{game.Item2.Music}': {ex.Message}", ex)
                End Try
            End If
            For Each path In game.Item2.Paths()
                If soundPaths.Add(path) Then
                    ValidateAsset(vfs, mount, path, checked)
                    Try
                        Using stream = vfs.OpenRead(path)
                            ' The budget counts decoded sample data length, not file size, and
                            ' accumulates across all GameSounds components.
                            soundBytes += Audio.WaveClip.Read(stream).Data.Length
                        End Using
                    Catch ex As Exception
                        Throw New InvalidDataException($"Sound '{path}': {ex.Message}", ex)
                    End Try
                    ' 64 MiB is 67,108,864 bytes; the check runs after each new clip, so the clip
                    ' that crosses the limit fails the load.
                    If soundBytes > 64L * 1024 * 1024 Then Throw New InvalidDataException("Level sounds exceed the 64 MiB decoded audio budget.")
                End If
            Next
        Next
        For Each model In sceneWorld.Query(Of Components.MeshComponent)()
            ValidateAsset(vfs, mount, model.Item2.ModelPath, checked)
        Next
        ' Exactly 128 animated entities pass; 129 are rejected.
        If sceneWorld.Query(Of Components.AnimationComponent)().Count > 128 Then Throw New InvalidDataException("A level supports up to 128 animated entities.")
        For Each materialPath In MaterialAssets.Paths(sceneWorld)
            ValidateAsset(vfs, mount, materialPath, checked)
        Next
        For Each material In sceneWorld.Query(Of Components.MaterialStateComponent)()
            If material.Item2.U <> 0 OrElse material.Item2.V <> 0 Then Throw New InvalidDataException("Authored material state must start at zero; configure UV offsets in Material settings.")
        Next
        ' Built after the mesh and material paths have been checked for existence.
        visuals = New EntityVisualResources(vfs, sceneWorld)
        For Each entry In sceneWorld.Query(Of Components.AnimationStateComponent)()
            Dim animation = entry.Item2
            ' The authored state must equal the defaults: no clip, time 0, playing, looping, speed
            ' 1, not manual and no action.
            If animation.Clip <> "" OrElse animation.Time <> 0 OrElse Not animation.Playing OrElse Not animation.Loop OrElse animation.Speed <> 1 OrElse animation.Manual OrElse animation.Action Then
                Throw New InvalidDataException("Authored animation state must be empty; configure the default clip in Animation settings.")
            End If
        Next
        ' Counts script components, not distinct assets: 64 pass, 65 fail.
        If sceneWorld.Query(Of Components.ScriptComponent)().Count > 64 Then Throw New InvalidDataException("A level supports at most 64 scripts.")
        Dim scripts = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each script In sceneWorld.Query(Of Components.ScriptComponent)()
            ValidateAsset(vfs, mount, script.Item2.Asset, checked)
            ' Each distinct asset is validated and loaded once; entities sharing a script reuse
            ' the entry.
            If Not scripts.ContainsKey(script.Item2.Asset) Then
                scripts.Add(script.Item2.Asset, Scripting.ScriptAssets.Validate(vfs, script.Item2.Asset))
            End If
            Dim state = sceneWorld.GetComponent(Of Components.ScriptStateComponent)(script.Item1)
            If state.Values.Count <> 0 OrElse state.PendingSignals.Count <> 0 Then
                Throw New InvalidDataException($"Script {script.Item1.Id}: authored state/signals must be empty; initialize them in callbacks.")
            End If
        Next
        Return scripts
    End Function

    ''' <summary>
    ''' Blank paths are ignored, and a path already in checkedPaths returns at once. A new path must
    ''' start with "&lt;mount&gt;:/" and exist in vfs. An ArgumentException from Exists is rethrown
    ''' as InvalidDataException naming the path.
    ''' </summary>
    Private Sub ValidateAsset(vfs As IVirtualFileSystem, mount As String, path As String, checkedPaths As HashSet(Of String))
        ' The path is added before it is checked, but any failure throws and ends the load, so a
        ' recorded path is never revisited.
        If String.IsNullOrWhiteSpace(path) OrElse Not checkedPaths.Add(path) Then Return
        If Not path.StartsWith($"{mount}:/", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException($"Asset reference '{path}' must use the '{mount}:/' package mount.")
        Try
            If Not vfs.Exists(path) Then Throw New InvalidDataException($"Missing packaged asset '{path}'.")
        Catch ex As ArgumentException
            Throw New InvalidDataException($"Invalid packaged asset path '{path}'.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes a manifest-relative path and converts backslashes, so "maps\a.json" is opened as
    ''' "&lt;mount&gt;:/maps/a.json".
    ''' </summary>
    Private Function ReadText(vfs As IVirtualFileSystem, mount As String, relativePath As String) As String
        If String.IsNullOrWhiteSpace(mount) OrElse String.IsNullOrWhiteSpace(relativePath) Then Throw New InvalidDataException("Level path is missing.")
        Using stream = vfs.OpenRead($"{mount}:/{relativePath.Replace("\", "/")}")
            Using reader As New StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function
End Module
End Namespace
