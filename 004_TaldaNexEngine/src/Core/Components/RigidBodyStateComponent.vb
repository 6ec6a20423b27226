' Holds an entity's saved physics velocity on three axes; Validate rejects any component that is
' not finite or whose magnitude exceeds 30.
Imports System.IO

Namespace Core.Components

    ' Persisted physics velocity of an entity.
    Public Class RigidBodyStateComponent
        Public Property VelocityX As Single
        Public Property VelocityY As Single
        Public Property VelocityZ As Single

        Public Sub Validate()
            ' Exactly 30 or -30 passes, and NaN or infinity fails before the magnitude test.
            If {VelocityX, VelocityY, VelocityZ}.Any(Function(v) Not Single.IsFinite(v) OrElse Math.Abs(v) > 30.0F) Then Throw New InvalidDataException("Physics velocity is outside the supported range.")
        End Sub
    End Class

End Namespace
