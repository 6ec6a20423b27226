' Builds the per-frame list of actor quads and mesh parts from ECS components. Build walks sprite
' entities in ascending id order, skipping the excluded id, hidden sprites and meshed entities.
' Each quad is sized by the first component it carries, checked in this order: trigger volume,
' rigid body, door, then plain sprite, where an enemy component overrides the size. ApplySheet
' then gives sheet-animated sprites their frame UVs. Mesh parts are appended only when resources
' are supplied. A final pass layers each entity's material and scroll offsets over every entry,
' sprite and mesh alike.
Imports System.Numerics
Imports TaldaNex.Engine.Assets
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Physics
Imports TaldaNex.Engine.Core.Runtime

Namespace Rendering.Grid

    ''' <summary>Collects the sprite actor quads for a scene frame.</summary>
    Public Module SceneActorVisuals

        ''' <summary>
        ''' Passing 0 for excludedEntity skips whichever entity has id 0. With resources Nothing the
        ''' result has no mesh parts and no sheet insets.
        ''' </summary>
        Public Function Build(world As World, Optional excludedEntity As UInteger = 0,
                Optional resources As EntityVisualResources = Nothing) As ActorVisual()
            Dim visuals = New List(Of ActorVisual)

            ' Sorting by id gives a stable output order, whatever order the query yields.
            For Each tuple In world.Query(Of SpriteComponent)().OrderBy(Function(item) item.Entity.Id)
                ' Entities with a MeshComponent are drawn by the mesh pass below, so they are
                ' skipped here to avoid drawing them twice.
                If tuple.Entity.Id = excludedEntity OrElse Not tuple.Component.Visible _
                        OrElse world.HasComponent(Of MeshComponent)(tuple.Entity) Then
                    Continue For
                End If
                Dim transform = world.GetComponent(Of TransformComponent)(tuple.Entity)
                Dim pickup As PickupComponent = Nothing
                If world.TryGetComponent(tuple.Entity, pickup) AndAlso pickup.Collected Then Continue For

                Dim pressurePlate As TriggerVolumeComponent = Nothing
                ' Any entity with a trigger volume stops here, even when ShowPlate is false. It
                ' never reaches the crate, door or generic sizing. A shown plate must also carry a
                ' TriggerStateComponent. While latched or occupied its height drops from 0.06 to
                ' 0.025.
                If world.TryGetComponent(tuple.Entity, pressurePlate) Then
                    If pressurePlate.ShowPlate Then
                        Dim plateBounds = TriggerGeometry.Bounds(transform, pressurePlate)
                        Dim pressed = world.GetComponent(Of TriggerStateComponent)(tuple.Entity)
                        visuals.Add(New ActorVisual() With {
                            .EntityId = tuple.Entity.Id,
                            .X = plateBounds.X, .Y = plateBounds.Y, .Feet = plateBounds.Feet,
                            .Width = plateBounds.Width, .Depth = plateBounds.Depth,
                            .Height = If(pressed.Latched OrElse pressed.OccupantCount > 0, 0.025F, 0.06F),
                            .TexturePath = tuple.Component.TexturePath})
                    End If
                    Continue For
                End If

                Dim crate As RigidBodyComponent = Nothing
                If world.TryGetComponent(tuple.Entity, crate) Then
                    ' The rigid-body geometry supplies the full box, including Feet and Height.
                    Dim body = RigidBodyGeometry.Bounds(transform, crate)
                    visuals.Add(New ActorVisual() With {
                        .EntityId = tuple.Entity.Id,
                        .X = body.X, .Y = body.Y, .Feet = body.Feet,
                        .Width = body.Width, .Depth = body.Depth, .Height = body.Height,
                        .TexturePath = tuple.Component.TexturePath})
                    Continue For
                End If

                Dim door As DoorComponent = Nothing
                If world.TryGetComponent(tuple.Entity, door) Then
                    If Not door.IsOpen Then
                        ' A quarter-turn Y rotation swaps the world footprint's dimensions.
                        Dim rotatedAcross = CInt(transform.Ry) Mod 180 <> 0
                        visuals.Add(New ActorVisual() With {
                            .EntityId = tuple.Entity.Id,
                            .X = transform.Px, .Y = transform.Py, .Feet = transform.Pz + 0.5F,
                            .Width = If(rotatedAcross, door.Depth * transform.Sz, door.Width * transform.Sx),
                            .Depth = If(rotatedAcross, door.Width * transform.Sx, door.Depth * transform.Sz),
                            .Height = door.Height * transform.Sy,
                            .TexturePath = tuple.Component.TexturePath})
                    End If
                    Continue For
                End If

                Dim enemy As EnemyComponent = Nothing
                ' Absolute scales keep mirrored sprites from getting negative sizes.
                Dim w = tuple.Component.Size * MathF.Abs(transform.Sx)
                Dim h = tuple.Component.Size * MathF.Abs(transform.Sy)
                If world.TryGetComponent(tuple.Entity, enemy) Then
                    ' A dead enemy is hidden unless its death clip is the one playing. Enemies in
                    ' this pass must carry a HealthComponent.
                    If world.GetComponent(Of HealthComponent)(tuple.Entity).Current <= 0 AndAlso Not HasDeathVisual(world, tuple.Entity) Then Continue For
                    ' The width is the diameter times the larger horizontal scale. For example,
                    ' Radius 0.4 with Sx 1 and Sz 1.5 gives 0.4 × 2 × 1.5 = 1.2.
                    w = enemy.Radius * 2F * Math.Max(MathF.Abs(transform.Sx), MathF.Abs(transform.Sz))
                    h = enemy.Height * MathF.Abs(transform.Sy)
                End If

                ' Depth is left at its default on generic sprites. Feet sits 0.5 above Pz, as in
                ' the door and mesh paths.
                Dim visual As New ActorVisual() With {
                    .EntityId = tuple.Entity.Id,
                    .X = transform.Px,
                    .Y = transform.Py,
                    .Feet = transform.Pz + 0.5F,
                    .Width = w,
                    .Height = h,
                    .TexturePath = tuple.Component.TexturePath
                }
                visuals.Add(visual)
            Next

            ' This runs before mesh parts are appended, so only sprite entries get sheet UVs.
            For Each visual In visuals
                ApplySheet(world, New Entity(visual.EntityId), visual, resources)
            Next

            If resources IsNot Nothing Then
                For Each tuple In world.Query(Of MeshComponent)().OrderBy(Function(item) item.Entity.Id)
                    If tuple.Entity.Id = excludedEntity OrElse Not tuple.Component.Visible Then Continue For
                    Dim pickup As PickupComponent = Nothing
                    Dim door As DoorComponent = Nothing
                    Dim health As HealthComponent = Nothing
                    Dim pressurePlate As TriggerVolumeComponent = Nothing
                    If world.TryGetComponent(tuple.Entity, pickup) AndAlso pickup.Collected Then Continue For
                    If world.TryGetComponent(tuple.Entity, door) AndAlso door.IsOpen Then Continue For
                    If world.TryGetComponent(tuple.Entity, pressurePlate) AndAlso Not pressurePlate.ShowPlate Then Continue For
                    ' Unlike the sprite pass, an enemy without a HealthComponent is kept here
                    ' rather than requiring one.
                    If world.HasComponent(Of EnemyComponent)(tuple.Entity) AndAlso
                            world.TryGetComponent(tuple.Entity, health) AndAlso health.Current <= 0 AndAlso
                            Not HasDeathVisual(world, tuple.Entity) Then Continue For

                    Dim transform = world.GetComponent(Of TransformComponent)(tuple.Entity)
                    Dim animation As AnimationStateComponent = Nothing
                    world.TryGetComponent(tuple.Entity, animation)
                    ' The clip is chosen from the animation state first, then the profile's
                    ' DefaultClip, then the first name from resources. That last fallback needs
                    ' the model to expose at least one clip.
                    Dim clip = If(animation?.Clip, "")
                    If clip = "" AndAlso world.HasComponent(Of AnimationComponent)(tuple.Entity) Then
                        Dim profile = world.GetComponent(Of AnimationComponent)(tuple.Entity)
                        clip = If(profile.DefaultClip <> "", profile.DefaultClip,
                            resources.ClipNames(world, tuple.Entity).First())
                    End If
                    ' System.Numerics uses row vectors, so the product applies scale, then
                    ' rotation, then translation. Degrees become radians: Ry drives yaw, Rx pitch
                    ' and Rz roll. Pz plus 0.5 goes to the matrix Y axis and Py to Z.
                    Dim modelTransform =
                        Matrix4x4.CreateScale(transform.Sx, transform.Sy, transform.Sz) *
                        Matrix4x4.CreateFromYawPitchRoll(transform.Ry * Single.Pi / 180F,
                                                         transform.Rx * Single.Pi / 180F,
                                                         transform.Rz * Single.Pi / 180F) *
                        Matrix4x4.CreateTranslation(transform.Px, transform.Pz + 0.5F, transform.Py)
                    ' Each evaluated part becomes its own entry with the entity's id and the
                    ' shared transform. Without animation state, time is 0 and looping is on.
                    For Each part In resources.Model(tuple.Component.ModelPath).Evaluate(
                            clip, If(animation?.Time, 0F), If(animation?.Loop, True))
                        visuals.Add(New ActorVisual() With {
                            .EntityId = tuple.Entity.Id,
                            .TexturePath = part.TexturePath,
                            .Model = part,
                            .ModelTransform = modelTransform
                        })
                    Next
                Next
            End If

            ' This covers sprite and mesh entries alike. All parts of a mesh entity receive the
            ' same material.
            For Each visual In visuals
                Dim material As MaterialComponent = Nothing
                Dim state As MaterialStateComponent = Nothing
                Dim entity = New Entity(visual.EntityId)
                If world.TryGetComponent(entity, material) Then
                    ' The scroll state's U and V are added to the base offsets of the material
                    ' held on the visual.
                    visual.Material = material.Copy()
                    If world.TryGetComponent(entity, state) Then
                        visual.Material.OffsetU += state.U
                        visual.Material.OffsetV += state.V
                    End If
                    ' A non-empty material texture replaces the sprite's texture and every mesh
                    ' part's own texture.
                    If material.TexturePath <> "" Then visual.TexturePath = material.TexturePath
                End If
            Next

            Return visuals.ToArray()
        End Function

        ''' <summary>
        ''' True only when the entity has both animation components, its DeathClip is non-empty and
        ''' that clip is currently playing.
        ''' </summary>
        Private Function HasDeathVisual(world As World, entity As Entity) As Boolean
            Dim profile As AnimationComponent = Nothing
            Dim state As AnimationStateComponent = Nothing
            Return world.TryGetComponent(entity, profile) AndAlso
                world.TryGetComponent(entity, state) AndAlso
                profile.DeathClip <> "" AndAlso state.Clip = profile.DeathClip
        End Function

        ''' <summary>
        ''' The frame index maps row-major into a Columns × Rows grid. For example, with 4 columns,
        ''' 2 rows and frame 5: U0 = 1/4 = 0.25, V0 = (5 \ 4) / 2 = 0.5, U1 = 0.5 and V1 = 1.0.
        ''' </summary>
        Private Sub ApplySheet(world As World, entity As Entity, visual As ActorVisual,
                resources As EntityVisualResources)
            Dim sheet As SpriteAnimationComponent = Nothing
            If world.TryGetComponent(entity, sheet) Then
                Dim state As AnimationStateComponent = Nothing
                Dim profile As AnimationComponent = Nothing
                world.TryGetComponent(entity, state)
                world.TryGetComponent(entity, profile)
                Dim clip = If(state?.Clip, "")
                If clip = "" Then
                    ' Without a state or default clip, the sheet's first clip is used, so Clips
                    ' must not be empty.
                    clip = If(profile IsNot Nothing AndAlso profile.DefaultClip <> "",
                        profile.DefaultClip, sheet.Clips(0).Name)
                End If
                ' The loop fallback uses Single, so exactly one sheet clip must carry the chosen
                ' name.
                Dim frame = sheet.Frame(clip, If(state?.Time, 0F), If(state?.Loop, sheet.Clips.Single(Function(item) item.Name = clip).Loop))
                visual.U0 = (frame Mod sheet.Columns) / CSng(sheet.Columns)
                visual.V0 = (frame \ sheet.Columns) / CSng(sheet.Rows)
                visual.U1 = visual.U0 + 1F / sheet.Columns
                visual.V1 = visual.V0 + 1F / sheet.Rows
                ' Trim the sheet's shared transparent margin. Without it,
                ' linear filtering samples neighbouring frames at the quad edges.
                If resources IsNot Nothing Then
                    Dim material As MaterialComponent = Nothing
                    world.TryGetComponent(entity, material)
                    ' The inset is looked up by the same texture the final material pass will
                    ' assign, so UVs match the image actually drawn.
                    Dim inset = resources.SheetInset(If(material IsNot Nothing AndAlso material.TexturePath <> "",
                        material.TexturePath, visual.TexturePath))
                    visual.U0 += inset.X : visual.V0 += inset.Y
                    visual.U1 -= inset.X : visual.V1 -= inset.Y
                End If
            End If
        End Sub

    End Module

End Namespace
