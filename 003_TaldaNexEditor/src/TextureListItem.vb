Imports System.Windows.Media.Imaging

''' <summary>
''' Plain holder pairing a texture's name and two paths with a thumbnail bitmap.
''' </summary>
Public Class TextureListItem
    Public Property Name As String
    Public Property PhysicalPath As String
    Public Property VfsPath As String
    Public Property Thumbnail As BitmapSource
End Class
