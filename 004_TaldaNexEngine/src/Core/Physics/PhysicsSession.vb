' Mirrors an ECS world and a tile grid into a Bepu rigid-body simulation and writes the results
' back to component transforms. The constructor builds static terrain from the grid layers, one
' body per rigid-body entity, moving-platform records and a kinematic player box. Advance then
' resyncs doors, enemies and the player, turns queued player pushes into velocity changes, and
' runs fixed 1/60 s steps; each step moves the platforms, steps Bepu, pins the platforms to their
' paths and grounds the player. Coordinates are converted throughout: ECS X and Y are horizontal
' and Pz sits 0.5 below an actor's feet, while Bepu uses Y as up, so feet height f and body height
' h map to a Bepu center at f + h / 2. The player controller reads ground through ProbeGround and
' reports blocked moves through QueuePush; both are wired in the constructor and unwired in
' Dispose.
Imports BepuPhysics
Imports BepuPhysics.Collidables
Imports BepuUtilities
Imports BepuUtilities.Memory
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Physics
Imports System.Numerics

Namespace Core.Physics
  ''' <summary>Connects an ECS world and a grid to a Bepu simulation.</summary>
  Public NotInheritable Class PhysicsSession
    Implements IDisposable

    ''' <summary>Fixed physics resolution used when advancing simulation time.</summary>
    Private Const FixedStep As Single = 1.0F / 60.0F

    ''' <summary>Buffer pool shared by the simulation for the session duration.</summary>
    Private ReadOnly _pool As New BufferPool(128 * 1024, 16)

    ''' <summary>Rigid-body simulation containing static and dynamic actors.</summary>
    Private ReadOnly _simulation As Simulation

    ''' <summary>ECS world whose transforms receive simulation results.</summary>
    Private ReadOnly _world As ECS.World

    ''' <summary>Grid used to derive static collision blocks.</summary>
    Private ReadOnly _map As GridMap

    ''' <summary>Player controller repositioned after simulation.</summary>
    Private ReadOnly _player As GridPlayerController

    ''' <summary>Entity identifier registered to the player's kinematic body.</summary>
    Private ReadOnly _playerEntityId As UInteger

    ''' <summary>Dynamic rigid-body handles keyed by entity identifier.</summary>
    Private ReadOnly _boxes As New Dictionary(Of UInteger, BodyHandle)

    ''' <summary>Open-door blocker handles keyed by entity identifier.</summary>
    Private ReadOnly _doors As New Dictionary(Of UInteger, BodyHandle)

    ''' <summary>Live enemy character-blocker handles keyed by entity identifier.</summary>
    Private ReadOnly _characters As New Dictionary(Of UInteger, BodyHandle)

    ''' <summary>Player pushes requested earlier in the current update.</summary>
    Private ReadOnly _pushes As New Dictionary(Of UInteger, Vector2)

    ''' <summary>Mutable moving-platform position and travel state.</summary>
    Private Class PlatformMotion
      ''' <summary>Platform entity referenced by settings and transform.</summary>
      Public Entity As Entity
      ''' <summary>Authored world position at normalized progress zero.</summary>
      Public Origin As Vector3
      ''' <summary>Author-owned travel parameters.</summary>
      Public Settings As MovingPlatformComponent
      ''' <summary>State advanced by the physics session.</summary>
      Public State As MovingPlatformStateComponent
    End Class

    ''' <summary>Platform behaviors advanced before every physics step.</summary>
    Private ReadOnly _platforms As New List(Of PlatformMotion)

    ''' <summary>One reusable Bepu shape per renderer/reference size.</summary>
    Private ReadOnly _shapes As New Dictionary(Of (Single, Single, Single), TypedIndex)

    ''' <summary>Lowest playable elevation. Actors falling beneath it are stopped and released.</summary>
    Private ReadOnly _minimumFeet As Single

    ''' <summary>Latest enabled collider bounds for fast spatial collision checks.</summary>
    Private _bounds() As ActorBody = Array.Empty(Of ActorBody)()

    ''' <summary>Player rigid-body handle.</summary>
    Private ReadOnly _playerHandle As BodyHandle

    ''' <summary>Whether any platform instance produced actual motion during the current update.</summary>
    Private _platformMoved As Boolean

    ''' <summary>Actors were added or removed during the current update.</summary>
    Private _actorsChanged As Boolean

    ''' <summary>Entity identifiers whose rigid-body components disappeared during synchronization.</summary>
    Private ReadOnly _removedActors As New List(Of UInteger)

    ''' <summary>Simulation time not yet consumed by fixed steps.</summary>
    Private _remaining As Double

    ''' <summary>Enumerates every live rigid-body actor once without allocating a component snapshot.</summary>
    Public Sub SnapshotActors(results As List(Of PhysicsActor),
                               Optional kinds As PhysicsActorKind = PhysicsActorKind.All)

      ObjectDisposedException.ThrowIf(_disposed, Me)
      ArgumentNullException.ThrowIfNull(results, NameOf(results))

      ' The list is cleared and refilled, so callers can reuse one instance across frames. Entries
      ' are built from component data, not from live simulation poses.
      results.Clear()
      Dim entityHealth As HealthComponent = Nothing

      ' The player is listed only when an entity id was supplied at construction and that entity
      ' has a HealthComponent with Current above zero. Its box comes from the controller through
      ' PlayerBody, not from the ECS transform.
      If (kinds And PhysicsActorKind.Player) <> 0 AndAlso
         _playerEntityId <> 0UI AndAlso
         _world.TryGetComponent(New Entity(_playerEntityId), entityHealth) AndAlso
         entityHealth.Current > 0.0F Then
        Dim body As ActorBody = PlayerBody()
        body.EntityId = _playerEntityId
        results.Add(New PhysicsActor With {
          .Entity = New Entity(_playerEntityId),
          .Kind = PhysicsActorKind.Player,
          .Body = body})
      End If

      ' Enemy volumes are rebuilt from transforms on each call, the same way SyncActors places
      ' blockers. Feet sit 0.5 above Pz, the radius scales by the larger of Sx and Sz, and the
      ' height scales by Sy. An enemy without a HealthComponent, or with health at or below zero,
      ' is skipped.
      If (kinds And PhysicsActorKind.Enemy) <> 0 Then
        For Each enemy In _world.Query(Of EnemyComponent)()
          If _world.TryGetComponent(enemy.Item1, entityHealth) AndAlso
             Not (entityHealth.Current <= 0.0F) Then
            Dim transform As TransformComponent = Nothing

            If _world.TryGetComponent(enemy.Item1, transform) Then
              results.Add(New PhysicsActor With {
                .Entity = enemy.Item1,
                .Kind = PhysicsActorKind.Enemy,
                .Body = New ActorBody With {
                  .EntityId = enemy.Item1.Id,
                  .X = transform.Px,
                  .Y = transform.Py,
                  .Feet = transform.Pz + 0.5F,
                  .Radius = enemy.Item2.Radius * Math.Max(transform.Sx, transform.Sz),
                  .Height = enemy.Item2.Height * transform.Sy}})
            End If
          End If
        Next
      End If

      ' Each rigid body is classified by its motion: fixed bodies are FixedBody and all others are
      ' Crate. A body is skipped before its transform is read when its class isn't in kinds.
      For Each rigidBody In _world.Query(Of RigidBodyComponent)()
        Dim requested As PhysicsActorKind =
          If(rigidBody.Item2.Motion = BodyMotion.Fixed,
             PhysicsActorKind.FixedBody,
             PhysicsActorKind.Crate)
        If (kinds And requested) = 0 Then Continue For

        Dim transform As TransformComponent = Nothing
        If _world.TryGetComponent(rigidBody.Item1, transform) Then
          Dim body As ActorBody = RigidBodyGeometry.Bounds(transform, rigidBody.Item2)
          body.EntityId = rigidBody.Item1.Id
          results.Add(New PhysicsActor With {
            .Entity = rigidBody.Item1,
            .Kind = requested,
            .Body = body})
        End If
      Next

      ' Sorting by entity id gives callers a repeatable order that doesn't depend on query order.
      results.Sort(Function(a, b) a.Entity.Id.CompareTo(b.Entity.Id))
    End Sub

    ''' <summary>Returns physics actors whose collider volumes overlap the supplied region.</summary>
    Public Sub QueryActors(volume As ActorBody,
                           kinds As PhysicsActorKind,
                           results As List(Of PhysicsActor))

      ' Validation runs before results is touched, so if it throws, the caller's list is left as
      ' it was.
      TriggerGeometry.ValidateBounds(volume)
      SnapshotActors(results, kinds)

      ' Filtering runs backwards so that RemoveAt never shifts an entry that is still to be
      ' tested. The entries that remain keep the id order SnapshotActors produced.
      For index = results.Count - 1 To 0 Step -1
        If Not TriggerGeometry.Overlaps(volume, results(index).Body) Then
          results.RemoveAt(index)
        End If
      Next
    End Sub

    ''' <summary>Captures platform authored origins after all rigid body shapes are registered.</summary>
    Private Sub InitializePlatforms()
      ' Platforms are recorded in entity-id order, and each also needs a body in _boxes, because
      ' AdvancePlatforms and SyncPlatformTransforms look that body up by id.
      For Each platform In _world.Query(Of MovingPlatformComponent)().OrderBy(Function(item) item.Item1.Id)
        Dim state As MovingPlatformStateComponent =
          _world.GetComponent(Of MovingPlatformStateComponent)(platform.Item1)
        Dim transform As TransformComponent = _world.GetComponent(Of TransformComponent)(platform.Item1)

        ' Origin is solved backwards from the current pose so that Origin + Offset * Progress
        ' reproduces it. With feet at x = 10, an offset of (4, 0, 0) and Progress 0.5, Origin.X is
        ' 8, and Progress 0 and 1 land at 8 and 12. Origin uses simulation axes, with the feet
        ' height in Y.
        _platforms.Add(New PlatformMotion With {
          .Entity = platform.Item1,
          .Settings = platform.Item2,
          .State = state,
          .Origin =
            New System.Numerics.Vector3(transform.Px, transform.Pz + 0.5F, transform.Py) -
            platform.Item2.Offset() * state.Progress})
      Next
    End Sub

    ''' <summary>Finds supporting floor, block or box beneath a position.</summary>
    Private Function ProbeGround(x As Single,
                                 y As Single,
                                 feet As Single,
                                 rise As Single,
                                 drop As Single) As GroundSupport?

      ' Probe with a foot-sized shape so the standing position matches walling.
      Const GroundProbeHalfFootprint As Single = 0.2F
      ' Height 1.5 and half footprint 0.2 match the 0.4-wide, 1.5-tall box that PlayerBody builds.
      ' The clearance box is centered 0.75 above the support, so it spans exactly from the support
      ' surface to head height.
      Const GroundProbeHeight As Single = 1.5F
      Const GroundProbeBodyHeight As Single = 0.75F
      ' A probed height is snapped to an exactly computed cell top or box top when it lies within
      ' this distance, which removes small contact-distance error.
      Const GroundProbeLayerTolerance As Single = 0.002F

      ' The player's own body and every enemy blocker are excluded, so the probe neither stands on
      ' characters nor is obstructed by them. The set is reused and rebuilt on each call.
      _groundExclusions.Clear()
      _groundExclusions.Add(_playerHandle.Value)
      For Each character In _characters.Values
        _groundExclusions.Add(character.Value)
      Next

      Dim supportY As Single
      Dim supportHandle As Integer
      ' TryGround reports the support height and the handle value of what was hit. A negative
      ' handle means static terrain; otherwise it is a body handle value.
      Dim hasGround As Boolean =
        PhysicsFactory.TryGround(
          _simulation, _pool, x, y, feet,
          GroundProbeHalfFootprint, rise, drop,
          _groundExclusions, supportY, supportHandle)
      If Not hasGround Then Return Nothing

      ' For terrain, every cell under the 0.4 x 0.4 footprint is tested in every layer. A
      ' footprint from x 3.9 to 4.3 covers cells 3 and 4, so up to four cells per layer are
      ' tested. A cell whose solid top lies within tolerance of the probed height replaces that
      ' height with its exact surface.
      If supportHandle < 0 Then
        For Each layer In _map.Layers
          Dim firstY As Integer =
            CInt(Math.Floor(y - GroundProbeHalfFootprint))
          Dim lastY As Integer =
            CInt(Math.Floor(y + GroundProbeHalfFootprint))
          For cellY = firstY To lastY
            Dim firstX As Integer =
              CInt(Math.Floor(x - GroundProbeHalfFootprint))
            Dim lastX As Integer =
              CInt(Math.Floor(x + GroundProbeHalfFootprint))
            For cellX = firstX To lastX
              Dim minimumY As Single
              Dim surfaceY As Single
              ' The footprint is passed to the helper in cell-local coordinates, offset by cellX
              ' and cellY.
              If GridCellGeometry.TryGetSolidBounds(
                   layer.GetCell(cellX, cellY), layer.Z,
                   x - GroundProbeHalfFootprint - cellX,
                   x + GroundProbeHalfFootprint - cellX,
                   y - GroundProbeHalfFootprint - cellY,
                   y + GroundProbeHalfFootprint - cellY,
                   minimumY, surfaceY) AndAlso
                 Math.Abs(surfaceY - supportY) < GroundProbeLayerTolerance Then
                supportY = surfaceY
              End If
            Next
          Next
        Next
      Else
        ' For a body hit, the tracked box with the matching handle is found and its top is
        ' computed from the live simulation center plus half its scaled height. The height is
        ' snapped only when that top agrees within tolerance, and the search stops at the first
        ' matching box either way.
        For Each boxEntry In _boxes
          If boxEntry.Value.Value <> supportHandle Then Continue For

          Dim support As New Entity(boxEntry.Key)
          Dim transform As TransformComponent = _world.GetComponent(Of TransformComponent)(support)
          Dim boxY As Single =
            _simulation.Bodies.GetDescription(boxEntry.Value).Pose.Position.Y +
            _world.GetComponent(Of RigidBodyComponent)(support).Height * transform.Sy * 0.5F
          If Not (Math.Abs(boxY - supportY) < GroundProbeLayerTolerance) Then Exit For

          supportY = boxY
          Exit For
        Next
      End If

      ' A clearance test with zero motion checks that the standing box fits on the support. If a
      ' ceiling or wall is too close, no support is returned even though a surface was hit.
      Dim standing As New Vector3(x, supportY + GroundProbeBodyHeight, y)
      If PhysicsFactory.CanTranslate(
           _simulation, _pool, standing,
           New Vector3(GroundProbeHalfFootprint * 2.0F,
                       GroundProbeHeight,
                       GroundProbeHalfFootprint * 2.0F),
           Vector3.Zero, _groundExclusions) Then
        ' EntityId stays 0 for terrain and for any hit body that isn't in _boxes, such as a door
        ' blocker. Otherwise it is the supporting box's entity id.
        Dim standingEntityId As UInteger
        If supportHandle >= 0 Then
          For Each boxEntry In _boxes
            If boxEntry.Value.Value = supportHandle Then
              standingEntityId = boxEntry.Key
              Exit For
            End If
          Next
        End If
        Return New GroundSupport With {
          .Feet = supportY,
          .EntityId = standingEntityId
        }
      End If

      ' Nothing is returned both when no surface was hit and when the standing box doesn't fit.
      Return Nothing
    End Function
    ''' <summary>
    ''' Reused by ProbeGround so that no exclusion set is allocated per probe; it holds raw body
    ''' handle values.
    ''' </summary>
    Private ReadOnly _groundExclusions As New HashSet(Of Integer)

    ''' <summary>Tests whether a body stands on the top face of a deck.</summary>
    Private Shared Function Riding(body As ActorBody,
                                   deck As ActorBody) As Boolean

      ' A body rides when its feet are within 0.06 of the deck's top face and it overlaps the deck
      ' horizontally by more than 0.01 on both axes. A body that only touches an edge, or hovers
      ' 0.1 above the deck, doesn't ride.
      Return Math.Abs(body.Feet - deck.Feet - deck.Height) < 0.06F AndAlso
             Math.Abs(body.X - deck.X) < body.ExtentX + deck.ExtentX - 0.01F AndAlso
             Math.Abs(body.Y - deck.Y) < body.ExtentY + deck.ExtentY - 0.01F
    End Function

    ''' <summary>Reused by CanCarry() instead of allocating per-frame pass-throughs.</summary>
    Private ReadOnly _sweepExclusions As New HashSet(Of Integer)

    ''' <summary>Bodies riding the platform currently being advanced.</summary>
    Private ReadOnly _passengers As New List(Of (BodyHandle, ActorBody))

    ''' <summary>
    ''' Sweeps the body's whole bounding box along movement, centered at half its height in
    ''' simulation axes. Every handle in _sweepExclusions is ignored; AdvancePlatforms fills that
    ''' set with the platform and its passengers, so bodies that move together don't block each
    ''' other.
    ''' </summary>
    Private Function CanCarry(body As ActorBody,
                              movement As Vector3) As Boolean

      Return PhysicsFactory.CanTranslate(
        _simulation, _pool,
        New Vector3(body.X, body.Feet + body.Height * 0.5F, body.Y),
        New Vector3(body.ExtentX * 2.0F, body.Height, body.ExtentY * 2.0F),
        movement, _sweepExclusions)
    End Function

    ''' <summary>Moves every platform by the authored speed and elapsed time.</summary>
    Private Sub AdvancePlatforms(elapsed As Single)
      ' Runs once per fixed step before Timestep, so the linear velocity set here carries each
      ' kinematic platform exactly frameMovement in that step.
      For Each platform In _platforms
        Dim handle As BodyHandle = _boxes(platform.Entity.Id)
        Dim body As BodyDescription = _simulation.Bodies.GetDescription(handle)
        ' The local description starts with zero velocity. Because of this, a blocked platform
        ' stands still for the step.
        body.Velocity = New BodyVelocity()

        Dim nextStep As PlatformStep = PlatformTravel.NextStep(platform.Settings, platform.State, elapsed)
        Dim transform As TransformComponent = _world.GetComponent(Of TransformComponent)(platform.Entity)
        Dim rigidBody As RigidBodyComponent = _world.GetComponent(Of RigidBodyComponent)(platform.Entity)
        Dim deckBounds As ActorBody = RigidBodyGeometry.Bounds(transform, rigidBody)
        ' frameMovement is the gap between the target path point and where the deck is now,
        ' measured from its transform. SyncPlatformTransforms pins the deck to its path after each
        ' step, so this is normally one step of travel.
        Dim frameMovement As Vector3 =
          platform.Origin + platform.Settings.Offset() * nextStep.Progress -
          New Vector3(deckBounds.X, deckBounds.Feet, deckBounds.Y)
        ' The player is tested against the deck before the deck moves, so a rider is detected at
        ' its current standing height.
        Dim player As ActorBody = PlayerBody()
        Dim playerRides As Boolean =
          Riding(player, deckBounds)

        ' Overlaps are expected while a rider resolves a previous move.
        If frameMovement.LengthSquared() > 1E-09F Then
          ' Exclusions and passengers are rebuilt for each platform from the platform itself and
          ' each of its riders, so the sweeps ignore everything that moves together.
          _sweepExclusions.Clear()
          _sweepExclusions.Add(handle.Value)
          _passengers.Clear()
          If playerRides Then
            _sweepExclusions.Add(_playerHandle.Value)
            _passengers.Add((_playerHandle, player))
          End If

          ' Only non-fixed boxes can be passengers, which skips other platforms and all other
          ' fixed bodies. Their position comes from the live simulation rather than their
          ' transform, because the transform lags until Advance writes it back.
          For Each boxEntry In _boxes
            If boxEntry.Key = platform.Entity.Id Then Continue For

            Dim actorEntity As New Entity(boxEntry.Key)
            If _world.GetComponent(Of RigidBodyComponent)(actorEntity).Motion =
               BodyMotion.Fixed Then Continue For

            Dim other As ActorBody =
              RigidBodyGeometry.Bounds(
                _world.GetComponent(Of TransformComponent)(actorEntity),
                _world.GetComponent(Of RigidBodyComponent)(actorEntity))
            Dim position As Vector3 = _simulation.Bodies.GetDescription(boxEntry.Value).Pose.Position
            other.X = position.X
            other.Y = position.Z
            ' Simulation Y is the box center, so subtracting half the height recovers the feet
            ' height that Riding compares.
            other.Feet = position.Y - other.Height * 0.5F

            If Riding(other, deckBounds) Then
              _sweepExclusions.Add(boxEntry.Value.Value)
              _passengers.Add((boxEntry.Value, other))
            End If
          Next

          ' The move is allowed only when the deck sweep is clear, no other platform's possible
          ' reach intersects the swept deck, and every passenger can be swept the same distance. A
          ' single blocked rider halts the platform.
          Dim canCarryPlatform As Boolean =
            CanCarry(deckBounds, frameMovement) AndAlso
            ClearOfOtherPlatforms(platform, deckBounds, frameMovement, elapsed)
          For Each passenger In _passengers
            If Not CanCarry(passenger.Item2, frameMovement) Then
              canCarryPlatform = False
              Exit For
            End If
          Next

          ' A blocked platform keeps its zero velocity and skips the state update below. Progress
          ' therefore doesn't advance, and the same move is tried again next step.
          If Not canCarryPlatform Then
            _simulation.Bodies.ApplyDescription(handle, body)
            Continue For
          End If

          _platformMoved = True
          ' The velocity is distance divided by step length: 0.05 units over 1/60 s gives 3 units
          ' per second, which a kinematic body covers exactly in one Timestep.
          body.Velocity.Linear = frameMovement / elapsed
          ' Only the player is moved directly: the controller is carried and its kinematic box is
          ' repositioned at once. Box passengers are only checked here, and they move with the
          ' platform through contact.
          If playerRides Then
            _player.Carry(frameMovement.X, frameMovement.Z, frameMovement.Y)
            PositionKinematic(_playerHandle, PlayerBody())
          End If
        End If

        ' Travel state is committed only after the platform either moved or had nothing to move,
        ' which keeps Progress in step with the pose.
        platform.State.Progress = nextStep.Progress
        platform.State.Returning = nextStep.Returning
        platform.State.WaitRemaining = nextStep.WaitRemaining
        ' When there is no motion, the description isn't applied; any leftover velocity is cleared
        ' by SyncPlatformTransforms after the step.
        If frameMovement.LengthSquared() > 1E-09F Then
          _simulation.Bodies.ApplyDescription(handle, body)
        End If
      Next
    End Sub

    ''' <summary>Tests whether the current platform may move into the projected region.</summary>
    Private Function ClearOfOtherPlatforms(current As PlatformMotion,
                                           deck As ActorBody,
                                           movement As Vector3,
                                           elapsed As Single) As Boolean

      ' The current deck's box is widened to cover both its start and end positions, so anything
      ' the deck would pass through during the step counts.
      Dim currentMinimum As New Vector3(
        deck.X - deck.ExtentX, deck.Feet, deck.Y - deck.ExtentY)
      Dim currentMaximum As New Vector3(
        deck.X + deck.ExtentX, deck.Feet + deck.Height, deck.Y + deck.ExtentY)
      currentMinimum = Vector3.Min(currentMinimum, currentMinimum + movement)
      currentMaximum = Vector3.Max(currentMaximum, currentMaximum + movement)

      For Each other In _platforms
        If other Is current Then Continue For

        Dim otherBody As ActorBody =
          RigidBodyGeometry.Bounds(
            _world.GetComponent(Of TransformComponent)(other.Entity),
            _world.GetComponent(Of RigidBodyComponent)(other.Entity))
        ' The other platforms' next moves are unknown here, so each one is inflated in both
        ' directions by its greatest possible travel this step, along the absolute axes of its
        ' offset. Speed 3 over 1/60 s grows it by 0.05 along its travel axis.
        Dim maximumDistance As Single = other.Settings.Speed * elapsed
        Dim offsetDirection As Vector3 =
          Vector3.Abs(Vector3.Normalize(other.Settings.Offset())) * maximumDistance
        Dim otherMinimum As Vector3 =
          New Vector3(otherBody.X - otherBody.ExtentX,
                      otherBody.Feet,
                      otherBody.Y - otherBody.ExtentY) -
          offsetDirection
        Dim otherMaximum As Vector3 =
          New Vector3(otherBody.X + otherBody.ExtentX,
                      otherBody.Feet + otherBody.Height,
                      otherBody.Y + otherBody.ExtentY) +
          offsetDirection

        ' The 0.002 margin lets boxes whose faces merely touch, or overlap very slightly, pass.
        ' Only a real overlap on all three axes blocks the move.
        If currentMinimum.X < otherMaximum.X - 0.002F AndAlso
           currentMaximum.X > otherMinimum.X + 0.002F AndAlso
           currentMinimum.Y < otherMaximum.Y - 0.002F AndAlso
           currentMaximum.Y > otherMinimum.Y + 0.002F AndAlso
           currentMinimum.Z < otherMaximum.Z - 0.002F AndAlso
           currentMaximum.Z > otherMinimum.Z + 0.002F Then
          Return False
        End If
      Next

      Return True
    End Function

    ''' <summary>Writes kinematic platform poses to ECS transforms.</summary>
    Private Sub SyncPlatformTransforms()
      ' Runs after each Timestep. The ECS transform takes the exact path position, converted back
      ' from simulation axes: feet height is in Y, and Pz sits 0.5 below the feet.
      For Each platform In _platforms
        Dim transform As TransformComponent = _world.GetComponent(Of TransformComponent)(platform.Entity)
        Dim position As Vector3 = platform.Origin + platform.Settings.Offset() * platform.State.Progress
        transform.Px = position.X
        transform.Py = position.Z
        transform.Pz = position.Y - 0.5F

        Dim handle As BodyHandle = _boxes(platform.Entity.Id)
        Dim body As BodyDescription = _simulation.Bodies.GetDescription(handle)
        Dim rigidBody As RigidBodyComponent = _world.GetComponent(Of RigidBodyComponent)(platform.Entity)
        ' The body is then forced to the same path point with zero velocity. This stops the
        ' velocity set in AdvancePlatforms from carrying into later steps and stops float error
        ' from building up. The write is skipped when nothing differs.
        Dim physicsPosition As Vector3 = position + Vector3.UnitY * (rigidBody.Height * transform.Sy * 0.5F)
        If body.Pose.Position <> physicsPosition OrElse
           body.Velocity.Linear <> Vector3.Zero Then
          body.Pose.Position = physicsPosition
          body.Velocity = New BodyVelocity()
          _simulation.Bodies.ApplyDescription(handle, body)
        End If
      Next
    End Sub

    ''' <summary>Creates terrain and dynamic bodies from authored components.</summary>
    Public Sub New(world As ECS.World,
                   map As GridMap,
                   player As GridPlayerController,
                   Optional playerEntityId As UInteger = 0UI)

      _world = world
      _map = map
      _player = player
      _playerEntityId = playerEntityId
      ' An actor whose feet drop more than 6 units below the lowest layer is treated as fallen;
      ' Advance and ApplyShot both use this limit. Min throws when the map has no layers.
      _minimumFeet = map.Layers.Min(Function(layer) layer.Z) - 6

      _simulation = PhysicsFactory.Create(_pool)
      ' If anything fails once the simulation exists, the session disposes itself, which releases
      ' pooled memory and detaches whatever was already hooked, before the exception propagates.
      Try
        AddTerrain()

        ' Dynamic block colliders are separate bodies so they can react to
        ' terrain and push one another once the first visible step is complete.
        For Each boxEntry In world.Query(Of RigidBodyComponent)().OrderBy(Function(item) item.Item1.Id)
          ' Bodies are created in entity-id order, so the order of creation doesn't depend on
          ' query order. Fixed bodies become kinematic, and all others become dynamic with their
          ' authored mass.
          Dim bodyBounds As ActorBody = RigidBodyGeometry.Bounds(
            world.GetComponent(Of TransformComponent)(boxEntry.Item1), boxEntry.Item2)
          Dim body As BodyDescription = BoxDescription(
            bodyBounds, boxEntry.Item2.Motion = BodyMotion.Fixed, boxEntry.Item2.Mass)
          Dim state As RigidBodyStateComponent =
            world.GetComponent(Of RigidBodyStateComponent)(boxEntry.Item1)
          ' The saved velocity is restored with an axis swap: the state's Z component is vertical
          ' and becomes simulation Y, the inverse of what SaveVelocity does.
          body.Velocity = New BodyVelocity(
            New Vector3(state.VelocityX, state.VelocityZ, state.VelocityY))
          _boxes.Add(boxEntry.Item1.Id, _simulation.Bodies.Add(body))
        Next

        ' Platforms are captured only after every rigid body has a handle, because each platform
        ' record is backed by its entry in _boxes.
        InitializePlatforms()
        ' The player is a kinematic box, so it blocks and pushes dynamic boxes but isn't moved by
        ' them. Its position always comes from the controller.
        _playerHandle = _simulation.Bodies.Add(
          BoxDescription(PlayerBody(), True))
        ' SyncActors adds the door and enemy blockers and places the player box before the first
        ' step. RefreshBounds then fills the collider array that Bounds returns.
        SyncActors()
        RefreshBounds()
        ' The ground probe and the blocked-move handler are hooked last, after everything they
        ' read exists.
        AddHandler player.ActorBlocked, AddressOf QueuePush
        player.SetGroundProbe(AddressOf ProbeGround)
      Catch
        Dispose()
        Throw
      End Try
    End Sub

    ''' <summary>Returns a stable shape index for newly authored block dimensions.</summary>
    Private Function Shape(width As Single,
                           height As Single,
                           depth As Single) As TypedIndex

      ' Shapes are shared only when all three dimensions are equal: two 1 x 1 x 1 crates reuse one
      ' Box, while a 1 x 1 x 1.0001 crate gets its own.
      Dim key As (Single, Single, Single) = (width, height, depth)
      Dim index As TypedIndex
      If Not _shapes.TryGetValue(key, index) Then
        index = _simulation.Shapes.Add(New Box(width, height, depth))
        _shapes.Add(key, index)
      End If
      Return index
    End Function

    ''' <summary>Builds an axis-aligned dynamic box in Bepu Y-up coordinates.</summary>
    Private Function BoxDescription(body As ActorBody,
                                    fixed As Boolean,
                                    Optional mass As Single = 1.0F) As BodyDescription

      ' The pose is the box center in simulation axes: the feet height plus half the height
      ' becomes Y, and the actor's horizontal Y becomes simulation Z.
      Dim pose As New RigidPose(New Vector3(
        body.X, body.Feet + body.Height * 0.5F, body.Y))
      ' The 0.05 passed here is Bepu's speculative contact margin, and the 0.01 on the next line
      ' is the sleep velocity threshold.
      Dim collidableDescription As New CollidableDescription(
        Shape(body.ExtentX * 2.0F, body.Height, body.ExtentY * 2.0F), 0.05F)
      Dim activity As New BodyActivityDescription(0.01F)
      ' Fixed bodies become kinematic and have unlimited mass, so dynamic boxes can't push them.
      If fixed Then Return BodyDescription.CreateKinematic(pose, collidableDescription, activity)

      ' Only the inverse mass is set. The inverse inertia tensor stays zero, which in Bepu locks
      ' rotation, so boxes slide without tipping.
      Return BodyDescription.CreateDynamic(pose,
        New BodyInertia() With {.InverseMass = 1.0F / mass}, collidableDescription, activity)
    End Function

    ''' <summary>Adds a static axis-aligned block.</summary>
    Private Sub StaticBox(center As Vector3,
                          width As Single,
                          height As Single,
                          depth As Single)

      ' Static terrain blocks use the same dimension-keyed shape cache as bodies.
      _simulation.Statics.Add(New StaticDescription(
        New RigidPose(center), Shape(width, height, depth)))
    End Sub

    ''' <summary>Determines whether a cell belongs to the shared cube collider.</summary>
    Private Shared Function IsCube(gridCell As Cell) As Boolean
      ' A cell is a plain cube when its primitive is Cube, or when it has no primitive but carries
      ' the Blocked flag. A stair opening never counts, even when flagged.
      Return Not GridCellGeometry.IsStairOpening(gridCell) AndAlso
             (gridCell.Primitive = CellPrimitiveType.Cube OrElse
              (gridCell.Primitive = CellPrimitiveType.None AndAlso
               (gridCell.Flags And CellFlags.Blocked) <> 0))
    End Function

    ''' <summary>Creates terrain and prevents actors from leaving the grid plane.</summary>
    Private Sub AddTerrain()

      ' Reusable mesh-backed terrain shapes keep authored geometry and
      ' collision aligned with non-rectangular floor primitives.
      Dim wedgeOffset As Vector3
      ' The wedge and angled-wall builders return an offset from the cell center to the center of
      ' their shape, and that offset is rotated with each cell below.
      Dim angledWallOffset As Vector3
      Dim wedge As TypedIndex = PhysicsFactory.AddWedge(_simulation, _pool, wedgeOffset)
      Dim angledWall As TypedIndex =
        PhysicsFactory.AddAngledWall(_simulation, _pool, angledWallOffset)
      Dim column As TypedIndex =
        _simulation.Shapes.Add(New Cylinder(radius:=0.4F, length:=1.0F))
      For Each layer In _map.Layers
        ' consumed marks the cells already covered by a merged cube, indexed as y * Width + x.
        Dim consumed(layer.Width * layer.Height - 1) As Boolean
        ' Group identical horizontal cell runs into larger cubes while rows can
        ' extend the same run. Stair openings remain explicit open cells.
        For y = 0 To layer.Height - 1
          For x = 0 To layer.Width - 1
            If consumed(y * layer.Width + x) Then Continue For

            Dim gridCell As Cell = layer.GetCell(x, y)
            If IsCube(gridCell) Then
              Dim width As Integer = 1
              Dim depth As Integer = 1
              ' Cubes are merged greedily. The run first grows right along the row, then grows
              ' down one row at a time while every cell across the run's full width is an unmerged
              ' cube. A 3 x 2 block starting at (4, 7) becomes one box, 3 wide and 2 deep,
              ' centered at (5.5, Z, 8). An L shape yields two boxes.
              While x + width < layer.Width AndAlso
                    Not consumed(y * layer.Width + x + width) AndAlso
                    IsCube(layer.GetCell(x + width, y))
                width += 1
              End While
              While y + depth < layer.Height
                Dim canExtend As Boolean = True
                For candidate = x To x + width - 1
                  If consumed((y + depth) * layer.Width + candidate) OrElse
                     Not IsCube(layer.GetCell(candidate, y + depth)) Then
                    canExtend = False
                    Exit For
                  End If
                Next
                If Not canExtend Then Exit While

                depth += 1
              End While
              For fillY = y To y + depth - 1
                For fillX = x To x + width - 1
                  consumed(fillY * layer.Width + fillX) = True
                Next
              Next
              ' Each merged box is one unit tall and centered on the layer's Z, so it spans Z -
              ' 0.5 to Z + 0.5. Cell x spans x to x + 1, so the box's horizontal center is the
              ' middle of the cells it covers.
              StaticBox(
                New Vector3(x + width * 0.5F, layer.Z, y + depth * 0.5F), width, 1.0F, depth)
            ElseIf GridCellGeometry.IsStairOpening(gridCell) Then
              Continue For
            ElseIf gridCell.Primitive <> CellPrimitiveType.None OrElse (gridCell.Flags And CellFlags.Blocked) <> 0 Then
              ' Any remaining cell with a primitive or the Blocked flag gets its own collider,
              ' centered in the cell and turned about the vertical axis by its Rotation in
              ' degrees.
              Dim origin As New Vector3(x + 0.5F, layer.Z, y + 0.5F)
              Dim angle As Single = CSng(gridCell.Rotation * Math.PI / 180.0)
              Dim orientation As Quaternion =
                Quaternion.CreateFromAxisAngle(Vector3.UnitY, angle)
              Select Case gridCell.Primitive
                Case CellPrimitiveType.Stair
                  ' A stair is four boxes, each a quarter cell deep, all resting on the cell
                  ' bottom at Z - 0.5 and each 0.25 taller than the last. Step 2 has a top of
                  ' 0.75, a center 0.125 below Z and a depth offset of 0.125. The step centers
                  ' rotate with the cell, and for rotations that aren't multiples of 180 the box's
                  ' width and depth are swapped.
                  Dim vertical As Boolean = gridCell.Rotation Mod 180 <> 0
                  For stepIndex = 0 To 3
                    Dim top As Single = (stepIndex + 1) * 0.25F
                    Dim depthOffset As Single = (stepIndex + 0.5F) * 0.25F - 0.5F
                    Dim stepCenter As Vector3 = origin +
                             Vector3.Transform(New Vector3(
                               0.0F, -0.5F + top * 0.5F, depthOffset), orientation)
                    StaticBox(
                      stepCenter, If(vertical, 0.25F, 1.0F), top, If(vertical, 1.0F, 0.25F))
                  Next

                Case CellPrimitiveType.Wedge
                  _simulation.Statics.Add(New StaticDescription(
                    New RigidPose(origin + Vector3.Transform(wedgeOffset, orientation), orientation),
                    wedge))

                Case CellPrimitiveType.Column
                  _simulation.Statics.Add(New StaticDescription(
                    New RigidPose(origin), column))

                Case CellPrimitiveType.AngledWall
                  _simulation.Statics.Add(New StaticDescription(
                    New RigidPose(origin + Vector3.Transform(angledWallOffset, orientation), orientation),
                    angledWall))

                ' Any other primitive type becomes a plain unit cube in its cell.
                Case Else
                  StaticBox(origin, 1.0F, 1.0F, 1.0F)
              End Select
            End If
          Next
        Next
      Next

      ' Four boundary walls, each one unit thick, enclose the map just outside 0..Width and
      ' 0..Height, so actors can't leave the grid horizontally. They run from 8 below the lowest
      ' layer to 64 above the highest, and each is 2 units longer than the side it covers so the
      ' corners close.
      Dim lowest As Single = _map.Layers.Min(Function(layer) layer.Z) - 8
      Dim highest As Single = _map.Layers.Max(Function(layer) layer.Z) + 64
      Dim center As Single = (lowest + highest) * 0.5F
      Dim thickness As Single = highest - lowest
      StaticBox(New Vector3(-0.5F, center, _map.Height * 0.5F), 1.0F, thickness, _map.Height + 2)
      StaticBox(New Vector3(_map.Width + 0.5F, center, _map.Height * 0.5F), 1.0F, thickness, _map.Height + 2)
      StaticBox(New Vector3(_map.Width * 0.5F, center, -0.5F), _map.Width + 2, thickness, 1.0F)
      StaticBox(New Vector3(_map.Width * 0.5F, center, _map.Height + 0.5F), _map.Width + 2, thickness, 1.0F)
    End Sub
    ''' <summary>Builds the player's authoritative grid actor body.</summary>
    Private Function PlayerBody() As ActorBody
      ' Radius 0.2 and height 1.5 match the ground probe's footprint and clearance box. The
      ' position comes from the controller, which is authoritative for the player.
      Return New ActorBody With {
        .X = _player.X,
        .Y = _player.Y,
        .Feet = _player.FeetHeight,
        .Radius = 0.2F,
        .Height = 1.5F}
    End Function

    ''' <summary>Positions and clears residual motion on a kinematic actor.</summary>
    Private Sub PositionKinematic(handle As BodyHandle,
                                  body As ActorBody)

      ' The description is written back only when the position actually changed, so a stationary
      ' actor costs no pose write each step. Any velocity is cleared so the kinematic body doesn't
      ' drift on its own.
      Dim description As BodyDescription = _simulation.Bodies.GetDescription(handle)
      Dim position As New Vector3(body.X, body.Feet + body.Height * 0.5F, body.Y)
      If description.Pose.Position <> position Then
        description.Pose.Position = position
        description.Velocity = New BodyVelocity()
        _simulation.Bodies.ApplyDescription(handle, description)
      End If
    End Sub

    ''' <summary>Removes managed bodies whose authoritative component has disappeared.</summary>
    Private Function RemoveMissing(Of T)(tracked As Dictionary(Of UInteger, BodyHandle)) As Boolean
      ' Ids are collected first because the dictionary can't be changed while its keys are
      ' enumerated; the shared list is reused between calls.
      _removedActors.Clear()
      For Each id In tracked.Keys
        If Not _world.HasComponent(Of T)(New Entity(id)) Then _removedActors.Add(id)
      Next

      For Each id In _removedActors
        _simulation.Bodies.Remove(tracked(id))
        tracked.Remove(id)
        ' Queued pushes for a removed body are dropped, so Advance never looks up a handle that is
        ' gone.
        _pushes.Remove(id)
      Next
      Return _removedActors.Count > 0
    End Function

    ''' <summary>Hook for systems that insert physical actors immediately before stepping.</summary>
    Friend Sub SynchronizeActors()
      ' Brings doors, enemies and the player box up to date outside Advance, using the same rules
      ' Advance applies before stepping.
      SyncActors()
    End Sub

    ''' <summary>Synchronizes rigid boxes and the player before simulation.</summary>
    Private Sub SyncActors()
      ' When a rigid body disappears, its platform record is dropped too; otherwise
      ' AdvancePlatforms would look up the removed handle. The collider array is rebuilt, and the
      ' next Advance reports a change.
      If RemoveMissing(Of RigidBodyComponent)(_boxes) Then
        _platforms.RemoveAll(Function(platform) Not _boxes.ContainsKey(platform.Entity.Id))
        RefreshBounds()
        _actorsChanged = True
      End If
      ' Door and enemy removals don't touch the bounds or the change flag, because those blockers
      ' aren't part of the collider array.
      RemoveMissing(Of DoorComponent)(_doors)
      RemoveMissing(Of EnemyComponent)(_characters)
      PositionKinematic(_playerHandle, PlayerBody())

      ' An open door loses its blocker, and a closed door without one gets a kinematic box. A
      ' closed door that already has a blocker stays where it was created, even if its transform
      ' moved.
      For Each door In _world.Query(Of DoorComponent)()
        If door.Item2.IsOpen Then
          Dim handle As BodyHandle
          If _doors.Remove(door.Item1.Id, handle) Then _simulation.Bodies.Remove(handle)
        ElseIf Not _doors.ContainsKey(door.Item1.Id) Then
          Dim transform As TransformComponent = _world.GetComponent(Of TransformComponent)(door.Item1)
          ' The footprint is swapped when Ry, rounded to an integer, isn't a multiple of 180. At
          ' 90 degrees, the box width is Depth * Sz and its depth is Width * Sx.
          Dim rotated As Boolean = CInt(transform.Ry) Mod 180 <> 0
          Dim doorBounds As New ActorBody With {
            .X = transform.Px,
            .Y = transform.Py,
            .Feet = transform.Pz + 0.5F,
            .Height = door.Item2.Height * transform.Sy,
            .Width = If(rotated, door.Item2.Depth * transform.Sz, door.Item2.Width * transform.Sx),
            .Depth = If(rotated, door.Item2.Width * transform.Sx, door.Item2.Depth * transform.Sz)
          }
          _doors.Add(door.Item1.Id,
                     _simulation.Bodies.Add(BoxDescription(doorBounds, True)))
        End If
      Next

      ' Enemies are read on every sync. A dead enemy's blocker is removed; a live enemy's blocker
      ' is moved to its transform, or created the first time the enemy is seen.
      For Each enemy In _world.Query(Of EnemyComponent)()
        If _world.GetComponent(Of HealthComponent)(enemy.Item1).Current <= 0.0F Then
          Dim handle As BodyHandle
          If _characters.Remove(enemy.Item1.Id, handle) Then _simulation.Bodies.Remove(handle)
        Else
          Dim transform As TransformComponent = _world.GetComponent(Of TransformComponent)(enemy.Item1)
          Dim blocker As New ActorBody With {
            .X = transform.Px, .Y = transform.Py, .Feet = transform.Pz + 0.5F,
            .Radius = enemy.Item2.Radius * Math.Max(transform.Sx, transform.Sz),
            .Height = enemy.Item2.Height * transform.Sy}
          Dim handle As BodyHandle
          If _characters.TryGetValue(enemy.Item1.Id, handle) Then
            PositionKinematic(handle, blocker)
          Else
            _characters.Add(enemy.Item1.Id, _simulation.Bodies.Add(BoxDescription(blocker, True)))
          End If
        End If
      Next
    End Sub

    ''' <summary>Records a player-to-actor collision for the next rigid-body step.</summary>
    Private Sub QueuePush(body As ActorBody,
                          dx As Single,
                          dy As Single)

      ' A push is kept only for a tracked body. Pushes aimed at entity 0, at bodies not in _boxes,
      ' or arriving after disposal are dropped.
      If _disposed OrElse body.EntityId = 0UI OrElse Not _boxes.ContainsKey(body.EntityId) Then Return
      Dim current As Vector2
      ' TryGetValue leaves current at zero for a first push, so repeated pushes in one update add
      ' up: (0.02, 0) followed by (0.01, 0.01) queues (0.03, 0.01).
      _pushes.TryGetValue(body.EntityId, current)
      _pushes(body.EntityId) = current + New Vector2(dx, dy)
    End Sub

    ''' <summary>Returns current physics collider volumes.</summary>
    Public Function Bounds() As ActorBody()
      ' The same array instance is returned until the next rebuild. A rebuild replaces the
      ' reference rather than editing the array, so callers share it.
      Return _bounds
    End Function

    ''' <summary>Rebuilds collision bounds after physical actor add or remove.</summary>
    Private Sub RefreshBounds()
      ' Bounds come from ECS transforms, so they reflect the last Advance write-back rather than
      ' poses in the middle of a step. Fixed and dynamic bodies are both included; doors and
      ' enemies are not.
      _bounds = _world.Query(Of RigidBodyComponent)().Select(
        Function(pair)
          Dim body As ActorBody = RigidBodyGeometry.Bounds(
            _world.GetComponent(Of TransformComponent)(pair.Item1), pair.Item2)
          body.EntityId = pair.Item1.Id
          Return body
        End Function).ToArray()
    End Sub

    ''' <summary>Applies a mass-normalized impulse to a movable block.</summary>
    Public Sub ApplyShot(entityId As UInteger,
                         direction As Vector3)

      ' A shot is ignored for an unknown id, a fixed body, or a box whose feet, measured from its
      ' transform, have fallen below _minimumFeet.
      If _disposed OrElse Not _boxes.ContainsKey(entityId) Then Return
      Dim rigidBody As RigidBodyComponent =
        _world.GetComponent(Of RigidBodyComponent)(New Entity(entityId))
      If rigidBody.Motion = BodyMotion.Fixed OrElse
         _world.GetComponent(Of TransformComponent)(New Entity(entityId)).Pz + 0.5F < _minimumFeet Then Return

      Dim handle As BodyHandle = _boxes(entityId)
      Dim body As BodyDescription = _simulation.Bodies.GetDescription(handle)
      ' An exaggerated but fixed impulse keeps mass a visible gameplay variable
      ' without making lighter fragments vanish from ordinary hits.
      body.Velocity.Linear += direction * (18.0F / rigidBody.Mass)
      ' Each component is clamped to ±20 on its own. A mass-1 box at rest that is shot along X
      ' gains 18, and a second shot leaves X at 20 rather than 36.
      body.Velocity.Linear = Vector3.Clamp(
        body.Velocity.Linear, New Vector3(-20.0F), New Vector3(20.0F))
      _simulation.Bodies.ApplyDescription(handle, body)
      ' The clamped velocity is stored in the state component, so it is visible before the next
      ' Advance writes velocities back.
      SaveVelocity(entityId, body.Velocity.Linear)
    End Sub

    ''' <summary>Applies or replaces a clamped world-space velocity on a movable block.</summary>
    Public Sub SetBodyVelocity(entityId As UInteger,
                               velocity As Vector3,
                               absolute As Boolean)

      ' Unknown ids and fixed bodies are ignored.
      If _disposed OrElse
         Not _boxes.ContainsKey(entityId) OrElse
         _world.GetComponent(Of RigidBodyComponent)(
           New Entity(entityId)).Motion = BodyMotion.Fixed Then Return

      Dim handle As BodyHandle = _boxes(entityId)
      Dim body As BodyDescription = _simulation.Bodies.GetDescription(handle)
      ' The input uses ECS axes with Z vertical, so Y and Z are swapped into simulation axes.
      Dim physicsVelocity As New Vector3(
        velocity.X, velocity.Z, velocity.Y)
      ' When absolute is set, the velocity is replaced and any spin is stopped; otherwise the
      ' change is added to the current velocity. Either way, each component ends within ±20.
      body.Velocity.Linear = Vector3.Clamp(
        If(absolute,
           physicsVelocity,
           body.Velocity.Linear + physicsVelocity),
        New Vector3(-20.0F), New Vector3(20.0F))
      If absolute Then body.Velocity.Angular = Vector3.Zero
      _simulation.Bodies.ApplyDescription(handle, body)
      ' A sleeping body wouldn't respond to a new velocity, so it is woken explicitly.
      _simulation.Awakener.AwakenBody(handle)
      SaveVelocity(entityId, body.Velocity.Linear)
    End Sub

    ''' <summary>Persists the converted velocity for snapshot save and load.</summary>
    Private Sub SaveVelocity(id As UInteger, velocity As Vector3)
      ' Converts back from simulation axes, where Y is vertical; this is the inverse of the
      ' restore in the constructor.
      Dim state As RigidBodyStateComponent =
        _world.GetComponent(Of RigidBodyStateComponent)(New Entity(id))
      state.VelocityX = velocity.X
      state.VelocityY = velocity.Z
      state.VelocityZ = velocity.Y
    End Sub

    ''' <summary>Advances elapsed time and writes transforms.</summary>
    Public Function Advance(elapsed As Single) As Boolean
      ObjectDisposedException.ThrowIf(_disposed, Me)
      ' A halted frame clock must not multiply queued physical forces.
      If Not Single.IsFinite(elapsed) OrElse elapsed <= 0.0F Then Return False

      ' Frame time is capped at 0.1 s, so a long stall costs about six fixed steps at most, and
      ' any real time beyond the cap is dropped.
      Dim frameTime As Single = Math.Min(elapsed, 0.1F)
      ' Actors are synced before pushes are applied, so RemoveMissing has already dropped pushes
      ' for bodies removed this frame.
      SyncActors()
      _platformMoved = False
      _remaining += frameTime
      ' Each queued push is a displacement over this frame. Dividing it by frame time gives a
      ' desired horizontal speed, capped at 2, and the velocity moves toward that speed by at most
      ' 120 / mass * frameTime. With mass 2 and frameTime 1/60, that limit is 1, so a push of 0.05
      ' (desired 3, capped to 2) brings a resting box to speed 1. Vertical velocity is untouched.
      For Each push In _pushes
        Dim pushedEntity As New Entity(push.Key)
        Dim pushedBody As RigidBodyComponent = _world.GetComponent(Of RigidBodyComponent)(pushedEntity)
        If pushedBody.Motion = BodyMotion.Fixed Then Continue For
        If push.Value.LengthSquared() < 0.0000001F Then Continue For

        Dim handle As BodyHandle = _boxes(push.Key)
        Dim body As BodyDescription = _simulation.Bodies.GetDescription(handle)
        Dim desired As Vector2 = push.Value / frameTime
        If desired.LengthSquared() > 4.0F Then desired = Vector2.Normalize(desired) * 2.0F
        Dim current As New Vector2(body.Velocity.Linear.X, body.Velocity.Linear.Z)
        Dim change As Vector2 = desired - current
        Dim maxChange As Single = (120.0F / pushedBody.Mass) * frameTime
        If change.LengthSquared() > maxChange * maxChange Then
          change = Vector2.Normalize(change) * maxChange
        End If
        body.Velocity.Linear += New Vector3(change.X, 0.0F, change.Y)
        _simulation.Bodies.ApplyDescription(handle, body)
      Next
      ' Pushes are cleared only once applied, so an Advance that returns early for a non-positive
      ' or non-finite time leaves them queued.
      _pushes.Clear()
      ' Each fixed step moves the platforms, steps Bepu, pins the platforms to their paths, lets
      ' the controller ground the player, and realigns the player body. The 1e-8 tolerance absorbs
      ' rounding: with 0.05 s held as Single, about 0.0166666657 remains before the third step,
      ' just under FixedStep, and that step still runs.
      While _remaining + 0.00000001# >= FixedStep
        AdvancePlatforms(FixedStep)
        _simulation.Timestep(FixedStep)
        _remaining -= FixedStep
        SyncPlatformTransforms()
        _player.AdvanceGrounding(FixedStep)
        PositionKinematic(_playerHandle, PlayerBody())
      End While
      ' A change is reported when any platform moved during the steps, or when actors were added
      ' or removed since the last Advance. The actors flag is consumed here.
      Dim changed As Boolean = _platformMoved Or _actorsChanged
      _actorsChanged = False

      ' Non-fixed boxes are written back to their transforms. Fixed bodies, including platforms,
      ' are skipped because their transforms come from authored data or from
      ' SyncPlatformTransforms.
      For Each boxEntry In _boxes
        Dim boxEntity As New Entity(boxEntry.Key)
        Dim body As BodyDescription = _simulation.Bodies.GetDescription(boxEntry.Value)
        Dim transform As TransformComponent = _world.GetComponent(Of TransformComponent)(boxEntity)
        Dim rigidBody As RigidBodyComponent = _world.GetComponent(Of RigidBodyComponent)(boxEntity)
        If rigidBody.Motion = BodyMotion.Fixed Then Continue For

        Dim position As Vector3 = body.Pose.Position
        Dim feet As Single = position.Y - rigidBody.Height * transform.Sy * 0.5F
        ' A non-finite position throws, so NaN never reaches the components or the bounds.
        If Not Single.IsFinite(position.X) OrElse
           Not Single.IsFinite(position.Y) OrElse
           Not Single.IsFinite(position.Z) Then _
          Throw New InvalidOperationException("Physics produced an invalid position.")

        ' Boxes are physical clutter; once authored collision lets one fall
        ' through the sandbox geometry it is stopped and removed from play.
        If feet < _minimumFeet Then
          ' A fallen box is stopped and its inertia zeroed. With no inverse mass, Bepu treats it
          ' as kinematic, so it stays where it is, and it keeps its entry and its transform.
          body.Velocity = New BodyVelocity()
          body.LocalInertia = New BodyInertia()
          _simulation.Bodies.ApplyDescription(boxEntry.Value, body)
        End If

        ' Movement of more than 0.00001 on any axis counts as a change, so boxes at rest don't
        ' force a bounds rebuild.
        If Math.Abs(transform.Px - position.X) > 0.00001F OrElse
           Math.Abs(transform.Py - position.Z) > 0.00001F OrElse
           Math.Abs((transform.Pz + 0.5F) - feet) > 0.00001F Then
          changed = True
        End If
        transform.Px = position.X
        transform.Py = position.Z
        transform.Pz = feet - 0.5F
        ' The velocity is stored on every write-back, so the saved state matches the simulation
        ' after each Advance.
        SaveVelocity(boxEntry.Key, body.Velocity.Linear)
      Next
      ' The bounds are rebuilt only after the transforms are written, so they match the state that
      ' was just reported.
      If changed Then RefreshBounds()
      Return changed
    End Function

    ''' <summary>True after the first Dispose() call.</summary>
    Private _disposed As Boolean

    ''' <summary>Disposes the Bepu simulation and pooled buffers once.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
      ' Later calls return at once. The probe and handler are detached before the simulation is
      ' released, so the controller stops calling into it; the pool is cleared last, because the
      ' simulation was created from it.
      If _disposed Then Return

      _disposed = True
      _player.SetGroundProbe(Nothing)
      RemoveHandler _player.ActorBlocked, AddressOf QueuePush
      _simulation.Dispose()
      _pool.Clear()
    End Sub
  End Class
End Namespace
