// Ray effects, traced at the reduced resolution: a primary ray per pixel, then one cosine ray shared
// by GI and AO and one mirror ray for reflections. Writes u0 (rgb light to add, a ambient occlusion)
// and u1 (normal, hit distance; 0 where the primary ray missed). Bindings follow RayEffectsRenderer.
struct RayTriangle // 176 bytes, as RayTriangle.cs
{
    float4 p0, p1, p2;
    float4 n0, n1, n2;
    float4 uv01, uv2;
    float4 tint;
    float4 factors; // metallic, roughness, shading, alpha cutoff
    uint4 maps;     // base, metallic-roughness, occlusion, normal descriptor slots
};

struct Light // 16 floats, as the renderer's light buffer
{
    float4 positionRange;
    float4 colorIntensity;
    float4 directionKind; // kind: 0 directional, 1 point, 2 spot
    float4 coneShadow;
};

RaytracingAccelerationStructure sceneStructure : register(t0);
StructuredBuffer<RayTriangle> worldTriangles : register(t1);
StructuredBuffer<RayTriangle> actorTriangles : register(t2);
StructuredBuffer<Light> lights : register(t3);
Texture2D textures[1010] : register(t10);
RWTexture2D<float4> rayOutput : register(u0);
RWTexture2D<float4> rayGuide : register(u1);
SamplerState wrapSampler : register(s0);
StructuredBuffer<uint> blueNoise : register(t0, space1); // 64 x 64, x rank low, y rank high 16 bits

cbuffer RayConstants : register(b0)
{
    float4x4 inverseViewProjection;
    float4 camera;
    float4 ambientLights; // ambient, light count
    float4 strengths;     // reflection, GI, AO (0 when off), ray distance
    float4 frameOptions;  // AO radius, frame sequence
};

struct SurfacePayload // 52 bytes, the pipeline's payload size
{
    float3 albedo;
    float distance;       // -1 on a miss
    float3 position;
    float3 normal;
    float metallic;
    float roughness;
    float shading;
};

RayTriangle HitTriangle()
{
    if (InstanceID() == 0) return worldTriangles[PrimitiveIndex()];
    return actorTriangles[PrimitiveIndex()];
}

float2 HitUv(RayTriangle t, float2 b)
{
    return t.uv01.xy * (1.0 - b.x - b.y) + t.uv01.zw * b.x + t.uv2.xy * b.y;
}

float4 BaseColor(RayTriangle t, float2 uv)
{
    return textures[NonUniformResourceIndex(t.maps.x)].SampleLevel(wrapSampler, uv, 0) * t.tint;
}

[shader("anyhit")]
void SurfaceAnyHit(inout SurfacePayload payload, in BuiltInTriangleIntersectionAttributes attributes)
{
    RayTriangle t = HitTriangle();
    if (BaseColor(t, HitUv(t, attributes.barycentrics)).a < t.factors.w) IgnoreHit();
}

[shader("closesthit")]
void SurfaceHit(inout SurfacePayload payload, in BuiltInTriangleIntersectionAttributes attributes)
{
    RayTriangle t = HitTriangle();
    float2 b = attributes.barycentrics, uv = HitUv(t, b);
    float3 n = t.n0.xyz * (1.0 - b.x - b.y) + t.n1.xyz * b.x + t.n2.xyz * b.y;
    if (dot(n, n) < 0.000001) n = cross(t.p1.xyz - t.p0.xyz, t.p2.xyz - t.p0.xyz);
    n = normalize(n);
    payload.normal = dot(n, WorldRayDirection()) > 0 ? -n : n;
    payload.metallic = t.factors.x;
    payload.roughness = t.factors.y;
    if (t.maps.y != 0)
    {
        float4 mr = textures[NonUniformResourceIndex(t.maps.y)].SampleLevel(wrapSampler, uv, 0);
        payload.metallic *= mr.b;
        payload.roughness *= mr.g;
    }
    payload.albedo = pow(abs(BaseColor(t, uv).rgb), 2.2);
    payload.distance = RayTCurrent();
    payload.position = WorldRayOrigin() + WorldRayDirection() * RayTCurrent();
    payload.shading = t.factors.z;
}

[shader("miss")]
void SurfaceMiss(inout SurfacePayload payload)
{
    payload.distance = -1.0;
}

SurfacePayload Trace(float3 origin, float3 direction, float range)
{
    RayDesc ray;
    ray.Origin = origin;
    ray.Direction = direction;
    ray.TMin = 0.001;
    ray.TMax = range;
    SurfacePayload payload = (SurfacePayload)0;
    TraceRay(sceneStructure, RAY_FLAG_NONE, 0xFF, 0, 0, 0, ray, payload);
    return payload;
}

