' Runs an end-to-end check of material support by copying the material sample project into a fresh
' temp folder, building it twice and then exercising the packaged game through a campaign. The
' checks cover scrolling, pausing, render copies, batching, checkpoints, tampered saves, parameter
' validation and failed rebuilds. Every check goes through Require or Reject, which throw on the
' first failure, and the outer Finally removes the temp folder whatever happens. The order
' matters: the later rebuild compares against the bytes of the first package.
Imports System.IO
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Rendering.Grid
Imports TaldaNex.Engine.Core.Scene

Module MaterialChecks
    Public Sub Run()
        ' A new GUID per run keeps each run's working copy apart from earlier ones.
        Dim temp = Path.Combine(Path.GetTempPath(), "cr_materials_" & Guid.NewGuid().ToString("N"))
        Try
            Dim vfs As SimpleVfs = Nothing
            Dim session As GameProjectSession = Nothing
            Dim source = Path.GetFullPath("Samples/Materials")
            For Each sourceFile In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
                Dim relative = Path.GetRelativePath(source, sourceFile)
                ' Files under the sample's Build folder are skipped, so the copy builds from
                ' source and not from an older output.
                If relative.StartsWith("Build" & Path.DirectorySeparatorChar) Then Continue For
                Dim target = Path.Combine(temp, relative)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.Copy(sourceFile, target)
            Next
            session = GameProjectSession.Open(Path.Combine(temp, "Game.crproject"))
            Dim package = GameProjectBuilder.Build(session, Nothing)
            Dim first = File.ReadAllBytes(package)
            ' Building a second time from the same session must give identical bytes to the first
            ' package.
            Require(first.SequenceEqual(File.ReadAllBytes(GameProjectBuilder.Build(session, Nothing))), "Material package is not deterministic")
            Require(session.FindAssetUsage("proj:/materials/normal.bmp").Length >= 1, "Material map is missing from asset usage protection")
            vfs = New SimpleVfs()
            vfs.Mount("proj", package)
            Try
                Using campaign = GameCampaign.Open(vfs, "proj", Nothing)
                    Dim level = campaign.Current
                    Dim activeWorld = level.Runtime.Worlds.ActiveWorld.World
                    ' Entity 5 is the crate whose material state the rest of the checks read and
                    ' tamper with.
                    Dim crate As New Entity(5UI)
                    ' The packaged world must hold exactly five material components, and every
                    ' path MaterialAssets reports for it must exist in the mounted package.
                    Require(activeWorld.Query(Of MaterialComponent)().Count() = 5 AndAlso MaterialAssets.Paths(activeWorld).All(Function(p) vfs.Exists(p)), "Packaged materials/maps were omitted")

                    Dim changeCount = 0
                    ' Counts StateChanged events, so the check below can require at least one
                    ' publication per advance.
                    AddHandler level.Combat.StateChanged, Sub() changeCount += 1
                    For i = 1 To 5
                        level.Combat.Advance(0.1F)
                    Next
                    Dim state = activeWorld.GetComponent(Of MaterialStateComponent)(crate)
                    ' Five advances of 0.1 give 0.5 seconds of motion, and U and V must match
                    ' their expected phases within 0.00001.
                    Require(Math.Abs(state.U - 0.125F) < 0.00001F AndAlso Math.Abs(state.V - 0.95F) < 0.00001F AndAlso changeCount >= 5, "Signed UV scrolling did not advance/publish without clip animation")
                    ' The state is serialized before the paused advance, so any field change shows
                    ' up as a different string.
                    Dim accepted = JsonSerializer.Serialize(state)
                    Dim revision = level.Combat.VisualRevision
                    level.Runtime.IsPaused = True
                    level.Combat.Advance(0.1F)
                    ' While paused, neither the component state nor VisualRevision may change. The
                    ' pause is cleared afterwards so the movement loop below can run.
                    Require(accepted = JsonSerializer.Serialize(state) AndAlso level.Combat.VisualRevision = revision, "Pause advanced material motion")
                    level.Runtime.IsPaused = False

                    Dim actor = level.Combat.GetActorVisuals().Single(Function(a) a.EntityId = 5UL)
                    ' The render visual for entity 5 must carry the same U offset that the
                    ' simulation computed.
                    Require(Math.Abs(actor.Material.OffsetU - state.U) < 0.00001F, "Simulation phase did not reach render data")
                    actor.Material.Red = 0F
                    ' Writing to the visual's material must leave the world component's Red at 1,
                    ' which proves the visual holds its own copy.
                    Require(activeWorld.GetComponent(Of MaterialComponent)(crate).Red = 1F, "Render data aliases authored material state")
                    Dim batches = ActorMeshBuilder.Build(level.Combat.GetActorVisuals(), level.Level.Map.Width, level.Level.Map.Height)
                    ' Each vertex takes 60 bytes, so every batch's buffer length must be a whole
                    ' multiple of that stride.
                    Require(batches.All(Function(b) b.Mesh.Stride = 60 AndAlso b.Mesh.VertexBytes.Length Mod 60 = 0), "Material mesh has an invalid vertex layout")
                    Dim splitByMaterial = ActorMeshBuilder.Build({
                        New ActorVisual() With {.TexturePath = "same", .Width = 1.0F, .Height = 1.0F, .Material = New MaterialComponent() With {.Red = 0.2F}},
                        New ActorVisual() With {.TexturePath = "same", .Width = 1.0F, .Height = 1.0F, .Material = New MaterialComponent() With {.Red = 0.8F}}
                    }, 4, 4)
                    ' The two visuals share a texture but differ in Red, so they must land in
                    ' separate batches.
                    Require(splitByMaterial.Count = 2, "Texture batching merged different material parameters")

                    ' Drives the player right at 60 steps per second for up to 100 steps, about
                    ' 1.67 seconds, stopping as soon as a checkpoint exists.
                    For i = 1 To 100
                        level.Player.StepMovement(1.0F, 0.0F, 0.0F, 0.0F, 1.0F / 60.0F, False)
                        level.Combat.Advance(1.0F / 60.0F)
                        If campaign.HasCheckpoint Then Exit For
                    Next
                    Require(campaign.HasCheckpoint, "Material route missed checkpoint")
                    ' The same 64-character hash is passed to capture, load and validation, so
                    ' they all agree on it.
                    Dim progressHash = New String("a"c, 64)
                    Dim progress = campaign.CaptureProgress(progressHash)
                    Dim progressPath = Path.Combine(temp, "progress.json")
                    GameProgressStore.Write(progressPath, progress, False)
                    Using restored = GameCampaign.Open(vfs, "proj", Nothing)
                        restored.LoadProgress(progressPath, progressHash)
                        Dim entry = SceneSerializer.Deserialize(progress.Checkpoint.SceneJson)
                        Dim restoredWorld As New World()
                        SceneEcsBridge.Instantiate(restoredWorld, entry)
                        ' A world rebuilt straight from the checkpoint scene must hold the same
                        ' material state as the campaign restored from the saved file.
                        Require(JsonSerializer.Serialize(restoredWorld.GetComponent(Of MaterialStateComponent)(crate)) = JsonSerializer.Serialize(restored.Current.Runtime.Worlds.ActiveWorld.World.GetComponent(Of MaterialStateComponent)(crate)), "Continue lost material phase")
                        restored.RestartFromEntry()
                        ' Restarting from the level entry must reset the crate's U phase to zero.
                        Require(restored.Current.Runtime.Worlds.ActiveWorld.World.GetComponent(Of MaterialStateComponent)(crate).U = 0F, "Entry restart retained material phase")
                    End Using
                    ' Each tampering pass deserializes this saved JSON again, so earlier edits to
                    ' progress do not carry over into the next pass.
                    Dim sceneJson = progress.Checkpoint.SceneJson
                    For Each corrupt As Action(Of World) In New Action(Of World)() {
                        Sub(w As World) w.GetComponent(Of MaterialComponent)(crate).Metallic = 0.9F,
                        Sub(w As World) w.GetComponent(Of MaterialComponent)(crate).TexturePath = "proj:/materials/normal.bmp",
                        Sub(w As World) w.GetComponent(Of MaterialStateComponent)(crate).V = Single.NaN,
                        Sub(w As World) w.GetComponent(Of MaterialStateComponent)(crate).U = 1.0F}
                        Dim entry = SceneSerializer.Deserialize(sceneJson)
                        Dim bad As New World()
                        SceneEcsBridge.Instantiate(bad, entry)
                        corrupt(bad)
                        ' When the component's own Validate already rejects the tampered state,
                        ' the save check is skipped. Only changes that pass Validate are written
                        ' back and must then fail save validation.
                        Dim valid = True
                        Try
                            bad.GetComponent(Of MaterialStateComponent)(crate).Validate()
                        Catch ex As InvalidDataException
                            valid = False
                        End Try
                        If valid Then
                            SceneEcsBridge.Snapshot(bad, entry)
                            progress.Checkpoint.SceneJson = JsonSerializer.Serialize(entry)
                            Reject(Sub() campaign.ValidateProgress(progress, progressHash), "Forged material settings passed save validation")
                        End If
                    Next
                End Using
            Finally
                ' The package is unmounted even if a check inside the campaign block throws.
                vfs.Unmount("proj")
            End Try
            ' Each component breaks one rule (unknown shading value, NaN colour, zero scale, too
            ' large scroll, a path leaving the project, a null map path), and Validate must raise
            ' InvalidDataException for each.
            For Each bad In {
                New MaterialComponent() With {.Shading = CType(99, MaterialShading)},
                New MaterialComponent() With {.Red = Single.NaN},
                New MaterialComponent() With {.ScaleU = 0F},
                New MaterialComponent() With {.ScrollV = 65F},
                New MaterialComponent() With {.TexturePath = "proj:/../outside.png"},
                New MaterialComponent() With {.NormalPath = Nothing}}
                Dim value = bad
                Reject(Sub() value.Validate(), "Invalid material parameters were accepted")
            Next

            Dim crateEntity = session.Documents(session.Project.Levels(0).Id).Scene.Entities.Single(Function(e) e.Id = 5UL)
            ' Swaps the crate's authored material in the first level for one whose normal map does
            ' not exist in the project.
            CType(crateEntity.Components, Dictionary(Of String, Object))("MaterialComponent") = New MaterialComponent() With {.NormalPath = "proj:/materials/missing.png"}
            Reject(Sub() GameProjectBuilder.Build(session, Nothing), "Missing map built successfully")
            ' The failed build must leave the earlier package file byte-for-byte unchanged.
            Require(first.SequenceEqual(File.ReadAllBytes(package)), "Invalid material replaced the working package")
            Console.WriteLine("Material checks: OK (modes/maps, validation, isolated render data, batching, signed UV scrolling, pause/publication, deterministic package, asset usage, checkpoint/Continue, entry reset and forged saves).")
        Finally
            Dim root = Path.GetFullPath(temp)
            ' A trailing separator is appended so that the prefix test only matches paths inside
            ' the temp directory itself.
            Dim tempRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath())) & Path.DirectorySeparatorChar
            ' The recursive delete runs only for a folder that is under the system temp path and
            ' still exists.
            If root.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(root) Then Directory.Delete(root, True)
        End Try
    End Sub

    ''' <summary>
    ''' Any failed condition becomes a plain Exception prefixed with "Materials:", which ends the
    ''' whole run.
    ''' </summary>
    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("Materials: " & message)
    End Sub

    ''' <summary>
    ''' The action must throw InvalidDataException. If it completes, the Exception thrown below is
    ''' not caught by this handler and escapes, and exceptions of any other type escape as well.
    ''' </summary>
    Private Sub Reject(action As Action, message As String)
        Try
            action()
            Throw New Exception("Materials: " & message)
        Catch ex As InvalidDataException
        End Try
    End Sub
End Module
