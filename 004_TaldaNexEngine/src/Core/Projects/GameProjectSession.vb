' Holds one game project's manifest plus, in Documents, an editable scene and grid map for each of
' its levels, keyed by level id. Create builds a new project with one starter level and saves it
' at once, Open rebuilds a session from the manifest and each level's files, and OpenRecovery
' rebuilds one from a single snapshot file. AddLevel, DuplicateLevel, RenameLevel and RemoveLevel
' change Project.Levels and Documents together, and those edits stay in memory until Save or
' SaveRecovery. Many methods instantiate a scene into a throwaway ECS world, either as a check or
' to query components such as exits and asset references.
Imports System.IO
Imports System.Text.Json
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.UI
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Serialization

Namespace Core.Projects
    Public Class GameProjectSession
        ''' <summary>
        ''' Shared by the manifest, the scene copies made in DuplicateLevel and the recovery
        ''' snapshots; names are written in camelCase and matched without regard to case when read.
        ''' </summary>
        Private Shared ReadOnly Options As New JsonSerializerOptions With {
            .WriteIndented = True, .PropertyNamingPolicy = JsonNamingPolicy.CamelCase, .PropertyNameCaseInsensitive = True}
        Private Sub New(manifestPath As String, project As GameProject)
            ' Stored as a full path, so ContentRoot and the ManifestPath saved in recovery
            ' snapshots are absolute.
            _ManifestPath = Path.GetFullPath(manifestPath)
            _Project = project
        End Sub
        Public ReadOnly Property ManifestPath As String
        Public ReadOnly Property Project As GameProject
        ''' <summary>
        ''' Every id in Project.Levels needs an entry here, because Save, LevelsLinkingTo,
        ''' FindAssetUsage and SaveRecovery index it directly and a missing entry throws
        ''' KeyNotFoundException.
        ''' </summary>
        Public ReadOnly Property Documents As New Dictionary(Of String, LevelDocument)(StringComparer.Ordinal)
        Public ReadOnly Property ContentRoot As String
            Get
                ' The Content folder sits beside the manifest, so a manifest at
                ' Games\Demo\game.json gives Games\Demo\Content.
                Return Path.Combine(Path.GetDirectoryName(ManifestPath), "Content")
            End Get
        End Property

        Public Shared Function Create(manifestPath As String, name As String) As GameProjectSession
            Dim fullPath = Path.GetFullPath(manifestPath)
            ' An existing manifest or Content folder makes Create fail, so a new project never
            ' writes into or over existing files.
            If File.Exists(fullPath) OrElse Directory.Exists(Path.Combine(Path.GetDirectoryName(fullPath), "Content")) Then _
                Throw New IOException("Choose a new project folder without an existing Content directory.")
            Dim session As New GameProjectSession(fullPath, New GameProject With {.Name = name})
            ' The starter level is added before Save because Validate rejects a project with no
            ' levels.
            session.AddLevel("Level 1")
            session.Save()
            Return session
        End Function

        Public Shared Function Open(manifestPath As String) As GameProjectSession
            ' Deserialize can return Nothing, for example for the JSON text null, and Validate
            ' rejects that case before the session is built.
            Dim project = JsonSerializer.Deserialize(Of GameProject)(File.ReadAllText(manifestPath), Options)
            Validate(project)
            Dim session As New GameProjectSession(manifestPath, project)
            For Each level In project.Levels
                Dim scene = SceneSerializer.Load(session.ScenePath(level.Id))
                ' The world is discarded, so this only checks that the scene can be instantiated
                ' before the session accepts it.
                SceneEcsBridge.Instantiate(New ECS.World(), scene)
                Dim map = GridMapIO.LoadFromFile(session.MapPath(level.Id))
                ' Add throws on a repeated id, but Validate has already rejected duplicates, so
                ' each level id appears here once.
                session.Documents.Add(level.Id, New LevelDocument With {.Scene = scene, .Map = map})
            Next
            Return session
        End Function

        Public Function ScenePath(id As String) As String
            Return Path.Combine(LevelDirectory(id), "scene.crscene")
        End Function
        Public Function MapPath(id As String) As String
            Return Path.Combine(LevelDirectory(id), "map.crmap")
        End Function
        Private Function LevelDirectory(id As String) As String
            Dim parsed As Guid
            ' The N format allows exactly 32 hex digits, so an accepted id is always a single
            ' folder name under Content\levels.
            If Not Guid.TryParseExact(id, "N", parsed) Then _
                Throw New InvalidDataException("Level IDs must be GUIDs in N format.")
            Return Path.Combine(ContentRoot, "levels", id)
        End Function

        ''' <summary>
        ''' Builds the starter map: an 8 by 8 floor of cubes, then two wall layers that place
        ''' blocked cubes only on the border ring, where x or y is 0 or 7, which gives 28 cells per
        ''' wall layer.
        ''' </summary>
        Public Function AddLevel(name As String) As ProjectLevel
            ValidateName(name)
            Dim level As New ProjectLevel With {.Name = name.Trim()}
            Dim map As New GridMap(8, 8) With {.Name = level.Name}
            Dim floor = map.AddLayer("Floor")
            For y = 0 To 7 : For x = 0 To 7
                    floor.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube})
                Next : Next
            For height = 1 To 2
                Dim walls = map.AddLayer($"Wall {height}")
                For y = 0 To 7 : For x = 0 To 7
                        If x = 0 OrElse y = 0 OrElse x = 7 OrElse y = 7 Then _
                            walls.SetCell(x, y, New Cell With {.Primitive = CellPrimitiveType.Cube, .Flags = CellFlags.Blocked})
                    Next : Next
            Next
            map.Camera = New GridCamera(4, -2, 10, 0, -50)
            ' The scene holds one entity, a player spawn with a transform stored as a plain
            ' dictionary plus the starter gameplay components.
            Dim scene As New Scene.Scene(level.Name)
            Dim spawn As New SceneEntity With {.Id = 1, .Name = "Player Spawn"}
            spawn.Components("TransformComponent") = New Dictionary(Of String, Object) From {
                {"px", 4.5F}, {"py", 2.5F}, {"pz", 0}}
            spawn.Components("HealthComponent") = New HealthComponent()
            spawn.Components("WeaponComponent") = New WeaponComponent()
            spawn.Components("WeaponLoadoutComponent") = WeaponLoadoutComponent.Starter()
            ' Called with the content folder before the starter sound component is attached to the
            ' spawn.
            GameplayAuthoring.EnsureStarterAudio(ContentRoot)
            spawn.Components("GameSoundsComponent") = GameSoundsComponent.Starter()
            spawn.Components("InventoryComponent") = New InventoryComponent()
            spawn.Components("ArmorComponent") = New ArmorComponent()
            spawn.Components("PlayerMovementComponent") = New PlayerMovementComponent()
            scene.Entities.Add(spawn)
            ' The level exists only in memory until Save writes its folder.
            Project.Levels.Add(level)
            Documents.Add(level.Id, New LevelDocument With {.Scene = scene, .Map = map})
            ' Only the first level added to a project without a starting level becomes that
            ' starting level.
            If Project.StartingLevel Is Nothing Then Project.StartingLevel = level.Id
            Return level
        End Function

        ''' <summary>
        ''' Deep copies the source level by serializing and deserializing both its scene and its
        ''' map, then gives the copy a new scene id and the new name. Documents(id) throws for an
        ''' unknown id, and the starting level is left unchanged.
        ''' </summary>
        Public Function DuplicateLevel(id As String, name As String) As ProjectLevel
            ValidateName(name)
            Dim source As LevelDocument = Documents(id)
            Dim level As New ProjectLevel With {.Name = name.Trim()}
            Dim scene = SceneSerializer.Deserialize(JsonSerializer.Serialize(source.Scene, Options))
            scene.Id = Guid.NewGuid()
            scene.Name = level.Name
            Dim map = GridMapJson.Deserialize(GridMapJson.Serialize(source.Map))
            map.Name = level.Name
            Dim world As New ECS.World()
            SceneEcsBridge.Instantiate(world, scene)
            ' Exits in the copy that led to the source level now lead to the copy, while exits to
            ' other levels are kept. If level A has exits to A and to B, its copy C has exits to C
            ' and to B.
            For Each pair In world.Query(Of ExitComponent)()
                If pair.Item2.DestinationLevelId = id Then pair.Item2.DestinationLevelId = level.Id
            Next
            ' Writes the changed exit components from the world back into the copied scene;
            ' without this step the retargeting would be lost.
            SceneEcsBridge.Snapshot(world, scene)
            Project.Levels.Add(level)
            Documents.Add(level.Id, New LevelDocument With {.Scene = scene, .Map = map})
            Return level
        End Function

        Public Sub RenameLevel(id As String, name As String)
            ValidateName(name)
            ' Single throws when the id is not a project level. The level, its scene and its map
            ' all get the same trimmed name.
            Project.Levels.Single(Function(level) level.Id = id).Name = name.Trim()
            Documents(id).Scene.Name = name.Trim()
            Documents(id).Map.Name = name.Trim()
        End Sub
        ''' <summary>
        ''' Checks run in order: at least two levels must exist, and no other level may have an exit
        ''' to this one. Only after both pass is the level removed from the project and from
        ''' Documents.
        ''' </summary>
        Public Sub RemoveLevel(id As String)
            If Project.Levels.Count <= 1 Then Throw New InvalidOperationException("A game project needs at least one level.")
            Dim usedBy = LevelsLinkingTo(id)
            If usedBy.Length > 0 Then _
                Throw New InvalidOperationException($"This level is used by exits in: {String.Join(", ", usedBy)}. Change those exit destinations before removing it.")
            Dim level = Project.Levels.Single(Function(item) item.Id = id)
            Project.Levels.Remove(level)
            Documents.Remove(id)
            ' When the starting level is removed, the first remaining level becomes the start.
            If Project.StartingLevel = id Then Project.StartingLevel = Project.Levels(0).Id
        End Sub
        ''' <summary>
        ''' Returns the names, not the ids, of other levels whose exits lead to id. A level's exits
        ''' to itself are skipped, so they never block its removal.
        ''' </summary>
        Public Function LevelsLinkingTo(id As String) As String()
            Dim result As New List(Of String)
            For Each level In Project.Levels.Where(Function(item) item.Id <> id)
                Dim world As New ECS.World()
                SceneEcsBridge.Instantiate(world, Documents(level.Id).Scene)
                If world.Query(Of ExitComponent)().Any(Function(pair) pair.Item2.DestinationLevelId = id) _
                    Then result.Add(level.Name)
            Next
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' Returns readable labels for everything that references vfsPath: level names, material
        ''' file names, Game UI, and repair notes for materials that fail to parse. All path
        ''' comparisons ignore case, and an empty array means no reference was found.
        ''' </summary>
        Public Function FindAssetUsage(vfsPath As String) As String()
            Dim result As New List(Of String)
            ' When the asset being checked is itself a material, materials are not opened to
            ' search their contents; only direct references count.
            Dim removingMaterial = vfsPath.EndsWith(".crmaterial", StringComparison.OrdinalIgnoreCase)
            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", ContentRoot)
            For Each level In Project.Levels
                Dim document As LevelDocument = Documents(level.Id)
                Dim world As New ECS.World()
                SceneEcsBridge.Instantiate(world, document.Scene)
                Dim materialPaths = WorldMaterialAssets.Paths(document.Map)
                ' If the map does not list the asset directly, each material the map uses is
                ' loaded to see whether its settings refer to the asset, such as a texture used
                ' only through a material.
                Dim mapUsesAsset = materialPaths.Contains(vfsPath, StringComparer.OrdinalIgnoreCase)
                If Not mapUsesAsset AndAlso Not removingMaterial Then
                    For Each materialPath In materialPaths
                        Try
                            If WorldMaterialAssets.Load(vfs, materialPath).Settings.Paths().Contains(vfsPath, StringComparer.OrdinalIgnoreCase) _
                                Then mapUsesAsset = True
                        Catch parseError As InvalidDataException
                            ' A material that cannot be parsed adds a note instead of stopping the
                            ' scan, so the caller still sees that the check is incomplete.
                            result.Add($"{level.Name}: repair invalid material '{materialPath}' before deleting its possible dependencies")
                        End Try
                    Next
                End If
                ' Any one of these direct references adds the level's name once: map materials,
                ' lighting environment, scene materials, weapon views, sprite textures, script and
                ' graph assets, game sounds, ambient sounds, mesh models or cell textures.
                If mapUsesAsset OrElse world.Query(Of LightingSettingsComponent)().Any(Function(pair) String.Equals(pair.Item2.EnvironmentPath, vfsPath, StringComparison.OrdinalIgnoreCase)) _
                    OrElse MaterialAssets.Paths(world).Contains(vfsPath, StringComparer.OrdinalIgnoreCase) OrElse WeaponViewAssets.Paths(world).Contains(vfsPath, StringComparer.OrdinalIgnoreCase) _
                    OrElse world.Query(Of SpriteComponent)().Any(Function(pair) String.Equals(pair.Item2.TexturePath, vfsPath, StringComparison.OrdinalIgnoreCase)) _
                    OrElse world.Query(Of ScriptComponent)().Any(Function(pair) String.Equals(pair.Item2.Asset, vfsPath, StringComparison.OrdinalIgnoreCase)) _
                    OrElse world.Query(Of ScriptComponent)().Any(Function(pair) String.Equals(pair.Item2.GraphAsset, vfsPath, StringComparison.OrdinalIgnoreCase)) _
                    OrElse world.Query(Of GameSoundsComponent)().Any(Function(pair) pair.Item2.AllPaths().Contains(vfsPath, StringComparer.OrdinalIgnoreCase)) _
                    OrElse world.Query(Of AmbientSoundComponent)().Any(Function(pair) String.Equals(pair.Item2.Sound, vfsPath, StringComparison.OrdinalIgnoreCase)) _
                    OrElse world.Query(Of MeshComponent)().Any(Function(pair) String.Equals(pair.Item2.ModelPath, vfsPath, StringComparison.OrdinalIgnoreCase)) _
                    OrElse document.Map.Layers.Any(Function(layer) layer.Cells.Any(Function(cell) String.Equals(cell.TexturePath, vfsPath, StringComparison.OrdinalIgnoreCase))) Then _
                    result.Add(level.Name)
            Next
            ' Also scans every material file on disk under Content, including ones no level uses.
            ' Content\materials\stone.crmaterial becomes proj:/materials/stone.crmaterial, and the
            ' asset's own file is skipped.
            For Each materialPath In Directory.GetFiles(ContentRoot, "*.crmaterial", SearchOption.AllDirectories)
                If Not removingMaterial Then
                    Dim vfsMaterialPath = "proj:/" & Path.GetRelativePath(ContentRoot, materialPath).Replace("\", "/")
                    If Not String.Equals(vfsMaterialPath, vfsPath, StringComparison.OrdinalIgnoreCase) Then
                        Try
                            If WorldMaterialAssets.Load(vfs, vfsMaterialPath).Settings.Paths().Contains(vfsPath, StringComparer.OrdinalIgnoreCase) _
                                Then result.Add(Path.GetFileName(materialPath))
                        Catch parseError As InvalidDataException
                            If Not vfsPath.EndsWith(".crmaterial", StringComparison.OrdinalIgnoreCase) _
                                Then result.Add($"Repair invalid material '{vfsMaterialPath}' before deleting its possible dependencies")
                        End Try
                    End If
                End If
            Next
            ' Screen widgets whose image matches the path are reported once, as Game UI.
            If Project.Ui.Screens.Any(Function(screen) screen.Widgets.Any(Function(widget) widget.Image <> "" AndAlso String.Equals(widget.Image, vfsPath, StringComparison.OrdinalIgnoreCase))) _
                Then result.Add("Game UI")
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' The first pass validates every level (scene checks, instantiation, and a map
        ''' serialization whose result is discarded), so a bad level throws before any file is
        ''' written. The second pass writes the files. The project manifest is written last, after
        ''' all level files.
        ''' </summary>
        Public Sub Save()
            Validate(Project)
            For Each level In Project.Levels
                Dim document As LevelDocument = Documents(level.Id)
                SceneSerializer.Validate(document.Scene)
                SceneEcsBridge.Instantiate(New ECS.World(), document.Scene)
                GridMapJson.Serialize(document.Map)
            Next
            For Each level In Project.Levels
                Dim document As LevelDocument = Documents(level.Id)
                ' SceneSerializer.Save reports failure with a return value, which is turned into
                ' an exception here so that the manifest is not written.
                If Not SceneSerializer.Save(document.Scene, ScenePath(level.Id)) Then _
                    Throw New IOException($"Unable to save scene for '{level.Name}'.")
                GridMapIO.SaveToFile(document.Map, MapPath(level.Id))
                ' The per-level manifest stores the scene and map paths relative to ContentRoot.
                WriteJson(Path.Combine(LevelDirectory(level.Id), "level.crlevel.json"),
                          New LevelManifest With {.Scene = $"levels/{level.Id}/scene.crscene",
                                                  .Map = $"levels/{level.Id}/map.crmap"})
            Next
            WriteJson(ManifestPath, Project)
        End Sub

        ''' <summary>
        ''' Creates the folder, writes to a uniquely named temp file, and then moves it over the
        ''' target, so the target is only replaced by a fully written file. If writing or moving
        ''' fails, Finally deletes the temp file; after a successful move it no longer exists.
        ''' </summary>
        Private Shared Sub WriteJson(filePath As String, value As Object)
            Directory.CreateDirectory(Path.GetDirectoryName(filePath))
            Dim temp = filePath & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Try
                File.WriteAllText(temp, JsonSerializer.Serialize(value, Options))
                File.Move(temp, filePath, True)
            Finally
                If File.Exists(temp) Then File.Delete(temp)
            End Try
        End Sub

        ''' <summary>
        ''' Only blank names are rejected. Callers trim the name, and duplicate names are allowed.
        ''' </summary>
        Private Sub ValidateName(name As String)
            If String.IsNullOrWhiteSpace(name) Then Throw New InvalidDataException("Level name is required.")
        End Sub
        ''' <summary>
        ''' Requires version 1, a name, at least one level, a non-null UI and client config that
        ''' pass their own checks, and for each level a name and an N-format GUID id that is unique
        ''' ignoring case. The starting level must match one of the level ids.
        ''' </summary>
        Private Shared Sub Validate(project As GameProject)
            If project Is Nothing OrElse project.Version <> 1 OrElse
               String.IsNullOrWhiteSpace(project.Name) OrElse project.Levels Is Nothing OrElse project.Levels.Count = 0 _
                Then Throw New InvalidDataException("Game project needs version 1, a name and at least one level.")
            If project.Ui Is Nothing OrElse project.ClientConfig Is Nothing Then _
                Throw New InvalidDataException("Project UI and client config cannot be null.")
            project.Ui.Validate()
            project.ClientConfig.Validate()
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each level In project.Levels
                Dim id As Guid
                If level Is Nothing OrElse String.IsNullOrWhiteSpace(level.Name) OrElse
                   Not Guid.TryParseExact(level.Id, "N", id) OrElse Not ids.Add(level.Id) _
                    Then Throw New InvalidDataException("Project levels need unique GUID IDs and nonempty names.")
            Next
            If Not project.Levels.Any(Function(level) level.Id = project.StartingLevel) _
                Then Throw New InvalidDataException("Project starting level is missing.")
        End Sub

        ''' <summary>
        ''' Applies the same checks as Save's first pass, but stores each level's scene and map as
        ''' JSON strings inside one snapshot file. The project's own files are not touched.
        ''' </summary>
        Public Sub SaveRecovery(filePath As String)
            Validate(Project)
            Dim snapshot As New ProjectRecoverySnapshot With {
                .ManifestPath = ManifestPath, .CreatedUtc = DateTime.UtcNow, .Project = Project}
            For Each level In Project.Levels
                Dim document As LevelDocument = Documents(level.Id)
                SceneSerializer.Validate(document.Scene)
                SceneEcsBridge.Instantiate(New ECS.World(), document.Scene)
                snapshot.Levels.Add(New RecoveryLevel With {
                    .Id = level.Id, .SceneJson = JsonSerializer.Serialize(document.Scene, Options),
                    .MapJson = GridMapJson.Serialize(document.Map)})
            Next
            WriteJson(filePath, snapshot)
        End Sub

        ''' <summary>
        ''' Rebuilds a session without reading the manifest or level files. The Content folder must
        ''' still exist because ContentRoot is derived from the stored ManifestPath.
        ''' </summary>
        Public Shared Function OpenRecovery(filePath As String) As GameProjectSession
            Dim snapshot = JsonSerializer.Deserialize(Of ProjectRecoverySnapshot)(File.ReadAllText(filePath), Options)
            If snapshot Is Nothing OrElse snapshot.Version <> 1 OrElse String.IsNullOrWhiteSpace(snapshot.ManifestPath) OrElse
               Not Path.IsPathFullyQualified(snapshot.ManifestPath) OrElse snapshot.Levels Is Nothing Then _
                Throw New InvalidDataException("Invalid project recovery snapshot.")
            Validate(snapshot.Project)
            Dim session As New GameProjectSession(snapshot.ManifestPath, snapshot.Project)
            If Not Directory.Exists(session.ContentRoot) Then _
                Throw New DirectoryNotFoundException("The source project's Content folder is missing. Restore that folder before opening this recovery snapshot.")
            ' The snapshot must map one-to-one onto the project's levels. For three project levels
            ' and snapshot ids A, A and B, the counts match at 3, but only two ids are distinct,
            ' so the snapshot is rejected.
            If snapshot.Levels.Count <> snapshot.Project.Levels.Count OrElse snapshot.Levels.Any(Function(item) item Is Nothing) OrElse
               snapshot.Levels.Select(Function(item) item.Id).Distinct(StringComparer.Ordinal).Count <> snapshot.Levels.Count _
                Then Throw New InvalidDataException("Recovery snapshot has missing or duplicate levels.")
            For Each level In snapshot.Project.Levels
                ' After the distinct-id check at most one entry can match, so SingleOrDefault
                ' cannot throw here; Nothing means this level has no data.
                Dim data = snapshot.Levels.SingleOrDefault(Function(item) item.Id = level.Id)
                If data Is Nothing Then _
                    Throw New InvalidDataException($"Recovery data is missing for '{level.Name}'.")
                Dim scene = SceneSerializer.Deserialize(data.SceneJson)
                SceneEcsBridge.Instantiate(New ECS.World(), scene)
                ' The restored session exists only in memory; a later Save writes it to the files
                ' at ManifestPath.
                session.Documents.Add(level.Id, New LevelDocument With {.Scene = scene, .Map = GridMapJson.Deserialize(data.MapJson)})
            Next
            Return session
        End Function
    End Class
End Namespace
