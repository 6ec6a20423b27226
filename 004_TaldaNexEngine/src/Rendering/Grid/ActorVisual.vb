Imports System.Numerics
Imports TaldaNex.Engine.Assets

Namespace Rendering.Grid

''' <summary>
''' Render representation of a grid actor, drawn as a billboard, a cuboid
''' or a baked model.
''' </summary>
Public Class ActorVisual
    ''' <summary>
    ''' Material the actor's geometry is batched with.
    ''' </summary>
    Public Property Material As Core.Components.MaterialComponent

    ''' <summary>Identifier of the entity this visual represents.</summary>
    Public Property EntityId As UInteger
    ''' <summary>Sprite billboard center X coordinate in world units.</summary>
    Public Property X As Single
    ''' <summary>Sprite billboard center horizontal Y coordinate in world units.</summary>
    Public Property Y As Single

    ''' <summary>World-axis height of the actor's bottom edge.</summary>
    Public Property Feet As Single
    ''' <summary>Sprite billboard width in world units.</summary>
    Public Property Width As Single
    ''' <summary>Sprite billboard vertical extent in world units.</summary>
    Public Property Height As Single
    ''' <summary>
    ''' World-axis depth of a primitive cuboid. Values less than or
    ''' equal to zero leave billboard rendering unchanged.
    ''' </summary>
    Public Property Depth As Single
    ''' <summary>Optional relative path to the alpha-cutout sprite texture.</summary>
    Public Property TexturePath As String
    ''' <summary>Atlas-sheet left texture coordinate.</summary>
    Public Property U0 As Single
    ''' <summary>Atlas-sheet top texture coordinate.</summary>
    Public Property V0 As Single
    ''' <summary>Atlas-sheet right texture coordinate.</summary>
    Public Property U1 As Single = 1
    ''' <summary>Atlas-sheet bottom texture coordinate.</summary>
    Public Property V1 As Single = 1
    ''' <summary>
    ''' When non-Nothing, replaces the billboard quad with textured and
    ''' vertex-colored geometry baked from the source model.
    ''' </summary>
    Public Property Model As ModelPart

    ''' <summary>
    ''' Linear model-to-world transform used by mesh actors.
    ''' </summary>
    Public Property ModelTransform As Matrix4x4
End Class

''' <summary>
''' Converts submitted grid actors into textured batches. Actors sharing the
''' same texture and material are merged into one batch.
''' </summary>
Public Module ActorMeshBuilder
    ''' <summary>
    ''' Builds per-texture and per-material geometry batches from billboards,
    ''' primitive cuboids, or baked models.
    ''' </summary>
    Public Function Build(actors As IEnumerable(Of ActorVisual), mapWidth As Integer,
                          mapHeight As Integer) As List(Of TexturedGridBatch)
        Dim result As New List(Of TexturedGridBatch)()
        ' Each distinct pair of texture path and material becomes one batch, so actors sharing
        ' both end up in one draw. GroupBy never yields an empty bucket.
        Dim grouped = actors.GroupBy(Function(actor) (actor.TexturePath, actor.Material))

        For Each bucket In grouped
            Dim batchVertices As New List(Of Single)()
            Dim batchIndices As New List(Of UInteger)()

            For Each actor In bucket
                If actor.Model IsNot Nothing Then
                    AppendModel(batchVertices, batchIndices, actor, mapWidth, mapHeight)
                    Continue For
                End If

                If actor.Depth > 0 Then
                    AppendCuboid(batchVertices, batchIndices, actor, mapWidth, mapHeight)
                    Continue For
                End If

                ' Every vertex is 15 floats, so the float count divided by 15 is the index of the
                ' first vertex this actor adds.
                Dim baseIndex = CUInt(batchVertices.Count \ 15)
                ' Corners run bottom-left, top-left, top-right, bottom-right. V is 1 on the bottom
                ' edge, so the top of the atlas region lands on the top of the billboard.
                Dim corners = New (X As Single, Y As Single, U As Single, V As Single)(3) {
                    (-0.5F, -0.5F, 0.0F, 1.0F),
                    (-0.5F, 0.5F, 0.0F, 0.0F),
                    (0.5F, 0.5F, 1.0F, 0.0F),
                    (0.5F, -0.5F, 1.0F, 1.0F)}

                For Each corner In corners
                    ' All four vertices share the actor's center and carry their corner in the
                    ' offset slots, scaled by Width and Height. Subtracting half the map centers
                    ' the grid on the origin: mapWidth 64 and X 10 give -22. The center sits half
                    ' a Height above Feet: Feet 0 and Height 2 give 1. With the default U0 = V0 =
                    ' 0 and U1 = V1 = 1 the whole texture is used. Color is white and the normal
                    ' is zero.
                    batchVertices.AddRange({
                        actor.X - mapWidth * 0.5F, actor.Feet + actor.Height * 0.5F,
                        actor.Y - mapHeight * 0.5F,
                        corner.X * actor.Width, corner.Y * actor.Height, 0.0F,
                        actor.U0 + corner.U * (actor.U1 - actor.U0),
                        actor.V0 + corner.V * (actor.V1 - actor.V0),
                        1.0F, 1.0F, 1.0F, 1.0F, 0.0F, 0.0F, 0.0F})
                Next

                ' Two triangles, 0-1-2 and 0-2-3, wound the same way as the cuboid faces.
                batchIndices.AddRange({baseIndex, baseIndex + 1UI, baseIndex + 2UI,
                                       baseIndex, baseIndex + 2UI, baseIndex + 3UI})
            Next

            ' Floats and UInteger indices are both 4 bytes. If every actor in a bucket is a
            ' skipped model, the arrays have zero length and IndexCount is 0.
            Dim vertexBytes = New Byte(batchVertices.Count * 4 - 1) {}
            Dim indexBytes = New Byte(batchIndices.Count * 4 - 1) {}
            Buffer.BlockCopy(batchVertices.ToArray(), 0, vertexBytes, 0, vertexBytes.Length)
            Buffer.BlockCopy(batchIndices.ToArray(), 0, indexBytes, 0, indexBytes.Length)

            ' When the material names its own texture, no bytes are attached. Otherwise only the
            ' first actor of the bucket is consulted, and if it has no Model, TextureBytes is
            ' Nothing. Stride is 15 floats, or 60 bytes.
            result.Add(New TexturedGridBatch() With {
                .TexturePath = bucket.Key.Item1,
                .Material = bucket.Key.Item2,
                .TextureBytes = If(bucket.Key.Item2 IsNot Nothing AndAlso
                                   bucket.Key.Item2.TexturePath <> "",
                                   Nothing,
                                   bucket.First().Model?.TextureBytes),
                .Mesh = New GridMesh() With {
                    .VertexBytes = vertexBytes,
                    .IndexBytes = indexBytes,
                    .Stride = 15 * 4,
                    .IndexFormat = Vortice.DXGI.Format.R32_UInt,
                    .IndexCount = batchIndices.Count}})
        Next

        Return result
    End Function

    ''' <summary>
    ''' Appends a tile-relative axis-aligned cuboid with fixed orthogonal face
    ''' normals and a per-face baked shade value.
    ''' </summary>
    Private Sub AppendCuboid(vertices As List(Of Single), indices As List(Of UInteger),
                             actor As ActorVisual, mapWidth As Integer, mapHeight As Integer)
        Dim centerX = actor.X - mapWidth * 0.5F
        Dim centerZ = actor.Y - mapHeight * 0.5F
        Dim halfX = actor.Width * 0.5F
        Dim halfZ = actor.Depth * 0.5F
        Dim bottom = actor.Feet
        Dim top = actor.Feet + actor.Height
        ' Corners 0-3 lie on the -Z side and 4-7 on the +Z side. Each set runs bottom-left,
        ' bottom-right, top-right, top-left as seen from -Z.
        Dim corners = {
            New Vector3(centerX - halfX, bottom, centerZ - halfZ),
            New Vector3(centerX + halfX, bottom, centerZ - halfZ),
            New Vector3(centerX + halfX, top, centerZ - halfZ),
            New Vector3(centerX - halfX, top, centerZ - halfZ),
            New Vector3(centerX - halfX, bottom, centerZ + halfZ),
            New Vector3(centerX + halfX, bottom, centerZ + halfZ),
            New Vector3(centerX + halfX, top, centerZ + halfZ),
            New Vector3(centerX - halfX, top, centerZ + halfZ)}
        ' Each face lists its corners so that the cross product of its first two edges points out
        ' of the box. The faces are back, front, -X, +X, top and bottom.
        Dim faces = New Integer()() {
            New Integer() {0, 3, 2, 1}, New Integer() {5, 6, 7, 4}, New Integer() {4, 7, 3, 0},
            New Integer() {1, 2, 6, 5}, New Integer() {3, 7, 6, 2}, New Integer() {4, 0, 1, 5}}

        For Each face In faces
            Dim normal = Vector3.Normalize(Vector3.Cross(
                corners(face(1)) - corners(face(0)), corners(face(2)) - corners(face(0))))
            Dim key = Vector3.Normalize(New Vector3(-0.45F, 0.85F, -0.3F))
            Dim fill = Vector3.Normalize(New Vector3(0.6F, 0.3F, 0.7F))
            ' Shade is a fixed ambient of 0.45, plus a key light worth up to 0.4 and a fill light
            ' worth up to 0.15, so it stays between 0.45 and 1.0. The top face gets about 0.45 +
            ' 0.4*0.84 + 0.15*0.31, roughly 0.83.
            Dim shade = 0.45F + 0.4F * MathF.Max(0.0F, Vector3.Dot(normal, key)) +
                0.15F * MathF.Max(0.0F, Vector3.Dot(normal, fill))
            Dim baseIndex = CUInt(vertices.Count \ 15)

            For cornerIndex = 0 To 3
                Dim corner = corners(face(cornerIndex))
                ' The position is already final, so the offset slots carry shade, 0 and -1 instead
                ' of a corner. The bottom, top, top, bottom corner order matches the billboard UV
                ' pattern, which keeps the atlas region upright on the side faces.
                vertices.AddRange({corner.X, corner.Y, corner.Z, shade, 0.0F, -1.0F,
                                   actor.U0 + If(cornerIndex >= 2, actor.U1 - actor.U0, 0.0F),
                                   actor.V0 + If(cornerIndex = 0 OrElse cornerIndex = 3, actor.V1 - actor.V0, 0.0F),
                                   1.0F, 1.0F, 1.0F, 1.0F,
                                   normal.X, normal.Y, normal.Z})
            Next

            ' Six faces of four vertices each give 24 vertices and 36 indices per cuboid.
            indices.AddRange({baseIndex, baseIndex + 1UI, baseIndex + 2UI, baseIndex, baseIndex + 2UI, baseIndex + 3UI})
        Next
    End Sub

    ''' <summary>
    ''' Appends a cutout model into the batch. Positions are baked through the
    ''' actor's model matrix; normals use its transpose inverse so they remain
    ''' correct after rotation or non-uniform scale. Nothing is appended when
    ''' the matrix has no inverse.
    ''' </summary>
    Private Sub AppendModel(vertices As List(Of Single), indices As List(Of UInteger),
                            actor As ActorVisual, mapWidth As Integer, mapHeight As Integer)
        ' This is taken before any vertex is added, so the model's zero-based indices are shifted
        ' past the vertices already in the batch.
        Dim baseVertex = CUInt(vertices.Count \ 15)
        Dim model = actor.Model
        Dim inverseTransform As Matrix4x4
        ' A singular transform appends neither vertices nor indices, so the batch stays
        ' consistent.
        If Not Matrix4x4.Invert(actor.ModelTransform, inverseTransform) Then
            Exit Sub
        End If
        ' The inverse transpose keeps normals perpendicular to their surfaces under non-uniform
        ' scale. TransformNormal ignores translation.
        Dim normalMatrix = Matrix4x4.Transpose(inverseTransform)

        ' Normals, Coordinates and Colors are read at the same index as Positions, so each must be
        ' at least as long.
        For vertexIndex = 0 To model.Positions.Length - 1
            Dim position = Vector3.Transform(model.Positions(vertexIndex), actor.ModelTransform)
            Dim normal = Vector3.TransformNormal(model.Normals(vertexIndex), normalMatrix)
            ' Near-zero normals are left as they are, because normalizing them would give NaN.
            ' Their dot products come out near zero, and the shade falls to about 0.45.
            If normal.LengthSquared() > 0.000001F Then normal = Vector3.Normalize(normal)
            Dim key = Vector3.Normalize(New Vector3(-0.45F, 0.85F, -0.3F))
            Dim fill = Vector3.Normalize(New Vector3(0.6F, 0.3F, 0.7F))
            Dim shade = 0.45F + 0.4F * MathF.Max(0.0F, Vector3.Dot(normal, key)) +
                0.15F * MathF.Max(0.0F, Vector3.Dot(normal, fill))
            Dim coordinate = model.Coordinates(vertexIndex)
            Dim color = model.Colors(vertexIndex)
            ' The transform yields tile coordinates. Only X and Z are shifted by half the map, and
            ' Y stays as height. Vertex color comes from the model rather than white.
            vertices.AddRange({position.X - mapWidth * 0.5F, position.Y, position.Z - mapHeight * 0.5F,
                               shade, 0.0F, -1.0F, coordinate.X, coordinate.Y,
                               color.X, color.Y, color.Z, color.W,
                               normal.X, normal.Y, normal.Z})
        Next

        ' Each relative index must be below the model's vertex count to stay within this model's
        ' own vertices.
        For Each relativeIndex In model.Indices
            indices.Add(baseVertex + relativeIndex)
        Next
    End Sub
End Module

End Namespace
