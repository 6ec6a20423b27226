/*
 * Traces a reduced-resolution effects image with a DirectX Raytracing pipeline and can denoise it
 * with a temporal pass followed by five wavelet passes. The constructor compiles the shaders and
 * builds the root signatures, the pipelines, the shader table and the per-frame resources. Each
 * frame the caller runs Prepare and then Record. Prepare resizes images, swaps geometry and fills
 * the constant and instance buffers. Record emits the acceleration-structure builds, the ray
 * dispatch and the filter passes into a command list. History state (ping-pong indices, validity
 * and the previous camera) is shared between the two, and the timestamps resolved by Record for a
 * frame slot are read back the next time that slot is prepared.
 */
using System.Buffers.Binary;
using System.Diagnostics;
using System.Numerics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Vortice.Direct3D12;
using Vortice.DXGI;

namespace TaldaNex.RayTracing;

public sealed class RayEffectsRenderer : IDisposable
{
    /// <summary>
    /// Heap slots 1010-1017 hold SRVs and then UAVs for images 0-3, and slots 1024-1039 hold SRVs
    /// and then UAVs for images 4-11 (see SrvSlot and UavSlot). The ray root signature's bindless
    /// table covers the 1010 slots below FirstDescriptor.
    /// </summary>
    public const int FirstDescriptor = 1010;
    public const int ExtraDescriptor = 1024;
    /// <summary>
    /// The highest slot used is UavSlot(11) = 1039, so the heap must hold at least 1040
    /// descriptors.
    /// </summary>
    public const int RequiredDescriptors = 1040;
    /// <summary>
    /// These are indices into _images. Images 2 and 3 alternate as the colour history and images 6
    /// and 7 as the moments, chosen by _historyIndex and _momentsIndex. The two variance images are
    /// single-channel.
    /// </summary>
    const int Raw = 0, Guide = 1, Final = 4, PreviousGuide = 5, TempA = 8, TempB = 9, VarianceA = 10, VarianceB = 11,
        ImageCount = 12;
    /// <summary>
    /// These are the step sizes for the five wavelet passes, sent to the shader as a root constant.
    /// The pass count also decides which pass writes the history and which writes Final.
    /// </summary>
    static readonly int[] AtrousSteps = [1, 2, 4, 8, 16];
    /// <summary>
    /// This is the resting state of every image between passes; each pass transitions out of it and
    /// back.
    /// </summary>
    const ResourceStates ShaderRead = ResourceStates.NonPixelShaderResource | ResourceStates.PixelShaderResource;
    readonly ID3D12Device _device;
    readonly ID3D12Device5 _device5;
    readonly ID3D12DescriptorHeap _heap, _samplers;
    /// <summary>
    /// This callback blocks until the GPU is idle, and is called before freeing resources that a
    /// submitted frame may still read.
    /// </summary>
    readonly Action _waitForGpu;
    readonly ID3D12RootSignature _root, _filterRoot;
    readonly ID3D12StateObject _pipeline;
    readonly ID3D12PipelineState _temporalPipeline, _atrousPipeline;
    readonly ID3D12Resource _blueNoise, _shaderTable;
    readonly Frame[] _frames;
    readonly ID3D12QueryHeap _queries;
    readonly ID3D12Resource _timings;
    readonly ulong _frequency;
    readonly int _increment;
    readonly ID3D12Resource[] _images = new ID3D12Resource[ImageCount];
    BottomLevel? _world;
    RayGeometry? _worldSource, _lastActors;
    Matrix4x4 _lastViewProjection;
    Vector3 _lastCamera;
    RayEffectsSettings _lastSettings;
    /// <summary>
    /// The lighting revision starts at -1 so the first Prepare sees a change. _historyIndex 2 and
    /// _momentsIndex 6 are the readable halves of the 2/3 and 6/7 pairs; each denoised frame writes
    /// the other half.
    /// </summary>
    int _lastLightingRevision = -1, _historyFrames, _historyIndex = 2, _momentsIndex = 6;
    int _width, _height;
    uint _sequence;
    bool _historyValid, _disposed;
    public double AccelerationMilliseconds { get; private set; }
    public double TraceMilliseconds { get; private set; }
    public double PrepareMilliseconds { get; private set; }
    public int BottomLevelBuilds { get; private set; }
    public int BottomLevelUpdates { get; private set; }
    public int TopLevelUpdates { get; private set; }
    public int TriangleCount { get; private set; }
    public int HistoryFrames => _historyFrames;
    public GpuDescriptorHandle OutputHandle { get; private set; }
    public int Width => _width;
    public int Height => _height;

