Imports System.IO
Imports NLayer
Imports NVorbis

Namespace Core.Audio
''' <summary> Decodes WAV (16-bit PCM), OGG Vorbis (NVorbis) or MP3 (NLayer) music block by block
''' into 16-bit PCM. The decoder owns the stream and closes it on Dispose. </summary>
Public NotInheritable Class MusicDecoder
    Implements IDisposable

    ''' <summary> Bytes per decoded block: 8192 samples, a whole number of mono or stereo frames. </summary>
    Public Const BlockBytes As Integer = 16384
    Private ReadOnly _stream As Stream, _mpeg As MpegFile
    Private _vorbis As VorbisReader
    Private ReadOnly _wave As Boolean, _dataStart, _dataLength As Long
    Private ReadOnly _floats(BlockBytes \ 2 - 1) As Single
    Private _remaining As Long

    Public ReadOnly Property Channels As Integer
    Public ReadOnly Property SampleRate As Integer

    Public Sub New(stream As Stream, extension As String)
        _stream = stream
        Try
            Select Case extension?.ToLowerInvariant()
                Case ".wav"
                    Using reader As New BinaryReader(stream, Text.Encoding.ASCII, True)
                        Dim format = WaveClip.ReadHeader(reader)
                        Channels = format.Channels : SampleRate = format.SampleRate
                        _wave = True : _dataLength = format.Length : _remaining = format.Length
                        ' Only a seekable stream can loop; Rewind seeks back here.
                        If stream.CanSeek Then _dataStart = stream.Position
                    End Using
                Case ".ogg"
                    _vorbis = New VorbisReader(stream, False)
                    Channels = _vorbis.Channels : SampleRate = _vorbis.SampleRate
                Case ".mp3"
                    _mpeg = New MpegFile(stream)
                    Channels = _mpeg.Channels : SampleRate = _mpeg.SampleRate
                Case Else
                    Throw New InvalidDataException("Music must be a WAV, OGG Vorbis or MP3 file.")
            End Select
            ' The audio buses are stereo and every output matrix assumes one or two channels.
            If Channels < 1 OrElse Channels > 2 OrElse SampleRate < 1 Then Throw New InvalidDataException("Music must be mono or stereo.")
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary> Fills the buffer with up to its length in PCM bytes; 0 means the end. </summary>
    Public Function Read(buffer As Byte()) As Integer
        If _wave Then
            Dim wanted = CInt(Math.Min(buffer.Length, _remaining)), count = 0
            Do While count < wanted
                Dim done = _stream.Read(buffer, count, wanted - count)
                If done = 0 Then Throw New InvalidDataException("The WAV data is truncated.")
                count += done
            Loop
            _remaining -= count
            Return count
        End If
        ' Vorbis and MPEG decode to floats; they are clamped to -1..1 and scaled to 16 bits.
        Dim samples = If(_vorbis IsNot Nothing, _vorbis.ReadSamples(_floats, 0, buffer.Length \ 2), _mpeg.ReadSamples(_floats, 0, buffer.Length \ 2))
        For index = 0 To samples - 1
            Dim value = CShort(Math.Clamp(_floats(index), -1.0F, 1.0F) * 32767.0F)
            buffer(index * 2) = CByte(value And &HFF) : buffer(index * 2 + 1) = CByte((value >> 8) And &HFF)
        Next
        Return samples * 2
    End Function

    ''' <summary> Starts the track over, for looping music. </summary>
    Public Sub Rewind()
        If _wave Then _stream.Position = _dataStart : _remaining = _dataLength
        ' NVorbis drops the first packet's samples when seeking to 0, so the reader is opened anew.
        If _vorbis IsNot Nothing Then _vorbis.Dispose() : _stream.Position = 0 : _vorbis = New VorbisReader(_stream, False)
        If _mpeg IsNot Nothing Then _mpeg.Position = 0
    End Sub

    ''' <summary> Opens and decodes music to prove it plays; decodeAll decodes the whole track
    ''' instead of its first block. The stream is closed. </summary>
    Public Shared Sub Validate(stream As Stream, extension As String, decodeAll As Boolean)
        Using decoder As New MusicDecoder(stream, extension)
            Dim buffer(BlockBytes - 1) As Byte, count = decoder.Read(buffer)
            If count = 0 Then Throw New InvalidDataException("The music holds no audio.")
            Do While decodeAll AndAlso count > 0
                count = decoder.Read(buffer)
            Loop
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _vorbis?.Dispose() : _mpeg?.Dispose() : _stream?.Dispose()
    End Sub
End Class
End Namespace
