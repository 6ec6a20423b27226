' Stores a magazine and reserve round count pair, and the constructor rejects any out-of-range
' value.
Option Strict On
Option Explicit On


Namespace Core.Runtime
''' <summary>Immutable ammunition snapshot.</summary>
Public Structure WeaponAmmunition
    ''' <summary>Rounds currently available in the magazine.</summary>
    Public ReadOnly Property Magazine As Integer

    ''' <summary>Reserve rounds.</summary>
    Public ReadOnly Property Reserve As Integer

    Public Sub New(magazine As Integer, reserve As Integer)
        ' Bounds are inclusive: magazine 0–1000 and reserve 0–100000, so 1000 and 100000 pass
        ' while -1 or 1001 throws.
        If magazine < 0 OrElse magazine > 1000 OrElse reserve < 0 OrElse reserve > 100000 Then Throw New ArgumentOutOfRangeException(NameOf(magazine), "Invalid ammunition snapshot.")
        _Magazine = magazine
        _Reserve = reserve
    End Sub
End Structure
End Namespace
