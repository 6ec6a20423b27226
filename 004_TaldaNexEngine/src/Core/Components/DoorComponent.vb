Namespace Core.Components
Public Class DoorComponent
    Public Property Activation As DoorActivation
    Public Property RequiredKey As String = "gold"
    ''' <summary>X size of the door slab rotated by the animation system (not the collision footprint).</summary>
    Public Property Width As Single = 1.0F
    ''' <summary>Z thickness of the door slab rotated by the animation system (not the collision footprint).</summary>
    Public Property Depth As Single = 0.125F
    ''' <summary>Y size used for visuals, collision and a vertical activation bound.</summary>
    Public Property Height As Single = 2.0F
    Public Property ActivationRadius As Single = 1.1F
    Public Property IsOpen As Boolean

    Public Sub Validate()
        ' RequiredKey is not checked here. Width, depth and height each lie in (0, 4], the
        ' activation radius must be 0.3 to 3 units, and an Activation outside the enum is refused.
        If Not [Enum].IsDefined(Activation) OrElse
           Not Single.IsFinite(Width) OrElse Width <= 0 OrElse Width > 4 OrElse
           Not Single.IsFinite(Depth) OrElse Depth <= 0 OrElse Depth > 4 OrElse
           Not Single.IsFinite(Height) OrElse Height <= 0 OrElse Height > 4 OrElse
           Not Single.IsFinite(ActivationRadius) OrElse
           ActivationRadius < 0.3F OrElse ActivationRadius > 3 Then
            Throw New IO.InvalidDataException("Door dimensions or activation radius are invalid.")
        End If
    End Sub
End Class
End Namespace
