' Installs process-wide crash handling at startup. Exceptions escaping the WPF dispatcher or any
' other thread go to one routine that tries an emergency scene save, logs the error and tells the
' user whether a recovery copy exists.
Imports System.Windows

Public Class Application
    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnDomainUnhandled
        AddHandler DispatcherUnhandledException, AddressOf OnDispatcherUnhandled
        MyBase.OnStartup(e)
    End Sub
    Private Sub OnDispatcherUnhandled(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        HandleCrash(e.Exception)
        ' Marking the exception handled stops WPF's default crash behaviour, so Shutdown(-1)
        ' decides how the application ends and with which exit code.
        e.Handled = True
        Shutdown(-1)
    End Sub
    Private Sub OnDomainUnhandled(sender As Object, e As UnhandledExceptionEventArgs)
        ' ExceptionObject need not be an Exception, so ex may be Nothing here.
        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
        HandleCrash(ex)
    End Sub
    Private Sub HandleCrash(ex As Exception)
        Dim saved = False
        ' Each step has its own empty Catch so that a failed save, log or dialog doesn't stop the
        ' steps after it.
        Try
            ' Attempt emergency save
            If TypeOf MainWindow Is Global.TaldaNex.Editor.MainWindow Then saved = CType(MainWindow, Global.TaldaNex.Editor.MainWindow).EmergencyCrashSave()
        Catch
        End Try
        ' Log
        Try
            TaldaNex.Engine.Core.Logging.Log.Logger.Error($"Unhandled exception: {ex}")
        Catch
        End Try
        ' Show a dialog
        Try
            MessageBox.Show(If(saved, "The editor encountered a fatal error. A recovery copy of your scene was saved to %APPDATA%/TaldaNexEditor/Crashes.",
                               "The editor encountered a fatal error. No recovery copy could be saved."),
                        "TaldaNex Editor Crash", MessageBoxButton.OK, MessageBoxImage.Error)
        Catch
        End Try
    End Sub
End Class
