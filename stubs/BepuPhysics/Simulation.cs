// Stand-in for the BepuPhysics package, written for this project: only the members the engine calls,
// with the simulation handed on to Jitter2 (gravity, contacts, friction, kinematic bodies moved by their
// velocity, single-threaded and so deterministic steps). Differences from Bepu: Simulation.Create takes
// gravity and a friction coefficient where Bepu takes narrow-phase and pose-integrator callback structs;
// a body's inertia is only its inverse mass, so bodies never rotate (as in Bepu with a zero inverse
// inertia tensor); bodies never sleep; Sweep tests every collidable whose bounds the sweep reaches.
using System.Numerics;
using BepuPhysics.Collidables;
using BepuUtilities.Memory;
using Jitter2;
using Jitter2.Collision;
using Jitter2.Dynamics;
using Jitter2.LinearMath;

namespace BepuPhysics;

public struct BodyHandle
{
    public int Value;
    public BodyHandle(int value) => Value = value;
}

public struct StaticHandle
{
    public int Value;
    public StaticHandle(int value) => Value = value;
}

public struct RigidPose
{
    public Vector3 Position;
    public Quaternion Orientation;
    public RigidPose(Vector3 position) : this(position, Quaternion.Identity) { }
    public RigidPose(Vector3 position, Quaternion orientation) { Position = position; Orientation = orientation; }
}

public struct BodyVelocity
{
    public Vector3 Linear;
    public Vector3 Angular;
    public BodyVelocity(Vector3 linear) { Linear = linear; Angular = default; }
}

/// <summary>Inverse mass only; zero makes the body kinematic.</summary>
public struct BodyInertia
{
    public float InverseMass;
}

public struct BodyActivityDescription
{
    public float SleepThreshold;
    public BodyActivityDescription(float sleepThreshold) => SleepThreshold = sleepThreshold;
}

public struct BodyDescription
{
    public RigidPose Pose;
    public BodyVelocity Velocity;
    public BodyInertia LocalInertia;
    public CollidableDescription Collidable;
    public BodyActivityDescription Activity;

    public static BodyDescription CreateKinematic(RigidPose pose, CollidableDescription collidable, BodyActivityDescription activity) =>
        new() { Pose = pose, Collidable = collidable, Activity = activity };

    public static BodyDescription CreateDynamic(RigidPose pose, BodyInertia inertia, CollidableDescription collidable, BodyActivityDescription activity) =>
        new() { Pose = pose, LocalInertia = inertia, Collidable = collidable, Activity = activity };
}

public struct StaticDescription
{
    public RigidPose Pose;
    public TypedIndex Shape;
    public StaticDescription(RigidPose pose, TypedIndex shape) { Pose = pose; Shape = shape; }
}

/// <summary>Receives the hits of <see cref="Simulation.Sweep"/>.</summary>
public interface ISweepHitHandler
{
    bool AllowTest(CollidableReference collidable);
    void OnHit(ref float maximumT, float t, Vector3 hitLocation, Vector3 hitNormal, CollidableReference collidable);
    void OnHitAtZeroT(ref float maximumT, CollidableReference collidable);
}

public sealed class Simulation : IDisposable
{
    internal readonly World World = new();
    internal float Friction;
    public Bodies Bodies { get; }
    public Statics Statics { get; }
    public Shapes Shapes { get; } = new();
    public IslandAwakener Awakener { get; } = new();

    Simulation() { Bodies = new Bodies(this); Statics = new Statics(this); }

    public static Simulation Create(BufferPool pool, Vector3 gravity, float frictionCoefficient)
    {
        var simulation = new Simulation { Friction = frictionCoefficient };
        simulation.World.Gravity = J(gravity);
        simulation.World.AllowDeactivation = false;
        return simulation;
    }

    public void Timestep(float dt) => World.Step(dt, false);

    /// <summary>Moves a shape from a pose by velocity times t up to maximumT and reports every collidable it meets.</summary>
    public void Sweep<TShape, TSweepHitHandler>(in TShape shape, in RigidPose pose, in BodyVelocity velocity, float maximumT,
        BufferPool pool, ref TSweepHitHandler hitHandler) where TShape : struct where TSweepHitHandler : ISweepHitHandler
    {
        var query = Shapes.Create(shape);
        JQuaternion orientation = J(pose.Orientation);
        // Only the linear velocity moves the query shape; its angular velocity is ignored, whereas
        // Bepu also turns the shape by it over the sweep.
        JVector position = J(pose.Position), sweep = J(velocity.Linear);
        query.CalculateBoundingBox(orientation, position, out var start);
        var reach = start;
        JBoundingBox.AddPointInPlace(ref reach, start.Min + sweep * maximumT);
        JBoundingBox.AddPointInPlace(ref reach, start.Max + sweep * maximumT);
        foreach (var body in Bodies.All.Concat(Statics.All))
        {
            var reference = (CollidableReference)body.Tag;
            var target = body.Shapes[0];
            if (JBoundingBox.Disjoint(reach, target.WorldBoundingBox) || !hitHandler.AllowTest(reference)) continue;
            if (!NarrowPhase.Sweep(query, target, orientation, body.Orientation, position, body.Position, sweep, JVector.Zero,
                    out _, out var point, out var normal, out float t) || t > maximumT) continue;
            if (t <= 0f) hitHandler.OnHitAtZeroT(ref maximumT, reference);
            else hitHandler.OnHit(ref maximumT, t, V(point), V(normal), reference);
        }
    }

