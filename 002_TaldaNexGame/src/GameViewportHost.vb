' Hosts the game's native child window inside WPF, and owns its D3D12 device, background renderer,
' input timer, audio and input state for one level run at a time. The constructor only gathers the
' run and the input objects. BuildWindowCore creates the window and device, queues the first frame
' state, and starts the renderer and the 16 ms input timer. DestroyWindowCore marks the host as
' destroying and then tears these down. LoadRun swaps in a new run while the window lives, and
' SetPaused moves the runtime between paused and running, resetting input on each change.
Imports System.ComponentModel
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Input
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Rendering.Lighting
Imports TaldaNex.Engine.Rendering.DX12

Partial Public Class GameViewportHost
    Inherits HwndHost

    ''' <summary>
    ''' Matches the native rectangle layout used by GetWindowRect and ClipCursor, in screen pixels.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Private Structure NativeRectangle
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetFocus() As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetSystemMetrics(index As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetCapture")>
    Private Shared Function NativeSetCapture(hwnd As IntPtr) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
    Private Shared Function NativeReleaseCapture() As Boolean
    End Function
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetCapture() As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetWindowRect(hwnd As IntPtr, ByRef rectangle As NativeRectangle) As Boolean
    End Function
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function ClipCursor(ByRef rectangle As NativeRectangle) As Boolean
    End Function
    ''' <summary>
    ''' The same ClipCursor entry point, called with a null pointer to remove the clip.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ClipCursor")>
    Private Shared Function ClearCursorClip(rectangle As IntPtr) As Boolean
    End Function
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function SetCursorPos(x As Integer, y As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Returns the new display counter; the cursor is hidden while that counter is negative.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function ShowCursor(show As Boolean) As Integer
    End Function
    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CreateWindowEx(exStyle As Integer, className As String, windowName As String,
        style As Integer, x As Integer, y As Integer, width As Integer, height As Integer,
        parent As IntPtr, menu As IntPtr, instance As IntPtr, parameter As IntPtr) As IntPtr
    End Function
    <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function DestroyWindow(hwnd As IntPtr) As Boolean
    End Function
    <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowPos(hwnd As IntPtr, insertAfter As IntPtr,
        x As Integer, y As Integer, width As Integer, height As Integer, flags As Integer) As Boolean
    End Function
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function IsWindowEnabled(hwnd As IntPtr) As Boolean
    End Function
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function SetFocus(hwnd As IntPtr) As IntPtr
    End Function
    Private ReadOnly _audio As New GameAudioPlayer(Nothing)
    Private _audioLoadError As String
    Private _audioStatus As String = ""
    Private _runtime As EngineRuntime
    Private _map As GridMap
    Private _lightingProbes As ProbeGrid
    Private _reflectionProbes As ReflectionProbeSet
    Private ReadOnly _environmentCache As New EnvironmentMapCache
    Private _vfs As IVirtualFileSystem
    Private _player As GridPlayerController
    ''' <summary>
    ''' Keys whose press has been acted on and not yet released. The Escape entry keeps a held key
    ''' from toggling pause again.
    ''' </summary>
    Private ReadOnly _pressedKeys As New HashSet(Of Integer)
    Private ReadOnly _raw As New RawInputDeviceSession
    Private ReadOnly _rawMouse As New RawMouseMotion
    ''' <summary>
    ''' Used for key-state queries and packet parsing. It is the raw session itself unless a source
    ''' was passed in, while _raw still does registration, start and stop.
    ''' </summary>
    Private ReadOnly _rawSource As IRawInputSource
    ''' <summary>
    ''' Keys the raw keyboard reports as down, so BlockPhysicalHolds can tell which latches are
    ''' still physically held.
    ''' </summary>
    Private ReadOnly _rawHeldKeys As New HashSet(Of Integer)
    Private ReadOnly _actions As GameActionInput
    Private _playerInput As PlayerInputSystem
    Private _rawKeyboardReports As Long
    Private _rawMouseReports As Long
    ''' <summary>
    ''' Seconds until raw-input ownership is next checked, counted down by OnInputTick.
    ''' </summary>
    Private _rawOwnershipRemaining As Single
    Private _windowHandle As IntPtr
    Private _device As D3D12DeviceHost
    Private _renderer As BackgroundRenderer
    Private _inputTimer As DispatcherTimer
    Private _lastTick As Long
    Private _bindings As GameInputBindings
    Private ReadOnly _captureMouseOnClick As Boolean
    Private _mouseCaptured As Boolean
    ''' <summary>
    ''' Number of hiding calls made by BeginMouseLook and not yet undone.
    ''' </summary>
    Private _cursorHideCount As Integer
    ''' <summary>
    ''' Window centre as an offset from the window's top-left, set by UpdateMouseBounds.
    ''' </summary>
    Private _mouseCenterX As Integer
    Private _mouseCenterY As Integer
    ''' <summary>
    ''' Set at the start of DestroyWindowCore and never cleared. Once it is set, SetPaused,
    ''' ResumePlay, LoadRun and the input gate do nothing, and LoadRun throws.
    ''' </summary>
    Private _destroying As Boolean
    Private _combat As CombatSession
    ''' <summary>
    ''' Keys held across a pause of a completed run, a binding change or a load. Their presses are
    ''' swallowed until a release is seen.
    ''' </summary>
    Private ReadOnly _releaseBeforePress As New HashSet(Of Integer)
    Private _actorRevision As Integer
    ''' <summary>
    ''' True after ResumePlay has focused the window and started raw input. Pausing and loading
    ''' clear it, so the next resume does both again.
    ''' </summary>
    Private _hasPlayFocus As Boolean
    Private ReadOnly _gamepad As GamepadInput
    Private _lastGamepadFrame As New GamepadFrame()
    Private _gamepadInUse As Boolean
    Private _gamepadDisconnectedPause As Boolean
    Private _gamepadMenuMode As Boolean

    Public Event AudioStatusChanged(status As String)

    Public ReadOnly Property AudioPlayer As GameAudioPlayer
        Get
            Return _audio
        End Get
    End Property

    Public ReadOnly Property RawInputActive As Boolean
        Get
            Return _raw.IsActive
        End Get
    End Property

    Public ReadOnly Property RawInputFailure As String
        Get
            Return _raw.LastError
        End Get
    End Property

    Public ReadOnly Property RawKeyboardReports As Long
        Get
            Return _rawKeyboardReports
        End Get
    End Property

    Public ReadOnly Property RawMouseReports As Long
        Get
            Return _rawMouseReports
        End Get
    End Property

    Public ReadOnly Property InputFrame As InputActionFrame
        Get
            Return _playerInput.Receiver.Frame
        End Get
    End Property

    ''' <summary>
    ''' Reports whether another window of the launcher is active, so the controls stay available
    ''' while that window has the focus instead of the viewport's own window.
    ''' </summary>
    Public Property UiWindowActive As Func(Of Boolean)
    ''' <summary>
    ''' Shown until the first input tick reports a real status.
    ''' </summary>
    Private _gamepadStatus As String = "Looking for a controller…"

    Public Sub New(runtime As EngineRuntime, map As GridMap, vfs As IVirtualFileSystem,
            player As GridPlayerController, Optional bindings As GameInputBindings = Nothing,
            Optional captureMouseOnClick As Boolean = True,
            Optional combat As CombatSession = Nothing,
            Optional gamepadSource As IGamepadSource = Nothing,
            Optional audioSettings As AudioSettings = Nothing,
            Optional rawInputSource As IRawInputSource = Nothing,
            Optional probes As ProbeGrid = Nothing,
            Optional reflections As ReflectionProbeSet = Nothing)
        ' A supplied source replaces the session only for reading and key queries.
        _rawSource = If(rawInputSource, _raw)
        _runtime = runtime
        ' A new host starts paused; play begins through ResumePlay.
        _runtime.IsPaused = True
        _map = map
        _lightingProbes = probes
        _reflectionProbes = reflections
        _vfs = vfs
        _player = player
        ' A copy is kept, so changes to the caller's object have no effect until UpdateBindings.
        _bindings = If(bindings, New GameInputBindings()).Copy()
        _bindings.Validate()
        _actions = New GameActionInput(_bindings)
        _gamepad = New GamepadInput(gamepadSource, _bindings.Gamepad)
        _captureMouseOnClick = captureMouseOnClick
        _combat = If(combat, New CombatSession(runtime, map, player, Nothing, Nothing))
        _playerInput = New PlayerInputSystem(runtime, player, _combat)
        ' Combat changes drive presentation updates and pausing, and audio requests play cues.
        ' LoadRun moves both handlers to each new session.
        AddHandler _combat.StateChanged, AddressOf OnCombatChanged
        AddHandler _combat.AudioRequested, AddressOf OnSoundRequested
        _audio.UpdateSettings(If(audioSettings, New AudioSettings()))
        Focusable = True
    End Sub

    Protected Overrides Function BuildWindowCore(parent As HandleRef) As HandleRef
        ' Clamped to at least 320 by 240, because ActualWidth and ActualHeight can be zero before
        ' layout.
        Dim width = Math.Max(320, CInt(ActualWidth))
        Dim height = Math.Max(240, CInt(ActualHeight))
        _windowHandle = CreateWindowEx(0, "Static", "TaldaNex Game", &H40_00_00_00 Or &H10_00_00_00 Or &H100,
                                       0, 0, width, height, parent.Handle, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
        If _windowHandle = IntPtr.Zero Then
            Throw New Win32Exception(Marshal.GetLastWin32Error())
        End If
        SetFocus(_windowHandle)
        ' The thread filter lets FilterInputMessage take key messages before WPF dispatches them.
        AddHandler ComponentDispatcher.ThreadFilterMessage, AddressOf FilterInputMessage

        Try
            ' The swap chain needs the window, and the pipeline comes before any content. Camera,
            ' lighting, sounds and combat visuals are queued before the renderer starts drawing.
            _device = New D3D12DeviceHost With {.AssetVfs = _vfs}
            _device.Initialize()
            _device.CreateSwapchain(_windowHandle, width, height)
            _device.CreateBasicPipeline()
            _device.EnableAimReticle()
            _device.EnableCombatEffects()
            _device.SetGridPreview(_map, _player.CreateCamera(), Nothing)
            _device.QueueGridCamera(_player.CreateCamera())
            QueueLevelLighting()
            LoadSounds(False)
            OnCombatChanged()

            _renderer = New BackgroundRenderer(_device, _runtime)
            _renderer.Start()

            ' Background priority runs the tick below input and render work on the dispatcher.
            ' _lastTick is set just before the start, so the first delta is about one interval.
            _inputTimer = New DispatcherTimer(DispatcherPriority.Background) With {.Interval = TimeSpan.FromMilliseconds(16)}
            AddHandler _inputTimer.Tick, AddressOf OnInputTick
            _lastTick = Stopwatch.GetTimestamp()
            _inputTimer.Start()

            Return New HandleRef(Me, _windowHandle)
        Catch
            _raw.Dispose()
            RemoveHandler ComponentDispatcher.ThreadFilterMessage, AddressOf FilterInputMessage
            _inputTimer?.Stop()
            _renderer?.Stop()
            _device?.Dispose()
            _device = Nothing
            _audio.Dispose()
            DestroyWindow(_windowHandle)
            _windowHandle = IntPtr.Zero
            Throw
        End Try
    End Function

    Protected Overrides Sub DestroyWindowCore(hwnd As HandleRef)
        ' Set first, so pausing, loading and input stop acting on a host that is going away.
        _destroying = True
        RemoveHandler ComponentDispatcher.ThreadFilterMessage, AddressOf FilterInputMessage
        _inputTimer?.Stop()
        _renderer?.Stop()
        ' The mouse is released before the window is destroyed, so the cursor clip, capture and
        ' hidden cursor are restored.
        ReleaseMouse()
        _raw.Dispose()
        _device?.Dispose()
        _device = Nothing
        _audio.Dispose()
        DestroyWindow(hwnd.Handle)
        _windowHandle = IntPtr.Zero
    End Sub

    Public Sub UpdateBindings(bindings As GameInputBindings)
        ' Validated before anything changes. Afterwards every pressed and latched key is
        ' forgotten, and while playing, keys still physically down are blocked until pressed
        ' again.
        bindings.Validate()
        _bindings = bindings.Copy()
        _actions.UpdateBindings(_bindings)
        _playerInput.Clear()
        _gamepad.UpdateSettings(_bindings.Gamepad)
        _gamepadInUse = False
        _pressedKeys.Clear()
        _releaseBeforePress.Clear()
        If Not IsPaused Then
            BlockPhysicalHolds()
        End If
    End Sub

    Public Sub LoadRun(run As GameLevelRun, vfs As IVirtualFileSystem,
                       Optional preserveCompletionSound As Boolean = False)
        If _destroying Then Throw New ObjectDisposedException(NameOf(GameViewportHost))
        ' The completion sound survives the load only when asked for, with the same file system,
        ' and when the old run had completed.
        Dim preserveCompletion = preserveCompletionSound AndAlso
                                 ReferenceEquals(vfs, _vfs) AndAlso _combat.IsComplete
        ' Keys pressed at load time are latched, so they act in the new run only after a release.
        _releaseBeforePress.UnionWith(_pressedKeys)
        SetPaused(True, preserveCompletion)
        ReleaseMouse()
        ' The old renderer stops before the runtime is swapped, and a new one is started for the
        ' new runtime at the end.
        _renderer?.Stop()
        _playerInput.Clear()
        ' Handlers come off the old session before it is disposed, and a run that reuses the same
        ' session does not dispose it.
        RemoveHandler _combat.StateChanged, AddressOf OnCombatChanged
        RemoveHandler _combat.AudioRequested, AddressOf OnSoundRequested
        If Not ReferenceEquals(_combat, run.Combat) Then _combat.Dispose()
        _runtime = run.Runtime
        _map = run.Level.Map
        _vfs = vfs
        _player = run.Player
        _combat = run.Combat
        _lightingProbes = run.Level.LightingProbes
        _reflectionProbes = run.Level.ReflectionProbes
        _runtime.IsPaused = True
        _playerInput = New PlayerInputSystem(_runtime, _player, _combat)
        _actions.Reset(Nothing, False)
        _rawMouse.Reset()
        AddHandler _combat.StateChanged, AddressOf OnCombatChanged
        AddHandler _combat.AudioRequested, AddressOf OnSoundRequested
        LoadSounds(preserveCompletion)
        _pressedKeys.Clear()
        _hasPlayFocus = False
        _actorRevision = 0
        ' Restarting the tick clock keeps the loading time out of the first delta.
        _lastTick = Stopwatch.GetTimestamp()
        _gamepad.RequireNeutral()
        _gamepadInUse = False
        _gamepadDisconnectedPause = False
        ' Without a device only the state is swapped. BuildWindowCore then builds the device from
        ' these fields.
        If _device IsNot Nothing Then
            _device.ResetProjectContent()
            _device.AssetVfs = vfs
            _device.SetGridPreview(_map, _player.CreateCamera(), Nothing)
            _device.QueueGridCamera(_player.CreateCamera())
            QueueLevelLighting()
            OnCombatChanged()
            _renderer = New BackgroundRenderer(_device, _runtime)
            _renderer.Start()
        End If
    End Sub

    Public Sub SetPaused(paused As Boolean, Optional allowCompletionSound As Boolean = False)
        ' Unpausing is refused once the player is dead or the run complete. Audio gets the pause
        ' state even when it already matches.
        If _destroying OrElse (Not paused AndAlso (_combat.IsDead OrElse _combat.IsComplete)) Then Return
        _audio.SetPaused(paused, allowCompletionSound)
        If _runtime.IsPaused = paused Then
            ' A repeated pause still stops raw input and requires neutral, so pausing again also
            ' drops raw input that a resume had started.
            If paused Then
                _raw.Stop()
                _gamepad.RequireNeutral()
            End If
            Return
        End If
        _runtime.IsPaused = paused
        _gamepad.RequireNeutral()
        ' Pausing a completed run latches the held keys, so they do not act in a later run until
        ' released.
        If paused AndAlso _combat.IsComplete Then _releaseBeforePress.UnionWith(_pressedKeys)
        _pressedKeys.Clear()
        _actions.Reset(Nothing, False)
        _rawMouse.Reset()
        _playerInput.Clear()
        If paused Then
            _raw.Stop()
            _hasPlayFocus = False
        End If
        ' Restarting the tick clock keeps time spent paused out of the next delta.
        _lastTick = Stopwatch.GetTimestamp()
        If paused Then ReleaseMouse()
        RaiseEvent PauseStateChanged(paused)
    End Sub
End Class
