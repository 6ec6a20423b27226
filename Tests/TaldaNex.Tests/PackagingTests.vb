Imports TaldaNex.Engine.Core.Packaging
Imports TaldaNex.Engine.Core.VFS

Public Class PackagingTests
    <Theory>
    <InlineData(CompressionKind.None)>
    <InlineData(CompressionKind.Lz4)>
    Public Sub PackedFolderReadsBackThroughVfs(compression As CompressionKind)
        ' A unique temp root, deleted in the outer Finally.
        Dim root = Path.Combine(Path.GetTempPath(), "taldanex_pak_" & Guid.NewGuid().ToString("N"))
        ' Three cases: repetitive text that compresses well, 3000 bytes following index*7 mod 256,
        ' and a zero-length file.
        Dim files As New Dictionary(Of String, Byte()) From {
            {"levels/a/scene.crscene", Text.Encoding.UTF8.GetBytes(String.Concat(Enumerable.Repeat("entity ", 200)))},
            {"sounds/fire.wav", Enumerable.Range(0, 3000).Select(Function(index) CByte(index * 7 Mod 256)).ToArray()},
            {"empty.txt", Array.Empty(Of Byte)()}}
        Try
            For Each file In files
                Dim target = Path.Combine(root, "in", file.Key)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                IO.File.WriteAllBytes(target, file.Value)
            Next
            Dim pak = Path.Combine(root, "game.crpak")
            ' The pak is written beside "in", not inside it, so it is not packed into itself.
            CrPak.Pack(Path.Combine(root, "in"), pak, compression)
            Dim vfs As New SimpleVfs()
            vfs.Mount("game", pak)
            Try
                ' Enumerate has to yield exactly the relative keys. Both sides are sorted
                ' ordinally because order is not what is being tested.
                Assert.Equal(files.Keys.OrderBy(Function(name) name, StringComparer.Ordinal), vfs.Enumerate("game").OrderBy(Function(name) name, StringComparer.Ordinal))
                For Each file In files
                    ' Each entry is opened as "game:/" plus its key. Its bytes must match,
                    ' including the empty file.
                    Using stream = vfs.OpenRead("game:/" & file.Key), copy As New MemoryStream()
                        stream.CopyTo(copy)
                        Assert.Equal(file.Value, copy.ToArray())
                    End Using
                Next
                Assert.False(vfs.Exists("game:/missing.txt"))
            Finally
                ' The unmount sits in the inner Finally, so it runs before the directory delete
                ' even when an assertion fails.
                vfs.Unmount("game")
            End Try
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub
End Class
