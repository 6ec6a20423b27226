' Tests combat presentation from end to end. It builds a 7x7 floor grid and a scene with a player
' spawn (entity 1), whose effect durations are 0.5 s, and an enemy (entity 2) two cells ahead,
' then fires through CombatSession and inspects CapturePresentation snapshots. Each failed
' expectation throws an Exception with a message, so Run either finishes silently or stops at the
' first mismatch. The one scene object is shared and changed as the checks go (snapshotted, then
' given a wall, a door, an exit and new components), and Fresh rebuilds a runtime and session from
' its current state, so the order of the checks matters.
Imports System.IO
Imports System.Numerics
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Rendering.Grid

    ''' <summary>
    ''' Verifies confirmed combat effects, safe zero tails, scene round-trip, response bounds, and authored validation.
    ''' </summary>
Friend Module CombatEffectsChecks

    Public Sub Run()
        ' Every cell of the Floor layer is a cube, so shots have ground geometry across the whole
        ' map.
        Dim map As New GridMap(7, 7), floor = map.AddLayer("Floor")
        For y = 0 To 6
            For x = 0 To 6
                floor.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube})
            Next
        Next

        Dim scene As New Scene("Combat presentation")
        ' The player and enemy share x = 3.5 at rows 1.5 and 3.5, so a controller placed at the
        ' player's coordinates has the enemy in its line of fire.
        Dim player = GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 3.5F, 1.5F, 0)
        Dim effects As New CombatEffectsComponent With {
            .MuzzleFlashDuration = 0.5F,
            .TracerDuration = 0.5F,
            .ImpactDuration = 0.5F,
            .HitMarkerDuration = 0.5F
        }
        player.Components("CombatEffectsComponent") = effects
        scene.Entities.Add(player)
        Dim enemy = GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 2, 3.5F, 3.5F, 0)
        enemy.Components("EnemyComponent") = New EnemyComponent()
        scene.Entities.Add(enemy)

        Dim runtime As New EngineRuntime
        runtime.CreateAndActivateWorld("Effects", scene)
        Dim controller As New GridPlayerController(map, 3.5F, 1.5F, 0)
        Dim session As New CombatSession(runtime, map, controller)

        If session.CapturePresentation().WorldEffects.Count <> 0 Then Throw New Exception("Effects appeared without a combat event")
        If Not session.TryFire() Then Throw New Exception("Effects fixture could not fire")
        Dim visible = session.CapturePresentation()
        ' The first hit must not count as a kill, and it must leave exactly two world effects, one
        ' of them of kind EnemyImpact.
        If visible.MuzzleFlash <> 1F OrElse visible.HitMarker <> 1F OrElse visible.KillMarker OrElse
            visible.WorldEffects.Count <> 2 OrElse
            Not visible.WorldEffects.Any(Function(effect) effect.Kind = CombatEffectKind.EnemyImpact) Then Throw New Exception(
            "Confirmed hit did not produce muzzle/tracer/impact/hit-marker cues")
        ' The enemy centre is at 3.5, so a finish Z in [3.05, 3.15) means the impact lands on the
        ' enemy's near side and not at its origin.
        Dim impact = visible.WorldEffects.Single(Function(effect) effect.Kind = CombatEffectKind.EnemyImpact)
        If impact.Finish.Z >= 3.15F OrElse impact.Finish.Z < 3.05F Then Throw New Exception(
            "Enemy impact was not placed on the actual hit surface")

        ' While paused, Advance must not use up effect time, so the flash stays at full strength
        ' 1.
        runtime.IsPaused = True
        session.Advance(0.1F)
        If session.CapturePresentation().MuzzleFlash <> 1F Then Throw New Exception("Effects advanced while paused")
        runtime.IsPaused = False
        session.Advance(0.1F)
        ' After 0.1 s unpaused, the flash must lie strictly between 0 and 1. A second TryFire
        ' straight away must fail and leave that value unchanged, and the earlier snapshot must
        ' still read 1.
        Dim [partial] = session.CapturePresentation().MuzzleFlash
        If [partial] >= 1F OrElse [partial] <= 0F OrElse session.TryFire() OrElse
            session.CapturePresentation().MuzzleFlash <> [partial] OrElse visible.MuzzleFlash <> 1F Then Throw New Exception(
            "Effect snapshots were mutable, or a rejected shot restarted effects")

        ' Two more 0.1 s steps let the next shot through, and that shot must count as a kill.
        session.Advance(0.1F)
        session.Advance(0.1F)
        session.TryFire()
        If Not session.CapturePresentation().KillMarker Then Throw New Exception(
            "Defeating an enemy did not change the hit marker")
        ' Eight steps of 0.1 s add up to 0.8 s, longer than every 0.5 s duration, so all cues must
        ' be back at zero.
        For frame = 1 To 8
            session.Advance(0.1F)
        Next
        visible = session.CapturePresentation()
        If visible.WorldEffects.Count <> 0 OrElse visible.MuzzleFlash <> 0F OrElse visible.HitMarker <> 0F Then Throw New Exception(
            "Shot effects did not expire")

        session.RestoreAmmunition(New WeaponAmmunition(0, 0))
        If session.TryFire() OrElse session.CapturePresentation().MuzzleFlash <> 0F Then Throw New Exception(
            "Empty magazine produced a firing effect")

        ' Writes the live ECS state back into the shared scene. The JSON must then contain neither
        ' the effect list nor remaining-time fields.
        SceneEcsBridge.Snapshot(runtime.Worlds.ActiveWorld.World, scene)
        Dim json = JsonSerializer.Serialize(scene)
        If json.Contains("WorldEffects") OrElse json.Contains("Remaining") Then Throw New Exception(
            "Transient presentation data leaked into the scene")
        Dim restoredRuntime As New EngineRuntime
        restoredRuntime.CreateAndActivateWorld("Restored", SceneSerializer.Deserialize(json))
        ' A session over the deserialized scene must start with no cues, while entity 1 keeps its
        ' authored ImpactDuration of 0.5.
        Dim restored As New CombatSession(restoredRuntime, map, New GridPlayerController(map, 3.5F, 1.5F, 0))
        If restored.CapturePresentation().WorldEffects.Count <> 0 OrElse restored.CapturePresentation().HitMarker <> 0F OrElse
            restoredRuntime.Worlds.ActiveWorld.World.GetComponent(Of CombatEffectsComponent)(New Entity(1)).ImpactDuration <> 0.5F Then Throw New Exception(
            "Scene restore lost effect settings or retained old effects")

        ' Visible cover is authoritative: neither a ray nor an impact can traverse a solid surface.
        Dim wall = map.AddLayer("Wall"), wallTop = map.AddLayer("Wall top")
        ' The blocked cubes on both new layers fill cell (3, 2), which lies between player row 1.5
        ' and enemy row 3.5.
        wall.SetCell(3, 2, New Cell With {.Primitive = CellPrimitiveType.Cube, .Flags = CellFlags.Blocked})
        wallTop.SetCell(3, 2, New Cell With {.Primitive = CellPrimitiveType.Cube, .Flags = CellFlags.Blocked})
        ' Gives the enemy in the shared scene a 50-point HealthComponent before the next sessions
        ' are built from it.
        enemy.Components("HealthComponent") = New HealthComponent With {.Maximum = 50.0F, .Current = 50.0F}
        Dim blockedSession = Fresh(map, scene)
        blockedSession.TryFire()
        visible = blockedSession.CapturePresentation()
        ' Through the wall, the shot must hit nothing (LastHitEntity 0), show no hit marker, and
        ' end in a surface impact with Z below 2.0, the near edge of the wall cell.
        If visible.HitMarker <> 0F OrElse blockedSession.LastHitEntity <> 0UL OrElse
            Not visible.WorldEffects.Any(Function(effect) effect.Kind = CombatEffectKind.SurfaceImpact AndAlso effect.Finish.Z < 2.0F) Then Throw New Exception(
            "Impact or hit marker passed through a wall")
        wall.SetCell(3, 2, Nothing) : wallTop.SetCell(3, 2, Nothing)

        ' The door, entity 3, stands at row 2.5 inside the former wall cell. The shot must stop
        ' before Z 2.4375 and hit no entity. Because the door is the last entity, RemoveAt on the
        ' last index drops it again.
        scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Door, 3, 3.5F, 2.5F, 0))
        Dim doorSession As CombatSession = Fresh(map, scene)
        doorSession.TryFire()
        If doorSession.LastHitEntity <> 0UL OrElse
            doorSession.CapturePresentation().WorldEffects.Single(Function(effect) effect.Kind = CombatEffectKind.SurfaceImpact).Finish.Z >= 2.4375F Then Throw New Exception(
            "Shot effects ignored a closed door")
        scene.Entities.RemoveAt(scene.Entities.Count - 1)

        ' With no firing, 16 steps of 0.1 s (1.6 s) give the enemy time to act. Player health must
        ' end at exactly 90, with a damage overlay and an enemy tracer showing.
        Dim combatSession = Fresh(map, scene)
        For frame = 1 To 16
            combatSession.Advance(0.1F)
        Next
        visible = combatSession.CapturePresentation()
        If combatSession.Health <> 90.0F OrElse visible.DamageOpacity <= 0F OrElse
            Not visible.WorldEffects.Any(Function(effect) effect.Kind = CombatEffectKind.EnemyTracer) Then Throw New Exception(
            "Enemy damage effects were absent")

        ' A completed encounter is a frozen snapshot and must discard transient shot effects.
        combatSession.RestorePlayerState(0.0F, Nothing, Nothing)
        ' Restoring the player at zero health ends the encounter, after which no world effect or
        ' muzzle flash may remain.
        If combatSession.CapturePresentation().WorldEffects.Count <> 0 OrElse
            combatSession.CapturePresentation().MuzzleFlash <> 0F Then Throw New Exception(
            "Terminal state retained frozen shot effects")

        ' This session is built directly, not through Fresh, because its controller takes the
        ' extra arguments 180 and 0. The resulting shot must create no surface impact at a map
        ' boundary that has no geometry.
        Dim rayTracingRuntime As New EngineRuntime
        scene.Entities(0).Components("WeaponComponent") = New WeaponComponent()
        rayTracingRuntime.CreateAndActivateWorld("Open boundary", scene)
        Dim rayTracingSession As New CombatSession(rayTracingRuntime, map, New GridPlayerController(map, 3.5F, 1.5F, 0, 180.0F, 0.0F))
        rayTracingSession.TryFire()
        If rayTracingSession.CapturePresentation().WorldEffects.Any(Function(effect) effect.Kind = CombatEffectKind.SurfaceImpact) Then Throw New Exception(
            "A map boundary without geometry produced a surface impact")

        ' With every duration at zero, neither a player shot nor an enemy shot may leave any cue
        ' above zero.
        Dim noVisibleEffects As New CombatPresentation(New CombatEffectsComponent With {
            .MuzzleFlashDuration = 0.0F, .TracerDuration = 0.0F, .ImpactDuration = 0.0F,
            .HitMarkerDuration = 0.0F, .DamageIndicatorDuration = 0.0F})
        noVisibleEffects.PlayerShot(Vector3.Zero, Vector3.One, True, True, False)
        noVisibleEffects.EnemyShot(Vector3.Zero, Vector3.One)
        If noVisibleEffects.Capture(False).WorldEffects.Count <> 0 OrElse noVisibleEffects.Capture(False).MuzzleFlash <> 0F OrElse
            noVisibleEffects.Capture(False).HitMarker <> 0F OrElse noVisibleEffects.Capture(False).DamageOpacity <> 0F Then Throw New Exception(
            "Zero effect durations did not disable cues")
        ' A hundred identical shots with 0.5 s durations must be capped at 64 world effects. The
        ' built meshes must not be empty, every value must be finite, and the total
        ' world-plus-overlay float count divided by 8 must stay at or below 12288.
        Dim burst As New CombatPresentation(effects)
        For shot = 1 To 100
            burst.PlayerShot(New Vector3(3.5F, 1.8F, 1.8F), New Vector3(3.5F, 1.8F, 3.0F), True, True, False)
        Next
        Dim burstFrame = burst.Capture(False)
        Dim burstMeshes = CombatEffectMeshBuilder.Build(burstFrame, controller.CreateCamera(), 800, 600)
        If burstFrame.WorldEffects.Count <> 64 OrElse burstMeshes.WorldVertices.Length = 0 OrElse
            burstMeshes.WorldVertices.Any(Function(number) Not Single.IsFinite(number)) OrElse
            (burstMeshes.WorldVertices.Length + burstMeshes.OverlayVertices.Length) / 8 > 12288 Then Throw New Exception(
            "Effect burst exceeded its bounded finite mesh budget")
        ' Advancing 3 s, well past the 0.5 s durations, must empty the burst.
        burst.Advance(3.0F)
        If burst.Capture(False).WorldEffects.Count <> 0 Then Throw New Exception("Effect burst did not clear")
        ' Each setting is out of range for Validate: a NaN or negative duration, a 3 s muzzle
        ' flash, full damage-indicator opacity, and zero tracer width or impact size.
        For Each invalid In {New CombatEffectsComponent With {.ImpactDuration = Single.NaN},
            New CombatEffectsComponent With {.TracerDuration = -1.0F},
            New CombatEffectsComponent With {.MuzzleFlashDuration = 3.0F},
            New CombatEffectsComponent With {.DamageIndicatorOpacity = 1.0F},
            New CombatEffectsComponent With {.TracerWidth = 0.0F},
            New CombatEffectsComponent With {.ImpactSize = 0.0F}}
            ' Only InvalidDataException is caught. The plain Exception thrown when Validate
            ' returns is not of that type, so it escapes and fails Run.
            Try
                invalid.Validate()
                Throw New Exception("Invalid combat effect settings were accepted")
            Catch ex As InvalidDataException
            End Try
        Next

        ' A confirmed kill has already won, so optional completion conditions and late fire stay ended.
        Dim [exit] = GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 3, 3.5F, 1.5F, 0)
        ' The exit, entity 3, sits on the player's own position and needs neither a key nor
        ' defeated enemies. After one shot and one 0.1 s step, the session must be complete with
        ' every cue cleared.
        [exit].Components("ExitComponent") = New ExitComponent With {.RequiredKey = "", .RequireEnemiesDefeated = False}
        scene.Entities.Add([exit])
        Dim completed = Fresh(map, scene)
        completed.TryFire()
        completed.Advance(0.1F)
        If Not completed.IsComplete OrElse completed.CapturePresentation().WorldEffects.Count <> 0 OrElse
            completed.CapturePresentation().HitMarker <> 0F OrElse completed.CapturePresentation().DamageOpacity <> 0F Then Throw New Exception(
            "Completion retained combat presentation")
        scene.Entities.RemoveAt(scene.Entities.Count - 1)

        ' Enabled = False replaces the authored settings. The shot must still succeed and hit
        ' entity 2 while producing no world effect or hit marker.
        player.Components("CombatEffectsComponent") = New CombatEffectsComponent With {.Enabled = False}
        Dim muted = Fresh(map, scene)
        If Not muted.TryFire() OrElse muted.LastHitEntity <> 2UL OrElse muted.CapturePresentation().WorldEffects.Count <> 0 OrElse
            muted.CapturePresentation().HitMarker <> 0F Then Throw New Exception(
            "Disabling effects changed combat or left cues visible")
    End Sub

    ''' <summary>
    ''' Builds a separate session from the scene's current contents. It gives the first entity, the
    ''' player spawn, a new WeaponComponent, activates a new runtime, and places the controller at
    ''' the player's spawn.
    ''' </summary>
    Private Function Fresh(map As GridMap, scene As Scene) As CombatSession
        Dim runtime As New EngineRuntime
        scene.Entities(0).Components("WeaponComponent") = New WeaponComponent()
        runtime.CreateAndActivateWorld("Effects fixture", scene)
        Return New CombatSession(runtime, map, New GridPlayerController(map, 3.5F, 1.5F, 0))
    End Function
End Module
