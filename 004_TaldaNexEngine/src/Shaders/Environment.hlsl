// HDR environment: the panorama with its blurred levels (t9), its SH diffuse term and the sky.
// Layout of b3 as PrepareEnvironment writes it; everything stays zero without a map.
cbuffer EnvironmentConstants : register(b3)
{
    float4x4 environmentInverseViewProjection;
    float4 environmentCamera;
    float4 environmentParameters; // intensity, cos yaw, sin yaw, 1 when a map is bound
    float4 environmentSky;        // sky intensity, 1 when ray-traced reflections replace raster ones
    float4 environmentDiffuse[9];
    float4 environmentLevels[6];  // offset into the pixels, width, height, roughness
};
StructuredBuffer<float4> environmentPixels : register(t9);

// The panorama turns by +yaw: the lookup turns the direction by -yaw about Y.
float3 EnvironmentRotate(float3 d)
{
    return float3(d.x * environmentParameters.y - d.z * environmentParameters.z, d.y,
                  d.x * environmentParameters.z + d.z * environmentParameters.y);
}

float3 EnvironmentTexel(float4 level, int x, int y)
{
    int width = (int)level.y;
    return environmentPixels[(uint)level.x + clamp(y, 0, (int)level.z - 1) * width + ((x % width) + width) % width].rgb;
}

// Bilinear equirectangular lookup: columns wrap, rows clamp at the poles (as EnvironmentMap.Sample).
float3 EnvironmentLevel(float4 level, float3 d)
{
    float fx = (atan2(d.x, d.z) / 6.2831853 + 0.5) * level.y - 0.5;
    float fy = acos(clamp(d.y, -1.0, 1.0)) / 3.1415927 * level.z - 0.5;
    int x = (int)floor(fx), y = (int)floor(fy);
    float tx = fx - x, ty = fy - y;
    return lerp(lerp(EnvironmentTexel(level, x, y), EnvironmentTexel(level, x + 1, y), tx),
                lerp(EnvironmentTexel(level, x, y + 1), EnvironmentTexel(level, x + 1, y + 1), tx), ty);
}

// Radiance along d, blended between the two levels whose roughness brackets the given one.
float3 EnvironmentSample(float3 d, float roughness)
{
    if (environmentParameters.w < 0.5) return 0;
    d = EnvironmentRotate(d);
    float level = saturate(roughness) * 5.0;
    int low = min((int)level, 4);
    return lerp(EnvironmentLevel(environmentLevels[low], d), EnvironmentLevel(environmentLevels[low + 1], d), level - low) * environmentParameters.x;
}

// Nine-term SH irradiance with the Lambert lobe folded in (as EnvironmentMap.Diffuse).
float3 EnvironmentIrradiance(float3 n)
{
    if (environmentParameters.w < 0.5) return 0;
    n = EnvironmentRotate(n);
    float3 r = environmentDiffuse[0].xyz * 0.2820948
        + (environmentDiffuse[1].xyz * n.x + environmentDiffuse[2].xyz * n.y + environmentDiffuse[3].xyz * n.z) * 0.4886025
        + (environmentDiffuse[4].xyz * n.x * n.y + environmentDiffuse[5].xyz * n.y * n.z + environmentDiffuse[7].xyz * n.x * n.z) * 1.092548
        + environmentDiffuse[6].xyz * 0.3153916 * (3.0 * n.y * n.y - 1.0)
        + environmentDiffuse[8].xyz * 0.5462742 * (n.x * n.x - n.z * n.z);
    return max(r, 0) * environmentParameters.x;
}

struct SkyVertex
{
    float4 position : SV_Position;
    float2 ndc : TEXCOORD0;
};

// One triangle covering the screen, drawn without an input layout.
SkyVertex VSSky(uint id : SV_VertexID)
{
    SkyVertex o;
    o.ndc = float2((id << 1) & 2, id & 2) * 2.0 - 1.0;
    o.position = float4(o.ndc, 1.0, 1.0);
    return o;
}

float4 PSSky(SkyVertex i) : SV_Target
{
    float4 far = mul(float4(i.ndc, 1.0, 1.0), environmentInverseViewProjection);
    float3 d = normalize(far.xyz / far.w - environmentCamera.xyz);
    return float4(EnvironmentLevel(environmentLevels[0], EnvironmentRotate(d)) * environmentSky.x, 1.0);
}
