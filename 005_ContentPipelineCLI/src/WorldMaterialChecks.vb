' Builds a throwaway game project containing a PBR world material and follows that material
' through brushes, the grid editor, mesh batching, asset-usage lookup and packaging. Files are
' written to disk first. The material is painted into the starting level, resolved through a VFS
' mount of the content root and batched into meshes. The project is then packaged twice and the
' package reopened as a campaign. Later, the material files are corrupted on purpose to prove that
' builds fail with InvalidDataException and leave the earlier package untouched. The temporary
' root is deleted in Finally, but only when it resolves to a path inside the system temp folder.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.World.Grid.Editing
Imports TaldaNex.Engine.Core.World.Grid.Serialization
Imports TaldaNex.Engine.Rendering.Grid
Imports System.IO

Friend Module WorldMaterialChecks
    Public Sub Run()
        ' The GUID in "N" format makes the folder name unique, so parallel or repeated runs never
        ' share a project directory.
        Dim root = Path.Combine(Path.GetTempPath(), "cr_world_materials_" & Guid.NewGuid().ToString("N"))
        Try
            Dim materialPath As String
            Dim vfs As SimpleVfs
            Dim session = GameProjectSession.Create(Path.Combine(root, "Game.crproject"), "World materials")
            Dim materialsDir = Path.Combine(session.ContentRoot, "materials")
            Directory.CreateDirectory(materialsDir)
            For Each texture In {"checker", "normal", "orm"}
                ' The source path is relative, so the copies depend on the current directory
                ' containing the Samples folder.
                File.Copy(Path.Combine("Samples/Materials/Content/materials", texture & ".bmp"), Path.Combine(materialsDir, texture & ".bmp"))
            Next
            ' This default material is never referenced by the map. It exists so packaging can be
            ' shown to leave it out and so, once corrupted, it can still be shown as deletable.
            File.WriteAllText(Path.Combine(materialsDir, "unused.crmaterial"), WorldMaterialAssets.Serialize(New WorldMaterialAsset()))
            Dim material = New WorldMaterialAsset With {
                .Name = "Brushed metal",
                .Settings = New MaterialComponent With {
                    .Shading = MaterialShading.Pbr,
                    .TexturePath = "proj:/materials/checker.bmp",
                    .NormalPath = "proj:/materials/normal.bmp",
                    .MetallicRoughnessPath = "proj:/materials/orm.bmp",
                    .OcclusionPath = "proj:/materials/orm.bmp",
                    .Metallic = 1.0F,
                    .Roughness = 1.0F,
                    .ScaleU = 2.0F
                }
            }
            ' The reference spells the folder "Materials" while the file is written under
            ' "materials", so resolving it depends on case-insensitive path matching.
            materialPath = "proj:/Materials/metal.crmaterial"
            Dim absoluteMaterial = Path.Combine(materialsDir, "metal.crmaterial")
            File.WriteAllText(absoluteMaterial, WorldMaterialAssets.Serialize(material))

            Dim map = session.Documents(session.Project.StartingLevel).Map
            ' This snapshot is taken before any material is painted and is used at the end to
            ' confirm that a map without materials gains no references.
            Dim savedMap = GridMapJson.Serialize(map)
            WorldBuilding.Apply(map, 0, WorldBrush.Room, 0, 0, 7, 7, Nothing, 0, Nothing, materialPath)
            ' Every layer at Z 2 or below, meaning the floor and the wall layers, must carry the
            ' material at corner (0,0).
            Require(map.Layers.Where(Function(item) item.Z <= 2).All(Function(layer) layer.GetCell(0, 0).SurfaceMaterialPath = materialPath), "Room brush omitted material on floors/walls")
            WorldBuilding.Apply(map, 0, WorldBrush.StairFlight, 4, 3, 4, 3, Nothing, 0, Nothing, materialPath)
            ' The stair placed at (4,3) with yaw 0 must carry the material up to the cell (4,6) on
            ' the Z=3 layer.
            Require(map.Layers.Single(Function(item) item.Z = 3).GetCell(4, 6).SurfaceMaterialPath = materialPath, "Stair flight lost the material at its landing")
            ' After a JSON round trip, Paths must report exactly one entry: the single material
            ' path.
            Require(WorldMaterialAssets.Paths(GridMapJson.Deserialize(GridMapJson.Serialize(map))).SequenceEqual({materialPath}), "Map roundtrip lost material references")
            vfs = New SimpleVfs()
            vfs.Mount("proj", session.ContentRoot)
            Dim resolved = WorldMaterialAssets.LoadMap(vfs, map)
            Dim batches = GridMeshGenerator.BuildGroupedByTexture(map, 1.0F, 1.0F, resolved, True)
            Require(batches.Any(Function(batch) batch.Material IsNot Nothing AndAlso batch.Material.Shading = MaterialShading.Pbr), "World geometry did not carry PBR settings")
            ' Changing the first material-bearing batch must not alter the resolved dictionary
            ' entry, so batches have to hold their own material instances.
            batches.First(Function(batch) batch.Material IsNot Nothing).Material.Red = 0.0F
            Require(resolved(materialPath).Red = 1.0F, "World render data aliases material assets")
            ' The vertex stride must stay at 32 whether or not materials are resolved.
            Require(batches.All(Function(batch) batch.Mesh.Stride = 32), "World materials changed the geometry vertex layout")

            Dim shapes = New GridMap(4, 4)
            Dim shapeLayer = shapes.AddLayer("Shapes")
            Dim secondMaterialPath = "proj:/Materials/second.crmaterial"
            ' Both materials share the same base texture but differ in their other settings. Two
            ' batches are required, so batches must be grouped by material and not by texture
            ' alone.
            Dim sharedTexture = New Dictionary(Of String, MaterialComponent) From {
                {materialPath, material.Settings},
                {secondMaterialPath, New MaterialComponent With {.TexturePath = material.Settings.TexturePath, .Metallic = 0.0F}}
            }
            Dim shapeEditor As New GridEditor(shapes)
            shapeEditor.PaintCell(0, 1, 1, 1, CellPrimitiveType.Column, CellFlags.None, Nothing, materialPath)
            shapeEditor.PaintCell(0, 2, 2, 1, CellPrimitiveType.Wedge, CellFlags.None, Nothing, secondMaterialPath)
            Require(GridMeshGenerator.BuildGroupedByTexture(shapes, 1.0F, 1.0F, sharedTexture, True).Count = 2, "World batches merged materials sharing a base texture")
            ' The geometry-only mesh must have exactly as many indices as all material batches
            ' combined.
            Dim shapeIndexCount = GridMeshGenerator.BuildFromGrid(shapes, 1.0F, 1.0F).IndexCount
            Require(shapeIndexCount = GridMeshGenerator.BuildGroupedByTexture(shapes, 1.0F, 1.0F, sharedTexture, True).Sum(Function(batch) batch.Mesh.IndexCount), "Geometry-only mesh generation depends on material asset resolution")

            ' The Surface brush over the whole 4×4 area may only repaint cells that already have
            ' shapes. It must keep the column and the wedge and leave (0,0) empty.
            WorldBuilding.Apply(shapes, 0, WorldBrush.Surface, 0, 0, 3, 3, Nothing, 0, Nothing, materialPath)
            Require(shapeLayer.GetCell(1, 1).Primitive = CellPrimitiveType.Column AndAlso shapeLayer.GetCell(2, 2).Primitive = CellPrimitiveType.Wedge AndAlso shapeLayer.GetCell(2, 2).SurfaceMaterialPath = materialPath AndAlso shapeLayer.GetCell(0, 0).Primitive = CellPrimitiveType.None, "Surface brush rebuilt geometry or filled empty cells")
            ' Empty strings for both surface arguments clear the material while leaving each
            ' primitive as it was.
            WorldBuilding.Apply(shapes, 0, WorldBrush.Surface, 0, 0, 3, 3, "", 0, Nothing, "")
            Require(String.IsNullOrEmpty(shapeLayer.GetCell(1, 1).SurfaceMaterialPath) AndAlso shapeLayer.GetCell(1, 1).Primitive = CellPrimitiveType.Column, "Clearing a surface erased its geometry")
            ' A Floor brush with no texture and no material must keep the material already in the
            ' cell.
            WorldBuilding.Apply(map, 0, WorldBrush.Floor, 2, 2, 2, 2, Nothing, 0, Nothing, Nothing)
            Require(map.Layers(0).GetCell(2, 2).SurfaceMaterialPath = materialPath, "Building without a selected surface discarded a material")
            ' Passing a plain texture instead of a material must clear the PBR material from the
            ' cell.
            WorldBuilding.Apply(map, 0, WorldBrush.Floor, 2, 2, 2, 2, "proj:/Materials/checker.bmp", 0, Nothing, Nothing)
            Require(String.IsNullOrEmpty(map.Layers(0).GetCell(2, 2).SurfaceMaterialPath), "Texture repaint failed to clear the PBR material")

            ' Usage must be found both for the material and for the normal map it references, so
            ' neither can be removed while still in use.
            Require(session.FindAssetUsage(materialPath).Length > 0 AndAlso session.FindAssetUsage(material.Settings.NormalPath).Length > 0, "Material dependencies are not protected")

            Dim packagePath = GameProjectBuilder.Build(session, Nothing)
            Dim package = File.ReadAllBytes(packagePath)
            ' A second build must produce a package that is byte-for-byte identical to the first.
            Require(package.SequenceEqual(File.ReadAllBytes(GameProjectBuilder.Build(session, Nothing))), "World material package is not deterministic")
            Dim packageVfs As New SimpleVfs()
            packageVfs.Mount("proj", packagePath)
            Using campaign = GameCampaign.Open(packageVfs, "proj", Nothing)
                ' Both the lower-case and the upper-case form of the path must resolve inside the
                ' package.
                Require(packageVfs.Exists(materialPath.ToLowerInvariant()) AndAlso packageVfs.Exists(materialPath.ToUpperInvariant()), "Package paths disagree with Windows authoring path comparisons")
                Require(WorldMaterialAssets.Dependencies(packageVfs, campaign.Current.Level.Map).All(Function(path) packageVfs.Exists(path)), "Packaged world material/maps missing")
                Require(Not packageVfs.Exists("proj:/Materials/unused.crmaterial"), "Unused material was packaged")
            End Using
            packageVfs.Unmount("proj")

            ' The normal map now points to a file that does not exist. The build must throw, and
            ' the package bytes already on disk must stay as they were.
            material.Settings.NormalPath = "proj:/Materials/missing.bmp"
            File.WriteAllText(absoluteMaterial, WorldMaterialAssets.Serialize(material))
            Reject(Sub() GameProjectBuilder.Build(session, Nothing), "Missing world map passed build")
            Require(package.SequenceEqual(File.ReadAllBytes(packagePath)), "Invalid world material replaced the working package")
            ' A material file that cannot be parsed must fail the build. Because the map still
            ' references it, it must still be reported as in use.
            File.WriteAllText(absoluteMaterial, "{broken")
            Reject(Sub() GameProjectBuilder.Build(session, Nothing), "Malformed material passed build")
            Require(session.FindAssetUsage(materialPath).Length > 0, "Malformed referenced material lost deletion protection")
            ' A corrupt material that nothing references must report no usage, so it can still be
            ' deleted.
            File.WriteAllText(Path.Combine(materialsDir, "unused.crmaterial"), "{broken")
            Require(session.FindAssetUsage("proj:/Materials/unused.crmaterial").Length = 0, "Unused corrupt library material cannot be deleted")
            ' Each of these validators must throw InvalidDataException for a path escaping the
            ' root, an unsupported version or a NaN setting.
            Reject(Sub() WorldMaterialAssets.ValidatePath("proj:/../outside.crmaterial"), "Traversal material path accepted")
            Reject(Sub() WorldMaterialAssets.Deserialize("{""Version"":99}"), "Unsupported material version accepted")
            Dim nonfiniteMaterial = New WorldMaterialAsset With {.Settings = New MaterialComponent With {.Roughness = Single.NaN}}
            Reject(Sub() WorldMaterialAssets.Validate(nonfiniteMaterial), "Nonfinite world material accepted")
            Require(WorldMaterialAssets.Paths(GridMapJson.Deserialize(savedMap)).Length = 0, "Legacy maps acquired material references")
            Console.WriteLine("World material checks: OK (brushes/shapes, references, isolated batches, legacy maps, validation, asset usage, deterministic packaging and failed-build preservation).")
        Finally
            Dim fullRoot = Path.GetFullPath(root)
            ' A trailing separator is added before the prefix test so that a sibling folder such
            ' as one named "Temp2" cannot match "Temp". The comparison ignores case.
            Dim tempRoot = Path.TrimEndingDirectorySeparator(Path.GetFullPath(Path.GetTempPath())) & Path.DirectorySeparatorChar
            If fullRoot.StartsWith(tempRoot, StringComparison.OrdinalIgnoreCase) AndAlso Directory.Exists(fullRoot) Then
                Directory.Delete(fullRoot, True)
            End If
        End Try
    End Sub

    Private Sub Require(value As Boolean, message As String)
        If Not value Then Throw New Exception("World materials: " & message)
    End Sub

    ''' <summary>
    ''' Only InvalidDataException counts as a correct rejection. Any other exception, including the
    ''' failure thrown when the action succeeds, passes straight out of Reject.
    ''' </summary>
    Private Sub Reject(action As Action, message As String)
        Try
            action()
            Throw New Exception("World materials: " & message)
        Catch expected As InvalidDataException
        End Try
    End Sub
End Module
