' Edits the selected entity's gameplay and appearance data and draws the gameplay overlay on the
' grid map. Each edit clones the active scene, changes the clone, checks it and then calls
' CommitGameplayScene. A failed check throws, which leaves the clone uncommitted. The preview
' reads the running world instead and turns each positioned entity into a lettered, colored
' marker. The shared state is _selectedEntityId, the reflected field table, the project session
' and the virtual file system that resolves proj:/ asset paths.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text.Json
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports TaldaNex.Editor.GridEditor
Imports TaldaNex.Editor.Rendering
Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Rendering.Grid

Partial Public Class MainWindow
   Inherits Window

   ''' <summary>
   ''' Holds the open project, or Nothing when no project is open. Exit destinations are checked
   ''' against its level list, and the appearance editor refuses to open without it.
   ''' </summary>
   Dim _projectSession As GameProjectSession
   ''' <summary>
   ''' Set from the current map's size each time the gameplay preview is rebuilt.
   ''' </summary>
   Private _previewMapWidth As Integer
   Private _previewMapHeight As Integer
   ''' <summary>
   ''' Each entry pairs an editor control with the component type name it writes and the reflected
   ''' property it sets. An entry with a Nothing property stands for the entity name field.
   ''' </summary>
   Private ReadOnly _gameplayFields As New Dictionary(Of String, (Control As Control, ComponentName As String, [Property] As PropertyInfo))
   ''' <summary>
   ''' Resolves proj:/ paths for existence checks and opens asset streams for audio decoding.
   ''' </summary>
   Private _vfs As IVirtualFileSystem
   ''' <summary>
   ''' Disk folder scanned recursively for .glb models, which are then turned into VFS paths.
   ''' </summary>
   Private _contentRoot As String


   ''' <summary>
   ''' Reads every registered field into a cloned scene. The first failed check or conversion stops
   ''' the apply and shows its message, so a half-applied edit is never committed.
   ''' </summary>
   Private Sub OnApplyGameplayClick(sender As Object, e As RoutedEventArgs)
      ' An id of 0 means no entity is selected.
      If Me._selectedEntityId = 0 Then
         Return
      End If

      Try

         ' Editing a clone keeps the live scene unchanged if any later step throws.
         Dim scene = Me.CloneActiveScene()
         Dim entity = scene.Entities.Single(Function(item) item.Id = Me._selectedEntityId)
         ' One instance per component name, so several fields that edit the same component build
         ' up changes on a shared object.
         Dim components = New Dictionary(Of String, Object)
         For Each field In _gameplayFields.Values
            ' CheckBox controls give an empty string here; their value is read from IsChecked
            ' below.
            Dim text = If(TypeOf field.Control Is TextBox, CType(field.Control, TextBox).Text,
                          If(TypeOf field.Control Is ComboBox, CType(field.Control, ComboBox).Text, ""))

            ' The name field keeps the spawn rule both ways, trimmed and case-insensitive: a
            ' Player Spawn can't be renamed away, and nothing else can be renamed into one. For
            ' example, " player spawn " on the spawn entity passes.
            If field.Property Is Nothing Then
               If String.IsNullOrWhiteSpace(text) Then
                  Throw New InvalidDataException("Entity name is required.")
               ElseIf String.Equals(entity.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase) AndAlso
                      Not String.Equals(text.Trim(), "Player Spawn", StringComparison.OrdinalIgnoreCase) Then
                  Throw New InvalidDataException("Keep the Player Spawn name so the game can find it.")
               ElseIf Not String.Equals(entity.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase) AndAlso
                      String.Equals(text.Trim(), "Player Spawn", StringComparison.OrdinalIgnoreCase) Then
                  Throw New InvalidDataException("Use the Player Spawn palette item to author a spawn.")
               End If
               entity.Name = text.Trim()
               Continue For
            End If
            ' The property's declaring type gives the concrete component type to deserialize into
            ' or create.
            Dim owner = field.Property.DeclaringType
            If Not components.ContainsKey(field.ComponentName) Then
               ' A JSON round trip turns the stored value into the typed component, and
               ' case-insensitive matching accepts the camelCase keys it is saved with. A
               ' component the entity lacks starts from its parameterless constructor.
               components(field.ComponentName) = If(entity.Components.ContainsKey(field.ComponentName),
                                                    JsonSerializer.Deserialize(JsonSerializer.Serialize(entity.Components(field.ComponentName)), owner, New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}),
                                                    Activator.CreateInstance(owner))
            End If
            Dim value As Object
            ' AndAlso binds tighter than OrElse, so this matches either the trigger's DoorId or
            ' the script's TargetDoorId. A Nothing SelectedValue means nothing was picked, which
            ' differs from the No door entry.
            If field.ComponentName = "TriggerVolumeComponent" AndAlso field.Property.Name = "DoorId" OrElse
               field.ComponentName = "ScriptComponent" AndAlso field.Property.Name = "TargetDoorId" Then
               value = CType(field.Control, ComboBox).SelectedValue
               If value Is Nothing Then
                  Throw New InvalidDataException("Choose a door or No door.")
               End If
            ElseIf field.Property.Name = "DestinationLevelId" Then
               value = CType(field.Control, ComboBox).SelectedValue
               If value Is Nothing Then
                  Throw New InvalidDataException("Choose a destination or Finish game.")
               End If
               ' An empty destination means finish the game. Any other id must match a registered
               ' level, and without an open session every non-empty id fails.
               If CStr(value) <> "" AndAlso (_projectSession Is Nothing OrElse Not _projectSession.Project.Levels.Any(Function(level) level.Id = CStr(value))) Then
                  Throw New InvalidDataException("Exit destination is not registered in this project.")
               End If
            ElseIf field.Property.PropertyType Is GetType(Boolean) Then
               value = CType(field.Control, CheckBox).IsChecked
            ElseIf field.Property.PropertyType.IsEnum Then
               value = CType(field.Control, ComboBox).SelectedItem
            ElseIf field.Property.PropertyType Is GetType(List(Of String)) Then
               ' Splits on commas, trims entries and drops blanks, so "a, b,,c" becomes three
               ' items.
               value = text.Split(","c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries).ToList()
            Else
               ' Invariant culture makes "1.5" parse the same whatever the UI locale. A bad number
               ' throws, and its message reaches the validation text.
               value = Convert.ChangeType(text, field.Property.PropertyType, Globalization.CultureInfo.InvariantCulture)
            End If
            field.Property.SetValue(components(field.ComponentName), value)
            ' A non-empty ambient sound must be an existing proj:/ asset. Decoding it as a loop
            ' confirms the file is usable, and a decoder error aborts the apply.
            If field.ComponentName = "AmbientSoundComponent" AndAlso field.Property.Name = "Sound" AndAlso text <> "" Then
               If Not text.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) OrElse Not _vfs.Exists(text) Then
                  Throw New InvalidDataException("Choose an existing project audio asset or leave it blank.")
               End If
               Using stream = _vfs.OpenRead(text)
                  WaveClip.DecodeLoop(stream, Path.GetExtension(text))
               End Using
            End If
            ' Every non-empty string property of this component is treated as an audio path. Music
            ' goes through MusicDecoder; every other property must read as a WaveClip.
            If field.ComponentName = "GameSoundsComponent" AndAlso field.Property.PropertyType Is GetType(String) AndAlso text <> "" Then
               If Not text.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) OrElse Not _vfs.Exists(text) Then
                  Throw New InvalidDataException("Choose an existing project audio asset or leave it blank.")
               End If
               Using stream = _vfs.OpenRead(text)
                  If field.Property.Name = "Music" Then
                     MusicDecoder.Validate(stream, Path.GetExtension(text), False)
                  Else
                     WaveClip.Read(stream)
                  End If
               End Using
            End If
            ' This applies to TexturePath in any component, and blank text fails too because it
            ' can't start with proj:/.
            If field.Property.Name = "TexturePath" Then
               If Not text.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) OrElse Not _vfs.Exists(text) Then
                  Throw New InvalidDataException("Choose an existing project texture.")
               End If
            End If
         Next

         ' Writes each touched component back as a camelCase JsonElement. Components with no
         ' fields in the table are left as stored.
         For Each item In components
            entity.Components(item.Key) = JsonSerializer.SerializeToElement(item.Value, New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase})
         Next
         ' Script settings are applied after the gameplay components are written and before the
         ' trigger and platform state are rebuilt.
         Me.ApplyScriptSettings(scene, entity)

         ' Every apply resets the trigger's runtime state. A linked door must exist in this scene,
         ' and its activation is forced to Trigger.
         Dim trigger As Object = Nothing
         If entity.Components.TryGetValue("TriggerVolumeComponent", trigger) Then
            Dim tc = JsonSerializer.Deserialize(Of TriggerVolumeComponent)(JsonSerializer.Serialize(trigger), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
            entity.Components("TriggerStateComponent") = New TriggerStateComponent()
            If tc.DoorId <> 0 Then
               Dim door = scene.Entities.FirstOrDefault(Function(candidate) candidate.Id = tc.DoorId)
               If door Is Nothing Then Throw New InvalidDataException("Choose a door in this level.")
               ' If the linked entity has no DoorComponent, the indexer throws and its message is
               ' shown.
               Dim dc = JsonSerializer.Deserialize(Of DoorComponent)(JsonSerializer.Serialize(door.Components("DoorComponent")), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
               dc.Activation = DoorActivation.Trigger
               door.Components("DoorComponent") = dc
            End If
         End If

         Dim platform As Object = Nothing
         ' Moving platform runtime state is rebuilt on each apply, with the wait counter seeded
         ' from WaitAtEnds.
         If entity.Components.TryGetValue("MovingPlatformComponent", platform) Then
            Dim pc = JsonSerializer.Deserialize(Of MovingPlatformComponent)(JsonSerializer.Serialize(platform), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
            entity.Components("MovingPlatformStateComponent") = New MovingPlatformStateComponent With {.WaitRemaining = pc.WaitAtEnds}
         End If

         ' Reached only after every field and link check has passed.
         CommitGameplayScene(scene, entity.Id)

      Catch ex As Exception
         ' Any exception, from validation, conversion or decoding, is reported here and the cloned
         ' scene is dropped.
         Me.GameplayValidationText.Text = ex.Message
      End Try

   End Sub

   ''' <summary>
   ''' Builds one marker per entity that has a TransformComponent in the active runtime world. It
   ''' returns without change when there is no map or active scene.
   ''' </summary>
   Private Sub RefreshGameplayPreview()
      Dim map = Me.ProjectMapEditor.CurrentMap
      Dim world = Me._runtime.Worlds.ActiveWorld
      If map Is Nothing OrElse world?.Scene Is Nothing Then
         Return
      End If
      Me._previewMapWidth = map.Width
      Me._previewMapHeight = map.Height

      Dim actors As New List(Of GridActorMarker)
      For Each actor In world.World.Query(Of TransformComponent)()
         ' Default marker: sky-blue "S" with a 0.25 radius, replaced by the checks below.
         Dim marker = New GridActorMarker With {
            .Id = actor.Item1.Id,
            .X = actor.Item2.Px,
            .Y = actor.Item2.Py,
            .Elevation = CInt(actor.Item2.Pz),
            .Letter = "S",
            .Color = Media.Brushes.LightSkyBlue,
            .Radius = 0.25F
         }
         ' The spawn is found by its scene name, not by a component.
         If world.Scene.Entities.Any(Function(item) item.Id = actor.Item1.Id AndAlso
                                                    String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase)) Then
            marker.Letter = "P"
            marker.Color = Media.Brushes.LimeGreen
         End If
         Dim light As LightComponent = Nothing
         ' Light styling can still be overridden by the component chain further down, for example
         ' when the same entity also has a trigger.
         If world.World.TryGetComponent(actor.Item1, light) Then
            marker.Letter = "L"
            marker.Color = New Media.SolidColorBrush(Media.Color.FromScRgb(1.0F, light.Red, light.Green, light.Blue))
            ' The range circle is drawn only for the selected light, and never for a directional
            ' light.
            marker.Radius = If(actor.Item1.Id = _selectedEntityId AndAlso light.Kind <> LightKind.Directional, light.Range, 0.25F)
            If actor.Item1.Id = _selectedEntityId AndAlso light.Kind <> LightKind.Point Then
               ' Yaw in degrees gives direction: sine drives X and cosine drives Y, with length
               ' capped at 3. Yaw 90 with range 10 puts the tip 3 units along +X.
               marker.DestinationX = marker.X + CSng(Math.Sin(light.Yaw * Math.PI / 180.0R)) * Math.Min(light.Range, 3.0F)
               marker.DestinationY = marker.Y + CSng(Math.Cos(light.Yaw * Math.PI / 180.0R)) * Math.Min(light.Range, 3.0F)
               marker.DestinationElevation = CSng(marker.Elevation)
               marker.RouteLabel = $"{light.Kind}: pitch {light.Pitch:0}°"
            End If
         End If
         Dim rigidBody As RigidBodyComponent = Nothing
         Dim trigger As TriggerVolumeComponent = Nothing
         Dim enemy As EnemyComponent = Nothing
         Dim pickup As PickupComponent = Nothing
         Dim door As DoorComponent = Nothing
         Dim [exit] As ExitComponent = Nothing
         Dim checkpoint As CheckpointComponent = Nothing
         ' Only the first matching component in this chain styles the marker. The order is
         ' trigger, ambient sound, reverb, rigid body, enemy, pickup, door, checkpoint, exit.
         If world.World.TryGetComponent(actor.Item1, trigger) Then
            Dim bounds = TriggerGeometry.Bounds(actor.Item2, trigger)
            marker.Letter = "T"
            marker.Color = Media.Brushes.MediumPurple
            marker.Width = bounds.Width
            marker.Depth = bounds.Depth
            Dim target As TransformComponent = Nothing
            ' The door link is drawn only when the door entity has a transform in this world.
            If trigger.DoorId <> 0 AndAlso world.World.TryGetComponent(New Entity(trigger.DoorId), target) Then
               marker.DestinationX = target.Px
               marker.DestinationY = target.Py
               marker.DestinationElevation = target.Pz
               marker.IsDoorLink = True
               marker.RouteLabel = $"Door {trigger.DoorId} (floor {target.Pz:0}): {trigger.Mode}"
            End If
         ElseIf world.World.HasComponent(Of AmbientSoundComponent)(actor.Item1) Then
            Dim sound = world.World.GetComponent(Of AmbientSoundComponent)(actor.Item1)
            marker.Letter = "A"
            marker.Color = Media.Brushes.MediumSeaGreen
            marker.Width = sound.Radius * 2.0F
            marker.Depth = sound.Radius * 2.0F
            marker.RouteLabel = If(sound.Sound = "", "Ambient: choose a sound",
                                   $"Ambient: {Path.GetFileName(sound.Sound)} ({sound.InnerRadius:0.#}-{sound.Radius:0.#} u)")
         ElseIf world.World.HasComponent(Of ReverbZoneComponent)(actor.Item1) Then
            Dim reverb = world.World.GetComponent(Of ReverbZoneComponent)(actor.Item1)
            marker.Letter = "R"
            marker.Color = Media.Brushes.SteelBlue
            marker.Width = reverb.Width
            marker.Depth = reverb.Depth
            marker.RouteLabel = $"Reverb: {reverb.Preset}, wet {reverb.Wet:0.00}"
         ElseIf world.World.TryGetComponent(actor.Item1, rigidBody) Then
            Dim bounds = RigidBodyGeometry.Bounds(actor.Item2, rigidBody)
            ' Fixed bodies show as "B"; all other motions show as "S".
            marker.Letter = If(rigidBody.Motion = BodyMotion.Fixed, "B", "S")
            marker.Color = If(rigidBody.Motion = BodyMotion.Fixed, Media.Brushes.Peru, Media.Brushes.SlateGray)
            marker.Width = bounds.Width
            marker.Depth = bounds.Depth
            Dim platform As MovingPlatformComponent = Nothing
            If world.World.TryGetComponent(actor.Item1, platform) Then
               ' Platform offset X and Z map to grid X and Y, and offset Y raises the
               ' destination's elevation.
               Dim offset = platform.Offset()
               marker.Letter = "L"
               marker.Color = Media.Brushes.DarkTurquoise
               marker.DestinationX = marker.X + offset.X
               marker.DestinationY = marker.Y + offset.Z
               marker.DestinationElevation = marker.Elevation + offset.Y
               marker.RouteLabel = $"{platform.Axis}: {platform.Distance:+0.##;-0.##} units"
            End If
         ElseIf world.World.TryGetComponent(actor.Item1, enemy) Then
            marker.Letter = "E"
            marker.Color = Media.Brushes.OrangeRed
            ' The radius is scaled by the larger absolute horizontal scale, so radius 0.5 with Sx
            ' −2 and Sz 1 gives 1.0.
            marker.Radius = enemy.Radius * Math.Max(Math.Abs(actor.Item2.Sx), Math.Abs(actor.Item2.Sz))
         ElseIf world.World.TryGetComponent(actor.Item1, pickup) Then
            ' Key shows "K", Ammo "A" and Weapon "W" (set below); any other kind shows "H".
            marker.Letter = If(pickup.Kind = PickupKind.Key, "K", If(pickup.Kind = PickupKind.Ammo, "A", "H"))
            marker.Color = If(pickup.Kind = PickupKind.Key, Media.Brushes.Gold, If(pickup.Kind = PickupKind.Ammo, Media.Brushes.DarkOrange, Media.Brushes.DeepSkyBlue))
            marker.Radius = pickup.Radius
            If pickup.Kind = PickupKind.Weapon Then
               marker.Letter = "W"
               marker.Color = Media.Brushes.MediumSpringGreen
            End If
         ElseIf world.World.TryGetComponent(actor.Item1, door) Then
            marker.Letter = "D"
            marker.Color = Media.Brushes.Goldenrod
            ' Ry is truncated to an integer. Values such as 90 or 270 swap the footprint, so at Ry
            ' 90 the width becomes Depth×Sz.
            Dim swapped = CInt(actor.Item2.Ry) Mod 180 <> 0
            marker.Width = If(swapped, door.Depth * actor.Item2.Sz, door.Width * actor.Item2.Sx)
            marker.Depth = If(swapped, door.Width * actor.Item2.Sx, door.Depth * actor.Item2.Sz)
         ElseIf world.World.TryGetComponent(actor.Item1, checkpoint) Then
            marker.Letter = "C"
            marker.Color = Media.Brushes.Cyan
            marker.Radius = checkpoint.Radius
         ElseIf world.World.TryGetComponent(actor.Item1, [exit]) Then
            marker.Letter = "X"
            marker.Color = Media.Brushes.LimeGreen
            marker.Radius = [exit].Radius
         End If
         actors.Add(marker)
      Next
      ProjectMapEditor.SetActors(actors, _selectedEntityId)
      QueueLightingPreview()
      ' Appearance errors are shown as text but do not undo the grid markers already sent.
      Try
         Dim appearance = New EntityVisualResources(Me._vfs, world.World)
         ViewportHost.GlobalInstance?.RenderHost?.SetActors(SceneActorVisuals.Build(world.World, 0UI, appearance), map.Width, map.Height)
      Catch ex As Exception
         GameplayValidationText.Text = "Appearance preview: " & ex.Message
      End Try
   End Sub

   ''' <summary>
   ''' Snapshots the selected entity's appearance components, the known textures and every .glb
   ''' model. The callback captures entityId, so a later change of selection doesn't redirect the
   ''' apply.
   ''' </summary>
   Public Function CreateAppearanceEditor() As AppearanceWindow
      If _projectSession Is Nothing OrElse _selectedEntityId = 0 Then
         Throw New InvalidOperationException("Open a project and select an entity.")
      End If
      Dim entityId = _selectedEntityId
      Dim entity = CloneActiveScene().Entities.Single(Function(actor) actor.Id = entityId)
      Dim appearance As New EntityAppearance With {
         .Sprite = AppearanceComponent(Of SpriteComponent)(entity),
         .Mesh = AppearanceComponent(Of MeshComponent)(entity),
         .Sheet = AppearanceComponent(Of SpriteAnimationComponent)(entity),
         .Animation = AppearanceComponent(Of AnimationComponent)(entity),
         .Material = AppearanceComponent(Of MaterialComponent)(entity)
      }
      ' Scans the content folder on disk each time the editor opens, then converts the results to
      ' VFS paths and sorts them.
      Dim models = Directory.GetFiles(_contentRoot, "*.glb", SearchOption.AllDirectories).Select(Function(path) ToVfs(path)).OrderBy(Function(path) path).ToArray()
      Return New AppearanceWindow(appearance, _textureItems.Select(Function(item) item.VfsPath).ToArray(), models, _vfs, Sub(changed) ApplyAppearance(entityId, changed),
                                  AppearanceComponent(Of TransformComponent)(entity),
                                  AppearanceComponent(Of EnemyComponent)(entity))
   End Function

   ''' <summary>
   ''' Returns Nothing when the entity lacks the component; otherwise a JSON round trip yields a
   ''' typed copy.
   ''' </summary>
   Private Shared Function AppearanceComponent(Of T As Class)(actor As SceneEntity) As T
      Dim value As Object = Nothing
      If Not actor.Components.TryGetValue(GetType(T).Name, value) Then Return Nothing
      Return JsonSerializer.Deserialize(Of T)(JsonSerializer.Serialize(value), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
   End Function

   Public Sub ApplyAppearance(entityId As UInteger, data As EntityAppearance)
      ' Comparing the two null tests rejects both having a sprite and a mesh and having neither,
      ' so exactly one must be set.
      If data Is Nothing OrElse (data.Sprite Is Nothing) = (data.Mesh Is Nothing) Then Throw New InvalidDataException("Choose a sprite or model appearance.")
      Dim scene = CloneActiveScene()
      Dim entity = scene.Entities.Single(Function(actor) actor.Id = entityId)
      ' Clears all appearance data, including animation and material state, so nothing stale
      ' survives a switch between sprite and model.
      For Each type In {GetType(SpriteComponent), GetType(MeshComponent), GetType(SpriteAnimationComponent), GetType(AnimationComponent), GetType(AnimationStateComponent), GetType(MaterialComponent), GetType(MaterialStateComponent)}
         entity.Components.Remove(type.Name)
      Next
      If data.Sprite IsNot Nothing Then entity.Components("SpriteComponent") = data.Sprite
      ' This check runs after the sprite is assigned, but a throw here still discards the clone.
      If data.Sprite IsNot Nothing AndAlso (String.IsNullOrWhiteSpace(data.Sprite.TexturePath) OrElse Not data.Sprite.TexturePath.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) OrElse Not _vfs.Exists(data.Sprite.TexturePath)) Then Throw New InvalidDataException("Choose an existing project sprite texture.")
      If data.Mesh IsNot Nothing Then entity.Components("MeshComponent") = data.Mesh
      If data.Sheet IsNot Nothing Then entity.Components("SpriteAnimationComponent") = data.Sheet
      If data.Material IsNot Nothing Then entity.Components("MaterialComponent") = data.Material.Copy()
      If data.Animation IsNot Nothing Then entity.Components("AnimationComponent") = data.Animation
      ' A fresh world is built from the edited scene so that placement can be checked before the
      ' commit.
      Dim world As New World()
      SceneEcsBridge.Instantiate(world, scene)
      Dim appearance = New EntityVisualResources(_vfs, world)
      ' Placement is checked against the current map for this entity; a failure throws before
      ' anything is committed.
      GameplayPlacement.ValidateActors(ProjectMapEditor.CurrentMap, scene, world, entityId)
      CommitGameplayScene(scene, entityId)
   End Sub

End Class
