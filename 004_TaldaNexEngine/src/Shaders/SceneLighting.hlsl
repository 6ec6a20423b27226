// Forward scene lighting: clustered lights with atlas shadows, baked probes, reflection probes,
// screen-space reflections from last frame's history and the environment. Follows Environment.hlsl.
cbuffer CameraData : register(b0)
{
    float4x4 viewProj;
    float3 camPos;
    float cameraPad;
};

// Layout of b2 as LightingGpuState.Prepare writes it.
cbuffer LightingConstants : register(b2)
{
    float4 ambient;                 // rgb, 1 when scene lighting is on
    float4 lightInfo;               // light count, indirect strength, shadow filter, shadow resolution
    float4x4 lightingView;
    float4 screen;                  // width, height, near, far
    float4 probeOrigin;             // origin, spacing
    float4 probeCounts;             // counts, 1 when probes are used
    float4 shadowInfo;              // bias, normal bias, distance, 1 for HDR output
    float4x4 shadowMatrices[16];
    float4 shadowTiles[16];         // atlas corner, size, light source radius
    float4 shadowSplits;
    float4 reflectionInfo;          // probe count, intensity, 1, level count
    float4x4 historyViewProjection;
    float4 reflectionTrace;         // 1 when active, steps, thickness, distance
    float4 historyInfo;             // mip count, width, height
};

// 16 floats per light, as LightingGpuState packs them.
struct Light
{
    float4 positionRange;
    float4 colorIntensity;
    float4 directionKind;           // kind: 0 directional, 1 point, 2 spot
    float4 coneShadow;              // inner cos, outer cos, first shadow view, shadow view count
};

StructuredBuffer<Light> lights : register(t4);
StructuredBuffer<int2> clusterHeaders : register(t5);  // start, count (-1: every light)
StructuredBuffer<int> clusterIndices : register(t6);
Texture2D<float> shadowAtlas : register(t7);
StructuredBuffer<float4> probeCoefficients : register(t8); // red, green, blue (constant, x, y, z), visibility
StructuredBuffer<float4> reflectionHeaders : register(t10); // center + 1/spacing^2, box min, box max, first pixel/size/levels
StructuredBuffer<float4> reflectionPixels : register(t11);
Texture2D historyColor : register(t12);
Texture2D<float> historyDepth : register(t13);
SamplerState clampSampler : register(s1);

struct Surface
{
    float3 position;
    float3 normal;
    float3 albedo;
    float metallic;
    float roughness;
    float occlusion;
    bool pbr;
};

// Mirrors SceneLighting.Radiance: direction points toward the light.
float3 LightRadiance(Light light, float3 position, out float3 direction)
{
    float3 color = light.colorIntensity.rgb * light.colorIntensity.w;
    int kind = (int)light.directionKind.w;
    if (kind == 0)
    {
        direction = -light.directionKind.xyz;
        return color;
    }
    float3 offset = light.positionRange.xyz - position;
    float lightDistance = length(offset);
    direction = offset / max(lightDistance, 0.0001);
    if (lightDistance >= light.positionRange.w) return 0;
    float ratio = lightDistance / light.positionRange.w;
    float window = saturate(1.0 - ratio * ratio * ratio * ratio);
    float attenuation = window * window / max(lightDistance * lightDistance, 0.25);
    if (kind == 2)
    {
        float cone = saturate((dot(-direction, light.directionKind.xyz) - light.coneShadow.y) / max(light.coneShadow.x - light.coneShadow.y, 0.0001));
        attenuation *= cone * cone * (3.0 - 2.0 * cone);
    }
    return color * attenuation;
}

