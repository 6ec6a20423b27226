' Builds a lazily cached waypoint graph over a GridMap and answers reachability and path queries
' on it. Each node is a cell column (x, y) on a layer Z, turned into a standing point by placing a
' GridBodyController of the given radius and height at the cell center. Edges come from simulating
' a move (Travel) or a portal use (Climb) and are cached per ordered key pair without actors;
' actor obstacles are re-simulated on each query. FindReachable floods the graph breadth-first
' from one or more start samples, and FindPath runs A* toward the closest standing point around
' the target. Nothing shown clears the caches, so they keep what the map looked like when each key
' was first probed.
Imports System.Numerics
Imports TaldaNex.Engine.Core.World.Grid

Namespace Core.Runtime

    ''' <summary>
    ''' Waypoint graph for grid movement.
    ''' </summary>
    Public Class GridNavigation

        Private ReadOnly _map As GridMap

        ''' <summary>
        ''' Body radius and height, passed to every GridBodyController probe so all points and edges
        ''' are judged for one body size.
        ''' </summary>
        Private ReadOnly _radius As Single

        Private ReadOnly _height As Single

        ''' <summary>
        ''' Standing point per (x, y, layer Z) key. Nothing is stored for keys that could not be
        ''' placed, so a failed probe is cached and never retried.
        ''' </summary>
        Private ReadOnly _points As New Dictionary(Of (Integer, Integer, Integer), GridNavigationPoint?)()

        ''' <summary>
        ''' Directed edge results keyed by (from, to), computed with no actor obstacles. The value
        ''' is reused for any later query that reaches the same pair.
        ''' </summary>
        Private ReadOnly _edges As New Dictionary(Of ((Integer, Integer, Integer), (Integer, Integer, Integer)), Boolean)()

        ''' <summary>
        ''' Four-way offsets for walking edges; diagonals are not graph edges, although start and
        ''' target seeding scan a full 3x3 block.
        ''' </summary>
        Private Shared ReadOnly Offsets() As (Integer, Integer) = { (0, 1), (1, 0), (0, -1), (-1, 0) }

        Public Sub New(map As GridMap, radius As Single, height As Single)
            _map = map
            _radius = radius
            _height = height
        End Sub

        ''' <summary>
        ''' Resolves a key to a standing point, caching hits and misses alike. For key (3, 4, 1) a
        ''' body is placed at (3.5, 4.5) on layer 1, and the point takes the X, Y, feet and layer
        ''' the controller settled on, not the raw center.
        ''' </summary>
        Private Function Point(key As (Integer, Integer, Integer)) As GridNavigationPoint?
            Dim cached As GridNavigationPoint?
            cached = Nothing
            If _points.TryGetValue(key, cached) Then
                Return cached
            End If
            ' Keys outside the map are cached as empty without building a controller.
            If key.Item1 >= 0 AndAlso key.Item2 >= 0 AndAlso key.Item1 < _map.Width AndAlso key.Item2 < _map.Height Then
                Dim bodyController As GridBodyController
                Try
                    ' An ArgumentException from the constructor is taken to mean the cell cannot
                    ' hold the body; cached stays Nothing and is stored as a miss.
                    bodyController = New GridBodyController(_map, key.Item1 + 0.5F, key.Item2 + 0.5F, key.Item3, _radius, _height)
                    cached = New GridNavigationPoint() With {.X = bodyController.X, .Y = bodyController.Y, .Feet = bodyController.FeetHeight, .Elevation = bodyController.LayerZ}
                Catch ex As ArgumentException
                End Try
            End If
            _points(key) = cached
            Return cached
        End Function

        ''' <summary>
        ''' Returns the nearest portal waypoints above and below the current floor level.
        ''' </summary>
        Private Function PortalNeighbors(key As (Integer, Integer, Integer), current As GridNavigationPoint) As List(Of (Integer, Integer, Integer))
            Dim neighbors As New List(Of (Integer, Integer, Integer))()

            ' Collects the portal cells of this column that are not blocked, one per distinct feet
            ' height (within 0.01), in layer order.
            Dim floor As New List(Of ((Integer, Integer, Integer), GridNavigationPoint))()
            For Each layer In _map.Layers
                Dim cell = layer.GetCell(key.Item1, key.Item2)
                If (cell.Flags And CellFlags.Portal) <> 0 AndAlso (cell.Flags And CellFlags.Blocked) = 0 Then
                    Dim portalKey = (key.Item1, key.Item2, layer.Z)
                    Dim portal = Point(portalKey)
                    If portal.HasValue AndAlso Not floor.Any(Function(item) Math.Abs(item.Item2.Feet - portal.Value.Feet) < 0.01F) Then
                        floor.Add((portalKey, portal.Value))
                    End If
                End If
            Next

            ' Portal links exist only when the current point coincides with one of those portal
            ' points (feet within 0.01, X and Y within 0.002); a point merely in the same column
            ' gets none.
            If Not floor.Any(Function(item) Math.Abs(item.Item2.Feet - current.Feet) < 0.01F AndAlso Math.Abs(item.Item2.X - current.X) < 0.002F AndAlso Math.Abs(item.Item2.Y - current.Y) < 0.002F) Then
                Return neighbors
            End If

            ' Links at most one portal upward, the lowest one above, and one downward, the highest
            ' one below. With portals at feet 0, 3 and 6 and current feet 3, the neighbors are 6
            ' and then 0.
            neighbors.AddRange(floor.Where(Function(item) item.Item2.Feet > current.Feet + 0.01F).OrderBy(Function(item) item.Item2.Feet).Select(Function(item) item.Item1).Take(1))
            neighbors.AddRange(floor.Where(Function(item) item.Item2.Feet < current.Feet - 0.01F).OrderByDescending(Function(item) item.Item2.Feet).Select(Function(item) item.Item1).Take(1))
            Return neighbors
        End Function

        ''' <summary>
        ''' Places a body at the source feet, applies actors, and uses the portal in the direction
        ''' of the destination. It succeeds only if the body lands within 0.002 of the destination
        ''' feet, so a portal that carries it to another floor does not count as this edge.
        ''' </summary>
        Private Function Climb(source As GridNavigationPoint, destination As GridNavigationPoint, obstacles() As ActorBody) As Boolean
            Dim body = GridBodyController.TryAtFeet(_map, source.X, source.Y, source.Feet, _radius, _height)
            If body Is Nothing Then Return False
            body.SetActorObstacles(obstacles)
            Return body.TryUsePortal(If(destination.Feet > source.Feet, 1, -1)) AndAlso Math.Abs(body.FeetHeight - destination.Feet) < 0.002F
        End Function

        Public Function FindReachable(startX As Single, startY As Single, startFeet As Single, Optional obstacles As IEnumerable(Of ActorBody) = Nothing) As List(Of GridNavigationPoint)
            ' Elevation is left at its default here; TryAtFeet resolves the layer from the feet
            ' height.
            Return FindReachable({New GridNavigationPoint() With {.X = startX, .Y = startY, .Feet = startFeet}}, obstacles)
        End Function

        Public Function FindReachable(starts As IEnumerable(Of GridNavigationPoint), Optional obstacles As IEnumerable(Of ActorBody) = Nothing) As List(Of GridNavigationPoint)
            ' A missing obstacle sequence becomes an empty array, so the later Length checks skip
            ' actor re-simulation.
            Dim actorObstacles() As ActorBody = If(obstacles IsNot Nothing, obstacles.ToArray(), Nothing)
            If actorObstacles Is Nothing Then actorObstacles = Array.Empty(Of ActorBody)()

            Dim reachable As New List(Of GridNavigationPoint)()
            ' visited holds keys already enqueued; known dedupes output by exact X and Y and feet
            ' rounded to hundredths (feet 1.004 gives 100, 1.006 gives 101), so keys resolving to
            ' one spot appear once.
            Dim visited As New HashSet(Of (Integer, Integer, Integer))()
            Dim queue As New Queue(Of (Integer, Integer, Integer))()
            Dim known As New HashSet(Of (Single, Single, Integer))()
            For Each sample In starts
                ' Samples that cannot hold the body are skipped without error; with no valid start
                ' the result is empty.
                Dim bodyController = GridBodyController.TryAtFeet(_map, sample.X, sample.Y, sample.Feet, _radius, _height)
                If bodyController IsNot Nothing Then
                    Dim start As New GridNavigationPoint() With {
                        .X = bodyController.X,
                        .Y = bodyController.Y,
                        .Feet = bodyController.FeetHeight,
                        .Elevation = bodyController.LayerZ
                    }
                    If known.Add((start.X, start.Y, CInt(start.Feet * 100))) Then
                        reachable.Add(start)
                    End If
                    ' Connects an arbitrary start position to the grid by trying a direct move,
                    ' with actors, to every standing point in the surrounding 3x3 tiles on every
                    ' layer.
                    For tileY = CInt(Math.Floor(bodyController.Y)) - 1 To CInt(Math.Floor(bodyController.Y)) + 1
                        For tileX = CInt(Math.Floor(bodyController.X)) - 1 To CInt(Math.Floor(bodyController.X)) + 1
                            For Each layer In _map.Layers
                                Dim key = (tileX, tileY, layer.Z)
                                Dim candidate = Point(key)
                                If candidate.HasValue AndAlso visited.Contains(key) = False AndAlso Travel(start, candidate.Value, actorObstacles) Then
                                    visited.Add(key)
                                    queue.Enqueue(key)
                                End If
                            Next
                        Next
                    Next
                End If
            Next
            While queue.Count > 0
                Dim key = queue.Dequeue()
                ' Value is safe here because only keys whose point exists are ever enqueued.
                Dim currentPoint = Point(key).Value
                If known.Add((currentPoint.X, currentPoint.Y, CInt(currentPoint.Feet * 100))) Then
                    reachable.Add(currentPoint)
                End If
                For Each neighbor In Neighbors(key, currentPoint)
                    If visited.Contains(neighbor.Item1) Then Continue For
                    ' Cached edges ignore actors, so when actors exist each candidate edge is
                    ' simulated again with them before it is accepted.
                    If actorObstacles.Length > 0 Then
                        Dim neighborPoint = Point(neighbor.Item1).Value
                        Dim allowed As Boolean
                        If neighbor.Item2 Then
                            allowed = Climb(currentPoint, neighborPoint, actorObstacles)
                        Else
                            allowed = Travel(currentPoint, neighborPoint, actorObstacles)
                        End If
                        If allowed = False Then Continue For
                    End If
                    ' Marking on enqueue rather than dequeue keeps each key in the queue at most
                    ' once.
                    visited.Add(neighbor.Item1)
                    queue.Enqueue(neighbor.Item1)
                Next
            End While
            Return reachable
        End Function

        ''' <summary>
        ''' Returns the distinct standing points of a cell column.
        ''' </summary>
        Public Function StandingPoints(cellX As Integer, cellY As Integer) As List(Of GridNavigationPoint)
            ' Keeps one point per feet height (within 0.002) in layer order, so layers that
            ' resolve to the same floor collapse into one entry.
            Dim points As New List(Of GridNavigationPoint)()
            For Each layer In _map.Layers
                Dim candidate = Point((cellX, cellY, layer.Z))
                If candidate.HasValue AndAlso Not points.Any(Function(item) Math.Abs(item.Feet - candidate.Value.Feet) < 0.002F) Then
                    points.Add(candidate.Value)
                End If
            Next
            Return points
        End Function

        ''' <summary>
        ''' Checks whether a reachable point list contains the supplied position.
        ''' </summary>
        Public Shared Function Contains(reachable As IEnumerable(Of GridNavigationPoint), x As Single, y As Single, feet As Single) As Boolean
            ' Loose, inclusive match: within 0.8 on X and Y and 0.3 on feet.
            Return reachable.Any(Function(item) Math.Abs(item.X - x) <= 0.8F AndAlso Math.Abs(item.Y - y) <= 0.8F AndAlso Math.Abs(item.Feet - feet) <= 0.3F)
        End Function

        Private Function Neighbors(key As (Integer, Integer, Integer), current As GridNavigationPoint) As List(Of ((Integer, Integer, Integer), Boolean))
            Dim result As New List(Of ((Integer, Integer, Integer), Boolean))()

            For Each offset In Offsets
                ' Walking edges only look at layers within one Z of the current key.
                For Each layer In _map.Layers.Where(Function(item) Math.Abs(item.Z - key.Item3) <= 1)
                    Dim neighborKey = (key.Item1 + offset.Item1, key.Item2 + offset.Item2, layer.Z)
                    Dim candidate As GridNavigationPoint? = Point(neighborKey)
                    If candidate.HasValue Then
                        Dim cacheKey = (key, neighborKey)
                        Dim canTravel As Boolean
                        ' Edges are computed once without actors and then served from the cache.
                        If _edges.TryGetValue(cacheKey, canTravel) = False Then
                            canTravel = Travel(current, candidate.Value, Array.Empty(Of ActorBody)())
                            _edges(cacheKey) = canTravel
                        End If
                        If canTravel Then
                            result.Add((neighborKey, False))
                        End If
                    End If
                Next
            Next

            ' Portal edges are flagged True so callers re-check them with Climb and FindPath adds
            ' its portal cost.
            For Each neighborKey In PortalNeighbors(key, current)
                Dim cacheKey = (key, neighborKey)
                Dim canClimb As Boolean
                If _edges.TryGetValue(cacheKey, canClimb) = False Then
                    canClimb = Climb(current, Point(neighborKey).Value, Array.Empty(Of ActorBody)())
                    _edges(cacheKey) = canClimb
                End If
                If canClimb Then
                    result.Add((neighborKey, True))
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Simulates moving the body by the source-to-destination delta. The edge holds only if the
        ''' body ends within 0.002 of the destination on X, Y and feet, so moves that are blocked,
        ''' slide, or settle at another height fail.
        ''' </summary>
        Private Function Travel(source As GridNavigationPoint, destination As GridNavigationPoint, obstacles() As ActorBody) As Boolean
            Dim body = GridBodyController.TryAtFeet(_map, source.X, source.Y, source.Feet, _radius, _height)
            If body Is Nothing Then Return False
            body.SetActorObstacles(obstacles)
            body.MoveBy(destination.X - source.X, destination.Y - source.Y)
            Return Math.Abs(body.X - destination.X) < 0.002F AndAlso Math.Abs(body.Y - destination.Y) < 0.002F AndAlso Math.Abs(body.FeetHeight - destination.Feet) < 0.002F
        End Function

        Public Function FindPath(start As GridBodyController, targetX As Single, targetY As Single, targetFeet As Single, obstacles As IEnumerable(Of ActorBody)) As List(Of GridNavigationPoint)
            ' Unlike FindReachable, obstacles is enumerated directly, so callers pass a sequence,
            ' empty if there are no actors.
            Dim actorObstacles() As ActorBody = obstacles.ToArray()
            Dim startKey As (Integer, Integer, Integer) = (CInt(Math.Floor(start.X)), CInt(Math.Floor(start.Y)), start.LayerZ)
            Dim targetTileX As Integer = CInt(Math.Floor(targetX))
            Dim targetTileY As Integer = CInt(Math.Floor(targetY))

            ' Goal candidates are standing points in the 3x3 tiles around the target on any layer,
            ' with feet within 0.8 of the target, costed by straight 3D distance.
            Dim endpoints As New List(Of ((Integer, Integer, Integer), GridNavigationPoint, Single))()
            For tileY = targetTileY - 1 To targetTileY + 1
                For tileX = targetTileX - 1 To targetTileX + 1
                    For Each layer In _map.Layers
                        Dim key = (tileX, tileY, layer.Z)
                        Dim candidate As GridNavigationPoint? = Point(key)
                        If candidate.HasValue = False Then Continue For
                        If Math.Abs(candidate.Value.Feet - targetFeet) > 0.8F Then Continue For
                        Dim cost As Single = CSng(Math.Sqrt(Math.Pow(candidate.Value.X - targetX, 2) + Math.Pow(candidate.Value.Y - targetY, 2) + Math.Pow(candidate.Value.Feet - targetFeet, 2)))
                        endpoints.Add((key, candidate.Value, cost))
                    Next
                Next
            Next
            ' With no candidate, an empty path is returned before any search.
            If endpoints.Count = 0 Then Return New List(Of GridNavigationPoint)()
            ' Ties in distance go to the lower layer Z, then lower Y, then lower X, so the goal
            ' choice does not depend on layer enumeration order.
            Dim goal = endpoints.OrderBy(Function(item) item.Item3).ThenBy(Function(item) item.Item1.Item3).ThenBy(Function(item) item.Item1.Item2).ThenBy(Function(item) item.Item1.Item1).First()
            ' Priority is (f score, sequence); the rising sequence makes equal f scores leave in
            ' insertion order.
            Dim open As New PriorityQueue(Of (Integer, Integer, Integer), (Single, Integer))()
            Dim scores As New Dictionary(Of (Integer, Integer, Integer), Single)()
            Dim parents As New Dictionary(Of (Integer, Integer, Integer), (Integer, Integer, Integer))()
            Dim sequence As Integer = 0
            ' The body's exact position acts as a virtual start that is not a graph node, so
            ' seeded keys have no parent and a found path begins at its first seed.
            Dim previousPoint As New GridNavigationPoint() With {
                .X = start.X,
                .Y = start.Y,
                .Feet = start.FeetHeight,
                .Elevation = start.LayerZ
            }
            ' Seeds the open set with points in the 3x3 tiles around the start, layers within one
            ' Z, reachable by a direct move with actors; g is the direct distance.
            For tileY = startKey.Item2 - 1 To startKey.Item2 + 1
                For tileX = startKey.Item1 - 1 To startKey.Item1 + 1
                    For Each layer In _map.Layers.Where(Function(item) Math.Abs(item.Z - startKey.Item3) <= 1)
                        Dim key = (tileX, tileY, layer.Z)
                        Dim candidate = Point(key)
                        If candidate.HasValue = False Then Continue For
                        If Not Travel(previousPoint, candidate.Value, actorObstacles) Then Continue For
                        Dim score = Distance(previousPoint, candidate.Value)
                        scores(key) = score
                        open.Enqueue(key, (score + Distance(candidate.Value, goal.Item2), sequence))
                        sequence += 1
                    Next
                Next
            Next
            Dim closed As New HashSet(Of (Integer, Integer, Integer))()
            ' Keys whose current best parent link is a portal edge; used to set ViaPortal when the
            ' path is rebuilt.
            Dim portals As New HashSet(Of (Integer, Integer, Integer))()
            Dim expanded As Integer = 0
            ' Search is capped at 4096 expanded keys; hitting the cap returns an empty list, just
            ' like an unreachable goal.
            While open.Count > 0 AndAlso expanded < 4096
                Dim key = open.Dequeue()
                ' Stale queue entries for keys already expanded are dropped here, since the queue
                ' has no decrease-key.
                If closed.Add(key) = False Then Continue While
                expanded += 1
                Dim currentPoint = Point(key).Value
                ' Rebuilds the path by following parents back to a seed, then reverses it so it
                ' runs start to goal.
                If key.Equals(goal.Item1) Then
                    Dim path As New List(Of GridNavigationPoint)()
                    While True
                        Dim item = Point(key).Value
                        item.ViaPortal = portals.Contains(key)
                        path.Add(item)
                        If parents.ContainsKey(key) = False Then Exit While
                        key = parents(key)
                    End While
                    path.Reverse()
                    Return path
                End If
                For Each neighbor In Neighbors(key, currentPoint)
                    Dim neighborKey = neighbor.Item1
                    If closed.Contains(neighborKey) Then Continue For
                    Dim neighborPoint = Point(neighborKey).Value
                    If actorObstacles.Length > 0 Then
                        Dim allowed As Boolean
                        If neighbor.Item2 Then
                            allowed = Climb(currentPoint, neighborPoint, actorObstacles)
                        Else
                            allowed = Travel(currentPoint, neighborPoint, actorObstacles)
                        End If
                        If allowed = False Then Continue For
                    End If
                    ' Portal edges cost 0.5 more than their length. A portal from feet 0 to 3 in
                    ' one column costs 3 + 0.5 = 3.5.
                    Dim tentative = scores(key) + Distance(currentPoint, neighborPoint) + If(neighbor.Item2, 0.5F, 0)
                    Dim known As Single
                    ' Only a strictly better score replaces a known one, seeds included, so a seed
                    ' reached more cheaply through another key gains a parent.
                    If scores.TryGetValue(neighborKey, known) AndAlso known <= tentative Then Continue For
                    scores(neighborKey) = tentative
                    parents(neighborKey) = key
                    ' Keeps the portal flag in step with whichever parent link won.
                    If neighbor.Item2 Then portals.Add(neighborKey) Else portals.Remove(neighborKey)
                    open.Enqueue(neighborKey, (tentative + Distance(neighborPoint, goal.Item2), sequence))
                    sequence += 1
                Next
            End While
            Return New List(Of GridNavigationPoint)()
        End Function

        ''' <summary>
        ''' Euclidean distance over X, Y and feet, used both as step cost and as the A* heuristic
        ''' toward the goal point.
        ''' </summary>
        Private Shared Function Distance(a As GridNavigationPoint, b As GridNavigationPoint) As Single
            Return CSng(Math.Sqrt(Math.Pow(a.X - b.X, 2) + Math.Pow(a.Y - b.Y, 2) + Math.Pow(a.Feet - b.Feet, 2)))
        End Function

    End Class

End Namespace
