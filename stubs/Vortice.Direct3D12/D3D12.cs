// Stand-in for the Vortice.Direct3D12 package (not served here), written for this project. It is a
// plain Direct3D 12 device that lets the engine's renderer and the ray tracing library (001) run
// with only the members they call, beside the real Vortice.DirectX types: D3D12CreateDevice
// succeeds, objects are created from their descriptions and keep them, committed resources on
// upload and readback heaps hold memory of their size, descriptor heaps and buffers get distinct
// handles and addresses, command lists record nothing and draw nothing, and a queue's Signal
// completes its fence at once. Ray tracing is reported as tier 1.1 (see Raytracing.cs).
using System.Runtime.CompilerServices;
using SharpGen.Runtime;
using Vortice.Direct3D;

[assembly: InternalsVisibleTo("Vortice.DXGI")]

namespace Vortice.Direct3D12;

public static class D3D12
{
    /// <summary>DXGI_ERROR_UNSUPPORTED: what Direct3D 12 answers for a feature it does not have.</summary>
    static readonly Result Unsupported = new(0x887A0004);

    internal static Exception Invalid(string message) => new SharpGenException(Result.InvalidArg, message, null);

    public static T D3D12CreateDevice<T>(IUnknown? adapter, FeatureLevel minFeatureLevel) where T : ID3D12Device =>
        minFeatureLevel <= FeatureLevel.Level_12_1 ? (T)(ID3D12Device)new ID3D12Device5() : throw new SharpGenException(Unsupported);

    /// <summary>The stand-in device has no debug layer.</summary>
    public static Result D3D12GetDebugInterface<T>(out T? debugInterface) where T : ComObject
    {
        debugInterface = null;
        return Unsupported;
    }
}

/// <summary>
/// The base of every stand-in object. Each has its own made-up native pointer, as SharpGen compares
/// objects by it; references are counted as COM does, so QueryInterface hands out the same object
/// with one more reference and each Dispose releases one; no native Release is ever called.
/// </summary>
public abstract class StandInObject() : ComObject(NextPointer()), IDisposable
{
    static long _lastPointer;
    int _references = 1;

    static IntPtr NextPointer() => new(Interlocked.Add(ref _lastPointer, 16));

    internal int References => Volatile.Read(ref _references);

    public override T QueryInterface<T>() => QueryInterfaceOrNull<T>() ?? throw new SharpGenException(Result.NoInterface);

    public override T QueryInterfaceOrNull<T>()
    {
        if (this is not T same) return null!;
        Interlocked.Increment(ref _references);
        return same;
    }

    public new void Dispose()
    {
        if (Interlocked.Decrement(ref _references) == 0) base.Dispose();
    }

    /// <summary>Frees what the object holds once its last reference is released.</summary>
    protected virtual void Free() { }

    protected override void DisposeCore(IntPtr nativePointer, bool disposing) => Free();
}
