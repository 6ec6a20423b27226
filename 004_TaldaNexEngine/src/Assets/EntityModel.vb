' Loads a binary glTF model from a stream, rejects files that break the engine's limits, and turns
' the scene into per-primitive vertex and index arrays for rendering. The constructor reads and
' checks the bytes, lets SharpGLTF parse them, builds one scene instance, decodes all meshes, and
' caches clip names and per-material texture data. Evaluate then poses that shared instance (rest
' pose or an animation frame) and emits a ModelPart for each visible primitive. Calls to Evaluate
' all mutate the same armature, so they must not overlap.
Imports System.IO
Imports System.Numerics
Imports System.Text
Imports System.Text.Json
Imports SharpGLTF.Runtime
Imports SharpGLTF.Schema2
Imports StbImageSharp
Imports TaldaNex.Engine.Core.Components

Namespace Assets
    ''' <summary>
    ''' Output of Evaluate for one mesh primitive: parallel per-vertex arrays, triangle indices into
    ''' those arrays, and the encoded image bytes of its material's base-color texture.
    ''' </summary>
    Public Class ModelPart
        Public Positions() As Vector3
        Public Normals() As Vector3
        Public Coordinates() As Vector2
        Public Colors() As Vector4
        Public Indices() As UInt32
        Public TexturePath As String
        Public TextureBytes As Byte()
    End Class

    Public NotInheritable Class EntityModel
        ''' <summary>
        ''' 32 * 1024 * 1024 = 33,554,432 bytes, the largest accepted model file.
        ''' </summary>
        Public Const MaximumBytes As Integer = 32 * 1024 * 1024
        Private ReadOnly _model As ModelRoot
        Private ReadOnly _template As SceneTemplate
        Private ReadOnly _instance As SceneInstance
        Private ReadOnly _meshes() As IMeshDecoder(Of Material)
        ''' <summary>
        ''' Keyed by material logical index, plus key -1 for primitives with no material, as the
        ''' lookup in Evaluate expects.
        ''' </summary>
        Private ReadOnly _textures As Dictionary(Of Integer, (Path As String, Bytes As Byte(), Color As Vector4)) = New Dictionary(Of Integer, (Path As String, Bytes As Byte(), Color As Vector4))()
        ''' <summary>
        ''' Maps a clip name to its glTF animation index and duration in seconds; names compare
        ''' case-sensitively.
        ''' </summary>
        Private ReadOnly _clips As Dictionary(Of String, (Animation As Integer, Duration As Single)) = New Dictionary(Of String, (Animation As Integer, Duration As Single))(StringComparer.Ordinal)
        Private ReadOnly _path As String
        Private _VertexCount As Integer

        Public ReadOnly Property Clips As IReadOnlyDictionary(Of String, (Animation As Integer, Duration As Single))
            Get
                Return _clips
            End Get
        End Property

        Public ReadOnly Property VertexCount As Integer
            Get
                Return _VertexCount
            End Get
        End Property

        Public Sub New(stream As Stream, path As String)
            _path = path
            Dim rootScene As Scene
            Using received As MemoryStream = New MemoryStream()
                Dim chunk(8191) As Byte
                Do
                    ' Each read asks for at most one byte past the limit, so an oversized stream
                    ' is caught without buffering much extra: with exactly 33,554,432 bytes held,
                    ' the request is 1 byte, and if it arrives the length check below throws.
                    Dim count As Integer = stream.Read(chunk, 0, Math.Min(chunk.Length, MaximumBytes + 1 - CInt(received.Length)))
                    If count = 0 Then Exit Do
                    received.Write(chunk, 0, count)
                    If received.Length > MaximumBytes Then Throw New InvalidDataException("Entity models are limited to 32 MiB.")
                Loop
                Dim fileBytes() As Byte = received.ToArray()
                ' Per the GLB layout, this checks the magic at offset 0, version 2 at offset 4,
                ' and the first chunk's type at offset 16. It also checks that the chunk length at
                ' offset 12 fits after the 20-byte header, so the JSON slice below stays in range.
                If fileBytes.Length < 20 OrElse BitConverter.ToUInt32(fileBytes, 0) <> &H46546C67UI OrElse BitConverter.ToUInt32(fileBytes, 4) <> 2UI OrElse BitConverter.ToUInt32(fileBytes, 16) <> &H4E4F534AUI OrElse BitConverter.ToUInt32(fileBytes, 12) > fileBytes.Length - 20 Then Throw New InvalidDataException("Entity models must be valid glTF 2.0 binary files.")
                Using document As JsonDocument = JsonDocument.Parse(fileBytes.AsMemory(20, CInt(BitConverter.ToUInt32(fileBytes, 12))))
                    ' Entries without a "uri" pass; any uri that is not a string starting with
                    ' "data:" is rejected, so the model needs nothing outside the stream.
                    For Each section As String In {"buffers", "images"}
                        Dim values As JsonElement
                        If document.RootElement.TryGetProperty(section, values) Then
                            For Each item As JsonElement In values.EnumerateArray()
                                Dim link As JsonElement
                                If item.TryGetProperty("uri", link) AndAlso (link.ValueKind <> JsonValueKind.String OrElse Not link.GetString().StartsWith("data:", StringComparison.Ordinal)) Then Throw New InvalidDataException("GLB models must embed all buffers and images; external resource links are not supported.")
                            Next
                        End If
                    Next
                End Using
                ' Writing left the position at the end, and ReadGLB reads from the current
                ' position, so it must be rewound first.
                received.Position = 0
                _model = ModelRoot.ReadGLB(received, Nothing)
            End Using
            If _model.LogicalNodes.Count > 256 OrElse _model.LogicalMaterials.Count > 32 OrElse _model.LogicalAnimations.Count > 64 Then Throw New InvalidDataException("Models support at most 256 nodes, 32 materials and 64 animations.")
            ' A file without a default scene falls back to its first logical scene.
            rootScene = If(_model.DefaultScene, _model.LogicalScenes.FirstOrDefault())
            If rootScene Is Nothing Then Throw New InvalidDataException("Model has no scene.")
            _template = SceneTemplate.Create(rootScene, Nothing)
            _instance = _template.CreateInstance()
            _meshes = MeshDecoder.Decode(_model.LogicalMeshes, Nothing)
            ' Counts vertices per drawable instance, so a mesh used by two nodes is counted twice
            ' toward the 65,536 limit.
            _VertexCount = _instance.Sum(Function(drawable As DrawableInstance) _meshes(drawable.Template.LogicalMeshIndex).Primitives.Sum(Function(part As IMeshPrimitiveDecoder(Of Material)) part.VertexCount))
            If VertexCount < 3 OrElse VertexCount > 65536 OrElse _instance.Sum(Function(drawable As DrawableInstance) _meshes(drawable.Template.LogicalMeshIndex).Primitives.Sum(Function(part As IMeshPrimitiveDecoder(Of Material)) part.TriangleIndices.Count())) > 100000 Then Throw New InvalidDataException("Entity models require triangle geometry, at most 65,536 vertices and 100,000 triangles.")
            For Each mesh As IMeshDecoder(Of Material) In _meshes
                For Each primitive As IMeshPrimitiveDecoder(Of Material) In mesh.Primitives
                    ' Every primitive, including those of meshes no node draws, must have
                    ' triangles and no line indices.
                    If primitive.TriangleIndices.Count() = 0 OrElse primitive.LineIndices.Count() <> 0 Then Throw New InvalidDataException("Only triangle model primitives are supported.")
                Next
            Next
            For Each logicalAnimation As Animation In _model.LogicalAnimations
                ' Unnamed animations get a generated name, e.g. logical index 3 becomes
                ' "animation_3"; it must still pass ValidClipName and be unique.
                Dim name As String = If(String.IsNullOrWhiteSpace(logicalAnimation.Name), "animation_" & logicalAnimation.LogicalIndex, logicalAnimation.Name)
                If Not AnimationComponent.ValidClipName(name) OrElse _clips.ContainsKey(name) OrElse Not Single.IsFinite(logicalAnimation.Duration) OrElse logicalAnimation.Duration <= 0F OrElse logicalAnimation.Duration > 3600F Then Throw New InvalidDataException("Model animations need unique names and durations between zero and one hour.")
                _clips.Add(name, (logicalAnimation.LogicalIndex, logicalAnimation.Duration))
            Next
            ' Fallback entry for material-less primitives, with a neutral color multiplier of one.
            _textures(-1) = ("builtin:/entity-white", WhiteTexture(), Vector4.One)
            For Each logicalMaterial As Material In _model.LogicalMaterials
                If logicalMaterial.Alpha = AlphaMode.BLEND Then Throw New InvalidDataException("Entity models support opaque/cutout materials. Convert blended materials before importing.")
                Dim channel As MaterialChannel? = logicalMaterial.FindChannel("BaseColor")
                Dim baseTexture As Texture = If(channel.HasValue, channel.Value.Texture, Nothing)
                ' Only texture coordinate set 0 without a transform is accepted, matching
                ' Evaluate, which always reads coordinate set 0.
                If channel.HasValue AndAlso (channel.Value.TextureCoordinate <> 0 OrElse channel.Value.TextureTransform IsNot Nothing) Then Throw New InvalidDataException("Entity models currently use untransformed TEXCOORD_0 base-color textures.")
                ' Materials without a base-color texture still get their own entry: the fallback
                ' image paired with the material's own color.
                Dim bytes() As Byte = If(baseTexture Is Nothing, WhiteTexture(), baseTexture.PrimaryImage.Content.Content.ToArray())
                ' Header dimensions are checked before decoding; the stored bytes are the original
                ' encoded image.
                Dim header As ImageInfo?
                Using headerStream As MemoryStream = New MemoryStream(bytes, False)
                    header = ImageInfo.FromStream(headerStream)
                End Using
                ' The header is read first so oversized images are rejected before a full RGBA
                ' decode. If no header can be read, the full decode below still enforces the
                ' limit.
                If header.HasValue AndAlso (header.Value.Width > 4096 OrElse header.Value.Height > 4096) Then Throw New InvalidDataException("Model textures are limited to 4096 pixels per axis.")
                ' The decoded pixels serve only to check that the image decodes; the stored bytes
                ' stay encoded.
                Dim image As ImageResult = ImageResult.FromMemory(bytes, ColorComponents.RedGreenBlueAlpha)
                If image.Width > 4096 OrElse image.Height > 4096 Then Throw New InvalidDataException("Model textures are limited to 4096 pixels per axis.")
                ' The path combines the model path and material index, e.g. "a.glb#material-2",
                ' giving each material a distinct texture key.
                _textures(logicalMaterial.LogicalIndex) = (path & "#material-" & logicalMaterial.LogicalIndex, bytes, If(channel.HasValue, channel.Value.Color, Vector4.One))
            Next
            ' A rest-pose evaluation at load time makes geometry errors from Evaluate surface
            ' during construction; the result is discarded.
            Evaluate("", 0, True)
        End Sub

        ''' <summary>
        ''' An empty clip yields the rest pose; otherwise time is passed to the armature with the
        ''' looped flag. Throws for unknown clips, instanced nodes or out-of-range geometry.
        ''' </summary>
        Public Function Evaluate(clip As String, time As Single, looped As Boolean) As ModelPart()
            ' Resets to the rest pose first, so nodes the clip does not animate keep no pose from
            ' an earlier call.
            _instance.Armature.SetPoseTransforms()
            If clip <> "" Then
                If Not _clips.ContainsKey(clip) Then Throw New InvalidDataException($"Model '{_path}' has no animation '{clip}'.")
                _instance.Armature.SetAnimationFrame(_clips(clip).Animation, time, looped)
            End If
            Dim results As New List(Of ModelPart)()
            For Each drawable As DrawableInstance In _instance
                If Not drawable.Transform.Visible Then Continue For
                If drawable.InstanceCount <> 1 Then Throw New InvalidDataException("GPU-instanced GLB nodes are not supported; export ordinary scene nodes.")
                For Each primitive As IMeshPrimitiveDecoder(Of Material) In _meshes(drawable.Template.LogicalMeshIndex).Primitives
                    Dim textureEntry = _textures(If(primitive.Material Is Nothing, -1, primitive.Material.LogicalIndex))
                    Dim part = New ModelPart() With {.TexturePath = textureEntry.Path, .TextureBytes = textureEntry.Bytes, .Positions = New Vector3(primitive.VertexCount - 1) {}, .Normals = New Vector3(primitive.VertexCount - 1) {}, .Coordinates = New Vector2(primitive.VertexCount - 1) {}, .Colors = New Vector4(primitive.VertexCount - 1) {}}
                    For index As Integer = 0 To primitive.VertexCount - 1
                        ' Positions and normals are transformed by the drawable's current
                        ' transform, so each part is already posed.
                        part.Positions(index) = MeshDecoder.GetPosition(primitive, index, drawable.Transform)
                        part.Normals(index) = MeshDecoder.GetNormal(primitive, index, drawable.Transform)
                        part.Coordinates(index) = If(primitive.TexCoordsCount > 0, primitive.GetTextureCoord(index, 0), Vector2.Zero)
                        ' The material color scales vertex colors component-wise: vertex color (1,
                        ' 0.5, 1, 1) with color (0.5, 1, 1, 1) gives (0.5, 0.5, 1, 1).
                        part.Colors(index) = If(primitive.ColorsCount > 0, primitive.GetColor(index, 0), Vector4.One) * textureEntry.Color
                        ' 100,000,000 is a squared length, so positions may lie at most 10,000
                        ' units from the origin.
                        If Not Single.IsFinite(part.Positions(index).LengthSquared()) OrElse part.Positions(index).LengthSquared() > 100000000F OrElse Not Single.IsFinite(part.Normals(index).LengthSquared()) Then Throw New InvalidDataException("Model evaluates to invalid or excessively large geometry.")
                    Next
                    ' Each triangle tuple is flattened into three indices local to this part's
                    ' vertex arrays.
                    part.Indices = primitive.TriangleIndices.SelectMany(Function(triangle As (Integer, Integer, Integer)) New UInteger() {CUInt(triangle.Item1), CUInt(triangle.Item2), CUInt(triangle.Item3)}).ToArray()
                    results.Add(part)
                Next
            Next
            Return results.ToArray()
        End Function

        ''' <summary>
        ''' Builds a fresh array on each call from a fixed sequence of little-endian writes; 16-bit
        ''' values are written as UShort and the rest as 32-bit integers.
        ''' </summary>
        Private Shared Function WhiteTexture() As Byte()
            Using output As MemoryStream = New MemoryStream()
                Using writer As BinaryWriter = New BinaryWriter(output)
                    writer.Write(CUShort(19778)) : writer.Write(58) : writer.Write(0) : writer.Write(54) : writer.Write(40) : writer.Write(1) : writer.Write(1) : writer.Write(CUShort(1)) : writer.Write(CUShort(32)) : writer.Write(0) : writer.Write(4) : writer.Write(0) : writer.Write(0) : writer.Write(0) : writer.Write(0) : writer.Write(UInteger.MaxValue)
                    Return output.ToArray()
                End Using
            End Using
        End Function
    End Class
End Namespace
