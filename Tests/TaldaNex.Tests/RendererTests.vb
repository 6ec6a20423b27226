Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Rendering.DX12
Imports TaldaNex.Engine.Rendering.Lighting

''' <summary>
''' The renderer on the stand-in Direct3D 12 device, driven the way the game's viewport and the
''' editor's 3D viewport drive it. Nothing is drawn, but every pass is recorded.
''' </summary>
Public Class RendererTests
    Implements IDisposable
    ''' <summary>
    ''' A per-instance folder. Dispose checks that it exists first, because only tests that build a
    ''' package or create a project write to it.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "taldanex_renderer_" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_root) Then Directory.Delete(_root, True)
    End Sub

    ''' <summary>The walled starter room with an enemy, a pickup and a shadow-casting point light, ray tracing on.</summary>
    Private Function BuildPackage() As String
        Dim session = GameProjectSession.Create(Path.Combine(_root, "Game.crproject"), "Render test")
        GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
        Dim scene = session.Documents(session.Project.StartingLevel).Scene
        scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 20, 5.5F, 5.5F, 0))
        scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.HealthPickup, 21, 3.5F, 5.5F, 0))
        Dim light = GameplayAuthoring.CreateItem(GameplayItemKind.PointLight, 22, 4.5F, 4.5F, 0)
        ' A shadow-casting point light is what the six shadow views asserted later come from.
        CType(light.Components(NameOf(LightComponent)), LightComponent).CastShadows = True
        scene.Entities.Add(light)
        ' Single requires exactly one entity named "Player Spawn". The ray tracing setting is
        ' attached to it.
        scene.Entities.Single(Function(entity) entity.Name = "Player Spawn").Components(NameOf(LightingSettingsComponent)) =
            New LightingSettingsComponent With {.RayTracingEnabled = True}
        Return GameProjectBuilder.Build(session)
    End Function

    ''' <summary>Renders as BackgroundRenderer does: a runtime tick, then a frame.</summary>
    Private Shared Sub RenderFrames(device As D3D12DeviceHost, runtime As EngineRuntime, count As Integer)
        For frame = 1 To count
            ' A Nothing runtime skips the tick and still renders.
            runtime?.Tick(0.016F)
            ' The swapchain and pipeline have to be ready before every frame, including frames
            ' after Resize.
            Assert.True(device.IsSwapchainReady AndAlso device.IsPipelineReady)
            device.RenderTriangle()
        Next
    End Sub

    <Fact>
    Public Sub GameViewportRendersLevelWithRayTracingAndResizes()
        Dim vfs As New SimpleVfs()
        vfs.Mount("proj", BuildPackage())
        Using campaign = GameCampaign.Open(vfs, "proj")
            Dim run = campaign.Current, map = run.Level.Map
            ' GameViewportHost.BuildWindowCore, then its QueueLevelLighting and OnCombatChanged.
            Using device As New D3D12DeviceHost With {.AssetVfs = vfs}
                device.Initialize()
                ' The window handle is IntPtr.Zero and the size 320x240, which BackbufferWidth and
                ' BackbufferHeight change from after Resize.
                device.CreateSwapchain(IntPtr.Zero, 320, 240)
                device.CreateBasicPipeline()
                device.EnableAimReticle()
                device.EnableCombatEffects()
                device.SetGridPreview(map, run.Player.CreateCamera(), Nothing)
                device.QueueGridCamera(run.Player.CreateCamera())
                device.SetRayTracingAllowed(True)
                ' The lighting is captured from the active world at the map's size. Settings?.
                ' passes a null environment path when the level has no lighting settings.
                Dim lighting = SceneLighting.Capture(run.Runtime.Worlds.ActiveWorld.World, map.Width, map.Height)
                lighting.Environment = New EnvironmentMapCache().Load(vfs, lighting.Settings?.EnvironmentPath)
                lighting.Probes = run.Level.LightingProbes
                lighting.Reflections = run.Level.ReflectionProbes
                device.QueueLighting(lighting)
                device.QueueCombatPresentation(run.Combat.CapturePresentation())
                device.QueueActors(run.Combat.GetActorVisuals(), map.Width, map.Height)
                ' Geometry is built asynchronously. The wait ends after 10 s, or earlier on a
                ' material error so the next assertion shows it.
                Assert.True(Threading.SpinWait.SpinUntil(Function() device.WorldGeometryRevision > 0 OrElse device.WorldMaterialError <> "", 10000), "the level's geometry was not built")
                Assert.Equal("", device.WorldMaterialError)

                RenderFrames(device, run.Runtime, 3)
                ' RayTracingStatus is the failure message when ray tracing did not start.
                Assert.True(device.RayTracingActive, device.RayTracingStatus)
                Assert.Contains("Frame / Ray tracing (reflections/GI/AO)", GpuMarkers.LastFrame)
                Assert.Contains("Frame / HDR scene setup", GpuMarkers.LastFrame)
                Assert.Equal(6, device.ShadowViewCount) ' a point light's six cube faces
                Assert.True(device.RayTriangleCount > 0)
                Assert.True(device.LastFrameDrawCalls > 0)
                Assert.Equal(0, device.ActorTextureFailures)

                ' The ray tracing toggle in the game's settings.
                device.SetRayTracingAllowed(False)
                RenderFrames(device, run.Runtime, 1)
                Assert.False(device.RayTracingActive)
                Assert.DoesNotContain("Frame / Ray tracing (reflections/GI/AO)", GpuMarkers.LastFrame)
                Assert.StartsWith("Ray tracing disabled for this session", device.RayTracingStatus)

                ' The new size is checked only after two more frames.
                device.Resize(640, 360)
                RenderFrames(device, run.Runtime, 2)
                Assert.Equal((640, 360), (device.BackbufferWidth, device.BackbufferHeight))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EditorViewportCapturesLevelAndPreviewsModel()
        ' A project is created from the "shooter" template, and its content folder is mounted
        ' directly, without a build.
        Dim session = ProjectTemplates.CreateProject(Path.Combine(_root, "Editor", "Game.crproject"), "Game", "shooter")
        Dim vfs As New SimpleVfs()
        vfs.Mount("proj", session.ContentRoot)
        ' Dx12HwndHost.BuildWindowCore, with its BackgroundRenderer running as in the editor.
        Using device As New D3D12DeviceHost()
            device.Initialize()
            device.CreateSwapchain(IntPtr.Zero, 320, 240)
            device.CreateBasicPipeline()
            ' Here AssetVfs is assigned after Initialize and pipeline creation, where the game
            ' test sets it at construction.
            device.AssetVfs = vfs
            ' The background renderer draws frames on its own. Stop sits in Finally so it ends
            ' before the device is disposed.
            Dim renderer As New BackgroundRenderer(device, Nothing)
            renderer.Start()
            Try
                device.SetGridPreview(session.Documents(session.Project.StartingLevel).Map, Nothing, Nothing)
                Assert.True(Threading.SpinWait.SpinUntil(Function() device.WorldGeometryRevision > 0, 10000), device.WorldMaterialError)
                ' Result blocks until a frame is captured. At 4 bytes per pixel, 320x240 gives
                ' 307200 bytes.
                Dim frame = device.CaptureFrameAsync().Result
                Assert.Equal((320, 240, 320 * 240 * 4), (frame.Width, frame.Height, frame.Pixels.Length))
                Assert.Contains("Frame / GridPass", GpuMarkers.LastFrame)

                ' OnRenderSizeChanged, then a model dropped on the viewport.
                device.Resize(400, 300)
                ' The sample model is located from Cli.Root.
                Assert.True(device.LoadModelFromFile(Path.Combine(Cli.Root, "Samples", "AnimatedEntities", "Content", "models", "robot.glb")))
                device.RotateCamera(10, 5)
                frame = device.CaptureFrameAsync().Result
                Assert.Equal((400, 300), (frame.Width, frame.Height))
                Assert.Contains("Frame / MeshPass", GpuMarkers.LastFrame)
                ' Once a model is loaded, the frame records MeshPass and no longer GridPass.
                Assert.DoesNotContain("Frame / GridPass", GpuMarkers.LastFrame)
            Finally
                renderer.Stop()
            End Try
        End Using
    End Sub
End Class
