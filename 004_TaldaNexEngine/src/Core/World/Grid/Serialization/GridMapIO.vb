' Saves and loads grid maps as JSON files, with GridMapJson doing the serialization and validation
' in both directions.
Imports System.IO

Namespace Core.World.Grid.Serialization

    ''' <summary>File persistence for grid maps as JSON.</summary>
    Public Module GridMapIO

        Public Sub SaveToFile(map As GridMap, path As String)
            ' Serializing first means an invalid map throws before any directory or file is
            ' touched.
            Dim json As String = GridMapJson.Serialize(map)
            Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)))
            Dim destination As String = IO.Path.GetFullPath(path)
            ' The JSON goes to a uniquely named temporary file beside the destination, which is
            ' then moved over it, so an existing map is replaced only after the full text is
            ' written; the Finally block removes the temporary file if writing or moving failed.
            Dim temporary As String = destination & "." & Guid.NewGuid().ToString("N") & ".tmp"
            Try
                File.WriteAllText(temporary, json)
                File.Move(temporary, destination, True)
            Finally
                If File.Exists(temporary) Then File.Delete(temporary)
            End Try
        End Sub

        Public Function LoadFromFile(path As String) As GridMap
            If Not File.Exists(path) Then Throw New FileNotFoundException(path)
            Return GridMapJson.Deserialize(File.ReadAllText(path))
        End Function

    End Module

End Namespace
