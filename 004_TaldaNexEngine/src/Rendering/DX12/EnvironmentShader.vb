' Reads the compute shader's HLSL text from a manifest resource embedded in the assembly
' containing EnvironmentMap, afresh on every call.
Imports System.IO
Imports TaldaNex.Engine.Rendering.Lighting

Namespace Rendering.DX12
Public Module EnvironmentShader

    ''' <summary>The panorama-to-cubemap compute shader source.</summary>
    Public Function Source() As String
        Using stream = GetType(EnvironmentMap).Assembly.GetManifestResourceStream(
                "TaldaNex.Environment.hlsl"), reader As New StreamReader(stream)
            Return reader.ReadToEnd()
        End Using
    End Function

End Module
End Namespace
