' Plain data holders that pair a grid's raw vertex and index bytes with a texture source, a
' material and integer shader-resource view slots; neither class contains logic.
Imports TaldaNex.Engine.Core.Components

Namespace Rendering.Grid
    Public Class GridMesh
        Public Property VertexBytes As Byte()
        Public Property IndexBytes As Byte()
        ''' <summary>
        ''' IndexCount and Stride are set separately and are not derived from the byte arrays here.
        ''' </summary>
        Public Property IndexFormat As Vortice.DXGI.Format
        Public Property IndexCount As Integer
        Public Property Stride As Integer
    End Class

    Public Class TexturedGridBatch
        ''' <summary>
        ''' Nothing here requires either TexturePath or TextureBytes to be set.
        ''' </summary>
        Public Property TexturePath As String
        Public Property TextureBytes As Byte()

        Public Property Mesh As GridMesh
        Public Property Material As MaterialComponent
        Public Property NormalSrv As Integer
        Public Property MetallicRoughnessSrv As Integer
        Public Property OcclusionSrv As Integer

        Public Property SrvIndex As Integer
    End Class
End Namespace
