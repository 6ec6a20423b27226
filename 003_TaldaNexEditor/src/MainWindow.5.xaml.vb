' Builds one editor control in the gameplay inspector for a single component property, or for the
' entity name when no property is given. It first derives a readable caption from the property
' name and applies per-component wording. It then picks a control from the property type and the
' component/label pair: a check box, an enum or lookup combo box, or a plain text box. Lookup
' lists come from the cloned active scene, the open project session or the loaded texture items.
' The finished control is appended to GameplayInspector and registered in _gameplayFields under
' its key, together with its component and property, so later code can find it again.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports AvalonDock
Imports AvalonDock.Layout
Imports TaldaNex.Editor.Panels
Imports TaldaNex.Engine.Core
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Interaction
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Rendering
Imports Serilog
Imports StbImageSharp
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' A Nothing prop stands for the entity name field and is captioned "Name". The _gameplayFields
    ''' assignment at the end overwrites an existing key, but the controls are always appended, so
    ''' calling twice with the same key leaves two sets of controls on screen.
    ''' </summary>
    Private Sub AddGameplayField(key As String, component As String, prop As PropertyInfo, value As Object)
        Dim label = If(prop Is Nothing, "Name", prop.Name)
        ' Inserts a space wherever a lowercase letter is followed by an uppercase one, so
        ' "WaitAtEnds" becomes "Wait At Ends" and "DoorId" becomes "Door Id". Runs of capitals are
        ' not split.
        Dim description = Regex.Replace(label, "([a-z])([A-Z])", "$1 $2")
        If component = "ScriptComponent" Then
            If label = "ManagedKeys" Then description = "Script-managed keys (comma separated)"
            If label = "Asset" Then description = "Lua script (blank = none)"
            If label = "TargetDoorId" Then description = "Default door (optional legacy binding)"
        End If
        If component = "TriggerVolumeComponent" Then
            If label = "DoorId" Then description = "Linked door (this level)"
            If label = "Actors" Then description = "Activated by"
            If label = "Mode" Then description = "Door behavior"
            If label = "Height" Then description = "Sensing height"
            If label = "ShowPlate" Then description = "Show pressure plate in game"
        End If
        If component = "DoorComponent" AndAlso label = "Activation" Then description = "Opens when (Proximity or Trigger)"
        If component = "MovingPlatformComponent" Then
            If label = "Axis" Then description = "Travel axis (Vertical or grid X/Y)"
            If label = "Distance" Then description = "Travel distance (units; negative reverses direction)"
            If label = "Speed" Then description = "Travel speed (units/second)"
            If label = "WaitAtEnds" Then description = "Wait at each end (seconds)"
        End If
        If component = "RigidBodyComponent" Then
            If label = "Motion" Then description = "Movement (Pushable or Fixed)"
            If label = "Mass" Then description = "Mass (kg; pushable boxes)"
        End If
        If component = "CombatEffectsComponent" Then
            ' This check runs before the Enabled and DamageIndicatorOpacity overrides, so any
            ' label ending in "Duration" keeps its spaced name and gains the suffix; a later full
            ' assignment would discard that suffix.
            If label.EndsWith("Duration", StringComparison.Ordinal) Then description &= " (seconds; 0 = off)"
            If label = "Enabled" Then description = "Show combat effects"
            If label = "DamageIndicatorOpacity" Then description = "Damage edge opacity (0–0.8)"
            If label = "TracerWidth" OrElse label = "ImpactSize" Then description &= " (units)"
        End If
        If component = "GameSoundsComponent" Then
            If label = "Enabled" Then description = "Play game sounds"
            If label = "Gain" Then description = "Level sound gain (0–1)"
            ' This is appended to whatever caption exists at this point. "Music" gets the
            ' multi-format hint and every other string property of this component gets the WAV
            ' hint. The assignments below replace the caption completely for the labels they
            ' match.
            If prop?.PropertyType Is GetType(String) Then description &= If(label = "Music", " (WAV/OGG/MP3; blank = none)", " (WAV; blank = silent)")
            If label = "MusicGain" Then description = "Level music gain (0–1)"
            If label = "SpatialEffects" Then description = "Directional enemy, door and impact sounds"
            If label = "NearDistance" Then description = "Full-volume distance (units)"
            If label = "FarDistance" Then description = "Silent beyond distance (units)"
        End If
        ' From here on, the checks without a component test apply to properties of every
        ' component. Because they run after the component blocks, they can append to or override
        ' earlier wording.
        If label = "CanMove" Then description = "Pursue the player"
        If label = "MoveSpeed" Then description = "Walk speed (units/second)"
        If component = "PlayerMovementComponent" AndAlso label = "WalkSpeed" Then description = "Walk speed (units/second)"
        If component = "PlayerMovementComponent" AndAlso label = "RunSpeed" Then description = "Run speed while holding Run/Shift (units/second)"
        If component = "EnemyComponent" AndAlso label = "RunSpeed" Then description = "Run speed while the player is in sight (units/second)"
        If component = "NpcComponent" AndAlso label = "RunSpeed" Then description = "Run speed while fleeing (units/second)"
        If label = "MemoryDuration" Then description = "Pursue last seen position (seconds)"
        If label = "PreferredDistance" Then description = "Preferred attack distance (units)"
        If label = "DetectionRange" Then description = "Sight range (units)"
        ' This appends to the current caption rather than replacing it, so these interval labels
        ' keep their spaced names plus " (seconds)".
        If label = "ShotInterval" OrElse label = "AttackInterval" OrElse label = "ReloadDuration" Then description &= " (seconds)"
        If component = "WeaponComponent" AndAlso label = "MagazineAmmo" Then description = "Starting magazine rounds"
        If component = "WeaponComponent" AndAlso label = "ReserveAmmo" Then description = "Starting reserve rounds"
        If component = "WeaponComponent" AndAlso label = "MagazineCapacity" Then description = "Magazine capacity (rounds)"
        If component = "WeaponComponent" AndAlso label = "MaximumReserveAmmo" Then description = "Reserve capacity (rounds)"
        If component = "PickupComponent" AndAlso label = "Amount" Then description = "Pickup amount"
        If component = "PickupComponent" AndAlso label = "WeaponId" Then description = "Weapon (blank ammo target = equipped)"
        ' This appends to captions set earlier. A TriggerVolumeComponent Height first becomes
        ' "Sensing height" and then "Sensing height (units)".
        If label = "Radius" OrElse label = "Width" OrElse label = "Depth" OrElse label = "Height" OrElse label = "Range" OrElse label = "AttackRange" OrElse label = "ActivationRadius" Then description &= " (units)"
        If component = "HealthComponent" AndAlso label = "Current" Then description = "Starting health"
        If label = "IsOpen" Then description = "Start open"
        If component = "SpriteComponent" AndAlso label = "Visible" Then description = "Show sprite (collision is unchanged)"
        If label = "RequiredKey" Then description = "Required key (blank = none)"
        If label = "Keys" Then description = "Starting keys (comma separated)"
        If label = "DestinationLevelId" Then description = "Exit destination"

        Dim editor As Control
        ' Branch order decides the control. Booleans and enums are tested first, so they win over
        ' any label-based branch below. With prop Nothing, the ?. comparison is False and the name
        ' falls through to the text box.
        If prop?.PropertyType Is GetType(Boolean) Then
            editor = New CheckBox With {
                .IsChecked = CBool(value),
                .Content = description
            }
        ElseIf prop IsNot Nothing AndAlso prop.PropertyType.IsEnum Then
            editor = New ComboBox With {
                .ItemsSource = [Enum].GetValues(prop.PropertyType),
                .SelectedItem = value
            }
        ElseIf (component = "TriggerVolumeComponent" AndAlso label = "DoorId") _
               OrElse (component = "ScriptComponent" AndAlso label = "TargetDoorId") Then
            ' Id 0 is the "no door" choice. It is followed by every entity in the cloned active
            ' scene that carries a DoorComponent, ordered by Id and shown as "Name (Id)".
            Dim options As New List(Of KeyValuePair(Of UInteger, String)) From {
                New KeyValuePair(Of UInteger, String)(0UI, "No door (events only)")
            }
            options.AddRange(CloneActiveScene().Entities.
                             Where(Function(item) item.Components.ContainsKey("DoorComponent")).
                             OrderBy(Function(item) item.Id).
                             Select(Function(item) New KeyValuePair(Of UInteger, String)(item.Id, $"{item.Name} ({item.Id})")))
            ' A stored id that matches no listed door is added as a "Missing door (n)" entry, so
            ' the combo can still select the current value instead of showing it blank.
            Dim doorId As UInteger = CUInt(value)
            If Not options.Any(Function(item) item.Key = doorId) Then
                options.Add(New KeyValuePair(Of UInteger, String)(doorId, $"Missing door ({doorId})"))
            End If
            editor = New ComboBox With {
                .ItemsSource = options,
                .DisplayMemberPath = "Value",
                .SelectedValuePath = "Key",
                .SelectedValue = doorId
            }
        ElseIf label = "DestinationLevelId" Then
            ' The empty string means the exit finishes the game. Without a project session, that
            ' is the only built-in option.
            Dim options As New List(Of KeyValuePair(Of String, String)) From {
                New KeyValuePair(Of String, String)("", "Finish game")
            }
            If _projectSession IsNot Nothing Then
                options.AddRange(_projectSession.Project.Levels.
                                 Select(Function(level) New KeyValuePair(Of String, String)(level.Id, level.Name)))
            End If
            ' A null or non-string value is treated as "", which selects "Finish game". Any other
            ' unknown id is appended as a "Missing level" entry so it stays selectable.
            Dim destinationId As String = If(TryCast(value, String), "")
            If Not options.Any(Function(item) item.Key = destinationId) Then
                options.Add(New KeyValuePair(Of String, String)(destinationId, "Missing level: " & destinationId))
            End If
            editor = New ComboBox With {
                .ItemsSource = options,
                .DisplayMemberPath = "Value",
                .SelectedValuePath = "Key",
                .SelectedValue = destinationId
            }
        ElseIf component = "ScriptComponent" AndAlso label = "Asset" Then
            ' The combo is editable and starts with a blank entry, so the user can clear the
            ' script or type a path that is not in the project list.
            Dim combo = New ComboBox With {.IsEditable = True}
            combo.ItemsSource = New String() {String.Empty}.Concat(ProjectScriptPaths()).ToArray()
            combo.Text = CStr(value)
            editor = combo
        ElseIf component = "AmbientSoundComponent" AndAlso label = "Sound" Then
            Dim combo = New ComboBox With {.IsEditable = True}
            combo.ItemsSource = New String() {String.Empty}.Concat(ProjectSoundPaths(True)).ToArray()
            combo.Text = CStr(value)
            editor = combo
        ElseIf component = "GameSoundsComponent" AndAlso prop.PropertyType Is GetType(String) Then
            Dim combo = New ComboBox With {.IsEditable = True}
            combo.ItemsSource = New String() {String.Empty}.Concat(ProjectSoundPaths(label = "Music")).ToArray()
            combo.Text = CStr(value)
            editor = combo
        ElseIf component = "PickupComponent" AndAlso label = "WeaponId" Then
            ' Weapon choices come only from the entity named "Player Spawn", matched
            ' case-insensitively. The list offers its WeaponComponent id, then each loadout weapon
            ' id, after a leading blank. Without that entity only the blank remains, but the combo
            ' is still editable.
            Dim player = CloneActiveScene().Entities.FirstOrDefault(Function(item) String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase))
            Dim weaponIds As New List(Of String) From {""}
            If player IsNot Nothing Then
                Dim weapon = AppearanceComponent(Of WeaponComponent)(player)
                Dim loadout = AppearanceComponent(Of WeaponLoadoutComponent)(player)
                If weapon IsNot Nothing Then weaponIds.Add(weapon.Id)
                If loadout IsNot Nothing Then weaponIds.AddRange(loadout.Weapons.Select(Function(item) item.Id))
            End If

            editor = New ComboBox With {.IsEditable = True, .ItemsSource = weaponIds, .Text = CStr(value)}
        ElseIf label = "TexturePath" Then
            editor = New ComboBox With {
                .IsEditable = True,
                .ItemsSource = _textureItems.Select(Function(item) item.VfsPath).ToArray(),
                .Text = CStr(value)
            }
        ElseIf label = "Key" OrElse label = "RequiredKey" Then
            ' Key names are gathered case-insensitively, so "Red" and "red" collapse to one entry.
            Dim availableKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' With a session open, every document scene is scanned; otherwise only a clone of the
            ' active scene is scanned.
            For Each sceneDocument In If(_projectSession Is Nothing,
                                         {CloneActiveScene()},
                                         _projectSession.Documents.Values.Select(Function(document) document.Scene).ToArray())
                ' Each scene is instantiated into a fresh World so the typed component queries
                ' below can read pickups, inventories and scripts. Nothing here changes the scene
                ' documents.
                Dim world As New World()
                SceneEcsBridge.Instantiate(world, sceneDocument)
                ' Only key-kind pickups contribute their Key value.
                availableKeys.UnionWith(world.Query(Of PickupComponent)().
                                        Where(Function(item) item.Item2.Kind = PickupKind.Key).
                                        Select(Function(item) item.Item2.Key))
                For Each inventory In world.Query(Of InventoryComponent)()
                    availableKeys.UnionWith(inventory.Item2.Keys)
                Next
                For Each script In world.Query(Of ScriptComponent)()
                    availableKeys.UnionWith(script.Item2.ManagedKeys)
                Next
            Next
            ' The sorted union feeds an editable combo, so a key that appears nowhere yet can
            ' still be typed. A null value shows as empty text.
            editor = New ComboBox With {
                .IsEditable = True,
                .ItemsSource = availableKeys.OrderBy(Function(item) item).ToArray(),
                .Text = If(TryCast(value, String), "")
            }
        Else
            ' List values are joined with ", " to match the comma-separated captions. Other values
            ' use the invariant culture, so a number such as 1.5 is shown with a dot regardless of
            ' the system locale.
            Dim text As String = If(TypeOf value Is List(Of String),
                                    String.Join(", ", CType(value, List(Of String))),
                                    Convert.ToString(value, CultureInfo.InvariantCulture))
            editor = New TextBox With {.Text = text}
        End If

        ' The field key stored in Tag lets event handlers and readers map a control back to its
        ' _gameplayFields entry.
        editor.Margin = New Thickness(0, 2, 0, 4)
        editor.Tag = key
        ' A check box shows its caption as its own content, so only the other controls get a
        ' separate TextBlock label above them.
        If Not TypeOf editor Is CheckBox Then GameplayInspector.Children.Add(New TextBlock With {.Text = description})
        GameplayInspector.Children.Add(editor)
        ' The editor is stored with its component name and PropertyInfo so the value can later be
        ' read from the right control type and written to the matching property.
        _gameplayFields(key) = (editor, component, prop)
    End Sub

End Class
