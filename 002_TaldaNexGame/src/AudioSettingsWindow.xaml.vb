' Edits audio settings in a dialog. The constructor loads a copy of the given settings into three
' volume sliders and a mute box, and every action reads the controls back into a fresh
' AudioSettings. The test buttons push those unsaved values into a private preview player and play
' starter clips, so volume can be heard before it is committed. Save writes to the given path and
' only then replaces the copy exposed through SavedSettings; Cancel leaves it untouched. The
' preview is stopped when the window loses focus and disposed when it closes.
Imports System.Windows
Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Components
Partial Public Class AudioSettingsWindow
    Private ReadOnly _path As String
    Private ReadOnly _retry As Action
    Private ReadOnly _outputError As Func(Of String)
    Private ReadOnly _preview As New GameAudioPlayer(Nothing)
    ''' <summary>
    ''' Last settings written to disk. It starts as a copy of the constructor argument and changes
    ''' only after a successful save.
    ''' </summary>
    Private _saved As AudioSettings

    Public ReadOnly Property SavedSettings As AudioSettings
        Get
            ' Hands out Copy() rather than the field, so a caller changing the result does not
            ' alter what this window holds.
            Return _saved.Copy()
        End Get
    End Property

    Public Sub New(settings As AudioSettings, path As String, Optional retry As Action = Nothing, Optional outputError As Func(Of String) = Nothing)
        InitializeComponent()
        _saved = settings.Copy()
        _path = path
        _retry = retry
        _outputError = outputError
        SetControls(_saved)
    End Sub

    Private Sub SetControls(settings As AudioSettings)
        MasterVolumeSlider.Value = settings.MasterVolume
        EffectsVolumeSlider.Value = settings.EffectsVolume
        MusicVolumeSlider.Value = settings.MusicVolume
        MuteAudioBox.IsChecked = settings.Muted
    End Sub

    Private Function ReadControls() As AudioSettings
        Return New AudioSettings With {
            .MasterVolume = CSng(MasterVolumeSlider.Value),
            .EffectsVolume = CSng(EffectsVolumeSlider.Value),
            .MusicVolume = CSng(MusicVolumeSlider.Value),
            .Muted = MuteAudioBox.IsChecked.GetValueOrDefault()
        }
    End Function

    Private Sub OnTestAudioClick(sender As Object, e As RoutedEventArgs)
        Try
            ' A previous output failure is retried before each test, so a failed output gets
            ' another chance on every click.
            If _preview.LastError IsNot Nothing Then
                _preview.RetryOutput()
            End If
            Dim settings = ReadControls()
            _preview.UpdateSettings(settings)
            Using stream = GameplayAuthoring.StarterSound(GameSoundCue.SwitchComplete)
                _preview.Preview(WaveClip.Read(stream))
            End Using
            ' The player's error message wins. Otherwise a zero product means silence: for
            ' example, master 0.8 times effects 0 gives 0 and shows the muted message.
            AudioMessageText.Text = If(_preview.LastError,
                If(settings.Muted OrElse settings.MasterVolume * settings.EffectsVolume = 0, "Test sound is muted by these settings.", "Playing test sound."))
        Catch ex As Exception
            AudioMessageText.Text = $"Unable to test sound: {ex.Message}"
        End Try
    End Sub

    Private Sub OnTestMusicClick(sender As Object, e As RoutedEventArgs)
        Try
            If _preview.LastError IsNot Nothing Then
                _preview.RetryOutput()
            End If
            Dim settings = ReadControls()
            _preview.UpdateSettings(settings)
            _preview.PreviewMusic(GameplayAuthoring.StarterMusic(), ".wav")
            AudioMessageText.Text = If(_preview.LastError,
                If(settings.Muted OrElse settings.MasterVolume * settings.MusicVolume = 0, "Test music is muted by these settings.", "Playing test music."))
        Catch ex As Exception
            AudioMessageText.Text = $"Unable to test music: {ex.Message}"
        End Try
    End Sub

    Private Sub OnRetryAudioClick(sender As Object, e As RoutedEventArgs)
        _retry?.Invoke()
        Dim open = _preview.RetryOutput()
        ' A failure reported by the host callback takes precedence over the preview player's own
        ' error. Ready is shown only when the preview output opened and neither source reports a
        ' failure.
        Dim failure = If(_outputError?.Invoke(), _preview.LastError)
        AudioMessageText.Text = If(open AndAlso failure Is Nothing,
            "Audio device ready. Use Test sound to check volume.",
            $"Audio unavailable: {failure}")
    End Sub

    Private Sub OnDefaultAudioClick(sender As Object, e As RoutedEventArgs)
        ' Only the controls change; nothing is saved, and _saved stays as it was until Save is
        ' clicked.
        SetControls(New AudioSettings())
        AudioMessageText.Text = "Defaults selected. Save to apply them."
    End Sub

    Private Sub OnSaveAudioClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim settings = ReadControls()
            settings.Save(_path)
            ' Reached only after Save succeeds, so a failed write keeps the previous settings and
            ' leaves the dialog open with the error shown.
            _saved = settings
            DialogResult = True
        Catch ex As Exception
            AudioMessageText.Text = $"Unable to save audio settings: {ex.Message}"
        End Try
    End Sub

    Private Sub OnCancelAudioClick(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub OnAudioDeactivated(sender As Object, e As EventArgs)
        _preview.StopAll()
    End Sub

    Private Sub OnAudioClosed(sender As Object, e As EventArgs)
        _preview.Dispose()
    End Sub
End Class