    public RayEffectsRenderer(
        ID3D12Device device,
        ID3D12CommandQueue queue,
        ID3D12DescriptorHeap heap,
        ID3D12DescriptorHeap samplers,
        int frameCount,
        Action waitForGpu)
    {
        byte[] shader = RayShaderCompiler.Compile("RayEffects.hlsl", "lib_6_3");
        byte[] temporal = RayShaderCompiler.Compile("RayDenoise.hlsl", "cs_6_0", "Temporal");
        byte[] atrous = RayShaderCompiler.Compile("RayDenoise.hlsl", "cs_6_0", "Atrous");
        // The check runs before any GPU object is created, so a heap that is too small throws
        // without allocating anything.
        if (heap.Description.DescriptorCount < RequiredDescriptors)
            throw new InvalidOperationException($"Ray tracing needs {RequiredDescriptors} shader-visible descriptors.");

        // Every object passed to Own is released in reverse order if the constructor throws before
        // Commit. After Commit they belong to this renderer, and Dispose releases them.
        using var initialization = new InitializationResources();
        _device = device;
        // The Device5 reference is owned and released in Dispose; the base device passed in is
        // not.
        _device5 = initialization.Own(device.QueryInterface<ID3D12Device5>());
        _heap = heap; _samplers = samplers; _waitForGpu = waitForGpu;
        _increment = (int)device.GetDescriptorHandleIncrementSize(DescriptorHeapType.CbvSrvUav);
        // Parameters 0-3 are root SRVs t0-t3 (top level, world data, actor data, lights).
        // Parameter 4 is a volatile bindless table of 1010 SRVs from register t10, and 5 holds the
        // two UAVs for Raw and Guide. Parameter 6 is one sampler, 7 is b0 for the frame constants,
        // 8 is b3 for the environment constants, 9 is t9 for the environment pixels and 10 is t0
        // in space 1 for the blue noise. Record binds them by these indices.
        _root = initialization.Own(device.CreateRootSignature(new RootSignatureDescription1(RootSignatureFlags.None,
            Srv(0), Srv(1), Srv(2), Srv(3),
            new(new RootDescriptorTable1(new DescriptorRange1(DescriptorRangeType.ShaderResourceView, FirstDescriptor, 10, 0, 0,
                DescriptorRangeFlags.DescriptorsVolatile)), ShaderVisibility.All),
            Table(DescriptorRangeType.UnorderedAccessView, 2), Table(DescriptorRangeType.Sampler, 1),
            Cbv(), new(RootParameterType.ConstantBufferView, new RootDescriptor1(3, 0), ShaderVisibility.All), Srv(9),
            new(RootParameterType.ShaderResourceView, new RootDescriptor1(0, 1), ShaderVisibility.All))));
        // The filter passes bind five single-SRV tables t0-t4, three single-UAV tables u0-u2, the
        // filter constants at b0 and four root constants at b1. Only the first constant, the
        // wavelet step, is set.
        _filterRoot = initialization.Own(device.CreateRootSignature(new RootSignatureDescription1(RootSignatureFlags.None,
            Table(DescriptorRangeType.ShaderResourceView, 1), Table(DescriptorRangeType.ShaderResourceView, 1, 1),
            Table(DescriptorRangeType.ShaderResourceView, 1, 2), Table(DescriptorRangeType.ShaderResourceView, 1, 3),
            Table(DescriptorRangeType.ShaderResourceView, 1, 4), Table(DescriptorRangeType.UnorderedAccessView, 1),
            Table(DescriptorRangeType.UnorderedAccessView, 1, 1), Table(DescriptorRangeType.UnorderedAccessView, 1, 2),
            Cbv(), new(new RootConstants(1, 0, 4), ShaderVisibility.All))));
        // The payload is at most 52 bytes, hit attributes take 8 bytes, and the recursion depth is
        // 1, so only ray generation can call TraceRay.
        _pipeline = initialization.Own(_device5.CreateStateObject(new StateObjectDescription(StateObjectType.RaytracingPipeline,
            new StateSubObject(new DxilLibraryDescription(shader, new ExportDescription { Name = "RayGeneration" }, new ExportDescription { Name = "SurfaceMiss" }, new ExportDescription { Name = "SurfaceHit" }, new ExportDescription { Name = "SurfaceAnyHit" })),
            new StateSubObject(new HitGroupDescription { HitGroupExport = "SurfaceGroup", Type = HitGroupType.Triangles, AnyHitShaderImport = "SurfaceAnyHit", ClosestHitShaderImport = "SurfaceHit" }),
            new StateSubObject(new GlobalRootSignature(_root)),
            new StateSubObject(new RaytracingShaderConfig(52, 8)),
            new StateSubObject(new RaytracingPipelineConfig(1)))));
        _temporalPipeline = initialization.Own(device.CreateComputePipelineState(new ComputePipelineStateDescription
        { RootSignature = _filterRoot, ComputeShader = temporal }));
        _atrousPipeline = initialization.Own(device.CreateComputePipelineState(new ComputePipelineStateDescription
        { RootSignature = _filterRoot, ComputeShader = atrous }));
        _blueNoise = initialization.Own(Buffer(device, 16384, HeapType.Upload, ResourceStates.GenericRead));
        Write(_blueNoise, MemoryMarshal.AsBytes(BlueNoise.Texels.AsSpan()));
        // The table holds three 64-byte records: ray generation at 0, miss at 64 and the hit group
        // at 128. 64 is the DXR table alignment, and each record holds only a 32-byte identifier
        // with no local root arguments.
        _shaderTable = initialization.Own(Buffer(device, 3 * 64, HeapType.Upload, ResourceStates.GenericRead));
        var table = new byte[192];
        using (var properties = _pipeline.QueryInterface<ID3D12StateObjectProperties>())
        {
            string[] names = ["RayGeneration", "SurfaceMiss", "SurfaceGroup"];
            for (int i = 0; i < names.Length; i++)
            {
                nint identifier = properties.GetShaderIdentifier(names[i]);
                // A zero pointer means the state object does not export that name.
                if (identifier == 0) throw new InvalidOperationException("Missing DXR shader identifier: " + names[i]);
                Marshal.Copy(identifier, table, i * 64, 32);
            }
        }
        Write(_shaderTable, table);
        // There is one Frame per frame in flight, and Prepare rewrites its buffers for that index.
        _frames = Enumerable.Range(0, frameCount).Select(_ => initialization.Own(new Frame(device, _device5))).ToArray();
        queue.GetTimestampFrequency(out _frequency).CheckError();
        // Each frame slot gets four timestamps: start, after the acceleration builds, before
        // tracing, and after the last pass. They resolve into that slot's 32 bytes of the readback
        // buffer.
        _queries = initialization.Own(device.CreateQueryHeap<ID3D12QueryHeap>(new QueryHeapDescription(QueryHeapType.Timestamp, (uint)frameCount * 4, 0)));
        _timings = initialization.Own(Buffer(device, (ulong)frameCount * 32, HeapType.Readback, ResourceStates.CopyDest));
        initialization.Commit();
    }

