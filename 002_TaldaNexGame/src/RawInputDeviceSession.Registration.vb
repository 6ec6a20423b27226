Imports System.ComponentModel
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class RawInputDeviceSession

    Public ReadOnly Property IsActive As Boolean
        Get
            Return _target <> IntPtr.Zero
        End Get
    End Property

    ''' <summary>
    ''' Registers the mouse and keyboard to the window, keeping the registrations they replace so
    ''' Stop can hand them back. Returns False with LastError set when Windows refuses.
    ''' </summary>
    Public Function Start(target As IntPtr) As Boolean
        If IsActive Then Return True
        Try
            If _buffer = IntPtr.Zero Then _buffer = Marshal.AllocHGlobal(_bytes.Length)
            Dim current = Registrations()
            _previousMouse = Find(current, 2) : _previousKeyboard = Find(current, 6)
            ' &H2000 is RIDEV_DEVNOTIFY, so a removed device arrives as WM_INPUT_DEVICE_CHANGE.
            Dim devices = {New DeviceRegistration With {.Page = 1, .Usage = 2, .Flags = &H2000, .Target = target},
                           New DeviceRegistration With {.Page = 1, .Usage = 6, .Flags = &H2000, .Target = target}}
            If Not RegisterRawInputDevices(devices, 2, CUInt(Marshal.SizeOf(Of DeviceRegistration)())) Then Throw New Win32Exception(Marshal.GetLastWin32Error())
            _target = target
            LastError = Nothing
            Return True
        Catch ex As Exception
            _previousMouse = Nothing : _previousKeyboard = Nothing
            LastError = ex.Message
            Return False
        End Try
    End Function

    Private Sub Restore(current As DeviceRegistration(), usage As UShort, previous As DeviceRegistration?)
        ' A registration another consumer took since Start is theirs and stays as it is.
        Dim mine = Find(current, usage)
        If mine Is Nothing OrElse mine.Value.Target <> _target Then Return
        ' The previous owner gets the device back while its window exists; otherwise the
        ' registration is removed (&H1 is RIDEV_REMOVE, which takes no target).
        Dim registration = If(previous.HasValue AndAlso (previous.Value.Target = IntPtr.Zero OrElse IsWindow(previous.Value.Target)),
                              previous.Value, New DeviceRegistration With {.Page = 1, .Usage = usage, .Flags = 1})
        If Not RegisterRawInputDevices({registration}, 1, CUInt(Marshal.SizeOf(Of DeviceRegistration)())) Then Throw New Win32Exception(Marshal.GetLastWin32Error())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        If _buffer <> IntPtr.Zero Then Marshal.FreeHGlobal(_buffer) : _buffer = IntPtr.Zero
    End Sub
End Class
