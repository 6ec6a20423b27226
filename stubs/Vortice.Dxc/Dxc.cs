// Stand-in for the Vortice.Dxc package (not served here), written for this project. It offers only
// what the ray tracing library calls and compiles for real: the source and arguments are handed to
// the dxc compiler shipped by the served MonoGame.Tool.Dxc package, and its bytecode or error text
// comes back. Include handlers are not supported (the library passes none).
using SharpGen.Runtime;

namespace Vortice.Dxc;

public static class Dxc
{
    public static T CreateDxcCompiler<T>() where T : IDxcCompiler3, new() => new();
}

public interface IDxcIncludeHandler;

public class IDxcCompiler3 : IDisposable
{
    public IDxcResult Compile(string source, string[] arguments, IDxcIncludeHandler? includeHandler)
    {
        if (includeHandler is not null) throw new NotSupportedException("Include handlers are not supported.");
        var folder = Directory.CreateTempSubdirectory("dxc");
        try
        {
            File.WriteAllText(Path.Combine(folder.FullName, "hlsl.hlsl"), source);
            var command = string.Join(" ", arguments.Concat(["-Fo", "hlsl.dxil", "hlsl.hlsl"]).Select(argument => "\"" + argument + "\""));
            int exitCode = MonoGame.Tool.Dxc.Run(command, out _, out var errors, null, folder.FullName);
            var output = Path.Combine(folder.FullName, "hlsl.dxil");
            return exitCode == 0 && File.Exists(output)
                ? new IDxcResult(Result.Ok, errors, File.ReadAllBytes(output))
                : new IDxcResult(Result.Fail, errors, []);
        }
        finally { folder.Delete(true); }
    }

    public void Dispose() { }
}

public class IDxcResult(Result status, string errors, byte[] bytecode) : IDisposable
{
    public Result GetStatus() => status;
    public string GetErrors() => errors;
    public byte[] GetObjectBytecodeArray() => bytecode;
    public void Dispose() { }
}
