' A WPF control that hosts a renderer viewport with a transport bar (clip list, play/pause, stop,
' loop, speed, timeline) over an AppearancePreviewSession. LoadAppearance builds a replacement
' session, carries the clip, time and loop choice over when it can, and swaps it in only after it
' renders; on failure the previous session stays. A DispatcherTimer ticking about 30 times a
' second reads wall time from a Stopwatch, advances the session, mirrors its time into the slider
' and pushes captured actors to the viewport. The _synchronizing flag stops control change
' handlers from writing back into the session while the code itself updates the controls. Orbit,
' zoom and move events from the viewport adjust a target, distance, yaw and pitch that
' UpdateCamera turns into a GridCamera over a 4x4 cube floor.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Editor.Rendering

Namespace Rendering
''' <summary>
''' Live Animation editor preview. It renders the current grid fixture through the project renderer and lets the animator
''' play clips with complete grabbing, unlike the frozen bounds/pivot overlays of the static thumbnail preview. The widget
''' has no save/accept semantics: reload re-reads the caller's current working state, while every transport change touches
''' only the disposable <see cref="AppearancePreviewSession"/> and keyboard fly cannot alter front-loaded playback.
''' </summary>
Public NotInheritable Class AppearancePreview
    Inherits UserControl
    Implements IDisposable

    Private ReadOnly _vfs As IVirtualFileSystem
    Private ReadOnly _transform As TransformComponent
    Private ReadOnly _enemy As EnemyComponent
    Private ReadOnly _view As Dx12HwndHost
    Private ReadOnly _clips As New ComboBox() With {.MinWidth = 150, .Margin = New Thickness(4)}
    Private ReadOnly _play As New Button() With {.Content = "Play", .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(4)}
    Private ReadOnly _stop As New Button() With {.Content = "Stop", .Padding = New Thickness(10, 4, 10, 4), .Margin = New Thickness(4)}
    Private ReadOnly _loop As New CheckBox() With {.Content = "Loop", .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8)}
    ''' <summary>
    ''' Editable, so users can type any value; ReadSpeed parses the text with the invariant culture,
    ''' and text that is not a number raises a transport error instead of changing speed.
    ''' </summary>
    Private ReadOnly _speed As New ComboBox() With {.IsEditable = True, .ItemsSource = New String() {"0.25", "0.5", "1", "1.5", "2", "4", "8", "16"}, .Text = "1", .Width = 70, .Margin = New Thickness(4)}
    ''' <summary>
    ''' Maximum is reset per clip in SynchronizeTransport; clicking moves the thumb straight to the
    ''' point, which seeks through ValueChanged.
    ''' </summary>
    Private ReadOnly _timeline As New Slider() With {.Minimum = 0, .Maximum = 1, .IsMoveToPointEnabled = True, .Margin = New Thickness(8)}
    Private ReadOnly _time As New TextBlock() With {.Margin = New Thickness(8, 4, 8, 4)}
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(8)}
    ''' <summary>
    ''' 1000 / 30 gives about 33.3 ms per tick; playback uses the measured _clock time, not this
    ''' interval, so uneven ticks do not change speed.
    ''' </summary>
    Private ReadOnly _timer As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(1000 / 30)}
    ''' <summary>
    ''' Restarted after every transport change so the next tick does not add time that passed before
    ''' the change.
    ''' </summary>
    Private ReadOnly _clock As New Stopwatch()
    ''' <summary>
    ''' A 4x4 floor; its width and height also offset the camera in UpdateCamera and are passed with
    ''' the actors in RenderPose.
    ''' </summary>
    Private ReadOnly _map As New GridMap(4, 4)

    ''' <summary>Current preview session, or Nothing before the first successful load.</summary>
    Public ReadOnly Property Session As AppearancePreviewSession
        Get
            Return _session
        End Get
    End Property

    ''' <summary>Owned viewport handle. Rebuilding the preview destroys its complete resource graph.</summary>
    Public ReadOnly Property RenderHost As Dx12HwndHost
        Get
            Return _view
        End Get
    End Property

    ''' <summary>Immutable copy of the orbit camera.</summary>
    Public ReadOnly Property Camera As GridCamera
        Get
            ' Copies every field into a new GridCamera so callers cannot change the camera held by
            ' _map.
            Dim value = _map.Camera
            Return New GridCamera(value.X, value.Y, value.Z, value.Yaw, value.Pitch) With {.FieldOfView = value.FieldOfView}
        End Get
    End Property

    ''' <summary>Current fatal preview error or empty when playback state is valid.</summary>
    Public ReadOnly Property ErrorText As String
        Get
            ' The error state is read back from the status colour, which both UpdateStatus and
            ' ShowTransportError set to Firebrick, so transport failures are reported here too.
            Return If(_status.Foreground Is Brushes.Firebrick, _status.Text, String.Empty)
        End Get
    End Property

    ''' <summary>Raised by the reload button; caller regenerates assets and invokes LoadAppearance.</summary>
    Public Event ReloadRequested()

    Private _session As AppearancePreviewSession
    ''' <summary>
    ''' True while the code writes to controls; the clip, speed, timeline and loop handlers return
    ''' early so those writes do not reach the session.
    ''' </summary>
    Private _synchronizing As Boolean
    ''' <summary>
    ''' Set while the timeline thumb is dragged; OnTick stops advancing so playback does not fight
    ''' the drag.
    ''' </summary>
    Private _scrubbing As Boolean
    ''' <summary>
    ''' _gridReady False makes the next RenderPose resend the floor grid; LoadAppearance clears it
    ''' after resetting project content.
    ''' </summary>
    Private _disposed, _gridReady As Boolean
    ''' <summary>
    ''' Orbit state: _target is the centre from the session bounds, _radius its size, and yaw and
    ''' pitch are in degrees.
    ''' </summary>
    Private _target As Numerics.Vector3
    Private _radius As Single = 1.0F
    Private _distance As Single = 4.0F
    Private _yaw As Single = -25.0F
    Private _pitch As Single = -12.0F
    ''' <summary>
    ''' _rendererError is set only by the viewport's InitializationFailed and is never cleared here;
    ''' _sourceError is cleared by a successful load. UpdateStatus shows the renderer error first.
    ''' </summary>
    Private _rendererError, _sourceError As String

    Public Sub New(
        vfs As IVirtualFileSystem,
        Optional transform As TransformComponent = Nothing,
        Optional enemy As EnemyComponent = Nothing)
        ' Gives the control its own name scope so the RegisterName calls below resolve through
        ' FindName on this control.
        NameScope.SetNameScope(Me, New NameScope())
        _vfs = vfs
        _transform = transform
        _enemy = enemy
        _view = New Dx12HwndHost(True, vfs)
        RegisterName("AnimationPreviewViewport", _view)
        ' Kept apart from source errors so that it lasts across reloads and makes LoadAppearance
        ' pause every later session.
        AddHandler _view.InitializationFailed, Sub(message)
                                                    _rendererError = message
                                                    ShowError(message)
                                                End Sub
        ' 0.3 degrees per unit of drag, so dx = 10 turns yaw by -3 degrees; pitch is clamped to
        ' ±80 degrees.
        AddHandler _view.PreviewOrbit, Sub(dx, dy)
                                           _yaw -= dx * 0.3F
                                           _pitch = Math.Clamp(_pitch - dy * 0.3F, -80.0F, 80.0F)
                                           UpdateCamera()
                                       End Sub
        AddHandler _view.PreviewZoom, Sub(notches)
                                           ' Each notch scales distance by 0.85, so two notches
                                           ' take 4 to about 2.89; the result stays within 0.2 to
                                           ' 100 times the framed radius.
                                           _distance = Math.Clamp(_distance * MathF.Pow(0.85F, notches), _radius * 0.2F, _radius * 100.0F)
                                           UpdateCamera()
                                       End Sub
        AddHandler _view.PreviewMove, Sub(forward, right, up)
                                           ' Forward and right are turned by yaw in the X/Z plane;
                                           ' the step is 20% of the radius with a floor of 0.05,
                                           ' so at yaw 0 forward = 1 with radius 1 moves the
                                           ' target by 0.2 along Z.
                                           Dim yaw = _yaw * MathF.PI / 180.0F
                                           _target += New Numerics.Vector3(MathF.Sin(yaw) * forward - MathF.Cos(yaw) * right, up, MathF.Cos(yaw) * forward + MathF.Sin(yaw) * right) *
                                               Math.Max(0.05F, _radius * 0.2F)
                                           UpdateCamera()
                                       End Sub

        ' Fills all 16 cells with cubes to give the preview a floor.
        Dim floor = _map.AddLayer("Preview floor")
        For z = 0 To _map.Height - 1
            For x = 0 To _map.Width - 1
                floor.SetCell(x, z, New Cell With {.Primitive = CellPrimitiveType.Cube})
            Next
        Next

        Dim root As New DockPanel()
        Dim header As New StackPanel()
        header.Children.Add(New TextBlock() With {.Text = "Live animation preview", .FontWeight = FontWeights.Bold, .FontSize = 16,
                                                    .Margin = New Thickness(8)})
        header.Children.Add(New TextBlock() With {.Text = "Middle-drag to orbit; scroll to zoom. Click the viewport, then use WASD / Q / E to move the view. Playback and scrubbing affect only this preview.", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(8, 0, 8, 8)})
        DockPanel.SetDock(header, Dock.Top)
        root.Children.Add(header)

        Dim controls As New StackPanel()
        Dim row As New WrapPanel()
        RegisterName("PreviewClip", _clips)
        RegisterName("PreviewPlayPause", _play)
        RegisterName("PreviewStop", _stop)
        RegisterName("PreviewLoop", _loop)
        row.Children.Add(_clips)
        row.Children.Add(_play)
        row.Children.Add(_stop)
        row.Children.Add(_loop)
        Dim frame As New Button() With {.Content = "Frame preview", .Padding = New Thickness(8, 4, 8, 4), .Margin = New Thickness(4)}
        RegisterName("FramePreviewButton", frame)
        AddHandler frame.Click, Sub() FramePreview()
        row.Children.Add(frame)
        Dim reload As New Button() With {.Content = "Reload preview", .Padding = New Thickness(8, 4, 8, 4), .Margin = New Thickness(4)}
        RegisterName("ReloadPreviewButton", reload)
        AddHandler reload.Click, Sub() RaiseEvent ReloadRequested()
        row.Children.Add(reload)
        controls.Children.Add(row)
        RegisterName("PreviewTimeline", _timeline)
        controls.Children.Add(_timeline)
        Dim speed As New WrapPanel()
        speed.Children.Add(New TextBlock() With {.Text = "Preview speed", .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0, 0, 0)})
        RegisterName("PreviewSpeed", _speed)
        speed.Children.Add(_speed)
        speed.Children.Add(_time)
        controls.Children.Add(speed)
        controls.Children.Add(_status)
        DockPanel.SetDock(controls, Dock.Bottom)
        root.Children.Add(controls)
        ' Added last so the DockPanel gives the viewport the space left between header and
        ' controls.
        root.Children.Add(New Border() With {.Child = _view, .MinHeight = 260, .Margin = New Thickness(6), .Background = Brushes.Black})
        Content = root

        ' A new clip changes duration and loop defaults, so controls are resynchronized before the
        ' pose is rendered. Failures go through ShowError, which disables the transport until the
        ' next successful load.
        AddHandler _clips.SelectionChanged, Sub()
                                                 If _synchronizing OrElse _session Is Nothing OrElse _clips.SelectedItem Is Nothing Then Return
                                                 Try
                                                     _session.SelectClip(CStr(_clips.SelectedItem))
                                                     _clock.Restart()
                                                     SynchronizeTransport()
                                                     RenderPose()
                                                 Catch ex As Exception
                                                     ShowError(ex.Message)
                                                 End Try
                                             End Sub
        ' ReadSpeed runs first so edited speed text applies to this play; a parse failure pauses
        ' through ShowTransportError, leaving controls enabled.
        AddHandler _play.Click, Sub()
                                    If _session Is Nothing Then Return
                                    Try
                                        ReadSpeed()
                                        If _session.IsPlaying Then _session.Pause() Else _session.Play()
                                        _clock.Restart()
                                        SynchronizeTransport()
                                        RenderPose()
                                    Catch ex As Exception
                                        ShowTransportError(ex.Message)
                                    End Try
                                End Sub
        ' Works with no session; resynchronizing resets the slider and button caption to the
        ' stopped state.
        AddHandler _stop.Click, Sub()
                                    _session?.Stop()
                                    _clock.Restart()
                                    SynchronizeTransport()
                                    RenderPose()
                                End Sub
        ' Checked and Unchecked both route to SetLoop, which ignores changes made during
        ' synchronization.
        AddHandler _loop.Checked, Sub()
                                      SetLoop()
                                  End Sub
        AddHandler _loop.Unchecked, Sub()
                                        SetLoop()
                                    End Sub
        ' TextChanged comes from the editable combo's inner text box, so this runs on every
        ' keystroke and selection.
        _speed.AddHandler(TextBoxBase.TextChangedEvent, New RoutedEventHandler(
            Sub()
                If _synchronizing OrElse _session Is Nothing Then Return
                Try
                    ReadSpeed()
                    _clock.Restart()
                    UpdateStatus()
                Catch ex As Exception
                    ShowTransportError(ex.Message)
                End Try
            End Sub))
        ' Only user changes seek; the tick and SynchronizeTransport set Value while _synchronizing
        ' is True.
        AddHandler _timeline.ValueChanged, Sub()
                                               If _synchronizing OrElse _session Is Nothing Then Return
                                               _session.Seek(_timeline.Value)
                                               _clock.Restart()
                                               UpdateTime()
                                               RenderPose()
                                           End Sub
        _timeline.AddHandler(Thumb.DragStartedEvent, New DragStartedEventHandler(Sub() _scrubbing = True))
        ' Restarting the clock when the drag ends keeps the drag's length from being added as
        ' playback time.
        _timeline.AddHandler(Thumb.DragCompletedEvent, New DragCompletedEventHandler(Sub()
                                                                              _scrubbing = False
                                                                              _clock.Restart()
                                                                          End Sub))
        AddHandler _timer.Tick, AddressOf OnTick
        ' The timer runs only while the control is loaded; once disposed, a later Loaded does not
        ' restart it.
        AddHandler Loaded, Sub()
                                If _disposed Then Return
                                _clock.Restart()
                                _timer.Start()
                                RenderPose()
                                UpdateCamera()
                            End Sub
        AddHandler Unloaded, Sub() _timer.Stop()
        ' Called with no session, this disables the transport, shows speed 1 and sets the timeline
        ' maximum to 0.0001.
        SynchronizeTransport()
    End Sub

    ''' <summary>Replaces the preview source on success. Failed generation keeps the last valid session and supplies preview-only error text.</summary>
    ''' <param name="preservePlayback">When reload keeps the same clip, restores its time and effective loop selection.</param>
    ''' <returns>True when the new appearance could instantiate and render a pose.</returns>
    Public Function LoadAppearance(data As EntityAppearance, Optional preservePlayback As Boolean = True) As Boolean
        If _disposed Then Return False
        Dim previous = _session
        Try
            ' The constructor can throw for bad data or VFS access; the catch below keeps the
            ' previous session in that case.
            Dim [next] As New AppearancePreviewSession(data, _vfs, _transform, _enemy)
            ' State carries over only when the new session has the same clip name, compared
            ' ordinally. Loop choice carries over only when both clips have the same ClipLoops
            ' value.
            If preservePlayback AndAlso previous IsNot Nothing AndAlso
               [next].Clips.Contains(previous.SelectedClip, StringComparer.Ordinal) Then
                [next].SelectClip(previous.SelectedClip)
                [next].Seek(previous.Time)
                If [next].ClipLoops = previous.ClipLoops Then [next].Looping = previous.Looping
            End If
            ' The first load autoplays; later loads keep playing only if the previous session was
            ' playing.
            If previous Is Nothing OrElse previous.IsPlaying Then [next].Play()
            ' The GPU error is about project I/O/renderer state, not about this appearance. Keep the replacement
            ' prepared, but never wake its clock while the viewport cannot display the resulting pose.
            If _rendererError IsNot Nothing Then [next].Pause()
            _session = [next]
            ' Cleared before rendering so only errors from this load count.
            _sourceError = Nothing
            ' Clearing project content also drops the floor, so _gridReady is reset to have
            ' RenderPose resend it.
            If _view.IsReady Then _view.ResetProjectContent()
            _gridReady = False
            _clock.Restart()
            SynchronizeTransport()
            ' Reframes on the new bounds even when playback state was preserved.
            FramePreview()
            RenderPose()
            If _sourceError IsNot Nothing Then Throw New InvalidOperationException(_sourceError)
            Return True
        Catch ex As Exception
            ' Reload validates generation, VFS access, renderer upload and posing before exposing a new session. A failure
            ' therefore retains the old preview source while still preventing a malformed domain from being presented.
            _session = previous
            ShowError(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Shows a reload/validation failure without disposing the previously valid appearance.</summary>
    Public Sub ShowError(message As String)
        ' Stored as the source error, which keeps the transport disabled in SynchronizeTransport
        ' until LoadAppearance succeeds.
        _sourceError = message
        _session?.Pause()
        SynchronizeTransport()
        UpdateStatus()
    End Sub

    ''' <summary>Pauses a side-effect-free transport failure and reports it without leaving playback advancing without a valid pose.</summary>
    Private Sub ShowTransportError(message As String)
        ' Unlike ShowError this leaves _sourceError unset, so controls stay enabled and the next
        ' UpdateStatus replaces the message.
        _session?.Pause()
        _play.Content = "Play"
        _status.Foreground = Brushes.Firebrick
        _status.Text = $"Preview paused: {message}"
    End Sub

    Private Sub ReadSpeed()
        ' Invariant culture means a value such as 0.5 is read the same way whatever the system
        ' locale.
        If _session IsNot Nothing Then _session.Speed = Single.Parse(_speed.Text, CultureInfo.InvariantCulture)
    End Sub

    Private Sub SetLoop()
        If Not _synchronizing AndAlso _session IsNot Nothing Then _session.Looping = _loop.IsChecked
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        ' Elapsed time is taken and the clock restarted before the guards, so time spent hidden,
        ' minimized, scrubbing or not ready is dropped rather than applied later as one jump.
        Dim elapsed = _clock.Elapsed.TotalSeconds
        _clock.Restart()
        If _disposed OrElse Not IsVisible OrElse Not _view.IsReady OrElse (Window.GetWindow(Me)?.WindowState = WindowState.Minimized) OrElse _
           _scrubbing OrElse _session Is Nothing Then Return
        Try
            ' Controls and pose refresh only when Advance returns True; the button caption is read
            ' back from IsPlaying after advancing.
            If _session.Advance(elapsed) Then
                _synchronizing = True
                Try
                    _timeline.Value = _session.Time
                    _play.Content = If(_session.IsPlaying, "Pause", "Play")
                    UpdateTime()
                Finally
                    _synchronizing = False
                End Try
                RenderPose()
            End If
        Catch ex As Exception
            ShowError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes all session state into the controls under _synchronizing so none of their change
    ''' handlers write back.
    ''' </summary>
    Private Sub SynchronizeTransport()
        _synchronizing = True
        Try
            _clips.ItemsSource = If(_session?.Clips, Array.Empty(Of String)())
            _clips.SelectedItem = _session?.SelectedClip
            ' Ready needs a session with clips or material motion and no source or renderer error;
            ' the clip list also needs at least one clip.
            Dim ready = _session IsNot Nothing AndAlso (_session.Clips.Length > 0 OrElse _session.HasMaterialMotion) AndAlso _sourceError Is Nothing AndAlso _rendererError Is Nothing
            _clips.IsEnabled = ready AndAlso _session.Clips.Length > 0
            _play.IsEnabled = ready
            _stop.IsEnabled = ready
            _loop.IsEnabled = ready
            _speed.IsEnabled = ready
            _timeline.IsEnabled = ready
            _play.Content = If(_session IsNot Nothing AndAlso _session.IsPlaying, "Pause", "Play")
            _loop.IsChecked = If(_session?.Looping, False)
            ' The "0.##" format shows 1 as "1", 1.5 as "1.5" and 0.25 as "0.25".
            _speed.Text = If(_session?.Speed, 1.0F).ToString("0.##", CultureInfo.InvariantCulture)
            ' Kept above zero so the slider has a usable range when there is no session or the
            ' duration is 0.
            _timeline.Maximum = Math.Max(0.0001, If(_session?.Duration, 0.0F))
            _timeline.Value = If(_session?.Time, 0.0F)
            UpdateTime()
        Finally
            _synchronizing = False
        End Try
    End Sub

    Private Sub UpdateTime()
        ' Two decimals, for example "1.25 / 3.00 seconds".
        _time.Text = If(_session Is Nothing, "", $"{_session.Time:0.00} / {_session.Duration:0.00} seconds")
    End Sub

    Public Sub FramePreview()
        If _session Is Nothing Then Return
        ' Bounds supplies the centre (Item1) and radius (Item2) used to aim and scale the orbit;
        ' framing also resets the angles.
        Dim bounds = _session.Bounds()
        _target = bounds.Item1
        _radius = bounds.Item2
        _yaw = -25.0F
        _pitch = -12.0F
        ' Height is at least 1 to avoid dividing by zero before layout, and aspect is at least
        ' 0.4.
        Dim aspect = CSng(Math.Max(0.4, _view.ActualWidth / Math.Max(1.0, _view.ActualHeight)))
        ' π/8 is 22.5 degrees, half of the 45 degree field of view; a narrow view shrinks it, so
        ' aspect 0.5 gives atan(0.414 × 0.5), about 11.7 degrees, while wider views keep 22.5.
        Dim vertical = Math.Min(MathF.PI / 8.0F, Single.Atan(Single.Tan(MathF.PI / 8.0F) * aspect))
        ' The radius over the sine of the half angle fits the bounding sphere, with a 30% margin:
        ' radius 1 at 22.5 degrees gives 1 / 0.383 × 1.3, about 3.4.
        _distance = _radius / Single.Sin(vertical) * 1.3F
        UpdateCamera()
    End Sub

    Private Sub UpdateCamera()
        ' The camera sits on a sphere around the target, with X and Z shifted by half the map to
        ' centre over the floor. With target 0, yaw -25, pitch -12 and distance 4, it lands near
        ' (3.65, -1.55) at height 0.83.
        Dim yaw = _yaw * MathF.PI / 180.0F
        Dim pitch = _pitch * MathF.PI / 180.0F
        _map.Camera = New GridCamera(_target.X + _map.Width * 0.5F - Single.Sin(yaw) * Single.Cos(pitch) * _distance,
                                     _target.Z + _map.Height * 0.5F - Single.Cos(yaw) * Single.Cos(pitch) * _distance,
                                     _target.Y - Single.Sin(pitch) * _distance, _yaw, _pitch) With {.FieldOfView = 45.0F}
        _view.UpdateGridCamera(_map.Camera)
    End Sub

    Private Sub RenderPose()
        ' Does nothing until the viewport is ready; Loaded calls it again for that reason.
        If _disposed OrElse _session Is Nothing OrElse Not _view.IsReady Then Return
        Try
            ' The floor goes to the viewport once per content reset.
            If Not _gridReady Then
                _view.SetGridPreview(_map, Nothing)
                _gridReady = True
            End If
            ' Actors are captured fresh each time, so the pose follows the session's current time.
            _view.SetActors(_session.CaptureActors(), _map.Width, _map.Height)
            UpdateStatus()
        Catch ex As Exception
            ShowError(ex.Message)
        End Try
    End Sub

    Private Sub UpdateStatus()
        ' The renderer error takes priority over the source error.
        Dim problem = If(_rendererError, _sourceError)
        _status.Foreground = If(problem Is Nothing, Brushes.DimGray, Brushes.Firebrick)
        _status.Text = If(problem Is Nothing,
                          If(_session IsNot Nothing AndAlso (_session.Clips.Length <> 0 OrElse _session.HasMaterialMotion),
                             "Preview playback does not change the saved default, speed, loop or gameplay state.",
                             "Static appearance. Enable animation to preview clips."),
                          $"Preview paused: {problem}")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Repeat calls do nothing; _disposed also makes LoadAppearance return False, RenderPose
        ' return early and Loaded leave the timer stopped.
        If _disposed Then Return
        _disposed = True
        _timer.Stop()
        RemoveHandler _timer.Tick, AddressOf OnTick
        ' The session is only paused here.
        _session?.Pause()
        _view.Dispose()
    End Sub
End Class

End Namespace
