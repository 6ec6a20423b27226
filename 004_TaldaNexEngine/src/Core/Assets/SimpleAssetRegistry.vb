Imports TaldaNex.Engine.Core.VFS

Namespace Core.Assets
	' Very small, migration friendly asset registry that provides caching and loaders.
	' Lives in the Engine for now so higher level code can register loader functions.
	Public Class SimpleAssetRegistry
		Implements IAssetRegistry

		Private ReadOnly _cache As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
		Private ReadOnly _loaders As New Dictionary(Of String, [Delegate])(StringComparer.OrdinalIgnoreCase)
		Private ReadOnly _vfs As IVirtualFileSystem

		Public Sub New(vfs As IVirtualFileSystem)
			_vfs = vfs
		End Sub

		' Registration API: map extension -> loader delegate
		Public Sub RegisterLoader(Of T)(ByVal [extension] As String, ByVal loader As Func(Of IO.Stream, T))
			If Not [extension].StartsWith(".") Then [extension] = "." & [extension]
			_loaders([extension]) = loader
		End Sub

		Public Function Load(Of T)(ByVal path As String) As T Implements IAssetRegistry.Load
			' Basic caching implementation
			Dim o As Object = Nothing
			If _cache.TryGetValue(path, o) AndAlso TypeOf o Is T Then
				Return CType(o, T)
			End If

			Dim ext = IO.Path.GetExtension(path)
			Dim loaderDelegate As [Delegate] = Nothing
			If Not _loaders.TryGetValue(ext, loaderDelegate) Then
				Throw New NotImplementedException($"No loader registered for extension '{ext}'")
			End If

			Using s = _vfs.OpenRead(path)
				Dim result As T = DirectCast(loaderDelegate, Func(Of IO.Stream, T)).Invoke(s)
				_cache(path) = result
				Return result
			End Using
		End Function

		Public Sub Unload(ByVal path As String) Implements IAssetRegistry.Unload
			_cache.Remove(path)
		End Sub

		Public Function Exists(ByVal path As String) As Boolean Implements IAssetRegistry.Exists
			Return _vfs.Exists(path)
		End Function

		Public Sub Reload(ByVal path As String)
			' Simple reload path - just reload using registered loader when available
			If _cache.ContainsKey(path) Then
				Dim ext = IO.Path.GetExtension(path)
				' find a generic loader delegate that accepts a Stream and returns object
				Dim found As [Delegate] = Nothing
				If _loaders.TryGetValue(ext, found) Then
					Using s = _vfs.OpenRead(path)
						' Loaders registered via RegisterLoader(Of T) are Func(Of IO.Stream, T), so invoke through reflection
						Dim m = found.GetType().GetMethod("Invoke")
						Dim result = m.Invoke(found, New Object() {s})
						_cache(path) = result
					End Using
				End If
			End If
		End Sub

		Public Sub Add(path As String, asset As Object) Implements IAssetRegistry.Add
			_cache(path) = asset
		End Sub
	End Class
End Namespace
