Imports TaldaNex.Engine.Core.Audio

''' <summary>
''' Builds each WAV in memory and reads it back, so these tests need no fixture files from the
''' working directory.
''' </summary>
Public Class AudioTests
    <Fact>
    Public Sub WaveClipDecodesPcmWav()
        ' 100 stereo 16-bit frames at 8 kHz: 400 bytes, 0.0125 s.
        Dim samples = Enumerable.Range(0, 400).Select(Function(index) CByte(index Mod 251)).ToArray()
        Dim wave As New MemoryStream()
        Using writer As New BinaryWriter(wave, Text.Encoding.ASCII, True)
            writer.Write("RIFF".ToCharArray()) : writer.Write(36 + samples.Length) : writer.Write("WAVEfmt ".ToCharArray()) : writer.Write(16)
            ' Format chunk: PCM tag 1, 2 channels, 8000 Hz, byte rate 8000 × 2 × 2 = 32000, block
            ' align 2 × 2 = 4, 16 bits per sample.
            writer.Write(CShort(1)) : writer.Write(CShort(2)) : writer.Write(8000) : writer.Write(32000) : writer.Write(CShort(4)) : writer.Write(CShort(16))
            writer.Write("data".ToCharArray()) : writer.Write(samples.Length) : writer.Write(samples)
        End Using
        ' The writer was told to leave the stream open, so the stream is still usable and only
        ' needs rewinding.
        wave.Position = 0
        Dim clip = WaveClip.Read(wave)
        Assert.Equal(2, clip.Channels)
        Assert.Equal(8000, clip.SampleRate)
        Assert.Equal(samples, clip.Data)
        ' 400 bytes / 32000 bytes per second = 0.0125, compared to 6 decimal places.
        Assert.Equal(0.0125, clip.Duration, 6)
    End Sub

    <Fact>
    Public Sub MusicDecoderRefusesCorruptOgg()
        Assert.ThrowsAny(Of Exception)(Sub() MusicDecoder.Validate(New MemoryStream(New Byte(255) {}), ".ogg", False))
    End Sub
End Class
