' Describes one weapon slot's identity, attack kind, damage, ammunition and reload timing, along
' with its view settings. Validate checks the nested view first, then applies rules that differ
' between melee and ranged kinds. Copy returns a clone whose view is copied separately rather than
' shared.
Imports System.IO
Imports System.Numerics

Namespace Core.Components
''' <summary>Dedicated inventory/ammunition/firing state for one weapon inventory slot.</summary>
Public Class WeaponComponent
    Public Property Id As String = "pistol"
    Public Property DisplayName As String = "Pistol"
    Public Property AttackKind As WeaponAttackKind
    Public Property Owned As Boolean = True
    Public Property ProjectileSpeed As Single = 12.0F
    ''' <summary>Full immediate hit cone in degrees for opposed-player melee.</summary>
    Public Property MeleeArc As Single = 70.0F

    Public Property Damage As Single = 25.0F
    Public Property Range As Single = 20.0F
    ''' <summary>Seconds required between hitscan shots.</summary>
    Public Property ShotInterval As Single = 0.25F
    Public Property MagazineCapacity As Integer = 12
    Public Property MagazineAmmo As Integer = 12
    Public Property ReserveAmmo As Integer = 36
    Public Property MaximumReserveAmmo As Integer = 120
    Public Property ReloadDuration As Single = 1.2F
    Public Property View As New WeaponViewComponent()

    Public Sub Validate()
        If View Is Nothing Then Throw New InvalidDataException("Weapon view settings are missing.")
        View.Validate()
        If Not ValidId(Id) OrElse String.IsNullOrWhiteSpace(DisplayName) OrElse DisplayName.Length > 40 OrElse
           Not [Enum].IsDefined(Of WeaponAttackKind)(AttackKind) OrElse Not Single.IsFinite(ProjectileSpeed) OrElse ProjectileSpeed < 1.0F OrElse ProjectileSpeed > 100.0F OrElse
           Not Single.IsFinite(MeleeArc) OrElse MeleeArc < 10.0F OrElse MeleeArc > 180.0F Then Throw New InvalidDataException("Weapon needs a stable ID, name, attack kind, projectile speed of 1–100 and melee arc of 10–180 degrees.")
        If AttackKind = WeaponAttackKind.Melee Then
            ' Melee weapons must have every ammunition count at zero and a Range of at most 5. The
            ' shared check further down still requires that Range to be above zero.
            If MagazineCapacity <> 0 OrElse MagazineAmmo <> 0 OrElse ReserveAmmo <> 0 OrElse MaximumReserveAmmo <> 0 OrElse Range > 5.0F Then Throw New InvalidDataException("Melee weapons use no ammunition and have a reach of at most 5 units.")
        ElseIf MagazineCapacity < 1 OrElse MagazineCapacity > 1000 Then
            Throw New InvalidDataException("Ranged weapons need a magazine of 1–1000 rounds.")
        End If
        ' This check runs for both kinds, so a melee weapon's zeros pass: 0 ≤ 0 ≤ 0 for both the
        ' magazine and the reserve.
        If MagazineAmmo < 0 OrElse MagazineAmmo > MagazineCapacity OrElse MaximumReserveAmmo < 0 OrElse MaximumReserveAmmo > 100000 OrElse
           ReserveAmmo < 0 OrElse ReserveAmmo > MaximumReserveAmmo OrElse Not Single.IsFinite(ReloadDuration) OrElse ReloadDuration < 0.1F OrElse ReloadDuration > 30! Then
            Throw New InvalidDataException("Weapon needs a magazine of 1–1000 rounds, valid starting/reserve ammunition, and a reload duration of 0.1–30 seconds.")
        End If
        ' Range is capped at 100 here for all weapons, and the melee branch above tightens it to
        ' 5.
        If Not Single.IsFinite(Damage) OrElse Damage <= 0.0F OrElse Not Single.IsFinite(Range) OrElse Range <= 0.0F OrElse Range > 100.0F OrElse Not Single.IsFinite(ShotInterval) OrElse ShotInterval < 0.05F Then
            Throw New InvalidDataException("Weapon damage/range/shot interval are invalid.")
        End If
    End Sub

    Public Shared Function ValidId(value As String) As Boolean
        ' Accepts 1–32 characters made up of lowercase ASCII letters, digits, underscores and
        ' hyphens. For example, "rifle_2" passes, while "Rifle 2" fails on both the capital letter
        ' and the space.
        Return value IsNot Nothing AndAlso value.Length >= 1 AndAlso value.Length <= 32 AndAlso value.All(Function(c) (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "_"c OrElse c = "-"c)
    End Function

    Public Function Copy() As WeaponComponent
        ' MemberwiseClone copies every field shallowly. That is enough for the value and string
        ' properties, but it would leave both weapons sharing one View, so the next line replaces
        ' the view with its own copy.
        Dim result As WeaponComponent = CType(MemberwiseClone(), WeaponComponent)
        result.View = View.Copy()
        Return result
    End Function
End Class
End Namespace
