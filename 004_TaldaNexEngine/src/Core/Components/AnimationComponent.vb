Namespace Core.Components
''' <summary>
''' Authored animation settings of an entity with a sprite sheet or model: the clip it starts with,
''' the clips gameplay picks when AutoGameplay is on, and a playback speed multiplier.
''' </summary>
Public Class AnimationComponent
    ''' <summary>Empty starts the first clip.</summary>
    Public Property DefaultClip As String = ""
    Public Property IdleClip As String = "idle"
    Public Property MoveClip As String = "walk"
    Public Property AttackClip As String = "attack"
    Public Property HurtClip As String = "hurt"
    Public Property DeathClip As String = "death"
    Public Property AutoGameplay As Boolean = True
    Public Property Speed As Single = 1.0F

    ''' <summary>Clip names are 1-64 letters, digits, underscores or hyphens.</summary>
    Public Shared Function ValidClipName(name As String) As Boolean
        Return Not String.IsNullOrEmpty(name) AndAlso name.Length <= 64 AndAlso name.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c)
    End Function

    Public Sub Validate()
        ' Blank mappings are allowed: they fall back to the default clip.
        For Each name In {DefaultClip, IdleClip, MoveClip, AttackClip, HurtClip, DeathClip}
            If name Is Nothing OrElse name <> "" AndAlso Not ValidClipName(name) Then Throw New System.IO.InvalidDataException("Animation clip names must be blank or 1-64 letters, digits, underscores or hyphens.")
        Next
        If Not Single.IsFinite(Speed) OrElse Speed < 0.01F OrElse Speed > 16.0F Then Throw New System.IO.InvalidDataException("Animation speed must be 0.01-16.")
    End Sub
End Class
End Namespace
