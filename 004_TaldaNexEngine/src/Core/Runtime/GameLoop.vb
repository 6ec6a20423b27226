' Runs a fixed timestep. Elapsed time builds up in an accumulator and is spent in FixedDelta
' updates, the remainder carries over to the next tick, and then one render runs with the raw
' elapsed time.
Imports TaldaNex.Engine.Core.ECS

Namespace Core.Runtime
    Public Class GameLoop
        Private ReadOnly _scheduler As New SystemScheduler()
        Private ReadOnly _time As New Time.Time()
        Private _accumulator As Single = 0.0F
        Public Property FixedDelta As Single = 1.0F / 60.0F
        Public Sub AddSystem(phase As SystemPhase, sys As ISystem)
            _scheduler.Add(phase, sys)
        End Sub
        Public Sub Tick(elapsedSeconds As Single)
            _time.DeltaTime = elapsedSeconds
            _time.TotalTime += elapsedSeconds
            _accumulator += elapsedSeconds
            ' Capping the backlog at 0.25 seconds limits a tick to 15 updates at 1/60.
            If _accumulator > 0.25F Then _accumulator = 0.25F
            While _accumulator >= FixedDelta
                _scheduler.RunFixedUpdate(FixedDelta)
                _accumulator -= FixedDelta
            End While
            _scheduler.RunRender(elapsedSeconds)
        End Sub
    End Class
End Namespace
