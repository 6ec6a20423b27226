Imports System.IO
Imports System.Threading

Namespace Rendering.DX12
    ''' <summary>Bounded, thread safe diagnostic sink: traces are dropped without a single
    ''' lock once the line budget is spent so a hot per frame path cannot stall the GPU loop.</summary>
    Friend Module RenderDiagnostics
        Private Const MaximumLines = 400
        Private ReadOnly LogPath As String = Path.Combine(Path.GetTempPath(), "TaldaNex_GridDiag.log")
        Private ReadOnly Gate As New Object()
        Private _lines As Integer, _fileDisabled As Boolean

        Friend Sub Write(tag As String, message As String)
            ' Counting happens before the lock, so calls past the budget return without
            ' contention.
            If Interlocked.Increment(_lines) > MaximumLines Then Return
            Dim stamp = $"[{Date.Now:HH:mm:ss.fff}] {If(String.IsNullOrEmpty(tag), "", "[" & tag & "] ")}{message}"
            SyncLock Gate
                If _fileDisabled Then Return
                Try
                    ' A new handle per line, shared for read and delete, so the log can be viewed
                    ' or removed while the engine runs.
                    Using stream = New FileStream(LogPath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite Or FileShare.Delete)
                        Using writer = New StreamWriter(stream)
                            writer.WriteLine(stamp)
                        End Using
                    End Using
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    ' The first IO or access failure turns off file output for the rest of the
                    ' process; other exceptions propagate.
                    _fileDisabled = True
                End Try
            End SyncLock
        End Sub
    End Module
End Namespace
