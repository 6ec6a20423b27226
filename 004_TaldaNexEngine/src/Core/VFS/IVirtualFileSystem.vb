' Declares a virtual file system contract that mounts names onto paths, opens virtual paths as
' readable streams, checks whether a path exists and enumerates a mount's entries.
Imports System.IO

Namespace Core.VFS
    ''' <summary>Resolves virtual mount paths to readable streams.</summary>
    Public Interface IVirtualFileSystem
        Sub Mount(name As String, path As String)
        Sub Unmount(name As String)
        Function OpenRead(virtualPath As String) As Stream
        Function Exists(virtualPath As String) As Boolean
        Function Enumerate(mount As String) As IEnumerable(Of String)
    End Interface
End Namespace
