' Records one non-indexed draw with the root signature, pipeline state and vertex buffer view
' given at construction. It targets the context's render and depth views over the full width and
' height, and adds the draw to the context's counter.
Imports Vortice.Direct3D
Imports Vortice.Direct3D12
Imports Vortice.Mathematics
Imports TaldaNex.Engine.Rendering.FrameGraph

Namespace Rendering.DX12

    Public Class DrawPass
        Implements IRenderPass

        Private ReadOnly _rootSig As ID3D12RootSignature
        Private ReadOnly _pso As ID3D12PipelineState
        Private ReadOnly _vbView As VertexBufferView

        Public Sub New(rootSig As ID3D12RootSignature, pso As ID3D12PipelineState, vbView As VertexBufferView)
            _rootSig = rootSig
            _pso = pso
            _vbView = vbView
        End Sub

        Public Sub Record(ctx As RenderContext) Implements IRenderPass.Record
            Dim cmd = ctx.CommandList
            cmd.SetGraphicsRootSignature(_rootSig)
            cmd.SetPipelineState(_pso)
            cmd.OMSetRenderTargets(1, ctx.Rtv, ctx.Dsv)

            Dim vp As New Viewport(0, 0, ctx.Width, ctx.Height)
            cmd.RSSetViewport(vp)
            Dim scissors As New RectI(0, 0, ctx.Width, ctx.Height)
            cmd.RSSetScissorRect(scissors)

            cmd.IASetPrimitiveTopology(PrimitiveTopology.TriangleList)
            cmd.IASetVertexBuffers(0, _vbView)
            ' Three vertices and one instance, starting at vertex 0: a single triangle built from
            ' the first three vertices in slot 0, with no index buffer.
            cmd.DrawInstanced(3, 1, 0, 0)
            ctx.DrawCalls += 1
        End Sub

    End Class

End Namespace
