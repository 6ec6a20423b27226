' Groups systems into one pipeline per SystemPhase. Each pipeline updates its systems in the order
' they were added. Run executes PrePhysics, Physics, PostPhysics, RenderPrep and Render in
' sequence. RunFixedUpdate and RunRender split that same sequence into its simulation half and its
' rendering half.
Namespace Core.ECS
Public Class SystemPipeline
  Private ReadOnly _systems As New List(Of ISystem)()

  Public Sub Add(system As ISystem)
    _systems.Add(system)
  End Sub

  Public Sub Update(dt As Single)
    For Each system As ISystem In _systems
      system.Update(dt)
    Next
  End Sub
End Class

Public Class SystemScheduler
  Private ReadOnly _pipelines As New Dictionary(Of SystemPhase, SystemPipeline)()

  Public Sub New()
    ' A pipeline is created for every enum value, so Add and the Run methods never hit a missing
    ' key.
    For Each phase In [Enum].GetValues(GetType(SystemPhase))
      _pipelines(CType(phase, SystemPhase)) = New SystemPipeline()
    Next
  End Sub

  Public Sub Add(phase As SystemPhase, system As ISystem)
    _pipelines(phase).Add(system)
  End Sub

  Public Sub Run(delta As Single)
    _pipelines(SystemPhase.PrePhysics).Update(delta)
    _pipelines(SystemPhase.Physics).Update(delta)
    _pipelines(SystemPhase.PostPhysics).Update(delta)
    _pipelines(SystemPhase.RenderPrep).Update(delta)
    _pipelines(SystemPhase.Render).Update(delta)
  End Sub
  ''' <summary>
  ''' Covers the first three phases of Run, so a caller using this together with RunRender should
  ''' not also call Run in the same frame.
  ''' </summary>
  Public Sub RunFixedUpdate(delta As Single)
    _pipelines(SystemPhase.PrePhysics).Update(delta)
    _pipelines(SystemPhase.Physics).Update(delta)
    _pipelines(SystemPhase.PostPhysics).Update(delta)
  End Sub
  Public Sub RunRender(delta As Single)
    _pipelines(SystemPhase.RenderPrep).Update(delta)
    _pipelines(SystemPhase.Render).Update(delta)
  End Sub
End Class
End Namespace
