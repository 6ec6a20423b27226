' Builds a modal WPF dialog, entirely in code, for editing how a held weapon sprite animates, with
' a live preview. Text boxes are keyed in a dictionary; ReadSettings parses them onto a fresh copy
' of the incoming settings, and LoadImage checks the image against the frame grid.
' PreviewAnimation runs both steps, then swaps in a new WeaponAnimationPlayer. A 60 Hz timer
' advances that player and redraws a cropped frame on a 640×360 canvas. Importing copies an image
' into the project's weapons folder, names it by content hash, writes its project path into the
' texture field and restarts the idle preview.
Imports System.IO
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Presentation
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Public Class WeaponAnimationWindow
    Inherits Window

    Private ReadOnly _contentRoot As String
    Private ReadOnly _reloadDuration As Single
    ''' <summary>
    ''' Keys are what AddField was given: "TexturePath", "Columns", "Rows", the six view property
    ''' names, and "idle.FirstFrame"-style clip keys. ReadSettings looks up the same strings, so the
    ''' two lists must change together.
    ''' </summary>
    Private ReadOnly _fields As New Dictionary(Of String, TextBox)(StringComparer.Ordinal)
    Private ReadOnly _loops As New CheckBox With {.Content = "Loop idle"}
    Private ReadOnly _walking As New CheckBox With {.Content = "Walking preview", .Margin = New Thickness(8, 4, 8, 4)}
    Private ReadOnly _paused As New CheckBox With {.Content = "Pause preview", .Margin = New Thickness(8, 4, 8, 4)}
    Private ReadOnly _canvas As New Canvas With {.Width = 640, .Height = 360, .Background = New SolidColorBrush(Color.FromRgb(27, 35, 46)), .ClipToBounds = True}
    Private ReadOnly _image As New Image With {.Stretch = Stretch.Fill, .IsHitTestVisible = False}
    Private ReadOnly _error As New TextBlock With {.Foreground = Brushes.Firebrick, .TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _state As New TextBlock With {.Margin = New Thickness(0, 4, 0, 4)}
    Private ReadOnly _timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1.0 / 60.0)}
    Private ReadOnly _clock As New Stopwatch
    ''' <summary>
    ''' Every ReadSettings call starts from a copy of this, so settings the dialog does not edit are
    ''' carried through unchanged.
    ''' </summary>
    Private ReadOnly _original As WeaponViewComponent
    Private _player As WeaponAnimationPlayer
    Private _bitmap As BitmapSource
    ''' <summary>
    ''' The settings that go with _bitmap. DrawPreview slices the frame grid with these rather than
    ''' with the current text, so edits that have not been previewed cannot misalign the crop.
    ''' </summary>
    Private _previewSettings As WeaponViewComponent

    Public ReadOnly Property Settings As WeaponViewComponent
        Get
            Return ReadSettings()
        End Get
    End Property

    Public Sub New(ByVal settings As WeaponViewComponent, ByVal reloadDuration As Single,
                   ByVal contentRoot As String)
        ' The window is built without XAML, so it needs its own name scope before RegisterName can
        ' attach the button names below.
        NameScope.SetNameScope(Me, New NameScope)
        _original = settings.Copy()
        _contentRoot = contentRoot
        _reloadDuration = reloadDuration
        Title = "Held weapon animation"
        Width = 1100
        Height = 790
        MinWidth = 850
        MinHeight = 620

        Dim root As New DockPanel With {.Margin = New Thickness(12)}
        Dim actions As New StackPanel
        actions.Children.Add(_error)
        Dim apply As New Button With {.Content = "Apply animation", .HorizontalAlignment = HorizontalAlignment.Right, .Padding = New Thickness(12, 6, 12, 6)}
        RegisterName("ApplyAnimation", apply)
        AddHandler apply.Click, Sub() TryAccept()
        actions.Children.Add(apply)
        DockPanel.SetDock(actions, Dock.Bottom)
        root.Children.Add(actions)

        Dim fields As New StackPanel With {.Width = 360, .Margin = New Thickness(0, 0, 12, 0)}
        fields.Children.Add(New TextBlock With {
            .Text =
                "Import a transparent weapon image or a sheet of equal-sized frames. Frame numbers start at zero and run left to right, then top to bottom. A single image also gets recoil, walking bob, reload and equip motion.",
            .TextWrapping = TextWrapping.Wrap
        })
        AddField(fields, NameOf(settings.TexturePath), "Project image (blank hides weapon)", settings.TexturePath)
        Dim import As New Button With {.Content = "Import weapon image...", .Margin = New Thickness(0, 0, 0, 8)}
        RegisterName("ImportWeaponImage", import)
        AddHandler import.Click, Sub() TryImportDialog()
        fields.Children.Add(import)
        AddField(fields, NameOf(settings.Sheet.Columns), "Sheet columns (1–32)", settings.Sheet.Columns)
        AddField(fields, NameOf(settings.Sheet.Rows), "Sheet rows (1–32)", settings.Sheet.Rows)
        For Each action As String In {"idle", "fire", "reload", "equip"}
            Dim name = action
            ' Single throws if the sheet has no clip with this name, or more than one, so the
            ' incoming settings must hold exactly one of each of the four actions.
            Dim clip = settings.Sheet.Clips.Single(Function(item) item.Name = name)
            fields.Children.Add(New TextBlock With {.Text = name.ToUpperInvariant(), .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 8, 0, 2)})
            Dim row As New WrapPanel
            For Each propertyName As String In {NameOf(SpriteClip.FirstFrame), NameOf(SpriteClip.FrameCount),
                                                NameOf(SpriteClip.FramesPerSecond)}
                Dim container As New StackPanel With {.Width = 108, .Margin = New Thickness(0, 0, 8, 0)}
                ' Any property not matched falls through to "FPS", which here is only
                ' FramesPerSecond.
                Dim label =
                    If(propertyName = "FirstFrame", "First frame", If(propertyName = "FrameCount", "Frame count", "FPS"))
                ' The initial text is read by reflection from the matching SpriteClip property, so
                ' every name in the list must be a real property.
                AddField(container, name & "." & propertyName, label, GetType(SpriteClip).GetProperty(propertyName).GetValue(clip))
                row.Children.Add(container)
            Next
            fields.Children.Add(row)
        Next
        _loops.IsChecked = settings.Sheet.Clips.Single(Function(clip) clip.Name = "idle").Loop
        _loops.Tag = "IdleLoop"
        fields.Children.Add(_loops)
        fields.Children.Add(New TextBlock _
            With {.Text = "Fire plays once at its authored FPS. Reload stretches to the weapon's reload time; equip stretches to Equip seconds.",
                  .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 8)})
        For Each item In {("Height", "Height (fraction of viewport height)"),
                          ("OffsetX", "Horizontal offset (viewport heights from center)"),
                          ("BottomOffset", "Bottom offset (viewport heights; positive raises)"),
                          ("Recoil", "Fire recoil (0 disables)"), ("WalkBob", "Walking bob (0 disables)"),
                          ("EquipDuration", "Equip seconds")}
            ' Each item's first string is both the dictionary key and the WeaponViewComponent
            ' property name read here and written back by ReadSettings.
            AddField(fields, item.Item1, item.Item2, GetType(WeaponViewComponent).GetProperty(item.Item1).GetValue(settings))
        Next
        Dim left As New ScrollViewer With {.Content = fields, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        DockPanel.SetDock(left, Dock.Left)
        root.Children.Add(left)

        Dim preview As New DockPanel
        Dim actionButtons As New WrapPanel
        For Each action As String In {"idle", "fire", "reload", "equip"}
            Dim name = action
            Dim button As New Button With {.Content = "Preview " & name, .Margin = New Thickness(0, 0, 8, 4), .Padding = New Thickness(8, 4, 8, 4)}
            RegisterName("Preview" & name, button)
            AddHandler button.Click, Sub()
                                         Try
                                             PreviewAnimation(name)
                                         Catch exception As Exception
                                             _error.Text = exception.Message
                                         End Try
                                     End Sub
            actionButtons.Children.Add(button)
        Next
        actionButtons.Children.Add(_walking)
        actionButtons.Children.Add(_paused)
        DockPanel.SetDock(actionButtons, Dock.Top)
        preview.Children.Add(actionButtons)
        DockPanel.SetDock(_state, Dock.Bottom)
        preview.Children.Add(_state)
        _canvas.Children.Add(_image)
        Dim center As New TextBlock With {.Text = "+", .Foreground = Brushes.White, .FontSize = 18}
        ' Puts a crosshair glyph near the 640×360 canvas center at (320, 180), pulled up and left
        ' to allow for the glyph's size.
        Canvas.SetLeft(center, 315)
        Canvas.SetTop(center, 169)
        _canvas.Children.Add(center)
        preview.Children.Add(New Viewbox With {.Child = _canvas, .Stretch = Stretch.Uniform})
        root.Children.Add(preview)
        Content = root

        AddHandler _timer.Tick, Sub() Advance()
        ' A bad initial image only puts an error message on screen; the clock and timer still
        ' start, so a later successful preview animates at once.
        AddHandler Loaded, Sub()
                               Try
                                   PreviewAnimation("idle")
                               Catch exception As Exception
                                   _error.Text = exception.Message
                               End Try
                               _clock.Restart()
                               _timer.Start()
                           End Sub
        AddHandler Closed, Sub()
                               _timer.Stop()
                               _clock.Stop()
                           End Sub
    End Sub

    ''' <summary>
    ''' Shows the value in invariant culture, so decimals use "." and round-trip through
    ''' ReadSettings' invariant parsing. A repeated key replaces the earlier box in the dictionary.
    ''' </summary>
    Private Sub AddField(ByVal parent As Panel, ByVal key As String, ByVal label As String,
                         ByVal value As Object)
        parent.Children.Add(New TextBlock With {.Text = label, .TextWrapping = TextWrapping.Wrap})
        Dim box As New TextBox With {
            .Text = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), .Tag = key,
            .Margin = New Thickness(0, 2, 0, 6)
        }
        _fields(key) = box
        parent.Children.Add(box)
    End Sub

    ''' <summary>
    ''' Parse failures throw FormatException, and Validate may throw as well. Callers show the
    ''' message in the error line, so bad input never reaches the player or the dialog result.
    ''' </summary>
    Private Function ReadSettings() As WeaponViewComponent
        Dim settings = _original.Copy()
        settings.TexturePath = _fields(NameOf(settings.TexturePath)).Text.Trim()
        settings.Sheet.Columns = Integer.Parse(_fields(NameOf(settings.Sheet.Columns)).Text,
                                               Globalization.CultureInfo.InvariantCulture)
        settings.Sheet.Rows = Integer.Parse(_fields(NameOf(settings.Sheet.Rows)).Text,
                                            Globalization.CultureInfo.InvariantCulture)
        For Each clip As SpriteClip In settings.Sheet.Clips.Where(Function(item) {"idle", "fire", "reload", "equip"}.Contains(item.Name))
            clip.FirstFrame = Integer.Parse(_fields(clip.Name & ".FirstFrame").Text,
                                            Globalization.CultureInfo.InvariantCulture)
            clip.FrameCount = Integer.Parse(_fields(clip.Name & ".FrameCount").Text,
                                            Globalization.CultureInfo.InvariantCulture)
            clip.FramesPerSecond = Single.Parse(_fields(clip.Name & ".FramesPerSecond").Text,
                                                Globalization.CultureInfo.InvariantCulture)
            ' Only idle can loop; every other clip is forced to play once, whatever its stored
            ' flag was.
            clip.Loop = If(clip.Name = "idle", _loops.IsChecked, False)
        Next
        For Each name As String In {"Height", "OffsetX", "BottomOffset", "Recoil", "WalkBob", "EquipDuration"}
            GetType(WeaponViewComponent).GetProperty(name).SetValue(settings,
                                                                    Single.Parse(_fields(name).Text,
                                                                                 Globalization.CultureInfo.InvariantCulture))
        Next
        settings.Validate()
        Return settings
    End Function

    Private Function LoadImage(ByVal settings As WeaponViewComponent) As BitmapSource
        ' An empty path is allowed and means no weapon is drawn; callers treat Nothing as that
        ' state.
        If settings.TexturePath = "" Then Return Nothing
        If String.IsNullOrEmpty(_contentRoot) Then Throw New InvalidDataException("Open a project to assign weapon images.")
        ' Adding a trailing separator makes the prefix test below match whole folder names, so a
        ' sibling folder that only starts with the same text is not accepted as inside the root.
        Dim root = Path.GetFullPath(_contentRoot).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        ' Drops the leading "proj:/" scheme and resolves the rest against the content root.
        ' GetFullPath collapses any ".." segments before the containment check.
        Dim fullPath = Path.GetFullPath(Path.Combine(root, settings.TexturePath.Substring("proj:/".Length)))
        If Not fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("Weapon image must be inside project content.")
        Dim bitmap = GameUiView.DecodeImage(File.OpenRead(fullPath))
        ValidateBitmap(bitmap, settings.Sheet.Columns, settings.Sheet.Rows)
        Return bitmap
    End Function

    Private Shared Sub ValidateBitmap(ByVal bitmap As BitmapSource, ByVal columns As Integer,
                                      ByVal rows As Integer)
        ' Each axis must split into whole cells. A 512×256 sheet passes with 4 columns and 2 rows
        ' (128×128 cells), but fails with 3 columns because 512 Mod 3 = 2.
        If bitmap.PixelWidth > 4096 OrElse bitmap.PixelHeight > 4096 OrElse
           bitmap.PixelWidth Mod columns <> 0 OrElse bitmap.PixelHeight Mod rows <> 0 Then
            Throw New InvalidDataException("Weapon image must be at most 4096 pixels per axis and divide evenly into the frame grid.")
        End If
    End Sub

    Public Sub ImportImage(ByVal filePath As String)
        If String.IsNullOrEmpty(_contentRoot) Then Throw New InvalidDataException("Open a project before importing weapon images.")
        Dim extension = Path.GetExtension(filePath).ToLowerInvariant()
        If Not {".png", ".bmp", ".jpg", ".jpeg", ".tga"}.Contains(extension) Then Throw New InvalidDataException("Choose a PNG, BMP, JPG or TGA image.")
        Dim bytes = File.ReadAllBytes(filePath)
        ' With a 1×1 grid the remainder test always passes, so at import time only the decode and
        ' the 4096-pixel limit are checked; the grid fit is checked later by LoadImage.
        ValidateBitmap(GameUiView.DecodeImage(New MemoryStream(bytes, False)), 1, 1)
        ' The name comes from the first 16 hex digits of the file's SHA-256 plus the lowercased
        ' extension. Importing the same bytes again gives the same name, so the file is not
        ' written twice.
        Dim name = "weapon-" &
                   Convert.ToHexString(System.Security.Cryptography.SHA256.HashData(bytes)).Substring(0, 16).ToLowerInvariant() &
                   extension
        Dim folder = Path.Combine(_contentRoot, "weapons")
        Directory.CreateDirectory(folder)
        Dim target = Path.Combine(folder, name)
        If Not File.Exists(target) Then File.WriteAllBytes(target, bytes)
        _fields(NameOf(WeaponViewComponent.TexturePath)).Text = "proj:/weapons/" & name
        PreviewAnimation("idle")
    End Sub

    ''' <summary>
    ''' Both steps that can throw run before any field is assigned. If either fails, the previous
    ''' player, bitmap and settings stay as they were and the old preview keeps running.
    ''' </summary>
    Public Sub PreviewAnimation(ByVal action As String)
        Dim settings = ReadSettings()
        Dim bitmap = LoadImage(settings)
        _previewSettings = settings
        _bitmap = bitmap
        _player = New WeaponAnimationPlayer(settings, _reloadDuration)
        _player.Play(action)
        ' Restarting the clock stops the next tick from counting time spent parsing and decoding.
        _clock.Restart()
        _error.Text = ""
        DrawPreview()
    End Sub

    Public ReadOnly Property PreviewFrame As WeaponAnimationFrame
        Get
            ' With no image, or before the first successful preview, there is no frame to draw,
            ' and DrawPreview shows its empty-state message.
            Return If(_player Is Nothing OrElse _bitmap Is Nothing, Nothing,
                      _player.Capture(_bitmap.PixelWidth, _bitmap.PixelHeight))
        End Get
    End Property

    Private Sub DrawPreview()
        Dim frame = PreviewFrame
        If frame Is Nothing Then
            _image.Source = Nothing
            _state.Text = "No held weapon image assigned."
            Return
        End If
        ' Divides the sheet into cells. For example, 512×256 with 4 columns and 2 rows gives
        ' 128×128 cells; frame 5 sits at column 5 Mod 4 = 1 and row Floor(5 / 4) = 1, so the crop
        ' is (128, 128, 128, 128). VB's "/" is floating division, which is why Floor is needed.
        Dim cellWidth = CDbl(_bitmap.PixelWidth) / _previewSettings.Sheet.Columns
        Dim cellHeight = CDbl(_bitmap.PixelHeight) / _previewSettings.Sheet.Rows
        _image.Source =
            New CroppedBitmap(_bitmap,
                              New Int32Rect(CInt((frame.FrameIndex Mod _previewSettings.Sheet.Columns) * cellWidth),
                                            CInt(Math.Floor(frame.FrameIndex / _previewSettings.Sheet.Columns) * cellHeight),
                                            CInt(cellWidth), CInt(cellHeight)))
        ' Frame sizes and offsets are in canvas heights (360 px). Height 0.5 gives 180 px; with
        ' Aspect 1.5 the width is 270, and OffsetX 0.1 puts the left edge at 320 + 36 − 135 = 221.
        _image.Height = frame.Height * 360
        _image.Width = _image.Height * frame.Aspect
        Canvas.SetLeft(_image, 320 + frame.OffsetX * 360 - _image.Width / 2)
        ' With BottomOffset 0 the image's bottom edge sits on the canvas bottom; a positive value
        ' raises it by that many canvas heights.
        Canvas.SetTop(_image, 360 * (1 - frame.BottomOffset) - _image.Height)
        _state.Text = $"{frame.Action} · frame {frame.FrameIndex} · reload {_reloadDuration:0.##}s"
    End Sub

    Private Sub TryAccept()
        Try
            ' The image is loaded only to check it, and the bitmap is discarded. Setting
            ' DialogResult closes the dialog only if both steps succeed, and the caller then reads
            ' the Settings property, which parses the fields again.
            Dim settings = ReadSettings()
            LoadImage(settings)
            DialogResult = True
        Catch exception As Exception
            _error.Text = exception.Message
        End Try
    End Sub

    Private Sub TryImportDialog()
        Dim dialog As New OpenFileDialog With {
            .Filter = "Weapon images|*.png;*.bmp;*.jpg;*.jpeg;*.tga"
        }
        If dialog.ShowDialog(Me) <> True Then Return
        Try
            ImportImage(dialog.FileName)
        Catch exception As Exception
            _error.Text = exception.Message
        End Try
    End Sub

    Private Sub Advance()
        ' Measures time since the last tick and caps it at 0.1 s, so a stall such as a half-second
        ' UI freeze moves the animation forward by only 0.1 s instead of jumping.
        Dim delta = CSng(Math.Min(0.1, _clock.Elapsed.TotalSeconds))
        _clock.Restart()
        ' The clock restarts even while paused, so unpausing does not replay the paused time. The
        ' frame is still redrawn, so the preview keeps showing the frozen pose.
        If _paused.IsChecked <> True Then _player?.Advance(delta, _walking.IsChecked = True)
        DrawPreview()
    End Sub
End Class
