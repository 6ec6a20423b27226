Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Runtime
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
                    If z = 0 OrElse (z = 1 AndAlso y <= 2) OrElse (z >= 2 AndAlso x = 4 AndAlso y <= 2) Then
                        layer.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube})
                    End If
                Next
            Next
        Next
        Dim player As New GridPlayerController(map, 2.5F, 1.5F, 1)
        Using physics As New PhysicsSession(New TaldaNex.Engine.Core.ECS.World(), map, player)
            For frame = 1 To 60
                player.StepMovement(0, -1, 0, 0, 1.0F / 60)
                physics.Advance(1.0F / 60)
            Next
            Assert.InRange(player.X, 3.7F, 3.8F)
            Assert.Equal(1.5F, player.FeetHeight, 3)

            For frame = 1 To 120
                player.StepMovement(If(frame <= 60, 1, 0), 0, 0, 0, 1.0F / 60)
                physics.Advance(1.0F / 60)
            Next
            Assert.True(player.Y > 3.0F AndAlso player.IsGrounded)
            Assert.Equal(0.5F, player.FeetHeight, 3)
        End Using
    End Sub
End Class
