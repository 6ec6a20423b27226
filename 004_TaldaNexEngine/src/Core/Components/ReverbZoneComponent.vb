Imports System.IO
Imports System.Numerics
Imports TaldaNex.Engine.Core.ECS

Namespace Core.Components

    ' An authored acoustic reverb region: a box around the entity's
    ' transform (Width x Height x Depth, +/- Width/2 on X and
    ' +/- Depth/2 on Z, rising Height above the base at Pz).
    ' The highest-priority containing zone is the one that applies.
    Public Class ReverbZoneComponent
        Public Property Width As Single = 4
        Public Property Depth As Single = 4
        Public Property Height As Single = 3
        Public Property Preset As ReverbPreset = ReverbPreset.Room
        ' Authored 0..1 wet amount.
        Public Property Wet As Single = 0.35F
        ' 0.1-20 s; zero uses the preset's default.
        Public Property DecayTime As Single
        ' Higher wins when zones overlap (-100..100).
        Public Property Priority As Integer

        Public Sub Validate()
            ' NaN fails every range comparison, so the IsFinite checks are what reject it.
            ' DecayTime exactly 0 skips the 0.1-20 range and means "use the preset".
            If Not Single.IsFinite(Width) OrElse Width < 0.5F OrElse Width > 128.0F OrElse Not Single.IsFinite(Depth) OrElse Depth < 0.5F OrElse Depth > 128.0F OrElse Not Single.IsFinite(Height) OrElse Height < 0.5F OrElse Height > 64.0F OrElse Not [Enum].IsDefined(Preset) OrElse Not Single.IsFinite(Wet) OrElse Wet < 0 OrElse Wet > 1 OrElse Not Single.IsFinite(DecayTime) OrElse (DecayTime <> 0.0F AndAlso (DecayTime < 0.1F OrElse DecayTime > 20.0F)) OrElse Priority < -100 OrElse Priority > 100 Then Throw New InvalidDataException("Reverb zones need 0.5-128 width/depth, 0.5-64 height, a preset, wet 0-1, decay 0 (preset) or 0.1-20 seconds and priority -100 to 100.")
        End Sub

        ' Effective decay seconds: the authored decay or the preset's
        ' own default.
        Public ReadOnly Property EffectiveDecay As Single
            Get
                ' Negative decay never reaches here once Validate has passed, so only a positive
                ' value overrides. For example, a Hall with DecayTime 0 gives 2.8 s.
                If DecayTime > 0.0F Then Return DecayTime

                Select Case Preset
                    Case ReverbPreset.Hall : Return 2.8F
                    Case ReverbPreset.Cave : Return 4.5F
                    Case ReverbPreset.Corridor : Return 1.1F
                    Case ReverbPreset.Chamber : Return 1.8F
                    ' Room and any other preset without its own case get 0.9 s.
                    Case Else : Return 0.9F
                End Select
            End Get
        End Property

        ' Plain box membership around the entity's authored origin on
        ' X/Z with its base at Z.
        Public Function Contains(transform As TransformComponent, listener As Vector3) As Boolean
            ' Listener X is matched to Px and listener Z to Py. Listener Y is the vertical axis
            ' against Pz, with the floor at Pz + 0.5 and 0.05 of slack below it. For example, Pz =
            ' 0 and Height 3 accept Y from 0.45 to 3.5.
            Return Math.Abs(listener.X - transform.Px) <= Width * 0.5F AndAlso
                    Math.Abs(listener.Z - transform.Py) <= Depth * 0.5F AndAlso
                    listener.Y >= transform.Pz + 0.5F - 0.05F AndAlso
                    listener.Y <= transform.Pz + 0.5F + Height
        End Function

        ' The highest-priority zone containing the listener, preferring
        ' the smallest volume on ties. Nothing when no zone contains
        ' the listener.
        Public Shared Function Resolve(world As ECS.World, listener As Vector3) As ReverbZoneComponent
            ' Ties on priority go to the smallest Width*Depth*Height volume, then to the lowest
            ' entity Id. That keeps the choice stable however the query orders the zones.
            Return world.Query(Of ReverbZoneComponent)() _
                    .Where(Function(pair) pair.Item2.Contains(world.GetComponent(Of TransformComponent)(pair.Item1), listener)) _
                    .OrderByDescending(Function(pair) pair.Item2.Priority) _
                    .ThenBy(Function(pair) pair.Item2.Width * pair.Item2.Depth * pair.Item2.Height) _
                    .ThenBy(Function(pair) pair.Item1.Id) _
                    .Select(Function(pair) pair.Item2) _
                    .FirstOrDefault()
        End Function
    End Class

End Namespace
