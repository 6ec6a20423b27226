' Event handlers and small helpers on the main editor window connect the grid map editor, texture
' list, undo and redo commands, save commands, asset file watching and sound preview to
' window-level routines, mostly by forwarding to a single method. Texture drag-and-drop takes two
' steps: mouse down records a start point, and mouse move starts the drag once the pointer has
' travelled past the system drag threshold. A map change always invalidates the lighting preview,
' but rebuilds the gameplay preview only when the map size differs from the cached preview size.
' Two nested classes hold a palette card and an undo snapshot.
Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports TaldaNex.Editor.GridEditor
Imports TaldaNex.Editor.UI
Imports TaldaNex.Engine.Assets
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Serialization
Imports Microsoft.Win32
Imports System.Numerics


Partial Public Class MainWindow
    Inherits Window


    Private Sub OnGameplayPaletteMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' ContainerFromElement returns Nothing when the click lands outside any item container, so
        ' clicking empty palette space leaves the edit mode unchanged.
        If ItemsControl.ContainerFromElement(GameplayPalette, TryCast(e.OriginalSource, DependencyObject)) IsNot Nothing Then
            ProjectMapEditor.SetItemMode(GridEditMode.PlaceItem)
        End If
    End Sub

    Private Sub ShowItemsTab()
        ToolboxTabs.SelectedItem = ItemsTab
    End Sub

    Private Sub OnMapEditRecorded()
        RecordEditorUndo()
    End Sub

    Private Sub OnMapEditorChanged()
        InvalidateLightingPreview()
        Dim map As GridMap = ProjectMapEditor.CurrentMap
        If map IsNot Nothing Then
            ' Only a size change triggers a rebuild: resizing a 32x32 map to 40x32 refreshes the
            ' gameplay preview, while painting cells does not.
            If map.Width <> _previewMapWidth OrElse map.Height <> _previewMapHeight Then
                RefreshGameplayPreview()
            End If
        End If
    End Sub

    Private Sub OnSpriteDropped(path As String, x As Single, y As Single, z As Integer)
        ' The brush path must be set before OnGridItemClicked runs in PlaceAsset mode, because the
        ' placement uses it. The editor then returns to selection mode.
        _spriteBrushPath = path
        OnGridItemClicked(x, y, z, GridEditMode.PlaceAsset)
        ProjectMapEditor.SetItemMode(GridEditMode.SelectItem)
    End Sub

    Private Sub OnTextureListMouseDown(s As Object, e As MouseButtonEventArgs)
        ' This start point is the reference for the drag-distance test in OnTextureListMouseMove.
        _assetDragStart = e.GetPosition(TextureList)
    End Sub

    Private Sub OnTextureListMouseMove(s As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed AndAlso _projectSession IsNot Nothing Then
            Dim position As Point = e.GetPosition(TextureList)
            ' A movement shorter than the system minimum on both axes counts as a click, so
            ' selecting a texture does not start a drag.
            If Math.Abs(position.X - _assetDragStart.X) >= SystemParameters.MinimumHorizontalDragDistance OrElse Math.Abs(position.Y - _assetDragStart.Y) >= SystemParameters.MinimumVerticalDragDistance Then
                Dim item = TryCast(TextureList.SelectedItem, TextureListItem)
                If item IsNot Nothing Then
                    ' The drop target must read the same "TaldaNex.Texture" format name. The
                    ' payload is the texture's VFS path, not the image.
                    DragDrop.DoDragDrop(TextureList, New DataObject("TaldaNex.Texture", item.VfsPath), DragDropEffects.Copy)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the drop is allowed, and otherwise the message to show.
    ''' ValidatePlacement rejects a drop by throwing, and the exception text becomes the result.
    ''' </summary>
    Private Function ValidateMapDrop(x As Single, y As Single, z As Integer) As String
        Try
            ' An id of 0 means nothing is selected. Move mode therefore needs a selection, unless
            ' an asset is being dragged in.
            If Not ProjectMapEditor.IsDraggingAsset AndAlso ProjectMapEditor.CurrentMode = GridEditMode.MoveItem AndAlso _selectedEntityId = 0 Then
                Return "Select an item before moving it."
            End If
            ValidatePlacement(x, y, z, False)
            Return Nothing
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Sub OnUndoExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        ' The flag picks the direction: False undoes and True redoes. The CanExecute handlers
        ' below enable each command only while its history stack has levels.
        RestoreEditorHistory(False)
    End Sub

    Private Sub OnUndoCanExecute(s As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = HasHistory(_undoLevels)
    End Sub

    Private Sub OnRedoExecuted(sender As Object, e As ExecutedRoutedEventArgs)
        RestoreEditorHistory(True)
    End Sub

    Private Sub OnRedoCanExecute(s As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = HasHistory(_redoLevels)
    End Sub

    Private Function IsSelectedEntity(item As SceneEntity) As Boolean
        Return item.Id = _selectedEntityId
    End Function

    Private Sub OnSaveSceneExecuted(s As Object, e As ExecutedRoutedEventArgs)
        OnSaveSceneClick(s, e)
    End Sub

    Private Sub OnSaveSceneAsExecuted(s As Object, e As ExecutedRoutedEventArgs)
        OnSaveSceneAsClick(s, e)
    End Sub

    Private Sub OnAssetFileChanged(path As String)
        QueueAssetRefresh(path)
    End Sub

    Private Sub OnAssetFileRenamed(oldPath As String, newPath As String)
        ' A rename refreshes only the new path, not the old one.
        QueueAssetRefresh(newPath)
    End Sub

    Private Sub OnSoundPreviewEnded(sender As Object, e As EventArgs)
        StopSoundPreview()
    End Sub

    Private Sub MarkDirty()
        SetDirty(True)
    End Sub

    Private Sub SaveProjectNow()
        SaveGameProject()
    End Sub

    Private Function IsActiveProjectLevel(item As ProjectLevel) As Boolean
        Return item.Id = _activeProjectLevel
    End Function

    Private Function IsSelectedPlayerSpawn(item As SceneEntity) As Boolean
        ' The name check ignores case, so "player spawn" also matches.
        Return item.Id = _selectedEntityId AndAlso String.Equals(item.Name, "Player Spawn", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function MatchesSelectedEntity(item As SceneEntity) As Boolean
        Return item.Id = _selectedEntityId
    End Function


    Private Class GameplayCard
        Public Property Kind As GameplayItemKind
        Public Property Name As String
        Public Property Thumbnail As ImageSource
    End Class


    ''' <summary>
    ''' One undo or redo level holds the serialized scene, the map, the selected entity id, the
    ''' elevation and the material file contents.
    ''' </summary>
    Private Class EditorSnapshot
        Public SceneJson As String
        Public Map As GridMap
        Public Selection As UInteger
        Public Elevation As Integer
        ''' <summary>
        ''' Keys are compared without regard to case, so two names that differ only in letter case
        ''' share one entry.
        ''' </summary>
        Public MaterialFiles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Class


End Class
