' Scripted end-to-end check of grid gameplay. It authors a 7x7 level with a walled doorway and a
' scene with a player, door, key, health pickup, exit and guard, then moves the player frame by
' frame through a GridPlayerController and CombatSession, throwing on the first failed
' expectation. Each step in Run depends on progress from the one before it: the key opens the
' door, the open door lets shots reach the guard, and the exit completes the level. Afterwards the
' live ECS state goes through a scene JSON round-trip, and the JSON saved before play is replayed
' in fresh runtimes to test restart, pause and exit gating.
Option Strict On
Option Explicit On
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid
Module InteractionChecks

    Public Sub Run()
        ' All gameplay geometry is derived from one logical grid map.
        Dim map As New GridMap(7, 7)
        Dim ground = map.AddLayer("Ground")
        ' Every cell of the 7x7 ground layer gets a cube, so the whole area is floor.
        For y As Integer = 0 To 6
            For x As Integer = 0 To 6
                ground.SetCell(x, y, New Cell() With {.Primitive = CellPrimitiveType.Cube})
            Next
        Next
        ' Intentionally leave a doorway in the wall for the door.
        For layerIndex As Integer = 1 To 2
            ' Each of the two passes adds another layer named "Wall" with cubes along row 3 except
            ' at column 3. The result is a two-layer wall whose only gap holds the door actor at
            ' (3.5, 3.5).
            Dim wall = map.AddLayer("Wall")
            For x As Integer = 0 To 6
                If x <> 3 Then wall.SetCell(x, 3, New Cell() With {.Primitive = CellPrimitiveType.Cube})
            Next
        Next

        Dim scene As New Scene("Interaction check")
        AddActor(scene, 1UI, "Player Spawn", 3.5F, 2.5F, Nothing)
        ' Entities(0) is the player because it was added first. The player's health and weapon are
        ' set here because AddActor attaches only one component.
        scene.Entities(0).Components("HealthComponent") = New HealthComponent
        scene.Entities(0).Components("WeaponComponent") = New WeaponComponent
        AddActor(scene, 2UI, "Door", 3.5F, 3.5F, New DoorComponent)
        AddActor(scene, 3UI, "Key", 2.5F, 2.5F, New PickupComponent With {.Kind = PickupKind.Key})
        AddActor(scene, 4UI, "Health", 2.5F, 1.5F, New PickupComponent With {.Amount = 40.0F})
        AddActor(scene, 5UI, "Exit", 3.5F, 5.5F, New ExitComponent)
        AddActor(scene, 6UI, "Guard", 3.5F, 4.5F, New EnemyComponent)
        ' Entities.Last is the guard added on the line above. Its health is set to 50, and the
        ' guard stands at (3.5, 4.5), beyond the door.
        scene.Entities.Last.Components("HealthComponent") = New HealthComponent With {.Maximum = 50.0F, .Current = 50.0F}

        ' Save the freshly authored level before its first playthrough. A restart
        ' and a later scene round-trip prove that transient session state is reset
        ' instead of becoming a modified level fingerprint.
        Dim initialSceneJson = System.Text.Json.JsonSerializer.Serialize(scene)
        Dim runtime As New EngineRuntime
        runtime.CreateAndActivateWorld("Interactions", scene)
        ' The controller starts at the Player Spawn coordinates, so the session's player and the
        ' scene's spawn entity agree.
        Dim player As New GridPlayerController(map, 3.5F, 2.5F, 0)
        Dim combat As New CombatSession(runtime, map, player)

        ' Collision stops the player at the closed door.
        For frame As Integer = 1 To 30
            ' Thirty frames of full forward input at 0.1 s each push toward the door. The check
            ' below requires Y to end at or below 3.238, short of the door centre at 3.5, with no
            ' door opened and no key picked up.
            player.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F, False)
            combat.Advance(0.1F)
        Next
        If player.Y > 3.238F OrElse combat.DoorsOpen <> 0 OrElse combat.Keys.Length <> 0 Then
            Throw New Exception("Locked door did not stop movement")
        End If
        ' The closed door also blocks shots and enemy attacks.
        combat.TryFire()
        If combat.LastHitEntity <> 0UI OrElse combat.Health <> 100.0F Then
            Throw New Exception("Shot or enemy attack passed through a closed door")
        End If

        ' The player returns to spawn first and then walks west to the key cell at (2.5, 2.5). The
        ' key is expected in Keys as "gold".
        MoveTo(player, combat, 3.5F, 2.5F)
        MoveTo(player, combat, 2.5F, 2.5F)
        If combat.Keys.Length <> 1 OrElse combat.Keys(0) <> "gold" Then
            Throw New Exception("Key was not collected")
        End If

        ' Standing at spawn next to the door while holding the key must open exactly one door.
        MoveTo(player, combat, 3.5F, 2.5F)
        If combat.DoorsOpen <> 1 Then Throw New Exception("Key did not open the nearby door")
        For frame As Integer = 1 To 3
            combat.Advance(0.1F)
        Next
        ' Two shots, each preceded by three 0.1 s frames, must leave no enemy alive against the
        ' guard's 50 health.
        combat.TryFire()
        For frame As Integer = 1 To 3
            combat.Advance(0.1F)
        Next
        combat.TryFire()
        If combat.EnemiesAlive <> 0 Then Throw New Exception("Open door still blocked firing")

        Dim entityManager = runtime.Worlds.ActiveWorld.World
        ' The health component comes straight from the active world, so the writes below change
        ' the value the session reads.
        Dim health = entityManager.GetComponent(Of HealthComponent)(New Entity(1UI))
        ' A player already at full health does not consume the health pickup.
        health.Current = 100.0F
        MoveTo(player, combat, 2.5F, 2.5F)
        ' The route passes the key cell to reach the health pickup at (2.5, 1.5). At 100 health
        ' the pickup must stay uncollected.
        MoveTo(player, combat, 2.5F, 1.5F)
        If entityManager.GetComponent(Of PickupComponent)(New Entity(4UI)).Collected Then
            Throw New Exception("Full-health player wasted the health pickup")
        End If
        ' The player is still standing on the pickup. With health at 55, one Advance must add the
        ' pickup's 40 to reach 95, and a second Advance must leave it at 95.
        health.Current = 55.0F
        combat.Advance(0.1F)
        If combat.Health <> 95.0F Then Throw New Exception("Health pickup did not restore health")
        combat.Advance(0.1F)
        If combat.Health <> 95.0F Then Throw New Exception("Health pickup was collected twice")

        MoveTo(player, combat, 3.5F, 1.5F)
        ' The player goes straight north through the open door and the dead guard's cell to the
        ' exit at (3.5, 5.5). After completion, TryFire must return False.
        MoveTo(player, combat, 3.5F, 5.5F)
        If Not combat.IsComplete OrElse combat.TryFire() Then
            Throw New Exception("Exit did not complete the level and stop firing")
        End If

        ' Snapshot copies the live component state back into the scene. Serializing, deserializing
        ' and instantiating it into a new World must keep the key (queried here as "GOLD"), the
        ' open door, the collected pickup and the activated exit.
        SceneEcsBridge.Snapshot(entityManager, scene)
        Dim reloaded As New TaldaNex.Engine.Core.ECS.World
        SceneEcsBridge.Instantiate(reloaded, SceneSerializer.Deserialize(System.Text.Json.JsonSerializer.Serialize(scene)))
        If Not reloaded.GetComponent(Of InventoryComponent)(New Entity(1UI)).HasKey("GOLD") _
        OrElse Not reloaded.GetComponent(Of DoorComponent)(New Entity(2UI)).IsOpen _
        OrElse Not reloaded.GetComponent(Of PickupComponent)(New Entity(4UI)).Collected _
        OrElse Not reloaded.GetComponent(Of ExitComponent)(New Entity(5UI)).Activated Then
            Throw New Exception("Interaction state did not survive scene roundtrip")
        End If

        ' The immutable scene fingerprint starts again; pausing must prevent a
        ' pickup from being collected before resume.
        Dim restartRuntime As New EngineRuntime
        ' initialSceneJson was captured before any play, so this world starts with no key and a
        ' closed door. The player is placed directly on the key cell.
        restartRuntime.CreateAndActivateWorld("Restart", SceneSerializer.Deserialize(initialSceneJson))
        Dim restartPlayer As New GridPlayerController(map, 2.5F, 2.5F, 0)
        Dim restartCombat As New CombatSession(restartRuntime, map, restartPlayer)
        restartRuntime.IsPaused = True
        ' While the runtime is paused, an Advance on the key cell must not collect anything. After
        ' resuming, one Advance must collect the key.
        restartCombat.Advance(0.1F)
        If restartCombat.Keys.Length <> 0 OrElse restartCombat.IsComplete OrElse restartCombat.DoorsOpen <> 0 Then
            Throw New Exception("Restart or paused interactions retained progress")
        End If
        restartRuntime.IsPaused = False
        restartCombat.Advance(0.1F)
        If restartCombat.Keys.Length <> 1 Then Throw New Exception("Resumed pickup did not collect")

        Dim exitRuntime As New EngineRuntime
        exitRuntime.CreateAndActivateWorld("Exit gate", SceneSerializer.Deserialize(initialSceneJson))
        ' The player starts on the exit from the pristine scene, without the key and with the
        ' guard alive.
        Dim exitPlayer As New GridPlayerController(map, 3.5F, 5.5F, 0)
        Dim exitCombat As New CombatSession(exitRuntime, map, exitPlayer)
        exitCombat.Advance(0.1F)
        If exitCombat.IsComplete Then Throw New Exception("Exit accepted a player without its required key")

        Dim exitWorld = exitRuntime.Worlds.ActiveWorld.World
        ' Adding "gold" to the inventory satisfies the key requirement only, so the living guard
        ' must still hold the exit shut. Setting guard entity 6 to zero health then unlocks it.
        exitWorld.GetComponent(Of InventoryComponent)(New Entity(1UI)).Keys.Add("gold")
        exitCombat.Advance(0.1F)
        If exitCombat.IsComplete Then Throw New Exception("Exit accepted a player before the guard was defeated")
        exitWorld.GetComponent(Of HealthComponent)(New Entity(6UI)).Current = 0.0F
        exitCombat.Advance(0.1F)
        If Not exitCombat.IsComplete Then Throw New Exception("Exit remained locked after objectives were met")
        CheckOccludedPickups()
    End Sub

    ''' <summary>
    ''' Every actor gets a TransformComponent dictionary with px, py and pz = 0. A supplied
    ''' component is stored under its runtime type name, together with a sprite. The player, passed
    ''' Nothing, gets only a transform.
    ''' </summary>
    Private Sub AddActor(scene As Scene, id As UInteger, name As String, x As Single, y As Single, component As Object)
        ' Authored scenes use generic transform metadata.
        Dim actor As New SceneEntity With {.Id = id, .Name = name}
        actor.Components("TransformComponent") = New Dictionary(Of String, Object) From {{"px", x}, {"py", y}, {"pz", 0}}
        If component IsNot Nothing Then
            actor.Components(component.GetType.Name) = component
            actor.Components("SpriteComponent") = New Dictionary(Of String, Object) From {
                {"texturePath", "proj:/test.bmp"}, {"size", 1}}
        End If
        scene.Entities.Add(actor)
    End Sub

    ''' <summary>
    ''' Each frame steers by the sign of the remaining offset, moving any axis still 0.15 or more
    ''' away, diagonally if both are. Strafe is the negated X sign: going from x 3.5 to 2.5 gives
    ''' deltaX = -1 and strafe = +1. The walk stops early when the target is reached or the level
    ''' completes, and throws after 100 frames.
    ''' </summary>
    Private Sub MoveTo(player As GridPlayerController, combat As CombatSession, x As Single, y As Single)
        ' Tests the same continuous movement controller as in-game.
        For frame As Integer = 1 To 100
            Dim deltaX = x - player.X
            Dim deltaY = y - player.Y
            If Math.Abs(deltaX) < 0.15F AndAlso Math.Abs(deltaY) < 0.15F Then Exit Sub
            Dim forward = If(Math.Abs(deltaY) >= 0.15F, Math.Sign(deltaY), 0)
            Dim strafe = If(Math.Abs(deltaX) >= 0.15F, -Math.Sign(deltaX), 0)
            player.StepMovement(forward, strafe, 0.0F, 0.0F, 0.1F, False)
            combat.Advance(0.1F)
            If combat.IsComplete Then Exit Sub
        Next
        Throw New Exception($"Could not reach interaction target ({x},{y}) from ({player.X},{player.Y})")
    End Sub

    ''' <summary>
    ''' This uses a separate 3x3 map with solid floor and one wall cube at the centre cell (1, 1).
    ''' </summary>
    Private Sub CheckOccludedPickups()
        Dim map As New GridMap(3, 3)
        Dim ground = map.AddLayer("Ground")
        For y As Integer = 0 To 2
            For x As Integer = 0 To 2
                ground.SetCell(x, y, New Cell() With {.Primitive = CellPrimitiveType.Cube})
            Next
        Next
        Dim walls = map.AddLayer("Wall")
        walls.SetCell(1, 1, New Cell() With {.Primitive = CellPrimitiveType.Cube})

        ' A wall separates one pickup from the player's start, and a floor
        ' separation keeps the other pickup out of reach.
        Dim scene As New Scene("Occluded pickup")
        AddActor(scene, 1UI, "Player Spawn", 0.75F, 1.5F, Nothing)
        ' x = 1.25 lies inside wall column 1, so the wall sits between this key and the player at
        ' x = 0.75.
        AddActor(scene, 2UI, "Hidden key", 1.25F, 1.5F, New PickupComponent With {.Kind = PickupKind.Key})
        AddActor(scene, 3UI, "Key on another floor", 0.75F, 1.5F, New PickupComponent With {.Kind = PickupKind.Key})
        ' Entities(2) is the third actor. Raising its pz to 3 puts the key on another floor while
        ' it shares the player's x and y, and one Advance must collect neither key.
        CType(scene.Entities(2).Components("TransformComponent"), Dictionary(Of String, Object))("pz") = 3
        Dim runtime As New EngineRuntime
        runtime.CreateAndActivateWorld("Occluded", scene)
        Dim combat As New CombatSession(runtime, map, New GridPlayerController(map, 0.75F, 1.5F, 0))
        combat.Advance(0.1F)
        If combat.Keys.Length <> 0 Then Throw New Exception("Pickup crossed a wall or floor separation")
    End Sub

End Module
