Namespace Core.Packaging

    ''' <summary>
    ''' A read-only, seekable view of one uncompressed entry of a .crpak file. It opens its own
    ''' handle on the package, so readers of different entries never share a position.
    ''' </summary>
    Public NotInheritable Class PackageEntryStream
        Inherits IO.Stream

        ''' <summary>
        ''' The stream's own handle is opened with FileShare.Read, so other streams can open the
        ''' same package.
        ''' </summary>
        Private ReadOnly _file As IO.FileStream
        ''' <summary>
        ''' The entry's start within the package; _position is counted from here.
        ''' </summary>
        Private ReadOnly _offset As Long
        Private ReadOnly _length As Long
        ''' <summary>
        ''' The position within the entry, which may lie past _length.
        ''' </summary>
        Private _position As Long

        Public Sub New(path As String, offset As Long, length As Long)
            _file = New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            _offset = offset : _length = length
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean = True
        Public Overrides ReadOnly Property CanSeek As Boolean = True
        Public Overrides ReadOnly Property CanWrite As Boolean = False
        Public Overrides ReadOnly Property Length As Long
            Get
                Return _length
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return _position
            End Get
            Set(value As Long)
                ' Only negative positions are rejected. A position past the end is kept, and Read
                ' then returns 0.
                If value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(value))
                _position = value
            End Set
        End Property

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            ' The count is clamped to the bytes left in the entry, and Max stops a past-end
            ' position from going negative. With length 100, position 90 and count 32, 10 bytes
            ' are read.
            Dim available = CInt(Math.Max(0L, Math.Min(count, _length - _position)))
            If available = 0 Then Return 0
            ' The Position setter never moves _file, so each read seeks to the absolute spot
            ' first.
            _file.Seek(_offset + _position, IO.SeekOrigin.Begin)
            Dim copied = _file.Read(buffer, offset, available)
            ' The position advances only by the bytes actually copied, which may be fewer than
            ' available.
            _position += copied
            Return copied
        End Function

        Public Overrides Function Seek(offset As Long, origin As IO.SeekOrigin) As Long
            Select Case origin
                ' Each case goes through the Position setter, so a negative result throws.
                Case IO.SeekOrigin.Begin : Position = offset
                Case IO.SeekOrigin.Current : Position = _position + offset
                ' End is measured from the entry's length: an offset of -4 on a length of 100
                ' gives 96.
                Case Else : Position = _length + offset
            End Select
            Return _position
        End Function

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The stream owns its file handle and closes it here.
            If disposing Then _file.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
