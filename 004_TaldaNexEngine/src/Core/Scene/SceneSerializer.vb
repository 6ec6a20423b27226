Imports System.IO
Imports System.Text.Json

Namespace Core.Scene
    Public Class SceneSerializer
        ''' <summary>
        ''' Case-insensitive reading accepts "Entities" as well as "entities", matching the name
        ''' check in Deserialize; nulls are omitted on write.
        ''' </summary>
        Private Shared ReadOnly Options As New JsonSerializerOptions With {
        .WriteIndented = True,
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        .PropertyNameCaseInsensitive = True,
        .DefaultIgnoreCondition = Text.Json.Serialization.JsonIgnoreCondition.WhenWritingNull
        }

        ''' <summary>
        ''' Serializes <paramref name="scene"/> and atomically writes it to
        ''' <paramref name="path"/> — data goes to a sibling temp file and a
        ''' same-volume rename publishes it, so an interrupted save can never
        ''' leave a half-written scene.
        ''' </summary>
        Public Shared Function Save(scene As Scene, path As String) As Boolean
            Dim tempPath As String = Nothing
            Try
                ' Validation runs before anything touches the disk, so a scene that could not be
                ' loaded back is never written.
                Validate(scene)

                Dim json = JsonSerializer.Serialize(scene, Options)
                ' Resolving to a full path makes GetDirectoryName non-empty even for a bare file
                ' name, so CreateDirectory always has a directory to create.
                Dim destination = IO.Path.GetFullPath(path)
                Directory.CreateDirectory(IO.Path.GetDirectoryName(destination))

                ' A fresh GUID per save keeps two saves of the same file from sharing a temp file.
                tempPath = destination & "." & Guid.NewGuid().ToString("N") & ".tmp"
                File.WriteAllText(tempPath, json) ' flushed + disposed before the move
                File.Move(tempPath, destination, overwrite:=True)
                Return True
            Catch
                ' Any failure, including validation, is reported as False rather than thrown, and
                ' the destination keeps its previous contents.
                Return False
            Finally
                Try
                    ' Reached after a failed write or move; after a successful move the temp file
                    ' no longer exists. Cleanup errors are swallowed so they cannot replace the
                    ' result.
                    If tempPath IsNot Nothing AndAlso File.Exists(tempPath) Then File.Delete(tempPath)
                Catch
                End Try
            End Try
        End Function

        Public Shared Function Load(path As String) As Scene
            ' Unlike Save, read and parse errors are thrown to the caller.
            Return Deserialize(File.ReadAllText(path))
        End Function

        ''' <summary>
        ''' Parses scene JSON, rejecting any file that is not a well-formed scene
        ''' (garbage, a CBM, truncated input) with an exception instead of loading
        ''' it as an empty scene.
        ''' </summary>
        Public Shared Function Deserialize(json As String) As Scene
            Using document = JsonDocument.Parse(json)
                ' This check is case-insensitive, like the serializer options. Malformed JSON has
                ' already thrown in Parse.
                If document.RootElement.ValueKind <> JsonValueKind.Object OrElse
                   Not document.RootElement.EnumerateObject().Any(
                       Function(entry) String.Equals(entry.Name, "entities", StringComparison.OrdinalIgnoreCase)) Then
                    Throw New InvalidDataException("File is not a TaldaNex scene: entities are missing.")
                End If
            End Using

            Dim loaded = JsonSerializer.Deserialize(Of Scene)(json, Options)
            ' This also fills in null Components, so callers always get non-null dictionaries.
            Validate(loaded)
            Return loaded
        End Function

        Public Shared Sub Validate(scene As Scene)
            If scene Is Nothing Then Throw New InvalidDataException("Scene is empty.")
            If scene.Version <> 1 Then Throw New InvalidDataException($"Unsupported scene version {scene.Version}.")
            If scene.Entities Is Nothing Then Throw New InvalidDataException("Scene entities are missing.")

            Dim ids As New HashSet(Of UInteger)()
            For Each entity In scene.Entities
                If entity Is Nothing Then Throw New InvalidDataException("Scene contains a null entity.")
                ' Id 0 is exempt, so any number of entities may share it; every non-zero Id must
                ' be unique.
                If entity.Id <> 0 AndAlso Not ids.Add(entity.Id) Then
                    Throw New InvalidDataException($"Scene contains duplicate entity ID {entity.Id}.")
                End If
                If entity.Components Is Nothing Then
                    entity.Components = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                End If
            Next
        End Sub
    End Class
End Namespace
