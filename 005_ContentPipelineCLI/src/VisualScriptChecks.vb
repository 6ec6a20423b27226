Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports System.Text.Json

''' <summary>
''' Self-check for visual scripting, covering compilation, runtime flows, saved state, packaging and
''' resume. Each test throws on the first failed expectation, so reaching the final message means
''' every case held.
''' </summary>
Friend Module VisualScriptChecks
    Private Const GraphPath = "proj:/scripts/visual-gate.crgraph"
    Private Const LuaPath = "proj:/scripts/visual-gate.lua"

    Public Sub Run()
        TestCompiler()
        TestConditionsAndLiterals()
        TestUpdate()
        TestPackagingAndProgress()
        Console.WriteLine("Visual script checks: OK")
    End Sub

    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("Visual scripting: " & message)
    End Sub

    ''' <summary>
    ''' A case counts as rejected only if it throws InvalidDataException. Any other exception
    ''' propagates and fails the run, and completing without an exception also fails.
    ''' </summary>
    Private Sub Reject(action As Action, message As String)
        Try
            action()
        Catch ex As IO.InvalidDataException
            Return
        End Try
        Throw New Exception("Visual scripting: " & message)
    End Sub

    ''' <summary>
    ''' Entity 1 is the player, entity 2 is the pressure plate and carries the script, and entity 3 is a
    ''' Trigger door. Entities(1) is the plate (ID 2), and TargetDoorId 3 points the script at
    ''' the door.
    ''' </summary>
    Private Function Scene() As Scene
        Dim s As New Scene("Visual gate")
        s.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 2.5F, 1.5F, 0))
        s.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PressurePlate, 2, 2.5F, 3.5F, 0))
        Dim door = GameplayAuthoring.CreateItem(GameplayItemKind.Door, 3, 2.5F, 4.25F, 0)
        door.Components("DoorComponent") = New DoorComponent() With {.Activation = DoorActivation.Trigger}
        s.Entities.Add(door)
        s.Entities(1).Components("ScriptComponent") = New ScriptComponent() With {
            .Asset = LuaPath, .GraphAsset = GraphPath, .TargetDoorId = 3UI}
        Return s
    End Function

    Private Function MakeWorld(sceneValue As Scene) As World
        Dim w As New World()
        SceneEcsBridge.Instantiate(w, sceneValue)
        Return w
    End Function

    Private Function Runtime(world As World, sceneValue As Scene,
                             graph As VisualScriptGraph) As ScriptRuntime
        Dim sources As New Dictionary(Of String, String) From {
            {LuaPath, VisualScriptCompiler.Compile(graph)}}
        ' Lua is compiled from the graph on every call, so each runtime runs what the current
        ' graph generates.
        Return New ScriptRuntime(world, sceneValue, sources, Nothing, 0UI, Nothing, Nothing)
    End Function

    Private Sub TestCompiler()
        Dim graph = VisualScriptGraph.Latch()
        Dim lua = VisualScriptCompiler.Compile(graph)

        ' JSON order/layout changes preserve executable structure & deterministic Lua.
        Dim reordered = VisualScriptGraph.Deserialize(graph.Serialize())
        ' Reversing the list and moving a node must not change the output, so generated Lua may
        ' depend only on IDs and links, never on list order or layout.
        reordered.Nodes.Reverse()
        reordered.Nodes(0).X += 10
        Require(lua = VisualScriptCompiler.Compile(reordered),
                "Node order/layout changed generated behavior or deterministic Lua")

        ' Real event -> condition -> action path.
        Dim s = Scene()
        Dim w = MakeWorld(s)
        Using r = Runtime(w, s, graph)
            ' Advance once first so the startup flow runs before the overlap event is published.
            r.Advance(0.01F)
            Require(Not r.WantsDoorOpen(3UI), "A fresh graph opened its target before entry")
            w.Events.Publish(New TriggerOverlapEvent(New Entity(2UI), New Entity(1UI),
                PhysicsActorKind.Player, TriggerPhase.Enter))
            Require(r.WantsDoorOpen(3UI) AndAlso
                    w.GetComponent(Of ScriptStateComponent)(New Entity(2UI)).Values(
                        "opened").GetBoolean(),
                    "Generated trigger flow did not set state and request the door")
            ' Copies world state back into s, so the serialized scene below carries the "opened"
            ' value.
            SceneEcsBridge.Snapshot(w, s)
        End Using

        ' Round-trip the generated state through the RTSCENE1 save shape.
        Using r = Runtime(MakeWorld(SceneSerializer.Deserialize(JsonSerializer.Serialize(s))),
                          s, graph)
            ' The new world is built only from the JSON round-trip of s, so the open request must
            ' come from restored state through the startup branch.
            r.Advance(0.01F)
            Require(r.WantsDoorOpen(3UI) AndAlso r.Diagnostics.Length = 0,
                    "Generated startup branch did not restore a saved latch")
        End Using

        ' Each invalid graph is rejected before Lua is available.
        Dim broken = graph.Copy()
        ' The indexes below address Latch()'s node list as it is built. Reordering that list
        ' silently retargets these cases.
        broken.Nodes(2).NextId = 2
        Reject(Sub() VisualScriptCompiler.Compile(broken), "A graph cycle compiled")

        broken = graph.Copy()
        broken.Nodes(0).NextId = 999
        Reject(Sub() VisualScriptCompiler.Compile(broken), "A broken connection compiled")

        broken = graph.Copy()
        broken.Nodes(2).NextId = 1
        Reject(Sub() VisualScriptCompiler.Compile(broken),
               "An incoming event connection compiled")

        broken = graph.Copy()
        broken.Nodes.Add(New VisualScriptNode With {.Id = 8, .Kind = VisualNodeKind.OpenDoor})
        Reject(Sub() VisualScriptCompiler.Compile(broken), "A disconnected action compiled")

        broken = graph.Copy()
        broken.Nodes(1).Value = "not a boolean"
        Reject(Sub() VisualScriptCompiler.Compile(broken), "An invalid boolean compiled")

        broken = graph.Copy()
        broken.Nodes(1).ValueKind = VisualValueKind.NumberValue
        broken.Nodes(1).Value = "NaN"
        Reject(Sub() VisualScriptCompiler.Compile(broken), "A non-finite literal compiled")

        broken = graph.Copy()
        broken.Nodes(1).Kind = VisualNodeKind.ActorKind
        Reject(Sub() VisualScriptCompiler.Compile(broken),
               "An actor condition accepted a startup event")

        broken = graph.Copy()
        broken.Nodes(5).Kind = VisualNodeKind.AddToState
        broken.Nodes(5).PerSecond = True
        Reject(Sub() VisualScriptCompiler.Compile(broken),
               "A per-second action accepted a trigger event")

        broken = graph.Copy()
        broken.Nodes(1).Kind = VisualNodeKind.HasKey
        broken.Nodes(1).Entity = VisualEntity.OtherActor
        Reject(Sub() VisualScriptCompiler.Compile(broken),
               "OtherActor accepted a startup event")

        broken = graph.Copy()
        broken.Nodes(4).Kind = VisualNodeKind.OnStart
        Reject(Sub() VisualScriptCompiler.Compile(broken),
               "Duplicate event nodes compiled")

        broken = graph.Copy()
        ' Collides with the ID the first Latch() node is expected to use.
        broken.Nodes(1).Id = 1
        Reject(Sub() VisualScriptCompiler.Compile(broken), "Duplicate node IDs compiled")

        broken = graph.Copy()
        broken.Version = 2
        Reject(Sub() VisualScriptCompiler.Compile(broken), "A future graph version compiled")

        ' One entry plus 33 create nodes (state2 through state34) gives 33 distinct keys, one over
        ' the limit of 32. The chain ends at node 34 with NextId 0, so only the key count is
        ' invalid.
        broken = New VisualScriptGraph() With {
            .Nodes = New List(Of VisualScriptNode) From {
                New VisualScriptNode() With {
                    .Id = 1, .Kind = VisualNodeKind.OnStart, .NextId = 2}}}
        For i = 2 To 34
            broken.Nodes.Add(New VisualScriptNode() With {
                .Id = i, .Kind = VisualNodeKind.SetState,
                .Key = "state" & i, .NextId = If(i = 34, 0, i + 1)})
        Next
        Reject(Sub() VisualScriptCompiler.Compile(broken),
               "More than 32 persistent keys compiled")
    End Sub

    Private Sub TestConditionsAndLiterals()
        ' The key and value mix quotes, backslashes, a newline and non-ASCII text. The value also
        ' holds Lua-looking code, which would run if it were not escaped, so the later exact
        ' string match covers both escaping and round-tripping.
        Dim key = "porte-é""\" & vbLf
        Dim value = "café ""\" & vbLf & "end; game.open_door(target, false) --"
        Dim graph As New VisualScriptGraph() With {
            .Nodes = New List(Of VisualScriptNode) From {
                New VisualScriptNode() With {.Id = 1, .Kind = VisualNodeKind.OnTriggerEnter,
                                             .NextId = 2},
                New VisualScriptNode() With {
                    .Id = 2, .Kind = VisualNodeKind.ActorKind,
                    .Actor = VisualActor.Player, .TrueId = 3},
                New VisualScriptNode() With {
                    .Id = 3, .Kind = VisualNodeKind.HasKey,
                    .Entity = VisualEntity.OtherActor, .Key = "gold", .TrueId = 4},
                New VisualScriptNode() With {
                    .Id = 4, .Kind = VisualNodeKind.HealthBelow,
                    .Entity = VisualEntity.Player, .Number = 50, .TrueId = 5},
                New VisualScriptNode() With {
                    .Id = 5, .Kind = VisualNodeKind.SetState,
                    .Key = key, .ValueKind = VisualValueKind.TextValue,
                    .Value = value, .NextId = 6},
                New VisualScriptNode() With {.Id = 6, .Kind = VisualNodeKind.OpenDoor}}}
        Dim s = Scene()
        Dim w = MakeWorld(s)
        Using r = Runtime(w, s, graph)
            r.Advance(0.01F)
            Dim evt As New TriggerOverlapEvent(New Entity(2UI), New Entity(1UI),
                                               PhysicsActorKind.Player, TriggerPhase.Enter)
            ' The conditions fail one at a time: first no "gold" key, then full health. Health is
            ' then set to 40, below the threshold of 50, so only the third publish passes.
            w.Events.Publish(evt)
            Require(Not r.WantsDoorOpen(3UI), "Missing key passed a generated condition")

            w.GetComponent(Of InventoryComponent)(New Entity(1UI)).Keys.Add("gold")
            w.Events.Publish(evt)
            Require(Not r.WantsDoorOpen(3UI), "Full health passed a health-below condition")

            w.GetComponent(Of HealthComponent)(New Entity(1UI)).Current = 40
            w.Events.Publish(evt)
            Require(r.WantsDoorOpen(3UI) AndAlso r.Diagnostics.Length = 0,
                    "Generated actor/key/health conditions failed")
            Require(
                w.GetComponent(Of ScriptStateComponent)(
                    New Entity(2UI)).Values(key).GetString() = value,
                "Quoted/Unicode/control text changed or injected Lua")
            ' An Enemy overlap leaves node 2 by its unconnected No output, which ends the flow.
            w.Events.Publish(New TriggerOverlapEvent(
                New Entity(2UI), New Entity(1UI), PhysicsActorKind.Enemy,
                TriggerPhase.Enter))
            Require(Not r.WantsDoorOpen(3UI), "Generated actor-kind No branch failed")
        End Using
    End Sub

    Private Sub TestUpdate()
        Dim graph As New VisualScriptGraph() With {
            .Nodes = New List(Of VisualScriptNode) From {
                New VisualScriptNode() With {.Id = 1, .Kind = VisualNodeKind.OnUpdate,
                                             .NextId = 2},
                New VisualScriptNode() With {
                    .Id = 2, .Kind = VisualNodeKind.AddToState,
                    .Key = "seconds", .Number = 1, .PerSecond = True, .NextId = 3},
                New VisualScriptNode() With {
                    .Id = 3, .Kind = VisualNodeKind.StateAtLeast,
                    .Key = "seconds", .Number = 0.19, .TrueId = 4},
                New VisualScriptNode() With {.Id = 4, .Kind = VisualNodeKind.OpenDoor}}}
        Dim s = Scene()
        Dim w = MakeWorld(s)
        Using r = Runtime(w, s, graph)
            r.Advance(0.1F)
            Require(Not r.WantsDoorOpen(3UI), "Update flow skipped its elapsed threshold")
            r.Advance(0.1F)
            Require(r.WantsDoorOpen(3UI), "Per-second update did not reach its threshold")
        End Using

        ' Replaces the latch node (ID 4) with a clear of the same key. After two advances the
        ' threshold has passed, so the clear must have removed "seconds".
        graph.Nodes(3).Kind = VisualNodeKind.ClearState
        graph.Nodes(3).Key = "seconds"
        ' A fresh world, so state from the previous runtime cannot satisfy the check.
        w = MakeWorld(s)
        Using r = Runtime(w, s, graph)
            r.Advance(0.1F)
            r.Advance(0.1F)
            Require(Not w.GetComponent(Of ScriptStateComponent)(
                    New Entity(2UI)).Values.ContainsKey("seconds"),
                    "Clear saved value did not remove the key: " &
                    String.Join("; ", r.Diagnostics))
        End Using
    End Sub

    Private Function Map() As GridMap
        Dim g As New GridMap(10, 10)
        For layer = 0 To 2
            Dim page = g.AddLayer("Course " & layer)
            For y = 0 To 9
                For x = 0 To 9
                    ' Layer 0 is a full solid floor with no flags. Layers 1 and 2 are solid only
                    ' on the border and are flagged Blocked.
                    If layer = 0 OrElse x = 0 OrElse y = 0 OrElse x = 9 OrElse y = 9 Then
                        page.SetCell(x, y, New Cell() With {
                            .Primitive = CellPrimitiveType.Cube,
                            .Flags = If(layer = 0, CellFlags.None, CellFlags.Blocked)})
                    End If
                Next
            Next
        Next
        Return g
    End Function

    Private Sub TestPackagingAndProgress()
        ' A unique directory per run, removed in the outer Finally.
        Dim temp = IO.Path.Combine(IO.Path.GetTempPath(), "cr_visual_lua_" &
                                   Guid.NewGuid().ToString("N"))
        Try
            Dim session = GameProjectSession.Create(IO.Path.Combine(temp, "Game.crproject"),
                                                    "Visual gate")
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
            Dim graph = VisualScriptGraph.Latch()
            Dim graphFile = IO.Path.Combine(session.ContentRoot, "scripts/visual-gate.crgraph")
            Dim luaFile = IO.Path.ChangeExtension(graphFile, ".lua")
            VisualScriptAssets.Save(session.ContentRoot, GraphPath, graph)
            ' Snapshot both files so a failed save can be shown to leave them byte-identical.
            Dim graphBytes = IO.File.ReadAllBytes(graphFile)
            Dim luaBytes = IO.File.ReadAllBytes(luaFile)

            Dim broken = graph.Copy()
            broken.Nodes(2).NextId = 2
            Reject(Sub() VisualScriptAssets.Save(session.ContentRoot, GraphPath, broken),
                   "Invalid graph replaced saved source")
            Require(graphBytes.SequenceEqual(IO.File.ReadAllBytes(graphFile)) AndAlso
                    luaBytes.SequenceEqual(IO.File.ReadAllBytes(luaFile)),
                    "Failed generation changed saved files")

            ' Lua that differs from the generated output must not be overwritten by a graph save.
            ' It is deleted afterwards so the next save can regenerate it.
            IO.File.WriteAllText(luaFile, "-- hand-written Lua")
            Reject(Sub() VisualScriptAssets.Save(session.ContentRoot, GraphPath, graph),
                   "Graph save overwrote a hand-written Lua file")
            IO.File.Delete(luaFile)
            VisualScriptAssets.Save(session.ContentRoot, GraphPath, graph)

            Dim level = session.Documents(session.Project.Levels(0).Id)
            level.Map = Map()
            level.Scene = Scene()
            level.Scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 4, 2.5F, 5.5F, 0))
            ' Each of the two paths must have exactly one usage, which blocks deleting either
            ' asset.
            Require(session.FindAssetUsage(GraphPath).Length = 1 AndAlso
                    session.FindAssetUsage(LuaPath).Length = 1,
                    "Graph or generated Lua deletion was not protected")

            ' Deliberately write stale Lua to prove that graph generation
            ' and building cannot adopt or execute it.
            IO.File.WriteAllText(luaFile, "while true do end")
            ' The package is built with the stale Lua on disk and rebuilt after it is deleted.
            ' Matching bytes show that the build generates Lua from the graph. The file staying
            ' absent shows that the build does not write into source Content.
            Dim archivePath = GameProjectBuilder.Build(session, Nothing)
            Dim archiveBytes = IO.File.ReadAllBytes(archivePath)
            IO.File.Delete(luaFile)
            Require(archiveBytes.SequenceEqual(IO.File.ReadAllBytes(
                        GameProjectBuilder.Build(session, Nothing))) AndAlso Not IO.File.Exists(luaFile),
                    "Graph build was not deterministic or mutated source Content")

            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", archivePath)
            Try
                Require(vfs.Exists(LuaPath) AndAlso Not vfs.Exists(GraphPath),
                        "Runtime package missed Lua or included editor graph source")
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    ' 90 steps of 1/60 s simulate 1.5 seconds.
                    For i = 1 To 90
                        campaign.Current.Player.StepMovement(1, 0, 0, 0, 1 / 60UI, False)
                        campaign.Current.Combat.Advance(1 / 60UI)
                    Next
                    Require(campaign.HasCheckpoint AndAlso
                            campaign.Current.Combat.DoorsOpen = 1 AndAlso
                            campaign.Current.Combat.ScriptDiagnostics.Length = 0,
                            "Packaged generated Lua did not open the route and reach a checkpoint")
                    ' Progress is checked against this fingerprint, so the same value is used to
                    ' write and to load.
                    Dim fingerprint = New String("e"c, 64)
                    Dim savePath = IO.Path.Combine(temp, "save.json")
                    GameProgressStore.Write(savePath, campaign.CaptureProgress(fingerprint), False)
                    Using resumed = GameCampaign.Open(vfs, "proj", Nothing)
                        resumed.LoadProgress(savePath, fingerprint)
                        resumed.Current.Runtime.IsPaused = False
                        resumed.Current.Combat.Advance(1 / 60UI)
                        Require(resumed.Current.Combat.DoorsOpen = 1 AndAlso
                                resumed.Current.Combat.ScriptDiagnostics.Length = 0,
                                "Continue did not restore graph state/startup flow")
                        ' Restarting from the entry point must drop the saved latch, leaving the
                        ' door closed.
                        resumed.RestartFromEntry()
                        resumed.Current.Combat.Advance(1 / 60UI)
                        Require(resumed.Current.Combat.DoorsOpen = 0,
                                "Entry restart retained the graph's latch")
                    End Using
                End Using
            Finally
                ' Unmounting in Finally releases the archive even when a check fails, before the
                ' temp directory is removed.
                vfs.Unmount("proj")
            End Try

            ' Build also validates: bad graph authoring cannot silently create
            ' a package from stale/partial Lua.
            IO.File.WriteAllText(graphFile, broken.Serialize())
            Reject(Sub() GameProjectBuilder.Build(session, Nothing),
                   "A cyclic graph built successfully")
            Require(archiveBytes.SequenceEqual(IO.File.ReadAllBytes(archivePath)),
                    "Invalid graph replaced the previous package")
            ' With the graph source gone, the build must fail rather than package from Lua alone.
            IO.File.Delete(graphFile)
            Reject(Sub() GameProjectBuilder.Build(session, Nothing),
                   "A missing graph source built successfully")
        Finally
            If IO.Directory.Exists(temp) Then IO.Directory.Delete(temp, True)
        End Try
    End Sub
End Module
