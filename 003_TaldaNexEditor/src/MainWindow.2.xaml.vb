' Project-level management, the script console, the gameplay item palette with asset
' drag-and-drop, and per-level undo/redo for the main editor window. The grid editor's events feed
' this code: clicks and drops become placements, edit starts push undo snapshots, and map changes
' refresh the lighting and gameplay previews. Undo and redo keep separate snapshot stacks keyed by
' the active level id, so each level has its own history. Gameplay edits work on a cloned scene
' and go through CommitGameplayScene, which records undo before the new scene replaces the active
' world.
Imports AvalonDock.Layout
Imports TaldaNex.Editor.GridEditor
Imports TaldaNex.Engine.Core.Archetypes
Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Combat
Imports System.Collections.Concurrent
Imports TaldaNex.Engine.Core.Logging
Imports TaldaNex.Engine.Core.Pathfinding
Imports TaldaNex.Engine.Core.Script
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Graphics.Presentation
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Systems
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

#Region "Project Levels"

    Private Sub OnRemoveLevelClick(sender As Object, e As RoutedEventArgs)
        If _activeProjectLevel Is Nothing Then
            Return
        End If

        ' A project must keep at least one level, so removing the last one is refused before any
        ' state changes.
        If _projectSession.Project.Levels.Count <= 1 Then
            MessageBox.Show(Me, "A project needs at least one level.", "Remove level")
            Return
        End If

        ' Single requires the active id to match exactly one level in the project; it throws
        ' otherwise.
        Dim level = _projectSession.Project.Levels.Single(Function(item) item.Id = _activeProjectLevel)
        ' The active level's editor state is stashed before the link check and before the window
        ' switches to another level.
        StashProjectLevel()
        Dim linkingLevels = _projectSession.LevelsLinkingTo(level.Id)
        ' Removal is blocked while any level has exits that lead here, so no exit is left pointing
        ' at a missing level.
        If linkingLevels.Length > 0 Then
            MessageBox.Show(Me, "This level is used by exits in: " & String.Join(", ", linkingLevels) & ". Change those exit destinations before removing it.", "Remove level")
            Return
        End If
        If MessageBox.Show(Me, "Remove '" & level.Name & "' from this project?", "Remove level", MessageBoxButton.YesNo) <> MessageBoxResult.Yes Then
            Return
        End If

        ' The window switches to another level before removing this one, so the active level never
        ' names a removed level.
        Dim fallback = _projectSession.Project.Levels.First(Function(item) item.Id <> level.Id)
        SwitchProjectLevel(fallback.Id)
        _projectSession.RemoveLevel(level.Id)
        RefreshProjectLevels()
        SetDirty(True)
    End Sub

    Private Sub OnSetStartingLevelClick(sender As Object, e As RoutedEventArgs)
        If _activeProjectLevel Is Nothing Then
            Return
        End If

        ' The starting level is stored by id, the same key used for the active level.
        _projectSession.Project.StartingLevel = _activeProjectLevel
        RefreshProjectLevels()
        SetDirty(True)
    End Sub

    ''' <summary>
    ''' Builds a small modal dialog in code and returns the trimmed text, or Nothing when the user
    ''' cancels or closes it.
    ''' </summary>
    Private Function AskLevelName(title As String, initial As String) As String
        Dim input As New TextBox() With {
            .Text = initial,
            .Margin = New Thickness(8)
        }

        Dim confirm As New Button() With {
            .Content = "OK",
            .IsDefault = True,
            .Margin = New Thickness(8),
            .Padding = New Thickness(16, 4, 16, 4)
        }
        Dim cancel As New Button() With {
            .Content = "Cancel",
            .IsCancel = True,
            .Margin = New Thickness(8)
        }
        Dim buttons As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right
        }
        buttons.Children.Add(confirm)
        buttons.Children.Add(cancel)

        Dim content As New StackPanel()
        content.Children.Add(input)
        content.Children.Add(buttons)

        Dim dialog As New Window() With {
            .Owner = Me,
            .Title = title,
            .Content = content,
            .Width = 340,
            .SizeToContent = SizeToContent.Height,
            .ResizeMode = ResizeMode.NoResize,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .ShowInTaskbar = False
        }
        ' Setting DialogResult closes the modal window; the Cancel button closes it through
        ' IsCancel, leaving the result false.
        AddHandler confirm.Click, Sub() dialog.DialogResult = True
        AddHandler dialog.Loaded, Sub() input.Focus()

        ' ShowDialog gives a nullable Boolean; a closed window yields no value, which
        ' GetValueOrDefault treats as cancel.
        If Not dialog.ShowDialog().GetValueOrDefault() Then
            Return Nothing
        End If

        Return input.Text.Trim()
    End Function

    ''' <summary>
    ''' Returns True when the caller may go on: there are no unsaved changes, the user chose not to
    ''' save, or the save succeeded. Cancel returns False.
    ''' </summary>
    Private Function ConfirmLeaveDocuments() As Boolean
        If Not _dirty Then
            Return True
        End If

        Dim result = MessageBox.Show(Me, "Save changes before continuing?", "Unsaved changes", MessageBoxButton.YesNoCancel)
        If result = MessageBoxResult.Cancel Then
            Return False
        End If

        If result = MessageBoxResult.No Then
            Return True
        End If

        ' With a project open, the project save decides the result; otherwise the scene save runs
        ' and success is judged by whether it cleared the dirty flag.
        If _projectSession IsNot Nothing Then
            Return SaveGameProject()
        End If

        OnSaveSceneClick(Nothing, Nothing)
        Return Not _dirty
    End Function

