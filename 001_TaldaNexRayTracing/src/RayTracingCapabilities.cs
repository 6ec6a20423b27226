/*
 * Decides whether DXR can be used on a device and returns that flag with a readable message. An
 * explicit disable, a NotSupported tier, or any exception while reading Options5 or querying
 * ID3D12Device5 gives false with a raster-fallback message; only success names the tier.
 */
using Vortice.Direct3D12;

namespace TaldaNex.RayTracing;

public sealed record RayTracingCapabilities(bool Supported, string Description)
{
    public static RayTracingCapabilities Detect(ID3D12Device device, bool disabled = false)
    {
        if (disabled) return new(false, "Ray tracing disabled; raster lighting and baked probes are active.");
        try
        {
            var tier = device.Options5.RaytracingTier;
            if (tier == RaytracingTier.NotSupported) return new(false, "This GPU does not support DXR; raster lighting and baked probes are active.");
            using var device5 = device.QueryInterface<ID3D12Device5>();
            return new(true, $"DXR {tier} available");
        }
        catch (Exception ex) { return new(false, "DXR unavailable; raster lighting and baked probes are active. " + ex.Message); }
    }
}
