' Declares a render backend that receives billboard sprite instances, each with X, Y and Size, and
' the path of the active mesh.
Namespace Rendering
    ''' <summary>Technology-neutral draw surface.</summary>
    Public Interface IRenderBackend
        Sub SetSpriteBillboards(instances As List(Of RenderSpriteInstance))
        Sub SetActiveMesh(path As String)
    End Interface

    Public Structure RenderSpriteInstance
        Public X As Single
        Public Y As Single
        Public Size As Single
    End Structure
End Namespace
