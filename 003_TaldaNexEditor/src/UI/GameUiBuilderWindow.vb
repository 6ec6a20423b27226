' Provides a WPF dialog for editing an in-game UI document, with screens on the left, widget
' properties on the right and a scaled preview canvas in the middle. Edits come from text fields,
' combo boxes or mouse drags. Attempt runs each field-based edit and turns thrown exceptions into
' the status line message. Each mutation first takes a JSON snapshot, and Remember pushes it onto
' the undo stack only if the document really changed. After a change, RefreshAll rebinds the lists
' and restores the selection by Id, and RefreshScreen reloads the fields and redraws the canvas,
' while the _refreshing flag mutes the selection handlers. Accept folds unapplied field edits into
' a validated copy and only then closes with DialogResult True.
Imports System.IO
Imports System.Globalization
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports TaldaNex.Engine.Core.UI
Imports TaldaNex.Presentation

Namespace UI
Public Class GameUiBuilderWindow
    Inherits Window
    ''' <summary>
    ''' Replaced as a whole by undo/redo and by Accept, so callers should read it after the dialog
    ''' returns True rather than keep an earlier reference.
    ''' </summary>
    Public Property Document As GameUiDocument
    ''' <summary>
    ''' Folder that "proj:/" asset paths resolve against; imported images are copied into its ui
    ''' subfolder.
    ''' </summary>
    Private ReadOnly _contentRoot As String
    Private ReadOnly _screens As New ListBox With {.MinHeight = 130, .DisplayMemberPath = "Name", .Tag = "Screens"}
    Private ReadOnly _widgets As New ListBox With {.MinHeight = 180, .Tag = "Widgets"}
    Private ReadOnly _canvas As New Canvas With {.Background = GameUiView.ColorBrush("#182633"), .ClipToBounds = True}
    ''' <summary>
    ''' Keyed by the label passed to AddField; Dictionary.Add throws on a repeated label, and every
    ''' lookup elsewhere must use the same literal strings.
    ''' </summary>
    Private ReadOnly _fields As New Dictionary(Of String, TextBox)
    Private ReadOnly _role As New ComboBox With {.ItemsSource = GameUiDocument.ScreenRoles, .Tag = "Role"}
    ''' <summary>
    ''' Index 1 makes the second entry of WidgetKinds the default kind for the Add button.
    ''' </summary>
    Private ReadOnly _kind As New ComboBox With {.ItemsSource = GameUiDocument.WidgetKinds, .SelectedIndex = 1, .Tag = "Kind"}
    Private ReadOnly _action As New ComboBox With {.ItemsSource = GameUiDocument.Actions, .Tag = "Action"}
    Private ReadOnly _binding As New ComboBox With {.ItemsSource = GameUiDocument.Bindings, .Tag = "Binding"}
    Private ReadOnly _borderStyle As New ComboBox With {.ItemsSource = GameUiDocument.BorderStyles, .Tag = "Border style"}
    Private ReadOnly _pause As New CheckBox With {.Content = "Pause gameplay while this screen is open"}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Foreground = Brushes.Firebrick}
    ''' <summary>
    ''' Both stacks hold full JSON snapshots of Document, not diffs; restoring one yields new screen
    ''' and widget objects, which is why selection is always restored by Id.
    ''' </summary>
    Private ReadOnly _undo As New Stack(Of String)
    Private ReadOnly _redo As New Stack(Of String)
    ''' <summary>
    ''' _refreshing mutes the list selection handlers while the lists are rebound in code; _dragging
    ''' marks an active move drag.
    ''' </summary>
    Private _refreshing, _dragging As Boolean
    ''' <summary>
    ''' Drag state: the snapshot taken before a move or resize (for one undo entry per drag), the
    ''' mouse start in canvas units, and the widget's starting position.
    ''' </summary>
    Private _dragBefore As String
    Private _dragStart As Point
    Private _dragX, _dragY As Double
    ''' <summary>
    ''' Case-insensitive cache of decoded previews by asset string; nothing removes entries, so
    ''' previews survive undo and redraw.
    ''' </summary>
    Private ReadOnly _images As New Dictionary(Of String, ImageSource)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Builds the whole layout in code and populates it from the copy; the parameter (which shadows
    ''' the property name) is read afterwards only for the initial canvas size fields.
    ''' </summary>
    Public Sub New(document As GameUiDocument, contentRoot As String)
        Me.Document = document.Copy()
        _contentRoot = contentRoot
        Title = "In-game UI builder"
        Width = 1360 : Height = 850 : MinWidth = 1000 : MinHeight = 640
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        Dim root As New DockPanel With {.Margin = New Thickness(12)}
        Content = root
        Dim bottom As New DockPanel With {.Margin = New Thickness(0, 10, 0, 0)}
        DockPanel.SetDock(bottom, Dock.Bottom)
        root.Children.Add(bottom)
        AddButton(bottom, "Apply to project", AddressOf Accept, Dock.Right)
        ' Setting DialogResult closes a window shown with ShowDialog.
        AddButton(bottom, "Cancel", Sub() DialogResult = False, Dock.Right)
        bottom.Children.Add(_status)
        Dim top As New WrapPanel With {.Margin = New Thickness(0, 0, 0, 10)}
        DockPanel.SetDock(top, Dock.Top)
        root.Children.Add(top)
        ' Undo moves the current state onto the redo stack and vice versa, so each operation can
        ' be reversed by the other.
        AddButton(top, "Undo", Sub() RestoreHistory(_undo, _redo))
        AddButton(top, "Redo", Sub() RestoreHistory(_redo, _undo))
        top.Children.Add(New TextBlock With {.Text = "Reference canvas", .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(12, 0, 6, 0)})
        ' Invariant culture matches the parsing done in Number, so a value like 1920.5
        ' round-trips.
        AddField(top, "Canvas width", document.Width.ToString(CultureInfo.InvariantCulture), 80)
        AddField(top, "Canvas height", document.Height.ToString(CultureInfo.InvariantCulture), 80)
        AddButton(top, "Apply size", AddressOf ApplyCanvasSize)
        Dim left As New StackPanel With {.Width = 210, .Margin = New Thickness(0, 0, 12, 0)}
        DockPanel.SetDock(left, Dock.Left)
        root.Children.Add(left)
        left.Children.Add(New TextBlock With {.Text = "Screens", .FontSize = 18})
        left.Children.Add(_screens)
        Dim screens As New WrapPanel
        left.Children.Add(screens)
        AddButton(screens, "Add screen", AddressOf AddScreen)
        AddButton(screens, "Remove", AddressOf RemoveScreen)
        left.Children.Add(New TextBlock With {.Text = "Widgets (last draws on top)", .Margin = New Thickness(0, 14, 0, 6)})
        left.Children.Add(_widgets)
        left.Children.Add(_kind)
        Dim widgets As New WrapPanel
        left.Children.Add(widgets)
        AddButton(widgets, "Add", AddressOf AddWidget)
        AddButton(widgets, "Duplicate", AddressOf DuplicateWidget)
        AddButton(widgets, "Remove", AddressOf RemoveWidget)
        AddButton(widgets, "Back", Sub() Reorder(-1))
        AddButton(widgets, "Front", Sub() Reorder(1))
        left.Children.Add(New TextBlock With {.Text = "Drag widgets to move. Drag the square handle to resize. Layout scales to fit the game viewport.", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 0)})
        Dim properties As New StackPanel With {.Width = 280, .Margin = New Thickness(12, 0, 0, 0)}
        Dim propertyScroll As New ScrollViewer With {.Content = properties, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        DockPanel.SetDock(propertyScroll, Dock.Right)
        root.Children.Add(propertyScroll)
        properties.Children.Add(New TextBlock With {.Text = "Screen", .FontSize = 18})
        ' Screen IDs are shown but never edited here; all lookups and reselection use them.
        AddField(properties, "Screen ID", "") : _fields("Screen ID").IsReadOnly = True
        AddField(properties, "Screen name", "")
        properties.Children.Add(_role)
        properties.Children.Add(_pause)
        AddButton(properties, "Apply screen", AddressOf ApplyScreen)
        properties.Children.Add(New Separator)
        properties.Children.Add(New TextBlock With {.Text = "Selected widget", .FontSize = 18})
        ' These labels become _fields keys and must match the names used in LoadWidgetFields and
        ' ReadWidgetFields.
        For Each name As String In {"Name", "X", "Y", "Width", "Height", "Text", "Font size", "Foreground", "Background", "Image path"}
            AddField(properties, name, "")
        Next
        AddButton(properties, "Import image…", AddressOf ImportImage)
        properties.Children.Add(New TextBlock With {.Text = "Border style", .Margin = New Thickness(0, 10, 0, 2)})
        properties.Children.Add(_borderStyle)
        AddField(properties, "Border color", "")
        AddField(properties, "Border width", "1")
        AddField(properties, "Corner radius", "0")
        properties.Children.Add(New TextBlock With {.Text = "Default borders buttons only. Solid enables a border; Borderless hides it. Blank color uses Foreground. Width: 0–64; corners: 0–256. Orange outline marks selection.", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 10)})
        properties.Children.Add(New TextBlock With {.Text = "Progress binding / value (0–1)"})
        properties.Children.Add(_binding)
        AddField(properties, "Value", "1")
        properties.Children.Add(New TextBlock With {.Text = "Button action"})
        properties.Children.Add(_action)
        AddField(properties, "Target screen", "")
        AddButton(properties, "Apply widget", AddressOf ApplyWidget)
        properties.Children.Add(New TextBlock With {.Text = "Text values: {health}, {maxHealth}, {armor}, {maxArmor}, {ammo}, {reserve}, {weapon}, {enemies}, {keys}, {message}, {level}, {game}. Colors: #RRGGBB or #AARRGGBB. ShowScreen targets a screen name or ID.", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 0)})
        ' Uniform stretch scales the canvas, sized to the document's reference width and height in
        ' DrawCanvas, to fit the window, so widget coordinates and GetPosition(_canvas) are both
        ' in reference units.
        Dim viewbox As New Viewbox With {.Child = _canvas, .Stretch = Stretch.Uniform, .Margin = New Thickness(4)}
        ' Added last without a dock, this border fills the remaining centre of the DockPanel.
        root.Children.Add(New Border With {.BorderBrush = Brushes.SlateGray, .BorderThickness = New Thickness(1), .Child = viewbox, .Background = Brushes.Black})
        ' Only user-driven selection changes reload the screen; programmatic rebinding sets
        ' _refreshing first.
        AddHandler _screens.SelectionChanged, Sub()
                                                  If Not _refreshing Then RefreshScreen()
                                              End Sub
        ' Changing widget selection only reloads the fields and redraws the outline; it never
        ' alters the document.
        AddHandler _widgets.SelectionChanged, Sub()
                                                  If Not _refreshing Then
                                                      LoadWidgetFields()
                                                      DrawCanvas()
                                                  End If
                                              End Sub
        ' Preview routing lets Ctrl+Z/Ctrl+Y reach the window before child controls handle them.
        AddHandler PreviewKeyDown, AddressOf OnBuilderKey
        ' With nothing selected yet, this selects the first screen and its first widget.
        RefreshAll()
    End Sub

    ''' <summary>
    ''' The dock value only matters when the panel is a DockPanel; WrapPanel and StackPanel ignore
    ''' it.
    ''' </summary>
    Private Shared Sub AddButton(panel As Panel, text As String, action As Action, Optional dock As Dock = Dock.Left)
        Dim b As New Button With {.Content = text, .Padding = New Thickness(8, 4, 8, 4), .Margin = New Thickness(2)}
        DockPanel.SetDock(b, dock)
        panel.Children.Add(b)
        AddHandler b.Click, Sub() action()
    End Sub
    ''' <summary>
    ''' A NaN width means automatic sizing; the label TextBlock is added just above its box.
    ''' </summary>
    Private Sub AddField(panel As Panel, name As String, value As String, Optional width As Double = Double.NaN)
        Dim text As New TextBox With {.Text = value, .Margin = New Thickness(0, 2, 0, 5), .Width = width, .ToolTip = name}
        ' Only the Text field is multi-line, so widget text can hold line breaks.
        If name = "Text" Then text.AcceptsReturn = True : text.Height = 70 : text.TextWrapping = TextWrapping.Wrap
        text.Tag = name
        _fields.Add(name, text)
        panel.Children.Add(New TextBlock With {.Text = name})
        panel.Children.Add(text)
    End Sub
    ''' <summary>
    ''' Reads the list selection on every call and returns Nothing when no screen is selected.
    ''' </summary>
    Private Function Screen() As GameUiScreen
        Return TryCast(_screens.SelectedItem, GameUiScreen)
    End Function
    Private Function Widget() As GameUiWidget
        Return TryCast(_widgets.SelectedItem, GameUiWidget)
    End Function
    ''' <summary>
    ''' Serializes the whole document with default options; used both as an undo entry and to detect
    ''' whether an edit changed anything.
    ''' </summary>
    Private Function Snapshot() As String
        Return JsonSerializer.Serialize(Document)
    End Function
    ''' <summary>
    ''' An edit that leaves the JSON identical, such as applying unchanged fields, adds no undo
    ''' entry and keeps the redo stack; a real change clears redo.
    ''' </summary>
    Private Sub Remember(before As String)
        If before <> Snapshot() Then
            _undo.Push(before) : _redo.Clear()
            _status.Text = "Changes are pending. Apply to project, then save or build the game project."
        End If
    End Sub
    ''' <summary>
    ''' Does nothing on an empty stack; RefreshAll reselects by the Ids of the old selection, which
    ''' it reads before rebinding.
    ''' </summary>
    Private Sub RestoreHistory(source As Stack(Of String), destination As Stack(Of String))
        If source.Count = 0 Then Return
        destination.Push(Snapshot())
        Document = JsonSerializer.Deserialize(Of GameUiDocument)(source.Pop())
        RefreshAll()
    End Sub
    Private Sub RefreshAll(Optional screenId As String = Nothing, Optional widgetId As String = Nothing)
        ' Ids are captured before ItemsSource is reset, because resetting clears the current
        ' selection.
        screenId = If(screenId, Screen()?.Id) : widgetId = If(widgetId, Widget()?.Id)
        _refreshing = True
        ' Clearing ItemsSource first forces the ListBox to rebind even when the same List instance
        ' is assigned, since List raises no change notifications.
        _screens.ItemsSource = Nothing : _screens.ItemsSource = Document.Screens
        _screens.SelectedItem = Document.Screens.FirstOrDefault(Function(item) item.Id = screenId)
        ' Falls back to the first screen when the Id is gone, e.g. after removing or undoing the
        ' selected screen.
        If _screens.SelectedItem Is Nothing AndAlso Document.Screens.Count > 0 Then _screens.SelectedIndex = 0
        _refreshing = False
        _fields("Canvas width").Text = Document.Width.ToString(CultureInfo.InvariantCulture)
        _fields("Canvas height").Text = Document.Height.ToString(CultureInfo.InvariantCulture)
        RefreshScreen(widgetId)
    End Sub
    ''' <summary>
    ''' Loads the selected screen's fields, rebinds its widgets and selects the widget with the
    ''' given Id, else the first one.
    ''' </summary>
    Private Sub RefreshScreen(Optional widgetId As String = Nothing)
        _refreshing = True : Dim screen = Me.Screen()
        _fields("Screen ID").Text = If(screen?.Id, "")
        _fields("Screen name").Text = If(screen?.Name, "")
        _role.SelectedItem = screen?.Role
        ' With no screen selected the checkbox shows checked.
        _pause.IsChecked = If(screen Is Nothing, True, screen.PauseGame)
        _widgets.ItemsSource = Nothing : _widgets.ItemsSource = screen?.Widgets
        _widgets.SelectedItem = screen?.Widgets.FirstOrDefault(Function(item) item.Id = widgetId)
        If _widgets.SelectedItem Is Nothing AndAlso screen IsNot Nothing AndAlso screen.Widgets.Count > 0 Then _widgets.SelectedIndex = 0
        ' LoadWidgetFields returns early without a widget, so the widget fields keep their
        ' previous text when a screen is empty.
        _refreshing = False : LoadWidgetFields() : DrawCanvas()
    End Sub
    ''' <summary>
    ''' Also called on every drag step, keeping X, Y, Width and Height fields in step with the mouse
    ''' so a later Apply widget doesn't revert the drag.
    ''' </summary>
    Private Sub LoadWidgetFields()
        Dim widget = Me.Widget() : If widget Is Nothing Then Return
        _fields("Name").Text = widget.Name : _fields("Text").Text = widget.Text
        _fields("Foreground").Text = widget.Foreground : _fields("Background").Text = widget.Background
        _fields("Image path").Text = widget.Image
        _fields("Target screen").Text = widget.Target
        For Each item In New Dictionary(Of String, Double) From {
            {"X", widget.X}, {"Y", widget.Y}, {"Width", widget.Width}, {"Height", widget.Height}, {"Font size", widget.FontSize}, {"Value", widget.Value}
        }
            ' "0.##" shows at most two decimals, e.g. 12.345 shows as "12.35" and 40 as "40", so
            ' applying unchanged fields can round a value.
            _fields(item.Key).Text = item.Value.ToString("0.##", CultureInfo.InvariantCulture)
        Next
        _action.SelectedItem = widget.Action
        _binding.SelectedItem = widget.Binding
        _borderStyle.SelectedItem = widget.BorderStyle
        _fields("Border color").Text = widget.BorderColor
        _fields("Border width").Text = widget.BorderWidth.ToString("0.##", CultureInfo.InvariantCulture)
        _fields("Corner radius").Text = widget.CornerRadius.ToString("0.##", CultureInfo.InvariantCulture)
    End Sub
    ''' <summary>
    ''' NumberStyles.Float allows a sign, decimal point and exponent but no thousands separator, so
    ''' "1,5" fails; NaN and infinities parse but are rejected by IsFinite.
    ''' </summary>
    Private Function Number(name As String) As Double
        Dim value As Double
        If Not Double.TryParse(_fields(name).Text, NumberStyles.Float, CultureInfo.InvariantCulture, value) OrElse Not Double.IsFinite(value) Then Throw New InvalidDataException(name & " needs a finite number (use a decimal point).")
        Return value
    End Function
    ''' <summary>
    ''' Any exception's message goes to the status line; on success the fixed message overwrites the
    ''' one Remember set, even if the action returned early without changing anything.
    ''' </summary>
    Private Sub Attempt(action As Action)
        Try
            action()
            _status.Text = "Applied to the design. Apply to project to keep these changes."
        Catch ex As Exception
            _status.Text = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' For example 1920×1080 passes, while a width of 300 or a height of 5000 is rejected before
    ''' anything changes.
    ''' </summary>
    Private Sub ApplyCanvasSize()
        Attempt(Sub()
                    Dim width = Number("Canvas width"), height = Number("Canvas height")
                    If Not GameUiDocument.ValidNumber(width, 320, 7680) OrElse Not GameUiDocument.ValidNumber(height, 200, 4320) Then Throw New InvalidDataException("Canvas size must be 320–7680 × 200–4320.")
                    ' Only the reference size changes; existing widget positions and sizes are not
                    ' rescaled.
                    Dim before = Snapshot() : Document.Width = width : Document.Height = height : Remember(before) : DrawCanvas()
                End Sub)
    End Sub
    ''' <summary>
    ''' Keeps ShowScreen buttons pointing at a renamed screen; only exact name matches change, so
    ''' targets written as an Id are left alone.
    ''' </summary>
    Private Shared Sub RetargetName(document As GameUiDocument, oldName As String, newName As String)
        For Each screen As GameUiScreen In document.Screens
            For Each widget As GameUiWidget In screen.Widgets
                If widget.Action = "ShowScreen" AndAlso widget.Target = oldName Then widget.Target = newName
            Next
        Next
    End Sub
    Private Sub ApplyScreen()
        Attempt(Sub()
                    Dim screen = Me.Screen() : If screen Is Nothing Then Return
                    Dim name = _fields("Screen name").Text.Trim(), role = CType(_role.SelectedItem, String)
                    ' Empty names, names over 80 characters, a missing role and a name used by
                    ' another screen all give the same message.
                    If name = "" OrElse name.Length > 80 OrElse role Is Nothing OrElse Document.Screens.Any(Function(item) item IsNot screen AndAlso item.Name = name) Then Throw New InvalidDataException("Choose a screen name and role.")
                    ' Every role except Custom and Cutscene may appear on only one screen.
                    If role <> "Custom" AndAlso role <> "Cutscene" AndAlso Document.Screens.Any(Function(item) item IsNot screen AndAlso item.Role = role) Then Throw New InvalidDataException("A screen already uses that role.")
                    ' RetargetName must run while screen.Name still holds the old name; RefreshAll
                    ' then keeps this screen selected.
                    Dim before = Snapshot() : RetargetName(Document, screen.Name, name) : screen.Name = name : screen.Role = role : screen.PauseGame = _pause.IsChecked.GetValueOrDefault() : Remember(before) : RefreshAll(screen.Id)
                End Sub)
    End Sub
    ''' <summary>
    ''' Builds a detached copy of the selected widget by JSON round-trip, so Id, Kind and other
    ''' properties not on the form carry over, then overwrites it from the form; imagePath, when
    ''' given, replaces the Image field.
    ''' </summary>
    Private Function ReadWidgetFields(Optional imagePath As String = Nothing) As GameUiWidget
        Dim selected = Widget() : If selected Is Nothing Then Return Nothing
        Dim item = JsonSerializer.Deserialize(Of GameUiWidget)(JsonSerializer.Serialize(selected))
        item.Name = _fields("Name").Text.Trim()
        item.Text = _fields("Text").Text
        item.X = Number("X") : item.Y = Number("Y") : item.Width = Number("Width") : item.Height = Number("Height")
        item.FontSize = Number("Font size") : item.Value = Number("Value")
        item.Foreground = _fields("Foreground").Text.Trim() : item.Background = _fields("Background").Text.Trim()
        item.Image = If(imagePath, _fields("Image path").Text.Trim()) : item.Action = CType(_action.SelectedItem, String) : item.Binding = CType(_binding.SelectedItem, String) : item.Target = _fields("Target screen").Text.Trim()
        item.BorderStyle = CType(_borderStyle.SelectedItem, String) : item.BorderColor = _fields("Border color").Text.Trim()
        item.BorderWidth = Number("Border width") : item.CornerRadius = Number("Corner radius")
        ' Validates the copy alone by wrapping it in a throwaway one-screen document.
        Dim probe = New GameUiDocument With {.Screens = New List(Of GameUiScreen) From {New GameUiScreen With {.Widgets = New List(Of GameUiWidget) From {item}}}}
        ' The probe is validated with the action set to None, and the real action is restored
        ' afterwards; full document validation happens in Accept.
        Dim action = item.Action : item.Action = "None" : probe.Validate() : item.Action = action
        ' An empty action combo yields Nothing, which is not in Actions and so is rejected here.
        If Not GameUiDocument.Actions.Contains(action) Then Throw New InvalidDataException("Choose a button action.")
        Return item
    End Function
    Private Sub ApplyWidget()
        Attempt(Sub()
                    Dim item = ReadWidgetFields() : If item Is Nothing Then Return
                    ' The selected widget is replaced by the new object at the same index, so draw
                    ' order is kept; RefreshAll reselects it by its unchanged Id.
                    Dim before = Snapshot() : Dim index = Screen().Widgets.IndexOf(Widget()) : Screen().Widgets(index) = item : Remember(before) : RefreshAll(Screen().Id, item.Id)
                End Sub)
    End Sub
    Private Sub AddScreen()
        ' More than 64 screens are refused silently.
        If Document.Screens.Count >= 64 Then Return
        Dim before = Snapshot(), empty = New GameUiScreen With {.Name = "Screen " & (Document.Screens.Count + 1)}
        ' Takes the first of these roles not yet used, in this order; e.g. with only a Hud present
        ' the new screen becomes MainMenu, and once all four exist new screens are Custom and
        ' named "Screen N".
        Dim role = {"Hud", "MainMenu", "Pause", "Cutscene"}.FirstOrDefault(Function(item) Not Document.Screens.Any(Function(current) current.Role = item))
        ' A role-based screen is named after its role; every screen except the HUD pauses gameplay
        ' by default.
        empty.Role = If(role, "Custom") : empty.Name = If(role, empty.Name) : empty.PauseGame = empty.Role <> "Hud"
        If empty.Role = "Hud" Then
            ' HUD widgets are placed as fractions of the canvas; at 1920×1080, Health sits at
            ' (57.6, 928.8) and is 768×108.
            empty.Widgets.Add(New GameUiWidget With {.Name = "Health", .Text = "Health {health}/{maxHealth}", .X = Document.Width * 0.03, .Y = Document.Height * 0.86, .Width = Document.Width * 0.4, .Height = Document.Height * 0.1})
            empty.Widgets.Add(New GameUiWidget With {.Name = "Ammo", .Text = "{weapon}  {ammo} / {reserve}", .X = Document.Width * 0.54, .Y = Document.Height * 0.86, .Width = Document.Width * 0.43, .Height = Document.Height * 0.1})
        Else
            ' A full-canvas panel with a translucent #AARRGGBB background.
            empty.Widgets.Add(New GameUiWidget With {.Name = "Backdrop", .Kind = "Panel", .X = 0, .Y = 0, .Width = Document.Width, .Height = Document.Height, .Background = "#D9101820"})
            ' Font size is the smaller of 44 and 8% of the height; at 1080 high that is min(44,
            ' 86.4) = 44.
            empty.Widgets.Add(New GameUiWidget With {.Name = "Heading", .Text = If(empty.Role = "MainMenu", "{game}", empty.Name), .X = Document.Width * 0.3, .Y = Document.Height * 0.22, .Width = Document.Width * 0.4, .Height = Document.Height * 0.14, .FontSize = Math.Min(44, Document.Height * 0.08), .Background = "#00000000"})
            ' MainMenu buttons start a new game, Pause buttons resume, and any other role closes
            ' the screen.
            empty.Widgets.Add(New GameUiWidget With {.Name = "Play", .Kind = "Button", .Text = If(empty.Role = "MainMenu", "Play", "Continue"), .Action = If(empty.Role = "MainMenu", "NewGame", If(empty.Role = "Pause", "Resume", "CloseScreen")), .X = Document.Width * 0.3, .Y = Document.Height * 0.45, .Width = Document.Width * 0.4, .Height = Document.Height * 0.1})
            If empty.Role = "MainMenu" OrElse empty.Role = "Pause" Then empty.Widgets.Add(New GameUiWidget With {.Name = "Quit", .Kind = "Button", .Text = "Quit", .Action = "Quit", .X = Document.Width * 0.3, .Y = Document.Height * 0.58, .Width = Document.Width * 0.4, .Height = Document.Height * 0.1})
        End If
        ' Appends a counter until the name is free; e.g. if "Screen 3" is taken, tries "Screen 3
        ' 2", then "Screen 3 3".
        Dim baseName = empty.Name, suffix = 2
        While Document.Screens.Any(Function(item) item.Name = empty.Name)
            empty.Name = baseName & " " & suffix
            suffix += 1
        End While
        Document.Screens.Add(empty) : Remember(before) : RefreshAll(empty.Id)
    End Sub
    Private Sub RemoveScreen()
        If Screen() Is Nothing Then Return
        ' After removal the old Id is not found, so RefreshAll selects the first remaining screen.
        Dim before = Snapshot() : Document.Screens.Remove(Screen()) : Remember(before) : RefreshAll()
    End Sub
    Private Sub AddWidget()
        ' A screen holds at most 256 widgets; further adds are ignored.
        If Screen() Is Nothing OrElse Screen().Widgets.Count >= 256 Then Return
        Dim before = Snapshot(), item = New GameUiWidget With {.Kind = CType(_kind.SelectedItem, String), .Name = CType(_kind.SelectedItem, String)}
        ' Image widgets start with a placeholder path; if it can't be loaded, LoadImage reports
        ' that in the status line.
        If item.Kind = "Image" Then item.Image = "proj:/ui/image.png"
        Screen().Widgets.Add(item) : Remember(before) : RefreshAll(Screen().Id, item.Id)
    End Sub
    Private Sub DuplicateWidget()
        ' A selected widget implies a selected screen, since the widget list is bound to that
        ' screen.
        If Widget() Is Nothing OrElse Screen().Widgets.Count >= 256 Then Return
        Dim before = Snapshot(), item = JsonSerializer.Deserialize(Of GameUiWidget)(JsonSerializer.Serialize(Widget()))
        ' A fresh GUID keeps Ids unique, and the 16-unit offset keeps the copy visible beside the
        ' original.
        item.Id = Guid.NewGuid().ToString("N") : item.Name &= " copy" : item.X += 16 : item.Y += 16
        Screen().Widgets.Add(item) : Remember(before) : RefreshAll(Screen().Id, item.Id)
    End Sub
    Private Sub RemoveWidget()
        If Widget() Is Nothing Then Return
        Dim before = Snapshot() : Screen().Widgets.Remove(Widget()) : Remember(before) : RefreshAll()
    End Sub
    ''' <summary>
    ''' List order is draw order, last on top, so Front (+1) moves the widget one step later; at
    ''' either end nothing happens.
    ''' </summary>
    Private Sub Reorder(offset As Integer)
        If Widget() Is Nothing Then Return
        Dim current = Screen().Widgets.IndexOf(Widget()), target = current + offset
        If target < 0 OrElse target >= Screen().Widgets.Count Then Return
        Dim before = Snapshot(), item = Widget() : Screen().Widgets.RemoveAt(current) : Screen().Widgets.Insert(target, item) : Remember(before) : RefreshAll(Screen().Id, item.Id)
    End Sub
    Private Sub ImportImage()
        If Screen() Is Nothing Then _status.Text = "Add or select a screen before importing an image." : Return
        Dim picker As New Microsoft.Win32.OpenFileDialog With {.Filter = "UI images|*.png;*.jpg;*.jpeg;*.bmp;*.tga", .CheckFileExists = True}
        If Not picker.ShowDialog(Me) Then Return
        Attempt(Sub() ImportUiImage(picker.FileName))
    End Sub
    ''' <summary>
    ''' With a widget selected it swaps that widget's image while applying the current form values
    ''' through ReadWidgetFields; otherwise it adds a new image widget. The file is copied under a
    ''' new GUID name, so importing the same file twice makes two copies.
    ''' </summary>
    Public Function ImportUiImage(sourcePath As String) As GameUiWidget
        Dim screen = Me.Screen()
        If screen Is Nothing Then Throw New InvalidOperationException("Add or select a screen before importing an image.")
        Dim selected = Me.Widget(), replace = selected IsNot Nothing
        If selected Is Nothing AndAlso screen.Widgets.Count >= 256 Then Throw New InvalidOperationException("A screen supports at most 256 widgets.")
        ' The extension is lower-cased, so "Logo.PNG" becomes "ui/<guid>.png" and the asset
        ' "proj:/ui/<guid>.png".
        Dim relativePath = "ui/" & Guid.NewGuid().ToString("N") & Path.GetExtension(sourcePath).ToLowerInvariant(), asset = "proj:/" & relativePath
        GameUiDocument.ValidateImagePath(asset)
        ' Decoding happens before any copy or document change, so a file that fails to decode
        ' leaves both untouched.
        Dim image = GameUiView.DecodeImage(File.OpenRead(sourcePath))
        Dim widget As GameUiWidget
        If replace Then
            widget = ReadWidgetFields(asset)
        Else
            ' Fits the image within half the canvas without enlarging it; a 2000×500 image on
            ' 1920×1080 gives min(1, min(0.48, 1.08)) = 0.48, so it is 960×240.
            Dim scale = Math.Min(1, Math.Min(Document.Width * 0.5 / image.Width, Document.Height * 0.5 / image.Height))
            Dim fileName = Path.GetFileNameWithoutExtension(sourcePath).Trim()
            If fileName = "" Then fileName = "Image"
            ' The widget name comes from the file name, cut to 80 characters, or "Image" if blank.
            widget = New GameUiWidget With {.Kind = "Image", .Name = fileName.Substring(0, Math.Min(80, fileName.Length)), .Image = asset, .Width = Math.Max(1, image.Width * scale), .Height = Math.Max(1, image.Height * scale), .Text = "", .Background = "#00000000"}
        End If
        Dim before = Snapshot(), target = Path.Combine(_contentRoot, relativePath.Replace("/"c, Path.DirectorySeparatorChar))
        ' File.Copy without overwrite throws if the target exists; caching the decoded image means
        ' the preview doesn't read the copy back.
        Directory.CreateDirectory(Path.GetDirectoryName(target)) : File.Copy(sourcePath, target) : _images(asset) = image
        If replace Then screen.Widgets(screen.Widgets.IndexOf(selected)) = widget Else screen.Widgets.Add(widget)
        ' Switches the kind combo so the next Add also makes an image widget.
        If Not replace Then _kind.SelectedItem = "Image"
        Remember(before) : RefreshAll(screen.Id, widget.Id)
        Return widget
    End Function
    ''' <summary>
    ''' Passed to GameUiView.CreateWidget as its image loader; returns Nothing on failure and
    ''' reports in the status line, and since failures aren't cached they are retried on every
    ''' redraw.
    ''' </summary>
    Private Function LoadImage(asset As String) As ImageSource
        Dim image As ImageSource = Nothing
        If _images.TryGetValue(asset, image) Then Return image
        Try
            GameUiDocument.ValidateImagePath(asset)
            ' Drops the first six characters, the length of "proj:/", so "proj:/ui/a.png" is read
            ' from "ui/a.png" under the content root.
            image = GameUiView.DecodeImage(File.OpenRead(Path.Combine(_contentRoot, asset.Substring(6))))
            _images(asset) = image
        Catch ex As Exception
            _status.Text = "Image preview: " & ex.Message
        End Try
        Return image
    End Function
    ''' <summary>
    ''' Rebuilds every element on each call; the handlers capture the widget and its element, so
    ''' they act on the document objects directly.
    ''' </summary>
    Private Sub DrawCanvas()
        _canvas.Children.Clear() : _canvas.Width = Document.Width : _canvas.Height = Document.Height
        If Screen() Is Nothing Then Return
        For Each widget As GameUiWidget In Screen().Widgets
            Dim inner = GameUiView.CreateWidget(widget, AddressOf LoadImage)
            ' Turning off hit testing makes clicks land on the wrapping Border, and NaN sizes let
            ' the content fill it.
            inner.IsHitTestVisible = False : inner.Width = Double.NaN
            inner.Height = Double.NaN
            Dim container As New Grid
            container.Children.Add(inner)
            ' A transparent background, unlike a null one, makes the whole rectangle clickable.
            Dim element As New Border With {.Width = widget.Width, .Height = widget.Height, .Background = Brushes.Transparent}
            ' Selection is compared by reference, which holds because the list and this loop use
            ' the same document objects.
            element.BorderBrush = If(widget Is Me.Widget(), Brushes.Orange, Brushes.Transparent) : element.BorderThickness = New Thickness(1)
            element.Child = container
            Canvas.SetLeft(element, widget.X) : Canvas.SetTop(element, widget.Y)
            _canvas.Children.Add(element)
            If widget Is Me.Widget() Then
                Dim handle As New Thumb With {.Width = 12, .Height = 12, .HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Bottom, .Cursor = Cursors.SizeNWSE}
                container.Children.Add(handle)
                ' One snapshot at drag start and one Remember at the end give a single undo entry
                ' per resize.
                AddHandler handle.DragStarted, Sub() _dragBefore = Snapshot()
                AddHandler handle.DragDelta, Sub(sender, args)
                                                 ' Writes the size straight into the document, kept
                                                 ' between 8 and 7680 wide and 8 and 4320 high.
                                                 widget.Width = Math.Clamp(widget.Width + args.HorizontalChange, 8, 7680)
                                                 widget.Height = Math.Clamp(widget.Height + args.VerticalChange, 8, 4320)
                                                 element.Width = widget.Width : element.Height = widget.Height
                                                 LoadWidgetFields()
                                             End Sub
                AddHandler handle.DragCompleted, Sub() Remember(_dragBefore)
            End If
            AddHandler element.MouseLeftButtonDown, Sub(sender, args)
                                                         ' Presses on the resize handle are left to the
                                                         ' Thumb.
                                                         If TypeOf args.OriginalSource Is Thumb Then Return
                                                         ' _refreshing stops the selection handler from
                                                         ' redrawing mid-press, which would replace this
                                                         ' element and lose the mouse capture.
                                                         _refreshing = True : _widgets.SelectedItem = widget : _refreshing = False : LoadWidgetFields()
                                                         _dragBefore = Snapshot() : _dragStart = args.GetPosition(_canvas) : _dragX = widget.X : _dragY = widget.Y : _dragging = True
                                                         ' Capturing keeps MouseMove and MouseLeftButtonUp
                                                         ' arriving even when the pointer leaves the element.
                                                         element.BorderBrush = Brushes.Orange : element.CaptureMouse() : args.Handled = True
                                                     End Sub
            AddHandler element.MouseMove, Sub(sender, args)
                                              If Not _dragging OrElse Not element.IsMouseCaptured Then Return
                                              Dim position = args.GetPosition(_canvas)
                                              ' New position is the start plus the mouse delta,
                                              ' clamped and rounded; a widget at 100 dragged from
                                              ' 500 to 537.6 lands at 138.
                                              widget.X = Math.Round(Math.Clamp(_dragX + position.X - _dragStart.X, -7680, 7680))
                                              widget.Y = Math.Round(Math.Clamp(_dragY + position.Y - _dragStart.Y, -4320, 4320))
                                              Canvas.SetLeft(element, widget.X) : Canvas.SetTop(element, widget.Y) : LoadWidgetFields()
                                          End Sub
            AddHandler element.MouseLeftButtonUp, Sub(sender, args)
                                                      If Not element.IsMouseCaptured Then Return
                                                      ' A click without movement leaves the JSON
                                                      ' unchanged, so it only selects; the redraw moves
                                                      ' the resize handle to the new selection.
                                                      element.ReleaseMouseCapture() : _dragging = False : Remember(_dragBefore) : DrawCanvas() : args.Handled = True
                                                  End Sub
        Next
    End Sub
    Private Sub OnBuilderKey(sender As Object, e As KeyEventArgs)
        ' Needs Ctrl with no other modifier, and is skipped while a TextBox has focus so text
        ' fields keep their own undo.
        If Keyboard.Modifiers <> ModifierKeys.Control OrElse TypeOf Keyboard.FocusedElement Is TextBox Then Return
        If e.Key = Key.Z Then RestoreHistory(_undo, _redo) : e.Handled = True
        If e.Key = Key.Y Then RestoreHistory(_redo, _undo) : e.Handled = True
    End Sub
    ''' <summary>
    ''' Also commits unapplied edits in the screen and widget fields, so pressing the Apply buttons
    ''' first is not required.
    ''' </summary>
    Private Sub Accept()
        Attempt(Sub()
                    Dim preview = Document.Copy()
                    ' ReadWidgetFields throws on invalid fields, which stops Accept before
                    ' Document is replaced.
                    Dim selectedScreen = Me.Screen(), selectedWidget = ReadWidgetFields()
                    preview.Width = Number("Canvas width") : preview.Height = Number("Canvas height")
                    If selectedScreen IsNot Nothing Then
                        ' Single throws unless exactly one screen in the copy has the selected Id.
                        Dim target = preview.Screens.Single(Function(item) item.Id = selectedScreen.Id)
                        RetargetName(preview, target.Name, _fields("Screen name").Text.Trim())
                        target.Name = _fields("Screen name").Text.Trim() : target.Role = CType(_role.SelectedItem, String) : target.PauseGame = _pause.IsChecked.GetValueOrDefault()
                        If selectedWidget IsNot Nothing Then
                            ' The detached widget wasn't reached by RetargetName, so a ShowScreen
                            ' link to the old name of this screen is updated here.
                            If selectedWidget.Action = "ShowScreen" AndAlso selectedWidget.Target = selectedScreen.Name Then selectedWidget.Target = target.Name
                            target.Widgets(target.Widgets.FindIndex(Function(item) item.Id = selectedWidget.Id)) = selectedWidget
                        End If
                    End If
                    ' Validates the whole document; Document is replaced only after this and the
                    ' image checks pass.
                    preview.Validate()
                    For Each screen As GameUiScreen In preview.Screens
                        ' Each non-empty image path must load, whether from the cache or from the
                        ' content root.
                        For Each item In screen.Widgets.Where(Function(value) value.Image <> "")
                            If LoadImage(item.Image) Is Nothing Then Throw New InvalidDataException("Missing or unreadable UI image: " & item.Image)
                        Next
                    Next
                    Document = preview : DialogResult = True
                End Sub)
    End Sub
End Class
End Namespace
