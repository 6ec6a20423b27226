' Runs self-checks over the reflection probe pipeline and throws on the first failed check. The
' checks cover the octahedral direction mapping, probe placement in a split room, baking and its
' determinism, mip filtering, the file format, settings validation and packaging. Everything after
' placement works on a project written to a temporary sandbox folder. The baked set's bytes are
' the reference that the re-bake, the file round trip and the packaged level are each compared
' against.
Imports System.IO
Imports System.Numerics
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports TaldaNex.Engine.Rendering.Lighting

Friend Module ReflectionChecks

    ''' <summary>
    ''' The message prefix marks which check suite failed when the exception reaches the caller.
    ''' </summary>
    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("Reflection checks: " & message)
    End Sub

    Public Sub Run()
        ' The octahedral mapping is the directional addressing of every probe; round
        ' trip it over the whole sphere so a sign flip or a seam is caught.
        For i = 0 To 999
            ' Heights are spaced evenly inside (-1, 1): i = 0 gives y = 0.999 and i = 999 gives y
            ' = -0.999. The ring radius keeps each direction at unit length.
            Dim y = 1 - 2 * (CSng(i) + 0.5F) / 1000
            Dim ring = MathF.Sqrt(1 - y * y)
            ' The angle advances by a fixed step per sample, so the thousand directions wind
            ' around the sphere instead of lining up on one meridian.
            Dim angle = i * 2.3999631F
            Dim direction = New Vector3(ring * MathF.Cos(angle), y, ring * MathF.Sin(angle))
            Require(Vector3.Distance(ReflectionProbeSet.Decode(ReflectionProbeSet.Encode(direction)), direction) < 0.0001F,
                    $"octahedral mapping lost {direction}")
        Next

        ' Placement: a room splits, every box holds its probe, and every box is
        ' shrunk onto the walls so nothing of a neighbouring room is enclosed.
        Dim map = New GridMap(20, 8)
        map.AddLayer("Ground")
        WorldBuilding.Apply(map, 0, WorldBrush.Room, 0, 0, 19, 7, Nothing)
        WorldBuilding.Apply(map, 0, WorldBrush.Wall, 10, 0, 10, 7, Nothing)
        Dim placement = ReflectionProbeBaker.Place(map, 6F)
        ' Each tuple is a capture point, a box minimum and a box maximum, as the Clamp check below
        ' relies on. The rooms are told apart by the sign of the point's X.
        Dim left = placement.Where(Function(p) p.Item1.X < 0).ToList()
        Dim right = placement.Where(Function(p) p.Item1.X > 0).ToList()
        Require(left.Count > 0 AndAlso right.Count > 0, "each room did not receive a probe")
        Require(left.All(Function(p) Math.Abs(p.Item3.X - 0F) < 0.0001F AndAlso Math.Abs(p.Item2.X - -9F) < 0.0001F),
                "left room box does not end at its walls")
        Require(right.All(Function(p) Math.Abs(p.Item2.X - 1F) < 0.0001F AndAlso Math.Abs(p.Item3.X - 9F) < 0.0001F),
                "right room box does not end at its walls")
        ' Z is compared exactly because the expected extents -3 and 3 are whole numbers.
        Require(placement.All(Function(p) Math.Abs(p.Item2.Y - 0.5F) < 0.0001F AndAlso p.Item2.Z = -3 AndAlso p.Item3.Z = 3),
                "box floor or side walls are wrong")
        Require(placement.All(Function(p) Vector3.Clamp(p.Item1, p.Item2, p.Item3) = p.Item1),
                "capture point outside its box")

        ' The GUID in "N" format gives each run its own folder.
        Dim sandbox = Path.Combine(Path.GetTempPath(), "cr_reflections_" & Guid.NewGuid().ToString("N"))
        Try
            Dim project = LightingChecks.CreateProject(Path.Combine(sandbox, "Game.crproject"))
            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", project.ContentRoot)
            Dim doc = project.Documents(project.Project.StartingLevel)
            Dim world As New TaldaNex.Engine.Core.ECS.World()
            SceneEcsBridge.Instantiate(world, doc.Scene)
            ' The scene's lighting settings come from its single settings component. Snapshot
            ' writes the edited component back into the scene document before Save, so the
            ' packaged build later sees probes enabled.
            Dim settings = world.Query(Of LightingSettingsComponent)().Single().Item2
            settings.ReflectionProbes = True
            settings.ReflectionProbeSpacing = 6
            SceneEcsBridge.Snapshot(world, doc.Scene)
            project.Save()

            ' The irradiance probe grid is baked only when indirect lighting is on. Otherwise
            ' Nothing is handed to the reflection bake.
            Dim probeGrid = If(settings.IndirectLighting,
                               ProbeBaker.Bake(doc.Map, world, vfs), Nothing)
            ' Only the first bake is timed, for the summary line.
            Dim started = Stopwatch.StartNew()
            Dim first = ReflectionProbeBaker.Bake(doc.Map, world, vfs, probeGrid)
            started.Stop()
            Require(first.Count > 0, "bake produced no probes")

            Dim bytes = first.ToBytes()
            Require(bytes.SequenceEqual(ReflectionProbeBaker.Bake(doc.Map, world, vfs, probeGrid).ToBytes()),
                    "bake is not deterministic")

            ' A filtered level must be smoother (lower variance) than the unfiltered
            ' one, and the probe must have actually captured light.
            Dim luma = Function(v As Vector3) 0.2126F * v.X + 0.7152F * v.Y + 0.0722F * v.Z
            ' This is the luma variance of one mip level of the first probe. Level L is (128 >> L)
            ' texels square starting at LevelOffset(L), so level 4 is 8 by 8 = 64 samples.
            Dim variance =
                Function(level As Integer)
                    Dim offset = ReflectionProbeSet.LevelOffset(level)
                    Dim size = 128 >> level
                    Dim samples = Enumerable.Range(offset, size * size).Select(Function(i) CDbl(luma(first.Pixels(i)))).ToArray()
                    Dim mean = samples.Average()
                    Return samples.Select(Function(v) (v - mean) * (v - mean)).Average()
                End Function
            ' The first TexelsPerProbe pixels belong to the first probe.
            Require(first.Pixels.Take(ReflectionProbeSet.TexelsPerProbe).Max(luma) > 0.01F, "probe captured no light")
            Require(variance(0) > variance(4) * 2, "rough levels are not smoother than the sharp level")

            ' The file must survive a round trip byte for byte, and a corrupt or
            ' truncated file must be rejected rather than read into garbage maps.
            Require(ReflectionProbeSet.Read(New IO.MemoryStream(bytes)).ToBytes().SequenceEqual(bytes),
                    "file round trip changed the data")
            ' The corrupt inputs are the valid file without its last 7 bytes and an 8-byte junk
            ' buffer. Only InvalidDataException counts as rejection, so the Exception thrown by
            ' Require, or any other error, escapes and fails the run.
            For Each corrupt In New Byte()() {bytes.Take(bytes.Length - 7).ToArray(), New Byte() {1, 2, 3, 4, 5, 6, 7, 8}}
                Try
                    ReflectionProbeSet.Read(New IO.MemoryStream(corrupt))
                    Require(False, "corrupt file accepted")
                Catch ex As InvalidDataException
                End Try
            Next
            Try
                ' A copy is validated so the live settings are not changed.
                Dim copy = settings.Copy()
                copy.ReflectionProbeSpacing = 1
                copy.Validate()
                Require(False, "spacing below 2 accepted")
            Catch ex As InvalidDataException
            End Try

            ' The packaged output is mounted like a shipped game, and its starting level's probes
            ' must match the first bake exactly.
            Dim packaged = GameProjectBuilder.Build(project)
            Dim runtimeVfs As New SimpleVfs()
            runtimeVfs.Mount("proj", packaged)
            Try
                Using campaign = GameCampaign.Open(runtimeVfs, "proj")
                    Dim shipped = campaign.Current.Level.ReflectionProbes
                    Require(shipped IsNot Nothing AndAlso shipped.ToBytes().SequenceEqual(bytes),
                            "packaged game lost or changed its reflection probes")
                End Using
            Finally
                ' Unmounting happens even when a check inside throws.
                runtimeVfs.Unmount("proj")
            End Try

            Console.WriteLine($"Reflection checks: OK (mapping, placement, {first.Count} probes baked in {started.Elapsed.TotalSeconds:F1} s, determinism, filtering, file format, packaging)")
        Finally
            ' Cleanup errors are swallowed so they cannot hide the check result.
            Try
                Directory.Delete(sandbox, True)
            Catch
            End Try
        End Try
    End Sub

End Module
