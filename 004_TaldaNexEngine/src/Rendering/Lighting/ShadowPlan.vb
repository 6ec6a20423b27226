' Lays out one frame's shadow views from a SceneLighting snapshot into fixed arrays sized by
' SceneLighting's light and shadow-view budgets. Build resets the per-light bookkeeping, walks the
' lights in snapshot order and calls Add once per view. Add stores the combined view-projection
' matrix and a tile in a 4×4 atlas, then advances ViewCount. LightStart and LightCount let a
' consumer find a light's contiguous views by its index in scene.Lights. Entries beyond ViewCount
' keep whatever an earlier Build left there.
Imports System.IO
Imports System.Numerics
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Rendering.Lighting

Namespace Rendering.Lighting
    ''' <summary>CPU-side shadow-view layout. Directional lights own cascades, point lights own six cube faces, and spot lights own one tile. Each view's tile also carries the light's source radius.</summary>
    Public Class ShadowPlan
        ''' <summary>
        ''' Each entry is the light's view matrix multiplied by its projection, taking world space
        ''' to that view's clip space.
        ''' </summary>
        Public ReadOnly Matrices(SceneLighting.MaximumShadowViews - 1) As Matrix4x4
        ''' <summary>
        ''' X and Y are the atlas offset, Z is the 0.25 tile size and W is the light's source
        ''' radius.
        ''' </summary>
        Public ReadOnly Tiles(SceneLighting.MaximumShadowViews - 1) As Vector4
        ''' <summary>First shadow view owned by each scene-light index; -1 when unshadowed.</summary>
        Public ReadOnly LightStart(SceneLighting.MaximumLights - 1) As Integer
        ''' <summary>Contiguous shadow-view count owned by each scene-light index.</summary>
        Public ReadOnly LightCount(SceneLighting.MaximumLights - 1) As Integer
        ''' <summary>Number of entries used in Matrices and Tiles.</summary>
        Public Property ViewCount As Integer
        ''' <summary>Cascade split distances in world units for the three directional slots.</summary>
        Public Property Splits As Vector4

        ''' <summary>Builds deterministic shadow views and their shader-facing metadata.</summary>
        Public Sub Build(scene As SceneLighting, view As Matrix4x4, projection As Matrix4x4)
            Dim worldCenter As Vector3
            ' The reset runs before the early return, so a disabled scene reports every light as
            ' unshadowed and zero views. Splits keeps its previous value.
            Array.Fill(LightStart, -1)
            Array.Clear(LightCount)
            ViewCount = 0
            ' OrElse short-circuits, so Settings is only dereferenced once Enabled has shown it is
            ' not Nothing.
            If Not scene.Enabled OrElse Not scene.Settings.ShadowsEnabled Then Return

            ' View-space-to-world transform.
            Dim inverseView As Matrix4x4
            Matrix4x4.Invert(view, inverseView)
            Dim distance = scene.Settings.ShadowDistance
            ' Cascades end at 12%, 40% and 100% of ShadowDistance, so a distance of 50 gives 6, 20
            ' and 50. W is unused.
            Splits = New Vector4(distance * 0.12F, distance * 0.4F, distance, 0.0F)
            For lightIndex = 0 To scene.Lights.Length - 1
                Dim light = scene.Lights(lightIndex)
                If Not light.CastShadows Then Continue For

                ' The start index is recorded before Add advances ViewCount, so this light's views
                ' run from here for LightCount entries.
                LightStart(lightIndex) = ViewCount
                If light.Kind = LightKind.Directional Then
                    Dim nearDistance = 0.1F
                    For slot = 0 To 2
                        ' Each cascade covers from the previous far distance (0.1 for the first)
                        ' out to its own split.
                        Dim farDistance = If(slot = 0, Splits.X, If(slot = 1, Splits.Y, Splits.Z))

                        ' Map frustum corners into world space and bound them with a sphere. Snapping to the texel grid stabilizes camera motion.
                        Dim corners(7) As Vector3
                        worldCenter = Vector3.Zero
                        ' Bit 0 picks left or right, bit 1 bottom or top, and bit 2 near or far.
                        ' Dividing by M11 and M22 undoes the projection scale to give view-space X
                        ' and Y at that depth. Z is negative because the right-handed view looks
                        ' down -Z.
                        For mask = 0 To 7
                            Dim sliceDistance = If((mask And 4) = 0, nearDistance, farDistance)
                            Dim clipX = (If((mask And 1) = 0, -1, 1) * sliceDistance) / projection.M11
                            Dim clipY = (If((mask And 2) = 0, -1, 1) * sliceDistance) / projection.M22
                            corners(mask) = Vector3.Transform(New Numerics.Vector3(clipX, clipY, -sliceDistance), inverseView)
                            worldCenter += corners(mask) / 8.0F
                        Next
                        ' The radius is at least 1 and is rounded up to a multiple of 1/16, so
                        ' 7.03 becomes 7.0625. Small camera motions then leave the orthographic
                        ' size unchanged.
                        Dim radius = 1.0F
                        For Each corner In corners
                            radius = Math.Max(radius, Vector3.Distance(worldCenter, corner))
                        Next
                        radius = MathF.Ceiling(radius * 16.0F) / 16.0F

                        ' A near-vertical light would be parallel to the usual up vector, so Z is
                        ' used as up instead.
                        Dim up = If(Math.Abs(light.Direction.Y) > 0.95F, Vector3.UnitZ, Vector3.UnitY)
                        ' The eye sits radius plus ShadowDistance behind the center, and a far
                        ' plane at twice that distance encloses the whole bounding sphere.
                        Dim lightView = Matrix4x4.CreateLookAt(worldCenter - light.Direction * (radius + distance), worldCenter, up)
                        ' Radius 8 at resolution 2048 gives 16 / 2048 = 0.0078125. Rounding the
                        ' view translation to this step keeps shadow texels fixed as the camera
                        ' moves.
                        Dim texelSize = radius * 2.0F / scene.Settings.ShadowResolution
                        lightView.M41 = MathF.Round(lightView.M41 / texelSize) * texelSize
                        lightView.M42 = MathF.Round(lightView.M42 / texelSize) * texelSize
                        ' Capture's budget check keeps captured scenes within the 16 views, so
                        ' Add's guard only fires for snapshots built some other way.
                        Add(lightView * Matrix4x4.CreateOrthographic(radius * 2.0F, radius * 2.0F, 0.1F, (radius + distance) * 2.0F), light.SourceRadius)
                        nearDistance = farDistance
                    Next
                    LightCount(lightIndex) = 3
                ElseIf light.Kind = LightKind.Spot Then
                    Dim up = If(Math.Abs(light.Direction.Y) > 0.95F, Vector3.UnitZ, Vector3.UnitY)
                    ' The field of view is the full outer cone, so OuterCos 0.707 gives 45° × 2 =
                    ' 90°. It covers depth from 0.05 to Range.
                    Add(Matrix4x4.CreateLookAt(light.Position, light.Position + light.Direction, up) *
                        Matrix4x4.CreatePerspectiveFieldOfView(MathF.Acos(light.OuterCos) * 2.0F, 1.0F, 0.05F, light.Range),
                        light.SourceRadius)
                    LightCount(lightIndex) = 1
                Else
                    ' Every kind other than directional or spot takes this path. It renders six
                    ' axis-aligned 90° square faces, each with an up vector that is not parallel
                    ' to its face direction.
                    Dim directions = New Numerics.Vector3() {Vector3.UnitX, -Vector3.UnitX, Vector3.UnitY, -Vector3.UnitY, Vector3.UnitZ, -Vector3.UnitZ}
                    Dim ups = New Numerics.Vector3() {Vector3.UnitY, Vector3.UnitY, -Vector3.UnitZ, Vector3.UnitZ, Vector3.UnitY, Vector3.UnitY}
                    For face = 0 To 5
                        Add(Matrix4x4.CreateLookAt(light.Position, light.Position + directions(face), ups(face)) *
                            Matrix4x4.CreatePerspectiveFieldOfView(MathF.PI * 0.5F, 1.0F, 0.05F, light.Range), light.SourceRadius)
                    Next
                    LightCount(lightIndex) = 6
                End If
            Next
        End Sub

        Private Sub Add(matrix As Matrix4x4, sourceRadius As Single)
            ' This is the final guard on the fixed arrays. It throws instead of writing past them.
            If ViewCount >= Matrices.Length Then Throw New InvalidDataException("Shadow view budget exceeded.")
            Matrices(ViewCount) = matrix
            ' The tile column is ViewCount Mod 4 and the row is ViewCount \ 4, so view 5 sits at
            ' offset (0.25, 0.25), and 16 views fill the 4×4 atlas.
            Tiles(ViewCount) = New Vector4(CSng(ViewCount Mod 4) * 0.25F, CSng(ViewCount \ 4) * 0.25F, 0.25F, sourceRadius)
            ViewCount += 1
        End Sub
    End Class
End Namespace
