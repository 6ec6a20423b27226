' Gathers weapon definitions from a world, both standalone WeaponComponent entities and weapons
' listed in loadouts, and derives atlas paths and pixel sizes from them. Definitions feeds Paths
' and Load. Load validates each weapon, decodes each distinct atlas through the virtual file
' system, and checks its size against every grid that uses it.
Option Strict On
Option Explicit On

Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.VFS
Imports StbImageSharp

Namespace Core.Runtime

Public Module WeaponViewAssets
    ''' <summary>Return every weapon definition referenced by the world.</summary>
    Public Function Definitions(world As ECS.World) As WeaponComponent()
        ' Loadout weapons are appended after standalone ones, so a definition reachable both ways
        ' is returned twice.
        Return world.Query(Of WeaponComponent)().
            Select(Function(pair) pair.Item2).
            Concat(world.Query(Of WeaponLoadoutComponent)().
                SelectMany(Function(pair) pair.Item2.Weapons)).
            ToArray()
    End Function

    ''' <summary>Return distinct texture atlases used by authored weapons.</summary>
    Public Function Paths(world As ECS.World) As String()
        Return Definitions(world).
            Where(Function(weapon) weapon.View.TexturePath <> "").
            Select(Function(weapon) weapon.View.TexturePath).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToArray()
    End Function

    ''' <summary>Load weapon atlases once and validate their grid dimensions.</summary>
    Public Function Load(vfs As IVirtualFileSystem, world As ECS.World) As IReadOnlyDictionary(Of String, (Width As Integer, Height As Integer))
        ' Keys ignore case, so paths differing only in case share one decoded size.
        Dim sizes As New Dictionary(Of String, (Width As Integer, Height As Integer))(StringComparer.OrdinalIgnoreCase)
        For Each weapon As WeaponComponent In Definitions(world)
            weapon.Validate()
            Dim settings = weapon.View
            If settings.TexturePath = "" Then Continue For
            ' An atlas is decoded only the first time its path is seen, and later weapons reuse
            ' the stored size.
            If Not sizes.ContainsKey(settings.TexturePath) Then
                Using stream = vfs.OpenRead(settings.TexturePath)
                    Dim image = ImageResult.FromStream(stream, ColorComponents.RedGreenBlueAlpha)
                    If image.Width > 4096 OrElse image.Height > 4096 Then Throw New IO.InvalidDataException($"Weapon image exceeds 4096 pixels: {settings.TexturePath}")
                    sizes(settings.TexturePath) = (image.Width, image.Height)
                End Using
            End If
            Dim size = sizes(settings.TexturePath)
            ' This runs for every weapon, including ones reusing a cached atlas, because weapons
            ' sharing an image may declare different grids: a 1024-wide atlas fails with 3
            ' columns.
            If size.Width Mod settings.Sheet.Columns <> 0 OrElse size.Height Mod settings.Sheet.Rows <> 0 Then Throw New IO.InvalidDataException($"Weapon image dimensions must divide evenly into the frame grid: {settings.TexturePath}")
        Next
        Return sizes
    End Function
End Module
End Namespace
