Imports System.IO
Imports System.Drawing.Imaging

Public Class IlbmDecoder
    ''' <summary>
    ''' Decoded result of DecodeFrame and the only input ToBitmap reads. Pixels is indexed as (x, y)
    ''' and holds one final RGB colour per pixel. Palette is taken from CMAP, or is a generated grey
    ''' ramp when CMAP is absent.
    ''' </summary>
    Public Class IlbmFrame
        Public Width As Integer
        Public Height As Integer
        Public Depth As Integer
        Public Palette() As Color
        ''' <summary>
        ''' Sized Width by Height in DecodeFrame. Every cell is written during the row loops, so
        ''' ToBitmap can read any index in range.
        ''' </summary>
        Public Pixels(,) As Color
        Public IsHam As Boolean
        Public IsHalfBrite As Boolean
        ''' <summary>
        ''' Raw CAMG value. It stays 0 when no CAMG chunk exists, even if IsHam is later inferred
        ''' from a depth of 6.
        ''' </summary>
        Public ViewMode As Integer
    End Class

    ''' <summary>
    ''' One IFF sub-chunk as it appears in the file. Data holds exactly the declared size; the
    ''' odd-length pad byte is skipped by the reader and never stored.
    ''' </summary>
    Private Class Chunk
        Public Id As String
        Public Data() As Byte
    End Class

    ''' <summary>
    ''' IFF integers are big-endian, so the two bytes are reversed before BitConverter reads them in
    ''' machine order. For example, bytes 01 40 become 320 on a little-endian host. A short read at
    ''' end of stream yields 0 instead of throwing.
    ''' </summary>
    Private Function ReadBigEndianUInt16(br As BinaryReader) As UInt16
        Dim b = br.ReadBytes(2)
        If b.Length < 2 Then Return 0
        Array.Reverse(b)
        Return BitConverter.ToUInt16(b, 0)
    End Function

    ''' <summary>
    ''' Same approach as ReadBigEndianUInt16 over four bytes. A truncated value also returns 0.
    ''' </summary>
    Private Function ReadBigEndianUInt32(br As BinaryReader) As UInt32
        Dim b = br.ReadBytes(4)
        If b.Length < 4 Then Return 0
        Array.Reverse(b)
        Return BitConverter.ToUInt32(b, 0)
    End Function

    ''' <summary>
    ''' Decodes a single IFF/ILBM frame from a byte array.
    ''' </summary>
    Public Function DecodeFrame(data() As Byte) As IlbmFrame
        Using ms = New MemoryStream(data)
            Using br = New BinaryReader(ms)
                ' Read FORM chunk
                Dim formId = Text.Encoding.ASCII.GetString(br.ReadBytes(4))
                ' The first four bytes must spell FORM, otherwise decoding stops before any chunk
                ' is parsed.
                If formId <> "FORM" Then Throw New Exception("Not an IFF file (missing FORM header)")
                Dim formSize = ReadBigEndianUInt32(br)
                ' The PBM type includes its trailing space, because IFF type ids are always four
                ' characters.
                Dim formType = Text.Encoding.ASCII.GetString(br.ReadBytes(4))
                If formType <> "ILBM" AndAlso formType <> "PBM " Then
                    Throw New Exception("Not an ILBM/PBM file (found type: " & formType & ")")
                End If

                ' Read sub-chunks
                Dim chunks As New List(Of Chunk)
                ' Sub-chunks are scanned up to the end of the byte array rather than to the
                ' declared FORM size. Scanning stops quietly when fewer than 8 header bytes remain
                ' or a chunk claims more data than is left, so a truncated file keeps every
                ' complete chunk before the cut.
                While ms.Position < ms.Length
                    If ms.Position + 8 > ms.Length Then Exit While
                    Dim chunkId = Text.Encoding.ASCII.GetString(br.ReadBytes(4))
                    Dim chunkSize = CInt(ReadBigEndianUInt32(br))
                    If chunkSize < 0 Then Exit While
                    If ms.Position + chunkSize > ms.Length Then Exit While
                    Dim chunkData = br.ReadBytes(chunkSize)
                    ' IFF pads odd-sized chunks to an even length. Skipping that byte keeps the
                    ' next chunk id aligned. For example, a 5-byte chunk consumes 6 bytes.
                    If chunkSize Mod 2 <> 0 AndAlso ms.Position < ms.Length Then br.ReadByte()
                    chunks.Add(New Chunk With {.Id = chunkId, .Data = chunkData})
                End While

                ' Find BMHD chunk
                Dim bmhd = chunks.FirstOrDefault(Function(c) c.Id = "BMHD")
                If bmhd Is Nothing Then Throw New Exception("No BMHD chunk found")
                Dim frame = New IlbmFrame()
                Using bmhdStream = New MemoryStream(bmhd.Data)
                    Using bmhdReader = New BinaryReader(bmhdStream)
                        ' BMHD fields are read in their fixed order: width, height, x, y, planes,
                        ' masking, compression, pad, transparent colour, aspect and page size. A
                        ' BMHD shorter than the single-byte fields needs makes ReadByte throw
                        ' EndOfStreamException.
                        frame.Width = ReadBigEndianUInt16(bmhdReader)
                        frame.Height = ReadBigEndianUInt16(bmhdReader)
                        ' x and y are only skipped to reach the next field, so reading them
                        ' little-endian does not matter.
                        bmhdReader.ReadInt16() ' x
                        bmhdReader.ReadInt16() ' y
                        frame.Depth = bmhdReader.ReadByte()
                        Dim masking = bmhdReader.ReadByte()
                        Dim compression = bmhdReader.ReadByte()
                        bmhdReader.ReadByte() ' pad
                        Dim transparent = ReadBigEndianUInt16(bmhdReader)
                        Dim xAspect = bmhdReader.ReadByte()
                        Dim yAspect = bmhdReader.ReadByte()
                        Dim pageWidth = ReadBigEndianUInt16(bmhdReader)
                        Dim pageHeight = ReadBigEndianUInt16(bmhdReader)

                        ' Find CMAP chunk
                        Dim cmap = chunks.FirstOrDefault(Function(c) c.Id = "CMAP")
                        ' Find CAMG chunk (optional, for HAM/HalfBrite)
                        Dim camg = chunks.FirstOrDefault(Function(c) c.Id = "CAMG")
                        ' Find BODY chunk
                        Dim body = chunks.FirstOrDefault(Function(c) c.Id = "BODY")
                        If body Is Nothing Then Throw New Exception("No BODY chunk found")

                        ' Parse CAMG for mode bits
                        If camg IsNot Nothing Then
                            Using camgStream = New MemoryStream(camg.Data)
                                Using camgReader = New BinaryReader(camgStream)
                                    frame.ViewMode = CInt(ReadBigEndianUInt32(camgReader))
                                    ' Bit &H800 marks HAM and bit &H80 marks Extra-Halfbrite. For
                                    ' example, a CAMG of &H804 sets IsHam and leaves IsHalfBrite
                                    ' false. Both flags can be set together, but the pixel loop
                                    ' tests HAM first.
                                    frame.IsHam = (frame.ViewMode And &H800) <> 0
                                    frame.IsHalfBrite = (frame.ViewMode And &H80) <> 0
                                End Using
                            End Using
                        End If

                        ' If no CAMG, infer from depth
                        ' Only consider HAM if depth is 6
                        If camg Is Nothing AndAlso frame.Depth = 6 Then
                            frame.IsHam = True
                        End If

                        ' Parse CMAP for palette
                        If cmap IsNot Nothing Then
                            ' Each colour takes three bytes (R, G, B), and trailing bytes that do
                            ' not make a full triple are ignored. An empty CMAP gives an empty
                            ' palette, so every palette lookup below falls back to black.
                            Dim palColors = cmap.Data.Length \ 3
                            ReDim frame.Palette(palColors - 1)
                            For i = 0 To palColors - 1
                                Dim r = cmap.Data(i * 3)
                                Dim g = cmap.Data(i * 3 + 1)
                                Dim b = cmap.Data(i * 3 + 2)
                                frame.Palette(i) = Color.FromArgb(r, g, b)
                            Next
                        Else
                            ' If no CMAP, generate a grayscale palette
                            Dim n = 1 << frame.Depth
                            If frame.Depth > 8 Then n = 256
                            ReDim frame.Palette(n - 1)
                            For i = 0 To frame.Palette.Length - 1
                                ' The single-entry case (depth 0) is guarded so the division by
                                ' Length - 1 never divides by zero.
                                Dim v = If(frame.Palette.Length > 1, CByte(i * 255 \ (frame.Palette.Length - 1)), CByte(0))
                                frame.Palette(i) = Color.FromArgb(v, v, v)
                            Next
                        End If

                        ' Unpack BODY chunk (decompress if needed)
                        ' PBM rows hold one byte per pixel, padded to an even length
                        Dim isPbm = formType = "PBM "
                        ' ILBM plane rows are padded to 16-bit words: width 320 gives 40 bytes and
                        ' width 17 gives ((17+15)\16)*2 = 4. PBM rows hold one byte per pixel
                        ' rounded up to even, so width 17 gives 18.
                        Dim rowBytes = If(isPbm, ((frame.Width + 1) \ 2) * 2, ((frame.Width + 15) \ 16) * 2)
                        Dim numPlanes = If(isPbm, 1, frame.Depth)
                        ' A mask plane follows the colour planes in every row. It must be read to
                        ' keep the BODY stream aligned for later rows, but the pixel code only
                        ' reads planes below Depth, or plane 0 for PBM.
                        If masking = 1 Then numPlanes += 1 ' mskHasMask

                        ReDim frame.Pixels(frame.Width - 1, frame.Height - 1)
                        Using bodyStream = New MemoryStream(body.Data)
                            Using bodyReader = New BinaryReader(bodyStream)
                                For y = 0 To frame.Height - 1
                                    Dim planeRows As New List(Of Byte())
                                    ' Read each bitplane row
                                    For plane = 0 To numPlanes - 1
                                        Dim rowData As Byte()
                                        ' Only compression 1 is decompressed. Any other value is
                                        ' read as raw uncompressed rows.
                                        If compression = 1 Then
                                            ' ByteRun1 (RLE)
                                            rowData = DecompressByteRun1(bodyReader, rowBytes)
                                        Else
                                            rowData = bodyReader.ReadBytes(rowBytes)
                                        End If
                                        ' A row cut short by the end of BODY is extended with zero
                                        ' bytes by ReDim Preserve. Missing pixels therefore decode
                                        ' as index 0 or zero HAM data instead of causing an
                                        ' out-of-range read.
                                        If rowData.Length < rowBytes Then ReDim Preserve rowData(rowBytes - 1)
                                        planeRows.Add(rowData)
                                    Next

                                    ' Convert bitplanes to chunky pixels
                                    For x = 0 To frame.Width - 1
                                        ' Branch order decides the mode. PBM comes first, then
                                        ' depth 24, then HAM, then halfbrite, then plain indexed.
                                        ' A HAM bit is ignored at depth 24, and HAM wins over
                                        ' halfbrite when both bits are set.
                                        If isPbm Then
                                            ' PBM: each byte is a palette index
                                            Dim idx As Integer = planeRows(0)(x)
                                            frame.Pixels(x, y) = If(idx < frame.Palette.Length, frame.Palette(idx), Color.Black)
                                        ElseIf frame.Depth = 24 Then
                                            ' 24-bit: 8 planes per color channel, no HAM
                                            Dim r As Integer = 0, g As Integer = 0, b As Integer = 0
                                            ' Plane p supplies bit p of the value, and the most
                                            ' significant bit of each byte is the leftmost pixel.
                                            ' For example, x = 10 reads byte 1 at bit 5. Planes
                                            ' 0-7 build red, 8-15 green and 16-23 blue, each with
                                            ' plane 0 as its lowest bit.
                                            For bit = 0 To 7
                                                Dim byteIdx = x \ 8
                                                Dim bitPos = 7 - (x Mod 8)
                                                r = r Or (((planeRows(bit)(byteIdx) >> bitPos) And 1) << bit)
                                                g = g Or (((planeRows(bit + 8)(byteIdx) >> bitPos) And 1) << bit)
                                                b = b Or (((planeRows(bit + 16)(byteIdx) >> bitPos) And 1) << bit)
                                            Next
                                            frame.Pixels(x, y) = Color.FromArgb(r, g, b)
                                        ElseIf frame.IsHam Then
                                            ' HAM8/HAM6 decoding
                                            Dim val As Integer = 0
                                            ' Gathers Depth bits into val the same way as the
                                            ' 24-bit case, with plane 0 as bit 0.
                                            For bit = 0 To frame.Depth - 1
                                                Dim byteIdx = x \ 8
                                                Dim bitPos = 7 - (x Mod 8)
                                                val = val Or (((planeRows(bit)(byteIdx) >> bitPos) And 1) << bit)
                                            Next
                                            If frame.Depth = 6 Then
                                                ' The HAM6 top two bits choose the action: 0 is a
                                                ' palette index, 1 sets blue, 2 sets red and 3 sets
                                                ' green. The low four bits are scaled by 17 to span
                                                ' 0-255. For example, val &H2A gives ctrl 2 and data
                                                ' 10, which sets red to 170.
                                                Dim ctrl = (val >> 4) And 3
                                                Dim dataBits = val And &HF
                                                Dim dataColor = dataBits * 17
                                                ' The first pixel of a row has no left neighbour, so
                                                ' modify codes start from palette entry 0, or black
                                                ' if the palette is empty.
                                                If x = 0 Then
                                                    If ctrl = 0 Then
                                                        If dataBits < frame.Palette.Length Then
                                                            frame.Pixels(x, y) = frame.Palette(dataBits) ' Direct palette lookup only
                                                        Else
                                                            frame.Pixels(x, y) = Color.Black
                                                        End If
                                                    Else
                                                        Dim baseColor = If(frame.Palette.Length > 0, frame.Palette(0), Color.Black)
                                                        frame.Pixels(x, y) = Color.FromArgb(
                                                            If(ctrl = 2, dataColor, baseColor.R),
                                                            If(ctrl = 3, dataColor, baseColor.G),
                                                            If(ctrl = 1, dataColor, baseColor.B))
                                                    End If
                                                Else
                                                    If ctrl = 0 Then
                                                        If dataBits < frame.Palette.Length Then
                                                            frame.Pixels(x, y) = frame.Palette(dataBits) ' Direct palette lookup only
                                                        Else
                                                            frame.Pixels(x, y) = Color.Black
                                                        End If
                                                    Else
                                                        ' Relies on x running left to right, so Pixels(x-1,
                                                        ' y) has already been written for this row. The two
                                                        ' channels not named by ctrl are carried over from
                                                        ' it.
                                                        Dim prev = frame.Pixels(x - 1, y)
                                                        frame.Pixels(x, y) = Color.FromArgb(
                                                            If(ctrl = 2, dataColor, prev.R),
                                                            If(ctrl = 3, dataColor, prev.G),
                                                            If(ctrl = 1, dataColor, prev.B))
                                                    End If
                                                End If
                                            Else ' HAM8
                                                ' The HAM8 control bits are bits 6-7 and the data is
                                                ' 6 bits, scaled by 255\63. For example, data 32
                                                ' gives 8160\63 = 129. This branch handles every HAM
                                                ' depth other than 6, and with fewer than 8 planes
                                                ' ctrl is always 0, so every pixel becomes a palette
                                                ' lookup.
                                                Dim ctrl = (val >> 6) And 3
                                                Dim dataBits = val And &H3F
                                                Dim dataColor = (dataBits * 255) \ 63
                                                If x = 0 Then
                                                    If ctrl = 0 Then
                                                        If dataBits < frame.Palette.Length Then
                                                            frame.Pixels(x, y) = frame.Palette(dataBits)
                                                        Else
                                                            frame.Pixels(x, y) = Color.Black
                                                        End If
                                                    Else
                                                        Dim baseColor = If(frame.Palette.Length > 0, frame.Palette(0), Color.Black)
                                                        frame.Pixels(x, y) = Color.FromArgb(
                                                            If(ctrl = 2, dataColor, baseColor.R),
                                                            If(ctrl = 3, dataColor, baseColor.G),
                                                            If(ctrl = 1, dataColor, baseColor.B))
                                                    End If
                                                Else
                                                    If ctrl = 0 Then
                                                        If dataBits < frame.Palette.Length Then
                                                            frame.Pixels(x, y) = frame.Palette(dataBits)
                                                        Else
                                                            frame.Pixels(x, y) = Color.Black
                                                        End If
                                                    Else
                                                        ' As in HAM6, the unmodified channels come from the
                                                        ' pixel just decoded to the left.
                                                        Dim prev = frame.Pixels(x - 1, y)
                                                        frame.Pixels(x, y) = Color.FromArgb(
                                                            If(ctrl = 2, dataColor, prev.R),
                                                            If(ctrl = 3, dataColor, prev.G),
                                                            If(ctrl = 1, dataColor, prev.B))
                                                    End If
                                                End If
                                            End If
                                        ElseIf frame.IsHalfBrite Then
                                            ' Halfbrite: 6 bits, 5 for color index, 1 for halfbright
                                            Dim idx As Integer = 0
                                            For bit = 0 To frame.Depth - 1
                                                Dim byteIdx = x \ 8
                                                Dim bitPos = 7 - (x Mod 8)
                                                idx = idx Or (((planeRows(bit)(byteIdx) >> bitPos) And 1) << bit)
                                            Next
                                            ' Only the low five bits select a colour, so the index
                                            ' is always below 32. Bit 5 halves each channel with
                                            ' integer division: (200, 101, 51) becomes (100, 50,
                                            ' 25). Bits above 5 have no effect.
                                            Dim colorIndex As Integer = idx And &H1F
                                            Dim halfbrite As Boolean = (idx And &H20) <> 0
                                            If colorIndex < frame.Palette.Length Then
                                                Dim c = frame.Palette(colorIndex)
                                                If halfbrite Then
                                                    frame.Pixels(x, y) = Color.FromArgb(c.R \ 2, c.G \ 2, c.B \ 2)
                                                Else
                                                    frame.Pixels(x, y) = c
                                                End If
                                            Else
                                                frame.Pixels(x, y) = Color.Black
                                            End If
                                        Else
                                            ' Standard indexed color
                                            Dim idx As Integer = 0
                                            For bit = 0 To frame.Depth - 1
                                                Dim byteIdx = x \ 8
                                                Dim bitPos = 7 - (x Mod 8)
                                                idx = idx Or (((planeRows(bit)(byteIdx) >> bitPos) And 1) << bit)
                                            Next
                                            ' Indices past the end of the palette, such as a
                                            ' 5-plane image with a 16-entry CMAP, render black
                                            ' instead of throwing.
                                            If idx < frame.Palette.Length Then
                                                frame.Pixels(x, y) = frame.Palette(idx)
                                            Else
                                                frame.Pixels(x, y) = Color.Black
                                            End If
                                        End If
                                    Next
                                Next
                            End Using
                        End Using
                    End Using
                End Using
                ' Returned only after every row has been decoded. Any exception above propagates
                ' and no partial frame is returned.
                Return frame
            End Using
        End Using
    End Function

    ''' <summary>
    ''' ByteRun1 RLE decompression for one bitplane row.
    ''' </summary>
    Private Function DecompressByteRun1(br As BinaryReader, rowBytes As Integer) As Byte()
        ' Decodes one row from the shared BODY reader. It leaves the stream positioned at the next
        ' row's data, so callers must request rows and planes in file order.
        Dim result As New List(Of Byte)
        While result.Count < rowBytes
            ' Running out of BODY ends the row early with fewer than rowBytes bytes. The caller
            ' then zero-fills the rest.
            If br.BaseStream.Position >= br.BaseStream.Length Then Exit While
            ' A flag of 0 to 127 copies the next flag+1 bytes literally. A flag of -1 to -127
            ' repeats the next byte -flag+1 times, so flag -3 followed by &HAA yields four &HAA
            ' bytes. A flag of -128 does nothing and is skipped.
            Dim flag As SByte = br.ReadSByte()
            If flag >= 0 Then
                For i = 0 To flag
                    If br.BaseStream.Position >= br.BaseStream.Length Then Exit For
                    result.Add(br.ReadByte())
                Next
            ElseIf flag <> -128 Then
                If br.BaseStream.Position >= br.BaseStream.Length Then Exit While
                Dim value As Byte = br.ReadByte()
                For i = 0 To -flag
                    result.Add(value)
                Next
            End If
        End While
        ' A run may produce more bytes than the row needs. The surplus is dropped here rather than
        ' carried into the next row, and its source bytes have already been consumed.
        Return result.Take(rowBytes).ToArray()
    End Function

    ''' <summary>
    ''' Renders the IlbmFrame to a Bitmap.
    ''' </summary>
    Public Shared Function ToBitmap(frame As IlbmFrame) As Bitmap
        ' The bitmap is 24bpp RGB, so no transparency reaches it. Width and Height must match the
        ' Pixels array that DecodeFrame allocated.
        Dim bmp = New Bitmap(frame.Width, frame.Height, PixelFormat.Format24bppRgb)
        For y = 0 To frame.Height - 1
            For x = 0 To frame.Width - 1
                ' SetPixel is called once per pixel, so the cost grows with Width times Height.
                ' Pixels is indexed (x, y) to match the bitmap's coordinate order.
                bmp.SetPixel(x, y, frame.Pixels(x, y))
            Next
        Next
        Return bmp
    End Function
End Class
