' Turns a weapon view definition into a drawable sprite frame each tick. WeaponAnimationPlayer
' holds the current action, its elapsed time, an idle timer, and a walk phase and weight. Play
' starts an action, Advance moves the timers and drops back to idle when an action ends, and
' Capture resolves the state into a WeaponAnimationFrame. That frame maps its atlas cell to
' texture coordinates, and Vertices emits a bottom-anchored quad in device coordinates.
Option Strict On
Option Explicit On

Imports TaldaNex.Engine.Core.Components

Namespace Core.Runtime
''' <summary>One deterministic screen sprite selected by a weapon animation player.</summary>
Public NotInheritable Class WeaponAnimationFrame
    ''' <summary>Atlas asset containing this frame.</summary>
    Public ReadOnly Property TexturePath As String
    ''' <summary>Clip currently playing.</summary>
    Public ReadOnly Property Action As String
    ''' <summary>Zero-based atlas frame index.</summary>
    Public ReadOnly Property FrameIndex As Integer
    ''' <summary>Left texture coordinate.</summary>
    Public ReadOnly Property U0 As Single
    ''' <summary>Top texture coordinate.</summary>
    Public ReadOnly Property V0 As Single
    ''' <summary>Right texture coordinate.</summary>
    Public ReadOnly Property U1 As Single
    ''' <summary>Bottom texture coordinate.</summary>
    Public ReadOnly Property V1 As Single
    ''' <summary>Screen height as a fraction of viewport height.</summary>
    Public ReadOnly Property Height As Single
    ''' <summary>Native image width divided by frame height.</summary>
    Public ReadOnly Property Aspect As Single
    ''' <summary>Centered bottom-screen horizontal offset.</summary>
    Public ReadOnly Property OffsetX As Single
    ''' <summary>Distance from the screen bottom.</summary>
    Public ReadOnly Property BottomOffset As Single

    Friend Sub New(settings As WeaponViewComponent, action As String, frame As Integer, aspect As Single, inset As System.Numerics.Vector2, x As Single, y As Single)
        _TexturePath = settings.TexturePath
        _Action = action
        _FrameIndex = frame
        _Height = settings.Height
        _Aspect = aspect
        _OffsetX = settings.OffsetX + x
        _BottomOffset = settings.BottomOffset - y
        ' Frames run row-major: with 4 columns and 2 rows, frame 6 is column 2, row 1, giving U
        ' 0.5–0.75 and V 0.5–1.0 before the inset pulls each edge in.
        Dim column = frame Mod settings.Sheet.Columns, sheetRow = frame \ settings.Sheet.Columns
        _U0 = column / CSng(settings.Sheet.Columns) + inset.X
        _V0 = sheetRow / CSng(settings.Sheet.Rows) + inset.Y
        _U1 = (column + 1) / CSng(settings.Sheet.Columns) - inset.X
        _V1 = (sheetRow + 1) / CSng(settings.Sheet.Rows) - inset.Y
    End Sub

    ''' <summary>Triangle positions and texture coordinates for bottom-center alignment.</summary>
    Public Function Vertices(width As Integer, viewportHeight As Integer) As Single()
        If width <= 0 OrElse viewportHeight <= 0 Then Return Array.Empty(Of Single)()
        ' Fractions are doubled because device coordinates span 2, and widths are scaled by
        ' viewportHeight/width: Height 0.5 and Aspect 1 on 1920x1080 give a quad 1.0 tall and
        ' 0.5625 wide, starting at -1 when BottomOffset is 0.
        Dim pixelHeight = Height * 2.0F, pixelWidth = pixelHeight * Aspect * viewportHeight / width, pixelOffsetX = OffsetX * 2.0F * viewportHeight / width, pixelBottom = -1.0F + BottomOffset * 2.0F
        Dim left = pixelOffsetX - pixelWidth / 2.0F, right = pixelOffsetX + pixelWidth / 2.0F, top = pixelBottom + pixelHeight
        ' Two triangles share the top-right and bottom-left corners, each vertex as x, y, u, v,
        ' for 24 floats, with V0 at the top.
        Return {
            left, top, U0, V0, right, top, U1, V0, left, pixelBottom, U0, V1,
            right, top, U1, V0, right, pixelBottom, U1, V1, left, pixelBottom, U0, V1
        }
    End Function
End Class

''' <summary>Plays idle, fire, reload, and equip clips from a weapon view definition.</summary>
Public NotInheritable Class WeaponAnimationPlayer
    Dim _Action As String = "idle", _Time, _IdleTime, _WalkTime, _Walking As Single
    Private ReadOnly _settings As WeaponViewComponent
    Private ReadOnly _reloadDuration As Single, _idleClip As SpriteClip

    Public Sub New(settings As WeaponViewComponent, reloadDuration As Single)
        settings.Validate()
        _settings = settings.Copy()
        _reloadDuration = reloadDuration
        _idleClip = _settings.Sheet.Clips.Single(Function(clip) clip.Name = "idle")
        If Not Single.IsFinite(reloadDuration) OrElse reloadDuration <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(reloadDuration))
    End Sub

    Public Sub Play(action As String)
        ' Names are matched case-sensitively, and replaying the current action restarts it from
        ' zero.
        If Not {"idle", "fire", "reload", "equip"}.Contains(action) Then Throw New ArgumentException("Unknown weapon animation.", NameOf(action))
        _Action = action
        _Time = 0
    End Sub

    Private Function Duration() As Single
        Select Case _Action
            Case "reload" : Return _reloadDuration
            Case "equip" : Return _settings.EquipDuration
            Case Else : Return _settings.Sheet.Clips.Single(Function(clip) clip.Name = _Action).Duration
        End Select
    End Function

    Public Sub Advance(delta As Single, Optional walking As Boolean = False)
        ' Zero, negative, NaN or infinite steps leave all timers untouched.
        If Not Single.IsFinite(delta) OrElse delta <= 0 Then Return
        ' The idle timer keeps running under other actions; a 2-second looping idle at 1.5 plus 1
        ' wraps to 0.5, while a non-looping one holds at 2.
        _IdleTime = If(_idleClip.Loop, (_IdleTime + delta) Mod _idleClip.Duration, Math.Min(_idleClip.Duration, _IdleTime + delta))
        _WalkTime = CSng((_WalkTime + delta * 9.0) Mod (Math.PI * 2))
        ' Eases the walk weight toward 1 or 0 at rate 12 per second: a 1/60 s step moves it a
        ' fifth of the way, and steps of 1/12 s or more snap.
        _Walking += (If(walking, 1.0F, 0.0F) - _Walking) * Math.Min(1.0F, delta * 12.0F)
        If _Action <> "idle" Then
            _Time += delta : If _Time >= Duration() Then _Action = "idle" : _Time = 0
        End If
    End Sub

    ''' <summary>Resolve the current clip and atlas frame.</summary>
    Public Function Capture(Optional textureWidth As Integer = 0, Optional textureHeight As Integer = 0) As WeaponAnimationFrame
        If _settings.TexturePath = "" Then Return Nothing
        Dim clip = _settings.Sheet.Clips.Single(Function(item) item.Name = _Action)
        Dim progress = If(_Action = "idle", 0.0F, Math.Clamp(_Time / Duration(), 0.0F, 1.0F))
        ' Progress is rescaled onto the clip's own length, so a 2-second reload over a 0.5-second
        ' clip at time 1 shows clip time 0.25; only idle loops.
        Dim frame = _settings.Sheet.Frame(_Action, If(_Action = "idle", _IdleTime, progress * clip.Duration), _Action = "idle" AndAlso clip.Loop)
        Dim x = MathF.Sin(_WalkTime) * _Walking * _settings.WalkBob
        ' Absolute cosine bobs vertically twice per sideways sway.
        Dim y = Math.Abs(MathF.Cos(_WalkTime)) * _Walking * _settings.WalkBob
        Select Case _Action
            ' sin(progress·π) rises from 0 to 1 at mid-action and back, lifting the sprite for
            ' fire and lowering it for reload.
            Case "fire" : y -= MathF.Sin(progress * MathF.PI) * _settings.Recoil
            Case "reload" : y += MathF.Sin(progress * MathF.PI) * _settings.Height * 0.6F
            ' Equip starts one full height down and eases up quadratically, so progress 0.5 leaves
            ' a quarter height.
            Case "equip" : y += (1 - progress) * (1 - progress) * _settings.Height
        End Select
        Dim aspect = 1.0F, inset As New System.Numerics.Vector2
        If textureWidth > 0 AndAlso textureHeight > 0 Then
            ' This is cell width over cell height: a 1024x512 atlas in 4 columns and 2 rows has
            ' 256x256 cells, giving aspect 1. Without sizes, the aspect stays 1 with no inset.
            aspect = CSng(textureWidth) / CSng(_settings.Sheet.Columns) / (CSng(textureHeight) / CSng(_settings.Sheet.Rows))
            inset = New System.Numerics.Vector2(0.5F / textureWidth, 0.5F / textureHeight)
        End If
        Return New WeaponAnimationFrame(_settings, _Action, frame, aspect, inset, x, y)
    End Function
End Class
End Namespace
