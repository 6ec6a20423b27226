// Stand-in for the Vortice.Direct3D12 package, written for this project: the interfaces the
// renderer calls, as a plain device (see D3D12.cs). Nothing is drawn: command lists only keep
// whether they are open, and the queue completes every fence value it is asked to signal.
using System.Diagnostics;
using System.Runtime.InteropServices;
using SharpGen.Runtime;
using Vortice.DXGI;
using Vortice.Mathematics;
using static Vortice.Direct3D12.D3D12;

namespace Vortice.Direct3D12;

public class ID3D12Device : StandInObject
{
    ulong _nextAddress = 0x1_0000_0000, _nextDescriptor = 0x10_0000, _nextShaderVisible = 0x20_0000_0000;
    readonly List<ID3D12DescriptorHeap> _heaps = [];

    internal ID3D12Device() { }

    /// <summary>
    /// Gives a fixed answer: ray tracing tier 1.1 with every other option left at its default,
    /// where the real device reports what the driver supports.
    /// </summary>
    public FeatureDataD3D12Options5 Options5 => new() { RaytracingTier = RaytracingTier.Tier1_1 };
    /// <summary>
    /// Uses fixed sizes, 8 bytes for depth-stencil views and 32 for every other type, where the
    /// real device returns what the hardware uses; the heap ranges and the descriptor checks below
    /// are built on these numbers.
    /// </summary>
    public uint GetDescriptorHandleIncrementSize(DescriptorHeapType descriptorHeapType) => descriptorHeapType == DescriptorHeapType.DepthStencilView ? 8u : 32u;
    public ID3D12CommandQueue CreateCommandQueue(CommandQueueDescription description) => new(this);
    public ID3D12CommandAllocator CreateCommandAllocator(CommandListType type) => new();
    /// <summary>A new command list is open, as Direct3D 12 creates it.</summary>
    public T CreateCommandList<T>(uint nodeMask, CommandListType type, ID3D12CommandAllocator commandAllocator, ID3D12PipelineState? initialState) where T : ID3D12CommandList =>
        (T)(ID3D12CommandList)new ID3D12GraphicsCommandList4();
    public ID3D12Fence CreateFence(ulong initialValue, FenceFlags flags) => new(initialValue);

    /// <summary>Each heap gets its own run of handles, on the GPU too where it is shader visible.</summary>
    public ID3D12DescriptorHeap CreateDescriptorHeap(DescriptorHeapDescription description)
    {
        ulong size = description.DescriptorCount * (ulong)GetDescriptorHandleIncrementSize(description.Type);
        ulong gpu = 0;
        if ((description.Flags & DescriptorHeapFlags.ShaderVisible) != 0) gpu = Take(ref _nextShaderVisible, size);
        var heap = new ID3D12DescriptorHeap(description, (nuint)Take(ref _nextDescriptor, size), gpu, this);
        lock (_heaps) _heaps.Add(heap);
        return heap;
    }

    internal void Forget(ID3D12DescriptorHeap heap) { lock (_heaps) _heaps.Remove(heap); }

    /// <summary>
    /// The description is neither checked nor serialized, so any root signature is accepted, unlike
    /// the real device, which rejects one it cannot build.
    /// </summary>
    public ID3D12RootSignature CreateRootSignature(RootSignatureDescription1 description) => new();
    /// <summary>
    /// Checks only that a root signature and the required shader are given; the shader bytecode,
    /// formats and the rest of the state are not validated as the real device would validate them.
    /// </summary>
    public ID3D12PipelineState CreateGraphicsPipelineState(GraphicsPipelineStateDescription description) =>
        description.RootSignature is null || description.VertexShader is null ? throw Invalid("A graphics pipeline needs a root signature and a vertex shader.") : new();
    public ID3D12PipelineState CreateComputePipelineState(ComputePipelineStateDescription description) =>
        description.RootSignature is null || description.ComputeShader is null ? throw Invalid("A compute pipeline needs a root signature and a compute shader.") : new();
    public T CreateQueryHeap<T>(QueryHeapDescription description) where T : ID3D12QueryHeap => (T)new ID3D12QueryHeap();

    /// <summary>
    /// A mip count of 0 asks for the full chain, which the kept description then holds. Only
    /// buffers can live on upload and readback heaps; they hold zeroed memory of their size.
    /// </summary>
    public ID3D12Resource CreateCommittedResource(HeapProperties heapProperties, HeapFlags heapFlags, ResourceDescription description, ResourceStates initialResourceState, ClearValue? optimizedClearValue = null)
    {
        bool buffer = description.Dimension == ResourceDimension.Buffer;
        if (description.Width == 0 || description.Height == 0) throw Invalid("A resource cannot be empty.");
        if (!buffer && heapProperties.Type != HeapType.Default) throw Invalid("Textures can only be created on the default heap.");
        if (!buffer && description.MipLevels == 0)
            description.MipLevels = (ushort)(Math.Log2(Math.Max(description.Width, description.Height)) + 1);
        ulong address = buffer ? Take(ref _nextAddress, (description.Width + 0xFFFF) & ~0xFFFFUL) : 0;
        return new ID3D12Resource(description, heapProperties.Type, address);
    }

