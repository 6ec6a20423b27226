' Runs four NPC checks in a fixed order, and the first failed check stops the rest. The harness
' checks build a walled map with MakeMap and a player-plus-NPC scene with MakeScene, then start a
' runtime and combat session with Start. They advance the simulation in 0.05 s ticks and assert
' with Require, which throws with an "NPC checks:" prefix. The checks share no state: each builds
' its own worlds, and the harness checks dispose their combat sessions when they finish.
' TestSavedProgress also publishes a project into a temporary directory and mounts it in a VFS,
' and its Finally blocks undo both.
Imports StbImageSharp

Imports System.Text.Json

Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing

''' <summary>NPC template/state checks plus a runtime regression harness.</summary>
Friend Module NpcChecks

    ''' <summary>
    ''' Throws a plain Exception rather than returning, so the first unmet condition aborts the
    ''' whole Run and the remaining checks never execute.
    ''' </summary>
    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("NPC checks: " & message)
    End Sub

    ''' <summary>
    ''' The OK line prints only when all four checks return without throwing.
    ''' </summary>
    Public Sub Run()
        TestTemplate()
        TestBehaviour()
        TestDeterminismAndSnapshot()
        TestSavedProgress()
        Console.WriteLine("NPC template/AI checks: OK")
    End Sub

    ' ---- Runtime regression: publish package, play until the checkpoint, save,
    ' then continue from the saved progress. ---------------------------------------
    Private Sub TestSavedProgress()
        ' The GUID in "N" format makes the directory name unique, so repeated or concurrent runs
        ' never share files.
        Dim temp = IO.Path.Combine(IO.Path.GetTempPath(), "cr_npc_save_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = GameProjectSession.Create(IO.Path.Combine(temp, "Game.crproject"), "NPC save")
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
            ' Uses the first level of the freshly created project, and Single throws unless
            ' exactly one entity is named "Player Spawn".
            Dim levelScene = session.Documents(session.Project.Levels(0).Id).Scene
            Dim spawn = levelScene.Entities.Single(Function(e) e.Name = "Player Spawn")
            ' The probe world exists only to read the instantiated spawn transform, so the
            ' checkpoint below can be placed exactly where the player starts.
            Dim probe = New World()
            SceneEcsBridge.Instantiate(probe, levelScene)
            Dim spawnTransform = probe.GetComponent(Of TransformComponent)(New Entity(spawn.Id))

            ' An NPC with short idle timers, a tiny notice range and a small wander radius.
            Dim npc = GameplayAuthoring.CreateItem(GameplayItemKind.Npc, 90UI, 6.5F, 6.5F, 0)
            ' Components is keyed by the component type name, and the cast fails if the NPC
            ' template lacks this entry.
            Dim npcData = CType(npc.Components("NpcComponent"), NpcComponent)
            npcData.IdleMin = 0.2F
            npcData.IdleMax = 0.4F
            npcData.NoticeRange = 0.5F
            npcData.WanderRadius = 2.0F
            levelScene.Entities.Add(npc)
            levelScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 91UI,
                spawnTransform.Px, spawnTransform.Py, 0))

            ' The built output folder is mounted under "proj", and both campaign opens below read
            ' that same published package.
            Dim output = GameProjectBuilder.Build(session, Nothing)
            Dim vfs = New SimpleVfs() : vfs.Mount("proj", output)
            Try
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    Dim firstRun = campaign.Current

                    ' The player starts on the checkpoint, so it must activate.
                    For tick = 1 To 80 : firstRun.Combat.Advance(0.05F) : Next
                    ' Eighty ticks of 0.05 s give four seconds of simulated play before the
                    ' checkpoint and NPC movement are checked.
                    Require(campaign.HasCheckpoint, "Spawn checkpoint did not activate")

                    ' The packaged runtime must move the NPC away from its start position.
                    Dim om = firstRun.Runtime.Worlds.ActiveWorld
                    ' Entity 90 is the authored NPC id, looked up directly in the packaged
                    ' runtime's active world.
                    Dim npcTransform = om.World.GetComponent(Of TransformComponent)(New Entity(90UI))
                    ' Passes if either coordinate has left 6.5, so movement along one axis is
                    ' enough.
                    Require(npcTransform.Px <> 6.5F OrElse Not npcTransform.Py = 6.5F, "Packaged NPC did not wander")

                    ' The same key string must be passed to CaptureProgress here and to
                    ' LoadProgress below.
                    Dim saveKey = New String("c"c, 64), progressPath = IO.Path.Combine(temp, "save.json")
                    GameProgressStore.Write(progressPath, campaign.CaptureProgress(saveKey), False)

                    ' The same published package is opened again and continues from the save.
                    Using reopened = GameCampaign.Open(vfs, "proj", Nothing)
                        reopened.LoadProgress(progressPath, saveKey)
                        Dim resumed = reopened.Current.Runtime.Worlds.ActiveWorld
                        Dim saved = resumed.World.GetComponent(Of NpcStateComponent)(New Entity(90UI))
                        ' HomeSet being true shows the NPC state component came back from the save
                        ' file.
                        Require(saved.HomeSet, "Continue lost the NPC state")

                        ' IsPaused is cleared before ticking, and a mode value after 20 ticks (one
                        ' second) is taken as proof that the NPC AI is running again.
                        reopened.Current.Runtime.IsPaused = False
                        For tick = 1 To 20 : reopened.Current.Combat.Advance(0.05F) : Next
                        Require(reopened.Current.Combat.NpcMode(90UI).HasValue,
                            "Restored NPC AI is not running")
                    End Using
                End Using
            Finally
                ' Unmounts even when a Require throws, and runs before the outer Finally deletes
                ' the directory the mount points at.
                vfs.Unmount("proj")
            End Try
        Finally
            ' Deletion errors are swallowed so a cleanup failure never replaces the test's own
            ' exception.
            Try : IO.Directory.Delete(temp, True) : Catch : End Try
        End Try
    End Sub

    ''' <summary>
    ''' Builds a 14x14 grid with one Floor layer and applies the Room brush from (0,0) to (13,13).
    ''' </summary>
    Private Function MakeMap() As GridMap
        ' A walled room: (1..12) tiles on both axes.
        Dim map = New GridMap(14, 14)
        map.AddLayer("Floor")
        WorldBuilding.Apply(map, 0, WorldBrush.Room, 0, 0, 13, 13, Nothing, 0, Nothing, Nothing)
        Return map
    End Function

    ''' <summary>
    ''' The player spawn is always entity 1 and the NPC entity 2 at (7.5, 7.5). configure runs after
    ''' the default idle timers are set, so a caller can override those as well, and Nothing skips
    ''' it.
    ''' </summary>
    Private Function MakeScene(playerX As Single, playerY As Single, Optional configure As Action(Of NpcComponent) = Nothing) As Scene
        Dim npcScene = New Scene("NPCs")

        ' A player keeps the world deterministic and provides the "I am leaving" state.
        npcScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1UI, playerX, playerY, 0))

        Dim npc = GameplayAuthoring.CreateItem(GameplayItemKind.Npc, 2UI, 7.5F, 7.5F, 0)
        Dim component = CType(npc.Components("NpcComponent"), NpcComponent)
        component.IdleMin = 0.3F                         ' short timers keep the test fast
        component.IdleMax = 0.6F
        configure?.Invoke(component)
        ' Give the fallen NPC a loot stack to drop.
        Dim inventory = CType(npc.Components("InventoryComponent"), InventoryComponent)
        ' The "silver" key is what the flee test expects to be dropped into the session's keys and
        ' what the reachability check expects to unlock the exit.
        inventory.Keys.Add("silver")
        npcScene.Entities.Add(npc)
        Return npcScene
    End Function

    ''' <summary>
    ''' The player position is passed again for the GridPlayerController. Callers pass the same
    ''' values they gave MakeScene, so controller and spawn agree. The tuple exposes the active
    ''' world so tests can read components directly.
    ''' </summary>
    Private Function Start(map As GridMap, scene As Scene,
                                          playerX As Single, playerY As Single) _
                       As (Runtime As EngineRuntime, Combat As CombatSession, World As World)
        Dim runtime = New EngineRuntime()
        runtime.CreateAndActivateWorld("NPCs", scene)
        Dim controller = New GridPlayerController(map, playerX, playerY, 0, 0F, 0F, Nothing, Nothing)
        Dim combat = New CombatSession(runtime, map, controller, Nothing, Nothing)
        Return (runtime, combat, runtime.Worlds.ActiveWorld.World)
    End Function

    ' ---- Starter content and settings validation. ----
    Private Sub TestTemplate()
        ' A separate temporary directory holds only the generated starter sprites for the sheet
        ' check.
        Dim temp = IO.Path.Combine(IO.Path.GetTempPath(), "cr_npc_" & Guid.NewGuid().ToString("N"))
        Try
            GameplayAuthoring.EnsureStarterSprites(temp)
            Dim sheet = ImageResult.FromMemory(
                IO.File.ReadAllBytes(IO.Path.Combine(temp, "sprites", "npc.bmp")),
                ColorComponents.RedGreenBlueAlpha)
            ' The starter NPC sheet must decode to 64 by 48 pixels.
            Require(sheet.Width = 64 AndAlso sheet.Height = 48, "Starter NPC sheet size")
            ' In RGBA data, index i*4+3 is pixel i's alpha. Index 3 is the first pixel, which must
            ' be fully transparent, and at least one pixel anywhere must be fully opaque.
            Require(sheet.Data(3) = 0 AndAlso Enumerable.Any(Enumerable.Range(0, sheet.Width * sheet.Height),
                                                             Function(i) sheet.Data(i * 4 + 3) = 255),
                    "Starter NPC sheet alpha")
        Finally
            Try : IO.Directory.Delete(temp, True) : Catch
            End Try
        End Try

        ' Instantiating the helper scene checks that the NPC template brings all five required
        ' components.
        Dim templateWorld = New World()
        SceneEcsBridge.Instantiate(templateWorld, MakeScene(2.5F, 2.5F))
        Dim npcEntity = New Entity(2UI)
        Require(templateWorld.HasComponent(Of HealthComponent)(npcEntity) AndAlso
                templateWorld.HasComponent(Of InventoryComponent)(npcEntity) AndAlso
                templateWorld.HasComponent(Of NpcComponent)(npcEntity) AndAlso
                templateWorld.HasComponent(Of AnimationComponent)(npcEntity) AndAlso
                templateWorld.HasComponent(Of SpriteAnimationComponent)(npcEntity), "Template is missing a role")

        ' Each lambda breaks one field of a fresh default NpcComponent. Only InvalidDataException
        ' is caught, so the "accepted" exception thrown after a passing Validate escapes the loop,
        ' as does any other exception type.
        For Each mutation In New Action(Of NpcComponent)() {
                                  Sub(c) c.WanderRadius = -1.0F,
                                  Sub(c) c.MoveSpeed = 9.0F,
                                  Sub(c) c.RunSpeed = Single.NaN,
                                  Sub(c) c.IdleMin = 5.0F,
                                  Sub(c) c.FleeDuration = 0.0F,
                                  Sub(c) c.NoticeRange = Single.NaN}
            Dim invalid = New NpcComponent()
            mutation(invalid)
            Try
                invalid.Validate()
                Throw New Exception("NPC checks: invalid settings accepted")
            Catch expected As IO.InvalidDataException
            End Try
        Next
    End Sub

    ' ---- Idle/wander, facing and animation. -------------------------------------
    Private Sub TestBehaviour()
        Dim map = MakeMap()

        Dim tick = 0.05F
        ' The player at (1.5, 1.5) is about 8.49 tiles from the NPC's home, so a notice range of 2
        ' never sees it and only idle and wander remain.
        Dim farScene = MakeScene(1.5F, 1.5F,
            Sub(c) c.NoticeRange = 2.0F)                  ' out of the way of the wander scan
        Dim farHarness = Start(map, farScene, 1.5F, 1.5F)
        Dim farWorld = farHarness.World
        Dim farTransform = farWorld.GetComponent(Of TransformComponent)(New Entity(2UI))
        Dim farAnimation = farWorld.GetComponent(Of AnimationStateComponent)(New Entity(2UI))
        Dim maxDistance = 0.0F
        Dim clips = New HashSet(Of String)(), modes = New HashSet(Of NpcMode)()
        ' Two hundred ticks are ten seconds. The largest distance from home (7.5, 7.5) is tracked,
        ' along with every clip and mode seen.
        For i = 1 To 200
            farHarness.Combat.Advance(tick)
            maxDistance = Math.Max(maxDistance, CSng(Math.Sqrt(Math.Pow(farTransform.Px - 7.5F, 2) +
                                                               Math.Pow(farTransform.Py - 7.5F, 2))))
            clips.Add(farAnimation.Clip)
            ' Value throws if NpcMode returns Nothing, so the NPC must report a mode on every
            ' tick.
            modes.Add(farHarness.Combat.NpcMode(2UI).Value)
        Next
        ' The NPC must have moved more than 0.5 tiles from home but never more than 3.6.
        Require(maxDistance > 0.5F AndAlso maxDistance <= 3.6F,
            $"NPC did not wander near home ({maxDistance})")
        Require(modes.Contains(NpcMode.Idle) AndAlso modes.Contains(NpcMode.Wander) AndAlso
                clips.Contains("idle") AndAlso clips.Contains("walk"),
            $"Idle/wander or animation missing: {String.Join(",", modes)} / {String.Join(",", clips)}")
        farHarness.Combat.Dispose()

        ' A close player from the side also proves that NPCs turn toward what they see.
        Dim faceScene = MakeScene(7.5F, 5.5F, Sub(c) c.WanderRadius = 0.0F)
        Dim faceHarness = Start(map, faceScene, 7.5F, 5.5F)
        Dim faceWorld = faceHarness.World
        Dim faceTransform = faceWorld.GetComponent(Of TransformComponent)(New Entity(2UI))
        For i = 1 To 10
            faceHarness.Combat.Advance(tick)
        Next
        ' GetValueOrDefault turns a missing mode into a failed comparison instead of an exception.
        ' Ry near either +180 or -180 is accepted.
        Require(faceHarness.Combat.NpcMode(2UI).GetValueOrDefault() = NpcMode.Watch AndAlso
                Math.Abs(Math.Abs(faceTransform.Ry) - 180.0F) < 1.0F AndAlso
                faceTransform.Px = 7.5F AndAlso faceTransform.Py = 7.5F,
            $"NPC did not face the player ({faceHarness.Combat.NpcMode(2UI)}, {faceTransform.Ry})")
        faceHarness.Combat.Dispose()

        ' ---- Damage makes the NPC react, flee and finally drop everything it holds. ----
        Dim fleeScene = MakeScene(7.5F, 4.5F,
            Sub(c) c.WanderRadius = 0.0F)                ' stay home except for the flee
        ' The player starts three tiles from the NPC, in the same column.
        Dim harness = Start(map, fleeScene, 7.5F, 4.5F)
        Dim npcWorld = harness.World
        Dim transform = npcWorld.GetComponent(Of TransformComponent)(New Entity(2UI))
        Dim health = npcWorld.GetComponent(Of HealthComponent)(New Entity(2UI))
        ' The player faces toward the NPC (down the column).
        harness.Combat.Advance(0.05F)
        ' One tick runs before firing, so the session is initialised when TryFire is called.
        Require(harness.Combat.TryFire(), "Player could not fire")
        For i = 1 To 5 : harness.Combat.Advance(0.05F) : Next
        ' Any health below 40 counts as a hit.
        Require(health.Current < 40.0F, $"Weapon did not hit the NPC ({health.Current})")
        Require(harness.Combat.NpcMode(2UI).GetValueOrDefault() = NpcMode.Flee,
            $"NPC did not flee after damage ({harness.Combat.NpcMode(2UI)})")

        ' While fleeing, the NPC moves away from the player.
        For i = 1 To 30 : harness.Combat.Advance(0.05F) : Next
        ' The NPC started 3.0 tiles from the player, so it must gain more than 1.2 tiles of
        ' distance within 30 ticks (1.5 s).
        Require(Math.Sqrt(Math.Pow(transform.Px - 7.5F, 2) + Math.Pow(transform.Py - 4.5F, 2)) > 4.2,
            $"Fleeing NPC did not move away from the player ({transform.Px}, {transform.Py})")

        ' A massive console hit finishes it: it drops its loot and stops acting.
        Dim result = harness.Combat.ExecuteConsole("game.damage(2, 1000)")
        ' ExecuteConsole returns an empty string on success; any other text is reported as the
        ' failure.
        Require(result = "", "Console damage failed: " & result)
        For i = 1 To 5 : harness.Combat.Advance(0.05F) : Next
        ' The loot must appear in the session's Keys and leave the NPC's inventory empty.
        Require(health.Current = 0.0F AndAlso harness.Combat.Keys.Contains("silver") AndAlso
                npcWorld.GetComponent(Of InventoryComponent)(New Entity(2UI)).Keys.Count = 0,
            "Defeated NPC did not drop its inventory")
        ' After death the NPC shows the "death" clip and NpcMode returns no value.
        Require(npcWorld.GetComponent(Of AnimationStateComponent)(New Entity(2UI)).Clip = "death" AndAlso
                Not harness.Combat.NpcMode(2UI).HasValue, "Defeated NPC kept acting")
        harness.Combat.Dispose()

        ' ---- The NPC's loot counts as reachable: using the key it carries. ----
        Dim analysisScene = MakeScene(1.5F, 1.5F)
        ' The exit at (11.5, 11.5) needs "silver", which only the NPC carries, so the analysis is
        ' valid only if NPC-held items count as obtainable.
        Dim exitItem = GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 3UI, 11.5F, 11.5F, 0)
        exitItem.Components("ExitComponent") = New ExitComponent() With
            {.RequiredKey = "silver", .RequireEnemiesDefeated = False}
        analysisScene.Entities.Add(exitItem)
        Require(LevelReachability.Analyze(analysisScene, map, Nothing).IsValid,
            "NPC-held key was not counted as obtainable")
    End Sub

    ' ---- Deterministic wandering and full round-trip through the save format. ----
    Private Sub TestDeterminismAndSnapshot()
        Dim map = MakeMap()

        ' Wandering is reproducible: the same scene, same ticks => the same result.
        Dim endings As New List(Of (Single, Single))()
        ' Two identical 120-tick runs must end at exactly the same position, since the tuple
        ' Equals compares the floats exactly.
        For run As Integer = 1 To 2
            Dim s = MakeScene(1.5F, 1.5F, Sub(c) c.NoticeRange = 1.0F)
            Dim h = Start(map, s, 1.5F, 1.5F)
            For i = 1 To 120 : h.Combat.Advance(0.05F) : Next
            Dim t = h.World.GetComponent(Of TransformComponent)(New Entity(2UI))
            endings.Add((t.Px, t.Py))
            h.Combat.Dispose()
        Next
        Require(endings(0).Equals(endings(1)), "NPC AI is not deterministic")

        Dim liveScene = MakeScene(1.5F, 1.5F, Sub(c) c.NoticeRange = 1.0F)
        Dim live = Start(map, liveScene, 1.5F, 1.5F)
        For i = 1 To 60 : live.Combat.Advance(0.05F) : Next
        ' Snapshot writes the live world's state back into liveScene after 60 ticks, so the
        ' serialized scene carries the NPC's runtime state.
        SceneEcsBridge.Snapshot(live.World, liveScene)
        ' After the JSON round trip, the components are expected to be a Dictionary(Of String,
        ' Object). The NPC state entry is re-serialized and read case-insensitively into a typed
        ' component.
        Dim restoredScene = SceneSerializer.Deserialize(
            JsonSerializer.Serialize(liveScene))
        Dim state = JsonSerializer.Deserialize(Of NpcStateComponent)(
            JsonSerializer.Serialize(DirectCast(restoredScene.Entities.Single(Function(e) e.Id = 2UI).Components,
                                                Dictionary(Of String, Object))("NpcStateComponent")),
            New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True})
        ' HomeX must equal the authored 7.5, and a zero seed counts as state that was not
        ' captured.
        Require(state.HomeSet AndAlso state.HomeX = 7.5F AndAlso state.Seed <> 0,
            "NPC state was not captured")

        ' Resuming from the save restores both the body and the AI exactly.
        Dim resumed = Start(map, restoredScene, 1.5F, 1.5F)
        ' Pose and mode are compared exactly before any tick runs on the resumed world.
        Dim liveTransform = live.World.GetComponent(Of TransformComponent)(New Entity(2UI))
        Dim resumedTransform = resumed.World.GetComponent(Of TransformComponent)(New Entity(2UI))
        Require(liveTransform.Px = resumedTransform.Px AndAlso liveTransform.Py = resumedTransform.Py AndAlso
                Nullable.Equals(resumed.Combat.NpcMode(2UI), live.Combat.NpcMode(2UI)),
            "Restored NPC pose/mode differs")

        ' ..and it stays close to the live NPC afterwards.
        For i = 1 To 60
            ' Both worlds advance in lockstep, and after 60 more ticks they only need to stay
            ' within 0.6 tiles on each axis, not match exactly.
            live.Combat.Advance(0.05F)
            resumed.Combat.Advance(0.05F)
        Next
        Require(Math.Abs(liveTransform.Px - resumedTransform.Px) < 0.6F AndAlso
                Math.Abs(liveTransform.Py - resumedTransform.Py) < 0.6F,
            $"Restored NPC diverged ({liveTransform.Px},{liveTransform.Py}) vs ({resumedTransform.Px},{resumedTransform.Py})")
        live.Combat.Dispose()
        resumed.Combat.Dispose()
    End Sub

End Module
