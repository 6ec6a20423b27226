' Adapts a delegate to the frame graph's pass interface: the constructor stores it, and Record
' hands each render context straight to it.
Imports TaldaNex.Engine.Rendering.FrameGraph

Namespace Rendering.DX12
    ''' <summary>Frame graph pass that records through a supplied delegate.</summary>
    Friend Class SceneResolvePass
        Implements IRenderPass

        Private ReadOnly _record As Action(Of RenderContext)

        Public Sub New(record As Action(Of RenderContext))
            _record = record
        End Sub

        Public Sub Record(context As RenderContext) Implements IRenderPass.Record
            _record(context)
        End Sub
    End Class
End Namespace