    /// <summary>
    /// Writes no descriptor. The view calls only check the destination handle, throwing for one
    /// outside every live heap of the type, where the real calls write the view and report nothing.
    /// </summary>
    public void CreateShaderResourceView(ID3D12Resource? resource, ShaderResourceViewDescription? description, CpuDescriptorHandle destDescriptor) =>
        CheckDescriptor(destDescriptor, DescriptorHeapType.CbvSrvUav);
    public void CreateUnorderedAccessView(ID3D12Resource? resource, ID3D12Resource? counterResource, UnorderedAccessViewDescription? description, CpuDescriptorHandle destDescriptor) =>
        CheckDescriptor(destDescriptor, DescriptorHeapType.CbvSrvUav);
    public void CreateRenderTargetView(ID3D12Resource? resource, RenderTargetViewDescription? description, CpuDescriptorHandle destDescriptor) =>
        CheckDescriptor(destDescriptor, DescriptorHeapType.RenderTargetView);
    public void CreateDepthStencilView(ID3D12Resource? resource, DepthStencilViewDescription? description, CpuDescriptorHandle destDescriptor) =>
        CheckDescriptor(destDescriptor, DescriptorHeapType.DepthStencilView);
    public void CreateSampler(SamplerDescription description, CpuDescriptorHandle destDescriptor) =>
        CheckDescriptor(destDescriptor, DescriptorHeapType.Sampler);

    /// <summary>A view is written into one descriptor of a live heap of its type, or nowhere.</summary>
    void CheckDescriptor(CpuDescriptorHandle handle, DescriptorHeapType type)
    {
        lock (_heaps)
            foreach (var heap in _heaps)
            {
                var start = heap.GetCPUDescriptorHandleForHeapStart().Ptr;
                if (heap.Description.Type == type && handle.Ptr >= start && handle.Ptr < start + heap.Description.DescriptorCount * GetDescriptorHandleIncrementSize(type)) return;
            }
        throw Invalid($"Descriptor {handle.Ptr:X} lies in no {type} heap.");
    }

    /// <summary>
    /// Lays out subresources as Direct3D 12 does: rows (of 4x4 blocks for compressed formats) are
    /// padded to 256 bytes and each subresource starts on a 512-byte boundary.
    /// </summary>
    public void GetCopyableFootprints(ResourceDescription resourceDesc, uint firstSubresource, uint numSubresources, ulong baseOffset,
        PlacedSubresourceFootPrint[] layouts, uint[] numRows, ulong[] rowSizeInBytes, out ulong totalBytes)
    {
        uint mips = Math.Max((uint)resourceDesc.MipLevels, 1);
        bool blocks = FormatHelper.IsCompressed(resourceDesc.Format);
        ulong offset = baseOffset, end = 0;
        for (uint i = 0; i < numSubresources; i++)
        {
            int mip = (int)((firstSubresource + i) % mips);
            uint width = Math.Max(1u, (uint)(resourceDesc.Width >> mip)), height = Math.Max(1u, resourceDesc.Height >> mip);
            uint rows = blocks ? (height + 3) / 4 : height;
            ulong rowSize = resourceDesc.Dimension == ResourceDimension.Buffer ? resourceDesc.Width
                : (blocks ? (width + 3) / 4 * 16 : width) * (ulong)FormatHelper.GetBitsPerPixel(resourceDesc.Format) / 8;
            uint pitch = (uint)((rowSize + 255) & ~255UL);
            offset = (offset + 511) & ~511UL;
            layouts[i] = new PlacedSubresourceFootPrint { Offset = offset, Footprint = new SubresourceFootPrint { Format = resourceDesc.Format, Width = width, Height = height, Depth = 1, RowPitch = pitch } };
            numRows[i] = rows;
            rowSizeInBytes[i] = rowSize;
            end = offset + (ulong)pitch * (rows - 1) + rowSize;
            offset = offset + (ulong)pitch * rows;
        }
        totalBytes = end - baseOffset;
    }

    static ulong Take(ref ulong next, ulong size) => Interlocked.Add(ref next, Math.Max(size, 1)) - Math.Max(size, 1);
}

public class ID3D12Device5 : ID3D12Device
{
    internal ID3D12Device5() { }

