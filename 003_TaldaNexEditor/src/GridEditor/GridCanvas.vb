' Renders a layered GridMap as a zoomable, scrollable WPF editing surface and turns mouse,
' keyboard and drag-and-drop input into map edits. OnRender limits drawing to the enclosing
' ScrollViewer's viewport. It replays cached per-row drawings of the active layer, with
' onion-skinned lower layers and walls or stairs from up to three levels above, then overlays the
' camera, actor markers and a placement preview. Input handlers track a hover cell and a
' per-stroke flag, so EditStarted fires once before the first change of a stroke and CellEdited
' fires after each change. Painting writes cells directly, while world-building tools go through
' WorldBuilding.Validate and Apply. Surface-material lookups and texture brushes are cached per
' path and stay until Attach or RefreshSurfaces clears them.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports TaldaNex.Engine.Core
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing

Namespace GridEditor
Public Class GridCanvas
    Inherits FrameworkElement

    ''' <summary>
    ''' Map being edited; Nothing until Attach, and the render, paint and edit paths check for
    ''' Nothing before touching it.
    ''' </summary>
    Private _map As GridMap

    ' -------- zoom --------
    Private _cellSize As Double = 32

    ''' <summary>
    ''' Cell where a Room drag began, in cell units; on mouse-up it is one corner of the room
    ''' rectangle and the hover cell is the other.
    ''' </summary>
    Private _roomStart As Point
    ''' <summary>
    ''' True from a left press with the Room tool until mouse-up, Escape, a mode change or loss of
    ''' capture; while set, the hover cell stays on the last in-grid cell.
    ''' </summary>
    Private _roomDragging As Boolean

    ''' <summary>
    ''' Shared brush and pens are frozen so every canvas instance can reuse them without change
    ''' tracking; OnionBrush is declared before OnionOutline because shared initializers run in
    ''' textual order and CreateOnionOutline reads it.
    ''' </summary>
    Private Shared ReadOnly OnionBrush As Brush = Brushes.LightSkyBlue
    Private Shared ReadOnly OnionOutline As Pen = CreateOnionOutline()
    Private Shared ReadOnly GridOutline As Pen = FrozenPen(Brushes.DimGray, 0.5)
    Private Shared ReadOnly WallOutline As Pen = FrozenPen(Brushes.LightSteelBlue, 2)
    Private Shared ReadOnly ShapeOutline As Pen = FrozenPen(Brushes.White, 2)
    Private Shared ReadOnly ShapeThinOutline As Pen = FrozenPen(Brushes.White, 1)

    ''' <summary>
    ''' Registered with AffectsRender, so toggling it repaints; it is also part of the row cache
    ''' key, so every cached row is rebuilt after a change.
    ''' </summary>
    Public Shared ReadOnly ShowLowerLayersProperty As DependencyProperty = DependencyProperty.Register(
                NameOf(ShowLowerLayers), GetType(Boolean), GetType(GridCanvas),
                New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Property ShowLowerLayers As Boolean
        Get
            Return CBool(GetValue(ShowLowerLayersProperty))
        End Get
        Set
            SetValue(ShowLowerLayersProperty, Value)
        End Set
    End Property

    ' Opacity of the onion skin that shows the layers below the active one.
    Public Shared ReadOnly OnionSkinOpacityProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(OnionSkinOpacity), GetType(Double), GetType(GridCanvas),
        New FrameworkPropertyMetadata(0.3, FrameworkPropertyMetadataOptions.AffectsRender),
        Function(value As Object) Double.IsFinite(CType(value, Double)) AndAlso CType(value, Double) >= 0 AndAlso CType(value, Double) <= 1)

    ''' <summary>
    ''' The validate callback rejects NaN, infinities and values outside 0 to 1, so SetValue throws
    ''' for them; 0 turns the onion skin off, because DrawCellLayers then collects no lower layers.
    ''' </summary>
    Public Property OnionSkinOpacity As Double
        Get
            Return CDbl(GetValue(OnionSkinOpacityProperty))
        End Get
        Set(value As Double)
            SetValue(OnionSkinOpacityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Builds the dashed outline for onion-skin cells; freezing makes the pen immutable and
    ''' shareable.
    ''' </summary>
    Private Shared Function CreateOnionOutline() As Pen
        Dim pen = New Pen(OnionBrush, 1.5) With {.DashStyle = DashStyles.Dash}
        pen.Freeze()
        Return pen
    End Function

    Private Shared Function FrozenPen(brush As Brush, thickness As Double) As Pen
        Dim pen = New Pen(brush, thickness)
        pen.Freeze()
        Return pen
    End Function

    ''' <summary>
    ''' Settings read by the world-building path: the tool, the surface material applied with it,
    ''' and the rotation in degrees, which R and Shift+R step in quarter turns.
    ''' </summary>
    Public Property WorldTool As WorldBrush = WorldBrush.Wall
    Public Property SurfaceMaterialPath As String
    Public Property BrushRotation As Integer
    ''' <summary>
    ''' When True, GetCellInfo and DrawCellLayers look at layers up to three elevations above the
    ''' active one and show their walls and stairs over the floor.
    ''' </summary>
    Public Property ShowWallsAboveFloor As Boolean = True
    ' Optional placement check: returns the reason a placement is refused, or nothing when it is allowed.
    Public Property PlacementValidator As Func(Of Single, Single, Integer, String)
    ''' <summary>
    ''' ToolFeedback carries status text: the hovered cell, a validator refusal or a world-building
    ''' error message.
    ''' </summary>
    Public Event ToolFeedback(message As String)
    Public Event CancelToolRequested()
    Public Event BrushRotationChanged()
    ''' <summary>
    ''' Reports a texture dropped onto the canvas, at the centre of the target cell and the active
    ''' layer's elevation; the handler does the placement.
    ''' </summary>
    Public Event AssetDropped(path As String, x As Single, y As Single, elevation As Integer)
    ''' <summary>
    ''' Set while a texture drag hovers over the canvas, so the preview shows placement validity
    ''' instead of the current tool's footprint.
    ''' </summary>
    Private _assetDragging As Boolean

    Public ReadOnly Property IsDraggingAsset As Boolean
        Get
            Return _assetDragging
        End Get
    End Property

    ''' <summary>
    ''' AllowDrop enables the texture drag handlers; Focusable lets the canvas receive the Escape, R
    ''' and zoom keys.
    ''' </summary>
    Public Sub New()
        AllowDrop = True
        Focusable = True
    End Sub

    Public ReadOnly Property CellPixels As Double
        Get
            Return _cellSize
        End Get
    End Property

    ''' <summary>
    ''' Clamps the cell size to 8–96 px; for example 32 × 1.25 = 40 and 32 × 0.8 = 25.6, and
    ''' repeated zooming stops at the bounds. Measure is invalidated because the canvas size is map
    ''' size times cell size, and the new size also changes the row cache key.
    ''' </summary>
    Public Sub SetZoom(size As Double)
        _cellSize = Math.Clamp(size, 8.0, 96.0)
        InvalidateMeasure()
        InvalidateVisual()
    End Sub

    ' Raised after the map mutated so listeners can mark the project dirty.
    Public Event CellEdited As EventHandler

    ' Raised when the camera is placed (for marking dirty)
    Public Event CameraPlaced As EventHandler

    ' Raised when a cell is clicked in one of the item modes.
    Public Event ItemClicked(x As Single, y As Single, elevation As Integer, mode As GridEditMode)

    ' Raised before an action modifies the world, so a snapshot for undo can be saved prior to mutation
    Public Event EditStarted()

    ' True once this mouse stroke's first cell edit was reported.
    Private _strokeChanged As Boolean

    ''' <summary>
    ''' Markers drawn over the grid, supplied by the owner and only read here. SelectedActor is
    ''' matched against marker Id to highlight, label and show door links.
    ''' </summary>
    Public Property ActorMarkers As New List(Of GridActorMarker)
    Public Property SelectedActor As UInteger

    ''' <summary>
    ''' Middle-button pan state: the scroll viewer being panned, the press position in that viewer's
    ''' coordinates, and its offsets at the moment of the press.
    ''' </summary>
    Private _panning As Boolean
    Private _panScroller As ScrollViewer
    Private _panStart As Point
    Private _panHorizontal, _panVertical As Double

    ''' <summary>
    ''' Cancels any gesture before switching maps, then drops caches resolved against the previous
    ''' map and bumps the cache revision so no row drawing is reused.
    ''' </summary>
    Public Sub Attach(map As GridMap)
        CancelGesture()
        _map = map
        ' clear thumbnails and surfaces resolved for the previous map
        _thumbCache.Clear()
        _surfaceTextures.Clear()
        InvalidateCellCache()
        InvalidateMeasure()
        InvalidateVisual()
    End Sub

    ' Drawings bake resolved surfaces. Drop cached surfaces and rows whenever a referenced
    ' material preset changes, then repaint.
    Public Sub RefreshSurfaces()
        _surfaceTextures.Clear()
        _thumbCache.Clear()
        InvalidateCellCache()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Maps a surface material path to the texture path its preset names, ignoring case; a preset
    ''' that fails to load is stored as an empty string and is not retried until the cache is
    ''' cleared.
    ''' </summary>
    Private ReadOnly _surfaceTextures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Cells without a surface material use their own texture path. Otherwise the material is
    ''' loaded once through the main window's virtual file system and its texture path cached; an
    ''' empty result later makes GetCachedTextureBrush return Nothing, so the cell falls back to its
    ''' primitive colour.
    ''' </summary>
    Private Function SurfaceTexture(cell As Cell) As String
        If String.IsNullOrEmpty(cell.SurfaceMaterialPath) Then Return cell.TexturePath
        If Not _surfaceTextures.ContainsKey(cell.SurfaceMaterialPath) Then
            Try
                Dim fs = (TryCast(Application.Current.MainWindow, MainWindow))?.VirtualFileSystem
                _surfaceTextures(cell.SurfaceMaterialPath) = WorldMaterialAssets.Load(fs, cell.SurfaceMaterialPath).Settings.TexturePath
            Catch ex As Exception
                _surfaceTextures(cell.SurfaceMaterialPath) = ""
            End Try
        End If
        Return _surfaceTextures(cell.SurfaceMaterialPath)
    End Function

    ' ---------- layer + brush ----------
    Private _activeLayer As Integer = 0

    ''' <summary>
    ''' Index into the map's layer list, not an elevation. Negative values are raised to 0, but the
    ''' upper bound is not enforced here, so readers compare against Layers.Count before indexing.
    ''' </summary>
    Public Property ActiveLayer As Integer
        Get
            Return _activeLayer
        End Get
        Set
            Value = Math.Max(0, Value)
            If _activeLayer = Value Then Return
            _activeLayer = Value
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Paint brush settings; PaintAt and DrawPlacementPreview read them through the auto-property
    ''' backing fields _primitive, _material and _texturePath.
    ''' </summary>
    Public Property Primitive As CellPrimitiveType = CellPrimitiveType.Cube

    Public Property Material As Integer = 1

    ''' <summary>
    ''' Button of the latest press; PaintAt reads it to choose between erasing on the right button
    ''' and painting. Nothing gives the enum's zero value.
    ''' </summary>
    Private _activeButton As MouseButton = Nothing

    Private _editMode As GridEditMode = GridEditMode.Paint

    Public Property EditMode As GridEditMode
        Get
            Return _editMode
        End Get
        Set(value As GridEditMode)
            ' A mode change invalidates an in-progress stroke or pan.
            CancelGesture()
            _editMode = value
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Also passed as the texture to WorldBuilding.Apply unless a surface is being cleared.
    ''' </summary>
    Public Property TexturePath As String = Nothing

    ''' <summary>
    ''' Decoded texture brushes keyed by path, ignoring case; a failed load is stored as Nothing so
    ''' TryGetValue still hits and the file is not reloaded.
    ''' </summary>
    Private ReadOnly _thumbCache As New Dictionary(Of String, ImageBrush)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Paints cells, then the camera, actor markers and the placement preview, so later items sit
    ''' on top. Only the cell range inside the scroll viewer's viewport is drawn.
    ''' </summary>
    Protected Overrides Sub OnRender(dc As DrawingContext)
        MyBase.OnRender(dc)
        If _map Is Nothing Then Return

        Dim w = _map.Width, h = _map.Height
        Dim outline = GridOutline

        ' DEFAULT VIEWPORT
        Dim x0 = 0, y0 = 0
        Dim x1 = w - 1, y1 = h - 1

        ' read the visible scrollviewer extents so cells outside the viewport are not drawn
        Dim sv As ScrollViewer = Nothing, v = VisualTreeHelper.GetParent(Me)
        ' Walks up the visual tree to the nearest ScrollViewer ancestor; without one, or before
        ' layout gives it a viewport, the whole map is drawn.
        While v IsNot Nothing AndAlso TypeOf v IsNot ScrollViewer : v = VisualTreeHelper.GetParent(v) : End While
        sv = TryCast(v, ScrollViewer)
        If sv IsNot Nothing AndAlso sv.ViewportWidth > 0 AndAlso sv.ViewportHeight > 0 Then
            ' Worked example at 32 px cells: horizontal offset 100 and viewport width 300 give x0
            ' = floor(100/32) = 3 and x1 = ceil(400/32) = 13, clamped to the last column, so
            ' partly visible cells at both edges are included.
            x0 = Math.Max(0, CInt(Math.Floor(sv.HorizontalOffset / _cellSize)))
            y0 = Math.Max(0, CInt(Math.Floor(sv.VerticalOffset / _cellSize)))
            x1 = Math.Min(w - 1, CInt(Math.Ceiling((sv.HorizontalOffset + sv.ViewportWidth) / _cellSize)))
            y1 = Math.Min(h - 1, CInt(Math.Ceiling((sv.VerticalOffset + sv.ViewportHeight) / _cellSize)))
        End If

        DrawCellLayers(dc, x0, y0, x1, y1)

        If _map.Camera IsNot Nothing Then DrawCamera(dc)

        ' Markers are drawn only when the active layer index is valid, since their visibility
        ' depends on its elevation.
        If _activeLayer >= 0 AndAlso _activeLayer < _map.Layers.Count Then
            For Each m In ActorMarkers
                ' A marker appears if it stands on the active elevation, or if it is a non-door
                ' route whose destination lies on it within 0.001; in the second case it is drawn
                ' at the destination point instead of its own position.
                Dim onSelectedLayer = m.Elevation = _map.Layers(ActiveLayer).Z
                Dim routeAtSelectedLayer = m.DestinationElevation.HasValue AndAlso
                                           Math.Abs(m.DestinationElevation.Value - _map.Layers(ActiveLayer).Z) < 0.001F
                If Not (onSelectedLayer OrElse (Not m.IsDoorLink AndAlso routeAtSelectedLayer)) Then Continue For

                ' Marker and route positions are in cell units, so multiplying by the cell size
                ' gives canvas pixels; x 2.5 at 32 px is 80 px, the centre of column 2.
                Dim center = New Point((If(onSelectedLayer, m.X, m.DestinationX.Value) * _cellSize),
                                       (If(onSelectedLayer, m.Y, m.DestinationY.Value) * _cellSize))
                If m.DestinationX.HasValue Then
                    ' Routes are drawn from their source layer. Door links are only
                    ' drawn while the link is the selected marker.
                    If onSelectedLayer _
                       AndAlso (Not m.IsDoorLink OrElse m.Id = SelectedActor) Then
                        Dim routeEnd = New Point(m.DestinationX.Value * _cellSize, m.DestinationY.Value * _cellSize)
                        Dim routePen = New Pen(If(m.IsDoorLink, Brushes.MediumPurple, Brushes.DarkTurquoise), 1.5) With {.DashStyle = DashStyles.Dash}

                        ' The route line and destination footprint are drawn only when the
                        ' destination is on the active elevation; a route to another level shows
                        ' only the label, and only when selected.
                        If routeAtSelectedLayer Then
                            dc.DrawLine(routePen, center, routeEnd)
                            If Not m.IsDoorLink Then
                                dc.DrawRectangle(Nothing, routePen,
                                    New Rect(routeEnd.X - m.Width * _cellSize / 2, routeEnd.Y - m.Depth * _cellSize / 2,
                                             m.Width * _cellSize, m.Depth * _cellSize))
                            End If
                        End If

                        If m.Id = SelectedActor Then
                            Dim label = New System.Windows.Media.FormattedText(m.RouteLabel, Globalization.CultureInfo.InvariantCulture,
                                                                               FlowDirection.LeftToRight,
                                                                               New Typeface("Segoe UI"), 11, Brushes.White,
                                                                               VisualTreeHelper.GetDpi(Me).PixelsPerDip)
                            ' The label sits 3 px right of the marker's half-width, centred
                            ' vertically, on a black box padded 2 px each side horizontally and 1
                            ' px vertically.
                            Dim labelOrigin = New Point(center.X + m.Width * _cellSize / 2 + 3, center.Y - label.Height / 2)
                            dc.DrawRectangle(Brushes.Black, Nothing,
                                             New Rect(labelOrigin.X - 2, labelOrigin.Y - 1, label.Width + 4, label.Height + 2))
                            dc.DrawText(label, labelOrigin)
                        End If
                    End If
                End If

                ' Selected markers get a 2 px white outline, others a 1 px outline in their own
                ' colour.
                Dim markerPen = New Pen(If(m.Id = SelectedActor, Brushes.White, m.Color), If(m.Id = SelectedActor, 2, 1))
                ' A positive width draws a width × depth box, filled only on the marker's own
                ' layer; otherwise a circle whose radius is at least a quarter cell.
                If m.Width > 0 Then
                    dc.DrawRectangle(If(onSelectedLayer, m.Color, Nothing), markerPen,
                        New Rect(center.X - m.Width * _cellSize / 2, center.Y - m.Depth * _cellSize / 2,
                                 m.Width * _cellSize, m.Depth * _cellSize))
                Else
                    dc.DrawEllipse(Nothing, markerPen, center, Math.Max(0.25F, m.Radius) * _cellSize, Math.Max(0.25F, m.Radius) * _cellSize)
                End If
                ' The letter is black over a filled box for contrast and in the marker colour
                ' otherwise.
                Dim ft = New FormattedText(m.Letter, Globalization.CultureInfo.InvariantCulture,
                                           FlowDirection.LeftToRight,
                                           New Typeface("Segoe UI"), 10,
                                           If(m.Width > 0 AndAlso onSelectedLayer, Brushes.Black, m.Color), VisualTreeHelper.GetDpi(Me).PixelsPerDip)
                dc.DrawText(ft, New Point(center.X - ft.Width / 2, center.Y - ft.Height / 2))
            Next
        End If

        DrawPlacementPreview(dc)
    End Sub

    ''' <summary>
    ''' Row cache: a frozen drawing and the content hash it was built from, both keyed by row index.
    ''' The key string records everything else the drawings depend on.
    ''' </summary>
    Private ReadOnly _rowDrawings As New Dictionary(Of Integer, Drawing)
    Private ReadOnly _rowHashes As New Dictionary(Of Integer, Integer)
    Private _cellCacheKey As String
    ''' <summary>
    ''' Incremented by InvalidateCellCache; being part of the key, any change discards every cached
    ''' row on the next render.
    ''' </summary>
    Private _cellCacheRevision As Integer
    ' showing the rebuild count so the row cache can be checked in the app
    Public ReadOnly Property CellRowRebuilds As Integer

    ''' <summary>
    ''' Only marks the cache stale: rows are cleared on the next DrawCellLayers call, and the caller
    ''' still has to invalidate the visual to get a repaint.
    ''' </summary>
    Public Sub InvalidateCellCache()
        _cellCacheRevision += 1
    End Sub

    ' Cells draw from retained drawings per row. Rows are rebuilt only when the map,
    ' the active layer, zoom, the visible column range, the onion/wall options or the
    ' cache revision change (key), or when the row's cell content changes (hash).
    Private Sub DrawCellLayers(dc As DrawingContext, x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer)
        ' Integer.MinValue marks an invalid active layer, so no layer can lie below it and the
        ' onion skin is empty.
        Dim activeElevation = If(_activeLayer >= 0 AndAlso _activeLayer < _map.Layers.Count, _map.Layers(_activeLayer).Z, Integer.MinValue)
        ' Lower layers are sorted by ascending elevation so deeper layers are painted first and
        ' nearer ones over them.
        Dim lowerLayers = If(ShowLowerLayers AndAlso OnionSkinOpacity > 0,
                             _map.Layers.Where(Function(layer) layer.Z < activeElevation).OrderBy(Function(layer) layer.Z).ToArray(),
                             Array.Empty(Of GridLayer))
        ' Every layer below the active elevation is shown as onion skin, not only the one directly beneath.
        Dim upperLayers = If(ShowWallsAboveFloor,
                             _map.Layers.Where(Function(layer) layer.Z > activeElevation _
                                 AndAlso layer.Z <= activeElevation + 3).ToArray(),
                             Array.Empty(Of GridLayer))
        ' The layer exactly one level above the active elevation supplies the walls around the
        ' floor.
        Dim enclosingWall = upperLayers.FirstOrDefault(Function(layer) layer.Z = activeElevation + 1)
        ' RuntimeHelpers.GetHashCode hashes by object identity, so a new map or layer list
        ' instance changes the key even when its contents are equal.
        Dim cacheKey = String.Join("|",
            RuntimeHelpers.GetHashCode(_map), RuntimeHelpers.GetHashCode(_map.Layers), _map.Layers.Count, ' another map instance or a changed layer list
            ActiveLayer, activeElevation, _cellSize, x0, x1, ' active layer index, its z, cell size (zoom), visible column range
            ShowLowerLayers, OnionSkinOpacity, ShowWallsAboveFloor, ' display options
            _cellCacheRevision) ' explicit invalidation
        ' A changed key empties both dictionaries, so every visible row is rebuilt in the loop
        ' below.
        If cacheKey <> _cellCacheKey Then
            _cellCacheKey = cacheKey
            _rowDrawings.Clear()
            _rowHashes.Clear()
        End If

        ' Layers whose cells feed the row hash: the active elevation, the onion layers and up to
        ' three above; the upper range is included even when ShowWallsAboveFloor is off.
        Dim drawnLayers = _map.Layers.Where(Function(layer) layer.Z = activeElevation OrElse
                                                            lowerLayers.Contains(layer) OrElse
                                                            (layer.Z > activeElevation AndAlso layer.Z <= activeElevation + 3)).ToArray()

        For y = y0 To y1
            ' The hash covers only columns x0..x1, which is why the visible column range is part
            ' of the cache key.
            Dim hash As New HashCode ' content-based, so mutating a cell in place still triggers a rebuild

            For Each layer In drawnLayers
                hash.Add(RuntimeHelpers.GetHashCode(layer))
                For x = x0 To x1
                    Dim c = layer.GetCell(x, y)
                    hash.Add(c.Flags)
                    hash.Add(c.Primitive)
                    hash.Add(c.Material)
                    hash.Add(c.Rotation)
                    ' Strings enter the hash by reference identity, not by text, so assigning a
                    ' different string instance rebuilds the row; flags, primitive, material and
                    ' rotation are hashed by value.
                    hash.Add(RuntimeHelpers.GetHashCode(c.TexturePath))
                    hash.Add(RuntimeHelpers.GetHashCode(c.SurfaceMaterialPath))
                Next
            Next

            Dim rowHash = hash.ToHashCode()
            Dim cached As Integer
            Dim rowDrawing As Drawing = Nothing
            ' Rebuilds when the row was never cached, its hash differs or its drawing is missing;
            ' otherwise the frozen drawing is replayed. Rows outside the current vertical range
            ' stay cached until the key changes.
            If Not _rowHashes.TryGetValue(y, cached) OrElse cached <> rowHash OrElse Not _rowDrawings.TryGetValue(y, rowDrawing) Then
                rowDrawing = BuildCellRow(y, x0, x1, activeElevation, lowerLayers, upperLayers, enclosingWall)
                _rowDrawings(y) = rowDrawing : _rowHashes(y) = rowHash
                ' Writes the backing field of the read-only auto-property CellRowRebuilds.
                _CellRowRebuilds += 1
            End If
            If rowDrawing IsNot Nothing Then dc.DrawDrawing(rowDrawing)
        Next
    End Sub

    ' Records cell geometry once per row; OnRender simply replays the frozen
    ' Drawing until its content hash or the cache key changes.
    Private Function BuildCellRow(y As Integer, x0 As Integer, x1 As Integer, activeElevation As Integer,
                                  lowerLayers As GridLayer(), upperLayers As GridLayer(), wallLayer As GridLayer) As Drawing
        ' Three passes over the row, in this order: base fills, onion overlays of lower layers,
        ' then wall outlines, shape symbols and portal markers on top.
        Dim group As New DrawingGroup
        Dim count = Math.Max(0, x1 - x0 + 1)
        ' Holds each column's info from the first pass for reuse; it is sized to at least one
        ' element, so an empty range still allocates.
        Dim visibleCells(Math.Max(0, count - 1)) As (filled As Boolean, primitive As CellPrimitiveType, material As Integer, texture As String, isWall As Boolean, rotation As Integer)
        Using dc = group.Open()
            For x = x0 To x1
                Dim info = GetCellInfo(x, y, wallLayer, upperLayers)
                visibleCells(x - x0) = info ' kept for the onion and indicator passes below
                Dim cellRect = New Rect(x * _cellSize, y * _cellSize, _cellSize, _cellSize)
                If info.primitive = CellPrimitiveType.AngledWall Then
                    ' Angled walls take the fill of the active layer's own cell at that position,
                    ' so the floor shows around the triangle that the indicator pass draws later.
                    Dim cell = If(_activeLayer < _map.Layers.Count, _map.Layers(_activeLayer).GetCell(x, y), New Cell)
                    Dim fill = If(cell.Primitive <> CellPrimitiveType.None, If(GetCachedTextureBrush(SurfaceTexture(cell)) Is Nothing, GetPrimitiveFillBrush(cell.Primitive), GetCachedTextureBrush(SurfaceTexture(cell))), Brushes.Transparent)
                    dc.DrawRectangle(fill, GridOutline, cellRect)
                ElseIf info.filled AndAlso Not String.IsNullOrEmpty(info.texture) Then
                    Dim imageBrush = GetCachedTextureBrush(info.texture)
                    dc.DrawRectangle(If(imageBrush Is Nothing, GetPrimitiveFillBrush(info.primitive), imageBrush), GridOutline, cellRect)
                Else
                    ' Wall cells are slate grey, filled cells use the primitive colour and empty
                    ' cells are transparent, all with the grid outline.
                    dc.DrawRectangle(If(info.isWall, Brushes.SlateGray, If(info.filled, GetPrimitiveFillBrush(info.primitive), Brushes.Transparent)), GridOutline, cellRect)
                End If
            Next

            For Each layer In lowerLayers
                Dim filledInRow = False
                For x = x0 To x1
                    Dim cell = layer.GetCell(x, y)
                    If cell.Primitive <> CellPrimitiveType.None OrElse cell.Flags.HasFlag(CellFlags.Portal) Then
                        filledInRow = True
                        Exit For
                    End If
                Next
                ' Layers with nothing in this row are skipped, which saves an opacity push and a
                ' per-cell pass.
                If Not filledInRow Then Continue For
                ' Opacity falls with distance below the active elevation: with 0.3, the layer
                ' directly below gets 0.3 / 1 = 0.3 and one three levels below gets 0.3 / (1 + 2 ×
                ' 0.25) = 0.2.
                dc.PushOpacity(OnionSkinOpacity / (1 + (activeElevation - layer.Z - 1) * 0.25))
                For x = x0 To x1
                    DrawOnionCell(dc, New Rect(x * _cellSize, y * _cellSize, _cellSize, _cellSize),
                                  layer.GetCell(x, y), visibleCells(x - x0).filled)
                Next
                dc.Pop()
            Next

            ' Portal markers follow the active layer's own cells, not the wall or stair cell that
            ' GetCellInfo may have chosen.
            Dim activeParent = If(_activeLayer >= 0 AndAlso _activeLayer < _map.Layers.Count, _map.Layers(_activeLayer), Nothing)
            For x = x0 To x1
                Dim info = visibleCells(x - x0)
                Dim cellRect = New Rect(x * _cellSize, y * _cellSize, _cellSize, _cellSize)
                If info.isWall Then
                    ' Wall cells get an outline inset by 2 px instead of a shape symbol.
                    dc.DrawRectangle(Nothing, WallOutline, New Rect(cellRect.X + 2, cellRect.Y + 2, cellRect.Width - 4, cellRect.Height - 4))
                ElseIf info.filled AndAlso info.primitive <> CellPrimitiveType.Cube Then
                    DrawPrimitiveIndicator(dc, cellRect, info.primitive, info.rotation)
                End If
                If activeParent IsNot Nothing AndAlso activeParent.GetCell(x, y).Flags.HasFlag(CellFlags.Portal) Then _
                   DrawPortalIndicator(dc, cellRect, Brushes.Goldenrod)
            Next
        End Using
        ' Frozen so later renders can replay the drawing without change tracking.
        If group.CanFreeze Then group.Freeze()
        Return group
    End Function

    ' Renders a lower-layer cell as a translucent tracing overlay. Where the active cell
    ' is filled only the outline is drawn, so the active layer stays readable.
    Private Sub DrawOnionCell(dc As DrawingContext, bounds As Rect, cell As Cell, activeFilled As Boolean)
        ' Empty cells without a portal add nothing to the overlay.
        If cell.Primitive = CellPrimitiveType.None AndAlso Not cell.Flags.HasFlag(CellFlags.Portal) Then Return
        ' The inset is 12% of the cell, capped at 3 px: 3 px at 32 px cells and 1.92 px at 16 px.
        Dim inset = Math.Min(3, _cellSize * 0.12)
        Dim innerBounds = New Rect(bounds.X + inset, bounds.Y + inset, bounds.Width - inset * 2, bounds.Height - inset * 2)
        ' Blocked cells are always filled and crossed with a diagonal, so walls stay visible even
        ' under filled active cells.
        Dim isWall = cell.Flags.HasFlag(CellFlags.Blocked)
        dc.DrawRectangle(If(activeFilled AndAlso Not isWall, Nothing, OnionBrush), OnionOutline, innerBounds)
        If isWall Then
            dc.DrawLine(OnionOutline, New Point(innerBounds.Left, innerBounds.Bottom), New Point(innerBounds.Right, innerBounds.Top))
        ElseIf cell.Primitive <> CellPrimitiveType.None AndAlso cell.Primitive <> CellPrimitiveType.Cube Then
            DrawPrimitiveIndicator(dc, bounds, cell.Primitive, cell.Rotation)
        End If
        If cell.Flags.HasFlag(CellFlags.Portal) Then DrawPortalIndicator(dc, bounds, OnionBrush)
    End Sub

    ''' <summary>
    ''' Draws a ladder-like symbol: two uprights at 30% and 70% of the width, inset 3 px top and
    ''' bottom, joined by rungs at a quarter, a half and three quarters of the height.
    ''' </summary>
    Private Shared Sub DrawPortalIndicator(dc As DrawingContext, bounds As Rect, brush As Brush)
        Dim portalPen = New Pen(brush, 2)
        dc.DrawLine(portalPen, New Point(bounds.X + bounds.Width * 0.3, bounds.Y + 3), New Point(bounds.X + bounds.Width * 0.3, bounds.Bottom - 3))
        dc.DrawLine(portalPen, New Point(bounds.X + bounds.Width * 0.7, bounds.Y + 3), New Point(bounds.X + bounds.Width * 0.7, bounds.Bottom - 3))
        For band = 1 To 3 : dc.DrawLine(portalPen, New Point(bounds.X + bounds.Width * 0.3, bounds.Y + bounds.Height * band / 4), New Point(bounds.X + bounds.Width * 0.7, bounds.Y + bounds.Height * band / 4)) : Next
    End Sub

    ' Draws the hover footprint, tinted by whether the placement would be accepted.
    Private Sub DrawPlacementPreview(dc As DrawingContext)
        ' Only show hover when the mouse is over the grid and an active layer exists
        If _hoverCell.X < 0 OrElse _map Is Nothing OrElse _activeLayer >= _map.Layers.Count Then _
            Return

        ' The hover cell holds whole numbers, so these conversions are exact.
        Dim hx = CInt(_hoverCell.X), hy = CInt(_hoverCell.Y)
        Dim validation As String = Nothing
        ' Item and asset placement, and any texture drag, ask the optional validator about the
        ' cell centre; with no validator the result is Nothing and the preview stays green.
        If _assetDragging OrElse _editMode = GridEditMode.PlaceItem OrElse _editMode = GridEditMode.PlaceAsset OrElse _editMode = GridEditMode.MoveItem Then _
            validation = PlacementValidator?.Invoke(hx + 0.5F, hy + 0.5F, _map.Layers(ActiveLayer).Z)
        ' World-building tools are checked by letting WorldBuilding.Validate throw, and its
        ' message becomes the refusal reason. During a room drag the checked area runs from the
        ' drag start to the hover cell, and RotateShape is checked with a 90° turn.
        If Not _assetDragging AndAlso _editMode = GridEditMode.BuildWorld Then
            Try
                WorldBuilding.Validate(_map, _map.Layers(ActiveLayer).Z, WorldTool,
                    If(_roomDragging, CInt(_roomStart.X), hx), If(_roomDragging, CInt(_roomStart.Y), hy), hx, hy,
                    If(WorldTool = WorldBrush.RotateShape, 90, BrushRotation))
            Catch ex As Exception
                validation = ex.Message
            End Try
        End If
        Dim previewBounds = New Rect(hx * _cellSize, hy * _cellSize, _cellSize, _cellSize)

        ' While a room is dragged the preview covers the whole rectangle.
        If _roomDragging Then
            ' Example: a drag from (2, 3) to hover (5, 1) covers x 2..5 and y 1..3, a rectangle of
            ' 4 × 3 cells.
            previewBounds = New Rect(Math.Min(CInt(_hoverCell.X), _roomStart.X) * _cellSize,
                                     Math.Min(CInt(_hoverCell.Y), _roomStart.Y) * _cellSize,
                                     (Math.Abs(CInt(_hoverCell.X) - _roomStart.X) + 1) * _cellSize,
                                     (Math.Abs(CInt(_hoverCell.Y) - _roomStart.Y) + 1) * _cellSize)
        End If

        ' Green when the placement is accepted, red when the validator or the world builder refuses it.
        Dim preview = If(String.IsNullOrEmpty(validation), Colors.LimeGreen, Colors.OrangeRed)
        ' The fill uses alpha 45 of 255 so the cells stay visible beneath it; the outline is
        ' opaque.
        dc.DrawRectangle(New SolidColorBrush(Color.FromArgb(45, preview.R, preview.G, preview.B)),
                         New Pen(New SolidColorBrush(preview), 2), previewBounds)

        ' AndAlso binds tighter than OrElse, so this reads: not dragging an asset, and either the
        ' AngledWall world tool or Paint mode with the AngledWall primitive.
        If Not _assetDragging AndAlso
            (_editMode = GridEditMode.BuildWorld AndAlso WorldTool = WorldBrush.AngledWall OrElse
             _editMode = GridEditMode.Paint AndAlso _primitive = CellPrimitiveType.AngledWall) Then
            dc.DrawGeometry(New SolidColorBrush(Color.FromArgb(110, preview.R, preview.G, preview.B)), New Pen(New SolidColorBrush(preview), 1.5), AngledWallGeometry(New Rect(hx * _cellSize, hy * _cellSize, _cellSize, _cellSize), BrushRotation))
        End If

        ' Rotated-wall preview: the cell behind the hover cell and three cells ahead along the rotation.
        If Not _assetDragging AndAlso _editMode = GridEditMode.BuildWorld AndAlso WorldTool = WorldBrush.StairFlight Then
            ' Rounded to whole cells: at 0° dx = 0 and dy = 1 (down); at 90° dx = 1 and dy = 0, so
            ' the blue cell is left of the hover cell and the gold cells are the three to its
            ' right.
            Dim dx = CInt(Math.Sin(BrushRotation * Math.PI / 180))
            Dim dy = CInt(Math.Cos(BrushRotation * Math.PI / 180))
            dc.DrawRectangle(Nothing, New Pen(Brushes.LightSkyBlue, 2),
                             New Rect((CInt(_hoverCell.X) - dx) * _cellSize, (CInt(_hoverCell.Y) - dy) * _cellSize, _cellSize, _cellSize))
            For i = 1 To 3
                dc.DrawRectangle(Nothing, New Pen(Brushes.Gold, 2),
                                 New Rect((CInt(_hoverCell.X) + dx * i) * _cellSize, (CInt(_hoverCell.Y) + dy * i) * _cellSize, _cellSize, _cellSize))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Hovered cell in cell units, or (-1, -1) when none; DrawPlacementPreview checks only X &lt; 0
    ''' to skip.
    ''' </summary>
    Private _hoverCell As New Point(-1, -1)

    ' retrieves or builds a brush from the cache
    Private Function GetCachedTextureBrush(path As String) As ImageBrush
        ' Empty paths, including the empty string SurfaceTexture stores for failed materials,
        ' yield Nothing and callers fall back to a flat colour.
        If String.IsNullOrEmpty(path) Then Return Nothing

        Dim brush As ImageBrush = Nothing
        If _thumbCache.TryGetValue(path, brush) Then Return brush

        ' virtual paths are read through the main window's file system, others load from their URI
        Try
            Dim bi As New Imaging.BitmapImage
            bi.BeginInit()
            Dim mw = TryCast(Window.GetWindow(Me), MainWindow)
            ' A path containing ":/" that is not a fully qualified file system path is read
            ' through the virtual file system; anything else must parse as an absolute URI, or the
            ' Catch records a failure.
            If path.Contains(":/", StringComparison.Ordinal) AndAlso Not IO.Path.IsPathFullyQualified(path) AndAlso mw IsNot Nothing Then
                Using stream = mw.VirtualFileSystem.OpenRead(path)
                    bi.StreamSource = stream
                    ' Decoding to the current cell width keeps the bitmap small; OnLoad reads the
                    ' whole image during EndInit, which lets the stream be disposed when the Using
                    ' block ends.
                    bi.DecodePixelWidth = CInt(_cellSize)
                    bi.CacheOption = Imaging.BitmapCacheOption.OnLoad
                    bi.EndInit()
                End Using
            Else
                bi.UriSource = New Uri(path, UriKind.Absolute)
                bi.DecodePixelWidth = CInt(_cellSize)
                bi.CacheOption = Imaging.BitmapCacheOption.OnLoad
                bi.EndInit()
            End If

            ' Freezing the bitmap and brush lets one cached instance be shared by every row
            ' drawing.
            bi.Freeze()
            brush = New ImageBrush(bi)
            brush.Stretch = Stretch.UniformToFill
            brush.Freeze()
            _thumbCache(path) = brush
            Return brush
        Catch
            _thumbCache(path) = Nothing
            Return Nothing
        End Try
    End Function

    ' Gives rendered cell's data needed to color the cell: filled or not, material properties, and texture path
    Private Function GetCellInfo(x As Integer, y As Integer, Optional wall As GridLayer = Nothing, Optional upperLayers As GridLayer() = Nothing) _
        As (filled As Boolean, primitive As CellPrimitiveType, material As Integer, texture As String, isWall As Boolean, rotation As Integer)

        ' Without a map or a valid active layer the cell reads as empty.
        If _map Is Nothing OrElse _activeLayer < 0 OrElse _activeLayer >= _map.Layers.Count Then _
            Return (False, Nothing, Nothing, Nothing, False, 0)

        Dim cellLayer = _map.Layers(_activeLayer)
        Dim cell = cellLayer.GetCell(x, y)
        ' Precedence: a cube one level up shows as a wall, an angled wall one level up shows over
        ' this floor's texture, then a stair up to three levels up, and only then the active cell
        ' itself.
        If ShowWallsAboveFloor Then
            ' When called without precomputed layers, as from IsFilled, they are derived here from
            ' the active layer's elevation.
            If upperLayers Is Nothing Then
                upperLayers = _map.Layers.Where(Function(layer) layer.Z > cellLayer.Z AndAlso
                                                                layer.Z <= cellLayer.Z + 3).ToArray()
                wall = upperLayers.FirstOrDefault(Function(layer) layer.Z = cellLayer.Z + 1)
            End If
            If wall IsNot Nothing Then
                Dim wallCell = wall.GetCell(x, y)
                If wallCell.Primitive = CellPrimitiveType.Cube Then
                    Return (True, CellPrimitiveType.Cube, wallCell.Material, SurfaceTexture(wallCell), True, wallCell.Rotation)
                ElseIf wallCell.Primitive = CellPrimitiveType.AngledWall Then
                    Return (True, CellPrimitiveType.AngledWall, wallCell.Material, SurfaceTexture(cell), False, wallCell.Rotation)
                End If
            End If
            For Each overhead In upperLayers
                Dim above = overhead.GetCell(x, y)
                ' The first Stair found among the layers up to three levels above
                ' wins, in layer list order.
                If above.Primitive = CellPrimitiveType.Stair Then _
                    Return (True, above.Primitive, above.Material, SurfaceTexture(above), False, above.Rotation)
            Next
        End If
        ' Filled means any primitive other than None; the wall flag comes from Blocked on the
        ' active cell.
        Return ((Not cell.Primitive = CellPrimitiveType.None), cell.Primitive, cell.Material, SurfaceTexture(cell), cell.Flags.HasFlag(CellFlags.Blocked), cell.Rotation)
    End Function

    ' Solid fill for untextured cells, one colour per primitive type.
    Private Function GetPrimitiveFillBrush(primitiveType As CellPrimitiveType) As Brush
        Select Case primitiveType
            Case CellPrimitiveType.Cube
                Return Brushes.SteelBlue
            Case CellPrimitiveType.Wedge
                Return Brushes.DarkSeaGreen
            Case CellPrimitiveType.Column
                Return Brushes.IndianRed
            Case CellPrimitiveType.Stair
                Return Brushes.Goldenrod
            Case CellPrimitiveType.AngledWall
                Return Brushes.SlateGray
            ' Any other value gets light grey.
            Case Else
                Return Brushes.LightGray
        End Select
    End Function

    ''' <summary>
    ''' Draws an outline symbol centred in the cell and scaled to 60% of its shorter side; stairs
    ''' and angled walls use the rotation, the other shapes ignore it.
    ''' </summary>
    Private Sub DrawPrimitiveIndicator(dc As DrawingContext, cellRect As Rect, primitiveType As CellPrimitiveType, rotation As Integer)
        Dim centerX = cellRect.X + cellRect.Width / 2
        Dim centerY = cellRect.Y + cellRect.Height / 2
        Dim symbolSize = Math.Min(cellRect.Width, cellRect.Height) * 0.6
        Dim outlinePen = ShapeOutline
        Dim thinPen = ShapeThinOutline

        Select Case primitiveType
            Case CellPrimitiveType.Cube
                ' At 32 px cells symbolSize is 19.2, so the cube frame is 9.6 px square.
                Dim rectSize = symbolSize * 0.5
                Dim frame = New Rect(centerX - rectSize / 2, centerY - rectSize / 2, rectSize, rectSize)
                dc.DrawRectangle(Nothing, outlinePen, frame)
            Case CellPrimitiveType.Wedge
                Dim triSize = symbolSize * 0.4
                Dim p1 = New Point(centerX - triSize / 2, centerY + triSize * 0.4)
                Dim p2 = New Point(centerX + triSize / 2, centerY + triSize * 0.4)
                Dim p3 = New Point(centerX, centerY - triSize * 0.4)

                Dim figure = New PathFigure()
                figure.StartPoint = p1
                figure.Segments.Add(New LineSegment(p2, True))
                figure.Segments.Add(New LineSegment(p3, True))
                figure.IsClosed = True

                Dim geometry = New PathGeometry()
                geometry.Figures.Add(figure)
                dc.DrawGeometry(Nothing, outlinePen, geometry)
            Case CellPrimitiveType.Column
                Dim circleRadius = symbolSize * 0.25
                Dim circleCenter = New Point(centerX, centerY)
                dc.DrawEllipse(Nothing, outlinePen, circleCenter, circleRadius, circleRadius)
            Case CellPrimitiveType.Stair
                DrawDirectionArrow(dc, New Point(centerX, centerY), rotation, symbolSize * 0.5, outlinePen)
            Case CellPrimitiveType.AngledWall
                dc.DrawGeometry(Brushes.SlateGray, WallOutline, AngledWallGeometry(cellRect, rotation))
        End Select
    End Sub

    ' Triangle footprint of an angled wall inside the given cell bounds, turned by the rotation in degrees.
    Public Shared Function AngledWallGeometry(bounds As Rect, rotation As Integer) As Geometry
        ' Sine and cosine are rounded to -1, 0 or 1, so only quarter turns are exact; each
        ' unit-square corner is rotated about the cell centre (0.5, 0.5) and then scaled to the
        ' bounds.
        Dim radians = rotation * Math.PI / 180
        Dim sin = Math.Round(Math.Sin(radians)), cos = Math.Round(Math.Cos(radians))
        ' Unrotated, the triangle covers the top-left half of the cell. At 90° the corners (0,0),
        ' (1,0), (0,1) map to (0,1), (0,0), (1,1), the bottom-left half.
        Dim points = {New Point(0, 0), New Point(1, 0), New Point(0, 1)} _
            .Select(Function(local) As Point
                Dim roofX = (local.X - 0.5) * cos + (local.Y - 0.5) * sin + 0.5
                Dim roofY = -(local.X - 0.5) * sin + (local.Y - 0.5) * cos + 0.5
                Return New Point(bounds.X + roofX * bounds.Width, bounds.Y + roofY * bounds.Height)
            End Function).ToArray
        Dim geometry = New StreamGeometry
        ' One closed, filled figure from the first corner through the other two.
        Using dc = geometry.Open : dc.BeginFigure(points(0), True, True) : dc.PolyLineTo({points(1), points(2)}, True, True) : End Using
        geometry.Freeze() : Return geometry
    End Function

    ' Draws an arrow through the center for direction-bearing shapes.
    ' 0° points along +Y, and the angle turns towards +X.
    Private Shared Sub DrawDirectionArrow(dc As DrawingContext, center As Point, yaw As Double, length As Double, pen As Pen)
        ' The shaft spans twice the length, centred on the point; the two head strokes step back
        ' 55% of the length along the shaft and 40% to each side.
        Dim radians = yaw * Math.PI / 180
        Dim dx = Math.Sin(radians) * length
        Dim dy = Math.Cos(radians) * length
        Dim tip = New Point(center.X + dx, center.Y + dy)
        dc.DrawLine(pen, New Point(center.X - dx, center.Y - dy), tip)
        dc.DrawLine(pen, tip, New Point(tip.X - dx * 0.55 - dy * 0.4, tip.Y - dy * 0.55 + dx * 0.4))
        dc.DrawLine(pen, tip, New Point(tip.X - dx * 0.55 + dy * 0.4, tip.Y - dy * 0.55 - dx * 0.4))
    End Sub

    ''' <summary>
    ''' Uses the same yaw convention as DrawDirectionArrow; the dot radius is 0.24 cells and the
    ''' shaft 0.32 cells, about 7.7 px and 10.2 px at 32 px cells.
    ''' </summary>
    Private Sub DrawCamera(dc As DrawingContext)
        Dim cam = _map.Camera
        ' Convert the camera position (in cell units) to canvas pixels.
        Dim x = cam.X * _cellSize
        Dim y = cam.Y * _cellSize

        ' Draw a circle at the camera's position
        Dim r = _cellSize * 0.8
        Dim center = New Point(x, y)
        dc.DrawEllipse(Brushes.Red, New Pen(Brushes.DarkRed, 2), center, r * 0.3, r * 0.3)

        ' Direction the camera is facing, from degrees to radians
        Dim yawRad = cam.Yaw * Math.PI / 180
        Dim dx = Math.Sin(yawRad) * r * 0.4
        Dim dy = Math.Cos(yawRad) * r * 0.4

        ' Draw the arrow body (a line from center to the arrow tip)
        Dim tip = New Point(x + dx, y + dy)
        dc.DrawLine(New Pen(Brushes.DarkRed, 3), center, tip)

        ' Perpendicular offset for the arrowhead
        Dim px = -dy * 0.3
        Dim py = dx * 0.3

        ' Draw the two sides of the arrowhead
        Dim p1 = New Point(tip.X - dx * 0.3 + px, tip.Y - dy * 0.3 + py)
        Dim p2 = New Point(tip.X - dx * 0.3 - px, tip.Y - dy * 0.3 - py)
        ' Head points step back 30% of the shaft and sit 30% of its length to either side along
        ' the perpendicular (−dy, dx).
        dc.DrawLine(New Pen(Brushes.DarkRed, 2), tip, p1)
        dc.DrawLine(New Pen(Brushes.DarkRed, 2), tip, p2)
    End Sub

    ''' <summary>
    ''' Recomputes the upper layers on each call, since no precomputed layers are passed.
    ''' </summary>
    Private Function IsFilled(x As Integer, y As Integer) As Boolean
        Return GetCellInfo(x, y).filled
    End Function

    ' ---------- mouse, keyboard and drag input ----------
    Protected Overrides Sub OnMouseDown(e As MouseButtonEventArgs)
        MyBase.OnMouseDown(e)
        ' Resetting the stroke flag makes the first edit of this press raise EditStarted, so each
        ' stroke yields one undo snapshot.
        _activeButton = e.ChangedButton
        _strokeChanged = False
        ' Focus is taken so keyboard shortcuts reach the canvas after a click.
        Focusable = True
        Focus()

        ' Panning starts only when a ScrollViewer encloses the canvas; otherwise a middle press
        ' does nothing.
        If e.ChangedButton = MouseButton.Middle Then
            ' middle button pans the enclosing scroll viewer
            Dim ancestor = VisualTreeHelper.GetParent(Me)
            While ancestor IsNot Nothing AndAlso TypeOf ancestor IsNot ScrollViewer
                ancestor = VisualTreeHelper.GetParent(ancestor)
            End While
            _panScroller = TryCast(ancestor, ScrollViewer)
            If _panScroller IsNot Nothing Then
                _panning = True
                _roomDragging = False
                ' Positions are measured in the scroll viewer, which does not move while the
                ' canvas scrolls under the pointer, so the drag delta stays stable.
                _panStart = e.GetPosition(_panScroller)
                _panHorizontal = _panScroller.HorizontalOffset
                _panVertical = _panScroller.VerticalOffset
                CaptureMouse()
                e.Handled = True
                Return
            End If
        ElseIf _editMode = GridEditMode.BuildWorld Then
            ' Room drags wait for mouse-up; every other world tool edits on the press, with the
            ' right button erasing.
            Dim pos = e.GetPosition(Me)
            _hoverCell = New Point(Math.Floor(pos.X / _cellSize), Math.Floor(pos.Y / _cellSize))
            _roomStart = _hoverCell
            _roomDragging = WorldTool = WorldBrush.Room AndAlso e.ChangedButton = MouseButton.Left
            CaptureMouse()
            If Not _roomDragging Then ApplyWorldStroke(CInt(_hoverCell.X), CInt(_hoverCell.Y), e.ChangedButton = MouseButton.Right)
            InvalidateVisual()
            e.Handled = True
            Return
        ElseIf CInt(_editMode) >= 2 Then
            If e.ChangedButton = MouseButton.Left AndAlso _map IsNot Nothing AndAlso _activeLayer < _map.Layers.Count Then
                Dim pos = e.GetPosition(Me)
                Dim cellX = CInt(Math.Floor(pos.X / _cellSize))
                Dim cellY = CInt(Math.Floor(pos.Y / _cellSize))
                If cellX >= 0 AndAlso cellY >= 0 AndAlso cellX < _map.Width AndAlso cellY < _map.Height Then
                    RaiseEvent ItemClicked(cellX + 0.5F, cellY + 0.5F, _map.Layers(_activeLayer).Z, _editMode)
                End If
                e.Handled = True
                Return
            End If
        Else
            ' Camera placement happens once per press; painting also continues in OnMouseMove
            ' while a button is held.
            CaptureMouse()
            If _editMode = GridEditMode.Camera Then
                PlaceCameraAt(e.GetPosition(Me))
                Return
            End If
            PaintAt(e.GetPosition(Me))
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _panning Then
            ' Dragging right by 50 px lowers the horizontal offset by 50, so the content follows
            ' the pointer.
            Dim current = e.GetPosition(_panScroller)
            _panScroller.ScrollToHorizontalOffset(_panHorizontal - current.X + _panStart.X)
            _panScroller.ScrollToVerticalOffset(_panVertical - current.Y + _panStart.Y)
            e.Handled = True
            Return
        End If

        Dim pos = e.GetPosition(Me)
        Dim previous = _hoverCell
        ' Off-grid positions normally clear the hover, but during a room drag the last in-grid
        ' cell is kept so the room corner stays inside the map.
        _hoverCell = New Point(Math.Floor(pos.X / _cellSize), Math.Floor(pos.Y / _cellSize))
        If _map IsNot Nothing Then
            If _hoverCell.X < 0 OrElse _hoverCell.Y < 0 OrElse _hoverCell.X >= _map.Width OrElse _hoverCell.Y >= _map.Height Then
                _hoverCell = If(_roomDragging, previous, New Point(-1, -1))
            End If
        End If

        ' Everything below runs only when the pointer enters a new cell, so each cell is painted
        ' or stroked once per pass.
        If _hoverCell <> previous Then
            If _map IsNot Nothing AndAlso _activeLayer < _map.Layers.Count Then
                If _hoverCell.X < 0 OrElse _hoverCell.Y < 0 OrElse _hoverCell.X >= _map.Width OrElse _hoverCell.Y >= _map.Height Then
                    _hoverCell = New Point(-1, -1)
                Else
                    Dim validation = If(_editMode = GridEditMode.PlaceItem OrElse _editMode = GridEditMode.PlaceAsset OrElse _editMode = GridEditMode.MoveItem,
                                        PlacementValidator?.Invoke(CSng(_hoverCell.X + 0.5), CSng(_hoverCell.Y + 0.5), _map.Layers(_activeLayer).Z),
                                        Nothing)
                    ' Shows the validator's refusal if any; otherwise the cell, the floor
                    ' elevation and, during a room drag, its size, e.g. start (2, 3) and hover (5,
                    ' 1) read Room 4 × 3.
                    RaiseEvent ToolFeedback(If(String.IsNullOrEmpty(validation),
                        String.Format("Cell {0}, {1} · Floor elevation {2}", _hoverCell.X, _hoverCell.Y, _map.Layers(_activeLayer).Z) &
                            If(_roomDragging, String.Format(" · Room {0} × {1}", Math.Abs(_hoverCell.X - _roomStart.X) + 1, Math.Abs(_hoverCell.Y - _roomStart.Y) + 1), ""),
                        validation))
                End If
            End If
            InvalidateVisual()

            ' In BuildWorld, continuous strokes apply while captured; Room is handled on release,
            ' and StairFlight and RotateShape act only on the press.
            If IsMouseCaptured AndAlso _editMode = GridEditMode.BuildWorld AndAlso Not _roomDragging AndAlso
               WorldTool <> WorldBrush.StairFlight AndAlso WorldTool <> WorldBrush.RotateShape AndAlso _hoverCell.X >= 0 Then
                ApplyWorldStroke(CInt(_hoverCell.X), CInt(_hoverCell.Y), e.RightButton = MouseButtonState.Pressed)
            End If

            If IsMouseCaptured Then
                If e.LeftButton = MouseButtonState.Pressed OrElse e.RightButton = MouseButtonState.Pressed Then
                    ' PaintAt chooses paint or erase from the button remembered at the press, not
                    ' from the button state tested here.
                    If _editMode = GridEditMode.Paint Then PaintAt(e.GetPosition(Me))
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseButtonEventArgs)
        MyBase.OnMouseUp(e)
        ' A pan ends without touching the map.
        If _panning Then
            _panning = False
            ReleaseMouseCapture()
            Return
        End If
        If _roomDragging Then
            _roomDragging = False
            Try
                ' The room spans the press cell and the last hover cell; capture is still held, so
                ' ApplyWorldArea keeps the stroke flag from this press and EditStarted fires once.
                ApplyWorldArea(WorldBrush.Room, CInt(_roomStart.X), CInt(_roomStart.Y), CInt(_hoverCell.X), CInt(_hoverCell.Y))
            Catch ex As Exception
                RaiseEvent ToolFeedback(ex.Message)
            End Try
            InvalidateVisual()
        End If
        ReleaseMouseCapture()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        ' While captured, the hover is kept so a drag that leaves the canvas can still finish.
        If Not IsMouseCaptured Then _hoverCell = New Point(-1, -1)
        InvalidateVisual()
    End Sub

    ' Zooms around the mouse position, keeping the cell under the cursor in place.
    Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
        ' Example: the pointer at canvas x 320 with 32 px cells is over column 10; after zooming
        ' to 40 px that point is at 400, and the offset becomes 400 minus the pointer's viewport
        ' x, so column 10 stays under the pointer.
        MyBase.OnMouseWheel(e)
        Dim pos = e.GetPosition(Me)
        Dim oldSize = _cellSize
        Dim ancestor = VisualTreeHelper.GetParent(Me)
        While ancestor IsNot Nothing AndAlso TypeOf ancestor IsNot ScrollViewer
            ancestor = VisualTreeHelper.GetParent(ancestor)
        End While
        Dim scroller = TryCast(ancestor, ScrollViewer)
        Dim viewportPos = If(scroller IsNot Nothing, e.GetPosition(scroller), New Point())
        SetZoom(_cellSize * If(e.Delta > 0, 1.25, 0.8))
        If scroller IsNot Nothing Then
            ' Layout is updated first so the scroll extent reflects the new canvas size before the
            ' offsets are set.
            scroller.UpdateLayout()
            scroller.ScrollToHorizontalOffset(pos.X / oldSize * _cellSize - viewportPos.X)
            scroller.ScrollToVerticalOffset(pos.Y / oldSize * _cellSize - viewportPos.Y)
        End If
        e.Handled = True
    End Sub

    Protected Overrides Sub OnDragOver(e As DragEventArgs)
        MyBase.OnDragOver(e)
        ' "TaldaNex.Texture" is the data format for texture drags; other payloads are ignored and
        ' keep the default effects.
        If e.Data.GetDataPresent("TaldaNex.Texture") AndAlso _map IsNot Nothing AndAlso _activeLayer < _map.Layers.Count Then
            Dim pos = e.GetPosition(Me)
            _hoverCell = New Point(Math.Floor(pos.X / _cellSize), Math.Floor(pos.Y / _cellSize))
            _assetDragging = True
            Dim validation = PlacementValidator?.Invoke(CSng(_hoverCell.X + 0.5), CSng(_hoverCell.Y + 0.5), _map.Layers(_activeLayer).Z)
            ' Copy is offered only where the validator accepts; the feedback shows the refusal or
            ' a placement hint.
            e.Effects = If(String.IsNullOrEmpty(validation), DragDropEffects.Copy, DragDropEffects.None)
            RaiseEvent ToolFeedback(If(validation, "Drop this texture here to place a sprite."))
            e.Handled = True
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnDragLeave(e As DragEventArgs)
        MyBase.OnDragLeave(e)
        _assetDragging = False
        _hoverCell = New Point(-1, -1)
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnDrop(e As DragEventArgs)
        MyBase.OnDrop(e)
        _assetDragging = False
        If e.Data.GetDataPresent("TaldaNex.Texture") AndAlso _map IsNot Nothing AndAlso _activeLayer < _map.Layers.Count Then
            ' The drop point becomes the centre of the cell under the pointer, e.g. x 80 at 32 px
            ' cells gives floor(2.5) + 0.5 = 2.5.
            Dim pos = e.GetPosition(Me)
            RaiseEvent AssetDropped(CStr(e.Data.GetData("TaldaNex.Texture")),
                                    CSng(Math.Floor(pos.X / _cellSize) + 0.5),
                                    CSng(Math.Floor(pos.Y / _cellSize) + 0.5),
                                    _map.Layers(_activeLayer).Z)
            e.Handled = True
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Resets every gesture flag and the hover; releasing capture here also raises
    ''' OnLostMouseCapture, which clears the same flags again.
    ''' </summary>
    Private Sub CancelGesture()
        _roomDragging = False
        _panning = False
        _assetDragging = False
        _strokeChanged = False
        _hoverCell = New Point(-1, -1)
        If IsMouseCaptured Then ReleaseMouseCapture()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' If capture is lost mid-drag, clearing the flags ends a room drag or pan, and the following
    ''' mouse-up applies no room.
    ''' </summary>
    Protected Overrides Sub OnLostMouseCapture(e As MouseEventArgs)
        MyBase.OnLostMouseCapture(e)
        _roomDragging = False
        _panning = False
        _strokeChanged = False
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        If e.Key = Key.Escape Then
            ' Escape first cancels a gesture in progress, otherwise the tool itself.
            Dim hadGesture = _roomDragging OrElse _panning
            CancelGesture()
            If Not hadGesture Then RaiseEvent CancelToolRequested()
            e.Handled = True
            Return
        End If
        ' R with Alt or Ctrl held is not handled here.
        If e.Key = Key.R AndAlso (Keyboard.Modifiers And (ModifierKeys.Alt Or ModifierKeys.Control)) = ModifierKeys.None Then
            ' Steps are 90 clockwise or 270 (a quarter turn anticlockwise) modulo 360: 270 + 90
            ' becomes 0, and Shift from 0 gives 270.
            BrushRotation = (BrushRotation + If((Keyboard.Modifiers And ModifierKeys.Shift) <> ModifierKeys.None, 270, 90)) Mod 360
            RaiseEvent BrushRotationChanged()
            RaiseEvent ToolFeedback(String.Format("Shape rotation {0}°. R turns clockwise, Shift+R anticlockwise.", BrushRotation))
            InvalidateVisual()
            e.Handled = True
            Return
        End If
        ' Keypad and main-keyboard plus and minus zoom by the same factors as the wheel.
        If e.Key = Key.Add OrElse e.Key = Key.OemPlus Then
            SetZoom(_cellSize * 1.25)
            e.Handled = True
            Return
        End If
        If e.Key = Key.Subtract OrElse e.Key = Key.OemMinus Then
            SetZoom(_cellSize * 0.8)
            e.Handled = True
        End If
    End Sub

    ' ---------- world building ----------
    Public Sub ApplyWorldArea(brush As WorldBrush, x0 As Integer, y0 As Integer, x1 As Integer, y1 As Integer,
                              Optional clearSurface As Boolean = False, Optional rotation As Integer? = Nothing)
        ' Outside a mouse gesture each call starts a new stroke and so gets its own EditStarted.
        If Not IsMouseCaptured Then _strokeChanged = False
        If _map Is Nothing OrElse _activeLayer >= _map.Layers.Count Then Return

        Dim elevation = _map.Layers(_activeLayer).Z
        Dim angle = If(rotation, BrushRotation)
        ' Validate throws on a refused placement before Apply runs, so nothing changes;
        ' ApplyWorldStroke turns that exception into ToolFeedback, while other callers must handle
        ' it.
        WorldBuilding.Validate(_map, elevation, brush, x0, y0, x1, y1, angle)
        ' The callback raises EditStarted at most once per stroke; when Apply reports a change,
        ' the canvas is remeasured and repainted and CellEdited is raised. Clearing a surface
        ' passes empty texture and material paths.
        If WorldBuilding.Apply(_map, elevation, brush, x0, y0, x1, y1, If(clearSurface, "", _texturePath), angle,
                               Sub()
                                   If Not _strokeChanged Then
                                       RaiseEvent EditStarted()
                                       _strokeChanged = True
                                   End If
                               End Sub,
                               If(clearSurface, "", SurfaceMaterialPath)) Then
            InvalidateVisual()
            InvalidateMeasure()
            RaiseEvent CellEdited(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Maps the current world tool and button to a WorldBuilding brush; any exception from
    ''' validation or application becomes a ToolFeedback message.
    ''' </summary>
    Private Sub ApplyWorldStroke(x As Integer, y As Integer, isErasing As Boolean)
        Try
            If WorldTool = WorldBrush.Surface Then
                ' For Surface the erase flag is passed as clearSurface.
                ApplyWorldArea(WorldBrush.Surface, x, y, x, y, isErasing)
                Return
            End If
            If WorldTool = WorldBrush.Ladder Then
                ApplyWorldArea(If(isErasing, WorldBrush.EraseLadder, WorldBrush.Ladder), x, y, x, y)
                Return
            End If
            If WorldTool = WorldBrush.RotateShape Then
                ' The right button turns the shape by 270°, a quarter turn anticlockwise.
                ApplyWorldArea(WorldBrush.RotateShape, x, y, x, y, False, If(isErasing, 270, 90))
                Return
            End If
            ' Erasing with the Wall tool resets the whole active cell directly, skipping cells
            ' that are already empty so they raise neither EditStarted nor CellEdited.
            If isErasing AndAlso WorldTool = WorldBrush.Wall Then
                If _map Is Nothing OrElse x < 0 OrElse y < 0 OrElse x >= _map.Width OrElse y >= _map.Height OrElse _activeLayer >= _map.Layers.Count Then Return
                Dim current = _map.Layers(_activeLayer).GetCell(x, y)
                If current.Primitive = CellPrimitiveType.None AndAlso current.Flags = CellFlags.None AndAlso String.IsNullOrEmpty(current.TexturePath) Then Return
                If Not _strokeChanged Then RaiseEvent EditStarted()
                _strokeChanged = True
                _map.Layers(_activeLayer).SetCell(x, y, New Cell)
                RaiseEvent CellEdited(Me, EventArgs.Empty)
                InvalidateVisual()
            Else
                ' Other tools erase with EraseWalls on the right button and apply themselves on
                ' the left.
                ApplyWorldArea(If(isErasing, WorldBrush.EraseWalls, WorldTool), x, y, x, y)
            End If
        Catch ex As Exception
            RaiseEvent ToolFeedback(ex.Message)
        End Try
    End Sub

    Private Sub PlaceCameraAt(pos As Point)
        If _map Is Nothing Then Return

        ' Pointer pixels become cell units, clamped to the map edges inclusive, so the camera can
        ' sit exactly on the far border.
        Dim camX = CSng(pos.X / _cellSize)
        Dim camY = CSng(pos.Y / _cellSize)
        camX = Math.Max(0F, Math.Min(CSng(_map.Width), camX))
        camY = Math.Max(0F, Math.Min(CSng(_map.Height), camY))

        ' Raised on every placement, so each click is its own undo step.
        RaiseEvent EditStarted()
        If _map.Camera Is Nothing Then _map.Camera = New GridCamera()
        _map.Camera.X = camX
        _map.Camera.Y = camY
        ' The height is half a unit above the active floor, or 0.5 when no valid layer exists.
        _map.Camera.Z = If(_activeLayer < _map.Layers.Count, _map.Layers(_activeLayer).Z, 0) + 0.5F
        Console.WriteLine(String.Format("Camera placed at grid ({0:F1}, {1:F1}, {2:F1})", camX, camY, _map.Camera.Z))
        InvalidateVisual()
        RaiseEvent CameraPlaced(Me, EventArgs.Empty)
    End Sub

    ' ---------- painting ----------
    Private Sub PaintAt(pos As Point)
        If _map Is Nothing Then Return

        ' Example: x 70 at 32 px cells gives floor(2.19) = column 2.
        Dim cellX = CInt(Math.Floor(pos.X / _cellSize))
        Dim cellY = CInt(Math.Floor(pos.Y / _cellSize))
        If cellX < 0 OrElse cellY < 0 OrElse cellX >= _map.Width OrElse cellY >= _map.Height Then Return
        If _activeLayer < 0 OrElse _activeLayer >= _map.Layers.Count Then Return

        ' Get the active layer and the current cell state
        Dim layer = _map.Layers(_activeLayer)
        Dim current = layer.GetCell(cellX, cellY)
        Dim primitive As CellPrimitiveType
        Dim material As Integer
        Dim texturePath As String = Nothing
        ' Flags carry over when painting and are reset only by erasing.
        Dim flags = current.Flags


        ' Determine the new cell state based on the mouse button used
        ' Right button erases to None; otherwise, use the active brush
        If _activeButton = MouseButton.Right Then
            primitive = CellPrimitiveType.None
            material = 0
            texturePath = Nothing
            flags = CellFlags.None
        Else
            primitive = _primitive
            material = _material
            texturePath = _texturePath
        End If

        ' A world material supplies the surface texture itself, so the plain texture path is dropped.
        Dim surfaceMaterial = If(primitive = CellPrimitiveType.None, Nothing, SurfaceMaterialPath)
        If Not String.IsNullOrEmpty(surfaceMaterial) Then texturePath = Nothing

        ' Painted cells take the brush rotation; erased cells reset it.
        Dim paintRotation = If(primitive <> CellPrimitiveType.None, BrushRotation, 0)

        ' Skip the cell if it already holds the same state
        ' (texture path compared ignoring case).
        If current.Primitive = primitive AndAlso current.Material = material AndAlso
           current.Flags = flags AndAlso current.Rotation = paintRotation AndAlso current.SurfaceMaterialPath = surfaceMaterial AndAlso
           String.Equals(current.TexturePath, texturePath, StringComparison.OrdinalIgnoreCase) Then Return

        ' Report the stroke's first edit, then change the cell
        If Not _strokeChanged Then RaiseEvent EditStarted()
        ' Later cells of the same stroke skip EditStarted.
        _strokeChanged = True
        current.Primitive = primitive
        current.Rotation = paintRotation
        current.Material = material
        current.TexturePath = texturePath
        current.SurfaceMaterialPath = surfaceMaterial
        current.Flags = flags

        ' Apply the change and redraw the canvas in the new state
        layer.SetCell(cellX, cellY, current)
        InvalidateVisual()
        RaiseEvent CellEdited(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Repaints after layout changes the canvas size.
    ''' </summary>
    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        InvalidateVisual()
    End Sub

    ' No internal visuals; the canvas paints itself.
    Protected Overrides ReadOnly Property VisualChildrenCount As Integer
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' No child index is valid, since the count is zero.
    ''' </summary>
    Protected Overrides Function GetVisualChild(index As Integer) As Visual
        Throw New ArgumentOutOfRangeException
    End Function

    ''' <summary>
    ''' The desired size is the map in pixels, e.g. 64 × 48 cells at 32 px gives 2048 × 1536, so an
    ''' enclosing ScrollViewer can scroll it; without a map it is a 200 × 200 placeholder.
    ''' </summary>
    Protected Overrides Function MeasureOverride(availableSize As Size) As Size
        If _map Is Nothing Then Return New Size(200, 200)
        Return New Size(_map.Width * _cellSize, _map.Height * _cellSize)
    End Function

    ''' <summary>
    ''' Arranges to the measured size and ignores the offered size.
    ''' </summary>
    Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
        Return MeasureOverride(finalSize)
    End Function

End Class
End Namespace
