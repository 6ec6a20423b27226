' Floats a borderless window over a target element of an owner window and shows whatever content
' Present hands it. Present records whether content is wanted and whether it takes input, rewrites
' the Win32 extended style only when that choice flips, and realigns at once. Align runs again on
' every owner move, resize or state change and on each target layout pass, so the window follows
' the element and hides while it cannot be seen. When the overlay takes input, activation is
' queued on the dispatcher so keys such as Escape reach it. Closing detaches every handler added
' to the owner and target.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media

''' <summary>
''' Owner-aligned, borderless, transparent WINDOW for viewport menus.
'''
''' It is owned by the game window (no taskbar entry, not activated when shown) and is kept
''' click-through for the pointer (WS_EX_TRANSPARENT | WS_EX_NOACTIVATE) unless the menu needs input.
''' Its bounds mirror the viewport element's on-screen rect.
''' </summary>
Public NotInheritable Class GameUiOverlay
    Inherits Window

    Private ReadOnly _target As FrameworkElement
    Private _interactive As Boolean
    ''' <summary>
    ''' True while Present last received non-null content; Align hides the window whenever this is
    ''' False.
    ''' </summary>
    Private _wanted As Boolean

    Public Sub New(ownerWindow As Window, target As FrameworkElement, escape As Action)
        Owner = ownerWindow
        _target = target
        WindowStyle = WindowStyle.None
        ResizeMode = ResizeMode.NoResize
        AllowsTransparency = True
        Background = Brushes.Transparent
        ShowInTaskbar = False
        ShowActivated = False
        ' Starts off-screen at 1x1; Align overwrites position and size before it first calls Show.
        Left = -10000
        Top = -10000
        Width = 1
        Height = 1
        ' The extended style needs a window handle, which exists only from SourceInitialized, so
        ' the style chosen by an earlier Present is applied here.
        AddHandler SourceInitialized, Sub() ApplyInputStyle()
        AddHandler ownerWindow.LocationChanged, AddressOf Align
        AddHandler ownerWindow.SizeChanged, AddressOf Align
        AddHandler ownerWindow.StateChanged, AddressOf Align
        AddHandler ownerWindow.Activated, AddressOf OnOwnerActivated
        AddHandler target.LayoutUpdated, AddressOf Align
        ' Escape is consumed on the preview pass, so no child control sees it, and auto-repeats
        ' call the callback no more than once per press.
        AddHandler PreviewKeyDown,
            Sub(sender, args)
                If args.Key = Input.Key.Escape Then
                    If args.IsRepeat = False Then escape()
                    args.Handled = True
                End If
            End Sub
        ' Unhooking stops the owner and target from still calling Align or OnOwnerActivated on a
        ' closed window.
        AddHandler Closed, Sub()
                               RemoveHandler ownerWindow.LocationChanged, AddressOf Align
                               RemoveHandler ownerWindow.SizeChanged, AddressOf Align
                               RemoveHandler ownerWindow.StateChanged, AddressOf Align
                               RemoveHandler ownerWindow.Activated, AddressOf OnOwnerActivated
                               RemoveHandler target.LayoutUpdated, AddressOf Align
                           End Sub
    End Sub

    Public Sub Present(contentView As UIElement, interactive As Boolean)
        ' Captured before the overwrite so styles are rewritten and activation is queued only when
        ' interactivity actually changes.
        Dim inputStateChanged = _interactive <> interactive
        _interactive = interactive
        _wanted = contentView IsNot Nothing
        If Content IsNot contentView Then Content = contentView

        ' A click-through overlay is Transparent (the pointer passes through); an interactive overlay
        ' becomes a very-nearly-transparent black fill (Color.FromArgb(1,0,0,0)) that the OS hit-testing
        ' sees but renders (near-)invisible.
        Background = If(interactive, New SolidColorBrush(Color.FromArgb(1, 0, 0, 0)), Brushes.Transparent)
        If inputStateChanged Then ApplyInputStyle()
        Align(Me, EventArgs.Empty)
        ' Activation is queued only on the switch to interactive, not on each Present.
        If inputStateChanged AndAlso interactive Then QueueMenuActivation()
    End Sub

    Private Sub OnOwnerActivated(sender As Object, e As EventArgs)
        QueueMenuActivation()
    End Sub

    Private Sub QueueMenuActivation()
        ' Runs after current dispatcher work, so the conditions are rechecked then and focus is
        ' taken only while the owner is active and enabled.
        Dispatcher.BeginInvoke(Sub()
                                   If _interactive AndAlso IsVisible AndAlso Owner.IsActive AndAlso Owner.IsEnabled Then Activate()
                               End Sub)
    End Sub

    ''' <summary>Align to the live (device-independent) screen rect of the Viewport layout container, re-polled every LayoutUpdated so layout changes track automatically. Hidden when the viewport isn't currently rendered.</summary>
    Private Sub Align(sender As Object, e As EventArgs)
        If Not _wanted OrElse Not _target.IsVisible OrElse Not Owner.IsVisible OrElse Owner.WindowState = WindowState.Minimized OrElse _target.ActualWidth < 1 OrElse _target.ActualHeight < 1 Then
            If IsVisible Then Hide()
        Else
            Dim src = PresentationSource.FromVisual(_target)
            If src?.CompositionTarget IsNot Nothing Then
                ' PointToScreen returns device pixels, but Left and Top are device-independent; at
                ' 150% scaling a device point of (300,150) becomes (200,100).
                Dim pos = src.CompositionTarget.TransformFromDevice.Transform(_target.PointToScreen(New Point(0, 0)))
                ' Each write is skipped when unchanged, so a layout pass that moves nothing leaves
                ' the window untouched.
                If Left <> pos.X Then Left = pos.X
                If Top <> pos.Y Then Top = pos.Y
                If Width <> _target.ActualWidth Then Width = _target.ActualWidth
                If Height <> _target.ActualHeight Then Height = _target.ActualHeight
                If IsVisible = False Then Show()
            End If
        End If
    End Sub

    Private Sub ApplyInputStyle()
        Dim handle = (New WindowInteropHelper(Me)).Handle
        ' Before SourceInitialized there is no handle yet; the handler added in the constructor
        ' calls this again.
        If handle = IntPtr.Zero Then Return

        Const gwlExStyle = -20
        Const wsExTransparent = &H20
        Const wsExNoActivate = &H8000000
        Dim exStyle = GetWindowLong(handle, gwlExStyle)
        ' Clearing both bits lets the window receive the pointer and be activated; setting them
        ' makes clicks fall through to the owner and keeps the window from taking activation.
        If _interactive Then
            exStyle = exStyle And Not (wsExTransparent Or wsExNoActivate)
        Else
            exStyle = exStyle Or wsExTransparent Or wsExNoActivate
        End If
        SetWindowLong(handle, gwlExStyle, exStyle)
    End Sub

    <DllImport("user32.dll", EntryPoint:="GetWindowLongW")>
    Private Shared Function GetWindowLong(hwnd As IntPtr, index As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLongW")>
    Private Shared Function SetWindowLong(hwnd As IntPtr, index As Integer, value As Integer) As Integer
    End Function

End Class
