' Checks impact decals in two stages: shots inside a walled 10x10 room, then a save-and-continue
' round trip through a built game project. The shared helpers let each scenario set up in the same
' way. MakeMap builds the room, Start wires a runtime, a player at the room centre and a combat
' session, and Fire retries until a shot goes out and then lets the hit resolve. Placement covers
' wall and floor normals, idempotent repeat hits, meshing, the decal limit, the disabled state,
' props that leave no mark and slow projectiles. The save stage writes progress, restores it, then
' forges an out-of-range normal that loading must reject.
Imports System.IO

Imports System.Text.Json.Nodes
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports TaldaNex.Engine.Rendering.Grid

''' <summary> Persistent impact decals, live hit normals, limits, and save protection. </summary>
Friend Module DecalChecks
    ''' <summary>
    ''' Any failed expectation throws and ends the run.
    ''' </summary>
    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("Decal checks: " & message)
    End Sub

    Public Sub Run()
        TestPlacement()
        TestSavedProgress()
        Console.WriteLine("Impact decal checks: OK")
    End Sub

    ''' <summary>
    ''' The room brush covers cells 0 to 9, and later checks expect a wall face near Z = 9 and a
    ''' floor surface near height 0.5.
    ''' </summary>
    Private Function MakeMap() As GridMap
        Dim map As New GridMap(10, 10)
        map.AddLayer("Floor")
        WorldBuilding.Apply(map, 0, WorldBrush.Room, 0, 0, 9, 9, Nothing, 0, Nothing, Nothing)
        Return map
    End Function

    ''' <summary>
    ''' Returns the session, the player and the active ECS world as Item1, Item2 and Item3; the
    ''' player always starts at (5.5, 5.5).
    ''' </summary>
    Private Function Start(map As GridMap, sceneData As Scene, yaw As Single, pitch As Single) As (CombatSession, GridPlayerController, TaldaNex.Engine.Core.ECS.World)
        Dim runtime As New EngineRuntime()
        runtime.CreateAndActivateWorld("Decals", sceneData)
        Dim player As New GridPlayerController(map, 5.5F, 5.5F, 0, yaw, pitch, Nothing, Nothing)
        Return (New CombatSession(runtime, map, player, Nothing, Nothing), player, runtime.Worlds.ActiveWorld.World)
    End Function

    ''' <summary>
    ''' Tries up to 40 times at 0.05 s apart, about 2 s in all, so a weapon that is not ready yet
    ''' still gets to fire. After a shot it advances three more steps so the impact resolves. It
    ''' returns False only if no shot goes out.
    ''' </summary>
    Private Function Fire(session As CombatSession) As Boolean
        For attempt As Integer = 1 To 40
            If session.TryFire() Then
                For i As Integer = 1 To 3 : session.Advance(0.05F) : Next
                Return True
            End If
            session.Advance(0.05F)
        Next
        Return False
    End Function

    Private Sub TestPlacement()
        Dim map = MakeMap()
        Dim decalScene As New Scene("Decals")
        decalScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 5.5F, 5.5F, 0))
        Dim setup = Start(map, decalScene, 0, 0)

        ' Hitscan wall impact persists, renders, is idempotent, and faces the player.
        Require(Fire(setup.Item1), "Could not fire at the wall")
        ' Aimed straight ahead from (5.5, 5.5), the shot meets the Z = 9 wall, and its decal must
        ' face back toward the player with normal Z = -1.
        Require(setup.Item1.Decals.Count = 1, $"Wall impact left {setup.Item1.Decals.Count} decals")
        Dim wall = setup.Item1.Decals(0)
        Require(wall.NormalZ = -1 AndAlso Math.Abs(wall.Z - 9) < 0.03F AndAlso Math.Abs(wall.X - 5.5F) < 0.01F, $"Wall decal at ({wall.X},{wall.Y},{wall.Z}) normal ({wall.NormalX},{wall.NormalY},{wall.NormalZ})")
        ' The same aim hits the same spot, so the count must stay at one.
        Require(Fire(setup.Item1) AndAlso setup.Item1.Decals.Count = 1, "Repeated impact stacked a second decal")
        ' Pitching down 60 degrees moves the hit onto the floor, where the normal must be +Y.
        setup.Item2.LookDegrees(0, -60.0F)
        Require(Fire(setup.Item1) AndAlso setup.Item1.Decals.Count = 2, "Floor impact missing")
        Dim floor = setup.Item1.Decals(1)
        Require(floor.NormalY = 1 AndAlso Math.Abs(floor.Y - 0.5F) < 0.03F, $"Floor decal at height {floor.Y} normal {floor.NormalY}")
        Dim mesh = CombatEffectMeshBuilder.Build(setup.Item1.CapturePresentation(), setup.Item2.CreateCamera(), 800, 600)
        Require(mesh.WorldVertices.Length >= 288, "Decals were not meshed")

        ' The component limit recycles the oldest impact.
        setup.Item3.GetComponent(Of CombatEffectsComponent)(New Entity(1)).DecalLimit = 3
        For Each pitch In {40.0F, 40.0F, 40.0F}
            setup.Item2.LookDegrees(pitch, 0)
            Require(Fire(setup.Item1), "Could not fire for the limit check")
        Next
        Require(setup.Item1.Decals.Count = 3 AndAlso Not setup.Item1.Decals.Any(Function(d) d.NormalZ = -1 AndAlso Math.Abs(d.X - 5.5F) < 0.01F), "Decal limit did not recycle the oldest decal")
        setup.Item3.GetComponent(Of CombatEffectsComponent)(New Entity(1)).Enabled = False
        ' Disabling the component removes decals from the presentation, even though the session
        ' may still hold them.
        Require(setup.Item1.CapturePresentation().Decals.Count = 0, "Disabled effects still drew decals")
        ' Each scenario disposes its session before the map is reused.
        setup.Item1.Dispose()

        ' Movable props are not terrain: no impact stamp.
        decalScene = New Scene("Decals")
        decalScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 5.5F, 5.5F, 0))
        ' The crate sits two cells in front of the player, and a 10-degree downward aim hits it
        ' before the wall.
        decalScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PhysicsCrate, 2, 5.5F, 7.5F, 0))
        setup = Start(map, decalScene, 0, -10.0F)
        Require(Fire(setup.Item1) AndAlso setup.Item1.Decals.Count = 0, "Crate hit left a terrain decal")
        setup.Item1.Dispose()

        ' A real slow projectile stamps on its own shaped wall contact.
        decalScene = New Scene("Decals")
        Dim launcher = GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 5.5F, 5.5F, 0)
        ' A projectile weapon at speed 40, with the loadout component removed, makes the hit come
        ' from a real projectile rather than a hitscan.
        launcher.Components("WeaponComponent") = New WeaponComponent With {.AttackKind = WeaponAttackKind.Projectile, .ProjectileSpeed = 40}
        launcher.Components.Remove("WeaponLoadoutComponent")
        decalScene.Entities.Add(launcher)
        ' With yaw 90 the projectile heads for the X = 9 wall, about 3.5 units away, so under 0.1
        ' s of the 1 s simulated below is enough; the expected normal is -X.
        setup = Start(map, decalScene, 90, 0)
        Require(setup.Item1.TryFire(), "Could not launch a projectile")
        For i As Integer = 1 To 20 : setup.Item1.Advance(0.05F) : Next
        Require(setup.Item1.Decals.Count = 1 AndAlso setup.Item1.Decals(0).NormalX = -1, "Projectile impact did not leave a wall decal")
        setup.Item1.Dispose()
    End Sub

    ''' <summary>Continue restores an authored impact marker, and the save codec defends its shape.</summary>
    Private Sub TestSavedProgress()
        ' A unique temp folder per run, deleted in the outer Finally.
        Dim root = Path.Combine(Path.GetTempPath(), "cr_decal_save_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = GameProjectSession.Create(Path.Combine(root, "Game.crproject"), "Decal save")
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
            Dim levelScene = session.Documents(session.Project.Levels(0).Id).Scene
            Dim spawnMarker = levelScene.Entities.Single(Function(item) item.Name = "Player Spawn")
            Dim authoring = New TaldaNex.Engine.Core.ECS.World()
            SceneEcsBridge.Instantiate(authoring, levelScene)
            Dim spawn = authoring.GetComponent(Of TransformComponent)(New Entity(spawnMarker.Id))
            ' A checkpoint with id 91 placed at the spawn position is what lets HasCheckpoint be
            ' true at the check below.
            levelScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 91, spawn.Px, spawn.Py, 0))
            Dim container = GameProjectBuilder.Build(session, Nothing)
            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", container)
            Try
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    Dim level = campaign.Current
                    ' Looking 70 degrees down puts the single shot on the floor, giving one decal
                    ' to save.
                    level.Player.LookDegrees(0, -70)
                    Require(level.Combat.TryFire(), "Could not fire before the checkpoint")
                    For i As Integer = 1 To 5 : level.Combat.Advance(0.05F) : Next
                    Require(campaign.HasCheckpoint AndAlso level.Combat.Decals.Count = 1, $"Checkpoint/decal setup failed ({campaign.HasCheckpoint}, {level.Combat.Decals.Count})")
                    ' The same hash string is passed to CaptureProgress and to both LoadProgress
                    ' calls.
                    Dim hash As New String("d"c, 64)
                    Dim savePath = Path.Combine(root, "save.json")
                    GameProgressStore.Write(savePath, campaign.CaptureProgress(hash), False)
                    ' A fresh campaign opened on the same mount must get the decal back both in
                    ' the session and in its presentation.
                    Using restored = GameCampaign.Open(vfs, "proj", Nothing)
                        restored.LoadProgress(savePath, hash)
                        Require(restored.Current.Combat.Decals.Count = 1 AndAlso restored.Current.Combat.CapturePresentation().Decals.Count = 1, "Continue lost the impact decal")
                    End Using
                    ' A forged, out-of-range normal cannot slip in.
                    Dim text = File.ReadAllText(savePath)
                    ' VB strings do not process escapes, so this is the literal six-character
                    ' text; the probe matches quotes written in that escaped form in the save.
                    Dim quote = "\u0022"
                    ' Changes the floor normal from 1 to 5, outside the unit range a normal can
                    ' take.
                    Dim forged = text.Replace("NormalY" & quote & ":1,", "NormalY" & quote & ":5,")
                    Require(forged <> text, "Forged-save probe did not find the decal normal in the save")
                    If forged <> text Then
                        File.WriteAllText(savePath, forged)
                        Using restored = GameCampaign.Open(vfs, "proj", Nothing)
                            ' Loading must fail with InvalidDataException; if the load succeeds,
                            ' the check throws, and any other exception type propagates.
                            Try : restored.LoadProgress(savePath, hash) : Throw New Exception("Decal checks: forged decal save was accepted")
                            Catch ex As InvalidDataException : End Try
                        End Using
                    End If
                End Using
            Finally
                vfs.Unmount("proj")
            End Try
        Finally
            ' Cleanup errors are swallowed so they cannot hide the result of the checks.
            Try : Directory.Delete(root, True) : Catch ex As Exception : End Try
        End Try
    End Sub
End Module
