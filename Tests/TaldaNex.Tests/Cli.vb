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
        Environment.CurrentDirectory = Root
        Environment.ExitCode = 0
        Try
            Return ContentPipeline.CLI.Program.Main(args)
        Finally
            Environment.ExitCode = 0
        End Try
    End Function
End Module
