' Plain container holding two settable Single timing values.
Namespace Core.Time

    Public Class Time

        Public Property DeltaTime As Single
        Public Property TotalTime As Single
    End Class
End Namespace
