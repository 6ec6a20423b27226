Namespace Core.Packaging
    ''' <summary>Compression method used for a packaged entry. None stores bytes as-is.</summary>
    Public Enum CompressionKind
        ''' <summary>
        ''' None is zero, so an unset kind means uncompressed storage.
        ''' </summary>
        None
        Lz4
    End Enum
End Namespace
