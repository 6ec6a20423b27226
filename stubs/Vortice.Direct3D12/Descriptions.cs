// Stand-in for the Vortice.Direct3D12 package, written for this project: the plain description
// structures and enums the renderer fills in (same names and values as Direct3D 12), which the
// stand-in device (see D3D12.cs) creates its objects from.
using Vortice.Direct3D;
using Vortice.DXGI;

namespace Vortice.Direct3D12;

/// <summary>
/// Holds no Alignment or Layout field, unlike D3D12_RESOURCE_DESC, so a description made here
/// cannot ask for a placement alignment or a texture layout.
/// </summary>
public enum CommandListType { Direct = 0 }
[Flags] public enum CommandQueueFlags { None = 0 }
[Flags] public enum FenceFlags { None = 0 }
public enum DescriptorHeapType { ConstantBufferViewShaderResourceViewUnorderedAccessView = 0, CbvSrvUav = 0, Sampler = 1, RenderTargetView = 2, DepthStencilView = 3 }
[Flags] public enum DescriptorHeapFlags { None = 0, ShaderVisible = 1 }
public enum HeapType { Default = 1, Upload = 2, Readback = 3 }
[Flags] public enum HeapFlags { None = 0 }
public enum ResourceDimension { Buffer = 1, Texture2D = 3 }
[Flags] public enum ResourceFlags { None = 0, AllowRenderTarget = 1, AllowDepthStencil = 2, AllowUnorderedAccess = 4 }
[Flags] public enum ClearFlags { Depth = 1 }
public enum DepthStencilViewDimension { Texture2D = 3 }
[Flags] public enum DepthStencilViewFlags { None = 0 }
public enum RenderTargetViewDimension { Texture2D = 4 }
public enum UnorderedAccessViewDimension { Texture2D = 4 }
public enum Filter { MinMagMipLinear = 0x15 }
public enum TextureAddressMode { Wrap = 1, Clamp = 3 }
public enum ComparisonFunction { Never = 1, Less = 2, LessEqual = 4, Always = 8 }
public enum StaticBorderColor { OpaqueBlack = 1 }
public enum ShaderVisibility { All = 0, Pixel = 5 }
[Flags] public enum RootSignatureFlags { None = 0, AllowInputAssemblerInputLayout = 1 }
public enum RootParameterType { DescriptorTable = 0, Constants32Bits = 1, ConstantBufferView = 2, ShaderResourceView = 3 }
[Flags] public enum RootDescriptorFlags { None = 0 }
public enum DescriptorRangeType { ShaderResourceView = 0, UnorderedAccessView = 1, Sampler = 3 }
[Flags] public enum DescriptorRangeFlags { None = 0, DescriptorsVolatile = 1 }
public enum PrimitiveTopologyType { Triangle = 3 }
public enum CullMode { None = 1 }
public enum DepthWriteMask { Zero = 0, All = 1 }
public enum Blend { Zero = 1, One = 2, SourceAlpha = 5, InverseSourceAlpha = 6 }
public enum QueryHeapType { Timestamp = 1 }
public enum QueryType { Timestamp = 2 }

public struct CpuDescriptorHandle
{
    public nuint Ptr;
    public static CpuDescriptorHandle operator +(CpuDescriptorHandle handle, int offset) => new() { Ptr = (nuint)((nint)handle.Ptr + offset) };
}

public struct GpuDescriptorHandle
{
    public ulong Ptr;
}

public struct Range
{
    public nuint Begin, End;
}

public struct CommandQueueDescription(CommandListType type, int priority, CommandQueueFlags flags, uint nodeMask)
{
    public CommandListType Type = type;
    public int Priority = priority;
    public CommandQueueFlags Flags = flags;
    public uint NodeMask = nodeMask;
}

public struct DescriptorHeapDescription(DescriptorHeapType type, uint descriptorCount, DescriptorHeapFlags flags = DescriptorHeapFlags.None, uint nodeMask = 0)
{
    public DescriptorHeapType Type = type;
    public uint DescriptorCount = descriptorCount;
    public DescriptorHeapFlags Flags = flags;
    public uint NodeMask = nodeMask;
}

public struct HeapProperties(HeapType type, uint creationNodeMask = 1, uint visibleNodeMask = 1)
{
    public HeapType Type = type;
    public uint CreationNodeMask = creationNodeMask;
    public uint VisibleNodeMask = visibleNodeMask;
}

public struct ResourceDescription
{
    public ResourceDimension Dimension;
    public ulong Width;
    public uint Height;
    public ushort DepthOrArraySize;
    public ushort MipLevels;
    public Format Format;
    public SampleDescription SampleDescription;
    public ResourceFlags Flags;

    public static ResourceDescription Buffer(ulong sizeInBytes, ResourceFlags flags = ResourceFlags.None) =>
        new() { Dimension = ResourceDimension.Buffer, Width = sizeInBytes, Height = 1, DepthOrArraySize = 1, MipLevels = 1, SampleDescription = new(1, 0), Flags = flags };

