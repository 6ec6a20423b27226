' Draws one textured, alpha-tested quad whose six vertices are rebuilt on the CPU each frame from
' a WeaponAnimationFrame. The constructor creates its own root signature, a pipeline compiled from
' inline HLSL, and one upload buffer per frame index. For each frame, Prepare must run before
' Record: it decides visibility, fills that frame's buffer and picks the texture descriptor.
' Record then either draws or returns at once.
Imports System.Runtime.InteropServices
Imports TaldaNex.Engine.Core.Runtime
Imports Vortice.Direct3D
Imports Vortice.Direct3D12
Imports Vortice.DXGI
Imports Vortice.Mathematics

Namespace Rendering.DX12

    ''' <summary>CPU-written animated billboard.</summary>
    Public NotInheritable Class WeaponViewPass
        Implements FrameGraph.IRenderPass, IDisposable

        Private ReadOnly _root As ID3D12RootSignature, _pso As ID3D12PipelineState, _buffers() As ID3D12Resource, _srvHeap, _samplerHeap As ID3D12DescriptorHeap
        ''' <summary>
        ''' Byte stride between CBV/SRV/UAV descriptors on this device, used to step to the chosen
        ''' SRV.
        ''' </summary>
        Private ReadOnly _increment As Integer
        Private _view As VertexBufferView
        Private _srvIndex As Integer
        Private _visible As Boolean

        Public Sub New(device As ID3D12Device, frameCount As Integer, srvHeap As ID3D12DescriptorHeap, samplerHeap As ID3D12DescriptorHeap)
            ' The array length is frameCount, so Prepare's frameIndex must lie in 0 to frameCount
            ' - 1.
            _buffers = New ID3D12Resource(frameCount - 1) {}
            _srvHeap = srvHeap : _samplerHeap = samplerHeap : _increment = CInt(device.GetDescriptorHandleIncrementSize(DescriptorHeapType.ConstantBufferViewShaderResourceViewUnorderedAccessView))
            Try
                ' Parameter 0 is a one-SRV table at t0 and parameter 1 a one-sampler table at s0,
                ' both visible only to the pixel shader.
                _root = device.CreateRootSignature(New RootSignatureDescription1(RootSignatureFlags.AllowInputAssemblerInputLayout, New RootParameter1() {
                    New RootParameter1(New RootDescriptorTable1(New DescriptorRange1() {New DescriptorRange1(DescriptorRangeType.ShaderResourceView, 1, 0, 0, UInteger.MaxValue, DescriptorRangeFlags.None)}), ShaderVisibility.Pixel),
                    New RootParameter1(New RootDescriptorTable1(New DescriptorRange1() {New DescriptorRange1(DescriptorRangeType.Sampler, 1, 0, 0, UInteger.MaxValue, DescriptorRangeFlags.None)}), ShaderVisibility.Pixel)}, Nothing))
                ' The pixel shader discards texels with alpha below 0.001, and the vertex shader
                ' passes positions through as clip space.
                Dim shader = "Texture2D image:register(t0);SamplerState samp:register(s0);struct V{float2 pos:POSITION;float2 uv:TEXCOORD;};struct O{float4 pos:SV_Position;float2 uv:TEXCOORD;};O vs(V i){O o;o.pos=float4(i.pos,0,1);o.uv=i.uv;return o;}float4 ps(O i):SV_Target{float4 c=image.Sample(samp,i.uv);clip(c.a-0.001);return c;}"
                ' Depth testing and culling are off, so the quad draws over earlier passes
                ' whatever its winding. The target formats must match the views Record binds.
                _pso = device.CreateGraphicsPipelineState(New GraphicsPipelineStateDescription With {.InputLayout = New InputLayoutDescription(New InputElementDescription() {New InputElementDescription("POSITION", 0, Format.R32G32_Float, 0, 0), New InputElementDescription("TEXCOORD", 0, Format.R32G32_Float, 8, 0)}), .RootSignature = _root, .VertexShader = DxcShaderCompiler.Compile(shader, "vs", "vs_5_0"), .PixelShader = DxcShaderCompiler.Compile(shader, "ps", "ps_5_0"), .BlendState = BlendDescription.NonPremultiplied, .RasterizerState = RasterizerDescription.CullNone, .DepthStencilState = DepthStencilDescription.None, .SampleMask = UInteger.MaxValue, .PrimitiveTopologyType = PrimitiveTopologyType.Triangle, .RenderTargetFormats = {Format.R8G8B8A8_UNorm}, .DepthStencilFormat = Format.D32_Float, .SampleDescription = New SampleDescription(1, 0)})
                ' Each buffer holds six 16-byte vertices: a float2 position at offset 0 and a
                ' float2 texcoord at offset 8.
                For i = 0 To _buffers.Length - 1 : _buffers(i) = device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(6 * 16), ResourceStates.GenericRead) : Next
            Catch
                ' Releases whatever was created before the failure and rethrows; Dispose skips
                ' entries still Nothing.
                Dispose() : Throw
            End Try
        End Sub

        Public Sub Prepare(frameIndex As Integer, frame As WeaponAnimationFrame, width As Integer, height As Integer, srvIndex As Integer)
            ' An srvIndex of 0 counts as no texture. A frame is drawn only with a positive index
            ' and a non-zero target size.
            _visible = frame IsNot Nothing AndAlso srvIndex > 0 AndAlso width > 0 AndAlso height > 0
            If Not _visible Then Return
            _srvIndex = srvIndex : Dim vertices = frame.Vertices(width, height) : Dim buffer = _buffers(frameIndex)
            ' The view below assumes 24 floats, which is six vertices of four floats.
            MemoryExtensions.AsSpan(vertices).CopyTo(buffer.Map(Of Single)(0, vertices.Length)) : buffer.Unmap(0)
            _view = New VertexBufferView(buffer.GPUVirtualAddress, 6 * 16, 16)
        End Sub

        Public Sub Record(ctx As FrameGraph.RenderContext) Implements FrameGraph.IRenderPass.Record
            If Not _visible Then Return
            ' Steps from the heap start by srvIndex strides; for example, index 3 with a 32-byte
            ' increment lands 96 bytes in.
            Dim cmd = ctx.CommandList, gpu = _srvHeap.GetGPUDescriptorHandleForHeapStart() : gpu.Ptr += CULng(_srvIndex * _increment)
            cmd.SetGraphicsRootSignature(_root) : cmd.SetPipelineState(_pso) : cmd.SetDescriptorHeaps({_srvHeap, _samplerHeap}) : cmd.SetGraphicsRootDescriptorTable(0, gpu)
            cmd.SetGraphicsRootDescriptorTable(1, _samplerHeap.GetGPUDescriptorHandleForHeapStart()) : cmd.OMSetRenderTargets(1, ctx.Rtv, ctx.Dsv)
            cmd.RSSetViewport(New Viewport(0, 0, ctx.Width, ctx.Height)) : cmd.RSSetScissorRect(New RectI(0, 0, ctx.Width, ctx.Height))
            cmd.IASetPrimitiveTopology(PrimitiveTopology.TriangleList) : cmd.IASetVertexBuffers(0, _view) : cmd.DrawInstanced(6, 1, 0, 0) : ctx.DrawCalls += 1
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each b In _buffers : b?.Dispose() : Next : _pso?.Dispose() : _root?.Dispose()
        End Sub

    End Class

End Namespace
