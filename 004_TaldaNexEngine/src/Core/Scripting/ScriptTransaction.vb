' Stages the gameplay commands from one script callback as per-entity edits, checks each against
' the world's current components, and writes them all back in a single pass. Each command counts
' itself through Touch, which caps a callback at 32 commands, and then takes the entity's pending
' ScriptEntityEdit from Edit. Reads go through Projection and WeaponProjection, so later commands
' see values staged by earlier ones. Command methods work on copies and leave live components
' alone until Apply. Apply writes the staged values onto components and records impulses, stops,
' weapon selections and health deltas in Changes for the caller.
Imports System.IO
Imports System.Numerics
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid
Namespace Core.Scripting
    Friend Class ScriptTransaction
        ''' <summary>
        ''' Holds the setting names that ConfigureWeapon accepts; its error message lists them from
        ''' here too.
        ''' </summary>
        Public Shared ReadOnly WeaponSettings As String() = {"damage", "range", "shot_interval",
            "reload_duration", "projectile_speed", "melee_arc"}
        Private ReadOnly _world As ECS.World
        Private ReadOnly _map As GridMap
        Private ReadOnly _settings As ScriptComponent
        Private ReadOnly _animations As EntityAnimationSystem
        ''' <summary>
        ''' Holds one pending edit per entity id, which every later command on that entity reuses
        ''' and accumulates into.
        ''' </summary>
        Private ReadOnly _edits As New Dictionary(Of UInteger, ScriptEntityEdit)()
        ''' <summary>
        ''' Counts the commands accepted so far in this transaction; nothing here resets it.
        ''' </summary>
        Private _count As Integer
        Public ReadOnly Changes As New ScriptChanges()
        Public ReadOnly Signals As New List(Of ScriptSignal)()

        Sub New(world As ECS.World, map As GridMap, settings As ScriptComponent,
                animations As EntityAnimationSystem)
            _world = world
            _map = map
            _settings = settings
            _animations = animations
        End Sub

        ''' <summary>
        ''' The counter goes up before the check, so calls 1 through 32 pass and the 33rd throws.
        ''' Edit, Projection and WeaponProjection do not count.
        ''' </summary>
        Public Sub Touch()
            _count += 1
            If _count > 32 Then Throw New InvalidDataException("A script callback supports at most 32 gameplay commands.")
        End Sub

        ''' <summary>
        ''' A TransformComponent serves as the existence check. The entry is created on first use,
        ''' and Apply will list the entity in Changes.Entities even if no field is ever set.
        ''' </summary>
        Public Function Edit(entity As Entity) As ScriptEntityEdit
            If Not _world.HasComponent(Of TransformComponent)(entity) Then Throw New InvalidDataException(
                "The target entity no longer exists.")
            Dim entry As ScriptEntityEdit = Nothing
            If Not _edits.TryGetValue(entity.Id, entry) Then
                entry = New ScriptEntityEdit()
                _edits.Add(entity.Id, entry)
            End If
            Return entry
        End Function

        ''' <summary>
        ''' Returns Nothing when the entity has no staged edit yet; it neither counts nor checks
        ''' that the entity exists.
        ''' </summary>
        Public Function Projection(entity As Entity) As ScriptEntityEdit
            Dim entry As ScriptEntityEdit = Nothing
            Call _edits.TryGetValue(entity.Id, entry)
            Return entry
        End Function

        Public Sub ChangeHealth(entity As Entity, amount As Single, heal As Boolean)
            Touch()
            Dim health As HealthComponent = Nothing
            If Not _world.TryGetComponent(entity, health) Then Throw New InvalidDataException(
                "Target needs a Health component.")
            Dim entry As ScriptEntityEdit = Edit(entity)
            ' Starts from the staged health when one exists, so several commands compound. With
            ' current 50 and damage 30 twice, the first gives 20 and the second clamps -10 to 0.
            Dim current = If(entry.Health, health.Current)
            ' The revive check uses the projected value, so damaging to 0 and then healing in the
            ' same callback throws.
            If heal AndAlso current <= 0.0F Then Throw New InvalidDataException(
                "Heal cannot revive a defeated actor.")
            ' The value is clamped into [0, Maximum]. For example, health 90 of 100 healed by 25
            ' gives 115, which is stored as 100.
            entry.Health = Math.Clamp(current + If(heal, amount, -amount), 0.0F, health.Maximum)
        End Sub

        Public Sub AddAmmo(entity As Entity, amount As Integer)
            Touch()
            Dim weapon As WeaponComponent = Nothing
            If Not _world.TryGetComponent(entity, weapon) Then Throw New InvalidDataException(
                "Target needs a Weapon component.")
            ' The Weapon component only proves the entity is armed; the reserve and its cap come
            ' from the weapon returned by Equipped. Staged ammo is one value per entity, not per
            ' weapon.
            weapon = WeaponLoadoutComponent.Equipped(_world, entity)
            Dim entry As ScriptEntityEdit = Edit(entity)
            ' Adds to any staged ammo first. Reserve 40 with cap 50 plus 20 gives 60, clamped to
            ' 50; a later -100 then clamps to 0.
            entry.Ammo = Math.Clamp(If(entry.Ammo, weapon.ReserveAmmo) + amount, 0,
                                    weapon.MaximumReserveAmmo)
        End Sub

        Public Sub SetKey(entity As Entity, key As String, held As Boolean)
            Touch()
            ' Only keys listed in the script's ManagedKeys may change, compared
            ' case-insensitively.
            If Not _settings.ManagedKeys.Contains(key, StringComparer.OrdinalIgnoreCase) Then Throw New InvalidDataException(
                $"Declare '{key}' in this script's Managed keys before granting/removing it.")
            Dim inventory As InventoryComponent = Nothing
            If Not _world.TryGetComponent(entity, inventory) Then Throw New InvalidDataException(
                "Target needs an Inventory component.")
            Dim entry As ScriptEntityEdit = Edit(entity)
            ' Copies the inventory's keys once, and later commands edit that copy. Apply replaces
            ' the inventory's list with it.
            If entry.Keys Is Nothing Then entry.Keys = inventory.Keys.ToList()
            ' Removes every case-insensitive match before re-adding, so granting a key twice
            ' leaves one entry, spelled as the script gave it.
            entry.Keys.RemoveAll(Function(item) String.Equals(item, key, StringComparison.OrdinalIgnoreCase))
            If held Then entry.Keys.Add(key)
        End Sub

        Public Sub SetVisible(entity As Entity, visible As Boolean)
            Touch()
            If Not _world.HasComponent(Of SpriteComponent)(entity) AndAlso
                    Not _world.HasComponent(Of MeshComponent)(entity) Then Throw New InvalidDataException(
                "Target needs a sprite or model.")
            ' Apply sets visibility on whichever of the sprite and mesh the entity has.
            Edit(entity).Visible = visible
        End Sub

        ' -- Restricted physical presentation -------------------------------
        Public Sub Position(entity As Entity, x As Single, y As Single,
                            elevation As Single, relative As Boolean)
            Touch()
            If Not IsDecoration(_world, entity) Then Throw New InvalidDataException(
                "Position actions require a non-solid decorative sprite or model; use physics/platform authoring for solid actors.")
            Dim entry = Edit(entity)
            Dim transform = _world.GetComponent(Of TransformComponent)(entity)
            Dim value = New Vector3(x, y, elevation)
            If relative Then
                ' A relative move offsets from the staged position when there is one, otherwise
                ' from the transform. Two relative moves of (1,0,0) therefore add up to 2.
                value += If(entry.Position, New Vector3(transform.Px, transform.Py, transform.Pz))
            End If
            ' Bounds are checked on the final absolute position, after the offset has been added.
            ValidatePosition(_map, value.X, value.Y, value.Z)
            entry.Position = value
        End Sub

        Public Sub Size(entity As Entity, sizeValue As Single)
            Touch()
            ' Unlike Position, a mesh alone does not qualify here. The size range 0.05 to 16 is
            ' inclusive.
            If Not IsDecoration(_world, entity) OrElse
                    Not _world.HasComponent(Of SpriteComponent)(entity) OrElse
                    sizeValue < 0.05F OrElse sizeValue > 16.0F Then Throw New InvalidDataException(
                "Sprite size requires a decorative sprite and 0.05-16 units.")
            Edit(entity).Size = sizeValue
        End Sub
        ' -- Dynamic rigid-body authoring -----------------------------------
        Public Sub PushBody(entity As Entity, velocity As Vector3)
            Touch()
            Dim body As RigidBodyComponent = Nothing
            If Not _world.TryGetComponent(entity, body) OrElse
                    body.Motion = BodyMotion.Fixed Then Throw New InvalidDataException(
                "Push requires a dynamic (non-Fixed) RigidBody.")
            If _world.HasComponent(Of MovingPlatformComponent)(entity) Then Throw New InvalidDataException(
                "Moving platforms follow their authored route and cannot be pushed.")
            ' Each axis is limited separately rather than by magnitude, so (10,10,10) is accepted.
            If Math.Abs(velocity.X) > 10.0F OrElse Math.Abs(velocity.Y) > 10.0F OrElse
                    Math.Abs(velocity.Z) > 10.0F Then Throw New InvalidDataException(
                "Push velocity components must be within +/-10 units/second.")
            Dim entry = Edit(entity)
            ' Pushes accumulate. Two pushes of (6,0,0) are staged as (12,0,0), beyond the per-call
            ' limit.
            entry.Impulse = If(entry.Impulse, Vector3.Zero) + velocity
        End Sub

        Public Sub StopBody(entity As Entity)
            Touch()
            Dim body As RigidBodyComponent = Nothing
            If Not _world.TryGetComponent(entity, body) OrElse body.Motion =
                    BodyMotion.Fixed OrElse
                    _world.HasComponent(Of MovingPlatformComponent)(entity) Then Throw New InvalidDataException(
                "Stop requires a dynamic (non-Fixed) RigidBody.")
            Dim entry = Edit(entity)
            ' Discards earlier pushes from this transaction. A later push starts again from zero,
            ' and StopBody stays True, so Apply reports both the stop and the new impulse.
            entry.Impulse = Nothing
            entry.StopBody = True
        End Sub

        ' -- Weapon transaction ---------------------------------------------
        Public Function WeaponProjection(entity As Entity, weaponId As String) _
                As WeaponComponent
            ' Looks the id up among the loadout's weapons, or only the base weapon when there is
            ' no loadout. Returns the staged copy when one exists, otherwise the live definition;
            ' it does not count as a command.
            Dim base As WeaponComponent = Nothing
            Dim loadout As WeaponLoadoutComponent = Nothing
            If Not _world.TryGetComponent(entity, base) Then Throw New InvalidDataException(
                "Target needs a Weapon component.")
            Call _world.TryGetComponent(entity, loadout)
            Dim definition = If(loadout Is Nothing, {base}, loadout.AllWeapons(base)).
                FirstOrDefault(Function(item) item.Id = weaponId)
            If definition Is Nothing Then Throw New InvalidDataException(
                $"The target's loadout has no weapon '{weaponId}'.")
            Dim entry = Projection(entity)
            Dim changed As WeaponComponent = Nothing
            Return If(entry IsNot Nothing AndAlso entry.Weapons IsNot Nothing AndAlso
                      entry.Weapons.TryGetValue(weaponId, changed), changed, definition)
        End Function

        Private Function WeaponEdit(entity As Entity, weaponId As String) _
                As WeaponComponent
            ' Validates the id through WeaponProjection, then clones the projected weapon by a
            ' JSON round trip. Edits stay off the live component until Apply copies them back.
            Dim projected = WeaponProjection(entity, weaponId)
            Dim entry = Edit(entity)
            If entry.Weapons Is Nothing Then entry.Weapons =
                New Dictionary(Of String, WeaponComponent)(StringComparer.Ordinal)
            Dim changed As WeaponComponent = Nothing
            If Not entry.Weapons.TryGetValue(weaponId, changed) Then
                changed = JsonSerializer.Deserialize(Of WeaponComponent)(
                    JsonSerializer.Serialize(projected))
                entry.Weapons.Add(weaponId, changed)
            End If
            Return changed
        End Function

        Public Sub GiveWeapon(entity As Entity, weaponId As String, owned As Boolean)
            Touch()
            ' The base WeaponComponent's Id is treated as the starting weapon, which can never be
            ' removed or left unselected.
            Dim loadout = _world.GetComponent(Of WeaponComponent)(entity)
            If Not owned AndAlso weaponId = loadout.Id Then Throw New InvalidDataException(
                "The starting weapon cannot be removed.")
            WeaponEdit(entity, weaponId).Owned = owned
            Dim entry = Edit(entity)
            Dim runtime As WeaponLoadoutComponent = Nothing
            ' Resolves the current selection from the staged choice, then the loadout's selected
            ' id, then the base weapon. Removing the selected weapon falls back to the base
            ' weapon.
            Dim selected = If(entry.SelectedWeapon, If(_world.TryGetComponent(entity, runtime),
                                                      runtime.SelectedWeaponId, loadout.Id))
            If Not owned AndAlso selected = weaponId Then entry.SelectedWeapon = loadout.Id
        End Sub

        Public Sub EquipWeapon(entity As Entity, weaponId As String)
            Touch()
            ' Ownership is checked on the projection, so GiveWeapon followed by EquipWeapon in the
            ' same callback succeeds.
            If Not WeaponProjection(entity, weaponId).Owned Then
                Throw New InvalidDataException($"Weapon '{weaponId}' is not owned; give it first.")
            End If
            Edit(entity).SelectedWeapon = weaponId
        End Sub

        Public Sub ConfigureWeapon(entity As Entity, weaponId As String,
                                   setting As String, value As Single)
            Touch()
            Dim weapon = WeaponEdit(entity, weaponId)
            Select Case setting
                Case "damage"
                    If value < 0.0F OrElse value > 10000.0F Then Throw New InvalidDataException(
                        "Weapon damage must be 0-10000.")
                    weapon.Damage = value
                Case "range"
                    weapon.Range = value
                Case "shot_interval"
                    If value < 0.05F OrElse value > 10.0F Then Throw New InvalidDataException(
                        "Weapon shot interval must be 0.05-10 seconds.")
                    weapon.ShotInterval = value
                Case "reload_duration"
                    weapon.ReloadDuration = value
                Case "projectile_speed"
                    weapon.ProjectileSpeed = value
                Case "melee_arc"
                    weapon.MeleeArc = value
                Case Else
                    Throw New InvalidDataException("Unsupported weapon setting; use " &
                                                   String.Join(", ", WeaponSettings) & ".")
            End Select
            ' Range is checked after every setting, not only "range", so any change also requires
            ' the existing range to be above 0 and at most 200. The other unchecked settings are
            ' left to Validate.
            If weapon.Range <= 0.0F OrElse weapon.Range > 200.0F Then Throw New InvalidDataException(
                "Weapon range must be above 0 and at most 200 units.")
            weapon.Validate()
        End Sub

        Public Function Apply() As ScriptChanges
            ' Ascending id order makes the writes and the Changes lists independent of the order
            ' commands were issued.
            For Each edit As KeyValuePair(Of UInteger, ScriptEntityEdit) In _edits.OrderBy(Function(item) item.Key)
                Dim entity = New Entity(edit.Key)
                Dim value = edit.Value
                Changes.Entities.Add(edit.Key)
                If value.Health.HasValue Then
                    Dim health = _world.GetComponent(Of HealthComponent)(entity)
                    ' Captures Before from the live component before it is overwritten.
                    Changes.Health.Add(New ScriptHealthChange With {.Entity = entity,
                                                                    .Before = health.Current,
                                                                    .After = value.Health.Value
                                                                })
                    health.Current = value.Health.Value
                End If
                ' Writes to the weapon Equipped returns at apply time. Weapon selections are only
                ' recorded below, so a pending EquipWeapon is not applied here.
                If value.Ammo.HasValue Then WeaponLoadoutComponent.Equipped(
                    _world, entity).ReserveAmmo = value.Ammo.Value
                If value.Keys IsNot Nothing Then
                    _world.GetComponent(Of InventoryComponent)(entity).Keys = value.Keys
                End If
                If value.Visible.HasValue Then
                    If _world.HasComponent(Of SpriteComponent)(entity) Then _world.GetComponent(Of SpriteComponent)(entity).Visible = value.Visible.Value
                    If _world.HasComponent(Of MeshComponent)(entity) Then _world.GetComponent(Of MeshComponent)(entity).Visible = value.Visible.Value
                End If
                ' Passes the whole staged animation state to AddComponent rather than copying its
                ' fields one by one.
                If value.Animation IsNot Nothing Then _world.AddComponent(entity, value.Animation)
                If value.Size.HasValue Then _world.GetComponent(Of SpriteComponent)(entity).Size = value.Size.Value

                ' Stops, impulses and weapon selections are not applied here. They are only
                ' recorded in Changes for the caller to carry out.
                If value.StopBody Then Changes.StoppedBodies.Add(edit.Key)
                If value.Impulse.HasValue Then Changes.Impulses.Add(
                    (edit.Key, value.Impulse.Value))
                If value.Weapons IsNot Nothing Then
                    Dim weapon = _world.GetComponent(Of WeaponComponent)(entity)
                    Dim loadout As WeaponLoadoutComponent = Nothing
                    Call _world.TryGetComponent(entity, loadout)
                    For Each definition In value.Weapons.Values
                        ' Single throws unless exactly one weapon has the id. Fields are copied
                        ' onto the live weapon object instead of replacing it.
                        Dim item = (If(loadout Is Nothing, {weapon}, loadout.AllWeapons(weapon))).
                            Single(Function(candidate) candidate.Id = definition.Id)
                        item.Owned = definition.Owned
                        item.Damage = definition.Damage
                        item.Range = definition.Range
                        item.ShotInterval = definition.ShotInterval
                        item.ReloadDuration = definition.ReloadDuration
                        item.ProjectileSpeed = definition.ProjectileSpeed
                        item.MeleeArc = definition.MeleeArc
                    Next
                End If
                If value.SelectedWeapon IsNot Nothing Then Changes.WeaponSelections.Add(
                    (edit.Key, value.SelectedWeapon))
                If value.Position IsNot Nothing Then
                    Dim transform = _world.GetComponent(Of TransformComponent)(entity)
                    transform.Px = value.Position.Value.X
                    transform.Py = value.Position.Value.Y
                    transform.Pz = value.Position.Value.Z
                End If
            Next
            Return Changes
        End Function

        Public Sub PlayAnimation(entity As Entity, name As String,
                                 looped As Boolean, speed As Single)
            ' Validation runs before AnimationEdit, so a rejected call does not count toward the
            ' 32-command limit.
            If Not _animations.Names(entity).Contains(name, StringComparer.Ordinal) OrElse
                    speed < 0.01F OrElse speed > 16.0F Then Throw New InvalidDataException(
                "Choose an existing animation and speed 0.01-16.")
            Dim state = AnimationEdit(entity)
            state.Clip = name
            state.Time = 0.0F
            state.Loop = looped
            state.Speed = speed
            state.Playing = True
            ' Manual is set and Action cleared on the staged state, and playback restarts from
            ' time 0.
            state.Manual = True
            state.Action = False
        End Sub

        Public Sub AnimationPlayback(entity As Entity, mode As String)
            Dim state = AnimationEdit(entity)
            ' "reset" replaces the staged state with a default AnimationStateComponent, after
            ' AnimationEdit has already counted the call and staged a copy.
            If mode = "reset" Then
                Edit(entity).Animation = New AnimationStateComponent()
            Else
                ' Any mode other than "reset" or "resume", such as "pause", stops playback.
                state.Playing = mode = "resume"
                state.Manual = True
            End If
        End Sub

        ''' <summary>
        ''' Counts the command, requires existing animation settings, and clones them once by a JSON
        ''' round trip. Later calls then edit the same staged copy.
        ''' </summary>
        Private Function AnimationEdit(entity As Entity) As AnimationStateComponent
            Touch()
            Dim state As AnimationStateComponent = Nothing
            If Not _world.TryGetComponent(entity, state) Then Throw New InvalidDataException(
                "Target needs animation settings.")
            Dim entry = Edit(entity)
            If entry.Animation Is Nothing Then entry.Animation = JsonSerializer.Deserialize(Of AnimationStateComponent)(
                JsonSerializer.Serialize(state))
            Return entry.Animation
        End Function

        ''' <summary>
        ''' Counts as decoration only with a sprite or mesh and none of the listed gameplay
        ''' components, so health, physics, doors, triggers, pickups, exits and checkpoints are
        ''' excluded.
        ''' </summary>
        Public Shared Function IsDecoration(world As ECS.World, entity As Entity) As Boolean
            Return (world.HasComponent(Of SpriteComponent)(entity) OrElse
                world.HasComponent(Of MeshComponent)(entity)) AndAlso
                Not world.HasComponent(Of HealthComponent)(entity) AndAlso
                Not world.HasComponent(Of RigidBodyComponent)(entity) AndAlso
                Not world.HasComponent(Of DoorComponent)(entity) AndAlso
                Not world.HasComponent(Of TriggerVolumeComponent)(entity) AndAlso
                Not world.HasComponent(Of PickupComponent)(entity) AndAlso
                Not world.HasComponent(Of ExitComponent)(entity) AndAlso
                Not world.HasComponent(Of CheckpointComponent)(entity)
        End Function

        ''' <summary>
        ''' x must lie in [0, Width) and y in [0, Height). Elevation runs from the lowest layer Z
        ''' minus 1 to the highest plus 16: with layers at Z 0 and 4, that is -1 to 20. A missing
        ''' map or any non-finite value is rejected.
        ''' </summary>
        Public Shared Sub ValidatePosition(map As GridMap, x As Single, y As Single, elevation As Single)
            If map Is Nothing OrElse Not Single.IsFinite(x) OrElse Not Single.IsFinite(y) OrElse
                    Not Single.IsFinite(elevation) OrElse x < 0.0F OrElse y < 0.0F OrElse
                    x >= map.Width OrElse y >= map.Height OrElse
                    elevation < map.Layers.Min(Function(layer) layer.Z) - 1 OrElse
                    elevation > map.Layers.Max(Function(layer) layer.Z) + 16 Then Throw New InvalidDataException(
                "Decorative sprite position must stay within the level bounds/elevation range.")
        End Sub
    End Class
End Namespace
