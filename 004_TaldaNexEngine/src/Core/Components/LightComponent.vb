' Holds one light's color, strength, reach, placement and spot cone, with defaults for a warm
' point light. Validate checks these values against fixed bounds, and Copy makes an independent
' duplicate.
Imports System.IO

Namespace Core.Components
    Public Class LightComponent
        Public Property Enabled As Boolean = True
        Public Property Kind As LightKind = LightKind.Point
        Public Property Red As Single = 1.0F
        Public Property Green As Single = 0.85F
        Public Property Blue As Single = 0.65F
        Public Property Intensity As Single = 5.0F
        Public Property Range As Single = 8.0F
        Public Property Height As Single = 1.5F
        Public Property Yaw As Single
        Public Property Pitch As Single = -60.0F
        Public Property InnerAngle As Single = 20.0F
        Public Property OuterAngle As Single = 35.0F
        Public Property CastShadows As Boolean
        Public Property SourceRadius As Single = 0.1F

        ''' <summary>
        ''' Checks run in order, so the first failing group is the one reported. Spot angles are
        ''' checked even for point and directional lights, so their values must stay within 1 to 85
        ''' degrees.
        ''' </summary>
        Public Sub Validate()
            If Not [Enum].IsDefined(Kind) Then Throw New InvalidDataException("Choose a directional, point or spot light.")
            LightingRange.Check({Red, Green, Blue}, 0.0F, 1.0F, "Light colors")
            LightingRange.Check({Intensity}, 0.0F, 1000.0F, "Light intensity")
            LightingRange.Check({Range}, 0.1F, 256.0F, "Light range")
            LightingRange.Check({Height}, -128.0F, 128.0F, "Light height")
            LightingRange.Check({Yaw}, -3600.0F, 3600.0F, "Light yaw")
            LightingRange.Check({Pitch}, -90.0F, 90.0F, "Light pitch")
            LightingRange.Check({InnerAngle, OuterAngle}, 1.0F, 85.0F, "Spot angles")
            ' Equal angles pass. Inner 35 with outer 20 fails here, after both passed the range
            ' check.
            If InnerAngle > OuterAngle Then Throw New InvalidDataException("Spot inner angle must not exceed its outer angle.")
            LightingRange.Check({SourceRadius}, 0.0F, 2.0F, "Light source radius")

        End Sub

        ''' <summary>
        ''' MemberwiseClone copies each property value, and each is a number, Boolean or enum, so
        ''' the copy shares no state.
        ''' </summary>
        Public Function Copy() As LightComponent
            Return CType(MemberwiseClone(), LightComponent)
        End Function
    End Class
End Namespace
