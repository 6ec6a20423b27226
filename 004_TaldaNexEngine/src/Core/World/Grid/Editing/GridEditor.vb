' Edits the layers of one GridMap by painting a single cell, filling a layer with one cell value,
' or resetting a layer to default cells. Out-of-range layer indexes are ignored silently. A
' surface material path is validated before any cell is touched, so a bad path leaves the layer
' unchanged.
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid

Namespace Core.World.Grid.Editing
Public Class GridEditor
    Private ReadOnly _map As GridMap

    Public Sub New(map As GridMap)
        _map = map
    End Sub

    Public Sub PaintCell(layer As Integer, x As Integer, y As Integer,
                         material As Integer, prim As CellPrimitiveType,
                         flags As CellFlags, Optional texturePath As String = Nothing,
                         Optional surfaceMaterialPath As String = Nothing)
        If layer < 0 OrElse layer >= _map.Layers.Count Then Return
        If Not String.IsNullOrEmpty(surfaceMaterialPath) Then WorldMaterialAssets.ValidatePath(surfaceMaterialPath)
        Dim l = _map.Layers(layer)
        Dim c = l.GetCell(x, y)
        c.Material = material
        c.Primitive = prim
        c.Flags = flags
        ' Nothing keeps the current texture, but any other value, even "", replaces it and drops
        ' the surface material.
        If texturePath IsNot Nothing Then
            c.TexturePath = texturePath
            c.SurfaceMaterialPath = Nothing
        End If
        ' This runs after the texture step, so when both paths are passed the surface material
        ' wins and the texture is cleared.
        If surfaceMaterialPath IsNot Nothing Then
            c.SurfaceMaterialPath = surfaceMaterialPath
            c.TexturePath = Nothing
        End If
        ' A cell with primitive None keeps its texture but never a surface material.
        If prim = CellPrimitiveType.None Then c.SurfaceMaterialPath = Nothing
        l.SetCell(x, y, c)
    End Sub

    Public Sub FillLayer(layer As Integer, material As Integer, prim As CellPrimitiveType,
                         flags As CellFlags, Optional texturePath As String = Nothing,
                         Optional surfaceMaterialPath As String = Nothing)
        If layer < 0 OrElse layer >= _map.Layers.Count Then Return
        If Not String.IsNullOrEmpty(surfaceMaterialPath) Then WorldMaterialAssets.ValidatePath(surfaceMaterialPath)
        Dim l = _map.Layers(layer)
        For y = 0 To l.Height - 1
            For x = 0 To l.Width - 1
                l.SetCell(x, y, New Cell With {
                    .Material = material,
                    .Primitive = prim,
                    .Flags = flags,
                    .TexturePath = If(String.IsNullOrEmpty(surfaceMaterialPath), texturePath, Nothing),
                    .SurfaceMaterialPath = If(prim = CellPrimitiveType.None, Nothing, surfaceMaterialPath)
                })
            Next
        Next
    End Sub

    Public Sub ClearLayer(layer As Integer)
        If layer < 0 OrElse layer >= _map.Layers.Count Then Return
        Dim l = _map.Layers(layer)
        ' Writes the Cells array directly instead of calling SetCell, covering every element of
        ' the array.
        For i = 0 To l.Cells.Length - 1
            l.Cells(i) = New Cell()
        Next
    End Sub
End Class
End Namespace
