Imports TaldaNex.Engine.Core.Config
Imports TaldaNex.Engine.Core.UI

Namespace Core.Runtime

    ''' <summary>
    ''' A package's manifest: its name, levels, UI document and default client configuration.
    ''' </summary>
    Public Class GamePackageManifest
        Public Property Version As Integer = 1
        Public Property Name As String
        Public Property StartingLevel As String
        ''' <summary>
        ''' Levels and Ui start non-null, so a manifest built without them yields an empty list and
        ''' an empty document rather than Nothing.
        ''' </summary>
        Public Property Levels As New List(Of GamePackageLevel)
        Public Property Ui As New GameUiDocument()

        ''' <summary>Relative path to a ClientConfig json file under the package.
        ''' Empty = use <see cref="ClientDefaults"/>.</summary>
        Public Property ClientConfigFile As String = ""
        ''' <summary>Inline default ClientConfig.</summary>
        Public Property ClientDefaults As GameClientConfig
    End Class

    ''' <summary>One packaged level: its id, display name and package-relative manifest path.</summary>
    Public Class GamePackageLevel
        Public Property Id As String
        Public Property Name As String
        Public Property Manifest As String
    End Class
End Namespace
