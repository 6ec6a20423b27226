' Holds window and rendering settings that persist as JSON. Load falls back to defaults when the
' file is absent or holds JSON null, and property names are matched case-insensitively. Save
' writes indented JSON using the property names as declared.
Namespace Core.Config
Public Class EngineConfig
  Public Property WindowWidth As Integer = 1280
  Public Property WindowHeight As Integer = 720
  Public Property Fullscreen As Boolean = False
  Public Property EnableRayTracing As Boolean = False
  Public Sub Save(path As String)
    Dim json = Text.Json.JsonSerializer.Serialize(Me, WriteOptions)
    IO.File.WriteAllText(path, json)
  End Sub
  Private Shared ReadOnly ReadOptions As New Text.Json.JsonSerializerOptions() With {
    .PropertyNameCaseInsensitive = True
  }
  Private Shared ReadOnly WriteOptions As New Text.Json.JsonSerializerOptions() With {
    .WriteIndented = True
  }
  Public Shared Function Load(path As String) As EngineConfig
    If Not IO.File.Exists(path) Then Return New EngineConfig()
    Dim json = IO.File.ReadAllText(path)
    Dim cfg = Text.Json.JsonSerializer.Deserialize(Of EngineConfig)(json, ReadOptions)
    Return If(cfg, New EngineConfig())
  End Function
End Class
End Namespace
