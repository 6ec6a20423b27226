' Converts grid maps to and from indented JSON and checks their structure. Both directions use one
' shared options instance. The module constructor adds a string enum converter to it, so enum
' values appear by name. Validate runs before every write and after every read, so a malformed map
' is neither written nor returned.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization

Namespace Core.World.Grid.Serialization

    ''' <summary>Human-editable JSON for grid maps.</summary>
    Public Module GridMapJson
        Private ReadOnly s_opts As New JsonSerializerOptions() With {
            .WriteIndented = True,
            .IncludeFields = True
        }

        Sub New()
            s_opts.Converters.Add(New JsonStringEnumConverter())
        End Sub

        Public Function Serialize(map As GridMap) As String
            Validate(map)
            Return JsonSerializer.Serialize(map, s_opts)
        End Function

        Public Function Deserialize(json As String) As GridMap
            ' JSON that is just null yields Nothing here, which Validate reports as an empty map.
            Dim map As GridMap = JsonSerializer.Deserialize(Of GridMap)(json, s_opts)
            Validate(map)
            Return map
        End Function

        Public Sub Validate(map As GridMap)
            If map Is Nothing Then Throw New InvalidDataException("Map is empty.")
            If map.Version <> 1 Then Throw New InvalidDataException($"Unsupported map version {map.Version}.")
            ' Both sides run from 1 to 1024 inclusive, so 0 or 1025 on either side is rejected.
            If map.Width < 1 OrElse map.Height < 1 OrElse map.Width > 1024 OrElse map.Height > 1024 Then _
                Throw New InvalidDataException("Map dimensions must be between 1 and 1024 cells.")
            If map.Layers Is Nothing Then Throw New InvalidDataException("Map layers are missing.")

            Dim elevations As New System.Collections.Generic.HashSet(Of Integer)()
            For Each layer In map.Layers
                If layer Is Nothing Then Throw New InvalidDataException("Map contains a null layer.")
                ' Two layers may not share an elevation, which matches AddLayer placing each new
                ' layer one above the current highest.
                If Not elevations.Add(layer.Z) Then _
                    Throw New InvalidDataException($"Map contains duplicate layer elevation {layer.Z}.")

                ' Every layer must match the map's size with exactly one cell per position; for
                ' example, a 32 x 16 map needs 512 cells in each layer.
                If layer.Width <> map.Width OrElse layer.Height <> map.Height OrElse layer.Cells Is Nothing OrElse
                   layer.Cells.Length <> map.Width * map.Height Then _
                    Throw New InvalidDataException($"Layer '{layer.Name}' has dimensions or cell data that do not match the map.")

                For Each cell In layer.Cells
                    If Not String.IsNullOrEmpty(cell.SurfaceMaterialPath) Then _
                        TaldaNex.Engine.Core.Runtime.WorldMaterialAssets.ValidatePath(cell.SurfaceMaterialPath)
                    ' Rotations 0, 90, 270 or -90 pass because Mod leaves no remainder, while 45
                    ' fails; Primitive must be a named CellPrimitiveType value.
                    If Not [Enum].IsDefined(Of CellPrimitiveType)(cell.Primitive) OrElse cell.Rotation Mod 90 <> 0 Then
                        Throw New InvalidDataException($"Layer '{layer.Name}' needs valid primitives and rotations in multiples of 90 degrees to stay within the grid.")
                    End If
                Next
            Next
            If map.Camera Is Nothing OrElse map.Camera.FieldOfView <= 0 OrElse map.Camera.FieldOfView >= 180 Then _
                Throw New InvalidDataException("Map camera has an invalid field of view.")
        End Sub
    End Module

End Namespace
