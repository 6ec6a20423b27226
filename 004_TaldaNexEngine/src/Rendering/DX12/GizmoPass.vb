Imports System.Drawing
Imports Vortice.Direct3D
Imports Vortice.Direct3D12
Imports Vortice.Mathematics
Imports TaldaNex.Engine.Rendering.FrameGraph

Namespace Rendering.DX12

    ' Draws a list of quads at specific 2D positions, one indexed draw per
    ' instance. Each instance's position and size are written to its own
    ' 256-byte slot of the constant buffer, as the GPU reads them only when
    ' the command list runs.
    Public Class GizmoPass
        Implements IRenderPass

        ''' <summary>
        ''' X and Y are the quad position and Size is its size. They are written as the first three
        ''' floats of the constant buffer.
        ''' </summary>
        Public Structure GizmoInstance
            Public X As Single
            Public Y As Single
            Public Size As Single
        End Structure

        Private ReadOnly _rootSig As ID3D12RootSignature
        Private ReadOnly _pso As ID3D12PipelineState
        Private ReadOnly _srvHeap As ID3D12DescriptorHeap
        Private ReadOnly _samplerHeap As ID3D12DescriptorHeap
        Private ReadOnly _vbView As VertexBufferView
        Private ReadOnly _ibView As IndexBufferView
        Private _cb As ID3D12Resource         ' one 256-byte slot per instance; grown when too small
        Private ReadOnly _device As ID3D12Device
        Private _instances As List(Of GizmoInstance)

        Public Sub New(
            rootSig As ID3D12RootSignature,
            pso As ID3D12PipelineState,
            srvHeap As ID3D12DescriptorHeap,
            samplerHeap As ID3D12DescriptorHeap,
            vbView As VertexBufferView,
            ibView As IndexBufferView,
            constants As ID3D12Resource,
            device As ID3D12Device)
            _rootSig = rootSig
            _pso = pso
            _srvHeap = srvHeap
            _samplerHeap = samplerHeap
            _vbView = vbView
            _ibView = ibView
            _cb = constants
            _device = device
            _instances = New List(Of GizmoInstance)()
        End Sub

        ' List of points, same default size for all.
        Public Sub SetInstances(points As List(Of PointF))
            Dim list = New List(Of GizmoInstance)()
            If points IsNot Nothing Then
                For Each p In points
                    ' Every point gets the same size, 0.05.
                    list.Add(New GizmoInstance() With {.X = p.X, .Y = p.Y, .Size = 0.05F})
                Next
            End If
            ' The points are copied into a new list, so later changes to the caller's list don't
            ' change what is drawn.
            _instances = list
        End Sub

        ' Caller provides per-instance size too.
        Public Sub SetInstances(instances As List(Of GizmoInstance))
            ' Keeps the caller's list by reference, so later edits show up on the next Record.
            ' Nothing becomes an empty list.
            _instances = If(instances, New List(Of GizmoInstance)())
        End Sub

        Public Sub Record(ctx As RenderContext) Implements IRenderPass.Record
            ' With no instances, no pipeline state is set and nothing is drawn. FrameGraph still
            ' wraps the pass in a marker.
            If _instances Is Nothing OrElse _instances.Count = 0 Then Return

            Dim cmd = ctx.CommandList

            cmd.SetGraphicsRootSignature(_rootSig)
            cmd.SetPipelineState(_pso)
            cmd.OMSetRenderTargets(1, ctx.Rtv, ctx.Dsv)

            cmd.SetDescriptorHeaps(New ID3D12DescriptorHeap() {_srvHeap, _samplerHeap})
            Dim srvGpu As GpuDescriptorHandle = _srvHeap.GetGPUDescriptorHandleForHeapStart()
            Dim sampGpu As GpuDescriptorHandle = _samplerHeap.GetGPUDescriptorHandleForHeapStart()
            cmd.SetGraphicsRootDescriptorTable(0, srvGpu)
            cmd.SetGraphicsRootDescriptorTable(1, sampGpu)

            Dim vp As New Viewport(0, 0, ctx.Width, ctx.Height)
            cmd.RSSetViewport(vp)
            Dim scissors As New RectI(0, 0, ctx.Width, ctx.Height)
            cmd.RSSetScissorRect(scissors)

            cmd.IASetPrimitiveTopology(PrimitiveTopology.TriangleList)
            cmd.IASetVertexBuffers(0, _vbView)
            cmd.IASetIndexBuffer(_ibView)

            If _cb.Description.Width < CULng(_instances.Count * 256) Then
                ' A frame in flight may still read the old buffer, so it is not disposed; doubling
                ' keeps the buffers left behind small.
                _cb = _device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(Math.Max(CULng(_instances.Count * 256), _cb.Description.Width * 2UL)), ResourceStates.GenericRead)
            End If
            Dim span = _cb.Map(Of Single)(0, _instances.Count * 64)
            For index = 0 To _instances.Count - 1
                ' Per-instance constant write. CB layout:
                '   PosX, PosY, Size, _pad
                span(index * 64) = _instances(index).X
                span(index * 64 + 1) = _instances(index).Y
                span(index * 64 + 2) = _instances(index).Size
                span(index * 64 + 3) = 0.0F
            Next
            _cb.Unmap(0, Nothing)
            For index = 0 To _instances.Count - 1
                cmd.SetGraphicsRootConstantBufferView(CUInt(2), _cb.GPUVirtualAddress + CULng(index * 256))
                ' Six indices make two triangles for one quad, so _ibView must hold at least six.
                cmd.DrawIndexedInstanced(6, 1, 0, 0, 0)
                ' Counts one draw per instance, so four gizmos add 4.
                ctx.DrawCalls += 1
            Next
        End Sub

    End Class

End Namespace
