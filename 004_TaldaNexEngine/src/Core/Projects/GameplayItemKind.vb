Namespace Core.Projects
    ''' <summary>Every content category that can be authored into a level entity's record.</summary>
    Public Enum GameplayItemKind
        ''' <summary>
        ''' Values follow declaration order from zero; inserting a member renumbers every member
        ''' after it.
        ''' </summary>
        PlayerSpawn
        Enemy
        HealthPickup
        KeyPickup
        Door
        ExitTrigger
        Checkpoint
        AmmoPickup
        PhysicsCrate
        SolidBlock
        MovingPlatform
        PressurePlate
        NPC
        Entity
        WeaponPickup
        PointLight
        SpotLight
        DirectionalLight
        ArmorPickup
        ReverbZone
        AmbientSound
    End Enum

End Namespace
