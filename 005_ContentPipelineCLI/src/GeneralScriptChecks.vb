Imports System.IO
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Rendering.Grid

''' <summary>Executes the general Lua transaction/signal/persistence regression suite.</summary>
Friend Module GeneralScriptChecks
    Private Const Asset = "proj:/scripts/general.lua"

    ''' <summary>Runs every general scripting regression.</summary>
    Public Sub Run()
        TestTransactions()
        TestSignals()
        TestGeneratedActions()
        TestPackagedProgress()
        Console.WriteLine("General script checks: OK")
    End Sub

    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("General scripts: " & message)
    End Sub

    ''' <summary>
    ''' The 10x10 floor sets the map bounds used by the out-of-range position cases.
    ''' </summary>
    Private Function Map() As GridMap
        Dim value = New GridMap(10, 10)
        Dim floor = value.AddLayer("Floor")
        For y = 0 To 9
            For x = 0 To 9
                floor.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube})
            Next
        Next
        Return value
    End Function

    Private Function Scene() As Scene
        Dim value = New Scene("General scripts")
        value.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 2.5F, 1.5F, 0))
        value.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Entity, 2, 2.5F, 3.5F, 0))
        Dim marker = New SceneEntity With {.Id = 3, .Name = "Marker"}
        marker.Components("TransformComponent") = New Dictionary(Of String, Object) From {{"px", 5.5F}, {"py", 3.5F}, {"pz", 0}}
        marker.Components("SpriteComponent") = New Dictionary(Of String, Object) From {{"texturePath", "proj:/sprites/key.bmp"}, {"size", 1}}
        value.Entities.Add(marker)
        ' Entities(1) is the item with Id 2, which is the scripted entity. "ruby" must be in
        ' ManagedKeys for set_key to accept it.
        value.Entities(1).Components("ScriptComponent") = New ScriptComponent With {.Asset = Asset, .Bindings = New Dictionary(Of String, UInteger) From {{"marker", 3UI}}, .ManagedKeys = New List(Of String) From {"ruby"}}
        Return value
    End Function

    Private Function World(sceneValue As Scene) As World
        Dim value = New World()
        SceneEcsBridge.Instantiate(value, sceneValue)
        Return value
    End Function

    ''' <summary>
    ''' The default Id 2 is the entity that carries the general script.
    ''' </summary>
    Private Function State(world As World, Optional id As UInteger = 2UI) As Dictionary(Of String, JsonElement)
        Return world.GetComponent(Of ScriptStateComponent)(New Entity(id)).Values
    End Function

    Private Sub TestTransactions()
        Dim sceneValue = Scene()
        Dim worldValue = World(sceneValue)
        Dim committed = New List(Of ScriptChanges)()
        Dim source =
            "function on_start()" & vbLf &
            "local p=game.find('Player Spawn'); local m=game.ref('marker')" & vbLf &
            "game.damage(p,20); game.heal(p,5); assert(game.read(p,'health')==85)" & vbLf &
            "game.add_ammo(p,-10); assert(game.entity(p).ammo==26)" & vbLf &
            "game.set_key(p,'ruby',true); assert(game.has_key(p,'ruby')); game.set_key(p,'ruby',false); assert(not game.has_key(p,'ruby')); game.set_key(p,'ruby',true)" & vbLf &
            "game.set_position(m,5,3.5,0); assert(game.read(m,'x')==5); game.set_position(m,5.5,3.5,0)" & vbLf &
            "game.set_visible(m,false); game.move(m,0.5,0,0.3); game.set_sprite_size(m,1.5)" & vbLf &
            "assert(game.entity(m).x==6 and not game.read(m,'visible'))" & vbLf &
            "game.message('Supplies restored'); game.play_sound('Pickup',p); state.ok=true" & vbLf &
            "end"
        Using runtime As New ScriptRuntime(worldValue, sceneValue, New Dictionary(Of String, String) From {{Asset, source}}, Nothing, 0UI, Map(), Nothing)
            AddHandler runtime.ChangesCommitted, Sub(value) committed.Add(value)
            runtime.Advance(0.01F)
            ' The asserts inside Lua read values that are not yet committed, so any failed
            ' read-your-writes check also shows up as a diagnostic.
            Require(runtime.Diagnostics.Length = 0 AndAlso State(worldValue)("ok").GetBoolean(), "General API/read-your-writes failed: " & String.Join("; ", runtime.Diagnostics))
            Require(worldValue.GetComponent(Of HealthComponent)(New Entity(1UI)).Current = 85.0F AndAlso worldValue.GetComponent(Of WeaponComponent)(New Entity(1UI)).ReserveAmmo = 26, "Health/ammo did not commit")
            ' The marker goes to x 5, back to 5.5, then moves 0.5, ending at 6.0.
            Require(worldValue.GetComponent(Of InventoryComponent)(New Entity(1UI)).HasKey("ruby") AndAlso Not worldValue.GetComponent(Of SpriteComponent)(New Entity(3UI)).Visible AndAlso worldValue.GetComponent(Of TransformComponent)(New Entity(3UI)).Px = 6.0F, "Inventory/appearance/position did not commit")
            ' All of the callback's effects, including the message and the single sound, must
            ' arrive in one commit.
            Require(committed.Count = 1 AndAlso committed(0).Message = "Supplies restored" AndAlso committed(0).Sounds.Count = 1, "Message/audio effects were not committed together")
            Dim visuals = SceneActorVisuals.Build(worldValue, 0UI, Nothing)
            ' A hidden sprite must be left out of the render list entirely.
            Require(Not visuals.Any(Function(actor) actor.TexturePath = "proj:/sprites/key.bmp"), "Hidden sprite still reached rendering")
        End Using

        ' Every entry must make on_start fail as a whole. 'undeclared' is not in ManagedKeys, and
        ' x=1000 lies outside the 10x10 map.
        Dim invalidCalls = {
            "game.damage(p,20); game.add_ammo(p,10); game.set_visible(m,false); game.message('bad'); error('rollback')",
            "game.damage(p,20); game.move(p,1,0,0)",
            "game.damage(p,20); game.set_key(p,'undeclared',true)",
            "game.damage(p,100); game.heal(p,10)",
            "for i=1,33 do game.heal(p,1) end",
            "game.damage(p,20); game.set_position(m,1000,0,0)",
            "game.damage(p,20); while true do end"}
        For Each invalidCall In invalidCalls
            ' A new scene and world for every case keep one failure from leaking into the next.
            sceneValue = Scene()
            worldValue = World(sceneValue)
            committed.Clear()
            source = "function on_start() local p=game.find('Player Spawn'); local m=game.ref('marker'); state.partial=true; " & invalidCall & " end"
            Using runtime As New ScriptRuntime(worldValue, sceneValue, New Dictionary(Of String, String) From {{Asset, source}}, Nothing, 0UI, Map(), Nothing)
                AddHandler runtime.ChangesCommitted, Sub(value) committed.Add(value)
                runtime.Advance(0.01F)
                ' The script sets state.partial before the failing call, so an empty state proves
                ' that state writes roll back along with effects. Exactly one diagnostic is
                ' expected per case.
                Require(runtime.Diagnostics.Length = 1 AndAlso State(worldValue).Count = 0 AndAlso committed.Count = 0, "Failed callback committed effects/state: " & invalidCall)
                ' These are the untouched starting values: 100 health and 36 reserve ammo. They
                ' follow from the first test, where 100-20+5 gives 85 and 36-10 gives 26.
                Require(worldValue.GetComponent(Of HealthComponent)(New Entity(1UI)).Current = 100.0F AndAlso worldValue.GetComponent(Of WeaponComponent)(New Entity(1UI)).ReserveAmmo = 36 AndAlso worldValue.GetComponent(Of SpriteComponent)(New Entity(3UI)).Visible, "Failed commands partially mutated the world")
            End Using
        Next
    End Sub

    Private Sub TestSignals()
        Dim sceneValue = Scene()
        ' The sender is entity 2, and the marker (entity 3) becomes the receiver.
        DirectCast(sceneValue.Entities(1).Components("ScriptComponent"), ScriptComponent).Bindings("receiver") = 3UI
        sceneValue.Entities(2).Components("ScriptComponent") = New ScriptComponent With {.Asset = "proj:/scripts/receiver.lua"}
        Dim worldValue = World(sceneValue)
        Dim sources = New Dictionary(Of String, String) From {
            {Asset, "function on_start() if not state.sent then game.send(game.ref('receiver'),'count',2); state.sent=true end end"},
            {"proj:/scripts/receiver.lua", "function on_signal(e) state.count=(state.count or 0)+e.value; state.sender=e.sender; game.send(self,'count',1) end"}
        }
        Using runtime As New ScriptRuntime(worldValue, sceneValue, sources, Nothing, 0UI, Map(), Nothing)
            runtime.Advance(0.01F)
            ' A signal sent during a frame must not run the receiver in that same frame, so entity
            ' 3 still has no state here.
            Require(State(worldValue, 3UI).Count = 0, "Signals reentered a callback in the sending frame")
            ' The scene is serialized before the receiver has run, so the pending signal to entity
            ' 3 must survive the snapshot and restore exactly once.
            Dim restoredScene = SceneSerializer.Deserialize(JsonSerializer.Serialize(sceneValue))
            SceneEcsBridge.Snapshot(worldValue, restoredScene)
            Dim restoredWorld = World(restoredScene)
            Using restoredRuntime As New ScriptRuntime(restoredWorld, restoredScene, sources, Nothing, 0UI, Map(), Nothing)
                restoredRuntime.Advance(0.01F)
                ' The first frame after restoring delivers the queued value 2 once. A lost signal
                ' or a duplicate would give 0 or 4.
                Require(State(restoredWorld, 3UI)("count").GetInt32() = 2, "A queued signal was lost/duplicated across restoration")
                restoredRuntime.Advance(0.01F)
                ' The receiver's self-send of 1 is queued and only runs on the following frame,
                ' giving 2+1=3.
                Require(State(restoredWorld, 3UI)("count").GetInt32() = 3, "Restored signal ordering changed")
            End Using
            ' The original runtime keeps going independently of the restored copy, and both must
            ' reach the same counts.
            runtime.Advance(0.01F)
            Require(State(worldValue, 3UI)("count").GetInt32() = 2 AndAlso State(worldValue, 3UI)("sender").GetUInt32() = 2UI, "Signal payload/sender was lost")
            runtime.Advance(0.01F)
            Require(State(worldValue, 3UI)("count").GetInt32() = 3, "Queued self-signal did not run on the next frame")
        End Using

        sources("proj:/scripts/receiver.lua") = "function on_signal(e) state.bad=true; while true do end end"
        worldValue = World(sceneValue)
        Using runtime As New ScriptRuntime(worldValue, sceneValue, sources, Nothing, 0UI, Map(), Nothing)
            ' The first frame sends the signal, and the second delivers it into the endless loop,
            ' which must be stopped.
            runtime.Advance(0.01F)
            runtime.Advance(0.01F)
            Require(runtime.Diagnostics.Length = 1 AndAlso State(worldValue, 3UI).Count = 0, "A runaway signal callback escaped limits")
        End Using
    End Sub

    Private Sub TestPackagedProgress()
        ' The Guid in "N" format makes a unique folder for each run.
        Dim temp = Path.Combine(Path.GetTempPath(), "cr_general_scripts_" & Guid.NewGuid().ToString("N"))
        Dim source = Path.GetFullPath("Samples/GeneralScripting")
        ' This falls back to the parent folder when the check is started from a subdirectory.
        If Not Directory.Exists(source) Then source = Path.GetFullPath("../Samples/GeneralScripting")
        Try
            For Each sourceFile In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
                Dim relative = Path.GetRelativePath(source, sourceFile)
                ' Output from an earlier build is skipped so it cannot end up in the fresh copy.
                If relative.StartsWith("Build" & Path.DirectorySeparatorChar) Then Continue For
                Dim target = Path.Combine(temp, relative)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.Copy(sourceFile, target)
            Next
            Dim session = GameProjectSession.Open(Path.Combine(temp, "Game.crproject"))
            Dim level = session.Documents(session.Project.Levels(0).Id)
            Dim editorWorld = World(level.Scene)
            ' "spent" is given to the player and declared as managed on entity 2. The snapshot
            ' writes this into the level so the build includes it.
            editorWorld.GetComponent(Of InventoryComponent)(New Entity(1UI)).Keys.Add("spent")
            editorWorld.GetComponent(Of ScriptComponent)(New Entity(2UI)).ManagedKeys.Add("spent")
            SceneEcsBridge.Snapshot(editorWorld, level.Scene)
            Dim unsupportedGraph = VisualScriptGraph.Deserialize(File.ReadAllText(Path.Combine(session.ContentRoot, "scripts/supplies.crgraph")))
            ' This splices node 10 between nodes 4 and 5. Node 10 removes the "spent" key from
            ' self when the graph runs.
            unsupportedGraph.Nodes.Single(Function(node) node.Id = 4).NextId = 10
            unsupportedGraph.Nodes.Add(New VisualScriptNode With {.Id = 10, .Kind = VisualNodeKind.TakeKey, .Entity = VisualEntity.Self, .Key = "spent", .NextId = 5})
            VisualScriptAssets.Save(session.ContentRoot, "proj:/scripts/supplies.crgraph", unsupportedGraph)
            Dim output = GameProjectBuilder.Build(session, Nothing)
            Dim vfs = New SimpleVfs()
            vfs.Mount("proj", output)
            Try
                ' A build must ship the compiled .lua and leave the .crgraph source out.
                Require(Not vfs.Exists("proj:/scripts/supplies.crgraph") AndAlso vfs.Exists("proj:/scripts/supplies.lua"), "Package did not keep graph sources out of runtime content")
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    Dim run = campaign.Current
                    ' At most 300 steps of 1/60 s, which is 5 seconds of walking. The loop stops
                    ' as soon as the checkpoint line Y=7.1 is reached.
                    For updates = 1 To 300
                        run.Player.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 1.0F / 60.0F, False)
                        run.Combat.Advance(1.0F / 60.0F)
                        If run.Player.Y >= 7.1F Then Exit For
                    Next
                    Require(campaign.HasCheckpoint AndAlso run.Player.Y >= 7.1F, "Door-free route did not reach its checkpoint")
                    CheckReward(run, False)

                    ' The same 64-character hash is used for capture, load and validation, so a
                    ' mismatch cannot cause the rejections tested below.
                    Dim expectedHash = New String("e"c, 64)
                    Dim saved = campaign.CaptureProgress(expectedHash)
                    Dim savePath = Path.Combine(temp, "save.json")
                    GameProgressStore.Write(savePath, saved, False)
                    Using restored = GameCampaign.Open(vfs, "proj", Nothing)
                        restored.LoadProgress(savePath, expectedHash)
                        CheckReward(restored.Current, False)
                        ' This is set before advancing, so the following Advance runs scripts, and
                        ' a reward that replays on load would surface.
                        restored.Current.Runtime.IsPaused = False
                        restored.Current.Combat.Advance(0.05F)
                        CheckReward(restored.Current, False)
                        ' Restart goes back to the checkpoint, so the reward must still be
                        ' present. RestartFromEntry below must give the fresh values.
                        restored.Restart()
                        restored.Current.Combat.Advance(0.05F)
                        CheckReward(restored.Current, False)
                        restored.RestartFromEntry()
                        restored.Current.Combat.Advance(0.05F)
                        CheckReward(restored.Current, True)
                    End Using

                    ' Read once, because each forge overwrites saved.Checkpoint.SceneJson. Every
                    ' forge must start from the untouched checkpoint.
                    Dim checkpointJson = saved.Checkpoint.SceneJson
                    Dim forges As Action(Of World)() = {
                        Sub(w As World)
                            w.GetComponent(Of ScriptComponent)(New Entity(2UI)).Bindings("receiver") = 4UI
                        End Sub,
                        Sub(w As World)
                            w.GetComponent(Of ScriptComponent)(New Entity(2UI)).ManagedKeys.Add("forged")
                        End Sub,
                        Sub(w As World)
                            w.GetComponent(Of TransformComponent)(New Entity(4UI)).Px = 1000.0F
                        End Sub,
                        Sub(w As World)
                            w.GetComponent(Of SpriteComponent)(New Entity(4UI)).Size = 100.0F
                        End Sub}
                    For Each forge In forges
                        Dim forgedScene = SceneSerializer.Deserialize(checkpointJson)
                        Dim forgedWorld = World(forgedScene)
                        forge(forgedWorld)
                        SceneEcsBridge.Snapshot(forgedWorld, forgedScene)
                        saved.Checkpoint.SceneJson = JsonSerializer.Serialize(forgedScene)
                        Dim rejected = False
                        Try
                            ' Only InvalidDataException counts as a rejection. Any other exception
                            ' propagates and fails the run.
                            campaign.ValidateProgress(saved, expectedHash)
                        Catch ex As InvalidDataException
                            rejected = True
                        End Try
                        Require(rejected, "Forged bindings, managed keys or out-of-bounds decoration passed save validation")
                    Next
                End Using
            Finally
                vfs.Unmount("proj")
            End Try
        Finally
            Dim root = Path.GetFullPath(temp)
            Dim tempRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath())) & Path.DirectorySeparatorChar
            ' Deletion is limited to paths under the temp root. The trailing separator stops a
            ' sibling folder that shares the prefix from matching.
            If root.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(root) Then Directory.Delete(root, True)
        End Try
    End Sub

    Private Sub CheckReward(run As GameLevelRun, fresh As Boolean)
        Dim world = run.Runtime.Worlds.ActiveWorld.World
        Dim sprite = world.GetComponent(Of SpriteComponent)(New Entity(4UI))
        Dim position = world.GetComponent(Of TransformComponent)(New Entity(4UI))
        Require(run.Combat.ScriptDiagnostics.Length = 0, "Packaged scripts failed: " & String.Join("; ", run.Combat.ScriptDiagnostics))
        ' Fresh entry has 50 health and 0 ammo. The checkpoint reward brings this to 65 and 10, so
        ' the reward adds 15 health and 10 ammo.
        Require(run.Combat.Health = If(fresh, 50, 65) AndAlso world.GetComponent(Of WeaponComponent)(New Entity(1UI)).ReserveAmmo = If(fresh, 0, 10), "Health/ammo changed across checkpoint/Continue/entry restart")
        Require(world.GetComponent(Of InventoryComponent)(New Entity(1UI)).HasKey("trial") = (Not fresh) AndAlso sprite.Visible = (Not fresh) AndAlso world.GetComponent(Of SpriteComponent)(New Entity(3UI)).Visible = fresh, "Keys or sprite visibility changed across restoration")
        Require(world.GetComponent(Of InventoryComponent)(New Entity(1UI)).HasKey("spent") = fresh, "Consumed managed starting key did not restore correctly")
        ' The reward moves the decoration from x 5.5 to 6.0 and z 0 to 0.3, and it grows the
        ' sprite from 1.0 to 1.4. The tolerance absorbs float rounding.
        Require(Math.Abs(position.Px - If(fresh, 5.5F, 6.0F)) < 0.001F AndAlso Math.Abs(position.Pz - If(fresh, 0.0F, 0.3F)) < 0.001F AndAlso Math.Abs(sprite.Size - If(fresh, 1.0F, 1.4F)) < 0.001F, "Decoration position/size changed across restoration")
        ' An award count of 1 shows the signal reward ran once and was not replayed on load or
        ' restart. Entry state is not checked.
        If Not fresh Then Require(State(world, 3UI)("awards").GetInt32() = 1, "Signal reward replayed across restoration")
    End Sub

    Private Sub TestGeneratedActions()
        Dim graph As New VisualScriptGraph With {.Nodes = New List(Of VisualScriptNode) From {
            New VisualScriptNode With {.Id = 1, .Kind = VisualNodeKind.OnTriggerEnter, .NextId = 2},
            New VisualScriptNode With {.Id = 2, .Kind = VisualNodeKind.Damage, .Entity = VisualEntity.Player, .Number = 20, .NextId = 3},
            New VisualScriptNode With {.Id = 3, .Kind = VisualNodeKind.Heal, .Entity = VisualEntity.Self, .Number = 5, .NextId = 4},
            New VisualScriptNode With {.Id = 4, .Kind = VisualNodeKind.AddAmmo, .Number = 10, .NextId = 5},
            New VisualScriptNode With {.Id = 5, .Kind = VisualNodeKind.GiveKey, .Key = "ruby", .NextId = 6},
            New VisualScriptNode With {.Id = 6, .Kind = VisualNodeKind.ReadProperty, .PropertyKind = VisualProperty.Health, .Key = "observed", .NextId = 7},
            New VisualScriptNode With {.Id = 7, .Kind = VisualNodeKind.SetState, .Key = "observed", .Operation = VisualMath.Subtract, .Number = 5, .NextId = 8},
            New VisualScriptNode With {.Id = 8, .Kind = VisualNodeKind.HideSprite, .Entity = VisualEntity.Binding, .BindingName = "marker", .NextId = 9},
            New VisualScriptNode With {.Id = 9, .Kind = VisualNodeKind.MoveSprite, .Entity = VisualEntity.Binding, .BindingName = "marker", .OffsetX = 0.5, .OffsetZ = 0.3, .NextId = 10},
            New VisualScriptNode With {.Id = 10, .Kind = VisualNodeKind.Message, .Value = "Generated reward"}}}
        Dim sceneValue = Scene()
        Dim worldValue = World(sceneValue)
        Using runtime As New ScriptRuntime(worldValue, sceneValue, New Dictionary(Of String, String) From {{Asset, VisualScriptCompiler.Compile(graph)}}, Nothing, 0UI, Map(), Nothing)
            runtime.Advance(0.01F)
            ' This publishes a player entering entity 2's trigger, which fires the OnPlayerContact
            ' node. The earlier Advance has already run the compiled script.
            worldValue.Events.Publish(New TriggerOverlapEvent(New Entity(2UI), New Entity(1UI), PhysicsActorKind.Player, TriggerPhase.Enter))
            ' "observed" is written by ReadProperty and then reduced by 5 in SetState, so 80.0
            ' depends on both nodes running in order.
            Require(runtime.Diagnostics.Length = 0 AndAlso State(worldValue)("observed").GetDouble() = 80.0R AndAlso worldValue.GetComponent(Of InventoryComponent)(New Entity(1UI)).HasKey("ruby"), "Generated gameplay/read/arithmetic nodes failed: " & String.Join("; ", runtime.Diagnostics))
            ' The marker moves from 5.5 by 0.5 to 6.0 through its named binding.
            Require(worldValue.GetComponent(Of TransformComponent)(New Entity(3UI)).Px = 6.0F AndAlso Not worldValue.GetComponent(Of SpriteComponent)(New Entity(3UI)).Visible, "Generated named-binding sprite actions failed")
        End Using
    End Sub
End Module
