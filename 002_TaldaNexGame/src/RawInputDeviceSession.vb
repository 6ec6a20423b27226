' Reads Windows raw input for the mouse and keyboard on behalf of the engine's IRawInputSource,
' and watches whether its device registration still holds. TryRead copies one message's data
' through an unmanaged buffer into a fixed 256-byte array and hands it to RawInputPacket for
' decoding. VerifyOwnership re-queries the process's registrations and calls Stop when another
' target has taken either device. Stop restores the registrations saved in _previousMouse and
' _previousKeyboard and clears _target, after which a further Stop returns at once. Failures are
' reported through LastError rather than thrown.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports TaldaNex.Engine.Core.Input

Partial Friend NotInheritable Class RawInputDeviceSession
    Implements IDisposable, IRawInputSource

    ''' <summary>
    ''' Mirrors the Win32 RAWINPUTDEVICE layout field by field (usage page, usage, flags, target
    ''' window), so arrays of it can be marshalled directly to user32.
    ''' </summary>
    Private Structure DeviceRegistration
        Public Page, Usage As UShort
        Public Flags As UInteger
        Public Target As IntPtr
    End Structure

    ''' <summary>
    ''' Managed copy of one raw input message; its length is also the largest message TryRead
    ''' accepts.
    ''' </summary>
    Private ReadOnly _bytes(255) As Byte
    Private _buffer, _target As IntPtr
    ''' <summary>
    ''' Registrations that were in effect before this session took the devices; Stop hands them to
    ''' Restore and then clears them.
    ''' </summary>
    Private _previousMouse, _previousKeyboard As DeviceRegistration?
    Private _error As String

    Public Property LastError As String Implements IRawInputSource.LastError
        Get
            Return _error
        End Get
        Private Set(value As String)
            _error = value
        End Set
    End Property

    Public Sub VerifyOwnership() Implements IRawInputSource.VerifyOwnership
        If Not IsActive Then Return
        Try
            Dim current = Registrations()
            Dim mouse = Find(current, 2)
            Dim keyboard = Find(current, 6)
            ' Ownership holds only when both the mouse (usage 2) and keyboard (usage 6) entries
            ' exist and point at this session's window; losing either one ends the session.
            If mouse IsNot Nothing AndAlso keyboard IsNot Nothing AndAlso mouse.Value.Target = _target AndAlso keyboard.Value.Target = _target Then Return
            [Stop]()
            LastError = "Another input consumer took the raw device registration; using window input until Resume."
        Catch ex As Exception
            [Stop]()
            LastError = ex.Message
        End Try
    End Sub

    Public Function TryRead(handle As IntPtr, ByRef packet As RawInputPacket) As Boolean Implements IRawInputSource.TryRead
        packet = Nothing
        If Not IsActive OrElse _buffer = IntPtr.Zero Then Return False
        Dim size As UInteger = CUInt(_bytes.Length)
        ' The header size argument follows the pointer width: 24 bytes in a 64-bit process and 16
        ' in a 32-bit one. size starts at the managed array's length, the most TryRead can copy.
        Dim written = GetRawInputData(handle, &H10000003UI, _buffer, size, CUInt(If(IntPtr.Size = 8, 24, 16)))
        ' UInteger.MaxValue is the failure result; a zero count or one larger than _bytes is also
        ' refused, so Marshal.Copy stays inside the array.
        If written = UInteger.MaxValue OrElse written > _bytes.Length OrElse written = 0 Then Return False
        Marshal.Copy(_buffer, _bytes, 0, CInt(written))
        Return RawInputPacket.TryDecode(_bytes, CInt(written), packet)
    End Function

    Public Function IsKeyDown(key As Integer) As Boolean Implements IRawInputSource.IsKeyDown
        ' The high bit of the result is set while the key is physically down at the moment of the
        ' call, independent of the message queue.
        Return (GetAsyncKeyState(key) And &H8000) <> 0
    End Function

    Public Sub [Stop]() Implements IRawInputSource.[Stop]
        ' A zero target means nothing is registered, so a second call returns at once.
        If _target = IntPtr.Zero Then Return
        Try
            Dim current = Registrations()
            Restore(current, 2, _previousMouse)
            Restore(current, 6, _previousKeyboard)
        Catch ex As Exception
            LastError = ex.Message
        Finally
            ' Runs even when querying or restoring fails, so the session always ends with no
            ' target and no saved registrations.
            _target = IntPtr.Zero : _previousMouse = Nothing : _previousKeyboard = Nothing
        End Try
    End Sub

    Private Shared Function Find(values As DeviceRegistration(), usage As UShort) As DeviceRegistration?
        ' Matches usage page 1 only and returns the first entry with the requested usage.
        For Each item In values : If item.Page = 1 AndAlso item.Usage = usage Then Return item
        Next
        Return Nothing
    End Function

    Private Shared Function Registrations() As DeviceRegistration()
        Dim count As UInteger = Nothing
        Dim size = CUInt(Marshal.SizeOf(Of DeviceRegistration)())
        ' The first call passes no array in order to learn the count; a failure, or more than 256
        ' entries, raises the last Win32 error.
        If GetRegisteredRawInputDevices(Nothing, count, size) = UInteger.MaxValue OrElse count > 256 Then Throw New Win32Exception(Marshal.GetLastWin32Error())
        If count = 0 Then Return Array.Empty(Of DeviceRegistration)()
        Dim values(CInt(count) - 1) As DeviceRegistration
        ' The second call fills the array sized from the first, and SizeParamIndex lets the
        ' marshaller copy back count entries.
        If GetRegisteredRawInputDevices(values, count, size) = UInteger.MaxValue Then Throw New Win32Exception(Marshal.GetLastWin32Error())
        Return values
    End Function

    <DllImport("user32.dll")> Private Shared Function GetAsyncKeyState(key As Integer) As Short
    End Function

    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function RegisterRawInputDevices(devices() As DeviceRegistration, count As UInteger, size As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function GetRegisteredRawInputDevices(<Out, MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)> devices() As DeviceRegistration, ByRef count As UInteger, size As UInteger) As UInteger
    End Function

    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function GetRawInputData(handle As IntPtr, command As UInteger, data As IntPtr, ByRef size As UInteger, header As UInteger) As UInteger
    End Function

    <DllImport("user32.dll")> Private Shared Function IsWindow(handle As IntPtr) As Boolean
    End Function
End Class