    public static ResourceDescription Texture2D(Format format, uint width, uint height, ushort arraySize = 1, ushort mipLevels = 0, ResourceFlags flags = ResourceFlags.None) =>
        new() { Dimension = ResourceDimension.Texture2D, Width = width, Height = height, DepthOrArraySize = arraySize, MipLevels = mipLevels, Format = format, SampleDescription = new(1, 0), Flags = flags };
}

public struct ClearValue(Format format, float depth, byte stencil)
{
    public Format Format = format;
    public float Depth = depth;
    public byte Stencil = stencil;
}

public static class ShaderComponentMapping
{
    public const uint Default = 5768;
}

public struct Texture2DShaderResourceView
{
    public uint MostDetailedMip, MipLevels;
}

public struct ShaderResourceViewDescription
{
    public Format Format;
    public ShaderResourceViewDimension ViewDimension;
    public uint Shader4ComponentMapping;
    public Texture2DShaderResourceView Texture2D;
}

public struct UnorderedAccessViewDescription
{
    public Format Format;
    public UnorderedAccessViewDimension ViewDimension;
}

public struct Texture2DRenderTargetView
{
    public uint MipSlice;
}

public struct RenderTargetViewDescription
{
    public Format Format;
    public RenderTargetViewDimension ViewDimension;
    public Texture2DRenderTargetView Texture2D;
}

public struct DepthStencilViewDescription
{
    public Format Format;
    public DepthStencilViewDimension ViewDimension;
    public DepthStencilViewFlags Flags;
}

public struct SamplerDescription
{
    public Filter Filter;
    public TextureAddressMode AddressU, AddressV, AddressW;
    public uint MaxAnisotropy;
    public ComparisonFunction ComparisonFunction;
    public float MinLOD, MaxLOD;
}

public struct StaticSamplerDescription(uint shaderRegister, Filter filter, TextureAddressMode addressU, TextureAddressMode addressV, TextureAddressMode addressW,
    float mipLODBias, uint maxAnisotropy, ComparisonFunction comparisonFunction, StaticBorderColor borderColor, float minLOD, float maxLOD,
    ShaderVisibility shaderVisibility, uint registerSpace)
{
    public uint ShaderRegister = shaderRegister, RegisterSpace = registerSpace, MaxAnisotropy = maxAnisotropy;
    public Filter Filter = filter;
    public TextureAddressMode AddressU = addressU, AddressV = addressV, AddressW = addressW;
    public float MipLODBias = mipLODBias, MinLOD = minLOD, MaxLOD = maxLOD;
    public ComparisonFunction ComparisonFunction = comparisonFunction;
    public StaticBorderColor BorderColor = borderColor;
    public ShaderVisibility ShaderVisibility = shaderVisibility;
}

public struct DescriptorRange1(DescriptorRangeType rangeType, uint numDescriptors, uint baseShaderRegister, uint registerSpace = 0,
    uint offsetInDescriptorsFromTableStart = uint.MaxValue, DescriptorRangeFlags flags = DescriptorRangeFlags.None)
{
    public DescriptorRangeType RangeType = rangeType;
    public uint NumDescriptors = numDescriptors, BaseShaderRegister = baseShaderRegister, RegisterSpace = registerSpace;
    public uint OffsetInDescriptorsFromTableStart = offsetInDescriptorsFromTableStart;
    public DescriptorRangeFlags Flags = flags;
}

public struct RootDescriptorTable1(params DescriptorRange1[] ranges)
{
    public DescriptorRange1[] Ranges = ranges;
}

public struct RootDescriptor1(uint shaderRegister, uint registerSpace = 0, RootDescriptorFlags flags = RootDescriptorFlags.None)
{
    public uint ShaderRegister = shaderRegister, RegisterSpace = registerSpace;
    public RootDescriptorFlags Flags = flags;
}

public struct RootConstants(uint shaderRegister, uint registerSpace, uint num32BitValues)
{
    public uint ShaderRegister = shaderRegister, RegisterSpace = registerSpace, Num32BitValues = num32BitValues;
}

public struct RootParameter1
{
    public RootParameterType ParameterType;
    public RootDescriptorTable1 DescriptorTable;
    public RootConstants Constants;
    public RootDescriptor1 Descriptor;
    public ShaderVisibility ShaderVisibility;

    public RootParameter1(RootDescriptorTable1 descriptorTable, ShaderVisibility visibility) =>
        (ParameterType, DescriptorTable, ShaderVisibility) = (RootParameterType.DescriptorTable, descriptorTable, visibility);
    public RootParameter1(RootConstants constants, ShaderVisibility visibility) =>
        (ParameterType, Constants, ShaderVisibility) = (RootParameterType.Constants32Bits, constants, visibility);
    public RootParameter1(RootParameterType parameterType, RootDescriptor1 descriptor, ShaderVisibility visibility) =>
        (ParameterType, Descriptor, ShaderVisibility) = (parameterType, descriptor, visibility);
}

public class RootSignatureDescription1(RootSignatureFlags flags, RootParameter1[]? parameters = null, StaticSamplerDescription[]? staticSamplers = null)
{
    public RootSignatureDescription1(RootSignatureFlags flags, params RootParameter1[] parameters) : this(flags, parameters, null) { }

