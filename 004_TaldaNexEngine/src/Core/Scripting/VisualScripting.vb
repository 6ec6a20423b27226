' Defines a node-graph script format in which each node has a kind and a flat set of parameters,
' and links to other nodes by integer id: NextId for ordinary nodes, TrueId/FalseId for branch
' kinds. A graph is stored as camelCase JSON with enums written as names. Deserialize, Serialize
' and Copy all pass through ValidateDocument, so a graph that is loaded or saved meets the
' node-count, id, enum, length and range limits. The classification helpers test ranges of
' VisualNodeKind and depend on the enum's declared numeric order, and Targets uses IsBranch to
' choose which links to report. Latch, Blank and HealingZone build ready-made graphs.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports TaldaNex.Engine.Core.Components

Namespace Core.Scripting

    ''' <summary>
    ''' One flat parameter record shared by all node kinds. The property initializers supply
    ''' defaults for a new node, and also for a JSON object that leaves a field out, because the
    ''' serializer builds the object first and then sets only the properties present.
    ''' </summary>
    Public Class VisualScriptNode
        Public Property Id As Integer
        Public Property Kind As VisualNodeKind
        ''' <summary>
        ''' Canvas position. ValidateDocument requires each coordinate to be finite and within
        ''' 0..6000.
        ''' </summary>
        Public Property X As Double = 40
        Public Property Y As Double = 40
        ''' <summary>
        ''' Links hold node ids. ValidateDocument only accepts ids of 1 or more, so an unset link of
        ''' 0 matches no node; Latch nodes 3 and 4 leave NextId at 0.
        ''' </summary>
        Public Property NextId As Integer
        Public Property TrueId As Integer
        Public Property FalseId As Integer
        Public Property Key As String = "value"
        Public Property ValueKind As VisualValueKind = VisualValueKind.BooleanValue
        Public Property Value As String = "true"
        Public Property Number As Double = 1
        Public Property PerSecond As Boolean
        Public Property Entity As VisualEntity = VisualEntity.Player
        Public Property Actor As VisualActor = VisualActor.Player
        ''' <summary>
        ''' Must not be null. ValidateDocument caps BindingName and DoorBinding at 32 characters and
        ''' OperandKey at 64.
        ''' </summary>
        Public Property BindingName As String = "subject"
        Public Property DoorBinding As String = ""
        Public Property PropertyKind As VisualProperty = VisualProperty.Health
        Public Property Operation As VisualMath = VisualMath.Add
        Public Property OperandKey As String = ""
        Public Property AnimationLoop As Boolean = True
        ''' <summary>
        ''' Each offset component must be finite, with an absolute value of at most 1,000,000.
        ''' </summary>
        Public Property OffsetX As Double
        Public Property OffsetY As Double
        Public Property OffsetZ As Double
        Public Property Cue As GameSoundCue = GameSoundCue.Pickup
    End Class

    Public Class VisualScriptGraph
        Public Property Version As Integer = 1
        Public Property Nodes As New List(Of VisualScriptNode)()
        ''' <summary>
        ''' ValidateDocument rejects any graph holding more nodes than this.
        ''' </summary>
        Public Const MaximumNodes As Integer = 64
        ''' <summary>
        ''' Built once and shared by every serialize and deserialize call in this class.
        ''' </summary>
        Private Shared ReadOnly Options As JsonSerializerOptions = CreateOptions()

        Private Shared Function CreateOptions() As JsonSerializerOptions
            ' Writes camelCase names but reads names case-insensitively, so JSON with PascalCase
            ' names also loads.
            Dim value = New JsonSerializerOptions() With {
                .WriteIndented = True,
                .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
                .PropertyNameCaseInsensitive = True
            }
            ' Enums are written as their member names. Numeric values that match no member are
            ' caught later by the IsDefined checks in ValidateDocument.
            value.Converters.Add(New JsonStringEnumConverter())
            Return value
        End Function

        ''' <summary>
        ''' Deep copy through a JSON round trip. It skips validation on the way out, but Deserialize
        ''' validates the result, so copying an invalid graph throws.
        ''' </summary>
        Public Function Copy() As VisualScriptGraph
            Return Deserialize(JsonSerializer.Serialize(Me, Options))
        End Function

        Public Function Serialize() As String
            ' Validation runs first, so an invalid graph throws instead of producing text.
            ValidateDocument()
            ' Appends a trailing line feed after the indented JSON.
            Return JsonSerializer.Serialize(Me, Options) & ControlChars.Lf
        End Function

        Public Shared Function Deserialize(json As String) As VisualScriptGraph
            ' The limit counts characters, not bytes: 262,144 = 256 × 1024. Null input gets the
            ' same exception.
            If json Is Nothing OrElse json.Length > 262_144 Then Throw New InvalidDataException("Visual script source exceeds 256 KiB.")

            ' The serializer returns Nothing for the JSON literal null. Malformed JSON raises the
            ' serializer's JsonException rather than InvalidDataException.
            Dim result = JsonSerializer.Deserialize(Of VisualScriptGraph)(json, Options)
            If result Is Nothing Then Throw New InvalidDataException("Visual script is empty.")

            result.ValidateDocument()
            Return result
        End Function

        ''' <summary>
        ''' Throws InvalidDataException at the first rule a node breaks, checking nodes in list
        ''' order. It returns normally only when every node passes.
        ''' </summary>
        Public Sub ValidateDocument()
            ' Nodes can be Nothing when the JSON contains "nodes": null, which replaces the
            ' initializer's empty list.
            If Version <> 1 OrElse Nodes Is Nothing OrElse Nodes.Count > MaximumNodes Then Throw New InvalidDataException("Visual scripts require version 1 and at most 64 nodes.")

            Dim ids = New HashSet(Of Integer)()

            For Each node In Nodes
                ' Ids must fall within 1..1,000,000. HashSet.Add returns False for a repeated id,
                ' which is how duplicates are caught.
                If node Is Nothing OrElse node.Id < 1 OrElse node.Id > 1_000_000 OrElse Not ids.Add(node.Id) Then Throw New InvalidDataException("Visual script node IDs must be positive and unique.")

                ' Covers every enum-typed property, so a number with no matching member is
                ' rejected.
                If Not [Enum].IsDefined(node.Kind) OrElse Not [Enum].IsDefined(node.ValueKind) OrElse Not [Enum].IsDefined(node.Entity) OrElse Not [Enum].IsDefined(node.Actor) OrElse Not [Enum].IsDefined(node.PropertyKind) OrElse Not [Enum].IsDefined(node.Operation) OrElse Not [Enum].IsDefined(node.Cue) Then Throw New InvalidDataException($"Node {node.Id}: unsupported node or value type.")

                If node.BindingName Is Nothing OrElse node.BindingName.Length > 32 OrElse node.DoorBinding Is Nothing OrElse node.DoorBinding.Length > 32 OrElse node.OperandKey Is Nothing OrElse node.OperandKey.Length > 64 OrElse New Double() {node.OffsetX, node.OffsetY, node.OffsetZ}.Any(Function(value) Not Double.IsFinite(value) OrElse Math.Abs(value) > 1_000_000) Then Throw New InvalidDataException($"Node {node.Id}: invalid binding, operand or position.")

                If Not Double.IsFinite(node.X) OrElse Not Double.IsFinite(node.Y) OrElse node.X < 0 OrElse node.Y < 0 OrElse node.X > 6000 OrElse node.Y > 6000 Then Throw New InvalidDataException($"Node {node.Id}: position must be within the 6000-unit canvas.")
                ' This check comes before the general Value check, so a ShowScreen node gets the
                ' tighter 80-character limit and its own message. An empty Value is allowed.
                If node.Kind = VisualNodeKind.ShowScreen AndAlso (node.Value Is Nothing OrElse node.Value.Length > 80) Then Throw New InvalidDataException("UI screen name or ID must be at most 80 characters; blank closes the screen.")

                ' The 256-character Value cap applies to all kinds. Number must be finite, which
                ' rules out NaN and infinities.
                If node.Key Is Nothing OrElse node.Key.Length > 64 OrElse node.Value Is Nothing OrElse node.Value.Length > 256 OrElse Not Double.IsFinite(node.Number) Then Throw New InvalidDataException($"Node {node.Id}: key/value is too long or number is not finite.")
            Next
        End Sub

        ''' <summary>
        ''' AndAlso binds tighter than OrElse, so this means (OnStart..OnStop range) OrElse
        ''' OnSignal. Every kind declared between OnStart and OnStop counts as an event.
        ''' </summary>
        Public Shared Function IsEvent(kind As VisualNodeKind) As Boolean
            Return kind >= VisualNodeKind.OnStart AndAlso kind <= VisualNodeKind.OnStop OrElse kind = VisualNodeKind.OnSignal
        End Function

        ''' <summary>
        ''' True for every kind declared between OnTriggerEnter and OnTriggerExit, inclusive.
        ''' </summary>
        Public Shared Function IsTrigger(kind As VisualNodeKind) As Boolean
            Return kind >= VisualNodeKind.OnTriggerEnter AndAlso kind <= VisualNodeKind.OnTriggerExit
        End Function

        ''' <summary>
        ''' The StateEquals..ActorKind range plus two kinds declared outside it. These are the kinds
        ''' whose links are TrueId and FalseId.
        ''' </summary>
        Public Shared Function IsBranch(kind As VisualNodeKind) As Boolean
            Return kind >= VisualNodeKind.StateEquals AndAlso kind <= VisualNodeKind.ActorKind OrElse kind = VisualNodeKind.SignalName OrElse kind = VisualNodeKind.EntityExists
        End Function

        ''' <summary>
        ''' An explicit list of eight kinds, so adding a kind means updating this list by hand.
        ''' </summary>
        Public Shared Function UsesState(kind As VisualNodeKind) As Boolean
            Return kind = VisualNodeKind.StateEquals OrElse kind = VisualNodeKind.StateAtLeast OrElse kind = VisualNodeKind.SetState OrElse kind = VisualNodeKind.AddToState OrElse kind = VisualNodeKind.ClearState OrElse kind = VisualNodeKind.ReadProperty OrElse kind = VisualNodeKind.CalculateState OrElse kind = VisualNodeKind.CaptureSignal
        End Function

        ''' <summary>
        ''' Builds a 20-element array on each call and searches it linearly with LINQ Contains.
        ''' </summary>
        Public Shared Function UsesEntity(kind As VisualNodeKind) As Boolean
            Return {
                VisualNodeKind.HasKey,
                VisualNodeKind.HealthBelow,
                VisualNodeKind.EntityExists,
                VisualNodeKind.ReadProperty,
                VisualNodeKind.Damage,
                VisualNodeKind.Heal,
                VisualNodeKind.AddAmmo,
                VisualNodeKind.GiveKey,
                VisualNodeKind.TakeKey,
                VisualNodeKind.ShowSprite,
                VisualNodeKind.HideSprite,
                VisualNodeKind.MoveSprite,
                VisualNodeKind.PositionSprite,
                VisualNodeKind.SizeSprite,
                VisualNodeKind.SendSignal,
                VisualNodeKind.PlaySound,
                VisualNodeKind.PlayAnimation,
                VisualNodeKind.PauseAnimation,
                VisualNodeKind.ResumeAnimation,
                VisualNodeKind.ResetAnimation
            }.Contains(kind)
        End Function

        ''' <summary>
        ''' For example, Latch node 2 gives {3, 4} and node 5 gives {6}. A 0 entry means that link
        ''' is unset.
        ''' </summary>
        Public Shared Function Targets(node As VisualScriptNode) As Integer()
            Return If(IsBranch(node.Kind), {node.TrueId, node.FalseId}, {node.NextId})
        End Function

        ''' <summary>
        ''' Display label for a kind. Any kind without a case falls back to its enum member name.
        ''' </summary>
        Public Shared Function Title(kind As VisualNodeKind) As String
            Select Case kind
                Case VisualNodeKind.PlayAnimation
                    Return "Play animation"
                Case VisualNodeKind.PauseAnimation
                    Return "Pause animation"
                Case VisualNodeKind.ResumeAnimation
                    Return "Resume animation"
                Case VisualNodeKind.ResetAnimation
                    Return "Reset animation to automatic"
                Case VisualNodeKind.OnSignal
                    Return "When signal received"
                Case VisualNodeKind.SignalName
                    Return "If signal name equals"
                Case VisualNodeKind.CaptureSignal
                    Return "Save signal value"
                Case VisualNodeKind.SendSignal
                    Return "Send named signal"
                Case VisualNodeKind.EntityExists
                    Return "If entity exists"
                Case VisualNodeKind.ReadProperty
                    Return "Read entity property"
                Case VisualNodeKind.CalculateState
                    Return "Calculate saved number"
                Case VisualNodeKind.Damage
                    Return "Damage actor"
                Case VisualNodeKind.Heal
                    Return "Heal actor"
                Case VisualNodeKind.AddAmmo
                    Return "Add reserve ammo"
                Case VisualNodeKind.GiveKey
                    Return "Give inventory key"
                Case VisualNodeKind.TakeKey
                    Return "Remove inventory key"
                Case VisualNodeKind.ShowSprite
                    Return "Show entity"
                Case VisualNodeKind.HideSprite
                    Return "Hide entity"
                Case VisualNodeKind.MoveSprite
                    Return "Move decorative entity"
                Case VisualNodeKind.PositionSprite
                    Return "Position decorative entity"
                Case VisualNodeKind.SizeSprite
                    Return "Resize decorative sprite"
                Case VisualNodeKind.ShowScreen
                    Return "Show UI screen"
                Case VisualNodeKind.Message
                    Return "Show message"
                Case VisualNodeKind.PlaySound
                    Return "Play sound cue"
                Case VisualNodeKind.OnStart
                    Return "When started"
                Case VisualNodeKind.OnUpdate
                    Return "Every update"
                Case VisualNodeKind.OnTriggerEnter
                    Return "When actor enters"
                Case VisualNodeKind.OnTriggerStay
                    Return "While actor overlaps"
                Case VisualNodeKind.OnTriggerExit
                    Return "When actor leaves"
                Case VisualNodeKind.OnStop
                    Return "When stopped"
                Case VisualNodeKind.StateEquals
                    Return "If saved value equals"
                Case VisualNodeKind.StateAtLeast
                    Return "If saved number is at least"
                Case VisualNodeKind.HasKey
                    Return "If actor has key"
                Case VisualNodeKind.HealthBelow
                    Return "If actor health is below"
                Case VisualNodeKind.ActorKind
                    Return "If entering actor is"
                Case VisualNodeKind.SetState
                    Return "Set saved value"
                Case VisualNodeKind.AddToState
                    Return "Add to saved number"
                Case VisualNodeKind.ClearState
                    Return "Clear saved value"
                Case VisualNodeKind.OpenDoor
                    Return "Open target door"
                Case VisualNodeKind.CloseDoor
                    Return "Release target door"
                Case Else
                    Return kind.ToString()
            End Select
        End Function

        ''' <summary>
        ''' On start, node 2 tests key "opened" against the node's default boolean Value "true" and
        ''' goes to OpenDoor (3) if true or CloseDoor (4) if false. Trigger entry (5) runs SetState
        ''' (6) on "opened" with the default Value, then goes to node 3.
        ''' </summary>
        Public Shared Function Latch() As VisualScriptGraph
            Return New VisualScriptGraph() With {
                .Nodes = New List(Of VisualScriptNode) From {
                    New VisualScriptNode() With {.Id = 1, .Kind = VisualNodeKind.OnStart, .X = 40, .Y = 50, .NextId = 2},
                    New VisualScriptNode() With {.Id = 2, .Kind = VisualNodeKind.StateEquals, .Key = "opened", .X = 340, .Y = 50, .TrueId = 3, .FalseId = 4},
                    New VisualScriptNode() With {.Id = 3, .Kind = VisualNodeKind.OpenDoor, .X = 640, .Y = 35},
                    New VisualScriptNode() With {.Id = 4, .Kind = VisualNodeKind.CloseDoor, .X = 640, .Y = 225},
                    New VisualScriptNode() With {.Id = 5, .Kind = VisualNodeKind.OnTriggerEnter, .X = 40, .Y = 420, .NextId = 6},
                    New VisualScriptNode() With {.Id = 6, .Kind = VisualNodeKind.SetState, .Key = "opened", .X = 340, .Y = 420, .NextId = 3}
                }
            }
        End Function

        ''' <summary>
        ''' A single OnStart node at the default position (40, 40) with no successor.
        ''' </summary>
        Public Shared Function Blank() As VisualScriptGraph
            Return New VisualScriptGraph() With {
                .Nodes = New List(Of VisualScriptNode) From {New VisualScriptNode() With {.Id = 1, .Kind = VisualNodeKind.OnStart}}
            }
        End Function

        ''' <summary>
        ''' ActorKind (2) keeps the default Actor of Player and sets only TrueId, so its false link
        ''' stays 0. Heal targets OtherActor with Number 25, and Message (4) has no successor.
        ''' </summary>
        Public Shared Function HealingZone() As VisualScriptGraph
            Return New VisualScriptGraph() With {
                .Nodes = New List(Of VisualScriptNode) From {
                    New VisualScriptNode() With {.Id = 1, .Kind = VisualNodeKind.OnTriggerEnter, .X = 40, .Y = 40, .NextId = 2},
                    New VisualScriptNode() With {.Id = 2, .Kind = VisualNodeKind.ActorKind, .X = 340, .Y = 40, .TrueId = 3},
                    New VisualScriptNode() With {.Id = 3, .Kind = VisualNodeKind.Heal, .X = 640, .Y = 40, .Entity = VisualEntity.OtherActor, .Number = 25, .NextId = 4},
                    New VisualScriptNode() With {.Id = 4, .Kind = VisualNodeKind.Message, .X = 640, .Y = 240, .Value = "Health restored."}
                }
            }
        End Function
    End Class
End Namespace
