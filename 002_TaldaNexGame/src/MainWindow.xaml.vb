' Loads a game package into a virtual file system, opens a campaign from it, and hands the
' campaign's current run to one viewport host, which is created for the first run and reloaded for
' each later one. Events from the viewport (pause, player, combat, gamepad, audio) flow back into
' the status text, the toolbar buttons and a scripted game UI overlay, whose active screen is
' chosen from the menu, death, completion and pause state. Saving progress is a chain of
' background tasks. Each save captures its data on the UI thread, appends a disk write to
' `_saveTask`, and reports back through the dispatcher only if it is still the newest save for the
' same campaign. A saved-progress choice panel blocks restart, pause and Escape until the player
' continues or starts a new game. Closing the window and switching packages both wait on the save
' chain first.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Engine.Core.Config
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.UI
Imports TaldaNex.Engine.Core.VFS
Imports Microsoft.Win32

Partial Public Class MainWindow
    Private _campaign As GameCampaign
    Private _developer As DeveloperLink
    ''' <summary>
    ''' Incremented by every InstallCurrentRun. Deferred dispatcher callbacks capture a copy and
    ''' compare it against this value, so work queued for a run that has since been replaced is
    ''' dropped.
    ''' </summary>
    Private _runVersion As Integer
    ''' <summary>
    ''' Run version for which a level-exit advance has already been queued. It starts at -1, so the
    ''' first run (version 1 after the increment) never counts as already scheduled.
    ''' </summary>
    Private _scheduledVersion As Integer = -1
    ''' <summary>
    ''' Pause-or-resume decision captured at mouse-down and consumed by the click. It stays Nothing
    ''' for clicks raised by keyboard or gamepad, which then fall back to toggling the current
    ''' paused state.
    ''' </summary>
    Private _pauseClickIntent As Boolean?
    Public Property CapturePointerOnPlay As Boolean = True
    Public Property GamepadSource As IGamepadSource
    ''' <summary>
    ''' True only while OnGamepadMenuInput raises a Click, so that ResumeFromGameUi, called without
    ''' an explicit argument, tells the viewport that play resumes from a gamepad.
    ''' </summary>
    Private _gamepadMenuInvocation As Boolean

    ''' <summary>
    ''' Every package is mounted under this one name. During LoadPackage the old and new SimpleVfs
    ''' instances both hold it briefly, and the old one is unmounted last.
    ''' </summary>
    Private Const PackageMount = "proj"
    Private _vfs As SimpleVfs
    Private _runtime As EngineRuntime
    Private _loadedPackageName As String
    Private _loadedPackagePath As String
    Private _viewport As GameViewportHost
    Private _player As GridPlayerController
    Private _bindings As New GameInputBindings()
    Private _audioSettings As New AudioSettings()
    Private ReadOnly _audioSettingsPath As String = Path.Combine(Environment.GetFolderPath(
        Environment.SpecialFolder.LocalApplicationData), "TaldaNex", "audio.settings.json")
    Private ReadOnly _settingsPath As String = Path.Combine(Environment.GetFolderPath(
        Environment.SpecialFolder.LocalApplicationData), "TaldaNex", "input.bindings.json")
    Public Property SaveDirectory As String = Path.Combine(Environment.GetFolderPath(
        Environment.SpecialFolder.LocalApplicationData), "TaldaNex", "Saves")
    Private _fingerprint As String
    Private _progressPath As String
    Private _progressChoiceRequired As Boolean
    Private _progressStarted As Boolean
    Private _preserveSaveBackup As Boolean
    Private _lastSaveError As String
    ''' <summary>
    ''' Tail of the save chain. Each new write waits for this task. It starts completed, so the
    ''' first save, a package switch and window close have nothing to wait for.
    ''' </summary>
    Private _saveTask As Task = Task.CompletedTask
    ''' <summary>
    ''' Bumped for every queued save and by ConfigureProgress. A save's completion callback updates
    ''' the status only while its own id still equals this value.
    ''' </summary>
    Private _saveSequence As Long
    ''' <summary>
    ''' Set at window close so that save callbacks still in flight stop touching the UI.
    ''' </summary>
    Private _progressClosed As Boolean
    ''' <summary>
    ''' `_closeApproved` lets the re-posted Close pass through OnWindowClosing. `_closingProgress`
    ''' marks that a flush is already being awaited.
    ''' </summary>
    Private _closeApproved As Boolean
    Private _closingProgress As Boolean
    Private _uiDocument As New GameUiDocument()
    Private _uiOverlay As GameUiOverlay
    Private _uiView As Presentation.GameUiView
    ''' <summary>
    ''' Slash-joined ids of the screens shown by `_uiView`. When the computed key changes, the view
    ''' is rebuilt.
    ''' </summary>
    Private _uiKey As String = ""
    Private _uiScreen As GameUiScreen
    Private _uiMainMenu As Boolean
    Private _uiModal As Boolean
    Private _uiRefreshing As Boolean
    ''' <summary>
    ''' Last UiScreenRequestVersion seen from combat. It is reset to 0 for each run, so any non-zero
    ''' request in a new run is acted on.
    ''' </summary>
    Private _uiScriptVersion As Integer
    Private _hideWindowUi As Boolean
    ''' <summary>
    ''' Dead and complete flags captured by RefreshGameUi. OnGameUiCombatChanged compares them
    ''' against the new state to detect transitions that need a full refresh.
    ''' </summary>
    Private _uiLastDead As Boolean
    Private _uiLastComplete As Boolean
    Private ReadOnly _uiValues As New Dictionary(Of String, String)
    ''' <summary>
    ''' Decoded UI images keyed case-insensitively by asset path. Failed decodes are stored as
    ''' Nothing, so each asset is attempted once per package.
    ''' </summary>
    Private ReadOnly _uiImages As New Dictionary(Of String, System.Windows.Media.ImageSource)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Property Campaign As GameCampaign
        Get
            Return _campaign
        End Get
    End Property

    Public ReadOnly Property GameViewport As GameViewportHost
        Get
            Return _viewport
        End Get
    End Property

    ''' <summary>
    ''' A load failure keeps the defaults created by the field initializers and only reports the
    ''' reason in the status bar.
    ''' </summary>
    Private Sub OnWindowLoaded(sender As Object, e As RoutedEventArgs)
        Try
            _bindings = GameInputBindings.Load(_settingsPath)
        Catch ex As Exception
            StatusText.Text = $"Using default controls: {ex.Message}"
        End Try

        Try
            _audioSettings = AudioSettings.Load(_audioSettingsPath)
        Catch ex As Exception
            AudioStatusText.Text = "Using default sound settings: " & ex.Message
        End Try

        ' The combat lookup returns Nothing when no campaign or run exists yet, because it uses
        ' null-conditional access.
        _developer = DeveloperLink.FromCommandLine(Dispatcher,
            Function() _campaign?.Current?.Combat,
            Sub(message) StatusText.Text = message)

        ' Optional auto-load via command line: TaldaNex.Game.exe --pak path [--level <id>]
        Dim args = Environment.GetCommandLineArgs()
        ' Example: "--pak game.crpak --level L2" gives pakIdx 1 and levelIdx 3, so
        ' LoadPackage("game.crpak", "L2") runs. A trailing "--level" with no value becomes
        ' Nothing, and a trailing "--pak" loads nothing.
        Dim pakIdx = Array.IndexOf(args, "--pak")
        Dim levelIdx = Array.IndexOf(args, "--level")
        Dim starting As String = If(levelIdx >= 0 AndAlso levelIdx + 1 < args.Length, args(levelIdx + 1), Nothing)
        If pakIdx >= 0 AndAlso pakIdx + 1 < args.Length Then
            LoadPackage(args(pakIdx + 1), starting)
        End If
    End Sub

    Private Sub OnOpenPackageClick(sender As Object, e As RoutedEventArgs)
        ' Pauses first so that gameplay does not continue behind the modal file dialog.
        _viewport?.SetPaused(True, False)
        Dim dlg = New OpenFileDialog With {
            .Title = "Open TaldaNex package",
            .Filter = "TaldaNex package|*.crpak",
            .CheckFileExists = True}
        ' ShowDialog returns a nullable Boolean. Cancel (False) skips loading.
        If dlg.ShowDialog() Then LoadPackage(dlg.FileName)
    End Sub

    ''' <summary>
    ''' Builds the new VFS and campaign before touching window state, so a package that fails to
    ''' mount or open leaves the current game running. The swap happens only after pending saves
    ''' settle, and the previous objects are released only after the new run is installed.
    ''' </summary>
    Public Sub LoadPackage(path As String, Optional startingLevel As String = Nothing)
        Dim vfs = New SimpleVfs()
        Dim openedCampaign As GameCampaign = Nothing
        Dim previousVfs As SimpleVfs = Nothing, previousCampaign As GameCampaign = Nothing
        Try
            vfs.Mount(PackageMount, path)
            ' optional startingLevel lets tooling/dev jump into a specific level
            openedCampaign = GameCampaign.Open(vfs, PackageMount, startingLevel)

            ' Computed before any state changes, so a fingerprint failure still leaves the
            ' previous package untouched.
            Dim fingerprint As String = GameProgressStore.Fingerprint(path)
            ' If the user keeps the current package after a failed save, the not-yet-adopted
            ' campaign and mount are released and the window stays as it was.
            If Not FinishPendingSave() Then
                openedCampaign.Dispose()
                vfs.Unmount(PackageMount)
                Return
            End If
            ' Detaches the old campaign first, so its progress events can no longer queue saves
            ' against the new save path.
            If _campaign IsNot Nothing Then RemoveHandler _campaign.ProgressChanged, AddressOf OnProgressChanged
            previousVfs = _vfs : previousCampaign = _campaign
            _vfs = vfs
            _campaign = openedCampaign
            ConfigureProgress(fingerprint)
            _loadedPackageName = IO.Path.GetFileName(path)
            _loadedPackagePath = IO.Path.GetFullPath(path)
            ' The viewport is moved onto the new run before the previous campaign is disposed.
            InstallCurrentRun()
            previousCampaign?.Dispose()
            ' Cleared so that the catch block below does not dispose it a second time if a later
            ' step fails.
            previousCampaign = Nothing
            ConfigureGameUi(startingLevel)
            OfferSavedProgress()
            OnGameUiCombatChanged(_viewport.Combat)
            ' The old mount is released last, after the UI and viewport have switched to the new
            ' VFS.
            previousVfs?.Unmount(PackageMount)
        Catch ex As Exception
            ' The catch releases new objects that have not been adopted, and previous objects that
            ' were replaced. Once _campaign or _vfs points at the new objects, they belong to the
            ' window and are released on close.
            If _campaign IsNot openedCampaign AndAlso openedCampaign IsNot Nothing Then openedCampaign.Dispose()
            ' Catch trace: if Mount fails, openedCampaign is Nothing and `_vfs` is not vfs, so
            ' only the new mount is undone. If ConfigureGameUi fails, both fields already point at
            ' the new objects, previousCampaign is already Nothing, and only previousVfs is
            ' unmounted.
            If _vfs IsNot vfs Then vfs.Unmount(PackageMount)
            If _campaign Is openedCampaign Then previousCampaign?.Dispose()
            If _vfs Is vfs Then previousVfs?.Unmount(PackageMount)
            StatusText.Text = $"Unable to load package: {ex.Message}"
            MessageBox.Show(StatusText.Text, "TaldaNex Game", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Points the window at `_campaign.Current`. It clears the scripted screen and the UI request
    ''' version, because the new run's combat counts requests afresh, and bumps `_runVersion` to
    ''' cancel deferred work. The viewport is constructed and its events are wired only once; later
    ''' runs reuse it through LoadRun. preserveCompletionSound is True only on a level advance.
    ''' </summary>
    Private Sub InstallCurrentRun(Optional preserveCompletionSound As Boolean = False)
        Dim run = _campaign.Current
        _uiScreen = Nothing
        _uiScriptVersion = 0
        _runVersion += 1
        _runtime = run.Runtime
        _player = run.Player
        If _viewport Is Nothing Then
            Dim host = New GameViewportHost(
                run.Runtime, run.Level.Map, _vfs, run.Player, _bindings, CapturePointerOnPlay,
                run.Combat, GamepadSource, _audioSettings, Nothing, run.Level.LightingProbes, run.Level.ReflectionProbes)
            AddHandler host.PlayerStateChanged, AddressOf OnPlayerStateChanged
            AddHandler host.PauseStateChanged, AddressOf OnPauseStateChanged
            AddHandler host.CombatStateChanged, AddressOf OnCombatStateChanged
            AddHandler host.GamepadStatusChanged, Sub(status) ControllerText.Text = status
            AddHandler host.GamepadMenuInput, AddressOf OnGamepadMenuInput
            AddHandler host.AudioStatusChanged, Sub(status) AudioStatusText.Text = status
            ControllerText.Text = host.GamepadStatus
            host.SetRayTracingAllowed(RayTracingToggle.IsChecked)
            _viewport = host
            ViewportContainer.Content = host
            ' Forces a layout pass so the new host has a size right away.
            ViewportContainer.UpdateLayout()
        Else
            _viewport.LoadRun(run, _vfs, preserveCompletionSound)
        End If
        ' Reapplied on both branches, so a reused viewport also picks up the current toggle state.
        _viewport.SetRayTracingAllowed(RayTracingToggle.IsChecked)
        ' Example: project game "Quest" with scene "Caves" shows "Quest / Caves"; otherwise just
        ' "Caves".
        LevelText.Text = If(_campaign.IsProjectGame, $"{_campaign.Manifest.Name} / ", "") & run.Level.Scene.Name
        RestartButton.IsEnabled = True
        ' Runs the handlers directly to bring the buttons, status and combat line up to date for
        ' the new run without waiting for host events.
        OnPauseStateChanged(_viewport.IsPaused)
        OnPlayerStateChanged(_player)
        OnCombatStateChanged(_viewport.Combat)
        _developer?.OnRunInstalled()
    End Sub

    Private Sub OnPlayerStateChanged(player As GridPlayerController)
        If _progressChoiceRequired Then
            StatusText.Text = "Choose saved progress or start a new game."
        Else
            ' `_viewport?.IsPaused` is a nullable Boolean. With no viewport, it is Nothing and the
            ' "Playing" text is chosen.
            StatusText.Text = If(_viewport?.IsPaused,
                "Paused — Resume or click the viewport to play.",
                "Playing — Escape pauses and releases the mouse.")
        End If
    End Sub

    Private Sub OnPauseStateChanged(paused As Boolean)
        PauseResumeButton.Content = If(paused, "Resume", "Pause")
        ' Pause is offered only with a viewport, no pending save choice, and a run that is neither
        ' dead nor complete.
        PauseResumeButton.IsEnabled = Not _progressChoiceRequired AndAlso
                                      _viewport IsNot Nothing AndAlso
                                      Not _viewport.Combat.IsDead AndAlso
                                      Not _viewport.Combat.IsComplete
        ' The first unpause after the save choice is resolved marks progress as started. From then
        ' on, OnProgressChanged also queues saves.
        If Not paused AndAlso Not _progressChoiceRequired AndAlso Not _progressStarted Then
            ' A run only becomes saveable once the player has started playing.
            _progressStarted = True
            QueueProgressSave()
        End If
        If _player IsNot Nothing Then OnPlayerStateChanged(_player)
        ' Every pause change re-evaluates the overlay, because the Pause screen depends on the
        ' paused state.
        RefreshGameUi()
    End Sub

    ''' <summary>
    ''' Rebuilds the toolbar combat line and restart buttons for each combat event. When the current
    ''' run completes, it schedules at most one deferred level advance per run version.
    ''' </summary>
    Private Sub OnCombatStateChanged(combat As CombatSession)
        OnGameUiCombatChanged(combat)
        ' Example: keys {"red","blue"} gives "red, blue"; an empty array gives "none".
        Dim enemies = If(combat.Keys.Length = 0, "none", String.Join(", ", combat.Keys))
        Dim checkpoint = If(_campaign?.HasCheckpoint, $" | Checkpoint: {_campaign.CheckpointName}", "")
        RestartButton.Content = If(_campaign?.HasCheckpoint, "Restore checkpoint", "Restart level")
        RestartLevelButton.Visibility = If(_campaign?.HasCheckpoint, Visibility.Visible, Visibility.Collapsed)
        RestartButton.ToolTip = If(_campaign?.HasCheckpoint,
            "Restore the last checkpoint and its saved level state.",
            "Restart this level from its entry state.")
        ' Example for a ranged weapon: "Ammo 6/12 | Reserve 30 (reloading 1.5s)". Melee weapons
        ' show only "Melee".
        Dim reloading = If(combat.IsReloading, $" (reloading {combat.ReloadRemaining:0.0}s)", "")
        Dim weaponState = If(combat.AttackKind = Engine.Core.Components.WeaponAttackKind.Melee, "Melee",
                             $"Ammo {combat.MagazineAmmo}/{combat.MagazineCapacity} | Reserve {combat.ReserveAmmo}{reloading}")
        CombatText.Text = $"{combat.WeaponName} | {weaponState} | Weapons {combat.OwnedWeaponIds.Length} | " &
            $"Health {combat.Health:0}/{combat.MaximumHealth:0} | Armor {combat.Armor:0} | " &
            $"Enemies {combat.EnemiesAlive} | Keys {enemies}{checkpoint} | {combat.LastMessage}"
        CombatText.Foreground = If(combat.DamageFeedback OrElse combat.IsDead,
            Media.Brushes.OrangeRed,
            Media.Brushes.Gainsboro)
        ' Completion overrides the damage/death colour, so a finished level always shows green.
        If combat.IsComplete Then CombatText.Foreground = Media.Brushes.LightGreen
        If combat.IsDead OrElse combat.IsComplete Then
            PauseResumeButton.IsEnabled = False
            StatusText.Text = If(combat.IsDead,
                "You died — restore the checkpoint or restart the level.",
                "Level complete.")
        End If
        ' Acts only for the current run's combat and only when no advance is queued for this run
        ' version. Repeated completion events in one run therefore queue a single advance.
        If combat.IsComplete AndAlso _campaign IsNot Nothing AndAlso ReferenceEquals(combat, _campaign.Current.Combat) AndAlso
           _scheduledVersion <> _runVersion Then
            Dim version = _runVersion
            Dim runCampaign = _campaign
            _scheduledVersion = version
            ' Runs later on the dispatcher, outside the combat event that triggered it.
            Dispatcher.BeginInvoke(Sub()
                                       ' Dropped if a restart, continue, new game or package load
                                       ' installed another run or campaign in the meantime.
                                       If version <> _runVersion OrElse Not ReferenceEquals(runCampaign, _campaign) Then Exit Sub
                                       Try
                                           ' Read before InstallCurrentRun, so the next level
                                           ' resumes with the same input device that finished the
                                           ' previous one.
                                           Dim gamepadNavigation = _viewport.IsUsingGamepad
                                           ' AdvanceExit True installs the next run. Otherwise, if
                                           ' the campaign is finished, a final message replaces
                                           ' the combat line. In any other case nothing changes.
                                           If runCampaign.AdvanceExit() Then
                                               InstallCurrentRun(preserveCompletionSound:=True)
                                               ResumeFromGameUi(gamepadNavigation)
                                           ElseIf runCampaign.IsFinished Then
                                               CombatText.Text = If(runCampaign.HasCheckpoint,
                                                   "Game complete! Restart restores the last checkpoint.",
                                                   "Game complete! Restart replays the current level.")
                                           End If
                                       Catch ex As Exception
                                           CombatText.Text = $"Unable to enter next level: {ex.Message}. Restart is available."
                                       End Try
                                   End Sub)
        End If
    End Sub

    Private Sub OnPauseButtonPress(sender As Object, e As MouseButtonEventArgs)
        ' A single Pause button cannot rely purely on the click snapshot if the
        ' mouse focus moves or the input state changes between PreviewMouseDown
        ' and Click. Capture the visible state before WPF toggles focus.
        _pauseClickIntent = _viewport IsNot Nothing AndAlso Not _viewport.IsPaused
    End Sub

    ''' <summary>
    ''' Ignored while the save choice is pending, because gameplay must not start before that choice
    ''' is made.
    ''' </summary>
    Private Sub OnPauseResumeClick(sender As Object, e As RoutedEventArgs)
        If _viewport Is Nothing OrElse _progressChoiceRequired Then Exit Sub

        ' Uses the intent captured at mouse-down when present; otherwise toggles the current
        ' paused state.
        Dim requestedPause = If(_pauseClickIntent, Not _viewport.IsPaused)
        ' Cleared after each click, so a later keyboard or gamepad click does not reuse a stale
        ' intent.
        _pauseClickIntent = Nothing
        If requestedPause Then
            _viewport.SetPaused(True, False)
        Else
            ResumeFromGameUi()
        End If
    End Sub

    ''' <summary>
    ''' Always restarts from the level's entry, unlike OnRestartClick, which prefers the checkpoint.
    ''' </summary>
    Private Sub OnRestartLevelClick(sender As Object, e As RoutedEventArgs)
        If _campaign Is Nothing OrElse _progressChoiceRequired Then Exit Sub
        _viewport?.SetPaused(True, False)
        Try
            _campaign.RestartFromEntry()
            ' The campaign's Current run was replaced, so the viewport and labels must be pointed
            ' at it.
            InstallCurrentRun
        Catch ex As Exception
            StatusText.Text = $"Unable to restart level: {ex.Message}"
        End Try
    End Sub

    Private Sub OnRestartClick(sender As Object, e As RoutedEventArgs)
        If _campaign Is Nothing OrElse _progressChoiceRequired Then Exit Sub
        _viewport?.SetPaused(True, False)
        Try
            ' One Restart button serves both normal respawns and retries: restore
            ' the latest completed checkpoint when available, otherwise replay the
            ' level's entry state.
            _campaign.Restart
            InstallCurrentRun
        Catch ex As Exception
            StatusText.Text = $"Unable to restart level: {ex.Message}"
        End Try
    End Sub

    Private Sub OnRayTracingToggle(sender As Object, e As RoutedEventArgs)
        ' IsChecked is a nullable Boolean and is passed through as it stands.
        _viewport?.SetRayTracingAllowed(RayTracingToggle.IsChecked)
    End Sub

    Private Sub OnAudioClick(sender As Object, e As RoutedEventArgs)
        _viewport?.SetPaused(True, False)
        ' The dialog receives callbacks to retry audio and to read the player's last error, rather
        ' than the viewport itself. Both return nothing when no viewport exists.
        Dim settingsWindow = New AudioSettingsWindow(_audioSettings, _audioSettingsPath,
            Sub() _viewport?.RetryAudio(),
            Function() _viewport?.AudioPlayer.LastError) With {.Owner = Me}
        ' New settings are adopted and pushed to the viewport only when the dialog returns True.
        If settingsWindow.ShowDialog() Then
            _audioSettings = settingsWindow.SavedSettings
            _viewport?.UpdateAudioSettings(_audioSettings)
        End If
    End Sub

    Private Sub OnControlsClick(sender As Object, e As RoutedEventArgs)
        _viewport?.SetPaused(True, False)
        ' The bindings are replaced only when the dialog confirms. The viewport then receives the
        ' new set.
        Dim settingsWindow = New InputSettingsWindow(_bindings, _settingsPath) With {.Owner = Me}
        If settingsWindow.ShowDialog() Then
            _bindings = settingsWindow.SavedBindings
            _viewport?.UpdateBindings(_bindings)
        End If
    End Sub

    Private Sub OnWindowPreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' F12 triggers a capture only when a PIX capture was requested for this session. The
        ' returned message is shown as status.
        If e.Key = Key.F12 AndAlso Engine.Rendering.DX12.PixCapture.Requested Then
            StatusText.Text = RequestPixCapture()
            e.Handled = True
        ElseIf e.Key = Key.Escape AndAlso _viewport IsNot Nothing AndAlso Not _progressChoiceRequired Then
            ' Ignore auto-repeated Escape so a held key does not keep switching
            ' between pausing and resuming.
            If Not e.IsRepeat Then HandleUiEscape()
            ' Repeated Escape presses are also marked handled, so they do not reach other controls
            ' while the key is held.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Drives menus with the gamepad. It picks a button set, keeps only enabled and visible
    ''' buttons, moves focus with wrap-around, and on confirm raises Click on the focused button.
    ''' </summary>
    Private Sub OnGamepadMenuInput(frame As GamepadFrame)
        If Not (frame.ConfirmPressed OrElse frame.MenuUpPressed OrElse frame.MenuDownPressed) Then Return
        ' Button set priority: game UI buttons when menu mode is on and no save choice is pending;
        ' the Continue/New Game pair during the save choice; otherwise the toolbar buttons.
        Dim buttons = If(_uiView IsNot Nothing AndAlso
                       _viewport.GamepadMenuMode AndAlso
                       Not _progressChoiceRequired,
                         _uiView.Buttons.ToArray(),
                         If(_progressChoiceRequired,
                         New Button() {ContinueSavedButton, NewGameButton},
                          New Button() {PauseResumeButton, RestartButton, RestartLevelButton})).
            Where(Function(button) button.IsEnabled AndAlso button.Visibility = Visibility.Visible).ToArray()
        If buttons.Length = 0 Then Return
        Dim index = Array.FindIndex(buttons, Function(button) button.IsKeyboardFocusWithin)
        ' With no focused button, navigation starts from index 0, so the first Down press focuses
        ' the second button.
        If index < 0 Then index = 0
        If frame.MenuDownPressed Then index = (index + 1) Mod buttons.Length
        ' Example with 3 buttons: Up from index 0 gives (0+3-1) Mod 3 = 2, and Down from index 2
        ' gives 0.
        If frame.MenuUpPressed Then index = (index + buttons.Length - 1) Mod buttons.Length
        buttons(index).Focus()
        If frame.ConfirmPressed Then
            ' Invoke the existing button command semantics without synthesizing a
            ' second click on the same controller frame.
            _gamepadMenuInvocation = True
            Try
                buttons(index).RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))
            Finally
                _gamepadMenuInvocation = False
            End Try
        End If
    End Sub

    Private Sub OnWindowDeactivated(sender As Object, e As EventArgs)
        ' Deferred so that activation can settle. The game pauses only if neither this window nor
        ' the UI overlay ended up active, so moving focus to the overlay does not pause.
        Dispatcher.BeginInvoke(Sub()
                                   If IsActive OrElse _uiOverlay?.IsActive Then Return
                                   _viewport?.SetPaused(True, False)
                               End Sub)
    End Sub

    Friend Shared Function RequestPixCapture() As String
        Dim captureDirectory = Path.Combine(Environment.GetFolderPath(
            Environment.SpecialFolder.LocalApplicationData), "TaldaNex", "Captures")
        ' Writes to a timestamped .wpix file under local app data. The returned text is what the
        ' F12 handler shows.
        Return Engine.Rendering.DX12.PixCapture.CaptureNextFrame(
            Path.Combine(captureDirectory, $"frame-{DateTime.Now:yyyyMMdd-HHmmss}.wpix"), 1)
    End Function

    Private Sub OnWindowClosed(sender As Object, e As EventArgs)
        ' Set first, so that save callbacks finishing during teardown exit without touching UI.
        _progressClosed = True
        _developer?.Dispose()
        _developer = Nothing
        _uiOverlay?.Close()
        _uiOverlay = Nothing
        ' Runtime before VFS: buffers/textures/shaders are VFS assets.
        If _campaign IsNot Nothing Then RemoveHandler _campaign.ProgressChanged, AddressOf OnProgressChanged
        ' The handler is removed before disposal so that disposing the campaign cannot queue
        ' another save.
        _viewport?.Dispose()
        _campaign?.Dispose()
        ViewportContainer.Content = Nothing
        _vfs?.Unmount(PackageMount)
    End Sub

    ' Waits for a pending save before the window is allowed to close.
    Private Async Sub OnWindowClosing(sender As Object, e As CancelEventArgs)
        ' Closes at once when already approved or when the last save succeeded. A running or
        ' faulted save cancels this close and awaits or asks instead.
        If _closeApproved OrElse _saveTask.IsCompletedSuccessfully Then Return
        e.Cancel = True
        ' A second close request while the flush is being awaited is simply cancelled.
        If _closingProgress Then Return
        _closingProgress = True
        _viewport?.SetPaused(True, False)
        Try
            Try
                Await FlushProgressAsync()
                _closeApproved = True
            Catch ex As Exception
                ' A failed save closes only if the user accepts losing progress. Otherwise the
                ' window stays open.
                _closeApproved = MessageBox.Show(Me, "Progress could not be saved: " & ex.Message & Environment.NewLine &
                    "Close without saving?",
                    "TaldaNex Game", MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes
            End Try
        Finally
            _closingProgress = False
        End Try
        ' Posts a new Close. That call passes the first check because `_closeApproved` is now
        ' True.
        If _closeApproved Then Dispatcher.BeginInvoke(Sub() Close())
    End Sub

    Public ReadOnly Property ProgressSavePath As String
        Get
            Return _progressPath
        End Get
    End Property

    Public ReadOnly Property LastSaveError As String
        Get
            Return _lastSaveError
        End Get
    End Property

    ''' <summary>
    ''' Prepares saving for the newly opened package. Bumping `_saveSequence` silences callbacks
    ''' from saves queued for the old package. The save path is derived from the save directory, the
    ''' fingerprint and the campaign's progress scope. The caller must already have detached the
    ''' previous campaign's ProgressChanged handler, because this method attaches a new one.
    ''' </summary>
    Private Sub ConfigureProgress(fingerprint As String)
        _saveSequence += 1
        _fingerprint = fingerprint
        _progressPath = GameProgressStore.SavePath(SaveDirectory, fingerprint, _campaign.ProgressScope)
        _progressChoiceRequired = False
        _progressStarted = False
        _preserveSaveBackup = False
        ' Menu mode is cleared here; SetProgressChoice turns it back on if a saved game is
        ' offered.
        If _viewport IsNot Nothing Then _viewport.GamepadMenuMode = False
        _lastSaveError = Nothing
        SaveStatusText.Text = "Progress saves automatically when you start, reach a checkpoint, or enter a level."
        RetrySaveButton.Visibility = Visibility.Collapsed
        SavedProgressPanel.Visibility = Visibility.Collapsed
        ViewportContainer.Visibility = Visibility.Visible
        CombatText.Visibility = Visibility.Visible
        ControlsHint.Visibility = Visibility.Visible
        RestartLevelButton.IsEnabled = True
        AddHandler _campaign.ProgressChanged, AddressOf OnProgressChanged
    End Sub

    ''' <summary>
    ''' Shows the saved-progress panel when a save exists or cannot be read. When inspection returns
    ''' Nothing, no choice is offered and the freshly opened run stays playable.
    ''' </summary>
    Private Sub OfferSavedProgress()
        Try
            Dim info As GameProgressInfo = _campaign.InspectProgress(_progressPath, _fingerprint)
            If info Is Nothing Then Return
            Dim checkpoint = If(String.IsNullOrWhiteSpace(info.CheckpointLabel),
                "Level entry", "Checkpoint: " & info.CheckpointLabel)
            ' Example summary: the level name, then "Checkpoint: Gate" or "Level entry", then the
            ' local save time, plus extra lines for completed games or a backup fallback.
            SavedProgressSummary.Text = info.LevelName & vbCrLf & checkpoint & vbCrLf &
                "Saved " & info.SavedUtc.ToLocalTime().ToString("g") &
                If(info.Completed, vbCrLf & "Game complete — continue to replay from this saved point.", "") &
                If(info.FromBackup, vbCrLf & "The latest save is damaged. A previous save is available.", "")
            ContinueSavedButton.IsEnabled = True
            ContinueSavedButton.Content = If(info.Completed, "Replay saved game", "Continue saved game")
        Catch ex As Exception
            ' An unreadable save still shows the panel, but with Continue disabled, so New Game
            ' can replace the save.
            SavedProgressSummary.Text =
                "Saved progress could not be loaded. You can start a new game to replace it." & vbCrLf & ex.Message
            ContinueSavedButton.IsEnabled = False
        End Try
        SetProgressChoice(True)
    End Sub

    ''' <summary>
    ''' Switches between the choice panel and the viewport. While required is True, restart, pause
    ''' and Escape are blocked, the gamepad drives the panel, and the overlay is hidden.
    ''' </summary>
    Private Sub SetProgressChoice(required As Boolean)
        _progressChoiceRequired = required
        If _viewport IsNot Nothing Then _viewport.GamepadMenuMode = required
        SavedProgressPanel.Visibility = If(required, Visibility.Visible, Visibility.Collapsed)
        ViewportContainer.Visibility = If(required, Visibility.Collapsed, Visibility.Visible)
        CombatText.Visibility = If(required, Visibility.Collapsed, Visibility.Visible)
        ControlsHint.Visibility = If(required, Visibility.Collapsed, Visibility.Visible)
        ' While a save choice exists, these buttons must not invoke the staged
        ' run before that durable choice is resolved.
        RestartButton.IsEnabled = Not required
        RestartLevelButton.IsEnabled = Not required
        ' Always passes True, which shows "Resume" and recomputes the pause button's enabled state
        ' without marking progress as started.
        OnPauseStateChanged(True)
        RefreshGameUi()
        If required Then
            StatusText.Text = "Choose saved progress or start a new game."
            SaveStatusText.Text = "Starting a new game replaces saved progress."
            ' Focus goes to Continue when it is usable, so a gamepad confirm picks it first.
            If ContinueSavedButton.IsEnabled Then ContinueSavedButton.Focus() Else NewGameButton.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Works only while the choice is pending. It replaces the current run with the loaded one,
    ''' closes the panel, and starts play.
    ''' </summary>
    Private Sub OnContinueSavedClick(sender As Object, e As RoutedEventArgs)
        If _campaign Is Nothing OrElse Not _progressChoiceRequired Then Return
        _uiMainMenu = False
        _uiScreen = Nothing
        Try
            Dim info = _campaign.LoadProgress(_progressPath, _fingerprint)
            ' When the save came from a backup, the flag is held until the first successful write.
            ' QueueProgressSave passes it to every write until then.
            _preserveSaveBackup = info.FromBackup
            InstallCurrentRun()
            SetProgressChoice(False)
            ' Set directly, because leaving the choice panel does not go through the first-unpause
            ' path in OnPauseStateChanged.
            _progressStarted = True
            If info.FromBackup Then
                ' Make the restored progress the durable primary save immediately.
                QueueProgressSave(info.Completed)
            Else
                ' With no checkpoint label, this reads "Continued from level entry."
                SaveStatusText.Text = "Continued from " & (If(info.CheckpointLabel, "level entry")) & "."
            End If
            ' A saved-progress choice is a one-time menu; gameplay begins now,
            ' not only after the player presses Escape again.
            ResumeFromGameUi()
        Catch ex As Exception
            SavedProgressSummary.Text =
                "Unable to continue saved progress. You can retry or start a new game." & vbCrLf & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Not gated on the choice panel, because the title screen's NewGame action also calls it. The
    ''' fresh campaign opens on the same VFS, with an empty progress scope becoming Nothing. The
    ''' handler is swapped before the install, the old campaign is disposed after it, and an
    ''' immediate save overwrites the old progress.
    ''' </summary>
    Private Sub OnNewGameClick(sender As Object, e As RoutedEventArgs)
        If _campaign Is Nothing Then Return
        _uiMainMenu = False
        _uiScreen = Nothing
        Try
            ' A new game derives from the package sequence, not the currently
            ' playing destination, and intentionally replaces saved progress.
            Dim freshCampaign = GameCampaign.Open(_vfs, PackageMount,
                                             If(_campaign.ProgressScope = "", Nothing, _campaign.ProgressScope))
            Dim previous = _campaign
            RemoveHandler _campaign.ProgressChanged, AddressOf OnProgressChanged
            _campaign = freshCampaign
            AddHandler _campaign.ProgressChanged, AddressOf OnProgressChanged
            InstallCurrentRun()
            previous.Dispose()
            SetProgressChoice(False)
            _progressStarted = True
            _preserveSaveBackup = False
            QueueProgressSave()
            ResumeFromGameUi()
        Catch ex As Exception
            SavedProgressSummary.Text = "Unable to start a new game. " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Saves are queued only after gameplay has started, so progress changes while the choice panel
    ''' is open never overwrite the saved game.
    ''' </summary>
    Private Sub OnProgressChanged()
        If _progressStarted Then QueueProgressSave()
    End Sub

    ''' <summary>
    ''' Captures the campaign, path, backup flag and a new save id. It snapshots the data on the UI
    ''' thread, then chains the write after the previous save on the thread pool. Example: saves 5
    ''' and 6 are queued; save 5's callback sees 5 ≠ 6 and exits, so only save 6 sets the status. A
    ''' failure in save 5 does not stop save 6's write.
    ''' </summary>
    Private Sub QueueProgressSave(Optional completed As Boolean? = Nothing)
        If _campaign Is Nothing OrElse _progressPath Is Nothing Then Return
        Dim saveCampaign = _campaign
        Dim savePath = _progressPath
        Dim preserveBackup = _preserveSaveBackup
        _saveSequence += 1
        Dim saveId = _saveSequence
        SaveStatusText.Text = "Saving progress…"
        RetrySaveButton.Visibility = Visibility.Collapsed
        _lastSaveError = Nothing
        Try
            ' Capture on the UI thread before later gameplay can change the live
            ' run; the write itself runs after any earlier queued save.
            Dim data = saveCampaign.CaptureProgress(_fingerprint)
            Dim previous = _saveTask
            ' The override is applied to the captured snapshot, for example to keep a restored
            ' completed flag.
            If completed.HasValue Then data.Completed = completed.Value
            _saveTask = previous.ContinueWith(Sub(prior)
                                                  ' Observe an earlier failed save so it is not left unobserved.
                                                  Dim ignored = prior.Exception
                                                  ' Runs even when the prior write failed, so one disk
                                                  ' error does not block later saves.
                                                  GameProgressStore.Write(savePath, data, preserveBackup)
                                              End Sub,
                                              CancellationToken.None, TaskContinuationOptions.None, TaskScheduler.Default)
        Catch ex As Exception
            ' A capture failure becomes a faulted tail. It is reported through the same path
            ' below, and closing or switching packages will then ask the user.
            _saveTask = Task.FromException(ex)
        End Try
        ' This reporting continuation is not assigned to `_saveTask`, so flushes wait only for the
        ' writes themselves.
        _saveTask.ContinueWith(Sub(saveTask)
                                    Dim saveFailure = saveTask.Exception?.GetBaseException()
                                    If _progressClosed OrElse Dispatcher.HasShutdownStarted Then Exit Sub
                                    Dispatcher.BeginInvoke(Sub()
                                                                If _progressClosed OrElse saveId <> _saveSequence OrElse
                                                                   Not ReferenceEquals(saveCampaign, _campaign) Then Exit Sub
                                                                If saveFailure Is Nothing Then
                                                                    ' After a successful write, later saves pass False
                                                                    ' for preserving the backup.
                                                                    _preserveSaveBackup = False
                                                                    _lastSaveError = Nothing
                                                                    SaveStatusText.Text = "Progress saved."
                                                                    RetrySaveButton.Visibility = Visibility.Collapsed
                                                                Else
                                                                    _lastSaveError = saveFailure.Message
                                                                    SaveStatusText.Text =
                                                                        "Could not save to disk. Your current session is still available. " & saveFailure.Message
                                                                    RetrySaveButton.Visibility = Visibility.Visible
                                                                End If
                                                            End Sub)
                                End Sub, TaskScheduler.Default)
    End Sub

    Private Sub OnRetrySaveClick(sender As Object, e As RoutedEventArgs)
        If _progressStarted Then QueueProgressSave()
    End Sub

    ''' <summary>
    ''' Awaiting the current tail covers every save queued so far, because each write waits for the
    ''' previous one. It faults only when the last write failed.
    ''' </summary>
    Public Function FlushProgressAsync() As Task
        Return _saveTask
    End Function

    ' Completes an already queued save before an explicit context switch changes
    ' the campaign. Returns False when the save failed and the user chose to keep
    ' the current package.
    Private Function FinishPendingSave() As Boolean
        Try
            _saveTask.GetAwaiter().GetResult()
        Catch ex As Exception
            If MessageBox.Show(Me, "Progress could not be saved: " & ex.Message & Environment.NewLine &
                   "Open another package without saving current progress?",
                   "TaldaNex Game", MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes Then
                _saveTask = Task.CompletedTask
                Return True
            End If
            Return False
        End Try
        _saveTask = Task.CompletedTask
        Return True
    End Function

    ''' <summary>
    ''' Validate runs before any window property changes, so an invalid config throws with the
    ''' window untouched, and ConfigureGameUi falls back. The state is set to Normal first so that
    ''' the measured chrome reflects the normal window frame.
    ''' </summary>
    Public Sub ApplyClientConfig(config As GameClientConfig)
        config.Validate
        WindowState = WindowState.Normal
        WindowStyle = If(config.Fullscreen OrElse config.Borderless, WindowStyle.None, WindowStyle.SingleBorderWindow)
        ResizeMode = If(config.Fullscreen OrElse Not config.Resizable, ResizeMode.NoResize, ResizeMode.CanResize)
        ' Uses the config title if it is non-empty, otherwise the manifest name, otherwise
        ' "TaldaNex Game".
        Title = If(config.Title <> "", config.Title,
            If(_campaign?.Manifest.Name, "TaldaNex Game"))
        _hideWindowUi = config.HideWindowUi
        ClientToolbar.Visibility = If(config.HideWindowUi, Visibility.Collapsed, Visibility.Visible)
        ClientStatus.Visibility = If(config.HideWindowUi, Visibility.Collapsed, Visibility.Visible)
        ViewportFrame.Margin = If(config.HideWindowUi, New Thickness(0), New Thickness(12, 0, 12, 0))
        ViewportFrame.BorderThickness = If(config.HideWindowUi, New Thickness(0), New Thickness(1))
        UpdateLayout()
        ' Size the whole window so the viewport client area is the requested
        ' resolution. Fullscreen still uses this as its fallback/restored size.
        Width = config.Width + Math.Max(0, ActualWidth - ViewportContainer.ActualWidth)
        Height = config.Height + Math.Max(0, ActualHeight - ViewportContainer.ActualHeight)
        If config.Fullscreen Then WindowState = WindowState.Maximized
    End Sub

    ''' <summary>
    ''' Resets the scripted UI for a new package, working on a copy of the manifest's UI document.
    ''' It then chooses the client config and creates the overlay once. The main menu opens only
    ''' when no starting level was requested and a MainMenu screen exists.
    ''' </summary>
    Private Sub ConfigureGameUi(startingLevel As String)
        _uiDocument = _campaign.Manifest.Ui.Copy()
        _uiImages.Clear()
        _uiScreen = Nothing
        _uiMainMenu = String.IsNullOrEmpty(startingLevel) AndAlso _uiDocument.Screens.Any(Function(screen) screen.Role = "MainMenu")
        _uiKey = ""
        _uiView = Nothing
        _uiScriptVersion = 0
        Dim args = Environment.GetCommandLineArgs()
        Dim configIndex = Array.IndexOf(args, "--config")
        Dim explicitRequest = configIndex >= 0
        ' Without manifest defaults, the window falls back to a 1100×720 viewport.
        Dim clientConfig = If(_campaign.Manifest.ClientDefaults, New GameClientConfig With {
            .Width = 1100, .Height = 720})
        Dim clientConfigPath As String = Nothing
        Try
            ' Command-line config is for development; normally the manifest
            ' selects a ClientConfigFile next to the package.
            If explicitRequest Then
                ' An explicit --config must name a file. A missing value or a missing file throws
                ' and triggers the fallback below.
                If configIndex + 1 >= args.Length Then _
                    Throw New InvalidDataException("--config requires a JSON file path.")
                clientConfigPath = Path.GetFullPath(args(configIndex + 1))
            ElseIf _campaign.Manifest.ClientConfigFile <> "" Then
                ' A manifest config file is resolved beside the package and loaded only if it
                ' exists. When it is absent, the defaults are kept silently.
                clientConfigPath = Path.Combine(Path.GetDirectoryName(_loadedPackagePath),
                                                _campaign.Manifest.ClientConfigFile)
            End If
            If clientConfigPath IsNot Nothing Then
                If explicitRequest OrElse File.Exists(clientConfigPath) Then
                    clientConfig = GameClientConfig.Load(clientConfigPath)
                End If
            End If
            ApplyClientConfig(clientConfig)
        Catch ex As Exception
            ' This fallback uses a bare GameClientConfig rather than the 1100×720 default above.
            ApplyClientConfig(If(_campaign.Manifest.ClientDefaults, New GameClientConfig))
            MessageBox.Show(Me, "Using built-in client settings. " & ex.Message, "Client config", MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
        If _uiOverlay Is Nothing Then _uiOverlay = New GameUiOverlay(Me, ViewportContainer, AddressOf HandleUiEscape)
        ' Lets the viewport ask whether the overlay currently holds focus.
        If _viewport IsNot Nothing Then _viewport.UiWindowActive = Function() _uiOverlay IsNot Nothing AndAlso _uiOverlay.IsActive
        RefreshGameUi()
    End Sub

    ''' <summary>
    ''' Opens a screen by Id or Name. An empty name or a Hud screen returns to play, and an unknown
    ''' name throws. Other screens turn on gamepad menu mode and pause or unpause the game according
    ''' to their PauseGame flag.
    ''' </summary>
    Public Sub ShowGameUiScreen(nameOrId As String)
        If String.IsNullOrEmpty(nameOrId) Then
            _uiScreen = Nothing
            _uiMainMenu = False
            ResumeFromGameUi()
            Return
        End If
        Dim screen = _uiDocument.Screens.FirstOrDefault(Function(item) item.Id = nameOrId OrElse item.Name = nameOrId)
        If screen Is Nothing Then Throw New InvalidDataException("Unknown UI screen: " & nameOrId)
        If screen.Role = "Hud" Then ResumeFromGameUi() : Return
        _uiScreen = screen
        _uiMainMenu = screen.Role = "MainMenu"
        If screen.Role <> "Hud" Then _viewport.GamepadMenuMode = True
        If screen.PauseGame Then _viewport?.SetPaused(True, False) Else _viewport?.SetPaused(False, False)
        RefreshGameUi
    End Sub

    ''' <summary>
    ''' An explicitly shown screen wins. Otherwise the state is picked in priority order: MainMenu,
    ''' then Death, then Complete, then Pause, else "". The first screen with that role is used.
    ''' </summary>
    Private Function ActiveGameUiScreen() As GameUiScreen
        If _uiScreen IsNot Nothing Then Return _uiScreen
        Dim state As String = If(_uiMainMenu, "MainMenu", If(_viewport?.Combat.IsDead, "Death", If(_viewport?.Combat.IsComplete, "Complete", If(_viewport?.IsPaused, "Pause", ""))))
        Dim active = _uiDocument.Screens.FirstOrDefault(Function(screen) screen.Role = state)
        ' A generated screen is produced only when the window's own controls are hidden and the
        ' state is not "".
        If active Is Nothing AndAlso _hideWindowUi AndAlso state <> "" Then
            ' Without the window's own controls, supply a basic screen for this
            ' state when the project defines none.
            active = New GameUiScreen With {.Id = state, .Name = state, .Role = state}
            ' Sizes are fractions of the document. Example: on a 1920×1080 document, the title
            ' sits at (384, 270), 1152 wide, with font size Min(40, 86.4) = 40.
            active.Widgets.Add(New GameUiWidget With {.Kind = "Panel", .X = 0.0R, .Y = 0.0R,
                    .Width = _uiDocument.Width, .Height = _uiDocument.Height, .Background = "#CC101820"})
            ' Pause shows "Paused" with a Resume button; Death shows "You died"; any other state
            ' shows "Level complete". Every state other than Pause gets a Restart button.
            active.Widgets.Add(New GameUiWidget With {.Text = If(state = "Pause", "Paused", If(state = "Death", "You died", "Level complete")),
                    .X = _uiDocument.Width * 0.20R, .Y = _uiDocument.Height * 0.25R, .Width = _uiDocument.Width * 0.60R,
                    .Height = _uiDocument.Height * 0.15R, .FontSize = Math.Min(40.0R, _uiDocument.Height * 0.08R)})
            active.Widgets.Add(New GameUiWidget With {.Kind = "Button", .Text = If(state = "Pause", "Resume", "Restart"),
                    .Action = If(state = "Pause", "Resume", "Restart"), .X = _uiDocument.Width * 0.30R,
                    .Y = _uiDocument.Height * 0.45R, .Width = _uiDocument.Width * 0.40R,
                    .Height = _uiDocument.Height * 0.12R})
            active.Widgets.Add(New GameUiWidget With {.Kind = "Button", .Text = "Quit", .Action = "Quit",
                    .X = _uiDocument.Width * 0.30R, .Y = _uiDocument.Height * 0.62R,
                    .Width = _uiDocument.Width * 0.40R, .Height = _uiDocument.Height * 0.12R})
        End If
        Return active
    End Function

    ''' <summary>
    ''' Recomputes which screens the overlay shows, the menu mode and the pause state. It also
    ''' rebuilds the view only when the screen set changes. The guard makes nested calls return, for
    ''' example from OnPauseStateChanged while SetPaused is running below.
    ''' </summary>
    Private Sub RefreshGameUi()
        If _uiRefreshing OrElse _uiOverlay Is Nothing OrElse _viewport Is Nothing Then Exit Sub
        _uiRefreshing = True
        _uiLastDead = _viewport.Combat.IsDead
        _uiLastComplete = _viewport.Combat.IsComplete
        Try
            ' The overlay is emptied while the save-choice panel or a settings dialog is up.
            If _progressChoiceRequired OrElse _uiModal Then _uiOverlay.Present(Nothing, False) : Exit Sub
            Dim active = ActiveGameUiScreen()
            Dim gameMenu = active IsNot Nothing AndAlso active.Role <> "Hud"
            ' Menus that pause (main menu, pause screen, or PauseGame) pause the viewport every
            ' time they are shown.
            If gameMenu AndAlso (active.PauseGame OrElse active.Role = "MainMenu" OrElse active.Role = "Pause") Then _viewport.SetPaused(True, False)
            _viewport.GamepadMenuMode = gameMenu
            Dim screens = New List(Of GameUiScreen)
            ' HUD screens are layered under the active screen except on the main menu. Example
            ' key: "hud" plus "pause" gives "hud/pause".
            If Not _uiMainMenu Then screens.AddRange(_uiDocument.Screens.Where(Function(item) item.Role = "Hud"))
            If active IsNot Nothing AndAlso Not screens.Contains(active) Then screens.Add(active)
            Dim key = String.Join("/", screens.Select(Function(item) item.Id))
            If _uiView Is Nothing OrElse _uiKey <> key Then
                _uiKey = key
                _uiView = New Presentation.GameUiView(_uiDocument, screens, AddressOf LoadUiImage, AddressOf RunGameUiAction)
            End If
            ' An empty screen list presents Nothing, which clears the overlay.
            _uiOverlay.Present(If(screens.Count <> 0, _uiView, Nothing), gameMenu)
            UpdateGameUiValues()
        Finally
            _uiRefreshing = False
        End Try
    End Sub

    ''' <summary>
    ''' Loads an image from the package VFS on first request. A decode failure is reported on the
    ''' audio status line and cached as Nothing, so it is not retried until the next package.
    ''' </summary>
    Private Function LoadUiImage(asset As String) As System.Windows.Media.ImageSource
        Dim image As System.Windows.Media.ImageSource = Nothing
        If Not _uiImages.TryGetValue(asset, image) Then
            Try
                image = Presentation.GameUiView.DecodeImage(_vfs.OpenRead(asset))
            Catch ex As Exception
                AudioStatusText.Text = "UI image: " & ex.Message
            End Try
            _uiImages(asset) = image
        End If
        Return image
    End Function

    ''' <summary>
    ''' Pushes invariant-culture text values and three ratios to the view. Each ratio is 0 when its
    ''' maximum is 0, so nothing divides by zero. Example: health 75 of 100 gives 0.75.
    ''' </summary>
    Private Sub UpdateGameUiValues()
        If _uiView Is Nothing OrElse _viewport Is Nothing Then Exit Sub
        Dim combat = _viewport.Combat
        With _uiValues
            .Item("health") = combat.Health.ToString("0", CultureInfo.InvariantCulture)
            .Item("maxHealth") = combat.MaximumHealth.ToString("0", CultureInfo.InvariantCulture)
            .Item("armor") = combat.Armor.ToString("0", CultureInfo.InvariantCulture)
            .Item("maxArmor") = combat.MaximumArmor.ToString("0", CultureInfo.InvariantCulture)
            .Item("ammo") = combat.MagazineAmmo.ToString(CultureInfo.InvariantCulture)
            .Item("reserve") = combat.ReserveAmmo.ToString(CultureInfo.InvariantCulture)
            .Item("weapon") = combat.WeaponName
            .Item("enemies") = combat.EnemiesAlive.ToString(CultureInfo.InvariantCulture)
            .Item("keys") = String.Join(", ", combat.Keys)
            .Item("message") = combat.LastMessage
            .Item("level") = _campaign.Current.Level.Scene.Name
            .Item("game") = _campaign.Manifest.Name
        End With
        _uiView.UpdateValues(_uiValues,
            If(combat.MaximumHealth > 0, combat.Health / combat.MaximumHealth, 0.0F),
            If(combat.MagazineCapacity > 0, combat.MagazineAmmo / combat.MagazineCapacity, 0.0R),
            If(combat.MaximumArmor > 0, combat.Armor / combat.MaximumArmor, 0.0F))
        For Each button In _uiView.Buttons
            Dim widget = TryCast(button.Tag, GameUiWidget)
            ' Resume buttons are disabled for a dead or finished run, matching the toolbar pause
            ' button.
            If widget IsNot Nothing AndAlso widget.Action = "Resume" Then button.IsEnabled = Not combat.IsDead AndAlso Not combat.IsComplete
        Next
    End Sub

    ''' <summary>
    ''' Does nothing while the save choice is pending. The input mode comes from the explicit
    ''' argument, otherwise from whether a gamepad confirm is running.
    ''' </summary>
    Private Sub ResumeFromGameUi(Optional useGamepad As Boolean? = Nothing)
        If _progressChoiceRequired OrElse _viewport Is Nothing Then Exit Sub
        _uiScreen = Nothing
        _uiMainMenu = False
        _viewport.GamepadMenuMode = False
        Activate()
        _viewport.ResumePlay(If(useGamepad.HasValue, useGamepad.Value, _gamepadMenuInvocation))
        RefreshGameUi()
    End Sub

    ''' <summary>
    ''' Escape is ignored on the main menu and during the save choice. It closes an open screen or
    ''' resumes a paused game, and otherwise pauses.
    ''' </summary>
    Private Sub HandleUiEscape()
        If _progressChoiceRequired OrElse _uiMainMenu Then Exit Sub
        If _uiScreen IsNot Nothing OrElse (_viewport IsNot Nothing AndAlso _viewport.IsPaused) Then
            ResumeFromGameUi()
        ElseIf _viewport IsNot Nothing Then
            _viewport.SetPaused(True, False)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches a widget action. Unknown actions do nothing, and any exception is shown in a
    ''' message box.
    ''' </summary>
    Private Sub RunGameUiAction(widget As GameUiWidget)
        Try
            Select Case widget.Action
                Case "Resume", "CloseScreen"
                    ResumeFromGameUi()
                Case "ShowScreen"
                    ShowGameUiScreen(widget.Target)
                Case "NewGame"
                    ' The title command is an unambiguous request for a fresh run
                    ' and must bypass any startup continue/new-game choice.
                    _uiScreen = Nothing
                    _uiMainMenu = False
                    Activate()
                    ' The sender and event arguments are placeholders; OnNewGameClick ignores
                    ' them.
                    OnNewGameClick(Me, New RoutedEventArgs())
                    RefreshGameUi()
                Case "Continue"
                    ' While the saved-progress choice is open, Continue loads the
                    ' saved game; otherwise it resumes play.
                    If _progressChoiceRequired Then OnContinueSavedClick(Me, New RoutedEventArgs()) Else ResumeFromGameUi()
                Case "Restart"
                    _uiScreen = Nothing
                    _uiMainMenu = False
                    Activate()
                    OnRestartClick(Me, New RoutedEventArgs())
                    ' Resumes even if the restart failed. In that case OnRestartClick has already
                    ' set the status message.
                    ResumeFromGameUi()
                Case "MainMenu"
                    _uiScreen = Nothing
                    _uiMainMenu = True
                    _viewport.SetPaused(True, False)
                    RefreshGameUi()
                Case "Quit"
                    Close()
                Case "Audio", "Controls"
                    ' While a dialog is open, `_uiModal` empties the overlay. Finally restores the
                    ' overlay even when the dialog throws.
                    _uiModal = True
                    RefreshGameUi()
                    Me.Activate
                    Try
                        If widget.Action = "Audio" Then OnAudioClick(Me, New RoutedEventArgs()) Else OnControlsClick(Me, New RoutedEventArgs())
                    Finally
                        _uiModal = False
                        RefreshGameUi()
                    End Try
            End Select
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Game UI", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts to combat updates for the UI. A new scripted screen request is applied on the
    ''' dispatcher, and dropped if the run changed. Empty requests resume play. A full refresh runs
    ''' only when the dead or complete state flips or no view exists; otherwise only the values are
    ''' updated.
    ''' </summary>
    Private Sub OnGameUiCombatChanged(combat As CombatSession)
        If combat.UiScreenRequestVersion <> _uiScriptVersion Then
            _uiScriptVersion = combat.UiScreenRequestVersion
            Dim screen = combat.UiScreenRequest, version = _runVersion
            Dispatcher.BeginInvoke(Sub()
                                       If version <> _runVersion Then Exit Sub
                                       Try
                                           ShowGameUiScreen(screen)
                                       Catch ex As Exception
                                           StatusText.Text = ex.Message
                                       End Try
                                   End Sub)
        End If
        If _uiView Is Nothing OrElse _uiLastDead <> combat.IsDead OrElse _uiLastComplete <> combat.IsComplete Then
            RefreshGameUi()
        Else
            UpdateGameUiValues()
        End If
    End Sub

End Class
