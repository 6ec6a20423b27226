' Runs a Lua script, through MoonSharp, for each entity that has an enabled ScriptComponent, and
' calls its lifecycle callbacks (on_start, on_update, on_signal, on_trigger_*, on_reload, on_stop)
' under per-callback instruction limits and a per-frame callback budget. Each callback runs
' against a fresh ScriptTransaction. The `game` API functions record their edits there, and
' Execute applies those edits only after the Lua code finishes and its `state` table passes
' validation. Script-to-script signals go through an in-memory queue that is mirrored into each
' sender's ScriptStateComponent, so the constructor can rebuild undelivered signals. Advance,
' Reload, ExecuteConsole, Dispose and the overlap handler must all run on the thread that
' constructed the runtime.
Imports System.IO
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Logging
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid
Imports MoonSharp.Interpreter
Namespace Core.Scripting
Public NotInheritable Class ScriptRuntime : Implements IDisposable
    ''' <summary>
    ''' Used as the coroutine AutoYieldCounter. A callback that has not finished after this many
    ''' instructions yields, and Execute treats that as a failure.
    ''' </summary>
    Public Const InstructionsPerCallback = 10000
    ''' <summary>
    ''' _remaining is reset to this value by Advance, by Reload for each instance, by ExecuteConsole
    ''' and by Dispose. Each Execute uses one unit, and once the budget reaches zero any further
    ''' Execute throws.
    ''' </summary>
    Public Const CallbacksPerFrame = 256
    ''' <summary>
    ''' Runtime record for one scripted entity or for the console. Failed stops all further
    ''' callbacks until a reload. Started gates the gameplay commands.
    ''' </summary>
    Private NotInheritable Class Instance
        Public Entity As Entity
        Public Settings As ScriptComponent
        Public Vm As Script
        Public Failed As Boolean
        Public Started As Boolean
        ''' <summary>
        ''' Doors holds committed door requests, which WantsDoorOpen reads. PendingDoors holds the
        ''' requests made during the current callback, and they move into Doors only when Execute
        ''' commits.
        ''' </summary>
        Public ReadOnly Doors As New Dictionary(Of UInteger, Boolean)
        Public ReadOnly PendingDoors As New Dictionary(Of UInteger, Boolean)
        ''' <summary>
        ''' Set only while Execute is running a callback. Transaction() relies on this to reject
        ''' gameplay commands made outside a callback.
        ''' </summary>
        Public Transaction As ScriptTransaction
        ''' <summary>
        ''' Marks the console instance. Its `state` table is never written back to a world
        ''' component, and print output is collected in Output.
        ''' </summary>
        Public Console As Boolean
        Public Output As Text.StringBuilder
    End Class

    ''' <summary>
    ''' Converts a scalar signal value into JSON so it can be persisted. Any other type, including
    ''' nil, becomes JSON null.
    ''' </summary>
    Private Shared Function SaveSignalValue(value As DynValue) As JsonElement
        Select Case value.Type
            Case DataType.Number : Return JsonSerializer.SerializeToElement(value.Number)
            Case DataType.String : Return JsonSerializer.SerializeToElement(value.String)
            Case DataType.Boolean : Return JsonSerializer.SerializeToElement(value.Boolean)
            Case Else : Return JsonSerializer.SerializeToElement(CObj(Nothing))
        End Select
    End Function

    ''' <summary>
    ''' Inverse of SaveSignalValue. Numbers always come back as doubles, and null or any other kind
    ''' becomes nil. For example, a Lua 3 is stored as JSON 3 and returns as 3.0.
    ''' </summary>
    Private Shared Function SignalValue(value As JsonElement) As DynValue
        Select Case value.ValueKind
            Case JsonValueKind.Number : Return DynValue.NewNumber(value.GetDouble())
            Case JsonValueKind.String : Return DynValue.NewString(value.GetString())
            Case JsonValueKind.True, JsonValueKind.False : Return DynValue.NewBoolean(value.GetBoolean())
            Case Else : Return DynValue.Nil
        End Select
    End Function
    Private ReadOnly _world As ECS.World
    Private ReadOnly _sources As Dictionary(Of String, String)
    Private ReadOnly _player As GridPlayerController
    Private ReadOnly _playerId As UInteger
    Private ReadOnly _map As GridMap
    Private ReadOnly _animations As EntityAnimationSystem
    ''' <summary>
    ''' Signals wait here in FIFO order until Advance delivers them. _signalSequence holds the last
    ''' sequence number that was assigned.
    ''' </summary>
    Private ReadOnly _signals As New Queue(Of ScriptSignal)()
    Private _signalSequence As Long
    ''' <summary>
    ''' Optional gate. Advance checks it before starting and again between callbacks, so a callback
    ''' that makes it return false stops the rest of the frame.
    ''' </summary>
    Public Property CanRun As Func(Of Boolean)
    ''' <summary>
    ''' Sorted by entity id, so stopping and iteration always follow ascending id order.
    ''' </summary>
    Private ReadOnly _instances As New SortedDictionary(Of UInteger, Instance)()
    Private ReadOnly _subscription As IDisposable
    ''' <summary>
    ''' Maps each unique, non-empty scene entity name to its id. This backs game.find.
    ''' </summary>
    Private ReadOnly _names As Dictionary(Of String, UInteger)
    ''' <summary>
    ''' Holds at most the 32 most recent diagnostics. Report drops the oldest entry when a new one
    ''' arrives.
    ''' </summary>
    Private ReadOnly _messages As New Queue(Of String)()
    ''' <summary>
    ''' Captured at construction. EnsureOwner compares every public entry point against it.
    ''' </summary>
    Private ReadOnly _ownerThread As Integer = Environment.CurrentManagedThreadId
    Private _remaining As Integer
    Private _disposed As Boolean
    ''' <summary>
    ''' Created lazily by ExecuteConsole and kept between snippets, so globals defined in the
    ''' console persist.
    ''' </summary>
    Private _console As Instance

    Public Event Diagnostic(message As String)
    Public Event ChangesCommitted(changes As ScriptChanges)
    ''' <summary>
    ''' Returns a copy, oldest first, so callers cannot change the ring.
    ''' </summary>
    Public ReadOnly Property Diagnostics As String()
        Get
            Return _messages.ToArray()
        End Get
    End Property

    ''' <summary>
    ''' Adds the gameplay functions to the `game` table. Most of them go through
    ''' Transaction(instance), which throws until Started is true. That means calling them from a
    ''' chunk's top-level code fails the load. Argument helpers throw ScriptRuntimeException, which
    ''' reaches the script as a Lua error.
    ''' </summary>
    Private Sub BindGeneral(instance As Instance, api As Table)
        api.Set("play_animation", DynValue.NewCallback(Function(context, args)
                                                           ' The loop flag defaults to true when omitted. Speed
                                                           ' defaults to 1.0 and, when given, must be positive.
                                                           Transaction(instance).PlayAnimation(ParseEntity(args(0)), TextArgument(args(1), 64), args(2).IsNil() OrElse BooleanArgument(args(2)), If(args(3).IsNil(), 1.0F, NumberArgument(args(3), True)))
                                                           Return DynValue.Nil
                                                       End Function))
        ' Registers pause_animation, resume_animation and reset_animation. Each closure captures
        ' its own copy of the state word.
        For Each state In {"pause", "resume", "reset"}
            Dim name = state
            api.Set(name & "_animation", DynValue.NewCallback(Function(context, args)
                                                                  Transaction(instance).AnimationPlayback(ParseEntity(args(0)), name)
                                                                  Return DynValue.Nil
                                                              End Function))
        Next
        api.Set("ref", DynValue.NewCallback(Function(context, args)
                                                Dim targetId As UInteger
                                                ' Returns nil when the binding name is unknown, is
                                                ' bound to 0, or names an entity without a
                                                ' TransformComponent. This keeps stale bindings out
                                                ' of scripts.
                                                If Not instance.Settings.Bindings.TryGetValue(TextArgument(args(0), 32), targetId) OrElse targetId = 0 OrElse Not _world.HasComponent(Of TransformComponent)(New Entity(targetId)) Then Return DynValue.Nil
                                                Return DynValue.NewNumber(targetId)
                                            End Function))
        api.Set("read", DynValue.NewCallback(Function(context, args)
                                                 Dim propertyName = TextArgument(args(1), 32)
                                                 ' Unknown property names throw even if the entity is
                                                 ' missing. A listed property that the entity lacks,
                                                 ' such as health on an entity with no
                                                 ' HealthComponent, returns nil because ReadEntity
                                                 ' never set that key.
                                                 If Not {"x", "y", "elevation", "yaw", "health", "maximum_health", "ammo", "magazine", "max_ammo", "visible", "size", "is_open", "animation", "animation_time", "animation_playing", "mass", "motion", "velocity_x", "velocity_y", "velocity_elevation", "weapon", "armor", "max_armor"}.Contains(propertyName) Then Throw New ScriptRuntimeException("Unsupported entity property.")
                                                 Dim snapshot = ReadEntity(instance, ParseEntity(args(0)))
                                                 If Not snapshot.IsNil() Then Return snapshot.Table.[Get](propertyName)
                                                 Return DynValue.Nil
                                             End Function))
        api.Set("damage", DynValue.NewCallback(Function(context, args)
                                                   ' damage and heal both require a positive amount.
                                                   ' The direction comes only from the final flag,
                                                   ' False here and True in heal.
                                                   Transaction(instance).ChangeHealth(ParseEntity(args(0)), NumberArgument(args(1), True), False)
                                                   Return DynValue.Nil
                                               End Function))
        api.Set("heal", DynValue.NewCallback(Function(context, args)
                                                 Transaction(instance).ChangeHealth(ParseEntity(args(0)), NumberArgument(args(1), True), True)
                                                 Return DynValue.Nil
                                             End Function))
        api.Set("add_ammo", DynValue.NewCallback(Function(context, args)
                                                     Dim rounds = NumberArgument(args(1), False)
                                                     ' Negative amounts pass NumberArgument because
                                                     ' positive is False, but fractions are rejected. For
                                                     ' example, -3 is accepted and 2.5 throws.
                                                     If rounds <> MathF.Truncate(rounds) Then Throw New ScriptRuntimeException("Ammunition must be whole rounds.")
                                                     Transaction(instance).AddAmmo(ParseEntity(args(0)), CInt(rounds))
                                                     Return DynValue.Nil
                                                 End Function))
        api.Set("set_key", DynValue.NewCallback(Function(context, args)
                                                    Transaction(instance).SetKey(ParseEntity(args(0)), TextArgument(args(1), 64), BooleanArgument(args(2)))
                                                    Return DynValue.Nil
                                                End Function))
        api.Set("set_visible", DynValue.NewCallback(Function(context, args)
                                                        Transaction(instance).SetVisible(ParseEntity(args(0)), BooleanArgument(args(1)))
                                                        Return DynValue.Nil
                                                    End Function))
        api.Set("move", DynValue.NewCallback(Function(context, args)
                                                 ' move and set_position differ only in the final
                                                 ' flag they pass to Position.
                                                 Transaction(instance).Position(ParseEntity(args(0)), NumberArgument(args(1), False), NumberArgument(args(2), False), NumberArgument(args(3), False), True)
                                                 Return DynValue.Nil
                                             End Function))
        api.Set("set_position", DynValue.NewCallback(Function(context, args)
                                                         Transaction(instance).Position(ParseEntity(args(0)), NumberArgument(args(1), False), NumberArgument(args(2), False), NumberArgument(args(3), False), False)
                                                         Return DynValue.Nil
                                                     End Function))
        api.Set("set_sprite_size", DynValue.NewCallback(Function(context, args)
                                                            Transaction(instance).Size(ParseEntity(args(0)), NumberArgument(args(1), True))
                                                            Return DynValue.Nil
                                                        End Function))
        api.Set("push_body", DynValue.NewCallback(Function(context, args)
                                                      ' The third component is optional and defaults to 0.
                                                      Transaction(instance).PushBody(ParseEntity(args(0)), New Numerics.Vector3(NumberArgument(args(1), False), NumberArgument(args(2), False), If(args(3).IsNil(), 0.0F, NumberArgument(args(3), False))))
                                                      Return DynValue.Nil
                                                  End Function))
        api.Set("stop_body", DynValue.NewCallback(Function(context, args)
                                                      Transaction(instance).StopBody(ParseEntity(args(0)))
                                                      Return DynValue.Nil
                                                  End Function))
        api.Set("give_weapon", DynValue.NewCallback(Function(context, args)
                                                        ' The third argument defaults to true when omitted.
                                                        Transaction(instance).GiveWeapon(ParseEntity(args(0)), TextArgument(args(1), 32), args(2).IsNil() OrElse BooleanArgument(args(2)))
                                                        Return DynValue.Nil
                                                    End Function))
        api.Set("equip_weapon", DynValue.NewCallback(Function(context, args)
                                                         Transaction(instance).EquipWeapon(ParseEntity(args(0)), TextArgument(args(1), 32))
                                                         Return DynValue.Nil
                                                     End Function))
        api.Set("configure_weapon", DynValue.NewCallback(Function(context, args)
                                                             Transaction(instance).ConfigureWeapon(ParseEntity(args(0)), TextArgument(args(1), 32), TextArgument(args(2), 32), NumberArgument(args(3), False))
                                                             Return DynValue.Nil
                                                         End Function))
        api.Set("weapon", DynValue.NewCallback(Function(context, args)
                                                   Dim target = ParseEntity(args(0))
                                                   Dim weaponId = TextArgument(args(1), 32)
                                                   ' Unlike most commands, this does not call
                                                   ' Transaction(instance), so it also works outside
                                                   ' callbacks. In that case it reads the world
                                                   ' directly instead of a projection of pending edits.
                                                   If Not _world.HasComponent(Of WeaponComponent)(target) Then Return DynValue.Nil
                                                   Dim weapon As WeaponComponent
                                                   If instance.Transaction IsNot Nothing Then
                                                       Try
                                                           ' Inside a callback the transaction's projection
                                                           ' includes edits already made in that callback. An
                                                           ' InvalidDataException from it is reported to the
                                                           ' script as nil rather than an error.
                                                           weapon = instance.Transaction.WeaponProjection(target, weaponId)
                                                       Catch ex As InvalidDataException
                                                           Return DynValue.Nil
                                                       End Try
                                                   Else
                                                       Dim loadout As WeaponLoadoutComponent = Nothing
                                                       Dim primary = _world.GetComponent(Of WeaponComponent)(target)
                                                       _world.TryGetComponent(target, loadout)
                                                       ' Without a loadout only the primary weapon is
                                                       ' searched. With one, AllWeapons(primary) is
                                                       ' searched, and the first weapon whose Id matches
                                                       ' exactly wins.
                                                       weapon = If(loadout Is Nothing, {primary}, loadout.AllWeapons(primary)).FirstOrDefault(Function(item) item.Id = weaponId)
                                                       If weapon Is Nothing Then Return DynValue.Nil
                                                   End If
                                                   ' A fresh table each call, so a script that modifies
                                                   ' it has no effect on the game.
                                                   Dim snapshot As New Table(instance.Vm)
                                                   snapshot.Set("id", DynValue.NewString(weapon.Id))
                                                   snapshot.Set("name", DynValue.NewString(weapon.DisplayName))
                                                   snapshot.Set("kind", DynValue.NewString(weapon.AttackKind.ToString()))
                                                   snapshot.Set("owned", DynValue.NewBoolean(weapon.Owned))
                                                   snapshot.Set("damage", DynValue.NewNumber(weapon.Damage))
                                                   snapshot.Set("range", DynValue.NewNumber(weapon.Range))
                                                   snapshot.Set("shot_interval", DynValue.NewNumber(weapon.ShotInterval))
                                                   snapshot.Set("reload_duration", DynValue.NewNumber(weapon.ReloadDuration))
                                                   snapshot.Set("projectile_speed", DynValue.NewNumber(weapon.ProjectileSpeed))
                                                   snapshot.Set("melee_arc", DynValue.NewNumber(weapon.MeleeArc))
                                                   snapshot.Set("magazine", DynValue.NewNumber(weapon.MagazineAmmo))
                                                   snapshot.Set("ammo", DynValue.NewNumber(weapon.ReserveAmmo))
                                                   snapshot.Set("max_ammo", DynValue.NewNumber(weapon.MaximumReserveAmmo))
                                                   Return DynValue.NewTable(snapshot)
                                               End Function))
        api.Set("show_screen", DynValue.NewCallback(Function(context, args)
                                                        Dim active = Transaction(instance)
                                                        active.Touch()
                                                        ' UiScreen holds a single value, so only the last
                                                        ' show_screen in a callback takes effect. The same
                                                        ' applies to message.
                                                        active.Changes.UiScreen = TextArgument(args(0), 80)
                                                        Return DynValue.Nil
                                                    End Function))
        api.Set("message", DynValue.NewCallback(Function(context, args)
                                                    Dim active = Transaction(instance)
                                                    active.Touch()
                                                    active.Changes.Message = TextArgument(args(0))
                                                    Return DynValue.Nil
                                                End Function))
        api.Set("play_sound", DynValue.NewCallback(Function(context, args)
                                                       Dim active = Transaction(instance)
                                                       Dim cue As GameSoundCue
                                                       ' Cue names are matched case-insensitively.
                                                       ' IsDefined is also needed because TryParse accepts
                                                       ' numeric text such as "7" even when no cue has that
                                                       ' value.
                                                       If Not [Enum].TryParse(Of GameSoundCue)(TextArgument(args(0), 32), True, cue) OrElse Not [Enum].IsDefined(cue) Then Throw New ScriptRuntimeException("Choose a game sound cue.")
                                                       ' When the source is omitted it is 0, meaning no
                                                       ' entity. A real source entity is first registered
                                                       ' with the transaction through Edit.
                                                       Dim source = If(args(1).IsNil(), 0UI, ParseEntity(args(1)).Id)
                                                       If source <> 0 Then active.Edit(New Entity(source))
                                                       active.Touch()
                                                       active.Changes.Sounds.Add((cue, source))
                                                       Return DynValue.Nil
                                                   End Function))
        api.Set("send", DynValue.NewCallback(Function(context, args)
                                                 Dim active = Transaction(instance)
                                                 Dim target = ParseEntity(args(0)).Id
                                                 Dim name = TextArgument(args(1), 64)
                                                 Dim value = args(2)
                                                 If String.IsNullOrWhiteSpace(name) Then Throw New ScriptRuntimeException("A signal needs a name.")
                                                 ' Only nil, numbers, strings and booleans can be
                                                 ' sent, because SaveSignalValue can persist only
                                                 ' these. Strings are additionally limited to
                                                 ' TextArgument's 256 characters.
                                                 If Not value.IsNil() AndAlso value.Type <> DataType.Number AndAlso value.Type <> DataType.String AndAlso value.Type <> DataType.Boolean Then Throw New ScriptRuntimeException("Signal values must be scalars.")
                                                 If value.Type = DataType.Number AndAlso Not Double.IsFinite(value.Number) Then Throw New ScriptRuntimeException("Signal numbers must be finite.")
                                                 If value.Type = DataType.String Then TextArgument(value)
                                                 Dim settings As ScriptComponent = Nothing
                                                 ' The target is checked when send is called, but
                                                 ' delivery waits for a later Advance. By then the
                                                 ' target may have no live instance, and the signal
                                                 ' is then dropped.
                                                 If Not _world.TryGetComponent(New Entity(target), settings) Then Throw New ScriptRuntimeException("Signal target needs a Script component.")
                                                 active.Touch()
                                                 ' The signal stays inside the transaction and gets
                                                 ' its sequence number only when Execute commits. A
                                                 ' callback that fails therefore sends nothing.
                                                 active.Signals.Add(New ScriptSignal() With {.Target = target, .Sender = instance.Entity.Id, .Name = name, .Value = value})
                                                 Return DynValue.Nil
                                             End Function))
    End Sub
    Public Sub New(world As ECS.World, scene As Scene.Scene, sources As IReadOnlyDictionary(Of String, String), Optional player As GridPlayerController = Nothing, Optional playerId As UInteger = Nothing, Optional map As GridMap = Nothing, Optional animations As EntityAnimationSystem = Nothing)
        _world = world
        ' The sources are copied so that Reload can replace entries without touching the caller's
        ' dictionary. Ordinal comparison makes asset paths case-sensitive.
        _sources = If(sources Is Nothing, New Dictionary(Of String, String)(StringComparer.Ordinal), New Dictionary(Of String, String)(sources, StringComparer.Ordinal))
        _player = player
        _playerId = playerId
        _map = map
        _animations = If(animations, New EntityAnimationSystem(world, Nothing))
        ' Names used by more than one entity are left out completely. For example, with two
        ' entities named "Guard", find("Guard") returns nil instead of picking one.
        _names = scene.Entities.GroupBy(Function(actor) actor.Name, StringComparer.Ordinal) _
                               .Where(Function(group) group.Count() = 1 AndAlso Not String.IsNullOrEmpty(group.Key)) _
                               .ToDictionary(Function(group) group.Key, Function(group) group.First().Id, StringComparer.Ordinal)
        ' Overlap events go to OnOverlap until Dispose releases this subscription.
        _subscription = world.Events.Subscribe(Of TriggerOverlapEvent)(New Action(Of TriggerOverlapEvent)(AddressOf OnOverlap))
        ' Rebuilds undelivered signals from every ScriptStateComponent, ordered by sequence, so
        ' delivery keeps the original send order across entities. The sender is the component's
        ' owner.
        For Each request In world.Query(Of ScriptStateComponent)().SelectMany(Function(pair) pair.Item2.PendingSignals.Select(Function(signal) (pair.Item1.Id, signal))).OrderBy(Function(pair) pair.signal.Sequence)
            _signals.Enqueue(New ScriptSignal() With {
                             .Sequence = request.signal.Sequence,
                             .Target = request.signal.Target,
                             .Sender = request.Id,
                             .Name = request.signal.Name,
                             .Value = SignalValue(request.signal.Value)})
            ' Raises the counter to the highest stored sequence so new signals never reuse a
            ' number. For example, stored sequences 5 and 9 mean the next one committed gets 10.
            _signalSequence = Math.Max(_signalSequence, request.signal.Sequence)
        Next
    End Sub

    Private Sub Report(instance As Instance, callback As String, message As String)
        ' The message is cut to 1200 characters before it is stored, logged as a warning and
        ' raised to Diagnostic listeners.
        Dim formatted = $"Script entity {instance.Entity.Id} '{instance.Settings.Asset}' [{callback}]: {message}"
        If formatted.Length > 1200 Then formatted = formatted.Substring(0, 1200)
        If _messages.Count = 32 Then _messages.Dequeue()
        _messages.Enqueue(formatted)
        Log.Logger.Warn(formatted)
        RaiseEvent Diagnostic(formatted)
    End Sub

    ''' <summary>
    ''' Each frame runs three phases: it stops instances whose component is gone or disabled, then
    ''' loads and updates scripts, then delivers signals. Overlap callbacks arrive separately
    ''' through OnOverlap and use whatever budget remains.
    ''' </summary>
    Public Sub Advance(delta As Single)
        EnsureOwner()
        ' Zero, negative, NaN or infinite deltas make the frame do nothing.
        If _disposed OrElse Not Single.IsFinite(delta) OrElse delta <= 0 Then Return
        If CanRun IsNot Nothing AndAlso Not CanRun.Invoke() Then Return
        _remaining = CallbacksPerFrame
        ' Delivery is limited to the first 64 signals queued before this frame's callbacks.
        ' Signals sent during this frame, including from on_signal, wait for the next Advance.
        Dim signals = _signals.Take(64).ToArray()
        ' Keys are copied first because instances are removed inside the loop.
        For Each id In _instances.Keys.ToArray()
            Dim settings As ScriptComponent = Nothing
            If Not _world.TryGetComponent(New Entity(id), settings) OrElse Not settings.Enabled Then
                ' on_stop runs only if the instance has not failed. Removing it means re-enabling
                ' the entity later creates a new VM and reloads the script.
                Invoke(_instances(id), "on_stop")
                _instances.Remove(id)
            End If
        Next
        ' Scripted entities are visited in ascending id order and limited to the first 64 ids each
        ' frame.
        For Each actor In _world.Query(Of ScriptComponent)().OrderBy(Function(item) item.Item1.Id).Take(64)
            If CanRun IsNot Nothing AndAlso Not CanRun.Invoke() Then Exit For
            If Not actor.Item2.Enabled Then Continue For
            Dim instance As Instance = Nothing
            If Not _instances.TryGetValue(actor.Item1.Id, instance) Then
                instance = New Instance() With {.Entity = actor.Item1, .Settings = actor.Item2}
                ' The instance is recorded before loading, so a failed load stays in the
                ' dictionary as Failed and is not retried every frame.
                _instances.Add(actor.Item1.Id, instance)
                Try
                    Dim source As String = Nothing
                    If Not _sources.TryGetValue(actor.Item2.Asset, source) Then Throw New InvalidDataException("Script asset was not loaded.")
                    instance.Vm = ScriptAssets.CreateSandbox()
                    Bind(instance)
                    ' The chunk runs through Execute, so top-level code uses budget, sees the
                    ' stored `state` and commits. Started is still false at this point, so
                    ' gameplay commands throw.
                    Execute(instance, instance.Vm.LoadString(source, Nothing, actor.Item2.Asset), "load")
                    ' on_start runs only after a successful load. For a failed instance Invoke
                    ' does nothing anyway.
                    instance.Started = Not instance.Failed
                    Invoke(instance, "on_start")
                Catch ex As Exception
                    Fail(instance, "load", ex)
                End Try
            End If
            ' Newly started instances also get on_update in the same frame. The delta is clamped,
            ' so a 0.25 second frame is passed in as 0.1.
            If CanRun Is Nothing OrElse CanRun.Invoke() Then Invoke(instance, "on_update", DynValue.NewNumber(Math.Min(delta, 0.1F)))
        Next
        For Each signal In signals
            If CanRun IsNot Nothing AndAlso Not CanRun.Invoke() Then Exit For
            ' Dequeueing the head matches the snapshot because new signals are only ever added at
            ' the tail. If CanRun stops the loop, the undelivered signals stay at the front of the
            ' queue.
            _signals.Dequeue()
            Dim sender As ScriptStateComponent = Nothing
            If _world.TryGetComponent(New Entity(signal.Sender), sender) _
                Then sender.PendingSignals.RemoveAll(Function(item) item.Sequence = signal.Sequence)
            Dim instance As Instance = Nothing
            ' Signals for entities without an instance, or with a failed one, are dropped without
            ' any diagnostic.
            If _instances.TryGetValue(signal.Target, instance) AndAlso Not instance.Failed Then
                Dim arguments As New Table(instance.Vm)
                arguments.[Set]("name", DynValue.NewString(signal.Name))
                ' Both "other" and "sender" carry the sender id.
                arguments.[Set]("other", DynValue.NewNumber(signal.Sender))
                arguments.[Set]("sender", DynValue.NewNumber(signal.Sender))
                arguments.[Set]("value", signal.Value)
                Invoke(instance, "on_signal", DynValue.NewTable(arguments))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Disables the instance permanently until a reload. It discards the callback's uncommitted
    ''' transaction and all door requests, including committed ones, so WantsDoorOpen stops
    ''' reporting this script's doors.
    ''' </summary>
    Private Sub Fail(instance As Instance, callback As String, ex As Exception)
        instance.Failed = True
        instance.Doors.Clear()
        instance.PendingDoors.Clear()
        instance.Transaction = Nothing
        Dim interpreter = TryCast(ex, InterpreterException)
        ' DecoratedMessage is preferred for interpreter errors because it carries the script
        ' location. Other exceptions use their plain message.
        Report(instance, callback, If(interpreter?.DecoratedMessage, ex.Message))
        instance.Vm = Nothing
    End Sub

    Private Sub Invoke(instance As Instance, callback As String, ParamArray arguments As DynValue())
        ' Failed instances and instances without a VM ignore every callback.
        If instance.Failed OrElse instance.Vm Is Nothing Then Return
        Try
            Dim function_ = instance.Vm.Globals.[Get](callback)
            ' A missing callback is silently skipped. Reload passes an empty name when it wants to
            ' run nothing.
            If function_.IsNil() OrElse callback.Length = 0 Then Return
            ' A global with the callback's name that is not a function counts as a script error
            ' and fails the instance.
            If function_.Type <> DataType.[Function] Then Throw New InvalidDataException(callback & " must be a Lua function.")
            Execute(instance, function_, callback, arguments)
        Catch ex As Exception
            Fail(instance, callback, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one chunk or callback and commits its effects. Every check that can throw runs before
    ''' Apply, so a failing callback leaves the world, the persisted state, the doors and the signal
    ''' queue unchanged.
    ''' </summary>
    Private Function Execute(instance As Instance, fn As DynValue, callback As String, ParamArray arguments As DynValue()) As DynValue
        ' Checked before any setup, so an exhausted budget leaves the instance's previous
        ' transaction state untouched.
        If _remaining <= 0 Then Throw New InvalidDataException("Frame callback budget exceeded.")
        Dim vm As Script
        _remaining -= 1
        instance.PendingDoors.Clear()
        instance.Transaction = New ScriptTransaction(_world, _map, instance.Settings, _animations)
        vm = instance.Vm
        ' The console uses a throwaway ScriptStateComponent, so its `state` is never persisted.
        Dim stored = If(instance.Console, New ScriptStateComponent(), _world.GetComponent(Of ScriptStateComponent)(instance.Entity))
        ' Stored values are copied into Lua only when `state` is nil, which happens after a new VM
        ' is created by load or reload. After that the Lua table is the live copy. Any JSON kind
        ' other than string or number is read as a boolean.
        If vm.Globals.[Get]("state").IsNil() Then
            Dim loaded As New Table(vm)
            For Each item In stored.[Values]
                Select Case item.Value.ValueKind
                    Case JsonValueKind.String : loaded.[Set](item.Key, DynValue.NewString(item.Value.GetString()))
                    Case JsonValueKind.Number : loaded.[Set](item.Key, DynValue.NewNumber(item.Value.GetDouble()))
                    Case Else : loaded.[Set](item.Key, DynValue.NewBoolean(item.Value.GetBoolean()))
                End Select
            Next
            vm.Globals.[Set]("state", DynValue.NewTable(loaded))
        End If
        ' The function runs as a coroutine so the auto-yield counter can interrupt endless loops.
        Dim routine = vm.CreateCoroutine(fn).Coroutine
        routine.AutoYieldCounter = InstructionsPerCallback
        Dim result = routine.Resume(arguments)
        ' Any state other than Dead, including a forced auto-yield, means the callback did not
        ' finish. It throws before Apply, so that callback's edits are discarded.
        If routine.State <> CoroutineState.Dead Then Throw New InvalidDataException("Instruction budget exceeded; script disabled for this run.")
        Dim saved As New ScriptStateComponent()
        Dim state = vm.Globals.[Get]("state")
        If state.Type <> DataType.Table Then Throw New InvalidDataException("state must remain a scalar table.")
        ' Nil entries are skipped. Keys must be strings, there can be at most 32 values, and
        ' values must be scalars. For example, state.hp = 3 is saved, while state[1] = 5 or
        ' state.list = {} fails the callback.
        For Each pair In state.Table.Pairs
            If pair.Value.IsNil() Then Continue For
            If pair.Key.Type <> DataType.String Then Throw New InvalidDataException("state keys must be strings.")
            If saved.Values.Count >= 32 Then Throw New InvalidDataException("Script state allows at most 32 values.")
            Select Case pair.Value.Type
                Case DataType.Number : saved.Values.Add(pair.Key.String, JsonSerializer.SerializeToElement(pair.Value.Number))
                Case DataType.Boolean : saved.Values.Add(pair.Key.String, JsonSerializer.SerializeToElement(pair.Value.Boolean))
                Case DataType.String : saved.Values.Add(pair.Key.String, JsonSerializer.SerializeToElement(pair.Value.String))
                Case Else : Throw New InvalidDataException("state values must be numbers, booleans or strings.")
            End Select
        Next
        saved.Validate()
        ' The cap counts queued signals plus this callback's new ones. For example, 120 queued
        ' plus 9 sent totals 129, which fails the whole callback.
        If _signals.Count + instance.Transaction.Signals.Count > 128 Then Throw New InvalidDataException("The pending signal budget (128) was exceeded.")
        If _signalSequence > Long.MaxValue - instance.Transaction.Signals.Count Then Throw New InvalidDataException("The signal sequence budget was exhausted.")
        ' Apply runs only after every validation has passed. The steps after it record state,
        ' doors and signals for the committed changes.
        Dim committed = instance.Transaction.Apply()
        ' The stored component now holds exactly the validated values. Keys removed from the Lua
        ' table disappear here.
        stored.Values = saved.Values
        For Each door In instance.PendingDoors
            instance.Doors(door.Key) = door.Value
        Next
        ' Sequences are assigned in send order at commit time. Each signal is also persisted in
        ' the sender's stored state, so the constructor can rebuild it if it is never delivered.
        For Each signal In instance.Transaction.Signals
            _signalSequence += 1
            signal.Sequence = _signalSequence
            stored.PendingSignals.Add(New ScriptQueuedSignal() With {.Sequence = signal.Sequence, .Target = signal.Target, .Name = signal.Name, .Value = SaveSignalValue(signal.Value)})
            _signals.Enqueue(signal)
        Next
        instance.PendingDoors.Clear()
        instance.Transaction = Nothing
        ' Listeners are notified only when the transaction actually changed something.
        If committed.HasEffects Then RaiseEvent ChangesCommitted(committed)
        Return result
    End Function
    ''' <summary>
    ''' Checks that the new source compiles in a throwaway sandbox before touching anything. A
    ''' syntax error leaves the old source and running instances unchanged. The 262144-character
    ''' limit is 256 × 1024.
    ''' </summary>
    Public Function Reload(asset As String, source As String) As String
        EnsureOwner()
        ObjectDisposedException.ThrowIf(_disposed, Me)
        If String.IsNullOrWhiteSpace(asset) OrElse source Is Nothing Then Throw New ArgumentException("A script asset path and source are required.")
        If source.Length > 262144 Then Return $"Reload rejected for {asset}: scripts are limited to 256 KB."
        Try
            ScriptAssets.CreateSandbox().LoadString(source, Nothing, asset)
        Catch ex As InterpreterException
            Return $"Reload rejected for {asset}; the previous version keeps running: {ex.DecoratedMessage}"
        End Try
        ' New instances created by Advance after this point also load the new source.
        _sources(asset) = source
        Dim reloaded = 0
        Dim failedCount = 0
        ' The matching instances are copied first because Fail and Execute change them during the
        ' loop.
        For Each instance In _instances.Values.Where(Function(item) String.Equals(item.Settings.Asset, asset, StringComparison.Ordinal)).ToArray()
            ' Records whether the instance was running before the reload. This choice decides
            ' which callback follows the reload.
            Dim running = instance.Started AndAlso Not instance.Failed
            ' Each reloaded instance gets a full callback budget of its own.
            _remaining = CallbacksPerFrame
            ' Flags are reset so Invoke and Execute run again. Started stays false while the chunk
            ' executes, so top-level gameplay commands still throw.
            instance.Failed = False
            instance.Started = False
            instance.Transaction = Nothing
            Try
                instance.Vm = ScriptAssets.CreateSandbox()
                Bind(instance)
                ' The new VM has no `state` global, so Execute reloads it from the stored
                ' component, and the script keeps its persisted values.
                Execute(instance, instance.Vm.LoadString(source, Nothing, asset), "reload")
                instance.Started = True
                ' A running instance gets on_reload if the script defines it, or no callback
                ' otherwise. An instance that had failed or never started gets on_start.
                Invoke(instance, If(running AndAlso Not instance.Vm.Globals.[Get]("on_reload").IsNil(), "on_reload", If(running, "", "on_start")))
            Catch ex As Exception
                Fail(instance, "reload", ex)
            End Try
            If instance.Failed Then failedCount += 1 Else reloaded += 1
        Next
        Return $"Reloaded {asset}: {reloaded} live instance(s)" & If(failedCount > 0, $", {failedCount} failed (see diagnostics).", ".")
    End Function
    ''' <summary>
    ''' Evaluates a snippet in a persistent console VM bound to the player's id as `self`. It
    ''' returns printed output followed by the formatted result, or an error line. Errors are caught
    ''' here instead of through Fail, so the console VM and its globals survive mistakes.
    ''' </summary>
    Public Function ExecuteConsole(code As String) As String
        EnsureOwner()
        ObjectDisposedException.ThrowIf(_disposed, Me)
        If String.IsNullOrWhiteSpace(code) Then Return ""
        If code.Length > 4096 Then Return "error: snippets are limited to 4096 characters."
        If _console Is Nothing OrElse _console.Vm Is Nothing Then
            _console = New Instance() With {
                .Entity = New Entity(_playerId),
                .Console = True,
                .Output = New Text.StringBuilder(),
                .Settings = New ScriptComponent() With {.Asset = "console", .ManagedKeys = _world.Query(Of ScriptComponent)().SelectMany(Function(pair) pair.Item2.ManagedKeys).Distinct(StringComparer.OrdinalIgnoreCase).ToList()}}
            _console.Vm = ScriptAssets.CreateSandbox()
            Bind(_console)
            _console.Vm.Globals.Set("print", DynValue.NewCallback(Function(context, args)
                                                                      ' Output is checked before appending, so it stops
                                                                      ' growing after it passes 16384 characters. The last
                                                                      ' line appended may take it past that limit.
                                                                      If _console.Output.Length < 16384 Then _console.Output.AppendLine(String.Join(vbTab, Enumerable.Range(0, args.Count).Select(Function(i) args(i).ToPrintString())))
                                                                      Return DynValue.Nil
                                                                  End Function))
        End If
        ' Started is forced true so gameplay commands work in snippets. Output and budget are
        ' reset for each snippet.
        _console.Started = True : _console.Failed = False : _console.Output.Clear() : _remaining = CallbacksPerFrame
        Try
            Dim function_ As DynValue
            Try
                ' The snippet is tried as an expression first, so `1 + 2` returns 3. Statements
                ' such as `x = 1` fail that parse and are then compiled as written.
                function_ = _console.Vm.LoadString("return " & code, Nothing, "console")
            Catch syntax As SyntaxErrorException
                function_ = _console.Vm.LoadString(code, Nothing, "console")
            End Try
            Dim result = Execute(_console, function_, "console")
            ' Nil or void results add nothing, so statements show only printed output.
            Dim returned = If(result Is Nothing OrElse result.IsNil() OrElse result.IsVoid(), "", Format(result))
            Return (_console.Output.ToString() & returned).TrimEnd()
        Catch ex As Exception
            ' The uncommitted transaction and door requests are discarded so nothing from the
            ' failed snippet leaks into the next one.
            _console.Transaction = Nothing : _console.PendingDoors.Clear()
            Dim interpreter = TryCast(ex, InterpreterException)
            Return (_console.Output.ToString() & "error: " & If(interpreter?.DecoratedMessage, ex.Message)).TrimEnd()
        End Try
    End Function
    ''' <summary>
    ''' Nested tables are shown down to depth 1, and deeper ones become "{...}". Only the first 64
    ''' pairs are included, sorted by their text. Strings are quoted only when nested. For example,
    ''' {b={c="x"}, a=1} prints as {a = 1, b = {c = "x"}}.
    ''' </summary>
    Private Shared Function Format(value As DynValue, Optional depth As Integer = 0) As String
        Select Case value.Type
            Case DataType.Tuple : Return String.Join(vbTab, value.Tuple.Select(Function(item) Format(item, depth)))
            Case DataType.Table
                If depth > 1 Then Return "{...}"
                Dim fields = value.Table.Pairs.Take(64).Select(Function(pair) $"{pair.Key.ToPrintString()} = {Format(pair.Value, depth + 1)}").OrderBy(Function(item) item, StringComparer.Ordinal)
                Return "{" & String.Join(", ", fields) & "}"
            Case DataType.String : Return If(depth = 0, value.String, """" & value.String & """")
            Case Else : Return value.ToPrintString()
        End Select
    End Function
    ''' <summary>
    ''' Dispatches to the instance keyed by the trigger's id and builds the callback name from the
    ''' phase in lower case. The callback budget is not reset here, so it uses what the last frame
    ''' left.
    ''' </summary>
    Private Sub OnOverlap(evt As TriggerOverlapEvent)
        EnsureOwner()
        If _disposed OrElse CanRun IsNot Nothing AndAlso Not CanRun.Invoke() Then Return
        Dim instance As Instance = Nothing
        If _instances.TryGetValue(evt.Trigger.Id, instance) AndAlso Not instance.Failed Then
            Dim arguments As New Table(instance.Vm)
            arguments.[Set]("trigger", DynValue.NewNumber(evt.Trigger.Id))
            arguments.[Set]("other", DynValue.NewNumber(evt.Other.Id))
            arguments.[Set]("kind", DynValue.NewString(evt.Kind.ToString()))
            Invoke(instance, $"on_trigger_{evt.Phase.ToString().ToLowerInvariant()}", DynValue.NewTable(arguments))
        End If
    End Sub
    ''' <summary>
    ''' True when any live instance has committed an open request for this door. A false request
    ''' from one script does not cancel another script's true request.
    ''' </summary>
    Public Function WantsDoorOpen(id As UInteger) As Boolean
        Return Not _disposed AndAlso _instances.Values.Any(Function(instance) Not instance.Failed AndAlso instance.Doors.ContainsKey(id) AndAlso instance.Doors(id))
    End Function
    ''' <summary>
    ''' Gameplay commands need a started instance inside a running callback. Calls from top-level
    ''' chunk code or from outside callbacks throw.
    ''' </summary>
    Private Function Transaction(instance As Instance) As ScriptTransaction
        If Not instance.Started OrElse instance.Transaction Is Nothing Then Throw New ScriptRuntimeException("Gameplay commands belong inside lifecycle callbacks.")
        Return instance.Transaction
    End Function
    ''' <summary>
    ''' Builds a read-only snapshot. Entities without a TransformComponent read as nil. Each field
    ''' is layered: world components first, then the player controller for the player, then pending
    ''' edits from the current transaction's projection.
    ''' </summary>
    Private Function ReadEntity(instance As Instance, entity As Entity) As DynValue
        Dim transform As TransformComponent = Nothing
        If Not _world.TryGetComponent(entity, transform) Then Return DynValue.Nil
        Dim values As New Table(instance.Vm)
        Dim projection = instance.Transaction?.Projection(entity)
        values.[Set]("x", DynValue.NewNumber(transform.Px))
        values.[Set]("y", DynValue.NewNumber(transform.Py))
        values.Set("elevation", DynValue.NewNumber(transform.Pz))
        values.Set("yaw", DynValue.NewNumber(transform.Ry))
        If entity.Id = _playerId AndAlso _player IsNot Nothing Then
            values.Set("x", DynValue.NewNumber(_player.X))
            values.Set("y", DynValue.NewNumber(_player.Y))
            ' Player elevation is taken as feet height minus 0.5, not the transform's Z.
            values.Set("elevation", DynValue.NewNumber(_player.FeetHeight - 0.5F))
            values.Set("yaw", DynValue.NewNumber(_player.Yaw))
        End If
        If projection?.Position.HasValue Then
            Dim position = projection.Position.Value
            values.Set("x", DynValue.NewNumber(position.X))
            values.Set("y", DynValue.NewNumber(position.Y))
            values.Set("elevation", DynValue.NewNumber(position.Z))
        End If

        Dim health As HealthComponent = Nothing : Dim weapon As WeaponComponent = Nothing : Dim sprite As SpriteComponent = Nothing : Dim door As DoorComponent = Nothing
        If _world.TryGetComponent(entity, health) Then values.[Set]("health", DynValue.NewNumber(If(projection?.Health, health.Current))) : values.[Set]("maximum_health", DynValue.NewNumber(health.Maximum))
        ' The fields describe the equipped weapon from the loadout rather than the raw
        ' WeaponComponent. Pending ammo changes take priority over its reserve ammo.
        If _world.TryGetComponent(entity, weapon) Then weapon = WeaponLoadoutComponent.Equipped(_world, entity) : values.[Set]("ammo", DynValue.NewNumber(If(projection?.Ammo, weapon.ReserveAmmo))) : values.[Set]("magazine", DynValue.NewNumber(weapon.MagazineAmmo)) : values.[Set]("max_ammo", DynValue.NewNumber(weapon.MaximumReserveAmmo))
        If _world.TryGetComponent(entity, sprite) Then values.[Set]("visible", DynValue.NewBoolean(If(projection?.Visible, sprite.Visible))) : values.[Set]("size", DynValue.NewNumber(If(projection?.Size, sprite.Size)))
        If _world.TryGetComponent(entity, door) Then values.[Set]("is_open", DynValue.NewBoolean(door.IsOpen))
        Dim armor As ArmorComponent = Nothing
        If _world.TryGetComponent(entity, armor) Then values.[Set]("armor", DynValue.NewNumber(armor.Current)) : values.[Set]("max_armor", DynValue.NewNumber(armor.Maximum))
        Dim body As RigidBodyComponent = Nothing : Dim motion As RigidBodyStateComponent = Nothing
        If _world.TryGetComponent(entity, body) Then
            values.[Set]("mass", DynValue.NewNumber(body.Mass)) : values.[Set]("motion", DynValue.NewString(body.Motion.ToString()))
            If _world.TryGetComponent(entity, motion) Then values.[Set]("velocity_x", DynValue.NewNumber(motion.VelocityX)) : values.[Set]("velocity_y", DynValue.NewNumber(motion.VelocityY)) : values.[Set]("velocity_elevation", DynValue.NewNumber(motion.VelocityZ))
        End If
        If weapon IsNot Nothing Then
            Dim loadout As WeaponLoadoutComponent = Nothing
            ' A pending weapon selection wins over the loadout's selection, and that wins over the
            ' equipped weapon's own id.
            values.[Set]("weapon", DynValue.NewString(If(projection?.SelectedWeapon, If(_world.TryGetComponent(entity, loadout), loadout.SelectedWeaponId, weapon.Id))))
        End If
        Dim mesh As MeshComponent = Nothing
        Dim animation As AnimationStateComponent = Nothing
        ' When an entity has both a sprite and a mesh, the mesh's visibility replaces the
        ' sprite's.
        If _world.TryGetComponent(entity, mesh) Then values.Set("visible", DynValue.NewBoolean(If(projection?.Visible, mesh.Visible)))
        If _world.TryGetComponent(entity, animation) Then animation = If(projection?.Animation, animation) : values.Set("animation", DynValue.NewString(animation.Clip)) : values.Set("animation_time", DynValue.NewNumber(animation.Time)) : values.Set("animation_playing", DynValue.NewBoolean(animation.Playing))
        Return DynValue.NewTable(values)
    End Function

    Private Shared Function ParseEntity(value As DynValue) As Entity
        ' Accepts only whole numbers from 1 to UInteger.MaxValue. For example, 0, 3.5, NaN and
        ' strings are all rejected.
        If value.Type <> DataType.Number OrElse Not Double.IsFinite(value.Number) OrElse value.Number < 1 OrElse value.Number > UInteger.MaxValue OrElse value.Number <> Math.Truncate(value.Number) Then Throw New ScriptRuntimeException("Expected an entity ID.")
        Return New Entity(CUInt(value.Number))
    End Function
    Private Shared Function TextArgument(value As DynValue, Optional maximum As Integer = 256) As String
        If value.Type <> DataType.String OrElse value.String.Length > maximum Then Throw New ScriptRuntimeException($"Expected text up to {maximum} characters.")
        Return value.String
    End Function
    Private Shared Function NumberArgument(value As DynValue, Optional positive As Boolean = False) As Single
        ' The value must be finite and within ±1,000,000. With positive set, zero is also
        ' rejected. The result is narrowed to Single.
        If value.Type <> DataType.Number OrElse Not Double.IsFinite(value.Number) OrElse Math.Abs(value.Number) > 1000000 OrElse (positive AndAlso value.Number <= 0) Then Throw New ScriptRuntimeException("Expected a finite number within +/-1,000,000 (positive for damage/healing).")
        Return CSng(value.Number)
    End Function
    Private Shared Function BooleanArgument(value As DynValue) As Boolean
        If value.Type <> DataType.Boolean Then Throw New ScriptRuntimeException("Expected true or false.")
        Return value.[Boolean]
    End Function
    ''' <summary>
    ''' Gives the VM the globals `self` and `target` (the instance's door id) and the `game` API
    ''' table. Door and key functions are added here, then the rest through BindGeneral.
    ''' </summary>
    Private Sub Bind(instance As Instance)
        Dim vm = instance.Vm
        Dim api As New Table(vm)
        api.[Set]("version", DynValue.NewNumber(1))
        vm.Globals.[Set]("self", DynValue.NewNumber(instance.Entity.Id))
        vm.Globals.[Set]("target", DynValue.NewNumber(instance.Settings.TargetDoorId))
        api.[Set]("find", DynValue.NewCallback(Function(context, args)
                                                   Dim id As UInteger
                                                   If args(0).Type <> DataType.String OrElse Not _names.TryGetValue(args(0).[String], id) Then Return DynValue.Nil
                                                   Return DynValue.NewNumber(id)
                                               End Function))
        api.[Set]("entity", DynValue.NewCallback(Function(context, args) ReadEntity(instance, ParseEntity(args(0)))))
        api.[Set]("has_key", DynValue.NewCallback(Function(context, args)
                                                      Dim actor = ParseEntity(args(0)) : Dim inventory As InventoryComponent = Nothing
                                                      If args(1).Type <> DataType.String Then Throw New ScriptRuntimeException("Expected a key name.")
                                                      Dim projection = instance.Transaction?.Projection(actor)
                                                      ' Pending key changes in the transaction, when
                                                      ' present, are matched case-insensitively. Otherwise
                                                      ' the InventoryComponent decides.
                                                      Return DynValue.NewBoolean(If(projection?.Keys IsNot Nothing, projection.Keys.Contains(args(1).String, StringComparer.OrdinalIgnoreCase), _world.TryGetComponent(actor, inventory) AndAlso inventory.HasKey(args(1).String)))
                                                  End Function))
        api.[Set]("open_door", DynValue.NewCallback(Function(context, args)
                                                        If Not instance.Started Then Throw New ScriptRuntimeException("Door commands belong inside lifecycle callbacks.")
                                                        Dim actor = ParseEntity(args(0)) : Dim door As DoorComponent = Nothing
                                                        ' AndAlso binds tighter than OrElse. A door is
                                                        ' accepted when it is the target door or one of the
                                                        ' bound entities, has a DoorComponent, and uses
                                                        ' Trigger activation.
                                                        If actor.Id <> instance.Settings.TargetDoorId AndAlso Not instance.Settings.Bindings.Values.Contains(actor.Id) OrElse Not _world.TryGetComponent(actor, door) OrElse door.Activation <> DoorActivation.Trigger Then Throw New ScriptRuntimeException("Choose a bound Trigger door in this level.")
                                                        If args(1).Type <> DataType.Boolean Then Throw New ScriptRuntimeException("Expected true or false for the door request.")
                                                        ' The request stays pending and reaches Doors, and
                                                        ' WantsDoorOpen, only if the callback commits.
                                                        Transaction(instance).Touch() : instance.PendingDoors(actor.Id) = args(1).Boolean : Return DynValue.Nil
                                                    End Function))
        BindGeneral(instance, api)
        vm.Globals.[Set]("game", DynValue.NewTable(api))
    End Sub
    ''' <summary>
    ''' Unsubscribes first so no overlap callback runs during shutdown. on_stop runs with a fresh
    ''' budget before _disposed is set, because later calls check that flag. A second call returns
    ''' at once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        EnsureOwner()
        If _disposed Then Return
        _subscription.Dispose() : _remaining = CallbacksPerFrame
        For Each instance In _instances.Values : Invoke(instance, "on_stop") : Next
        _disposed = True : _instances.Clear() : _signals.Clear()
    End Sub

    Private Sub EnsureOwner()
        ' All script and world access is confined to one thread, so any other thread gets an
        ' exception instead of running scripts concurrently.
        If Environment.CurrentManagedThreadId <> _ownerThread Then Throw New InvalidOperationException("Scripts must run on the gameplay owner thread.")
    End Sub
End Class
End Namespace
