' Provides a WPF dialog that edits working copies of a starting weapon and the loadout's extra
' weapons, and passes them to a save callback only when Apply succeeds. Picking a weapon in the
' left list shows its properties as inputs built by reflection on the right. Changing the
' selection, adding a weapon, opening the animation editor and applying each first commit the
' visible inputs back into the edited weapon. The `_sync` flag mutes the selection handler while
' code resets item sources or selection, and index 0 of the working list holds the starting
' weapon.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports TaldaNex.Engine.Core.Components

Public Class WeaponLoadoutWindow
    Inherits Window

    ''' <summary>
    ''' Working copies: element 0 is the primary weapon and the rest come from the loadout, so edits
    ''' here do not reach the caller's objects until save runs.
    ''' </summary>
    Private ReadOnly _weapons As New List(Of WeaponComponent)
    Private ReadOnly _list As New ListBox With {.DisplayMemberPath = "DisplayName", .MinWidth = 170, .Margin = New Thickness(0, 0, 12, 0)}
    Private ReadOnly _fields As New StackPanel
    ''' <summary>
    ''' Maps each reflected property to its input control for the weapon in `_editing`; `ShowFields`
    ''' rebuilds it and `CommitFields` reads it.
    ''' </summary>
    Private ReadOnly _inputs As New Dictionary(Of PropertyInfo, Control)()
    Private ReadOnly _selected As New ComboBox With {.DisplayMemberPath = "DisplayName", .SelectedValuePath = "Id"}
    Private ReadOnly _error As New TextBlock With {.Foreground = Brushes.Firebrick, .TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _contentRoot As String
    Private _editing As WeaponComponent
    ''' <summary>
    ''' True while code changes `ItemsSource` or selection, so `ShowSelection` ignores those
    ''' `SelectionChanged` events instead of committing and rebuilding fields mid-update.
    ''' </summary>
    Private _sync As Boolean

    Public Sub New(ByVal primary As WeaponComponent, ByVal loadout As WeaponLoadoutComponent, ByVal save As Action(Of WeaponComponent, WeaponLoadoutComponent), Optional contentRoot As String = Nothing)
        MyBase.New
        _contentRoot = contentRoot
        ' `RegisterName` throws when the element has no name scope, and a window built in code
        ' gets none, so one is attached before the named controls are registered.
        NameScope.SetNameScope(Me, New NameScope())
        Title = "Weapons and loadout"
        Width = 860
        Height = 820
        MinWidth = 700
        MinHeight = 600

        ' Added first so the starting weapon sits at index 0, which `RemoveSelectedWeapon`, the
        ' `Owned` checkbox rule and `Apply` all depend on.
        _weapons.Add(primary.Copy())
        _weapons.AddRange(loadout.Weapons.Select(Function(item) item.Copy()))

        Dim root As New DockPanel With {.Margin = New Thickness(12)}
        Dim toolbar As New StackPanel()
        toolbar.Children.Add(New TextBlock With {
            .Text = "Define up to eight weapons. The first is the starting weapon. Uncheck Start owned to unlock an additional weapon through a pickup. IDs link weapon and ammo pickups; use the same IDs and attack kinds in every project level.",
            .TextWrapping = TextWrapping.Wrap
        })
        toolbar.Children.Add(New TextBlock With {.Text = "Initially equipped", .Margin = New Thickness(0, 8, 0, 2)})

        RegisterName("InitialWeapon", _selected)
        toolbar.Children.Add(_selected)

        Dim weaponButtons As New WrapPanel() With {.Margin = New Thickness(0, 8, 0, 8)}
        For Each kind In [Enum].GetValues(Of WeaponAttackKind)()
            Dim currentKind = kind
            Dim addButton = New Button() With {
                .Content = "Add " & currentKind.ToString(),
                .Margin = New Thickness(0, 0, 8, 0),
                .Padding = New Thickness(8, 4, 8, 4)
            }
            RegisterName("Add" & currentKind.ToString() & "Weapon", addButton)
            AddHandler addButton.Click, Sub() AddWeapon(currentKind)
            weaponButtons.Children.Add(addButton)
        Next
        Dim removeButton = New Button() With {
            .Content = "Remove selected",
            .Padding = New Thickness(8, 4, 8, 4)
        }
        RegisterName("RemoveWeapon", removeButton)
        AddHandler removeButton.Click, Sub() RemoveSelectedWeapon()
        weaponButtons.Children.Add(removeButton)
        Dim animationButton = New Button() With {
            .Content = "Held weapon animation...",
            .Margin = New Thickness(8, 0, 0, 0),
            .Padding = New Thickness(8, 4, 8, 4)
        }
        RegisterName("EditWeaponAnimation", animationButton)
        AddHandler animationButton.Click, Sub() OpenAnimationEditor()
        weaponButtons.Children.Add(animationButton)
        toolbar.Children.Add(weaponButtons)
        DockPanel.SetDock(toolbar, Dock.Top)
        root.Children.Add(toolbar)

        Dim footer As New StackPanel()
        footer.Children.Add(_error)
        Dim applyButton = New Button() With {
            .Content = "Apply loadout",
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Padding = New Thickness(12, 6, 12, 6)
        }
        RegisterName("ApplyLoadout", applyButton)
        AddHandler applyButton.Click, Sub() Apply(save)
        footer.Children.Add(applyButton)
        DockPanel.SetDock(footer, Dock.Bottom)
        root.Children.Add(footer)
        DockPanel.SetDock(_list, Dock.Left)
        root.Children.Add(_list)
        root.Children.Add(New ScrollViewer With {.Content = _fields, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        RegisterName("WeaponList", _list)
        Content = root
        AddHandler _list.SelectionChanged, Sub() ShowSelection()
        ' Opens with the starting weapon shown in the list while the equipped combo takes the
        ' loadout's stored selected ID.
        RefreshLists(_weapons(0), loadout.SelectedWeaponId)
    End Sub

    Public Function CreateAnimationEditor() As WeaponAnimationWindow
        ' Committing first means an invalid input raises its error here, before an editor opens on
        ' stale values.
        CommitFields()
        If _editing Is Nothing Then
            Throw New InvalidOperationException("Select a weapon first.")
        End If
        Return New WeaponAnimationWindow(_editing.View, _editing.ReloadDuration, _contentRoot)
    End Function

    Public Sub ApplyAnimationSettings(ByVal settings As WeaponViewComponent)
        CommitFields()
        ' Settings are validated before the weapon is touched, and a copy is stored so the
        ' editor's object stays separate from the weapon.
        settings.Validate()
        If _editing Is Nothing Then
            Throw New InvalidOperationException("Select a weapon first.")
        End If
        _editing.View = settings.Copy()
    End Sub

    Private Sub AddWeapon(ByVal kind As WeaponAttackKind)
        Try
            CommitFields()
            ' The count includes the starting weapon, so at most seven extra weapons reach the
            ' loadout.
            If _weapons.Count >= 8 Then
                Throw New InvalidDataException("A loadout allows at most eight weapons.")
            End If

            ' Melee and Projectile use the loadout factories; any other kind gets a default weapon
            ' that is not owned at start.
            Dim weapon = If(kind = WeaponAttackKind.Melee,
                WeaponLoadoutComponent.Melee(),
                If(kind = WeaponAttackKind.Projectile,
                    WeaponLoadoutComponent.Projectile(),
                    New WeaponComponent() With {.Owned = False}))

            ' Appends 2, 3, … until the ID is free: with base "blade" and both "blade" and
            ' "blade2" taken, the loop tries "blade2", then settles on "blade3".
            Dim baseId = weapon.Id
            Dim suffix = 2
            While _weapons.Any(Function(item) item.Id = weapon.Id)
                weapon.Id = baseId & suffix.ToString(Globalization.CultureInfo.InvariantCulture)
                suffix += 1
            End While

            _weapons.Add(weapon)
            ' Passing the combo's current value keeps the initially equipped choice while the new
            ' weapon becomes the list selection.
            RefreshLists(weapon, CStr(_selected.SelectedValue))
            _error.Text = ""
        Catch ex As Exception
            _error.Text = ex.Message
        End Try
    End Sub

    Private Sub RefreshLists(ByVal weapon As WeaponComponent, ByVal selectedId As String)
        _sync = True
        ' A plain `List` raises no change notifications, so clearing and resetting `ItemsSource`
        ' makes both controls re-read it.
        _list.ItemsSource = Nothing
        _list.ItemsSource = _weapons
        _list.SelectedItem = weapon
        _selected.ItemsSource = Nothing
        _selected.ItemsSource = _weapons
        _selected.SelectedValue = selectedId
        _sync = False
        ' Runs after `_sync` is cleared; it rebuilds the inputs without committing the previous
        ' ones.
        ShowFields(weapon)
    End Sub

    Private Sub ShowFields(ByVal weapon As WeaponComponent)
        _editing = weapon
        _fields.Children.Clear()
        _inputs.Clear()
        If weapon Is Nothing Then
            Return
        End If

        ' `View` is left out because the animation window edits it; booleans get checkboxes, enums
        ' get combos, and everything else gets invariant-culture text.
        For Each [property] In GetType(WeaponComponent).GetProperties().Where(Function(item) item.CanWrite AndAlso item.Name <> "View")
            ' Splits camel case for display, e.g. "ReloadDuration" becomes "Reload Duration".
            Dim label = Text.RegularExpressions.Regex.Replace([property].Name, "([a-z])([A-Z])", "$1 $2")
            If [property].Name = "Owned" Then
                label = "Start owned (pickup unlocks when unchecked)"
            End If
            Dim input As Control
            If [property].PropertyType Is GetType(Boolean) Then
                Dim check As New CheckBox()
                check.IsChecked = CBool([property].GetValue(weapon))
                check.Content = label
                ' Every checkbox of the starting weapon is disabled, so its boolean flags cannot
                ' be changed here.
                check.IsEnabled = weapon IsNot _weapons(0)
                input = check
            ElseIf [property].PropertyType.IsEnum Then
                Dim combo As New ComboBox()
                combo.ItemsSource = [Enum].GetValues([property].PropertyType)
                combo.SelectedItem = [property].GetValue(weapon)
                input = combo
            Else
                input = New TextBox With {.Text = Convert.ToString([property].GetValue(weapon), Globalization.CultureInfo.InvariantCulture)}
            End If
            ' A checkbox shows its label as its own content, so only the other inputs get a
            ' separate caption.
            If Not TypeOf input Is CheckBox Then
                _fields.Children.Add(New TextBlock With {.Text = label})
            End If
            input.Margin = New Thickness(0, 2, 0, 8)
            _fields.Children.Add(input)
            _inputs([property]) = input
            input.Tag = [property].Name
        Next
        _fields.Children.Add(New TextBlock With {.Text = "Damage, range and interval apply to every attack. Melee uses zero magazine/reserve capacities and reach up to 5 units; its arc is in degrees. Projectile speed is in units/second. New weapon pickups grant the authored starting ammo; duplicates supply Pickup amount reserve rounds.", .TextWrapping = TextWrapping.Wrap})
    End Sub

    Private Sub CommitFields()
        If _editing Is Nothing Then
            Return
        End If

        ' Values are written into a copy first, so a failed conversion, `Validate` or a duplicate
        ' ID leaves `_editing` unchanged; only the checked values are copied back.
        Dim edited = _editing.Copy()
        ' Captured before `Items.Refresh`, which can disturb the combo's selection, and restored
        ' afterwards.
        Dim initial = _selected.SelectedItem
        For Each item In _inputs
            Dim value As Object
            If TypeOf item.Value Is CheckBox Then
                value = CType(item.Value, CheckBox).IsChecked
            ElseIf TypeOf item.Value Is ComboBox Then
                value = CType(item.Value, ComboBox).SelectedItem
            Else
                ' Text that does not convert to the property type makes `ChangeType` throw;
                ' callers catch it and show the message in `_error`.
                value = Convert.ChangeType(CType(item.Value, TextBox).Text.Trim(), item.Key.PropertyType, Globalization.CultureInfo.InvariantCulture)
            End If
            item.Key.SetValue(edited, value)
        Next

        edited.Validate()
        If _weapons.Any(Function(item) item IsNot _editing AndAlso item.Id = edited.Id) Then
            Throw New InvalidDataException("Each weapon needs a unique ID.")
        End If
        For Each [property] In _inputs.Keys
            [property].SetValue(_editing, [property].GetValue(edited))
        Next
        _sync = True
        Try
            ' Refreshing both item views makes an edited display name or ID appear without
            ' resetting `ItemsSource`.
            _list.Items.Refresh()
            _selected.Items.Refresh()
            _selected.SelectedItem = initial
        Finally
            _sync = False
        End Try
    End Sub

    Private Sub RemoveSelectedWeapon()
        ' Index -1 (nothing selected) and index 0 (the starting weapon) are both refused.
        If _list.SelectedIndex <= 0 Then
            _error.Text = "The starting weapon cannot be removed."
            Return
        End If
        _sync = True
        ' The list is bound directly to `_weapons`, so the list index is the index in `_weapons`;
        ' clearing `_editing` stops the removed weapon's inputs from being committed.
        _weapons.RemoveAt(_list.SelectedIndex)
        _editing = Nothing
        _sync = False
        ' Removal resets both the list selection and the initially equipped choice to the starting
        ' weapon.
        RefreshLists(_weapons(0), _weapons(0).Id)
    End Sub

    Private Sub OpenAnimationEditor()
        Try
            Dim editor = CreateAnimationEditor()
            editor.Owner = Me
            editor.WindowStartupLocation = WindowStartupLocation.CenterOwner
            ' `ShowDialog` returns a nullable Boolean; a cancelled or closed dialog leaves the
            ' weapon's view untouched.
            If editor.ShowDialog() Then
                ApplyAnimationSettings(editor.Settings)
            End If
        Catch ex As Exception
            _error.Text = ex.Message
        End Try
    End Sub

    Private Sub ShowSelection()
        If _sync Then
            Return
        End If
        Try
            ' The previous weapon's inputs are committed before the new selection's fields replace
            ' them.
            CommitFields()
            ShowFields(TryCast(_list.SelectedItem, WeaponComponent))
            _error.Text = ""
        Catch ex As Exception
            ' On a commit error the list goes back to the weapon being edited, under `_sync`, so
            ' its invalid inputs stay visible beside the message.
            _error.Text = ex.Message
            _sync = True
            _list.SelectedItem = _editing
            _sync = False
        End Try
    End Sub

    Private Sub Apply(ByVal save As Action(Of WeaponComponent, WeaponLoadoutComponent))
        Try
            CommitFields()
            Dim loadout As New WeaponLoadoutComponent()
            ' `Skip(1)` keeps the starting weapon out of the loadout's list; it is passed to save
            ' separately.
            loadout.Weapons = _weapons.Skip(1).Select(Function(item) item.Copy()).ToList()
            loadout.SelectedWeaponId = CType(_selected.SelectedValue, String)
            Dim bundle As WeaponLoadoutComponent = loadout
            ' The loadout is checked against the starting weapon; save is called and the window
            ' closes only when every step succeeds, otherwise the message shows in `_error`.
            bundle.Validate(_weapons(0))
            save(_weapons(0).Copy(), bundle)
            Close()
        Catch ex As Exception
            _error.Text = ex.Message
        End Try
    End Sub
End Class
