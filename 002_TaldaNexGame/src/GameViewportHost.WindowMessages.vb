' Turns keyboard, mouse, raw-input and gamepad traffic into game actions and pause changes, and
' drives the per-tick update of audio, gamepad, player input and the renderer queues. Key input
' arrives through FilterInputMessage, WndProc or OnRawInput, and all three pass it to
' HandleKeyMessage, which uses _pressedKeys and _releaseBeforePress to apply Escape once per press
' and to swallow keys held across a pause or load until they are released. OnInputTick runs on the
' dispatcher timer and chooses between menu routing and gameplay. BeginMouseLook and ReleaseMouse
' form a pair: the release must undo the capture, the cursor clip and every cursor hide.
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Interop
Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Input
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Rendering.Lighting

Partial Public Class GameViewportHost

    Private Sub BlockPhysicalHolds()
        ' Drop raw-key latches whose keys are no longer physically down, then restart the actions
        ' from the bound keys and mouse button that are still held.
        For Each key In _rawHeldKeys.ToArray()
            If Not _rawSource.IsKeyDown(key) Then
                _releaseBeforePress.Remove(key)
                _rawHeldKeys.Remove(key)
            End If
        Next
        ' Escape is mirrored into _pressedKeys, so an Escape still held when play resumes cannot
        ' toggle pause again until it is released and pressed anew.
        If _rawSource.IsKeyDown(27) Then
            _pressedKeys.Add(27)
        Else
            _pressedKeys.Remove(27)
        End If
        _actions.Reset(_bindings.Keys.Values.Where(Function(key) _rawSource.IsKeyDown(key)),
                       _rawSource.IsKeyDown(1))
    End Sub

    ''' <summary>
    ''' Returns false while the host is being destroyed, while the gamepad owns the menus, or when
    ''' the parent window is missing, inactive, disabled in WPF or natively, or the host is hidden.
    ''' With requireFocus, native focus must also sit on the viewport window. Clicks pass False
    ''' because the click itself is what gives focus.
    ''' </summary>
    Private Function AcceptsViewportInput(Optional requireFocus As Boolean = True) As Boolean
        Dim parent = Window.GetWindow(Me)
        Return Not _destroying AndAlso Not _gamepadMenuMode AndAlso parent IsNot Nothing AndAlso parent.IsActive AndAlso
               CType(parent, UIElement).IsEnabled AndAlso IsVisible AndAlso
               IsWindowEnabled(New WindowInteropHelper(parent).Handle) AndAlso
               (Not requireFocus OrElse GetFocus() = _windowHandle)
    End Function

    ''' <summary>
    ''' Tab traversal into the host moves native focus onto the child window. Before BuildWindowCore
    ''' has made that window there is nothing to focus, so traversal goes elsewhere.
    ''' </summary>
    Protected Overrides Function TabIntoCore(request As System.Windows.Input.TraversalRequest) As Boolean
        If _windowHandle = IntPtr.Zero Then Return False
        SetFocus(_windowHandle)
        Return True
    End Function

    ''' <summary>
    ''' Unpauses and gives the viewport the play focus: keyboard focus, raw input and, for
    ''' keyboard and mouse play, mouse look. A dead or completed run stays paused.
    ''' </summary>
    Public Sub ResumePlay(useGamepad As Boolean)
        If _destroying Then Return
        _gamepadInUse = useGamepad
        SetPaused(False, False)
        ' SetPaused refuses to unpause a dead or completed run, so the state is checked again
        ' instead of assumed.
        If IsPaused Then Return
        ' Focus, raw input and the hold block happen only on the first resume after play focus was
        ' lost. Pausing, gamepad menus and LoadRun all clear _hasPlayFocus.
        If Not _hasPlayFocus Then
            _hasPlayFocus = True
            If _windowHandle <> IntPtr.Zero Then SetFocus(_windowHandle) : _raw.Start(_windowHandle)
            ' Keys and the button held while resuming act only after a fresh press.
            BlockPhysicalHolds()
        End If
        ' Mouse look starts only for keyboard and mouse play, and only when the host was built to
        ' capture on click.
        If Not useGamepad AndAlso _captureMouseOnClick Then BeginMouseLook()
    End Sub

    Private Sub FilterInputMessage(ByRef msg As MSG, ByRef handled As Boolean)
        ' Key messages for the viewport window are taken before WPF's keyboard handling
        ' (navigation, the window's PreviewKeyDown) sees them.
        If handled OrElse _windowHandle = IntPtr.Zero OrElse msg.hwnd <> _windowHandle Then Return
        ' A True result stops WPF from routing the message any further.
        handled = HandleKeyMessage(msg.message, msg.wParam)
    End Sub

    Private Function HandleKeyMessage(message As Integer, keyParameter As IntPtr) As Boolean
        Select Case message
            ' Only the key-down and key-up messages are handled; any other message goes back to
            ' the caller unhandled.
            Case &H100, &H101
            Case Else : Return False
        End Select
        Dim down = message = &H100, key = CInt(keyParameter)
        ' A latched key was held across a pause or load. Its repeated presses are swallowed, and
        ' only its release clears the latch and the action state, so it acts again only after a
        ' fresh press.
        If _releaseBeforePress.Contains(key) Then
            If Not down Then _releaseBeforePress.Remove(key) : _actions.SetKey(key, False, False) : _pressedKeys.Remove(key)
            Return True
        End If
        If key = 27 Then ' Escape toggles the pause state.
            ' Escape is left to WPF when the viewport lacks focus or the gamepad owns the menus.
            If Not AcceptsViewportInput(True) Then Return False
            If down AndAlso Not _pressedKeys.Contains(key) Then
                ' Apply the toggle once per physical press.
                If IsPaused Then ResumePlay(False) Else SetPaused(True, False)
                _pressedKeys.Add(key)
            ElseIf Not down Then
                _pressedKeys.Remove(key)
            End If
            Return True
        End If
        ' Keys bound to no action fall through unhandled to WPF.
        If Not IsControlKey(key) Then Return False
        Dim inputEnabled = Not IsPaused AndAlso AcceptsViewportInput(True)
        ' The key still reaches the action input while input is disabled, with inputEnabled False,
        ' and the message is swallowed either way. Only enabled input marks keyboard play and
        ' updates _pressedKeys.
        _actions.SetKey(key, down, inputEnabled)
        If Not inputEnabled Then Return True
        _gamepadInUse = False
        If down Then _pressedKeys.Add(key) Else _pressedKeys.Remove(key)
        Return True
    End Function

    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        If _windowHandle = IntPtr.Zero Then Return
        ' The viewport window and the swap chain follow the host's size, never below the 320 by 240
        ' that BuildWindowCore starts with. 6 is SWP_NOMOVE or SWP_NOZORDER.
        Dim width = Math.Max(320, CInt(sizeInfo.NewSize.Width)), height = Math.Max(240, CInt(sizeInfo.NewSize.Height))
        SetWindowPos(_windowHandle, IntPtr.Zero, 0, 0, width, height, 6)
        ' The device gets the same clamped size as the child window, so the swap chain matches it.
        _device?.Resize(width, height)
        _renderer?.SignalActivity()
    End Sub

    Protected Overrides Function WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr,
                                         lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        Const WM_MOUSEMOVE = &H200
        Const WM_INPUT = &HFF
        Const WM_INPUT_DEVICE_CHANGE = &HFE
        Const GIDC_REMOVAL As Long = 2
        Const WM_LBUTTONDOWN = &H201
        Const WM_LBUTTONUP = &H202
        Const WM_KILLFOCUS = &H8
        Const WM_CAPTURECHANGED = &H215
        Const WM_MOUSEACTIVATE = &H21
        Const WM_GETDLGCODE = &H87
        Const DLGC_WANTALLKEYS = 4
        ' Packets are parsed only while the raw session is active. handled stays False, so default
        ' processing still sees the message.
        If msg = WM_INPUT Then
            Dim packet As RawInputPacket
            If _raw.IsActive AndAlso _rawSource.TryRead(lParam, packet) Then
                OnRawInput(packet)
            End If
            handled = False
            Return IntPtr.Zero
        End If

        ' Removing an input device while raw input is active pauses play.
        If msg = WM_INPUT_DEVICE_CHANGE AndAlso wParam.ToInt64() = GIDC_REMOVAL AndAlso _raw.IsActive Then
            SetPaused(True, False)
            Return IntPtr.Zero
        End If
        If msg = WM_GETDLGCODE Then
            ' The viewport takes every key itself instead of leaving it to dialog navigation.
            handled = True
            Return New IntPtr(DLGC_WANTALLKEYS)
        End If

        ' A click on the viewport takes native focus. The message is not marked handled, so
        ' default activation still runs.
        If msg = WM_MOUSEACTIVATE Then
            SetFocus(hwnd)
        ElseIf msg = WM_LBUTTONDOWN Then
            ' Clicks are ignored without resuming while the window is inactive, disabled or in
            ' gamepad menus.
            If Not AcceptsViewportInput(False) Then Return IntPtr.Zero
            ' Decided before ResumePlay changes any state. A click that resumes play or starts
            ' mouse look only gives focus, and it fires only if play already had focus, was
            ' unpaused, and either held the captured mouse or does not capture on click.
            Dim fire = _hasPlayFocus AndAlso Not IsPaused AndAlso (_mouseCaptured OrElse Not _captureMouseOnClick)
            ResumePlay(False)
            If fire AndAlso Not _combat.IsDead Then _actions.SetMouseFire(True, True)
            handled = True
        ElseIf msg = WM_LBUTTONUP Then
            ' The release is applied unconditionally, so a fire press is never left held when
            ' input changes in between.
            _actions.SetMouseFire(False, True)
            handled = True
        ElseIf msg = WM_KILLFOCUS OrElse (msg = WM_CAPTURECHANGED AndAlso _mouseCaptured) Then
            SetPaused(True, False)
        ElseIf msg = WM_MOUSEMOVE AndAlso _mouseCaptured AndAlso Not IsPaused AndAlso
               Not _raw.IsActive AndAlso AcceptsViewportInput(True) Then
            Dim x = SignedWord(lParam.ToInt64()), y = SignedWord(lParam.ToInt64() >> 16)
            Dim dx = x - _mouseCenterX, dy = y - _mouseCenterY
            If dx <> 0 OrElse dy <> 0 Then
                _gamepadInUse = False
                _actions.AddMouseMotion(dx, dy)
                CenterMouse()
            End If
            handled = True
        ElseIf HandleKeyMessage(msg, wParam) Then
            handled = True
        End If
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Runs about every 16 ms on the dispatcher. Audio is updated first, then delta is the seconds
    ''' since the last tick; for example, a tick 20 ms after the previous one gives 0.02.
    ''' </summary>
    Private Sub OnInputTick(sender As Object, e As EventArgs)
        If _device Is Nothing Then Return

        UpdateAudioListener()
        _audio.Update()
        RefreshAudioStatus()
        Dim tick = Stopwatch.GetTimestamp()
        Dim delta = CSng((tick - _lastTick) / Stopwatch.Frequency)
        _lastTick = tick
        ' Ownership is checked again every half second of counted time. Each tick counts for at
        ' most 0.1 s, so one long stall cannot use up the countdown alone.
        _rawOwnershipRemaining -= Math.Clamp(delta, 0F, 0.1F)
        If _rawOwnershipRemaining <= 0 Then
            _rawOwnershipRemaining = 0.5F
            _raw.VerifyOwnership()
        End If
        Dim parent = Window.GetWindow(Me)
        ' Controls stay available while another launcher window is active, as UiWindowActive
        ' reports, and while gamepad menus run even though the host is hidden.
        Dim controlsAvailable = parent IsNot Nothing AndAlso
                                (parent.IsActive OrElse If(UiWindowActive?.Invoke(), False)) AndAlso
                                CType(parent, UIElement).IsEnabled AndAlso
                                IsWindowEnabled(New WindowInteropHelper(parent).Handle) AndAlso
                                (IsVisible OrElse _gamepadMenuMode)
        Dim gamepad = _gamepad.Poll(delta, controlsAvailable)
        _lastGamepadFrame = gamepad
        ' A controller dropping during gamepad play pauses the game. The flag chooses the
        ' disconnect wording in UpdateGamepadStatus until LoadRun clears it.
        If gamepad.Disconnected AndAlso _gamepadInUse AndAlso Not IsPaused Then _gamepadDisconnectedPause = True : SetPaused(True, False)
        UpdateGamepadStatus(gamepad)
        ' When controls become unavailable the game pauses and the rest of this tick is skipped.
        If Not controlsAvailable Then SetPaused(True, False) : Return
        ' The pause button toggles pause only outside gamepad menu mode. In menu mode the frame
        ' reaches the menus through GamepadMenuInput instead.
        If gamepad.PausePressed AndAlso Not _gamepadMenuMode Then
            _gamepadInUse = True
            If IsPaused Then ResumePlay(True) Else SetPaused(True, False)
            Return
        End If
        If IsPaused OrElse _gamepadMenuMode Then
            ' Menus receive the gamepad frame and gameplay receives no action. Behind a gamepad-owned
            ' menu, movement and combat keep advancing for the live backdrop.
            _playerInput.Clear()
            ' Here movement gets zero input but still advances by delta, so the scene behind the
            ' menu keeps moving.
            If _gamepadMenuMode AndAlso Not IsPaused Then
                _player.StepMovement(0, 0, 0, 0, delta, False)
                _combat.Advance(delta)
                _device.QueueGridCamera(_player.CreateCamera())
                _device.QueueCombatPresentation(_combat.CapturePresentation())
                RaiseEvent CombatStateChanged(_combat)
            End If
            RaiseEvent GamepadMenuInput(gamepad)
        Else
            ' Any gamepad input switches to gamepad play: mouse fire is dropped and the mouse
            ' released, so the two schemes do not mix.
            If gamepad.HasInput Then
                _gamepadInUse = True
                _actions.ReleaseMouseFire()
                ReleaseMouse()
            End If
            Dim input = _actions.Capture(gamepad, delta)
            Dim processed = _playerInput
            processed.Submit(input)
            processed.Update(delta)
            ' If _playerInput was replaced while this frame was processed, as LoadRun does, the
            ' camera, presentation and events of the old run are not queued.
            If ReferenceEquals(processed, _playerInput) Then
                _device.QueueGridCamera(_player.CreateCamera())
                _device.QueueCombatPresentation(_combat.CapturePresentation())
                RaiseEvent CombatStateChanged(_combat)
                RaiseEvent PlayerStateChanged(_player)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keyboard reports update _rawHeldKeys for BlockPhysicalHolds. They then pass through
    ''' HandleKeyMessage as key-down or key-up messages, under the same rules as window messages.
    ''' </summary>
    Private Sub OnRawInput(packet As RawInputPacket)
        If packet.Kind = RawInputKind.Keyboard Then
            _rawKeyboardReports += 1
            If packet.KeyDown Then _rawHeldKeys.Add(packet.Key) Else _rawHeldKeys.Remove(packet.Key)
            HandleKeyMessage(If(packet.KeyDown, &H100, &H101), New IntPtr(packet.Key))
            Return
        End If

        ' Mouse reports are counted even when they are ignored.
        _rawMouseReports += 1
        If Not IsPaused AndAlso _mouseCaptured AndAlso AcceptsViewportInput(True) Then
            Dim motion = _rawMouse.Delta(packet, GetSystemMetrics(0), GetSystemMetrics(1),
                                         GetSystemMetrics(78), GetSystemMetrics(79))
            If motion <> Vector2.Zero Then
                _gamepadInUse = False
                _actions.AddMouseMotion(motion.X, motion.Y)
            End If
            ' Button flag bit 1 presses fire and bit 2 releases it. When one report sets both, the
            ' release wins because it is applied second.
            If (packet.ButtonFlags And 1) <> 0 Then _actions.SetMouseFire(True, True)
            If (packet.ButtonFlags And 2) <> 0 Then _actions.SetMouseFire(False, True)
        End If
    End Sub

    Private Sub UpdateAudioListener()
        Dim camera = _player.CreateCamera()
        ' Camera Y and Z are swapped for the audio position. AmbientEmitters uses the same order,
        ' so listener and emitters share one space.
        Dim position = New Vector3(camera.X, camera.Z, camera.Y)
        _audio.SetListener(position, camera.Yaw)
        _audio.SetReverb(_combat?.ReverbAt(position))
    End Sub

    ''' <summary>
    ''' A failed load stops all sound and records the message. While that error stands,
    ''' OnSoundRequested drops cues, and RetryAudio loads the sounds again.
    ''' </summary>
    Private Sub LoadSounds(preserveCompletion As Boolean)
        _audioLoadError = Nothing
        Try
            _audio.LoadProfile(_combat.SoundSettings, _vfs, preserveCompletion)
            _audio.SetAmbientSounds(AmbientEmitters(_runtime.Worlds.ActiveWorld?.World), _vfs)
            UpdateAudioListener()
        Catch ex As Exception
            _audio.StopAll()
            _audioLoadError = ex.Message
        End Try
        RefreshAudioStatus()
    End Sub
    ''' <summary>
    ''' Builds one emitter for each entity with an ambient sound component, placed 1.5 units above
    ''' its transform with Y and Z swapped like the listener. A missing world yields an empty list.
    ''' </summary>
    Friend Shared Function AmbientEmitters(world As World) As List(Of GameAudioPlayer.AmbientEmitter)
        Dim emitters As New List(Of GameAudioPlayer.AmbientEmitter)
        If world Is Nothing Then Return emitters
        For Each item In world.Query(Of AmbientSoundComponent)()
            Dim transform = world.GetComponent(Of TransformComponent)(item.Item1)
            emitters.Add(New GameAudioPlayer.AmbientEmitter With {
                .Id = item.Item1.Id,
                .Settings = item.Item2,
                .Position = New Vector3(transform.Px, transform.Pz + 1.5F, transform.Py)
            })
        Next
        Return emitters
    End Function

    Private Sub OnSoundRequested(cue As GameSoundCue, position As Vector3?)
        If _audioLoadError IsNot Nothing Then Return
        ' The listener is moved first, so a positional cue is heard from the current camera.
        UpdateAudioListener()
        _audio.Play(cue, position)
        RefreshAudioStatus()
    End Sub

    Public Sub UpdateAudioSettings(settings As AudioSettings)
        _audio.UpdateSettings(settings)
        RefreshAudioStatus()
    End Sub

    ''' <summary>
    ''' Retrying the output is enough when only the output failed. A failed profile load also
    ''' reloads the sounds, without keeping the completion sound.
    ''' </summary>
    Public Sub RetryAudio()
        _audio.RetryOutput()
        If _audioLoadError IsNot Nothing Then LoadSounds(False)
        RefreshAudioStatus()
    End Sub

    ''' <summary>
    ''' A load error takes precedence over the player's own last error. The event is raised only
    ''' when the text changes.
    ''' </summary>
    Private Sub RefreshAudioStatus()
        Dim [error] = _audioLoadError
        If [error] Is Nothing Then [error] = _audio.LastError
        Dim status = If([error] Is Nothing, "", "Sound unavailable. Open Audio to retry. " & [error])
        If status = _audioStatus Then Return
        _audioStatus = status
        RaiseEvent AudioStatusChanged(status)
    End Sub

    Private Sub UpdateGamepadStatus(frame As GamepadFrame)
        Dim status As String
        ' Disabled bindings outrank the connection state. A negative index means no controller,
        ' and the shown number is index plus one, so index 0 reads "Controller 1".
        If Not _bindings.Gamepad.Enabled Then
            status = "Gamepad disabled in Controls."
        ElseIf frame.ControllerIndex < 0 Then
            status = If(_gamepadDisconnectedPause,
                        "Controller disconnected — paused. Reconnect or use keyboard/mouse to resume.",
                        "No controller connected.")
        Else
            status = $"Controller {frame.ControllerIndex + 1} connected. " &
                     If(frame.WaitingForNeutral,
                        "Release the sticks, triggers and buttons to use it.",
                        "Menu/Start pauses or resumes; D-pad and A select paused-game actions.")
        End If
        If status = _gamepadStatus Then Return
        _gamepadStatus = status
        RaiseEvent GamepadStatusChanged(status)
    End Sub

    ''' <summary>
    ''' The stored ray-tracing choice is applied before the lighting is queued, so a new device or a
    ''' level load keeps it. The environment map is loaded through the cache from the path in the
    ''' captured settings.
    ''' </summary>
    Private Sub QueueLevelLighting()
        _device.SetRayTracingAllowed(_allowRayTracing)
        Dim lighting = SceneLighting.Capture(_runtime.Worlds.ActiveWorld.World, _map.Width, _map.Height)
        lighting.Environment = _environmentCache.Load(_vfs, lighting.Settings?.EnvironmentPath)
        lighting.Probes = _lightingProbes
        lighting.Reflections = _reflectionProbes
        _device.QueueLighting(lighting)
    End Sub

    ''' <summary>
    ''' The presentation is queued on every change. Actor visuals are sent only when the combat's
    ''' visual revision differs from _actorRevision, which LoadRun sets back to 0.
    ''' </summary>
    Private Sub OnCombatChanged()
        _device?.QueueCombatPresentation(_combat.CapturePresentation())
        If _device IsNot Nothing AndAlso _actorRevision <> _combat.VisualRevision Then
            _device.QueueActors(_combat.GetActorVisuals(), _map.Width, _map.Height)
            _actorRevision = _combat.VisualRevision
        End If
        ' Death or completion pauses with the completion sound allowed, and SetPaused then refuses
        ' to unpause.
        If _combat.IsDead OrElse _combat.IsComplete Then SetPaused(True, True)
        RaiseEvent CombatStateChanged(_combat)
    End Sub

    Private Function IsControlKey(key As Integer) As Boolean
        Return _bindings.Keys.ContainsValue(key)
    End Function

    ''' <summary>
    ''' Reads the low 16 bits as a signed value, because coordinates left of or above the window are
    ''' negative. Example: &amp;HFFFB gives 65531 - 65536 = -5.
    ''' </summary>
    Private Shared Function SignedWord(value As Long) As Integer
        Dim word As Integer = CInt(value And &HFFFFL)
        Return If(word < 32768, word, word - 65536)
    End Function

    ''' <summary>
    ''' ShowCursor keeps a display counter, so hiding repeats until that counter is negative.
    ''' _cursorHideCount records each call so ReleaseMouse can undo exactly that many.
    ''' </summary>
    Private Sub BeginMouseLook()
        If _windowHandle = IntPtr.Zero OrElse _mouseCaptured OrElse IsPaused Then Return
        _mouseCaptured = True
        _rawMouse.Reset()
        NativeSetCapture(_windowHandle)
        Do
            _cursorHideCount += 1
        Loop While ShowCursor(False) >= 0
        UpdateMouseBounds()
    End Sub
    Private Sub UpdateMouseBounds()
        Dim rect As NativeRectangle
        If GetWindowRect(_windowHandle, rect) Then
            ' The centre is stored as an offset from the window's top-left. CenterMouse adds the
            ' current window position, so a moved window still gets its true centre.
            _mouseCenterX = (rect.Right - rect.Left) \ 2
            _mouseCenterY = (rect.Bottom - rect.Top) \ 2
            ClipCursor(rect)
            _rawMouse.Reset()
            CenterMouse()
        End If
    End Sub
    Private Sub CenterMouse()
        Dim rect As NativeRectangle
        If GetWindowRect(_windowHandle, rect) Then SetCursorPos(rect.Left + _mouseCenterX, rect.Top + _mouseCenterY)
    End Sub
    ''' <summary>
    ''' Undoes BeginMouseLook. It lifts the clip, releases capture only if this window still holds
    ''' it, and shows the cursor once for each recorded hide.
    ''' </summary>
    Private Sub ReleaseMouse()
        If Not _mouseCaptured Then Return
        _mouseCaptured = False
        ClearCursorClip(IntPtr.Zero)
        If GetCapture() = _windowHandle Then NativeReleaseCapture()
        Do While _cursorHideCount > 0
            ShowCursor(True)
            _cursorHideCount -= 1
        Loop
    End Sub

End Class
