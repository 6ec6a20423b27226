Namespace Core.Logging

    ''' <summary>The default logger: every message is dropped.</summary>
    Public NotInheritable Class NoopLogger
        Implements ILogger

        ''' <summary>
        ''' Each body is empty, so calls through this logger have no effect.
        ''' </summary>
        Public Sub Debug(message As String) Implements ILogger.Debug
        End Sub
        Public Sub Info(message As String) Implements ILogger.Info
        End Sub
        Public Sub Warn(message As String) Implements ILogger.Warn
        End Sub
        Public Sub [Error](message As String, Optional ex As Exception = Nothing) Implements ILogger.Error
        End Sub
    End Class

    ''' <summary>Forwards engine log messages to a Serilog logger.</summary>
    Public NotInheritable Class SerilogAdapter
        Implements ILogger

        ''' <summary>
        ''' Every call is forwarded to this logger; the adapter never disposes it.
        ''' </summary>
        Private ReadOnly _logger As Serilog.ILogger

        Public Sub New(logger As Serilog.ILogger)
            _logger = logger
        End Sub

        Public Sub Debug(message As String) Implements ILogger.Debug
            _logger.Debug(message)
        End Sub
        Public Sub Info(message As String) Implements ILogger.Info
            ' The engine's Info and Warn map to Serilog's Information and Warning levels.
            _logger.Information(message)
        End Sub
        Public Sub Warn(message As String) Implements ILogger.Warn
            _logger.Warning(message)
        End Sub
        Public Sub [Error](message As String, Optional ex As Exception = Nothing) Implements ILogger.Error
            ' Serilog takes the exception first, so the arguments are swapped here.
            _logger.Error(ex, message)
        End Sub
    End Class

End Namespace
