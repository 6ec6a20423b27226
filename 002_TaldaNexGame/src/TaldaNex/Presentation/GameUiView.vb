' Builds a WPF view of a game UI document: a Viewbox stretches a canvas of the document's logical
' size to fill its host, with one element per widget placed at the widget's coordinates. The
' constructor creates the elements through CreateWidget, then keeps the text blocks and progress
' bars it will refresh later, and exposes the buttons together with their click action.
' UpdateValues is called repeatedly to substitute placeholder values into text and to set bar
' fills from health, ammo and armor. The shared helpers also build the rounded-corner button
' template, parse color strings and decode image streams into frozen bitmaps.
Imports TaldaNex.Game
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports TaldaNex.Engine.Core.UI
Imports StbImageSharp
Imports Image = System.Windows.Controls.Image

Namespace Global.TaldaNex.Presentation
Public Class GameUiView
    Inherits Viewbox

    ''' <summary>
    ''' Logical drawing surface sized to the document; the Viewbox scales it, and clipping keeps
    ''' widgets placed beyond its bounds from drawing outside.
    ''' </summary>
    Private ReadOnly _canvas As New Canvas With {.ClipToBounds = True}
    ''' <summary>
    ''' Pairs each widget with the TextBlock whose text UpdateValues regenerates from the widget's
    ''' template text.
    ''' </summary>
    Private ReadOnly _text As New List(Of (Widget As GameUiWidget, Text As TextBlock))
    Private ReadOnly _bars As New List(Of (Widget As GameUiWidget, Bar As ProgressBar))
    ''' <summary>
    ''' Button has no corner radius of its own, so this attached property carries the widget's
    ''' radius into the template. It must stay declared above WidgetButtonTemplate, because shared
    ''' fields initialize in order and the template binds to it.
    ''' </summary>
    Private Shared ReadOnly ButtonCornerRadiusProperty As DependencyProperty = DependencyProperty.RegisterAttached("ButtonCornerRadius", GetType(CornerRadius), GetType(GameUiView), New FrameworkPropertyMetadata(New CornerRadius(0)))
    Private Shared ReadOnly WidgetButtonTemplate As ControlTemplate = CreateButtonTemplate()
    Public ReadOnly Buttons As New List(Of Button)

    Public Sub New(document As GameUiDocument, screens As IEnumerable(Of GameUiScreen), imageLoader As Func(Of String, ImageSource), Optional action As Action(Of GameUiWidget) = Nothing)
        Stretch = Stretch.Fill
        _canvas.Width = document.Width
        _canvas.Height = document.Height
        Child = _canvas
        For Each screen In screens
            For Each widget In screen.Widgets
                Dim element = CreateWidget(widget, imageLoader)
                Canvas.SetLeft(element, widget.X)
                Canvas.SetTop(element, widget.Y)
                _canvas.Children.Add(element)
                ' Panels, labels and progress bars come back as a Border, and a TextBlock child
                ' marks a text widget.
                Dim text = TryCast(If(TypeOf element Is Border, DirectCast(element, Border).Child, Nothing), TextBlock)
                Dim widgetButton = TryCast(element, Button)
                If widgetButton IsNot Nothing Then
                    ' Buttons hold their TextBlock as Content, so button captions are refreshed as
                    ' well.
                    text = DirectCast(widgetButton.Content, TextBlock)
                    widgetButton.Tag = widget
                    Buttons.Add(widgetButton)
                    If action IsNot Nothing Then
                        ' The lambda captures this iteration's widget, so each button reports its
                        ' own widget.
                        AddHandler widgetButton.Click, Sub() action(widget)
                    End If
                End If
                If text IsNot Nothing Then _text.Add((widget, text))
                ' CreateFrame wraps progress widgets in a Border; the non-Border branch also
                ' accepts a bare ProgressBar.
                Dim bar = TryCast(If(TypeOf element Is Border, DirectCast(element, Border).Child, element), ProgressBar)
                If bar IsNot Nothing Then _bars.Add((widget, bar))
            Next
        Next
    End Sub

    Public Sub UpdateValues(values As IReadOnlyDictionary(Of String, String), health As Double, ammo As Double, Optional armor As Double = 0)
        For Each item In _text
            Dim text = item.Widget.Text
            ' Placeholders are replaced by exact, case-sensitive match in dictionary order. For
            ' example, the template "Ammo {ammo}/{max}" with ammo=12 and max=30 becomes "Ammo
            ' 12/30", and unknown placeholders stay as written.
            For Each value In values : text = text.Replace("{" & value.Key & "}", value.Value, StringComparison.Ordinal) : Next
            ' Assigning only on change avoids triggering text layout when nothing changed.
            If item.Text.Text <> text Then item.Text.Text = text
        Next
        For Each item In _bars
            ' Bars run from 0 to 1, so the bound values are fractions: a health of 0.25 shows a
            ' quarter-filled bar. Any other binding keeps the widget's static Value.
            item.Bar.Value = If(item.Widget.Binding = "Health", health, If(item.Widget.Binding = "Ammo", ammo, If(item.Widget.Binding = "Armor", armor, item.Widget.Value)))
        Next
    End Sub

    Public Shared Function CreateWidget(widget As GameUiWidget, imageLoader As Func(Of String, ImageSource)) As FrameworkElement
        Dim background As Brush = ColorBrush(widget.Background)
        Dim foreground = ColorBrush(widget.Foreground)
        Dim source As ImageSource = Nothing
        ' An image is loaded only when the widget names one and a loader was given, and the loader
        ' may still return Nothing.
        If widget.Image <> "" AndAlso imageLoader IsNot Nothing Then source = imageLoader(widget.Image)
        ' For every kind except Image, a loaded picture replaces the color background and is
        ' cropped to fill the element.
        If source IsNot Nothing AndAlso widget.Kind <> "Image" Then
            Dim imageBrush As New ImageBrush(source) With {.Stretch = Stretch.UniformToFill}
            imageBrush.Freeze()
            background = imageBrush
        End If
        Dim result As FrameworkElement
        Select Case widget.Kind
            Case "Panel"
                result = CreateFrame(widget, background, Nothing)
            Case "Image"
                ' Image widgets sit in a transparent frame and scale their picture uniformly
                ' inside it.
                result = CreateFrame(widget, Brushes.Transparent, New Image With {.Source = source, .Stretch = Stretch.Uniform, .IsHitTestVisible = False})
            Case "Progress"
                result = CreateFrame(widget, background, New ProgressBar With {.Minimum = 0, .Maximum = 1, .Value = widget.Value, .Foreground = foreground, .Background = Brushes.Transparent, .BorderBrush = Brushes.Transparent, .BorderThickness = New Thickness(0), .IsHitTestVisible = False})
            ' Any kind not listed above, including unrecognized ones, renders as a text label, or
            ' as a clickable button for Button.
            Case Else
                Dim text As New TextBlock With {.Text = widget.Text, .FontSize = widget.FontSize, .Foreground = foreground, .TextWrapping = TextWrapping.Wrap, .VerticalAlignment = VerticalAlignment.Center, .Padding = New Thickness(8, 2, 8, 2)}
                If widget.Kind = "Button" Then
                    text.TextAlignment = TextAlignment.Center
                    ' Uses the shared template, so background, border and rounded corners follow
                    ' the widget rather than the system button style.
                    Dim widgetButton As New Button With {.Content = text, .Background = background, .Foreground = foreground, .Padding = New Thickness(0), .BorderBrush = BorderBrush(widget), .BorderThickness = New Thickness(widget.EffectiveBorderWidth()), .Template = WidgetButtonTemplate}
                    widgetButton.SetValue(ButtonCornerRadiusProperty, New CornerRadius(widget.CornerRadius))
                    result = widgetButton
                Else
                    result = CreateFrame(widget, background, text)
                End If
        End Select
        ' Tag keeps the source widget for callers that inspect elements later, and Width and
        ' Height give every element the widget's exact size.
        result.Tag = widget
        result.Width = widget.Width
        result.Height = widget.Height
        Return result
    End Function

    Private Shared Function BorderBrush(widget As GameUiWidget) As Brush
        ' With no border width the brush is transparent; otherwise the border color is used,
        ' falling back to the foreground color when it is empty.
        If widget.EffectiveBorderWidth() = 0 Then Return Brushes.Transparent
        Return ColorBrush(If(widget.BorderColor = "", widget.Foreground, widget.BorderColor))
    End Function

    Private Shared Function CreateFrame(widget As GameUiWidget, background As Brush, inner As FrameworkElement) As Border
        ' Frames never take mouse hits, so only Button elements respond to clicks.
        Dim result As New Border With {.Background = background,
                                       .Child = inner,
                                       .BorderBrush = BorderBrush(widget),
                                       .BorderThickness = New Thickness(widget.EffectiveBorderWidth()),
                                       .CornerRadius = New CornerRadius(widget.CornerRadius),
                                       .IsHitTestVisible = False}
        If inner IsNot Nothing Then
            inner.ClipToBounds = True
            ' Content is clipped to the inner curve of the border: a radius of 10 with a border of
            ' 2 clips at 8, and a border wider than the radius gives no rounding.
            Dim radius = Math.Max(0, widget.CornerRadius - widget.EffectiveBorderWidth())
            ' The clip is rebuilt on every size change because RenderSize is only known after
            ' layout.
            AddHandler inner.SizeChanged, Sub() ClipContent(inner, radius)
        End If
        Return result
    End Function

    Private Shared Sub ClipContent(element As FrameworkElement, radius As Double)
        ' A zero or negative radius removes the clip instead of clipping square corners.
        If radius <= 0 Then
            element.Clip = Nothing
            Return
        End If
        Dim size = element.RenderSize
        ' Caps the radius at half the shorter side, so a 40 by 20 element with radius 15 is
        ' clipped with radius 10.
        radius = Math.Min(radius, Math.Min(size.Width, size.Height) * 0.5)
        Dim geometry = New RectangleGeometry(New Rect(0, 0, size.Width, size.Height), radius, radius)
        geometry.Freeze()
        element.Clip = geometry
    End Sub

    Private Shared Function CreateButtonTemplate() As ControlTemplate
        ' Built in code rather than XAML: a named Border bound to the button's background, border
        ' brush, thickness, padding and attached corner radius, holding a stretched, clipped
        ' presenter.
        Dim frame = New FrameworkElementFactory(GetType(Border), "WidgetBorder")
        frame.SetValue(Border.BackgroundProperty, New TemplateBindingExtension(Control.BackgroundProperty))
        frame.SetValue(Border.BorderBrushProperty, New TemplateBindingExtension(Control.BorderBrushProperty))
        frame.SetValue(Border.BorderThicknessProperty, New TemplateBindingExtension(Control.BorderThicknessProperty))
        frame.SetValue(Border.PaddingProperty, New TemplateBindingExtension(Control.PaddingProperty))
        frame.SetValue(Border.CornerRadiusProperty, New TemplateBindingExtension(ButtonCornerRadiusProperty))
        Dim presenter = New FrameworkElementFactory(GetType(ContentPresenter))
        presenter.SetValue(ContentPresenter.ContentProperty, New TemplateBindingExtension(ContentControl.ContentProperty))
        presenter.SetValue(ContentPresenter.ContentTemplateProperty, New TemplateBindingExtension(ContentControl.ContentTemplateProperty))
        presenter.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Stretch)
        presenter.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Stretch)
        presenter.SetValue(ContentPresenter.RecognizesAccessKeyProperty, True)
        presenter.SetValue(UIElement.ClipToBoundsProperty, True)
        ' Each presenter re-clips itself when its size changes, using the owning button's radius.
        presenter.AddHandler(FrameworkElement.SizeChangedEvent, New SizeChangedEventHandler(AddressOf OnButtonContentSizeChanged))
        frame.AppendChild(presenter)
        Dim template = New ControlTemplate(GetType(Button)) With {.VisualTree = frame}

        ' When several triggers match, the later one wins, so disabled (0.45) overrides pressed
        ' (0.75), which overrides hover (0.9).
        Dim hoverTrigger = New Trigger With {.Property = UIElement.IsMouseOverProperty, .Value = True}
        hoverTrigger.Setters.Add(New Setter(UIElement.OpacityProperty, 0.9))
        template.Triggers.Add(hoverTrigger)
        Dim pressedTrigger = New Trigger With {.Property = ButtonBase.IsPressedProperty, .Value = True}
        pressedTrigger.Setters.Add(New Setter(UIElement.OpacityProperty, 0.75))
        template.Triggers.Add(pressedTrigger)
        Dim disabledTrigger = New Trigger With {.Property = UIElement.IsEnabledProperty, .Value = False}
        disabledTrigger.Setters.Add(New Setter(UIElement.OpacityProperty, 0.45))
        template.Triggers.Add(disabledTrigger)
        Return template
    End Function

    Private Shared Sub OnButtonContentSizeChanged(sender As Object, e As SizeChangedEventArgs)
        Dim presenter = DirectCast(sender, ContentPresenter)
        Dim owner = TryCast(presenter.TemplatedParent, Button)
        If owner Is Nothing Then Return
        ' Only the top-left corner and the left border thickness are read, matching the uniform
        ' values CreateWidget sets.
        Dim radius = DirectCast(owner.GetValue(ButtonCornerRadiusProperty), CornerRadius).TopLeft
        ClipContent(presenter, Math.Max(0, radius - owner.BorderThickness.Left))
    End Sub

    Public Shared Function ColorBrush(value As String) As SolidColorBrush
        ' Accepts any string WPF's ColorConverter understands, such as named or hex colors; text
        ' it cannot parse makes the converter throw.
        Dim parsed = DirectCast(ColorConverter.ConvertFromString(value), Color)
        Dim result As New SolidColorBrush(parsed)
        ' Frozen brushes are read-only and can be shared across elements and threads.
        result.Freeze()
        Return result
    End Function

    Public Shared Function DecodeImage(stream As Stream) As ImageSource
        ' The stream is disposed here, so callers hand over its ownership.
        Using stream
            Dim decoded = ImageResult.FromStream(stream, ColorComponents.RedGreenBlueAlpha)
            ' The size limit is checked after decoding and applies to either dimension.
            If decoded.Width > 8192 OrElse decoded.Height > 8192 Then Throw New InvalidDataException("UI image exceeds 8192 pixels.")
            ' Stride is four bytes per pixel, and 96 DPI makes one pixel equal one
            ' device-independent unit.
            Dim result = BitmapSource.Create(decoded.Width, decoded.Height, 96, 96,
                PixelFormats.Bgra32, Nothing, ToBgra(decoded.Data), decoded.Width * 4)
            result.Freeze()
            Return result
        End Using
    End Function

    Private Shared Function ToBgra(data As Byte()) As Byte()
        ' Swaps the first and third byte of each four-byte pixel in place, so RGBA 10,20,30,255
        ' becomes BGRA 30,20,10,255. The input array is modified and returned.
        For index = 0 To data.Length - 1 Step 4
            Dim blue = data(index)
            data(index) = data(index + 2)
            data(index + 2) = blue
        Next
        Return data
    End Function
End Class
End Namespace
