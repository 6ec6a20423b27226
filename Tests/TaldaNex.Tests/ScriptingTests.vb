Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.World.Grid

''' <summary>Scripting through the CLI: visual scripts, bindings, the developer console and Lua.</summary>
Public Class ScriptingTests
    <Fact>
    Public Sub LuaChecksPass()
        ' The test passes when Run returns without throwing.
        ContentPipeline.CLI.ScriptChecks.Run()
    End Sub

    <Fact>
    Public Sub GenerateLuaWritesTheGraphsLuaAndRefusesADisconnectedNode()
        Dim folder = Path.Combine(Path.GetTempPath(), "taldanex_lua_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            ' OnStart (node 1) leads through NextId to a Message node (node 2), which generates
            ' the game.message call.
            Dim graph As New VisualScriptGraph With {.Nodes = New List(Of VisualScriptNode) From {
                New VisualScriptNode With {.Id = 1, .Kind = VisualNodeKind.OnStart, .NextId = 2},
                New VisualScriptNode With {.Id = 2, .Kind = VisualNodeKind.Message, .Value = "Welcome"}}}
            File.WriteAllText(Path.Combine(folder, "welcome.crgraph"), graph.Serialize())
            ' Capture returns the exit code and the output text. The Lua file is written beside
            ' the graph as welcome.lua.
            Assert.Equal(0, Cli.Capture("generate-lua", "--graph", Path.Combine(folder, "welcome.crgraph")).Code)
            Assert.Contains("game.message(""Welcome"")", File.ReadAllText(Path.Combine(folder, "welcome.lua")))
            ' Node 3 is not an event and nothing points to it, so generation refuses the graph.
            graph.Nodes.Add(New VisualScriptNode With {.Id = 3, .Kind = VisualNodeKind.OpenDoor})
            File.WriteAllText(Path.Combine(folder, "loose.crgraph"), graph.Serialize())
            ' The tuple compares the exit code 1 and the full output, including the trailing
            ' newline.
            Assert.Equal((1, "Visual script generation failed: Node 3 is disconnected. Connect it to an event or delete it." & Environment.NewLine),
                         Cli.Capture("generate-lua", "--graph", Path.Combine(folder, "loose.crgraph")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ConsoleSendGetsTheSessionsAnswerAndFailsWithNoListener()
        Dim map As New GridMap(4, 4)
        Dim floor = map.AddLayer("Floor")
        ' The whole 4x4 grid gets a floor cube.
        For y = 0 To 3 : For x = 0 To 3 : floor.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube}) : Next : Next
        Dim sceneValue As New Scene("Console")
        sceneValue.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 1.5F, 1.5F, 0))
        Dim engine As New EngineRuntime()
        engine.CreateAndActivateWorld("Console", sceneValue)
        Using combat As New CombatSession(engine, map, New GridPlayerController(map, 1.5F, 1.5F, 0), New Dictionary(Of String, String), Nothing)
            ' As in the game's DeveloperLink, the pipe hands each snippet to the session's own
            ' thread and waits for its answer.
            Dim requests As New Concurrent.BlockingCollection(Of (Code As String, Answer As TaskCompletionSource(Of String)))
            Dim pipe = "TaldaNex.Tests." & Guid.NewGuid().ToString("N")
            Using New DevConsoleServer(pipe, Function(code)
                                                 Dim answer As New TaskCompletionSource(Of String)()
                                                 requests.Add((code, answer))
                                                 Return answer.Task.Result
                                             End Function)
                ' console-send blocks until the answer arrives, and only this thread supplies it,
                ' so it runs on another task.
                Dim sent = Task.Run(Function() Cli.Capture("console-send", "--pipe", pipe, "--code", "game.read(self, 'health') + 1"))
                Dim request As (Code As String, Answer As TaskCompletionSource(Of String))
                ' The 10 s timeout makes a broken pipe fail the test instead of hanging it.
                Assert.True(requests.TryTake(request, 10000))
                request.Answer.SetResult(combat.ExecuteConsole(request.Code))
                ' 101 is self's health of 100 plus 1, printed with a newline and exit code 0.
                Assert.Equal((0, "101" & Environment.NewLine), sent.Result)
            End Using
        End Using
        ' A new random pipe name has no server listening, so the send fails with exit code 1.
        Dim missing = Cli.Capture("console-send", "--pipe", "TaldaNex.Tests." & Guid.NewGuid().ToString("N"), "--code", "1")
        Assert.Equal(1, missing.Code)
        Assert.StartsWith("Console send failed: ", missing.Text)
    End Sub
End Class
