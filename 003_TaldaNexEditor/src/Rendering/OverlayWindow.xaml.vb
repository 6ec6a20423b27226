' Code-behind for a window that shows two text lines, both replaced together by SetTexts.
Imports System.Windows
Imports System.Windows.Controls

Namespace Rendering
Partial Public Class OverlayWindow
    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub SetTexts(line1Text As String, line2Text As String)
        Line1.Text = line1Text
        Line2.Text = line2Text
    End Sub
End Class
End Namespace
