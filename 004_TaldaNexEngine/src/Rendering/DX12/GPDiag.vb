' Forwards diagnostic messages to RenderDiagnostics under the "GP" category.
Namespace Rendering.DX12
Module GPDiag
    Friend Sub Log(msg As String)
        RenderDiagnostics.Write("GP", msg)
    End Sub
End Module
End Namespace
