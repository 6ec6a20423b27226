' Turns transforms and rigid-body sizes into world boxes, tells whether a box rests on a moving
' platform, and checks loaded physics state. ValidateRuntime rejects a save if any box leaves the
' level range, cuts into solid cells, or overlaps another box. ValidateTransform limits transforms
' to a quarter-turn yaw and scales in (0, 4], which Bounds relies on when it swaps width and
' depth.
Imports System.IO
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid

Namespace Core.Physics
Public Module RigidBodyGeometry
    Private Const Tolerance As Single = 0.04F

    Public Function Bounds(t As TransformComponent, body As RigidBodyComponent) As ActorBody
        ' A yaw of 90 or 270 swaps the footprint axes, while 0 or 180 keeps them, because 180 Mod
        ' 180 is 0.
        Dim swapped = CInt(t.Ry) Mod 180 <> 0
        ' Feet sits half a unit above Pz, and each size is multiplied by the scale of the axis it
        ' ends up on.
        Return New ActorBody With {.X = t.Px, .Y = t.Py, .Feet = t.Pz + 0.5F,
                                   .Width = If(swapped, body.Depth * t.Sz, body.Width * t.Sx),
                                   .Depth = If(swapped, body.Width * t.Sx, body.Depth * t.Sz),
                                   .Height = body.Height * t.Sy}
    End Function

    ''' <summary>
    ''' A platform can pass its own id as excluded so it does not count as standing on itself, and
    ''' the default 0 excludes nothing.
    ''' </summary>
    Public Function OnPlatform(body As ActorBody, world As ECS.World, Optional excluded As UInteger = 0UI) As Boolean
        For Each pair In world.Query(Of MovingPlatformComponent)()
            If pair.Item1.Id = excluded Then Continue For
            Dim b = Bounds(world.GetComponent(Of TransformComponent)(pair.Item1), world.GetComponent(Of RigidBodyComponent)(pair.Item1))
            ' A body rests on a platform when its feet are within 0.002 of the platform top and
            ' its footprint lies fully inside the platform's, with 0.001 slack; for example, top
            ' 2.5 and feet 2.501 count.
            If Math.Abs(body.Feet - b.Feet - b.Height) < 0.002F AndAlso
               Math.Abs(body.X - b.X) + body.ExtentX <= b.ExtentX + 0.001F AndAlso
               Math.Abs(body.Y - b.Y) + body.ExtentY <= b.ExtentY + 0.001F Then Return True
        Next
        Return False
    End Function

    Public Sub ValidateRuntime(map As GridMap, world As ECS.World)
        ' Every entity with a rigid body is checked, including any platform that has one.
        Dim boxes = world.Query(Of RigidBodyComponent)().Select(
            Function(pair) Bounds(world.GetComponent(Of TransformComponent)(pair.Item1), pair.Item2)).ToArray()
        For Each box In boxes
            ' The horizontal limits allow 0.04 of slack, and the vertical limits run from 7 below
            ' the lowest layer Z to 64 above the highest.
            If box.X - box.ExtentX < -Tolerance OrElse box.Y - box.ExtentY < -Tolerance OrElse
               box.X + box.ExtentX > map.Width + Tolerance OrElse box.Y + box.ExtentY > map.Height + Tolerance OrElse
                 box.Feet < map.Layers.Min(Function(layer) layer.Z) - 7 OrElse
                 box.Feet > map.Layers.Max(Function(layer) layer.Z) + 64 Then
                Throw New InvalidDataException("Saved physics box is outside the level bounds.")
            End If
            For Each layer In map.Layers
                ' The box is shrunk by Tolerance before the cells are tested, so contact with
                ' terrain up to 0.04 deep is accepted.
                For cy = CInt(Math.Floor(box.Y - box.ExtentY + Tolerance)) To CInt(Math.Floor(box.Y + box.ExtentY - Tolerance))
                    For cx = CInt(Math.Floor(box.X - box.ExtentX + Tolerance)) To CInt(Math.Floor(box.X + box.ExtentX - Tolerance))
                        Dim bottom As Single, top As Single
                        If GridCellGeometry.TryGetSolidBounds(layer.GetCell(cx, cy), layer.Z,
                                                              box.X - box.ExtentX + Tolerance - cx,
                                                              box.X + box.ExtentX - Tolerance - cx,
                                                              box.Y - box.ExtentY + Tolerance - cy,
                                                              box.Y + box.ExtentY - Tolerance - cy,
                                                              bottom, top) AndAlso
                           top > box.Feet + Tolerance AndAlso bottom < box.Feet + box.Height - Tolerance Then
                            Throw New InvalidDataException("Saved physics box intersects solid terrain.")
                        End If
                    Next
                Next
            Next
        Next
        ' Each pair is tested once, and overlap must exceed Tolerance on all three axes, so boxes
        ' that touch or stack still pass.
        For a = 0 To boxes.Length - 1
            For b = a + 1 To boxes.Length - 1
                If Math.Abs(boxes(a).X - boxes(b).X) < boxes(a).ExtentX + boxes(b).ExtentX - Tolerance AndAlso
                   Math.Abs(boxes(a).Y - boxes(b).Y) < boxes(a).ExtentY + boxes(b).ExtentY - Tolerance AndAlso
                   boxes(a).Feet + boxes(a).Height > boxes(b).Feet + Tolerance AndAlso
                   boxes(b).Feet + boxes(b).Height > boxes(a).Feet + Tolerance Then
                    Throw New InvalidDataException("Saved physics boxes overlap.")
                End If
            Next
        Next
    End Sub

    Public Sub ValidateTransform(t As TransformComponent)
        ' Only yaw may be non-zero, and it must be a multiple of 90; each scale must be above 0
        ' and at most 4.
        If t.Rx <> 0F OrElse t.Rz <> 0F OrElse t.Ry Mod 90F <> 0F OrElse
           {t.Sx, t.Sy, t.Sz}.Any(Function(v) v <= 0F OrElse v > 4F) Then
            Throw New InvalidDataException("Physics boxes need positive scales up to 4 and a quarter-turn yaw.")
        End If
    End Sub
End Module
End Namespace
