Imports System.IO

Namespace Core.Audio
''' <summary> A sound decoded to 16-bit PCM (mono or stereo) and held in memory for a source voice. </summary>
Public NotInheritable Class WaveClip
    Public ReadOnly Property Channels As Integer
    Public ReadOnly Property SampleRate As Integer
    ''' <summary> Interleaved 16-bit little-endian samples. </summary>
    Public ReadOnly Property Data As Byte()

    Public Sub New(channels As Integer, sampleRate As Integer, data As Byte())
        Me.Channels = channels : Me.SampleRate = sampleRate : Me.Data = data
    End Sub

    ''' <summary> Length in seconds: two bytes per sample on each channel. </summary>
    Public ReadOnly Property Duration As Double
        Get
            Return Data.Length / (Channels * 2) / SampleRate
        End Get
    End Property

    ''' <summary> Reads a RIFF WAV file holding 16-bit PCM. The stream is left open. </summary>
    Public Shared Function Read(stream As Stream) As WaveClip
        Using reader As New BinaryReader(stream, Text.Encoding.ASCII, True)
            Dim format = ReadHeader(reader)
            Dim data = reader.ReadBytes(format.Length)
            If data.Length <> format.Length Then Throw New InvalidDataException("The WAV data is truncated.")
            Return New WaveClip(format.Channels, format.SampleRate, data)
        End Using
    End Function

    Public Shared Function Load(path As String) As WaveClip
        Using stream = File.OpenRead(path)
            Return Read(stream)
        End Using
    End Function

    ''' <summary> Decodes a whole WAV, OGG Vorbis or MP3 file for a looping voice. A file that
    ''' fails to decode or holds no audio throws. </summary>
    Public Shared Function DecodeLoop(stream As Stream, extension As String) As WaveClip
        Using decoder As New MusicDecoder(stream, extension), pcm As New MemoryStream()
            Dim buffer(MusicDecoder.BlockBytes - 1) As Byte, count = decoder.Read(buffer)
            Do While count > 0
                pcm.Write(buffer, 0, count) : count = decoder.Read(buffer)
            Loop
            If pcm.Length = 0 Then Throw New InvalidDataException("The sound holds no audio.")
            Return New WaveClip(decoder.Channels, decoder.SampleRate, pcm.ToArray())
        End Using
    End Function

    ''' <summary> Reads the RIFF chunks up to the start of the data chunk; other chunks are skipped
    ''' (each padded to an even size). </summary>
    Friend Shared Function ReadHeader(reader As BinaryReader) As (Channels As Integer, SampleRate As Integer, Length As Integer)
        If New String(reader.ReadChars(4)) <> "RIFF" OrElse reader.ReadUInt32() < 4 OrElse New String(reader.ReadChars(4)) <> "WAVE" Then
            Throw New InvalidDataException("Not a RIFF WAV file.")
        End If
        Dim tag, channels, rate, bits As Integer
        Do
            Dim id = New String(reader.ReadChars(4)), size = CInt(reader.ReadUInt32())
            If id = "data" Then
                If tag <> 1 OrElse bits <> 16 OrElse channels < 1 OrElse channels > 2 OrElse rate < 1 OrElse size Mod (channels * 2) <> 0 Then
                    Throw New InvalidDataException("WAV sounds must be 16-bit PCM, mono or stereo.")
                End If
                Return (channels, rate, size)
            End If
            If id = "fmt " Then
                If size < 16 Then Throw New InvalidDataException("The WAV format chunk is too short.")
                tag = reader.ReadUInt16() : channels = reader.ReadUInt16() : rate = reader.ReadInt32()
                reader.ReadBytes(6) : bits = reader.ReadUInt16() : size -= 16
            End If
            If reader.ReadBytes(size + (size And 1)).Length < size Then Throw New InvalidDataException("The WAV file is truncated.")
        Loop
    End Function
End Class
End Namespace
