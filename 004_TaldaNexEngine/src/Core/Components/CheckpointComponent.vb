' Holds a checkpoint's label, trigger radius and activated flag; Validate rejects a blank label or
' one over 80 characters, and any radius that is not finite and within (0, 2].
Namespace Core.Components
Public Class CheckpointComponent
    Public Property Label As String = "Checkpoint"
    Public Property Radius As Single = 0.45F
    Public Property Activated As Boolean

    Public Sub Validate()
        If String.IsNullOrWhiteSpace(Label) OrElse Label.Length > 80 OrElse
           Not Single.IsFinite(Radius) OrElse Radius <= 0 OrElse Radius > 2 Then
            Throw New IO.InvalidDataException("Checkpoint needs a label of up to 80 characters and a radius between 0 and 2.")
        End If
    End Sub
End Class
End Namespace
