' Turns XInput controller state into per-frame gameplay input. XInputGamepadSource reads one of
' four slots into a GamepadSnapshot. GamepadInput.Poll finds a connected pad by scanning every two
' seconds, applies dead zones to the sticks, and turns the triggers into buttons. It then fills a
' GamepadFrame with movement, look, menu presses, and held or newly pressed bound actions. After a
' connection, a settings change, or any poll that refuses input, Poll withholds input until the
' pad is fully neutral, so a button held beforehand is not read as a new press.
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports Vortice.XInput

Namespace Core.Runtime
    Public Structure GamepadSnapshot
        Public Property Connected As Boolean
        Public Property Buttons As GamepadControl
        Public Property LeftX As Short
        Public Property LeftY As Short
        Public Property RightX As Short
        Public Property RightY As Short
        Public Property LeftTrigger As Byte
        Public Property RightTrigger As Byte
    End Structure
    Public NotInheritable Class XInputGamepadSource
        Implements IGamepadSource
        ''' <summary>
        ''' Set once the XInput library or entry point cannot be reached, or the platform lacks
        ''' support. From then on every Read returns the default snapshot (Connected False) without
        ''' calling XInput again.
        ''' </summary>
        Private _unavailable As Boolean
        Public Function Read(controllerIndex As Integer) As GamepadSnapshot Implements IGamepadSource.Read
            If controllerIndex < 0 OrElse controllerIndex > 3 Then Throw New ArgumentOutOfRangeException(NameOf(controllerIndex))
            If _unavailable Then Return Nothing
            Try
                Dim state As State
                If Not XInput.GetState(CUInt(controllerIndex), state) Then Return Nothing
                Dim pad = state.Gamepad
                Return New GamepadSnapshot With {.Connected = True, .Buttons = CType(pad.Buttons, GamepadControl), .LeftX = pad.LeftThumbX, .LeftY = pad.LeftThumbY, .RightX = pad.RightThumbX, .RightY = pad.RightThumbY, .LeftTrigger = pad.LeftTrigger, .RightTrigger = pad.RightTrigger}
            Catch ex As DllNotFoundException
                _unavailable = True : Return Nothing
            Catch ex As EntryPointNotFoundException
                _unavailable = True : Return Nothing
            Catch ex As PlatformNotSupportedException
                _unavailable = True : Return Nothing
            End Try
        End Function
    End Class
    ''' <summary>
    ''' Holds the result of one Poll. ControllerIndex stays -1 when no pad is in use, and the action
    ''' sets are filled only through Add.
    ''' </summary>
    Public Class GamepadFrame
        Public Property ControllerIndex As Integer = -1
        Public Property Disconnected As Boolean
        Public Property WaitingForNeutral As Boolean
        Public Property Move As Vector2
        Public Property Look As Vector2
        Public Property PausePressed As Boolean
        Public Property ConfirmPressed As Boolean
        Public Property MenuUpPressed As Boolean
        Public Property MenuDownPressed As Boolean
        Private ReadOnly _held As New HashSet(Of GameAction)()
        Private ReadOnly _pressed As New HashSet(Of GameAction)()
        Public Function IsHeld(action As GameAction) As Boolean
            Return _held.Contains(action)
        End Function
        Public Function IsPressed(action As GameAction) As Boolean
            Return _pressed.Contains(action)
        End Function
        Friend Sub Add(action As GameAction, pressed As Boolean)
            _held.Add(action)
            If pressed Then _pressed.Add(action)
        End Sub
        ''' <summary>
        ''' Pressed actions need no separate check, because Add also puts every pressed action in
        ''' the held set.
        ''' </summary>
        Public ReadOnly Property HasInput As Boolean
            Get
                Return Move <> Vector2.Zero OrElse Look <> Vector2.Zero OrElse _held.Count > 0 OrElse PausePressed OrElse ConfirmPressed OrElse MenuUpPressed OrElse MenuDownPressed
            End Get
        End Property
    End Class
    Public NotInheritable Class GamepadInput
        Private ReadOnly _source As IGamepadSource
        Private _settings As GamepadSettings
        Private _controllerIndex As Integer = -1
        Private _scanRemaining As Single
        Private _armed As Boolean
        ''' <summary>
        ''' Holds the button mask from the last armed poll, so that a press is a button that was up
        ''' then and is down now.
        ''' </summary>
        Private _previous As GamepadControl
        Public Sub New(Optional source As IGamepadSource = Nothing, Optional settings As GamepadSettings = Nothing)
            _source = If(source, New XInputGamepadSource())
            UpdateSettings(If(settings, New GamepadSettings()))
        End Sub
        Public Sub UpdateSettings(settings As GamepadSettings)
            ' Keeps a copy of the settings, drops the tracked pad and zeroes the timer, so the
            ' next Poll rescans at once under the new settings.
            settings.Validate() : _settings = settings.Copy() : _controllerIndex = -1 : _scanRemaining = 0.0F : RequireNeutral()
        End Sub
        Public Sub RequireNeutral()
            _armed = False : _previous = GamepadControl.None
        End Sub
        Public Shared Function Stick(x As Short, y As Short, deadZone As Single) As Vector2
            If Not Single.IsFinite(deadZone) OrElse deadZone < 0.0F OrElse deadZone >= 1.0F Then Throw New ArgumentOutOfRangeException(NameOf(deadZone))
            ' Negative raw values are divided by 32768 and positive ones by 32767, so both
            ' extremes map to exactly -1 and 1.
            Dim value As New Vector2(CSng(x) / If(x < 0, 32768.0F, 32767.0F), CSng(y) / If(y < 0, 32768.0F, 32767.0F)), size = value.Length()
            If size <= deadZone Then Return Vector2.Zero
            ' Rescales so that the dead-zone edge maps to 0 and full deflection to 1, keeping the
            ' direction. With a dead zone of 0.2, a length of 0.6 becomes 0.5, and a diagonal of
            ' length 1.41 is capped at 1.
            Return value * ((Math.Min(1.0F, size) - deadZone) / ((1.0F - deadZone) * size))
        End Function
        Public Function Poll(elapsedSeconds As Single, acceptsInput As Boolean) As GamepadFrame
            Dim frame As New GamepadFrame()
            If Not _settings.Enabled Then Return frame
            ' Non-finite or non-positive times count as zero, so they never advance the rescan
            ' timer.
            Dim elapsed = If(Single.IsFinite(elapsedSeconds) AndAlso elapsedSeconds > 0.0F, elapsedSeconds, 0.0F), state As GamepadSnapshot
            If _controllerIndex >= 0 Then
                state = _source.Read(_controllerIndex)
                If Not state.Connected Then
                    _controllerIndex = -1 : _scanRemaining = 0.0F : RequireNeutral() : frame.Disconnected = True : Return frame
                End If
            Else
                _scanRemaining -= elapsed
                ' No slot is read between scans. The timer restarts at two seconds on every scan,
                ' whether or not a pad is found.
                If _scanRemaining > 0.0F Then Return frame
                _scanRemaining = 2.0F
                For index = 0 To 3
                    ' A configured index of -1 takes the first connected slot; any other value
                    ' tries only that slot.
                    If (_settings.ControllerIndex = -1 OrElse _settings.ControllerIndex = index) Then
                        state = _source.Read(index)
                        If state.Connected Then
                            _controllerIndex = index : RequireNeutral() : Exit For
                        End If
                    End If
                Next
                If _controllerIndex < 0 Then Return frame
            End If
            frame.ControllerIndex = _controllerIndex
            Dim move = Stick(state.LeftX, state.LeftY, _settings.MoveDeadZone), look = Stick(state.RightX, state.RightY, _settings.LookDeadZone), buttons = state.Buttons
            ' A trigger counts as a button once it passes the threshold fraction of its 0 to 255
            ' range, so it can be bound like any other button.
            If state.LeftTrigger / 255.0F > _settings.TriggerThreshold Then buttons = buttons Or GamepadControl.LeftTrigger
            If state.RightTrigger / 255.0F > _settings.TriggerThreshold Then buttons = buttons Or GamepadControl.RightTrigger
            If Not acceptsInput Then RequireNeutral()
            ' While the pad is unarmed the frame carries no input. Arming needs input to be
            ' accepted, no buttons down and both sticks inside their dead zones. Even the arming
            ' poll reports nothing, so input starts on the next poll.
            If Not _armed Then
                _armed = acceptsInput AndAlso buttons = 0 AndAlso move = Vector2.Zero AndAlso look = Vector2.Zero
                frame.WaitingForNeutral = Not _armed : Return frame
            End If
            ' For example, with A held on the last poll and A plus Start held now, pressed holds
            ' only Start.
            Dim pressed = CType(buttons And Not _previous, GamepadControl) : _previous = buttons
            frame.PausePressed = (pressed And GamepadControl.Start) <> 0
            frame.ConfirmPressed = (pressed And GamepadControl.A) <> 0
            frame.MenuUpPressed = (pressed And GamepadControl.DPadUp) <> 0
            frame.MenuDownPressed = (pressed And GamepadControl.DPadDown) <> 0
            For Each binding In _settings.Buttons
                ' A binding of None (0) is skipped. A bound action is held while its button is
                ' down, and counts as pressed only on the poll where the button went down.
                If binding.Value <> 0 AndAlso (buttons And binding.Value) <> 0 Then frame.Add(binding.Key, (pressed And binding.Value) <> 0)
            Next
            move.X += Axis(frame, GameAction.StrafeRight, GameAction.StrafeLeft)
            move.Y += Axis(frame, GameAction.MoveForward, GameAction.MoveBackward)
            ' Digital bindings add to the stick, so a component can pass 1. Stick (0.8, 0) plus
            ' strafe right gives (1.8, 0), which is scaled back to (1, 0).
            If move.LengthSquared() > 1.0F Then move = Vector2.Normalize(move)
            look.X = Math.Clamp(look.X + Axis(frame, GameAction.TurnRight, GameAction.TurnLeft), -1.0F, 1.0F)
            ' Inversion applies only to the stick. The LookUp and LookDown buttons keep their
            ' direction, and each look axis is clamped on its own rather than normalized.
            look.Y = Math.Clamp(look.Y * If(_settings.InvertY, -1.0F, 1.0F) + Axis(frame, GameAction.LookUp, GameAction.LookDown), -1.0F, 1.0F)
            frame.Move = move : frame.Look = look
            Return frame
        End Function
        Private Shared Function Axis(frame As GamepadFrame, positive As GameAction, negative As GameAction) As Single
            ' Holding both opposing actions cancels out to 0.
            Return (If(frame.IsHeld(positive), 1.0F, 0.0F)) - (If(frame.IsHeld(negative), 1.0F, 0.0F))
        End Function
    End Class
End Namespace
