' Runs world-building brushes against small grid maps and throws on the first result that departs
' from the expected geometry, collision or edit reporting. One 10×10 map is built up step by step,
' so each later check relies on the room built first: re-applying it, keeping a material, walking
' into its wall, erasing a wall and finally rejecting a degenerate room. Each stair rotation
' instead gets a fresh two-floor map, and a player controller is stepped through it to prove the
' stairs can be walked.
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing

Friend Module WorldBuildingChecks

    Public Sub Run()
        Dim unchanged = 0
        Dim map As New GridMap(10, 10)
        map.AddLayer("Floor")
        WorldBuilding.Apply(map, 0, WorldBrush.Room, 0, 0, 8, 8, Nothing, 0, Nothing, Nothing)
        ' The room brush on one floor layer must add layers to make three, and the layer at Z=1
        ' must hold a blocked cell at (0,4), which lies on the room's x=0 edge.
        If map.Layers.Count <> 3 OrElse map.Layers.Single(Function(layer) layer.Z = 1).GetCell(0, 4).Flags <> CellFlags.Blocked Then
            Throw New Exception("Room brush did not build stacked unit walls")
        End If
        ' Repeating the identical room must make Apply return False and never invoke the callback
        ' passed in this position, so unchanged geometry reports no edit.
        If WorldBuilding.Apply(map, 0, WorldBrush.Room, 0, 0, 8, 8, Nothing, 0, Sub() unchanged += 1, Nothing) OrElse unchanged <> 0 Then
            Throw New Exception("Unchanged world geometry notified an edit")
        End If
        ' A material is written into one floor cell by hand so the next Floor brush over that cell
        ' can be checked for keeping it.
        Dim material = map.Layers(0).GetCell(2, 2)
        material.Material = 42
        map.Layers(0).SetCell(2, 2, material)
        WorldBuilding.Apply(map, 0, WorldBrush.Floor, 2, 2, 2, 2, Nothing, 0, Nothing, Nothing)
        If map.Layers(0).GetCell(2, 2).Material <> 42 Then Throw New Exception("World building silently reset an existing material")
        ' The controller starts inside the room at (2.5, 4.5) and is stepped 20 times with forward
        ' input. X must stay at or above about 1.2, so the wall column at x=0 has to stop it.
        Dim controller As New GridPlayerController(map, 2.5!, 4.5!, 0, 270, 0, Nothing, Nothing)
        For i = 1 To 20 : controller.StepMovement(1, 0, 0, 0, 0.1!, False) : Next
        If controller.X < 1.199! Then
            Throw New Exception("Room brush walls do not collide")
        End If
        ' Erasing walls at (0,4) must leave the floor cube at Z=0 intact and empty the wall cell
        ' on the Z=1 layer.
        WorldBuilding.Apply(map, 0, WorldBrush.EraseWalls, 0, 4, 0, 4, Nothing, 0, Nothing, Nothing)
        If map.Layers(0).GetCell(0, 4).Primitive <> CellPrimitiveType.Cube OrElse map.Layers.Single(Function(layer) layer.Z = 1).GetCell(0, 4).Primitive <> CellPrimitiveType.None Then
            Throw New Exception("Wall eraser damaged the floor or retained a wall")
        End If
        ' Floors fill layer Z=0 and layer Z=3, and a single stair flight at (4,4) joins them for
        ' each of the four yaws.
        For Each yaw In {0, 90, 180, 270}
            Dim slope As New GridMap(10, 10)
            slope.AddLayer("Floor")
            WorldBuilding.Apply(slope, 0, WorldBrush.Floor, 0, 0, 9, 9, Nothing, 0, Nothing, Nothing)
            slope.Layers.Add(New GridLayer("Upper floor", 10, 10, 3))
            WorldBuilding.Apply(slope, 3, WorldBrush.Floor, 0, 0, 9, 9, Nothing, 0, Nothing, Nothing)
            WorldBuilding.Apply(slope, 0, WorldBrush.StairFlight, 4, 4, 4, 4, Nothing, yaw, Nothing, Nothing)
            ' Rounding turns the yaw into a unit grid direction and clears float residue such as
            ' sin(180°). For example, yaw 0 gives (0,1), so the controller starts at (4.5, 3.5),
            ' one cell behind the stair.
            Dim outgoingX = CSng(Math.Round(Math.Sin(yaw * Math.PI / 180)))
            Dim outgoingY = CSng(Math.Round(Math.Cos(yaw * Math.PI / 180)))
            Dim controllerOnStair As New GridPlayerController(slope, 4.5! - outgoingX, 4.5! - outgoingY, 0, yaw, 0, Nothing, Nothing)
            For i = 1 To 16 : controllerOnStair.StepMovement(1, 0, 0, 0, 0.1!, False) : Next
            ' After 16 steps the walker must have reached the Z=3 layer with its feet at 3.5,
            ' within 0.001.
            If controllerOnStair.LayerZ <> 3 OrElse Math.Abs(controllerOnStair.FeetHeight - 3.5F) > 0.001F Then
                Throw New Exception($"Stair-flight brush does not traverse at rotation {yaw}")
            End If
            ' Mesh generation must also succeed for each stair rotation. Any exception here fails
            ' the check.
            TaldaNex.Engine.Rendering.Grid.GridMeshGenerator.BuildFromGrid(slope, 1.0F, 1.0F)
        Next

        ' The layer count is recorded first so a rejected brush can be shown to leave the map
        ' unchanged.
        Dim levelCount = map.Layers.Count
        Try
            ' A room from (1,1) to (2,2) has no interior cells, so Apply must throw
            ' ArgumentException before adding any layer.
            WorldBuilding.Apply(map, 0, WorldBrush.Room, 1, 1, 2, 2, Nothing, 0, Nothing, Nothing)
            Throw New Exception("Room brush accepted a room with no interior")
        Catch expected As ArgumentException
        End Try
        If map.Layers.Count <> levelCount Then Throw New Exception("Invalid brush changed the map")
    End Sub

End Module
