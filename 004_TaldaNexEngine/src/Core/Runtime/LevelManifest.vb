' Data record naming a level's scene and map, plus a version number and optional light and
' reflection probe entries.
Namespace Core.Runtime
    Public Class LevelManifest
        '***Variables***
        Public Property Version As Integer = 1
        Public Property Scene As String
        Public Property Map As String
        Public Property LightProbes As String = ""
        Public Property ReflectionProbes As String = ""
    End Class
End Namespace
