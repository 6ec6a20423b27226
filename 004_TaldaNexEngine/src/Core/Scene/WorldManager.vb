' Keeps named worlds and the name of the active one. The first world created becomes active, and
' SetActive switches between existing names. Unloading the active world leaves none active, so
' ActiveWorld returns Nothing until SetActive or the next CreateWorld. Names compare ordinally and
' case-sensitively with the default comparer.
Namespace Core.Scene
    Public Class WorldManager
        Private ReadOnly _worlds As New Dictionary(Of String, WorldState)()
        Private _active As String

        Public ReadOnly Property ActiveWorld As WorldState
            Get
                ' This also covers a stale active name whose world is gone.
                If String.IsNullOrEmpty(_active) OrElse Not _worlds.ContainsKey(_active) Then Return Nothing
                Return _worlds(_active)
            End Get
        End Property

        Public Function CreateWorld(name As String) As WorldState
            If String.IsNullOrWhiteSpace(name) Then
                Throw New ArgumentException("World name is required.", NameOf(name))
            End If
            ' Duplicate names are rejected rather than replacing a live world.
            If _worlds.ContainsKey(name) Then
                Throw New InvalidOperationException($"World '{name}' already exists.")
            End If
            Dim ws As New WorldState(name)
            _worlds.Add(name, ws)
            ' After the active world is unloaded, the next world created becomes active
            ' automatically.
            If String.IsNullOrEmpty(_active) Then _active = name
            Return ws
        End Function

        Public Function TryGetWorld(name As String, ByRef ws As WorldState) As Boolean
            Return _worlds.TryGetValue(name, ws)
        End Function

        Public Function SetActive(name As String) As Boolean
            If Not _worlds.ContainsKey(name) Then Return False
            _active = name
            Return True
        End Function

        Public Function Unload(name As String) As Boolean
            If Not _worlds.ContainsKey(name) Then Return False
            ' This is taken before removal, because the name comparison must see the active name
            ' as it was.
            Dim wasActive = (name = _active)
            Dim removed = _worlds.Remove(name)
            If removed AndAlso wasActive Then _active = Nothing
            Return removed
        End Function
    End Class
End Namespace
