Namespace Core.Components
''' <summary>
''' A level's declaration of which sound should be used for each gameplay cue,
''' and what music to play. One "sound" entity per level holds this; an empty
''' path means "that cue (or no music) just isn't heard here". Every path is a
''' portable "proj:/" asset path, validated like textures are (16.7) so a level
''' JSON only ever names real in-project files.
''' </summary>
Public Class GameSoundsComponent
    Public Property Enabled As Boolean = True
    ''' <summary>Overall effect volume, 0..1 (multiplied with 3D distance attenuation).</summary>
    Public Property Gain As Single = 0.7F
    Public Property Music As String = ""
    ''' <summary>Music volume, 0..1 (multiplied with Gain).</summary>
    Public Property MusicGain As Single = 0.35F
    Public Property LoopMusic As Boolean = True
    ''' <summary>Master 3D hint: effect components without their own mode play 3D (spatial).</summary>
    Public Property SpatialEffects As Boolean
    ''' <summary>Distance, in units, under which an effect plays at full volume.</summary>
    Public Property NearDistance As Single = 1.5F
    ''' <summary>Distance, in units, beyond which an effect is silent.</summary>
    Public Property FarDistance As Single = 20.0F

    Public Property [Fire] As String = ""
    Public Property [EmptyFire] As String = ""
    Public Property [ReloadStart] As String = ""
    Public Property [ReloadComplete] As String = ""
    Public Property [SurfaceImpact] As String = ""
    Public Property [EnemyHit] As String = ""
    Public Property [EnemyDeath] As String = ""
    Public Property [EnemyFire] As String = ""
    Public Property [PlayerHurt] As String = ""
    Public Property [PlayerDeath] As String = ""
    Public Property [Pickup] As String = ""
    Public Property [DoorOpen] As String = ""
    Public Property [Checkpoint] As String = ""
    Public Property [LevelComplete] As String = ""
    Public Property [Footstep] As String = ""
    Public Property [SwitchComplete] As String = ""

    ''' <summary>
    ''' Reads the property named like the cue, so each GameSoundCue member needs a String property
    ''' of the same name here. Renaming either side breaks the lookup.
    ''' </summary>
    Public Function PathFor(cue As GameSoundCue) As String
        ' A cast value outside the enum names no property, so it is refused before the lookup.
        If Not [Enum].IsDefined(cue) Then Throw New ArgumentOutOfRangeException(NameOf(cue))
        Return CStr(GetType(GameSoundsComponent).GetProperty(cue.ToString()).GetValue(Me))
    End Function

    ''' <summary>
    ''' These are effect paths only; Music is left out. Blank cues are dropped, and paths that
    ''' differ only in case count once.
    ''' </summary>
    Public Function Paths() As String()
        Return [Enum].GetValues(Of GameSoundCue)().
            Select(Function(cue) PathFor(cue)).
            Where(Function(path) path <> "").
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToArray()
    End Function

    ''' <summary>
    ''' Adds Music when it is set, without a duplicate of any effect path.
    ''' </summary>
    Public Function AllPaths() As String()
        Return Paths().Concat(If(Music <> "", {Music}, Array.Empty(Of String)())).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToArray()
    End Function

    ''' <summary>
    ''' Nothing is rejected, but "" is accepted as "not heard". Music may be WAV, OGG or MP3;
    ''' effects must be WAV.
    ''' </summary>
    Public Shared Sub ValidatePath(path As String, musicAsset As Boolean)
        If path IsNot Nothing Then
            If path = "" Then Return
            If path.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) Then
                Dim extensions As String() = If(musicAsset, {".wav", ".ogg", ".mp3"}, {".wav"})
                If extensions.Contains(IO.Path.GetExtension(path), StringComparer.OrdinalIgnoreCase) AndAlso
                   path.Length <= 512 AndAlso Not path.Contains("\"c) Then
                    ' Strips the six-character "proj:/" prefix. Any empty, "." or ".." segment, or
                    ' any colon, rejects the path. "proj:/sounds/fire.wav" passes, but
                    ' "proj:/sounds//fire.wav" and "proj:/../fire.wav" fail.
                    Dim parts = path.Substring(6).Split("/"c)
                    If Not parts.Any(Function(part) part = "" OrElse part = "." OrElse part = ".." OrElse part.Contains(":"c)) Then Return
                End If
            End If
        End If

        Throw New IO.InvalidDataException("Choose a portable project audio path or leave it blank.")
    End Sub

    Public Sub Validate()
        If Not Single.IsFinite(Gain) OrElse Gain < 0 OrElse Gain > 1 Then Throw New IO.InvalidDataException("Sound gain must be between 0 and 1.")
        If Not Single.IsFinite(MusicGain) OrElse MusicGain < 0 OrElse MusicGain > 1 Then Throw New IO.InvalidDataException("Music gain must be between 0 and 1.")
        ' IsFinite runs first because NaN would pass the comparisons. The rule is 0 < near < far ≤
        ' 1000.
        If Not Single.IsFinite(NearDistance) OrElse Not Single.IsFinite(FarDistance) OrElse
           NearDistance <= 0 OrElse FarDistance <= NearDistance OrElse FarDistance > 1000 Then
            Throw New IO.InvalidDataException("Sound distances need 0 < near < far ≤ 1000 units.")
        End If

        ValidatePath(Music, True)
        ' Cues use the WAV-only rule.
        For Each cue In [Enum].GetValues(Of GameSoundCue)()
            ValidatePath(PathFor(cue), False)
        Next
    End Sub

    ''' <summary>A ready sound set for a new level: spatial effects, the bundled starter WAVs (the editor seeds them into the project on creation) and a placeholder ambient track to drag over from Documents.</summary>
    Public Shared Function Starter() As GameSoundsComponent
        Dim result As New GameSoundsComponent() With {
            .SpatialEffects = True,
            .Music = "proj:/music/ambient.wav"
        }
        ' Each cue gets its name in lower case, so ReloadStart becomes
        ' "proj:/sounds/reloadstart.wav", which passes the effect rule.
        For Each cue In [Enum].GetValues(Of GameSoundCue)()
            GetType(GameSoundsComponent).GetProperty(cue.ToString()).SetValue(result, $"proj:/sounds/{cue.ToString().ToLowerInvariant()}.wav")
        Next
        Return result
    End Function
End Class
End Namespace
