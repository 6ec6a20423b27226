' Loads a Radiance RGBE panorama into a radiance map for environment lighting, and keeps the last
' parsed map keyed by a SHA-256 of the file bytes. Read buffers the stream, checks the text header
' and the run-length scanlines, decodes with StbImageSharp, range-checks the floats and
' box-averages them to at most 1024×512 before the private constructor runs. The constructor
' projects that base image onto nine spherical harmonic coefficients for diffuse lighting. It then
' appends five smaller prefiltered levels after the base image in one Pixels array, described by
' Levels. Sample and Diffuse read those results afterwards, and both take a yaw in degrees.
Imports System.IO
Imports System.Numerics
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports StbImageSharp

Namespace Rendering.Lighting

''' <summary>A fixed equirectangular HDR radiance panorama and its diffuse SH irradiance.</summary>
Public NotInheritable Class EnvironmentMap
    Public ReadOnly Property Width As Integer
    Public ReadOnly Property Height As Integer
    ''' <summary>
    ''' Base image in row-major order (Width × Height), followed by each prefiltered level in turn;
    ''' W is always 1.
    ''' </summary>
    Public ReadOnly Property Pixels As Vector4()
    ''' <summary>
    ''' Each entry is (offset into Pixels in texels, level width, level height, roughness); entry 0
    ''' describes the base image at offset 0 with roughness 0.
    ''' </summary>
    Public ReadOnly Property Levels As Vector4()
    ''' <summary>
    ''' Nine real spherical harmonic coefficients for bands 0 to 2, already convolved with a cosine
    ''' lobe and divided by π, so Diffuse yields reflected radiance for a white surface rather than
    ''' irradiance.
    ''' </summary>
    Public ReadOnly Property DiffuseCoefficients As Vector3()

    Private Sub New(widthValue As Integer, heightValue As Integer, pixelsValue As Vector4())
        Width = widthValue : Height = heightValue
        Dim coefficients = New Vector3(8) {}
        For y = 0 To Height - 1
            ' Exact solid angle of one texel in row y: the latitude band between polar angles πy/H
            ' and π(y+1)/H, split into Width parts. For an 8×4 map, row 0 gives 2π/8 × (1 − cos
            ' 45°) ≈ 0.785 × 0.293 ≈ 0.23 sr, and all rows together sum to 4π.
            Dim solidAngle = CSng(2.0 * Math.PI / Width * (Math.Cos(Math.PI * y / Height) - Math.Cos(Math.PI * (y + 1) / Height)))
            For x = 0 To Width - 1
                Dim b = BasisAt(DirectionAt(x, y, Width, Height))
                Dim color = pixelsValue(y * Width + x)
                Dim radiance = New Vector3(color.X, color.Y, color.Z)
                For i = 0 To 8
                    ' The band weights 1, 2/3 and 1/4 apply the cosine convolution to basis 0,
                    ' bases 1–3 and bases 4–8 respectively.
                    coefficients(i) += radiance * (b(i) * solidAngle * If(i = 0, 1.0F, If(i < 4, 2.0F / 3.0F, 1.0F / 4.0F)))
                Next
            Next
        Next
        _DiffuseCoefficients = coefficients
        Dim pixelList As New List(Of Vector4)(pixelsValue)
        Dim levelList As New List(Of Vector4) From {New Vector4(0.0F, Width, Height, 0.0F)}
        For level = 1 To 5
            ' Levels start at most 128 wide and halve at each step, with a floor of 4: a 1024-wide
            ' source gives 128, 64, 32, 16, 8, while an 8-wide source gives 8, 4, 4, 4, 4.
            Dim levelWidth = Math.Max(4, Math.Min(128, Width) >> (level - 1))
            Dim levelHeight = levelWidth \ 2
            ' Higher levels project rougher reflection lobes.
            Dim roughness = level / 5.0F
            ' The offset is taken before this level's buffer is appended, so it points at the
            ' level's first texel.
            levelList.Add(New Vector4(pixelList.Count, levelWidth, levelHeight, roughness))
            Dim buffer = New Vector4(levelWidth * levelHeight - 1) {}
            ' Rows run in parallel; each row writes only its own slice of buffer and reads only
            ' the base pixels, so rows share no written state.
            Parallel.For(0, levelHeight,
                Sub(y)
                    For x = 0 To levelWidth - 1
                        Dim normal = DirectionAt(x, y, levelWidth, levelHeight)
                        ' The helper axis switches to UnitX near the poles, where the cross
                        ' product with UnitY would vanish.
                        Dim tangent = Vector3.Normalize(Vector3.Cross(If(Math.Abs(normal.Y) < 0.99F, Vector3.UnitY, Vector3.UnitX), normal))
                        Dim bitangent = Vector3.Cross(normal, tangent)
                        Dim radiance = Vector3.Zero
                        Dim weight = 0.0F
                        For sampleIndex = 0 To 127
                            ' Stratified u values and a fixed angular step per sample give the
                            ' same 128 directions on every run, so the output is deterministic.
                            Dim u = (sampleIndex + 0.5F) / 128.0F
                            Dim phi = sampleIndex * 2.39996323F
                            Dim alpha = roughness * roughness
                            ' GGX inverse CDF with alpha = roughness²: u near 0 gives a half
                            ' vector along the normal. At roughness 1, alpha is 1 and cosTheta
                            ' reduces to sqrt(1 − u).
                            Dim cosTheta = MathF.Sqrt((1.0F - u) / (1.0F + (alpha * alpha - 1.0F) * u))
                            Dim sinTheta = MathF.Sqrt(Math.Max(0.0F, 1.0F - cosTheta * cosTheta))
                            Dim localHalf = tangent * (sinTheta * MathF.Cos(phi)) + bitangent * (sinTheta * MathF.Sin(phi)) + normal * cosTheta
                            ' Takes the view direction as equal to the normal and reflects it
                            ' about the half vector; samples that land below the horizon get zero
                            ' weight and are skipped.
                            Dim direction = 2.0F * Vector3.Dot(normal, localHalf) * localHalf - normal
                            Dim sampleWeight = Math.Max(0.0F, Vector3.Dot(normal, direction))
                            If sampleWeight > 0.0F Then
                                radiance += SamplePixels(pixelsValue, Width, Height, direction) * sampleWeight
                                weight += sampleWeight
                            End If
                        Next
                        ' Normalises by the summed N·L weights; the tiny floor keeps the result
                        ' black, rather than dividing by zero, if every sample was rejected.
                        buffer(y * levelWidth + x) = New Vector4(radiance / Math.Max(weight, 0.00001F), 1.0F)
                    Next
                End Sub)
            pixelList.AddRange(buffer)
        Next
        _Pixels = pixelList.ToArray() : _Levels = levelList.ToArray()
    End Sub


    ''' <summary>
    ''' Walks the pixel data after the header without decoding it, so malformed run-length data is
    ''' rejected before StbImageSharp sees it; Position is left past the checked bytes.
    ''' </summary>
    Private Shared Sub ValidatePixelData(bytes As MemoryStream, width As Integer, height As Integer)
        Dim pixelPosition = bytes.Position
        If bytes.Length - pixelPosition < 4 Then Throw New InvalidDataException("Truncated Radiance HDR pixels.")
        Dim c0 = bytes.ReadByte(), c1 = bytes.ReadByte(), c2 = bytes.ReadByte()
        bytes.ReadByte()
        ' Only data beginning 2, 2 with a clear high bit in the third byte uses the run-length
        ' layout; anything else is checked as flat 4-byte pixels needing width × height × 4 bytes.
        If c0 <> 2 OrElse c1 <> 2 OrElse (c2 And &H80) <> 0 Then
            If bytes.Length - pixelPosition < CLng(width) * height * 4 Then Throw New InvalidDataException("Truncated Radiance HDR pixels.")
            Return
        End If

        bytes.Position = pixelPosition
        For y = 0 To height - 1
            ' Each scanline starts with 2, 2 and the width as a big-endian 16-bit value. ReadByte
            ' returns −1 at end of stream, which fails these comparisons and the run checks below.
            If bytes.ReadByte() <> 2 OrElse bytes.ReadByte() <> 2 OrElse bytes.ReadByte() <> width >> 8 OrElse bytes.ReadByte() <> (width And 255) Then Throw New InvalidDataException("Invalid HDR scanline header.")
            For channel = 0 To 3
                Dim x = 0
                While x < width
                    Dim code = bytes.ReadByte()
                    ' A code above 128 is a run of code − 128 copies of one byte; otherwise it is
                    ' a literal of code bytes. For example, code 130 covers 2 pixels but consumes
                    ' 1 byte, and code 0 is rejected.
                    Dim count = If(code > 128, code - 128, code)
                    If count <= 0 OrElse x + count > width Then Throw New InvalidDataException("Invalid HDR scanline run.")
                    Dim bytesRead = If(code > 128, 1, count)
                    If bytes.Length - bytes.Position < bytesRead Then Throw New InvalidDataException("Truncated HDR scanline.")
                    bytes.Position += bytesRead
                    x += count
                End While
            Next
        Next
    End Sub

    Public Shared Function Read(stream As Stream) As EnvironmentMap
        Using bytes As New MemoryStream()
            Dim chunk = New Byte(8191) {}
            Dim bytesRead As Integer
            Do
                bytesRead = stream.Read(chunk, 0, chunk.Length)
                ' The limit is checked before each write, so the buffer never exceeds 64 MiB.
                If bytes.Length + bytesRead > 64L * 1024 * 1024 Then Throw New InvalidDataException("HDR environment exceeds 64 MiB.")
                bytes.Write(chunk, 0, bytesRead)
            Loop While bytesRead > 0
            bytes.Position = 0
            Dim headerText As New StringBuilder(), resolutionLine = ""
            While True
                Dim value = bytes.ReadByte()
                If value < 0 OrElse headerText.Length >= 16 * 1024 Then Throw New InvalidDataException("Invalid Radiance HDR header.")
                If value = AscW(vbLf) Then
                    ' The line just finished is the last segment before its newline is appended.
                    ' Scanning stops at the first line starting with -Y, leaving Position at the
                    ' first pixel byte.
                    resolutionLine = headerText.ToString().Split(vbLf).Last().Trim()
                    headerText.Append(vbLf)
                    If resolutionLine.StartsWith("-Y ", StringComparison.Ordinal) Then Exit While
                Else
                    headerText.Append(ChrW(value))
                End If
            End While
            Dim match = Regex.Match(resolutionLine, "^-Y ([0-9]+) \+X ([0-9]+)$")
            Dim sourceWidth As Integer, sourceHeight As Integer
            ' Only top-down, left-to-right files with twice as many columns as rows pass; "-Y 512
            ' +X 1024" gives width 1024 (group 2) and height 512 (group 1).
            If Not headerText.ToString().StartsWith("#?", StringComparison.Ordinal) _
                OrElse Not headerText.ToString().Contains("FORMAT=32-bit_rle_rgbe") OrElse Not match.Success _
                OrElse Not Integer.TryParse(match.Groups(2).Value, sourceWidth) OrElse Not Integer.TryParse(match.Groups(1).Value, sourceHeight) _
                OrElse sourceWidth < 8 OrElse sourceHeight < 4 OrElse sourceWidth > 4096 OrElse sourceHeight > 2048 OrElse sourceWidth <> sourceHeight * 2 Then
                Throw New InvalidDataException("Use a 2:1 Radiance RGBE panorama, -Y/+X orientation, from 8×4 to 4096×2048.")
            End If
            ValidatePixelData(bytes, sourceWidth, sourceHeight)
            ' The decoder parses the header itself, so the whole file is rewound.
            bytes.Position = 0

            Dim decoded As ImageResultFloat
            Try
                decoded = ImageResultFloat.FromStream(bytes, ColorComponents.RedGreenBlue)
            Catch ex As Exception
                Throw New InvalidDataException("Invalid Radiance HDR pixels: " & ex.Message, ex)
            End Try
            If decoded.Width <> sourceWidth OrElse decoded.Height <> sourceHeight OrElse decoded.Data.Any(Function(value) Not Single.IsFinite(value) OrElse value < 0.0F OrElse value > 60000.0F) Then Throw New InvalidDataException("HDR radiance must be finite and between 0 and 60000.")
            ' Average original texels into a bounded deterministic render pyramid.
            Dim targetWidth = Math.Min(1024, sourceWidth), targetHeight = targetWidth \ 2
            Dim pixels = New Vector4(targetWidth * targetHeight - 1) {}, counts = New Single(targetWidth * targetHeight - 1) {}
            For y = 0 To sourceHeight - 1
                For x = 0 To sourceWidth - 1
                    ' Integer scaling maps each source texel to exactly one target (\ binds after
                    ' *). Because the target is never larger than the source, every target
                    ' receives at least one texel. A 4096×2048 source puts 16 texels into each
                    ' cell of the 1024×512 target.
                    Dim target = (y * targetHeight \ sourceHeight) * targetWidth + x * targetWidth \ sourceWidth, sourceOffset = (y * sourceWidth + x) * 3
                    pixels(target) += New Vector4(decoded.Data(sourceOffset), decoded.Data(sourceOffset + 1), decoded.Data(sourceOffset + 2), 0.0F)
                    counts(target) += 1.0F
                Next
            Next
            ' Dividing by the counts gives the box average; W is set afterwards because the sums
            ' carried 0.
            For i = 0 To pixels.Length - 1 : pixels(i) /= counts(i) : pixels(i).W = 1.0F : Next
            Return New EnvironmentMap(targetWidth, targetHeight, pixels)
        End Using
    End Function

    ''' <summary>
    ''' Bilinear lookup in the base level only, after rotating the direction by the yaw.
    ''' </summary>
    Public Function Sample(direction As Vector3, Optional yaw As Single = 0.0F) As Vector3
        Return SamplePixels(Pixels, Width, Height, Rotate(direction, yaw))
    End Function

    ''' <summary>
    ''' Evaluates the nine-term expansion at the rotated normal; negative results from ringing are
    ''' clamped to zero.
    ''' </summary>
    Public Function Diffuse(normal As Vector3, Optional yaw As Single = 0.0F) As Vector3
        Dim b = BasisAt(Rotate(normal, yaw)), radiance As Vector3
        For i = 0 To 8 : radiance += DiffuseCoefficients(i) * b(i) : Next
        Return Vector3.Max(Vector3.Zero, radiance)
    End Function

    Private Shared Function Rotate(direction As Vector3, yaw As Single) As Vector3
        ' The query is rotated by −yaw about Y, so the panorama appears turned by +yaw degrees.
        Return Vector3.TransformNormal(direction, Matrix4x4.CreateRotationY(-yaw * MathF.PI / 180.0F))
    End Function

    Private Shared Function DirectionAt(x As Integer, y As Integer, width As Integer, height As Integer) As Vector3
        ' Texel centres map row 0 toward +Y and the middle column to +Z; phi runs from −π to π
        ' across a row.
        Dim theta = (y + 0.5F) / height * MathF.PI, phi = ((x + 0.5F) / width - 0.5F) * 2.0F * MathF.PI
        Return New Vector3(MathF.Sin(theta) * MathF.Sin(phi), MathF.Cos(theta), MathF.Sin(theta) * MathF.Cos(phi))
    End Function

    Private Shared Function BasisAt(n As Vector3) As Single()
        ' Real spherical harmonics for bands 0 to 2 with Y as the polar axis; this order must
        ' match DiffuseCoefficients.
        Return {0.2820948F, 0.4886025F * n.X, 0.4886025F * n.Y, 0.4886025F * n.Z, 1.092548F * n.X * n.Y, 1.092548F * n.Y * n.Z, 0.3153916F * (3.0F * n.Y * n.Y - 1.0F), 1.092548F * n.X * n.Z, 0.5462742F * (n.X * n.X - n.Z * n.Z)}
    End Function

    Private Shared Function SamplePixels(pixels As Vector4(), width As Integer, height As Integer, direction As Vector3) As Vector3
        ' Inverse of DirectionAt, including the half-texel shift: direction (0, 0, 1) on an 8×4
        ' map gives fx = 3.5 and fy = 1.5, blending columns 3–4 and rows 1–2 equally.
        Dim fx = (MathF.Atan2(direction.X, direction.Z) / (2.0F * MathF.PI) + 0.5F) * width - 0.5F
        Dim fy = MathF.Acos(Math.Clamp(direction.Y, -1.0F, 1.0F)) / MathF.PI * height - 0.5F
        Dim x0 = CInt(MathF.Floor(fx)), y0 = CInt(MathF.Floor(fy)), tx = fx - x0, ty = fy - y0
        ' Columns wrap across the seam, including negative x0; rows clamp at the poles.
        Dim sx = ((x0 Mod width) + width) Mod width, sx1 = (sx + 1) Mod width, sy = Math.Clamp(y0, 0, height - 1), sy1 = Math.Clamp(y0 + 1, 0, height - 1)
        Dim top = Vector4.Lerp(pixels(sy * width + sx), pixels(sy * width + sx1), tx)
        Dim bottom = Vector4.Lerp(pixels(sy1 * width + sx), pixels(sy1 * width + sx1), tx)
        Dim value = Vector4.Lerp(top, bottom, ty)
        Return New Vector3(value.X, value.Y, value.Z)
    End Function

End Class

''' <summary>Caches whole-file HDR parsing for the effective-environment revision.</summary>
Public NotInheritable Class EnvironmentMapCache
    ''' <summary>
    ''' Both values are replaced together, and only after Read succeeds, so a failed load keeps the
    ''' previous pair.
    ''' </summary>
    Private _hash As Byte(), _map As EnvironmentMap

    Public Function Load(vfs As TaldaNex.Engine.Core.VFS.IVirtualFileSystem, path As String) As EnvironmentMap
        ' No path means no environment; it returns Nothing rather than throwing.
        If String.IsNullOrEmpty(path) Then Return Nothing
        Try
            Using stream = vfs.OpenRead(path), bytes As New MemoryStream()
                Dim buffer = New Byte(8191) {}, read As Integer
                Do
                    read = stream.Read(buffer, 0, buffer.Length)
                    If bytes.Length + read > 64L * 1024 * 1024 Then Throw New InvalidDataException("HDR environment exceeds 64 MiB.")
                    bytes.Write(buffer, 0, read)
                Loop While read > 0
                ' GetBuffer can be longer than the written data, so only Length bytes are hashed.
                Dim hash = SHA256.HashData(bytes.GetBuffer().AsSpan(0, CInt(bytes.Length)))
                ' Identical content returns the same map instance without reparsing, even when it
                ' comes from another path.
                If _hash IsNot Nothing AndAlso hash.SequenceEqual(_hash) Then Return _map
                bytes.Position = 0
                Dim parsed = EnvironmentMap.Read(bytes)
                _hash = hash : _map = parsed
                Return parsed
            End Using
        Catch ex As Exception
            ' Every failure, including the size cap, is rewrapped with the path.
            Throw New InvalidDataException($"Environment '{path}': {ex.Message}", ex)
        End Try
    End Function
End Class
End Namespace
