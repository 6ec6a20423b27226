' Runs a chain of fullscreen-triangle passes that turn an HDR scene image into the final picture.
' The scene is drawn into a full-size float texture. It can then be bright-extracted and blurred
' through two quarter-size textures, and finally composited into the caller's target using tone,
' grade and fog parameters. Each Resolve also renders a history color and depth pair, then
' downsamples the color through its mip chain, and records the view-projection it used. Callers
' invoke BeginScene before drawing the scene and Resolve afterwards on the same command list.
' Views sit at fixed slots in the caller's shader-visible heap, and constants come from a
' per-frame upload buffer.
Imports System.IO
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Rendering.FrameGraph
Imports SharpGen.Runtime
Imports Vortice.DXGI
Imports Vortice.Direct3D
Imports Vortice.Direct3D12
Imports Vortice.Mathematics

Namespace Rendering.DX12

    ''' <summary>
    ''' HDR post processing: bright extract, two blur passes, reflection history and composite.
    ''' The shaders are compiled from one embedded HLSL resource.
    ''' </summary>
    Public NotInheritable Class HdrPostProcessor
        Implements IDisposable

        ''' <summary>
        ''' Bind points root table 5 at this slot of the shared heap, so a depth view must already
        ''' sit here when any pass runs.
        ''' </summary>
        Public Const DepthDescriptor As Integer = 1019
        Public Const HistoryColorDescriptor As Integer = 1040
        Public Const HistoryDepthDescriptor As Integer = 1041
        ''' <summary>
        ''' First of six consecutive single-mip views of the history color, one per level, occupying
        ''' slots 1042 through 1047.
        ''' </summary>
        Public Const HistoryMipDescriptor As Integer = 1042
        ''' <summary>
        ''' Each level halves the size with a floor of one: a 1920 by 1080 history gives levels of
        ''' 1920, 960, 480, 240, 120 and 60 pixels wide.
        ''' </summary>
        Public Const HistoryMipCount As Integer = 6
        ''' <summary>
        ''' One past the last slot written here (1042 + 6 - 1 = 1047), so the shared heap needs at
        ''' least this many descriptors.
        ''' </summary>
        Public Const RequiredDescriptors As Integer = 1048

        Private ReadOnly _root As ID3D12RootSignature
        ''' <summary>
        ''' _rtv holds ten views: 0 to 2 for the images, 3 for history depth, and 4 to 9 for the
        ''' history color mips.
        ''' </summary>
        Private ReadOnly _heap, _rtv, _samplers As ID3D12DescriptorHeap
        ''' <summary>
        ''' Image 0 is the full-size scene target and images 1 and 2 are quarter-size ping-pong
        ''' targets for the bloom passes. Their shader views sit at slots 1020 to 1022.
        ''' </summary>
        Private ReadOnly _images(2) As ID3D12Resource
        ''' <summary>
        ''' Indexed in the same order as the entry-point array in the constructor: extract,
        ''' horizontal blur, vertical blur, composite, history, downsample.
        ''' </summary>
        Private ReadOnly _pipelines(5) As ID3D12PipelineState
        Private ReadOnly _historyColor, _historyDepth As ID3D12Resource
        ''' <summary>
        ''' Stays False until the first Resolve has written the history textures.
        ''' </summary>
        Private _HistoryValid As Boolean
        Private _HistoryViewProjection As Matrix4x4
        ''' <summary>
        ''' One 256-byte upload buffer per frame, selected by the frame index passed to Resolve and
        ''' Bind.
        ''' </summary>
        Private ReadOnly _buffers() As ID3D12Resource
        Private ReadOnly _rtvIncrement, _srvIncrement As Integer
        ''' <summary>
        ''' 64 floats are exactly 256 bytes, so the whole block fills one buffer. Indices never
        ''' assigned below stay zero.
        ''' </summary>
        Private ReadOnly _parameters(63) As Single
        Private _Width, _Height As Integer
        Public ReadOnly Property HistoryValid As Boolean
            Get
                Return _HistoryValid
            End Get
        End Property
        Public ReadOnly Property HistoryViewProjection As Matrix4x4
            Get
                Return _HistoryViewProjection
            End Get
        End Property
        Public ReadOnly Property Width As Integer
            Get
                Return _Width
            End Get
        End Property
        Public ReadOnly Property Height As Integer
            Get
                Return _Height
            End Get
        End Property
        ''' <summary>
        ''' Selects what root table 4 points at in Bind, and is also written to constant slot 16 as
        ''' 1 or 0.
        ''' </summary>
        Public Property RayActive As Boolean
        Public Property RayHandle As GpuDescriptorHandle
        ''' <summary>
        ''' Clamped to at least 1 when copied into the constants.
        ''' </summary>
        Public Property RayWidth As Integer = 1
        Public Property RayHeight As Integer = 1

        ''' <summary>
        ''' Creates every resource, view and pipeline once at the given size; nothing here rebuilds
        ''' them at another size.
        ''' </summary>
        Public Sub New(device As ID3D12Device, heap As ID3D12DescriptorHeap, frameCount As Integer, widthValue As Integer, heightValue As Integer)

            _Width = widthValue : _Height = heightValue : _heap = heap
            _rtv = device.CreateDescriptorHeap(New DescriptorHeapDescription(DescriptorHeapType.RenderTargetView, 10))
            ' A single linear clamp sampler in its own shader-visible heap, bound through root
            ' table 2.
            _samplers = device.CreateDescriptorHeap(New DescriptorHeapDescription(DescriptorHeapType.Sampler, 1, DescriptorHeapFlags.ShaderVisible))
            device.CreateSampler(New SamplerDescription() With {.Filter = Filter.MinMagMipLinear, .AddressU = TextureAddressMode.Clamp, .AddressV = TextureAddressMode.Clamp, .AddressW = TextureAddressMode.Clamp, .MaxLOD = Single.MaxValue}, _samplers.GetCPUDescriptorHandleForHeapStart())
            _rtvIncrement = CInt(device.GetDescriptorHandleIncrementSize(DescriptorHeapType.RenderTargetView))
            _srvIncrement = CInt(device.GetDescriptorHandleIncrementSize(DescriptorHeapType.ConstantBufferViewShaderResourceViewUnorderedAccessView))

            For index = 0 To 2

                ' Index 0 is full size and indices 1 and 2 are a quarter per axis: 1920 by 1080
                ' gives 480 by 270, and the Max keeps a dimension below 4 pixels at 1.
                Dim description = ResourceDescription.Texture2D(Format.R16G16B16A16_Float, CUInt(If(index = 0, Width, Math.Max(1, Width \ 4))), CUInt(If(index = 0, Height, Math.Max(1, Height \ 4))))
                description.Flags = ResourceFlags.AllowRenderTarget
                ' Created in PixelShaderResource; every barrier in BeginScene, Resolve and Run
                ' assumes the images rest in that state between passes.
                _images(index) = device.CreateCommittedResource(New HeapProperties(HeapType.[Default]), HeapFlags.None, description, ResourceStates.PixelShaderResource)
                device.CreateRenderTargetView(_images(index), Nothing, _rtv.GetCPUDescriptorHandleForHeapStart() + index * _rtvIncrement)
                Dim viewDescription = New ShaderResourceViewDescription With {.Format = Format.R16G16B16A16_Float, .ViewDimension = ShaderResourceViewDimension.Texture2D, .Shader4ComponentMapping = 5768}
                viewDescription.Texture2D.MipLevels = 1
                ' Bind relies on this layout, reaching an image's view as slot 1020 plus its
                ' index.
                device.CreateShaderResourceView(_images(index), viewDescription, heap.GetCPUDescriptorHandleForHeapStart() + (1020 + index) * _srvIncrement)

            Next index

            Dim historyDescription = ResourceDescription.Texture2D(Format.R16G16B16A16_Float, CUInt(Width), CUInt(Height), 1, HistoryMipCount)
            historyDescription.Flags = ResourceFlags.AllowRenderTarget
            _historyColor = device.CreateCommittedResource(New HeapProperties(HeapType.Default), HeapFlags.None, historyDescription, ResourceStates.PixelShaderResource)
            ' Depth history is a single-channel float colour render target, written by the history
            ' pixel shader rather than by depth testing.
            Dim depthDescription = ResourceDescription.Texture2D(Format.R32_Float, CUInt(Width), CUInt(Height), 1, 1)
            depthDescription.Flags = ResourceFlags.AllowRenderTarget
            _historyDepth = device.CreateCommittedResource(New HeapProperties(HeapType.Default), HeapFlags.None, depthDescription, ResourceStates.PixelShaderResource)
            Dim shaderHandle = heap.GetCPUDescriptorHandleForHeapStart()
            Dim rtvHandle = _rtv.GetCPUDescriptorHandleForHeapStart()
            Dim colorSrv = New ShaderResourceViewDescription With {.Format = Format.R16G16B16A16_Float, .ViewDimension = ShaderResourceViewDimension.Texture2D, .Shader4ComponentMapping = 5768}
            colorSrv.Texture2D.MipLevels = HistoryMipCount
            device.CreateShaderResourceView(_historyColor, colorSrv, shaderHandle + HistoryColorDescriptor * _srvIncrement)
            Dim depthSrv = New ShaderResourceViewDescription With {.Format = Format.R32_Float, .ViewDimension = ShaderResourceViewDimension.Texture2D, .Shader4ComponentMapping = 5768}
            depthSrv.Texture2D.MipLevels = 1
            device.CreateShaderResourceView(_historyDepth, depthSrv, shaderHandle + HistoryDepthDescriptor * _srvIncrement)
            device.CreateRenderTargetView(_historyDepth, Nothing, rtvHandle + 3 * _rtvIncrement)

            ' Separate per-mip shader and render target views let the downsample pass read level
            ' n-1 while writing level n of the same resource.
            For level = 0 To HistoryMipCount - 1
                Dim mipSrv = New ShaderResourceViewDescription With {.Format = Format.R16G16B16A16_Float, .ViewDimension = ShaderResourceViewDimension.Texture2D, .Shader4ComponentMapping = 5768}
                mipSrv.Texture2D.MostDetailedMip = CUInt(level)
                mipSrv.Texture2D.MipLevels = 1
                device.CreateShaderResourceView(_historyColor, mipSrv, shaderHandle + (HistoryMipDescriptor + level) * _srvIncrement)
                Dim mipRtv = New RenderTargetViewDescription With {.Format = Format.R16G16B16A16_Float, .ViewDimension = RenderTargetViewDimension.Texture2D}
                mipRtv.Texture2D.MipSlice = CUInt(level)
                device.CreateRenderTargetView(_historyColor, mipRtv, rtvHandle + (4 + level) * _rtvIncrement)
            Next level

            ' Root parameters in the order Bind sets them: 0 source image at t0, 1 one image at
            ' t1, 2 sampler s0, 3 constant buffer b0, 4 two views at t4 and t5, and 5 depth at t3.
            Dim parameters = {New RootParameter1(New RootDescriptorTable1(New DescriptorRange1(DescriptorRangeType.ShaderResourceView, 1, 0, 0, UInt32.MaxValue)), ShaderVisibility.Pixel),
                              New RootParameter1(New RootDescriptorTable1(New DescriptorRange1(DescriptorRangeType.ShaderResourceView, 1, 1, 0, UInt32.MaxValue)), ShaderVisibility.Pixel),
                              New RootParameter1(New RootDescriptorTable1(New DescriptorRange1(DescriptorRangeType.Sampler, 1, 0, 0, UInt32.MaxValue)), ShaderVisibility.Pixel),
                              New RootParameter1(RootParameterType.ConstantBufferView, New RootDescriptor1(0), ShaderVisibility.Pixel),
                              New RootParameter1(New RootDescriptorTable1(New DescriptorRange1(DescriptorRangeType.ShaderResourceView, 2, 4, 0, UInt32.MaxValue)), ShaderVisibility.Pixel),
                              New RootParameter1(New RootDescriptorTable1(New DescriptorRange1(DescriptorRangeType.ShaderResourceView, 1, 3, 0, UInt32.MaxValue)), ShaderVisibility.Pixel)}
            _root = device.CreateRootSignature(New RootSignatureDescription1(RootSignatureFlags.AllowInputAssemblerInputLayout, parameters))

            Dim shaderSource As String
            Using stream = GetType(HdrPostProcessor).Assembly.GetManifestResourceStream("TaldaNex.PostProcessing.hlsl"), reader = New StreamReader(stream) : shaderSource = reader.ReadToEnd()
            End Using

            ' The order of these names fixes the indices used for _pipelines throughout the class.
            Dim entries = {"PSExtract", "PSBlurH", "PSBlurV", "PSComposite", "PSHistory", "PSDownsample"}
            Dim vertex = DxcShaderCompiler.Compile(shaderSource, "VSPost", "vs_5_0")
            For index = 0 To entries.Length - 1
                ' History writes two targets (float colour plus R32 depth) and composite writes
                ' 8-bit UNorm. The caller's target and the history views bound in CaptureHistory
                ' must match these formats.
                Dim formats = If(index = 4, {Format.R16G16B16A16_Float, Format.R32_Float}, If(index = 3, {Format.R8G8B8A8_UNorm}, {Format.R16G16B16A16_Float}))
                _pipelines(index) = device.CreateGraphicsPipelineState(New GraphicsPipelineStateDescription() With {.RootSignature = _root, .VertexShader = vertex, .PixelShader = DxcShaderCompiler.Compile(shaderSource, entries(index), "ps_5_0"), .BlendState = BlendDescription.Opaque, .RasterizerState = RasterizerDescription.CullNone, .DepthStencilState = DepthStencilDescription.None, .SampleMask = UInt32.MaxValue, .PrimitiveTopologyType = PrimitiveTopologyType.Triangle, .RenderTargetFormats = formats, .SampleDescription = New SampleDescription(1, 0)})
            Next index

            ' frameCount must be at least 1; frames passed to Resolve index this array directly.
            ReDim _buffers(frameCount - 1)
            For index = 0 To frameCount - 1 : _buffers(index) = device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(256UL), ResourceStates.GenericRead) : Next index

        End Sub

        ''' <summary>
        ''' Moves image 0 to RenderTarget and points context.Rtv at its view, so the scene is drawn
        ''' into the HDR texture. Resolve performs the matching transition back.
        ''' </summary>
        Public Sub BeginScene(context As RenderContext)

            context.CommandList.ResourceBarrierTransition(_images(0), ResourceStates.PixelShaderResource, ResourceStates.RenderTarget)
            context.Rtv = _rtv.GetCPUDescriptorHandleForHeapStart()

        End Sub

        ''' <summary>
        ''' Fills the constants, captures history, runs the optional bloom passes, and then
        ''' composites into target. Depth must be in DepthWrite on entry, and it is returned to that
        ''' state at the end.
        ''' </summary>
        Public Sub Resolve(context As RenderContext, target As CpuDescriptorHandle, frame As Integer, settings As LightingSettingsComponent, depth As ID3D12Resource, view As Matrix4x4, projection As Matrix4x4, camera As Vector3)

            Dim commandList = context.CommandList
            commandList.OMSetRenderTargets(1, target)
            ' Depth becomes readable for the passes that bind slot 1019 through table 5.
            commandList.ResourceBarrierTransition(depth, ResourceStates.DepthWrite, ResourceStates.PixelShaderResource)
            commandList.ResourceBarrierTransition(_images(0), ResourceStates.RenderTarget, ResourceStates.PixelShaderResource)
            _parameters(0) = settings.Exposure : _parameters(1) = settings.Bloom : _parameters(2) = settings.BloomThreshold : _parameters(3) = settings.Vignette
            _parameters(4) = settings.Saturation : _parameters(5) = settings.Contrast : _parameters(6) = settings.ToneMapper
            _parameters(8) = settings.GradeRed : _parameters(9) = settings.GradeGreen : _parameters(10) = settings.GradeBlue
            ' Texel size of the quarter images: a 1920-wide screen gives 1 / 480, about 0.00208.
            _parameters(12) = 1.0F / CSng(Math.Max(1, Width \ 4)) : _parameters(13) = 1.0F / CSng(Math.Max(1, Height \ 4))
            _parameters(16) = If(RayActive, 1, 0)
            _parameters(17) = CSng(Math.Max(1, RayWidth)) : _parameters(18) = CSng(Math.Max(1, RayHeight))
            Dim inverse As Matrix4x4
            Matrix4x4.Invert(view * projection, inverse)
            ' Reinterprets floats 20 to 35 as one matrix and copies the inverse view-projection
            ' into them.
            MemoryMarshal.CreateReadOnlySpan(inverse, 1).CopyTo(MemoryMarshal.Cast(Of Single, Matrix4x4)(_parameters.AsSpan(20, 16)))
            _parameters(36) = camera.X : _parameters(37) = camera.Y : _parameters(38) = camera.Z
            ' Fog colour components are raised to the power 2.2, so an input of 0.5 becomes about
            ' 0.218.
            _parameters(40) = MathF.Pow(settings.FogRed, 2.2F) : _parameters(41) = MathF.Pow(settings.FogGreen, 2.2F) : _parameters(42) = MathF.Pow(settings.FogBlue, 2.2F)
            _parameters(44) = settings.FogDensity : _parameters(45) = settings.FogStartDistance : _parameters(46) = settings.FogMaxOpacity : _parameters(47) = If(settings.FogEnabled, 1, 0)
            _parameters(48) = settings.FogBaseHeight : _parameters(49) = settings.FogHeightFalloff : _parameters(50) = If(settings.FogAffectsSky, 1, 0)
            _parameters(51) = 1000.0F : _parameters(52) = CSng(Width) : _parameters(53) = CSng(Height)
            ' Negated third column of the view matrix, M13 through M43, stored in slots 56 to 59.
            _parameters(56) = -view.M13 : _parameters(57) = -view.M23 : _parameters(58) = -view.M33 : _parameters(59) = -view.M43
            ' Copies the whole 64-float block into this frame's buffer. frame must be below the
            ' frameCount given to the constructor.
            _parameters.AsSpan.CopyTo(_buffers(frame).Map(Of Single)(0, _parameters.Length))
            _buffers(frame).Unmap(0)
            ' Runs after image 0 has returned to PixelShaderResource, so the history pass can
            ' sample it, and before bloom.
            CaptureHistory(context, frame)
            _HistoryValid = True
            _HistoryViewProjection = view * projection

            ' Extract goes from image 0 to image 1, blur H from 1 to 2, and blur V from 2 back to
            ' 1. The result ends in image 1, which Bind always exposes at t1 through slot 1021.
            ' With Bloom at zero or below, image 1 keeps whatever it last held.
            If settings.Bloom > 0.0F Then Run(context, frame, 0, 0, 1) : Run(context, frame, 1, 1, 2) : Run(context, frame, 2, 2, 1)
            context.Rtv = target
            commandList.SetGraphicsRootSignature(_root)
            commandList.SetPipelineState(_pipelines(3))
            ' Source 0 makes table 0 read the full-size scene image for the composite.
            Bind(commandList, frame, 0)
            commandList.OMSetRenderTargets(1, target)
            commandList.RSSetViewport(New Viewport(0, 0, CSng(Width), CSng(Height)))
            commandList.RSSetScissorRect(New RectI(0, 0, Width, Height))
            commandList.IASetPrimitiveTopology(Vortice.Direct3D.PrimitiveTopology.TriangleList)
            commandList.DrawInstanced(3, 1, 0, 0)
            context.DrawCalls += 1
            commandList.ResourceBarrierTransition(depth, ResourceStates.PixelShaderResource, ResourceStates.DepthWrite)

        End Sub

        ''' <summary>
        ''' Draws the history pass into mip 0 and the depth history, then fills mips 1 to 5, each
        ''' from the level above. All history subresources end in PixelShaderResource.
        ''' </summary>
        Private Sub CaptureHistory(context As RenderContext, frame As Integer)

            Dim commandList = context.CommandList
            Dim handle = _rtv.GetCPUDescriptorHandleForHeapStart()
            Using GpuMarkers.Scope(commandList, "Reflection history")
                commandList.ResourceBarrierTransition(_historyColor, ResourceStates.PixelShaderResource, ResourceStates.RenderTarget)
                commandList.ResourceBarrierTransition(_historyDepth, ResourceStates.PixelShaderResource, ResourceStates.RenderTarget)
                commandList.SetGraphicsRootSignature(_root) : commandList.SetPipelineState(_pipelines(4)) : Bind(commandList, frame, 0)
                ' The target order matches the history pipeline's formats: colour mip 0 at RTV 4
                ' first, depth at RTV 3 second.
                commandList.OMSetRenderTargets({handle + 4 * _rtvIncrement, handle + 3 * _rtvIncrement}) : commandList.RSSetViewport(New Viewport(0, 0, CSng(Width), CSng(Height)))
                commandList.RSSetScissorRect(New RectI(0, 0, Width, Height)) : commandList.IASetPrimitiveTopology(Vortice.Direct3D.PrimitiveTopology.TriangleList)
                commandList.DrawInstanced(3, 1, 0, 0) : context.DrawCalls += 1
                ' Depth history is finished here, so only the colour mips still need transitions.
                commandList.ResourceBarrierTransition(_historyDepth, ResourceStates.RenderTarget, ResourceStates.PixelShaderResource)
                commandList.SetPipelineState(_pipelines(5))
                ' Each step transitions only level-1 to a readable state, points table 0 at its
                ' single-mip view and draws into level. Level 3 of a 1920-wide history is
                ' therefore drawn at 240 pixels.
                For level = 1 To HistoryMipCount - 1
                    commandList.ResourceBarrierTransition(_historyColor, ResourceStates.RenderTarget, ResourceStates.PixelShaderResource, CUInt(level - 1))
                    Dim source = _heap.GetGPUDescriptorHandleForHeapStart() : source.Ptr += CULng((HistoryMipDescriptor + level - 1) * _srvIncrement)
                    commandList.SetGraphicsRootDescriptorTable(0, source)
                    commandList.OMSetRenderTargets(handle + (4 + level) * _rtvIncrement)
                    Dim levelWidth = Math.Max(1, Width >> level) : Dim levelHeight = Math.Max(1, Height >> level)
                    commandList.RSSetViewport(New Viewport(0, 0, CSng(levelWidth), CSng(levelHeight)))
                    commandList.RSSetScissorRect(New RectI(0, 0, levelWidth, levelHeight)) : commandList.DrawInstanced(3, 1, 0, 0) : context.DrawCalls += 1
                Next level
                ' After the loop, levels 0 to 4 are readable and only the last level is still a
                ' render target. This barrier brings the whole resource back to
                ' PixelShaderResource.
                commandList.ResourceBarrierTransition(_historyColor, ResourceStates.RenderTarget, ResourceStates.PixelShaderResource, HistoryMipCount - 1)
            End Using

        End Sub
        ''' <summary>
        ''' Writes views with no resource into the history colour and depth slots of heap, so those
        ''' slots hold valid descriptors. The mip slots are left as they are.
        ''' </summary>
        Public Shared Sub WriteNullHistoryViews(device As ID3D12Device, heap As ID3D12DescriptorHeap)

            Dim increment = CInt(device.GetDescriptorHandleIncrementSize(DescriptorHeapType.ConstantBufferViewShaderResourceViewUnorderedAccessView))
            Dim colorView = New ShaderResourceViewDescription With {.Format = Format.R16G16B16A16_Float, .ViewDimension = ShaderResourceViewDimension.Texture2D, .Shader4ComponentMapping = 5768}
            colorView.Texture2D.MipLevels = 1
            Dim depthView = New ShaderResourceViewDescription With {.Format = Format.R32_Float, .ViewDimension = ShaderResourceViewDimension.Texture2D, .Shader4ComponentMapping = 5768}
            depthView.Texture2D.MipLevels = 1
            device.CreateShaderResourceView(Nothing, colorView, heap.GetCPUDescriptorHandleForHeapStart() + HistoryColorDescriptor * increment)
            device.CreateShaderResourceView(Nothing, depthView, heap.GetCPUDescriptorHandleForHeapStart() + HistoryDepthDescriptor * increment)

        End Sub
        ''' <summary>
        ''' Sets both descriptor heaps and all six root parameters. source selects the image read at
        ''' t0, while t1 always reads image 1 at slot 1021.
        ''' </summary>
        Private Sub Bind(cl As ID3D12GraphicsCommandList, frame As Integer, source As Integer)

            cl.SetDescriptorHeaps({_heap, _samplers})
            Dim gpu = _heap.GetGPUDescriptorHandleForHeapStart()
            gpu.Ptr += CULng((1020 + source) * _srvIncrement)
            cl.SetGraphicsRootDescriptorTable(0, gpu)
            gpu = _heap.GetGPUDescriptorHandleForHeapStart()
            gpu.Ptr += CULng(1021 * _srvIncrement)
            cl.SetGraphicsRootDescriptorTable(1, gpu)
            cl.SetGraphicsRootDescriptorTable(2, _samplers.GetGPUDescriptorHandleForHeapStart())
            cl.SetGraphicsRootConstantBufferView(3, _buffers(frame).GPUVirtualAddress)
            ' With RayActive off, table 4 points at heap start, covering slots 0 and 1 for t4 and
            ' t5.
            cl.SetGraphicsRootDescriptorTable(4, If(RayActive, RayHandle, _heap.GetGPUDescriptorHandleForHeapStart()))
            gpu = _heap.GetGPUDescriptorHandleForHeapStart() : gpu.Ptr += CULng(DepthDescriptor * _srvIncrement) : cl.SetGraphicsRootDescriptorTable(5, gpu)

        End Sub

        ''' <summary>
        ''' One quarter-size pass that reads image source through table 0 and writes image target.
        ''' </summary>
        Private Sub Run(context As RenderContext, frame As Integer, pipeline As Integer, source As Integer, target As Integer)

            Dim commandList = context.CommandList
            Dim scaledWidth = Math.Max(1, Width \ 4)
            Dim scaledHeight = Math.Max(1, Height \ 4)
            ' Target goes to RenderTarget only for this draw and returns to PixelShaderResource
            ' afterwards. This keeps the resting state the next pass expects.
            commandList.ResourceBarrierTransition(_images(target), ResourceStates.PixelShaderResource, ResourceStates.RenderTarget)
            commandList.SetGraphicsRootSignature(_root)
            commandList.SetPipelineState(_pipelines(pipeline))
            Bind(commandList, frame, source)
            commandList.OMSetRenderTargets(1, _rtv.GetCPUDescriptorHandleForHeapStart() + target * _rtvIncrement)
            commandList.RSSetViewport(New Viewport(0, 0, CSng(scaledWidth), CSng(scaledHeight)))
            commandList.RSSetScissorRect(New RectI(0, 0, scaledWidth, scaledHeight))
            commandList.IASetPrimitiveTopology(Vortice.Direct3D.PrimitiveTopology.TriangleList)
            commandList.DrawInstanced(3, 1, 0, 0)
            context.DrawCalls += 1
            commandList.ResourceBarrierTransition(_images(target), ResourceStates.RenderTarget, ResourceStates.PixelShaderResource)

        End Sub

        ''' <summary>
        ''' Releases everything this class created. The shared heap passed to the constructor is
        ''' left to its owner.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose

            For Each texture In _images : texture?.Dispose() : Next texture
            _historyColor?.Dispose() : _historyDepth?.Dispose()
            For Each pipeline In _pipelines : pipeline?.Dispose() : Next pipeline
            If _buffers IsNot Nothing Then
                For Each resource In _buffers : resource?.Dispose() : Next resource
            End If
            _root?.Dispose() : _rtv?.Dispose() : _samplers?.Dispose()

        End Sub


    End Class

End Namespace
