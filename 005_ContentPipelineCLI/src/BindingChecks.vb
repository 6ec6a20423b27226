' Runs headless checks that scripts bound to scene entities can grant, equip and tune weapons and
' push or stop physics bodies, with a callback's edits kept or discarded as a whole. Run calls
' three checks in order, and each throws through Require on the first unmet expectation.
' TestTransactions drives a ScriptRuntime directly over the small world from Scene and MakeMap.
' TestSession runs a similar script inside a CombatSession and then round-trips a snapshot.
' TestSample builds the ScriptedArmory sample, plays it through a campaign, then saves and reloads
' progress. Launcher is the shared lookup of the player's launcher in any world.
Imports System.IO
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports System.Text.Json
Imports System.Numerics

''' <summary>Headless gameplay checks for transactional authored bindings.</summary>
Friend Module BindingChecks
    ''' <summary>
    ''' Script asset path used both as the key of every source dictionary passed to the runtimes and
    ''' as the asset of entity 2's ScriptComponent, so the two must match for the script to be
    ''' found.
    ''' </summary>
    Private Const Asset As String = "proj:/scripts/armory.lua"

    ''' <summary>
    ''' Turns an unmet expectation into an exception prefixed with the module name; every check
    ''' fails the run through this.
    ''' </summary>
    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception($"Binding checks: {message}")
    End Sub

    Public Sub Run()
        TestTransactions()
        TestSession()
        TestSample()
        Console.WriteLine("Solid-body/weapon binding checks: OK")
    End Sub

    ''' <summary>
    ''' Builds a 12 by 8 grid whose single Floor layer has a cube at every cell, x 0 to 11 and y 0
    ''' to 7, so every position authored in Scene lies on floor.
    ''' </summary>
    Private Function MakeMap() As GridMap
        Dim map As New GridMap(12, 8)
        Dim floor = map.AddLayer("Floor")
        For y = 0 To 7
            For x = 0 To 11 : floor.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube}) : Next
        Next
        Return map
    End Function

    ''' <summary>
    ''' Authors entities with ids 1 to 4: player spawn, a scripted entity, a physics crate and a
    ''' solid block. Entities(1) is the item with id 2, which gets the script and the bindings, so
    ''' game.ref('crate') resolves to 3 and game.ref('block') to 4.
    ''' </summary>
    Private Function Scene() As Scene
        Dim value As New Scene("Armory")
        value.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 1.5F, 1.5F, 0))
        value.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Entity, 2, 1.5F, 5.5F, 0))
        value.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PhysicsCrate, 3, 4.5F, 4.5F, 0))
        value.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.SolidBlock, 4, 8.5F, 1.5F, 0))
        value.Entities(1).Components("ScriptComponent") = New ScriptComponent With {
            .Asset = Asset,
            .Bindings = New Dictionary(Of String, UInteger) From {{"crate", 3UI}, {"block", 4UI}}
        }
        Return value
    End Function

    ''' <summary>
    ''' Creates an empty World and fills it from the scene; used both for fresh worlds and for
    ''' loading a deserialized snapshot.
    ''' </summary>
    Private Function MakeWorld(sceneValue As Scene) As World
        Dim value As New World()
        SceneEcsBridge.Instantiate(value, sceneValue)
        Return value
    End Function

    ''' <summary>
    ''' Reads entity 1's loadout and returns its one weapon with id launcher; Single throws if there
    ''' is none or more than one.
    ''' </summary>
    Private Function Launcher(world As World) As WeaponComponent
        Return world.GetComponent(Of WeaponLoadoutComponent)(New Entity(1)).Weapons.Single(Function(item) item.Id = "launcher")
    End Function

    ''' <summary>
    ''' The first script must succeed as one callback: it checks the starting state, grants, equips
    ''' and tunes the launcher, and pushes the crate twice. The loop afterwards reruns a callback
    ''' that makes valid edits followed by one invalid command, expecting nothing to commit.
    ''' </summary>
    Private Sub TestTransactions()
        Dim script = String.Join(vbLf,
                                 "function on_start()",
                                 "local p=game.find('Player Spawn'); local c=game.ref('crate')",
                                 "assert(not game.weapon(p,'launcher').owned and game.read(p,'weapon')=='pistol')",
                                 "game.give_weapon(p,'launcher'); game.equip_weapon(p,'launcher')",
                                 "game.configure_weapon(p,'launcher','damage',90); game.configure_weapon(p,'launcher','shot_interval',0.5)",
                                 "local w=game.weapon(p,'launcher'); assert(w.owned and w.damage==90 and w.shot_interval==0.5 and w.kind=='Projectile')",
                                 "assert(game.read(p,'weapon')=='launcher')",
                                 "assert(game.read(c,'motion')=='Pushable' and game.read(c,'mass')>0 and game.read(c,'velocity_x')==0)",
                                 "game.push_body(c,2,0); game.push_body(c,1,0.5,0)",
                                 "state.ok=true", "end")
        Dim sceneValue = Scene()
        Dim world = MakeWorld(sceneValue)
        Dim committed As New List(Of ScriptChanges)()
        ' The dictionary maps the asset path to its source; the checks below expect on_start to
        ' have run after a single Advance.
        Using runtime As New ScriptRuntime(world, sceneValue, New Dictionary(Of String, String) From {{Asset, script}}, Nothing, 0, MakeMap(), Nothing)
            ' Collects every committed change set so they can be counted; one successful callback
            ' must yield exactly one.
            AddHandler runtime.ChangesCommitted, Sub(value) committed.Add(value)
            runtime.Advance(0.01F)
            Require(runtime.Diagnostics.Length = 0 AndAlso
                    world.GetComponent(Of ScriptStateComponent)(New Entity(2)).Values("ok").GetBoolean(),
                    $"API failed: {String.Join("; ", runtime.Diagnostics)}")
            Dim launcherValue = Launcher(world)
            Require(launcherValue.Owned AndAlso launcherValue.Damage = 90.0F AndAlso
                    launcherValue.ShotInterval = 0.5F, "Weapon grant/configuration did not commit")
            ' The equip_weapon call must surface as exactly one selection, entity 1 with launcher.
            Require(committed.Count = 1 AndAlso committed(0).WeaponSelections.SequenceEqual(
                            {(1UI, "launcher")}), "Weapon selection was not committed")
            ' The two pushes on entity 3 must be merged into one impulse whose expected sum is X
            ' 2+1 = 3, Y 0.5 and Z 0.
            Require(committed(0).Impulses.Count = 1 AndAlso
                    committed(0).Impulses(0).Item1 = 3UI AndAlso
                    committed(0).Impulses(0).Item2 = New Vector3(3.0F, 0.5F, 0.0F),
                    "Body pushes were not combined and committed")
        End Using

        ' Each entry is appended after a valid grant and a damage edit in the same callback; p
        ' refers to the local defined in that generated prefix. Every entry must be rejected with
        ' one diagnostic and must roll back the earlier edits too.
        For Each rejectedLine In {
                "game.push_body(game.ref('block'),1,0,0)",
                "game.push_body(game.ref('crate'),11,0,0)",
                "game.equip_weapon(p,'blade')",
                "game.give_weapon(p,'missing')",
                "game.give_weapon(p,'pistol',false)",
                "game.configure_weapon(p,'launcher','damage',-1)",
                "game.configure_weapon(p,'blade','range',9)",
                "game.configure_weapon(p,'launcher','magazine',9)",
                "game.stop_body(game.ref('block'))",
                "game.push_body(p,1,0,0)"}
            ' Fresh scene and world for each case, so an edit leaked by one case cannot mask the
            ' next.
            sceneValue = Scene()
            world = MakeWorld(sceneValue)
            committed.Clear()
            ' The prefix gives the launcher and sets damage 77, so a failed rollback would show up
            ' as an owned launcher or a damage of 77.
            script = "function on_start() local p=game.find('Player Spawn'); game.give_weapon(p,'launcher'); game.configure_weapon(p,'launcher','damage',77); " & rejectedLine & " end"
            Using runtime As New ScriptRuntime(world, sceneValue, New Dictionary(Of String, String) From {{Asset, script}}, Nothing, 0, MakeMap(), Nothing)
                AddHandler runtime.ChangesCommitted, Sub(value) committed.Add(value)
                runtime.Advance(0.01F)
                ' Exactly one diagnostic and no ChangesCommitted event: the whole callback is
                ' discarded, not just the bad command.
                Require(runtime.Diagnostics.Length = 1 AndAlso committed.Count = 0, $"Invalid command was accepted: {rejectedLine}")
                ' 60 is the damage the check expects an unedited launcher to have in a fresh
                ' world; any other value, such as 77, means the failed callback's edits reached
                ' the world.
                Require(Not Launcher(world).Owned AndAlso Launcher(world).Damage = 60.0F,
                        $"Failed callback leaked weapon edits: {rejectedLine}")
            End Using
        Next
    End Sub

    ''' <summary>
    ''' on_start equips and tunes the launcher and pushes the crate; on_update adds up dt and stops
    ''' the crate once once the total passes 0.5, using state.stopped so the stop is issued once.
    ''' </summary>
    Private Sub TestSession()
        Dim script = String.Join(vbLf, "local t=0",
                                 "function on_start()", "local p=game.find('Player Spawn')",
                                 "game.give_weapon(p,'launcher'); game.equip_weapon(p,'launcher'); game.configure_weapon(p,'launcher','damage',90)",
                                 "game.push_body(game.ref('crate'),3,0)", "end",
                                 "function on_update(dt)", "t=t+dt", "if t>0.5 and not state.stopped then game.stop_body(game.ref('crate')); state.stopped=true end", "end")
        Dim sceneValue = Scene(), map = MakeMap(), engine As New EngineRuntime()
        engine.CreateAndActivateWorld("Armory", sceneValue)
        Dim world = engine.Worlds.ActiveWorld.World
        ' The player controller starts at 1.5, 1.5 on the same map, matching the authored spawn
        ' position.
        Dim player As New GridPlayerController(map, 1.5F, 1.5F, 0, 0.0F, 0.0F, Nothing, Nothing)
        Using session As New CombatSession(engine, map, player, New Dictionary(Of String, String) From {{Asset, script}}, Nothing)
            ' The component is fetched once and its Px read after later steps, so the checks rely
            ' on the session updating this same instance.
            Dim crate = world.GetComponent(Of TransformComponent)(New Entity(3))
            Dim start = crate.Px
            ' Four steps of 0.1 bring t to about 0.4, below the 0.5 threshold, so the crate should
            ' still be moving along +X with Y held near its authored 4.5.
            For unused = 1 To 4 : session.Advance(0.1F) : Next
            Require(session.ScriptDiagnostics.Length = 0, $"Session script failed: {String.Join("; ", session.ScriptDiagnostics)}")
            Require(session.WeaponId = "launcher", $"Combat session did not equip the scripted weapon ({session.WeaponId})")
            Dim scriptedTravel = crate.Px - start
            Require(scriptedTravel > 0.3F AndAlso Math.Abs(crate.Py - 4.5F) < 0.05F, $"Pushed crate did not move along +X ({scriptedTravel}, {crate.Py})")
            ' Ten more steps carry t past 0.5, so on_update stops the crate; Px is sampled here
            ' and five further steps must change it by less than 0.01.
            For unused = 1 To 10 : session.Advance(0.1F) : Next
            Dim stopped = crate.Px
            For unused = 1 To 5 : session.Advance(0.1F) : Next
            Require(Math.Abs(crate.Px - stopped) < 0.01F, "Stopped crate kept sliding")
            ' Writes the live world back into the scene, serializes it to JSON and loads it into a
            ' new world, so weapon ownership, damage, selection and crate pose must survive the
            ' round trip.
            SceneEcsBridge.Snapshot(world, sceneValue)
            Dim restored = MakeWorld(SceneSerializer.Deserialize(JsonSerializer.Serialize(sceneValue)))
            Require(Launcher(restored).Owned AndAlso Launcher(restored).Damage = 90.0F AndAlso
                    restored.GetComponent(Of WeaponLoadoutComponent)(New Entity(1)).SelectedWeaponId = "launcher",
                    "Weapon configuration did not persist in the snapshot")
            Require(Math.Abs(restored.GetComponent(Of TransformComponent)(New Entity(3)).Px - crate.Px) < 0.0001F,
                    "Crate pose did not persist in the snapshot")
        End Using
    End Sub

    ''' <summary>
    ''' Copies the ScriptedArmory sample to a unique temp folder, builds and mounts its package,
    ''' then plays the level: walk until the launcher is equipped, let the script push the crate and
    ''' open the gate, walk to the checkpoint, and check that saved progress restores the weapon.
    ''' </summary>
    Private Sub TestSample()
        Dim root = Path.Combine(Path.GetTempPath(), "cr_armory_" & Guid.NewGuid().ToString("N"))
        ' The sample is looked up relative to the working directory first, then one level up.
        Dim source = Path.GetFullPath("Samples/ScriptedArmory")
        If Not Directory.Exists(source) Then source = Path.GetFullPath("../Samples/ScriptedArmory")
        Try
            For Each sourceFile In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
                Dim relative = Path.GetRelativePath(source, sourceFile)
                ' Files under the sample's Build folder are not copied, so earlier build output
                ' does not enter the temp project.
                If relative.StartsWith("Build" & Path.DirectorySeparatorChar) Then Continue For
                Dim target = Path.Combine(root, relative)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.Copy(sourceFile, target)
            Next
            Dim packagePath = GameProjectBuilder.Build(GameProjectSession.Open(Path.Combine(root, "Game.crproject")), Nothing)
            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", packagePath)
            Try
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    Dim levelRun = campaign.Current
                    Dim world = levelRun.Runtime.Worlds.ActiveWorld.World
                    ' Entity ids here come from the sample's own scene, not from Scene above: 4 is
                    ' read as the crate and 3 as the gate door.
                    Dim crate = world.GetComponent(Of TransformComponent)(New Entity(4))
                    ' Up to 240 frames of 1/60 second (4 seconds) of forward input, stopping as
                    ' soon as the session reports the launcher equipped.
                    For unused = 1 To 240
                        levelRun.Player.StepMovement(1, 0, 0, 0, 1 / 60.0F, False)
                        levelRun.Combat.Advance(1 / 60.0F)
                        If levelRun.Combat.WeaponId = "launcher" Then Exit For
                    Next
                    Require(levelRun.Combat.ScriptDiagnostics.Length = 0,
                            $"Sample script failed: {String.Join("; ", levelRun.Combat.ScriptDiagnostics)}")
                    Require(levelRun.Combat.WeaponId = "launcher" AndAlso
                            Launcher(world).Damage = 90.0F AndAlso Launcher(world).ShotInterval = 0.5F,
                            "Sample did not equip the tuned launcher")
                    ' After 90 more frames (1.5 seconds) the crate must have moved below X 2.6 and
                    ' the door on entity 3 must be open.
                    For unused = 1 To 90
                        levelRun.Combat.Advance(1 / 60.0F)
                    Next
                    Require(crate.Px < 2.6F, $"Sample did not push the crate clear ({crate.Px}, {crate.Py})")
                    Require(world.GetComponent(Of DoorComponent)(New Entity(3)).IsOpen, "Sample gate did not open")
                    ' Steers toward X 4.5 within 0.03 using a sideways input of 0.3 whose sign
                    ' depends on which side of 4.5 the player is, moves forward once aligned, and
                    ' stops when a checkpoint is recorded or after 240 frames.
                    For unused = 1 To 240
                        If Math.Abs(levelRun.Player.X - 4.5F) > 0.03F Then
                            levelRun.Player.StepMovement(0, If(levelRun.Player.X < 4.5F, -0.3F, 0.3F), 0, 0, 1 / 60.0F, False)
                        Else
                            levelRun.Player.StepMovement(1, 0, 0, 0, 1 / 60.0F, False)
                        End If
                        levelRun.Combat.Advance(1 / 60.0F)
                        If campaign.HasCheckpoint Then Exit For
                    Next
                    Require(campaign.HasCheckpoint, $"Player did not reach the gate checkpoint ({levelRun.Player.X}, {levelRun.Player.Y})")
                    ' The same entry hash is passed to CaptureProgress and LoadProgress, so the
                    ' saved file and the reload agree on it.
                    Dim entryHash = New String("a"c, 64)
                    Dim progressPath = Path.Combine(root, "save.json")
                    GameProgressStore.Write(progressPath, campaign.CaptureProgress(entryHash), False)
                    ' A second campaign on the same package must, after loading the save, have the
                    ' launcher equipped, owned and at damage 90.
                    Using restoredCampaign = GameCampaign.Open(vfs, "proj", Nothing)
                        restoredCampaign.LoadProgress(progressPath, entryHash)
                        Dim restoredWorld = restoredCampaign.Current.Runtime.Worlds.ActiveWorld.World
                        Require(restoredCampaign.Current.Combat.WeaponId = "launcher" AndAlso
                                Launcher(restoredWorld).Owned AndAlso Launcher(restoredWorld).Damage = 90.0F,
                                $"Continue lost the scripted weapon configuration: checkpoint={campaign.HasCheckpoint} weapon={restoredCampaign.Current.Combat.WeaponId} owned={Launcher(restoredWorld).Owned} damage={Launcher(restoredWorld).Damage}")
                    End Using
                End Using
            Finally
                ' Unmounting in Finally releases the package even when a check throws.
                vfs.Unmount("proj")
            End Try
        Finally
            ' Deleting the temp copy is best effort; a failure is swallowed so it cannot replace
            ' the check's own exception.
            Try
                Directory.Delete(root, True)
            Catch
            End Try
        End Try
    End Sub
End Module
