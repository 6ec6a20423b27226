Imports System.IO
Imports System.Text.Json

Namespace Core.Audio
''' <summary>Durable user audio configuration for mixer volumes and mute state.</summary>
Public Class AudioSettings
  ''' <summary>Current schema version.</summary>
  Public Property Version As Integer = 1

  ''' <summary>Master output volume.</summary>
  Public Property MasterVolume As Single = 0.7F

  ''' <summary>Effects output volume.</summary>
  Public Property EffectsVolume As Single = 1

  ''' <summary>Music output volume.</summary>
  Public Property MusicVolume As Single = 0.7F

  ''' <summary>Indicates whether output should be muted.</summary>
  Public Property Muted As Boolean

  ''' <summary>Validate persisted finite volumes, schema version, and fixed 0-to-1 bounds before settings are used.</summary>
  Public Sub Validate()
    ' Single.IsFinite must come first, because NaN fails every comparison and would otherwise pass
    ' the 0-to-1 range checks.
    If Version <> 1 OrElse Not Single.IsFinite(MasterVolume) OrElse MasterVolume < 0 OrElse MasterVolume > 1 OrElse
       Not Single.IsFinite(EffectsVolume) OrElse EffectsVolume < 0 OrElse EffectsVolume > 1 OrElse
       Not Single.IsFinite(MusicVolume) OrElse MusicVolume < 0 OrElse MusicVolume > 1 Then
      Throw New InvalidDataException("Audio settings need version 1 and volumes between 0 and 1.")
    End If
  End Sub

  ''' <summary>Create an independent copy so pending, live, and saved values cannot alias accidentally.</summary>
  Public Function Copy() As AudioSettings
    ' Any new property must be added here, or copies will silently reset it to its default.
    Return New AudioSettings With {
      .Version = Version,
      .MasterVolume = MasterVolume,
      .EffectsVolume = EffectsVolume,
      .MusicVolume = MusicVolume,
      .Muted = Muted
    }
  End Function

  ''' <summary>Load audio settings from disk, returning defaults on first run and throwing on corrupt data.</summary>
  ''' <param name="path">Path to the persisted settings file, where a missing file uses defaults and corrupt content throws.</param>
  Public Shared Function Load(path As String) As AudioSettings
    If Not File.Exists(path) Then Return New AudioSettings
    ' Properties absent from the file keep their initializer defaults, and name casing is ignored.
    Dim loaded = JsonSerializer.Deserialize(Of AudioSettings)(File.ReadAllText(path), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
    ' A file containing the JSON literal null deserializes to Nothing.
    If loaded Is Nothing Then Throw New InvalidDataException("Audio settings are empty.")
    loaded.Validate()
    Return loaded
  End Function

  ''' <summary>Atomically save audio settings to disk so interrupted writes cannot replace the file with partial data.</summary>
  ''' <param name="path">Target settings path; the file is replaced through a same-directory temporary file.</param>
  Public Sub Save(path As String)
    ' Invalid values are rejected here rather than written, because Load would reject them later.
    Validate()
    Dim fullPath = IO.Path.GetFullPath(path)
    ' The temporary file sits beside the target so the move stays on one volume, and the GUID
    ' keeps concurrent saves from sharing a temp file.
    Dim tempPath = fullPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
    Directory.CreateDirectory(IO.Path.GetDirectoryName(fullPath))
    Try
      File.WriteAllText(tempPath, JsonSerializer.Serialize(Me, New JsonSerializerOptions With {.WriteIndented = True}))
      File.Move(tempPath, fullPath, True)
    Finally
      ' After a successful move the temp file no longer exists, so this only removes a partial
      ' file left by a failed write or move.
      If File.Exists(tempPath) Then File.Delete(tempPath)
    End Try
  End Sub
End Class
End Namespace
