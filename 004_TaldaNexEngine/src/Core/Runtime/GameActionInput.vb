' Buffers key, mouse-button and mouse-motion events between frames and turns them, together with a
' gamepad snapshot, into one InputActionFrame per Capture call. Key codes map to actions through a
' reverse lookup built from the bindings. Press and release edges are held in sets and cleared by
' each Capture, so an edge seen between captures is reported once. A key or mouse button pressed
' while input is not accepted stays blocked until it is physically released. Mouse motion
' accumulates until Capture turns it into look deltas.
Option Strict On
Option Explicit On
Option Compare Binary

Imports System.Numerics
Imports TaldaNex.Engine.Core.Input

Namespace Core.Runtime
''' <summary>Converts keyboard/mouse input into validated core-input action values and framework-neutral look deltas.</summary>
Public NotInheritable Class GameActionInput
    ''' <summary>
    ''' Two extra map channels beyond the GameAction names, carrying look deltas rather than action
    ''' values.
    ''' </summary>
    Public Const LookDeltaX As String = "LookDeltaX"
    Public Const LookDeltaY As String = "LookDeltaY"
    Private Shared ReadOnly Actions As GameAction() = [Enum].GetValues(Of GameAction)()
    ''' <summary>
    ''' Capture looks up names by the action's integer value, so this array's order follows the
    ''' enum's values.
    ''' </summary>
    Private Shared ReadOnly Names As String() = Actions.Select(Function(action) action.ToString()).ToArray()
    Private ReadOnly _map As New InputActionMap(Names.Concat({LookDeltaX, LookDeltaY}))
    ''' <summary>
    ''' Holds, in order: counted held keys, keys awaiting release, key-to-action lookup, and press
    ''' and release edges since the last Capture.
    ''' </summary>
    Private ReadOnly _keys As New HashSet(Of Integer), _blocked As New HashSet(Of Integer), _reverse As New Dictionary(Of Integer, GameAction), _press As New HashSet(Of GameAction), _release As New HashSet(Of GameAction)
    Private _bindings As GameInputBindings, _mouseHeld, _mouseBlocked, _mousePressed, _mouseReleased As Boolean, _mouseX, _mouseY As Single

    Public Sub New(Optional bindings As GameInputBindings = Nothing)
        UpdateBindings(If(bindings, New GameInputBindings()))
    End Sub

    Public Sub UpdateBindings(bindings As GameInputBindings)
        ' The reverse map's Add throws if two actions share a key code. Reset then drops state
        ' recorded under the previous bindings.
        bindings.Validate() : _bindings = bindings.Copy() : _reverse.Clear()
        For Each item In _bindings.Keys : _reverse.Add(item.Value, item.Key) : Next
        Reset()
    End Sub

    ''' <summary>
    ''' Returns False only for unbound keys. A release always unblocks the key. Auto-repeat presses
    ''' are ignored because HashSet.Add returns False for a key already held.
    ''' </summary>
    Public Function SetKey(key As Integer, down As Boolean, Optional acceptsInput As Boolean = True) As Boolean
        Dim action As GameAction
        If Not _reverse.TryGetValue(key, action) Then Return False
        If Not down Then
            _blocked.Remove(key) : If _keys.Remove(key) Then _release.Add(action)
        ElseIf Not acceptsInput Then
            _blocked.Add(key)
        ElseIf Not _blocked.Contains(key) AndAlso _keys.Add(key) Then
            _press.Add(action)
        End If
        Return True
    End Function

    Public Sub SetMouseFire(down As Boolean, Optional acceptsInput As Boolean = True)
        If Not down Then
            ' A release clears the block, but a release edge is raised only if the button had
            ' counted as held.
            _mouseBlocked = False : If _mouseHeld Then _mouseReleased = True
            _mouseHeld = False
        ElseIf Not acceptsInput Then
            _mouseBlocked = True
        ElseIf Not _mouseBlocked AndAlso Not _mouseHeld Then
            _mouseHeld = True : _mousePressed = True
        End If
    End Sub

    Public Sub AddMouseMotion(x As Single, y As Single)
        ' Non-finite motion is discarded, and the running sum is clamped to ±32768 on each axis.
        If Single.IsFinite(x) AndAlso Single.IsFinite(y) Then _mouseX = Math.Clamp(_mouseX + x, -32768.0F, 32768.0F) : _mouseY = Math.Clamp(_mouseY + y, -32768.0F, 32768.0F)
    End Sub

    Public Sub ReleaseMouseFire()
        ' Any held or pending press becomes blocked until the physical button goes up, and a
        ' release edge is reported at the next Capture.
        _mouseBlocked = _mouseBlocked OrElse _mouseHeld OrElse _mousePressed : _mouseHeld = False : _mousePressed = False : _mouseReleased = True
    End Sub

    Public Sub Reset(Optional keysRequiringRelease As IEnumerable(Of Integer) = Nothing, Optional mouseRequiresRelease As Boolean = False)
        ' Keys passed in start blocked, so keys already down when the reset happens must be lifted
        ' before they count again.
        _keys.Clear() : _blocked.Clear() : _press.Clear() : _release.Clear() : _map.Reset() : If keysRequiringRelease IsNot Nothing Then _blocked.UnionWith(keysRequiringRelease)
        _mouseHeld = False : _mouseBlocked = mouseRequiresRelease : _mousePressed = False : _mouseReleased = False : _mouseX = 0 : _mouseY = 0
    End Sub

    Private Function KeyboardAxis(positive As GameAction, negative As GameAction) As Single
        ' Holding both keys gives 0, one gives +1 or -1, and neither gives 0.
        Return (If(_keys.Contains(_bindings.Keys(positive)), 1.0F, 0.0F)) - (If(_keys.Contains(_bindings.Keys(negative)), 1.0F, 0.0F))
    End Function

    Public Function Capture(pad As GamepadFrame, elapsed As Single) As InputActionFrame
        If pad Is Nothing Then pad = New GamepadFrame()
        ' The elapsed time is clamped to 0–0.1 s, and NaN becomes 0. Keyboard and stick values add
        ' into signed move and strafe axes.
        Dim seconds = If(Single.IsFinite(elapsed), Math.Clamp(elapsed, 0.0F, 0.1F), 0.0F), move = KeyboardAxis(GameAction.MoveForward, GameAction.MoveBackward) + pad.Move.Y, strafe = KeyboardAxis(GameAction.StrafeRight, GameAction.StrafeLeft) + pad.Move.X
        For Each action In Actions
            Dim value As Single = If(_keys.Contains(_bindings.Keys(action)), 1, 0)
            Select Case action
                ' The signed axis is split into two non-negative values. With the forward key down
                ' and stick Y at -0.3, move is 0.7, giving MoveForward 0.7 and MoveBackward 0.
                Case GameAction.MoveForward : value = Math.Max(0.0F, move)
                Case GameAction.MoveBackward : value = Math.Max(0.0F, -move)
                Case GameAction.StrafeRight : value = Math.Max(0.0F, strafe)
                Case GameAction.StrafeLeft : value = Math.Max(0.0F, -strafe)
                Case GameAction.Fire : value = If(value > 0 OrElse _mouseHeld OrElse pad.IsHeld(action), 1, 0)
                ' Turn and look actions keep only the keyboard value; the gamepad is not consulted
                ' for them.
                Case GameAction.TurnLeft, GameAction.TurnRight, GameAction.LookUp, GameAction.LookDown
                Case Else : value = If(value > 0 OrElse pad.IsHeld(action), 1, 0)
            End Select
            ' Clamping caps combined input; keyboard 1 plus stick 1 gives 2, which is stored as 1.
            Dim name = Names(CInt(action)) : _map.SetValue(name, Math.Clamp(value, 0.0F, 1.0F))
            If _press.Contains(action) OrElse pad.IsPressed(action) OrElse (action = GameAction.Fire AndAlso _mousePressed) Then _map.Press(name)
            ' A release is reported only when the value is zero, so a stick or pad button still
            ' holding the action holds back its release.
            If value = 0 AndAlso (_release.Contains(action) OrElse (action = GameAction.Fire AndAlso _mouseReleased)) Then _map.Release(name)
        Next
        ' The mouse term is the whole accumulated motion scaled by sensitivity and not by time,
        ' while the gamepad term is a rate multiplied by the clamped seconds.
        _map.SetValue(LookDeltaX, (_mouseX * _bindings.MouseSensitivity) + (pad.Look.X * _bindings.Gamepad.LookSpeed * seconds))
        ' Unless InvertMouseY is set, mouse Y is negated before it is added to the pad's look Y.
        _map.SetValue(LookDeltaY, (_mouseY * _bindings.MouseSensitivity * If(_bindings.InvertMouseY, 1.0F, -1.0F)) + (pad.Look.Y * _bindings.Gamepad.LookSpeed * seconds))
        ' Edges and accumulated motion are cleared after capture so each is delivered in exactly
        ' one frame.
        Dim captured = _map.Capture() : _press.Clear() : _release.Clear() : _mousePressed = False : _mouseReleased = False : _mouseX = 0 : _mouseY = 0
        Return captured
    End Function
End Class
End Namespace
