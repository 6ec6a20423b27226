// Stand-in for the Vortice.Direct3D12 package, written for this project: the COM interfaces the
// renderer calls. None can be obtained without a device (see D3D12.cs), so every member throws.
using SharpGen.Runtime;
using Vortice.Mathematics;
using static Vortice.Direct3D12.D3D12;

namespace Vortice.Direct3D12;

public class ID3D12Device(IntPtr nativePtr) : ComObject(nativePtr)
{
    public FeatureDataD3D12Options5 Options5 => throw NoDevice();
    public uint GetDescriptorHandleIncrementSize(DescriptorHeapType descriptorHeapType) => throw NoDevice();
    public ID3D12CommandQueue CreateCommandQueue(CommandQueueDescription description) => throw NoDevice();
    public ID3D12CommandAllocator CreateCommandAllocator(CommandListType type) => throw NoDevice();
    public T CreateCommandList<T>(uint nodeMask, CommandListType type, ID3D12CommandAllocator commandAllocator, ID3D12PipelineState? initialState) where T : ID3D12CommandList => throw NoDevice();
    public ID3D12Fence CreateFence(ulong initialValue, FenceFlags flags) => throw NoDevice();
    public ID3D12DescriptorHeap CreateDescriptorHeap(DescriptorHeapDescription description) => throw NoDevice();
    public ID3D12RootSignature CreateRootSignature(RootSignatureDescription1 description) => throw NoDevice();
    public ID3D12PipelineState CreateGraphicsPipelineState(GraphicsPipelineStateDescription description) => throw NoDevice();
    public ID3D12PipelineState CreateComputePipelineState(ComputePipelineStateDescription description) => throw NoDevice();
    public T CreateQueryHeap<T>(QueryHeapDescription description) where T : ID3D12QueryHeap => throw NoDevice();
    public ID3D12Resource CreateCommittedResource(HeapProperties heapProperties, HeapFlags heapFlags, ResourceDescription description, ResourceStates initialResourceState, ClearValue? optimizedClearValue = null) => throw NoDevice();
    public void CreateShaderResourceView(ID3D12Resource? resource, ShaderResourceViewDescription? description, CpuDescriptorHandle destDescriptor) => throw NoDevice();
    public void CreateUnorderedAccessView(ID3D12Resource? resource, ID3D12Resource? counterResource, UnorderedAccessViewDescription? description, CpuDescriptorHandle destDescriptor) => throw NoDevice();
    public void CreateRenderTargetView(ID3D12Resource? resource, RenderTargetViewDescription? description, CpuDescriptorHandle destDescriptor) => throw NoDevice();
    public void CreateDepthStencilView(ID3D12Resource? resource, DepthStencilViewDescription? description, CpuDescriptorHandle destDescriptor) => throw NoDevice();
    public void CreateSampler(SamplerDescription description, CpuDescriptorHandle destDescriptor) => throw NoDevice();
    public void GetCopyableFootprints(ResourceDescription resourceDesc, uint firstSubresource, uint numSubresources, ulong baseOffset,
        PlacedSubresourceFootPrint[] layouts, uint[] numRows, ulong[] rowSizeInBytes, out ulong totalBytes) => throw NoDevice();
}

public class ID3D12Device5(IntPtr nativePtr) : ID3D12Device(nativePtr)
{
    public ID3D12StateObject CreateStateObject(StateObjectDescription description) => throw NoDevice();
    public RaytracingAccelerationStructurePrebuildInfo GetRaytracingAccelerationStructurePrebuildInfo(BuildRaytracingAccelerationStructureInputs description) => throw NoDevice();
}

public class ID3D12CommandQueue(IntPtr nativePtr) : ComObject(nativePtr)
{
    public Result GetTimestampFrequency(out ulong frequency) => throw NoDevice();
    public void ExecuteCommandList(ID3D12CommandList commandList) => throw NoDevice();
    public Result Signal(ID3D12Fence fence, ulong value) => throw NoDevice();
}

public class ID3D12CommandAllocator(IntPtr nativePtr) : ComObject(nativePtr)
{
    public Result Reset() => throw NoDevice();
}

public class ID3D12Fence(IntPtr nativePtr) : ComObject(nativePtr)
{
    public ulong CompletedValue => throw NoDevice();
    public Result SetEventOnCompletion(ulong value, IntPtr eventHandle) => throw NoDevice();
}

public class ID3D12Resource(IntPtr nativePtr) : ComObject(nativePtr)
{
    public ulong GPUVirtualAddress => throw NoDevice();
    public ResourceDescription Description => throw NoDevice();
    public Span<T> Map<T>(uint subresource, int length) where T : unmanaged => throw NoDevice();
    public void Unmap(uint subresource, Range? writtenRange = null) => throw NoDevice();
}

public class ID3D12DescriptorHeap(IntPtr nativePtr) : ComObject(nativePtr)
{
    public DescriptorHeapDescription Description => throw NoDevice();
    public CpuDescriptorHandle GetCPUDescriptorHandleForHeapStart() => throw NoDevice();
    public GpuDescriptorHandle GetGPUDescriptorHandleForHeapStart() => throw NoDevice();
}

public class ID3D12RootSignature(IntPtr nativePtr) : ComObject(nativePtr);
public class ID3D12PipelineState(IntPtr nativePtr) : ComObject(nativePtr);
public class ID3D12QueryHeap(IntPtr nativePtr) : ComObject(nativePtr);
public class ID3D12StateObject(IntPtr nativePtr) : ComObject(nativePtr);

