' Moves a player body across a grid map from per-frame input, keeping its own yaw and pitch while
' the inherited body logic validates each step through MoveBy, support and clearance checks.
' StepMovement turns input into a world-space displacement, LookDegrees applies direct look
' deltas, and TryUseStair shifts the body toward one edge of the stair cell it stands on.
' RestorePose rebuilds a controller from saved values by trying layers in order of distance from
' the saved elevation. CreateCamera reads the current position and angles.
Option Strict On
Option Explicit On

Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.World.Grid

Namespace Core.Runtime
''' <summary>
''' Grid-world player-style movement on an oriented footprint. The controller shares body
''' validation with AI actors, but keeps smooth free yaw/pitch and
''' walk/run feedback for live player play.
''' </summary>
Public Class GridPlayerController : Inherits GridBodyController

    Public Const Radius As Single = 0.2F
    Private Const TurnSpeed As Single = 110F  ' degrees per second
    Private Const LookSpeed As Single = 90F
    ''' <summary>Meters from feet (_feetHeight) to eye level.</summary>
    Private Const EyeHeight As Single = 1.3F

    Private _yaw As Single
    Private _pitch As Single
    Private _walkSpeed As Single = 2.5F
    Private _runSpeed As Single = 4.5F

    Public ReadOnly Property WalkSpeed As Single
        Get
            Return _walkSpeed
        End Get
    End Property

    Public ReadOnly Property RunSpeed As Single
        Get
            Return _runSpeed
        End Get
    End Property

    ''' <summary>Updates live movement feedback from validated scene settings.</summary>
    Public Sub ApplyMovement(settings As PlayerMovementComponent)
        If settings Is Nothing Then Exit Sub
        ' Settings are validated before their speeds are copied, so the stored walk and run speeds
        ' come from a validated object.
        settings.Validate()
        _walkSpeed = settings.WalkSpeed
        _runSpeed = settings.RunSpeed
    End Sub

    Public ReadOnly Property Yaw As Single
        Get
            Return _yaw
        End Get
    End Property

    Public ReadOnly Property Pitch As Single
        Get
            Return _pitch
        End Get
    End Property

    Public Sub New(map As GridMap, x As Single, y As Single, layerZ As Integer,
                   Optional yaw As Single = 0.0F, Optional pitch As Single = 0.0F,
                   Optional feetHeight As Single? = Nothing,
                   Optional supportBodies As IEnumerable(Of ActorBody) = Nothing)
        MyBase.New(map, x, y, layerZ, Radius, 1.5F, feetHeight, supportBodies)
        _yaw = yaw
        ' Pitch is held within -89 to 89 degrees here and in every later update.
        _pitch = Math.Clamp(pitch, -89.0F, 89.0F)
    End Sub

    ''' <summary>Re-establishes a validated player position, trying the layers nearest the
    ''' saved elevation first.</summary>
    Public Shared Function RestorePose(map As GridMap, x As Single, y As Single, feet As Single,
                                       elevation As Integer, yaw As Single, pitch As Single,
                                       Optional supportBodies As IEnumerable(Of ActorBody) = Nothing) As GridPlayerController
        ' Subtracting as Long avoids Integer overflow on extreme Z values; for elevation 2 and
        ' layers 0, 1, 3 the order is 1, 3, 0.
        For Each layer In map.Layers.OrderBy(Function(item) Math.Abs(CLng(item.Z) - elevation))
            Try
                ' An ArgumentException from construction is treated as an unusable layer, and the
                ' next nearest layer is tried.
                Return New GridPlayerController(map, x, y, layer.Z, yaw, pitch, feet, supportBodies)
            Catch ex As ArgumentException
            End Try
        Next
        ' Reached when the map has no layers or every layer rejected the pose.
        Throw New IO.InvalidDataException(
            "Saved player position needs a supported floor and sufficient headroom.")
    End Function

    Public Sub LookDegrees(horizontal As Single, vertical As Single)
        If Not Single.IsFinite(horizontal) OrElse Not Single.IsFinite(vertical) Then
            Exit Sub
        End If
        ' VB Mod keeps the sign of the left operand, so yaw stays within -360 to 360; for yaw 350
        ' and horizontal -20 the result is 10.
        _yaw = (_yaw - horizontal) Mod 360.0F
        _pitch = Math.Clamp(_pitch + vertical, -89.0F, 89.0F)
    End Sub

    Public Sub StepMovement(forward As Single, strafe As Single, turn As Single,
                            look As Single, elapsedSeconds As Single,
                            Optional running As Boolean = False)
        If Not Single.IsFinite(elapsedSeconds) OrElse elapsedSeconds <= 0.0F Then
            Exit Sub
        End If
        ' Capping the step at 0.1 s keeps a long frame from producing one large jump.
        Dim dt = Math.Min(elapsedSeconds, 0.1F)
        _yaw = (_yaw - turn * TurnSpeed * dt) Mod 360.0F
        _pitch = Math.Clamp(_pitch + look * LookSpeed * dt, -89.0F, 89.0F)

        Dim length = CSng(Math.Sqrt(forward * forward + strafe * strafe))
        ' Only input longer than 1 is normalised: forward 1 and strafe 1 become about 0.707 each,
        ' so diagonals are not faster and partial analog input keeps its magnitude.
        If length > 1.0F Then
            forward /= length
            strafe /= length
        End If
        Dim radians = CSng(_yaw * Math.PI / 180.0)
        Dim speed = If(running, _runSpeed, _walkSpeed)
        ' At yaw 0 forward moves along +y. At yaw 90, forward 1, walking at 2.5 with dt 0.1, dx is
        ' 0.25 and dy is about 0.
        Dim dx = (CSng(Math.Sin(radians)) * forward - CSng(Math.Cos(radians)) * strafe) * speed * dt
        Dim dy = (CSng(Math.Cos(radians)) * forward + CSng(Math.Sin(radians)) * strafe) * speed * dt
        ' MoveBy may shorten or refuse the move.
        MoveBy(dx, dy)
    End Sub

    ''' <summary>Uses a stair only after the controller has validated
    ''' walkable support and clearance at the destination.</summary>
    ''' <param name="direction">1 follows the stair's authored uphill direction; -1 descends.</param>
    Public Function TryUseStair(direction As Integer) As Boolean
        If direction <> 1 AndAlso direction <> -1 Then
            Throw New ArgumentOutOfRangeException(NameOf(direction))
        End If
        Dim layer = FindLayer(_layerZ)
        If layer Is Nothing Then Return False
        ' Floor rather than truncation keeps negative coordinates in the correct cell.
        Dim cellX = CInt(Math.Floor(_x))
        Dim cellY = CInt(Math.Floor(_y))
        Dim cell = layer.GetCell(cellX, cellY)
        If cell.Primitive <> CellPrimitiveType.Stair OrElse
           (cell.Flags And CellFlags.Blocked) <> 0 Then
            Return False
        End If
        Dim radians = CDbl(cell.Rotation) * Math.PI / 180.0
        ' 0.499 puts the target just inside the cell edge; with rotation 0 in cell (3,4),
        ' direction 1 targets (3.5, 4.999).
        Dim offset = If(direction = 1, 0.499F, -0.499F)
        Dim targetX = cellX + 0.5F + CSng(Math.Sin(radians)) * offset
        Dim targetY = cellY + 0.5F + CSng(Math.Cos(radians)) * offset
        Dim destinationFeet As Single
        ' The destination floor height is checked before any movement, so a refused stair leaves
        ' the body where it was.
        If Not TryGetSupport(targetX, targetY, layer.Z, destinationFeet, Nothing, 0) OrElse
           Not HasClearance(targetX, targetY, destinationFeet, False) Then
            Return False
        End If
        MoveBy(targetX - _x, targetY - _y)
        ' Reports success only if MoveBy actually reached the target within 0.002.
        Return Math.Abs(_x - targetX) < 0.002F AndAlso Math.Abs(_y - targetY) < 0.002F
    End Function

    Public Function CreateCamera() As GridCamera
        ' The eye sits EyeHeight above the current feet height.
        Return New GridCamera(_x, _y, _feetHeight + EyeHeight, _yaw, _pitch)
    End Function

End Class
End Namespace
