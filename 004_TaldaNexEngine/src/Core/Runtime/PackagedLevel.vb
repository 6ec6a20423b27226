' Holds one loaded level: its scene, grid map, optional script table and optional entity visual
' resources, all fixed at construction. Light and reflection probes stay settable afterwards, so
' they can be assigned once generated or loaded.
Imports TaldaNex.Engine.Rendering.Lighting

Namespace Core.Runtime
    Public Class PackagedLevel
        Public ReadOnly Property Scripts As IReadOnlyDictionary(Of String, String)
        Public ReadOnly Property VisualResources As EntityVisualResources

        ''' <summary>
        ''' Scripts and visuals default to Nothing, so consumers must allow for either being absent.
        ''' </summary>
        Public Sub New(sceneValue As Scene.Scene, mapValue As World.Grid.GridMap, Optional scriptsValue As IReadOnlyDictionary(Of String, String) = Nothing, Optional visuals As EntityVisualResources = Nothing)
            Scene = sceneValue
            Map = mapValue
            Scripts = scriptsValue
            VisualResources = visuals
        End Sub


        '***Variables***
        Public ReadOnly Property Scene As Scene.Scene
        Public ReadOnly Property Map As World.Grid.GridMap
        '***Light-probe grid, optional to assign if instead generated.***
        Public Property LightingProbes As ProbeGrid
        '***Reflection-probe set, optional to assign if instead generated.***
        Public Property ReflectionProbes As ReflectionProbeSet

    End Class
End Namespace
