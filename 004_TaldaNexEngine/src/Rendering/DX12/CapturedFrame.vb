' Immutable holder pairing a frame's width and height with its pixel bytes; the constructor keeps
' the array it is given.
Namespace Rendering.DX12

    ''' <summary>CPU-readable pixel readback of a frame, with its size.</summary>
    Public Class CapturedFrame
        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Height As Integer
        Public ReadOnly Property Pixels As Byte()

        Public Sub New(width As Integer, height As Integer, pixels As Byte())
            Me.Width = width
            Me.Height = height
            Me.Pixels = pixels
        End Sub
    End Class

End Namespace
