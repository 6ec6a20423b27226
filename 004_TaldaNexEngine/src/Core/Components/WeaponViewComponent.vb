' Describes how a first-person weapon sprite is drawn: the image path, an animation sheet that
' must include idle, fire, reload and equip clips, and the placement, recoil, bob and equip-time
' tuning. Validate enforces the path format and numeric ranges. Copy yields an instance whose clip
' list can be edited without touching the original.
Namespace Core.Components
Public Class WeaponViewComponent
  Public Property TexturePath As String = ""
  Public Property Sheet As SpriteAnimationComponent = New SpriteAnimationComponent With {.Clips = New List(Of SpriteClip) From {New SpriteClip With {.Name = "idle"}, New SpriteClip With {.Name = "fire", .Loop = False}, New SpriteClip With {.Name = "reload", .Loop = False}, New SpriteClip With {.Name = "equip", .Loop = False}}}
  Public Property Height As Single = 0.42F
  Public Property OffsetX As Single = 0.18F
  Public Property BottomOffset As Single
  Public Property Recoil As Single = 0.025F
  Public Property WalkBob As Single = 0.006F
  Public Property EquipDuration As Single = 0.25F
  Public Sub Validate()
    If TexturePath Is Nothing Then Throw New IO.InvalidDataException("Weapon image path cannot be null.")
    ' An empty path is allowed. Otherwise the path must start with "proj:/", contain no backslash,
    ' and have no colon after the prefix. No segment may be empty, "." or "..", and the extension
    ' must be one of the listed image types in any letter case. For example,
    ' "proj:/guns/rifle.PNG" passes, while "proj:/guns//rifle.png" fails on the empty segment and
    ' "proj:/../rifle.png" fails on "..".
    If TexturePath <> "" AndAlso (Not TexturePath.StartsWith("proj:/", StringComparison.Ordinal) OrElse TexturePath.Contains("\"c) OrElse TexturePath.Substring(6).Contains(":"c) OrElse TexturePath.Substring(6).Split("/"c).Any(Function(part) part = "" OrElse part = "." OrElse part = "..") OrElse Not { ".png", ".bmp", ".jpg", ".jpeg", ".tga" }.Contains(IO.Path.GetExtension(TexturePath).ToLowerInvariant())) Then Throw New IO.InvalidDataException("Weapon images must use a project PNG, BMP, JPG or TGA path (proj:/...).")
    If Sheet Is Nothing Then Throw New IO.InvalidDataException("Weapon animation sheet is missing.")
    Sheet.Validate()
    ' Only the presence of each clip name is checked; extra clips are allowed.
    For Each name In { "idle", "fire", "reload", "equip" }
      If Not Sheet.Clips.Any(Function(clip) clip.Name = name) Then Throw New IO.InvalidDataException("Weapon animations need idle, fire, reload and equip clips.")
    Next
    If Not Single.IsFinite(Height) OrElse Height < 0.05F OrElse Height > 1.5F OrElse Not Single.IsFinite(OffsetX) OrElse Math.Abs(OffsetX) > 2.0F OrElse Not Single.IsFinite(BottomOffset) OrElse BottomOffset < -1.0F OrElse BottomOffset > 1.0F OrElse Not Single.IsFinite(Recoil) OrElse Recoil < 0.0F OrElse Recoil > 0.25F OrElse Not Single.IsFinite(WalkBob) OrElse WalkBob < 0.0F OrElse WalkBob > 0.1F OrElse Not Single.IsFinite(EquipDuration) OrElse EquipDuration < 0.05F OrElse EquipDuration > 5.0F Then Throw New IO.InvalidDataException("Weapon view: height 0.05–1.5, horizontal offset ±2, bottom offset ±1, recoil 0–0.25, bob 0–0.1 and equip time 0.05–5 seconds.")
  End Sub
  Public Function Copy() As WeaponViewComponent
    ' MemberwiseClone copies the numeric settings and the path, but it would share Sheet. The next
    ' line therefore rebuilds the sheet with fresh clip objects, copying each clip field.
    Dim copyComponent = DirectCast(MemberwiseClone(), WeaponViewComponent)
    copyComponent.Sheet = New SpriteAnimationComponent With {.Columns = Sheet.Columns, .Rows = Sheet.Rows, .Clips = Sheet.Clips.Select(Function(clip) New SpriteClip With {.Name = clip.Name, .FirstFrame = clip.FirstFrame, .FrameCount = clip.FrameCount, .FramesPerSecond = clip.FramesPerSecond, .Loop = clip.Loop}).ToList()}
    Return copyComponent
  End Function
End Class
End Namespace
