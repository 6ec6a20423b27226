Namespace Core.Components
    ''' <summary>Selects how a friendly NPC behaves.</summary>
    Public Enum NpcMode
        ''' <summary>Holds still without attempting movement.</summary>
        Idle
        ''' <summary>Patrols between authored waypoints.</summary>
        Wander
        ''' <summary>Faces the player without translating.</summary>
        Watch
        ''' <summary>Retreats from the player while watching.</summary>
        Flee
    End Enum

    ''' <summary>Selects optional player-prompted interaction for friendly NPCs.</summary>
    Public Enum NpcReaction
        ''' <summary>Does not respond to player interaction.</summary>
        Ignore
        ''' <summary>Turns to face the player when addressed.</summary>
        Face
        ''' <summary>Faces the player and withdraws for a timed interval.</summary>
        Flee
    End Enum
End Namespace
