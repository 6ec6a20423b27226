Namespace Core.Scene

    Public Class Scene
        ''' <summary>
        ''' Each new scene gets a fresh random Guid.
        ''' </summary>
        Public Property Id As Guid = Guid.NewGuid()
        Public Property Name As String = "Untitled"
        Public Property Version As Integer = 1
        ''' <summary>
        ''' Starts as an empty list rather than Nothing, so entities can be added at once.
        ''' </summary>
        Public Property Entities As New List(Of SceneEntity)

        ''' <summary>
        ''' Keeps the defaults: "Untitled", version 1, no entities.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Only Name changes; Id, Version and Entities keep their defaults.
        ''' </summary>
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class
End Namespace
