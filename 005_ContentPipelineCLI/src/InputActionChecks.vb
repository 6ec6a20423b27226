' Exercises the input pipeline end to end and throws on the first broken expectation. It covers
' named action frames, ECS dispatch by context, keyboard, mouse and gamepad merging into game
' actions, raw packet decoding and gameplay consumption through the ECS. Run drives everything: it
' checks the generic action map and dispatcher itself, then calls CheckGameActions, CheckPackets
' and CheckEcsGameplay in that order. Each section builds its own objects. Failures surface as
' exceptions raised by Require.
Imports System.Numerics
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Input
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid

''' <summary>
''' Guards action semantics independently from physical input devices.
''' </summary>
Friend Module InputActionChecks
	''' <summary>
	''' The `actions` map persists across the steps below, so each Capture sees state left by the
	''' previous step.
	''' </summary>
	Public Sub Run()
		Dim actions As New InputActionMap({"Use", "Throttle"})

		actions.SetValue("Use", 1F)
		actions.SetValue("Throttle", .35F)
		' Capture returns a frame whose entries are indexed by action name. The first SetValue of
		' a nonzero value must register as Pressed as well as IsDown.
		Dim first = actions.Capture()
		Require(first("Use").Pressed AndAlso first("Use").IsDown AndAlso first("Throttle").Value = .35F,
				"Named action values/presses were lost")

		actions.SetValue("Use", 1F) ' Keyboard auto-repeat must not duplicate press.
		Dim held = actions.Capture()
		' Throttle was not set again before this capture, so it is expected to read as Released.
		' Re-reading `first` proves the older frame kept its 0.35 value after a newer capture.
		Require(Not held("Use").Pressed AndAlso held("Throttle").Released AndAlso first("Throttle").Value = .35F,
				"Frames shared state or held input repeated its edge")

		' Press and Release both happen before a capture. The frame must still report both edges
		' even though the action ends up not down.
		actions.Press("Use")
		actions.Release("Use")
		Dim tap = actions.Capture()
		Require(tap("Use").Pressed AndAlso tap("Use").Released AndAlso Not tap("Use").IsDown,
				"A fast tap between frames was lost")
		' After Reset, a capture must report no Released edge even though Use was last seen
		' releasing.
		actions.Reset()
		Require(Not actions.Capture()("Use").Released, "Reset leaked old releases into a new context")

		Dim ecsWorld As New World
		Dim sourceA = ecsWorld.CreateEntity()
		Dim sourceB = ecsWorld.CreateEntity()
		Dim disabled = ecsWorld.CreateEntity()
		Dim player As New InputReceiverComponent("Player")
		Dim spectator As New InputReceiverComponent("Spectator")
		Dim disabledPlayer As New InputReceiverComponent("Player") With {.Enabled=False}
		ecsWorld.AddComponent(sourceA, player)
		ecsWorld.AddComponent(sourceB, spectator)
		ecsWorld.AddComponent(disabled, disabledPlayer)
		' Only the enabled receiver whose context is "Player" should get the frame, by reference.
		' The Spectator receiver and the disabled Player receiver are expected to keep a frame
		' with Sequence 0.
		InputActionDispatcher.Dispatch(ecsWorld, "Player", first)
		Require(ReferenceEquals(player.Frame, first) AndAlso
				spectator.Frame.Sequence = 0 AndAlso disabledPlayer.Frame.Sequence = 0,
				"ECS dispatch crossed contexts or enabled a disabled receiver")
		' Clear must return receivers to a Sequence 0 frame.
		InputActionDispatcher.Clear(ecsWorld)
		Require(player.Frame.Sequence = 0, "Pause/reset retained an ECS input frame")

		' SetValue must reject NaN and infinity with ArgumentException. If it accepts a value, the
		' plain Exception thrown next is not an ArgumentException, so it escapes the Catch and
		' fails the run.
		For Each invalid In New Single() {Single.NaN, Single.PositiveInfinity}
			Try
				actions.SetValue("Use", invalid)
				Throw New Exception("Non-finite input value was accepted")
			Catch ex As ArgumentException
			End Try
		Next

		CheckGameActions()
		CheckPackets()
		CheckEcsGameplay()
	End Sub

	Private Sub CheckGameActions()
		Dim input As New GameActionInput(Nothing), frame As InputActionFrame
		' Key 82 drives Reload here. The repeated down call stands for auto-repeat and must not
		' add a second press edge.
		input.SetKey(82, True, True)
		input.SetKey(82, True, True)
		input.SetKey(82, False, True)
		frame = input.Capture(Nothing, .016F)
		Require(frame("Reload").Pressed AndAlso frame("Reload").Released AndAlso Not frame("Reload").IsDown,
				"Fast reload was lost or keyboard auto-repeat duplicated it")
		' A capture with no new key events must not replay the previous frame's press.
		Require(Not input.Capture(Nothing, .016F)("Reload").Pressed, "Reload press survived its consumed frame")

		input.SetMouseFire(True, True)
		input.SetMouseFire(False, True)
		Require(input.Capture(Nothing, .016F)("Fire").Pressed, "Fast mouse click was lost")
		input.AddMouseMotion(100, -30)
		input.AddMouseMotion(20, 10)
		frame = input.Capture(Nothing, .016F)
		' The two reports sum to (120, -20). The expected 24 and 4 imply a 0.2 scale, with the Y
		' sign flipped.
		Require(frame("LookDeltaX").Value = 24 AndAlso frame("LookDeltaY").Value = 4,
				"Mouse reports were not accumulated or inverted correctly")
		Require(input.Capture(Nothing, .016F)("LookDeltaX").Value = 0, "Mouse delta repeated on the next frame")

		' Key 87, listed at reset, and mouse fire held across the reset must not count as down
		' until each is released and pressed again.
		input.Reset({87}, True)
		input.SetKey(87, True, True)
		input.SetMouseFire(True, True)
		frame = input.Capture(Nothing, .016F)
		Require(Not frame("MoveForward").IsDown AndAlso Not frame("Fire").IsDown,
				"Held controls crossed a reset boundary")
		input.SetKey(87, False, True)
		input.SetKey(87, True, True)
		input.SetMouseFire(False, True)
		input.SetMouseFire(True, True)
		frame = input.Capture(Nothing, .016F)
		Require(frame("MoveForward").Pressed AndAlso frame("Fire").Pressed,
				"Releasing blocked controls did not re-arm input")
		' ReleaseMouseFire drops a held mouse fire.
		input.ReleaseMouseFire()
		Require(Not input.Capture(Nothing, .016F)("Fire").IsDown, "Gamepad handoff retained mouse fire")
		' When the mouse button is already up, the next click must still register as a press.
		input.SetMouseFire(False, True)
		input.ReleaseMouseFire()
		input.SetMouseFire(True, True)
		Require(input.Capture(Nothing, .016F)("Fire").Pressed,
				"Idle controller handoff blocked a fresh mouse click")

		' A key first reported down during the suppressed call must stay ignored when the same
		' hold is reported again unsuppressed.
		input.Reset(Nothing, False)
		input.SetKey(87, True, False)
		input.SetKey(87, True, True)
		Require(Not input.Capture(Nothing, .016F)("MoveForward").IsDown,
				"A press while input was suppressed leaked into gameplay")

		' Rebinding MoveForward to key 73 also sets a 0.4 mouse sensitivity and Y inversion, which
		' the look check below relies on.
		Dim bindings As New GameInputBindings With {.MouseSensitivity=.4F, .InvertMouseY=True}
		bindings.Keys(GameAction.MoveForward) = 73
		input.UpdateBindings(bindings)
		input.SetKey(87, True, True)
		input.SetKey(73, True, True)
		input.AddMouseMotion(10, 10)
		frame = input.Capture(New GamepadFrame With {
			.Move=New Vector2(.5F, -.5F),
			.Look=New Vector2(.25F, .5F)
		}, .1F)
		' The expected values follow the gamepad Move of (0.5, -0.5): MoveForward 0.5, StrafeRight
		' 0.5 and MoveBackward 0.
		Require(frame("MoveForward").Value = .5F AndAlso frame("MoveBackward").Value = 0 AndAlso
				frame("StrafeRight").Value = .5F,
				"Keyboard/gamepad movement did not share the action map")
		input.SetKey(83, True, True)
		Dim conflicting = input.Capture(New GamepadFrame With {.Move=New Vector2(0, .5F)}, .1F)
		' With opposing movement keys involved, the controller's movement must still come through
		' rather than cancelling to zero.
		Require(conflicting("MoveForward").Value = .5F AndAlso conflicting("MoveBackward").Value = 0,
				"Opposing keyboard keys suppressed controller movement")
		' The mouse part is 10 × 0.4 = 4. The analog part is stick 0.5 × LookSpeed × delta time
		' 0.1, so both contribute in the same per-frame units.
		Require(Math.Abs(frame("LookDeltaY").Value -
				(4F + .5F * bindings.Gamepad.LookSpeed * .1F)) < .001F,
				"Analog and mouse look used inconsistent units")
	End Sub

	Private Sub CheckPackets()
		For Each headerBytes In {4, 8}
			' The payload starts 16 bytes in for headerBytes 4 and 24 bytes in for 8, which is 8
			' plus twice headerBytes. Each buffer then holds a 24-byte payload, for 40 or 48 bytes
			' total.
			Dim payloadOffset = If(headerBytes = 8, 24, 16)
			Dim bytes(payloadOffset + 23) As Byte
			' Offset 4 carries the declared total size. Offset 0 is left zero, which decodes as a
			' mouse report.
			Array.Copy(BitConverter.GetBytes(CUInt(bytes.Length)), 0, bytes, 4, 4)
			Array.Copy(BitConverter.GetBytes(CUShort(1 Or 2)), 0, bytes, payloadOffset + 4, 2)
			Array.Copy(BitConverter.GetBytes(-150), 0, bytes, payloadOffset + 12, 4)
			Array.Copy(BitConverter.GetBytes(70), 0, bytes, payloadOffset + 16, 4)
			Dim packet As RawInputPacket
			Require(RawInputPacket.TryDecode(bytes, bytes.Length, packet, headerBytes) AndAlso
					packet.Kind = RawInputKind.Mouse AndAlso packet.X = -150 AndAlso packet.Y = 70 AndAlso
					packet.ButtonFlags = (1 Or 2),
					"Raw mouse union layout was decoded incorrectly")
			' A length cut off 4 bytes into the payload must fail decoding.
			Require(Not RawInputPacket.TryDecode(bytes, payloadOffset + 4, packet, headerBytes),
					"Truncated raw input was accepted")

			' Writing 1 at offset 0 turns the same buffer into a keyboard report. The key is a
			' 16-bit value at payload offset 6.
			Array.Copy(BitConverter.GetBytes(1UI), 0, bytes, 0, 4)
			Array.Copy(BitConverter.GetBytes(CUShort(87)), 0, bytes, payloadOffset + 6, 2)
			Require(RawInputPacket.TryDecode(bytes, bytes.Length, packet, headerBytes) AndAlso
					packet.Kind = RawInputKind.Keyboard AndAlso packet.Key = 87 AndAlso packet.KeyDown,
					"Raw keyboard layout was decoded incorrectly")
			' A flag value of 1 at payload offset 2 must decode as a key release.
			bytes(payloadOffset + 2) = 1
			Require(RawInputPacket.TryDecode(bytes, bytes.Length, packet, headerBytes) AndAlso Not packet.KeyDown,
					"Raw keyboard break was interpreted as make")
			' This overwrites the low byte of key 87, making the key value 255, which must be
			' rejected.
			bytes(payloadOffset + 6) = 255
			Require(Not RawInputPacket.TryDecode(bytes, bytes.Length, packet, headerBytes),
					"Keyboard overrun was dispatched")
			' A declared size larger than the buffer must fail even though the length argument is
			' unchanged.
			Array.Copy(BitConverter.GetBytes(UInt32.MaxValue), 0, bytes, 4, 4)
			Require(Not RawInputPacket.TryDecode(bytes, bytes.Length, packet, headerBytes),
					"Oversized packet was accepted")
		Next

		Dim absolute As New RawMouseMotion
		Dim report As New RawInputPacket With {
			.Kind=RawInputKind.Mouse,
			.MouseFlags=1 Or 2,
			.Device=New IntPtr(1),
			.X=20000,
			.Y=30000
		}
		' An absolute-position report has no prior position, so the first one per device only sets
		' a baseline and yields zero.
		Require(absolute.Delta(report, 1920, 1080, 3840, 1080) = Vector2.Zero,
				"Absolute mouse jumped on its first report")
		report.X += 1000
		' A 1000-unit step in X is expected to come out near 58.58 pixels, scaled against the
		' 3840-wide virtual desktop. Y is unchanged, so it yields 0.
		Dim delta = absolute.Delta(report, 1920, 1080, 3840, 1080)
		Require(Math.Abs(delta.X - 58.579384!) < .01 AndAlso delta.Y = 0,
				"Absolute mouse ignored virtual-desktop scaling")
		' A new device handle starts its own baseline instead of measuring against device 1.
		report.Device = New IntPtr(2)
		Require(absolute.Delta(report, 1920, 1080, 3840, 1080) = Vector2.Zero,
				"Absolute devices shared a baseline")
		' Reset discards all baselines, so device 2 starts over.
		absolute.Reset()
		Require(absolute.Delta(report, 1920, 1080, 3840, 1080) = Vector2.Zero,
				"Capture reset retained an absolute mouse baseline")
	End Sub

	Private Sub CheckEcsGameplay()
		Dim map As New GridMap(10, 10)
		Dim floor = map.AddLayer("Floor")
		For y = 0 To 9
			For x = 0 To 9
				floor.SetCell(x, y, New Cell With {.Primitive=CellPrimitiveType.Cube})
			Next
		Next
		Dim itemScene As New Scene
		' The spawn item and the controller both start at (4.5, 4.5) on a fully floored 10×10
		' grid.
		Dim item = GameplayAuthoring.CreateItem(GameplayItemKind.PlayerSpawn, 1, 4.5F, 4.5F, 0)
		itemScene.Entities.Add(item)
		Dim runtime As New EngineRuntime
		runtime.CreateAndActivateWorld("Input", itemScene)
		Dim controller As New GridPlayerController(map, 4.5F, 4.5F, 0, 0F, 0F, Nothing, Nothing)
		Dim session As New CombatSession(runtime, map, controller, Nothing, Nothing)
		Dim inputSystem As New PlayerInputSystem(runtime, controller, session)
		Dim live As New GameActionInput(Nothing)
		live.SetKey(87, True, True)
		live.SetKey(32, True, True)
		Dim frame = live.Capture(Nothing, .1F)
		' Submit hands over the frame and Update applies it. With key 87 and key 32 held, the test
		' expects Y to grow past 4.7 and exactly one shot. The receiver on entity 1 must hold the
		' submitted frame.
		inputSystem.Submit(frame)
		inputSystem.Update(.1F)
		Require(controller.Y > 4.7F AndAlso session.ShotsFired = 1 AndAlso
				ReferenceEquals(runtime.Worlds.ActiveWorld.World.GetComponent(Of InputReceiverComponent)(New TaldaNex.Engine.Core.ECS.Entity(1)).Frame, frame),
				"Gameplay did not consume its ECS action receiver")
		Dim heldY = controller.Y
		' A second Update without a new Submit must neither move nor fire again, so each submitted
		' frame is used once.
		inputSystem.Update(.1F)
		Require(controller.Y = heldY AndAlso session.ShotsFired = 1, "A frame was consumed twice")
		' While the runtime is paused, a submitted frame must not move the controller.
		runtime.IsPaused = True
		inputSystem.Submit(live.Capture(Nothing, .1F))
		inputSystem.Update(.1F)
		Require(controller.Y = heldY, "Paused ECS system consumed movement")
		inputSystem.Clear()
		Require(inputSystem.Receiver.Frame.Sequence = 0, "Input receiver was not cleared on reset")

		' After Snapshot writes ECS state back into the scene, no entity may carry an
		' InputReceiverComponent entry.
		SceneEcsBridge.Snapshot(runtime.Worlds.ActiveWorld.World, itemScene)
		Require(Not itemScene.Entities.Any(Function(entity) entity.Components.ContainsKey(
				NameOf(InputReceiverComponent))), "Transient input leaked into scene/checkpoint data")
	End Sub

	''' <summary>
	''' Throws a plain Exception carrying the message when the condition is false. That exception
	''' ends the whole run.
	''' </summary>
	Private Sub Require(VALUE As Boolean, MESSAGE As String)
		If Not VALUE Then Throw New Exception(MESSAGE)
	End Sub
End Module
