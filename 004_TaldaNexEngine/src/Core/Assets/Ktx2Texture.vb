Imports System.IO
Imports System.Threading
Imports BCnEncoder.Decoder
Imports BCnEncoder.Encoder
Imports BCnEncoder.Shared
Imports ZstdSharp

Namespace Core.Assets
    ''' <summary>GPU texture encodings supported by the TaldaNex KTX2 format.</summary>
    Public Enum Ktx2Encoding
        ''' <summary>Uncompressed 8 bit per channel RGBA.</summary>
        Rgba8
        ''' <summary>BC1 (DXT1 style colour, 4 bpp). For colour maps without alpha.</summary>
        Bc1
        ''' <summary>BC3 (DXT5 style colour+alpha, 8 bpp). For colour maps with alpha.</summary>
        Bc3
        ''' <summary>BC5 two channel RGTC. Used for tangent space normal maps.</summary>
        Bc5
        ''' <summary>BC7 high quality colour, 1 byte per texel. For mixed content.</summary>
        Bc7
    End Enum

    ''' <summary>Encode options for <see cref="Ktx2Texture.Encode"/>.</summary>
    Public Class Ktx2EncodeOptions
        ''' <summary>
        ''' Encoding defaults to BC7. Srgb is ignored for Bc5 because VkFormatFor has no sRGB BC5
        ''' value. GenerateMipmaps builds the chain with the box filter for Rgba8 and with the BCn
        ''' encoder for the other encodings.
        ''' </summary>
        Public Property Encoding As Ktx2Encoding = Ktx2Encoding.Bc7
        Public Property Srgb As Boolean = False
        Public Property GenerateMipmaps As Boolean = True

        ''' <summary>Per block compressor quality, passed to the BCn encoder.</summary>
        Public Property Quality As CompressionQuality = CompressionQuality.Balanced

        ''' <summary>
        ''' Zstd compress each mip level (supercompression scheme 2).
        ''' </summary>
        Public Property Zstd As Boolean = False
    End Class

    ''' <summary>
    ''' Minimal KTX2 reader, writer and encoder for TaldaNex's content pipeline.
    ''' Implements the subset of Khronos KTX2 used by asset caching and editor preview:
    ''' a single 2D texture holding RGBA8 or BC1/BC3/BC5/BC7 data, optionally with a
    ''' complete mip chain, optionally zstd compressed per level, with a
    ''' DataFormatDescriptor and UTF-8 key/value metadata.
    ''' Basis Universal textures are rejected with a clear error message because there is
    ''' no runtime Basis transcoder. Re-encode them to BCn with <see cref="Encode"/>.
    ''' </summary>
    Public NotInheritable Class Ktx2Texture
        ''' <summary>
        ''' These scheme ids are written to and read from the header's supercompression field.
        ''' BasisLz is only recognised so that Parse can reject it with a specific message.
        ''' </summary>
        Public Const SupercompressionNone As Integer = 0
        Public Const SupercompressionBasisLz As Integer = 1
        Public Const SupercompressionZstd As Integer = 2

        ''' <summary>Largest supported width or height.</summary>
        Public Const MaxDimension As Integer = 16384

        ''' <summary>
        ''' Twelve byte signature that ToBytes writes first and Parse requires at the start of the
        ''' data.
        ''' </summary>
        Private Shared ReadOnly Identifier() As Byte =
            {&HAB, &H4B, &H54, &H58, &H20, &H32, &H30, &HBB, &HD, &HA, &H1A, &HA}

        ''' <summary>
        ''' Ordinal key comparison keeps metadata keys case sensitive and consistent with the
        ''' ordinal order BuildKvd uses when writing them.
        ''' </summary>
        Public Sub New()
            Levels = New List(Of Byte())()
            Metadata = New Dictionary(Of String, String)(StringComparer.Ordinal)
        End Sub

        ''' <summary>Raw VkFormat value of the texture.</summary>
        Public Property VkFormat As Integer

        ''' <summary>
        ''' Level 0 size in pixels. Validate and Parse accept only 1 to MaxDimension, and every mip
        ''' size is derived from these by halving.
        ''' </summary>
        Public Property Width As Integer

        Public Property Height As Integer

        ''' <summary>Supercompression scheme of the stored level data. <see cref="SupercompressionNone"/> or <see cref="SupercompressionZstd"/>.</summary>
        Public Property Supercompression As Integer

        ''' <summary>Mip level payloads, level 0 first. Level count must be 1..log2(max(Width,Height))+1.</summary>
        Public ReadOnly Property Levels As List(Of Byte())

        ''' <summary>KeyValueData entries embedded in the file.</summary>
        Public ReadOnly Property Metadata As Dictionary(Of String, String)

        ''' <summary>GPU encoding of the texture, derived from <see cref="VkFormat"/>.</summary>
        Public ReadOnly Property Encoding As Ktx2Encoding
            Get
                ' Throws InvalidDataException for any VkFormat outside the ten handled values, so
                ' Validate, DxgiFormat and DecodeLevelRgba all fail the same way on an unsupported
                ' format.
                Return EncodingFromVk(VkFormat)
            End Get
        End Property

        ''' <summary>True when the texture is an sRGB format variant.</summary>
        Public ReadOnly Property IsSrgb As Boolean
            Get
                ' These are the sRGB members of the pairs in VkFormatFor. Because BC5 has no sRGB
                ' value, it always reports False.
                Return VkFormat = 43 OrElse VkFormat = 132 OrElse VkFormat = 138 OrElse VkFormat = 146
            End Get
        End Property

        ''' <summary>DXGI_FORMAT value matching this texture.</summary>
        Public ReadOnly Property DxgiFormat As Integer
            Get
                Select Case Encoding
                    Case Ktx2Encoding.Rgba8 : Return If(IsSrgb, 29, 28)
                    Case Ktx2Encoding.Bc1 : Return If(IsSrgb, 72, 71)
                    Case Ktx2Encoding.Bc3 : Return If(IsSrgb, 78, 77)
                    Case Ktx2Encoding.Bc5 : Return 83
                    ' Case Else covers Bc7. Bc5 has a single value because it has no sRGB variant.
                    Case Else : Return If(IsSrgb, 99, 98)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Inverse of EncodingFromVk. Each encoding maps to a linear and an sRGB value, except Bc5,
        ''' which returns 141 whatever srgb is.
        ''' </summary>
        Public Shared Function VkFormatFor(encoding As Ktx2Encoding, srgb As Boolean) As Integer
            Select Case encoding
                Case Ktx2Encoding.Rgba8 : Return If(srgb, 43, 37)
                Case Ktx2Encoding.Bc1 : Return If(srgb, 132, 131)
                Case Ktx2Encoding.Bc3 : Return If(srgb, 138, 137)
                Case Ktx2Encoding.Bc5 : Return 141
                Case Ktx2Encoding.Bc7 : Return If(srgb, 146, 145)
                Case Else : Throw New ArgumentOutOfRangeException(NameOf(encoding))
            End Select
        End Function

        Private Shared Function EncodingFromVk(vk As Integer) As Ktx2Encoding
            Select Case vk
                Case 37, 43 : Return Ktx2Encoding.Rgba8
                Case 131, 132 : Return Ktx2Encoding.Bc1
                Case 137, 138 : Return Ktx2Encoding.Bc3
                Case 141 : Return Ktx2Encoding.Bc5
                Case 145, 146 : Return Ktx2Encoding.Bc7
                Case Else : Throw New InvalidDataException(
                    $"KTX2 vkFormat {vk} is not supported (supported: RGBA8, BC1, BC3, BC5, BC7).")
            End Select
        End Function

        ''' <summary>
        ''' Bytes per block: RGBA8 counts a 1x1 block of 4 bytes, BC1 packs a 4x4 block into 8
        ''' bytes, and BC3, BC5 and BC7 pack it into 16.
        ''' </summary>
        Private Shared Function BlockBytes(enc As Ktx2Encoding) As Integer
            Select Case enc
                Case Ktx2Encoding.Rgba8 : Return 4
                Case Ktx2Encoding.Bc1 : Return 8
                Case Else : Return 16
            End Select
        End Function

        Private Shared Function BlockDim(enc As Ktx2Encoding) As Integer
            Return If(enc = Ktx2Encoding.Rgba8, 1, 4)
        End Function

        ''' <summary>Byte length of mip <paramref name="level"/> in <paramref name="encoding"/>, tightly packed without row or level padding.</summary>
        Public Shared Function LevelByteLength(encoding As Ktx2Encoding, width As Integer, height As Integer, level As Integer) As Long
            ' Each level halves the size with a floor of 1, and block formats round partial blocks
            ' up. Example for BC7 at 100x60, level 2: 25x15 pixels gives 7x4 blocks of 16 bytes,
            ' so 448 bytes.
            Dim w = Math.Max(1, width >> level)
            Dim h = Math.Max(1, height >> level)
            Dim blockSide = BlockDim(encoding)
            Return CLng((w + blockSide - 1) \ blockSide) * CLng((h + blockSide - 1) \ blockSide) * BlockBytes(encoding)
        End Function

        ''' <summary>
        ''' Uses the same halving and floor of 1 as LevelByteLength, so width 100 gives 25 at level
        ''' 2 and 1 from level 7 on.
        ''' </summary>
        Public Function LevelWidth(level As Integer) As Integer
            Return Math.Max(1, Width >> level)
        End Function

        Public Function LevelHeight(level As Integer) As Integer
            Return Math.Max(1, Height >> level)
        End Function

