Namespace Rendering.FrameGraph
    ''' <summary>One stage of the frame graph.</summary>
    Public Interface IRenderPass
        ''' <summary>Record GPU commands into the active render pass.</summary>
        Sub Record(ctx As RenderContext)
    End Interface
End Namespace
