Namespace Core.Components
''' <summary>Saved active animation selection, playback time, and playback controls.</summary>
Public Class AnimationStateComponent
    Public Property Clip As String = ""
    Public Property Time As Single
    Public Property Playing As Boolean = True
    Public Property [Loop] As Boolean = True
    Public Property Speed As Single = 1.0F
    ''' <summary>When set, the Animation system applies the evaluated pose but does not advance Time.</summary>
    Public Property Manual As Boolean
    ''' <summary>One-shot gameplay actions such as death, reload, or attack.</summary>
    Public Property Action As Boolean

    Public Sub Validate()
        ' AndAlso binds tighter than OrElse, so an empty Clip passes and only a non-empty name
        ' goes through ValidClipName; Nothing is rejected before either test.
        If Clip Is Nothing OrElse Clip <> "" AndAlso Not AnimationComponent.ValidClipName(Clip) OrElse
           Not Single.IsFinite(Time) OrElse Time < 0.0F OrElse Time > 3600.0F OrElse Not Single.IsFinite(Speed) OrElse Speed < 0.01F OrElse Speed > 16.0F Then
            Throw New System.IO.InvalidDataException("Invalid saved animation clip, time or speed.")
        End If
    End Sub
End Class
End Namespace
