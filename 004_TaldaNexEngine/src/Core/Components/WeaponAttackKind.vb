Namespace Core.Components
    ''' <summary>How a weapon delivers its attack.</summary>
    Public Enum WeaponAttackKind
        ''' <summary>
        ''' Hitscan is zero, so an unset attack kind reads as hitscan.
        ''' </summary>
        Hitscan
        Projectile
        Melee
    End Enum

End Namespace
