' Checks which parts of an authored level a player can reach from the Player Spawn, and reports
' pickups, checkpoints, exits and key doors that cannot be reached. Analyze loads the scene into a
' fresh ECS world and seeds a set of known keys. It then repeats a grid flood fill that treats
' doors needing unknown keys as walls, collecting keys from reachable pickups and defeat-dropping
' NPCs until a pass adds no new key. Flood extends each fill across moving platforms, using Beside
' and AllStandingPointsBeside to link a platform's two end positions.
Imports System.Numerics
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid

Namespace Core.Runtime

''' <summary>
''' Conservative authored-level semantic analysis. It is pessimistic by default: unresolved key/door
''' interactions can make guaranteed-reward claims unprovable. Assumptions are reported separately.
''' </summary>
Public Module LevelReachability
    ''' <summary>
    ''' Vertical slack when matching a standing point to a platform deck height: feet at 2.1 match a
    ''' deck at 2.3 (difference 0.2), but feet at 2.0 do not (difference 0.3).
    ''' </summary>
    Private Const StepTolerance As Single = 0.26F

    ''' <summary>
    ''' inheritedKeys are treated as already held. With no spawn, the report holds only one issue
    ''' and no keys or counts.
    ''' </summary>
    Public Function Analyze(scene As Scene.Scene, map As GridMap, Optional inheritedKeys As IEnumerable(Of String) = Nothing) As ReachabilityReport
        If scene Is Nothing Then Throw New ArgumentNullException(NameOf(scene))
        If map Is Nothing Then Throw New ArgumentNullException(NameOf(map))

        Dim report As New ReachabilityReport()
        Dim world As New ECS.World()
        ' Each call builds its own world, so the scene's runtime state is read as it was authored
        ' and no live world is touched.
        SceneEcsBridge.Instantiate(world, scene)
        ' ToDictionary throws if two scene entities share an Id.
        Dim names = scene.Entities.ToDictionary(Function(item) item.Id, Function(item) item.Name)

        ' The spawn is found by name alone, case-insensitively; if several entities match, the
        ' first one wins.
        Dim spawn = scene.Entities.FirstOrDefault(Function(item) String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase))
        If spawn Is Nothing Then
            report.Issues.Add(New ReachabilityIssue With {.Name = "Level", .Message = "No Player Spawn."})
            Return report
        End If
        Dim spawnTransform = world.GetComponent(Of TransformComponent)(New Entity(spawn.Id))
        Dim knownKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Blank keys are ignored. Each key is added to report.Keys once, in the order first seen,
        ' and matching ignores case, so "Gold" and "gold" count as one key.
        Dim addKey As New Action(Of String)(Sub(key)
                                                If Not String.IsNullOrWhiteSpace(key) AndAlso knownKeys.Add(key) Then report.Keys.Add(key)
                                            End Sub)
        For Each key In If(inheritedKeys, Array.Empty(Of String)())
            addKey(key)
        Next
        For Each pair In world.Query(Of InventoryComponent)()
            Dim owner As NpcComponent = Nothing
            ' Keys held by NPCs that drop their inventory on defeat are skipped here. They only
            ' count once the loop below finds the NPC reachable.
            If world.TryGetComponent(Of NpcComponent)(pair.Item1, owner) AndAlso owner.DropInventoryOnDefeat Then Continue For
            For Each key In pair.Item2.Keys
                addKey(key)
            Next
        Next
        For Each pair In world.Query(Of ScriptComponent)()
            ' Existing scripted content may grant keys on interaction/completion. Treat these as deliberate,
            ' visible assumptions so reachable-world script effects do not create false warnings.
            For Each key In pair.Item2.ManagedKeys
                ' An assumption is logged only for keys not already known from inherited keys or
                ' inventories.
                If Not knownKeys.Contains(key) Then report.Assumptions.Add($"Key '{key}' is granted by script on {Name(names, pair.Item1.Id)}.")
                addKey(key)
            Next
        Next

        ' Only closed Trigger doors are counted. They never block the flood, so this assumption is
        ' what makes them passable.
        Dim scriptedDoors = world.Query(Of DoorComponent)().Where(Function(pair) pair.Item2.Activation = DoorActivation.Trigger AndAlso Not pair.Item2.IsOpen).Count()
        If scriptedDoors > 0 Then report.Assumptions.Add($"{scriptedDoors} plate/script-controlled door(s) are assumed openable.")

        ' Each outer pass reuses this navigation; only the locked-door list and the start points
        ' change between fills.
        Dim navigation As New GridNavigation(map, 0.2F, 1.5F)
        ' Each platform body is moved back to its progress-0 position by subtracting Offset ×
        ' Progress. Offset.Y is vertical and maps to Feet, while Offset.Z maps to grid Y. For
        ' example, Offset (0,2,4) at Progress 0.5 gives (0,1,2): Y drops by 2 and Feet by 1. A
        ' platform with no state is taken to be at its start already.
        Dim platforms As List(Of (Body As ActorBody, Displacement As Vector3)) =
            world.Query(Of MovingPlatformComponent)().Select(Function(pair)
                                                                 Dim platformTransform = world.GetComponent(Of TransformComponent)(pair.Item1)
                                                                 Dim state As MovingPlatformStateComponent = Nothing
                                                                 world.TryGetComponent(Of MovingPlatformStateComponent)(pair.Item1, state)
                                                                 Dim body = RigidBodyGeometry.Bounds(platformTransform, world.GetComponent(Of RigidBodyComponent)(pair.Item1))
                                                                 Dim current = pair.Item2.Offset() * If(state Is Nothing, 0F, state.Progress)
                                                                 body.X -= current.X
                                                                 body.Y -= current.Z
                                                                 body.Feet -= current.Y
                                                                 Return (body, pair.Item2.Offset())
                                                             End Function).ToList()
        ' This list is fixed before the loop. Pickups already collected neither supply keys nor
        ' get checked below.
        Dim pendingPickups = world.Query(Of PickupComponent)().Where(Function(pair) Not pair.Item2.Collected).ToList()
        Dim reachable As List(Of GridNavigationPoint) = Nothing
        ' Runs at most 65 passes. knownKeys only grows, so each pass can only unlock more doors.
        ' The loop stops early once a pass finds no new key, and reachable keeps the last fill.
        For iteration = 0 To 64
            ' Only closed Proximity doors needing an unknown key block movement. Trigger doors and
            ' keyless doors are never added, which matches the assumption reported above.
            Dim locked = world.Query(Of DoorComponent)().Where(Function(pair) pair.Item2.Activation = DoorActivation.Proximity AndAlso Not pair.Item2.IsOpen AndAlso Not String.IsNullOrWhiteSpace(pair.Item2.RequiredKey) AndAlso Not knownKeys.Contains(pair.Item2.RequiredKey)).Select(Function(pair) DoorBody(world, pair.Item1, pair.Item2)).ToArray()
            reachable = Flood(navigation, spawnTransform, locked, platforms)
            Dim beforeKeys = knownKeys.Count
            For Each pickup In pendingPickups.Where(Function(item) item.Item2.Kind = PickupKind.Key)
                If IsReachable(reachable, world.GetComponent(Of TransformComponent)(pickup.Item1)) Then addKey(pickup.Item2.Key)
            Next
            For Each npc In world.Query(Of NpcComponent)().Where(Function(item) item.Item2.DropInventoryOnDefeat)
                Dim inventory As InventoryComponent = Nothing
                ' Keys from NPCs that drop on defeat count once the NPC's position lies in the
                ' reachable set.
                If world.TryGetComponent(Of InventoryComponent)(npc.Item1, inventory) AndAlso inventory.Keys.Count > 0 AndAlso IsReachable(reachable, world.GetComponent(Of TransformComponent)(npc.Item1)) Then
                    For Each key In inventory.Keys : addKey(key) : Next
                End If
            Next
            If knownKeys.Count = beforeKeys Then Exit For
        Next

        ' This counts the points from the final fill.
        report.ReachablePoints = reachable.Count
        For Each pickup In pendingPickups
            report.CheckedItems += 1
            ' Each uncollected pickup is counted and checked, whatever its kind, including keys
            ' already counted as known.
            If Not IsReachable(reachable, world.GetComponent(Of TransformComponent)(pickup.Item1)) Then report.Issues.Add(New ReachabilityIssue With {.EntityId = pickup.Item1.Id, .Name = Name(names, pickup.Item1.Id), .Message = $"{pickup.Item2.Kind} pickup is unreachable from the Player Spawn."})
        Next
        For Each checkpoint In world.Query(Of CheckpointComponent)()
            report.CheckedItems += 1
            If Not IsReachable(reachable, world.GetComponent(Of TransformComponent)(checkpoint.Item1)) Then report.Issues.Add(New ReachabilityIssue With {.EntityId = checkpoint.Item1.Id, .Name = Name(names, checkpoint.Item1.Id), .Message = "Checkpoint is unreachable from the Player Spawn."})
        Next
        For Each [exit] In world.Query(Of ExitComponent)()
            report.CheckedItems += 1
            Dim reason As String = Nothing
            ' Being unreachable takes priority, so an exit gets at most one issue, and the key
            ' reason is only tested when the exit can be reached.
            If Not IsReachable(reachable, world.GetComponent(Of TransformComponent)([exit].Item1)) Then
                reason = "Exit is unreachable from the Player Spawn."
            ElseIf Not String.IsNullOrWhiteSpace([exit].Item2.RequiredKey) AndAlso Not knownKeys.Contains([exit].Item2.RequiredKey) Then
                reason = $"Exit requires key '{[exit].Item2.RequiredKey}', which cannot be reached."
            End If
            If reason IsNot Nothing Then report.Issues.Add(New ReachabilityIssue With {.EntityId = [exit].Item1.Id, .Name = Name(names, [exit].Item1.Id), .Message = reason})
        Next
        ' Every Proximity door whose key never became known is reported, whether or not the flood
        ' ever got near it.
        For Each pair In world.Query(Of DoorComponent)().Where(Function(item) item.Item2.Activation = DoorActivation.Proximity AndAlso Not String.IsNullOrWhiteSpace(item.Item2.RequiredKey))
            If Not knownKeys.Contains(pair.Item2.RequiredKey) Then report.Issues.Add(New ReachabilityIssue With {.EntityId = pair.Item1.Id, .Name = Name(names, pair.Item1.Id), .Message = $"Door key '{pair.Item2.RequiredKey}' cannot be reached before this door."})
        Next
        Return report
    End Function

    ''' <summary>
    ''' Falls back to "Entity 42"-style labels when the id is missing or its name is blank.
    ''' </summary>
    Private Function Name(names As Dictionary(Of UInteger, String), id As UInteger) As String
        Dim value As String = Nothing
        If names.TryGetValue(id, value) AndAlso Not String.IsNullOrWhiteSpace(value) Then Return value
        Return $"Entity {id}"
    End Function

    ''' <summary>
    ''' Builds the blocking box for a locked door. Any whole-degree Ry not divisible by 180 (90,
    ''' 270, or even 45) swaps the scaled width and depth; CInt rounds first, so 179.6 becomes 180
    ''' and counts as unrotated.
    ''' </summary>
    Private Function DoorBody(world As ECS.World, entity As Entity, door As DoorComponent) As ActorBody
        Dim transform = world.GetComponent(Of TransformComponent)(entity)
        Dim rotated = CInt(transform.Ry) Mod 180 <> 0
        Return New ActorBody With {.EntityId = entity.Id, .X = transform.Px, .Y = transform.Py, .Feet = transform.Pz + 0.5F, .Height = door.Height * transform.Sy, .Width = If(rotated, door.Depth * transform.Sz, door.Width * transform.Sx), .Depth = If(rotated, door.Width * transform.Sx, door.Depth * transform.Sz)}
    End Function

    ''' <summary>
    ''' Uses the same +0.5 lift as the spawn and DoorBody so probe heights line up.
    ''' </summary>
    Private Function IsReachable(reachable As List(Of GridNavigationPoint), t As TransformComponent) As Boolean
        Return GridNavigation.Contains(reachable, t.Px, t.Py, t.Pz + 0.5F)
    End Function

    ''' <summary>
    ''' The fill starts from the spawn alone. Each platform whose deck at one end touches the
    ''' reachable set adds standing points beside its other end as new starts, then the fill is
    ''' rerun.
    ''' </summary>
    Private Function Flood(navigation As GridNavigation, spawn As TransformComponent, locked() As ActorBody, platforms As List(Of (Body As ActorBody, Displacement As Vector3))) As List(Of GridNavigationPoint)
        Dim starts As New List(Of GridNavigationPoint) From {New GridNavigationPoint With {.X = spawn.Px, .Y = spawn.Py, .Feet = spawn.Pz + 0.5F}}
        Dim reachable = navigation.FindReachable(starts, locked)
        ' Each platform can be used only once, so the While loop ends after at most
        ' platforms.Count successful links.
        Dim usedPlatforms As New HashSet(Of Integer)
        Dim changed = True
        While changed
            changed = False
            For index = 0 To platforms.Count - 1
                If usedPlatforms.Contains(index) Then Continue For
                Dim body = platforms(index).Body
                ' The deck top is Feet + Height at the start and at the fully displaced end.
                Dim ends() = {(body.X, body.Y, body.Feet + body.Height), (body.X + platforms(index).Displacement.X, body.Y + platforms(index).Displacement.Z, body.Feet + platforms(index).Displacement.Y + body.Height)}
                For endIndex = 0 To 1
                    Dim endpoint = ends(endIndex)
                    Dim other = ends(1 - endIndex)
                    If reachable.Any(Function(point) Beside(point, endpoint.Item1, endpoint.Item2, endpoint.Item3, body)) Then
                        Dim starters = AllStandingPointsBeside(navigation, other.Item1, other.Item2, other.Item3, body, locked)
                        ' Exit For leaves only the end loop. changed forces another full pass,
                        ' because the new points may now reach platforms checked earlier.
                        If starters.Count > 0 Then usedPlatforms.Add(index) : starts.AddRange(starters) : reachable = navigation.FindReachable(starts, locked) : changed = True : Exit For
                    End If
                Next
            Next
        End While
        Return reachable
    End Function

    Private Function Beside(p As GridNavigationPoint, x As Single, y As Single, deck As Single, body As ActorBody) As Boolean
        ' The point must be within StepTolerance of the deck height and within ExtentX + 1 and
        ' ExtentY + 1 of the deck centre horizontally. With ExtentX 1.5, that allows up to 2.5 in
        ' X.
        Return Math.Abs(p.Feet - deck) <= StepTolerance AndAlso Math.Abs(p.X - x) <= body.ExtentX + 1.0F AndAlso Math.Abs(p.Y - y) <= body.ExtentY + 1.0F
    End Function

    Private Function AllStandingPointsBeside(navigation As GridNavigation, x As Single, y As Single, deck As Single, body As ActorBody, locked() As ActorBody) As List(Of GridNavigationPoint)
        Dim points As New List(Of GridNavigationPoint)
        ' Scans every cell within one unit of the deck's footprint. For x = 4.0 and ExtentX 1,
        ' cellX runs from 2 to 6, giving centres 2.5 to 6.5.
        For cellY = CInt(Math.Floor(y - body.ExtentY - 1.0F)) To CInt(Math.Floor(y + body.ExtentY + 1.0F))
            For cellX = CInt(Math.Floor(x - body.ExtentX - 1.0F)) To CInt(Math.Floor(x + body.ExtentX + 1.0F))
                Dim pointX = cellX + 0.5F
                Dim pointY = cellY + 0.5F
                ' Skips cells whose centre lies over the deck itself, so only the surrounding ring
                ' remains. In the example, centres 3.5 and 4.5 (within 1.01) are skipped when Y
                ' also overlaps, while 2.5 (1.5 away) is kept.
                If Math.Abs(pointX - x) <= body.ExtentX + 0.01F AndAlso Math.Abs(pointY - y) <= body.ExtentY + 0.01F Then Continue For
                ' Only standing points at deck height (within StepTolerance) count as places to
                ' step off the platform.
                points.AddRange(navigation.StandingPoints(cellX, cellY).Where(Function(p) Math.Abs(p.Feet - deck) <= StepTolerance))
            Next
        Next
        Return points
    End Function
End Module

End Namespace
