Imports System.IO
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Rendering.Grid
Imports StbImageSharp
Imports System.Text.Json
Imports System.Numerics
Namespace Rendering
''' <summary>Owns the disposable preview World used by the real scene ECS systems.</summary>
Public NotInheritable Class AppearancePreviewSession
    Public Const MapSize = 4
    Private ReadOnly _world As New World(), resources As EntityVisualResources
    Private ReadOnly _entity As New Entity(1)
    Private ReadOnly material As MaterialComponent
    Private ReadOnly materialState As MaterialStateComponent
    Private materialTime As Single
    Private ReadOnly state As AnimationStateComponent
    ''' <summary>Gets whether the entity material scrolls and can be previewed in motion.</summary>
    Public ReadOnly Property HasMaterialMotion As Boolean
        Get
            Return material IsNot Nothing AndAlso material.Scrolling
        End Get
    End Property
    ''' <summary>Gets finite clip names sourced from MeshComponent.ClipDurations.</summary>
    Public ReadOnly Property Clips As String()
    ''' <summary>Gets the selected finite clip, or empty for a static mesh.</summary>
    Public ReadOnly Property SelectedClip As String
        Get
            Return If(state?.Clip, "")
        End Get
    End Property
    ''' <summary>Gets the selected clip duration in seconds.</summary>
    Public ReadOnly Property Duration As Single
    ''' <summary>Gets the current preview time in finite seconds.</summary>
    Public ReadOnly Property Time As Single
        Get
            Return If(state?.Time, materialTime)
        End Get
    End Property
    ''' <summary>Gets or sets whether selected clips and material motion wrap during playback.</summary>
    Public Property Looping As Boolean
    ''' <summary>Gets whether the selected finite clip wraps during live preview playback.</summary>
    Public ReadOnly Property ClipLoops As Boolean
        Get
            ' This reports the clip's own loop flag, not the user-editable Looping property.
            Return state IsNot Nothing AndAlso resources.Clip(_world, _entity, SelectedClip).Item2
        End Get
    End Property
    ''' <summary>Gets whether the selected clip or Scrolling material is currently playing.</summary>
    Public ReadOnly Property IsPlaying As Boolean
    Private _speed As Single = 1
    ''' <summary>Gets or sets the finite preview speed multiplier.</summary>
    Public Property Speed As Single
        Get
            Return _speed
        End Get
        Set(value As Single)
            If Not Single.IsFinite(value) OrElse value < .01F OrElse value > 16 Then _
                Throw New InvalidDataException("Preview speed must be 0.01-16.")
            _speed = value
        End Set
    End Property
    ''' <summary>Creates one Drawable/Transform preview entity using existing scene validators.</summary>
    Public Sub New(data As EntityAppearance, vfs As IVirtualFileSystem, Optional transform As TransformComponent = Nothing,
            Optional enemy As EnemyComponent = Nothing)
        ' Exactly one of Sprite or Mesh must be set; this rejects both present and both absent.
        If data Is Nothing OrElse (data.Sprite Is Nothing) = (data.Mesh Is Nothing) Then _
            Throw New InvalidDataException("Choose a sprite or model for the preview.")
        Dim pose = If(transform, New TransformComponent()), entry As New SceneEntity With {.Id = 1, .Name = "Appearance preview"}
        ' The entity is always placed at Px=2, Py=2. Bounds subtracts this same offset, so both
        ' places must change together.
        entry.Components("TransformComponent") = JsonSerializer.SerializeToElement(New TransformComponent With {
            .Px = 2, .Py = 2, .Pz = 0, .Rx = pose.Rx, .Ry = pose.Ry, .Rz = pose.Rz, .Sx = pose.Sx, .Sy = pose.Sy, .Sz = pose.Sz},
            New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase})
        If data.Sprite IsNot Nothing Then
            entry.Components("SpriteComponent") = JsonSerializer.SerializeToElement(data.Sprite,
                New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase})
            ' Decoding the texture here makes a missing or undecodable sprite image fail
            ' construction, before any ECS state exists.
            Using input = vfs.OpenRead(data.Sprite.TexturePath)
                ImageResult.FromStream(input, ColorComponents.RedGreenBlueAlpha)
            End Using
        End If
        If data.Mesh IsNot Nothing Then entry.Components("MeshComponent") = JsonSerializer.SerializeToElement(data.Mesh,
            New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase})
        If data.Sheet IsNot Nothing Then entry.Components("SpriteAnimationComponent") = JsonSerializer.SerializeToElement(data.Sheet,
            New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase})
        If data.Material IsNot Nothing Then entry.Components("MaterialComponent") = JsonSerializer.SerializeToElement(data.Material,
            New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase})
        If data.Animation IsNot Nothing Then entry.Components("AnimationComponent") = JsonSerializer.SerializeToElement(data.Animation,
            New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase})
        If enemy IsNot Nothing Then
            entry.Components("EnemyComponent") = JsonSerializer.SerializeToElement(enemy,
                New JsonSerializerOptions With {.PropertyNamingPolicy = JsonNamingPolicy.CamelCase})
            entry.Components("HealthComponent") = New HealthComponent()
        End If
        Dim previewScene As New Scene("Appearance preview")
        previewScene.Entities.Add(entry)
        SceneEcsBridge.Instantiate(_world, previewScene)
        resources = New EntityVisualResources(vfs, _world)
        _world.TryGetComponent(_entity, material)
        _world.TryGetComponent(_entity, materialState)
        If data.Animation IsNot Nothing Then
            state = _world.GetComponent(Of AnimationStateComponent)(_entity)
            Clips = resources.ClipNames(_world, _entity)
            ' An empty DefaultClip falls back to the first clip, which fails if there are no
            ' clips. A DefaultClip that is not in Clips is rejected by SelectClip.
            SelectClip(If(data.Animation.DefaultClip <> "", data.Animation.DefaultClip, Clips(0)))
            ' The Speed setter validates the value, so out-of-range data makes construction throw.
            Speed = data.Animation.Speed
            Return
        End If
        Clips = Array.Empty(Of String)()
        If HasMaterialMotion Then
            ' A scrolling material with no animation gets a looping 60-second timeline. A static
            ' preview keeps Duration at 0.
            Duration = 60 : Looping = True
        End If
    End Sub
    ''' <summary>Selects a finite clip and makes preview state paused at its first frame.</summary>
    Public Sub SelectClip(name As String)
        If state Is Nothing OrElse Not Clips.Contains(name, StringComparer.Ordinal) _
            Then Throw New InvalidDataException("Choose an available preview clip.")
        Dim metadata = resources.Clip(_world, _entity, name)
        ' The session owns time and looping, so the component's own Loop stays off. Looping takes
        ' the clip's flag instead.
        state.Clip = name : state.Time = 0 : state.Manual = True : state.Loop = False
        ' Duration is a read-only auto property, so outside the constructor it can only be set
        ' through its backing field.
        _Duration = metadata.Item1 : Looping = metadata.Item2
    End Sub
    ''' <summary>Seeks both the preview clock and ECS system state.</summary>
    Public Sub Seek(seconds As Double)
        If Not Double.IsFinite(seconds) Then Throw New InvalidDataException("Preview time must be finite.")
        Dim clamped = CSng(Math.Clamp(seconds, 0, Duration))
        If state IsNot Nothing Then state.Time = clamped
        materialTime = clamped
        ' On a single-line If, all three colon-separated statements depend on the check. UV is
        ' zeroed before advancing by the absolute time, so the scroll offset is recomputed rather
        ' than accumulated.
        If materialState IsNot Nothing Then materialState.U = 0 : materialState.V = 0 : materialState.Advance(material, clamped)
    End Sub
    ''' <summary>Plays the selected clip or Scrolling material, restarting from its first frame when at the end.</summary>
    Public Sub Play()
        If state Is Nothing AndAlso Not HasMaterialMotion Then Exit Sub
        If Time >= Duration Then Seek(0)
        _isPlaying = True
    End Sub
    ''' <summary>Freezes the selected clip or Scrolling material clock.</summary>
    Public Sub Pause()
        _isPlaying = False
    End Sub
    ''' <summary>Stops, resets the clip, and refreshes visuals on the same ECS path.</summary>
    Public Sub [Stop]()
        Pause() : Seek(0)
    End Sub
    ''' <summary>Advances the real clock once using the production playback policy.</summary>
    ''' <returns>False when playback is paused or rejected; callers must not redraw then.</returns>
    Public Function Advance(seconds As Double) As Boolean
        If Not IsPlaying OrElse Not Double.IsFinite(seconds) OrElse seconds <= 0 Then Return False
        Dim oldTime = Time, oldPlaying = IsPlaying
        ' Each call advances at most 0.1 s before speed is applied. For example, a 0.5 s frame at
        ' speed 2 moves the time by 0.2 s.
        Dim advanced = Time + Math.Min(seconds, .1) * Speed
        ' Looping wraps with Mod. For example, time 1.9 plus 0.2 with duration 2 gives 0.1.
        ' Without looping, time is clamped to Duration.
        Dim newTime = If(Looping, advanced Mod Duration, Math.Min(advanced, Duration))
        ' When looping, the material advances by the full step even though the clip time wrapped,
        ' so scrolling keeps moving. Otherwise it advances only by the clamped delta, so scrolling
        ' stops at the end.
        Dim actualSeconds = If(Looping, Math.Min(seconds, .1) * Speed, newTime - oldTime)
        materialState?.Advance(material, actualSeconds)
        If state IsNot Nothing Then state.Time = CSng(newTime)
        materialTime = CSng(newTime)
        ' Non-looping playback stops at the last frame. Play then restarts it from 0.
        If Not Looping AndAlso Time >= Duration Then Pause()
        ' Returns True when the time moved, or when playback just paused at the end.
        Return oldTime <> Time OrElse oldPlaying <> IsPlaying
    End Function
    ''' <summary>Builds the identical ECS-selected visual captured from the real entity.</summary>
    Public Function CaptureActors() As ActorVisual()
        Return SceneActorVisuals.Build(_world, 0UI, resources)
    End Function
    ''' <summary>Computes a camera target and padded radius from captured actors and models.</summary>
    Public Function Bounds() As (Target As Vector3, Radius As Single)
        Dim lower As New Vector3(Single.PositiveInfinity), upper As New Vector3(Single.NegativeInfinity)
        For Each actor In CaptureActors()
            If actor.Model IsNot Nothing Then
                For Each point In actor.Model.Positions
                    ' Sprite actors map grid X/Y onto world X/Z, so the same offset of 2 is
                    ' removed from X and Z here.
                    Dim value = Vector3.Transform(point, actor.ModelTransform) - New Vector3(2, 0, 2)
                    lower = Vector3.Min(lower, value) : upper = Vector3.Max(upper, value)
                Next
            Else
                Dim origin = New Vector3(actor.X - 2, actor.Feet + actor.Height * .5F, actor.Y - 2)
                Dim extent = New Vector3(actor.Width * .5F, actor.Height * .5F, Math.Max(actor.Width, actor.Depth) * .5F)
                lower = Vector3.Min(lower, origin - extent) : upper = Vector3.Max(upper, origin + extent)
            End If
        Next
        ' With no actors the bounds stay infinite, so a unit radius around (0,1,0) is used.
        If Not Single.IsFinite(lower.LengthSquared()) Then Return (New Vector3(0, 1, 0), 1)
        ' The radius is half the box diagonal, with a minimum of 0.1. For example, a box from
        ' (-1,0,-1) to (1,2,1) gives target (0,1,0) and radius about 1.73.
        Return ((lower + upper) * .5F, Math.Max(.1F, (upper - lower).Length() * .5F))
    End Function
End Class
End Namespace
