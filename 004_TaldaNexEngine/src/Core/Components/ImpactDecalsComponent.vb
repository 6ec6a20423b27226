' Stores bullet-impact marks for a level: each ImpactDecal has a position, a surface normal, a
' size and an integer seed. ImpactDecalsComponent keeps them in a list capped at MaximumDecals.
' Validate checks the list as a whole, then checks each decal against range limits and the map
' bounds it is given.
Namespace Core.Components
Public Class ImpactDecal
    Public Property X As Single
    Public Property Y As Single
    Public Property Z As Single
    Public Property NormalX As Single
    Public Property NormalY As Single
    Public Property NormalZ As Single
    Public Property Size As Single
    Public Property Seed As Integer
End Class

Public Class ImpactDecalsComponent
    Public Const MaximumDecals As Integer = 128

    Public Property Decals As New List(Of ImpactDecal)()

    ''' <summary>
    ''' The map size defaults to Integer.MaxValue, so unless the caller passes real dimensions only
    ''' the lower bound of 0 applies to X and Z.
    ''' </summary>
    Public Sub Validate(
        Optional mapWidth As Integer = Integer.MaxValue,
        Optional mapHeight As Integer = Integer.MaxValue)
        If Decals Is Nothing OrElse Decals.Count > MaximumDecals Then Throw New IO.InvalidDataException($"A level keeps at most {MaximumDecals} impact decals.")
        For Each decal In Decals
            If decal IsNot Nothing Then
                Dim values As Single() = {
                    decal.X,
                    decal.Y,
                    decal.Z,
                    decal.NormalX,
                    decal.NormalY,
                    decal.NormalZ,
                    decal.Size}
                ' The condition is inverted, so a valid decal skips to the next one, while a
                ' Nothing or failing decal reaches the Throw. The normal must be unit length
                ' within 0.01 in squared length: (0,1,0) gives 0 and passes, but (0.5,0.5,0) gives
                ' |0.5−1| = 0.5 and is rejected.
                If Not (values.Any(Function(value) Not Single.IsFinite(value)) OrElse
                   decal.Size < 0.02F OrElse decal.Size > 1.0F OrElse
                   Math.Abs(decal.NormalX * decal.NormalX + decal.NormalY * decal.NormalY + decal.NormalZ * decal.NormalZ - 1.0F) > 0.01F OrElse
                   decal.X < 0 OrElse decal.Z < 0 OrElse decal.X > mapWidth OrElse decal.Z > mapHeight OrElse
                   Math.Abs(decal.Y) > 1000.0F) Then Continue For
            End If
            Throw New IO.InvalidDataException("Impact decal position, normal or size is invalid.")
        Next
    End Sub
End Class
End Namespace
