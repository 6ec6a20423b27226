' Plays level sound cues, looping ambient emitters, streamed music and a smoothed reverb through
' one lazily created XAudio2 graph. Cue and ambient source voices feed an effects submix that
' carries the reverb, music feeds its own submix, and both submixes feed the mastering voice.
' Decoded clips are pinned in a size-capped cache so voices can read their memory directly. A clip
' is released only after every voice using it is disposed or has finished. Any audio exception
' goes to Fail, which records the message and tears the graph down, and nothing plays again until
' RetryOutput succeeds. Update must be called regularly to retire finished voices and to fade the
' reverb.
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.VFS
Imports SharpGen.Runtime
Imports Vortice.Multimedia
Imports Vortice.XAudio2
Imports Vortice.XAudio2.Fx
Namespace Core.Audio
''' <summary> Fail-soft XAudio2 player for level sound cues and music. </summary>
Public NotInheritable Class GameAudioPlayer
    Implements IDisposable

    ''' <summary>
    ''' Cap on pooled cue voices; PlayClip recycles or steals a slot rather than grow past it.
    ''' </summary>
    Public Const MaximumVoices As Integer = 32
    ''' <summary>
    ''' Budget in decoded PCM bytes across all cached clips (67,108,864 bytes), checked in AddClip.
    ''' </summary>
    Public Const MaximumCacheBytes As Integer = 64 * 1024 * 1024
    ''' <summary>
    ''' SetAmbientSounds keeps only the first this many usable emitters and drops the rest.
    ''' </summary>
    Public Const MaximumAmbientSounds As Integer = 32
    Public Structure AmbientEmitter
        Public Id As UInteger
        Public Settings As AmbientSoundComponent
        Public Position As Vector3
    End Structure
    ''' <summary>
    ''' A decoded clip whose sample array stays pinned, so XAudio2 buffers can point at its address
    ''' until Dispose frees the pin.
    ''' </summary>
    Private Class CachedClip
        Implements IDisposable
        Public Clip As WaveClip
        Public Pin As GCHandle
        Public Sub New(value As WaveClip)
            Clip = value
            ' The pin keeps the array from moving while a submitted AudioBuffer still refers to
            ' it.
            Pin = GCHandle.Alloc(value.Data, GCHandleType.Pinned)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If Pin.IsAllocated Then Pin.Free()
        End Sub
    End Class
    ''' <summary>
    ''' One pooled cue voice; its channel count is fixed when the voice is created, so the slot can
    ''' only be reused for clips with the same channel count.
    ''' </summary>
    Private Class Slot
        Public Voice As IXAudio2SourceVoice
        Public Channels As Integer
        Public Clip As CachedClip
        Public Cue As GameSoundCue
        ''' <summary>
        ''' Active means a buffer was submitted and has not yet been retired by Update; Suspended
        ''' means SetPaused stopped the voice; Preview slots are never suspended or counted as
        ''' completions.
        ''' </summary>
        Public Active, Suspended, Preview As Boolean
        ''' <summary>
        ''' Nothing means the cue is unpositioned and gets a plain pass-through matrix.
        ''' </summary>
        Public Position As Vector3?
    End Class
    ''' <summary>
    ''' One looping ambient emitter; Voice stays Nothing until UpdateAmbients can create it on a
    ''' live engine.
    ''' </summary>
    Private Class AmbientVoice
        Public Emitter As AmbientEmitter
        Public Clip As CachedClip
        Public Voice As IXAudio2SourceVoice
        Public Gain As Single
    End Class
    Private ReadOnly _ambients As New List(Of AmbientVoice)
    Private ReadOnly _createEngine As Func(Of IXAudio2)
    Private _engine As IXAudio2
    Private _master As IXAudio2MasteringVoice, _effectsBus, _musicBus As IXAudio2SubmixVoice
    Private _reverb As ComObject
    Private _reverbEnabled As Boolean
    Private _reverbWet, _reverbTarget As Single
    Private _reverbZone As ReverbZoneComponent
    ''' <summary>
    ''' A decay and wet of -1 can never match real values, so the first AdvanceReverb after output
    ''' is created always pushes parameters.
    ''' </summary>
    Private _reverbApplied As (Preset As ReverbPreset, Decay As Single, Wet As Single) = (ReverbPreset.Room, -1.0F, -1.0F)
    ''' <summary>
    ''' _reverbClock is the time of the last reverb step; _musicPath is the profile music, and an
    ''' empty path means no profile music.
    ''' </summary>
    Private _reverbClock As Long = Environment.TickCount64, _music As StreamingMusic, _musicPath As String = ""
    Private _musicVfs As IVirtualFileSystem, _musicGain As Single, _loopMusic As Boolean
    Private _spatial As Boolean, _near As Single = 1.5F, _far As Single = 20.0F, _listener As Vector3, _yaw As Single
    Private ReadOnly _clips As New Dictionary(Of String, CachedClip)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _voices As New List(Of Slot)
    ''' <summary>
    ''' Cue to clip path from the current profile; an empty path means the cue is silent.
    ''' </summary>
    Private ReadOnly _paths As New Dictionary(Of GameSoundCue, String)
    ''' <summary>
    ''' Counts of non-preview cue playbacks that ran to their end, incremented in Update.
    ''' </summary>
    Private ReadOnly _completed As New Dictionary(Of GameSoundCue, Long)
    ''' <summary>
    ''' _paused starts True, so Play ignores cues until SetPaused(False); _error, once set, blocks
    ''' EnsureOutput.
    ''' </summary>
    Private _settings As New AudioSettings, _gain As Single = 0.7F, _enabled As Boolean = True, _paused As Boolean = True, _allowCompletion As Boolean, _error As String, _disposed As Boolean

    Public ReadOnly Property AmbientVoiceCount As Integer
        Get
            ' Emitters without a created voice are left out of the count.
            Return _ambients.Where(Function(item) item.Voice IsNot Nothing).Count()
        End Get
    End Property

    Public Function AmbientGain(id As UInteger) As Single
        Dim voice = _ambients.FirstOrDefault(Function(candidate) candidate.Emitter.Id = id)
        Return If(voice Is Nothing, 0.0F, voice.Gain)
    End Function

    Public ReadOnly Property AmbientSamplesPlayed As ULong
        Get
            ' Sums the sample positions of the live ambient voices.
            Return _ambients.Where(Function(item) item.Voice IsNot Nothing).Aggregate(0UL, Function(total, item) total + item.Voice.State.SamplesPlayed)
        End Get
    End Property

    Public Sub SetAmbientSounds(emitters As IEnumerable(Of AmbientEmitter), vfs As IVirtualFileSystem)
        ObjectDisposedException.ThrowIf(_disposed, Me)
        ' Old voices are disposed before the list is cleared, so none is left playing without an
        ' owner.
        DisposeAmbientVoices()
        _ambients.Clear()
        ' Null, disabled and soundless emitters are skipped before the cap is applied, so the cap
        ' counts only usable emitters.
        For Each emitter In If(emitters, Array.Empty(Of AmbientEmitter)()).Where(Function(item) item.Settings IsNot Nothing AndAlso item.Settings.Enabled AndAlso item.Settings.Sound <> "") _
                                                                                    .Take(MaximumAmbientSounds)
            emitter.Settings.Validate()
            ' The prefix keeps loop-decoded ambient clips apart from cue clips of the same path,
            ' which are decoded with WaveClip.Read.
            Dim key = "ambient:" & emitter.Settings.Sound
            If Not _clips.ContainsKey(key) Then
                Using stream = vfs.OpenRead(emitter.Settings.Sound)
                    ' Emitters sharing a sound share one cached clip; AddClip may throw if the
                    ' budget is exceeded.
                    AddClip(key, WaveClip.DecodeLoop(stream, IO.Path.GetExtension(emitter.Settings.Sound)))
                End Using
            End If
            _ambients.Add(New AmbientVoice With {.Emitter = emitter, .Clip = _clips(key)})
        Next
        ' Voices are created and gains set at once when output is available.
        UpdateAmbients()
    End Sub

    Private Sub UpdateAmbients()
        ' Returns quietly while disabled or with no output; a later call from SetListener or
        ' SetAmbientSounds fills in missing voices.
        If _ambients.Count = 0 OrElse _disposed OrElse Not _enabled OrElse Not EnsureOutput() Then Return
        Try
            For Each item In _ambients
                If item.Voice Is Nothing Then
                    ' The source format assumes 16-bit samples at the clip's own rate and channel
                    ' count.
                    item.Voice = _engine.CreateSourceVoice(New WaveFormat(item.Clip.Clip.SampleRate, 16, item.Clip.Clip.Channels))
                    item.Voice.SetOutputVoices(New VoiceSendDescriptor() {New VoiceSendDescriptor() With {.OutputVoice = _effectsBus}}).CheckError()
                    ' Starting at volume zero avoids a burst at full gain before the real gain is
                    ' set below.
                    item.Voice.SetVolume(0.0F).CheckError()
                    ' LoopCount 255 is XAudio2's infinite loop, so the emitter repeats until its
                    ' voice is disposed.
                    item.Voice.SubmitSourceBuffer(New AudioBuffer(item.Clip.Pin.AddrOfPinnedObject, CUInt(item.Clip.Clip.Data.Length), BufferFlags.EndOfStream) With {.LoopCount = 255}).CheckError()
                    ' While paused the voice is only queued; SetPaused starts it on unpause.
                    If Not _paused Then item.Voice.Start().CheckError()
                End If
                Dim sound = item.Emitter.Settings
                ' Gain is distance attenuation times emitter volume times profile gain, e.g. 0.5 ×
                ' 0.8 × 0.7 = 0.28.
                item.Gain = sound.Attenuation(Vector3.Distance(item.Emitter.Position, _listener)) * sound.Volume * _gain
                Dim left = 1.0F, right = 1.0F
                If _spatial Then
                    Dim pan = SoundSpatialization.Calculate(item.Emitter.Position, _listener, _yaw, _near, _far)
                    left = pan.Item1
                    right = pan.Item2
                End If
                ' Mono feeds both outputs; for stereo the left source goes only to the left output
                ' and the right only to the right, each scaled by its pan.
                Dim matrix = If(item.Clip.Clip.Channels = 1, {left, right}, {left, 0.0F, 0.0F, right})
                item.Voice.SetOutputMatrix(_effectsBus, CUInt(item.Clip.Clip.Channels), 2, matrix).CheckError()
                item.Voice.SetVolume(item.Gain).CheckError()
            Next
        Catch ex As Exception
            Fail(ex)
        End Try
    End Sub

    Private Sub DisposeAmbientVoices()
        For Each item In _ambients
            item.Voice?.Dispose() : item.Voice = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Current faded wet level, which lags the zone's target by the fade in AdvanceReverb.
    ''' </summary>
    Public ReadOnly Property ReverbWet As Single
        Get
            Return _reverbWet
        End Get
    End Property

    Public ReadOnly Property ReverbEnabled As Boolean
        Get
            Return _reverbEnabled
        End Get
    End Property

    Public ReadOnly Property ReverbPresetName As String
        Get
            Return If(_reverbZone Is Nothing, "", _reverbZone.Preset.ToString())
        End Get
    End Property
    Public ReadOnly Property MusicSamplesPlayed As ULong
        Get
            Return If(_music Is Nothing, 0UL, _music.SamplesPlayed)
        End Get
    End Property
    Public ReadOnly Property MusicLoopCount As Long
        Get
            Return If(_music Is Nothing, 0L, _music.LoopCount)
        End Get
    End Property
    Public ReadOnly Property MusicFinished As Boolean
        Get
            Return _music Is Nothing OrElse _music.Finished
        End Get
    End Property
    Public ReadOnly Property MusicOutputVolume As Single
        Get
            ' Product of the master and music bus volumes; zero before output exists.
            Return If(_master Is Nothing, 0.0F, _master.Volume * _musicBus.Volume)
        End Get
    End Property
    Public Function CompletedCueCount(cue As GameSoundCue) As Long
        ' Uses the function name as the result, so a cue that never completed returns 0.
        _completed.TryGetValue(cue, CompletedCueCount)
    End Function

    Public ReadOnly Property LastError As String
        Get
            ' Own errors take priority; otherwise any error reported by the music stream is shown.
            Return If(_error, _music?.LastError)
        End Get
    End Property
    Public ReadOnly Property ActiveVoiceCount As Integer
        Get
            Dim value = 0
            For Each voiceSlot In _voices
                If voiceSlot.Active Then value += 1
            Next
            Return value
        End Get
    End Property
    Public ReadOnly Property CachedBytes As Integer
        Get
            Dim value = 0
            For Each clip In _clips.Values
                ' Sums decoded data sizes, which is the measure AddClip compares with the budget.
                value += clip.Clip.Data.Length
            Next
            Return value
        End Get
    End Property
    Public ReadOnly Property SamplesPlayed As ULong
        Get
            Dim total = 0UL
            For Each voiceSlot In _voices
                ' Only active slots are summed, so finished voices stop contributing.
                If voiceSlot.Active Then total += voiceSlot.Voice.State.SamplesPlayed
            Next
            Return total
        End Get
    End Property
    Public ReadOnly Property OutputVolume As Single
        Get
            ' Product of the master and effects bus volumes; zero before output exists.
            Return If(_master Is Nothing, 0.0F, _master.Volume * _effectsBus.Volume)
        End Get
    End Property
    Public Sub New(Optional createEngine As Func(Of IXAudio2) = Nothing)
        ' Unless a factory is given, the standard XAudio2 engine is created on first use.
        _createEngine = If(createEngine, Function() Vortice.XAudio2.XAudio2.XAudio2Create(ProcessorSpecifier.Processor1, True))
    End Sub

    ''' <summary>
    ''' Builds the graph on first need and returns True while it exists; after any failure it
    ''' returns False until RetryOutput clears the error.
    ''' </summary>
    Private Function EnsureOutput() As Boolean
        If _disposed OrElse _error IsNot Nothing Then Return False
        If _engine IsNot Nothing Then Return True
        Try
            _engine = _createEngine()
            ' Zero channels and rate let the mastering voice follow the device defaults.
            _master = _engine.CreateMasteringVoice(0, 0, AudioStreamCategory.GameEffects, "")
            ' Both buses are stereo at 48 kHz, which is why every output matrix has two
            ' destination columns.
            _effectsBus = _engine.CreateSubmixVoice(2, 48000)
            _musicBus = _engine.CreateSubmixVoice(2, 48000)
            _reverb = Vortice.XAudio2.Fx.Fx.XAudio2CreateReverb()
            ' The reverb sits on the effects bus only, so music stays dry; it starts disabled
            ' until AdvanceReverb sees a wet level.
            _effectsBus.SetEffectChain(New EffectDescriptor() {New EffectDescriptor(_reverb, 2) With {.InitialState = False}}).CheckError()
            _reverbEnabled = False : _reverbApplied = (ReverbPreset.Room, -1.0F, -1.0F)
            ' Volumes and profile music are restored on every rebuild, including after
            ' RetryOutput.
            ApplyVolume() : StartMusic() : Return True
        Catch ex As Exception : Fail(ex) : Return False
        End Try
    End Function
    Public Function RetryOutput() As Boolean
        ' Tears down what is left and clears the error first, because EnsureOutput refuses while
        ' _error is set.
        CloseOutput() : _error = Nothing : Return EnsureOutput()
    End Function

    Public Sub UpdateSettings(settings As AudioSettings)
        settings.Validate()
        ' A copy is stored so later edits by the caller have no effect until the next call.
        _settings = settings.Copy()
        Try : ApplyVolume() : Catch ex As Exception : Fail(ex) : End Try
    End Sub
    Private Sub ApplyVolume()
        ' Without output the settings are just kept and applied when EnsureOutput builds the
        ' graph.
        If _master Is Nothing Then Return
        _master.SetVolume(If(_settings.Muted, 0.0F, _settings.MasterVolume)).CheckError()
        _effectsBus.SetVolume(_settings.EffectsVolume).CheckError() : _musicBus.SetVolume(_settings.MusicVolume).CheckError()
    End Sub
    Private Sub StartMusic()
        ' Only starts when nothing is streaming, so repeated calls do not restart the track.
        If _music Is Nothing AndAlso _musicPath <> "" AndAlso _enabled Then
            Dim decoder = New MusicDecoder(_musicVfs.OpenRead(_musicPath), IO.Path.GetExtension(_musicPath))
            _music = New StreamingMusic(_engine, _musicBus, decoder, _musicGain, _loopMusic, _paused)
        End If
    End Sub

    Public Sub SetListener(position As Vector3, yawDegrees As Single)
        ' The listener is stored even without an engine, so voices created later use it.
        _listener = position : _yaw = yawDegrees
        If _engine Is Nothing Then Return
        Try
            ' Only positioned, playing cue voices need a new matrix; ambients are refreshed after
            ' them.
            For Each voiceSlot In _voices.Where(Function(item) item.Active AndAlso item.Position.HasValue) : ApplyPosition(voiceSlot) : Next
            UpdateAmbients()
        Catch ex As Exception
            Fail(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sets a cue voice's routing into the stereo effects bus from its position, or a plain
    ''' pass-through when spatial effects are off or it has no position.
    ''' </summary>
    Private Sub ApplyPosition(voiceSlot As Slot)
        Dim matrix() As Single
        If _spatial AndAlso voiceSlot.Position.HasValue Then
            Dim pan = SoundSpatialization.Calculate(voiceSlot.Position.Value, _listener, _yaw, _near, _far)
            ' The first two items give the left and right pans and the third scales both; a stereo
            ' source is summed at half level into each side before panning.
            matrix = If(voiceSlot.Channels = 1, {pan.Item1 * pan.Item3, pan.Item2 * pan.Item3},
                {pan.Item1 * pan.Item3 / 2.0F, pan.Item1 * pan.Item3 / 2.0F,
                 pan.Item2 * pan.Item3 / 2.0F, pan.Item2 * pan.Item3 / 2.0F})
        Else
            ' Identity routing: mono copies to both sides, stereo keeps left and right apart.
            matrix = If(voiceSlot.Channels = 1, {1.0F, 1.0F}, {1.0F, 0.0F, 0.0F, 1.0F})
        End If
        voiceSlot.Voice.SetOutputMatrix(_effectsBus, CUInt(voiceSlot.Channels), 2, matrix).CheckError()
    End Sub

    ''' <summary> Replace paths/spatial state and clip cache with a run profile. </summary>
    Public Sub LoadProfile(profile As GameSoundsComponent, vfs As IVirtualFileSystem, Optional preserveCompletion As Boolean = False)
        ObjectDisposedException.ThrowIf(_disposed, Me)
        profile.Validate()
        ' Update runs first so voices that already ended are inactive and their clips count as
        ' free below.
        Update()
        ' With preserveCompletion an active level-complete voice keeps playing across the change
        ' and its clip stays cached.
        StopForRunChange(preserveCompletion)
        _musicPath = profile.Music : _musicVfs = vfs : _musicGain = profile.MusicGain : _loopMusic = profile.LoopMusic
        _spatial = profile.SpatialEffects : _near = profile.NearDistance : _far = profile.FarDistance
        If Not preserveCompletion Then
            ' A fresh run drops the whole cache; otherwise only clips the new profile does not use
            ' are dropped below.
            For Each clip In _clips.Values : clip.Dispose() : Next
            _clips.Clear()
        End If
        _paths.Clear() : _gain = profile.Gain : _enabled = profile.Enabled
        For Each cue In [Enum].GetValues(Of GameSoundCue)()
            ' Every cue gets an entry, possibly empty, so Play can test the path directly.
            _paths(cue) = profile.PathFor(cue)
        Next
        Dim keep = New HashSet(Of String)(profile.Paths(), StringComparer.OrdinalIgnoreCase)
        For Each pair In _clips.ToArray()
            ' A clip still read by an active voice is kept even when unused by the profile, since
            ' freeing its pin would pull memory from under the voice.
            If Not keep.Contains(pair.Key) AndAlso Not _voices.Any(Function(voiceSlot) voiceSlot.Active AndAlso ReferenceEquals(voiceSlot.Clip, pair.Value)) Then
                pair.Value.Dispose() : _clips.Remove(pair.Key)
            End If
        Next
        For Each path In keep
            If Not _clips.ContainsKey(path) Then
                ' Cue clips are keyed by their path, the same key stored in _paths.
                Using stream = vfs.OpenRead(path) : AddClip(path, WaveClip.Read(stream)) : End Using
            End If
        Next
        ' Output is only built when there is something to play, so a silent profile opens no
        ' device.
        If _enabled AndAlso (keep.Count > 0 OrElse _musicPath <> "") AndAlso EnsureOutput() Then
            Try : StartMusic() : Catch ex As Exception : Fail(ex) : End Try
        End If
    End Sub

    Private Sub AddClip(key As String, clip As WaveClip)
        ' When over budget, clips referenced by neither a cue path nor an ambient key are evicted
        ' first, together with any voice reading them.
        If CachedBytes + clip.Data.Length > MaximumCacheBytes Then
            Dim used = New HashSet(Of String)(_paths.Values.Concat(_ambients.Select(Function(item) "ambient:" & item.Emitter.Settings.Sound)), StringComparer.OrdinalIgnoreCase)
            For Each pair In _clips.ToArray().Where(Function(item) Not used.Contains(item.Key))
                For Each voiceSlot In _voices.Where(Function(item) ReferenceEquals(item.Clip, pair.Value)).ToArray()
                    ' Voices are disposed before their clip's pin is freed, so no voice is left
                    ' pointing at unpinned memory.
                    voiceSlot.Voice.Dispose() : _voices.Remove(voiceSlot)
                Next
                pair.Value.Dispose() : _clips.Remove(pair.Key)
            Next
        End If
        ' E.g. 60 MiB cached, all in use, plus a 6 MiB clip: nothing can be evicted and the load
        ' fails.
        If CachedBytes + clip.Data.Length > MaximumCacheBytes Then Throw New IO.InvalidDataException("Level sounds exceed the 64 MiB decoded audio budget.")
        _clips.Add(key, New CachedClip(clip))
    End Sub

    ''' <summary> Play a game cue through the matching XAudio2 source voice. </summary>
    Public Sub Play(cue As GameSoundCue, Optional position As Vector3? = Nothing)
        If _disposed OrElse Not _enabled OrElse Not _paths.ContainsKey(cue) OrElse _paths(cue) = "" Then Return
        Dim exempt = cue = GameSoundCue.PlayerDeath OrElse cue = GameSoundCue.LevelComplete
        ' While paused, only death and level-complete cues pass, and only if the pause allowed
        ' completion.
        If _paused AndAlso Not (exempt AndAlso _allowCompletion) Then Return
        Dim clip As CachedClip = Nothing
        ' Cues whose clip was never loaded are ignored.
        If Not _clips.TryGetValue(_paths(cue), clip) Then Return
        PlayClip(clip, cue, False, position)
    End Sub

    ''' <summary> Preview decoded audio on demand without replacing the active profile. </summary>
    Public Sub Preview(clip As WaveClip)
        ObjectDisposedException.ThrowIf(_disposed, Me)

        ' Previews run alone: every voice and ambient is stopped, which leaves all cached clips
        ' unused.
        StopForRunChange(False)
        ' Since no voice is active, this empties the whole cache and keeps the budget free for the
        ' preview.
        ClearUnusedClips()
        If _clips.ContainsKey("__preview") Then _clips("__preview").Dispose() : _clips.Remove("__preview")
        AddClip("__preview", clip)
        ' Unlike Play this skips the pause gate; the Pickup tag only fills the slot's cue field.
        PlayClip(_clips("__preview"), GameSoundCue.Pickup, True)
    End Sub

    Public Function CueOutputMatrix(cue As GameSoundCue) As Single()
        Dim voiceSlot = _voices.FirstOrDefault(Function(item) item.Active AndAlso item.Cue = cue)
        If voiceSlot Is Nothing Then Return Array.Empty(Of Single)()
        ' XAudio2 matrices hold source channels times destination channels entries, two
        ' destinations here.
        Dim matrix(voiceSlot.Channels * 2 - 1) As Single
        voiceSlot.Voice.GetOutputMatrix(_effectsBus, CUInt(voiceSlot.Channels), 2, matrix)
        Return matrix
    End Function

    ''' <summary> Stream one encoded music preview on the dedicated music submix bus. </summary>
    Public Sub PreviewMusic(input As IO.Stream, extension As String)
        ObjectDisposedException.ThrowIf(_disposed, Me)
        ' Clearing the profile path stops a rebuild of output from restarting profile music over
        ' the preview.
        StopForRunChange(False) : _musicPath = ""
        Dim decoder = New MusicDecoder(input, extension)
        ' The decoder is disposed here because no StreamingMusic took it over.
        If Not EnsureOutput() Then decoder.Dispose() : Return
        ' Music previews play once, unpaused, at a fixed gain of 0.35.
        Try : _music = New StreamingMusic(_engine, _musicBus, decoder, 0.35F, False, False)
        Catch ex As Exception : Fail(ex)
        End Try
    End Sub

    Private Sub PlayClip(clip As CachedClip, cue As GameSoundCue, isPreview As Boolean, Optional position As Vector3? = Nothing)
        ' Skips creating voices when the result would be inaudible anyway; previews ignore the
        ' profile gain.
        If _settings.Muted OrElse _settings.MasterVolume * _settings.EffectsVolume = 0.0F OrElse (Not isPreview AndAlso _gain = 0.0F) Then Return
        If Not EnsureOutput() Then Return
        Try
            ' Update frees voices that ended, making slots reusable; it can also fail and close
            ' output, hence the engine check.
            Update() : If _engine Is Nothing Then Return
            ' Reuse needs a matching channel count because a voice's channel layout cannot change.
            Dim voiceSlot = _voices.FirstOrDefault(Function(item) Not item.Active AndAlso item.Channels = clip.Clip.Channels)
            If voiceSlot Is Nothing Then
                If _voices.Count >= MaximumVoices Then
                    ' At the cap, an idle slot of another channel count is replaced rather than
                    ' adding a voice.
                    voiceSlot = _voices.FirstOrDefault(Function(item) Not item.Active)
                    ' If every slot is busy, death and level-complete cues may take over a voice
                    ' playing any other non-preview cue; other cues are dropped.
                    If voiceSlot Is Nothing AndAlso (cue = GameSoundCue.PlayerDeath OrElse cue = GameSoundCue.LevelComplete) Then _
                        voiceSlot = _voices.FirstOrDefault(Function(item) Not item.Preview AndAlso item.Cue <> GameSoundCue.LevelComplete AndAlso item.Cue <> GameSoundCue.PlayerDeath)
                    If voiceSlot Is Nothing Then Return
                    voiceSlot.Voice.Dispose() : _voices.Remove(voiceSlot)
                End If
                voiceSlot = New Slot With {.Channels = clip.Clip.Channels, .Voice = _engine.CreateSourceVoice(New WaveFormat(clip.Clip.SampleRate, 16, clip.Clip.Channels))}
                voiceSlot.Voice.SetOutputVoices(New VoiceSendDescriptor() {New VoiceSendDescriptor() With {.OutputVoice = _effectsBus}}).CheckError() : _voices.Add(voiceSlot)
            Else
                ' Only the rate may differ between clips with the same channel count, so the voice
                ' is retuned in place.
                voiceSlot.Voice.SetSourceSampleRate(CUInt(clip.Clip.SampleRate)).CheckError()
            End If
            voiceSlot.Position = If(isPreview, Nothing, position) : ApplyPosition(voiceSlot)
            ' Previews use a fixed gain of 0.7 instead of the profile gain.
            voiceSlot.Voice.SetVolume(If(isPreview, 0.7F, _gain)).CheckError()
            voiceSlot.Voice.SubmitSourceBuffer(New AudioBuffer(clip.Pin.AddrOfPinnedObject, CUInt(clip.Clip.Data.Length), BufferFlags.EndOfStream)).CheckError()
            ' The slot is marked active only after the buffer is accepted, so a failed submit
            ' never leaves a slot that looks busy.
            voiceSlot.Clip = clip : voiceSlot.Cue = cue : voiceSlot.Preview = isPreview : voiceSlot.Active = True : voiceSlot.Suspended = False
            voiceSlot.Voice.Start().CheckError()
        Catch ex As Exception : Fail(ex)
        End Try
    End Sub

    Public Sub SetReverb(zone As ReverbZoneComponent)
        If zone IsNot Nothing Then zone.Validate()
        ' Only the target changes here; AdvanceReverb fades toward it, and a Nothing zone fades
        ' the wet level to zero.
        _reverbZone = zone : _reverbTarget = If(zone Is Nothing, 0.0F, zone.Wet)
    End Sub

    Private Sub AdvanceReverb()
        ' Elapsed time is capped at 0.25 s so a long gap between calls does not jump the fade.
        Dim now = Environment.TickCount64, delta = Math.Clamp((now - _reverbClock) / 1000.0F, 0.0F, 0.25F)
        _reverbClock = now : Dim [step] = delta * 2.5F
        ' Wet moves by 2.5 per second: with 100 ms between calls, 0 rises to 0.25, 0.5, then stops
        ' at a 0.6 target.
        _reverbWet = If(_reverbWet < _reverbTarget, Math.Min(_reverbTarget, _reverbWet + [step]), Math.Max(_reverbTarget, _reverbWet - [step]))
        If _effectsBus Is Nothing OrElse _reverb Is Nothing Then Return
        ' Without a zone the last applied preset and decay are kept, so a fade-out keeps the
        ' zone's character.
        Dim preset = If(_reverbZone?.Preset, _reverbApplied.Preset), decay = If(_reverbZone Is Nothing, _reverbApplied.Decay, _reverbZone.EffectiveDecay)
        ' Below this tiny wet level the effect is switched off instead of left running silently.
        If _reverbWet <= 0.0005F Then
            If _reverbEnabled Then _effectsBus.DisableEffect(0).CheckError() : _reverbEnabled = False
            Return
        End If
        ' Parameters are resent only on a wet change above 0.004 or a preset or decay change,
        ' which limits calls during a fade.
        If Math.Abs(_reverbApplied.Wet - _reverbWet) > 0.004F OrElse preset <> _reverbApplied.Preset OrElse decay <> _reverbApplied.Decay Then
            _effectsBus.SetEffectParameters(0, ReverbParametersFor(preset, decay, _reverbWet)).CheckError()
            _reverbApplied = (preset, decay, _reverbWet)
        End If
        If Not _reverbEnabled Then _effectsBus.EnableEffect(0).CheckError() : _reverbEnabled = True
    End Sub

    ''' <summary> Map a reverb preset to explicit XAudio2 reverb parameters. </summary>
    Public Shared Function ReverbParametersFor(preset As ReverbPreset, decay As Single, wet As Single) As ReverbParameters
        ' Wet from 0 to 1 becomes a 0 to 100 mix, and decay is held to 0.1 to 20 seconds; presets
        ' then override a few fields.
        Dim value As New ReverbParameters() With {
            .WetDryMix = Math.Clamp(wet, 0.0F, 1.0F) * 100.0F, .ReflectionsDelay = 5, .ReverbDelay = 5, .RearDelay = 5,
            .SideDelay = 5, .PositionLeft = 6, .PositionRight = 6, .PositionMatrixLeft = 27, .PositionMatrixRight = 27,
            .EarlyDiffusion = 8, .LateDiffusion = 8, .LowEQGain = 8, .LowEQCutoff = 4, .HighEQGain = 8, .HighEQCutoff = 4,
            .RoomFilterFreq = 5000.0F, .RoomFilterMain = 0, .RoomFilterHF = 0, .ReflectionsGain = 0, .ReverbGain = 0,
            .DecayTime = Math.Clamp(decay, 0.1F, 20.0F), .Density = 100, .RoomSize = 100, .DisableLateField = False}
        Select Case preset
            Case ReverbPreset.Hall : value.ReflectionsDelay = 20 : value.ReverbDelay = 30 : value.RoomSize = 100 : value.RoomFilterHF = -3
            Case ReverbPreset.Cave : value.ReflectionsDelay = 40 : value.ReverbDelay = 60 : value.EarlyDiffusion = 15 : value.LateDiffusion = 15 : value.ReverbGain = 2
            Case ReverbPreset.Corridor : value.ReflectionsDelay = 7 : value.ReverbDelay = 11 : value.RoomSize = 40 : value.Density = 70 : value.RoomFilterHF = -6
            Case ReverbPreset.Chamber : value.ReflectionsDelay = 10 : value.ReverbDelay = 15 : value.RoomSize = 60 : value.EarlyDiffusion = 12
            ' Room and any other preset value fall through to this branch.
            Case Else : value.RoomSize = 30 : value.RoomFilterHF = -8 : value.ReflectionsGain = -3
        End Select
        Return value
    End Function

    Public Sub Update()
        If _disposed OrElse _engine Is Nothing Then Return
        Try
            AdvanceReverb()
            ' Suspended voices are skipped, so a paused voice is never counted as finished.
            For Each voiceSlot In _voices.Where(Function(item) item.Active AndAlso Not item.Suspended)
                ' No queued buffers means the single submitted buffer has played out.
                If CLng(voiceSlot.Voice.StateNoSamplesPlayed.BuffersQueued) = 0 Then
                    voiceSlot.Voice.Stop().CheckError() : If Not voiceSlot.Preview Then _completed(voiceSlot.Cue) = CompletedCueCount(voiceSlot.Cue) + 1
                    ' Dropping the clip reference lets eviction in LoadProfile and AddClip free
                    ' it.
                    voiceSlot.Active = False : voiceSlot.Clip = Nothing
                End If
            Next
        Catch ex As Exception : Fail(ex)
        End Try
    End Sub

    ''' <summary> Suspend looping music while gameplay is paused or resume it on unpause. </summary>
    Public Sub SetPaused(paused As Boolean, Optional allowCompletion As Boolean = False)
        ' Completion is only allowed while paused; unpausing always clears it.
        _paused = paused : _allowCompletion = paused AndAlso allowCompletion
        If _disposed OrElse _engine Is Nothing Then Return
        Try
            _music?.SetPaused(paused)
            For Each item In _ambients.Where(Function(ambient) ambient.Voice IsNot Nothing)
                ' Ambients follow the pause without exception.
                Dim result = If(paused, item.Voice.Stop(), item.Voice.Start()) : result.CheckError()
            Next
            For Each voiceSlot In _voices.Where(Function(item) item.Active)
                ' A voice is suspended when pausing, unless it is a preview or completion is
                ' allowed and it plays a death or level-complete cue.
                Dim suspend = paused AndAlso Not voiceSlot.Preview AndAlso (Not allowCompletion OrElse (voiceSlot.Cue <> GameSoundCue.PlayerDeath AndAlso voiceSlot.Cue <> GameSoundCue.LevelComplete))
                ' Slots already in the wanted state are left alone, so no redundant Stop or Start
                ' is sent.
                If suspend = voiceSlot.Suspended Then Continue For
                Dim result = If(suspend, voiceSlot.Voice.Stop(), voiceSlot.Voice.Start()) : result.CheckError() : voiceSlot.Suspended = suspend
            Next
        Catch ex As Exception : Fail(ex)
        End Try
    End Sub

    Private Sub StopForRunChange(preserveCompletion As Boolean)
        ' Music and all ambients are torn down whatever preserveCompletion says.
        _music?.Dispose() : _music = Nothing : DisposeAmbientVoices() : _ambients.Clear()
        For Each voiceSlot In _voices.ToArray()
            ' The only survivor is an active, non-preview level-complete voice, and only when
            ' completion is preserved.
            If Not preserveCompletion OrElse Not voiceSlot.Active OrElse voiceSlot.Cue <> GameSoundCue.LevelComplete OrElse voiceSlot.Preview Then
                voiceSlot.Voice.Dispose() : _voices.Remove(voiceSlot)
            End If
        Next
        ' Leaves the player paused, so cues wait for SetPaused(False) while a kept completion cue
        ' can still play.
        _paused = True : _allowCompletion = preserveCompletion
    End Sub

    Public Sub StopAll()
        StopForRunChange(False)
    End Sub
    Private Sub ClearUnusedClips()
        For Each pair In _clips.ToArray()
            ' Clips read by active voices are kept so their pins stay valid.
            If Not _voices.Any(Function(voiceSlot) voiceSlot.Active AndAlso ReferenceEquals(voiceSlot.Clip, pair.Value)) Then
                pair.Value.Dispose() : _clips.Remove(pair.Key)
            End If
        Next
    End Sub

    Private Sub CloseOutput()
        _music?.Dispose() : _music = Nothing : DisposeAmbientVoices()
        ' Source voices go first, then the submixes and reverb, then the mastering voice and
        ' engine, since XAudio2 voices must be released before those they send to.
        For Each voiceSlot In _voices : voiceSlot.Voice.Dispose() : Next : _voices.Clear()
        _effectsBus?.Dispose() : _effectsBus = Nothing : _reverb?.Dispose() : _reverb = Nothing : _reverbEnabled = False : _musicBus?.Dispose() : _musicBus = Nothing
        _master?.Dispose() : _master = Nothing : _engine?.Dispose() : _engine = Nothing
    End Sub

    Private Sub Fail(ex As Exception)
        ' Output stays closed after this because EnsureOutput refuses while _error is set.
        _error = ex.Message : CloseOutput()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True : CloseOutput()
        ' Clips are unpinned only after every voice using them has been disposed.
        For Each clip In _clips.Values : clip.Dispose() : Next
        _clips.Clear()
    End Sub
End Class
End Namespace
