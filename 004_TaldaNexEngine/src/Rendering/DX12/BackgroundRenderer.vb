' Runs the engine loop on a background thread. Each pass advances the runtime by the wall-clock
' time since the previous pass, then draws a frame or a clear colour depending on device
' readiness, then paces itself. Start and Stop share the _running flag with the loop, and
' SignalActivity shares the idle timer that chooses between a 16 ms idle sleep and VSync or yield
' pacing. Tick and render exceptions are logged and the loop carries on.
Imports TaldaNex.Engine.Core.Runtime
Imports Vortice.Mathematics

Namespace Rendering.DX12

    ''' <summary>Owns a dedicated background thread that ticks the runtime and renders frames.
    ''' Pacing: a short sleep when idle or when the swapchain is not ready, the frame slot wait
    ''' with VSync on, and Thread.Yield() with VSync off.</summary>
    Public Class BackgroundRenderer

        Private Shared Sub BGDiag(msg As String)
            RenderDiagnostics.Write("BG", msg)
        End Sub

        Private ReadOnly _host As D3D12DeviceHost
        Private ReadOnly _runtime As EngineRuntime
        Private _thread As Threading.Thread
        Private _running As Boolean
        Private _lastFpsLog As DateTime = DateTime.MinValue
        Private _frames As Integer = 0
        Private _lastActivity As DateTime = DateTime.UtcNow

        Public Sub New(host As D3D12DeviceHost, runtime As EngineRuntime)
            _host = host
            _runtime = runtime
        End Sub

        Public Sub Start()
            ' Repeated calls while running do nothing; as a background thread, the loop does not
            ' keep the process alive on its own.
            If _running Then Return
            _running = True
            _thread = New Threading.Thread(AddressOf RenderLoop)
            _thread.IsBackground = True
            _thread.Start()
        End Sub

        Public Sub [Stop]()
            _running = False
            If _thread IsNot Nothing Then
                ' Join returns once the loop sees _running as False at the top of a pass, so Stop
                ' can block through the current pass, including its sleep or frame wait.
                _thread.Join()
                _thread = Nothing
            End If
        End Sub

        Public Sub SignalActivity()
            _lastActivity = DateTime.UtcNow
        End Sub

        Private Sub RenderLoop()
            Try
                Dim lastTickTime As DateTime = DateTime.UtcNow
                Dim renderCount As Integer = 0
                While _running
                    Dim now As DateTime = DateTime.UtcNow
                    ' The delta covers everything since the last pass, sleeps included, so a pass
                    ' following a 16 ms idle sleep ticks with roughly 0.016 seconds.
                    Dim deltaTime As Single = CSng((now - lastTickTime).TotalSeconds)
                    lastTickTime = now

                    Try
                        If _runtime IsNot Nothing Then _runtime.Tick(deltaTime)
                    Catch ex As Exception
                        BGDiag("RenderLoop: runtime.Tick exception: " & ex.Message)
                    End Try

                    ' The runtime is still ticked while no swapchain exists; only drawing is
                    ' skipped, about once every 16 ms.
                    If _host Is Nothing OrElse Not _host.IsSwapchainReady Then
                        Threading.Thread.Sleep(16)
                        Continue While
                    End If

                    Try
                        renderCount += 1
                        If _host.IsPipelineReady Then
                            _host.RenderTriangle()
                            ' A successful pipeline render counts as activity, so the idle sleep
                            ' below applies only while frames are being cleared or rendering
                            ' fails.
                            _lastActivity = now
                        Else
                            _host.RenderClear(New Color4(0.0F, 0.02F, 0.08F, 1.0F))
                        End If
                    Catch ex As Exception
                        BGDiag("RenderLoop: RenderTriangle EXCEPTION: " & ex.Message)
                        BGDiag("  StackTrace: " & ex.StackTrace)
                        ' Pausing after a failure keeps a repeatedly failing render from spinning
                        ' the thread at full speed.
                        Threading.Thread.Sleep(16)
                    End Try

                    _frames += 1
                    now = DateTime.UtcNow
                    ' _lastFpsLog starts at DateTime.MinValue, so the very first pass opens the
                    ' one-second counting window.
                    If (now - _lastFpsLog).TotalSeconds >= 1.0 Then
                        Dim fps As Double = _frames / (now - If(_lastFpsLog = DateTime.MinValue, now, _lastFpsLog)).TotalSeconds
                        _frames = 0
                        _lastFpsLog = now
                    End If

                    If (now - _lastActivity).TotalSeconds > 2.0 Then
                        ' Idle: sleep one frame.
                        Threading.Thread.Sleep(16)
                    ElseIf D3D12DeviceHost.VSync Then
                        ' Wait for a free frame slot; sleep briefly if none came.
                        If Not _host.WaitForFrameSlot(100) Then
                            Threading.Thread.Sleep(1)
                        End If
                    Else
                        ' Unlimited FPS: yield the rest of the time slice.
                        Threading.Thread.Yield()
                    End If
                End While
            Catch ex As Exception
                BGDiag("RenderLoop: FATAL outer loop exception: " & ex.Message)
                BGDiag("  StackTrace: " & ex.StackTrace)
            End Try
        End Sub

    End Class

End Namespace
