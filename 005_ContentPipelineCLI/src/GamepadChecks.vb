' Drives the gamepad input layer through a scripted fake controller source and throws on the first
' unmet expectation, covering dead zones, press edges, release gating, rebinding, hot-plug
' discovery and settings persistence. Run keeps one GamepadInput over a shared Source whose Pads
' the test edits between Poll calls, so each check inherits the controller state left by the one
' before it. Neutral resets slot 0 and confirms gating clears. A second input counts Read calls to
' measure discovery timing, and CheckSettings round-trips bindings through a temporary JSON file
' while Reject expects Validate to fail.
Imports TaldaNex.Engine.Core.Runtime
Imports System.Text.Json
Imports System.IO
Imports System.Numerics

Module GamepadChecks
    ''' <summary>
    ''' Fake source for slots 0 to 3: Pads holds the snapshot each slot returns, and Reads counts
    ''' calls per slot so polling frequency can be asserted.
    ''' </summary>
    Private Class Source
        Implements IGamepadSource

        Public Pads(3) As GamepadSnapshot
        Public Reads(3) As Integer

        ''' <summary>
        ''' Counts the read before returning it; an index outside 0 to 3 throws.
        ''' </summary>
        Public Function Read(ByVal index As Integer) As GamepadSnapshot Implements IGamepadSource.Read
            Reads(index) += 1
            Return Pads(index)
        End Function
    End Class

    Public Sub Run()
        ' padSource and settings stay in locals because later steps mutate them and push changes
        ' through UpdateSettings.
        Dim padSource = New Source(), settings = New GamepadSettings(), input = New GamepadInput(padSource, settings)

        ' Small stick offsets and a light trigger must count as drift: slot 0 gets bound, yet the
        ' frame carries no input.
        padSource.Pads(0) = New GamepadSnapshot() With {.Connected = True, .LeftX = 4000S, .RightX = -4000S, .RightTrigger = 30}
        Dim frame = input.Poll(0.016F, True)
        Require(frame.ControllerIndex = 0 AndAlso Not frame.WaitingForNeutral AndAlso Not frame.HasInput, "Neutral drift was treated as gameplay input")

        ' LeftX keeps 4000 from the previous snapshot, so Move is diagonal and must still be
        ' clamped to length 1, allowing float tolerance.
        padSource.Pads(0).LeftY = Short.MaxValue : padSource.Pads(0).RightX = Short.MaxValue : padSource.Pads(0).RightY = Short.MinValue
        frame = input.Poll(0.016F, True)
        Require(frame.Move.Y > 0.99F AndAlso frame.Move.Length() <= 1.0001F AndAlso frame.Look.X > 0.0F AndAlso frame.Look.Y < 0.0F, "Analog direction or diagonal normalization is incorrect")

        Dim [partial] = GamepadInput.Stick(0S, 16384S, 0.24F), full = GamepadInput.Stick(0S, 32767S, 0.24F)
        Require([partial].Y > 0.0F AndAlso [partial].Y < full.Y AndAlso full.Y = 1.0F AndAlso GamepadInput.Stick(Short.MinValue, 0S, 0.24F).X = -1.0F, "Analog speed scaling or signed endpoint normalization is incorrect")
        ' (5000,5000) has magnitude about 7071, or 0.216 of 32767, below 0.24, so it is zeroed.
        ' (6000,6000) is about 8485, or 0.259, so it passes. A per-axis zone would zero both,
        ' since 6000 alone is only 0.183.
        Require(GamepadInput.Stick(5000S, 5000S, 0.24F) = Vector2.Zero AndAlso GamepadInput.Stick(6000S, 6000S, 0.24F).Length() > 0.0F, "Stick filtering does not use a circular dead zone")

        ' Replacing the whole snapshot clears the sticks; with default bindings the trigger fires
        ' and X reloads on this first frame.
        padSource.Pads(0) = New GamepadSnapshot() With {.Connected = True, .RightTrigger = 255, .Buttons = GamepadControl.X}
        frame = input.Poll(0.016F, True)
        Require(frame.IsHeld(GameAction.Fire) AndAlso frame.IsPressed(GameAction.Fire) AndAlso frame.IsPressed(GameAction.Reload), "Trigger/fire or reload edge was lost")
        ' An identical snapshot keeps Fire held but must not repeat either pressed edge.
        frame = input.Poll(0.016F, True)
        Require(frame.IsHeld(GameAction.Fire) AndAlso Not frame.IsPressed(GameAction.Fire) AndAlso Not frame.IsPressed(GameAction.Reload), "Held buttons repeated one-shot actions")
        ' After RequireNeutral, every control is ignored until all are released, including the
        ' newly pressed Start and A.
        input.RequireNeutral()
        padSource.Pads(0).Buttons = GamepadControl.Start Or GamepadControl.A : padSource.Pads(0).LeftY = Short.MaxValue
        frame = input.Poll(0.016F, True)
        Require(frame.WaitingForNeutral AndAlso Not frame.HasInput, "Held gameplay controls survived a pause/run boundary")
        ' The buttons and trigger are released, but LeftY is still at full deflection, so gating
        ' must hold.
        padSource.Pads(0).RightTrigger = 0 : padSource.Pads(0).Buttons = 0
        Require(input.Poll(0.016F, True).WaitingForNeutral, "A held stick bypassed release gating")
        Neutral(padSource, input)

        padSource.Pads(0).Buttons = GamepadControl.Start
        ' Two polls in one expression: the first sees the press, the second the hold; AndAlso
        ' skips the second if the first fails.
        Require(input.Poll(0.016F, True).PausePressed AndAlso Not input.Poll(0.016F, True).PausePressed, "Menu/Start repeated pause while held")
        ' A poll with False while Start stays held; afterwards that held Start must not count as a
        ' fresh press.
        input.Poll(0.016F, False)
        Require(Not input.Poll(0.016F, True).PausePressed, "A held pause button resumed after focus returned")
        Neutral(padSource, input)
        padSource.Pads(0).Buttons = GamepadControl.DPadDown Or GamepadControl.A
        frame = input.Poll(0.016F, True)
        Require(frame.ConfirmPressed AndAlso frame.MenuDownPressed AndAlso Not input.Poll(0.016F, True).ConfirmPressed, "Menu navigation or confirm edges are incorrect")

        ' Fire moves to X and Reload to the trigger; changes take effect only through
        ' UpdateSettings.
        settings.Buttons(GameAction.Fire) = GamepadControl.X : settings.Buttons(GameAction.Reload) = GamepadControl.RightTrigger
        settings.InvertY = True : settings.LookDeadZone = 0.3F : input.UpdateSettings(settings)
        ' Slot 0 still holds DPadDown and A from the menu check, plus a full trigger, so rebinding
        ' must gate them.
        padSource.Pads(0).RightTrigger = 255
        Require(input.Poll(0.016F, True).WaitingForNeutral, "Rebinding allowed a held trigger to change actions")
        Neutral(padSource, input)
        ' With InvertY on, full upward RightY maps to exactly -1, the opposite sign of the earlier
        ' uninverted check.
        padSource.Pads(0).Buttons = GamepadControl.X : padSource.Pads(0).RightY = Short.MaxValue
        frame = input.Poll(0.016F, True)
        Require(frame.IsHeld(GameAction.Fire) AndAlso Not frame.IsHeld(GameAction.Reload) AndAlso frame.Look.Y = -1.0F, "Remapping/inversion did not apply")

        padSource.Pads(0).Connected = False : frame = input.Poll(0.016F, True)
        Require(frame.Disconnected AndAlso frame.ControllerIndex = -1 AndAlso Not frame.HasInput, "Disconnect retained active input")
        ' Slot 2 appears with its trigger already down: automatic discovery must adopt it but gate
        ' the held trigger.
        padSource.Pads(2) = New GamepadSnapshot() With {.Connected = True, .RightTrigger = 255}
        frame = input.Poll(0.016F, True)
        Require(frame.ControllerIndex = 2 AndAlso frame.WaitingForNeutral AndAlso Not frame.HasInput, "Replacement controller was not discovered or carried held input")
        ' An explicit selection of empty slot 3 must report no controller rather than keep slot 2.
        settings.ControllerIndex = 3 : input.UpdateSettings(settings)
        frame = input.Poll(0.016F, True)
        Require(frame.ControllerIndex = -1, "Explicit controller selection captured another slot")
        padSource.Pads(3) = New GamepadSnapshot() With {.Connected = True}
        ' A 2.0 step passes the rescan interval in one frame. Below, one 1.0 poll does not trigger
        ' a rescan, but a second does, reading all four slots again (4 then 8).
        frame = input.Poll(2.0F, True)
        Require(frame.ControllerIndex = 3, "Selected fourth controller was not hot-plugged")
        Dim auto = New Source(), autoInput = New GamepadInput(auto, Nothing)
        autoInput.Poll(0.016F, True)
        Require(auto.Reads.Sum() = 4, "Initial discovery did not check all four slots")
        autoInput.Poll(1.0F, True)
        Require(auto.Reads.Sum() = 4, "Disconnected slots were polled every frame")
        autoInput.Poll(1.0F, True)
        Require(auto.Reads.Sum() = 8, "Periodic hot-plug discovery stopped")
        ' Disabling must stop all Read calls, so the read total may not change across the poll.
        settings.Enabled = False : input.UpdateSettings(settings)
        Dim reads = padSource.Reads.Sum()
        Require(input.Poll(1.0F, True).ControllerIndex = -1 AndAlso padSource.Reads.Sum() = reads, "Disabled gamepad still polled hardware")

        CheckSettings()
        ' Reads each slot once on the real XInput source; only an exception fails this step.
        With New XInputGamepadSource()
            For slot = 0 To 3 : .Read(slot) : Next
        End With
    End Sub

    ''' <summary>
    ''' An all-zero connected snapshot must clear neutral gating within a single poll.
    ''' </summary>
    Private Sub Neutral(ByVal padSource As Source, ByVal input As GamepadInput)
        padSource.Pads(0) = New GamepadSnapshot() With {.Connected = True}
        Require(Not input.Poll(0.016F, True).WaitingForNeutral, "Neutral controller did not rearm")
    End Sub

    Private Sub CheckSettings()
        ' A GUID keeps the file name unique per run; Finally deletes it even when a check throws.
        Dim filePath = Path.Combine(Path.GetTempPath(), "cr_gamepad_" & Guid.NewGuid().ToString("N") & ".json")
        Try
            ' A version 3 file with no gamepad section must load as version 6, keeping key and
            ' mouse values and gaining default gamepad bindings.
            Dim legacy = New GameInputBindings() With {.Version = 3, .MouseSensitivity = 0.45F, .InvertMouseY = True, .Gamepad = Nothing}
            legacy.Keys(GameAction.MoveForward) = 73
            File.WriteAllText(filePath, JsonSerializer.Serialize(legacy))
            Dim migrated = GameInputBindings.Load(filePath)
            Require(migrated.Version = 6 AndAlso migrated.Keys(GameAction.MoveForward) = 73 AndAlso migrated.MouseSensitivity = 0.45F AndAlso migrated.InvertMouseY AndAlso CInt(migrated.Gamepad.Buttons(GameAction.Fire)) = GamepadControl.RightTrigger, "Version 3 migration lost keyboard/mouse settings or gamepad defaults")

            migrated.Gamepad.MoveDeadZone = 0.3F : migrated.Gamepad.LookDeadZone = 0.4F : migrated.Gamepad.TriggerThreshold = 0.25F
            migrated.Gamepad.LookSpeed = 210.0F : migrated.Gamepad.ControllerIndex = 2 : migrated.Gamepad.InvertY = True
            migrated.Gamepad.Buttons(GameAction.Fire) = GamepadControl.LeftShoulder : migrated.Gamepad.Buttons(GameAction.PreviousWeapon) = GamepadControl.None
            migrated.Save(filePath)
            Dim loaded = GameInputBindings.Load(filePath)
            ' edited is changed below while loaded must stay unchanged, so Copy must not share the
            ' Buttons map.
            Dim edited = loaded.Copy()
            Require(loaded.Gamepad.LookSpeed = 210.0F AndAlso loaded.Gamepad.MoveDeadZone = 0.3F AndAlso loaded.Gamepad.LookDeadZone = 0.4F AndAlso loaded.Gamepad.TriggerThreshold = 0.25F AndAlso loaded.Gamepad.ControllerIndex = 2 AndAlso loaded.Gamepad.InvertY AndAlso CInt(loaded.Gamepad.Buttons(GameAction.Fire)) = GamepadControl.LeftShoulder, "Gamepad settings failed save/load")
            edited.Gamepad.Buttons(GameAction.Fire) = GamepadControl.B
            Require(CInt(loaded.Gamepad.Buttons(GameAction.Fire)) = GamepadControl.LeftShoulder, "Edited gamepad settings mutated active assignments")

            ' Each entry breaks exactly one numeric field: NaN, a zero look dead zone, speed 361,
            ' slot 4, threshold 1.0.
            Dim invalid = {New GamepadSettings() With {.MoveDeadZone = Single.NaN}, New GamepadSettings() With {.LookDeadZone = 0.0F}, New GamepadSettings() With {.LookSpeed = 361.0F}, New GamepadSettings() With {.ControllerIndex = 4}, New GamepadSettings() With {.TriggerThreshold = 1.0F}}
            For Each bad In invalid : Reject(bad) : Next
            Dim conflicting = New GamepadSettings()
            ' One settings object is reused: Start; X, which Reload already uses by default; two
            ' directions combined; then no Fire binding at all.
            conflicting.Buttons(GameAction.Fire) = GamepadControl.Start : Reject(conflicting)
            conflicting.Buttons(GameAction.Fire) = GamepadControl.X : Reject(conflicting)
            conflicting.Buttons(GameAction.Fire) = GamepadControl.DPadUp Or GamepadControl.DPadDown : Reject(conflicting)
            conflicting.Buttons.Remove(GameAction.Fire) : Reject(conflicting)
        Finally
            If File.Exists(filePath) Then File.Delete(filePath)
        End Try
    End Sub

    ''' <summary>
    ''' Passes only when Validate throws InvalidDataException. If Validate succeeds, the plain
    ''' Exception is not caught here and escapes, as does any other exception type.
    ''' </summary>
    Private Sub Reject(ByVal settings As GamepadSettings)
        Try
            settings.Validate()
            Throw New Exception("Invalid gamepad settings were accepted")
        Catch ex As InvalidDataException
        End Try
    End Sub

    ''' <summary>
    ''' Any failed condition throws, so the first broken expectation ends the run.
    ''' </summary>
    Private Sub Require(ByVal condition As Boolean, ByVal message As String)
        If Not condition Then Throw New Exception(message)
    End Sub
End Module
