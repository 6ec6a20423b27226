Namespace Core.World.Grid
    ''' <summary>Per-cell occupancy and traversal state.</summary>
    <Flags>
    Public Enum CellFlags As UInteger
        ''' <summary>
        ''' Stored as UInteger with one bit per flag, so flags combine: Blocked Or StairDown is 9.
        ''' None is zero, the value a new Cell starts with.
        ''' </summary>
        None = 0
        ''' <summary>Movement and rays are blocked by a wall segment.</summary>
        Blocked = 1
        ''' <summary>Teleporter marker — the cell is an authored travel destination.</summary>
        Portal = 2
        ''' <summary>Level connection: the cell exits upward.</summary>
        StairUp = 4
        ''' <summary>Level connection: the cell exits downward.</summary>
        StairDown = 8
    End Enum

    ''' <summary>Built-in primitive shapes that can be placed into cells.</summary>
    Public Enum CellPrimitiveType
        ''' <summary>The raw cell space without any primitive geometry.</summary>
        None = 0
        ''' <summary>A full structure occupying the entire cell space.</summary>
        Cube = 1
        ''' <summary>A sloping ramp.</summary>
        Wedge = 2
        ''' <summary>A pillar or structural support.</summary>
        Column = 3
        ''' <summary>A solid step primitive.</summary>
        Stair = 4
        ''' <summary>A wall segment resting diagonally inside the cell space.</summary>
        AngledWall = 5
    End Enum

    ''' <summary>Authored state for one orthogonal grid square.</summary>
    Public Structure Cell
        ''' <summary>Occupancy and traversal rules.</summary>
        Public Flags As CellFlags
        ''' <summary>Authoring-defined room/material bucket.</summary>
        Public Material As Integer
        ''' <summary>Primitive shape placed in the cell.</summary>
        Public Primitive As CellPrimitiveType
        ''' <summary>Yaw rotation for slopes, diagonals, walls, and angled elements.</summary>
        Public Rotation As Integer
        ''' <summary>Texture override applied to the cell.</summary>
        Public TexturePath As String
        ''' <summary>Surface material of the cell.</summary>
        Public SurfaceMaterialPath As String
    End Structure
End Namespace
