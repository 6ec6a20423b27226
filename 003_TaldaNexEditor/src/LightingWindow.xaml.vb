' Builds a WPF lighting dialog in code by reflecting over the public properties of
' LightingSettingsComponent and creating one checkbox, combo box or text box per property, kept in
' _fields under the property name. ReadSettings walks the same property list back, converts each
' control's contents into a fresh component and validates it. Both buttons pass that component to
' the caller's apply callback. The bake button then awaits the caller's bake function and reports
' a summary in the shared status line. ReadSettings relies on the constructor having filled
' _fields for every property, so it only works on a fully constructed window.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Rendering.Lighting

''' <summary>
''' Editor form for the single <see cref="LightingSettingsComponent"/>. It writes
''' only through the supplied callback so every edit retains Undo/Redo semantics.
''' </summary>
Public Class LightingWindow
    Inherits Window

    ''' <summary>
    ''' Holds one editor per public property, keyed by property name. ReadSettings and the import
    ''' handler cast entries back to CheckBox, ComboBox or TextBox, so the control type chosen in
    ''' the constructor must match the type rules ReadSettings uses.
    ''' </summary>
    Private ReadOnly _fields As New Dictionary(Of String, Control)()
    ''' <summary>
    ''' Shared status line. Failures from apply, bake, import and validation are shown here instead
    ''' of in message boxes, so the window stays open for correction.
    ''' </summary>
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}

    ''' <summary>
    ''' Exposes the current status message read-only, so code outside the window can see the outcome
    ''' of the last action.
    ''' </summary>
    Public ReadOnly Property StatusText As String
        Get
            Return _status.Text
        End Get
    End Property

    ''' <summary>
    ''' The source component is only read to seed the controls, and apply always receives a newly
    ''' built component. The import button appears only when importEnvironment is supplied, and
    ''' rayStatus is shown only when it is non-empty.
    ''' </summary>
    Public Sub New(source As LightingSettingsComponent,
                   apply As Action(Of LightingSettingsComponent),
                   bake As Func(Of Task(Of ProbeGrid)),
                   Optional rayStatus As String = Nothing,
                   Optional importEnvironment As Func(Of String) = Nothing)
        ' RegisterName needs a name scope on this element or an ancestor. A window built without
        ' XAML has none, so one is attached before any control is registered.
        NameScope.SetNameScope(Me, New NameScope())
        Title = "Level lighting and post-processing"
        Width = 620
        Height = 850
        MinWidth = 480
        MinHeight = 500

        Dim rootPanel As New DockPanel() With {.Margin = New Thickness(12)}
        Dim footer As New StackPanel()
        footer.Children.Add(_status)
        Dim buttons As New WrapPanel()
        Dim applyButton As New Button() With {.Content = "Apply lighting", .Margin = New Thickness(4), .Padding = New Thickness(12, 5, 12, 5)}
        Dim bakeButton As New Button() With {.Content = "Apply and bake preview", .Margin = New Thickness(4), .Padding = New Thickness(12, 5, 12, 5)}
        RegisterName("ApplyLighting", applyButton)
        RegisterName("BakeLightingPreview", bakeButton)
        ' The window closes only when both ReadSettings and apply succeed. An invalid number or a
        ' failed Validate leaves the window open and shows the message instead.
        AddHandler applyButton.Click, Sub()
                                          Try
                                              apply(ReadSettings())
                                              Close()
                                          Catch ex As Exception
                                              _status.Text = ex.Message
                                          End Try
                                      End Sub
        ' Settings are applied before baking, so the bake sees the committed values. Both buttons
        ' are disabled during the await so that no second apply or bake can start. The Finally
        ' block re-enables them after success, cancellation or error.
        AddHandler bakeButton.Click, Async Sub()
                                         Try
                                             apply(ReadSettings())
                                             bakeButton.IsEnabled = False
                                             applyButton.IsEnabled = False
                                             _status.Text = "Baking indirect lighting preview…"
                                             ' In a WPF click handler the await resumes on the UI
                                             ' thread, so the status text and buttons can be
                                             ' updated directly afterwards.
                                             Dim grid = Await bake()
                                             Dim mainEditor = TryCast(Owner, MainWindow)
                                             ' A non-empty LastBakeSummary from an owning
                                             ' MainWindow takes priority. Otherwise a missing grid
                                             ' gives a generic message, and a grid of 8 by 4 by 6
                                             ' reports 192 probes.
                                             _status.Text = If(mainEditor IsNot Nothing AndAlso mainEditor.LastBakeSummary <> "", mainEditor.LastBakeSummary, If(grid Is Nothing, "Bake complete.", $"Baked {grid.CountX * grid.CountY * grid.CountZ} lighting probes."))
                                         Catch ex As OperationCanceledException
                                             ' This catch must come before the general Exception
                                             ' catch, because OperationCanceledException derives
                                             ' from it and would otherwise be swallowed there.
                                             _status.Text = "Bake cancelled because the level changed."
                                         Catch ex As Exception
                                             _status.Text = ex.Message
                                         Finally
                                             bakeButton.IsEnabled = True
                                             applyButton.IsEnabled = True
                                         End Try
                                     End Sub
        buttons.Children.Add(applyButton)
        buttons.Children.Add(bakeButton)
        footer.Children.Add(buttons)
        ' The footer is docked to the bottom and added before the scroll viewer. The last child of
        ' the DockPanel fills the remaining space, so the buttons stay visible while the settings
        ' scroll.
        DockPanel.SetDock(footer, Dock.Bottom)
        rootPanel.Children.Add(footer)

        Dim contentPanel As New StackPanel()
        contentPanel.Children.Add(New TextBlock() With {
            .Text = "Place Point, Spot or Directional lights from Items and edit them in the Inspector. Apply commits these level settings with Undo/Redo. Indirect lighting is baked automatically for game builds; bake the preview again after changing geometry, materials or lights. Existing levels keep their original lighting until enabled here or a light is placed.",
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 8)})
        If Not String.IsNullOrEmpty(rayStatus) Then
            contentPanel.Children.Add(New TextBlock() With {.Text = rayStatus, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)})
        End If
        ' The layout follows the order GetProperties returns, which .NET does not guarantee to be
        ' declaration order. Each section heading is inserted just before the property it
        ' introduces.
        For Each prop In GetType(LightingSettingsComponent).GetProperties()
            Dim name = prop.Name
            Dim value = prop.GetValue(source)
            ' Splits camel case only at lowercase-to-uppercase boundaries, so FogStartDistance
            ' becomes "Fog Start Distance" and RayAoRadius becomes "Ray Ao Radius". Many names get
            ' an explicit label override below.
            Dim label = Regex.Replace(name, "([a-z])([A-Z])", "$1 $2")
            If name = NameOf(LightingSettingsComponent.Exposure) Then
                label = "Exposure (EV, -8 to 8)"
            End If
            Dim editor As Control
            ' The import handler looks up the EnvironmentPath editor when clicked rather than now.
            ' By then the loop has stored it, and as a non-Boolean, non-enum property it is a
            ' TextBox.
            If name = NameOf(LightingSettingsComponent.EnvironmentPath) Then
                label = "HDR environment (proj:/ path; blank clears it)"
                contentPanel.Children.Add(New TextBlock() With {.Text = "Sky and environment lighting", .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 12, 0, 4)})
                contentPanel.Children.Add(New TextBlock() With {.Text = "Import a 2:1 Radiance .hdr panorama. It supplies diffuse light and PBR reflections. Rotation turns the sky and lighting together. Sky visibility and brightness are independent of lighting intensity.", .TextWrapping = TextWrapping.Wrap})
                If importEnvironment IsNot Nothing Then
                    Dim importButton As New Button() With {.Content = "Import HDR…", .HorizontalAlignment = HorizontalAlignment.Left, .Margin = New Thickness(0, 6, 0, 4)}
                    RegisterName("ImportEnvironment", importButton)
                    AddHandler importButton.Click, Sub()
                                                       Try
                                                           Dim path = importEnvironment()
                                                           ' A Nothing result leaves the field untouched. The
                                                           ' path is only placed in the text box and is
                                                           ' committed later through Apply like any other edit.
                                                           If path IsNot Nothing Then DirectCast(_fields("EnvironmentPath"), TextBox).Text = path
                                                       Catch ex As Exception
                                                           _status.Text = ex.Message
                                                       End Try
                                                   End Sub
                    contentPanel.Children.Add(importButton)
                End If
            End If
            If name = NameOf(LightingSettingsComponent.EnvironmentYaw) Then
                label = "Environment rotation (degrees)"
            End If
            If name = NameOf(LightingSettingsComponent.FogEnabled) Then
                contentPanel.Children.Add(New TextBlock() With {.Text = "Fog", .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 12, 0, 4)})
                contentPanel.Children.Add(New TextBlock() With {.Text = "Exponential distance fog blends world and entity surfaces into the fog color. Set height falloff above zero for denser low fog; base height sets the reference elevation. Fog is applied before bloom and tone mapping. Lighting must be enabled.", .TextWrapping = TextWrapping.Wrap})
            End If
            If name = NameOf(LightingSettingsComponent.FogDensity) Then
                label = "Fog density (per world unit, 0 to 2)"
            End If
            If name = NameOf(LightingSettingsComponent.FogStartDistance) Then
                label = "Fog start distance (world units)"
            End If
            If name = NameOf(LightingSettingsComponent.FogMaxOpacity) Then
                label = "Fog maximum opacity (0 to 1)"
            End If
            If name = NameOf(LightingSettingsComponent.FogBaseHeight) Then
                label = "Fog base height (world elevation)"
            End If
            If name = NameOf(LightingSettingsComponent.FogHeightFalloff) Then
                label = "Fog height falloff (0 = uniform, up to 4)"
            End If
            If name = NameOf(LightingSettingsComponent.ProbeSpacing) Then
                label = "Probe spacing (world units, 1 to 16)"
            End If
            If name = NameOf(LightingSettingsComponent.ReflectionProbes) Then
                label = "Reflection probes"
                contentPanel.Children.Add(New TextBlock() With {.Text = "Reflections without ray tracing", .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 12, 0, 4)})
                contentPanel.Children.Add(New TextBlock() With {.Text = "Bakes a reflection image for each room (placed automatically, sized to its walls) so PBR floors and metals reflect the level instead of only the sky. Moving actors are not reflected. Builds bake automatically; use Apply and bake preview to see them in the editor. Ray-traced reflections replace them when active.", .TextWrapping = TextWrapping.Wrap})
            End If
            If name = NameOf(LightingSettingsComponent.ReflectionProbeSpacing) Then
                label = "Reflection probe spacing (grid cells, 2 to 32)"
            End If
            If name = NameOf(LightingSettingsComponent.ReflectionIntensity) Then
                label = "Reflection intensity (0 to 4)"
            End If
            If name = NameOf(LightingSettingsComponent.ScreenSpaceReflections) Then
                label = "Screen-space reflections"
                contentPanel.Children.Add(New TextBlock() With {.Text = "Sharp reflections of everything on screen, including sprites, actors and moving objects, traced through the previous frame. Where the reflected point is off screen or hidden, the reflection probes (or sky) are used instead.", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 4)})
            End If
            If name = NameOf(LightingSettingsComponent.ScreenSpaceReflectionSteps) Then
                label = "Screen-space reflection steps (quality, 8 to 256)"
            End If
            If name = NameOf(LightingSettingsComponent.ScreenSpaceReflectionDistance) Then
                label = "Screen-space reflection distance (world units, 1 to 256)"
            End If
            If name = NameOf(LightingSettingsComponent.ScreenSpaceReflectionThickness) Then
                label = "Screen-space reflection thickness (world units, 0.05 to 8)"
            End If
            If name = NameOf(LightingSettingsComponent.ShadowResolution) Then
                label = "Shadow tile resolution (256, 512 or 1024)"
            End If
            If name = NameOf(LightingSettingsComponent.ShadowDistance) Then
                label = "Directional shadow distance (world units)"
            End If
            If name = NameOf(LightingSettingsComponent.RayTracingEnabled) Then
                contentPanel.Children.Add(New TextBlock() With {.Text = "Optional ray tracing", .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 12, 0, 4)})
                contentPanel.Children.Add(New TextBlock() With {.Text = "Uses DXR on supported GPUs and raster lighting/baked probes otherwise. Builds include the probe fallback for ray GI. Denoising filters noise and accumulates while the camera and scene are still.", .TextWrapping = TextWrapping.Wrap})
            End If
            If name = NameOf(LightingSettingsComponent.RayResolutionDivisor) Then
                label = "Ray resolution (1 = full, 2 = half, 4 = quarter)"
            End If
            If name = NameOf(LightingSettingsComponent.RayGiStrength) Then
                label = "Ray GI strength"
            End If
            If name = NameOf(LightingSettingsComponent.RayAoStrength) Then
                label = "Ray AO strength"
            End If
            If name = NameOf(LightingSettingsComponent.RayAoRadius) Then
                label = "Ray AO radius (world units)"
            End If
            ' Boolean properties get a checkbox that carries its own label. Enums get a combo box
            ' listing every value with the current one selected. Everything else gets a text box.
            If prop.PropertyType Is GetType(Boolean) Then
                editor = New CheckBox() With {.Content = label, .IsChecked = CBool(value)}
            Else
                contentPanel.Children.Add(New TextBlock() With {.Text = label, .Margin = New Thickness(0, 5, 0, 2)})
                If prop.PropertyType.IsEnum Then
                    Dim combo As New ComboBox() With {.ItemsSource = [Enum].GetValues(prop.PropertyType), .SelectedItem = value}
                    editor = combo
                Else
                    ' Formatting with the invariant culture means a value such as one half is
                    ' shown as 0.5 on every system, matching the culture ReadSettings parses with.
                    editor = New TextBox() With {.Text = Convert.ToString(value, CultureInfo.InvariantCulture)}
                End If
            End If
            editor.Margin = New Thickness(0, 3, 0, 5)
            contentPanel.Children.Add(editor)
            ' Indexer assignment stores the editor under the exact property name, which is the key
            ' ReadSettings and the import handler look up.
            _fields(name) = editor
            ' Registered names take the form Lighting plus the property name, for example
            ' LightingFogDensity, so each editor can be found by name.
            RegisterName("Lighting" & name, editor)
        Next

        ' Added last, the scroll viewer fills the DockPanel space left above the footer and
        ' scrolls vertically only when the settings overflow.
        rootPanel.Children.Add(New ScrollViewer() With {.Content = contentPanel, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Content = rootPanel
    End Sub

    ''' <summary>
    ''' Builds a new component rather than editing the one passed to the constructor, casting each
    ''' editor according to the same property-type rules the constructor used. Any exception
    ''' propagates to the button handlers, which display its message.
    ''' </summary>
    Public Function ReadSettings() As LightingSettingsComponent
        Dim settings As New LightingSettingsComponent()
        For Each prop In GetType(LightingSettingsComponent).GetProperties()
            Dim editor = _fields(prop.Name)
            Dim value As Object
            If prop.PropertyType Is GetType(Boolean) Then
                value = DirectCast(editor, CheckBox).IsChecked
            ElseIf prop.PropertyType.IsEnum Then
                value = DirectCast(editor, ComboBox).SelectedItem
            Else
                Try
                    ' Text is parsed with the invariant culture. A string property such as
                    ' EnvironmentPath receives the text as is. Typing abc into a numeric field
                    ' raises FormatException, which is rethrown as an InvalidDataException naming
                    ' the property. Other exception types pass through unchanged.
                    value = Convert.ChangeType(DirectCast(editor, TextBox).Text, prop.PropertyType, CultureInfo.InvariantCulture)
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                    Throw New InvalidDataException(prop.Name & " must be a valid number.")
                End Try
            End If
            prop.SetValue(settings, value)
        Next
        ' Validate runs only after every property is set, so its checks see the complete set of
        ' values. Whatever it throws reaches the caller before any settings are returned.
        settings.Validate()
        Return settings
    End Function
End Class
