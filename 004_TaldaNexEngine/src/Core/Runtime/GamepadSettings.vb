' Holds gamepad options with defaults, range validation and display labels for controls. Buttons
' maps every GameAction to one GamepadControl. DefaultButtons fills that map, and Validate
' requires one entry per action, with no control other than None used twice and Start never used.
' IsBindable gives the per-control rule Validate uses, Copy produces an instance whose binding map
' is separate, and Label turns controls into display text.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports TaldaNex.Engine.Core.Components

Namespace Core.Runtime

    Public Class GamepadSettings
        Public Property Enabled As Boolean = True
        ''' <summary>
        ''' Validate accepts -1 (automatic) or 0 to 3, which its message presents as controllers 1
        ''' to 4.
        ''' </summary>
        Public Property ControllerIndex As Integer = -1
        Public Property MoveDeadZone As Single = 0.24F
        Public Property LookDeadZone As Single = 0.265F
        Public Property TriggerThreshold As Single = 0.12F
        Public Property LookSpeed As Single = 150.0F
        Public Property InvertY As Boolean
        ''' <summary>
        ''' Each instance gets a freshly built dictionary, so instances never share one binding map.
        ''' </summary>
        Public Property Buttons As Dictionary(Of GameAction, GamepadControl) = DefaultButtons()

        Private Shared Function DefaultButtons() As Dictionary(Of GameAction, GamepadControl)
            ' Every enum value starts as None, so the map has exactly one entry per action, which
            ' Validate's count check needs. Actions not assigned below stay unassigned.
            Dim defaults = [Enum].GetValues(Of GameAction)().ToDictionary(Function(action) action, Function(action) GamepadControl.None)
            defaults(GameAction.Fire) = GamepadControl.RightTrigger
            defaults(GameAction.Reload) = GamepadControl.X
            defaults(GameAction.PreviousWeapon) = GamepadControl.LeftShoulder
            defaults(GameAction.NextWeapon) = GamepadControl.RightShoulder
            defaults(GameAction.StairUp) = GamepadControl.DPadUp
            defaults(GameAction.StairDown) = GamepadControl.DPadDown
            defaults(GameAction.Run) = GamepadControl.LeftStick
            Return defaults
        End Function

        Public Shared Function IsBindable(control As GamepadControl) As Boolean
            ' IsDefined rejects numbers outside the enum, such as an out-of-range integer read
            ' from JSON. Start is excluded because it is reserved for pause.
            Return [Enum].IsDefined(control) AndAlso control <> GamepadControl.Start
        End Function

        Public Sub Validate()
            If ControllerIndex < -1 OrElse ControllerIndex > 3 Then
                Throw New InvalidDataException("Controller must be Automatic or 1–4.")
            End If
            ' Both dead zones must be finite and lie in [0.05, 0.5]; the defaults 0.24 and 0.265
            ' fall inside.
            If Not Single.IsFinite(MoveDeadZone) OrElse MoveDeadZone < 0.05F OrElse MoveDeadZone > 0.5F OrElse Not Single.IsFinite(LookDeadZone) OrElse LookDeadZone < 0.05F OrElse LookDeadZone > 0.5F Then
                Throw New InvalidDataException("Stick dead zones must be between 5% and 50%.")
            End If
            If Not Single.IsFinite(TriggerThreshold) OrElse TriggerThreshold < 0.05F OrElse TriggerThreshold > 0.9F Then
                Throw New InvalidDataException("Trigger threshold must be between 5% and 90%.")
            End If
            If Not Single.IsFinite(LookSpeed) OrElse LookSpeed < 30.0F OrElse LookSpeed > 360.0F Then
                Throw New InvalidDataException("Gamepad look speed must be between 30 and 360 degrees per second.")
            End If
            Dim actions = [Enum].GetValues(Of GameAction)()
            Dim used = New HashSet(Of GamepadControl)()
            ' An equal count, together with the per-action TryGetValue below, means the map holds
            ' exactly the enum's actions and no extra keys.
            If Buttons Is Nothing OrElse Buttons.Count <> actions.Length Then
                Throw New InvalidDataException("Every game action needs a gamepad assignment, including Unassigned.")
            End If
            For Each action As GameAction In actions
                Dim button As GamepadControl
                ' None may repeat; any other control may appear once. If Fire and Reload both use
                ' RightTrigger, the second Add returns False and the error names whichever of the
                ' two comes later in enum order.
                If Not Buttons.TryGetValue(action, button) OrElse Not IsBindable(button) OrElse (button <> GamepadControl.None AndAlso Not used.Add(button)) Then
                    Throw New InvalidDataException($"{action} needs a unique gamepad button. Menu/Start is reserved for pause.")
                End If
            Next
        End Sub

        ''' <summary>
        ''' A new dictionary is built from Buttons so rebinding the copy leaves the original
        ''' untouched.
        ''' </summary>
        Public Function Copy() As GamepadSettings
            Return New GamepadSettings With {
                .Enabled = Enabled,
                .ControllerIndex = ControllerIndex,
                .MoveDeadZone = MoveDeadZone,
                .LookDeadZone = LookDeadZone,
                .TriggerThreshold = TriggerThreshold,
                .LookSpeed = LookSpeed,
                .InvertY = InvertY,
                .Buttons = New Dictionary(Of GameAction, GamepadControl)(Buttons)
            }
        End Function

        ''' <summary>
        ''' Named cases get friendly text. Any other control falls back to its enum name, so
        ''' GamepadControl.X shows as "X".
        ''' </summary>
        Public Shared Function Label(control As GamepadControl) As String
            Select Case control
                Case GamepadControl.None
                    Return "Unassigned"
                Case GamepadControl.Start
                    Return "Menu / Start"
                Case GamepadControl.Back
                    Return "View / Back"
                Case GamepadControl.LeftTrigger
                    Return "Left trigger (LT)"
                Case GamepadControl.RightTrigger
                    Return "Right trigger (RT)"
                Case GamepadControl.LeftShoulder
                    Return "Left bumper (LB)"
                Case GamepadControl.RightShoulder
                    Return "Right bumper (RB)"
                Case GamepadControl.LeftStick
                    Return "Left stick click"
                Case GamepadControl.RightStick
                    Return "Right stick click"
                Case GamepadControl.DPadUp
                    Return "D-pad up"
                Case GamepadControl.DPadDown
                    Return "D-pad down"
                Case GamepadControl.DPadLeft
                    Return "D-pad left"
                Case GamepadControl.DPadRight
                    Return "D-pad right"
                Case Else
                    Return control.ToString()
            End Select
        End Function
    End Class

End Namespace