// Picks the light's view (cascade by view depth, cube face by major axis) and filters its atlas tile.
float ShadowFactor(Light light, float3 position, float3 normal, float viewDepth)
{
    // The atlas is drawn for HDR frames only.
    if (light.coneShadow.w < 0.5 || shadowInfo.w < 0.5) return 1.0;
    int view = (int)light.coneShadow.z, kind = (int)light.directionKind.w;
    if (kind == 0)
    {
        if (viewDepth >= shadowSplits.z) return 1.0;
        view += viewDepth < shadowSplits.x ? 0 : (viewDepth < shadowSplits.y ? 1 : 2);
    }
    else if (kind == 1)
    {
        float3 d = position - light.positionRange.xyz, a = abs(d);
        view += a.x >= a.y && a.x >= a.z ? (d.x >= 0 ? 0 : 1) : (a.y >= a.z ? (d.y >= 0 ? 2 : 3) : (d.z >= 0 ? 4 : 5));
    }
    float4 clip = mul(float4(position + normal * shadowInfo.y, 1.0), shadowMatrices[view]);
    float3 ndc = clip.xyz / clip.w;
    if (clip.w <= 0 || abs(ndc.x) > 1 || abs(ndc.y) > 1 || ndc.z > 1) return 1.0;
    float4 tile = shadowTiles[view];
    float size = lightInfo.w * 4.0;
    float2 texel = (tile.xy + (ndc.xy * float2(0.5, -0.5) + 0.5) * tile.z) * size;
    float2 low = tile.xy * size, high = (tile.xy + tile.z) * size - 1.0;
    // Hard: one tap; PCF: 3x3; PCSS: a kernel widened by the light's source radius.
    int radius = lightInfo.z < 0.5 ? 0 : (lightInfo.z < 1.5 ? 1 : clamp(1 + (int)(tile.w * 4.0), 1, 3));
    float litTaps = 0, taps = 0;
    [loop] for (int y = -radius; y <= radius; y++)
    {
        [loop] for (int x = -radius; x <= radius; x++)
        {
            litTaps += ndc.z - shadowInfo.x <= shadowAtlas.Load(int3(clamp(texel + float2(x, y), low, high), 0)) ? 1.0 : 0.0;
            taps += 1.0;
        }
    }
    return litTaps / taps;
}

// Trilinear visibility-weighted probe irradiance (as ProbeGrid.Sample).
float3 ProbeIrradiance(float3 position, float3 normal)
{
    int3 counts = (int3)probeCounts.xyz;
    float3 scaled = clamp((position - probeOrigin.xyz) / probeOrigin.w, 0, probeCounts.xyz - 1.0);
    int3 base = (int3)floor(scaled);
    float3 f = scaled - base, result = 0;
    float weightSum = 0;
    float4 lobe = float4(1.0, normal);
    for (int corner = 0; corner < 8; corner++)
    {
        int3 c = min(base + int3(corner & 1, (corner >> 1) & 1, (corner >> 2) & 1), counts - 1);
        int probe = ((c.z * counts.y + c.y) * counts.x + c.x) * 4;
        float weight = ((corner & 1) != 0 ? f.x : 1.0 - f.x) * ((corner & 2) != 0 ? f.y : 1.0 - f.y) * ((corner & 4) != 0 ? f.z : 1.0 - f.z) * probeCoefficients[probe + 3].x;
        result += max(float3(dot(probeCoefficients[probe], lobe), dot(probeCoefficients[probe + 1], lobe), dot(probeCoefficients[probe + 2], lobe)), 0) * weight;
        weightSum += weight;
    }
    return weightSum > 0.00001 ? result / weightSum : 0;
}

// Bilinear octahedral lookup with clamped edges (as ReflectionProbeSet.SampleLevel).
float3 ProbeLevel(uint start, int size, float3 d)
{
    float3 o = d / (abs(d.x) + abs(d.y) + abs(d.z));
    float2 e = o.xz;
    if (o.y < 0) e = (1.0 - abs(e.yx)) * (step(0, e) * 2.0 - 1.0);
    float2 c = (e * 0.5 + 0.5) * size - 0.5;
    int2 i = (int2)floor(c);
    float2 f = c - i;
    int2 a = clamp(i, 0, size - 1), b = clamp(i + 1, 0, size - 1);
    return lerp(lerp(reflectionPixels[start + a.y * size + a.x].rgb, reflectionPixels[start + a.y * size + b.x].rgb, f.x),
                lerp(reflectionPixels[start + b.y * size + a.x].rgb, reflectionPixels[start + b.y * size + b.x].rgb, f.x), f.y);
}

// The nearest probe whose box holds the point, box-projected; the environment (or ambient) elsewhere.
float3 ProbeReflection(float3 position, float3 direction, float roughness)
{
    int best = -1;
    float bestDistance = 0;
    for (int p = 0; p < (int)reflectionInfo.x; p++)
    {
        float4 center = reflectionHeaders[p * 4];
        float probeDistance = dot(position - center.xyz, position - center.xyz) * center.w;
        if (all(position >= reflectionHeaders[p * 4 + 1].xyz) && all(position <= reflectionHeaders[p * 4 + 2].xyz) && (best < 0 || probeDistance < bestDistance))
        {
            best = p;
            bestDistance = probeDistance;
        }
    }
    if (best < 0) return environmentParameters.w > 0.5 ? EnvironmentSample(direction, roughness) : ambient.rgb;
    float3 boxMin = reflectionHeaders[best * 4 + 1].xyz, boxMax = reflectionHeaders[best * 4 + 2].xyz;
    float3 exits = (lerp(boxMin, boxMax, step(0, direction)) - position) / direction;
    float3 lookup = position + direction * min(exits.x, min(exits.y, exits.z)) - reflectionHeaders[best * 4].xyz;
    float4 layout = reflectionHeaders[best * 4 + 3];
    int size = (int)layout.y, levels = (int)layout.z;
    float level = saturate(roughness) * (levels - 1);
    int low = min((int)level, levels - 2);
    uint start = (uint)layout.x;
    for (int l = 0; l < low; l++) start += (uint)((size >> l) * (size >> l));
    float3 a = ProbeLevel(start, size >> low, lookup);
    float3 b = ProbeLevel(start + (uint)((size >> low) * (size >> low)), size >> (low + 1), lookup);
    return lerp(a, b, level - low) * reflectionInfo.y;
}