    public ID3D12StateObject CreateStateObject(StateObjectDescription description) => new ID3D12StateObjectProperties(description);
    public RaytracingAccelerationStructurePrebuildInfo GetRaytracingAccelerationStructurePrebuildInfo(BuildRaytracingAccelerationStructureInputs description) =>
        RaytracingSizes.Of(description);
}

public class ID3D12CommandQueue : StandInObject
{
    internal ID3D12CommandQueue(ID3D12Device device) => Device = device;

    internal ID3D12Device Device { get; }

    /// <summary>Timestamps tick with the machine's stopwatch.</summary>
    public Result GetTimestampFrequency(out ulong frequency)
    {
        frequency = (ulong)Stopwatch.Frequency;
        return Result.Ok;
    }

    public void ExecuteCommandList(ID3D12CommandList commandList)
    {
        if (commandList is ID3D12GraphicsCommandList { IsOpen: true }) throw Invalid("A command list must be closed before it is executed.");
    }

    /// <summary>Nothing is ever pending, so the fence reaches the value at once.</summary>
    public Result Signal(ID3D12Fence fence, ulong value)
    {
        fence.Reach(value);
        return Result.Ok;
    }
}

public class ID3D12CommandAllocator : StandInObject
{
    internal ID3D12CommandAllocator() { }

    public Result Reset() => Result.Ok;
}

public class ID3D12Fence : StandInObject
{
    ulong _completedValue;

    internal ID3D12Fence(ulong initialValue) => _completedValue = initialValue;

    public ulong CompletedValue => Interlocked.Read(ref _completedValue);

    internal void Reach(ulong value) => Interlocked.Exchange(ref _completedValue, value);

    [DllImport("kernel32.dll")]
    static extern bool SetEvent(IntPtr eventHandle);

    /// <summary>A reached value sets the event at once; no later value can be reached without another Signal.</summary>
    public Result SetEventOnCompletion(ulong value, IntPtr eventHandle)
    {
        if (value <= CompletedValue) SetEvent(eventHandle);
        return Result.Ok;
    }
}

public class ID3D12Resource : StandInObject
{
    readonly HeapType _heap;
    IntPtr _memory;

    internal unsafe ID3D12Resource(ResourceDescription description, HeapType heap, ulong address)
    {
        Description = description;
        GPUVirtualAddress = address;
        _heap = heap;
        if (heap != HeapType.Default) _memory = (IntPtr)NativeMemory.AllocZeroed((nuint)description.Width);
    }

    public ulong GPUVirtualAddress { get; }
    public ResourceDescription Description { get; }

    public unsafe Span<T> Map<T>(uint subresource, int length) where T : unmanaged
    {
        if (_heap == HeapType.Default) throw Invalid("Resources on the default heap cannot be mapped.");
        if (length < 0 || (ulong)length * (ulong)sizeof(T) > Description.Width) throw Invalid($"{length} elements of {sizeof(T)} bytes exceed the {Description.Width}-byte buffer.");
        return new Span<T>((void*)_memory, length);
    }

    /// <summary>
    /// Does nothing. The mapped span already points at the resource's own memory, so writes are in
    /// place without an unmap.
    /// </summary>
    public void Unmap(uint subresource, Range? writtenRange = null) { }

    protected override unsafe void Free()
    {
        NativeMemory.Free((void*)_memory);
        _memory = IntPtr.Zero;
    }
}

public class ID3D12DescriptorHeap : StandInObject
{
    readonly nuint _cpuStart;
    readonly ulong _gpuStart;
    readonly ID3D12Device _device;

    internal ID3D12DescriptorHeap(DescriptorHeapDescription description, nuint cpuStart, ulong gpuStart, ID3D12Device device) =>
        (Description, _cpuStart, _gpuStart, _device) = (description, cpuStart, gpuStart, device);

    public DescriptorHeapDescription Description { get; }
    public CpuDescriptorHandle GetCPUDescriptorHandleForHeapStart() => new() { Ptr = _cpuStart };
    /// <summary>Only a shader-visible heap has GPU handles; any other answers 0.</summary>
    public GpuDescriptorHandle GetGPUDescriptorHandleForHeapStart() => new() { Ptr = _gpuStart };

    protected override void Free() => _device.Forget(this);
}

public class ID3D12RootSignature : StandInObject { internal ID3D12RootSignature() { } }
public class ID3D12PipelineState : StandInObject { internal ID3D12PipelineState() { } }
public class ID3D12QueryHeap : StandInObject { internal ID3D12QueryHeap() { } }

public class ID3D12CommandList : StandInObject
{
    private protected ID3D12CommandList() { }
}

