' Moves one enemy across the grid map toward where it last saw the player, and mirrors the result
' into its transform. The constructor places a GridBodyController at the transform's feet, sized
' by the transform scale, and throws if none fits. Each Advance updates awareness memory and
' replans through GridNavigation when the goal, blockage or route revision requires it. It then
' spends this frame's travel budget walking path points and uses portals to change height. Advance
' returns True only when the body actually moved.
Imports System.Numerics
Imports TaldaNex.Engine.Core.Components
Imports System.IO

Namespace Core.Runtime
Public Class EnemyPursuit
    Private ReadOnly _body As GridBodyController
    Private ReadOnly _navigation As GridNavigation
    Private ReadOnly _enemy As EnemyComponent
    Private ReadOnly _transform As TransformComponent
    Private ReadOnly _awareness As EnemyAwarenessComponent
    ''' <summary>
    ''' _index is the next path point. _repath is the number of seconds before a timed replan is
    ''' allowed.
    ''' </summary>
    Private _path As New List(Of GridNavigationPoint), _index As Integer, _repath As Single
    ''' <summary>
    ''' _goal is the quantized target used to notice goal changes. _revision starts at -1, so the
    ''' first Advance with any other revision plans immediately.
    ''' </summary>
    Private _goal As (X As Integer, Y As Integer, Feet As Single), _revision As Integer = -1, _blocked As Boolean
    Public Sub New(map As World.Grid.GridMap, enemy As EnemyComponent, transform As TransformComponent, awareness As EnemyAwarenessComponent, navigation As GridNavigation)
        _enemy = enemy : _transform = transform : _awareness = awareness : _navigation = navigation
        ' Feet sit 0.5 above transform Z, mirroring the write-back in Advance. Radius scales by
        ' the larger horizontal scale magnitude, and height by the vertical one.
        _body = GridBodyController.TryAtFeet(map, transform.Px, transform.Py, transform.Pz + 0.5F, enemy.Radius * Math.Max(Math.Abs(transform.Sx), Math.Abs(transform.Sz)), enemy.Height * Math.Abs(transform.Sy))
        If _body Is Nothing Then Throw New InvalidDataException("Moving enemy needs a supported surface and enough headroom for its body.")
    End Sub
    Public Sub Observe(player As GridPlayerController)
        _awareness.HasTarget = True : _awareness.TargetX = player.X : _awareness.TargetY = player.Y : _awareness.TargetFeet = player.FeetHeight : _awareness.RemainingMemory = _enemy.MemoryDuration
    End Sub
    Public Function Advance(delta As Single, player As GridPlayerController, visible As Boolean, obstacles As ActorBody(), routeObstacles As ActorBody(), revision As Integer, closedDoors As ActorBody()) As Boolean
        ' In this single-line If...Else, the nested If belongs to the Else branch. While the
        ' player is unseen, memory decays, and the target is forgotten once memory reaches zero.
        If visible Then Observe(player) Else _awareness.RemainingMemory = Math.Max(0F, _awareness.RemainingMemory - delta) : If _awareness.RemainingMemory = 0F Then _awareness.HasTarget = False
        _repath = Math.Max(0F, _repath - delta)
        If Not _awareness.HasTarget Then _path.Clear() : Return False
        ' The stop distance is the larger of the scaled radius plus 0.25 and the smaller of
        ' PreferredDistance and 80% of AttackRange. Example: radius 0.4 at scale 1 gives 0.65, and
        ' preferred 3 with range 2 gives 1.6, so the result is 1.6.
        Dim stopDistance = Math.Max(_enemy.Radius * Math.Max(Math.Abs(_transform.Sx), Math.Abs(_transform.Sz)) + 0.2F + 0.05F, Math.Min(_enemy.PreferredDistance, _enemy.AttackRange * 0.8F))
        ' The enemy holds position only when the player is visible, within 0.3 in feet height, and
        ' inside the stop distance.
        If visible AndAlso Math.Abs(_body.FeetHeight - player.FeetHeight) < 0.3F AndAlso (player.X - _body.X) ^ 2 + (player.Y - _body.Y) ^ 2 <= stopDistance * stopDistance Then _path.Clear() : _index = 0 : Return False
        ' The goal is the target cell plus feet height in quarter units, so small moves inside a
        ' cell do not force a replan. Example: feet 1.1 gives Round(4.4) = 4.
        Dim goal = (CInt(Math.Floor(_awareness.TargetX)), CInt(Math.Floor(_awareness.TargetY)), MathF.Round(_awareness.TargetFeet * 4))
        ' A revision change replans at once. Otherwise a replan waits for the cooldown and then
        ' needs a finished route, a new goal or a blocked move.
        If (_repath = 0F AndAlso (_index >= _path.Count OrElse Not goal.Equals(_goal) OrElse _blocked)) OrElse revision <> _revision Then
            _path = _navigation.FindPath(_body, _awareness.TargetX, _awareness.TargetY, _awareness.TargetFeet, routeObstacles)
            ' If no route exists around routeObstacles, planning is retried against closedDoors
            ' alone whenever that array is shorter.
            If _path.Count = 0 AndAlso routeObstacles.Length > closedDoors.Length Then _path = _navigation.FindPath(_body, _awareness.TargetX, _awareness.TargetY, _awareness.TargetFeet, closedDoors)
            ' The 0.5 s cooldown is set even when no path was found.
            _index = 0 : _goal = goal : _revision = revision : _repath = 0.5F : _blocked = False
        End If
        ' Movement collides with obstacles, which are separate from the planning obstacles. A
        ' visible target lets the enemy use the faster of its move and run speeds.
        _body.SetActorObstacles(obstacles) : Dim start = (X:=_body.X, Y:=_body.Y, Z:=_body.FeetHeight), remaining = (If(visible, Math.Max(_enemy.MoveSpeed, _enemy.RunSpeed), _enemy.MoveSpeed) * delta)
        Do While _index < _path.Count AndAlso remaining > 0.0001F
            Dim point = _path(_index), dx = point.X - _body.X, dy = point.Y - _body.Y, distance = CSng(Math.Sqrt(dx * dx + dy * dy))
            ' At a portal point within 0.02 horizontally that still differs in height, the body
            ' uses the portal up or down. A failed use or a wrong landing height marks the route
            ' blocked. Either way, this frame's movement ends here.
            If point.ViaPortal AndAlso distance < 0.02F AndAlso Math.Abs(point.Feet - _body.FeetHeight) > 0.01F Then If Not _body.TryUsePortal(If(point.Feet > _body.FeetHeight, 1, -1)) OrElse Math.Abs(_body.FeetHeight - point.Feet) > 0.01F Then _blocked = True : Exit Do Else _index += 1 : Exit Do
            If distance < 0.02F Then _index += 1 : Continue Do
            Dim amount = Math.Min(remaining, distance), previous = (X:=_body.X, Y:=_body.Y) : _body.MoveBy(dx / distance * amount, dy / distance * amount)
            ' Moving less than half the requested amount means collision stopped the body. The
            ' blocked flag then triggers a replan after the cooldown.
            If CSng(Math.Sqrt((_body.X - previous.X) ^ 2 + (_body.Y - previous.Y) ^ 2)) < amount * 0.5F Then _blocked = True : Exit Do
            remaining -= amount
        Loop
        ' When the body did not move, the transform is left untouched.
        If _body.X = start.X AndAlso _body.Y = start.Y AndAlso _body.FeetHeight = start.Z Then Return False
        ' Atan2(dx, dy) in degrees makes 0 face +Y. Example: a step along +X gives Atan2(1, 0) =
        ' 90.
        _transform.Px = _body.X : _transform.Py = _body.Y : _transform.Pz = _body.FeetHeight - 0.5F : _transform.Ry = CSng(Math.Atan2(_body.X - start.X, _body.Y - start.Y) * 180 / Math.PI)
        Return True
    End Function
End Class
End Namespace
