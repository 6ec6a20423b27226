Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Config
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.UI
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Rendering.DX12

''' <summary>
''' A two-level package built once: level 1's exit lies at its spawn and leads to level 2, whose
''' spawn holds the "Hall" checkpoint. It exports a client config and declares menu screens.
''' </summary>
Public Class GamePackageFixture
    Implements IDisposable
    ''' <summary>
    ''' Every instance gets its own folder under the temp path. Dispose deletes it recursively. The
    ''' save folders, settings folders and the frame capture path that the tests create under Root
    ''' are removed with it.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "taldanex_game_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Path returned by GameProjectBuilder.Build. Open mounts it,
    ''' SavedProgressContinuesOrStartsOver fingerprints it, and ClientConfigComesFromTheManifest
    ''' resolves the config file from its folder.
    ''' </summary>
    Public ReadOnly Package As String
    ''' <summary>
    ''' Index 0 is the project's starting level and index 1 is the added "Level 2". Tests compare
    ''' CurrentLevelId against these.
    ''' </summary>
    Public ReadOnly Levels() As String

    ''' <summary>
    ''' IClassFixture on GameTests has xUnit build this once and share it across the class. Each
    ''' test therefore opens its own campaign on its own SimpleVfs rather than changing the session
    ''' or package.
    ''' </summary>
    Public Sub New()
        Dim session = GameProjectSession.Create(Path.Combine(Root, "Game.crproject"), "Test game")
        ' This runs before Build, so any starter sprites it writes under the content root are
        ' packed with the levels.
        GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
        ' first is the level the session was created with, which PackagePlaysIntoNextLevel expects
        ' to be named "Level 1". second is appended after it.
        Dim first = session.Project.Levels(0), second = session.AddLevel("Level 2")
        ' The exit sits at (4.5, 2.5), the level 1 spawn. A single combat step therefore completes
        ' the level, and the tests rely on that before calling AdvanceExit.
        Dim [exit] = GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 2, 4.5F, 2.5F, 0)
        ' Components is keyed by the component's type name and must be cast to reach
        ' DestinationLevelId. Pointing it at second.Id is what makes AdvanceExit land on
        ' Levels(1).
        CType([exit].Components(NameOf(ExitComponent)), ExitComponent).DestinationLevelId = second.Id
        session.Documents(first.Id).Scene.Entities.Add([exit])
        ' The checkpoint uses the same point on level 2, so the first step after entering that
        ' level reaches "Hall". That step is the second ProgressChanged that
        ' SavedProgressContinuesOrStartsOver counts.
        Dim checkpoint = GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 2, 4.5F, 2.5F, 0)
        CType(checkpoint.Components(NameOf(CheckpointComponent)), CheckpointComponent).Label = "Hall"
        session.Documents(second.Id).Scene.Entities.Add(checkpoint)
        ' With this set, the built manifest names a ClientConfigFile beside the package.
        ' ClientConfigComesFromTheManifest loads it and expects Width 800 and HideWindowUi.
        session.Project.ExportClientConfig = True
        session.Project.ClientConfig = New GameClientConfig With {.Width = 800, .Height = 600, .HideWindowUi = True, .Title = "Test"}
        ' The "Custom" screen is reached only through the Title screen's "More" button, whose
        ' Target matches this Name.
        Dim options As New GameUiScreen With {.Name = "Options", .Role = "Custom"}
        options.Widgets.Add(New GameUiWidget With {.Kind = "Button", .Action = "Audio"})
        Dim menu As New GameUiScreen With {.Name = "Title", .Role = "MainMenu"}
        menu.Widgets.Add(New GameUiWidget With {.Kind = "Button", .Action = "NewGame"})
        menu.Widgets.Add(New GameUiWidget With {.Kind = "Button", .Name = "More", .Action = "ShowScreen", .Target = "Options"})
        Dim pause As New GameUiScreen With {.Name = "Paused", .Role = "Pause"}
        pause.Widgets.Add(New GameUiWidget With {.Kind = "Button", .Action = "Resume"})
        ' UiScreensDeclareRolesAndActions expects the roles in this order: MainMenu, Custom,
        ' Pause. Reordering the array breaks it.
        session.Project.Ui.Screens.AddRange({menu, options, pause})
        Package = GameProjectBuilder.Build(session)
        Levels = {first.Id, second.Id}
    End Sub

    ''' <summary>Mounts the package the way MainWindow.LoadPackage does and opens the campaign.</summary>
    Public Function Open(vfs As SimpleVfs) As GameCampaign
        ' Every caller passes a new SimpleVfs. The tests that open further campaigns reuse this
        ' one mount under "proj" and do not remount.
        vfs.Mount("proj", Package)
        Return GameCampaign.Open(vfs, "proj")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the package and everything the tests wrote under Root.
        Directory.Delete(Root, True)
    End Sub
End Class

Public Class GameTests
    Implements IClassFixture(Of GamePackageFixture)
    ''' <summary>
    ''' The one shared package, handed in by xUnit for every test instance.
    ''' </summary>
    Private ReadOnly _game As GamePackageFixture

    Public Sub New(game As GamePackageFixture)
        _game = game
    End Sub

    <Fact>
    Public Sub PackagePlaysIntoNextLevel()
        Dim vfs As New SimpleVfs()
        Using campaign = _game.Open(vfs)
            Assert.Equal(_game.Levels(0), campaign.CurrentLevelId)
            Assert.Equal("Level 1", campaign.Current.Level.Scene.Name)
            ' Frames go the way the viewport's input tick sends them: actions, then the input system.
            Dim actions As New GameActionInput(New GameInputBindings())
            Dim input As New PlayerInputSystem(campaign.Current.Runtime, campaign.Current.Player, campaign.Current.Combat)
            ' With no keys held, one 0.05 s frame is enough to complete level 1, because the
            ' player spawns on the exit.
            input.Submit(actions.Capture(Nothing, 0.05F)) : input.Update(0.05F)
            Assert.True(campaign.Current.Combat.IsComplete)
            ' AdvanceExit returns True here because combat is complete. It follows the exit's
            ' destination into level 2.
            Assert.True(campaign.AdvanceExit())
            Assert.Equal(_game.Levels(1), campaign.CurrentLevelId)
            Assert.False(campaign.Current.Combat.IsComplete)
            input = New PlayerInputSystem(campaign.Current.Runtime, campaign.Current.Player, campaign.Current.Combat)
            Dim start = (campaign.Current.Player.X, campaign.Current.Player.Y)
            actions.SetKey(87, True) ' W: move forward
            ' Five frames of 0.05 s hold W for 0.25 s. The assertion checks only that the position
            ' changed, not its direction or distance.
            For tick = 1 To 5 : input.Submit(actions.Capture(Nothing, 0.05F)) : input.Update(0.05F) : Next
            Assert.NotEqual(start, (campaign.Current.Player.X, campaign.Current.Player.Y))
        End Using
    End Sub

    <Fact>
    Public Sub SavedProgressContinuesOrStartsOver()
        ' A fresh folder under Root per run, so this test never reads a save left by another.
        ' Fixture disposal removes it.
        Dim vfs As New SimpleVfs(), saves = Path.Combine(_game.Root, "Saves-" & Guid.NewGuid().ToString("N"))
        ' The same fingerprint goes to SavePath, CaptureProgress, InspectProgress and
        ' LoadProgress, which ties the save to this package.
        Dim fingerprint = GameProgressStore.Fingerprint(_game.Package)
        Dim autosaves = 0
        Using played = _game.Open(vfs)
            AddHandler played.ProgressChanged, Sub() autosaves += 1
            ' Advancing combat directly skips input. The first step completes level 1 at the
            ' spawn, AdvanceExit enters level 2, and the next step reaches the "Hall" checkpoint.
            played.Current.Combat.Advance(0.05F) : played.AdvanceExit()
            played.Current.Combat.Advance(0.05F)
            Assert.Equal(2, autosaves) ' level entry, then the checkpoint
            Dim savePath = GameProgressStore.SavePath(saves, fingerprint, played.ProgressScope)
            GameProgressStore.Write(savePath, played.CaptureProgress(fingerprint))
            ' The second campaign opens on the same mount while the first is still open. It starts
            ' on level 1 until LoadProgress runs.
            Using reopened = GameCampaign.Open(vfs, "proj")
                Dim info = reopened.InspectProgress(savePath, fingerprint)
                Assert.Equal("Level 2", info.LevelName)
                Assert.Equal("Hall", info.CheckpointLabel)
                Assert.Equal(_game.Levels(0), reopened.CurrentLevelId)
                ' Only LoadProgress moves the campaign to the saved level and restores its
                ' checkpoint.
                reopened.LoadProgress(savePath, fingerprint)
                Assert.Equal(_game.Levels(1), reopened.CurrentLevelId)
                Assert.Equal("Hall", reopened.CheckpointName)
            End Using
            ' Opening again without LoadProgress ignores the save file: level 1 and no checkpoint.
            Using fresh = GameCampaign.Open(vfs, "proj")
                Assert.Equal(_game.Levels(0), fresh.CurrentLevelId)
                Assert.False(fresh.HasCheckpoint)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RestartUsesCheckpointThenLevelEntry()
        Dim vfs As New SimpleVfs()
        Using campaign = _game.Open(vfs)
            ' The same steps as the save test, ending on level 2 at the "Hall" checkpoint.
            campaign.Current.Combat.Advance(0.05F) : campaign.AdvanceExit()
            campaign.Current.Combat.Advance(0.05F)
            Dim before = campaign.Current
            ' Restart swaps in a new run object (NotSame) and keeps the checkpoint.
            campaign.Restart()
            Assert.NotSame(before, campaign.Current)
            Assert.Equal("Hall", campaign.CheckpointName)
            ' RestartFromEntry drops the checkpoint but stays on the same level.
            campaign.RestartFromEntry()
            Assert.False(campaign.HasCheckpoint)
            Assert.Equal(_game.Levels(1), campaign.CurrentLevelId)
        End Using
    End Sub

    <Fact>
    Public Sub AudioAndControlsSettingsSaveAndLoad()
        ' The folder is never created in this test, so the first Save has to create it.
        Dim folder = Path.Combine(_game.Root, "Settings-" & Guid.NewGuid().ToString("N"))
        ' The audio window's test sound.
        Using sound = GameplayAuthoring.StarterSound(GameSoundCue.SwitchComplete)
            ' WaveClip.Read parses the starter sound. A positive duration shows the sound holds
            ' samples.
            Assert.True(WaveClip.Read(sound).Duration > 0)
        End Using
        Dim audio As New AudioSettings With {.MasterVolume = 0.4F, .Muted = True}
        audio.Save(Path.Combine(folder, "audio.settings.json"))
        Dim loadedAudio = AudioSettings.Load(Path.Combine(folder, "audio.settings.json"))
        Assert.Equal(0.4F, loadedAudio.MasterVolume)
        Assert.True(loadedAudio.Muted)
        Dim bindings As New GameInputBindings With {.MouseSensitivity = 0.5F}
        ' Rebinds StairUp to key code 84. The same value must come back after the save and load
        ' round trip.
        bindings.Keys(GameAction.StairUp) = 84
        bindings.Save(Path.Combine(folder, "input.bindings.json"))
        Dim loaded = GameInputBindings.Load(Path.Combine(folder, "input.bindings.json"))
        Assert.Equal(84, loaded.Keys(GameAction.StairUp))
        Assert.Equal(0.5F, loaded.MouseSensitivity)
        ' A version 1 file without a key section takes today's default keys and climbs to 6.
        File.WriteAllText(Path.Combine(folder, "old.bindings.json"), "{""Version"": 1, ""MouseSensitivity"": 0.3}")
        Assert.Equal(6, GameInputBindings.Load(Path.Combine(folder, "old.bindings.json")).Version)
        Assert.False(GameInputBindings.IsBindableKey(27))
        ' Assigning an unbindable key to the dictionary succeeds. The check happens at Save, which
        ' throws InvalidDataException.
        loaded.Keys(GameAction.Fire) = 27
        Assert.Throws(Of InvalidDataException)(Sub() loaded.Save(Path.Combine(folder, "input.bindings.json")))
    End Sub

    <Fact>
    Public Sub ClientConfigComesFromTheManifest()
        Dim vfs As New SimpleVfs()
        Using campaign = _game.Open(vfs)
            ' ClientConfigFile is relative to the package's folder. The config is read from disk
            ' beside the package, not through the VFS.
            Dim file = Path.Combine(Path.GetDirectoryName(_game.Package), campaign.Manifest.ClientConfigFile)
            Dim config = GameClientConfig.Load(file)
            Assert.Equal(800, config.Width)
            Assert.True(config.HideWindowUi)
            ' The title is checked in the manifest's ClientDefaults, while Width and HideWindowUi
            ' come from the exported file.
            Assert.Equal("Test", campaign.Manifest.ClientDefaults.Title)
        End Using
    End Sub

    <Fact>
    Public Sub UiScreensDeclareRolesAndActions()
        Dim vfs As New SimpleVfs()
        Using campaign = _game.Open(vfs)
            Dim ui = campaign.Manifest.Ui.Copy()
            ' The order matches the AddRange call in the fixture.
            Assert.Equal({"MainMenu", "Custom", "Pause"}, ui.Screens.Select(Function(screen) screen.Role))
            ' Single fails unless the Title screen has exactly one ShowScreen widget.
            Dim more = ui.Screens(0).Widgets.Single(Function(widget) widget.Action = "ShowScreen")
            ' The button's Target "Options" is resolved by screen Name, and that screen's first
            ' widget carries "Audio".
            Assert.Equal("Audio", ui.Screens.Single(Function(screen) screen.Name = more.Target).Widgets(0).Action)
            Assert.Equal("Resume", ui.Screens.Single(Function(screen) screen.Role = "Pause").Widgets(0).Action)
        End Using
    End Sub

    <Fact>
    Public Sub DeveloperLinkRunsConsoleAndReloadsScripts()
        Dim vfs As New SimpleVfs()
        Using campaign = _game.Open(vfs)
            Dim combat = campaign.Current.Combat
            ' The pipe thread hands each snippet to the gameplay thread, as DeveloperLink does
            ' through its dispatcher.
            Dim requests As New Concurrent.BlockingCollection(Of (Code As String, Reply As TaskCompletionSource(Of String)))
            Dim pipe = "TaldaNex.GameTest." & Guid.NewGuid().ToString("N")
            ' The server's handler blocks on reply.Task.Result until this test thread, acting as
            ' the gameplay thread, sets the result.
            Using New DevConsoleServer(pipe, Function(code)
                                                 Dim reply As New TaskCompletionSource(Of String)
                                                 requests.Add((code, reply))
                                                 Return reply.Task.Result
                                             End Function)
                ' Send waits for the reply, so it runs on another task. Called inline, it would
                ' block the one thread that has to answer the request.
                Dim answer = Task.Run(Function() DevConsoleServer.Send(pipe, "1 + 2"))
                ' Take blocks until the handler has queued the snippet.
                Dim request = requests.Take()
                request.Reply.SetResult(combat.ExecuteConsole(request.Code))
                Assert.Equal("3", answer.Result)
            End Using
            ' A chunk with a syntax error is refused with a message. A valid chunk for the same
            ' path is then reloaded.
            Assert.StartsWith("Reload rejected", combat.ReloadScript("proj:/scripts/hud.lua", "print("))
            Assert.StartsWith("Reloaded proj:/scripts/hud.lua", combat.ReloadScript("proj:/scripts/hud.lua", "x = 1"))
            ' ":pix" without a PIX capturer in the process reports instead of throwing.
            Assert.StartsWith("PIX capture unavailable", PixCapture.CaptureNextFrame(Path.Combine(_game.Root, "frame.wpix")))
        End Using
    End Sub
End Class
