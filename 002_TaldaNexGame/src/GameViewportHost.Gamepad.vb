Imports TaldaNex.Engine.Core.Runtime

Partial Public Class GameViewportHost

#Region "Optional Xbox-style controller support"
    Public Event GamepadMenuInput(frame As GamepadFrame)
    Public Event GamepadStatusChanged(status As String)
    Public ReadOnly Property IsUsingGamepad As Boolean
        Get
            Return _gamepadInUse
        End Get
    End Property
    Public ReadOnly Property GamepadControllerIndex As Integer
        Get
            Return _lastGamepadFrame.ControllerIndex
        End Get
    End Property
    Public ReadOnly Property WaitingForGamepadNeutral As Boolean
        Get
            Return _lastGamepadFrame.WaitingForNeutral
        End Get
    End Property
    Public ReadOnly Property GamepadStatus As String
        Get
            Return _gamepadStatus
        End Get
    End Property
    ''' <summary>
    ''' While set, the gamepad drives the launcher's menus instead of gameplay. Every change requires
    ''' the controller to return to neutral first, so a pressed button does not leak into the game later.
    ''' </summary>
    Public Property GamepadMenuMode As Boolean
        Get
            Return _gamepadMenuMode
        End Get
        Set(value As Boolean)
            If value = _gamepadMenuMode Then
                Return
            End If
            _gamepadMenuMode = value
            ' Every change of menu mode requires neutral again, so a button held across the switch
            ' is ignored on both sides.
            _gamepad.RequireNeutral()
            If value Then
                ' Entering menus stops raw input, frees the cursor and drops held actions and
                ' queued player input, so nothing pressed during play stays latched while menus
                ' own the controller.
                _raw.Stop()
                ReleaseMouse()
                _actions.Reset(Nothing, False)
                _playerInput.Clear()
                _hasPlayFocus = False
            End If
        End Set
    End Property
#End Region

End Class