    static RootParameter1 Srv(uint register) => new(RootParameterType.ShaderResourceView, new RootDescriptor1(register, 0), ShaderVisibility.All);
    static RootParameter1 Cbv() => new(RootParameterType.ConstantBufferView, new RootDescriptor1(0, 0), ShaderVisibility.All);
    static RootParameter1 Table(DescriptorRangeType type, uint count, uint register = 0) => new(new RootDescriptorTable1(new DescriptorRange1(type, count, register, flags: DescriptorRangeFlags.None)), ShaderVisibility.All);

    /// <summary>
    /// The size is rounded up to a multiple of 256 with a minimum of 256. For example, 0 becomes
    /// 256, 192 becomes 256, and 3 * 176 = 528 becomes 768.
    /// </summary>
    static ID3D12Resource Buffer(ID3D12Device device, ulong size, HeapType heap, ResourceStates state, bool uav = false)
    {
        var description = ResourceDescription.Buffer(Math.Max(256, (size + 255) & ~255UL), ResourceFlags.None);
        if (uav) description.Flags |= ResourceFlags.AllowUnorderedAccess;
        return device.CreateCommittedResource(new HeapProperties(heap), HeapFlags.None, description, state);
    }

    /// <summary>
    /// Maps subresource 0, copies the bytes from offset 0 and unmaps. The span must fit within the
    /// buffer.
    /// </summary>
    static void Write(ID3D12Resource resource, ReadOnlySpan<byte> bytes)
    {
        bytes.CopyTo(resource.Map<byte>(0, bytes.Length));
        resource.Unmap(0);
    }
    static void WriteFloats(ID3D12Resource resource, float[] values) => Write(resource, MemoryMarshal.AsBytes(values.AsSpan()));
    /// <summary>
    /// Images below Final map to slots 1010-1013 and the rest to 1024-1031. For example, Final (4)
    /// lands on 1024 and VarianceB (11) on 1031.
    /// </summary>
    static int SrvSlot(int image) => image < Final ? FirstDescriptor + image : ExtraDescriptor + image - Final;
    /// <summary>
    /// UAV slots mirror the SRV ones: images 0-3 go to 1014-1017 and images 4-11 to 1032-1039.
    /// Raw's UAV at 1014 starts the two-entry ray output table.
    /// </summary>
    static int UavSlot(int image) => image < Final ? 1014 + image : 1032 + image - Final;
    /// <summary>
    /// Turns a heap slot into a shader-visible handle. For example, slot 1024 with a 32-byte
    /// increment is heap start + 32768.
    /// </summary>
    GpuDescriptorHandle Gpu(int slot)
    {
        var handle = _heap.GetGPUDescriptorHandleForHeapStart();
        handle.Ptr += (ulong)(slot * _increment);
        return handle;
    }

