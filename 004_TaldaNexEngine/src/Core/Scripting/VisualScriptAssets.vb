' Loads, validates and saves visual script graphs kept at project paths ending in .crgraph, each
' paired with a generated Lua file of the same name. Load reads through the virtual file system
' with a size cap and strict UTF-8 decoding. ValidateOwner checks a graph against its host item's
' triggers, doors, entity bindings and managed keys. Save compiles the graph to Lua and writes
' both files through temporary files, rolling the graph back if the Lua write fails. ValidatePath
' gates every path, and LuaPath and PhysicalPath derive the Lua name and disk location from it.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.VFS

Namespace Core.Scripting

    Public Module VisualScriptAssets

        ''' <summary>
        ''' 256 KiB, 262144 bytes, is the cap shared by Load, Save and the check on an existing
        ''' graph file.
        ''' </summary>
        Public Const MaximumGraphBytes As Integer = 256 * 1024

        Public Function LuaPath(graphPath As String) As String
            ValidatePath(graphPath)
            ' ValidatePath guarantees the suffix, so trimming by length also works for upper-case
            ' extensions, e.g. "proj:/lvl/Door.CRGRAPH" becomes "proj:/lvl/Door.lua".
            Return graphPath.Substring(0, graphPath.Length - ".crgraph".Length) & ".lua"
        End Function

        Public Sub ValidatePath(path As String)
            ' "proj:/" is six characters, hence Substring(6), and the remaining segments are
            ' checked one by one. "proj:/a//b.crgraph" fails on its empty segment, and
            ' "proj:/../x.crgraph" fails on "..".
            If String.IsNullOrWhiteSpace(path) OrElse path.Length > 240 OrElse Not path.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) _
                OrElse Not path.EndsWith(".crgraph", StringComparison.OrdinalIgnoreCase) _
                OrElse path.Contains("\") OrElse path.Substring(6).Split("/"c).Any(Function(part) part = "" OrElse part = "." OrElse part = ".." OrElse part.Contains(":")) Then
                Throw New InvalidDataException("Visual scripts need a project .crgraph path.")
            End If
        End Sub

        Public Function Load(vfs As IVirtualFileSystem, graphPath As String) As VisualScriptGraph
            ValidatePath(graphPath)
            Using source = vfs.OpenRead(graphPath), bounded = New MemoryStream()
                Dim bytes = New Byte(4095) {}
                Do
                    ' Each read asks for at most one byte beyond the cap. With 262144 bytes
                    ' already buffered only 1 byte is requested, and if it arrives the length is
                    ' 262145, which trips the check below without reading the rest of the stream.
                    Dim length = source.Read(bytes, 0, Math.Min(bytes.Length, 262145 - CInt(bounded.Length)))
                    If length = 0 Then Exit Do
                    bounded.Write(bytes, 0, length)
                    If bounded.Length > MaximumGraphBytes Then Throw New InvalidDataException("Visual script source exceeds 256 KiB.")
                Loop
                ' The decoder throws on malformed bytes instead of substituting characters, and a
                ' leading byte order mark is removed before deserializing.
                Return VisualScriptGraph.Deserialize(New UTF8Encoding(False, True).GetString(bounded.ToArray()).TrimStart(ChrW(&HFEFF)))
            End Using
        End Function

        Public Sub ValidateOwner(graph As VisualScriptGraph, hasTrigger As Boolean, targetDoor As UInteger, Optional bindings As IReadOnlyDictionary(Of String, UInteger) = Nothing, Optional managedKeys As IEnumerable(Of String) = Nothing, Optional world As ECS.World = Nothing)
            If graph.Nodes.Any(Function(node) VisualScriptGraph.IsTrigger(node.Kind)) AndAlso Not hasTrigger Then Throw New InvalidDataException("Trigger event nodes need a Pressure Plate item. Use lifecycle events on other items.")
            ' Door nodes with an empty DoorBinding fall back to targetDoor, where zero means no
            ' default door has been chosen.
            If graph.Nodes.Any(Function(node) (node.Kind = VisualNodeKind.OpenDoor OrElse node.Kind = VisualNodeKind.CloseDoor) AndAlso node.DoorBinding = "") AndAlso targetDoor = 0 Then Throw New InvalidDataException("Choose a default door or a named binding for door actions.")
            For Each node In graph.Nodes
                ' Door nodes use their DoorBinding. Nodes that use an entity and are set to a
                ' binding use BindingName, and every other node gets an empty name, which skips
                ' the check below.
                Dim binding = If(node.Kind = VisualNodeKind.OpenDoor OrElse node.Kind = VisualNodeKind.CloseDoor, node.DoorBinding, If(VisualScriptGraph.UsesEntity(node.Kind) AndAlso node.Entity = VisualEntity.Binding, node.BindingName, ""))
                ' EntityExists nodes are exempt from binding resolution.
                If binding <> "" AndAlso node.Kind <> VisualNodeKind.EntityExists Then
                    Dim entityId As UInteger = 0
                    ' A binding must map to a nonzero entity id. A missing dictionary fails every
                    ' bound node.
                    If bindings Is Nothing OrElse Not bindings.TryGetValue(binding, entityId) OrElse entityId = 0 Then Throw New InvalidDataException($"Node {node.Id}: assign the entity binding '{binding}'.")
                    ' Checks against the level run only when a world is supplied.
                    If world IsNot Nothing Then
                        If Not world.HasComponent(Of TransformComponent)(New Entity(entityId)) Then Throw New InvalidDataException($"Node {node.Id}: binding '{binding}' is missing from the level.")
                        If node.Kind = VisualNodeKind.OpenDoor OrElse node.Kind = VisualNodeKind.CloseDoor Then
                            Dim door As DoorComponent = Nothing
                            If Not world.TryGetComponent(New Entity(entityId), door) OrElse door.Activation <> DoorActivation.Trigger Then Throw New InvalidDataException($"Node {node.Id}: '{binding}' must be a Trigger door.")
                        End If
                    End If
                End If
                If node.Kind = VisualNodeKind.GiveKey OrElse node.Kind = VisualNodeKind.TakeKey Then
                    ' Key names match case-insensitively. Without managedKeys, any GiveKey or
                    ' TakeKey node is rejected.
                    If managedKeys Is Nothing OrElse Not managedKeys.Contains(node.Key, StringComparer.OrdinalIgnoreCase) Then Throw New InvalidDataException($"Node {node.Id}: declare '{node.Key}' in the script's managed keys.")
                End If
            Next
        End Sub

        Public Sub Save(contentRoot As String, graphPath As String, graph As VisualScriptGraph)
            ' Compiling, serializing and the size checks all happen before anything is written, so
            ' these failures leave disk contents unchanged.
            Dim luaSource = VisualScriptCompiler.Compile(graph)
            Dim graphSource = graph.Serialize()
            Dim luaLogicalPath = LuaPath(graphPath)
            If Encoding.UTF8.GetByteCount(graphSource) > MaximumGraphBytes Then Throw New InvalidDataException("Visual script source exceeds 256 KiB.")
            Dim graphDestination = PhysicalPath(contentRoot, graphPath), luaDestination = PhysicalPath(contentRoot, luaLogicalPath)
            If File.Exists(graphDestination) AndAlso New FileInfo(graphDestination).Length > MaximumGraphBytes Then Throw New InvalidDataException("Existing graph source exceeds 256 KiB.")
            If File.Exists(luaDestination) Then
                ' A Lua file at the derived name is overwritten only if it is at most 32 KiB and
                ' its first line is the generated header.
                If New FileInfo(luaDestination).Length > 32 * 1024 Then Throw New InvalidDataException("That name belongs to an oversized Lua file. Choose another graph filename.")
                Using reader As New StreamReader(luaDestination)
                    If reader.ReadLine() <> "-- Generated by TaldaNex Visual Scripts v1. Edit the .crgraph source." Then Throw New InvalidDataException("That name already belongs to a hand-written Lua script. Choose a different graph filename.")
                End Using
            End If
            Directory.CreateDirectory(Path.GetDirectoryName(graphDestination))
            ' The current graph bytes are kept for rollback, and GUID-suffixed temporary names
            ' avoid clashing with leftovers from other saves.
            Dim graphTemporary = $"{graphDestination}.{Guid.NewGuid():N}.tmp", luaTemporary = $"{luaDestination}.{Guid.NewGuid():N}.tmp", oldGraph = If(File.Exists(graphDestination), File.ReadAllBytes(graphDestination), Nothing), movedGraph = False
            Try
                File.WriteAllText(graphTemporary, graphSource, New UTF8Encoding(False))
                File.WriteAllText(luaTemporary, luaSource, New UTF8Encoding(False))
                ' The graph is moved first. If the Lua move then fails, the catch block deletes a
                ' new graph or restores the old bytes by reusing the temporary name, then
                ' rethrows.
                File.Move(graphTemporary, graphDestination, True)
                movedGraph = True
                File.Move(luaTemporary, luaDestination, True)
            Catch
                If movedGraph Then
                    If oldGraph Is Nothing Then File.Delete(graphDestination)
                    If oldGraph IsNot Nothing Then
                        File.WriteAllBytes(graphTemporary, oldGraph)
                        File.Move(graphTemporary, graphDestination, True)
                    End If
                End If
                Throw
            Finally
                ' Removes any temporary file left behind by a failed write or rollback.
                If File.Exists(graphTemporary) Then File.Delete(graphTemporary)
                If File.Exists(luaTemporary) Then File.Delete(luaTemporary)
            End Try
        End Sub

        Private Function PhysicalPath(contentRoot As String, logicalPath As String) As String
            ' The root ends with exactly one separator, so the prefix test cannot match a sibling
            ' folder such as "ContentX".
            Dim root = Path.TrimEndingDirectorySeparator(Path.GetFullPath(contentRoot)) & Path.DirectorySeparatorChar
            ' GetFullPath resolves the combined path before the containment check below.
            Dim result = Path.GetFullPath(Path.Combine(root, logicalPath.Substring(6).Replace("/"c, Path.DirectorySeparatorChar)))
            If Not result.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidDataException("Graph destination must stay inside project Content.")
            Return result
        End Function
    End Module
End Namespace
