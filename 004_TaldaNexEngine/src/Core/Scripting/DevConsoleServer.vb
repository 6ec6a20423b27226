Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Namespace Core.Scripting
    ''' <summary>
    ''' The game-side endpoint of the dev console. A listener thread accepts one
    ''' client at a time over a CurrentUserOnly named pipe; each connection
    ''' carries one newline-delimited JSON request and its response, after which
    ''' the accept loop goes back to waiting.
    ''' </summary>
    Public NotInheritable Class DevConsoleServer
        Implements IDisposable

        ''' <summary>
        ''' Counted in characters of the decoded snippet. Exactly 4096 is accepted.
        ''' </summary>
        Public Const MaximumRequest = 4096

        Private ReadOnly _name As String
        Private ReadOnly _execute As Func(Of String, String)
        Private ReadOnly _cancel As New CancellationTokenSource()
        Private ReadOnly _loop As Task

        Public Sub New(name As String, execute As Func(Of String, String))
            ' The name is capped at 100 characters.
            If String.IsNullOrWhiteSpace(name) OrElse name.Length > 100 Then
                Throw New ArgumentException("Pipe name is required (at most 100 characters).", NameOf(name))
            End If
            _name = name
            _execute = execute
            ' Listening starts in the constructor, so the pipe exists as soon as the object does.
            _loop = Task.Run(Function() Serve(_cancel.Token))
        End Sub

        ''' <summary>
        ''' Blocking client side: connects, sends one snippet, returns the game's
        ''' output. Used by the console client process.
        ''' </summary>
        Public Shared Function Send(name As String, code As String, Optional timeoutMilliseconds As Integer = 3000) As String
            ' On Unix the pipe is a socket whose listener closes between two exchanges, so a client
            ' that connected in that gap is reset before its request is read. It connects again while
            ' the timeout lasts, as a Windows client waits for the next pipe instance.
            Dim clock = Stopwatch.StartNew()
            Do
                Try
                    Return Exchange(name, code, timeoutMilliseconds)
                Catch ex As IOException When clock.ElapsedMilliseconds < timeoutMilliseconds
                End Try
            Loop
        End Function

        Private Shared Function Exchange(name As String, code As String, timeoutMilliseconds As Integer) As String
            Using pipe As New NamedPipeClientStream(".", name, PipeDirection.InOut, PipeOptions.CurrentUserOnly)
                pipe.Connect(timeoutMilliseconds)
                Using writer As New StreamWriter(pipe, New UTF8Encoding(False), 1024, leaveOpen:=True) With {.AutoFlush = True},
                      reader As New StreamReader(pipe, New UTF8Encoding(False), False, 1024, leaveOpen:=True)
                    writer.WriteLine(JsonSerializer.Serialize(New Dictionary(Of String, String) From {
                        {"code", code}
                    }))
                    ' The read waits at least one second even if the connect timeout is shorter.
                    ' For example, 500 gives a 500 ms connect and a 1000 ms read. When time runs
                    ' out, WaitAsync throws TimeoutException.
                    Dim response = reader.ReadLineAsync().WaitAsync(TimeSpan.FromMilliseconds(Math.Max(timeoutMilliseconds, 1000))).GetAwaiter().GetResult()
                    If response Is Nothing Then
                        Throw New IOException("The game closed the console connection.")
                    End If
                    Return JsonDocument.Parse(response).RootElement.GetProperty("output").GetString()
                End Using
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second Dispose returns here, so the token source is disposed only once.
            If _cancel.IsCancellationRequested Then Return
            _cancel.Cancel()
            ' The wait is limited to one second and its errors are ignored, so Dispose does not
            ' hang on a stuck snippet.
            Try : _loop.Wait(1000) : Catch : End Try
            _cancel.Dispose()
        End Sub

        Private Async Function Serve(token As CancellationToken) As Task
            While Not token.IsCancellationRequested
                Try
                    ' The instance limit of 1 means a second client cannot connect until this
                    ' exchange ends and the loop creates a new pipe.
                    Using pipe As New NamedPipeServerStream(_name, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.CurrentUserOnly Or PipeOptions.Asynchronous)
                        Await pipe.WaitForConnectionAsync(token)
                        Using reader As New StreamReader(pipe, New UTF8Encoding(False), False, 1024, leaveOpen:=True),
                              writer As New StreamWriter(pipe, New UTF8Encoding(False), 1024, leaveOpen:=True) With {.AutoFlush = True}
                            Dim request = Await reader.ReadLineAsync(token)
                            Dim output As String
                            Try
                                ' A client that closes without sending a line is treated as "{}".
                                ' A missing or non-string "code" becomes an empty snippet.
                                Dim element = JsonDocument.Parse(If(request, "{}")).RootElement
                                Dim code As JsonElement
                                Dim snippet = If(element.TryGetProperty("code", code) AndAlso code.ValueKind = JsonValueKind.String, code.GetString(), "")
                                output = If(snippet.Length > MaximumRequest, "error: snippets are limited to 4096 characters.", _execute(snippet))
                            Catch ex As Exception When TypeOf ex IsNot OperationCanceledException
                                output = "error: " & ex.Message
                            End Try
                            Await writer.WriteLineAsync(JsonSerializer.Serialize(New Dictionary(Of String, String) From {
                                {"output", If(output, "")}
                            }))
                        End Using
                    End Using
                Catch ex As OperationCanceledException
                    Exit While
                Catch ex As IOException
                    ' Client dropped mid-exchange; go back to accepting.
                End Try
            End While
        End Function
    End Class
End Namespace
