' Runs queued actions on a fixed set of background threads and lets the caller wait for them to
' finish. Schedule raises a pending counter, enqueues the action and signals a worker. Each worker
' dequeues, runs the job, records any exception, and sets the idle event when the counter drops to
' zero. Flush waits on that state and then throws the gathered failures as one AggregateException.
' StopWorkers flushes first, then clears the running flag and joins every thread, and after that
' Schedule throws.
Namespace Core.Jobs

''' <summary>
''' A tiny portable job system. Jobs run on background worker threads; Flush waits for every
''' scheduled job and rethrows collected failures, StopWorkers drains the queue and joins the workers.
''' </summary>
Public Class SimpleJobSystem
    Implements IJobSystem

    Private ReadOnly _queue As New Collections.Concurrent.ConcurrentQueue(Of Action)
    Private ReadOnly _signal As New Threading.AutoResetEvent(False)
    Private ReadOnly _idle As New Threading.ManualResetEventSlim(True)
    Private ReadOnly _errors As New Collections.Concurrent.ConcurrentQueue(Of Exception)
    Private ReadOnly _workers As Threading.Thread()
    Private _running As Integer = 1
    Private _pending As Integer

    Public Sub New(Optional workers As Integer = 0)
        ' Zero or a negative number means one fewer than the processor count, with a minimum of
        ' one; for example, 8 processors give 7 workers.
        Dim count = If(workers <= 0, Math.Max(1, Environment.ProcessorCount - 1), workers)
        _workers = Enumerable.Range(0, count).Select(Function(i)
                                                         ' Background threads do not keep the process alive
                                                         ' if StopWorkers is never called.
                                                         Dim workerThread As New Threading.Thread(AddressOf Me.Worker) With {
                                                             .IsBackground = True, .Name = $"JobWorker{i}"}
                                                         workerThread.Start()
                                                         Return workerThread
                                                     End Function).ToArray()
    End Sub

    Private Sub Worker()
        While Threading.Volatile.Read(_running) = 1
            Dim job As Action = Nothing
            If _queue.TryDequeue(job) Then
                Try
                    job()
                Catch ex As Exception
                    ' A failing job does not stop the worker; its exception waits in the queue
                    ' until the next Flush.
                    _errors.Enqueue(ex)
                Finally
                    If Threading.Interlocked.Decrement(_pending) = 0 Then
                        _idle.Set()
                    End If
                End Try
            Else
                ' An AutoResetEvent releases one waiter per Set, so the 5 ms timeout makes idle
                ' workers recheck the queue and the running flag even when they miss a signal.
                _signal.WaitOne(5)
            End If
        End While
    End Sub

    Public Sub Schedule(action As Action) Implements IJobSystem.Schedule
        If action Is Nothing Then
            Throw New ArgumentNullException(NameOf(action))
        End If
        If Threading.Volatile.Read(_running) = 0 Then
            Throw New InvalidOperationException("Job system has stopped.")
        End If
        ' Idle is reset before pending rises, so a concurrent Flush cannot treat a counted job as
        ' finished.
        _idle.Reset()
        Threading.Interlocked.Increment(_pending)
        _queue.Enqueue(action)
        _signal.Set()
    End Sub

    Public Sub Schedule(Of T)(action As Action(Of T), state As T) Implements IJobSystem.Schedule
        If action Is Nothing Then
            Throw New ArgumentNullException(NameOf(action))
        End If
        ' The state is captured in a closure, and the closure goes through the plain overload with
        ' its checks.
        Schedule(Sub() action(state))
    End Sub

    Public Sub Flush() Implements IJobSystem.Flush
        ' This loops because idle can be set while a new Schedule is raising pending again.
        While Threading.Volatile.Read(_pending) <> 0
            _idle.Wait()
        End While
        Dim failures As New List(Of Exception)
        Dim failure As Exception = Nothing
        While _errors.TryDequeue(failure)
            failures.Add(failure)
        End While
        If failures.Count > 0 Then
            Throw New AggregateException(failures)
        End If
    End Sub

    Public Sub StopWorkers()
        Flush()
        ' The running flag is cleared only after Flush, so queued jobs finish before the workers
        ' exit.
        Threading.Volatile.Write(_running, 0)
        For Each workerThread In _workers
            ' One Set per worker wakes each waiting thread so the joins do not wait out the poll
            ' timeout.
            _signal.Set()
        Next
        For Each workerThread In _workers
            workerThread.Join()
        Next
    End Sub
End Class

End Namespace
