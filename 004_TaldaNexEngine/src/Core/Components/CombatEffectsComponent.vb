' Holds tuning numbers for combat feedback cues. Validate rejects non-finite or out-of-range
' values by throwing InvalidDataException.
Imports System.IO

Namespace Core.Components
Public Class CombatEffectsComponent
    Public Property Enabled As Boolean = True
    Public Property MuzzleFlashDuration As Single = 0.08F
    Public Property TracerDuration As Single = 0.06F
    Public Property ImpactDuration As Single = 0.18F
    Public Property HitMarkerDuration As Single = 0.16F
    Public Property DamageIndicatorDuration As Single = 0.35F
    Public Property DamageIndicatorOpacity As Single = 0.45F
    Public Property TracerWidth As Single = 0.004F
    Public Property ImpactSize As Single = 0.14F
    Public Property DecalLimit As Integer = 48
    Public Property DecalSize As Single = 0.12F

    Public Sub Validate()
        ' All five durations share one check: each must be finite and within 0–2 seconds, so a
        ' value of exactly 0 passes.
        For Each value In {MuzzleFlashDuration, TracerDuration, ImpactDuration, HitMarkerDuration, DamageIndicatorDuration}
            If Not Single.IsFinite(value) OrElse value < 0! OrElse value > 2! Then Throw New InvalidDataException("Combat effect durations must be between 0 and 2 seconds; zero disables a cue.")
        Next
        If Not Single.IsFinite(DamageIndicatorOpacity) OrElse DamageIndicatorOpacity < 0! OrElse DamageIndicatorOpacity > 0.8F Then Throw New InvalidDataException("Damage indicator opacity must be between 0 and 0.8.")
        ' Unlike the durations, tracer width and impact size must be strictly positive, so zero is
        ' rejected here.
        If Not Single.IsFinite(TracerWidth) OrElse TracerWidth <= 0! OrElse TracerWidth > 0.2F OrElse Not Single.IsFinite(ImpactSize) OrElse ImpactSize <= 0! OrElse ImpactSize > 1! Then Throw New InvalidDataException("Tracer width must be greater than 0 and at most 0.2 units; impact size must be greater than 0 and at most 1 unit.")
        ' A DecalLimit of 0 is accepted, while DecalSize keeps a floor of 0.02 rather than zero.
        If DecalLimit < 0 OrElse DecalLimit > 128 OrElse Not Single.IsFinite(DecalSize) OrElse DecalSize < 0.02F OrElse DecalSize > 1.0F Then Throw New InvalidDataException("Impact decals allow a limit of 0-128 and a size of 0.02-1 units.")
    End Sub
End Class
End Namespace
