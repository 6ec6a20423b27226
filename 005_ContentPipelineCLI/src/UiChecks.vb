' Runs self-checks of game UI authoring and packaging, throwing an exception at the first failed
' expectation. Run first calls CheckBorders and then builds a throwaway project in a unique temp
' folder. That project goes through save and reopen, recovery, copy and validation, two successful
' builds and two failing builds, and finally CheckScriptRequests. Require and Reject are the
' shared assertion helpers. The temp folder is deleted in a Finally block, guarded so that only a
' folder this code created can be removed.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Config
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.UI
Imports TaldaNex.Engine.Core.VFS

Friend Module UiChecks

    ''' <summary>
    ''' Every failed check surfaces as a plain Exception prefixed "UI: ", so the caller stops at the
    ''' first failure.
    ''' </summary>
    Private Sub Require(condition As Boolean, message As String)
        If Not condition Then Throw New Exception("UI: " & message)
    End Sub

    ''' <summary>
    ''' Passes only when the action throws InvalidDataException. Any other exception type propagates
    ''' unchanged, and a normal return means the bad input was accepted, which is reported as a
    ''' failure.
    ''' </summary>
    Private Sub Reject(action As Action, message As String)
        Try
            action()
        Catch ex As System.IO.InvalidDataException
            Return
        End Try
        Throw New Exception("UI accepted " & message)
    End Sub

    Public Sub Run()
        CheckBorders()
        ' The "cr_ui_" prefix and the temp location are both checked again in Finally before
        ' anything is deleted.
        Dim directory = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "cr_ui_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = GameProjectSession.Create(System.IO.Path.Combine(directory, "Game.crproject"), "Custom UI checks")
            ' The starter sprites supply key.bmp and health.bmp. The packaging check later expects
            ' guard.bmp to be left out of the package, so only referenced images should ship.
            GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
            Dim hud As New GameUiScreen With {.Name = "HUD", .Role = "Hud", .PauseGame = False}
            ' Health sets Image as a background on a widget of default kind, while Logo is an
            ' Image-kind widget; the usage checks cover both.
            hud.Widgets.Add(New GameUiWidget With {.Name = "Health", .Text = "Health {health}", .Y = 630, .Image = "proj:/sprites/health.bmp"})
            hud.Widgets.Add(New GameUiWidget With {.Name = "Logo", .Kind = "Image", .Image = "proj:/sprites/key.bmp"})
            Dim pause As New GameUiScreen With {.Name = "Pause", .Role = "Pause"}
            ' The button is Borderless yet stores a 9-pixel orange border and radius 14, so later
            ' checks can confirm the stored values survive while the effective width stays 0.
            pause.Widgets.Add(New GameUiWidget With {.Kind = "Button", .Action = "Resume", .Text = "Resume", .BorderStyle = "Borderless", .BorderWidth = 9.0, .BorderColor = "#FFAA00", .CornerRadius = 14.0})
            session.Project.Ui.Screens.AddRange({hud, pause})
            session.Project.ExportClientConfig = True
            session.Project.ClientConfig = New GameClientConfig With {.Width = 960, .Height = 540, .HideWindowUi = True, .Borderless = True}
            session.Save()

            ' Reopening from the manifest proves Save persisted the data. Screens 0 and 1 are HUD
            ' and Pause, in the order of the AddRange call.
            Dim reopened = GameProjectSession.Open(session.ManifestPath)
            Require(reopened.Project.Ui.Screens(0).Widgets(0).Y = 630 AndAlso reopened.Project.ExportClientConfig, "Project UI/config roundtrip lost data")
            Require(reopened.Project.Ui.Screens(1).Widgets(0).BorderStyle = "Borderless" AndAlso reopened.Project.Ui.Screens(1).Widgets(0).CornerRadius = 14.0, "Project roundtrip lost border settings")
            Require(session.FindAssetUsage("proj:/sprites/key.bmp").Contains("Game UI"), "UI image is not protected from asset deletion")
            Require(session.FindAssetUsage("proj:/sprites/health.bmp").Contains("Game UI"), "Widget background image is not protected from asset deletion")

            ' The recovery file must hold the unsaved rename, while the manifest must still read
            ' "HUD", proving SaveRecovery did not write the project.
            Dim recoveryPath = System.IO.Path.Combine(directory, "pending.crrecovery")
            session.Project.Ui.Screens(0).Name = "Unsaved HUD"
            session.SaveRecovery(recoveryPath)
            Require(GameProjectSession.OpenRecovery(recoveryPath).Project.Ui.Screens(0).Name = "Unsaved HUD", "Recovery lost UI edits")
            Require(GameProjectSession.Open(session.ManifestPath).Project.Ui.Screens(0).Name = "HUD", "Recovery changed source UI")

            ' Copy must be deep: editing the copy's widget text must leave hud, the live object in
            ' the session, unchanged.
            Dim invalidUi = session.Project.Ui.Copy()
            invalidUi.Screens(0).Widgets(0).Text = "changed"
            Require(hud.Widgets(0).Text <> "changed", "UI copy shares widget state")
            ' Each invalid case starts from a fresh copy so exactly one fault is present when
            ' Validate runs.
            invalidUi = session.Project.Ui.Copy()
            invalidUi.Screens(0).Widgets(0).Width = Double.NaN
            Reject(Sub() invalidUi.Validate(), "NaN widget size")
            invalidUi = session.Project.Ui.Copy()
            ' Giving Pause the Hud role yields two Hud screens.
            invalidUi.Screens(1).Role = "Hud"
            Reject(Sub() invalidUi.Validate(), "duplicate HUD roles")
            invalidUi = session.Project.Ui.Copy()
            invalidUi.Screens(1).Widgets(0).Action = "ShowScreen"
            invalidUi.Screens(1).Widgets(0).Target = "missing"
            Reject(Sub() invalidUi.Validate(), "missing screen target")
            ' Covers parent traversal, an absolute drive path, a colon inside a file name and an
            ' svg extension.
            For Each unsafePath In {"proj:/../outside.png", "proj:/ui/../../outside.png", "C:/logo.png", "proj:/ui/evil:stream.png", "proj:/ui/logo.svg"}
                Reject(Sub() GameUiDocument.ValidateImagePath(unsafePath), "unsafe image path: " & unsafePath)
            Next

            ' Background images must be checked for every widget kind, not only Image widgets.
            For Each widgetKind In {"Panel", "Text", "Button", "Progress"}
                invalidUi = session.Project.Ui.Copy()
                invalidUi.Screens(0).Widgets(0).Kind = widgetKind
                invalidUi.Screens(0).Widgets(0).Image = "proj:/../outside.png"
                Reject(Sub() invalidUi.Validate(), "unsafe background image on " & widgetKind)
            Next
            Dim invalidConfig = New GameClientConfig With {.Width = 0}
            Reject(Sub() invalidConfig.Validate(), "invalid resolution")

            ' The client config sidecar sits next to the package, with its extension replaced by
            ' ".client.json".
            Dim packagePath = GameProjectBuilder.Build(session, Nothing)
            Dim configPath = System.IO.Path.ChangeExtension(packagePath, ".client.json")
            Require(GameClientConfig.Load(configPath).Width = 960 AndAlso GameClientConfig.Load(configPath).HideWindowUi, "Exported config lost settings")
            Dim vfs As New SimpleVfs
            ' Mounting the package as "proj" makes proj:/ paths resolve inside the built package
            ' rather than the content folder.
            vfs.Mount("proj", packagePath)
            Try
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    Require(campaign.Manifest.Ui.Screens.Count = 2 AndAlso campaign.Manifest.ClientConfigFile = "game.client.json", "Package omitted UI/config metadata")
                    Dim pausePackage = campaign.Manifest.Ui.Screens(1).Widgets(0)
                    ' EffectiveBorderWidth is 0 because the style is Borderless, even though
                    ' BorderWidth is still 9.
                    Require(pausePackage.BorderStyle = "Borderless" AndAlso pausePackage.BorderWidth = 9.0 AndAlso pausePackage.BorderColor = "#FFAA00" AndAlso pausePackage.CornerRadius = 14.0 AndAlso pausePackage.EffectiveBorderWidth() = 0, "Package lost border options")
                    ' ClientDefaults is the config embedded in the manifest, usable when the
                    ' sidecar is absent.
                    Require(campaign.Manifest.ClientDefaults.Width = 960, "Missing embedded config fallback")
                    Require(vfs.Exists("proj:/sprites/key.bmp") AndAlso vfs.Exists("proj:/sprites/health.bmp") AndAlso Not vfs.Exists("proj:/sprites/guard.bmp"), "UI asset packaging omitted a used image or included unused assets")
                End Using
            Finally
                vfs.Unmount("proj")
            End Try
            ' Byte snapshots of the good outputs let the next two failing builds be checked for
            ' leaving both files untouched.
            Dim validPackage = System.IO.File.ReadAllBytes(packagePath)
            Dim validConfig = System.IO.File.ReadAllBytes(configPath)

            ' The build must raise FileNotFoundException. The Throw inside the Try is a plain
            ' Exception, so the Catch does not swallow it.
            hud.Widgets(0).Image = "proj:/sprites/missing-background.png"
            Try
                GameProjectBuilder.Build(session, Nothing)
                Throw New Exception("Build accepted a missing widget background image")
            Catch ex As System.IO.FileNotFoundException
            End Try
            Require(validPackage.SequenceEqual(System.IO.File.ReadAllBytes(packagePath)) AndAlso validConfig.SequenceEqual(System.IO.File.ReadAllBytes(configPath)), "Failed background build replaced package/config")
            ' Restoring the background isolates the next failure to the Logo image alone.
            hud.Widgets(0).Image = "proj:/sprites/health.bmp"
            hud.Widgets(1).Image = "proj:/sprites/missing.png"
            Try
                GameProjectBuilder.Build(session, Nothing)
                Throw New Exception("Build accepted a missing UI image")
            Catch ex As System.IO.FileNotFoundException
            End Try
            Require(validPackage.SequenceEqual(System.IO.File.ReadAllBytes(packagePath)) AndAlso validConfig.SequenceEqual(System.IO.File.ReadAllBytes(configPath)), "Failed UI build replaced package/config")

            hud.Widgets(1).Image = "proj:/sprites/key.bmp"
            ' The sidecar from the earlier build may still be on disk, so the manifest must stop
            ' referencing it and carry no defaults.
            session.Project.ExportClientConfig = False
            GameProjectBuilder.Build(session, Nothing)
            vfs.Mount("proj", packagePath)
            Try
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    Require(campaign.Manifest.ClientConfigFile = "" AndAlso campaign.Manifest.ClientDefaults Is Nothing, "Disabled config export still instructs the client to load a stale sidecar")
                End Using
            Finally
                vfs.Unmount("proj")
            End Try
            CheckScriptRequests(session)
            Console.WriteLine("UI checks: OK (persistence, recovery, validation, asset protection, packaging, startup config and transactional scripts)")
        Finally
            ' A trailing separator is appended to the temp root so a sibling folder that merely
            ' starts with the same text cannot match the prefix check.
            Dim fullPath = System.IO.Path.GetFullPath(directory)
            Dim temp = System.IO.Path.TrimEndingDirectorySeparator(System.IO.Path.GetFullPath(System.IO.Path.GetTempPath())) & System.IO.Path.DirectorySeparatorChar
            If fullPath.StartsWith(temp, StringComparison.OrdinalIgnoreCase) AndAlso System.IO.Path.GetFileName(fullPath).StartsWith("cr_ui_", StringComparison.Ordinal) AndAlso System.IO.Directory.Exists(fullPath) Then
                System.IO.Directory.Delete(fullPath, True)
            End If
        End Try
    End Sub

    Private Sub CheckBorders()
        ' Deserializing JSON with only Kind gives the defaults an older saved widget receives: a
        ' Button gets an effective border width of 1, while the other kinds get 0.
        Dim legacy = System.Text.Json.JsonSerializer.Deserialize(Of GameUiWidget)("{""Kind"":""Button""}")
        Require(legacy.BorderStyle = "Default" AndAlso legacy.EffectiveBorderWidth() = 1.0 AndAlso legacy.BorderColor = "" AndAlso legacy.CornerRadius = 0, "Legacy button defaults changed")
        For Each kind In {"Panel", "Text", "Image", "Progress"}
            Dim legacyDecoration As New GameUiWidget With {.Kind = kind}
            Require(legacyDecoration.EffectiveBorderWidth() = 0, "Legacy " & kind & " gained a border")
        Next

        Dim borderDocument As New GameUiDocument With {
            .Screens = New List(Of GameUiScreen) From {
                New GameUiScreen With {.Widgets = New List(Of GameUiWidget) From {legacy}}
            }
        }
        borderDocument.Validate()
        ' Switching to a 4-pixel solid border with colour and radius 12 must still validate.
        legacy.BorderStyle = "Solid"
        legacy.BorderWidth = 4.0
        legacy.BorderColor = "#FF123456"
        legacy.CornerRadius = 12.0
        borderDocument.Validate()
        Dim copiedDocument = borderDocument.Copy()
        Dim copiedBorder = copiedDocument.Screens(0).Widgets(0)
        Require(copiedBorder.EffectiveBorderWidth() = 4.0 AndAlso copiedBorder.BorderColor = "#FF123456" AndAlso copiedBorder.CornerRadius = 12.0, "UI copy lost solid/rounded border settings")
        ' Borderless hides the border, but the stored width and radius must be kept so switching
        ' back restores them.
        copiedBorder.BorderStyle = "Borderless"
        copiedDocument.Validate()
        Require(copiedBorder.EffectiveBorderWidth() = 0 AndAlso copiedBorder.BorderWidth = 4.0 AndAlso copiedBorder.CornerRadius = 12.0, "Borderless did not hide the border while preserving its stored settings")
        ' A Solid style with zero width also yields an effective width of 0.
        copiedBorder.BorderStyle = "Solid"
        copiedBorder.BorderWidth = 0.0
        copiedDocument.Validate()
        Require(copiedBorder.EffectiveBorderWidth() = 0, "Zero border width is not borderless")

        ' Width 4 passed above, while -1, 65 and NaN must fail. Each iteration copies
        ' borderDocument, which still holds the valid solid settings.
        For Each invalidWidth In {-1.0, 65.0, Double.NaN}
            copiedDocument = borderDocument.Copy()
            copiedDocument.Screens(0).Widgets(0).BorderWidth = invalidWidth
            Reject(Sub() copiedDocument.Validate(), "invalid border width")
        Next
        ' Radii 12 and 14 are accepted elsewhere in these checks, while -1, 257 and positive
        ' infinity must fail.
        For Each invalidRadius In {-1.0, 257.0, Double.PositiveInfinity}
            copiedDocument = borderDocument.Copy()
            copiedDocument.Screens(0).Widgets(0).CornerRadius = invalidRadius
            Reject(Sub() copiedDocument.Validate(), "invalid corner radius")
        Next
        copiedDocument = borderDocument.Copy()
        copiedDocument.Screens(0).Widgets(0).BorderStyle = "unsupported"
        Reject(Sub() copiedDocument.Validate(), "unknown border style")
        copiedDocument = borderDocument.Copy()
        copiedDocument.Screens(0).Widgets(0).BorderColor = "invalid"
        Reject(Sub() copiedDocument.Validate(), "invalid border color")
    End Sub

    ''' <summary>
    ''' Attaches a Lua script to the first entity of the starting level and checks that show_screen
    ''' requests are committed with the rest of the script's changes.
    ''' </summary>
    Private Sub CheckScriptRequests(session As GameProjectSession)
        Dim startScene = session.Documents(session.Project.StartingLevel).Scene
        startScene.Entities(0).Components("ScriptComponent") = New ScriptComponent With {.Asset = "proj:/scripts/ui.lua"}
        ' Both runs call show_screen first. In the failing run the error comes afterwards, so no
        ' change set may be emitted and exactly one diagnostic must be recorded; this proves the
        ' screen request is buffered until on_start finishes.
        For Each shouldError In {False, True}
            Dim world As New World
            SceneEcsBridge.Instantiate(world, startScene)
            Dim emitted As New List(Of ScriptChanges)
            ' The script source is supplied in memory, keyed by the same asset path the component
            ' references.
            Using runtime As New ScriptRuntime(world, startScene, New Dictionary(Of String, String) From {{"proj:/scripts/ui.lua", "function on_start() game.show_screen('Intro'); " & If(shouldError, "error('rollback')", "state.opened=true") & " end"}}, Nothing, 0UI, session.Documents(session.Project.StartingLevel).Map, Nothing)
                AddHandler runtime.ChangesCommitted, Sub(change) emitted.Add(change)
                ' A single Advance step is enough to run on_start and commit or roll back its
                ' changes.
                runtime.Advance(0.01F)
                Require(If(shouldError, emitted.Count = 0 AndAlso runtime.Diagnostics.Length = 1, emitted.Count = 1 AndAlso emitted(0).UiScreen = "Intro"), "Screen command bypassed script transaction/rollback")
            End Using
        Next
        ' NextId links OnStart to the ShowScreen node. Without it the action would not be
        ' reached.
        Dim compiled = VisualScriptCompiler.Compile(New VisualScriptGraph With {.Nodes = New List(Of VisualScriptNode) From {New VisualScriptNode With {.Id = 1, .Kind = VisualNodeKind.OnStart, .NextId = 2}, New VisualScriptNode With {.Id = 2, .Kind = VisualNodeKind.ShowScreen, .Value = "Intro"}}})
        ' The compiled Lua must contain the same show_screen call that the hand-written script
        ' uses.
        Require(compiled.Contains("game.show_screen(""Intro"")"), "Visual screen action did not compile")
    End Sub

End Module
