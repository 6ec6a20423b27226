/*
 * Sequential-layout structs fixing the per-triangle field order: three positions, three normals,
 * two UV vectors, tint, factors and four texture-map indices.
 */
using System.Numerics;
using System.Runtime.InteropServices;

namespace TaldaNex.RayTracing;

[StructLayout(LayoutKind.Sequential)]
public struct RayTextureIndices
{
    public uint Base, MetallicRoughness, Occlusion, Normal;
}

[StructLayout(LayoutKind.Sequential)]
public struct RayTriangle
{
    public Vector4 P0, P1, P2;
    public Vector4 N0, N1, N2;
    public Vector4 Uv01, Uv2;
    public Vector4 Tint, Factors;
    public RayTextureIndices Maps;
}
