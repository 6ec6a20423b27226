' Holds the per-entity material settings and the saved texture-scroll position that goes with
' them. MaterialComponent carries the shading mode, up to four project texture paths, colour and
' PBR factors and UV layout, and its Validate checks each value against a fixed range.
' MaterialStateComponent keeps the current scroll offset. Each call to Advance moves it by the
' material's ScrollU and ScrollV and wraps it back into [0,1). Both Validate methods throw
' InvalidDataException at the first broken rule.
Imports System.IO
Imports System.Text.Json.Serialization

Namespace Core.Components
''' <summary>Per-entity material parameters.</summary>
Public Class MaterialComponent
    Public Property Shading As MaterialShading = MaterialShading.Lambert
    ''' <summary>
    ''' An empty path means no texture of that kind: Paths skips it and Validate accepts it, while
    ''' Nothing fails Validate.
    ''' </summary>
    Public Property TexturePath As String = ""
    Public Property NormalPath As String = ""
    Public Property MetallicRoughnessPath As String = ""
    Public Property OcclusionPath As String = ""
    ''' <summary>Base colour multiplier (Red).</summary>
    Public Property Red As Single = 1.0F
    ''' <summary>Base colour multiplier (Green).</summary>
    Public Property Green As Single = 1.0F
    ''' <summary>Base colour multiplier (Blue).</summary>
    Public Property Blue As Single = 1.0F
    ''' <summary>Overall opacity; 1 = fully opaque.</summary>
    Public Property Alpha As Single = 1.0F
    ''' <summary>Alpha cutoff (0..1).</summary>
    Public Property AlphaCutoff As Single = 0.5F
    ''' <summary>Constant metallic multiplier for the PBR model.</summary>
    Public Property Metallic As Single = 0.0F
    ''' <summary>Constant roughness multiplier for the PBR model.</summary>
    Public Property Roughness As Single = 0.6F
    ''' <summary>Scale applied to the normal map (0-4).</summary>
    Public Property NormalStrength As Single = 1.0F
    ''' <summary>Scale applied to the occlusion map (0..1).</summary>
    Public Property OcclusionStrength As Single = 1.0F
    ''' <summary>Texture repeats along U (0.001-256).</summary>
    Public Property ScaleU As Single = 1.0F
    ''' <summary>Texture repeats along V (0.001-256).</summary>
    Public Property ScaleV As Single = 1.0F
    ''' <summary>Horizontal texture offset, in repeats.</summary>
    Public Property OffsetU As Single
    ''' <summary>Vertical texture offset, in repeats.</summary>
    Public Property OffsetV As Single
    ''' <summary>Runtime horizontal scroll speed, in texture repeats per second.</summary>
    Public Property ScrollU As Single
    ''' <summary>Runtime vertical scroll speed, in texture repeats per second.</summary>
    Public Property ScrollV As Single
    ''' <summary>
    ''' Derived from the two scroll speeds, so it is left out of JSON and is never saved as a value
    ''' of its own.
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property Scrolling As Boolean
        Get
            Return ScrollU <> 0.0F OrElse ScrollV <> 0.0F
        End Get
    End Property
    ''' <summary>
    ''' MemberwiseClone is shallow, but every property here is a value type or an immutable String,
    ''' so editing the copy never changes the original.
    ''' </summary>
    Public Function Copy() As MaterialComponent
        Return CType(MemberwiseClone(), MaterialComponent)
    End Function
    ''' <summary>
    ''' Yields the set texture paths in the fixed order texture, normal, metallic-roughness,
    ''' occlusion, skipping Nothing and empty ones. A material with no textures yields an empty
    ''' sequence.
    ''' </summary>
    Public Function Paths() As IEnumerable(Of String)
        Return {TexturePath, NormalPath, MetallicRoughnessPath, OcclusionPath}.Where(Function(p) Not String.IsNullOrEmpty(p))
    End Function
    Public Sub Validate()
        If Not [Enum].IsDefined(Shading) Then Throw New InvalidDataException("Choose Unlit, Lambert or PBR shading.")
        ' An empty path means unused and passes. Any other path must carry the proj:/ prefix
        ' (compared case-insensitively), contain no .. and no backslash, and be at most 260
        ' characters, so proj:/../x.png is rejected.
        For Each path In {TexturePath, NormalPath, MetallicRoughnessPath, OcclusionPath}
            If path Is Nothing OrElse (path <> "" AndAlso
                                       (Not path.StartsWith("proj:/", StringComparison.OrdinalIgnoreCase) OrElse
                                        path.Contains("..") OrElse path.Contains("\") OrElse
                                        path.Length > 260)) Then
                Throw New InvalidDataException("Material textures must be project assets (proj:/...).")
            End If
        Next
        ' NaN and infinities fail Single.IsFinite before the range compare, where every NaN
        ' comparison would otherwise be False and the value would pass.
        For Each value In {Red, Green, Blue, Alpha, AlphaCutoff, Metallic, Roughness, OcclusionStrength}
            If Not Single.IsFinite(value) OrElse value < 0.0F OrElse value > 1.0F Then _
                Throw New InvalidDataException("Material color, cutoff, metallic, roughness and occlusion values must be 0-1.")
        Next
        If Not Single.IsFinite(NormalStrength) OrElse NormalStrength < 0.0F OrElse NormalStrength > 4.0F Then _
            Throw New InvalidDataException("Normal strength must be 0-4.")
        ' The lower bound of 0.001 keeps a scale from reaching zero.
        For Each value In {ScaleU, ScaleV}
            If Not Single.IsFinite(value) OrElse value < 0.001F OrElse value > 256.0F Then _
                Throw New InvalidDataException("UV scale must be 0.001-256.")
        Next
        For Each value In {OffsetU, OffsetV}
            If Not Single.IsFinite(value) OrElse Math.Abs(value) > 1024.0F Then _
                Throw New InvalidDataException("UV offsets must be within -1024 to 1024.")
        Next
        For Each value In {ScrollU, ScrollV}
            If Not Single.IsFinite(value) OrElse Math.Abs(value) > 64.0F Then _
                Throw New InvalidDataException("UV scroll speeds must be within -64 to 64 repeats per second.")
        Next
    End Sub
End Class

''' <summary>
''' Current scroll offset of a material, kept apart from the settings so it can be saved. Validate
''' requires U and V to stay in [0,1).
''' </summary>
Public Class MaterialStateComponent
    Public Property U As Single
    Public Property V As Single
    Public Sub Validate()
        If Not Single.IsFinite(U) OrElse Not Single.IsFinite(V) OrElse U < 0.0F OrElse U >= 1.0F OrElse V < 0.0F OrElse V >= 1.0F Then _
            Throw New InvalidDataException("Saved material offsets must be finite and within [0,1).")
    End Sub
    ''' <summary>
    ''' Adds speed times elapsed seconds in Double and then wraps. U 0.9 with ScrollU 0.5 over 0.4 s
    ''' gives 1.1, stored as about 0.1. A negative speed wraps the same way, so -0.2 becomes 0.8.
    ''' </summary>
    Public Sub Advance(material As MaterialComponent, seconds As Double)
        U = Wrap(U + material.ScrollU * seconds)
        V = Wrap(V + material.ScrollV * seconds)
    End Sub
    ''' <summary>
    ''' Subtracting Floor maps any value, negatives included, into [0,1). The final Mod 1 catches a
    ''' value just below 1 that CSng rounds up to exactly 1.0 and turns it into 0, so Validate's U
    ''' &lt; 1 still holds.
    ''' </summary>
    Private Shared Function Wrap(value As Double) As Single
        Return CSng(value - Math.Floor(value)) Mod 1.0F
    End Function
End Class
End Namespace
