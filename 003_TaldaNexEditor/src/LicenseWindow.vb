' Builds the licence dialog in code and sends every server action through RunAsync. Each button
' handler passes an EngineLicense.Client call to RunAsync. RunAsync disables the action buttons,
' shows a busy line and awaits the call. It then redraws the status block from the returned
' status, or from the client's current one. Check and Deactivate add their own confirmation only
' when RunAsync has left the message line empty, which it does only for a successful result.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Navigation
Imports Prilerio.Licensing
Imports TaldaNex.Editor.Logging
Imports TaldaNex.Engine.Core.Licensing

''' <summary>
''' Small licence wizard: enter a key, activate it against the server, deactivate
''' a seat, or just re-check. Reads the live <see cref="EngineLicense.Client"/>, so
''' a fresh activation unlocks build packaging immediately.
''' </summary>
Public Class LicenseWindow
    Inherits Window

    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 10)}
    Private ReadOnly _key As New TextBox With {.Padding = New Thickness(4), .Margin = New Thickness(0, 2, 0, 8)}
    ''' <summary>
    ''' MinHeight keeps a line reserved under the link even while no message is shown.
    ''' </summary>
    Private ReadOnly _message As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 8), .MinHeight = 18}
    ''' <summary>
    ''' IsDefault lets Enter trigger Activate, and IsCancel on Close below binds it to Escape.
    ''' </summary>
    Private ReadOnly _activate As New Button With {.Content = "Activate", .IsDefault = True, .MinWidth = 90, .Margin = New Thickness(0, 0, 6, 0)}
    Private ReadOnly _check As New Button With {.Content = "Check licence now", .MinWidth = 120, .Margin = New Thickness(0, 0, 6, 0)}
    Private ReadOnly _deactivate As New Button With {.Content = "Deactivate this computer", .MinWidth = 150, .Margin = New Thickness(0, 0, 6, 0)}
    Private ReadOnly _close As New Button With {.Content = "Close", .IsCancel = True, .MinWidth = 80}

    ''' <param name="reason">Optional line explaining why the window opened (e.g. from the build gate).</param>
    Public Sub New(Optional reason As String = Nothing)
        Title = "TaldaNex licence"
        Width = 520
        SizeToContent = SizeToContent.Height
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize

        Dim panel As New StackPanel With {.Margin = New Thickness(12)}
        ' The optional reason line is added only when the caller passed non-blank text, so a plain
        ' open starts with the fixed notice.
        If Not String.IsNullOrWhiteSpace(reason) Then panel.Children.Add(New TextBlock With {.Text = reason, .TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 8)})
        panel.Children.Add(New TextBlock With {.Text = "Editing and play-testing are free. Building a release game package requires an active licence.", .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)})

        panel.Children.Add(_status)
        panel.Children.Add(New TextBlock With {.Text = "Licence key"})
        panel.Children.Add(_key)

        Dim store As New Hyperlink(New Run("Buy a licence at https://store.example/")) With {.NavigateUri = New System.Uri("https://store.example/")}
        ' The handler opens the address with the shell so it reaches the default browser, and
        ' marks the event handled to stop further routing.
        AddHandler store.RequestNavigate, Sub(s As Object, e As RequestNavigateEventArgs)
                                              Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True})
                                              e.Handled = True
                                          End Sub
        panel.Children.Add(New TextBlock(store) With {.Margin = New Thickness(0, 0, 0, 4)})
        panel.Children.Add(_message)

        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        For Each b In {_activate, _check, _deactivate, _close} : buttons.Children.Add(b) : Next
        panel.Children.Add(buttons)
        Content = panel

        AddHandler _activate.Click, AddressOf OnActivateClick
        AddHandler _check.Click, AddressOf OnCheckClick
        AddHandler _deactivate.Click, AddressOf OnDeactivateClick

        ' The first view shows the client's cached status, and no request is made until a button
        ' is pressed.
        ShowStatus(EngineLicense.Client.Status)
    End Sub

    Private Sub ShowStatus(status As LicenseStatus)
        ' The first line is always the state label plus the client's message. Key, seat and expiry
        ' details follow only for a known state with a non-empty key.
        Dim lines As New List(Of String) From {StateLabel(status.State) & " — " & status.Message}
        If status.State <> LicenseState.Unknown AndAlso status.LicenseKey <> "" Then
            lines.Add("Key: " & status.MaskedKey & If(status.Tier <> "", "   Edition: " & status.Tier, ""))
            ' If SeatsUsed is 2 and SeatsTotal is 0, this shows "Computers: 2 of unlimited"; if
            ' SeatsTotal is 3, it shows "2 of 3". The line is skipped when both counts are 0.
            If status.SeatsTotal > 0 OrElse status.SeatsUsed > 0 Then lines.Add($"Computers: {status.SeatsUsed} of {If(status.SeatsTotal = 0, "unlimited", status.SeatsTotal.ToString())}")
            If status.ExpiresAt.HasValue Then lines.Add("Works offline until: " & status.ExpiresAt.Value.LocalDateTime.ToString("g"))
        End If
        _status.Text = String.Join(Environment.NewLine, lines)
        ' Check and Deactivate stay disabled while the state is Unknown, because there is no
        ' activation to act on.
        _deactivate.IsEnabled = status.State <> LicenseState.Unknown
        _check.IsEnabled = status.State <> LicenseState.Unknown
    End Sub

    Private Shared Function StateLabel(state As LicenseState) As String
        Select Case state
            Case LicenseState.Licensed : Return "Licensed"
            Case LicenseState.GracePeriod : Return "Online check needed"
            Case LicenseState.Revoked : Return "Licence revoked"
            ' Unknown and any other unlisted state read as "Not activated".
            Case Else : Return "Not activated"
        End Select
    End Function

    Private Async Function RunAsync(operation As Func(Of Task(Of LicenseResult)), busyText As String) As Task
        ' All three action buttons are disabled, so a second request cannot start while one is in
        ' flight.
        _activate.IsEnabled = False : _check.IsEnabled = False : _deactivate.IsEnabled = False
        _message.Text = busyText
        Try
            Dim result = Await operation()
            ' A successful result clears the line. Callers test for that empty text to decide
            ' whether to show their own success wording.
            _message.Text = If(result.Success, "", result.Message)
            ' When the result carries no status, the client's current status is used instead.
            ShowStatus(If(result.Status, EngineLicense.Client.Status))
        Catch ex As Exception
            _message.Text = "Licence request failed: " & ex.Message
            ShowStatus(EngineLicense.Client.Status)
        Finally
            ' Only Activate is re-enabled here, because ShowStatus has already set Check and
            ' Deactivate from the new state.
            _activate.IsEnabled = True
        End Try
        EditorLog.Append("Licence: " & EngineLicense.Client.Status.ToString())
    End Function

    Private Async Sub OnActivateClick(sender As Object, e As RoutedEventArgs)
        ' The key is trimmed, and a blank entry stops before any request is sent.
        Dim key = _key.Text.Trim()
        If key = "" Then
            _message.Text = "Enter your licence key."
            Return
        End If

        Await RunAsync(Function() EngineLicense.Client.ActivateAsync(key), "Activating…")

        ' After a licensed outcome this message replaces RunAsync's text and the key box is
        ' emptied.
        If EngineLicense.IsLicensed Then
            _message.Text = "Activated. You can now build release packages."
            _key.Clear()
        End If
    End Sub

    Private Async Sub OnCheckClick(sender As Object, e As RoutedEventArgs)
        Await RunAsync(Function() EngineLicense.Client.ValidateAsync(), "Checking licence…")
        If EngineLicense.IsLicensed AndAlso _message.Text = "" Then _message.Text = "Licence is valid."
    End Sub

    Private Async Sub OnDeactivateClick(sender As Object, e As RoutedEventArgs)
        ' Any answer other than Yes returns without contacting the server.
        If MessageBox.Show(Me, "Deactivate this computer? This frees a seat; you will need the key to activate again.", Title, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return

        Await RunAsync(Function() EngineLicense.Client.DeactivateAsync(), "Deactivating…")
        If Not EngineLicense.IsLicensed AndAlso _message.Text = "" Then _message.Text = "This computer has been deactivated."
    End Sub
End Class
