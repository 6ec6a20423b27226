Imports System.IO
Namespace Core.Components
''' <summary>Associates a Scene entity with a 3D model (.glb) asset.
''' The path is project-relative (proj:/...) so projects are portable.</summary>
Public Class MeshComponent
    ''' <summary>Path to the model file, relative to the project root (e.g. "proj:/assets/models/cube.glb").</summary>
    Public Property ModelPath As String
    Public Property Visible As Boolean = True
    Public Sub Validate()
        If Not String.IsNullOrWhiteSpace(ModelPath) AndAlso
           ModelPath.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) AndAlso
           ModelPath.EndsWith(".glb", StringComparison.OrdinalIgnoreCase) AndAlso
           ModelPath.Length <= 240 AndAlso Not ModelPath.Contains("\") AndAlso
           Not ModelPath.Substring(6).Split("/"c).Any(Function(part) part = "" OrElse part = "." OrElse part = ".." OrElse part.Contains(":")) Then
            Return
        End If
        Throw New InvalidDataException("Entity models must reference a self-contained project .glb asset.")
    End Sub
End Class
End Namespace
