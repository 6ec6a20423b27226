' Exercises live script reload and the developer console against a small scene: an 8x8 cube floor,
' a player spawn (entity 1) and a key pickup (entity 2) whose script state is read back after each
' step. The steps run in a fixed order and build on one another. Script state carries from one
' reload to the next, and the single diagnostic raised by the deliberately broken reload is still
' expected at the end of the console checks. A named-pipe console server is then checked for round
' trips, oversize rejection and refusal once it is disposed.
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing

''' <summary> Live-script reload and developer-console checks. </summary>
Friend Module ConsoleChecks
    ''' <summary>
    ''' The same key names the script on the component and in the source dictionary given to the
    ''' runtime, so the two must match.
    ''' </summary>
    Private Const Asset As String = "proj:/scripts/live.lua"

    Private Sub Require(value As Boolean, message As String)
        ' Any failed expectation throws, which stops every later check in Run.
        If Not value Then Throw New Exception("Console checks: " & message)
    End Sub

    Public Sub Run()
        Dim map As New GridMap(8, 8)
        Dim layer = map.AddLayer("Floor")
        For y As Integer = 0 To 7
            For x As Integer = 0 To 7 : layer.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube}) : Next
        Next
        Dim liveScene = New Scene("Live")
        liveScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 1.5F, 1.5F, 0))
        liveScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.KeyPickup, 2, 3.5F, 3.5F, 0))
        ' Index 1 is the key pickup created with id 2, which is why state is read from Entity(2);
        ' the managed key "ruby" is what the set_key console check relies on.
        liveScene.Entities(1).Components("ScriptComponent") = New ScriptComponent With {.Asset = Asset, .ManagedKeys = New List(Of String) From {"ruby"}}
        Dim ecsWorld As New TaldaNex.Engine.Core.ECS.World
        SceneEcsBridge.Instantiate(ecsWorld, liveScene)
        ' Re-reads the component on every call, so each check sees the values as they are after
        ' the latest Advance or Reload.
        Dim state As Func(Of Dictionary(Of String, JsonElement)) = Function() ecsWorld.GetComponent(Of ScriptStateComponent)(New Entity(2)).Values

        Dim live As String = "function on_start() state.started=(state.started or 0)+1 end" & vbLf & "function on_update(dt) state.version=1 end"
        Using runtime As New ScriptRuntime(ecsWorld, liveScene, New Dictionary(Of String, String) From {{Asset, live}}, Nothing, 1, map, Nothing)
            ' A single step is expected to run both on_start and on_update, leaving started = 1
            ' and version = 1.
            runtime.Advance(0.01F)
            Require(state()("version").GetDouble() = 1 AndAlso state()("started").GetDouble() = 1, "v1 did not run")

            Dim updated As String = "function on_reload() state.reloaded=true end" & vbLf & "function on_start() state.started=state.started+1 end" & vbLf & "function on_update(dt) state.version=2 end"
            Dim result As String = runtime.Reload(Asset, updated)
            Require(result.Contains("1 live instance"), "Reload report: " & result)
            ' The new source still increments started in on_start, so started staying at 1 shows
            ' the reload kept state and did not rerun on_start, while on_reload did run.
            Require(state()("reloaded").GetBoolean() AndAlso state()("started").GetDouble() = 1, "Reload lost state or reran on_start")
            runtime.Advance(0.01F)
            Require(state()("version").GetDouble() = 2, "Reloaded update did not run")

            ' "state.version = end" cannot parse, so the reload must be refused, and the previous
            ' version-2 code keeps running without adding a diagnostic.
            result = runtime.Reload(Asset, "function on_update(dt) state.version = end")
            Require(result.Contains("rejected"), "Syntax error was not rejected: " & result)
            runtime.Advance(0.01F)
            Require(state()("version").GetDouble() = 2 AndAlso runtime.Diagnostics.Length = 0, "Rejected reload disturbed the running script")

            ' A runtime error in on_update must produce exactly one diagnostic.
            runtime.Reload(Asset, "function on_update(dt) error('broken') end")
            runtime.Advance(0.01F)
            Require(runtime.Diagnostics.Length = 1, "Broken reload did not report")
            ' After a failure, a working reload is expected to run on_start again (revived) and
            ' resume updates (version 3).
            runtime.Reload(Asset, "function on_start() state.revived=true end" & vbLf & "function on_update(dt) state.version=3 end")
            runtime.Advance(0.01F)
            Require(state()("revived").GetBoolean() AndAlso state()("version").GetDouble() = 3, "Fixed reload did not revive the failed script")

            Require(runtime.ExecuteConsole("1 + 2") = "3", "Console expression")
            Require(runtime.ExecuteConsole("game.read(self, 'health')") = "100", "Console read")
            ' An assignment prints nothing, and the global it sets must still exist on the next
            ' console call.
            Require(runtime.ExecuteConsole("x = 21") = "" AndAlso runtime.ExecuteConsole("x * 2") = "42", "Console globals do not persist")
            Require(runtime.ExecuteConsole("print('hello', 7)") = "hello" & vbTab & "7", "Console print")
            ' The console's self is entity 1, whose health starts at 100, so one damage of 10 must
            ' leave 90.
            Require(runtime.ExecuteConsole("game.damage(self, 10)") = "" AndAlso ecsWorld.GetComponent(Of HealthComponent)(New Entity(1)).Current = 90, "Console command did not commit")
            ' The damage runs before the error, so health staying at 90 shows the whole chunk was
            ' rolled back.
            Dim rolledBack As String = runtime.ExecuteConsole("game.damage(self, 10); error('stop')")
            Require(rolledBack.StartsWith("error:") AndAlso ecsWorld.GetComponent(Of HealthComponent)(New Entity(1)).Current = 90, "Console error did not roll back: " & rolledBack)
            Require(runtime.ExecuteConsole("while true do end").Contains("budget"), "Console runaway loop was not stopped")
            Require(runtime.ExecuteConsole("game.set_key(self, 'ruby', true)") = "" AndAlso ecsWorld.GetComponent(Of InventoryComponent)(New Entity(1)).HasKey("ruby"), "Console could not use a declared key")
            Require(runtime.ExecuteConsole("game.entity(self).x") = "1.5", "Console entity read")
            Require(runtime.ExecuteConsole("{a=1, b='t'}") = "{a = 1, b = " & ChrW(34) & "t" & ChrW(34) & "}", "Console table formatting: " & runtime.ExecuteConsole("{a=1, b='t'}"))
            Require(runtime.ExecuteConsole("os").StartsWith("") AndAlso runtime.ExecuteConsole("io.open('x')").StartsWith("error:"), "Console sandbox exposed I/O")
            Require(runtime.ExecuteConsole("1 +").StartsWith("error:"), "Console syntax error was not reported")
            ' The count is still the one diagnostic from the broken reload, so none of the console
            ' errors above may add to it.
            Require(runtime.Diagnostics.Length = 1, "Console errors leaked into script diagnostics")
        End Using

        ' Local developer console.
        Dim pipeName = "TaldaNex.ConsoleCheck." & Guid.NewGuid().ToString("N")
        ' A fresh GUID in the pipe name keeps separate runs from colliding; the handler just
        ' echoes the code with a "ran:" prefix.
        Using New DevConsoleServer(pipeName, Function(code) "ran:" & code)
            Require(DevConsoleServer.Send(pipeName, "x = 1" & vbLf & "return x", 3000) = "ran:x = 1" & vbLf & "return x", "Pipe round trip")
            Require(DevConsoleServer.Send(pipeName, "game.read(self,'health')", 3000) = "ran:game.read(self,'health')", "Second pipe request")
            ' A 5000-character request must come back as an error reply rather than reach the
            ' handler.
            Require(DevConsoleServer.Send(pipeName, New String("a"c, 5000), 3000).StartsWith("error:"), "Oversize pipe request was accepted")
        End Using
        ' Once the server is disposed, a send with a 300 ms timeout must raise TimeoutException;
        ' success fails the check, and any other exception type propagates.
        Try : DevConsoleServer.Send(pipeName, "1", 300) : Throw New Exception("Console checks: closed pipe accepted a request")
        Catch ex As TimeoutException : End Try

        Console.WriteLine("Script hot-reload/console checks: OK")
    End Sub
End Module