#Region "Encode"
        ''' <summary>
        ''' Builds a KTX2 texture from top level RGBA8 pixels. When
        ''' <see cref="Ktx2EncodeOptions.GenerateMipmaps"/> is set a full mip chain is built
        ''' (a CPU 2x2 box filter for RGBA8).
        ''' </summary>
        Public Shared Function Encode(rgba() As Byte, width As Integer, height As Integer,
                                     options As Ktx2EncodeOptions) As Ktx2Texture
            If rgba Is Nothing Then Throw New ArgumentNullException(NameOf(rgba))
            If width < 1 OrElse height < 1 OrElse width > MaxDimension OrElse height > MaxDimension Then Throw New ArgumentOutOfRangeException(NameOf(width), "Texture dimensions must be 1-16384.")
            ' The product is taken in Long, so the largest allowed size of 16384x16384x4 bytes
            ' does not overflow Integer.
            If rgba.Length <> CLng(width) * height * 4 Then Throw New ArgumentException("Pixel data must be width*height*4 bytes.", NameOf(rgba))

            ' A null options argument falls back to the defaults: BC7, linear, mipmaps on, no
            ' zstd.
            options = If(options, New Ktx2EncodeOptions())
            ' Supercompression only tags the texture here. The level data stays uncompressed in
            ' Levels and is zstd compressed later by ToBytes.
            Dim result As New Ktx2Texture() With {
                .VkFormat = VkFormatFor(options.Encoding,
                                        options.Srgb AndAlso options.Encoding <> Ktx2Encoding.Bc5),
                .Width = width,
                .Height = height,
                .Supercompression = If(options.Zstd, SupercompressionZstd, SupercompressionNone)
            }

            If options.Encoding = Ktx2Encoding.Rgba8 Then
                ' Level 0 is stored as a copy, so later changes to the caller's array do not alter
                ' the texture.
                result.Levels.Add(CType(rgba.Clone(), Byte()))
                If options.GenerateMipmaps Then
                    Dim cur = rgba, mw = width, mh = height
                    ' Halves until both sides reach 1, building each level from the previous one.
                    ' For example 8x2 gives 4x1, 2x1 and 1x1, four levels in all, which matches
                    ' the limit Validate computes.
                    While mw > 1 OrElse mh > 1
                        Dim nextLevel = Downsample(cur, mw, mh)
                        mw = Math.Max(1, mw \ 2)
                        mh = Math.Max(1, mh \ 2)
                        result.Levels.Add(nextLevel)
                        cur = nextLevel
                    End While
                End If
            Else
                Dim format = If(options.Encoding = Ktx2Encoding.Bc1,
                    CompressionFormat.Bc1,
                    If(options.Encoding = Ktx2Encoding.Bc3,
                    CompressionFormat.Bc3,
                    If(options.Encoding = Ktx2Encoding.Bc5,
                    CompressionFormat.Bc5,
                    CompressionFormat.Bc7)))
                ' The encoder's per-level byte arrays are appended in order, and Validate below
                ' checks their count and sizes against LevelByteLength.
                Dim encoder = New BcEncoder(format)
                With encoder.OutputOptions
                    .GenerateMipMaps = options.GenerateMipmaps
                    .Quality = options.Quality
                    .MaxMipMapLevel = -1
                End With
                ' The async call is waited on synchronously, so Encode blocks the calling thread
                ' for the whole compression.
                Dim blocks = encoder.EncodeToRawBytesAsync(New ReadOnlyMemory(Of Byte)(rgba), width, height, PixelFormat.Rgba32, CancellationToken.None).GetAwaiter().GetResult()
                result.Levels.AddRange(blocks)
            End If

            ' ToBytes writes this entry into the key/value data, and Validate checks the finished
            ' texture before it is returned.
            result.Metadata("KTXwriter") = "TaldaNex ContentPipeline"
            result.Validate()
            Return result
        End Function

        ''' <summary>2x2 box filter downsample of RGBA8 pixels.</summary>
        Private Shared Function Downsample(source() As Byte, w As Integer, h As Integer) As Byte()
            ' Odd sizes round down, so the last row or column of an odd source is dropped. A side
            ' of 1 stays 1 and its samples are clamped, so the same texel is counted twice.
            Dim nw = Math.Max(1, w \ 2)
            Dim nh = Math.Max(1, h \ 2)
            Dim dest(nw * nh * 4 - 1) As Byte
            For y = 0 To nh - 1
                For x = 0 To nw - 1
                    For c = 0 To 3
                        Dim sum = 0, n = 0
                        For oy = 0 To 1
                            For ox = 0 To 1
                                Dim sx = Math.Min(w - 1, x * 2 + ox)
                                Dim sy = Math.Min(h - 1, y * 2 + oy)
                                sum += source((sy * w + sx) * 4 + c)
                                n += 1
                            Next
                        Next
                        ' n is always 4, and adding n\2 rounds to nearest: texels 10, 11, 12 and
                        ' 13 sum to 46, giving (46 + 2) \ 4 = 12.
                        dest((y * nw + x) * 4 + c) = CByte((sum + n \ 2) \ n)
                    Next
                Next
            Next
            Return dest
        End Function
