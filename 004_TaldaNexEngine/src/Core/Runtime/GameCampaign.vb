' Opens a game package under a virtual-file-system mount and manages play through it. A package is
' either a project with a game.crgame.json listing several levels, or a single standalone level.
' Each level is played as a fresh GameLevelRun built by PrepareRun. Exits carry health, keys,
' ammunition, weapons and armor into the next run, and restarts rebuild the current level from the
' last checkpoint or from the state at entry. Checkpoints are recorded when the attached combat
' session raises CheckpointReached. Saved progress is replayed against a freshly built copy of the
' authored level and must pass limit, scene and collision checks before it replaces the current
' run. AttachRun is the one place that swaps Current, so the checkpoint handler always follows the
' live run.
Imports System.IO
Imports System.Numerics
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid

Namespace Core.Runtime

    ''' <summary>
    ''' Owns the live game package and the current level run.  Advancing through an exit
    ''' creates a fresh scene/script/combat run, so interactive state cannot leak between
    ''' authored levels.
    ''' </summary>
    Public Class GameCampaign
        Implements IDisposable

        ''' <summary>
        ''' Weapon properties that level scripts may change. When the authored level has any
        ''' ScriptComponent, these fields are left out of the saved-versus-authored comparison, and
        ''' the saved weapon goes through CheckScriptedWeapon instead.
        ''' </summary>
        Private Shared ReadOnly ScriptedWeaponFields() As String = {
            "Damage", "Range", "ShotInterval", "ReloadDuration", "ProjectileSpeed",
            "MeleeArc"
        }
        ''' <summary>
        ''' Every package path is built as "{mount}:/{relative}" from this and the mount name.
        ''' </summary>
        Private ReadOnly _vfs As IVirtualFileSystem
        Private ReadOnly _mount As String
        ''' <summary>
        ''' Every key any project level can hand out: inventory keys, script-managed keys and key
        ''' pickups, gathered across all levels in the constructor. It is passed to
        ''' PackagedLevelLoader.Load and is used to reject unknown keys in saves. It stays empty for
        ''' a standalone level.
        ''' </summary>
        Private ReadOnly _availableKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' The subset of keys that scripts manage. A saved inventory may lack these even when the
        ''' level starts the player with them.
        ''' </summary>
        Private ReadOnly _scriptManagedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' The most recent checkpoint in the current level. SetCurrent, RestartFromEntry and a
        ''' loaded save without a checkpoint reset it; Restart keeps it.
        ''' </summary>
        Private _checkpoint As SavedCheckpointState
        ''' <summary>
        ''' The level the campaign was opened on. A save must record the same value to load.
        ''' </summary>
        Private _startingLevelId As String
        ''' <summary>
        ''' Empty when the campaign starts at the manifest's starting level, otherwise the
        ''' explicitly requested level id. This keeps saves from a level opened directly apart from
        ''' saves of normal play.
        ''' </summary>
        Private _progressScope As String

        ''' <summary>
        ''' Disposes only the current run; earlier runs were already disposed by AttachRun.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Current?.Dispose()
        End Sub

        ''' <summary>
        ''' Raised after a level change, a checkpoint save, a restart or the final exit.
        ''' LoadProgress does not raise it.
        ''' </summary>
        Public Event ProgressChanged()

        Public ReadOnly Property HasCheckpoint As Boolean
            Get
                Return _checkpoint IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property CheckpointName As String
            Get
                ' Empty string when no checkpoint exists, so callers never receive Nothing.
                Return If(_checkpoint?.Label, "")
            End Get
        End Property

        ''' <summary>
        ''' Read from game.crgame.json for a project, or built in memory as a one-level manifest for
        ''' a standalone level.
        ''' </summary>
        Public ReadOnly Property Manifest As GamePackageManifest

        Public ReadOnly Property IsProjectGame As Boolean

        ''' <summary>
        ''' Player state captured right after the current level's run was built. RestartFromEntry
        ''' uses it, Restart uses it when there is no checkpoint, and saves store it as EntryPlayer.
        ''' </summary>
        Private _entryPlayer As SavedPlayerState
        Private _currentId As String
        Private _current As GameLevelRun
        Private _finished As Boolean

        Public Property CurrentLevelId As String
            Get
                Return _currentId
            End Get
            Private Set(value As String)
                _currentId = value
            End Set
        End Property

        Public Property Current As GameLevelRun
            Get
                Return _current
            End Get
            Private Set(value As GameLevelRun)
                _current = value
            End Set
        End Property

        Public Property IsFinished As Boolean
            Get
                Return _finished
            End Get
            Private Set(value As Boolean)
                _finished = value
            End Set
        End Property

        ''' <summary>
        ''' For a project, the constructor makes two passes over the levels. The first instantiates
        ''' each scene into a scratch World to gather weapon catalogs and keys. The second fully
        ''' loads and validates each level. The first pass must finish before the second, because
        ''' PackagedLevelLoader.Load receives the complete _availableKeys set.
        ''' </summary>
        Private Sub New(vfs As IVirtualFileSystem, mount As String)
            _vfs = vfs
            _mount = mount
            ' The presence of game.crgame.json at the mount root is the only thing that makes this
            ' a project game.
            IsProjectGame = vfs.Exists($"{mount}:/game.crgame.json")
            If IsProjectGame Then
                ' Assigns the backing field of the read-only Manifest property, which is only
                ' possible in the constructor.
                _Manifest = ReadJson(Of GamePackageManifest)("game.crgame.json")
                ValidateManifest(Manifest)
                ' One dictionary per level that has a Player Spawn, mapping weapon id to attack
                ' kind in loadout order.
                Dim weaponCatalogs As New List(Of Dictionary(Of String, WeaponAttackKind))
                For Each entry In Manifest.Levels
                    Dim levelManifest = ReadJson(Of LevelManifest)(entry.Manifest)
                    Dim scene As Scene.Scene
                    Using reader As New StreamReader(vfs.OpenRead($"{mount}:/{levelManifest.Scene}"))
                        scene = SceneSerializer.Deserialize(reader.ReadToEnd())
                    End Using
                    Dim world As New ECS.World
                    SceneEcsBridge.Instantiate(world, scene)
                    ' The spawn is matched by entity name, ignoring case. The same rule is used in
                    ' PrepareRun and ValidateProjectLevel.
                    Dim spawn = scene.Entities.FirstOrDefault(
                        Function(item) String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase))
                    If spawn IsNot Nothing Then
                        Dim weapon As WeaponComponent = Nothing
                        Dim loadout As WeaponLoadoutComponent = Nothing
                        Dim player = New Entity(spawn.Id)
                        ' A spawn without weapon components is treated as carrying a default
                        ' WeaponComponent and a loadout that selects it, so such a level still
                        ' contributes a catalog.
                        If Not world.TryGetComponent(player, weapon) Then
                            weapon = New WeaponComponent
                        End If
                        If Not world.TryGetComponent(player, loadout) Then
                            loadout = New WeaponLoadoutComponent With {.SelectedWeaponId = weapon.Id}
                        End If
                        ' ToDictionary throws if one loadout repeats a weapon id. Ids are compared
                        ' ordinally, so case differences count as different weapons.
                        weaponCatalogs.Add(loadout.AllWeapons(weapon).ToDictionary(
                            Function(item) item.Id, Function(item) item.AttackKind, StringComparer.Ordinal))
                    End If
                    ' Keys already placed in inventories can reach the player, so they count as
                    ' available.
                    For Each inventory In world.Query(Of InventoryComponent)()
                        _availableKeys.UnionWith(inventory.Item2.Keys)
                    Next
                    ' Script-managed keys are recorded both as available and as script-managed.
                    ' ValidatePlayerState relies on the second set.
                    For Each script In world.Query(Of ScriptComponent)()
                        _availableKeys.UnionWith(script.Item2.ManagedKeys)
                        _scriptManagedKeys.UnionWith(script.Item2.ManagedKeys)
                    Next
                    For Each pickup In world.Query(Of PickupComponent)()
                        ' Only Key-kind pickups contribute; other pickup kinds carry no key.
                        If pickup.Item2.Kind = PickupKind.Key Then _availableKeys.Add(pickup.Item2.Key)
                    Next
                Next
                ' Catalogs are compared only when at least one level offers more than one weapon.
                ' Then the first such catalog is the reference, and every catalog must match its
                ' count, its key order and each attack kind. Example: catalogs {pistol} and
                ' {pistol, shotgun} fail on count. If every level has one weapon, nothing is
                ' compared.
                If weaponCatalogs.Any(Function(catalog) catalog.Count > 1) Then
                    Dim authored = weaponCatalogs.First(Function(catalog) catalog.Count > 1)
                    If weaponCatalogs.Any(
                        Function(catalog)
                            Return catalog.Count <> authored.Count OrElse
                                   Not catalog.Keys.SequenceEqual(authored.Keys) OrElse
                                   catalog.Any(Function(item) Not authored.ContainsKey(item.Key) OrElse authored(item.Key) <> item.Value)
                        End Function) Then
                        Throw New InvalidDataException(
                            "Project levels must define the same weapon IDs and attack kinds in the same loadout order so inventory and weapon slots can travel between levels.")
                    End If
                End If
                ' Second pass: each level is loaded with the full key set and checked for one
                ' spawn and valid exits. Any failure is rewrapped with the level name, and the
                ' inner exception is kept.
                For Each entry In Manifest.Levels
                    Try
                        ValidateProjectLevel(PackagedLevelLoader.Load(vfs, mount, entry.Manifest, _availableKeys), Manifest.Levels.Select(Function(item) item.Id))
                    Catch ex As Exception
                        Throw New InvalidDataException($"Level '{entry.Name}': {ex.Message}", ex)
                    End Try
                Next
            Else
                ' A standalone package gets a one-level manifest with the id "standalone". It is
                ' not run through ValidateManifest, and no keys are gathered.
                _Manifest = New GamePackageManifest With {
                    .Name = "Standalone level",
                    .StartingLevel = "standalone",
                    .Levels = New List(Of GamePackageLevel) From {
                        New GamePackageLevel With {.Id = "standalone", .Name = "Standalone level", .Manifest = "level.crlevel.json"}
                    }
                }
            End If
        End Sub

        ''' <summary>
        ''' Builds the campaign, picks the starting level, records the progress scope and runs the
        ''' first level. A blank startingLevel means the manifest's StartingLevel with an empty
        ''' scope.
        ''' </summary>
        Public Shared Function Open(vfs As IVirtualFileSystem, mount As String, Optional startingLevel As String = Nothing) As GameCampaign
            Dim campaign As New GameCampaign(vfs, mount)
            Dim id = If(String.IsNullOrWhiteSpace(startingLevel), campaign.Manifest.StartingLevel, startingLevel)
            campaign._startingLevelId = id
            campaign._progressScope = If(String.IsNullOrWhiteSpace(startingLevel), "", startingLevel)
            ' Nothing health and keys let the run start from whatever the level authored.
            campaign.SetCurrent(id, campaign.PrepareRun(id, Nothing, Nothing))
            Return campaign
        End Function

        ''' <summary>
        ''' Returns True only when the player moved to another level. It returns False while combat
        ''' is incomplete, after death, or once finished. A blank destination is a final exit: it
        ''' marks the campaign finished, raises ProgressChanged and returns False, so callers check
        ''' IsFinished to tell the two apart.
        ''' </summary>
        Public Function AdvanceExit() As Boolean
            If Not Current.Combat.IsComplete OrElse Current.Combat.IsDead OrElse IsFinished Then Return False
            Dim destination = Current.Combat.ExitDestination
            If String.IsNullOrWhiteSpace(destination) Then
                IsFinished = True
                RaiseEvent ProgressChanged()
                Return False
            End If
            ' Linked exits need the project manifest to resolve their destination ids.
            If Not IsProjectGame Then
                Throw New InvalidDataException("This linked exit needs a game-project package.")
            End If
            ' Everything is captured from the outgoing run before SetCurrent disposes it.
            ' carryWeapons is True only on this path.
            Dim run = PrepareRun(destination, Current.Combat.Health, Current.Combat.Keys,
                                 ammunition:=Current.Combat.CaptureAmmunition(),
                                 weapons:=Current.Combat.CaptureWeaponInventory(),
                                 carryWeapons:=True,
                                 armor:=Current.Combat.Armor)
            SetCurrent(destination, run)
            Return True
        End Function

        ''' <summary>
        ''' Rebuilds the current level. With a checkpoint, the checkpoint scene, pose and player
        ''' state are used; without one, the entry state is used. The checkpoint itself is kept, so
        ''' repeated deaths return to the same place.
        ''' </summary>
        Public Sub Restart()
            Dim source = If(_checkpoint Is Nothing, _entryPlayer, _checkpoint.Player)
            Dim run = PrepareRun(CurrentLevelId, source.Health, source.Keys, _checkpoint,
                                 New WeaponAmmunition(source.Magazine, source.Reserve),
                                 source.Weapons, armor:=source.Armor)
            AttachRun(run)
            IsFinished = False
            RaiseEvent ProgressChanged()
        End Sub

        ''' <summary>
        ''' The new run is built before the checkpoint is cleared. If PrepareRun throws, both the
        ''' checkpoint and the current run are left as they were.
        ''' </summary>
        Public Sub RestartFromEntry()
            Dim run = PrepareRun(CurrentLevelId, _entryPlayer.Health, _entryPlayer.Keys,
                                 ammunition:=New WeaponAmmunition(_entryPlayer.Magazine, _entryPlayer.Reserve),
                                 weapons:=_entryPlayer.Weapons,
                                 armor:=_entryPlayer.Armor)
            _checkpoint = Nothing
            AttachRun(run)
            IsFinished = False
            RaiseEvent ProgressChanged()
        End Sub

        ''' <summary>
        ''' Moving to a new level drops the old checkpoint. _entryPlayer is captured from the new
        ''' run's combat after PrepareRun restored the carried values, so it holds the state the
        ''' player actually entered with.
        ''' </summary>
        Private Sub SetCurrent(id As String, run As GameLevelRun)
            CurrentLevelId = id
            _checkpoint = Nothing
            AttachRun(run)
            IsFinished = False
            _entryPlayer = CapturePlayer(run.Combat)
            RaiseEvent ProgressChanged()
        End Sub

        ''' <summary>
        ''' The handler is removed from the old combat session before the old run is disposed. A
        ''' stale run therefore cannot write a checkpoint, and reattaching the same run does not add
        ''' the handler twice or dispose the run.
        ''' </summary>
        Private Sub AttachRun(run As GameLevelRun)
            If Current IsNot Nothing Then
                RemoveHandler Current.Combat.CheckpointReached, AddressOf SaveCheckpoint
                If Not ReferenceEquals(Current, run) Then Current.Dispose()
            End If
            Current = run
            AddHandler Current.Combat.CheckpointReached, AddressOf SaveCheckpoint
        End Sub

        ''' <summary>
        ''' The live scene is copied through a JSON round trip, and Snapshot then writes the current
        ''' ECS state into that copy. The authored scene object is left untouched while the
        ''' checkpoint still reflects live component values.
        ''' </summary>
        Private Sub SaveCheckpoint(label As String)
            Dim state = Current.Runtime.Worlds.ActiveWorld
            Dim scene = SceneSerializer.Deserialize(JsonSerializer.Serialize(state.Scene))
            SceneEcsBridge.Snapshot(state.World, scene)
            Dim player = Current.Player
            _checkpoint = New SavedCheckpointState With {
                .SceneJson = JsonSerializer.Serialize(scene),
                .X = player.X,
                .Y = player.Y,
                .Elevation = player.LayerZ,
                .FeetHeight = player.FeetHeight,
                .Yaw = player.Yaw,
                .Pitch = player.Pitch,
                .Player = CapturePlayer(Current.Combat),
                .Label = label
            }
            RaiseEvent ProgressChanged()
        End Sub

        ''' <summary>
        ''' Builds a complete run for one level: loads the package level, optionally swaps in a
        ''' checkpoint scene, creates the runtime and world, places or restores the player, and
        ''' wraps it all in a CombatSession seeded with the given state. Nothing or omitted
        ''' arguments are passed on unchanged, so the session keeps its own values for them.
        ''' </summary>
        Private Function PrepareRun(id As String, health As Single?, keys As IEnumerable(Of String),
                                    Optional checkpoint As SavedCheckpointState = Nothing,
                                    Optional ammunition As WeaponAmmunition? = Nothing,
                                    Optional weapons As WeaponInventorySnapshot = Nothing,
                                    Optional carryWeapons As Boolean = False,
                                    Optional armor As Single? = Nothing) As GameLevelRun

            ' Ids are matched with plain string equality against the manifest entries.
            Dim item = Manifest.Levels.FirstOrDefault(Function(entry) entry.Id = id)
            If item Is Nothing Then Throw New InvalidDataException($"Unknown level destination '{id}'.")
            Dim level = PackagedLevelLoader.Load(_vfs, _mount, item.Manifest, _availableKeys)
            ' A standalone level is instantiated once into a throwaway world only to reject exits
            ' that name a destination, since there is no manifest to resolve them.
            If Not IsProjectGame Then
                Dim standaloneWorld As New ECS.World
                SceneEcsBridge.Instantiate(standaloneWorld, level.Scene)
                If standaloneWorld.Query(Of ExitComponent)().Any(
                    Function(pair) Not String.IsNullOrWhiteSpace(pair.Item2.DestinationLevelId)) Then
                    Throw New InvalidDataException("Linked exits require a game-project package.")
                End If
            End If
            ' The checkpoint scene replaces only the scene. The map, scripts and visual resources
            ' still come from the package.
            If checkpoint IsNot Nothing Then
                level = New PackagedLevel(SceneSerializer.Deserialize(checkpoint.SceneJson),
                                          level.Map, level.Scripts, level.VisualResources)
            End If

            Dim runtime As New EngineRuntime
            Dim world = runtime.CreateAndActivateWorld("GameWorld", level.Scene)
            Dim spawn = level.Scene.Entities.FirstOrDefault(
                Function(entity) String.Equals(entity.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase))
            ' Checkpoints resume where the player stood, not where the map first put them.
            Dim start = If(spawn Is Nothing,
                New TransformComponent With {
                    .Px = level.Map.Width * 0.5F,
                    .Py = level.Map.Height * 0.5F,
                    .Pz = level.Map.Layers.Min(Function(layer) layer.Z)
                },
                world.World.GetComponent(Of TransformComponent)(New Entity(spawn.Id)))
            ' A fresh start uses the spawn transform, with Ry passed as yaw and Rx as pitch. A
            ' checkpoint restores the saved pose and is given the bounds of every rigid body in
            ' the restored world.
            Dim player = If(checkpoint Is Nothing,
                New GridPlayerController(level.Map, start.Px, start.Py, CInt(start.Pz), start.Ry, start.Rx, Nothing, Nothing),
                GridPlayerController.RestorePose(level.Map, checkpoint.X, checkpoint.Y, checkpoint.FeetHeight,
                                                 checkpoint.Elevation, checkpoint.Yaw, checkpoint.Pitch,
                                                 world.World.Query(Of RigidBodyComponent)().Select(
                                                     Function(pair) RigidBodyGeometry.Bounds(
                                                         world.World.GetComponent(Of TransformComponent)(pair.Item1), pair.Item2))))
            ' Movement settings are applied only when the spawn entity carries a
            ' PlayerMovementComponent; otherwise the controller keeps what its constructor set.
            Dim movement As PlayerMovementComponent = Nothing
            If spawn IsNot Nothing AndAlso world.World.TryGetComponent(
                New Entity(spawn.Id), movement) Then
                player.ApplyMovement(movement)
            End If
            ' Every animated entity is checked against the level's visual resources before play
            ' begins, so a bad animation state fails here and not mid-game.
            For Each animated In world.World.Query(Of AnimationComponent)()
                level.VisualResources.ValidateState(world.World, animated.Item1)
            Next
            Dim combat As CombatSession
            combat = New CombatSession(runtime, level.Map, player, level.Scripts, level.VisualResources)
            ' Restores happen in a fixed order: health, keys and armor, then ammunition, then
            ' weapons. If any step throws, the combat session is disposed before the exception
            ' leaves.
            Try
                combat.RestorePlayerState(health, keys, armor)
                If ammunition.HasValue Then combat.RestoreAmmunition(ammunition.Value)
                If weapons IsNot Nothing Then combat.RestoreWeaponInventory(weapons, carryWeapons)
                Return New GameLevelRun(level, runtime, player, combat)
            Catch
                combat.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Reads a package file relative to the mount and deserializes it with case-insensitive
        ''' property names.
        ''' </summary>
        Private Function ReadJson(Of T)(relative As String) As T
            Using reader As New StreamReader(_vfs.OpenRead($"{_mount}:/{relative}"))
                Return JsonSerializer.Deserialize(Of T)(reader.ReadToEnd(),
                    New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
            End Using
        End Function

        ''' <summary>
        ''' Rejects manifests that are not version 1, lack a name or have no levels. It also
        ''' requires non-null UI settings that pass their own validation.
        ''' </summary>
        Public Shared Sub ValidateManifest(manifest As GamePackageManifest)
            If manifest Is Nothing OrElse manifest.Version <> 1 OrElse
               String.IsNullOrWhiteSpace(manifest.Name) OrElse manifest.Levels Is Nothing OrElse
               manifest.Levels.Count = 0 Then
                Throw New InvalidDataException("Game package requires version 1, a name and registered levels.")
            End If
            If manifest.Ui Is Nothing Then Throw New InvalidDataException("Game UI cannot be null.")
            manifest.Ui.Validate()
            ' ClientConfigFile must not be Nothing. An empty string means no client config. Any
            ' other value must be a bare file name without invalid characters that ends in
            ' ".client.json". Example: "game.client.json" passes, but "cfg/game.client.json" fails
            ' because GetFileName strips the folder.
            If manifest.ClientConfigFile Is Nothing OrElse
               (manifest.ClientConfigFile <> "" AndAlso
                (Path.GetFileName(manifest.ClientConfigFile) <> manifest.ClientConfigFile OrElse
                 manifest.ClientConfigFile.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse
                 Not manifest.ClientConfigFile.EndsWith(".client.json", StringComparison.Ordinal))) Then
                Throw New InvalidDataException("Invalid client config filename.")
            End If
            ' A named client config needs defaults. Defaults are validated whenever present, even
            ' when no file is named.
            If manifest.ClientConfigFile <> "" AndAlso manifest.ClientDefaults Is Nothing Then
                Throw New InvalidDataException("Client config defaults are missing.")
            End If
            manifest.ClientDefaults?.Validate()
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each item In manifest.Levels
                Dim id As Guid
                ' Each level id must be a 32-digit Guid in "N" format and unique ignoring case.
                ' Each name must be non-blank, and the manifest path must be exactly
                ' levels/{id}/level.crlevel.json.
                If item Is Nothing OrElse Not Guid.TryParseExact(item.Id, "N", id) OrElse
                   Not ids.Add(item.Id) OrElse String.IsNullOrWhiteSpace(item.Name) OrElse
                   item.Manifest <> $"levels/{item.Id}/level.crlevel.json" Then
                    Throw New InvalidDataException("Game levels need unique IDs, names and project-relative manifests.")
                End If
            Next
            ' The starting level must equal one of the registered ids exactly.
            If Not manifest.Levels.Any(Function(item) item.Id = manifest.StartingLevel) Then
                Throw New InvalidDataException("Game starting level is missing.")
            End If
        End Sub

        ''' <summary>
        ''' Checks one loaded project level: exactly one Player Spawn, a whole-number spawn
        ''' elevation, exits that point only at known levels, and no exit already activated.
        ''' </summary>
        Public Shared Sub ValidateProjectLevel(level As PackagedLevel, levelIds As IEnumerable(Of String))
            Dim probe As New ECS.World
            SceneEcsBridge.Instantiate(probe, level.Scene)
            Dim spawns = level.Scene.Entities.Where(
                Function(item) String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase)).ToArray()
            If spawns.Length <> 1 Then Throw New InvalidDataException("A project level needs exactly one Player Spawn.")
            Dim spawn = probe.GetComponent(Of TransformComponent)(New Entity(spawns(0).Id))
            ' The elevation goes through CInt below, so a fractional value would be silently
            ' rounded. Example: 2.0 passes, 2.5 is rejected. NaN and infinities are rejected
            ' first.
            If Not Single.IsFinite(spawn.Pz) OrElse spawn.Pz <> MathF.Round(spawn.Pz) Then
                Throw New InvalidDataException("Spawn elevation must be a whole grid elevation.")
            End If
            ' A controller is built at the spawn and then discarded. Any error it raises for that
            ' position surfaces as a level validation error.
            Dim validatedStart = New GridPlayerController(
                level.Map, spawn.Px, spawn.Py, CInt(spawn.Pz), spawn.Ry, spawn.Rx, Nothing, Nothing)
            ' Destinations are checked ordinally. Blank destinations are final exits and skip this
            ' check.
            Dim ids As New HashSet(Of String)(levelIds, StringComparer.Ordinal)
            For Each pair In probe.Query(Of ExitComponent)()
                If Not String.IsNullOrWhiteSpace(pair.Item2.DestinationLevelId) AndAlso
                   Not ids.Contains(pair.Item2.DestinationLevelId) Then
                    Throw New InvalidDataException(
                        $"Exit {pair.Item1.Id} targets missing level '{pair.Item2.DestinationLevelId}'.")
                End If
                If pair.Item2.Activated Then
                    Throw New InvalidDataException(
                        $"Exit {pair.Item1.Id} is already activated in the authored level.")
                End If
            Next
        End Sub

        Public ReadOnly Property ProgressScope As String
            Get
                Return _progressScope
            End Get
        End Property

        ''' <summary>
        ''' Bundles the session's health, keys, current ammunition, weapon inventory and armor into
        ''' one state object for entry, checkpoint and save use.
        ''' </summary>
        Private Shared Function CapturePlayer(combat As CombatSession) As SavedPlayerState
            Dim ammo = combat.CaptureAmmunition()
            Return New SavedPlayerState With {
                .Health = combat.Health,
                .Keys = combat.Keys,
                .Magazine = ammo.Magazine,
                .Reserve = ammo.Reserve,
                .Weapons = combat.CaptureWeaponInventory(),
                .Armor = combat.Armor
            }
        End Function

        ''' <summary>
        ''' Builds the save record from the current level, the scope, the starting level, the
        ''' completion flag and Copy() results of the entry and checkpoint states. It is validated
        ''' before it is returned, so an invalid record is never handed out for writing.
        ''' </summary>
        Public Function CaptureProgress(fingerprint As String) As GameProgressData
            Dim data As New GameProgressData With {
                .PackageFingerprint = fingerprint,
                .Scope = _progressScope,
                .StartingLevelId = _startingLevelId,
                .CurrentLevelId = CurrentLevelId,
                .SavedUtc = DateTimeOffset.UtcNow,
                .Completed = IsFinished,
                .EntryPlayer = _entryPlayer.Copy(),
                .Checkpoint = _checkpoint?.Copy()
            }
            data.Validate()
            Return data
        End Function

        ''' <summary>
        ''' Proves that the data would load by building the full resumed run, then disposes that run
        ''' and returns only the summary.
        ''' </summary>
        Public Function ValidateProgress(data As GameProgressData, fingerprint As String) As GameProgressInfo
            Dim prepared = PrepareProgress(data, fingerprint)
            Using prepared.Run
                Return prepared.Info
            End Using
        End Function

        ''' <summary>
        ''' Same as ValidateProgress, but reads from disk. Returns Nothing when neither the file nor
        ''' its backup exists.
        ''' </summary>
        Public Function InspectProgress(path As String, fingerprint As String) As GameProgressInfo
            Dim prepared = ReadProgress(path, fingerprint)
            If prepared Is Nothing Then
                Return Nothing
            Else
                Using prepared.Run
                    Return prepared.Info
                End Using
            End If
        End Function

        ''' <summary>
        ''' Replaces the current run with the prepared, paused run and adopts the saved entry and
        ''' checkpoint state. With no file or backup present it throws FileNotFoundException.
        ''' </summary>
        Public Function LoadProgress(path As String, fingerprint As String) As GameProgressInfo
            Dim prepared = ReadProgress(path, fingerprint)
            If prepared Is Nothing Then Throw New FileNotFoundException("No saved progress was found.", path)
            CurrentLevelId = prepared.Data.CurrentLevelId
            _entryPlayer = prepared.Data.EntryPlayer.Copy()
            _checkpoint = prepared.Data.Checkpoint?.Copy()
            AttachRun(prepared.Run)
            IsFinished = False
            Return prepared.Info
        End Function

        ''' <summary>
        ''' Tries the main file first, then path &amp; ".bak". The first one that prepares
        ''' successfully is returned and marked FromBackup when it came from the backup. Failures of
        ''' the listed kinds are collected; other exceptions propagate. When both files fail, the
        ''' message reads "Saved progress cannot be loaded: &lt;main error&gt; Backup: &lt;backup
        ''' error&gt;".
        ''' </summary>
        Private Function ReadProgress(path As String, fingerprint As String) As PreparedProgress
            Dim errors As New List(Of String)
            For Each candidate In {path, path & ".bak"}
                If Not IO.File.Exists(candidate) Then Continue For
                Try
                    Dim prepared = PrepareProgress(GameProgressStore.Read(candidate), fingerprint)
                    prepared.Info.FromBackup = candidate.EndsWith(".bak", StringComparison.OrdinalIgnoreCase)
                    Return prepared
                Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse
                    TypeOf ex Is IOException OrElse TypeOf ex Is JsonException OrElse
                    TypeOf ex Is ArgumentException OrElse TypeOf ex Is UnauthorizedAccessException OrElse
                    TypeOf ex Is InvalidOperationException
                    errors.Add(ex.Message)
                End Try
            Next
            ' Nothing is returned only when no candidate file exists at all.
            If errors.Count = 0 Then Return Nothing
            Throw New InvalidDataException("Saved progress cannot be loaded: " + String.Join(" Backup: ", errors))
        End Function

        ''' <summary>
        ''' Checks run from cheap to costly: fingerprint format, the record's own validation, the
        ''' fingerprint match, the scope and starting-level match, and only then the level builds.
        ''' The returned Run belongs to the caller.
        ''' </summary>
        Private Function PrepareProgress(data As GameProgressData, fingerprint As String) As PreparedProgress
            GameProgressStore.ValidateFingerprint(fingerprint)
            data.Validate()
            If Not String.Equals(data.PackageFingerprint, fingerprint, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("Save belongs to a different game package/build.")
            End If
            If data.Scope <> _progressScope OrElse data.StartingLevelId <> _startingLevelId Then
                Throw New InvalidDataException("Save belongs to a different starting-level/play mode.")
            End If
            Dim levelId = data.CurrentLevelId

            ' A run of the saved level exactly as authored serves as the reference for limits,
            ' keys and scene comparison. It is disposed when the Using block ends, on success or
            ' failure.
            Using authored = PrepareRun(levelId, Nothing, Nothing)
                ' A completed save must sit in a level that has at least one exit with a blank
                ' destination, because only such an exit can finish the campaign.
                If data.Completed Then
                    If Not authored.Runtime.Worlds.ActiveWorld.World.Query(Of ExitComponent)().Any(
                        Function(pair) String.IsNullOrWhiteSpace(pair.Item2.DestinationLevelId)) Then
                        Throw New InvalidDataException("Completed progress needs a final exit in its saved level.")
                    End If
                End If
                ValidatePlayerState(data.EntryPlayer, authored)
                Dim resumed As GameLevelRun = Nothing
                Try
                    ' Without a checkpoint, play resumes at the level start with the saved entry
                    ' state, as RestartFromEntry would.
                    If data.Checkpoint Is Nothing Then
                        resumed = PrepareRun(data.CurrentLevelId, data.EntryPlayer.Health,
                                             data.EntryPlayer.Keys,
                                             ammunition:=New WeaponAmmunition(data.EntryPlayer.Magazine,
                                                                              data.EntryPlayer.Reserve),
                                             weapons:=data.EntryPlayer.Weapons, armor:=data.EntryPlayer.Armor)
                    Else
                        Dim checkpoint = data.Checkpoint
                        ValidatePlayerState(checkpoint.Player, authored)
                        ' The saved elevation must equal a layer Z of the authored map exactly.
                        If Not authored.Level.Map.Layers.Any(Function(layer) layer.Z = checkpoint.Elevation) Then
                            Throw New InvalidDataException("Saved floor elevation is missing.")
                        End If
                        Dim savedScene = SceneSerializer.Deserialize(checkpoint.SceneJson)
                        ' The saved scene is compared against the authored one before a run is
                        ' built from it.
                        ValidateSceneChanges(authored, savedScene)
                        ' The run is built from the checkpoint scene with no player state, so the
                        ' session's values come from that scene alone.
                        resumed = PrepareRun(data.CurrentLevelId, Nothing, Nothing, checkpoint)
                        ' When the saved scene has a spawn, the state the scene produces must
                        ' agree with the saved player record. Armor is compared only if the record
                        ' has it, weapons are compared as serialized JSON, and keys as
                        ' case-insensitive sets.
                        If savedScene.Entities.Any(
                            Function(entity) String.Equals(
                                entity.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase)) Then
                            Dim restored = CapturePlayer(resumed.Combat)
                            If (checkpoint.Player.Armor.HasValue AndAlso
                                restored.Armor <> checkpoint.Player.Armor) OrElse
                               restored.Health <> checkpoint.Player.Health OrElse
                               restored.Magazine <> checkpoint.Player.Magazine OrElse
                               restored.Reserve <> checkpoint.Player.Reserve OrElse
                               JsonSerializer.Serialize(restored.Weapons) <> JsonSerializer.Serialize(checkpoint.Player.Weapons) OrElse
                               Not (New HashSet(Of String)(restored.Keys, StringComparer.OrdinalIgnoreCase)).SetEquals(checkpoint.Player.Keys) Then
                                Throw New InvalidDataException("Saved player state disagrees with the checkpoint scene.")
                            End If
                        End If
                        ' The saved player state is then applied explicitly. carryWeapons is False
                        ' because this is a resume, not a level transition.
                        resumed.Combat.RestorePlayerState(checkpoint.Player.Health, checkpoint.Player.Keys, checkpoint.Player.Armor)
                        resumed.Combat.RestoreAmmunition(New WeaponAmmunition(
                            checkpoint.Player.Magazine, checkpoint.Player.Reserve))
                        resumed.Combat.RestoreWeaponInventory(
                            checkpoint.Player.Weapons, False)
                        ' The pose check runs last, after every restore, so it sees the final
                        ' world.
                        ValidateCheckpointPose(resumed, checkpoint)
                    End If
                    ' The run is returned paused, so inspecting or loading a save does not advance
                    ' the simulation.
                    resumed.Runtime.IsPaused = True
                    Return New PreparedProgress With {
                        .Data = data, .Run = resumed,
                        .Info = New GameProgressInfo With {
                            .LevelName = If(IsProjectGame,
                                Manifest.Levels.Single(Function(level) level.Id = data.CurrentLevelId).Name,
                                resumed.Level.Scene.Name),
                            .CheckpointLabel = data.Checkpoint?.Label,
                            .SavedUtc = data.SavedUtc,
                            .Completed = data.Completed
                        }
                    }
                Catch
                    resumed?.Dispose()
                    Throw
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Checks a saved player state against the authored run: values within its maxima, a weapon
        ''' inventory shaped like its loadout, consistent starting-weapon ammunition, and keys the
        ''' package can actually supply. Example: with MaximumHealth 100, a saved health of 120 is
        ''' rejected.
        ''' </summary>
        Private Sub ValidatePlayerState(state As SavedPlayerState, authored As GameLevelRun)
            state.Validate()
            If state.Armor IsNot Nothing AndAlso state.Armor.Value > authored.Combat.MaximumArmor Then
                Throw New InvalidDataException("Saved player armor exceeds the authored maximum.")
            End If
            If state.Health > authored.Combat.MaximumHealth OrElse
               state.Magazine > authored.Combat.PrimaryMagazineCapacity OrElse
               state.Reserve > authored.Combat.PrimaryMaximumReserveAmmo Then
                Throw New InvalidDataException("Saved player health/ammunition exceeds the authored limits.")
            End If
            ' A save must have a weapon inventory exactly when the authored level produces one.
            If (state.Weapons Is Nothing) <> (authored.Combat.CaptureWeaponInventory() Is Nothing) Then
                Throw New InvalidDataException("Saved weapon inventory does not match this level's loadout.")
            End If
            authored.Combat.ValidateWeaponInventory(state.Weapons, False)
            ' The authored inventory's first owned weapon is the starting weapon. Its saved
            ' magazine and reserve must equal the record's top-level Magazine and Reserve. Single
            ' throws InvalidOperationException if that weapon is missing, which ReadProgress
            ' treats as a load failure.
            If state.Weapons IsNot Nothing Then
                Dim starting = state.Weapons.Owned.Single(
                    Function(item) item.Id = authored.Combat.CaptureWeaponInventory().Owned(0).Id)
                If starting.Magazine <> state.Magazine OrElse starting.Reserve <> state.Reserve Then
                    Throw New InvalidDataException("Saved starting-weapon ammunition disagrees with its inventory.")
                End If
            End If
            ' The package-wide set is merged with this level's own keys. For a standalone level
            ' the package-wide set is empty, so only the level's keys count.
            Dim availableState As New HashSet(Of String)(_availableKeys, StringComparer.OrdinalIgnoreCase)
            Dim world = authored.Runtime.Worlds.ActiveWorld.World
            For Each inventory In world.Query(Of InventoryComponent)()
                availableState.UnionWith(inventory.Item2.Keys)
            Next
            For Each pickup In world.Query(Of PickupComponent)()
                If pickup.Item2.Kind = PickupKind.Key Then availableState.Add(pickup.Item2.Key)
            Next
            Dim scriptKeys As New HashSet(Of String)(_scriptManagedKeys, StringComparer.OrdinalIgnoreCase)
            For Each script In world.Query(Of ScriptComponent)()
                availableState.UnionWith(script.Item2.ManagedKeys)
                scriptKeys.UnionWith(script.Item2.ManagedKeys)
            Next
            ' Every saved key must be available somewhere. Every key the level starts the player
            ' with must also be saved unless a script manages it. Example: the level starts with
            ' "red", no script manages "red", and the save omits it, so the save is rejected.
            If state.Keys.Any(Function(key) Not availableState.Contains(key)) OrElse
               authored.Combat.Keys.Any(Function(key) Not scriptKeys.Contains(key) AndAlso
                                                        Not state.Keys.Contains(key, StringComparer.OrdinalIgnoreCase)) Then
                Throw New InvalidDataException("Saved inventory contains unknown keys or omits unmanaged starting keys.")
            End If
        End Sub

        ''' <summary>
        ''' Compares a checkpoint scene with the authored level after its run was built. Expected is
        ''' a JSON copy of the authored scene updated with Snapshot from the authored world, so
        ''' initial runtime values count as authored. Identity and entity ids must match, each
        ''' entity must keep its name and component types, and each component must match as JSON
        ''' once its runtime-changing fields are removed.
        ''' </summary>
        Private Sub ValidateSceneChanges(authored As GameLevelRun, saved As Scene.Scene)
            Dim expected = SceneSerializer.Deserialize(JsonSerializer.Serialize(authored.Level.Scene))
            SceneEcsBridge.Snapshot(authored.Runtime.Worlds.ActiveWorld.World, expected)
            If saved.Id <> expected.Id OrElse saved.Name <> expected.Name OrElse
               saved.Entities.Count <> expected.Entities.Count OrElse
               Not saved.Entities.Select(Function(entity) entity.Id).ToHashSet().SetEquals(
                   expected.Entities.Select(Function(entity) entity.Id)) Then
                Throw New InvalidDataException("Saved scene identity/entities do not match this level.")
            End If
            ' The saved scene is also instantiated into a probe world, so typed component values
            ' can be read for range checks.
            Dim probe As New ECS.World
            SceneEcsBridge.Instantiate(probe, saved)
            ' Reads the authored world: True when the level has any ScriptComponent.
            ' Script-changeable weapon fields are then range-checked instead of compared.
            Dim savedScripted = authored.Runtime.Worlds.ActiveWorld.World.Query(Of ScriptComponent)().Any()
            For Each entity In expected.Entities
                Dim item = saved.Entities.Single(Function(value) value.Id = entity.Id)
                ' A saved entity without GameSoundsComponent is accepted when the authored one
                ' holds only the listed values and no paths. A default instance is filled in so
                ' the component-type check below passes.
                If Not item.Components.ContainsKey("GameSoundsComponent") AndAlso
                   entity.Components.ContainsKey("GameSoundsComponent") Then
                    Dim sounds = JsonSerializer.Deserialize(Of GameSoundsComponent)(
                        JsonSerializer.Serialize(entity.Components("GameSoundsComponent")))
                    If sounds.AllPaths().Length = 0 AndAlso sounds.Enabled AndAlso
                       sounds.Gain = 0.7F AndAlso Not sounds.SpatialEffects AndAlso
                       sounds.MusicGain = 0.35F AndAlso sounds.LoopMusic AndAlso
                       sounds.NearDistance = 1.5F AndAlso sounds.FarDistance = 20.0F Then
                        item.Components("GameSoundsComponent") = JsonSerializer.SerializeToElement(New GameSoundsComponent)
                    End If
                End If
                ' A missing PlayerMovementComponent is taken from the authored entity, so that
                ' component always compares equal.
                If Not item.Components.ContainsKey("PlayerMovementComponent") AndAlso
                   entity.Components.ContainsKey("PlayerMovementComponent") Then
                    item.Components("PlayerMovementComponent") = entity.Components("PlayerMovementComponent")
                End If
                If item.Name <> entity.Name OrElse Not item.Components.Keys.ToHashSet().SetEquals(entity.Components.Keys) Then
                    Throw New InvalidDataException($"Saved item {item.Id} changed its identity or component types.")
                End If
                For Each authoredComponent In entity.Components
                    Dim expectedNode = JsonNode.Parse(JsonSerializer.Serialize(authoredComponent.Value))
                    Dim savedNode = JsonNode.Parse(JsonSerializer.Serialize(item.Components(authoredComponent.Key)))
                    ' Empty by default, so components not listed below must match field for field.
                    Dim dynamicFields() As String = {}
                    ' Most cases round-trip both sides through the typed component with
                    ' case-insensitive names, so differences in casing or field spelling do not
                    ' count as changes. Fields named in dynamicFields are then ignored.
                    Select Case authoredComponent.Key
                        Case "LightingSettingsComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of LightingSettingsComponent)(
                                    expectedNode.ToJsonString(), options)))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of LightingSettingsComponent)(
                                    savedNode.ToJsonString(), options)))
                        Case "MaterialStateComponent"
                            dynamicFields = {"U", "V"}
                        Case "AnimationStateComponent"
                            dynamicFields = {"Clip", "Time", "Playing", "Loop", "Speed", "Manual", "Action"}
                        Case "MeshComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of MeshComponent)(expectedNode.ToJsonString(), options)))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of MeshComponent)(savedNode.ToJsonString(), options)))
                            dynamicFields = {"Visible"}
                        Case "SpriteComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of SpriteComponent)(expectedNode.ToJsonString(), options)))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of SpriteComponent)(savedNode.ToJsonString(), options)))
                            dynamicFields = {"Visible"}
                            ' Decorative sprites may be resized. A size that differs from the
                            ' authored one must lie within 0.05 to 16. Example: authored 20 and
                            ' saved 20 passes, saved 18 fails, saved 2 passes.
                            If ScriptTransaction.IsDecoration(probe, New Entity(entity.Id)) Then
                                Dim savedSize = probe.GetComponent(Of SpriteComponent)(New Entity(entity.Id)).Size
                                Dim expectedSize = authored.Runtime.Worlds.ActiveWorld.World.GetComponent(Of SpriteComponent)(New Entity(entity.Id)).Size
                                If savedSize <> expectedSize AndAlso (savedSize < 0.05F OrElse savedSize > 16.0F) Then
                                    Throw New InvalidDataException("Saved decorative sprite size is outside its runtime bounds.")
                                End If
                                dynamicFields = {"Visible", "Size"}
                            End If
                        Case "ScriptComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of ScriptComponent)(expectedNode.ToJsonString(), options)))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of ScriptComponent)(savedNode.ToJsonString(), options)))
                        Case "GameSoundsComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of GameSoundsComponent)(expectedNode.ToJsonString(), options)))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of GameSoundsComponent)(savedNode.ToJsonString(), options)))
                        ' These three share one branch and choose the target type at runtime.
                        Case "EnemyComponent", "NpcComponent", "PlayerMovementComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            Dim targetType = If(authoredComponent.Key = "EnemyComponent", GetType(EnemyComponent),
                                If(authoredComponent.Key = "NpcComponent", GetType(NpcComponent), GetType(PlayerMovementComponent)))
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(expectedNode.ToJsonString(), targetType, options), targetType))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(savedNode.ToJsonString(), targetType, options), targetType))
                        Case "HealthComponent"
                            dynamicFields = {"Current"}
                        Case "WeaponComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of WeaponComponent)(expectedNode.ToJsonString(), options)))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of WeaponComponent)(savedNode.ToJsonString(), options)))
                            ' Ammunition counts always change in play. In scripted levels the
                            ' script-changeable weapon fields are also ignored after
                            ' CheckScriptedWeapon bounds them.
                            dynamicFields = {"MagazineAmmo", "ReserveAmmo"}
                            If savedScripted Then
                                CheckScriptedWeapon(probe.GetComponent(Of WeaponComponent)(New Entity(entity.Id)))
                                dynamicFields = dynamicFields.Concat(ScriptedWeaponFields).ToArray()
                            End If
                        ' Every weapon owned at the start must still be owned. Weapons can be
                        ' gained but not lost. The comparison then ignores selection, per-weapon
                        ' ammunition and ownership, while weapon ids, order and other settings
                        ' must still match.
                        Case "WeaponLoadoutComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            Dim authoredLoadout = JsonSerializer.Deserialize(Of WeaponLoadoutComponent)(expectedNode.ToJsonString(), options)
                            Dim savedLoadout = probe.GetComponent(Of WeaponLoadoutComponent)(New Entity(entity.Id))
                            For Each authoredWeapon In authoredLoadout.Weapons
                                If authoredWeapon.Owned AndAlso Not savedLoadout.Weapons.Any(
                                    Function(weapon) weapon.Id = authoredWeapon.Id AndAlso weapon.Owned) Then
                                    Throw New InvalidDataException("Saved loadout lost a starting weapon.")
                                End If
                            Next
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(authoredLoadout))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(savedLoadout))
                            ' Fields are removed here directly, so dynamicFields stays empty for
                            ' this component.
                            For Each runtimeLoadout In {expectedNode, savedNode}
                                RemoveField(runtimeLoadout, NameOf(WeaponLoadoutComponent.SelectedWeaponId))
                                For Each weapon In DirectCast(runtimeLoadout("Weapons"), JsonArray)
                                    RemoveField(weapon, "MagazineAmmo")
                                    RemoveField(weapon, "ReserveAmmo")
                                    RemoveField(weapon, "Owned")
                                    If savedScripted Then
                                        For Each fieldName In ScriptedWeaponFields
                                            RemoveField(weapon, fieldName)
                                        Next
                                    End If
                                Next
                            Next
                            If savedScripted Then
                                For Each savedWeapon In savedLoadout.Weapons
                                    CheckScriptedWeapon(savedWeapon)
                                Next
                            End If
                        Case "InventoryComponent"
                            dynamicFields = {"Keys"}
                        Case "PickupComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of PickupComponent)(expectedNode.ToJsonString(), options)))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of PickupComponent)(savedNode.ToJsonString(), options)))
                            dynamicFields = {"Collected"}
                            ' Collected may change. Ammo and weapon pickups may also shrink but
                            ' never grow. Example: authored 30 and saved 12 passes, saved 40
                            ' fails.
                            Dim savedPickup = probe.GetComponent(Of PickupComponent)(New Entity(entity.Id))
                            If savedPickup.Kind = PickupKind.Ammo OrElse savedPickup.Kind = PickupKind.Weapon Then
                                Dim authoredPickup = authored.Runtime.Worlds.ActiveWorld.World.GetComponent(Of PickupComponent)(New Entity(entity.Id))
                                If savedPickup.Amount > authoredPickup.Amount Then
                                    Throw New InvalidDataException("Saved ammo pickup amount exceeds its source.")
                                End If
                                dynamicFields = {"Collected", "Amount"}
                            End If
                        Case "TriggerStateComponent"
                            dynamicFields = {"Latched"}
                        Case "ScriptStateComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of ScriptStateComponent)(expectedNode.ToJsonString(), options)))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of ScriptStateComponent)(savedNode.ToJsonString(), options)))
                            dynamicFields = {"Values", "PendingSignals"}
                        Case "DoorComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of DoorComponent)(expectedNode.ToJsonString(), options)))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of DoorComponent)(savedNode.ToJsonString(), options)))
                            dynamicFields = {"IsOpen"}
                        Case "CheckpointComponent"
                            dynamicFields = {"Activated"}
                        Case "EnemyAwarenessComponent"
                            dynamicFields = {"HasTarget", "TargetX", "TargetY", "TargetFeet", "RemainingMemory"}
                        Case "ArmorComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of ArmorComponent)(expectedNode.ToJsonString(), options)))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of ArmorComponent)(savedNode.ToJsonString(), options)))
                            dynamicFields = {"Current"}
                        ' Decals are runtime data and are ignored in the comparison, but they are
                        ' first validated against the map's width and height.
                        Case "ImpactDecalsComponent"
                            probe.GetComponent(Of ImpactDecalsComponent)(New Entity(entity.Id)).Validate(
                                authored.Level.Map.Width, authored.Level.Map.Height)
                            dynamicFields = {"Decals"}
                        Case "NpcStateComponent"
                            Dim options = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
                            expectedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of NpcStateComponent)(expectedNode.ToJsonString(), options)))
                            savedNode = JsonNode.Parse(JsonSerializer.Serialize(
                                JsonSerializer.Deserialize(Of NpcStateComponent)(savedNode.ToJsonString(), options)))
                            dynamicFields = {"HomeSet", "HomeX", "HomeY", "HomeFeet", "Mode", "Timer",
                                             "TargetX", "TargetY", "TargetFeet", "LastHealth", "Seed"}
                        Case "MovingPlatformStateComponent"
                            dynamicFields = {"Progress", "Returning", "WaitRemaining"}
                        ' Only pushable bodies may carry velocity in a save; other bodies must
                        ' keep their authored values.
                        Case "RigidBodyStateComponent"
                            If probe.GetComponent(Of RigidBodyComponent)(New Entity(entity.Id)).Motion =
                               BodyMotion.Pushable Then
                                dynamicFields = {"VelocityX", "VelocityY", "VelocityZ"}
                            End If
                        ' Each matching rule below overwrites dynamicFields, so the last rule that
                        ' applies wins. Moving enemies and NPCs also free their rotation ry. The
                        ' field names are lower-case, and RemoveField matches them ignoring case.
                        Case "TransformComponent"
                            If ScriptTransaction.IsDecoration(probe, New Entity(entity.Id)) Then
                                Dim transform = probe.GetComponent(Of TransformComponent)(New Entity(entity.Id))
                                ' A moved decoration must still stand at a position the map
                                ' accepts.
                                ScriptTransaction.ValidatePosition(authored.Level.Map, transform.Px, transform.Py, transform.Pz)
                                dynamicFields = {"px", "py", "pz"}
                            End If
                            Dim rigid As RigidBodyComponent = Nothing
                            If probe.TryGetComponent(New Entity(entity.Id), rigid) AndAlso rigid.Motion = BodyMotion.Pushable Then
                                dynamicFields = {"px", "py", "pz"}
                            End If
                            Dim platform As MovingPlatformComponent = Nothing
                            ' A platform must sit on its route: the start plus Offset times
                            ' Progress, with offset Y applied to Pz and Z to Py, within 0.002.
                            ' Example: start (4, 6, 0), offset X 2 and progress 0.5 require Px
                            ' within 0.002 of 5.
                            If probe.TryGetComponent(New Entity(entity.Id), platform) Then
                                Dim state = probe.GetComponent(Of MovingPlatformStateComponent)(New Entity(entity.Id))
                                Dim start = authored.Runtime.Worlds.ActiveWorld.World.GetComponent(Of TransformComponent)(New Entity(entity.Id))
                                Dim offset = platform.Offset() * state.Progress
                                Dim actualTransform = probe.GetComponent(Of TransformComponent)(New Entity(entity.Id))
                                If Math.Abs(actualTransform.Px - start.Px - offset.X) > 0.002F OrElse
                                   Math.Abs(actualTransform.Py - start.Py - offset.Z) > 0.002F OrElse
                                   Math.Abs(actualTransform.Pz - start.Pz - offset.Y) > 0.002F Then
                                    Throw New InvalidDataException("Saved platform position does not match its authored route.")
                                End If
                                dynamicFields = {"px", "py", "pz"}
                            End If
                            Dim enemy As EnemyComponent = Nothing
                            If probe.TryGetComponent(New Entity(entity.Id), enemy) AndAlso enemy.CanMove Then
                                dynamicFields = {"px", "py", "pz", "ry"}
                            End If
                            If probe.HasComponent(Of NpcComponent)(New Entity(entity.Id)) Then
                                dynamicFields = {"px", "py", "pz", "ry"}
                            End If
                    End Select
                    ' Runtime fields are removed from both sides, so a field missing on one side
                    ' does not cause a mismatch.
                    For Each field In dynamicFields
                        RemoveField(expectedNode, field)
                        RemoveField(savedNode, field)
                    Next
                    If Not JsonNode.DeepEquals(expectedNode, savedNode) Then
                        Throw New InvalidDataException($"Saved {item.Name}: {authoredComponent.Key} changed authored settings or assets.")
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Besides the weapon's own validation, damage must be 0 to 10000, range greater than 0 up
        ''' to 200, and shot interval 0.05 to 10.
        ''' </summary>
        Private Shared Sub CheckScriptedWeapon(weapon As WeaponComponent)
            weapon.Validate()
            If weapon.Damage < 0 OrElse weapon.Damage > 10000 OrElse
               weapon.Range <= 0 OrElse weapon.Range > 200.0F OrElse
               weapon.ShotInterval < 0.05F OrElse weapon.ShotInterval > 10.0F Then
                Throw New InvalidDataException($"Saved weapon '{weapon.Id}' settings are outside their scripted bounds.")
            End If
        End Sub

        ''' <summary>
        ''' Removes every property whose name matches ignoring case. The names are copied with
        ''' ToArray first, because removing from the object while enumerating it would throw. A
        ''' non-object node becomes a load error.
        ''' </summary>
        Private Shared Sub RemoveField(node As JsonNode, name As String)
            Dim targetObject = TryCast(node, JsonObject)
            If targetObject Is Nothing Then Throw New InvalidDataException("Saved component must be an object.")
            For Each field In targetObject.Select(Function(pair) pair.Key).Where(
                Function(fieldName) String.Equals(fieldName, name, StringComparison.OrdinalIgnoreCase)).ToArray()
                targetObject.Remove(field)
            Next
        End Sub

        ''' <summary>
        ''' Checks that the restored checkpoint is physically consistent. The combat session must
        ''' report the player at the named checkpoint with the level incomplete. Enemies and NPCs
        ''' need floor and headroom. Pursuit targets must be walkable. No rigid body may intrude
        ''' into a solid actor, and no two solid actors may overlap.
        ''' </summary>
        Private Sub ValidateCheckpointPose(run As GameLevelRun, checkpoint As SavedCheckpointState)
            Dim world = run.Runtime.Worlds.ActiveWorld.World, map = run.Level.Map
            If Not run.Combat.IsAtCheckpoint(checkpoint.Label) OrElse run.Combat.IsComplete Then
                Throw New InvalidDataException("Saved pose is not at an activated checkpoint.")
            End If
            ' The player is modelled as a body of radius 0.2 and height 1.5. The same size is used
            ' for pursuit targets below.
            Dim solids As New List(Of ActorBody) From {
                New ActorBody With {
                    .X = run.Player.X, .Y = run.Player.Y, .Feet = run.Player.FeetHeight,
                    .Radius = 0.2F, .Height = 1.5F
                }
            }
            ' Only closed doors block.
            For Each door In world.Query(Of DoorComponent)().Where(Function(item) Not item.Item2.IsOpen)
                solids.Add(DoorBody(door.Item1, door.Item2, world))
            Next
            For Each enemy In world.Query(Of EnemyComponent)()
                Dim transform = world.GetComponent(Of TransformComponent)(enemy.Item1)
                ' Enemy size scales with the transform. Example: radius 0.4 with Sx 2 and Sz -3
                ' gives 0.4 × 3 = 1.2. Feet sit at Pz + 0.5.
                Dim radius = enemy.Item2.Radius * Math.Max(Math.Abs(transform.Sx), Math.Abs(transform.Sz))
                Dim height = enemy.Item2.Height * Math.Abs(transform.Sy)
                If GridBodyController.TryAtFeet(
                    map, transform.Px, transform.Py, transform.Pz + 0.5F, radius, height) Is Nothing Then
                    Throw New InvalidDataException("Saved enemy has no valid floor/headroom.")
                End If
                Dim awareness As EnemyAwarenessComponent = Nothing
                If world.TryGetComponent(enemy.Item1, awareness) AndAlso awareness.HasTarget AndAlso
                   GridBodyController.TryAtFeet(
                       map, awareness.TargetX, awareness.TargetY, awareness.TargetFeet, 0.2F, 1.5F) Is Nothing Then
                    Throw New InvalidDataException("Saved pursuit target is outside the walkable world.")
                End If
                ' Dead enemies must still stand on valid floor but are not added as solids.
                If world.GetComponent(Of HealthComponent)(enemy.Item1).Current > 0 Then
                    solids.Add(New ActorBody With {
                        .X = transform.Px, .Y = transform.Py, .Feet = transform.Pz + 0.5F,
                        .Radius = radius, .Height = height
                    })
                End If
            Next
            For Each npc In world.Query(Of NpcComponent)()
                Dim transform = world.GetComponent(Of TransformComponent)(npc.Item1)
                Dim radius = NpcBrain.BodyRadius(npc.Item2, transform)
                Dim height = NpcBrain.BodyHeight(npc.Item2, transform)
                If GridBodyController.TryAtFeet(
                    map, transform.Px, transform.Py, transform.Pz + 0.5F, radius, height) Is Nothing Then
                    Throw New InvalidDataException("Saved NPC has no valid floor/headroom.")
                End If
                If world.GetComponent(Of HealthComponent)(npc.Item1).Current > 0 Then
                    solids.Add(New ActorBody With {
                        .X = transform.Px, .Y = transform.Py, .Feet = transform.Pz + 0.5F,
                        .Radius = radius, .Height = height
                    })
                End If
            Next
            ' Rigid bodies are validated against the map first, then tested against every solid.
            RigidBodyGeometry.ValidateRuntime(map, world)
            For Each item In world.Query(Of RigidBodyComponent)()
                Dim body = RigidBodyGeometry.Bounds(world.GetComponent(Of TransformComponent)(item.Item1), item.Item2)
                For Each solid In solids
                    ' Axis-aligned overlap with 0.04 of slack on every axis, so bodies that merely
                    ' touch pass. Example: X extents 0.5 and 0.2 with centres 0.68 apart gives
                    ' 0.68 < 0.66, which is false, so there is no overlap.
                    If Math.Abs(body.X - solid.X) < body.ExtentX + solid.ExtentX - 0.04F AndAlso
                       Math.Abs(body.Y - solid.Y) < body.ExtentY + solid.ExtentY - 0.04F AndAlso
                       body.Feet + body.Height > solid.Feet + 0.04F AndAlso
                       solid.Feet + solid.Height > body.Feet + 0.04F Then
                        Throw New InvalidDataException("Saved physics box overlaps a solid actor.")
                    End If
                Next
            Next
            ' Each unordered pair of solids is tested once. The slack here is 0.001.
            For first = 0 To solids.Count - 1
                For second As Integer = first + 1 To solids.Count - 1
                    Dim left = solids(first), right = solids(second)
                    If Math.Abs(left.X - right.X) < left.ExtentX + right.ExtentX - 0.001F AndAlso
                       Math.Abs(left.Y - right.Y) < left.ExtentY + right.ExtentY - 0.001F AndAlso
                       left.Feet + left.Height > right.Feet + 0.001F AndAlso
                       right.Feet + right.Height > left.Feet + 0.001F Then
                        Throw New InvalidDataException("Saved solid actors overlap.")
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Builds a door's blocking box from its scaled size. Ry is rounded to an integer, and any
        ''' angle not divisible by 180 swaps width and depth. Example: Ry 90 swaps, 180 does not,
        ''' and 45 also swaps.
        ''' </summary>
        Private Shared Function DoorBody(entity As Entity, door As DoorComponent, world As ECS.World) As ActorBody
            Dim transform = world.GetComponent(Of TransformComponent)(entity)
            Dim rotated = CInt(transform.Ry) Mod 180 <> 0
            Return New ActorBody With {
                .X = transform.Px, .Y = transform.Py,
                .Feet = transform.Pz + 0.5F,
                .Height = door.Height * transform.Sy,
                .Width = If(rotated, door.Depth * transform.Sz, door.Width * transform.Sx),
                .Depth = If(rotated, door.Width * transform.Sx, door.Depth * transform.Sz)
            }
        End Function

        ''' <summary>
        ''' Carries a validated save, its resumed run and its summary. Whoever receives it owns Run
        ''' and must either dispose it or attach it.
        ''' </summary>
        Private Class PreparedProgress
            Public Data As GameProgressData
            Public Run As GameLevelRun
            Public Info As GameProgressInfo
        End Class
    End Class
End Namespace
