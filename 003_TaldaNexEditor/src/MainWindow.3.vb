' Handles the editor's audio preview, Lua script assets and visual script authoring for the
' selected level item. A dispatcher timer polls the sound preview until it reports an error or
' finishes, and StopSoundPreview tears down both the timer and the preview. Script files are
' validated through a virtual file system before they are imported or applied. ApplyScriptSettings
' writes a checked ScriptComponent onto a scene entity and switches any target door to trigger
' activation. CreateVisualScriptEditor builds the visual script window from a cloned scene, and
' its save callback picks a free graph path.
#Region "Imports"

Imports TaldaNex.Editor.GridEditor
Imports TaldaNex.Editor.Scripting
Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.VFS

Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

#End Region

Partial Public Class MainWindow
    Inherits Window

#Region "Fields"



    ''' <summary>
    ''' Mount name used both for the project VFS paths built here and for the temporary import VFS,
    ''' so "proj:/" paths resolve in either.
    ''' </summary>
    Private Const MountName As String = "proj"


#End Region

#Region "Sounds"
    ''' <summary>
    ''' Timer tick that advances the preview; an error takes priority over the finished check so the
    ''' failure message is the one shown.
    ''' </summary>
    Private Sub OnSoundPreviewTick(sender As Object, e As EventArgs)
        If _soundPreview Is Nothing Then Exit Sub
        _soundPreview.Update()
        If _soundPreview.LastError IsNot Nothing Then
            ProjectMapEditor.SetFeedback("Sound preview unavailable: " & _soundPreview.LastError)
            StopSoundPreview()
            Exit Sub
        End If
        ' Finished only when no voices are playing and the music has also ended, so silent gaps
        ' between effects do not stop playback.
        If _soundPreview.ActiveVoiceCount = 0 AndAlso _soundPreview.MusicFinished Then
            StopSoundPreview()
            ProjectMapEditor.SetFeedback("Audio preview finished.")
        End If
    End Sub

    Private Sub OnStopAudioPreviewClick(sender As Object, e As RoutedEventArgs)
        StopSoundPreview()
        ProjectMapEditor.SetFeedback("Audio preview stopped.")
    End Sub

    Private Sub StopSoundPreview()
        If _soundPreviewTimer IsNot Nothing Then
            _soundPreviewTimer.Stop()
            ' The handler is detached before the timer is dropped, so a later timer cannot call
            ' this tick twice.
            RemoveHandler _soundPreviewTimer.Tick, AddressOf OnSoundPreviewTick
            _soundPreviewTimer = Nothing
        End If
        _soundPreview?.Dispose()
        _soundPreview = Nothing
    End Sub

    ''' <summary>
    ''' Fills the GameSoundsComponent inspector controls with starter values; nothing is written to
    ''' the scene until properties are applied.
    ''' </summary>
    Private Sub OnStarterSoundsClick(sender As Object, e As RoutedEventArgs)
        If GameplayAuthoring.EnsureStarterAudio(_contentRoot) Then PopulateAssetsTree()
        Dim starter = GameSoundsComponent.Starter()
        ' The leading empty entry lets an effect box choose no sound.
        Dim effectPaths = {""}.Concat(ProjectSoundPaths(False)).ToArray()
        For Each binding In _gameplayFields.Values.Where(Function([field]) [field].ComponentName = NameOf(GameSoundsComponent))
            ' The control type follows the property type: String uses a ComboBox, Boolean a
            ' CheckBox, and anything else a TextBox.
            If binding.Property.PropertyType Is GetType(String) Then
                Dim box = CType(binding.Control, ComboBox)
                ' Only the property named Music gets the list from ProjectSoundPaths(True); every
                ' other string property shares the effect list.
                box.ItemsSource = If(binding.Property.Name = "Music", {""}.Concat(ProjectSoundPaths(True)).ToArray(), effectPaths)
                box.Text = CStr(binding.Property.GetValue(starter))
            ElseIf binding.Property.PropertyType Is GetType(Boolean) Then
                CType(binding.Control, CheckBox).IsChecked = CBool(binding.Property.GetValue(starter))
            Else
                ' Invariant culture keeps numbers such as 0.5 from showing as "0,5" under other
                ' locales.
                CType(binding.Control, TextBox).Text = Convert.ToString(binding.Property.GetValue(starter), Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        PopulateAssetsTree()
        GameplayValidationText.Text = "Starter sounds selected. Apply properties to use them."
    End Sub
#End Region

#Region "Scripting"

    ''' <summary>
    ''' Finds .lua files anywhere under the content root, case-insensitively by extension, and
    ''' returns them as sorted VFS paths.
    ''' </summary>
    Private Function ProjectScriptPaths() As String()
        If Not Directory.Exists(_contentRoot) Then Return Array.Empty(Of String)()
        ' Files under a top-level Autosaves folder are skipped: content/Autosaves/x.lua is
        ' excluded, content/scripts/a.lua is kept.
        Return Directory.GetFiles(_contentRoot, "*", SearchOption.AllDirectories).
            Where(Function(candidate) Path.GetExtension(candidate).Equals(".lua", StringComparison.OrdinalIgnoreCase) AndAlso
            Not Path.GetRelativePath(_contentRoot, candidate).StartsWith("Autosaves" & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)).
            Select(AddressOf ToVfs).OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).ToArray()
    End Function

    Private Sub OnImportScriptClick(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {.Title = "Import Lua script", .Filter = "Lua scripts|*.lua"}
        If Not dialog.ShowDialog(Me) Then Exit Sub
        Try : ImportScriptAsset(dialog.FileName)
        Catch ex As Exception : MessageBox.Show(Me, ex.Message, "Import script") : End Try
    End Sub

    ''' <summary>
    ''' Validates the script where it lies, then copies it into scripts and returns its new VFS
    ''' path.
    ''' </summary>
    Public Function ImportScriptAsset(source As String) As String
        If Not Path.GetExtension(source).Equals(".lua", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("Choose a Lua script.")
        ' A temporary VFS mounts the source's own folder, so validation runs before the file
        ' becomes part of the project.
        Dim importVfs = New SimpleVfs()
        importVfs.Mount(MountName, Path.GetDirectoryName(Path.GetFullPath(source)))
        ScriptAssets.Validate(importVfs, "proj:/" & Path.GetFileName(source))
        Dim importedFile = ImportProjectAsset(source, "scripts")
        Dim asset = ToVfs(importedFile)
        PopulateAssetsTree()
        LoadGameplayInspector() : ProjectMapEditor.SetFeedback("Lua imported. Select an item, choose its script and Apply properties.")
        Return asset
    End Function

    Private Sub OnStarterScriptClick(sender As Object, e As RoutedEventArgs)
        Try
            If _projectSession Is Nothing Then Throw New InvalidDataException("Open a game project first.")
            Dim scriptsDir = Path.Combine(_contentRoot, "scripts") : Directory.CreateDirectory(scriptsDir)
            ' Uses a fixed file name and writes the template only when the file is absent, so
            ' edits to an existing copy survive.
            Dim scriptFile = Path.Combine(scriptsDir, "plate-latch.lua")
            If Not File.Exists(scriptFile) Then File.WriteAllText(scriptFile, String.Join(vbLf, "-- Assign to a Pressure Plate. Choose a target door, then Apply properties.",
                                                                                "function on_start()", "    game.open_door(target, state.opened == true)", "end", "",
                                                                                "function on_trigger_enter(event)", "    state.opened = true", "    game.open_door(target, true)", "end", ""))
            ScriptAssets.Validate(_vfs, ToVfs(scriptFile))
            ' Fields are keyed as "Component.Property"; the combo gets a blank entry followed by
            ' every project script.
            Dim combo = CType(_gameplayFields("ScriptComponent.Asset").Control, ComboBox)
            combo.ItemsSource = {""}.Concat(ProjectScriptPaths()).ToArray() : combo.Text = ToVfs(scriptFile)
            PopulateAssetsTree()
            GameplayValidationText.Text = "Starter Lua selected. Choose a target door and Apply properties. Set the plate's Linked door to No door for script-only control."
        Catch ex As Exception
            GameplayValidationText.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Turns the entity's raw ScriptComponent into a checked one, or removes scripting entirely
    ''' when no asset is set.
    ''' </summary>
    Private Sub ApplyScriptSettings(targetScene As Scene, actor As SceneEntity)
        Dim script As ScriptComponent = Nothing
        Dim componentValue As Object = Nothing
        If actor.Components.TryGetValue("ScriptComponent", componentValue) Then
            ' Serializing and then deserializing converts the stored value, whatever its runtime
            ' type, into a ScriptComponent with case-insensitive property names.
            script = JsonSerializer.Deserialize(Of ScriptComponent)(JsonSerializer.Serialize(componentValue), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
            If String.IsNullOrWhiteSpace(script.Asset) Then
                ' The state component is removed along with the script so stale runtime state is
                ' not left behind.
                actor.Components.Remove("ScriptComponent") : actor.Components.Remove("ScriptStateComponent") : Exit Sub
            End If
            ' A graph only counts if Asset is that graph's generated Lua path; otherwise the graph
            ' link is dropped and Asset is treated as plain Lua.
            If script.GraphAsset <> "" AndAlso Not String.Equals(script.Asset, VisualScriptAssets.LuaPath(script.GraphAsset), StringComparison.OrdinalIgnoreCase) Then script.GraphAsset = ""
            script.Validate()
            If script.GraphAsset = "" Then
                ScriptAssets.Validate(_vfs, script.Asset)
            Else
                Dim graph = VisualScriptAssets.Load(_vfs, script.GraphAsset)
                VisualScriptCompiler.Compile(graph)
                VisualScriptAssets.ValidateOwner(graph, actor.Components.ContainsKey("TriggerVolumeComponent"), script.TargetDoorId, script.Bindings, script.ManagedKeys, Nothing)
            End If
            ' Each apply replaces the runtime state with a new ScriptStateComponent.
            actor.Components("ScriptComponent") = script : actor.Components("ScriptStateComponent") = New ScriptStateComponent()
            If script.TargetDoorId <> 0 Then
                ' The target door must exist in the scene being edited; an id from another level
                ' throws.
                Dim door = targetScene.Entities.FirstOrDefault(Function(item) item.Id = script.TargetDoorId) : If door Is Nothing Then Throw New InvalidDataException("Choose a script target door in this level.")
                Dim doorComponent = JsonSerializer.Deserialize(Of DoorComponent)(JsonSerializer.Serialize(door.Components("DoorComponent")), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
                ' The door is switched to trigger activation so the script, not the door's own
                ' input, opens it.
                doorComponent.Activation = DoorActivation.Trigger : door.Components("DoorComponent") = doorComponent
            End If
        End If
    End Sub
#End Region

#Region "Gamplay - Visual Script"
    Private Sub OnVisualScriptClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim editorWindow = CreateVisualScriptEditor(Nothing)
            editorWindow.Owner = Me : editorWindow.ShowDialog()
        Catch ex As Exception
            GameplayValidationText.Text = ex.Message : ProjectMapEditor.SetFeedback(ex.Message)
        End Try
    End Sub

    Public Function CreateVisualScriptEditor(Optional newGraphAsset As String = Nothing) As VisualScriptWindow
        ' A selected entity id of 0 means nothing is selected.
        If _projectSession Is Nothing OrElse _selectedEntityId = 0 Then Throw New InvalidOperationException("Open a game project and select the item that will run this visual script.")
        Dim activeScene = CloneActiveScene()
        ' Single throws if the selected id is missing from the cloned scene.
        Dim target = activeScene.Entities.Single(Function(item) item.Id = _selectedEntityId)
        Dim script As New ScriptComponent()
        Dim componentValue As Object = Nothing
        If target.Components.TryGetValue("ScriptComponent", componentValue) Then script = JsonSerializer.Deserialize(Of ScriptComponent)(JsonSerializer.Serialize(componentValue), New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        ' An existing graph is loaded from the VFS; a script without one starts from a blank
        ' graph.
        Dim graph = If(script.GraphAsset <> "", VisualScriptAssets.Load(_vfs, script.GraphAsset), VisualScriptGraph.Blank())
        ' Door choices are sorted by id and labelled "Name (Id)", for example "Gate (12)".
        Dim doorItems = activeScene.Entities.Where(Function(item) item.Components.ContainsKey("DoorComponent")).OrderBy(Function(item) item.Id) _
.Select(Function(item) New KeyValuePair(Of UInteger, String)(item.Id, $"{item.Name} ({item.Id})")).ToArray()
        Dim targetItems = activeScene.Entities.OrderBy(Function(item) item.Id).Select(Function(item) New KeyValuePair(Of UInteger, String)(item.Id, $"{item.Name} ({item.Id})")).ToArray()
        ' These values are copied into locals so the save callback uses the level and owner
        ' that were current when the editor opened.
        Dim currentLevel = _activeProjectLevel
        Dim ownerId = target.Id
        ' Declared before construction so the callback can read EntityBindings from the finished
        ' window.
        Dim editorWindow As VisualScriptWindow = Nothing
        editorWindow = New VisualScriptWindow(graph, script.GraphAsset, doorItems, script.TargetDoorId,
            Function(document, id, name)
                ' A blank name (a new graph or Save as) takes the first scripts/ path not in use.
                Dim graphPath = name, index = 1
                ' AndAlso binds tighter than OrElse, so a given name is used as is. With a blank
                ' name, level L1 and owner 7, the loop tries proj:/scripts/L1_7_1.crgraph, then
                ' _2, until a path does not exist.
                While String.IsNullOrEmpty(graphPath) OrElse String.IsNullOrEmpty(name) AndAlso _vfs.Exists(graphPath)
                    graphPath = $"{MountName}:/scripts/{currentLevel}_{ownerId}_{index}.crgraph" : index += 1
                End While
                ' Saves against the owner captured at open time, with the window's current entity
                ' bindings.
                SaveVisualScript(ownerId, document, graphPath, id, editorWindow.EntityBindings)
                Return graphPath
            End Function, targetItems, script.Bindings, target.Components.ContainsKey("TriggerVolumeComponent"))
        Return editorWindow
    End Function

#End Region

End Class
