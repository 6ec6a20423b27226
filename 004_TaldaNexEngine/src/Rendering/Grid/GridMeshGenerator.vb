' Builds triangle meshes for grid maps. Unit-size primitive shapes (box, wedge, column, stair and
' angled wall) are generated once into a shared module cache. They are then rotated per cell in
' 90-degree steps into a per-build cache and placed in world space. BuildGroupedByTexture walks
' every layer and groups cells that have geometry by material or texture key. For each cell
' triangle lying on a cell boundary, it drops or clips away the parts covered by the touching
' neighbor's coplanar faces, then packs each group into 32-byte vertices and 32-bit indices.
' BuildFromGrid concatenates those batches into one mesh, re-basing indices. The shared state is
' the primitive cache, its flag and lock, and two scratch lists, so the Generate wrappers always
' return fresh copies.
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports Vortice.DXGI
Imports TaldaNex.Engine.Core.World.Grid

Namespace Rendering.Grid
    ''' <summary>
    ''' Generates procedural cube-grid meshes from Grid layers.
    ''' Performance is improved by:
    ''' - Caching primitive meshes that are used repeatedly
    ''' - Reusing temporary lists to reduce allocations
    ''' </summary>
    ''' <remarks>
    ''' This mesh generator is the single source of truth for grid mesh topology.
    ''' A unit cube-grid cell is centered at origin and spans [-0.5, 0.5] on each axis.
    ''' 
    ''' Other languages or grid builders must mirror these rules:
    ''' - normals are per-face, not per-vertex
    ''' - removed faces are emitted as holes, never filled with triangles
    ''' 
    ''' The current face generation strategy here is:
    ''' - generate a face independently
    ''' - if another cell covers that face's plane, subtract the coplanar overlap from this face
    ''' - emit the remaining polygon as independent triangles
    ''' 
    ''' Therefore, faces removed by grid joins are acknowledged. They contribute no geometry.
    ''' This prevents the legacy behavior where joined faces were replaced by multiple T-junction triangles.
    ''' </remarks>
    Public Module GridMeshGenerator

        ' Vertex structure: 32 bytes (Position + Normal + UV)
        <StructLayout(LayoutKind.Sequential)>
        Private Structure P3N3T2
            ''' <summary>
            ''' Field order fixes the byte layout: position in bytes 0-11, normal in 12-23 and UV in
            ''' 24-31, eight Singles in all.
            ''' </summary>
            Public X, Y, Z As Single
            Public NX, NY, NZ As Single
            Public U, V As Single
        End Structure

        ''' <summary>
        ''' Must equal the size of P3N3T2; vertex byte offsets and vertex counts in the Build
        ''' functions are computed with it.
        ''' </summary>
        Private Const StrideBytes As Integer = 32 ' 8 floats * 4 bytes

        ' ========================================================
        ' MESH GENERATION CACHE & POOL
        ' ========================================================

        ' Rotated primitive shape, cached per (primitive, rotation)
        Private Class LocalShape
            ''' <summary>
            ''' Holds a unit-size shape already rotated about Y; one instance is shared by every
            ''' cell with the same primitive and rotation, so callers only read it.
            ''' </summary>
            Public Vertices As List(Of P3N3T2)
            Public Indices As List(Of UShort)
        End Class

        ' Pool for List objects to reduce GC pressure
        Private ReadOnly _tempVerts As New List(Of P3N3T2)(100)
        ''' <summary>
        ''' Scratch lists reused by GenerateBox and the Generate wrappers; each of those clears them
        ''' first and returns copies, so results never alias these lists.
        ''' </summary>
        Private ReadOnly _tempIndices As New List(Of UShort)(150)

        ' Cache for primitive shapes
        Private ReadOnly _primitiveCache As New Dictionary(Of CellPrimitiveType, (List(Of P3N3T2), List(Of UShort)))
        ''' <summary>
        ''' Set only after all primitives were cached; read without the lock as a fast path before
        ''' InitializePrimitiveCache is entered.
        ''' </summary>
        Private _cacheInitialized As Boolean = False
        ''' <summary>
        ''' Serializes cache construction so two first callers do not both fill the dictionary.
        ''' </summary>
        Private ReadOnly _cacheLock As New Object()

        ''' <summary>
        ''' Initializes the primitive mesh cache with commonly used shapes
        ''' </summary>
        Private Sub InitializePrimitiveCache(cellSize As Single)
            ' The flag is checked again inside the lock, so a caller that waited here returns
            ' without rebuilding what another caller just finished.
            SyncLock _cacheLock
                If _cacheInitialized Then Return

                Try
                    ' Cache common cube primitives
                    _primitiveCache(CellPrimitiveType.Cube) = GenerateCubeDirect(1.0F, -1)
                    ' Every entry is built at unit size regardless of the argument;
                    ' GetCachedPrimitive scales copies afterward, so one cache serves every cell
                    ' size.
                    _primitiveCache(CellPrimitiveType.Wedge) = GenerateWedgeDirect(1.0F)
                    _primitiveCache(CellPrimitiveType.Column) = GenerateColumnDirect(1.0F, -1)
                    ' Four steps here matches the shortcut in GenerateStair, which only reads the
                    ' cache when steps = 4.
                    _primitiveCache(CellPrimitiveType.Stair) = GenerateStairDirect(1.0F, 4)
                    _primitiveCache(CellPrimitiveType.AngledWall) = GenerateAngledWallDirect(1.0F)

                    ' Because this is the last step in the Try, a throw from any generator leaves
                    ' the flag False and the cache is rebuilt on the next call.
                    _cacheInitialized = True
                Catch ex As Exception
                    ' Cache initialization failed, it is retried on the next request
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Gets a cached primitive mesh, copying it to output lists
        ''' </summary>
        Private Sub GetCachedPrimitive(primitiveType As CellPrimitiveType, cellSize As Single,
                                      ByRef outVerts As List(Of P3N3T2), ByRef outIndices As List(Of UShort))
            ' Lazy initialization, so callers need not build the cache explicitly before asking
            ' for a primitive.
            If Not _cacheInitialized Then
                InitializePrimitiveCache(cellSize)
            End If

            Dim cached As (List(Of P3N3T2), List(Of UShort))
            ' Any type without a cache entry, such as None, yields the unit cube.
            If _primitiveCache.ContainsKey(primitiveType) Then
                cached = _primitiveCache.Item(primitiveType)
            Else
                ' Fall back to cube
                cached = _primitiveCache.Item(CellPrimitiveType.Cube)
            End If
            ' Output lists are emptied first, so the result holds only this primitive even when
            ' the caller passes reused lists.
            outVerts.Clear()
            outIndices.Clear()
            ' P3N3T2 is a structure, so AddRange copies each vertex and the scaling below never
            ' touches the cached unit shape.
            outVerts.AddRange(cached.Item1)

            ' Scale if needed
            If cellSize <> 1.0F Then
                ' Only positions are scaled; scaling is uniform, so per-face normals keep their
                ' direction. For example, cellSize 2 moves the corner (0.5, 0.5, 0.5) to (1, 1,
                ' 1).
                For i = 0 To outVerts.Count - 1
                    Dim v = outVerts(i)
                    v.X *= cellSize
                    v.Y *= cellSize
                    v.Z *= cellSize
                    outVerts(i) = v
                Next
            End If

            ' Indices need no change because scaling keeps vertex order.
            outIndices.AddRange(cached.Item2)
        End Sub

        ''' <summary>
        ''' High-performance mesh generation for common shapes
        ''' </summary>
        Private Function GenerateBox(width As Single, height As Single, depth As Single) As (List(Of P3N3T2), List(Of UShort))
            ' Reuse temp lists for better performance
            _tempVerts.Clear()
            _tempIndices.Clear()

            ' Half extents center the box on the origin, so a 1×2×1 box spans y from -1 to 1.
            Dim hw = width * 0.5F
            Dim hh = height * 0.5F
            Dim hd = depth * 0.5F

            ' 8 vertices of the box starting at -w to w, -h to h, -d to d
            Dim v() As Vector3 = {
                New Vector3(-hw, -hh, -hd),
                New Vector3(hw, -hh, -hd),
                New Vector3(hw, hh, -hd),
                New Vector3(-hw, hh, -hd),
                New Vector3(-hw, -hh, hd),
                New Vector3(hw, -hh, hd),
                New Vector3(hw, hh, hd),
                New Vector3(-hw, hh, hd)
            }

            ' 6 faces with calculations for normal and the indexes
            AppendQuad(_tempVerts, _tempIndices, v(0), v(1), v(2), v(3), New Vector3(0, 0, -1))
            AppendQuad(_tempVerts, _tempIndices, v(5), v(4), v(7), v(6), New Vector3(0, 0, 1))
            AppendQuad(_tempVerts, _tempIndices, v(4), v(0), v(3), v(7), New Vector3(-1, 0, 0))
            AppendQuad(_tempVerts, _tempIndices, v(1), v(5), v(6), v(2), New Vector3(1, 0, 0))
            AppendQuad(_tempVerts, _tempIndices, v(3), v(2), v(6), v(7), New Vector3(0, 1, 0))
            AppendQuad(_tempVerts, _tempIndices, v(4), v(5), v(1), v(0), New Vector3(0, -1, 0))

            ' Copies are returned because _tempVerts and _tempIndices are cleared on the next
            ' call.
            Return (New List(Of P3N3T2)(_tempVerts), New List(Of UShort)(_tempIndices))
        End Function

        ''' <summary>
        ''' Uses the cache when height is unset (zero or negative) or within 0.001 of cellSize; for
        ''' example, cellSize 2 with height 3 builds a 2×3×2 box directly instead.
        ''' </summary>
        Private Function GenerateCube(cellSize As Single, Optional height As Single = -1) As (List(Of P3N3T2), List(Of UShort))
            ' Use cached result for unit cubes
            If height <= 0 OrElse Math.Abs(height - cellSize) < 0.001F Then
                _tempVerts.Clear()
                _tempIndices.Clear()
                GetCachedPrimitive(CellPrimitiveType.Cube, cellSize, _tempVerts, _tempIndices)
                Return (New List(Of P3N3T2)(_tempVerts), New List(Of UShort)(_tempIndices))
            End If

            ' For non-unit cubes, generate directly with cellSize
            Dim h = height
            ' Width and depth stay cellSize; only the vertical extent follows height, still
            ' centered on the origin.
            Return GenerateBoxDirect(cellSize, h, cellSize)
        End Function

        ''' <summary>
        ''' Wedges always come from the cache, scaled by cellSize.
        ''' </summary>
        Private Function GenerateWedge(cellSize As Single) As (List(Of P3N3T2), List(Of UShort))
            _tempVerts.Clear()
            _tempIndices.Clear()
            GetCachedPrimitive(CellPrimitiveType.Wedge, cellSize, _tempVerts, _tempIndices)
            Return (New List(Of P3N3T2)(_tempVerts), New List(Of UShort)(_tempIndices))
        End Function

        ''' <summary>
        ''' Same shortcut as GenerateCube: an unset height or one matching cellSize uses the cached
        ''' column, otherwise a taller or shorter column is built directly.
        ''' </summary>
        Private Function GenerateColumn(cellSize As Single, Optional height As Single = -1) As (List(Of P3N3T2), List(Of UShort))
            ' Use cached result for unit columns
            If height <= 0 OrElse Math.Abs(height - cellSize) < 0.001F Then
                _tempVerts.Clear()
                _tempIndices.Clear()
                GetCachedPrimitive(CellPrimitiveType.Column, cellSize, _tempVerts, _tempIndices)
                Return (New List(Of P3N3T2)(_tempVerts), New List(Of UShort)(_tempIndices))
            End If

            ' For non-unit columns, generate directly
            Return GenerateColumnDirect(cellSize, height)
        End Function

        ''' <summary>
        ''' Only the four-step stair is cached; any other count is generated fresh, with
        ''' GenerateStairDirect clamping it to 1-16.
        ''' </summary>
        Private Function GenerateStair(cellSize As Single, steps As Integer) As (List(Of P3N3T2), List(Of UShort))
            ' Use cached result for default stairs (4 steps)
            If steps = 4 Then
                _tempVerts.Clear()
                _tempIndices.Clear()
                GetCachedPrimitive(CellPrimitiveType.Stair, cellSize, _tempVerts, _tempIndices)
                Return (New List(Of P3N3T2)(_tempVerts), New List(Of UShort)(_tempIndices))
            End If

            ' For non-default stairs, generate directly
            Return GenerateStairDirect(cellSize, steps)
        End Function

        ' Direct generation methods
        Private Function GenerateBoxDirect(width As Single, height As Single, depth As Single) As (List(Of P3N3T2), List(Of UShort))
            ' Each face gets its own four vertices so every face carries its own flat normal and
            ' full 0-1 UV square, giving 24 vertices and 36 indices.
            Dim verts As New List(Of P3N3T2)
            Dim indices As New List(Of UShort)
            Dim hw = width * 0.5F
            Dim hh = height * 0.5F
            Dim hd = depth * 0.5F

            ' Corners 0-3 lie on the -Z side and 4-7 on the +Z side, each set ordered (-x,-y),
            ' (+x,-y), (+x,+y), (-x,+y).
            Dim v() As Vector3 = {
                New Vector3(-hw, -hh, -hd),
                New Vector3(hw, -hh, -hd),
                New Vector3(hw, hh, -hd),
                New Vector3(-hw, hh, -hd),
                New Vector3(-hw, -hh, hd),
                New Vector3(hw, -hh, hd),
                New Vector3(hw, hh, hd),
                New Vector3(-hw, hh, hd)
            }

            ' Corners are listed so that the right-hand cross product of each triangle's edges
            ' points into the box, opposite to the stated normal; ComputeNormal relies on that
            ' same convention.
            AppendQuad(verts, indices, v(0), v(1), v(2), v(3), New Vector3(0, 0, -1))
            AppendQuad(verts, indices, v(5), v(4), v(7), v(6), New Vector3(0, 0, 1))
            AppendQuad(verts, indices, v(4), v(0), v(3), v(7), New Vector3(-1, 0, 0))
            AppendQuad(verts, indices, v(1), v(5), v(6), v(2), New Vector3(1, 0, 0))
            AppendQuad(verts, indices, v(3), v(2), v(6), v(7), New Vector3(0, 1, 0))
            AppendQuad(verts, indices, v(4), v(5), v(1), v(0), New Vector3(0, -1, 0))

            Return (verts, indices)
        End Function

        Private Function GenerateCubeDirect(cellSize As Single, Optional height As Single = -1) As (List(Of P3N3T2), List(Of UShort))
            ' A non-positive height means a full cube of side cellSize.
            Dim h = If(height > 0, height, cellSize)
            Return GenerateBoxDirect(cellSize, h, cellSize)
        End Function

        Private Function GenerateWedgeDirect(cellSize As Single) As (List(Of P3N3T2), List(Of UShort))
            Dim verts As New List(Of P3N3T2)
            Dim indices As New List(Of UShort)

            ' Wedge: ramp from front (low) to back (high)
            ' The bottom face is a full square, the top is a single edge along the back.
            Dim w = cellSize, l = cellSize, h = cellSize
            ' The wedge fills the unit cell's bounding box: full width, depth and height, centered
            ' on the origin.
            Dim hw = w * 0.5F, hl = l * 0.5F, hh = h * 0.5F

            ' 6 vertices:
            Dim v0 As New Vector3(-hw, -hh, -hl) ' back-bottom-left
            Dim v1 As New Vector3(hw, -hh, -hl) ' back-bottom-right
            Dim v2 As New Vector3(-hw, hh, -hl) ' back-top-left
            Dim v3 As New Vector3(hw, hh, -hl) ' back-top-right
            Dim v4 As New Vector3(-hw, -hh, hl) ' front-bottom-left
            Dim v5 As New Vector3(hw, -hh, hl) ' front-bottom-right

            ' Sloped face (hypotenuse): quad [v2,v3,v5,v4] (normal computed from the corners)
            AppendQuadAuto(verts, indices, v2, v3, v5, v4)
            ' Bottom face (y=-hh): quad [v0,v4,v5,v1] (normal =-Y)
            AppendQuad(verts, indices, v0, v4, v5, v1, New Vector3(0, -1, 0))
            ' Back face (z=-hl): quad [v3,v2,v0,v1] (normal =-Z)
            AppendQuad(verts, indices, v3, v2, v0, v1, New Vector3(0, 0, -1))

            ' Left triangle (x=-hw): triangle [v2,v4,v0]
            AppendTriAuto(verts, indices, v2, v4, v0)
            ' Right triangle (x=+hw): triangle [v3,v1,v5]
            AppendTriAuto(verts, indices, v3, v1, v5)

            ' Three quads and two triangles give 18 vertices and 24 indices.
            Return (verts, indices)
        End Function

        Private Function GenerateAngledWallDirect(cellSize As Single) As (List(Of P3N3T2), List(Of UShort))
            Dim verts As New List(Of P3N3T2)
            Dim indices As New List(Of UShort)

            ' Angled wall: triangular prism with its right angle at the back-left edge
            Dim hs = cellSize * 0.5F

            ' The right angle sits on the edge x = -hs, z = -hs; the hypotenuse runs diagonally
            ' from (-hs, z = +hs) to (+hs, z = -hs) across the cell.
            Dim back_bottom_left = New Vector3(-hs, -hs, -hs)
            Dim back_top_left = New Vector3(-hs, hs, -hs)
            Dim back_bottom_right = New Vector3(hs, -hs, -hs)
            Dim back_top_right = New Vector3(hs, hs, -hs)
            Dim left_bottom_front = New Vector3(-hs, -hs, hs)
            Dim left_top_front = New Vector3(-hs, hs, hs)

            ' Back face: quad [back_top_right, back_top_left, back_bottom_left, back_bottom_right]
            AppendQuad(verts, indices, back_top_right, back_top_left, back_bottom_left, back_bottom_right, New Vector3(0, 0, -1))
            ' Left face: quad [back_top_left, left_top_front, left_bottom_front, back_bottom_left]
            AppendQuad(verts, indices, back_top_left, left_top_front, left_bottom_front, back_bottom_left, New Vector3(-1, 0, 0))
            ' Hypotenuse: from front-left to back-right (outward normal perpendicular to hypotenuse)
            AppendQuad(verts, indices, left_top_front, back_top_right, back_bottom_right, left_bottom_front, Vector3.Normalize(New Vector3(1, 0, 1)))
            ' Top triangle: [back_top_left, back_top_right, left_top_front] (normal =+Y)
            AppendTri(verts, indices, back_top_left, back_top_right, left_top_front, New Vector3(0, 1, 0))
            ' Bottom triangle: [back_bottom_left, left_bottom_front, back_bottom_right] (normal =-Y)
            AppendTri(verts, indices, back_bottom_left, left_bottom_front, back_bottom_right, New Vector3(0, -1, 0))

            ' Three quads and two triangles give 18 vertices and 24 indices.
            Return (verts, indices)
        End Function

        Private Function GenerateColumnDirect(cellSize As Single, Optional height As Single = -1) As (List(Of P3N3T2), List(Of UShort))
            Dim verts As New List(Of P3N3T2)
            Dim indices As New List(Of UShort)
            ' With a radius of 0.4 × cellSize the sides never reach the cell walls at ±0.5, so
            ' only the caps can lie on a cell boundary plane.
            Dim radius = cellSize * 0.4F
            ' A positive height overrides the cell height; otherwise the column spans the full
            ' cell vertically.
            Dim halfH = If(height > 0, height * 0.5F, cellSize * 0.5F)

            ' Eight segments make an octagonal prism; each segment spans 45 degrees.
            Dim numSegments = 8

            ' Side faces
            For i = 0 To numSegments - 1
                ' Angles are computed from i / numSegments, so the last segment ends at exactly 2π
                ' and closes the ring.
                Dim angle = CSng((i / numSegments) * 2.0F * Math.PI)
                Dim nextAngle = CSng(((i + 1) / numSegments) * 2.0F * Math.PI)
                Dim x0 = radius * CSng(Math.Cos(angle))
                Dim z0 = radius * CSng(Math.Sin(angle))
                Dim x1 = radius * CSng(Math.Cos(nextAngle))
                Dim z1 = radius * CSng(Math.Sin(nextAngle))
                ' The normal points toward the segment's midpoint on the rim, so each side quad is
                ' flat-shaded and edges stay sharp.
                Dim segNormal = Vector3.Normalize(New Vector3((x0 + x1) * 0.5F, 0, (z0 + z1) * 0.5F))
                ' base is the index of this quad's first vertex; the two triangles reuse it as
                ' 0-1-2 and 0-2-3.
                Dim base = verts.Count
                verts.Add(MkVert(x0, -halfH, z0, segNormal, 0, 0))
                verts.Add(MkVert(x1, -halfH, z1, segNormal, 1, 0))
                verts.Add(MkVert(x1, halfH, z1, segNormal, 1, 1))
                verts.Add(MkVert(x0, halfH, z0, segNormal, 0, 1))
                indices.Add(CType(base + 0, UShort))
                indices.Add(CType(base + 1, UShort))
                indices.Add(CType(base + 2, UShort))
                indices.Add(CType(base + 0, UShort))
                indices.Add(CType(base + 2, UShort))
                indices.Add(CType(base + 3, UShort))
            Next

            ' Top and bottom cap fans
            Dim topCenter = New P3N3T2() With {.X = 0, .Y = halfH, .Z = 0, .NX = 0, .NY = 1, .NZ = 0, .U = 0.5F, .V = 0.5F}
            Dim botCenter = New P3N3T2() With {.X = 0, .Y = -halfH, .Z = 0, .NX = 0, .NY = -1, .NZ = 0, .U = 0.5F, .V = 0.5F}
            ' Each cap center is added once and shared by all eight fan triangles of that cap.
            Dim topCenterIdx As UShort = CType(verts.Count, UShort)
            verts.Add(topCenter)
            Dim botCenterIdx As UShort = CType(verts.Count, UShort)
            verts.Add(botCenter)

            ' The rim is recomputed here instead of reusing side vertices, because cap vertices
            ' need the cap normal rather than the side normals.
            For i = 0 To numSegments - 1
                Dim angle = CSng((i / numSegments) * 2.0F * Math.PI)
                Dim nextAngle = CSng(((i + 1) / numSegments) * 2.0F * Math.PI)
                Dim x0 = radius * CSng(Math.Cos(angle))
                Dim z0 = radius * CSng(Math.Sin(angle))
                Dim x1 = radius * CSng(Math.Cos(nextAngle))
                Dim z1 = radius * CSng(Math.Sin(nextAngle))
                Dim base = verts.Count
                ' Each fan triangle gets its own two rim vertices, so top cap vertices are not
                ' shared between neighboring triangles.
                verts.Add(MkVert(x0, halfH, z0, New Vector3(0, 1, 0), 0, 0))
                verts.Add(MkVert(x1, halfH, z1, New Vector3(0, 1, 0), 1, 0))
                indices.Add(topCenterIdx)
                indices.Add(CType(base + 0, UShort))
                indices.Add(CType(base + 1, UShort))

                base = verts.Count
                ' The bottom rim is added in reverse order (x1 then x0) so the bottom triangles
                ' wind opposite to the top ones and face downward.
                verts.Add(MkVert(x1, -halfH, z1, New Vector3(0, -1, 0), 1, 1))
                verts.Add(MkVert(x0, -halfH, z0, New Vector3(0, -1, 0), 0, 1))
                indices.Add(botCenterIdx)
                indices.Add(CType(base + 0, UShort))
                indices.Add(CType(base + 1, UShort))
            Next

            ' 32 side vertices, 2 centers and 32 cap vertices give 66 vertices; 48 side indices
            ' and 48 cap indices give 96 indices.
            Return (verts, indices)
        End Function

        Private Function GenerateStairDirect(cellSize As Single, steps As Integer) As (List(Of P3N3T2), List(Of UShort))
            Dim verts As New List(Of P3N3T2)
            Dim indices As New List(Of UShort)
            ' Steps are clamped to 1-16, so zero or negative counts give a single step and large
            ' counts cannot overflow the 16-bit indices.
            steps = Math.Max(1, Math.Min(steps, 16))

            Dim w = cellSize, l = cellSize
            ' Steps share depth and height equally; with cellSize 1 and 4 steps each is 0.25 deep
            ' and 0.25 tall.
            Dim stepDepth = l / steps
            Dim stepHeight = l / steps

            For i = 0 To steps - 1
                ' Step i occupies a z band of one stepDepth starting at -l/2; with 4 steps, step 0
                ' spans z -0.5 to -0.25 and step 3 spans 0.25 to 0.5.
                Dim stepZmid = -l * 0.5F + stepDepth * (CSng(i) + 0.5F)
                Dim stepTopY = stepHeight * CSng(i + 1)
                Dim stepFrontZ = stepZmid - stepDepth * 0.5F
                Dim stepBackZ = stepZmid + stepDepth * 0.5F
                Dim groundY = -l * 0.5F
                ' Tops rise by one stepHeight per step from the ground at -l/2, so step 0's top is
                ' at -0.25 and step 3's top is at 0.5, rising toward +Z.
                Dim stepTopNewY = groundY + stepTopY
                Dim stepTopOldY = groundY + stepHeight * CSng(i)
                Dim wX = -w * 0.5F
                Dim eX = w * 0.5F

                ' Step top face
                AppendQuad(verts, indices,
                          New Vector3(wX, stepTopNewY, stepFrontZ),
                          New Vector3(eX, stepTopNewY, stepFrontZ),
                          New Vector3(eX, stepTopNewY, stepBackZ),
                          New Vector3(wX, stepTopNewY, stepBackZ),
                          Vector3.UnitY)

                ' Step riser (front face of step)
                AppendQuad(verts, indices,
                          New Vector3(wX, stepTopOldY, stepFrontZ),
                          New Vector3(eX, stepTopOldY, stepFrontZ),
                          New Vector3(eX, stepTopNewY, stepFrontZ),
                          New Vector3(wX, stepTopNewY, stepFrontZ),
                          -Vector3.UnitZ)

                ' Left side at ground level
                AppendQuad(verts, indices,
                          New Vector3(wX, groundY, stepBackZ),
                          New Vector3(wX, groundY, stepFrontZ),
                          New Vector3(wX, stepTopNewY, stepFrontZ),
                          New Vector3(wX, stepTopNewY, stepBackZ),
                          -Vector3.UnitX)

                ' Right side at ground level
                AppendQuad(verts, indices,
                          New Vector3(eX, groundY, stepFrontZ),
                          New Vector3(eX, groundY, stepBackZ),
                          New Vector3(eX, stepTopNewY, stepBackZ),
                          New Vector3(eX, stepTopNewY, stepFrontZ),
                          Vector3.UnitX)
            Next

            ' Back face
            AppendQuad(verts, indices,
                      New Vector3(cellSize / 2, -l / 2, l / 2),
                      New Vector3(-cellSize / 2, -l / 2, l / 2),
                      New Vector3(-cellSize / 2, l / 2, l / 2),
                      New Vector3(cellSize / 2, l / 2, l / 2),
                      Vector3.UnitZ)

            ' Bottom face
            AppendQuad(verts, indices,
                      New Vector3(-cellSize / 2, -l / 2, l / 2),
                      New Vector3(cellSize / 2, -l / 2, l / 2),
                      New Vector3(cellSize / 2, -l / 2, -l / 2),
                      New Vector3(-cellSize / 2, -l / 2, -l / 2),
                      -Vector3.UnitY)

            ' Each step adds four quads, plus the back and bottom quads; the cached four-step
            ' stair has 72 vertices and 108 indices.
            Return (verts, indices)
        End Function

        ' Vertex creation
        Private Function MkVert(x As Single, y As Single, z As Single, n As Vector3, u As Single, v As Single) As P3N3T2
            ' Packs a position, a normal and a UV into the 32-byte vertex layout.
            Return New P3N3T2() With {.X = x, .Y = y, .Z = z, .NX = n.X, .NY = n.Y, .NZ = n.Z, .U = u, .V = v}
        End Function

        Private Sub AppendQuad(ByRef verts As List(Of P3N3T2), ByRef idx As List(Of UShort), p0 As Vector3, p1 As Vector3, p2 As Vector3, p3 As Vector3, n As Vector3)
            ' b is the index of the quad's first vertex; corners get UVs (0,0), (1,0), (1,1) and
            ' (0,1), so every quad maps the whole texture once.
            Dim b = verts.Count
            verts.Add(MkVert(p0.X, p0.Y, p0.Z, n, 0, 0))
            verts.Add(MkVert(p1.X, p1.Y, p1.Z, n, 1, 0))
            verts.Add(MkVert(p2.X, p2.Y, p2.Z, n, 1, 1))
            verts.Add(MkVert(p3.X, p3.Y, p3.Z, n, 0, 1))
            ' The quad is split along the p0-p2 diagonal into triangles 0-1-2 and 0-2-3.
            idx.Add(CType(b + 0, UShort))
            idx.Add(CType(b + 1, UShort))
            idx.Add(CType(b + 2, UShort))
            idx.Add(CType(b + 0, UShort))
            idx.Add(CType(b + 2, UShort))
            idx.Add(CType(b + 3, UShort))
        End Sub

        ' Compute normal from 3 points (opposite of the right-hand rule, matching the face winding)
        Private Function ComputeNormal(a As Vector3, b As Vector3, c As Vector3) As Vector3
            ' Cross(ac, ab) reverses the usual right-hand order; for the box's -Z face corners, ab
            ' × ac is +Z, so this yields -Z, the outward normal.
            Dim ab = b - a
            Dim ac = c - a
            Dim n = Vector3.Cross(ac, ab)
            ' Collinear or repeated points give a zero-length cross product, which is returned as
            ' a zero normal instead of dividing by zero.
            If n.LengthSquared() > 0 Then n = Vector3.Normalize(n)
            Return n
        End Function

        ' Auto-normal AppendQuad: computes normal from first three vertices
        Private Sub AppendQuadAuto(ByRef verts As List(Of P3N3T2), ByRef idx As List(Of UShort), p0 As Vector3, p1 As Vector3, p2 As Vector3, p3 As Vector3)
            ' The normal is the opposite of the right-hand rule over p0, p1 and p2, so reordering
            ' the corners flips it.
            Dim n = ComputeNormal(p0, p1, p2)
            AppendQuad(verts, idx, p0, p1, p2, p3, n)
        End Sub

        ''' <summary>
        ''' Triangles get UVs (0,0), (1,0) and (0.5,1), placing the third corner at the top middle
        ''' of the texture.
        ''' </summary>
        Private Sub AppendTri(ByRef verts As List(Of P3N3T2), ByRef idx As List(Of UShort), p0 As Vector3, p1 As Vector3, p2 As Vector3, n As Vector3)
            Dim b = verts.Count
            verts.Add(MkVert(p0.X, p0.Y, p0.Z, n, 0, 0))
            verts.Add(MkVert(p1.X, p1.Y, p1.Z, n, 1, 0))
            verts.Add(MkVert(p2.X, p2.Y, p2.Z, n, 0.5F, 1))
            idx.Add(CType(b + 0, UShort))
            idx.Add(CType(b + 1, UShort))
            idx.Add(CType(b + 2, UShort))
        End Sub

        ' Auto-normal AppendTri: computes normal from the three vertices
        Private Sub AppendTriAuto(ByRef verts As List(Of P3N3T2), ByRef idx As List(Of UShort), p0 As Vector3, p1 As Vector3, p2 As Vector3)
            Dim n = ComputeNormal(p0, p1, p2)
            AppendTri(verts, idx, p0, p1, p2, n)
        End Sub

        ''' <summary>
        ''' Appends a copy of a shape rotated by rot and then moved by translation, with indices
        ''' shifted past the vertices already in the output.
        ''' </summary>
        Private Sub AppendTransformed(ByRef outVerts As List(Of P3N3T2), ByRef outIdx As List(Of UShort),
                                    srcVerts As List(Of P3N3T2), srcIdx As List(Of UShort),
                                    translation As Vector3, rot As Quaternion)
            Dim baseIndex = outVerts.Count
            ' When the shape would push the vertex count past 65535, the highest 16-bit index,
            ' nothing at all is appended.
            If baseIndex + srcVerts.Count > 65535 Then Return

            ' Pre-compute transformation matrix
            Dim m = Matrix4x4.CreateFromQuaternion(rot)

            For Each v In srcVerts
                Dim pos = New Vector3(v.X, v.Y, v.Z)
                Dim nor = New Vector3(v.NX, v.NY, v.NZ)

                ' The rotation is applied first, then translation is added, so the shape turns
                ' about its own origin.
                Dim transformedPos = Vector3.Transform(pos, m) + translation
                ' TransformNormal applies no translation; the result is renormalized so the normal
                ' stays unit length.
                Dim transformedNor = Vector3.Normalize(Vector3.TransformNormal(nor, m))

                outVerts.Add(New P3N3T2() With {
                    .X = transformedPos.X, .Y = transformedPos.Y, .Z = transformedPos.Z,
                    .NX = transformedNor.X, .NY = transformedNor.Y, .NZ = transformedNor.Z,
                    .U = v.U, .V = v.V
                })
            Next

            ' Each source index is offset by the vertex count before the append; for example,
            ' index 2 becomes 26 when 24 vertices were already present.
            For Each i In srcIdx
                Dim newIdx = baseIndex + i
                If newIdx > 65535 Then Return ' UShort overflow protection
                outIdx.Add(CType(newIdx, UShort))
            Next
        End Sub

        ''' <summary>
        ''' 32-bit index variant of AppendTransformed, taking the same 16-bit source indices but
        ''' writing UInteger indices.
        ''' </summary>
        Private Sub AppendTransformed32(ByRef outVerts As List(Of P3N3T2), ByRef outIdx As List(Of UInteger),
                                    srcVerts As List(Of P3N3T2), srcIdx As List(Of UShort),
                                    translation As Vector3, rot As Quaternion)
            Dim baseIndex = outVerts.Count
            ' Skips the whole shape if the output would exceed four million vertices.
            If baseIndex + srcVerts.Count > 4000000 Then Return

            ' Pre-compute transformation matrix
            Dim m = Matrix4x4.CreateFromQuaternion(rot)

            For Each v In srcVerts
                Dim pos = New Vector3(v.X, v.Y, v.Z)
                Dim nor = New Vector3(v.NX, v.NY, v.NZ)

                Dim transformedPos = Vector3.Transform(pos, m) + translation
                Dim transformedNor = Vector3.Normalize(Vector3.TransformNormal(nor, m))

                outVerts.Add(New P3N3T2() With {
                    .X = transformedPos.X, .Y = transformedPos.Y, .Z = transformedPos.Z,
                    .NX = transformedNor.X, .NY = transformedNor.Y, .NZ = transformedNor.Z,
                    .U = v.U, .V = v.V
                })
            Next

            For Each i In srcIdx
                outIdx.Add(CType(baseIndex + i, UInteger))
            Next
        End Sub

        ''' <summary>
        ''' Returns the unit-size shape for a cell's primitive rotated by the cell's rotation,
        ''' building it on first use and storing it in the per-build cache.
        ''' </summary>
        Private Function GetLocalShape(cell As Cell, cache As Dictionary(Of (CellPrimitiveType, Integer), LocalShape)) As LocalShape
            ' Only quarter turns are accepted, because the rotation below relies on exact cosine
            ' and sine values.
            If cell.Rotation Mod 90 <> 0 Then
                Throw New ArgumentException("Grid rotations must be multiples of 90 degrees.")
            End If

            Dim primitive = If(cell.Primitive = CellPrimitiveType.None, CellPrimitiveType.Cube, cell.Primitive)
            ' Rotation is reduced Mod 360, so 450 and 90 share one entry.
            Dim key = (primitive, cell.Rotation Mod 360)
            Dim shape As LocalShape = Nothing
            If cache.TryGetValue(key, shape) Then Return shape

            Dim verts As New List(Of P3N3T2)
            Dim indices As New List(Of UShort)
            ' The shape is always taken at unit size; AppendCellSurface scales by cellSize when it
            ' emits vertices.
            GetCachedPrimitive(primitive, 1.0F, verts, indices)

            ' Rounding makes the cosine and sine exactly -1, 0 or 1, so rotated boundary
            ' coordinates stay exactly ±0.5 for the plane tests in AppendCellSurface.
            Dim cos = CSng(Math.Round(Math.Cos(key.Item2 * Math.PI / 180)))
            Dim sin = CSng(Math.Round(Math.Sin(key.Item2 * Math.PI / 180)))

            For i = 0 To verts.Count - 1
                Dim v = verts(i)
                ' This is a rotation about Y applied to positions and normals alike; at 90 degrees
                ' (cos 0, sin 1), the point (0.5, y, -0.5) becomes (-0.5, y, -0.5).
                Dim p = New Vector3(v.X * cos + v.Z * sin, v.Y, v.Z * cos - v.X * sin)
                Dim n = New Vector3(v.NX * cos + v.NZ * sin, v.NY, v.NZ * cos - v.NX * sin)
                v.X = p.X
                v.Y = p.Y
                v.Z = p.Z
                v.NX = n.X
                v.NY = n.Y
                v.NZ = n.Z
                verts(i) = v
            Next

            ' Later cells with the same key get this same instance, so neither it nor its lists
            ' may be modified.
            shape = New LocalShape With {.Vertices = verts, .Indices = indices}
            cache.Add(key, shape)
            Return shape
        End Function

        ''' <summary>
        ''' Axis 0 is X, 1 is Y, and any other value is Z.
        ''' </summary>
        Private Function Coordinate(vertex As P3N3T2, axis As Integer) As Single
            Select Case axis
                Case 1 : Return vertex.Y
                Case 0 : Return vertex.X
                Case Else : Return vertex.Z
            End Select
        End Function

        ''' <summary>
        ''' Drops the given axis, yielding the two coordinates that lie in a plane perpendicular to
        ''' it.
        ''' </summary>
        Private Function Project(vertex As P3N3T2, axis As Integer) As Vector2
            Select Case axis
                Case 1 : Return New Vector2(vertex.X, vertex.Z)
                Case 0 : Return New Vector2(vertex.Y, vertex.Z)
                Case Else : Return New Vector2(vertex.X, vertex.Y)
            End Select
        End Function

        ''' <summary>
        ''' 2D cross product: positive when b turns counter-clockwise from a, zero when they are
        ''' parallel.
        ''' </summary>
        Private Function Cross(a As Vector2, b As Vector2) As Single
            Return a.X * b.Y - a.Y * b.X
        End Function

        ''' <summary>
        ''' Lerps position and UV but keeps a's normal, which is correct here because clipping only
        ''' ever runs within one flat face.
        ''' </summary>
        Private Function Interpolate(a As P3N3T2, b As P3N3T2, amount As Single) As P3N3T2
            Return New P3N3T2 With {
                .X = a.X + (b.X - a.X) * amount,
                .Y = a.Y + (b.Y - a.Y) * amount,
                .Z = a.Z + (b.Z - a.Z) * amount,
                .NX = a.NX, .NY = a.NY, .NZ = a.NZ,
                .U = a.U + (b.U - a.U) * amount,
                .V = a.V + (b.V - a.V) * amount
            }
        End Function

        ''' <summary>
        ''' Clips a convex polygon against the line through a and b in the plane projected along
        ''' axis: inside = True keeps the side where the cross product is ≥ 0, False keeps the ≤ 0
        ''' side.
        ''' </summary>
        Private Function ClipHalfPlane(polygon As List(Of P3N3T2), a As Vector2, b As Vector2, axis As Integer, inside As Boolean) As List(Of P3N3T2)
            Dim result As New List(Of P3N3T2)()
            For i = 0 To polygon.Count - 1
                Dim v0 = polygon(i)
                Dim v1 = polygon((i + 1) Mod polygon.Count)
                ' The sign tells which side of the line a vertex lies on; zero means it is on the
                ' line, so it is kept by both calls.
                Dim d0 = Cross(b - a, Project(v0, axis) - a)
                Dim d1 = Cross(b - a, Project(v1, axis) - a)
                ' in0 and in1 mark whether the edge's two ends are kept.
                Dim in0 = If(inside, d0 >= 0, d0 <= 0)
                Dim in1 = If(inside, d1 >= 0, d1 <= 0)
                If in0 Then result.Add(v0)
                ' When an edge crosses the line, t = d0 / (d0 - d1) places the new vertex where
                ' the cross product is zero; with d0 = 1 and d1 = -3, t = 0.25. The clamp keeps
                ' rounding inside the edge.
                If in0 <> in1 Then result.Add(Interpolate(v0, v1, Math.Clamp(d0 / (d0 - d1), 0.0F, 1.0F)))
            Next
            Return result
        End Function

        ''' <summary>
        ''' Uses the shoelace sum (twice the signed area) of the projected polygon; fewer than three
        ''' vertices or an area of 1e-6 or less counts as empty.
        ''' </summary>
        Private Function HasArea(polygon As List(Of P3N3T2), axis As Integer) As Boolean
            If polygon.Count < 3 Then Return False
            Dim area = 0.0F
            For i = 0 To polygon.Count - 1
                area += Cross(Project(polygon(i), axis), Project(polygon((i + 1) Mod polygon.Count), axis))
            Next
            Return Math.Abs(area) > 0.000001F
        End Function

        ''' <summary>
        ''' Returns the parts of a convex polygon outside the triangle as convex pieces; the part
        ''' inside the triangle is discarded.
        ''' </summary>
        Private Function SubtractTriangle(polygon As List(Of P3N3T2), triangle As Vector2(), axis As Integer) As List(Of List(Of P3N3T2))
            Dim pieces As New List(Of List(Of P3N3T2))()
            ' The triangle is made counter-clockwise so that "inside" in ClipHalfPlane means
            ' inside the triangle; this reverses the caller's array in place.
            If Cross(triangle(1) - triangle(0), triangle(2) - triangle(0)) < 0 Then Array.Reverse(triangle)
            Dim remainder = polygon
            For i = 0 To 2
                ' The part outside the current edge cannot be inside the triangle, so it is kept
                ' as a finished piece.
                Dim piece = ClipHalfPlane(remainder, triangle(i), triangle((i + 1) Mod 3), axis, False)
                If HasArea(piece, axis) Then pieces.Add(piece)
                ' Only the part inside this edge goes on to be clipped by the next edge; after all
                ' three edges, whatever remains lies in the triangle and is dropped.
                remainder = ClipHalfPlane(remainder, triangle(i), triangle((i + 1) Mod 3), axis, True)
                ' Once nothing is left, the later edges cannot produce more pieces.
                If Not HasArea(remainder, axis) Then Exit For
            Next
            Return pieces
        End Function

        ''' <summary>
        ''' Cells with a primitive, or with no primitive but the Blocked flag, produce geometry; a
        ''' Blocked cell with None becomes a cube in GetLocalShape.
        ''' </summary>
        Private Function HasGeometry(cell As Cell) As Boolean
            Return cell.Primitive <> CellPrimitiveType.None OrElse (cell.Flags And CellFlags.Blocked) <> 0
        End Function

        ''' <summary>
        ''' Emits one cell's triangles in world space, leaving out any parts hidden against a
        ''' touching neighbor face; each surviving convex polygon is fan-triangulated into 32-bit
        ''' indices.
        ''' </summary>
        Private Sub AppendCellSurface(vertices As List(Of P3N3T2), indices As List(Of UInteger),
                                      layer As GridLayer, x As Integer, y As Integer,
                                      layers As Dictionary(Of Integer, GridLayer),
                                      cache As Dictionary(Of (CellPrimitiveType, Integer), LocalShape),
                                      cellSize As Single, layerHeight As Single, mapWidth As Integer, mapHeight As Integer)
            ' Shapes stay at unit size, centered on the origin, until emission below.
            Dim shape = GetLocalShape(layer.GetCell(x, y), cache)
            For t = 0 To shape.Indices.Count - 1 Step 3

                ' pending starts as this triangle alone; subtraction can split it into several
                ' convex polygons.
                Dim pending = New List(Of List(Of P3N3T2)) From {
                New List(Of P3N3T2) From {shape.Vertices(shape.Indices(t)), shape.Vertices(shape.Indices(t + 1)), shape.Vertices(shape.Indices(t + 2))}}
                Dim dimension = -1
                Dim side = 0
                ' Finds the first axis where all three corners lie on the cell wall at ±0.5;
                ' sloped or interior triangles leave dimension at -1 and are emitted unchanged.
                For axis = 0 To 2
                    Dim coord = Coordinate(pending(0)(0), axis)
                    If Math.Abs(Math.Abs(coord) - 0.5F) < 0.00001F AndAlso pending(0).All(Function(v) Math.Abs(Coordinate(v, axis) - coord) < 0.00001F) Then
                        dimension = axis
                        side = Math.Sign(coord)
                        Exit For
                    End If
                Next

                ' A top or bottom face only touches the next layer when layerHeight equals
                ' cellSize; otherwise cell tops at Z·layerHeight + 0.5·cellSize miss the next
                ' layer's bottoms, and the face is kept whole.
                If dimension >= 0 AndAlso (dimension <> 1 OrElse Math.Abs(cellSize - layerHeight) < 0.00001F) Then
                    Dim other As GridLayer = Nothing
                    ' Y faces look into the layer above or below; X and Z faces stay on the same
                    ' layer.
                    If layers.TryGetValue(layer.Z + If(dimension = 1, side, 0), other) Then
                        ' Grid x steps along world X and grid y along world Z, so a +X face checks
                        ' x + 1 and a -Z face checks y - 1.
                        Dim neighbor = other.GetCell(x + If(dimension = 0, side, 0), y + If(dimension = 2, side, 0))
                        If HasGeometry(neighbor) Then
                            ' A cube neighbor, or a blocked None cell drawn as one, covers the
                            ' whole shared face, so this triangle is dropped with no clipping.
                            If neighbor.Primitive = CellPrimitiveType.Cube OrElse
                                    neighbor.Primitive = CellPrimitiveType.None Then Continue For

                            ' The neighbor's rotated shape comes from the same per-build cache.
                            Dim covered = GetLocalShape(neighbor, cache)
                            For u = 0 To covered.Indices.Count - 1 Step 3
                                Dim draft = {covered.Vertices(covered.Indices(u)), covered.Vertices(covered.Indices(u + 1)), covered.Vertices(covered.Indices(u + 2))}
                                ' Keeps only neighbor triangles on the opposite wall, for example
                                ' x = -0.5 in the neighbor when this face is at x = +0.5, which is
                                ' the same world plane.
                                If draft.All(Function(v) Math.Abs(Coordinate(v, dimension) + side * 0.5F) < 0.00001F) Then
                                    Dim triangle = draft.Select(Function(v) Project(v, dimension)).ToArray()
                                    Dim wall As New List(Of List(Of P3N3T2))()
                                    For Each polygon In pending
                                        ' Each call gets its own copy because SubtractTriangle may
                                        ' reverse the array.
                                        wall.AddRange(SubtractTriangle(polygon, CType(triangle.Clone(), Vector2()), dimension))
                                    Next
                                    pending = wall
                                    ' When all of the face is covered, the remaining neighbor
                                    ' triangles have nothing left to clip.
                                    If pending.Count = 0 Then Exit For
                                End If
                            Next
                        End If
                    End If
                End If

                ' Each remaining polygon is convex, so a fan from its first corner covers it
                ' without overlap.
                For Each polygon In pending
                    ' bad holds the index of the polygon's first emitted vertex in the batch.
                    Dim bad = CUInt(vertices.Count)
                    For Each corner In polygon
                        ' corner is a structure copy, so the polygon keeps local coordinates. With
                        ' mapWidth 4 and x 0, local x -0.5 maps to -2·cellSize, the map's left
                        ' edge.
                        corner.X = (x - mapWidth * 0.5F + 0.5F + corner.X) * cellSize
                        ' Layers stack by layerHeight, while the shape itself is scaled by
                        ' cellSize.
                        corner.Y = layer.Z * layerHeight + corner.Y * cellSize
                        corner.Z = (y - mapHeight * 0.5F + 0.5F + corner.Z) * cellSize
                        vertices.Add(corner)
                    Next
                    ' A polygon with n corners gives n - 2 fan triangles.
                    For u = 1 To polygon.Count - 2
                        Dim a = polygon(0), b = polygon(u), c = polygon(u + 1)
                        ' This test uses the polygon's unscaled local coordinates; near-zero-area
                        ' slivers left by clipping are skipped while their vertices stay
                        ' unreferenced.
                        If Vector3.Cross(New Vector3(b.X - a.X, b.Y - a.Y, b.Z - a.Z), New Vector3(c.X - a.X, c.Y - a.Y, c.Z - a.Z)).LengthSquared() < 0.000000000001F Then
                            Continue For
                        End If
                        indices.AddRange({bad, bad + CType(u, UInteger), bad + CType(u + 1, UInteger)})
                    Next
                Next
            Next

        End Sub

        ''' <summary>Builds a tiled mesh from a Grid, grouping cells by texture.</summary>
        Public Function BuildFromGrid(map As GridMap, cellSize As Single, layerHeight As Single) As GridMesh
            ' Materials are not resolved here, so unknown material paths cannot throw; only
            ' geometry is combined.
            Dim batches = BuildGroupedByTexture(map, cellSize, layerHeight, Nothing, False)
            Dim vertices As New List(Of Byte)()
            Dim indices32 As New List(Of UInteger)()
            For Each g In batches
                ' The running vertex count (bytes ÷ 32) re-bases each batch's indices; if the
                ' first batch has 24 vertices, the second batch's index 0 becomes 24.
                Dim vOffset = CUInt(vertices.Count \ StrideBytes)
                vertices.AddRange(g.Mesh.VertexBytes)
                For j = 0 To g.Mesh.IndexBytes.Length - 1 Step 4
                    indices32.Add(vOffset + BitConverter.ToUInt32(g.Mesh.IndexBytes, j))
                Next
            Next
            ' Indices are written as 32-bit values in the platform byte order, the same order
            ' BitConverter read them in.
            Dim ib(indices32.Count * 4 - 1) As Byte
            Buffer.BlockCopy(indices32.ToArray(), 0, ib, 0, ib.Length)
            Return New GridMesh With {
                .VertexBytes = vertices.ToArray(),
                .IndexBytes = ib,
                .Stride = StrideBytes,
                .IndexFormat = Format.R32_UInt,
                .IndexCount = indices32.Count
            }
        End Function

        ''' <summary>Builds tiled meshes from a Grid, emitting one batch per unique texture.</summary>
        ''' <remarks>Each batch contains all cells sharing the same texture path.
        ''' The renderer can draw each with its own tileScale SRV.</remarks>
        Public Function BuildGroupedByTexture(map As GridMap, cellSize As Single, layerHeight As Single,
                                              Optional materials As IReadOnlyDictionary(Of String, TaldaNex.Engine.Core.Components.MaterialComponent) = Nothing,
                                              Optional resolveMaterials As Boolean = True) As List(Of TexturedGridBatch)
            ' A missing map gives an empty list rather than an error.
            If map Is Nothing Then Return New List(Of TexturedGridBatch)()
            ' Zero, negative, NaN or infinite sizes are rejected before any geometry is built.
            If Not (Single.IsFinite(cellSize) AndAlso cellSize > 0 AndAlso Single.IsFinite(layerHeight) AndAlso layerHeight > 0) Then
                Throw New ArgumentException("Grid dimensions must be positive and finite.")
            End If
            ' The shared cache must exist before GetLocalShape copies primitives from it.
            InitializePrimitiveCache(1.0F)
            ' Layers are found by their Z for neighbor lookups across layers; ToDictionary throws
            ' if two layers share a Z.
            Dim layers = map.Layers.ToDictionary(Function(layer) layer.Z)
            ' Rotated shapes are cached only for this call.
            Dim cache As New Dictionary(Of (CellPrimitiveType, Integer), LocalShape)()

            ' Pass 1: collect cells per material key (MaterialPath when present, TexturePath for legacy)
            Dim groups As New Dictionary(Of String, List(Of (Integer, Integer, GridLayer)))()
            For Each layer In map.Layers
                For y = 0 To layer.Height - 1
                    For x = 0 To layer.Width - 1
                        Dim cell = layer.GetCell(x, y)
                        If HasGeometry(cell) Then
                            ' The prefixes keep a material path and a texture path with the same
                            ' text apart; cells with no material and no texture path all share the
                            ' key "texture:".
                            Dim key = If(String.IsNullOrEmpty(cell.SurfaceMaterialPath),
                                "texture:" & cell.TexturePath,
                                "material:" & cell.SurfaceMaterialPath)
                            If Not groups.ContainsKey(key) Then groups(key) = New List(Of (Integer, Integer, GridLayer))()
                            groups(key).Add((x, y, layer))
                        End If
                    Next
                Next
            Next

            ' Pass 2: build a separate surface list for each texture
            Dim result As New List(Of TexturedGridBatch)()
            ' One batch is produced per key, holding all of that key's cells.
            For Each kvp In groups
                Dim vertices As New List(Of P3N3T2)()
                Dim indices32 As New List(Of UInteger)()
                For Each entry In kvp.Value
                    AppendCellSurface(vertices, indices32, entry.Item3, entry.Item1, entry.Item2, layers, cache,
                                      cellSize, layerHeight,
                                      map.Width, map.Height)
                Next
                ' A group whose faces were all covered by neighbors produces no batch.
                If vertices.Count = 0 Then Continue For
                Dim vb(vertices.Count * StrideBytes - 1) As Byte
                For i = 0 To vertices.Count - 1
                    Dim v = vertices(i)
                    ' Writes the eight Singles in field order into the vertex's 32-byte slot.
                    Buffer.BlockCopy({v.X, v.Y, v.Z, v.NX, v.NY, v.NZ, v.U, v.V}, 0, vb, i * StrideBytes, StrideBytes)
                Next
                ' An empty index list produces an empty byte array.
                Dim ib(indices32.Count * 4 - 1) As Byte
                Buffer.BlockCopy(indices32.ToArray(), 0, ib, 0, ib.Length)
                ' Resolve material from the first cell for this batch
                Dim firstCell = kvp.Value(0).Item3.GetCell(kvp.Value(0).Item1, kvp.Value(0).Item2)
                ' All cells in a "material:" group share the material path, so the first cell
                ' stands for the batch.
                Dim component As TaldaNex.Engine.Core.Components.MaterialComponent = Nothing
                If resolveMaterials AndAlso Not String.IsNullOrEmpty(firstCell.SurfaceMaterialPath) Then
                    ' With resolution on, every material path must be present in materials, or the
                    ' whole build fails.
                    If materials Is Nothing OrElse Not materials.TryGetValue(firstCell.SurfaceMaterialPath, component) Then
                        Throw New IO.InvalidDataException("World material was not resolved: " & firstCell.SurfaceMaterialPath)
                    End If
                    ' Each batch gets its own copy of the material component.
                    component = component.Copy()
                End If
                ' A resolved material supplies the texture path; otherwise the first cell's
                ' texture path is used, or an empty string when it is Nothing.
                result.Add(New TexturedGridBatch With {
                    .TexturePath = If(component IsNot Nothing, component.TexturePath, If(firstCell.TexturePath, "")),
                    .Material = component,
                    .Mesh = New GridMesh With {.VertexBytes = vb, .IndexBytes = ib,
                                               .Stride = StrideBytes, .IndexFormat = Format.R32_UInt,
                                               .IndexCount = indices32.Count}
                })
            Next

            Return result
        End Function

        ''' <summary>
        ''' Clears the primitive mesh cache to free memory if needed.
        ''' </summary>
        Public Sub ClearPrimitiveCache()
            ' The next GetCachedPrimitive or BuildGroupedByTexture call rebuilds the cache at unit
            ' size.
            _primitiveCache.Clear()
            _cacheInitialized = False
        End Sub

        ''' <summary>
        ''' Gets statistics about the mesh generator cache.
        ''' </summary>
        Public Function GetCacheStats() As String
            ' The report only covers the unit-size shared cache, not the per-build rotated shapes.
            If Not _cacheInitialized Then
                Return "Primitive cache not initialized"
            End If

            Dim totalVertices As Integer = 0
            Dim totalIndices As Integer = 0
            ' Totals are summed across all cached primitive types.
            For Each kvp In _primitiveCache
                totalVertices += kvp.Value.Item1.Count
                totalIndices += kvp.Value.Item2.Count
            Next

            Return $"Primitive cache: {_primitiveCache.Count} types, {totalVertices} total vertices, {totalIndices} total indices"
        End Function
    End Module
End Namespace
