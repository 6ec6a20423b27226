// Stand-in for the SharpGLTF.Runtime package (not served here), written for this project.
// It offers only the scene members EntityModel calls: a template of a glTF scene's mesh nodes,
// an instance posed at rest or at one frame of an animation, and per drawable a rigid or skinned
// transform computed by the real SharpGLTF.Core (Node.GetWorldMatrix, Skin, Transforms).
// It does not handle morph target weights or node visibility animation.
using System.Collections;
using System.Numerics;
using SharpGLTF.Schema2;
using SharpGLTF.Transforms;

namespace SharpGLTF.Runtime
{
    /// <summary>Options of the real package; none are read here.</summary>
    public sealed class RuntimeOptions { }

    public sealed class DrawableTemplate
    {
        internal DrawableTemplate(Node node) { Node = node; }
        internal Node Node { get; }
        public int LogicalMeshIndex => Node.Mesh.LogicalIndex;
    }

    public sealed class SceneTemplate
    {
        private readonly DrawableTemplate[] _drawables;
        private readonly IReadOnlyList<Animation> _tracks;
        private SceneTemplate(DrawableTemplate[] drawables, IReadOnlyList<Animation> tracks) { _drawables = drawables; _tracks = tracks; }

        public static SceneTemplate Create(Scene srcScene, RuntimeOptions options = null)
        {
            ArgumentNullException.ThrowIfNull(srcScene);
            return new SceneTemplate(Node.Flatten(srcScene).Where(n => n.Mesh != null).Select(n => new DrawableTemplate(n)).ToArray(), srcScene.LogicalParent.LogicalAnimations);
        }

        public SceneInstance CreateInstance() => new SceneInstance(_drawables, _tracks);
    }

    /// <summary>The pose shared by every drawable of one instance: rest, or one animation at one time.</summary>
    public sealed class ArmatureInstance
    {
        internal Animation Animation { get; private set; }
        internal float Time { get; private set; }
        internal IReadOnlyList<Animation> Tracks { get; init; }

        public void SetPoseTransforms() { Animation = null; Time = 0; }

        public void SetAnimationFrame(int trackLogicalIndex, float time, bool looped = true)
        {
            Animation = Tracks[trackLogicalIndex];
            if (looped && Animation.Duration > 0) time %= Animation.Duration;
            Time = time;
        }
    }

    public readonly struct DrawableInstance
    {
        internal DrawableInstance(DrawableTemplate template, IGeometryTransform transform, int instanceCount)
        {
            Template = template; Transform = transform; InstanceCount = instanceCount;
        }

        public DrawableTemplate Template { get; }
        public IGeometryTransform Transform { get; }
        public int InstanceCount { get; }
    }

    /// <summary>Enumerating yields each drawable with its transform at the armature's current pose.</summary>
    public sealed class SceneInstance : IEnumerable<DrawableInstance>
    {
        private readonly DrawableTemplate[] _drawables;

        internal SceneInstance(DrawableTemplate[] drawables, IReadOnlyList<Animation> tracks)
        {
            _drawables = drawables;
            Armature = new ArmatureInstance { Tracks = tracks };
        }

        public ArmatureInstance Armature { get; }

        public IEnumerator<DrawableInstance> GetEnumerator()
        {
            foreach (var drawable in _drawables)
            {
                var node = drawable.Node;
                var animation = Armature.Animation;
                var time = Armature.Time;
                IGeometryTransform transform;
                if (node.Skin == null)
                {
                    transform = new RigidTransform(node.GetWorldMatrix(animation, time));
                }
                else
                {
                    var skin = node.Skin;
                    var inverseBind = new Matrix4x4[skin.JointsCount];
                    var world = new Matrix4x4[skin.JointsCount];
                    for (int i = 0; i < skin.JointsCount; i++)
                    {
                        var (joint, inverse) = skin.GetJoint(i);
                        inverseBind[i] = inverse;
                        world[i] = joint.GetWorldMatrix(animation, time);
                    }
                    transform = new SkinnedTransform(inverseBind, world, default, false);
                }
                yield return new DrawableInstance(drawable, transform, node.GetGpuInstancing()?.Count ?? 1);
            }
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
