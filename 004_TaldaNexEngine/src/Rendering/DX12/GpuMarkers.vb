' Records nested GPU debug event regions on command lists and keeps a lock-guarded, process-wide
' log of them. Begin emits an event and logs the region's full nested path for the current frame.
' End closes the innermost region, and Scope returns an object whose Dispose calls End.
' FinishFrame counts any regions still open as unbalanced, closes them and publishes the frame's
' paths as LastFrame.
Imports Vortice.Direct3D12

Namespace Rendering.DX12
Public NotInheritable Class GpuMarkers

    Private Sub New()
    End Sub

    Private Shared _depth As Integer
    Private Shared _maximumDepth As Integer
    Private Shared _unbalancedFrames As Integer
    Private Shared ReadOnly _gate As New Object()
    Private Shared _current As New List(Of String)()
    Private Shared _lastFrame As String() = Array.Empty(Of String)()

    Private Shared ReadOnly _stack As New Stack(Of String)

    Public Shared ReadOnly Property LastFrame As IReadOnlyList(Of String)
        Get
            SyncLock _gate
                Return _lastFrame
            End SyncLock
        End Get
    End Property

    Public Shared ReadOnly Property UnbalancedFrames As Integer
        Get
            Return _unbalancedFrames
        End Get
    End Property

    Public Shared ReadOnly Property MaximumDepth As Integer
        Get
            Return _maximumDepth
        End Get
    End Property

    Public Shared Sub Begin(commandList As ID3D12GraphicsCommandList, name As String)
        ' A null list or an empty name records nothing and emits no event.
        If commandList Is Nothing OrElse String.IsNullOrEmpty(name) Then Return

        commandList.BeginEvent(name)

        SyncLock _gate
            _stack.Push(name)
            _depth += 1
            _maximumDepth = Math.Max(_maximumDepth, _depth)
            ' A Stack enumerates newest first, so reversing it gives the outer-to-inner path.
            ' Opening "Frame" and then "Shadows" records "Frame / Shadows".
            _current.Add(String.Join(" / ", _stack.Reverse()))
        End SyncLock
    End Sub

    Public Shared Sub [End](commandList As ID3D12GraphicsCommandList)
        If commandList Is Nothing Then Return

        SyncLock _gate
            ' An End with no open region counts as unbalanced and skips EndEvent, so the command
            ' list never sees an unmatched end.
            If _depth = 0 Then
                _unbalancedFrames += 1
                Return
            End If
            _depth -= 1
            _stack.Pop()
        End SyncLock

        commandList.EndEvent()
    End Sub

    Public Shared Function Scope(commandList As ID3D12GraphicsCommandList, name As String) As IDisposable
        Begin(commandList, name)
        Return New Region(commandList)
    End Function

    Public Shared Sub FinishFrame(commandList As ID3D12GraphicsCommandList)
        SyncLock _gate
            If _depth <> 0 Then _unbalancedFrames += 1
        End SyncLock

        ' Close any unbalanced events too — better to keep recording than to wedge.
        While commandList IsNot Nothing AndAlso _depth > 0
            [End](commandList)
        End While

        SyncLock _gate
            ' The frame's list is frozen into an array for LastFrame, and a fresh list is started
            ' for the next frame.
            _lastFrame = _current.ToArray()
            _current = New List(Of String)()
        End SyncLock
    End Sub

    Private NotInheritable Class Region
        Implements IDisposable

        Private _commandList As ID3D12GraphicsCommandList

        Public Sub New(commandList As ID3D12GraphicsCommandList)
            _commandList = commandList
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _commandList Is Nothing Then Return
            GpuMarkers.[End](_commandList)
            ' Clearing the list makes a repeated Dispose do nothing.
            _commandList = Nothing
        End Sub

    End Class

End Class
End Namespace
