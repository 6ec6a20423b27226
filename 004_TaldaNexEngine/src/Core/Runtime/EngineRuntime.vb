Imports System.Threading
Imports TaldaNex.Engine.Core.Logging
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Rendering
Imports TaldaNex.Engine.Core.ECS

Namespace Core.Runtime
''' <summary>
''' Runtime wrapper that keeps worlds and scene ownership together.
'''
''' Ownership rules:
''' - EngineRuntime owns GameLoop, WorldManager, SceneSystem and optional SceneRenderSystem.
''' - WorldManager owns WorldState instances.
''' - WorldState owns one Scene document and one ECS World instance.
''' </summary>
Public Class EngineRuntime
    Private ReadOnly _loop As New GameLoop()
    Private ReadOnly _worlds As New WorldManager()
    Private ReadOnly _sceneSystem As New SceneSystem(_worlds)
    Private _sceneRender As SceneRenderSystem
    ''' <summary>
    ''' Stored as an Integer so Volatile reads and writes work across threads.
    ''' </summary>
    Private _pauseState As Integer
    Public Property IsPaused As Boolean
        Get
            Return Volatile.Read(_pauseState) <> 0
        End Get
        Set(Value As Boolean)
            Volatile.Write(_pauseState, If(Value, 1, 0))
        End Set
    End Property
    Public Sub New()
        _loop.AddSystem(SystemPhase.PrePhysics, _sceneSystem)
    End Sub
    Public Sub SetRenderBackend(backend As IRenderBackend)
        ' A null backend keeps any current render system.
        If backend Is Nothing Then Return
        ' Each non-null call creates and registers a new SceneRenderSystem in RenderPrep.
        _sceneRender = New SceneRenderSystem(_worlds, backend)
        _loop.AddSystem(SystemPhase.RenderPrep, _sceneRender)
    End Sub
    Public ReadOnly Property Worlds As WorldManager
        Get
            Return _worlds
        End Get
    End Property

    ''' <summary>Runs one frame of the runtime scheduler.</summary>
    Public Sub Tick(elapsedSeconds As Single)
        ' While paused the frame's elapsed time is dropped, not accumulated.
        If IsPaused Then Return
        _loop.Tick(elapsedSeconds)
    End Sub

    ''' <summary>
    ''' Creates an ECS World, instantiates the provided Scene inside it, registers
    ''' a WorldState, and activates it.
    ''' </summary>
    Public Function CreateAndActivateWorld(name As String, Optional scene As Scene.Scene = Nothing) As WorldState
        ' A world is created even without a scene, and AssignScene then receives Nothing.
        Dim ecsWorld As New ECS.World()

        If scene IsNot Nothing Then
            SceneEcsBridge.Instantiate(ecsWorld, scene)
        End If

        Dim state = _worlds.CreateWorld(name)
        state.AssignScene(scene, ecsWorld)
        _worlds.SetActive(name)

        Log.Logger.Info($"World activated: {name}")
        Return state
    End Function

    ''' <summary>
    ''' Parses a Scene document, instantiates it into an ECS World and activates it.
    ''' </summary>
    Public Function LoadSceneFromJson(path As String, Optional activateWorld As String = Nothing) As Scene.Scene
        Try
            Dim loaded = SceneSerializer.Load(path)

            If loaded Is Nothing Then
                Return Nothing
            End If

            Dim ecsWorld As New ECS.World()
            SceneEcsBridge.Instantiate(ecsWorld, loaded)

            ' Without an explicit name, the world is named after the file without its extension.
            Dim targetWorldName = If(String.IsNullOrEmpty(activateWorld), System.IO.Path.GetFileNameWithoutExtension(path), activateWorld)
            Dim state As WorldState = Nothing

            ' An existing world of the same name has its scene and ECS world replaced.
            If Not _worlds.TryGetWorld(targetWorldName, state) Then
                state = _worlds.CreateWorld(targetWorldName)
            Else
                Log.Logger.Info($"Replacing world: {targetWorldName}")
            End If

            state.AssignScene(loaded, ecsWorld)
            _worlds.SetActive(targetWorldName)

            Return loaded

        Catch ex As Exception

            ' Any failure is logged and reported as Nothing, the same result as a serializer
            ' returning Nothing.
            Log.Logger.[Error]($"LoadSceneFromJson failed: {ex.Message}", Nothing)
            Return Nothing
        End Try
    End Function

    Public Function SaveActiveSceneToJson(path As String) As Boolean
        Dim state = _worlds.ActiveWorld

        If state Is Nothing OrElse state.Scene Is Nothing Then
            Return False
        End If

        ' ECS state is copied back into the scene first so runtime changes are saved.
        SceneEcsBridge.Snapshot(state.World, state.Scene)
        Return SceneSerializer.Save(state.Scene, path)
    End Function
End Class
End Namespace
