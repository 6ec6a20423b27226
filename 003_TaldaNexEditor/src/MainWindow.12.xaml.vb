Imports System.Numerics
Imports System.Windows
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.ECS
Imports TaldaNex.Engine.Core.Runtime
Imports TaldaNex.Engine.Core.Scene
Imports TaldaNex.Engine.Core.Projects
Imports TaldaNex.Engine.Core.Scripting
Imports TaldaNex.Engine.Core.World.Grid
Imports TaldaNex.Engine.Interface
Imports System.Windows.Controls
Imports System.Text.Json

Partial Public Class MainWindow
    Inherits Window

End Class
