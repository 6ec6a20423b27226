Option Strict On
Option Explicit On


Namespace Core.Runtime
''' <summary>Serializable ammunition state for one selectable weapon.</summary>
Public Class WeaponAmmoState
    ''' <summary>Stable weapon identifier.</summary>
    Property Id As String

    ''' <summary>Rounds currently in the magazine.</summary>
    Property Magazine As Integer

    ''' <summary>Reserve rounds.</summary>
    Property Reserve As Integer

    Public Function Copy() As WeaponAmmoState
        ' A shallow clone is enough because the fields are a string and two integers.
        Return DirectCast(MemberwiseClone(), WeaponAmmoState)
    End Function
End Class

''' <summary>Serializable selected-weapon loadout and ammo.</summary>
Public Class WeaponInventorySnapshot
    ''' <summary>Stable selected weapon identifier.</summary>
    Property SelectedWeaponId As String

    ''' <summary>Owned slots in inventory order.</summary>
    Property Owned As New List(Of WeaponAmmoState)

    ''' <summary>Reject invalid or duplicate authored state.</summary>
    Public Sub Validate()
        ' A missing list, an empty list or more than 8 weapons is rejected.
        If Owned Is Nothing OrElse Owned.Count < 1 OrElse Owned.Count > 8 Then Throw New IO.InvalidDataException("Saved weapon inventory must contain 1–8 weapons.")
        Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
        For Each state In Owned
            ' Ordinal comparison treats IDs differing only in case as distinct.
            If state Is Nothing OrElse Not Components.WeaponComponent.ValidId(state.Id) OrElse Not ids.Add(state.Id) Then Throw New IO.InvalidDataException("Saved weapon IDs must be valid and unique.")
            ' The object is built only for its range check, which throws
            ' ArgumentOutOfRangeException rather than InvalidDataException.
            Dim validated As New WeaponAmmunition(state.Magazine, state.Reserve)
        Next
        ' The selection must name one of the owned entries.
        If Not ids.Contains(SelectedWeaponId) Then Throw New IO.InvalidDataException("Saved equipped weapon is not owned.")
    End Sub

    ''' <summary>Create a defensive copy.</summary>
    Public Function Copy() As WeaponInventorySnapshot
        ' Each owned entry is cloned, so editing the copy leaves this snapshot unchanged.
        Return New WeaponInventorySnapshot With {.SelectedWeaponId = SelectedWeaponId, .Owned = Owned.Select(Function(item) item.Copy()).ToList()}
    End Function
End Class
End Namespace
