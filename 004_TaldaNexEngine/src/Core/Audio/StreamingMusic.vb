Imports System.Runtime.InteropServices
Imports System.Threading
Imports Vortice.Multimedia
Imports Vortice.XAudio2

Namespace Core.Audio
''' <summary> Plays a MusicDecoder on its own source voice into the music bus, keeping a few
''' decoded blocks queued from a background thread. It owns the decoder. </summary>
Public NotInheritable Class StreamingMusic
    Implements IDisposable

    Private Const QueuedBlocks As Integer = 3
    Private ReadOnly _decoder As MusicDecoder, _loop As Boolean, _voice As IXAudio2SourceVoice, _pump As Thread
    Private ReadOnly _blocks(QueuedBlocks - 1)() As Byte, _pins(QueuedBlocks - 1) As GCHandle
    Private _next As Integer, _loopCount As Long, _ended, _finished, _stopping As Boolean, _error As String

    Public Sub New(engine As IXAudio2, bus As IXAudio2SubmixVoice, decoder As MusicDecoder, gain As Single, [loop] As Boolean, paused As Boolean)
        _decoder = decoder : _loop = [loop]
        Try
            _voice = engine.CreateSourceVoice(New WaveFormat(decoder.SampleRate, 16, decoder.Channels))
            _voice.SetOutputVoices(New VoiceSendDescriptor() {New VoiceSendDescriptor() With {.OutputVoice = bus}}).CheckError()
            _voice.SetVolume(gain).CheckError()
            ' Each block stays pinned while the voice may read it; Dispose frees them after the voice.
            For index = 0 To QueuedBlocks - 1
                _blocks(index) = New Byte(MusicDecoder.BlockBytes - 1) {}
                _pins(index) = GCHandle.Alloc(_blocks(index), GCHandleType.Pinned)
            Next
            Fill()
            If Not paused Then _voice.Start().CheckError()
        Catch
            Dispose()
            Throw
        End Try
        _pump = New Thread(AddressOf Pump) With {.IsBackground = True, .Name = "Music stream"}
        _pump.Start()
    End Sub

    Public ReadOnly Property SamplesPlayed As ULong
        Get
            Return _voice.State.SamplesPlayed
        End Get
    End Property
    ''' <summary> How many times a looping track has started over. </summary>
    Public ReadOnly Property LoopCount As Long
        Get
            Return _loopCount
        End Get
    End Property
    ''' <summary> True once a track that does not loop has played out, or streaming failed. </summary>
    Public ReadOnly Property Finished As Boolean
        Get
            Return _finished
        End Get
    End Property
    Public ReadOnly Property LastError As String
        Get
            Return _error
        End Get
    End Property

    Public Sub SetPaused(paused As Boolean)
        Dim result = If(paused, _voice.Stop(), _voice.Start()) : result.CheckError()
    End Sub

    ''' <summary> Queues decoded blocks until all are queued or the track has ended. Blocks are
    ''' played in order, so the next one is always the oldest, already played. </summary>
    Private Sub Fill()
        Do While Not _ended AndAlso _voice.StateNoSamplesPlayed.BuffersQueued < QueuedBlocks
            Dim count = _decoder.Read(_blocks(_next))
            If count = 0 AndAlso _loop Then
                _decoder.Rewind() : _loopCount += 1 : count = _decoder.Read(_blocks(_next))
            End If
            ' A track with no audio ends even when it loops.
            If count = 0 Then _ended = True : Exit Do
            _voice.SubmitSourceBuffer(New AudioBuffer(_pins(_next).AddrOfPinnedObject, CUInt(count), BufferFlags.None)).CheckError()
            _next = (_next + 1) Mod QueuedBlocks
        Loop
    End Sub

    Private Sub Pump()
        Do Until _stopping
            Try
                Fill()
                If _ended AndAlso _voice.StateNoSamplesPlayed.BuffersQueued = 0 Then _finished = True : Return
            Catch ex As Exception
                ' The error is reported through LastError; the music stops here.
                _error = ex.Message : _finished = True : Return
            End Try
            Thread.Sleep(20)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _stopping Then Return
        _stopping = True : _pump?.Join()
        ' The voice goes before the blocks it reads are unpinned.
        _voice?.Dispose()
        For Each pin In _pins
            If pin.IsAllocated Then pin.Free()
        Next
        _decoder.Dispose()
    End Sub
End Class
End Namespace
