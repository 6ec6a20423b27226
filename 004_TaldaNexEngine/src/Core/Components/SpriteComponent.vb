' Holds an entity's sprite texture path, size and visibility flag.
Namespace Core.Components

    Public Class SpriteComponent
        Public Property TexturePath As String
        Public Property Size As Single = 1.0F
        Public Property Visible As Boolean = True

    End Class

End Namespace
