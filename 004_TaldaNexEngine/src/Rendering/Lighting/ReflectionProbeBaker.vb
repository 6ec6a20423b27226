' Bakes reflection probes for a grid map in two stages. Place floods each layer's walkable cells
' into 4-connected areas and picks probe cells on a spacing grid, and ProbeBox gives each probe
' its box and eye-height centre. Bake then traces every level-0 texel of each probe through Shade,
' which lights the first surface hit. After that it fills four smaller roughness levels with
' Prefilter, which reads only the finished level 0, so the shading pass must complete before
' prefiltering starts. Cancellation reaches both parallel passes, and too many probes stop the
' bake before any tracing.
Imports System.IO
Imports System.Numerics
Imports System.Threading
Imports System.Threading.Tasks
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid

Namespace Rendering.Lighting
    ''' <summary>
    ''' Editor-time bake for reflection probes. Places probes on every open walkable area,
    ''' records the box each probe stands inside, and renders each cubemap pixel against the
    ''' traced scene.
    ''' </summary>
    Public Module ReflectionProbeBaker

        ''' <summary>
        ''' Side length of each probe's square level-0 texel grid; level k is 128 &gt;&gt; k, so
        ''' level 4 is 8 by 8.
        ''' </summary>
        Private Const CubePixels = 128
        ''' <summary>
        ''' Place throws once the whole map yields more probes than this.
        ''' </summary>
        Private Const MaxProbes = 128
        ''' <summary>
        ''' Most cells a probe box may grow in each lateral direction.
        ''' </summary>
        Private Const MaxBox = 32
        ''' <summary>
        ''' Ceiling height above the layer when no solid is found in the 16-unit upward scan.
        ''' </summary>
        Private Const CeilingDistance = 8.5F
        ''' <summary>
        ''' Forwarded with HeadClearance as the two margin pairs given to
        ''' GridCellGeometry.TryGetSolidBounds by SolidAt.
        ''' </summary>
        Private Const Clearance = 0.45F
        Private Const HeadClearance = 0.55F
        ''' <summary>
        ''' Height above the layer at which lateral reach tests for solids, so low obstacles below
        ''' it do not stop a box.
        ''' </summary>
        Private Const CorridorReach = 1.5F

        ''' <summary>
        ''' Reads open space off a raw map. Each walkable area of every layer is flooded, and the
        ''' cells nearest a grid of the given spacing become probes; an area with none of them
        ''' close gets one probe at the cell nearest its centroid.
        ''' </summary>
        Public Function Place(
            map As GridMap,
            spacing As Single) As List(Of (Center As Vector3, BoxMinimum As Vector3, BoxMaximum As Vector3))
            Dim probes As New List(Of (Center As Vector3, BoxMinimum As Vector3, BoxMaximum As Vector3))
            ' CInt rounds to nearest with ties to even, so spacing 3.7 gives step 4 and spacing
            ' 2.5 gives 2; the floor of 2 keeps step positive.
            Dim [step] = Math.Max(2, CInt(spacing))
            For Each layer In map.Layers.OrderBy(Function(item) item.Z)
                ' Walkability is computed once per layer so the flood fill below reads a table
                ' instead of re-querying the map.
                Dim walkable(map.Width - 1, map.Height - 1) As Boolean
                For cellY = 0 To map.Height - 1
                    For cellX = 0 To map.Width - 1
                        walkable(cellX, cellY) = IsWalkable(map, layer, cellX, cellY)
                    Next
                Next
                Dim visited(map.Width - 1, map.Height - 1) As Boolean
                For cellY = 0 To map.Height - 1
                    For cellX = 0 To map.Width - 1
                        If Not walkable(cellX, cellY) OrElse visited(cellX, cellY) Then Continue For
                        Dim area As New List(Of (Integer, Integer))
                        ' Breadth-first flood over 4-connected neighbours; marking cells visited
                        ' when enqueued keeps each cell in exactly one area.
                        Dim frontier As New Queue(Of (Integer, Integer))
                        frontier.Enqueue((cellX, cellY))
                        visited(cellX, cellY) = True
                        While frontier.Count > 0
                            Dim coordinate = frontier.Dequeue()
                            area.Add(coordinate)
                            For Each offset In {(1, 0), (-1, 0), (0, 1), (0, -1)}
                                Dim nextX = coordinate.Item1 + offset.Item1
                                Dim nextY = coordinate.Item2 + offset.Item2
                                If nextX < 0 OrElse nextY < 0 OrElse nextX >= map.Width OrElse
                                   nextY >= map.Height OrElse visited(nextX, nextY) OrElse
                                   Not walkable(nextX, nextY) Then Continue For
                                visited(nextX, nextY) = True
                                frontier.Enqueue((nextX, nextY))
                            Next
                        End While
                        ' A set, so two grid points that snap to the same cell give only one
                        ' probe.
                        Dim taken As New HashSet(Of (Integer, Integer))
                        Dim minX = area.Min(Function(c) c.Item1)
                        Dim maxX = area.Max(Function(c) c.Item1)
                        Dim minY = area.Min(Function(c) c.Item2)
                        Dim maxY = area.Max(Function(c) c.Item2)
                        ' Grid points start (step - 1) \ 2 cells inside the area's bounding box;
                        ' with step 4 they sit at minX + 1, minX + 5 and so on.
                        For y = minY + ([step] - 1) \ 2 To maxY Step [step]
                            For x = minX + ([step] - 1) \ 2 To maxX Step [step]
                                ' Nearest area cell by squared distance; OrderBy is stable, so
                                ' ties go to the cell met first in flood order.
                                Dim best = area.OrderBy(
                                    Function(c) (c.Item1 - x) * (c.Item1 - x) + (c.Item2 - y) * (c.Item2 - y)).First()
                                ' Accepted only within step * step \ 2 squared cells: step 4
                                ' allows 8 (about 2.8 cells), step 3 allows 4 after integer
                                ' division.
                                If (best.Item1 - x) * (best.Item1 - x) + (best.Item2 - y) * (best.Item2 - y) <= [step] * [step] \ 2 Then _
                                    taken.Add(best)
                            Next
                        Next
                        ' Fallback so every area still gets a probe when all its grid points fall
                        ' outside it, such as a thin diagonal corridor.
                        If taken.Count = 0 Then
                            ' The centroid is fractional and may lie outside a concave area, so
                            ' the nearest real cell is used instead.
                            Dim centroid = (X:=area.Average(Function(c) c.Item1), Y:=area.Average(Function(c) c.Item2))
                            taken.Add(area.OrderBy(
                                Function(c) (c.Item1 - centroid.X) * (c.Item1 - centroid.X) +
                                            (c.Item2 - centroid.Y) * (c.Item2 - centroid.Y)).First())
                        End If
                        ' Row-major order makes the output independent of hash set iteration
                        ' order.
                        For Each mark In taken.OrderBy(Function(c) c.Item2).ThenBy(Function(c) c.Item1)
                            probes.Add(ProbeBox(map, layer.Z, mark.Item1, mark.Item2))
                        Next
                    Next
                Next
            Next
            ' Checked after all layers so the message reports the full count.
            If probes.Count > MaxProbes Then
                Throw New InvalidDataException(
                    $"This level needs {probes.Count} reflection probes; the limit is {MaxProbes}. " &
                    $"Increase Reflection probe spacing.")
            End If
            Return probes
        End Function

        Private Function IsWalkable(map As GridMap, layer As GridLayer, x As Integer, y As Integer) As Boolean
            Dim cell = layer.GetCell(x, y)
            ' A probe cell needs a cube floor, no Blocked flag and no solid at the two heights
            ' above the layer.
            Return cell.Primitive = CellPrimitiveType.Cube AndAlso
                   (cell.Flags And CellFlags.Blocked) = 0 AndAlso
                   Not SolidAt(map, x, y, layer.Z + 1) AndAlso
                   Not SolidAt(map, x, y, layer.Z + 2)
        End Function

        Private Function SolidAt(map As GridMap, x As Integer, y As Integer, height As Single) As Boolean
            ' Cells outside the map count as solid, so box growth stops at the map edge.
            If x < 0 OrElse y < 0 OrElse x >= map.Width OrElse y >= map.Height Then Return True
            For Each layer In map.Layers
                Dim bottom As Single
                Dim top As Single
                ' Every layer is checked, so geometry from other layers overlapping this height
                ' also counts; the bounds test is inclusive at both ends.
                If GridCellGeometry.TryGetSolidBounds(layer.GetCell(x, y), layer.Z, Clearance, HeadClearance,
                                                      Clearance, HeadClearance, bottom, top) AndAlso
                   height >= bottom AndAlso height <= top Then Return True
            Next
            Return False
        End Function

        Private Function HasFloor(map As GridMap, layer As Integer, x As Integer, y As Integer) As Boolean
            ' A floor exists when some solid span at this cell contains the layer's own height.
            Return x >= 0 AndAlso y >= 0 AndAlso x < map.Width AndAlso y < map.Height AndAlso
                   SolidAt(map, x, y, layer)
        End Function

        ''' <summary>
        ''' Extends the box from the probe's cell in the four lateral directions until a solid, a
        ''' missing floor or the box length stops it, and upwards to half a metre below the nearest
        ''' solid directly overhead.
        ''' </summary>
        Private Function ProbeBox(
            map As GridMap,
            z As Integer,
            cellX As Integer,
            cellY As Integer) As (Center As Vector3, BoxMinimum As Vector3, BoxMaximum As Vector3)
            ' Returns how many cells can be added in one direction; if the cell two steps east is
            ' a wall, distance 2 fails and reach returns 1.
            Dim reach = Function(dx As Integer, dy As Integer) As Integer
                            For distance = 1 To MaxBox
                                Dim x = cellX + dx * distance
                                Dim y = cellY + dy * distance
                                If SolidAt(map, x, y, z + CorridorReach) OrElse
                                   Not HasFloor(map, z, x, y) Then Return distance - 1
                            Next
                            Return MaxBox
                        End Function
            Dim xNegative = reach(-1, 0)
            Dim xPositive = reach(1, 0)
            Dim ySouth = reach(0, -1)
            Dim yNorth = reach(0, 1)
            Dim ceiling = z + CeilingDistance
            ' Scans whole units above the layer; a solid at z + 3 sets the ceiling to z + 2.5.
            For height = z + 1 To z + 16
                If SolidAt(map, cellX, cellY, height) Then
                    ceiling = height - 0.5F
                    Exit For
                End If
            Next
            ' World coordinates are centred on the map and grid Y becomes world Z; with width 64,
            ' cell 10 spans -22 to -21.
            Dim halfWidth = map.Width * 0.5F
            Dim halfHeight = map.Height * 0.5F
            Dim boxMinimum = New Vector3(cellX - xNegative - halfWidth, z + 0.5F, cellY - ySouth - halfHeight)
            Dim boxMaximum = New Vector3(cellX + 1 + xPositive - halfWidth, ceiling, cellY + 1 + yNorth - halfHeight)
            ' Eye height is 1.7 above the layer unless the box is low: a ceiling of z + 2.5 gives
            ' the midpoint z + 1.5.
            Dim eyeHeight = Math.Min(z + 1.7F, (z + 0.5F + ceiling) * 0.5F)
            Return (New Vector3(cellX + 0.5F - halfWidth, eyeHeight, cellY + 0.5F - halfHeight),
                    boxMinimum, boxMaximum)
        End Function

        Public Function Bake(
            map As GridMap,
            world As World,
            vfs As IVirtualFileSystem,
            Optional indirect As ProbeGrid = Nothing,
            Optional cancellation As CancellationToken = Nothing) As ReflectionProbeSet
            Dim lighting = SceneLighting.Capture(world, map.Width, map.Height)
            ' Baking needs captured scene lighting, so it fails here before any placement or
            ' tracing.
            If Not lighting.Enabled Then
                Throw New InvalidDataException("Enable level lighting before baking reflection probes.")
            End If
            Dim settings = lighting.Settings
            Dim environment = New EnvironmentMapCache().Load(vfs, settings.EnvironmentPath)
            Dim placement = Place(map, settings.ReflectionProbeSpacing)
            Dim geometry As New LightingGeometry(map, world, vfs, True)
            Dim ambient As New Vector3(settings.AmbientRed, settings.AmbientGreen, settings.AmbientBlue)
            ' Indirect light is used only when a grid is passed and the level setting is on; Shade
            ' relies on this flag rather than checking for Nothing.
            Dim useIndirect = indirect IsNot Nothing AndAlso settings.IndirectLighting
            Dim result As New ReflectionProbeSet With {
                .Spacing = settings.ReflectionProbeSpacing,
                .Centers = placement.Select(Function(p) p.Center).ToArray(),
                .BoxMinimums = placement.Select(Function(p) p.BoxMinimum).ToArray(),
                .BoxMaximums = placement.Select(Function(p) p.BoxMaximum).ToArray()
            }
            ' Pixels holds every roughness level of each probe in one block of TexelsPerProbe;
            ' Distances holds only level 0.
            result.Pixels = New Vector3(placement.Count * ReflectionProbeSet.TexelsPerProbe - 1) {}
            result.Distances = New Single(placement.Count * CubePixels * CubePixels - 1) {}
            Dim size = CubePixels
            For index = 0 To placement.Count - 1
                Dim center = placement(index).Center
                Dim texelStart = index * ReflectionProbeSet.TexelsPerProbe
                Dim distanceStart = index * size * size
                ' Called once per probe with its centre, before any of that probe's rays, and
                ' outside the parallel loop, so all rows trace the same geometry state.
                geometry.FaceSprites(center)
                ' Rows run in parallel and write disjoint indices; cancelling the token makes
                ' Parallel.For throw OperationCanceledException.
                Parallel.For(0, size,
                    New ParallelOptions With {.CancellationToken = cancellation},
                    Sub(row)
                        For column = 0 To size - 1
                            ' Texel centres are used, so column 0 of 128 decodes from u = 0.0039.
                            Dim direction = ReflectionProbeSet.Decode(New Vector2(
                                (column + 0.5F) / size, (row + 0.5F) / size))
                            Dim distance As Single
                            result.Pixels(texelStart + row * size + column) =
                                Shade(geometry, lighting, environment, indirect, useIndirect, ambient,
                                      center, direction, distance)
                            ' Mirror distance clamp: keeps the texel distances bounded.
                            result.Distances(distanceStart + row * size + column) = Math.Clamp(distance, 0.05F, 10000.0F)
                        Next
                    End Sub)
                ' Each roughness level is prefiltered at half the resolution of the last.
                For level = 1 To 4
                    Dim levelSize = size >> level
                    ' LevelOffset places each smaller level after level 0 inside the probe's texel
                    ' block.
                    Dim levelTexelStart = texelStart + ReflectionProbeSet.LevelOffset(level)
                    ' Level 1 to 4 gives roughness 0.25, 0.5, 0.75 and 1.0.
                    Dim levelRoughness = level / 4.0F
                    Parallel.For(0, levelSize,
                        New ParallelOptions With {.CancellationToken = cancellation},
                        Sub(row)
                            For column = 0 To levelSize - 1
                                Dim direction = ReflectionProbeSet.Decode(New Vector2(
                                    (column + 0.5F) / levelSize, (row + 0.5F) / levelSize))
                                ' Prefilter reads only level 0, which the previous Parallel.For
                                ' completed, and each level writes its own range, so reads and
                                ' writes never overlap.
                                result.Pixels(levelTexelStart + row * levelSize + column) =
                                    Prefilter(result.Pixels, texelStart, size, direction, levelRoughness)
                            Next
                        End Sub)
                Next
            Next
            result.Validate()
            Return result
        End Function

        ''' <summary>
        ''' Shades the first surface a ray from the probe centre hits: ambient, indirect probe and
        ''' environment diffuse light plus every unshadowed light. An emissive surface returns its
        ''' own colour, and a miss samples the environment, or the ambient colour without one.
        ''' </summary>
        Private Function Shade(
            geometry As LightingGeometry,
            lighting As SceneLighting,
            environment As EnvironmentMap,
            indirect As ProbeGrid,
            useIndirect As Boolean,
            ambient As Vector3,
            origin As Vector3,
            direction As Vector3,
            ByRef distance As Single) As Vector3
            Dim settings = lighting.Settings
            ' Passed ByRef into TraceSurface; after a hit it is the distance used to place the hit
            ' point.
            distance = 256.0F
            Dim normal As Vector3
            Dim surfaceColor As Vector3
            Dim emissive As Boolean
            If Not geometry.TraceSurface(origin, direction, distance, normal, surfaceColor, emissive) Then
                ' A miss is recorded as 10000, matching the upper bound of the distance clamp in
                ' Bake.
                distance = 10000.0F
                Return If(environment Is Nothing, ambient,
                          environment.Sample(direction, settings.EnvironmentYaw) * settings.EnvironmentIntensity)
            End If
            ' Emissive surfaces return their colour unlit, with no ambient or light terms.
            If emissive Then Return surfaceColor
            Dim position = origin + direction * distance
            Dim indirectIllumination = ambient
            If useIndirect Then indirectIllumination += indirect.Sample(position, normal) * settings.IndirectStrength
            If environment IsNot Nothing Then
                indirectIllumination += environment.Diffuse(normal, settings.EnvironmentYaw) * settings.EnvironmentIntensity
            End If
            ' Ambient, probe-grid and environment diffuse terms are summed first, then tinted by
            ' the surface colour.
            Dim reflected = indirectIllumination * surfaceColor
            For Each light In lighting.Lights
                Dim toLight As Vector3
                Dim radiance = SceneLighting.Radiance(light, position, toLight)
                Dim facing = Math.Max(0.0F, Vector3.Dot(normal, toLight))
                ' Back-facing or negligible lights are skipped before paying for a shadow ray.
                If facing <= 0.0F OrElse radiance.LengthSquared() < 0.0000001F Then Continue For
                ' Directional lights test a fixed 512-unit ray; other lights stop 0.03 short so
                ' the light's own position does not block itself.
                Dim toward = If(light.Kind = LightKind.Directional,
                                512.0F, Vector3.Distance(position, light.Position) - 0.03F)
                Dim hitPosition As Vector3
                Dim hitNormal As Vector3
                ' The start is pushed 0.03 along the normal so the ray does not hit its own
                ' surface; unblocked lights add Lambertian diffuse, colour / pi * radiance *
                ' cosine.
                If Not geometry.Trace(position + normal * 0.03F, toLight, toward, hitPosition, hitNormal) _
                    Then reflected += surfaceColor / MathF.PI * radiance * facing
            Next
            ' Each channel is capped at 60000.
            Return Vector3.Min(reflected, New Vector3(60000.0F))
        End Function

        ''' <summary>
        ''' Integrates the cube in a tangent basis around the mirror direction with GGX importance
        ''' samples, weighting each sample by its cosine to the direction.
        ''' </summary>
        Private Function Prefilter(
            pixels As Vector3(),
            start As Integer,
            size As Integer,
            n As Vector3,
            roughness As Single) As Vector3
            ' UnitX replaces UnitY when n is nearly vertical, because a cross product with an
            ' almost parallel vector would not normalise reliably.
            Dim tangent = Vector3.Normalize(Vector3.Cross(
                If(MathF.Abs(n.Y) < 0.99F, Vector3.UnitY, Vector3.UnitX), n))
            Dim bitangent = Vector3.Cross(n, tangent)
            Const Samples = 128
            Const GoldenAngle = 2.3999631F
            ' Squared roughness is the GGX width; roughness 0.5 gives 0.25.
            Dim shininess = roughness * roughness
            Dim result As Vector3
            Dim total As Single
            For sample = 0 To Samples - 1
                ' Stratified elevation with a golden angle azimuth.
                Dim elevation = (sample + 0.5F) / Samples
                Dim azimuth = sample * GoldenAngle
                ' GGX micronormal.
                Dim cosine = MathF.Sqrt((1.0F - elevation) / (1.0F + (shininess * shininess - 1.0F) * elevation))
                Dim sine = MathF.Sqrt(Math.Max(0.0F, 1.0F - cosine * cosine))
                Dim direction = tangent * (sine * MathF.Cos(azimuth)) +
                                bitangent * (sine * MathF.Sin(azimuth)) + n * cosine
                ' Reflects n about the sampled micronormal to get the lookup direction in the
                ' cube.
                Dim reflected = 2.0F * Vector3.Dot(n, direction) * direction - n
                ' Samples are weighted by their cosine to n, and those below the horizon are
                ' dropped.
                Dim facing = Math.Max(0.0F, Vector3.Dot(n, reflected))
                If facing > 0.0F Then
                    result += ReflectionProbeSet.SampleLevel(pixels, start, size, reflected) * facing
                    total += facing
                End If
            Next
            ' The lower bound on total avoids dividing by zero if every sample was dropped.
            Return result / Math.Max(total, 0.00001F)
        End Function

    End Module

End Namespace
