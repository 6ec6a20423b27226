' Runs an end-to-end check of the game project session inside a fresh temp directory, throwing a
' plain Exception as soon as any expectation fails. Run drives the main sequence: it creates,
' duplicates, renames, saves and reopens levels, then checks spawn playability, packaging, removal
' rules and manifest validation. Partway through, it hands the same temp root to the two private
' checks, which build their own projects in subfolders so the final cleanup removes them too.
' Expected rejections are caught by their exact exception type, so an unexpected type, or the
' plain Exception thrown when nothing was rejected, escapes as a failure.
Imports System.IO
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Packaging
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid

Friend Module ProjectChecks
    Sub Run()
        ' The "N" format gives 32 hex digits without hyphens, so each run works in its own new
        ' directory.
        Dim temp = Path.Combine(Path.GetTempPath(), "cr_project_" & Guid.NewGuid().ToString("N"))
        Dim manifest = Path.Combine(temp, "Game.crproject")
        Try
            ' The session is expected to start with exactly one level: it is read as Levels(0),
            ' and the count of 3 checked later is this level plus the added and duplicated ones.
            Dim session = GameProjectSession.Create(manifest, "Project check")
            Dim first = session.Project.Levels(0)
            Dim second = session.AddLevel("Second")
            ' Setting a non-default starting level lets the reopen loop prove the choice is
            ' persisted.
            session.Project.StartingLevel = second.Id

            ' Construct fixed-version map and scene data directly, including
            ' an unknown component, so the conversion layer is held to the same
            ' forward-compatibility contract as the on-disk readers.
            Dim firstDocument = session.Documents(first.Id)
            firstDocument.Map.Layers(0).SetCell(2, 3, New Cell With {
                .Primitive = CellPrimitiveType.Column
            })
            firstDocument.Scene.Entities(0).Components("FutureComponent") =
                New Dictionary(Of String, Object) From {{"value", 42}}

            ' The duplicate copies the first level after the Column cell and the unknown component
            ' were added, so the copy starts with both.
            Dim duplicate = session.DuplicateLevel(first.Id, "Duplicate")
            Dim copiedLayer = session.Documents(duplicate.Id).Map.Layers(0)
            Dim copyX = 2
            Dim copyY = 3
            copiedLayer.SetCell(copyX, copyY, New Cell())
            ' The copy's cell was cleared, so the original must still hold the Column set
            ' above, or the duplicate shares map storage.
            If firstDocument.Map.Layers(0).GetCell(2, 3).Primitive <> CellPrimitiveType.Column Then Throw New Exception("Duplicated level shares mutable map data")
            ' The scene Id is compared as well, because a copy could hold separate map storage and
            ' still keep the original scene's identity.
            If session.Documents(duplicate.Id).Scene.Id = firstDocument.Scene.Id Then Throw New Exception("Duplicated level shares scene identity")

            session.RenameLevel(first.Id, "Renamed")
            ' The expected path is built from the level Id under ContentRoot/levels, so a rename
            ' that moved files or rewrote the Id would fail here.
            If session.ScenePath(first.Id) <> Path.Combine(session.ContentRoot, "levels", first.Id, "scene.crscene") Then
                Throw New Exception("Renaming changed the level path/ID")
            End If
            session.Save()

            ' Three open/save rounds catch data that survives one round trip but is lost when
            ' content is re-serialised from already reopened files.
            For round = 1 To 3
                ' The session variable is replaced, and every later step works on this reopened
                ' copy; first, second and duplicate are still used only for their Id strings.
                session = GameProjectSession.Open(manifest)
                If session.Project.Levels.Count <> 3 OrElse
                   session.Project.StartingLevel <> second.Id OrElse
                   session.Documents(first.Id).Map.Layers(0).GetCell(2, 3).Primitive <> CellPrimitiveType.Column OrElse
                   Not session.Documents(first.Id).Scene.Entities(0).Components.ContainsKey("FutureComponent") Then
                    Throw New Exception("Project reopen lost level data")
                End If
                session.Save()
            Next

            Dim ecs As New World()
            ' The spawn is read as the TransformComponent of Entity(1) in a fresh World built from
            ' the second level's scene.
            SceneEcsBridge.Instantiate(ecs, session.Documents(second.Id).Scene)
            Dim spawnTransform = ecs.GetComponent(Of TransformComponent)(New Entity(1))
            ' Pz is converted with CInt, so a fractional height is rounded to an integer before it
            ' reaches the controller.
            Dim spawnController = New GridPlayerController(session.Documents(second.Id).Map,
                                                           spawnTransform.Px,
                                                           spawnTransform.Py, CInt(spawnTransform.Pz))
            spawnController.StepMovement(1.0F, 0, 0, 0, 0.1F, False)
            ' After one step with these arguments, the controller's Y must end strictly above the
            ' spawn's Py. An unchanged or lower Y is reported as a missing spawn or floor.
            If spawnController.Y <= spawnTransform.Py Then Throw New Exception("New level has no playable spawn/floor")

            ' Package through the real pack/mount/catalogue path so every
            ' distributable level has a file-backed path matching its manifest ID.
            Dim packagePath = Path.Combine(temp, "content.crpak")
            ' Content is packed uncompressed into the same temp directory, so cleanup removes the
            ' package with everything else.
            CrPak.Pack(session.ContentRoot, packagePath, CompressionKind.None)
            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", packagePath)
            ' Unmounting in Finally releases the mount even when a level fails to load.
            Try
                For Each entry In session.Project.Levels
                    ' Each level is loaded from a path built from its manifest Id, so any level
                    ' packed under a different folder fails here.
                    PackagedLevelLoader.Load(vfs, "proj", $"levels/{entry.Id}/level.crlevel.json")
                Next
            Finally
                vfs.Unmount("proj")
            End Try

            ' After the starting level is removed, the first and duplicate levels remain, and the
            ' check expects the first one to become the new start.
            session.RemoveLevel(second.Id)
            If session.Project.StartingLevel <> first.Id Then Throw New Exception("Removing starting level did not choose a replacement")
            session.RemoveLevel(duplicate.Id)
            ' Only InvalidOperationException counts as the expected refusal; the plain Exception
            ' thrown on success is not caught by this Catch.
            Try
                session.RemoveLevel(first.Id)
                Throw New Exception("Removed the last project level")
            Catch expected As InvalidOperationException
            End Try

            session.Save()
            ' The manifest text of a valid save is kept so the failed save below can be shown to
            ' leave the file untouched.
            Dim knownGood = File.ReadAllText(manifest)
            session.Project.StartingLevel = "missing"
            Try
                session.Save()
                Throw New Exception("Invalid starting level was saved")
            Catch expected As InvalidDataException
            End Try
            If File.ReadAllText(manifest) <> knownGood Then
                Throw New Exception("Invalid save replaced the project manifest")
            End If
            ' A valid starting level is restored before the helper checks run, so the traversal
            ' test at the end fails only because of its Id.
            session.Project.StartingLevel = first.Id
            CheckRecoveryAndReferences(temp)
            CheckGameplayPlacement(temp)

            ' An Id that climbs out of the levels folder must be rejected with
            ' InvalidDataException when the project is saved.
            session.Project.Levels(0).Id = "../../escape"
            Try
                session.Save()
                Throw New Exception("Path traversal level ID was accepted")
            Catch expected As InvalidDataException
            End Try
        Finally
            Dim full = Path.GetFullPath(temp)
            ' A trailing separator is appended so that a sibling path such as the temp folder name
            ' followed by extra characters cannot pass the prefix test.
            Dim tempRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath())) & Path.DirectorySeparatorChar
            If full.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(full) Then
                Directory.Delete(full, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a separate project under root and checks that authoring data rejected by
    ''' instantiation or by GameProjectBuilder.Build never reaches a package.
    ''' </summary>
    Private Sub CheckGameplayPlacement(root As String)
        Dim session = GameProjectSession.Create(Path.Combine(root, "validation-source", "Game.crproject"), "Placement checks")
        GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
        Dim document = session.Documents(session.Project.Levels(0).Id)

        Dim exitItem = GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 2, 4.5F, 5.5F, 0)
        document.Scene.Entities.Add(exitItem)
        Dim ecs As New World()
        SceneEcsBridge.Instantiate(ecs, document.Scene)
        ' Entity(2) is the exit added just above, which follows the one-entity starter scene. A
        ' new exit must have no required key and must not require enemies to be defeated.
        If ecs.GetComponent(Of ExitComponent)(New Entity(2)).RequiredKey <> "" OrElse ecs.GetComponent(Of ExitComponent)(New Entity(2)).RequireEnemiesDefeated Then
            Throw New Exception("A new exit is unexpectedly locked")
        End If

        Dim packagePath = GameProjectBuilder.Build(session)
        ' The bytes of the last good package are kept to show that a failed build leaves the file
        ' at packagePath unchanged.
        Dim validPackage = File.ReadAllBytes(packagePath)
        ' Single throws unless exactly one layer has Z = 1. Blocking cell (4, 5) places a wall in
        ' the cell that holds the exit at (4.5, 5.5).
        document.Map.Layers.Single(Function(layer) layer.Z = 1).SetCell(4, 5, New Cell With {.Primitive = CellPrimitiveType.Cube, .Flags = CellFlags.Blocked})
        Try
            GameProjectBuilder.Build(session)
            Throw New Exception("An exit buried in a wall was packaged")
        Catch expected As InvalidDataException
            ' Besides rejecting the build, the error message must name the exit item so the author
            ' can find it.
            If Not expected.Message.Contains(exitItem.Name) Then Throw New Exception("Placement error did not identify the affected item")
        End Try
        If Not validPackage.SequenceEqual(File.ReadAllBytes(packagePath)) Then
            Throw New Exception("Invalid item placement replaced the working package")
        End If
        document.Map.Layers.Single(Function(layer) layer.Z = 1).SetCell(4, 5, New Cell())

        ' The enemy is placed at (4.5, 2.5), which the check treats as overlapping the player
        ' spawn.
        document.Scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 3, 4.5F, 2.5F, 0))
        Try
            GameProjectBuilder.Build(session)
            Throw New Exception("An enemy overlapping the player spawn was packaged")
        Catch expected As InvalidDataException
        End Try

        ' Index 2 is the enemy: after the starter entity at 0 and the exit at 1, it was added
        ' third.
        document.Scene.Entities.RemoveAt(2)
        document.Scene.Entities(0).Components("HealthComponent") = New HealthComponent() With {.Current = 0}
        Try
            GameProjectBuilder.Build(session)
            Throw New Exception("A dead-on-arrival player spawn was packaged")
        Catch expected As InvalidDataException
        End Try

        ' The checkpoint and sprite are checked through Instantiate rather than a build, so this
        ' rejection comes from the ECS bridge.
        document.Scene.Entities(0).Components("CheckpointComponent") = New CheckpointComponent()
        document.Scene.Entities(0).Components("SpriteComponent") =
            New Dictionary(Of String, Object) From {
                {"texturePath", "proj:/sprites/checkpoint.bmp"},
                {"size", 1}
            }
        Try
            SceneEcsBridge.Instantiate(New World(), document.Scene)
            Throw New Exception("A player spawn with a conflicting trigger role was accepted")
        Catch expected As InvalidDataException
        End Try
        document.Scene.Entities(0).Components.Remove("CheckpointComponent")

        ' The transform is replaced with raw dictionary values; a NaN px must be rejected when the
        ' scene is instantiated.
        document.Scene.Entities(0).Components("TransformComponent") =
            New Dictionary(Of String, Object) From {
                {"px", Single.NaN},
                {"py", 2.5F},
                {"pz", 0}
            }
        Try
            SceneEcsBridge.Instantiate(New World(), document.Scene)
            Throw New Exception("A non-finite transform was accepted")
        Catch expected As InvalidDataException
        End Try
    End Sub

    ''' <summary>
    ''' Checks that exit references block unsafe removals, are rewritten on duplication and are
    ''' counted in asset usage, and that recovery snapshots hold unsaved state without touching the
    ''' source project.
    ''' </summary>
    Private Sub CheckRecoveryAndReferences(root As String)
        Dim manifest = Path.Combine(root, "recovery-source", "Game.crproject")
        Dim session = GameProjectSession.Create(manifest, "Recovery check")
        GameplayAuthoring.EnsureStarterSprites(session.ContentRoot)
        ' The manifest text is taken right after creation, before any of the unsaved edits below,
        ' despite the variable's name.
        Dim sourceBytes = File.ReadAllText(manifest)

        Dim first = session.Project.Levels(0)
        Dim second = session.AddLevel("Unsaved second")
        Dim exitItem = GameplayAuthoring.CreateItem(GameplayItemKind.ExitTrigger, 2, 4.5F, 5.5F, 0)
        exitItem.Components("ExitComponent") = New ExitComponent() With {.DestinationLevelId = second.Id, .RequiredKey = "", .RequireEnemiesDefeated = False}
        session.Documents(first.Id).Scene.Entities.Add(exitItem)

        Try
            session.RemoveLevel(second.Id)
            Throw New Exception("Removed a level targeted by an exit")
        Catch expected As InvalidOperationException
            ' A blocked removal must keep the target level and must name the first level, which
            ' holds the exit that points at it.
            If Not session.Documents.ContainsKey(second.Id) OrElse
               Not expected.Message.Contains(first.Name) Then
                Throw New Exception("Blocked removal changed the project or omitted its incoming level")
            End If
        End Try

        ' The exit now targets its own level, so the copy's exit must be rewritten to the copy's
        ' Id, not left pointing at the original.
        exitItem.Components("ExitComponent") = New ExitComponent() With {.DestinationLevelId = first.Id, .RequiredKey = "", .RequireEnemiesDefeated = False}
        Dim copy = session.DuplicateLevel(first.Id, "Self-loop copy")
        Dim copyWorld As New World()
        SceneEcsBridge.Instantiate(copyWorld, session.Documents(copy.Id).Scene)
        If copyWorld.GetComponent(Of ExitComponent)(New Entity(2)).DestinationLevelId <> copy.Id Then
            Throw New Exception("Duplicated self-loop exits pointed to the original level")
        End If
        ' The usage lookup must see the exit sprite referenced by unsaved scene data and must
        ' report nothing for an unreferenced path.
        If Not session.FindAssetUsage("proj:/sprites/exit.bmp").Contains(first.Name) OrElse
           session.FindAssetUsage("proj:/sprites/unused.bmp").Length <> 0 Then
            Throw New Exception("Asset usage missed unsaved references")
        End If

        session.Documents(second.Id).Map.Layers(0).SetCell(2, 3, New Cell() With {.Primitive = CellPrimitiveType.Column})
        session.Documents(second.Id).Map.Camera.Yaw = 17.125F
        session.Documents(first.Id).Scene.Entities(0).Components("FutureComponent") =
            New Dictionary(Of String, Object) From {{"value", 123}}
        session.Project.StartingLevel = second.Id

        Dim recovery = Path.Combine(root, "snapshot.crrecovery")
        ' Saving recovery must not rewrite the manifest or create the scene file of the level that
        ' was never saved.
        session.SaveRecovery(recovery)
        If File.ReadAllText(manifest) <> sourceBytes OrElse
           File.Exists(session.ScenePath(second.Id)) Then
            Throw New Exception("Recovery changed the source project")
        End If
        ' These edits come after the snapshot; the restored session must show the snapshot's
        ' values, including the default name "Level 1", not these.
        session.Documents(second.Id).Map.Layers(0).SetCell(2, 3, New Cell())
        session.Project.Levels(0).Name = "Changed after snapshot"

        Dim restored = GameProjectSession.OpenRecovery(recovery)
        If restored.Project.Levels.Count <> 3 OrElse
           restored.Project.StartingLevel <> second.Id OrElse
           restored.Project.Levels(0).Name <> "Level 1" OrElse
           restored.Documents(second.Id).Map.Layers(0).GetCell(2, 3).Primitive <> CellPrimitiveType.Column OrElse
           restored.Documents(second.Id).Map.Camera.Yaw <> 17.125F OrElse
           Not restored.Documents(first.Id).Scene.Entities(0).Components.ContainsKey("FutureComponent") Then
            Throw New Exception("Recovery lost unsaved levels, maps or scene properties")
        End If
        ' The restored session saves back to the original manifest, and a plain Open of that
        ' manifest must then see all three levels.
        restored.Save()
        If GameProjectSession.Open(manifest).Project.Levels.Count <> 3 Then
            Throw New Exception("Recovered project could not be saved and reopened")
        End If
    End Sub
End Module
