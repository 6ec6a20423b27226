/*
 * Groups the on/off switches, resolution divisor, distance and per-effect strengths for the
 * ray-traced effects.
 */
namespace TaldaNex.RayTracing;
public sealed record RayEffectsSettings(bool Reflections, bool GlobalIllumination, bool AmbientOcclusion, bool Denoise, int ResolutionDivisor, float Distance, float ReflectionStrength, float GiStrength, float AoStrength, float AoRadius);
