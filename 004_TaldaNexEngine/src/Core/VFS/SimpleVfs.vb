' Maps mount names, compared without case, to either a folder root or an open CrPakReader, and
' serves files by paths of the form mount:/relative/path. Every lookup goes through Parse, which
' splits the path and rejects dot segments, a leading slash and extra colons. Pak mounts are
' checked first. Folder mounts go through Combine, which keeps the result under its root and
' matches names without case.
Imports TaldaNex.Engine.Core.Packaging

Namespace Core.VFS
''' <summary>
''' File-backed virtual filesystem with named mount points.
''' </summary>
''' <remarks>
''' A mount is either a folder or a packed <c>.crpak</c> archive.
'''
''' Path format is always <c>mount:/relative/path</c>. The VFS rejects any path
''' that escapes its mount (via <c>..</c> or an absolute root) so that
''' untrusted project files cannot read outside the project directory.
''' </remarks>
Public Class SimpleVfs
    Implements IVirtualFileSystem

    Private ReadOnly _mounts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _pakMounts As New Dictionary(Of String, CrPakReader)(StringComparer.OrdinalIgnoreCase)

    Public Sub Mount(name As String, path As String) Implements IVirtualFileSystem.Mount
        ' Clearing the name first disposes any earlier pak reader and drops any folder entry, so a
        ' name is never left in both dictionaries.
        Unmount(name)
        If path.EndsWith(".crpak", StringComparison.OrdinalIgnoreCase) Then
            _pakMounts(name) = New CrPakReader(path)
        Else
            ' The path is stored as a full path at mount time, so later working-directory changes
            ' do not move the mount.
            _mounts(name) = System.IO.Path.GetFullPath(path)
        End If
    End Sub

    Public Sub Unmount(name As String) Implements IVirtualFileSystem.Unmount
        If _mounts.ContainsKey(name) Then _mounts.Remove(name)
        Dim reader As CrPakReader = Nothing
        If _pakMounts.TryGetValue(name, reader) Then reader.Dispose() : _pakMounts.Remove(name)
    End Sub

    Public Function OpenRead(virtualPath As String) As System.IO.Stream Implements IVirtualFileSystem.OpenRead
        Dim mount As String = Nothing, rel As String = Nothing
        Parse(virtualPath, mount, rel)
        If _pakMounts.ContainsKey(mount) Then
            Dim entry = rel.Replace("\", "/")
            Return _pakMounts(mount).Open(entry)
        End If
        ' A name missing from both dictionaries reaches Combine and throws
        ' DirectoryNotFoundException.
        Return System.IO.File.OpenRead(Combine(mount, rel))
    End Function

    Public Function Exists(virtualPath As String) As Boolean Implements IVirtualFileSystem.Exists
        Dim mount As String = Nothing, rel As String = Nothing
        Parse(virtualPath, mount, rel)
        If _pakMounts.ContainsKey(mount) Then
            Dim entry = rel.Replace("\", "/")
            ' The entry is opened and closed at once, and any failure counts as missing.
            Try : Using _pakMounts(mount).Open(entry) : Return True : End Using : Catch : Return False : End Try
        End If
        ' Unlike the pak branch, an unknown mount throws here instead of returning False.
        Return System.IO.File.Exists(Combine(mount, rel))
    End Function

    Public Function Enumerate(mount As String) As IEnumerable(Of String) Implements IVirtualFileSystem.Enumerate
        If _pakMounts.ContainsKey(mount) Then Return _pakMounts(mount).ListNames()
        Dim root As String = Nothing
        If Not _mounts.TryGetValue(mount, root) Then Return Array.Empty(Of String)()
        ' Lists every file under the root recursively, as relative paths with forward slashes and
        ' no mount prefix, e.g. "textures/logo.png".
        Return System.IO.Directory.GetFiles(root, "*", System.IO.SearchOption.AllDirectories) _
            .Select(Function(p) System.IO.Path.GetRelativePath(root, p).Replace("\", "/"))
    End Function

    Private Sub Parse(virtualPath As String, ByRef mount As String, ByRef rel As String)
        Dim colon = virtualPath.IndexOf(":"c)
        ' colon <= 0 rejects both a missing colon and an empty mount name. For example,
        ' "proj:/a/b.png" gives mount "proj" and rel "a/b.png".
        If colon <= 0 OrElse colon + 1 >= virtualPath.Length OrElse virtualPath(colon + 1) <> "/"c Then
            Throw New ArgumentException($"Invalid VFS path '{virtualPath}'. Expected 'mount:/path'.")
        End If
        mount = virtualPath.Substring(0, colon)
        rel = virtualPath.Substring(colon + 2)
        Dim parts = rel.Replace("\", "/").Split("/"c)
        ' A leading '/' here means the input had "://", and any further colon could name a drive,
        ' so both are refused.
        If parts.Any(Function(part) part = ".." OrElse part = ".") OrElse rel.StartsWith("/", StringComparison.Ordinal) OrElse rel.Contains(":"c) Then
            Throw New ArgumentException($"Invalid VFS path '{virtualPath}'.")
        End If
    End Sub

    Private Function Combine(mount As String, rel As String) As String
        Dim root As String = Nothing
        If Not _mounts.TryGetValue(mount, root) Then
            Throw New System.IO.DirectoryNotFoundException($"Mount '{mount}' not found")
        End If
        Dim path = System.IO.Path.GetFullPath(System.IO.Path.Combine(root, rel.Replace("/", System.IO.Path.DirectorySeparatorChar)))
        ' The trailing separator keeps a sibling such as C:\gamedata from passing as inside the
        ' root C:\game.
        Dim rootWithSeparator = System.IO.Path.TrimEndingDirectorySeparator(root) & System.IO.Path.DirectorySeparatorChar
        If Not path.StartsWith(rootWithSeparator, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("VFS path escapes its mount.")
        End If
        ' Project paths compare without case, as in packages, on a case-sensitive disk as well.
        If Not System.IO.File.Exists(path) Then
            ' Each segment is matched against the folder entries ignoring case. A segment with no
            ' match is kept literally, so an absent file yields the plain combined path and fails
            ' on open. If several entries differ only by case, the first one enumerated wins.
            path = root
            For Each part In rel.Replace("\", "/").Split("/"c)
                Dim folder = path
                path = If(System.IO.Directory.Exists(folder), System.IO.Directory.EnumerateFileSystemEntries(folder).FirstOrDefault(Function(entry) String.Equals(System.IO.Path.GetFileName(entry), part, StringComparison.OrdinalIgnoreCase)), Nothing)
                path = If(path, System.IO.Path.Combine(folder, part))
            Next
        End If
        Return path
    End Function
End Class
End Namespace
