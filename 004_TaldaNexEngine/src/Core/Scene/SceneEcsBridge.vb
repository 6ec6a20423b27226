' Turns a serialized scene into live ECS entities and writes the world back into that scene.
' Instantiate works in several passes: it claims the stored IDs, gives IDs to unnumbered entities,
' then adds and checks each component in a fixed order before cross-entity checks and a lighting
' capture. Many checks depend on that order, because a component can only require ones added
' earlier for the same entity. Snapshot goes the other way: it rewrites the component entries of
' every entity that has a transform, so Instantiate can read them back. ReadTyped and
' SnapshotTyped link the two directions by keying each entry on the component's type name.
Imports System.IO
Imports System.Globalization
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Rendering.Lighting

Namespace Core.Scene
Public Module SceneEcsBridge
    ''' <summary>
    ''' Returns a map from scene entity ID to created entity and fills the world as a side effect.
    ''' Any invalid data throws InvalidDataException partway through. Entities and components
    ''' created before the throw stay in the world.
    ''' </summary>
    Public Function Instantiate(world As ECS.World, scene As Scene) As Dictionary(Of UInteger, Entity)
        Dim map As New Dictionary(Of UInteger, Entity)
        ' A missing scene or entity list gives an empty map and leaves the world untouched.
        If scene?.Entities Is Nothing Then Return map
        ' Only nonzero IDs must be unique, since zero means "assign one". For example, IDs {5, 5,
        ' 0} give 1 distinct nonzero ID against 2 nonzero entries, so this throws, while {5, 0, 0}
        ' passes.
        If scene.Entities.Where(Function(item) item.Id <> 0UI).Select(Function(item) item.Id).Distinct().Count() <> scene.Entities.Where(Function(item) item.Id <> 0UI).Count() Then
            Throw New InvalidDataException("Scene contains duplicate entity IDs.")
        End If

        ' Explicit IDs are created in a pass of their own, before any zero-ID entity is given an
        ' ID by the world.
        For Each item In scene.Entities
            If item.Id <> 0UI Then map(item.Id) = world.CreateEntity(item.Id)
        Next
        For Each item In scene.Entities
            If item.Id = 0UI Then
                Dim created = world.CreateEntity()
                ' The assigned ID is written back into the scene entity, so the scene itself
                ' changes. The component pass below and a later Snapshot then both see the real
                ' ID.
                item.Id = created.Id
                map(item.Id) = created
            End If
        Next
        For Each sceneEntity In scene.Entities
            ' Every scene entity was mapped by one of the two passes above, so this lookup cannot
            ' miss.
            Dim entity = map(sceneEntity.Id)
            If sceneEntity.Components Is Nothing Then sceneEntity.Components = New Dictionary(Of String, Object)()
            Dim transform As TransformComponent = Nothing
            Dim rawValue As Object = Nothing
            ' A transform is read only from a dictionary or a JsonElement; any other stored value
            ' falls back to a default TransformComponent. Missing fields default to 0 for position
            ' and rotation and to 1 for scale, so {"px": 2} gives Px = 2, Sx = Sy = Sz = 1.
            If sceneEntity.Components IsNot Nothing AndAlso sceneEntity.Components.TryGetValue(GetType(TransformComponent).Name, rawValue) AndAlso (TypeOf rawValue Is Dictionary(Of String, Object) OrElse TypeOf rawValue Is JsonElement) Then
                transform = New TransformComponent() With {.Px = ReadNumber(rawValue, "px", 0.0F), .Py = ReadNumber(rawValue, "py", 0.0F), .Pz = ReadNumber(rawValue, "pz", 0.0F),
                                                           .Rx = ReadNumber(rawValue, "rx", 0.0F), .Ry = ReadNumber(rawValue, "ry", 0.0F), .Rz = ReadNumber(rawValue, "rz", 0.0F),
                                                           .Sx = ReadNumber(rawValue, "sx", 1.0F), .Sy = ReadNumber(rawValue, "sy", 1.0F), .Sz = ReadNumber(rawValue, "sz", 1.0F)}
            End If
            If transform Is Nothing Then transform = New TransformComponent()
            ' Every entity must end up with finite transform values, whether they were read or
            ' defaulted. A NaN or infinity anywhere rejects the scene.
            If {transform.Px, transform.Py, transform.Pz, transform.Rx, transform.Ry, transform.Rz,
            transform.Sx, transform.Sy, transform.Sz}.Any(Function(number) Not Single.IsFinite(number)) Then
                Throw New InvalidDataException($"Entity {entity.Id} has a non-finite transform.")
            End If
            ' Every instantiated entity gets a transform. Snapshot collects entities by transform,
            ' so this is what lets each one round-trip.
            world.AddComponent(entity, transform)
            ' Component entries are looked up by bare type name such as "LightComponent". Whether
            ' the key match ignores case depends on the comparer of the dictionary that was
            ' loaded.
            If sceneEntity.Components.TryGetValue(NameOf(LightComponent), rawValue) Then
                Dim light = ReadTyped(Of LightComponent)(rawValue)
                light.Validate()
                world.AddComponent(entity, light)
            End If
            If sceneEntity.Components.TryGetValue(NameOf(LightingSettingsComponent), rawValue) Then
                Dim lightingSettings = ReadTyped(Of LightingSettingsComponent)(rawValue)
                lightingSettings.Validate()
                world.AddComponent(entity, lightingSettings)
            End If

            ' The sprite is checked here rather than by its own Validate: it needs a non-blank
            ' texture path and a finite size above zero, so a size of 0 or NaN throws.
            If sceneEntity.Components IsNot Nothing AndAlso sceneEntity.Components.TryGetValue(GetType(SpriteComponent).Name, rawValue) Then
                Dim sprite = ReadTyped(Of SpriteComponent)(rawValue)
                If String.IsNullOrWhiteSpace(sprite.TexturePath) Then
                    Throw New InvalidDataException($"Entity {sceneEntity.Id} has a sprite without a texture path.")
                End If
                If Not Single.IsFinite(sprite.Size) OrElse sprite.Size <= 0.0F Then
                    Throw New InvalidDataException($"Entity {sceneEntity.Id} has an invalid sprite size.")
                End If
                world.AddComponent(entity, sprite)
            End If
            If sceneEntity.Components IsNot Nothing AndAlso sceneEntity.Components.TryGetValue(GetType(MeshComponent).Name, rawValue) Then
                Dim mesh = ReadTyped(Of MeshComponent)(rawValue)
                mesh.Validate()
                world.AddComponent(entity, mesh)
            End If

            If sceneEntity.Components IsNot Nothing AndAlso sceneEntity.Components.TryGetValue(NameOf(HealthComponent), rawValue) Then
                Dim health = ReadTyped(Of HealthComponent)(rawValue)
                health.Validate()
                world.AddComponent(entity, health)
            End If
            If sceneEntity.Components IsNot Nothing AndAlso sceneEntity.Components.TryGetValue(NameOf(WeaponComponent), rawValue) Then
                Dim weapon = ReadTyped(Of WeaponComponent)(rawValue)
                weapon.Validate()
                world.AddComponent(entity, weapon)
            End If
            ' The Player Spawn is recognised only by its name, ignoring case; the player-only
            ' components below and the role count further down use the same test.
            Dim isPlayerSpawn = String.Equals(sceneEntity.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase)
            If sceneEntity.Components.TryGetValue(NameOf(WeaponLoadoutComponent), rawValue) Then
                ' The loadout is checked against the starting weapon, so the weapon must already
                ' have been added above; reordering these blocks would break this check.
                If Not isPlayerSpawn OrElse Not world.HasComponent(Of WeaponComponent)(entity) Then Throw New InvalidDataException("Weapon loadouts require a Player Spawn with a starting weapon.")
                Dim loadout = ReadTyped(Of WeaponLoadoutComponent)(rawValue)
                loadout.Validate(world.GetComponent(Of WeaponComponent)(entity))
                world.AddComponent(entity, loadout)
            End If
            ' The Player Spawn always ends up with combat effects: stored ones are validated, and
            ' otherwise a default instance is added. Any other entity that carries them is
            ' rejected.
            If sceneEntity.Components.TryGetValue(NameOf(CombatEffectsComponent), rawValue) Then
                If Not isPlayerSpawn Then Throw New InvalidDataException($"Combat effects {sceneEntity.Id} belong on Player Spawn.")
                Dim combatEffects = ReadTyped(Of CombatEffectsComponent)(rawValue)
                combatEffects.Validate()
                world.AddComponent(entity, combatEffects)
            ElseIf isPlayerSpawn Then
                world.AddComponent(entity, New CombatEffectsComponent())
            End If
            If sceneEntity.Components.TryGetValue(NameOf(PlayerMovementComponent), rawValue) Then
                If Not isPlayerSpawn Then Throw New InvalidDataException($"Player movement {sceneEntity.Id} belongs on Player Spawn.")
                Dim movement = ReadTyped(Of PlayerMovementComponent)(rawValue)
                movement.Validate()
                world.AddComponent(entity, movement)
            End If
            ' Game sounds follow the same pattern as combat effects: they belong only to the
            ' Player Spawn, and a default is added when none is stored.
            If sceneEntity.Components.TryGetValue(NameOf(GameSoundsComponent), rawValue) Then
                If Not isPlayerSpawn Then Throw New InvalidDataException($"Game sounds {sceneEntity.Id} belong on Player Spawn.")
                Dim sounds = ReadTyped(Of GameSoundsComponent)(rawValue)
                sounds.Validate()
                world.AddComponent(entity, sounds)
            ElseIf isPlayerSpawn Then
                world.AddComponent(entity, New GameSoundsComponent())
            End If
            If sceneEntity.Components IsNot Nothing AndAlso sceneEntity.Components.TryGetValue(NameOf(EnemyComponent), rawValue) Then
                Dim enemy = ReadTyped(Of EnemyComponent)(rawValue)
                enemy.Validate()
                ' This relies on health, sprite and mesh being added earlier in this loop; an
                ' enemy listed without health or any visual fails even if those entries come later
                ' in the file.
                If Not world.HasComponent(Of HealthComponent)(entity) OrElse (Not world.HasComponent(Of SpriteComponent)(entity) AndAlso Not world.HasComponent(Of MeshComponent)(entity)) Then Throw New InvalidDataException($"Enemy {sceneEntity.Id} requires health and a sprite or model.")
                world.AddComponent(entity, enemy)
            End If
            If sceneEntity.Components.TryGetValue(NameOf(EnemyAwarenessComponent), rawValue) Then
                ' Awareness is accepted only after the enemy block above has added an
                ' EnemyComponent to this entity.
                If Not world.HasComponent(Of EnemyComponent)(entity) Then Throw New InvalidDataException($"Awareness {entity.Id} requires an enemy.")
                Dim awareness = ReadTyped(Of EnemyAwarenessComponent)(rawValue)
                awareness.Validate()
                world.AddComponent(entity, awareness)
            End If
            If sceneEntity.Components.TryGetValue(NameOf(InventoryComponent), rawValue) Then
                Dim inventory = ReadTyped(Of InventoryComponent)(rawValue)
                inventory.Validate()
                world.AddComponent(entity, inventory)
            End If
            If sceneEntity.Components.TryGetValue(NameOf(AmbientSoundComponent), rawValue) Then
                Dim ambientSound = ReadTyped(Of AmbientSoundComponent)(rawValue)
                ambientSound.Validate()
                world.AddComponent(entity, ambientSound)
            End If
            If sceneEntity.Components.TryGetValue(NameOf(ReverbZoneComponent), rawValue) Then
                Dim reverbZone = ReadTyped(Of ReverbZoneComponent)(rawValue)
                reverbZone.Validate()
                world.AddComponent(entity, reverbZone)
            End If
            If sceneEntity.Components.TryGetValue(NameOf(ArmorComponent), rawValue) Then
                Dim armor = ReadTyped(Of ArmorComponent)(rawValue)
                armor.Validate()
                world.AddComponent(entity, armor)
            End If
            If sceneEntity.Components.TryGetValue(NameOf(ImpactDecalsComponent), rawValue) Then
                Dim decals = ReadTyped(Of ImpactDecalsComponent)(rawValue)
                decals.Validate(Integer.MaxValue, Integer.MaxValue)
                world.AddComponent(entity, decals)
            End If
            If sceneEntity.Components.TryGetValue(NameOf(NpcComponent), rawValue) Then
                Dim npc = ReadTyped(Of NpcComponent)(rawValue)
                npc.Validate()
                ' An NPC needs health and a sprite or model, and because enemies are handled
                ' first, an entity holding both roles is caught here.
                If Not world.HasComponent(Of HealthComponent)(entity) OrElse world.HasComponent(Of EnemyComponent)(entity) OrElse (Not world.HasComponent(Of SpriteComponent)(entity) AndAlso Not world.HasComponent(Of MeshComponent)(entity)) Then Throw New InvalidDataException($"NPC {sceneEntity.Id} requires health and a sprite or model, and cannot also be an enemy.")
                world.AddComponent(entity, npc)
            End If
            If sceneEntity.Components.TryGetValue(NameOf(NpcStateComponent), rawValue) Then
                ' NPC state depends on the NPC block just above having succeeded for this entity.
                If Not world.HasComponent(Of NpcComponent)(entity) Then Throw New InvalidDataException($"NPC state {entity.Id} requires an NPC.")
                Dim state = ReadTyped(Of NpcStateComponent)(rawValue)
                state.Validate()
                world.AddComponent(entity, state)
            End If
            If sceneEntity.Components.TryGetValue(NameOf(PickupComponent), rawValue) Then
                Dim pickup = ReadTyped(Of PickupComponent)(rawValue)
                pickup.Validate()
                world.AddComponent(entity, pickup)
                ' The pickup is added before the visual check; a failure still aborts the whole
                ' load through the exception.
                RequireSprite(world, entity, "Pickup")
            End If
            If sceneEntity.Components.TryGetValue(NameOf(DoorComponent), rawValue) Then
                Dim door = ReadTyped(Of DoorComponent)(rawValue)
                door.Validate()
                world.AddComponent(entity, door)
                RequireSprite(world, entity, "Door")
                ' A door must have yaw in whole quarter turns, no pitch or roll, and finite
                ' positive scales. For example, Ry = 180 or -90 gives a remainder of 0 and passes,
                ' while Ry = 45 leaves 45 and throws.
                If Not Single.IsFinite(transform.Ry) OrElse transform.Ry Mod 90.0F <> 0.0F OrElse
                transform.Rx <> 0.0F OrElse transform.Rz <> 0.0F OrElse
                Not Single.IsFinite(transform.Sx) OrElse Not Single.IsFinite(transform.Sy) OrElse Not Single.IsFinite(transform.Sz) OrElse
                transform.Sx <= 0.0F OrElse transform.Sy <= 0.0F OrElse transform.Sz <= 0.0F Then
                    Throw New InvalidDataException($"Door {entity.Id} needs positive scales and a quarter-turn yaw.")
                End If
            End If
            If sceneEntity.Components.TryGetValue(NameOf(ExitComponent), rawValue) Then
                Dim [exit] = ReadTyped(Of ExitComponent)(rawValue)
                [exit].Validate()
                world.AddComponent(entity, [exit])
                RequireSprite(world, entity, "Exit")
            End If
            If sceneEntity.Components.TryGetValue(NameOf(CheckpointComponent), rawValue) Then
                Dim checkpoint = ReadTyped(Of CheckpointComponent)(rawValue)
                checkpoint.Validate()
                world.AddComponent(entity, checkpoint)
                RequireSprite(world, entity, "Checkpoint")
            End If

            ' A rigid body needs a transform that RigidBodyGeometry accepts and a sprite or model.
            ' Its state is optional: a stored state replaces the default entirely and is validated
            ' either way.
            If sceneEntity.Components.TryGetValue(NameOf(RigidBodyComponent), rawValue) Then
                Dim body = ReadTyped(Of RigidBodyComponent)(rawValue)
                body.Validate()
                Physics.RigidBodyGeometry.ValidateTransform(transform)
                RequireSprite(world, entity, "Physics box")
                world.AddComponent(entity, body)
                Dim bodyState = New RigidBodyStateComponent()
                If sceneEntity.Components.TryGetValue(NameOf(RigidBodyStateComponent), rawValue) Then
                    bodyState = ReadTyped(Of RigidBodyStateComponent)(rawValue)
                End If
                bodyState.Validate()
                ' A fixed body must be at rest, so a stored state with VelocityY = -9.8 on a Fixed
                ' body throws. Other motion kinds may keep their saved velocity.
                If body.Motion = BodyMotion.Fixed AndAlso (bodyState.VelocityX <> 0.0F OrElse bodyState.VelocityY <> 0.0F OrElse bodyState.VelocityZ <> 0.0F) Then
                    Throw New InvalidDataException("Fixed boxes cannot have velocity.")
                End If
                world.AddComponent(entity, bodyState)
            ElseIf sceneEntity.Components.ContainsKey(NameOf(RigidBodyStateComponent)) Then
                Throw New InvalidDataException("Physics state requires a rigid body.")
            End If
            If sceneEntity.Components.TryGetValue(NameOf(MovingPlatformComponent), rawValue) Then
                Dim platform = ReadTyped(Of MovingPlatformComponent)(rawValue)
                platform.Validate()
                ' This depends on the rigid-body block above: the platform entity must already
                ' hold a RigidBodyComponent whose Motion is Fixed.
                If Not world.HasComponent(Of RigidBodyComponent)(entity) OrElse
                   world.GetComponent(Of RigidBodyComponent)(entity).Motion <> BodyMotion.Fixed Then
                    Throw New InvalidDataException("Moving platforms require a fixed rigid body.")
                End If
                world.AddComponent(entity, platform)
                ' The default state starts waiting for the full WaitAtEnds time. A stored state
                ' replaces it and is then validated against this platform's settings.
                Dim platformState As New MovingPlatformStateComponent() With {
                    .WaitRemaining = platform.WaitAtEnds
                }
                If sceneEntity.Components.TryGetValue(NameOf(MovingPlatformStateComponent), rawValue) Then
                    platformState = ReadTyped(Of MovingPlatformStateComponent)(rawValue)
                End If
                platformState.Validate(platform)
                world.AddComponent(entity, platformState)
            ElseIf sceneEntity.Components.ContainsKey(NameOf(MovingPlatformStateComponent)) Then
                Throw New InvalidDataException("Platform state requires a moving platform.")
            End If
            If sceneEntity.Components.TryGetValue(NameOf(TriggerVolumeComponent), rawValue) Then
                Dim trigger = ReadTyped(Of TriggerVolumeComponent)(rawValue)
                trigger.Validate()
                Physics.RigidBodyGeometry.ValidateTransform(transform)
                RequireSprite(world, entity, "Pressure plate")
                world.AddComponent(entity, trigger)
                Dim triggerState = New TriggerStateComponent()
                If sceneEntity.Components.TryGetValue(NameOf(TriggerStateComponent), rawValue) Then
                    triggerState = ReadTyped(Of TriggerStateComponent)(rawValue)
                End If
                ' Only OpenOnce triggers may load with Latched set; any other mode with a saved
                ' latch throws.
                If trigger.Mode <> TriggerMode.OpenOnce AndAlso triggerState.Latched Then
                    Throw New InvalidDataException("Only one-shot triggers can retain a latch.")
                End If
                world.AddComponent(entity, triggerState)
            ElseIf sceneEntity.Components.ContainsKey(NameOf(TriggerStateComponent)) Then
                Throw New InvalidDataException("Trigger state requires a trigger volume.")
            End If
            ' All role components have been added by this point, so the sum sees the final set.
            ' The Player Spawn name counts as a role too: a spawn that is also a pickup gives 2
            ' and is rejected, as is a door that is also a rigid body.
            Dim gameplayRoles = If(world.HasComponent(Of TriggerVolumeComponent)(entity), 1, 0) +
                                If(world.HasComponent(Of RigidBodyComponent)(entity), 1, 0) +
                                If(world.HasComponent(Of PickupComponent)(entity), 1, 0) +
                                If(world.HasComponent(Of DoorComponent)(entity), 1, 0) +
                                If(world.HasComponent(Of ExitComponent)(entity), 1, 0) +
                                If(world.HasComponent(Of EnemyComponent)(entity), 1, 0) +
                                If(world.HasComponent(Of CheckpointComponent)(entity), 1, 0) +
                                If(String.Equals(sceneEntity.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase), 1, 0)
            If gameplayRoles > 1 Then Throw New InvalidDataException($"Entity {entity.Id} has conflicting gameplay roles.")
            If sceneEntity.Components.TryGetValue(NameOf(MaterialComponent), rawValue) Then
                Dim material = ReadTyped(Of MaterialComponent)(rawValue)
                material.Validate()
                ' Material settings need a visual that was added earlier in this loop; a default
                ' material state is added alongside, just as for other settings pairs.
                If Not world.HasComponent(Of SpriteComponent)(entity) AndAlso Not world.HasComponent(Of MeshComponent)(entity) Then Throw New InvalidDataException("Material settings require a sprite or model.")
                world.AddComponent(entity, material)

                Dim materialState = New MaterialStateComponent()
                If sceneEntity.Components.TryGetValue(NameOf(MaterialStateComponent), rawValue) Then
                    materialState = ReadTyped(Of MaterialStateComponent)(rawValue)
                End If
                materialState.Validate()
                world.AddComponent(entity, materialState)
            ElseIf sceneEntity.Components.ContainsKey(NameOf(MaterialStateComponent)) Then
                Throw New InvalidDataException("Material state requires material settings.")
            End If
            If sceneEntity.Components.TryGetValue(NameOf(SpriteAnimationComponent), rawValue) Then
                Dim spriteAnimation = ReadTyped(Of SpriteAnimationComponent)(rawValue)
                spriteAnimation.Validate()
                ' A sprite sheet animation needs a sprite and no model. The AnimationComponent
                ' check below accepts this component as its sprite-sheet source, so this block
                ' must stay ahead of it.
                If Not world.HasComponent(Of SpriteComponent)(entity) OrElse world.HasComponent(Of MeshComponent)(entity) Then Throw New InvalidDataException("Sprite-sheet animation requires a sprite without a model.")
                world.AddComponent(entity, spriteAnimation)
            End If
            If sceneEntity.Components.TryGetValue(NameOf(AnimationComponent), rawValue) Then
                Dim animation = ReadTyped(Of AnimationComponent)(rawValue)
                animation.Validate()
                ' Animation is accepted either on a sprite sheet added just above or on a model.
                If Not world.HasComponent(Of SpriteAnimationComponent)(entity) AndAlso Not world.HasComponent(Of MeshComponent)(entity) Then Throw New InvalidDataException("Animation needs a sprite sheet or model.")
                world.AddComponent(entity, animation)

                Dim animationState = New AnimationStateComponent()
                If sceneEntity.Components.TryGetValue(NameOf(AnimationStateComponent), rawValue) Then
                    animationState = ReadTyped(Of AnimationStateComponent)(rawValue)
                End If
                animationState.Validate()
                world.AddComponent(entity, animationState)
            ElseIf sceneEntity.Components.ContainsKey(NameOf(AnimationStateComponent)) Then
                Throw New InvalidDataException("Animation state requires animation settings.")
            End If
            ' Scripts always get a state component: a stored one if present, otherwise a new one,
            ' each validated before it is added.
            If sceneEntity.Components.TryGetValue(NameOf(ScriptComponent), rawValue) Then
                Dim script = ReadTyped(Of ScriptComponent)(rawValue)
                script.Validate()
                world.AddComponent(entity, script)
                Dim scriptState = New ScriptStateComponent()
                If sceneEntity.Components.TryGetValue(NameOf(ScriptStateComponent), rawValue) Then
                    scriptState = ReadTyped(Of ScriptStateComponent)(rawValue)
                End If
                scriptState.Validate()
                world.AddComponent(entity, scriptState)
            ElseIf sceneEntity.Components.ContainsKey(NameOf(ScriptStateComponent)) Then
                Throw New InvalidDataException("Script state requires a script component.")
            End If
        Next
        ' Only the first entity named Player Spawn supplies the known weapon IDs; with no spawn
        ' the set stays empty.
        Dim playerSpawn = scene.Entities.FirstOrDefault(Function(item) String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase))
        Dim validWeaponIds As New HashSet(Of String)(StringComparer.Ordinal)
        If playerSpawn IsNot Nothing Then
            ' Builds the entity handle from the scene ID, which matches the world ID because every
            ' ID, including auto-assigned ones, was written back above.
            Dim playerEntity As New Entity(playerSpawn.Id)
            Dim weapon As WeaponComponent = Nothing
            Dim loadout As WeaponLoadoutComponent = Nothing
            If world.TryGetComponent(playerEntity, weapon) Then
                validWeaponIds.Add(weapon.Id)
                ' A loadout counts only when a starting weapon exists, which the loadout block
                ' already requires; IDs are compared with exact, case-sensitive matching.
                If world.TryGetComponent(playerEntity, loadout) Then validWeaponIds.UnionWith(loadout.Weapons.Select(Function(item) item.Id))
            End If
        End If
        ' Query yields (entity, component) pairs. Weapon and ammo pickups with an empty WeaponId
        ' are allowed, but any other ID must be the starting weapon or a loadout entry, so with no
        ' Player Spawn every named one throws.
        For Each pickup In world.Query(Of PickupComponent)()
            If (pickup.Item2.Kind = PickupKind.Weapon OrElse pickup.Item2.Kind = PickupKind.Ammo) AndAlso
               pickup.Item2.WeaponId <> "" AndAlso Not validWeaponIds.Contains(pickup.Item2.WeaponId) Then
                Throw New InvalidDataException($"Pickup {pickup.Item1.Id} targets unknown weapon '{pickup.Item2.WeaponId}'. Define it in the Player Spawn loadout.")
            End If
        Next
        ' Sequence numbers must be unique across all saved script states in the world, not just
        ' within one. The set also caps the total: adding the 129th distinct signal makes Count
        ' 129 and throws, as does a signal whose target has no ScriptComponent.
        Dim signalSequences As New HashSet(Of Long)()
        For Each state In world.Query(Of ScriptStateComponent)()
            For Each signal In state.Item2.PendingSignals
                If Not signalSequences.Add(signal.Sequence) OrElse signalSequences.Count > 128 OrElse
                   Not world.HasComponent(Of ScriptComponent)(New Entity(signal.Target)) Then
                    Throw New InvalidDataException("Saved signals need unique sequence IDs, at most 128 entries, and existing script targets.")
                End If
            Next
        Next
        ' Lighting is captured only after every entity and component is in place, so it sees the
        ' whole scene.
        SceneLighting.Capture(world, 0, 0)
        Return map
    End Function

    ''' <summary>
    ''' A check shared by several roles: the entity needs a sprite or a model, and role is used only
    ''' to name the entity kind in the error message.
    ''' </summary>
    Private Sub RequireSprite(world As ECS.World, entity As Entity, role As String)
        If Not world.HasComponent(Of SpriteComponent)(entity) AndAlso Not world.HasComponent(Of MeshComponent)(entity) Then
            Throw New InvalidDataException($"{role} {entity.Id} requires a sprite or model.")
        End If
    End Sub

    ''' <summary>
    ''' Converts whatever the scene holds, whether a JsonElement, a dictionary or an object, by
    ''' serializing it and deserializing it as T. Property names are matched ignoring case, so
    ''' camelCase keys written by Snapshot map back onto the component's properties. A JSON null
    ''' yields Nothing and is rejected.
    ''' </summary>
    Private Function ReadTyped(Of T As Class)(value As Object) As T
        Dim typed = JsonSerializer.Deserialize(Of T)(JsonSerializer.Serialize(value), New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True})
        If typed Is Nothing Then Throw New InvalidDataException($"Empty {GetType(T).Name}.")
        Return typed
    End Function

    ''' <summary>
    ''' Writes the component as a JsonElement under its type name, which is the key Instantiate
    ''' looks up. When the entity lacks it, the key is removed so that a component dropped at
    ''' runtime does not come back on reload.
    ''' </summary>
    Private Sub SnapshotTyped(Of T As Class)(world As ECS.World, entity As Entity, sceneEntity As SceneEntity)
        Dim value As T = Nothing
        If world.TryGetComponent(entity, value) Then
            sceneEntity.Components(GetType(T).Name) = JsonSerializer.SerializeToElement(value)
        Else
            sceneEntity.Components.Remove(GetType(T).Name)
        End If
    End Sub

    ''' <summary>
    ''' Returns the named property as a Single, or fallback when the key is missing or, for a
    ''' JsonElement, when the value is not a JSON number. A dictionary value goes through Convert
    ''' with the invariant culture, so the string "1.5" reads as 1.5 in any locale. A JsonElement
    ''' inside a dictionary is read directly and is not checked for kind first.
    ''' </summary>
    Private Function ReadNumber(value As Object, name As String, fallback As Single) As Single
        If TypeOf value Is JsonElement Then
            Dim element = CType(value, JsonElement)
            Dim number As JsonElement
            If element.ValueKind = JsonValueKind.Object AndAlso
               element.TryGetProperty(name, number) AndAlso number.ValueKind = JsonValueKind.Number Then
                Return number.GetSingle()
            End If
        Else
            Dim values = TryCast(value, Dictionary(Of String, Object))
            Dim raw As Object = Nothing
            If values IsNot Nothing AndAlso values.TryGetValue(name, raw) Then
                If TypeOf raw Is JsonElement Then Return CType(raw, JsonElement).GetSingle()
                Return Convert.ToSingle(raw, CultureInfo.InvariantCulture)
            End If
        End If
        Return fallback
    End Function

    ''' <summary>
    ''' Reads a text property the same way ReadNumber reads a number, returning Nothing for a
    ''' missing key, a non-string JSON value or a non-string dictionary entry.
    ''' </summary>
    Private Function ReadString(value As Object, name As String) As String
        If TypeOf value Is JsonElement Then
            Dim element = CType(value, JsonElement)
            Dim text As JsonElement
            If element.ValueKind = JsonValueKind.Object AndAlso
               element.TryGetProperty(name, text) AndAlso text.ValueKind = JsonValueKind.String Then
                Return text.GetString()
            End If
        Else
            Dim values = TryCast(value, Dictionary(Of String, Object))
            Dim raw As Object = Nothing
            If values IsNot Nothing AndAlso values.TryGetValue(name, raw) Then
                If TypeOf raw Is JsonElement Then Return CType(raw, JsonElement).GetString()
                Return TryCast(raw, String)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds scene.Entities from the world, keeping only entities that have a transform.
    ''' Existing scene entities are reused, so their names and any component keys not rewritten here
    ''' survive; new ones are named like "Entity_7". ToDictionary throws if the current list holds
    ''' duplicate IDs.
    ''' </summary>
    Public Sub Snapshot(world As ECS.World, scene As Scene)
        If scene Is Nothing Then Return
        If scene.Entities Is Nothing Then scene.Entities = New List(Of SceneEntity)()
        Dim existing = scene.Entities.ToDictionary(Function(item) item.Id)
        Dim updated As New List(Of SceneEntity)()

        For Each item In world.Query(Of TransformComponent)()
            Dim sceneEntity As SceneEntity = Nothing
            If Not existing.TryGetValue(item.Item1.Id, sceneEntity) Then
                sceneEntity = New SceneEntity() With {.Id = item.Item1.Id, .Name = $"Entity_{item.Item1.Id}"}
            End If
            ' New component dictionaries ignore case, so later lookups by type name match
            ' regardless of casing.
            If sceneEntity.Components Is Nothing Then
                sceneEntity.Components = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            End If
            Dim transform = item.Item2
            ' The transform is stored as a plain dictionary using the exact lowercase keys that
            ' ReadNumber looks up, so Instantiate reads it back field by field.
            sceneEntity.Components(GetType(TransformComponent).Name) = New Dictionary(Of String, Object) From {
                {"px", transform.Px}, {"py", transform.Py}, {"pz", transform.Pz},
                {"rx", transform.Rx}, {"ry", transform.Ry}, {"rz", transform.Rz},
                {"sx", transform.Sx}, {"sy", transform.Sy}, {"sz", transform.Sz}
            }
            Dim sprite As SpriteComponent = Nothing
            If world.TryGetComponent(item.Item1, sprite) Then
                ' The camelCase keys match SpriteComponent's properties through the
                ' case-insensitive ReadTyped on load.
                sceneEntity.Components(GetType(SpriteComponent).Name) = New Dictionary(Of String, Object) From {
                    {"texturePath", sprite.TexturePath}, {"size", sprite.Size}, {"visible", sprite.Visible}
                }
            Else
                sceneEntity.Components.Remove(GetType(SpriteComponent).Name)
            End If
            Dim mesh As MeshComponent = Nothing
            If world.TryGetComponent(item.Item1, mesh) Then
                sceneEntity.Components(GetType(MeshComponent).Name) = JsonSerializer.SerializeToElement(mesh)
            Else
                sceneEntity.Components.Remove(GetType(MeshComponent).Name)
            End If
            ' Each call either refreshes or removes one component entry. A component type not
            ' listed here is never written, and on a reused scene entity its old entry stays as it
            ' was.
            SnapshotTyped(Of MaterialComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of LightComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of LightingSettingsComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of MaterialStateComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of SpriteAnimationComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of AnimationComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of AnimationStateComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of HealthComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of WeaponComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of WeaponLoadoutComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of CombatEffectsComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of GameSoundsComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of PlayerMovementComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of EnemyComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of EnemyAwarenessComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of InventoryComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of NpcComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of ImpactDecalsComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of ArmorComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of ReverbZoneComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of AmbientSoundComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of NpcStateComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of PickupComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of DoorComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of ExitComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of CheckpointComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of TriggerVolumeComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of TriggerStateComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of ScriptComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of ScriptStateComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of MovingPlatformComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of MovingPlatformStateComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of RigidBodyComponent)(world, item.Item1, sceneEntity)
            SnapshotTyped(Of RigidBodyStateComponent)(world, item.Item1, sceneEntity)
            updated.Add(sceneEntity)
        Next

        ' The list is rebuilt in ascending ID order. Scene entities whose world entity has no
        ' transform are not carried over.
        scene.Entities = updated.OrderBy(Function(item) item.Id).ToList()
    End Sub
End Module
End Namespace
