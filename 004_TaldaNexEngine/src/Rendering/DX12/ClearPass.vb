' Binds the context's color and depth views with a full-size viewport and scissor, then clears
' color to the constructor's value and depth to 1.0.
Imports Vortice.Direct3D12
Imports Vortice.Mathematics
Imports TaldaNex.Engine.Rendering.FrameGraph

Namespace Rendering.DX12

    Public Class ClearPass
        Implements IRenderPass

        Private ReadOnly _color As Color4

        Public Sub New(color As Color4)
            _color = color
        End Sub

        Public Sub Record(ctx As RenderContext) Implements IRenderPass.Record
            Dim cmd = ctx.CommandList
            cmd.OMSetRenderTargets(1, ctx.Rtv, ctx.Dsv)
            cmd.RSSetViewport(New Viewport(0, 0, ctx.Width, ctx.Height))
            cmd.RSSetScissorRect(New RectI(0, 0, ctx.Width, ctx.Height))
            cmd.ClearRenderTargetView(ctx.Rtv, _color)
            ' Only the depth flag is passed, so stencil contents are kept and the trailing 0 has
            ' no effect.
            cmd.ClearDepthStencilView(ctx.Dsv, ClearFlags.Depth, 1.0F, 0)
        End Sub

    End Class

End Namespace