#End Region

        ''' <summary>Checks the level count and level byte lengths agree with the declared format.</summary>
        Public Sub Validate()
            Dim enc = Me.Encoding   'throws for unsupported vkFormat values
            If Width < 1 OrElse Height < 1 OrElse Width > MaxDimension OrElse Height > MaxDimension Then
                Throw New InvalidDataException("KTX2 dimensions must be 1-16384.")
            End If

            ' A full chain from level 0 down to 1x1 has floor(log2(max side)) + 1 levels, so
            ' 100x60 allows 7. Fewer levels pass, but entry i must match the size of mip i.
            Dim maxLevels = CInt(Math.Floor(Math.Log2(Math.Max(Width, Height)))) + 1
            If Levels.Count < 1 OrElse Levels.Count > maxLevels Then Throw New InvalidDataException($"KTX2 level count {Levels.Count} is invalid for {Width}x{Height}.")

            For i = 0 To Levels.Count - 1
                Dim expected = LevelByteLength(enc, Width, Height, i)
                ' A null entry is reported as 0 bytes.
                If Levels(i) Is Nothing OrElse Levels(i).Length <> expected Then Throw New InvalidDataException($"KTX2 level {i} has {If(Levels(i)?.Length, 0)} bytes; expected {expected}.")

            Next
        End Sub

        ''' <summary>Decodes mip <paramref name="level"/> into tightly packed RGBA8 pixels.</summary>
        Public Function DecodeLevelRgba(level As Integer) As Byte()
            ' Levels always hold uncompressed data, because Parse decompresses zstd levels on
            ' load, so they decode directly whatever Supercompression says. A level outside Levels
            ' throws from the list indexer.
            Dim source = Levels(level)
            Dim w = LevelWidth(level)
            Dim h = LevelHeight(level)
            ' RGBA8 returns a copy, so callers can modify the pixels without changing the texture.
            If Encoding = Ktx2Encoding.Rgba8 Then Return CType(source.Clone(), Byte())

            Dim format As CompressionFormat
            Select Case Encoding
                Case Ktx2Encoding.Bc1 : format = CompressionFormat.Bc1
                Case Ktx2Encoding.Bc3 : format = CompressionFormat.Bc3
                Case Ktx2Encoding.Bc5 : format = CompressionFormat.Bc5
                Case Else : format = CompressionFormat.Bc7
            End Select

            ' The decoder returns one colour per texel in row order, and each colour is spread
            ' into four bytes r, g, b, a per pixel.
            Dim color = New BcDecoder().DecodeRaw(source, w, h, format)
            Dim output(w * h * 4 - 1) As Byte

            For i = 0 To color.Length - 1
                output(i * 4) = color(i).r
                output(i * 4 + 1) = color(i).g
                output(i * 4 + 2) = color(i).b
                output(i * 4 + 3) = color(i).a
            Next

            Return output
        End Function

        Public Sub Save(path As String)
            ' Creates the target folder first. A relative path is resolved against the current
            ' directory.
            Dim dir = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(path))

            If Not String.IsNullOrEmpty(dir) Then Directory.CreateDirectory(dir)

            ' The bytes are built before the temporary file is created, so a Validate failure
            ' leaves nothing on disk. Writing to a .tmp file and then moving it over the target
            ' means the existing file is replaced only by a complete one.
            Dim tmp = path & ".tmp"
            File.WriteAllBytes(tmp, ToBytes())
            File.Move(tmp, path, True)
        End Sub

        ''' <summary>Serializes the texture to a standard KTX2 byte stream.</summary>
        Public Function ToBytes() As Byte()
            ' The header is 80 bytes (12 identifier bytes, thirteen 4 byte fields and two 8 byte
            ' fields) followed by 24 index bytes per level. The DFD, then the key/value data, then
            ' the level data follow.
            Validate()
            Dim enc = Me.Encoding, mipCount = Levels.Count
            Dim dfd() As Byte = BuildDfd(enc, IsSrgb)
            Dim kvd() As Byte = BuildKvd()
            Dim dfdOffset = 80 + mipCount * 24
            Dim kvdOffset = dfdOffset + dfd.Length
            Dim dataStart = kvdOffset + kvd.Length

            ' Each level is compressed once here, so the index lengths and the written bytes come
            ' from the same arrays.
            Dim payload(mipCount - 1)() As Byte
            For i = 0 To mipCount - 1
                payload(i) = If(Supercompression = SupercompressionZstd,
                    ZstdCompress(Levels(i)),
                    Levels(i))
            Next

            ' Without supercompression each level starts on a multiple of its block size: 4 for
            ' RGBA8, 8 for BC1 and 16 otherwise. Zstd payloads get no alignment.
            Dim pad As Integer = If(Supercompression = SupercompressionNone,
                                    If(BlockBytes(enc) Mod 4 = 0, BlockBytes(enc), 4),
                                    1)
            ' Offsets are assigned from the smallest mip upward, because KTX2 stores the smallest
            ' level first in the data area. With dataStart 170 and BC7, for example, the first
            ' level rounds up to 176. After the loop, cursor is the total file length.
            Dim offsets(mipCount - 1) As Long, cursor As Long = dataStart
            For i = mipCount - 1 To 0 Step -1
                cursor = ((cursor + pad - 1) \ pad) * pad
                offsets(i) = cursor
                cursor += payload(i).Length
            Next

            ' The capacity equals the final length, which is known from the offset pass.
            Using ms As New MemoryStream(CInt(cursor)), w As New BinaryWriter(ms)
                w.Write(Identifier)
                w.Write(VkFormat)
                w.Write(1)   'typeSize
                w.Write(Width)
                w.Write(Height)
                w.Write(0)   'pixelDepth/layerCount/faceCount
                w.Write(0)
                w.Write(1)
                w.Write(mipCount)
                w.Write(Supercompression)
                w.Write(dfdOffset)
                w.Write(dfd.Length)
                ' An offset of 0 is written when there is no metadata.
                w.Write(If(kvd.Length = 0, 0, kvdOffset))
                w.Write(kvd.Length)
                ' Two zero 8 byte fields, since there is no supercompression global data.
                w.Write(0L)
                w.Write(0L)
                ' The index lists level 0 first even though the data is laid out in the opposite
                ' order. The third value is the uncompressed length, which Parse compares with
                ' LevelByteLength.
                For i = 0 To mipCount - 1
                    w.Write(offsets(i))
                    w.Write(CLng(payload(i).Length))
                    w.Write(CLng(Levels(i).Length))
                Next

                w.Write(dfd)
                w.Write(kvd)
                ' Zero bytes fill the gap up to each precomputed offset before the payload is
                ' written.
                For i = mipCount - 1 To 0 Step -1
                    While ms.Position < offsets(i)
                        w.Write(CByte(0))
                    End While
                    w.Write(payload(i))
                Next
                w.Flush()
                Return ms.ToArray()
            End Using
        End Function

        Private Function BuildKvd() As Byte()
            Using ms As New MemoryStream(), w As New BinaryWriter(ms)
                ' Ordinal key order makes the output identical for the same metadata. Each entry
                ' is a 4 byte length, then key, NUL, value, NUL in UTF-8, padded to 4 bytes, and
                ' the length excludes the padding. Example: KTXwriter with its value is 35 bytes,
                ' 39 with the length, padded to 40.
                For Each kv In Metadata.OrderBy(Function(p) p.Key, StringComparer.Ordinal)
                    Dim data = System.Text.Encoding.UTF8.GetBytes(kv.Key & ChrW(0) & kv.Value & ChrW(0))
                    w.Write(data.Length)
                    w.Write(data)

                    While ms.Position Mod 4 <> 0
                        w.Write(CByte(0))
                    End While
                Next
                Return ms.ToArray()
            End Using
        End Function


        Private Shared Function BuildDfd(enc As Ktx2Encoding, srgb As Boolean) As Byte()
            ' Each tuple is (channel id, bit offset, bit length) for one sample of a block.
            Dim model As Integer, channels As (Integer, Integer, Integer)()
            Select Case enc
                Case Ktx2Encoding.Rgba8
                    model = 1
                    channels = {(0, 0, 8), (1, 8, 8), (2, 16, 8), (15, 24, 8)}
                Case Ktx2Encoding.Bc1
                    model = 128
                    channels = {(0, 0, 64)}
                Case Ktx2Encoding.Bc3
                    model = 130
                    channels = {(15, 0, 64), (0, 64, 64)}
                Case Ktx2Encoding.Bc5
                    model = 132
                    channels = {(0, 0, 64), (1, 64, 64)}
                Case Else
                    model = 134
                    channels = {(0, 0, 128)}
            End Select

            ' The descriptor size is 24 bytes plus 16 per sample, so 88 for RGBA8's four samples
            ' and 40 for BC7. The leading total size adds 4 more.
            Dim descSize = 24 + 16 * channels.Length
            ' The descriptor stores block dimensions minus one, so 0 for RGBA8 and 3 for the 4x4
            ' BCn formats.
            Dim blockSide = BlockDim(enc) - 1
            Using ms As New MemoryStream(), w As New BinaryWriter(ms)
                w.Write(4 + descSize)
                w.Write(0I)     'vendorId / descriptorType
                w.Write(CUShort(2))    'versionNumber
                w.Write(CUShort(descSize))
                w.Write(CByte(model))
                w.Write(CByte(1))
                ' Transfer byte is 2 for sRGB and 1 for linear. The srgb flag comes from IsSrgb,
                ' so it matches VkFormat.
                w.Write(CByte(If(srgb, 2, 1)))
                w.Write(CByte(0))
                w.Write(New Byte() {CByte(blockSide), CByte(blockSide), 0, 0})
                ' bytesPlane0 is the block size from BlockBytes, and the other seven planes are 0.
                w.Write(New Byte() {CByte(BlockBytes(enc)), 0, 0, 0, 0, 0, 0, 0})
                For Each c In channels
                    ' When the format is sRGB, only channel 15 samples get the 16 bit, so the
                    ' other channels keep their plain ids.
                    Dim isAlphaVariant = If(srgb AndAlso c.Item1 = 15, 16, 0)
                    w.Write(CUShort(c.Item2))    'bitOffset
                    w.Write(CByte(c.Item3 - 1))  'bitLength-1
                    w.Write(CByte(c.Item1 Or isAlphaVariant))
                    w.Write(0I)     'samplePosition0-3
                    w.Write(0I)
                    ' The upper sample value is 255 for 8 bit RGBA channels and all bits set (-1)
                    ' for block compressed samples, while the lower value just before is 0.
                    w.Write(If(enc = Ktx2Encoding.Rgba8, 255, -1))
                Next
                Return ms.ToArray()
            End Using
        End Function

#Region "Zstd"
        ''' <summary>
        ''' Uses compression level 9. The compression stream is disposed before ToArray so the zstd
        ''' frame is fully flushed, and leaveOpen keeps output usable afterwards.
        ''' </summary>
        Private Shared Function ZstdCompress(data() As Byte) As Byte()
            Using output As New MemoryStream()
                Using zs As New CompressionStream(output, 9, 0, True)
                    zs.Write(data, 0, data.Length)
                End Using
                Return output.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Reads in 64 KiB chunks and throws as soon as the output passes the expected size, so
        ''' memory stays near the declared length plus one chunk. A shorter result is returned, and
        ''' Parse rejects it.
        ''' </summary>
        Private Shared Function ZstdDecompress(data() As Byte, expected As Long) As Byte()
            Using input As New MemoryStream(data, False),
                ds As New DecompressionStream(input, 0, True, True),
                output As New MemoryStream(CInt(Math.Min(expected, Integer.MaxValue)))

                Dim buffer(65535) As Byte

                Do
                    Dim n = ds.Read(buffer, 0, buffer.Length)
                    If n <= 0 Then Exit Do
                    output.Write(buffer, 0, n)

                    If output.Length > expected Then Throw New InvalidDataException("KTX2 level decompressed beyond its declared size.")

                Loop

                Return output.ToArray()
            End Using
        End Function