    /// <summary>
    /// Must run for a frame index before Record uses that index. It only writes CPU-visible
    /// buffers, except when a resolution or world change waits for the GPU and replaces GPU
    /// resources.
    /// </summary>
    public void Prepare(int frameIndex, RayGeometry world, RayGeometry actors, int width,
        int height, RayEffectsSettings settings, Matrix4x4 view, Matrix4x4 projection, Vector3 camera,
        Vector3 ambient, int lightCount, int lightingRevision)
    {
        var watch = Stopwatch.StartNew();
        var frame = _frames[frameIndex];
        // Issued is set by Record, so the readback holds the timestamps resolved the last time
        // this slot was recorded; they are meaningful once that submission has completed. Example:
        // 25,000 ticks at 10,000,000 Hz give 2.5 ms.
        if (frame.Issued)
        {
            var readback = _timings.Map<ulong>(0, _frames.Length * 4);
            int offset = frameIndex * 4;
            AccelerationMilliseconds = (readback[offset + 1] - readback[offset]) * 1000.0 / _frequency;
            // This span runs from the ray dispatch through the filter passes and the guide copy,
            // not just the trace.
            TraceMilliseconds = (readback[offset + 3] - readback[offset + 2]) * 1000.0 / _frequency;
            _timings.Unmap(0);
        }
        // Ceiling division with a floor of 1: width 1920 with divisor 3 gives 640, and 1921 gives
        // 641. ResolutionDivisor must be at least 1.
        int nextWidth = Math.Max(1, (width + settings.ResolutionDivisor - 1) / settings.ResolutionDivisor);
        int nextHeight = Math.Max(1, (height + settings.ResolutionDivisor - 1) / settings.ResolutionDivisor);
        // The width starts at 0, so the first Prepare always allocates images. The wait lets
        // Resize free images that a submitted frame may still read.
        if (_width != nextWidth || _height != nextHeight)
        {
            _waitForGpu();
            Resize(nextWidth, nextHeight);
            _historyValid = false;
        }
        // Geometry is compared by reference, so new data written into the same object is not
        // re-uploaded. The fields are cleared before the new structure is built, so if the
        // constructor throws, the next call retries instead of keeping a disposed structure.
        if (!ReferenceEquals(_worldSource, world))
        {
            _waitForGpu();
            _world?.Dispose();
            _world = null;
            _worldSource = null;
            _world = new BottomLevel(_device, _device5, world, dynamic: false);
            _worldSource = world;
            _historyValid = false;
        }
        // Actors are tracked per frame slot because each slot has its own dynamic structure. If
        // the vertex count matches, the buffers are reused and marked dirty so Record updates in
        // place. Otherwise a new structure is allocated and fully built.
        if (!ReferenceEquals(frame.ActorSource, actors))
        {
            if (frame.Actors is null || frame.Actors.VertexCount != actors.Positions.Length)
            {
                frame.Actors?.Dispose();
                frame.Actors = null;
                frame.Actors = new BottomLevel(_device, _device5, actors, dynamic: true);
            }
            else frame.Actors.Upload(actors);
            frame.ActorSource = actors;
        }
        TriangleCount = world.Triangles.Length + actors.Triangles.Length;

        var viewProjection = view * projection;
        // A change in settings or lighting revision discards the history. The previous matrix and
        // camera then equal the current ones, so the filter constants carry no motion.
        if (_lastSettings != settings || _lastLightingRevision != lightingRevision) _historyValid = false;
        var previousViewProjection = _historyValid ? _lastViewProjection : viewProjection;
        var previousCamera = _historyValid ? _lastCamera : camera;
        _lastViewProjection = viewProjection;
        _lastCamera = camera;
        _lastActors = actors;
        _lastSettings = settings;
        _lastLightingRevision = lightingRevision;
        // Invert's success flag is ignored; a singular matrix yields an inverse filled with NaN.
        Matrix4x4.Invert(viewProjection, out var inverse);
        // The layout is 64 floats, exactly the 256-byte buffer: 0-15 inverse view-projection,
        // 16-18 camera, 20-22 ambient, 23 light count, 24-26 effect strengths (0 when an effect is
        // off), 27 distance, 28 AO radius and 29 sequence. Slot 19 and slots 30-63 stay zero.
        var constants = new float[64];
        MemoryMarshal.Cast<float, Matrix4x4>(constants.AsSpan(0, 16))[0] = inverse;
        constants[16] = camera.X; constants[17] = camera.Y; constants[18] = camera.Z;
        constants[20] = ambient.X; constants[21] = ambient.Y; constants[22] = ambient.Z;
        constants[23] = lightCount;
        constants[24] = settings.Reflections ? settings.ReflectionStrength : 0;
        constants[25] = settings.GlobalIllumination ? settings.GiStrength : 0;
        constants[26] = settings.AmbientOcclusion ? settings.AoStrength : 0;
        constants[27] = settings.Distance;
        constants[28] = settings.AoRadius;
        // The value cycles through 0 to 4095, a range a float holds exactly.
        constants[29] = (float)(_sequence++ % 4096);
        WriteFloats(frame.Constants, constants);

        // Two 64-byte instance descriptions sit in one zeroed array: the world at offset 0 with ID
        // 0, and the actors at 64 with ID 1.
        var instances = new byte[128];
        WriteInstance(instances.AsSpan(0, 64), 0, world.Triangles.Length != 0, _world!.Result.GPUVirtualAddress);
        WriteInstance(instances.AsSpan(64, 64), 1, actors.Triangles.Length != 0, frame.Actors!.Result.GPUVirtualAddress);
        Write(frame.Instances, instances);
        // The history frame count restarts whenever the history is invalid, for any reason.
        if (!_historyValid) _historyFrames = 0;
        // The filter layout is: 0-15 inverse current view-projection, 16-31 previous
        // view-projection, 32-34 camera, 36-38 previous camera, 40-41 trace resolution, and 42
        // history flag (1 or 0).
        var filterConstants = new float[64];
        var filterMatrices = MemoryMarshal.Cast<float, Matrix4x4>(filterConstants.AsSpan(0, 32));
        filterMatrices[0] = inverse; filterMatrices[1] = previousViewProjection;
        filterConstants[32] = camera.X; filterConstants[33] = camera.Y; filterConstants[34] = camera.Z;
        filterConstants[36] = previousCamera.X; filterConstants[37] = previousCamera.Y; filterConstants[38] = previousCamera.Z;
        filterConstants[40] = _width;
        filterConstants[41] = _height;
        filterConstants[42] = _historyValid ? 1 : 0;
        WriteFloats(frame.FilterConstants, filterConstants);
        PrepareMilliseconds = watch.Elapsed.TotalMilliseconds;
    }

