' Stores the last pursuit target an enemy remembers and how much memory time is left. Validate
' checks this state after loading.
Imports System.IO
Imports System.Numerics

Namespace Core.Components
''' <summary>Remembered pursuit target used by simple enemy AI.</summary>
Public Class EnemyAwarenessComponent
    Public Property HasTarget As Boolean
    Public Property TargetX As Single
    Public Property TargetY As Single
    Public Property TargetFeet As Single
    Public Property RemainingMemory As Single

    Public Sub Validate()
        ' Target coordinates are bounds-checked only while HasTarget is set. The next check still
        ' requires them to be finite either way and keeps RemainingMemory within 0–30.
        If HasTarget AndAlso (TargetX < 0! OrElse TargetX > 128! OrElse TargetY < 0! OrElse TargetY > 128!) Then Throw New InvalidDataException("Enemy pursuit target is outside supported map bounds.")
        If Not Single.IsFinite(TargetX) OrElse Not Single.IsFinite(TargetY) OrElse Not Single.IsFinite(TargetFeet) OrElse Not Single.IsFinite(RemainingMemory) OrElse RemainingMemory < 0! OrElse RemainingMemory > 30! Then Throw New InvalidDataException("Enemy awareness state is invalid.")
    End Sub
End Class
End Namespace
