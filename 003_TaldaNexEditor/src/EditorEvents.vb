''' <summary>
''' Holds editor-wide events as shared module members, each paired with a public Raise method so any
''' class can fire it. It also keeps a selected-texture value that announces each change through
''' TextureSelected.
''' </summary>
Public Module EditorEvents
    Public Event AssetActivated(path As String)
    Public Sub RaiseAssetActivated(path As String)
        RaiseEvent AssetActivated(path)
    End Sub
    Public Event OverlayToggleRequested()
    Public Sub RaiseOverlayToggle()
        RaiseEvent OverlayToggleRequested()
    End Sub

    Public Event TextureImported(physicalPath As String, vfsPath As String)
    Public Sub RaiseTextureImported(physicalPath As String, vfsPath As String)
        RaiseEvent TextureImported(physicalPath, vfsPath)
    End Sub


    Public Event TextureSelected(texturePath As String)
    Private _selectedTexturePath As String = Nothing

    Public Property SelectedTexturePath As String
        Get
            Return _selectedTexturePath
        End Get
        Set(value As String)
            _selectedTexturePath = value
            ' Fires on every assignment, even when the value is unchanged or Nothing.
            RaiseEvent TextureSelected(value)
        End Set
    End Property



End Module
