' Seeds a project's content folder with starter audio and sprites, and builds scene entities for
' gameplay items an author places. Sounds, music and most sprites are copied from resources
' embedded in the assembly that holds HealthComponent; the NPC sheet and the armor icon are drawn
' in code and written as 32-bit BMP files. EnsureStarterSprites calls EnsureStarterAudio first, so
' one call seeds everything, and files that already exist are never overwritten. CreateItem points
' each sprite at "proj:/sprites/<name>.bmp", and every name it uses is among the files
' EnsureStarterSprites writes.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.Scene

Namespace Core.Projects
    Public Module GameplayAuthoring
        ''' <summary>
        ''' Returns True only if at least one file was written in this call; a fully seeded folder
        ''' returns False.
        ''' </summary>
        Public Function EnsureStarterAudio(contentRoot As String) As Boolean
            Dim created = False
            Dim musicDirectory = System.IO.Path.Combine(contentRoot, "music")
            Dim music = System.IO.Path.Combine(musicDirectory, "ambient.wav")
            ' CreateDirectory does nothing if the folder already exists, so repeated calls are
            ' harmless.
            System.IO.Directory.CreateDirectory(musicDirectory)
            If Not System.IO.File.Exists(music) Then
                ' CreateNew throws rather than overwrite if the file appears between the Exists
                ' check and the open; the Using disposes both the resource stream and the file.
                Using source = StarterMusic(), target = New System.IO.FileStream(music, System.IO.FileMode.CreateNew)
                    source.CopyTo(target)
                End Using
                created = True
            End If

            Dim soundDirectory = System.IO.Path.Combine(contentRoot, "sounds")
            System.IO.Directory.CreateDirectory(soundDirectory)
            ' Writes one file per enum value, named by the lowercased member name. StarterSound
            ' builds the resource name the same way, so the two names stay in step.
            For Each cue In [Enum].GetValues(Of GameSoundCue)()
                Dim file = $"{cue.ToString().ToLowerInvariant()}.wav"
                Dim path = System.IO.Path.Combine(soundDirectory, file)
                If Not System.IO.File.Exists(path) Then
                    Using source = StarterSound(cue), target = New System.IO.FileStream(path, System.IO.FileMode.CreateNew)
                        source.CopyTo(target)
                    End Using
                    created = True
                End If
            Next
            Return created
        End Function

        ''' <summary>
        ''' Throws FileNotFoundException when the resource is absent; the caller owns the returned
        ''' stream and must dispose it.
        ''' </summary>
        Public Function StarterMusic() As System.IO.Stream
            Dim stream = GetType(HealthComponent).Assembly.GetManifestResourceStream("TaldaNex.Starter.Music.ambient.wav")
            If stream Is Nothing Then Throw New System.IO.FileNotFoundException("Missing starter music.")
            Return stream
        End Function

        ''' <summary>
        ''' Draws a 4 by 2 grid of 16x24 frames into a 64x48 sheet: frames 0-1 idle, 2-5 walk, 6
        ''' hurt and 7 death. This matches the clips CreateItem gives NPCs.
        ''' </summary>
        Public Function StarterNpcSheet() As Byte()
            Const ColumnsPerRow = 4, Rows = 2, Width = 16, Height = 24
            Dim sheetWidth = ColumnsPerRow * Width, sheetHeight = Rows * Height
            ' Four bytes per pixel, so 64*48*4 = 12288 bytes; pixels never drawn stay all zero,
            ' alpha included.
            Dim pixels(sheetWidth * sheetHeight * 4 - 1) As Byte
            Dim setPixel = Sub(frame As Integer, x As Integer, y As Integer, r As Byte, g As Byte, b As Byte)
                               ' Clips to the frame so a shape cannot bleed into a neighbouring
                               ' cell.
                               If x < 0 OrElse y < 0 OrElse x >= Width OrElse y >= Height Then Return
                               Dim column = frame Mod ColumnsPerRow, row = frame \ ColumnsPerRow
                               Dim pixelX = column * Width + x, pixelY = row * Height + y
                               ' BMP rows are stored bottom-up. For frame 5 at (0,0): column 1,
                               ' row 1, pixel (16,24), bottomUp = (47-24)*64+16 = 1488, offset
                               ' 5952.
                               Dim bottomUp = (sheetHeight - 1 - pixelY) * sheetWidth + pixelX, offset = bottomUp * 4
                               ' Channels go in B, G, R, A order, and every drawn pixel is opaque.
                               pixels(offset) = b : pixels(offset + 1) = g : pixels(offset + 2) = r : pixels(offset + 3) = 255
                           End Sub
            For frame = 0 To Rows * ColumnsPerRow - 1
                ' Only frame 1 shifts the standing body down by one pixel, which gives the idle
                ' clip its bob.
                Dim damaged = frame = 6, death = frame = 7, bob = If(frame = 1, 1, 0)
                Dim skin = If(damaged, (CByte(255), CByte(120), CByte(110)), (CByte(236), CByte(196), CByte(150)))
                Dim jacket = If(damaged, (CByte(200), CByte(40), CByte(40)), (CByte(40), CByte(140), CByte(150)))
                ' The death frame draws a body lying flat near the bottom of the cell and skips
                ' the standing figure.
                If death Then
                    For x = 2 To 13
                        For y = 19 To 22 : setPixel(frame, x, y, jacket.Item1, jacket.Item2, jacket.Item3) : Next
                    Next
                    For x = 12 To 15
                        For y = 18 To 22 : setPixel(frame, x, y, skin.Item1, skin.Item2, skin.Item3) : Next
                    Next
                    Continue For
                End If
                For y = 2 To 7
                    For x = 5 To 10
                        ' Fills a disc of radius 3 centred at (7.5, 4.5) as the head.
                        If (x - 7.5R) ^ 2 + (y - 4.5R) ^ 2 <= 9 Then setPixel(frame, x, y + bob, skin.Item1, skin.Item2, skin.Item3)
                    Next
                Next
                For y = 9 To 16
                    For x = 4 To 11 : setPixel(frame, x, y + bob, jacket.Item1, jacket.Item2, jacket.Item3) : Next
                Next
                ' Walk frames 2 to 5 give leg offsets -2, 0, 2 and 0; every other frame uses 0.
                Dim [step] = If(frame >= 2 AndAlso frame <= 5, (New Integer() {-2, 0, 2, 0})(frame - 2), 0)
                For y = 17 To 23
                    ' Below y=19 the left leg moves by step and the right leg by the opposite
                    ' amount. In frame 2 the lower left leg sits at x=3-4 and the right leg at
                    ' x=11-12.
                    setPixel(frame, 5 + If(y > 19, [step], 0), y, 50, 50, 70)
                    setPixel(frame, 6 + If(y > 19, [step], 0), y, 50, 50, 70)
                    setPixel(frame, 9 - If(y > 19, [step], 0), y, 50, 50, 70)
                    setPixel(frame, 10 - If(y > 19, [step], 0), y, 50, 50, 70)
                Next
            Next
            ' Writes a 14-byte file header plus a 40-byte info header, so pixel data starts at
            ' offset 54; BinaryWriter writes the integers little-endian.
            Using stream As New System.IO.MemoryStream(), writer As New System.IO.BinaryWriter(stream)
                writer.Write(CByte(AscW("B"c))) : writer.Write(CByte(AscW("M"c)))
                ' The file size field is 54 + 12288 = 12342, followed by the reserved zero, the
                ' data offset 54 and the info header size 40.
                writer.Write(54 + pixels.Length) : writer.Write(0) : writer.Write(54) : writer.Write(40)
                ' A positive height marks the data as bottom-up, which is why setPixel flips rows;
                ' one plane at 32 bits per pixel.
                writer.Write(sheetWidth) : writer.Write(sheetHeight) : writer.Write(CShort(1)) : writer.Write(CShort(32))
                ' Compression 0 means raw pixels; the two 2835 values are the horizontal and
                ' vertical pixels-per-metre fields.
                writer.Write(0) : writer.Write(pixels.Length) : writer.Write(2835) : writer.Write(2835)
                ' Both palette counts are zero because 32-bit data has no palette.
                writer.Write(0) : writer.Write(0) : writer.Write(pixels)
                Return stream.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Draws a 16x16 shield shape with a border, using the same bottom-up BGRA layout and
        ''' header as the NPC sheet.
        ''' </summary>
        Public Function StarterArmorSprite() As Byte()
            Const Width = 16, Height = 16
            Dim pixels(Width * Height * 4 - 1) As Byte
            For y = 0 To Height - 1
                ' The half width stays 6.5 for rows 0-7, then shrinks linearly: row 8 gives 6.5,
                ' row 11 gives 3.71 and row 15 gives 0, which forms the point.
                Dim halfWidth = If(y < 8, 6.5R, 6.5R * (15 - y) / 7.0R)
                For x = 0 To Width - 1
                    ' Measured from the pixel centre to the vertical axis at 8. Column 1 gives 6.5
                    ' and is inside; column 0 gives 7.5 and is outside.
                    Dim distance = Math.Abs(x + 0.5R - 8.0R)
                    ' Row 0 is left empty.
                    If y < 1 OrElse distance > halfWidth Then Continue For
                    ' Pixels within 1.5 of the edge, and all of row 1, take the border colour.
                    Dim border = distance > halfWidth - 1.5R OrElse y < 2
                    Dim offset = ((Height - 1 - y) * Width + x) * 4
                    pixels(offset) = If(border, CByte(255), CByte(220))
                    pixels(offset + 1) = If(border, CByte(230), CByte(120))
                    pixels(offset + 2) = If(border, CByte(200), CByte(40))
                    pixels(offset + 3) = 255
                Next
            Next
            ' The header matches the NPC sheet except for the 16x16 size, so the file is 54 + 1024
            ' = 1078 bytes.
            Using stream As New System.IO.MemoryStream(), writer As New System.IO.BinaryWriter(stream)
                writer.Write(CByte(AscW("B"c))) : writer.Write(CByte(AscW("M"c)))
                writer.Write(54 + pixels.Length) : writer.Write(0) : writer.Write(54) : writer.Write(40)
                writer.Write(Width) : writer.Write(Height) : writer.Write(CShort(1)) : writer.Write(CShort(32))
                writer.Write(0) : writer.Write(pixels.Length) : writer.Write(2835) : writer.Write(2835)
                writer.Write(0) : writer.Write(0) : writer.Write(pixels)
                Return stream.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Throws when no resource exists for the cue; the caller disposes the returned stream.
        ''' </summary>
        Public Function StarterSound(cue As GameSoundCue) As System.IO.Stream
            Dim stream = GetType(HealthComponent).Assembly.GetManifestResourceStream($"TaldaNex.Starter.Sound.{cue.ToString().ToLowerInvariant()}.wav")
            If stream Is Nothing Then Throw New System.IO.FileNotFoundException($"Missing starter sound '{cue}'.")
            Return stream
        End Function

        ''' <summary>
        ''' The result also counts files created by EnsureStarterAudio, so a new project's first
        ''' call returns True.
        ''' </summary>
        Public Function EnsureStarterSprites(contentRoot As String) As Boolean
            Dim created = EnsureStarterAudio(contentRoot)
            Dim directory = System.IO.Path.Combine(contentRoot, "sprites")
            System.IO.Directory.CreateDirectory(directory)
            Dim npc = System.IO.Path.Combine(directory, "npc.bmp")
            If Not System.IO.File.Exists(npc) Then
                System.IO.File.WriteAllBytes(npc, StarterNpcSheet())
                created = True
            End If
            Dim armor = System.IO.Path.Combine(directory, "armor.bmp")
            If Not System.IO.File.Exists(armor) Then
                System.IO.File.WriteAllBytes(armor, StarterArmorSprite())
                created = True
            End If
            ' These names plus "npc" and "armor" cover every sprite CreateItem assigns.
            For Each name In {"guard", "health", "key", "door", "exit", "checkpoint", "ammo", "crate", "block", "platform", "plate"}
                Dim path = System.IO.Path.Combine(directory, name & ".bmp")
                If System.IO.File.Exists(path) Then Continue For
                Using stream = GetType(HealthComponent).Assembly.GetManifestResourceStream($"TaldaNex.Starter.{name}.bmp")
                    ' A missing resource throws after earlier files in the loop have already been
                    ' written; a later call skips those files and continues.
                    If stream Is Nothing Then Throw New System.IO.FileNotFoundException($"Missing starter sprite '{name}'.")
                    Using target = New System.IO.FileStream(path, System.IO.FileMode.CreateNew) : stream.CopyTo(target) : End Using
                End Using
                created = True
            Next
            Return created
        End Function

        ''' <summary>
        ''' Builds a detached entity for one placed item. The id must be non-zero, the kind must be
        ''' a defined member and x and y must be finite, otherwise it throws ArgumentException;
        ''' elevation is not checked.
        ''' </summary>
        Public Function CreateItem(kind As GameplayItemKind, id As UInt32, x As Single, y As Single, elevation As Integer) As SceneEntity
            If Not [Enum].IsDefined(kind) OrElse id = 0UI OrElse Not Single.IsFinite(x) OrElse Not Single.IsFinite(y) Then
                Throw New System.ArgumentException("Invalid gameplay item placement.")
            End If
            ' The default name is the kind and id; a few cases below replace it.
            Dim entity As New SceneEntity With {.Id = id, .Name = $"{kind} {id}"}
            ' The transform is stored as a plain dictionary with keys px, py and pz, not as a
            ' component object, and the integer elevation becomes pz.
            entity.Components(NameOf(TransformComponent)) = New System.Collections.Generic.Dictionary(Of String, Object) From {{"px", x}, {"py", y}, {"pz", elevation}}
            ' A sprite left as Nothing means no SpriteComponent is added; size defaults to 1.
            Dim sprite As String = Nothing, size = 1.0F
            Select Case kind
                Case GameplayItemKind.PointLight, GameplayItemKind.SpotLight, GameplayItemKind.DirectionalLight
                    ' Directional lights get intensity 3; spot and point lights get 8.
                    entity.Components(NameOf(LightComponent)) = New LightComponent With {.Kind = If(kind = GameplayItemKind.DirectionalLight, LightKind.Directional, If(kind = GameplayItemKind.SpotLight, LightKind.Spot, LightKind.Point)), .Intensity = If(kind = GameplayItemKind.DirectionalLight, 3.0F, 8.0F)}
                Case GameplayItemKind.PlayerSpawn
                    ' The spawn carries the full player component set under a fixed name that
                    ' ignores the id, and it has no sprite.
                    entity.Name = "Player Spawn" : entity.Components(NameOf(HealthComponent)) = New HealthComponent() : entity.Components(NameOf(WeaponComponent)) = New WeaponComponent() : entity.Components(NameOf(WeaponLoadoutComponent)) = WeaponLoadoutComponent.Starter() : entity.Components(NameOf(CombatEffectsComponent)) = New CombatEffectsComponent() : entity.Components(NameOf(GameSoundsComponent)) = GameSoundsComponent.Starter() : entity.Components(NameOf(InventoryComponent)) = New InventoryComponent() : entity.Components(NameOf(ArmorComponent)) = New ArmorComponent() : entity.Components(NameOf(PlayerMovementComponent)) = New PlayerMovementComponent()
                Case GameplayItemKind.AmbientSound
                    entity.Name = $"Ambient Sound {id}" : entity.Components("AmbientSoundComponent") = New AmbientSoundComponent()
                Case GameplayItemKind.ReverbZone
                    entity.Name = $"Reverb Zone {id}" : entity.Components("ReverbZoneComponent") = New ReverbZoneComponent()
                Case GameplayItemKind.ArmorPickup
                    sprite = "armor" : size = 0.55F : entity.Components(NameOf(PickupComponent)) = New PickupComponent With {.Kind = PickupKind.Armor, .Amount = 25.0F}
                Case GameplayItemKind.NPC
                    ' Columns 4 and Rows 2 and the clip ranges (idle 0-1, walk 2-5, hurt 6, death
                    ' 7) match the layout drawn by StarterNpcSheet; hurt and death do not loop.
                    sprite = "npc" : size = 1.5F : entity.Components(NameOf(HealthComponent)) = New HealthComponent With {.Maximum = 40.0F, .Current = 40.0F} : entity.Components(NameOf(InventoryComponent)) = New InventoryComponent() : entity.Components(NameOf(NpcComponent)) = New NpcComponent() : entity.Components(NameOf(SpriteAnimationComponent)) = New SpriteAnimationComponent() With {.Columns = 4, .Rows = 2, .Clips = New System.Collections.Generic.List(Of SpriteClip) From {New SpriteClip With {.Name = "idle", .FirstFrame = 0, .FrameCount = 2, .FramesPerSecond = 2}, New SpriteClip With {.Name = "walk", .FirstFrame = 2, .FrameCount = 4, .FramesPerSecond = 8}, New SpriteClip With {.Name = "hurt", .FirstFrame = 6, .FrameCount = 1, .FramesPerSecond = 4, .[Loop] = False}, New SpriteClip With {.Name = "death", .FirstFrame = 7, .FrameCount = 1, .FramesPerSecond = 1, .[Loop] = False}}} : entity.Components("AnimationComponent") = New AnimationComponent() With {.DefaultClip = "idle"} : entity.Components("AnimationStateComponent") = New AnimationStateComponent()
                Case GameplayItemKind.Entity
                    sprite = "guard" : size = 1.0F
                Case GameplayItemKind.Enemy
                    sprite = "guard" : size = 1.5F : entity.Components(NameOf(HealthComponent)) = New HealthComponent With {.Maximum = 50.0F, .Current = 50.0F} : entity.Components(NameOf(EnemyComponent)) = New EnemyComponent With {.CanMove = True}
                Case GameplayItemKind.HealthPickup
                    sprite = "health" : size = 0.55F : entity.Components(NameOf(PickupComponent)) = New PickupComponent With {.Kind = PickupKind.Health, .Amount = 40.0F}
                Case GameplayItemKind.AmmoPickup
                    sprite = "ammo" : size = 0.55F : entity.Components(NameOf(PickupComponent)) = New PickupComponent With {.Kind = PickupKind.Ammo, .Amount = 24.0F}
                Case GameplayItemKind.WeaponPickup
                    ' Weapon pickups reuse the ammo sprite at a slightly larger size and grant
                    ' "pistol" with an amount of 12.
                    sprite = "ammo" : size = 0.7F : entity.Components(NameOf(PickupComponent)) = New PickupComponent With {.Kind = PickupKind.Weapon, .WeaponId = "pistol", .Amount = 12.0F}
                Case GameplayItemKind.KeyPickup
                    sprite = "key" : size = 0.55F : entity.Components(NameOf(PickupComponent)) = New PickupComponent With {.Kind = PickupKind.Key}
                Case GameplayItemKind.Door
                    sprite = "door" : entity.Components(NameOf(DoorComponent)) = New DoorComponent()
                Case GameplayItemKind.PressurePlate
                    sprite = "plate" : entity.Name = $"Pressure Plate {id}" : entity.Components(NameOf(TriggerVolumeComponent)) = New TriggerVolumeComponent()
                Case GameplayItemKind.MovingPlatform
                    ' The platform is a fixed body 1.5 wide, 1.5 deep and 0.25 high.
                    sprite = "platform" : entity.Components("RigidBodyComponent") = New RigidBodyComponent With {.Motion = BodyMotion.Fixed, .Width = 1.5F, .Depth = 1.5F, .Height = 0.25F} : entity.Components("MovingPlatformComponent") = New MovingPlatformComponent()
                Case GameplayItemKind.PhysicsCrate, GameplayItemKind.SolidBlock
                    ' Crates are pushable and blocks are fixed; both get a rigid-body state
                    ' component.
                    sprite = If(kind = GameplayItemKind.PhysicsCrate, "crate", "block") : entity.Components("RigidBodyComponent") = New RigidBodyComponent With {.Motion = If(kind = GameplayItemKind.PhysicsCrate, BodyMotion.Pushable, BodyMotion.Fixed)} : entity.Components("RigidBodyStateComponent") = New RigidBodyStateComponent()
                Case GameplayItemKind.Checkpoint
                    sprite = "checkpoint" : entity.Components(NameOf(CheckpointComponent)) = New CheckpointComponent()
                Case GameplayItemKind.ExitTrigger
                    ' An empty required key and no enemy requirement leave this exit with no
                    ' conditions.
                    sprite = "exit" : entity.Components(NameOf(ExitComponent)) = New ExitComponent With {.RequiredKey = "", .RequireEnemiesDefeated = False}
            End Select
            ' ArmorPickup, for example, yields texturePath "proj:/sprites/armor.bmp" with size
            ' 0.55.
            If sprite IsNot Nothing Then entity.Components(NameOf(SpriteComponent)) = New System.Collections.Generic.Dictionary(Of String, Object) From {{"texturePath", $"proj:/sprites/{sprite}.bmp"}, {"size", size}}
            Return entity
        End Function
    End Module
End Namespace
