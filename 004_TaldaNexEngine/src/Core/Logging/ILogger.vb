' Declares a four-level logging contract in which only Error takes an optional exception,
' defaulting to Nothing.
Namespace Core.Logging
    Public Interface ILogger
        Sub Debug(message As String)
        Sub Info(message As String)
        Sub Warn(message As String)
        Sub [Error](message As String, Optional ex As Exception = Nothing)
    End Interface
End Namespace
