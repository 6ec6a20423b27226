Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports TaldaNex.Editor.SceneTree
Imports TaldaNex.Engine.World
Imports TaldaNex.Engine.Rendering
Imports TaldaNex.Engine.Rendering.DX12
Imports TaldaNex.Engine.Rendering.DX12.GizmoPass
Imports TaldaNex.Editor.Logging

Namespace Rendering
''' <summary>
''' Hosts the DirectX 12 render surface and a separate borderless overlay window that tracks this
''' control's screen position.
''' </summary>
Public Class ViewportHost
    Inherits UserControl

    Private _host As Dx12HwndHost
    Private _timer As DispatcherTimer
    Private _overlayVisible As Boolean = False
    Private _overlay As OverlayWindow

    Public Sub New()
        InitializeComponent()
        AddHandler Loaded, AddressOf OnLoaded
        AddHandler Unloaded, AddressOf OnUnloaded
    End Sub

    Private Sub OnLoaded(sender As Object, e As Windows.RoutedEventArgs)
        ' Store reference to this instance globally
        _globalInstance = Me

        ' The host is created once and kept across Unloaded, so tab switches reuse the same render
        ' surface.
        If _host Is Nothing Then
            _host = New Dx12HwndHost(False, Nothing)
            _host.HorizontalAlignment = Windows.HorizontalAlignment.Stretch
            _host.VerticalAlignment = Windows.VerticalAlignment.Stretch
            ' Clear drops the header bar and placeholder grid from the XAML, so from here the grid
            ' holds only the render host.
            RootGrid.Children.Clear()
            RootGrid.Children.Add(_host)
        End If

        ' Overlay window (borderless) - fix ownership to avoid cross-process owner error
        If _overlay Is Nothing Then
            _overlay = New OverlayWindow() With {
                .IsHitTestVisible = False,
                .ShowInTaskbar = False,
                .Topmost = True
            }
            ' An owner can only be a window that has already been shown, so it is set only once
            ' the main window is loaded. Without an owner the overlay still works as a free
            ' topmost window.
            Try
                If Windows.Application.Current.MainWindow IsNot Nothing AndAlso Windows.Application.Current.MainWindow.IsLoaded Then
                    _overlay.Owner = Windows.Application.Current.MainWindow
                End If
            Catch
                ' Ignore owner assignment errors; window will still act as overlay
            End Try
            ' The overlay is shown once so its window exists. From then on, toggling only flips
            ' Visibility. It starts hidden to match _overlayVisible.
            _overlay.Show()
            _overlay.Visibility = Windows.Visibility.Hidden
            UpdateOverlayBounds()
        End If
        If _timer Is Nothing Then
            ' Background priority runs ticks after input and layout work. At 250 ms there are four
            ' ticks per second.
            _timer = New DispatcherTimer(DispatcherPriority.Background) With {.Interval = TimeSpan.FromMilliseconds(250)}
            AddHandler _timer.Tick, AddressOf OnUiTick
            _timer.Start()
        End If
        ' These handlers are removed in OnUnloaded, so each Loaded/Unloaded pair leaves exactly
        ' one subscription. The timer is not removed there and keeps ticking.
        AddHandler EditorEvents.OverlayToggleRequested, AddressOf OnOverlayToggle
        ' Track movement to keep overlay aligned
        AddHandler LayoutUpdated, AddressOf OnLayoutUpdated
        AddHandler SizeChanged, AddressOf OnSizeChanged
        If _overlay IsNot Nothing Then
            _overlay.Visibility = If(_overlayVisible, Windows.Visibility.Visible, Windows.Visibility.Hidden)
            UpdateOverlayBounds()
        End If
    End Sub

    Private Sub OnUnloaded(sender As Object, e As Windows.RoutedEventArgs)
        ' Don't cleanup resources here as viewport persists across tab switches
        ' Resources are recreated when switching back to 3D tab via OnLoaded
        EditorLog.Append("ViewportHost unloaded (keeping resources alive for tab switching)")
        RemoveHandler EditorEvents.OverlayToggleRequested, AddressOf OnOverlayToggle
        RemoveHandler LayoutUpdated, AddressOf OnLayoutUpdated
        RemoveHandler SizeChanged, AddressOf OnSizeChanged
        If _overlay IsNot Nothing Then
            _overlay.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub OnOverlayToggle()
        ' The flag flips even when no overlay exists yet, so the next OnUiTick still sees the
        ' requested state.
        _overlayVisible = Not _overlayVisible
        If _overlay IsNot Nothing Then
            _overlay.Visibility = If(_overlayVisible, Windows.Visibility.Visible, Windows.Visibility.Hidden)
        End If
    End Sub

    Private Sub OnLayoutUpdated(sender As Object, e As EventArgs)
        UpdateOverlayBounds()
    End Sub

    Private Sub OnSizeChanged(sender As Object, e As SizeChangedEventArgs)
        UpdateOverlayBounds()
    End Sub

    Private Sub UpdateOverlayBounds()
        If _overlay Is Nothing OrElse Not IsLoaded Then Exit Sub
        Dim source = PresentationSource.FromVisual(Me)
        If source Is Nothing OrElse source.CompositionTarget Is Nothing Then Exit Sub
        ' Compute top-left of this control's bounds on screen (device pixels)
        Dim topLeftOnScreenDevice = PointToScreen(New Windows.Point(0, 0))
        ' Convert device pixels to WPF device-independent units (DIPs)
        Dim m As Windows.Media.Matrix = source.CompositionTarget.TransformFromDevice
        ' PointToScreen gives device pixels. At 150% scaling, a device point of 300,150 becomes
        ' 200,100 in DIPs, the units Window.Left and Window.Top expect.
        Dim topLeftOnScreenDip As Windows.Point = m.Transform(topLeftOnScreenDevice)
        ' Position the overlay on the viewport's top-left
        _overlay.Left = topLeftOnScreenDip.X
        _overlay.Top = topLeftOnScreenDip.Y
        ' Width/Height are in DIPs; align overlay window to control size (also in DIPs)
        _overlay.Width = ActualWidth
        ' ActualHeight covers the whole control, including any header row.
        _overlay.Height = ActualHeight
    End Sub

    Private Sub OnUiTick(sender As Object, e As EventArgs)
        If _host Is Nothing OrElse _overlay Is Nothing Then Exit Sub
        ' Stats are read and stall checks run only while the overlay is visible.
        If Not _overlayVisible Then Exit Sub
        ' Build overlay text from stable data only
    Dim fpsStr As String = "~" : Dim drawsStr As String = "~" : Dim passesStr As String = "~" : Dim resStr As String = "~"
        Try
            Dim ftMs = _host.LastFrameTimeMs
            ' With a 16.7 ms frame, this gives 59.9. A frame time of zero or less leaves "~".
            If ftMs > 0 Then fpsStr = ((1000.0 / ftMs)).ToString("0.0")
            drawsStr = _host.LastFrameDrawCalls.ToString()
            passesStr = _host.LastFramePassCount.ToString()
            resStr = $"{_host.BackbufferWidth}x{_host.BackbufferHeight}"

            ' Deadlock detection: Check if FPS is stuck for too long
            ' Only update _lastFrameTime if FPS is actually changing (not just reading stale data)
            Dim currentFps As Double = If(ftMs > 0, 1000.0 / ftMs, 0.0)
            ' Frame rates closer than 0.1 count as unchanged. After 2 s of no change, each 250 ms
            ' tick adds one, so the warning is logged on the fourth such tick, about once a second
            ' while the stall lasts.
            If Math.Abs(currentFps - _lastFpsValue) < 0.1 Then
                ' FPS hasn't changed - check for timeout
                If (DateTime.UtcNow - _lastFrameTime).TotalSeconds > 2.0 Then
                    _deadlockCount += 1
                    If _deadlockCount > 3 Then
                        EditorLog.Append($"Viewport deadlock detected! FPS stuck at {currentFps:F1} for {(DateTime.UtcNow - _lastFrameTime).TotalSeconds:F1}s")
                        EditorLog.Append($"Viewport state: FPS={fpsStr}, Draws={drawsStr}, Passes={passesStr}, Res={resStr}")
                        ' Only the counter resets. _lastFrameTime stays put, so the logged
                        ' duration keeps growing.
                        _deadlockCount = 0 ' Reset counter but keep running
                    End If
                End If
            Else
                ' FPS is changing - render loop is alive
                _deadlockCount = 0
                _lastFpsValue = currentFps
                _lastFrameTime = DateTime.UtcNow
            End If
        Catch
            ' Ignore errors reading stats
        End Try
        ' If a read threw, the strings keep whatever was set before the failure. AdapterName is
        ' read outside the Try.
        _overlay.SetTexts($"FPS: {fpsStr}  |  Passes: {passesStr}  |  Res: {resStr}", $"Draws: {drawsStr}  |  GPU: {_host.AdapterName}")
    End Sub

    Private Function IsGridMapEditorActive() As Boolean
        Try
            Dim mainWin = TryCast(Windows.Application.Current.MainWindow, MainWindow)
            If mainWin Is Nothing Then Return False

            ' Find the DockingManager
            Dim dock = FindVisualChild(Of AvalonDock.DockingManager)(mainWin)
            If dock Is Nothing Then Return False

            ' Check ActiveContent
            If TypeOf dock.ActiveContent Is GridEditor.GridMapEditorHost Then
                Return True
            End If

            ' Fallback: walk layout tree for document panes and find selected document titled "Grid Map"
            If dock.Layout IsNot Nothing AndAlso dock.Layout.RootPanel IsNot Nothing Then
                Return CheckDocumentPanels(dock.Layout.RootPanel)
            End If

            Return False
        Catch
            Return False
        End Try
    End Function

    Private Function CheckDocumentPanels(panel As AvalonDock.Layout.ILayoutPanelElement) As Boolean
        If TypeOf panel Is AvalonDock.Layout.LayoutDocumentPane Then
            Dim dpane = CType(panel, AvalonDock.Layout.LayoutDocumentPane)
            For Each doc In dpane.Children.OfType(Of AvalonDock.Layout.LayoutDocument)()
                ' The document is matched by its exact title and must also be the selected one.
                If doc.Title = "Grid Map" AndAlso doc.IsSelected Then
                    Return True
                End If
            Next
        ElseIf TypeOf panel Is AvalonDock.Layout.LayoutPanel Then
            Dim p = CType(panel, AvalonDock.Layout.LayoutPanel)
            For Each child In p.Children
                If CheckDocumentPanels(child) Then Return True
            Next
        ElseIf TypeOf panel Is AvalonDock.Layout.LayoutDocumentPaneGroup Then
            Dim dpg = CType(panel, AvalonDock.Layout.LayoutDocumentPaneGroup)
            For Each pane In dpg.Children
                If CheckDocumentPanels(pane) Then Return True
            Next
        End If

        Return False
    End Function

    ' Helper function to find visual child of specific type
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing

        ' This is a depth-first search that returns the first match in child order.
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)

            If TypeOf child Is T Then
                Return CType(child, T)
            End If

            Dim result = FindVisualChild(Of T)(child)
            If result IsNot Nothing Then
                Return result
            End If
        Next

        Return Nothing
    End Function

    ' Public property to access the render host from outside (e.g., for probe display)
    Public ReadOnly Property RenderHost As Dx12HwndHost
        Get
            Return _host
        End Get
    End Property

    ' Static property to get the current active ViewportHost instance
    Private Shared _globalInstance As ViewportHost
    ''' <summary>
    ''' This holds the last instance whose Loaded fired. Each load overwrites it.
    ''' </summary>
    Public Shared ReadOnly Property GlobalInstance As ViewportHost
        Get
            Return _globalInstance
        End Get
    End Property

    ' Cleanup method to be called when the window is closing
    Public Shared Sub Cleanup()
        If _globalInstance IsNot Nothing Then
            Try
                ' Stop the timer
                If _globalInstance._timer IsNot Nothing Then
                    _globalInstance._timer.Stop()
                    RemoveHandler _globalInstance._timer.Tick, AddressOf _globalInstance.OnUiTick
                    _globalInstance._timer = Nothing
                End If

                ' Close the overlay window
                If _globalInstance._overlay IsNot Nothing Then
                    _globalInstance._overlay.Close()
                    _globalInstance._overlay = Nothing
                End If

                ' Release the host
                If _globalInstance._host IsNot Nothing Then
                    ' Clear the children from the RootGrid to prevent double disposal
                    _globalInstance.RootGrid.Children.Clear()
                    ' The host is only detached here. Dropping the reference also means a later
                    ' OnLoaded would build a new one.
                    _globalInstance._host = Nothing
                End If
            Catch
                ' Ignore errors during cleanup
            End Try
            _globalInstance = Nothing
        End If
    End Sub

    ' Deadlock detection variables
    Private _lastFrameTime As DateTime = DateTime.UtcNow
    Private _lastFpsValue As Double = 0.0
    Private _deadlockCount As Integer = 0
End Class
End Namespace
