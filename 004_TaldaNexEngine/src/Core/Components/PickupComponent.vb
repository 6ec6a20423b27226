' Describes a collectible's kind, key name, amount, pickup radius, collected flag and optional
' weapon ID; Validate applies the rules that depend on the kind.
Namespace Core.Components
Public Class PickupComponent
    Public Property Kind As PickupKind
    Public Property Key As String = "gold"
    Public Property Amount As Single = 25
    Public Property Radius As Single = 0.35F
    Public Property Collected As Boolean
    ''' <summary>Weapon grant ID. Empty means the equipped weapon (ammo pickups only).</summary>
    Public Property WeaponId As String = ""

    Public Sub Validate()
        ' AndAlso binds tighter than OrElse, so this throws when WeaponId is Nothing, when it is
        ' nonempty and fails WeaponComponent.ValidId, or when a Weapon pickup leaves it empty.
        If WeaponId Is Nothing OrElse WeaponId <> "" AndAlso Not WeaponComponent.ValidId(WeaponId) OrElse (Kind = PickupKind.Weapon AndAlso WeaponId = "") Then Throw New IO.InvalidDataException("Weapon pickups need a weapon ID; ammo may target a weapon ID or the equipped weapon.")
        If Kind = PickupKind.Ammo OrElse Kind = PickupKind.Weapon Then
            ' Only Ammo and Weapon amounts must be whole: 12.5 fails because its truncation is 12.
            ' The lower bound of 1 comes from the Amount <= 0 test below.
            If Not Single.IsFinite(Amount) OrElse Amount <> MathF.Truncate(Amount) OrElse Amount > 100000 Then Throw New IO.InvalidDataException("Ammo/weapon pickup amount must be a whole number of rounds between 1 and 100000.")
        End If
        ' This applies to every kind: Radius must lie in (0, 1], and only Key pickups need a
        ' nonblank Key.
        If Not [Enum].IsDefined(Kind) OrElse Not Single.IsFinite(Amount) OrElse
           Amount <= 0 OrElse Not Single.IsFinite(Radius) OrElse Radius <= 0 OrElse
           Radius > 1 OrElse (Kind = PickupKind.Key AndAlso String.IsNullOrWhiteSpace(Key)) Then
            Throw New IO.InvalidDataException("Pickup kind, amount, radius, or key is invalid.")
        End If
    End Sub
End Class
End Namespace
