/*
 * Loads HLSL source embedded in the assembly as a manifest resource and compiles it with DXC into
 * bytecode for a target profile and optional entry point. Compile gets its text through Source,
 * which for RayEffects.hlsl calls itself first to prepend Environment.hlsl, so both files compile
 * as one unit. A failed compile throws with the compiler's error text.
 */
using System.IO;
using System.Reflection;
using Vortice.Dxc;

namespace TaldaNex.RayTracing;

public static class RayShaderCompiler
{
    public static string Source(string name)
    {
        using var stream = typeof(RayShaderCompiler).Assembly.GetManifestResourceStream("TaldaNex.RayTracing.Shaders." + name) ?? throw new InvalidOperationException("Missing ray tracing shader: " + name);
        using var reader = new StreamReader(stream);
        return (name == "RayEffects.hlsl" ? Source("Environment.hlsl") + "\n" : "") + reader.ReadToEnd();
    }

    public static byte[] Compile(string name, string profile, string? entry = null)
    {
        // -O3 asks for full optimization and -Zpr for row-major matrix packing.
        var arguments = new List<string> { "-T", profile, "-O3", "-Zpr" };
        if (entry is not null) { arguments.Add("-E"); arguments.Add(entry); }
        using var compiler = Dxc.CreateDxcCompiler<IDxcCompiler3>();
        using var result = compiler.Compile(Source(name), arguments.ToArray(), (IDxcIncludeHandler)null!);
        if (result.GetStatus().Failure) throw new InvalidOperationException("DXR shader compilation failed: " + result.GetErrors());
        return result.GetObjectBytecodeArray();
    }
}
