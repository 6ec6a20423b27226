' Forwards engine rendering requests to a D3D12 device host: each sprite billboard becomes a gizmo
' instance carrying only its X, Y and size, and a mesh path becomes a model-file load. Without a
' host, both calls return early.
Imports TaldaNex.Engine.Rendering
Imports TaldaNex.Engine.Rendering.DX12

Namespace Rendering
Public Class RenderBackendAdapter
    Implements IRenderBackend

    Private ReadOnly _host As D3D12DeviceHost
    Public Sub New(host As D3D12DeviceHost)
        _host = host
    End Sub

    Public Sub SetSpriteBillboards(instances As List(Of RenderSpriteInstance)) Implements IRenderBackend.SetSpriteBillboards
        If _host Is Nothing Then Return
        ' Map into 2D gizmos uniformly for now
        Dim list As New List(Of DX12.GizmoPass.GizmoInstance)
        If instances IsNot Nothing Then
            For Each si In instances
                list.Add(New DX12.GizmoPass.GizmoInstance() With {.X = si.X, .Y = si.Y, .Size = si.Size})
            Next
        End If
        ' This is reached even when instances is Nothing, which hands the host an empty list.
        _host.SetGizmoInstances(list)
    End Sub

    Public Sub SetActiveMesh(path As String) Implements IRenderBackend.SetActiveMesh
        If String.IsNullOrWhiteSpace(path) Then Return
        If _host Is Nothing Then Return
        _host.LoadModelFromFile(path)
    End Sub

End Class
End Namespace
