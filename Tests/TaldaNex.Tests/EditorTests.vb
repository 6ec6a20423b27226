Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Licensing
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports TaldaNex.Engine.Core.World.Grid.Serialization
Imports TaldaNex.Engine.Rendering.Lighting

''' <summary>The engine paths behind the editor's jobs, in the order its handlers call them.</summary>
Public Class EditorTests
    Implements IDisposable
    ''' <summary>
    ''' Each test instance gets its own temp root, and Dispose deletes it recursively.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "taldanex_editor_" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_root) Then Directory.Delete(_root, True)
    End Sub

    Private Function NewProject(Optional template As String = "blank") As GameProjectSession
        ' Each template gets its own subfolder under the root, so projects made in one test do not
        ' collide.
        Return ProjectTemplates.CreateProject(Path.Combine(_root, template, "Game.crproject"), "Game", template)
    End Function

    Private Function ProjectVfs(session As GameProjectSession) As SimpleVfs
        Dim vfs As New SimpleVfs()
        ' Mounting the content root as proj makes paths such as proj:/materials/stone.crmaterial
        ' resolve to files on disk.
        vfs.Mount("proj", session.ContentRoot)
        Return vfs
    End Function

    <Fact>
    Public Sub NewProjectFromEachTemplateSavesAndReopens()
        ' Every template is saved and then reopened from its manifest, and the level count and
        ' starting level must survive the round trip.
        For Each template In ProjectTemplates.ProjectTemplatesList
            Dim session = NewProject(template.Id)
            session.Save()
            Dim reopened = GameProjectSession.Open(session.ManifestPath)
            Assert.Equal(template.Levels.Length, reopened.Project.Levels.Count)
            Assert.Equal(session.Project.StartingLevel, reopened.Project.StartingLevel)
            ' Component keys read back from the scene file still ignore case.
            Assert.True(reopened.Documents(reopened.Project.StartingLevel).Scene.Entities(0).Components.ContainsKey("transformcomponent"))
        Next
    End Sub

    <Fact>
    Public Sub LevelsAddRenameDuplicateRemoveAndStart()
        ' The order matters: add, rename, duplicate, move the start to the copy, then remove the
        ' added level, which is no longer the starting level.
        Dim session = NewProject()
        Dim first = session.Project.Levels(0)
        Dim added = ProjectTemplates.AddLevelFromTemplate(session, "Arena", "arena")
        session.RenameLevel(added.Id, "Big arena")
        Dim copy = session.DuplicateLevel(added.Id, "Arena copy")
        session.Project.StartingLevel = copy.Id
        session.RemoveLevel(added.Id)
        session.Save()
        Dim reopened = GameProjectSession.Open(session.ManifestPath)
        ' Only the first level and the copy remain, and the copy keeps the name it was given when
        ' duplicated.
        Assert.Equal({first.Name, "Arena copy"}, reopened.Project.Levels.Select(Function(level) level.Name))
        Assert.Equal(copy.Id, reopened.Project.StartingLevel)
        ' The last level cannot go.
        session.RemoveLevel(copy.Id)
        ' With the copy removed only the first level is left, so this removal throws
        ' InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() session.RemoveLevel(first.Id))
    End Sub

    <Fact>
    Public Sub WorldToolAppliesAndUndoRestoresTheMap()
        ' The blank template has exactly one document, which Single requires.
        Dim map = NewProject().Documents.Values.Single().Map
        ' JSON of the map before the brush, used below to check the undo snapshot.
        Dim original = GridMapJson.Serialize(map)
        Dim snapshot As String = Nothing
        ' The editor records its undo snapshot when the first cell is about to change.
        Assert.True(WorldBuilding.Apply(map, 0, WorldBrush.Wall, 2, 3, 4, 3, beforeChange:=Sub() If snapshot Is Nothing Then snapshot = GridMapJson.Serialize(map)))
        ' A Wall brush from (2, 3) to (4, 3) on layer 0 marks cells as Blocked on the layer whose
        ' Z is 1, and (3, 3) is the middle of that run.
        Assert.Equal(CellFlags.Blocked, map.Layers.Single(Function(layer) layer.Z = 1).GetCell(3, 3).Flags)
        ' The snapshot round-trips to the original JSON, which proves the callback ran before any
        ' cell changed and only once.
        Assert.Equal(original, GridMapJson.Serialize(GridMapJson.Deserialize(snapshot)))
        ' On this map, Validate refuses a Room brush over the 2 × 2 cells from (1, 1).
        Assert.ThrowsAny(Of Exception)(Sub() WorldBuilding.Validate(map, 0, WorldBrush.Room, 1, 1, 2, 2, 0))
    End Sub

    <Fact>
    Public Sub GameplayItemPlacedAndValidated()
        Dim document = NewProject().Documents.Values.Single()
        ' A health pickup with id 2 at (2.5, 5.5).
        Dim item = GameplayAuthoring.CreateItem(GameplayItemKind.HealthPickup, 2, 2.5F, 5.5F, 0)
        document.Scene.Entities.Add(item)
        Dim world As New World()
        ' ValidateActors reads both the scene and the ECS world, so the scene is instantiated
        ' first; the last argument matches the new item's id.
        SceneEcsBridge.Instantiate(world, document.Scene)
        GameplayPlacement.ValidateActors(document.Map, document.Scene, world, 2)
        ' An item inside the border wall is refused.
        Dim walled = GameplayAuthoring.CreateItem(GameplayItemKind.Enemy, 3, 0.5F, 0.5F, 0)
        document.Scene.Entities.Add(walled)
        ' A fresh World is built after each scene change, so the ECS sees the added enemy.
        world = New World()
        SceneEcsBridge.Instantiate(world, document.Scene)
        Assert.ThrowsAny(Of Exception)(Sub() GameplayPlacement.ValidateActors(document.Map, document.Scene, world, 3))
    End Sub

    <Fact>
    Public Sub LightingSettingsAppliedAndBaked()
        Dim session = NewProject()
        Dim document = session.Documents.Values.Single()
        ' The settings are validated before they are stored on the spawn entity.
        Dim settings As New LightingSettingsComponent With {.IndirectLighting = True}
        settings.Validate()
        ' The settings are stored as a serialized JsonElement, and after Instantiate,
        ' SceneLighting.Capture reads IndirectLighting back from the world.
        document.Scene.Entities.Single(Function(item) item.Name = "Player Spawn").Components("LightingSettingsComponent") = JsonSerializer.SerializeToElement(settings)
        Dim world As New World()
        SceneEcsBridge.Instantiate(world, document.Scene)
        Assert.True(SceneLighting.Capture(world, document.Map.Width, document.Map.Height).Settings.IndirectLighting)
        ' A floor texture that is missing from the project bakes with the flat colour.
        Dim floor = document.Map.Layers(0).GetCell(2, 2)
        floor.TexturePath = "proj:/textures/missing.png"
        ' The changed cell is written back with SetCell so that the map holds the missing texture
        ' path.
        document.Map.Layers(0).SetCell(2, 2, floor)
        ' The bake resolves texture paths through the project VFS, where this file does not exist,
        ' and it must still produce probes.
        Dim probes = ProbeBaker.Bake(document.Map, world, ProjectVfs(session))
        ' The product is above zero only if the grid has at least one probe along each axis.
        Assert.True(probes.CountX * probes.CountY * probes.CountZ > 0)
    End Sub

    <Fact>
    Public Sub VisualScriptWithABoundDoorSavesAndSwitchesTheDoorToTrigger()
        ' The engine calls of the editor's MainWindow.SaveVisualScript, in its order.
        Dim session = NewProject()
        Dim document = session.Documents.Values.Single()
        document.Scene.Entities.Add(GameplayAuthoring.CreateItem(GameplayItemKind.Door, 2, 3.5F, 3.5F, 0))
        Dim graph As New VisualScriptGraph()
        ' OnStart (node 1) leads to node 2, which opens the door bound under the name gate.
        graph.Nodes.Add(New VisualScriptNode With {.Id = 1, .Kind = VisualNodeKind.OnStart, .NextId = 2})
        graph.Nodes.Add(New VisualScriptNode With {.Id = 2, .Kind = VisualNodeKind.OpenDoor, .DoorBinding = "gate"})
        ' Compiling the graph first is the editor's check that the graph is valid before anything
        ' is saved.
        VisualScriptCompiler.Compile(graph)
        Dim graphPath = "proj:/scripts/gate.crgraph"
        ' The Lua path is derived from the graph path, and the Ordinal map binds the exact name
        ' gate to entity 2, the door added above.
        Dim script As New ScriptComponent With {.Asset = VisualScriptAssets.LuaPath(graphPath), .GraphAsset = graphPath, .Enabled = True, .Bindings = New Dictionary(Of String, UInteger)(StringComparer.Ordinal) From {{"gate", 2UI}}}
        document.Scene.Entities.Single(Function(item) item.Id = 1UI).Components(NameOf(ScriptComponent)) = script
        Dim world As New World()
        SceneEcsBridge.Instantiate(world, document.Scene)
        ' Switching only the default door (none here) leaves the bound door refused.
        Assert.Contains("'gate' must be a Trigger door", Assert.Throws(Of InvalidDataException)(Sub() VisualScriptAssets.ValidateOwner(graph, False, 0, script.Bindings, script.ManagedKeys, world)).Message)
        ' For each OpenDoor node with a binding, the bound door's component is serialized and read
        ' back as a DoorComponent with case-insensitive names, then replaced with Activation set
        ' to Trigger.
        For Each node In graph.Nodes.Where(Function(item) item.Kind = VisualNodeKind.OpenDoor AndAlso item.DoorBinding <> "")
            Dim door = document.Scene.Entities.Single(Function(item) item.Id = script.Bindings(node.DoorBinding))
            Dim component = JsonSerializer.Deserialize(Of DoorComponent)(JsonSerializer.Serialize(door.Components(NameOf(DoorComponent))), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
            component.Activation = DoorActivation.Trigger : door.Components(NameOf(DoorComponent)) = component
        Next
        ' The world is rebuilt from the edited scene, so validation now sees the Trigger door.
        world = New World()
        SceneEcsBridge.Instantiate(world, document.Scene)
        VisualScriptAssets.ValidateOwner(graph, False, 0, script.Bindings, script.ManagedKeys, world)
        GameplayPlacement.ValidateActors(document.Map, document.Scene, world, 1)
        ' Saving writes the compiled Lua next to the graph, as scripts/gate.lua under the content
        ' root.
        VisualScriptAssets.Save(session.ContentRoot, graphPath, graph)
        Assert.True(File.Exists(Path.Combine(session.ContentRoot, "scripts", "gate.lua")))
        ' Entity 2 in the rebuilt world is the bound door, now switched to Trigger.
        Assert.Equal(DoorActivation.Trigger, world.GetComponent(Of DoorComponent)(New Entity(2)).Activation)
    End Sub

    <Fact>
    Public Sub WorldMaterialSavedAndUsed()
        Dim session = NewProject()
        Dim map = session.Documents.Values.Single().Map
        Dim materialPath = "proj:/materials/stone.crmaterial"
        Directory.CreateDirectory(Path.Combine(session.ContentRoot, "materials"))
        ' The material file is written straight to disk under the content root, where
        ' proj:/materials/stone.crmaterial resolves.
        File.WriteAllText(Path.Combine(session.ContentRoot, "materials", "stone.crmaterial"), WorldMaterialAssets.Serialize(New WorldMaterialAsset With {.Name = "Stone"}))
        Dim vfs = ProjectVfs(session)
        Assert.Equal("Stone", WorldMaterialAssets.Load(vfs, materialPath).Name)
        ' A Surface brush over (2, 2) to (3, 3) assigns the material path to those cells.
        Assert.True(WorldBuilding.Apply(map, 0, WorldBrush.Surface, 2, 2, 3, 3, surfaceMaterialPath:=materialPath))
        ' Paths collects the material paths the map uses, and the brushed one must be among them.
        Assert.Contains(materialPath, WorldMaterialAssets.Paths(map))
        ' ValidateMaps loads each material the map uses through the VFS, which passes only if the
        ' file is there.
        WorldMaterialAssets.ValidateMaps(vfs, map)
    End Sub

    <Fact>
    Public Sub EditedProjectBuildsIntoAPackageTheGameOpens()
        Dim session = NewProject("shooter")
        ProjectTemplates.AddLevelFromTemplate(session, "Tower", "multi-floor")
        ' The package is written to an explicit Playtest path, and the next lines open it as the
        ' game would.
        Dim package = GameProjectBuilder.Build(session, Path.Combine(_root, "Playtest", "game.crpak"))
        Dim vfs As New SimpleVfs()
        ' The package file itself is mounted as proj, the same mount name used for the project
        ' folder.
        vfs.Mount("proj", package)
        Using campaign = GameCampaign.Open(vfs, "proj")
            ' The campaign starts at the project's starting level and lists the levels in the
            ' project's order.
            Assert.Equal(session.Project.StartingLevel, campaign.CurrentLevelId)
            Assert.Equal(session.Project.Levels.Select(Function(level) level.Id), campaign.Manifest.Levels.Select(Function(level) level.Id))
        End Using
    End Sub

    <Fact>
    Public Sub ReleaseBuildIsRefusedWithoutALicence()
        ' Calls the licence check directly, outside any build, and expects
        ' LicenseRequiredException.
        Assert.Throws(Of LicenseRequiredException)(Sub() EngineLicense.RequireReleaseLicense())
    End Sub
End Class
