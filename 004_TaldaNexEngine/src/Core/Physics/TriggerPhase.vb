Imports TaldaNex.Engine.Core.ECS

Namespace Core.Physics
    ''' <summary>Transition state of a physics trigger overlap being detected.</summary>
    Public Enum TriggerPhase
        ''' <summary>The moment one shape begins intersecting another.</summary>
        Enter
        ''' <summary>Regular tick while the overlap remains active.</summary>
        Stay
        ''' <summary>The moment two shapes are no longer overlapping.</summary>
        [Exit]
    End Enum

End Namespace
