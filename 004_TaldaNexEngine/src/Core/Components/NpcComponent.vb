' Holds an NPC's movement and reaction settings and its saved runtime state. NpcComponent's
' Validate checks every setting against fixed bounds in one condition and throws
' InvalidDataException with a single message that lists them all. NpcStateComponent records home
' and target positions, the current mode with its timer, the last seen health and a seed. Its
' Validate checks only the mode, the timer range and that the positions and health are finite.
Imports System.IO
Namespace Core.Components
''' <summary>Movement and reaction settings for an entity-backed NPC.
''' Set <see cref="WanderRadius"/> to zero for a stationary NPC.</summary>
Public Class NpcComponent
    Public Property Radius As Single = 0.3F
    Public Property Height As Single = 1.5F
    Public Property WanderRadius As Single = 3.0F
    Public Property MoveSpeed As Single = 1.0F
    Public Property RunSpeed As Single = 1.6F
    Public Property IdleMin As Single = 1.5F
    Public Property IdleMax As Single = 4.0F
    Public Property NoticeRange As Single = 3.0F
    Public Property OnNotice As NpcReaction = NpcReaction.Face
    Public Property OnDamaged As NpcReaction = NpcReaction.Flee
    Public Property FleeDuration As Single = 4.0F
    Public Property DropInventoryOnDefeat As Boolean = True
    ''' <summary>
    ''' IdleMax must be at least IdleMin, so IdleMin 5 with IdleMax 4 fails. RunSpeed is bounded on
    ''' its own and may be below MoveSpeed. A WanderRadius or NoticeRange of 0 is accepted.
    ''' </summary>
    Public Sub Validate()
        If Not Single.IsFinite(Radius) OrElse Radius < 0.1F OrElse Radius > 1.0F OrElse
           Not Single.IsFinite(Height) OrElse Height < 0.5F OrElse Height > 4.0F OrElse
           Not Single.IsFinite(WanderRadius) OrElse WanderRadius < 0.0F OrElse WanderRadius > 12.0F OrElse
           Not Single.IsFinite(MoveSpeed) OrElse MoveSpeed < 0.2F OrElse MoveSpeed > 3.0F OrElse
           Not Single.IsFinite(RunSpeed) OrElse RunSpeed < 0.2F OrElse RunSpeed > 6.0F OrElse
           Not Single.IsFinite(IdleMin) OrElse Not Single.IsFinite(IdleMax) OrElse
           IdleMin < 0.0F OrElse IdleMax < IdleMin OrElse IdleMax > 30.0F OrElse
           Not Single.IsFinite(NoticeRange) OrElse NoticeRange < 0.0F OrElse NoticeRange > 20.0F OrElse
           Not [Enum].IsDefined(OnNotice) OrElse Not [Enum].IsDefined(OnDamaged) OrElse
           Not Single.IsFinite(FleeDuration) OrElse FleeDuration < 0.5F OrElse FleeDuration > 30.0F Then _
            Throw New InvalidDataException("NPC needs radius 0.1-1, height 0.5-4, wander radius 0-12, walk speed 0.2-3, run speed 0.2-6, idle times 0-30 (min ≤ max), notice range 0-20 and flee duration 0.5-30 seconds.")
    End Sub
End Class

Public Class NpcStateComponent
    Public Property HomeSet As Boolean
    Public Property HomeX As Single
    Public Property HomeY As Single
    Public Property HomeFeet As Single
    Public Property Mode As NpcMode
    Public Property Timer As Single
    Public Property TargetX As Single
    Public Property TargetY As Single
    Public Property TargetFeet As Single
    ''' <summary>
    ''' Starts at -1, and Validate accepts any finite value here.
    ''' </summary>
    Public Property LastHealth As Single = -1.0F
    Public Property Seed As UInt32
    Public Sub Validate()
        ' HomeSet and Seed are not checked, and Timer must lie between 0 and 60.
        If [Enum].IsDefined(Mode) AndAlso Single.IsFinite(Timer) AndAlso Timer >= 0.0F AndAlso Timer <= 60.0F AndAlso
           Not {HomeX, HomeY, HomeFeet, TargetX, TargetY, TargetFeet, LastHealth}.Any(Function(value) Not Single.IsFinite(value)) Then Return
        Throw New InvalidDataException("Invalid saved NPC state.")
    End Sub
End Class
End Namespace
