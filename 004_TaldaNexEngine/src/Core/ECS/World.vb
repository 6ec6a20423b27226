Imports System.Collections.Concurrent

Namespace Core.ECS

''' <summary>
''' ECS-lite: a Dictionary of components, nothing else. No archetypes, no chunks.
''' Component storage is a ConcurrentDictionary and id allocation is locked, so concurrent
''' reads and writes are safe.
''' </summary>
Public Class World

    ''' <summary>Typed event bus shared by the engine and subsystems.</summary>
    Public ReadOnly Property Events As New Core.Events.EventBus()

    Private _nextId As UInteger
    Private ReadOnly _idLock As New Object()
    Private ReadOnly _allocatedIds As New HashSet(Of UInteger)()

    ' Component type -> dictionary of entity id -> boxed component.
    Private ReadOnly _components As New ConcurrentDictionary(Of Type, ConcurrentDictionary(Of UInteger, Object))

    Public Function CreateEntity() As Entity
        SyncLock _idLock
            ' Id 0 is never issued, because the counter is incremented before use.
            If _nextId = UInteger.MaxValue Then
                Throw New OverflowException("Entity IDs exhausted.")
            End If
            _nextId += 1UI
            ' _nextId only increases, so an automatic id never collides with an allocated one.
            _allocatedIds.Add(_nextId)
            Return New Entity(_nextId)
        End SyncLock
    End Function

    ''' <summary>Create/import a durable entity with an explicit id, advancing the internal allocator.</summary>
    Public Function CreateEntity(id As UInteger) As Entity
        If id = 0UI Then
            Throw New ArgumentOutOfRangeException(NameOf(id))
        End If
        SyncLock _idLock
            If Not _allocatedIds.Add(id) Then
                Throw New InvalidOperationException($"Entity ID {id} already exists.")
            End If
            ' Raising the counter keeps automatic ids above imported ones; for example, importing
            ' 500 makes the next CreateEntity return 501.
            If id > _nextId Then _nextId = id
            Return New Entity(id)
        End SyncLock
    End Function

    ''' <summary>Remove an entity id and all of its components.</summary>
    Public Sub RemoveEntity(e As Entity)
        SyncLock _idLock
            ' A removed id can be imported again but is never reissued automatically.
            _allocatedIds.Remove(e.Id)
        End SyncLock
        For Each bucket In _components.Values
            Dim ignored As Object = Nothing
            bucket.TryRemove(e.Id, ignored)
        Next
    End Sub

    ''' <summary>Attach a component to an entity (last one wins).</summary>
    Public Sub AddComponent(Of T)(e As Entity, component As T)
        Dim componentType = GetType(T)
        ' Storage is keyed by the static type T, so a subclass instance added as T is stored under
        ' T.
        Dim bucket = _components.GetOrAdd(componentType, New ConcurrentDictionary(Of UInteger, Object)())
        ' A second add for the same entity and T replaces the first.
        bucket(e.Id) = component
    End Sub

    ''' <summary>Returns True if the entity has a component of type T.</summary>
    Public Function HasComponent(Of T)(e As Entity) As Boolean
        Dim componentType = GetType(T)
        Dim bucket As ConcurrentDictionary(Of UInteger, Object) = Nothing
        If Not _components.TryGetValue(componentType, bucket) Then Return False
        ' This counts a stored Nothing or subclass instance, both of which TryGetComponent reports
        ' as absent.
        Return bucket.ContainsKey(e.Id)
    End Function

    ''' <summary>Try to read a component off an entity.</summary>
    Public Function TryGetComponent(Of T)(e As Entity, ByRef result As T) As Boolean
        Dim componentType = GetType(T)
        Dim bucket As ConcurrentDictionary(Of UInteger, Object) = Nothing
        If Not _components.TryGetValue(componentType, bucket) Then Return False
        Dim value As Object = Nothing
        ' A value matches only when its runtime type is exactly T; Nothing and subclasses read as
        ' absent.
        If bucket.TryGetValue(e.Id, value) AndAlso value IsNot Nothing AndAlso value.GetType() Is GetType(T) Then
            result = CType(value, T)
            Return True
        End If
        Return False
    End Function

    ''' <summary>Get a component or throw. Use TryGetComponent when it might be missing.</summary>
    Public Function GetComponent(Of T)(e As Entity) As T
        Dim result As T = Nothing
        If Not TryGetComponent(Of T)(e, result) Then
            Throw New KeyNotFoundException($"Component {GetType(T).Name} not found on {e}")
        End If
        Return result
    End Function

    ''' <summary>Remove a component type from an entity.</summary>
    Public Sub RemoveComponent(Of T)(e As Entity)
        Dim componentType = GetType(T)
        Dim bucket As ConcurrentDictionary(Of UInteger, Object) = Nothing
        If _components.TryGetValue(componentType, bucket) Then
            Dim ignored As Object = Nothing
            bucket.TryRemove(e.Id, ignored)
        End If
    End Sub

    ''' <summary>
    ''' Iterate every entity that owns a T: Query(Of T)().
    ''' Each tuple is (Entity, T). Safe to mutate during iteration.
    ''' </summary>
    Public Iterator Function Query(Of T)() As IEnumerable(Of (Entity As Entity, Component As T))
        Dim componentType = GetType(T)
        Dim bucket As ConcurrentDictionary(Of UInteger, Object) = Nothing
        If Not _components.TryGetValue(componentType, bucket) Then Exit Function
        ' Enumerating a ConcurrentDictionary does not throw on concurrent changes, but it is not a
        ' snapshot and its order is unspecified.
        For Each kvp In bucket
            Dim value As Object = kvp.Value
            If value Is Nothing OrElse value.GetType() IsNot GetType(T) Then Continue For
            Yield (New Entity(kvp.Key), CType(value, T))
        Next
    End Function

End Class
End Namespace
