' Holds a scene's lighting, fog, shadow, probe, reflection, grading and ray-traced settings as
' mutable properties with working defaults. Validate checks them in a fixed order and throws
' InvalidDataException at the first value outside its allowed range or set. Most float ranges go
' through the LightingRange.Check helper, while integer and enum settings are checked inline. Copy
' gives a detached value snapshot of the settings.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO

Namespace Core.Components
''' <summary>
''' The scene-level lighting environment: ambient colour, fog, and the optional
''' screen-space ray-traced effects.
''' </summary>
Public Class LightingSettingsComponent
    ''' <summary>Turns the entire lighting environment on or off.</summary>
    Public Property Enabled As Boolean = True

    ''' <summary>
    ''' Ambient channels may go up to 4 in Validate, so colours brighter than 1.0 are allowed.
    ''' </summary>
    Public Property AmbientRed As Single = 0.08F
    Public Property AmbientGreen As Single = 0.09F
    Public Property AmbientBlue As Single = 0.12F
    ''' <summary>
    ''' An empty path means no environment map; any other value must pass the project-path and .hdr
    ''' checks in Validate.
    ''' </summary>
    Public Property EnvironmentPath As String = ""
    Public Property EnvironmentIntensity As Single = 1.0F
    ''' <summary>
    ''' Defaults to 0; Validate accepts -3600 to 3600.
    ''' </summary>
    Public Property EnvironmentYaw As Single
    Public Property SkyVisible As Boolean = True
    Public Property SkyIntensity As Single = 1.0F
    Public Property FogEnabled As Boolean
    Public Property FogRed As Single = 0.55F
    Public Property FogGreen As Single = 0.65F
    Public Property FogBlue As Single = 0.75F
    Public Property FogDensity As Single = 0.035F
    Public Property FogStartDistance As Single
    Public Property FogMaxOpacity As Single = 1.0F
    Public Property FogBaseHeight As Single
    Public Property FogHeightFalloff As Single
    Public Property FogAffectsSky As Boolean = True

    ' Shadows.
    Public Property ShadowsEnabled As Boolean = True
    ''' <summary>
    ''' Only 256, 512 or 1024 are accepted, so a value like 768 fails even though it lies inside
    ''' that span.
    ''' </summary>
    Public Property ShadowResolution As Integer = 512
    Public Property ShadowDistance As Single = 64.0F
    Public Property ShadowBias As Single = 0.001F
    Public Property ShadowNormalBias As Single = 0.02F
    Public Property ShadowFilter As ShadowFilter = ShadowFilter.Pcf

    ' Indirect light and reflection probes.
    Public Property IndirectLighting As Boolean
    Public Property ProbeSpacing As Single = 2.0F
    Public Property IndirectStrength As Single = 1.0F
    Public Property ReflectionProbes As Boolean
    Public Property ReflectionProbeSpacing As Single = 6.0F
    Public Property ReflectionIntensity As Single = 1.0F

    ' Screen-space reflections.
    Public Property ScreenSpaceReflections As Boolean = True
    Public Property ScreenSpaceReflectionSteps As Integer = 96
    Public Property ScreenSpaceReflectionDistance As Single = 48.0F
    Public Property ScreenSpaceReflectionThickness As Single = 0.6F

    ' Colour grading post-stage (bloom, vignette, grade, tone mapping).
    Public Property Exposure As Single
    Public Property Bloom As Single = 0.15F
    Public Property BloomThreshold As Single = 1.0F
    Public Property Vignette As Single = 0.15F
    Public Property Saturation As Single = 1.0F
    Public Property Contrast As Single = 1.0F
    Public Property GradeRed As Single = 1.0F
    Public Property GradeGreen As Single = 1.0F
    Public Property GradeBlue As Single = 1.0F
    Public Property ToneMapper As ToneMapper = ToneMapper.Aces

    ' Hybrid ray-traced screen-space effects (run at a fraction of the render resolution).
    Public Property RayTracingEnabled As Boolean
    Public Property RayReflections As Boolean = True
    Public Property RayGlobalIllumination As Boolean = True
    Public Property RayAmbientOcclusion As Boolean = True
    Public Property RayDenoise As Boolean = True
    ''' <summary>
    ''' Restricted to 1, 2 or 4 in Validate; other divisors throw.
    ''' </summary>
    Public Property RayResolutionDivisor As Integer = 2
    Public Property RayDistance As Single = 64.0F
    Public Property RayReflectionStrength As Single = 1.0F
    Public Property RayGiStrength As Single = 1.0F
    Public Property RayAoStrength As Single = 0.4F
    Public Property RayAoRadius As Single = 1.5F

    ''' <summary>Throws when the lighting environment is outside its documented range.</summary>
    Public Sub Validate()
        ' Checks run top to bottom, so the error reported is for the first failing group, not
        ' every invalid setting.
        LightingRange.Check({AmbientRed, AmbientGreen, AmbientBlue}, 0.0F, 4.0F, "Ambient lighting")

        ' The environment map is an optional project Radiance (.hdr) texture.
        EnvironmentPath = If(EnvironmentPath, "")
        If EnvironmentPath <> "" AndAlso
           (Not EnvironmentPath.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) OrElse
            Not EnvironmentPath.EndsWith(".hdr", StringComparison.OrdinalIgnoreCase) OrElse
            EnvironmentPath.Contains("\"c) OrElse
            EnvironmentPath.Substring(6).Split("/"c).Any(
                Function(part) part = ".." OrElse part = "" OrElse part.Contains(":"c))) Then
            Throw New InvalidDataException("Choose a project Radiance .hdr environment.")
        End If
        LightingRange.Check({EnvironmentIntensity, SkyIntensity}, 0.0F, 16.0F, "Environment and sky intensity")
        LightingRange.Check({EnvironmentYaw}, -3600.0F, 3600.0F, "Environment rotation")
        LightingRange.Check({FogRed, FogGreen, FogBlue, FogMaxOpacity}, 0.0F, 1.0F,
                            "Fog color and maximum opacity")
        LightingRange.Check({FogDensity}, 0.0F, 2.0F, "Fog density")
        LightingRange.Check({FogStartDistance}, 0.0F, 1000.0F, "Fog start distance")
        LightingRange.Check({FogBaseHeight}, -1024.0F, 1024.0F, "Fog base height")
        LightingRange.Check({FogHeightFalloff}, 0.0F, 4.0F, "Fog height falloff")
        ' An exact-match test on the three sizes rather than a range check.
        If ShadowResolution <> 256 AndAlso ShadowResolution <> 512 AndAlso ShadowResolution <> 1024 Then
            Throw New InvalidDataException("Shadow resolution must be 256, 512 or 1024.")
        End If
        LightingRange.Check({ShadowDistance}, 4.0F, 256.0F, "Shadow distance")
        LightingRange.Check({ShadowBias}, 0.0F, 0.05F, "Shadow bias")
        LightingRange.Check({ShadowNormalBias}, 0.0F, 0.2F, "Shadow normal bias")
        ' IsDefined catches integers cast to the enum that are not named members, which a range
        ' check would miss.
        If Not System.Enum.IsDefined(Of ShadowFilter)(Me.ShadowFilter) OrElse
           Not System.Enum.IsDefined(Of ToneMapper)(Me.ToneMapper) Then
            Throw New InvalidDataException("Choose a supported shadow filter and tone mapper.")
        End If
        LightingRange.Check({ProbeSpacing}, 1.0F, 16.0F, "Probe spacing")
        LightingRange.Check({IndirectStrength}, 0.0F, 4.0F, "Indirect light strength")
        LightingRange.Check({ReflectionProbeSpacing}, 2.0F, 32.0F, "Reflection probe spacing")
        LightingRange.Check({ReflectionIntensity}, 0.0F, 4.0F, "Reflection intensity")
        ' Integer bounds are inclusive: 8 and 256 both pass.
        If ScreenSpaceReflectionSteps < 8 OrElse ScreenSpaceReflectionSteps > 256 Then
            Throw New InvalidDataException("Screen-space reflection steps must be 8 to 256.")
        End If
        LightingRange.Check({ScreenSpaceReflectionDistance}, 1.0F, 256.0F,
                            "Screen-space reflection distance")
        LightingRange.Check({ScreenSpaceReflectionThickness}, 0.05F, 8.0F,
                            "Screen-space reflection thickness")
        LightingRange.Check({Exposure}, -8.0F, 8.0F, "Exposure (EV)")
        LightingRange.Check({Bloom, BloomThreshold}, 0.0F, 10.0F, "Bloom settings")
        LightingRange.Check({Vignette}, 0.0F, 1.0F, "Vignette")
        LightingRange.Check({Saturation, Contrast, GradeRed, GradeGreen, GradeBlue}, 0.0F, 2.0F,
                            "Color grading")
        ' The only divisors accepted are full, half and quarter resolution.
        If RayResolutionDivisor <> 1 AndAlso RayResolutionDivisor <> 2 AndAlso
           RayResolutionDivisor <> 4 Then
            Throw New InvalidDataException(
                "Ray resolution divisor must be 1 (full), 2 (half) or 4 (quarter).")
        End If
        LightingRange.Check({RayDistance}, 1.0F, 256.0F, "Ray distance")
        LightingRange.Check({RayReflectionStrength, RayGiStrength}, 0.0F, 4.0F,
                            "Ray reflection/GI strength")
        LightingRange.Check({RayAoStrength}, 0.0F, 1.0F, "Ray AO strength")
        LightingRange.Check({RayAoRadius}, 0.1F, 16.0F, "Ray AO radius")
    End Sub

    ''' <summary>Returns a memberwise copy so serialisation and editing work
    ''' on values instead of the live object.</summary>
    Public Function Copy() As LightingSettingsComponent
        ' Every property is a Boolean, number, enum or string, so the shallow clone shares no
        ' mutable state. Edits to the copy never reach the original.
        Return DirectCast(MemberwiseClone(), LightingSettingsComponent)
    End Function
End Class

''' <summary>
''' Shared range helper used only by Validate for its float settings.
''' </summary>
Friend Module LightingRange
    Public Sub Check(values As Single(), minimum As Single, maximum As Single, label As String)
        ' Single.IsFinite is needed because any comparison with NaN is false, so NaN would
        ' otherwise slip past both bounds. Bounds are inclusive: with 0 to 1, 1.0 passes and 1.01
        ' throws. An empty array passes, since Any finds nothing. The message names the label and
        ' both limits.
        If values.Any(Function(value) Not Single.IsFinite(value) OrElse
                                     value < minimum OrElse value > maximum) Then
            Throw New InvalidDataException(
                $"{label} must be finite and between {minimum} and {maximum}.")
        End If
    End Sub
End Module
End Namespace
