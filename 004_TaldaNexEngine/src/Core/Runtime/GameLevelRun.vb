Namespace Core.Runtime

    ''' <summary>Live state for one running level: its EngineRuntime, the player controller
    ''' and the combat session, which is disposed with the run.</summary>
    Public Class GameLevelRun
        Implements IDisposable

        Public ReadOnly Property Level As PackagedLevel
        Public ReadOnly Property Runtime As EngineRuntime
        Public ReadOnly Property Player As GridPlayerController
        Public ReadOnly Property Combat As CombatSession

        ''' <summary>
        ''' combat must not be Nothing, since Dispose calls it without a check.
        ''' </summary>
        Public Sub New(level As PackagedLevel,
                       runtime As EngineRuntime,
                       player As GridPlayerController,
                       combat As CombatSession)
            Me.Level = level
            Me.Runtime = runtime
            Me.Player = player
            Me.Combat = combat
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only the combat session is released here; Level, Runtime and Player are not disposed
            ' by this run.
            Combat.Dispose()
        End Sub
    End Class
End Namespace
