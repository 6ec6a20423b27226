Namespace Core.Components
''' <summary>One named run of frames in a sprite sheet.</summary>
Public Class SpriteClip
    Public Property Name As String = "idle"
    Public Property FirstFrame As Integer
    Public Property FrameCount As Integer = 1
    Public Property FramesPerSecond As Single = 10.0F
    Public Property [Loop] As Boolean = True

    Public ReadOnly Property Duration As Single
        Get
            Return FrameCount / FramesPerSecond
        End Get
    End Property
End Class

''' <summary>
''' A sprite sheet cut into Columns x Rows frames, numbered left to right then down, and the clips
''' that play runs of those frames.
''' </summary>
Public Class SpriteAnimationComponent
    Public Property Columns As Integer = 1
    Public Property Rows As Integer = 1
    Public Property Clips As New List(Of SpriteClip)

    ''' <summary>The sheet frame a clip shows after time seconds; a clip that does not loop holds its last frame.</summary>
    Public Function Frame(clip As String, time As Single, looped As Boolean) As Integer
        Dim found = Clips.Single(Function(item) item.Name = clip)
        Dim index = CInt(Math.Floor(Math.Max(0.0F, time) * found.FramesPerSecond))
        Return found.FirstFrame + If(looped, index Mod found.FrameCount, Math.Min(index, found.FrameCount - 1))
    End Function

    Public Sub Validate()
        If Columns < 1 OrElse Columns > 32 OrElse Rows < 1 OrElse Rows > 32 OrElse Clips Is Nothing OrElse Clips.Count = 0 Then Throw New System.IO.InvalidDataException("Sprite sheets need 1-32 columns and rows and at least one clip.")
        For Each clip In Clips
            If clip Is Nothing OrElse Not AnimationComponent.ValidClipName(clip.Name) OrElse Clips.Where(Function(item) item?.Name = clip.Name).Count() > 1 OrElse
               clip.FirstFrame < 0 OrElse clip.FrameCount < 1 OrElse clip.FirstFrame + clip.FrameCount > Columns * Rows OrElse
               Not Single.IsFinite(clip.FramesPerSecond) OrElse clip.FramesPerSecond < 0.1F OrElse clip.FramesPerSecond > 60.0F Then
                Throw New System.IO.InvalidDataException("Sprite clips need unique names, frames inside the sheet and 0.1-60 frames per second.")
            End If
        Next
    End Sub
End Class
End Namespace
