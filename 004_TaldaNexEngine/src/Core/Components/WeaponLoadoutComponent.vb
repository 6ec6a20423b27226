' Bundles a primary weapon, held on the entity as a separate WeaponComponent, with up to seven
' extra weapons and a selected weapon ID. Validate checks the whole set against the primary.
' Equipped resolves which weapon is active by reading both components from the ECS world. Starter,
' Melee and Projectile build default extras that begin unowned.
Namespace Core.Components
Public Class WeaponLoadoutComponent
  Public Property Weapons As List(Of WeaponComponent) = New List(Of WeaponComponent)()
  Public Property SelectedWeaponId As String = "pistol"
  ''' <summary>
  ''' The primary counts toward the loadout, so at most eight weapons are allowed in all. Its ID is
  ''' placed in the set first, so an extra that reuses the primary's ID is rejected as a duplicate.
  ''' </summary>
  Public Sub Validate(primary As WeaponComponent)
    If Weapons Is Nothing OrElse Weapons.Count > 7 OrElse Not primary.Owned Then Throw New IO.InvalidDataException("A loadout allows one owned starting weapon and up to seven additional weapons.")
    primary.Validate()
    Dim ids = New HashSet(Of String)(StringComparer.Ordinal) From {primary.Id}
    For Each weapon In Weapons
      If weapon Is Nothing Then Throw New IO.InvalidDataException("Loadout contains an empty weapon.")
      weapon.Validate()
      If Not ids.Add(weapon.Id) Then Throw New IO.InvalidDataException("Weapon IDs must be unique within a loadout.")
    Next
    ' Checked after uniqueness so that the selected ID matches exactly one weapon. For example,
    ' the default "pistol" passes only if the primary or an extra has that ID and is owned.
    If Not AllWeapons(primary).Any(Function(weapon) weapon.Id = SelectedWeaponId AndAlso weapon.Owned) Then Throw New IO.InvalidDataException("Select an owned weapon from the loadout.")
  End Sub
  Public Function AllWeapons(primary As WeaponComponent) As WeaponComponent()
    Return {primary}.Concat(Weapons).ToArray()
  End Function
  ''' <summary>
  ''' Returns Nothing if the entity has no primary weapon. Without a loadout, or when the selection
  ''' is the primary's ID, the primary is returned. Otherwise Single needs exactly one extra with
  ''' the selected ID, which Validate ensures.
  ''' </summary>
  Public Shared Function Equipped(world As ECS.World, entity As ECS.Entity) As WeaponComponent
    Dim primary As WeaponComponent = Nothing : Dim loadout As WeaponLoadoutComponent = Nothing
    If Not world.TryGetComponent(entity, primary) Then Return Nothing
    If world.TryGetComponent(entity, loadout) AndAlso loadout.SelectedWeaponId <> primary.Id Then Return loadout.Weapons.Single(Function(item) item.Id = loadout.SelectedWeaponId)
    Return primary
  End Function
  Public Shared Function Starter() As WeaponLoadoutComponent
    ' The selected ID keeps its default, so the primary must carry that ID for the loadout to
    ' validate.
    Return New WeaponLoadoutComponent With {.Weapons = New List(Of WeaponComponent) From {Melee(), Projectile()}}
  End Function
  Public Shared Function Melee() As WeaponComponent
    Return New WeaponComponent With {.Id = "blade", .DisplayName = "Blade", .AttackKind = WeaponAttackKind.Melee, .Owned = False, .Damage = 40.0F, .Range = 1.8F, .ShotInterval = 0.55F, .MagazineCapacity = 0, .MagazineAmmo = 0, .ReserveAmmo = 0, .MaximumReserveAmmo = 0}
  End Function
  Public Shared Function Projectile() As WeaponComponent
    Return New WeaponComponent With {.Id = "launcher", .DisplayName = "Bolt launcher", .AttackKind = WeaponAttackKind.Projectile, .Owned = False, .Damage = 60.0F, .Range = 30.0F, .ShotInterval = 0.7F, .MagazineCapacity = 4, .MagazineAmmo = 4, .ReserveAmmo = 8, .MaximumReserveAmmo = 40, .ReloadDuration = 1.8F}
  End Function
End Class
End Namespace
