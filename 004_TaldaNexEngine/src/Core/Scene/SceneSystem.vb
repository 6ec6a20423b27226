' Logs load and unload transitions whenever the active world changes. It remembers the name, Scene
' and World of the last active world it saw. When any of them differs, it logs the old one's
' unload, then the new one's load, then stores the new three. With no active world nothing runs
' and the remembered state stays, so returning to the same world logs nothing.
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Logging

Namespace Core.Scene
    Public Class SceneSystem
        Implements ISystem

        Private ReadOnly _worlds As WorldManager
        Private _loadedName As String
        Private _loadedScene As Scene
        Private _loadedWorld As ECS.World

        Public Sub New(worlds As WorldManager)
            _worlds = worlds
        End Sub

        Public Sub Update(deltaTime As Single) Implements ISystem.Update
            Dim ws = _worlds.ActiveWorld
            If ws Is Nothing Then Return

            ' On the first frame _loadedName is Nothing, so this always fires. Scene and World are
            ' compared by reference, so AssignScene on the same-named world counts as a reload.
            If _loadedName Is Nothing OrElse
               _loadedName <> ws.Name OrElse
               Not ReferenceEquals(_loadedScene, ws.Scene) OrElse
               Not ReferenceEquals(_loadedWorld, ws.World) Then

                OnSceneUnloaded()
                OnSceneLoaded(ws)

                _loadedName = ws.Name
                _loadedScene = ws.Scene
                _loadedWorld = ws.World
            End If
        End Sub

        Private Sub OnSceneLoaded(ws As WorldState)
            ' Logging failures are swallowed so that Update never throws because of them.
            Try
                Log.Logger.Info($"Scene loaded: {ws.Name} ({If(ws.Scene?.Name, "<no scene>")})")
            Catch
            End Try
        End Sub

        Private Sub OnSceneUnloaded()
            ' On the first transition there is no earlier name, so only the load line is logged.
            If String.IsNullOrEmpty(_loadedName) Then Return
            Try
                Log.Logger.Info($"Scene unloaded: {_loadedName}")
            Catch
            End Try
        End Sub
    End Class
End Namespace
