' Runs physics regression checks against small generated grid levels. Each check builds a scene,
' starts a run that ties a runtime, a player and a combat session to one world, steps it in fixed
' 1/60 s ticks and asserts through Require, which throws on the first failure. The checkpoint
' check also builds a temporary project package, mounts it in a VFS, and saves, loads, restarts
' and tampers with progress. That package is always unmounted and its directory deleted
' afterwards.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Rendering.Grid
Imports System.Text.Json
Imports System.Numerics

''' <summary>
''' Deterministic BEPU checks for crate pushing, fixed boxes, shooting, doors, gravity, and disk Continue.
''' </summary>
Friend Module PhysicsChecks
    ''' <summary>
    ''' The four checks run in this order, and the first failing Require throws and skips the ones
    ''' after it.
    ''' </summary>
    Public Sub Run()
        TestPushingAndFixedBodies()
        TestShotsAndDoors()
        TestGravityAndGeometry()
        TestCheckpoint()
    End Sub

    ''' <summary>
    ''' Builds an 8x8 grid with three layers. On layer 0 every cell is a cube, so it forms a solid
    ''' floor. Layers 1 and 2 fill only the border ring where x or y is 0 or 7, which leaves the
    ''' inner 6x6 open; for example, cell (3,4) on layer 1 is empty.
    ''' </summary>
    Private Function Map() As GridMap
        Dim result As New GridMap(8, 8)
        For ground As Integer = 0 To 2
            Dim layer = result.AddLayer($"Course {ground}")
            For y As Integer = 0 To 7
                For x As Integer = 0 To 7
                    If ground = 0 OrElse x = 0 OrElse y = 0 OrElse x = 7 OrElse y = 7 Then
                        layer.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube})
                    End If
                Next
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Every scene starts with a key pickup as entity 1 at (4.5, 2.5), the same point where Start
    ''' places the player. The tests add their own entities as ids 2 to 4 and later look them up by
    ''' those ids.
    ''' </summary>
    Private Function Scene() As TaldaNex.Engine.Core.Scene.Scene
        Dim result As New TaldaNex.Engine.Core.Scene.Scene("Physics")
        result.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.KeyPickup, 1, 4.5F, 2.5F, 0))
        Return result
    End Function

    ''' <summary>
    ''' The combat session gets the same runtime, grid and player, so player steps and combat
    ''' advances act on one active world. The caller disposes the returned run with Using.
    ''' </summary>
    Private Function Start(grid As GridMap, levelScene As TaldaNex.Engine.Core.Scene.Scene) As GameLevelRun
        Dim runtime As New EngineRuntime()
        runtime.CreateAndActivateWorld("Physics", levelScene)
        Dim player As New GridPlayerController(grid, 4.5F, 2.5F, 0, 0.0F, 0.0F, Nothing, Nothing)
        Return New GameLevelRun(New PackagedLevel(levelScene, grid, Nothing, Nothing), runtime, player, New CombatSession(runtime, grid, player, Nothing, Nothing))
    End Function

    Private Sub Require(condition As Boolean, message As String)
        If Not condition Then Throw New Exception($"Physics: {message}")
    End Sub

    ''' <summary>
    ''' The player starts at y 2.5 with a crate one cell ahead at 3.5 and an immovable block at 6.5.
    ''' The assertions below only pass if each movement step pushes toward larger Y.
    ''' </summary>
    Private Sub TestPushingAndFixedBodies()
        Dim grid = Map()
        Dim testScene = Scene()
        testScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PhysicsCrate, 2, 4.5F, 3.5F, 0))
        testScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.SolidBlock, 3, 4.5F, 6.5F, 0))
        Using run = Start(grid, testScene)
            Dim gameWorld = run.Runtime.Worlds.ActiveWorld.World
            ' Placement is validated on layer 0 before any simulation step, so a bad layout fails
            ' here instead of producing movement errors later.
            GameplayPlacement.ValidateActors(grid, testScene, gameWorld, 0)
            Dim crate = gameWorld.GetComponent(Of TransformComponent)(New Entity(2))
            Dim fixed = gameWorld.GetComponent(Of TransformComponent)(New Entity(3))

            ' Even a 0.1 s advance while paused must leave the crate at exactly 3.5. The exact
            ' float comparison holds only if nothing writes the transform at all.
            run.Runtime.IsPaused = True
            run.Combat.Advance(0.1F)
            Require(crate.Py = 3.5F, "Paused simulation moved a crate")
            run.Runtime.IsPaused = False

            ' 360 ticks is 6 s. On every tick the player must stay more than 0.55 behind the crate
            ' centre, which catches both tunnelling and overlap.
            For i = 1 To 360
                run.Player.StepMovement(1, 0, 0, 0, 1F / 60F, False)
                run.Combat.Advance(1F / 60F)
                Require(run.Player.Y < crate.Py - 0.55F, "Player passed through or became embedded in a crate")
            Next
            ' The lower bound proves the crate moved more than a full cell from 3.5. The upper
            ' bound of 5.79 stays short of the block centre at 6.5, so the crate halted before it
            ' overlapped the block.
            Require(crate.Py > 4.5F AndAlso crate.Py < 5.79F, $"Pushing did not move/stop at the fixed box: {crate.Py}")
            ' A Pz within 0.025 of 0 means the crate stayed on the floor. The block must still sit
            ' at exactly 6.5.
            Require(Math.Abs(crate.Pz) < 0.025F AndAlso fixed.Py = 6.5F, "Grounding drifted or an immovable box moved")
            Dim stopped = run.Player.Y
            ' A single 0.1 s step back must cover more than 0.1 units, so the player cannot be
            ' stuck against the crate it stopped.
            run.Player.StepMovement(-1, 0, 0, 0, 0.1F, False)
            Require(run.Player.Y < stopped - 0.1F, "Player could not walk away from a stopped crate")

            ' Single throws unless exactly one actor visual uses the crate texture. Its Y must
            ' match the physics transform, and its depth must be 0.75.
            Dim visual = run.Combat.GetActorVisuals().Single(Function(item) item.TexturePath.EndsWith("crate.bmp"))
            Require(Math.Abs(visual.Y - crate.Py) < 0.0001F AndAlso visual.Depth = 0.75F, "Visible crate disagrees with its collision box")
            RigidBodyGeometry.ValidateRuntime(grid, gameWorld)
        End Using
    End Sub

    ''' <summary>
    ''' A 2.0-tall crate stands between the player at y 2.5 and an enemy at 5.5. The shot must hit
    ''' entity 2, and the enemy's health must still read 50.
    ''' </summary>
    Private Sub TestShotsAndDoors()
        Dim grid = Map()
        Dim testScene = Scene()
        Dim crate = GameplayAuthoring.CreateItem(GameplayItemKind.PhysicsCrate, 2, 4.5F, 3.5F, 0)
        crate.Components("RigidBodyComponent") = New RigidBodyComponent With {.Height = 2.0F}
        testScene.Entities.Add(crate)
        Dim enemy = GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 3, 4.5F, 5.5F, 0)
        enemy.Components("EnemyComponent") = New EnemyComponent With {.AttackRange = 0.1F}
        testScene.Entities.Add(enemy)
        Using run = Start(grid, testScene)
            Dim gameWorld = run.Runtime.Worlds.ActiveWorld.World
            Require(run.Combat.TryFire() AndAlso run.Combat.LastHitEntity = 2UL AndAlso gameWorld.GetComponent(Of HealthComponent)(New Entity(3)).Current = 50.0F, "A crate failed to shield an enemy from a hitscan shot")
            ' Velocity is checked before any Advance call, so the shot impulse itself must already
            ' be written to the saved state component.
            Require(gameWorld.GetComponent(Of RigidBodyStateComponent)(New Entity(2)).VelocityY > 0.0F, "Shot impulse did not reach BEPU/saved state")
            ' After 20 ticks (about 0.33 s) the crate must have moved more than 0.03 from 3.5.
            For i = 1 To 20 : run.Combat.Advance(1F / 60F) : Next
            Require(gameWorld.GetComponent(Of TransformComponent)(New Entity(2)).Py > 3.53F, "Shot crate did not move")
        End Using

        ' In the second scenario a door at 5.5 stands one cell beyond a crate at 4.5. A separate
        ' PhysicsSession with its own player at (2.5, 2.5) pushes the crate, and it is disposed
        ' before the run.
        testScene = Scene()
        Dim door = GameplayAuthoring.CreateItem(GameplayItemKind.Door, 3, 4.5F, 5.5F, 0)
        testScene.Entities.Add(door)
        testScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PhysicsCrate, 2, 4.5F, 4.5F, 0))
        Using run = Start(grid, testScene)
            Dim gameWorld = run.Runtime.Worlds.ActiveWorld.World
            Dim crateTransform = gameWorld.GetComponent(Of TransformComponent)(New Entity(2))
            Using physics As New PhysicsSession(gameWorld, grid, New GridPlayerController(grid, 2.5F, 2.5F, 0, 0, 0, Nothing, Nothing), 0)
                For i = 1 To 120
                    ' The same impulse is applied on every tick for 120 ticks (2 s), so a closed
                    ' door has to keep holding against a steady push.
                    physics.ApplyShot(2, Vector3.UnitZ)
                    physics.Advance(1F / 60F)
                Next
                ' The crate centre must stay below 5.1, short of the door centre at 5.5.
                Require(crateTransform.Py < 5.1F, "Closed kinematic door let a dynamic crate through")
                ' Only the door component's flag changes here, so the following Advance calls must
                ' pick up the open state from the world by themselves.
                gameWorld.GetComponent(Of DoorComponent)(New Entity(3)).IsOpen = True
                For i = 1 To 60
                    physics.ApplyShot(2, Vector3.UnitZ)
                    physics.Advance(1F / 60F)
                Next
                ' A Py above 5.8 means the crate has passed the door centre at 5.5.
                Require(crateTransform.Py > 5.8F, "Opened door left an invisible BEPU blocker")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' For each stair rotation, a stair replaces the floor cube at cell (3,4). A small
    ''' 0.25x0.25x0.5 crate is dropped from layer 2, offset 0.36 from the cell centre (3.5, 4.5)
    ''' along (-sin, -cos). For example, rotation 0 gives (3.5, 4.14) and rotation 90 gives (3.14,
    ''' 4.5).
    ''' </summary>
    Private Sub TestGravityAndGeometry()
        For Each rotation In {0, 90, 180, 270}
            Dim grid = Map()
            Dim testScene = Scene()
            grid.Layers(0).SetCell(3, 4, New Cell With {.Primitive = CellPrimitiveType.Stair, .Rotation = rotation})
            Dim radians = rotation * Math.PI / 180.0R
            Dim crate = GameplayAuthoring.CreateItem(GameplayItemKind.PhysicsCrate, 2, 3.5F - CSng(Math.Sin(radians)) * 0.36F, 4.5F - CSng(Math.Cos(radians)) * 0.36F, 2)
            crate.Components("RigidBodyComponent") = New RigidBodyComponent With {.Width = 0.25F, .Depth = 0.25F, .Height = 0.5F}
            testScene.Entities.Add(crate)
            Using run = Start(grid, testScene)
                ' 180 ticks (3 s) of falling, after which Pz must settle within 0.03 of -0.5 at
                ' every rotation.
                For i = 1 To 180 : run.Combat.Advance(1F / 60F) : Next
                Dim crateTransform = run.Runtime.Worlds.ActiveWorld.World.GetComponent(Of TransformComponent)(New Entity(2))
                Require(Math.Abs(crateTransform.Pz + 0.5F) < 0.03F, $"Gravity/stair collider height disagrees at rotation {rotation}: {crateTransform.Pz}")
                RigidBodyGeometry.ValidateRuntime(grid, run.Runtime.Worlds.ActiveWorld.World)
            End Using
        Next
    End Sub

    Private Sub TestCheckpoint()
        ' The "N" format gives 32 hex digits without hyphens, so each call gets its own temporary
        ' root.
        Dim root = IO.Path.Combine(IO.Path.GetTempPath(), "cr_physics_" & Guid.NewGuid().ToString("N"))
        Try
            Dim project = GameProjectSession.Create(IO.Path.Combine(root, "Game.crproject"), "Physics save checks")
            GameplayAuthoring.EnsureStarterSprites(project.ContentRoot)
            Dim level = project.Documents(project.Project.Levels(0).Id)
            level.Scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PhysicsCrate, 2, 4.5F, 3.5F, 0))
            level.Scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 3, 4.5F, 4.5F, 0))
            level.Scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.SolidBlock, 4, 2.5F, 5.5F, 0))
            ' The built package directory is mounted as "proj", and every campaign below opens the
            ' level from that mount.
            Dim packageDirectory = GameProjectBuilder.Build(project, Nothing)
            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", packageDirectory)
            Try
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    Dim run = campaign.Current
                    ' The loop runs for at most 240 ticks (4 s) and exits on the first tick the
                    ' checkpoint is set, so the saved crate state is whatever it was at that
                    ' moment.
                    For i = 1 To 240
                        run.Player.StepMovement(1, 0, 0, 0, 1F / 60F, False)
                        run.Combat.Advance(1F / 60F)
                        If campaign.HasCheckpoint Then Exit For
                    Next
                    Require(campaign.HasCheckpoint, "Pushing toward a checkpoint never reached it")
                    ' The same 64-character key string is passed to every capture, validate,
                    ' inspect and load call below.
                    Dim progress = campaign.CaptureProgress(New String("a"c, 64))
                    campaign.ValidateProgress(progress, New String("a"c, 64))
                    ' The checkpoint scene is rebuilt in a fresh World to record the crate's saved
                    ' position and velocity as reference values.
                    Dim checkpointScene = SceneSerializer.Deserialize(progress.Checkpoint.SceneJson)
                    Dim checkpointWorld As New World()
                    SceneEcsBridge.Instantiate(checkpointWorld, checkpointScene)
                    Dim crateTransform = checkpointWorld.GetComponent(Of TransformComponent)(New Entity(2))
                    Dim crateState = checkpointWorld.GetComponent(Of RigidBodyStateComponent)(New Entity(2))
                    Dim progressPath = IO.Path.Combine(root, "physics-progress.json")
                    GameProgressStore.Write(progressPath, progress, False)
                    ' A second campaign reads the written file. The loaded run must be paused,
                    ' must have a checkpoint, and must match the saved position and velocity
                    ' exactly.
                    Using loaded = GameCampaign.Open(vfs, "proj", Nothing)
                        loaded.InspectProgress(progressPath, New String("a"c, 64))
                        loaded.LoadProgress(progressPath, New String("a"c, 64))
                        Dim loadedWorld = loaded.Current.Runtime.Worlds.ActiveWorld.World
                        Require(loaded.Current.Runtime.IsPaused AndAlso loaded.HasCheckpoint AndAlso
                                loadedWorld.GetComponent(Of TransformComponent)(New Entity(2)).Py = crateTransform.Py AndAlso
                                loadedWorld.GetComponent(Of RigidBodyStateComponent)(New Entity(2)).VelocityY = crateState.VelocityY,
                                "Disk Continue lost physics state")
                    End Using
                    ' Restart must bring back the checkpoint crate within 0.0001 in position, with
                    ' exactly the saved velocity.
                    campaign.Restart()
                    Dim checkpointWorldAfterRestart = campaign.Current.Runtime.Worlds.ActiveWorld.World
                    Require(Math.Abs(checkpointWorldAfterRestart.GetComponent(Of TransformComponent)(New Entity(2)).Py - crateTransform.Py) < 0.0001F AndAlso
                            checkpointWorldAfterRestart.GetComponent(Of RigidBodyStateComponent)(New Entity(2)).VelocityY = crateState.VelocityY,
                            "Checkpoint lost crate position/velocity")
                    ' Restarting from the entry must drop the pushed position and return the crate
                    ' to its authored 3.5.
                    campaign.RestartFromEntry()
                    Require(campaign.Current.Runtime.Worlds.ActiveWorld.World.GetComponent(Of TransformComponent)(New Entity(2)).Py = 3.5F,
                            "Entry restart retained moved crates")

                    ' Each of these saves must be rejected: x 0.5 lies in the border wall column,
                    ' the mass differs from the authored value, and the velocity is 31.
                    RejectSave(campaign, progress, Sub(changedWorld) changedWorld.GetComponent(Of TransformComponent)(New Entity(2)).Px = 0.5F, "terrain intersection")
                    RejectSave(campaign, progress, Sub(changedWorld) changedWorld.GetComponent(Of RigidBodyComponent)(New Entity(2)).Mass = 22.0F, "authored mass")
                    RejectSave(campaign, progress, Sub(changedWorld) changedWorld.GetComponent(Of RigidBodyStateComponent)(New Entity(2)).VelocityY = 31.0F, "out-of-range velocity")
                    ' This repeats the RejectSave steps inline for fixed block entity 4, moving it
                    ' from y 5.5 to 4.5.
                    Dim mutated = JsonSerializer.Deserialize(Of GameProgressData)(JsonSerializer.Serialize(progress))
                    Dim mutatedScene = SceneSerializer.Deserialize(mutated.Checkpoint.SceneJson)
                    Dim mutatedWorld As New World()
                    SceneEcsBridge.Instantiate(mutatedWorld, mutatedScene)
                    mutatedWorld.GetComponent(Of TransformComponent)(New Entity(4)).Py = 4.5F
                    SceneEcsBridge.Snapshot(mutatedWorld, mutatedScene)
                    mutated.Checkpoint.SceneJson = JsonSerializer.Serialize(mutatedScene)
                    Try
                        campaign.ValidateProgress(mutated, New String("a"c, 64))
                        Throw New Exception("A save changed a fixed box's authored position")
                    Catch ex As IO.InvalidDataException
                    End Try
                End Using
            Finally
                ' The mount is removed in the inner Finally, before the outer Finally deletes the
                ' directory it points to.
                vfs.Unmount("proj")
            End Try
        Finally
            If IO.Directory.Exists(root) Then IO.Directory.Delete(root, True)
        End Try
    End Sub

    ''' <summary>
    ''' The JSON round-trip gives a separate copy, so the caller's progress stays unchanged. The
    ''' copy's checkpoint scene is loaded into a world, changed, snapshotted back and re-serialized.
    ''' Only an InvalidDataException counts as a rejection. The plain Exception thrown inside the
    ''' Try is not caught by that narrower Catch, so it escapes and reports the label.
    ''' </summary>
    Private Sub RejectSave(campaign As GameCampaign, progress As GameProgressData, change As Action(Of World), label As String)
        Dim mutated = JsonSerializer.Deserialize(Of GameProgressData)(JsonSerializer.Serialize(progress))
        Dim changedScene = SceneSerializer.Deserialize(mutated.Checkpoint.SceneJson)
        Dim snapshotWorld As New World()
        SceneEcsBridge.Instantiate(snapshotWorld, changedScene)
        change(snapshotWorld)
        SceneEcsBridge.Snapshot(snapshotWorld, changedScene)
        mutated.Checkpoint.SceneJson = JsonSerializer.Serialize(changedScene)
        Try
            campaign.ValidateProgress(mutated, New String("a"c, 64))
            Throw New Exception($"Physics save accepted {label}")
        Catch ex As IO.InvalidDataException
        End Try
    End Sub
End Module
