' Handles the project side of the main editor window: creating, opening, restoring and saving game
' projects, and switching which level of the open project is being edited. ActivateProject points
' the VFS mount, asset registry and watcher at the project's content root, resets per-project
' editor state, then loads the starting level through SwitchProjectLevel. Before another level is
' shown, or before a save or duplicate, StashProjectLevel writes the live ECS world and grid map
' back into the session's level document so unsaved edits are kept. The _updatingProjectLevels
' flag stops the level list from reacting to selection changes that the code itself makes.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.Assets
Imports TaldaNex.Engine.Rendering
Imports TaldaNex.Engine.Rendering.Lighting
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Editor.Assets
Imports TaldaNex.Editor.GridEditor
Imports TaldaNex.Engine.Core.ECS.Components
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Editor.Logging
Imports System.Reflection
Imports System.ComponentModel
Imports System.Text.Json
Imports TaldaNex.Editor.Rendering

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' True only while RefreshProjectLevels rebinds the level list, so OnProjectLevelChanged
    ''' ignores the selection events that rebinding raises.
    ''' </summary>
    Private _updatingProjectLevels As Boolean
    Private _scriptConsolePipe As String
    Private _scriptConsoleHistoryIndex As Integer
    Private _spriteBrushPath As String
    Private _assetDragStart As Point
    ''' <summary>
    ''' Reset to 0 each time a project is activated.
    ''' </summary>
    Private _authoringNextId As UInteger
    Private _registry As SimpleAssetRegistry
    Private _watcher As EditorAssetWatcher
    Private _refreshingOutliner As Boolean
    ''' <summary>
    ''' Scene path of the active level, taken from the session in SwitchProjectLevel.
    ''' </summary>
    Private _currentScenePath As String
    Private _autosave As DispatcherTimer
    Private _gizmoTimer As DispatcherTimer
    Private _overlayWindow As OverlayWindow

    Private Shared ReadOnly GameplayTypes As Type() = {
        GetType(HealthComponent),
        GetType(PlayerMovementComponent),
        GetType(WeaponComponent),
        GetType(CombatEffectsComponent),
        GetType(GameSoundsComponent),
        GetType(InventoryComponent),
        GetType(ArmorComponent),
        GetType(EnemyComponent),
        GetType(NpcComponent),
        GetType(PickupComponent),
        GetType(DoorComponent),
        GetType(ExitComponent),
        GetType(CheckpointComponent),
        GetType(SpriteComponent),
        GetType(RigidBodyComponent),
        GetType(MovingPlatformComponent),
        GetType(TriggerVolumeComponent),
        GetType(ReverbZoneComponent),
        GetType(AmbientSoundComponent),
        GetType(ScriptComponent),
        GetType(LightComponent)
    }

    Public ReadOnly Property ProjectSession As GameProjectSession
        Get
            Return _projectSession
        End Get
    End Property

    ''' <summary>
    ''' The project name comes from the chosen file name without its extension, so
    ''' "MyGame.crproject" gives the project "MyGame".
    ''' </summary>
    Private Sub OnNewProjectClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.SaveFileDialog With {
            .Title = "Create game project in a new folder",
            .Filter = "TaldaNex game project|*.crproject",
            .DefaultExt = ".crproject",
            .FileName = "MyGame.crproject"
        }
        ' The file dialog comes first, so cancelling it returns before the user is asked about
        ' leaving open documents.
        If dialog.ShowDialog(Me) <> True OrElse Not ConfirmLeaveDocuments() Then Return
        Dim template = TemplateWizardWindow.ChooseProjectTemplate(Me)
        If template Is Nothing Then Return
        Try
            ' A failure while creating or activating the project is shown in a message box instead
            ' of propagating.
            Dim session = ProjectTemplates.CreateProject(dialog.FileName, IO.Path.GetFileNameWithoutExtension(dialog.FileName), template)
            ActivateProject(session)
        Catch ex As System.Exception
            MessageBox.Show(Me, ex.Message, "Create project")
        End Try
    End Sub

    Private Sub OnOpenProjectClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {
            .Title = "Open game project",
            .Filter = "TaldaNex game project|*.crproject"
        }
        If dialog.ShowDialog(Me) <> True Then Return
        Try
            OpenGameProject(dialog.FileName)
        Catch ex As System.Exception
            MessageBox.Show(Me, ex.Message, "Open project")
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions from GameProjectSession.Open reach the caller; OnOpenProjectClick catches them
    ''' and shows them to the user.
    ''' </summary>
    Public Sub OpenGameProject(path As String)
        If Not ConfirmLeaveDocuments() Then Return
        ActivateProject(GameProjectSession.Open(path))
    End Sub

    Public Sub RestoreProjectRecovery(path As String)
        If Not ConfirmLeaveDocuments() Then Return
        ActivateProject(GameProjectSession.OpenRecovery(path))
        ' The recovered content is marked dirty, so it counts as unsaved until the user explicitly
        ' saves the project.
        SetDirty(True)
        ProjectBuildStatus.Text = "Recovery opened. Review the levels, then Save project to keep these changes."
    End Sub

    Private Sub OnOpenRecoveryClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {
            .Title = "Restore project recovery",
            .Filter = "TaldaNex recovery|*.crrecovery",
            .CheckFileExists = True
        }
        ' With a project open, the dialog starts in its Autosaves folder, but only if that folder
        ' exists.
        If _projectSession IsNot Nothing Then
            Dim preferred = IO.Path.Combine(_contentRoot, "Autosaves")
            If Directory.Exists(preferred) Then dialog.InitialDirectory = preferred
        End If
        If dialog.ShowDialog(Me) <> True Then Return
        Try
            RestoreProjectRecovery(dialog.FileName)
        Catch ex As System.Exception
            MessageBox.Show(Me, ex.Message, "Restore recovery")
        End Try
    End Sub

    ''' Enables project-only actions when a game project is open.
    Private Sub UpdateProjectActions()
        Dim hasProject = _projectSession IsNot Nothing
        BuildProjectButton.IsEnabled = hasProject
        PlayGameButton.IsEnabled = hasProject
        PlayLevelButton.IsEnabled = hasProject
        UiBuilderButton.IsEnabled = hasProject
        ClientConfigButton.IsEnabled = hasProject
        SaveProjectMenu.IsEnabled = hasProject
        ProjectWelcome.Visibility = If(hasProject, Visibility.Collapsed, Visibility.Visible)
        ' Scene tools are the inverse of the project actions: they are enabled only while no
        ' project is open.
        SceneToolsMenu.IsEnabled = Not hasProject
        ProjectMapEditor.IsEnabled = hasProject
    End Sub

    ''' Opens a project's content root as the active editing context: the content
    ''' root is mounted and the asset registry/watcher re-target onto it, and the
    ''' starting level becomes the active level document.
    Private Sub ActivateProject(session As GameProjectSession)
        StopSoundPreview()
        ' A project switch changes the whole asset state; drop the render resources
        ' of the previous mount instead of carrying its handles across.
        ViewportHost.GlobalInstance?.RenderHost?.ResetProjectContent()
        ' The old watcher is disposed before the old mount is removed. The registry and watcher
        ' are then rebuilt against the new mount, so they never point at the previous content
        ' root.
        _watcher?.Dispose()
        _vfs.Unmount(MountName)
        _contentRoot = session.ContentRoot
        _vfs.Mount(MountName, _contentRoot)
        _registry = New SimpleAssetRegistry(_vfs)
        _watcher = New EditorAssetWatcher(_contentRoot, MountName, _registry)
        AddHandler _watcher.AssetChanged, Sub(p) QueueAssetRefresh(p)
        ' A rename queues a refresh for the new path only.
        AddHandler _watcher.AssetRenamed, Sub(o, n) QueueAssetRefresh(n)
        _projectSession = session
        ' This is cleared before the starting level loads. As a result, StashProjectLevel does not
        ' write the previous project's world into this session, and SwitchProjectLevel cannot skip
        ' the load because an old level id happens to match.
        _activeProjectLevel = Nothing
        _runtime.IsPaused = True
        ' Undo and redo history belongs to the previous project, so both stacks are emptied.
        _undoLevels.Clear()
        _redoLevels.Clear()
        _authoringNextId = 0UI
        _spriteBrushPath = Nothing
        ProjectMapEditor.SetSpritePlacement(Nothing, Nothing)
        EditorEvents.SelectedTexturePath = Nothing
        ProjectMapEditor.SetItemMode(GridEditMode.SelectItem)
        ProjectMapEditor.IsProjectMap = True
        UpdateProjectActions()
        ProjectPanel.IsEnabled = True
        ItemsPanel.IsEnabled = True
        ToolboxTabs.SelectedItem = LevelsTab
        ProjectBuildStatus.Text = "Ready to build " & session.Project.Name
        PopulateAssetsTree()
        PopulateTextureList()
        SwitchProjectLevel(session.Project.StartingLevel)
        ' The dirty flag is cleared last, after the starting level has loaded, so a freshly
        ' activated project starts clean.
        SetDirty(False)
    End Sub

    Private Sub StashProjectLevel()
        ' Does nothing when no project is open or no level is active yet.
        If _projectSession Is Nothing OrElse _activeProjectLevel Is Nothing Then Return
        Dim state = _runtime.Worlds.ActiveWorld
        Dim document = _projectSession.Documents(_activeProjectLevel)
        ' Snapshot writes the ECS world's state into the scene before that scene is stored on the
        ' document. The grid map comes from the map editor instead.
        SceneEcsBridge.Snapshot(state.World, state.Scene)
        document.Scene = state.Scene
        document.Map = ProjectMapEditor.CurrentMap
    End Sub

    ''' Stashes the current level's scene/map and makes [id] the active one.
    Public Sub SwitchProjectLevel(id As String)
        If _projectSession Is Nothing Then Throw New InvalidOperationException("Open a game project first.")
        ' Selecting the level that is already active does nothing.
        If id = _activeProjectLevel Then Return
        Dim document = _projectSession.Documents(id)
        Dim levelWorld As New TaldaNex.Engine.Core.ECS.World
        ' The new level world is built before the current level is stashed. If anything up to this
        ' point throws, the active level and its state are left untouched.
        SceneEcsBridge.Instantiate(levelWorld, document.Scene)
        StashProjectLevel()
        Dim active = _runtime.Worlds.ActiveWorld
        ' The first level opened creates and activates a world named "ProjectEditor". Later
        ' switches reuse the active world and assign it the new scene and level world.
        If active Is Nothing Then
            active = _runtime.CreateAndActivateWorld("ProjectEditor", document.Scene)
        Else
            active.AssignScene(document.Scene, levelWorld)
        End If
        _activeProjectLevel = id
        _currentScenePath = _projectSession.ScenePath(id)
        ' Entity selection is reset to 0 because ids from the previous level's world do not apply.
        _selectedEntityId = 0UI
        ProjectMapEditor.SetMap(document.Map, Nothing)
        ProjectMapEditor.SetItemMode(GridEditMode.SelectItem)
        ' The outliner, inspector, gameplay preview, level list and title are refreshed only after
        ' the new level's state is in place.
        RefreshOutliner()
        LoadInspectorFromSelected()
        RefreshGameplayPreview()
        RefreshProjectLevels()
        UpdateTitle()
    End Sub

    Private Sub RefreshProjectLevels()
        _updatingProjectLevels = True
        Try
            ProjectLevels.ItemsSource = Nothing
            ProjectLevels.ItemsSource = _projectSession.Project.Levels
            ' Selects the entry for the active level, or nothing if no level id matches.
            ProjectLevels.SelectedItem = _projectSession.Project.Levels.FirstOrDefault(Function(level) level.Id = _activeProjectLevel)
            ProjectTitle.Text = _projectSession.Project.Name
            ' Single throws unless exactly one level has the starting level's id.
            StartingLevelText.Text = "Starting level: " & _projectSession.Project.Levels.Single(Function(level) level.Id = _projectSession.Project.StartingLevel).Name
        Finally
            _updatingProjectLevels = False
        End Try
    End Sub

    Private Sub OnProjectLevelChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Skips events raised by RefreshProjectLevels itself, and any event that arrives while no
        ' project is open.
        If _updatingProjectLevels OrElse _projectSession Is Nothing Then Return
        Dim selected = TryCast(ProjectLevels.SelectedItem, ProjectLevel)
        If selected Is Nothing Then Return
        Try
            SwitchProjectLevel(selected.Id)
        Catch ex As System.Exception
            ' On failure the list is rebuilt, which moves the selection back to the level that is
            ' still active.
            RefreshProjectLevels()
            MessageBox.Show(Me, ex.Message, "Switch level")
        End Try
    End Sub

    Public Function SaveGameProject() As Boolean
        If _projectSession Is Nothing Then Return False
        Try
            ' Live edits in the world and map are stashed first, so the save includes them.
            StashProjectLevel()
            _projectSession.Save()
            SetDirty(False)
            ProjectBuildStatus.Text = "Saved project: " & _projectSession.Project.Name
            EditorLog.Append($"Saved game project: {_projectSession.ManifestPath}")
            Return True
        Catch ex As System.Exception
            MessageBox.Show(Me, ex.Message, "Save project")
            ' Failure is reported in a message box and returned as False rather than thrown.
            Return False
        End Try
    End Function

    Private Sub OnSaveProjectClick(sender As Object, e As RoutedEventArgs)
        If _projectSession Is Nothing Then
            MessageBox.Show(Me, "Open or create a game project first.", "Save project")
            Return
        End If
        SaveGameProject()
    End Sub

    Private Sub OnAddLevelClick(sender As Object, e As RoutedEventArgs)
        If _projectSession Is Nothing Then Return
        ' The suggested name is one past the current level count; with 3 levels it is "Level 4".
        Dim levelName = AskLevelName("Add level", $"Level {_projectSession.Project.Levels.Count + 1}")
        If String.IsNullOrEmpty(levelName) Then Return
        Dim template = TemplateWizardWindow.ChooseLevelTemplate(Me)
        If template Is Nothing Then Return
        Dim level = ProjectTemplates.AddLevelFromTemplate(_projectSession, levelName, template)
        ' Switching to the new level also stashes the previous level's edits.
        SwitchProjectLevel(level.Id)
        SetDirty(True)
    End Sub

    Private Sub OnRenameLevelClick(sender As Object, e As RoutedEventArgs)
        If _activeProjectLevel Is Nothing Then Return
        ' The current level is stashed before the prompt; cancelling the rename leaves that stash
        ' in place.
        StashProjectLevel()
        Dim current = _projectSession.Project.Levels.Single(Function(item) item.Id = _activeProjectLevel)
        Dim levelName = AskLevelName("Rename level", current.Name)
        If String.IsNullOrEmpty(levelName) Then Return
        _projectSession.RenameLevel(current.Id, levelName)
        RefreshProjectLevels()
        ' The inspector is reloaded after the level list so it reflects the renamed level.
        LoadInspectorFromSelected()
        SetDirty(True)
    End Sub

    Private Sub OnDuplicateLevelClick(sender As Object, e As RoutedEventArgs)
        If _activeProjectLevel Is Nothing Then Return
        Dim source = _projectSession.Project.Levels.Single(Function(item) item.Id = _activeProjectLevel)
        Dim levelName = AskLevelName("Duplicate level", source.Name & " copy")
        If String.IsNullOrEmpty(levelName) Then Return
        ' The stash runs after the name prompt and before duplicating, so the copy includes the
        ' source level's unsaved edits. The copy then becomes the active level.
        StashProjectLevel()
        Dim copy = _projectSession.DuplicateLevel(source.Id, levelName)
        SwitchProjectLevel(copy.Id)
        SetDirty(True)
    End Sub

End Class
