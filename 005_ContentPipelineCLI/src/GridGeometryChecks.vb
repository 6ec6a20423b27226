' Runs geometry self-checks on the grid mesh generator and throws an Exception at the first
' failure. Run builds small GridMap fixtures and meshes them with GridMeshGenerator.BuildFromGrid.
' It then checks vertex bounds, total surface area, scaling and coplanar overlap. Vertices and
' Triangles decode the mesh's raw vertex and index bytes. CheckSurfaces groups triangles by plane,
' rejects overlaps found through OverlapArea, and returns the total area that Run and CheckPair
' compare against expected values.
Imports System.IO
Imports System.Numerics
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Serialization
Imports TaldaNex.Engine.Rendering.Grid

Friend Module GridGeometryChecks

    Public Sub Run()
        For Each primitive In {
            CellPrimitiveType.Cube,
            CellPrimitiveType.AngledWall,
            CellPrimitiveType.Column,
            CellPrimitiveType.Stair,
            CellPrimitiveType.Wedge
        }

            ' Every primitive is tried at each of the four quarter-turn rotations in a one-cell
            ' grid, so every vertex must stay inside the centred unit box.
            For Each rotation In {0, 90, 180, 270}
                Dim grid = New GridMap(1, 1)
                grid.AddLayer("Unit").SetCell(0, 0, New Cell With {
                    .Primitive = primitive,
                    .Rotation = rotation,
                    .Flags = CellFlags.Blocked
                })
                Dim mesh = GridMeshGenerator.BuildFromGrid(grid, 1, 1)
                For Each p In Vertices(mesh)
                    ' The extra 0.00001 beyond ±0.5 lets vertices lying exactly on the cell
                    ' boundary pass despite float rounding.
                    If p.X < -0.50001F OrElse p.X > 0.50001F OrElse
                       p.Z < -0.50001F OrElse p.Z > 0.50001F OrElse
                       p.Y < -0.50001F OrElse p.Y > 0.50001F Then
                        Throw New Exception("Primitive extends outside its voxel")
                    End If
                Next

                CheckSurfaces(mesh)
            Next
        Next

        ' Expected values are total mesh areas for two adjacent cells with their shared faces
        ' removed. Two unit cubes give 12 − 2 = 10. Passing Nothing skips the area comparison, but
        ' overlap and scaling checks still run.
        CheckPair(CellPrimitiveType.Cube, CellPrimitiveType.Cube, 10)
        CheckPair(CellPrimitiveType.Cube, CellPrimitiveType.Stair, 10)
        CheckPair(CellPrimitiveType.Stair, CellPrimitiveType.Stair, 9.25)
        CheckPair(CellPrimitiveType.Cube, CellPrimitiveType.Wedge, Nothing)
        CheckPair(CellPrimitiveType.Cube, CellPrimitiveType.AngledWall, 8 + Math.Sqrt(2) - 1)

        Dim baseAndColumn = New GridMap(1, 1)
        baseAndColumn.AddLayer("Base").SetCell(0, 0, New Cell With {.Primitive = CellPrimitiveType.Cube})
        baseAndColumn.AddLayer("Column").SetCell(0, 0, New Cell With {.Primitive = CellPrimitiveType.Column})
        Dim shaftMesh = GridMeshGenerator.BuildFromGrid(baseAndColumn, 1, 1)
        CheckSurfaces(shaftMesh)
        Dim cubeTopArea = 0.0
        ' Only triangles whose three vertices all lie on the plane Y = 0.5 count toward the cube's
        ' top.
        For Each tri In Triangles(shaftMesh)
            If tri.All(Function(p) Math.Abs(p.Y - 0.5F) < 0.00001F) Then cubeTopArea += Area(tri)
        Next
        ' The expected top area is 1 − 0.64·sin(π/4) ≈ 0.5475, so the column's footprint must be
        ' cut out of the cube's top face.
        If Math.Abs(cubeTopArea - (1 - 0.8 * 0.8 * Math.Sin(Math.PI / 4))) > 0.0001 Then
            Throw New Exception("Column contact did not clip the cube top")
        End If

        Dim stacked = New GridMap(1, 1)
        stacked.AddLayer("Lower").SetCell(0, 0, New Cell With {.Primitive = CellPrimitiveType.Cube})
        stacked.AddLayer("Upper").SetCell(0, 0, New Cell With {.Primitive = CellPrimitiveType.Cube})
        ' Two stacked unit cubes have 12 faces, minus the two touching ones, giving an area of 10.
        If Math.Abs(CheckSurfaces(GridMeshGenerator.BuildFromGrid(stacked, 1, 1)) - 10) > 0.0001 Then
            Throw New Exception("Stacked cubes retain shared faces")
        End If

        Dim invalidGrid = New GridMap(1, 1)
        ' A rotation of 45 is not a multiple of 90, so Serialize must reject it with
        ' InvalidDataException. The Exception thrown inside the Try is not an
        ' InvalidDataException, so it is not caught and escapes if Serialize returns normally.
        invalidGrid.AddLayer("Invalid").SetCell(0, 0, New Cell With {.Primitive = CellPrimitiveType.Cube, .Rotation = 45})
        Try
            GridMapJson.Serialize(invalidGrid)
            Throw New Exception("Non-grid rotation was accepted")
        Catch ex As InvalidDataException
        End Try

        Dim twoFloorMap = Path.Combine("Samples", "TwoFloorPreview", "map.crmap")
        ' The path is relative to the current directory, and the sample check is silently skipped
        ' when the file is absent.
        If File.Exists(twoFloorMap) Then
            CheckSurfaces(GridMeshGenerator.BuildFromGrid(GridMapJson.Deserialize(File.ReadAllText(twoFloorMap)), 1, 1))
        End If
    End Sub

    Private Sub CheckPair(left As CellPrimitiveType, right As CellPrimitiveType, expected As Double?)
        Dim grid = New GridMap(2, 1)
        Dim layer = grid.AddLayer("Pair")
        ' The two cells get different texture paths, and the expected areas still assume their
        ' shared faces are dropped.
        layer.SetCell(0, 0, New Cell With {.Primitive = left, .TexturePath = "left"})
        layer.SetCell(1, 0, New Cell With {.Primitive = right, .TexturePath = "right"})

        Dim pairArea = CheckSurfaces(GridMeshGenerator.BuildFromGrid(grid, 1, 1))
        If expected.HasValue AndAlso Math.Abs(pairArea - expected.Value) > 0.0001 Then
            Throw New Exception($"Shared faces retained for {left}/{right}: area {pairArea}")
        End If

        ' Doubling both size arguments doubles every length, so area must grow by a factor of
        ' four.
        Dim scaled = CheckSurfaces(GridMeshGenerator.BuildFromGrid(grid, 2, 2))
        If Math.Abs(scaled - pairArea * 4) > 0.001 Then
            Throw New Exception("Primitive cache used the wrong cell size")
        End If
    End Sub

    Private Function Vertices(mesh As GridMesh) As Vector3()
        ' Integer division by the byte stride gives the vertex count, and any trailing partial
        ' vertex is dropped. The position is read as the first three floats of each vertex.
        Dim result(mesh.VertexBytes.Length \ mesh.Stride - 1) As Vector3
        For i = 0 To result.Length - 1
            Dim o = i * mesh.Stride
            result(i) = New Vector3(
                BitConverter.ToSingle(mesh.VertexBytes, o),
                BitConverter.ToSingle(mesh.VertexBytes, o + 4),
                BitConverter.ToSingle(mesh.VertexBytes, o + 8))
        Next
        Return result
    End Function

    Private Function Triangles(mesh As GridMesh) As List(Of Vector3())
        Dim points = Vertices(mesh)
        Dim result As New List(Of Vector3())
        ' Indices are 32-bit unsigned values, three per triangle, so each triangle spans 12 bytes.
        For i = 0 To mesh.IndexBytes.Length - 1 Step 12
            result.Add({
                points(CInt(BitConverter.ToUInt32(mesh.IndexBytes, i))),
                points(CInt(BitConverter.ToUInt32(mesh.IndexBytes, i + 4))),
                points(CInt(BitConverter.ToUInt32(mesh.IndexBytes, i + 8)))
            })
        Next
        Return result
    End Function

    Private Function Area(triangle As Vector3()) As Double
        ' The cross product's length is the parallelogram area, so half of it is the triangle's
        ' area.
        Return Vector3.Cross(triangle(1) - triangle(0), triangle(2) - triangle(0)).Length / 2
    End Function

    Private Function CheckSurfaces(mesh As GridMesh) As Double
        Dim allTriangles = Triangles(mesh)
        Dim surfaces As New Dictionary(Of String, List(Of Vector3()))
        Dim totalArea As Double

        For Each t In allTriangles
            Dim triangleArea = Area(t)
            ' Zero-area triangles would also make the Normalize below meaningless.
            If triangleArea < 0.0000001 Then Throw New Exception("Degenerate grid triangle")
            totalArea += triangleArea

            Dim n = Vector3.Normalize(Vector3.Cross(t(1) - t(0), t(2) - t(0)))
            ' The normal is flipped so that its first non-zero component is positive.
            ' Opposite-facing triangles on one plane then share a key. For example, faces at x =
            ' 0.5 with normals +X and −X both key to 1/0/0/0.5, with the plane offset taken from
            ' Dot(n, t(0)).
            If n.X < -0.00001 OrElse
               (Math.Abs(n.X) < 0.00001 AndAlso n.Y < -0.00001) OrElse
               (Math.Abs(n.X) < 0.00001 AndAlso Math.Abs(n.Y) < 0.00001 AndAlso n.Z < 0F) Then n = -n
            Dim key = $"{Math.Round(n.X, 4)}/{Math.Round(n.Y, 4)}/{Math.Round(n.Z, 4)}/" &
                      $"{Math.Round(Vector3.Dot(n, t(0)), 4)}"
            If Not surfaces.ContainsKey(key) Then surfaces(key) = New List(Of Vector3())
            surfaces(key).Add(t)
        Next

        For Each surface In surfaces.Values
            For i = 0 To surface.Count - 1
                Dim a = surface(i)
                Dim normal = Vector3.Cross(a(1) - a(0), a(2) - a(0))
                ' Projection drops the normal's dominant axis, so the 2D image of the triangle
                ' cannot collapse to a line.
                Dim axis = If(Math.Abs(normal.X) > Math.Abs(normal.Y),
                              If(Math.Abs(normal.X) > Math.Abs(normal.Z), 0, 2),
                              If(Math.Abs(normal.Y) > Math.Abs(normal.Z), 1, 2))
                Dim p = a.Select(Function(v) Project(v, axis)).ToArray

                For j = i + 1 To surface.Count - 1
                    Dim q = surface(j).Select(Function(v) Project(v, axis)).ToArray
                    ' A bounding-box rejection with a small tolerance means triangles that only
                    ' share an edge never reach the clipping step.
                    Dim separated =
                        p.Max(Function(v) v.X) <= q.Min(Function(v) v.X) + 0.000001 OrElse
                        q.Max(Function(v) v.X) <= p.Min(Function(v) v.X) + 0.000001 OrElse
                        p.Max(Function(v) v.Y) <= q.Min(Function(v) v.Y) + 0.000001 OrElse
                        q.Max(Function(v) v.Y) <= p.Min(Function(v) v.Y) + 0.000001

                    If Not separated AndAlso OverlapArea(p, q) > 0.00001 Then
                        Throw New Exception("Overlapping coplanar grid surfaces")
                    End If
                Next
            Next
        Next

        Return totalArea
    End Function

    Private Function Project(p As Vector3, axis As Integer) As Vector2
        Select Case axis
            Case 0 : Return New Vector2(p.Y, p.Z)
            Case 1 : Return New Vector2(p.X, p.Z)
            Case Else : Return New Vector2(p.X, p.Y)
        End Select
    End Function

    Private Function Cross(a As Vector2, b As Vector2) As Single
        Return a.X * b.Y - a.Y * b.X
    End Function

    ''' <summary>
    ''' Clips triangle a against each edge of triangle b, Sutherland–Hodgman style. Multiplying by
    ''' sign makes b's interior the side ≥ 0 whatever b's winding is.
    ''' </summary>
    Private Function OverlapArea(a As Vector2(), b As Vector2()) As Double
        Dim polygon = New List(Of Vector2)(a)
        Dim sign = Math.Sign(Cross(b(1) - b(0), b(2) - b(0)))

        For i = 0 To 2
            Dim edgeA = b(i)
            Dim edgeB = b((i + 1) Mod 3)
            Dim clipped As New List(Of Vector2)
            ' Once clipping empties the polygon, the triangles are known not to overlap.
            If polygon.Count = 0 Then Return 0
            Dim previous = polygon.Last()
            Dim previousSide = sign * Cross(edgeB - edgeA, previous - edgeA)

            For Each current In polygon
                Dim side = sign * Cross(edgeB - edgeA, current - edgeA)
                If (side >= 0) <> (previousSide >= 0) Then _
                    clipped.Add(Vector2.Lerp(previous, current, previousSide / (previousSide - side)))
                If side >= 0 Then clipped.Add(current)
                previous = current
                previousSide = side
            Next
            polygon = clipped
        Next

        Dim twice As Double
        ' The shoelace sum gives twice the signed area of the clipped polygon.
        For i = 0 To polygon.Count - 1
            twice += Cross(polygon(i), polygon((i + 1) Mod polygon.Count))
        Next
        Return Math.Abs(twice) / 2
    End Function

End Module
