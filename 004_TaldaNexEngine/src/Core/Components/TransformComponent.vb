' Nine Single properties in groups of three; Sx, Sy and Sz default to 1, the rest to 0.
Namespace Core.Components

    Public Class TransformComponent
        Public Property Px As Single
        Public Property Py As Single
        Public Property Pz As Single

        Public Property Rx As Single
        Public Property Ry As Single
        Public Property Rz As Single

        Public Property Sx As Single = 1.0F
        Public Property Sy As Single = 1.0F
        Public Property Sz As Single = 1.0F

    End Class

End Namespace
