' Runs a self-check of ray tracing support that throws on the first failed expectation and prints
' one success line otherwise. It compiles the ray and denoise shaders, checks the size of the
' triangle struct, and confirms through Reject that invalid lighting settings are refused. It then
' saves a throwaway project from CreateProject in a unique temp folder, captures world and actor
' geometry for ray tracing, and builds the game package twice so the bytes can be compared before
' it is opened as a campaign. The Finally block deletes the temp folder whatever happens.
Imports System.IO
Imports System.Numerics
Imports System.Runtime.InteropServices
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Rendering.Grid
Imports TaldaNex.Engine.Rendering.Lighting
Imports TaldaNex.RayTracing

Friend Module RayTracingChecks
    Public Sub Run()
        ' Each compile must return non-empty bytecode, and OrElse stops at the first empty one.
        ' The library target passes Nothing as the third argument, while the two compute passes
        ' name "Temporal" and "Atrous".
        If RayShaderCompiler.Compile("RayEffects.hlsl", "lib_6_3", Nothing).Length = 0 OrElse
           RayShaderCompiler.Compile("RayDenoise.hlsl", "cs_6_0", "Temporal").Length = 0 OrElse
           RayShaderCompiler.Compile("RayDenoise.hlsl", "cs_6_0", "Atrous").Length = 0 Then
            Throw New Exception("DXR shader bytecode is empty.")
        End If
        ' The marshalled size of RayTriangle must be exactly 176 bytes, which the error message
        ' ties to the shader-side layout. Adding or resizing a field changes this size.
        If Marshal.SizeOf(Of RayTriangle)() <> 176 Then
            Throw New Exception("Ray triangle CPU/HLSL layout differs.")
        End If
        ' Each object carries exactly one bad value: divisor 3, NaN distance or zero AO radius.
        ' Validate must therefore reject each of them on its own.
        For Each invalid In {
            New LightingSettingsComponent With {.RayResolutionDivisor = 3},
            New LightingSettingsComponent With {.RayDistance = Single.NaN},
            New LightingSettingsComponent With {.RayAoRadius = 0F}}
            Reject(Sub() invalid.Validate(), "Invalid ray settings were accepted")
        Next
        ' Formatting the GUID as "N" gives 32 hex digits with no dashes, so repeated runs never
        ' share a folder.
        Dim root = Path.Combine(Path.GetTempPath(), "cr_ray_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = CreateProject(Path.Combine(root, "Game.crproject"))
            Dim level = session.Documents(session.Project.StartingLevel)
            Dim world As New TaldaNex.Engine.Core.ECS.World(), vfs As New SimpleVfs()
            SceneEcsBridge.Instantiate(world, level.Scene)
            vfs.Mount("proj", session.ContentRoot)
            Dim settings = SceneLighting.Capture(world, 16, 16).Settings
            ' CreateProject turned ray tracing on and indirect lighting off, so both flags must
            ' survive the save and the re-instantiation.
            If Not settings.RayTracingEnabled OrElse settings.IndirectLighting Then Throw New Exception("RT-only GI fixture did not retain its settings.")

            Dim geometry = RayGeometryBuilder.Build(GridMeshGenerator.BuildGroupedByTexture(level.Map, 1F, 1F, WorldMaterialAssets.LoadMap(vfs, level.Map), True), New Vector3(0F, 8F, -15F), True)
            ' Every triangle owns three positions, so a capture with 120 triangles must have 360
            ' positions. Fewer than 100 triangles counts as lost geometry.
            If geometry.Triangles.Length < 100 OrElse geometry.Positions.Length <> geometry.Triangles.Length * 3 Then Throw New Exception("World RT capture lost geometry.")
            ' The 0.001 margin absorbs float error. A component above 1 means tint was multiplied
            ' across triangles instead of being set for each one.
            If geometry.Triangles.Any(Function(triangle) triangle.Tint.X > 1.001F OrElse triangle.Tint.Y > 1.001F OrElse triangle.Tint.Z > 1.001F) Then Throw New Exception("Ray geometry accumulated tint between triangles.")
            ' This records every cell primitive before the actor capture, so the later comparison
            ' can prove that building ray geometry leaves the map unchanged.
            Dim before = (From layer In level.Map.Layers From cell In layer.Cells Select cell.Primitive).ToArray()

            Dim actors = ActorMeshBuilder.Build(SceneActorVisuals.Build(world, 0UI, Nothing), 16, 16)
            ' The same actors are captured from two camera positions. Positions that stay
            ' identical would mean the billboards ignored the camera.
            Dim near = RayGeometryBuilder.Build(actors, New Vector3(0F, 2F, -10F), False)
            Dim far = RayGeometryBuilder.Build(actors, New Vector3(10F, 2F, 0F), False)
            If near.Positions.SequenceEqual(far.Positions) Then Throw New Exception("Ray-traced billboards did not follow the camera.")
            If Not before.SequenceEqual(From layer In level.Map.Layers From cell In layer.Cells Select cell.Primitive) Then Throw New Exception("Ray capture mutated the map.")

            Dim package = TaldaNex.Engine.Core.Projects.GameProjectBuilder.Build(session, Nothing)
            ' The second build's bytes must match the first build's bytes exactly.
            If Not File.ReadAllBytes(package).SequenceEqual(File.ReadAllBytes(TaldaNex.Engine.Core.Projects.GameProjectBuilder.Build(session, Nothing))) Then Throw New Exception("RT package is nondeterministic.")
            Dim packageVfs As New SimpleVfs()
            packageVfs.Mount("proj", package)
            Using campaign = GameCampaign.Open(packageVfs, "proj", Nothing)
                If campaign.Current.Level.LightingProbes Is Nothing Then Throw New Exception("RT GI omitted the baked non-RT fallback.")
                Dim captured = SceneLighting.Capture(campaign.Current.Runtime.Worlds.ActiveWorld.World, 16, 16)
                If Not captured.Settings.RayTracingEnabled OrElse Not captured.Settings.RayDenoise Then Throw New Exception("Package lost ray tracing settings.")
            End Using
            ' Both mounts are released before the Finally block deletes the folder they point
            ' into.
            packageVfs.Unmount("proj")
            vfs.Unmount("proj")
        Finally
            Dim target = Path.GetFullPath(root)
            ' The appended separator keeps a sibling folder such as "Temp2" from passing the
            ' prefix test for "Temp". As a result, the recursive delete only runs inside the temp
            ' directory.
            Dim tempRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath())) & Path.DirectorySeparatorChar
            If target.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(target) Then Directory.Delete(target, True)
        End Try
        Console.WriteLine("Ray tracing checks: OK (DXIL raygen/miss/any-hit/closest-hit and denoiser compilation, GPU layout, world/actor/billboard capture, settings, deterministic packages and automatic probe fallback).")
    End Sub

    Public Function CreateProject(path As String) As TaldaNex.Engine.Core.Projects.GameProjectSession
        ' The settings edits exist only in the ECS world until Snapshot copies them back into the
        ' level scene. After that, the floor material is made glossy and the session is saved.
        Dim session = LightingChecks.CreateProject(path), level = session.Documents(session.Project.StartingLevel), world As New TaldaNex.Engine.Core.ECS.World()
        session.Project.Name = "Phase 10 Ray Tracing Lab"
        SceneEcsBridge.Instantiate(world, level.Scene)
        ' Single throws if the scene holds zero lighting settings components or more than one.
        Dim settings = world.Query(Of LightingSettingsComponent)().Single().Item2
        settings.RayTracingEnabled = True
        settings.RayDenoise = True
        settings.RayGiStrength = 0.8F
        settings.RayAoStrength = 0.7F
        settings.IndirectLighting = False
        settings.Exposure = 0F
        settings.Bloom = 0.1F
        SceneEcsBridge.Snapshot(world, level.Scene)
        Dim materialPath = IO.Path.Combine(session.ContentRoot, "Materials", "floor.crmaterial")
        Dim material = WorldMaterialAssets.Deserialize(File.ReadAllText(materialPath))
        material.Settings.Metallic = 0.65F
        material.Settings.Roughness = 0.18F
        material.Settings.NormalStrength = 0.15F
        File.WriteAllText(materialPath, WorldMaterialAssets.Serialize(material))
        session.Save()
        Return session
    End Function

    ''' <summary>
    ''' The check passes only when the action throws InvalidDataException. If the action returns
    ''' normally, an exception carrying the message is raised instead, and any other exception type
    ''' propagates unchanged.
    ''' </summary>
    Private Sub Reject(action As Action, message As String)
        Try
            action()
        Catch ex As InvalidDataException
            Return
        End Try
        Throw New Exception(message)
    End Sub
End Module
