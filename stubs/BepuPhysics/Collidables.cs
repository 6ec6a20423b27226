// Stand-in for the BepuPhysics package, written for this project: the shapes and collidable records
// the engine uses. Shapes are kept as descriptions; each body gets its own Jitter2 shape built from one.
using System.Numerics;
using BepuUtilities.Memory;
using Jitter2.Collision.Shapes;
using Jitter2.LinearMath;

namespace BepuPhysics.Collidables;

public struct TypedIndex
{
    public int Index;
    public TypedIndex(int index) => Index = index;
}

public struct CollidableDescription
{
    public TypedIndex Shape;
    public float SpeculativeMargin;
    public CollidableDescription(TypedIndex shape, float speculativeMargin) { Shape = shape; SpeculativeMargin = speculativeMargin; }
}

public enum CollidableMobility { Dynamic, Kinematic, Static }

/// <summary>A body or static met by a query.</summary>
public readonly struct CollidableReference
{
    public CollidableMobility Mobility { get; }
    readonly int _handle;
    public CollidableReference(CollidableMobility mobility, int handle) { Mobility = mobility; _handle = handle; }
    public BodyHandle BodyHandle => new(_handle);
    public StaticHandle StaticHandle => new(_handle);
}

public struct Box
{
    public float Width, Height, Length;
    public Box(float width, float height, float length) { Width = width; Height = height; Length = length; }
}

/// <summary>A cylinder along local Y.</summary>
public struct Cylinder
{
    public float Radius, Length;
    public Cylinder(float radius, float length) { Radius = radius; Length = length; }
}

/// <summary>The convex hull of a point set, held about its centre of mass.</summary>
public struct ConvexHull
{
    internal Vector3[] Points;

    public ConvexHull(Span<Vector3> points, BufferPool pool, out Vector3 center)
    {
        var cloud = new PointCloudShape(points.ToArray().Select(Simulation.J));
        cloud.CalculateMassInertia(out _, out var centerOfMass, out _);
        var c = center = Simulation.V(centerOfMass);
        Points = points.ToArray().Select(point => point - c).ToArray();
    }
}

public sealed class Shapes
{
    readonly List<object> _shapes = new();

    public TypedIndex Add<TShape>(in TShape shape) where TShape : struct
    {
        _shapes.Add(shape);
        return new TypedIndex(_shapes.Count - 1);
    }

    internal RigidBodyShape Create(TypedIndex index) => Create(_shapes[index.Index]);

    internal static RigidBodyShape Create(object shape) => shape switch
    {
        Box box => new BoxShape(box.Width, box.Height, box.Length),
        Cylinder cylinder => new CylinderShape(cylinder.Length, cylinder.Radius),
        ConvexHull hull => new PointCloudShape(hull.Points.Select(Simulation.J)),
        _ => throw new NotSupportedException($"The stand-in has no {shape.GetType().Name} shape.")
    };
}