#End Region

        Public Shared Function Load(path As String) As Ktx2Texture
            Return Parse(File.ReadAllBytes(path))
        End Function

        Public Shared Function Parse(data() As Byte) As Ktx2Texture
            ' 80 bytes is the fixed header size, so every header field read below exists.
            If data Is Nothing OrElse data.Length < 80 Then Throw New InvalidDataException("File is too small to be KTX2.")

            For i = 0 To Identifier.Length - 1
                If data(i) <> Identifier(i) Then
                    Throw New InvalidDataException("Missing KTX2 identifier.")
                End If
            Next

            Using reader As New BinaryReader(New MemoryStream(data, False))
                ' Skips the identifier checked above. The reader then walks the header fields in
                ' order and stops at offset 80, where the level index starts.
                reader.BaseStream.Position = 12
                Dim rawFormat = reader.ReadInt32()
                Dim typeSize = reader.ReadInt32()
                Dim pixelWidth = reader.ReadInt32()
                Dim pixelHeight = reader.ReadInt32()
                Dim depth = reader.ReadInt32()
                Dim layers = reader.ReadInt32()
                Dim faces = reader.ReadInt32()
                Dim levelCount = reader.ReadInt32()
                Dim scheme = reader.ReadInt32()
                Dim dfdOffset = reader.ReadUInt32()
                Dim dfdLength = reader.ReadUInt32()
                Dim kvdOffset = reader.ReadUInt32()
                Dim kvdLength = reader.ReadUInt32()
                reader.ReadInt64()
                reader.ReadInt64()

                ' A vkFormat of 0 is also treated as Basis content, so this specific message comes
                ' before the generic unsupported-format error from Encoding.
                If scheme = SupercompressionBasisLz OrElse rawFormat = 0 Then Throw New InvalidDataException("KTX2 contains a Basis Universal payload; TaldaNex has " &
                            "no runtime Basis transcoder. Re-encode the source image with " &
                            "'encode-texture' (BCn).")

                If scheme <> SupercompressionNone AndAlso scheme <> SupercompressionZstd Then
                    Throw New InvalidDataException($"KTX2 supercompression scheme {scheme} is not supported.")
                End If

                If depth > 1 OrElse layers > 1 OrElse faces <> 1 Then Throw New InvalidDataException("Only single 2D KTX2 textures are supported (no arrays, cubes or volumes).")

                If typeSize <> 1 Then Throw New InvalidDataException("KTX2 typeSize must be 1.")

                Dim result As New Ktx2Texture() With {
                        .VkFormat = rawFormat, .Width = pixelWidth, .Height = pixelHeight, .Supercompression = scheme}
                ' Reading Encoding here throws for an unsupported vkFormat before the sizes are
                ' checked.
                Dim enc = result.Encoding

                If pixelWidth < 1 OrElse pixelHeight < 1 OrElse pixelWidth > MaxDimension OrElse pixelHeight > MaxDimension Then
                    Throw New InvalidDataException("KTX2 dimensions must be 1-16384.")
                End If

                ' A level count of 0 is read as a single level. 15 is the chain length for
                ' MaxDimension, since log2(16384) + 1 = 15.
                If levelCount = 0 Then levelCount = 1
                If levelCount < 0 OrElse levelCount > 15 Then Throw New InvalidDataException("KTX2 level count is invalid.")

                ' The descriptor ranges are only checked to lie inside the data, and the DFD bytes
                ' are not read back.
                If CLng(dfdOffset) + dfdLength > data.Length OrElse CLng(kvdOffset) + kvdLength > data.Length Then
                    Throw New InvalidDataException("KTX2 descriptor ranges exceed the file.")
                End If


                ' Index entries are read in order right after the header. The stored uncompressed
                ' length must equal the size computed for the format and level.
                For i = 0 To levelCount - 1
                    Dim byteOffset = reader.ReadInt64()
                    Dim byteLength = reader.ReadInt64()
                    Dim uncompressedLength = reader.ReadInt64()
                    Dim expectedLength = LevelByteLength(enc, pixelWidth, pixelHeight, i)

                    If byteOffset < 0 OrElse byteLength < 0 OrElse byteOffset + byteLength > data.Length Then
                        Throw New InvalidDataException($"KTX2 level {i} lies outside the file.")
                    End If

                    If uncompressedLength <> expectedLength Then
                        Throw New InvalidDataException($"KTX2 level {i} size {uncompressedLength} does not match {expectedLength}.")
                    End If

                    Dim level(CInt(byteLength) - 1) As Byte
                    Buffer.BlockCopy(data, CInt(byteOffset), level, 0, CInt(byteLength))

                    ' Zstd levels are decompressed immediately, so Levels always hold raw block
                    ' data. Uncompressed levels must match the expected size exactly.
                    If scheme = SupercompressionZstd Then
                        level = ZstdDecompress(level, expectedLength)
                        If level.Length <> expectedLength Then Throw New InvalidDataException($"KTX2 level {i} decompressed to the wrong size.")
                    ElseIf byteLength <> expectedLength Then
                        Throw New InvalidDataException($"KTX2 level {i} has {byteLength} bytes; expected {expectedLength}.")
                    End If

                    result.Levels.Add(level)
                Next

                Dim cursor = CLng(kvdOffset)
                Dim kvdEnd = cursor + kvdLength

                ' Stops when fewer than 4 bytes remain. Each entry is length-prefixed and padded
                ' to 4 bytes, as BuildKvd writes them.
                While kvdLength > 0 AndAlso cursor + 4 <= kvdEnd
                    Dim size = BitConverter.ToInt32(data, CInt(cursor))
                    If size <= 0 OrElse cursor + 4 + size > kvdEnd Then Throw New InvalidDataException("KTX2 key/value data is malformed.")
                    Dim kvText = System.Text.Encoding.UTF8.GetString(data, CInt(cursor) + 4, size)
                    Dim separator = kvText.IndexOf(ChrW(0))
                    ' Entries with no NUL or an empty key are skipped. Trailing NULs are trimmed
                    ' from the value, and a repeated key keeps its last value.
                    If separator > 0 Then
                        result.Metadata(kvText.Substring(0, separator)) = kvText.Substring(separator + 1).TrimEnd(ChrW(0))
                    End If
                    cursor = cursor + 4 + size
                    cursor = ((cursor + 3) \ 4) * 4   'entries are 4 byte aligned
                End While

                ' This final check covers the level count against the dimensions, which the
                ' per-level checks above do not.
                result.Validate()
                Return result
            End Using
        End Function

    End Class
End Namespace
