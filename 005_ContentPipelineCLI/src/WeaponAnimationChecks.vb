' Self-checks for weapon view animation. Run builds a 4×2 sprite sheet and checks legacy JSON,
' deep copies, JSON round-trips, validation rejections and player timing, frame UVs and vertex
' output. CheckAssets then takes a sheet through a throwaway project: save, reopen, package, mount
' and campaign load. Failures surface only as exceptions from Require, Reject or the code under
' test, so the first failing check stops the rest.
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Rendering
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS

Friend Module WeaponAnimationChecks
    ''' <summary>
    ''' Turns a false condition into an exception whose message is prefixed with "Weapon
    ''' animation:".
    ''' </summary>
    Private Sub Require(condition As Boolean, message As String)
        If Not condition Then Throw New Exception($"Weapon animation: {message}")
    End Sub

    ''' <summary>
    ''' Only InvalidDataException counts as a rejection. Any other exception propagates unchanged,
    ''' and a normal return fails the check.
    ''' </summary>
    Private Sub Reject(action As Action, message As String)
        Try
            action()
        Catch ex As IO.InvalidDataException
            Return
        End Try
        Throw New Exception($"Weapon animation accepted {message}")
    End Sub

    ''' <summary>
    ''' Clip i starts at frame i*2 and spans two frames at 10 FPS. Tracing the checks below, clip 1
    ''' is fire, so fire covers frames 2–3, reload 4–5 and equip 6–7 on the 4-column, 2-row grid.
    ''' </summary>
    Public Function Sheet() As WeaponViewComponent
        Dim view As New WeaponViewComponent With {
            .TexturePath = "proj:/weapons/view.bmp"
        }
        view.Sheet.Columns = 4
        view.Sheet.Rows = 2
        For clipIndex = 0 To 3
            view.Sheet.Clips(clipIndex).FirstFrame = clipIndex * 2
            view.Sheet.Clips(clipIndex).FrameCount = 2
            view.Sheet.Clips(clipIndex).FramesPerSecond = 10
        Next
        Return view
    End Function

    Public Sub Run()
        Dim intent = JsonSerializer.Deserialize(Of WeaponComponent)("{""Id"":""pistol""}")
        intent.Validate()
        ' A weapon deserialized from just an Id must still validate and must capture no image.
        Require(New WeaponAnimationPlayer(intent.View, 1).Capture(0, 0) Is Nothing, "Legacy weapons gained an image")

        Dim view = Sheet()
        Dim weapon As New WeaponComponent With {.View = view}
        ' Edits to the copy's nested clip and height must leave the original at FrameCount 2 and
        ' Height 0.42.
        Dim cancelCopy = weapon.Copy()
        cancelCopy.View.Sheet.Clips(0).FrameCount = 1
        cancelCopy.View.Height = 0.7F
        Require(view.Sheet.Clips(0).FrameCount = 2 AndAlso view.Height = 0.42F, "Cancel/copy shares nested animation settings")

        Dim loaded = JsonSerializer.Deserialize(Of WeaponComponent)(JsonSerializer.Serialize(weapon))
        Require(loaded.View.Sheet.Clips(3).FirstFrame = 6 AndAlso loaded.View.TexturePath = view.TexturePath,
                "Serialization lost animation clips")

        ' Covers parent-directory escapes, an absolute drive path, a colon inside a file name and
        ' an unsupported extension.
        For Each invalidPath In {"proj:/../outside.png", "proj:/weapons/../../outside.png", "C:/weapon.png", "proj:/weapons/evil:stream.png",
                                 "proj:/weapons/image.svg"}
            Dim invalid = view.Copy()
            invalid.TexturePath = invalidPath
            Reject(Sub() invalid.Validate(), invalidPath)
        Next
        Dim invalidGrid = view.Copy()
        ' With one column the grid holds only 2 frames, so clips that start at frame 2 or later
        ' fall outside it.
        invalidGrid.Sheet.Columns = 1
        Reject(Sub() invalidGrid.Validate(), "out-of-grid clip")
        Dim nonFinite = view.Copy()
        nonFinite.Height = Single.NaN
        Reject(Sub() nonFinite.Validate(), "NaN size")
        Dim missingState = view.Copy()
        missingState.Sheet.Clips.RemoveAt(1)
        Reject(Sub() missingState.Validate(), "missing fire state")

        ' Traced below, reload is expected to stretch over the 1.2 seconds passed here, not its
        ' own 0.2-second clip length.
        Dim player = New WeaponAnimationPlayer(view, 1.2F)
        ' At 10 FPS, 0.11 s lands on frame 1. Adding 0.1 s reaches 0.21 s, which is frame 2 of a
        ' 2-frame loop and wraps back to 0.
        player.Advance(0.11F, False)
        Require(player.Capture(0, 0).FrameIndex = 1, "Idle FPS")
        player.Advance(0.1F, False)
        Require(player.Capture(0, 0).FrameIndex = 0, "Idle looping")
        player.Play("fire")
        ' Captured right after Play, so it shows fire frame 2. It must still read 2 after the
        ' player advances, proving captures are snapshots.
        Dim firstShot = player.Capture(128, 32)
        player.Advance(0.11F, False)
        Require(player.Capture(0, 0).FrameIndex = 3 AndAlso firstShot.FrameIndex = 2, "Fire or immutable snapshot")
        ' 0.21 s passes the 0.2 s that two frames at 10 FPS take, so fire has ended.
        player.Advance(0.1F, False)
        Require(player.Capture(0, 0).Action = "idle", "Fire did not return to idle")

        player.Play("reload")
        ' Over 1.2 s, each reload frame lasts 0.6 s. At 0.6 s the player is on frame 4+1 = 5, at
        ' 1.19 s it is still reloading, and at 1.21 s it is idle.
        player.Advance(0.6F, False)
        Require(player.Capture(0, 0).Action = "reload" AndAlso player.Capture(0, 0).FrameIndex = 5,
                "Reload did not stretch to gameplay time")
        player.Advance(0.59F, False)
        Require(player.Capture(0, 0).Action = "reload", "Reload returned early")
        player.Advance(0.02F, False)
        Require(player.Capture(0, 0).Action = "idle", "Reload did not finish")

        player.Play("equip")
        ' Records the equip offset at its start, so the later value can be checked to have risen.
        Dim lowered = player.Capture(0, 0).BottomOffset
        player.Advance(0.125F, False)
        Require(player.Capture(0, 0).FrameIndex = 7 AndAlso player.Capture(0, 0).BottomOffset > lowered,
                "Equip did not rise or stretch")
        player.Advance(0.13F, False)
        Require(player.Capture(0, 0).Action = "idle", "Equip did not finish")

        ' Aspect 2 fits a 32×16 frame cut from 128×32. Frame 2 sits in column 2, spanning U
        ' 0.5–0.75, and the half-texel inset pulls both edges and V0 inward.
        Require(firstShot.Aspect = 2 AndAlso firstShot.U0 > 0.5F AndAlso firstShot.U1 < 0.75F AndAlso
                firstShot.V0 > 0, "Frame aspect or half-texel inset")
        Dim wide = firstShot.Vertices(1920, 1080)
        Dim square = firstShot.Vertices(1080, 1080)
        ' The x span between values 0 and 4, scaled to pixels, must match at 1920 and at 1080
        ' wide. The sprite therefore keeps its pixel width when only the viewport width changes.
        Require(wide.Length = 24 AndAlso Math.Abs((wide(4) - wide(0)) * 1920 - (square(4) - square(0)) * 1080) < 0.01F,
                "Resize stretched sprite aspect")

        Dim frame = player.Capture(0, 0).FrameIndex
        ' A NaN delta must leave the frame unchanged.
        player.Advance(Single.NaN, False)
        Require(player.Capture(0, 0).FrameIndex = frame, "Invalid delta advanced animation")
        Dim idleOnce = view.Copy()
        idleOnce.Sheet.Clips(0).Loop = False
        Dim nonLooping = New WeaponAnimationPlayer(idleOnce, 1)
        ' After an hour plus a small step, a non-looping idle must hold its last frame (1) rather
        ' than wrapping back to 0.
        nonLooping.Advance(3600, False)
        nonLooping.Advance(0.01F, False)
        Require(nonLooping.Capture(0, 0).FrameIndex = 1, "Non-looping idle restarted after prolonged playback")

        CheckAssets()
        WeaponChecks.CheckViewAnimations()
        Console.WriteLine("Weapon animation checks: OK (clips, recoil/equip/reload timing, pause, switching, pickups, copies, persistence, asset validation and packages)")
    End Sub

    Private Sub CheckAssets()
        ' A unique GUID-named folder under the temp path, removed in the Finally block below.
        Dim directory = IO.Path.Combine(IO.Path.GetTempPath(), $"cr_weapon_animation_{Guid.NewGuid():N}")
        Try
            Dim project = GameProjectSession.Create(IO.Path.Combine(directory, "Game.crproject"), "Weapon animation checks")
            GameplayAuthoring.EnsureStarterSprites(project.ContentRoot)
            IO.Directory.CreateDirectory(IO.Path.Combine(project.ContentRoot, "weapons"))
            ' Supplies a real image at the sheet's texture path so that building the package can
            ' succeed.
            IO.File.Copy(IO.Path.Combine(project.ContentRoot, "sprites", "guard.bmp"),
                         IO.Path.Combine(project.ContentRoot, "weapons", "view.bmp"))

            Dim player = project.Documents(project.Project.StartingLevel).Scene.Entities.Single(Function(item) item.Name = "Player Spawn")
            Dim weapon As New WeaponComponent With {.View = Sheet()}
            player.Components("WeaponComponent") = weapon
            Dim loadout = WeaponLoadoutComponent.Starter()
            ' The loadout's first weapon gets a different image, so usage lookup and packaging
            ' must also cover loadout weapons.
            loadout.Weapons(0).View.TexturePath = "proj:/sprites/key.bmp"
            player.Components("WeaponLoadoutComponent") = loadout
            project.Save()

            Dim reopened = GameProjectSession.Open(project.ManifestPath)
            Dim reopenedWorld As New TaldaNex.Engine.Core.ECS.World()
            SceneEcsBridge.Instantiate(reopenedWorld, reopened.Documents(reopened.Project.StartingLevel).Scene)
            Require(reopenedWorld.Query(Of WeaponComponent)().Single().Item2.View.Sheet.Columns = 4, "Project reopen lost sheet")
            Require(reopened.FindAssetUsage(weapon.View.TexturePath).Length = 1 AndAlso reopened.FindAssetUsage("proj:/sprites/key.bmp").Length = 1,
                    "Weapon images not protected, including locked weapons")

            Dim package = GameProjectBuilder.Build(reopened, Nothing)
            ' The package bytes are kept to prove below that a failed build leaves this file
            ' untouched.
            Dim work = IO.File.ReadAllBytes(package)
            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", package)
            Try
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    Require(vfs.Exists(weapon.View.TexturePath) AndAlso vfs.Exists("proj:/sprites/key.bmp"),
                            "Package omitted primary or locked weapon image")
                    ' The packaged campaign must start with the weapon on equip frame 6.
                    Require(campaign.Current.Combat.CapturePresentation().Weapon.FrameIndex = 6, "Packaged weapon did not equip")
                    Require(campaign.Current.Level.VisualResources.WeaponSheets.ContainsKey(weapon.View.TexturePath),
                            "Package did not load weapon dimensions")
                End Using
            Finally
                vfs.Unmount("proj")
            End Try

            ' After Save, the in-memory project gets a missing texture. Building must then throw
            ' InvalidDataException, and any other exception escapes.
            weapon.View.TexturePath = "proj:/weapons/missing.png"
            player.Components("WeaponComponent") = weapon
            Try
                GameProjectBuilder.Build(project, Nothing)
                Throw New Exception("Missing weapon image built successfully")
            Catch ex As IO.InvalidDataException
            End Try
            Require(IO.File.ReadAllBytes(package).SequenceEqual(work), "Failed build replaced working package")
        Finally
            ' The folder is deleted only if it resolves under the temp root and keeps the expected
            ' prefix, so a bad path never triggers a recursive delete elsewhere.
            Dim target = IO.Path.GetFullPath(directory)
            Dim tempRoot = IO.Path.TrimEndingDirectorySeparator(IO.Path.GetFullPath(IO.Path.GetTempPath())) & IO.Path.DirectorySeparatorChar
            If target.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) AndAlso
               IO.Path.GetFileName(target).StartsWith("cr_weapon_animation_", StringComparison.Ordinal) AndAlso
               IO.Directory.Exists(target) Then
                IO.Directory.Delete(target, True)
            End If
        End Try
    End Sub
End Module
