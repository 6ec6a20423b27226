Namespace Core.Components
Public Class ExitComponent
    ''' <summary>Level ID of the project level to load next. Empty means this exit completes the campaign.</summary>
    Public Property DestinationLevelId As String
    ''' <summary>Key required to take this exit; empty means no key needed.</summary>
    Public Property RequiredKey As String = "gold"
    Public Property Radius As Single = 0.45F
    ''' <summary>When true, refuses exit until every enemy has been defeated.</summary>
    Public Property RequireEnemiesDefeated As Boolean = True
    Public Property Activated As Boolean

    Public Sub Validate()
        ' Same (0, 2] radius range as checkpoints.
        If Not Single.IsFinite(Radius) OrElse Radius <= 0 OrElse Radius > 2 Then
            Throw New IO.InvalidDataException("Exit radius is invalid.")
        End If
        Dim parsedId As Guid
        ' Nothing or blank marks the final exit. Otherwise only the 32-hex-digit "N" Guid form is
        ' accepted, so hyphenated or braced IDs fail.
        If Not String.IsNullOrWhiteSpace(DestinationLevelId) AndAlso
           Not Guid.TryParseExact(DestinationLevelId, "N", parsedId) Then
            Throw New IO.InvalidDataException("Exit destination must be a project level ID, or empty for the final exit.")
        End If
    End Sub
End Class
End Namespace
