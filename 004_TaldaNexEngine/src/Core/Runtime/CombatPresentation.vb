' Turns combat events into short-lived visual state and read-only snapshots for drawing. Event
' methods on CombatPresentation start timers for the muzzle flash, hit marker and damage
' indicator, and they queue timed world effects such as tracers, impacts and melee swings. Advance
' counts everything down by frame time and drops expired effects. Capture converts the current
' state into an immutable CombatPresentationFrame whose values are fractions of remaining time.
' Durations and sizes come from a CombatEffectsComponent that is validated once in the constructor
' and read on every call.
Imports System.Numerics
Imports TaldaNex.Engine.Core.Components

Namespace Core.Runtime
''' <summary>
''' Snapshot of one effect for drawing. Strength is the remaining-time fraction filled in by
''' Capture, and point effects such as impacts have Start equal to Finish.
''' </summary>
Public Structure CombatEffectVisual
    Public ReadOnly Kind As CombatEffectKind
    Public ReadOnly Start, Finish As Vector3
    Public ReadOnly Strength, Size As Single
    Public Sub New(kind As CombatEffectKind, start As Vector3, finish As Vector3, strength As Single, size As Single)
        Me.Kind = kind
        Me.Start = start
        Me.Finish = finish
        Me.Strength = strength
        Me.Size = size
    End Sub
End Structure

Public Class CombatPresentationFrame
    ''' <summary>
    ''' Shared frame returned while effects are disabled. It has no effects, zeroed markers, no
    ''' weapon and no decals.
    ''' </summary>
    Public ReadOnly Shared Empty As New CombatPresentationFrame(Array.Empty(Of CombatEffectVisual)(), 0F, 0F, False, 0F)
    Public ReadOnly Property WorldEffects As IReadOnlyList(Of CombatEffectVisual)
    Public ReadOnly Property MuzzleFlash As Single
    Public ReadOnly Property HitMarker As Single
    Public ReadOnly Property KillMarker As Boolean
    Public ReadOnly Property DamageOpacity As Single
    Public ReadOnly Property Weapon As WeaponAnimationFrame
    Public ReadOnly Property Decals As IReadOnlyList(Of ImpactDecal)
    ''' <summary>
    ''' Copies the inputs into read-only arrays and keeps at most the first 128 decals and 64
    ''' effects. A decals value of Nothing becomes an empty list.
    ''' </summary>
    Public Sub New(effects As IEnumerable(Of CombatEffectVisual), muzzle As Single, hitMarker As Single, killMarker As Boolean, damageOpacity As Single, Optional weapon As WeaponAnimationFrame = Nothing, Optional decals As IEnumerable(Of ImpactDecal) = Nothing)
        Me.Weapon = weapon
        Me.Decals = Array.AsReadOnly((If(decals, Array.Empty(Of ImpactDecal)())).Take(128).ToArray())
        WorldEffects = Array.AsReadOnly(effects.Take(64).ToArray()) : Me.MuzzleFlash = muzzle : Me.HitMarker = hitMarker : Me.KillMarker = killMarker : Me.DamageOpacity = damageOpacity
    End Sub
End Class

