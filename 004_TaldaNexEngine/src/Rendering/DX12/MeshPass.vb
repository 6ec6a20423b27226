' Records one indexed triangle-list draw of a mesh whose buffers, root signature, pipeline and
' heaps all come from the constructor; nothing is written to GPU memory here. Root tables 0 and 1
' take the first descriptor of the shader-resource and sampler heaps. Root parameter 2 takes the
' camera constant buffer only when one was supplied.
Imports Vortice.Direct3D
Imports Vortice.Direct3D12
Imports Vortice.Mathematics
Imports TaldaNex.Engine.Rendering.FrameGraph

Namespace Rendering.DX12

    Public Class MeshPass
        Implements IRenderPass

        Private ReadOnly _rootSig As ID3D12RootSignature
        Private ReadOnly _pso As ID3D12PipelineState
        Private ReadOnly _vbView As VertexBufferView
        Private ReadOnly _ibView As IndexBufferView
        ''' <summary>
        ''' Number of indices drawn, read from index 0 of the index buffer with no base vertex
        ''' offset.
        ''' </summary>
        Private ReadOnly _indexCount As Integer
        Private ReadOnly _cb As ID3D12Resource
        Private ReadOnly _srvHeap As ID3D12DescriptorHeap
        Private ReadOnly _samplerHeap As ID3D12DescriptorHeap

        Public Sub New(rootSig As ID3D12RootSignature, pso As ID3D12PipelineState,
                       vbView As VertexBufferView, ibView As IndexBufferView, indexCount As Integer,
                       cameraCb As ID3D12Resource, srvHeap As ID3D12DescriptorHeap, samplerHeap As ID3D12DescriptorHeap)
            _rootSig = rootSig
            _pso = pso
            _vbView = vbView
            _ibView = ibView
            _indexCount = indexCount
            _cb = cameraCb
            _srvHeap = srvHeap
            _samplerHeap = samplerHeap
        End Sub

        Public Sub Record(ctx As RenderContext) Implements IRenderPass.Record
            Dim cmd = ctx.CommandList
            cmd.SetGraphicsRootSignature(_rootSig)
            cmd.SetPipelineState(_pso)
            ' The heaps are set before the descriptor tables below because the table handles point
            ' into the heaps bound on the list.
            cmd.SetDescriptorHeaps(New ID3D12DescriptorHeap() {_srvHeap, _samplerHeap})

            cmd.SetGraphicsRootDescriptorTable(0, _srvHeap.GetGPUDescriptorHandleForHeapStart())
            cmd.SetGraphicsRootDescriptorTable(1, _samplerHeap.GetGPUDescriptorHandleForHeapStart())

            If _cb IsNot Nothing Then
                cmd.SetGraphicsRootConstantBufferView(2, _cb.GPUVirtualAddress)
            End If

            cmd.RSSetViewport(New Viewport(0, 0, ctx.Width, ctx.Height))
            cmd.RSSetScissorRect(New RectI(0, 0, ctx.Width, ctx.Height))

            cmd.OMSetRenderTargets(1, ctx.Rtv, ctx.Dsv)

            cmd.IASetPrimitiveTopology(PrimitiveTopology.TriangleList)
            cmd.IASetVertexBuffers(0, _vbView)
            cmd.IASetIndexBuffer(_ibView)
            ' CUInt throws OverflowException for a negative count, so _indexCount must be zero or
            ' more.
            cmd.DrawIndexedInstanced(CUInt(_indexCount), 1, 0, 0, 0)
            ctx.DrawCalls += 1
        End Sub

    End Class

End Namespace
