' Drives one NPC each tick as a small state machine over Idle, Wander, Watch and Flee. Mode,
' timer, home, target, seed and last health live in the NpcStateComponent and outlast the brain,
' while the waypoint list and its index belong to this instance only. The constructor stands a
' grid body at the transform's feet and seeds that state. Advance then reacts to damage and to
' seeing the player, runs the current mode, and copies the body position back into the transform.
' Plan, PlanWander and PlanFlee fill waypoints through GridNavigation, and Follow walks them
' through the body controller.
Imports TaldaNex.Engine.Core.Components
Imports TaldaNex.Engine.Core.World.Grid
Imports System.IO
Namespace Core.Runtime
    Public Class NpcBrain
        Public Sub New(map As GridMap, entityId As UInteger, npc As NpcComponent, state As NpcStateComponent, transform As TransformComponent, health As HealthComponent, navigation As GridNavigation)
            _npc = npc
            _state = state
            _transform = transform
            _health = health
            _navigation = navigation
            ' Feet sit 0.5 above the transform's Z. Advance undoes this when writing Pz back, so
            ' the two offsets must stay equal.
            _body = GridBodyController.TryAtFeet(map, transform.Px, transform.Py, transform.Pz + 0.5F, BodyRadius(npc, transform), BodyHeight(npc, transform))
            If _body Is Nothing Then Throw New InvalidDataException("An NPC needs a supported floor and enough headroom for its body.")

            ' Home is recorded once and then kept in the state, so a rebuilt brain keeps wandering
            ' around its first spawn point.
            If Not state.HomeSet Then
                state.HomeSet = True
                state.HomeX = transform.Px
                state.HomeY = transform.Py
                state.HomeFeet = _body.FeetHeight
                state.Mode = NpcMode.Idle
            End If
            ' The entity id is multiplied, masked to 32 bits and ORed with 1, giving an odd seed
            ' that is never zero. Each NPC therefore gets its own repeatable random sequence.
            If state.Seed = 0 Then state.Seed = CUInt((entityId * 2654435761UL + 1UL) And &HFFFFFFFFUL) Or 1UI
            If state.LastHealth < 0 Then state.LastHealth = health.Current
            ' A fresh Idle NPC gets a random pause before its first wander. A saved nonzero timer
            ' is kept unchanged.
            If state.Mode = NpcMode.Idle AndAlso state.Timer = 0 Then state.Timer = NextIdle()
        End Sub

        Public Shared Function BodyRadius(npc As NpcComponent, t As TransformComponent) As Single
            ' Uses the larger horizontal scale magnitude. For example, Radius 0.4 with Sx -2 and
            ' Sz 1 gives 0.8.
            Return npc.Radius * Math.Max(Math.Abs(t.Sx), Math.Abs(t.Sz))
        End Function

        Public Shared Function BodyHeight(npc As NpcComponent, t As TransformComponent) As Single
            Return npc.Height * Math.Abs(t.Sy)
        End Function

        Public ReadOnly Property Mode As NpcMode
            Get
                Return _state.Mode
            End Get
        End Property

        ''' <summary>
        ''' Applies three xor-shift steps to the stored seed and saves the result, so each call
        ''' advances the sequence. The upper 24 bits divided by 16777216 give a value in [0, 1). For
        ''' example, a shifted value of 8388608 yields 0.5.
        ''' </summary>
        Private Function NextRandom() As Single
            Dim value = _state.Seed
            value = value Xor (value << 13)
            value = value Xor (value >> 17)
            value = value Xor (value << 5)
            If value = 0 Then value = 1
            _state.Seed = value
            Return CSng((value >> 8) / 16777216.0)
        End Function

        Private Function NextIdle() As Single
            ' With IdleMin 2, IdleMax 5 and a random 0.5, the result is 3.5 seconds. It is floored
            ' at 0.05, so zero settings still leave a short pause.
            Return Math.Max(0.05F, _npc.IdleMin + (_npc.IdleMax - _npc.IdleMin) * NextRandom())
        End Function

        Private Sub BeginIdle()
            _state.Mode = NpcMode.Idle
            ' Unlike the constructor, restarting Idle caps the pause at 60 seconds and drops any
            ' remaining path.
            _state.Timer = Math.Min(60.0F, NextIdle())
            _path.Clear()
            _index = 0
        End Sub

        ''' <summary>
        ''' Returns False without acting when the NPC is dead or delta is non-finite or not
        ''' positive. Otherwise it returns True only if the position or yaw changed this tick, which
        ''' tells the caller whether the transform needs handling.
        ''' </summary>
        Public Function Advance(delta As Single, player As GridPlayerController, playerVisible As Boolean, routeObstacles() As ActorBody, obstacles() As ActorBody) As Boolean
            If _health.Current <= 0 OrElse Not Single.IsFinite(delta) OrElse delta <= 0 Then Return False

            ' A drop of more than 0.0001 since the last tick counts as being hurt. Healing or
            ' unchanged health does not.
            Dim hurt = _health.Current < _state.LastHealth - 0.0001F
            _state.LastHealth = _health.Current

            ' Uses full 3D distance, so height difference counts toward NoticeRange.
            Dim distance = CSng(Math.Sqrt((player.X - _body.X) ^ 2 + (player.Y - _body.Y) ^ 2 + (player.FeetHeight - _body.FeetHeight) ^ 2))
            Dim noticing = _npc.OnNotice <> NpcReaction.Ignore AndAlso playerVisible AndAlso distance <= _npc.NoticeRange

            ' Damage reactions take priority over noticing. Noticing is ignored while already
            ' fleeing, so a fleeing NPC keeps running until its timer ends.
            If hurt AndAlso _npc.OnDamaged <> NpcReaction.Ignore Then
                React(_npc.OnDamaged, player, routeObstacles)
            ElseIf noticing AndAlso _state.Mode <> NpcMode.Flee Then
                If _npc.OnNotice = NpcReaction.Flee Then
                    React(NpcReaction.Flee, player, routeObstacles)
                ElseIf _state.Mode <> NpcMode.Watch Then
                    ' Any notice reaction other than Flee starts Watch with timer 0. Once the
                    ' player is out of sight, the branch below returns to Idle on the next tick. A
                    ' Face reaction instead sets 2 seconds of lingering.
                    _state.Mode = NpcMode.Watch
                    _state.Timer = 0
                    _path.Clear()
                End If
            ElseIf _state.Mode = NpcMode.Watch AndAlso Not noticing Then
                _state.Timer = Math.Max(0.0F, _state.Timer - delta)
                If _state.Timer = 0 Then BeginIdle()
            End If

            Dim originalX = _body.X
            Dim originalY = _body.Y
            Dim originalFeet = _body.FeetHeight
            Dim originalYaw = _transform.Ry

            Select Case _state.Mode
                Case NpcMode.Watch
                    Face(player.X - _body.X, player.Y - _body.Y)
                Case NpcMode.Idle
                    _state.Timer = Math.Max(0.0F, _state.Timer - delta)
                    If _state.Timer = 0 Then
                        If _npc.WanderRadius > 0 AndAlso PlanWander(routeObstacles) Then
                            _state.Mode = NpcMode.Wander
                        Else
                            BeginIdle()
                        End If
                    End If
                Case NpcMode.Wander
                    ' An empty path means either it was never planned, as after a rebuild, or
                    ' Follow cleared it on a blockage. Replanning to the stored target happens
                    ' here, and Idle follows only if that fails. Arriving also returns to Idle.
                    If _path.Count = 0 AndAlso Not Plan(_state.TargetX, _state.TargetY, _state.TargetFeet, routeObstacles) Then
                        BeginIdle()
                    ElseIf Follow(delta, _npc.MoveSpeed, obstacles) Then
                        BeginIdle()
                    End If
                Case NpcMode.Flee
                    _state.Timer = Math.Max(0.0F, _state.Timer - delta)
                    If _state.Timer = 0 Then
                        BeginIdle()
                    ElseIf _path.Count = 0 AndAlso Not Plan(_state.TargetX, _state.TargetY, _state.TargetFeet, routeObstacles) AndAlso Not PlanFlee(player, routeObstacles) Then
                        Face(player.X - _body.X, player.Y - _body.Y)
                    ElseIf Follow(delta, Math.Max(_npc.MoveSpeed, _npc.RunSpeed), obstacles) Then
                        PlanFlee(player, routeObstacles)
                    End If
            End Select

            ' With no movement, only a yaw change from Face counts as a change.
            If _body.X = originalX AndAlso _body.Y = originalY AndAlso _body.FeetHeight = originalFeet Then Return _transform.Ry <> originalYaw

            _transform.Px = _body.X
            _transform.Py = _body.Y
            _transform.Pz = _body.FeetHeight - 0.5F
            ' Turns to face the direction moved, but only when the move is more than 0.0001 so
            ' that tiny or portal-only moves keep the old heading.
            If Math.Abs(_body.X - originalX) + Math.Abs(_body.Y - originalY) > 0.0001F Then Face(_body.X - originalX, _body.Y - originalY)
            Return True
        End Function

        ''' <summary>
        ''' Reactions other than Face and Flee change nothing here.
        ''' </summary>
        Private Sub React(reaction As NpcReaction, player As GridPlayerController, routeObstacles() As ActorBody)
            Select Case reaction
                Case NpcReaction.Face
                    _state.Mode = NpcMode.Watch
                    _state.Timer = 2
                    _path.Clear()
                Case NpcReaction.Flee
                    _state.Mode = NpcMode.Flee
                    _state.Timer = _npc.FleeDuration
                    PlanFlee(player, routeObstacles)
            End Select
        End Sub

        Private Sub Face(dx As Single, dy As Single)
            If Math.Abs(dx) + Math.Abs(dy) < 0.0001F Then Return
            ' Yaw is measured in degrees from +Y toward +X. For example, dx 1 and dy 0 give 90,
            ' and dx 0 and dy -1 give 180.
            _transform.Ry = CSng(Math.Atan2(dx, dy) * 180.0 / Math.PI)
        End Sub

        Private Function Plan(x As Single, y As Single, feet As Single, routeObstacles() As ActorBody) As Boolean
            ' Replaces the current path and restarts at its first waypoint. An empty result means
            ' there is no route.
            _path = _navigation.FindPath(_body, x, y, feet, routeObstacles)
            _index = 0
            Return _path.Count > 0
        End Function

        ''' <summary>
        ''' Makes up to six random tries around home, each drawing an angle and a distance between
        ''' 35% and 100% of WanderRadius. For example, WanderRadius 4 and a draw of 0.5 give 2.7.
        ''' Within the hit cell, candidates must be within 0.3 of home's floor height and at least
        ''' 0.5 (Manhattan) from the NPC's current position.
        ''' </summary>
        Private Function PlanWander(routeObstacles() As ActorBody) As Boolean
            For attempt = 1 To 6
                Dim angle = NextRandom() * MathF.PI * 2
                Dim radius = (0.35F + 0.65F * NextRandom()) * _npc.WanderRadius
                Dim cellX = CInt(Math.Floor(_state.HomeX + MathF.Sin(angle) * radius))
                Dim cellY = CInt(Math.Floor(_state.HomeY + MathF.Cos(angle) * radius))
                For Each point In _navigation.StandingPoints(cellX, cellY).Where(Function(item) Math.Abs(item.Feet - _state.HomeFeet) <= 0.3F)
                    If Math.Abs(point.X - _body.X) + Math.Abs(point.Y - _body.Y) < 0.5F Then Continue For
                    If Not Plan(point.X, point.Y, point.Feet, routeObstacles) Then Continue For
                    _state.TargetX = point.X
                    _state.TargetY = point.Y
                    _state.TargetFeet = point.Feet
                    Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' Scans a 13 by 13 cell square around the NPC for standing points within 1.1 of its floor
        ''' height. It tries the 8 horizontally farthest from the player, breaking ties by Y and
        ''' then X so the order is repeatable.
        ''' </summary>
        Private Function PlanFlee(player As GridPlayerController, routeObstacles() As ActorBody) As Boolean
            Dim points As New List(Of GridNavigationPoint)()
            Dim centerX = CInt(Math.Floor(_body.X))
            Dim centerY = CInt(Math.Floor(_body.Y))
            For cellY = centerY - 6 To centerY + 6
                For cellX = centerX - 6 To centerX + 6
                    points.AddRange(_navigation.StandingPoints(cellX, cellY).Where(Function(item) Math.Abs(item.Feet - _body.FeetHeight) <= 1.1F))
                Next
            Next

            Dim currentDistance = (player.X - _body.X) ^ 2 + (player.Y - _body.Y) ^ 2
            For Each point In points.OrderByDescending(Function(item) (item.X - player.X) ^ 2 + (item.Y - player.Y) ^ 2).ThenBy(Function(item) item.Y).ThenBy(Function(item) item.X).Take(8)
                ' Candidates are sorted farthest first, so once one is not more than 0.25 squared
                ' units farther than the NPC already is, none of the rest can be either.
                If (point.X - player.X) ^ 2 + (point.Y - player.Y) ^ 2 <= currentDistance + 0.25 Then Exit For
                If Not Plan(point.X, point.Y, point.Feet, routeObstacles) Then Continue For
                _state.TargetX = point.X
                _state.TargetY = point.Y
                _state.TargetFeet = point.Feet
                Return True
            Next

            ' Clearing the path on failure leaves Flee mode facing the player instead of following
            ' a stale route.
            _path.Clear()
            Return False
        End Function

        Private Function Follow(delta As Single, speed As Single, obstacles() As ActorBody) As Boolean
            ' Other actors are handed to the body first, so its movement can collide with them.
            _body.SetActorObstacles(obstacles)
            ' Delta is capped at 0.1 seconds, so a long frame moves at most a tenth of a second's
            ' worth of distance.
            Dim remaining = speed * Math.Min(delta, 0.1F)
            While _index < _path.Count AndAlso remaining > 0.0001F
                Dim point = _path(_index)
                Dim dx = point.X - _body.X
                Dim dy = point.Y - _body.Y
                Dim distance = CSng(Math.Sqrt(dx * dx + dy * dy))
                ' At a portal waypoint whose floor height differs, the body uses the portal up or
                ' down. The tick then ends without spending any remaining distance.
                If point.ViaPortal AndAlso distance < 0.02F AndAlso Math.Abs(point.Feet - _body.FeetHeight) > 0.01F Then
                    If Not _body.TryUsePortal(If(point.Feet > _body.FeetHeight, 1, -1)) Then
                        _path.Clear()
                        Return False
                    End If
                    _index += 1
                    Return _index >= _path.Count
                End If
                ' Waypoints within 0.02 count as reached, letting leftover distance carry on to
                ' the next one in the same tick.
                If distance < 0.02F Then
                    _index += 1
                    Continue While
                End If

                Dim [step] = Math.Min(remaining, distance)
                Dim beforeX = _body.X
                Dim beforeY = _body.Y
                _body.MoveBy(dx / distance * [step], dy / distance * [step])
                ' Moving less than half the requested step is treated as blocked. The path is
                ' dropped so the caller replans or falls back.
                If CSng(Math.Sqrt((_body.X - beforeX) ^ 2 + (_body.Y - beforeY) ^ 2)) < [step] * 0.5F Then
                    _path.Clear()
                    Return False
                End If
                remaining -= [step]
            End While

            ' True means the final waypoint was reached. False means the walk is still in
            ' progress, or that the path was cleared by a blockage or a failed portal.
            Return _index >= _path.Count
        End Function

        ReadOnly _npc As NpcComponent
        ReadOnly _state As NpcStateComponent
        ReadOnly _transform As TransformComponent
        ReadOnly _health As HealthComponent
        ReadOnly _navigation As GridNavigation
        ReadOnly _body As GridBodyController
        Dim _path As New List(Of GridNavigationPoint)
        Dim _index As Integer
    End Class
End Namespace
