' Edits a GridMap in place for the world-building tools: Expand grows every layer to a larger
' size, Validate rejects a brush stroke before anything changes, and Apply runs Validate and then
' writes the stroke. Apply sends each brush to its own branch. The stair flight and rectangle
' brushes write through SetCell, which creates the layer for a needed elevation on demand and
' skips writes that would change nothing. Layers are found by their Z value, and walls and shapes
' sit on the two layers above the floor elevation they belong to. The optional beforeChange
' callback runs before each individual mutation, so it can fire several times in one call.
Imports TaldaNex.Engine.Core.Runtime

Namespace Core.World.Grid.Editing
Public Module WorldBuilding
    ''' <summary>
    ''' Rebuilds each layer at the new size and copies the old cells to the same coordinates.
    ''' Growing 32 × 32 to 64 × 48 keeps cells (0..31, 0..31) and leaves the rest as the new
    ''' GridLayer created them. Shrinking either side, or going past 128, throws before the map is
    ''' touched.
    ''' </summary>
    Public Sub Expand(map As GridMap, width As Integer, height As Integer)
        If width < map.Width OrElse height < map.Height OrElse width > 128 OrElse height > 128 Then
            Throw New ArgumentException("World expansion preserves existing cells and supports up to 128 × 128 cells.")
        End If

        Dim layers = New List(Of GridLayer)()
        For Each source In map.Layers
            Dim layer = New GridLayer(source.Name, width, height, source.Z)
            For y = 0 To source.Height - 1
                For x = 0 To source.Width - 1 : layer.SetCell(x, y, source.GetCell(x, y)) : Next
            Next
            layers.Add(layer)
        Next
        ' The size and layer list are replaced only after every copy has finished, so a failure
        ' while copying leaves the map as it was.
        map.Width = width
        map.Height = height
        map.Layers = layers
    End Sub

    ''' <summary>
    ''' Throws ArgumentException with a message for the user on the first rule a stroke breaks, and
    ''' returns normally otherwise. Apply calls it first, so a rejected stroke changes nothing. Both
    ''' corner cells must lie inside the map, and a floor layer at elevation must already exist.
    ''' </summary>
    Public Sub Validate(map As GridMap, elevation As Integer, brush As WorldBrush, x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer, rotation As Integer)
        If map Is Nothing OrElse Not [Enum].IsDefined(GetType(WorldBrush), brush) Then _
            Throw New ArgumentException("Choose a world-building tool.")
        If Not map.Layers.Any(Function(layer) layer.Z = elevation) Then Throw New ArgumentException("Choose an existing floor.")

        For Each cell In {(x0, y0), (x1, y1)}
            If cell.Item1 < 0 OrElse cell.Item2 < 0 OrElse cell.Item1 >= map.Width OrElse cell.Item2 >= map.Height Then _
                Throw New ArgumentException("Keep the brush inside the map.")
        Next
        If (brush = WorldBrush.AngledWall OrElse brush = WorldBrush.RotateShape) AndAlso rotation Mod 90 <> 0 Then _
            Throw New ArgumentException("Shapes turn in 90-degree increments.")
        ' Rotating needs a rotatable shape at the clicked cell on the floor layer or one of the
        ' two layers above it, which is where Apply looks.
        If brush = WorldBrush.RotateShape AndAlso Not map.Layers.Any(Function(layer) layer.Z >= elevation AndAlso layer.Z <= elevation + 2 AndAlso IsRotatable(layer.GetCell(x0, y0))) Then _
            Throw New ArgumentException("Click a stair, wedge or angled wall on this floor to rotate it.")

        ' Corner differences of at least 2 mean at least three cells per side, which leaves an
        ' interior row and column inside the perimeter walls.
        If brush = WorldBrush.Room AndAlso (Math.Abs(x1 - x0) < 2 OrElse Math.Abs(y1 - y0) < 2) Then _
            Throw New ArgumentException("Drag a room at least 3 × 3 cells so there is space inside its walls.")

        If brush = WorldBrush.Ladder Then
            Dim lowerCell = map.Layers.Single(Function(layer) layer.Z = elevation).GetCell(x0, y0)
            If lowerCell.Primitive <> CellPrimitiveType.Cube OrElse (lowerCell.Flags And CellFlags.Blocked) <> 0 Then _
                Throw New ArgumentException("Start a ladder on a clear floor cell.")
            ' LadderTop picks the lowest clear floor cube at least three levels up. Every layer
            ' between must be empty at this cell, and so must the two layers above that top, for
            ' headroom.
            Dim upper = LadderTop(map, elevation, x0, y0)
            If upper Is Nothing Then Throw New ArgumentException("A ladder needs a clear floor directly above this cell, at least three units higher.")
            For Each middle In map.Layers.Where(Function(layer) layer.Z > elevation AndAlso layer.Z < upper.Z)
                If middle.GetCell(x0, y0).Primitive <> CellPrimitiveType.None Then _
                    Throw New ArgumentException("The ladder shaft is obstructed. Clear the cells between the two floors.")
            Next
            For Each above In map.Layers.Where(Function(layer) layer.Z > upper.Z AndAlso layer.Z <= upper.Z + 2)
                If above.GetCell(x0, y0).Primitive <> CellPrimitiveType.None Then _
                    Throw New ArgumentException("The ladder's upper landing needs headroom.")
            Next
        End If
        If brush = WorldBrush.StairFlight Then
            If rotation Mod 90 <> 0 Then _
                Throw New ArgumentException("Stairs turn in 90-degree increments.")
            ' Gives the direction the flight climbs as a unit step: 0 degrees gives (0, 1), 90
            ' gives (1, 0) and 180 gives (0, -1), because CInt rounds the tiny leftover sine or
            ' cosine to 0.
            Dim stepX = CInt(Math.Sin(rotation * Math.PI / 180)), stepY = CInt(Math.Cos(rotation * Math.PI / 180))
            ' The approach is the cell one step behind the first stair. Its headroom is checked on
            ' the layer three above the floor, if that layer exists.
            If x0 - stepX < 0 OrElse y0 - stepY < 0 OrElse x0 - stepX >= map.Width OrElse y0 - stepY >= map.Height Then _
                Throw New ArgumentException("A stair flight needs an approach cell before the first step inside the map.")
            Dim approachLayer = map.Layers.FirstOrDefault(Function(item) item.Z = elevation + 3)
            If approachLayer IsNot Nothing Then
                Dim approach = approachLayer.GetCell(x0 - stepX, y0 - stepY)
                If (approach.Flags And CellFlags.Blocked) <> 0 OrElse
                        (approach.Primitive <> CellPrimitiveType.None AndAlso approach.Primitive <> CellPrimitiveType.Cube) Then _
                    Throw New ArgumentException("The stair approach needs headroom. Move it away from walls and other shapes above it.")
            End If
            If x0 + stepX * 3 < 0 OrElse y0 + stepY * 3 < 0 OrElse x0 + stepX * 3 >= map.Width OrElse y0 + stepY * 3 >= map.Height Then _
                Throw New ArgumentException("A stair flight needs three stair cells and a landing inside the map.")
            Dim lowerCell = map.Layers.Single(Function(layer) layer.Z = elevation).GetCell(x0, y0)
            If lowerCell.Primitive <> CellPrimitiveType.Cube OrElse (lowerCell.Flags And CellFlags.Blocked) <> 0 Then _
                Throw New ArgumentException("Start a stair flight on a clear floor cell.")
            ' Steps 0 to 2 sit on elevation+1, +2 and +3, and step 3 is the landing on
            ' elevation+3. Each may hold only nothing, a floor cube or a stair. The two layers
            ' above each step may hold only nothing or unblocked cubes.
            For rise = 0 To 3
                Dim flightLanding = elevation + Math.Min(rise + 1, 3)
                Dim layer = map.Layers.FirstOrDefault(Function(item) item.Z = flightLanding)
                Dim cell = If(layer Is Nothing, Nothing, layer.GetCell(x0 + stepX * rise, y0 + stepY * rise))
                If (cell.Flags And CellFlags.Blocked) <> 0 OrElse
                        (cell.Primitive <> CellPrimitiveType.None AndAlso cell.Primitive <> CellPrimitiveType.Cube AndAlso cell.Primitive <> CellPrimitiveType.Stair) Then _
                    Throw New ArgumentException("Move the stair flight away from existing walls or other shapes.")
                For above = flightLanding + 1 To flightLanding + 2
                    Dim aboveLayer = map.Layers.FirstOrDefault(Function(item) item.Z = above)
                    If aboveLayer IsNot Nothing Then
                        Dim aboveCell = aboveLayer.GetCell(x0 + stepX * rise, y0 + stepY * rise)
                        If (aboveCell.Flags And CellFlags.Blocked) <> 0 OrElse
                                (aboveCell.Primitive <> CellPrimitiveType.None AndAlso aboveCell.Primitive <> CellPrimitiveType.Cube) Then _
                            Throw New ArgumentException("The stair flight needs headroom. Move it away from walls and other shapes above it.")
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True when at least one cell or layer changed. The surface, ladder, rotate and stair
    ''' brushes return from their own branches, and the remaining brushes share the rectangle loop
    ''' at the end.
    ''' </summary>
    Public Function Apply(map As GridMap, elevation As Integer, brush As WorldBrush, x0 As Integer, y0 As Integer,
            x1 As Integer, y1 As Integer, Optional texture As String = Nothing, Optional rotation As Integer = 0,
            Optional beforeChange As Action = Nothing, Optional surfaceMaterialPath As String = Nothing) As Boolean
        Validate(map, elevation, brush, x0, y0, x1, y1, rotation)
        ' A given material path goes to WorldMaterialAssets.ValidatePath before any cell is
        ' edited.
        If Not String.IsNullOrEmpty(surfaceMaterialPath) Then WorldMaterialAssets.ValidatePath(surfaceMaterialPath)
        Dim changed As Boolean
        If brush = WorldBrush.Surface Then
            For Each layer In map.Layers.Where(Function(item) item.Z >= elevation AndAlso item.Z <= elevation + 2)
                For y = Math.Min(y0, y1) To Math.Max(y0, y1)
                    For x = Math.Min(x0, x1) To Math.Max(x0, x1)
                        Dim cell = layer.GetCell(x, y)
                        ' Only occupied or flagged cells are repainted, so empty air stays
                        ' untouched.
                        If cell.Primitive <> CellPrimitiveType.None OrElse cell.Flags <> CellFlags.None Then
                            ' A given surfaceMaterialPath wins. Otherwise a given texture clears
                            ' the material, and with neither given the old material stays. A
                            ' texture is kept only when no material results, so passing just a
                            ' texture gives material Nothing and that texture.
                            Dim newSurfaceMaterialPath = If(surfaceMaterialPath, If(texture Is Nothing, cell.SurfaceMaterialPath, Nothing))
                            Dim newTexturePath = If(String.IsNullOrEmpty(newSurfaceMaterialPath), If(texture, cell.TexturePath), Nothing)
                            If cell.SurfaceMaterialPath <> newSurfaceMaterialPath OrElse cell.TexturePath <> newTexturePath Then
                                beforeChange?.Invoke()
                                cell.SurfaceMaterialPath = newSurfaceMaterialPath
                                cell.TexturePath = newTexturePath
                                layer.SetCell(x, y, cell) : changed = True
                            End If
                        End If
                    Next
                Next
            Next
            Return changed
        ElseIf brush = WorldBrush.Ladder OrElse brush = WorldBrush.EraseLadder Then
            ' Takes the layers from the floor upward, lowest first. Validate guaranteed a layer at
            ' elevation, so layers(0) is the floor layer.
            Dim layers = map.Layers.Where(Function(item) item.Z >= elevation).OrderBy(Function(item) item.Z).ToList()
            ' Placing sets Portal only on the bottom layer and the LadderTop layer. Erasing clears
            ' Portal on every layer from the floor up where it is set at this cell.
            Dim targets = If(brush = WorldBrush.Ladder,
                {layers(0), LadderTop(map, elevation, x0, y0)},
                layers.Where(Function(item) (item.GetCell(x0, y0).Flags And CellFlags.Portal) <> 0).ToArray())
            For Each layer In targets
                Dim cell = layer.GetCell(x0, y0)
                Dim flags = If(brush = WorldBrush.Ladder, cell.Flags Or CellFlags.Portal, cell.Flags And Not CellFlags.Portal)
                If flags <> cell.Flags Then
                    beforeChange?.Invoke()
                    cell.Flags = flags : layer.SetCell(x0, y0, cell) : changed = True
                End If
            Next
            Return changed
        ElseIf brush = WorldBrush.RotateShape Then
            For Each layer In map.Layers.Where(Function(item) item.Z >= elevation AndAlso item.Z <= elevation + 2)
                Dim cell = layer.GetCell(x0, y0)
                If IsRotatable(cell) Then
                    ' Wraps the sum into 0..359: 270 + 180 gives 90, and 0 - 90 gives -90, which
                    ' becomes 270.
                    Dim newRotation = (cell.Rotation + rotation) Mod 360
                    If newRotation < 0 Then newRotation += 360
                    If newRotation <> cell.Rotation Then
                        beforeChange?.Invoke()
                        cell.Rotation = newRotation
                        layer.SetCell(x0, y0, cell) : changed = True
                    End If
                End If
            Next
            Return changed
        ElseIf brush = WorldBrush.StairFlight Then
            ' Clears the approach and the headroom first, then writes three stairs that each rise
            ' one level with the stroke's rotation, followed by a cube landing on elevation+3.
            Dim stepX = CInt(Math.Sin(rotation * Math.PI / 180)), stepY = CInt(Math.Cos(rotation * Math.PI / 180))
            ' SetCell comes before OrElse so that it still runs once changed is already True.
            changed = SetCell(map, elevation + 3, x0 - stepX, y0 - stepY, CellPrimitiveType.None, CellFlags.None, Nothing, 0, beforeChange) OrElse changed
            For rise = 0 To 3
                Dim flightLanding = elevation + Math.Min(rise + 1, 3)
                For above = flightLanding + 1 To flightLanding + 2
                    changed = SetCell(map, above, x0 + stepX * rise, y0 + stepY * rise, CellPrimitiveType.None,
                                      CellFlags.None, Nothing, 0, beforeChange) OrElse changed
                Next
            Next
            ' Stairs go on elevation+1, +2 and +3 at steps 0, 1 and 2. The landing cube at step 3
            ' shares elevation+3 with the top stair.
            For rise = 0 To 2
                changed = SetCell(map, elevation + rise + 1, x0 + stepX * rise,
                                  y0 + stepY * rise, CellPrimitiveType.Stair, CellFlags.None,
                                  texture, rotation, beforeChange, surfaceMaterialPath) OrElse changed
            Next
            changed = SetCell(map, elevation + 3, x0 + stepX * 3,
                                  y0 + stepY * 3, CellPrimitiveType.Cube, CellFlags.None,
                                  texture, 0, beforeChange, surfaceMaterialPath) OrElse changed
            Return changed
        End If

        For y = Math.Min(y0, y1) To Math.Max(y0, y1)
            For x = Math.Min(x0, x1) To Math.Max(x0, x1)
                ' Angled walls fill both wall layers at each cell of the rectangle and keep the
                ' stroke's rotation. They never add a floor.
                If brush = WorldBrush.AngledWall Then
                    For height = 1 To 2
                        changed = SetCell(map, elevation + height, x, y, CellPrimitiveType.AngledWall, CellFlags.None, texture, rotation, beforeChange, surfaceMaterialPath) OrElse changed
                    Next
                    Continue For
                End If
                ' Floor and Room lay an unblocked cube on the floor layer across the whole
                ' rectangle.
                If brush = WorldBrush.Floor OrElse brush = WorldBrush.Room Then _
                    changed = SetCell(map, elevation, x, y, CellPrimitiveType.Cube, CellFlags.None, texture, 0, beforeChange, surfaceMaterialPath) OrElse changed
                Select Case brush
                    Case WorldBrush.Wall, WorldBrush.EraseWalls
                    Case WorldBrush.Room
                        ' Room walls go only on the perimeter. Dragging (0,0) to (4,4) floors 25
                        ' cells and walls the 16 edge cells, which leaves a 3 × 3 interior open.
                        If x <> Math.Min(x0, x1) AndAlso x <> Math.Max(x0, x1) AndAlso y <> Math.Min(y0, y1) AndAlso y <> Math.Max(y0, y1) Then
                            Continue For
                        End If
                    ' Every other brush stops here, Floor after its floor write.
                    Case Else : Continue For
                End Select
                For height = 1 To 2
                    ' Walls are blocked cubes on elevation+1 and +2. EraseWalls writes empty cells
                    ' there instead, which SetCell skips when that layer does not exist.
                    changed = SetCell(map, elevation + height, x, y, If(brush = WorldBrush.EraseWalls, CellPrimitiveType.None, CellPrimitiveType.Cube), If(brush = WorldBrush.EraseWalls, CellFlags.None, CellFlags.Blocked), texture, 0, beforeChange, surfaceMaterialPath) OrElse changed
                Next
            Next
        Next
        Return changed
    End Function

    Public Function IsRotatable(cell As Cell) As Boolean
        Return cell.Primitive = CellPrimitiveType.Stair OrElse cell.Primitive = CellPrimitiveType.Wedge OrElse cell.Primitive = CellPrimitiveType.AngledWall
    End Function

    ''' <summary>
    ''' Returns the lowest layer at least three levels above elevation whose cell at (x, y) is an
    ''' unblocked cube, or Nothing when no layer qualifies. Validate and Apply both use it, so they
    ''' agree on the ladder top.
    ''' </summary>
    Public Function LadderTop(map As GridMap, elevation As Integer, x As Integer, y As Integer) As GridLayer
        Return map.Layers.Where(Function(item) item.Z >= elevation + 3).OrderBy(Function(item) item.Z) _
            .FirstOrDefault(Function(item) item.GetCell(x, y).Primitive = CellPrimitiveType.Cube AndAlso (item.GetCell(x, y).Flags And CellFlags.Blocked) = 0)
    End Function

    ''' <summary>
    ''' Writes one cell on layer z and reports whether anything changed.
    ''' </summary>
    Private Function SetCell(map As GridMap, z As Integer, x As Integer, y As Integer, primitive As CellPrimitiveType, flags As CellFlags, texture As String, rotation As Integer, beforeChange As Action, Optional surfaceMaterialPath As String = Nothing) As Boolean
        Dim layer = map.Layers.FirstOrDefault(Function(item) item.Z = z)
        If layer Is Nothing Then
            ' Clearing a cell on a missing layer does nothing, so erasing never creates layers.
            ' Otherwise the layer is created at full map size, and beforeChange fires before it is
            ' added.
            If primitive = CellPrimitiveType.None Then Return False
            beforeChange?.Invoke() : layer = New GridLayer($"Elevation {z}", map.Width, map.Height, z) : map.Layers.Add(layer)
        End If

        Dim cell = layer.GetCell(x, y)
        ' Uses the same material and texture precedence as the Surface brush. An empty primitive
        ' drops both paths.
        Dim newTexturePath = If(primitive = CellPrimitiveType.None, Nothing, If(texture, cell.TexturePath))
        Dim newSurfaceMaterialPath = If(primitive = CellPrimitiveType.None, Nothing, If(surfaceMaterialPath, If(texture Is Nothing, cell.SurfaceMaterialPath, Nothing)))
        If Not String.IsNullOrEmpty(newSurfaceMaterialPath) Then newTexturePath = Nothing
        ' Occupied cells keep a positive material id or get 1, and empty cells get 0.
        Dim newMaterial = If(primitive = CellPrimitiveType.None, 0, If(cell.Material > 0, cell.Material, 1))
        ' An identical write returns False without invoking beforeChange.
        If cell.Primitive = primitive AndAlso cell.Flags = flags AndAlso cell.TexturePath = newTexturePath AndAlso cell.SurfaceMaterialPath = newSurfaceMaterialPath AndAlso cell.Rotation = rotation AndAlso cell.Material = newMaterial Then Return False
        beforeChange?.Invoke()
        ' A fresh Cell replaces the old one, so any field not set here takes whatever value New
        ' Cell() gives it.
        layer.SetCell(x, y, New Cell() With {
            .Primitive = primitive, .Flags = flags, .TexturePath = newTexturePath, .SurfaceMaterialPath = newSurfaceMaterialPath, .Material = newMaterial, .Rotation = rotation})
        Return True
    End Function
End Module
End Namespace
