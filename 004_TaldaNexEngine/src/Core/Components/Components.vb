Namespace Core.Components
    ''' <summary>Which actors can activate a trigger.</summary>
    Public Enum TriggerActors
        ''' <summary>Only the player.</summary>
        Player
        ''' <summary>Only crates.</summary>
        Crates
        ''' <summary>The player or crates.</summary>
        PlayerOrCrates
        ''' <summary>Only enemies.</summary>
        Enemies
        ''' <summary>Any actor.</summary>
        AnyActor
    End Enum

    ''' <summary>
    ''' HoldOpen is zero, so an unset trigger mode holds open.
    ''' </summary>
    Public Enum TriggerMode
        ''' <summary>Stays active only while the actor remains inside.</summary>
        HoldOpen
        ''' <summary>Activates once.</summary>
        OpenOnce
    End Enum

    ''' <summary>How a door opens.</summary>
    Public Enum DoorActivation
        ''' <summary>
        ''' Proximity is zero, the default activation for a door.
        ''' </summary>
        Proximity
        Trigger
    End Enum

    ''' <summary>
    ''' Vertical is zero, the default axis for an unset platform.
    ''' </summary>
    Public Enum PlatformAxis
        Vertical
        GridX
        GridY
    End Enum

    ''' <summary>Motion type of a solid body.</summary>
    Public Enum BodyMotion
        ''' <summary>Dynamic body that can be pushed.</summary>
        Pushable = 0
        ''' <summary>Static body.</summary>
        Fixed = 1
    End Enum

    ''' <summary>
    ''' Health is zero; values follow declaration order.
    ''' </summary>
    Public Enum PickupKind
        ''' <summary>Refills player health.</summary>
        Health
        ''' <summary>Unlocks doors.</summary>
        Key
        ''' <summary>Refills the weapon's ammo reserve.</summary>
        Ammo
        ''' <summary>Equips or refills a named weapon.</summary>
        Weapon
        ''' <summary>Refills player armor.</summary>
        Armor
    End Enum
End Namespace
