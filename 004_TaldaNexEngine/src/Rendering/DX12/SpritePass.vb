' Records a single textured quad: six indices from the bound index buffer and one instance, with
' the first SRV and sampler descriptors in root tables 0 and 1. When a constant buffer is
' supplied, its first four floats are rewritten on every Record as (0, 0, size, 0) and bound to
' root parameter 2. Without one, nothing is written and parameter 2 is left as it was.
Imports Vortice.Direct3D
Imports Vortice.Direct3D12
Imports Vortice.Mathematics
Imports TaldaNex.Engine.Rendering.FrameGraph

Namespace Rendering.DX12

    Public Class SpritePass
        Implements IRenderPass

        Private ReadOnly _rootSig As ID3D12RootSignature
        Private ReadOnly _pso As ID3D12PipelineState
        Private ReadOnly _srvHeap As ID3D12DescriptorHeap
        Private ReadOnly _samplerHeap As ID3D12DescriptorHeap
        Private ReadOnly _vbView As VertexBufferView
        Private ReadOnly _ibView As IndexBufferView
        Private ReadOnly _cb As ID3D12Resource
        ''' <summary>
        ''' Written as the third float of the constant block; it is 0.3 when the caller omits it.
        ''' </summary>
        Private ReadOnly _size As Single

        Public Sub New(rootSig As ID3D12RootSignature, pso As ID3D12PipelineState,
                       srvHeap As ID3D12DescriptorHeap, samplerHeap As ID3D12DescriptorHeap,
                       vbView As VertexBufferView, ibView As IndexBufferView,
                       Optional cb As ID3D12Resource = Nothing,
                       Optional size As Single = 0.3F)
            _rootSig = rootSig
            _pso = pso
            _srvHeap = srvHeap
            _samplerHeap = samplerHeap
            _vbView = vbView
            _ibView = ibView
            _cb = cb
            _size = size
        End Sub

        Public Sub Record(ctx As RenderContext) Implements IRenderPass.Record
            Dim cmd = ctx.CommandList

            cmd.SetGraphicsRootSignature(_rootSig)
            cmd.SetPipelineState(_pso)
            cmd.OMSetRenderTargets(1, ctx.Rtv, ctx.Dsv)

            cmd.SetDescriptorHeaps(New ID3D12DescriptorHeap() {_srvHeap, _samplerHeap})
            Dim srvGpu As GpuDescriptorHandle = _srvHeap.GetGPUDescriptorHandleForHeapStart()
            Dim sampGpu As GpuDescriptorHandle = _samplerHeap.GetGPUDescriptorHandleForHeapStart()
            cmd.SetGraphicsRootDescriptorTable(0, srvGpu)
            cmd.SetGraphicsRootDescriptorTable(1, sampGpu)

            If _cb IsNot Nothing Then
                ' The map length counts Single elements, so 16 spans 64 bytes. Only the first four
                ' floats are filled, in the same PosX, PosY, Size, pad order GizmoPass uses, with
                ' the position fixed at zero.
                Dim span = _cb.Map(Of Single)(0, 16)
                span(0) = 0.0F
                span(1) = 0.0F
                span(2) = _size
                span(3) = 0.0F
                _cb.Unmap(0)
                cmd.SetGraphicsRootConstantBufferView(2, _cb.GPUVirtualAddress)
            End If

            Dim vp As New Viewport(0, 0, ctx.Width, ctx.Height)
            cmd.RSSetViewport(vp)
            Dim scissors As New RectI(0, 0, ctx.Width, ctx.Height)
            cmd.RSSetScissorRect(scissors)

            cmd.IASetPrimitiveTopology(PrimitiveTopology.TriangleList)
            cmd.IASetVertexBuffers(0, _vbView)
            cmd.IASetIndexBuffer(_ibView)
            ' Six indices, read from index 0, give two triangles.
            cmd.DrawIndexedInstanced(6, 1, 0, 0, 0)
            ctx.DrawCalls += 1
        End Sub

    End Class

End Namespace
