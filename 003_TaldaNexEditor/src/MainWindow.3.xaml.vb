' Places, selects, moves and duplicates gameplay items on the editor's grid map. Each edit works
' on a copy from CloneActiveScene and hands it to CommitGameplayScene with the id to focus. Grid
' clicks enter through OnGridItemClicked, which branches on the edit mode. Each placement is
' checked first by ValidatePlacement against the map layers at the target cell. New entities take
' ids from AllocateEditorEntityId, whose counter _authoringNextId persists between calls.
' Transforms are read from the live ECS world, copied through a JSON round trip, edited, and
' written back into the scene entity as camelCase JSON.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Resources
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Editor.GridEditor
Imports TaldaNex.Engine.Core.World.Grid

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns the id of the placed entity, or of the existing Player Spawn when that is what was
    ''' moved.
    ''' </summary>
    Public Function PlaceGameplayItem(kind As GameplayItemKind, x As Single, y As Single, elevation As Integer) As UInteger
        ' A project session is required before any scene is touched.
        If _projectSession Is Nothing Then
            Throw New InvalidOperationException("Open or create a game project before placing gameplay items.")
        End If

        ' Items belong in the center of the walkable square,
        ' not on an ambiguous cell boundary.
        x = CSng(Math.Floor(x) + 0.5)
        ' Snaps to the cell centre: x = 3.9 becomes 3.5, and x = -0.2 becomes -0.5, which
        ' ValidatePlacement then rejects as outside the map.
        y = CSng(Math.Floor(y) + 0.5)
        ' Set only when a non-platform item lands on a moving platform at the same elevation; the
        ' last matching platform in the query wins.
        Dim platformTop As Single? = Nothing
        If kind <> GameplayItemKind.MovingPlatform Then
            For Each platform In _runtime.Worlds.ActiveWorld.World.Query(Of MovingPlatformComponent)()
                Dim transform = _runtime.Worlds.ActiveWorld.World.GetComponent(Of TransformComponent)(platform.Item1)
                Dim bounds = RigidBodyGeometry.Bounds(
                    transform,
                    _runtime.Worlds.ActiveWorld.World.GetComponent(Of RigidBodyComponent)(platform.Item1))
                ' The item's centre plus a 0.375 margin must fit within the platform's extent on
                ' both axes. With bounds.X = 5 and ExtentX = 1.5, x = 5.5 passes (0.875 ≤ 1.5) but
                ' x = 6.5 fails (1.875).
                If Math.Abs(transform.Pz - elevation) < 0.001F AndAlso
                   Math.Abs(x - bounds.X) + 0.375F <= bounds.ExtentX AndAlso
                   Math.Abs(y - bounds.Y) + 0.375F <= bounds.ExtentY Then
                    platformTop = bounds.Feet + bounds.Height - 0.5F
                End If
            Next
        End If
        ' Solid blocks and items resting on a platform pass platform = True, which also accepts a
        ' cell whose primitive is None.
        ValidatePlacement(x, y, elevation, kind = GameplayItemKind.SolidBlock OrElse platformTop.HasValue)
        ' The assets tree is rebuilt only when starter sprites were actually written.
        If GameplayAuthoring.EnsureStarterSprites(_contentRoot) Then PopulateAssetsTree()

        Dim scene = CloneActiveScene()
        ' The spawn is found by name, ignoring case, so a level keeps a single spawn that is moved
        ' rather than duplicated.
        Dim spawn = scene.Entities.FirstOrDefault(Function(item) String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase))
        Dim id As UInteger
        If kind = GameplayItemKind.PlayerSpawn AndAlso spawn IsNot Nothing Then
            id = spawn.Id
            ' Serializing and deserializing produces a separate TransformComponent, so editing it
            ' does not touch the world's component.
            Dim transform = JsonSerializer.Deserialize(Of TransformComponent)(
                JsonSerializer.Serialize(_runtime.Worlds.ActiveWorld.World.GetComponent(Of TransformComponent)(New Entity(id))))
            transform.Px = x
            transform.Py = y
            transform.Pz = elevation
            ' The camelCase policy yields keys such as "px", matching the dictionaries written
            ' elsewhere in this class.
            spawn.Components("TransformComponent") = JsonSerializer.SerializeToElement(
                transform,
                New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase})
        Else
            id = AllocateEditorEntityId(scene)
            Dim item = GameplayAuthoring.CreateItem(kind, id, x, y, elevation)
            If platformTop.HasValue Then
                ' This replaces the whole transform CreateItem produced, keeping only px, py and
                ' pz, with pz raised to the platform top.
                item.Components("TransformComponent") = New Dictionary(Of String, Object) From {
                    {"px", x}, {"py", y}, {"pz", platformTop.Value}}
            End If
            scene.Entities.Add(item)
        End If
        CommitGameplayScene(scene, id)
        PopulateTextureList()
        Return id
    End Function

    ''' <summary>
    ''' Returns one more than the larger of the running counter and the scene's highest id. With a
    ''' counter of 4 and a maximum id of 10 the result is 11, and a second call on the same scene
    ''' returns 12, so ids are never reused even if an entity is discarded.
    ''' </summary>
    Private Function AllocateEditorEntityId(scene As Scene) As UInteger
        _authoringNextId = Math.Max(_authoringNextId, If(scene.Entities.Count = 0, 0UI, scene.Entities.Max(Function(item) item.Id)))
        ' Checked before incrementing so the unsigned counter cannot wrap to zero, which callers
        ' treat as no selection.
        If _authoringNextId = UInteger.MaxValue Then Throw New OverflowException("Entity IDs exhausted.")
        _authoringNextId += 1UI
        Return _authoringNextId
    End Function

    ''' <summary>
    ''' Throws InvalidDataException describing the first rule broken; DuplicateSelectedGameplayItem
    ''' relies on that exception type to skip cells.
    ''' </summary>
    Private Sub ValidatePlacement(x As Single, y As Single, elevation As Integer, Optional platform As Boolean = False)
        ' Gameplay entities belong in open floor cells.
        Dim map = ProjectMapEditor.CurrentMap
        ' A missing map, NaN or infinite coordinates, and anything outside [0, Width) × [0,
        ' Height) are all rejected.
        If map Is Nothing OrElse
           Not Single.IsFinite(x) OrElse Not Single.IsFinite(y) OrElse
           x < 0 OrElse y < 0 OrElse x >= map.Width OrElse y >= map.Height Then
            Throw New InvalidDataException("Place items inside the current map.")
        End If
        ' Elevation matches a layer by its truncated Z; the first such layer is used.
        Dim layer = map.Layers.FirstOrDefault(Function(item) CInt(item.Z) = elevation)
        If layer Is Nothing Then
            Throw New InvalidDataException("Choose an existing floor elevation.")
        End If
        Dim cell = layer.GetCell(CInt(Math.Floor(x)), CInt(Math.Floor(y)))
        ' The cell must be a Cube, or None when platform is true, and must not carry the Blocked
        ' flag.
        If (cell.Primitive <> CellPrimitiveType.Cube AndAlso (Not platform OrElse cell.Primitive <> CellPrimitiveType.None)) OrElse (cell.Flags And CellFlags.Blocked) <> 0 Then
            Throw New InvalidDataException("Place items on an unblocked flat floor cell. Select the floor's layer, not a wall course.")
        End If
        ' Every higher layer must be empty and unblocked at this cell, so nothing is placed under
        ' overhanging geometry.
        For Each above In map.Layers.Where(Function(item) CInt(item.Z) > elevation)
            Dim fine = above.GetCell(CInt(Math.Floor(x)), CInt(Math.Floor(y)))
            If fine.Primitive <> CellPrimitiveType.None OrElse (fine.Flags And CellFlags.Blocked) <> 0 Then
                Throw New InvalidDataException("This floor cell has solid geometry above it. Choose a clear cell.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Choosing a palette card arms the map editor with that card and switches to place mode. When
    ''' a project is open, the Items tab is brought forward.
    ''' </summary>
    Private Sub OnGameplayPaletteChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim card = TryCast(GameplayPalette?.SelectedItem, GameplayCard)
        ProjectMapEditor?.SetPlacementItem(card?.Name, card?.Thumbnail)
        If ProjectMapEditor IsNot Nothing Then ProjectMapEditor.SetItemMode(GridEditMode.PlaceItem)
        If _projectSession IsNot Nothing Then ToolboxTabs.SelectedItem = ItemsTab
    End Sub

    ''' <summary>
    ''' Every failure in any mode is caught below and shown as text rather than propagated.
    ''' </summary>
    Private Sub OnGridItemClicked(x As Single, y As Single, elevation As Integer, mode As GridEditMode)
        Try
            If mode = GridEditMode.PlaceItem Then
                ' A click with no palette selection is ignored without feedback.
                If GameplayPalette.SelectedValue Is Nothing Then
                    Return
                End If
                PlaceGameplayItem(CType(GameplayPalette.SelectedValue, GameplayItemKind), x, y, elevation)
            ElseIf mode = GridEditMode.PlaceAsset Then
                If _projectSession Is Nothing OrElse String.IsNullOrWhiteSpace(_spriteBrushPath) Then
                    Throw New InvalidDataException("Choose a texture in Assets and click Place as sprite first.")
                End If
                If Not _vfs.Exists(_spriteBrushPath) Then
                    Throw New InvalidDataException("This texture is missing from the current project.")
                End If
                ' Sprites use the default platform = False, so they need a Cube floor.
                ValidatePlacement(x, y, elevation)
                Dim scene = CloneActiveScene()
                Dim id = AllocateEditorEntityId(scene)
                ' The name is the texture file name plus the id, for example "crate 7".
                Dim item = New SceneEntity With {.Id = id, .Name = Path.GetFileNameWithoutExtension(_spriteBrushPath) & " " & id}
                item.Components("TransformComponent") = New Dictionary(Of String, Object) From {
                    {"px", x}, {"py", y}, {"pz", elevation}}
                item.Components("SpriteComponent") = New Dictionary(Of String, Object) From {
                    {"texturePath", _spriteBrushPath}, {"size", 1}}
                scene.Entities.Add(item)
                CommitGameplayScene(scene, id)
            ElseIf mode = GridEditMode.SelectItem Then
                ' Candidates share the clicked elevation and lie within 0.75 on both axes; they
                ' are ordered nearest first, with ties broken by entity id so the order is stable.
                Dim entities = _runtime.Worlds.ActiveWorld.World.Query(Of TransformComponent)() _
                    .Where(Function(pair) CInt(pair.Item2.Pz) = elevation AndAlso
                           Math.Abs(pair.Item2.Px - x) <= 0.75F AndAlso
                           Math.Abs(pair.Item2.Py - y) <= 0.75F) _
                    .OrderBy(Function(pair) (pair.Item2.Px - x) ^ 2 + (pair.Item2.Py - y) ^ 2) _
                    .ThenBy(Function(pair) pair.Item1.Id).ToArray()
                ' Repeated clicks cycle through the candidates. If the current selection is at
                ' index 2 of 3, (2 + 1) mod 3 gives 0; a selection not in the list starts at 0,
                ' and an empty list clears the selection to 0.
                Dim current = Array.FindIndex(entities, Function(pair) pair.Item1.Id = _selectedEntityId)
                _selectedEntityId = If(entities.Length = 0, 0UI,
                    entities(If(current < 0, 0, (current + 1) Mod entities.Length)).Item1.Id)
                If entities.Length > 1 Then
                    ProjectMapEditor.SetFeedback($"This cell contains {entities.Length} items. Click again to select the next one.")
                End If
                RefreshOutliner()
                LoadInspectorFromSelected()
                RefreshGameplayPreview()
            ElseIf mode = GridEditMode.MoveItem Then
                If _selectedEntityId = 0UI Then
                    Throw New InvalidDataException("Select an item before moving it.")
                End If
                ' A moving platform may be moved onto a None cell, the same way it can be placed.
                ValidatePlacement(x, y, elevation, _runtime.Worlds.ActiveWorld.World.HasComponent(Of MovingPlatformComponent)(New Entity(_selectedEntityId)))
                Dim scene = CloneActiveScene()
                ' Single throws when the selected id is not in the scene, and the message lands in
                ' the catch block below.
                Dim item = scene.Entities.Single(Function(entity) entity.Id = _selectedEntityId)
                Dim transform = JsonSerializer.Deserialize(Of TransformComponent)(
                    JsonSerializer.Serialize(_runtime.Worlds.ActiveWorld.World.GetComponent(Of TransformComponent)(New Entity(item.Id))))
                transform.Px = x
                transform.Py = y
                transform.Pz = elevation
                item.Components("TransformComponent") = JsonSerializer.SerializeToElement(
                    transform,
                    New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase})
                CommitGameplayScene(scene, item.Id)
            End If
            ' A successful action clears any earlier validation message.
            GameplayValidationText.Text = ""
        Catch ex As Exception
            GameplayValidationText.Text = ex.Message
            ProjectMapEditor.SetFeedback(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Duplicate the selected gameplay item into the nearest clear floor cell and
    ''' make the duplicate the active selection.
    ''' </summary>
    Public Function DuplicateSelectedGameplayItem() As UInteger
        If _selectedEntityId = 0UI OrElse _projectSession Is Nothing Then
            Throw New InvalidDataException("Select an item to duplicate.")
        End If

        Dim scene = CloneActiveScene()
        Dim source = scene.Entities.Single(Function(entity) entity.Id = _selectedEntityId)
        If String.Equals(source.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Each level uses one Player Spawn. Place the spawn to move it.")
        End If
        ' The JSON round trip gives the duplicate its own component dictionary, independent of the
        ' source.
        Dim duplicate = JsonSerializer.Deserialize(Of SceneEntity)(JsonSerializer.Serialize(source))
        Dim sourceTransform = _runtime.Worlds.ActiveWorld.World.GetComponent(Of TransformComponent)(New Entity(source.Id))
        Dim map = ProjectMapEditor.CurrentMap

        ' Searches outward in rings of growing Manhattan distance from the source cell, up to
        ' Width + Height, which covers the whole map.
        For radius = 1 To map.Width + map.Height
            For dy = -radius To radius
                Dim dxMagnitude = radius - Math.Abs(dy)
                ' For each dy, dx is ±(radius − |dy|), or 0 on the axis. Radius 1 therefore visits
                ' (0,-1), (1,0), (-1,0), (0,1) in that order.
                Dim horizontalOffsets = If(dxMagnitude = 0, {0}, {dxMagnitude, -dxMagnitude})
                For Each dx In horizontalOffsets
                    Dim x = CSng(Math.Floor(sourceTransform.Px) + dx + 0.5)
                    Dim y = CSng(Math.Floor(sourceTransform.Py) + dy + 0.5)
                    ' Cells already holding any entity, judged by SameCell, are skipped.
                    If scene.Entities.Any(Function(candidate) SameCell(candidate, x, y)) Then Continue For

                    Try
                        ' Only InvalidDataException marks a cell as unusable; any other exception
                        ' escapes to the caller.
                        ValidatePlacement(x, y, CInt(sourceTransform.Pz), source.Components.ContainsKey("MovingPlatformComponent"))
                    Catch ex As InvalidDataException
                        Continue For
                    End Try

                    ' The id is allocated before the actor check, so a rejected cell still
                    ' advances the counter.
                    duplicate.Id = AllocateEditorEntityId(scene)
                    duplicate.Name = source.Name & " copy"
                    ' The copy keeps the source's Pz and every other transform field; only the
                    ' position changes.
                    Dim transform = JsonSerializer.Deserialize(Of TransformComponent)(JsonSerializer.Serialize(sourceTransform))
                    transform.Px = x
                    transform.Py = y
                    duplicate.Components("TransformComponent") = JsonSerializer.SerializeToElement(
                        transform,
                        New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase})
                    scene.Entities.Add(duplicate)
                    ' The proposed scene is instantiated into a fresh world so actor rules can be
                    ' checked before committing. On failure the duplicate is removed and the
                    ' search continues.
                    Try
                        Dim proposed = New World()
                        SceneEcsBridge.Instantiate(proposed, scene)
                        GameplayPlacement.ValidateActors(map, scene, proposed, duplicate.Id)
                    Catch ex As InvalidDataException
                        scene.Entities.Remove(duplicate)
                        Continue For
                    End Try
                    CommitGameplayScene(scene, duplicate.Id)
                    ProjectMapEditor.SetItemMode(GridEditMode.SelectItem)
                    ProjectMapEditor.SetFeedback("Duplicate placed in the nearest clear cell. Use Move to reposition it.")
                    Return duplicate.Id
                Next
            Next
        Next
        ' Reached only when no ring holds a cell that passes both checks.
        Throw New InvalidDataException("There is no clear floor cell for a duplicate on this floor.")
    End Function

    Private Sub OnDuplicateGameplayItemClick(sender As Object, e As RoutedEventArgs)
        Try
            DuplicateSelectedGameplayItem()
        Catch ex As Exception
            GameplayValidationText.Text = ex.Message
            ProjectMapEditor.SetFeedback(ex.Message)
        End Try
    End Sub

    ''' <summary>True when the entity's transform lies in the grid cell that holds (x, y).</summary>
    Private Shared Function SameCell(entity As SceneEntity, x As Single, y As Single) As Boolean
        Dim value As Object = Nothing
        If Not entity.Components.TryGetValue("TransformComponent", value) Then Return False
        ' The stored value may be a dictionary with "px" keys or a camelCase JsonElement, hence
        ' the round trip with case-insensitive names.
        Dim transform = JsonSerializer.Deserialize(Of TransformComponent)(JsonSerializer.Serialize(value), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        ' Compares by floor, so 3.5 and 3.9 share a cell but 3.9 and 4.0 do not.
        Return Math.Floor(transform.Px) = Math.Floor(x) AndAlso Math.Floor(transform.Py) = Math.Floor(y)
    End Function

End Class
