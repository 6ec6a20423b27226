// Stand-in for the Vortice.D3DCompiler package, written for this project: the served package needs
// Windows' native d3dcompiler_47, which is not here. Compiler.Compile hands the source on to the dxc
// compiler (through the Vortice.Dxc stand-in) and returns its real DXIL bytecode, or throws with
// dxc's error text. dxc knows only shader model 6, so a 4.x/5.x profile is compiled as its 6.0
// counterpart; the two flags the engine passes are handed on, defines and include handlers are not
// supported (the engine passes none).
using SharpGen.Runtime;
using Vortice.Direct3D;
using Vortice.Dxc;

namespace Vortice.D3DCompiler;

[Flags]
public enum ShaderFlags { None = 0, PackMatrixRowMajor = 1 << 3, OptimizationLevel3 = 1 << 15 }

[Flags]
public enum EffectFlags { None = 0 }

public static class Compiler
{
    public static ReadOnlyMemory<byte> Compile(string shaderSource, ShaderMacro[]? defines, Include? include, string entryPoint, string sourceName,
        string profile, ShaderFlags shaderFlags = ShaderFlags.None, EffectFlags effectFlags = EffectFlags.None)
    {
        if (defines is { Length: > 0 } || include is not null) throw new NotSupportedException("Defines and include handlers are not supported.");
        var arguments = new List<string> { "-T", System.Text.RegularExpressions.Regex.Replace(profile, "_[45]_[01]$", "_6_0"), "-E", entryPoint };
        if (shaderFlags.HasFlag(ShaderFlags.OptimizationLevel3)) arguments.Add("-O3");
        if (shaderFlags.HasFlag(ShaderFlags.PackMatrixRowMajor)) arguments.Add("-Zpr");
        using var compiler = Dxc.Dxc.CreateDxcCompiler<IDxcCompiler3>();
        using var result = compiler.Compile(shaderSource, arguments.ToArray(), null);
        if (result.GetStatus().Failure) throw new SharpGenException(result.GetStatus(), result.GetErrors(), null);
        return result.GetObjectBytecodeArray();
    }
}
