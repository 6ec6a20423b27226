' Validates that a moving platform's whole travel stays inside the grid map and clear of solid
' cells, and advances a platform along its travel over time. ValidatePath builds one box that
' covers both ends of the travel plus headroom and tests every cell it touches on every layer.
' NextStep works on a copy of the saved state: it spends elapsed time on any end wait first, then
' on motion.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Runtime
Imports System.IO
Imports TaldaNex.Engine.Core.World.Grid

Namespace Core.Physics
Public Module PlatformGeometry
    Private Const Tolerance As Single = 0.0001F
    Private Const TransitionHeadroom As Single = 1.5F

    ''' <summary>Validates the full swept path: its AABB and all occupied intermediate cells must be traversable.</summary>
    Public Sub ValidatePath(map As GridMap, body As ActorBody, settings As MovingPlatformComponent)
        ' The offset's Z moves the map Y coordinate and its Y moves the feet height, so vertical
        ' travel only changes Feet.
        Dim delta = settings.Offset()
        Dim minX = Math.Min(body.X, body.X + delta.X) - body.ExtentX
        Dim maxX = Math.Max(body.X, body.X + delta.X) + body.ExtentX
        Dim minY = Math.Min(body.Y, body.Y + delta.Z) - body.ExtentY
        Dim maxY = Math.Max(body.Y, body.Y + delta.Z) + body.ExtentY
        Dim minFeet = Math.Min(body.Feet, body.Feet + delta.Y)
        ' The top spans the body height plus TransitionHeadroom above the higher end, so the deck
        ' keeps clearance over its whole path.
        Dim maxFeet = Math.Max(body.Feet, body.Feet + delta.Y) + body.Height + TransitionHeadroom
        ' The floor check allows the travel to reach half a unit below the lowest layer's Z.
        If minX < 0 OrElse minY < 0 OrElse maxX > map.Width OrElse maxY > map.Height OrElse
           minFeet < map.Layers.Min(Function(layer) layer.Z) - 0.5F Then
            Throw New InvalidDataException("Platform travel leaves the map. Adjust its axis/distance or extend the level.")
        End If

        For Each layer In map.Layers
            ' Tolerance trims the edges, so a box ending exactly on a boundary, such as maxY =
            ' 3.0, stops at row 2 and does not test row 3.
            For cy = CInt(Math.Floor(minY + Tolerance)) To CInt(Math.Floor(maxY - Tolerance))
                For cx = CInt(Math.Floor(minX + Tolerance)) To CInt(Math.Floor(maxX - Tolerance))
                    Dim obstacleBottom As Single, obstacleTop As Single
                    ' Bounds are passed relative to the cell, and a hit counts only if the solid's
                    ' vertical range overlaps feet-to-headroom by more than Tolerance, so surfaces
                    ' that merely touch pass.
                    If GridCellGeometry.TryGetSolidBounds(layer.GetCell(cx, cy), layer.Z,
                                                          minX - cx, maxX - cx, minY - cy, maxY - cy,
                                                          obstacleBottom, obstacleTop) AndAlso
                       obstacleTop > minFeet + Tolerance AndAlso obstacleBottom < maxFeet - Tolerance Then
                        Throw New InvalidDataException(
                            "Platform travel needs a clear shaft/path and 1.5 units of headroom above the deck. Clear the geometry or adjust the travel.")
                    End If
                Next
            Next
        Next
    End Sub
End Module

Friend Module PlatformTravel
    Public Function NextStep(settings As MovingPlatformComponent, state As MovingPlatformStateComponent,
                             elapsed As Single) As PlatformStep
        Dim result As New PlatformStep With {.Progress = state.Progress, .Returning = state.Returning,
                                             .WaitRemaining = state.WaitRemaining}
        ' Example: with elapsed 0.3 and WaitRemaining 0.2, the wait consumes 0.2 and only 0.1 is
        ' left for motion.
        Dim wait = Math.Min(elapsed, result.WaitRemaining)
        result.WaitRemaining -= wait
        elapsed -= wait
        If elapsed <= 0F Then Return result
        ' Progress is a 0..1 fraction of the travel: Speed 2, elapsed 0.1 and Distance 4 advance
        ' it by 0.05, and Abs makes the sign of Distance irrelevant.
        Dim distance = settings.Speed * elapsed / Math.Abs(settings.Distance)
        result.Progress = Math.Clamp(result.Progress + If(result.Returning, -distance, distance), 0F, 1F)
        ' Reaching either end sets Returning to true at 1 and false at 0 and restarts the wait,
        ' and time left after the clamp is not carried over.
        If result.Progress = 0F OrElse result.Progress = 1F Then
            result.Returning = result.Progress = 1F
            result.WaitRemaining = settings.WaitAtEnds
        End If
        Return result
    End Function
End Module
End Namespace
