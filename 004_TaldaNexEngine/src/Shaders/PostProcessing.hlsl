// HDR post processing: bloom extract and blur, reflection history, fog, ray effects and tone mapping.
// Layout of b0 as HdrPostProcessor.Resolve writes it.
cbuffer PostConstants : register(b0)
{
    float4 exposureBloom;  // exposure (EV), bloom, bloom threshold, vignette
    float4 toneOptions;    // saturation, contrast, tone mapper (0 Reinhard, 1 ACES)
    float4 grade;          // red, green, blue
    float4 bloomTexel;     // texel size of the quarter-size images
    float4 rayOptions;     // 1 when ray output is bound, its width, its height
    float4x4 inverseViewProjection;
    float4 camera;
    float4 fogColor;
    float4 fogOptions;     // density, start distance, maximum opacity, 1 when enabled
    float4 fogHeight;      // base height, height falloff, 1 when the sky is fogged, sky distance
    float4 targetSize;     // width, height
    float4 depthPlane;     // dot with (world, 1) gives the linear view depth
};

Texture2D source : register(t0);
Texture2D bloomImage : register(t1);
Texture2D<float> sceneDepth : register(t3);
Texture2D rayOutput : register(t4); // rgb added light, a ambient occlusion
Texture2D rayGuide : register(t5);  // normal, distance from the camera (0 where rays missed)
SamplerState linearClamp : register(s0);

struct PostVertex
{
    float4 position : SV_Position;
    float2 uv : TEXCOORD0;
};

// One triangle covering the viewport, drawn without an input layout.
PostVertex VSPost(uint id : SV_VertexID)
{
    PostVertex o;
    o.uv = float2((id << 1) & 2, id & 2);
    o.position = float4(o.uv * float2(2.0, -2.0) + float2(-1.0, 1.0), 0.0, 1.0);
    return o;
}

float3 WorldPosition(float2 uv, float depth)
{
    float4 world = mul(float4(uv * float2(2.0, -2.0) + float2(-1.0, 1.0), depth, 1.0), inverseViewProjection);
    return world.xyz / world.w;
}

float4 PSExtract(PostVertex i) : SV_Target
{
    float3 color = source.Sample(linearClamp, i.uv).rgb * exp2(exposureBloom.x);
    return float4(max(color - exposureBloom.z, 0.0), 1.0);
}

float4 Blur(float2 uv, float2 direction)
{
    float weights[5] = { 0.227027, 0.1945946, 0.1216216, 0.054054, 0.016216 };
    float3 color = source.Sample(linearClamp, uv).rgb * weights[0];
    for (int i = 1; i < 5; i++)
        color += (source.Sample(linearClamp, uv + direction * i).rgb + source.Sample(linearClamp, uv - direction * i).rgb) * weights[i];
    return float4(color, 1.0);
}

float4 PSBlurH(PostVertex i) : SV_Target
{
    return Blur(i.uv, float2(bloomTexel.x, 0.0));
}

float4 PSBlurV(PostVertex i) : SV_Target
{
    return Blur(i.uv, float2(0.0, bloomTexel.y));
}

struct HistoryOutput
{
    float4 color : SV_Target0;
    float depth : SV_Target1;
};

// Keeps the resolved scene and its linear view depth for next frame's screen-space reflections.
HistoryOutput PSHistory(PostVertex i)
{
    HistoryOutput o;
    int3 pixel = int3(i.position.xy, 0);
    float depth = sceneDepth.Load(pixel);
    o.color = source.Load(pixel);
    o.depth = depth >= 1.0 ? fogHeight.w : dot(float4(WorldPosition(i.uv, depth), 1.0), depthPlane);
    return o;
}

float4 PSDownsample(PostVertex i) : SV_Target
{
    return source.Sample(linearClamp, i.uv);
}

// Joins the lower-resolution ray output to the scene: the four nearest ray texels, weighted by
// how well their guide distance matches this pixel's.
float4 RayEffects(float2 uv, float viewDistance)
{
    float2 texel = uv * rayOptions.yz - 0.5;
    int2 base = (int2)floor(texel);
    float2 f = texel - base;
    float4 sum = 0;
    float total = 0;
    for (int corner = 0; corner < 4; corner++)
    {
        int2 offset = int2(corner & 1, corner >> 1);
        int3 at = int3(clamp(base + offset, 0, (int2)rayOptions.yz - 1), 0);
        float weight = (offset.x != 0 ? f.x : 1.0 - f.x) * (offset.y != 0 ? f.y : 1.0 - f.y) + 0.001;
        weight /= 0.05 + abs(rayGuide.Load(at).w - viewDistance) / max(viewDistance, 0.001);
        sum += rayOutput.Load(at) * weight;
        total += weight;
    }
    return sum / total;
}

float3 ToneMap(float3 c)
{
    if (toneOptions.z < 0.5) return c / (1.0 + c);
    return saturate(c * (2.51 * c + 0.03) / (c * (2.43 * c + 0.59) + 0.14));
}

float4 PSComposite(PostVertex i) : SV_Target
{
    float3 color = source.Sample(linearClamp, i.uv).rgb;
    float depth = sceneDepth.Load(int3(i.position.xy, 0));
    bool sky = depth >= 1.0;
    float3 world = WorldPosition(i.uv, depth);
    float viewDistance = sky ? fogHeight.w : length(world - camera.xyz);
    if (rayOptions.x > 0.5 && !sky)
    {
        float4 ray = RayEffects(i.uv, viewDistance);
        color = color * ray.a + ray.rgb;
    }
    if (fogOptions.w > 0.5 && (!sky || fogHeight.z > 0.5))
    {
        // Exponential fog thinning with height above the base, taken at the ray's mean height.
        float height = sky ? camera.y : (camera.y + world.y) * 0.5;
        float density = fogOptions.x * exp(-fogHeight.y * max(height - fogHeight.x, 0.0));
        float amount = min(1.0 - exp(-density * max(viewDistance - fogOptions.y, 0.0)), fogOptions.z);
        color = lerp(color, fogColor.rgb, amount);
    }
    color *= exp2(exposureBloom.x);
    if (exposureBloom.y > 0.0) color += bloomImage.Sample(linearClamp, i.uv).rgb * exposureBloom.y;
    color = ToneMap(max(color, 0.0)) * grade.rgb;
    color = lerp(dot(color, float3(0.2126, 0.7152, 0.0722)), color, toneOptions.x);
    color = (color - 0.5) * toneOptions.y + 0.5;
    float2 edge = i.uv - 0.5;
    color *= 1.0 - exposureBloom.w * dot(edge, edge) * 2.0;
    return float4(pow(saturate(color), 1.0 / 2.2), 1.0);
}
