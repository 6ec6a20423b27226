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


End Namespace
