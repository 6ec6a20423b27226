' Loads and checks everything entity visuals need when a level's world is built. It validates
' materials, loads weapon sheets, loads each distinct model once while counting vertices per
' instance, and decodes sprite sheet images to check their frame grid and size. It then checks
' every animated entity's clips, default clip and saved state. Models must be loaded before those
' checks, because clip names for mesh entities come from the model. Models and sheet sizes are
' cached by path for later Model, SheetInset, ClipNames and Clip calls.
Option Strict On
Option Explicit On
Option Compare Binary

Imports System.IO
Imports System.Numerics
Imports TaldaNex.Engine.Assets
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Gameplay
Imports TaldaNex.Engine.Core.VFS
Imports StbImageSharp

Namespace Core.Runtime
''' <summary>Loaded meshes and validated animation metadata.</summary>
Public NotInheritable Class EntityVisualResources
    ''' <summary>
    ''' Case-insensitive keys let paths that differ only in letter case share one loaded model.
    ''' </summary>
    Private ReadOnly _models As New Dictionary(Of String, EntityModel)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _sheetSizes As New Dictionary(Of String, (Width As Integer, Height As Integer))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Set once in the constructor from the weapon view assets loader.
    ''' </summary>
    Public ReadOnly Property WeaponSheets As IReadOnlyDictionary(Of String, (Width As Integer, Height As Integer))

    Public Sub New(vfs As IVirtualFileSystem, world As ECS.World)
        MaterialAssets.Validate(vfs, world) : WeaponSheets = WeaponViewAssets.Load(vfs, world)
        Dim vertexTotal As Long
        For Each item In world.Query(Of MeshComponent)()
            item.Item2.Validate()
            ' Each model path is opened and parsed only the first time it appears.
            If Not _models.ContainsKey(item.Item2.ModelPath) Then
                Using stream = vfs.OpenRead(item.Item2.ModelPath) : _models.Add(item.Item2.ModelPath, New EntityModel(stream, item.Item2.ModelPath)) : End Using
            End If
            ' Vertices are counted per instance. For example, three entities sharing a
            ' 100,000-vertex model total 300,000, which exceeds 262,144 and throws.
            vertexTotal += _models(item.Item2.ModelPath).VertexCount
            If vertexTotal > 262144L Then Throw New InvalidDataException("A level supports at most 262,144 entity-model vertices, including repeated instances.")
        Next

        For Each item In world.Query(Of SpriteAnimationComponent)()
            Dim mat As MaterialComponent = Nothing : world.TryGetComponent(item.Item1, mat)
            ' A material's texture path wins when it is non-empty; otherwise the sprite
            ' component's path is used.
            Dim path = If(mat IsNot Nothing AndAlso mat.TexturePath <> "", mat.TexturePath, world.GetComponent(Of SpriteComponent)(item.Item1).TexturePath)
            Using stream = vfs.OpenRead(path)
                Dim image = ImageResult.FromStream(stream, ColorComponents.RedGreenBlueAlpha)
                ' A 512×256 sheet with 8 columns and 4 rows passes with 64×64 frames. A width of
                ' 500 with 8 columns fails.
                If image.Width Mod item.Item2.Columns <> 0 OrElse image.Height Mod item.Item2.Rows <> 0 OrElse image.Width > 4096 OrElse image.Height > 4096 Then Throw New InvalidDataException($"Sprite sheet {item.Item1.Id}: dimensions must divide evenly into the frame grid, up to 4096 pixels per axis.")
                ' Only the dimensions are kept; the decoded pixels are not stored.
                _sheetSizes(path) = (image.Width, image.Height)
            End Using
        Next
        For Each item In world.Query(Of AnimationComponent)()
            Dim names = ClipNames(world, item.Item1)
            If names.Length = 0 Then Throw New InvalidDataException($"Animated entity {item.Item1.Id} has no clips.")
            If item.Item2.DefaultClip <> "" AndAlso Not names.Contains(item.Item2.DefaultClip, StringComparer.Ordinal) Then Throw New InvalidDataException($"Entity {item.Item1.Id}: default animation '{item.Item2.DefaultClip}' does not exist.")
            ValidateState(world, item.Item1)
        Next
    End Sub

    Public Function Model(path As String) As EntityModel
        Return _models(path)
    End Function
    Public Function SheetInset(path As String) As Vector2
        ' Half a texel expressed in normalized texture coordinates; a 512-pixel width gives
        ' 0.5/512 ≈ 0.000977. A path not decoded in the constructor makes the dictionary lookup
        ' throw.
        Dim size = _sheetSizes(path) : Return New Vector2(0.5F / size.Width, 0.5F / size.Height)
    End Function

    Public Function ClipNames(world As ECS.World, entity As Entity) As String()
        Dim mesh As MeshComponent = Nothing, sprite As SpriteAnimationComponent = Nothing
        ' A mesh takes precedence over sprite animation, and the names come from the loaded
        ' model's clip keys.
        If world.TryGetComponent(entity, mesh) Then Return Model(mesh.ModelPath).Clips.Keys.ToArray()
        If world.TryGetComponent(entity, sprite) Then Return sprite.Clips.Select(Function(spriteClip) spriteClip.Name).ToArray()
        Return Array.Empty(Of String)()
    End Function

    Public Function Clip(world As ECS.World, entity As Entity, name As String) As (Duration As Single, [Loop] As Boolean)
        Dim mesh As MeshComponent = Nothing
        ' Mesh clips always report looping, with the duration taken from the second item of the
        ' model's clip entry. An unknown name makes the dictionary lookup throw.
        If world.TryGetComponent(entity, mesh) Then Return (Model(mesh.ModelPath).Clips(name).Item2, True)
        Dim found = world.GetComponent(Of SpriteAnimationComponent)(entity).Clips.Single(Function(item) item.Name = name) : Return (found.Duration, found.Loop) : End Function

    Public Sub ValidateState(world As ECS.World, entity As Entity)
        Dim state = world.GetComponent(Of AnimationStateComponent)(entity) : state.Validate()
        ' A saved time may exceed the clip duration by at most 0.001 s before the state is
        ' rejected.
        If state.Clip <> "" AndAlso (Not ClipNames(world, entity).Contains(state.Clip, StringComparer.Ordinal) OrElse state.Time > Clip(world, entity, state.Clip).Item1 + 0.001F) Then Throw New InvalidDataException($"Entity {entity.Id}: invalid saved animation name/time.")
        If state.Clip = "" AndAlso state.Time <> 0 Then Throw New InvalidDataException("An uninitialized animation must have zero time.")
    End Sub
End Class
End Namespace
