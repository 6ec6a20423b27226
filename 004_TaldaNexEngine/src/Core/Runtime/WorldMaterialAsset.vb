Option Strict On
Option Explicit On

Imports TaldaNex.Engine.Core.Components

Namespace Core.Runtime
''' <summary>A reusable PBR material asset inside one world file.</summary>
Public Class WorldMaterialAsset
    ''' <summary>
    ''' A new asset starts at version 1 with PBR shading preset in Settings.
    ''' </summary>
    Property Version As Integer = 1
    Property Name As String = "World material"
    ''' <summary>Complete PBR material definition.</summary>
    Property Settings As New MaterialComponent With {.Shading = MaterialShading.Pbr}
End Class
End Namespace
