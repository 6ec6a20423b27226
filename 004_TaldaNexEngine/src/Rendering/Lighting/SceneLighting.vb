' Builds a per-level lighting snapshot from ECS components and computes the light one source
' delivers to a surface point. Capture reads at most one settings component and every enabled
' light. It turns grid transforms and degree angles into world positions, unit directions and cone
' cosines, and it enforces the light and shadow-view budgets whose sizes ShadowPlan's arrays use.
' Radiance then takes one SceneLight and a point, and returns color times intensity scaled by
' distance and cone falloff.
Imports System.IO
Imports System.Numerics
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS

Namespace Rendering.Lighting
    ''' <summary>Owns authored ECS lighting components and produces render-thread lighting snapshots.</summary>
    Public Class SceneLighting
        ''' <summary>Upper bound on dynamic lights uploaded per frame.</summary>
        Public Const MaximumLights As Integer = 256
        ''' <summary>Upper bound on simultaneous shadowed views supported by the renderer backend.</summary>
        Public Const MaximumShadowViews As Integer = 16

        Public Property Settings As LightingSettingsComponent
        Public Property Lights As SceneLight() = Array.Empty(Of SceneLight)()
        ''' <summary>Baked light probe grid.</summary>
        Public Property Probes As ProbeGrid
        Public Property Reflections As ReflectionProbeSet
        ''' <summary>Ambient environment map.</summary>
        Public Property Environment As EnvironmentMap

        Public ReadOnly Property Enabled As Boolean
            Get
                ' Settings is Nothing when the level has no settings component and no enabled
                ' light, so Enabled is False.
                Return Settings IsNot Nothing AndAlso Settings.Enabled
            End Get
        End Property

        ''' <summary>
        ''' Extracts all active lighting components from the ECS world and populates this instance.
        ''' </summary>
        Public Shared Function Capture(world As World, width As Integer, height As Integer) As SceneLighting
            Dim scene = New SceneLighting()
            ' More than one settings component throws. With none, Settings stays Nothing until the
            ' fallback after the loop.
            Dim settingsEntries = world.Query(Of LightingSettingsComponent)().ToArray()
            If settingsEntries.Length > 1 Then Throw New InvalidDataException("A level supports one set of lighting settings.")
            If settingsEntries.Length = 1 Then settingsEntries(0).Item2.Validate() : scene.Settings = settingsEntries(0).Item2.Copy()
            Dim lights = New List(Of SceneLight)()
            Dim shadowViews = 0
            ' Lights are visited in entity-id order, so each light's index in Lights, and the
            ' shadow views ShadowPlan assigns by that index, do not depend on query order.
            For Each entry In world.Query(Of LightComponent)().OrderBy(Function(item) item.Item1.Id)
                Dim light = entry.Item2
                Dim transform = world.GetComponent(Of TransformComponent)(entry.Item1)
                ' Validation runs before the Enabled check, so disabled lights are validated too.
                light.Validate()
                If Not light.Enabled Then Continue For
                ' Yaw and Pitch are in degrees. Yaw 0 and pitch 0 give direction (0, 0, 1), and
                ' yaw 90 gives (1, 0, 0). The result is always unit length.
                Dim radiansYaw = light.Yaw * Math.PI / 180.0
                Dim radiansPitch = light.Pitch * Math.PI / 180.0
                ' Grid X and Y are shifted by half the width and height and mapped to world X and
                ' Z, so width 32 with Px 20 gives world X 4. Grid Z gains 0.5 plus Height and
                ' becomes world Y. An InnerAngle of 30 stores InnerCos of about 0.866.
                lights.Add(New SceneLight() With {.Id = entry.Item1.Id,
                    .Kind = light.Kind, .Position = New Numerics.Vector3(transform.Px - width * 0.5F, transform.Pz + 0.5F + light.Height, transform.Py - height * 0.5F),
                    .Direction = New Numerics.Vector3(CSng(Math.Sin(radiansYaw) * Math.Cos(radiansPitch)), CSng(Math.Sin(radiansPitch)), CSng(Math.Cos(radiansYaw) * Math.Cos(radiansPitch))),
                    .Color = New Numerics.Vector3(light.Red, light.Green, light.Blue), .Intensity = light.Intensity, .Range = light.Range,
                    .InnerCos = CSng(Math.Cos(light.InnerAngle * Math.PI / 180.0)), .OuterCos = CSng(Math.Cos(light.OuterAngle * Math.PI / 180.0)),
                    .CastShadows = light.CastShadows, .SourceRadius = light.SourceRadius})
                ' Shadow views per light are 3 for directional, 6 for point and 1 for spot. A
                ' directional light with two point lights uses 15 of the 16 views, and a third
                ' point light brings it to 21, which throws.
                If light.CastShadows Then shadowViews += If(light.Kind = LightKind.Directional, 3, If(light.Kind = LightKind.Point, 6, 1))
            Next
            ' Both budgets are checked after the loop, so only enabled lights count, and an
            ' overflow fails the whole capture instead of dropping lights.
            If lights.Count > MaximumLights Then Throw New InvalidDataException($"A level supports at most {MaximumLights} enabled lights.")
            If shadowViews > MaximumShadowViews Then Throw New InvalidDataException("Shadowed lights exceed the 16-view budget (directional = 3, point = 6, spot = 1). Disable shadows on additional lights.")
            scene.Lights = lights.ToArray()
            ' Default settings are created only when lights exist, so Settings is never Nothing
            ' for a scene that has lights.
            If scene.Settings Is Nothing AndAlso lights.Count > 0 Then scene.Settings = New LightingSettingsComponent()
            Return scene
        End Function

        ''' <summary>Radiance arriving at a surface from one light, plus the unit vector shadow sampling uses.</summary>
        Public Shared Function Radiance(light As SceneLight, position As Vector3, ByRef direction As Vector3) As Vector3
            Dim attenuation As Single = 1.0F
            ' A directional light has no position or falloff. The shading direction points back
            ' toward the light and the intensity is unattenuated.
            If light.Kind = LightKind.Directional Then
                direction = -light.Direction
                Return light.Color * light.Intensity
            End If

            Dim offset = light.Position - position
            Dim distance = offset.Length()
            ' At or beyond Range the result is zero and direction is not assigned, so its value on
            ' this path is whatever the caller passed in.
            If distance >= light.Range Then Return Vector3.Zero
            ' The floor stops a division by zero when the surface point coincides with the light.
            direction = offset / Math.Max(distance, 0.0001F)
            ' The window fades to zero at Range. At half range it is 1 - 0.5^4 = 0.9375. It is
            ' squared and divided by the squared distance, which is floored at 0.25, so distance 2
            ' with Range 4 gives 0.8789 / 4 ≈ 0.22.
            Dim windowing = Math.Clamp(1.0F - MathF.Pow(distance / light.Range, 4.0F), 0.0F, 1.0F)
            attenuation = windowing * windowing / Math.Max(distance * distance, 0.25F)
            If light.Kind = LightKind.Spot Then
                ' Cone is 0 at OuterCos and 1 at InnerCos, and the floor guards equal cosines.
                ' Smoothstep then shapes it, so a cone of 0.5 gives 0.25 × 2 = 0.5.
                Dim cone = Math.Clamp((Vector3.Dot(-direction, light.Direction) - light.OuterCos) /
                    Math.Max(light.InnerCos - light.OuterCos, 0.0001F), 0.0F, 1.0F)
                attenuation *= cone * cone * (3.0F - 2.0F * cone)
            End If

            Return light.Color * light.Intensity * attenuation
        End Function
    End Class
End Namespace
