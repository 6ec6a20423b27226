' Runs one level's combat and interaction loop on an ECS world. The constructor finds or creates
' the player entity and adds any missing player components. It also builds pursuit controllers for
' enemies and brains for NPCs, sharing one GridNavigation per body size, and then creates physics,
' triggers, animations and scripts. Each Advance call tracks footsteps and steps physics, then
' handles pickups, doors and exits, then weapons, projectiles, enemies, NPCs, enemy fire, triggers
' with scripts, animations and checkpoints, in that order. Player attacks run through TryFire and
' ApplyAttackHit, and script commits arrive through OnScriptChanges. The shared counters
' _visualRevision and _obstacleRevision rise whenever visible state or blockers change, and
' RefreshObstacles pushes the blocking bodies to the player controller.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Input
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Rendering.Grid
Imports System.Numerics

Namespace Core.Runtime

    ''' <summary>
    ''' Uses the runtime's active world when one exists and otherwise a new empty World. Dispose
    ''' releases only the script runtime and physics session that this class creates.
    ''' </summary>
    Public Class CombatSession
        Implements IDisposable

        ''' <summary>
        ''' May be Nothing, because the constructor parameter is optional; CaptureWeaponAnimation
        ''' checks for that before reading weapon sheets.
        ''' </summary>
        Private ReadOnly _visualResources As EntityVisualResources
        Private ReadOnly _animations As EntityAnimationSystem
        ''' <summary>
        ''' Holds one brain per NPC that was alive at construction, keyed by entity id. DefeatNpc
        ''' removes an entry, and AdvanceNpcs skips any living NPC that has no entry.
        ''' </summary>
        Private ReadOnly _npcs As New Dictionary(Of UInteger, NpcBrain)()
        ''' <summary>
        ''' The same component instance is handed to CombatPresentation, so Enabled and DecalLimit
        ''' govern both that presentation and decal creation here.
        ''' </summary>
        Private _effectSettings As CombatEffectsComponent
        Private _decals As ImpactDecalsComponent
        Private _uiScreenRequest As String = ""
        ''' <summary>
        ''' Rises on every UI screen request, so a listener can detect a repeated request for the
        ''' same screen name by comparing versions rather than names.
        ''' </summary>
        Private _uiScreenRequestVersion As Integer

        Public ReadOnly Property Animations As EntityAnimationSystem
            Get
                Return _animations
            End Get
        End Property

        Public ReadOnly Property Decals As IReadOnlyList(Of ImpactDecal)
            Get
                ' The read-only wrapper is over the live list, so a caller holding it sees decals
                ' that AddDecal adds or trims later.
                Return _decals.Decals.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' Adds an impact mark unless effects are off, the limit is zero, or any coordinate is
        ''' non-finite. The finiteness test uses one sum, so NaN or infinity in any coordinate fails
        ''' it. An older decal is dropped when it lies within 0.3 times the decal size and faces
        ''' almost the same way (normal dot product above 0.9). A repeat hit on one spot therefore
        ''' replaces the old mark instead of stacking on it.
        ''' </summary>
        Private Sub AddDecal(position As Vector3, normal As Vector3)
            If Not _effectSettings.Enabled OrElse _effectSettings.DecalLimit = 0 OrElse
               Not Single.IsFinite(position.X + position.Y + position.Z) Then
                Return
            End If

            Dim size = _effectSettings.DecalSize
            _decals.Decals.RemoveAll(Function(item)
                                         ' With DecalSize 0.4 the squared threshold is 0.4 × 0.4 ×
                                         ' 0.09 = 0.0144, so decals closer than 0.12 units with
                                         ' near-parallel normals are removed.
                                         Return Vector3.DistanceSquared(New Vector3(CSng(item.X), CSng(item.Y), CSng(item.Z)), position) < size * size * 0.09F AndAlso
                                                Vector3.Dot(New Vector3(CSng(item.NormalX), CSng(item.NormalY), CSng(item.NormalZ)), normal) > 0.9F
                                     End Function)
            ' The seed depends only on the position scaled by 1000 and rounded to integers, so
            ' hits on the same spot yield the same seed. Masking with Integer.MaxValue clears the
            ' sign bit, so the seed is never negative.
            Dim seed = HashCode.Combine(CInt(position.X * 1000F), CInt(position.Y * 1000F), CInt(position.Z * 1000F)) And Integer.MaxValue
            _decals.Decals.Add(New ImpactDecal With {
                .X = position.X, .Y = position.Y, .Z = position.Z, .NormalX = normal.X, .NormalY = normal.Y,
                .NormalZ = normal.Z, .Size = size, .Seed = seed
            })
            ' New decals are appended, so RemoveAt(0) drops the oldest. With a limit of 3 and four
            ' entries, the first one added goes.
            While _decals.Decals.Count > _effectSettings.DecalLimit
                _decals.Decals.RemoveAt(0)
            End While
            _visualRevision += 1
        End Sub

        ''' <summary>
        ''' Visits NPCs in entity-id order and validates each NPC and its health. It gives every NPC
        ''' a state component, including dead ones. Only NPCs with health above zero get a brain.
        ''' </summary>
        Private Sub InitializeNpcs(map As GridMap)
            For Each item In _world.Query(Of NpcComponent)().OrderBy(Function(pair) pair.Entity.Id)
                item.Component.Validate()
                Dim vitals = _world.GetComponent(Of HealthComponent)(item.Entity)
                vitals.Validate()
                Dim state As NpcStateComponent = Nothing
                If Not _world.TryGetComponent(Of NpcStateComponent)(item.Entity, state) Then
                    state = New NpcStateComponent()
                    _world.AddComponent(Of NpcStateComponent)(item.Entity, state)
                End If
                state.Validate()
                If vitals.Current <= 0F Then
                    Continue For
                End If

                Dim transform = _world.GetComponent(Of TransformComponent)(item.Entity)
                ' NPCs and enemies with identical radius and height share one GridNavigation from
                ' _navigation. Tuple keys compare the Single values exactly, so sizes that differ
                ' only slightly build separate grids.
                Dim key = (NpcBrain.BodyRadius(item.Component, transform), NpcBrain.BodyHeight(item.Component, transform))
                If Not _navigation.ContainsKey(key) Then
                    _navigation(key) = New GridNavigation(map, key.Item1, key.Item2)
                End If
                _npcs(item.Entity.Id) = New NpcBrain(map, item.Entity.Id, item.Component, state, transform, vitals,
                                                     _navigation(key))
            Next
        End Sub

        ''' <summary>
        ''' Default indexer: session(id) gives the NPC's current mode, or Nothing when no brain
        ''' exists for that id, for example after DefeatNpc removed it.
        ''' </summary>
        Default Public ReadOnly Property NpcMode(id As UInteger) As NpcMode?
            Get
                Dim brain As NpcBrain = Nothing
                If Not _npcs.TryGetValue(id, brain) Then
                    Return Nothing
                End If
                Return brain.Mode
            End Get
        End Property

        ''' <summary>
        ''' Builds the NPC's collision body from its transform, with feet 0.5 above Pz, which is the
        ''' same offset Body and DoorBody use. Radius and height come from NpcBrain's sizing
        ''' helpers, the same ones used for the navigation key.
        ''' </summary>
        Private Function NpcBody(entity As Entity, npc As NpcComponent) As ActorBody
            Dim transform = _world.GetComponent(Of TransformComponent)(entity)
            Return New ActorBody With {
                .EntityId = 0UI, .X = transform.Px, .Y = transform.Py, .Feet = transform.Pz + 0.5F,
                .Radius = NpcBrain.BodyRadius(npc, transform), .Height = NpcBrain.BodyHeight(npc, transform)
            }
        End Function

        ''' <summary>
        ''' Returns a materialized list of NPCs whose health is above zero, sorted by entity id, so
        ''' callers iterate a fixed snapshot even if health changes during the loop.
        ''' </summary>
        Private Function LivingNpcs() As IEnumerable(Of (Entity As Entity, Component As NpcComponent))
            Return _world.Query(Of NpcComponent)().Where(Function(pair) _world.GetComponent(Of HealthComponent)(pair.Entity).Current > 0F).OrderBy(Function(pair) pair.Entity.Id).ToList()
        End Function

        ''' <summary>
        ''' Passing an NPC's id leaves that NPC out, so it is not treated as an obstacle to itself.
        ''' </summary>
        Private Function NpcBodies(Optional except As UInteger = 0UI) As IEnumerable(Of ActorBody)
            Return LivingNpcs().Where(Function(pair) pair.Entity.Id <> except).Select(Function(pair) NpcBody(pair.Entity, pair.Component)).ToList()
        End Function

        ''' <summary>
        ''' Steps every living NPC that has a brain. It does nothing when no brains were created.
        ''' </summary>
        Private Sub AdvanceNpcs(delta As Single)
            If _npcs.Count = 0 Then
                Return
            End If

            ' The camera vector swaps components, so camera Z goes into Y and camera Y into Z.
            ' Every Vector3 in this class uses the same layout, with the vertical value in Y.
            Dim camera = _player.CreateCamera()
            Dim target = New Vector3(camera.X, camera.Z, camera.Y)
            Dim changed As Boolean
            For Each item In LivingNpcs()
                Dim brain As NpcBrain = Nothing
                If Not _npcs.TryGetValue(item.Entity.Id, brain) Then
                    Continue For
                End If

                Dim self = NpcBody(item.Entity, item.Component)
                ' The eye sits at 80% of body height above the feet. A body with feet 0.5 and
                ' height 2 gives an eye at 0.5 + 1.6 = 2.1.
                Dim eye = New Vector3(self.X, self.Feet + self.Height * 0.8F, self.Y)
                Dim targetDistance = Vector3.Distance(eye, target)
                ' Detection needs the target within NoticeRange plus one extra unit and an
                ' unobstructed line. Living enemies in the way also block it.
                Dim detected = targetDistance <= item.Component.NoticeRange + 1F AndAlso
                               EnemyHasSight(item.Entity, eye, target, targetDistance)
                Dim obstacles = _world.Query(Of DoorComponent)().Where(Function(determined) Not determined.Component.IsOpen).Select(Function(determined) DoorBody(determined.Entity, determined.Component)).ToList()
                If _physics IsNot Nothing Then
                    obstacles.AddRange(_physics.Bounds())
                End If
                ' obstacles holds only closed doors and physics bounds. reserved adds living
                ' enemies, the other living NPCs and a player body 1.5 high with radius 0.2. The
                ' brain receives both sets.
                Dim reserved = New List(Of ActorBody)(obstacles)
                reserved.AddRange(_world.Query(Of EnemyComponent)().Where(
                                  Function(enemy) _world.GetComponent(Of HealthComponent)(enemy.Entity).Current > 0F).Select(
                                      Function(enemy) Body(enemy.Entity, enemy.Component)))
                reserved.AddRange(NpcBodies(item.Entity.Id))
                reserved.Add(New ActorBody With {.X = _player.X, .Y = _player.Y, .Feet = _player.FeetHeight, .Height = 1.5F, .Radius = 0.2F})
                If brain.Advance(delta, _player, detected, obstacles.ToArray(), reserved.ToArray()) Then
                    changed = True
                End If
            Next
            ' Refresh and notification happen once per frame, after all brains moved, and only if
            ' at least one reported a change.
            If changed Then
                _visualRevision += 1
                RefreshObstacles()
                RaiseEvent StateChanged()
            End If
        End Sub

        ''' <summary>
        ''' Called when an NPC reaches zero health, either from a script change or from a player
        ''' attack. Removing the brain stops AdvanceNpcs from steering it.
        ''' </summary>
        Private Sub DefeatNpc(entity As Entity)
            _npcs.Remove(entity.Id)
            Dim npc = _world.GetComponent(Of NpcComponent)(entity)
            Dim inventory As InventoryComponent = Nothing
            ' Transfers keys only when the NPC is flagged to drop them and actually holds some.
            ' Keys the player already has are not duplicated.
            If npc.DropInventoryOnDefeat AndAlso _world.TryGetComponent(Of InventoryComponent)(entity, inventory) AndAlso
               inventory.Keys.Count > 0 Then
                Dim recovered As New List(Of String)
                For Each key In inventory.Keys
                    If Not _inventory.HasKey(key) Then
                        _inventory.Keys.Add(key)
                        recovered.Add(key)
                    End If
                Next
                ' The NPC's keys are cleared even when all were duplicates, so a second defeat
                ' call finds nothing to transfer. If the NPC holds red and blue and the player
                ' already has red, the message reads "Recovered the blue key."
                inventory.Keys.Clear()
                If recovered.Count > 0 Then
                    _lastMessage = "Recovered " &
                                   String.Join(", ", recovered.Select(Function(key) $"the {key} key")) & "."
                    EmitSound(GameSoundCue.Pickup)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Throws once disposed. StateChanged is raised whether or not the reload produced a
        ''' diagnostic, and the diagnostic string from the script runtime is returned to the caller.
        ''' </summary>
        Public Function ReloadScript(asset As String, source As String) As String
            ObjectDisposedException.ThrowIf(_disposed, Me)
            Dim diagnostic = _scripts.Reload(asset, source)
            RaiseEvent StateChanged()
            Return diagnostic
        End Function

        Public Function ExecuteConsole(code As String) As String
            ObjectDisposedException.ThrowIf(_disposed, Me)
            Return _scripts.ExecuteConsole(code)
        End Function

        Public ReadOnly Property UiScreenRequest As String
            Get
                Return _uiScreenRequest
            End Get
        End Property

        Public ReadOnly Property UiScreenRequestVersion As Integer
            Get
                Return _uiScreenRequestVersion
            End Get
        End Property

        ''' <summary>
        ''' Handles each committed script batch. Health changes are applied first, then sounds,
        ''' physics stops, impulses, weapon selections, entity updates, the UI request and the
        ''' message. Returns without effect after Dispose.
        ''' </summary>
        Private Sub OnScriptChanges(changes As Scripting.ScriptChanges)
            If _disposed Then
                Return
            End If
            For Each change In changes.Health
                ' Not (After >= Before) counts any drop as damage, and also any pair where a NaN
                ' makes the comparison false. Raised or unchanged health is ignored.
                If Not (change.After >= change.Before) Then
                    If change.Entity.Id = _playerEntity.Id Then
                        _damageFlash = 0.3F
                        _presentation.IncomingDamage()
                        ' An After of exactly zero plays the death cue; any other drop plays the
                        ' hurt cue.
                        EmitSound(If(change.After = 0F, GameSoundCue.PlayerDeath, GameSoundCue.PlayerHurt))
                    ElseIf _world.HasComponent(Of NpcComponent)(change.Entity) Then
                        _animations.Notify(change.Entity, If(change.After = 0F, "death", "hurt"))
                        If change.After = 0F Then
                            DefeatNpc(change.Entity)
                        End If
                    ElseIf _world.HasComponent(Of EnemyComponent)(change.Entity) Then
                        _animations.Notify(change.Entity, If(change.After = 0F, "death", "hurt"))
                        Dim pursuit As EnemyPursuit = Nothing
                        ' A damaged enemy with a pursuit controller is told where the player is,
                        ' matching what ApplyAttackHit does for player attacks.
                        If _pursuit.TryGetValue(change.Entity.Id, pursuit) Then
                            pursuit.Observe(_player)
                        End If
                        EmitSound(If(change.After = 0F, GameSoundCue.EnemyDeath, GameSoundCue.EnemyHit),
                                  ScriptPosition(change.Entity.Id))
                    End If
                End If
            Next
            For Each sound In changes.Sounds
                ' A sound with entity id 0 is played without a position; any other id is placed
                ' through ScriptPosition.
                EmitSound(sound.Item1, If(sound.Item2 = 0UI, Nothing, New Vector3?(ScriptPosition(sound.Item2))))
            Next
            For Each id In changes.StoppedBodies
                ' _physics is created before this handler is subscribed in the constructor, so it
                ' exists for every commit.
                _physics.SetBodyVelocity(id, Vector3.Zero, True)
            Next
            For Each impulse In changes.Impulses
                _physics.SetBodyVelocity(impulse.Item1, impulse.Item2, False)
            Next
            For Each selection In changes.WeaponSelections
                ' Only selections aimed at the player entity take effect. TrySelectWeapon still
                ' applies its own pause, death and ownership checks.
                If selection.Item1 = _playerEntity.Id Then
                    TrySelectWeapon(selection.Item2)
                End If
            Next
            ' Entity changes from scripts may move or add blockers, so both revisions rise and
            ' physics actors are resynchronized before the player's obstacles are rebuilt.
            If changes.Entities.Count > 0 Then
                _visualRevision += 1
                _obstacleRevision += 1
                _physics.SynchronizeActors()
                RefreshObstacles()
            End If
            If changes.UiScreen IsNot Nothing Then
                _uiScreenRequest = changes.UiScreen
                _uiScreenRequestVersion += 1
            End If
            If changes.Message IsNot Nothing Then
                _lastMessage = changes.Message
            End If
            ' Checked last, so the death text overrides any script message from the same batch.
            If IsDead Then
                _lastMessage = "You died. Restore a checkpoint or restart the level."
            End If
            RaiseEvent StateChanged()
        End Sub

        ''' <summary>
        ''' Gives the point used for positional audio. For the player this is 0.75 above the feet,
        ''' half of the 1.5 body height used elsewhere. For other entities it is 1 above Pz, with Pz
        ''' placed in the vector's Y component.
        ''' </summary>
        Private Function ScriptPosition(id As UInteger) As Vector3
            If id = _playerEntity.Id Then
                Return New Vector3(_player.X, _player.FeetHeight + 0.75F, _player.Y)
            End If

            Dim transform = _world.GetComponent(Of TransformComponent)(New Entity(id))
            Return New Vector3(transform.Px, transform.Pz + 1F, transform.Py)
        End Function

        Public ReadOnly Property ScriptDiagnostics As String()
            Get
                Return _scripts.Diagnostics
            End Get
        End Property

        Public ReadOnly Property PhysicsQueries As PhysicsSession
            Get
                Return _physics
            End Get
        End Property

        Public Event SoundRequested(cue As GameSoundCue)
        ''' <summary>
        ''' EmitSound raises both events for every cue: SoundRequested without a position, and
        ''' AudioRequested with an optional position that is Nothing for non-positional cues.
        ''' </summary>
        Public Event AudioRequested(cue As GameSoundCue, position As Vector3?)

        ''' <summary>
        ''' The door sound origin sits 1.5 above Pz, one unit higher than the door body's feet at Pz
        ''' + 0.5.
        ''' </summary>
        Private Function DoorCenter(entity As Entity) As Vector3
            Dim transform = _world.GetComponent(Of TransformComponent)(entity)
            Return New Vector3(transform.Px, transform.Pz + 1.5F, transform.Py)
        End Function

        Private Sub EmitSound(cue As GameSoundCue, Optional position As Vector3? = Nothing)
            RaiseEvent SoundRequested(cue)
            RaiseEvent AudioRequested(cue, position)
        End Sub

        Public ReadOnly Property SoundSettings As GameSoundsComponent
            Get
                Return _sounds
            End Get
        End Property

        Public Event StateChanged()

        Friend Sub AttachInputReceiver(receiver As InputReceiverComponent)
            _world.AddComponent(Of InputReceiverComponent)(_playerEntity, receiver)
        End Sub

        ''' <summary>
        ''' Raised from AdvanceCheckpoints with the label of the checkpoint that was just activated,
        ''' after the message and sound are set.
        ''' </summary>
        Public Event CheckpointReached(label As String)

        Private ReadOnly _runtime As EngineRuntime
        Private ReadOnly _world As ECS.World
        Private ReadOnly _map As GridMap
        Private ReadOnly _player As GridPlayerController
        Private ReadOnly _playerEntity As Entity
        Private ReadOnly _health As HealthComponent
        Private ReadOnly _primaryWeapon As WeaponComponent
        Private ReadOnly _inventory As InventoryComponent
        Private ReadOnly _presentation As CombatPresentation
        ''' <summary>
        ''' Every enemy starts with 1.5 seconds on its attack timer, so none fires until that much
        ''' advanced time has passed. Later values come from each enemy's AttackInterval.
        ''' </summary>
        Private ReadOnly _enemyCooldowns As New Dictionary(Of UInteger, Single)()
        ''' <summary>
        ''' Holds entries only for enemies that could move and were alive at construction.
        ''' Stationary enemies still attack but never pursue.
        ''' </summary>
        Private ReadOnly _pursuit As New Dictionary(Of UInteger, EnemyPursuit)()
        ''' <summary>
        ''' Keyed by body radius and height, and shared between enemy pursuit and NPC brains.
        ''' </summary>
        Private ReadOnly _navigation As New Dictionary(Of (Radius As Single, Height As Single), GridNavigation)()
        ''' <summary>
        ''' Passed to EnemyPursuit.Advance and incremented when doors, physics bodies, script
        ''' entities or enemy deaths change what blocks movement.
        ''' </summary>
        Private _obstacleRevision As Integer
        Private _shotCooldown As Single
        ''' <summary>
        ''' A value above zero means a reload is in progress. Weapon switches and restores reset it
        ''' to zero, which cancels the reload without moving ammunition.
        ''' </summary>
        Private _reloadRemaining As Single
        ''' <summary>
        ''' Seconds of remaining damage flash. Hits set it to 0.3, and it decays with clamped frame
        ''' time.
        ''' </summary>
        Private _damageFlash As Single
        Private _shotsFired As Integer
        ''' <summary>
        ''' Id of the entity or prop struck by the latest attack. It is reset to 0 at each shot, so
        ''' 0 means the shot hit neither.
        ''' </summary>
        Private _lastHit As UInteger
        ''' <summary>
        ''' Increases whenever anything visible changes, such as doors, pickups, deaths, decals,
        ''' animations or physics; readers compare it with the value they last rendered.
        ''' </summary>
        Private _visualRevision As Integer = 1
        Private ReadOnly _physics As PhysicsSession
        Private ReadOnly _triggers As TriggerSystem
        Private ReadOnly _scripts As Scripting.ScriptRuntime
        Private _disposed As Boolean
        Private ReadOnly _sounds As GameSoundsComponent
        ''' <summary>
        ''' Limits the empty-magazine click to once per 0.3 seconds while fire is held.
        ''' </summary>
        Private _emptySoundCooldown As Single
        ''' <summary>
        ''' Ground distance walked since the last footstep sound. It resets to zero while airborne.
        ''' </summary>
        Private _footstepDistance As Single
        Private _lastFootstepX As Single
        Private _lastFootstepY As Single
        Private _lastMessage As String = "Explore the level. Checkpoints save your progress."
        Private _armor As ArmorComponent
        Private _loadout As WeaponLoadoutComponent
        ''' <summary>
        ''' All weapons from the loadout, owned or not. _weapon picks the selected one by id, and
        ''' slot numbers index this array.
        ''' </summary>
        Private _weapons As WeaponComponent()
        Private _weaponAnimation As WeaponAnimationPlayer
        ''' <summary>
        ''' Shots in flight for projectile weapons. TryFire refuses new ones at 32, and
        ''' CapturePresentation draws each as a short streak.
        ''' </summary>
        Private ReadOnly _projectiles As New List(Of WeaponProjectile)

        ''' <summary>
        ''' Construction order matters. Health and the primary weapon must exist before
        ''' InitializeWeapons, and the effects component before CombatPresentation. Enemies and NPCs
        ''' are set up before physics, and scripts last, because they receive the animation system.
        ''' </summary>
        Public Sub New(runtime As EngineRuntime, map As GridMap, player As GridPlayerController,
                       Optional scripts As IReadOnlyDictionary(Of String, String) = Nothing,
                       Optional visuals As EntityVisualResources = Nothing)
            _runtime = runtime
            _map = map
            _player = player
            Dim worldState = runtime.Worlds.ActiveWorld
            _world = If(worldState IsNot Nothing, worldState.World, New ECS.World())
            ' A scene entity named "Player Spawn" (case-insensitive) lends its id to the player.
            ' Otherwise a new entity is created in the world.
            Dim spawn = worldState?.Scene?.Entities.FirstOrDefault(
                Function(item) String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase))
            _playerEntity = If(spawn Is Nothing, _world.CreateEntity(), New Entity(spawn.Id))
            If Not _world.TryGetComponent(Of HealthComponent)(_playerEntity, _health) Then
                _health = New HealthComponent()
                _world.AddComponent(Of HealthComponent)(_playerEntity, _health)
            End If
            If Not _world.TryGetComponent(Of WeaponComponent)(_playerEntity, _primaryWeapon) Then
                _primaryWeapon = New WeaponComponent()
                _world.AddComponent(Of WeaponComponent)(_playerEntity, _primaryWeapon)
            End If
            _health.Validate()
            _primaryWeapon.Validate()
            InitializeWeapons()
            Dim effects As CombatEffectsComponent = Nothing
            If Not _world.TryGetComponent(Of CombatEffectsComponent)(_playerEntity, effects) Then
                effects = New CombatEffectsComponent()
                _world.AddComponent(Of CombatEffectsComponent)(_playerEntity, effects)
            End If
            _presentation = New CombatPresentation(effects)
            _effectSettings = effects
            If Not _world.TryGetComponent(Of ArmorComponent)(_playerEntity, _armor) Then
                _armor = New ArmorComponent()
                _world.AddComponent(Of ArmorComponent)(_playerEntity, _armor)
            End If
            _armor.Validate()
            If Not _world.TryGetComponent(Of ImpactDecalsComponent)(_playerEntity, _decals) Then
                _decals = New ImpactDecalsComponent()
                _world.AddComponent(Of ImpactDecalsComponent)(_playerEntity, _decals)
            End If
            ' Decals are validated against the map's width and height.
            _decals.Validate(map.Width, map.Height)
            If Not _world.TryGetComponent(Of GameSoundsComponent)(_playerEntity, _sounds) Then
                ' A default sound component created here stays local to the session; it is not
                ' added to the world as the other defaults are.
                _sounds = New GameSoundsComponent()
            End If
            _sounds.Validate()
            _lastFootstepX = player.X
            _lastFootstepY = player.Y
            If Not _world.TryGetComponent(Of InventoryComponent)(_playerEntity, _inventory) Then
                _inventory = New InventoryComponent()
                _world.AddComponent(Of InventoryComponent)(_playerEntity, _inventory)
            End If
            _inventory.Validate()
            ' Every enemy is validated and given an initial cooldown. Only movable living enemies
            ' get awareness state and a pursuit controller.
            For Each enemy In _world.Query(Of EnemyComponent)()
                enemy.Component.Validate()
                _world.GetComponent(Of HealthComponent)(enemy.Entity).Validate()
                _enemyCooldowns(enemy.Entity.Id) = 1.5F
                If enemy.Component.CanMove AndAlso
                   _world.GetComponent(Of HealthComponent)(enemy.Entity).Current > 0F Then
                    Dim transform = _world.GetComponent(Of TransformComponent)(enemy.Entity)
                    ' The key uses the same sizing as Body. Radius 0.4 with |Sx| 2 and |Sz| 1
                    ' gives 0.8, and height 1.8 with |Sy| 1 gives 1.8. Navigation is built once
                    ' for that size.
                    Dim key = (enemy.Component.Radius * Math.Max(Math.Abs(transform.Sx), Math.Abs(transform.Sz)),
                               enemy.Component.Height * Math.Abs(transform.Sy))
                    If Not _navigation.ContainsKey(key) Then
                        _navigation(key) = New GridNavigation(map, key.Item1, key.Item2)
                    End If
                    Dim awareness As EnemyAwarenessComponent = Nothing
                    If Not _world.TryGetComponent(Of EnemyAwarenessComponent)(enemy.Entity, awareness) Then
                        awareness = New EnemyAwarenessComponent()
                        _world.AddComponent(Of EnemyAwarenessComponent)(enemy.Entity, awareness)
                    End If
                    awareness.Validate()
                    _pursuit(enemy.Entity.Id) = New EnemyPursuit(map, enemy.Component, transform, awareness,
                                                                 _navigation(key))
                End If
            Next
            InitializeNpcs(map)
            ' Methods called before this line see _physics as Nothing, which is why
            ' RefreshObstacles, SolidHit and the advance methods check for it.
            _physics = New PhysicsSession(_world, map, player, _playerEntity.Id)
            _triggers = New TriggerSystem(_world, _physics)
            _visualResources = visuals
            _animations = New EntityAnimationSystem(_world, visuals)
            _scripts = New Scripting.ScriptRuntime(_world, If(worldState?.Scene, New Scene.Scene("Game")), scripts, player,
                                                   _playerEntity.Id, map, _animations)
            ' Scripts run only while the game is not paused, the player is alive and no exit has
            ' been activated.
            _scripts.CanRun = Function() Not _runtime.IsPaused AndAlso Not IsDead AndAlso Not IsComplete
            AddHandler _scripts.Diagnostic, Sub(message) SetFeedback(message)
            AddHandler _scripts.ChangesCommitted, AddressOf OnScriptChanges
            ' Gives the player controller its first set of blocking bodies, now that physics
            ' bounds exist.
            RefreshObstacles()
        End Sub

        ''' <summary>
        ''' Builds one frame of combat visuals. After the level is complete it returns the empty
        ''' frame.
        ''' </summary>
        Public Function CapturePresentation() As CombatPresentationFrame
            If IsComplete Then
                Return CombatPresentationFrame.Empty
            End If
            Dim frame = _presentation.Capture(IsDead)
            ' Keeps the total at 64 by trimming world effects first. With 10 projectiles in
            ' flight, up to 54 effects are kept and 10 streaks are added. Each streak runs from
            ' 0.18 behind the projectile to its position.
            Dim projectiles = frame.WorldEffects.Take(64 - _projectiles.Count).Concat(_projectiles.Select(
                Function(shot) New CombatEffectVisual(CombatEffectKind.Projectile, shot.Position - shot.Direction * 0.18F, shot.Position, 1F, 0.04F)))
            ' When dead, the untrimmed effects are used and projectile streaks are dropped. Decals
            ' are included only while effects are enabled and the limit is positive.
            Return New CombatPresentationFrame(If(IsDead, frame.WorldEffects, projectiles), frame.MuzzleFlash,
                                               frame.HitMarker, frame.KillMarker, frame.DamageOpacity,
                                               CaptureWeaponAnimation(),
                                               If(_effectSettings.Enabled AndAlso _effectSettings.DecalLimit > 0,
                                                  _decals.Decals.ToArray(), Array.Empty(Of ImpactDecal)()))
        End Function

        ''' <summary>
        ''' The ammunition properties read the currently selected weapon, while CaptureAmmunition
        ''' and RestoreAmmunition work on the primary weapon.
        ''' </summary>
        Public ReadOnly Property MagazineAmmo As Integer
            Get
                Return _weapon.MagazineAmmo
            End Get
        End Property

        Public ReadOnly Property MagazineCapacity As Integer
            Get
                Return _weapon.MagazineCapacity
            End Get
        End Property

        Public ReadOnly Property ReserveAmmo As Integer
            Get
                Return _weapon.ReserveAmmo
            End Get
        End Property

        Public ReadOnly Property MaximumReserveAmmo As Integer
            Get
                Return _weapon.MaximumReserveAmmo
            End Get
        End Property

        ''' <summary>
        ''' Reports false once the player is dead or the level is complete, even if _reloadRemaining
        ''' is still positive.
        ''' </summary>
        Public ReadOnly Property IsReloading As Boolean
            Get
                Return _reloadRemaining > 0F AndAlso Not IsDead AndAlso Not IsComplete
            End Get
        End Property

        Public ReadOnly Property ReloadRemaining As Single
            Get
                Return If(IsReloading, _reloadRemaining, 0F)
            End Get
        End Property

        Public Function CaptureAmmunition() As WeaponAmmunition
            Return New WeaponAmmunition(_primaryWeapon.MagazineAmmo, _primaryWeapon.ReserveAmmo)
        End Function

        ''' <summary>
        ''' Clamps the magazine to capacity and moves the overflow into reserve, capped at its
        ''' maximum. Saved 15/50 with capacity 12 and maximum reserve 60 gives magazine 12 and
        ''' reserve min(60, 50 + 15 − 12) = 53. Any reload is cancelled, and the selected weapon
        ''' replays its equip animation.
        ''' </summary>
        Public Sub RestoreAmmunition(ammunition As WeaponAmmunition)
            _primaryWeapon.MagazineAmmo = Math.Min(ammunition.Magazine, _primaryWeapon.MagazineCapacity)
            _primaryWeapon.ReserveAmmo = Math.Min(_primaryWeapon.MaximumReserveAmmo,
                                                   ammunition.Reserve + ammunition.Magazine - _primaryWeapon.MagazineAmmo)
            _reloadRemaining = 0F
            EquipWeaponAnimation()
        End Sub

        ''' <summary>
        ''' Only starts the timer; the rounds are moved when Advance counts _reloadRemaining down to
        ''' zero. Melee weapons and full magazines are refused, and so is an empty reserve, with
        ''' feedback for the last two.
        ''' </summary>
        Public Function TryReload() As Boolean
            If _runtime.IsPaused OrElse IsDead OrElse IsComplete OrElse IsReloading OrElse _weapon.AttackKind = WeaponAttackKind.Melee Then
                Return False
            End If
            If MagazineAmmo = MagazineCapacity Then
                SetFeedback("Magazine is full.")
                Return False
            End If
            If ReserveAmmo = 0 Then
                SetFeedback("No reserve ammunition. Find an ammo pickup.")
                Return False
            End If
            _reloadRemaining = _weapon.ReloadDuration
            _weaponAnimation.Play("reload")
            EmitSound(GameSoundCue.ReloadStart)
            SetFeedback("Reloading…")
            Return True
        End Function

        ''' <summary>
        ''' Raises StateChanged only when the text actually changes. Code that assigns _lastMessage
        ''' directly does not raise the event through here.
        ''' </summary>
        Private Sub SetFeedback(message As String)
            If _lastMessage = message Then
                Return
            End If
            _lastMessage = message
            RaiseEvent StateChanged()
        End Sub

        Public ReadOnly Property Keys As String()
            Get
                Return _inventory.Keys.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Each value left as Nothing keeps its current state. Negative or non-finite armor and
        ''' health throw; valid values are clamped to their maximums. Blank keys throw, existing
        ''' keys are not duplicated, and no key is ever removed.
        ''' </summary>
        Public Sub RestorePlayerState(health As Single?, keys As IEnumerable(Of String), Optional armor As Single? = Nothing)
            If armor.HasValue Then
                If Not Single.IsFinite(armor.Value) OrElse armor.Value < 0F Then
                    Throw New ArgumentException("Invalid carried armor.")
                End If
                _armor.Current = Math.Min(armor.Value, _armor.Maximum)
            End If
            If health.HasValue Then
                If Not Single.IsFinite(health.Value) OrElse health.Value < 0F Then
                    Throw New ArgumentException("Invalid carried health.")
                End If
                _health.Current = Math.Min(health.Value, _health.Maximum)
            End If
            If keys IsNot Nothing Then
                For Each key In keys
                    If String.IsNullOrWhiteSpace(key) Then
                        Throw New ArgumentException("Invalid carried key.")
                    End If
                    If Not _inventory.HasKey(key) Then
                        _inventory.Keys.Add(key)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Evaluated on every read by querying exits, so it turns true the moment any exit is
        ''' activated.
        ''' </summary>
        Public ReadOnly Property IsComplete As Boolean
            Get
                Return _world.Query(Of ExitComponent)().Any(Function(pair) pair.Component.Activated)
            End Get
        End Property

        Public ReadOnly Property ExitDestination As String
            Get
                ' Takes the destination of the first activated exit. The null-conditional yields
                ' Nothing when none is activated.
                Return _world.Query(Of ExitComponent)().FirstOrDefault(Function(pair) pair.Component.Activated).Component?.DestinationLevelId
            End Get
        End Property

        Public ReadOnly Property DoorsOpen As Integer
            Get
                Return _world.Query(Of DoorComponent)().Count(Function(pair) pair.Component.IsOpen)
            End Get
        End Property

        Public ReadOnly Property Health As Single
            Get
                Return _health.Current
            End Get
        End Property

        Public Function ReverbAt(listener As Vector3) As ReverbZoneComponent
            Return ReverbZoneComponent.Resolve(_world, listener)
        End Function

        Public ReadOnly Property MaximumHealth As Single
            Get
                Return _health.Maximum
            End Get
        End Property

        Public ReadOnly Property Armor As Single
            Get
                Return _armor.Current
            End Get
        End Property

        Public ReadOnly Property MaximumArmor As Single
            Get
                Return _armor.Maximum
            End Get
        End Property

        ''' <summary>
        ''' Zero or negative health counts as dead, and most public actions and Advance check this
        ''' first.
        ''' </summary>
        Public ReadOnly Property IsDead As Boolean
            Get
                Return Health <= 0F
            End Get
        End Property

        Public ReadOnly Property DamageFeedback As Boolean
            Get
                Return _damageFlash > 0F
            End Get
        End Property

        Public ReadOnly Property ShotsFired As Integer
            Get
                Return _shotsFired
            End Get
        End Property

        Public ReadOnly Property LastHitEntity As UInteger
            Get
                Return _lastHit
            End Get
        End Property

        Public ReadOnly Property VisualRevision As Integer
            Get
                Return _visualRevision
            End Get
        End Property

        Public ReadOnly Property LastMessage As String
            Get
                Return _lastMessage
            End Get
        End Property

        Public ReadOnly Property EnemiesAlive As Integer
            Get
                Return _world.Query(Of EnemyComponent)().Count(
                    Function(pair) _world.GetComponent(Of HealthComponent)(pair.Entity).Current > 0F)
            End Get
        End Property

        ''' <summary>
        ''' Builds an enemy's collision body with feet 0.5 above Pz. Radius is multiplied by the
        ''' larger of |Sx| and |Sz|, and height by |Sy|; the constructor's navigation key uses the
        ''' same numbers.
        ''' </summary>
        Private Function Body(entity As Entity, enemy As EnemyComponent) As ActorBody
            Dim transform = _world.GetComponent(Of TransformComponent)(entity)
            Return New ActorBody With {
                .X = transform.Px, .Y = transform.Py, .Feet = transform.Pz + 0.5F,
                .Radius = enemy.Radius * Math.Max(Math.Abs(transform.Sx), Math.Abs(transform.Sz)),
                .Height = enemy.Height * Math.Abs(transform.Sy)
            }
        End Function

        ''' <summary>
        ''' The list named enemies collects every blocker: living enemies, living NPCs, closed doors
        ''' and, once it exists, physics bounds. The whole set then replaces the player controller's
        ''' obstacles.
        ''' </summary>
        Private Sub RefreshObstacles()
            Dim enemies = _world.Query(Of EnemyComponent)().Where(
                Function(pair) _world.GetComponent(Of HealthComponent)(pair.Entity).Current > 0F).Select(
                Function(pair) Body(pair.Entity, pair.Component)).ToList()
            enemies.AddRange(NpcBodies())
            enemies.AddRange(_world.Query(Of DoorComponent)().Where(Function(pair) Not pair.Component.IsOpen).Select(Function(pair) DoorBody(pair.Entity, pair.Component)))
            If _physics IsNot Nothing Then
                enemies.AddRange(_physics.Bounds())
            End If
            _player.SetActorObstacles(enemies)
        End Sub

        ''' <summary>
        ''' Builds a box from Width and Depth rather than a radius. When Ry rounded to an integer is
        ''' not a multiple of 180, the two swap. Ry 90 swaps them, Ry 180 keeps them, and Ry 45
        ''' rounds to 45 and also swaps.
        ''' </summary>
        Private Function DoorBody(entity As Entity, door As DoorComponent) As ActorBody
            Dim transform = _world.GetComponent(Of TransformComponent)(entity)
            Dim horizontal = CInt(transform.Ry) Mod 180 <> 0
            Return New ActorBody With {
                .X = transform.Px, .Y = transform.Py, .Feet = transform.Pz + 0.5F,
                .Width = If(horizontal, door.Depth * transform.Sz, door.Width * transform.Sx),
                .Depth = If(horizontal, door.Width * transform.Sx, door.Depth * transform.Sz),
                .Height = door.Height * transform.Sy
            }
        End Function

        ''' <summary>
        ''' Returns the nearest distance among terrain, closed doors other than ignoreDoor, and
        ''' physics bounds. surface is set when terrain reports a hit, or when a door or bound is
        ''' nearer. Callers treat a result at or beyond distance − 0.025 as an open line.
        ''' </summary>
        Private Function SolidHit(origin As Vector3, direction As Vector3, distance As Single,
                                  Optional ignoreDoor As UInteger = 0UI,
                                  Optional ByRef surface As Boolean = False) As Single
            Dim terrain = CombatGeometry.TraceTerrain(_map, origin, direction, distance, surface)
            For Each door In _world.Query(Of DoorComponent)()
                If door.Component.IsOpen OrElse door.Entity.Id = ignoreDoor Then
                    Continue For
                End If
                Dim hit = CombatGeometry.BodyHit(origin, direction, DoorBody(door.Entity, door.Component), distance)
                If hit < terrain Then
                    terrain = hit
                    surface = True
                End If
            Next
            If _physics IsNot Nothing Then
                For Each shape In _physics.Bounds()
                    Dim hit = CombatGeometry.BodyHit(origin, direction, shape, distance)
                    If hit < terrain Then
                        terrain = hit
                        surface = True
                    End If
                Next
            End If
            Return terrain
        End Function

        ''' <summary>
        ''' A target closer than 0.001 is always visible. Otherwise the line must clear solids and
        ''' every living enemy except the looker. A hit within 0.025 of the target does not count as
        ''' a block.
        ''' </summary>
        Private Function EnemyHasSight(entity As Entity, origin As Vector3, target As Vector3,
                                       distance As Single) As Boolean
            If distance < 0.001F Then
                Return True
            End If
            Dim direction = Vector3.Normalize(target - origin)
            If SolidHit(origin, direction, distance) < distance - 0.025F Then
                Return False
            End If
            For Each enemy In _world.Query(Of EnemyComponent)()
                If enemy.Entity.Id <> entity.Id AndAlso
                   Not (_world.GetComponent(Of HealthComponent)(enemy.Entity).Current <= 0F) AndAlso
                   CombatGeometry.BodyHit(origin, direction, Body(enemy.Entity, enemy.Component), distance) <
                   distance - 0.025F Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Requires the trigger's Pz + 0.5 to lie within 0.3 of the player's feet. Both points are
        ''' then raised 0.3 and compared: with radius 1, a distance of 1.15 passes and 1.25 fails.
        ''' Finally the segment must be clear of solids, except the door given as ignoreDoor.
        ''' </summary>
        Private Function NearTrigger(entity As Entity, radius As Single, Optional ignoreDoor As UInteger = 0UI) As Boolean
            Dim transform = _world.GetComponent(Of TransformComponent)(entity)
            Dim centerHeight = transform.Pz + 0.5F
            If Math.Abs(centerHeight - _player.FeetHeight) > 0.3F Then
                Return False
            End If
            Dim origin = New Vector3(_player.X, _player.FeetHeight + 0.3F, _player.Y)
            Dim center = New Vector3(transform.Px, centerHeight + 0.3F, transform.Py)
            Dim distance = Vector3.Distance(origin, center)
            If distance > radius + 0.2F Then
                Return False
            End If
            Return distance < 0.001F OrElse
                   SolidHit(origin, Vector3.Normalize(center - origin), distance, ignoreDoor) >=
                   distance - 0.025F
        End Function

        ''' <summary>
        ''' Handles pickups, proximity doors and exits in that order, each sorted by entity id where
        ''' shown. The method returns as soon as one exit activates.
        ''' </summary>
        Private Sub AdvanceInteractions()
            For Each item In _world.Query(Of PickupComponent)().OrderBy(Function(determined) determined.Entity.Id)
                Dim pickup = item.Component
                If pickup.Collected OrElse Not NearTrigger(item.Entity, pickup.Radius) Then
                    Continue For
                End If

                If pickup.Kind = PickupKind.Health Then
                    ' A health pickup is left in place at full health. At 80 of 100 with Amount
                    ' 30, health becomes 100 and the message reports 20.
                    If _health.Current >= _health.Maximum Then
                        Continue For
                    End If
                    Dim before = _health.Current
                    _health.Current = Math.Min(_health.Maximum, _health.Current + pickup.Amount)
                    _lastMessage = $"Health restored by {_health.Current - before:0}."
                    EmitSound(GameSoundCue.Pickup)
                ElseIf pickup.Kind = PickupKind.Armor Then
                    If _armor.Current >= _armor.Maximum Then
                        Continue For
                    End If
                    ' Takes only what fits. At 90 of 100 armor, a 25-point pickup gives 10 and
                    ' keeps Amount 15, and stays uncollected so it can be picked up again later.
                    Dim restored = Math.Min(pickup.Amount, _armor.Maximum - _armor.Current)
                    _armor.Current += restored
                    EmitSound(GameSoundCue.Pickup)
                    _lastMessage = $"Armor +{restored:0} ({_armor.Current:0}/{_armor.Maximum:0})."
                    Dim remaining = pickup.Amount - restored
                    If remaining > 0.0001F Then
                        pickup.Amount = remaining
                        RaiseEvent StateChanged()
                        Continue For
                    End If
                ElseIf pickup.Kind = PickupKind.Ammo Then
                    ' An empty WeaponId targets the selected weapon. Unowned, melee or full
                    ' weapons leave the pickup untouched.
                    Dim weapon = If(pickup.WeaponId = "", _weapon,
                                    _weapons.FirstOrDefault(Function(candidate) candidate.Id = pickup.WeaponId))
                    If weapon Is Nothing OrElse Not weapon.Owned OrElse weapon.AttackKind = WeaponAttackKind.Melee OrElse
                       weapon.ReserveAmmo >= weapon.MaximumReserveAmmo Then
                        Continue For
                    End If
                    ' CInt rounds Amount to whole rounds before splitting it between the reserve
                    ' and the leftover left on the pickup.
                    Dim restored = Math.Min(CInt(pickup.Amount),
                                            weapon.MaximumReserveAmmo - weapon.ReserveAmmo)
                    weapon.ReserveAmmo += restored
                    EmitSound(GameSoundCue.Pickup)
                    _lastMessage = $"Collected {restored} rounds."
                    Dim remaining = CInt(pickup.Amount) - restored
                    If remaining > 0 Then
                        pickup.Amount = remaining
                        RaiseEvent StateChanged()
                        Continue For
                    End If
                ElseIf pickup.Kind = PickupKind.Weapon Then
                    ' Single requires exactly one weapon with the pickup's id and throws
                    ' otherwise.
                    Dim weapon = _weapons.Single(Function(candidate) candidate.Id = pickup.WeaponId)
                    ' An owned weapon treats the pickup as ammunition. A partial take leaves the
                    ' remainder on the pickup, while a full take falls through to the "Picked up"
                    ' message and marks it collected. An unowned weapon becomes owned and
                    ' selected, and any reload is cancelled.
                    If weapon.Owned Then
                        If weapon.AttackKind = WeaponAttackKind.Melee OrElse
                           weapon.ReserveAmmo >= weapon.MaximumReserveAmmo Then
                            Continue For
                        End If
                        Dim restored = Math.Min(CInt(pickup.Amount),
                                                weapon.MaximumReserveAmmo - weapon.ReserveAmmo)
                        weapon.ReserveAmmo += restored
                        Dim remaining = CInt(pickup.Amount) - restored
                        If remaining > 0 Then
                            pickup.Amount = remaining
                            EmitSound(GameSoundCue.Pickup)
                            SetFeedback($"Collected {restored} rounds for {weapon.DisplayName}.")
                            Continue For
                        End If
                    Else
                        weapon.Owned = True
                        _loadout.SelectedWeaponId = weapon.Id
                        _reloadRemaining = 0F
                        EquipWeaponAnimation()
                    End If
                    _lastMessage = $"Picked up {weapon.DisplayName}."
                    EmitSound(GameSoundCue.Pickup)
                Else
                    ' Every other pickup kind is treated as a key.
                    If Not _inventory.HasKey(pickup.Key) Then
                        _inventory.Keys.Add(pickup.Key)
                    End If
                    _lastMessage = $"Collected the {pickup.Key} key."
                    EmitSound(GameSoundCue.Pickup)
                End If
                ' Reached only by pickups that were fully used. Every Continue For above leaves
                ' Collected false, so the pickup can be tried again on later frames.
                pickup.Collected = True
                _visualRevision += 1
                RaiseEvent StateChanged()
            Next

            ' Proximity doors pass their own id as ignoreDoor, so the closed door does not block
            ' the line to its own trigger point. A missing key only sets the message and does not
            ' raise StateChanged.
            For Each item In _world.Query(Of DoorComponent)().OrderBy(Function(determined) determined.Entity.Id)
                Dim door = item.Component
                If door.Activation = DoorActivation.Proximity AndAlso Not door.IsOpen AndAlso
                   NearTrigger(item.Entity, door.ActivationRadius, item.Entity.Id) Then
                    If Not _inventory.HasKey(door.RequiredKey) Then
                        _lastMessage = $"Door locked: find the {door.RequiredKey} key."
                    Else
                        door.IsOpen = True
                        _visualRevision += 1
                        _obstacleRevision += 1
                        RefreshObstacles()
                        _lastMessage = "Door opened."
                        EmitSound(GameSoundCue.DoorOpen, DoorCenter(item.Entity))
                        RaiseEvent StateChanged()
                    End If
                End If
            Next

            For Each item In _world.Query(Of ExitComponent)()
                Dim [exit] = item.Component
                If [exit].Activated OrElse Not NearTrigger(item.Entity, [exit].Radius) Then
                    Continue For
                End If
                ' The exit stays locked while its key is missing or, when required, enemies
                ' remain. Both reasons can be joined, as in "Exit locked: find the red key and
                ' defeat 2 remaining guards."
                If Not _inventory.HasKey([exit].RequiredKey) OrElse ([exit].RequireEnemiesDefeated AndAlso EnemiesAlive > 0) Then
                    Dim reasons As New List(Of String)
                    If Not _inventory.HasKey([exit].RequiredKey) Then
                        reasons.Add($"find the {[exit].RequiredKey} key")
                    End If
                    If [exit].RequireEnemiesDefeated AndAlso EnemiesAlive > 0 Then
                        reasons.Add($"defeat {EnemiesAlive} remaining " & If(EnemiesAlive = 1, "guard", "guards"))
                    End If
                    _lastMessage = "Exit locked: " & String.Join(" and ", reasons) & "."
                    Continue For
                End If
                [exit].Activated = True
                _lastMessage = "Level complete."
                EmitSound(GameSoundCue.LevelComplete)
                RaiseEvent StateChanged()
                ' Stops after the first exit activates, so later exits in the same frame are not
                ' evaluated.
                Return
            Next
        End Sub

        ''' <summary>
        ''' The main frame step. It does nothing when disposed, paused, dead or complete, or when
        ''' elapsed is non-finite or not positive.
        ''' </summary>
        Public Sub Advance(elapsed As Single)
            If _disposed OrElse _runtime.IsPaused OrElse IsDead OrElse IsComplete OrElse Not Single.IsFinite(elapsed) OrElse elapsed <= 0F Then
                Return
            End If
            ' Measures ground movement since the previous frame. Every 0.9 units walked while
            ' grounded plays one footstep, and Mod keeps the remainder. For example, 0.85
            ' accumulated plus 0.2 moved gives 1.05, which plays a step and carries 0.15.
            Dim moved = CSng(Math.Sqrt((_player.X - _lastFootstepX) ^ 2 + (_player.Y - _lastFootstepY) ^ 2))
            _lastFootstepX = _player.X
            _lastFootstepY = _player.Y
            If _player.IsGrounded Then
                _footstepDistance += moved
            Else
                _footstepDistance = 0F
            End If
            If _footstepDistance >= 0.9F Then
                _footstepDistance = _footstepDistance Mod 0.9F
                EmitSound(GameSoundCue.Footstep)
            End If
            ' Physics uses the raw elapsed time. When it reports a change, both revisions rise and
            ' blockers are rebuilt.
            If _physics IsNot Nothing AndAlso _physics.Advance(elapsed) Then
                _visualRevision += 1
                _obstacleRevision += 1
                RefreshObstacles()
                RaiseEvent StateChanged()
            End If
            ' Recorded again after the physics step, so the next frame measures movement from the
            ' post-physics position.
            _lastFootstepX = _player.X
            _lastFootstepY = _player.Y
            Dim feet = _player.FeetHeight
            ' Falling more than 6 units below the lowest map layer's Z kills the player
            ' immediately and skips the rest of the frame.
            If feet < _map.Layers.Min(Function(layer) layer.Z) - 6 Then
                _health.Current = 0F
                _lastMessage = "You fell. Restore a checkpoint or restart the level."
                EmitSound(GameSoundCue.PlayerDeath)
                RaiseEvent StateChanged()
                Return
            End If
            AdvanceInteractions()
            If IsComplete Then
                Return
            End If
            ' Everything below uses elapsed capped at 0.1 seconds, so one long frame cannot move
            ' timers, projectiles or AI more than 0.1 seconds. Footsteps and physics above use the
            ' raw value.
            Dim time = Math.Min(elapsed, 0.1F)
            _presentation.Advance(time)
            ' The weapon view counts as walking when the player moved more than 0.001 this frame
            ' while grounded.
            _weaponAnimation.Advance(time, moved > 0.001F AndAlso _player.IsGrounded)
            _shotCooldown = Math.Max(0F, _shotCooldown - time)
            _emptySoundCooldown = Math.Max(0F, _emptySoundCooldown - time)
            If IsReloading Then
                _reloadRemaining = Math.Max(0F, _reloadRemaining - time)
                If _reloadRemaining = 0F Then
                    ' Moves only what fits and what the reserve holds. Capacity 12, magazine 3 and
                    ' reserve 5 load 5 rounds, leaving 8 in the magazine and 0 in reserve.
                    Dim loaded = Math.Min(MagazineCapacity - MagazineAmmo, ReserveAmmo)
                    _weapon.MagazineAmmo += loaded
                    _weapon.ReserveAmmo -= loaded
                    EmitSound(GameSoundCue.ReloadComplete)
                    SetFeedback("Reload complete.")
                End If
            End If
            _damageFlash = Math.Max(0F, _damageFlash - time)
            AdvanceProjectiles(time)
            AdvanceEnemies(time)
            AdvanceNpcs(time)
            Dim camera = _player.CreateCamera()
            Dim target = New Vector3(camera.X, camera.Z, camera.Y)
            ' Every living enemy can fire, including stationary ones without pursuit. Each needs
            ' an expired cooldown, range, and a clear line from its mid-body to the camera.
            For Each item In _world.Query(Of EnemyComponent)().OrderBy(Function(determined) determined.Entity.Id)
                If _world.GetComponent(Of HealthComponent)(item.Entity).Current <= 0F Then
                    Continue For
                End If
                _enemyCooldowns(item.Entity.Id) = Math.Max(0F, _enemyCooldowns(item.Entity.Id) - time)
                If _enemyCooldowns(item.Entity.Id) > 0F Then
                    Continue For
                End If
                Dim attacker = Body(item.Entity, item.Component)
                Dim source = New Vector3(attacker.X, attacker.Feet + attacker.Height * 0.5F, attacker.Y)
                Dim distance = Vector3.Distance(source, target)
                If distance > item.Component.AttackRange OrElse
                   distance < 0.001F OrElse
                   Not EnemyHasSight(item.Entity, source, target, distance) Then
                    Continue For
                End If
                Dim preArmor = _armor.Current
                ' Health drops by the amount _armor.Absorb returns for the enemy's damage, never
                ' below zero, and the attacker's cooldown restarts at its AttackInterval.
                _health.Current = Math.Max(0F, _health.Current - _armor.Absorb(item.Component.Damage))
                _enemyCooldowns(item.Entity.Id) = item.Component.AttackInterval
                _damageFlash = 0.3F
                Dim aimDirection = Vector3.Normalize(target - source)
                ' The tracer ends short of the camera by half the distance, capped at 0.5. At a
                ' distance of 0.6 it stops 0.3 before the camera.
                _presentation.EnemyShot(source, target - aimDirection * Math.Min(0.5F, distance * 0.5F))
                EmitSound(GameSoundCue.EnemyFire, source)
                _animations.Notify(item.Entity, "attack")
                EmitSound(If(IsDead, GameSoundCue.PlayerDeath, GameSoundCue.PlayerHurt))
                _lastMessage = If(IsDead, "You died. Restart to try again.",
                    $"Enemy hit you for {item.Component.Damage:0}" &
                    If(preArmor > _armor.Current, $" (armor absorbed {preArmor - _armor.Current:0}).", "."))
                RaiseEvent StateChanged()
                ' Stops after a fatal hit, so the remaining enemies do not act on a dead player
                ' this frame.
                If IsDead Then
                    Exit For
                End If
            Next
            ' Triggers and scripts run after combat, then animations, then checkpoints.
            ' AdvanceTriggers and AdvanceCheckpoints both re-check death and completion.
            AdvanceTriggers(time)
            If _animations.Advance(time) Then
                _visualRevision += 1
                RaiseEvent StateChanged()
            End If
            AdvanceCheckpoints()
        End Sub

        ''' <summary>
        ''' Steps each living enemy that has a pursuit controller, using its mid-body as the eye and
        ''' DetectionRange without the extra unit NPCs get.
        ''' </summary>
        Private Sub AdvanceEnemies(delta As Single)
            Dim camera = _player.CreateCamera()
            Dim target = New Vector3(camera.X, camera.Z, camera.Y)
            Dim changed As Boolean
            For Each item In _world.Query(Of EnemyComponent)().OrderBy(Function(determined) determined.Entity.Id)
                Dim pursuit As EnemyPursuit = Nothing
                If _world.GetComponent(Of HealthComponent)(item.Entity).Current <= 0F OrElse
                   Not _pursuit.TryGetValue(item.Entity.Id, pursuit) Then
                    Continue For
                End If
                Dim self = Body(item.Entity, item.Component)
                Dim eye = New Vector3(self.X, self.Feet + self.Height * 0.5F, self.Y)
                Dim distance = Vector3.Distance(eye, target)
                Dim detected = distance <= item.Component.DetectionRange AndAlso
                               EnemyHasSight(item.Entity, eye, target, distance)
                Dim obstacles = _world.Query(Of DoorComponent)().Where(Function(determined) Not determined.Component.IsOpen).Select(Function(determined) DoorBody(determined.Entity, determined.Component)).ToList()
                If _physics IsNot Nothing Then
                    obstacles.AddRange(_physics.Bounds())
                End If
                ' proposedObstacles holds only closed doors and physics bounds. committedObstacles
                ' adds the other living enemies and all living NPCs, and the full array adds the
                ' player body on top. Each set is handed to EnemyPursuit.Advance together with
                ' _obstacleRevision.
                Dim proposedObstacles = obstacles.ToArray()
                obstacles.AddRange(_world.Query(Of EnemyComponent)().Where(
                                       Function(enemy) enemy.Entity.Id <> item.Entity.Id AndAlso
                                           _world.GetComponent(Of HealthComponent)(enemy.Entity).Current > 0F).Select(
                                               Function(enemy) Body(enemy.Entity, enemy.Component)))
                obstacles.AddRange(NpcBodies())
                Dim committedObstacles = obstacles.ToArray()
                obstacles.Add(New ActorBody With {.X = _player.X, .Y = _player.Y, .Feet = _player.FeetHeight, .Height = 1.5F, .Radius = 0.2F})
                If pursuit.Advance(delta, _player, detected, obstacles.ToArray(), committedObstacles, _obstacleRevision,
                                   proposedObstacles) Then
                    changed = True
                End If
            Next
            ' Blockers are rebuilt once after all enemies moved, and only if at least one pursuit
            ' reported a change.
            If changed Then
                _visualRevision += 1
                RefreshObstacles()
                RaiseEvent StateChanged()
            End If
        End Sub

        ''' <summary>
        ''' True when an activated checkpoint with exactly this label is within trigger reach of the
        ''' player.
        ''' </summary>
        Friend Function IsAtCheckpoint(label As String) As Boolean
            Return _world.Query(Of CheckpointComponent)().Any(
                Function(pair) pair.Component.Activated AndAlso
                               pair.Component.Label = label AndAlso
                               NearTrigger(pair.Entity, pair.Component.Radius))
        End Function

        ''' <summary>
        ''' Activates at most one checkpoint per frame, the lowest id in reach. The player must be
        ''' grounded, so jumping through a checkpoint does not save.
        ''' </summary>
        Private Sub AdvanceCheckpoints()
            If IsDead OrElse IsComplete OrElse Not _player.IsGrounded Then
                Return
            End If
            For Each item In _world.Query(Of CheckpointComponent)().OrderBy(Function(determined) determined.Entity.Id)
                If Not item.Component.Activated AndAlso NearTrigger(item.Entity, item.Component.Radius) Then
                    item.Component.Activated = True
                    _lastMessage = $"Checkpoint saved: {item.Component.Label}."
                    EmitSound(GameSoundCue.Checkpoint)
                    RaiseEvent CheckpointReached(item.Component.Label)
                    RaiseEvent StateChanged()
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Safe to call twice. Afterwards Advance, TryFire, TrySelectWeapon and script handling
        ''' return early, while ReloadScript and ExecuteConsole throw ObjectDisposedException.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If
            _disposed = True
            _scripts?.Dispose()
            _physics?.Dispose()
        End Sub

        Public Function GetActorVisuals() As ActorVisual()
            Return SceneActorVisuals.Build(_world, _playerEntity.Id, _visualResources)
        End Function

        ''' <summary>
        ''' Scripts advance first, so their door requests are visible to the door loop below.
        ''' Trigger-driven doors open when either the trigger system or a script wants them open.
        ''' </summary>
        Private Sub AdvanceTriggers(delta As Single)
            If IsDead OrElse IsComplete Then
                Return
            End If

            _scripts.Advance(delta)

            Dim changed = _triggers.Advance()
            For Each item In _world.Query(Of DoorComponent)().OrderBy(Function(determined) determined.Entity.Id)
                Dim door = item.Component
                If door.Activation <> DoorActivation.Trigger Then
                    Continue For
                End If
                Dim open = _triggers.WantsDoorOpen(item.Entity.Id) OrElse _scripts.WantsDoorOpen(item.Entity.Id)
                ' A door that should close stays open while its doorway is occupied, and the check
                ' repeats every frame until the doorway is clear.
                If open = door.IsOpen OrElse (Not open AndAlso _triggers.DoorwayOccupied(DoorBody(item.Entity, door))) Then
                    Continue For
                End If
                door.IsOpen = open
                changed = True
                _obstacleRevision += 1
                _lastMessage = If(open, "Trigger opened a door.", "Trigger released; door closed.")
                If open Then
                    EmitSound(GameSoundCue.DoorOpen, DoorCenter(item.Entity))
                End If
            Next
            ' Door changes resynchronize physics actors before blockers are rebuilt, so the player
            ' and physics agree on which doors block.
            If changed Then
                _visualRevision += 1
                _physics.SynchronizeActors()
                RefreshObstacles()
                RaiseEvent StateChanged()
            End If
        End Sub

        ''' <summary>
        ''' Each call replaces the animation player, resetting any fire or reload animation, and
        ''' starts the equip clip for the selected weapon.
        ''' </summary>
        Private Sub EquipWeaponAnimation()
            _weaponAnimation = New WeaponAnimationPlayer(_weapon.View, _weapon.ReloadDuration)
            _weaponAnimation.Play("equip")
        End Sub

        ''' <summary>
        ''' Returns Nothing when dead or complete. Without visual resources, or without a sheet for
        ''' the texture, the columns and rows stay zero.
        ''' </summary>
        Private Function CaptureWeaponAnimation() As WeaponAnimationFrame
            If IsDead OrElse IsComplete Then
                Return Nothing
            End If
            Dim sheet As (Columns As Integer, Rows As Integer) = Nothing
            If _visualResources IsNot Nothing Then
                _visualResources.WeaponSheets.TryGetValue(_weapon.View.TexturePath, sheet)
            End If
            Return _weaponAnimation.Capture(sheet.Columns, sheet.Rows)
        End Function

        ''' <summary>
        ''' Single requires exactly one weapon whose id equals SelectedWeaponId, and throws
        ''' otherwise.
        ''' </summary>
        Private ReadOnly Property _weapon As WeaponComponent
            Get
                Return _weapons.Single(Function(item) item.Id = _loadout.SelectedWeaponId)
            End Get
        End Property

        Public ReadOnly Property WeaponId As String
            Get
                Return _weapon.Id
            End Get
        End Property

        Public ReadOnly Property WeaponName As String
            Get
                Return _weapon.DisplayName
            End Get
        End Property

        Public ReadOnly Property AttackKind As WeaponAttackKind
            Get
                Return _weapon.AttackKind
            End Get
        End Property

        Public ReadOnly Property ActiveProjectileCount As Integer
            Get
                Return _projectiles.Count
            End Get
        End Property

        Public ReadOnly Property OwnedWeaponIds As String()
            Get
                Return _weapons.Where(Function(item) item.Owned).Select(Function(item) item.Id).ToArray()
            End Get
        End Property

        Public ReadOnly Property PrimaryMagazineCapacity As Integer
            Get
                Return _primaryWeapon.MagazineCapacity
            End Get
        End Property

        Public ReadOnly Property PrimaryMaximumReserveAmmo As Integer
            Get
                Return _primaryWeapon.MaximumReserveAmmo
            End Get
        End Property

        ''' <summary>
        ''' A loadout created here is not added to the world, so CaptureWeaponInventory returns
        ''' Nothing for such a player. The weapon list comes from the loadout combined with the
        ''' primary weapon.
        ''' </summary>
        Private Sub InitializeWeapons()
            If Not _world.TryGetComponent(Of WeaponLoadoutComponent)(_playerEntity, _loadout) Then
                _loadout = New WeaponLoadoutComponent With {.SelectedWeaponId = _primaryWeapon.Id}
            End If
            _loadout.Validate(_primaryWeapon)
            _weapons = _loadout.AllWeapons(_primaryWeapon)
            EquipWeaponAnimation()
        End Sub

        ''' <summary>
        ''' Refuses the current weapon, unowned or unknown ids, and any call while disposed, paused,
        ''' dead or complete. A switch cancels the reload and enforces at least 0.15 seconds before
        ''' the next shot.
        ''' </summary>
        Public Function TrySelectWeapon(id As String) As Boolean
            If _disposed OrElse _runtime.IsPaused OrElse IsDead OrElse IsComplete OrElse id = WeaponId OrElse
               Not _weapons.Any(Function(item) item.Id = id AndAlso item.Owned) Then
                Return False
            End If
            _loadout.SelectedWeaponId = id
            _reloadRemaining = 0F
            EquipWeaponAnimation()
            _shotCooldown = Math.Max(_shotCooldown, 0.15F)
            SetFeedback($"Equipped {WeaponName}.")
            RaiseEvent StateChanged()
            Return True
        End Function

        Public Function CycleWeapon(direction As Integer) As Boolean
            Dim owned = OwnedWeaponIds
            Dim current = Array.IndexOf(owned, WeaponId)
            If owned.Length < 2 OrElse direction = 0 Then
                Return False
            End If
            ' Wraps through owned weapons in array order. With owned [a, b, c] and c selected,
            ' direction +1 gives (2 + 1 + 3) Mod 3 = 0, which is a. Any negative direction steps
            ' one back, and adding Length keeps the index non-negative.
            Return TrySelectWeapon(owned((current + Math.Sign(direction) + owned.Length) Mod owned.Length))
        End Function

        Public Function TrySelectWeaponSlot(slot As Integer) As Boolean
            ' Slots index every weapon, owned or not; an unowned slot is refused by
            ' TrySelectWeapon.
            If slot < 0 OrElse slot >= _weapons.Length Then
                Return False
            End If
            Return TrySelectWeapon(_weapons(slot).Id)
        End Function

        Public Function CaptureWeaponInventory() As WeaponInventorySnapshot
            If Not _world.HasComponent(Of WeaponLoadoutComponent)(_playerEntity) Then
                Return Nothing
            End If
            Dim state = New WeaponInventorySnapshot With {.SelectedWeaponId = WeaponId}
            state.Owned = _weapons.Where(Function(item) item.Owned).Select(Function(item) New WeaponAmmoState With {
                .Id = item.Id, .Magazine = item.MagazineAmmo, .Reserve = item.ReserveAmmo
            }).ToList()
            Return state
        End Function

        ''' <summary>
        ''' Throws for an unknown weapon, or for ammunition over capacity unless clampAmmo is set. A
        ''' melee weapon with any ammunition always throws. Without clamping, every weapon owned
        ''' right now must also appear in the snapshot.
        ''' </summary>
        Public Sub ValidateWeaponInventory(state As WeaponInventorySnapshot, Optional clampAmmo As Boolean = False)
            If state Is Nothing Then
                Return
            End If
            state.Validate()
            For Each saved In state.Owned
                Dim weapon = _weapons.FirstOrDefault(Function(item) item.Id = saved.Id)
                If weapon Is Nothing OrElse
                   (Not clampAmmo AndAlso (saved.Magazine > weapon.MagazineCapacity OrElse saved.Reserve > weapon.MaximumReserveAmmo)) OrElse
                   (weapon IsNot Nothing AndAlso weapon.AttackKind = WeaponAttackKind.Melee AndAlso (saved.Magazine <> 0 OrElse saved.Reserve <> 0)) Then
                    Throw New IO.InvalidDataException("Saved inventory contains an unknown weapon or invalid ammunition.")
                End If
            Next
            If Not clampAmmo AndAlso _weapons.Any(Function(weapon) weapon.Owned AndAlso
                   Not state.Owned.Any(Function(saved) saved.Id = weapon.Id)) Then
                Throw New IO.InvalidDataException("Saved inventory omits a starting weapon.")
            End If
        End Sub

        ''' <summary>
        ''' Validates first, so an invalid snapshot changes nothing. With clampAmmo, weapons absent
        ''' from the snapshot keep their current ownership and ammunition; without it, absence means
        ''' not owned. Ammunition is split as in RestoreAmmunition.
        ''' </summary>
        Public Sub RestoreWeaponInventory(state As WeaponInventorySnapshot, Optional clampAmmo As Boolean = False)
            If state Is Nothing Then
                Return
            End If
            ValidateWeaponInventory(state, clampAmmo)
            For Each weapon In _weapons
                Dim saved = state.Owned.FirstOrDefault(Function(item) item.Id = weapon.Id)
                If clampAmmo AndAlso saved Is Nothing Then
                    Continue For
                End If
                weapon.Owned = saved IsNot Nothing
                If saved IsNot Nothing Then
                    weapon.MagazineAmmo = Math.Min(saved.Magazine, weapon.MagazineCapacity)
                    weapon.ReserveAmmo = Math.Min(weapon.MaximumReserveAmmo,
                                                  saved.Reserve + saved.Magazine - weapon.MagazineAmmo)
                End If
            Next
            _loadout.SelectedWeaponId = state.SelectedWeaponId
            _reloadRemaining = 0F
            EquipWeaponAnimation()
        End Sub

        ''' <summary>
        ''' Fires the selected weapon once. Returns False without spending ammunition when disposed,
        ''' paused, dead, complete, cooling down or reloading.
        ''' </summary>
        Public Function TryFire() As Boolean
            If _disposed OrElse _runtime.IsPaused OrElse IsDead OrElse IsComplete OrElse _shotCooldown > 0F OrElse IsReloading Then
                Return False
            End If
            ' An empty magazine clicks at most once per 0.3 seconds, and the feedback says whether
            ' a reload would help.
            If AttackKind <> WeaponAttackKind.Melee AndAlso MagazineAmmo = 0 Then
                If _emptySoundCooldown <= 0F Then
                    _emptySoundCooldown = 0.3F
                    EmitSound(GameSoundCue.EmptyFire)
                End If
                SetFeedback(If(ReserveAmmo > 0, "Magazine empty. Reload to fire.", "Out of ammunition. Find an ammo pickup."))
                Return False
            End If
            If AttackKind = WeaponAttackKind.Projectile AndAlso _projectiles.Count >= 32 Then
                SetFeedback("Too many projectiles in flight.")
                Return False
            End If
            If AttackKind <> WeaponAttackKind.Melee Then
                _weapon.MagazineAmmo -= 1
            End If
            _shotCooldown = _weapon.ShotInterval
            _shotsFired += 1
            _lastHit = 0UI
            _weaponAnimation.Play("fire")
            EmitSound(GameSoundCue.Fire)
            Dim camera = _player.CreateCamera()
            Dim yaw = camera.Yaw * Math.PI / 180.0
            Dim pitch = camera.Pitch * Math.PI / 180.0
            Dim origin = New Vector3(camera.X, camera.Z, camera.Y)
            ' Converts yaw and pitch from degrees to a unit vector. Yaw 0 and pitch 0 give (0, 0,
            ' 1); yaw 90 gives (1, 0, 0); pitch 90 gives (0, 1, 0).
            Dim forward = New Vector3(CSng(Math.Sin(yaw) * Math.Cos(pitch)), CSng(Math.Sin(pitch)), CSng(Math.Cos(yaw) * Math.Cos(pitch)))
            ' Projectiles carry the weapon's speed, range and damage and are resolved later by
            ' AdvanceProjectiles; other kinds resolve immediately.
            If AttackKind = WeaponAttackKind.Projectile Then
                _projectiles.Add(New WeaponProjectile With {
                    .Position = origin, .Direction = forward, .Speed = _weapon.ProjectileSpeed,
                    .Remaining = _weapon.Range, .Damage = _weapon.Damage
                })
                _presentation.Launch()
                _lastMessage = $"Fired {WeaponName}."
            Else
                Dim hit = TraceAttack(origin, forward, _weapon.Range)
                If AttackKind = WeaponAttackKind.Melee Then
                    ' Melee keeps the traced hit only when FindMeleeHit finds no nearer valid
                    ' target inside the arc.
                    hit = FindMeleeHit(origin, forward, hit)
                End If
                Dim killed = ApplyAttackHit(hit, origin, _weapon.Damage)
                ' This is the impact point moved 0.04 back toward the origin, and it serves as the
                ' effect's end point.
                Dim muzzle = origin + hit.Direction * Math.Max(0F, hit.Distance - 0.04F)
                If AttackKind = WeaponAttackKind.Melee Then
                    _presentation.Melee(origin, forward, hit.Victim.HasValue OrElse hit.Surface, hit.Victim.HasValue, killed, muzzle)
                Else
                    Dim right = Vector3.Normalize(Vector3.Cross(forward, Vector3.UnitY))
                    Dim up = Vector3.Normalize(Vector3.Cross(right, forward))
                    ' The effect starts ahead of the camera by half the hit distance clamped to
                    ' 0.05–0.45, offset 0.08 right and 0.12 down. A hit at 0.3 starts it 0.15
                    ' ahead.
                    Dim shotMuzzle = origin + forward * Math.Min(0.45F, Math.Max(0.05F, hit.Distance * 0.5F)) +
                                     right * 0.08F - up * 0.12F
                    _presentation.PlayerShot(shotMuzzle, muzzle, hit.Victim.HasValue OrElse hit.Surface,
                                             hit.Victim.HasValue, killed)
                End If
            End If
            RaiseEvent StateChanged()
            Return True
        End Function

        ''' <summary>
        ''' Finds what a straight attack meets first. SolidHit already includes physics bounds, and
        ''' the prop loop uses &lt;=, so a bound at the same distance records its prop id. Living
        ''' enemies and then NPCs win only when strictly nearer, and they clear the prop id.
        ''' </summary>
        Private Function TraceAttack(origin As Vector3, direction As Vector3, distance As Single) As WeaponHit
            Dim hit As New WeaponHit With {.Direction = direction}
            hit.Distance = SolidHit(origin, direction, distance, surface:=hit.Surface)
            For Each shape In _physics.Bounds().OrderBy(Function(item) item.EntityId)
                Dim shapeDistance = CombatGeometry.BodyHit(origin, direction, shape, distance)
                If shapeDistance <= hit.Distance Then
                    hit.Distance = shapeDistance
                    hit.Prop = shape.EntityId
                End If
            Next
            For Each enemy In _world.Query(Of EnemyComponent)().OrderBy(Function(pair) pair.Entity.Id)
                If _world.GetComponent(Of HealthComponent)(enemy.Entity).Current <= 0F Then
                    Continue For
                End If
                Dim enemyDistance = CombatGeometry.BodyHit(origin, direction, Body(enemy.Entity, enemy.Component), distance)
                If enemyDistance < hit.Distance Then
                    hit.Distance = enemyDistance
                    hit.Victim = enemy.Entity
                    hit.Prop = 0UI
                End If
            Next
            For Each npc In LivingNpcs()
                Dim npcDistance = CombatGeometry.BodyHit(origin, direction, NpcBody(npc.Entity, npc.Component), distance)
                If npcDistance < hit.Distance Then
                    hit.Distance = npcDistance
                    hit.Victim = npc.Entity
                    hit.Prop = 0UI
                End If
            Next
            Return hit
        End Function

        ''' <summary>
        ''' Lets melee strike any living enemy or NPC inside a cone around the aim. The cone uses
        ''' the cosine of half MeleeArc, so an arc of 90 degrees accepts directions within 45
        ''' degrees (cosine about 0.707).
        ''' </summary>
        Private Function FindMeleeHit(origin As Vector3, forward As Vector3, hit As WeaponHit) As WeaponHit
            Dim cosine = MathF.Cos(_weapon.MeleeArc * MathF.PI / 360F)
            Dim candidates = _world.Query(Of EnemyComponent)().Where(Function(item) _world.GetComponent(Of HealthComponent)(item.Entity).Current > 0F).Select(
                        Function(item) (item.Entity, Body(item.Entity, item.Component))).Concat(LivingNpcs().Select(
                            Function(item) (item.Entity, NpcBody(item.Entity, item.Component)))).OrderBy(
                        Function(item) item.Entity.Id).ToList()
            For Each candidate In candidates
                Dim bounds = candidate.Item2
                ' Clamping the origin into the body's box gives the box point nearest the
                ' attacker. Offset is zero when the attacker stands inside the box, and then the
                ' aim direction is used.
                Dim offset = Vector3.Clamp(origin,
                                           New Vector3(bounds.X - bounds.ExtentX, bounds.Feet, bounds.Y - bounds.ExtentY),
                                           New Vector3(bounds.X + bounds.ExtentX, bounds.Feet + bounds.Height,
                                                       bounds.Y + bounds.ExtentY)) - origin
                Dim distance = offset.Length()
                ' Candidates run in id order and each must be nearer than the current hit, so the
                ' nearest valid one ends up chosen. At equal distances the lower id is kept.
                If distance > _weapon.Range OrElse distance >= hit.Distance Then
                    Continue For
                End If
                Dim direction = If(distance > 0.0001F, offset / distance, forward)
                If Vector3.Dot(direction, forward) < cosine OrElse
                   SolidHit(origin, direction, distance) < distance - 0.025F Then
                    Continue For
                End If
                ' The replacement hit clears Surface and Prop, so ApplyAttackHit treats it purely
                ' as a body hit.
                hit = New WeaponHit With {.Distance = distance, .Direction = direction, .Victim = candidate.Item1}
            Next
            Return hit
        End Function

        ''' <summary>
        ''' Returns whether the attack killed a victim. Body hits damage the victim, alert its
        ''' pursuit, and set the sound, animation and message. Non-body hits push a prop or, when a
        ''' surface was struck without a prop, add a decal.
        ''' </summary>
        Private Function ApplyAttackHit(hit As WeaponHit, origin As Vector3, damage As Single) As Boolean
            If hit.Victim.HasValue Then
                Dim victim = hit.Victim.Value
                Dim vitals = _world.GetComponent(Of HealthComponent)(victim)
                vitals.Current = Math.Max(0F, vitals.Current - damage)
                Dim pursuit As EnemyPursuit = Nothing
                If _pursuit.TryGetValue(victim.Id, pursuit) Then
                    pursuit.Observe(_player)
                End If
                Dim killed = vitals.Current <= 0F
                EmitSound(If(killed, GameSoundCue.EnemyDeath, GameSoundCue.EnemyHit), origin + hit.Direction * hit.Distance)
                _animations.Notify(victim, If(killed, "death", "hurt"))
                _visualRevision += 1
                ' Read before DefeatNpc runs, so the message and defeat handling use the victim's
                ' components as they stood at the hit.
                Dim npc = _world.HasComponent(Of NpcComponent)(victim)
                _lastHit = victim.Id
                _lastMessage = If(npc, If(killed, "NPC defeated.", $"Hit NPC for {damage:0}."),
                                  If(killed, "Enemy defeated.", $"Hit enemy for {damage:0}."))
                If killed AndAlso npc Then
                    DefeatNpc(victim)
                End If
                ' A death removes a body from the blockers, so enemies get a new obstacle revision
                ' and the player controller is refreshed.
                If killed Then
                    _obstacleRevision += 1
                    RefreshObstacles()
                End If
                Return killed
            End If

            If hit.Prop <> 0UI Then
                _physics.ApplyShot(hit.Prop, hit.Direction)
                _lastHit = hit.Prop
            End If
            _lastMessage = If(hit.Prop <> 0UI, "Attack hit a solid box.",
                              If(hit.Surface, "Attack stopped by terrain.", "Attack missed."))
            If hit.Surface Then
                EmitSound(GameSoundCue.SurfaceImpact, origin + hit.Direction * hit.Distance)
                If hit.Prop = 0UI Then
                    AddDecal(origin + hit.Direction * hit.Distance,
                             CombatGeometry.TerrainNormal(_map, origin, hit.Direction, hit.Distance))
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Iterates backwards so RemoveAt does not shift entries not yet visited. Each step is
        ''' speed times delta, limited by the remaining range: speed 30, delta 0.1 and remaining 2
        ''' give a 2-unit step.
        ''' </summary>
        Private Sub AdvanceProjectiles(delta As Single)
            For index = _projectiles.Count - 1 To 0 Step -1
                Dim shot = _projectiles(index)
                Dim distance = Math.Min(shot.Speed * delta, shot.Remaining)
                Dim hit = TraceAttack(shot.Position, shot.Direction, distance)
                ' Any flagged hit, or any distance shorter than the step, ends the projectile at
                ' that point and applies its damage from its current position.
                If hit.Victim.HasValue OrElse hit.Surface OrElse hit.Prop <> 0UI OrElse hit.Distance < distance Then
                    Dim killed = ApplyAttackHit(hit, shot.Position, shot.Damage)
                    _presentation.Impact(shot.Position + shot.Direction * hit.Distance, hit.Victim.HasValue, killed)
                    _projectiles.RemoveAt(index)
                    RaiseEvent StateChanged()
                Else
                    ' WeaponProjectile is a class, so these updates change the instance stored in
                    ' the list.
                    shot.Position += shot.Direction * distance
                    shot.Remaining -= distance
                    If shot.Remaining <= 0F Then
                        _projectiles.RemoveAt(index)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' A Prop of 0 means no physics body was hit, and a Victim of Nothing means no enemy or NPC
        ''' was hit. Surface marks terrain, doors or bounds.
        ''' </summary>
        Private Structure WeaponHit
            Public Distance As Single
            Public Direction As Vector3
            Public Surface As Boolean
            Public Prop As UInteger
            Public Victim As Entity?
        End Structure

        ''' <summary>
        ''' A reference type, so AdvanceProjectiles can move and shorten shots in place through the
        ''' local variable.
        ''' </summary>
        Private Class WeaponProjectile
            Public Position As Vector3
            Public Direction As Vector3
            Public Speed As Single
            Public Remaining As Single
            Public Damage As Single
        End Class
    End Class

End Namespace
