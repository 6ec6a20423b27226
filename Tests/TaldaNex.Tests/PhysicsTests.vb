Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid

Public Class PhysicsTests
    <Fact>
    Public Sub PlayerStopsAtWallAndFallsOffLedge()
        ' Floor tops at 0.5; a ledge over rows 0..2 tops at 1.5, with a wall on it at column 4.
        Dim map As New GridMap(6, 6)
        For z = 0 To 3
            Dim layer = map.AddLayer($"Layer {z}")
            For y = 0 To 5
                For x = 0 To 5
                    ' Layer 0 covers the whole floor. Layer 1 adds the ledge on rows y 0..2.
                    ' Layers 2 and 3 stack a two-cube wall at x 4 on those rows.
                    If z = 0 OrElse (z = 1 AndAlso y <= 2) OrElse (z >= 2 AndAlso x = 4 AndAlso y <= 2) Then
                        layer.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube})
                    End If
                Next
            Next
        Next
        ' The player starts at x 2.5, y 1.5, on the ledge rows.
        Dim player As New GridPlayerController(map, 2.5F, 1.5F, 1)
        Using physics As New PhysicsSession(New TaldaNex.Engine.Core.ECS.World(), map, player)
            For frame = 1 To 60
                ' 60 steps of 1/60 s give one second of the same input. The wall face is at x 4.0,
                ' and X has to stop 0.2 to 0.3 short of it while the feet stay at the ledge top.
                player.StepMovement(0, -1, 0, 0, 1.0F / 60)
                physics.Advance(1.0F / 60)
            Next
            Assert.InRange(player.X, 3.7F, 3.8F)
            Assert.Equal(1.5F, player.FeetHeight, 3)

            For frame = 1 To 120
                ' For the first 60 frames the first movement input is 1, then the input is zero so
                ' the fall can settle. Y above 3 means the player has left rows 0..2 and landed on
                ' the floor top at 0.5.
                player.StepMovement(If(frame <= 60, 1, 0), 0, 0, 0, 1.0F / 60)
                physics.Advance(1.0F / 60)
            Next
            Assert.True(player.Y > 3.0F AndAlso player.IsGrounded)
            Assert.Equal(0.5F, player.FeetHeight, 3)
        End Using
    End Sub

    <Fact>
    Public Sub OpenOncePlateUnderTheStartingPlayerStaysUnlatched()
        ' The player starts on the plate: the first step sees a stay, not an enter, so the
        ' open-once door stays shut.
        Dim map As New GridMap(6, 8)
        map.AddLayer("Floor")
        For y = 0 To 7
            For x = 0 To 5
                map.Layers(0).SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube})
            Next
        Next
        Dim level As New Scene("Start on a plate")
        ' The spawn and the plate share (2.5, 2.5), so the player starts inside the plate's
        ' volume.
        level.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1UI, 2.5F, 2.5F, 0))
        Dim plate = GameplayAuthoring.CreateItem(GameplayItemKind.PressurePlate, 2UI, 2.5F, 2.5F, 0)
        ' The replaced volume links the plate to entity 3, the door, in OpenOnce mode.
        plate.Components("TriggerVolumeComponent") = New TriggerVolumeComponent With {.DoorId = 3UI, .Mode = TriggerMode.OpenOnce}
        level.Entities.Add(plate)
        ' The door is at y 5.25, well away from the player's start.
        Dim door = GameplayAuthoring.CreateItem(GameplayItemKind.Door, 3UI, 2.5F, 5.25F, 0)
        door.Components("DoorComponent") = New DoorComponent With {.Activation = DoorActivation.Trigger}
        level.Entities.Add(door)
        Dim engine As New EngineRuntime()
        engine.CreateAndActivateWorld("Plate", level)
        ' The player starts on the plate.
        Dim player As New GridPlayerController(map, 2.5F, 2.5F, 0, 0F, 0F, Nothing, Nothing)
        Using run As New GameLevelRun(New PackagedLevel(level, map, Nothing, Nothing), engine, player, New CombatSession(engine, map, player, Nothing, Nothing))
            Dim world = engine.Worlds.ActiveWorld.World
            Dim phases As New List(Of TriggerPhase)()
            ' The subscription is disposed after one Advance, so only that step's overlap phases
            ' are collected.
            Using world.Events.Subscribe(Of TriggerOverlapEvent)(Sub(evt As TriggerOverlapEvent) phases.Add(evt.Phase))
                run.Combat.Advance(0.05F)
            End Using
            ' Exactly one event, and it is Stay, not Enter. The next line shows the door therefore
            ' did not latch open.
            Assert.Equal({TriggerPhase.Stay}, phases)
            Assert.False(world.GetComponent(Of DoorComponent)(New Entity(3UI)).IsOpen)
        End Using
    End Sub
End Class
