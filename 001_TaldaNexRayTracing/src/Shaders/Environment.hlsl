// The renderer's HDR environment as the ray pipeline binds it (b3, t9); RayShaderCompiler puts this
// ahead of RayEffects.hlsl. Everything stays zero without a map.
cbuffer EnvironmentConstants : register(b3)
{
    float4x4 environmentInverseViewProjection;
    float4 environmentCamera;
    float4 environmentParameters; // intensity, cos yaw, sin yaw, 1 when a map is bound
    float4 environmentSky;        // sky intensity, 1 when ray-traced reflections are on
    float4 environmentDiffuse[9];
    float4 environmentLevels[6];  // offset into the pixels, width, height, roughness
};
StructuredBuffer<float4> environmentPixels : register(t9);

float3 EnvironmentTexel(float4 level, int x, int y)
{
    int width = (int)level.y;
    return environmentPixels[(uint)level.x + clamp(y, 0, (int)level.z - 1) * width + ((x % width) + width) % width].rgb;
}

float3 EnvironmentLevel(float4 level, float3 d)
{
    float fx = (atan2(d.x, d.z) / 6.2831853 + 0.5) * level.y - 0.5;
    float fy = acos(clamp(d.y, -1.0, 1.0)) / 3.1415927 * level.z - 0.5;
    int x = (int)floor(fx), y = (int)floor(fy);
    float tx = fx - x, ty = fy - y;
    return lerp(lerp(EnvironmentTexel(level, x, y), EnvironmentTexel(level, x + 1, y), tx),
                lerp(EnvironmentTexel(level, x, y + 1), EnvironmentTexel(level, x + 1, y + 1), tx), ty);
}

// Radiance along d (the panorama turned by +yaw), between the levels that bracket the roughness.
float3 EnvironmentSample(float3 d, float roughness)
{
    d = float3(d.x * environmentParameters.y - d.z * environmentParameters.z, d.y,
               d.x * environmentParameters.z + d.z * environmentParameters.y);
    float level = saturate(roughness) * 5.0;
    int low = min((int)level, 4);
    return lerp(EnvironmentLevel(environmentLevels[low], d), EnvironmentLevel(environmentLevels[low + 1], d), level - low) * environmentParameters.x;
}
