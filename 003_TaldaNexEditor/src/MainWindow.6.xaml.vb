' Handles the editor main window's game-project work: saving visual scripts onto level entities,
' editing script entity bindings, building the game package, launching the separate game runtime,
' showing licence status, and opening the game UI and client settings dialogs. The constructor
' wires the rest together. It sets up logging, mounts the content folder in the virtual file
' system, watches assets, creates an empty editor world and starts the autosave and gizmo timers.
' Script edits go to the scene from CloneActiveScene and reach the level only through
' CommitGameplayScene at the end. PlayProject finds the runtime first, then builds a play-test
' package and starts the runtime process with that package.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports TaldaNex.Editor.Assets
Imports TaldaNex.Editor.GridEditor
Imports TaldaNex.Editor.Logging
Imports TaldaNex.Editor.Rendering
Imports TaldaNex.Editor.Scripting
Imports TaldaNex.Editor.UI
Imports TaldaNex.Engine.Core.Assets
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Licensing
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Rendering.Lighting
Imports Serilog
Imports EngineLogging = TaldaNex.Engine.Core.Logging

Partial Public Class MainWindow
    Inherits Window

    Private ReadOnly _scriptConsoleHistory As New List(Of String)
    Private ReadOnly _undoLevels As New Dictionary(Of String, List(Of EditorSnapshot))
    Private ReadOnly _redoLevels As New Dictionary(Of String, List(Of EditorSnapshot))
    ''' <summary>
    ''' Uses a case-insensitive comparer, so two paths that differ only in letter case count as one
    ''' pending entry.
    ''' </summary>
    Private ReadOnly _pendingAssetChanges As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _environmentCache As New EnvironmentMapCache()
    ''' <summary>
    ''' Exposed through the Runtime property; the constructor gives it an "EditorWorld" world
    ''' holding an empty "Untitled" scene.
    ''' </summary>
    Private _runtime As New EngineRuntime()
    Private _selectedEntityId As UInteger = 0
    Private ReadOnly _recent As New List(Of String)
    Private _dirty As Boolean = False
    Private _overlayVisible As Boolean = False
    ''' <summary>
    ''' The constructor binds this to TextureList.ItemsSource, so items added or removed here appear
    ''' in the list without rebinding.
    ''' </summary>
    Private ReadOnly _textureItems As New ObservableCollection(Of TextureListItem)


    ''' <summary>Persist the active project level's visual script, entity bindings and door targets.</summary>
    Public Sub SaveVisualScript(entityId As UInteger, graph As VisualScriptGraph, graphAsset As String,
                                targetDoor As UInteger,
                                Optional bindings As IDictionary(Of String, UInteger) = Nothing)
        If _projectSession Is Nothing Then Throw New InvalidOperationException("Open a game project first.")
        ' All edits below go to this scene and are committed only by CommitGameplayScene near the
        ' end, so a throw before then skips the commit.
        Dim scene = CloneActiveScene()
        Dim entity = scene.Entities.FirstOrDefault(Function(e) e.Id = entityId)
        If entity Is Nothing Then Throw New InvalidDataException("The script's item no longer exists in this level.")
        VisualScriptCompiler.Compile(graph)
        Dim script = New ScriptComponent()
        Dim existingScript As Object = Nothing
        ' Round-tripping the existing component through JSON, with case-insensitive property
        ' names, gives a typed, separate ScriptComponent. It keeps fields this method does not
        ' overwrite, such as earlier ManagedKeys and, when no bindings are passed, the old
        ' Bindings.
        If entity.Components.TryGetValue("ScriptComponent", existingScript) Then
            script = JsonSerializer.Deserialize(Of ScriptComponent)(
                JsonSerializer.Serialize(existingScript),
                New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True})
        End If
        script.Asset = VisualScriptAssets.LuaPath(graphAsset)
        script.GraphAsset = graphAsset
        script.TargetDoorId = targetDoor
        script.Enabled = True
        ' When bindings is Nothing the existing bindings stay; otherwise they are replaced by a
        ' copy whose names compare case-sensitively.
        If bindings IsNot Nothing Then
            script.Bindings = New Dictionary(Of String, UInteger)(bindings, StringComparer.Ordinal)
        End If
        ' Managed keys only grow here: existing keys plus the Key of every GiveKey or TakeKey
        ' node, deduplicated ignoring case with the first spelling kept. For example, existing
        ' ["Gold"] plus nodes "gold" and "Silver" gives ["Gold", "Silver"].
        script.ManagedKeys = script.ManagedKeys.Concat(
            graph.Nodes.Where(Function(node) node.Kind = VisualNodeKind.GiveKey OrElse node.Kind = VisualNodeKind.TakeKey).Select(Function(node) node.Key)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        entity.Components("ScriptComponent") = script
        ' Each save attaches a fresh ScriptStateComponent in place of any earlier state.
        entity.Components("ScriptStateComponent") = New ScriptStateComponent()
        ' A targetDoor of 0 means no target door. Any other id must name an entity in this level,
        ' and that entity's door is switched to trigger activation.
        If targetDoor <> 0UI Then
            Dim door = scene.Entities.FirstOrDefault(Function(e) e.Id = targetDoor)
            If door Is Nothing Then Throw New InvalidDataException("Choose a target door in this level.")
            Dim component = JsonSerializer.Deserialize(Of DoorComponent)(JsonSerializer.Serialize(door.Components("DoorComponent")),
                                                                        New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True})
            component.Activation = DoorActivation.Trigger
            door.Components("DoorComponent") = component
        End If
        ' Each OpenDoor or CloseDoor node with a non-empty DoorBinding must resolve, through the
        ' bindings chosen above, to a nonzero id of an entity in this level. That entity's door is
        ' then switched to trigger activation.
        For Each node In graph.Nodes.Where(Function(item) (item.Kind = VisualNodeKind.OpenDoor OrElse item.Kind = VisualNodeKind.CloseDoor) AndAlso item.DoorBinding <> "")
            Dim id As UInteger = 0UI
            If Not script.Bindings.TryGetValue(node.DoorBinding, id) OrElse id = 0UI Then
                Throw New InvalidDataException($"Assign the binding '{node.DoorBinding}'.")
            End If
            Dim target = scene.Entities.FirstOrDefault(Function(item) item.Id = id)
            If target Is Nothing Then Throw New InvalidDataException($"Binding '{node.DoorBinding}' needs a door.")
            Dim component = JsonSerializer.Deserialize(Of DoorComponent)(JsonSerializer.Serialize(target.Components("DoorComponent")),
                                                                        New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True})
            component.Activation = DoorActivation.Trigger
            target.Components("DoorComponent") = component
        Next
        ' A throwaway World is built from the edited scene so the validators check the
        ' instantiated result before anything is written.
        Dim validation = New World()
        SceneEcsBridge.Instantiate(validation, scene)
        ' The owner check is told whether the scripted entity has a trigger volume, along with its
        ' target door, bindings and managed keys.
        VisualScriptAssets.ValidateOwner(graph, entity.Components.ContainsKey("TriggerVolumeComponent"), targetDoor, script.Bindings, script.ManagedKeys, validation)
        GameplayPlacement.ValidateActors(ProjectMapEditor.CurrentMap, scene, validation, entityId)
        ' The graph is written only after both validations pass; the scene is committed after it,
        ' and the assets tree is refreshed last so it shows the saved files.
        VisualScriptAssets.Save(_contentRoot, graphAsset, graph)
        CommitGameplayScene(scene, entityId)
        PopulateAssetsTree()
        ProjectMapEditor.SetFeedback("Visual script saved and Lua generated. Build/Play runs the generated script.")
    End Sub

    Private Sub OnEntityBindingsClick(sender As Object, e As RoutedEventArgs)
        Try
            ' Every failure in this handler, including this guard, is caught below and shown in
            ' GameplayValidationText rather than raised.
            If _projectSession Is Nothing OrElse _selectedEntityId = 0 Then Throw New InvalidOperationException("Select an item with an assigned script first.")
            Dim scene = CloneActiveScene()
            ' Single throws when the selected id is not in the cloned scene; that exception goes
            ' to the same catch.
            Dim entity = scene.Entities.Single(Function(item) item.Id = _selectedEntityId)
            Dim existingScript As Object = Nothing
            If Not entity.Components.TryGetValue("ScriptComponent", existingScript) Then Throw New InvalidOperationException("Assign a Lua or visual script first.")
            Dim script = JsonSerializer.Deserialize(Of ScriptComponent)(JsonSerializer.Serialize(existingScript),
                                                                        New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True})
            ' The editor starts from the current bindings and offers every entity in the level,
            ' labelled as "Name (Id)".
            Dim editor = New EntityBindingsEditor(script.Bindings, scene.Entities.Select(Function(item) New KeyValuePair(Of UInteger, String)(item.Id, $"{item.Name} ({item.Id})")))
            Dim dialog = New Window() With {.Owner = Me, .Title = "Script entity bindings", .Width = 460.0R, .Height = 550.0R, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
            Dim panel As New DockPanel()
            Dim apply As New Button() With {.Content = "Apply bindings", .Padding = New Thickness(8.0R), .Margin = New Thickness(8.0R)}
            ' Setting DialogResult closes the dialog and makes ShowDialog return True; closing it
            ' any other way returns False.
            AddHandler apply.Click, Sub() dialog.DialogResult = True
            DockPanel.SetDock(apply, Dock.Bottom)
            panel.Children.Add(apply)
            panel.Children.Add(New ScrollViewer() With {.Content = editor, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
            dialog.Content = panel
            ' On cancel the edited scene is dropped without a commit.
            If Not dialog.ShowDialog() Then Return
            script.Bindings = editor.Values
            entity.Components("ScriptComponent") = script
            ' ApplyScriptSettings runs on the edited scene before it is committed under the
            ' entity's id.
            ApplyScriptSettings(scene, entity)
            CommitGameplayScene(scene, entity.Id)
        Catch failure As Exception
            GameplayValidationText.Text = failure.Message
        End Try
    End Sub

    ''' <summary>
    ''' Stashes the active level and builds the game package. Release builds require a licence;
    ''' play-test builds are written to Build\Playtest beside the project manifest.
    ''' </summary>
    Public Function BuildGameProject(Optional release As Boolean = True) As String
        If _projectSession Is Nothing Then
            Throw New InvalidOperationException("Open or create a game project first.")
        End If

        ' The licence is checked only for release builds; play-test builds skip it.
        If release Then EngineLicense.RequireReleaseLicense()

        StashProjectLevel()
        ' Release builds pass Nothing so the builder picks the output path. A play-test build goes
        ' under the manifest's folder: manifest "Projects\Demo\demo.json" gives
        ' "Projects\Demo\Build\Playtest\game.crpak".
        Dim playPath = If(release, Nothing, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(_projectSession.ManifestPath), "Build", "Playtest", "game.crpak"))
        Dim bakedPath = GameProjectBuilder.Build(_projectSession, playPath)
        ' The dirty flag is cleared after any successful build, play-test builds included.
        SetDirty(False)
        ProjectBuildStatus.Text = If(release, "Built: ", "Built play-test: ") & bakedPath
        EditorLog.Append(ProjectBuildStatus.Text)
        Return bakedPath
    End Function

    ''' <summary>Play the baked package in the separate runtime process.</summary>
    Private Sub OnPlayGameClick(sender As Object, e As RoutedEventArgs)
        PlayProject(False)
    End Sub

    Private Sub OnPlayCurrentLevelClick(sender As Object, e As RoutedEventArgs)
        PlayProject(True)
    End Sub

    Private Sub PlayProject(currentLevel As Boolean)
        Try
            ' The runtime is located before building, so a missing runtime fails without producing
            ' a package.
            Dim runtime = FindGameRuntime()
            Dim gamePak = BuildGameProject(False)
            Dim startInfo As ProcessStartInfo
            ' A runtime found as a .dll is run through the dotnet host with the dll as its first
            ' argument; an .exe is started directly.
            If runtime.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then
                startInfo = New ProcessStartInfo("dotnet")
                startInfo.ArgumentList.Add(runtime)
            Else
                startInfo = New ProcessStartInfo(runtime)
            End If
            startInfo.UseShellExecute = False
            ' The runtime starts in its own folder rather than in the editor's current directory.
            startInfo.WorkingDirectory = System.IO.Path.GetDirectoryName(runtime)
            startInfo.CreateNoWindow = True
            startInfo.ArgumentList.Add("--pak")
            startInfo.ArgumentList.Add(gamePak)
            ' With --level the runtime is given the active project level's name; without it the
            ' whole game is played.
            If currentLevel Then
                startInfo.ArgumentList.Add("--level")
                startInfo.ArgumentList.Add(_activeProjectLevel)
            End If
            ' Each launch gets a new pipe name, e.g. "TaldaNex.Console." plus 32 hex digits from
            ' the GUID's "N" format. The name is kept in _scriptConsolePipe and passed with
            ' --console-pipe.
            _scriptConsolePipe = "TaldaNex.Console." & System.Guid.NewGuid().ToString("N")
            startInfo.ArgumentList.Add("--live-scripts")
            ' --live-scripts points the runtime at the project's content root.
            startInfo.ArgumentList.Add(_projectSession.ContentRoot)
            startInfo.ArgumentList.Add("--console-pipe")
            startInfo.ArgumentList.Add(_scriptConsolePipe)
            ' The process is started and not waited on; its handle is not kept.
            Process.Start(startInfo)
            ProjectBuildStatus.Text = If(currentLevel, "Playing current level", "Playing game")
        Catch failure As Exception
            ' Build and launch failures alike are reported through the status text, the log and a
            ' message box.
            ShowProjectBuildError(failure)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for the runtime in this order: TaldaNex.Game.exe beside the editor, then in a Game
    ''' subfolder, then by walking up the parent folders for a source tree.
    ''' </summary>
    Private Function FindGameRuntime() As String
        Dim sibling = System.IO.Path.Combine(System.AppContext.BaseDirectory, "TaldaNex.Game.exe")
        If System.IO.File.Exists(sibling) Then Return sibling
        Dim packaged = System.IO.Path.Combine(System.AppContext.BaseDirectory, "Game", "TaldaNex.Game.exe")
        If System.IO.File.Exists(packaged) Then Return packaged

        Dim searched = New DirectoryInfo(System.AppContext.BaseDirectory)
        While searched IsNot Nothing
            ' The first ancestor folder holding TaldaNex.Game\TaldaNex.Game.vbproj decides the
            ' outcome. If its built dll is missing, the method throws instead of searching higher
            ' folders.
            If File.Exists(Path.Combine(searched.FullName, "TaldaNex.Game", "TaldaNex.Game.vbproj")) Then
                ' The configuration is Release only when the editor's base path contains a
                ' "Release" folder segment; otherwise Debug.
                Dim configuration = If(AppContext.BaseDirectory.Contains($"{Path.DirectorySeparatorChar}Release{Path.DirectorySeparatorChar}"), "Release", "Debug")
                Dim built = Path.Combine(searched.FullName, "TaldaNex.Game", "bin", configuration, "net8.0-windows10.0.26100.0", "TaldaNex.Game.dll")
                If File.Exists(built) Then Return built
                Throw New FileNotFoundException("Build the solution first so the game runtime is available.", built)
            End If
            searched = searched.Parent
        End While
        Throw New FileNotFoundException("Place TaldaNex.Game next to the editor, or build the solution before using Play.")
    End Function

    Private Sub OnLicenseClick(sender As Object, e As RoutedEventArgs)
        Dim license = New LicenseWindow(Nothing) With {.Owner = Me}
        license.ShowDialog()
        ' Status is refreshed after the dialog closes, whatever the dialog returned.
        UpdateLicenseStatus()
    End Sub

    ''' <summary>The licence changes only release packaging. Authoring and play-testing deliberately bypass it.</summary>
    Private Sub UpdateLicenseStatus()
        Dim status = EngineLicense.Client.Status
        LicenseButton.Content = If(status.IsLicensed, "Licence: active", "Licence: not active")
        ' The note about blocked release builds is appended only when no licence is active.
        LicenseButton.ToolTip = status.Message & If(status.IsLicensed, "", " Release builds are blocked; editing and Play still work.")
        BuildProjectButton.ToolTip = "Save and validate every registered level, then build the release game package." & If(status.IsLicensed, "", " Requires an active licence.")
    End Sub

    Private Sub ShowProjectBuildError(failure As Exception)
        ProjectBuildStatus.Text = "Build/Play failed: " & failure.Message
        EditorLog.Append(ProjectBuildStatus.Text)
        MessageBox.Show(Me, ProjectBuildStatus.Text, "Game project", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Private Sub OnUiBuilderClick(sender As Object, e As RoutedEventArgs)
        If _projectSession Is Nothing Then Return
        Dim window = New GameUiBuilderWindow(_projectSession.Project.Ui, _projectSession.ContentRoot) With {.Owner = Me}
        ' Comparing with True treats a Nothing result like cancel; only accepted edits replace the
        ' project's UI, and with a copy of the dialog's document.
        If window.ShowDialog() = True Then
            _projectSession.Project.Ui = window.Document.Copy()
            SetDirty(True)
            ' The change only marks the project dirty; it is persisted by a later save or build.
            ProjectBuildStatus.Text = "Game UI updated. Save or build the project to keep the screens."
        End If
    End Sub

    Private Sub OnClientConfigClick(sender As Object, e As RoutedEventArgs)
        If _projectSession Is Nothing Then Return
        Dim window = New ClientConfigWindow(_projectSession.Project.ClientConfig,
                                            _projectSession.Project.ExportClientConfig) With {.Owner = Me}
        ' Settings and the export flag are taken only when the dialog returns True.
        If window.ShowDialog() = True Then
            _projectSession.Project.ClientConfig = window.Settings
            _projectSession.Project.ExportClientConfig = window.ExportConfig
            SetDirty(True)
        End If
    End Sub

    Public ReadOnly Property Runtime As EngineRuntime
        Get
            Return _runtime
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        EditorLog.Attach(ConsoleList)
        CommandBindings.Add(New CommandBinding(ApplicationCommands.Save, Sub(s, e) OnSaveSceneClick(s, e)))
        CommandBindings.Add(New CommandBinding(ApplicationCommands.SaveAs, Sub(s, e) OnSaveSceneAsClick(s, e)))
        ' Key presses anywhere in the window go to OnGlobalKeyDown.
        AddHandler KeyDown, AddressOf OnGlobalKeyDown

        Dim logDirectory = Path.Combine(AppContext.BaseDirectory, "Logs")
        Directory.CreateDirectory(logDirectory)
        Dim logPath = Path.Combine(logDirectory, "editor-.log")
        ' Logs at Debug level and above to the console, to a file per day in the Logs folder
        ' (Serilog adds the date before the extension, keeping seven files) and to the editor's
        ' list-box sink.
        EngineLogging.Log.Configure(New EngineLogging.SerilogAdapter(
            New LoggerConfiguration().
                MinimumLevel.Debug().
                Enrich.FromLogContext().
                WriteTo.Console(outputTemplate:="[{Timestamp:HH:mm:ss} {Level:u3}] {Message:lj}{NewLine}{Exception}").
                WriteTo.File(logPath,
                             outputTemplate:="{Timestamp:yyyy-MM-dd HH:mm:ss.fff zzz} [{Level:u3}] {Message:lj}{NewLine}{Exception}",
                             rollingInterval:=RollingInterval.Day,
                             retainedFileCountLimit:=7).
                WriteTo.Sink(New SerilogListBoxSink()).
                CreateLogger()))

        Dim config = EditorStartup.LoadEngineConfig()
        EngineLogging.Log.Logger.Info($"Loaded cfg {config.WindowWidth}x{config.WindowHeight}")
        EditorLog.Attach(ConsoleList)
        EditorStartup.ConfigureLogging()

        _vfs = New SimpleVfs()
        _registry = New SimpleAssetRegistry(_vfs)
        ' Content lives in a Content folder under the editor's base directory and is created on
        ' first run.
        _contentRoot = Path.Combine(AppContext.BaseDirectory, "Content")
        If Not Directory.Exists(_contentRoot) Then
            Directory.CreateDirectory(_contentRoot)
        End If
        ' The folder is mounted before the watcher and asset tree are created, so both see the
        ' mounted content.
        _vfs.Mount(MountName, _contentRoot)
        _watcher = New EditorAssetWatcher(_contentRoot, MountName, _registry)
        AddHandler _watcher.AssetChanged, Sub(changedPath) QueueAssetRefresh(changedPath)
        ' A rename queues a refresh for the new path only.
        AddHandler _watcher.AssetRenamed, Sub(oldPath, newPath) QueueAssetRefresh(newPath)
        PopulateAssetsTree()
        TextureList.ItemsSource = _textureItems
        PopulateTextureList()
        LoadRecent()
        AddHandler Closing, AddressOf OnWindowClosing
        AddHandler Deactivated, AddressOf OnWindowDeactivated

        ' An empty world exists before the outliner and inspector are first filled.
        _runtime.CreateAndActivateWorld("EditorWorld", New Scene("Untitled"))
        RefreshOutliner()
        RefreshRecentScenesMenu()

        ' Autosave ticks every two minutes at background priority, so it yields to input and
        ' rendering work.
        _autosave = New DispatcherTimer(DispatcherPriority.Background) With {.Interval = TimeSpan.FromMinutes(2)}
        AddHandler _autosave.Tick, AddressOf OnAutosaveTick
        _autosave.Start()

        ' Gizmos refresh every 100 ms on the same background priority.
        _gizmoTimer = New DispatcherTimer(DispatcherPriority.Background) With {.Interval = TimeSpan.FromMilliseconds(100)}
        AddHandler _gizmoTimer.Tick, AddressOf OnGizmoTick
        _gizmoTimer.Start()

        AddHandler ProjectMapEditor.MapChanged, Sub() SetDirty(True)
        ' A save request from the map editor saves the whole game project.
        AddHandler ProjectMapEditor.ProjectSaveRequested, Sub() SaveGameProject()
        InitializeGameplayTools()
        UpdateProjectActions()
        LoadInspectorFromSelected()
        UpdateTitle()
    End Sub

    Private Sub OnWindowDeactivated(sender As Object, e As EventArgs)
        ' Losing focus stops the sound preview, so it does not keep playing behind other windows.
        StopSoundPreview()
    End Sub

    Private Sub OnGizmoTick(sender As Object, e As EventArgs)
        UpdateViewportGizmos()
        ' Overlay content is refreshed only while the overlay is marked visible and its window
        ' exists.
        If _overlayVisible AndAlso _overlayWindow IsNot Nothing Then
            UpdateOverlayContent()
        End If
    End Sub
End Class
