' Bakes a lighting preview off the UI thread, gates release builds behind a licence check, runs
' the licence check at startup and forwards script console input to a running game. The bake
' copies the current map and clones the active scene into a fresh ECS world, so the background
' task works on its own copies. Only the newest bake's results are stored, tracked through
' _probeBake. Builds first try a licence startup check, then prompt, before calling
' BuildGameProject.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports TaldaNex.Editor.Logging
Imports TaldaNex.Editor.Scripting
Imports TaldaNex.Engine.Core.Licensing
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid.Serialization
Imports TaldaNex.Engine.Rendering.Lighting

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Public Async Function BakeLightingPreviewAsync() As Task(Of ProbeGrid)
        If _projectSession Is Nothing Then Throw New InvalidOperationException("Open a project to bake lighting.")
        ' Serializing and then deserializing yields a map detached from the editor's live map, so
        ' edits made during the bake don't reach the worker.
        Dim map = GridMapJson.Deserialize(GridMapJson.Serialize(ProjectMapEditor.CurrentMap))
        Dim sceneAtBakeTime = CloneActiveScene()

        Dim bakeWorld As New TaldaNex.Engine.Core.ECS.World()
        SceneEcsBridge.Instantiate(bakeWorld, sceneAtBakeTime)
        Dim sceneLightingSnapshot = TaldaNex.Engine.Rendering.Lighting.SceneLighting.Capture(bakeWorld, map.Width, map.Height)

        ' Grid probes need lighting enabled plus indirect lighting, or both ray flags; reflections
        ' need only ReflectionProbes. For example, Enabled with only RayTracingEnabled set bakes
        ' neither and throws below.
        Dim bakesGrid = sceneLightingSnapshot.Enabled AndAlso
                (sceneLightingSnapshot.Settings.IndirectLighting OrElse
                 (sceneLightingSnapshot.Settings.RayTracingEnabled AndAlso sceneLightingSnapshot.Settings.RayGlobalIllumination))
        Dim bakesReflections = sceneLightingSnapshot.Enabled AndAlso sceneLightingSnapshot.Settings.ReflectionProbes

        If Not bakesGrid AndAlso Not bakesReflections Then Throw New InvalidDataException("Enable lighting and indirect lighting, ray GI or reflection probes before baking the preview.")

        ' Cancelling the previous token and replacing _probeBake lets a newer request supersede a
        ' bake still in flight.
        _probeBake?.Cancel()
        Dim bakeCts As New CancellationTokenSource()
        _probeBake = bakeCts

        ' Copied into a local so the worker keeps the VFS present at start even if _vfs changes.
        Dim snapshotVfs = _vfs

        Dim baked = Await Task.Run(Function()
                                       ' Reflection baking receives the grid probes, which are
                                       ' Nothing when the grid isn't baked.
                                       Dim probes = If(bakesGrid, ProbeBaker.Bake(map, bakeWorld, snapshotVfs, bakeCts.Token), Nothing)
                                       Dim reflections = If(bakesReflections,
                                                            ReflectionProbeBaker.Bake(map, bakeWorld, snapshotVfs, probes, bakeCts.Token),
                                                            Nothing)
                                       Return (probes, reflections)
                                   End Function, bakeCts.Token)
        Dim bakedProbes = baked.Item1
        Dim bakedReflections = baked.Item2

        bakeCts.Token.ThrowIfCancellationRequested()
        ' If another bake replaced _probeBake meanwhile, this result is stale and is discarded as
        ' cancelled, so old probes never overwrite newer ones.
        If Not ReferenceEquals(_probeBake, bakeCts) Then Throw New OperationCanceledException()
        _probePreview = bakedProbes
        _reflectionPreview = bakedReflections
        ' Records the live map, not the copy, that this preview belongs to.
        _probePreviewMap = ProjectMapEditor.CurrentMap
        QueueLightingPreview()

        ' Empty parts are filtered out so a single bake type gives one sentence; the probe count
        ' is CountX*CountY*CountZ, e.g. 4x4x2 gives 32.
        LastBakeSummary = String.Join(" ", (New String() {
            If(bakedProbes Is Nothing, "", $"Baked {bakedProbes.CountX * bakedProbes.CountY * bakedProbes.CountZ} lighting probes."),
            If(bakedReflections Is Nothing, "", $"Baked {bakedReflections.Count} reflection probes.")
        }).Where(Function(text) text <> ""))
        ProjectMapEditor.SetFeedback($"{LastBakeSummary} (preview)")
        Return bakedProbes
    End Function

    ''' <summary>
    ''' Exceptions are caught here because an Async Sub has no caller to observe them.
    ''' </summary>
    Private Async Sub OnBuildProjectClick(sender As Object, e As RoutedEventArgs)
        Try
            If Not EngineLicense.IsLicensed Then
                Try
                    ' A failed check is only logged; the licence state decides what happens next.
                    Await EngineLicense.StartupCheckAsync()
                Catch licenseEx As Exception
                    EditorLog.Append($"Licence check failed: {licenseEx.Message}")
                End Try
            End If
            If Not EngineLicense.IsLicensed Then
                Dim prompt As New LicenseWindow("Activate a licence to build the release game package.") With {.Owner = Me}
                prompt.ShowDialog()
                ' The status is refreshed after the modal dialog closes, then the licence is
                ' checked again.
                UpdateLicenseStatus()
                If Not EngineLicense.IsLicensed Then
                    ProjectBuildStatus.Text = "Build blocked: an active licence is required for release packages (Play still works)."
                    EditorLog.Append(ProjectBuildStatus.Text)
                    Return
                End If
            End If

            BuildGameProject(True)
        Catch ex As Exception
            ShowProjectBuildError(ex)
        End Try
    End Sub

    Private Async Sub CheckLicenseAtStartup()
        Try
            Await EngineLicense.StartupCheckAsync()
        Catch ex As Exception
            EditorLog.Append($"Licence check failed: {ex.Message}")
        End Try
        ' The status display is refreshed whether or not the check failed.
        UpdateLicenseStatus()
    End Sub

    Private Async Sub RunScriptConsole()
        Dim source = ScriptConsoleInput.Text
        If String.IsNullOrWhiteSpace(source) Then Return
        ' Removing before adding moves a repeated command to the end instead of duplicating it;
        ' the index is then set one past the last entry.
        _scriptConsoleHistory.Remove(source)
        _scriptConsoleHistory.Add(source)
        _scriptConsoleHistoryIndex = _scriptConsoleHistory.Count
        ScriptConsoleInput.Clear()
        ' Continuation lines are indented to sit under the echoed prompt.
        AppendScriptConsole("> " & source.Replace(vbLf, vbLf & "  "))
        ' A local copy keeps the worker on the pipe seen here even if the field is later cleared.
        Dim pipe = _scriptConsolePipe
        If pipe Is Nothing Then
            AppendScriptConsole("No game is running. Use Play or Play Current Level first.")
            Return
        End If
        Try
            Dim reply = Await Task.Run(Function() TaldaNex.Engine.Core.Scripting.DevConsoleServer.Send(pipe, source))
            If Not String.IsNullOrEmpty(reply) Then AppendScriptConsole(reply)
        Catch ex As TimeoutException
            AppendScriptConsole("The game is not responding (it may have closed). Use Play to start it again.")
        Catch ex As Exception
            AppendScriptConsole($"Console link failed: {ex.Message}")
        End Try
    End Sub

End Class
