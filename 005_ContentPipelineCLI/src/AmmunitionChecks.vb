' Drives a CombatSession through a scripted ammunition scenario on a 5 by 5 floor grid and throws
' on the first wrong state. The scene holds a weapon-carrying spawn as entity 1 and a three-round
' ammo pickup as entity 2. Tick advances the session in 0.1 second steps, so cooldowns, reloads
' and pickups follow simulated time. After firing, reloading, pausing and collecting, the world is
' snapshotted into the scene and round-tripped through JSON. The remaining checks cover carrying
' rounds into a smaller magazine, rejection of bad weapon and pickup data, and defaults for weapon
' JSON without ammunition fields.
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid

Module AmmunitionChecks
    Public Sub Run()
        Dim grid As New GridMap(5, 5)
        Dim floor = grid.AddLayer("Floor")
        For row As Integer = 0 To 4
            For column As Integer = 0 To 4
                floor.SetCell(column, row, New Cell() With {
                    .Primitive = CellPrimitiveType.Cube})
            Next column
        Next row

        Dim ammoScene As New Scene("Ammunition")
        Dim weaponEntity = GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 2.5F, 2.5F, 0)
        ' A magazine of 2 of 2, with 3 in reserve capped at 4 and a 0.4 second reload, keeps every
        ' count below small enough to trace by hand.
        weaponEntity.Components("WeaponComponent") = New WeaponComponent With {
            .MagazineCapacity = 2, .MagazineAmmo = 2, .ReserveAmmo = 3,
            .MaximumReserveAmmo = 4, .ReloadDuration = 0.4F}
        ammoScene.Entities.Add(weaponEntity)
        Dim ammoEntity = GameplayAuthoring.CreateItem(GameplayItemKind.AmmoPickup, 2, 2.5F, 3.5F, 0)
        ammoEntity.Components("PickupComponent") = New PickupComponent With {
            .Kind = PickupKind.Ammo, .Amount = 3F}
        ammoScene.Entities.Add(ammoEntity)

        Dim engineRuntime As New EngineRuntime()
        engineRuntime.CreateAndActivateWorld("Ammo", ammoScene)
        Dim controller As New GridPlayerController(grid, 2.5F, 2.5F, 0, 0F, 0F, Nothing, Nothing)
        Dim combat As New CombatSession(engineRuntime, grid, controller, Nothing, Nothing)
        Dim activeWorld = engineRuntime.Worlds.ActiveWorld.World

        ' A full magazine refuses to reload, the first shot leaves 1 round, and an immediate
        ' second shot is refused by the cooldown without spending ammo.
        If combat.TryReload() OrElse Not combat.TryFire() _
            OrElse combat.MagazineAmmo <> 1 OrElse combat.TryFire() _
            OrElse combat.MagazineAmmo <> 1 Then
            Throw New Exception("Full-magazine reload or firing/cooldown ammunition is wrong")
        End If
        ' 0.3 seconds is enough for the cooldown to allow the second round.
        Tick(combat, 3)
        If Not combat.TryFire() OrElse combat.MagazineAmmo <> 0 Then
            Throw New Exception("Second round was not consumed")
        End If
        ' With the magazine empty, firing must fail, leave the 3 reserve rounds alone and prompt a
        ' reload.
        Tick(combat, 3)
        If combat.TryFire() OrElse combat.ShotsFired <> 2 OrElse
            combat.ReserveAmmo <> 3 OrElse Not combat.LastMessage.Contains("Reload") Then
            Throw New Exception("Empty weapon fired or consumed reserve rounds")
        End If
        If Not combat.TryReload() OrElse combat.TryReload() OrElse combat.TryFire() Then
            Throw New Exception("Reload accepted repetition or allowed firing")
        End If
        ' Ten paused ticks would be a full second, well past 0.4, so an unchanged ReloadRemaining
        ' shows that paused time is ignored.
        engineRuntime.IsPaused = True
        Tick(combat, 10)
        If combat.ReloadRemaining <> 0.4F OrElse combat.MagazineAmmo <> 0 OrElse combat.TryReload() Then
            Throw New Exception("Reload advanced during pause")
        End If
        engineRuntime.IsPaused = False
        ' 0.5 seconds completes the 0.4 second reload: 2 rounds move from the reserve, leaving 3 -
        ' 2 = 1.
        Tick(combat, 5)
        If combat.IsReloading OrElse combat.MagazineAmmo <> 2 OrElse
            combat.ReserveAmmo <> 1 OrElse combat.ShotsFired <> 2 Then
            Throw New Exception("Reload did not conserve ammunition")
        End If

        ' Emptying the magazine again and reloading with 1 round in reserve loads only that round,
        ' leaving magazine 1 and reserve 0.
        combat.TryFire()
        Tick(combat, 3)
        combat.TryFire()
        Tick(combat, 3)
        combat.TryReload()
        Tick(combat, 5)
        If combat.MagazineAmmo <> 1 OrElse combat.ReserveAmmo <> 0 Then
            Throw New Exception("Partial reload did not use the last reserve round")
        End If
        ' After the last shot, magazine and reserve are both 0, so neither firing nor reloading
        ' may start.
        combat.TryFire()
        Tick(combat, 3)
        If combat.TryFire() OrElse combat.TryReload() OrElse combat.IsReloading Then
            Throw New Exception("An exhausted weapon fired or reloaded")
        End If

        ' A full reserve leaves pickup ammunition untouched.
        combat.RestoreAmmunition(New WeaponAmmunition(0, 4))
        ' The later transfer checks expect the pickup to pay out without further movement, so
        ' these two steps must leave the controller in collection range.
        controller.StepMovement(1F, 0F, 0F, 0F, 0.1F, False)
        Tick(combat, 1)
        controller.StepMovement(1F, 0F, 0F, 0F, 0.1F, False)
        Tick(combat, 1)
        Dim pickup = activeWorld.GetComponent(Of PickupComponent)(New [Entity](2))
        If pickup.Collected OrElse pickup.Amount <> 3F Then
            Throw New Exception("Full reserve consumed an ammo pickup")
        End If
        ' Free reserve space; the following ticks transfer rounds and the
        ' pickup keeps its remainder.
        combat.TryReload()
        Tick(combat, 6)
        If combat.ReserveAmmo <> 4 OrElse pickup.Collected OrElse pickup.Amount <> 1F Then
            Throw New Exception("Partial ammo collection discarded excess rounds")
        End If
        ' A reserve of 3 leaves room for exactly the pickup's last round, so the reserve reaches
        ' 4, the pickup is marked collected and its visual disappears.
        combat.RestoreAmmunition(New WeaponAmmunition(1, 3))
        Tick(combat, 1)
        If Not pickup.Collected OrElse combat.ReserveAmmo <> 4 _
            OrElse combat.GetActorVisuals().Length <> 0 Then
            Throw New Exception("Ammo pickup was not consumed once and hidden")
        End If

        ' Snapshot copies live component state into the scene before serialization, so the staged
        ' world must show magazine 1, reserve 4 and the collected pickup.
        SceneEcsBridge.Snapshot(activeWorld, ammoScene)
        Dim staging As New World()
        SceneEcsBridge.Instantiate(staging, SceneSerializer.Deserialize(
            JsonSerializer.Serialize(ammoScene)))
        Dim weapon = staging.GetComponent(Of WeaponComponent)(New [Entity](1))
        If weapon.MagazineAmmo <> 1 OrElse weapon.ReserveAmmo <> 4 OrElse
            Not staging.GetComponent(Of PickupComponent)(New [Entity](2)).Collected Then
            Throw New Exception("Ammo snapshot roundtrip lost state")
        End If

        ' Five carried rounds exceed capacity 2; the extra 3 must land in the reserve instead of
        ' being dropped.
        combat.RestoreAmmunition(New WeaponAmmunition(5, 0))
        If combat.MagazineAmmo <> 2 OrElse combat.ReserveAmmo <> 3 Then
            Throw New Exception("Smaller destination magazine discarded carried overflow")
        End If

        ' Each component breaks one rule: 13 loaded rounds, zero capacity, a negative reserve, a
        ' zero reserve cap, and a NaN reload time.
        For Each invalid In New WeaponComponent() {
            New WeaponComponent With {.MagazineAmmo = 13},
            New WeaponComponent With {.MagazineCapacity = 0},
            New WeaponComponent With {.ReserveAmmo = -1},
            New WeaponComponent With {.MaximumReserveAmmo = 0},
            New WeaponComponent With {.ReloadDuration = Single.NaN}}
            MustReject(Sub() invalid.Validate())
        Next invalid
        Dim fractionalPickup As New PickupComponent With {
            .Kind = PickupKind.Ammo, .Amount = 1.5F}
        Dim emptyPickup As New PickupComponent With {
            .Kind = PickupKind.Ammo, .Amount = 0F}
        MustReject(Sub() fractionalPickup.Validate())
        MustReject(Sub() emptyPickup.Validate())
        ' JSON with only Damage, Range and ShotInterval must come out with 12 loaded and 36
        ' reserve rounds after Validate.
        Dim legacy = JsonSerializer.Deserialize(Of WeaponComponent)(
            "{""Damage"":25,""Range"":20,""ShotInterval"":0.25}")
        legacy.Validate()
        If legacy.MagazineAmmo <> 12 OrElse legacy.ReserveAmmo <> 36 Then
            Throw New Exception("Existing weapon data did not receive ammunition defaults")
        End If
    End Sub

    ''' <summary>
    ''' Each step is 0.1 seconds, so Tick(combat, 3) advances 0.3 seconds.
    ''' </summary>
    Private Sub Tick(combat As CombatSession, count As Integer)
        For step1 As Integer = 1 To count
            combat.Advance(0.1F)
        Next step1
    End Sub

    ''' <summary>
    ''' Only InvalidDataException counts as rejection; the plain Exception thrown when the action
    ''' succeeds is not caught and fails the run.
    ''' </summary>
    Private Sub MustReject(action As Action)
        Try
            action()
            Throw New Exception("Invalid ammunition data was accepted")
        Catch ex As IO.InvalidDataException
        End Try
    End Sub
End Module
