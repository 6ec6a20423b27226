' Holds one level's baked reflection probes: a capture point and an enclosing box per probe,
' radiance for five octahedral mip levels, and one distance per texel of the largest level.
' Validate guards the entry points. Write and ToBytes check the data before encoding, and Read
' checks it after decoding. The binary form stores the header and geometry as 32-bit values but
' radiance and distances as Half, so a round trip rounds those values. Encode, Decode and
' SampleLevel map directions onto the square textures. GpuHeaders and GpuPixels pack the same data
' into Vector4 arrays using the same per-probe offsets as Sample.
#Region "Imports"
Imports System.IO
Imports System.Linq
Imports System.Numerics
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
#End Region
Namespace Rendering.Lighting
Public NotInheritable Class ReflectionProbeSet

    ''' <summary>Maximum number of reflection probes supported per level.
    ''' Increase the reflection probe spacing, which will reduce probes and their texture memory usage if the budget is exceeded.</summary>
    Public Const MaximumProbes = 128
    ''' <summary>Side length in pixels of the largest probe level.</summary>
    Public Const BaseSize = 128
    ''' <summary>Number of mipmap levels: 128, 64, 32, 16, and 8 pixels per side.</summary>
    Public Const LevelCount = 5
    Public Const FormatVersion = 2
    ''' <summary>
    ''' Validate also uses this value as the upper bound for distances. It fits in Half, whose
    ''' largest finite value is 65504.
    ''' </summary>
    Public Const MissDistance = 10000.0F
    ''' <summary>
    ''' 128² + 64² + 32² + 16² + 8² = 21824, the number of texels from one probe's start in Pixels
    ''' to the next.
    ''' </summary>
    Public Shared ReadOnly TexelsPerProbe As Integer = Enumerable.Range(0, LevelCount).Sum(Function(level) (BaseSize >> level) * (BaseSize >> level))

    ''' <summary>
    ''' Validate accepts spacings from 2 to 32.
    ''' </summary>
    Public Property Spacing As Single = 6.0F
    Public Property Centers() As Vector3() = Array.Empty(Of Vector3)
    Public Property BoxMinimums() As Vector3() = Array.Empty(Of Vector3)
    Public Property BoxMaximums() As Vector3() = Array.Empty(Of Vector3)
    ''' <summary>Radiance mip pixels of every probe, level by level.</summary>
    Public Property Pixels() As Vector3() = Array.Empty(Of Vector3)
    ''' <summary>Positive euclidean world-distance channels, or MissDistance for sky.</summary>
    Public Property Distances() As Single() = Array.Empty(Of Single)
    Public ReadOnly Property Count As Integer
        Get
            Return Centers.Length
        End Get
    End Property

    ''' <summary>
    ''' Sums the areas of all levels before the given one. Level 0 gives 0, and LevelOffset(2) =
    ''' 16384 + 4096 = 20480.
    ''' </summary>
    Public Shared Function LevelOffset(level As Integer) As Integer
        Dim offset = 0
        For current = 0 To level - 1
            offset += (BaseSize >> current) * (BaseSize >> current)
        Next
        Return offset
    End Function

    Public Sub Validate()
        If Centers Is Nothing OrElse BoxMinimums Is Nothing OrElse BoxMaximums Is Nothing OrElse Pixels Is Nothing OrElse Distances Is Nothing Then Throw New InvalidDataException("Reflection probe data is incomplete.")
        If Count > MaximumProbes Then Throw New InvalidDataException($"A level supports at most {MaximumProbes} reflection probes. Increase Reflection probe spacing.")
        ' Pixels must hold 21824 texels per probe and Distances must hold 16384 values per probe.
        If BoxMinimums.Length <> Count OrElse BoxMaximums.Length <> Count OrElse Pixels.Length <> CLng(Count) * TexelsPerProbe OrElse Distances.Length <> CLng(Count) * BaseSize * BaseSize Then Throw New InvalidDataException("Reflection probe data has the wrong size.")
        For Each distance In Distances
            If Not Single.IsFinite(distance) OrElse distance <= 0.0F OrElse distance > MissDistance Then Throw New InvalidDataException("Reflection probe distances must be positive and finite.")
        Next
        If Not Single.IsFinite(Spacing) OrElse Spacing < 2.0F OrElse Spacing > 32.0F Then Throw New InvalidDataException("Invalid reflection probe spacing.")
        For item = 0 To Count - 1
            Dim minimum = BoxMinimums(item)
            Dim maximum = BoxMaximums(item)
            Dim center = Centers(item)
            ' Each box needs positive extent on every axis and must contain its center. Clamp
            ' changes the center only when the center lies outside the box.
            If Not Finite(minimum) OrElse Not Finite(maximum) OrElse Not Finite(center) OrElse minimum.X >= maximum.X OrElse minimum.Y >= maximum.Y OrElse minimum.Z >= maximum.Z OrElse Vector3.Clamp(center, minimum, maximum) <> center Then Throw New InvalidDataException("Reflection probe boxes must contain their capture points.")
        Next
        For Each pixel In Pixels
            ' The 60000 ceiling keeps radiance below Half's largest finite value, 65504, because
            ' Write converts each pixel to Half.
            If Not Finite(pixel) OrElse pixel.X < 0.0F OrElse pixel.Y < 0.0F OrElse pixel.Z < 0.0F OrElse pixel.X > 60000.0F OrElse pixel.Y > 60000.0F OrElse pixel.Z > 60000.0F Then Throw New InvalidDataException("Reflection probe radiance must be finite and between 0 and 60000.")
        Next
    End Sub

    Private Shared Function Finite(value As Vector3) As Boolean
        Return Single.IsFinite(value.X) AndAlso Single.IsFinite(value.Y) AndAlso Single.IsFinite(value.Z)
    End Function

    Public Sub Write(output As Stream)
        Validate()
        Using writer As New BinaryWriter(output, Encoding.UTF8, leaveOpen:=True)
            ' Header order is four marker chars, version, base size, level count, probe count and
            ' spacing. Read checks these fields in the same order.
            writer.Write("CRRP".ToCharArray())
            writer.Write(FormatVersion)
            writer.Write(BaseSize)
            writer.Write(LevelCount)
            writer.Write(Count)
            writer.Write(Spacing)
            For item = 0 To Count - 1
                ' Each probe takes nine singles: center, box minimum and box maximum.
                For Each value In {Centers(item), BoxMinimums(item), BoxMaximums(item)}
                    writer.Write(value.X)
                    writer.Write(value.Y)
                    writer.Write(value.Z)
                Next
            Next
            ' Pixels and distances are written as 16-bit Half, so Read returns rounded values.
            For Each pixel In Pixels
                writer.Write(CType(pixel.X, Half))
                writer.Write(CType(pixel.Y, Half))
                writer.Write(CType(pixel.Z, Half))
            Next
            For Each distance In Distances
                writer.Write(CType(distance, Half))
            Next
        End Using
    End Sub

    Public Function ToBytes() As Byte()
        Using output As New MemoryStream()
            Write(output)
            Return output.ToArray()
        End Using
    End Function

    Public Shared Function Read(input As Stream) As ReflectionProbeSet
        Try
            Using reader As New BinaryReader(input, Encoding.UTF8, leaveOpen:=True)
                If New String(reader.ReadChars(4)) <> "CRRP" Then Throw New InvalidDataException("Not a reflection probe file.")
                If reader.ReadInt32() <> FormatVersion OrElse reader.ReadInt32() <> BaseSize OrElse reader.ReadInt32() <> LevelCount Then Throw New InvalidDataException("Unsupported reflection probe format. Rebuild the game.")
                Dim probeCount = reader.ReadInt32()
                ' The count is bounded before any array is allocated. Zero probes gives empty
                ' arrays.
                If probeCount < 0 OrElse probeCount > MaximumProbes Then Throw New InvalidDataException("Invalid reflection probe count.")
                Dim result As New ReflectionProbeSet With {.Spacing = reader.ReadSingle(), .Centers = New Vector3(probeCount - 1) {}, .BoxMinimums = New Vector3(probeCount - 1) {}, .BoxMaximums = New Vector3(probeCount - 1) {}}
                Dim readVector = Function() New Vector3(reader.ReadSingle(), reader.ReadSingle(), reader.ReadSingle())
                For item = 0 To probeCount - 1
                    result.Centers(item) = readVector()
                    result.BoxMinimums(item) = readVector()
                    result.BoxMaximums(item) = readVector()
                Next
                ' Array sizes come from the count. A short stream raises EndOfStreamException,
                ' which is rethrown below as InvalidDataException.
                Dim texels(probeCount * TexelsPerProbe - 1) As Vector3
                For index = 0 To texels.Length - 1
                    texels(index) = New Vector3(CSng(reader.ReadHalf()), CSng(reader.ReadHalf()), CSng(reader.ReadHalf()))
                Next
                Dim distanceValues(probeCount * BaseSize * BaseSize - 1) As Single
                For index = 0 To distanceValues.Length - 1
                    distanceValues(index) = CSng(reader.ReadHalf())
                Next
                result.Pixels = texels
                result.Distances = distanceValues
                ' The range checks run on the Half-rounded values, after the whole file is
                ' decoded.
                result.Validate()
                Return result
            End Using
        Catch ex As EndOfStreamException
            Throw New InvalidDataException("Truncated reflection probe file.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Octahedral mapping with Y as the pole. The direction is scaled to unit L1 length, the upper
    ''' hemisphere fills the inner diamond and the lower hemisphere folds into the corners, giving
    ''' output in 0..1. Up (0,1,0) maps to (0.5,0.5) and down (0,-1,0) maps to (1,1).
    ''' </summary>
    Public Shared Function Encode(direction As Vector3) As Vector2
        Dim octahedral = direction / (Math.Abs(direction.X) + Math.Abs(direction.Y) + Math.Abs(direction.Z))
        Dim result = New Vector2(octahedral.X, octahedral.Z)
        If octahedral.Y < 0.0F Then result = New Vector2((1.0F - Math.Abs(result.Y)) * SignNotZero(result.X), (1.0F - Math.Abs(result.X)) * SignNotZero(result.Y))
        Return result * 0.5F + New Vector2(0.5F, 0.5F)
    End Function

    Public Shared Function Decode(uv As Vector2) As Vector3
        Dim value = uv * 2.0F - Vector2.One
        Dim result = New Vector3(value.X, 1.0F - Math.Abs(value.X) - Math.Abs(value.Y), value.Y)
        ' Undoes the lower-hemisphere fold, so Decode(Encode(d)) returns d normalised, for example
        ' (1,1) back to (0,-1,0).
        If result.Y < 0.0F Then result = New Vector3((1.0F - Math.Abs(value.Y)) * SignNotZero(value.X), result.Y, (1.0F - Math.Abs(value.X)) * SignNotZero(value.Y))
        Return Vector3.Normalize(result)
    End Function

    Private Shared Function SignNotZero(value As Single) As Single
        ' Zero counts as positive, so points on an axis fold to one definite side.
        Return If(value >= 0.0F, 1.0F, -1.0F)
    End Function

    Public Function Sample(probe As Integer, direction As Vector3, level As Integer) As Vector3
        ' Level 1 of probe 2 starts at 2 × 21824 + 16384 = 60032 and has side 64.
        Return SampleLevel(Pixels, probe * TexelsPerProbe + LevelOffset(level), BaseSize >> level, direction)
    End Function

    Friend Shared Function SampleLevel(source() As Vector3, start As Integer, size As Integer, direction As Vector3) As Vector3
        ' Subtracting 0.5 places texel centers on whole numbers. With size 8 and u = 0.5, the
        ' coordinate is 3.5, which blends texels 3 and 4 equally.
        Dim coordinate = Encode(direction) * size - New Vector2(0.5F, 0.5F)
        Dim left = CInt(Math.Floor(coordinate.X))
        Dim top = CInt(Math.Floor(coordinate.Y))
        Dim fractionX = coordinate.X - left
        Dim fractionY = coordinate.Y - top
        ' Neighbours beyond an edge clamp to the border texel instead of wrapping around the
        ' square.
        Dim texel = Function(x As Integer, y As Integer) source(start + Math.Clamp(y, 0, size - 1) * size + Math.Clamp(x, 0, size - 1))
        Return Vector3.Lerp(Vector3.Lerp(texel(left, top), texel(left + 1, top), fractionX), Vector3.Lerp(texel(left, top + 1), texel(left + 1, top + 1), fractionX), fractionY)
    End Function

    ''' <summary>GPU headers are center.xyz,invSpacing2; boxMin.xyz,0; boxMax.xyz,0; firstPixel,size,levels,0.</summary>
    Public Function GpuHeaders() As Vector4()
        ' Each probe takes four Vector4 entries. With no probes, one zeroed block is still
        ' returned, so the buffer is not empty.
        Dim headers(Math.Max(1, Count) * 4 - 1) As Vector4
        For item = 0 To Count - 1
            ' W holds 1/Spacing²; a spacing of 6 gives 1/36.
            headers(item * 4) = New Vector4(Centers(item), 1.0F / (Spacing * Spacing))
            headers(item * 4 + 1) = New Vector4(BoxMinimums(item), 0.0F)
            headers(item * 4 + 2) = New Vector4(BoxMaximums(item), 0.0F)
            ' firstPixel is the probe's start index in GpuPixels; for example, probe 3 starts at 3
            ' × 21824 = 65472.
            headers(item * 4 + 3) = New Vector4(item * TexelsPerProbe, BaseSize, LevelCount, 0.0F)
        Next
        Return headers
    End Function

    Public Function GpuPixels() As Vector4()
        ' The array has at least one element even when Pixels is empty.
        Dim result(Math.Max(1, Pixels.Length) - 1) As Vector4
        Dim distanceTexels = 16384 ' 128²: distances travel in the alpha of the largest level.
        For index = 0 To Pixels.Length - 1
            Dim probe = index \ TexelsPerProbe
            Dim texel = index Mod TexelsPerProbe
            ' Texels below level 0 get 1 in W. Index 21829 is probe 1, texel 5, and reads
            ' Distances(16389).
            result(index) = New Vector4(Pixels(index), If(texel < distanceTexels, Distances(probe * distanceTexels + texel), 1.0F))
        Next
        Return result
    End Function
End Class
End Namespace