    public RootSignatureFlags Flags { get; set; } = flags;
    public RootParameter1[]? Parameters { get; set; } = parameters;
    public StaticSamplerDescription[]? StaticSamplers { get; set; } = staticSamplers;
}

/// <summary>
/// Has no input slot class or instance data step rate, unlike D3D12_INPUT_ELEMENT_DESC.
/// </summary>
public struct InputElementDescription(string semanticName, uint semanticIndex, Format format, uint offset, uint slot = 0)
{
    public string SemanticName = semanticName;
    public uint SemanticIndex = semanticIndex, AlignedByteOffset = offset, Slot = slot;
    public Format Format = format;
}

public class InputLayoutDescription(params InputElementDescription[] elements)
{
    public InputElementDescription[] Elements { get; } = elements;
}

/// <summary>
/// Keeps only one source and one destination factor, unlike D3D12_BLEND_DESC, which has
/// per-render-target blend enables, operations, alpha factors and write masks; the three presets
/// differ only in these two factors.
/// </summary>
public struct BlendDescription(Blend sourceBlend, Blend destinationBlend)
{
    public Blend SourceBlend = sourceBlend, DestinationBlend = destinationBlend;
    public static BlendDescription Opaque => new(Blend.One, Blend.Zero);
    public static BlendDescription AlphaBlend => new(Blend.One, Blend.InverseSourceAlpha);
    public static BlendDescription NonPremultiplied => new(Blend.SourceAlpha, Blend.InverseSourceAlpha);
}

/// <summary>
/// Holds only cull mode and depth bias, with no fill mode, winding order, bias clamp or depth
/// clipping, unlike D3D12_RASTERIZER_DESC.
/// </summary>
public struct RasterizerDescription
{
    public CullMode CullMode;
    public int DepthBias;
    public float SlopeScaledDepthBias;
    public static RasterizerDescription CullNone => new() { CullMode = CullMode.None };
}

/// <summary>
/// Holds no stencil state, unlike D3D12_DEPTH_STENCIL_DESC; None disables depth by leaving
/// DepthEnable at its default of false.
/// </summary>
public struct DepthStencilDescription
{
    public bool DepthEnable;
    public DepthWriteMask DepthWriteMask;
    public ComparisonFunction DepthFunc;
    public static DepthStencilDescription Default => new() { DepthEnable = true, DepthWriteMask = DepthWriteMask.All, DepthFunc = ComparisonFunction.Less };
    public static DepthStencilDescription None => new() { DepthWriteMask = DepthWriteMask.Zero, DepthFunc = ComparisonFunction.Always };
}

public class GraphicsPipelineStateDescription
{
    public ID3D12RootSignature? RootSignature { get; set; }
    public byte[]? VertexShader { get; set; }
    public byte[]? PixelShader { get; set; }
    public InputLayoutDescription? InputLayout { get; set; }
    public BlendDescription BlendState { get; set; }
    public RasterizerDescription RasterizerState { get; set; }
    public DepthStencilDescription DepthStencilState { get; set; }
    public uint SampleMask { get; set; }
    public PrimitiveTopologyType PrimitiveTopologyType { get; set; }
    public Format[] RenderTargetFormats { get; set; } = [];
    public Format DepthStencilFormat { get; set; }
    public SampleDescription SampleDescription { get; set; }
}

public class ComputePipelineStateDescription
{
    public ID3D12RootSignature? RootSignature { get; set; }
    public byte[]? ComputeShader { get; set; }
}

public struct VertexBufferView(ulong bufferLocation, uint sizeInBytes, uint strideInBytes)
{
    public ulong BufferLocation = bufferLocation;
    public uint SizeInBytes = sizeInBytes, StrideInBytes = strideInBytes;
}

public struct IndexBufferView(ulong bufferLocation, uint sizeInBytes, Format format)
{
    public ulong BufferLocation = bufferLocation;
    public uint SizeInBytes = sizeInBytes;
    public Format Format = format;
}

public struct SubresourceFootPrint
{
    public Format Format;
    public uint Width, Height, Depth, RowPitch;
}

public struct PlacedSubresourceFootPrint
{
    public ulong Offset;
    public SubresourceFootPrint Footprint;
}

/// <summary>
/// Has no Type field, unlike D3D12_TEXTURE_COPY_LOCATION, so nothing records whether
/// SubresourceIndex or PlacedFootprint applies; each constructor leaves the other one at its
/// default.
/// </summary>
public struct TextureCopyLocation
{
    public ID3D12Resource Resource;
    public uint SubresourceIndex;
    public PlacedSubresourceFootPrint PlacedFootprint;

    public TextureCopyLocation(ID3D12Resource resource, uint subresourceIndex) => (Resource, SubresourceIndex) = (resource, subresourceIndex);
    public TextureCopyLocation(ID3D12Resource resource, PlacedSubresourceFootPrint placedFootprint) => (Resource, PlacedFootprint) = (resource, placedFootprint);
}

public struct QueryHeapDescription(QueryHeapType type, uint count, uint nodeMask = 0)
{
    public QueryHeapType Type = type;
    public uint Count = count, NodeMask = nodeMask;
}
