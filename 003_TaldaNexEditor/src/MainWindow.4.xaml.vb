' Builds the gameplay inspector panel for the selected entity by clearing the previous controls
' and field map, then adding a name field, action buttons and one editable field for each readable
' and writable property of the gameplay components the entity carries. Each component is turned
' into its concrete type through a JSON round trip so that its properties can be read by
' reflection. Every field goes through AddGameplayField into _gameplayFields, keyed by "Name" or
' "ComponentName.Property", so later code can find it by that key. The buttons only hook up click
' handlers.
Imports System.Windows.Threading
Imports TaldaNex.Editor.Models
Imports TaldaNex.Editor.Services
Imports TaldaNex.Editor.Windows
Imports TaldaNex.Engine.Audio
Imports TaldaNex.Engine.Core.Assets
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Entities
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Scripting
Imports Microsoft.Win32
Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Gameplay inspector"

    ''' <summary>
    ''' Which fields appear depends on component values at the moment this runs. Changing a pickup's
    ''' Kind or a door's Activation in the panel does not show or hide fields until this method runs
    ''' again.
    ''' </summary>
    Private Sub LoadGameplayInspector()
        ' Reset the panel, the field map and the validation text first, so nothing from the
        ' previous selection stays behind. This also covers the no-selection case that returns
        ' early below.
        GameplayInspector.Children.Clear()
        _gameplayFields.Clear()
        GameplayValidationText.Text = ""
        ' An id of 0 means nothing is selected, which disables Apply and ends the method at the
        ' next line.
        ApplyGameplayButton.IsEnabled = _selectedEntityId <> 0

        If _selectedEntityId = 0 Then Return
        ' Single throws if the selected id is missing from the scene or appears more than once.
        ' Defaulting a ScriptComponent when none exists gives every entity a Script section to
        ' attach a script from.
        Dim entity = CloneActiveScene().Entities.Single(Function(item) item.Id = _selectedEntityId)
        If Not entity.Components.ContainsKey(NameOf(ScriptComponent)) Then entity.Components(NameOf(ScriptComponent)) = New ScriptComponent()

        ' The Name field has no component and no PropertyInfo. Its "Name" key is looked up again
        ' further down to make it read-only.
        AddGameplayField("Name", "", Nothing, entity.Name)

        Dim appearanceButton = New System.Windows.Controls.Button With {.Content = "Appearance and animation...", .Margin = New Thickness(0, 6, 0, 8)}
        AddHandler appearanceButton.Click, AddressOf OnAppearanceClick
        GameplayInspector.Children.Add(appearanceButton)

        ' The spawn is recognised only by its name, compared without regard to case, so "player
        ' spawn" also gets the weapon and lighting buttons.
        If String.Equals(entity.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase) Then
            Dim weaponButton = New System.Windows.Controls.Button With {.Content = "Weapons and loadout...", .Margin = New Thickness(0, 2, 0, 8)}
            AddHandler weaponButton.Click, AddressOf OnWeaponLoadoutClick
            GameplayInspector.Children.Add(weaponButton)
            Dim lightingButton = New System.Windows.Controls.Button With {.Content = "Level lighting and post-processing…", .Margin = New Thickness(0, 2, 0, 8)}
            AddHandler lightingButton.Click, AddressOf OnLevelLightingClick
            GameplayInspector.Children.Add(lightingButton)
        End If

        If String.Equals(entity.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase) Then
            ' The spawn's name is locked because the spawn-only buttons and the movement default
            ' both depend on this exact name. Renaming it would make them disappear.
            CType(_gameplayFields("Name").control, System.Windows.Controls.TextBox).IsReadOnly = True
            ' Adding a default PlayerMovementComponent lets the spawn always show a Player
            ' movement section in the loop below.
            If Not entity.Components.ContainsKey(NameOf(PlayerMovementComponent)) Then _
                entity.Components(NameOf(PlayerMovementComponent)) = New PlayerMovementComponent()
        End If

        ' The order of GameplayTypes sets the order of sections in the panel. Types the entity
        ' lacks are skipped.
        For Each componentType In GameplayTypes
            Dim component As Object = Nothing
            If Not entity.Components.TryGetValue(componentType.Name, component) Then Continue For
            ' Serializing the stored object and then deserializing it as componentType, with
            ' case-insensitive names, produces a new object of the concrete type. Its property
            ' values are then read into the fields.
            Dim typed = JsonSerializer.Deserialize(JsonSerializer.Serialize(component), componentType, New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
            ' Three types get friendly headings. The rest drop "Component" from the type name, so
            ' DoorComponent shows as "Door".
            GameplayInspector.Children.Add(New System.Windows.Controls.TextBlock With {.Text = If(ReferenceEquals(componentType, GetType(CombatEffectsComponent)), "Combat effects", If(ReferenceEquals(componentType, GetType(GameSoundsComponent)), "Game sounds", If(ReferenceEquals(componentType, GetType(PlayerMovementComponent)), "Player movement", componentType.Name.Replace("Component", "")))), .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 8, 0, 2)})
            If ReferenceEquals(componentType, GetType(TriggerVolumeComponent)) Then _
                GameplayInspector.Children.Add(New System.Windows.Controls.TextBlock With {.Text = "A non-solid sensor above the floor. Choose a linked door to control it automatically. HoldOpen stays open while any linked plate is occupied; OpenOnce latches until restart. Height sets the sensing volume. Hide the plate for an invisible zone.", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 2, 0, 6)})
            If ReferenceEquals(componentType, GetType(DoorComponent)) Then _
                GameplayInspector.Children.Add(New System.Windows.Controls.TextBlock With {.Text = "Proximity opens with a key when approached. Trigger doors follow linked pressure plates; linking a plate sets this automatically. A closing door waits until its doorway is clear.", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 2, 0, 6)})
            If ReferenceEquals(componentType, GetType(MovingPlatformComponent)) Then _
                GameplayInspector.Children.Add(New System.Windows.Controls.TextBlock With {.Text = "Shuttles to the endpoint and back. Rider or path obstructions pause travel. Clear the shaft and landing headroom before building.", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 2, 0, 6)})

            If ReferenceEquals(componentType, GetType(GameSoundsComponent)) Then
                Dim starterSoundButton = New System.Windows.Controls.Button With {.Content = "Use starter sounds", .Margin = New Thickness(0, 4, 0, 8)}
                AddHandler starterSoundButton.Click, AddressOf OnStarterSoundsClick
                GameplayInspector.Children.Add(starterSoundButton)
            End If

            If ReferenceEquals(componentType, GetType(ScriptComponent)) Then
                GameplayInspector.Children.Add(New System.Windows.Controls.TextBlock With {.Text = "Choose an imported Lua asset, or leave blank to remove the script. Target door links are optional. Scripts run during Play; state survives checkpoints. Errors appear in the game feedback and log.", .TextWrapping = TextWrapping.Wrap})
                Dim starterScriptButton = New System.Windows.Controls.Button With {.Content = "Use starter Lua latch", .Margin = New Thickness(0, 4, 0, 8)}
                AddHandler starterScriptButton.Click, AddressOf OnStarterScriptClick
                GameplayInspector.Children.Add(starterScriptButton)
                Dim visualButton = New System.Windows.Controls.Button With {.Content = "Edit visual script...", .Margin = New Thickness(0, 2, 0, 8)}
                AddHandler visualButton.Click, AddressOf OnVisualScriptClick
                GameplayInspector.Children.Add(visualButton)
                Dim entityBindingsButton = New System.Windows.Controls.Button With {.Content = "Entity bindings...", .Margin = New Thickness(0, 2, 0, 8)}
                AddHandler entityBindingsButton.Click, AddressOf OnEntityBindingsClick
                GameplayInspector.Children.Add(entityBindingsButton)
                ' GraphAsset is shown as plain text here because the property loop below leaves it
                ' out.
                If CType(typed, ScriptComponent).GraphAsset <> "" Then GameplayInspector.Children.Add(New System.Windows.Controls.TextBlock With {.Text = "Visual source: " & CType(typed, ScriptComponent).GraphAsset, .TextWrapping = TextWrapping.Wrap})
            End If

            ' Only public properties with both a getter and a setter become fields. The filters
            ' below then remove some of them for each type or state.
            For Each prop In componentType.GetProperties().Where(Function(item) item.CanRead AndAlso item.CanWrite)
                If ReferenceEquals(componentType, GetType(WeaponComponent)) AndAlso
                   (prop.Name = "Id" OrElse prop.Name = "DisplayName" OrElse prop.Name = "Owned" OrElse prop.Name = "View") Then Continue For
                If ReferenceEquals(componentType, GetType(ScriptComponent)) AndAlso
                   (prop.Name = "Version" OrElse prop.Name = "GraphAsset" OrElse prop.Name = "Bindings") Then Continue For
                ' RequiredKey and ActivationRadius are shown only for Proximity doors. For any
                ' other activation mode they are left out.
                If ReferenceEquals(componentType, GetType(DoorComponent)) AndAlso CType(typed, DoorComponent).Activation <> DoorActivation.Proximity AndAlso
                   (prop.Name = "RequiredKey" OrElse prop.Name = "ActivationRadius") Then Continue For
                ' Collected and Activated are never shown, whatever the component type.
                If prop.Name = "Collected" OrElse prop.Name = "Activated" Then Continue For
                ' On a moving platform the rigid body's Motion and Mass are not offered for
                ' editing.
                If ReferenceEquals(componentType, GetType(RigidBodyComponent)) AndAlso
                   entity.Components.ContainsKey("MovingPlatformComponent") AndAlso (prop.Name = "Motion" OrElse prop.Name = "Mass") Then Continue For
                ' Sprite Size is hidden whenever the entity also has an enemy, door, rigid body or
                ' trigger volume component.
                If ReferenceEquals(componentType, GetType(SpriteComponent)) AndAlso prop.Name = "Size" AndAlso
                   (entity.Components.ContainsKey("EnemyComponent") OrElse entity.Components.ContainsKey("DoorComponent") OrElse entity.Components.ContainsKey("RigidBodyComponent") OrElse entity.Components.ContainsKey("TriggerVolumeComponent")) Then Continue For
                If ReferenceEquals(componentType, GetType(PickupComponent)) Then
                    Dim pickup = CType(typed, PickupComponent)
                    ' Key appears only for Key pickups, Amount for every kind except Key, and
                    ' WeaponId only for Weapon and Ammo. For example, an Ammo pickup shows Amount
                    ' and WeaponId but not Key.
                    If (prop.Name = "Key" AndAlso pickup.Kind <> PickupKind.Key) OrElse
                       (prop.Name = "Amount" AndAlso pickup.Kind = PickupKind.Key) OrElse
                       (prop.Name = "WeaponId" AndAlso pickup.Kind <> PickupKind.Weapon AndAlso pickup.Kind <> PickupKind.Ammo) Then Continue For
                End If
                ' The key combines type and property, as in "DoorComponent.Activation". The
                ' starting value is read from the typed copy, not from the entity's stored object.
                AddGameplayField(componentType.Name & "." & prop.Name, componentType.Name, prop, prop.GetValue(typed))
            Next
        Next
    End Sub
#End Region

End Class
