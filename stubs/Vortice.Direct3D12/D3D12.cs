// Stand-in for the Vortice.Direct3D12 package (not served here), written for this project. It holds
// only the Direct3D 12 types and members the engine's renderer and the ray tracing library call, next
// to the real Vortice.DXGI/Vortice.DirectX types. No GPU device is rebuilt: D3D12CreateDevice fails
// with DXGI_ERROR_UNSUPPORTED as on a machine without Direct3D 12, so no interface object can exist
// and every member that would need one throws the same error.
using SharpGen.Runtime;
using Vortice.Direct3D;

namespace Vortice.Direct3D12;

public static class D3D12
{
    /// <summary>DXGI_ERROR_UNSUPPORTED: the result Direct3D 12 gives where it is not available.</summary>
    static readonly Result Unsupported = new(0x887A0004);

    internal static Exception NoDevice() => new SharpGenException(Unsupported, "Direct3D 12 is not available on this machine.", null);

    public static T D3D12CreateDevice<T>(IUnknown? adapter, FeatureLevel minFeatureLevel) where T : ID3D12Device => throw NoDevice();

    public static Result D3D12GetDebugInterface<T>(out T? debugInterface) where T : ComObject
    {
        debugInterface = null;
        return Unsupported;
    }
}
