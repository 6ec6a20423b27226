' Holds KTX2 encode settings, defaulting to BC7, sRGB, generated mipmaps, no Zstd and balanced
' quality.
Imports BCnEncoder.Encoder

Namespace Core.Assets

Public Class Ktx2EncodeOptions
    Public Property Encoding As Ktx2Encoding = Ktx2Encoding.Bc7
    Public Property Srgb As Boolean = True
    Public Property GenerateMipmaps As Boolean = True
    Public Property Zstd As Boolean = False
    Public Property Quality As CompressionQuality = CompressionQuality.Balanced
End Class


End Namespace
