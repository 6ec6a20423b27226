Namespace Core.Components
''' <summary>Box volume that opens a door while qualifying actors are inside it.</summary>
Public Class TriggerVolumeComponent
  ''' <summary>Trigger box size in world units.</summary>
  Public Property Width As Single = 1.0F
  Public Property Depth As Single = 1.0F
  Public Property Height As Single = 0.3F
  ''' <summary>What the trigger responds to.</summary>
  Public Property Actors As TriggerActors = TriggerActors.PlayerOrCrates
  ''' <summary>The door entity this trigger opens.</summary>
  Public Property DoorId As UInteger
  ''' <summary>Hold-open keeps the door open while something is in the box; latch opens once and stays open.</summary>
  Public Property Mode As TriggerMode = TriggerMode.HoldOpen
  ''' <summary>Draw a small visible pressure plate for this trigger.</summary>
  Public Property ShowPlate As Boolean = True
  ''' <summary>
  ''' Rejects actor or mode values that match no declared enum member, and any dimension that is
  ''' NaN, infinite, below 0.25 or above 16. The default 0.3 height passes.
  ''' </summary>
  Public Sub Validate()
    If Not [Enum].IsDefined(Actors) OrElse Not [Enum].IsDefined(Mode) OrElse { Width, Depth, Height }.Any(Function(value) Not Single.IsFinite(value) OrElse value < 0.25F OrElse value > 16.0F) Then Throw New IO.InvalidDataException("Trigger dimensions must be between 0.25 and 16 units, with a valid actor filter and mode.")
  End Sub
End Class
End Namespace
