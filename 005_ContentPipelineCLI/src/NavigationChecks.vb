' Runs self-checking navigation and pursuit scenarios against the engine. Each scenario builds a
' small grid map and scene, steps a combat session in 0.1-second ticks, and throws an Exception
' when positions, counts or flags differ from what it expects. Floor, LadderMap, SceneWithEnemy
' and RunFor supply the maps, a scene with a player spawn (entity 1) and a moving enemy (entity
' 2), and a fresh runtime with its CombatSession. Several scenarios snapshot the ECS world into
' the scene and round-trip it through JSON, to confirm that pose and pursuit memory survive a
' reload. Run calls every scenario in a fixed order and then checks how EnemyComponent validates
' its settings.
Imports System.IO
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports TaldaNex.Engine.Core.World.Grid.Serialization
Imports TaldaNex.Engine.Core.VFS

''' <summary>
''' Run is the only Public member, so every scenario below is reached through it.
''' </summary>
Friend Module NavigationChecks

    ''' <summary>
    ''' Each scenario throws on its first failed check, so a later scenario runs only if every
    ''' earlier one passed. Stairs runs once per quarter turn so the stair flight is exercised in
    ''' all four facings.
    ''' </summary>
    Public Sub Run()
        DetourAndMemory()
        DoorsAndActors()
        CheckpointPursuit()
        GuardOcclusion()
        StairShortcutActor()
        Ladders()
        Reachability()
        For Each quarter In {0, 90, 180, 270}
            Stairs(quarter)
        Next
        ' Each instance moves one field away from its default to a value that this check expects
        ' Validate to reject. Only InvalidDataException is caught, so reaching the Throw means the
        ' value was accepted, and any other exception type propagates out of Run.
        For Each bad In {
            New EnemyComponent With {.MoveSpeed = Single.NaN},
            New EnemyComponent With {.MoveSpeed = 0},
            New EnemyComponent With {.RunSpeed = 11},
            New EnemyComponent With {.DetectionRange = -1},
            New EnemyComponent With {.MemoryDuration = 31},
            New EnemyComponent With {.PreferredDistance = -1}}
            Try
                bad.Validate()
                Throw New Exception("Invalid pursuit settings were accepted")
            Catch ex As InvalidDataException
            End Try
        Next

        ' Old content stays stationary unless authors deliberately enable movement.
        Dim stationary = JsonSerializer.Deserialize(Of EnemyComponent)("{""Damage"":10}")
        ' The JSON sets only Damage, so CanMove keeps the type's default. Validate must accept
        ' that default, and the default must leave the enemy stationary.
        stationary.Validate()
        If stationary.CanMove Then
            Throw New Exception("Old stationary enemies changed behavior without an authored opt-in")
        End If
    End Sub

    ''' <summary>
    ''' Creates a single "Floor" layer and paints floor over the inclusive rectangle from (0,0) to
    ''' (width-1,height-1). For example, Floor(8, 8) covers cells 0 through 7 on both axes. Later
    ''' Apply calls paint walls or other brushes over this base.
    ''' </summary>
    Private Function Floor(width As Integer, height As Integer) As GridMap
        Dim map = New GridMap(width, height)
        map.AddLayer("Floor")
        WorldBuilding.Apply(map, 0, WorldBrush.Floor, 0, 0, width - 1, height - 1, Nothing, 0, Nothing, Nothing)
        Return map
    End Function

    ''' <summary>
    ''' The player spawn is added first, so Entities(0) is the spawn and Entities(1) is the enemy.
    ''' The awareness component is seeded with the target and 30 seconds of memory, so pursuit
    ''' starts on the first tick without any detection step. TargetFeet is the elevation plus 0.5,
    ''' giving 0.5 on layer 0 and 3.5 on layer 3, which matches the feet heights the ladder and
    ''' stair checks expect.
    ''' </summary>
    Private Function SceneWithEnemy(x As Single, y As Single,
        targetX As Single, targetY As Single,
        Optional elevation As Integer = 0,
        Optional targetElevation As Integer = 0) As Scene
        Dim scene = New Scene("Pursuit")
        scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, targetX, targetY, targetElevation))
        Dim enemy = GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 2, x, y, elevation)
        ' This assignment replaces the component entry that CreateItem made under the same key, so
        ' these movement and pursuit settings are the ones the runtime reads.
        enemy.Components("EnemyComponent") = New EnemyComponent With {
            .CanMove = True,
            .MoveSpeed = 1.5F,
            .AttackRange = 0.1F,
            .MemoryDuration = 30,
            .DetectionRange = 20,
            .PreferredDistance = 0.7F
        }
        enemy.Components("EnemyAwarenessComponent") = New EnemyAwarenessComponent With {
            .HasTarget = True,
            .TargetX = targetX,
            .TargetY = targetY,
            .TargetFeet = targetElevation + 0.5F,
            .RemainingMemory = 30
        }
        scene.Entities.Add(enemy)
        Return scene
    End Function

    ''' <summary>
    ''' Every call creates a new EngineRuntime and activates a world built from the scene passed in.
    ''' Scenarios call it again after reloading a scene to get a world that holds only the reloaded
    ''' state. The CombatSession ties that runtime to the given map and player controller.
    ''' </summary>
    Private Function RunFor(map As GridMap, scene As Scene, player As GridPlayerController) _
        As (Runtime As EngineRuntime, Combat As CombatSession)
        Dim runtime = New EngineRuntime()
        runtime.CreateAndActivateWorld("Pursuit", scene)
        Return (runtime, New CombatSession(runtime, map, player, Nothing, Nothing))
    End Function

    ''' <summary>
    ''' A wall in column 3 spanning y 0 to 5 separates the enemy at (1.5,3.5) from the player at
    ''' (5.5,3.5). The only way around is through rows 6 and 7.
    ''' </summary>
    Private Sub DetourAndMemory()
        Dim map = Floor(8, 8)
        WorldBuilding.Apply(map, 0, WorldBrush.Wall, 3, 0, 3, 5, Nothing, 0, Nothing, Nothing)
        Dim scene = SceneWithEnemy(1.5F, 3.5F, 5.5F, 3.5F)
        Dim player = New GridPlayerController(map, 5.5F, 3.5F, 0, 0, 0, Nothing, Nothing)
        Dim run = RunFor(map, scene, player)
        ' The transform is fetched once and read after each tick, so these checks depend on
        ' Advance updating this same component instance.
        Dim transform = run.Runtime.Worlds.ActiveWorld.World.GetComponent(Of TransformComponent)(New Entity(2))

        ' A paused runtime must leave the enemy's position exactly unchanged after a tick.
        run.Runtime.IsPaused = True
        run.Combat.Advance(0.1F)
        If transform.Px <> 1.5F OrElse transform.Py <> 3.5F Then Throw New Exception("Paused enemy moved")
        run.Runtime.IsPaused = False

        Dim wentAround = False
        ' 130 ticks give 13 seconds of simulation. A body centre inside column 3 (x between 3.1
        ' and 3.9) while below y 6.35 counts as passing through the wall. Going above y 6.35 means
        ' the enemy used the open rows.
        For tick = 1 To 130
            run.Combat.Advance(0.1F)
            If transform.Px > 3.1F AndAlso transform.Px < 3.9F AndAlso transform.Py < 6.35F Then
                Throw New Exception("Pursuit crossed a wall")
            End If
            If transform.Py > 6.35F Then wentAround = True
        Next
        ' Besides taking the detour, the enemy must finish at x of at least 4.8, which is on the
        ' player's side of the wall.
        If Not wentAround OrElse transform.Px < 4.8F Then
            Throw New Exception("Enemy did not route around the wall")
        End If

        ' Memory is cut to 0.01 seconds so it runs out within the next 0.1-second tick, and
        ' DetectionRange is cut to 0.1 so the target cannot be picked up again. A full-height wall
        ' in column 4 is also painted onto the shared map. After one tick the enemy must have no
        ' target and must not have moved.
        Dim awareness = run.Runtime.Worlds.ActiveWorld.World.GetComponent(Of EnemyAwarenessComponent)(New Entity(2))
        awareness.RemainingMemory = 0.01F
        run.Runtime.Worlds.ActiveWorld.World.GetComponent(Of EnemyComponent)(New Entity(2)).DetectionRange = 0.1F
        WorldBuilding.Apply(map, 0, WorldBrush.Wall, 4, 0, 4, 7, Nothing, 0, Nothing, Nothing)
        Dim startX = transform.Px
        Dim startY = transform.Py
        run.Combat.Advance(0.1F)
        If awareness.HasTarget OrElse transform.Px <> startX OrElse transform.Py <> startY Then
            Throw New Exception("Enemy pursued after sight memory expired")
        End If

        ' This reuses the unsnapshotted scene, so the enemy spawns again at (1.5,3.5) with seeded
        ' awareness. The map now has the full column 4 wall, which cuts every route to the player
        ' at x 5.5, so the enemy must stay exactly at its spawn point.
        Dim sealed = RunFor(map, scene, New GridPlayerController(map, 5.5F, 3.5F, 0, 0, 0, Nothing, Nothing))
        For tick = 1 To 20
            sealed.Combat.Advance(0.1F)
        Next
        Dim lockedInRoom = sealed.Runtime.Worlds.ActiveWorld.World.GetComponent(Of TransformComponent)(New Entity(2))
        If lockedInRoom.Px <> 1.5F OrElse lockedInRoom.Py <> 3.5F Then
            Throw New Exception("Unreachable enemy teleported or drifted into a wall")
        End If
    End Sub

    ''' <summary>
    ''' Walls in columns 2 and 4 leave a one-cell corridor at x 3. A door at (3.5,3.5) sits between
    ''' the enemy at y 5.5 and the player at y 1.5.
    ''' </summary>
    Private Sub DoorsAndActors()
        Dim map = Floor(7, 8)
        WorldBuilding.Apply(map, 0, WorldBrush.Wall, 2, 0, 2, 7, Nothing, 0, Nothing, Nothing)
        WorldBuilding.Apply(map, 0, WorldBrush.Wall, 4, 0, 4, 7, Nothing, 0, Nothing, Nothing)
        Dim scene = SceneWithEnemy(3.5F, 5.5F, 3.5F, 1.5F)
        scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Door, 3, 3.5F, 3.5F, 0))
        Dim player = New GridPlayerController(map, 3.5F, 1.5F, 0, 0, 0, Nothing, Nothing)
        Dim run = RunFor(map, scene, player)
        Dim world = run.Runtime.Worlds.ActiveWorld.World
        Dim enemy = world.GetComponent(Of TransformComponent)(New Entity(2))

        For tick = 1 To 20
            run.Combat.Advance(0.1F)
        Next
        ' After 2 seconds the enemy must not have passed the 3.9124 line toward the player, and no
        ' door may be open.
        If enemy.Py < 3.9124F OrElse run.Combat.DoorsOpen <> 0 Then
            Throw New Exception("Enemy passed through a closed door")
        End If

        ' The "gold" key is added to the player entity's inventory. Four player steps, each
        ' followed by a combat tick, then come before the door check. After 3 more seconds exactly
        ' one door must be open and the enemy must be north of y 3.8.
        world.GetComponent(Of InventoryComponent)(New Entity(1)).Keys.Add("gold")
        For tick = 1 To 4
            player.StepMovement(1, 0, 0, 0, 0.1F, False)
            run.Combat.Advance(0.1F)
        Next
        For tick = 1 To 30
            run.Combat.Advance(0.1F)
        Next
        If run.Combat.DoorsOpen <> 1 OrElse enemy.Py > 3.8F Then
            Throw New Exception("Enemy did not use the route after the door opened")
        End If

        ' This scene has no door, so the corridor is open. Entity 3 starts at y 4.5 and entity 2
        ' at y 5.5, both moving toward the player at y 1.5. The guard sets CanMove, AttackRange
        ' and PreferredDistance, and keeps every other field at its default.
        scene = SceneWithEnemy(3.5F, 5.5F, 3.5F, 1.5F)
        Dim guard = GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 3, 3.5F, 4.5F, 0)
        guard.Components("EnemyComponent") = New EnemyComponent With {.CanMove = True, .AttackRange = 0.1F, .PreferredDistance = 0.7F}
        scene.Entities.Add(guard)
        player = New GridPlayerController(map, 3.5F, 1.5F, 0, 0, 0, Nothing, Nothing)
        run = RunFor(map, scene, player)
        world = run.Runtime.Worlds.ActiveWorld.World
        Dim lead = world.GetComponent(Of TransformComponent)(New Entity(2))
        Dim rear = world.GetComponent(Of TransformComponent)(New Entity(3))
        For tick = 1 To 80
            run.Combat.Advance(0.1F)
            ' On every tick the two enemies must stay at least 0.699 apart along y, and entity 3
            ' must stay at least 0.549 from the player. Either gap closing below its limit counts
            ' as an overlap.
            If Math.Abs(lead.Py - rear.Py) < 0.699F OrElse Math.Abs(rear.Py - player.Y) < 0.549F Then
                Throw New Exception("Moving enemies overlapped each other or the player")
            End If
        Next
        If rear.Py > 3 OrElse lead.Py > 4 Then Throw New Exception("Guards did not queue down the corridor")
        Dim defeatedX = lead.Px
        Dim defeatedY = lead.Py
        ' Setting health to 0 marks entity 2 as defeated. One more tick must leave its pose
        ' exactly where it was.
        world.GetComponent(Of HealthComponent)(New Entity(2)).Current = 0
        run.Combat.Advance(0.1F)
        If lead.Px <> defeatedX OrElse lead.Py <> defeatedY Then
            Throw New Exception("Defeated enemy continued moving")
        End If
    End Sub

    ''' <summary>
    ''' There is a single stair cell at (2,2) on layer Z 1. The actor body, with feet at 1.5 and
    ''' centred at y 2.65, stands on the far side of that stair from the player at y 2.25.
    ''' TryUseStair(1) must fail, and the player must not end up past y 2.401.
    ''' </summary>
    Private Sub StairShortcutActor()
        Dim map = Floor(5, 5)
        map.Layers.Add(New GridLayer("Stair", 5, 5, 1))
        map.Layers.Single(Function(layer) layer.Z = 1).SetCell(2, 2, New Cell With {.Primitive = CellPrimitiveType.Stair})
        Dim player = New GridPlayerController(map, 2.5F, 2.25F, 1, 0, 0, Nothing, Nothing)
        player.SetActorObstacles({New ActorBody With {.X = 2.5F, .Y = 2.65F, .Feet = 1.5F, .Radius = 0.05F, .Height = 0.5F}})
        If player.TryUseStair(1) OrElse player.Y > 2.401F Then
            Throw New Exception("Stair shortcut teleported through a moving actor")
        End If
    End Sub

    ''' <summary>
    ''' There are no walls here. Entities(1) is the enemy because the spawn was added first; it gets
    ''' AttackRange 8, while the guard between them gets AttackRange 0.1. The living guard at y 3.5
    ''' sits on the line from the enemy at y 5.5 to the player at y 1.5.
    ''' </summary>
    Private Sub GuardOcclusion()
        Dim map = Floor(7, 8)
        Dim scene = SceneWithEnemy(3.5F, 5.5F, 3.5F, 1.5F)
        scene.Entities(1).Components("EnemyComponent") = New EnemyComponent With {.AttackRange = 8}
        Dim guard = GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 3, 3.5F, 3.5F, 0)
        guard.Components("EnemyComponent") = New EnemyComponent With {.AttackRange = 0.1F}
        scene.Entities.Add(guard)
        Dim run = RunFor(map, scene, New GridPlayerController(map, 3.5F, 1.5F, 0, 0, 0, Nothing, Nothing))

        For tick = 1 To 20
            run.Combat.Advance(0.1F)
        Next
        ' After 2 seconds the player must still have full health.
        If run.Combat.Health <> 100 Then Throw New Exception("Enemy attacked through another living guard")

        ' Once the guard is defeated, a single tick must cost the player exactly 10 health, which
        ' shows the line of sight is now open.
        run.Runtime.Worlds.ActiveWorld.World.GetComponent(Of HealthComponent)(New Entity(3)).Current = 0
        run.Combat.Advance(0.1F)
        If run.Combat.Health <> 90 Then Throw New Exception("Defeated guard still blocked enemy sight")
    End Sub

    ''' <summary>
    ''' Builds a real project in a uniquely named temp folder and packages it. The package is
    ''' mounted through the VFS and played as a campaign, checking that a checkpoint restores a
    ''' moving enemy that is midway up a stair flight.
    ''' </summary>
    Private Sub CheckpointPursuit()
        Dim tempRoot = Path.Combine(Path.GetTempPath(), "cr_pursuit_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = GameProjectSession.Create(Path.Combine(tempRoot, "Game.crproject"), "Pursuit checkpoint")
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
            Dim map = Floor(10, 10)
            map.Layers.Add(New GridLayer("Upper", 10, 10, 3))
            WorldBuilding.Apply(map, 3, WorldBrush.Floor, 0, 0, 9, 9, Nothing, 0, Nothing, Nothing)
            ' A stair flight at (4,4) on the ground links to the upper layer at Z 3. The enemy
            ' starts just below it at (4.5,3.5). The target and the checkpoint (entity 3) are both
            ' on the upper layer near y 8.5.
            WorldBuilding.Apply(map, 0, WorldBrush.StairFlight, 4, 4, 4, 4, Nothing, 0, Nothing, Nothing)
            Dim scene = SceneWithEnemy(4.5F, 3.5F, 4.5F, 8.5F, targetElevation:=3)
            scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 3, 5.5F, 8.5F, 3))
            Dim document = session.Documents(session.Project.StartingLevel)
            document.Map = map
            document.Scene = scene
            Dim package = GameProjectBuilder.Build(session, Nothing)
            Dim fileSystem = New SimpleVfs()
            fileSystem.Mount("proj", package)
            Try
                Dim campaign = GameCampaign.Open(fileSystem, "proj", Nothing)
                ' Eight ticks start the climb, and two player steps each followed by a tick then
                ' come before the capture check. By this point a checkpoint must exist, and the
                ' enemy must be partway up, with Pz strictly between 0 and 3.
                For index = 1 To 8
                    campaign.Current.Combat.Advance(0.1F)
                Next
                For index = 1 To 2
                    campaign.Current.Player.StepMovement(0, -1, 0, 0, 0.1F, False)
                    campaign.Current.Combat.Advance(0.1F)
                Next
                Dim previousWorld = campaign.Current.Runtime.Worlds.ActiveWorld.World
                Dim enemy = previousWorld.GetComponent(Of TransformComponent)(New Entity(2))
                Dim savedX = enemy.Px, savedY = enemy.Py, savedZ = enemy.Pz
                If Not campaign.HasCheckpoint OrElse savedZ <= 0 OrElse savedZ >= 3 Then
                    Throw New Exception("Checkpoint did not capture an enemy on the stairs")
                End If
                ' Progress is written with the package fingerprint. The old world is then changed
                ' on purpose: the enemy is killed, moved to the upper floor and loses its target.
                ' A correct restore can therefore be told apart from stale state.
                Dim progressPath = Path.Combine(tempRoot, "progress.crsave")
                Dim fingerprint = GameProgressStore.Fingerprint(package)
                GameProgressStore.Write(progressPath, campaign.CaptureProgress(fingerprint), False)
                previousWorld.GetComponent(Of HealthComponent)(New Entity(2)).Current = 0
                enemy.Px = 8.5F
                enemy.Py = 8.5F
                enemy.Pz = 3
                previousWorld.GetComponent(Of EnemyAwarenessComponent)(New Entity(2)).HasTarget = False
                ' A fresh campaign is opened and the saved progress is loaded into it. The pause
                ' is cleared explicitly before any tick. The enemy's pose must match the saved
                ' values exactly, one enemy must be alive, and its target must be kept.
                campaign = GameCampaign.Open(fileSystem, "proj", Nothing)
                campaign.LoadProgress(progressPath, fingerprint)
                campaign.Current.Runtime.IsPaused = False
                Dim world = campaign.Current.Runtime.Worlds.ActiveWorld.World
                enemy = world.GetComponent(Of TransformComponent)(New Entity(2))
                If enemy.Px <> savedX OrElse enemy.Py <> savedY OrElse enemy.Pz <> savedZ OrElse
                   campaign.Current.Combat.EnemiesAlive <> 1 OrElse
                   Not world.GetComponent(Of EnemyAwarenessComponent)(New Entity(2)).HasTarget Then
                    Throw New Exception("Checkpoint lost moving enemy pose, health or pursuit memory")
                End If
                ' Eight more seconds must be enough for the restored enemy to reach the upper
                ' floor at Pz 3.
                For index = 1 To 80
                    campaign.Current.Combat.Advance(0.1F)
                Next
                If Math.Abs(enemy.Pz - 3) > 0.001F Then
                    Throw New Exception("Restored moving enemy failed to finish its stair route")
                End If
                ' RestartFromEntry must drop the checkpoint and put the enemy back at ground
                ' height.
                campaign.RestartFromEntry()
                If campaign.HasCheckpoint OrElse
                   campaign.Current.Runtime.Worlds.ActiveWorld.World.GetComponent(Of TransformComponent)(New Entity(2)).Pz <> 0 Then
                    Throw New Exception("Entry restart retained moving-enemy progress")
                End If
            Finally
                ' The unmount sits in the inner Finally, so the package is released even when a
                ' check throws.
                fileSystem.Unmount("proj")
            End Try
        Finally
            ' The folder is deleted only when its full path lies under the temp directory. A
            ' separator is appended to the temp path first, so a sibling folder whose name merely
            ' begins with the same text, such as "Temp2" next to "Temp", does not match the
            ' prefix.
            Dim fullRoot = Path.GetFullPath(tempRoot)
            Dim tempBoundary = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath())) & Path.DirectorySeparatorChar
            If fullRoot.StartsWith(tempBoundary, StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(fullRoot) Then
                Directory.Delete(fullRoot, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fully floored ground layer and a fully floored upper layer at Z 3, with nothing
    ''' joining them.
    ''' </summary>
    Private Function LadderMap() As GridMap
        Dim map = Floor(10, 10)
        map.Layers.Add(New GridLayer("Upper", 10, 10, 3))
        WorldBuilding.Apply(map, 3, WorldBrush.Floor, 0, 0, 9, 9, Nothing, 0, Nothing, Nothing)
        Return map
    End Function

    Private Sub Ladders()
        Dim map = LadderMap()
        ' The upper floor is intentionally unreachable without the ladder.
        Dim grounded = New GridNavigation(map, 0.2F, 1.5F).FindReachable(5.5F, 5.5F, 0.5F, Nothing)
        If GridNavigation.Contains(grounded, 8.5F, 8.5F, 3.5F) OrElse
           Not GridNavigation.Contains(grounded, 8.5F, 8.5F, 0.5F) Then
            Throw New Exception("Upper floor was reachable without a ladder")
        End If

        ' Both cases must fail with a message containing "floor directly above". The first paints
        ' a ladder from the top layer, Z 3. The second paints one on the ground at (9,9) after
        ' that cell on the upper layer has been cleared to an empty Cell. Any other exception, or
        ' a different message, propagates.
        For Each invalid In {
            (3, 2, 2, "floor directly above"),
            (0, 9, 9, "floor directly above")}
            Dim candidate = LadderMap()
            If invalid.Item1 = 0 Then candidate.Layers.Single(Function(l) l.Z = 3).SetCell(9, 9, New Cell)
            Try
                WorldBuilding.Apply(candidate, invalid.Item1, WorldBrush.Ladder, invalid.Item2, invalid.Item3, invalid.Item2, invalid.Item3, Nothing, 0, Nothing, Nothing)
                Throw New Exception("Invalid ladder was accepted")
            Catch ex As ArgumentException When ex.Message.Contains(invalid.Item4)
            End Try
        Next
        ' With a wall already on ground cell (2,2), a ladder at the same cell must be rejected
        ' with "obstructed".
        Dim obstructed = LadderMap()
        WorldBuilding.Apply(obstructed, 0, WorldBrush.Wall, 2, 2, 2, 2, Nothing, 0, Nothing, Nothing)
        Try
            WorldBuilding.Apply(obstructed, 0, WorldBrush.Ladder, 2, 2, 2, 2, Nothing, 0, Nothing, Nothing)
            Throw New Exception("Obstructed ladder shaft was accepted")
        Catch ex As ArgumentException When ex.Message.Contains("obstructed")
        End Try

        ' The first paint must return True and call the change callback at least once. Painting
        ' again on the same cell must return False.
        Dim changes = 0
        If Not WorldBuilding.Apply(map, 0, WorldBrush.Ladder, 2, 2, 2, 2, Nothing, 0, Sub() changes += 1, Nothing) OrElse changes = 0 Then
            Throw New Exception("Ladder brush made no change")
        End If
        If WorldBuilding.Apply(map, 0, WorldBrush.Ladder, 2, 2, 2, 2, Nothing, 0, Nothing, Nothing) Then
            Throw New Exception("Repeated ladder brush was not idempotent")
        End If

        ' After a JSON round trip, both ends of the ladder, ground and Z 3 at (2,2), must still
        ' carry the Portal flag.
        map = GridMapJson.Deserialize(GridMapJson.Serialize(map))
        For Each deck In {0, 3}
            If (map.Layers.Single(Function(l) l.Z = deck).GetCell(2, 2).Flags And CellFlags.Portal) = 0 Then
                Throw New Exception("Ladder link was not saved")
            End If
        Next

        Dim navigation = New GridNavigation(map, 0.2F, 1.5F)
        If Not GridNavigation.Contains(navigation.FindReachable(5.5F, 5.5F, 0.5F, Nothing), 8.5F, 8.5F, 3.5F) Then
            Throw New Exception("Ladder did not make the upper floor reachable")
        End If
        If Not GridNavigation.Contains(navigation.FindReachable(8.5F, 8.5F, 3.5F, Nothing), 7.5F, 7.5F, 0.5F) Then
            Throw New Exception("Ladder did not link back down")
        End If

        ' The path from ground (6.5,6.5) to the upper floor must contain exactly one ViaPortal
        ' point and must end at feet 3.5. The point just before the climb must be at the ladder
        ' cell centre (2.5,2.5) at feet 0.5. A ladderIndex of 0 fails because it means there is no
        ' point before the climb.
        Dim player = New GridPlayerController(map, 6.5F, 6.5F, 0, 0, 0, Nothing, Nothing)
        Dim path = navigation.FindPath(player, 8.5F, 8.5F, 3.5F, Array.Empty(Of ActorBody)())
        If path.Count = 0 OrElse path.Where(Function(point) point.ViaPortal).Count() <> 1 OrElse
           Math.Abs(path.Last().Feet - 3.5F) > 0.001F Then
            Throw New Exception($"Ladder path invalid ({path.Count} points)")
        End If
        Dim ladderIndex = path.FindIndex(Function(point) point.ViaPortal)
        If ladderIndex = 0 OrElse path(ladderIndex - 1).X <> 2.5F OrElse path(ladderIndex - 1).Y <> 2.5F OrElse
           path(ladderIndex).X <> 2.5F OrElse Math.Abs(path(ladderIndex - 1).Feet - 0.5F) > 0.001F Then
            Throw New Exception("Ladder path does not climb at the ladder column")
        End If

        ' Using the portal must fail away from the ladder. At (2.4,2.6), inside cell (2,2), it
        ' must also fail while an actor occupies the upper landing. Once the obstacles are
        ' cleared, the player must climb to feet 3.5 on layer 3, must not climb further, and must
        ' be able to go back down to feet 0.5.
        player = New GridPlayerController(map, 5.5F, 5.5F, 0, 0, 0, Nothing, Nothing)
        If player.TryUsePortal(1) Then Throw New Exception("Player climbed away from a ladder")
        player = New GridPlayerController(map, 2.4F, 2.6F, 0, 0, 0, Nothing, Nothing)
        player.SetActorObstacles({New ActorBody With {.X = 2.5F, .Y = 2.5F, .Feet = 3.5F, .Height = 1.5F, .Radius = 0.3F}})
        If player.TryUsePortal(1) Then Throw New Exception("Player climbed into an occupied landing")
        player.SetActorObstacles(Array.Empty(Of ActorBody)())
        If Not player.TryUsePortal(1) OrElse Math.Abs(player.FeetHeight - 3.5F) > 0.001F OrElse player.LayerZ <> 3 Then
            Throw New Exception("Player could not climb the ladder")
        End If
        If player.TryUsePortal(1) Then Throw New Exception("Player climbed past the top")
        If Not player.TryUsePortal(-1) OrElse Math.Abs(player.FeetHeight - 0.5F) > 0.001F Then
            Throw New Exception("Player could not descend the ladder")
        End If

        ' The enemy starts on the ground at (6.5,6.5), and the target is on the upper floor. After
        ' 12 seconds the enemy must be at Pz 3.
        Dim followed = New GridPlayerController(map, 8.5F, 8.5F, 3, 0, 0, Nothing, Nothing)
        Dim scene = SceneWithEnemy(6.5F, 6.5F, followed.X, followed.Y, targetElevation:=3)
        Dim run = RunFor(map, scene, followed)
        Dim world = run.Runtime.Worlds.ActiveWorld.World
        Dim enemy = world.GetComponent(Of TransformComponent)(New Entity(2))
        For index = 1 To 120
            run.Combat.Advance(0.1F)
        Next
        If Math.Abs(enemy.Pz - 3) > 0.001F Then
            Throw New Exception($"Enemy did not climb the ladder: {enemy.Px}, {enemy.Py}, {enemy.Pz}")
        End If

        ' The world is snapshotted into the scene, which is round-tripped through JSON and loaded
        ' into a new runtime whose player is on the ground. Awareness is then overwritten to
        ' target that player, and within 12 seconds the enemy must come back down to Pz 0.
        Dim restoredPlayer = New GridPlayerController(map, 7.5F, 7.5F, 0, 0, 0, Nothing, Nothing)
        SceneEcsBridge.Snapshot(world, scene)
        scene = SceneSerializer.Deserialize(JsonSerializer.Serialize(scene))
        run = RunFor(map, scene, restoredPlayer)
        world = run.Runtime.Worlds.ActiveWorld.World
        Dim awareness = world.GetComponent(Of EnemyAwarenessComponent)(New Entity(2))
        awareness.HasTarget = True
        awareness.TargetX = restoredPlayer.X
        awareness.TargetY = restoredPlayer.Y
        awareness.TargetFeet = restoredPlayer.FeetHeight
        awareness.RemainingMemory = 30
        enemy = world.GetComponent(Of TransformComponent)(New Entity(2))
        For index = 1 To 120
            run.Combat.Advance(0.1F)
        Next
        If Math.Abs(enemy.Pz) > 0.001F Then
            Throw New Exception($"Enemy did not descend the ladder: {enemy.Px}, {enemy.Py}, {enemy.Pz}")
        End If

        ' EraseLadder must report a change and must clear the Portal flag on every layer at (2,2).
        If Not WorldBuilding.Apply(map, 0, WorldBrush.EraseLadder, 2, 2, 2, 2, Nothing, 0, Nothing, Nothing) OrElse
           map.Layers.Any(Function(l) (l.GetCell(2, 2).Flags And CellFlags.Portal) <> 0) Then
            Throw New Exception("Ladder removal left a link")
        End If

        ' Ladder validation is authoritative: a damaged map with a lone end
        ' cannot enter the runtime as a silent no-op ladder cell.
        Dim groundLayer = map.Layers.Single(Function(layer) layer.Z = 0)
        ' Only the ground cell is given the Portal flag, leaving a ladder end with no partner. The
        ' cell is written back with SetCell so the layer holds the changed flags.
        Dim groundCell = groundLayer.GetCell(2, 2)
        groundCell.Flags = CellFlags.Portal
        groundLayer.SetCell(2, 2, groundCell)
        ' ValidateLayerLinks is private and static, so it is reached through reflection. Invoke
        ' wraps any exception the method throws in a TargetInvocationException, which is why the
        ' filter tests the inner exception.
        Dim validate = GetType(PackagedLevelLoader).GetMethod(
            "ValidateLayerLinks", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)
        Try
            validate.Invoke(Nothing, {map})
            Throw New Exception("Lone ladder end passed validation")
        Catch ex As Reflection.TargetInvocationException When TypeOf ex.InnerException Is IO.InvalidDataException
        End Try
        Console.WriteLine("Navigation ladder checks: OK")
    End Sub

    ''' <summary>
    ''' A full-height wall in column 5 has one opening at (5,5). A door rotated 90 degrees fills
    ''' that opening. The spawn is on the left at (1.5,1.5), the key is at the given position, and
    ''' the exit at (8.5,8.5) needs "gold". The door's TransformComponent is cast to a Dictionary(Of
    ''' String, Object), which assumes CreateItem stores it in that authored form.
    ''' </summary>
    Private Function KeyLevel(keyX As Single, keyY As Single) As (Scene As Scene, Map As GridMap)
        Dim map = Floor(10, 10)
        WorldBuilding.Apply(map, 0, WorldBrush.Wall, 5, 0, 5, 9, Nothing, 0, Nothing, Nothing)
        WorldBuilding.Apply(map, 0, WorldBrush.EraseWalls, 5, 5, 5, 5, Nothing, 0, Nothing, Nothing)
        Dim scene = New Scene("Keys")
        scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 1.5F, 1.5F, 0))
        Dim door = GameplayAuthoring.CreateItem(GameplayItemKind.Door, 2, 5.5F, 5.5F, 0)
        CType(door.Components("TransformComponent"), Dictionary(Of String, Object))("ry") = 90.0F
        scene.Entities.Add(door)
        scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.KeyPickup, 3, keyX, keyY, 0))
        Dim exitEntity = GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 4, 8.5F, 8.5F, 0)
        exitEntity.Components("ExitComponent") = New ExitComponent With {
            .RequiredKey = "gold",
            .RequireEnemiesDefeated = False
        }
        scene.Entities.Add(exitEntity)
        Return (scene, map)
    End Function

    ''' <summary>
    ''' Placed at (2.5,7.5), the key is on the spawn side of the door. The report must be valid,
    ''' must list "gold" and must count exactly two checked items.
    ''' </summary>
    Private Sub Reachability()
        Dim reachable = KeyLevel(2.5F, 7.5F)
        Dim report = LevelReachability.Analyze(reachable.Scene, reachable.Map, Nothing)
        If Not report.IsValid OrElse Not report.Keys.Contains("gold") OrElse report.CheckedItems <> 2 Then
            Throw New Exception("Reachable key level reported issues: " & String.Join("; ", report.Issues))
        End If

        ' Placed at (8.5,2.5), the key is behind its own door. The report must be invalid and must
        ' raise issues for the key (3), the door (2) and the exit (4).
        Dim lockedKey = KeyLevel(8.5F, 2.5F)
        report = LevelReachability.Analyze(lockedKey.Scene, lockedKey.Map, Nothing)
        If report.IsValid OrElse
           Not report.Issues.Any(Function(issue) issue.EntityId = 3) OrElse
           Not report.Issues.Any(Function(issue) issue.EntityId = 2) OrElse
           Not report.Issues.Any(Function(issue) issue.EntityId = 4) Then
            Throw New Exception("Key locked behind its own door was not reported")
        End If

        ' Passing "gold" as an inherited key must be enough for the door to count as open.
        report = LevelReachability.Analyze(lockedKey.Scene, lockedKey.Map, {"gold"})
        If Not report.IsValid Then Throw New Exception("Inherited key did not open the door")

        ' Vertical reachability follows ladder connections.
        Dim upper = LadderMap()
        Dim floors = New Scene("Upper")
        floors.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 5.5F, 5.5F, 0))
        floors.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 2, 8.5F, 8.5F, 3))
        If LevelReachability.Analyze(floors, upper, Nothing).IsValid Then Throw New Exception("Upper-floor exit without access was accepted")
        WorldBuilding.Apply(upper, 0, WorldBrush.Ladder, 2, 2, 2, 2, Nothing, 0, Nothing, Nothing)
        If Not LevelReachability.Analyze(floors, upper, Nothing).IsValid Then Throw New Exception("Ladder access was not recognized by reachability")

        ' The sample path is resolved against the current working directory. The lift sample must
        ' be valid as shipped. Removing every entity that has a MovingPlatformComponent must make
        ' it invalid. That removal is done on a JSON copy, so the loaded scene stays unchanged.
        Dim platformSession = GameProjectSession.Open(Path.GetFullPath("Samples/MovingPlatforms/Game.crproject"))
        Dim platform = platformSession.Documents(platformSession.Project.Levels(0).Id)
        report = LevelReachability.Analyze(platform.Scene, platform.Map, Nothing)
        If Not report.IsValid Then Throw New Exception("Lift sample reachability failed: " & String.Join("; ", report.Issues))
        Dim platformWithoutLift = SceneSerializer.Deserialize(JsonSerializer.Serialize(platform.Scene))
        platformWithoutLift.Entities.RemoveAll(Function(e) e.Components.ContainsKey("MovingPlatformComponent"))
        If LevelReachability.Analyze(platformWithoutLift, platform.Map, Nothing).IsValid Then
            Throw New Exception("Lift sample stayed reachable without its lift")
        End If
        Console.WriteLine("Navigation reachability checks: OK")
    End Sub

    Private Sub Stairs(rotation As Integer)
        Dim map = Floor(10, 10)
        map.Layers.Add(New GridLayer("Upper", 10, 10, 3))
        WorldBuilding.Apply(map, 3, WorldBrush.Floor, 0, 0, 9, 9, Nothing, 0, Nothing, Nothing)
        WorldBuilding.Apply(map, 0, WorldBrush.StairFlight, 4, 4, 4, 4, Nothing, rotation, Nothing, Nothing)
        ' The rounded sine and cosine give a unit direction for each quarter turn: 0 gives (0,1),
        ' 90 gives (1,0), 180 gives (0,-1) and 270 gives (-1,0). Rounding removes float residue
        ' such as cos 90 coming out near 6e-17 instead of 0. For rotation 90, the player is on the
        ' upper layer at (8.5,4.5) and the enemy is on the ground at (3.5,4.5).
        Dim s = CSng(Math.Round(Math.Sin(rotation * Math.PI / 180.0)))
        Dim c = CSng(Math.Round(Math.Cos(rotation * Math.PI / 180.0)))
        Dim player = New GridPlayerController(map, 4.5F + s * 4, 4.5F + c * 4, 3, 0, 0, Nothing, Nothing)
        Dim scene = SceneWithEnemy(4.5F - s, 4.5F - c, player.X, player.Y, targetElevation:=3)
        Dim run = RunFor(map, scene, player)
        Dim world = run.Runtime.Worlds.ActiveWorld.World
        Dim enemy = world.GetComponent(Of TransformComponent)(New Entity(2))
        Dim climbed = False
        For index = 1 To 100
            run.Combat.Advance(0.1F)
            ' The first time the enemy is mid-flight, with Pz between 0.5 and 2.75, the scene is
            ' snapshotted, reloaded and given a new run with the same player. The pose must match
            ' exactly and the target must be kept. The climbed flag makes this happen only once,
            ' and the rest of the ticks run on the reloaded world.
            If Not climbed AndAlso enemy.Pz > 0.5F AndAlso enemy.Pz < 2.75F Then
                Dim savedX = enemy.Px, savedY = enemy.Py, savedZ = enemy.Pz
                SceneEcsBridge.Snapshot(world, scene)
                scene = SceneSerializer.Deserialize(JsonSerializer.Serialize(scene))
                run = RunFor(map, scene, player)
                world = run.Runtime.Worlds.ActiveWorld.World
                enemy = world.GetComponent(Of TransformComponent)(New Entity(2))
                If enemy.Px <> savedX OrElse enemy.Py <> savedY OrElse enemy.Pz <> savedZ OrElse
                   Not world.GetComponent(Of EnemyAwarenessComponent)(New Entity(2)).HasTarget Then
                    Throw New Exception("Stair pursuit snapshot lost pose or awareness")
                End If
                climbed = True
            End If
        Next
        ' The enemy must have been captured mid-flight at least once and must end on the upper
        ' floor at Pz 3.
        If Not climbed OrElse Math.Abs(enemy.Pz - 3) > 0.001F Then
            Throw New Exception($"Enemy did not climb/restore on stair flight at rotation {rotation}: {enemy.Px}, {enemy.Py}, {enemy.Pz}")
        End If

        Dim awareness = world.GetComponent(Of EnemyAwarenessComponent)(New Entity(2))
        ' The player is placed on the ground two cells behind the stair, for example at (4.5,2.5)
        ' for rotation 0. Awareness is overwritten after the reload, and within 10 seconds the
        ' enemy must come back down to Pz 0.
        Dim requestedDescent = New GridPlayerController(map, 4.5F - s * 2, 4.5F - c * 2, 0, 0, 0, Nothing, Nothing)
        SceneEcsBridge.Snapshot(world, scene)
        scene = SceneSerializer.Deserialize(JsonSerializer.Serialize(scene))
        run = RunFor(map, scene, requestedDescent)
        world = run.Runtime.Worlds.ActiveWorld.World
        awareness = world.GetComponent(Of EnemyAwarenessComponent)(New Entity(2))
        awareness.HasTarget = True
        awareness.TargetX = requestedDescent.X
        awareness.TargetY = requestedDescent.Y
        awareness.TargetFeet = requestedDescent.FeetHeight
        awareness.RemainingMemory = 30
        enemy = world.GetComponent(Of TransformComponent)(New Entity(2))
        For index = 1 To 100
            run.Combat.Advance(0.1F)
        Next
        If Math.Abs(enemy.Pz) > 0.001F Then
            Throw New Exception($"Enemy did not descend stairs at rotation {rotation}: {enemy.Px}, {enemy.Py}, {enemy.Pz}; target {awareness.TargetX}, {awareness.TargetY}, {awareness.TargetFeet}, memory {awareness.RemainingMemory}")
        End If
    End Sub

End Module