#End Region

#Region "Script Console"

    Private Sub OnRunScriptConsoleClick(sender As Object, e As RoutedEventArgs)
        RunScriptConsole()
    End Sub

    Private Sub OnScriptConsoleKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                ' Shift+Enter inserts a line feed at the caret for multi-line input; a plain Enter
                ' runs the console.
                If Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) Then
                    Dim caret = ScriptConsoleInput.CaretIndex
                    ScriptConsoleInput.Text = ScriptConsoleInput.Text.Insert(caret, vbLf)
                    ScriptConsoleInput.CaretIndex = caret + 1
                Else
                    RunScriptConsole()
                End If
                e.Handled = True
            Case Key.Up, Key.Down
                ' With no history, the key is left unhandled so the text box keeps its normal
                ' caret movement.
                If _scriptConsoleHistory.Count = 0 Then
                    Return
                End If

                ' The index may equal Count, which stands for a fresh empty line. For example,
                ' with 3 entries and the index at 3, Up moves to 2 and shows the newest entry, and
                ' Down from 2 returns to 3 and clears the input. Up at 0 stays at 0.
                _scriptConsoleHistoryIndex = Math.Clamp(_scriptConsoleHistoryIndex + If(e.Key = Key.Up, -1, 1), 0, _scriptConsoleHistory.Count)
                ScriptConsoleInput.Text = If(_scriptConsoleHistoryIndex < _scriptConsoleHistory.Count, _scriptConsoleHistory(_scriptConsoleHistoryIndex), "")
                ScriptConsoleInput.CaretIndex = ScriptConsoleInput.Text.Length
                e.Handled = True
        End Select
    End Sub

    Private Sub AppendScriptConsole(text As String)
        ScriptConsoleOutput.AppendText(text & Environment.NewLine)
        ' Once the output passes 100,000 characters, only the last 80,000 are kept. The
        ' 20,000-character margin means the trim does not run again on every later append.
        If ScriptConsoleOutput.Text.Length > 100000 Then
            ScriptConsoleOutput.Text = ScriptConsoleOutput.Text.Substring(ScriptConsoleOutput.Text.Length - 80000)
        End If
        ScriptConsoleOutput.ScrollToEnd()
    End Sub

#End Region

