' Runs end-to-end checks on moving deck platforms. Each check builds its own grid and scene,
' drives the player controller and session with fixed timesteps, and calls Require, which throws
' on the first broken expectation. Map supplies the shared six-layer course with a lift shaft.
' Start turns a grid and platform settings into a GameLevelRun. Board walks the player onto the
' deck before most scenarios. TestPlatformSave also builds a project in a unique temp folder and
' deletes it afterward, and TestPhysicsStairs drives a PhysicsSession directly, without combat.
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.VFS

''' <summary>End-to-end checks for moving, rideable deck platforms.</summary>
Friend Module PlatformChecks

    ''' <summary>
    ''' Tests run in this fixed order. Because Require throws, the first failing test stops every
    ''' later one.
    ''' </summary>
    Public Sub Run()
        TestLift()
        TestHorizontalAndObstruction()
        TestPlatformSave()
        TestFalling()
        TestBottomlessFall()
        TestSlowLift()
        TestPhysicsStairs()
        TestOpposingPlatforms()
    End Sub

    ''' <summary>
    ''' Layers are appended in z order 0..5, so later checks reach the lift-shaft floor as
    ''' Layers(3). The tests expect feet at 0.5 on the ground and at 3.5 on that upper floor.
    ''' </summary>
    Private Function Map() As GridMap
        Dim m As New GridMap(10, 10)
        For z As Integer = 0 To 5
            Dim ground = m.AddLayer("Course " & z)
            For y = 0 To 9
                For x = 0 To 9
                    ' Layer 0 is a full floor. Layer 3 is a floor with a 3x3 hole over cells 3..5,
                    ' the lift shaft. Every layer has a border ring. Only the ring cells on layers
                    ' 1, 2, 4 and 5 get Blocked; floor cells carry no flags.
                    If z = 0 OrElse (z = 3 AndAlso (x < 3 OrElse x > 5 OrElse y < 3 OrElse y > 5)) OrElse
                       x = 0 OrElse y = 0 OrElse x = 9 OrElse y = 9 Then
                        ground.SetCell(x, y, New Cell With {
                            .Primitive = CellPrimitiveType.Cube,
                            .Flags = If(z = 0 OrElse z = 3, 0, CellFlags.Blocked)})
                    End If
                Next
            Next
        Next
        Return m
    End Function

    ''' <summary>
    ''' The scene uses fixed entity ids: 1 is the spawn, 2 is the platform and 3 is the optional
    ''' crate. Later checks look them up as New Entity(2) and New Entity(3). The deck sits at (4.5,
    ''' 4.5), the centre of the 3x3 shaft cells, and the player starts two cells behind it at (4.5,
    ''' 2.5).
    ''' </summary>
    Private Function Start(grid As GridMap, settings As MovingPlatformComponent,
                           Optional withCrate As Boolean = False) As GameLevelRun
        Dim stage As New Scene("Platforms")
        stage.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 4.5F, 2.5F, 0))
        Dim lift = GameplayAuthoring.CreateItem(GameplayItemKind.MovingPlatform, 2, 4.5F, 4.5F, 0)
        ' Replaces the platform's authored settings, so each test controls the axis, distance,
        ' speed and waits.
        lift.Components("MovingPlatformComponent") = settings
        stage.Entities.Add(lift)
        If withCrate Then
            Dim crate = GameplayAuthoring.CreateItem(GameplayItemKind.PhysicsCrate, 3, 5, 5, 0)
            ' Overrides the authored transform with an explicit height. TestLift expects the crate
            ' at pz 0.25 at rest and 3.25 at the top, the same 3.0 rise the rider shows (feet 0.75
            ' to 3.75).
            crate.Components("TransformComponent") = New Dictionary(Of String, Object) From {
                {"px", 5.0F}, {"py", 5.0F}, {"pz", 0.25F}}
            crate.Components("RigidBodyComponent") = New RigidBodyComponent With {
                .Width = 0.5F, .Depth = 0.5F, .Height = 0.75F, .Mass = 6}
            stage.Entities.Add(crate)
        End If

        Dim runtime As New EngineRuntime()
        runtime.CreateAndActivateWorld("Platforms", stage)
        ' The controller starts at the spawn position, so the player and the spawn entity agree
        ' before the first frame.
        Dim controller As New GridPlayerController(grid, 4.5F, 2.5F, 0)
        Dim level As New PackagedLevel(stage, grid, Nothing, Nothing)
        Dim combat As New CombatSession(runtime, grid, controller)
        Return New GameLevelRun(level, runtime, controller, combat)
    End Function

    ''' <summary>
    ''' All failures share the "Platforms: " prefix so they can be told apart from other check
    ''' modules.
    ''' </summary>
    Private Sub Require(condition As Boolean, message As String)
        If Not condition Then Throw New Exception("Platforms: " & message)
    End Sub

    ''' <summary>
    ''' Walks forward for 48 frames of 1/60 s, which is 0.8 s. That carries the player from y=2.5 to
    ''' the deck centre at y=4.5. Feet must read 0.75, a quarter unit above the 0.5 floor height, so
    ''' the player is standing on the deck rather than beside it.
    ''' </summary>
    Private Sub Board(levelRun As GameLevelRun)
        For frame = 1 To 48
            levelRun.Player.StepMovement(1, 0, 0, 0, 1.0F / 60)
            levelRun.Combat.Advance(1.0F / 60)
        Next
        Require(Math.Abs(levelRun.Player.Y - 4.5F) < 0.02F AndAlso
                Math.Abs(levelRun.Player.FeetHeight - 0.75F) < 0.02F AndAlso levelRun.Player.IsGrounded,
                $"Could not board the deck: y={levelRun.Player.Y}, feet={levelRun.Player.FeetHeight}, grounded={levelRun.Player.IsGrounded}")
    End Sub

    ''' <summary>
    ''' A default MovingPlatformComponent lifts the deck from the ground to layer 3. The checks then
    ''' cover riding, carrying the crate, pausing, stepping off at the top and the return trip.
    ''' </summary>
    Private Sub TestLift()
        Dim grid = Map()
        Using levelRun = Start(grid, New MovingPlatformComponent(), True)
            ' Validation accepts a crate sitting on a deck as in support.
            GameplayPlacement.ValidateActors(grid, levelRun.Level.Scene, levelRun.Runtime.Worlds.ActiveWorld.World)
            Board(levelRun)
            Dim platform = levelRun.Runtime.Worlds.ActiveWorld.World.GetComponent(Of MovingPlatformStateComponent)(New Entity(2))
            ' Allows up to 350 frames, about 5.8 s, for the climb. The exact comparison with 1.0F
            ' requires Progress to land exactly on its end value.
            For frame = 1 To 350
                levelRun.Combat.Advance(1.0F / 60)
                If platform.Progress = 1.0F Then Exit For
            Next
            Require(platform.Progress = 1.0F AndAlso
                    Math.Abs(levelRun.Player.FeetHeight - 3.75F) < 0.02F AndAlso levelRun.Player.IsGrounded,
                    $"Player did not ride the lift: progress={platform.Progress}, feet={levelRun.Player.FeetHeight}")
            Dim crate = levelRun.Runtime.Worlds.ActiveWorld.World.GetComponent(Of TransformComponent)(New Entity(3))
            Require(Math.Abs(crate.Pz - 3.25F) < 0.07F, $"Lift did not transport its crate: {crate.Pz}")

            Dim riderLevel = levelRun.Player.FeetHeight
            ' A single 0.1 s advance while paused must leave the rider's feet exactly unchanged,
            ' not just within tolerance.
            levelRun.Runtime.IsPaused = True
            levelRun.Combat.Advance(0.1F)
            Require(levelRun.Player.FeetHeight = riderLevel, "Paused platform kept carrying its rider")
            levelRun.Runtime.IsPaused = False

            ' Forty frames forward take the rider off the deck onto layer 3. Feet drop from 3.75
            ' to 3.5 because the floor is a quarter unit below the deck top.
            For frame = 1 To 40
                levelRun.Player.StepMovement(1, 0, 0, 0, 1.0F / 60)
                levelRun.Combat.Advance(1.0F / 60)
            Next
            Require(levelRun.Player.Y > 6.0F AndAlso Math.Abs(levelRun.Player.FeetHeight - 3.5F) < 0.02F AndAlso
                        levelRun.Player.LayerZ = 3, "Could not disembark onto the upper floor")

            ' The return trip is given 400 frames. The crate must come back to its rest height of
            ' 0.25 along with the deck.
            For frame = 1 To 400
                levelRun.Combat.Advance(1.0F / 60)
                If platform.Progress = 0 Then Exit For
            Next
            Require(platform.Progress = 0 AndAlso Math.Abs(crate.Pz - 0.25F) < 0.07F,
                    "Lift failed to return with its crate")
        End Using
    End Sub

    ''' <summary>
    ''' Removing layers 3 and up leaves nothing above the deck, so only the horizontal motion is
    ''' tested. With GridX and Distance 2 the deck travels from x=4.5 toward 6.5, and the rider must
    ''' end past x=6.3 while still at deck height.
    ''' </summary>
    Private Sub TestHorizontalAndObstruction()
        Dim clearMap = Map()
        clearMap.Layers.RemoveAll(Function(layer) layer.Z >= 3)
        Dim horizontal As New MovingPlatformComponent With {.Axis = PlatformAxis.GridX, .Distance = 2.0F}
        Using levelRun = Start(clearMap, horizontal)
            Dim soundCues = 0
            Board(levelRun)
            ' The handler is attached only after boarding, so it counts only frames where the
            ' player is carried without any movement input.
            AddHandler levelRun.Combat.SoundRequested,
                Sub(cue)
                    If cue = GameSoundCue.Footstep Then soundCues += 1
                End Sub
            For frame = 1 To 200
                levelRun.Combat.Advance(1.0F / 60)
            Next
            Require(soundCues = 0, "A stationary rider emitted walking sounds")
            Require(levelRun.Runtime.Worlds.ActiveWorld.World.GetComponent(Of MovingPlatformStateComponent)(New Entity(2)).Progress > 0.9F AndAlso
                        levelRun.Player.X > 6.3F AndAlso Math.Abs(levelRun.Player.FeetHeight - 0.75F) < 0.02F,
                    "Horizontal platform left the rider behind")
            ' Walking off the high end lands safely on the floor.
            For frame = 1 To 40
                ' A negative forward input backs the player off the deck.
                levelRun.Player.StepMovement(-1, 0, 0, 0, 1.0F / 60)
                levelRun.Combat.Advance(1.0F / 60)
            Next
            Require(Math.Abs(levelRun.Player.FeetHeight - 0.5F) < 0.02F AndAlso levelRun.Player.IsGrounded,
                    "Walking off the platform did not land on the floor")
        End Using

        ' One solid cube on layer 3 at (4,4) plugs the shaft directly above the deck centre. The
        ' lift must stall near its start: Progress below 0.1 and feet no higher than about 1.005,
        ' which is only 0.255 above the boarded height of 0.75.
        Dim blockedMap = Map()
        blockedMap.Layers(3).SetCell(4, 4, New Cell With {.Primitive = CellPrimitiveType.Cube})
        Using levelRun = Start(blockedMap, New MovingPlatformComponent())
            Board(levelRun)
            For frame = 1 To 350
                levelRun.Combat.Advance(1.0F / 60)
            Next
            Dim platform = levelRun.Runtime.Worlds.ActiveWorld.World.GetComponent(Of MovingPlatformStateComponent)(New Entity(2))
            Require(platform.Progress < 0.1F AndAlso levelRun.Player.FeetHeight <= 1.005F AndAlso levelRun.Player.IsGrounded,
                    "Platform crushed its rider into a ceiling")
        End Using
    End Sub

    ''' <summary>
    ''' With no upper layers, the deck is ridden until Progress passes 0.3. The player then backs
    ''' off it in mid-air. After 50 walking frames and 90 idle frames, the player must be back at
    ''' y&lt;3 and grounded on the 0.5 floor.
    ''' </summary>
    Private Sub TestFalling()
        Dim grid = Map()
        grid.Layers.RemoveAll(Function(layer) layer.Z >= 3)
        Using levelRun = Start(grid, New MovingPlatformComponent())
            Board(levelRun)
            Dim platform = levelRun.Runtime.Worlds.ActiveWorld.World.GetComponent(Of MovingPlatformStateComponent)(New Entity(2))
            For frame = 1 To 160
                levelRun.Combat.Advance(1.0F / 60)
                If platform.Progress > 0.3F Then Exit For
            Next
            For frame = 1 To 50
                levelRun.Player.StepMovement(-1, 0, 0, 0, 1.0F / 60)
                levelRun.Combat.Advance(1.0F / 60)
            Next
            For frame = 1 To 90
                levelRun.Combat.Advance(1.0F / 60)
            Next
            Require(levelRun.Player.Y < 3.0F AndAlso levelRun.Player.IsGrounded AndAlso
                        Math.Abs(levelRun.Player.FeetHeight - 0.5F) < 0.02F,
                    "Walking off a raised deck did not fall and land safely")
        End Using
    End Sub

    ''' <summary>
    ''' Clearing ground cells (4,6) and (4,7) opens a hole just ahead of the deck, with no layer
    ''' beneath it. Walking forward off the raised deck drops the player into it, and the run must
    ''' report IsDead within 240 frames.
    ''' </summary>
    Private Sub TestBottomlessFall()
        Dim grid = Map()
        grid.Layers.RemoveAll(Function(layer) layer.Z >= 3)
        grid.Layers(0).SetCell(4, 6, Nothing)
        grid.Layers(0).SetCell(4, 7, Nothing)
        Using levelRun = Start(grid, New MovingPlatformComponent())
            Board(levelRun)
            Dim platform = levelRun.Runtime.Worlds.ActiveWorld.World.GetComponent(Of MovingPlatformStateComponent)(New Entity(2))
            For frame = 1 To 160
                levelRun.Combat.Advance(1.0F / 60)
                If platform.Progress > 0.3F Then Exit For
            Next
            For frame = 1 To 50
                levelRun.Player.StepMovement(1, 0, 0, 0, 1.0F / 60)
                levelRun.Combat.Advance(1.0F / 60)
            Next
            For frame = 1 To 240
                levelRun.Combat.Advance(1.0F / 60)
                If levelRun.Combat.IsDead Then Exit For
            Next
            Require(levelRun.Combat.IsDead, "A bottomless fall did not end the run")
        End Using
    End Sub

    ''' <summary>
    ''' The unique folder name keeps concurrent or repeated runs apart. The outer Finally removes
    ''' the folder whether or not a check failed.
    ''' </summary>
    Private Sub TestPlatformSave()
        Dim root = IO.Path.Combine(IO.Path.GetTempPath(), "cr_platforms_" & Guid.NewGuid.ToString("N"))
        Try
            Dim session = GameProjectSession.Create(IO.Path.Combine(root, "Game.crproject"), "Platform saves")
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
            Dim levelScene = session.Documents(session.Project.Levels(0).Id).Scene
            ' A GridX deck with Distance 1.5 moves from x=4.5 toward 6.0. The checkpoint at x=5.5
            ' lies on that path, so riding alone reaches it.
            Dim lift = GameplayAuthoring.CreateItem(GameplayItemKind.MovingPlatform, 2, 4.5F, 4.5F, 0)
            lift.Components("MovingPlatformComponent") = New MovingPlatformComponent With {
                .Axis = PlatformAxis.GridX, .Distance = 1.5F}
            levelScene.Entities.Add(lift)
            levelScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 3, 5.5F, 4.5F, 0))
            Dim buildDir = GameProjectBuilder.Build(session)
            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", buildDir)
            Try
                ' Reads the level back through the built output mounted in the virtual file
                ' system, as a packaged game would.
                Using campaign = GameCampaign.Open(vfs, "proj")
                    Board(campaign.Current)
                    For frame = 1 To 240
                        campaign.Current.Combat.Advance(1.0F / 60)
                        If campaign.HasCheckpoint Then Exit For
                    Next
                    Require(campaign.HasCheckpoint, "Riding through a checkpoint did not save progress")

                    ' The same hash id must be passed to CaptureProgress, LoadProgress and
                    ' ValidateProgress for the saved progress to be read back.
                    Dim hashId = New String("b"c, 64)
                    Dim progress = campaign.CaptureProgress(hashId)
                    ' Deserializing the checkpoint scene into a fresh ECS world reads the saved
                    ' platform state without touching the live run. Progress strictly between 0
                    ' and 1 shows that travel was captured mid-way.
                    Dim checkpointScene = SceneSerializer.Deserialize(progress.Checkpoint.SceneJson)
                    Dim checkpointWorld As New TaldaNex.Engine.Core.ECS.World()
                    SceneEcsBridge.Instantiate(checkpointWorld, checkpointScene)
                    Dim checkpointPlatform = checkpointWorld.GetComponent(Of MovingPlatformStateComponent)(New Entity(2))
                    Require(checkpointPlatform.Progress > 0.0F AndAlso checkpointPlatform.Progress < 1.0F,
                            "Checkpoint did not capture travel in progress")

                    Dim progressPath = IO.Path.Combine(root, "progress.json")
                    ' Progress goes through a file and a second campaign, so the whole
                    ' save-and-continue path is exercised. Phase fields must match exactly, and
                    ' the player's X must equal the checkpoint X.
                    GameProgressStore.Write(progressPath, progress)
                    Using continued = GameCampaign.Open(vfs, "proj")
                        continued.LoadProgress(progressPath, hashId)
                        Dim restored = continued.Current
                        Dim restoredPlatform = restored.Runtime.Worlds.ActiveWorld.World.GetComponent(Of MovingPlatformStateComponent)(New Entity(2))
                        Require(restoredPlatform.Progress = checkpointPlatform.Progress AndAlso
                                    restoredPlatform.Returning = checkpointPlatform.Returning AndAlso
                                    restoredPlatform.WaitRemaining = checkpointPlatform.WaitRemaining AndAlso
                                    Math.Abs(restored.Player.FeetHeight - 0.75F) < 0.02F AndAlso
                                    restored.Player.X = progress.Checkpoint.X,
                                "Continue lost the moving deck/rider phase or position")
                        ' The restored run is unpaused explicitly before advancing. Then 0.1 s of
                        ' play must move the rider past the checkpoint X, which proves the deck
                        ' still carries them.
                        restored.Runtime.IsPaused = False
                        restored.Combat.Advance(0.1F)
                        Require(restored.Player.X > progress.Checkpoint.X,
                                "Restored rider did not continue travelling")
                        ' Restarting from the entry rebuilds the level from its authored state, so
                        ' the platform's Progress must be back at exactly 0.
                        continued.RestartFromEntry()
                        Require(continued.Current.Runtime.Worlds.ActiveWorld.World.GetComponent(Of MovingPlatformStateComponent)(New Entity(2)).Progress = 0.0F,
                                "Entry restart retained platform travel phase")
                    End Using

                    ' A forged phase/position pair must be rejected even with a valid hash envelope.
                    checkpointPlatform.Progress += 0.1F
                    ' Snapshot writes the edited world state back into the scene before it is
                    ' re-serialized. The tampered phase therefore no longer matches the unchanged
                    ' player position stored in the checkpoint.
                    SceneEcsBridge.Snapshot(checkpointWorld, checkpointScene)
                    progress.Checkpoint.SceneJson = System.Text.Json.JsonSerializer.Serialize(checkpointScene)
                    Try
                        campaign.ValidateProgress(progress, hashId)
                        ' This exception is not an InvalidDataException, so the Catch below lets
                        ' it escape and fail the test. Only the expected rejection is swallowed.
                        Throw New Exception("A forged platform phase/position pair was accepted")
                    Catch ex As IO.InvalidDataException
                        ' Expected integrity rejection.
                    End Try
                End Using
            Finally
                ' Unmounting comes before the outer Finally deletes the build folder the mount
                ' points at.
                vfs.Unmount("proj")
            End Try
        Finally
            If IO.Directory.Exists(root) Then IO.Directory.Delete(root, True)
        End Try
    End Sub

    Private Sub TestSlowLift()
        ' Coarse 0.1 s frames test that large steps still keep the rider attached. The 3 s wait at
        ' each end keeps the deck at the top while the rider spends 0.8 s walking off. The
        ' tolerances widen to 0.03 for these coarser steps.
        Dim slowSettings As New MovingPlatformComponent With {.WaitAtEnds = 3.0F}
        Using levelRun = Start(Map(), slowSettings)
            ' Eight frames of 0.1 s give the same 0.8 s of walking as Board.
            For frame = 1 To 8
                levelRun.Player.StepMovement(1, 0, 0, 0, 0.1F)
                levelRun.Combat.Advance(0.1F)
            Next
            Dim platform = levelRun.Runtime.Worlds.ActiveWorld.World.GetComponent(Of MovingPlatformStateComponent)(New Entity(2))
            ' Up to 70 frames, 7 s, for the climb at this frame size.
            For frame = 1 To 70
                levelRun.Combat.Advance(0.1F)
                If platform.Progress = 1.0F Then Exit For
            Next
            Require(Math.Abs(levelRun.Player.FeetHeight - 3.75F) < 0.03F, "Slow input frames lost the lift rider")

            For frame = 1 To 8
                levelRun.Player.StepMovement(1, 0, 0, 0, 0.1F)
                levelRun.Combat.Advance(0.1F)
            Next
            Require(levelRun.Player.LayerZ = 3 AndAlso Math.Abs(levelRun.Player.FeetHeight - 3.5F) < 0.03F,
                    $"Slow input frames fell through the upper landing: {levelRun.Player.Y}, {levelRun.Player.FeetHeight}")
        End Using
    End Sub

    ''' <summary>Step-ups, descent and turning must be reported by Bepu contacts as grounded.</summary>
    Private Sub TestPhysicsStairs()
        ' Each rotation places the stair flight in a different direction, so climbing is checked
        ' along all four grid directions.
        For Each rotation In {0, 90, 180, 270}
            Dim grid As New GridMap(10, 10)
            Dim ground = grid.AddLayer("Ground")
            For y = 0 To 9
                For x = 0 To 9
                    ' These ground cubes are added without flags, just like the floor cells in
                    ' Map.
                    ground.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube})
                Next
            Next
            grid.Layers.Add(New GridLayer("Upper", 10, 10, 3))
            WorldBuilding.Apply(grid, 3, WorldBrush.Room, 0, 0, 9, 9)
            WorldBuilding.Apply(grid, 0, WorldBrush.StairFlight, 4, 4, 4, 4, Nothing, rotation)

            ' Sine and cosine of the rotation give the facing direction: 0° gives (0,1), 90° gives
            ' (1,0), 180° gives (0,-1) and 270° gives (-1,0). Math.Round removes float residue
            ' such as sin(180°) being about 1e-16 rather than 0.
            Dim directionX = CSng(Math.Round(Math.Sin(rotation * Math.PI / 180.0)))
            Dim directionY = CSng(Math.Round(Math.Cos(rotation * Math.PI / 180.0)))
            ' The player starts two cells behind the stair cell (4,4) and faces along the flight.
            ' Walking forward therefore climbs it: for rotation 90 the start is (2.5, 4.5).
            Dim player As New GridPlayerController(grid, 4.5F - directionX * 2, 4.5F - directionY * 2, 0, rotation)
            Dim physicsWorld As New TaldaNex.Engine.Core.ECS.World()
            ' A bare ECS world and PhysicsSession isolate the physics grounding from combat and
            ' platforms.
            Using physics As New PhysicsSession(physicsWorld, grid, player)
                For frame = 1 To 120
                    player.StepMovement(1, 0, 0, 0, 1.0F / 60)
                    physics.Advance(1.0F / 60)
                Next
                Require(player.LayerZ = 3 AndAlso Math.Abs(player.FeetHeight - 3.5F) < 0.02F,
                        $"BEPU grounding lost stair ascent at rotation {rotation}: {player.X}, {player.Y}, {player.FeetHeight}")
                ' Backing down the same distance must return the player to layer 0 with feet at
                ' 0.5.
                For frame = 1 To 120
                    player.StepMovement(-1, 0, 0, 0, 1.0F / 60)
                    physics.Advance(1.0F / 60)
                Next
                Require(player.LayerZ = 0 AndAlso Math.Abs(player.FeetHeight - 0.5F) < 0.02F,
                        $"BEPU grounding lost stair descent at rotation {rotation}")
                ' 400 frames with only the second movement input set must still leave the player
                ' inside 0.2..9.8 on both axes.
                For frame = 1 To 400
                    player.StepMovement(0, 1, 0, 0, 1.0F / 60)
                    physics.Advance(1.0F / 60)
                Next
                Require(player.X >= 0.2F AndAlso player.Y >= 0.2F AndAlso player.X <= 9.8F AndAlso player.Y <= 9.8F,
                        "Unsupported movement escaped the map bounds")
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Two decks start at x=2.5 and x=7.5 and head toward each other, with Distance +3 and -3 and
    ''' no wait. Unhindered they would reach 5.5 and 4.5 and pass through each other. After 180
    ''' frames, 3 s, they must still be at least about 1.5 apart along x.
    ''' </summary>
    Private Sub TestOpposingPlatforms()
        Dim grid = Map()
        Dim stage As New Scene("Opposing decks")
        stage.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 4.5F, 2.5F, 0))
        For index = 0 To 1
            Dim platform = GameplayAuthoring.CreateItem(GameplayItemKind.MovingPlatform, CUInt(2 + index), If(index = 0, 2.5F, 7.5F), 4.5F, 0)
            platform.Components("MovingPlatformComponent") = New MovingPlatformComponent With {
                .Axis = PlatformAxis.GridX, .Distance = If(index = 0, 3, -3), .Speed = 3, .WaitAtEnds = 0}
            stage.Entities.Add(platform)
        Next
        Dim runtime = New EngineRuntime()
        runtime.CreateAndActivateWorld("Opposing", stage)
        Dim player = New GridPlayerController(grid, 4.5F, 2.5F, 0)
        ' This check drives a CombatSession directly, without GameLevelRun, because it needs two
        ' platforms instead of the single one Start creates.
        Using combat = New CombatSession(runtime, grid, player)
            For frame = 1 To 180
                combat.Advance(1.0F / 60)
            Next
            Dim activeWorld = runtime.Worlds.ActiveWorld.World
            Dim first = activeWorld.GetComponent(Of TransformComponent)(New Entity(2))
            Dim second = activeWorld.GetComponent(Of TransformComponent)(New Entity(3))
            Require(second.Px - first.Px >= 1.498F, "Opposing kinematic platforms overlapped")
        End Using
    End Sub

End Module
