// Stand-in for the Vortice.Direct3D12 package, written for this project: the DirectX Raytracing
// descriptions the ray tracing library fills in. They only carry data; nothing consumes them
// without a device.
using Vortice.DXGI;

namespace Vortice.Direct3D12;

public enum RaytracingTier { NotSupported = 0, Tier1_0 = 10, Tier1_1 = 11 }
public enum StateObjectType { RaytracingPipeline = 3 }
public enum HitGroupType { Triangles = 0 }
public enum RaytracingAccelerationStructureType { TopLevel = 0, BottomLevel = 1 }
public enum ElementsLayout { Array = 0 }
[Flags] public enum RaytracingAccelerationStructureBuildFlags { None = 0, AllowUpdate = 1, PreferFastTrace = 4, PreferFastBuild = 8, PerformUpdate = 0x20 }
[Flags] public enum RaytracingGeometryFlags { None = 0 }

public struct FeatureDataD3D12Options5
{
    public RaytracingTier RaytracingTier;
}

public interface IStateSubObjectDescription;

public struct StateSubObject(IStateSubObjectDescription description)
{
    public IStateSubObjectDescription Description = description;
}

public class StateObjectDescription(StateObjectType type, params StateSubObject[] subObjects)
{
    public StateObjectType Type { get; } = type;
    public StateSubObject[] SubObjects { get; } = subObjects;
}

public struct ExportDescription
{
    public string Name;
}

public class DxilLibraryDescription(byte[] dxilLibrary, params ExportDescription[] exports) : IStateSubObjectDescription
{
    public byte[] DxilLibrary { get; } = dxilLibrary;
    public ExportDescription[] Exports { get; } = exports;
}

public class HitGroupDescription : IStateSubObjectDescription
{
    public string? HitGroupExport { get; set; }
    public HitGroupType Type { get; set; }
    public string? AnyHitShaderImport { get; set; }
    public string? ClosestHitShaderImport { get; set; }
}

public class GlobalRootSignature(ID3D12RootSignature rootSignature) : IStateSubObjectDescription
{
    public ID3D12RootSignature RootSignature { get; } = rootSignature;
}

public class RaytracingShaderConfig(uint maxPayloadSizeInBytes, uint maxAttributeSizeInBytes) : IStateSubObjectDescription
{
    public uint MaxPayloadSizeInBytes { get; } = maxPayloadSizeInBytes;
    public uint MaxAttributeSizeInBytes { get; } = maxAttributeSizeInBytes;
}

public class RaytracingPipelineConfig(uint maxTraceRecursionDepth) : IStateSubObjectDescription
{
    public uint MaxTraceRecursionDepth { get; } = maxTraceRecursionDepth;
}

public struct GpuVirtualAddressAndStride(ulong startAddress, ulong strideInBytes)
{
    public ulong StartAddress = startAddress, StrideInBytes = strideInBytes;
}

public struct GpuVirtualAddressRange(ulong startAddress, ulong sizeInBytes)
{
    public ulong StartAddress = startAddress, SizeInBytes = sizeInBytes;
}

public struct GpuVirtualAddressRangeAndStride(ulong startAddress, ulong sizeInBytes, ulong strideInBytes)
{
    public ulong StartAddress = startAddress, SizeInBytes = sizeInBytes, StrideInBytes = strideInBytes;
}

public struct RaytracingGeometryTrianglesDescription
{
    public Format VertexFormat, IndexFormat;
    public uint VertexCount;
    public GpuVirtualAddressAndStride VertexBuffer;
}

public struct RaytracingGeometryDescription(RaytracingGeometryTrianglesDescription triangles, RaytracingGeometryFlags flags)
{
    public RaytracingGeometryTrianglesDescription Triangles = triangles;
    public RaytracingGeometryFlags Flags = flags;
}

public struct BuildRaytracingAccelerationStructureInputs
{
    public RaytracingAccelerationStructureType Type;
    public RaytracingAccelerationStructureBuildFlags Flags;
    public ElementsLayout Layout;
    public uint DescriptorsCount;
    public RaytracingGeometryDescription[]? GeometryDescriptions;
    public ulong InstanceDescriptions;
}

public struct BuildRaytracingAccelerationStructureDescription
{
    public ulong DestinationAccelerationStructureData, SourceAccelerationStructureData, ScratchAccelerationStructureData;
    public BuildRaytracingAccelerationStructureInputs Inputs;
}

public struct RaytracingAccelerationStructurePrebuildInfo
{
    public ulong ResultDataMaxSizeInBytes, ScratchDataSizeInBytes, UpdateScratchDataSizeInBytes;
}

public struct DispatchRaysDescription
{
    public GpuVirtualAddressRange RayGenerationShaderRecord;
    public GpuVirtualAddressRangeAndStride MissShaderTable, HitGroupTable;
    public uint Width, Height, Depth;
}
