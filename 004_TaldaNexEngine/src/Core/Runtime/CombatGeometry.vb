' Answers combat ray queries against the grid map and against actor boxes. TraceTerrain marches
' along a ray in fixed 0.025 steps, tests each sample against every layer's solid bounds in its
' cell, and treats leaving the map as a hit. TerrainNormal takes a distance from those traces,
' rebuilds the sample one step earlier, and uses IsSolid probes to pick the face that was crossed.
' BodyHit is a separate slab test against an ActorBody box.
Imports System.Numerics
Imports TaldaNex.Engine.Core.World.Grid

Namespace Core.Runtime
Public Module CombatGeometry
    ''' <summary>
    ''' Returns the same distance as TraceTerrain but drops the flag that tells solid hits from map
    ''' exits.
    ''' </summary>
    Function TerrainHit(map As GridMap, origin As Vector3, direction As Vector3, range As Single) As Single
        Dim surface As Boolean
        Return TraceTerrain(map, origin, direction, range, surface)
    End Function
    ''' <summary>
    ''' Returns the first sampled distance that lies in solid geometry or outside the map, or range
    ''' if neither happens. surface becomes True only for a solid hit. Distances are in units of
    ''' direction's length, because each sample is origin plus direction times distance.
    ''' </summary>
    Function TraceTerrain(map As GridMap, origin As Vector3, direction As Vector3, range As Single, ByRef surface As Boolean) As Single
        Dim lower, upper As Single : surface = False
        Dim [step] = 0.025F, distance = CSng(0)
        Do While distance <= range
            ' Grid cells are indexed by floor of X and Z, and Y is height.
            Dim point = origin + direction * distance, cellX = CInt(Math.Floor(point.X)), cellZ = CInt(Math.Floor(point.Z))
            If cellX < 0 OrElse cellZ < 0 OrElse cellX >= map.Width OrElse cellZ >= map.Height Then Return distance
            For Each layer In map.Layers
                ' The bounds query gets a tiny square around the point in cell-local coordinates.
                ' The point counts as solid only when its height lies strictly between the
                ' returned lower and upper bounds.
                If GridCellGeometry.TryGetSolidBounds(layer.GetCell(cellX, cellZ), layer.Z, point.X - cellX - 0.00001F, point.X - cellX + 0.00001F, point.Z - cellZ - 0.00001F, point.Z - cellZ + 0.00001F, lower, upper) AndAlso point.Y > lower AndAlso point.Y < upper Then surface = True : Return distance
            Next
            distance += [step]
        Loop
        Return range
    End Function
    Function TerrainNormal(map As GridMap, origin As Vector3, direction As Vector3, distance As Single) As Vector3
        ' previous is the sample one trace step before the hit, clamped at the origin, so it
        ' normally lies outside the solid.
        Dim previous = origin + direction * Math.Max(0F, distance - 0.025F)
        Dim hit = origin + direction * distance, cellX = CInt(Math.Floor(hit.X)), cellZ = CInt(Math.Floor(hit.Z))
        ' Angled walls are checked first. This happens only when both samples share the hit's cell
        ' and lie within half a unit of that layer's height, and it returns the wall's slanted
        ' normal.
        If cellX >= 0 AndAlso cellZ >= 0 AndAlso cellX < map.Width AndAlso cellZ < map.Height AndAlso CInt(Math.Floor(previous.X)) = cellX AndAlso CInt(Math.Floor(previous.Z)) = cellZ Then
            For Each layer In map.Layers
                Dim cell = layer.GetCell(cellX, cellZ)
                If cell.Primitive = CellPrimitiveType.AngledWall AndAlso hit.Y > layer.Z - 0.5F AndAlso hit.Y < layer.Z + 0.5F AndAlso previous.Y > layer.Z - 0.5F AndAlso previous.Y < layer.Z + 0.5F Then Return GridCellGeometry.AngledWallNormal(cell.Rotation)
            Next
        End If
        ' Each probe moves previous to the hit's coordinate on one axis only, and Y is tried
        ' first. The first probe that lands in solid gives an axis normal against the ray.
        ' Example: direction (0.3,-1,0) entering a floor makes the Y probe solid, and -Sign(-1)
        ' gives (0,1,0).
        For Each axis In {1, 0, 2}
            Dim sample = previous : If axis = 0 Then sample.X = hit.X Else If axis = 1 Then sample.Y = hit.Y Else sample.Z = hit.Z
            If Not IsSolid(map, sample) Then Continue For
            Dim delta = If(axis = 0, direction.X, If(axis = 1, direction.Y, direction.Z))
            ' An axis the ray barely moves along would give a zero sign, so it is skipped.
            If Not (Math.Abs(delta) < 0.000001F) Then
                Dim [step] = -Math.Sign(delta)
                Return If(axis = 1, New Vector3(0, [step], 0), If(axis = 0, New Vector3([step], 0, 0), New Vector3(0, 0, [step])))
            End If
        Next
        ' Fallback faces back along the ray, or straight up when direction is zero.
        Return If(direction.LengthSquared() > 0, -Vector3.Normalize(direction), Vector3.UnitY)
    End Function
    Function IsSolid(map As GridMap, point As Vector3) As Boolean
        Dim cellX = CInt(Math.Floor(point.X)), cellZ = CInt(Math.Floor(point.Z)), lower, upper As Single
        ' Points outside the map count as solid, which matches TraceTerrain stopping at the map
        ' edge.
        If cellX < 0 OrElse cellZ < 0 OrElse cellX >= map.Width OrElse cellZ >= map.Height Then Return True
        For Each layer In map.Layers
            If GridCellGeometry.TryGetSolidBounds(layer.GetCell(cellX, cellZ), layer.Z, point.X - cellX - 0.00001F, point.X - cellX + 0.00001F, point.Z - cellZ - 0.00001F, point.Z - cellZ + 0.00001F, lower, upper) AndAlso point.Y > lower AndAlso point.Y < upper Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Clips the interval [0, range] against each axis slab. It returns the entry parameter, which
    ''' is 0 when the origin starts inside, or PositiveInfinity on a miss or when the box is beyond
    ''' range. Example: origin x 0, direction x 1 and box x 2..3 give first 2 and second 3, so near
    ''' becomes 2.
    ''' </summary>
    Function BodyHit(origin As Vector3, direction As Vector3, body As ActorBody, range As Single) As Single
        Dim minimum As New Vector3(body.X - body.ExtentX, body.Feet, body.Y - body.ExtentY), maximum As New Vector3(body.X + body.ExtentX, body.Feet + body.Height, body.Y + body.ExtentY), nearDistance = CSng(0), farDistance = range
        For axis = 0 To 2
            Dim start = If(axis = 1, origin.Y, If(axis = 0, origin.X, origin.Z)), direct = If(axis = 1, direction.Y, If(axis = 0, direction.X, direction.Z))
            Dim low = If(axis = 1, minimum.Y, If(axis = 0, minimum.X, minimum.Z)), high = If(axis = 1, maximum.Y, If(axis = 0, maximum.X, maximum.Z))
            ' When the ray runs parallel to a slab, it hits only if the origin already lies
            ' between that slab's bounds.
            If Math.Abs(direct) < 0.000001F Then
                If start < low OrElse start > high Then Return Single.PositiveInfinity
                Continue For
            End If
            Dim first = (low - start) / direct, second = (high - start) / direct
            nearDistance = Math.Max(nearDistance, Math.Min(first, second)) : farDistance = Math.Min(farDistance, Math.Max(first, second))
            If nearDistance > farDistance Then Return Single.PositiveInfinity
        Next
        Return nearDistance
    End Function
End Module
End Namespace
