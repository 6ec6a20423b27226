' Enumerates visual combat effect categories, numbered from zero, so PlayerTracer is 0 and
' MeleeRecovery is 7.
Namespace Core.Runtime
    ''' <summary>Visual combat effect categories.</summary>
    Public Enum CombatEffectKind
        PlayerTracer
        EnemyTracer
        SurfaceImpact
        EnemyImpact
        EnemyMuzzle
        Projectile
        MeleeSwing
        MeleeRecovery
    End Enum
End Namespace
