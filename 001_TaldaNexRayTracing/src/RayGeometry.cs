/*
 * Flattens triangle records into a Vector3 position array with three entries per triangle,
 * dropping each corner's W component, after rejecting groups over the triangle cap.
 */
using System.IO;
using System.Numerics;

namespace TaldaNex.RayTracing;

public sealed class RayGeometry
{
    public const int MaximumTriangles = 200_000;
    public RayTriangle[] Triangles { get; }
    public Vector3[] Positions { get; }
    public RayGeometry(RayTriangle[] triangles)
    {
        if (triangles.Length > MaximumTriangles) throw new InvalidDataException("Ray tracing supports at most 200,000 triangles per geometry group. Raster lighting remains available.");
        // Holds at least three slots even for zero triangles, so an empty group still gets a
        // three-element default array; two triangles fill slots 0 to 5.
        Triangles = triangles; Positions = new Vector3[Math.Max(3, triangles.Length * 3)];
        for (int i = 0; i < triangles.Length; i++) { Positions[i * 3] = new(triangles[i].P0.X, triangles[i].P0.Y, triangles[i].P0.Z); Positions[i * 3 + 1] = new(triangles[i].P1.X, triangles[i].P1.Y, triangles[i].P1.Z); Positions[i * 3 + 2] = new(triangles[i].P2.X, triangles[i].P2.Y, triangles[i].P2.Z); }
    }
}
