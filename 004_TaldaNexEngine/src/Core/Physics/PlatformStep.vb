Namespace Core.Physics
    ''' <summary>Kinematic state for one moving platform.</summary>
    Friend Structure PlatformStep
        ''' <summary>
        ''' A default instance has zero progress, is not returning and has no wait left.
        ''' </summary>
        Public Progress As Single
        Public Returning As Boolean
        Public WaitRemaining As Single
    End Structure
End Namespace
