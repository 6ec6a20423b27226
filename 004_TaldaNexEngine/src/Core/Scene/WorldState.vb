Imports TaldaNex.Engine.Core.ECS

Namespace Core.Scene
    Public Class WorldState
        ''' <summary>
        ''' Starts as an empty World, so World is never Nothing.
        ''' </summary>
        Private _world As ECS.World

        Public ReadOnly Property Name As String
        Public Property Scene As Scene
        Public ReadOnly Property World As ECS.World
            Get
                Return _world
            End Get
        End Property
        ''' <summary>
        ''' Each world has its own registry, which is discarded with the world when it is unloaded.
        ''' </summary>
        Public ReadOnly Property Services As New SingletonRegistry

        Public Sub New(name As String)
            Me.Name = name
            _world = New ECS.World
        End Sub

        ''' <summary>
        ''' Atomically attaches a newly loaded scene together with the World it
        ''' populated. The World must be assigned in the same step — a scene and
        ''' its world always travel together, so a null World is never observable
        ''' while a scene is already present.
        ''' </summary>
        Public Sub AssignScene(sceneValue As Scene, worldValue As ECS.World)
            If worldValue Is Nothing Then Throw New ArgumentNullException(NameOf(worldValue))
            ' Setting Scene directly does not replace World; only this method swaps both together.
            Scene = sceneValue
            _world = worldValue
        End Sub
    End Class
End Namespace
