' Turns one combat presentation frame into two flat, non-indexed triangle lists of eight floats
' per vertex: clip-space position followed by RGBA color. Build rebuilds the camera's
' view-projection from its position, yaw, pitch and field of view, then emits decals and world
' effects through WorldTriangle and WorldRibbon, and screen overlays through OverlayQuad and
' Screen. Every shape reduces to Quad, Triangle and Vertex appending into a shared List(Of
' Single), so three consecutive vertices always form one triangle. World vertices stay in
' homogeneous clip space and overlay vertices carry w = 1.
Imports System.Numerics
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Core.Runtime

Namespace Rendering.Grid

''' <summary>
''' World-space and screen-space geometry produced from one combat
''' presentation frame. Vertices use x, y, z, w position followed by RGBA color.
''' </summary>
Public Class CombatEffectMesh
    ''' <summary>
    ''' Clip-space vertices of effects placed in the world.
    ''' </summary>
    Public Property WorldVertices As Single() = Array.Empty(Of Single)()

    ''' <summary>
    ''' Normalized-device screen-space overlay vertices.
    ''' </summary>
    Public Property OverlayVertices As Single() = Array.Empty(Of Single)()
End Class

''' <summary>
''' Converts gameplay impact, projectile, muzzle and melee facts into compact
''' ribbons, decals and screen overlays.
''' </summary>
Public Module CombatEffectMeshBuilder
    ''' <summary>Number of interleaved single-precision values per vertex.</summary>
    Public Const FloatsPerVertex As Integer = 8

    ''' <summary>Upper bound on the vertices one frame may produce.</summary>
    Public Const MaximumVertices As Integer = 12288

    ''' <summary>Builds world and screen effect vertices.</summary>
    ''' <param name="frame">Snapshot supplied by the combat system for this render frame.</param>
    ''' <param name="camera">Camera used to express world trajectories in screen space.</param>
    ''' <param name="width">Current render target width.</param>
    ''' <param name="height">Current render target height.</param>
    Public Function Build(frame As CombatPresentationFrame, camera As GridCamera,
                          width As Integer, height As Integer) As CombatEffectMesh
        Dim result As New CombatEffectMesh()
        ' Returns an empty mesh with zero-length arrays when there is no input, no usable target
        ' size or nothing visible. Callers can draw the result without a null check.
        If frame Is Nothing OrElse camera Is Nothing OrElse width <= 0 OrElse height <= 0 OrElse
           (frame.WorldEffects.Count = 0 AndAlso frame.Decals.Count = 0 AndAlso
            frame.MuzzleFlash <= 0 AndAlso frame.HitMarker <= 0 AndAlso frame.DamageOpacity <= 0) Then Return result

        Dim worldVertices As New List(Of Single)()
        Dim overlayVertices As New List(Of Single)()
        ' Camera Z is treated as height, so it becomes the world Y (up) axis here.
        Dim eye = New Vector3(camera.X, camera.Z, camera.Y)
        Dim yaw = camera.Yaw * Math.PI / 180.0
        Dim pitch = camera.Pitch * Math.PI / 180.0
        ' Yaw 0 and pitch 0 give forward (0, 0, 1). Positive pitch tilts the view upward.
        Dim forward = New Vector3(CSng(Math.Sin(yaw) * Math.Cos(pitch)), CSng(Math.Sin(pitch)), CSng(Math.Cos(yaw) * Math.Cos(pitch)))
        Dim right = Vector3.Normalize(Vector3.Cross(forward, Vector3.UnitY))
        Dim up = Vector3.Cross(right, forward)
        ' System.Numerics uses row vectors, so view is applied before projection. The depth range
        ' is 0.1 to 1000 world units.
        Dim viewProjection = Matrix4x4.CreateLookAt(eye, eye + forward, Vector3.UnitY) *
                             Matrix4x4.CreatePerspectiveFieldOfView(camera.FieldOfView * (MathF.PI / 180.0F), CSng(width) / CSng(height), 0.1F, 1000.0F)

        For Each decal In frame.Decals
            Dim normal = Vector3.Normalize(New Vector3(decal.NormalX, decal.NormalY, decal.NormalZ))
            ' A nearly vertical normal crosses with UnitX instead of UnitY so the tangent never
            ' collapses to zero length.
            Dim tangent = Vector3.Normalize(Vector3.Cross(normal, If(Math.Abs(normal.Y) > 0.9F, Vector3.UnitX, Vector3.UnitY)))
            Dim bitangent = Vector3.Cross(normal, tangent)
            ' Lifts the decal 0.004 units off the surface along its normal so it does not share
            ' depth with the surface it marks.
            Dim center = New Vector3(decal.X, decal.Y, decal.Z) + normal * 0.004F
            Dim warm = New Vector4(0.05F, 0.045F, 0.04F, 0.85F)
            Dim edge = New Vector4(0.12F, 0.1F, 0.08F, 0.0F)
            ' The low eight bits of Seed set the starting angle. For example, seed &H80 gives 128
            ' / 255 × 2π ≈ 3.15 rad.
            Dim rotation = CSng((decal.Seed And &HFF) / 255.0F * MathF.PI * 2.0F)
            Dim points(5) As Vector3

            For index = 0 To 5
                Dim angle = rotation + index * MathF.PI / 3.0F
                ' Each point takes its own three bits of Seed, giving a radius from 0.75 to 1.25
                ' times Size. If bits 3 to 5 are all set, point 1 gets radius 1.25.
                Dim radius = 0.75F + CSng((decal.Seed >> (index * 3) And 7) / 7.0F) * 0.5F
                points(index) = center + (tangent * MathF.Cos(angle) + bitangent * MathF.Sin(angle)) * decal.Size * radius
            Next

            For index = 0 To 5
                ' Fans six triangles from the center, 18 vertices per decal. The center is dark
                ' with alpha 0.85 and the rim has alpha 0, so the mark fades out at its edges.
                WorldTriangle(worldVertices, center, points(index), points((index + 1) Mod 6), warm, edge, edge, viewProjection)
            Next
        Next

        For Each effect In frame.WorldEffects
            ' Strength is clamped to 0 to 1 and becomes the alpha. Effects at zero produce no
            ' geometry.
            Dim intensity = Math.Clamp(effect.Strength, 0.0F, 1.0F)
            If intensity <= 0 Then Continue For

            Dim hot = New Vector4(1.0F, 0.62F, 0.16F, intensity)
            Select Case effect.Kind
                Case CombatEffectKind.Projectile, CombatEffectKind.EnemyTracer, CombatEffectKind.MeleeSwing, CombatEffectKind.MeleeRecovery
                    Dim coreColor = If(effect.Kind = CombatEffectKind.EnemyTracer, New Vector4(1.0F, 0.25F, 0.08F, intensity), hot)
                    If effect.Kind = CombatEffectKind.Projectile Then coreColor = New Vector4(0.15F, 0.8F, 1.0F, intensity)
                    If effect.Kind = CombatEffectKind.MeleeSwing Then coreColor = New Vector4(0.7F, 0.9F, 1.0F, intensity)
                    ' This cross product is perpendicular to both the trajectory and the line to
                    ' the eye, so the ribbon faces the camera.
                    Dim section = Vector3.Cross(effect.Finish - effect.Start, eye - (effect.Start + effect.Finish) * 0.5F)
                    ' A zero-length segment, or an eye lying on the segment's line, gives no
                    ' usable side vector, so the camera's up axis is used instead.
                    If section.LengthSquared() < 0.000001F Then
                        section = up
                    Else
                        section = Vector3.Normalize(section)
                    End If

                    WorldRibbon(worldVertices, effect.Start, effect.Finish, section * effect.Size, coreColor, viewProjection)
                    ' A second ribbon at 30% width is drawn over the colored one as a pale inner
                    ' core.
                    WorldRibbon(worldVertices, effect.Start, effect.Finish, section * effect.Size * 0.3F, New Vector4(1.0F, 0.95F, 0.7F, intensity), viewProjection)
                Case Else
                    Dim impactColor = If(effect.Kind = CombatEffectKind.EnemyImpact, New Vector4(0.25F, 1.0F, 1.0F, intensity), hot)
                    ' Petals lengthen as the effect fades. Intensity 1 gives 0.6 × Size and
                    ' intensity 0.5 gives 1.0 × Size.
                    Dim petal = effect.Size * (0.6F + (1.0F - intensity) * 0.8F)

                    For index = 0 To 5
                        Dim angle = index * MathF.PI / 3.0F + 0.2F
                        ' Petals lie in the camera plane spanned by right and up, so the burst
                        ' always faces the viewer. Each petal runs from 20% to 100% of its length
                        ' out from the impact point.
                        Dim axis = right * CSng(Math.Cos(angle)) + up * CSng(Math.Sin(angle))
                        Dim tangent = right * CSng(-Math.Sin(angle)) + up * CSng(Math.Cos(angle))
                        WorldRibbon(worldVertices, effect.Finish + axis * petal * 0.2F, effect.Finish + axis * petal, tangent * petal * 0.09F, impactColor, viewProjection)
                    Next
            End Select
        Next

        If frame.DamageOpacity > 0 Then
            ' Each edge band is 12% of the smaller screen side, for example about 130 pixels on a
            ' 1080-pixel-high target. The bands overlap at the corners, so the corners are drawn
            ' twice.
            Dim edge = Math.Min(width, height) * 0.12F
            Dim red = New Vector4(0.9F, 0.025F, 0.015F, frame.DamageOpacity)
            Dim clear = New Vector4(0.9F, 0.025F, 0.015F, 0.0F)
            ' The color arguments map to corners (x0,y0), (x1,y0), (x1,y1) and (x0,y1). Red sits
            ' on the outer screen edge and fades to clear toward the center.
            OverlayQuad(overlayVertices, 0.0F, 0.0F, edge, CSng(height), red, clear, clear, red, width, height)
            OverlayQuad(overlayVertices, CSng(width) - edge, 0.0F, CSng(width), CSng(height), clear, red, red, clear, width, height)
            OverlayQuad(overlayVertices, 0.0F, 0.0F, CSng(width), edge, red, red, clear, clear, width, height)
            OverlayQuad(overlayVertices, 0.0F, CSng(height) - edge, CSng(width), CSng(height), clear, clear, red, red, width, height)
        End If

        If frame.MuzzleFlash > 0 Then
            ' The flash is anchored just ahead of the eye, slightly right of and below the view
            ' center.
            Dim world = New Vector3(eye.X, eye.Y, eye.Z) + forward * 0.45F + right * 0.08F - up * 0.12F
            Dim clip = Vector4.Transform(New Vector4(world, 1.0F), viewProjection)
            ' Divides by W to reach normalized device coordinates, then converts to pixels with Y
            ' pointing down.
            Dim center = New Vector2((clip.X / clip.W + 1.0F) * CSng(width) * 0.5F, (1.0F - clip.Y / clip.W) * CSng(height) * 0.5F)
            ' With a smaller side of 1080 and MuzzleFlash 1, the star radius is 1080 × 0.027 × 1.0
            ' ≈ 29 pixels.
            Dim strength = Math.Min(width, height) * 0.027F * (0.7F + frame.MuzzleFlash * 0.3F)

            ' Sixteen triangles alternate between radius factors 1.0 and 0.4, forming an
            ' eight-pointed star.
            For index = 0 To 15
                Dim angle = index * MathF.PI / 8.0F
                Dim nextAngle = (index + 1) * MathF.PI / 8.0F
                Dim outer = center + New Vector2(MathF.Cos(angle), MathF.Sin(angle)) * strength * (If(index Mod 2 = 0, 1.0F, 0.4F))
                Dim inner = center + New Vector2(MathF.Cos(nextAngle), MathF.Sin(nextAngle)) * strength * (If(index Mod 2 = 0, 0.4F, 1.0F))

                Triangle(overlayVertices, Screen(center, width, height), Screen(outer, width, height), Screen(inner, width, height),
                         New Vector4(1.0F, 0.97F, 0.65F, frame.MuzzleFlash), New Vector4(1.0F, 0.5F, 0.06F, frame.MuzzleFlash * 0.7F),
                         New Vector4(1.0F, 0.5F, 0.06F, frame.MuzzleFlash * 0.7F))
            Next
        End If

        If frame.HitMarker > 0 Then
            Dim center = New Vector2(width * 0.5F, height * 0.5F)
            Dim markerColor = If(frame.KillMarker, New Vector4(1.0F, 0.75F, 0.18F, frame.HitMarker),
                                 New Vector4(0.45F, 1.0F, 1.0F, frame.HitMarker))
            ' Four diagonal bars around screen center are sized in pixels, so the marker does not
            ' scale with resolution. It is gold for a kill and cyan otherwise.
            For Each direction In {New Vector2(1.0F, 1.0F), New Vector2(-1.0F, 1.0F),
                                   New Vector2(1.0F, -1.0F), New Vector2(-1.0F, -1.0F)}
                Dim inner = center + direction * 4.0F
                Dim outer = center + direction * If(frame.KillMarker, 12.0F, 9.0F)
                ' The bar direction has length √2, so this side offset gives each bar a total
                ' thickness of about 2 pixels.
                Dim across = New Vector2(-direction.Y * 0.7F, direction.X * 0.7F)
                Quad(overlayVertices, Screen(inner - across, width, height), Screen(inner + across, width, height),
                     Screen(outer + across, width, height), Screen(outer - across, width, height),
                     markerColor, markerColor, markerColor, markerColor)
            Next
        End If

        ' The budget is checked only after both lists are filled. A frame over 12288 vertices is
        ' rejected as a whole rather than truncated.
        If (worldVertices.Count + overlayVertices.Count) / FloatsPerVertex > MaximumVertices Then
            Throw New InvalidOperationException("Combat effect vertex budget exceeded.")
        End If

        result.WorldVertices = worldVertices.ToArray()
        result.OverlayVertices = overlayVertices.ToArray()
        Return result
    End Function

    ''' <summary>
    ''' The ribbon spans a to b with half-width given by side. Its corners are transformed to clip
    ''' space before being split into two triangles.
    ''' </summary>
    Private Sub WorldRibbon(vertices As List(Of Single), a As Vector3, b As Vector3, side As Vector3, color As Vector4, matrix As Matrix4x4)
        Quad(vertices, Vector4.Transform(New Vector4(a - side, 1.0F), matrix), Vector4.Transform(New Vector4(a + side, 1.0F), matrix),
             Vector4.Transform(New Vector4(b + side, 1.0F), matrix), Vector4.Transform(New Vector4(b - side, 1.0F), matrix), color, color, color, color)
    End Sub

    Private Sub WorldTriangle(vertices As List(Of Single), a As Vector3, b As Vector3, c As Vector3, ca As Vector4, cb As Vector4, cc As Vector4, matrix As Matrix4x4)
        Triangle(vertices, Vector4.Transform(New Vector4(a, 1.0F), matrix), Vector4.Transform(New Vector4(b, 1.0F), matrix),
                 Vector4.Transform(New Vector4(c, 1.0F), matrix), ca, cb, cc)
    End Sub

    ''' <summary>
    ''' Maps pixels to normalized device coordinates with Y flipped. On a 1920-pixel-wide target, x
    ''' = 960 becomes 0, and y = 0 becomes 1 at the top.
    ''' </summary>
    Private Function Screen(point As Vector2, width As Integer, height As Integer) As Vector4
        Return New Vector4(point.X * 2.0F / CSng(width) - 1.0F, 1.0F - point.Y * 2.0F / CSng(height), 0.0F, 1.0F)
    End Function

    Private Sub OverlayQuad(vertices As List(Of Single), x0 As Single, y0 As Single, x1 As Single, y1 As Single,
                             a As Vector4, b As Vector4, c As Vector4, d As Vector4, width As Integer, height As Integer)
        Quad(vertices, Screen(New Vector2(x0, y0), width, height), Screen(New Vector2(x1, y0), width, height),
             Screen(New Vector2(x1, y1), width, height), Screen(New Vector2(x0, y1), width, height), a, b, c, d)
    End Sub

    ''' <summary>
    ''' Splits the quad along the a–c diagonal, so corners must be passed in perimeter order.
    ''' </summary>
    Private Sub Quad(vertices As List(Of Single), a As Vector4, b As Vector4, c As Vector4, d As Vector4,
                     ca As Vector4, cb As Vector4, cc As Vector4, cd As Vector4)
        Triangle(vertices, a, b, c, ca, cb, cc)
        Triangle(vertices, a, c, d, ca, cc, cd)
    End Sub

    Private Sub Triangle(vertices As List(Of Single), a As Vector4, b As Vector4, c As Vector4, ca As Vector4, cb As Vector4, cc As Vector4)
        Vertex(vertices, a, ca)
        Vertex(vertices, b, cb)
        Vertex(vertices, c, cc)
    End Sub

    ''' <summary>
    ''' Writes the fixed layout x, y, z, w, r, g, b, a, which matches FloatsPerVertex.
    ''' </summary>
    Private Sub Vertex(vertices As List(Of Single), position As Vector4, color As Vector4)
        vertices.AddRange({position.X, position.Y, position.Z, position.W, color.X, color.Y, color.Z, color.W})
    End Sub
End Module

End Namespace
