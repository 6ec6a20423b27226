' The CLI's checks read Samples/ and Tests/Fixtures/ from the working directory and report through
' Environment.ExitCode, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Runs the content pipeline CLI's Main from the project's root, as its user starts it.</summary>
Public Module Cli
    Public ReadOnly Root As String = FindRoot()

    Private Function FindRoot() As String
        Dim folder = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, "TaldaNex.sln"))
            folder = Path.GetDirectoryName(folder)
        Loop
        Return folder
    End Function

    Public Function Run(ParamArray args As String()) As Integer
        Return RunIn(Root, args)
    End Function

    Public Function RunIn(folder As String, ParamArray args As String()) As Integer
        Environment.CurrentDirectory = folder
        Environment.ExitCode = 0
        Try
            Return ContentPipeline.CLI.Program.Main(args)
        Finally
            Environment.ExitCode = 0
            Environment.CurrentDirectory = Root
        End Try
    End Function

    ''' <summary>Runs the CLI and returns its exit code with what it printed to stdout and stderr.</summary>
    Public Function Capture(ParamArray args As String()) As (Code As Integer, Text As String)
        Dim out As New StringWriter(), oldOut = Console.Out, oldErr = Console.Error
        Console.SetOut(out) : Console.SetError(out)
        Try
            Return (Run(args), out.ToString())
        Finally
            Console.SetOut(oldOut) : Console.SetError(oldErr)
        End Try
    End Function
End Module
