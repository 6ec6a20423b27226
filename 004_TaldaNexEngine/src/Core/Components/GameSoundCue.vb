' Lists the one-shot gameplay sound cues, numbered from zero in declaration order, so Fire is 0
' and SwitchComplete is 15.
Namespace Core.Components
    ''' <summary>A one-shot gameplay sound cue.</summary>
    Public Enum GameSoundCue
        Fire
        EmptyFire
        ReloadStart
        ReloadComplete
        SurfaceImpact
        EnemyHit
        EnemyDeath
        EnemyFire
        PlayerHurt
        PlayerDeath
        Pickup
        DoorOpen
        Checkpoint
        LevelComplete
        Footstep
        SwitchComplete
    End Enum
End Namespace
