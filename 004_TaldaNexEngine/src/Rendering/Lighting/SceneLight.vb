Imports System.Numerics
Imports TaldaNex.Engine.Core.Components

Namespace Rendering.Lighting
    ''' <summary>One ECS point/spot/directional light entity after transform resolution.</summary>
    Public Structure SceneLight
        ''' <summary>Id of the owning entity.</summary>
        Public Id As UInteger
        Public Kind As LightKind
        ''' <summary>Absolute world position.</summary>
        Public Position As Vector3
        ''' <summary>Unit vector a spot or directional light radiates toward.</summary>
        Public Direction As Vector3
        ''' <summary>
        ''' Multiplied by Intensity in Radiance, so both scale output linearly.
        ''' </summary>
        Public Color As Vector3
        Public Intensity As Single
        ''' <summary>
        ''' Point and spot radiance is zero at and beyond this distance.
        ''' </summary>
        Public Range As Single
        ''' <summary>Cosine of the full-strength cone angle (spots only).</summary>
        Public InnerCos As Single
        ''' <summary>Cosine of the outer falloff bound (spots only).</summary>
        Public OuterCos As Single
        ''' <summary>
        ''' A shadowed light takes 3, 6 or 1 shadow views by kind.
        ''' </summary>
        Public CastShadows As Boolean
        ''' <summary>Light source radius used for soft shadows.</summary>
        Public SourceRadius As Single
    End Structure
End Namespace
