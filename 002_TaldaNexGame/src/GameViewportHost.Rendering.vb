' Exposes renderer diagnostics and ray-tracing control to the rest of the launcher, and offers a
' one-shot frame capture. Each diagnostic read falls back to zero, an empty string or a
' placeholder text while no D3D12 device exists. The ray-tracing choice is kept in
' _allowRayTracing so it outlives device creation and level loads, where QueueLevelLighting
' applies it to the device again.
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Rendering.DX12
Imports TaldaNex.Engine.Rendering.Lighting

Partial Public Class GameViewportHost

#Region "Renderer synchronization entry points"
    Public Event PlayerStateChanged(player As GridPlayerController)
    Public Event PauseStateChanged(paused As Boolean)
    Public Event CombatStateChanged(combat As CombatSession)
    Public ReadOnly Property Combat As CombatSession
        Get
            Return _combat
        End Get
    End Property
    Public ReadOnly Property FrameDrawCount As Integer
        Get
            Return If(_device Is Nothing, 0, _device.LastFrameDrawCalls)
        End Get
    End Property
    Public ReadOnly Property ActorTextureFailures As Integer
        Get
            Return If(_device Is Nothing, 0, _device.ActorTextureFailures)
        End Get
    End Property
    Public ReadOnly Property WorldMaterialError As String
        Get
            Return If(_device?.WorldMaterialError, "")
        End Get
    End Property
    Public ReadOnly Property ShadowViewCount As Integer
        Get
            Return If(_device?.ShadowViewCount, 0)
        End Get
    End Property
    Public ReadOnly Property GpuFrameMilliseconds As Double
        Get
            Return If(_device?.GpuFrameMilliseconds, 0)
        End Get
    End Property

    ''' <summary>
    ''' Defaults to allowed and holds the caller's choice even while no device exists yet.
    ''' </summary>
    Private _allowRayTracing As Boolean = True

    Public Sub SetRayTracingAllowed(allowed As Boolean)
        _allowRayTracing = allowed
        _device?.SetRayTracingAllowed(allowed)
    End Sub

    Public ReadOnly Property RayTracingActive As Boolean
        Get
            Return _device IsNot Nothing AndAlso _device.RayTracingActive
        End Get
    End Property

    ''' <summary>
    ''' The placeholder text shows until BuildWindowCore has created the device.
    ''' </summary>
    Public ReadOnly Property RayTracingStatus As String
        Get
            Return If(_device?.RayTracingStatus, "Checking ray tracing support…")
        End Get
    End Property

    ''' <summary>
    ''' The current camera and combat presentation are queued before the capture, so the captured
    ''' frame shows the present state rather than the last tick's. It throws before BuildWindowCore
    ''' has made the device or after DestroyWindowCore has cleared it.
    ''' </summary>
    Public Function CaptureFrameAsync() As Task(Of CapturedFrame)
        If _device Is Nothing Then
            Throw New InvalidOperationException("Viewport is not initialized.")
        End If
        _device.QueueGridCamera(_player.CreateCamera())
        _device.QueueCombatPresentation(_combat.CapturePresentation())
        Return _device.CaptureFrameAsync()
    End Function

    Public ReadOnly Property IsPaused As Boolean
        Get
            Return _runtime.IsPaused
        End Get
    End Property

    Public ReadOnly Property IsPointerCaptured As Boolean
        Get
            Return _mouseCaptured
        End Get
    End Property
#End Region

End Class
