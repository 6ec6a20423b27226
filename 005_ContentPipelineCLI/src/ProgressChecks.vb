' Runs an end-to-end check of saved game progress and throws on the first expectation that fails.
' It authors a two-level project, builds a package, and takes GameCampaign through capture, write,
' inspect, load, restart, validation and level transitions against files from GameProgressStore.
' One temporary directory holds the project, package copies and save files, and the outer Finally
' removes it. The steps depend on their order: the save at savePath is written several times, and
' later recovery checks rely on the .bak that earlier writes leave behind. CheckStairPlayer then
' repeats a save round trip on a separate stair project.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing

Friend Module ProgressChecks
    Public Sub Run()
        ' A fresh GUID in "N" format (32 hex digits, no hyphens) gives each run its own directory,
        ' so leftovers from a previous run cannot affect the file checks.
        Dim temporary = Path.Combine(Path.GetTempPath(), "cr_progress_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = GameProjectSession.Create(
                Path.Combine(temporary, "Game.crproject"),
                "Persistent progress")
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
            ' firstLevel comes with the new project; nextLevel is added so the first level's exit
            ' has a destination.
            Dim firstLevel = session.Project.Levels(0)
            Dim nextLevel = session.AddLevel("Next level")
            Dim firstScene = session.Documents(firstLevel.Id).Scene
            ' The checkpoint, key and health pickup share one position. The checks below expect a
            ' single combat tick to activate the checkpoint and mark both pickups collected.
            firstScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 2UI, 4.5F, 2.5F, 0))
            firstScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.KeyPickup, 3UI, 4.5F, 2.5F, 0))
            firstScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.HealthPickup, 4UI, 4.5F, 2.5F, 0))
            firstScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Door, 5UI, 4.5F, 3.5F, 0))
            Dim patrol = GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 6UI, 6.5F, 5.5F, 0)
            ' Replacing the component sets a known authored AttackRange. Changing it later must
            ' make a save incompatible.
            patrol.Components("EnemyComponent") = New EnemyComponent With {
                .AttackRange = 0.1F
            }
            firstScene.Entities.Add(patrol)
            Dim nextExit = GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 7UI, 4.5F, 5.5F, 0)
            ' With RequireEnemiesDefeated False, this exit works while enemy 6 is still alive.
            nextExit.Components("ExitComponent") = New ExitComponent With {
                .DestinationLevelId = nextLevel.Id,
                .RequireEnemiesDefeated = False
            }
            firstScene.Entities.Add(nextExit)
            ' This exit has no DestinationLevelId and sits in the second level. The checks expect
            ' reaching it to finish the campaign rather than advance. Reusing id 2 does not clash,
            ' because it goes into a different scene.
            Dim finalExit = GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 2UI, 4.5F, 2.5F, 0)
            finalExit.Components("ExitComponent") = New ExitComponent With {
                .RequireEnemiesDefeated = False
            }
            session.Documents(nextLevel.Id).Scene.Entities.Add(finalExit)

            Dim packagePath = GameProjectBuilder.Build(session, Nothing)
            Dim fingerprint = GameProgressStore.Fingerprint(packagePath)
            Dim movedPackage = Path.Combine(temporary, "copy.crpak")
            ' The copy has the same bytes at a different path, so an equal fingerprint shows that
            ' save identity follows package content, not location.
            File.Copy(packagePath, movedPackage)
            Require(
                GameProgressStore.Fingerprint(movedPackage) = fingerprint,
                "Moving a package changed its save identity")
            Dim savePath As String
            Dim vfs As SimpleVfs
            ' Appending a single zero byte to the copy must change its fingerprint. The original
            ' package, not the copy, is the one mounted below.
            Using stream = New FileStream(movedPackage, FileMode.Append)
                stream.WriteByte(0)
            End Using
            Require(GameProgressStore.Fingerprint(movedPackage) <> fingerprint, "Changed package bytes reused a save identity")
            ' An empty scope is the campaign slot. Editor play further down uses a level scope and
            ' must resolve to a different file.
            savePath = GameProgressStore.SavePath(temporary, fingerprint, "")
            vfs = New SimpleVfs()
            vfs.Mount("proj", packagePath)
            Try
                Dim campaign = GameCampaign.Open(vfs, "proj", Nothing)
                Dim initialRun = campaign.Current
                ' No file exists yet, so inspection must return Nothing rather than throw.
                Require(campaign.InspectProgress(savePath, fingerprint) Is Nothing,
                    "Missing progress did not return an empty slot")
                ' This capture is taken before any gameplay, so it holds the level-entry state.
                ' The backup checks near the end depend on this being the first write to savePath.
                Dim entryData = campaign.CaptureProgress(fingerprint)
                GameProgressStore.Write(savePath, entryData, False)
                Dim freshCampaign = GameCampaign.Open(vfs, "proj", Nothing)
                freshCampaign.LoadProgress(savePath, fingerprint)
                Require(
                    freshCampaign.Current.Runtime.IsPaused AndAlso Not freshCampaign.HasCheckpoint AndAlso
                    freshCampaign.CurrentLevelId = firstLevel.Id,
                    "Entry save failed in a fresh campaign")
                ' Loading into freshCampaign must leave the other campaign's run object untouched.
                Require(
                    ReferenceEquals(initialRun, campaign.Current),
                    "Inspect/load altered another campaign")
                Dim activeWorld = initialRun.Runtime.Worlds.ActiveWorld.World
                ' These values give the checkpoint distinct state to save: health 60, magazine 2
                ' with reserve 7, and enemy 6 at 25 health. The tick then activates the
                ' checkpoint. The loaded assertions later expect health 100, not the 60 set here.
                initialRun.Combat.RestorePlayerState(60.0F, Nothing, Nothing)
                initialRun.Combat.RestoreAmmunition(New WeaponAmmunition(2, 7))
                activeWorld.GetComponent(Of HealthComponent)(New Entity(6UI)).Current = 25.0F
                initialRun.Player.LookDegrees(12.0F, 8.0F)
                initialRun.Combat.Advance(0.1F)
                Require(campaign.HasCheckpoint, "Fixture did not activate checkpoint")

                Dim savedData = campaign.CaptureProgress(fingerprint)
                ' A JSON round trip gives an independent copy, so editing it leaves savedData as
                ' captured.
                Dim restoredProgress = JsonSerializer.Deserialize(Of GameProgressData)(JsonSerializer.Serialize(savedData))
                Dim savedLevel = SceneSerializer.Deserialize(restoredProgress.Checkpoint.SceneJson)
                Dim authoredDoor = JsonNode.Parse(JsonSerializer.Serialize(
                    savedLevel.Entities.Single(Function(actor) actor.Id = 5UL).Components("DoorComponent"))).AsObject()
                ' ToArray materializes the matching keys first, because removing entries from a
                ' JsonObject while enumerating it would break the enumeration. The name match
                ' ignores case.
                For Each field In authoredDoor.Select(Function(item) item.Key).
                    Where(Function(name) String.Equals(name, "Activation", StringComparison.OrdinalIgnoreCase)).
                    ToArray()
                    authoredDoor.Remove(field)
                Next
                savedLevel.Entities.Single(Function(actor) actor.Id = 5UL).Components("DoorComponent") =
                    JsonSerializer.SerializeToElement(authoredDoor)
                restoredProgress.Checkpoint.SceneJson = JsonSerializer.Serialize(savedLevel)
                ' Validation must still accept the save after the door's Activation property is
                ' stripped from the checkpoint scene.
                campaign.ValidateProgress(restoredProgress, fingerprint)
                ' This second write replaces the entry save, so the .bak must now hold the entry
                ' save.
                GameProgressStore.Write(savePath, savedData, False)
                Require(File.Exists(savePath & ".bak"), "Atomic replacement did not keep a backup")

                ' Zeroing the original run after saving means the matching values asserted below
                ' can only come from the file.
                initialRun.Combat.RestorePlayerState(0.0F, Nothing, Nothing)
                initialRun.Combat.RestoreAmmunition(New WeaponAmmunition(0, 0))
                activeWorld.GetComponent(Of HealthComponent)(New Entity(6UI)).Current = 0.0F
                freshCampaign = GameCampaign.Open(vfs, "proj", Nothing)
                Dim continuationRun = freshCampaign.Current
                Dim savedSummary = freshCampaign.InspectProgress(savePath, fingerprint)
                ' Inspection must report the checkpoint label from the primary file without
                ' swapping freshCampaign's current run.
                Require(savedSummary.CheckpointLabel = savedData.Checkpoint.Label AndAlso Not savedSummary.FromBackup _
                    AndAlso ReferenceEquals(continuationRun, freshCampaign.Current),
                    "Save inspection mutated the run or lost metadata")
                freshCampaign.LoadProgress(savePath, fingerprint)
                Dim loadedRun = freshCampaign.Current
                Dim loadedWorld = loadedRun.Runtime.Worlds.ActiveWorld.World
                ' Expected values after loading: health 100, key "gold", one open door, ammunition
                ' 2/7, and no reload in progress.
                Require(
                    freshCampaign.HasCheckpoint AndAlso
                    loadedRun.Combat.Health = 100.0F AndAlso
                    loadedRun.Combat.Keys.SequenceEqual({"gold"}) AndAlso
                    loadedRun.Combat.DoorsOpen = 1 AndAlso
                    loadedRun.Combat.MagazineAmmo = 2 AndAlso
                    loadedRun.Combat.ReserveAmmo = 7 AndAlso
                    Not loadedRun.Combat.IsReloading,
                    "Continue lost saved player/inventory/door/ammo state")
                ' Enemy 6 keeps the 25 health set before saving, and both pickups stay collected
                ' instead of respawning.
                Require(loadedWorld.GetComponent(Of HealthComponent)(New Entity(6UI)).Current = 25.0F AndAlso
                    loadedWorld.GetComponent(Of PickupComponent)(New Entity(3UI)).Collected AndAlso
                    loadedWorld.GetComponent(Of PickupComponent)(New Entity(4UI)).Collected,
                    "Continue lost saved enemy/pickup state")
                ' Position and look must match the checkpoint exactly, and the run must still be
                ' paused, so no gameplay ran during load.
                Require(
                    loadedRun.Player.X = savedData.Checkpoint.X AndAlso
                    loadedRun.Player.Y = savedData.Checkpoint.Y AndAlso
                    loadedRun.Player.FeetHeight = savedData.Checkpoint.FeetHeight AndAlso
                    loadedRun.Player.Yaw = savedData.Checkpoint.Yaw AndAlso
                    loadedRun.Player.Pitch = savedData.Checkpoint.Pitch AndAlso
                    loadedRun.Runtime.IsPaused,
                    "Continue lost exact pose or ran gameplay")
                Require(loadedRun.Combat.CapturePresentation().WorldEffects.Count = 0 AndAlso
                    loadedRun.Combat.CapturePresentation().HitMarker = 0.0F,
                    "Continue retained transient effects")

                ' Restart uses the entry snapshot inside the save: health and magazine from
                ' EntryPlayer, no keys, no open doors and no checkpoint.
                freshCampaign.RestartFromEntry()
                Require(
                    Not freshCampaign.HasCheckpoint AndAlso
                    freshCampaign.Current.Combat.Health = entryData.EntryPlayer.Health AndAlso
                    freshCampaign.Current.Combat.Keys.Length = 0 AndAlso
                    freshCampaign.Current.Combat.MagazineAmmo = entryData.EntryPlayer.Magazine AndAlso
                    freshCampaign.Current.Combat.DoorsOpen = 0,
                    "Continue lost the original level entry state")
                ' Reloading the checkpoint gives the Reject calls below a loaded run whose
                ' identity they can check stays the same.
                freshCampaign.LoadProgress(savePath, fingerprint)
                ' Each change below must fail validation with InvalidDataException or
                ' ArgumentException. They cover: a fabricated fingerprint; a level scope in the
                ' campaign slot; an unknown level; version 99; a completed flag; an out-of-range
                ' position; a feet height off by 0.4; an overflowing elevation; an unknown
                ' checkpoint label; impossible health, key and magazine values; altered authored
                ' or placed world data; and a missing scene entity.
                Reject(
                    freshCampaign, savedData,
                    Sub(data) data.PackageFingerprint = New String("a"c, 64))
                Reject(freshCampaign, savedData, Sub(data) data.Scope = firstLevel.Id)
                Reject(freshCampaign, savedData, Sub(data) data.CurrentLevelId = Guid.NewGuid().ToString("N"))
                Reject(freshCampaign, savedData, Sub(data) data.Version = 99)
                Reject(freshCampaign, savedData, Sub(data) data.Completed = True)
                Reject(freshCampaign, savedData, Sub(data) data.Checkpoint.X = -20.0F)
                Reject(freshCampaign, savedData, Sub(data) data.Checkpoint.FeetHeight += 0.4F)
                Reject(freshCampaign, savedData, Sub(data) data.Checkpoint.Elevation = Integer.MaxValue)
                Reject(freshCampaign, savedData, Sub(data) data.Checkpoint.Label = "Missing checkpoint")
                Reject(freshCampaign, savedData, Sub(data) data.Checkpoint.Player.Health = 1000.0F)
                Reject(freshCampaign, savedData, Sub(data) data.EntryPlayer.Keys = {"unknown"})
                Reject(freshCampaign, savedData, Sub(data) data.Checkpoint.Player.Magazine = 999)
                Reject(
                    freshCampaign, savedData,
                    Sub(data) ChangeWorld(
                        data, Sub(wrongWorld) wrongWorld.GetComponent(Of EnemyComponent)(
                            New Entity(6UI)).AttackRange = 99.0F))
                Reject(
                    freshCampaign, savedData,
                    Sub(data) ChangeWorld(
                        data, Sub(wrongWorld) wrongWorld.GetComponent(Of TransformComponent)(
                            New Entity(6UI)).Px = -10.0F))
                Reject(
                    freshCampaign, savedData,
                    Sub(data) ChangeWorld(
                        data, Sub(wrongWorld) wrongWorld.GetComponent(Of HealthComponent)(
                            New Entity(1UI)).Current = 50.0F))
                Reject(
                    freshCampaign, savedData,
                    Sub(data)
                        Dim changedScene = SceneSerializer.Deserialize(data.Checkpoint.SceneJson)
                        changedScene.Entities.RemoveAt(0)
                        data.Checkpoint.SceneJson = JsonSerializer.Serialize(changedScene)
                    End Sub)

                ' The same AttackRange change as one of the Reject cases, but this time written to
                ' disk through the store, which produces a checksummed file, as the failure
                ' message states.
                Dim disagreedData = JsonSerializer.Deserialize(Of GameProgressData)(JsonSerializer.Serialize(savedData))
                ChangeWorld(
                    disagreedData,
                    Sub(wrongWorld) wrongWorld.GetComponent(Of EnemyComponent)(
                        New Entity(6UI)).AttackRange = 99.0F)
                Dim incompatiblePath = Path.Combine(temporary, "incompatible.crsave")
                GameProgressStore.Write(incompatiblePath, disagreedData, False)
                Dim preservedRun = freshCampaign.Current
                Try
                    freshCampaign.LoadProgress(incompatiblePath, fingerprint)
                    ' This sentinel escapes the Try, because the Catch only matches
                    ' InvalidDataException.
                    Throw New Exception("A checksummed save with changed authored settings was loaded")
                Catch ex As InvalidDataException
                End Try
                Require(ReferenceEquals(preservedRun, freshCampaign.Current),
                    "Incompatible disk save replaced the live run")

                ' Passing a level id opens editor play for that level. Its progress scope must be
                ' that id, and its save path must differ from the campaign save.
                Dim editorPlay = GameCampaign.Open(vfs, "proj", firstLevel.Id)
                Require(editorPlay.ProgressScope = firstLevel.Id AndAlso
                    GameProgressStore.SavePath(temporary, fingerprint, editorPlay.ProgressScope) <> savePath,
                    "Editor current-level play shared campaign progress")
                ' The unchanged campaign save must still be rejected by the editor-scoped
                ' campaign, while the editor's own capture validates.
                Reject(editorPlay, savedData,
                    Sub(data)
                    End Sub)
                Dim editorProgress = editorPlay.CaptureProgress(fingerprint)
                editorPlay.ValidateProgress(editorProgress, fingerprint)

                Dim entryBackup = File.ReadAllBytes(savePath & ".bak")
                ' The primary file is made unparseable. Loading must fall back to .bak, which
                ' holds the entry save, so no checkpoint is active afterwards.
                File.WriteAllText(savePath, "{truncated")
                preservedRun = freshCampaign.Current
                Dim recovered = freshCampaign.LoadProgress(savePath, fingerprint)
                Require(recovered.FromBackup AndAlso Not freshCampaign.HasCheckpoint,
                    "Damaged primary did not recover the previous entry save")
                ' With True as the last argument, the existing .bak must stay byte-identical to
                ' the entry backup read above.
                GameProgressStore.Write(savePath, savedData, True)
                Require(File.ReadAllBytes(savePath & ".bak").SequenceEqual(entryBackup),
                    "Repair overwrote the valid backup")
                ' Changing the magazine text without updating the checksum must make inspection
                ' fall back to the backup. The edit depends on the file containing that exact
                ' text, with a space after the colon.
                File.WriteAllText(savePath, File.ReadAllText(savePath).Replace("""magazine"": 2",
                    """magazine"": 3"))
                Require(freshCampaign.InspectProgress(savePath, fingerprint).FromBackup, "Checksum corruption was accepted")
                ' With both files damaged, load must throw InvalidDataException and keep the
                ' active run.
                File.WriteAllText(savePath & ".bak", "damaged too")
                preservedRun = freshCampaign.Current
                Try
                    freshCampaign.LoadProgress(savePath, fingerprint)
                    Throw New Exception("Two damaged saves were accepted")
                Catch ex As InvalidDataException
                End Try
                Require(ReferenceEquals(preservedRun, freshCampaign.Current),
                    "Failed disk restore replaced the active run")
                GameProgressStore.Write(savePath, savedData, False)
                Dim beforeFailedSave = File.ReadAllBytes(savePath)
                ' Holding the destination open with only read sharing makes replacement fail with
                ' IOException. The file must then keep its previous bytes, and no *.tmp may remain
                ' in the top-level temporary directory.
                Using locked = New FileStream(savePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Try
                        GameProgressStore.Write(savePath, entryData, False)
                        Throw New Exception("A locked destination unexpectedly permitted replacement")
                    Catch expected As IOException
                    End Try
                End Using
                Require(File.ReadAllBytes(savePath).SequenceEqual(beforeFailedSave) AndAlso
                    Directory.GetFiles(temporary, "*.tmp").Length = 0,
                    "Failed atomic save damaged the file or leaked a temporary")

                freshCampaign.LoadProgress(savePath, fingerprint)
                loadedRun = freshCampaign.Current
                ' Unpausing lets the loaded run move. Health is set to 70 so the next level can be
                ' shown to carry that value.
                loadedRun.Runtime.IsPaused = False
                loadedRun.Player.LookDegrees(loadedRun.Player.Yaw, -loadedRun.Player.Pitch)
                loadedRun.Combat.RestorePlayerState(70.0F, Nothing, Nothing)
                ' Eighteen steps of 0.1 s forward movement, with a combat tick after each, are
                ' expected to reach exit 7 and let AdvanceExit enter the next level without a
                ' checkpoint.
                For [step] = 1 To 18
                    loadedRun.Player.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F, False)
                    loadedRun.Combat.Advance(0.1F)
                Next
                Require(freshCampaign.AdvanceExit() AndAlso
                    freshCampaign.CurrentLevelId = nextLevel.Id AndAlso
                    Not freshCampaign.HasCheckpoint,
                    "Fixture did not enter next level")
                Dim transitionData = freshCampaign.CaptureProgress(fingerprint)
                ' Saving right after the transition must carry health 70, the gold key and
                ' magazine 2 into a newly opened campaign.
                GameProgressStore.Write(savePath, transitionData, False)
                Dim resumedCampaign = GameCampaign.Open(vfs, "proj", Nothing)
                resumedCampaign.LoadProgress(savePath, fingerprint)
                Require(
                    resumedCampaign.CurrentLevelId = nextLevel.Id AndAlso
                    Not resumedCampaign.HasCheckpoint AndAlso
                    resumedCampaign.Current.Combat.Health = 70.0F AndAlso
                    resumedCampaign.Current.Combat.Keys.Contains("gold") AndAlso
                    resumedCampaign.Current.Combat.MagazineAmmo = 2,
                    "Saved transition lost carried entry state")
                resumedCampaign.Current.Runtime.IsPaused = False
                ' One tick at the final exit is expected to finish the campaign, and AdvanceExit
                ' returns False because no level follows.
                resumedCampaign.Current.Combat.Advance(0.1F)
                Require(Not resumedCampaign.AdvanceExit() AndAlso resumedCampaign.IsFinished,
                    "Final exit did not finish the campaign")
                GameProgressStore.Write(savePath, resumedCampaign.CaptureProgress(fingerprint), False)
                ' A completed save must reopen as unfinished at the last level, the safe replay
                ' point, rather than as a finished campaign.
                Dim completedCampaign = GameCampaign.Open(vfs, "proj", Nothing)
                savedSummary = completedCampaign.LoadProgress(savePath, fingerprint)
                Require(savedSummary.Completed AndAlso Not completedCampaign.IsFinished AndAlso
                    Not completedCampaign.Current.Combat.IsComplete AndAlso
                    completedCampaign.CurrentLevelId = nextLevel.Id,
                    "Completed save did not reopen at its safe replay point")
            Finally
                ' Unmounting in Finally releases the package even when a check throws.
                vfs.Unmount("proj")
            End Try
            ' The stair check runs inside the outer Try, so its files are removed by the same
            ' cleanup.
            CheckStairPlayer(temporary)
        Finally
            Dim full = Path.GetFullPath(temporary)
            ' The trailing separator stops a sibling directory whose name merely starts with the
            ' temp path from matching. Deletion happens only inside the system temp directory, and
            ' the comparison ignores case.
            Dim temporaryRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath())) & Path.DirectorySeparatorChar
            If full.StartsWith(temporaryRoot, StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(full) Then
                Directory.Delete(full, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-level stair map and checks that a checkpoint taken while the player stands on
    ''' the first tread restores the same support and still allows the climb to finish.
    ''' </summary>
    Private Sub CheckStairPlayer(temporary As String)
        Dim session = GameProjectSession.Create(Path.Combine(temporary, "stairs", "Game.crproject"),
            "Stair checkpoint")
        GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
        Dim map = New GridMap(10, 10)
        map.AddLayer("Floor")
        WorldBuilding.Apply(map, 0, WorldBrush.Floor, 0, 0, 9, 9, Nothing, 0, Nothing, Nothing)
        map.Layers.Add(New GridLayer("Upper", 10, 10, 3))
        WorldBuilding.Apply(map, 3, WorldBrush.Floor, 0, 0, 9, 9, Nothing, 0, Nothing, Nothing)
        ' The stair flight covers only cell (4,4), so the player spawned at Y 3.5 is one cell
        ' before it.
        WorldBuilding.Apply(map, 0, WorldBrush.StairFlight, 4, 4, 4, 4, Nothing, 0, Nothing, Nothing)
        Dim stairScene = New Scene("Stair checkpoint")
        stairScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1UI, 4.5F, 3.5F, 0))
        Dim starter = GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 2UI, 4.5F, 3.5F, 0)
        ' A radius of 1.0 puts the checkpoint within reach of the spawn point at the same
        ' position.
        starter.Components("CheckpointComponent") = New CheckpointComponent With {
            .Radius = 1.0F
        }
        stairScene.Entities.Add(starter)
        ' The starting level's map and scene are replaced before building, so the package contains
        ' only this fixture.
        Dim document = session.Documents(session.Project.StartingLevel)
        document.Map = map
        document.Scene = stairScene
        Dim packagePath = GameProjectBuilder.Build(session, Nothing)
        Dim fingerprint = GameProgressStore.Fingerprint(packagePath)
        Dim vfs = New SimpleVfs()
        vfs.Mount("proj", packagePath)
        Try
            Dim campaign = GameCampaign.Open(vfs, "proj", Nothing)
            ' Moving 0.35 takes Y from 3.5 to 3.85, still below the stair cell at 4.0, yet the
            ' check expects LayerZ 1 and feet at 0.75, supported by the first tread.
            campaign.Current.Player.MoveBy(0.0F, 0.35F)
            campaign.Current.Combat.Advance(0.1F)
            Dim player = campaign.Current.Player
            Require(campaign.HasCheckpoint AndAlso player.LayerZ = 1 AndAlso
                player.Y < 4.0F AndAlso player.FeetHeight = 0.75F,
                "Fixture did not capture toe support on first stair tread")
            Dim savePath = Path.Combine(temporary, "stair-player.crsave")
            GameProgressStore.Write(savePath, campaign.CaptureProgress(fingerprint), False)
            Dim resumed = GameCampaign.Open(vfs, "proj", Nothing)
            resumed.LoadProgress(savePath, fingerprint)
            ' The restored run must reproduce Y, feet height and layer exactly, even though the
            ' player's center is outside the stair cell.
            Require(
                resumed.Current.Player.Y = player.Y AndAlso
                resumed.Current.Player.FeetHeight = player.FeetHeight AndAlso
                resumed.Current.Player.LayerZ = player.LayerZ,
                "Checkpoint restore lost support while the player's center was still before the stair cell")
            resumed.Current.Runtime.IsPaused = False
            ' Sixteen steps of 0.1 s forward, each followed by a combat tick, must bring the
            ' restored player to the top at feet height 3.5.
            For [step] = 1 To 16
                resumed.Current.Player.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F, False)
                resumed.Current.Combat.Advance(0.1F)
            Next
            Require(resumed.Current.Player.FeetHeight = 3.5F,
                "Restored player could not finish climbing stairs")
        Finally
            vfs.Unmount("proj")
        End Try
    End Sub

    ''' <summary>
    ''' Applies one change to a JSON copy of source and expects ValidateProgress to reject it. The
    ''' source is never modified. Validation uses the source's fingerprint, so a changed
    ''' PackageFingerprint in the copy shows up as a mismatch.
    ''' </summary>
    Private Sub Reject(
        campaign As GameCampaign,
        source As GameProgressData,
        change As Action(Of GameProgressData))

        Dim data = JsonSerializer.Deserialize(Of GameProgressData)(JsonSerializer.Serialize(source))
        Dim run = campaign.Current
        change(data)
        Try
            campaign.ValidateProgress(data, source.PackageFingerprint)
            Throw New Exception("Invalid saved progress was accepted")
        Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is ArgumentException
        End Try
        Require(ReferenceEquals(run, campaign.Current), "Validation failure replaced the active run")
    End Sub

    ''' <summary>
    ''' Expresses a world change the way a running game would: the checkpoint scene is loaded into a
    ''' new World, changed through components, snapshotted back, and reserialized into data in
    ''' place.
    ''' </summary>
    Private Sub ChangeWorld(data As GameProgressData, change As Action(Of World))
        Dim level = SceneSerializer.Deserialize(data.Checkpoint.SceneJson)
        Dim changedWorld = New World()
        SceneEcsBridge.Instantiate(changedWorld, level)
        change(changedWorld)
        SceneEcsBridge.Snapshot(changedWorld, level)
        data.Checkpoint.SceneJson = JsonSerializer.Serialize(level)
    End Sub

    ''' <summary>
    ''' Throws a plain Exception with the message. The callers' Catch clauses for specific exception
    ''' types do not catch it.
    ''' </summary>
    Private Sub Require(condition As Boolean, message As String)
        If Not condition Then Throw New Exception(message)
    End Sub
End Module
