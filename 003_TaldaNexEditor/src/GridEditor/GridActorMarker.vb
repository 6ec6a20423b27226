' Plain data holder for one marker on the editor grid, with its position, size, optional
' destination, text labels and a WPF brush for its color.
Imports System.Windows.Media

Namespace GridEditor
Public Class GridActorMarker
    Property Id As UInteger

    Property X As Single
    Property Y As Single
    Property Elevation As Integer

    Property Radius As Single
    Property Width As Single
    Property Depth As Single

    ''' <summary>
    ''' Nullable, so a marker's destination can be left unset.
    ''' </summary>
    Property DestinationX As Single?
    Property DestinationY As Single?
    Property DestinationElevation As Single?

    Property IsDoorLink As Boolean
    Property RouteLabel As String
    Property Letter As String

    Property Color As Brush
End Class
End Namespace
