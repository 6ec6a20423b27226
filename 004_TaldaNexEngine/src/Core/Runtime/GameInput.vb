' Defines the abstract game actions, the gamepad control bit flags and a per-controller gamepad
' read contract. GameAction values run from zero in declaration order. Each GamepadControl value
' is a single bit, so values combine, and A held with the right trigger is 4096 Or 131072 =
' 135168.
Namespace Core.Runtime
    ''' <summary>Abstract game actions consumed by engine systems.</summary>
    Public Enum GameAction
        MoveForward
        MoveBackward
        StrafeLeft
        StrafeRight
        TurnLeft
        TurnRight
        LookUp
        LookDown
        StairUp
        StairDown
        Fire
        Reload
        PreviousWeapon
        NextWeapon
        Weapon1
        Weapon2
        Weapon3
        Weapon4
        Weapon5
        Weapon6
        Weapon7
        Weapon8
        Run
    End Enum

    ''' <summary>Gamepad buttons and triggers.</summary>
    <Flags>
    Public Enum GamepadControl
        None = 0
        DPadUp = 1
        DPadDown = 2
        DPadLeft = 4
        DPadRight = 8
        Start = 16
        Back = 32
        LeftStick = 64
        RightStick = 128
        LeftShoulder = 256
        RightShoulder = 512
        ''' <summary>
        ''' Bits 1024 and 2048 are left unassigned between RightShoulder and A.
        ''' </summary>
        A = 4096
        B = 8192
        X = 16384
        Y = 32768
        LeftTrigger = 65536
        RightTrigger = 131072
    End Enum

    ''' <summary>
    ''' Reads the state of one controller, chosen by index, as a GamepadSnapshot.
    ''' </summary>
    Public Interface IGamepadSource
        Function Read(controllerIndex As Integer) As GamepadSnapshot
    End Interface
End Namespace
