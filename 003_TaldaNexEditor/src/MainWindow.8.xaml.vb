' Handles the asset side of the editor window: importing textures and models into the content
' folder, listing them in an asset tree and a thumbnail texture list, and turning physical paths
' into mount-prefixed VFS paths. It also covers scene menu commands, console and log commands, and
' an emergency crash save. Most asset operations end by rebuilding both views from disk with
' PopulateAssetsTree and PopulateTextureList. Tree nodes carry their full physical path in Tag,
' and the texture list is keyed by VFS path, so selection moves between views by matching those
' strings. Several commands behave differently when a project session is open.
Imports System.IO
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Assets
Imports TaldaNex.Engine.Assets

Imports TaldaNex.Editor.Logging
Imports TaldaNex.Editor.Rendering
Imports TaldaNex.Editor.GridEditor
Imports TaldaNex.Engine.Core.Scene

Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls

Imports System.Windows.Media
Imports Microsoft.Win32
Imports TaldaNex.Engine.Core.Projects

Partial Public Class MainWindow
    Inherits Window



    ''' <summary>
    ''' Imports each chosen file on its own, so one bad file shows its own message box and the rest
    ''' of the batch still goes ahead. The views are rebuilt once more after the loop.
    ''' </summary>
    Private Sub ImportTextureFromDialog()
        Dim dlg As New OpenFileDialog()
        dlg.Title = "Import Texture"
        dlg.Filter = "Images|*.png;*.jpg;*.jpeg;*.bmp;*.tga;*.gif"
        dlg.Multiselect = True
        If dlg.ShowDialog() = True Then
            For Each file In dlg.FileNames
                Try
                    ImportTextureAsset(file)
                Catch ex As Exception
                    MessageBox.Show(Me, $"Unable to import '{IO.Path.GetFileName(file)}': {ex.Message}", "Import texture")
                End Try
            Next
            PopulateAssetsTree()
            PopulateTextureList()
        End If
    End Sub

    ''' <summary>
    ''' Only gives the user a hint. The actual use of the selected texture happens in other
    ''' handlers.
    ''' </summary>
    Private Sub OnTextureListSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim item As TextureListItem = TryCast(TextureList.SelectedItem, TextureListItem)
        If item IsNot Nothing Then
            ProjectMapEditor.SetFeedback($"Selected {item.Name}. Use as surface, Place as sprite, or drag it onto the grid.")
        End If
    End Sub

    ''' <summary>
    ''' Checks the extension case-insensitively before anything is copied, so an unsupported file
    ''' throws before touching the content folder. Returns the VFS path, which callers can store in
    ''' place of the physical location.
    ''' </summary>
    Public Function ImportTextureAsset(source As String) As String
        If Not {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tga"}.Contains(IO.Path.GetExtension(source), StringComparer.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("Choose a supported image file.")
        End If
        Dim physicalPath = ImportProjectAsset(source, "Textures")
        Dim vfsPath = ToVfs(physicalPath)
        EditorEvents.RaiseTextureImported(physicalPath, vfsPath)
        PopulateAssetsTree()
        PopulateTextureList()
        EditorLog.Append($"Imported texture: {IO.Path.GetFileName(physicalPath)}")
        Return vfsPath
    End Function

    ''' <summary>
    ''' Copies into a subfolder of the content root and avoids overwriting on name clashes. If
    ''' "grass.png" already exists with different bytes, it tries "grass (2).png", then "grass
    ''' (3).png", and so on. If any candidate already holds identical bytes, that path is returned
    ''' and nothing is copied, so importing the same file twice does not duplicate it.
    ''' </summary>
    Private Function ImportProjectAsset(source As String, folder As String) As String
        Dim targetDir = IO.Path.Combine(_contentRoot, folder)
        Directory.CreateDirectory(targetDir)
        Dim targetPath = IO.Path.Combine(targetDir, IO.Path.GetFileName(source))
        Dim counter = 2
        While File.Exists(targetPath)
            ' Both files are read fully into memory on every loop pass, so clashes with large
            ' files are costly.
            If File.ReadAllBytes(source).SequenceEqual(File.ReadAllBytes(targetPath)) Then Return targetPath
            targetPath = IO.Path.Combine(targetDir, IO.Path.GetFileNameWithoutExtension(source) & " (" & counter & ")" & IO.Path.GetExtension(source))
            counter += 1
        End While
        File.Copy(source, targetPath)
        Return targetPath
    End Function

    ''' <summary>
    ''' Rebuilds the texture list from a full recursive scan. The previous selection is remembered
    ''' by VFS path so it can be restored after the collection is cleared.
    ''' </summary>
    Private Sub PopulateTextureList()
        Dim selectedPath = TryCast(TextureList.SelectedItem, TextureListItem)?.VfsPath
        _textureItems.Clear()
        If Not Directory.Exists(_contentRoot) Then Return

        Dim imageExtensions = {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tga"}
        ' Sorting with an ordinal, case-insensitive comparer keeps the list order stable between
        ' rebuilds no matter what order the file system returns.
        For Each file In Directory.GetFiles(_contentRoot, "*", SearchOption.AllDirectories).OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase)
            If Not imageExtensions.Contains(IO.Path.GetExtension(file), StringComparer.OrdinalIgnoreCase) Then Continue For
            Dim relative = IO.Path.GetRelativePath(_contentRoot, file)
            ' Skip the Autosaves folder so recovery backups do not masquerade as user assets.
            If relative.StartsWith("Autosaves" & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then Continue For
            ' Name uses forward slashes whatever the platform separator, matching the style of VFS
            ' paths.
            _textureItems.Add(New TextureListItem With {
                .Name = relative.Replace(IO.Path.DirectorySeparatorChar, "/"c),
                .PhysicalPath = file,
                .VfsPath = ToVfs(file),
                .Thumbnail = CreateThumbnail(file)
            })
        Next
        ' If the previously selected file no longer exists, this sets the selection to Nothing
        ' instead of keeping a stale item.
        TextureList.SelectedItem = _textureItems.FirstOrDefault(Function(item) item.VfsPath = selectedPath)
    End Sub

    ''' <summary>
    ''' Reuses the thumbnail already built for the texture list when the VFS path matches. Otherwise
    ''' it decodes only when given a fully qualified physical path, and returns Nothing for an
    ''' unknown VFS path.
    ''' </summary>
    Friend Function PlacementAssetThumbnail(path As String) As ImageSource
        Dim existing = _textureItems.FirstOrDefault(Function(item) item.VfsPath = path)
        If existing IsNot Nothing Then Return existing.Thumbnail
        Return If(IO.Path.IsPathFullyQualified(path), CreateThumbnail(path), Nothing)
    End Function

    ''' <summary>
    ''' Returns a frozen bitmap or Nothing and never throws. The WPF decoder is tried first and the
    ''' StbImageSharp path is used only if that throws.
    ''' </summary>
    Friend Shared Function CreateThumbnail(filePath As String) As System.Windows.Media.Imaging.BitmapSource
        Try
            ' Decode with OnLoad caching so the file lock is released once the thumbnail is created.
            Dim bitmap As New System.Windows.Media.Imaging.BitmapImage()
            bitmap.BeginInit()
            bitmap.UriSource = New Uri(filePath, UriKind.Absolute)
            ' Setting only the width lets WPF scale the height to keep the aspect ratio, and
            ' decoding at this size keeps thumbnails small in memory.
            bitmap.DecodePixelWidth = 48
            bitmap.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
            bitmap.EndInit()
            ' Freezing makes the bitmap immutable, so it can be shared by list items and used
            ' across threads.
            bitmap.Freeze()
            Return bitmap
        Catch
            ' Fall back to StbImageSharp for formats the WPF codec cannot handle.
            Try
                Using stream = File.OpenRead(filePath)
                    Dim rgba = StbImageSharp.ImageResult.FromStream(stream, StbImageSharp.ColorComponents.RedGreenBlueAlpha)
                    ' StbImageSharp returns RGBA bytes but Bgra32 expects B,G,R,A, so red and blue
                    ' are swapped in place for each 4-byte pixel. For example, bytes 10,20,30,255
                    ' become 30,20,10,255.
                    For offset = 0 To rgba.Data.Length - 1 Step 4
                        Dim red = rgba.Data(offset)
                        rgba.Data(offset) = rgba.Data(offset + 2)
                        rgba.Data(offset + 2) = red
                    Next
                    ' Stride is width times 4 bytes per pixel. Unlike the WPF path, this fallback
                    ' keeps the full image size rather than scaling to 48 pixels wide.
                    Dim source = System.Windows.Media.Imaging.BitmapSource.Create(rgba.Width, rgba.Height, 96, 96, System.Windows.Media.PixelFormats.Bgra32, Nothing, rgba.Data, rgba.Width * 4)
                    source.Freeze()
                    Return source
                End Using
            Catch
                Return Nothing
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Only .glb files are offered by the dialog. The file is copied into Models only after it
    ''' parses successfully.
    ''' </summary>
    Private Sub OnImportModelClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog() With {.Title = "Import entity model", .Filter = "Self-contained model|*.glb"}
        If dialog.ShowDialog(Me) <> True Then Return
        Try
            ' Validate the model without loading the file into the viewport.
            Using stream = File.OpenRead(dialog.FileName)
                ' The model is built and thrown away. A parse exception skips the copy and is
                ' reported by the Catch below.
                Dim unused = New TaldaNex.Engine.Assets.EntityModel(stream, dialog.FileName)
            End Using
            ImportProjectAsset(dialog.FileName, "Models")
            PopulateAssetsTree()
            ProjectMapEditor.SetFeedback("Model imported. Select an entity and choose Appearance and animation to use it in the scene.")
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Import model")
        End Try
    End Sub

    ''' <summary>
    ''' Inside a project session a new scene means a new level, so it hands off to the Levels
    ''' command and skips the document prompt here.
    ''' </summary>
    Private Sub OnNewSceneClick(sender As Object, e As RoutedEventArgs)
        If _projectSession IsNot Nothing Then
            OnAddLevelClick(sender, e)
            Return
        End If
        If Not ConfirmLeaveDocuments() Then Return

        ' Joins a local timestamp down to milliseconds with six hex characters of a new GUID, so
        ' two scenes created in the same millisecond still get different ids.
        Dim newId = "Scene" & DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") & "_" & Guid.NewGuid().ToString("N").Substring(0, 6)
        _runtime.CreateAndActivateWorld(newId, New TaldaNex.Engine.Core.Scene.Scene(newId))
        ProjectMapEditor.IsEnabled = True
        ' Clearing the path means the new scene has no file yet. SetDirty(True) marks it unsaved
        ' straight away.
        _currentScenePath = Nothing
        _selectedEntityId = 0
        EditorLog.Append($"New scene created: {newId}")
        RefreshOutliner()
        SetDirty(True)
    End Sub

    Private Sub OnOpenSceneClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog() With {
            .Title = "Open Scene",
            .Filter = "TaldaNex Scene|*.crscene;*.json|All Files|*.*",
            .CheckFileExists = True
        }
        If dialog.ShowDialog() = True Then
            OpenScene(dialog.FileName)
        End If
    End Sub
    ''' <summary>
    ''' Refused in project sessions because levels are saved through the project.
    ''' </summary>
    Private Sub OnSaveSceneAsClick(sender As Object, e As RoutedEventArgs)
        If _projectSession IsNot Nothing Then
            MessageBox.Show(Me, "Use Save Game Project to save every level, or Duplicate in the Levels panel to make a copy.", "Save project")
            Return
        End If
        Dim dialog As New SaveFileDialog() With {
            .Title = "Save Scene As",
            .Filter = "TaldaNex Scene|*.crscene|JSON|*.json",
            .DefaultExt = ".crscene",
            .AddExtension = True
        }
        If dialog.ShowDialog() = True Then
            ' The path, recent list and dirty flag change only after the runtime reports a
            ' successful save. A failure leaves the previous path in place.
            If Not _runtime.SaveActiveSceneToJson(dialog.FileName) Then
                MessageBox.Show("Failed to save scene.")
                Return
            End If
            _currentScenePath = dialog.FileName
            AddRecent(_currentScenePath)
            EditorLog.Append($"Saved scene: {_currentScenePath}")
            SetDirty(False)
        End If
    End Sub
    ''' <summary>
    ''' The scene is unloaded by the world's name. If no world is active, nothing happens even after
    ''' the user has confirmed.
    ''' </summary>
    Private Sub OnCloseSceneClick(sender As Object, e As RoutedEventArgs)
        If _projectSession IsNot Nothing Then
            MessageBox.Show(Me, "Use the Levels panel to switch levels or remove a level.", "Project levels")
            Return
        End If
        If Not ConfirmLeaveDocuments() Then Return
        Dim world = _runtime.Worlds.ActiveWorld
        If world IsNot Nothing Then
            _runtime.Worlds.Unload(world.Name)
            _currentScenePath = Nothing
            ' The selection id is reset before LoadInspectorFromSelected, so the inspector reloads
            ' with nothing selected.
            _selectedEntityId = 0
            OutlinerList.Items.Clear()
            LoadInspectorFromSelected()
            SetDirty(False)
            EditorLog.Append("Closed active scene")
        End If
    End Sub

    ''' <summary>
    ''' Sends an asset to the matching preview by lowercased extension. Directory tags and missing
    ''' files fail the File.Exists check and return without any message.
    ''' </summary>
    Private Sub TryLoadIntoViewport(path As String)
        If Not File.Exists(path) Then Return
        Select Case IO.Path.GetExtension(path).ToLowerInvariant()
            Case ".crmaterial"
                ShowWorldMaterialEditor(ToVfs(path))
            Case ".wav", ".ogg", ".mp3"
                Try
                    PreviewSoundAsset(path)
                Catch ex As Exception
                    ProjectMapEditor.SetFeedback("Unable to preview sound: " & ex.Message)
                End Try
            Case ".gltf", ".glb"
                ' Models are previewed in the viewport.
                Dim dx = ViewportHost.GlobalInstance?.RenderHost
                ' If no render host exists, the null-conditional gives Nothing, which If treats as
                ' False, so no feedback is shown.
                If dx?.LoadModel(path) Then
                    ProjectMapEditor.SetFeedback("Model preview opened. Use Frame 3D to return to the level. Models currently support preview only.")
                End If
            ' Textures and any other extension end up here. The feedback text is shown even when
            ' no texture list item matches the path.
            Case Else
                Dim item = _textureItems.FirstOrDefault(Function(candidate) candidate.VfsPath = ToVfs(path))
                If item IsNot Nothing Then TextureList.SelectedItem = item
                ProjectMapEditor.SetFeedback("Texture selected. Use as surface or Place as sprite to apply it to the level.")
        End Select
    End Sub

    ''' <summary>
    ''' Also refreshes the world material list, so both views are up to date after any asset change.
    ''' The root node is added even when the content folder is missing, so the tree is never
    ''' completely empty.
    ''' </summary>
    Private Sub PopulateAssetsTree()
        RefreshWorldMaterialList()
        ' Clear the TreeView
        AssetTree.Items.Clear()

        ' Create root node
        Dim root As New TreeViewItem() With {
            .Header = "Content assets",
            .IsExpanded = True
        }
        AssetTree.Items.Add(root)

        Dim contentRoot As String = _contentRoot
        If Not Directory.Exists(contentRoot) Then Exit Sub

        ' Recursively add directories and files
        AddDirectoryNodes(root, contentRoot)
    End Sub

    ''' <summary>
    ''' Walks depth-first. Each directory is filled before it is added, which lets folders with no
    ''' supported files, at any depth, be left out.
    ''' </summary>
    Private Sub AddDirectoryNodes(parent As TreeViewItem, dir As String)
        For Each subDir In Directory.GetDirectories(dir)
            Dim node As New TreeViewItem() With {
                .Header = Path.GetFileName(subDir),
                .Tag = subDir,
                .IsExpanded = False
            }
            ' Recursively add subdirectories and files only if they contain files
            ' Add directory node only if it contains files eventually
            AddDirectoryNodes(node, subDir)
            ' A directory node is kept only if recursion gave it children, so empty folders never
            ' show up.
            If node.Items.Count > 0 Then
                parent.Items.Add(node)
            End If
        Next

        For Each file In Directory.GetFiles(dir)
            If {
                ".png",
                ".bmp",
                ".jpg",
                ".jpeg",
                ".gif",
                ".tga",
                ".glb",
                ".gltf",
                ".wav",
                ".ogg",
                ".mp3",
                ".crmaterial"
            }.Contains(IO.Path.GetExtension(file), StringComparer.OrdinalIgnoreCase) Then
                ' The tooltip shows the VFS path while Tag keeps the physical path that the tree
                ' handlers read.
                Dim vfsPath = ToVfs(file)
                Dim fileNode As New TreeViewItem() With {
                    .Header = Path.GetFileName(file),
                    .Tag = file,
                    .ToolTip = vfsPath
                }
                parent.Items.Add(fileNode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes the path relative to the content root and switches to forward slashes. For example,
    ''' Content\Textures\grass.png under that root becomes MountName:/Textures/grass.png. A path
    ''' outside the root keeps its ".." segments rather than being rejected.
    ''' </summary>
    Private Function ToVfs(physicalPath As String) As String
        Dim rel = Path.GetRelativePath(_contentRoot, physicalPath)
        rel = rel.Replace("\", "/")
        Return $"{MountName}:/{rel}"
    End Function

    ''' <summary>
    ''' Keeps the other panels in step with the tree. The texture list is matched on physical path,
    ''' and materials are selected by their VFS string.
    ''' </summary>
    Private Sub OnAssetTreeSelected(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Dim item = TryCast(e.NewValue, TreeViewItem)
        If item Is Nothing Then Exit Sub

        ' Determine file path from node tags
        Dim path As String = TryCast(item.Tag, String)

        If String.IsNullOrEmpty(path) Then Exit Sub

        Dim contentMatch = _textureItems.FirstOrDefault(Function(v) v.PhysicalPath = path)
        If IO.Path.GetExtension(path).Equals(".crmaterial", StringComparison.OrdinalIgnoreCase) Then
            WorldMaterialList.SelectedItem = ToVfs(path)
        End If
        If contentMatch IsNot Nothing Then TextureList.SelectedItem = contentMatch
    End Sub

    Private Sub OnExitClick(sender As Object, e As RoutedEventArgs)
        ' Close the application
        Me.Close()
    End Sub

    Private Sub OnOpenLogClick(sender As Object, e As RoutedEventArgs)
        ' Picks the log file with the latest UTC write time among editor-*.log files in the Logs
        ' folder next to the executable.
        Dim newest = New DirectoryInfo(Path.Combine(AppContext.BaseDirectory, "Logs")).GetFiles("editor-*.log").OrderBy(Function(file) file.LastWriteTimeUtc).LastOrDefault()
        ' UseShellExecute opens the log in whatever program is associated with .log files.
        If newest IsNot Nothing Then Process.Start(New ProcessStartInfo(newest.FullName) With {.UseShellExecute = True})
    End Sub

    Private Sub OnShowBuildInfoClick(sender As Object, e As RoutedEventArgs)
        MessageBox.Show(Me, $"TaldaNex Editor {GetType(MainWindow).Assembly.GetName().Version}", "Build Info")
    End Sub


    ''' <summary>
    ''' Selects the node under the pointer so context-menu commands, which read
    ''' AssetTree.SelectedItem, act on the node that was right-clicked. Handled stays False so the
    ''' event keeps routing.
    ''' </summary>
    Private Sub OnAssetTreeRightClick(sender As Object, e As RoutedEventArgs)
        Dim obj As DependencyObject = TryCast(e.OriginalSource, DependencyObject)
        Dim item As TreeViewItem = GetAncestor(Of TreeViewItem)(obj)
        If item IsNot Nothing Then
            item.IsSelected = True
            e.Handled = False
        End If
    End Sub

    Private Sub OnAssetTreeDoubleClick(sender As Object, e As RoutedEventArgs)
        ' The original source is usually an element inside the item's template, so the code walks
        ' up to the nearest TreeViewItem, which is the clicked node even when nodes are nested.
        Dim obj As TreeViewItem = GetAncestor(Of TreeViewItem)(TryCast(e.OriginalSource, DependencyObject))
        If obj Is Nothing Then Return
        Dim path As String = TryCast(obj.Tag, String)
        If String.IsNullOrEmpty(path) Then Return
        TryLoadIntoViewport(path)
    End Sub

    Private Sub OnOpenInViewportClick(sender As Object, e As RoutedEventArgs)
        Dim item As TreeViewItem = TryCast(AssetTree.SelectedItem, TreeViewItem)
        If item Is Nothing Then Return
        Dim path As String = TryCast(item.Tag, String)
        If String.IsNullOrEmpty(path) Then Return
        TryLoadIntoViewport(path)
    End Sub

    Private Sub OnRevealInExplorerClick(sender As Object, e As RoutedEventArgs)
        Dim item As TreeViewItem = TryCast(AssetTree.SelectedItem, TreeViewItem)
        If item Is Nothing Then Return
        Dim path As String = TryCast(item.Tag, String)
        If String.IsNullOrEmpty(path) Then Return

        If IO.File.Exists(path) OrElse IO.Directory.Exists(path) Then
            ' The /select argument makes Explorer open the parent folder with the item
            ' highlighted. The path is quoted so spaces survive.
            Dim psi As New ProcessStartInfo("explorer.exe", $"/select, ""{path}""") With {.UseShellExecute = True}
            Process.Start(psi)
        End If
    End Sub

    Private Sub OnDeleteAssetClick(sender As Object, e As RoutedEventArgs)
        Dim item As TreeViewItem = TryCast(AssetTree.SelectedItem, TreeViewItem)
        If item Is Nothing Then Return
        Dim path As String = TryCast(item.Tag, String)
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return

        ' In a project session, an asset that any level still references cannot be deleted. The
        ' current level is stashed before the usage search runs.
        If _projectSession IsNot Nothing Then
            StashProjectLevel()
            Dim references = _projectSession.FindAssetUsage(ToVfs(path))
            If references.Length > 0 Then
                MessageBox.Show(Me, $"This asset is used in: {String.Join(", ", references)}. Replace those references before deleting it.", "Asset in use")
                Return
            End If
        End If
        ' Outside a project session no usage check is done, so only this confirmation stands
        ' between the user and the deletion.
        If MessageBox.Show($"Delete '{IO.Path.GetFileName(path)}'?", "Delete Asset", MessageBoxButton.YesNo, MessageBoxImage.Warning) <> MessageBoxResult.Yes Then Return
        Try
            File.Delete(path)
            PopulateAssetsTree()
            PopulateTextureList()
        Catch ex As Exception
            MessageBox.Show($"Failed to delete: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Goes through the same extension dispatch as double-click and Open in viewport.
    ''' </summary>
    Private Sub OnReimportClick(sender As Object, e As RoutedEventArgs)
        Dim item As TreeViewItem = TryCast(AssetTree.SelectedItem, TreeViewItem)
        If item Is Nothing Then Return
        Dim path As String = TryCast(item.Tag, String)
        If String.IsNullOrEmpty(path) Then Return
        TryLoadIntoViewport(path)
    End Sub

    ''' <summary>
    ''' Collects every descendant of type T in depth-first preorder, including matches nested inside
    ''' other matches. A null root gives an empty list.
    ''' </summary>
    Private Shared Function FindVisualChildren(Of T As DependencyObject)(depObj As DependencyObject) As IEnumerable(Of T)
        Dim result As New List(Of T)()
        If depObj Is Nothing Then Return result
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
            Dim child = VisualTreeHelper.GetChild(depObj, i)
            If TypeOf child Is T Then result.Add(CType(child, T))
            For Each grandChild In FindVisualChildren(Of T)(child)
                result.Add(grandChild)
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' The starting element itself counts as a match. Returns Nothing when the top of the visual
    ''' tree is reached without finding a T.
    ''' </summary>
    Private Shared Function GetAncestor(Of T As DependencyObject)(dep As DependencyObject) As T
        Dim obj As DependencyObject = dep
        While obj IsNot Nothing AndAlso Not TypeOf obj Is T
            obj = VisualTreeHelper.GetParent(obj)
        End While
        Return TryCast(obj, T)
    End Function

    Private Sub OnCopyConsoleClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim lines As New List(Of String)()
            ' Each entry is copied through ToString. An empty console leaves the clipboard alone,
            ' and clipboard errors are logged instead of shown.
            For Each item In ConsoleList.Items
                lines.Add(item.ToString())
            Next
            If lines.Count > 0 Then
                Clipboard.SetText(String.Join(Environment.NewLine, lines))
                EditorLog.Append("Console output copied to clipboard")
            End If
        Catch ex As Exception
            EditorLog.Append($"Failed to copy console output: {ex.Message}")
        End Try
    End Sub
    Private Sub OnClearConsoleClick(sender As Object, e As RoutedEventArgs)
        ConsoleList.Items.Clear()
        EditorLog.Append("Console cleared")
    End Sub

    ''' <summary>
    ''' Returns False instead of throwing, so callers can use it in crash handling without risking a
    ''' second exception. With no active scene there is nothing to save.
    ''' </summary>
    Public Function EmergencyCrashSave() As Boolean
        Try
            Dim activeWorld = _runtime.Worlds.ActiveWorld
            If activeWorld?.Scene Is Nothing Then Return False
            ' Crash saves go to a dedicated folder with timestamped file names.
            Dim crashDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                                        "TaldaNexEditor", "Crashes")
            ' Project sessions write one recovery file for the whole project. Its name uses a UTC
            ' timestamp with milliseconds, while scene files below use local time to the second.
            If _projectSession IsNot Nothing Then
                ' Project sessions write a project recovery file instead of a single scene.
                SaveProjectRecovery(Path.Combine(crashDir, "project_CRASH_" & DateTime.UtcNow.ToString("yyyyMMdd_HHmmss_fff") & ".crrecovery"))
                Return True
            End If
            Directory.CreateDirectory(crashDir)
            ' The "N" format gives the scene id without separators. Adding the timestamp keeps
            ' repeated crashes of the same scene in separate files.
            Dim sceneIdHex = activeWorld.Scene.Id.ToString("N")
            Dim timestamp = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Dim crashPath = Path.Combine(crashDir, $"{sceneIdHex}_CRASH_{timestamp}.json")
            Return _runtime.SaveActiveSceneToJson(crashPath)
        Catch
            Return False
        End Try
    End Function

    Private Sub OnGlobalKeyDown(sender As Object, e As Input.KeyEventArgs)
        ' F9 is handled at window level, and marking it Handled stops it reaching other controls.
        If e.Key = Input.Key.F9 Then
            EditorEvents.RaiseOverlayToggle()
            e.Handled = True
        End If
    End Sub

    Public ReadOnly Property AssetRegistry As SimpleAssetRegistry
        Get
            Return _registry
        End Get
    End Property

    Public ReadOnly Property VirtualFileSystem As IVirtualFileSystem
        Get
            Return _vfs
        End Get
    End Property

    ''' <summary>
    ''' Maps a known project asset path to its VFS path. Returns Nothing instead of creating a mount.
    ''' </summary>
    Public Function TryGetContentVfsPath(physicalPath As String) As String
        ' Rejects blank and relative paths up front, so results never depend on the current
        ' directory.
        If String.IsNullOrWhiteSpace(physicalPath) OrElse Not IO.Path.IsPathFullyQualified(physicalPath) Then Return Nothing
        ' The root is given exactly one trailing separator, so a file under "Content2" is not
        ' mistaken for one under "Content".
        Dim root = IO.Path.TrimEndingDirectorySeparator(IO.Path.GetFullPath(_contentRoot)) & IO.Path.DirectorySeparatorChar
        ' GetFullPath resolves ".." segments, so a path like Content\..\secret.txt is compared in
        ' its resolved form and rejected.
        Dim file = IO.Path.GetFullPath(physicalPath)
        If Not file.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        Return $"{MountName}:/{IO.Path.GetRelativePath(root, file).Replace("\", "/")}"
    End Function

    ''' <summary>
    ''' Builds the gameplay preview before the license check runs at startup.
    ''' </summary>
    Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
        RefreshGameplayPreview()
        CheckLicenseAtStartup()
        Console.WriteLine("MainWindow: OnLoaded - Viewport is in dedicated pane")
    End Sub

End Class
