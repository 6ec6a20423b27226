Namespace Core.Logging

    ''' Facade the engine calls into. Defaults to a no-op logger so tests and
    '''     console-only apps don't need any setup.
    Public Module Log

        Private _logger As ILogger = New NoopLogger()

        ''' Configures the logging provider used by the engine.
        Public Sub Configure(logger As ILogger)
            ' Nothing is ignored, so the previous logger stays in place and Logger never returns
            ' Nothing.
            If logger IsNot Nothing Then _logger = logger
        End Sub

        Public ReadOnly Property Logger As ILogger
            Get
                Return _logger
            End Get
        End Property

    End Module

End Namespace
