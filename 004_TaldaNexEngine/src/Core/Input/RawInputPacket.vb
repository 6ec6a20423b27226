' Parses raw-input byte records into a small value struct and turns mouse records into per-device
' pixel deltas. TryDecode checks each length against the buffer and the record's own header before
' any fixed-offset read, picks a 16- or 24-byte header by pointer size, and returns False rather
' than throwing on malformed data. RawMouseMotion takes the decoded mouse packets: relative motion
' passes straight through, while absolute coordinates are scaled to screen or virtual-desktop
' pixels and differenced against the device's last stored position.
Namespace Core.Input
''' <summary>One bounded Win32 raw-input record copied before the message returns.</summary>
Public Structure RawInputPacket
    Public Property Kind As RawInputKind
    Public Property Device As IntPtr
    Public Property Key As Integer
    Public Property KeyDown As Boolean
    Public Property MouseFlags As UShort
    Public Property ButtonFlags As UShort
    Public Property X As Integer
    Public Property Y As Integer

    ''' <summary>Decodes one untrusted RAWINPUTHEADER+data record without allocations.</summary>
    Public Shared Function TryDecode(bytes As Byte(), length As Integer, ByRef packet As RawInputPacket,
                                     Optional pointerBytes As Integer = 0) As Boolean
        packet = Nothing
        ' Zero means the running process's pointer size; a caller can pass 4 or 8 to decode
        ' records written in the other layout.
        If pointerBytes = 0 Then
            pointerBytes = IntPtr.Size
        End If
        If bytes Is Nothing OrElse (pointerBytes <> 4 AndAlso pointerBytes <> 8) Then
            Return False
        End If
        ' The kind sits at offset 0, the record length at 4 and the device handle at 8, and the
        ' payload starts right after the 16- or 24-byte header.
        Dim headerLength = If(pointerBytes = 8, 24, 16)
        If length < headerLength OrElse length > bytes.Length Then
            Return False
        End If
        Dim recordLength As Long = BitConverter.ToUInt32(bytes, 4)
        Dim kind = BitConverter.ToUInt32(bytes, 0)
        ' The record must fit inside the caller's length, which already fits in the array, and
        ' must cover the header, so every payload read below stays inside the buffer.
        If recordLength > length OrElse recordLength < headerLength Then
            Return False
        End If
        packet.Device = If(pointerBytes = 8,
            New IntPtr(BitConverter.ToInt64(bytes, 8)),
            New IntPtr(BitConverter.ToInt32(bytes, 8)))
        ' A kind 0 payload needs 24 bytes past the header, with mouse flags at +0, button flags at
        ' +4, X at +12 and Y at +16.
        If kind = 0 Then
            If recordLength < headerLength + 24 Then
                Return False
            End If
            packet.Kind = RawInputKind.Mouse
            packet.MouseFlags = BitConverter.ToUInt16(bytes, headerLength)
            packet.ButtonFlags = BitConverter.ToUInt16(bytes, headerLength + 4)
            packet.X = BitConverter.ToInt32(bytes, headerLength + 12)
            packet.Y = BitConverter.ToInt32(bytes, headerLength + 16)
            Return True
        ElseIf kind = 1 Then
            If recordLength < headerLength + 16 Then
                Return False
            End If
            ' A keyboard payload needs 16 bytes, and the key is the 16-bit value at +6; only keys
            ' 1–254 with a make value other than 255 are accepted.
            Dim make = BitConverter.ToUInt16(bytes, headerLength)
            Dim flags = BitConverter.ToUInt16(bytes, headerLength + 2)
            packet.Key = BitConverter.ToUInt16(bytes, headerLength + 6)
            If make = 255 OrElse packet.Key = 255 OrElse packet.Key = 0 OrElse packet.Key > 254 Then
                Return False
            End If
            packet.Kind = RawInputKind.Keyboard
            ' A set bit 0 in the flags means key up, and a clear bit means key down.
            packet.KeyDown = (flags And &H1US) = 0
            Return True
        End If
        Return False
    End Function
End Structure

''' <summary>Converts Win32 mouse records to screen pixels; rotation belongs to behaviour.</summary>
Public NotInheritable Class RawMouseMotion
    Private ReadOnly _positions As New Dictionary(Of IntPtr, Numerics.Vector2)

    Public Function Delta(packet As RawInputPacket, screenWidth As Integer, screenHeight As Integer,
                          virtualWidth As Integer, virtualHeight As Integer) As Numerics.Vector2
        If packet.Kind <> RawInputKind.Mouse Then
            Return Numerics.Vector2.Zero
        End If
        ' Bit 0x4 drops the stored position, so the next absolute sample starts a new baseline.
        If (packet.MouseFlags And &H4US) <> 0 Then
            _positions.Remove(packet.Device)
        End If
        ' With bit 0x1 clear, X and Y are already deltas and are returned as they are; dropping
        ' the stored position keeps a later absolute sample from being diffed against old data.
        If (packet.MouseFlags And &H1US) = 0 Then
            _positions.Remove(packet.Device)
            Return New Numerics.Vector2(packet.X, packet.Y)
        End If

        ' Bit 0x2 switches scaling from the screen size to the virtual-desktop size.
        Dim width = If((packet.MouseFlags And &H2US) <> 0, virtualWidth, screenWidth)
        Dim height = If((packet.MouseFlags And &H2US) <> 0, virtualHeight, screenHeight)
        If width <= 0 OrElse height <= 0 OrElse packet.X < 0 OrElse packet.X > 65535 OrElse
           packet.Y < 0 OrElse packet.Y > 65535 Then
            Return Numerics.Vector2.Zero
        End If
        ' Coordinates 0–65535 map linearly onto 0 to size−1; for example, with width 1920, X 65535
        ' gives 1919 and X 32768 gives about 959.5.
        Dim current = New Numerics.Vector2(CSng((CDbl(packet.X) / 65535) * (width - 1)),
                                           CSng((CDbl(packet.Y) / 65535) * (height - 1)))
        Dim previous As Numerics.Vector2
        Dim hadPrevious = _positions.TryGetValue(packet.Device, previous)
        ' At most 16 devices are tracked, and a new device beyond that clears all stored
        ' positions, so each device's next sample returns zero.
        If Not hadPrevious AndAlso _positions.Count >= 16 Then
            _positions.Clear()
        End If
        _positions(packet.Device) = current
        ' A device's first absolute sample returns zero because there is nothing to diff against
        ' yet.
        Return If(hadPrevious, current - previous, Numerics.Vector2.Zero)
    End Function

    Public Sub Reset()
        _positions.Clear()
    End Sub
End Class
End Namespace