    /// <summary>
    /// Fills one D3D12 raytracing instance description. Bytes 0-47 hold an identity 3x4 transform,
    /// which relies on zeroed input for the off-diagonal entries. Offset 48 holds the 24-bit ID
    /// with the 8-bit mask in its top byte; a mask of 0 hides the instance from every ray. Offset
    /// 52 holds hit-group contribution 0 with flag 0x01 (triangle cull disable), and offset 56
    /// holds the BLAS address.
    /// </summary>
    static void WriteInstance(Span<byte> bytes, uint id, bool enabled, ulong address)
    {
        var floats = MemoryMarshal.Cast<byte, float>(bytes[..(3 * 16)]);
        floats[0] = floats[1 * 4 + 1] = floats[2 * 4 + 2] = 1;
        BinaryPrimitives.WriteUInt32LittleEndian(bytes[48..], id | (enabled ? 0xFF000000U : 0U));
        BinaryPrimitives.WriteUInt32LittleEndian(bytes[52..], 0x01000000);
        BinaryPrimitives.WriteUInt64LittleEndian(bytes[56..], address);
    }

    /// <summary>
    /// All twelve textures are created before the old ones are touched, so a failed allocation
    /// frees only the new ones and leaves the current set intact. Each old image is then released
    /// and its SRV and UAV rewritten at its fixed slot, so handles from Gpu stay valid across
    /// resizes.
    /// </summary>
    void Resize(int width, int height)
    {
        Format FormatOf(int image) => image is VarianceA or VarianceB ? Format.R16_Float : Format.R16G16B16A16_Float;
        using var resize = new InitializationResources();
        var images = new ID3D12Resource[ImageCount];
        for (int image = 0; image < ImageCount; image++)
        {
            var description = ResourceDescription.Texture2D(FormatOf(image), (uint)width, (uint)height, flags: ResourceFlags.AllowUnorderedAccess);
            images[image] = resize.Own(_device.CreateCommittedResource(new HeapProperties(HeapType.Default), HeapFlags.None,
                description, ShaderRead));
        }
        for (int image = 0; image < ImageCount; image++)
        {
            _images[image]?.Dispose();
            _images[image] = images[image];
            var shader = new ShaderResourceViewDescription { Format = FormatOf(image), ViewDimension = ShaderResourceViewDimension.Texture2D, Shader4ComponentMapping = 5768 /* D3D12_DEFAULT_SHADER_4_COMPONENT_MAPPING */ };
            shader.Texture2D.MipLevels = 1;
            _device.CreateShaderResourceView(_images[image], shader, _heap.GetCPUDescriptorHandleForHeapStart() + SrvSlot(image) * _increment);
            var unordered = new UnorderedAccessViewDescription { Format = FormatOf(image), ViewDimension = UnorderedAccessViewDimension.Texture2D };
            _device.CreateUnorderedAccessView(_images[image], null, unordered, _heap.GetCPUDescriptorHandleForHeapStart() + UavSlot(image) * _increment);
        }
        resize.Commit();
        _width = width;
        _height = height;
        // Both pointers return to the first half of their pairs, since the new images hold no
        // history.
        _historyIndex = 2;
        _momentsIndex = 6;
    }

