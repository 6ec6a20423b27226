' Plain mutable camera state for a grid map: position, yaw, pitch and a field of view defaulting
' to 60, which map validation requires to lie strictly between 0 and 180.
Namespace Core.World.Grid

    ''' <summary>Grid-map camera: position, yaw, pitch and field of view.</summary>
    Public Class GridCamera
        Public Property X As Single
        Public Property Y As Single
        Public Property Z As Single
        Public Property Yaw As Single
        Public Property Pitch As Single
        Public Property FieldOfView As Single = 60.0F

        Public Sub New()
            X = 0 : Y = 0 : Z = 0
        End Sub

        Public Sub New(x As Single, y As Single, z As Single, Optional yaw As Single = 0, Optional pitch As Single = 0)
            Me.X = x : Me.Y = y : Me.Z = z : Me.Yaw = yaw : Me.Pitch = pitch
        End Sub
    End Class

End Namespace
