' Runs a self-checking suite for the angled-wall cell primitive: the first failed expectation
' throws through Require, and a single line is printed if every check passes. Run works in order.
' It checks collision bounds and normals for each rotation, then the generated wedge geometry, and
' compares triangle winding against a one-cube reference from CubeMesh and WindingSign. It then
' exercises the brush and rotate tool on one shared 8x8 map. Later sections depend on that map's
' state: sliding, walkability and shots expect the wall at (3,3) back at rotation 0, and
' serialization rotates it to 90 first.
Imports System.Numerics
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports TaldaNex.Engine.Core.World.Grid.Serialization
Imports TaldaNex.Engine.Rendering.Grid

Module AngledWallChecks

    ''' <summary>
    ''' Raises a plain Exception rather than an ArgumentException, so a failed Require inside the
    ''' Try blocks below is not swallowed by their Catch clauses.
    ''' </summary>
    Private Sub Require(value As Boolean, message As String)
        If Not value Then
            Throw New Exception("Angled wall checks: " & message)
        End If
    End Sub

    ''' <summary>
    ''' Builds the winding reference: one cube in a 1x1 map, passed through the same generator call
    ''' as the wedge meshes.
    ''' </summary>
    Private Function CubeMesh() As GridMesh
        Dim onePrim As New GridMap(1, 1)
        onePrim.AddLayer("Unit").SetCell(0, 0, New Cell() With {.Primitive = CellPrimitiveType.Cube})
        Return GridMeshGenerator.BuildFromGrid(onePrim, 1, 1)
    End Function

    ''' <summary>
    ''' Returns 1 when every triangle's edge cross product agrees with its first vertex's normal, -1
    ''' when none does, and 0 when they are mixed. A mesh with no triangles yields 1, and a dot
    ''' product of exactly zero counts as back-facing.
    ''' </summary>
    Private Function WindingSign(mesh As GridMesh) As Integer
        Dim front = 0
        Dim back = 0
        ' Fields 0-2 are the position and 3-5 the normal, 4 bytes each, which matches the byte
        ' offsets used in Run.
        Dim vertexAt = Function(index As Integer, field As Integer) BitConverter.ToSingle(mesh.VertexBytes, index * mesh.Stride + field * 4)
        ' Each triangle is three 32-bit indices, so it takes 12 bytes.
        For offset = 0 To mesh.IndexBytes.Length - 1 Step 12
            Dim indices = New Integer() {0, 4, 8}.Select(
                Function(o) CInt(BitConverter.ToUInt32(mesh.IndexBytes, offset + o))).ToArray()
            Dim corners = indices.Select(Function(i) New Vector3(vertexAt(i, 0), vertexAt(i, 1), vertexAt(i, 2))).ToArray()
            Dim faceNormal = New Vector3(vertexAt(indices(0), 3), vertexAt(indices(0), 4), vertexAt(indices(0), 5))
            If Vector3.Dot(Vector3.Cross(corners(1) - corners(0), corners(2) - corners(0)), faceNormal) > 0 Then front += 1 Else back += 1
        Next

        If back <> 0 Then Return If(front = 0, -1, 0)
        Return 1
    End Function

    Public Sub Run()

        ' Collision: the open half of the cell stays walkable, the solid
        ' corner blocks, and the normals point away from it.
        Dim rotations = New (Rotation As Integer, OpenX As Single, OpenY As Single)() {
            (0, 0.1F, 0.1F), (90, 0.1F, 0.9F), (180, 0.9F, 0.9F), (270, 0.9F, 0.1F)}
        For Each spec In rotations
            Dim solidCell As New Cell() With {.Primitive = CellPrimitiveType.AngledWall, .Rotation = spec.Rotation}
            Dim solidMin As Single, solidMax As Single
            ' The point (OpenX, OpenY) must fall in solid space spanning 0.5 to 1.5 vertically,
            ' while the mirrored point (1-OpenX, 1-OpenY) below must be clear.
            Require(GridCellGeometry.TryGetSolidBounds(solidCell, 1, spec.OpenX - 0.01F, spec.OpenX + 0.01F,
                                                       spec.OpenY - 0.01F, spec.OpenY + 0.01F, solidMin, solidMax) AndAlso
                    Math.Abs(solidMax - 1.5F) < 0.0001F AndAlso Math.Abs(solidMin - 0.5F) < 0.0001F,
                    $"rotation {spec.Rotation} lost its solid corner")
            Require(Not GridCellGeometry.TryGetSolidBounds(solidCell, 1,
                                                           0.99F - spec.OpenX, 1.01F - spec.OpenX,
                                                           0.99F - spec.OpenY, 1.01F - spec.OpenY,
                                                           solidMin, solidMax),
                    $"rotation {spec.Rotation} blocks its open corner")

            Dim normal = GridCellGeometry.AngledWallNormal(spec.Rotation)
            ' On both axes the normal must point from (OpenX, OpenY) toward the cell centre. For
            ' rotation 0, 0.5-0.1 = 0.4, so normal.X and normal.Z must both be positive.
            Require(normal.X * (0.5F - spec.OpenX) > 0 AndAlso normal.Z * (0.5F - spec.OpenY) > 0,
                    $"rotation {spec.Rotation} normal faces the wrong way")
        Next

        ' Mesh: every vertex stays in the solid half; the slanted face carries
        ' the diagonal normal; every triangle of the wedge winds like a cube face
        ' (same culling side on every pass -- cross-winding faces vanish).
        For Each spec In rotations
            Dim oneWedge As New GridMap(1, 1)
            oneWedge.AddLayer("Unit").SetCell(0, 0, New Cell() With {.Primitive = CellPrimitiveType.AngledWall, .Rotation = spec.Rotation})
            Dim wedgeMesh = GridMeshGenerator.BuildFromGrid(oneWedge, 1, 1)
            Dim normal = GridCellGeometry.AngledWallNormal(spec.Rotation)
            Dim hasSlope = False
            For byteOffset = 0 To wedgeMesh.VertexBytes.Length - 1 Step wedgeMesh.Stride
                Dim position = New Vector3(
                    BitConverter.ToSingle(wedgeMesh.VertexBytes, byteOffset),
                    BitConverter.ToSingle(wedgeMesh.VertexBytes, byteOffset + 4),
                    BitConverter.ToSingle(wedgeMesh.VertexBytes, byteOffset + 8))
                Dim vertexNormal = New Vector3(
                    BitConverter.ToSingle(wedgeMesh.VertexBytes, byteOffset + 12),
                    BitConverter.ToSingle(wedgeMesh.VertexBytes, byteOffset + 16),
                    BitConverter.ToSingle(wedgeMesh.VertexBytes, byteOffset + 20))
                ' The XZ dot product with the wall normal must not exceed a small tolerance. This
                ' means no vertex lies on the normal's side of the plane through the origin.
                Require(position.X * normal.X + position.Z * normal.Z < 0.0001F,
                        $"rotation {spec.Rotation} mesh leaves the solid half")
                If Vector3.Distance(vertexNormal, normal) < 0.001F Then hasSlope = True
            Next
            Require(hasSlope, $"rotation {spec.Rotation} mesh has no slanted face")
            ' Mixed winding yields 0, so this fails both for an inconsistent wedge and for one
            ' that is consistent but opposite to the cube.
            Require(WindingSign(wedgeMesh) = WindingSign(CubeMesh()),
                    $"rotation {spec.Rotation} winding differs from cubes (faces would be culled)")
        Next

        Dim grid As New GridMap(8, 8)
        grid.AddLayer("Ground")
        ' Flooring the whole map gives the rotate test at (1,1) a plain floor cell to reject.
        WorldBuilding.Apply(grid, 0, WorldBrush.Floor, 0, 0, 7, 7, Nothing, 0, Nothing, Nothing)

        ' Brush: paints an angle, rejects odd rotations, rotates in place.
        Require(WorldBuilding.Apply(grid, 0, WorldBrush.AngledWall, 3, 3, 3, 3, Nothing, 0, Nothing, Nothing), "brush did not paint")
        ' Single throws unless exactly one layer has that Z, so the brush must leave exactly one
        ' course at Z=1 and one at Z=2.
        For Each z In {1, 2}
            Dim cell = grid.Layers.Single(Function(l) l.Z = z).GetCell(3, 3)
            Require(cell.Primitive = CellPrimitiveType.AngledWall AndAlso cell.Rotation = 0 AndAlso cell.Flags = CellFlags.None,
                    "brush painted the wrong cell")
        Next
        ' If Apply returns normally, Require(False) throws a plain Exception that passes the
        ' ArgumentException handler and fails the run.
        Try
            WorldBuilding.Apply(grid, 0, WorldBrush.AngledWall, 3, 3, 3, 3, Nothing, 45, Nothing, Nothing)
            Require(False, "accepted a 45-degree rotation")
        Catch ex As ArgumentException
        End Try

        Require(WorldBuilding.Apply(grid, 0, WorldBrush.RotateShape, 3, 3, 3, 3, Nothing, 90, Nothing, Nothing), "rotate tool changed nothing")
        Require(grid.Layers.Where(Function(layer) layer.Z > 0).All(Function(layer) layer.GetCell(3, 3).Rotation = 90), "rotate tool missed a course")
        ' Adding 270 to 90 wraps to 0. The sliding, walkability and shot checks below rely on the
        ' wall being back at rotation 0.
        WorldBuilding.Apply(grid, 0, WorldBrush.RotateShape, 3, 3, 3, 3, Nothing, 270, Nothing, Nothing)
        Require(grid.Layers.Where(Function(layer) layer.Z > 0).All(Function(layer) layer.GetCell(3, 3).Rotation = 0),
                "anticlockwise rotation did not undo")
        Try
            WorldBuilding.Apply(grid, 0, WorldBrush.RotateShape, 1, 1, 1, 1, Nothing, 90, Nothing, Nothing)
            Require(False, "rotated a plain floor cell")
        Catch ex As ArgumentException
        End Try

        ' Physics: the body slides over the open half straight up to the
        ' hypotenuse instead of sticking against the wall cell.
        Dim body As New GridBodyController(grid, 4.4F, 3.3F, 0, 0.2F, 1.5F, Nothing, Nothing)
        ' Forty steps of -0.05 request 2.0 of movement in X. Starting at Y 3.3, the body must end
        ' above 3.6, so it has to be deflected along the slope.
        For index = 1 To 40
            body.MoveBy(-0.05F, 0)
        Next
        Require(body.Y > 3.6F,
                $"body stalled against the angled wall at ({body.X:F2}, {body.Y:F2})")
        ' Subtracting 0.2 and the cell origin 3 gives the body's lower corner in cell-local
        ' coordinates. At rotation 0 the blocked half is local x+y below 1, so the corner must sit
        ' on or past that diagonal or fully beyond the cell.
        Require(body.X - 0.2F - 3.0F + (body.Y - 0.2F - 3.0F) >= 0.999F OrElse
                body.X - 0.2F >= 4.0F OrElse body.Y - 0.2F >= 4.0F,
                "body entered the wall")

        ' The open half of the cell is walkable, not blocked.
        Dim roam As New GridBodyController(grid, 3.78F, 3.78F, 0, 0.2F, 1.5F, Nothing, Nothing)
        ' The lower corner here is 0.58+0.58 = 1.16 in local terms, on the clear side of the
        ' diagonal, so constructing the body must leave X unchanged.
        Require(Math.Abs(roam.X - 3.78F) < 0.0001F, "open half of the cell is not walkable")

        ' Shots: a ray across the open corner hits the slanted plane and
        ' reports the wall's diagonal normal.
        Dim origin = New Vector3(4.6F, 1, 4.6F)
        Dim direction = Vector3.Normalize(New Vector3(-1, 0, -1))
        Dim hit As Boolean
        ' Along (-1,0,-1), x+z drops by about 1.414 per unit of distance from its start of 9.2. It
        ' reaches 7, the diagonal checked above, near distance 1.56, within the limit of 5.
        Dim distance As Single = CombatGeometry.TraceTerrain(grid, origin, direction, 5, hit)
        Require(hit, "shot passed through the angled wall")
        Dim hitNormalDirection = CombatGeometry.TerrainNormal(grid, origin, direction, distance)
        Require(Vector3.Distance(hitNormalDirection, GridCellGeometry.AngledWallNormal(0)) < 0.001F,
                $"shot normal {hitNormalDirection} is not diagonal")

        ' Serialization round trip keeps the enum and the rotation.
        WorldBuilding.Apply(grid, 0, WorldBrush.RotateShape, 3, 3, 3, 3, Nothing, 90, Nothing, Nothing)
        ' The cell was just rotated to 90, so the round trip must preserve a non-default rotation.
        Dim restored = GridMapJson.Deserialize(GridMapJson.Serialize(grid))
        Dim restoredCell = restored.Layers.Single(Function(layer) layer.Z = 1).GetCell(3, 3)
        Require(restoredCell.Primitive = CellPrimitiveType.AngledWall AndAlso restoredCell.Rotation = 90,
                "map round trip lost the angled wall")

        Console.WriteLine("Angled wall checks: OK (winding, collision per rotation, normals, mesh, brush, rotate tool, sliding, open half, shot normals, serialization)")
    End Sub

End Module