    /// <summary>
    /// Records a whole frame for a slot that Prepare has just filled. lightAddress,
    /// environmentConstants and environmentPixels are GPU addresses bound as root arguments.
    /// </summary>
    public void Record(ID3D12GraphicsCommandList commandList, int frameIndex, ulong lightAddress,
        bool denoise, ulong environmentConstants, ulong environmentPixels)
    {
        using var commands = commandList.QueryInterface<ID3D12GraphicsCommandList4>();
        var frame = _frames[frameIndex];
        uint queryBase = (uint)frameIndex * 4;
        commands.EndQuery(_queries, QueryType.Timestamp, queryBase);
        // The world structure is dirty only after creation, so this counts one build per new
        // world.
        if (_world!.Record(commands)) BottomLevelBuilds++;
        if (frame.Actors!.Dirty)
        {
            if (frame.Actors.Built) BottomLevelUpdates++;
            else BottomLevelBuilds++;
            frame.Actors.Record(commands);
        }
        // The top level is rebuilt or updated every frame because Prepare rewrites the instances
        // every frame. The bottom-level builds above end with UAV barriers, so this build reads
        // finished structures.
        frame.BuildTopLevel(commands);
        TopLevelUpdates++;
        commands.EndQuery(_queries, QueryType.Timestamp, queryBase + 1);
        commands.EndQuery(_queries, QueryType.Timestamp, queryBase + 2);
        // Ray generation writes both Raw and Guide through the two-entry UAV table at
        // UavSlot(Raw).
        commands.ResourceBarrierTransition(_images[Raw], ShaderRead, ResourceStates.UnorderedAccess);
        commands.ResourceBarrierTransition(_images[Guide], ShaderRead, ResourceStates.UnorderedAccess);
        // Both heaps stay bound for the filter passes; switching the root signature later does not
        // unbind them.
        commands.SetDescriptorHeaps([_heap, _samplers]);
        commands.SetComputeRootSignature(_root);
        commands.SetPipelineState1(_pipeline);
        commands.SetComputeRootShaderResourceView(0, frame.TopLevel.GPUVirtualAddress);
        commands.SetComputeRootShaderResourceView(1, _world.Data.GPUVirtualAddress);
        commands.SetComputeRootShaderResourceView(2, frame.Actors.Data.GPUVirtualAddress);
        commands.SetComputeRootShaderResourceView(3, lightAddress);
        commands.SetComputeRootDescriptorTable(4, Gpu(0));
        commands.SetComputeRootDescriptorTable(5, Gpu(UavSlot(Raw)));
        commands.SetComputeRootDescriptorTable(6, _samplers.GetGPUDescriptorHandleForHeapStart());
        commands.SetComputeRootConstantBufferView(7, frame.Constants.GPUVirtualAddress);
        commands.SetComputeRootConstantBufferView(8, environmentConstants);
        commands.SetComputeRootShaderResourceView(9, environmentPixels);
        commands.SetComputeRootShaderResourceView(10, _blueNoise.GPUVirtualAddress);
        // These offsets match the table built in the constructor: a 32-byte ray generation record,
        // then one 64-byte miss record and one 64-byte hit group record.
        commands.DispatchRays(new DispatchRaysDescription
        {
            RayGenerationShaderRecord = new GpuVirtualAddressRange(_shaderTable.GPUVirtualAddress, 32),
            MissShaderTable = new GpuVirtualAddressRangeAndStride(_shaderTable.GPUVirtualAddress + 64, 64, 64),
            HitGroupTable = new GpuVirtualAddressRangeAndStride(_shaderTable.GPUVirtualAddress + 128, 64, 64),
            Width = (uint)_width, Height = (uint)_height, Depth = 1
        });
        commands.ResourceBarrierTransition(_images[Raw], ResourceStates.UnorderedAccess, ShaderRead);
        commands.ResourceBarrierTransition(_images[Guide], ResourceStates.UnorderedAccess, ShaderRead);
        OutputHandle = Gpu(SrvSlot(Raw));
        if (denoise)
        {
            // The pass reads last frame's halves and writes the others. For example, reading
            // history 2 and moments 6 means 3 and 7 are written.
            int historyWrite = _historyIndex == 2 ? 3 : 2;
            int momentWrite = _momentsIndex == 6 ? 7 : 6;
            // The filter root signature replaces the ray one, so every argument must be bound
            // again. Parameter 8 here is the filter constants at b0.
            commands.SetComputeRootSignature(_filterRoot);
            commands.SetComputeRootConstantBufferView(8, frame.FilterConstants.GPUVirtualAddress);
            // The temporal pass reads Raw, Guide, PreviousGuide and the stored history and
            // moments. It writes colour to TempA, moments to momentWrite and variance to
            // VarianceA.
            Filter(commands, _temporalPipeline, 0, [Raw, Guide, PreviousGuide, _historyIndex, _momentsIndex],
                TempA, momentWrite, VarianceA);
            int input = TempA, variance = VarianceA;
            // Traced through, colour goes TempA, historyWrite, TempB, TempA, TempB, Final, and
            // variance goes A, B, A, B, A, B. The first wavelet output becomes next frame's
            // history.
            for (int step = 0; step < AtrousSteps.Length; step++)
            {
                int output = step == 0 ? historyWrite : step == AtrousSteps.Length - 1 ? Final : input == TempA || input == historyWrite ? TempB : TempA;
                int varianceOut = variance == VarianceA ? VarianceB : VarianceA;
                // The input also fills tables 3 and 4, and the output is bound to both u0 and u1.
                Filter(commands, _atrousPipeline, AtrousSteps[step], [input, Guide, variance, input, input], output, output, varianceOut);
                input = output; variance = varianceOut;
            }
            // Guide is copied to PreviousGuide so the next temporal pass has this frame's guide.
            // Both images return to ShaderRead afterwards.
            commands.ResourceBarrierTransition(_images[Guide], ShaderRead, ResourceStates.CopySource);
            commands.ResourceBarrierTransition(_images[PreviousGuide], ShaderRead, ResourceStates.CopyDest);
            commands.CopyResource(_images[PreviousGuide], _images[Guide]);
            commands.ResourceBarrierTransition(_images[Guide], ResourceStates.CopySource, ShaderRead);
            commands.ResourceBarrierTransition(_images[PreviousGuide], ResourceStates.CopyDest, ShaderRead);
            _historyIndex = historyWrite; _momentsIndex = momentWrite; OutputHandle = Gpu(SrvSlot(Final));
            _historyValid = true;
            _historyFrames = Math.Min(64, _historyFrames + 1);
        }
        else
        {
            // Skipping the filter leaves the history stale, so it is invalidated and the next
            // denoised frame restarts accumulation.
            _historyValid = false;
            _historyFrames = 0;
        }
        commands.EndQuery(_queries, QueryType.Timestamp, queryBase + 3);
        // Resolves this slot's four timestamps into its 32-byte region of the readback buffer,
        // which the next Prepare for the same slot reads.
        commands.ResolveQueryData(_queries, QueryType.Timestamp, queryBase, 4, _timings, (ulong)frameIndex * 32);
        frame.Issued = true;
    }

    /// <summary>
    /// Discards the reprojected history. The next prepared camera becomes the reprojection
    /// basis, so the old view is never reprojected into the new one.
    /// </summary>
    public void ResetHistory()
    {
        _historyValid = false;
        _historyFrames = 0;
    }

