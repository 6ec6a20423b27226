' Bakes a grid of light probes over a grid map. Each probe outside solid terrain casts 48 fixed
' rays and lights each surface they hit with ambient, the environment's diffuse term and shadowed
' scene lights. The reflected result accumulates into four coefficients per colour channel. Grid
' extents come from the map size and layer heights, capped at 4096 probes, and cancellation is
' checked once per probe.
Imports System.IO
Imports System.Numerics
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid

Namespace Rendering.Lighting
Public Module ProbeBaker
    Public Function Bake(map As GridMap, world As TaldaNex.Engine.Core.ECS.World, vfs As IVirtualFileSystem, Optional cancellation As Threading.CancellationToken = Nothing) As ProbeGrid
        Dim lighting = SceneLighting.Capture(world, map.Width, map.Height), sky = (New EnvironmentMapCache()).Load(vfs, lighting.Settings?.EnvironmentPath)
        If Not lighting.Enabled Then
            Throw New InvalidDataException("Enable level lighting before baking probes.")
        End If
        ' Probes start 0.75 above the lowest layer and reach 1.5 above the highest.
        Dim spacing = lighting.Settings.ProbeSpacing, floorY = map.Layers.Min(Function(layer) layer.Z) + 0.75F
        Dim ceilingY = map.Layers.Max(Function(layer) layer.Z) + 1.5F
        ' The origin sits at the centre of the first cell, and the counts place a probe at each
        ' end of the span; a width of 32 with spacing 4 gives ceil(31/4) + 1 = 9 probes along X.
        Dim grid As New ProbeGrid() With {.Spacing = spacing, .Origin = New Vector3(-map.Width * 0.5F + 0.5F, floorY, -map.Height * 0.5F + 0.5F), .CountX = CInt(Math.Ceiling(CDbl((map.Width - 1) / spacing))) + 1, .CountY = CInt(Math.Ceiling(CDbl((ceilingY - floorY) / spacing))) + 1, .CountZ = CInt(Math.Ceiling(CDbl((map.Height - 1) / spacing))) + 1}
        ' The product is taken as Long, so an oversized grid is rejected instead of overflowing.
        If CLng(grid.CountX) * grid.CountY * grid.CountZ > 4096 Then Throw New InvalidDataException("Probe bake exceeds 4096 probes. Increase Probe spacing in level lighting settings.")
        grid.Coefficients = New Single(grid.CountX * grid.CountY * grid.CountZ * 16 - 1) {}
        Dim geometry As New LightingGeometry(map, world, vfs, False)
        Dim ambient = New Vector3(lighting.Settings.AmbientRed, lighting.Settings.AmbientGreen, lighting.Settings.AmbientBlue)
        For z = 0 To grid.CountZ - 1
            For y = 0 To grid.CountY - 1
                For x = 0 To grid.CountX - 1
                    cancellation.ThrowIfCancellationRequested()
                    ' Each probe uses 16 floats, with X varying fastest: red, green and blue
                    ' blocks of four at offsets 0, 4 and 8, and a flag at 12.
                    Dim position = grid.Origin + New Vector3(x, y, z) * spacing, offset = ((z * grid.CountY + y) * grid.CountX + x) * 16
                    ' Probes inside solid cells keep all 16 values at zero, including the flag.
                    If InsideTerrain(map, position) Then Continue For
                    grid.Coefficients(offset + 12) = 1.0F
                    For sampleIndex = 0 To 47
                        ' Stratified heights from near +1 to −1 with a fixed angular step spread
                        ' 48 directions over the sphere; the value named directionZ becomes the Y
                        ' component.
                        Dim directionZ = 1.0F - 2.0F * (sampleIndex + 0.5F) / 48.0F, ringRadius = MathF.Sqrt(Math.Max(0.0F, 1.0F - directionZ * directionZ)), angle = sampleIndex * 2.39996323F
                        Dim direction = New Vector3(ringRadius * MathF.Cos(angle), directionZ, ringRadius * MathF.Sin(angle)), normal As Vector3, albedo As Vector3, distance = 256.0F
                        ' Rays that hit nothing within 256 units add nothing, so the sky reaches a
                        ' probe only through surfaces it lights.
                        If Not geometry.Trace(position, direction, distance, normal, albedo) Then Continue For
                        Dim hit = position + direction * distance, radiance = ambient / MathF.PI
                        If sky IsNot Nothing Then radiance += sky.Diffuse(normal, lighting.Settings.EnvironmentYaw) * lighting.Settings.EnvironmentIntensity
                        For Each light In lighting.Lights
                            Dim toLight As Vector3, lightRadiance = SceneLighting.Radiance(light, hit, toLight)
                            Dim facing = Math.Max(0.0F, Vector3.Dot(normal, toLight))
                            If facing <= 0.0F OrElse lightRadiance.LengthSquared() < 0.0000001F Then Continue For
                            Dim limit = If(light.Kind = Core.Components.LightKind.Directional, 512.0F, Vector3.Distance(hit, light.Position) - 0.03F), outNormal As Vector3, outAlbedo As Vector3
                            ' The shadow ray starts 0.03 off the surface; it stops 0.03 short of a
                            ' local light's position, while directional lights are tested up to
                            ' 512.
                            If Not geometry.Trace(hit + normal * 0.03F, toLight, limit, outNormal, outAlbedo) Then radiance += lightRadiance * (facing / MathF.PI)
                        Next
                        ' Albedo scales all incoming terms together to give the radiance reflected
                        ' back toward the probe.
                        radiance *= albedo
                        For channel = 0 To 2
                            Dim value = If(channel = 0, radiance.X, If(channel = 1, radiance.Y, radiance.Z)), o = offset + channel * 4
                            ' The first term averages over the 48 rays; the other three weight
                            ' each ray by its direction to form the linear terms.
                            grid.Coefficients(o) += value * MathF.PI / 48.0F
                            grid.Coefficients(o + 1) += value * direction.X * 0.1308997F
                            grid.Coefficients(o + 2) += value * direction.Y * 0.1308997F
                            grid.Coefficients(o + 3) += value * direction.Z * 0.1308997F
                        Next
                    Next
                Next
            Next
        Next
        grid.Validate() : Return grid
    End Function

    Private Function InsideTerrain(map As GridMap, position As Vector3) As Boolean
        ' Undoes the origin offset to get map cell coordinates; x = −15.5 on a 32-wide map gives
        ' px = 0.5 in cell 0.
        Dim px = position.X + map.Width * 0.5F, py = position.Z + map.Height * 0.5F, tx = CInt(Math.Floor(px)), ty = CInt(Math.Floor(py))
        For Each layer In map.Layers
            Dim minY As Single, maxY As Single
            ' Tests a 0.002-wide footprint around the point in every layer's cell; the point
            ' counts as inside only when it lies strictly between that cell's solid bottom and
            ' top.
            If layer.InBounds(tx, ty) AndAlso GridCellGeometry.TryGetSolidBounds(layer.GetCell(tx, ty), layer.Z, px - tx - 0.001F, px - tx + 0.001F,
                             py - ty - 0.001F, py - ty + 0.001F, minY, maxY) AndAlso position.Y > minY AndAlso position.Y < maxY Then Return True
        Next
        Return False
    End Function
End Module
End Namespace
