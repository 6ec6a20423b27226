' Bundles settable references to a sprite, mesh, sprite-animation, material and animation
' component; it has no logic, so callers fill and read each property directly.
Imports System.Windows
Imports TaldaNex.Engine.Core.Scene

Public Class EntityAppearance
    Public Property Sprite As TaldaNex.Engine.Core.Components.SpriteComponent
    Public Property Mesh As TaldaNex.Engine.Core.Components.MeshComponent
    Public Property Sheet As TaldaNex.Engine.Core.Components.SpriteAnimationComponent
    Public Property Material As TaldaNex.Engine.Core.Components.MaterialComponent
    Public Property Animation As TaldaNex.Engine.Core.Components.AnimationComponent
End Class
