' Pushes the active world's sprites and meshes to the render backend each frame. Each entity that
' has a TransformComponent is checked for a SpriteComponent, which adds a billboard to a list. A
' MeshComponent with a ModelPath passes that path to the backend. Only after the query has
' finished is the whole billboard list handed over in one call.
Imports System.Numerics
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Rendering

Namespace Core.Scene
    Public Class SceneRenderSystem
        Implements ISystem

        Private ReadOnly _worlds As WorldManager
        Private ReadOnly _backend As IRenderBackend

        Public Sub New(worlds As WorldManager, backend As IRenderBackend)
            _worlds = worlds
            _backend = backend
        End Sub

        Public Sub Update(deltaTime As Single) Implements ISystem.Update
            Dim ws = _worlds.ActiveWorld
            ' With no active world or no backend, the frame is skipped and the backend receives no
            ' sprite list.
            If ws Is Nothing OrElse _backend Is Nothing Then Return

            Dim billboards = New List(Of RenderSpriteInstance)()

            For Each entry In ws.World.Query(Of TransformComponent)()
                Dim e = entry.Item1

                Dim sprite As SpriteComponent = Nothing
                If ws.World.TryGetComponent(e, sprite) Then
                    Dim t = entry.Item2
                    ' World units become render units: Px=20, Py=10, Size=4 give X=2, Y=-1,
                    ' Size=0.2. The negation flips the vertical axis.
                    billboards.Add(New RenderSpriteInstance With {
                        .X = t.Px * 0.1F,
                        .Y = -(t.Py * 0.1F),
                        .Size = sprite.Size * 0.05F
                    })
                End If

                Dim mesh As MeshComponent = Nothing
                If ws.World.TryGetComponent(e, mesh) Then
                    If Not String.IsNullOrEmpty(mesh.ModelPath) Then
                        ' This runs once for every qualifying entity, in query order, so several
                        ' meshes mean several calls in one frame.
                        _backend.SetActiveMesh(mesh.ModelPath)
                    End If
                End If
            Next

            ' This is sent even when empty, so a frame with no sprites still passes an empty list.
            _backend.SetSpriteBillboards(billboards)
        End Sub
    End Class
End Namespace
