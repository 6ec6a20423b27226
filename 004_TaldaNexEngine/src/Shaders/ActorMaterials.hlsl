// Material stage for world (VSWorld/PSWorld, 32-byte vertices) and actor (VSMain/PSMain, 60-byte
// vertices) geometry. Follows Environment.hlsl and SceneLighting.hlsl; ShadowRenderer appends PSShadow.
// Layout of b1 as GridPass writes it.
cbuffer MaterialConstants : register(b1)
{
    float4 tint;
    float4 uvTransform; // scale u, v, offset u, v
    float4 factors;     // shading (-1 without a material), metallic, roughness, occlusion strength
    float4 options;     // normal strength, alpha cutoff, 1 with a normal map, 1 with a metallic-roughness map
    float4 mapOptions;  // 1 with an occlusion map
};

Texture2D baseMap : register(t0);
Texture2D normalMap : register(t1);
Texture2D metallicRoughnessMap : register(t2);
Texture2D occlusionMap : register(t3);
SamplerState smp : register(s0);

struct WorldVertex
{
    float3 position : POSITION;
    float3 normal : NORMAL0;
    float2 uv : TEXCOORD0;
};

// offset: billboard corner (x, y, 0), or (baked shade, 0, -1) for vertices already in place.
struct ActorVertex
{
    float3 position : POSITION;
    float3 offset : NORMAL0;
    float2 uv : TEXCOORD0;
    float4 color : COLOR0;
    float3 normal : NORMAL1;
};

struct Fragment
{
    float4 position : SV_Position;
    float3 world : TEXCOORD1;
    float3 normal : NORMAL0;
    float2 uv : TEXCOORD0;
    float4 color : COLOR0;
    float shade : TEXCOORD2;
};

// The fixed key and fill light actors bake into their vertices, used while scene lighting is off.
float LegacyShade(float3 n)
{
    return 0.45 + 0.4 * max(0.0, dot(n, normalize(float3(-0.45, 0.85, -0.3)))) + 0.15 * max(0.0, dot(n, normalize(float3(0.6, 0.3, 0.7))));
}

Fragment VSWorld(WorldVertex v)
{
    Fragment o;
    o.position = mul(float4(v.position, 1.0), viewProj);
    o.world = v.position;
    o.normal = v.normal;
    o.uv = v.uv;
    o.color = 1.0;
    o.shade = LegacyShade(v.normal);
    return o;
}

// Billboard corners turn horizontally toward the camera, as RayGeometryBuilder expands them.
Fragment VSMain(ActorVertex v)
{
    Fragment o;
    float3 position = v.position, normal = v.normal;
    o.shade = v.offset.x;
    if (v.offset.z >= 0.0)
    {
        float3 facing = camPos - position;
        float3 right = float3(facing.z, 0.0, -facing.x);
        right = dot(right, right) < 0.000001 ? float3(1.0, 0.0, 0.0) : normalize(right);
        position += right * v.offset.x + float3(0.0, v.offset.y, 0.0);
        normal = float3(-right.z, 0.0, right.x);
        o.shade = 1.0;
    }
    o.position = mul(float4(position, 1.0), viewProj);
    o.world = position;
    o.normal = normal;
    o.uv = v.uv;
    o.color = v.color;
    return o;
}

// Tangent frame from screen-space derivatives, since the vertices carry no tangents.
float3 MappedNormal(float3 n, float3 p, float2 uv)
{
    float3 m = normalMap.Sample(smp, uv).xyz * 2.0 - 1.0;
    m.xy *= options.x;
    float3 dp1 = ddx(p), dp2 = ddy(p);
    float2 duv1 = ddx(uv), duv2 = ddy(uv);
    float3 p2 = cross(dp2, n), p1 = cross(n, dp1);
    float3 t = p2 * duv1.x + p1 * duv2.x, b = p2 * duv1.y + p1 * duv2.y;
    float scale = rsqrt(max(max(dot(t, t), dot(b, b)), 1e-20));
    return normalize(m.x * t * scale + m.y * b * scale + m.z * n);
}

// Without a material, world geometry is Lambert and never alpha-clipped; actors are unlit cutouts.
float4 ShadeFragment(Fragment i, bool world)
{
    float2 uv = i.uv * uvTransform.xy + uvTransform.zw;
    float4 base = baseMap.Sample(smp, uv) * i.color * tint;
    bool material = factors.x >= -0.5;
    if (!world || material) clip(base.a - max(options.y, 0.0001));
    if (ambient.w < 0.5) return float4(base.rgb * i.shade, base.a);
    int shading = material ? (int)factors.x : (world ? 1 : 0);
    bool hdr = shadowInfo.w > 0.5;
    if (shading == 0) return float4(hdr ? pow(abs(base.rgb), 2.2) : base.rgb, base.a);
    Surface s;
    s.position = i.world;
    s.normal = dot(i.normal, i.normal) > 0.000001 ? normalize(i.normal) : float3(0.0, 1.0, 0.0);
    if (options.z > 0.5) s.normal = MappedNormal(s.normal, i.world, uv);
    s.albedo = pow(abs(base.rgb), 2.2);
    s.pbr = shading == 2;
    s.metallic = s.pbr ? factors.y : 0.0;
    s.roughness = material ? factors.z : 1.0;
    if (options.w > 0.5)
    {
        float4 mr = metallicRoughnessMap.Sample(smp, uv);
        s.metallic *= mr.b;
        s.roughness *= mr.g;
    }
    s.occlusion = mapOptions.x > 0.5 ? lerp(1.0, occlusionMap.Sample(smp, uv).r, factors.w) : 1.0;
    float3 color = ShadeSurface(s, i.position.xy);
    // Outside the HDR path the result goes straight to the 8-bit target.
    return float4(hdr ? color : pow(color / (1.0 + color), 1.0 / 2.2), base.a);
}

float4 PSWorld(Fragment i) : SV_Target
{
    return ShadeFragment(i, true);
}

float4 PSMain(Fragment i) : SV_Target
{
    return ShadeFragment(i, false);
}
