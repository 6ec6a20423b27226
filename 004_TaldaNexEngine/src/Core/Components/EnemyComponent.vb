' Defines an enemy's attack, body size and movement tuning. Validate throws InvalidDataException
' when any checked value is non-finite or out of range.
Namespace Core.Components
Public Class EnemyComponent
    Public Property Damage As Single = 10.0F
    Public Property AttackRange As Single = 8.0F
    Public Property AttackInterval As Single = 1.0F
    Public Property Radius As Single = 0.35F
    Public Property Height As Single = 1.5F
    ''' <summary>
    ''' CanMove is the only setting here that Validate does not check.
    ''' </summary>
    Public Property CanMove As Boolean
    Public Property MoveSpeed As Single = 1.2F
    Public Property RunSpeed As Single = 2.2F
    Public Property DetectionRange As Single = 12.0F
    Public Property PreferredDistance As Single = 2.5F
    Public Property MemoryDuration As Single = 5.0F

    Public Sub Validate()
        ' Movement values are checked even when CanMove is off. RunSpeed is not required to exceed
        ' MoveSpeed, and PreferredDistance may be zero while DetectionRange may not.
        If Not Single.IsFinite(MoveSpeed) OrElse MoveSpeed <= 0! OrElse MoveSpeed > 10! OrElse Not Single.IsFinite(RunSpeed) OrElse RunSpeed <= 0! OrElse RunSpeed > 10! OrElse
           Not Single.IsFinite(DetectionRange) OrElse DetectionRange <= 0! OrElse DetectionRange > 100! OrElse Not Single.IsFinite(PreferredDistance) OrElse PreferredDistance < 0! OrElse PreferredDistance > 100! OrElse
           Not Single.IsFinite(MemoryDuration) OrElse MemoryDuration < 0.1F OrElse MemoryDuration > 30! Then Throw New System.IO.InvalidDataException("Enemy walk/run speed (0–10), detection range (0–100), preferred distance (0–100), or pursuit memory (0.1–30 seconds) is invalid.")
        ' Damage and AttackInterval have lower bounds only, so any finite positive Damage and any
        ' interval of at least 0.1 seconds passes.
        If Not Single.IsFinite(Damage) OrElse Damage <= 0.0F OrElse Not Single.IsFinite(AttackRange) OrElse AttackRange <= 0.0F OrElse AttackRange > 100.0F OrElse Not Single.IsFinite(AttackInterval) OrElse AttackInterval < 0.1F OrElse
           Not Single.IsFinite(Radius) OrElse Radius <= 0.0F OrElse Radius > 2.0F OrElse Not Single.IsFinite(Height) OrElse Height <= 0.0F OrElse Height > 4.0F Then Throw New System.IO.InvalidDataException("Enemy damage/range/interval/body dimensions are invalid.")
    End Sub
End Class
End Namespace
