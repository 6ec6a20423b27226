' Loads, checks and saves world material assets, which are JSON files under proj:/ ending in
' .crmaterial, and resolves the ones a grid map uses. Paths gathers the distinct material paths
' from every cell of every layer. LoadMap sends each one through Load, which runs ValidatePath,
' then Deserialize, then Validate. Dependencies and ValidateMaps both build on LoadMap. All
' serialization shares one Options instance.
Imports System.IO
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.VFS
Imports TaldaNex.Engine.Core.World.Grid
Imports System.Text.Json
Imports System.Text.Json.Serialization

Namespace Core.Runtime

Public Module WorldMaterialAssets
    Private ReadOnly Options As New JsonSerializerOptions With {.WriteIndented = True,
        .PropertyNameCaseInsensitive = True}

    ''' <summary>
    ''' The module constructor runs before any member is used, so the enum converter is in place
    ''' before Options first serializes anything. This matters because System.Text.Json locks an
    ''' options instance once it has been used.
    ''' </summary>
    Sub New()
        Options.Converters.Add(New JsonStringEnumConverter())
    End Sub

    ''' <summary>
    ''' The path must start with proj:/, contain no ".." and no backslash, be at most 260 characters
    ''' long and end in .crmaterial. For example, proj:/a/../b.crmaterial is rejected.
    ''' </summary>
    Public Sub ValidatePath(path As String)
        If String.IsNullOrWhiteSpace(path) OrElse Not path.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) OrElse
                path.Contains("..") OrElse path.Contains("\") OrElse path.Length > 260 OrElse
                Not path.EndsWith(".crmaterial", StringComparison.OrdinalIgnoreCase) Then _
            Throw New InvalidDataException("World materials must be project assets (proj:/...crmaterial).")
    End Sub

    Public Sub Validate(asset As WorldMaterialAsset)
        If asset Is Nothing OrElse asset.Version <> 1 OrElse String.IsNullOrWhiteSpace(asset.Name) OrElse
                asset.Name.Length > 128 OrElse asset.Settings Is Nothing Then _
            Throw New InvalidDataException("World material needs version 1, a name and material settings.")
        asset.Settings.Validate()
        ' This check runs after the settings have passed their own validation.
        If asset.Settings.Scrolling Then
            Throw New InvalidDataException("World materials support UV scale and offset. Use entity materials for UV scrolling.")
        End If
    End Sub

    Public Function Serialize(asset As WorldMaterialAsset) As String
        Validate(asset)
        Return JsonSerializer.Serialize(asset, Options)
    End Function

    Public Function Deserialize(json As String) As WorldMaterialAsset
        Try
            ' JSON text of "null" gives Nothing here, and Validate then rejects it with
            ' InvalidDataException.
            Dim asset = JsonSerializer.Deserialize(Of WorldMaterialAsset)(json, Options)
            Validate(asset)
            Return asset
        Catch ex As JsonException
            Throw New InvalidDataException("Invalid world material JSON: " & ex.Message, ex)
        End Try
    End Function

    Public Function Load(vfs As IVirtualFileSystem, path As String) As WorldMaterialAsset
        ValidatePath(path)
        Try
            Using stream = vfs.OpenRead(path)
                Using reader As New IO.StreamReader(stream)
                    Return Deserialize(reader.ReadToEnd())
                End Using
            End Using
        Catch ex As Exception
            Throw New InvalidDataException($"World material '{path}': {ex.Message}", ex)
        End Try
    End Function

    Public Function Paths(map As GridMap) As String()
        Return map.Layers.SelectMany(Function(layer) layer.Cells).Select(Function(cell) cell.SurfaceMaterialPath).
            Where(Function(path) Not String.IsNullOrWhiteSpace(path)).
            Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
    End Function

    Public Function LoadMap(vfs As IVirtualFileSystem,
                            map As GridMap) As IReadOnlyDictionary(Of String, MaterialComponent)
        Dim materials As New Dictionary(Of String, MaterialComponent)(StringComparer.OrdinalIgnoreCase)
        For Each path In Paths(map)
            ' Add cannot hit a duplicate key because Paths is already distinct under the same
            ' comparer. If any one load fails, the whole map fails.
            materials.Add(path, Load(vfs, path).Settings)
        Next
        Return materials
    End Function

    Public Function Dependencies(vfs As IVirtualFileSystem, map As GridMap) As String()
        Dim dependencyPaths As New HashSet(Of String)(Paths(map), StringComparer.OrdinalIgnoreCase)
        For Each settings In LoadMap(vfs, map).Values
            dependencyPaths.UnionWith(settings.Paths())
        Next
        Return dependencyPaths.ToArray()
    End Function

    Public Sub ValidateMaps(vfs As IVirtualFileSystem, map As GridMap)
        ' Every material is loaded first, so a broken asset throws before any referenced path is
        ' checked.
        MaterialAssets.ValidatePaths(vfs, LoadMap(vfs, map).Values.SelectMany(Function(settings) settings.Paths()).
            Distinct(StringComparer.OrdinalIgnoreCase))
    End Sub
End Module
End Namespace
