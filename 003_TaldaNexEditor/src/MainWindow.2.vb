' Opens editor dialogs for appearance, world materials, level lighting, weapon loadouts, HDR
' environments and sounds, and writes their results into the open project and its active scene.
' World materials are saved as .crmaterial JSON under the project Content folder through a
' temporary file, and overwriting an existing material records an undo snapshot. File change
' notices are gathered into a shared pending set and flushed by a 250 ms background timer. The
' flush repopulates the assets tree and redraws map surfaces only when a changed path is one of
' the current map's materials. Lighting settings are stored on the Player Spawn entity, and the
' lighting preview drops its cached probe and reflection data whenever the map or its surfaces
' change.
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Numerics
Imports System.Text.Json
Imports Vortice.XAudio2
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports TaldaNex.Engine.Rendering
Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Input
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports TaldaNex.Engine.Rendering.Lighting
Imports TaldaNex.Editor.GridEditor
Imports TaldaNex.Editor.Rendering
Imports TaldaNex.Engine.Core.Projects.Content
Imports TaldaNex.Engine.Core.Units
Imports Pixonix.Licensing

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Key of the level being edited; after an undo snapshot is recorded for a material overwrite,
    ''' its entry is removed from the redo history.
    ''' </summary>
    Private _activeProjectLevel As String
    ''' <summary>
    ''' Created on the first queued change; each later change restarts it, so a burst of changes
    ''' ends in a single flush.
    ''' </summary>
    Private _assetRefreshTimer As DispatcherTimer
    ''' <summary>
    ''' Counts only the flushes that actually repopulated the assets tree; flushes with no pending
    ''' paths are not counted.
    ''' </summary>
    Private _AssetTreeRefreshes As Integer
    ''' <summary>
    ''' Probe and reflection preview data handed to the renderer; both are set to Nothing by
    ''' InvalidateLightingPreview, so the next preview is sent without them.
    ''' </summary>
    Private _probePreview As ProbeGrid
    ''' <summary>
    ''' The map the preview data belongs to, compared by reference, so loading another map object
    ''' discards the old preview.
    ''' </summary>
    Private _probePreviewMap As GridMap
    Private _reflectionPreview As ReflectionProbeSet
    ''' <summary>
    ''' Cancels a bake still in progress when the preview is invalidated.
    ''' </summary>
    Private _probeBake As CancellationTokenSource
    Private _LastBakeSummary As String
    Private _soundPreview As GameAudioPlayer
    ''' <summary>
    ''' Ticks every 100 ms while a preview plays and calls OnSoundPreviewTick.
    ''' </summary>
    Private _soundPreviewTimer As DispatcherTimer



    ''' <summary>
    ''' Any failure while building or showing the dialog goes to the gameplay validation text
    ''' instead of propagating.
    ''' </summary>
    Private Sub OnAppearanceClick(sender As Object, e As Windows.RoutedEventArgs)
        Try
            Dim editor = CreateAppearanceEditor()
            editor.Owner = Me
            editor.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            editor.ShowDialog()
        Catch ex As Exception
            GameplayValidationText.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' When materialPath is Nothing, a new asset is created and, if a texture is selected in the
    ''' texture list, that texture becomes its texture. Otherwise the asset is loaded from the VFS.
    ''' The save callback captures the path given here, so saving an opened material overwrites that
    ''' file, while a new one is given a generated file name.
    ''' </summary>
    Public Function CreateWorldMaterialEditor(Optional materialPath As String = Nothing) As WorldMaterialWindow
        If _projectSession Is Nothing Then
            Throw New InvalidOperationException("Open a project before creating a world material.")
        End If
        Dim asset As WorldMaterialAsset =
            If(materialPath Is Nothing, New WorldMaterialAsset(),
               WorldMaterialAssets.Load(_vfs, materialPath))
        If materialPath Is Nothing Then
            Dim texture = TryCast(TextureList.SelectedItem, TextureListItem)
            If texture IsNot Nothing Then
                asset.Settings.TexturePath = texture.VfsPath
            End If
        End If
        Return New WorldMaterialWindow(asset,
            _textureItems.Select(Function(item) item.VfsPath).ToArray(), _vfs,
            Sub(edited) SaveWorldMaterial(edited, materialPath))
    End Function

    ''' <summary>
    ''' Validates the referenced paths before touching disk. A new material gets a file name
    ''' sanitized from its name, and an existing one is overwritten only when its JSON differs. The
    ''' method returns the VFS path as listed in the material list, or the computed path when no
    ''' list entry matches.
    ''' </summary>
    Public Function SaveWorldMaterial(asset As WorldMaterialAsset,
                                      Optional materialPath As String = Nothing) As String
        If _projectSession Is Nothing Then
            Throw New InvalidOperationException("Open a project before saving a world material.")
        End If
        Dim json = WorldMaterialAssets.Serialize(asset)
        MaterialAssets.ValidatePaths(_vfs, asset.Settings.Paths())
        Dim before As EditorSnapshot = Nothing
        If materialPath Is Nothing Then
            ' Characters other than letters, digits, '-' and '_' become '_', and leading or
            ' trailing underscores are trimmed. For example, "Stone Wall!" becomes "Stone_Wall_"
            ' and then "Stone_Wall"; a name made only of symbols falls back to "Material".
            Dim name = New String(asset.Name.Select(
                Function(c) If(Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c, c, "_"c)).ToArray()).Trim("_"c)
            If name = "" Then name = "Material"
            ' Reuses an existing top-level Content folder named Materials in any letter case, so
            ' no second folder differing only in case is created; otherwise it uses
            ' Content/Materials.
            Dim root = If(
                Directory.EnumerateDirectories(_contentRoot).
                    FirstOrDefault(Function(folder) _
                        String.Equals(Path.GetFileName(folder), "Materials", StringComparison.OrdinalIgnoreCase)),
                Path.Combine(_contentRoot, "Materials"))
            materialPath = ToVfs(Path.Combine(root, name & ".crmaterial"))
            Dim suffix = 2
            ' Never overwrites another material: if Stone_Wall.crmaterial exists, Stone_Wall_2 is
            ' tried, then Stone_Wall_3, and so on.
            While File.Exists(WorldMaterialPhysicalPath(materialPath))
                materialPath = ToVfs(Path.Combine(root, $"{name}_{suffix}.crmaterial"))
                suffix += 1
            End While
        Else
            ' Saving identical content returns early without writing, adding history or marking
            ' the project dirty.
            Dim previous = File.ReadAllText(WorldMaterialPhysicalPath(materialPath))
            If previous = json Then Return materialPath
            ' The snapshot is taken before the write and holds the file's previous text, so undo
            ' can restore the old material; new files add no undo entry.
            before = CaptureEditorState()
            before.MaterialFiles.Add(materialPath, previous)
        End If
        WriteWorldMaterial(materialPath, json)
        If before IsNot Nothing Then
            AddHistory(_undoLevels, before)
            _redoLevels.Remove(_activeProjectLevel)
        End If
        PopulateAssetsTree()
        RefreshWorldMaterialSurfaces()
        SetDirty(True)
        Return SelectWorldMaterialItem(materialPath)
    End Function

    ''' <summary>
    ''' Maps a proj:/ VFS path to a full physical path under Content, stripping the six-character
    ''' "proj:/" prefix. It throws when the result escapes the Content folder, for example through
    ''' "..".
    ''' </summary>
    Private Function WorldMaterialPhysicalPath(materialPath As String) As String
        WorldMaterialAssets.ValidatePath(materialPath)
        Dim physicalPath = Path.GetFullPath(
            Path.Combine(_contentRoot, materialPath.Substring("proj:/".Length)))
        ' The trailing separator stops a sibling folder such as "Content2" from passing the prefix
        ' test for "Content".
        Dim roots = Path.TrimEndingDirectorySeparator(Path.GetFullPath(_contentRoot)) & Path.DirectorySeparatorChar
        If Not physicalPath.StartsWith(roots, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("World material must stay inside project Content.")
        End If
        Return physicalPath
    End Function

    ''' <summary>
    ''' Writes the material so that the target file is replaced in one move, never left
    ''' half-written.
    ''' </summary>
    Private Sub WriteWorldMaterial(materialPath As String, json As String)
        ' Round-trips the JSON first, so text that cannot be read back as a material throws before
        ' anything is written.
        WorldMaterialAssets.Deserialize(json)
        Dim physicalPath = WorldMaterialPhysicalPath(materialPath)
        ' The temporary file sits beside the target, so the move stays within one folder; the
        ' random suffix keeps concurrent writes apart.
        Dim tempPath = physicalPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Directory.CreateDirectory(Path.GetDirectoryName(physicalPath))
        Try
            File.WriteAllText(tempPath, json)
            File.Move(tempPath, physicalPath, overwrite:=True)
        Finally
            ' Removes the temporary file when the write or move failed; after a successful move it
            ' no longer exists.
            If File.Exists(tempPath) Then File.Delete(tempPath)
        End Try
    End Sub

    ''' <summary>
    ''' Returns early when the list control is Nothing. When Content is missing the list is emptied.
    ''' The previous selection is restored by path after the items are replaced.
    ''' </summary>
    Private Sub RefreshWorldMaterialList()
        If WorldMaterialList Is Nothing Then Return
        Dim selected = TryCast(WorldMaterialList.SelectedItem, String)
        WorldMaterialList.ItemsSource =
            If(Directory.Exists(_contentRoot),
               Directory.GetFiles(_contentRoot, "*.crmaterial", SearchOption.AllDirectories).Select(
                   Function(file) ToVfs(file)).OrderBy(Function(path) path).ToArray(), Array.Empty(Of String)())
        SelectWorldMaterialItem(selected)
    End Sub

    ''' <summary>
    ''' Matches paths case-insensitively. When nothing matches, the selection is cleared and the
    ''' given path is returned unchanged.
    ''' </summary>
    Private Function SelectWorldMaterialItem(path As String) As String
        Dim item = WorldMaterialList.Items.Cast(Of String)().FirstOrDefault(
            Function(entry) String.Equals(entry, path, StringComparison.OrdinalIgnoreCase))
        WorldMaterialList.SelectedItem = item
        Return If(item, path)
    End Function

    Public ReadOnly Property AssetTreeRefreshes As Integer
        Get
            Return _AssetTreeRefreshes
        End Get
    End Property

    ''' <summary>
    ''' Safe to call off the UI thread: the pending set is guarded by a lock and the timer work is
    ''' marshalled to the dispatcher. A null path is stored as an empty string.
    ''' </summary>
    Private Sub QueueAssetRefresh(path As String)
        SyncLock _pendingAssetChanges
            _pendingAssetChanges.Add(If(path, ""))
        End SyncLock
        Dispatcher.BeginInvoke(CType(
            Sub()
                If _assetRefreshTimer Is Nothing Then
                    _assetRefreshTimer = New DispatcherTimer(DispatcherPriority.Background) With {
                        .Interval = TimeSpan.FromMilliseconds(250)}
                    AddHandler _assetRefreshTimer.Tick, AddressOf FlushAssetRefresh
                End If
                ' Stop then Start restarts the 250 ms interval; changes at 0, 100 and 200 ms
                ' produce one tick at about 450 ms.
                _assetRefreshTimer.Stop()
                _assetRefreshTimer.Start()
            End Sub, [Delegate]))
    End Sub

    Private Sub FlushAssetRefresh(sender As Object, e As EventArgs)
        ' Stopping first makes each tick a single flush until the next change restarts the timer.
        _assetRefreshTimer.Stop()
        Dim changedPaths As String()
        SyncLock _pendingAssetChanges
            ' Takes and clears the pending paths under the lock, so changes that arrive during the
            ' refresh are kept for the next flush.
            changedPaths = _pendingAssetChanges.ToArray()
            _pendingAssetChanges.Clear()
        End SyncLock
        If changedPaths.Length = 0 Then Return
        PopulateAssetsTree()
        _AssetTreeRefreshes += 1
        Dim map = ProjectMapEditor.CurrentMap
        If map IsNot Nothing AndAlso _projectSession IsNot Nothing Then
            Dim materialPaths = WorldMaterialAssets.Paths(map)
            ' Surfaces are rebuilt only when a changed path is a material used by the current map,
            ' and only while a project is open.
            If changedPaths.Any(Function(path) materialPaths.Contains(path)) Then
                RefreshWorldMaterialSurfaces()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads and validates the material before changing any editor state, so a broken material
    ''' throws and leaves the tool and selection as they were. It clears the selected texture,
    ''' selects the material, and switches to the surface brush.
    ''' </summary>
    Public Sub UseWorldMaterial(materialPath As String)
        Dim asset = WorldMaterialAssets.Load(_vfs, materialPath)
        MaterialAssets.ValidatePaths(_vfs, asset.Settings.Paths())
        EditorEvents.SelectedTexturePath = Nothing
        ProjectMapEditor.SetSurfaceMaterial(SelectWorldMaterialItem(materialPath))
        ProjectMapEditor.SetWorldTool(WorldBrush.Surface)
        ProjectMapEditor.SetFeedback(
            "Material selected. Paint existing surfaces, or choose a build tool to create geometry with this material.")
    End Sub

    ''' <summary>
    ''' Order matters: the stale bake is cancelled and dropped first, surfaces are rebuilt next, and
    ''' then the renderer receives fresh lighting without the old probes.
    ''' </summary>
    Private Sub RefreshWorldMaterialSurfaces()
        InvalidateLightingPreview()
        ProjectMapEditor.RefreshSurfaces()
        QueueLightingPreview()
    End Sub

    Private Sub OnNewWorldMaterialClick(sender As Object, e As RoutedEventArgs)
        ShowWorldMaterialEditor(Nothing)
    End Sub

    Private Sub OnEditWorldMaterialClick(sender As Object, e As RoutedEventArgs)
        Dim path = TryCast(WorldMaterialList.SelectedItem, String)
        If path Is Nothing Then
            ProjectMapEditor.SetFeedback("Select a world material first.")
            Return
        End If
        ShowWorldMaterialEditor(path)
    End Sub

    Private Sub ShowWorldMaterialEditor(path As String)
        Try
            Dim editor = CreateWorldMaterialEditor(path)
            editor.Owner = Me
            editor.ShowDialog()
        Catch ex As Exception
            ProjectMapEditor.SetFeedback(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A missing selection is thrown so that it reaches the same feedback path as load or
    ''' validation errors.
    ''' </summary>
    Private Sub OnUseWorldMaterialClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim path = TryCast(WorldMaterialList.SelectedItem, String)
            If path Is Nothing Then Throw New InvalidDataException("Select a world material first.")
            UseWorldMaterial(path)
        Catch ex As Exception
            ProjectMapEditor.SetFeedback(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Hands the dialog a copy of the active world's first lighting settings, or defaults when none
    ''' exist, so edits affect the level only through ApplyLightingSettings. The ray tracing status
    ''' is Nothing when no viewport or render host exists.
    ''' </summary>
    Public Function CreateLightingEditor() As LightingWindow
        If _projectSession Is Nothing Then
            Throw New InvalidOperationException("Open a project to edit level lighting.")
        End If
        Dim settings = _runtime.Worlds.ActiveWorld.World.Query(Of LightingSettingsComponent)().
            Select(Function(pair) pair.Item2.Copy()).FirstOrDefault()
        Return New LightingWindow(
            If(settings, New LightingSettingsComponent()), AddressOf ApplyLightingSettings,
            AddressOf BakeLightingPreviewAsync, ViewportHost.GlobalInstance?.RenderHost?.RayTracingStatus,
            AddressOf ImportEnvironmentFromDialog)
    End Function

    ''' <summary>
    ''' Validates the settings and loads the environment map before cloning the scene, so invalid
    ''' settings or a missing HDR throw without changing the level.
    ''' </summary>
    Public Sub ApplyLightingSettings(settings As LightingSettingsComponent)
        settings.Validate()
        _environmentCache.Load(_vfs, settings.EnvironmentPath)
        Dim scene = CloneActiveScene()
        Dim player = scene.Entities.FirstOrDefault(
            Function(actor) String.Equals(actor.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase))
        If player Is Nothing Then Throw New InvalidDataException("Add a Player Spawn before configuring level lighting.")
        ' Removes the component from every entity, so after the commit exactly one copy exists,
        ' stored as JSON on Player Spawn.
        For Each actor In scene.Entities
            actor.Components.Remove("LightingSettingsComponent")
        Next
        player.Components("LightingSettingsComponent") = JsonSerializer.SerializeToElement(settings)
        CommitGameplayScene(scene, _selectedEntityId)
    End Sub

    Private Sub OnLevelLightingClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim editor = CreateLightingEditor()
            editor.Owner = Me
            editor.ShowDialog()
        Catch ex As Exception
            ProjectMapEditor.SetFeedback(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels any running bake and drops its results; the next QueueLightingPreview sends lighting
    ''' without probes or reflections.
    ''' </summary>
    Private Sub InvalidateLightingPreview()
        _probeBake?.Cancel()
        _probePreview = Nothing
        _reflectionPreview = Nothing
    End Sub

    ''' <summary>
    ''' Builds and applies the preview lighting right away. It does nothing while no map or active
    ''' world exists, and discards preview data that belongs to another map object.
    ''' </summary>
    Private Sub QueueLightingPreview()
        Dim map = ProjectMapEditor.CurrentMap
        Dim world = _runtime.Worlds.ActiveWorld?.World
        If map Is Nothing OrElse world Is Nothing Then Return
        If Not Object.ReferenceEquals(map, _probePreviewMap) Then
            InvalidateLightingPreview()
            _probePreviewMap = map
        End If
        ' Lighting is captured from the ECS world for the map's width and height, and the
        ' environment is resolved through the cache by the settings' path.
        Dim previewLighting = SceneLighting.Capture(world, map.Width, map.Height)
        previewLighting.Environment = _environmentCache.Load(_vfs, previewLighting.Settings?.EnvironmentPath)
        previewLighting.Probes = _probePreview
        previewLighting.Reflections = _reflectionPreview
        ViewportHost.GlobalInstance?.RenderHost?.SetLighting(previewLighting)
    End Sub

    Public Property LastBakeSummary As String
        Get
            Return _LastBakeSummary
        End Get
        Set(value As String)
            _LastBakeSummary = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing after any invalidation, until a bake assigns new data.
    ''' </summary>
    Public ReadOnly Property ReflectionPreview As ReflectionProbeSet
        Get
            Return _reflectionPreview
        End Get
    End Property

    ''' <summary>
    ''' Checks the extension and parses the whole panorama before copying, so an unreadable file is
    ''' never added to the project. The file is imported into the Environments folder and its VFS
    ''' path is returned.
    ''' </summary>
    Public Function ImportEnvironmentAsset(source As String) As String
        If _projectSession Is Nothing Then
            Throw New InvalidOperationException("Open a project before importing an HDR environment.")
        End If
        If Not String.Equals(Path.GetExtension(source), ".hdr", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Choose a Radiance .hdr panorama.")
        End If
        Using stream = File.OpenRead(source)
            EnvironmentMap.Read(stream)
        End Using
        Dim destination = ImportProjectAsset(source, "Environments")
        PopulateAssetsTree()
        Return ToVfs(destination)
    End Function

    ''' <summary>
    ''' Returns Nothing when the dialog is cancelled; otherwise import errors propagate to the
    ''' caller.
    ''' </summary>
    Private Function ImportEnvironmentFromDialog() As String
        Dim dialog As New OpenFileDialog With {
            .Title = "Import HDR environment",
            .Filter = "Radiance HDR panorama|*.hdr"}
        Return If(dialog.ShowDialog(Me) <> True, Nothing, ImportEnvironmentAsset(dialog.FileName))
    End Function

    ''' <summary>
    ''' Single throws when the selected entity id is not in the scene. A missing weapon falls back
    ''' to a default weapon, and a missing loadout starts with that weapon selected.
    ''' </summary>
    Public Function CreateWeaponLoadoutEditor() As WeaponLoadoutWindow
        Dim scene = CloneActiveScene()
        Dim actor = scene.Entities.Single(Function(item) item.Id = _selectedEntityId)
        If Not String.Equals(actor.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Select Player Spawn to edit weapons.")
        End If
        Dim primary = If(AppearanceComponent(Of WeaponComponent)(actor), New WeaponComponent())
        Dim loadout = AppearanceComponent(Of WeaponLoadoutComponent)(actor)
        If loadout Is Nothing Then
            loadout = New WeaponLoadoutComponent With {.SelectedWeaponId = primary.Id}
        End If
        ' The id is captured now, so Apply targets this entity even if the selection changes while
        ' the dialog is open.
        Dim targetId = actor.Id
        Return New WeaponLoadoutWindow(primary, loadout,
            Sub(editedPrimary, editedLoadout) ApplyWeaponLoadout(targetId, editedPrimary, editedLoadout), _projectSession?.ContentRoot)
    End Function

    ''' <summary>
    ''' Validates the loadout against the primary weapon, then checks the edited scene by
    ''' instantiating it into a throwaway World. Any failure throws before the commit, leaving the
    ''' live scene untouched.
    ''' </summary>
    Public Sub ApplyWeaponLoadout(id As UInteger, primary As WeaponComponent, loadout As WeaponLoadoutComponent)
        loadout.Validate(primary)
        Dim scene = CloneActiveScene()
        Dim actor = scene.Entities.Single(Function(item) item.Id = id)
        If Not String.Equals(actor.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Loadouts belong on Player Spawn.")
        End If
        actor.Components("WeaponComponent") = primary
        actor.Components("WeaponLoadoutComponent") = loadout
        SceneEcsBridge.Instantiate(New World(), scene)
        CommitGameplayScene(scene, id)
    End Sub

    Private Sub OnWeaponLoadoutClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim editor = CreateWeaponLoadoutEditor()
            editor.Owner = Me
            editor.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            editor.ShowDialog()
        Catch ex As Exception
            GameplayValidationText.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' In effects mode, only .wav files whose immediate folder is not named "music" are returned.
    ''' For example, Content/sounds/hit.wav is included and Content/music/theme.wav is left out;
    ''' both appear in music mode.
    ''' </summary>
    Private Function ProjectSoundPaths(Optional music As Boolean = False) As String()
        If Not Directory.Exists(_contentRoot) Then Return Array.Empty(Of String)()
        Return Directory.GetFiles(_contentRoot, "*", SearchOption.AllDirectories).
            Where(Function(path)
                      If music Then
                          ' Music includes every .wav, .ogg and .mp3 anywhere under Content.
                          ' Extension tests here ignore case.
                          Return String.Equals(IO.Path.GetExtension(path), ".wav", StringComparison.OrdinalIgnoreCase) OrElse
                                 String.Equals(IO.Path.GetExtension(path), ".ogg", StringComparison.OrdinalIgnoreCase) OrElse
                                 String.Equals(IO.Path.GetExtension(path), ".mp3", StringComparison.OrdinalIgnoreCase)
                      End If
                      Return String.Equals(IO.Path.GetExtension(path), ".wav", StringComparison.OrdinalIgnoreCase) AndAlso
                             Not String.Equals(IO.Path.GetFileName(IO.Path.GetDirectoryName(path)), "music", StringComparison.OrdinalIgnoreCase)
                  End Function).
            Select(Function(path) ToVfs(path)).
            OrderBy(Function(path) path, StringComparer.OrdinalIgnoreCase).ToArray()
    End Function

    Private Sub OnImportSoundClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog With {
            .Title = "Import WAV sound effects",
            .Filter = "WAV sound effects|*.wav",
            .Multiselect = True}
        If dialog.ShowDialog(Me) <> True Then Return
        ' Each file is imported on its own, so one failure shows a message and the rest still
        ' import.
        For Each source In dialog.FileNames
            Try
                ImportSoundAsset(source)
            Catch ex As Exception
                MessageBox.Show(Me, $"Unable to import '{Path.GetFileName(source)}': {ex.Message}", "Import sound")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Loading the clip validates the WAV before it is copied into the sounds folder. The inspector
    ''' is reloaded so the new sound can be chosen at once.
    ''' </summary>
    Public Function ImportSoundAsset(source As String) As String
        If Not String.Equals(Path.GetExtension(source), ".wav", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Choose a WAV sound effect.")
        End If
        WaveClip.Load(source)
        Dim destination = ImportProjectAsset(source, "sounds")
        Dim reference = ToVfs(destination)
        PopulateAssetsTree()
        LoadGameplayInspector()
        ProjectMapEditor.SetFeedback("Sound imported. Select Player Spawn and assign it under Game sounds.")
        Return reference
    End Function

    Private Sub OnImportMusicClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog With {
            .Title = "Import music",
            .Filter = "Music (WAV, OGG Vorbis, MP3)|*.wav;*.ogg;*.mp3",
            .Multiselect = True}
        If dialog.ShowDialog(Me) <> True Then Return
        For Each source In dialog.FileNames
            Try
                ImportMusicAsset(source)
            Catch ex As Exception
                MessageBox.Show(Me, $"Unable to import '{Path.GetFileName(source)}': {ex.Message}", "Import music")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The decoder validates the file using its extension before it is copied into the music
    ''' folder; the VFS path is returned.
    ''' </summary>
    Public Function ImportMusicAsset(source As String) As String
        MusicDecoder.Validate(File.OpenRead(source), Path.GetExtension(source), False)
        Dim destination = ImportProjectAsset(source, "music")
        Dim reference = ToVfs(destination)
        PopulateAssetsTree()
        LoadGameplayInspector()
        ProjectMapEditor.SetFeedback("Music imported. Select Player Spawn and assign it under Game sounds → Music.")
        Return reference
    End Function

    ''' <summary>
    ''' Stops any earlier preview first. Non-.wav files and files in a "music" folder go through the
    ''' music decoder, matching how ProjectSoundPaths classifies them; other files play as effect
    ''' clips. The feedback reports LastError when the player set one.
    ''' </summary>
    Public Sub PreviewSoundAsset(path As String)
        StopSoundPreview()
        _soundPreview = New GameAudioPlayer(Nothing)
        If Not String.Equals(IO.Path.GetExtension(path), ".wav", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(IO.Path.GetFileName(IO.Path.GetDirectoryName(path)), "music", StringComparison.OrdinalIgnoreCase) Then
            _soundPreview.PreviewMusic(File.OpenRead(path), IO.Path.GetExtension(path))
        Else
            _soundPreview.Preview(WaveClip.Load(path))
        End If
        If _soundPreview.LastError IsNot Nothing Then
            ProjectMapEditor.SetFeedback("Sound unavailable: " & _soundPreview.LastError)
        Else
            ProjectMapEditor.SetFeedback("Previewing " & IO.Path.GetFileName(path) &
                ". Assign sounds on Player Spawn under Game sounds.")
        End If
        _soundPreviewTimer = New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(100)}
        AddHandler _soundPreviewTimer.Tick, AddressOf OnSoundPreviewTick
        _soundPreviewTimer.Start()
    End Sub

End Class