// Marches last frame's depth (linear, from PSHistory) through its view-projection.
float4 ScreenSpaceReflection(float3 position, float3 direction, float roughness)
{
    int steps = (int)reflectionTrace.y;
    float stride = reflectionTrace.w / steps;
    [loop] for (int i = 1; i <= steps; i++)
    {
        float4 clip = mul(float4(position + direction * (stride * i), 1.0), historyViewProjection);
        if (clip.w <= 0) break;
        float2 uv = clip.xy / clip.w * float2(0.5, -0.5) + 0.5;
        if (any(uv < 0) || any(uv > 1)) break;
        float depth = historyDepth.SampleLevel(clampSampler, uv, 0);
        if (clip.w > depth && clip.w - depth < reflectionTrace.z)
            return float4(historyColor.SampleLevel(clampSampler, uv, roughness * (historyInfo.x - 1.0)).rgb, 1.0);
    }
    return 0;
}

// Linear radiance leaving the surface toward the camera. pixel is SV_Position.xy.
float3 ShadeSurface(Surface s, float2 pixel)
{
    float3 view = normalize(camPos - s.position);
    float viewDepth = -mul(float4(s.position, 1.0), lightingView).z;
    float nv = saturate(dot(s.normal, view));
    float3 f0 = lerp(0.04, s.albedo, s.metallic);
    float3 diffuse = s.albedo * (1.0 - s.metallic);
    float a = max(s.roughness * s.roughness, 0.002), a2 = a * a, k = (s.roughness + 1.0) * (s.roughness + 1.0) / 8.0;
    int column = clamp((int)(pixel.x / screen.x * 16.0), 0, 15);
    int row = clamp((int)(pixel.y / screen.y * 9.0), 0, 8);
    int slice = clamp((int)floor(log(max(viewDepth, screen.z) / screen.z) / log(screen.w / screen.z) * 16.0), 0, 15);
    int2 header = clusterHeaders[(slice * 9 + row) * 16 + column];
    int count = header.y < 0 ? (int)lightInfo.x : header.y;
    float3 color = 0;
    for (int i = 0; i < count; i++)
    {
        Light light = lights[header.y < 0 ? i : clusterIndices[header.x + i]];
        float3 direction;
        float3 radiance = LightRadiance(light, s.position, direction);
        float nl = saturate(dot(s.normal, direction));
        if (nl <= 0 || dot(radiance, radiance) < 0.0000001) continue;
        radiance *= nl * ShadowFactor(light, s.position, s.normal, viewDepth);
        float3 brdf = diffuse / 3.1415927;
        if (s.pbr)
        {
            float3 h = normalize(direction + view);
            float nh = saturate(dot(s.normal, h)), d = nh * nh * (a2 - 1.0) + 1.0;
            float3 fresnel = f0 + (1.0 - f0) * pow(1.0 - saturate(dot(view, h)), 5.0);
            float g = nv / (nv * (1.0 - k) + k) * nl / (nl * (1.0 - k) + k);
            brdf = (1.0 - fresnel) * brdf + fresnel * a2 / (3.1415927 * d * d) * g / max(4.0 * nv * nl, 0.0001);
        }
        color += brdf * radiance;
    }
    float3 indirect = ambient.rgb + EnvironmentIrradiance(s.normal);
    if (probeCounts.w > 0.5) indirect += ProbeIrradiance(s.position, s.normal) * lightInfo.y;
    color += indirect * diffuse * s.occlusion;
    // Ray-traced reflections, when on, are added in the composite instead.
    if (s.pbr && environmentSky.y < 0.5)
    {
        float3 direction = reflect(-view, s.normal);
        float4 traced = reflectionTrace.x > 0.5 ? ScreenSpaceReflection(s.position, direction, s.roughness) : 0;
        float3 reflected = traced.a > 0 ? traced.rgb : (reflectionInfo.z > 0.5 ? ProbeReflection(s.position, direction, s.roughness) : (environmentParameters.w > 0.5 ? EnvironmentSample(direction, s.roughness) : ambient.rgb));
        color += reflected * (f0 + (max(1.0 - s.roughness, f0) - f0) * pow(1.0 - nv, 5.0)) * s.occlusion;
    }
    return color;
}
