' Checks that the authored actors in a level sit legally on the grid map and do not collide with
' walls or with each other, and defines the plain data objects for a project and its levels.
' ValidateActors first runs ValidateTriggerLinks, then walks the scene's entities, reads their ECS
' components from the world, builds a collision body for each actor and throws
' InvalidDataException with a user-facing message at the first broken rule. Accepted solid bodies
' collect in a list, so each later solid actor is tested only against those visited before it.
Imports System.IO
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Config
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.UI
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid

Namespace Core.Projects
Public Module GameplayPlacement

    ''' <summary>Validates the exact rules the editor enforces when actors are placed or moved.</summary>
    Public Sub ValidateActors(map As GridMap, scene As Scene.Scene, world As ECS.World,
                              Optional changedEntity As UInteger = 0UI)
        Call ValidateTriggerLinks(world)
        Dim solidActors = New List(Of (Name As String, Body As ActorBody))()
        ' OrderBy is stable and gives the changed entity key 1, so it is visited last and every
        ' other solid body is already collected when it is checked. With changedEntity = 0, no Id
        ' gets key 1 because the loop skips nothing by Id, so the scene order is kept.
        For Each entry In scene.Entities.OrderBy(Function(item) If(item.Id = changedEntity, 1, 0))
            Dim item = entry
            Dim entity = New ECS.Entity(item.Id)
            Dim isSpawn = String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase)
            Dim enemy As EnemyComponent = Nothing
            Dim door As DoorComponent = Nothing
            Dim sprite As SpriteComponent = Nothing
            Dim rigidBody As RigidBodyComponent = Nothing
            Dim trigger As TriggerVolumeComponent = Nothing
            Dim hasTrigger = world.TryGetComponent(entity, trigger)
            Dim hasMovingPlatform = world.HasComponent(Of MovingPlatformComponent)(entity)
            Dim hasEnemy = world.TryGetComponent(entity, enemy)
            Dim hasDoor = world.TryGetComponent(entity, door)
            Dim hasRigidBody = world.TryGetComponent(entity, rigidBody)
            ' Entities without any of these components, and not named Player Spawn, are ignored
            ' entirely, including their grid placement.
            If Not hasTrigger AndAlso Not isSpawn AndAlso Not hasEnemy AndAlso Not hasDoor AndAlso
               Not hasRigidBody AndAlso Not world.HasComponent(Of PickupComponent)(entity) AndAlso
               Not world.HasComponent(Of ExitComponent)(entity) AndAlso
               Not world.HasComponent(Of CheckpointComponent)(entity) Then Continue For
            Dim transform = world.GetComponent(Of TransformComponent)(entity)

            ' Names the actor in error messages, e.g. a blank name with Id 7 gives "Item 7" and
            ' "Crate" with Id 7 gives "Crate (7)".
            Dim name = If(String.IsNullOrWhiteSpace(item.Name), $"Item {item.Id}", $"{item.Name} ({item.Id})")
            ' When one entity changed, the others are not revalidated; they only contribute bodies
            ' for the overlap test. Each body copies the shape the full validation below would
            ' build. Dead enemies and open doors add nothing.
            If changedEntity <> 0UI AndAlso item.Id <> changedEntity Then
                Dim existingBody As ActorBody? = Nothing
                If isSpawn Then
                    existingBody = New ActorBody With {.X = transform.Px, .Y = transform.Py,
                        .Feet = transform.Pz + 0.5F, .Radius = 0.2F, .Height = 1.5F}
                ElseIf hasRigidBody Then
                    existingBody = RigidBodyGeometry.Bounds(transform, rigidBody)
                ElseIf hasEnemy AndAlso world.GetComponent(Of HealthComponent)(entity).Current > 0F Then
                    existingBody = New ActorBody With {.X = transform.Px, .Y = transform.Py,
                        .Feet = transform.Pz + 0.5F, .Radius = enemy.Radius * Math.Max(transform.Sx, transform.Sz),
                        .Height = enemy.Height * transform.Sy}
                ElseIf hasDoor AndAlso Not door.IsOpen Then
                    ' Any whole-degree yaw not a multiple of 180 swaps width and depth, e.g. Ry =
                    ' 90 or 270 gives 90 Mod 180 = 90, so rotated; 180 gives 0. Negative angles
                    ' like -90 also count as rotated.
                    Dim rotated = CInt(transform.Ry) Mod 180 <> 0
                    existingBody = New ActorBody With {.X = transform.Px, .Y = transform.Py,
                        .Feet = transform.Pz + 0.5F, .Width = If(rotated, door.Depth * transform.Sz, door.Width * transform.Sx),
                        .Depth = If(rotated, door.Width * transform.Sx, door.Depth * transform.Sz),
                        .Height = door.Height * transform.Sy}
                End If
                If existingBody.HasValue Then solidActors.Add((name, existingBody.Value))
                Continue For
            End If
            ' A pushable box resting on another platform may sit at a fractional height, so it
            ' skips the whole-elevation and host-cell rules below.
            Dim onPlatform = hasRigidBody AndAlso rigidBody.Motion = BodyMotion.Pushable AndAlso
                             Not hasMovingPlatform AndAlso
                             RigidBodyGeometry.OnPlatform(RigidBodyGeometry.Bounds(transform, rigidBody), world, entity.Id)
            ' The Integer range test keeps the later CInt(transform.Pz) from overflowing. Px and
            ' Py must fall in [0, Width) and [0, Height).
            If (Not onPlatform AndAlso transform.Pz <> MathF.Round(transform.Pz)) OrElse
               transform.Pz < Integer.MinValue OrElse transform.Pz > Integer.MaxValue OrElse
               transform.Px < 0F OrElse transform.Py < 0F OrElse
               transform.Px >= map.Width OrElse transform.Py >= map.Height Then Throw New InvalidDataException(
                $"{name}: place this item inside the map at a whole floor elevation.")
            If Not onPlatform Then
                ' The layer must match the truncated elevation exactly; with no matching Z the
                ' item has no floor.
                Dim layer = map.Layers.FirstOrDefault(Function(candidate) candidate.Z = CInt(transform.Pz))
                If layer Is Nothing Then
                    Throw New InvalidDataException($"{name}: floor elevation {transform.Pz} is missing.")
                End If
                Dim hostCell = layer.GetCell(CInt(Math.Floor(CDbl(transform.Px))),
                                             CInt(Math.Floor(CDbl(transform.Py))))
                ' The floor cell under the actor's origin must be a Cube, except that a moving
                ' platform may also float over an empty (None) cell. A Blocked flag rejects
                ' either.
                If (hostCell.Primitive <> CellPrimitiveType.Cube AndAlso
                    (Not hasMovingPlatform OrElse hostCell.Primitive <> CellPrimitiveType.None)) OrElse
                   (hostCell.Flags And CellFlags.Blocked) <> 0 Then Throw New InvalidDataException(
                    $"{name}: place this item on a flat, unblocked floor.")
            End If
            ' Feet sits 0.5 above the elevation value Pz, matching the bodies built for the other
            ' actors above.
            Dim body = New ActorBody With {.X = transform.Px, .Y = transform.Py, .Feet = transform.Pz + 0.5F}
            ' Marks bodies that take part in actor-versus-actor overlap: the spawn always, rigid
            ' bodies, closed doors and living enemies. Triggers and sprite-only items never do.
            Dim translucentSolid = isSpawn
            If isSpawn Then
                body.Radius = 0.2F : body.Height = 1.5F
                Dim health As HealthComponent = Nothing
                If world.TryGetComponent(entity, health) AndAlso health.Current <= 0F Then _
                    Throw New InvalidDataException($"{name}: starting health must be greater than zero.")
            Else
                If transform.Sx <= 0F OrElse transform.Sy <= 0F OrElse transform.Sz <= 0F Then _
                    Throw New InvalidDataException($"{name}: use positive item scales.")
                If hasTrigger Then
                    ' A trigger's bounds replace the default body. Triggers later skip both the
                    ' geometry and the actor overlap tests.
                    body = TriggerGeometry.Bounds(transform, trigger)
                    If world.GetComponent(Of TriggerStateComponent)(entity).Latched Then _
                        Throw New InvalidDataException($"{name}: authored triggers must start unlatched.")
                ElseIf hasRigidBody Then
                    body = RigidBodyGeometry.Bounds(transform, rigidBody)
                    translucentSolid = True
                    If hasMovingPlatform Then
                        Dim platform = world.GetComponent(Of MovingPlatformComponent)(entity)
                        Dim platformState = world.GetComponent(Of MovingPlatformStateComponent)(entity)
                        ' A platform is accepted only in its starting state: zero progress,
                        ' heading outward, with the full end wait still pending.
                        If platformState.Progress <> 0F OrElse platformState.Returning OrElse
                           platformState.WaitRemaining <> platform.WaitAtEnds Then _
                            Throw New InvalidDataException($"{name}: authored platforms must start at the beginning of their route.")
                        ' Path errors are rethrown with the actor name prefixed, keeping the
                        ' original as the inner exception.
                        Try
                            PlatformGeometry.ValidatePath(map, body, platform)
                        Catch ex As InvalidDataException
                            Throw New InvalidDataException($"{name}: {ex.Message}", ex)
                        End Try
                    End If
                    Dim rigidBodyState = world.GetComponent(Of RigidBodyStateComponent)(entity)
                    If rigidBodyState.VelocityX <> 0F OrElse rigidBodyState.VelocityY <> 0F OrElse
                       rigidBodyState.VelocityZ <> 0F Then _
                        Throw New InvalidDataException($"{name}: authored boxes must start at rest.")
                ElseIf hasDoor Then
                    Dim rotated = CInt(transform.Ry) Mod 180 <> 0
                    body.Width = If(rotated, door.Depth * transform.Sz, door.Width * transform.Sx)
                    body.Depth = If(rotated, door.Width * transform.Sx, door.Depth * transform.Sz)
                    body.Height = door.Height * transform.Sy
                    translucentSolid = Not door.IsOpen
                ElseIf hasEnemy Then
                    body.Radius = enemy.Radius * Math.Max(transform.Sx, transform.Sz)
                    body.Height = enemy.Height * transform.Sy
                    translucentSolid = world.GetComponent(Of HealthComponent)(entity).Current > 0F
                Else
                    ' Pickups, exits and checkpoints take a cylinder from the sprite size: radius
                    ' half the X-scaled size, height the Y-scaled size.
                    world.TryGetComponent(entity, sprite)
                    body.Radius = sprite.Size * transform.Sx / 2F
                    body.Height = sprite.Size * transform.Sy
                End If
            End If
            ' Rejects NaN or infinite extents from huge scales, and any footprint whose edges pass
            ' the map borders, using the extents as half-spans around X and Y.
            If Not Single.IsFinite(body.ExtentX) OrElse Not Single.IsFinite(body.ExtentY) OrElse
               Not Single.IsFinite(body.Height) OrElse
               body.X - body.ExtentX < 0F OrElse body.Y - body.ExtentY < 0F OrElse
               body.X + body.ExtentX > map.Width OrElse body.Y + body.ExtentY > map.Height Then _
                Throw New InvalidDataException($"{name}: item dimensions extend outside the map.")
            If Not hasTrigger Then
                For Each layer In map.Layers
                    ' The 0.0001 inset keeps touching edges out of the scan, e.g. X = 2.5 with
                    ' ExtentX = 0.5 covers floor(2.0001) to floor(2.9999), only cell 2, not cell
                    ' 3.
                    For y = CInt(Math.Floor(CDbl(body.Y - body.ExtentY + 0.0001F))) To _
                            CInt(Math.Floor(CDbl(body.Y + body.ExtentY - 0.0001F)))
                        For x = CInt(Math.Floor(CDbl(body.X - body.ExtentX + 0.0001F))) To _
                                CInt(Math.Floor(CDbl(body.X + body.ExtentX - 0.0001F)))
                            Dim bottom As Single : Dim top As Single
                            ' Every layer is tested, not just the floor's, because a higher layer
                            ' can block headroom. Overlap needs the solid's top above the feet and
                            ' its bottom below the head, each with the same small tolerance, so
                            ' resting on a floor or just touching a ceiling passes.
                            If GridCellGeometry.TryGetSolidBounds(layer.GetCell(x, y), layer.Z,
                                    body.X - body.ExtentX - x, body.X + body.ExtentX - x,
                                    body.Y - body.ExtentY - y, body.Y + body.ExtentY - y, bottom, top) AndAlso
                               top > body.Feet + 0.0001F AndAlso bottom < body.Feet + body.Height - 0.0001F Then _
                                Throw New InvalidDataException(
                                    $"{name}: solid geometry overlaps this item. Move it or clear the wall/headroom.")
                        Next
                    Next
                Next
                If translucentSolid Then
                    For Each existing In solidActors
                        ' Axis-aligned box test on both footprint axes and on height. The
                        ' tolerance lets bodies that only touch side to side or stack exactly
                        ' pass.
                        If Math.Abs(body.X - existing.Body.X) < body.ExtentX + existing.Body.ExtentX - 0.0001F AndAlso
                           Math.Abs(body.Y - existing.Body.Y) < body.ExtentY + existing.Body.ExtentY - 0.0001F AndAlso
                           body.Feet + body.Height > existing.Body.Feet + 0.0001F AndAlso
                           existing.Body.Feet + existing.Body.Height > body.Feet + 0.0001F Then _
                            Throw New InvalidDataException($"{name}: overlaps solid item '{existing.Name}'. Move one of the items.")
                    Next
                    solidActors.Add((name, body))
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scripts and triggers are checked separately from placement, so dangling links are caught
    ''' even when no actor moved. A binding or target value of 0 means unset and is skipped.
    ''' </summary>
    Public Sub ValidateTriggerLinks(world As ECS.World)
        For Each item In world.Query(Of ScriptComponent)()
            For Each binding In item.Item2.Bindings
                ' A bound entity counts as present when it has a TransformComponent. Other
                ' components are not checked.
                If binding.Value <> 0UI AndAlso
                   Not world.HasComponent(Of TransformComponent)(New ECS.Entity(binding.Value)) Then Throw _
                    New InvalidDataException($"Script {item.Item1.Id}: binding '{binding.Key}' refers to a missing entity.")
            Next
            If item.Item2.TargetDoorId = 0UI Then Continue For
            Dim targetDoor As DoorComponent = Nothing
            ' A script target must exist as a door and use Trigger activation; otherwise the
            ' script could not open it.
            If Not world.TryGetComponent(New ECS.Entity(item.Item2.TargetDoorId), targetDoor) OrElse
               targetDoor.Activation <> DoorActivation.Trigger Then Throw New InvalidDataException(
                $"Script {item.Item1.Id}: choose a target Trigger door in this level or clear the target.")
        Next
        For Each trigger In world.Query(Of TriggerVolumeComponent)()
            If trigger.Item2.DoorId = 0UI Then Continue For
            Dim linkedDoor As DoorComponent = Nothing
            ' The missing-door case and the wrong-activation case give separate messages, so the
            ' author knows whether to relink or to change the door.
            If Not world.TryGetComponent(New ECS.Entity(trigger.Item2.DoorId), linkedDoor) Then _
                Throw New InvalidDataException(
                    $"Pressure plate {trigger.Item1.Id}: linked door {trigger.Item2.DoorId} is missing from this level. Choose a door or clear the link.")
            If linkedDoor.Activation <> DoorActivation.Trigger Then _
                Throw New InvalidDataException(
                    $"Pressure plate {trigger.Item1.Id}: linked door {trigger.Item2.DoorId} must use Trigger activation.")
        Next
    End Sub
End Module

Public Class ProjectLevel
    ''' <summary>
    ''' Each new level gets a random GUID formatted with "N", 32 hex digits without hyphens, unless
    ''' deserialization or code assigns another.
    ''' </summary>
    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String
    ''' <summary>
    ''' Anything that formats a level as text shows its Name instead of the type name, and returns
    ''' Nothing when Name is unset.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

''' <summary>
''' Project-wide settings: the level list, the UI document and client configuration. StartingLevel
''' is a String, not a ProjectLevel, and nothing here ties it to an entry in Levels.
''' </summary>
Public Class GameProject
    Public Property Version As Integer = 1
    Public Property Name As String
    Public Property StartingLevel As String
    Public Property Levels As New List(Of ProjectLevel)()
    Public Property Ui As New GameUiDocument()
    Public Property ExportClientConfig As Boolean
    Public Property ClientConfig As New GameClientConfig()
End Class

''' <summary>
''' Pairs a level's scene entities with the grid map they are placed on, the two inputs
''' ValidateActors needs besides the ECS world.
''' </summary>
Public Class LevelDocument
    Public Property Scene As Scene.Scene
    Public Property Map As World.Grid.GridMap
End Class
End Namespace
