Namespace Core.ECS
    Public Interface ISystem
        Sub Update(dt As Single)
    End Interface

    ''' <summary>Execution phase for scheduling world systems.</summary>
    Public Enum SystemPhase
        ''' <summary>
        ''' Values ascend from 0 to 4 in the listed order.
        ''' </summary>
        PrePhysics
        Physics
        PostPhysics
        RenderPrep
        Render
    End Enum
End Namespace
