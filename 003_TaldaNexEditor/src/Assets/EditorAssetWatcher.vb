' Watches an asset folder tree on disk and keeps an asset registry in step with it, turning each
' physical path into a virtual path of the form alias:/relative/path. Created or modified files
' are reloaded and renamed files are unloaded under their old path, then listeners hear of it
' through AssetChanged or AssetRenamed. FileSystemWatcher raises its events on background threads,
' so these events do not arrive on the UI thread.
Imports System.IO

Namespace Assets
    Public Class EditorAssetWatcher
        Implements IDisposable

        Private ReadOnly _watcher As FileSystemWatcher
        Private ReadOnly _registry As Engine.Core.Assets.SimpleAssetRegistry
        Private ReadOnly _rootAlias As String


        Public Event AssetChanged(vfsPath As String)
        Public Event AssetRenamed(oldVfs As String, newVfs As String)

        Public Sub New(rootPhysicalPath As String, rootAlias As String, registry As Engine.Core.Assets.SimpleAssetRegistry)
            _rootAlias = rootAlias
            _registry = registry

            _watcher = New FileSystemWatcher(rootPhysicalPath) With {
                .IncludeSubdirectories = True,
                .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.LastWrite
            }

            AddHandler _watcher.Changed, AddressOf OnChanged
            ' New files go through the same handler as edits, so they are loaded into the registry
            ' as soon as they appear.
            AddHandler _watcher.Created, AddressOf OnChanged
            AddHandler _watcher.Renamed, AddressOf OnRenamed

            _watcher.EnableRaisingEvents = True
        End Sub

        Private Sub OnChanged(sender As Object, e As FileSystemEventArgs)
            Try
                ' For example, root C:\proj\Assets, file C:\proj\Assets\tex\a.png and alias game
                ' give tex/a.png and then game:/tex/a.png.
                Dim rel = System.IO.Path.GetRelativePath(_watcher.Path, e.FullPath).Replace("\", "/")
                Dim vfs = $"{_rootAlias}:/" & rel
                _registry.Reload(vfs)

                Logging.EditorLog.Append($"Reloaded: {vfs}")
                RaiseEvent AssetChanged(vfs)
            Catch
                ' ignore file-lock races
            End Try
        End Sub

        Private Sub OnRenamed(sender As Object, e As RenamedEventArgs)
            Try
                Dim oldVfs = $"{_rootAlias}:/" & System.IO.Path.GetRelativePath(_watcher.Path, e.OldFullPath).Replace("\", "/")
                Dim newVfs = $"{_rootAlias}:/" & System.IO.Path.GetRelativePath(_watcher.Path, e.FullPath).Replace("\", "/")
                ' Only the old path is unloaded here; nothing is loaded under the new path.
                _registry.Unload(oldVfs)

                Logging.EditorLog.Append($"Unloaded: {oldVfs} -> {newVfs}")
                RaiseEvent AssetRenamed(oldVfs, newVfs)
            Catch ex As Exception
                Logging.EditorLog.Append($"Rename failed: {e.OldFullPath} -> {e.FullPath}: {ex.Message}")
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Raising is switched off before disposal so that no further callbacks run against a
            ' watcher that is being torn down.
            _watcher.EnableRaisingEvents = False
            _watcher.Dispose()

        End Sub

    End Class

End Namespace
