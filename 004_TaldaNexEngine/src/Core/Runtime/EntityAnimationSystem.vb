' Keeps each animated entity's playback state in step with play requests, gameplay cues and
' elapsed time. Clip names and durations come from the visual resources object when one was given,
' otherwise from the entity's sprite animation component. Advance first scrolls materials, then
' visits animated entities in ascending id order. For each one it compares the transform position
' with the one remembered from the previous call to decide whether the entity is moving, picks an
' idle, move or death clip when playback is automatic, and steps time. It returns whether any clip
' or 30-per-second frame index changed.
Option Strict On
Option Explicit On
Option Compare Binary

Imports System.IO
Imports System.Numerics
Imports System.Runtime.CompilerServices
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Gameplay

Namespace Core.Runtime
''' <summary>Clip names, validation, playback, notifications, and deterministic advancement.</summary>
Public NotInheritable Class EntityAnimationSystem
    Private ReadOnly _world As ECS.World
    Private ReadOnly _resources As EntityVisualResources
    ''' <summary>
    ''' Last position seen for each entity id, which Advance compares against to detect movement
    ''' between calls.
    ''' </summary>
    Private ReadOnly _positions As New Dictionary(Of UInteger, Vector2)

    Public Sub New(world As ECS.World, resources As EntityVisualResources)
        _world = world : _resources = resources
        ' Positions are seeded here so the first Advance sees zero displacement for entities that
        ' exist now. Entities with no seed are treated as not moving on their first tick and are
        ' then recorded.
        For Each item In world.Query(Of AnimationComponent)()
            Dim tr = world.GetComponent(Of TransformComponent)(item.Item1)
            _positions(item.Item1.Id) = New Vector2(tr.Px, tr.Py)
        Next
    End Sub

    ''' <summary>
    ''' The resources object takes precedence. Without it, only sprite clips are listed, and an
    ''' entity with neither source gets an empty array.
    ''' </summary>
    Public Function Names(entity As Entity) As String()
        If _resources IsNot Nothing Then Return _resources.ClipNames(_world, entity)
        Dim sprite As SpriteAnimationComponent = Nothing
        If Not _world.TryGetComponent(entity, sprite) Then Return Array.Empty(Of String)()
        Return sprite.Clips.Select(Function(spriteClip) spriteClip.Name).ToArray()
    End Function
    ''' <summary>
    ''' Single throws when the name is absent or appears more than once, so callers pass a name
    ''' taken from Names.
    ''' </summary>
    Public Function Clip(entity As Entity, name As String) As (Duration As Single, [Loop] As Boolean)
        If _resources IsNot Nothing Then Return _resources.Clip(_world, entity, name)
        Dim found = _world.GetComponent(Of SpriteAnimationComponent)(entity).Clips.Single(Function(item) item.Name = name)
        Return (found.Duration, found.Loop)
    End Function
    Public Sub Play(entity As Entity, name As String, looped As Boolean, speed As Single)
        ' Rejects entities without an AnimationComponent, names not matched ordinally, and speeds
        ' that are non-finite or outside 0.01–16. Setting Manual stops Advance from choosing clips
        ' automatically and makes Notify ignore every cue except death.
        If Not _world.HasComponent(Of AnimationComponent)(entity) OrElse Not Names(entity).Contains(name, StringComparer.Ordinal) OrElse Not Single.IsFinite(speed) OrElse speed < 0.01F OrElse speed > 16.0F Then Throw New InvalidDataException("Choose an existing animation and playback speed 0.01-16.")
        Dim state = _world.GetComponent(Of AnimationStateComponent)(entity)
        state.Clip = name : state.Time = 0.0F : state.Loop = looped : state.Speed = speed : state.Playing = True : state.Manual = True : state.Action = False
    End Sub

    Public Sub Notify(entity As Entity, cue As String)
        Dim auto As AnimationComponent = Nothing
        If Not _world.TryGetComponent(entity, auto) OrElse Not auto.AutoGameplay Then Return
        ' "death" and "attack" pick their own clips, and any other cue string falls back to the
        ' hurt clip.
        Dim name = If(cue = "death", auto.DeathClip, If(cue = "attack", auto.AttackClip, auto.HurtClip)), state = _world.GetComponent(Of AnimationStateComponent)(entity)
        ' The cue is ignored when the clip is missing, or when manual playback is active, unless
        ' the cue is death.
        If Not Names(entity).Contains(name, StringComparer.Ordinal) OrElse (state.Manual AndAlso cue <> "death") Then Return
        Dim health As HealthComponent = Nothing
        If _world.TryGetComponent(entity, health) AndAlso health.Current <= 0 AndAlso cue <> "death" Then Return
        ' Action keeps Advance from swapping in idle or move until this one-shot clip stops.
        ' Clearing Manual lets a death cue end manual playback.
        state.Clip = name : state.Time = 0 : state.Playing = True : state.Loop = False : state.Speed = 1 : state.Action = True : state.Manual = False
    End Sub

    Public Function Advance(delta As Single) As Boolean
        ' Non-finite, zero or negative steps change nothing and report no visual change.
        If Not Single.IsFinite(delta) OrElse delta <= 0 Then Return False
        Dim visualChanged = False
        For Each item In _world.Query(Of MaterialComponent)()
            If Not item.Item2.Scrolling Then Continue For
            ' The material step is capped at 0.1 s, and any scrolling material counts as a visual
            ' change.
            _world.GetComponent(Of MaterialStateComponent)(item.Item1).Advance(item.Item2, Math.Min(delta, 0.1F)) : visualChanged = True
        Next
        ' Ordering by id makes the processing order independent of the order in which the query
        ' returns entities.
        For Each item In _world.Query(Of AnimationComponent)().OrderBy(Function(value) value.Item1.Id)
            Dim entity = item.Item1, auto = item.Item2, state = _world.GetComponent(Of AnimationStateComponent)(entity)
            Dim clipNames = Me.Names(entity)
            ' Entities without clips are skipped before their position is recorded.
            If clipNames.Length = 0 Then Continue For
            ' The frame index assumes 30 frames per second; for example, time 0.5 gives frame 15.
            Dim previousName = state.Clip, previousFrame = CInt(Math.Floor(state.Time * 30.0F))
            Dim body = _world.GetComponent(Of TransformComponent)(entity), current = New Vector2(body.Px, body.Py)
            ' A squared threshold of 0.000001 means a displacement larger than 0.001 units counts
            ' as movement.
            Dim moving = _positions.ContainsKey(entity.Id) AndAlso Vector2.DistanceSquared(_positions(entity.Id), current) > 0.000001F
            _positions(entity.Id) = current
            Dim health As HealthComponent = Nothing, dead = _world.TryGetComponent(entity, health) AndAlso health.Current <= 0
            ' An uninitialized state takes the default clip, or the first listed clip when there
            ' is no default.
            If state.Clip = "" Then state.Clip = If(auto.DefaultClip <> "", auto.DefaultClip, clipNames(0)) : state.Loop = Clip(entity, state.Clip).Loop
            If Not state.Manual AndAlso auto.AutoGameplay Then
                ' A finished action clip hands control back to automatic selection. While the
                ' entity is dead the flag stays set, so a death clip started by Notify is kept.
                If state.Action AndAlso Not dead AndAlso Not state.Playing Then state.Action = False
                If Not state.Action Then
                    Dim wanted = If(dead, auto.DeathClip, If(moving, auto.MoveClip, auto.IdleClip))
                    ' Falls back to the default or first clip when the entity lacks the desired
                    ' idle, move or death clip.
                    If Not clipNames.Contains(wanted, StringComparer.Ordinal) Then wanted = If(auto.DefaultClip <> "", auto.DefaultClip, clipNames(0))
                    ' Time resets only on a clip change, so a looping clip that stays selected
                    ' keeps its phase.
                    If wanted <> state.Clip Then state.Clip = wanted : state.Time = 0 : state.Playing = True
                    ' A dead entity's clip never loops, so the death pose holds on the last frame.
                    state.Loop = Not dead AndAlso Clip(entity, state.Clip).Loop
                End If
            End If
            If state.Playing Then
                ' The step is capped at 0.1 s and scaled by both the component and state speeds.
                Dim duration = Clip(entity, state.Clip).Duration : state.Time += Math.Min(delta, 0.1F) * auto.Speed * state.Speed
                ' Looping wraps: with duration 1.0 and time 0.95 plus a 0.1 step, the result is
                ' 0.05. Non-looping clips clamp at the duration and stop playing.
                If state.Loop Then state.Time = state.Time Mod duration Else If state.Time >= duration Then state.Time = duration : state.Playing = False
            End If
            ' Catches frame changes as well as clip changes, so a clip restarting at frame 0 under
            ' a different name still counts.
            visualChanged = visualChanged OrElse previousName <> state.Clip OrElse previousFrame <> CInt(Math.Floor(state.Time * 30.0F))
        Next
        Return visualChanged
    End Function
End Class
End Namespace
