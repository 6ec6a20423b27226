' Plain data types for level templates, project templates and recovery snapshots; a snapshot pairs
' a project and manifest path with per-level scene and map JSON text, and both template types
' return Name from ToString.
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid
Imports System.Text.Json

Namespace Core.Projects

Public NotInheritable Class LevelTemplate
    Public Property Id As String
    Public Property Name As String
    Public Property Description As String
    ''' <summary>
    ''' Friend keeps the builder callback visible only inside this assembly, while the descriptive
    ''' properties stay public.
    ''' </summary>
    Friend Property Build As Action(Of LevelBuilder)
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

Public NotInheritable Class ProjectTemplate
    Public Property Id As String
    Public Property Name As String
    Public Property Description As String
    Public Property Levels As String()
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

Public Class RecoveryLevel
    Public Property Id As String
    Public Property SceneJson As String
    Public Property MapJson As String
End Class

Public Class ProjectRecoverySnapshot
    Public Property Version As Integer = 1
    Public Property ManifestPath As String
    Public Property CreatedUtc As Date
    Public Property Project As GameProject
    ''' <summary>
    ''' Starts as an empty list, so a new snapshot holds no Nothing here until reassigned.
    ''' </summary>
    Public Property Levels As New List(Of RecoveryLevel)
End Class
End Namespace
