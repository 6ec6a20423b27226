' Edits a visual-script node graph in a window: a searchable library adds nodes, the canvas draws
' node cards joined by Bezier wires, the right-hand inspector edits the selected node, and the
' lower pane shows the Lua compiled from the current graph. Graph changes pass through Edit, which
' commits pending inspector values, snapshots graph, bindings and target door as JSON, runs the
' change, pushes the snapshot onto the undo stack and redraws. Inspector edits are only buffered
' in controls and flagged in _propertyDirty until ApplyProperties validates them on a copy and
' swaps it in. Connections take two clicks: an output button arms _source and _port, then a node's
' IN button calls Connect. Saving goes through the caller's _save callback, and its returned path
' becomes the new baseline that Revert and the close prompt compare against.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Scripting

Namespace Scripting
''' <summary>Separated node-graph editor for TaldaNex's validated subset of visual scripting.</summary>
Partial Public Class VisualScriptWindow
    Inherits Windows.Window

    ''' <summary>
    ''' Card width in canvas units, shared by card layout, the X where wires leave a card,
    ''' FitGraph's content width and RefreshGraph's canvas height margin.
    ''' </summary>
    Private Const CardWidth As Double = 240

    ''' <summary>
    ''' Working graph. Restore, RevertChanges, UseTemplate and ApplyProperties each replace it with
    ''' a new instance, so handlers look nodes up again by id rather than keeping node references
    ''' across those calls.
    ''' </summary>
    Private _graph As VisualScriptGraph
    Private _asset As String
    ''' <summary>
    ''' Save callback given the graph copy, the target door id and the asset path ("" for Save as).
    ''' It returns the saved path; a null or empty result means nothing was saved, and SaveGraph
    ''' then returns False and keeps the old baseline.
    ''' </summary>
    Private ReadOnly _save As Func(Of VisualScriptGraph, UInteger, String, String)
    Private ReadOnly _canvas As New Windows.Controls.Canvas() With {.Background = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromRgb(23, 30, 43))}
    ''' <summary>
    ''' Wire layer, re-added as the canvas's first child on every redraw so wires sit beneath the
    ''' cards; hit testing is off so the wires never take mouse input.
    ''' </summary>
    Private ReadOnly _wires As New Windows.Controls.Canvas() With {.IsHitTestVisible = False}
    Private ReadOnly _scroll As New Windows.Controls.ScrollViewer() With {.HorizontalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Auto, .VerticalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Auto}
    Private ReadOnly _properties As New Windows.Controls.StackPanel() With {.Margin = New Windows.Thickness(10)}
    Private ReadOnly _preview As New Windows.Controls.TextBox() With {.IsReadOnly = True, .FontFamily = New Windows.Media.FontFamily("Consolas"), .FontSize = 12, .AcceptsReturn = True, .HorizontalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Auto, .VerticalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Auto}
    Private ReadOnly _validation As New Windows.Controls.TextBlock() With {.TextWrapping = Windows.TextWrapping.Wrap, .Margin = New Windows.Thickness(8)}
    Private ReadOnly _instruction As New Windows.Controls.TextBlock() With {.Margin = New Windows.Thickness(8), .TextWrapping = Windows.TextWrapping.Wrap}
    ''' <summary>
    ''' Items are KeyValuePair entries, so SelectedValue is the UInteger door id and 0 means "No
    ''' target door".
    ''' </summary>
    Private ReadOnly _target As New Windows.Controls.ComboBox() With {.Width = 230, .DisplayMemberPath = "Value", .SelectedValuePath = "Key", .Margin = New Windows.Thickness(4)}
    ''' <summary>
    ''' The slider goes up to 1.5 by hand, while FitGraph never picks more than 1.0.
    ''' </summary>
    Private ReadOnly _zoom As New Windows.Controls.Slider() With {.Minimum = 0.4, .Maximum = 1.5, .Value = 1, .Width = 100, .Margin = New Windows.Thickness(8)}
    ''' <summary>
    ''' Inspector controls keyed by node property name ("Key", "Number", "Next", ...);
    ''' LoadProperties fills it and ApplyProperties reads every entry back by key.
    ''' </summary>
    Private ReadOnly _fields As New Dictionary(Of String, Windows.Controls.Control)
    ''' <summary>
    ''' Undo and redo stacks of serialized HistoryDocument JSON, with the newest entry last;
    ''' Remember caps undo at 64 entries.
    ''' </summary>
    Private ReadOnly _undo As New List(Of String), _redo As New List(Of String)
    ''' <summary>
    ''' Id of the node shown in the inspector and outlined in cyan; 0 means none, which is free
    ''' because AddNode never hands out id 0.
    ''' </summary>
    Private _selected As Integer
    ''' <summary>
    ''' Node id of an armed connection, set by an output button; 0 means no connection is pending.
    ''' </summary>
    Private _source As Integer
    Private _port As String
    ''' <summary>
    ''' _dirty means committed changes since the last save or revert; _propertyDirty means the
    ''' inspector holds edits not yet applied. The title shows "*" when either is set.
    ''' </summary>
    Private _dirty, _propertyDirty As Boolean
    ''' <summary>
    ''' Drag state: the node being moved, the mouse position and node position at press time, the
    ''' undo snapshot taken before the move, and the caption that holds mouse capture.
    ''' </summary>
    Private _dragNode As VisualScriptNode
    Private _dragOrigin, _dragPosition As Windows.Point
    Private _dragSnapshot As String
    Private _dragHandle As Windows.FrameworkElement
    ''' <summary>
    ''' Baseline from the last open or save (graph JSON, target door, bindings), used by
    ''' RevertChanges and the close prompt.
    ''' </summary>
    Private _savedGraph As String
    Private _savedTarget As UInteger
    ''' <summary>
    ''' Target door before the latest selection change; SelectionChanged fires after the combo
    ''' already holds the new value, so history needs this to record the old one.
    ''' </summary>
    Private _lastTarget As UInteger
    ''' <summary>
    ''' Set while Restore or RevertChanges write the target combo, so OnTargetChanged doesn't push
    ''' an undo entry for a programmatic change.
    ''' </summary>
    Private _restoring As Boolean
    Private _savedBindings As Dictionary(Of String, UInteger)
    Private ReadOnly _bindings As EntityBindingsEditor
    ''' <summary>
    ''' Passed to owner validation in RefreshPreview.
    ''' </summary>
    Private ReadOnly _hasTrigger As Boolean

    Public ReadOnly Property EntityBindings As Dictionary(Of String, UInteger)
        Get
            Return _bindings.Values
        End Get
    End Property

    ''' <summary>Returns the currently open, not yet validated, graph document.</summary>
    Public ReadOnly Property Document As VisualScriptGraph
        Get
            Return _graph.Copy()
        End Get
    End Property

    ''' <summary>Returns the current graph asset so saves preserve the user's path.</summary>
    Public ReadOnly Property GraphAsset As String
        Get
            Return _asset
        End Get
    End Property

    Public Sub New(graph As VisualScriptGraph, asset As String, doors As IEnumerable(Of KeyValuePair(Of UInteger, String)), target As UInteger, save As Func(Of VisualScriptGraph, UInteger, String, String), Optional entities As IEnumerable(Of KeyValuePair(Of UInteger, String)) = Nothing, Optional bindings As IDictionary(Of String, UInteger) = Nothing, Optional hasTrigger As Boolean = True)
        ' The graph, target and bindings baseline is captured here, before any handler is
        ' attached, so building the UI never marks the window dirty or records history.
        _graph = graph.Copy()
        _asset = asset
        _save = save
        ' Selects the first node, or 0 when the graph is empty.
        _selected = If(_graph.Nodes.FirstOrDefault()?.Id, 0)
        _savedGraph = _graph.Serialize()
        _savedTarget = target
        _lastTarget = target
        _hasTrigger = hasTrigger
        _bindings = New EntityBindingsEditor(bindings, entities)
        _savedBindings = _bindings.Values

        Width = 1320 : Height = 850 : MinWidth = 950 : MinHeight = 600
        WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
        ' RegisterName needs a name scope on the window, so one is set before the first
        ' RegisterName call below.
        Windows.NameScope.SetNameScope(Me, New Windows.NameScope())

        Dim root As New Windows.Controls.DockPanel()
        Dim actions As New Windows.Controls.WrapPanel() With {.Margin = New Windows.Thickness(6)}
        actions.Children.Add(MakeButton("Undo", "UndoGraphButton", Sub() Restore(False)))
        actions.Children.Add(MakeButton("Redo", "RedoGraphButton", Sub() Restore(True)))
        actions.Children.Add(MakeButton("Revert", "RevertGraphButton", AddressOf RevertChanges))
        actions.Children.Add(MakeButton("Delete node", "DeleteNodeButton", AddressOf DeleteSelected))
        ' Prepends id 0 so a graph with no target door can still be selected in the list.
        _target.ItemsSource = {New KeyValuePair(Of UInteger, String)(0UI, "No target door")}.Concat(doors).ToArray()
        ' Set before SelectionChanged is hooked on the next lines, so the initial selection
        ' doesn't run OnTargetChanged.
        _target.SelectedValue = target
        RegisterName("GraphTargetDoor", _target)
        AddHandler _target.SelectionChanged, AddressOf OnTargetChanged
        ' The bindings editor reports the values it had before the change, which OnBindingsChanged
        ' stores as the undo state.
        AddHandler _bindings.Changed, AddressOf OnBindingsChanged
        Dim templates As New Windows.Controls.ComboBox() With {.ItemsSource = New String() {"Blank", "Healing zone", "Door latch"}, .SelectedIndex = 0, .Width = 120, .Margin = New Windows.Thickness(4)}
        RegisterName("GraphTemplate", templates)
        actions.Children.Add(templates)
        ' The template name is the combo's string item; UseTemplate maps it to a graph.
        actions.Children.Add(MakeButton("Use template", "UseGraphTemplateButton", Sub() UseTemplate(CType(templates.SelectedItem, String))))
        actions.Children.Add(MakeButton("Generate & assign", "GenerateGraphButton", Sub() SaveGraph(False)))
        actions.Children.Add(MakeButton("Save as...", "SaveGraphAsButton", Sub() SaveGraph(True)))
        actions.Children.Add(MakeButton("Fit graph", "FitGraphButton", AddressOf FitGraph))
        AddHandler _zoom.ValueChanged, AddressOf OnZoomChanged
        actions.Children.Add(New Windows.Controls.TextBlock() With {.Text = "Zoom", .VerticalAlignment = Windows.VerticalAlignment.Center})
        actions.Children.Add(_zoom)
        Windows.Controls.DockPanel.SetDock(actions, Windows.Controls.Dock.Top)
        root.Children.Add(actions)

        Dim status As New Windows.Controls.StackPanel()
        _instruction.Text = "Add nodes, drag their headers, then click an output and a node's IN button to connect. Use the node inspector to edit values and connections."
        status.Children.Add(_instruction) : status.Children.Add(_validation)
        RegisterName("GraphValidation", _validation)
        Windows.Controls.DockPanel.SetDock(status, Windows.Controls.Dock.Bottom)
        root.Children.Add(status)

        Dim body As New Windows.Controls.Grid()
        body.ColumnDefinitions.Add(New Windows.Controls.ColumnDefinition() With {.Width = New Windows.GridLength(205)})
        body.ColumnDefinitions.Add(New Windows.Controls.ColumnDefinition() With {.Width = New Windows.GridLength(1, Windows.GridUnitType.Star)})
        body.ColumnDefinitions.Add(New Windows.Controls.ColumnDefinition() With {.Width = New Windows.GridLength(285)})

        Dim library As New Windows.Controls.DockPanel() With {.Margin = New Windows.Thickness(6)}
        Dim kindList As New Windows.Controls.ListBox() With {.DisplayMemberPath = "Value", .SelectedValuePath = "Key"}
        Dim addButton As Windows.Controls.Button = Nothing
        ' Sort events first, then branches, then actions.
        Dim allKinds = [Enum].GetValues(GetType(VisualNodeKind)).Cast(Of VisualNodeKind)().OrderBy(Function(kind) If(VisualScriptGraph.IsEvent(kind), 0, If(VisualScriptGraph.IsBranch(kind), 1, 2))).[Select](Function(kind) New KeyValuePair(Of VisualNodeKind, String)(kind, VisualScriptGraph.Title(kind))).ToArray()
        kindList.ItemsSource = allKinds
        kindList.SelectedIndex = 0
        RegisterName("GraphNodeKinds", kindList)
        ' If a search leaves the list empty, SelectedValue is Nothing; the handler below disables
        ' the button in that case.
        addButton = MakeButton("Add selected node", "AddGraphNodeButton", Sub() AddNode(CType(kindList.SelectedValue, VisualNodeKind)))
        AddHandler kindList.SelectionChanged, Sub() addButton.IsEnabled = kindList.SelectedValue IsNot Nothing
        Dim search As New Windows.Controls.TextBox() With {.ToolTip = "Search nodes", .Margin = New Windows.Thickness(3)}
        search.Padding = New Windows.Thickness(4)
        RegisterName("GraphNodeSearch", search)
        ' Filters titles by case-insensitive substring, e.g. "door" keeps any title containing
        ' "Door"; the first match is selected, or -1 when none match.
        AddHandler search.TextChanged, Sub()
                                           kindList.ItemsSource = allKinds.Where(Function(item) item.Value.Contains(search.Text, StringComparison.OrdinalIgnoreCase)).ToArray()
                                           kindList.SelectedIndex = If(kindList.Items.Count = 0, -1, 0)
                                       End Sub
        Windows.Controls.DockPanel.SetDock(search, Windows.Controls.Dock.Top)
        library.Children.Add(search)
        Windows.Controls.DockPanel.SetDock(addButton, Windows.Controls.Dock.Top)
        library.Children.Add(addButton)
        library.Children.Add(kindList)
        body.Children.Add(library)

        Dim center As New Windows.Controls.Grid()
        ' The canvas row gets twice the height of the Lua preview row, with a 5-unit splitter
        ' between them.
        center.RowDefinitions.Add(New Windows.Controls.RowDefinition() With {.Height = New Windows.GridLength(2, Windows.GridUnitType.Star)})
        center.RowDefinitions.Add(New Windows.Controls.RowDefinition() With {.Height = New Windows.GridLength(5)})
        center.RowDefinitions.Add(New Windows.Controls.RowDefinition() With {.Height = New Windows.GridLength(1, Windows.GridUnitType.Star)})
        _scroll.Content = _canvas
        center.Children.Add(_scroll)
        Dim splitter As New Windows.Controls.GridSplitter() With {.Height = 5, .HorizontalAlignment = Windows.HorizontalAlignment.Stretch}
        Windows.Controls.Grid.SetRow(splitter, 1)
        center.Children.Add(splitter)
        Windows.Controls.Grid.SetRow(_preview, 2)
        center.Children.Add(_preview)
        RegisterName("GeneratedLuaPreview", _preview)
        Windows.Controls.Grid.SetColumn(center, 1)
        body.Children.Add(center)

        Dim inspectorScroll As New Windows.Controls.ScrollViewer() With {.Content = _properties, .VerticalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Auto}
        Dim rightTabs As New Windows.Controls.TabControl()
        rightTabs.Items.Add(New Windows.Controls.TabItem() With {.Header = "Node", .Content = inspectorScroll})
        Dim bindingsSurface As New Windows.Controls.StackPanel()
        bindingsSurface.Children.Add(_bindings)
        bindingsSurface.Children.Add(New Windows.Controls.TextBlock() With {.Text = "Default door (legacy door nodes only)", .Margin = New Windows.Thickness(8)})
        bindingsSurface.Children.Add(_target)
        rightTabs.Items.Add(New Windows.Controls.TabItem() With {.Header = "Entity bindings", .Content = New Windows.Controls.ScrollViewer() With {.Content = bindingsSurface, .VerticalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Auto}})
        RegisterName("GraphEntityBindings", _bindings)
        Windows.Controls.Grid.SetColumn(rightTabs, 2)
        body.Children.Add(rightTabs)
        RegisterName("GraphNodeProperties", _properties)
        RegisterName("VisualGraphCanvas", _canvas)
        root.Children.Add(body)
        Content = root

        ' Handled at the window in the preview phase so shortcuts see keys before child controls
        ' do; OnKey steps aside when a TextBox has focus.
        AddHandler PreviewKeyDown, AddressOf OnKey
        AddHandler Closing, AddressOf ConfirmClosing
        ' FitGraph needs the ScrollViewer's viewport size, which is only known after layout, so it
        ' waits for Loaded.
        AddHandler Loaded, Sub() FitGraph()
        ' First draw of cards, wires, inspector and preview.
        RefreshGraph()
    End Sub

    ''' <summary>
    ''' Runs each click inside Try so errors such as InvalidDataException from validation show in
    ''' the status bar instead of escaping the handler. An empty name skips RegisterName; card
    ''' buttons pass "" because cards are rebuilt on every refresh, and registering a name that is
    ''' already in the scope throws.
    ''' </summary>
    Private Function MakeButton(text As String, buttonName As String, action As Action) As Windows.Controls.Button
        Dim button As New Windows.Controls.Button() With {.Content = text, .Padding = New Windows.Thickness(8, 5, 8, 5), .Margin = New Windows.Thickness(3)}
        If buttonName <> "" Then RegisterName(buttonName, button)
        AddHandler button.Click, Sub()
                                     Try
                                         action()
                                     Catch exception As Exception
                                         ShowError(exception.Message)
                                     End Try
                                 End Sub
        Return button
    End Function
    Private Sub MarkDirty()
        _dirty = True : UpdateTitle()
    End Sub
    Private Sub UpdateTitle()
        ' E.g. an empty asset with pending changes gives "Visual script - New graph *".
        Title = "Visual script - " & If(String.IsNullOrEmpty(_asset), "New graph", _asset) & If(_dirty OrElse _propertyDirty, " *", "")
    End Sub
    Private Sub Remember(snapshot As String)
        ' Drops the oldest entry once there are more than 64; any new edit clears redo, since
        ' those states no longer follow from the current one.
        _undo.Add(snapshot) : If _undo.Count > 64 Then _undo.RemoveAt(0)
        _redo.Clear()
    End Sub
    Private Sub Edit(action As Action)
        ' Pending inspector edits are committed first (as their own undo step), then the snapshot
        ' is taken before the action runs. If the action throws, history, dirty flag and redraw
        ' are skipped and the exception reaches MakeButton's handler.
        ApplyProperties() : Dim before = CaptureHistory() : action() : Remember(before) : MarkDirty() : RefreshGraph()
    End Sub

    ''' <summary>Adds a selected node and returns its stable identifier.</summary>
    Public Function AddNode(kind As VisualNodeKind) As Integer
        ' Checked before Edit so a refused add leaves no undo entry.
        If _graph.Nodes.Count >= 64 Then Throw New InvalidDataException("A graph supports at most 64 nodes.")
        ' Each event kind may appear once; more flow hangs off that single event node.
        If VisualScriptGraph.IsEvent(kind) AndAlso _graph.Nodes.Any(Function(node) node.Kind = kind) Then Throw New InvalidDataException("That event already has a node. Connect another action to its flow.")
        ' Ids are the current maximum plus 1 (1 for an empty graph), e.g. ids {1, 2, 5} give 6.
        ' Deleting the highest node lets its id be handed out again.
        Dim identifier = If(_graph.Nodes.Count = 0, 1, _graph.Nodes.Max(Function(node) node.Id) + 1)
        If identifier > 1000000 Then Throw New InvalidDataException("This graph has exhausted its node IDs.")
        Edit(Sub()
                 Dim position = FreePosition()
                 Dim node As New VisualScriptNode() With {.Id = identifier, .Kind = kind, .X = position.X, .Y = position.Y}
                 ' Key-based nodes start with a non-empty default key.
                 If kind = VisualNodeKind.HasKey OrElse kind = VisualNodeKind.GiveKey OrElse kind = VisualNodeKind.TakeKey Then node.Key = "gold"
                 If kind = VisualNodeKind.SendSignal OrElse kind = VisualNodeKind.ClearState Then node.Key = "activate"
                 _graph.Nodes.Add(node)
                 _selected = identifier
             End Sub)
        ' Edit has already redrawn, so the new card is found by its Tag and scrolled into view.
        Dim nodeCard = _canvas.Children.OfType(Of Windows.Controls.Border)().Single(Function(cardBorder) CInt(cardBorder.Tag) = identifier)
        nodeCard.BringIntoView()
        Return identifier
    End Function
    ''' <summary>
    ''' Scans a 3-column by 31-row grid spaced 300 by 190 from (40, 50) and returns the first slot
    ''' with no node closer than 260 horizontally and 170 vertically. E.g. with one node at (40,
    ''' 50), slot (40, 50) is blocked and (340, 50), 300 away, is returned. It throws once all 93
    ''' slots are taken.
    ''' </summary>
    Private Function FreePosition() As Windows.Point
        For row = 0 To 30
            For column = 0 To 2
                Dim x = 40 + column * 300, y = 50 + row * 190
                If Not _graph.Nodes.Any(Function(node) Math.Abs(node.X - x) < 260 AndAlso Math.Abs(node.Y - y) < 170) Then Return New Windows.Point(x, y)
            Next
        Next
        Throw New InvalidDataException("Move existing nodes to make room on the canvas.")
    End Function

    ''' <summary>Connects a selected output port to another node's flow inlet or End.</summary>
    Public Sub Connect(source As Integer, port As String, destination As Integer)
        ' Destination 0 means End and clears the link; any other destination must be an existing
        ' non-event node, because event nodes have no IN port. A missing source makes Single
        ' throw.
        Edit(Sub()
                 Dim node = _graph.Nodes.Single(Function(item) item.Id = source)
                 If destination <> 0 AndAlso Not _graph.Nodes.Any(Function(item) item.Id = destination AndAlso Not VisualScriptGraph.IsEvent(item.Kind)) Then Throw New InvalidDataException("Connect to an action or condition node's IN port.")
                 Select Case port
                     Case "Next" : node.NextId = destination
                     Case "Yes" : node.TrueId = destination
                     Case "No" : node.FalseId = destination
                     Case Else : Throw New InvalidDataException("Unknown output port.")
                 End Select
             End Sub)
        ' Only reached on success; if Edit throws, the pending connection stays armed so another
        ' IN button can be clicked.
        _source = 0
        _instruction.Text = $"Connected node {source} {port} to {If(destination = 0, "End.", $"node {destination}.")} Drag headers to arrange the graph."
    End Sub
    Private Sub DeleteSelected()
        ' Nothing selected means nothing to delete.
        If _selected = 0 Then Return
        Edit(Sub()
                 _graph.Nodes.RemoveAll(Function(node) node.Id = _selected)
                 ' Every link pointing at the removed id is reset to End, so no Next, Yes or No
                 ' field is left holding a missing id.
                 For Each node In _graph.Nodes
                     If node.NextId = _selected Then node.NextId = 0
                     If node.TrueId = _selected Then node.TrueId = 0
                     If node.FalseId = _selected Then node.FalseId = 0
                 Next
                 _selected = 0 : _source = 0
             End Sub)
    End Sub
    ''' <summary>
    ''' Undo and redo share this code: the current state goes onto the opposite stack before the top
    ''' entry is popped, so each step can be reversed. Remember isn't used, so redo survives.
    ''' Unapplied inspector edits are discarded, and the window is marked dirty even when the
    ''' restored state equals the saved one; the close prompt compares real content instead.
    ''' </summary>
    Private Sub Restore(redo As Boolean)
        Dim source = If(redo, _redo, _undo), destination = If(redo, _undo, _redo)
        If source.Count = 0 Then Return
        destination.Add(CaptureHistory())
        Dim document = JsonSerializer.Deserialize(Of HistoryDocument)(source.Last())
        source.RemoveAt(source.Count - 1)
        _graph = VisualScriptGraph.Deserialize(document.GraphJson)
        _bindings.ReplaceValues(document.Bindings)
        ' Keeps OnTargetChanged from treating this programmatic selection as a user edit.
        _restoring = True
        _target.SelectedValue = document.Target
        _lastTarget = document.Target
        _restoring = False
        ' The selection falls back to the first node because the restored graph may not contain
        ' the old one.
        _selected = If(_graph.Nodes.FirstOrDefault()?.Id, 0)
        _source = 0
        _propertyDirty = False
        MarkDirty()
        RefreshGraph()
        _instruction.Text = "Graph restored. Click an output, then another node's IN button to connect."
    End Sub
    ''' <summary>Reloads the last saved or opened graph for the active inspector session.</summary>
    Public Sub RevertChanges()
        ' Goes through Remember, so the graph before the revert is undoable while redo is cleared.
        Remember(CaptureHistory())
        _graph = VisualScriptGraph.Deserialize(_savedGraph)
        _bindings.ReplaceValues(_savedBindings)
        _restoring = True
        _target.SelectedValue = _savedTarget
        _lastTarget = _savedTarget
        _restoring = False
        _selected = 0
        _source = 0
        _propertyDirty = False
        ' Both flags clear because the working state now equals the saved baseline.
        _dirty = False
        RefreshGraph()
        _instruction.Text = "Restored the last saved/opened graph. Undo can recover the previous graph."
    End Sub
    ''' <summary>
    ''' The optional overrides let handlers record a state from before a change that has already
    ''' happened: OnBindingsChanged passes the old bindings and OnTargetChanged the old target. With
    ''' no selection the target is stored as 0.
    ''' </summary>
    Private Function CaptureHistory(Optional bindings As Dictionary(Of String, UInteger) = Nothing, Optional target As UInteger? = Nothing) As String
        Return JsonSerializer.Serialize(New HistoryDocument() With {.GraphJson = _graph.Serialize(), .Bindings = If(bindings, _bindings.Values), .Target = If(target, CUInt(If(_target.SelectedValue, 0UI)))})
    End Function
    ''' <summary>
    ''' Serialized with System.Text.Json as one undo or redo entry; the graph is nested as its own
    ''' JSON string.
    ''' </summary>
    Private Class HistoryDocument
        Public Property GraphJson As String
        Public Property Bindings As Dictionary(Of String, UInteger)
        Public Property Target As UInteger
    End Class
    Private Sub OnTargetChanged(sender As Object, args As Windows.Controls.SelectionChangedEventArgs)
        If _restoring Then Return
        ' Records the previous target from _lastTarget, since the combo already shows the new one.
        Remember(CaptureHistory(target:=_lastTarget))
        ' Only the preview is refreshed; the target door isn't drawn on the canvas but does take
        ' part in validation.
        _lastTarget = CUInt(_target.SelectedValue) : MarkDirty() : RefreshPreview()
    End Sub
    Private Sub OnBindingsChanged(previous As Dictionary(Of String, UInteger))
        Remember(CaptureHistory(previous))
        MarkDirty()
        RefreshPreview()
    End Sub
    Public Sub UseTemplate(name As String)
        Edit(Sub()
                 ' Any name other than the two known templates gives a blank graph. The
                 ' replacement runs inside Edit, so it can be undone.
                 _graph = If(name = "Door latch", VisualScriptGraph.Latch(), If(name = "Healing zone", VisualScriptGraph.HealingZone(), VisualScriptGraph.Blank()))
                 _selected = _graph.Nodes.First().Id : _source = 0
             End Sub)
        ' Zooms to the new graph, which may be laid out differently from the old one.
        FitGraph()
    End Sub
    Private Sub OnZoomChanged(sender As Object, args As Windows.RoutedPropertyChangedEventArgs(Of Double))
        ' LayoutTransform rather than RenderTransform, so the ScrollViewer's scrollable extent
        ' grows and shrinks with the zoom.
        _canvas.LayoutTransform = New Windows.Media.ScaleTransform(_zoom.Value, _zoom.Value)
    End Sub

    ''' <summary>Chooses a comfortable zoom so the entire graph is immediately visible.</summary>
    Public Sub FitGraph()
        ' Does nothing on an empty graph or before the viewport has been laid out.
        If _graph.Nodes.Count = 0 OrElse _scroll.ViewportWidth <= 0 OrElse _scroll.ViewportHeight <= 0 Then Return
        ' Extent is the rightmost X plus card width plus 40, and the lowest Y plus 190. E.g. max X
        ' 640 and max Y 430 in a 900 by 500 viewport give 888/920 ≈ 0.97 and 488/620 ≈ 0.79, so
        ' the zoom is 0.79; the result is clamped to 0.4..1.0.
        Dim contentWidth = _graph.Nodes.Max(Function(node) node.X) + CardWidth + 40, contentHeight = _graph.Nodes.Max(Function(node) node.Y) + 190
        _zoom.Value = Math.Clamp(Math.Min((_scroll.ViewportWidth - 12) / contentWidth, (_scroll.ViewportHeight - 12) / contentHeight), 0.4, 1.0)
        _scroll.ScrollToHorizontalOffset(0) : _scroll.ScrollToVerticalOffset(0)
    End Sub

    ''' <summary>
    ''' Rebuilds all views from _graph. The inspector is recreated, so any edit still in its
    ''' controls is lost; callers run ApplyProperties first when they need to keep one.
    ''' </summary>
    Private Sub RefreshGraph()
        _canvas.Children.Clear() : _canvas.Children.Add(_wires)
        ' The canvas reaches 340 past the rightmost node (e.g. X 900 gives 1240) but is never
        ' smaller than 1100 by 700.
        _canvas.Width = Math.Max(1100, (If(_graph.Nodes.Count = 0, 0, _graph.Nodes.Max(Function(node) node.X))) + 340)
        _canvas.Height = Math.Max(700, (If(_graph.Nodes.Count = 0, 0, _graph.Nodes.Max(Function(node) node.Y))) + CardWidth)
        For Each node In _graph.Nodes : _canvas.Children.Add(Card(node)) : Next
        DrawWires()
        LoadProperties()
        RefreshPreview()
        UpdateTitle()
    End Sub
    Private Function Card(node As VisualScriptNode) As Windows.Controls.Border
        Dim brush = If(VisualScriptGraph.IsEvent(node.Kind), Windows.Media.Brushes.MediumPurple, If(VisualScriptGraph.IsBranch(node.Kind), Windows.Media.Brushes.Goldenrod, Windows.Media.Brushes.SteelBlue))
        ' The Tag holds the node id; AddNode and OnDrag find a node's card by it.
        Dim result As New Windows.Controls.Border() With {.Width = CardWidth, .Height = 150, .Background = New Windows.Media.SolidColorBrush(Windows.Media.Color.FromRgb(40, 50, 68)), .BorderBrush = If(node.Id = _selected, Windows.Media.Brushes.Cyan, brush), .BorderThickness = New Windows.Thickness(2), .CornerRadius = New Windows.CornerRadius(6), .Tag = node.Id}
        Windows.Controls.Canvas.SetLeft(result, node.X) : Windows.Controls.Canvas.SetTop(result, node.Y)
        Dim layout As New Windows.Controls.Grid()
        ' Rows for header, summary and output ports; DrawWires offsets wire starts to line up with
        ' the port buttons in the last row.
        For Each height As Double In {34.0, 48.0, 64.0} : layout.RowDefinitions.Add(New Windows.Controls.RowDefinition() With {.Height = New Windows.GridLength(height)}) : Next
        Dim header As New Windows.Controls.DockPanel() With {.Background = brush}
        If Not VisualScriptGraph.IsEvent(node.Kind) Then
            ' With a connection armed, this completes it onto this node; otherwise it commits
            ' pending inspector edits and selects the node. Event nodes get no IN button.
            Dim input = MakeButton("IN", "", Sub()
                                                 If _source <> 0 Then
                                                     Connect(_source, _port, node.Id)
                                                 Else
                                                     ApplyProperties()
                                                     _selected = node.Id
                                                     RefreshGraph()
                                                 End If
                                             End Sub)
            input.Padding = New Windows.Thickness(4, 0, 4, 0)
            Windows.Controls.DockPanel.SetDock(input, Windows.Controls.Dock.Left)
            header.Children.Add(input)
        End If
        Dim caption As New Windows.Controls.TextBlock() With {.Text = $"{node.Id}  {VisualScriptGraph.Title(node.Kind)}", .Foreground = Windows.Media.Brushes.White, .FontWeight = Windows.FontWeights.Bold, .VerticalAlignment = Windows.VerticalAlignment.Center, .Cursor = Windows.Input.Cursors.SizeAll, .ToolTip = "Drag to move; click to select"}
        ' Commits inspector edits, selects the node, snapshots history before any movement and
        ' captures the mouse so moves outside the caption still arrive. There is no full redraw
        ' here, because that would destroy the caption holding capture, so only the inspector and
        ' this border are updated.
        AddHandler caption.MouseLeftButtonDown, Sub(sender, e)
                                                    Try
                                                        ApplyProperties() : _selected = node.Id : _dragSnapshot = CaptureHistory() : _dragNode = _graph.Nodes.Single(Function(item) item.Id = node.Id) : _dragOrigin = e.GetPosition(_canvas) : _dragPosition = New Windows.Point(_dragNode.X, _dragNode.Y) : _dragHandle = caption : caption.CaptureMouse()
                                                        LoadProperties() : result.BorderBrush = Windows.Media.Brushes.Cyan : e.Handled = True
                                                    Catch exception As Exception
                                                        ShowError(exception.Message)
                                                    End Try
                                                End Sub
        AddHandler caption.MouseMove, AddressOf OnDrag
        AddHandler caption.MouseLeftButtonUp, AddressOf OnDragEnd
        ' FinishDrag also runs when capture is lost. Releasing capture in FinishDrag raises this
        ' event again, but _dragNode is already Nothing by then, so the second call returns at
        ' once.
        AddHandler caption.LostMouseCapture, Sub() FinishDrag()
        header.Children.Add(caption)
        layout.Children.Add(header)
        Dim body As New Windows.Controls.TextBlock() With {.Text = Summary(node), .Foreground = Windows.Media.Brushes.WhiteSmoke, .Margin = New Windows.Thickness(8, 5, 8, 2), .TextWrapping = Windows.TextWrapping.Wrap, .MaxHeight = 45}
        Windows.Controls.Grid.SetRow(body, 1)
        layout.Children.Add(body)
        ' Flow branches expose dedicated outputs.  All other actions have one outgoing link.
        Dim outputs As New Windows.Controls.StackPanel() With {.HorizontalAlignment = Windows.HorizontalAlignment.Right}
        For Each port In If(VisualScriptGraph.IsBranch(node.Kind), New String() {"Yes", "No"}, New String() {"Next"})
            ' Arms a connection from this port; pending inspector edits are committed first.
            Dim output = MakeButton(port, "", Sub()
                                                  ApplyProperties()
                                                  _source = node.Id : _port = port
                                                  _instruction.Text = $"Connect node {node.Id} {port}: click another node's IN button. Select End in the inspector to disconnect."
                                              End Sub)
            ' Tag has the form "id:port", e.g. "3:Yes".
            output.Padding = New Windows.Thickness(10, 1, 10, 1) : output.Height = 24 : output.Margin = New Windows.Thickness(2, 0, 2, 0) : output.Tag = $"{node.Id}:{port}"
            outputs.Children.Add(output)
        Next
        Windows.Controls.Grid.SetRow(outputs, 2) : layout.Children.Add(outputs) : result.Child = layout
        Return result
    End Function
    ''' <summary>
    ''' One-line card text per kind; numbers use the invariant culture so they match the
    ''' decimal-point format the inspector parses.
    ''' </summary>
    Private Shared Function Summary(node As VisualScriptNode) As String
        Select Case node.Kind
            Case VisualNodeKind.Heal, VisualNodeKind.Damage, VisualNodeKind.AddAmmo, VisualNodeKind.SizeSprite : Return $"{EntityLabel(node)}: {node.Number.ToString(CultureInfo.InvariantCulture)}"
            Case VisualNodeKind.GiveKey, VisualNodeKind.TakeKey : Return $"{EntityLabel(node)}: {node.Key}"
            Case VisualNodeKind.ReadProperty : Return $"{node.Key} <- {EntityLabel(node)}.{VisualScriptCompiler.PropertyName(node.PropertyKind)}"
            Case VisualNodeKind.CalculateState : Return $"{node.Key}: {node.Operation} {If(node.OperandKey = "", node.Number.ToString(CultureInfo.InvariantCulture), node.OperandKey)}"
            Case VisualNodeKind.Message, VisualNodeKind.ShowScreen : Return node.Value
            Case VisualNodeKind.SendSignal : Return $"{EntityLabel(node)}: {node.Key} = {node.Value}"
            Case VisualNodeKind.ClearState : Return node.Key
            Case VisualNodeKind.CaptureSignal : Return $"{node.Key} <- signal value"
            Case VisualNodeKind.ShowSprite, VisualNodeKind.EntityExists, VisualNodeKind.MoveSprite, VisualNodeKind.PositionSprite, VisualNodeKind.HideSprite : Return EntityLabel(node)
            Case VisualNodeKind.PlaySound : Return $"{node.Cue}: {EntityLabel(node)}"
            Case VisualNodeKind.SetState, VisualNodeKind.StateEquals : Return $"{node.Key} = {node.Value}"
            Case VisualNodeKind.StateAtLeast : Return $"{node.Key} >= {node.Number.ToString(CultureInfo.InvariantCulture)}"
            Case VisualNodeKind.AddToState : Return $"{node.Key} + {node.Number.ToString(CultureInfo.InvariantCulture)}{If(node.PerSecond, " per second", "")}"
            Case VisualNodeKind.SignalName : Return node.Key
            Case VisualNodeKind.HasKey : Return $"{node.Entity}: {node.Key}"
            Case VisualNodeKind.HealthBelow : Return $"{node.Entity}: health < {node.Number.ToString(CultureInfo.InvariantCulture)}"
            Case VisualNodeKind.ActorKind : Return node.Actor.ToString()
            Case VisualNodeKind.OpenDoor, VisualNodeKind.CloseDoor : Return If(node.DoorBinding = "", "Uses the default door", "Binding: " & node.DoorBinding)
            Case Else : Return "Start this event's connected flow"
        End Select
    End Function
    Private Shared Function EntityLabel(node As VisualScriptNode) As String
        ' Binding entities show "@" plus the binding name; others show the enum member name.
        Return If(node.Entity <> VisualEntity.Binding, node.Entity.ToString(), "@" & node.BindingName)
    End Function
    ''' <summary>
    ''' New position is the position at press plus the mouse delta, clamped to 0..6000. E.g. a node
    ''' at (100, 50) pressed at (120, 60) with the mouse now at (200, 40) moves to (180, 30). Only
    ''' this card and the wires are updated, because the caption holds capture.
    ''' </summary>
    Private Sub OnDrag(sender As Object, e As Windows.Input.MouseEventArgs)
        If _dragNode Is Nothing OrElse e.LeftButton <> Windows.Input.MouseButtonState.Pressed Then Return
        Dim point = e.GetPosition(_canvas)
        _dragNode.X = Math.Clamp(_dragPosition.X + point.X - _dragOrigin.X, 0, 6000)
        _dragNode.Y = Math.Clamp(_dragPosition.Y + point.Y - _dragOrigin.Y, 0, 6000)
        Dim nodeCard = _canvas.Children.OfType(Of Windows.Controls.Border)().Single(Function(item) CInt(item.Tag) = _dragNode.Id)
        Windows.Controls.Canvas.SetLeft(nodeCard, _dragNode.X) : Windows.Controls.Canvas.SetTop(nodeCard, _dragNode.Y)
        DrawWires()
        e.Handled = True
    End Sub
    Private Sub OnDragEnd(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        FinishDrag()
        e.Handled = True
    End Sub
    Private Sub FinishDrag()
        If _dragNode Is Nothing Then Return
        ' A press without movement only selects; undo is recorded only when the position changed,
        ' using the snapshot taken at press.
        If _dragNode.X <> _dragPosition.X OrElse _dragNode.Y <> _dragPosition.Y Then Remember(_dragSnapshot) : MarkDirty()
        ' Cleared before capture is released so the LostMouseCapture re-entry returns early.
        _dragNode = Nothing
        _dragHandle.ReleaseMouseCapture() : _dragHandle = Nothing
        ' Redraws to update the canvas size and selection outline after the move.
        RefreshGraph()
    End Sub
    ''' <summary>
    ''' Draws one curve and arrowhead per link. A wire starts at the source card's right edge, 96
    ''' down plus 24 per output index to follow the stacked port buttons, and ends just left of the
    ''' target header at 17 down. Control handles are 40% of the horizontal gap but at least 60,
    ''' e.g. a 57-unit gap still uses 60.
    ''' </summary>
    Private Sub DrawWires()
        _wires.Children.Clear()
        For Each source In _graph.Nodes
            Dim destinations = VisualScriptGraph.Targets(source)
            For index = 0 To destinations.Length - 1
                Dim identifier = destinations(index), destination = _graph.Nodes.FirstOrDefault(Function(node) node.Id = identifier)
                ' Skips ids with no node, such as 0 for End.
                If destination Is Nothing Then Continue For
                Dim start As New Windows.Point(source.X + CardWidth, source.Y + 96 + index * 24), finish As New Windows.Point(destination.X - 3, destination.Y + 17)
                Dim handle = Math.Max(60.0, Math.Abs(finish.X - start.X) * 0.4)
                Dim figure As New Windows.Media.PathFigure() With {.StartPoint = start}
                figure.Segments.Add(New Windows.Media.BezierSegment(New Windows.Point(start.X + handle, start.Y), New Windows.Point(finish.X - handle, finish.Y), finish, True))
                ' Conditional ports are coloured differently from normal flow.
                Dim brush = If(destinations.Length = 1, Windows.Media.Brushes.LightSteelBlue, If(index = 0, Windows.Media.Brushes.LightGreen, Windows.Media.Brushes.Salmon))
                _wires.Children.Add(New Windows.Shapes.Path() With {.Data = New Windows.Media.PathGeometry({figure}), .Stroke = brush, .StrokeThickness = 2.5})
                ' Arrowhead is a triangle 9 wide and 10 tall with its tip on the wire's end point.
                _wires.Children.Add(New Windows.Shapes.Polygon() With {.Points = New Windows.Media.PointCollection({finish, New Windows.Point(finish.X - 9, finish.Y - 5), New Windows.Point(finish.X - 9, finish.Y + 5)}), .Fill = brush})
            Next
        Next
    End Sub
    Private Sub PropertiesChanged()
        ' Only flags the inspector as changed; values reach the graph in ApplyProperties.
        _propertyDirty = True : UpdateTitle()
    End Sub
    Private Sub TextField(key As String, label As String, value As String)
        Dim control As New Windows.Controls.TextBox() With {.Text = value, .Tag = key}
        AddField(key, label, control)
    End Sub
    Private Sub ChoiceField(key As String, label As String, values As Array, selected As Object)
        Dim control As New Windows.Controls.ComboBox() With {.ItemsSource = values, .SelectedItem = selected, .Tag = key}
        AddField(key, label, control)
    End Sub
    ''' <summary>
    ''' Adds a label and control, records the control in _fields under its key, and hooks change
    ''' events that mark the inspector dirty. Controls are filled before this runs, so their initial
    ''' values raise no change.
    ''' </summary>
    Private Sub AddField(key As String, label As String, control As Windows.Controls.Control)
        _properties.Children.Add(New Windows.Controls.TextBlock() With {.Text = label, .Margin = New Windows.Thickness(0, 10, 0, 2)})
        control.Margin = New Windows.Thickness(0, 2, 0, 4)
        _properties.Children.Add(control) : _fields(key) = control
        If TypeOf control Is Windows.Controls.TextBox Then AddHandler CType(control, Windows.Controls.TextBox).TextChanged, Sub() PropertiesChanged()
        If TypeOf control Is Windows.Controls.ComboBox Then AddHandler CType(control, Windows.Controls.ComboBox).SelectionChanged, Sub() PropertiesChanged()
        Dim editor = TryCast(control, Windows.Controls.ComboBox)
        ' Editable combos also report typed text, but only when it differs from the node's current
        ' value: BindingName for that key, DoorBinding otherwise.
        If editor IsNot Nothing AndAlso editor.IsEditable Then
            editor.AddHandler(Windows.Controls.Primitives.TextBoxBase.TextChangedEvent, New Windows.Controls.TextChangedEventHandler(Sub(sender, args)
                                                                                                                                      Dim node = _graph.Nodes.FirstOrDefault(Function(item) item.Id = _selected)
                                                                                                                                      If node IsNot Nothing AndAlso editor.Text <> If(key = "BindingName", node.BindingName, node.DoorBinding) Then PropertiesChanged()
                                                                                                                                  End Sub))
        End If
    End Sub
    ''' <summary>Rebuilds the inspector with the fields the selected node's kind uses.</summary>
    Private Sub LoadProperties()
        ' Rebuilt from scratch for the selected node, so _fields only ever holds controls for that
        ' node's kind.
        _properties.Children.Clear() : _fields.Clear()
        Dim node = _graph.Nodes.FirstOrDefault(Function(item) item.Id = _selected)
        If node Is Nothing Then _properties.Children.Add(New Windows.Controls.TextBlock() With {.Text = "Select a node to edit it."}) : Return
        ' Binding names for the editable combos come from the current entity bindings.
        Dim kind = node.Kind, names = _bindings.Values.Keys.ToArray()
        _properties.Children.Add(New Windows.Controls.TextBlock() With {.Text = $"{node.Id}  {VisualScriptGraph.Title(kind)}", .FontWeight = Windows.FontWeights.Bold})
        If VisualScriptGraph.UsesEntity(kind) Then
            ChoiceField("Entity", "Entity", [Enum].GetValues(GetType(VisualEntity)), node.Entity)
            AddField("BindingName", "Binding (Entity = Binding)", New Windows.Controls.ComboBox() With {.IsEditable = True, .ItemsSource = names, .Text = node.BindingName})
        End If
        If kind = VisualNodeKind.OpenDoor OrElse kind = VisualNodeKind.CloseDoor Then AddField("DoorBinding", "Door binding (blank = default door)", New Windows.Controls.ComboBox() With {.IsEditable = True, .ItemsSource = names, .Text = node.DoorBinding})
        ' Only fields that the node's kind uses are added; ApplyProperties writes back just the
        ' keys present in _fields.
        If VisualScriptGraph.UsesState(kind) OrElse {VisualNodeKind.HasKey, VisualNodeKind.GiveKey, VisualNodeKind.TakeKey, VisualNodeKind.SignalName, VisualNodeKind.SendSignal, VisualNodeKind.PlayAnimation}.Contains(kind) Then TextField("Key", "Key", node.Key)
        If {VisualNodeKind.StateEquals, VisualNodeKind.SetState, VisualNodeKind.SendSignal}.Contains(kind) Then ChoiceField("ValueKind", "Value type", [Enum].GetValues(GetType(VisualValueKind)), node.ValueKind)
        If {VisualNodeKind.StateEquals, VisualNodeKind.SetState, VisualNodeKind.SendSignal, VisualNodeKind.Message, VisualNodeKind.ShowScreen}.Contains(kind) Then TextField("Value", "Value", node.Value)
        If {VisualNodeKind.StateAtLeast, VisualNodeKind.AddToState, VisualNodeKind.HealthBelow, VisualNodeKind.CalculateState, VisualNodeKind.Damage, VisualNodeKind.Heal, VisualNodeKind.AddAmmo, VisualNodeKind.SizeSprite, VisualNodeKind.PlayAnimation}.Contains(kind) Then TextField("Number", "Number", node.Number.ToString(CultureInfo.InvariantCulture))
        If kind = VisualNodeKind.MoveSprite OrElse kind = VisualNodeKind.PositionSprite Then
            TextField("OffsetX", "X", node.OffsetX.ToString(CultureInfo.InvariantCulture)) : TextField("OffsetY", "Y", node.OffsetY.ToString(CultureInfo.InvariantCulture)) : TextField("OffsetZ", "Z", node.OffsetZ.ToString(CultureInfo.InvariantCulture))
        End If
        If kind = VisualNodeKind.AddToState OrElse kind = VisualNodeKind.MoveSprite Then CheckField("PerSecond", "Per second", node.PerSecond)
        If kind = VisualNodeKind.PlayAnimation Then CheckField("AnimationLoop", "Loop", node.AnimationLoop)
        If kind = VisualNodeKind.ReadProperty Then ChoiceField("PropertyKind", "Property", [Enum].GetValues(GetType(VisualProperty)), node.PropertyKind)
        If kind = VisualNodeKind.CalculateState Then ChoiceField("Operation", "Operation", [Enum].GetValues(GetType(VisualMath)), node.Operation) : TextField("OperandKey", "Operand key (blank = Number)", node.OperandKey)
        If kind = VisualNodeKind.PlaySound Then ChoiceField("Cue", "Sound cue", [Enum].GetValues(GetType(GameSoundCue)), node.Cue)
        If kind = VisualNodeKind.ActorKind Then ChoiceField("Actor", "Actor", [Enum].GetValues(GetType(VisualActor)), node.Actor)
        ' Outputs pick another action or condition node, or End (0).
        Dim targets = {New KeyValuePair(Of Integer, String)(0, "End")}.Concat(_graph.Nodes.Where(Function(item) item.Id <> node.Id AndAlso Not VisualScriptGraph.IsEvent(item.Kind)).Select(Function(item) New KeyValuePair(Of Integer, String)(item.Id, $"{item.Id}  {VisualScriptGraph.Title(item.Kind)}"))).ToArray()
        ' Branch nodes edit Yes and No links; every other kind edits a single Next link.
        For Each port In If(VisualScriptGraph.IsBranch(kind), {("Yes", node.TrueId), ("No", node.FalseId)}, {("Next", node.NextId)})
            AddField(port.Item1, port.Item1, New Windows.Controls.ComboBox() With {.ItemsSource = targets, .DisplayMemberPath = "Value", .SelectedValuePath = "Key", .SelectedValue = port.Item2})
        Next
    End Sub
    Private Sub CheckField(key As String, label As String, value As Boolean)
        Dim control As New Windows.Controls.CheckBox() With {.IsChecked = value, .Tag = key}
        AddHandler control.Click, Sub() PropertiesChanged()
        AddField(key, label, control)
    End Sub
    ''' <summary>
    ''' Does nothing unless the inspector changed. Values are written to a copy, so a parse or
    ''' validation failure throws with _graph untouched and _propertyDirty still set, and the user
    ''' can correct the field.
    ''' </summary>
    Private Sub ApplyProperties()
        If Not _propertyDirty Then Return
        ' Single throws when the selected id has no node in the copy.
        Dim working = _graph.Copy(), node = working.Nodes.Single(Function(item) item.Id = _selected)
        For Each field In _fields
            Select Case field.Key
                Case "Key" : node.Key = CType(field.Value, Windows.Controls.TextBox).Text
                Case "Value" : node.Value = CType(field.Value, Windows.Controls.TextBox).Text
                Case "BindingName" : node.BindingName = CType(field.Value, Windows.Controls.ComboBox).Text
                Case "DoorBinding" : node.DoorBinding = CType(field.Value, Windows.Controls.ComboBox).Text
                Case "OperandKey" : node.OperandKey = CType(field.Value, Windows.Controls.TextBox).Text
                Case "PropertyKind" : node.PropertyKind = CType(CType(field.Value, Windows.Controls.ComboBox).SelectedItem, VisualProperty)
                Case "Operation" : node.Operation = CType(CType(field.Value, Windows.Controls.ComboBox).SelectedItem, VisualMath)
                Case "Cue" : node.Cue = CType(CType(field.Value, Windows.Controls.ComboBox).SelectedItem, GameSoundCue)
                Case "OffsetX", "OffsetY", "OffsetZ"
                    Dim offset As Double
                    ' Float style without thousands separators, so "1,5" fails and throws; "1.5"
                    ' parses, and infinity or NaN are refused.
                    If Not Double.TryParse(CType(field.Value, Windows.Controls.TextBox).Text, NumberStyles.Float, CultureInfo.InvariantCulture, offset) OrElse Not Double.IsFinite(offset) Then Throw New InvalidDataException("Enter a finite coordinate.")
                    If field.Key = "OffsetX" Then node.OffsetX = offset
                    If field.Key = "OffsetY" Then node.OffsetY = offset
                    If field.Key = "OffsetZ" Then node.OffsetZ = offset
                Case "Number"
                    Dim number As Double
                    If Not Double.TryParse(CType(field.Value, Windows.Controls.TextBox).Text, NumberStyles.Float, CultureInfo.InvariantCulture, number) OrElse Not Double.IsFinite(number) Then Throw New InvalidDataException("Enter a finite number using a decimal point.")
                    node.Number = number
                Case "PerSecond" : node.PerSecond = CType(field.Value, Windows.Controls.CheckBox).IsChecked.Value
                Case "AnimationLoop" : node.AnimationLoop = CType(field.Value, Windows.Controls.CheckBox).IsChecked.Value
                Case "ValueKind" : node.ValueKind = CType(CType(field.Value, Windows.Controls.ComboBox).SelectedItem, VisualValueKind)
                Case "Entity" : node.Entity = CType(CType(field.Value, Windows.Controls.ComboBox).SelectedItem, VisualEntity)
                Case "Actor" : node.Actor = CType(CType(field.Value, Windows.Controls.ComboBox).SelectedItem, VisualActor)
                ' SelectedValue is the Integer key of the target pair; 0 means End.
                Case "Next" : node.NextId = CInt(CType(field.Value, Windows.Controls.ComboBox).SelectedValue)
                Case "Yes" : node.TrueId = CInt(CType(field.Value, Windows.Controls.ComboBox).SelectedValue)
                Case "No" : node.FalseId = CInt(CType(field.Value, Windows.Controls.ComboBox).SelectedValue)
            End Select
        Next
        ' Validation runs before history and commit, so an invalid document is never stored.
        working.ValidateDocument()
        ' Captured while _graph is still the old graph, so undo returns to the state before these
        ' inspector edits.
        Remember(CaptureHistory())
        _graph = working : _propertyDirty = False : MarkDirty()
    End Sub
    ''' <summary>
    ''' Compiles the graph and checks it against the owning door, bindings and the keys used by
    ''' GiveKey and TakeKey nodes. Any exception turns the status red and replaces the preview with
    ''' a placeholder.
    ''' </summary>
    Private Sub RefreshPreview()
        Try
            _preview.Text = VisualScriptCompiler.Compile(_graph)
            VisualScriptAssets.ValidateOwner(_graph, _hasTrigger, CUInt(If(_target.SelectedValue, 0UI)), _bindings.Values, _graph.Nodes.Where(Function(node) node.Kind = VisualNodeKind.GiveKey OrElse node.Kind = VisualNodeKind.TakeKey).[Select](Function(node) node.Key), Nothing)
            _validation.Foreground = Windows.Media.Brushes.DarkGreen
            _validation.Text = "Graph is valid. Generate & assign saves the graph and its Lua script to the project."
        Catch exception As Exception
            _preview.Text = "-- Fix the graph to preview generated Lua." : ShowError(exception.Message)
        End Try
    End Sub
    Private Sub ShowError(message As String)
        _validation.Foreground = Windows.Media.Brushes.Firebrick : _validation.Text = message
    End Sub

    ''' <summary>Validates, saves, and attaches the generated Lua to the selected item.</summary>
    Public Function SaveGraph(saveAs As Boolean) As Boolean
        ApplyProperties()
        VisualScriptCompiler.Compile(_graph)
        Dim target = CUInt(If(_target.SelectedValue, 0UI))
        Dim saved = _save(_graph.Copy(), target, If(saveAs, "", _asset))
        If String.IsNullOrEmpty(saved) Then Return False
        ' A successful save moves the baseline used by Revert and the close prompt to the current
        ' state.
        _asset = saved : _savedGraph = _graph.Serialize() : _savedTarget = target : _savedBindings = _bindings.Values : _dirty = False : UpdateTitle()
        _validation.Foreground = Windows.Media.Brushes.DarkGreen
        _validation.Text = "Saved graph and generated Lua; assigned to the selected item. Build/Play to run it."
        Return True
    End Function
    ''' <summary>
    ''' Ignored while a TextBox has focus, so Delete and Ctrl+Z stay with the text. Ctrl must be the
    ''' only modifier: Ctrl+Z undoes, Ctrl+Y redoes, Escape disarms a pending connection.
    ''' </summary>
    Private Sub OnKey(sender As Object, e As Windows.Input.KeyEventArgs)
        If TypeOf Windows.Input.Keyboard.FocusedElement Is Windows.Controls.TextBox Then Return
        Try
            If e.Key = Windows.Input.Key.Escape Then _source = 0 : _instruction.Text = "Connection cancelled. Click an output to begin another connection." : e.Handled = True
            If e.Key = Windows.Input.Key.Delete Then DeleteSelected() : e.Handled = True
            If Windows.Input.Keyboard.Modifiers = Windows.Input.ModifierKeys.Control AndAlso (e.Key = Windows.Input.Key.Z OrElse e.Key = Windows.Input.Key.Y) Then Restore(e.Key = Windows.Input.Key.Y) : e.Handled = True
        Catch exception As Exception
            ShowError(exception.Message) : e.Handled = True
        End Try
    End Sub
    ''' <summary>
    ''' Prompts only when inspector edits are pending or graph, target or bindings differ from the
    ''' baseline; bindings are compared after sorting by key, so order doesn't matter. Yes saves and
    ''' cancels the close if the save was declined or threw; No closes without saving.
    ''' </summary>
    Private Sub ConfirmClosing(sender As Object, e As ComponentModel.CancelEventArgs)
        Dim target = CUInt(If(_target.SelectedValue, 0UI))
        If _propertyDirty OrElse _graph.Serialize() <> _savedGraph OrElse target <> _savedTarget OrElse _bindings.Values.OrderBy(Function(pair) pair.Key).SequenceEqual(_savedBindings.OrderBy(Function(pair) pair.Key)) = False Then
            Dim answer = Windows.MessageBox.Show(Me, "Save and assign this visual script before closing?", "Unsaved visual script", Windows.MessageBoxButton.YesNoCancel, Windows.MessageBoxImage.Question)
            If answer = Windows.MessageBoxResult.Cancel Then e.Cancel = True
            If answer = Windows.MessageBoxResult.Yes Then
                Try
                    e.Cancel = Not SaveGraph(False)
                Catch exception As Exception
                    ShowError(exception.Message) : e.Cancel = True
                End Try
            End If
        End If
    End Sub
End Class
End Namespace
