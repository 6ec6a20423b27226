' Turns input frames into player movement and combat actions. When no world is active, Submit
' hands a frame straight to the receiver; otherwise it dispatches the frame into the active world.
' Update reads the receiver's latest frame once per new sequence number and drives the player
' controller and the combat session in a fixed order.
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Input

Namespace Core.Runtime
''' <summary>Records this frame's gameplay actions for the game world, then gives this receiver the same immutable frame to integrate.</summary>
Public NotInheritable Class PlayerInputSystem
    Implements ISystem

    Private ReadOnly _runtime As EngineRuntime
    Private ReadOnly _combat As CombatSession
    Private ReadOnly _player As GridPlayerController
    ''' <summary>
    ''' Sequence of the last frame taken; frames with sequence 0 or with no newer sequence are
    ''' skipped, so each frame is applied at most once.
    ''' </summary>
    Private _sequence As Long

    Public ReadOnly Property Receiver As InputReceiverComponent

    Public Sub New(runtime As EngineRuntime, player As GridPlayerController, combat As CombatSession)
        _runtime = runtime
        _player = player
        _combat = combat
        Receiver = New InputReceiverComponent("Player")
        ' The combat session is attached to the same receiver this system reads in Update.
        combat.AttachInputReceiver(Receiver)
    End Sub

    Public Sub Submit(frame As InputActionFrame)
        If _runtime.Worlds.ActiveWorld Is Nothing Then
            ' A disabled receiver is given the empty frame instead, which drops any held actions.
            Receiver.Receive(If(Receiver.Enabled, frame, InputActionFrame.Empty))
            Return
        End If
        InputActionDispatcher.Dispatch(_runtime.Worlds.ActiveWorld.World, Receiver.Context, frame)
    End Sub

    Public Sub Clear()
        Receiver.Receive(InputActionFrame.Empty)
        If _runtime.Worlds.ActiveWorld IsNot Nothing Then InputActionDispatcher.Clear(_runtime.Worlds.ActiveWorld.World)
    End Sub

    Public Sub Update(elapsed As Single) Implements ISystem.Update
        Dim frame = Receiver.Frame
        ' The sequence is stored before the pause, death and elapsed checks, so a frame that
        ' arrives while paused is consumed and not replayed later.
        If frame.Sequence = 0 OrElse frame.Sequence <= _sequence Then Exit Sub
        _sequence = frame.Sequence
        If Not Receiver.Enabled OrElse _runtime.IsPaused OrElse _combat.IsDead OrElse _combat.IsComplete OrElse Not Single.IsFinite(elapsed) OrElse elapsed <= 0 Then Exit Sub
        ' Clamps the step to 0.1 s; a 0.5 s hitch advances movement and combat by only 0.1 s.
        Dim tick = Math.Min(elapsed, 0.1F)
        _player.LookDegrees(frame("LookDeltaX").Value, frame("LookDeltaY").Value)
        ' A stair is tried first, and the portal in the same direction only when no stair is used.
        If frame("StairUp").Pressed AndAlso Not _player.TryUseStair(1) Then _player.TryUsePortal(1)
        If frame("StairDown").Pressed AndAlso Not _player.TryUseStair(-1) Then _player.TryUsePortal(-1)

        If frame("PreviousWeapon").Pressed Then _combat.CycleWeapon(-1)
        If frame("NextWeapon").Pressed Then _combat.CycleWeapon(1)
        ' This relies on the eight slot actions being consecutive GameAction values starting at
        ' Weapon1.
        For slot = 0 To 7
            If frame(CType(GameAction.Weapon1 + slot, GameAction).ToString).Pressed Then _combat.TrySelectWeaponSlot(slot)
        Next
        If frame("Reload").Pressed Then _combat.TryReload()

        _player.StepMovement(Axis(frame, GameAction.MoveForward, GameAction.MoveBackward), Axis(frame, GameAction.StrafeRight, GameAction.StrafeLeft), Axis(frame, GameAction.TurnRight, GameAction.TurnLeft), Axis(frame, GameAction.LookUp, GameAction.LookDown), tick, frame("Run").IsDown)
        _combat.Advance(tick)
        ' Fire is attempted while the button is held or on the frame it is pressed, after combat
        ' has advanced.
        If Not frame("Fire").IsDown AndAlso Not frame("Fire").Pressed Then Exit Sub
        _combat.TryFire()
    End Sub

    Private Shared Function Axis(frame As InputActionFrame, positive As GameAction, negative As GameAction) As Single
        ' Positive minus negative: forward 1 with backward 1 gives 0, and forward alone gives 1.
        Return frame(positive.ToString).Value - frame(negative.ToString).Value
    End Function
End Class
End Namespace
