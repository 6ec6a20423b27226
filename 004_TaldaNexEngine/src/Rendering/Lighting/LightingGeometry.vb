' Builds a static triangle set for light tracing from the grid map's texture batches and from the
' meshes of scene actors that do not move, then answers nearest-hit ray queries against it. The
' constructor reads each batch's raw vertex and index bytes, gives each texture path one mean
' linear colour and, when textured, one downsampled image. It splits billboard triangles off into
' sprite sources and builds a bounding volume hierarchy over the rest. Trace returns only the flat
' static albedo. TraceSurface also tests the sprites and samples texture images, so FaceSprites
' must be called for the current viewpoint before it; until then no sprite can be hit.
Imports System.Numerics
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Rendering.Grid
Imports StbImageSharp
Imports System.IO

Namespace Rendering.Lighting

    ''' <summary>
    ''' Static world geometry as triangles for lighting: the grid batches plus
    ''' the meshes of inanimate entities, with camera-facing sprites kept
    ''' apart and faced per view. Traced by a median-split BVH that is built
    ''' once, in the constructor.
    ''' </summary>
    Friend Class LightingGeometry

        ''' <summary>A BVH node over triangles[start..start+count).</summary>
        Private Class Node
            ''' <summary>
            ''' Axis-aligned bounds that enclose every vertex of the node's triangles; TraceNode
            ''' rejects the whole subtree when the ray misses this box.
            ''' </summary>
            Public Low As Vector3
            Public High As Vector3
            ''' <summary>
            ''' Start and Count select a contiguous run of the reordered _triangles array; Count is
            ''' set to zero on interior nodes, and TraceNode reads zero as "descend into Left and
            ''' Right".
            ''' </summary>
            Public Start As Integer
            Public Count As Integer
            ''' <summary>
            ''' Indices into _nodes, valid only when Count is zero.
            ''' </summary>
            Public Left As Integer
            Public Right As Integer
        End Class

        ''' <summary>
        ''' Filled only by the constructor, and only when textured; FaceSprites turns these into
        ''' _sprites for each view.
        ''' </summary>
        Private ReadOnly _spriteSources As New List(Of SpriteSource)()
        ''' <summary>
        ''' Starts empty and is replaced as a whole by each FaceSprites call, so TraceSurface sees
        ''' the sprites of the last viewpoint given.
        ''' </summary>
        Private _sprites As Triangle() = Array.Empty(Of Triangle)()
        ''' <summary>
        ''' Decoded texture images, addressed by Triangle.Image; one slot per texture path that
        ''' loaded successfully.
        ''' </summary>
        Private ReadOnly _images As New List(Of SurfaceImage)()
        ''' <summary>
        ''' Reordered in place by Build, so node ranges, not constructor order, decide where a
        ''' triangle sits.
        ''' </summary>
        Private ReadOnly _triangles As Triangle()
        ''' <summary>
        ''' Root at index 0, because Build adds each node before recursing into its children.
        ''' </summary>
        Private ReadOnly _nodes As New List(Of Node)()

        ''' <param name="textured">load each surface's texture image for
        ''' sampled albedo and keep billboard sprites; otherwise surfaces use
        ''' their mean texture colour only</param>
        Public Sub New(map As GridMap, world As World,
                       vfs As IVirtualFileSystem,
                       Optional textured As Boolean = False)
            ' Collects the non-billboard triangles; becomes _triangles once every batch has been
            ' read.
            Dim triangleList As New List(Of Triangle)()
            Dim batches = GridMeshGenerator.BuildGroupedByTexture(
                map, 1.0F, 1.0F, WorldMaterialAssets.LoadMap(vfs, map), True)
            ' Entities that move (enemies, animated entities, doors, platforms
            ' and dynamic bodies) are left out of the static geometry.
            Dim hiddenEntities As New HashSet(Of UInteger)()
            ' Only entities with a TransformComponent are checked, so an entity without one is
            ' never added to the hidden set.
            For Each entry In world.Query(Of TransformComponent)()
                Dim body As RigidBodyComponent = Nothing
                ' AndAlso binds tighter than OrElse, so the rigid-body test is one term: the
                ' entity has a RigidBodyComponent and its motion is Pushable.
                If world.HasComponent(Of EnemyComponent)(entry.Item1) OrElse
                        world.HasComponent(Of AnimationComponent)(entry.Item1) OrElse
                        world.HasComponent(Of DoorComponent)(entry.Item1) OrElse
                        world.HasComponent(Of MovingPlatformComponent)(entry.Item1) OrElse
                        world.TryGetComponent(Of RigidBodyComponent)(entry.Item1, body) AndAlso
                        body.Motion = BodyMotion.Pushable Then
                    hiddenEntities.Add(entry.Item1.Id)
                End If
            Next
            ' The hidden set filters actors by EntityId before their meshes are built, so those
            ' entities contribute no triangles at all.
            Dim visuals As New EntityVisualResources(vfs, world)
            batches.AddRange(ActorMeshBuilder.Build(
                SceneActorVisuals.Build(world, 0UI, visuals).Where(
                    Function(actor) Not hiddenEntities.Contains(actor.EntityId)).ToArray(),
                map.Width, map.Height))
            ' Caches each texture path's mean colour so a texture shared by many batches is
            ' decoded only once for it; the key compare ignores case.
            Dim flatColor As New Dictionary(Of String, Vector3)(StringComparer.OrdinalIgnoreCase)
            ' Path to image slot, including -1 for a texture that failed to load, so a failed
            ' decode is not retried.
            Dim imageIndex As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For Each batch In batches
                Dim baseColor = Vector3.One
                Dim path = If(batch.TexturePath, "")
                Dim imageSlot = -1
                ' A cache hit skips loading. On a miss TryGetValue writes 0 into imageSlot, which
                ' LoadImage then overwrites. Without textured, imageSlot stays -1 and no images
                ' are kept.
                If textured AndAlso path <> "" AndAlso
                        Not imageIndex.TryGetValue(path, imageSlot) Then
                    imageSlot = LoadImage(batch.TextureBytes, path, vfs)
                    imageIndex(path) = imageSlot
                End If
                ' an unlit surface shows its full albedo in every lit view
                Dim unlit = batch.Material IsNot Nothing AndAlso
                            batch.Material.Shading = MaterialShading.Unlit
                ' A batch with no texture path keeps white as its base colour. On a cache miss
                ' TryGetValue resets baseColor, and both branches below then assign it.
                If path <> "" AndAlso Not flatColor.TryGetValue(path, baseColor) Then
                    Try
                        ' Embedded texture bytes take priority over reading the path from the
                        ' virtual file system.
                        Using stream = If(batch.TextureBytes Is Nothing,
                                vfs.OpenRead(path),
                                New MemoryStream(batch.TextureBytes, False))
                            Dim image = ImageResult.FromStream(
                                stream, ColorComponents.RedGreenBlueAlpha)
                            ' the mean texture colour as linear RGB: a downsampled
                            ' texel average, modulated below by the surface
                            ' material's tint
                            Dim [step] = Math.Max(1, image.Width * image.Height \ 1024)
                            Dim colorSum = Vector3.Zero
                            Dim texels = 0
                            ' The data is four bytes per texel because RGBA was requested, so
                            ' texel times 4 is the red byte's offset; raising to the power 2.2
                            ' approximates the sRGB-to-linear conversion.
                            For texel = 0 To image.Width * image.Height - 1 Step [step]
                                colorSum += New Vector3(
                                    MathF.Pow(image.Data(texel * 4) / 255.0F, 2.2F),
                                    MathF.Pow(image.Data(texel * 4 + 1) / 255.0F, 2.2F),
                                    MathF.Pow(image.Data(texel * 4 + 2) / 255.0F, 2.2F))
                                texels += 1
                            Next
                            ' For example, two samples of linear (1,0,0) and (0,0,1) average to
                            ' (0.5,0,0.5).
                            baseColor = colorSum / texels
                            flatColor(path) = baseColor
                        End Using
                    Catch ex As Exception When TypeOf ex Is IOException OrElse
                                               TypeOf ex Is InvalidOperationException OrElse
                                               TypeOf ex Is ArgumentException
                        ' An unreadable texture keeps the white base colour, cached so it is
                        ' tried only once.
                        baseColor = Vector3.One
                        flatColor(path) = baseColor
                    End Try
                End If
                ' The material's RGB tint multiplies the mean colour and is also kept as Tint, so
                ' that sampled texels are tinted in the same way.
                Dim materialTint = If(batch.Material Is Nothing, Vector3.One,
                    New Vector3(batch.Material.Red, batch.Material.Green, batch.Material.Blue))
                baseColor *= materialTint
                ' Each pass reads one triangle. The index buffer holds 32-bit indices, so index i
                ' sits at byte i times 4.
                For index = 0 To batch.Mesh.IndexCount - 1 Step 3
                    ' Each vertex index is turned into a byte offset into VertexBytes by
                    ' multiplying by the stride. Index 5 with a 60-byte stride starts at byte 300.
                    Dim rows = {CInt(BitConverter.ToUInt32(batch.Mesh.IndexBytes, index * 4)) * batch.Mesh.Stride,
                                CInt(BitConverter.ToUInt32(batch.Mesh.IndexBytes, (index + 1) * 4)) * batch.Mesh.Stride,
                                CInt(BitConverter.ToUInt32(batch.Mesh.IndexBytes, (index + 2) * 4)) * batch.Mesh.Stride}
                    ' billboard vertices (60-byte stride, non-negative value at
                    ' offset 20) become sprites, faced toward each view by
                    ' FaceSprites(); they are kept only when textured
                    If batch.Mesh.Stride = 60 AndAlso
                            BitConverter.ToSingle(batch.Mesh.VertexBytes, rows(0) + 20) >= 0 Then
                        ' Without textured, billboard triangles are dropped entirely rather than
                        ' added as static triangles.
                        If textured Then
                            ' Reads a corner's pivot from bytes 0 to 11, its across and up offsets
                            ' from bytes 12 to 19, and its texture coordinate from bytes 24 to 31.
                            Dim sprite = Function(offset As Integer) New SpriteCorner With {
                                        .Position = Position(batch.Mesh.VertexBytes, offset),
                                        .Offset = New Vector2(
                                            BitConverter.ToSingle(batch.Mesh.VertexBytes, offset + 12),
                                            BitConverter.ToSingle(batch.Mesh.VertexBytes, offset + 16)),
                                        .Uv = New Vector2(
                                            BitConverter.ToSingle(batch.Mesh.VertexBytes, offset + 24),
                                            BitConverter.ToSingle(batch.Mesh.VertexBytes, offset + 28))}
                            ' a sprite's tint is the material tint times its
                            ' vertex colour
                            Dim emitted = materialTint *
                                          Position(batch.Mesh.VertexBytes, rows(0) + 32)
                            ' The template keeps the colour fields; FaceSprites fills in the
                            ' corner positions, the normal and the UVs for each view.
                            _spriteSources.Add(New SpriteSource With {
                                .A = sprite(rows(0)),
                                .B = sprite(rows(1)),
                                .C = sprite(rows(2)),
                                .Template = New Triangle With {
                                    .Albedo = baseColor *
                                              Position(batch.Mesh.VertexBytes, rows(0) + 32),
                                    .Unlit = unlit,
                                    .Image = imageSlot,
                                    .Tint = emitted}})
                        End If
                    Else
                        ' Position reads three consecutive single-precision floats, so a, b and c
                        ' are the first 12 bytes of each vertex.
                        Dim a = Position(batch.Mesh.VertexBytes, rows(0))
                        Dim b = Position(batch.Mesh.VertexBytes, rows(1))
                        Dim c = Position(batch.Mesh.VertexBytes, rows(2))
                        ' The cross product gives both the face normal and twice the triangle's
                        ' area.
                        Dim normal = Vector3.Cross(b - a, c - a)
                        ' Zero-area triangles, such as ones with collinear corners, are skipped;
                        ' Vector3.Normalize of a zero vector would produce NaN components.
                        If normal.LengthSquared() < 1.0E-7F Then
                            Continue For
                        End If
                        ' 60-byte vertices carry a colour at offset 32
                        Dim uvTint = Vector3.One
                        ' Only the first vertex's colour is used for the whole triangle.
                        If batch.Mesh.Stride = 60 Then
                            uvTint = Position(batch.Mesh.VertexBytes, rows(0) + 32)
                        End If
                        ' Texture coordinates are read at bytes 24 to 31 of a vertex whatever the
                        ' stride.
                        Dim uv = Function(offset As Integer) New Vector2(
                                    BitConverter.ToSingle(batch.Mesh.VertexBytes, offset + 24),
                                    BitConverter.ToSingle(batch.Mesh.VertexBytes, offset + 28))
                        ' Albedo is the flat colour, used by Trace and by any untextured hit;
                        ' TraceSurface replaces it with image texel times Tint when Image is 0 or
                        ' more.
                        triangleList.Add(New Triangle With {
                            .A = a, .B = b, .C = c,
                            .Normal = Vector3.Normalize(normal),
                            .Albedo = baseColor * uvTint,
                            .UvA = uv(rows(0)), .UvB = uv(rows(1)), .UvC = uv(rows(2)),
                            .Image = imageSlot,
                            .Tint = materialTint * uvTint,
                            .Unlit = unlit})
                    End If
                Next
            Next
            ' The list order is only provisional; Build then sorts this array.
            _triangles = triangleList.ToArray()
            ' With no triangles no node is built, and both trace methods test _nodes.Count before
            ' reaching the root.
            If _triangles.Length > 0 Then
                Build(0, _triangles.Length)
            End If
        End Sub

        ''' <summary>A surface's downsampled linear colour and alpha planes;
        ''' alpha cuts out sprite texels.</summary>
        Private Structure SurfaceImage
            ''' <summary>
            ''' Width and Height are the downsampled size, not the source size.
            ''' </summary>
            Public Width As Integer
            Public Height As Integer
            ''' <summary>
            ''' Pixels holds linear RGB and Alpha holds opacity from 0 to 1, both row-major with
            ''' Width entries per row.
            ''' </summary>
            Public Pixels As Vector3()
            Public Alpha As Single()
        End Structure

        ''' <summary>Decodes a texture into a new image slot and returns its
        ''' index; -1 when it cannot be read or decoded.</summary>
        Private Function LoadImage(bytes As Byte(), path As String, vfs As IVirtualFileSystem) As Integer
            ' Only IO, invalid-operation and argument exceptions are turned into -1; any other
            ' exception escapes to the constructor.
            Try
                Using stream = If(bytes Is Nothing,
                        vfs.OpenRead(path),
                        New MemoryStream(bytes, False))
                    Dim image = ImageResult.FromStream(
                        stream, ColorComponents.RedGreenBlueAlpha)
                    ' The step keeps the longer side at about 256 texels or fewer. A 1024 by 512
                    ' texture has a step of 4 and becomes 256 by 128; a 300 by 10 texture has a
                    ' step of 2 and becomes 150 by 5.
                    Dim [step] = Math.Max(1, CInt(Math.Ceiling(
                        Math.Max(image.Width, image.Height) / 256.0)))
                    Dim width = Math.Max(1, image.Width \ [step])
                    Dim height = Math.Max(1, image.Height \ [step])
                    Dim pixels(width * height - 1) As Vector3
                    Dim alpha(width * height - 1) As Single
                    For y = 0 To height - 1
                        For x = 0 To width - 1
                            ' Nearest subsampling: each output texel copies the source texel at
                            ' the top-left of its step-by-step block, with no averaging.
                            Dim texel = (y * [step] * image.Width + x * [step]) * 4
                            pixels(y * width + x) = New Vector3(
                                MathF.Pow(image.Data(texel) / 255.0F, 2.2F),
                                MathF.Pow(image.Data(texel + 1) / 255.0F, 2.2F),
                                MathF.Pow(image.Data(texel + 2) / 255.0F, 2.2F))
                            alpha(y * width + x) = image.Data(texel + 3) / 255.0F
                        Next
                    Next
                    _images.Add(New SurfaceImage With {
                        .Width = width, .Height = height,
                        .Pixels = pixels, .Alpha = alpha})
                    ' The new slot is the last list entry, so slot numbers follow the order in
                    ' which textures were first loaded.
                    Return _images.Count - 1
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse
                                       TypeOf ex Is InvalidOperationException OrElse
                                       TypeOf ex Is ArgumentException
                Return -1
            End Try
        End Function

        ''' <summary>The nearest surface a ray hits, faced sprites included:
        ''' its distance, normal, albedo (the sampled texel times the tint when
        ''' the surface has an image) and whether it is unlit. Sprite texels
        ''' with alpha below one half let the ray pass.</summary>
        Public Function TraceSurface(origin As Vector3, direction As Vector3,
                                     ByRef distance As Single, ByRef normal As Vector3,
                                     ByRef albedo As Vector3, ByRef unlit As Boolean) As Boolean
            ' On entry distance is the farthest hit accepted; on a hit it is lowered to the hit
            ' distance.
            If distance <= 0 Then
                Return False
            End If
            Dim index = -1
            Dim hitU = 0.0F, hitV = 0.0F
            ' The hierarchy is traced first, and its hit distance then limits the sprite tests
            ' below, so only a nearer sprite can take over.
            Dim hit = _nodes.Count > 0 AndAlso
                      TraceNode(0, origin, direction, distance, normal, albedo,
                                index, hitU, hitV)
            ' If() evaluates only the chosen branch, so the -1 index is never used when nothing
            ' was hit.
            Dim triangle = If(hit, _triangles(index), Nothing)
            ' Sprites are tested one by one against the shrinking distance, so the nearest opaque
            ' sprite wins.
            For Each sprite In _sprites
                Dim t = 0.0F, u = 0.0F, v = 0.0F
                If Intersect(sprite, origin, direction, distance, t, u, v) Then
                    ' A sprite with no image has no alpha plane and always blocks the ray.
                    If sprite.Image >= 0 Then
                        Dim image = _images(sprite.Image)
                        ' The hit's u and v are the weights of corners B and C, so the corner UVs
                        ' are blended by barycentric weight.
                        Dim sample = sprite.UvA * (1 - u - v) +
                                     sprite.UvB * u + sprite.UvC * v
                        ' A cut-out texel skips only this sprite; the remaining sprites are still
                        ' tested.
                        If image.Alpha(TexelIndex(image, sample)) < 0.5F Then
                            Continue For
                        End If
                    End If
                    distance = t
                    triangle = sprite
                    hitU = u
                    hitV = v
                    hit = True
                    ' The normal is flipped to face the incoming ray, so it points back toward the
                    ' origin whichever side was hit.
                    normal = If(Vector3.Dot(sprite.Normal, direction) > 0, -sprite.Normal, sprite.Normal)
                    albedo = sprite.Albedo
                End If
            Next
            ' unlit is written only on a hit; on a miss the caller's value is left as it was.
            If Not hit Then
                Return False
            End If
            unlit = triangle.Unlit
            ' For a textured hit the flat albedo set above is replaced by the nearest texel times
            ' the surface tint.
            If triangle.Image >= 0 Then
                Dim image = _images(triangle.Image)
                ' interpolate the texture coordinate and take the nearest texel
                Dim sample = triangle.UvA * (1 - hitU - hitV) +
                             triangle.UvB * hitU + triangle.UvC * hitV
                albedo = image.Pixels(TexelIndex(image, sample)) * triangle.Tint
            End If
            Return True
        End Function

        ''' <summary>The nearest texel of a surface image for a wrapped texture
        ''' coordinate; row-major.</summary>
        Private Shared Function TexelIndex(image As SurfaceImage, uv As Vector2) As Integer
            ' Only the fractional part of the coordinate is used, so texture coordinates repeat.
            ' With width 256, u = 1.25 gives texel 64 and u = -0.25 gives 0.75, which is texel
            ' 192; Mod folds a rounding result equal to the width back to 0.
            Dim nearU = CInt(Math.Floor((uv.X - Math.Floor(uv.X)) * image.Width)) Mod image.Width
            Dim nearV = CInt(Math.Floor((uv.Y - Math.Floor(uv.Y)) * image.Height)) Mod image.Height
            Return nearV * image.Width + nearU
        End Function

        ''' <summary>Möller–Trumbore intersection; a hit counts only between
        ''' 0.001 and limit.</summary>
        Private Shared Function Intersect(triangle As Triangle,
                                          origin As Vector3, direction As Vector3, limit As Single,
                                          ByRef t As Single, ByRef u As Single, ByRef v As Single) As Boolean
            Dim edgeAB = triangle.B - triangle.A
            Dim edgeAC = triangle.C - triangle.A
            ' Möller–Trumbore solves for the barycentric u and v and the ray distance t without
            ' first building the triangle's plane.
            Dim pVector = Vector3.Cross(direction, edgeAC)
            Dim determinant = Vector3.Dot(edgeAB, pVector)
            ' A near-zero determinant means the ray runs parallel to the triangle's plane. Since
            ' its absolute value is taken, both faces can be hit.
            If Math.Abs(determinant) < 1.0E-7F Then
                Return False
            End If
            Dim toCorner = origin - triangle.A
            u = Vector3.Dot(toCorner, pVector) / determinant
            ' Each rejection returns early, so t is computed only for rays that cross the
            ' triangle's interior.
            If u < 0 OrElse u > 1 Then Return False
            Dim qVector = Vector3.Cross(toCorner, edgeAB)
            v = Vector3.Dot(direction, qVector) / determinant
            If v < 0 OrElse u + v > 1 Then Return False
            t = Vector3.Dot(edgeAC, qVector) / determinant
            ' t is a distance along direction, so it is in world units only when direction has
            ' unit length.
            Return t > 0.001F AndAlso t < limit
        End Function

        ''' <summary>Rebuild every camera-facing sprite triangle for the current
        ''' view, rotated about world-y to face the viewer, like the rasterised
        ''' billboards. Called for each view before TraceSurface: the static
        ''' triangles are untouched, only sprites turn with the viewer.</summary>
        Public Sub FaceSprites(viewpoint As Vector3)
            ' Sized for the worst case; degenerate faced triangles are dropped, so the result can
            ' be shorter.
            Dim faced As New List(Of Triangle)(_spriteSources.Count)
            Dim face = Function(corner As SpriteCorner) As Vector3
                           ' Only the X and Z of this vector are used below, so the height of the
                           ' viewer has no effect on how the corner turns.
                           Dim flat = viewpoint - corner.Position
                           ' (z, 0, -x) is perpendicular to the horizontal direction toward the
                           ' viewer. With the viewer along +Z from the pivot, flat is (0, h, 5),
                           ' across is (5,0,0), and it normalizes to (1,0,0).
                           Dim across = New Vector3(flat.Z, 0, -flat.X)
                           ' A viewer straight above or below the pivot has no horizontal
                           ' direction, so UnitX is used instead of normalizing a zero vector.
                           across = If(across.LengthSquared() < 1.0E-6F, Vector3.UnitX, Vector3.Normalize(across))
                           ' The across offset follows the turned axis, while the up offset always
                           ' runs along world Y.
                           Return corner.Position + across * corner.Offset.X +
                                  New Vector3(0, corner.Offset.Y, 0)
                       End Function
            For Each source In _spriteSources
                ' Triangle is a structure, so this is a copy, and each view starts again from the
                ' unchanged template.
                Dim triangle = source.Template
                triangle.A = face(source.A)
                triangle.B = face(source.B)
                triangle.C = face(source.C)
                Dim normal = Vector3.Cross(triangle.B - triangle.A, triangle.C - triangle.A)
                ' A corner set that collapses into a line from this viewpoint is left out for this
                ' view only.
                If normal.LengthSquared() < 1.0E-7F Then
                    Continue For
                End If
                triangle.Normal = Vector3.Normalize(normal)
                triangle.UvA = source.A.Uv
                triangle.UvB = source.B.Uv
                triangle.UvC = source.C.Uv
                faced.Add(triangle)
            Next
            _sprites = faced.ToArray()
        End Sub

        ''' <summary>
        ''' Reads three consecutive 4-byte floats at offset; it is also used for the vertex colour
        ''' at offset 32.
        ''' </summary>
        Private Shared Function Position(bytes As Byte(), offset As Integer) As Vector3
            Return New Vector3(
                BitConverter.ToSingle(bytes, offset),
                BitConverter.ToSingle(bytes, offset + 4),
                BitConverter.ToSingle(bytes, offset + 8))
        End Function

        ''' <summary>
        ''' Returns the new node's index so that the parent can store it in Left or Right.
        ''' </summary>
        Private Function Build(start As Integer, count As Integer) As Integer
            ' Infinite starting bounds make the first Min and Max take the first triangle's
            ' values.
            Dim node As New Node() With {.Low = New Vector3(Single.PositiveInfinity), .High = New Vector3(Single.NegativeInfinity), .Start = start, .Count = count}
            Dim index = _nodes.Count
            ' Node is a class, so updating node after Add also updates the stored entry.
            _nodes.Add(node)
            For tri As Integer = start To start + count - 1
                Dim triangle = _triangles(tri)
                node.Low = Vector3.Min(node.Low, Vector3.Min(triangle.A, Vector3.Min(triangle.B, triangle.C)))
                node.High = Vector3.Max(node.High, Vector3.Max(triangle.A, Vector3.Max(triangle.B, triangle.C)))
            Next
            ' Ranges of 8 triangles or fewer stay leaves and are tested triangle by triangle in
            ' TraceNode.
            If count > 8 Then
                Dim extent = node.High - node.Low
                ' Splits along the axis with the widest bounds; ties go to X, then Y.
                Dim axis = If(extent.X >= extent.Y AndAlso extent.X >= extent.Z, 0,
                    If(extent.Y >= extent.Z, 1, 2))
                ' Sums of the corners order triangles the same way as their centroids, since
                ' dividing by 3 keeps the order. Sorting only this range keeps each child's
                ' triangles contiguous.
                Array.Sort(_triangles, start, count, Comparer(Of Triangle).Create(Function(a, b) Coordinate(a.A + a.B + a.C, axis).CompareTo(Coordinate(b.A + b.B + b.C, axis))))
                ' Median split by count: 9 triangles give a left child of 4 and a right child of
                ' 5. Since count is over 8 here, neither child is empty.
                node.Left = Build(start, count \ 2)
                node.Right = Build(start + count \ 2, count - count \ 2)
                ' Zero marks this node as interior; its triangles stay reachable through the
                ' children's ranges.
                node.Count = 0
            End If
            Return index
        End Function

        ''' <summary>
        ''' Maps axis 0, 1 and any other value to X, Y and Z, letting the slab test and the sort
        ''' loop over axes.
        ''' </summary>
        Private Shared Function Coordinate(value As Vector3, axis As Integer) As Single
            Select Case axis
                Case 1
                    Return value.Y
                Case 0
                    Return value.X
                Case Else
                    Return value.Z
            End Select
        End Function

        ''' <summary>Returns the nearest static surface: its distance, normal
        ''' and base colour.</summary>
        Public Function Trace(origin As Vector3, direction As Vector3,
                              ByRef distance As Single, ByRef normal As Vector3,
                              ByRef albedo As Vector3) As Boolean
            ' Returns the hierarchy's flat albedo only. Sprites, texture sampling and the unlit
            ' flag are used only by TraceSurface.
            If _nodes.Count = 0 OrElse distance <= 0 Then Return False
            Dim index = 0, nodeU = 0.0F, nodeV = 0.0F
            Return TraceNode(0, origin, direction, distance, normal, albedo, index, nodeU, nodeV)
        End Function

        Private Function TraceNode(index As Integer,
                                   origin As Vector3, direction As Vector3,
                                   ByRef distance As Single, ByRef normal As Vector3,
                                   ByRef albedo As Vector3,
                                   ByRef hitIndex As Integer, ByRef hitU As Single,
                                   ByRef hitV As Single) As Boolean
            Dim node = _nodes(index)
            ' enter starts at zero so boxes behind the origin are rejected; leave starts at the
            ' current nearest hit so boxes beyond it are pruned.
            Dim enter = 0.0F, leave = distance
            For axis As Integer = 0 To 2
                Dim d = Coordinate(direction, axis)
                Dim p = Coordinate(origin, axis)
                Dim low = Coordinate(node.Low, axis)
                Dim high = Coordinate(node.High, axis)
                ' A ray parallel to this axis can hit the box only if its origin already lies
                ' between the two slab planes.
                If Math.Abs(d) < 1.0E-7F Then
                    If p < low OrElse p > high Then Return False
                    Continue For
                End If
                ' When d is negative near is larger than far, so Min and Max pick the entry and
                ' exit times whatever the sign.
                Dim near = (low - p) / d
                Dim far = (high - p) / d
                enter = Math.Max(enter, Math.Min(near, far))
                leave = Math.Min(leave, Math.Max(near, far))
                If enter > leave Then Return False
            Next
            If node.Count = 0 Then
                ' Both children are always visited, with no front-to-back ordering. Since distance
                ' is ByRef, a hit in the left child shrinks the range for the right.
                Dim fromLeft = TraceNode(node.Left, origin, direction, distance, normal, albedo, hitIndex, hitU, hitV)
                ' The right call comes first in the OrElse so that it always runs; written the
                ' other way, a left hit would skip the right child and could miss a nearer
                ' triangle.
                Return TraceNode(node.Right, origin, direction, distance, normal, albedo, hitIndex, hitU, hitV) OrElse fromLeft
            End If
            Dim hit = False
            For tri As Integer = node.Start To node.Start + node.Count - 1
                Dim triangle = _triangles(tri)
                Dim edgeAB = triangle.B - triangle.A
                Dim edgeAC = triangle.C - triangle.A
                Dim pVector = Vector3.Cross(direction, edgeAC)
                Dim determinant = Vector3.Dot(edgeAB, pVector)
                ' Inlines the same Möller–Trumbore test as Intersect, but limits the hit against
                ' the running distance.
                If Math.Abs(determinant) < 1.0E-7F Then Continue For
                Dim toCorner = origin - triangle.A
                Dim u = Vector3.Dot(toCorner, pVector) / determinant
                If u < 0 OrElse u > 1 Then Continue For
                Dim qVector = Vector3.Cross(toCorner, edgeAB)
                Dim v = Vector3.Dot(direction, qVector) / determinant
                If v < 0 OrElse u + v > 1 Then Continue For
                Dim t = Vector3.Dot(edgeAC, qVector) / determinant
                ' The strict comparison keeps the first of two hits at equal distance, and the
                ' 0.001 floor stops a ray from hitting the surface it starts on.
                If t <= 0.001F OrElse t >= distance Then Continue For
                distance = t
                normal = If(Vector3.Dot(triangle.Normal, direction) > 0, -triangle.Normal, triangle.Normal)
                albedo = triangle.Albedo
                hit = True
                ' Records the triangle index and barycentric weights so TraceSurface can sample
                ' the texture afterwards.
                hitIndex = tri
                hitU = u
                hitV = v
            Next
            Return hit
        End Function

        Private Structure Triangle
            ''' <summary>
            ''' Normal has unit length and is flipped toward the ray at hit time; Albedo is the flat
            ''' colour already multiplied by tint and vertex colour.
            ''' </summary>
            Public A, B, C, Normal, Albedo As Vector3
            Public UvA, UvB, UvC As Vector2
            ''' <summary>per-surface texture image index, -1 for untextured</summary>
            Public Image As Integer
            ''' <summary>the surface's tint; multiplies sampled texture
            ''' colour</summary>
            Public Tint As Vector3
            ''' <summary>the surface material's unlit flag</summary>
            Public Unlit As Boolean
        End Structure

        ''' <summary>A billboard corner: its pivot position, its offset across
        ''' and up, and its texture coordinate.</summary>
        Private Structure SpriteCorner
            ''' <summary>
            ''' Position is the pivot; Offset.X is applied along the turned horizontal axis and
            ''' Offset.Y along world up.
            ''' </summary>
            Public Position As Vector3
            Public Offset As Vector2
            Public Uv As Vector2
        End Structure

        ''' <summary>A camera-facing sprite triangle's corners plus its per-view
        ''' template; FaceSprites() turns these into ordinary triangles for
        ''' each view.</summary>
        Private Structure SpriteSource
            ''' <summary>
            ''' Template holds only the colour, image and unlit fields; corner positions, normal and
            ''' UVs are set per view by FaceSprites.
            ''' </summary>
            Public A, B, C As SpriteCorner
            Public Template As Triangle
        End Structure

    End Class

End Namespace
