' Edits a world material asset in a dialog built in code, with a name, a shading mode, four
' texture path boxes and thirteen numeric fields, each read back into a MaterialComponent by
' reflection on property names. Any edit restarts a 250 ms timer; when it fires, the form is
' parsed and validated and a small fixed grid of shapes is re-rendered through the DX12 host, with
' every cell pointing at one preview material path. A second timer copies material errors reported
' by the host into the error text. Saving parses and validates the same way, passes the asset to
' the caller's callback and closes; any failure shows as text instead.
Imports System.Globalization, System.IO, System.Windows
Imports System.Windows.Controls, System.Windows.Controls.Primitives, System.Windows.Media, System.Windows.Threading
Imports TaldaNex.Editor.Rendering
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Runtime, TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid

Public Class WorldMaterialWindow : Inherits Window
    ''' <summary>
    ''' The keys of _numbers and _paths are MaterialComponent property names, because ReadAsset and
    ''' RefreshPreview look up each property by its key.
    ''' </summary>
    Private ReadOnly _name As New TextBox,
        _shading As New ComboBox With {
            .ItemsSource = [Enum].GetValues(Of MaterialShading)()
        },
        _numbers As New Dictionary(Of String, TextBox),
        _paths As New Dictionary(Of String, ComboBox),
        _error As New TextBlock With {
            .Foreground = Brushes.Firebrick,
            .TextWrapping = TextWrapping.Wrap
        },
        _view As Dx12HwndHost,
        _vfs As IVirtualFileSystem,
        _reload As New DispatcherTimer With {
            .Interval = TimeSpan.FromMilliseconds(250)
        },
        _diagnostics As New DispatcherTimer With {
            .Interval = TimeSpan.FromMilliseconds(250)
        },
        _map As New GridMap(6, 6)
    ''' <summary>
    ''' Yaw and pitch are in degrees and distance is in grid units; the preview starts 40 degrees
    ''' above the horizontal and 7 units from its centre.
    ''' </summary>
    Private _previewYaw As Single, _previewPitch As Single = 40, _previewDistance As Single = 7
    ''' <summary>
    ''' Every preview cell uses this key, and it is the only entry in the material dictionary given
    ''' to SetGridPreview, so all preview geometry shows the settings being edited.
    ''' </summary>
    Private Const PreviewPath = "proj:/__preview.crmaterial"

    Public ReadOnly Property RenderHost As Dx12HwndHost
        Get
            Return _view
        End Get
    End Property
    Public ReadOnly Property ErrorText As String
        Get
            Return _error.Text
        End Get
    End Property

    Public Sub New(asset As WorldMaterialAsset, textures As String(),
                   vfs As IVirtualFileSystem, save As Action(Of WorldMaterialAsset))
        ' RegisterName needs a name scope on this window, which is built entirely in code.
        NameScope.SetNameScope(Me, New NameScope)
        Title = "World material"
        Width = 1100
        Height = 800
        MinWidth = 850
        MinHeight = 550
        _vfs = vfs
        _view = New Dx12HwndHost(True, vfs)
        Dim root As New DockPanel With {.Margin = New Thickness(12)}, footer As New StackPanel()
        footer.Children.Add(_error)
        Dim saveButton As New Button With {
            .Content = "Save material",
            .Padding = New Thickness(12, 6, 12, 6),
            .HorizontalAlignment = HorizontalAlignment.Right
        }
        RegisterName("SaveWorldMaterial", saveButton)
        ' Save calls the callback only when both ReadAsset and ValidatePaths succeed; on any
        ' exception its message is shown and the window stays open.
        AddHandler saveButton.Click, Sub()
                                         Try
                                             Dim next_ = ReadAsset()
                                             MaterialAssets.ValidatePaths(_vfs, next_.Settings.Paths())
                                             save(next_)
                                             Close()
                                         Catch ex As Exception
                                             _error.Text = ex.Message
                                         End Try
                                     End Sub
        footer.Children.Add(saveButton)
        DockPanel.SetDock(footer, Dock.Bottom)
        root.Children.Add(footer)
        Dim controls As New StackPanel()
        controls.Children.Add(New TextBlock With {
            .Text = "Reusable surface material for floors, walls and shapes. Saving updates every surface using this asset. Import texture maps through File → Import Texture. PBR uses fixed lighting.",
            .TextWrapping = TextWrapping.Wrap
        })
        _name.Text = asset.Name
        Field(controls, "WorldMaterialName", "Name", _name)
        _shading.SelectedItem = asset.Settings.Shading
        Field(controls, "MaterialShading", "Shading", _shading)
        ' Each tuple pairs a MaterialComponent property name with its label; the current value is
        ' read by reflection, and CStr turns a Nothing path into an empty string.
        For Each item In {("TexturePath", "Base texture (blank = white)"),
                ("NormalPath", "Normal map (RGB, +Y)"),
                ("MetallicRoughnessPath", "Roughness (green) / metallic (blue) map"),
                ("OcclusionPath", "Ambient occlusion map (red)")}
            Dim box As New ComboBox With {.IsEditable = True}
            ' The blank first entry lets the user clear a slot, which the label describes as white
            ' for the base texture.
            box.ItemsSource = {""}.Concat(textures).ToArray()
            box.Text = CStr(GetType(MaterialComponent).GetProperty(item.Item1).GetValue(asset.Settings))
            Dim input = box
            _paths(item.Item1) = input
            Field(controls, "Material" & item.Item1, item.Item2, input)
            AddHandler input.SelectionChanged, Sub() SchedulePreview()
        Next
        controls.Children.Add(New TextBlock With {
            .Text = "A packed ORM image can be used in both map slots. Metallic and roughness factors multiply the maps; use 1 for both to retain the authored values.",
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 8, 0, 0)
        })
        ' The ranges in these labels are only text here; any enforcement happens in
        ' WorldMaterialAssets.Validate, which ReadAsset calls.
        For Each item In {
                ("Red", "Tint red (0–1)"),
                ("Green", "Tint green (0–1)"),
                ("Blue", "Tint blue (0–1)"),
                ("Alpha", "Alpha (0–1)"),
                ("AlphaCutoff", "Alpha cutout (0–1)"),
                ("Metallic", "Metallic (0–1)"),
                ("Roughness", "Roughness (0–1)"),
                ("NormalStrength", "Normal strength (0–4)"),
                ("OcclusionStrength", "Occlusion strength (0–1)"),
                ("ScaleU", "UV scale U"),
                ("ScaleV", "UV scale V"),
                ("OffsetU", "UV offset U"),
                ("OffsetV", "UV offset V")
            }
            ' The "R" format with invariant culture writes text that ReadAsset's invariant-culture
            ' TryParse reads back to the same Single, whatever the user's regional settings.
            Dim input As New TextBox With {
                .Text = CSng(GetType(MaterialComponent).GetProperty(item.Item1).GetValue(asset.Settings)) _
                    .ToString("R", CultureInfo.InvariantCulture)
            }
            _numbers(item.Item1) = input
            Field(controls, "Material" & item.Item1, item.Item2, input)
        Next
        Dim layout As New Grid
        layout.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(370)})
        layout.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        layout.Children.Add(New ScrollViewer With {
            .Content = controls,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        })
        Dim previewPanel As New DockPanel With {.Margin = New Thickness(12, 0, 0, 0)}
        Dim tip As New TextBlock With {
            .Text = "Live world geometry preview · right-drag to orbit · wheel to zoom",
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(4)
        }
        DockPanel.SetDock(tip, Dock.Bottom)
        previewPanel.Children.Add(tip)
        previewPanel.Children.Add(_view)
        Grid.SetColumn(previewPanel, 1)
        layout.Children.Add(previewPanel)
        root.Children.Add(layout)
        Content = root
        ' The floor layer fills cells 1 to 4 on both axes of the 6 by 6 map, leaving a one-cell
        ' border, and the shapes layer puts a cube, column, wedge and angled wall on the four
        ' middle cells.
        Dim floor = _map.AddLayer("Floor"), shapes = _map.AddLayer("Shapes")
        For z = 1 To 4
            For x = 1 To 4
                floor.SetCell(x, z, New Cell With {
                    .Primitive = CellPrimitiveType.Cube,
                    .SurfaceMaterialPath = PreviewPath
                })
            Next
        Next
        shapes.SetCell(2, 2, New Cell With {.Primitive = CellPrimitiveType.Cube, .SurfaceMaterialPath = PreviewPath})
        shapes.SetCell(3, 2, New Cell With {.Primitive = CellPrimitiveType.Column, .SurfaceMaterialPath = PreviewPath})
        shapes.SetCell(2, 3, New Cell With {.Primitive = CellPrimitiveType.Wedge, .SurfaceMaterialPath = PreviewPath})
        shapes.SetCell(3, 3, New Cell With {.Primitive = CellPrimitiveType.AngledWall, .SurfaceMaterialPath = PreviewPath})
        UpdatePreviewCamera()
        AddHandler _view.InitializationFailed, Sub(message) _error.Text = message
        ' Each unit of drag turns the view by 0.25 degrees; pitch is clamped to 5–85, so a
        ' vertical drag of 40 from 40 gives 30, and the camera never reaches the horizon or looks
        ' straight down.
        AddHandler _view.PreviewOrbit, Sub(horizontal, vertical)
                                           _previewYaw -= horizontal * 0.25F
                                           _previewPitch = Math.Clamp(_previewPitch - vertical * 0.25F, 5, 85)
                                           UpdatePreviewCamera()
                                       End Sub
        ' Each notch multiplies distance by 0.85, so two notches from 7 give 7 × 0.7225 ≈ 5.06;
        ' negative notches move the camera away, and the result is clamped to 3–20.
        AddHandler _view.PreviewZoom, Sub(notches)
                                          _previewDistance = Math.Clamp(_previewDistance * CSng(Math.Pow(0.85, notches)), 3, 20)
                                          UpdatePreviewCamera()
                                      End Sub
        AddHandler _reload.Tick, Sub() RefreshPreview()
        ' TextChanged bubbles up from every text box in the panel, including the text part of the
        ' editable path boxes, so typing anywhere restarts the preview timer.
        controls.AddHandler(TextBoxBase.TextChangedEvent, New RoutedEventHandler(
            Sub() SchedulePreview()))
        AddHandler _shading.SelectionChanged, Sub() SchedulePreview()
        ' A non-empty host error replaces the shown text, but an empty one leaves it alone, so
        ' parse errors from RefreshPreview are not cleared by this poll.
        AddHandler _diagnostics.Tick, Sub()
                                          If _view.WorldMaterialError <> "" Then _error.Text = _view.WorldMaterialError
                                      End Sub
        ' SchedulePreview ignores edits until the window has loaded, so the first render happens
        ' here.
        AddHandler Loaded, Sub()
                               RefreshPreview()
                               _diagnostics.Start()
                           End Sub
        AddHandler Closed, Sub()
                               _reload.Stop()
                               _diagnostics.Stop()
                           End Sub
    End Sub
    Private Sub UpdatePreviewCamera()
        ' The camera orbits the point (3, 3, 1) at the centre of the map: for yaw 0, pitch 40 and
        ' distance 7, the three position values are 3, 3 − 0.766 × 7 ≈ −2.36 and 1 + 0.643 × 7 ≈
        ' 5.50, and the pitch is passed negated.
        Dim yaw = _previewYaw * Math.PI / 180R, pitch = _previewPitch * Math.PI / 180R
        _map.Camera = New GridCamera(3 - CSng(Math.Sin(yaw) * Math.Cos(pitch)) * _previewDistance,
                                     3 - CSng(Math.Cos(yaw) * Math.Cos(pitch)) * _previewDistance,
                                     1 + CSng(Math.Sin(pitch)) * _previewDistance,
                                     _previewYaw, -_previewPitch)
        _view.UpdateGridCamera(_map.Camera)
    End Sub
    ''' <summary>
    ''' Each input gets a label above it and a registered name, so it can be found by name after
    ''' construction.
    ''' </summary>
    Private Sub Field(panel As StackPanel, elementName As String, label As String, input As Control)
        panel.Children.Add(New TextBlock With {.Text = label, .Margin = New Thickness(0, 8, 0, 2)})
        panel.Children.Add(input)
        RegisterName(elementName, input)
    End Sub

    ''' <summary>
    ''' A new asset is built on every call; paths are trimmed and stored as typed, and numbers
    ''' accept only invariant-culture float text, so "0,5" fails.
    ''' </summary>
    Public Function ReadAsset() As WorldMaterialAsset
        Dim result As New WorldMaterialAsset With {
            .Name = _name.Text.Trim(),
            .Settings = New MaterialComponent With {.Shading = CType(_shading.SelectedItem, MaterialShading)}
        }
        For Each pathInput In _paths
            GetType(MaterialComponent).GetProperty(pathInput.Key).SetValue(result.Settings, pathInput.Value.Text.Trim())
        Next
        For Each numberInput In _numbers
            Dim value As Single
            ' The first field that does not parse stops the read and raises an error that names
            ' its property.
            If Not Single.TryParse(numberInput.Value.Text, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then _
                Throw New InvalidDataException(numberInput.Key & " must be a number.")
            GetType(MaterialComponent).GetProperty(numberInput.Key).SetValue(result.Settings, value)
        Next
        ' Validation runs after every field has been set, so a range error about one field comes
        ' only after all fields have parsed.
        WorldMaterialAssets.Validate(result)
        Return result
    End Function
    ''' <summary>
    ''' Stopping and then starting the timer pushes its tick back to 250 ms after the most recent
    ''' edit, so a burst of typing gives one refresh.
    ''' </summary>
    Private Sub SchedulePreview()
        If IsLoaded Then
            _reload.Stop()
            _reload.Start()
        End If
    End Sub
    ''' <summary>
    ''' Stopping the timer first means a direct call also cancels a pending tick, so each refresh is
    ''' followed by at most one more.
    ''' </summary>
    Public Sub RefreshPreview()
        _reload.Stop()
        Try
            Dim asset = ReadAsset()
            MaterialAssets.ValidatePaths(_vfs, asset.Settings.Paths())
            _view.SetGridPreview(_map, New Dictionary(Of String, MaterialComponent) From {
                {PreviewPath, asset.Settings}
            })
            ' Clearing the text only after a successful render keeps the last error visible while
            ' the form is still invalid.
            _error.Text = ""
        Catch ex As Exception
            _error.Text = ex.Message
        End Try
    End Sub
End Class
