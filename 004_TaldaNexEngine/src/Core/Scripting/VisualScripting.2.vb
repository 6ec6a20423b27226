' Defines the value types and selector enums that visual scripts work with. ScriptHealthChange
' pairs an entity with its health before and after a change. The enums choose an actor class,
' which entity a node refers to, an arithmetic operator, a node kind, a readable property and a
' value's type. Every enum numbers from zero in declaration order.
Imports TaldaNex.Engine.Core.ECS

Namespace Core.Scripting
    ''' <summary>A change to an entity's health seen by scripts.</summary>
    Public Structure ScriptHealthChange
        Public Entity As Entity
        Public Before As Single
        ''' <summary>
        ''' A hit that takes health from 50 to 35 is carried as Before 50 and After 35, so the
        ''' change is After minus Before, which is -15.
        ''' </summary>
        Public After As Single
    End Structure

    Public Enum VisualActor
        Player
        Enemy
        Crate
    End Enum

    Public Enum VisualEntity
        Self
        Player
        OtherActor
        Binding
    End Enum

    Public Enum VisualMath
        Add
        Subtract
        Multiply
        Divide
        Minimum
        Maximum
    End Enum

    ''' <summary>
    ''' OnStart is 0 and ShowScreen is 39, so inserting a member shifts the numeric value of every
    ''' later kind.
    ''' </summary>
    Public Enum VisualNodeKind
        OnStart
        OnUpdate
        OnTriggerEnter
        OnTriggerStay
        OnTriggerExit
        OnStop
        StateEquals
        StateAtLeast
        HasKey
        HealthBelow
        ActorKind
        SetState
        AddToState
        ClearState
        OpenDoor
        CloseDoor
        OnSignal
        SignalName
        CaptureSignal
        SendSignal
        EntityExists
        ReadProperty
        CalculateState
        Damage
        Heal
        AddAmmo
        GiveKey
        TakeKey
        ShowSprite
        HideSprite
        MoveSprite
        PositionSprite
        SizeSprite
        Message
        PlaySound
        PlayAnimation
        PauseAnimation
        ResumeAnimation
        ResetAnimation
        ShowScreen
    End Enum

    ''' <summary>
    ''' Health is 0 and AnimationPlaying is 14.
    ''' </summary>
    Public Enum VisualProperty
        Health
        MaximumHealth
        Ammo
        Magazine
        MaximumAmmo
        X
        Y
        Elevation
        Yaw
        Visible
        Size
        DoorOpen
        Animation
        AnimationTime
        AnimationPlaying
    End Enum

    Public Enum VisualValueKind
        BooleanValue
        NumberValue
        TextValue
    End Enum
End Namespace
