Namespace Core.Events

''' <summary>
''' A tiny typed publish/subscribe bus. Anyone can react to anything inside the engine by
''' subscribing to an event type. Subscribing returns an IDisposable so it is easy to
''' unsubscribe. Synchronous and publish-order deterministic.
''' </summary>
''' <remarks>
''' The World exposes one of these (world.Events).
''' </remarks>
Public NotInheritable Class EventBus

    ''' <summary>One registered handler. IDisposable to unsubscribe.</summary>
    Private NotInheritable Class Subscription
        Implements IDisposable
        Private ReadOnly _owner As EventBus
        Private _disposed As Integer

        Public ReadOnly EventType As Type
        Public ReadOnly Handler As [Delegate]

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return Threading.Volatile.Read(_disposed) <> 0
            End Get
        End Property

        Public Sub New(owner As EventBus, eventType As Type, handler As [Delegate])
            _owner = owner
            Me.EventType = eventType
            Me.Handler = handler
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Exchange makes Dispose idempotent, so only the first call removes the subscription.
            If Threading.Interlocked.Exchange(_disposed, 1) = 0 Then
                _owner.Remove(Me)
            End If
        End Sub
    End Class

    Private ReadOnly _gate As Object = New Object()
    Private ReadOnly _handlers As New Dictionary(Of Type, Subscription())()

    ''' <summary>
    ''' Subscribe a handler for an event type. Returns an IDisposable you can dispose to
    ''' unsubscribe. Subscriptions are copy-on-write so concurrent Publish calls see immutable order.
    ''' </summary>
    Public Function Subscribe(Of T)(handler As Action(Of T)) As IDisposable
        ArgumentNullException.ThrowIfNull(handler, NameOf(handler))
        Dim entry As New Subscription(Me, GetType(T), handler)
        SyncLock _gate
            Dim existing As Subscription() = Nothing
            If Not _handlers.TryGetValue(GetType(T), existing) Then
                existing = Array.Empty(Of Subscription)()
            End If
            ' A new array is built on every change, so a snapshot held by Publish never changes
            ' and handlers run in subscription order.
            _handlers(GetType(T)) = existing.Append(entry).ToArray()
        End SyncLock
        Return entry
    End Function

    ''' <summary>Publish a value to every live subscriber of type T.</summary>
    Public Sub Publish(Of T)(evt As T)
        Dim snapshot As Subscription() = Nothing
        SyncLock _gate
            ' Only the array reference is read under the lock. Handlers run outside it, so they
            ' may subscribe, unsubscribe or publish.
            If Not _handlers.TryGetValue(GetType(T), snapshot) Then
                Return
            End If
        End SyncLock

        For Each entry In snapshot
            ' A subscription disposed during this publish is skipped; one added during it is first
            ' called on the next publish.
            If Not entry.IsDisposed Then
                ' Dispatch keys on the exact type T, so Publish(Of Base) never reaches
                ' Subscribe(Of Derived). A handler exception stops the remaining handlers.
                CType(entry.Handler, Action(Of T)).Invoke(evt)
            End If
        Next
    End Sub

    Private Sub Remove(entry As Subscription)
        SyncLock _gate
            Dim existing As Subscription() = Nothing
            If Not _handlers.TryGetValue(entry.EventType, existing) Then
                Return
            End If
            Dim remaining = existing.Where(Function(item) item IsNot entry).ToArray()
            ' The type key is removed once its last handler is gone.
            If remaining.Length = 0 Then
                _handlers.Remove(entry.EventType)
            Else
                _handlers(entry.EventType) = remaining
            End If
        End SyncLock
    End Sub

End Class

End Namespace
