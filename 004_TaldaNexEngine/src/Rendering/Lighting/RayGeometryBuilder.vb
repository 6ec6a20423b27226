' Flattens textured grid batches into one triangle array for ray tracing, reading positions,
' normals, UVs and colours directly from each mesh's raw vertex and index bytes. worldGeometry
' selects between two vertex layouts: one with the normal at byte 12 and a white tint, and one
' with colour, the normal at byte 48 and optional camera-facing offsets. Material scale, offset,
' colour and shading values are applied per triangle, and the batch's texture indices are copied
' through.
Imports System.IO
Imports System.Numerics
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Rendering.Grid
Imports TaldaNex.RayTracing

Namespace Rendering.Lighting
Public Module RayGeometryBuilder

    Public Function Build(batches As IEnumerable(Of TexturedGridBatch), camera As Vector3, worldGeometry As Boolean) As RayGeometry
        Dim triangles As New List(Of RayTriangle)
        For Each batch In batches
            Dim mesh = batch.Mesh
            If mesh Is Nothing OrElse mesh.IndexCount = 0 Then Continue For
            Dim material = batch.Material
            Dim vertices = mesh.VertexBytes
            Dim indices = mesh.IndexBytes
            For offset = 0 To mesh.IndexCount - 1 Step 3
                ' This check runs before each triangle is added, so the build fails instead of
                ' exceeding 200,000 triangles.
                If triangles.Count >= 200000 Then Throw New InvalidDataException("Ray tracing geometry exceeds 200,000 triangles. Raster lighting remains available.")
                Dim positions(2) As Vector3
                Dim normals(2) As Vector3
                Dim uvs(2) As Vector2
                Dim tint = Vector4.Zero
                For corner = 0 To 2
                    ' R32_UInt indices take 4 bytes each; every other format is read as 16-bit.
                    Dim index = If(mesh.IndexFormat = Vortice.DXGI.Format.R32_UInt, BitConverter.ToUInt32(indices, (offset + corner) * 4), BitConverter.ToUInt16(indices, (offset + corner) * 2))
                    Dim start = CInt(index) * mesh.Stride
                    Dim position = Read3(vertices, start)
                    Dim normal = Read3(vertices, start + If(worldGeometry, 12, 48))
                    Dim uv As Vector2
                    ' In the non-world layout, a float at byte 20 that is zero or positive marks
                    ' the vertex for offsetting along a horizontal right vector perpendicular to
                    ' the camera direction (byte 12) and along world up (byte 16).
                    If Not worldGeometry AndAlso BitConverter.ToSingle(vertices, start + 20) >= 0.0F Then
                        Dim facing = camera - position
                        Dim right As New Vector3(facing.Z, 0.0F, -facing.X)
                        ' If the camera is straight above or below the vertex, the right vector
                        ' has no length, so X is used instead.
                        right = If(right.LengthSquared() < 0.000001F, Vector3.UnitX, Vector3.Normalize(right))
                        position += right * BitConverter.ToSingle(vertices, start + 12) + Vector3.UnitY * BitConverter.ToSingle(vertices, start + 16)
                        ' This normal is the horizontal unit direction from the vertex toward the
                        ' camera.
                        normal = New Vector3(-right.Z, 0.0F, right.X)
                    End If
                    positions(corner) = position
                    normals(corner) = normal
                    uv = New Vector2(BitConverter.ToSingle(vertices, start + 24), BitConverter.ToSingle(vertices, start + 28))
                    ' UVs are scaled first, then offset: (0.5, 0.25) with scale (2, 2) and offset
                    ' (0.1, 0) becomes (1.1, 0.5).
                    If material IsNot Nothing Then uv = uv * New Vector2(material.ScaleU, material.ScaleV) + New Vector2(material.OffsetU, material.OffsetV)
                    uvs(corner) = uv
                    ' The tint is the mean of the three corner colours, with RGB at byte 32 and
                    ' alpha at byte 44.
                    tint += If(worldGeometry, Vector4.One, New Vector4(Read3(vertices, start + 32), BitConverter.ToSingle(vertices, start + 44))) / 3.0F
                Next
                If material IsNot Nothing Then tint *= New Vector4(material.Red, material.Green, material.Blue, material.Alpha)
                ' Factors holds metallic (Pbr shading only), roughness, the shading value and the
                ' alpha cutoff. Without a material these default to 1 roughness and a 0.0001
                ' cutoff.
                triangles.Add(New RayTriangle With {
                              .P0 = New Vector4(positions(0), 0.0F),
                              .P1 = New Vector4(positions(1), 0.0F),
                              .P2 = New Vector4(positions(2), 0.0F),
                              .N0 = New Vector4(normals(0), 0.0F),
                              .N1 = New Vector4(normals(1), 0.0F),
                              .N2 = New Vector4(normals(2), 0.0F),
                              .Uv01 = New Vector4(uvs(0).X, uvs(0).Y, uvs(1).X, uvs(1).Y),
                              .Uv2 = New Vector4(uvs(2), 0.0F, 0.0F),
                              .Tint = tint,
                              .Factors = New Vector4(If(material Is Nothing OrElse material.Shading <> MaterialShading.Pbr, 0.0F, material.Metallic), If(material Is Nothing, 1.0F, material.Roughness), If(material Is Nothing, If(worldGeometry, 1, 0), material.Shading), If(material Is Nothing, 0.0001F, material.AlphaCutoff)),
                              .Maps = New RayTextureIndices With {.Base = CUInt(batch.SrvIndex), .MetallicRoughness = CUInt(batch.MetallicRoughnessSrv), .Occlusion = CUInt(batch.OcclusionSrv), .Normal = CUInt(batch.NormalSrv)}})
            Next
        Next
        Return New RayGeometry(triangles.ToArray())
    End Function

    Private Function Read3(bytes As Byte(), offset As Integer) As Vector3
        Return New Vector3(BitConverter.ToSingle(bytes, offset), BitConverter.ToSingle(bytes, offset + 4), BitConverter.ToSingle(bytes, offset + 8))
    End Function
End Module
End Namespace