    /// <summary>
    /// Transitions each distinct output to UAV once, since the wavelet passes bind one image twice.
    /// Inputs bind to tables 0 through n-1 and outputs to 5-7, the step becomes the first b1
    /// constant, and the dispatch uses 8x8 groups, so 641x361 takes 81x46 groups. Returning the
    /// outputs to ShaderRead also orders this pass before the next one that reads them.
    /// </summary>
    void Filter(ID3D12GraphicsCommandList4 commands, ID3D12PipelineState pipeline, int step,
        int[] inputs, int output0, int output1, int output2)
    {
        int[] outputs = new[] { output0, output1, output2 }.Distinct().ToArray();
        foreach (int image in outputs) commands.ResourceBarrierTransition(_images[image], ShaderRead, ResourceStates.UnorderedAccess);
        commands.SetPipelineState(pipeline);
        for (int slot = 0; slot < inputs.Length; slot++)
            commands.SetComputeRootDescriptorTable((uint)slot, Gpu(SrvSlot(inputs[slot])));
        commands.SetComputeRootDescriptorTable(5, Gpu(UavSlot(output0)));
        commands.SetComputeRootDescriptorTable(6, Gpu(UavSlot(output1)));
        commands.SetComputeRootDescriptorTable(7, Gpu(UavSlot(output2)));
        commands.SetComputeRoot32BitConstant(9, (uint)step, 0);
        commands.Dispatch((uint)(_width + 7) / 8, (uint)(_height + 7) / 8, 1);
        foreach (int image in outputs) commands.ResourceBarrierTransition(_images[image], ResourceStates.UnorderedAccess, ShaderRead);
    }

    /// <summary>
    /// A second call does nothing. The device and the two heaps passed to the constructor are not
    /// released here.
    /// </summary>
    public void Dispose()
    {
        if (_disposed) return;
        _disposed = true;
        _world?.Dispose();
        // Each Frame also releases its actor structure.
        foreach (var frame in _frames) frame.Dispose();
        foreach (var image in _images) if (image is not null) Release("ray image", image);
        Release("shader table", _shaderTable);
        Release("ray pipeline", _pipeline);
        Release("temporal pipeline", _temporalPipeline);
        Release("wavelet pipeline", _atrousPipeline);
        Release("blue noise", _blueNoise);
        Release("ray root", _root);
        Release("filter root", _filterRoot);
        Release("query heap", _queries);
        Release("query readback", _timings);
        Release("device5", _device5);
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    static void Release(string name, IDisposable value)
    {
        if (Environment.GetEnvironmentVariable("TALDANEX_RT_DIAGNOSTICS") == "1")
            Console.WriteLine($"RT dispose {name}: {((value as SharpGen.Runtime.ComObject)?.NativePointer ?? 0):X}");
        value.Dispose();
    }

    /// <summary>
    /// Holds one bottom-level structure over non-indexed triangles, where every three positions
    /// form a triangle, plus an upload buffer of shader data at 176 bytes per triangle. Static
    /// structures prefer trace speed; dynamic ones allow in-place updates.
    /// </summary>
    sealed class BottomLevel : IDisposable
    {
        public readonly ID3D12Resource Result, Scratch, Vertices, Data;
        readonly BuildRaytracingAccelerationStructureInputs _inputs;
        readonly bool _dynamic;
        public bool Built;
        bool _disposed;
        public int VertexCount { get; }
        /// <summary>
        /// It starts dirty so the first Record builds it.
        /// </summary>
        public bool Dirty = true;
        public BottomLevel(ID3D12Device device, ID3D12Device5 device5, RayGeometry source, bool dynamic)
        {
            using var allocation = new InitializationResources();
            _dynamic = dynamic;
            VertexCount = source.Positions.Length;
            Vertices = allocation.Own(Buffer(device, (ulong)VertexCount * 12, HeapType.Upload, ResourceStates.GenericRead));
            // At least one record is allocated, so empty geometry still gets a bindable buffer.
            Data = allocation.Own(Buffer(device, (ulong)Math.Max(1, source.Triangles.Length) * 176, HeapType.Upload, ResourceStates.GenericRead));
            var triangles = new RaytracingGeometryTrianglesDescription
            {
                VertexFormat = Format.R32G32B32_Float,
                VertexCount = (uint)VertexCount,
                VertexBuffer = new GpuVirtualAddressAndStride(Vertices.GPUVirtualAddress, 12),
                IndexFormat = Format.Unknown
            };
            _inputs = new BuildRaytracingAccelerationStructureInputs
            {
                Type = RaytracingAccelerationStructureType.BottomLevel,
                Layout = ElementsLayout.Array,
                Flags = dynamic ? RaytracingAccelerationStructureBuildFlags.AllowUpdate | RaytracingAccelerationStructureBuildFlags.PreferFastBuild
                    : RaytracingAccelerationStructureBuildFlags.PreferFastTrace,
                DescriptorsCount = 1,
                GeometryDescriptions = [new RaytracingGeometryDescription(triangles, RaytracingGeometryFlags.None)]
            };
            // The sizes depend on the vertex count, which is why a different count needs a new
            // BottomLevel.
            var sizes = device5.GetRaytracingAccelerationStructurePrebuildInfo(_inputs);
            Result = allocation.Own(Buffer(device, sizes.ResultDataMaxSizeInBytes, HeapType.Default,
                ResourceStates.RaytracingAccelerationStructure, uav: true));
            // The scratch buffer is sized to cover both a full build and an update.
            Scratch = allocation.Own(Buffer(device, Math.Max(sizes.ScratchDataSizeInBytes, sizes.UpdateScratchDataSizeInBytes), HeapType.Default,
                ResourceStates.UnorderedAccess, uav: true));
            Upload(source);
            allocation.Commit();
        }
        /// <summary>
        /// Positions must not exceed the VertexCount this structure was created with, and Triangles
        /// must fit the data buffer sized then. Empty triangle data is not written.
        /// </summary>
        public void Upload(RayGeometry source)
        {
            Write(Vertices, MemoryMarshal.AsBytes(source.Positions.AsSpan()));
            if (source.Triangles.Length != 0) Write(Data, MemoryMarshal.AsBytes(source.Triangles.AsSpan()));
            Dirty = true;
        }
        /// <summary>
        /// Returns false and records nothing when the structure is not dirty. A built dynamic
        /// structure is updated in place with itself as the source; anything else gets a full
        /// build. The barrier before orders the update after earlier work on Result, and the one
        /// after lets the top-level build read it.
        /// </summary>
        public bool Record(ID3D12GraphicsCommandList4 commands)
        {
            if (!Dirty) return false;
            var inputs = _inputs;
            if (Built && _dynamic) inputs.Flags |= RaytracingAccelerationStructureBuildFlags.PerformUpdate;
            if (Built && _dynamic) commands.ResourceBarrierUnorderedAccessView(Result);
            commands.BuildRaytracingAccelerationStructure(new BuildRaytracingAccelerationStructureDescription
            {
                Inputs = inputs,
                DestinationAccelerationStructureData = Result.GPUVirtualAddress,
                ScratchAccelerationStructureData = Scratch.GPUVirtualAddress,
                SourceAccelerationStructureData = Built && _dynamic ? Result.GPUVirtualAddress : 0
            });
            commands.ResourceBarrierUnorderedAccessView(Result);
            Built = true;
            Dirty = false;
            return true;
        }
        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;
            Release("BLAS result", Result);
            Release("BLAS scratch", Scratch);
            Release("BLAS vertices", Vertices);
            Release("BLAS data", Data);
        }
    }
    /// <summary>
    /// Holds the resources for one frame slot: the upload buffers for constants, filter constants
    /// and instances, a two-instance top-level structure with its scratch, and the slot's actor
    /// structure with its source geometry.
    /// </summary>
    sealed class Frame : IDisposable
    {
        public readonly ID3D12Resource Constants, FilterConstants, Instances, TopLevel, Scratch;
        readonly BuildRaytracingAccelerationStructureInputs _inputs;
        public RayGeometry? ActorSource;
        public BottomLevel? Actors;
        public bool Issued, Built;
        bool _disposed;

