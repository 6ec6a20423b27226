' Stores one map layer as a flat row-major cell array of width times height cells at a fixed
' elevation. Index turns coordinates into array slots, and GetCell and SetCell check InBounds
' before every access, so out-of-range reads return Nothing and out-of-range writes are ignored.
Namespace Core.World.Grid

    ''' <summary>One map layer: a width x height board of cells at a fixed elevation z.</summary>
    Public Class GridLayer
        Public Property Name As String
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property Z As Integer

        ' Cells stored row-major.
        Public Property Cells As Cell()

        Public Sub New(name As String, width As Integer, height As Integer, z As Integer)
            Me.Name = name
            Me.Width = width
            Me.Height = height
            Me.Z = z
            Me.Cells = New Cell(width * height - 1) {}
        End Sub

        ''' <summary>
        ''' No bounds check here: on a 10-wide layer, (3, 2) gives 23, but x = 12 would land in the
        ''' next row, so callers check InBounds first.
        ''' </summary>
        Public Function Index(x As Integer, y As Integer) As Integer
            Return y * Width + x
        End Function

        Public Function InBounds(x As Integer, y As Integer) As Boolean
            Return x >= 0 AndAlso y >= 0 AndAlso x < Width AndAlso y < Height
        End Function

        Public Function GetCell(x As Integer, y As Integer) As Cell
            If Not InBounds(x, y) Then Return Nothing
            Return Cells(Index(x, y))
        End Function

        Public Sub SetCell(x As Integer, y As Integer, c As Cell)
            If InBounds(x, y) Then Cells(Index(x, y)) = c
        End Sub
    End Class

End Namespace