Public Class CombatPresentation
    ''' <summary>
    ''' Mutable per-effect timer. Duration is kept next to Remaining so that Capture can turn them
    ''' into a fraction.
    ''' </summary>
    Private Class TimedEffect
        Public Kind As CombatEffectKind
        Public Start, Finish As Vector3
        Public Duration, Remaining, Size As Single
    End Class

    Private ReadOnly _settings As CombatEffectsComponent
    Private ReadOnly _effects As New List(Of TimedEffect)()
    ''' <summary>
    ''' Remaining seconds for the muzzle, hit-marker and damage timers. _kill is set only on enemy
    ''' hits and is never cleared by Advance.
    ''' </summary>
    Private _muzzle, _hit, _damage As Single, _kill As Boolean

    Public Sub New(settings As CombatEffectsComponent)
        settings.Validate() : _settings = settings
    End Sub
    Public Sub Advance(delta As Single)
        ' Non-finite or non-positive frame times are ignored, so they cannot push timers back up.
        If Not Single.IsFinite(delta) OrElse delta <= 0F Then Return
        _muzzle = Math.Max(0F, _muzzle - delta) : _hit = Math.Max(0F, _hit - delta) : _damage = Math.Max(0F, _damage - delta)
        ' Timers clamp at zero. Effects at or below zero are removed in the same call, so Capture
        ' only ever sees positive remaining times.
        For Each effect In _effects : effect.Remaining -= delta : Next : _effects.RemoveAll(Function(effect) effect.Remaining <= 0F)
    End Sub
    Private Sub Add(kind As CombatEffectKind, start As Vector3, finish As Vector3, duration As Single, size As Single)
        ' This is the only Enabled check for effects queued by Impact, Melee and EnemyShot.
        ' Zero-length effects are dropped.
        If Not _settings.Enabled OrElse duration <= 0F Then Return
        ' At the 64-effect cap the oldest entry is evicted, so a new event always appears. Because
        ' Add is the only place that inserts, the count never passes 64.
        If _effects.Count = 64 Then _effects.RemoveAt(0)
        _effects.Add(New TimedEffect() With {.Kind = kind, .Start = start, .Finish = finish, .Duration = duration, .Remaining = duration, .Size = size})
    End Sub
    Public Sub PlayerShot(start As Vector3, finish As Vector3, impact As Boolean, enemyHit As Boolean, killed As Boolean)
        If Not _settings.Enabled Then Return
        _muzzle = _settings.MuzzleFlashDuration : Add(CombatEffectKind.PlayerTracer, start, finish, _settings.TracerDuration, _settings.TracerWidth)
        If impact Then Add(If(enemyHit, CombatEffectKind.EnemyImpact, CombatEffectKind.SurfaceImpact), finish, finish, _settings.ImpactDuration, _settings.ImpactSize)
        ' In this single-line If, both statements after Then run only on an enemy hit, so a miss
        ' leaves the previous kill flag in place.
        If enemyHit Then _hit = _settings.HitMarkerDuration : _kill = killed
    End Sub
    Public Sub Launch()
        If _settings.Enabled Then _muzzle = _settings.MuzzleFlashDuration
    End Sub
    Public Sub Impact(position As Vector3, enemyHit As Boolean, killed As Boolean)
        ' Add applies the Enabled gate for the impact effect itself. The hit marker is guarded
        ' separately.
        Add(If(enemyHit, CombatEffectKind.EnemyImpact, CombatEffectKind.SurfaceImpact), position, position, _settings.ImpactDuration, _settings.ImpactSize)
        If _settings.Enabled AndAlso enemyHit Then _hit = _settings.HitMarkerDuration : _kill = killed
    End Sub
    Public Sub Melee(origin As Vector3, forward As Vector3, impactHit As Boolean, enemyHit As Boolean, killed As Boolean, finish As Vector3)
        Dim side = Vector3.Normalize(Vector3.Cross(forward, Vector3.UnitY)), center = origin + forward * 0.55F - Vector3.UnitY * 0.12F
        Add(CombatEffectKind.MeleeSwing, center - side * 0.35F, center + side * 0.35F, 0.15F, 0.025F)
        ' Going through Impact gives the melee hit the same impact effect and hit-marker rules as
        ' a shot.
        If impactHit Then Impact(finish, enemyHit, killed)
    End Sub
    Public Sub IncomingDamage()
        If _settings.Enabled Then _damage = _settings.DamageIndicatorDuration
    End Sub
    Public Sub EnemyShot(start As Vector3, finish As Vector3)
        Add(CombatEffectKind.EnemyTracer, start, finish, _settings.TracerDuration, _settings.TracerWidth)
        ' The enemy muzzle flash is a point effect at the shot origin, drawn at 70% of the impact
        ' size.
        Add(CombatEffectKind.EnemyMuzzle, start, start, _settings.MuzzleFlashDuration, _settings.ImpactSize * 0.7F)
        ' Every enemy shot restarts the damage indicator, because no hit flag is passed in.
        If _settings.Enabled Then _damage = _settings.DamageIndicatorDuration
    End Sub
    Public Function Capture(Optional terminal As Boolean = False) As CombatPresentationFrame
        If Not _settings.Enabled Then Return CombatPresentationFrame.Empty
        ' Strength is Remaining over Duration. Example: a 0.1 s tracer after 0.04 s gives 0.6. A
        ' terminal capture drops the world effects and zeroes muzzle and hit, but still reports
        ' the kill flag and the damage indicator.
        Dim effects = If(terminal, Array.Empty(Of CombatEffectVisual)(), _effects.Select(Function(effect) New CombatEffectVisual(effect.Kind, effect.Start, effect.Finish, effect.Remaining / effect.Duration, effect.Size)).ToArray())
        ' DamageOpacity is the remaining damage fraction scaled by the configured opacity.
        ' Example: half the time left at opacity 0.8 gives 0.4.
        Return New CombatPresentationFrame(effects, If(terminal, 0F, Ratio(_muzzle, _settings.MuzzleFlashDuration)), If(terminal, 0F, Ratio(_hit, _settings.HitMarkerDuration)), _kill, Ratio(_damage, _settings.DamageIndicatorDuration) * _settings.DamageIndicatorOpacity)
    End Function
    Private Shared Function Ratio(remaining As Single, duration As Single) As Single
        ' Not (duration > 0) also catches NaN and returns 0. Otherwise the fraction is clamped to
        ' 0..1.
        Return If(Not (duration > 0F), 0F, Math.Clamp(remaining / duration, 0F, 1F))
    End Function
End Class
End Namespace
