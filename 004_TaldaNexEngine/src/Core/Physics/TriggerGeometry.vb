' Builds trigger volume boxes and tests actor boxes against them, both by static overlap and by
' the motion between two positions, and maps trigger actor filters to actor-kind flags. Crosses
' narrows one shared entry/exit interval through three Slab calls, one per axis.
' TriggerOverlapEvent records a single trigger/other pair with its kind and phase.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Runtime

Namespace Core.Physics
''' <summary>
''' Its fields are read-only and are set only by the constructor.
''' </summary>
Public Structure TriggerOverlapEvent
    Public ReadOnly Trigger As ECS.Entity
    Public ReadOnly Other As ECS.Entity
    Public ReadOnly Kind As PhysicsActorKind
    Public ReadOnly Phase As TriggerPhase

    Public Sub New(trigger As ECS.Entity, other As ECS.Entity, kind As PhysicsActorKind, phase As TriggerPhase)
        Me.Trigger = trigger
        Me.Other = other
        Me.Kind = kind
        Me.Phase = phase
    End Sub
End Structure

Public Module TriggerGeometry
    Private Const Tolerance As Single = 0.00001F

    ''' <summary>
    ''' The yaw swap and the half-unit feet offset follow the same rule as RigidBodyGeometry.Bounds.
    ''' </summary>
    Public Function Bounds(t As TransformComponent, volume As TriggerVolumeComponent) As ActorBody
        Dim swapped = CInt(t.Ry) Mod 180 <> 0
        Return New ActorBody With {
            .X = t.Px, .Y = t.Py, .Feet = t.Pz + 0.5F,
            .Width = If(swapped, volume.Depth * t.Sz, volume.Width * t.Sx),
            .Depth = If(swapped, volume.Width * t.Sx, volume.Depth * t.Sz),
            .Height = volume.Height * t.Sy}
    End Function

    Public Sub ValidateBounds(body As ActorBody)
        ' NaN or infinite values, or zero or negative extents and height, are rejected before a
        ' query uses the box.
        If {body.X, body.Y, body.Feet, body.ExtentX, body.ExtentY, body.Height}.Any(Function(value) Not Single.IsFinite(value)) OrElse
           body.ExtentX <= 0F OrElse body.ExtentY <= 0F OrElse body.Height <= 0F Then
            Throw New ArgumentException("Query bounds must be finite and have positive dimensions.")
        End If
    End Sub

    ''' <summary>
    ''' Uses exact float equality with no tolerance, so any tiny movement counts as different
    ''' bounds.
    ''' </summary>
    Public Function SameBounds(a As ActorBody, b As ActorBody) As Boolean
        Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Feet = b.Feet AndAlso
               a.ExtentX = b.ExtentX AndAlso a.ExtentY = b.ExtentY AndAlso a.Height = b.Height
    End Function

    ''' <summary>
    ''' The comparisons are strict and reduced by Tolerance, so boxes whose faces only touch do not
    ''' overlap.
    ''' </summary>
    Public Function Overlaps(a As ActorBody, b As ActorBody) As Boolean
        Return Math.Abs(a.X - b.X) < a.ExtentX + b.ExtentX - Tolerance AndAlso
               Math.Abs(a.Y - b.Y) < a.ExtentY + b.ExtentY - Tolerance AndAlso
               a.Feet + a.Height > b.Feet + Tolerance AndAlso b.Feet + b.Height > a.Feet + Tolerance
    End Function

    ''' <summary>Conservative swept AABB transition, so fast movement cannot skip a volume between fixed steps.</summary>
    Public Function Crosses(volume As ActorBody, previous As ActorBody, current As ActorBody) As Boolean
        ' enter and leave hold the fraction of the motion, from 0 to 1, during which the body is
        ' inside; each Slab narrows that interval, and AndAlso stops at the first axis that
        ' misses.
        Dim enter = 0F, leave = 1F
        ' The volume is widened by the previous box's extents, so the moving box is treated as a
        ' point, and the current box's size is ignored.
        Return Slab(previous.X, current.X - previous.X,
                    volume.X - volume.ExtentX - previous.ExtentX,
                    volume.X + volume.ExtentX + previous.ExtentX,
                    enter, leave) AndAlso
               Slab(previous.Y, current.Y - previous.Y,
                    volume.Y - volume.ExtentY - previous.ExtentY,
                    volume.Y + volume.ExtentY + previous.ExtentY,
                    enter, leave) AndAlso
               Slab(previous.Feet, current.Feet - previous.Feet,
                    volume.Feet - previous.Height, volume.Feet + volume.Height,
                    enter, leave)
    End Function

    Private Function Slab(start As Single, delta As Single, low As Single, high As Single,
                          ByRef enter As Single, ByRef leave As Single) As Boolean
        low += Tolerance
        high -= Tolerance
        ' With no motion on this axis, the start must already lie strictly inside the slab, and
        ' the interval is left unchanged.
        If Math.Abs(delta) < 0.000001F Then Return start > low AndAlso start < high
        ' Example: start 0, delta 4, low 1, high 3 give 0.25 and 0.75, so the interval becomes
        ' [0.25, 0.75] and stays open; Min and Max handle a negative delta.
        Dim first = (low - start) / delta
        Dim second = (high - start) / delta
        enter = Math.Max(enter, Math.Min(first, second))
        leave = Math.Min(leave, Math.Max(first, second))
        Return enter < leave
    End Function

    ''' <summary>
    ''' Any value not listed, including a combination of flags, throws instead of mapping to a kind.
    ''' </summary>
    Public Function Filter(actors As TriggerActors) As PhysicsActorKind
        Select Case actors
            Case TriggerActors.Player : Return PhysicsActorKind.Player
            Case TriggerActors.Crates : Return PhysicsActorKind.Crate
            Case TriggerActors.PlayerOrCrates : Return PhysicsActorKind.Player Or PhysicsActorKind.Crate
            Case TriggerActors.Enemies : Return PhysicsActorKind.Enemy
            Case TriggerActors.AnyActor : Return PhysicsActorKind.Player Or PhysicsActorKind.Enemy Or PhysicsActorKind.Crate
            Case Else : Throw New ArgumentOutOfRangeException(NameOf(actors))
        End Select
    End Function
End Module
End Namespace
