' Stores the player's walk and run speeds and checks them.
Imports System.IO
Namespace Core.Components
Public Class PlayerMovementComponent
    Public Const DefaultWalkSpeed As Single = 2.5F
    Public Const DefaultRunSpeed As Single = 4.5F
    Public Property WalkSpeed As Single = DefaultWalkSpeed
    Public Property RunSpeed As Single = DefaultRunSpeed
    ''' <summary>
    ''' RunSpeed may not be below WalkSpeed, so a walk speed of 8 allows run speeds from 8 to 15.
    ''' The defaults of 2.5 and 4.5 pass.
    ''' </summary>
    Public Sub Validate()
        If Not Single.IsFinite(WalkSpeed) OrElse WalkSpeed < 0.5F OrElse WalkSpeed > 10.0F _
           OrElse Not Single.IsFinite(RunSpeed) OrElse RunSpeed < WalkSpeed OrElse RunSpeed > 15.0F Then _
            Throw New InvalidDataException("Player walk speed must be 0.5–10 and run speed must be between the walk speed and 15 units/second.")
    End Sub
End Class
End Namespace
