Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.ECS

Namespace Core.Physics
    ''' <summary>
    ''' Tests TriggerVolumeComponent regions against the physics actors each
    ''' fixed step and publishes enter / stay / exit events. Its sole output
    ''' is events, published on the world event bus.
    ''' The system also records which open_once triggers are latched and
    ''' which doors any occupied / latched trigger wants opened, so the
    ''' engine can read them without exposing trigger component internals.
    ''' </summary>
    Public NotInheritable Class TriggerSystem
        Private ReadOnly _world As ECS.World
        Private ReadOnly _physics As PhysicsSession
        Private ReadOnly _actors As New List(Of PhysicsActor)()
        Private ReadOnly _previousBodies As New Dictionary(Of UInteger, ActorBody)()
        Private _contacts As New Dictionary(Of (UInteger, UInteger), PhysicsActorKind)()
        Private _nextContacts As New Dictionary(Of (UInteger, UInteger), PhysicsActorKind)()
        Private ReadOnly _events As New List(Of TriggerOverlapEvent)()
        Private ReadOnly _volumes As New List(Of (Entity, TriggerVolumeComponent))()
        Private ReadOnly _openDoors As New HashSet(Of UInteger)()
        ' Per-volume bounds from the previous step. A volume only arms its
        ' swept detector once its bounds stayed unmoved between two
        ' consecutive steps; only actors whose body transforms moved through
        ' it are caught by the sweep.
        Private ReadOnly _previousVolumes As New Dictionary(Of UInteger, ActorBody)()

        Public Sub New(ByVal world As ECS.World, ByVal physics As PhysicsSession)
            _world = world
            _physics = physics
            ' Capture the current overlaps as a baseline and don't fire retro
            ' events on the first step. Without this, an actor that spawns
            ' already inside a region (a player near a trigger on load, a
            ' checkpoint placed where the player stands) fires a spontaneous
            ' enter.
            physics.SnapshotActors(_actors, PhysicsActorKind.All)
            SavePreviousBodies()
            For Each pair In world.Query(Of TriggerVolumeComponent)()
                ' These bounds let a volume that sat still since construction arm its sweep on the
                ' first Advance.
                _previousVolumes(pair.Item1.Id) = TriggerGeometry.Bounds(
                    world.GetComponent(Of TransformComponent)(pair.Item1), pair.Item2)
                Dim baselineFilter As PhysicsActorKind = TriggerGeometry.Filter(pair.Item2.Actors)
                For Each actor In _actors
                    If (baselineFilter And actor.Kind) <> 0 AndAlso
                       TriggerGeometry.Overlaps(_previousVolumes(pair.Item1.Id), actor.Body) Then
                        _contacts((pair.Item1.Id, actor.Entity.Id)) = actor.Kind
                    End If
                Next
            Next
        End Sub

        ''' <summary>Whether the trigger owning door <paramref name="id"/> wants
        ''' it open this step. Valid after Advance(); reset at the next one.
        ''' </summary>
        Public Function WantsDoorOpen(ByVal id As UInteger) As Boolean
            ' The id is a trigger's DoorId, not the trigger entity's id.
            Return _openDoors.Contains(id)
        End Function

        ''' <summary>Whether any physics actor overlaps the given body —
        ''' used to hold a door open while something is in the doorway.</summary>
        Public Function DoorwayOccupied(ByVal body As ActorBody) As Boolean
            ' All actors from the last snapshot are checked, whatever their kind, regardless of
            ' any trigger filter.
            Return _actors.Any(Function(actor) TriggerGeometry.Overlaps(body, actor.Body))
        End Function

        Private Sub SavePreviousBodies()
            _previousBodies.Clear()
            For Each actor In _actors
                _previousBodies(actor.Entity.Id) = actor.Body
            Next
        End Sub

        ''' <summary>
        ''' Returns True when any trigger's occupant count or latch changed this step.
        ''' Entry is enter/re-enter of an actor not in contact in the previous step;
        ''' a volume whose bounds sat still a full step lets its swept detector
        ''' catch actors the body transforms pushed through it. Such swept
        ''' entries are emitted as same-step enter/exit pairs, and only once the
        ''' trigger system has a baseline for the volume.
        ''' </summary>
        Public Function Advance() As Boolean
            _physics.SnapshotActors(_actors, PhysicsActorKind.All)
            _events.Clear()
            _nextContacts.Clear()
            _volumes.Clear()
            _openDoors.Clear()

            Dim openOnceLatched As Boolean = False
            For Each pair In _world.Query(Of TriggerVolumeComponent)()
                _volumes.Add(pair)
            Next
            ' Sorting by entity id keeps volume processing independent of query order.
            _volumes.Sort(Function(a, b) a.Item1.Id.CompareTo(b.Item1.Id))
            For Each pair In _volumes
                Dim transform As TransformComponent = Nothing
                Dim state As TriggerStateComponent = Nothing
                If Not _world.TryGetComponent(Of TransformComponent)(pair.Item1, transform) OrElse
                   Not _world.TryGetComponent(Of TriggerStateComponent)(pair.Item1, state) Then Continue For

                Dim bounds As ActorBody = TriggerGeometry.Bounds(transform, pair.Item2)
                Dim occupants As Integer = 0
                Dim latched As Boolean = False
                ' The volume stayed put since the previous step, so the swept
                ' detector is armed.
                Dim previousVolume As ActorBody = Nothing
                Dim stable As Boolean =
                    _previousVolumes.TryGetValue(pair.Item1.Id, previousVolume) AndAlso
                    TriggerGeometry.SameBounds(previousVolume, bounds)
                Dim filter As PhysicsActorKind = TriggerGeometry.Filter(pair.Item2.Actors)

                For Each actor In _actors
                    If (filter And actor.Kind) = 0 Then Continue For
                    Dim key As (UInteger, UInteger) = (pair.Item1.Id, actor.Entity.Id)
                    If TriggerGeometry.Overlaps(bounds, actor.Body) Then
                        occupants += 1
                        ' Add throws if the same (volume, actor) key comes up twice, so each actor
                        ' entity must appear only once in the snapshot.
                        _nextContacts.Add(key, actor.Kind)
                        Dim phase As TriggerPhase =
                            If(_contacts.ContainsKey(key), TriggerPhase.Stay, TriggerPhase.Enter)
                        _events.Add(New TriggerOverlapEvent(pair.Item1, actor.Entity, actor.Kind, phase))
                        ' Only a fresh enter latches; a stay never does.
                        latched = latched OrElse phase = TriggerPhase.Enter
                    ElseIf stable AndAlso Not _contacts.ContainsKey(key) Then

                        Dim previousBody As ActorBody = Nothing
                        ' An actor with no body from the previous step, such as one that just
                        ' spawned, is never swept.
                        If _previousBodies.TryGetValue(actor.Entity.Id, previousBody) AndAlso
                           TriggerGeometry.Crosses(bounds, previousBody, actor.Body) Then

                            _events.Add(New TriggerOverlapEvent(pair.Item1, actor.Entity, actor.Kind, TriggerPhase.Enter))
                            _events.Add(New TriggerOverlapEvent(pair.Item1, actor.Entity, actor.Kind, TriggerPhase.Exit))
                            latched = True
                        End If
                    End If
                Next

                Dim wasLatched As Boolean = state.Latched
                ' The latch is only ever set here, never cleared, so an open_once door stays
                ' wanted on every later step.
                If pair.Item2.Mode = TriggerMode.OpenOnce AndAlso latched Then state.Latched = True
                ' Any change in occupant count or latch on any volume makes Advance return True.
                If state.OccupantCount <> occupants OrElse wasLatched <> state.Latched Then openOnceLatched = True

                state.OccupantCount = occupants
                ' A door with a DoorId is wired to this trigger: open it for
                ' one_shot while occupied, for open_once once latched.
                If pair.Item2.DoorId <> 0UI Then
                    If If(pair.Item2.Mode = TriggerMode.OpenOnce, state.Latched, occupants > 0) Then _openDoors.Add(pair.Item2.DoorId)
                End If
            Next
            ' Any contact not re-confirmed this step gets an exit, using the kind stored with it.
            ' This also covers volumes skipped for a missing transform or state and actors no
            ' longer passing the filter.
            For Each contact In _contacts
                If Not _nextContacts.ContainsKey(contact.Key) Then _events.Add(New TriggerOverlapEvent(New Entity(contact.Key.Item1), New Entity(contact.Key.Item2), contact.Value, TriggerPhase.Exit))
            Next

            ' Swapping the two dictionaries reuses them instead of allocating; the old contact set
            ' now sits in _nextContacts and is cleared at the start of the next Advance.
            Dim scheduled As Dictionary(Of (UInteger, UInteger), PhysicsActorKind) = _contacts
            _contacts = _nextContacts
            _nextContacts = scheduled
            SavePreviousBodies()

            ' Baselines are rebuilt only for volumes seen this step. A volume added now is first
            ' armed for the sweep on the step after next.
            _previousVolumes.Clear()
            For Each pair In _volumes
                Dim transform As TransformComponent = Nothing
                If _world.TryGetComponent(Of TransformComponent)(pair.Item1, transform) Then
                    _previousVolumes(pair.Item1.Id) = TriggerGeometry.Bounds(transform, pair.Item2)
                End If
            Next
            ' The full key makes event order deterministic. For example, actor 5 swept through
            ' volume 3 yields (3,5,Enter) and (3,5,Exit), ahead of any event for volume 7. Ties on
            ' trigger and actor fall back to the TriggerPhase values.
            _events.Sort(Function(a, b)
                             Dim compared As Integer = a.Trigger.Id.CompareTo(b.Trigger.Id)
                             If compared = 0 Then compared = a.Other.Id.CompareTo(b.Other.Id)
                             If compared = 0 Then compared = a.Phase.CompareTo(b.Phase)
                             Return compared
                         End Function)

            ' Publish into the world event bus.
            For Each evt In _events
                _world.Events.Publish(evt)
            Next

            Return openOnceLatched
        End Function
    End Class
End Namespace
