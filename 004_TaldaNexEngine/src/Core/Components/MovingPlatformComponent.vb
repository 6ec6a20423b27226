' Defines a platform that travels back and forth along one axis, together with the saved progress
' of that travel. MovingPlatformComponent holds the settings and builds the full travel vector.
' MovingPlatformStateComponent records where the platform is, which way it is heading and any
' endpoint wait, and its Validate needs the settings to bound that wait.
Imports System.IO
Imports System.Numerics
Namespace Core.Components
Public Class MovingPlatformComponent
    Public Property Axis As PlatformAxis = PlatformAxis.Vertical
    Public Property Distance As Single = 3.0F
    Public Property Speed As Single = 1.0F
    Public Property WaitAtEnds As Single = 2.0F
    ''' <summary>
    ''' Puts Distance on a single component: GridX on X, Vertical on Y, GridY on Z. GridY with
    ''' Distance 3 gives (0, 0, 3), and a negative Distance reverses the direction.
    ''' </summary>
    Public Function Offset() As Vector3
        Return New Vector3(If(Axis = PlatformAxis.GridX, Distance, 0.0F),
                           If(Axis = PlatformAxis.Vertical, Distance, 0.0F),
                           If(Axis = PlatformAxis.GridY, Distance, 0.0F))
    End Function
    Public Sub Validate()
        If Not [Enum].IsDefined(Axis) OrElse Not Single.IsFinite(Distance) OrElse Math.Abs(Distance) < 0.25F OrElse
           Math.Abs(Distance) > 32.0F OrElse Not Single.IsFinite(Speed) OrElse Speed < 0.1F OrElse Speed > 3.0F OrElse
           Not Single.IsFinite(WaitAtEnds) OrElse WaitAtEnds < 0.0F OrElse WaitAtEnds > 10.0F Then _
            Throw New InvalidDataException("Platforms need a travel distance of +/-0.25 to 32 units, speed from 0.1 to 3 units/second and endpoint waits from 0 to 10 seconds.")
    End Sub
End Class

Public Class MovingPlatformStateComponent
    Public Property Progress As Single
    Public Property Returning As Boolean
    Public Property WaitRemaining As Single
    ''' <summary>
    ''' A wait is allowed only at Progress 0 or 1, and the direction must match the end: Returning
    ''' is False at 0 and True at 1. The 0.0001 slack lets a stored wait sit a rounding step above
    ''' WaitAtEnds.
    ''' </summary>
    Public Sub Validate(settings As MovingPlatformComponent)
        If Not Single.IsFinite(Progress) OrElse Progress < 0.0F OrElse Progress > 1.0F OrElse
           Not Single.IsFinite(WaitRemaining) OrElse WaitRemaining < 0.0F OrElse WaitRemaining > settings.WaitAtEnds + 0.0001F OrElse
           (WaitRemaining > 0.0F AndAlso Progress <> 0.0F AndAlso Progress <> 1.0F) OrElse
           (Progress = 0.0F AndAlso Returning) OrElse
           (Progress = 1.0F AndAlso Not Returning) Then _
            Throw New InvalidDataException("Moving platform state is invalid.")
    End Sub
End Class
End Namespace
