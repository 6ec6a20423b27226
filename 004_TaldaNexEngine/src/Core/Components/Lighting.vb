Namespace Core.Components
    ''' <summary>Kind of light source.</summary>
    Public Enum LightKind
        ''' <summary>
        ''' Directional is zero, the default for an unset light kind.
        ''' </summary>
        Directional
        Point
        Spot
    End Enum

    ''' <summary>Quality tiers for shadow filtering exposed to designers.</summary>
    Public Enum ShadowFilter
        ''' <summary>
        ''' Hard is zero, so unset filtering means hard shadows.
        ''' </summary>
        Hard
        Pcf
        Pcss
    End Enum

    ''' <summary>Selectable tone-mapping operator.</summary>
    Public Enum ToneMapper
        Reinhard
        Aces
    End Enum

    ''' <summary>Reverb tuning presets.</summary>
    Public Enum ReverbPreset
        Room
        Hall
        Cave
        Corridor
        Chamber
    End Enum

    ''' <summary>Surface shading model.</summary>
    Public Enum MaterialShading
        Unlit
        Lambert
        Pbr
    End Enum
End Namespace
