' Runs a smoke-test suite over the engine core and returns a status code: 0 when every check
' passes, 1 after the first failure. Run calls the local Test routines and the Run method of many
' check modules in a fixed order inside one Try. Each check signals failure by throwing, so the
' first exception skips every check after it and is written to standard error. The local tests
' build small grid maps, scenes, runtimes and temporary files, drive the engine types through
' them, and compare the results against hand-derived numbers. The input, package and scene tests
' use GUID-named temp paths and delete them in Finally blocks.
Imports System.IO
Imports System.Numerics
Imports System.Text.Json
Imports System.Threading
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Jobs
Imports TaldaNex.Engine.Core.Packaging
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Serialization
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Serialization

Module Smoke
    ''' <summary>
    ''' Returns 0 or 1 so a caller can pass it straight on as an exit code. No check returns a
    ''' status of its own: each one returns normally on success and throws on failure.
    ''' </summary>
    Public Function Run() As Integer
        Try
            TestSerialization()
            TestSceneRoundTrip()
            TestGridMapRoundTrip()
            TestGridPlayerController()
            TestPlayerCameraDirections()
            TestPlayerGeometryCollision()
            GridGeometryChecks.Run()
            WorldBuildingChecks.Run()
            TestInputSettings()
            TestCombat()
            AmmunitionChecks.Run()
            WeaponChecks.Run()
            CombatEffectsChecks.Run()
            NavigationChecks.Run()
            InteractionChecks.Run()
            ProjectChecks.Run()
            CampaignChecks.Run()
            CheckpointChecks.Run()
            ProgressChecks.Run()
            GamepadChecks.Run()
            InputActionChecks.Run()
            PhysicsChecks.Run()
            PlatformChecks.Run()
            TriggerChecks.Run()
            ScriptChecks.Run()
            VisualScriptChecks.Run()
            GeneralScriptChecks.Run()
            BindingChecks.Run()
            ConsoleChecks.Run()
            NpcChecks.Run()
            DecalChecks.Run()
            ArmorChecks.Run()
            AmbientSoundChecks.Run()
            AngledWallChecks.Run()
            ReflectionChecks.Run()
            TemplateChecks.Run()
            AnimationChecks.Run()
            TextureChecks.Run()
            MaterialChecks.Run()
            WorldMaterialChecks.Run()
            LightingChecks.Run()
            RayTracingChecks.Run()
            AudioChecks.Run()
            TestVfs()
            TestPackage()
            TestJobSystem()
            Console.WriteLine("Smoke tests: OK")
            Return 0
        Catch ex As Exception
            ' Prints the short message first, then the whole exception with its stack trace.
            Console.Error.WriteLine($"Smoke tests failed: {ex.Message}")
            Console.Error.WriteLine(ex)
            Return 1
        End Try
    End Function

    Private Sub TestInputSettings()
        ' A GUID-named file in the temp folder does not exist yet, so the first Load runs the
        ' missing-file path and must yield the default bindings.
        Dim settingsPath As String = Path.Combine(Path.GetTempPath(), $"cr_input_{Guid.NewGuid():N}.json")
        Try
            Dim bindings As GameInputBindings = GameInputBindings.Load(settingsPath)
            ' The default forward key code must be 87, so a change to the defaults has to update
            ' this value.
            If bindings.Keys(GameAction.MoveForward) <> 87 Then Throw New Exception("Default forward binding is wrong")
            bindings.Keys(GameAction.MoveForward) = 73
            bindings.MouseSensitivity = 0.35F
            bindings.InvertMouseY = True
            bindings.Save(settingsPath)

            Dim loaded As GameInputBindings = GameInputBindings.Load(settingsPath)
            If loaded.Keys(GameAction.MoveForward) <> 73 OrElse loaded.MouseSensitivity <> 0.35F OrElse Not loaded.InvertMouseY Then
                Throw New Exception("Input settings did not roundtrip")
            End If
            ' Keeps the last good file so that the failed save below can be checked for leaving it
            ' untouched.
            Dim validJson As String = File.ReadAllText(settingsPath)
            ' Copying the backward key onto forward creates a duplicate binding. Save must reject
            ' it with InvalidDataException before it writes anything.
            loaded.Keys(GameAction.MoveForward) = loaded.Keys(GameAction.MoveBackward)
            Try
                loaded.Save(settingsPath)
                Throw New Exception("Duplicate bindings were accepted")
            Catch ex As InvalidDataException
            End Try
            If File.ReadAllText(settingsPath) <> validJson Then Throw New Exception("Invalid settings replaced the saved controls")

            ' Copy must clone the Keys dictionary. The 27 (Escape) binding goes only into the
            ' copy, and the check after Validate confirms that the original still holds 73.
            loaded = bindings.Copy()
            loaded.Keys(GameAction.MoveForward) = 27
            Try
                loaded.Validate()
                Throw New Exception("Escape was accepted as a gameplay binding")
            Catch ex As InvalidDataException
            End Try
            If bindings.Keys(GameAction.MoveForward) <> 73 Then
                Throw New Exception("Editing a copy changed the original bindings")
            End If

            ' Simulates a version 1 file saved before Fire and Reload existed, with forward
            ' rebound to 32. Load must migrate it to version 6, keep the user's 32, and choose a
            ' Fire key other than 32. Migration must therefore fill in only the missing actions
            ' and avoid keys that are already taken.
            Dim legacy As GameInputBindings = bindings.Copy()
            legacy.Version = 1
            legacy.Keys.Remove(GameAction.Fire)
            legacy.Keys.Remove(GameAction.Reload)
            legacy.Keys(GameAction.MoveForward) = 32
            File.WriteAllText(settingsPath, JsonSerializer.Serialize(legacy))
            Dim migrated As GameInputBindings = GameInputBindings.Load(settingsPath)
            If migrated.Version <> 6 OrElse migrated.Keys(GameAction.MoveForward) <> 32 OrElse migrated.Keys(GameAction.Fire) = 32 Then
                Throw New Exception("Adding fire discarded or conflicted with saved user bindings")
            End If

            ' A version 2 file has no Reload binding while forward already uses 82, the R key
            ' according to the failure message. The migrated Reload default must not collide with
            ' it.
            Dim conflicting As New GameInputBindings() With {.Version = 2}
            conflicting.Keys.Remove(GameAction.Reload)
            conflicting.Keys(GameAction.MoveForward) = 82
            File.WriteAllText(settingsPath, JsonSerializer.Serialize(conflicting))
            Dim resolvedReload As GameInputBindings = GameInputBindings.Load(settingsPath)
            If resolvedReload.Version <> 6 OrElse resolvedReload.Keys(GameAction.MoveForward) <> 82 OrElse resolvedReload.Keys(GameAction.Reload) = 82 Then
                Throw New Exception("Reload migration conflicted with an existing R binding")
            End If

            ' LookDegrees(10, 5) must give yaw -10 and pitch 5: a positive horizontal delta lowers
            ' yaw and a positive vertical delta raises pitch. The 1000-degree pitch request then
            ' checks the clamp at 89.
            Dim map As New GridMap(4, 4)
            FillFloor(map.AddLayer("Ground"))
            Dim controller As New GridPlayerController(map, 2.0F, 2.0F, 0, 0.0F, 0.0F)
            controller.LookDegrees(10.0F, 5.0F)
            If controller.Yaw <> -10.0F OrElse controller.Pitch <> 5.0F Then
                Throw New Exception("Mouse look directions are incorrect")
            End If
            controller.LookDegrees(0.0F, 1000.0F)
            If controller.Pitch <> 89.0F Then Throw New Exception("Mouse look pitch was not clamped")

            ' Both controllers start at Y = 1 facing yaw 0, where forward input moves along +Y.
            ' One 0.1 s step at walk speed 2 gives 1.0 + 0.2 = 1.2. Passing True for run uses
            ' speed 4 and gives 1.4.
            Dim walker As GridPlayerController = New GridPlayerController(map, 2.0F, 1.0F, 0, 0.0F, 0.0F)
            Dim sprinter As GridPlayerController = New GridPlayerController(map, 2.0F, 1.0F, 0, 0.0F, 0.0F)
            walker.ApplyMovement(New PlayerMovementComponent() With {.WalkSpeed = 2.0F, .RunSpeed = 4.0F})
            sprinter.ApplyMovement(New PlayerMovementComponent() With {.WalkSpeed = 2.0F, .RunSpeed = 4.0F})
            walker.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
            sprinter.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F, True)
            If Math.Abs(walker.Y - 1.2F) > 0.001F OrElse Math.Abs(sprinter.Y - 1.4F) > 0.001F Then
                Throw New Exception($"Walk/run speeds were not applied ({walker.Y}, {sprinter.Y})")
            End If
            Try
                ' Call is required to invoke a method on a parenthesized New expression. Validate
                ' must reject a RunSpeed of 2 that is below the WalkSpeed of 3.
                Call (New PlayerMovementComponent() With {.WalkSpeed = 3.0F, .RunSpeed = 2.0F}).Validate()
                Throw New Exception("Run speed slower than walk speed was accepted")
            Catch ex As InvalidDataException
            End Try

            ' A version 5 file with no Run binding on keyboard or gamepad must migrate to Run on
            ' key 16 (Shift) and the left-stick click.
            Dim preRun As GameInputBindings = New GameInputBindings() With {.Version = 5}
            preRun.Keys.Remove(GameAction.Run)
            preRun.Gamepad.Buttons.Remove(GameAction.Run)
            File.WriteAllText(settingsPath, JsonSerializer.Serialize(preRun))
            Dim withRun As GameInputBindings = GameInputBindings.Load(settingsPath)
            If withRun.Version <> 6 OrElse withRun.Keys(GameAction.Run) <> 16 OrElse
               withRun.Gamepad.Buttons(GameAction.Run) <> GamepadControl.LeftStick Then
                Throw New Exception("Run migration did not default to Shift / left stick click")
            End If
        Finally
            ' Runs even when a check throws, so failed runs leave no settings files in the temp
            ' folder.
            If File.Exists(settingsPath) Then File.Delete(settingsPath)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the two-entity scene that the combat checks share. Entity 1 is the player spawn at
    ''' (3.5, 1.5) with health and a weapon. Entity 2 is a guard two cells ahead at (3.5, 3.5) with
    ''' 50 health, a sprite and enemy data. Transforms and sprites are given as key/value
    ''' dictionaries, while health, weapon and enemy are typed component objects, so the scene must
    ''' accept both forms.
    ''' </summary>
    Private Function CreateCombatScene() As Scene
        Dim scene As Scene = New Scene("Combat check")
        scene.Entities.Add(New SceneEntity() With {
            .Id = 1UI,
            .Name = "Player Spawn",
            .Components = New Dictionary(Of String, Object)() From {
                {"TransformComponent", New Dictionary(Of String, Object)() From {{"px", 3.5F}, {"py", 1.5F}, {"pz", 0}}},
                {"HealthComponent", New HealthComponent()},
                {"WeaponComponent", New WeaponComponent()}
            }
        })
        scene.Entities.Add(New SceneEntity() With {
            .Id = 2UI,
            .Name = "Guard",
            .Components = New Dictionary(Of String, Object)() From {
                {"TransformComponent", New Dictionary(Of String, Object)() From {{"px", 3.5F}, {"py", 3.5F}, {"pz", 0}}},
                {"SpriteComponent", New Dictionary(Of String, Object)() From {{"texturePath", "proj:/guard.bmp"}, {"size", 1.5F}}},
                {"HealthComponent", New HealthComponent() With {.Maximum = 50.0F, .Current = 50.0F}},
                {"EnemyComponent", New EnemyComponent()}
            }
        })
        Return scene
    End Function

    Private Sub TestCombat()
        Dim map As New GridMap(7, 7)
        Dim ground As GridLayer = map.AddLayer("Ground")
        FillFloor(ground)

        Dim scene As Scene = CreateCombatScene()
        ' Serialized before any runtime touches the scene, so this JSON keeps the guard at 50
        ' health. It is reused below to start fresh runtimes for the wall and restart checks.
        Dim json As String = JsonSerializer.Serialize(scene)
        Dim runtime As New EngineRuntime()
        runtime.CreateAndActivateWorld("Combat", scene)
        Dim controller As New GridPlayerController(map, 3.5F, 1.5F, 0, 0.0F, 0.0F)
        Dim combat As New CombatSession(runtime, map, controller)
        Dim ecsWorld As World = runtime.Worlds.ActiveWorld.World
        ' Only the guard has a sprite, so exactly one visual is expected.
        If combat.GetActorVisuals().Length <> 1 Then Throw New Exception("Enemy sprite was not exposed to rendering")

        ' Twenty 0.1 s steps at yaw 0 would carry the player well past the guard. The 2.951 limit
        ' matches the guard center of 3.5, minus the 0.35 enemy radius checked after the
        ' roundtrip, minus the 0.2 clearance the wall checks use (1.8 = 2 - 0.2, 4.8 = 5 - 0.2).
        For index As Integer = 1 To 20
            controller.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
        Next
        If controller.Y > 2.951F Then Throw New Exception("Player walked through a live actor")

        ' The first shot must hit entity 2 and take its health from 50 to 25. This matches the 25
        ' damage of a default WeaponComponent, which is asserted after the roundtrip.
        If Not combat.TryFire() OrElse combat.LastHitEntity <> 2UL OrElse
           ecsWorld.GetComponent(Of HealthComponent)(New Entity(2UI)).Current <> 25.0F Then
            Throw New Exception("Hitscan did not damage the aimed-at enemy")
        End If
        ' An immediate second shot must fail on cooldown and leave ShotsFired at 1.
        If combat.TryFire() OrElse combat.ShotsFired <> 1 Then Throw New Exception("Weapon cooldown allowed repeated immediate shots")
        ' While the runtime is paused, five seconds of Advance must neither let the guard damage
        ' the player nor run down the weapon cooldown, so TryFire still fails.
        runtime.IsPaused = True
        For index As Integer = 1 To 50
            combat.Advance(0.1F)
        Next
        If combat.Health <> 100.0F OrElse combat.TryFire() Then Throw New Exception("Combat advanced while paused")
        runtime.IsPaused = False
        ' After unpausing, 0.3 s is enough for the cooldown. The second 25-point shot takes the
        ' guard to 0, which must remove it from EnemiesAlive and from the rendered visuals.
        For index As Integer = 1 To 3
            combat.Advance(0.1F)
        Next
        If Not combat.TryFire() OrElse combat.EnemiesAlive <> 0 OrElse combat.GetActorVisuals().Length <> 0 Then
            Throw New Exception("Defeated enemy remained active or visible")
        End If

        ' With the guard dead, three more steps must carry the player past its center at Y = 3.5.
        controller.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
        controller.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
        controller.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
        If controller.Y <= 3.5F Then Throw New Exception("Defeated enemy still blocked movement")

        ' Writes the post-combat ECS state back into the scene, then sends it through JSON into a
        ' fresh World. The guard's zero health and the default enemy radius and weapon damage must
        ' all survive serialization.
        SceneEcsBridge.Snapshot(ecsWorld, scene)
        Dim restored As World = New World()
        SceneEcsBridge.Instantiate(restored, SceneSerializer.Deserialize(JsonSerializer.Serialize(scene)))
        If restored.GetComponent(Of HealthComponent)(New Entity(2UI)).Current <> 0.0F OrElse
           restored.GetComponent(Of EnemyComponent)(New Entity(2UI)).Radius <> 0.35F OrElse
           restored.GetComponent(Of WeaponComponent)(New Entity(1UI)).Damage <> 25.0F Then
            Throw New Exception("Combat components did not survive scene roundtrip")
        End If
        ' Starts a fresh runtime from the untouched JSON and puts a blocked wall on two layers at
        ' cell (3, 2), between the player in row 1 and the guard in row 3. Over six seconds
        ' neither the player's shot nor the guard's attack may cross the wall, so the two health
        ' values stay at 100 and 50.
        Dim secondRuntime As EngineRuntime = New EngineRuntime()
        secondRuntime.CreateAndActivateWorld("Blocked", SceneSerializer.Deserialize(json))
        Dim walledController As GridPlayerController = New GridPlayerController(map, 3.5F, 1.5F, 0, 0.0F, 0.0F)
        Dim lowerWall As GridLayer = map.AddLayer("Wall lower")
        Dim upperWall As GridLayer = map.AddLayer("Wall upper")
        lowerWall.SetCell(3, 2, New Cell() With {.Primitive = CellPrimitiveType.Cube, .Flags = CellFlags.Blocked})
        upperWall.SetCell(3, 2, New Cell() With {.Primitive = CellPrimitiveType.Cube, .Flags = CellFlags.Blocked})
        Dim walledCombat As CombatSession = New CombatSession(secondRuntime, map, walledController)
        walledCombat.TryFire()
        For index As Integer = 1 To 60
            walledCombat.Advance(0.1F)
        Next
        If walledCombat.LastHitEntity <> 0UL OrElse walledCombat.Health <> 100.0F OrElse
           secondRuntime.Worlds.ActiveWorld.World.GetComponent(Of HealthComponent)(New Entity(2UI)).Current <> 50.0F Then
            Throw New Exception("Weapon or enemy attack passed through a wall")
        End If

        ' Replacing the wall cells with empty Cells opens the line of sight. Twelve seconds of
        ' Advance must let the guard kill the player, and TryFire must refuse after that.
        lowerWall.SetCell(3, 2, New Cell())
        upperWall.SetCell(3, 2, New Cell())
        For index As Integer = 1 To 120
            walledCombat.Advance(0.1F)
        Next
        If Not walledCombat.IsDead OrElse walledCombat.TryFire() Then Throw New Exception("Player death did not stop firing")

        ' A third runtime from the same JSON must give a CombatSession with full health, one enemy
        ' and no shots fired. This shows that session state is rebuilt from the scene.
        Dim restartRuntime As EngineRuntime = New EngineRuntime()
        restartRuntime.CreateAndActivateWorld("Restart", SceneSerializer.Deserialize(json))
        Dim restarted As CombatSession = New CombatSession(
            restartRuntime,
            map,
            New GridPlayerController(map, 3.5F, 1.5F, 0, 0.0F, 0.0F))
        If restarted.Health <> 100.0F OrElse restarted.EnemiesAlive <> 1 OrElse restarted.ShotsFired <> 0 Then
            Throw New Exception("Restart did not restore combat state")
        End If
    End Sub

    Private Sub TestSerialization()
        ' Round-trips a small Integer array through MessagePack, then compares the length and each
        ' element.
        Dim value As Integer() = {1, 2, 3, 4, 5}

        Dim bytes As Byte() = MsgPackSerializer.Serialize(value)
        Dim restored As Integer() = MsgPackSerializer.Deserialize(Of Integer())(bytes)

        If restored Is Nothing OrElse restored.Length <> value.Length Then
            Throw New Exception("MsgPack roundtrip length mismatch")
        End If

        For index As Integer = 0 To value.Length - 1
            If restored(index) <> value(index) Then Throw New Exception($"MsgPack roundtrip value mismatch at {index}")
        Next
    End Sub

    Private Sub TestGridPlayerController()
        ' The ground layer is a full floor except for the Blocked cube at (2, 1). The upper layer
        ' holds a stair at (1, 1), another Blocked cube over (2, 1), and an unflagged cube at (1,
        ' 2).
        Dim map As New GridMap(4, 4)
        Dim ground As GridLayer = map.AddLayer("Ground")
        Dim upper As GridLayer = map.AddLayer("Upper")
        FillFloor(ground)
        ground.SetCell(2, 1, New Cell() With {
            .Flags = CellFlags.Blocked,
            .Primitive = CellPrimitiveType.Cube
        })
        upper.SetCell(1, 1, New Cell() With {.Primitive = CellPrimitiveType.Stair})
        upper.SetCell(2, 1, New Cell() With {
            .Primitive = CellPrimitiveType.Cube,
            .Flags = CellFlags.Blocked
        })
        upper.SetCell(1, 2, New Cell() With {.Primitive = CellPrimitiveType.Cube})
        ' The controller starts on layer 1 facing yaw 90, which moves along +X. The Blocked
        ' cells at x = 2 must hold X below 1.8.
        Dim controller As New GridPlayerController(map, 1.5F, 1.5F, 1, 90.0F, 0.0F)

        controller.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
        controller.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
        If controller.X >= 1.8F Then Throw New Exception("Player walked through a blocked cell")
        ' The controller starts on layer 1 over the stair at (1, 1). Going up must put the feet at
        ' 1.5 and coming back down must put them at 0.75, and each TryUseStair call must report
        ' success.
        If Not controller.TryUseStair(1) OrElse Math.Abs(controller.FeetHeight - 1.5F) > 0.001F OrElse
           Not controller.TryUseStair(-1) OrElse Math.Abs(controller.FeetHeight - 0.75F) > 0.001F Then
            Throw New Exception("Player could not traverse the stair geometry")
        End If
        ' From (2.5, 2.5), one 0.1 s step with full forward and strafe input must move at most
        ' 0.251. The bound implies a straight step of up to 0.25; adding full forward and full
        ' strafe without normalizing would make the step about 1.41 times longer.
        Dim diagonal As GridPlayerController = New GridPlayerController(map, 2.5F, 2.5F, 0, 0.0F, 0.0F)
        diagonal.StepMovement(1.0F, 1.0F, 0.0F, 0.0F, 0.1F)
        If Math.Sqrt(
            CDbl(diagonal.X - 2.5F) ^ 2.0R +
            CDbl(diagonal.Y - 2.5F) ^ 2.0R) > 0.251 Then
            Throw New Exception("Diagonal movement exceeded normal speed")
        End If
        ' On the floor of layer 0 the camera height must be 1.8.
        If Math.Abs(diagonal.CreateCamera().Z - 1.8F) > 0.001F Then
            Throw New Exception("Player eye height does not include the floor surface")
        End If

        Try
            ' (2.5, 1.5) lies in the ground cell (2,1) that is Blocked. The constructor itself
            ' must throw ArgumentException.
            Dim blockedSpawn As New GridPlayerController(map, 2.5F, 1.5F, 0, 0.0F, 0.0F)
            Throw New Exception("Blocked spawn was accepted")
        Catch ex As ArgumentException
        End Try

        ' Twenty steps backward along -X cover far more than the remaining distance. X staying at
        ' or above 0.2 shows that the map edge is enforced with the same clearance as walls.
        For index As Integer = 1 To 20
            controller.StepMovement(-1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
        Next
        If controller.X < 0.2F Then Throw New Exception("Player moved outside the map")
    End Sub

    ''' <summary>
    ''' For each cardinal yaw, builds a right-handed look-at matrix with forward (sin yaw, 0, cos
    ''' yaw), which maps grid X to world X and grid Y to world Z. A grid displacement transformed by
    ''' this matrix lands in view space, where positive X lies to the viewer's right.
    ''' </summary>
    Private Sub TestPlayerCameraDirections()
        Dim mapData As GridMap = New GridMap(8, 8)
        FillFloor(mapData.AddLayer("Ground"))

        For Each yaw As Single In {0.0F, 90.0F, 180.0F, 270.0F}
            Dim radians As Double = yaw * Math.PI / 180.0
            Dim camera As Matrix4x4 = Matrix4x4.CreateLookAt(
                Vector3.Zero,
                New Vector3(CSng(Math.Sin(radians)), 0.0F, CSng(Math.Cos(radians))),
                Vector3.UnitY)

            Dim strafing As GridPlayerController = New GridPlayerController(mapData, 4.0F, 4.0F, 0, yaw, 0.0F)
            ' The second StepMovement argument is strafe, and a positive value must move the
            ' player to the camera's right.
            strafing.StepMovement(0.0F, 1.0F, 0.0F, 0.0F, 0.1F)
            Dim rightwards As Vector3 = Vector3.TransformNormal(
                New Vector3(strafing.X - 4.0F, 0.0F, strafing.Y - 4.0F),
                camera)
            If rightwards.X <= 0.0F Then
                Throw New Exception($"Right strafe moved left in the camera at yaw {yaw}")
            End If

            Dim turning As GridPlayerController = New GridPlayerController(mapData, 4.0F, 4.0F, 0, yaw, 0.0F)
            ' The third argument is turning. After one step, the new forward direction seen from
            ' the old camera must lie to the right.
            turning.StepMovement(0.0F, 0.0F, 1.0F, 0.0F, 0.1F)
            Dim turnRadians As Double = turning.Yaw * Math.PI / 180.0
            Dim turnedRight As Vector3 = Vector3.TransformNormal(
                New Vector3(CSng(Math.Sin(turnRadians)), 0.0F, CSng(Math.Cos(turnRadians))),
                camera)
            If turnedRight.X <= 0.0F Then
                Throw New Exception($"Right turn looked left in the camera at yaw {yaw}")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills every cell with a plain Cube and no flags, giving a walkable floor.
    ''' </summary>
    Private Sub FillFloor(layer As GridLayer)
        ' Loops over the layer's own Height and Width, so it fits a layer of any size.
        For y As Integer = 0 To layer.Height - 1
            For x As Integer = 0 To layer.Width - 1
                layer.SetCell(x, y, New Cell() With {.Primitive = CellPrimitiveType.Cube})
            Next
        Next
    End Sub

    Private Sub TestPlayerGeometryCollision()
        Dim geometryMap As GridMap = New GridMap(7, 7)
        Dim lower As GridLayer = geometryMap.AddLayer("Ground")
        Dim upper As GridLayer = geometryMap.AddLayer("Upper")
        FillFloor(lower)
        ' This upper-layer square has no Blocked flag, yet it must still block the walker
        ' heading +X at yaw 90.
        upper.SetCell(5, 1, New Cell() With {.Primitive = CellPrimitiveType.Cube})
        ' Starting at X = 4.5 and facing +X, twenty steps must stop at 4.8, which is 0.2 short of
        ' the cube's face at X = 5.
        Dim walker As GridPlayerController = New GridPlayerController(geometryMap, 4.5F, 1.5F, 0, 90.0F, 0.0F)
        For index As Integer = 1 To 20
            walker.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
        Next
        If walker.X > 4.801F Then Throw New Exception("Player passed through unflagged wall geometry")
        ' Records Y at the wall, then pushes forward and right together. Y must grow while X stays
        ' held, so only the blocked part of the move is dropped.
        Dim wallY As Single = walker.Y
        For index As Integer = 1 To 3
            walker.StepMovement(1.0F, 1.0F, 0.0F, 0.0F, 0.1F)
        Next
        If walker.Y <= wallY OrElse walker.X > 4.801F Then Throw New Exception("Player did not slide along a wall")
        Try
            ' (5.5, 1.5) lies inside the unflagged upper cube, so construction must throw
            ' ArgumentException just as it does for a Blocked cell.
            Dim solidSpawn As New GridPlayerController(geometryMap, 5.5F, 1.5F, 0, 0.0F, 0.0F)
            Throw New Exception("Spawn inside solid geometry was accepted")
        Catch ex As ArgumentException
        End Try

        ' Repeats a climb for each stair rotation. (forward, right) is the rounded (sin, cos) of
        ' the rotation, which is the one-cell step along that facing as (X, Y) offsets. For 90 it
        ' is (1, 0): the stair sits at (3, 3), the landing cube at (4, 3), and the spawn at (2.5,
        ' 3.5), one cell before the stair and facing it.
        For Each rotationDegrees As Integer In {0, 90, 180, 270}
            Dim stairMap As GridMap = New GridMap(7, 7)
            Dim lowerLayer As GridLayer = stairMap.AddLayer("Lower")
            Dim upperLayer As GridLayer = stairMap.AddLayer("Higher")
            FillFloor(lowerLayer)
            upperLayer.SetCell(3, 3, New Cell() With {
                .Primitive = CellPrimitiveType.Stair,
                .Rotation = rotationDegrees
            })
            Dim radians As Double = rotationDegrees * Math.PI / 180.0
            Dim forward As Single = CSng(Math.Round(Math.Sin(radians)))
            Dim right As Single = CSng(Math.Round(Math.Cos(radians)))
            upperLayer.SetCell(3 + CInt(forward), 3 + CInt(right),
                               New Cell() With {.Primitive = CellPrimitiveType.Cube})
            Dim traversing As GridPlayerController = New GridPlayerController(
                stairMap, 3.5F - forward, 3.5F - right, 0, rotationDegrees, 0.0F)
            ' The camera height on the ground is the reference. Climbing must raise it by exactly
            ' 1.0 and set LayerZ to 1.
            Dim lowerCamera As Single = traversing.CreateCamera().Z
            For index As Integer = 1 To 12
                traversing.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
            Next
            If traversing.LayerZ <> 1 OrElse Math.Abs(traversing.CreateCamera().Z - lowerCamera - 1.0F) > 0.001F Then
                Throw New Exception($"Walking did not climb the stairs at rotation {rotationDegrees}")
            End If
            ' Nothing lies beyond the landing on the upper layer, so one more forward step must
            ' leave the position unchanged.
            Dim topX As Single = traversing.X
            Dim topY As Single = traversing.Y
            traversing.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
            If Math.Abs(traversing.X - topX) + Math.Abs(traversing.Y - topY) > 0.001F Then
                Throw New Exception("Player walked off an unsupported landing")
            End If
            ' Fourteen backward steps must bring the player back down to layer 0 at the original
            ' camera height.
            For index As Integer = 1 To 14
                traversing.StepMovement(-1.0F, 0.0F, 0.0F, 0.0F, 0.1F)
            Next
            If traversing.LayerZ <> 0 OrElse Math.Abs(traversing.CreateCamera().Z - lowerCamera) > 0.001F Then
                Throw New Exception($"Walking did not descend the stairs at rotation {rotationDegrees}")
            End If
        Next
    End Sub

    Private Sub TestGridMapRoundTrip()
        ' The ground stair flagged StairUp sits under an upper cube flagged StairDown at the same
        ' cell (2, 1), which makes a paired link. The texture and material values must survive the
        ' roundtrip.
        Dim mapData As New GridMap(4, 3)
        Dim ground As GridLayer = mapData.AddLayer("Ground")
        Dim upper As GridLayer = mapData.AddLayer("Upper")

        ground.SetCell(2, 1, New Cell() With {
            .Primitive = CellPrimitiveType.Stair,
            .Flags = CellFlags.StairUp,
            .Material = 4,
            .TexturePath = "proj:/stone.png"
        })
        upper.SetCell(2, 1, New Cell() With {
            .Primitive = CellPrimitiveType.Cube,
            .Flags = CellFlags.StairDown,
            .Material = 9
        })

        Dim json As String = GridMapJson.Serialize(mapData)
        Dim loaded As GridMap = GridMapJson.Deserialize(json)

        ' Scene loading must refuse grid-map JSON with InvalidDataException.
        Try
            SceneSerializer.Deserialize(json)
            Throw New Exception("Grid map was accepted as a scene")
        Catch ex As IO.InvalidDataException
        End Try

        If loaded.Version <> 1 OrElse
           loaded.Layers.Count <> 2 OrElse
           loaded.Layers(0).GetCell(2, 1).TexturePath <> "proj:/stone.png" OrElse
           loaded.Layers(1).GetCell(2, 1).Material <> 9 Then
            Throw New Exception("Multi-layer grid map roundtrip failed")
        End If

        ' After the first layer is removed, a newly added layer must get Z = 2 rather than a
        ' number the earlier layers already used.
        loaded.Layers.RemoveAt(0)
        If loaded.AddLayer("Replacement").Z <> 2 Then
            Throw New Exception("Grid layer elevation was reused")
        End If

        ' A one-element cell array no longer matches the 4 x 3 = 12 cells that the layer size
        ' implies, and Serialize must reject it.
        loaded.Layers(0).Cells = New Cell(0) {}
        Try
            GridMapJson.Serialize(loaded)
            Throw New Exception("Malformed grid map was accepted")
        Catch ex As IO.InvalidDataException
        End Try
    End Sub

    Private Sub TestPackage()
        ' Builds a staging folder holding a text asset, an empty file, a cache file that must be
        ' left out, a scene and a map that both reference proj:/asset.txt, and a level JSON that
        ' names the scene and map.
        Dim source As String = Path.Combine(Path.GetTempPath(), $"cr_pak_{Guid.NewGuid():N}")
        Directory.CreateDirectory(source)
        Try
            File.WriteAllText(Path.Combine(source, "asset.txt"), "asset")
            File.WriteAllBytes(Path.Combine(source, "empty.bin"), {})
            File.WriteAllText(Path.Combine(source, ".crcache.json"), "{}")
            Dim assetScene As Scene = New Scene("Packaged")
            Dim entity As SceneEntity = New SceneEntity() With {.Id = 1UI, .Name = "Sprite"}
            entity.Components("SpriteComponent") = New Dictionary(Of String, Object)() From {
                {"texturePath", "proj:/asset.txt"}
            }
            assetScene.Entities.Add(entity)
            If Not SceneSerializer.Save(assetScene, Path.Combine(source, "scene.crscene")) Then
                Throw New Exception("Could not create package scene")
            End If
            Dim assetMap As GridMap = New GridMap(2, 2)
            assetMap.AddLayer("Ground")
            assetMap.Layers(0).SetCell(0, 0, New Cell() With {
                .TexturePath = "proj:/asset.txt",
                .Primitive = CellPrimitiveType.Cube
            })
            GridMapIO.SaveToFile(assetMap, Path.Combine(source, "map.crmap"))
            File.WriteAllText(Path.Combine(source, "level.crlevel.json"),
                              "{""version"":1,""scene"":""scene.crscene"",""map"":""map.crmap""}")
            Dim pak As String = Path.Combine(source, "content.crpak")
            ' The package is written inside the folder it packs, so the second Pack also sees the
            ' first output. Byte-identical results require a stable ordering and the exclusion of
            ' content.crpak that is checked below.
            CrPak.Pack(source, pak, CompressionKind.Lz4)
            Dim firstBytes As Byte() = File.ReadAllBytes(pak)
            CrPak.Pack(source, pak, CompressionKind.Lz4)
            If Not firstBytes.SequenceEqual(File.ReadAllBytes(pak)) Then
                Throw New Exception("Package build was not deterministic")
            End If
            Using archive As CrPakReader = New CrPakReader(pak)
                If archive.ListNames().Contains(".crcache.json") OrElse archive.ListNames().Contains("content.crpak") Then
                    Throw New Exception("Package included staging metadata or its own output")
                End If
                ' A zero-length file must come back as a zero-length entry.
                Using entityStream As Stream = archive.Open("empty.bin")
                    If entityStream.Length <> 0 Then Throw New Exception("Empty package entry did not roundtrip")
                End Using
            End Using
            ' Overwrites byte 4 of a copy with 99, and the reader must reject the copy at
            ' construction as an unsupported version.
            Dim invalid As String = Path.Combine(source, "invalid.crpak")
            Dim invalidBytes As Byte() = File.ReadAllBytes(pak)
            invalidBytes(4) = 99
            File.WriteAllBytes(invalid, invalidBytes)
            Try
                Using archive As CrPakReader = New CrPakReader(invalid)
                End Using
                Throw New Exception("Unsupported package version was accepted")
            Catch ex As IO.InvalidDataException
            End Try
            ' Mounting the package as proj makes proj:/ references resolve inside the archive. The
            ' level must load its scene and its single-layer map from there.
            Dim fileSystem As IVirtualFileSystem = New SimpleVfs()
            fileSystem.Mount("proj", pak)
            Try
                Dim loaded As PackagedLevel = PackagedLevelLoader.Load(fileSystem, "proj", "level.crlevel.json")
                If loaded.Scene.Name <> "Packaged" OrElse loaded.Map.Layers.Count <> 1 Then
                    Throw New Exception("Packaged level did not load")
                End If
            Finally
                fileSystem.Unmount("proj")
            End Try
            ' The map now points at a file that exists neither in the folder nor in the package,
            ' and this time the folder itself is mounted. The loader must reject the missing
            ' reference.
            assetMap.Layers(0).SetCell(0, 0, New Cell() With {
                .TexturePath = "proj:/missing.png",
                .Primitive = CellPrimitiveType.Cube
            })
            GridMapIO.SaveToFile(assetMap, Path.Combine(source, "map.crmap"))
            fileSystem.Mount("proj", source)
            Try
                PackagedLevelLoader.Load(fileSystem, "proj", "level.crlevel.json")
                Throw New Exception("Missing asset reference was accepted")
            Catch ex As IO.InvalidDataException
            Finally
                fileSystem.Unmount("proj")
            End Try
            ' A lone StairUp stair on a one-layer map has no matching cell above it, so the loader
            ' must reject it.
            assetMap.Layers(0).SetCell(0, 0, New Cell() With {
                .Flags = CellFlags.StairUp,
                .Primitive = CellPrimitiveType.Stair
            })
            GridMapIO.SaveToFile(assetMap, Path.Combine(source, "map.crmap"))
            fileSystem.Mount("proj", source)
            Try
                PackagedLevelLoader.Load(fileSystem, "proj", "level.crlevel.json")
                Throw New Exception("Unpaired stair link was accepted")
            Catch ex As IO.InvalidDataException
            Finally
                fileSystem.Unmount("proj")
            End Try
        Finally
            ' The recursive delete also removes both package files written into the folder.
            Directory.Delete(source, True)
        End Try
    End Sub

    Private Sub TestSceneRoundTrip()
        Dim scenePath As String = Path.Combine(Path.GetTempPath(), $"cr_scene_{Guid.NewGuid():N}.json")
        Try
            Dim scene As Scene = New Scene("smoke")
            Dim entry As SceneEntity = New SceneEntity() With {.Id = 7UI, .Name = "Test"}
            ' Only px and sy are stored. After loading, Sx must come back as 1.0, so transform
            ' keys that are absent take defaults rather than zero.
            entry.Components("TransformComponent") = New Dictionary(Of String, Object)() From {
                {"px", 2.5F},
                {"sy", 3.0F}
            }
            entry.Components("SpriteComponent") = New Dictionary(Of String, Object)() From {
                {"texturePath", "proj:/sprites/test.png"},
                {"size", 2.0F}
            }
            entry.Components("MeshComponent") = New Dictionary(Of String, Object)() From {
                {"modelPath", "proj:/models/test.glb"}
            }
            ' CustomComponent has no typed counterpart here, yet Snapshot must still carry it
            ' through as entity data.
            entry.Components("CustomComponent") = New Dictionary(Of String, Object)() From {
                {"value", 42}
            }
            scene.Entities.Add(entry)

            If Not SceneSerializer.Save(scene, scenePath) Then Throw New Exception("Scene save failed")
            Dim loaded As Scene = SceneSerializer.Load(scenePath)

            Dim runtimeWorld As World = New World()
            ' Instantiate returns the mapping from scene IDs to ECS entities, which the lookups
            ' below use.
            Dim mapping As Dictionary(Of UInteger, Entity) = SceneEcsBridge.Instantiate(runtimeWorld, loaded)
            Dim transform As TransformComponent = runtimeWorld.GetComponent(Of TransformComponent)(mapping(7UI))
            If transform.Px <> 2.5F OrElse
               transform.Sy <> 3.0F OrElse
               transform.Sx <> 1.0F Then
                Throw New Exception("Scene transform roundtrip failed")
            End If
            Dim sprite As SpriteComponent = runtimeWorld.GetComponent(Of SpriteComponent)(mapping(7UI))
            Dim mesh As MeshComponent = runtimeWorld.GetComponent(Of MeshComponent)(mapping(7UI))
            If sprite.TexturePath <> "proj:/sprites/test.png" OrElse
               sprite.Size <> 2.0F OrElse
               mesh.ModelPath <> "proj:/models/test.glb" Then
                Throw New Exception("Scene asset component roundtrip failed")
            End If

            SceneEcsBridge.Snapshot(runtimeWorld, loaded)
            If loaded.Entities.Count <> 1 OrElse
               loaded.Entities(0).Id <> 7UI OrElse
               loaded.Entities(0).Name <> "Test" OrElse
               Not loaded.Entities(0).Components.ContainsKey("CustomComponent") Then
                Throw New Exception("Scene snapshot lost entity metadata")
            End If

            ' Ten cycles of save, load, instantiate and snapshot catch data that is lost or
            ' altered a little on each pass.
            For roundTrip As Integer = 1 To 10
                If Not SceneSerializer.Save(loaded, scenePath) Then Throw New Exception("Scene save failed during repeated roundtrip")
                loaded = SceneSerializer.Load(scenePath)
                Dim repeatedWorld As World = New World()
                SceneEcsBridge.Instantiate(repeatedWorld, loaded)
                SceneEcsBridge.Snapshot(repeatedWorld, loaded)
            Next
            If loaded.Entities(0).Name <> "Test" OrElse
               Not loaded.Entities(0).Components.ContainsKey("CustomComponent") OrElse
               Not loaded.Entities(0).Components.ContainsKey("SpriteComponent") OrElse
               Not loaded.Entities(0).Components.ContainsKey("MeshComponent") Then
                Throw New Exception("Repeated scene roundtrip lost metadata or asset components")
            End If

            ' After ID 7 has been loaded, the world must hand out a larger ID.
            Dim newEntity As Entity = runtimeWorld.CreateEntity()
            If newEntity.Id <= 7UI Then Throw New Exception("Scene ID allocator reused a loaded ID")
            runtimeWorld.AddComponent(Of TransformComponent)(newEntity, New TransformComponent())
            ' Snapshot must append the new entity after the loaded one.
            SceneEcsBridge.Snapshot(runtimeWorld, loaded)
            If loaded.Entities.Count <> 2 OrElse loaded.Entities(1).Id <> newEntity.Id Then
                Throw New Exception("New entity was not saved")
            End If

            ' Removing entity 7 from the world must drop it from the scene on the next Snapshot.
            runtimeWorld.RemoveEntity(mapping(7UI))
            SceneEcsBridge.Snapshot(runtimeWorld, loaded)
            If loaded.Entities.Count <> 1 OrElse loaded.Entities(0).Id <> newEntity.Id Then
                Throw New Exception("Deleted entity remained in scene")
            End If

            ' The first entity has no ID set. Instantiate must assign it 2, past the existing 1,
            ' and write that ID back into the scene entity.
            Dim legacy As Scene = New Scene("legacy")
            legacy.Entities.Add(New SceneEntity() With {.Name = "Missing ID"})
            legacy.Entities.Add(New SceneEntity() With {.Id = 1UI, .Name = "Existing ID"})
            SceneEcsBridge.Instantiate(New World(), legacy)
            If legacy.Entities(0).Id <> 2UI OrElse legacy.Entities(1).Id <> 1UI Then
                Throw New Exception("Legacy scene IDs were not allocated safely")
            End If

            ' Writes a scene whose two entities share ID 1. LoadSceneFromJson must return Nothing
            ' and leave the previously activated slot world active.
            Dim failedReload As EngineRuntime = New EngineRuntime()
            Dim activeSlot As WorldState = failedReload.CreateAndActivateWorld("slot", New Scene("original"))
            Dim invalidScene As Scene = New Scene("invalid")
            invalidScene.Entities.Add(New SceneEntity() With {.Id = 1UI})
            invalidScene.Entities.Add(New SceneEntity() With {.Id = 1UI})
            File.WriteAllText(scenePath, JsonSerializer.Serialize(invalidScene))
            If failedReload.LoadSceneFromJson(scenePath, "slot") IsNot Nothing OrElse
               failedReload.Worlds.ActiveWorld IsNot activeSlot Then
                Throw New Exception("Invalid scene replaced the active world")
            End If
        Finally
            If File.Exists(scenePath) Then File.Delete(scenePath)
        End Try
    End Sub

    Private Sub TestVfs()
        ' Mounts a temp folder under the name tmp and checks existence, reading, and confinement
        ' to the mount.
        Dim tempDir As String = Path.Combine(Path.GetTempPath(), $"cr_smoke_{Guid.NewGuid():N}")
        Directory.CreateDirectory(tempDir)
        File.WriteAllText(Path.Combine(tempDir, "hello.txt"), "hello")

        Dim fs As IVirtualFileSystem = New SimpleVfs()
        fs.Mount("tmp", tempDir)

        If Not fs.Exists("tmp:/hello.txt") Then Throw New Exception("VFS Exists failed")
        ' A path that uses ../ to escape the mount root must raise ArgumentException.
        Try
            fs.OpenRead("tmp:/../outside.txt")
            Throw New Exception("VFS allowed a path outside its mount")
        Catch ex As ArgumentException
        End Try

        Using s As Stream = fs.OpenRead("tmp:/hello.txt")
            Using sr As StreamReader = New StreamReader(s)
                If sr.ReadToEnd() <> "hello" Then Throw New Exception("VFS content mismatch")
            End Using
        End Using

        fs.Unmount("tmp")
        Directory.Delete(tempDir, True)
    End Sub

    Private Sub TestJobSystem()
        ' With one worker per processor, jobs run concurrently, so the shared counter is raised
        ' with Interlocked.Increment. Flush must block until all 100 jobs have run.
        Dim js As IJobSystem = New SimpleJobSystem(Environment.ProcessorCount)
        Dim counter As Integer = 0
        Dim total As Integer = 100

        For i As Integer = 1 To total
            js.Schedule(
                Sub()
                    Interlocked.Increment(counter)
                End Sub)
        Next

        js.Flush()
        If counter <> total Then Throw New Exception($"JobSystem count {counter} != {total}")
        ' StopWorkers is reached through the concrete SimpleJobSystem type.
        DirectCast(js, SimpleJobSystem).StopWorkers()
    End Sub
End Module
