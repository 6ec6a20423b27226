' Builds a two-level project in a temp folder and checks the campaign layer over the packaged
' result. Packaging must be deterministic and leave out unreferenced files; a linked exit must
' load the next level carrying health, keys and ammunition; the final exit must finish the game;
' Restart must return to the current level's entry state; and opening at a chosen level must start
' with fresh inventory. It then breaks the exit link and requires the build to fail naming the
' level, with the previous package bytes left in place. Each failure throws, and the temp folder
' is removed in Finally.
Imports System.IO
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS

''' <summary>Headless checks for the campaign layer above every project level.</summary>
Friend Module CampaignChecks
    Public Sub Run()
        Dim root = Path.Combine(Path.GetTempPath(), "cr_campaign_" & Guid.NewGuid().ToString("N"))
        Try
            Dim project = GameProjectSession.Create(Path.Combine(root, "Game.crproject"), "Campaign check")
            GameplayAuthoring.EnsureStarterSprites(project.ContentRoot)
            Dim entryLevel = project.Project.Levels(0)
            Dim secondLevel = project.AddLevel("Second")
            ' Entry level gets a key pickup at 4.5, 2.5 and an exit at 4.5, 3.5 linked to the
            ' second level by id; the second level gets a door and an exit further along Y.
            project.Documents(entryLevel.Id).Scene.Entities.Add(
                GameplayAuthoring.CreateItem(GameplayItemKind.KeyPickup, 2, 4.5F, 2.5F, 0))
            Dim exitToSecond = GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 3, 4.5F, 3.5F, 0)
            exitToSecond.Components("ExitComponent") = New ExitComponent With {.DestinationLevelId = secondLevel.Id}
            project.Documents(entryLevel.Id).Scene.Entities.Add(exitToSecond)
            project.Documents(secondLevel.Id).Scene.Entities.Add(
                GameplayAuthoring.CreateItem(GameplayItemKind.Door, 2, 4.5F, 4.5F, 0))
            project.Documents(secondLevel.Id).Scene.Entities.Add(
                GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 3, 4.5F, 5.5F, 0))
            ' A file in the content root that nothing references, used to check it stays out of
            ' the package.
            File.WriteAllText(Path.Combine(project.ContentRoot, "unused.txt"), "not runtime content")

            ' Two builds must give identical bytes; bytes is kept so a later failed build can be
            ' shown not to have touched the package.
            Dim package = GameProjectBuilder.Build(project, Nothing)
            Dim bytes = File.ReadAllBytes(package)
            If Not bytes.SequenceEqual(File.ReadAllBytes(GameProjectBuilder.Build(project, Nothing))) Then _
                Throw New Exception("Project package is not deterministic")

            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", package)
            Try
                If vfs.Exists("proj:/unused.txt") Then Throw New Exception("Unreferenced editor content was packaged")
                Dim campaign = GameCampaign.Open(vfs, "proj", Nothing)
                Dim combat = campaign.Current.Combat
                ' Health 60, magazine 2 and reserve 7 differ from a fresh level's ammunition (12
                ' and 36, checked below), so carried-over state can be told apart from reset
                ' state.
                combat.RestorePlayerState(60.0F, Nothing, Nothing)
                combat.RestoreAmmunition(New WeaponAmmunition(2, 7))
                combat.Advance(0.1F)
                ' Five forward steps of 0.1; the checks that follow expect the gold key picked up,
                ' the level complete and AdvanceExit loading the second level.
                For unused = 1 To 5
                    campaign.Current.Player.StepMovement(1, 0, 0, 0, 0.1F, False)
                    combat.Advance(0.1F)
                Next
                If Not combat.IsComplete OrElse Not campaign.AdvanceExit() OrElse
                   campaign.CurrentLevelId <> secondLevel.Id Then _
                    Throw New Exception("Linked exit did not load the second level")
                If campaign.Current.Combat.Health <> 60.0F OrElse
                   Not campaign.Current.Combat.Keys.Contains("gold") Then _
                    Throw New Exception("Level transition lost health/keys")
                If campaign.Current.Combat.MagazineAmmo <> 2 OrElse
                   campaign.Current.Combat.ReserveAmmo <> 7 Then _
                    Throw New Exception("Level transition reset ammunition")
                ' One shot fired, then fifteen forward steps; the level must complete with exactly
                ' one open door, and AdvanceExit must return False with IsFinished set because no
                ' level follows.
                campaign.Current.Combat.TryFire()
                For unused = 1 To 15
                    campaign.Current.Player.StepMovement(1, 0, 0, 0, 0.1F, False)
                    campaign.Current.Combat.Advance(0.1F)
                Next
                If Not campaign.Current.Combat.IsComplete OrElse
                   campaign.Current.Combat.DoorsOpen <> 1 OrElse
                   campaign.AdvanceExit() OrElse Not campaign.IsFinished Then _
                    Throw New Exception("Final exit did not finish the game")
                ' Restart must restore the second level as it was entered: no open doors, not
                ' finished, and the health, key and ammunition carried in rather than the state
                ' after firing.
                campaign.Restart()
                If campaign.CurrentLevelId <> secondLevel.Id OrElse
                   campaign.IsFinished OrElse campaign.Current.Combat.DoorsOpen <> 0 OrElse
                   campaign.Current.Combat.Health <> 60.0F OrElse
                   Not campaign.Current.Combat.Keys.Contains("gold") Then _
                    Throw New Exception("Restart did not restore the current level's entry state")
                If campaign.Current.Combat.MagazineAmmo <> 2 OrElse
                   campaign.Current.Combat.ReserveAmmo <> 7 Then _
                    Throw New Exception("Entry restart did not restore carried ammunition")
                ' Opening directly at the second level must give no keys and magazine 12, reserve
                ' 36, so nothing from the earlier run carries over.
                Dim freshLevel = GameCampaign.Open(vfs, "proj", secondLevel.Id)
                If freshLevel.CurrentLevelId <> secondLevel.Id OrElse
                   freshLevel.Current.Combat.Keys.Length <> 0 Then _
                    Throw New Exception("Play current level inherited another run's inventory")
                If freshLevel.Current.Combat.MagazineAmmo <> 12 OrElse
                   freshLevel.Current.Combat.ReserveAmmo <> 36 Then _
                    Throw New Exception("Play current level inherited another run's ammunition")
            Finally
                vfs.Unmount("proj")
            End Try

            ' Points the exit at a random id that matches no level; the build must throw
            ' InvalidDataException naming the entry level, and the earlier package file must keep
            ' its bytes.
            exitToSecond.Components("ExitComponent") = New ExitComponent With {.DestinationLevelId = Guid.NewGuid().ToString("N")}
            Try
                GameProjectBuilder.Build(project, Nothing)
                Throw New Exception("Broken level destination was accepted")
            Catch ex As InvalidDataException
                If Not ex.Message.Contains(entryLevel.Name) Then _
                    Throw New Exception("Build error did not identify the affected level")
            End Try
            If Not bytes.SequenceEqual(File.ReadAllBytes(package)) Then _
                Throw New Exception("Failed build replaced the last working package")
        Finally
            ' Deletes only when the resolved root lies inside the temp path, compared
            ' case-insensitively with a trailing separator so a sibling folder whose name merely
            ' begins with the temp folder's name does not match.
            Dim fullRoot = Path.GetFullPath(root)
            Dim tempRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath())) & Path.DirectorySeparatorChar
            If fullRoot.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(fullRoot) Then Directory.Delete(fullRoot, True)
        End Try
    End Sub
End Module
