' Stores game progress as a checksummed JSON envelope tied to a SHA-256 fingerprint of the game
' package. GameProgressData holds the starting player state and an optional checkpoint, and its
' Validate runs both before a save is written and after one is read. Write serializes and hashes
' the payload, wraps the hash and payload in an Envelope, and writes it to a temporary file. It
' then moves or replaces the target, keeping a .bak only when the old save belongs to the same
' game. Read reverses this: it checks the size, deserializes, recomputes the hash from the
' payload, compares it, then validates.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports TaldaNex.Engine.Core.Components

Namespace Core.Runtime

    Public Class SavedPlayerState
        Public Property Health As Single
        Public Property Keys As String()
        Public Property Magazine As Integer
        Public Property Reserve As Integer
        ''' <summary>
        ''' Weapons is left out of the JSON when it is Nothing, and Validate and Copy both use ?. to
        ''' skip it in that case.
        ''' </summary>
        <JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingNull)>
        Public Property Weapons As WeaponInventorySnapshot
        ''' <summary>
        ''' Armor is nullable and left out when it has no value; Validate checks its 0 to 1000 range
        ''' only when a value is present.
        ''' </summary>
        <JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingNull)>
        Public Property Armor As Single?

        Public Sub Validate()
            If Armor.HasValue AndAlso (Not Single.IsFinite(Armor.Value) OrElse Armor.Value < 0.0F OrElse Armor.Value > 1000.0F) Then
                Throw New InvalidDataException("Saved player armor is invalid.")
            End If
            ' Health must be finite and strictly positive, so a save at zero health is rejected.
            ' Keys is checked for Nothing before the ToList below would dereference it.
            If Not Single.IsFinite(Health) OrElse Health <= 0 OrElse Keys Is Nothing OrElse Keys.Length > 10000 Then
                Throw New InvalidDataException("Saved player health or inventory is invalid.")
            End If
            ' The key list is put into a throwaway InventoryComponent so the component's own
            ' Validate checks it.
            Dim inventory = New InventoryComponent() With {.Keys = Keys.ToList()}
            inventory.Validate()
            ' The instance is discarded. Only the checks its constructor makes on Magazine and
            ' Reserve matter here.
            Dim unused = New WeaponAmmunition(Magazine, Reserve)
            Weapons?.Validate()
        End Sub

        ''' <summary>
        ''' Keys is copied with ToArray so the two objects never share one array. Keys must not be
        ''' Nothing here.
        ''' </summary>
        Public Function Copy() As SavedPlayerState
            Return New SavedPlayerState With {
                .Health = Health,
                .Keys = Keys.ToArray(),
                .Magazine = Magazine,
                .Reserve = Reserve,
                .Weapons = Weapons?.Copy(),
                .Armor = Armor
            }
        End Function
    End Class

    Public Class SavedCheckpointState
        Public Property SceneJson As String
        Public Property X As Single
        Public Property Y As Single
        Public Property FeetHeight As Single
        Public Property Elevation As Integer
        Public Property Yaw As Single
        Public Property Pitch As Single
        Public Property Player As SavedPlayerState
        Public Property Label As String

        ''' <summary>
        ''' Player.Copy() requires Player to be set, which GameProgressData.Validate enforces for
        ''' any checkpoint it accepts.
        ''' </summary>
        Public Function Copy() As SavedCheckpointState
            Return New SavedCheckpointState With {
                .SceneJson = SceneJson,
                .X = X,
                .Y = Y,
                .FeetHeight = FeetHeight,
                .Elevation = Elevation,
                .Yaw = Yaw,
                .Pitch = Pitch,
                .Player = Player.Copy(),
                .Label = Label
            }
        End Function
    End Class

    Public Class GameProgressData
        Public Property Version As Integer = 1
        Public Property PackageFingerprint As String
        ''' <summary>
        ''' An empty Scope means the save has no scope. Any other value must equal StartingLevelId
        ''' exactly (ordinal comparison).
        ''' </summary>
        Public Property Scope As String = ""
        Public Property StartingLevelId As String
        Public Property CurrentLevelId As String
        Public Property SavedUtc As DateTimeOffset
        Public Property Completed As Boolean
        Public Property EntryPlayer As SavedPlayerState
        Public Property Checkpoint As SavedCheckpointState

        Public Sub Validate()
            If Version <> 1 Then Throw New InvalidDataException($"Unsupported save version {Version}.")
            GameProgressStore.ValidateFingerprint(PackageFingerprint)
            ' SavedUtc must be later than the Unix epoch, so an unset DateTimeOffset (year 1)
            ' fails this check.
            If Scope Is Nothing OrElse (Scope <> "" AndAlso Not String.Equals(Scope, StartingLevelId, StringComparison.Ordinal)) OrElse String.IsNullOrWhiteSpace(StartingLevelId) OrElse String.IsNullOrWhiteSpace(CurrentLevelId) OrElse SavedUtc <= DateTimeOffset.UnixEpoch OrElse EntryPlayer Is Nothing Then Throw New InvalidDataException("Saved game identity, timestamp or entry state is missing.")
            EntryPlayer.Validate()
            If Checkpoint IsNot Nothing Then
                ' The checkpoint needs non-blank scene JSON and a label of at most 80 characters.
                ' Every pose value must be finite and Pitch must lie in [-89, 89]. Elevation is
                ' not range-checked.
                If String.IsNullOrWhiteSpace(Checkpoint.SceneJson) OrElse String.IsNullOrWhiteSpace(Checkpoint.Label) OrElse
                    Checkpoint.Label.Length > 80 OrElse Checkpoint.Player Is Nothing OrElse
                    {Checkpoint.X, Checkpoint.Y, Checkpoint.FeetHeight, Checkpoint.Yaw, Checkpoint.Pitch}.Any(Function(value) Not Single.IsFinite(value)) OrElse
                    Checkpoint.Pitch < -89.0F OrElse Checkpoint.Pitch > 89.0F Then Throw New InvalidDataException("Saved checkpoint pose or scene is invalid.")
                Checkpoint.Player.Validate()
            End If
        End Sub
    End Class

    Public Class GameProgressInfo
        Public Property LevelName As String
        Public Property CheckpointLabel As String
        Public Property SavedUtc As DateTimeOffset
        Public Property Completed As Boolean
        Public Property FromBackup As Boolean
    End Class

    Public NotInheritable Class GameProgressStore
        ''' <summary>
        ''' 16 × 1024 × 1024 = 16,777,216 bytes. The limit applies to both Read and Write.
        ''' </summary>
        Public Const MaximumFileBytes As Integer = 16 * 1024 * 1024
        ''' <summary>
        ''' Read and Write hash bytes produced with these same options (camelCase names, indented
        ''' output). Changing them changes the checksum of every existing save.
        ''' </summary>
        Private Shared ReadOnly Options As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True, .PropertyNamingPolicy = JsonNamingPolicy.CamelCase, .WriteIndented = True}

        ''' <summary>
        ''' Hashes the whole package file and returns 64 lowercase hex characters, which is the form
        ''' ValidateFingerprint accepts.
        ''' </summary>
        Public Shared Function Fingerprint(packagePath As String) As String
            Using stream = New FileStream(packagePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return Convert.ToHexString(SHA256.HashData(stream)).ToLowerInvariant()
            End Using
        End Function

        Public Shared Sub ValidateFingerprint(value As String)
            ' Uri.IsHexDigit accepts both letter cases. SavePath lowercases the fingerprint before
            ' using it in a file name.
            If value Is Nothing OrElse value.Length <> 64 OrElse value.Any(Function(character) Not Uri.IsHexDigit(character)) Then
                Throw New InvalidDataException("Save requires a SHA-256 game-package fingerprint.")
            End If
        End Sub

        ''' <summary>
        ''' Builds "&lt;fingerprint&gt;.crsave", or "&lt;fingerprint&gt;.&lt;scope&gt;.crsave" for a
        ''' non-empty scope. The scope must be "standalone" or a 32-hex-digit GUID in "N" format.
        ''' For example, scope "standalone" gives "&lt;fingerprint&gt;.standalone.crsave".
        ''' </summary>
        Public Shared Function SavePath(directory As String, fingerprint As String, Optional scope As String = "") As String
            ValidateFingerprint(fingerprint)
            Dim unused As Guid
            If scope Is Nothing OrElse (scope <> "" AndAlso scope <> "standalone" AndAlso Not Guid.TryParseExact(scope, "N", unused)) Then Throw New ArgumentException("Invalid save scope.")
            Return Path.Combine(Path.GetFullPath(directory), fingerprint.ToLowerInvariant() + If(scope = "", "", "." + scope.ToLowerInvariant()) & ".crsave")
        End Function

        Public Shared Function Read(path As String) As GameProgressData
            Dim bytes As Byte()
            ' FileShare.Delete lets a concurrent Write replace or delete the file while it is
            ' being read.
            Using stream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Delete)
                ' Bounding the length to 16 MiB keeps the CInt conversion and the buffer
                ' allocation within range.
                If stream.Length <= 0 OrElse stream.Length > MaximumFileBytes Then Throw New InvalidDataException("Save file is empty or exceeds the 16 MiB limit.")
                ReDim bytes(CInt(stream.Length) - 1)
                stream.ReadExactly(bytes)
            End Using
            Dim stored = JsonSerializer.Deserialize(Of Envelope)(bytes, Options)
            If stored Is Nothing OrElse stored.Version <> 1 OrElse stored.Payload Is Nothing Then Throw New InvalidDataException("Unsupported or empty save file.")
            ' The stored checksum has the same 64-hex shape as a fingerprint, so the same check
            ' applies.
            ValidateFingerprint(stored.Checksum)
            ' The hash is recomputed over the payload re-serialized with Options, not over the raw
            ' file bytes. Reformatting the file does not matter, but any changed field value
            ' produces a mismatch. ToHexString gives uppercase, hence the case-insensitive
            ' compare.
            Dim checksum = Convert.ToHexString(SHA256.HashData(JsonSerializer.SerializeToUtf8Bytes(stored.Payload, Options)))
            If Not String.Equals(checksum, stored.Checksum, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("Save checksum does not match; the file is damaged.")
            stored.Payload.Validate()
            Return stored.Payload
        End Function

        Public Shared Sub Write(path As String, data As GameProgressData, Optional preserveBackup As Boolean = False)
            ' Validating first ensures invalid data never reaches disk.
            data.Validate()
            ' Only the payload is hashed, exactly as Read recomputes it.
            Dim checksum = Convert.ToHexString(SHA256.HashData(JsonSerializer.SerializeToUtf8Bytes(data, Options)))
            Dim bytes = JsonSerializer.SerializeToUtf8Bytes(New Envelope With {.Checksum = checksum, .Payload = data}, Options)
            If bytes.Length > MaximumFileBytes Then Throw New InvalidDataException("Save exceeds the 16 MiB limit.")
            Dim absolute = System.IO.Path.GetFullPath(path)
            ' The random suffix plus FileMode.CreateNew means a name collision fails instead of
            ' overwriting. Staying in the target's directory keeps the Move and Replace on one
            ' volume.
            Dim temporary = absolute & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(absolute))
            Dim backupEligible As Boolean = False
            Try
                ' WriteThrough and Flush(True) push the bytes to disk before the temporary file
                ' takes the target's place.
                Using stream = New FileStream(temporary, FileMode.CreateNew, FileAccess.Write, FileShare.None, 4096, FileOptions.WriteThrough)
                    stream.Write(bytes)
                    stream.Flush(True)
                End Using
                If File.Exists(absolute) Then
                    If Not preserveBackup Then
                        Try
                            ' The previous save must pass the full Read (checksum and validation)
                            ' and match in package, scope and starting level to become the .bak. A
                            ' damaged or unrelated file is replaced without a backup. Exception
                            ' types not listed propagate.
                            Dim previous = Read(absolute)
                            backupEligible = previous.PackageFingerprint = data.PackageFingerprint AndAlso previous.Scope = data.Scope AndAlso previous.StartingLevelId = data.StartingLevelId
                        Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is UnauthorizedAccessException
                            backupEligible = False
                        End Try
                    End If
                    ' When preserveBackup is set, no backup name is passed, so an existing .bak is
                    ' left as it was.
                    ' Unix replaces a file another handle holds open; opening it unshared first
                    ' refuses the save there, as Windows does.
                    Using probe As New FileStream(absolute, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                    End Using
                    ' A Nothing backup name makes Replace keep no backup. The final True ignores
                    ' metadata merge errors.
                    File.Replace(temporary, absolute, If(backupEligible, absolute & ".bak", Nothing), True)
                Else
                    ' File.Move does not overwrite, so a file created here in the meantime makes
                    ' the save fail.
                    File.Move(temporary, absolute)
                End If
            Finally
                ' After a successful Move or Replace the temporary file is already gone. On
                ' failure it is deleted here, and delete errors are swallowed so they do not hide
                ' the original exception.
                Try
                    If File.Exists(temporary) Then File.Delete(temporary)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' On disk this becomes {"version", "checksum", "payload"} in camelCase. Read rejects any
        ''' version other than 1.
        ''' </summary>
        Private Class Envelope
            Public Property Version As Integer = 1
            Public Property Checksum As String
            Public Property Payload As GameProgressData
        End Class
    End Class

End Namespace
