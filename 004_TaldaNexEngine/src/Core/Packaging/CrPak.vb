' Builds and reads a single-file asset package. Pack walks a directory and writes a 16-byte header
' whose table offset starts as a placeholder, then streams each file's bytes, appends an entry
' table and patches the header to point at that table. CrPakReader reverses this: it reads the
' header and the whole table up front into a name map, and reads entry bytes only when Open is
' called. Both classes depend on the same field order, field widths and int32 CompressionKind
' values, so changing one side breaks packages handled by the other.
Imports K4os.Compression

Namespace Core.Packaging

    ''' Packs a directory tree into a single .pak file. Audio files are stored
    '''     uncompressed; other files are Lz4-compressed when that makes them smaller.
    ''' Layout:
    '''   magic "CRPK" (4 bytes) + version_int32 + tableOffset_int64
    '''   entry data
    '''   at tableOffset: entryCount_int32, then for each entry:
    '''     path_utf8_len_uint16 + path_utf8 + offset_int64 + length_int64
    '''     uncompressed_int64 + comp_kind_int32
    ''' The entry table is written at the end so entries can be stream-written;
    '''     the header's table offset is patched afterwards.
    Public NotInheritable Class CrPak
        ''' <summary>
        ''' The reader checks for the literal "CRPK" and version 1, so changing either constant here
        ''' makes new packages unreadable until the reader is changed to match.
        ''' </summary>
        Private Const Magic As String = "CRPK"
        Private Const Version As Integer = 1

        ''' <summary>
        ''' The compression argument only decides whether non-audio files are tried with Lz4. Any
        ''' other value stores every file as-is.
        ''' </summary>
        Public Shared Sub Pack(inputDir As String, outFile As String,
                               Optional compression As CompressionKind = CompressionKind.Lz4)
            ' A null, empty or missing input directory fails here, before any output file is
            ' created.
            If String.IsNullOrEmpty(inputDir) OrElse Not IO.Directory.Exists(inputDir) Then
                Throw New IO.DirectoryNotFoundException(inputDir)
            End If

            ' The output may sit inside inputDir, so it is excluded by a case-insensitive
            ' full-path match; a .crcache.json at any depth is skipped too. Ordinal sorting of
            ' slash-separated relative paths gives the same entry order on every machine, e.g.
            ' "Sprites/b.png" sorts before "audio/a.wav" because 'S' (0x53) is below 'a' (0x61).
            Dim outFull = IO.Path.GetFullPath(outFile)
            Dim files =
                IO.Directory.GetFiles(inputDir, "*", IO.SearchOption.AllDirectories).
                    Where(Function(file) Not String.Equals(IO.Path.GetFullPath(file), outFull, StringComparison.OrdinalIgnoreCase)).
                    Where(Function(file) Not String.Equals(IO.Path.GetFileName(file), ".crcache.json", StringComparison.OrdinalIgnoreCase)).
                    OrderBy(Function(file) IO.Path.GetRelativePath(inputDir, file).Replace("\", "/"), StringComparer.Ordinal).
                    ToArray()

            Dim entries As New List(Of Entry)()

            ' File.Create truncates an existing package. The writer leaves fs open because the
            ' outer Using owns it, and path strings are encoded by hand rather than through the
            ' writer.
            Using fs As IO.FileStream = IO.File.Create(outFile)
                Using bw As New IO.BinaryWriter(fs, System.Text.Encoding.UTF8, leaveOpen:=True)
                    bw.Write(System.Text.Encoding.ASCII.GetBytes(Magic))
                    bw.Write(Version)
                    ' This is position 8, after the magic and version. The 8-byte placeholder
                    ' brings the header to 16 bytes, which is why the reader rejects offsets below
                    ' 16.
                    Dim tableOffsetPos = fs.Position
                    bw.Write(CLng(0)) ' patched at end
                    For Each file In files
                        ' Entry names are forward-slash relative paths. The reader keys them
                        ' case-insensitively, so two files whose paths differ only in case produce
                        ' a package it rejects as a duplicate.
                        Dim rel = IO.Path.GetRelativePath(inputDir, file).Replace("\", "/")
                        Dim pathBytes = System.Text.Encoding.UTF8.GetBytes(rel)
                        ' The table stores the name length as a uint16, so a name may use at most
                        ' 65535 UTF-8 bytes.
                        If pathBytes.Length > UShort.MaxValue Then
                            Throw New IO.InvalidDataException($"Package path is too long: {rel}")
                        End If

                        ' Audio is matched by extension ignoring case, so ".WAV" counts. It is
                        ' copied straight into the package without buffering and is recorded with
                        ' Length equal to Uncompressed.
                        Dim isAudio = {".wav", ".ogg", ".mp3"}.Contains(IO.Path.GetExtension(file),
                                                                        StringComparer.OrdinalIgnoreCase)
                        If isAudio Then
                            Using src = IO.File.OpenRead(file)
                                Dim dataStart = fs.Position
                                src.CopyTo(fs)
                                entries.Add(New Entry With {
                                    .PathUtf8 = pathBytes,
                                    .Offset = dataStart,
                                    .Length = src.Length,
                                    .Uncompressed = src.Length,
                                    .Compression = CompressionKind.None
                                })
                            End Using
                            Continue For
                        End If

                        ' The whole file is held in memory so it can be compressed and measured.
                        Dim raw() As Byte = IO.File.ReadAllBytes(file)
                        Dim payload As Byte() = raw
                        Dim kind As CompressionKind = CompressionKind.None
                        ' Empty files skip compression and are stored as None with length 0.
                        If compression = CompressionKind.Lz4 AndAlso raw.Length > 0 Then
                            ' MaximumOutputSize is the worst-case encoded size, so Encode cannot
                            ' run out of room; L12_MAX trades encoding speed for ratio.
                            Dim maxOut = LZ4.LZ4Codec.MaximumOutputSize(raw.Length)
                            Dim buf(maxOut - 1) As Byte
                            Dim written = LZ4.LZ4Codec.Encode(
                                raw, 0, raw.Length, buf, 0, buf.Length, LZ4.LZ4Level.L12_MAX)
                            ' Compressed bytes are kept only when strictly smaller, e.g. a
                            ' 1000-byte file encoding to 1000 bytes stays raw. The buffer is then
                            ' trimmed to the written length.
                            If written > 0 AndAlso written < raw.Length Then
                                ReDim Preserve buf(written - 1)
                                payload = buf
                                kind = CompressionKind.Lz4
                            End If
                        End If

                        Dim dataOffset = fs.Position
                        bw.Write(payload)
                        entries.Add(New Entry With {
                            .PathUtf8 = pathBytes,
                            .Offset = dataOffset,
                            .Length = payload.Length,
                            .Uncompressed = raw.Length,
                            .Compression = kind
                        })
                    Next

                    ' The table starts right after the last entry's data, so every entry satisfies
                    ' offset + length <= tableOffset, the bound the reader enforces. Each record
                    ' takes 30 bytes plus its name bytes.
                    Dim tableOffset = fs.Position
                    bw.Write(entries.Count)
                    For Each e In entries
                        ' The cast cannot overflow because of the length check made while packing.
                        bw.Write(CType(e.PathUtf8.Length, UInt16))
                        bw.Write(e.PathUtf8)
                        bw.Write(e.Offset)
                        bw.Write(e.Length)
                        bw.Write(e.Uncompressed)
                        bw.Write(CType(e.Compression, Integer))
                    Next

                    ' Patch the table-offset header.
                    fs.Seek(tableOffsetPos, IO.SeekOrigin.Begin)
                    bw.Write(CLng(tableOffset))
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Holds one table record in memory until all data has been written and the table can
        ''' follow it.
        ''' </summary>
        Private Structure Entry
            Public PathUtf8 As Byte()
            Public Offset As Long
            Public Length As Long
            Public Uncompressed As Long
            Public Compression As CompressionKind
        End Structure

    End Class

    ''' Random-access reader for a .pak produced by CrPak.Pack. Reads the entry
    '''     table on open and the entry data on demand.
    Public NotInheritable Class CrPakReader
        Implements IDisposable

        ''' <summary>
        ''' Maps each name to its location. OrdinalIgnoreCase makes "Sprites/A.png" and
        ''' "sprites/a.png" find the same entry.
        ''' </summary>
        Private ReadOnly _streams As New Dictionary(Of String, (Offset As Long,
                                                                 Length As Long,
                                                                 Uncompressed As Long,
                                                                 Compression As CompressionKind))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _path As String
        Private ReadOnly _fs As IO.FileStream

        ''' <summary>
        ''' Validates the whole table up front. Any failure disposes the file stream and rethrows,
        ''' so a half-built reader leaks no handle.
        ''' </summary>
        Public Sub New(path As String)
            _path = IO.Path.GetFullPath(path)
            _fs = IO.File.OpenRead(path)
            Try
                Using br As New IO.BinaryReader(_fs, System.Text.Encoding.UTF8, leaveOpen:=True)
                    ' On a file shorter than 4 bytes, ReadBytes returns fewer bytes and the magic
                    ' check fails.
                    Dim magic = System.Text.Encoding.ASCII.GetString(br.ReadBytes(4))
                    If magic <> "CRPK" Then Throw New IO.InvalidDataException("Not a CR pak")
                    Dim ver = br.ReadInt32()
                    If ver <> 1 Then Throw New IO.InvalidDataException($"Unsupported CR pak version {ver}.")
                    Dim tableOffset = br.ReadInt64()
                    ' 16 is the header size, and the 4 bytes held back leave room for the entry
                    ' count. For a 100-byte file the offset must lie in 16..96.
                    If tableOffset < 16 OrElse tableOffset > _fs.Length - 4 Then
                        Throw New IO.InvalidDataException("Invalid CR pak table offset.")
                    End If

                    _fs.Seek(tableOffset, IO.SeekOrigin.Begin)
                    Dim count = br.ReadInt32()
                    ' The cap bounds the loop when the count field is corrupt.
                    If count < 0 OrElse count > 1000000 Then Throw New IO.InvalidDataException("Invalid CR pak entry count.")
                    For _i = 0 To count - 1
                        Dim pLen = br.ReadUInt16()
                        Dim pBytes = br.ReadBytes(pLen)
                        ' At end of file ReadBytes returns a short array, which marks the name as
                        ' truncated.
                        If pBytes.Length <> pLen Then Throw New IO.InvalidDataException("Truncated CR pak entry path.")
                        Dim entryPath = System.Text.Encoding.UTF8.GetString(pBytes)
                        Dim offset = br.ReadInt64()
                        Dim length = br.ReadInt64()
                        Dim un = br.ReadInt64()
                        Dim kind = CType(br.ReadInt32(), CompressionKind)
                        ' Each entry must lie between the header and the table, and both sizes
                        ' must fit Int32 because Open converts them with CInt. None needs equal
                        ' sizes, Lz4 needs both sizes nonzero, and other kinds are rejected.
                        ' Example: offset 16 and length 50 with tableOffset 60 fails, since 50 >
                        ' 44.
                        If String.IsNullOrWhiteSpace(entryPath) OrElse
                            offset < 16 OrElse offset > tableOffset OrElse
                            length < 0 OrElse length > Integer.MaxValue OrElse length > tableOffset - offset OrElse
                            un < 0 OrElse un > Integer.MaxValue OrElse
                            (kind = CompressionKind.None AndAlso length <> un) OrElse
                            (kind = CompressionKind.Lz4 AndAlso (length = 0 OrElse un = 0)) OrElse
                            (kind <> CompressionKind.None AndAlso kind <> CompressionKind.Lz4) Then
                            Throw New IO.InvalidDataException($"Invalid CR pak entry '{entryPath}'.")
                        End If

                        ' TryAdd uses the case-insensitive map, so names equal apart from case
                        ' count as duplicates.
                        If Not _streams.TryAdd(entryPath, (offset, length, un, kind)) Then
                            Throw New IO.InvalidDataException($"Duplicate CR pak entry '{entryPath}'.")
                        End If
                    Next
                End Using
            Catch
                _fs.Dispose()
                Throw
            End Try
        End Sub

        ''' Returns a read-only stream. For uncompressed entries we just slice the
        '''     underlying file; for Lz4 we materialize a decoded buffer
        '''     (typically small enough to keep in RAM during asset load).
        Public Function Open(name As String) As IO.Stream
            Dim meta As (Offset As Long,
                Length As Long,
                Uncompressed As Long,
                Compression As CompressionKind)
            ' The exception carries the requested name.
            If Not _streams.TryGetValue(name, meta) Then
                Throw New IO.FileNotFoundException(name)
            End If
            ' Uncompressed entries are not copied; they get a stream over their range of the
            ' package, built from the full path captured at construction.
            If meta.Compression = CompressionKind.None Then
                Return New PackageEntryStream(_path, meta.Offset, meta.Length)
            End If
            ' Compressed entries are read into memory.
            Dim rawLength = CInt(meta.Length)
            Dim raw As Byte()
            If rawLength = 0 Then
                raw = Array.Empty(Of Byte)()
            Else
                raw = New Byte(rawLength - 1) {}
            End If
            ' The lock keeps the Seek and Read of one caller together, so concurrent Open calls
            ' cannot move the shared position mid-read.
            SyncLock _fs
                _fs.Seek(meta.Offset, IO.SeekOrigin.Begin)
                _fs.ReadExactly(raw, 0, raw.Length)
            End SyncLock
            If meta.Compression = CompressionKind.None Then
                Return New IO.MemoryStream(raw, writable:=False)
            ElseIf meta.Compression = CompressionKind.Lz4 Then
                ' The constructor already rejects Lz4 entries whose uncompressed size is zero, so
                ' dst always has at least one byte.
                Dim uncompressedLen = CInt(meta.Uncompressed)
                Dim dst(uncompressedLen - 1) As Byte
                Dim n = LZ4.LZ4Codec.Decode(raw, 0, raw.Length, dst, 0, dst.Length)
                ' Decode reports the bytes it produced; anything other than the recorded size is
                ' treated as corruption.
                If n <> uncompressedLen Then Throw New IO.InvalidDataException("LZ4 decode failed")
                Return New IO.MemoryStream(dst, writable:=False)
            End If
            Throw New NotSupportedException($"Compression {meta.Compression}")
        End Function

        ''' <summary>
        ''' Copies the keys into a new list, with names in the casing stored in the table.
        ''' </summary>
        Public Function ListNames() As IReadOnlyList(Of String)
            Return _streams.Keys.ToList()
        End Function

        ''' <summary>
        ''' Closes the shared stream; Open on a compressed entry after this fails when it reads.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _fs?.Dispose()
        End Sub
    End Class

End Namespace
