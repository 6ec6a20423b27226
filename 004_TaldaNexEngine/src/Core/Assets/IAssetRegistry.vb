Imports System.IO

Namespace Core.Assets
    ''' <summary>Path-keyed asset cache. Callers Unload explicitly to evict.</summary>
    Public Interface IAssetRegistry
        Function Load(Of T)(path As String) As T
        ''' <summary>
        ''' Eviction is explicit: no other member here removes a path once it has been loaded or
        ''' added.
        ''' </summary>
        Sub Unload(path As String)
        Function Exists(path As String) As Boolean
        Sub Add(path As String, asset As Object)
    End Interface

    ''' <summary>Target format for KTX2 textures. RGBA8 stores raw pixels; the BC formats are block-compressed.</summary>
    Public Enum Ktx2Encoding
        Rgba8
        Bc1
        Bc3
        Bc5
        Bc7
    End Enum

End Namespace
