' Runs self-checks of the checkpoint feature and throws an Exception with a message on the first
' expectation that fails. Run builds a throwaway project in a unique temp folder and authors a
' level with checkpoints, pickups, a door, an enemy and an exit. It builds the project, mounts it
' through a virtual filesystem and drives a GameCampaign through activation, restart, a later
' checkpoint, a level exit and a fresh campaign, checking what each restore brings back. It then
' checks that the build rejects a pre-activated checkpoint and calls CheckBlockedTriggers. The
' temp folder is deleted in Finally even when a check throws.
Imports System.IO
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid

Friend Module CheckpointChecks
    Public Sub Run()
        ' A new GUID in "N" format (32 hex digits, no hyphens) gives each run its own folder, so
        ' repeated runs never share files.
        Dim root = Path.Combine(Path.GetTempPath(), "cr_checkpoint_" & Guid.NewGuid().ToString("N"))
        Try
            Dim project = GameProjectSession.Create(Path.Combine(root, "Game.crproject"), "Checkpoint checks")
            GameplayAuthoring.EnsureStarterSprites(project.ContentRoot)
            Dim firstLevel = project.Project.Levels(0)
            Dim secondLevel = project.AddLevel("Next level")
            Dim levelScene = project.Documents(firstLevel.Id).Scene
            ' Checkpoint 2 and pickups 3 and 4 share one spot, so a single unpaused frame both
            ' collects them and activates the checkpoint. The ids passed here are the Entity ids
            ' used later, so New Entity(6UI) is the enemy below and entity 1 is treated as the
            ' player.
            levelScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 2, 4.5F, 2.5F, 0))
            levelScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.HealthPickup, 3, 4.5F, 2.5F, 0))
            levelScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.KeyPickup, 4, 4.5F, 2.5F, 0))
            levelScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Door, 5, 4.5F, 3.5F, 0))
            Dim enemy = GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 6, 6.5F, 5.5F, 0)
            enemy.Components("EnemyComponent") = New EnemyComponent() With {.AttackRange = 0.1F}
            levelScene.Entities.Add(enemy)
            ' The Courtyard checkpoint sits two units past the first, and its label is what
            ' CheckpointName must report after the later walk.
            Dim checkpoint = GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 7, 4.5F, 4.5F, 0)
            checkpoint.Components("CheckpointComponent") = New CheckpointComponent() With {.Label = "Courtyard"}
            levelScene.Entities.Add(checkpoint)
            Dim [exit] = GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 8, 4.5F, 6.5F, 0)
            ' The exit leads to the second level with RequireEnemiesDefeated off, while enemy 6 is
            ' never left at zero health on the path that reaches it.
            [exit].Components("ExitComponent") = New ExitComponent() With {
                .DestinationLevelId = secondLevel.Id,
                .RequireEnemiesDefeated = False
            }
            levelScene.Entities.Add([exit])

            ' The built manifest is mounted under "proj", and the inner Finally unmounts it even
            ' when a check fails.
            Dim manifest = GameProjectBuilder.Build(project, Nothing)
            Dim filesystem = New SimpleVfs()
            filesystem.Mount("proj", manifest)
            Try
                Dim campaign = GameCampaign.Open(filesystem, "proj", Nothing)
                Dim levelRun = campaign.Current
                Dim activeWorld = levelRun.Runtime.Worlds.ActiveWorld.World
                ' Sets a recognisable state before activation (health 60, ammo 2 loaded and 7 in
                ' reserve, enemy at 25, a look offset), so the restore checks can tell snapshot
                ' values from defaults.
                levelRun.Combat.RestorePlayerState(60.0F, Nothing, Nothing)
                levelRun.Combat.RestoreAmmunition(New WeaponAmmunition(2, 7))
                activeWorld.GetComponent(Of HealthComponent)(New Entity(6UI)).Current = 25.0F
                levelRun.Player.LookDegrees(12.0F, 8.0F)

                ' A paused Advance must activate nothing. The next unpaused frame must activate
                ' the checkpoint with health 100 rather than 60, one door open and one key, so the
                ' snapshot includes that frame's pickups and door.
                levelRun.Runtime.IsPaused = True
                levelRun.Combat.Advance(0.1F)
                If campaign.HasCheckpoint Then Throw New Exception("Paused play activated a checkpoint")
                levelRun.Runtime.IsPaused = False
                levelRun.Combat.Advance(0.1F)
                If Not campaign.HasCheckpoint OrElse levelRun.Combat.Health <> 100.0F OrElse levelRun.Combat.DoorsOpen <> 1 OrElse levelRun.Combat.Keys.Length <> 1 Then
                    Throw New Exception("Checkpoint missed same-frame pickup/door state")
                End If

                ' The pose read right after activation is what Restart must reproduce exactly.
                Dim restoredX = levelRun.Player.X
                Dim restoredY = levelRun.Player.Y
                Dim restoredYaw = levelRun.Player.Yaw
                Dim restoredPitch = levelRun.Player.Pitch
                Dim restoredFeetHeight = levelRun.Player.FeetHeight
                ' Each change below must be undone by Restart: lower health, a shot and a reload,
                ' movement, a dead player and enemy, cleared keys, a closed door and an
                ' uncollected pickup. This shows that editing the live world does not alter the
                ' snapshot.
                levelRun.Combat.RestorePlayerState(35.0F, Nothing, Nothing)
                levelRun.Combat.TryFire()
                levelRun.Combat.TryReload()
                levelRun.Combat.Advance(0.1F)
                levelRun.Player.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F, False)
                activeWorld.GetComponent(Of HealthComponent)(New Entity(1UI)).Current = 0.0F
                activeWorld.GetComponent(Of HealthComponent)(New Entity(6UI)).Current = 0.0F
                activeWorld.GetComponent(Of InventoryComponent)(New Entity(1UI)).Keys.Clear()
                activeWorld.GetComponent(Of DoorComponent)(New Entity(5UI)).IsOpen = False
                activeWorld.GetComponent(Of PickupComponent)(New Entity(3UI)).Collected = False

                ' After Restart, levelRun and activeWorld are read again from campaign.Current so
                ' the checks inspect the restored run.
                campaign.Restart()
                levelRun = campaign.Current
                activeWorld = levelRun.Runtime.Worlds.ActiveWorld.World
                If levelRun.Combat.Health <> 100.0F OrElse levelRun.Combat.Keys.Length <> 1 OrElse levelRun.Combat.DoorsOpen <> 1 OrElse
                   activeWorld.GetComponent(Of HealthComponent)(New Entity(6UI)).Current <> 25.0F OrElse
                   Not activeWorld.GetComponent(Of PickupComponent)(New Entity(3UI)).Collected OrElse
                   Not activeWorld.GetComponent(Of PickupComponent)(New Entity(4UI)).Collected Then
                    Throw New Exception("Checkpoint snapshot was mutated or lost gameplay state")
                End If
                If levelRun.Combat.CapturePresentation().WorldEffects.Count <> 0 OrElse levelRun.Combat.CapturePresentation().MuzzleFlash <> 0.0F OrElse levelRun.Combat.CapturePresentation().HitMarker <> 0.0F Then
                    Throw New Exception("Checkpoint restored transient combat effects")
                End If
                ' Ammo must be back to 2 loaded and 7 in reserve even though a shot and a reload
                ' followed activation, and no reload may still be pending.
                If levelRun.Combat.MagazineAmmo <> 2 OrElse levelRun.Combat.ReserveAmmo <> 7 OrElse levelRun.Combat.IsReloading Then
                    Throw New Exception("Checkpoint restore lost ammo or retained a pending reload")
                End If
                If levelRun.Player.X <> restoredX OrElse levelRun.Player.Y <> restoredY OrElse
                   levelRun.Player.Yaw <> restoredYaw OrElse levelRun.Player.Pitch <> restoredPitch OrElse
                   levelRun.Player.FeetHeight <> restoredFeetHeight Then
                    Throw New Exception("Checkpoint restart lost player pose")
                End If

                ' Health 70 marks state taken at the later checkpoint. Eight forward steps of 0.1
                ' s carry the player from the first checkpoint toward the Courtyard one.
                levelRun.Combat.RestorePlayerState(70.0F, Nothing, Nothing)
                levelRun.Player.LookDegrees(restoredYaw, -restoredPitch)
                For [step] = 1 To 8
                    levelRun.Player.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F, False)
                    levelRun.Combat.Advance(0.1F)
                Next
                If campaign.CheckpointName <> "Courtyard" Then
                    Throw New Exception("Later checkpoint did not replace the previous checkpoint")
                End If
                ' The Y reached at the end of the walk is an upper bound. After Restart, Y must
                ' lie past the first checkpoint's Y and no further than here, with health 70.
                Dim laterCheckpointY = levelRun.Player.Y
                campaign.Restart()
                If campaign.Current.Combat.Health <> 70.0F OrElse
                   campaign.Current.Player.Y <= restoredY OrElse
                   campaign.Current.Player.Y > laterCheckpointY Then
                    Throw New Exception("Later checkpoint restore failed")
                End If
                ' Fourteen more steps reach the exit. AdvanceExit must then return True, clear the
                ' checkpoint and switch to the second level.
                For [step] = 1 To 14
                    campaign.Current.Player.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F, False)
                    campaign.Current.Combat.Advance(0.1F)
                Next
                If Not campaign.AdvanceExit() OrElse campaign.HasCheckpoint OrElse campaign.CurrentLevelId <> secondLevel.Id Then
                    Throw New Exception("Level transition retained a stale checkpoint")
                End If
                ' With no checkpoint on the new level, Restart must bring back the 70 health the
                ' player carried in, not the 10 set here.
                campaign.Current.Combat.RestorePlayerState(10.0F, Nothing, Nothing)
                campaign.Restart()
                If campaign.Current.Combat.Health <> 70.0F Then
                    Throw New Exception("Level entry restart lost carried checkpoint progress")
                End If

                ' A second campaign on the same mount must start without the first one's
                ' checkpoint and activate its own on the first frame. RestartFromEntry must then
                ' drop that checkpoint and return authored state: full health, no keys, no open
                ' doors and enemy health 50.
                Dim freshCampaign = GameCampaign.Open(filesystem, "proj", Nothing)
                If freshCampaign.HasCheckpoint Then Throw New Exception("A new campaign inherited a previous session checkpoint")
                freshCampaign.Current.Combat.Advance(0.1F)
                If Not freshCampaign.HasCheckpoint Then Throw New Exception("Fresh run did not reach its checkpoint")
                freshCampaign.Current.Combat.RestorePlayerState(10.0F, Nothing, Nothing)
                freshCampaign.RestartFromEntry()
                If freshCampaign.HasCheckpoint OrElse
                   freshCampaign.Current.Combat.Health <> 100.0F OrElse
                   freshCampaign.Current.Combat.Keys.Length <> 0 OrElse
                   freshCampaign.Current.Combat.DoorsOpen <> 0 OrElse
                   freshCampaign.Current.Runtime.Worlds.ActiveWorld.World.GetComponent(Of HealthComponent)(New Entity(6UI)).Current <> 50.0F Then
                    Throw New Exception("Start level over retained checkpoint progress")
                End If
            Finally
                filesystem.Unmount("proj")
            End Try

            ' Authoring checkpoint 2 as already Activated must make the build throw
            ' InvalidDataException. Only that type is caught, so the Exception thrown when the
            ' build succeeds still escapes.
            levelScene.Entities.First(Function(item) item.Id = 2UL).Components("CheckpointComponent") =
                New CheckpointComponent() With {.Activated = True}
            Try
                GameProjectBuilder.Build(project, Nothing)
                Throw New Exception("An authored active checkpoint was accepted")
            Catch expected As InvalidDataException
            End Try
            CheckBlockedTriggers()
        Finally
            ' The folder is deleted only when its resolved path lies under the temp folder. The
            ' appended separator stops a sibling folder whose name merely begins with the temp
            ' path from matching.
            Dim fullRoot = Path.GetFullPath(root)
            Dim tempRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath())) & Path.DirectorySeparatorChar
            If fullRoot.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(fullRoot) Then
                Directory.Delete(fullRoot, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a scene and a CombatSession directly, without a project, to check that a checkpoint
    ''' does not fire through a wall, on another floor or for a dead player, and that it fires once.
    ''' It then checks that instantiation rejects a negative radius and a checkpoint that also
    ''' carries an exit.
    ''' </summary>
    Private Sub CheckBlockedTriggers()
        Dim reached = 0
        ' A 5 by 5 cube floor with cell (2,2) blocked on two stacked wall layers. That cell lies
        ' between the player at x 1.5 and the checkpoint at x 3.5 on the same row.
        Dim map = New GridMap(5, 5)
        Dim floor = map.AddLayer("Floor")
        For z = 0 To 4
            For x = 0 To 4
                floor.SetCell(x, z, New Cell() With {.Primitive = CellPrimitiveType.Cube})
            Next
        Next
        map.AddLayer("Wall").SetCell(2, 2, New Cell() With {
            .Primitive = CellPrimitiveType.Cube,
            .Flags = CellFlags.Blocked
        })
        map.AddLayer("Wall top").SetCell(2, 2, New Cell() With {
            .Primitive = CellPrimitiveType.Cube,
            .Flags = CellFlags.Blocked
        })
        Dim blockedScene = New Scene("Blocked checkpoint")
        blockedScene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 1.5F, 2.5F, 0))
        Dim checkpoint = GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 2, 3.5F, 2.5F, 0)
        ' A radius of 2 matches the 2-unit gap, so only the wall stands between them.
        checkpoint.Components("CheckpointComponent") = New CheckpointComponent() With {.Radius = 2.0F}
        blockedScene.Entities.Add(checkpoint)
        Dim engineRuntime = New EngineRuntime()
        engineRuntime.CreateAndActivateWorld("Blocked", blockedScene)
        Dim combat = New CombatSession(
            engineRuntime, map,
            New GridPlayerController(map, 1.5F, 2.5F, 0, 0.0F, 0.0F, Nothing, Nothing),
            Nothing, Nothing)
        ' The lambda counts CheckpointReached events in a captured local that the checks below
        ' compare.
        AddHandler combat.CheckpointReached, Sub(label) reached += 1

        combat.Advance(0.1F)
        If reached <> 0 Then Throw New Exception("Checkpoint activated through a wall")

        Dim activeWorld = engineRuntime.Worlds.ActiveWorld.World
        Dim checkpointTransform = activeWorld.GetComponent(Of TransformComponent)(New Entity(2UI))
        ' Moving the checkpoint to the player's x with Pz 3.0 must count as another floor. Pz is
        ' reset to 0 afterwards so the later checks see it level with the player.
        checkpointTransform.Px = 1.5F
        checkpointTransform.Pz = 3.0F
        combat.Advance(0.1F)
        If reached <> 0 Then Throw New Exception("Checkpoint activated on another floor")
        checkpointTransform.Pz = 0.0F

        ' At zero health the player must not activate it, so health is restored to 100 before the
        ' next check.
        activeWorld.GetComponent(Of HealthComponent)(New Entity(1UI)).Current = 0.0F
        combat.Advance(0.1F)
        If reached <> 0 Then Throw New Exception("Dead player activated a checkpoint")
        activeWorld.GetComponent(Of HealthComponent)(New Entity(1UI)).Current = 100.0F

        ' Two frames in range must raise exactly one event, so an activated checkpoint does not
        ' fire again.
        combat.Advance(0.1F)
        combat.Advance(0.1F)
        If reached <> 1 Then Throw New Exception("Checkpoint did not activate exactly once")

        ' The authored entity is edited and instantiated into a fresh World, so validation runs
        ' without touching the running one.
        checkpoint.Components("CheckpointComponent") = New CheckpointComponent() With {.Radius = -1.0F}
        Try
            SceneEcsBridge.Instantiate(New World(), blockedScene)
            Throw New Exception("Invalid checkpoint radius was accepted")
        Catch expected As InvalidDataException
        End Try
        ' A default checkpoint paired with an ExitComponent on one entity must also be rejected.
        checkpoint.Components("CheckpointComponent") = New CheckpointComponent()
        checkpoint.Components("ExitComponent") = New ExitComponent() With {.RequiredKey = ""}
        Try
            SceneEcsBridge.Instantiate(New World(), blockedScene)
            Throw New Exception("Conflicting checkpoint/exit roles were accepted")
        Catch expected As InvalidDataException
        End Try
    End Sub
End Module
