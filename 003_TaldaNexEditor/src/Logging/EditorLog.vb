Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Serilog.Core
Imports Serilog.Events

Namespace Logging
''' <summary>
''' Bridge between Serilog and the editor's in-app log console.
''' </summary>
''' <remarks>
''' Serilog is a shared ambient logger, so it may be written to from any thread. WPF
''' collections and controls may only be touched by their own UI thread. This bridge therefore writes
''' through Serilog; a ListBox sink owned by the editor composition root forwards the rendered line to
''' [EditorLog]. This module marshals the line to the UI thread with exactly one Dispatcher invocation
''' scheduled at a time, regardless of how many lines were logged.
''' 
''' The console is deliberately a singleton UI surface. Attaching a new listbox replaces log output; it
''' should not start writing through multiple old and new consoles simultaneously.
''' </remarks>
Public Module EditorLog
    Private Const MaximumLines As Integer = 2000
    Private ReadOnly _pending As New ConcurrentQueue(Of String)
    ''' <summary>
    ''' Only the latest Attach is used, and lines appended before any Attach are dropped.
    ''' </summary>
    Private _append As Action(Of String)
    ''' <summary>
    ''' 1 while a Background flush is queued, 0 otherwise.
    ''' </summary>
    Private _flushScheduled As Integer

    ''' <summary>Connects the current console target. Safe to call again after close/re-open.</summary>
    Public Sub Attach(target As ListBox)
        ' ListBoxItems are mutable visuals and cannot be shared between panels. Serilog may emit anytime,
        ' on any thread; UI mutations stay on [target.Dispatcher] and are coalesced by [_flushScheduled].
        _append = Sub(msg As String)
                      _pending.Enqueue(msg)
                      ' On the UI thread this flushes at once, which also drains lines queued by
                      ' other threads.
                      If target.Dispatcher.CheckAccess() Then
                          Flush(target)
                          Return
                      End If

                      ' Only the caller that flips 0 to 1 queues a flush, and later callers rely
                      ' on that flush to drain their lines.
                      If Interlocked.Exchange(_flushScheduled, 1) = 0 Then
                          target.Dispatcher.BeginInvoke(
                          Sub() Flush(target),
                          DispatcherPriority.Background)
                      End If
                  End Sub
    End Sub

    Private Sub Flush(target As ListBox)
        ' Cleared before draining, so a line enqueued after the loop ends schedules a new flush.
        Interlocked.Exchange(_flushScheduled, 0)
        Dim scrollTo As String = Nothing
        Dim item As String = Nothing
        While _pending.TryDequeue(item)
            target.Items.Add(item)
            scrollTo = item
        End While

        ' Trims the oldest lines after the batch. For example, 1998 lines plus 5 new ones leaves
        ' 2000 after removing 3.
        While target.Items.Count > MaximumLines
            target.Items.RemoveAt(0)
        End While
        If scrollTo IsNot Nothing Then target.ScrollIntoView(scrollTo)

    End Sub

    Friend Sub Append(msg As String)
        _append?.Invoke(msg)
    End Sub
End Module

''' <summary>Serilog sink that forwards rendered records to the attached listbox.</summary>
Public Class SerilogListBoxSink
    Implements ILogEventSink

    Public Sub Emit(logEvent As LogEvent) Implements ILogEventSink.Emit
        Dim msg = logEvent.RenderMessage()
        ' Renders e.g. "[14:03:07 Information] Build started" with the event's own 24-hour
        ' timestamp.
        EditorLog.Append($"[{logEvent.Timestamp:HH:mm:ss} {logEvent.Level}] {msg}")
    End Sub
End Class
End Namespace
