' Compiles HLSL source text into shader bytecode through the D3DCompiler library, after remapping
' 6.0 targets. Every failure, including empty output, is written to render diagnostics under "DXC"
' and then rethrown to the caller.
Imports Vortice.Direct3D
Imports Vortice.DXGI
Imports Vortice.Direct3D12
Imports Vortice.Direct3D12.Debug
Imports Vortice.D3DCompiler

Namespace Rendering.DX12
Public Module DxcShaderCompiler

    ' FXC (D3DCompiler) compiles everything at 5.x targets, so 6.0 targets
    ' are mapped down to their 5.0 counterparts.
    Private Function MapTarget(target As String) As String
        If String.IsNullOrEmpty(target) Then Return target
        ' For example "cs_6_0" becomes "cs_5_0", while a target such as "ps_5_1" passes through
        ' unchanged.
        If target.EndsWith("_6_0", StringComparison.OrdinalIgnoreCase) Then Return target.Replace("_6_0", "_5_0")
        Return target
    End Function

    Public Function Compile(source As String, entryPoint As String, target As String) As Byte()
        Dim realTarget As String = MapTarget(target)
        Try
            ' No defines or include handler are passed, so the source must be self-contained.
            ' "inline" is the name that compiler messages report, and matrices are packed
            ' row-major.
            Dim blob = Compiler.Compile(source, Nothing, Nothing, entryPoint, "inline", realTarget, ShaderFlags.OptimizationLevel3 Or ShaderFlags.PackMatrixRowMajor, Nothing)
            Dim bytes As Byte() = blob.ToArray()
            If bytes Is Nothing OrElse bytes.Length = 0 Then
                Dim emptyMsg As String = $"DxcShaderCompiler.Compile: empty bytecode for entry={entryPoint} target={realTarget}"
                RenderDiagnostics.Write("DXC", emptyMsg)
                Throw New InvalidOperationException(emptyMsg)
            End If
            Return bytes
        Catch ex As Exception
            Dim failMsg As String = $"DxcShaderCompiler.Compile: FAILED for entry={entryPoint} target={realTarget}: {ex.Message}"
            RenderDiagnostics.Write("DXC", failMsg)
            Throw
        End Try
    End Function

End Module
End Namespace
