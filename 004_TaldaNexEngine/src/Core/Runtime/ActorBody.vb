' Holds an actor's collision box: X and Y center it on the ground plane, Feet and Height span it
' vertically, and each half-extent uses Width or Depth when positive, else Radius.
Imports System.Numerics

Namespace Core.Runtime
''' <summary>Axis-aligned actor volume.</summary>
Public Structure ActorBody
    Public EntityId As UInteger
    Public X, Y, Feet, Radius, Height As Single
    Public Width, Depth As Single
    Public ReadOnly Property ExtentX As Single
        Get
            Return If(Width > 0, Width * 0.5F, Radius)
        End Get
    End Property
    Public ReadOnly Property ExtentY As Single
        Get
            Return If(Depth > 0, Depth * 0.5F, Radius)
        End Get
    End Property
End Structure
End Namespace
