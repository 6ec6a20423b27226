Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Runtime

Namespace Core.Physics
    ''' <summary>Classification of entities taking part in the physics world.</summary>
    <Flags>
    Public Enum PhysicsActorKind
        ''' <summary>
        ''' Each kind is its own bit, so kinds combine with Or; All is 15, and a new kind stays
        ''' outside All unless added to it.
        ''' </summary>
        None = 0
        ''' <summary>The player that you control.</summary>
        Player = 1
        ''' <summary>An enemy actor.</summary>
        Enemy = 2
        ''' <summary>Pushables</summary>
        Crate = 4
        ''' <summary>A static body.</summary>
        FixedBody = 8
        ''' <summary>Everything in the physics world that can overlap with a trigger.</summary>
        All = Player Or Enemy Or Crate Or FixedBody
    End Enum

    ''' <summary>An entity taking part in the physics world.</summary>
    Public Structure PhysicsActor
        ''' <summary>The owning entity.</summary>
        Public Entity As Entity
        ''' <summary>Actor classification.</summary>
        Public Kind As PhysicsActorKind
        ''' <summary>The actor's physics body.</summary>
        Public Body As ActorBody
    End Structure
End Namespace
