' Hosts the 2D grid map editor: it holds the current GridMap and the index of the active layer,
' and copies toolbar choices onto MapCanvas (edit mode, world brush, primitive, material,
' rotation, texture or material path). Canvas events are passed on as this control's MapChanged,
' EditStarted, ItemClicked and AssetDropped events. Edits also start a debounce chain:
' RequestPreviewUpdate, then the 150 ms timer, then PushPreview, which sends the map to the shared
' 3D viewport renderer. _settingMap makes the camera text box handlers ignore text that code
' writes during loads and refreshes. _refreshingFloors stops the floor list's own selection events
' from feeding back while it is rebuilt. A preview panel shows the queued item, sprite or surface
' for the current mode.
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports TaldaNex.Editor.Rendering
Imports TaldaNex.Editor.Logging
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Namespace GridEditor

    Partial Public Class GridMapEditorHost
        Inherits UserControl

        ''' <summary>
        ''' A Nothing name falls back to the placeholder text. The panel shows this pair only while
        ''' the canvas is in PlaceItem mode.
        ''' </summary>
        Public Sub SetPlacementItem(name As String, thumbnail As ImageSource)
            _itemPreviewName = If(name, "Choose an item")
            _itemPreviewImage = thumbnail
            RefreshPlacementPreview()
        End Sub

        ''' <summary>
        ''' A Nothing or empty path makes the panel title read "Choose a sprite" in PlaceAsset mode,
        ''' while the tooltip stays empty.
        ''' </summary>
        Public Sub SetSpritePlacement(path As String, thumbnail As ImageSource)
            _spritePreviewPath = path
            _spritePreviewImage = thumbnail
            RefreshPlacementPreview()
        End Sub

        ''' <summary>
        ''' Tries the window that contains this control first, then the application's main window.
        ''' Returns Nothing when neither one is a MainWindow.
        ''' </summary>
        Private Function PreviewOwner() As MainWindow
            Dim owner = TryCast(Window.GetWindow(Me), MainWindow)
            If owner Is Nothing Then owner = TryCast(Application.Current?.MainWindow, MainWindow)
            Return owner
        End Function

        ''' <summary>
        ''' Returns Nothing for a blank path. With a MainWindow owner, the owner resolves the
        ''' thumbnail, so paths that are not plain files can still get one. Without an owner, only a
        ''' fully qualified file path is thumbnailed directly.
        ''' </summary>
        Private Function PlacementThumbnail(path As String) As ImageSource
            If String.IsNullOrWhiteSpace(path) Then Return Nothing
            Dim owner = PreviewOwner()
            If owner IsNot Nothing Then Return owner.PlacementAssetThumbnail(path)
            If System.IO.Path.IsPathFullyQualified(path) Then Return MainWindow.CreateThumbnail(path)
            Return Nothing
        End Function

        ''' <summary>
        ''' The material path takes priority over the texture path. Every field is reset first, so
        ''' clearing both paths brings back "Plain surface" / "Surface" and removes any old image.
        ''' </summary>
        Private Sub RefreshSurfacePreview()
            _surfacePreviewImage = Nothing
            _surfacePreviewName = "Plain surface"
            _surfacePreviewKind = "Surface"

            If Not String.IsNullOrEmpty(MapCanvas.SurfaceMaterialPath) Then
                _surfacePreviewName = System.IO.Path.GetFileNameWithoutExtension(MapCanvas.SurfaceMaterialPath)
                _surfacePreviewKind = "Material"
                Try
                    ' The file name without its extension is already set as the title. If loading
                    ' or thumbnailing throws, that title stays, no image is set, and the kind is
                    ' marked as having no preview.
                    Dim Asset = TaldaNex.Engine.Core.Runtime.WorldMaterialAssets.Load(PreviewOwner()?.VirtualFileSystem, MapCanvas.SurfaceMaterialPath)
                    _surfacePreviewName = Asset.Name
                    If String.IsNullOrEmpty(Asset.Settings.TexturePath) Then
                        Dim S = Asset.Settings
                        ' A material without a texture is shown as a flat 48 × 48 swatch in its
                        ' scRGB colour. Freeze makes the drawing immutable, so it can be kept and
                        ' reused as an ImageSource.
                        Dim B = New SolidColorBrush(Color.FromScRgb(S.Alpha, S.Red, S.Green, S.Blue))
                        Dim Drawing = New DrawingImage(New GeometryDrawing(B, Nothing, New RectangleGeometry(New Rect(0, 0, 48, 48))))
                        Drawing.Freeze()
                        _surfacePreviewImage = Drawing
                    Else
                        _surfacePreviewImage = PlacementThumbnail(Asset.Settings.TexturePath)
                    End If
                Catch ex As Exception
                    _surfacePreviewKind = "Material · Preview unavailable"
                End Try
            ElseIf Not String.IsNullOrEmpty(MapCanvas.TexturePath) Then
                ' A texture title keeps its extension, while a material title is the asset name,
                ' or its file name without extension as a fallback.
                _surfacePreviewName = System.IO.Path.GetFileName(MapCanvas.TexturePath)
                _surfacePreviewKind = "Texture"
                _surfacePreviewImage = PlacementThumbnail(MapCanvas.TexturePath)
                ' Produces, for example, "Texture · Preview unavailable" when neither the owner
                ' nor a fully qualified path gives a thumbnail.
                If _surfacePreviewImage Is Nothing Then _surfacePreviewKind &= " · Preview unavailable"
            End If
            ' The panel picks among surface, item and sprite values by mode, so it must be redrawn
            ' after these fields change.
            RefreshPlacementPreview()
        End Sub

        ''' <summary>
        ''' Returns without touching the panel when the named image element is not available. The
        ''' defaults describe the state when nothing is queued: SelectItem is not one of the cases
        ''' below and keeps them.
        ''' </summary>
        Private Sub RefreshPlacementPreview()
            If PlacementPreviewImage Is Nothing Then Return
            Dim Image As ImageSource = Nothing
            Dim Title = "No asset queued"
            Dim Kind = "Select tool"
            Dim Path As String = Nothing
            Select Case MapCanvas.EditMode
                Case GridEditMode.PlaceItem
                    Image = _itemPreviewImage
                    Title = _itemPreviewName
                    Kind = "Item"
                Case GridEditMode.PlaceAsset
                    Image = _spritePreviewImage
                    Title = If(String.IsNullOrEmpty(_spritePreviewPath), "Choose a sprite", System.IO.Path.GetFileName(_spritePreviewPath))
                    Kind = "Sprite"
                    Path = _spritePreviewPath
                Case GridEditMode.Paint, GridEditMode.BuildWorld
                    ' The tool name comes from the enum member name: the primitive in Paint mode,
                    ' the world brush in BuildWorld mode.
                    Dim ToolName = If(MapCanvas.EditMode = GridEditMode.Paint, MapCanvas.Primitive.ToString(), MapCanvas.WorldTool.ToString())
                    If MapCanvas.EditMode = GridEditMode.BuildWorld AndAlso MapCanvas.WorldTool = WorldBrush.EraseWalls Then
                        Kind = "Erase walls"
                    ElseIf MapCanvas.EditMode = GridEditMode.BuildWorld AndAlso
                       (MapCanvas.WorldTool = WorldBrush.Ladder OrElse MapCanvas.WorldTool = WorldBrush.EraseLadder) Then
                        Title = "Ladder / hatch"
                        Kind = "Ladder tool"
                    Else
                        ' For example, BuildWorld with StairFlight and a material asset named
                        ' Brick shows the title "Brick" and the kind "Stair flight · Material".
                        ' Paint with a texture shows "<primitive name> · Texture".
                        If ToolName = "StairFlight" Then ToolName = "Stair flight"
                        Image = _surfacePreviewImage
                        Title = _surfacePreviewName
                        Kind = ToolName & " · " & _surfacePreviewKind
                        ' If() falls back to the texture path only when the material path is
                        ' Nothing. An empty material string is kept and then used as the tooltip.
                        Path = If(MapCanvas.SurfaceMaterialPath, MapCanvas.TexturePath)
                    End If
                Case GridEditMode.MoveItem
                    Kind = "Move tool"
                Case GridEditMode.Camera
                    Kind = "Preview camera"
            End Select

            PlacementPreviewImage.Source = Image
            ' The placeholder graphic takes the image's place whenever the chosen mode has no
            ' image.
            PlacementPreviewPlaceholder.Visibility = If(Image Is Nothing, Visibility.Visible, Visibility.Collapsed)
            PlacementPreviewName.Text = Title
            SurfaceText.Text = Kind
            ' The tooltip shows the full path when one applies and the title otherwise.
            PlacementPreviewBox.ToolTip = If(Path, Title)
        End Sub


        ''' <summary>
        ''' Raised after map content changes: canvas cell edits, camera placement, map open, grow,
        ''' layer add or remove, and camera yaw or pitch changes.
        ''' </summary>
        Public Event MapChanged()
        Public Event PreviewUpdated()
        ''' <summary>
        ''' Raised in place of the file save dialog when IsProjectMap is set.
        ''' </summary>
        Public Event ProjectSaveRequested()
        '' Emitted when a single click on the grid should be treated as
        '' opening the properties tab for the selected editor item.  Consumers
        '' can hook into this event if they wish to react to the click.
        Public Event ItemClicked(x As Single, y As Single, elevation As Integer, mode As GridEditMode)
        ''' <summary>
        ''' Passed on from the canvas, and raised by this control before it changes the map itself
        ''' (open, grow, layer add or remove, camera field edits).
        ''' </summary>
        Public Event EditStarted()

        ''' <summary>
        ''' Raised for drops onto the canvas and for DropTextureAsset calls.
        ''' </summary>
        Public Event AssetDropped(path As String, x As Single, y As Single, elevation As Integer)

        ''' <summary>
        ''' Raised after the switch to PlaceItem mode, so handlers already see the new mode.
        ''' </summary>
        Public Event PlacementRequested()

        '' True when the grid canvas is active as the drop or drag origin of a project asset.
        Public ReadOnly Property IsDraggingAsset As Boolean
            Get
                Return MapCanvas.IsDraggingAsset
            End Get
        End Property

        ''' <summary>
        ''' True while SetMap, RefreshUi or RefreshPreviewCameraFields run. The camera text handlers
        ''' return early while it is set, so filling the boxes from the map is not taken as a user
        ''' edit.
        ''' </summary>
        Private _settingMap As Boolean
        ''' <summary>
        ''' Guard against re-entry. Replacing LayerBox.ItemsSource or SelectedValue raises
        ''' SelectionChanged, and OnLayerChanged ignores it while this is set.
        ''' </summary>
        Private _refreshingFloors As Boolean
        ''' <summary>
        ''' Set by each cell edit. It is cleared only when RefreshFloorChoices actually runs, so an
        ''' edit made during mouse capture gets its refresh when capture is lost.
        ''' </summary>
        Private _floorChoicesDirty As Boolean

        ''' <summary>
        ''' When true, New shows a message instead of creating a map, and Save raises
        ''' ProjectSaveRequested instead of opening a dialog.
        ''' </summary>
        Public Property IsProjectMap As Boolean
        ''' <summary>
        ''' Polls the renderer's world material error twice a second. It is started on Loaded and
        ''' stopped on Unloaded.
        ''' </summary>
        Private ReadOnly _worldErrorTimer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(500)}
        ''' <summary>
        ''' The last message polled, which may be Nothing. Feedback is posted only when a non-empty
        ''' message differs from it, so a lasting error appears once. An error that clears and then
        ''' comes back is shown again.
        ''' </summary>
        Private _lastWorldError As String = ""
        Public ReadOnly Property CurrentMap As GridMap
            Get
                Return _map
            End Get
        End Property
        Public ReadOnly Property CurrentMode As GridEditMode
            Get
                Return MapCanvas.EditMode
            End Get
        End Property
        ''' <summary>
        ''' Returns the Z of the active layer, or 0 with no map or an index out of range. 0 is also
        ''' a real elevation, so callers cannot tell the two cases apart.
        ''' </summary>
        Public ReadOnly Property CurrentElevation As Integer
            Get
                If _map Is Nothing OrElse _activeLayer >= _map.Layers.Count Then Return 0
                Return _map.Layers(_activeLayer).Z
            End Get
        End Property

        ''' <summary>
        ''' Picks the first layer with the given Z and ignores unknown elevations. For a layer that
        ''' is not a floor, slice display is turned on first. Otherwise the filtered floor list
        ''' would not contain it, and RefreshFloorChoices would reset _activeLayer to the first
        ''' floor.
        ''' </summary>
        Public Sub SelectElevation(elevation As Integer)
            If _map Is Nothing Then Return
            Dim index = _map.Layers.FindIndex(Function(layer) layer.Z = elevation)
            If index < 0 Then Return
            _activeLayer = index
            If Not IsFloor(_map.Layers(index)) Then ShowSlicesBox.IsChecked = True
            RefreshFloorChoices()
        End Sub

        ''' <summary>
        ''' Timers are stopped and the painting flags cleared, so the PushPreview below is not
        ''' deferred by the active-painting check. A tick left from the old map cannot push again.
        ''' An elevation that is not found gives FindIndex -1, which Max turns into index 0.
        ''' map.Layers is read only when preferredElevation has a value.
        ''' </summary>
        Public Sub SetMap(map As GridMap, Optional preferredElevation As Integer? = Nothing)
            _settingMap = True
            Try
                _previewUpdateTimer?.Stop()
                _forceUpdateTimer?.Stop()
                _pendingPreviewUpdate = False
                _isActivePainting = False
                _map = map
                _activeLayer = If(preferredElevation.HasValue,
                                  Math.Max(0, map.Layers.FindIndex(Function(layer) layer.Z = preferredElevation.Value)),
                                  0)
                RefreshUi()
                PushPreview()
            Finally
                _settingMap = False
            End Try
        End Sub
        Private _map As GridMap
        Private _surfacePreviewName As String = "Plain surface"
        Private _surfacePreviewKind As String = "Surface"
        Private _itemPreviewName As String = "Choose an item"
        Private _surfacePreviewImage As ImageSource
        Private _itemPreviewImage As ImageSource
        Private _spritePreviewPath As String
        Private _spritePreviewImage As ImageSource
        Private _activeLayer As Integer = 0
        Private _pendingPreviewUpdate As Boolean = False
        Private _previewUpdateTimer As DispatcherTimer
        Private _lastCellEditTime As DateTime = DateTime.MinValue
        Private _isActivePainting As Boolean = False
        Private _forceUpdateTimer As DispatcherTimer

        ''' <summary>
        ''' Wiring order matters. The primitive list is filled and its index set before its handler
        ''' is attached, so that first selection does not call OnPrimitiveChanged; RefreshUi calls
        ''' it explicitly later. The debounce timer must exist before any CellEdited event can reach
        ''' RequestPreviewUpdate.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            TaldaNex.Editor.Logging.EditorLog.Append("GridMapEditorHost constructor called")

            ' The box lists the CellPrimitiveType member names. OnPrimitiveChanged parses the
            ' selected name back into the enum, so the items must stay exactly those names.
            PrimitiveBox.ItemsSource = [Enum].GetNames(GetType(CellPrimitiveType))
            PrimitiveBox.SelectedIndex = 1
            AddHandler PrimitiveBox.SelectionChanged, AddressOf OnPrimitiveChanged
            AddHandler MaterialBox.TextChanged, AddressOf OnMaterialChanged
            '' handle canvas updates
            AddHandler MapCanvas.CellEdited,
                Sub()
                    ' Defer dropdown/focus surgery while a paint stroke owns the mouse.
                    _floorChoicesDirty = True
                    ' While the canvas holds mouse capture, the floor list rebuild waits until
                    ' LostMouseCapture. The map event and the debounced preview still fire on
                    ' every edit.
                    If Not MapCanvas.IsMouseCaptured Then RefreshFloorChoices()
                    RaiseEvent MapChanged()
                    RequestPreviewUpdate()
                End Sub
            AddHandler MapCanvas.LostMouseCapture,
                Sub()
                    If _floorChoicesDirty Then RefreshFloorChoices()
                End Sub
            AddHandler GridScroller.ScrollChanged,
                Sub(sender, e)
                    ' ScrollChanged also fires when only the extent changes. The canvas is redrawn
                    ' only when the offset or the viewport size moved.
                    If e.HorizontalChange <> 0 OrElse e.VerticalChange <> 0 OrElse
                       e.ViewportWidthChange <> 0 OrElse e.ViewportHeightChange <> 0 Then
                        MapCanvas.InvalidateVisual()
                    End If
                End Sub
            ' Camera placement bypasses the debounce and pushes the preview at once.
            AddHandler MapCanvas.CameraPlaced,
                Sub()
                    RaiseEvent MapChanged()
                    PushPreview()
                End Sub
            ''expose click event
            AddHandler MapCanvas.ItemClicked,
                Sub(x, y, z, mode)
                    RaiseEvent ItemClicked(x, y, z, mode)
                End Sub
            AddHandler MapCanvas.EditStarted,
                Sub() RaiseEvent EditStarted()
            ' Rotation from the canvas, for example the R key, goes through the same help and
            ' feedback refresh as the Rotate button.
            AddHandler MapCanvas.BrushRotationChanged, AddressOf RefreshRotationHelp
            AddHandler MapCanvas.CancelToolRequested, Sub() SetItemMode(GridEditMode.SelectItem)
            AddHandler MapCanvas.ToolFeedback, Sub(message) SetFeedback(message)
            AddHandler MapCanvas.AssetDropped,
                Sub(path, x, y, elevation) RaiseEvent AssetDropped(path, x, y, elevation)
            ' The handler marshals onto the UI thread, so this event can be raised from any
            ' thread.
            AddHandler EditorEvents.TextureSelected, AddressOf OnTextureSelectionChanged

            ' Initialize preview update timer for debouncing rapid edits
            _previewUpdateTimer = New DispatcherTimer()
            ' Each cell edit restarts this interval, so a burst of edits gives one preview push
            ' 150 ms after the last edit.
            _previewUpdateTimer.Interval = TimeSpan.FromMilliseconds(150)
            AddHandler _previewUpdateTimer.Tick, AddressOf OnPreviewUpdateTimer

            TaldaNex.Editor.Logging.EditorLog.Append("GridMapEditorHost initialization complete")
            SetItemMode(GridEditMode.SelectItem)
            AddHandler Loaded, Sub() _worldErrorTimer.Start()
            AddHandler Unloaded, Sub() _worldErrorTimer.Stop()
            AddHandler _worldErrorTimer.Tick,
                Sub()
                    ' Both links can be Nothing when no viewport exists, and then the message is
                    ' Nothing and nothing is posted.
                    Dim message = TaldaNex.Editor.Rendering.ViewportHost.GlobalInstance?.RenderHost?.WorldMaterialError
                    If Not String.IsNullOrEmpty(message) AndAlso message <> _lastWorldError Then
                        SetFeedback("World material: " & message)
                    End If
                    _lastWorldError = message
                End Sub
        End Sub

        Private Sub OnTextureSelectionChanged(texturePath As String)
            ' Dispatcher.Invoke runs the body on the UI thread and waits for it. Choosing a
            ' texture clears the material path, so the texture becomes the surface source.
            Dispatcher.Invoke(Sub()
                                  MapCanvas.TexturePath = texturePath
                                  MapCanvas.SurfaceMaterialPath = Nothing
                                  RefreshSurfacePreview()
                              End Sub)

        End Sub

        ''' <summary>
        ''' The reverse of texture selection: a material replaces any texture as the surface source.
        ''' </summary>
        Public Sub SetSurfaceMaterial(path As String)
            MapCanvas.SurfaceMaterialPath = path
            MapCanvas.TexturePath = Nothing
            RefreshSurfacePreview()
        End Sub

        ''' <summary>
        ''' Redraws the canvas surfaces, rebuilds the surface preview from the current paths and
        ''' pushes the map to the viewport right away.
        ''' </summary>
        Public Sub RefreshSurfaces()
            MapCanvas.RefreshSurfaces()
            RefreshSurfacePreview()
            PushPreview()
        End Sub

        ''' <summary>
        ''' Project maps are refused. Otherwise a 32 × 32 map with one "Ground" layer replaces the
        ''' current one, without EditStarted or MapChanged being raised.
        ''' </summary>
        Private Sub OnNewClick(sender As Object, e As RoutedEventArgs)
            If IsProjectMap Then
                MessageBox.Show("Use Add level in the project panel to create a level with its own scene and map.")
                Return
            End If
            TaldaNex.Editor.Logging.EditorLog.Append("OnNewClick called")
            _map = New GridMap(32, 32)
            _map.AddLayer("Ground")
            _activeLayer = 0
            RefreshUi()
            PushPreview()
        End Sub

        Private Sub OnOpenClick(sender As Object, e As RoutedEventArgs)
            Dim dialog As New OpenFileDialog() With {.Filter = "TaldaNex Map|*.crmap"}
            ' ShowDialog returns a nullable Boolean, and a cancelled or Nothing result skips
            ' loading.
            If dialog.ShowDialog() Then
                Try
                    Dim loaded = TaldaNex.Engine.Core.World.Grid.Serialization.GridMapIO.LoadFromFile(dialog.FileName)
                    ' Upgrade legacy relative texture references to content:// paths
                    Dim mainWin = TryCast(Window.GetWindow(Me), MainWindow)
                    ' Path upgrades need a MainWindow found through Window.GetWindow. When the
                    ' control is not inside one, the loaded paths are kept as they are.
                    If mainWin IsNot Nothing Then
                        For Each layer In loaded.Layers
                            For ci As Integer = 0 To layer.Cells.Length - 1
                                Dim cell = layer.Cells(ci)
                                ' A path that contains ":/" counts as already scheme-qualified.
                                ' Other paths are replaced only when the window returns a
                                ' non-Nothing content path.
                                If Not String.IsNullOrWhiteSpace(cell.TexturePath) AndAlso
                                        Not cell.TexturePath.Contains(":/", StringComparison.Ordinal) Then
                                    Dim vfsPath = mainWin.TryGetContentVfsPath(cell.TexturePath)
                                    If vfsPath IsNot Nothing Then
                                        cell.TexturePath = vfsPath
                                        ' The changed cell is stored back into the array. This is
                                        ' required when the cell elements are value types, because
                                        ' cell would then be a copy.
                                        layer.Cells(ci) = cell
                                    End If
                                End If
                            Next
                        Next
                    End If
                    ' EditStarted comes before _map is replaced and MapChanged after it. If load
                    ' or upgrade throws, _map is never assigned and the old map stays active.
                    RaiseEvent EditStarted()
                    _map = loaded
                    RaiseEvent MapChanged()
                    _activeLayer = 0
                    RefreshUi()
                    PushPreview()
                Catch ex As Exception
                    MessageBox.Show("Unable to open map: " & ex.Message)
                End Try
            End If
        End Sub

        Private Sub OnSaveClick(sender As Object, e As RoutedEventArgs)
            If IsProjectMap Then
                RaiseEvent ProjectSaveRequested()
                Return
            End If
            If _map Is Nothing Then Return
            Dim dialog As New SaveFileDialog() With {.Filter = "TaldaNex Map|*.crmap"}
            ' Cancelling the dialog saves nothing. Write errors are reported in a message box, and
            ' the map stays in memory.
            If dialog.ShowDialog() Then
                Try
                    TaldaNex.Engine.Core.World.Grid.Serialization.GridMapIO.SaveToFile(_map, dialog.FileName)
                Catch ex As Exception
                    MessageBox.Show("Unable to save map: " & ex.Message)
                End Try
            End If
        End Sub

        Private Sub OnPaintModeClick(sender As Object, e As RoutedEventArgs)
            SetItemMode(GridEditMode.Paint)
        End Sub
        ''' <summary>
        ''' Every mode toggle is unchecked and then only the matching one is checked. PlaceAsset and
        ''' PlaceItem share PlaceItemBtn. BuildWorld has no case here, so its button and help text
        ''' come from SetWorldTool, and until then the previous help text stays.
        ''' </summary>
        Public Sub SetItemMode(mode As GridEditMode)
            MapCanvas.EditMode = mode
            Dim ItemModeButtons = {SelectItemBtn, MoveItemBtn, PlaceItemBtn,
                                   FloorToolBtn, WallToolBtn, AngledWallToolBtn, RoomToolBtn,
                                   StairToolBtn, EraseToolBtn, SurfaceToolBtn, RotateShapeToolBtn,
                                   LadderToolBtn, PaintModeBtn, CameraModeBtn}
            For Each ModeButton As Primitives.ToggleButton In ItemModeButtons : ModeButton.IsChecked = False : Next

            Select Case mode
                Case GridEditMode.SelectItem
                    SelectItemBtn.IsChecked = True
                    ToolHelpText.Text = "Click an item in the grid to edit it. Its properties appear in the Inspector."
                Case GridEditMode.MoveItem
                    MoveItemBtn.IsChecked = True
                    ToolHelpText.Text = "Select an item first, then click a green floor cell to move it."
                Case GridEditMode.PlaceAsset
                    PlaceItemBtn.IsChecked = True
                    ToolHelpText.Text =
                        "Click a clear floor cell to place the selected texture as a sprite. Escape returns to Select."
                Case GridEditMode.PlaceItem
                    PlaceItemBtn.IsChecked = True
                    ToolHelpText.Text =
                        "Choose an item in the Items panel, then click a green floor cell. Red cells explain why placement is blocked."
                Case GridEditMode.Paint
                    PaintModeBtn.IsChecked = True
                    ToolHelpText.Text =
                        "Advanced shape brush: paints one voxel on the selected slice. Right-click erases that voxel."
                Case GridEditMode.Camera
                    CameraModeBtn.IsChecked = True
                    ToolHelpText.Text = "Click the grid to move the 3D preview camera."
            End Select
            RefreshPlacementPreview()
        End Sub

        ''' <summary>
        ''' SetItemMode runs first and unchecks every toggle, and then the brush's button is
        ''' checked. A brush without a case keeps FloorToolBtn and the help text that was already
        ''' shown. EraseLadder shares the ladder button and text.
        ''' </summary>
        Public Sub SetWorldTool(brush As WorldBrush)
            SetItemMode(GridEditMode.BuildWorld)
            MapCanvas.WorldTool = brush

            Dim ToolButton = FloorToolBtn
            Select Case brush
                Case WorldBrush.Floor
                    ToolHelpText.Text = "Drag to paint a walkable floor. No texture is required. Right-click removes floor cells."
                Case WorldBrush.Wall
                    ToolButton = WallToolBtn
                    ToolHelpText.Text = "Drag to build two-unit walls above this floor. Right-click removes walls and keeps the floor."
                Case WorldBrush.AngledWall
                    Dim abbreviation = {"top-left", "bottom-left", "bottom-right", "top-right"}
                    ToolButton = AngledWallToolBtn
                    ToolHelpText.Text =
                        $"Drag to build two-unit diagonal walls; the solid half fills the {abbreviation(CInt((MapCanvas.BrushRotation Mod 360) / 90))} corner. " &
                        "R or Rotate ↻ turns it (Shift+R back). Right-click removes walls and keeps the floor."
                Case WorldBrush.RotateShape
                    ToolButton = RotateShapeToolBtn
                    ToolHelpText.Text =
                        "Click a stair, wedge or angled wall to turn it 90° clockwise (the floor slice and both wall courses). " &
                        "Right-click turns it anticlockwise."
                Case WorldBrush.Room
                    ToolButton = RoomToolBtn
                    ToolHelpText.Text = "Drag a rectangle at least 3 × 3 cells. Release to add a floor and two-unit perimeter walls. Escape cancels."
                Case WorldBrush.StairFlight
                    Dim Directions = {"down the grid (+Y)", "right (+X)", "up the grid (−Y)", "left (−X)"}
                    ToolButton = StairToolBtn
                    ToolHelpText.Text =
                        $"Click for a three-unit stair flight and landing. Uphill: {Directions(CInt((MapCanvas.BrushRotation Mod 360) / 90))}. " &
                        "Gold outlines show the remaining steps/landing; blue marks extra headroom at the approach. Walls must be cleared first."
                Case WorldBrush.EraseWalls
                    ToolButton = EraseToolBtn
                    ToolHelpText.Text = "Drag to remove walls above the selected floor. The walkable floor stays in place."
                Case WorldBrush.Ladder, WorldBrush.EraseLadder
                    ToolButton = LadderToolBtn
                    ToolHelpText.Text =
                        "Click a floor cell below an upper floor to add a ladder/hatch link. In game, the stair-up/down keys climb it and " &
                        "enemies path through it. Right-click removes the link."

                Case WorldBrush.Surface
                    ToolButton = SurfaceToolBtn
                    ToolHelpText.Text = "Drag to paint existing geometry on this floor and its two wall slices. Shapes and collision stay in place. Right-click clears the surface."
            End Select
            ToolButton.IsChecked = True
            RefreshPlacementPreview()
        End Sub

        Private Sub OnWorldToolClick(sender As Object, e As RoutedEventArgs)
            ' Each world tool button's Tag must equal a WorldBrush member name, or Enum.Parse
            ' throws. The Angled wall button uses the Tag AngledWall.
            SetWorldTool([Enum].Parse(Of WorldBrush)(CType(CType(sender, FrameworkElement).Tag, String)))
        End Sub

        Public Sub SetFeedback(message As String)
            ToolFeedbackText.Text = message
        End Sub

        ''' <summary>
        ''' The delegate takes x, y and elevation and returns a String. It is only stored on the
        ''' canvas, which calls it.
        ''' </summary>
        Public Sub SetPlacementValidator(validator As Func(Of Single, Single, Integer, String))
            MapCanvas.PlacementValidator = validator
        End Sub

        ''' <summary>
        ''' Raises the same event as a drop onto the canvas, so drops handled elsewhere reach the
        ''' same AssetDropped subscribers.
        ''' </summary>
        Public Sub DropTextureAsset(path As String, x As Single, y As Single, elevation As Integer)
            RaiseEvent AssetDropped(path, x, y, elevation)
        End Sub

        ''' <summary>
        ''' Rotation steps 90° and wraps, for example 270 to 0. Unless the current tool is Paint or
        ''' the angled wall brush, the button also switches to the stair flight tool, since rotation
        ''' is shown for stairs.
        ''' </summary>
        Private Sub OnRotateStairsClick(sender As Object, e As RoutedEventArgs)
            MapCanvas.BrushRotation = (MapCanvas.BrushRotation + 90) Mod 360
            If MapCanvas.EditMode <> GridEditMode.Paint AndAlso
               (MapCanvas.EditMode <> GridEditMode.BuildWorld OrElse
                MapCanvas.WorldTool <> WorldBrush.AngledWall) Then
                SetWorldTool(WorldBrush.StairFlight)
            End If
            RefreshRotationHelp()
            MapCanvas.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Calling SetWorldTool again rebuilds the stair or angled wall help text with the new
        ''' direction. Other tools only get the feedback line.
        ''' </summary>
        Private Sub RefreshRotationHelp()
            If MapCanvas.EditMode = GridEditMode.BuildWorld AndAlso
               (MapCanvas.WorldTool = WorldBrush.StairFlight OrElse
                MapCanvas.WorldTool = WorldBrush.AngledWall) Then
                SetWorldTool(MapCanvas.WorldTool)
            End If
            SetFeedback($"Shape rotation {MapCanvas.BrushRotation}°. R turns clockwise, Shift+R anticlockwise.")
        End Sub

        Private Sub OnFramePreviewClick(sender As Object, e As RoutedEventArgs)
            ' The 3D viewport returns from a model preview to this level's grid and camera.
            PushPreview()
        End Sub

        Private Sub OnZoomInClick(sender As Object, e As RoutedEventArgs)
            ' 1.25 and 0.8 are reciprocals, so one zoom in followed by one zoom out asks for the
            ' starting cell size again.
            MapCanvas.SetZoom(MapCanvas.CellPixels * 1.25)
        End Sub

        Private Sub OnZoomOutClick(sender As Object, e As RoutedEventArgs)
            MapCanvas.SetZoom(MapCanvas.CellPixels * 0.8)
        End Sub

        ''' <summary>
        ''' Cell size is worked out for each axis with a 20 px margin and a floor of 8 px, and the
        ''' smaller one is used so the whole map fits. For example, a 660 × 500 viewport and a 32 ×
        ''' 32 map give min(640/32, 480/32) = 15 px.
        ''' </summary>
        Private Sub OnFitGridClick(sender As Object, e As RoutedEventArgs)
            If _map Is Nothing Then Return
            MapCanvas.SetZoom(Math.Min(Math.Max(8, GridScroller.ViewportWidth - 20) / _map.Width,
                                       Math.Max(8, GridScroller.ViewportHeight - 20) / _map.Height))
        End Sub

        Private Sub OnGrowWorldClick(sender As Object, e As RoutedEventArgs)
            If _map Is Nothing Then Return
            ' Stops only when both sides are at 128 or either one is over it. A 128 × 100 map
            ' still grows, to 128 × 108, because each side adds 8 and is capped at 128 on its own.
            If _map.Width >= 128 AndAlso _map.Height >= 128 OrElse
               _map.Width > 128 OrElse _map.Height > 128 Then
                SetFeedback("The world is at the current 128 × 128 expansion limit.")
                Return
            End If
            RaiseEvent EditStarted()
            WorldBuilding.Expand(_map, Math.Min(128, _map.Width + 8), Math.Min(128, _map.Height + 8))
            RefreshUi()
            RaiseEvent MapChanged()
            PushPreview()
            SetFeedback($"World expanded to {_map.Width} × {_map.Height}. Existing geometry and items kept their positions.")
        End Sub

        Private Sub OnShowSlicesChanged(sender As Object, e As RoutedEventArgs)
            ' The checkbox can report a change while the XAML is still loading, before MapCanvas
            ' is assigned.
            If MapCanvas Is Nothing Then Return
            ' Walls above the floor are drawn only while slice display is off.
            MapCanvas.ShowWallsAboveFloor = (Not ShowSlicesBox.IsChecked).Value
            RefreshFloorChoices()
            MapCanvas.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Example: a new layer with every cell None and no flags counts as a floor. So does a
        ''' layer with at least one Cube cell without the Blocked flag. A layer whose only content
        ''' is other primitives, or only blocked cubes, does not.
        ''' </summary>
        Private Shared Function IsFloor(layer As GridLayer) As Boolean
            ' Newer floors are walkable even before their first tile is drawn;
            ' older projects infer a floor from painted or ground cells.
            Return layer.Cells.All(Function(cell) cell.Primitive = CellPrimitiveType.None AndAlso cell.Flags = CellFlags.None) OrElse
                   layer.Cells.Any(Function(cell) cell.Primitive = CellPrimitiveType.Cube AndAlso (cell.Flags And CellFlags.Blocked) = 0)
        End Function

        ''' <summary>
        ''' Lists floors only, or every layer while slices are shown. If the filter leaves nothing,
        ''' every layer is listed. An active layer that is not in the list is moved to the first
        ''' entry, which can change _activeLayer. Labels look like "Ground · Z=0". The canvas is
        ''' always given the final index.
        ''' </summary>
        Private Sub RefreshFloorChoices()
            If _map Is Nothing OrElse _refreshingFloors Then Return
            _floorChoicesDirty = False
            _refreshingFloors = True
            Try
                Dim choices = _map.Layers.Select(
                    Function(layer, index) New FloorChoice With {.Index = index, .Label = $"{layer.Name} · Z={layer.Z}"}) _
                        .Where(Function(choice) If(ShowSlicesBox.IsChecked, True, IsFloor(_map.Layers(choice.Index)))).ToArray()
                If choices.Length = 0 Then _
                    choices = _map.Layers.Select(
                        Function(layer, index) New FloorChoice With {.Index = index, .Label = $"{layer.Name} · Z={layer.Z}"}).ToArray()
                ' Label floors directly. Slice mode is used while editing, but it
                ' should not make the saved floor list look like editor-only data.
                LayerBox.DisplayMemberPath = "Label"
                LayerBox.SelectedValuePath = "Index"
                LayerBox.ItemsSource = choices
                If choices.Length > 0 Then
                    ' SelectedValue maps to Index through SelectedValuePath. The SelectionChanged
                    ' raised here is ignored because _refreshingFloors is set.
                    If Not choices.Any(Function(choice) choice.Index = _activeLayer) Then _activeLayer = choices(0).Index
                    LayerBox.SelectedValue = _activeLayer
                End If
                MapCanvas.ActiveLayer = _activeLayer
            Finally
                _refreshingFloors = False
            End Try
        End Sub

        Private Sub OnPlaceItemModeClick(sender As Object, e As RoutedEventArgs)
            SetItemMode(GridEditMode.PlaceItem)
            RaiseEvent PlacementRequested()
        End Sub
        Private Sub OnSelectItemModeClick(sender As Object, e As RoutedEventArgs)
            SetItemMode(GridEditMode.SelectItem)
        End Sub
        Private Sub OnMoveItemModeClick(sender As Object, e As RoutedEventArgs)
            SetItemMode(GridEditMode.MoveItem)
        End Sub

        ''' <summary>
        ''' Replaces the canvas's actor markers and selection and redraws at once, with no map
        ''' events.
        ''' </summary>
        Public Sub SetActors(markers As List(Of GridActorMarker), selected As UInteger)
            MapCanvas.ActorMarkers = markers
            MapCanvas.SelectedActor = selected
            MapCanvas.InvalidateVisual()
        End Sub

        Private Sub OnCameraModeClick(sender As Object, e As RoutedEventArgs)
            SetItemMode(GridEditMode.Camera)
        End Sub

        ''' <summary>
        ''' Example: floors at Z 0 and 3 and a non-floor slice at Z 6 give a start of 3 + 3 = 6. 6
        ''' is taken, so the loop moves to 9 and the layer is named "Floor 9". With no floors the
        ''' start is 0. The new layer becomes active and the Room tool is chosen.
        ''' </summary>
        Private Sub OnAddLayerClick(sender As Object, e As RoutedEventArgs)
            If _map Is Nothing Then Return
            ' Separate elevations by one header room so a hatch can always return the player
            ' to a clearly empty level instead of the empty floor on top of the opening.
            Dim elevation = If(_map.Layers.Any(AddressOf IsFloor),
                _map.Layers.Where(AddressOf IsFloor).Max(Function(layer) layer.Z) + 3, 0)
            ' A normal Add floor click may land inside the room above the lowest floor.
            ' Keep moving to the next free header elevation rather than hiding a new floor
            ' inside unrelated upper geometry.
            While _map.Layers.Any(Function(layer) layer.Z = elevation)
                elevation += 3
            End While
            Dim name = $"Floor {elevation}"
            RaiseEvent EditStarted()
            _map.Layers.Add(New GridLayer(name, _map.Width, _map.Height, elevation))
            RaiseEvent MapChanged()
            _activeLayer = _map.Layers.Count - 1
            RefreshUi()
            PushPreview()
            SetWorldTool(TaldaNex.Engine.Core.World.Grid.Editing.WorldBrush.Room)
            SetFeedback($"New floor at elevation {elevation}. Drag a room to give it a floor and walls.")
        End Sub

        ''' <summary>
        ''' Removes the active layer and selects the one before it. Removing index 2 selects 1, and
        ''' removing index 0 selects the layer that moves into index 0.
        ''' </summary>
        Private Sub OnRemoveLayerClick(sender As Object, e As RoutedEventArgs)
            If _map Is Nothing OrElse _activeLayer < 0 OrElse _activeLayer >= _map.Layers.Count Then Return
            If _map.Layers.Count <= 1 Then
                SetFeedback("Keep at least one floor slice in the map.")
                Return
            End If
            RaiseEvent EditStarted()
            _map.Layers.RemoveAt(_activeLayer)
            RaiseEvent MapChanged()
            _activeLayer = Math.Max(0, _activeLayer - 1)
            Me.RefreshUi()
            PushPreview()
        End Sub

        Private Sub OnLayerChanged(sender As Object, e As SelectionChangedEventArgs)
            ' The selected value is the layer index (SelectedValuePath "Index"), not its Z.
            If _refreshingFloors OrElse LayerBox.SelectedValue Is Nothing Then Return
            _activeLayer = CInt(LayerBox.SelectedValue)
            MapCanvas.ActiveLayer = _activeLayer
            MapCanvas.InvalidateVisual()
            PushPreview()
        End Sub

        Private Sub OnPrimitiveChanged(sender As Object, e As SelectionChangedEventArgs)
            ' Reads only the box state, so RefreshUi can call it with Nothing arguments.
            If PrimitiveBox.SelectedIndex < 0 Then Return
            Dim name = CType(PrimitiveBox.SelectedItem, String)
            Dim primitive = CType([Enum].Parse(GetType(CellPrimitiveType), name), CellPrimitiveType)
            MapCanvas.Primitive = primitive
            RefreshPlacementPreview()
        End Sub

        Private Sub OnMaterialChanged(sender As Object, e As TextChangedEventArgs)
            Dim matId As Integer
            ' Text that is not an integer is ignored, and the canvas keeps its previous material.
            If Integer.TryParse(MaterialBox.Text, matId) Then
                MapCanvas.Material = matId
            End If
        End Sub

        Private Sub OnCameraYawChanged(sender As Object, e As TextChangedEventArgs)
            If _map?.Camera Is Nothing Then Return
            Dim value As Single
            Dim box = TryCast(FindName("CameraYawBox"), TextBox)
            ' The box is looked up by name instead of through a field. A missing box, text that
            ' does not parse, or NaN and infinities are ignored.
            If _settingMap OrElse box Is Nothing OrElse Not Single.TryParse(box.Text, value) OrElse
                    Not Single.IsFinite(value) Then
                Return
            End If
            ' VB Mod keeps the sign, so 450 is stored as 90 and -30 stays -30. Map events fire
            ' only when the stored value changes, so retyping an equal value such as 360 over 0
            ' raises nothing.
            If Not _settingMap AndAlso _map.Camera.Yaw <> value Mod 360 Then
                RaiseEvent EditStarted()
                RaiseEvent MapChanged()
            End If
            _map.Camera.Yaw = value Mod 360
            ' The canvas shows the current direction immediately.
            MapCanvas.InvalidateVisual()
            ' Sends only the camera, directly, without the preview debounce.
            PushCameraUpdate()
        End Sub

        Private Sub OnCameraPitchChanged(sender As Object, e As TextChangedEventArgs)
            If _map?.Camera Is Nothing Then Return
            Dim value As Single
            Dim box = TryCast(FindName("CameraPitchBox"), TextBox)
            If _settingMap OrElse box Is Nothing OrElse Not Single.TryParse(box.Text, value) OrElse
                    Not Single.IsFinite(value) Then
                Return
            End If
            ' Pitch is clamped to ±89°, so typing 120 stores 89. The text box itself keeps 120.
            Dim clamped = Math.Max(-89.0F, Math.Min(89.0F, value))
            If Not _settingMap AndAlso _map.Camera.Pitch <> clamped Then
                RaiseEvent EditStarted()
                RaiseEvent MapChanged()
            End If
            _map.Camera.Pitch = clamped
            ' The canvas shows the current direction immediately.
            MapCanvas.InvalidateVisual()
            PushCameraUpdate()
        End Sub

        ''' <summary>
        ''' Saves and restores the earlier flag instead of clearing it, so a call inside SetMap
        ''' leaves _settingMap set. The Finally also runs on the early Return.
        ''' </summary>
        Public Sub RefreshPreviewCameraFields()
            Dim wasSettingMap = _settingMap
            _settingMap = True
            Try
                If _map?.Camera Is Nothing Then Return
                CameraYawBox.Text = _map.Camera.Yaw.ToString("G")
                CameraPitchBox.Text = _map.Camera.Pitch.ToString("G")
                MapCanvas.InvalidateVisual()
            Finally
                _settingMap = wasSettingMap
            End Try
        End Sub

        ''' <summary>
        ''' Floor choices are rebuilt first because that can move _activeLayer. Only after that is
        ''' the map attached and the index passed on. The camera boxes are filled while _settingMap
        ''' is set, so their handlers ignore the change.
        ''' </summary>
        Private Sub RefreshUi()
            Dim wasSettingMap = _settingMap
            _settingMap = True
            Try
                RefreshFloorChoices()
                MapCanvas.Attach(_map)
                MapCanvas.ActiveLayer = _activeLayer
                ' reset dependent controls
                OnPrimitiveChanged(Nothing, Nothing)
                OnMaterialChanged(Nothing, Nothing)
                ' Populate camera controls with default values
                If _map IsNot Nothing AndAlso _map.Camera IsNot Nothing Then
                    Dim yawBox As TextBox = TryCast(Me.FindName("CameraYawBox"), TextBox)
                    If yawBox IsNot Nothing Then yawBox.Text = _map.Camera.Yaw.ToString("G")
                    Dim pitchBox As TextBox = TryCast(Me.FindName("CameraPitchBox"), TextBox)
                    If pitchBox IsNot Nothing Then pitchBox.Text = _map.Camera.Pitch.ToString("G")
                End If
            Finally
                _settingMap = wasSettingMap
            End Try
        End Sub

        Private Sub RequestPreviewUpdate()
            ' Called after map edits complete (e.g., single click)
            _lastCellEditTime = DateTime.UtcNow
            ' Setting the painting flag and the edit time makes any direct PushPreview within the
            ' next 50 ms wait.
            _isActivePainting = True
            _pendingPreviewUpdate = True
            ' Stopping before starting restarts the interval. Starting a running DispatcherTimer
            ' alone would not push its next tick back.
            _previewUpdateTimer.Stop()
            _previewUpdateTimer.Start()
        End Sub

        Private Sub OnPreviewUpdateTimer(sender As Object, e As EventArgs)
            ' Timer tick: if no new edits came in, actually push the update
            _previewUpdateTimer.Stop()
            ' The flag is cleared before pushing. With _isActivePainting also false, PushPreview
            ' sends at once instead of waiting again.
            If _pendingPreviewUpdate Then
                _pendingPreviewUpdate = False
                _isActivePainting = False
                PushPreview()
            End If
        End Sub

        ''' <summary>
        ''' A direct call within 50 ms of a cell edit, while the painting flag is set, is deferred
        ''' to a single 300 ms timer. Example: an edit at t=0 and a layer switch at t=20 → the
        ''' switch is deferred, the 150 ms debounce tick pushes at t≈150, and the force timer pushes
        ''' again at t≈300.
        ''' </summary>
        Private Sub PushPreview()
            If _map Is Nothing Then Return
            ' If we're actively painting (less than 50ms since last edit), use longer debounce
            Dim timeSinceLast = (DateTime.UtcNow - _lastCellEditTime).TotalMilliseconds
            If _isActivePainting AndAlso timeSinceLast < 50 Then
                ' Still very active - debounce more aggressively
                If _forceUpdateTimer Is Nothing Then
                    ' Created on first need and reused after that, so the Tick handler is attached
                    ' only once.
                    _forceUpdateTimer = New DispatcherTimer()
                    _forceUpdateTimer.Interval = TimeSpan.FromMilliseconds(300)
                    AddHandler _forceUpdateTimer.Tick,
                        Sub()
                            ' Force a final update after painting stops
                            _forceUpdateTimer.Stop()
                            _isActivePainting = False
                            PushPreview()
                        End Sub
                End If
                If Not _forceUpdateTimer.IsEnabled Then
                    _forceUpdateTimer.Start()
                End If
                Return
            End If

            _isActivePainting = False
            If _forceUpdateTimer IsNot Nothing Then _forceUpdateTimer.Stop()
            ' Raised even when no viewport exists to receive the map.
            RaiseEvent PreviewUpdated()
            Dim host = ViewportHost.GlobalInstance
            '' Exists while viewing content
            If host IsNot Nothing Then
                Dim renderer = host.RenderHost
                If renderer IsNot Nothing Then
                    renderer.SetGridPreview(_map, Nothing)
                End If
            End If
        End Sub

        Private Sub PushCameraUpdate()
            If _map?.Camera Is Nothing Then Return
            Dim host = ViewportHost.GlobalInstance
            Dim renderer = host?.RenderHost
            If renderer IsNot Nothing Then
                renderer.UpdateGridCamera(_map.Camera)
            End If
        End Sub

        ''' <summary>
        ''' Index is the position in _map.Layers, and Label is the text shown in LayerBox.
        ''' </summary>
        Private Class FloorChoice
            Public Property Index As Integer
            Public Property Label As String
        End Class

        ''' <summary>
        ''' Depth-first over the visual tree. Each match comes before its descendants, nested
        ''' matches are included, and a Nothing root gives an empty list.
        ''' </summary>
        Private Shared Function FindVisualChildren(Of T As DependencyObject)(depObj As DependencyObject) As IEnumerable(Of T)
            Dim children As New List(Of T)()
            If depObj Is Nothing Then Return children
            Dim count = VisualTreeHelper.GetChildrenCount(depObj)
            For i = 0 To count - 1
                Dim child = VisualTreeHelper.GetChild(depObj, i)
                If TypeOf child Is T Then
                    children.Add(DirectCast(child, T))
                End If
                For Each grandChild In FindVisualChildren(Of T)(child)
                    children.Add(grandChild)
                Next
            Next
            Return children
        End Function

    End Class

End Namespace
