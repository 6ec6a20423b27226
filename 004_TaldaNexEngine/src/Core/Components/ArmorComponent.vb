' Holds an armor pool that takes part of incoming damage before health. Validate checks loaded
' values, and Absorb spends the pool and returns the damage that passes through.
Imports System.IO
Imports System.Numerics

Namespace Core.Components
''' <summary>Optional damage-absorbing shield before health.</summary>
Public Class ArmorComponent
    Public Property Maximum As Single = 100.0F
    Public Property Current As Single
    ''' <summary>Fraction of incoming damage considered by armor, range 0–1.</summary>
    Public Property Absorption As Single = 0.5F

    Public Sub Validate()
        If Not Single.IsFinite(Maximum) OrElse Maximum < 1.0F OrElse Maximum > 1000.0F OrElse
           Not Single.IsFinite(Current) OrElse Current < 0.0F OrElse Current > Maximum OrElse
           Not Single.IsFinite(Absorption) OrElse Absorption < 0.0F OrElse Absorption > 1.0F Then
            Throw New System.IO.InvalidDataException("Armor needs a maximum of 1-1000, a current value between 0 and the maximum, and absorption of 0-1.")
        End If
    End Sub

    Public Function Absorb(damage As Single) As Single
        If Not Single.IsFinite(damage) OrElse damage <= 0.0F Then Return 0.0F
        ' Only the Absorption share of the damage can be absorbed, and it is capped by the armor
        ' left: with Current 10, Absorption 0.5 and damage 30, absorbed is min(10, 15) = 10,
        ' leaving 20.
        Dim absorbed As Single = Math.Min(Current, damage * Absorption)
        Current -= absorbed
        Return damage - absorbed
    End Function
End Class
End Namespace
