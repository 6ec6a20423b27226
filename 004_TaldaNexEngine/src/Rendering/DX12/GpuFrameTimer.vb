' Measures GPU time per frame slot with a pair of timestamp queries. Begin records the start
' timestamp. Finish records the end timestamp, resolves both into a readback buffer and marks the
' slot as issued. A later ReadReady for the same slot maps that buffer and turns the tick
' difference into Milliseconds. That value is meaningful only once the GPU has finished the slot's
' command list.
Imports Vortice.Direct3D12

Namespace Rendering.DX12
Friend NotInheritable Class GpuFrameTimer
    Implements IDisposable

    Private ReadOnly _queries As ID3D12QueryHeap
    Private ReadOnly _readback As ID3D12Resource
    Private ReadOnly _issued As Boolean()
    Private ReadOnly _frequency As ULong

    Public Property Milliseconds As Double

    Public Sub New(device As ID3D12Device, queue As ID3D12CommandQueue, frameCount As Integer)
        _issued = New Boolean(frameCount - 1) {}
        queue.GetTimestampFrequency(_frequency).CheckError()
        _queries = device.CreateQueryHeap(Of ID3D12QueryHeap)(New QueryHeapDescription(QueryHeapType.Timestamp,
                                                                  CUInt(frameCount * 2)))
        ' Each slot uses 16 bytes, which holds two 8-byte ULong ticks, so slot f starts at byte
        ' f*16.
        _readback = device.CreateCommittedResource(
            New HeapProperties(HeapType.Readback), HeapFlags.None,
            ResourceDescription.Buffer(CULng(frameCount * 16)), ResourceStates.CopyDest)
    End Sub

    Public Sub ReadReady(frame As Integer)
        If _issued(frame) Then
            Dim data = _readback.Map(Of ULong)(0, _issued.Length * 2)
            Dim startTicks = data(frame * 2)
            Dim endTicks = data(frame * 2 + 1)
            _readback.Unmap(0, Nothing)
            ' If the values are unset, go backwards or come with a zero frequency, the previous
            ' Milliseconds value is kept.
            If endTicks >= startTicks AndAlso _frequency > 0 Then
                ' At a frequency of 10,000,000 ticks per second, a difference of 166,667 ticks
                ' gives about 16.67 ms.
                Milliseconds = (endTicks - startTicks) * 1000.0 / _frequency
            End If
        End If
    End Sub

    Public Sub Begin(commandList As ID3D12GraphicsCommandList, frame As Integer)
        commandList.EndQuery(_queries, QueryType.Timestamp, CUInt(frame * 2))
    End Sub

    Public Sub Finish(commandList As ID3D12GraphicsCommandList, frame As Integer)
        commandList.EndQuery(_queries, QueryType.Timestamp, CUInt(frame * 2 + 1))
        commandList.ResolveQueryData(_queries, QueryType.Timestamp, CUInt(frame * 2), 2,
                                     _readback, CULng(frame * 16))
        _issued(frame) = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _readback?.Dispose()
        _queries?.Dispose()
    End Sub

End Class
End Namespace