/// <summary>Records nothing: only whether the list is open is kept, as Reset, Close and ExecuteCommandList check it.</summary>
public class ID3D12GraphicsCommandList : ID3D12CommandList
{
    private protected ID3D12GraphicsCommandList() { }

    internal bool IsOpen { get; private set; } = true;

    public Result Reset(ID3D12CommandAllocator allocator, ID3D12PipelineState? initialState) => Switch(false);
    public Result Close() => Switch(true);
    Result Switch(bool open)
    {
        if (IsOpen != open) return Result.Fail;
        IsOpen = !open;
        return Result.Ok;
    }

    public void BeginEvent(string name) { }
    public void EndEvent() { }
    public void ResourceBarrierTransition(ID3D12Resource resource, ResourceStates stateBefore, ResourceStates stateAfter, uint subresource = uint.MaxValue) { }
    public void ResourceBarrierUnorderedAccessView(ID3D12Resource resource) { }
    public void SetDescriptorHeaps(ID3D12DescriptorHeap[] descriptorHeaps) { }
    public void SetPipelineState(ID3D12PipelineState pipelineState) { }
    public void SetGraphicsRootSignature(ID3D12RootSignature rootSignature) { }
    public void SetGraphicsRootDescriptorTable(uint rootParameterIndex, GpuDescriptorHandle baseDescriptor) { }
    public void SetGraphicsRootConstantBufferView(uint rootParameterIndex, ulong bufferLocation) { }
    public void SetGraphicsRootShaderResourceView(uint rootParameterIndex, ulong bufferLocation) { }
    public void SetComputeRootSignature(ID3D12RootSignature rootSignature) { }
    public void SetComputeRootDescriptorTable(uint rootParameterIndex, GpuDescriptorHandle baseDescriptor) { }
    public void SetComputeRootConstantBufferView(uint rootParameterIndex, ulong bufferLocation) { }
    public void SetComputeRootShaderResourceView(uint rootParameterIndex, ulong bufferLocation) { }
    public void SetComputeRoot32BitConstant(uint rootParameterIndex, uint srcData, uint destOffsetIn32BitValues) { }
    public void OMSetRenderTargets(CpuDescriptorHandle renderTargetDescriptor, CpuDescriptorHandle? depthStencilDescriptor = null) { }
    public void OMSetRenderTargets(CpuDescriptorHandle[] renderTargetDescriptors, CpuDescriptorHandle? depthStencilDescriptor = null) { }
    public void OMSetRenderTargets(uint numRenderTargetDescriptors, CpuDescriptorHandle renderTargetDescriptors, CpuDescriptorHandle? depthStencilDescriptor = null) { }
    public void RSSetViewport(Viewport viewport) { }
    public void RSSetScissorRect(RectI rect) { }
    public void ClearRenderTargetView(CpuDescriptorHandle renderTargetView, Color4 color) { }
    public void ClearDepthStencilView(CpuDescriptorHandle depthStencilView, ClearFlags clearFlags, float depth, byte stencil) { }
    public void IASetPrimitiveTopology(Direct3D.PrimitiveTopology primitiveTopology) { }
    public void IASetVertexBuffers(uint slot, VertexBufferView view) { }
    public void IASetIndexBuffer(IndexBufferView view) { }
    public void DrawInstanced(uint vertexCountPerInstance, uint instanceCount, uint startVertexLocation, uint startInstanceLocation) { }
    public void DrawIndexedInstanced(uint indexCountPerInstance, uint instanceCount, uint startIndexLocation, int baseVertexLocation, uint startInstanceLocation) { }
    public void Dispatch(uint threadGroupCountX, uint threadGroupCountY, uint threadGroupCountZ) { }
    public void CopyBufferRegion(ID3D12Resource dstBuffer, ulong dstOffset, ID3D12Resource srcBuffer, ulong srcOffset, ulong numBytes) { }
    public void CopyTextureRegion(TextureCopyLocation dst, uint dstX, uint dstY, uint dstZ, TextureCopyLocation src, Box? srcBox = null) { }
    public void CopyResource(ID3D12Resource dstResource, ID3D12Resource srcResource) { }
    public void EndQuery(ID3D12QueryHeap queryHeap, QueryType type, uint index) { }
    public void ResolveQueryData(ID3D12QueryHeap queryHeap, QueryType type, uint startIndex, uint numQueries, ID3D12Resource destinationBuffer, ulong alignedDestinationBufferOffset) { }
}

public class ID3D12GraphicsCommandList4 : ID3D12GraphicsCommandList
{
    internal ID3D12GraphicsCommandList4() { }

    public void SetPipelineState1(ID3D12StateObject stateObject) { }
    public void BuildRaytracingAccelerationStructure(BuildRaytracingAccelerationStructureDescription description) { }
    public void DispatchRays(DispatchRaysDescription description) { }
}
