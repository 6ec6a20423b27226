' Builds every project template in a throwaway temp folder and checks it in two stages. First, the
' saved levels must pass reachability analysis and, for non-blank templates, chain their exits in
' order. Second, the packaged build must load as a campaign whose first level runs cleanly for a
' short simulation. Every level template is then added to a fresh project, which must survive a
' save and reopen, and an unknown template id must be rejected. Any failed check throws through
' Require, and the temp folder is removed either way.
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.VFS

Friend Module TemplateChecks
    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("Template checks: " & message)
    End Sub
    Public Sub Run()
        ' A fresh GUID-named folder keeps separate runs from colliding with each other or with
        ' leftovers from earlier runs.
        Dim work = IO.Path.Combine(IO.Path.GetTempPath(), "cr_templates_" & Guid.NewGuid().ToString("N"))
        Try
            For Each template In ProjectTemplates.ProjectTemplatesList
                Dim projectPath = IO.Path.Combine(work, template.Id, "Game.crproject")
                ProjectTemplates.CreateProject(projectPath, template.Name, template.Id)
                Dim session = GameProjectSession.Open(projectPath)
                Require(session.Project.Levels.Count = template.Levels.Length, $"{template.Id}: level count")

                ' Keys reported by earlier levels are passed into each later level's analysis, so
                ' a later level may rely on them; the set ignores case when matching key names.
                Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For index = 0 To session.Project.Levels.Count - 1
                    Dim level = session.Project.Levels(index)
                    Dim document = session.Documents(level.Id)
                    Dim report = LevelReachability.Analyze(document.Scene, document.Map, keys)
                    Require(report.IsValid, $"{template.Id}/{level.Name}: " & String.Join("; ", report.Issues))
                    keys.UnionWith(report.Keys)
                    Dim exits = document.Scene.Entities.Where(Function(item) item.Components.ContainsKey("ExitComponent")).ToList()
                    If template.Id <> "blank" Then
                        Require(exits.Count = 1, $"{template.Id}/{level.Name}: needs one exit")
                        ' Serializing the stored component and reading it back turns it into a
                        ' typed ExitComponent, and case-insensitive matching lets differently
                        ' cased property names bind.
                        Dim [exit] = JsonSerializer.Deserialize(Of ExitComponent)(
                            JsonSerializer.Serialize(exits(0).Components("ExitComponent")),
                            New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
                        ' With three levels, level 0 must point at level 1's id, level 1 at level
                        ' 2's, and level 2 at nothing; null and empty destinations compare as
                        ' equal.
                        Dim expected = If(index < session.Project.Levels.Count - 1, session.Project.Levels(index + 1).Id, Nothing)
                        Require(If([exit].DestinationLevelId, "") = If(expected, ""), $"{template.Id}/{level.Name}: exit link")
                    End If
                Next

                Dim firstMod = GameProjectBuilder.Build(session, Nothing)
                Dim vfs As New SimpleVfs()
                vfs.Mount("proj", firstMod)
                Try
                    Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                        Require(campaign.Manifest.Levels.Count = template.Levels.Length, $"{template.Id}: packaged levels")
                        ' Thirty ticks of 1/20 s run the first level for 1.5 simulated seconds
                        ' before checking that combat is not dead and no script diagnostics were
                        ' raised.
                        For tick = 1 To 30 : campaign.Current.Combat.Advance(1 / 20.0!) : Next
                        Require(Not campaign.Current.Combat.IsDead AndAlso
                                campaign.Current.Combat.ScriptDiagnostics.Length = 0,
                                $"{template.Id}: first level did not run cleanly")
                    End Using
                Finally : vfs.Unmount("proj") : End Try
            Next

            ' Level templates added to an ordinary project.
            Dim addPath = IO.Path.Combine(work, "content", "Game.crproject")
            Dim addSession = GameProjectSession.Create(addPath, "Content templates")
            For Each template In ProjectTemplates.LevelTemplates
                ProjectTemplates.AddLevelFromTemplate(addSession, template.Name & " copy", template.Id)
            Next
            addSession.Save()
            addSession = GameProjectSession.Open(addPath)
            ' The extra one is the level the new project already holds besides the added copies.
            Require(addSession.Project.Levels.Count = ProjectTemplates.LevelTemplates.Count + 1,
                    "Added template levels were not saved")
            ' Building only has to finish without throwing.
            GameProjectBuilder.Build(addSession, Nothing)
            Try
                ' Only an ArgumentException counts as rejection; the exception thrown on
                ' acceptance is not caught here and fails the run.
                ProjectTemplates.AddLevelFromTemplate(addSession, "Bad", "missing")
                Throw New Exception("Template checks: unknown template accepted")
            Catch ex As ArgumentException
            End Try
        Finally
            ' Cleanup errors are swallowed so they cannot hide the outcome of the checks.
            Try : IO.Directory.Delete(work, True) : Catch : End Try
        End Try
        Console.WriteLine($"Template checks: OK ({ProjectTemplates.ProjectTemplatesList.Count} project and {ProjectTemplates.LevelTemplates.Count} level templates)")
    End Sub
End Module
