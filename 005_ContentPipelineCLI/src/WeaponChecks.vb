' Runs self-checks of weapon combat by building small scenes, driving a CombatSession with fixed
' 0.1-second ticks, and throwing an Exception through Require as soon as an observed value differs
' from the expected one. Fixture supplies the shared setup: a 12x12 cube floor, player entity 1 at
' (5.5, 1.5) owning every starter weapon, and enemy entity 2 six units ahead at (5.5, 7.5). An
' optional callback edits the scene before the world and session are created. Reject expects an
' InvalidDataException and fails if the action completes. CheckProgress and CheckBindings write
' temporary files and remove them in Finally blocks.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid

Friend Module WeaponChecks
    ''' <summary>
    ''' Runs the checks in sequence; the first failing Require stops the rest, so later checks only
    ''' run once earlier ones pass.
    ''' </summary>
    Public Sub Run()
        CheckAttacks()
        CheckPickups()
        CheckProgress()
        CheckBindings()
        WeaponAnimationChecks.Run()
        Console.WriteLine("Multiple weapon checks: hitscan, projectile travel/pause/occlusion, melee reach/arc, per-weapon ammo, pickups, snapshots, checkpoints, Continue, transitions and input migration.")
    End Sub

    ''' <summary>
    ''' Verifies that the weapon's presentation action follows the combat state: equip, fire, reload
    ''' and equip again after a switch or an inventory restore. It also checks that the frame
    ''' freezes while paused and that a dead player holds no weapon.
    ''' </summary>
    Public Sub CheckViewAnimations()
        Using combat = New Fixture(
            Sub(scene)
                ' Both the WeaponComponent and every loadout entry get a view sheet, so an action
                ' exists to animate whichever weapon is selected.
                Dim weapon = New WeaponComponent With {.View = WeaponAnimationChecks.Sheet()}
                scene.Entities(0).Components("WeaponComponent") = weapon
                Dim loadout = CType(scene.Entities(0).Components("WeaponLoadoutComponent"), WeaponLoadoutComponent)
                For Each component In loadout.Weapons
                    component.View = WeaponAnimationChecks.Sheet()
                Next
                ' Combat effects are disabled here, so these checks show that animation state does
                ' not depend on that component.
                scene.Entities(0).Components("CombatEffectsComponent") = New CombatEffectsComponent With {.Enabled = False}
            End Sub)
            Require(combat.Combat.CapturePresentation().Weapon.Action = "equip", "Weapon did not equip at start with combat effects disabled.")
            ' Three ticks (0.3 s) let the opening equip finish before firing is attempted.
            Tick(combat.Combat, 3)
            Require(combat.Combat.TryFire() AndAlso combat.Combat.CapturePresentation().Weapon.Action = "fire", "Successful fire did not animate.")
            combat.Combat.Advance(0.1F)
            ' The frame after 0.1 s of fire animation becomes the reference that 30 paused ticks
            ' must leave unchanged.
            Dim frame = combat.Combat.CapturePresentation().Weapon
            combat.Runtime.IsPaused = True
            Tick(combat.Combat, 30)
            Require(combat.Combat.CapturePresentation().Weapon.FrameIndex = frame.FrameIndex AndAlso combat.Combat.CapturePresentation().Weapon.BottomOffset = frame.BottomOffset, "Paused weapon animation advanced.")
            combat.Runtime.IsPaused = False
            Tick(combat.Combat, 3)
            Require(combat.Combat.TryReload() AndAlso combat.Combat.CapturePresentation().Weapon.Action = "reload", "Reload did not animate.")
            ' A fire attempt that is refused during a reload must report False and keep the reload
            ' action on screen.
            Require(Not combat.Combat.TryFire() AndAlso combat.Combat.CapturePresentation().Weapon.Action = "reload", "Rejected fire interrupted reload.")
            Tick(combat.Combat, 6)
            ' After 0.6 s the action must still read reload, so the animation's end is tied to the
            ' reload timer rather than its own frame count.
            Require(combat.Combat.CapturePresentation().Weapon.Action = "reload", "Reload animation completed ahead of ammo timer.")
            Require(combat.Combat.TrySelectWeapon("blade") AndAlso combat.Combat.CapturePresentation().Weapon.Action = "equip" AndAlso Not combat.Combat.IsReloading, "Switching retained previous reload animation.")
            Tick(combat.Combat, 3)
            Require(combat.Combat.TryFire() AndAlso combat.Combat.CapturePresentation().Weapon.Action = "fire", "Melee did not animate.")
            Dim inventory = combat.Combat.CaptureWeaponInventory()
            combat.Combat.RestoreWeaponInventory(inventory, False)
            Require(combat.Combat.CapturePresentation().Weapon.Action = "equip", "Inventory restoration retained a stale animation.")
            ' Setting the player's health to 0 through the world, with no session call, must be
            ' enough to drop the held weapon from the presentation.
            combat.World.GetComponent(Of HealthComponent)(New Entity(1)).Current = 0
            Require(combat.Combat.CapturePresentation().Weapon Is Nothing, "Dead player retains held weapon.")
        End Using

        ' The second scenario starts without the first loadout entry and places a blade pickup
        ' exactly on the spawn point.
        Using combat = New Fixture(
            Sub(scene)
                Dim loadout = CType(scene.Entities(0).Components("WeaponLoadoutComponent"), WeaponLoadoutComponent)
                loadout.Weapons(0).Owned = False
                loadout.Weapons(0).View = WeaponAnimationChecks.Sheet()
                Dim pickupEntity = GameplayAuthoring.CreateItem(GameplayItemKind.WeaponPickup, 3, 5.5F, 1.5F, 0)
                CType(pickupEntity.Components("PickupComponent"), PickupComponent).WeaponId = "blade"
                scene.Entities.Add(pickupEntity)
            End Sub)
            ' A 0.01 s step is enough to collect a pickup at the player's own position and start
            ' the equip animation.
            combat.Combat.Advance(0.01F)
            Require(combat.Combat.WeaponId = "blade" AndAlso combat.Combat.CapturePresentation().Weapon.Action = "equip", "Weapon pickup did not animate equip.")
        End Using
    End Sub

    ''' <summary>
    ''' Exercises hitscan damage, melee reach, arc and wall occlusion, per-weapon ammo and
    ''' cooldowns, projectile travel and pausing, thin-door collision and the active-projectile
    ''' budget. The expected health values imply 25 damage for the pistol (100 to 75), 40 for the
    ''' blade (75 to 35) and 60 for the launcher (100 to 40).
    ''' </summary>
    Private Sub CheckAttacks()
        Using combat = New Fixture()
            Dim enemy = combat.World.GetComponent(Of HealthComponent)(New Entity(2))
            Dim enemyTransform = combat.World.GetComponent(Of TransformComponent)(New Entity(2))
            ' One hitscan shot at the enemy six units ahead must deal damage and leave 11 rounds,
            ' so the magazine started at 12.
            Require(combat.Combat.TryFire() AndAlso enemy.Current = 75 AndAlso combat.Combat.MagazineAmmo = 11, "Hitscan behavior changed.")
            ' Switching straight after the pistol shot must not allow the blade to attack at once;
            ' the cooldown carries over the switch.
            Require(combat.Combat.TrySelectWeapon("blade") AndAlso Not combat.Combat.TryFire(), "Switching bypassed the previous weapon cooldown.")
            Tick(combat.Combat, 6)
            ' The enemy is still 6 units away, so the swing must succeed yet do no damage. The
            ' blade has no magazine (0) and cannot reload.
            Require(combat.Combat.TryFire() AndAlso enemy.Current = 75 AndAlso Not combat.Combat.TryReload() AndAlso combat.Combat.MagazineAmmo = 0, "Melee hit beyond reach or used ammunition.")
            Tick(combat.Combat, 6)
            ' Moving the enemy to y 2.6 puts it 1.1 units in front of the player, and exactly one
            ' 40-point hit is expected (75 to 35). An immediate second swing must be refused.
            enemyTransform.Py = 2.6F
            Require(combat.Combat.TryFire() AndAlso enemy.Current = 35 AndAlso Not combat.Combat.TryFire(), "Melee did not hit once within reach.")
            Require(combat.Combat.CapturePresentation().WorldEffects.Any(Function(effect) effect.Kind = CombatEffectKind.MeleeSwing), "Melee has no swing feedback.")
            enemy.Current = 100
            ' At y 0.5 the enemy is 1.0 behind the player, so a swing must leave the reset health
            ' of 100 untouched.
            enemyTransform.Py = 0.5F
            Tick(combat.Combat, 6)
            combat.Combat.TryFire()
            Require(enemy.Current = 100, "Melee hit an enemy behind the player.")
            ' The offset (0.8, 1.1) from the player lies off the straight line ahead but within
            ' the arc, and the swing must take 40 (100 to 60).
            enemyTransform.Px = 6.3F
            enemyTransform.Py = 2.6F
            Tick(combat.Combat, 6)
            combat.Combat.TryFire()
            Require(enemy.Current = 60, "Melee arc missed a nearby enemy beside the crosshair.")
            Tick(combat.Combat, 6)
            ' The enemy sits 2.0 ahead at (5.5, 3.5), and the first loadout entry's range is
            ' widened to 3.0. The cube at cell (5,2), spanning y 2 to 3, lies between them, so
            ' health must stay at 60.
            enemyTransform.Px = 5.5F
            enemyTransform.Py = 3.5F
            combat.World.GetComponent(Of WeaponLoadoutComponent)(New Entity(1)).Weapons(0).Range = 3.0F
            For index = 1 To 2
                combat.Map.AddLayer("Wall").SetCell(5, 2, New Cell With {.Primitive = CellPrimitiveType.Cube})
            Next
            combat.Combat.TryFire()
            Require(enemy.Current = 60, "Melee hit through a wall.")
            combat.Combat.TrySelectWeapon("pistol")
            Tick(combat.Combat, 6)
            ' The pistol must still hold the 11 rounds it had before the switches and must be able
            ' to start a reload.
            Require(combat.Combat.MagazineAmmo = 11 AndAlso combat.Combat.TryReload(), "Weapon switching lost ammunition or reload state.")
            combat.Combat.TrySelectWeapon("blade")
            Require(Not combat.Combat.IsReloading, "Switching did not cancel an unfinished reload.")
        End Using

        ' The launcher fires a travelling projectile: the shot itself does no damage and leaves 3
        ' rounds, and the hit lands on later ticks.
        Using combat = New Fixture()
            combat.Combat.TrySelectWeapon("launcher")
            Tick(combat.Combat, 2)
            Dim enemy = combat.World.GetComponent(Of HealthComponent)(New Entity(2))
            Require(combat.Combat.TryFire() AndAlso enemy.Current = 100 AndAlso combat.Combat.ActiveProjectileCount = 1 AndAlso combat.Combat.MagazineAmmo = 3, "Projectile applied instant hitscan damage or failed to spawn.")
            ' The projectile effect's Finish point is the reference position that must not move
            ' during 20 paused ticks.
            Dim finishPoint = combat.Combat.CapturePresentation().WorldEffects.
                Single(Function(effect) effect.Kind = CombatEffectKind.Projectile).Finish
            combat.Runtime.IsPaused = True
            Tick(combat.Combat, 20)
            Require(combat.Combat.ActiveProjectileCount = 1 AndAlso combat.Combat.CapturePresentation().WorldEffects.
                Single(Function(effect) effect.Kind = CombatEffectKind.Projectile).Finish = finishPoint, "Paused projectile advanced.")
            combat.Runtime.IsPaused = False
            ' Switching to the pistol before the hit lands checks that the projectile keeps the
            ' launcher's damage: 100 to 40, not the pistol's 25.
            combat.Combat.TrySelectWeapon("pistol")
            Tick(combat.Combat, 10)
            Require(enemy.Current = 40 AndAlso combat.Combat.ActiveProjectileCount = 0, "Projectile failed to travel/hit once or used the subsequently equipped weapon's damage.")
        End Using

        ' A closed door only 0.05 deep stands at y 4.5 between player and enemy. At speed 100, one
        ' 0.1 s tick covers 10 units, which passes both the door and the enemy 6 units away.
        Using combat = New Fixture(
            Sub(scene)
                Dim door = GameplayAuthoring.CreateItem(GameplayItemKind.Door, 3, 5.5F, 4.5F, 0)
                door.Components("DoorComponent") = New DoorComponent With {.RequiredKey = String.Empty, .Depth = 0.05F}
                scene.Entities.Add(door)
                Dim launcher = CType(scene.Entities(0).Components("WeaponLoadoutComponent"), WeaponLoadoutComponent).Weapons(1)
                launcher.ProjectileSpeed = 100
            End Sub)
            combat.Combat.TrySelectWeapon("launcher")
            Tick(combat.Combat, 2)
            combat.Combat.TryFire()
            Tick(combat.Combat, 1)
            ' Expecting full enemy health and no live projectile after a single tick means
            ' collision is tested along the whole path covered during the tick, not only at its
            ' end point.
            Require(combat.World.GetComponent(Of HealthComponent)(New Entity(2)).Current = 100 AndAlso combat.Combat.ActiveProjectileCount = 0,
                "Fast projectile tunnelled through a thin closed door.")
        End Using

        ' A slow launcher (speed 1) covers only 0.1 per tick, so none of the 32 shots can reach
        ' the enemy within 3.2 s. Every shot stays alive and counts against the budget.
        Using combat = New Fixture(
            Sub(scene)
                Dim launcher = CType(scene.Entities(0).Components("WeaponLoadoutComponent"), WeaponLoadoutComponent).Weapons(1)
                launcher.ProjectileSpeed = 1
                launcher.Range = 100
                launcher.ShotInterval = 0.05F
                launcher.MagazineCapacity = 64
                launcher.MagazineAmmo = 64
            End Sub)
            combat.Combat.TrySelectWeapon("launcher")
            Tick(combat.Combat, 2)
            For shot = 1 To 32
                Require(combat.Combat.TryFire(), "Projectile budget rejected a valid shot.")
                Tick(combat.Combat, 1)
            Next
            ' With 32 projectiles alive the 33rd shot must be refused and must not spend a round:
            ' 64 - 32 = 32 left.
            Require(combat.Combat.ActiveProjectileCount = 32 AndAlso Not combat.Combat.TryFire() AndAlso
                combat.Combat.MagazineAmmo = 32,
                "Projectile budget overflow consumed ammunition or created unbounded shots.")
        End Using
    End Sub

    ''' <summary>
    ''' All weapons start unowned, and three pickups sit on the spawn point: two launcher pickups
    ''' (12 and 3 rounds) and a pistol ammo pickup of 10. The check covers unlock, auto-equip,
    ''' reserve limits, targeted ammo, cycling, inventory capture and restore, scene serialization
    ''' and inventory validation.
    ''' </summary>
    Private Sub CheckPickups()
        Using combat = New Fixture(
            Sub(scene)
                Dim loadout = CType(scene.Entities(0).Components("WeaponLoadoutComponent"), WeaponLoadoutComponent)
                For Each weapon In loadout.Weapons
                    weapon.Owned = False
                Next
                loadout.Weapons(1).ReserveAmmo = 39
                CType(scene.Entities(0).Components("WeaponComponent"), WeaponComponent).ReserveAmmo = 120
                scene.Entities.Add(WeaponPickup(3, "launcher", 12, 5.5F, 1.5F))
                scene.Entities.Add(WeaponPickup(4, "launcher", 3, 5.5F, 1.5F))
                Dim pistolAmmo = GameplayAuthoring.CreateItem(GameplayItemKind.AmmoPickup, 5, 5.5F, 1.5F, 0)
                pistolAmmo.Components("PickupComponent") = New PickupComponent With {.Kind = PickupKind.Ammo, .WeaponId = "pistol", .Amount = 10}
                scene.Entities.Add(pistolAmmo)
            End Sub)
            ' Selecting by id or by slot must refuse a weapon that is not owned.
            Require(Not combat.Combat.TrySelectWeapon("blade") AndAlso Not combat.Combat.TrySelectWeaponSlot(2), "An unowned weapon could be selected.")
            Tick(combat.Combat, 1)
            ' Pickup 4 is the second launcher pickup, holding 3 rounds.
            Dim pickup = combat.World.GetComponent(Of PickupComponent)(New Entity(4))
            ' With the launcher reserve at 39, the expected values are reserve 40 with pickup 4
            ' still on the map holding 2 of its 3 rounds. A duplicate pickup hands over only what
            ' fits and keeps the remainder.
            Require(
                combat.Combat.WeaponId = "launcher" AndAlso
                combat.Combat.OwnedWeaponIds.Length = 2 AndAlso
                combat.Combat.ReserveAmmo = 40 AndAlso
                Not pickup.Collected AndAlso
                pickup.Amount = 2,
                "Weapon pickup/unlock/auto-equip or duplicate-ammo remainder is wrong.")
            ' Lowering the reserve to 35 makes room, so the next tick must collect pickup 4's
            ' remaining 2 rounds: 35 + 2 = 37.
            combat.World.GetComponent(Of WeaponLoadoutComponent)(New Entity(1)).Weapons(1).ReserveAmmo = 35
            Tick(combat.Combat, 1)
            Require(pickup.Collected AndAlso combat.Combat.ReserveAmmo = 37, "Duplicate weapon pickup discarded or duplicated ammunition.")
            ' After the WeaponComponent reserve drops from 120 to 100, the pistol ammo pickup's 10
            ' must appear there (110) while the launcher's 37 stays unchanged.
            combat.World.GetComponent(Of WeaponComponent)(New Entity(1)).ReserveAmmo = 100
            Tick(combat.Combat, 1)
            Require(
                combat.Combat.ReserveAmmo = 37 AndAlso
                combat.World.GetComponent(Of WeaponComponent)(New Entity(1)).ReserveAmmo = 110,
                "Targeted ammo pickup refilled the wrong weapon.")
            ' From the launcher, +1 must land on the pistol and -1 must come back to the launcher,
            ' passing over the unowned blade.
            Require(combat.Combat.CycleWeapon(1) AndAlso combat.Combat.WeaponId = "pistol" AndAlso
                combat.Combat.CycleWeapon(-1) AndAlso combat.Combat.WeaponId = "launcher",
                "Cycling did not skip unowned weapons or wrap.")
            ' The captured inventory is serialized before the session changes. Comparing the JSON
            ' afterwards shows that firing and switching did not alter the captured object.
            Dim inventory = combat.Combat.CaptureWeaponInventory()
            Dim json = JsonSerializer.Serialize(inventory)
            combat.Combat.TrySelectWeapon("pistol")
            Tick(combat.Combat, 2)
            combat.Combat.TryFire()
            Require(JsonSerializer.Serialize(inventory) = json, "Inventory capture shares mutable state.")
            combat.Combat.RestoreWeaponInventory(inventory, False)
            Require(
                combat.Combat.WeaponId = "launcher" AndAlso
                combat.Combat.ReserveAmmo = 37,
                "Inventory restore lost selection/ammunition.")
            ' Snapshot writes the world back into the scene; the scene is then round-tripped
            ' through JSON into a fresh world to confirm the selected weapon persists.
            SceneEcsBridge.Snapshot(combat.World, combat.Scene)
            Dim clone = New TaldaNex.Engine.Core.ECS.World()
            SceneEcsBridge.Instantiate(clone, SceneSerializer.Deserialize(JsonSerializer.Serialize(combat.Scene)))
            Require(clone.GetComponent(Of WeaponLoadoutComponent)(New Entity(1)).SelectedWeaponId = "launcher", "Loadout did not survive scene serialization.")

            ' Each tampered copy (unknown weapon id, or a magazine of 1000) must make
            ' ValidateWeaponInventory throw InvalidDataException.
            Dim invalid = inventory.Copy()
            invalid.Owned(1).Id = "unknown"
            Reject(Sub() combat.Combat.ValidateWeaponInventory(invalid, False))
            invalid = inventory.Copy()
            invalid.Owned(1).Magazine = 1000
            Reject(Sub() combat.Combat.ValidateWeaponInventory(invalid, False))
        End Using
    End Sub

    ''' <summary>
    ''' Builds a two-level project in a unique temp folder with weapon pickups, a checkpoint and an
    ''' exit on the first level. It then checks that the loadout survives checkpoint restart, save
    ''' and Continue, entry restart and a level transition, and that tampered saves and invalid
    ''' weapon catalogs are rejected.
    ''' </summary>
    Private Sub CheckProgress()
        Dim root = Path.Combine(Path.GetTempPath(), "cr_weapon_checks_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = GameProjectSession.Create(Path.Combine(root, "Game.crproject"), "Weapons")
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
            Dim level = session.Project.Levels(0)
            Dim second = session.AddLevel("Next range")
            Dim scene = session.Documents(level.Id).Scene
            ' Both pickups sit one cell from the spawn. The checkpoint and exit follow at y 3.5
            ' and 4.5, so moving straight along +x of StepMovement reaches them in that order.
            scene.Entities.Add(WeaponPickup(2, "launcher", 12, 4.5F, 2.5F))
            scene.Entities.Add(WeaponPickup(3, "blade", 1, 4.5F, 2.5F))
            scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 4, 4.5F, 3.5F, 0))
            Dim [exit] = GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 5, 4.5F, 4.5F, 0)
            [exit].Components("ExitComponent") = New ExitComponent With {.RequiredKey = String.Empty, .RequireEnemiesDefeated = False, .DestinationLevelId = second.Id}
            scene.Entities.Add([exit])
            Dim packagePath = GameProjectBuilder.Build(session, Nothing)
            ' The fingerprint ties saved progress to this exact package and is compared again
            ' after a failed rebuild.
            Dim fingerprint = GameProgressStore.Fingerprint(packagePath)
            Dim vfs = New SimpleVfs()
            vfs.Mount("proj", packagePath)
            Try
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    ' The first 0.1 s step collects both pickups, after which the blade must be
                    ' held and three weapons owned.
                    campaign.Current.Combat.Advance(0.1F)
                    Require(campaign.Current.Combat.WeaponId = "blade" AndAlso campaign.Current.Combat.OwnedWeaponIds.Length = 3,
                        "Weapon pickups did not unlock both weapons.")
                    campaign.Current.Combat.TrySelectWeapon("launcher")
                    Tick(campaign.Current.Combat, 2)
                    ' This shot spends one launcher round before the checkpoint, so the saved
                    ' magazine must read 3.
                    Require(campaign.Current.Combat.TryFire(), "Owned launcher could not fire before checkpoint.")
                    campaign.Current.Combat.TrySelectWeapon("blade")
                    ' Steps at most five times and stops as soon as the checkpoint registers.
                    For _tick = 1 To 5
                        If campaign.HasCheckpoint Then
                            Exit For
                        End If
                        campaign.Current.Player.StepMovement(1, 0, 0, 0, 0.1F, False)
                        campaign.Current.Combat.Advance(0.1F)
                    Next
                    Require(campaign.HasCheckpoint, "Weapon checkpoint was not reached.")
                    Dim progress = campaign.CaptureProgress(fingerprint)
                    Dim progressPath = Path.Combine(root, "progress.crsave")
                    GameProgressStore.Write(progressPath, progress, False)
                    ' Picking the pistol after saving and then restarting must bring back the
                    ' checkpoint's blade selection, not the later choice.
                    campaign.Current.Combat.TrySelectWeapon("pistol")
                    campaign.Restart()
                    Require(campaign.Current.Combat.WeaponId = "blade" AndAlso campaign.Current.Combat.OwnedWeaponIds.Length = 3,
                        "Checkpoint restart lost the loadout.")
                    ' A second campaign on the same package loads the written file, acting like
                    ' Continue, and must restore the launcher magazine of 3 with no projectile in
                    ' flight.
                    Using reopened = GameCampaign.Open(vfs, "proj", Nothing)
                        reopened.LoadProgress(progressPath, fingerprint)
                        Require(
                            reopened.Current.Combat.WeaponId = "blade" AndAlso
                            reopened.Current.Combat.OwnedWeaponIds.Length = 3 AndAlso
                            reopened.Current.Combat.CaptureWeaponInventory().Owned.Single(
                                Function(item) item.Id = "launcher").Magazine = 3 AndAlso
                            reopened.Current.Combat.ActiveProjectileCount = 0,
                            "Continue lost weapon inventory/ammunition or restored a transient projectile.")
                        ' Restarting from the level entry must drop everything from pickups,
                        ' leaving only the pistol.
                        reopened.RestartFromEntry()
                        Require(reopened.Current.Combat.WeaponId = "pistol" AndAlso reopened.Current.Combat.OwnedWeaponIds.Length = 1,
                            "Entry restart retained pickups.")
                    End Using

                    ' A JSON round trip gives an independent copy. The first loadout entry's
                    ' damage in its checkpoint scene is raised by 1 and written back, and
                    ' ValidateProgress must reject this altered save.
                    Dim copy = JsonSerializer.Deserialize(Of GameProgressData)(JsonSerializer.Serialize(progress))
                    Dim checkpointScene = SceneSerializer.Deserialize(copy.Checkpoint.SceneJson)
                    Dim snapshotWorld = New TaldaNex.Engine.Core.ECS.World()
                    SceneEcsBridge.Instantiate(snapshotWorld, checkpointScene)
                    Dim weapon = snapshotWorld.GetComponent(Of WeaponLoadoutComponent)(New Entity(1)).Weapons(0)
                    weapon.Damage += 1
                    SceneEcsBridge.Snapshot(snapshotWorld, checkpointScene)
                    copy.Checkpoint.SceneJson = JsonSerializer.Serialize(checkpointScene)
                    Reject(Sub() campaign.ValidateProgress(copy, fingerprint))

                    ' Eight more steps carry the player onto the exit trigger before AdvanceExit
                    ' is called.
                    For _tick = 1 To 8
                        campaign.Current.Player.StepMovement(1, 0, 0, 0, 0.1F, False)
                        campaign.Current.Combat.Advance(0.1F)
                    Next
                    Require(
                        campaign.AdvanceExit() AndAlso
                        campaign.CurrentLevelId = second.Id AndAlso
                        campaign.Current.Combat.WeaponId = "blade" AndAlso
                        campaign.Current.Combat.OwnedWeaponIds.Length = 3 AndAlso
                        campaign.Current.Combat.CaptureWeaponInventory().Owned.Single(
                            Function(item) item.Id = "launcher").Magazine = 3,
                        "Level transition lost owned weapons, selection or ammunition.")
                End Using
            Finally
                vfs.Unmount("proj")
            End Try

            ' Removing a loadout entry from the second level makes the next build fail with
            ' InvalidDataException. The unchanged fingerprint then shows the earlier package file
            ' was left in place.
            CType(session.Documents(second.Id).Scene.Entities(0).Components("WeaponLoadoutComponent"), WeaponLoadoutComponent).Weapons.RemoveAt(1)
            Reject(Sub() GameProjectBuilder.Build(session, Nothing))
            Require(GameProgressStore.Fingerprint(packagePath) = fingerprint, "Invalid weapon catalog replaced the previous working package.")
        Finally
            ' Deletion runs only when the resolved folder lies under the temp directory plus a
            ' separator, so a root resolving anywhere else is left alone.
            Dim fullPath = Path.GetFullPath(root)
            Dim tempRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath())) & Path.DirectorySeparatorChar
            If fullPath.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(fullPath) Then
                Directory.Delete(fullPath, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes an older (version 4) bindings file with custom choices and checks that loading
    ''' migrates it to version 6 without overwriting those choices or giving a new action a
    ''' conflicting binding.
    ''' </summary>
    Private Sub CheckBindings()
        Dim bindingPath = Path.Combine(Path.GetTempPath(), "cr_weapon_keys_" & Guid.NewGuid().ToString("N") & ".json")
        Try
            Dim bindings As New GameInputBindings() With {.Version = 4}
            ' Removing every action whose value is above 11 leaves only the actions a version-4
            ' file holds.
            For Each action In [Enum].GetValues(Of GameAction)().Where(Function(item) CInt(item) > 11)
                bindings.Keys.Remove(action)
                bindings.Gamepad.Buttons.Remove(action)
            Next
            bindings.Keys(GameAction.StairUp) = 219
            bindings.Gamepad.Buttons(GameAction.Fire) = GamepadControl.LeftShoulder
            Dim options As New JsonSerializerOptions()
            ' Enum names are written as strings through JsonStringEnumConverter, so Load reads
            ' named actions and controls.
            options.Converters.Add(New JsonStringEnumConverter())
            File.WriteAllText(bindingPath, JsonSerializer.Serialize(bindings, options))
            Dim loaded = GameInputBindings.Load(bindingPath)
            ' Migration to version 6 keeps the user's key 219 and gamepad LeftShoulder. The new
            ' PreviousWeapon action must not take key 219, and as its default LeftShoulder is
            ' taken, its gamepad slot stays unbound (0).
            Require(loaded.Version = 6 AndAlso loaded.Keys(GameAction.StairUp) = 219 AndAlso
                loaded.Keys(GameAction.PreviousWeapon) <> 219 AndAlso loaded.Gamepad.Buttons(GameAction.Fire) = GamepadControl.LeftShoulder AndAlso
                loaded.Gamepad.Buttons(GameAction.PreviousWeapon) = CType(0, GamepadControl), "Weapon controls migration overwrote existing bindings.")
            ' The migrated bindings must also pass Validate; a failure there propagates out of the
            ' check.
            loaded.Validate()
        Finally
            If File.Exists(bindingPath) Then
                File.Delete(bindingPath)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a weapon pickup entity with the given id, position, weapon and round count, replacing
    ''' the default PickupComponent from CreateItem.
    ''' </summary>
    Private Function WeaponPickup(id As UInteger, weapon As String, amount As Integer, x As Single, y As Single) As SceneEntity
        Dim entity = GameplayAuthoring.CreateItem(GameplayItemKind.WeaponPickup, id, x, y, 0)
        entity.Components("PickupComponent") = New PickupComponent() With {.Kind = PickupKind.Weapon, .WeaponId = weapon, .Amount = amount}
        Return entity
    End Function

    ''' <summary>
    ''' Advances the session in fixed 0.1-second steps, so count 6 covers 0.6 s; the cooldown and
    ''' timing expectations above are written in these steps.
    ''' </summary>
    Private Sub Tick(combat As CombatSession, count As Integer)
        For _index = 1 To count
            combat.Advance(0.1F)
        Next
    End Sub

    ''' <summary>
    ''' Passes only when the action throws InvalidDataException. Completing normally raises a
    ''' failure, and any other exception propagates unchanged.
    ''' </summary>
    Private Sub Reject(action As Action)
        Try
            action()
            Throw New Exception("Invalid weapon/save data was accepted.")
        Catch ex As InvalidDataException
        End Try
    End Sub

    Private Sub Require(value As Boolean, message As String)
        If Not value Then
            Throw New Exception(message)
        End If
    End Sub

    ''' <summary>
    ''' Shared combat setup. The configure callback runs after the default player and enemy are
    ''' added but before the world is created, so its scene edits reach the ECS world and the
    ''' session.
    ''' </summary>
    Private Class Fixture
        Implements IDisposable

        Public ReadOnly Map As New GridMap(12, 12)
        Public ReadOnly Scene As New Scene("Weapons")
        Public ReadOnly Runtime As New EngineRuntime()
        Public ReadOnly Player As GridPlayerController
        Public ReadOnly Combat As CombatSession
        ''' <summary>
        ''' Points at the runtime's active world, so changes made through it are what the session
        ''' reads on its next step.
        ''' </summary>
        Public ReadOnly World As TaldaNex.Engine.Core.ECS.World

        Public Sub New(Optional configure As Action(Of Scene) = Nothing)
            Dim floor = Map.AddLayer("Floor")
            For y = 0 To 11
                For x = 0 To 11
                    floor.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube})
                Next
            Next
            Dim playerEntity = GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 5.5F, 1.5F, 0)
            ' Every starter weapon is marked owned, letting checks switch freely unless a callback
            ' clears ownership.
            Dim loadout = WeaponLoadoutComponent.Starter()
            For Each weapon In loadout.Weapons
                weapon.Owned = True
            Next
            playerEntity.Components("WeaponLoadoutComponent") = loadout
            Scene.Entities.Add(playerEntity)
            Dim enemy = GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 2, 5.5F, 7.5F, 0)
            enemy.Components("HealthComponent") = New HealthComponent()
            ' An attack range of 0.1 keeps the enemy from attacking the player in checks where it
            ' stands more than a unit away.
            enemy.Components("EnemyComponent") = New EnemyComponent() With {.AttackRange = 0.1F}
            Scene.Entities.Add(enemy)
            configure?.Invoke(Scene)
            Runtime.CreateAndActivateWorld("Weapons", Scene)
            World = Runtime.Worlds.ActiveWorld.World
            ' The controller starts at the same (5.5, 1.5) as the spawn entity, the origin for all
            ' distances traced above.
            Player = New GridPlayerController(Map, 5.5F, 1.5F, 0, 0F, 0F, Nothing, Nothing)
            Combat = New CombatSession(Runtime, Map, Player, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Disposes only the CombatSession.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Combat.Dispose()
        End Sub
    End Class
End Module
