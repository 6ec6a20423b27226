' Exercises the ambient sound component end to end and throws on the first failed expectation, so
' a normal return means every check passed. Validation and distance attenuation are checked in
' memory, then looping clips are decoded from fixture files and from a corrupt buffer. A throwaway
' project in a temporary folder gets one ambient speaker, which is followed through a JSON scene
' round trip, asset-usage lookup, packaging into a mounted bundle and campaign playback. Finally
' the sound reference is broken and the build must refuse it; the folder is deleted whatever
' happens.
Imports System.IO
Imports TaldaNex.Engine.Core.Audio
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.VFS

Module AmbientSoundChecks
    ''' <summary>
    ''' Every failure message carries the "Ambient sound checks: " prefix, which the catch filters
    ''' below use to let these failures escape instead of mistaking them for the expected error.
    ''' </summary>
    Private Sub Require(value As Boolean, message As String)
        If Not value Then
            Throw New Exception("Ambient sound checks: " & message)
        End If
    End Sub

    Public Sub Run()
        Dim ambient As New AmbientSoundComponent With {
            .Sound = "proj:/music/ambient.wav",
            .InnerRadius = 2F,
            .Radius = 10F
        }
        ambient.Validate()

        ' With InnerRadius 2 and Radius 10, any distance up to the inner radius must give gain 1,
        ' and anything at or beyond the outer radius must give 0.
        Require(
            ambient.Attenuation(1F) = 1F AndAlso
            ambient.Attenuation(2F) = 1F AndAlso
            ambient.Attenuation(10F) = 0F AndAlso
            ambient.Attenuation(50F) = 0F,
            "Attenuation endpoints")
        ' 6 sits halfway between 2 and 10, so the fade must reach 0.5 there, and gain must fall as
        ' distance grows from 4 to 8.
        Require(
            Math.Abs(ambient.Attenuation(6F) - 0.5F) < 0.001F AndAlso
            ambient.Attenuation(4F) > ambient.Attenuation(8F),
            "Attenuation fade")

        ' Each entry breaks one rule: an outer radius below the inner radius, volume 2, a path
        ' outside the proj: scheme, a non-audio extension, and a radius of 500.
        For Each invalid In New AmbientSoundComponent() {
                     New AmbientSoundComponent With {.Radius = 1F, .InnerRadius = 2F},
                     New AmbientSoundComponent With {.Volume = 2F},
                     New AmbientSoundComponent With {.Sound = "C:\sound.wav"},
                     New AmbientSoundComponent With {.Sound = "proj:/a.txt"},
                     New AmbientSoundComponent With {.Radius = 500F}
                 }
            Try
                invalid.Validate()
                ' Only InvalidDataException counts as rejection; this plain Exception, and any
                ' other exception type, escapes the loop and fails the run.
                Throw New Exception("Ambient sound checks: invalid settings accepted")
            Catch rejection As InvalidDataException
            End Try
        Next invalid

        For Each fixture In New String() {
                     "Tests/Fixtures/Audio/ambient.ogg",
                     "Tests/Fixtures/Audio/ambient.mp3",
                     "Samples/TwoFloorPreview/music/ambient.wav"
                 }
            ' Fixture paths resolve against the current directory, so the run must start from the
            ' folder that holds Tests and Samples.
            Using source As Stream = File.OpenRead(Path.GetFullPath(fixture))
                Dim clip = WaveClip.DecodeLoop(source, Path.GetExtension(fixture))
                Require(
                    clip.Duration > 0.5 AndAlso clip.Channels >= 1 AndAlso clip.Channels <= 2,
                    "Loop decode " & fixture)
            End Using
        Next fixture

        ' A 256-byte buffer of zeros labelled .ogg must make DecodeLoop throw; the filter lets the
        ' check's own prefixed exception through as a failure.
        Using corrupt As New MemoryStream(New Byte(255) {})
            Try
                WaveClip.DecodeLoop(corrupt, ".ogg")
                Throw New Exception("Ambient sound checks: corrupt loop accepted")
            Catch failure As Exception When Not failure.Message.StartsWith("Ambient sound checks")
                ' Expected: required loop sounds fail explicitly.
            End Try
        End Using

        ' The GUID makes the folder name unique, so leftover or parallel runs do not collide.
        Dim projectDirectory As String = Path.Combine(
            Path.GetTempPath(), "cr_ambient_" & Guid.NewGuid().ToString("N"))
        Try
            Dim session = GameProjectSession.Create(
                Path.Combine(projectDirectory, "Game.crproject"), "Ambient")
            Dim document As Scene = session.Documents(session.Project.Levels(0).Id).Scene
            Dim speaker As SceneEntity = GameplayAuthoring.CreateItem(
                GameplayItemKind.AmbientSound, 50, 4.5F, 4.5F, 0)
            Require(
                speaker.Components.ContainsKey("AmbientSoundComponent") AndAlso
                Not speaker.Components.ContainsKey("SpriteComponent"),
                "Palette template")
            ' Radius 6 replaces the palette default, so the round trip can show that the authored
            ' value survived.
            speaker.Components("AmbientSoundComponent") = New AmbientSoundComponent With {
                .Sound = "proj:/music/ambient.wav",
                .Radius = 6F
            }
            document.Entities.Add(speaker)

            ' Single() also fails the run if zero or several ambient components come back.
            Dim roundTripped As Scene = SceneSerializer.Deserialize(
                System.Text.Json.JsonSerializer.Serialize(document))
            Dim roundTripWorld As New World()
            SceneEcsBridge.Instantiate(roundTripWorld, roundTripped)
            Require(
                roundTripWorld.Query(Of AmbientSoundComponent)().Single().Item2.Radius = 6F,
                "Scene round trip")

            session.Save()
            Require(
                session.FindAssetUsage("proj:/music/ambient.wav").Length > 0,
                "Asset usage did not protect the ambient sound")
            Dim bundle As String = GameProjectBuilder.Build(session, Nothing)
            Dim vfs As New SimpleVfs()
            vfs.Mount("proj", bundle)
            ' Unmount sits in Finally so the mount is released even when a package check throws.
            Try
                Require(vfs.Exists("proj:/music/ambient.wav"), "Package omitted the ambient sound")
                Using playback = GameCampaign.Open(vfs, "proj", Nothing)
                    Require(
                        playback.Current.Runtime.Worlds.ActiveWorld.World _
                            .Query(Of AmbientSoundComponent)() _
                            .Count() = 1,
                        "Packaged level lost its ambient item")
                End Using
            Finally
                vfs.Unmount("proj")
            End Try

            ' Entity 50 is the speaker created above; pointing it at a sound that is not in the
            ' project must make the next build throw.
            DirectCast(document.Entities.Single(Function(item) item.Id = 50UL) _
                .Components("AmbientSoundComponent"), AmbientSoundComponent).Sound = "proj:/sounds/missing.ogg"
            Try
                GameProjectBuilder.Build(session, Nothing)
                Throw New Exception("Ambient sound checks: missing ambient asset was packaged")
            Catch failure As Exception When Not failure.Message.StartsWith("Ambient sound checks")
                ' Expected: build revalidates component-owned references.
            End Try
        Finally
            Try
                Directory.Delete(projectDirectory, True)
            Catch cleanupFailure As Exception
                ' Temporary project cleanup is best effort.
            End Try
        End Try

        Console.WriteLine(
            "Ambient sound checks: OK " &
            "(validation, attenuation, WAV/OGG/MP3 loops, scene, packaging, asset usage, missing assets)")
    End Sub
End Module
