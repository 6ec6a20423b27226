// Denoiser for the ray output, 8x8 groups on the filter root of RayEffectsRenderer. Temporal
// reprojects history and moments through the guide (normal, hit distance); Atrous is one
// edge-aware wavelet pass, its spacing in the root constant.
Texture2D<float4> colorInput : register(t0);  // raw (Temporal) or the previous pass (Atrous)
Texture2D<float4> guide : register(t1);
Texture2D<float4> thirdInput : register(t2);  // previous guide (Temporal) or variance in x (Atrous)
Texture2D<float4> history : register(t3);
Texture2D<float4> moments : register(t4);     // mean luminance, mean squared luminance, history length
RWTexture2D<float4> colorOutput : register(u0);
RWTexture2D<float4> momentsOutput : register(u1);
RWTexture2D<float> varianceOutput : register(u2);

cbuffer FilterConstants : register(b0)
{
    float4x4 inverseViewProjection;
    float4x4 previousViewProjection;
    float4 camera;
    float4 previousCamera;
    float4 imageSize; // width, height, 1 when history may be used
};

cbuffer FilterStep : register(b1)
{
    uint stepWidth;
};

float Luminance(float3 c)
{
    return dot(c, float3(0.2126, 0.7152, 0.0722));
}

[numthreads(8, 8, 1)]
void Temporal(uint3 id : SV_DispatchThreadID)
{
    if (id.x >= (uint)imageSize.x || id.y >= (uint)imageSize.y) return;
    int2 pixel = id.xy;
    float4 color = colorInput[pixel], g = guide[pixel];
    float luminance = Luminance(color.rgb);
    float4 m = float4(luminance, luminance * luminance, 1.0, 0.0);
    if (imageSize.z > 0.5 && g.w > 0)
    {
        float4 far = mul(float4((pixel + 0.5) / imageSize.xy * float2(2.0, -2.0) + float2(-1.0, 1.0), 1.0, 1.0), inverseViewProjection);
        float3 world = camera.xyz + normalize(far.xyz / far.w - camera.xyz) * g.w;
        float4 clip = mul(float4(world, 1.0), previousViewProjection);
        int2 previous = (int2)floor((clip.xy / clip.w * float2(0.5, -0.5) + 0.5) * imageSize.xy);
        if (clip.w > 0 && all(previous >= 0) && all(previous < (int2)imageSize.xy))
        {
            // History is kept only where the previous guide saw the same surface.
            float4 old = thirdInput[previous];
            float expected = distance(world, previousCamera.xyz);
            if (abs(old.w - expected) < 0.1 * expected && dot(old.xyz, g.xyz) > 0.9)
            {
                float4 oldMoments = moments[previous];
                float frames = min(oldMoments.z + 1.0, 32.0), blend = 1.0 / frames;
                color = lerp(history[previous], color, blend);
                m = float4(lerp(oldMoments.xy, m.xy, blend), frames, 0.0);
            }
        }
    }
    colorOutput[pixel] = color;
    momentsOutput[pixel] = m;
    varianceOutput[pixel] = max(m.y - m.x * m.x, 0.0);
}

[numthreads(8, 8, 1)]
void Atrous(uint3 id : SV_DispatchThreadID)
{
    if (id.x >= (uint)imageSize.x || id.y >= (uint)imageSize.y) return;
    int2 pixel = id.xy;
    float4 center = colorInput[pixel], g = guide[pixel];
    float variance = thirdInput[pixel].x;
    if (g.w <= 0)
    {
        colorOutput[pixel] = center;
        varianceOutput[pixel] = variance;
        return;
    }
    float kernel[3] = { 0.375, 0.25, 0.0625 };
    float luminance = Luminance(center.rgb), deviation = 4.0 * sqrt(variance) + 0.0001;
    float4 sum = center * 0.140625;
    float total = 0.140625, varianceSum = variance * 0.140625 * 0.140625;
    for (int y = -2; y <= 2; y++)
    {
        for (int x = -2; x <= 2; x++)
        {
            int2 q = pixel + int2(x, y) * (int)stepWidth;
            if ((x == 0 && y == 0) || any(q < 0) || any(q >= (int2)imageSize.xy)) continue;
            float4 c = colorInput[q], qg = guide[q];
            float weight = kernel[abs(x)] * kernel[abs(y)] * pow(saturate(dot(g.xyz, qg.xyz)), 32.0)
                * exp(-abs(g.w - qg.w) / (0.05 * g.w + 0.001) - abs(Luminance(c.rgb) - luminance) / deviation);
            sum += c * weight;
            total += weight;
            varianceSum += thirdInput[q].x * weight * weight;
        }
    }
    colorOutput[pixel] = sum / total;
    varianceOutput[pixel] = varianceSum / (total * total);
}