#Region "Gameplay Tools And Grid Items"

    Private Sub InitializeGameplayTools()
        ' Kind is the selected value, so assigning an enum value to SelectedValue selects the
        ' matching card.
        GameplayPalette.SelectedValuePath = NameOf(GameplayCard.Kind)
        ' The regex adds a space wherever a lowercase letter is followed by an uppercase one, so
        ' "PointLight" becomes "Point Light" while "NPC" stays the same.
        GameplayPalette.ItemsSource = [Enum].GetValues(Of GameplayItemKind)().Select(Function(kind) New GameplayCard() With {
            .Kind = kind,
            .Name = Text.RegularExpressions.Regex.Replace(kind.ToString(), "([a-z])([A-Z])", "$1 $2"),
            .Thumbnail = GameplayThumbnail(kind)
        }).ToArray()
        GameplayPalette.SelectedValue = GameplayItemKind.Enemy
        AddHandler GameplayPalette.PreviewMouseLeftButtonDown, Sub(sender, e)
                                                                   ' ContainerFromElement finds a container only when
                                                                   ' the press lands on a palette item, so a click on
                                                                   ' empty space or the scrollbar does not switch the
                                                                   ' editor into placement mode.
                                                                   If ItemsControl.ContainerFromElement(GameplayPalette, TryCast(e.OriginalSource, DependencyObject)) IsNot Nothing Then ProjectMapEditor.SetItemMode(GridEditMode.PlaceItem)
                                                               End Sub
        AddHandler ProjectMapEditor.ItemClicked, AddressOf OnGridItemClicked
        AddHandler ProjectMapEditor.PlacementRequested, Sub() ToolboxTabs.SelectedItem = ItemsTab
        ' Each edit start pushes an undo snapshot taken before the grid editor changes anything.
        AddHandler ProjectMapEditor.EditStarted, Sub() RecordEditorUndo()
        AddHandler ProjectMapEditor.MapChanged,
            Sub()
                InvalidateLightingPreview()
                Dim map As GridMap = ProjectMapEditor.CurrentMap
                If map IsNot Nothing Then
                    ' A full gameplay preview rebuild runs only when the map size differs from the
                    ' size the preview was last built for; other changes only invalidate lighting.
                    If map.Width <> _previewMapWidth OrElse map.Height <> _previewMapHeight Then
                        RefreshGameplayPreview()
                    End If
                End If
            End Sub
        AddHandler ProjectMapEditor.PreviewUpdated, AddressOf QueueLightingPreview
        AddHandler ProjectMapEditor.AssetDropped,
            Sub(path, x, y, z)
                ' A dropped asset is handled like a placement click in PlaceAsset mode with the
                ' dropped path as the sprite brush, and the editor then returns to selection mode.
                _spriteBrushPath = path
                OnGridItemClicked(x, y, z, GridEditMode.PlaceAsset)
                ProjectMapEditor.SetItemMode(GridEditMode.SelectItem)
            End Sub

        AddHandler TextureList.PreviewMouseLeftButtonDown,
            Sub(s, e)
                ' The press position is recorded so MouseMove can tell a drag from a plain click.
                _assetDragStart = e.GetPosition(TextureList)
            End Sub

        AddHandler TextureList.MouseMove,
            Sub(s, e)
                If e.LeftButton <> MouseButtonState.Pressed OrElse _projectSession Is Nothing Then
                    Return
                End If

                Dim current = e.GetPosition(TextureList)
                ' A drag starts only after the pointer moves past the system drag distance on
                ' either axis; smaller movements stay ordinary selection clicks.
                If Math.Abs(current.X - _assetDragStart.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso
                    Math.Abs(current.Y - _assetDragStart.Y) < SystemParameters.MinimumVerticalDragDistance Then
                    Return
                End If

                Dim item = TryCast(TextureList.SelectedItem, TextureListItem)
                If item IsNot Nothing Then
                    ' The payload is the texture's VFS path under the custom "TaldaNex.Texture"
                    ' format, offered as a copy.
                    DragDrop.DoDragDrop(TextureList, New DataObject("TaldaNex.Texture", item.VfsPath), DragDropEffects.Copy)
                End If
            End Sub

        ' The validator returns Nothing when a cell is acceptable and otherwise a message for the
        ' user. ValidatePlacement reports a failure by throwing, and the exception message becomes
        ' the returned text.
        ProjectMapEditor.SetPlacementValidator(Function(x, y, z)
                                                   Try
                                                       ' Move mode needs a selected entity (id 0 means
                                                       ' none) unless an asset is being dragged.
                                                       If Not ProjectMapEditor.IsDraggingAsset AndAlso ProjectMapEditor.CurrentMode = GridEditMode.MoveItem AndAlso _selectedEntityId = 0UI Then
                                                           Return "Select an item before moving it."
                                                       End If
                                                       ValidatePlacement(x, y, z, False)
                                                       Return Nothing
                                                   Catch e As Exception
                                                       Return e.Message
                                                   End Try
                                               End Function)
        ' Undo and Redo are enabled only when the active level has snapshots on the matching
        ' stack.
        CommandBindings.Add(New CommandBinding(ApplicationCommands.Undo, Sub() RestoreEditorHistory(False), Sub(s, e) e.CanExecute = HasHistory(_undoLevels)))
        CommandBindings.Add(New CommandBinding(ApplicationCommands.Redo, Sub() RestoreEditorHistory(True), Sub(s, e) e.CanExecute = HasHistory(_redoLevels)))
        ProjectMapEditor.SetItemMode(GridEditMode.SelectItem)
    End Sub

    Private Shared Function GameplayThumbnail(kind As GameplayItemKind) As ImageSource
        ' The three light kinds share one vector icon: a gold disc of radius 12 at (24,24) with
        ' eight rays, one every 45 degrees, running from radius 16 to 22.
        If kind = GameplayItemKind.PointLight OrElse kind = GameplayItemKind.SpotLight OrElse kind = GameplayItemKind.DirectionalLight Then
            Dim lightDrawing As New DrawingGroup()
            lightDrawing.Children.Add(New GeometryDrawing(Brushes.Gold, New Pen(Brushes.Orange, 2), New EllipseGeometry(New Point(24, 24), 12, 12)))
            For i = 0 To 7
                Dim angle = i * Math.PI / 4
                lightDrawing.Children.Add(New GeometryDrawing(Nothing, New Pen(Brushes.Gold, 2), New LineGeometry(New Point(24 + Math.Cos(angle) * 16, 24 + Math.Sin(angle) * 16), New Point(24 + Math.Cos(angle) * 22, 24 + Math.Sin(angle) * 22))))
            Next
            ' Frozen images are read-only and can be shared by every palette card.
            Dim lights As New DrawingImage(lightDrawing) : lights.Freeze() : Return lights
        End If

        If kind = GameplayItemKind.PlayerSpawn Then
            Dim playerDrawing As New DrawingGroup()
            playerDrawing.Children.Add(New GeometryDrawing(Brushes.ForestGreen, New Pen(Brushes.LimeGreen, 2), New EllipseGeometry(New Point(24, 24), 22, 22)))
            Dim letter As New FormattedText("P", Globalization.CultureInfo.InvariantCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), 30, Brushes.White, 1)
            playerDrawing.Children.Add(New GeometryDrawing(Brushes.White, Nothing, letter.BuildGeometry(New Point(14, 3))))
            Dim player As New DrawingImage(playerDrawing) : player.Freeze() : Return player
        End If

        ' Any kind that this chain and the overrides below do not name falls back to the "exit"
        ' sprite.
        Dim sprite = If(kind = GameplayItemKind.Checkpoint, "checkpoint",
            If(kind = GameplayItemKind.Door, "door",
            If(kind = GameplayItemKind.KeyPickup, "key",
            If(kind = GameplayItemKind.HealthPickup, "health",
            If(kind = GameplayItemKind.Enemy, "guard", "exit")))))
        If kind = GameplayItemKind.AmmoPickup OrElse kind = GameplayItemKind.WeaponPickup Then
            sprite = "ammo"
        End If
        If kind = GameplayItemKind.PhysicsCrate Then
            sprite = "crate"
        End If
        If kind = GameplayItemKind.SolidBlock Then
            sprite = "block"
        End If
        If kind = GameplayItemKind.MovingPlatform Then
            sprite = "platform"
        End If
        If kind = GameplayItemKind.PressurePlate Then
            sprite = "plate"
        End If
        If kind = GameplayItemKind.NPC OrElse kind = GameplayItemKind.Entity Then
            sprite = "guard"
        End If
        ' The armor icon is decoded from bytes provided by GameplayAuthoring rather than from an
        ' embedded resource.
        If kind = GameplayItemKind.ArmorPickup Then
            Using stream As New MemoryStream(GameplayAuthoring.StarterArmorSprite())
                Dim armor As New BitmapImage()
                armor.BeginInit()
                armor.StreamSource = stream
                ' OnLoad decodes the whole image during EndInit, which is required because the
                ' Using block disposes the stream right after.
                armor.CacheOption = BitmapCacheOption.OnLoad
                armor.EndInit()
                armor.Freeze()
                Return armor
            End Using
        End If
        ' Other icons load from an embedded resource named "TaldaNex.Starter.<sprite>.bmp" in the
        ' assembly that holds HealthComponent.
        Using stream = GetType(HealthComponent).Assembly.GetManifestResourceStream("TaldaNex.Starter." & sprite & ".bmp")
            Dim thumbnail As New BitmapImage()
            thumbnail.BeginInit()
            thumbnail.StreamSource = stream
            thumbnail.CacheOption = BitmapCacheOption.OnLoad
            thumbnail.EndInit()
            thumbnail.Freeze()
            Return thumbnail
        End Using
    End Function

    Private Sub OnToolboxTabChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not Object.ReferenceEquals(e.Source, ToolboxTabs) Then
            Return
        End If

        Dim tab = ProjectMapEditor
    End Sub

    Private Sub OnUseSurfaceClick(sender As Object, e As RoutedEventArgs)
        Dim item = TryCast(TextureList.SelectedItem, TextureListItem)
        If item Is Nothing Then
            ProjectMapEditor.SetFeedback("Select a texture thumbnail in Assets first.")
            Return
        End If

        ' The chosen texture is published through EditorEvents as the shared surface for world
        ' building.
        EditorEvents.SelectedTexturePath = item.VfsPath
        ' The tool switches to the floor brush only when the editor is outside build mode, so a
        ' brush already picked in build mode is kept.
        If ProjectMapEditor.CurrentMode <> GridEditMode.BuildWorld Then
            ProjectMapEditor.SetWorldTool(WorldBrush.Floor)
        End If
        ProjectMapEditor.SetFeedback("Surface selected. Click or drag in the grid to build with it.")
    End Sub

    Private Sub OnPlaceSpriteClick(sender As Object, e As RoutedEventArgs)
        Dim item = TryCast(TextureList.SelectedItem, TextureListItem)
        If item Is Nothing OrElse _projectSession Is Nothing Then
            ProjectMapEditor.SetFeedback("Open a project and select an imported texture to place as a sprite.")
            Return
        End If

        ' The path is kept in _spriteBrushPath, which the grid click handler reads for PlaceAsset
        ' placements.
        _spriteBrushPath = item.VfsPath
        ProjectMapEditor.SetSpritePlacement(item.VfsPath, item.Thumbnail)
        ProjectMapEditor.SetItemMode(GridEditMode.PlaceAsset)
        ProjectMapEditor.SetFeedback($"Placing {item.Name}. Click a green floor cell; use the Inspector to change its size.")
    End Sub

    Private Sub OnAssetsSearchChanged(sender As Object, e As TextChangedEventArgs)
        Dim query = CType(sender, TextBox).Text.Trim()
        ' The filter is replaced on every keystroke. An empty query matches every item because
        ' IndexOf with an empty string returns 0. Matching is a case-insensitive substring test on
        ' the VFS path, not the display name.
        Dim view = CollectionViewSource.GetDefaultView(_textureItems)
        view.Filter = Function(obj)
                          Dim item = TryCast(obj, TextureListItem)
                          Return item IsNot Nothing AndAlso
                              item.VfsPath.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0
                      End Function
    End Sub

