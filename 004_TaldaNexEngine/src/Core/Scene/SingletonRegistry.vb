' Stores one object per Type, keyed by the generic argument. An instance registered as a base type
' is found only by asking for that exact type.
Namespace Core.Scene
    Public Class SingletonRegistry
        Private ReadOnly _services As New Dictionary(Of Type, Object)()

        Public Sub Register(Of T As Class)(instance As T)
            ' Registering the same T again replaces the earlier instance.
            _services(GetType(T)) = instance
        End Sub

        Public Function Resolve(Of T As Class)() As T
            Dim obj As Object = Nothing
            If _services.TryGetValue(GetType(T), obj) Then Return TryCast(obj, T)
            Return Nothing
        End Function

        Public Function TryResolve(Of T As Class)(ByRef instance As T) As Boolean
            Dim obj As Object = Nothing
            If _services.TryGetValue(GetType(T), obj) Then
                instance = TryCast(obj, T)
                ' If Nothing was registered, the key exists but this returns False.
                Return instance IsNot Nothing
            End If
            Return False
        End Function

        Public Sub Remove(Of T As Class)()
            _services.Remove(GetType(T))
        End Sub

        Public Sub Clear()
            _services.Clear()
        End Sub
    End Class
End Namespace
