Namespace Core.Scene
    Public Class SceneEntity
        Public Property Id As UInteger
        Public Property Name As String
        Public Property Prefab As Guid?
        ''' <summary>
        ''' Keys ignore case, matching the dictionary Validate creates when Components is null.
        ''' JSON is read into this dictionary, so loaded scenes keep the comparer.
        ''' </summary>
        <Text.Json.Serialization.JsonObjectCreationHandling(Text.Json.Serialization.JsonObjectCreationHandling.Populate)>
        Public Property Components As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Class

End Namespace
