' Edits an entity's look (a sprite or a GLB model), its animation settings and an optional
' material override, then passes the result to the save callback when the user applies it.
' ReadAppearance turns the current form state into a new EntityAppearance, and both Apply and the
' live preview use it, so they always see the same values. Edits do not reload the preview
' straight away; they call SchedulePreview, which restarts a 300 ms timer, so one ReloadPreview
' runs after the user stops typing. While fields are being filled in by code,
' _loadingPreviewFields blocks scheduling, so those changes do not loop back into another reload.
' Material and gameplay-clip fields are kept in dictionaries keyed by component property names and
' are read and written through reflection.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports TaldaNex.Engine.Assets
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Editor.Rendering
Imports System.Windows.Threading

Public Class AppearanceWindow
    Inherits Window

    ''' <summary>Mode, asset, and visibility pickers.</summary>
    Private ReadOnly _mode As New ComboBox() With {.ItemsSource = {"Sprite", "3D model"}}

    ''' <summary>
    ''' Editable, so any path can be typed. The mode handler swaps its ItemsSource between the
    ''' texture and model lists, and ReadAppearance trims its text.
    ''' </summary>
    Private ReadOnly _asset As New ComboBox() With {.IsEditable = True}
    ''' <summary>
    ''' When unchecked, ReadAppearance produces neither a sprite sheet nor an AnimationComponent.
    ''' </summary>
    Private ReadOnly _animated As New CheckBox() With {.Content = "Animate this entity"}
    Private ReadOnly _visible As New CheckBox() With {.Content = "Visible (collision and gameplay are unchanged)", .IsChecked = True}
    ''' <summary>
    ''' Sprite-sheet frame layout and per-clip controls.
    ''' </summary>
    ''' <remarks>
    ''' These columns and rows are the frame grid used to slice sprite-sheet assets into frames.
    ''' </remarks>
    Private ReadOnly _columns As New TextBox() With {.Text = "1"}
    Private ReadOnly _rows As New TextBox() With {.Text = "1"}
    ''' <summary>
    ''' Parsed with Single.Parse, so text that is not a number makes ReadAppearance throw.
    ''' </summary>
    Private ReadOnly _size As New TextBox() With {.Text = "1"}
    ''' <summary>
    ''' The range in the label is only a hint; no range check is done here.
    ''' </summary>
    Private ReadOnly _speed As New TextBox() With {.Text = "1"}

    ''' <summary>
    ''' Its list is filled by the preview or by ReadClips, and the typed text is restored after each
    ''' refill.
    ''' </summary>
    Private ReadOnly _defaultClip As New ComboBox() With {.IsEditable = True}
    Private ReadOnly _automatic As New CheckBox() With {.Content = "Use gameplay animations (idle / moving / attack / hurt / death)", .IsChecked = True}
    ''' <summary>
    ''' The grid edits this collection directly; rows the user adds or deletes show up here and
    ''' raise CollectionChanged.
    ''' </summary>
    Private ReadOnly _clips As ObservableCollection(Of SpriteClip)
    ''' <summary>
    ''' Keys are AnimationComponent property names, such as IdleClip, used through reflection to
    ''' read and write the values.
    ''' </summary>
    Private ReadOnly _mappings As New Dictionary(Of String, TextBox)()
    Private ReadOnly _grid As New DataGrid() With {.AutoGenerateColumns = False, .MinHeight = 160, .CanUserAddRows = True, .CanUserDeleteRows = True}
    Private ReadOnly _error As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Foreground = Brushes.Firebrick}
    Private ReadOnly _textures, _models As String()
    Private ReadOnly _vfs As IVirtualFileSystem
    ''' <summary>
    ''' Called only from Apply, and only when ReadAppearance succeeds.
    ''' </summary>
    Private ReadOnly _save As Action(Of EntityAppearance)
    Private ReadOnly _preview As AppearancePreview
    ''' <summary>
    ''' Each SchedulePreview restarts this timer, so a burst of edits gives one reload 300 ms after
    ''' the last one.
    ''' </summary>
    Private ReadOnly _previewReload As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(300)}
    ''' <summary>
    ''' Starts True so handlers fired while the constructor sets initial values do nothing. The
    ''' constructor clears it at its end.
    ''' </summary>
    Private _loadingPreviewFields As Boolean = True
    ''' <summary>
    ''' Asset path and default clip of the last load that succeeded. They let ReloadPreview tell the
    ''' preview whether it can keep its current session.
    ''' </summary>
    Private _previewAsset, _previewDefault As String
    Private ReadOnly _materialEnabled As New CheckBox() With {.Content = "Override material"}
    ''' <summary>
    ''' Per-entity material controls.
    ''' </summary>
    Private ReadOnly _materialShading As New ComboBox() With {.ItemsSource = [Enum].GetValues(Of MaterialShading)()}

    ''' <summary>
    ''' Keyed by MaterialComponent property name, for example Roughness, and parsed back as Single
    ''' in ReadMaterial.
    ''' </summary>
    Private ReadOnly _materialNumbers As New Dictionary(Of String, TextBox)()
    Private ReadOnly _materialPaths As New Dictionary(Of String, ComboBox)()

    Public Sub New(data As EntityAppearance, textures As String(), models As String(),
                   vfs As IVirtualFileSystem, save As Action(Of EntityAppearance),
                   Optional transform As TransformComponent = Nothing, Optional enemy As EnemyComponent = Nothing)
        ' A window built in code has no name scope of its own; this one lets the RegisterName
        ' calls below make the controls findable by name.
        NameScope.SetNameScope(Me, New NameScope())
        Title = "Entity appearance and animation"
        Width = 1240 : Height = 880 : MinWidth = 1000 : MinHeight = 650
        _textures = textures : _models = models : _vfs = vfs : _save = save
        _preview = New AppearancePreview(vfs, transform, enemy)
        RegisterName(NameOf(AppearancePreview), _preview)
        ' With no sheet, the grid starts with one default clip row, so there is always a row to
        ' edit.
        Dim initialClips As List(Of SpriteClip) = data.Sheet?.Clips
        If initialClips Is Nothing Then initialClips = New List(Of SpriteClip) From {New SpriteClip()}
        _clips = New ObservableCollection(Of SpriteClip)(initialClips)

        Dim root As New DockPanel With {.Margin = New Thickness(12)}
        Dim actions As New StackPanel()
        actions.Children.Add(_error)
        Dim apply As New Button() With {.Content = "Apply appearance", .Padding = New Thickness(12, 6, 12, 6),
                .HorizontalAlignment = HorizontalAlignment.Right}
        RegisterName("ApplyAppearanceButton", apply)
        AddHandler apply.Click,
            Sub()
                Try
                    ' Commits any pending cell edit, then the row edit. A False result means a
                    ' binding rejected the input, for example letters in FrameCount, so Apply
                    ' stops.
                    If Not _grid.CommitEdit(DataGridEditingUnit.Cell, True) OrElse
                                Not _grid.CommitEdit(DataGridEditingUnit.Row, True) Then
                        Throw New InvalidDataException("Correct invalid sprite-clip fields before applying.")
                    End If

                    ' Parse errors from ReadAppearance or ReadMaterial fall to the Catch and show
                    ' in _error. The window closes only after the save callback returns.
                    _save.Invoke(ReadAppearance())
                    Close()
                Catch ex As Exception
                    _error.Text = ex.Message
                End Try
            End Sub
        actions.Children.Add(apply)
        DockPanel.SetDock(actions, Dock.Bottom)
        root.Children.Add(actions)

        Dim form As New StackPanel()
        form.Children.Add(New TextBlock() With {.Text = "Choose a sprite sheet or self-contained GLB model. Models use their authored origin at the entity's feet and the entity's rotation/scale. Appearance does not change collision dimensions or AI.",
                                                .TextWrapping = TextWrapping.Wrap})
        Field(form, "RenderMode", "Render as", _mode)
        Field(form, "AppearanceAsset", "Project asset (import textures/models through File)", _asset)
        form.Children.Add(_visible)
        RegisterName("AppearanceVisible", _visible)
        Field(form, "SpriteSize", "Sprite size (enemy dimensions come from its gameplay body)", _size)
        BuildMaterialFields(form, data.Material)
        form.Children.Add(_animated)
        RegisterName("EnableAnimation", _animated)
        Field(form, "SheetColumns", "Sprite-sheet columns (frames run left to right, then down)", _columns)
        Field(form, "SheetRows", "Sprite-sheet rows", _rows)
        ' Each header doubles as the SpriteClip property path. LostFocus updating means a value
        ' reaches the clip only when the cell is left or committed.
        For Each header As String In {"Name", "FirstFrame", "FrameCount", "FramesPerSecond"}
            _grid.Columns.Add(New DataGridTextColumn() With {.Header = header,
                     .Binding = New Binding(header) With {.UpdateSourceTrigger = UpdateSourceTrigger.LostFocus}})
        Next

        _grid.Columns.Add(New DataGridCheckBoxColumn() With {.Header = "Loop", .Binding = New Binding(NameOf(SpriteClip.[Loop]))})
        _grid.ItemsSource = _clips
        RegisterName("SpriteClips", _grid)
        form.Children.Add(_grid)
        form.Children.Add(New TextBlock() With {.Text = "Sprite frame indices start at 0. For models, clips are read from the GLB (skeletal, node and morph animation).",
                                                .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 6, 0, 6)})
        Dim readClipsButton As New Button() With {.Content = "Read available clips", .HorizontalAlignment = HorizontalAlignment.Left}
        RegisterName("ReadClipsButton", readClipsButton)
        form.Children.Add(readClipsButton)
        AddHandler readClipsButton.Click, Sub() ReadClips()
        Field(form, "DefaultClip", "Default clip (blank = first available)", _defaultClip)
        Field(form, "AnimationSpeed", "Playback speed (0.01-16)", _speed)
        form.Children.Add(_automatic)
        RegisterName("AutomaticAnimation", _automatic)

        ' When the entity has no animation, defaults fill the fields, but _animated stays
        ' unchecked, so nothing is saved unless the user turns it on.
        Dim animation As AnimationComponent = If(data.Animation, New AnimationComponent())
        For Each name As String In {NameOf(AnimationComponent.IdleClip), NameOf(AnimationComponent.MoveClip),
                                    NameOf(AnimationComponent.AttackClip), NameOf(AnimationComponent.HurtClip),
                                    NameOf(AnimationComponent.DeathClip)}
            Dim box As New TextBox() With {.Text = CStr(GetType(AnimationComponent).GetProperty(name).GetValue(animation))}
            _mappings(name) = box
            ' The label comes from the property name, so IdleClip is shown as "Idle animation".
            Field(form, name, name.Replace("Clip", " animation"), box)
        Next

        form.Children.Add(New TextBlock() With {.Text = "Missing gameplay clips fall back to the default. Explicit Lua/visual playback overrides automatic selection until Reset animation. The live preview uses these fields without applying them to the level.",
                                                .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)})
        Dim layout As New Grid()
        layout.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(440), .MinWidth = 360})
        layout.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(5)})
        layout.ColumnDefinitions.Add(
                New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star), .MinWidth = 350})
        layout.Children.Add(New ScrollViewer() With {.Content = form, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Dim splitter As New GridSplitter() With {.Width = 5,
                .HorizontalAlignment = HorizontalAlignment.Stretch, .VerticalAlignment = VerticalAlignment.Stretch}
        Grid.SetColumn(splitter, 1)
        layout.Children.Add(splitter)
        Grid.SetColumn(_preview, 2)
        layout.Children.Add(_preview)
        root.Children.Add(layout)
        Content = root
        ' Registered before SelectedIndex is set below, so that assignment runs this handler and
        ' sets the asset list and enabled fields for the first time.
        AddHandler _mode.SelectionChanged,
            Sub()
                ' Index 1 is "3D model". Sprite-only controls are disabled because a model's clips
                ' come from the GLB.
                Dim isModel As Boolean = _mode.SelectedIndex = 1
                _asset.ItemsSource = If(isModel, _models, _textures)
                _grid.IsEnabled = Not isModel
                _columns.IsEnabled = Not isModel
                _rows.IsEnabled = Not isModel
                _size.IsEnabled = Not isModel
            End Sub
        _mode.SelectedIndex = If(data.Mesh Is Nothing, 0, 1)
        _asset.Text = If(data.Mesh Is Nothing, If(data.Sprite?.TexturePath, ""), data.Mesh.ModelPath)
        _columns.Text = If(data.Sheet?.Columns, 1).ToString(CultureInfo.InvariantCulture)
        _rows.Text = If(data.Sheet?.Rows, 1).ToString(CultureInfo.InvariantCulture)
        _size.Text = If(data.Sprite?.Size, 1F).ToString("R", CultureInfo.InvariantCulture)
        _speed.Text = animation.Speed.ToString("R", CultureInfo.InvariantCulture)
        _defaultClip.Text = animation.DefaultClip
        _animated.IsChecked = data.Animation IsNot Nothing
        _automatic.IsChecked = animation.AutoGameplay
        ' Mesh visibility wins, then sprite visibility; with neither, the box stays checked.
        _visible.IsChecked = If(data.Mesh?.Visible, If(data.Sprite?.Visible, True))
        AddHandler _previewReload.Tick, Sub() ReloadPreview()
        ' A manual reload commits grid edits first; if they are invalid, the error goes to the
        ' preview pane instead of reloading.
        AddHandler _preview.ReloadRequested,
            Sub()
                If Not _grid.CommitEdit(DataGridEditingUnit.Cell, True) OrElse
                            Not _grid.CommitEdit(DataGridEditingUnit.Row, True) Then
                    _preview.ShowError("Correct invalid sprite-clip fields before reloading.") : Return
                End If

                ReloadPreview()
            End Sub
        ' One routed handler on the form catches TextChanged from any text box inside it,
        ' including the gameplay-clip and material number boxes.
        form.AddHandler(TextBoxBase.TextChangedEvent, New RoutedEventHandler(Sub() SchedulePreview()))
        AddHandler _mode.SelectionChanged, Sub() SchedulePreview()
        For Each c As CheckBox In {_animated, _visible, _automatic}
            AddHandler c.Checked, Sub() SchedulePreview()
            AddHandler c.Unchecked, Sub() SchedulePreview()
        Next
        ' CellEditEnding fires before the edited value is committed, so scheduling is queued on
        ' the dispatcher to run after the edit lands.
        AddHandler _grid.CellEditEnding, Sub() Dispatcher.BeginInvoke(New Action(AddressOf SchedulePreview))
        AddHandler _clips.CollectionChanged, Sub() SchedulePreview()
        ' The first preview runs here, because SchedulePreview ignores calls until the window is
        ' loaded.
        AddHandler Loaded, Sub() ReloadPreview()
        AddHandler Closed,
            Sub()
                _previewReload.Stop()
                _preview.Dispose()
            End Sub
        ' From here on, user edits schedule preview reloads.
        _loadingPreviewFields = False
    End Sub

    Private Sub SchedulePreview()
        If _loadingPreviewFields OrElse Not IsLoaded Then Return
        ' Stop then Start restarts the countdown, so only the last change in a burst triggers a
        ' reload.
        _previewReload.Stop() : _previewReload.Start()
    End Sub

    Private Sub ReloadPreview()
        ' Setting the default-clip list and text below raises TextChanged; the flag stops that
        ' from scheduling another reload.
        _previewReload.Stop() : _loadingPreviewFields = True
        Try

            Dim appearance As EntityAppearance = ReadAppearance()
            Dim asset As String = If(appearance.Mesh?.ModelPath, appearance.Sprite?.TexturePath)
            Dim defaultClip As String = If(appearance.Animation?.DefaultClip, "")
            ' Passes True when the asset and default clip match the last good load. For example, a
            ' tint-only edit keeps the same asset and passes True. The clip list is refreshed only
            ' when LoadAppearance returns True.
            If _preview.LoadAppearance(appearance, String.Equals(asset, _previewAsset, StringComparison.Ordinal) AndAlso defaultClip = _previewDefault) Then
                Dim selectedDefault As String = _defaultClip.Text
                ' Replacing ItemsSource can change the combo's text, so the user's choice is saved
                ' first and then restored.
                _defaultClip.ItemsSource = _preview.Session.Clips : _defaultClip.Text = selectedDefault
                _previewAsset = asset : _previewDefault = defaultClip
            End If
        Catch ex As Exception
            ' Invalid fields during live editing show in the preview pane, not in the Apply error
            ' line.
            _preview.ShowError(ex.Message)
        Finally
            _loadingPreviewFields = False
        End Try
    End Sub

    ''' <summary>
    ''' Adds a label and control to the panel and registers the control under the given name.
    ''' </summary>
    Private Sub Field(panel As StackPanel, name As String, label As String, control As Control)
        panel.Children.Add(New TextBlock() With {.Text = label, .Margin = New Thickness(0, 9, 0, 2)})
        control.Margin = New Thickness(0, 2, 0, 4)
        panel.Children.Add(control)
        RegisterName(name, control)
    End Sub

    ''' <summary>
    ''' Fills the default-clip list: in model mode from the clips in the GLB, opened through the
    ''' VFS; otherwise from the grid's clip names. Pending grid edits are not committed first.
    ''' </summary>
    Private Sub ReadClips()
        _loadingPreviewFields = True

        Try
            Dim defaultClip As String = _defaultClip.Text
            If _mode.SelectedIndex = 1 Then
                Using stream As Stream = _vfs.OpenRead(_asset.Text)
                    Dim model As New EntityModel(stream, _asset.Text)
                    _defaultClip.ItemsSource = model.Clips.Keys.ToArray()
                End Using
            Else
                _defaultClip.ItemsSource = _clips.Select(Function(clip) clip.Name).ToArray()
            End If

            ' The typed default clip is restored after the list changes; a successful read clears
            ' any earlier error.
            _defaultClip.Text = defaultClip : _error.Text = ""
        Catch ex As Exception
            _error.Text = ex.Message
        Finally
            _loadingPreviewFields = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new EntityAppearance with exactly one of Mesh or Sprite, based on the mode.
    ''' Single.Parse and Integer.Parse throw on text that is not a number, and the callers catch
    ''' this. Example: sprite mode, animated, columns "4", rows "2" gives a Sprite, a 4x2 Sheet
    ''' holding the grid's clips, and an Animation.
    ''' </summary>
    Private Function ReadAppearance() As EntityAppearance
        Dim data As New EntityAppearance()
        If _mode.SelectedIndex = 1 Then
            ' Size, sheet and grid values are ignored in model mode even if they are filled in.
            data.Mesh = New MeshComponent() With {.ModelPath = _asset.Text.Trim(), .Visible = _visible.IsChecked}
        Else
            data.Sprite = New SpriteComponent() With {.TexturePath = _asset.Text.Trim(),
                    .Size = Single.Parse(_size.Text, CultureInfo.InvariantCulture), .Visible = _visible.IsChecked}
            ' Only sprites have a sheet; models read their own clip list from the GLB.
            If _animated.IsChecked Then _
                data.Sheet = New SpriteAnimationComponent() With {.Columns = Integer.Parse(_columns.Text, CultureInfo.InvariantCulture),
                        .Rows = Integer.Parse(_rows.Text, CultureInfo.InvariantCulture), .Clips = _clips.ToList()}
        End If

        ' Animation settings apply to both modes; only the clip source differs.
        If _animated.IsChecked Then
            data.Animation = New AnimationComponent() With {.DefaultClip = _defaultClip.Text,
                    .Speed = Single.Parse(_speed.Text, CultureInfo.InvariantCulture), .AutoGameplay = _automatic.IsChecked}
            For Each pair As KeyValuePair(Of String, TextBox) In _mappings
                ' Copies each mapping box's text into the matching clip property.
                GetType(AnimationComponent).GetProperty(pair.Key).SetValue(data.Animation, pair.Value.Text)
            Next
        End If

        ' The material is read in both modes, and it is Nothing when the override is off.
        data.Material = ReadMaterial()
        Return data
    End Function

    ''' <summary>
    ''' Builds the material controls inside an Expander from the entity's material, or from defaults
    ''' when it has none.
    ''' </summary>
    Private Sub BuildMaterialFields(parent As StackPanel, source As MaterialComponent)
        Dim material As MaterialComponent = If(source, New MaterialComponent())
        Dim fields As New StackPanel()
        Dim body As New StackPanel()
        ' Opens the section only when the entity already has a material.
        parent.Children.Add(New Expander() With {.Header = "Material", .Content = body,
                .IsExpanded = source IsNot Nothing, .Margin = New Thickness(0, 12, 0, 6)})
        body.Children.Add(_materialEnabled)
        RegisterName("MaterialEnabled", _materialEnabled)
        Field(fields, "MaterialShading", "Shading", _materialShading)
        _materialShading.SelectedItem = material.Shading
        fields.Children.Add(New TextBlock() With {.TextWrapping = TextWrapping.Wrap,
                .Text = "Blank base texture keeps the sprite or embedded model texture. " &
                    "Overrides apply to every model part. Maps use UV0; textures repeat. " &
                    "PBR uses fixed preview lighting."})
        For Each texture As (Name As String, Hint As String) In {
            ("TexturePath", "Base texture override"), ("NormalPath", "PBR normal map (RGB, +Y)"),
            ("MetallicRoughnessPath", "PBR roughness (green) / metallic (blue) map"),
            ("OcclusionPath", "PBR ambient occlusion map (red)")}
            ' The leading empty entry lets the user clear an override from the dropdown. Initial
            ' text is read by reflection from the property of the same name.
            Dim box As New ComboBox() With {.IsEditable = True,
                    .ItemsSource = {""}.Concat(_textures).ToArray(), .Text = CStr(GetType(MaterialComponent).GetProperty(texture.Name).GetValue(material))}
            _materialPaths(texture.Name) = box
            Field(fields, "Material" & texture.Name, texture.Hint, box)
            ' Covers choices from the dropdown; typed text is caught by the form-wide TextChanged
            ' handler.
            AddHandler box.SelectionChanged, Sub() SchedulePreview()
        Next

        For Each item As (Name As String, Hint As String) In {
            ("Red", "Tint red (0-1)"), ("Green", "Tint green (0-1)"), ("Blue", "Tint blue (0-1)"),
            ("Alpha", "Alpha multiplier (0-1)"), ("AlphaCutoff", "Alpha cutout threshold (0-1)"),
            ("Metallic", "PBR metallic (0-1)"), ("Roughness", "PBR roughness (0-1)"),
            ("NormalStrength", "PBR normal strength (0-4)"),
            ("OcclusionStrength", "PBR occlusion strength (0-1)"),
            ("ScaleU", "UV scale U (0.001-256)"), ("ScaleV", "UV scale V (0.001-256)"),
            ("OffsetU", "UV offset U (-1024 to 1024)"), ("OffsetV", "UV offset V (-1024 to 1024)"),
            ("ScrollU", "Scroll U (repeats / second, -64 to 64)"),
            ("ScrollV", "Scroll V (repeats / second, -64 to 64)")}
            ' Shows the value in round-trip "R" format, so saving without an edit parses back the
            ' same Single.
            Dim box As New TextBox() With {.Text = CSng(GetType(MaterialComponent).GetProperty(item.Name).GetValue(material)).ToString("R", CultureInfo.InvariantCulture)}
            _materialNumbers(item.Name) = box
            Field(fields, "Material" & item.Name, item.Hint, box)
        Next

        fields.Children.Add(New TextBlock() With {.TextWrapping = TextWrapping.Wrap,
                .Text = "UV motion uses preview Play/Pause/Stop and the game simulation clock. " &
                    "UV transforms cover the whole texture, including sprite sheets. PBR maps are ignored by Unlit and Lambert."})
        ' The fields stay disabled until the override box is checked; the handlers below keep them
        ' in step.
        body.Children.Add(fields) : _materialEnabled.IsChecked = source IsNot Nothing : fields.IsEnabled = source IsNot Nothing
        AddHandler _materialShading.SelectionChanged, Sub() SchedulePreview()
        AddHandler _materialEnabled.Checked, Sub()
                                                 fields.IsEnabled = True
                                                 SchedulePreview()
                                             End Sub
        AddHandler _materialEnabled.Unchecked, Sub()
                                                   fields.IsEnabled = False
                                                   SchedulePreview()
                                               End Sub
    End Sub

    Private Function ReadMaterial() As MaterialComponent
        ' Nothing here means no override: the sprite or embedded model look is used.
        If Not _materialEnabled.IsChecked Then Return Nothing
        ' Shading comes from the enum item selected in the combo.
        Dim material As New MaterialComponent() With {.Shading = CType(_materialShading.SelectedItem, MaterialShading)}
        For Each path In _materialPaths
            ' Path boxes are saved trimmed, so a blank box gives an empty string.
            GetType(MaterialComponent).GetProperty(path.Key).SetValue(material, path.Value.Text.Trim())
        Next

        For Each item In _materialNumbers
            Dim value As Single
            ' Float style with invariant culture accepts "0.5" and "1e-3" but rejects "0,5",
            ' because thousands and decimal commas are not allowed. The error names the field key.
            If Not Single.TryParse(item.Value.Text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then _
                Throw New InvalidDataException("Material " & item.Key & " must be a number.")

            GetType(MaterialComponent).GetProperty(item.Key).SetValue(material, value)
        Next

        material.Validate() : Return material
    End Function

End Class
