' Encodes a synthetic 37×21 RGBA image to KTX2 with every Ktx2Encoding value, with and without
' Zstd supercompression. Parsing the bytes must give back the same header, mip payloads and writer
' metadata. Re-serializing must be byte-identical, and decoding the top mip must stay within a
' per-encoding error bound. A valid BC7 file is then corrupted in targeted ways, and Parse must
' reject each one with an InvalidDataException naming the problem.
Imports TaldaNex.Engine.Core.Assets

Friend Module TextureChecks
    Public Sub Run()
        Dim width = 37, height = 21
        ' Four bytes per pixel, in row-major RGBA order.
        Dim pixels(width * height * 4 - 1) As Byte
        For row = 0 To height - 1
            For column = 0 To width - 1
                Dim index = (row * width + column) * 4
                ' Red ramps across columns and green down rows; for example, column 18 gives
                ' 18*255\36 = 127 and the last column gives 255. Alpha alternates 255 and 128 in a
                ' checkerboard.
                pixels(index) = CByte(column * 255 \ (width - 1))
                pixels(index + 1) = CByte(row * 255 \ (height - 1))
                pixels(index + 2) = &H60
                pixels(index + 3) = CByte(If((column + row) Mod 2 = 0, 255, 128))
            Next
        Next

        For Each encoding In [Enum].GetValues(Of Ktx2Encoding)()
            For Each zstd In {False, True}
                Dim texture = Ktx2Texture.Encode(
                    pixels, width, height, New Ktx2EncodeOptions With {
                        .Encoding = encoding,
                        .Zstd = zstd,
                        .Quality = BCnEncoder.Encoder.CompressionQuality.Fast})
                ' A 37×21 image halves to 18×10, 9×5, 4×2, 2×1 and 1×1, giving six levels.
                Require(texture.Levels.Count = 6, $"{encoding} mip count {texture.Levels.Count}")
                Dim bytes = texture.ToBytes()
                Dim parsed = Ktx2Texture.Parse(bytes)
                Require(parsed.Encoding = encoding AndAlso parsed.Width = width AndAlso
                        parsed.Height = height AndAlso parsed.Levels.Count = 6,
                        $"{encoding} header roundtrip")
                ' In KTX2, supercompression scheme 2 is Zstandard and 0 is none.
                Require(parsed.Supercompression = If(zstd, 2, 0), $"{encoding} supercompression")
                For level = 0 To 5
                    Require(parsed.Levels(level).SequenceEqual(texture.Levels(level)),
                            $"{encoding} level {level} payload")
                Next
                Require(parsed.Metadata("KTXwriter").StartsWith("TaldaNex"), "writer metadata")
                ' Parsing and writing again must reproduce the exact bytes, so output depends only
                ' on the texture content.
                Require(Ktx2Texture.Parse(parsed.ToBytes()).ToBytes().SequenceEqual(bytes),
                        $"{encoding} deterministic bytes")
                Dim decoded = parsed.DecodeLevelRgba(0)
                Dim maxError = 0
                ' Only channels the encoding keeps are compared: BC5 keeps red and green, BC1 is
                ' checked without alpha, and the rest keep all four. RGBA8 must be lossless, while
                ' block formats may drift by up to 80.
                Dim channels = If(encoding = Ktx2Encoding.Bc5, 2,
                                  If(encoding = Ktx2Encoding.Bc1, 3, 4))
                For index = 0 To decoded.Length - 1
                    If index Mod 4 >= channels Then Continue For
                    maxError = Math.Max(maxError, Math.Abs(CInt(decoded(index)) - pixels(index)))
                Next
                Require(maxError <= If(encoding = Ktx2Encoding.Rgba8, 0, 80),
                        $"{encoding} decode error {maxError}")
            Next
        Next

        Dim valid = Ktx2Texture.Encode(
            pixels, width, height, New Ktx2EncodeOptions With {
                .Encoding = Ktx2Encoding.Bc7,
                .Quality = BCnEncoder.Encoder.CompressionQuality.Fast}).ToBytes()

        ' Sixty bytes is shorter than the 80-byte fixed KTX2 header.
        ExpectFailure(Function() Ktx2Texture.Parse(valid.Take(60).ToArray()), "too small")
        Dim badIdentifier = CType(valid.Clone(), Byte())
        badIdentifier(1) = 0
        ExpectFailure(Function() Ktx2Texture.Parse(badIdentifier), "identifier")
        Dim basis = CType(valid.Clone(), Byte())
        ' Offset 44 is the header's supercompression scheme field, and 1 there means BasisLZ.
        BitConverter.GetBytes(1).CopyTo(basis, 44)
        ExpectFailure(Function() Ktx2Texture.Parse(basis), "Basis")
        Dim truncated = valid.Take(valid.Length - 16).ToArray()
        ' Dropping the last 16 bytes leaves a level's byte range pointing past the end of the
        ' file.
        ExpectFailure(Function() Ktx2Texture.Parse(truncated), "outside")
        Dim unknownFormat = CType(valid.Clone(), Byte())
        ' Offset 12 holds vkFormat, and 999 matches no format the parser accepts.
        BitConverter.GetBytes(999).CopyTo(unknownFormat, 12)
        ExpectFailure(Function() Ktx2Texture.Parse(unknownFormat), "vkFormat")
        Console.WriteLine("Texture checks: OK (KTX2 RGBA8/BC1/BC3/BC5/BC7, Zstd, mips, corruption)")
    End Sub

    ''' <summary>
    ''' Passes only when the action throws InvalidDataException whose message contains the fragment;
    ''' other exceptions propagate, and returning normally fails the check.
    ''' </summary>
    Private Sub ExpectFailure(action As Func(Of Object), fragment As String)
        Try
            action()
        Catch ex As IO.InvalidDataException When ex.Message.Contains(fragment, StringComparison.OrdinalIgnoreCase)
            Exit Sub
        End Try
        Throw New Exception($"Expected KTX2 failure containing '{fragment}'.")
    End Sub

    Private Sub Require(condition As Boolean, message As String)
        If Not condition Then Throw New Exception("Texture check failed: " & message)
    End Sub
End Module
