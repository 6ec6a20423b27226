// Stand-in for the Vortice.Direct3D12 package, written for this project: the DirectX Raytracing
// descriptions the ray tracing library fills in, the state objects made from them with a 32-byte
// identifier for each shader they export, and acceleration structure sizes computed from their
// inputs (see D3D12.cs).
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using Vortice.DXGI;
using static Vortice.Direct3D12.D3D12;

namespace Vortice.Direct3D12;

/// <summary>
/// Lacks Tier1_0 (10), which the real D3D12 raytracing tier enum has between NotSupported and
/// Tier1_1.
/// </summary>
public enum RaytracingTier { NotSupported = 0, Tier1_1 = 11 }
public enum StateObjectType { RaytracingPipeline = 3 }
public enum HitGroupType { Triangles = 0 }
public enum RaytracingAccelerationStructureType { TopLevel = 0, BottomLevel = 1 }
public enum ElementsLayout { Array = 0 }
[Flags] public enum RaytracingAccelerationStructureBuildFlags { AllowUpdate = 1, PreferFastTrace = 4, PreferFastBuild = 8, PerformUpdate = 0x20 }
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

public class ID3D12StateObject : StandInObject
{
    private protected ID3D12StateObject() { }
}

/// <summary>
/// A ray tracing pipeline exports the library's shaders and its hit groups, whose imports must be
/// among them. Each export's identifier is the SHA-256 of its name.
/// </summary>
public class ID3D12StateObjectProperties : ID3D12StateObject
{
    readonly Dictionary<string, IntPtr> _identifiers = [];

    internal ID3D12StateObjectProperties(StateObjectDescription description)
    {
        var parts = description.SubObjects.Select(item => item.Description).ToArray();
        // Only an empty DXIL library is rejected here, while the real runtime also checks that the
        // bytes are valid DXIL. A library given no exports contributes no names here, whereas
        // D3D12 then exports every shader the library holds.
        var exports = parts.OfType<DxilLibraryDescription>().SelectMany(library =>
            library.DxilLibrary.Length == 0 ? throw Invalid("A DXIL library needs code.") : library.Exports.Select(export => export.Name)).ToList();
        foreach (var group in parts.OfType<HitGroupDescription>())
        {
            foreach (var import in new[] { group.AnyHitShaderImport, group.ClosestHitShaderImport })
                if (import is not null && !exports.Contains(import)) throw Invalid($"Hit group {group.HitGroupExport} imports {import}, which no library exports.");
            exports.Add(group.HitGroupExport ?? throw Invalid("A hit group needs a name."));
        }
        if (!parts.OfType<GlobalRootSignature>().Any() || !parts.OfType<RaytracingShaderConfig>().Any() || !parts.OfType<RaytracingPipelineConfig>().Any())
            throw Invalid("A ray tracing pipeline needs a global root signature, a shader config and a pipeline config.");
        foreach (var name in exports)
        {
            var identifier = Marshal.AllocHGlobal(32);
            Marshal.Copy(SHA256.HashData(Encoding.UTF8.GetBytes(name)), 0, identifier, 32);
            _identifiers.Add(name, identifier);
        }
    }

    /// <summary>A name the pipeline does not export has no identifier: 0.</summary>
    public IntPtr GetShaderIdentifier(string exportName) => _identifiers.GetValueOrDefault(exportName);

    protected override void Free()
    {
        foreach (var identifier in _identifiers.Values) Marshal.FreeHGlobal(identifier);
        _identifiers.Clear();
    }
}

/// <summary>
/// Acceleration structure sizes grow with what they hold: a bottom level with its triangles (a
/// non-indexed list has a third of its vertices), a top level with its instances; 64 bytes of
/// result and 32 of scratch each, on a 256-byte header, rounded to 256 bytes. Only a structure
/// that allows updates needs update scratch.
/// </summary>
static class RaytracingSizes
{
    /// <summary>
    /// These sizes come from the fixed formula above, so they are the same on any machine. The real
    /// runtime gets prebuild sizes from the driver, where they depend on the hardware and can
    /// change with the PreferFastTrace and PreferFastBuild flags, which this stub ignores.
    /// </summary>
    public static RaytracingAccelerationStructurePrebuildInfo Of(BuildRaytracingAccelerationStructureInputs inputs)
    {
        ulong items = inputs.Type == RaytracingAccelerationStructureType.TopLevel ? inputs.DescriptorsCount
            : (ulong)(inputs.GeometryDescriptions ?? []).Sum(geometry => (long)geometry.Triangles.VertexCount / 3);
        ulong scratch = Align(256 + items * 32);
        return new()
        {
            ResultDataMaxSizeInBytes = Align(256 + items * 64),
            ScratchDataSizeInBytes = scratch,
            UpdateScratchDataSizeInBytes = (inputs.Flags & RaytracingAccelerationStructureBuildFlags.AllowUpdate) != 0 ? scratch : 0
        };
    }

    static ulong Align(ulong size) => (size + 255) & ~255UL;
}
