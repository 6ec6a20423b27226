' Exercises the Lua scripting support end to end: script lifecycle and trigger callbacks, failure
' isolation and sandboxing, door release rules, and packaging plus save/restore of script state.
' Each check builds a fresh level run from a 10x10 grid map and a three-entity scene, where a
' pressure plate's script targets a door. Tests drive the run by stepping the player and advancing
' the combat session in lockstep. Failures surface as exceptions prefixed "Lua:", thrown by
' Require or Reject.
Imports System.Diagnostics
Imports System.IO
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid

Friend Module ScriptChecks
    ''' <summary>
    ''' Fixed frame length of 1/60 s, used for both player movement and script advance, so 48 steps
    ''' equal 0.8 s of simulated time.
    ''' </summary>
    Private Const StepTime As Single = 1.0F / 60.0F
    ''' <summary>
    ''' Same path serves as ScriptComponent.Asset, as the key into the source dictionary given to
    ''' CombatSession, and as the packaged VFS path.
    ''' </summary>
    Private Const Asset As String = "proj:/scripts/gate.lua"
    ''' <summary>
    ''' Reference script: asserts scene facts on start and counts starts in persisted state. It
    ''' latches the door open on the first Player enter and records stay, exit and stop callbacks.
    ''' </summary>
    Private ReadOnly Latch As String = String.Join(vbLf, {
        "local saved = state",
        "function on_start()",
        "  assert(game.version == 1 and game.entity(self).x == 2.5)",
        "  assert(game.entity(game.find('Player Spawn')).health == 100)",
        "  assert(not game.has_key(game.find('Player Spawn'), 'missing'))",
        "  saved.starts = (saved.starts or 0) + 1",
        "  game.open_door(target, saved.opened == true)",
        "end",
        "function on_trigger_enter(event)",
        "  assert(event.trigger == self and event.kind == 'Player')",
        "  state.enters = (state.enters or 0) + 1",
        "  state.opened = true; game.open_door(target, true)",
        "end",
        "function on_trigger_stay(event) state.stays = (state.stays or 0) + 1 end",
        "function on_trigger_exit(event) state.exits = (state.exits or 0) + 1 end",
        "function on_stop() state.stopped = true end"
    })

    ''' <summary>
    ''' Order has no data dependency; each test creates and disposes its own runs.
    ''' </summary>
    Sub Run()
        TestLifecycle()
        TestFailures()
        TestSafeClosure()
        TestPackageAndProgress()
        Console.WriteLine("Lua checks: OK")
    End Sub

    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("Lua: " & message)
    End Sub

    ''' <summary>
    ''' Layer 0 fills all 10x10 cells; layers 1 and 2 hold only the border ring, flagged Blocked.
    ''' </summary>
    Private Function Map() As GridMap
        ' Map used by every run and by the packaged project; the inner ring of layer 0 is open
        ' floor for the player to walk.
        Dim result As New GridMap(10, 10)
        For level = 0 To 2
            Dim grid = result.AddLayer("Course " & level)
            For y = 0 To 9
                For x = 0 To 9
                    If level = 0 OrElse x = 0 OrElse y = 0 OrElse x = 9 OrElse y = 9 Then
                        grid.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube, .Flags = If(level = 0, CellFlags.None, CellFlags.Blocked)})
                    End If
                Next
            Next
        Next
        Return result
    End Function

    Private Function Scene() As Scene
        ' Entity 1 is the player spawn, entity 2 the scripted plate at y 3.5, entity 3 the
        ' trigger-activated door at y 4.25. The spawn sits at index 0 and the plate at index 1 of
        ' Entities, which TestFailures relies on.
        Dim result As New Scene("Lua checks")
        result.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1UI, 2.5F, 1.5F, 0))
        Dim observer = GameplayAuthoring.CreateItem(GameplayItemKind.PressurePlate, 2UI, 2.5F, 3.5F, 0)
        observer.Components("ScriptComponent") = New ScriptComponent With {.Asset = Asset, .TargetDoorId = 3UI}
        result.Entities.Add(observer)
        Dim door = GameplayAuthoring.CreateItem(GameplayItemKind.Door, 3UI, 2.5F, 4.25F, 0)
        door.Components("DoorComponent") = New DoorComponent With {.Activation = DoorActivation.Trigger}
        result.Entities.Add(door)
        Return result
    End Function

    ''' <summary>
    ''' The player starts at the spawn position (2.5, 1.5). Every script referencing Asset receives
    ''' the given source, so several scripted entities share one text.
    ''' </summary>
    Private Function Start(source As String, Optional sceneValue As Scene = Nothing) As GameLevelRun
        sceneValue = If(sceneValue, Scene())
        Dim gridMap = Map()
        Dim engine As New EngineRuntime()
        engine.CreateAndActivateWorld("Lua", sceneValue)
        Dim player As New GridPlayerController(gridMap, 2.5F, 1.5F, 0, 0.0F, 0.0F, Nothing, Nothing)
        Return New GameLevelRun(
            New PackagedLevel(sceneValue, gridMap, Nothing, Nothing), engine, player,
            New CombatSession(engine, gridMap, player, New Dictionary(Of String, String) From {{Asset, source}}, Nothing))
    End Function

    Private Function State(run As GameLevelRun) As Dictionary(Of String, JsonElement)
        ' Script state lives on the plate entity (id 2); the returned dictionary is empty until a
        ' script commits a value.
        Return run.Runtime.Worlds.ActiveWorld.World.GetComponent(Of ScriptStateComponent)(New Entity(2UI)).Values
    End Function

    Private Function Door(run As GameLevelRun) As DoorComponent
        Return run.Runtime.Worlds.ActiveWorld.World.GetComponent(Of DoorComponent)(New Entity(3UI))
    End Function

    Private Sub Move(run As GameLevelRun, forward As Single, steps As Integer)
        For index = 1 To steps
            ' Player moves first, then scripts see the resulting overlap in the same frame.
            run.Player.StepMovement(forward, 0.0F, 0.0F, 0.0F, StepTime, False)
            run.Combat.Advance(StepTime)
        Next
    End Sub

    Private Sub TestLifecycle()
        Dim run = Start(Latch)
        Dim world = run.Runtime.Worlds.ActiveWorld.World
        Try
            ' Construction and a paused advance must not run on_start, so state stays empty.
            Require(State(run).Count = 0, "Run construction executed Lua")
            run.Runtime.IsPaused = True
            run.Combat.Advance(StepTime)
            Require(State(run).Count = 0, "Paused session executed Lua")
            run.Runtime.IsPaused = False
            ' 48 forward steps carry the player from y 1.5 onto the plate, firing start, enter and
            ' stay callbacks.
            Move(run, 1.0F, 48)
            Require(run.Combat.ScriptDiagnostics.Length = 0 AndAlso Door(run).IsOpen AndAlso
                    State(run)("starts").GetInt32() = 1 AndAlso State(run)("enters").GetInt32() = 1 AndAlso
                    State(run)("stays").GetInt32() > 0, "Lifecycle/overlap did not open the scripted door: " & String.Join("; ", run.Combat.ScriptDiagnostics))
            Dim before = JsonSerializer.Serialize(State(run))
            ' Enter event whose trigger is the door (3), not the plate, so the script's
            ' subscription must ignore it and the serialized state must not change.
            world.Events.Publish(New TriggerOverlapEvent(New Entity(3UI), New Entity(1UI), PhysicsActorKind.Player, TriggerPhase.Enter))
            Require(before = JsonSerializer.Serialize(State(run)), "Another entity's trigger reached the script")
            run.Runtime.IsPaused = True
            run.Combat.Advance(StepTime)
            Require(before = JsonSerializer.Serialize(State(run)), "Pause advanced script state")
            run.Runtime.IsPaused = False
            ' Another 45 steps take the player off the plate; the door must stay open because the
            ' script latched it, and exactly one exit is recorded.
            Move(run, 1.0F, 45)
            Require(Door(run).IsOpen AndAlso State(run)("exits").GetInt32() = 1, "Latched door closed or exit was lost")

            ' Round trip: serialize the scene, snapshot live ECS state into the copy,
            ' re-serialize, and instantiate into a new world; the latched "opened" flag must
            ' survive.
            Dim copy = SceneSerializer.Deserialize(JsonSerializer.Serialize(run.Level.Scene))
            SceneEcsBridge.Snapshot(world, copy)
            Dim restored As New TaldaNex.Engine.Core.ECS.World()
            SceneEcsBridge.Instantiate(restored, SceneSerializer.Deserialize(JsonSerializer.Serialize(copy)))
            Require(restored.GetComponent(Of ScriptStateComponent)(New Entity(2UI)).Values("opened").GetBoolean(), "Script state did not roundtrip")

            ' Dispose must deliver on_stop and detach event handlers; state is still readable
            ' afterwards through the world captured earlier.
            run.Dispose()
            Require(State(run)("stopped").GetBoolean(), "on_stop was not delivered")
            Dim entered = State(run)("enters").GetInt32()
            world.Events.Publish(New TriggerOverlapEvent(New Entity(2UI), New Entity(1UI), PhysicsActorKind.Player, TriggerPhase.Enter))
            Require(State(run)("enters").GetInt32() = entered, "Disposed script subscription leaked")
        Finally
            ' Second Dispose after the explicit one, so disposal must tolerate repeated calls.
            run.Dispose()
        End Try
    End Sub

    Private Sub TestFailures()
        ' Each source fails in a different way: endless loops at top level, in on_start and in
        ' on_update; a table stored in state; 33 state keys; a raised error after a door change;
        ' and opening the script's own entity instead of its target.
        Dim sources = {
            "while true do end",
            "function on_start() while true do end end",
            "function on_update(dt) game.open_door(target, true); state.bad = true; while true do end end",
            "function on_start() state.bad = {}; end",
            "function on_start() for i=1,33 do state[tostring(i)] = i end end",
            "function on_start() game.open_door(target, true); error('broken') end",
            "function on_start() game.open_door(self, true) end"
        }
        For Each source In sources
            Using run = Start(source)
                Dim timer = Stopwatch.StartNew()
                run.Combat.Advance(StepTime)
                ' Each failure must end within 2 s with one diagnostic and no committed state or
                ' door change, so side effects made before the failure are rolled back.
                Require(timer.Elapsed < TimeSpan.FromSeconds(2) AndAlso run.Combat.ScriptDiagnostics.Length = 1 AndAlso
                        Not Door(run).IsOpen AndAlso State(run).Count = 0,
                        "A script failure hung, partially committed, or lacked diagnostics: " & source)
                run.Combat.Advance(StepTime)
                ' A second frame adds no diagnostic, so a failed script is not run again.
                Require(run.Combat.ScriptDiagnostics.Length = 1, "A failed script retried every frame")
            End Using
        Next

        ' Sandbox probe: each listed global must be nil, including string and coroutine; only then
        ' does the script record success.
        Using run = Start("function on_start() assert(io == nil and os == nil and debug == nil and clr == nil and require == nil and load == nil and dofile == nil and coroutine == nil and string == nil and collectgarbage == nil); state.safe = true end")
            run.Combat.Advance(StepTime)
            Require(run.Combat.ScriptDiagnostics.Length = 0 AndAlso State(run)("safe").GetBoolean(), "Sandbox exposes prohibited libraries")
        End Using

        ' Runaway loop inside a trigger callback must be stopped and its earlier state write and
        ' door request discarded, like failures in on_start.
        Using run = Start("function on_trigger_enter(e) state.bad = true; game.open_door(target, true); while true do end end")
            Move(run, 1.0F, 48)
            Require(run.Combat.ScriptDiagnostics.Length = 1 AndAlso State(run).Count = 0 AndAlso Not Door(run).IsOpen,
                    "Runaway trigger callback escaped limits or committed partial changes")
        End Using

        Dim failureScene = Scene()
        ' Second plate (id 4) with the same asset; the shared source loops only for entity 2, so
        ' entity 4 must still commit "good" while one diagnostic is reported.
        Dim second = GameplayAuthoring.CreateItem(GameplayItemKind.PressurePlate, 4UI, 5.5F, 3.5F, 0)
        second.Components("ScriptComponent") = New ScriptComponent With {.Asset = Asset, .TargetDoorId = 3UI}
        failureScene.Entities.Add(second)
        Using run = Start("function on_start() if self == 2 then while true do end else state.good = true end end", failureScene)
            run.Combat.Advance(StepTime)
            Require(run.Combat.ScriptDiagnostics.Length = 1 AndAlso
                    run.Runtime.Worlds.ActiveWorld.World.GetComponent(Of ScriptStateComponent)(New Entity(4UI)).Values("good").GetBoolean(),
                    "One failing script stopped another instance")
        End Using

        Dim disabledScene = Scene()
        ' Entities(1) is the plate; disabling its ScriptComponent must prevent even a top-level
        ' endless loop from running or producing diagnostics.
        DirectCast(DirectCast(disabledScene.Entities(1).Components, Dictionary(Of String, Object))("ScriptComponent"), ScriptComponent).Enabled = False
        Using run = Start("while true do end", disabledScene)
            run.Combat.Advance(StepTime)
            Require(State(run).Count = 0 AndAlso run.Combat.ScriptDiagnostics.Length = 0, "Disabled script ran")
        End Using
    End Sub

    Private Sub TestSafeClosure()
        ' Script opens on enter and asks to close on exit.
        Using run = Start("function on_trigger_enter(e) game.open_door(target, true) end function on_trigger_exit(e) game.open_door(target, false) end")
            ' After 66 steps the player has left the plate but stands past y 4.2, inside the door
            ' at 4.25, so the close request must not take effect while the doorway is occupied.
            Move(run, 1.0F, 66)
            Require(DirectCast(run.Player, GridBodyController).Y > 4.2F AndAlso Door(run).IsOpen, "Script closed a door through its departing player")
            ' 14 more steps clear the doorway, and the pending close request then applies.
            Move(run, 1.0F, 14)
            Require(Not Door(run).IsOpen, "Released script request kept the clear door open")
        End Using
    End Sub

    Private Sub TestPackageAndProgress()
        ' Unique temp root per run; the outer Finally deletes it even when a check fails.
        Dim root = Path.Combine(Path.GetTempPath(), "cr_lua_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = GameProjectSession.Create(Path.Combine(root, "Game.crproject"), "Lua gate")
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
            Directory.CreateDirectory(Path.Combine(session.ContentRoot, "scripts"))
            Dim scriptFile = Path.Combine(session.ContentRoot, "scripts/gate.lua")
            File.WriteAllText(scriptFile, Latch)
            ' Unreferenced script kept on disk to check that packaging includes only referenced
            ' Lua.
            File.WriteAllText(Path.Combine(session.ContentRoot, "scripts/unused.lua"), "unused")
            Dim document = session.Documents(session.Project.Levels(0).Id)
            document.Map = Map()
            document.Scene = Scene()
            ' Checkpoint at y 5.5 lies beyond the door, so reaching it needs the scripted door
            ' open.
            document.Scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 4UI, 2.5F, 5.5F, 0))
            Require(session.FindAssetUsage(Asset).Length = 1, "Referenced Lua asset was not protected")
            Dim package = GameProjectBuilder.Build(session, Nothing)
            Dim first = File.ReadAllBytes(package)
            ' A second build must match the first byte for byte.
            Require(first.SequenceEqual(File.ReadAllBytes(GameProjectBuilder.Build(session, Nothing))), "Script package was not deterministic")
            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", package)
            Try
                Require(vfs.Exists(Asset) AndAlso Not vfs.Exists("proj:/scripts/unused.lua"), "Script packaging missed dependencies or included unused Lua")
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    ' 90 steps walk over the plate, through the door and onto the checkpoint.
                    Move(campaign.Current, 1.0F, 90)
                    Require(campaign.HasCheckpoint AndAlso Door(campaign.Current).IsOpen, "Scripted route/checkpoint failed")
                    ' Checkpoint restart reruns on_start with the saved state, so starts becomes 2
                    ' and saved.opened reopens the door.
                    campaign.Restart()
                    campaign.Current.Combat.Advance(StepTime)
                    Require(State(campaign.Current)("opened").GetBoolean() AndAlso State(campaign.Current)("starts").GetInt32() = 2 AndAlso
                            Door(campaign.Current).IsOpen, "Checkpoint restart lost script state or reran the wrong lifecycle")
                    ' Same value is passed to capture, load and validate so they agree.
                    Dim canonical = New String("d"c, 64)
                    Dim progress = campaign.CaptureProgress(canonical)
                    Dim saveFile = Path.Combine(root, "save.json")
                    GameProgressStore.Write(saveFile, progress, False)
                    Dim restoredScene As Scene
                    Using restoredCampaign = GameCampaign.Open(vfs, "proj", Nothing)
                        restoredCampaign.LoadProgress(saveFile, canonical)
                        ' The loaded checkpoint shows one start, so loading alone must not execute
                        ' on_start.
                        Require(State(restoredCampaign.Current)("starts").GetInt32() = 1, "Continue validation executed Lua")
                        ' Loaded runs start paused here; unpausing lets the next advance run
                        ' on_start, which reopens the door from saved.opened.
                        restoredCampaign.Current.Runtime.IsPaused = False
                        restoredCampaign.Current.Combat.Advance(StepTime)
                        Require(Door(restoredCampaign.Current).IsOpen AndAlso State(restoredCampaign.Current)("opened").GetBoolean(),
                                "Continue lost the scripted latch")
                        ' Restart from the level entry discards script state, so the door stays
                        ' closed and "opened" is absent.
                        restoredCampaign.RestartFromEntry()
                        restoredCampaign.Current.Combat.Advance(StepTime)
                        Require(Not Door(restoredCampaign.Current).IsOpen AndAlso Not State(restoredCampaign.Current).ContainsKey("opened"), "Entry restart retained Lua state")
                    End Using
                    restoredScene = SceneSerializer.Deserialize(progress.Checkpoint.SceneJson)
                    Dim restoredWorld As New TaldaNex.Engine.Core.ECS.World()
                    SceneEcsBridge.Instantiate(restoredWorld, restoredScene)
                    ' Checkpoint scene altered to point the plate's script at another asset path;
                    ' ValidateProgress must refuse it with InvalidDataException.
                    restoredWorld.GetComponent(Of ScriptComponent)(New Entity(2UI)).Asset = "proj:/scripts/forged.lua"
                    SceneEcsBridge.Snapshot(restoredWorld, restoredScene)
                    progress.Checkpoint.SceneJson = JsonSerializer.Serialize(restoredScene)
                    Reject(Sub() campaign.ValidateProgress(progress, canonical), "Forged script settings were accepted")
                End Using
            Finally
                ' Unmount before rebuilding so the package file is not held by the VFS.
                vfs.Unmount("proj")
            End Try

            File.WriteAllText(scriptFile, "function bad(")
            Reject(Sub() GameProjectBuilder.Build(session, Nothing), "Invalid Lua syntax built successfully")
            ' A failed build must leave the previous package bytes untouched.
            Require(first.SequenceEqual(File.ReadAllBytes(package)), "Invalid script replaced the last working package")
            File.Delete(scriptFile)
            Reject(Sub() GameProjectBuilder.Build(session, Nothing), "Missing Lua asset built successfully")
            ' 32 KiB plus one byte of whitespace must exceed the allowed script size.
            File.WriteAllText(scriptFile, New String(" "c, 32 * 1024 + 1))
            Reject(Sub() GameProjectBuilder.Build(session, Nothing), "Oversized Lua asset built successfully")
        Finally
            If Directory.Exists(root) Then Directory.Delete(root, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only InvalidDataException counts as the expected rejection; other exceptions propagate, and
    ''' normal completion fails the check.
    ''' </summary>
    Private Sub Reject(action As Action, message As String)
        Try
            action()
        Catch ex As InvalidDataException
            Return
        End Try
        Throw New Exception("Lua: " & message)
    End Sub
End Module
