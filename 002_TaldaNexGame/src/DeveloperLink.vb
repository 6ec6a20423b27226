' Connects a running game to developer tools chosen on the command line: a file watcher that hot
' reloads Lua scripts under a content root, and a named-pipe console whose commands run on the UI
' dispatcher. Watcher events are marshalled onto the dispatcher, collected in a pending set and
' flushed by a 250 ms debounce timer. The flush reads each file, remembers its source as an
' override and reloads it into the current combat session. Overrides are kept across sessions so
' OnRunInstalled can replay them, and results are logged through a bounded report queue.
Imports System.IO
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Rendering.DX12
Imports System.Windows.Threading


Friend NotInheritable Class DeveloperLink
    Implements IDisposable

    Private ReadOnly _dispatcher As Dispatcher
    Private ReadOnly _combat As Func(Of CombatSession)
    Private ReadOnly _report As Action(Of String)
    Private ReadOnly _contentRoot As String
    Private ReadOnly _watcher As FileSystemWatcher
    Private ReadOnly _server As DevConsoleServer
    ''' <summary>
    ''' Full paths awaiting reload; the set collapses repeated events for one file into a single
    ''' reload.
    ''' </summary>
    Private ReadOnly _pending As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _debounce As DispatcherTimer
    ''' <summary>
    ''' Latest source per proj:/ asset path, kept for replay into later sessions.
    ''' </summary>
    Private ReadOnly _overrides As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Last 20 timestamped reload messages, served by the :reloads console command.
    ''' </summary>
    Private ReadOnly _reports As New Queue(Of String)

    Public Sub New(dispatcher As Dispatcher, combat As Func(Of CombatSession), report As Action(Of String), contentRoot As String, pipeName As String)
        _dispatcher = dispatcher
        _combat = combat
        _report = report
        _debounce = New DispatcherTimer(DispatcherPriority.Background, dispatcher) With {.Interval = TimeSpan.FromMilliseconds(250)}
        AddHandler _debounce.Tick, AddressOf OnDebounce

        ' With no usable root, the watcher and _contentRoot stay Nothing, so no file events ever
        ' arrive.
        If Not String.IsNullOrWhiteSpace(contentRoot) AndAlso Directory.Exists(contentRoot) Then
            _contentRoot = Path.GetFullPath(contentRoot)
            _watcher = New FileSystemWatcher(_contentRoot, "*.lua") With {
                .IncludeSubdirectories = True,
                .NotifyFilter = NotifyFilters.FileName Or NotifyFilters.Size Or NotifyFilters.LastWrite
            }
            AddHandler _watcher.Changed, AddressOf OnFileEvent
            AddHandler _watcher.Created, AddressOf OnFileEvent
            AddHandler _watcher.Renamed, Sub(sender, e) OnFileEvent(sender, e)
            _watcher.EnableRaisingEvents = True
        End If

        If Not String.IsNullOrWhiteSpace(pipeName) Then
            ' Invoke blocks the pipe's calling thread until Execute finishes on the dispatcher, so
            ' console commands reach the session only on the UI thread.
            _server = New DevConsoleServer(pipeName, Function(code) _dispatcher.Invoke(Function() Execute(code)))
        End If
    End Sub

    ' --live-scripts <root> reloads authored scripts as their files change.
    ' --console-pipe <name> serves console commands over that named pipe.
    Public Shared Function FromCommandLine(dispatcher As Dispatcher, combat As Func(Of CombatSession), report As Action(Of String)) As DeveloperLink
        Dim args = Environment.GetCommandLineArgs()
        Dim value = Function(name As String) As String
                        Dim index = Array.IndexOf(args, name)
                        ' A flag given as the last argument has no value and counts as absent.
                        Return If(index >= 0 AndAlso index + 1 < args.Length, args(index + 1), Nothing)
                    End Function
        Dim root = value("--live-scripts")
        Dim pipe = value("--console-pipe")
        Return If(root Is Nothing AndAlso pipe Is Nothing, Nothing, New DeveloperLink(dispatcher, combat, report, root, pipe))
    End Function

    Private Function Execute(code As String) As String
        ' Colon commands are answered without a running level; any other text goes to the
        ' session's console.
        If code.Trim() = ":pix" Then Return MainWindow.RequestPixCapture()
        If code.Trim() = ":markers" Then Return String.Join(Environment.NewLine, GpuMarkers.LastFrame)
        If code.Trim() = ":reloads" Then Return If(_reports.Count = 0, "No scripts reloaded yet.", String.Join(Environment.NewLine, _reports))
        Dim session = _combat()
        Return If(session Is Nothing, "error: no level is running.", session.ExecuteConsole(code))
    End Function

    Private Sub OnFileEvent(sender As Object, e As FileSystemEventArgs)
        _dispatcher.BeginInvoke(Sub()
                                    SyncLock _pending
                                        _pending.Add(e.FullPath)
                                    End SyncLock
                                    ' Restarting the timer on every event pushes the flush to 250
                                    ' ms after the last event in a burst.
                                    _debounce.Stop()
                                    _debounce.Start()
                                End Sub)
    End Sub

    Private Sub OnDebounce(sender As Object, e As EventArgs)
        _debounce.Stop()
        Dim files() As String
        SyncLock _pending
            files = _pending.ToArray()
            _pending.Clear()
        End SyncLock

        For Each file In files
            ' For example, content\ai\boss.lua under the root becomes proj:/ai/boss.lua.
            Dim asset = "proj:/" & Path.GetRelativePath(_contentRoot, file).Replace("\"c, "/"c)
            Dim source As String = Nothing
            ' A save may briefly hold the file exclusively; retry before giving up.
            For attempt = 1 To 5
                Try
                    Using stream = New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                        Using reader = New StreamReader(stream)
                            source = reader.ReadToEnd()
                        End Using
                    End Using
                Catch ex As IOException
                    ' Up to five attempts, 40 ms apart. If all of them fail, source stays Nothing
                    ' and the file is skipped without storing an override.
                    Threading.Thread.Sleep(40)
                    Continue For
                End Try
                Exit For
            Next
            If source Is Nothing Then Continue For
            ' The override is stored even when no session is running, so the change still applies
            ' once OnRunInstalled runs.
            _overrides(asset) = source
            Apply(asset, source)
        Next
    End Sub

    Private Sub Apply(asset As String, source As String)
        Dim session = _combat()
        If session Is Nothing Then Exit Sub
        Try
            Record(session.ReloadScript(asset, source))
        Catch ex As Exception
            Record($"Reload failed for {asset}: {ex.Message}")
        End Try
    End Sub

    Private Sub Record(message As String)
        ' Drops the oldest entry first, so the queue holds at most 20.
        If _reports.Count = 20 Then _reports.Dequeue()
        _reports.Enqueue($"{DateTime.Now:HH:mm:ss} {message}")
        ' The host receives the message without the timestamp.
        _report(message)
    End Sub

    ' The running session comes and goes; hot reloaded sources follow it back in.
    Public Sub OnRunInstalled()
        For Each pair In _overrides
            Dim session = _combat()
            ' The session is fetched for each script, and replay stops if the session goes away
            ' midway. Successful reload results are not recorded here, only failures.
            If session Is Nothing Then Exit Sub
            Try
                session.ReloadScript(pair.Key, pair.Value)
            Catch ex As Exception
                Record($"Reload failed for {pair.Key}: {ex.Message}")
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _debounce.Stop()
        If _watcher IsNot Nothing Then
            ' Raising is switched off before disposal, so no further events are queued onto the
            ' dispatcher.
            _watcher.EnableRaisingEvents = False
            _watcher.Dispose()
        End If
        If _server IsNot Nothing Then _server.Dispose()
    End Sub
End Class
