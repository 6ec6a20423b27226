' Runs a self-check of the lighting stack and throws a plain Exception at the first failure. Run
' compiles the shader entry points from embedded HLSL, checks clustered light culling on a
' spread-out light set and on a set that overflows every cluster, and then calls the coverage,
' environment, fog and project checks in turn. It prints the summary line only after all of them
' return. Reject is shared by every check: only an InvalidDataException counts as a refusal, and
' any other exception passes through. CheckProject uses CreateProject to build a project in a
' fresh temp folder, packages it and plays it, and deletes that folder in its Finally block.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports TaldaNex.Engine.Rendering.DX12
Imports TaldaNex.Engine.Rendering.Lighting
Imports System.IO
Imports System.Numerics
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading

Module LightingChecks
    ''' <summary>
    ''' Entry point. The shader compiles and the two cluster builds run first, and then each Check
    ''' method runs in order. The project check runs last because it writes to disk.
    ''' </summary>
    Public Sub Run()
        Dim asm = GetType(SceneLighting).Assembly
        Dim source As String
        Using stream = asm.GetManifestResourceStream("TaldaNex.SceneLighting.hlsl"), reader = New StreamReader(stream)
            source = reader.ReadToEnd()
        End Using
        ' The environment shader text is placed ahead of the scene lighting text, so both compile
        ' as one unit. The materials text is appended later for each entry point.
        source = EnvironmentShader.Source() & Environment.NewLine & source
        Dim materials As String
        Using stream = asm.GetManifestResourceStream("TaldaNex.ActorMaterials.hlsl"), reader = New StreamReader(stream)
            materials = reader.ReadToEnd()
        End Using
        Dim post As String
        Using stream = asm.GetManifestResourceStream("TaldaNex.PostProcessing.hlsl"), reader = New StreamReader(stream)
            post = reader.ReadToEnd()
        End Using

        ' The profile comes from the entry name's prefix. For example, "VSWorld" gets vs_5_0 and
        ' "PSMain" gets ps_5_0.
        For Each entry In {"VSMain", "VSWorld", "PSMain", "PSWorld"}
            DxcShaderCompiler.Compile(source & Environment.NewLine & materials, entry, If(entry.StartsWith("VS", StringComparison.Ordinal), "vs_5_0", "ps_5_0"))
        Next
        ' The sky entry points compile from the environment source alone, without the scene or
        ' material code.
        DxcShaderCompiler.Compile(EnvironmentShader.Source(), "VSSky", "vs_5_0")
        DxcShaderCompiler.Compile(EnvironmentShader.Source(), "PSSky", "ps_5_0")
        ' The post-processing entry points compile from their own resource and pick their profile
        ' the same way.
        For Each entry In {"VSPost", "PSExtract", "PSBlurH", "PSBlurV", "PSComposite"}
            DxcShaderCompiler.Compile(post, entry, If(entry.StartsWith("VS", StringComparison.Ordinal), "vs_5_0", "ps_5_0"))
        Next
        ' This builds 64 point lights on an 8 × 8 grid 5 units apart. For index 9, column 9 Mod 8
        ' = 1 and row 9 \ 8 = 1, which gives (−13, −13, −35). With range 2 the spheres never
        ' touch. At z −35 they all lie in front of the identity view.
        Dim manyLights = Enumerable.Range(0, 64).Select(Function(index) New SceneLight() With {
            .Kind = LightKind.Point,
            .Position = New Vector3((index Mod 8) * 5 - 18, (index \ 8) * 5 - 18, -35.0F),
            .Range = 2.0F,
            .Intensity = 1.0F,
            .Color = Vector3.One
        }).ToArray()
        Dim clustered = New ClusteredLights()
        ' This uses an identity view, a 90° vertical field of view and a 16:9 aspect. Lights 5
        ' units apart should each land in only a few clusters.
        clustered.Build(manyLights, Matrix4x4.Identity, Matrix4x4.CreatePerspectiveFieldOfView(MathF.PI / 2, 16.0F / 9, 0.1F, 1000.0F))
        ' The check fails if the clusters hold four or more lights on average, or if any cluster
        ' overflows.
        If clustered.AverageLights >= 4.0F OrElse clustered.OverflowClusters <> 0 Then Throw New Exception("Cluster culling did not bound the distributed-light lists.")
        ' These are 64 directional lights. Each one reaches everywhere, so every cluster gets all
        ' 64.
        manyLights = Enumerable.Repeat(New SceneLight() With {.Kind = LightKind.Directional, .Direction = -Vector3.UnitY}, 64).ToArray()
        clustered.Build(manyLights, Matrix4x4.Identity, Matrix4x4.Identity)
        ' 2304 is 16 slices of the 16 × 9 tile grid that CheckClusterCoverage indexes. Headers
        ' holds (begin, count) pairs, so every odd index is a count. A count of −1 marks a cluster
        ' that falls back to all lights.
        If clustered.OverflowClusters <> 2304 OrElse clustered.Headers.Where(Function(value, index) index Mod 2 = 1).Any(Function(value) value <> -1) Then Throw New Exception("Cluster overflow did not select the all-lights fallback.")

        CheckClusterCoverage()
        CheckEnvironment()
        CheckFog()
        CheckProject()
        Console.WriteLine("Lighting checks: OK (shaders, fog settings/packages, HDR/SH/GGX environments, clusters, shadows, deterministic probe/package data and legacy fallback).")
    End Sub

    ''' <summary>
    ''' Checks that fog is off by default and that Validate refuses out-of-range fog values.
    ''' </summary>
    Private Sub CheckFog()
        ' An empty JSON object stands for settings saved with no fog fields. Deserializing it must
        ' leave FogEnabled false.
        If JsonSerializer.Deserialize(Of LightingSettingsComponent)("{}").FogEnabled Then Throw New Exception("Legacy lighting settings enabled fog.")
        ' Each instance puts one fog field out of range, such as NaN, a negative value, infinity,
        ' or a colour or opacity above 1. Every one must be refused with InvalidDataException.
        For Each settings In {
            New LightingSettingsComponent() With {.FogDensity = Single.NaN},
            New LightingSettingsComponent() With {.FogDensity = -0.1F},
            New LightingSettingsComponent() With {.FogRed = 2.0F},
            New LightingSettingsComponent() With {.FogStartDistance = Single.PositiveInfinity},
            New LightingSettingsComponent() With {.FogStartDistance = -1.0F},
            New LightingSettingsComponent() With {.FogMaxOpacity = 1.1F},
            New LightingSettingsComponent() With {.FogBaseHeight = -2048.0F},
            New LightingSettingsComponent() With {.FogHeightFalloff = -1.0F}
        }
            Dim current = settings
            Reject(Sub() current.Validate(), "Invalid fog settings were accepted")
        Next
    End Sub

    ''' <summary>
    ''' First checks HDR decoding with streams built by hand. Then it checks caching, rotation, the
    ''' longitude seam and determinism with the studio fixture. Last, it checks that malformed files
    ''' and settings are refused.
    ''' </summary>
    Private Sub CheckEnvironment()
        Using stream As New MemoryStream()
            Dim direction = New Vector3(4.0F, 2.0F, 1.0F)
            ' This is a Radiance header for an image 32 rows high and 64 columns wide. Rows run
            ' top to bottom.
            Dim header = System.Text.Encoding.ASCII.GetBytes("#?RADIANCE" & vbLf & "FORMAT=32-bit_rle_rgbe" & vbLf & vbLf & "-Y 32 +X 64" & vbLf)
            stream.Write(header)
            ' There are 32 × 64 = 2048 flat RGBE pixels. The exponent byte 131 scales each
            ' mantissa by 2^(131−136) = 1/32. So 128, 64 and 32 decode to (4, 2, 1), the value
            ' held in direction.
            For row = 0 To 2047
                stream.Write({CByte(128), CByte(64), CByte(32), CByte(131)})
            Next
            stream.Position = 0
            Dim map = EnvironmentMap.Read(stream)
            For Each test In {Vector3.UnitX, Vector3.UnitY, Vector3.UnitZ, -Vector3.UnitY}
                ' A constant environment must sample to (4, 2, 1) in every direction. With Lambert
                ' normalization, the cosine-weighted diffuse of a constant radiance equals that
                ' radiance. The diffuse gets a looser tolerance of 0.02.
                If Vector3.Distance(map.Sample(test, 0.0F), direction) > 0.001F OrElse Vector3.Distance(map.Diffuse(test, 0.0F), direction) > 0.02F Then Throw New Exception("HDR decode/SH diffuse lost radiance or its Lambert normalization.")
            Next
            ' Filtering a constant map must leave it constant. Only the first three components of
            ' each pixel are compared.
            If map.Pixels.Any(Function(value) Vector3.Distance(New Vector3(value.X, value.Y, value.Z), direction) > 0.001F) Then Throw New Exception("GGX filtering changed a constant environment.")
        End Using

        Dim files = New SimpleVfs()
        files.Mount("proj", Path.GetFullPath("Tests/Fixtures/Lighting"))
        Dim cache = New EnvironmentMapCache()
        ' The second load of an unchanged file must return the very same object, not a new
        ' convolution.
        Dim first = cache.Load(files, "proj:/studio.hdr")
        Dim cached = cache.Load(files, "proj:/studio.hdr")
        If Not Object.ReferenceEquals(first, cached) Then Throw New Exception("Unchanged HDR environment was convolved again.")
        ' The fixture is brighter above, so the upward diffuse must be more than twice the
        ' downward diffuse.
        If first.Diffuse(Vector3.UnitY, 0.0F).Length() <= first.Diffuse(-Vector3.UnitY, 0.0F).Length() * 2.0F Then Throw New Exception("Directional environment diffuse lost its upper hemisphere.")
        ' The second argument is a yaw in degrees. Turning by 180° must change the diffuse seen
        ' along +X by at least 0.1.
        If Vector3.Distance(first.Diffuse(Vector3.UnitX, 0.0F), first.Diffuse(Vector3.UnitX, 180.0F)) < 0.1F Then Throw New Exception("Environment rotation did not rotate the lighting.")
        ' These two directions differ only by ±0.00001 in x just off −Z, where the longitude
        ' wraps. Their samples must agree within 0.01.
        If Vector3.Distance(first.Sample(Vector3.Normalize(New Vector3(0.00001F, 0, -1)), 0.0F), first.Sample(Vector3.Normalize(New Vector3(-0.00001F, 0, -1)), 0.0F)) > 0.01F Then Throw New Exception("Environment longitude seam is discontinuous.")
        Using stream = File.OpenRead("Tests/Fixtures/Lighting/studio.hdr")
            ' Decoding the raw fixture directly must give pixels identical to the cached result.
            If Not first.Pixels.SequenceEqual(EnvironmentMap.Read(stream).Pixels) Then Throw New Exception("Environment convolution is nondeterministic.")
        End Using
        Dim truncatedHdr = File.ReadAllBytes("Tests/Fixtures/Lighting/studio.hdr")
        ' Dropping the last 10 bytes cuts off the final scanline, so Read must throw
        ' InvalidDataException.
        Reject(Sub()
                   Using truncated As New MemoryStream(truncatedHdr, 0, truncatedHdr.Length - 10)
                       EnvironmentMap.Read(truncated)
                   End Using
               End Sub, "Truncated HDR scanline was accepted")
        Using stream As New MemoryStream()
            stream.Write(System.Text.Encoding.ASCII.GetBytes("#?RADIANCE" & vbLf & "FORMAT=32-bit_rle_rgbe" & vbLf & vbLf & "-Y 32 +X 64" & vbLf))
            ' Each 12-byte row is one RLE scanline. Bytes 2, 2 are the marker and 0, 64 give the
            ' width of 64. Then come four channel runs, each 192 (128 + 64, a run of 64) followed
            ' by the repeated byte. The row decodes to (4, 2, 1) for every pixel.
            For row = 0 To 31
                stream.Write({CByte(2), CByte(2), CByte(0), CByte(64), CByte(192), CByte(128), CByte(192), CByte(64), CByte(192), CByte(32), CByte(192), CByte(131)})
            Next
            stream.Position = 0
            If Vector3.Distance(EnvironmentMap.Read(stream).Sample(Vector3.UnitY, 0.0F), New Vector3(4.0F, 2.0F, 1.0F)) > 0.001F Then Throw New Exception("HDR RLE runs lost radiance.")
        End Using
        ' These inputs are an empty stream, a header with oversized dimensions, and a valid header
        ' with no pixel data. All three must be refused.
        For Each content In {"", "#?RADIANCE" & vbLf & "FORMAT=32-bit_rle_rgbe" & vbLf & vbLf & "-Y 999999 +X 999999" & vbLf, "#?RADIANCE" & vbLf & "FORMAT=32-bit_rle_rgbe" & vbLf & vbLf & "-Y 32 +X 64" & vbLf}
            Dim value = content
            Reject(Sub()
                       Using text As New MemoryStream(System.Text.Encoding.ASCII.GetBytes(value))
                           EnvironmentMap.Read(text)
                       End Using
                   End Sub, "Malformed/oversized HDR was accepted")
        Next
        ' One bad value each: NaN intensity, infinite yaw, negative sky intensity, a path that
        ' climbs out with "..", and an absolute drive path.
        For Each settings In {
            New LightingSettingsComponent() With {.EnvironmentIntensity = Single.NaN},
            New LightingSettingsComponent() With {.EnvironmentYaw = Single.PositiveInfinity},
            New LightingSettingsComponent() With {.SkyIntensity = -1.0F},
            New LightingSettingsComponent() With {.EnvironmentPath = "proj:/../escape.hdr"},
            New LightingSettingsComponent() With {.EnvironmentPath = "C:/sky.hdr"}
        }
            Dim current = settings
            Reject(Sub() current.Validate(), "Invalid environment settings were accepted")
        Next
    End Sub

    ''' <summary>
    ''' Checks that clustering is conservative. Points sampled inside each light's range sphere must
    ''' find that light in their cluster's list, unless the cluster uses the all-lights fallback.
    ''' </summary>
    Private Sub CheckClusterCoverage()
        ' The fixed seed gives the same lights and sample points on every run.
        Dim generator = New Random(917)
        ' There are 128 lights, and every third one is a spot. The check treats all of them as
        ' full range spheres, which is the conservative case.
        Dim lights = New SceneLight(127) {}
        For i = 0 To lights.Length - 1
            ' x falls in [−50, 50), y in [−30, 30) and z in (−95, 5]. Range falls in [0.2, 12.2).
            lights(i) = New SceneLight() With {
                .Kind = If(i Mod 3 = 0, LightKind.Spot, LightKind.Point),
                .Position = New Vector3(CSng(generator.NextDouble() * 100.0 - 50.0), CSng(generator.NextDouble() * 60.0 - 30.0), CSng(generator.NextDouble() * -100.0 + 5.0)),
                .Range = CSng(generator.NextDouble() * 12.0 + 0.2)
            }
        Next

        Dim visibleSamples = 0
        ' Three aspects, square, 16:9 and tall, stretch the tiles in both directions.
        For Each aspect In {1.0F, 16.0F / 9, 0.6F}
            Dim view = Matrix4x4.CreateLookAt(New Vector3(3, 5, 4), New Vector3(-2, 0, -20), Vector3.UnitY)
            Dim projection = Matrix4x4.CreatePerspectiveFieldOfView(1.2F, aspect, 0.1F, 1000.0F)
            Dim clustered = New ClusteredLights()
            clustered.Build(lights, view, projection)
            For lightIndex = 0 To lights.Length - 1
                For sample = 0 To 255
                    ' Rejection sampling gives uniform points in the unit ball. Points outside it
                    ' are skipped, which still uses up draws from the generator.
                    Dim local = New Vector3(CSng(generator.NextDouble() * 2.0 - 1.0), CSng(generator.NextDouble() * 2.0 - 1.0), CSng(generator.NextDouble() * 2.0 - 1.0))
                    If local.LengthSquared() > 1.0F Then Continue For
                    Dim viewSpace = Vector3.Transform(lights(lightIndex).Position + local * lights(lightIndex).Range, view)
                    ' View space looks down −Z, so depth is −z. Points outside the near and far
                    ' planes of 0.1 and 1000 have no cluster.
                    Dim depth = -viewSpace.Z
                    If depth < 0.1F OrElse depth >= 1000.0F Then Continue For
                    Dim clip = Vector4.Transform(New Vector4(viewSpace, 1.0F), projection)
                    Dim ndcX = clip.X / clip.W
                    Dim ndcY = clip.Y / clip.W
                    ' The strict bound leaves out NDC 1.0, which would compute column 16 or row 9.
                    If Math.Abs(ndcX) >= 1.0F OrElse Math.Abs(ndcY) >= 1.0F Then Continue For
                    ' This maps NDC to 16 columns and 9 rows, with rows counted downward. For ndcX
                    ' = 0.3 and ndcY = 0.3, the column is floor(0.65 × 16) = 10 and the row is
                    ' floor(0.35 × 9) = 3.
                    Dim column = CInt(Math.Floor((ndcX * 0.5F + 0.5F) * 16.0F))
                    Dim row = CInt(Math.Floor((0.5F - ndcY * 0.5F) * 9.0F))
                    ' Clusters are laid out by slice, then row, then column, with 144 per slice.
                    Dim cluster = (ClusteredLights.Slice(depth) * 9 + row) * 16 + column
                    Dim count = clustered.Headers(cluster * 2 + 1)
                    Dim begin = clustered.Headers(cluster * 2)
                    ' A count of −1 means the cluster shades with every light, so no lookup is
                    ' needed.
                    If count <> -1 AndAlso Not clustered.Indices.Skip(begin).Take(count).Contains(lightIndex) Then Throw New Exception("Conservative clusters culled a light affecting a visible point.")
                    visibleSamples += 1
                Next
            Next
            ' visibleSamples is never reset, so the threshold applies to the running total across
            ' aspects.
            If visibleSamples < 1000 Then Throw New Exception("Cluster coverage fixture did not exercise enough visible points.")
        Next
    End Sub

    ''' <summary>
    ''' Builds and saves a 16 × 16 lighting sample project at path and returns its session.
    ''' CheckProject relies on its layout: 67 lights, entity 10 as the directional light, and
    ''' checkpoints near the spawn.
    ''' </summary>
    Public Function CreateProject(path As String) As GameProjectSession
        Dim packageProject = GameProjectSession.Create(path, "Phase 9 Lighting Lab")
        Dim level = packageProject.Documents(packageProject.Project.StartingLevel)
        Dim map = New GridMap(16, 16) With {.Name = "Lighting Lab", .Camera = New GridCamera(8, -7, 13, 0, -42)}
        map.AddLayer("Floor")
        WorldBuilding.Apply(map, 0, WorldBrush.Room, 0, 0, 15, 15, Nothing, 0, Nothing, "proj:/Materials/floor.crmaterial")
        ' Single fails unless exactly one layer sits at Z 1 after the room brush runs.
        Dim floor = map.Layers.Single(Function(layer) layer.Z = 1)
        ' Cubes at x 4, 8 and 12 on row 8 block light, so shadows show.
        For Each x In {4, 8, 12}
            floor.SetCell(x, 8, New Cell() With {
                    .Primitive = If(x = 8, CellPrimitiveType.Cube, CellPrimitiveType.Cube), ' solid obstructors create visible directional and spot shadows
                    .SurfaceMaterialPath = "proj:/Materials/floor.crmaterial"})
        Next
        level.Map = map
        ' File.Copy throws if a target already exists, so this expects a fresh content root.
        ' Source paths are relative to the working directory.
        GameplayAuthoring.EnsureStarterSprites(packageProject.ContentRoot)
        Directory.CreateDirectory(IO.Path.Combine(packageProject.ContentRoot, "Materials"))
        For Each asset In {"floor", "normal", "orm", "checker"}
            File.Copy(IO.Path.Combine("Samples/Materials/Content/materials", asset & ".bmp"), IO.Path.Combine(packageProject.ContentRoot, "Materials", asset & ".bmp"))
        Next
        File.WriteAllText(IO.Path.Combine(packageProject.ContentRoot, "Materials/floor.crmaterial"), WorldMaterialAssets.Serialize(New WorldMaterialAsset() With {
                .Name = "Lab floor",
                .Settings = New MaterialComponent() With {
                    .Shading = MaterialShading.Pbr,
                    .TexturePath = "proj:/Materials/floor.bmp",
                    .NormalPath = "proj:/Materials/normal.bmp",
                    .NormalStrength = 0.3F,
                    .Roughness = 0.55F
                }}))
        ' The player spawn comes from the new project's template. Single requires exactly one.
        Dim player = level.Scene.Entities.Single(Function(actor) actor.Name = "Player Spawn")
        player.Components("TransformComponent") = New Dictionary(Of String, Object) From {{"px", 8.5F}, {"py", 2.5F}, {"pz", 0}}
        ' The lighting settings sit on the player entity. CheckProject later finds them as the
        ' only LightingSettingsComponent in the world.
        player.Components("LightingSettingsComponent") = New LightingSettingsComponent() With {.AmbientRed = 0.025F, .AmbientGreen = 0.03F, .AmbientBlue = 0.045F, .IndirectLighting = True, .ProbeSpacing = 2.0F, .IndirectStrength = 0.8F, .ShadowFilter = ShadowFilter.Pcss, .ShadowDistance = 32.0F, .Exposure = 0.5F}
        ' Ids 10, 11 and 12 are one directional, one point and one spot light, all casting
        ' shadows.
        AddLight(level.Scene, 10, LightKind.Directional, 8.5F, 6.5F, New LightComponent() With {.Kind = LightKind.Directional, .Intensity = 3.0F, .Yaw = -25.0F, .Pitch = -55.0F, .CastShadows = True, .SourceRadius = 0.25F})
        AddLight(level.Scene, 11, LightKind.Point, 6.5F, 7.5F, New LightComponent() With {.Kind = LightKind.Point, .Red = 0.15F, .Green = 0.4F, .Blue = 1.0F, .Intensity = 30.0F, .Range = 8.0F, .Height = 3.0F, .CastShadows = True, .SourceRadius = 0.2F})
        AddLight(level.Scene, 12, LightKind.Spot, 12.5F, 5.5F, New LightComponent() With {.Kind = LightKind.Spot, .Red = 1.0F, .Green = 0.22F, .Blue = 0.1F, .Intensity = 55.0F, .Range = 12.0F, .Height = 4.0F, .Yaw = -20.0F, .Pitch = -65.0F, .InnerAngle = 15.0F, .OuterAngle = 30.0F, .CastShadows = True, .SourceRadius = 0.2F})
        ' Ids 100 to 163 form an 8 × 8 grid starting at 1.5, 1.8 apart, up to 14.1. i Mod 3 cycles
        ' the strong channel through red, green and blue. With the three lights above, that makes
        ' 67.
        For i = 0 To 63
            AddLight(level.Scene, CUInt(100 + i), LightKind.Point, 1.5F + (i Mod 8) * 1.8F, 1.5F + (i \ 8) * 1.8F, New LightComponent() With {.Kind = LightKind.Point, .Intensity = 1.2F, .Range = 2.3F, .Height = 1.2F, .Red = If(i Mod 3 = 0, 1.0F, 0.2F), .Green = If(i Mod 3 = 1, 1.0F, 0.25F), .Blue = If(i Mod 3 = 2, 1.0F, 0.2F)})
        Next
        Dim orb = GameplayAuthoring.CreateItem(GameplayItemKind.HealthPickup, 20, 4.5F, 4.5F, 0)
        orb.Components("MaterialComponent") = New MaterialComponent() With {.Shading = MaterialShading.Pbr, .TexturePath = "proj:/Materials/checker.bmp", .Metallic = 0.5F, .Roughness = 0.3F}
        level.Scene.Entities.Add(orb)
        Dim marker = GameplayAuthoring.CreateItem(GameplayItemKind.Entity, 21, 10.5F, 10.5F, 0)
        marker.Components("MaterialComponent") = New MaterialComponent() With {.Shading = MaterialShading.Lambert, .Red = 0.8F, .Green = 0.35F, .Blue = 0.2F}
        level.Scene.Entities.Add(marker)
        ' Checkpoint 30 sits 2 units from the spawn at (8.5, 2.5), along y.
        level.Scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 30, 8.5F, 4.5F, 0))
        level.Scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 31, 13.5F, 13.5F, 0))
        ' Save writes the project to disk before it returns.
        packageProject.Save()
        Return packageProject
    End Function

    ''' <summary>
    ''' Creates the gameplay item that matches the light kind and replaces its LightComponent with
    ''' the one given.
    ''' </summary>
    Private Sub AddLight(target As Scene, id As UInteger, kind As LightKind, x As Single, y As Single, light As LightComponent)
        Dim actor = GameplayAuthoring.CreateItem(If(kind = LightKind.Spot, GameplayItemKind.SpotLight, If(kind = LightKind.Directional, GameplayItemKind.DirectionalLight, GameplayItemKind.PointLight)), id, x, y, 0)
        actor.Components("LightComponent") = light
        target.Entities.Add(actor)
    End Sub

    ''' <summary>
    ''' Works on a project in a temp folder named with a GUID, so runs never collide.
    ''' </summary>
    Private Sub CheckProject()
        Dim temp = Path.Combine(Path.GetTempPath(), "cr_lighting_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = CreateProject(Path.Combine(temp, "Game.crproject"))
            Dim files = New SimpleVfs()
            files.Mount("proj", session.ContentRoot)
            Dim level = session.Documents(session.Project.StartingLevel)
            Dim bridgeWorld = New World()
            ' Edits are made on the ECS world. Snapshot then writes them back into level.Scene,
            ' which the later session, usage and build calls read.
            SceneEcsBridge.Instantiate(bridgeWorld, level.Scene)
            Directory.CreateDirectory(Path.Combine(session.ContentRoot, "Environments"))
            File.Copy("Tests/Fixtures/Lighting/studio.hdr", Path.Combine(session.ContentRoot, "Environments/studio.hdr"))
            Dim settings = bridgeWorld.Query(Of LightingSettingsComponent)().Single().Item2
            settings.EnvironmentPath = "proj:/Environments/studio.hdr"
            settings.EnvironmentYaw = 35.0F
            settings.FogEnabled = True
            settings.FogDensity = 0.12F
            settings.FogStartDistance = 4.0F
            settings.FogMaxOpacity = 0.8F
            settings.FogBaseHeight = 2.0F
            settings.FogHeightFalloff = 0.3F
            settings.FogAffectsSky = False
            SceneEcsBridge.Snapshot(bridgeWorld, level.Scene)
            ' The environment HDR must be reported as used exactly once.
            If session.FindAssetUsage(settings.EnvironmentPath).Length <> 1 Then Throw New Exception("HDR environment was omitted from asset deletion protection.")
            Dim light = SceneLighting.Capture(bridgeWorld, level.Map.Width, level.Map.Height)
            ' 67 is the 3 shadowed lights plus the 64-light grid.
            If Not light.Enabled OrElse light.Lights.Length <> 67 Then Throw New Exception("Scene light capture lost authored lights.")
            Dim view = Matrix4x4.CreateLookAt(New Vector3(0.0F, 8.0F, -15.0F), Vector3.Zero, Vector3.UnitY)
            Dim projection = Matrix4x4.CreatePerspectiveFieldOfView(MathF.PI / 3.0F, 16.0F / 9.0F, 0.1F, 1000.0F)
            Dim [shadows] = New ShadowPlan()
            [shadows].Build(light, view, projection)
            ' 10 views are 3 directional cascades, 6 point cube faces and 1 spot view. LightCount
            ' is indexed by those three groups in that order.
            If [shadows].ViewCount <> 10 OrElse [shadows].LightCount(0) <> 3 OrElse [shadows].LightCount(1) <> 6 OrElse [shadows].LightCount(2) <> 1 Then Throw New Exception("Directional/point/spot shadow plan lost its cascades or cube faces.")
            Dim grid = ProbeBaker.Bake(level.Map, bridgeWorld, files, CancellationToken.None)
            Dim repeatGrid = ProbeBaker.Bake(level.Map, bridgeWorld, files, CancellationToken.None)
            ' Two bakes must give identical JSON. In each block of 16 coefficients, only the first
            ' 12 are checked for a value above 0.001.
            If grid.ToJson() <> repeatGrid.ToJson() OrElse
               (Not grid.Coefficients.Where(Function(value, index) index Mod 16 < 12).Any(Function(value) value > 0.001F)) Then
                Throw New Exception("Probe bake is empty or nondeterministic.")
            End If
            ' The grid round-trips through JSON before sampling, which also checks FromJson.
            Dim sample = ProbeGrid.FromJson(grid.ToJson()).Sample(Vector3.UnitY, Vector3.UnitX)
            If Not Single.IsFinite(sample.X) OrElse sample.X < 0 Then Throw New Exception("Probe interpolation returned invalid irradiance.")

            Dim package = GameProjectBuilder.Build(session, Nothing)
            ' The first package's bytes are kept in memory. The second build rewrites the file,
            ' and a failed build is checked against these bytes later.
            Dim packageBytes = File.ReadAllBytes(package)
            If Not packageBytes.SequenceEqual(File.ReadAllBytes(GameProjectBuilder.Build(session, Nothing))) Then Throw New Exception("Baked lighting package is not deterministic.")
            Dim packaged = New SimpleVfs()
            packaged.Mount("proj", package)
            Using campaign = GameCampaign.Open(packaged, "proj", Nothing)
                If Not packaged.Exists(settings.EnvironmentPath) Then Throw New Exception("Package omitted its referenced HDR.")
                Dim packagedLight = SceneLighting.Capture(campaign.Current.Runtime.Worlds.ActiveWorld.World, level.Map.Width, level.Map.Height)
                If packagedLight.Settings.EnvironmentPath <> settings.EnvironmentPath OrElse packagedLight.Settings.EnvironmentYaw <> 35.0F Then Throw New Exception("Packaged settings lost the HDR environment.")
                With packagedLight.Settings
                    If Not .FogEnabled OrElse .FogDensity <> 0.12F OrElse .FogStartDistance <> 4.0F OrElse .FogMaxOpacity <> 0.8F OrElse .FogBaseHeight <> 2.0F OrElse .FogHeightFalloff <> 0.3F OrElse .FogAffectsSky Then Throw New Exception("Packaged settings lost fog parameters.")
                End With
                If campaign.Current.Level.LightingProbes Is Nothing OrElse campaign.Current.Level.LightingProbes.ToJson() <> grid.ToJson() Then Throw New Exception("Packaged game lost or changed baked probes.")
                ' The player gets at most 80 steps of 0.1 s, or 8 simulated seconds, to reach a
                ' checkpoint.
                For i = 1 To 80
                    campaign.Current.Player.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F, False)
                    campaign.Current.Combat.Advance(0.1F)
                    If campaign.HasCheckpoint Then
                        Exit For
                    End If
                Next
                If Not campaign.HasCheckpoint Then Throw New Exception("Lighting sample missed its checkpoint.")
                ' Progress is captured and validated with a fixed id of 64 'a' characters.
                Dim saveId = New String("a"c, 64)
                Dim saved = campaign.CaptureProgress(saveId)
                Dim changedScene = SceneSerializer.Deserialize(saved.Checkpoint.SceneJson)
                Dim editableWorld = New World()
                SceneEcsBridge.Instantiate(editableWorld, changedScene)
                ' Entity 10 is the directional light. Raising its intensity changes authored
                ' lighting, so ValidateProgress must refuse the save.
                editableWorld.GetComponent(Of LightComponent)(New Entity(10)).Intensity += 1.0F
                SceneEcsBridge.Snapshot(editableWorld, changedScene)
                saved.Checkpoint.SceneJson = JsonSerializer.Serialize(changedScene)
                Reject(Sub() campaign.ValidateProgress(saved, saveId), "Saved progress changed authored lighting")
            End Using

            ' The package is unmounted before the project is rebuilt.
            packaged.Unmount("proj")
            ' Fog goes back to the values a save with no fog fields must match. The stripped-key
            ' save below is accepted only if they match.
            settings.FogEnabled = False
            settings.FogDensity = 0.035F
            settings.FogStartDistance = 0.0F
            settings.FogMaxOpacity = 1.0F
            settings.FogBaseHeight = 0.0F
            settings.FogHeightFalloff = 0.0F
            settings.FogAffectsSky = True
            SceneEcsBridge.Snapshot(bridgeWorld, level.Scene)
            ' This build is written to its own path, so the first package file stays untouched.
            Dim preFogPackage = GameProjectBuilder.Build(session, Path.Combine(temp, "pre-fog.crpak"))
            Dim preFogFiles = New SimpleVfs()
            preFogFiles.Mount("proj", preFogPackage)
            Using campaign = GameCampaign.Open(preFogFiles, "proj", Nothing)
                For i = 1 To 80
                    campaign.Current.Player.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 0.1F, False)
                    campaign.Current.Combat.Advance(0.1F)
                    If campaign.HasCheckpoint Then
                        Exit For
                    End If
                Next
                If Not campaign.HasCheckpoint Then Throw New Exception("Fog compatibility fixture missed its checkpoint.")
                Dim saveId = New String("a"c, 64)
                Dim saved = campaign.CaptureProgress(saveId)
                Dim changedScene = SceneSerializer.Deserialize(saved.Checkpoint.SceneJson)
                Dim changedLighting = changedScene.Entities.Single(Function(actor) actor.Components.ContainsKey("LightingSettingsComponent"))
                Dim legacySettings = JsonNode.Parse(JsonSerializer.Serialize(changedLighting.Components("LightingSettingsComponent"))).AsObject()
                ' ToArray takes the key list before any removal, so the object is not changed
                ' while it is being enumerated.
                For Each key In legacySettings.Select(Function(pair) pair.Key).Where(Function(name) name.StartsWith("Fog", StringComparison.Ordinal)).ToArray()
                    legacySettings.Remove(key)
                Next
                changedLighting.Components("LightingSettingsComponent") = JsonSerializer.SerializeToElement(legacySettings)
                saved.Checkpoint.SceneJson = JsonSerializer.Serialize(changedScene)
                ' With every Fog key removed, the save must still validate against the package
                ' without fog.
                campaign.ValidateProgress(saved, saveId)
                ' Turning fog on in the saved scene differs from the package, so it must be
                ' refused.
                legacySettings("FogEnabled") = JsonValue.Create(True)
                changedLighting.Components("LightingSettingsComponent") = JsonSerializer.SerializeToElement(legacySettings)
                saved.Checkpoint.SceneJson = JsonSerializer.Serialize(changedScene)
                Reject(Sub() campaign.ValidateProgress(saved, saveId), "Saved progress changed authored fog settings")
            End Using
            preFogFiles.Unmount("proj")
            ' With a corrupt HDR, the build must throw InvalidDataException and leave the first
            ' package's bytes as they were.
            File.WriteAllText(Path.Combine(session.ContentRoot, "Environments/studio.hdr"), "broken HDR")
            Reject(Sub() GameProjectBuilder.Build(session, Nothing), "Corrupt HDR environment was packaged")
            If Not packageBytes.SequenceEqual(File.ReadAllBytes(package)) Then Throw New Exception("Failed environment build replaced the working package.")

            ' One bad light value each: NaN intensity, zero range, and an inner angle wider than
            ' the outer angle.
            For Each invalid In {New LightComponent() With {.Intensity = Single.NaN}, New LightComponent() With {.Range = 0.0F}, New LightComponent() With {.InnerAngle = 70.0F, .OuterAngle = 30.0F}}
                Dim current = invalid
                Reject(Sub() current.Validate(), "Invalid light parameters were accepted")
            Next
            Reject(Sub() ProbeGrid.FromJson("{}"), "Malformed probe grid was accepted")
            ' Integer.MaxValue on all three axes must be refused.
            Dim oversized = New ProbeGrid() With {.CountX = Integer.MaxValue, .CountY = Integer.MaxValue, .CountZ = Integer.MaxValue}
            Reject(Sub() oversized.Validate(), "Oversized probe dimensions were accepted")
            Dim legacy = New World()
            ' A freshly created project with its default scene must not come with authored
            ' lighting turned on.
            SceneEcsBridge.Instantiate(legacy, GameProjectSession.Create(Path.Combine(temp, "legacy/Game.crproject"), "Legacy").Documents.Values.First().Scene)
            If SceneLighting.Capture(legacy, 8, 8).Enabled Then Throw New Exception("Legacy scenes acquired authored lighting automatically.")
        Finally
            Dim base = Path.GetFullPath(temp)
            ' The trailing separator makes the prefix test match only paths inside the temp
            ' folder, not a sibling folder whose name starts the same way.
            Dim tempRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath())) & Path.DirectorySeparatorChar
            If base.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(base) Then Directory.Delete(base, True)
        End Try
    End Sub

    ''' <summary>
    ''' Passes only when action throws InvalidDataException. Any other exception passes through
    ''' unchanged, and a normal return throws message.
    ''' </summary>
    Private Sub Reject(action As Action, message As String)
        Try
            action()
        Catch [error] As InvalidDataException
            Return
        End Try
        Throw New Exception(message)
    End Sub
End Module