    public void Dispose() => World.Dispose();

    internal RigidBody CreateBody(TypedIndex shape, RigidPose pose)
    {
        var body = World.CreateRigidBody();
        body.AddShape(Shapes.Create(shape));
        body.Position = J(pose.Position);
        body.Orientation = J(pose.Orientation);
        body.Friction = Friction;
        return body;
    }

    internal static JVector J(Vector3 v) => new(v.X, v.Y, v.Z);
    internal static JQuaternion J(Quaternion q) => new(q.X, q.Y, q.Z, q.W);
    internal static Vector3 V(JVector v) => new(v.X, v.Y, v.Z);
}

public sealed class Bodies
{
    readonly Simulation _simulation;
    readonly Dictionary<int, (RigidBody Body, BodyDescription Description)> _bodies = new();
    int _next;
    internal Bodies(Simulation simulation) => _simulation = simulation;
    internal IEnumerable<RigidBody> All => _bodies.Values.Select(entry => entry.Body);

    public BodyHandle Add(in BodyDescription description)
    {
        // Handles count up from zero and a removed body's handle is never handed out again,
        // whereas Bepu's id pool reuses freed handles.
        var handle = new BodyHandle(_next++);
        _bodies.Add(handle.Value, (_simulation.CreateBody(description.Collidable.Shape, description.Pose), description));
        ApplyDescription(handle, description);
        return handle;
    }

    /// <summary>The description the body was given, with its current pose and velocity.</summary>
    public BodyDescription GetDescription(BodyHandle handle)
    {
        var (body, description) = _bodies[handle.Value];
        var o = body.Orientation;
        description.Pose = new RigidPose(Simulation.V(body.Position), new Quaternion(o.X, o.Y, o.Z, o.W));
        description.Velocity = new BodyVelocity(Simulation.V(body.Velocity)) { Angular = Simulation.V(body.AngularVelocity) };
        return description;
    }

    public void ApplyDescription(BodyHandle handle, in BodyDescription description)
    {
        // Only pose, inverse mass and velocity reach the Jitter2 body; a different Collidable
        // shape in the description is stored but the body keeps the shape it was created with,
        // whereas Bepu applies the new shape.
        var body = _bodies[handle.Value].Body;
        _bodies[handle.Value] = (body, description);
        // A pose written back unchanged keeps the body's contacts; Jitter2 drops them on every move.
        if (Simulation.V(body.Position) != description.Pose.Position) body.Position = Simulation.J(description.Pose.Position);
        var o = body.Orientation;
        if (new Quaternion(o.X, o.Y, o.Z, o.W) != description.Pose.Orientation) body.Orientation = Simulation.J(description.Pose.Orientation);
        var inverseMass = description.LocalInertia.InverseMass;
        var motion = inverseMass == 0f ? MotionType.Kinematic : MotionType.Dynamic;
        if (body.MotionType != motion) body.MotionType = motion;
        if (motion == MotionType.Dynamic)
        {
            body.SetMassInertia(JSymmetricMatrix.Zero, inverseMass, true);
            // Every dynamic body gets Jitter2's continuous detection; the description's
            // SpeculativeMargin is not read here.
            body.EnableCcd = true;
        }
        body.Velocity = Simulation.J(description.Velocity.Linear);
        body.AngularVelocity = Simulation.J(description.Velocity.Angular);
        body.Tag = new CollidableReference(
            motion == MotionType.Dynamic ? CollidableMobility.Dynamic : CollidableMobility.Kinematic, handle.Value);
    }

    public void Remove(BodyHandle handle)
    {
        _simulation.World.Remove(_bodies[handle.Value].Body);
        _bodies.Remove(handle.Value);
    }
}

public sealed class Statics
{
    readonly Simulation _simulation;
    readonly List<RigidBody> _statics = new();
    internal Statics(Simulation simulation) => _simulation = simulation;
    internal IEnumerable<RigidBody> All => _statics;

    public StaticHandle Add(in StaticDescription description)
    {
        var handle = new StaticHandle(_statics.Count);
        var body = _simulation.CreateBody(description.Shape, description.Pose);
        body.MotionType = MotionType.Static;
        body.Tag = new CollidableReference(CollidableMobility.Static, handle.Value);
        _statics.Add(body);
        return handle;
    }
}

/// <summary>Bodies never sleep here, so there is nothing to wake.</summary>
public sealed class IslandAwakener
{
    public void AwakenBody(BodyHandle handle) { }
}
