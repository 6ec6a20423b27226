' Loads a glTF model with SharpGLTF and flattens every mesh in its scene into one indexed triangle
' mesh for preview. LoadMesh walks the node tree through WalkNodes and bakes each node's world
' transform into positions and normals. Vertices from all primitives go into shared lists, and
' each primitive's indices are offset by the vertex count before it. The lists are then packed
' into an interleaved vertex buffer and a 16-bit index buffer, and a bounding sphere is derived
' from the baked positions.
Option Explicit On
Imports System
Imports System.IO
Imports System.Numerics
Imports SharpGLTF.Schema2

Namespace Assets


Public Class ModelImporter

    ''' <summary>
    ''' Result buffers; Center and Radius describe a sphere that encloses the axis-aligned box of
    ''' the world-space positions.
    ''' </summary>
    Public Class MeshData
        Public Property VertexBytes As Byte()
        Public Property IndexBytes As Byte()
        Public Property IndexCount As Integer
        Public Property Stride As Integer
        Public Property Center As Vector3
        Public Property Radius As Single
    End Class

    Public Shared Function LoadMesh(path As String) As MeshData
        Dim model = ModelRoot.Load(path)

        Dim positions As New List(Of Vector3)()
        Dim normals As New List(Of Vector3)()
        Dim uvs As New List(Of Vector2)()
        Dim indices As New List(Of UInt16)()

        ' Falls back to the first logical scene; with no scene at all, the result is empty buffers
        ' with a zero center and radius.
        Dim scene = If(model.DefaultScene, model.LogicalScenes.FirstOrDefault())
        If scene IsNot Nothing Then
            For Each root In scene.VisualChildren
                For Each visualNode In WalkNodes(root)
                    If visualNode.Mesh Is Nothing Then Continue For

                    Dim world = visualNode.WorldMatrix
                    Dim invWorld As Matrix4x4
                    ' Normals need the inverse-transpose so they stay perpendicular under
                    ' non-uniform scale, so a non-invertible matrix is rejected rather than
                    ' producing garbage.
                    Dim ok As Boolean = Matrix4x4.Invert(world, invWorld)
                    If Not ok Then Throw New InvalidDataException("Model has a singular node transform.")
                    Dim invT = Matrix4x4.Transpose(invWorld)

                    For Each prim In visualNode.Mesh.Primitives
                        Dim posArr = prim.GetVertexAccessor("POSITION").AsVector3Array().ToArray()
                        Dim triArr = prim.GetTriangleIndices().ToArray()

                        ' Primitives with no triangles contribute no vertices and are skipped
                        ' before the vertex limit is checked.
                        If triArr.Length = 0 Then Continue For

                        ' Indices are stored as UInt16, so the combined count may reach 65,536,
                        ' which keeps the highest index at 65,535.
                        If positions.Count + posArr.Length > 65536 Then Throw New InvalidDataException("Model preview supports up to 65,536 vertices. Simplify or split this model.")

                        Dim nAcc = prim.GetVertexAccessor("NORMAL")
                        Dim t0Acc = prim.GetVertexAccessor("TEXCOORD_0")
                        Dim nArr As Vector3()
                        If nAcc IsNot Nothing Then
                            nArr = nAcc.AsVector3Array().ToArray()
                        Else
                            ' With no NORMAL attribute, unnormalized face cross products are
                            ' summed per vertex, which weights larger triangles more;
                            ' normalization happens after the transform below.
                            nArr = New Vector3(posArr.Length - 1) {}
                            For Each tri In triArr
                                Dim fn = Vector3.Cross(posArr(tri.Item2) - posArr(tri.Item1), posArr(tri.Item3) - posArr(tri.Item1))
                                nArr(tri.Item1) += fn
                                nArr(tri.Item2) += fn
                                nArr(tri.Item3) += fn
                            Next
                        End If
                        ' Missing TEXCOORD_0 yields a zero UV for every vertex so the layout stays
                        ' fixed.
                        Dim t0Arr = If(t0Acc IsNot Nothing, t0Acc.AsVector2Array().ToArray(), Enumerable.Repeat(Vector2.Zero, posArr.Length).ToArray())

                        ' Offset for this primitive's local indices, e.g. 100 vertices already
                        ' added turns local index 5 into 105.
                        Dim baseVertex As Integer = positions.Count
                        For i As Integer = 0 To posArr.Length - 1
                            positions.Add(Vector3.Transform(posArr(i), world))
                            Dim n0 = Vector3.TransformNormal(nArr(i), invT)
                            ' Near-zero normals, such as those of vertices used only by degenerate
                            ' triangles, fall back to +Y instead of dividing by zero.
                            normals.Add(If(n0.LengthSquared() > 1E-6F, Vector3.Normalize(n0), Vector3.UnitY))
                            uvs.Add(t0Arr(i))
                        Next

                        For Each tri In triArr
                            indices.Add(CType(baseVertex + tri.Item1, UInt16))
                            indices.Add(CType(baseVertex + tri.Item2, UInt16))
                            indices.Add(CType(baseVertex + tri.Item3, UInt16))
                        Next
                    Next
                Next
            Next
        End If

        ' 32 bytes per vertex: position at offset 0, normal at 12, UV at 24.
        Dim stride As Integer = 8 * 4 ' Vec3 position, Vec3 normal, Vec2 uv.
        Dim vertexCount As Integer = positions.Count
        Dim vb(vertexCount * stride - 1) As Byte
        For i As Integer = 0 To vertexCount - 1
            Dim dst As Integer = i * stride
            WriteVector3(vb, dst + 0, positions(i))
            WriteVector3(vb, dst + 12, normals(i))
            WriteVector2(vb, dst + 24, uvs(i))
        Next

        Dim ib(indices.Count * 2 - 1) As Byte
        ' Copies the UInt16 values as raw bytes in the machine's byte order, two bytes per index.
        System.Buffer.BlockCopy(indices.ToArray(), 0, ib, 0, ib.Length)

        Dim center = Vector3.Zero
        Dim radius As Single = 0.0F
        If positions.Count > 0 Then
            Dim bmin As New Vector3(Single.PositiveInfinity, Single.PositiveInfinity, Single.PositiveInfinity)
            Dim bmax As New Vector3(Single.NegativeInfinity, Single.NegativeInfinity, Single.NegativeInfinity)
            For Each p In positions
                bmin = Vector3.Min(bmin, p)
                bmax = Vector3.Max(bmax, p)
            Next
            ' Example: bmin (-1,-1,-1) and bmax (1,3,1) give center (0,1,0), half extent (1,2,1)
            ' and radius sqrt(6), about 2.449.
            center = (bmin + bmax) * 0.5F
            Dim half = (bmax - bmin) * 0.5F
            radius = half.Length()
        End If

        Return New MeshData With {
            .VertexBytes = vb,
            .IndexBytes = ib,
            .IndexCount = indices.Count,
            .Stride = stride,
            .Center = center,
            .Radius = radius
        }
    End Function

    Private Shared Sub WriteVector2(dst As Byte(), offset As Integer, v As Vector2)
        ' Each float is written as four bytes in the machine's byte order via BitConverter.
        System.Buffer.BlockCopy(BitConverter.GetBytes(v.X), 0, dst, offset + 0, 4)
        System.Buffer.BlockCopy(BitConverter.GetBytes(v.Y), 0, dst, offset + 4, 4)
    End Sub

    Private Shared Sub WriteVector3(dst As Byte(), offset As Integer, v As Vector3)
        System.Buffer.BlockCopy(BitConverter.GetBytes(v.X), 0, dst, offset + 0, 4)
        System.Buffer.BlockCopy(BitConverter.GetBytes(v.Y), 0, dst, offset + 4, 4)
        System.Buffer.BlockCopy(BitConverter.GetBytes(v.Z), 0, dst, offset + 8, 4)
    End Sub

    ''' <summary>
    ''' Pre-order depth-first traversal: a node is yielded before all of its descendants.
    ''' </summary>
    Private Shared Iterator Function WalkNodes(node As Node) As IEnumerable(Of Node)
        Yield node
        For Each c In node.VisualChildren
            For Each n In WalkNodes(c)
                Yield n
            Next
        Next
    End Function
End Class


End Namespace
