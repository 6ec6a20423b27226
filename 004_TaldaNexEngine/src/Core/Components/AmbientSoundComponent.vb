Imports System.IO

Namespace Core.Components

    ' A placed looping sound: full volume within InnerRadius of the
    ' entity, fading linearly to silence at Radius.
    Public Class AmbientSoundComponent
        ' A "proj:/" WAV, OGG or MP3 asset; blank means no sound yet.
        Public Property Sound As String = ""
        Public Property Enabled As Boolean = True
        ' 0..1, multiplied with the level's sound gain.
        Public Property Volume As Single = 0.8F
        Public Property Radius As Single = 8
        Public Property InnerRadius As Single = 2

        Public Sub Validate()
            ' IsFinite comes first so NaN cannot pass the range tests. The path uses the music
            ' rule, so WAV, OGG and MP3 loops are all accepted.
            If Not Single.IsFinite(Volume) OrElse Volume < 0 OrElse Volume > 1 OrElse Not Single.IsFinite(Radius) OrElse Radius <= 0 OrElse Radius > 128.0F OrElse Not Single.IsFinite(InnerRadius) OrElse InnerRadius < 0 OrElse InnerRadius > Radius Then Throw New InvalidDataException("Ambient sounds need volume 0-1, a radius up to 128 and an inner radius from 0 to the radius.")
            GameSoundsComponent.ValidatePath(Sound, True)
        End Sub

        ' 1 at or inside InnerRadius, 0 at or beyond Radius, linear
        ' between: with 2 and 10, distance 6 gives 0.5.
        Public Function Attenuation(distance As Single) As Single
            If distance <= InnerRadius Then Return 1.0F
            If distance >= Radius Then Return 0.0F
            Return 1.0F - (distance - InnerRadius) / (Radius - InnerRadius)
        End Function
    End Class

End Namespace
