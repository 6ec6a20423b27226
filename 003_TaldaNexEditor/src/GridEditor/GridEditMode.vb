' Names the grid editor's modes, from painting and camera to item and asset placement.
Namespace GridEditor

    Public Enum GridEditMode
        Paint
        Camera
        PlaceItem
        SelectItem
        MoveItem
        PlaceAsset
        BuildWorld
    End Enum

End Namespace
