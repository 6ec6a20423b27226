' Builds, in code, a modal dialog that edits a copy of a GameClientConfig together with an export
' flag. The constructor lays out labelled text boxes and check boxes in one StackPanel through the
' Field and Toggle helpers, then wires the apply button. On apply, the handler parses the
' resolution, builds a fresh config from the controls and validates it. Only after that does it
' assign Settings and ExportConfig and set DialogResult to True. Any exception shows its message
' in the red status line and leaves the dialog open.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports TaldaNex.Engine.Core.Config

Namespace UI
''' <summary>
''' Edits the disposable [GameClientConfig] before a game build.
''' </summary>
Public Class ClientConfigWindow
    Inherits Window

    ''' <summary>
    ''' Starts as a serialization round-trip copy of the caller's config and is replaced by a new
    ''' instance only when apply succeeds.
    ''' </summary>
    Public Property Settings As GameClientConfig
    ''' <summary>
    ''' Assigned from the export check box only on a successful apply; until then it keeps its
    ''' default value.
    ''' </summary>
    Public Property ExportConfig As Boolean

    Public Sub New(config As GameClientConfig, export As Boolean)
        Title = "Game build settings"
        Width = 480
        Height = 560
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner

        ' Never mutate project settings while the user is still making up their mind.
        Settings = JsonSerializer.Deserialize(Of GameClientConfig)(JsonSerializer.Serialize(config))

        Dim root As New StackPanel With {.Margin = New Thickness(20)}
        Content = root

        Dim cbExport As New CheckBox With {
            .Content = "Export and load a client config file with the game",
            .IsChecked = export,
            .Margin = New Thickness(0, 0, 0, 16)}
        root.Children.Add(cbExport)

        root.Children.Add(New TextBlock With {
            .Text = "Build writes <package-name>.client.json beside the package. You can edit it before launching the game.",
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 14)})
        ' Each helper returns its control so the apply handler can read the values back later;
        ' numbers are rendered with the invariant culture.
        Dim txtTitle = Field(root, "Window title (blank uses the game name)", Settings.Title)
        Dim txtWidth = Field(root, "Initial viewport width", Settings.Width.ToString(CultureInfo.InvariantCulture))
        Dim txtHeight = Field(root, "Initial viewport height", Settings.Height.ToString(CultureInfo.InvariantCulture))
        Dim cbFullscreen = Toggle(root, "Fullscreen (borderless desktop)", Settings.Fullscreen)
        Dim cbBorderless = Toggle(root, "Hide the Windows title bar and borders", Settings.Borderless)
        Dim cbHideUi = Toggle(root, "Hide existing client toolbar and status panels", Settings.HideWindowUi)
        Dim cbResizable = Toggle(root, "Allow resizing in windowed mode", Settings.Resizable)

        Dim status As New TextBlock With {
            .TextWrapping = TextWrapping.Wrap,
            .Foreground = Brushes.Firebrick,
            .Margin = New Thickness(0, 12, 0, 0)}
        root.Children.Add(status)

        Dim buttons As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 16, 0, 0)}
        root.Children.Add(buttons)
        ' IsCancel lets Escape or this button close the dialog without running the apply handler,
        ' so Settings stays the initial copy.
        Dim cancel As New Button With {.Content = "Cancel", .IsCancel = True, .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
        buttons.Children.Add(cancel)
        Dim save As New Button With {.Content = "Apply to project", .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
        buttons.Children.Add(save)
        AddHandler save.Click, Sub()
                                   Try

                                       Dim width As Integer
                                       Dim height As Integer
                                       ' OrElse stops at the first failure, so "1280.5" or a blank
                                       ' width throws without parsing the height, and the catch
                                       ' shows the message.
                                       If Not Integer.TryParse(txtWidth.Text, width) OrElse Not Integer.TryParse(txtHeight.Text, height) Then _
                                           Throw New InvalidDataException("Resolution must use whole numbers.")

                                       ' A new instance is built instead of editing Settings, so a
                                       ' failed Validate leaves the current Settings untouched.
                                       Dim updated As New GameClientConfig With {
                                               .Width = width,
                                               .Height = height,
                                               .Title = txtTitle.Text,
                                               .Fullscreen = cbFullscreen.IsChecked.GetValueOrDefault,
                                               .Borderless = cbBorderless.IsChecked.GetValueOrDefault,
                                               .HideWindowUi = cbHideUi.IsChecked.GetValueOrDefault,
                                               .Resizable = cbResizable.IsChecked.GetValueOrDefault}
                                       ' Anything Validate throws goes to the catch before
                                       ' Settings or ExportConfig change.
                                       updated.Validate
                                       Me.Settings = updated
                                       Me.ExportConfig = cbExport.IsChecked.GetValueOrDefault
                                       ' In a dialog opened with ShowDialog, setting DialogResult
                                       ' closes the window, and the caller sees True.
                                       DialogResult = True
                                   Catch ex As Exception
                                       ' The dialog stays open so the user can correct the input
                                       ' and try again.
                                       status.Text = ex.Message
                                   End Try
                               End Sub
    End Sub    

    ''' <summary>
    ''' Adds a caption TextBlock followed by a TextBox, in panel order. The box keeps the caption in
    ''' its Tag.
    ''' </summary>
    Private Shared Function Field(panel As Panel, label As String, value As String) As TextBox
        panel.Children.Add(New TextBlock With {.Text = label})
        Dim box As New TextBox With {.Tag = label, .Text = value, .Margin = New Thickness(0, 4, 0, 10)}
        panel.Children.Add(box)
        Return box
    End Function

    ''' <summary>
    ''' Adds a single check box whose caption is its own content, so no separate label is needed.
    ''' </summary>
    Private Shared Function Toggle(panel As Panel, label As String, value As Boolean) As CheckBox
        Dim box As New CheckBox With {.Content = label, .IsChecked = value, .Margin = New Thickness(0, 5, 0, 5)}
        panel.Children.Add(box)
        Return box
    End Function
End Class
End Namespace
