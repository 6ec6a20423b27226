' Holds a prefab's name and source, with a new Guid for each instance.
Namespace Core.Scene

    Public Class Prefab
        Public Property Id As Guid = Guid.NewGuid()
        Public Property Name As String
        Public Property Source As String
    End Class
End Namespace
