' Startup helpers for the editor. LoadEngineConfig reads engine.json from the application's base
' directory through EngineConfig.Load. ConfigureLogging points the shared Log at a Serilog logger
' that writes to the console and to daily files under Logs, then writes a first line.
Imports System.IO
Imports TaldaNex.Engine.Core.Config
Imports TaldaNex.Engine.Core.Logging

Friend Module EditorStartup

    Public Function LoadEngineConfig() As EngineConfig
        Dim configPath = Path.Combine(Path.Combine(AppContext.BaseDirectory), "engine.json")
        Return EngineConfig.Load(configPath)
    End Function

    Public Sub ConfigureLogging()
        Dim logDir = Path.Combine(AppContext.BaseDirectory, "Logs")
        Directory.CreateDirectory(logDir)
        Dim logFile = Path.Combine(logDir, "editor-.log")
        ' Debug is the minimum level. The rolling sink puts each day's stamp between "editor-" and
        ' ".log", keeps seven files and caps each at 1 GiB (1073741824 bytes).
        Log.Configure(New SerilogAdapter(New Serilog.LoggerConfiguration().MinimumLevel.Debug().Enrich.FromLogContext().WriteTo.Console(outputTemplate:="[{Timestamp:HH:mm:ss} {Level:u3}] {Message:lj}{NewLine}{Exception}").WriteTo.File(path:=logFile, rollingInterval:=Serilog.RollingInterval.Day, retainedFileCountLimit:=7, fileSizeLimitBytes:=1073741824, outputTemplate:="{Timestamp:yyyy-MM-dd HH:mm:ss.fff zzz} [{Level:u3}] {Message:lj}{NewLine}{Exception}").CreateLogger()))
        Log.Logger.Info("TaldaNex Editor logging initialized")
    End Sub

End Module