public class ID3D12StateObjectProperties(IntPtr nativePtr) : ComObject(nativePtr)
{
    public IntPtr GetShaderIdentifier(string exportName) => throw NoDevice();
}

public class ID3D12CommandList(IntPtr nativePtr) : ComObject(nativePtr);

public class ID3D12GraphicsCommandList(IntPtr nativePtr) : ID3D12CommandList(nativePtr)
{
    public Result Reset(ID3D12CommandAllocator allocator, ID3D12PipelineState? initialState) => throw NoDevice();
    public Result Close() => throw NoDevice();
    public void BeginEvent(string name) => throw NoDevice();
    public void EndEvent() => throw NoDevice();
    public void ResourceBarrierTransition(ID3D12Resource resource, ResourceStates stateBefore, ResourceStates stateAfter, uint subresource = uint.MaxValue) => throw NoDevice();
    public void ResourceBarrierUnorderedAccessView(ID3D12Resource resource) => throw NoDevice();
    public void SetDescriptorHeaps(ID3D12DescriptorHeap[] descriptorHeaps) => throw NoDevice();
    public void SetPipelineState(ID3D12PipelineState pipelineState) => throw NoDevice();
    public void SetGraphicsRootSignature(ID3D12RootSignature rootSignature) => throw NoDevice();
    public void SetGraphicsRootDescriptorTable(uint rootParameterIndex, GpuDescriptorHandle baseDescriptor) => throw NoDevice();
    public void SetGraphicsRootConstantBufferView(uint rootParameterIndex, ulong bufferLocation) => throw NoDevice();
    public void SetGraphicsRootShaderResourceView(uint rootParameterIndex, ulong bufferLocation) => throw NoDevice();
    public void SetComputeRootSignature(ID3D12RootSignature rootSignature) => throw NoDevice();
    public void SetComputeRootDescriptorTable(uint rootParameterIndex, GpuDescriptorHandle baseDescriptor) => throw NoDevice();
    public void SetComputeRootConstantBufferView(uint rootParameterIndex, ulong bufferLocation) => throw NoDevice();
    public void SetComputeRootShaderResourceView(uint rootParameterIndex, ulong bufferLocation) => throw NoDevice();
    public void SetComputeRoot32BitConstant(uint rootParameterIndex, uint srcData, uint destOffsetIn32BitValues) => throw NoDevice();
    public void OMSetRenderTargets(CpuDescriptorHandle renderTargetDescriptor, CpuDescriptorHandle? depthStencilDescriptor = null) => throw NoDevice();
    public void OMSetRenderTargets(CpuDescriptorHandle[] renderTargetDescriptors, CpuDescriptorHandle? depthStencilDescriptor = null) => throw NoDevice();
    public void OMSetRenderTargets(uint numRenderTargetDescriptors, CpuDescriptorHandle renderTargetDescriptors, CpuDescriptorHandle? depthStencilDescriptor = null) => throw NoDevice();
    public void RSSetViewport(Viewport viewport) => throw NoDevice();
    public void RSSetScissorRect(RectI rect) => throw NoDevice();
    public void ClearRenderTargetView(CpuDescriptorHandle renderTargetView, Color4 color) => throw NoDevice();
    public void ClearDepthStencilView(CpuDescriptorHandle depthStencilView, ClearFlags clearFlags, float depth, byte stencil) => throw NoDevice();
    public void IASetPrimitiveTopology(Direct3D.PrimitiveTopology primitiveTopology) => throw NoDevice();
    public void IASetVertexBuffers(uint slot, VertexBufferView view) => throw NoDevice();
    public void IASetIndexBuffer(IndexBufferView view) => throw NoDevice();
    public void DrawInstanced(uint vertexCountPerInstance, uint instanceCount, uint startVertexLocation, uint startInstanceLocation) => throw NoDevice();
    public void DrawIndexedInstanced(uint indexCountPerInstance, uint instanceCount, uint startIndexLocation, int baseVertexLocation, uint startInstanceLocation) => throw NoDevice();
    public void Dispatch(uint threadGroupCountX, uint threadGroupCountY, uint threadGroupCountZ) => throw NoDevice();
    public void CopyBufferRegion(ID3D12Resource dstBuffer, ulong dstOffset, ID3D12Resource srcBuffer, ulong srcOffset, ulong numBytes) => throw NoDevice();
    public void CopyTextureRegion(TextureCopyLocation dst, uint dstX, uint dstY, uint dstZ, TextureCopyLocation src, Box? srcBox = null) => throw NoDevice();
    public void CopyResource(ID3D12Resource dstResource, ID3D12Resource srcResource) => throw NoDevice();
    public void EndQuery(ID3D12QueryHeap queryHeap, QueryType type, uint index) => throw NoDevice();
    public void ResolveQueryData(ID3D12QueryHeap queryHeap, QueryType type, uint startIndex, uint numQueries, ID3D12Resource destinationBuffer, ulong alignedDestinationBufferOffset) => throw NoDevice();
}

public class ID3D12GraphicsCommandList4(IntPtr nativePtr) : ID3D12GraphicsCommandList(nativePtr)
{
    public void SetPipelineState1(ID3D12StateObject stateObject) => throw NoDevice();
    public void BuildRaytracingAccelerationStructure(BuildRaytracingAccelerationStructureDescription description) => throw NoDevice();
    public void DispatchRays(DispatchRaysDescription description) => throw NoDevice();
}
