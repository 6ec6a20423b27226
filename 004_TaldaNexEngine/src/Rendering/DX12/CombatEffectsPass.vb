' Draws combat effects in two batches from one vertex buffer per frame slot. Prepare builds the
' mesh, copies world vertices and then overlay vertices into that slot's upload buffer, and
' records both counts. Record, which relies on state Prepare left, binds the buffer and draws the
' world batch with depth testing and the overlay batch without it. The vertex shader passes
' positions through unchanged, so the mesh builder must supply clip-space coordinates.
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Rendering.FrameGraph
Imports TaldaNex.Engine.Rendering.Grid
Imports Vortice.Direct3D
Imports Vortice.Direct3D12
Imports Vortice.DXGI
Imports Vortice.Mathematics

Namespace Rendering.DX12

    ''' <summary>Draws one frame's combat effects: depth-tested effect geometry, then overlay
    ''' geometry without depth test. Vertex data is written per frame into the upload buffer of
    ''' the frame index.</summary>
    Public Class CombatEffectsPass
        Implements IRenderPass, IDisposable

        Private ReadOnly _root As ID3D12RootSignature
        Private ReadOnly _worldPso, _overlayPso As ID3D12PipelineState
        Private ReadOnly _buffers() As ID3D12Resource
        Private _view As VertexBufferView
        Private _worldCount, _overlayCount As Integer
        Private _disposed As Boolean

        Public Sub New(device As ID3D12Device, frameCount As Integer)
            ' With one upload buffer per frame index, filling one frame's vertices leaves the
            ' buffers of the other frame slots untouched.
            ReDim _buffers(frameCount - 1)
            Try
                ' The root signature has no parameters because the shaders read only vertex
                ' attributes, with no constants or textures.
                _root = device.CreateRootSignature(New RootSignatureDescription1(
                    RootSignatureFlags.AllowInputAssemblerInputLayout, Array.Empty(Of RootParameter1)(), Nothing))

                Dim shaderSource As String =
                    "struct V{float4 pos:POSITION;float4 color:COLOR;};" &
                    "struct O{float4 pos:SV_Position;float4 color:COLOR;};" &
                    "O vs(V i){O o;o.pos=i.pos;o.color=i.color;return o;}" &
                    "float4 ps(O i):SV_Target{return i.color;}"
                ' Each vertex is two float4 values, position then colour at byte 16, for 32 bytes
                ' in all; Prepare's division by 8 floats and its 32-byte stride depend on this
                ' layout.
                Dim layout As New InputLayoutDescription(
                {New InputElementDescription("POSITION", 0, Format.R32G32B32A32_Float, 0, 0),
                 New InputElementDescription("COLOR", 0, Format.R32G32B32A32_Float, 16, 0)})

                ' World effects are tested against existing scene depth with LessEqual but never
                ' write depth, so overlapping effects do not hide one another.
                Dim depthEnabled As DepthStencilDescription = DepthStencilDescription.Default
                depthEnabled.DepthWriteMask = DepthWriteMask.Zero
                depthEnabled.DepthFunc = ComparisonFunction.LessEqual

                Dim descriptor As New GraphicsPipelineStateDescription() With {
                    .InputLayout = layout,
                    .RootSignature = _root,
                    .VertexShader = DxcShaderCompiler.Compile(shaderSource, "vs", "vs_5_0"),
                    .PixelShader = DxcShaderCompiler.Compile(shaderSource, "ps", "ps_5_0"),
                    .BlendState = BlendDescription.NonPremultiplied,
                    .RasterizerState = RasterizerDescription.CullNone,
                    .DepthStencilState = depthEnabled,
                    .SampleMask = UInteger.MaxValue,
                    .PrimitiveTopologyType = PrimitiveTopologyType.Triangle,
                    .RenderTargetFormats = {Format.R8G8B8A8_UNorm},
                    .DepthStencilFormat = Format.D32_Float,
                    .SampleDescription = New SampleDescription(1, 0)
                }
                _worldPso = device.CreateGraphicsPipelineState(descriptor)
                ' The overlay state keeps every other setting and drops only depth testing, so
                ' overlay geometry draws on top whatever the scene depth.
                descriptor.DepthStencilState = DepthStencilDescription.None
                _overlayPso = device.CreateGraphicsPipelineState(descriptor)

                For i = 0 To _buffers.Length - 1
                    ' Each buffer holds 393216 bytes, which at 32 bytes per vertex is room for
                    ' 12288 vertices across both batches.
                    _buffers(i) = device.CreateCommittedResource(
                        New HeapProperties(HeapType.Upload), HeapFlags.None,
                        ResourceDescription.Buffer(393216),
                        ResourceStates.GenericRead)
                Next
            Catch
                ' This releases whatever was created before the failure; Dispose skips members
                ' that are still Nothing.
                Dispose()
                Throw
            End Try
        End Sub

        Public Sub Prepare(frameIndex As Integer, frame As CombatPresentationFrame, camera As GridCamera, width As Integer, height As Integer)
            Dim mesh = CombatEffectMeshBuilder.Build(frame, camera, width, height)
            ' The counts are set before the empty check, so an empty mesh makes Record skip
            ' drawing entirely.
            _worldCount = mesh.WorldVertices.Length \ 8
            _overlayCount = mesh.OverlayVertices.Length \ 8
            Dim total = mesh.WorldVertices.Length + mesh.OverlayVertices.Length
            If total = 0 Then Return
            Dim resource = _buffers(frameIndex)
            Dim mapped = resource.Map(Of Single)(0, total)
            mesh.WorldVertices.AsSpan().CopyTo(mapped)
            ' Overlay floats follow the world floats, so the overlay draw starts at vertex
            ' _worldCount: 6 world and 3 overlay vertices fill 72 floats and a 288-byte view,
            ' drawn as vertices 0 to 5 and then 6 to 8.
            mesh.OverlayVertices.AsSpan().CopyTo(mapped.Slice(mesh.WorldVertices.Length))
            resource.Unmap(0)
            _view = New VertexBufferView(resource.GPUVirtualAddress, CUInt(total * 4), 32)
        End Sub

        Public Sub Record(ctx As RenderContext) Implements IRenderPass.Record
            If (_worldCount = 0 AndAlso _overlayCount = 0) Then Return
            Dim commandList = ctx.CommandList
            ' The pass binds its root signature, targets, viewport and scissor itself instead of
            ' relying on what earlier passes left bound.
            commandList.SetGraphicsRootSignature(_root)
            commandList.OMSetRenderTargets(1, ctx.Rtv, ctx.Dsv)
            commandList.RSSetViewport(New Viewport(0, 0, ctx.Width, ctx.Height))
            commandList.RSSetScissorRect(New RectI(0, 0, ctx.Width, ctx.Height))
            commandList.IASetPrimitiveTopology(PrimitiveTopology.TriangleList)
            commandList.IASetVertexBuffers(0, _view)

            If _worldCount > 0 Then
                commandList.SetPipelineState(_worldPso)
                commandList.DrawInstanced(CUInt(_worldCount), 1, 0, 0)
                ctx.DrawCalls += 1
            End If
            If _overlayCount > 0 Then
                commandList.SetPipelineState(_overlayPso)
                commandList.DrawInstanced(CUInt(_overlayCount), 1, CUInt(_worldCount), 0)
                ctx.DrawCalls += 1
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated calls do nothing, so both the constructor's failure path and a later owner
            ' can call Dispose.
            If _disposed Then Return
            _disposed = True
            For Each buffer In _buffers
                buffer?.Dispose()
            Next
            _worldPso?.Dispose()
            _overlayPso?.Dispose()
            _root?.Dispose()
        End Sub
    End Class

End Namespace
