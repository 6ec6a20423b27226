Imports System.Windows

Namespace Rendering
Partial Public Class Dx12HwndHost

    ''' <summary>
    ''' Nothing happens until the child window exists. Each size is clamped to at least 1, so a
    ''' collapsed control never asks for a zero-sized window or swap chain: a width of 0.4 rounds to
    ''' 0 and becomes 1.
    ''' </summary>
    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        If _hwnd = IntPtr.Zero Then Return
        ' The child window and the swap chain follow the control's size.
        Dim w = Math.Max(1, CInt(sizeInfo.NewSize.Width)), h = Math.Max(1, CInt(sizeInfo.NewSize.Height))
        SetWindowPos(_hwnd, IntPtr.Zero, 0, 0, w, h, SWP_NOMOVE Or SWP_NOZORDER)
        _device?.Resize(w, h)
        _bg?.SignalActivity()
    End Sub

    ''' <summary>
    ''' Every case returns zero. The handled flag alone decides whether default processing still
    ''' runs, and a mouse move outside a drag leaves it False.
    ''' </summary>
    Protected Overrides Function WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        Const WM_MOUSEMOVE = &H200, WM_LBUTTONDOWN = &H201, WM_LBUTTONUP = &H202, WM_RBUTTONUP = &H205, WM_MOUSEWHEEL = &H20A, WM_DROPFILES = &H233
        Select Case msg
            Case WM_DROPFILES
                HandleDrop(wParam) : handled = True
            Case WM_RBUTTONUP
                ' In standalone mode the release is left unhandled and passes on to default
                ' processing.
                If Not _standalone Then ShowContextMenu() : handled = True
            Case WM_LBUTTONDOWN
                ' A left-button drag turns the camera; the window keeps the mouse until release.
                SetFocus(hwnd) : NativeSetCapture(hwnd)
                ' The low word of lParam holds x and the high word holds y. They are kept as the
                ' reference point for the first move's delta.
                _rotating = True : _lastMouseX = SignedCoordinate(lParam.ToInt64()) : _lastMouseY = SignedCoordinate(lParam.ToInt64() >> 16)
                handled = True
            Case WM_MOUSEMOVE
                If _rotating Then
                    Dim x = SignedCoordinate(lParam.ToInt64()), y = SignedCoordinate(lParam.ToInt64() >> 16)
                    ' The delta comes from the last stored point: moving from x 100 to 112 gives
                    ' 12.
                    If _standalone Then RaiseEvent PreviewOrbit(x - _lastMouseX, y - _lastMouseY) Else LookPreviewCamera(x - _lastMouseX, y - _lastMouseY)
                    _lastMouseX = x : _lastMouseY = y : handled = True
                End If
            Case WM_LBUTTONUP
                ' Releasing ends the drag and frees the mouse capture taken on button-down.
                _rotating = False : ReleaseCapture() : handled = True
            Case WM_MOUSEWHEEL
                ' One wheel notch is 120 in the high word of wParam.
                Dim notches = SignedCoordinate(wParam.ToInt64() >> 16) / 120.0F
                ' A wheel delta of 240 gives 2 notches. In editor mode it moves the camera along
                ' the first axis only.
                If _standalone Then RaiseEvent PreviewZoom(notches) Else MovePreviewCamera(notches, 0, 0)
                handled = True
        End Select
        Return IntPtr.Zero
    End Function
End Class
End Namespace
