Namespace Core.World.Grid

    ''' <summary>A grid map document: the board dimensions, its layer stack, and a camera.
    ''' Each layer is a width x height board at a distinct elevation; all layers share the map
    ''' dimensions.</summary>
    Public Class GridMap
        ''' <summary>
        ''' Validation accepts only version 1.
        ''' </summary>
        Public Property Version As Integer = 1
        Public Property Name As String = "Untitled"
        Public Property Width As Integer
        Public Property Height As Integer

        Public Property Layers As System.Collections.Generic.List(Of GridLayer)
        Public Property Camera As GridCamera

        Public Sub New(width As Integer, height As Integer)
            Me.Width = width
            Me.Height = height
            Me.Layers = New System.Collections.Generic.List(Of GridLayer)()
            ' Centers the camera across the width, so a width of 32 gives X = 16, pitched at -45.
            Me.Camera = New GridCamera(width * 0.5F, 1.0F, 15.0F, 0, -45)
        End Sub

        ''' <summary>Add a layer above all existing elevations. Returns the new layer.</summary>
        Public Function AddLayer(name As String) As GridLayer
            ' The new elevation is one above the highest existing Z, not the layer count. With
            ' elevations {0, 5} it gives 6, so elevations stay distinct as Validate requires.
            Dim z As Integer = If(Layers.Count = 0, 0, Layers.Max(Function(existingLayer) existingLayer.Z) + 1)
            ' The layer takes the map's dimensions so it passes the dimension check.
            Dim layer As New GridLayer(name, Width, Height, z)
            Layers.Add(layer)
            Return layer
        End Function
    End Class

End Namespace
