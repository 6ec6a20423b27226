Imports System.IO
Imports System.Numerics
Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Engine.Core.Components

''' <summary>
''' Checks WAV and music decoding, stereo panning, ambient fades and the audio player's start on a
''' machine with no audio device. The first failure throws.
''' </summary>
Friend Module AudioChecks
    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("Audio checks: " & message)
    End Sub

    ''' <summary> A 16-bit PCM WAV of the given frames, each sample byte counting up. </summary>
    Private Function MakeWave(channels As Integer, rate As Integer, frames As Integer) As Byte()
        Dim size = frames * channels * 2
        Using stream As New MemoryStream(), writer As New BinaryWriter(stream)
            writer.Write("RIFF".ToCharArray()) : writer.Write(36 + size) : writer.Write("WAVEfmt ".ToCharArray()) : writer.Write(16)
            writer.Write(CShort(1)) : writer.Write(CShort(channels)) : writer.Write(rate) : writer.Write(rate * channels * 2)
            writer.Write(CShort(channels * 2)) : writer.Write(CShort(16)) : writer.Write("data".ToCharArray()) : writer.Write(size)
            writer.Write(Enumerable.Range(0, size).Select(Function(index) CByte(index Mod 251)).ToArray())
            writer.Flush()
            Return stream.ToArray()
        End Using
    End Function

    Public Sub Run()
        ' 800 stereo frames at 8 kHz are 0.1 s and 3200 bytes after the 44-byte header.
        Dim wave = MakeWave(2, 8000, 800)
        Dim clip = WaveClip.Read(New MemoryStream(wave))
        Require(clip.Channels = 2 AndAlso clip.SampleRate = 8000 AndAlso Math.Abs(clip.Duration - 0.1) < 0.0001 AndAlso
                clip.Data.SequenceEqual(wave.Skip(44)), "WAV decode")
        MusicDecoder.Validate(New MemoryStream(wave), ".wav", True)

        ' An 8-bit WAV, a truncated one, a corrupt OGG, a corrupt MP3 and an unknown format.
        Dim eightBit = MakeWave(1, 8000, 100)
        eightBit(34) = 8
        For Each refused As Action In {
                Sub() WaveClip.Read(New MemoryStream(eightBit)),
                Sub() WaveClip.Read(New MemoryStream(wave, 0, wave.Length - 2)),
                Sub() MusicDecoder.Validate(New MemoryStream(New Byte(255) {}), ".ogg", False),
                Sub() MusicDecoder.Validate(New MemoryStream(New Byte(255) {}), ".mp3", False),
                Sub() MusicDecoder.Validate(New MemoryStream(wave), ".flac", False)}
            Try
                refused()
                Throw New Exception("Audio checks: invalid audio accepted")
            Catch failure As Exception When Not failure.Message.StartsWith("Audio checks")
            End Try
        Next

        ' Yaw 0 faces +Z, so a sound at -X is on the right; turned around, it is on the left.
        ' Distance 4 is halfway from near 2 to far 6.
        Dim right = SoundSpatialization.Calculate(New Vector3(-4, 0, 0), Vector3.Zero, 0, 2, 6)
        Dim turned = SoundSpatialization.Calculate(New Vector3(-4, 0, 0), Vector3.Zero, 180, 2, 6)
        Dim ahead = SoundSpatialization.Calculate(New Vector3(0, 0, 1), Vector3.Zero, 0, 2, 6)
        Require(right.Item1 = 0 AndAlso right.Item2 = 1 AndAlso Math.Abs(right.Item3 - 0.5F) < 0.001F AndAlso
                turned.Item1 > turned.Item2 AndAlso ahead.Equals((1.0F, 1.0F, 1.0F)) AndAlso
                SoundSpatialization.Calculate(New Vector3(0, 0, 9), Vector3.Zero, 0, 2, 6).Item3 = 0, "Spatialization")

        Dim ambient As New AmbientSoundComponent()
        ambient.Validate()
        Require(ambient.Attenuation(ambient.InnerRadius) = 1 AndAlso ambient.Attenuation(ambient.Radius) = 0, "Ambient fade")

        ' No audio device here: the player keeps the error and plays nothing, without throwing.
        Using player As New GameAudioPlayer()
            player.SetPaused(False)
            player.Preview(clip)
            player.PreviewMusic(New MemoryStream(wave), ".wav")
            player.Update()
            Require(player.LastError IsNot Nothing AndAlso player.ActiveVoiceCount = 0 AndAlso player.MusicFinished AndAlso
                    Not player.RetryOutput(), "Start without an audio device")
        End Using

        Console.WriteLine("Audio checks: OK (WAV/music decode, refusals, spatialization, ambient fade, no-device start)")
    End Sub
End Module
