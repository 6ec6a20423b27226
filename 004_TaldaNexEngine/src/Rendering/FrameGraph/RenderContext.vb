' Carries per-frame state shared by the passes: the command list, the target views and size they
' bind, and a DrawCalls counter each drawing pass increments.
Imports Vortice.Direct3D12
Imports TaldaNex.Engine.Core.Runtime

Namespace Rendering.FrameGraph

    Public Class RenderContext
        Public Property CommandList As ID3D12GraphicsCommandList
        Public Property Rtv As CpuDescriptorHandle
        Public Property Dsv As CpuDescriptorHandle
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property ConstantBufferGpuVA As ULong
        Public Property DrawCalls As Integer
        Public Property Runtime As EngineRuntime
    End Class

End Namespace
