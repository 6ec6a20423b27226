Namespace Core.World.Grid.Editing
    ''' <summary>The current paint mode in world palette.</summary>
    Public Enum WorldBrush
        ''' <summary>
        ''' Floor is zero, so an unset brush paints floor.
        ''' </summary>
        Floor
        Wall
        ''' <summary>Connected Room Region.</summary>
        Room
        StairFlight
        EraseWalls
        ''' <summary>Paints a surface material.</summary>
        Surface
        Ladder
        EraseLadder
        AngledWall
        RotateShape
    End Enum
End Namespace
