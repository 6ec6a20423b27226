' Holds a maximum and current health value. Validate requires a finite positive maximum and a
' current value from 0 up to that maximum, so a current value of 0 passes.
Imports System.IO
Imports System.Numerics

Namespace Core.Components
''' <summary>Runtime state for a damageable brush entity.</summary>
Public Class HealthComponent
    Public Property Maximum As Single = 100.0F
    Public Property Current As Single = 100.0F

    Public Sub Validate()
        If Not Single.IsFinite(Maximum) OrElse Maximum <= 0.0F OrElse Not Single.IsFinite(Current) OrElse Current < 0.0F OrElse Current > Maximum Then
            Throw New System.IO.InvalidDataException("Health must be finite and between zero and its positive maximum.")
        End If
    End Sub
End Class
End Namespace
