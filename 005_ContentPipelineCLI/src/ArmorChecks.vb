' Exercises armor end to end and throws on the first failed expectation. TestRules checks
' ArmorComponent.Absorb arithmetic and Validate rejection, then drives a small runtime scene
' through CombatSession to watch a pickup refill armor and an enemy hit split damage. TestProgress
' builds a real two-level project in a temporary folder and mounts its built content through a
' virtual file system. It then checks that armor survives checkpoint saves, that a hand-edited
' save is rejected, and that armor carries across a linked exit. Run calls the two in order and
' prints a success line only if neither threw.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.VFS
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' Verifies the armor mitigation rule, its protective pickup, and progress saving.
''' </summary>
Friend Module ArmorChecks

    ''' <summary>
    ''' Every failure becomes a plain Exception with a common prefix, so the caller can see which
    ''' check group failed.
    ''' </summary>
    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("Armor checks: " & message)
    End Sub

    Public Sub Run()

        TestRules()
        TestProgress()
        Console.WriteLine("Armor checks: OK")

    End Sub

    Private Sub TestRules()

        Dim armor As New ArmorComponent With {.Current = 30.0F}
        ' Absorb returns the damage that gets through, not the amount absorbed: with 30 armor, a
        ' 10 hit is halved, 5 passes and 5 comes off the armor.
        Require(armor.Absorb(10.0F) = 5.0F AndAlso armor.Current = 25.0F,
                "Half of a hit should be absorbed")
        armor.Current = 2.0F
        ' Absorption is capped by what remains: 2 armor absorbs only 2 of the 5 it would take, so
        ' 8 passes and armor reaches zero.
        Require(armor.Absorb(10.0F) = 8.0F AndAlso armor.Current = 0.0F,
                "Depleted armor absorbed too much")
        Require(armor.Absorb(10.0F) = 10.0F, "Empty armor absorbed damage")

        For Each invalidArmor In New ArmorComponent() {
            New ArmorComponent With {.Current = 101.0F},
            New ArmorComponent With {.Absorption = 1.5F},
            New ArmorComponent With {.Maximum = 0.0F}
        }
            ' The inner Throw is a plain Exception, so the InvalidDataException catch does not
            ' swallow it; only the expected validation error lets the loop continue.
            Try
                invalidArmor.Validate()
                Throw New Exception("Armor checks: invalid armor accepted")
            Catch _ex As InvalidDataException
            End Try
        Next

        Dim floorMap As New GridMap(8, 8)
        floorMap.AddLayer("Floor")
        ' Painting a room over the whole 8x8 grid gives the player and enemy floor to stand and
        ' move on.
        WorldBuilding.Apply(floorMap, 0, WorldBrush.Room,
                            0, 0, 7, 7, Nothing, 0, Nothing, Nothing)
        Dim armorScene As New TaldaNex.Engine.Core.Scene.Scene("Armor")

        Dim spawn = GameplayAuthoring.CreateItem(
            GameplayItemKind.PlayerSpawn, 1UI, 1.5F, 1.5F, 0)
        Require(spawn.Components.ContainsKey("ArmorComponent"),
                "Player Spawn template has no armor")
        ' Starting at 90 leaves 10 of headroom, so the pickup's refill can be told apart from its
        ' leftover.
        CType(spawn.Components("ArmorComponent"), ArmorComponent).Current = 90.0F
        armorScene.Entities.Add(spawn)

        Dim armorPickup = GameplayAuthoring.CreateItem(
            GameplayItemKind.ArmorPickup, 2UI, 2.5F, 1.5F, 0)
        Require(CType(armorPickup.Components("PickupComponent"),
                      PickupComponent).Kind = PickupKind.Armor,
                "Armor pickup template kind")
        armorScene.Entities.Add(armorPickup)

        Dim patrolEnemy = GameplayAuthoring.CreateItem(
            GameplayItemKind.Enemy, 3UI, 6.5F, 1.5F, 0)
        ' Replacing the template component fixes the enemy in place with a range of 8 that spans
        ' the whole row, so its hits reach the player wherever the player stands on it.
        patrolEnemy.Components("EnemyComponent") = New EnemyComponent With {
            .AttackRange = 8.0F, .Damage = 10.0F,
            .AttackInterval = 1.0F, .CanMove = False}
        armorScene.Entities.Add(patrolEnemy)

        Dim engine As New EngineRuntime()
        engine.CreateAndActivateWorld("Armor", armorScene)
        Dim player As New GridPlayerController(floorMap, 1.5F, 1.5F, 0, 90.0F, 0.0F, Nothing, Nothing)

        Using combat As New CombatSession(engine, floorMap, player, Nothing, Nothing)

            ' Moving 0.8 puts the player at x 2.3, within reach of the pickup at 2.5.
            player.MoveBy(0.8F, 0.0F)
            combat.Advance(0.05F)
            Dim pickup = engine.Worlds.ActiveWorld.World.GetComponent(Of PickupComponent)(
                New Entity(2UI))
            ' Only the 10 needed to reach 100 is taken; 15 is left over, so the pickup started at
            ' 25 and stays uncollected.
            Require(combat.Armor = 100.0F AndAlso Not pickup.Collected AndAlso
                        pickup.Amount = 15.0F,
                    $"Armor pickup leftover ({combat.Armor}, {pickup.Collected}, {pickup.Amount})")
            ' A second frame at full armor must leave the pickup's amount untouched.
            combat.Advance(0.05F)
            Require(pickup.Amount = 15.0F, "Full armor still drained the pickup")

            player.MoveBy(-0.8F, 0.0F)
            ' 32 frames of 0.05 give 1.6 simulated seconds; the expected totals match exactly one
            ' 10-point hit, with 5 absorbed by armor and 5 reaching health.
            For _i = 1 To 32
                combat.Advance(0.05F)
            Next
            Require(combat.Health = 95.0F AndAlso combat.Armor = 95.0F,
                    $"Enemy damage split ({combat.Health}, {combat.Armor})")
            Require(combat.LastMessage.Contains("armor absorbed 5"),
                    "Armor absorption was not reported: " & combat.LastMessage)
            ' The console returns values as strings, so armor and its maximum are compared as
            ' text.
            Require(combat.ExecuteConsole("game.read(self, 'armor')") = "95" AndAlso
                        combat.ExecuteConsole("game.read(self, 'max_armor')") = "100",
                    "Lua armor read")

            ' Back on the pickup, 5 tops armor up from 95 to 100, taking the remaining amount from
            ' 15 to 10.
            player.MoveBy(0.8F, 0.0F)
            combat.Advance(0.05F)
            Require(combat.Armor = 100.0F AndAlso pickup.Amount = 10.0F AndAlso
                        Not pickup.Collected,
                    $"Second armor collection ({combat.Armor}, {pickup.Amount})")
        End Using

    End Sub

    Private Sub TestProgress()

        ' A GUID-named folder keeps repeated runs from colliding; the outer Finally deletes it.
        Dim root = Path.Combine(Path.GetTempPath(),
                                "cr_armor_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = GameProjectSession.Create(
                Path.Combine(root, "Game.crproject"), "Armor progress")
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
            Require(File.Exists(Path.Combine(session.ContentRoot, "sprites", "armor.bmp")),
                    "Starter armor sprite missing")
            Dim firstLevel = session.Project.Levels(0)
            Dim secondLevel = session.AddLevel("Second")
            Dim levelScene = session.Documents(firstLevel.Id).Scene
            Dim spawn = levelScene.Entities.Single(Function(e) e.Name = "Player Spawn")

            ' The scene is instantiated into a throwaway ECS world only to read the spawn's
            ' position, so the new items can be placed relative to it.
            Dim armorWorld As New TaldaNex.Engine.Core.ECS.World()
            SceneEcsBridge.Instantiate(armorWorld, levelScene)
            Dim spawnTransform = armorWorld.GetComponent(Of TransformComponent)(
                New Entity(spawn.Id))
            ' The armor pickup and checkpoint sit on the spawn, so the first frame takes both.
            levelScene.Entities.Add(GameplayAuthoring.CreateItem(
                GameplayItemKind.ArmorPickup, 80UI, spawnTransform.Px, spawnTransform.Py, 0))
            levelScene.Entities.Add(GameplayAuthoring.CreateItem(
                GameplayItemKind.Checkpoint, 81UI, spawnTransform.Px, spawnTransform.Py, 0))
            ' The exit sits 2 units beyond the spawn and points at the second level with no key or
            ' enemy requirement, so reaching it is enough to change levels.
            Dim exitEntity = GameplayAuthoring.CreateItem(
                GameplayItemKind.ExitTrigger, 82UI,
                spawnTransform.Px + 2.0F, spawnTransform.Py, 0)
            exitEntity.Components("ExitComponent") = New ExitComponent With {
                .DestinationLevelId = secondLevel.Id, .RequiredKey = "",
                .RequireEnemiesDefeated = False}
            levelScene.Entities.Add(exitEntity)

            ' Building after the edits bakes the added items into the content that the campaign
            ' loads from the mounted VFS.
            Dim content = GameProjectBuilder.Build(session, Nothing)
            Dim fileSystem As New SimpleVfs()
            fileSystem.Mount("proj", content)
            Try
                ' The same key goes to every CaptureProgress and LoadProgress call below.
                Dim secret = New String("e"c, 64)
                Dim progressFile = Path.Combine(root, "save.json")
                Using campaign = GameCampaign.Open(fileSystem, "proj", Nothing)
                    Dim armorRun = campaign.Current
                    armorRun.Combat.Advance(0.05F)
                    ' One frame on the spawn collects the pickup and the checkpoint together,
                    ' leaving armor at 25.
                    Require(armorRun.Combat.Armor = 25.0F AndAlso campaign.HasCheckpoint,
                            $"Armor/checkpoint setup ({armorRun.Combat.Armor}, {campaign.HasCheckpoint})")
                    GameProgressStore.Write(progressFile,
                        campaign.CaptureProgress(secret), False)
                    ' A fresh campaign stands in for a later session, so the armor must come back
                    ' from the file alone.
                    Using resumed = GameCampaign.Open(fileSystem, "proj", Nothing)
                        resumed.LoadProgress(progressFile, secret)
                        Require(resumed.Current.Combat.Armor = 25.0F,
                                "Checkpoint Continue lost armor")
                    End Using

                    Dim rawProgress = File.ReadAllText(progressFile)
                    ' The pattern rewrites the saved armor value 25 as 500; the lookahead skips
                    ' numbers like 250 or 25.5, and the match ignores key casing.
                    File.WriteAllText(progressFile, Regex.Replace(
                        rawProgress, "(""armor""\s*:\s*)25(?![0-9.])", "${1}500",
                        RegexOptions.IgnoreCase))
                    ' If the save stored armor in another shape, the replace would change nothing
                    ' and the rejection check below would prove nothing.
                    Require(File.ReadAllText(progressFile) <> rawProgress,
                            "Forged-save probe did not find saved armor")
                    Using forgedCampaign = GameCampaign.Open(fileSystem, "proj", Nothing)
                        Try
                            ' Loading must fail with InvalidDataException; a successful load
                            ' reaches a plain Exception that escapes the catch.
                            forgedCampaign.LoadProgress(progressFile, secret)
                            Throw New Exception("Armor checks: forged armor save was accepted")
                        Catch _ex As InvalidDataException
                        End Try
                    End Using

                    ' At most 120 frames of 1/30 second, four simulated seconds, are allowed; the
                    ' loop ends when the campaign has already switched levels, or when the run
                    ' reports completion and AdvanceExit performs the switch.
                    For _i = 1 To 120
                        armorRun.Player.StepMovement(0, -1, 0, 0, 1.0F / 30.0F, False)
                        armorRun.Combat.Advance(1.0F / 30.0F)
                        If campaign.CurrentLevelId = secondLevel.Id Then Exit For
                        If armorRun.Combat.IsComplete Then
                            campaign.AdvanceExit()
                            Exit For
                        End If
                    Next
                    Require(campaign.CurrentLevelId = secondLevel.Id,
                            "Linked exit was not reached")
                    ' campaign.Current is read again because after the switch it holds the second
                    ' level's run rather than armorRun.
                    Require(campaign.Current.Combat.Armor = 25.0F,
                            $"Armor was not carried to the next level ({campaign.Current.Combat.Armor})")
                    ' This overwrites the forged file with a real save taken on level entry.
                    GameProgressStore.Write(progressFile,
                        campaign.CaptureProgress(secret), False)

                    Using resumed = GameCampaign.Open(fileSystem, "proj", Nothing)
                        resumed.LoadProgress(progressFile, secret)
                        Require(resumed.Current.Combat.Armor = 25.0F,
                                "Level-entry Continue lost carried armor")
                    End Using
                End Using
            Finally
                ' Unmounting in Finally releases the content even when a check throws.
                fileSystem.Unmount("proj")
            End Try
        Finally
            Try
                ' Cleanup errors are ignored so they cannot hide the checks' own result.
                Directory.Delete(root, True)
            Catch
            End Try
        End Try

    End Sub

End Module
