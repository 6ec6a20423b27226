' Reads, validates and writes the client window settings as camelCase JSON. Load rejects empty or
' out-of-range content. ToJson validates before serializing, so an invalid config is never turned
' into text.
Imports System.IO
Imports System.Text.Json

Namespace Core.Config
Public Class GameClientConfig
  Public Property Version As Integer = 1
  Public Property Width As Integer = 1280
  Public Property Height As Integer = 720
  Public Property Fullscreen As Boolean
  Public Property Borderless As Boolean
  Public Property HideWindowUi As Boolean
  Public Property Resizable As Boolean = True
  Public Property Title As String = ""
  Public Sub Validate()
    If Version <> 1 OrElse Width < 320 OrElse Width > 7680 OrElse Height < 200 OrElse Height > 4320 OrElse Title Is Nothing OrElse Title.Length > 160 Then Throw New InvalidDataException("Client config needs version 1, width 320–7680, height 200–4320 and a title up to 160 characters.")
  End Sub
  Public Shared Function Load(filePath As String) As GameClientConfig
    ' Unlike EngineConfig, a missing file is not replaced by defaults; the exception from
    ' ReadAllText propagates.
    Dim result = JsonSerializer.Deserialize(Of GameClientConfig)(File.ReadAllText(filePath), Options())
    If result Is Nothing Then Throw New InvalidDataException("Client config is empty.")
    result.Validate() : Return result
  End Function
  Public Function ToJson() As String
    Validate() : Return JsonSerializer.Serialize(Me, Options())
  End Function
  Private Shared Function Options() As JsonSerializerOptions
    ' camelCase on write plus case-insensitive reading lets a file written by ToJson load again
    ' through Load.
    Return New JsonSerializerOptions With {.WriteIndented = True, .PropertyNamingPolicy = JsonNamingPolicy.CamelCase, .PropertyNameCaseInsensitive = True}
  End Function
End Class
End Namespace