// Ambient plus every light, unshadowed, on a Lambert surface; unlit surfaces show their colour.
float3 ShadeHit(SurfacePayload hit)
{
    if (hit.shading < 0.5) return hit.albedo;
    float3 light = ambientLights.rgb;
    for (int i = 0; i < (int)ambientLights.w; i++)
    {
        Light l = lights[i];
        float3 color = l.colorIntensity.rgb * l.colorIntensity.w, direction = -l.directionKind.xyz;
        int kind = (int)l.directionKind.w;
        if (kind != 0)
        {
            float3 offset = l.positionRange.xyz - hit.position;
            float lightDistance = length(offset), ratio = lightDistance / l.positionRange.w;
            direction = offset / max(lightDistance, 0.0001);
            float window = saturate(1.0 - ratio * ratio * ratio * ratio);
            color *= lightDistance >= l.positionRange.w ? 0.0 : window * window / max(lightDistance * lightDistance, 0.25);
            if (kind == 2)
            {
                float cone = saturate((dot(-direction, l.directionKind.xyz) - l.coneShadow.y) / max(l.coneShadow.x - l.coneShadow.y, 0.0001));
                color *= cone * cone * (3.0 - 2.0 * cone);
            }
        }
        light += color * saturate(dot(hit.normal, direction)) / 3.1415927;
    }
    return hit.albedo * light;
}

[shader("raygeneration")]
void RayGeneration()
{
    uint2 pixel = DispatchRaysIndex().xy;
    float2 ndc = (pixel + 0.5) / DispatchRaysDimensions().xy * float2(2.0, -2.0) + float2(-1.0, 1.0);
    float4 far = mul(float4(ndc, 1.0, 1.0), inverseViewProjection);
    float3 direction = normalize(far.xyz / far.w - camera.xyz);
    SurfacePayload surface = Trace(camera.xyz, direction, 1000.0);
    if (surface.distance < 0)
    {
        rayOutput[pixel] = float4(0.0, 0.0, 0.0, 1.0);
        rayGuide[pixel] = 0;
        return;
    }
    float3 n = surface.normal, origin = surface.position + n * 0.01, light = 0;
    float occlusion = 1.0;
    // Blue noise moved along an R2 sequence each frame.
    uint noiseTexel = blueNoise[(pixel.y & 63) * 64 + (pixel.x & 63)];
    float2 xi = frac(float2(noiseTexel & 0xFFFF, noiseTexel >> 16) / 65536.0 + frameOptions.y * float2(0.7548777, 0.5698403));
    if (strengths.y > 0 || strengths.z > 0)
    {
        float3 tangent = normalize(cross(abs(n.y) < 0.99 ? float3(0.0, 1.0, 0.0) : float3(1.0, 0.0, 0.0), n)), bitangent = cross(n, tangent);
        float radius = sqrt(xi.x), angle = 6.2831853 * xi.y;
        float3 bounceDirection = tangent * (radius * cos(angle)) + bitangent * (radius * sin(angle)) + n * sqrt(1.0 - xi.x);
        SurfacePayload bounce = Trace(origin, bounceDirection, strengths.y > 0 ? max(strengths.w, frameOptions.x) : frameOptions.x);
        if (bounce.distance >= 0 && bounce.distance < frameOptions.x) occlusion = 1.0 - strengths.z;
        // Cosine sampling cancels the Lambert term: one bounce adds albedo times incoming light.
        if (bounce.distance >= 0 && bounce.distance <= strengths.w)
            light += surface.albedo * (1.0 - surface.metallic) * ShadeHit(bounce) * strengths.y;
    }
    if (strengths.x > 0 && surface.shading > 1.5)
    {
        float3 mirrorDirection = reflect(direction, n);
        SurfacePayload mirror = Trace(origin, mirrorDirection, strengths.w);
        float3 f0 = lerp(0.04, surface.albedo, surface.metallic);
        float3 weight = f0 + (max(1.0 - surface.roughness, f0) - f0) * pow(1.0 - saturate(dot(n, -direction)), 5.0);
        float3 reflected = mirror.distance >= 0 ? ShadeHit(mirror) : (environmentParameters.w > 0.5 ? EnvironmentSample(mirrorDirection, surface.roughness) : ambientLights.rgb);
        light += reflected * weight * strengths.x;
    }
    rayOutput[pixel] = float4(light, occlusion);
    rayGuide[pixel] = float4(n, surface.distance);
}