#End Region

#Region "Editor Undo And Redo"

    ''' <summary>
    ''' Histories are keyed by level id; there is never any history while no level is active.
    ''' </summary>
    Private Function HasHistory(history As Dictionary(Of String, List(Of EditorSnapshot))) As Boolean
        Return _activeProjectLevel IsNot Nothing AndAlso history.ContainsKey(_activeProjectLevel) AndAlso history(_activeProjectLevel).Count > 0
    End Function

    Private Function CaptureEditorState() As EditorSnapshot
        Dim state = _runtime.Worlds.ActiveWorld
        ' Snapshot copies the live ECS state back into the scene first, so the serialized JSON
        ' holds current component values.
        SceneEcsBridge.Snapshot(state.World, state.Scene)
        Return New EditorSnapshot With {
            .SceneJson = JsonSerializer.Serialize(state.Scene),
            .Map = CopyEditorMap(ProjectMapEditor.CurrentMap),
            .Selection = _selectedEntityId,
            .Elevation = ProjectMapEditor.CurrentElevation}
    End Function

    Private Shared Function CopyEditorMap(source As GridMap) As GridMap
        If source Is Nothing Then
            Return Nothing
        End If

        ' The camera starts as Nothing and is rebuilt field by field only when the source has one,
        ' so the copy never shares the camera object.
        Dim copy As New GridMap(source.Width, source.Height) With {.Version = source.Version, .Name = source.Name, .Camera = Nothing}
        If source.Camera IsNot Nothing Then
            Dim camera = source.Camera
            copy.Camera = New GridCamera(camera.X, camera.Y, camera.Z, camera.Yaw, camera.Pitch) With {.FieldOfView = camera.FieldOfView}
        End If
        For Each layer In source.Layers
            Dim copiedLayer As New GridLayer(layer.Name, layer.Width, layer.Height, layer.Z)
            ' Each layer receives its own cells array, so the snapshot does not share arrays with
            ' the live map.
            Array.Copy(layer.Cells, copiedLayer.Cells, layer.Cells.Length)
            copy.Layers.Add(copiedLayer)
        Next
        Return copy
    End Function

    Private Sub AddHistory(history As Dictionary(Of String, List(Of EditorSnapshot)), snapshot As EditorSnapshot)
        If Not history.ContainsKey(_activeProjectLevel) Then
            history(_activeProjectLevel) = New List(Of EditorSnapshot)()
        End If

        history(_activeProjectLevel).Add(snapshot)
        ' Each level keeps at most 64 snapshots; the oldest is dropped first.
        If history(_activeProjectLevel).Count > 64 Then
            history(_activeProjectLevel).RemoveAt(0)
        End If
        ' This makes WPF query the Undo/Redo CanExecute handlers again, so their enabled state
        ' follows the new stack size.
        CommandManager.InvalidateRequerySuggested()
    End Sub

    Private Sub RecordEditorUndo()
        If _projectSession Is Nothing OrElse _activeProjectLevel Is Nothing Then
            Return
        End If

        InvalidateLightingPreview()
        AddHistory(_undoLevels, CaptureEditorState())
        ' A new edit clears the active level's redo stack, because those snapshots no longer
        ' follow from the current state.
        _redoLevels.Remove(_activeProjectLevel)
    End Sub

    Private Sub RestoreEditorHistory(redo As Boolean)
        ' Undo and redo share this code: the snapshot comes off one stack, and the state it
        ' replaces goes onto the other.
        Dim source = If(redo, _redoLevels, _undoLevels)
        Dim destination = If(redo, _undoLevels, _redoLevels)
        If Not HasHistory(source) Then
            Return
        End If

        Dim history = source(_activeProjectLevel)
        Dim restored = history.Last()
        Dim scene = SceneSerializer.Deserialize(restored.SceneJson)
        Dim world As New TaldaNex.Engine.Core.ECS.World()
        SceneEcsBridge.Instantiate(world, scene)
        Dim map = restored.Map
        ' The current state is captured before anything is applied, since the capture reads the
        ' active world that is about to be replaced.
        Dim current = CaptureEditorState()
        For Each file In restored.MaterialFiles
            ' Each material file in the restored snapshot has its current disk contents saved into
            ' the opposite snapshot before the stored contents are written back, so the reverse
            ' step can restore the file too.
            current.MaterialFiles.Add(file.Key, IO.File.ReadAllText(WorldMaterialPhysicalPath(file.Key)))
            WriteWorldMaterial(file.Key, file.Value)
        Next
        AddHistory(destination, current)

        ' The snapshot leaves its stack only after its inverse has been pushed.
        history.RemoveAt(history.Count - 1)
        _runtime.Worlds.ActiveWorld.AssignScene(scene, world)
        ' The project document receives the same scene and map objects so that a save matches what
        ' the editor shows.
        _projectSession.Documents(_activeProjectLevel).Scene = scene
        _projectSession.Documents(_activeProjectLevel).Map = map
        _selectedEntityId = restored.Selection

        ProjectMapEditor.SetMap(map, restored.Elevation)
        RefreshWorldMaterialList()
        RefreshOutliner()
        LoadInspectorFromSelected()
        RefreshGameplayPreview()
        SetDirty(True)
    End Sub

    Private Function CloneActiveScene() As Scene
        Dim state = _runtime.Worlds.ActiveWorld
        SceneEcsBridge.Snapshot(state.World, state.Scene)
        ' A JSON round trip of the synced scene gives an independent copy that gameplay edits can
        ' change before committing.
        Return SceneSerializer.Deserialize(JsonSerializer.Serialize(state.Scene))
    End Function

    Private Sub CommitGameplayScene(scene As Scene, selected As UInteger)
        Dim world As New TaldaNex.Engine.Core.ECS.World()
        SceneEcsBridge.Instantiate(world, scene)
        If ProjectMapEditor.CurrentMap IsNot Nothing Then
            ' Actors are checked against the current grid using a world built from the candidate
            ' scene; without an open map this check is skipped.
            GameplayPlacement.ValidateActors(ProjectMapEditor.CurrentMap, scene, world, selected)
        End If
        ' Undo is recorded before AssignScene so the snapshot captures the scene as it was before
        ' this commit.
        RecordEditorUndo()
        _runtime.Worlds.ActiveWorld.AssignScene(scene, world)
        _selectedEntityId = selected
        If _projectSession IsNot Nothing Then
            _projectSession.Documents(_activeProjectLevel).Scene = scene
        End If
        RefreshOutliner()
        LoadInspectorFromSelected()
        RefreshGameplayPreview()
        SetDirty(True)
    End Sub

#End Region

End Class
