Namespace Core.Runtime
    ''' <summary>A point on the navigation grid.</summary>
    Public Structure GridNavigationPoint
        Public X As Single
        Public Y As Single
        Public Feet As Single
        Public Elevation As Integer
        Public ViaPortal As Boolean
    End Structure

    ''' <summary>Looks for ground support at a position.</summary>
    Public Delegate Function GroundProbe(x As Single, y As Single, feet As Single, rise As Single, drop As Single) As GroundSupport?

    ''' <summary>Ground found beneath an actor.</summary>
    Public Structure GroundSupport
        ''' <summary>
        ''' A probe returns Nothing instead of this structure when it finds no support.
        ''' </summary>
        Public Feet As Single
        Public EntityId As UInteger
    End Structure
End Namespace
