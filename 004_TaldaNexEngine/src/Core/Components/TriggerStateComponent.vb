Namespace Core.Components
''' <summary>Runtime latch and occupancy state for triggers.</summary>
Public Class TriggerStateComponent
  ''' <summary>Latch-mode trigger stays opened after first use.</summary>
  Public Property Latched As Boolean
  ''' <summary>How many qualifying actors currently stand inside.</summary>
  <Text.Json.Serialization.JsonIgnore> Public Property OccupantCount As Integer
End Class
End Namespace
