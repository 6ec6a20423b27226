' Shows a WPF dialog that edits keyboard, mouse and gamepad controls on a private copy of the
' bindings it receives, and writes that copy to the settings path only when Save succeeds.
' Keyboard rows are rebuilt from the copy after every change. Gamepad rows are combo boxes kept in
' step with the copy under a guard flag, so selections set from code do not re-enter the change
' handler. Both kinds of assignment swap with any other action already using the chosen input.
' Slider and checkbox values reach the copy only at save, and callers read SavedBindings after a
' true dialog result.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports TaldaNex.Engine.Core.Runtime

Public Partial Class InputSettingsWindow
    Inherits Window

    ''' <summary>
    ''' Returns a new copy on each read, so callers cannot change the window's working set through
    ''' it.
    ''' </summary>
    Public ReadOnly Property SavedBindings As GameInputBindings
        Get
            Return _edited.Copy()
        End Get
    End Property

    ''' <summary>
    ''' Working copy of the bindings; Defaults replaces the whole object, so rows and device
    ''' controls must be reloaded from it afterwards.
    ''' </summary>
    Private _edited As GameInputBindings
    Private ReadOnly _settingsPath As String
    ''' <summary>
    ''' Holds the action waiting for a key press, or Nothing when no capture is in progress.
    ''' </summary>
    Private _pendingAction As GameAction?
    Private ReadOnly _buttons As New Dictionary(Of GameAction, Button)()
    Private ReadOnly _gamepadButtons As New Dictionary(Of GameAction, ComboBox)()
    ''' <summary>
    ''' True while combo selections are being set from code, which tells OnGamepadAssignmentChanged
    ''' to ignore the resulting events.
    ''' </summary>
    Private _refreshingGamepad As Boolean

    Public Sub New(bindings As GameInputBindings, settingsPath As String)
        InitializeComponent()
        ' Editing a copy leaves the caller's bindings untouched if the dialog is cancelled or
        ' closed.
        _edited = bindings.Copy()
        _settingsPath = settingsPath
        RefreshRows()
        LoadDeviceSettings()
    End Sub

    ''' <summary>
    ''' Rebuilds one row per GameAction value from _edited, which also puts back the key label on a
    ''' row that showed "Press a key...".
    ''' </summary>
    Private Sub RefreshRows()
        BindingRows.Children.Clear()
        _buttons.Clear()
        For Each action As GameAction In [Enum].GetValues(GetType(GameAction))
            Dim row As New DockPanel With {.Margin = New Thickness(0, 2, 0, 2)}
            Dim button As New Button With {.Content = KeyLabel(_edited.Keys(action)), .Tag = action, .Width = 120, .Padding = New Thickness(8, 4, 8, 4)}
            DockPanel.SetDock(button, Dock.Right)
            AddHandler button.Click, AddressOf OnAssignClick
            row.Children.Add(button)
            row.Children.Add(New TextBlock With {.Text = ActionLabel(action), .VerticalAlignment = VerticalAlignment.Center})
            BindingRows.Children.Add(row)
            _buttons.Add(action, button)
        Next
    End Sub

    Private Sub LoadDeviceSettings()
        SensitivitySlider.Value = _edited.MouseSensitivity
        InvertMouseBox.IsChecked = _edited.InvertMouseY
        GamepadEnabledBox.IsChecked = _edited.Gamepad.Enabled
        ' Slot list item 0 stands for ControllerIndex -1, so the index is shifted by one here and
        ' shifted back on save; ControllerIndex 0 selects item 1.
        ControllerSlotBox.SelectedIndex = _edited.Gamepad.ControllerIndex + 1
        MoveDeadZoneSlider.Value = _edited.Gamepad.MoveDeadZone
        LookDeadZoneSlider.Value = _edited.Gamepad.LookDeadZone
        TriggerThresholdSlider.Value = _edited.Gamepad.TriggerThreshold
        GamepadLookSpeedSlider.Value = _edited.Gamepad.LookSpeed
        InvertGamepadBox.IsChecked = _edited.Gamepad.InvertY
        RefreshGamepadRows()
    End Sub

    Private Sub RefreshGamepadRows()
        ' Setting SelectedValue below raises SelectionChanged; the flag, cleared in Finally even
        ' if building fails, keeps the handler from treating this as a user choice.
        _refreshingGamepad = True
        Try
            GamepadBindingRows.Children.Clear()
            AdditionalGamepadBindingRows.Children.Clear()
            _gamepadButtons.Clear()
            Dim preferredActions() As GameAction = {
                GameAction.Fire, GameAction.Run, GameAction.Reload, GameAction.PreviousWeapon,
                GameAction.NextWeapon, GameAction.StairUp, GameAction.StairDown
            }
            ' Preferred actions come first in the listed order, then every other action in enum
            ' order; Except keeps the preferred ones from appearing twice.
            For Each action In preferredActions.Concat([Enum].GetValues(GetType(GameAction)).Cast(Of GameAction)().Except(preferredActions))
                Dim row As New DockPanel With {.Margin = New Thickness(0, 2, 0, 2)}
                Dim combo As New ComboBox With {
                    .Tag = action,
                    .Width = 185,
                    .Padding = New Thickness(4),
                    .SelectedValuePath = "Tag"
                }
                For Each control In [Enum].GetValues(GetType(GamepadControl)).Cast(Of GamepadControl)().Where(Function(value) GamepadSettings.IsBindable(value))
                    combo.Items.Add(New ComboBoxItem With {.Content = GamepadSettings.Label(control), .Tag = control})
                Next
                ' If the stored control is not among the bindable items, the combo shows no
                ' selection.
                combo.SelectedValue = _edited.Gamepad.Buttons(action)
                AddHandler combo.SelectionChanged, AddressOf OnGamepadAssignmentChanged
                DockPanel.SetDock(combo, Dock.Right)
                row.Children.Add(combo)
                row.Children.Add(New TextBlock With {.Text = ActionLabel(action), .VerticalAlignment = VerticalAlignment.Center})
                If preferredActions.Contains(action) Then
                    GamepadBindingRows.Children.Add(row)
                Else
                    AdditionalGamepadBindingRows.Children.Add(row)
                End If
                _gamepadButtons.Add(action, combo)
            Next
        Finally
            _refreshingGamepad = False
        End Try
    End Sub

    Private Sub OnGamepadAssignmentChanged(sender As Object, e As SelectionChangedEventArgs)
        If _refreshingGamepad Then Return
        Dim combo = DirectCast(sender, ComboBox)
        If combo.SelectedValue Is Nothing Then Return
        Dim action = CType(combo.Tag, GameAction)
        Dim selected = CType(combo.SelectedValue, GamepadControl)
        Dim current = _edited.Gamepad.Buttons(action)
        ' An action already holding the chosen control takes over this action's previous one: with
        ' Fire on A and Reload on B, choosing B for Fire leaves Reload on A. None is never
        ' swapped, so several actions can be unbound at once.
        If selected <> GamepadControl.None Then
            For Each other In _edited.Gamepad.Buttons.Keys.ToArray()
                If other <> action AndAlso _edited.Gamepad.Buttons(other) = selected Then
                    _edited.Gamepad.Buttons(other) = current
                End If
            Next
        End If
        _edited.Gamepad.Buttons(action) = selected
        ' All combos are re-synced because the swap may have changed a row other than the one the
        ' user touched.
        _refreshingGamepad = True
        Try
            For Each pair In _gamepadButtons
                pair.Value.SelectedValue = _edited.Gamepad.Buttons(pair.Key)
            Next
        Finally
            _refreshingGamepad = False
        End Try
        MessageText.Text = $"{ActionLabel(action)}: {GamepadSettings.Label(selected)}. Choose Save to apply."
    End Sub

    Private Shared Function KeyLabel(key As Integer) As String
        ' Both shift keys are stored as virtual key 16 (see OnBindingPreviewKeyDown), so that code
        ' is labelled "Shift" directly.
        Return If(key = 16, "Shift", KeyInterop.KeyFromVirtualKey(key).ToString())
    End Function

    Private Shared Function ActionLabel(action As GameAction) As String
        Select Case action
            Case GameAction.MoveForward : Return "Move forward"
            Case GameAction.MoveBackward : Return "Move backward"
            Case GameAction.StrafeLeft : Return "Strafe left"
            Case GameAction.StrafeRight : Return "Strafe right"
            Case GameAction.TurnLeft : Return "Turn left"
            Case GameAction.TurnRight : Return "Turn right"
            Case GameAction.LookUp : Return "Look up"
            Case GameAction.LookDown : Return "Look down"
            Case GameAction.StairUp : Return "Stair up shortcut"
            Case GameAction.StairDown : Return "Stair down shortcut"
            Case GameAction.Fire : Return "Fire"
            Case GameAction.Reload : Return "Reload"
            Case GameAction.Run : Return "Run (hold)"
            Case GameAction.PreviousWeapon : Return "Previous weapon"
            Case GameAction.NextWeapon : Return "Next weapon"
            Case GameAction.Weapon1, GameAction.Weapon2, GameAction.Weapon3, GameAction.Weapon4,
                    GameAction.Weapon5, GameAction.Weapon6, GameAction.Weapon7, GameAction.Weapon8
                ' The number is the offset from Weapon1 plus one, so the slot values must stay
                ' consecutive; Weapon3 yields 3 only if it sits two above Weapon1.
                Return "Weapon slot " & (CInt(action) - CInt(GameAction.Weapon1) + 1).ToString()
            Case Else : Return action.ToString()
        End Select
    End Function

    Private Sub OnControlTabChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Returns early if the named tab control is not yet available; switching away from the
        ' first tab cancels a pending key capture.
        If ControlTabs Is Nothing OrElse ControlTabs.SelectedIndex = 0 OrElse Not _pendingAction.HasValue Then Return
        _pendingAction = Nothing
        RefreshRows()
        MessageText.Text = "Key selection cancelled."
    End Sub

    Private Sub OnAssignClick(sender As Object, e As RoutedEventArgs)
        ' Rebuilding first restores the label of any row still waiting for a key before the new
        ' capture starts.
        RefreshRows()
        _pendingAction = CType(DirectCast(sender, Button).Tag, GameAction)
        _buttons(_pendingAction.Value).Content = "Press a key..."
        _buttons(_pendingAction.Value).Focus()
        MessageText.Text = "Escape cancels key selection. Assigning a used key swaps the two bindings."
    End Sub

    Private Sub OnBindingPreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Escape is checked before everything else, so it can never be bound; it cancels a
        ' capture, or closes the dialog when none is pending.
        If e.Key = Key.Escape Then
            If _pendingAction.HasValue Then
                _pendingAction = Nothing
                RefreshRows()
                MessageText.Text = "Key selection cancelled."
            Else
                DialogResult = False
            End If
            e.Handled = True
            Return
        End If
        ' With no capture pending, other keys are left unhandled for normal window behaviour.
        If Not _pendingAction.HasValue Then Return
        e.Handled = True
        Dim virtualKey = KeyInterop.VirtualKeyFromKey(e.Key)
        ' 160 and 161 are the Windows left and right shift virtual keys; both become the generic
        ' shift code 16 so either key triggers the binding.
        If virtualKey = 160 OrElse virtualKey = 161 Then virtualKey = 16
        If Not GameInputBindings.IsBindableKey(virtualKey) Then
            MessageText.Text = "Choose a letter, number, arrow or function key. Escape, Tab, F10, Ctrl, Alt and Windows keys are reserved."
            Return
        End If
        Dim action = _pendingAction.Value
        Dim previous = _edited.Keys(action)
        ' This uses the same swap as the gamepad: an action already on the new key takes the
        ' previous key. ToArray lets values change while looping over the keys.
        For Each otherAction In _edited.Keys.Keys.ToArray()
            If otherAction <> action AndAlso _edited.Keys(otherAction) = virtualKey Then
                _edited.Keys(otherAction) = previous
            End If
        Next
        _edited.Keys(action) = virtualKey
        _pendingAction = Nothing
        RefreshRows()
        MessageText.Text = $"{ActionLabel(action)} assigned to {KeyLabel(virtualKey)}."
    End Sub

    Private Sub OnDefaultsClick(sender As Object, e As RoutedEventArgs)
        ' Replaces the working copy and reloads the sliders and gamepad rows from it; nothing is
        ' written to disk until Save.
        _edited = New GameInputBindings()
        _pendingAction = Nothing
        LoadDeviceSettings()
        RefreshRows()
        MessageText.Text = "Defaults restored. Choose Save to apply them."
    End Sub

    Private Sub OnCancelClick(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    Private Sub OnSaveClick(sender As Object, e As RoutedEventArgs)
        Try
            ' Device controls are copied into the bindings only here; a checkbox with no value
            ' counts as false.
            _edited.MouseSensitivity = CSng(SensitivitySlider.Value)
            _edited.InvertMouseY = InvertMouseBox.IsChecked.GetValueOrDefault()
            _edited.Gamepad.Enabled = GamepadEnabledBox.IsChecked.GetValueOrDefault()
            _edited.Gamepad.ControllerIndex = ControllerSlotBox.SelectedIndex - 1
            _edited.Gamepad.MoveDeadZone = CSng(MoveDeadZoneSlider.Value)
            _edited.Gamepad.LookDeadZone = CSng(LookDeadZoneSlider.Value)
            _edited.Gamepad.TriggerThreshold = CSng(TriggerThresholdSlider.Value)
            _edited.Gamepad.LookSpeed = CSng(GamepadLookSpeedSlider.Value)
            _edited.Gamepad.InvertY = InvertGamepadBox.IsChecked.GetValueOrDefault()
            ' If saving throws, the dialog stays open and shows the message, while _edited keeps
            ' the values copied above.
            _edited.Save(_settingsPath)
            DialogResult = True
        Catch ex As Exception
            MessageText.Text = $"Unable to save controls: {ex.Message}"
        End Try
    End Sub
End Class
