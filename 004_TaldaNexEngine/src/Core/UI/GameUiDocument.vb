' Holds an editable game UI layout made of a reference resolution and a list of screens, each with
' positioned widgets. Every field is a plain string or number, so the whole tree round-trips
' through System.Text.Json. The shared arrays list the allowed values for role, kind, border
' style, action and binding. Validate checks each field against those lists and numeric ranges in
' a first pass, then resolves references between screens in a second pass that needs the complete
' list.
Imports System.Text.Json.Serialization

Namespace Core.UI
    Public Class GameUiDocument
        ''' <summary>
        ''' Allowed values are matched with ordinal, case-sensitive Contains, so "hud" is not
        ''' accepted for "Hud".
        ''' </summary>
        Public Shared ReadOnly ScreenRoles() As String = {"Hud", "MainMenu", "Pause", "Cutscene", "Death", "Complete", "Custom"}
        Public Shared ReadOnly WidgetKinds() As String = {"Panel", "Text", "Button", "Image", "Progress"}
        Public Shared ReadOnly BorderStyles() As String = {"Default", "Solid", "Borderless"}
        Public Shared ReadOnly Actions() As String = {"None", "Resume", "NewGame", "Continue", "Restart", "MainMenu", "ShowScreen", "CloseScreen", "Audio", "Controls", "Quit"}
        Public Shared ReadOnly Bindings() As String = {"None", "Health", "Ammo", "Armor"}
        Public Property Version As Integer = 1
        Public Property Width As Double = 1280
        Public Property Height As Double = 720
        Public Property Screens As New List(Of GameUiScreen)

        ''' <summary>
        ''' Makes a deep copy by serializing to JSON and reading it back, so the result shares no
        ''' screen or widget lists with this instance.
        ''' </summary>
        Public Function Copy() As GameUiDocument
            Return System.Text.Json.JsonSerializer.Deserialize(Of GameUiDocument)(System.Text.Json.JsonSerializer.Serialize(Me))
        End Function

        ''' <summary>
        ''' Throws InvalidDataException at the first rule broken and changes nothing in the
        ''' document.
        ''' </summary>
        Public Sub Validate()
            If Version <> 1 OrElse Not ValidNumber(Width, 320, 7680) OrElse Not ValidNumber(Height, 200, 4320) OrElse Screens Is Nothing OrElse Screens.Count > 64 Then Throw New System.IO.InvalidDataException("UI needs version 1, a valid reference resolution and at most 64 screens.")
            Dim screenIds As New HashSet(Of String)(StringComparer.Ordinal), roles As New HashSet(Of String)(StringComparer.Ordinal), names As New HashSet(Of String)(StringComparer.Ordinal)
            For Each screen In Screens
                If screen Is Nothing OrElse Not ValidId(screen.Id) OrElse Not screenIds.Add(screen.Id) OrElse String.IsNullOrWhiteSpace(screen.Name) OrElse screen.Name.Length > 80 OrElse Not names.Add(screen.Name) OrElse Not ScreenRoles.Contains(screen.Role) OrElse screen.Widgets Is Nothing OrElse screen.Widgets.Count > 256 Then Throw New System.IO.InvalidDataException("UI screens need unique IDs and names, a supported role and at most 256 widgets.")
                ' Custom and Cutscene screens may repeat, but every other role, such as Hud or
                ' MainMenu, may appear on at most one screen.
                If screen.Role <> "Custom" AndAlso screen.Role <> "Cutscene" AndAlso Not roles.Add(screen.Role) Then Throw New System.IO.InvalidDataException($"Only one UI screen may use the {screen.Role} role.")
                ' Widget IDs only need to be unique within their own screen, so two screens may
                ' reuse one.
                Dim widgetIds As New HashSet(Of String)(StringComparer.Ordinal)
                For Each widget In screen.Widgets
                    ' Positions may be negative, down to minus the largest reference size, but
                    ' width and height must be at least 1. Value must lie in 0 to 1, and Text may
                    ' be empty but not null.
                    If widget Is Nothing OrElse Not ValidId(widget.Id) OrElse Not widgetIds.Add(widget.Id) OrElse Not WidgetKinds.Contains(widget.Kind) OrElse String.IsNullOrWhiteSpace(widget.Name) OrElse widget.Name.Length > 80 OrElse Not ValidNumber(widget.X, -7680, 7680) OrElse Not ValidNumber(widget.Y, -4320, 4320) OrElse Not ValidNumber(widget.Width, 1, 7680) OrElse Not ValidNumber(widget.Height, 1, 4320) OrElse Not ValidNumber(widget.FontSize, 6, 300) OrElse Not ValidNumber(widget.Value, 0, 1) OrElse Not ValidColor(widget.Foreground) OrElse Not ValidColor(widget.Background) OrElse widget.Text Is Nothing OrElse widget.Text.Length > 4096 OrElse Not Bindings.Contains(widget.Binding) OrElse Not Actions.Contains(widget.Action) Then Throw New System.IO.InvalidDataException($"Invalid UI widget in '{screen.Name}'. Check size, colors, text, binding and action.")
                    ' A blank BorderColor passes, and any other value must be a six- or
                    ' eight-digit hex color. Null is still rejected.
                    If Not BorderStyles.Contains(widget.BorderStyle) OrElse Not ValidNumber(widget.BorderWidth, 0, 64) OrElse Not ValidNumber(widget.CornerRadius, 0, 256) OrElse widget.BorderColor Is Nothing OrElse (widget.BorderColor <> "" AndAlso Not ValidColor(widget.BorderColor)) Then Throw New System.IO.InvalidDataException("UI borders need Default, Solid or Borderless, width 0–64, corner radius 0–256 and a hex color (or blank to use the foreground).")
                    If widget.Image Is Nothing Then Throw New System.IO.InvalidDataException("UI image paths cannot be null.")
                    ' An Image widget always has its path checked, so an empty path fails there.
                    ' Other kinds are checked only when they carry a path.
                    If widget.Kind = "Image" OrElse widget.Image <> "" Then ValidateImagePath(widget.Image)
                Next
            Next
            ' The first pass has already rejected null screens and widgets, so these lookups can
            ' read every screen's fields without null checks.
            For Each screen In Screens
                For Each widget In screen.Widgets
                    If widget.Action = "MainMenu" AndAlso Not Screens.Any(Function(item) item.Role = "MainMenu") Then Throw New System.IO.InvalidDataException("A MainMenu action needs a screen with the MainMenu role.")
                    ' A ShowScreen target matches a screen by either its ID or its name, e.g.
                    ' Target "Options" finds a screen named Options.
                    If widget.Action = "ShowScreen" AndAlso Not Screens.Any(Function(item) item.Id = widget.Target OrElse item.Name = widget.Target) Then Throw New System.IO.InvalidDataException($"Button '{widget.Name}' targets a missing UI screen.")
                Next
            Next
        End Sub

        ''' <summary>
        ''' The range is inclusive at both ends, and NaN and infinities are rejected. For example,
        ''' ValidNumber(7680, 320, 7680) is True.
        ''' </summary>
        Public Shared Function ValidNumber(value As Double, minimum As Double, maximum As Double) As Boolean
            Return Double.IsFinite(value) AndAlso value >= minimum AndAlso value <= maximum
        End Function

        Private Shared Function ValidId(value As String) As Boolean
            ' Accepts only the 32-hex-digit GUID form with no hyphens or braces, which is the form
            ' the screen and widget classes generate for new IDs.
            Return Guid.TryParseExact(value, "N", Nothing)
        End Function

        Public Shared Function ValidColor(value As String) As Boolean
            ' Requires '#' followed by exactly six or eight hex digits in either case, so
            ' three-digit shorthand and color names fail.
            Return value IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(value, "^#(?:[0-9A-Fa-f]{6}|[0-9A-Fa-f]{8})$")
        End Function

        Public Shared Sub ValidateImagePath(value As String)
            If String.IsNullOrWhiteSpace(value) OrElse Not value.StartsWith("proj:/", StringComparison.Ordinal) OrElse value.Contains("\"c) OrElse value.Substring(6).Split("/"c).Any(Function(part) part = ".." OrElse part = "." OrElse part = "" OrElse part.Contains(":"c)) Then Throw New System.IO.InvalidDataException("UI images must use a project path such as proj:/textures/logo.png.")
            ' The extension check ignores case, so "logo.PNG" is accepted.
            If {".png", ".jpg", ".jpeg", ".bmp", ".tga"}.Contains(System.IO.Path.GetExtension(value).ToLowerInvariant()) = False Then Throw New System.IO.InvalidDataException("UI images support PNG, JPEG, BMP and TGA.")
        End Sub
    End Class

    Public Class GameUiScreen
        Public Property Id As String = Guid.NewGuid().ToString("N")
        ''' <summary>
        ''' Two screens left with this default name fail Validate, which requires unique names.
        ''' </summary>
        Public Property Name As String = "Screen"
        Public Property Role As String = "Custom"
        Public Property PauseGame As Boolean = True
        Public Property Widgets As New List(Of GameUiWidget)
        Public Overrides Function ToString() As String
            Return $"{Name} ({Role})"
        End Function
    End Class

    Public Class GameUiWidget
        Public Property Id As String = Guid.NewGuid().ToString("N")
        Public Property Name As String = "Widget"
        Public Property Kind As String = "Text"
        Public Property X As Double = 40
        Public Property Y As Double = 40
        Public Property Width As Double = 300
        Public Property Height As Double = 60
        Public Property Text As String = "Text"
        Public Property FontSize As Double = 24
        Public Property Foreground As String = "#FFFFFF"
        Public Property Background As String = "#CC152231"
        Public Property Image As String = ""
        Public Property BorderStyle As String = "Default"
        Public Property BorderColor As String = ""
        Public Property BorderWidth As Double = 1
        Public Property CornerRadius As Double
        ''' <summary>Returns the border thickness to draw: zero when borderless, or for the default style on anything but a button.</summary>
        Public Function EffectiveBorderWidth() As Double
            ' For example, a Panel with Default style and BorderWidth 4 draws 0, the same Panel
            ' with Solid draws 4, and a Button with Default keeps 4.
            If BorderStyle = "Borderless" OrElse (BorderStyle = "Default" AndAlso Kind <> "Button") Then Return 0
            Return BorderWidth
        End Function
        Public Property Binding As String = "None"
        Public Property Value As Double = 1
        Public Property Action As String = "None"
        ''' <summary>
        ''' Validate reads this only for the ShowScreen action, matching it to a screen's ID or
        ''' name.
        ''' </summary>
        Public Property Target As String = ""
        Public Overrides Function ToString() As String
            Return $"{Name} / {Kind}"
        End Function
    End Class
End Namespace
