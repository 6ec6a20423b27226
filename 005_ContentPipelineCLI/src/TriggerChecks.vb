' Runs a fixed series of self-checks on event subscriptions, pressure plates, trigger-linked doors
' and saved progress, stopping at the first failed expectation with an exception. Most checks
' build a small scene over a shared 10x10 grid with Scene and Map and start it with Start. They
' then drive the player and combat session one fixed tick at a time with Move while collecting
' TriggerOverlapEvent publications. Entity ids are fixed when the scene is built: 1 is the player
' spawn, 2 the plate and 3 the door, with higher ids for extras, so components are looked up by
' id. The last check writes a temporary project and progress file to disk and deletes them
' afterward.
Imports System.IO
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Events
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid

Friend Module TriggerChecks

    ''' <summary>
    ''' One tick of one sixtieth of a second, so Move(…, 48) drives 0.8 seconds of input and the 0.1
    ''' second advances below span six ticks' worth of time.
    ''' </summary>
    Private Const StepTime As Single = 1.0F / 60.0F

    ''' <summary>
    ''' Each check creates its own bus or runtime, so none relies on state left by an earlier one.
    ''' Because Require throws, the first failure skips every later check.
    ''' </summary>
    Public Sub Run()
        TestSubscriptions()
        TestPlayerAndDoor()
        TestDoorCargoSafety()
        TestFiltersAndRemoval()
        TestCrossing()
        TestProgress()
    End Sub

    ''' <summary>
    ''' All failures from this module carry the "Triggers:" prefix. Nothing is logged on success.
    ''' </summary>
    Private Sub Require(condition As Boolean, message As String)
        If Not condition Then Throw New Exception("Triggers: " & message)
    End Sub

    ''' <summary>
    ''' 10x10 grid with three layers. Every cell of layer 0 is a wall with no flags, while layers 1
    ''' and 2 get walls only on the border ring, flagged Blocked.
    ''' </summary>
    Private Function Map() As GridMap
        Dim grid As New GridMap(10, 10)
        For level As Integer = 0 To 2
            Dim layer = grid.AddLayer("Course " & level)
            For y As Integer = 0 To 9
                For x As Integer = 0 To 9
                    ' Only layer 0 is filled completely. Layers 1 and 2 get cubes only where x or
                    ' y is 0 or 9, which leaves the interior cells 1 to 8 open on those layers.
                    If level = 0 OrElse x = 0 OrElse y = 0 OrElse x = 9 OrElse y = 9 Then layer.SetCell(x, y, New Cell() With {.Primitive = CellPrimitiveType.Cube, .Flags = If(level = 0, CellFlags.None, CellFlags.Blocked)})
                Next
            Next
        Next
        Return grid
    End Function

    ''' <summary>
    ''' Entities are added in the order spawn, plate, door. Later checks rely on this order when
    ''' they reach the plate through Entities(1) and the door through Entities(2). All three share x
    ''' = 2.5, so walking in +Y from y 1.5 crosses the plate at 3.5 and then the door at 4.25.
    ''' </summary>
    Private Function Scene(Optional mode As TriggerMode = TriggerMode.HoldOpen) As Scene
        Dim s As New Scene("Trigger checks")
        s.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1UI, 2.5F, 1.5F, 0))
        Dim plate = GameplayAuthoring.CreateItem(GameplayItemKind.PressurePlate, 2UI, 2.5F, 3.5F, 0)
        ' This replaces the authored component so the plate links to door 3 with the requested
        ' mode, which is HoldOpen unless the caller passes another.
        plate.Components("TriggerVolumeComponent") = New TriggerVolumeComponent With {.DoorId = 3UI, .Mode = mode}
        s.Entities.Add(plate)
        Dim door = GameplayAuthoring.CreateItem(GameplayItemKind.Door, 3UI, 2.5F, 4.25F, 0)
        ' Trigger activation is what lets TestPlayerAndDoor require that the door stays shut while
        ' the player is merely nearby.
        door.Components("DoorComponent") = New DoorComponent With {.Activation = DoorActivation.Trigger}
        s.Entities.Add(door)
        Return s
    End Function

    ''' <summary>
    ''' Passing no grid uses a fresh Map. The player controller starts at the same coordinates as
    ''' spawn entity 1. TestFiltersAndRemoval expects a bad door link to surface from this call as
    ''' InvalidDataException.
    ''' </summary>
    Private Function Start(levelScene As Scene, Optional grid As GridMap = Nothing) As GameLevelRun
        If grid Is Nothing Then grid = Map()
        Dim engine As New EngineRuntime()
        engine.CreateAndActivateWorld("Triggers", levelScene)
        GameplayPlacement.ValidateActors(grid, levelScene, engine.Worlds.ActiveWorld.World, 0UI)
        Dim player As New GridPlayerController(grid, 2.5F, 1.5F, 0, 0F, 0F, Nothing, Nothing)
        Return New GameLevelRun(New PackagedLevel(levelScene, grid, Nothing, Nothing), engine, player, New CombatSession(engine, grid, player, Nothing, Nothing))
    End Function

    ''' <summary>
    ''' On each tick the player moves first and combat advances second, so triggers always evaluate
    ''' the position reached on that tick.
    ''' </summary>
    Private Sub Move(levelRun As GameLevelRun, forward As Single, strafe As Single, steps As Integer)
        For i As Integer = 1 To steps
            levelRun.Player.StepMovement(forward, strafe, 0F, 0F, StepTime, False)
            levelRun.Combat.Advance(StepTime)
        Next
    End Sub

    ''' <summary>
    ''' The same delegate is subscribed twice and yields two tokens. Disposing the first token twice
    ''' must be harmless and must leave the duplicate active, so 1 is recorded once. Once the
    ''' duplicate is disposed, 2 is not recorded, which gives {1}.
    ''' </summary>
    Private Sub TestSubscriptions()
        Dim bus As New EventBus()
        Dim seen As New List(Of Integer)()
        Dim firstHandler As Action(Of Integer) = AddressOf seen.Add
        Dim first = bus.Subscribe(Of Integer)(firstHandler)
        Dim duplicate = bus.Subscribe(Of Integer)(firstHandler)
        first.Dispose()
        first.Dispose()
        bus.Publish(Of Integer)(1)
        duplicate.Dispose()
        bus.Publish(Of Integer)(2)
        Require(seen.SequenceEqual(New Integer() {1}), "Disposed or duplicate subscriptions leaked")

        seen.Clear()
        ' The later subscription is assigned before publishing 3. The first handler runs first and
        ' disposes it, so the later handler must not run even within that same publish. The nested
        ' publish of 4 reaches only the first handler, which gives {3, 4} with no 30 or 40.
        Dim later As IDisposable = Nothing
        Using bus.Subscribe(Of Integer)(Sub(value As Integer)
                                            seen.Add(value)
                                            ' This runs again during the nested publish of 4, so
                                            ' Dispose must tolerate being called a second time.
                                            later.Dispose()
                                            If value = 3 Then
                                                bus.Publish(Of Integer)(4)
                                            End If
                                        End Sub)
            later = bus.Subscribe(Of Integer)(Sub(value As Integer) seen.Add(value * 10))
            bus.Publish(Of Integer)(3)
        End Using
        Require(seen.SequenceEqual(New Integer() {3, 4}), "Reentrant publication/unsubscribe did not use a safe ordered snapshot")
    End Sub

    Private Sub TestPlayerAndDoor()
        Using levelRun = Start(Scene())
            Dim activeWorld = levelRun.Runtime.Worlds.ActiveWorld.World
            Dim door = activeWorld.GetComponent(Of DoorComponent)(New Entity(3UI))
            Dim events As New List(Of TriggerOverlapEvent)()
            Using activeWorld.Events.Subscribe(Of TriggerOverlapEvent)(Sub(evt As TriggerOverlapEvent) events.Add(evt))

                ' At spawn, y 1.5 is two units short of the plate, so one tick must produce no
                ' events and leave the door closed.
                levelRun.Combat.Advance(StepTime)
                Require(events.Count = 0 AndAlso Not door.IsOpen, "A trigger door opened by proximity")
                Move(levelRun, 1.0F, 0, 48)
                ' Exactly one Enter is required, but only at least one Stay, because the number of
                ' ticks spent on the plate depends on movement speed.
                Require(door.IsOpen AndAlso events.Where(Function(evt) evt.Phase = TriggerPhase.Enter).Count() = 1 AndAlso events.Any(Function(evt) evt.Phase = TriggerPhase.Stay), "Player did not enter/stay in the plate")

                Dim count = events.Count
                ' While paused, a 0.1 second advance must publish nothing, so the event count must
                ' stay unchanged.
                levelRun.Runtime.IsPaused = True
                levelRun.Combat.Advance(0.1F)
                Require(events.Count = count, "Paused triggers kept publishing")
                levelRun.Runtime.IsPaused = False
                ' After 18 more ticks the player has left the plate (occupancy 0) but is past y
                ' 4.2, near the door at 4.25. The door must still be open and must not close onto
                ' the player.
                Move(levelRun, 1.0F, 0, 18)
                Require(DirectCast(levelRun.Player, GridBodyController).Y > 4.2F AndAlso door.IsOpen AndAlso activeWorld.GetComponent(Of TriggerStateComponent)(New Entity(2UI)).OccupantCount = 0, "Door closed across its departing player")
                ' After 14 further ticks the player is past 4.7, the door must be shut, and only
                ' one Exit may have been published.
                Move(levelRun, 1.0F, 0, 14)
                Require(DirectCast(levelRun.Player, GridBodyController).Y > 4.7F AndAlso Not door.IsOpen AndAlso events.Where(Function(evt) evt.Phase = TriggerPhase.[Exit]).Count() = 1, "Door failed to close when clear")

                Dim hits As New List(Of PhysicsActor)()
                ' A one-unit box at the player's position with feet 0.5 must report only the
                ' player, id 1, and nothing for the plate, door or walls.
                levelRun.Combat.PhysicsQueries.QueryActors(New ActorBody With {.X = DirectCast(levelRun.Player, GridBodyController).X, .Y = DirectCast(levelRun.Player, GridBodyController).Y, .Feet = 0.5F, .Width = 1.0F, .Depth = 1.0F, .Height = 1.0F}, PhysicsActorKind.All, hits)
                Require(hits.Count = 1 AndAlso hits(0).Entity.Id = 1UL AndAlso hits(0).Kind = PhysicsActorKind.Player, "Actor query returned a sensor/door/terrain or missed the player")
                ' The same box raised to feet 3.5 must find nothing. Because hits is reused, this
                ' also requires QueryActors to start from an empty list.
                levelRun.Combat.PhysicsQueries.QueryActors(New ActorBody With {.X = DirectCast(levelRun.Player, GridBodyController).X, .Y = DirectCast(levelRun.Player, GridBodyController).Y, .Feet = 3.5F, .Width = 1.0F, .Depth = 1.0F, .Height = 1.0F}, PhysicsActorKind.All, hits)
                Require(hits.Count = 0, "A query leaked onto another floor")
            End Using
        End Using
    End Sub

    Private Sub TestDoorCargoSafety()
        Dim layout = Scene()
        ' The plate becomes crates-only, and crate 4 starts right on it at (2.5, 3.5), so the
        ' player has to push the crate off the plate toward the door.
        DirectCast(DirectCast(layout.Entities(1).Components, Dictionary(Of String, Object))("TriggerVolumeComponent"), TriggerVolumeComponent).Actors = TriggerActors.Crates
        layout.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PhysicsCrate, 4UI, 2.5F, 3.5F, 0))
        Using levelRun = Start(layout)
            Dim activeWorld = levelRun.Runtime.Worlds.ActiveWorld.World
            Dim door = activeWorld.GetComponent(Of DoorComponent)(New Entity(3UI))
            Dim crate = activeWorld.GetComponent(Of TransformComponent)(New Entity(4UI))
            Dim released = False
            ' The loop runs up to 240 ticks, which is four seconds, and stops once the crate
            ' reaches y 4.4. The door must then still be open with zero plate occupants, so it
            ' does not close onto the crate.
            For tick As Integer = 1 To 240
                Move(levelRun, 1.0F, 0, 1)
                If crate.Py >= 4.4F Then
                    released = True
                    Exit For
                End If
            Next
            Require(released AndAlso activeWorld.GetComponent(Of TriggerStateComponent)(New Entity(2UI)).OccupantCount = 0 AndAlso door.IsOpen, "Door closed across the crate after it released the plate")
            ' The loop runs up to 180 more ticks until the player passes y 5. Both player and
            ' crate must then be beyond 5, with the door closed behind them.
            For tick As Integer = 1 To 180
                Move(levelRun, 1.0F, 0, 1)
                If DirectCast(levelRun.Player, GridBodyController).Y > 5.0F Then Exit For
            Next
            Require(DirectCast(levelRun.Player, GridBodyController).Y > 5.0F AndAlso crate.Py > 5.0F AndAlso Not door.IsOpen, "Cargo/player could not clear the held doorway safely")
        End Using
    End Sub

    Private Sub TestFiltersAndRemoval()
        Dim layout = Scene()
        ' Plate 4 is crates-only, links to the same door 3 and starts occupied by crate 5. Plate 7
        ' accepts any actor, has no door and sits under the immobile enemy 6.
        Dim itemPlate = GameplayAuthoring.CreateItem(GameplayItemKind.PressurePlate, 4UI, 5.5F, 3.5F, 0)
        itemPlate.Components("TriggerVolumeComponent") = New TriggerVolumeComponent With {.DoorId = 3UI, .Actors = TriggerActors.Crates}
        layout.Entities.Add(itemPlate)
        layout.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.PhysicsCrate, 5UI, 5.5F, 3.5F, 0))
        Dim sentry = GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 6UI, 7.5F, 3.5F, 0)
        sentry.Components("EnemyComponent") = New EnemyComponent With {.CanMove = False, .AttackRange = 0.5F}
        layout.Entities.Add(sentry)
        Dim mobPlate = GameplayAuthoring.CreateItem(GameplayItemKind.PressurePlate, 7UI, 7.5F, 3.5F, 0)
        mobPlate.Components("TriggerVolumeComponent") = New TriggerVolumeComponent With {.Actors = TriggerActors.AnyActor}
        layout.Entities.Add(mobPlate)

        Using levelRun = Start(layout)
            Dim activeWorld = levelRun.Runtime.Worlds.ActiveWorld.World
            Dim events As New List(Of TriggerOverlapEvent)()
            Using activeWorld.Events.Subscribe(Of TriggerOverlapEvent)(Sub(evt As TriggerOverlapEvent) events.Add(evt))
                levelRun.Combat.Advance(StepTime)
                ' On the first tick, player plate 2 is empty. The only events allowed are exactly
                ' (4, 5) followed by (7, 6), which checks both the actor filters and a stable
                ' event order.
                Require(events.Select(Function(evt) (evt.Trigger.Id, evt.Other.Id)).SequenceEqual(New (UInteger, UInteger)() {(4UI, 5UI), (7UI, 6UI)}), "Actor filtering or deterministic event order is wrong")
                Move(levelRun, 1.0F, 0, 48)
                ' This walks onto plate 2 and back off. Door 3 must stay open because plate 4
                ' still holds crate 5.
                Move(levelRun, -1.0F, 0, 48)
                Require(activeWorld.GetComponent(Of DoorComponent)(New Entity(3UI)).IsOpen, "Releasing one plate ignored another occupied plate")
                ' Removing the crate and zeroing the enemy's health must each end an overlap on
                ' the next tick. That gives two Exit events, and the door closes because no linked
                ' plate is occupied.
                activeWorld.RemoveEntity(New Entity(5UI))
                activeWorld.GetComponent(Of HealthComponent)(New Entity(6UI)).Current = 0.0F
                events.Clear()
                levelRun.Combat.Advance(StepTime)
                Require(events.Count = 2 AndAlso events.All(Function(evt) evt.Phase = TriggerPhase.[Exit]) AndAlso Not activeWorld.GetComponent(Of DoorComponent)(New Entity(3UI)).IsOpen, "Removed bodies/dead enemies retained overlaps or door activation")
                Move(levelRun, 1.0F, 0, 48)
                events.Clear()
                ' With the player back on plate 2, removing its volume component must produce one
                ' Exit, and the following tick must produce none.
                activeWorld.RemoveComponent(Of TriggerVolumeComponent)(New Entity(2UI))
                levelRun.Combat.Advance(StepTime)
                Require(events.Count = 1 AndAlso events(0).Phase = TriggerPhase.[Exit], "Removing a volume did not end its overlap")
                events.Clear()
                levelRun.Combat.Advance(StepTime)
                Require(events.Count = 0, "Removed volume repeatedly emitted exit")
            End Using
        End Using

        Dim deep = Scene()
        ' No entity has id 999, so Start must throw InvalidDataException. Only that type is
        ' caught, so any other exception, or the "accepted" exception thrown just below, still
        ' fails the run.
        DirectCast(DirectCast(deep.Entities(1).Components, Dictionary(Of String, Object))("TriggerVolumeComponent"), TriggerVolumeComponent).DoorId = 999UI
        Try
            Using Start(deep)
            End Using
            Throw New Exception("A missing door link was accepted")
        Catch ex As InvalidDataException
        End Try

        ' The two boxes have width 1 and X values exactly one apart, so they meet along an edge
        ' without sharing any area. Overlaps must report false for this contact.
        Dim button As New ActorBody With {.X = 2.0F, .Y = 2.0F, .Feet = 0.5F, .Width = 1.0F, .Depth = 1.0F, .Height = 0.3F}
        Dim doorway As New ActorBody With {.X = 3.0F, .Y = 2.0F, .Feet = 0.5F, .Width = 1.0F, .Depth = 1.0F, .Height = 1.0F}
        Require(Not TriggerGeometry.Overlaps(button, doorway), "Touching edges count as overlap")
    End Sub

    Private Sub TestCrossing()
        Dim layout = Scene(TriggerMode.OpenOnce)
        ' The plate depth is cut to 0.25, and the door is moved to (6.5, 4.5), off the player's
        ' path, by replacing its transform with raw px/py/pz values.
        DirectCast(DirectCast(layout.Entities(1).Components, Dictionary(Of String, Object))("TriggerVolumeComponent"), TriggerVolumeComponent).Depth = 0.25F
        DirectCast(layout.Entities(2).Components, Dictionary(Of String, Object))("TransformComponent") =
            New Dictionary(Of String, Object) From {{"px", 6.5F}, {"py", 4.5F}, {"pz", 0}}
        Using levelRun = Start(layout)
            Dim activeWorld = levelRun.Runtime.Worlds.ActiveWorld.World
            Dim events As New List(Of TriggerOverlapEvent)()
            Using activeWorld.Events.Subscribe(Of TriggerOverlapEvent)(Sub(evt As TriggerOverlapEvent) events.Add(evt))
                ' For 72 ticks (1.2 seconds) only the player moves and triggers are not updated. A
                ' single 0.1 advance must then still report Enter before Exit for a plate the
                ' player has already crossed.
                For i As Integer = 1 To 72
                    levelRun.Player.StepMovement(1.0F, 0F, 0F, 0F, StepTime, False)
                Next
                levelRun.Combat.Advance(0.1F)
                Require(events.Select(Function(evt) evt.Phase).SequenceEqual(New TriggerPhase() {TriggerPhase.Enter, TriggerPhase.[Exit]}), "A fast crossing skipped the sensor or produced out-of-order events")
                ' Under OpenOnce the plate must stay latched and the door open even though the
                ' player has left it.
                Require(activeWorld.GetComponent(Of TriggerStateComponent)(New Entity(2UI)).Latched AndAlso activeWorld.GetComponent(Of DoorComponent)(New Entity(3UI)).IsOpen, "One-shot activation did not latch after crossing")
            End Using
        End Using
    End Sub

    Private Sub TestProgress()
        ' A GUID-named directory under the temp path keeps runs apart. The outer Finally deletes
        ' it recursively.
        Dim root = Path.Combine(Path.GetTempPath(), "cr_triggers_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = GameProjectSession.Create(Path.Combine(root, "Game.crproject"), "Pressure plates")
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
            Dim level = session.Documents(session.Project.Levels(0).Id)
            level.Map = Map()
            level.Scene = Scene(TriggerMode.OpenOnce)
            ' Checkpoint 4 sits at the plate's position, so walking onto the plate also captures a
            ' checkpoint.
            level.Scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Checkpoint, 4UI, 2.5F, 3.5F, 0))
            Dim project = GameProjectBuilder.Build(session, Nothing)
            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", project)
            Try
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    Move(campaign.Current, 1.0F, 0, 48)
                    Require(campaign.HasCheckpoint, "Plate checkpoint was not captured")
                    ' The same key string is passed to CaptureProgress, LoadProgress and
                    ' ValidateProgress.
                    Dim unlockKey = New String("c"c, 64)
                    Dim progress = campaign.CaptureProgress(unlockKey)
                    Dim progressPath = Path.Combine(root, "progress.json")
                    GameProgressStore.Write(progressPath, progress, False)
                    Using continued = GameCampaign.Open(vfs, "proj", Nothing)
                        continued.LoadProgress(progressPath, unlockKey)
                        ' The runtime is unpaused explicitly before advancing, because a paused
                        ' advance updates no triggers, as TestPlayerAndDoor shows.
                        continued.Current.Runtime.IsPaused = False
                        continued.Current.Combat.Advance(StepTime)
                        Dim continuedWorld = continued.Current.Runtime.Worlds.ActiveWorld.World
                        ' After continuing, the latch must survive. Occupancy must be rebuilt to 1
                        ' from the restored player standing on the plate, and the door must be
                        ' open.
                        Require(continuedWorld.GetComponent(Of TriggerStateComponent)(New Entity(2UI)).Latched AndAlso continuedWorld.GetComponent(Of TriggerStateComponent)(New Entity(2UI)).OccupantCount = 1 AndAlso continuedWorld.GetComponent(Of DoorComponent)(New Entity(3UI)).IsOpen, "Continue lost the latch or failed to rebuild occupancy")
                        ' Restarting from the level entry must discard the plate latch and the
                        ' open door, unlike continuing from the checkpoint.
                        continued.RestartFromEntry()
                        Require(Not continued.Current.Runtime.Worlds.ActiveWorld.World.GetComponent(Of TriggerStateComponent)(New Entity(2UI)).Latched AndAlso Not continued.Current.Runtime.Worlds.ActiveWorld.World.GetComponent(Of DoorComponent)(New Entity(3UI)).IsOpen, "Entry restart retained a plate latch/open door")
                    End Using
                    ' The saved checkpoint scene goes through a world so the plate's DoorId can be
                    ' set to 0. It is then snapshotted and reserialized into the progress, and
                    ' ValidateProgress must reject it with InvalidDataException.
                    Dim forged = SceneSerializer.Deserialize(progress.Checkpoint.SceneJson)
                    Dim forgedWorld As New World()
                    SceneEcsBridge.Instantiate(forgedWorld, forged)
                    forgedWorld.GetComponent(Of TriggerVolumeComponent)(New Entity(2UI)).DoorId = 0UI
                    SceneEcsBridge.Snapshot(forgedWorld, forged)
                    progress.Checkpoint.SceneJson = System.Text.Json.JsonSerializer.Serialize(forged)
                    Try
                        campaign.ValidateProgress(progress, unlockKey)
                        Throw New Exception("A forged trigger link was accepted")
                    Catch ex As InvalidDataException
                    End Try
                End Using
            Finally
                ' The mount is released even when a check throws, before the outer Finally removes
                ' the directory.
                vfs.Unmount("proj")
            End Try
        Finally
            If Directory.Exists(root) Then Directory.Delete(root, True)
        End Try
    End Sub
End Module
