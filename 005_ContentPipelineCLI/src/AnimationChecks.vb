' Runs an end-to-end check of the engine's animation support on a copy of a sample project,
' stopping with an exception at the first expectation that fails. Run copies the sample into a
' unique temp folder, builds the package twice to compare bytes, mounts it through a virtual file
' system and drives a campaign through model clips, sprite-sheet frames, pause, automatic walk and
' death clips, checkpoint save, resume and restart, and rejection of tampered saves.
' TestScriptPlayback then runs a compiled visual script and a failing Lua script against a copy of
' the level scene. Require and Reject turn each expectation into an exception, and Reject accepts
' only InvalidDataException as a proper refusal.
Imports System.Numerics
Imports TaldaNex.Engine.Assets
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Rendering.Grid

Friend Module AnimationChecks
    ''' <summary>
    ''' Every failed expectation becomes a plain Exception prefixed with "Animation: ", so the first
    ''' failure ends Run.
    ''' </summary>
    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("Animation: " & message)
    End Sub

    Public Sub Run()
        ' A GUID in "N" format gives each run its own folder, so leftovers from earlier runs
        ' cannot collide with the copy.
        Dim temp = IO.Path.Combine(IO.Path.GetTempPath(), "cr_animation_" & Guid.NewGuid().ToString("N"))
        Dim sourceRoot = IO.Path.GetFullPath("Samples/AnimatedEntities")
        ' Falls back to the parent directory, so the check can start from the repository root or
        ' from one level below it.
        If Not IO.Directory.Exists(sourceRoot) Then sourceRoot = IO.Path.GetFullPath("../Samples/AnimatedEntities")
        Try
            For Each file In IO.Directory.GetFiles(sourceRoot, "*", IO.SearchOption.AllDirectories)
                Dim relative = IO.Path.GetRelativePath(sourceRoot, file)
                ' Existing build output under Build is skipped, so the package is produced only by
                ' the build below and not carried over from the sample.
                If relative.StartsWith("Build" & IO.Path.DirectorySeparatorChar) Then Continue For
                Dim destination = IO.Path.Combine(temp, relative)
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(destination))
                IO.File.Copy(file, destination)
            Next

            Dim session = GameProjectSession.Open(IO.Path.Combine(temp, "Game.crproject"))
            Dim package = GameProjectBuilder.Build(session, Nothing)
            Dim firstBytes = IO.File.ReadAllBytes(package)
            ' Building again from the same session must give byte-identical output; firstBytes is
            ' also kept for the failed-build comparison near the end.
            Require(firstBytes.SequenceEqual(IO.File.ReadAllBytes(GameProjectBuilder.Build(session, Nothing))), "Model/sheet package was not deterministic")

            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", package)
            Try
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    Dim levelRun = campaign.Current
                    Dim activeWorld = levelRun.Runtime.Worlds.ActiveWorld.World
                    Dim resources = levelRun.Level.VisualResources
                    Dim model = resources.Model("proj:/models/robot.glb")
                    Require(model.Clips.Count = 5 AndAlso model.VertexCount > 100, "GLB clips/geometry were lost")
                    Dim idle = model.Evaluate("walk", 0, True)
                    Dim later = model.Evaluate("walk", 0.25F, True)
                    ' The "walk" poses at times 0 and 0.25 are paired part by part and vertex by
                    ' vertex, and at least one vertex must move more than 0.02.
                    Require(idle.Zip(later).Any(Function(pair) pair.First.Positions.Zip(pair.Second.Positions).Any(Function(points) Vector3.Distance(points.First, points.Second) > 0.02F)), "Skeletal animation did not deform vertices")
                    ' The embedded material check needs some vertex colour whose Z exceeds its X,
                    ' and every part must carry non-empty texture bytes.
                    Require(idle.Any(Function(part) part.Colors.Any(Function(color) color.Z > color.X)) AndAlso idle.All(Function(part) part.TextureBytes.Length > 0), "Model materials/embedded textures were lost")
                    Require(levelRun.Combat.GetActorVisuals().Count(Function(actor) actor.Model IsNot Nothing) = 6, "Model enemies/NPCs/entities were not rendered")

                    Dim sprite = levelRun.Combat.GetActorVisuals().First(Function(actor) actor.TexturePath.EndsWith("robot-sheet.bmp")).U0
                    Dim changedCombatFrames As New List(Of ActorVisual())
                    ' Each StateChanged event stores a fresh copy of the actor visuals, so the
                    ' checks below can see what was published between Advance calls.
                    AddHandler levelRun.Combat.StateChanged, Sub() changedCombatFrames.Add(levelRun.Combat.GetActorVisuals())
                    levelRun.Combat.Advance(0.1F)
                    levelRun.Combat.Advance(0.1F)
                    Dim changed = levelRun.Combat.GetActorVisuals().First(Function(actor) actor.TexturePath.EndsWith("robot-sheet.bmp"))
                    Require(Not changed.U0 = sprite, "Sprite-sheet UV frame did not advance")
                    ' Two Advance calls without TryFire must publish at least two frames, and one
                    ' of them must show the sheet actor at a new U0.
                    Require(changedCombatFrames.Count >= 2 AndAlso changedCombatFrames.Any(Function(frame)
                                Return frame.Any(Function(actor) actor.TexturePath.EndsWith("robot-sheet.bmp") AndAlso Not actor.U0 = sprite)
                            End Function), "Idle animation did not publish updated sprite frames to the renderer without firing")
                    ' The baseline is entity 4's model pose in the first published frame; a later
                    ' frame must move some vertex more than 0.0001.
                    Dim originalModelPositions = changedCombatFrames.First().First(Function(actor) actor.EntityId = 4UL AndAlso actor.Model IsNot Nothing).Model.Positions
                    Require(changedCombatFrames.Skip(1).Any(Function(frame)
                                Return originalModelPositions.Zip(frame.First(Function(actor) actor.EntityId = 4UL AndAlso actor.Model IsNot Nothing).Model.Positions).Any(Function(points) Vector3.Distance(points.First, points.Second) > 0.0001F)
                            End Function), "Idle model animation did not publish changing poses without firing")

                    Dim playbackTime = activeWorld.GetComponent(Of AnimationStateComponent)(New Entity(4)).Time
                    Dim frameCount = changedCombatFrames.Count
                    ' While paused, one Advance must leave entity 4's playback time unchanged and
                    ' publish no new frame.
                    levelRun.Runtime.IsPaused = True
                    levelRun.Combat.Advance(0.1F)
                    Require(activeWorld.GetComponent(Of AnimationStateComponent)(New Entity(4)).Time = playbackTime AndAlso changedCombatFrames.Count = frameCount, "Pause advanced or published animation")
                    levelRun.Runtime.IsPaused = False

                    Dim npcTransform = activeWorld.GetComponent(Of TransformComponent)(New Entity(4))
                    ' Moving entity 4 by 0.05 on X before a short 0.01 step is expected to make
                    ' the animation system pick "walk" on its own.
                    npcTransform.Px += 0.05F
                    levelRun.Combat.Advance(0.01F)
                    Require(activeWorld.GetComponent(Of AnimationStateComponent)(New Entity(4)).Clip = "walk", "Moving NPC did not choose the walk clip")
                    ' A non-looping "attack" is started by hand; after eight steps of 0.1 it must
                    ' have stopped, be held at Time 1 and still be marked Manual.
                    levelRun.Combat.Animations.Play(New Entity(4), "attack", False, 2)
                    For unused = 1 To 8 : levelRun.Combat.Advance(0.1F) : Next
                    Dim holdPlayback = activeWorld.GetComponent(Of AnimationStateComponent)(New Entity(4))
                    Require(Not holdPlayback.Playing AndAlso holdPlayback.Time = 1 AndAlso holdPlayback.Manual, "Non-looping manual animation did not clamp/hold")

                    ' Fires up to 20 times until entity 2's health reaches 0; the check that
                    ' follows decides whether the kill happened.
                    For attempt = 1 To 20
                        levelRun.Combat.TryFire()
                        levelRun.Combat.Advance(0.1F)
                        If activeWorld.GetComponent(Of HealthComponent)(New Entity(2)).Current = 0 Then Exit For
                    Next
                    ' Entity 2 must switch to the "death" clip, and one enemy must remain, the
                    ' same two enemies that an entry restart restores below.
                    Require(activeWorld.GetComponent(Of AnimationStateComponent)(New Entity(2)).Clip = "death" AndAlso levelRun.Combat.EnemiesAlive = 1, "Combat did not select model death animation")
                    For unused = 1 To 12 : levelRun.Combat.Advance(0.1F) : Next
                    ' After 1.2 seconds more, the death clip must have stopped, and the dead model
                    ' must still be among the six rendered models.
                    Require(Not activeWorld.GetComponent(Of AnimationStateComponent)(New Entity(2)).Playing AndAlso levelRun.Combat.GetActorVisuals().Count(Function(actor) actor.Model IsNot Nothing) = 6, "Death pose was discarded or kept looping")

                    For attempt = 1 To 100
                        ' Moves the player with 1/60 steps, at most 100 frames, until the campaign
                        ' records a checkpoint.
                        levelRun.Player.StepMovement(1, 0, 0, 0, 1 / 60.0F, False)
                        levelRun.Combat.Advance(1 / 60.0F)
                        If campaign.HasCheckpoint Then Exit For
                    Next

                    Require(campaign.HasCheckpoint, "Animation route missed checkpoint")
                    Dim progressKey = New String("f"c, 64)
                    ' The same key is used to capture, load and validate progress; a different key
                    ' on any of these calls is not tested here.
                    Dim progress = campaign.CaptureProgress(progressKey)
                    Dim progressPath = IO.Path.Combine(temp, "progress.json")
                    GameProgressStore.Write(progressPath, progress, False)
                    ' A second campaign on the same mount checks that the file written above
                    ' restores animation state instead of reusing live objects.
                    Using resumed = GameCampaign.Open(vfs, "proj", Nothing)
                        resumed.LoadProgress(progressPath, progressKey)
                        Dim resumedWorld = resumed.Current.Runtime.Worlds.ActiveWorld.World
                        Require(resumedWorld.GetComponent(Of AnimationStateComponent)(New Entity(2)).Clip = "death" AndAlso resumedWorld.GetComponent(Of AnimationStateComponent)(New Entity(4)).Time = 1, "Continue lost death/manual animation state")
                        ' Restart returns to the checkpoint, so the death clip must survive, while
                        ' RestartFromEntry must clear playback and bring back both enemies.
                        resumed.Restart()
                        Require(resumed.Current.Runtime.Worlds.ActiveWorld.World.GetComponent(Of AnimationStateComponent)(New Entity(2)).Clip = "death", "Checkpoint restart lost animation")
                        resumed.RestartFromEntry()
                        Require(resumed.Current.Runtime.Worlds.ActiveWorld.World.GetComponent(Of AnimationStateComponent)(New Entity(2)).Clip = "" AndAlso resumed.Current.Combat.EnemiesAlive = 2, "Entry restart retained playback/death state")
                    End Using

                    Dim checkpoint = progress.Checkpoint.SceneJson
                    ' Each tampering starts again from the saved checkpoint JSON, so only one
                    ' field is changed at a time and the changes do not add up.
                    For Each mutate As Action(Of World) In New Action(Of World)() {
                        Sub(w) w.GetComponent(Of AnimationStateComponent)(New Entity(4)).Clip = "missing",
                        Sub(w) w.GetComponent(Of AnimationStateComponent)(New Entity(4)).Time = 100,
                        Sub(w) w.GetComponent(Of AnimationComponent)(New Entity(4)).Speed = 2,
                        Sub(w) w.GetComponent(Of MeshComponent)(New Entity(4)).ModelPath = "proj:/models/forged.glb"}
                        Dim bad = SceneSerializer.Deserialize(checkpoint)
                        Dim forgedWorld As New World()
                        SceneEcsBridge.Instantiate(forgedWorld, bad)
                        mutate(forgedWorld)
                        SceneEcsBridge.Snapshot(forgedWorld, bad)
                        progress.Checkpoint.SceneJson = Text.Json.JsonSerializer.Serialize(bad)
                        ' The tampered scene replaces the checkpoint in progress, and validation
                        ' must refuse it with InvalidDataException.
                        Reject(Sub() campaign.ValidateProgress(progress, progressKey), "Invalid saved animation/settings/model passed validation")
                    Next
                    ' Scripted playback runs on copies of the level scene, so this campaign's
                    ' world is not changed.
                    TestScriptPlayback(levelRun.Level.Scene, resources)
                End Using
            Finally
                ' Unmounting in Finally frees the mount even when a check throws inside the
                ' campaign.
                vfs.Unmount("proj")
            End Try

            ' This changes the session's own level scene: five columns cannot divide the sprite
            ' grid evenly, so the next build must fail.
            Dim badSet = session.Documents(session.Project.Levels(0).Id).Scene
            Dim badWorld As New World()
            SceneEcsBridge.Instantiate(badWorld, badSet)
            badWorld.GetComponent(Of SpriteAnimationComponent)(New Entity(3)).Columns = 5
            SceneEcsBridge.Snapshot(badWorld, badSet)
            Reject(Sub() GameProjectBuilder.Build(session, Nothing), "Non-divisible sprite grid built successfully")
            ' The failed build must leave the package file written earlier byte-identical to
            ' firstBytes.
            Require(firstBytes.SequenceEqual(IO.File.ReadAllBytes(package)), "Invalid appearance replaced the working package")
            Console.WriteLine("Animation checks: OK (skeletal GLB, materials, sheets, playback/pause, automatic walk/combat/death, Lua/visual rollback, packaging, checkpoint/Continue, entry reset and forged saves).")
        Finally
            Dim path = IO.Path.GetFullPath(temp)
            Dim expectedPrefix = IO.Path.TrimEndingDirectorySeparator(IO.Path.GetFullPath(IO.Path.GetTempPath())) & IO.Path.DirectorySeparatorChar
            ' The folder is deleted only when its full path lies under the system temp path,
            ' compared without case, so a bad path cannot remove other folders.
            If path.StartsWith(expectedPrefix, StringComparison.OrdinalIgnoreCase) AndAlso IO.Directory.Exists(path) Then IO.Directory.Delete(path, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a compiled visual-script graph and a hand-written failing Lua script on entity 5, bound
    ''' as "subject" to entity 4, and checks what each leaves behind.
    ''' </summary>
    Private Sub TestScriptPlayback(source As Scene, resources As EntityVisualResources)
        Dim graph As New VisualScriptGraph()
        ' The graph runs on start, plays "walk" with a value of 2, pauses, then reads
        ' AnimationPlaying into the state key "playing".
        graph.Nodes = New List(Of VisualScriptNode) From {
            New VisualScriptNode With {.Id = 1, .Kind = VisualNodeKind.OnStart, .NextId = 2},
            New VisualScriptNode With {.Id = 2, .Kind = VisualNodeKind.PlayAnimation, .Entity = VisualEntity.Binding, .BindingName = "subject", .Key = "walk", .Number = 2R, .NextId = 3},
            New VisualScriptNode With {.Id = 3, .Kind = VisualNodeKind.PauseAnimation, .Entity = VisualEntity.Binding, .BindingName = "subject", .NextId = 4},
            New VisualScriptNode With {.Id = 4, .Kind = VisualNodeKind.ReadProperty, .Entity = VisualEntity.Binding, .BindingName = "subject", .PropertyKind = VisualProperty.AnimationPlaying, .Key = "playing"}
        }
        Dim generated = VisualScriptCompiler.Compile(graph)
        ' The second script plays an animation and writes state, then raises an error, so any
        ' change it leaves behind counts as partially committed.
        For Each code In {generated, "function on_start() game.play_animation(game.ref('subject'),'walk',true,2); state.bad=true; error('rollback') end"}
            ' Serializing and then deserializing gives each script run a separate scene, so the
            ' ScriptComponent added next never reaches the source scene.
            Dim sceneCopy = SceneSerializer.Deserialize(Text.Json.JsonSerializer.Serialize(source))
            sceneCopy.Entities.Single(Function(sceneEntity) sceneEntity.Id = 5UL).Components("ScriptComponent") = New ScriptComponent With {.Asset = "proj:/scripts/test.lua", .Bindings = New Dictionary(Of String, UInteger) From {{"subject", 4UI}}}
            Dim scriptWorld As New World()
            SceneEcsBridge.Instantiate(scriptWorld, sceneCopy)
            ' Playback commands go through an EntityAnimationSystem built on the same world and
            ' the level's visual resources.
            Using scripts As New ScriptRuntime(scriptWorld, sceneCopy, New Dictionary(Of String, String) From {{"proj:/scripts/test.lua", code}}, Nothing, 0UI, Nothing, New EntityAnimationSystem(scriptWorld, resources))
                scripts.Advance(0.01F)
                Dim playback = scriptWorld.GetComponent(Of AnimationStateComponent)(New Entity(4))
                Dim state = scriptWorld.GetComponent(Of ScriptStateComponent)(New Entity(5)).Values
                If code.Contains("rollback") Then
                    ' For the failing script, exactly one diagnostic is expected, with no clip set
                    ' and no state values, so both the animation and the state writes were undone.
                    Require(scripts.Diagnostics.Length = 1 AndAlso playback.Clip = "" AndAlso state.Count = 0, "Failed playback commands partially committed")
                Else
                    ' The ReadProperty node reads AnimationPlaying after the pause in the same run, so
                    ' it must see false.
                    Require(scripts.Diagnostics.Length = 0 AndAlso playback.Clip = "walk" AndAlso playback.Speed = 2 AndAlso Not playback.Playing AndAlso Not state("playing").GetBoolean(), "Generated playback/read-your-writes failed")
                End If
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Only InvalidDataException counts as a refusal; other exceptions propagate as they are, and a
    ''' call that succeeds fails the check.
    ''' </summary>
    Private Sub Reject(action As Action, message As String)
        Try
            action()
        Catch ex As System.IO.InvalidDataException
            Return
        End Try
        Throw New Exception("Animation: " & message)
    End Sub
End Module
