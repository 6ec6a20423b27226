' Gathers the texture paths used by material components in a world and checks that each decodes
' and is at most 4096 pixels on either side. Validate chains the two steps, and ValidatePaths also
' accepts a path list directly. Any failure comes out as an InvalidDataException naming the path.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.VFS
Imports StbImageSharp
Imports System.IO

Namespace Core.Runtime
    Public Module MaterialAssets
        '***Authored material textures.***
        Public Function Paths(world As ECS.World) As String()
            ' Paths from all materials are merged and deduplicated ignoring case, so "Rock.png"
            ' and "rock.png" are checked only once.
            Return world.Query(Of MaterialComponent)().
                SelectMany(Function(pair) pair.Item2.Paths()).
                Distinct(StringComparer.OrdinalIgnoreCase).
                ToArray()
        End Function

        '***Fail before publishing a package a runtime would reject.***
        Public Sub Validate(vfs As IVirtualFileSystem, world As ECS.World)
            ValidatePaths(vfs, Paths(world))
        End Sub

        '***Enforces the runtime 4096 texel ceiling.***
        Public Sub ValidatePaths(vfs As IVirtualFileSystem, paths As IEnumerable(Of String))
            For Each path In paths
                Try
                    Using stream = vfs.OpenRead(path)
                        ' The whole image is decoded to RGBA just to learn its size, so corrupt or
                        ' unsupported files throw here.
                        Dim image = ImageResult.FromStream(stream, ColorComponents.RedGreenBlueAlpha)
                        If image.Width > 4096 OrElse image.Height > 4096 Then
                            Throw New InvalidDataException("Material textures are limited to 4096 pixels per axis.")
                        End If
                    End Using
                Catch ex As Exception
                    ' This also catches the size exception above, so every failure is rewrapped
                    ' with the path prefixed and the original kept as the inner exception.
                    Throw New InvalidDataException($"Material texture '{path}': {ex.Message}", ex)
                End Try
            Next
        End Sub
    End Module
End Namespace
