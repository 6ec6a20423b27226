' Holds, as plain settable properties, the D3D12 buffers, their views, the index count and the
' slot indices needed to draw one batch of grid geometry.
Imports Vortice.Direct3D12

Namespace Rendering.Geometry
Public Class GridBatch
    Public Property Vb As ID3D12Resource

    Public Property MaterialBuffer As ID3D12Resource

    Public Property MapSlots As Integer()
    Public Property Ib As ID3D12Resource
    Public Property VbView As VertexBufferView
    Public Property IbView As IndexBufferView
    Public Property IndexCount As Integer
    Public Property SrvIndex As Integer
End Class
End Namespace
