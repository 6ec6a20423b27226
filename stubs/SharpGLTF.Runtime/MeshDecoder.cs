// Stand-in for the SharpGLTF.Runtime package (not served here), written for this project.
// It offers only the mesh members EntityModel calls: decoding each glTF mesh primitive's
// positions, normals (generated from the triangles when absent), texture coordinates, colours,
// skin joints/weights and triangle/line indices through the real SharpGLTF.Core accessors, and
// placing a vertex with a rigid or skinned transform. Morph targets are not decoded.
using System.Numerics;
using SharpGLTF.Schema2;
using SharpGLTF.Transforms;

namespace SharpGLTF.Runtime
{
    public interface IMeshDecoder<TMaterial> where TMaterial : class
    {
        IReadOnlyList<IMeshPrimitiveDecoder<TMaterial>> Primitives { get; }
    }

    public interface IMeshPrimitiveDecoder
    {
        int VertexCount { get; }
        int ColorsCount { get; }
        int TexCoordsCount { get; }
        IEnumerable<(int A, int B, int C)> TriangleIndices { get; }
        IEnumerable<(int A, int B)> LineIndices { get; }
        Vector2 GetTextureCoord(int vertexIndex, int textureSetIndex);
        Vector4 GetColor(int vertexIndex, int colorSetIndex);
    }

    public interface IMeshPrimitiveDecoder<TMaterial> : IMeshPrimitiveDecoder where TMaterial : class
    {
        TMaterial Material { get; }
    }

    public static class MeshDecoder
    {
        private static readonly IReadOnlyList<Vector3> NoMorphs = Array.Empty<Vector3>();

        public static IMeshDecoder<Material>[] Decode(this IReadOnlyList<Mesh> meshes, RuntimeOptions options = null)
        {
            ArgumentNullException.ThrowIfNull(meshes);
            return meshes.Select(mesh => (IMeshDecoder<Material>)new MeshDecoderImpl(mesh.Primitives.Select(p => new PrimitiveDecoder(p)).ToArray())).ToArray();
        }

        public static Vector3 GetPosition(this IMeshPrimitiveDecoder primitive, int idx, IGeometryTransform xform)
        {
            // Only primitives made by Decode here are accepted; any other IMeshPrimitiveDecoder
            // fails this cast with InvalidCastException, unlike the package, which works through
            // the interface.
            var p = (PrimitiveDecoder)primitive;
            return xform.TransformPosition(p.Positions[idx], NoMorphs, p.GetSkinWeights(idx));
        }

        public static Vector3 GetNormal(this IMeshPrimitiveDecoder primitive, int idx, IGeometryTransform xform)
        {
            var p = (PrimitiveDecoder)primitive;
            return xform.TransformNormal(p.Normals[idx], NoMorphs, p.GetSkinWeights(idx));
        }

        private sealed class MeshDecoderImpl : IMeshDecoder<Material>
        {
            public MeshDecoderImpl(IReadOnlyList<IMeshPrimitiveDecoder<Material>> primitives) { Primitives = primitives; }
            public IReadOnlyList<IMeshPrimitiveDecoder<Material>> Primitives { get; }
        }

        private sealed class PrimitiveDecoder : IMeshPrimitiveDecoder<Material>
        {
            internal readonly Vector3[] Positions;
            internal readonly Vector3[] Normals;
            private readonly Vector2[][] _texCoords;
            private readonly Vector4[][] _colors;
            private readonly Vector4[] _joints0, _joints1, _weights0, _weights1;
            private readonly (int A, int B, int C)[] _triangles;
            private readonly (int A, int B)[] _lines;

            public PrimitiveDecoder(MeshPrimitive primitive)
            {
                Material = primitive.Material;
                Positions = primitive.GetVertexAccessor("POSITION")?.AsVector3Array().ToArray() ?? throw new InvalidOperationException("Mesh primitive has no POSITION attribute.");
                _triangles = primitive.GetTriangleIndices().ToArray();
                _lines = primitive.GetLineIndices().ToArray();
                Normals = primitive.GetVertexAccessor("NORMAL")?.AsVector3Array().ToArray() ?? GenerateNormals();
                _texCoords = Sets(primitive, "TEXCOORD_", a => a.AsVector2Array().ToArray());
                _colors = Sets(primitive, "COLOR_", a => a.AsColorArray(1).ToArray());
                _joints0 = primitive.GetVertexAccessor("JOINTS_0")?.AsVector4Array().ToArray();
                _joints1 = primitive.GetVertexAccessor("JOINTS_1")?.AsVector4Array().ToArray();
                _weights0 = primitive.GetVertexAccessor("WEIGHTS_0")?.AsVector4Array().ToArray();
                _weights1 = primitive.GetVertexAccessor("WEIGHTS_1")?.AsVector4Array().ToArray();
            }

            private static T[][] Sets<T>(MeshPrimitive primitive, string prefix, Func<Accessor, T[]> read)
            {
                var sets = new List<T[]>();
                for (Accessor accessor; (accessor = primitive.GetVertexAccessor(prefix + sets.Count)) != null;) sets.Add(read(accessor));
                return sets.ToArray();
            }

            // Area-weighted vertex normals, as a viewer would shade a primitive that has none.
            private Vector3[] GenerateNormals()
            {
                var normals = new Vector3[Positions.Length];
                foreach (var (a, b, c) in _triangles)
                {
                    var n = Vector3.Cross(Positions[b] - Positions[a], Positions[c] - Positions[a]);
                    normals[a] += n; normals[b] += n; normals[c] += n;
                }
                for (int i = 0; i < normals.Length; i++) normals[i] = normals[i] == Vector3.Zero ? Vector3.UnitY : Vector3.Normalize(normals[i]);
                return normals;
            }

            public Material Material { get; }
            public int VertexCount => Positions.Length;
            public int ColorsCount => _colors.Length;
            public int TexCoordsCount => _texCoords.Length;
            public IEnumerable<(int A, int B, int C)> TriangleIndices => _triangles;
            public IEnumerable<(int A, int B)> LineIndices => _lines;
            public Vector2 GetTextureCoord(int vertexIndex, int textureSetIndex) => _texCoords[textureSetIndex][vertexIndex];
            public Vector4 GetColor(int vertexIndex, int colorSetIndex) => _colors[colorSetIndex][vertexIndex];

            internal SparseWeight8 GetSkinWeights(int vertexIndex)
            {
                if (_joints0 == null || _weights0 == null) return default;
                if (_joints1 == null || _weights1 == null) return SparseWeight8.Create(_joints0[vertexIndex], _weights0[vertexIndex]);
                return SparseWeight8.Create(_joints0[vertexIndex], _weights0[vertexIndex], _joints1[vertexIndex], _weights1[vertexIndex]);
            }
        }
    }
}
