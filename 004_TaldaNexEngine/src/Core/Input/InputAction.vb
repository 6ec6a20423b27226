' Collects named action input each frame, turns it into immutable snapshots, and routes those
' snapshots to ECS receivers. InputActionMap gathers values and press/release marks between
' captures. Capture works out edge flags by comparing each value with the value captured before
' it, clears the per-frame buffers, and returns an InputActionFrame with an increasing sequence
' number. InputActionDispatcher then gives that frame to each InputReceiverComponent in the World
' whose context matches, and receivers read it through the volatile Frame property. Every frame
' shares the map's name-to-index dictionary, so the action list is fixed when the map is
' constructed.
Namespace Core.Input
''' <summary>One action's value and edge state for a rendered frame.</summary>
Public Structure InputActionState
    Public ReadOnly Property Value As Single
    Public ReadOnly Property Pressed As Boolean
    Public ReadOnly Property Released As Boolean
    Public ReadOnly Property IsDown As Boolean
        Get
            ' An action counts as down whenever its value is nonzero, so negative axis values are
            ' down too.
            Return Value <> 0
        End Get
    End Property

    Friend Sub New(value As Single, pressed As Boolean, released As Boolean)
        Me.Value = value
        Me.Pressed = pressed
        Me.Released = released
    End Sub
End Structure

''' <summary>An immutable action snapshot produced by an InputActionMap.</summary>
Public NotInheritable Class InputActionFrame
    ''' <summary>
    ''' A shared frame with no actions, where every lookup misses and returns a default state (value
    ''' 0, no edges); it is given to disabled or cleared receivers.
    ''' </summary>
    Public Shared ReadOnly Empty As New InputActionFrame(0, New Dictionary(Of String, Integer)(StringComparer.Ordinal), Array.Empty(Of InputActionState))

    Private ReadOnly _indices As Dictionary(Of String, Integer)
    Private ReadOnly _states As InputActionState()

    Public ReadOnly Property Sequence As Long

    Friend Sub New(sequence As Long, indices As Dictionary(Of String, Integer), states As InputActionState())
        Me.Sequence = sequence
        _indices = indices
        _states = states
    End Sub

    Default Public ReadOnly Property Item(action As String) As InputActionState
        Get
            Dim index As Integer
            ' Null or unknown names do not throw; they fall through to a default state that reads
            ' as idle.
            If action IsNot Nothing AndAlso _indices.TryGetValue(action, index) Then
                Return _states(index)
            End If

            Return Nothing
        End Get
    End Property
End Class

''' <summary>Frame-resolved named actions after gameplay remapping.</summary>
Public NotInheritable Class InputActionMap
    Private ReadOnly _indices As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    Private ReadOnly _values As Single()
    Private ReadOnly _previous As Single()
    Private ReadOnly _pressed As Boolean()
    Private ReadOnly _released As Boolean()
    Private _sequence As Long

    Public Sub New(actions As IEnumerable(Of String))
        If actions Is Nothing Then
            Throw New ArgumentNullException(NameOf(actions))
        End If

        ' Each name gets the next index in insertion order, so the first action is slot 0; blank
        ' names, names over 64 characters, ordinal duplicates or a 65th action all throw.
        For Each action In actions
            If String.IsNullOrWhiteSpace(action) OrElse action.Length > 64 OrElse _indices.Count >= 64 _
               OrElse Not _indices.TryAdd(action, _indices.Count) Then
                Throw New ArgumentException("Use 1–64 unique named input actions.")
            End If
        Next
        If _indices.Count = 0 Then
            Throw New ArgumentException("An input map needs actions.")
        End If

        ' All four arrays are sized once here and share the slot numbers stored in _indices.
        ReDim _values(_indices.Count - 1)
        ReDim _previous(_indices.Count - 1)
        ReDim _pressed(_indices.Count - 1)
        ReDim _released(_indices.Count - 1)
    End Sub

    Public Sub SetValue(action As String, value As Single)
        If Not Single.IsFinite(value) Then
            Throw New ArgumentException("Input values must be finite.")
        End If
        ' Throws for a name the constructor did not receive, and the value lasts only until the
        ' next Capture, so a held axis must be set again every frame.
        _values(_indices(action)) = value
    End Sub

    Public Sub Press(action As String)
        ' Explicit marks let a press and a release within one frame both show up, even when the
        ' value alone would show no change.
        _pressed(_indices(action)) = True
    End Sub

    Public Sub Release(action As String)
        _released(_indices(action)) = True
    End Sub

    Public Function Capture() As InputActionFrame
        _sequence += 1
        Dim states(_indices.Count - 1) As InputActionState
        For i = 0 To states.Length - 1
            ' An edge is the explicit mark or a zero/nonzero change against the last captured
            ' value; for example, previous 0 and value 0.5 gives Pressed, and if nothing is set
            ' next frame, value 0 against previous 0.5 gives Released.
            states(i) = New InputActionState(_values(i),
                                             _pressed(i) OrElse (_previous(i) = 0 AndAlso _values(i) <> 0),
                                             _released(i) OrElse (_previous(i) <> 0 AndAlso _values(i) = 0))
            ' Previous must be stored before the clear below, or the next capture could not detect
            ' a release.
            _previous(i) = _values(i)
        Next
        Array.Clear(_values)
        Array.Clear(_pressed)
        Array.Clear(_released)
        ' Only the states array is new for each capture; the index dictionary is this map's own
        ' instance.
        Return New InputActionFrame(_sequence, _indices, states)
    End Function

    ''' <summary>
    ''' Unlike Capture, this also forgets previous values, so an input held right after Reset
    ''' reports a fresh Pressed and no Released fires for inputs that were down; the sequence keeps
    ''' counting.
    ''' </summary>
    Public Sub Reset()
        Array.Clear(_values)
        Array.Clear(_previous)
        Array.Clear(_pressed)
        Array.Clear(_released)
    End Sub
End Class

''' <summary>Selects which input context an ECS controller observes; routing stays stateless.</summary>
Public NotInheritable Class InputReceiverComponent
    Private _frame As InputActionFrame = InputActionFrame.Empty
    Public Property Enabled As Boolean = True
    Public ReadOnly Property Context As String

    Public ReadOnly Property Frame As InputActionFrame
        Get
            ' The volatile read and write let one thread publish frames that another thread reads
            ' without a lock.
            Return Threading.Volatile.Read(_frame)
        End Get
    End Property

    Friend Sub Receive(value As InputActionFrame)
        Threading.Volatile.Write(_frame, value)
    End Sub

    Public Sub New(Optional context As String = "Player")
        If String.IsNullOrWhiteSpace(context) Then
            Throw New ArgumentException("Input context is required.")
        End If
        _Context = context
    End Sub
End Class

''' <summary>Broadcasts one frame to every receiver whose context owns it.</summary>
Public Module InputActionDispatcher
    ''' <summary>
    ''' Context matching is exact and ordinal, and a disabled receiver with a matching context gets
    ''' Empty, so it sees no held actions; receivers with other contexts keep their last frame.
    ''' </summary>
    Public Sub Dispatch(world As ECS.World, context As String, frame As InputActionFrame)
        ArgumentNullException.ThrowIfNull(world, NameOf(world))
        ArgumentNullException.ThrowIfNull(frame, NameOf(frame))
        For Each item In world.Query(Of InputReceiverComponent)()
            If String.Equals(item.Item2.Context, context, StringComparison.Ordinal) Then
                item.Item2.Receive(If(item.Item2.Enabled, frame, InputActionFrame.Empty))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Ignores both context and Enabled and resets every receiver to Empty.
    ''' </summary>
    Public Sub Clear(world As ECS.World)
        For Each item In world.Query(Of InputReceiverComponent)()
            item.Item2.Receive(InputActionFrame.Empty)
        Next
    End Sub
End Module

End Namespace
