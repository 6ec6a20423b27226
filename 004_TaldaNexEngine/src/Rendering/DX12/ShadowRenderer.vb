' Draws depth for every view of a shadow plan into a square atlas divided into a 4 × 4 grid of
' tiles, and exposes that atlas to shaders through one descriptor in a shared heap. The
' constructor creates the atlas, its depth and shader-resource views, two depth-only pipelines
' built from embedded shader sources, and a pool of small camera buffers. Record moves the atlas
' into the depth-write state and clears it once. For each view it sets that tile's viewport,
' uploads the view's camera data to its own buffer, and draws world and actor geometry. It then
' returns the atlas to the shader-resource state.
Imports TaldaNex.Engine.Rendering.Lighting
Imports System.IO
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports Vortice.Direct3D12
Imports Vortice.DXGI
Imports Vortice.Mathematics

Namespace Rendering.DX12
    ''' <summary>Renders each shadow view's depth into a tile of one shared atlas with a
    ''' world pipeline and an actor pipeline, a single depth clear and all views inside the
    ''' same command list. Each view draw binds its own light space camera constant buffer,
    ''' created once and rewritten in place.</summary>
    Public NotInheritable Class ShadowRenderer
        Implements IDisposable

        Private ReadOnly _device As ID3D12Device
        Private ReadOnly _heap As ID3D12DescriptorHeap
        Private ReadOnly _dsvHeap As ID3D12DescriptorHeap
        Private ReadOnly _worldPipeline As ID3D12PipelineState
        Private ReadOnly _actorPipeline As ID3D12PipelineState
        ''' <summary>
        ''' Holds frameCount × 16 camera buffers, indexed frame × 16 + view. Every view recorded in
        ''' one command list needs its own buffer because all draws execute after recording. A
        ''' shared buffer would leave each view reading the last matrix written.
        ''' </summary>
        Private ReadOnly _cameras As ID3D12Resource()
        ''' <summary>
        ''' 64 floats fill exactly one 256-byte camera buffer. Only floats 0 to 18 are ever set, so
        ''' the rest stay zero.
        ''' </summary>
        Private ReadOnly _data As Single() = New Single(63) {}
        Private _atlas As ID3D12Resource

        Public ReadOnly Property Resolution As Integer

        Public ReadOnly Property Handle As GpuDescriptorHandle

        Public Sub New(device As ID3D12Device, root As ID3D12RootSignature, heap As ID3D12DescriptorHeap, frameCount As Integer, resolutionValue As Integer)
            _device = device
            _heap = heap
            Resolution = resolutionValue
            _dsvHeap = device.CreateDescriptorHeap(New DescriptorHeapDescription(DescriptorHeapType.DepthStencilView, 1))
            ' The typeless R32 format lets the same texture be viewed as D32 depth for writing and
            ' as R32 float for sampling. The side is four tiles long, so Resolution 1024 gives a
            ' 4096 × 4096 atlas.
            Dim description = ResourceDescription.Texture2D(Format.R32_Typeless, CUInt(Resolution * 4), CUInt(Resolution * 4))
            description.Flags = ResourceFlags.AllowDepthStencil
            ' The atlas is created in the shader-resource state, which Record restores at its end.
            ' The clear value matches the depth of 1 that Record clears to.
            _atlas = device.CreateCommittedResource(New HeapProperties(HeapType.Default), HeapFlags.None, description, ResourceStates.PixelShaderResource, New ClearValue(Format.D32_Float, 1, 0))
            device.CreateDepthStencilView(_atlas, New DepthStencilViewDescription With {.Format = Format.D32_Float, .ViewDimension = DepthStencilViewDimension.Texture2D}, _dsvHeap.GetCPUDescriptorHandleForHeapStart())
            Dim increment = CInt(device.GetDescriptorHandleIncrementSize(DescriptorHeapType.ConstantBufferViewShaderResourceViewUnorderedAccessView))
            ' The CPU and GPU handles both point at slot 1023 of the shared heap, so Handle
            ' addresses the view created here. Another descriptor written to that slot would
            ' replace the atlas view.
            Dim cpu = heap.GetCPUDescriptorHandleForHeapStart() + (1023 * increment)
            Dim srv = New ShaderResourceViewDescription With {.Format = Format.R32_Float, .ViewDimension = ShaderResourceViewDimension.Texture2D, .Shader4ComponentMapping = 5768UI}
            srv.Texture2D.MipLevels = 1
            device.CreateShaderResourceView(_atlas, srv, cpu)
            Dim gpu = heap.GetGPUDescriptorHandleForHeapStart()
            gpu.Ptr += CULng(1023 * increment)
            Handle = gpu
            _worldPipeline = Pipeline(root, True)
            _actorPipeline = Pipeline(root, False)
            _cameras = New ID3D12Resource(frameCount * 16 - 1) {}
            For index = 0 To _cameras.Length - 1
                ' 256 bytes matches the constant-buffer size alignment.
                _cameras(index) = device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(256), ResourceStates.GenericRead)
            Next
        End Sub

        ''' <summary>
        ''' Builds a depth-only pipeline whose vertex shader is VSWorld or VSMain from the combined
        ''' source. The generated PSShadow discards fragments whose sampled alpha, times vertex
        ''' colour and tint, falls below options.y, floored at 0.0001.
        ''' </summary>
        Private Function Pipeline(root As ID3D12RootSignature, world As Boolean) As ID3D12PipelineState
            Dim source As String
            Using stream = GetType(ShadowRenderer).Assembly.GetManifestResourceStream("TaldaNex.SceneLighting.hlsl")
                Using reader = New StreamReader(stream)
                    ' The environment shader source comes first, so the embedded lighting and
                    ' actor files compile after its declarations.
                    source = EnvironmentShader.Source() & Environment.NewLine & reader.ReadToEnd()
                End Using
            End Using
            Using stream = GetType(ShadowRenderer).Assembly.GetManifestResourceStream("TaldaNex.ActorMaterials.hlsl")
                Using reader = New StreamReader(stream)
                    source &= Environment.NewLine & reader.ReadToEnd()
                End Using
            End Using
            ' The world variant clips only when factors.x is at least -0.5. The actor variant
            ' always clips.
            source &= Environment.NewLine & "void PSShadow(Fragment i){float4 c=baseMap.Sample(smp,i.uv*uvTransform.xy+uvTransform.zw)*i.color*tint;" & If(world, "if(factors.x>=-0.5)", "") & "clip(c.a-max(options.y,0.0001));}"
            Dim inputs = {New InputElementDescription("POSITION", 0, Format.R32G32B32_Float, 0),
                          New InputElementDescription("NORMAL", 0, Format.R32G32B32_Float, 12),
                          New InputElementDescription("TEXCOORD", 0, Format.R32G32_Float, 24),
                          New InputElementDescription("COLOR", 0, Format.R32G32B32A32_Float, 32),
                          New InputElementDescription("NORMAL", 1, Format.R32G32B32_Float, 48)}
            ' World vertices use only position, normal and texture coordinate, the first 32 bytes.
            ' Actor vertices add colour and a second normal.
            If world Then inputs = inputs.Take(3).ToArray()
            Dim rasterizer = RasterizerDescription.CullNone
            ' The constant and slope depth bias offset the depth written to the atlas. Culling is
            ' off, so both faces write depth.
            rasterizer.DepthBias = 100
            rasterizer.SlopeScaledDepthBias = 1.0F
            Return _device.CreateGraphicsPipelineState(New GraphicsPipelineStateDescription With {
                .RootSignature = root, .InputLayout = New InputLayoutDescription(inputs),
                .VertexShader = DxcShaderCompiler.Compile(source, If(world, "VSWorld", "VSMain"), "vs_5_0"),
                .PixelShader = DxcShaderCompiler.Compile(source, "PSShadow", "ps_5_0"),
                .BlendState = BlendDescription.Opaque, .RasterizerState = rasterizer, .DepthStencilState = DepthStencilDescription.Default,
                .SampleMask = UInteger.MaxValue, .PrimitiveTopologyType = PrimitiveTopologyType.Triangle,
                .RenderTargetFormats = Array.Empty(Of Format)(), .DepthStencilFormat = Format.D32_Float,
                .SampleDescription = New SampleDescription(1, 0)})
        End Function

        Public Sub Record(commandList As ID3D12GraphicsCommandList, plan As ShadowPlan, frame As Integer, cameraPosition As Vector3, world As GridPass, actors As GridPass)
            ' With no views, the atlas is neither cleared nor transitioned and keeps its earlier
            ' contents.
            If plan.ViewCount = 0 Then Return
            commandList.ResourceBarrierTransition(_atlas, ResourceStates.PixelShaderResource, ResourceStates.DepthWrite)
            Dim dsv = _dsvHeap.GetCPUDescriptorHandleForHeapStart()
            ' One clear covers every tile, since all views share the single depth view.
            commandList.ClearDepthStencilView(dsv, ClearFlags.Depth, 1, 0)
            commandList.OMSetRenderTargets(0, New CpuDescriptorHandle, dsv)
            For view = 0 To plan.ViewCount - 1
                ' Tile position comes from the view index. View 6 sits in column 6 Mod 4 = 2 and
                ' row 6 \ 4 = 1, so at (2 × Resolution, Resolution). Views 16 and above would fall
                ' outside the four-row atlas and past this frame's 16 camera buffers.
                Dim x = (view Mod 4) * Resolution, y = (view \ 4) * Resolution
                commandList.RSSetViewport(New Viewport(CSng(x), CSng(y), CSng(Resolution), CSng(Resolution)))
                commandList.RSSetScissorRect(New RectI(x, y, Resolution, Resolution))
                Dim matrix = plan.Matrices(view)
                _data(0) = matrix.M11 : _data(1) = matrix.M12 : _data(2) = matrix.M13 : _data(3) = matrix.M14
                _data(4) = matrix.M21 : _data(5) = matrix.M22 : _data(6) = matrix.M23 : _data(7) = matrix.M24
                _data(8) = matrix.M31 : _data(9) = matrix.M32 : _data(10) = matrix.M33 : _data(11) = matrix.M34
                _data(12) = matrix.M41 : _data(13) = matrix.M42 : _data(14) = matrix.M43 : _data(15) = matrix.M44
                ' Floats 16 to 18 hold the camera position, which is the same for every view in
                ' the frame.
                _data(16) = cameraPosition.X : _data(17) = cameraPosition.Y : _data(18) = cameraPosition.Z
                Dim camera = _cameras(frame * 16 + view)
                _data.AsSpan().CopyTo(camera.Map(Of Single)(0, _data.Length))
                camera.Unmap(0)
                Using GpuMarkers.Scope(commandList, $"Shadow view {view}")
                    world.RecordShadow(commandList, _worldPipeline, camera.GPUVirtualAddress)
                    actors.RecordShadow(commandList, _actorPipeline, camera.GPUVirtualAddress)
                End Using
            Next
            ' Returns the atlas to the shader-resource state so later passes can sample it.
            commandList.ResourceBarrierTransition(_atlas, ResourceStates.DepthWrite, ResourceStates.PixelShaderResource)
        End Sub

        ''' <summary>
        ''' The device and shared descriptor heap are passed in and are not disposed here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _atlas?.Dispose()
            _dsvHeap?.Dispose()
            _worldPipeline?.Dispose()
            _actorPipeline?.Dispose()
            If _cameras IsNot Nothing Then
                For Each camera In _cameras
                    camera?.Dispose()
                Next
            End If
        End Sub
    End Class
End Namespace
