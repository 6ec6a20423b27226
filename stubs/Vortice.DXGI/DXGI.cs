// Stand-in for the Vortice.DXGI package, written for this project. The package is served, but it
// calls Windows' dxgi.dll and needs a real device, so this holds only what the renderer calls, for
// the stand-in Direct3D 12 device (stubs/Vortice.Direct3D12): one hardware adapter, and swap chains
// whose back buffers are textures of the device behind their command queue. Presenting shows
// nothing; it turns to the next back buffer. Format and SampleDescription come from the served
// Vortice.DirectX.
using System.Diagnostics;
using System.Runtime.InteropServices;
using SharpGen.Runtime;
using Vortice.Direct3D12;

namespace Vortice.DXGI;

[Flags] public enum Usage { RenderTargetOutput = 0x20 }
public enum SwapEffect { FlipDiscard = 4 }
public enum Scaling { Stretch = 0 }
public enum AlphaMode { Ignore = 3 }
[Flags] public enum SwapChainFlags { FrameLatencyWaitableObject = 0x40, AllowTearing = 0x800 }
[Flags] public enum PresentFlags { None = 0, AllowTearing = 0x200 }
[Flags] public enum AdapterFlags { None = 0, Software = 2 }

public struct AdapterDescription1
{
    public string Description;
    public AdapterFlags Flags;
}

public struct SwapChainDescription1
{
    public uint Width, Height, BufferCount;
    public Format Format;
    public SampleDescription SampleDescription;
    public Usage BufferUsage;
    public Scaling Scaling;
    public SwapEffect SwapEffect;
    public AlphaMode AlphaMode;
    public SwapChainFlags Flags;
}

public struct FrameStatistics
{
    public uint PresentCount, SyncRefreshCount;
    public long SyncQPCTime;
}

public static class DXGI
{
    /// <summary>DXGI_ERROR_NOT_FOUND and DXGI_ERROR_INVALID_CALL.</summary>
    internal static readonly Result NotFound = new(0x887A0002), InvalidCall = new(0x887A0001);

    public static T CreateDXGIFactory2<T>(bool debug) where T : IDXGIFactory4 => (T)(IDXGIFactory4)new IDXGIFactory5();
}

public class IDXGIAdapter1 : StandInObject
{
    internal IDXGIAdapter1() { }

    public AdapterDescription1 Description1 => new() { Description = "Stand-in Direct3D 12 adapter", Flags = AdapterFlags.None };
}

public class IDXGIFactory4 : StandInObject
{
    private protected IDXGIFactory4() { }

    /// <summary>The one adapter is index 0.</summary>
    public Result EnumAdapters1(uint index, out IDXGIAdapter1? adapter)
    {
        adapter = index == 0 ? new IDXGIAdapter1() : null;
        return adapter is null ? DXGI.NotFound : Result.Ok;
    }

    public IDXGISwapChain1 CreateSwapChainForHwnd(IUnknown deviceOrCommandQueue, IntPtr hwnd, SwapChainDescription1 description, object? fullscreenDescription = null, object? restrictToOutput = null) =>
        deviceOrCommandQueue is ID3D12CommandQueue queue ? new IDXGISwapChain3(queue, description) : throw new SharpGenException(DXGI.InvalidCall);
}

public class IDXGIFactory5 : IDXGIFactory4
{
    internal IDXGIFactory5() { }

    public bool PresentAllowTearing => true;
}

public class IDXGISwapChain1 : StandInObject
{
    readonly ID3D12Device _device;
    ID3D12Resource[] _buffers = [];

    private protected IDXGISwapChain1(ID3D12CommandQueue queue, SwapChainDescription1 description)
    {
        _device = queue.Device;
        Description1 = description;
        CreateBuffers();
    }

    public SwapChainDescription1 Description1 { get; private set; }
    public uint CurrentBackBufferIndex { get; private set; }
    FrameStatistics _statistics;

    /// <summary>Every present takes its own refresh, at the moment it is made.</summary>
    public Result GetFrameStatistics(out FrameStatistics statistics)
    {
        statistics = _statistics;
        return Result.Ok;
    }

    void CreateBuffers() => _buffers = Enumerable.Range(0, (int)Description1.BufferCount).Select(_ => _device.CreateCommittedResource(new HeapProperties(HeapType.Default), HeapFlags.None,
        ResourceDescription.Texture2D(Description1.Format, Description1.Width, Description1.Height, 1, 1, ResourceFlags.AllowRenderTarget), ResourceStates.Present)).ToArray();

    /// <summary>Each call hands out one more reference to the buffer, to be released before ResizeBuffers.</summary>
    public T GetBuffer<T>(uint index) where T : ComObject => _buffers[index].QueryInterface<T>();

    /// <summary>Tearing needs a swap chain made for it and no sync interval.</summary>
    public Result Present(uint syncInterval, PresentFlags flags)
    {
        if ((flags & PresentFlags.AllowTearing) != 0 && (syncInterval != 0 || (Description1.Flags & SwapChainFlags.AllowTearing) == 0)) return DXGI.InvalidCall;
        CurrentBackBufferIndex = (CurrentBackBufferIndex + 1) % Description1.BufferCount;
        _statistics = new() { PresentCount = _statistics.PresentCount + 1, SyncRefreshCount = _statistics.SyncRefreshCount + 1, SyncQPCTime = Stopwatch.GetTimestamp() };
        return Result.Ok;
    }

    /// <summary>Refused while a back buffer is still referenced outside the swap chain.</summary>
    public Result ResizeBuffers(uint bufferCount, uint width, uint height, Format newFormat, SwapChainFlags swapChainFlags)
    {
        if (_buffers.Any(buffer => buffer.References > 1)) return DXGI.InvalidCall;
        Free();
        Description1 = Description1 with { BufferCount = bufferCount, Width = width, Height = height, Format = newFormat, Flags = swapChainFlags };
        CurrentBackBufferIndex = 0;
        CreateBuffers();
        return Result.Ok;
    }

    protected override void Free()
    {
        foreach (var buffer in _buffers) buffer.Dispose();
    }
}

public class IDXGISwapChain3 : IDXGISwapChain1
{
    [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
    static extern IntPtr CreateEventW(IntPtr attributes, bool manualReset, bool initialState, string? name);

    internal IDXGISwapChain3(ID3D12CommandQueue queue, SwapChainDescription1 description) : base(queue, description)
    {
        // Presents finish at once, so a frame slot is always free: the waitable object is an event
        // that stays set.
        if ((description.Flags & SwapChainFlags.FrameLatencyWaitableObject) != 0) FrameLatencyWaitableObject = CreateEventW(IntPtr.Zero, true, true, null);
    }

    public uint MaximumFrameLatency { get; set; } = 3;
    public IntPtr FrameLatencyWaitableObject { get; }
}
