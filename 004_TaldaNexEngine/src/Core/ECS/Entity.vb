' Immutable value handle for an entity, identified by its numeric ID.
Namespace Core.ECS
Public Structure Entity
  Public ReadOnly Id As UInteger
  Public Sub New(id As UInteger)
    Me.Id = id
  End Sub
  Public Overrides Function ToString() As String
    Return $"Entity({Id})"
  End Function
End Structure
End Namespace
