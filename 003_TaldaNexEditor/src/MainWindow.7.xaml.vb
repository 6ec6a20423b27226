' Handles the editor window's bookkeeping and entity editing: viewport gizmo overlays, the title
' and dirty flag, timed autosaves and recovery snapshots, the recent-scenes list, shutdown, the
' outliner and transform inspector, adding and deleting entities, applying transforms and saving.
' Most handlers branch on _projectSession: when a project is open, edits go through staged scenes,
' grid rules and project saves, and otherwise they act directly on the active world and a JSON
' scene file. _selectedEntityId is shared by every handler, with 0 meaning no selection.
' RefreshOutliner rebuilds the list and then reloads the inspector, and SetDirty always refreshes
' the window title.
Imports System.Numerics
Imports System.IO
Imports System.Text.Json
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports TaldaNex.Editor.Logging
Imports System.ComponentModel
Imports TaldaNex.Editor.Rendering
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>Draw corner-targeting gizmos for all world entities with TransformComponent.</summary>
    Private Sub UpdateViewportGizmos()
        ' Gizmos are only drawn for plain scenes, so nothing is pushed to the viewport while a
        ' project is open.
        If _projectSession IsNot Nothing Then
            Return
        End If

        Dim world = _runtime.Worlds.ActiveWorld
        If world Is Nothing Then Return

        ' Collect world-space positions for ALL entities (not just selected)
        Dim gizmoPoints As New List(Of System.Drawing.PointF)
        For Each ent In world.World.Query(Of TaldaNex.Engine.Core.Components.TransformComponent)()
            Dim t = ent.Item2
            ' Sanity clamp — extremely large positions are likely bogus
            Dim gx = Math.Max(-0.95F, Math.Min(0.95F, t.Px * 0.1F))
            Dim gy = Math.Max(-0.95F, Math.Min(0.95F, -t.Py * 0.1F))
            gizmoPoints.Add(New System.Drawing.PointF(gx, gy))
        Next

        ' Highlight selected entity with a slightly different treatment
        If _selectedEntityId <> 0 Then
            ' The selected entity was already added by the query loop, so its point goes into the
            ' list a second time here using the same mapping.
            Dim selTransform As TaldaNex.Engine.Core.Components.TransformComponent = Nothing
            Dim selEntity = New Engine.Core.ECS.Entity(_selectedEntityId)
            If world.World.TryGetComponent(selEntity, selTransform) Then
                Dim gx = Math.Max(-0.95F, Math.Min(0.95F, selTransform.Px * 0.1F))
                Dim gy = Math.Max(-0.95F, Math.Min(0.95F, -selTransform.Py * 0.1F))
                gizmoPoints.Add(New System.Drawing.PointF(gx, gy))
            End If
        End If

        ' Find the ViewportHost in the visual tree and push gizmo data
        Dim hosts = FindVisualChildren(Of ViewportHost)(Me)
        ' Inside each host's RootGrid, only the first Dx12HwndHost child receives data, because
        ' the Exit For below stops the scan of that grid.
        For Each host In hosts
            Dim rootGrid = TryCast(host.FindName("RootGrid"), System.Windows.Controls.Grid)
            If rootGrid Is Nothing Then Continue For
            For Each child As UIElement In rootGrid.Children
                Dim dx12 = TryCast(child, Dx12HwndHost)
                If dx12 Is Nothing Then Continue For
                ' 2D overlay gizmo points - green corner brackets
                dx12.SetGizmoPoints(gizmoPoints)

                ' 3D waypoint markers - rendered in the DX12 scene via GizmoPass
                If _selectedEntityId <> 0 Then
                    ' The 3D marker is built from the selected entity's transform with the same
                    ' clamped mapping and a fixed size of 0.09, and it is sent as a one-item list.
                    Dim selTransform As TaldaNex.Engine.Core.Components.TransformComponent = Nothing
                    Dim selEntity = New Engine.Core.ECS.Entity(_selectedEntityId)
                    If world.World.TryGetComponent(selEntity, selTransform) Then
                        Dim gx = Math.Max(-0.95F, Math.Min(0.95F, selTransform.Px * 0.1F))
                        Dim gy = Math.Max(-0.95F, Math.Min(0.95F, -selTransform.Py * 0.1F))
                        Dim inst = New Engine.Rendering.DX12.GizmoPass.GizmoInstance With {
                            .X = gx, .Y = gy, .Size = 0.09F
                        }
                        dx12.SetGizmoInstances(New List(Of Engine.Rendering.DX12.GizmoPass.GizmoInstance) From {inst})
                    End If
                End If

                Exit For
            Next
        Next
    End Sub

    Private Sub SetDirty(isDirty As Boolean)
        _dirty = isDirty
        UpdateTitle()
    End Sub

    Private Sub UpdateTitle()
        ' In scene mode the title shows the file name, or "Untitled" when there is no path. In
        ' project mode it shows "Project / Level", and an unknown level id leaves the part after
        ' the slash empty, giving for example "TaldaNex Editor - Demo / *".
        Dim sceneName = If(String.IsNullOrEmpty(_currentScenePath), "Untitled", Path.GetFileName(_currentScenePath))
        If _projectSession IsNot Nothing Then
            Dim level = _projectSession.Project.Levels.FirstOrDefault(Function(item) item.Id = _activeProjectLevel)
            sceneName = $"{_projectSession.Project.Name} / {level?.Name}"
        End If
        Dim dirtyMark = If(_dirty, "*", "")
        Title = $"TaldaNex Editor - {sceneName}{dirtyMark}"
    End Sub

    Private Sub OnAutosaveTick(sender As Object, e As EventArgs)
        ' Autosave only runs when there are unsaved changes, and it never clears _dirty, so each
        ' tick writes a new snapshot until a real save happens.
        If Not _dirty Then Return

        If _projectSession IsNot Nothing Then
            Try
                Dim autosaveDir = Path.Combine(_contentRoot, "Autosaves")
                Directory.CreateDirectory(autosaveDir)
                ' The UTC stamp has millisecond resolution and a fixed-width format, so sorting
                ' the names descending puts the newest first. Skip(10) keeps ten snapshots and
                ' deletes the rest.
                SaveProjectRecovery(Path.Combine(autosaveDir, $"project_{DateTime.UtcNow:yyyyMMdd_HHmmss_fff}.crrecovery"))
                ' A failed delete here goes to the outer Catch, which stops the remaining
                ' deletions and logs a recovery failure.
                For Each oldSnapshot In Directory.GetFiles(autosaveDir, "project_*.crrecovery").
                OrderByDescending(Function(item) item).Skip(10)
                    File.Delete(oldSnapshot)
                Next
            Catch ex As Exception
                EditorLog.Append($"Project recovery failed: {ex.Message}")
            End Try
            Return
        End If

        Dim world = _runtime.Worlds.ActiveWorld
        ' Scene autosaves need an active world that has a Scene. In that case they are keyed by
        ' the scene's Guid in "N" format plus a local timestamp to the second.
        If world?.Scene Is Nothing Then Return

        Dim autosaveDir2 = Path.Combine(_contentRoot, "Autosaves")
        Directory.CreateDirectory(autosaveDir2)
        Dim sceneKey = world.Scene.Id.ToString("N")
        Dim stamp = DateTime.Now.ToString("yyyyMMdd_HHmmss")
        Dim autosavePath = Path.Combine(autosaveDir2, $"{sceneKey}_{stamp}.json")

        Try
            ' Cleanup only runs after a successful save. A False result logs nothing and deletes
            ' nothing.
            If _runtime.SaveActiveSceneToJson(autosavePath) Then
                EditorLog.Append($"Autosaved: {autosavePath}")

                ' Cleanup old autosaves (keep newest 10 for this scene)
                Dim oldFiles = Directory.GetFiles(autosaveDir2, $"{sceneKey}_*.json")
                ' This keeps the ten newest autosaves for this scene only. Each delete swallows
                ' its own errors, so one locked file does not stop the others.
                Dim toDelete = oldFiles.OrderByDescending(Function(p) p).Skip(10).ToArray()
                For Each oldFile In toDelete
                    Try
                        File.Delete(oldFile)
                    Catch
                    End Try
                Next
            End If
        Catch ex As Exception
            EditorLog.Append($"Autosave failed: {ex.Message}")
        End Try
    End Sub

    Public Sub SaveProjectRecovery(path As String)
        ' This throws instead of returning quietly, so callers outside project mode get an
        ' exception. The stash runs before SaveRecovery, so the snapshot is taken after it.
        If _projectSession Is Nothing Then Throw New InvalidOperationException("Open a project before creating a recovery snapshot.")
        StashProjectLevel()
        _projectSession.SaveRecovery(path)
        EditorLog.Append($"Saved project recovery: {path}")
    End Sub


    Private Function RecentFilePath() As String
        ' The recent list lives under the user's roaming application-data folder, and the folder
        ' is created on each call so the later read or write can assume it exists.
        Dim root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaldaNexEditor")
        Directory.CreateDirectory(root)
        Return Path.Combine(root, "recent.json")
    End Function

    Private Sub LoadRecent()
        ' Any read or parse error is ignored and leaves _recent unchanged. A null result after a
        ' successful read leaves the list empty.
        Try
            Dim p = RecentFilePath()
            If File.Exists(p) Then
                Dim json = File.ReadAllText(p)
                Dim items = JsonSerializer.Deserialize(Of List(Of String))(json)
                _recent.Clear()
                If items IsNot Nothing Then _recent.AddRange(items)
            End If
        Catch
        End Try
    End Sub

    Private Sub SaveRecent()
        Try
            Dim p = RecentFilePath()
            ' Write errors are ignored, so a failed save just loses the recent list for the next
            ' session.
            Dim json = JsonSerializer.Serialize(_recent)
            File.WriteAllText(p, json)
        Catch
        End Try
    End Sub

    Private Sub OnWindowClosing(sender As Object, e As CancelEventArgs)
        ' Ask before discarding unsaved changes
        If Not ConfirmLeaveDocuments() Then
            e.Cancel = True
            Return
        End If

        StopSoundPreview()
        _watcher?.Dispose()
        _autosave?.Stop()
        _gizmoTimer?.Stop()
        If _overlayWindow IsNot Nothing Then
            _overlayWindow.Close()
            _overlayWindow = Nothing
        End If
        SaveRecent()
        ViewportHost.Cleanup()
    End Sub

    Private Sub RefreshRecentScenesMenu()
        RecentScenesMenu.Items.Clear()
        For Each p In _recent
            Dim pathValue = p ' capture
            ' Each menu item opens the path held in its own pathValue when clicked.
            Dim item As New MenuItem With {.Header = pathValue}
            AddHandler item.Click, Sub(s2, e2) OpenScene(pathValue)
            RecentScenesMenu.Items.Add(item)
        Next
        If RecentScenesMenu.Items.Count = 0 Then
            ' A disabled "(None)" entry keeps the submenu from appearing blank.
            Dim none As New MenuItem With {.Header = "(None)", .IsEnabled = False}
            RecentScenesMenu.Items.Add(none)
        End If
    End Sub

    Private Sub AddRecent(path As String)
        If String.IsNullOrEmpty(path) Then Return
        ' Matches are removed ignoring case, then the path moves to the front and the list is
        ' capped at ten. For example, adding a new path to a full list of ten gives eleven, and
        ' the oldest one is dropped.
        _recent.RemoveAll(Function(x) String.Equals(x, path, StringComparison.OrdinalIgnoreCase))
        _recent.Insert(0, path)
        If _recent.Count > 10 Then _recent.RemoveAt(_recent.Count - 1)
        RefreshRecentScenesMenu()
    End Sub

    Private Sub OpenScene(path As String)
        If _projectSession IsNot Nothing Then
            ' Single scene files cannot be opened while a project session is active.
            MessageBox.Show(Me, "Use the Levels panel to switch project levels. Open Game Project loads another project.", "Project levels")
            Return
        End If
        If Not ConfirmLeaveDocuments() Then Return
        ' On a successful load, selection and the dirty flag are reset and the path becomes the
        ' current scene. On failure, none of the editor state changes.
        Dim s = _runtime.LoadSceneFromJson(path, Nothing)
        If s IsNot Nothing Then
            ProjectMapEditor.IsEnabled = True
            _currentScenePath = path
            _selectedEntityId = 0
            SetDirty(False)
            EditorLog.Append($"Loaded scene: {s.Name}")
            AddRecent(path)
            RefreshOutliner()
        Else
            MessageBox.Show("Failed to load scene.")
        End If
    End Sub

    Private Sub RefreshOutliner()
        ' Save current selection before clearing
        Dim savedId = _selectedEntityId
        ' While this flag is set, OnOutlinerSelectionChanged ignores the changes made by Clear and
        ' Add, so _selectedEntityId survives the rebuild. Finally resets the flag even on the
        ' early Return.
        _refreshingOutliner = True
        Try
            OutlinerList.Items.Clear()
            Dim world = _runtime.Worlds.ActiveWorld
            ' This Return leaves the list empty and skips the inspector reload after End Try.
            If world Is Nothing OrElse world.Scene Is Nothing OrElse world.Scene.Entities Is Nothing Then Return
            For Each se In world.Scene.Entities
                Dim itemEntity As New ListBoxItem
                itemEntity.Content = If(String.IsNullOrEmpty(se.Name), $"Entity_{se.Id}", se.Name)
                itemEntity.Tag = se.Id
                Dim item As ListBoxItem = itemEntity
                OutlinerList.Items.Add(item)
                ' Restore selection instead of defaulting to the first item
                If se.Id = savedId Then
                    OutlinerList.SelectedItem = item
                End If
            Next
        Finally
            _refreshingOutliner = False
        End Try
        ' Load inspector for whatever item is now selected
        LoadInspectorFromSelected()
    End Sub

    Private Sub LoadInspectorFromSelected()
        LoadGameplayInspector()
        ApplyTransformButton.IsEnabled = _selectedEntityId <> 0UI
        DeleteItemButton.IsEnabled = _selectedEntityId <> 0UI
        ' Duplicating is only offered in project mode.
        DuplicateItemButton.IsEnabled = _selectedEntityId <> 0UI AndAlso _projectSession IsNot Nothing

        Dim world = _runtime.Worlds.ActiveWorld
        For Each box In New TextBox() {
            PosXBox, PosYBox, PosZBox, RotXBox, RotYBox, RotZBox,
            ScaleXBox, ScaleYBox, ScaleZBox}
            ' Every box is enabled whenever something is selected. In project mode some rotation
            ' and scale boxes are then narrowed down per item kind.
            box.IsEnabled = _selectedEntityId <> 0UI
        Next
        TransformHelpText.Text = ""

        If world Is Nothing Then Return
        If _selectedEntityId = 0UI Then
            PosXBox.Text = "" : PosYBox.Text = "" : PosZBox.Text = ""
            RotXBox.Text = "" : RotYBox.Text = "" : RotZBox.Text = ""
            ScaleXBox.Text = "" : ScaleYBox.Text = "" : ScaleZBox.Text = ""
            Return
        End If

        Dim ent = New Engine.Core.ECS.Entity(_selectedEntityId)
        If _projectSession IsNot Nothing Then
            ' Player Spawn allows pitch and yaw but no roll and no scale. A door allows only Y
            ' rotation. A non-door sprite allows no rotation and allows Z scale only if it is an
            ' enemy. Any other entity allows everything.
            Dim isPlayerSpawn = world.Scene.Entities.Any(Function(item) item.Id = _selectedEntityId AndAlso String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase))
            Dim hasDoor = world.World.HasComponent(Of Engine.Core.Components.DoorComponent)(ent)
            Dim hasSprite = world.World.HasComponent(Of Engine.Core.Components.SpriteComponent)(ent) AndAlso Not hasDoor
            RotXBox.IsEnabled = isPlayerSpawn OrElse (Not hasSprite AndAlso Not hasDoor)
            RotYBox.IsEnabled = isPlayerSpawn OrElse hasDoor OrElse Not hasSprite
            RotZBox.IsEnabled = Not isPlayerSpawn AndAlso Not hasDoor AndAlso Not hasSprite
            ScaleXBox.IsEnabled = Not isPlayerSpawn
            ScaleYBox.IsEnabled = Not isPlayerSpawn
            ScaleZBox.IsEnabled = Not isPlayerSpawn AndAlso (Not hasSprite OrElse world.World.HasComponent(Of Engine.Core.Components.EnemyComponent)(ent))
            ' The help text checks spawn first, then door, then sprite, so a door that also has a
            ' sprite shows the door text.
            TransformHelpText.Text = If(
                isPlayerSpawn,
                "Pitch and yaw set the starting view. Spawn scale is fixed.",
                If(hasDoor, "Doors rotate in 90° steps. Set their dimensions below.",
                If(hasSprite, "Sprites turn toward the player automatically. Rotation does not change their facing.", "")))
        End If
        Dim t As Engine.Core.Components.TransformComponent = Nothing
        ' Without a TransformComponent the boxes are cleared.
        If world.World.TryGetComponent(ent, t) Then
            ' Values are formatted with the current culture, which matches the Single.TryParse
            ' used when reading them back.
            PosXBox.Text = t.Px.ToString()
            PosYBox.Text = t.Py.ToString()
            PosZBox.Text = t.Pz.ToString()
            RotXBox.Text = t.Rx.ToString()
            RotYBox.Text = t.Ry.ToString()
            RotZBox.Text = t.Rz.ToString()
            ScaleXBox.Text = t.Sx.ToString()
            ScaleYBox.Text = t.Sy.ToString()
            ScaleZBox.Text = t.Sz.ToString()
        Else
            PosXBox.Text = "" : PosYBox.Text = "" : PosZBox.Text = ""
            RotXBox.Text = "" : RotYBox.Text = "" : RotZBox.Text = ""
            ScaleXBox.Text = "" : ScaleYBox.Text = "" : ScaleZBox.Text = ""
        End If
    End Sub

    Private Sub OnAddEntityClick(sender As Object, e As RoutedEventArgs)
        If _projectSession IsNot Nothing Then
            ' In project mode, adding an entity means switching the map editor to item placement
            ' instead of creating a bare entity.
            ToolboxTabs.SelectedItem = ItemsTab
            ProjectMapEditor.SetItemMode(TaldaNex.Editor.GridEditor.GridEditMode.PlaceItem)
            ProjectMapEditor.SetFeedback("Choose an item card, then click a clear floor cell to place it.")
            Return
        End If

        Dim world = _runtime.Worlds.ActiveWorld
        If world Is Nothing OrElse world.Scene Is Nothing Then Return
        If world.Scene.Entities Is Nothing Then world.Scene.Entities = New List(Of TaldaNex.Engine.Core.Scene.SceneEntity)
        Dim ent = world.World.CreateEntity()
        ' The scene entity reuses the ECS entity's id so both stay linked. Its component
        ' dictionary is case-insensitive and left empty, and only the ECS world receives the
        ' default TransformComponent.
        Dim se As New TaldaNex.Engine.Core.Scene.SceneEntity With {
            .Id = ent.Id, .Name = $"Entity_{ent.Id}", .Components = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        }
        world.Scene.Entities.Add(se)
        world.World.AddComponent(ent, New Engine.Core.Components.TransformComponent())
        ' The selection is set before RefreshOutliner so the rebuild selects the new item, and
        ' RefreshOutliner also reloads the inspector.
        _selectedEntityId = ent.Id
        RefreshOutliner()
        LoadInspectorFromSelected()
        SetDirty(True)
    End Sub

    Private Sub OnDeleteEntityClick(sender As Object, e As RoutedEventArgs)
        Dim world = _runtime.Worlds.ActiveWorld
        If world Is Nothing OrElse world.Scene Is Nothing OrElse _selectedEntityId = 0 Then Return
        ' In project mode the Player Spawn cannot be deleted, and the reason is shown in the
        ' validation text.
        If _projectSession IsNot Nothing AndAlso world.Scene.Entities.Any(Function(item) item.Id = _selectedEntityId AndAlso String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase)) Then
            GameplayValidationText.Text = "Each level needs its Player Spawn. Use Move or the Player Spawn card to relocate it."
            Return
        End If
        Dim id = world.Scene.Entities.FindIndex(Function(x) x.Id = _selectedEntityId)
        If id >= 0 Then
            ' Undo is recorded before any change. Then every trigger door id, script target door
            ' id and script binding that points at this entity is reset to 0, so no reference is
            ' left pointing at it.
            RecordEditorUndo()
            For Each trigger In world.World.Query(Of Engine.Core.Components.TriggerVolumeComponent)()
                If trigger.Item2.DoorId = _selectedEntityId Then trigger.Item2.DoorId = 0
            Next
            For Each script In world.World.Query(Of Engine.Core.Components.ScriptComponent)()
                If script.Item2.TargetDoorId = _selectedEntityId Then script.Item2.TargetDoorId = 0
                ' Keys are copied to an array first so the loop can assign values through the
                ' indexer while it iterates.
                For Each key In script.Item2.Bindings.Keys.ToArray()
                    If script.Item2.Bindings(key) = _selectedEntityId Then script.Item2.Bindings(key) = 0
                Next
            Next
            ' The entity is removed both from the scene list and from the ECS world so the two
            ' stay consistent.
            world.Scene.Entities.RemoveAt(id)
            world.World.RemoveEntity(New Engine.Core.ECS.Entity(_selectedEntityId))
            _selectedEntityId = 0
            RefreshOutliner()
            LoadInspectorFromSelected()
            RefreshGameplayPreview()
            SetDirty(True)
        End If
    End Sub

    Private Sub OnOutlinerSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Skip entirely during batch refresh to avoid acting on volatile intermediate selections
        If _refreshingOutliner Then Return
        Dim selected = TryCast(OutlinerList.SelectedItem, ListBoxItem)
        ' Item tags hold the UInteger entity id, and no selected item maps to 0.
        _selectedEntityId = If(selected Is Nothing, 0UI, CType(selected.Tag, UInteger))
        LoadInspectorFromSelected()
        If _projectSession IsNot Nothing AndAlso _selectedEntityId <> 0 Then
            ' In project mode the map editor jumps to the selected entity's elevation. CInt rounds
            ' Pz to the nearest integer, with ties going to the even value.
            Dim transform = _runtime.Worlds.ActiveWorld.World.GetComponent(Of Engine.Core.Components.TransformComponent)(New Engine.Core.ECS.Entity(_selectedEntityId))
            ProjectMapEditor.SelectElevation(CInt(transform.Pz))
        End If
        RefreshGameplayPreview()
    End Sub

    Private Sub OnApplyTransformClick(sender As Object, e As RoutedEventArgs)
        Dim world = _runtime.Worlds.ActiveWorld
        If world Is Nothing OrElse _selectedEntityId = 0 Then Return

        Dim px As Single, py As Single, pz As Single
        Dim rx As Single, ry As Single, rz As Single
        Dim sx As Single, sy As Single, sz As Single
        ' Position, rotation and scale are checked in three groups, and the first invalid field
        ' aborts the apply with nothing changed.
        If Not TryReadInspectorNumber(PosXBox, px) OrElse Not TryReadInspectorNumber(PosYBox, py) _
            OrElse Not TryReadInspectorNumber(PosZBox, pz) Then
            MessageBox.Show("Enter valid numbers for every transform field.")
            Return
        End If

        If Not TryReadInspectorNumber(RotXBox, rx) OrElse Not TryReadInspectorNumber(RotYBox, ry) _
            OrElse Not TryReadInspectorNumber(RotZBox, rz) Then
            MessageBox.Show("Enter valid numbers for every transform field.")
            Return
        End If

        If Not TryReadInspectorNumber(ScaleXBox, sx) OrElse Not TryReadInspectorNumber(ScaleYBox, sy) _
            OrElse Not TryReadInspectorNumber(ScaleZBox, sz) Then
            MessageBox.Show("Enter valid numbers for every transform field.")
            Return
        End If

        If _projectSession IsNot Nothing Then
            Try
                ' Project scales must be positive. Entities without a rigid body are snapped to
                ' cell centres, so 3.7 becomes 3.5 and -0.2 becomes -0.5, and they need a
                ' whole-number elevation before the placement is validated.
                If sx <= 0 OrElse sy <= 0 OrElse sz <= 0 Then Throw New InvalidDataException("Gameplay item scales must be positive.")
                Dim isItem = world.World.HasComponent(Of Engine.Core.Components.RigidBodyComponent)(New Engine.Core.ECS.Entity(_selectedEntityId))
                If Not isItem Then
                    px = CSng(Math.Floor(px) + 0.5)
                    py = CSng(Math.Floor(py) + 0.5)
                    If pz <> Math.Round(pz) Then Throw New InvalidDataException("Use a whole grid elevation for gameplay items.")
                    ValidatePlacement(px, py, CInt(pz), False)
                End If
                ' The new transform is written into a cloned scene and handed to
                ' CommitGameplayScene. Any exception from the checks or the commit is shown in
                ' GameplayValidationText.
                Dim staged = CloneActiveScene()
                Dim staged_item = staged.Entities.Single(Function(item) item.Id = _selectedEntityId)
                staged_item.Components("TransformComponent") = New Dictionary(Of String, Object) From {
                    {"px", px}, {"py", py}, {"pz", pz}, {"rx", rx}, {"ry", ry}, {"rz", rz},
                    {"sx", sx}, {"sy", sy}, {"sz", sz}}
                CommitGameplayScene(staged, staged_item.Id)
            Catch ex As Exception
                GameplayValidationText.Text = ex.Message
            End Try
            Return
        End If

        Dim ent = New Engine.Core.ECS.Entity(_selectedEntityId)
        Dim t As Engine.Core.Components.TransformComponent = Nothing
        ' In plain scene mode a missing transform is created on the spot, and a zero scale
        ' component is replaced by 1, while negative scales are kept.
        If Not world.World.TryGetComponent(ent, t) Then
            t = New Engine.Core.Components.TransformComponent()
            world.World.AddComponent(ent, t)
        End If
        If sx = 0 Then sx = 1
        If sy = 0 Then sy = 1
        If sz = 0 Then sz = 1
        t.Px = px : t.Py = py : t.Pz = pz
        t.Rx = rx : t.Ry = ry : t.Rz = rz
        t.Sx = sx : t.Sy = sy : t.Sz = sz
        EditorLog.Append($"Applied transform to entity {_selectedEntityId}")
        SetDirty(True)
    End Sub

    Private Shared Function TryReadInspectorNumber(box As TextBox, ByRef value As Single) As Boolean
        ' The value must parse and be finite, so text that parses to NaN or Infinity is rejected.
        Return Single.TryParse(box.Text, value) AndAlso Single.IsFinite(value)
    End Function

    Private Sub OnSaveSceneClick(sender As Object, e As RoutedEventArgs)
        ' In project mode the whole project is saved. Without a scene path, saving falls back to
        ' Save As. A failed scene save keeps the dirty flag set and leaves the recent list
        ' unchanged.
        If _projectSession IsNot Nothing Then
            SaveGameProject()
            Return
        End If
        If String.IsNullOrEmpty(_currentScenePath) Then
            OnSaveSceneAsClick(sender, e)
            Return
        End If
        If Not _runtime.SaveActiveSceneToJson(_currentScenePath) Then
            MessageBox.Show("Failed to save scene.")
            Return
        End If
        EditorLog.Append($"Saved scene: {_currentScenePath}")
        SetDirty(False)
        AddRecent(_currentScenePath)
    End Sub

    Private Sub OnImportTextureClick(sender As Object, e As RoutedEventArgs)
        ' Both import buttons use the same dialog-driven import.
        ImportTextureFromDialog()
    End Sub

    Private Sub OnImportTextureToListClick(sender As Object, e As RoutedEventArgs)
        ImportTextureFromDialog()
    End Sub

End Class
