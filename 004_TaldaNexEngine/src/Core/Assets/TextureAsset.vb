Namespace Core.Assets
	' Placeholder texture asset
	Public Class TextureAsset
		''' <summary>
		''' Public property set from the constructor argument; it can be reassigned later.
		''' </summary>
		Public Property Path As String

		Public Sub New(path As String)
			Me.Path = path
		End Sub
	End Class
End Namespace
