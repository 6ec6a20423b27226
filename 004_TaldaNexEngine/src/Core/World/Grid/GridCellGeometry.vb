' Computes geometry for grid cells in local coordinates, where a cell spans 0 to 1 horizontally.
' TryGetSolidBounds is the main routine. It clips a horizontal rectangle to the cell and rotates
' the rectangle's corners by the cell's rotation about the centre. It then derives the solid's
' bottom and top from the primitive, using IsStairOpening, VerticalOffset and VerticalScale.
Namespace Core.World.Grid
Public Module GridCellGeometry
    Public Function IsStairOpening(cell As Cell) As Boolean
        Return (cell.Flags And CellFlags.Blocked) = 0 AndAlso cell.Primitive = CellPrimitiveType.None AndAlso (cell.Flags And CellFlags.StairDown) <> 0
    End Function

    Public Function VerticalOffset(cell As Cell) As Single
        Return 0
    End Function

    Public Function VerticalScale(cell As Cell) As Single
        Return 1
    End Function

    Public Function AngledWallNormal(rotation As Integer) As System.Numerics.Vector3
        Dim angle = rotation * Math.PI / 180.0
        ' Cosine and sine are rounded to whole numbers. Rotation 0 gives normalized (1, 0, 1), and
        ' 90 gives normalized (1, 0, -1).
        Dim cos = CSng(Math.Round(Math.Cos(angle))), sin = CSng(Math.Round(Math.Sin(angle)))
        Return Numerics.Vector3.Normalize(New Numerics.Vector3(cos + sin, 0, cos - sin))
    End Function

    ''' <summary>
    ''' Returns False when the rectangle misses the cell or the cell holds no solid, meaning a stair
    ''' opening or an empty unblocked cell. A blocked empty cell still counts as a full block.
    ''' </summary>
    Public Function TryGetSolidBounds(cell As Cell, elevation As Integer, minX As Single, maxX As Single, minY As Single, maxY As Single, ByRef bottom As Single, ByRef top As Single) As Boolean
        If IsStairOpening(cell) OrElse (cell.Primitive = CellPrimitiveType.None AndAlso (cell.Flags And CellFlags.Blocked) = 0) OrElse
                maxX <= 0 OrElse minX >= 1 OrElse maxY <= 0 OrElse minY >= 1 Then Return False
        minX = Math.Max(0, minX) : maxX = Math.Min(1, maxX) : minY = Math.Max(0, minY) : maxY = Math.Min(1, maxY)

        Dim angle = cell.Rotation * Math.PI / 180.0
        Dim cosine = CSng(Math.Cos(angle)), sine = CSng(Math.Sin(angle))
        Dim rotatedMinX = Single.PositiveInfinity, rotatedMaxX = Single.NegativeInfinity, rotatedMinY = Single.PositiveInfinity
        For Each localX In {minX, maxX}
            For Each localY In {minY, maxY}
                ' Rotates about (0.5, 0.5). At rotation 0 the sine is 0 and the cosine 1, so
                ' rotated x equals local y.
                Dim rotatedX = (localX - 0.5F) * sine + (localY - 0.5F) * cosine + 0.5F
                rotatedMinX = Math.Min(rotatedMinX, rotatedX)
                rotatedMaxX = Math.Max(rotatedMaxX, rotatedX)
                rotatedMinY = Math.Min(rotatedMinY, (localX - 0.5F) * cosine - (localY - 0.5F) * sine + 0.5F)
            Next
        Next
        rotatedMinX = Math.Clamp(rotatedMinX, 0, 1) : rotatedMaxX = Math.Clamp(rotatedMaxX, 0, 1)

        ' The default is a full block from elevation - 0.5 to elevation + 0.5.
        Dim height As Single = 0.5F
        Select Case cell.Primitive
            ' The slope falls from 0.5 at rotated x 0 to -0.5 at 1, and the height is taken at the
            ' highest point the rectangle touches.
            Case CellPrimitiveType.Wedge : height = 0.5F - rotatedMinX
            ' Stairs rise in quarter steps. A rotatedMaxX of 0.3 gives Ceiling(1.2) = 2 and a
            ' height of 0, so the top sits at elevation.
            Case CellPrimitiveType.Stair : Dim rise = Math.Clamp(CInt(Math.Ceiling(rotatedMaxX * 4)), 1, 4) : height = -0.5F + rise * 0.25F
            ' An angled wall is solid on only one side of the diagonal, so a rectangle lying
            ' wholly past it reports no bounds.
            Case CellPrimitiveType.AngledWall : If Math.Clamp(rotatedMinY, 0, 1) + rotatedMinX >= 1 Then Return False
            Case CellPrimitiveType.Column
                ' Finds the point of the rectangle nearest the centre. The column counts only when
                ' that point lies within radius 0.4.
                Dim columnX = Math.Clamp(0.5F, minX, maxX) - 0.5F, columnY = Math.Clamp(0.5F, minY, maxY) - 0.5F
                If columnX * columnX + columnY * columnY >= 0.4F * 0.4F Then Return False
        End Select

        Dim scale = VerticalScale(cell)
        ' With an offset of 0 and a scale of 1, the bottom is elevation - 0.5 and the top is
        ' elevation plus height.
        Dim centre = elevation + VerticalOffset(cell)
        bottom = centre - 0.5F * scale : top = centre + height * scale
        Return True
    End Function
End Module
End Namespace
