Imports System.IO

Namespace Core.Components

    ' A physical box attached to an entity with a transform. Width,
    ' depth and height are the box dimensions.
    Public Class RigidBodyComponent
        Public Property Motion As BodyMotion = BodyMotion.Pushable
        Public Property Width As Single = 0.75F
        Public Property Depth As Single = 0.75F
        Public Property Height As Single = 1.0F
        Public Property Mass As Single = 12.0F

        Public Sub Validate()
            ' Putting the three dimensions in one array lets a single rule check each of them. The
            ' IsFinite test also rejects NaN.
            Dim lengths = {Width, Depth, Height}
            If Not [Enum].IsDefined(Motion) OrElse lengths.Any(Function(v) Not Single.IsFinite(v) OrElse v < 0.25F OrElse v > 4.0F) OrElse
                    Not Single.IsFinite(Mass) OrElse Mass < 1.0F OrElse Mass > 200.0F Then Throw New InvalidDataException("Physics boxes need dimensions from 0.25 to 4 units and a mass from 1 to 200 kg.")
        End Sub
    End Class

End Namespace