        public Frame(ID3D12Device device, ID3D12Device5 device5)
        {
            using var allocation = new InitializationResources();
            Constants = allocation.Own(Buffer(device, 256, HeapType.Upload, ResourceStates.GenericRead));
            FilterConstants = allocation.Own(Buffer(device, 256, HeapType.Upload, ResourceStates.GenericRead));
            Instances = allocation.Own(Buffer(device, 128, HeapType.Upload, ResourceStates.GenericRead));
            _inputs = new BuildRaytracingAccelerationStructureInputs
            {
                Type = RaytracingAccelerationStructureType.TopLevel,
                Flags = RaytracingAccelerationStructureBuildFlags.AllowUpdate | RaytracingAccelerationStructureBuildFlags.PreferFastBuild,
                Layout = ElementsLayout.Array,
                DescriptorsCount = 2,
                InstanceDescriptions = Instances.GPUVirtualAddress,
            };
            var sizes = device5.GetRaytracingAccelerationStructurePrebuildInfo(_inputs);
            TopLevel = allocation.Own(Buffer(device, sizes.ResultDataMaxSizeInBytes, HeapType.Default,
                ResourceStates.RaytracingAccelerationStructure, uav: true));
            Scratch = allocation.Own(Buffer(device, Math.Max(sizes.ScratchDataSizeInBytes, sizes.UpdateScratchDataSizeInBytes), HeapType.Default,
                ResourceStates.UnorderedAccess, uav: true));
            allocation.Commit();
        }
        /// <summary>
        /// The first call builds; later calls update in place from the previous result, which
        /// AllowUpdate in the inputs permits.
        /// </summary>
        public void BuildTopLevel(ID3D12GraphicsCommandList4 commands)
        {
            var inputs = _inputs;
            if (Built) inputs.Flags |= RaytracingAccelerationStructureBuildFlags.PerformUpdate;
            if (Built) commands.ResourceBarrierUnorderedAccessView(TopLevel);
            commands.BuildRaytracingAccelerationStructure(new BuildRaytracingAccelerationStructureDescription
            {
                Inputs = inputs,
                DestinationAccelerationStructureData = TopLevel.GPUVirtualAddress,
                ScratchAccelerationStructureData = Scratch.GPUVirtualAddress,
                SourceAccelerationStructureData = Built ? TopLevel.GPUVirtualAddress : 0,
            });
            commands.ResourceBarrierUnorderedAccessView(TopLevel);
            Built = true;
        }
        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;
            Release("frame constants", Constants);
            Release("filter constants", FilterConstants);
            Release("TLAS instances", Instances);
            Release("TLAS result", TopLevel);
            // Releasing the actor structure here ties its lifetime to the frame slot.
            Release("TLAS scratch", Scratch); Actors?.Dispose();
        }
    }
    /// <summary>
    /// Collects the objects created during a multi-step setup. Dispose releases them newest first
    /// unless Commit has cleared the list, so a failure midway frees only what that setup created.
    /// </summary>
    sealed class InitializationResources : IDisposable
    {
        readonly List<IDisposable> _pending = [];
        public T Own<T>(T resource) where T : IDisposable { _pending.Add(resource); return resource; }
        public void Commit() => _pending.Clear();
        public void Dispose() { for (int i = _pending.Count - 1; i >= 0; i--) _pending[i].Dispose(); }
    }
}
