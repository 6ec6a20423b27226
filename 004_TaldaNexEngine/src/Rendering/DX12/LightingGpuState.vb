' Packs a scene's lighting into per-frame GPU buffers and binds them for the lighting shaders.
' Prepare runs once per frame. It builds the cluster grid and shadow plan, fills a float array of
' constants at fixed offsets, packs each light into 16 floats and copies everything into the
' buffers for the given frame index. Bind and LightAddress use the frame index that Prepare last
' stored, so Prepare must run before them for the same frame. Each frame index has its own set of
' buffers, so writing one frame's data leaves the other frames' copies untouched.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Rendering.Lighting
Imports Vortice.Direct3D12

Namespace Rendering.DX12
    ''' <summary>Owns the per-frame GPU buffers the forward lighting pass reads: a
    ''' 512-float constant buffer (ambient, counts, view, TBR sizing), an array of
    ''' 16-float packed lights, the froxel cluster grid (parallel headers and a flat
    ''' 32-bit light-index list) and the probe coefficients. Every buffer is allocated to a
    ''' fixed worst-case size up front so per-frame uploads write in place and never reallocate.</summary>
    Public NotInheritable Class LightingGpuState
        Implements IDisposable

        ''' <summary>
        ''' Fallback used when the scene carries no settings, so Prepare always has a settings
        ''' object to read.
        ''' </summary>
        Private Shared ReadOnly LegacySettings As New LightingSettingsComponent()
        Private ReadOnly _constants As ID3D12Resource()
        Private ReadOnly _lights As ID3D12Resource()
        Private ReadOnly _headers As ID3D12Resource()
        Private ReadOnly _indices As ID3D12Resource()
        Private ReadOnly _probes As ID3D12Resource()
        ''' <summary>
        ''' Holds the ProbeGrid last written into each frame's probe buffer. Prepare compares
        ''' against it by reference to skip uploading the same grid again.
        ''' </summary>
        Private ReadOnly _probeSources As ProbeGrid()
        Private ReadOnly _constantValues As Single() = New Single(511) {}
        ''' <summary>
        ''' Each light takes 16 floats, so 4096 floats hold at most 256 lights. Prepare indexes this
        ''' array by scene.Lights, so a scene must stay within that count.
        ''' </summary>
        Private ReadOnly _lightValues As Single() = New Single(4095) {}
        Public ReadOnly Clusters As New ClusteredLights()
        Public ReadOnly ShadowViews As New ShadowPlan()
        ''' <summary>
        ''' Frame index from the last Prepare. Bind and LightAddress select their buffers with it.
        ''' </summary>
        Private _frame As Integer
        Private _shadowHandle As GpuDescriptorHandle

        Public ReadOnly Property LightAddress As ULong
            Get
                Return _lights(_frame).GPUVirtualAddress
            End Get
        End Property

        Public Sub New(device As ID3D12Device, frameCount As Integer)
            ReDim _constants(frameCount - 1), _lights(frameCount - 1), _headers(frameCount - 1), _indices(frameCount - 1), _probes(frameCount - 1), _probeSources(frameCount - 1)
            For frame = 0 To frameCount - 1
                _constants(frame) = Buffer(device, 512 * 4)
                _lights(frame) = Buffer(device, _lightValues.Length * 4)
                ' The header and index buffers are sized from the arrays that Clusters owns, so
                ' Write can later copy those arrays whole.
                _headers(frame) = Buffer(device, Clusters.Headers.Length * 4)
                _indices(frame) = Buffer(device, Clusters.Indices.Length * 4)
                ' 65536 floats is the most probe coefficients this buffer can receive.
                _probes(frame) = Buffer(device, 65536 * 4)
                Dim defaultProbe = New Single(15) {}
                ' Zeroes the first 16 floats of each probe buffer before any grid has been
                ' written.
                Write(_probes(frame), defaultProbe)
            Next
        End Sub

        ''' <summary>
        ''' Upload-heap buffers stay CPU-mappable in the GenericRead state, which lets Prepare
        ''' rewrite them every frame in place.
        ''' </summary>
        Private Shared Function Buffer(device As ID3D12Device, length As Integer) As ID3D12Resource
            Return device.CreateCommittedResource(New HeapProperties(HeapType.Upload), HeapFlags.None, ResourceDescription.Buffer(CULng(length)), ResourceStates.GenericRead)
        End Function

        ''' <summary>
        ''' Maps from offset 0, copies the whole array and unmaps. The resource must be at least
        ''' values.Length elements long.
        ''' </summary>
        Private Shared Sub Write(resource As ID3D12Resource, values As Single())
            values.AsSpan().CopyTo(resource.Map(Of Single)(0, values.Length))
            resource.Unmap(0)
        End Sub

        Private Shared Sub Write(resource As ID3D12Resource, values As Integer())
            values.AsSpan().CopyTo(resource.Map(Of Integer)(0, values.Length))
            resource.Unmap(0)
        End Sub

        Public Sub Prepare(frame As Integer, scene As SceneLighting, view As Numerics.Matrix4x4, projection As Numerics.Matrix4x4,
                           width As Integer, height As Integer, shadowHandle As GpuDescriptorHandle, hdr As Boolean,
                           Optional rayGiActive As Boolean = False,
                           Optional history As (Active As Boolean, PreviousView As Numerics.Matrix4x4, Width As Integer, Height As Integer) = Nothing)
            _frame = frame
            _shadowHandle = shadowHandle
            Dim settings = If(scene.Settings, LegacySettings)
            Clusters.Build(scene.Lights, view, projection)
            ShadowViews.Build(scene, view, projection)
            ' Clearing first means any block skipped below (probes, reflections, screen-space
            ' reflections) reads as zeros in the shader, including its flag or count component.
            Array.Clear(_constantValues)
            ' Offset 0 holds the ambient colour. Its W component is 1 when scene lighting is
            ' enabled and 0 otherwise.
            Put(0, New Numerics.Vector4(settings.AmbientRed, settings.AmbientGreen, settings.AmbientBlue, CSng(If(scene.Enabled, 1, 0))))
            Put(4, New Numerics.Vector4(CSng(scene.Lights.Length), settings.IndirectStrength, CSng(settings.ShadowFilter), CSng(settings.ShadowResolution)))
            ' The view matrix fills floats 8 to 23, row by row as PutMatrix writes it.
            PutMatrix(8, view)
            Put(24, New Numerics.Vector4(CSng(width), CSng(height), 0.1F, 1000.0F))
            Dim probes = scene.Probes
            ' The probe block is written only when a grid exists, indirect or ray-traced GI is
            ' requested, and ray GI is not already active. Otherwise floats 28 to 35 stay zero,
            ' including the W of 1 at offset 35.
            If probes IsNot Nothing AndAlso (settings.IndirectLighting OrElse (settings.RayTracingEnabled AndAlso settings.RayGlobalIllumination)) AndAlso Not rayGiActive Then
                Put(28, New Numerics.Vector4(probes.Origin, probes.Spacing))
                Put(32, New Numerics.Vector4(CSng(probes.CountX), CSng(probes.CountY), CSng(probes.CountZ), 1.0F))
            End If
            Put(36, New Numerics.Vector4(settings.ShadowBias, settings.ShadowNormalBias, settings.ShadowDistance, CSng(If(hdr, 1, 0))))
            ' Shadow matrices take 16 floats each from offset 40, and tiles take 4 floats each
            ' from offset 296. Up to 16 views fit exactly: 40 + 16 × 16 = 296, and 296 + 16 × 4 =
            ' 360, where Splits begins.
            For view_index = 0 To ShadowViews.ViewCount - 1
                PutMatrix(40 + view_index * 16, ShadowViews.Matrices(view_index))
                Put(296 + view_index * 4, ShadowViews.Tiles(view_index))
            Next
            Put(360, ShadowViews.Splits)
            Dim reflections = scene.Reflections
            If scene.Enabled AndAlso settings.ReflectionProbes AndAlso reflections IsNot Nothing AndAlso reflections.Count > 0 Then Put(364, New Numerics.Vector4(CSng(reflections.Count), settings.ReflectionIntensity, 1, 5))
            ' Screen-space reflection data needs HDR, enabled lighting, the setting and an active
            ' history. It fills floats 368 to 391, the last slots used of the 512.
            If hdr AndAlso scene.Enabled AndAlso settings.ScreenSpaceReflections AndAlso history.Active Then
                PutMatrix(368, history.PreviousView)
                Put(384, New Numerics.Vector4(1, CSng(settings.ScreenSpaceReflectionSteps), settings.ScreenSpaceReflectionThickness, settings.ScreenSpaceReflectionDistance))
                Put(388, New Numerics.Vector4(6, CSng(history.Width), CSng(history.Height), 0))
            End If
            Array.Clear(_lightValues)
            ' Each light occupies floats index × 16 through index × 16 + 15, so light 2 starts at
            ' 32. Kind is stored as its integer value in a float. The last two slots hold where
            ' this light's shadow views start in the plan and how many it has.
            For index = 0 To scene.Lights.Length - 1
                Dim light = scene.Lights(index)
                Dim offset = index * 16
                _lightValues(offset) = light.Position.X
                _lightValues(offset + 1) = light.Position.Y
                _lightValues(offset + 2) = light.Position.Z
                _lightValues(offset + 3) = light.Range
                _lightValues(offset + 4) = light.Color.X
                _lightValues(offset + 5) = light.Color.Y
                _lightValues(offset + 6) = light.Color.Z
                _lightValues(offset + 7) = light.Intensity
                _lightValues(offset + 8) = light.Direction.X
                _lightValues(offset + 9) = light.Direction.Y
                _lightValues(offset + 10) = light.Direction.Z
                _lightValues(offset + 11) = CInt(light.Kind)
                _lightValues(offset + 12) = light.InnerCos
                _lightValues(offset + 13) = light.OuterCos
                _lightValues(offset + 14) = ShadowViews.LightStart(index)
                _lightValues(offset + 15) = ShadowViews.LightCount(index)
            Next
            ' The header and index arrays are copied whole every frame, not only the part the
            ' cluster build filled.
            Write(_constants(frame), _constantValues)
            Write(_lights(frame), _lightValues)
            Write(_headers(frame), Clusters.Headers)
            Write(_indices(frame), Clusters.Indices)
            ' Coefficients upload only when this frame's buffer last received a different grid
            ' object, so a grid changed in place on the same object is not resent. When probes is
            ' Nothing, the buffer keeps its earlier contents and the stored source becomes
            ' Nothing, so the next grid supplied is uploaded.
            If probes IsNot Nothing AndAlso Not Object.ReferenceEquals(probes, _probeSources(frame)) Then Write(_probes(frame), probes.Coefficients)
            _probeSources(frame) = probes
        End Sub

        ''' <summary>
        ''' Writes four consecutive floats. Every offset Prepare passes is a multiple of 4, so each
        ''' value fills one 16-byte register.
        ''' </summary>
        Private Sub Put(offset As Integer, value As Numerics.Vector4)
            _constantValues(offset) = value.X
            _constantValues(offset + 1) = value.Y
            _constantValues(offset + 2) = value.Z
            _constantValues(offset + 3) = value.W
        End Sub

        ''' <summary>
        ''' Writes each row, M11 to M14 first, at the next four offsets, using 16 floats in all.
        ''' </summary>
        Private Sub PutMatrix(offset As Integer, value As Numerics.Matrix4x4)
            Put(offset, New Numerics.Vector4(value.M11, value.M12, value.M13, value.M14))
            Put(offset + 4, New Numerics.Vector4(value.M21, value.M22, value.M23, value.M24))
            Put(offset + 8, New Numerics.Vector4(value.M31, value.M32, value.M33, value.M34))
            Put(offset + 12, New Numerics.Vector4(value.M41, value.M42, value.M43, value.M44))
        End Sub

        ''' <summary>
        ''' Root parameter indices 7 to 12 must match the root signature. The shadow descriptor
        ''' table is the handle passed to the last Prepare.
        ''' </summary>
        Public Sub Bind(commandList As ID3D12GraphicsCommandList)
            commandList.SetGraphicsRootConstantBufferView(7, _constants(_frame).GPUVirtualAddress)
            commandList.SetGraphicsRootShaderResourceView(8, _lights(_frame).GPUVirtualAddress)
            commandList.SetGraphicsRootShaderResourceView(9, _headers(_frame).GPUVirtualAddress)
            commandList.SetGraphicsRootShaderResourceView(10, _indices(_frame).GPUVirtualAddress)
            commandList.SetGraphicsRootDescriptorTable(11, _shadowHandle)
            commandList.SetGraphicsRootShaderResourceView(12, _probes(_frame).GPUVirtualAddress)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' _probeSources only references grids and is not disposed here.
            For Each resource In _constants.Concat(_lights).Concat(_headers).Concat(_indices).Concat(_probes)
                resource?.Dispose()
            Next
        End Sub
    End Class
End Namespace
