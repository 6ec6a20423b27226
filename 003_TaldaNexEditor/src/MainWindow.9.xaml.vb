' Manages a floating stats overlay for the editor window. OnOverlayToggle flips the shared
' visibility flag, creates the overlay window on first show, reuses it afterwards, and refreshes
' its text before showing it. UpdateOverlayContent reads frame timing from the DirectX 12 host
' inside each viewport's RootGrid. FindVisualChild is a recursive visual-tree search helper.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports TaldaNex.Engine.Animations
Imports TaldaNex.Engine.Audio
Imports TaldaNex.Engine.Core.Gameplay
Imports TaldaNex.Engine.Core.Logging
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.UI
Imports TaldaNex.Editor.GridEditor
Imports TaldaNex.Editor.Rendering
Imports TaldaNex.Editor.ProjectBuilder
Imports TaldaNex.Editor.World
Imports Microsoft.Win32
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports TaldaNex.Engine.Core.Scripting

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ' Generic visual tree search for overlay
    Private Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing
        
        ' Depth-first, pre-order search: each child is tested before its descendants, so the first
        ' match in that order wins, and Nothing comes back when there is no match or no parent.
        For i = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            If TypeOf child Is T Then
                Return DirectCast(child, T)
            End If
            Dim result = FindVisualChild(Of T)(child)
            If result IsNot Nothing Then Return result
        Next
        Return Nothing
    End Function
    
    Private Sub OnOverlayToggle()
        _overlayVisible = Not _overlayVisible
        
        If _overlayVisible Then
            If _overlayWindow Is Nothing Then
                _overlayWindow = New OverlayWindow()
            End If
            ' The position is recomputed on every show, so the overlay opens 10 right and 30 down
            ' from the main window's current spot, but it does not follow later moves.
            _overlayWindow.Left = Me.Left + 10
            _overlayWindow.Top = Me.Top + 30
            UpdateOverlayContent()
            _overlayWindow.Show()
            Console.WriteLine("Overlay: Shown")
        Else
            If _overlayWindow IsNot Nothing Then
                ' Hiding rather than closing keeps the instance for the next toggle.
                _overlayWindow.Hide()
                Console.WriteLine("Overlay: Hidden")
            End If
        End If
    End Sub
    
    Private Sub UpdateOverlayContent()
        If _overlayWindow Is Nothing Then Return
        
        ' Find ViewportHost(s) and get stats
        Dim viewports = FindVisualChildren(Of ViewportHost)(Me)
        Dim fpsText = "TaldaNex Engine"
        Dim statsText = "F9 to toggle"
        
        For Each viewport In viewports
            Dim grid = TryCast(viewport.FindName("RootGrid"), Grid)
            If grid IsNot Nothing Then
                For Each child As UIElement In grid.Children
                    Dim dx = TryCast(child, TaldaNex.Editor.Rendering.Dx12HwndHost)
                    If dx IsNot Nothing Then
                        ' A frame time of 16.0 ms gives 1000 / 16.0 = 62.5 FPS. A zero or negative
                        ' time yields 0 instead of dividing.
                        Dim fps = If(dx.LastFrameTimeMs > 0, 1000.0 / dx.LastFrameTimeMs, 0)
                        fpsText = $"FPS: {fps:F1} ({dx.LastFrameTimeMs:F1}ms)"
                        statsText = $"Draws: {dx.LastFrameDrawCalls} | {dx.BackbufferWidth}x{dx.BackbufferHeight}"
                        ' Exit For leaves only the inner loop, so a later viewport with a host
                        ' overwrites these texts. If no host is found, the default texts remain.
                        Exit For
                    End If
                Next
            End If
        Next
        
        _overlayWindow.SetTexts(fpsText, statsText)
    End Sub

End Class
