' Stores a baked grid of indirect-light probes as an origin, a spacing, counts per axis and a flat
' coefficient array, and moves it to and from JSON. ToJson and FromJson both run Validate, so
' neither writes nor returns a grid that is out of range. Sample depends on that check: it indexes
' Coefficients at sixteen floats per probe, with X varying fastest, then Y, then Z.
#Region "Imports"
Imports System.IO
Imports System.Linq
Imports System.Numerics
Imports System.Text.Json
Imports System.Text.Json.Serialization
#End Region

Namespace Rendering.Lighting
''' <summary>Regular grid of baked indirect-light probes.</summary>
Public Class ProbeGrid
    ''' <summary>
    ''' IncludeFields lets Origin's public X, Y and Z fields serialize, since System.Text.Json skips
    ''' fields by default.
    ''' </summary>
    Private Shared ReadOnly Options As New JsonSerializerOptions With {.IncludeFields = True,
                                                                           .PropertyNameCaseInsensitive = True}

    Public Property Version As Integer = 1

    Public Property Origin As Vector3

    Public Property Spacing As Single = 2

    Public Property CountX As Integer

    Public Property CountY As Integer

    Public Property CountZ As Integer

    ''' <summary>
    ''' Sample reads each probe's sixteen floats as red, green and blue, four floats each: a
    ''' constant term, then the terms multiplied by normal X, Y and Z. Slot 12 holds a visibility
    ''' weight.
    ''' </summary>
    Public Property Coefficients() As Single() = Array.Empty(Of Single)

    ''' <summary>Maximum supported probes.</summary>
    Public Const MaximumProbes As Integer = 4096

    Public Sub Validate()
        If CountX < 1 OrElse CountY < 1 OrElse CountZ < 1 OrElse CountX > 128 OrElse CountY > 128 OrElse CountZ > 128 Then Throw New InvalidDataException("Invalid baked lighting probe dimensions.")
        Dim probeCount = CLng(CountX) * CountY * CountZ
        ' The array length must equal probes times 16; for example, a 4×4×2 grid needs exactly 512
        ' floats.
        If Version <> 1 OrElse probeCount > MaximumProbes OrElse Not Single.IsFinite(Spacing) OrElse Spacing < 1 OrElse Spacing > 16 OrElse Not Single.IsFinite(Origin.X) OrElse Not Single.IsFinite(Origin.Y) OrElse Not Single.IsFinite(Origin.Z) OrElse Coefficients Is Nothing OrElse Coefficients.Length <> probeCount * 16 OrElse Coefficients.Any(Function(value) Not Single.IsFinite(value) OrElse Math.Abs(value) > 1000000.0F) Then Throw New InvalidDataException("Invalid baked lighting probe grid. Increase probe spacing if the grid exceeds 4096 probes.")
        For probe = 0 To CInt(probeCount - 1)
            If Coefficients(probe * 16 + 12) <> 0.0F AndAlso Coefficients(probe * 16 + 12) <> 1.0F Then Throw New InvalidDataException("Invalid probe visibility weight.")
        Next
    End Sub

    Public Function ToJson() As String
        Validate()
        Return JsonSerializer.Serialize(Me, Options)
    End Function

    Public Shared Function FromJson(json As String) As ProbeGrid
        Try
            Dim grid = JsonSerializer.Deserialize(Of ProbeGrid)(json, Options)
            If grid Is Nothing Then Throw New InvalidDataException("Missing baked lighting probe grid.")
            grid.Validate()
            Return grid
        Catch ex As JsonException
            Throw New InvalidDataException("Invalid baked lighting JSON.", ex)
        End Try
    End Function

    ''' <summary>Samples visibility-weighted cosine irradiance with trilinear probe interpolation.</summary>
    Public Function Sample(position As Vector3, normal As Vector3) As Vector3
        ' Clamping keeps outside points on the edge probes. With origin 0 and spacing 2, X = 3
        ' gives 1.5, which blends probes 1 and 2 half each.
        Dim scaled = Vector3.Clamp((position - Origin) / Spacing, Vector3.Zero, New Vector3(CountX - 1, CountY - 1, CountZ - 1))
        Dim baseX = CInt(Math.Floor(scaled.X))
        Dim baseY = CInt(Math.Floor(scaled.Y))
        Dim baseZ = CInt(Math.Floor(scaled.Z))
        Dim weightSum = 0.0F
        Dim result As Vector3
        Dim fraction = scaled - New Vector3(baseX, baseY, baseZ)
        For corner = 0 To 7
            ' Bits 0, 1 and 2 of corner select the +1 neighbour on X, Y and Z. At the far edge the
            ' fraction is 0, so a neighbour clamped by Min gets weight 0.
            Dim probeX = Math.Min(baseX + (corner And 1), CountX - 1)
            Dim probeY = Math.Min(baseY + ((corner >> 1) And 1), CountY - 1)
            Dim probeZ = Math.Min(baseZ + ((corner >> 2) And 1), CountZ - 1)
            Dim offset = ((probeZ * CountY + probeY) * CountX + probeX) * 16
            Dim weight = If((corner And 1) = 0, 1.0F - fraction.X, fraction.X) * If((corner And 2) = 0, 1.0F - fraction.Y, fraction.Y) * If((corner And 4) = 0, 1.0F - fraction.Z, fraction.Z) * Coefficients(offset + 12)
            For component = 0 To 2
                Dim valueIndex = offset + component * 4
                ' Each channel is clamped at zero before weighting, so a negative lobe adds
                ' nothing.
                Dim value = Math.Max(0.0F, Coefficients(valueIndex) + Coefficients(valueIndex + 1) * normal.X + Coefficients(valueIndex + 2) * normal.Y + Coefficients(valueIndex + 3) * normal.Z) * weight
                If component = 0 Then result.X += value
                If component = 1 Then result.Y += value
                If component = 2 Then result.Z += value
            Next
            weightSum += weight
        Next
        ' Dividing by the weight sum spreads the weight of invisible probes over the visible ones.
        ' If no corner is visible, the result is black.
        Return If(weightSum > 0.00001F, result / weightSum, Vector3.Zero)
    End Function
End Class
End Namespace
