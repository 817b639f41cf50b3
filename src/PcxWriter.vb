' Saves an image as an 8-bit PCX file. It first tries to reduce the image to palette indices,
' either by reading an 8bpp indexed bitmap directly or by collecting up to 256 distinct ARGB
' colours. It then writes a 128-byte header and run-length encoded scanlines. Indexed output is
' one plane followed by a 769-byte VGA palette block; when there are more than 256 colours it
' writes three planes per row instead. RleEncode is called once per scanline or plane, so a run
' never spans two rows.
Imports System.IO

Friend Module PcxWriter
    Public Sub SavePcx(filename As String, img As Image)
        ' Works on a copy so the caller's image is untouched; the copy is disposed at the end of
        ' the method.
        Dim bmp As New Bitmap(img)
        Dim width As Integer = bmp.Width
        Dim height As Integer = bmp.Height
        ' Rounds the width up to an even byte count, as the PCX scanline length field expects;
        ' width 5 gives ((5+1)\2)*2 = 6, while width 4 stays 4.
        Dim bytesPerLine As Integer = ((width + 1) \ 2) * 2

        Dim isIndexed As Boolean = False
        Dim pcxPalette As Color() = Nothing
        Dim pixelIndices As Integer(,) = Nothing

        If bmp.PixelFormat = Imaging.PixelFormat.Format8bppIndexed Then
            ' Source image is already indexed
            isIndexed = True
            ' Get the palette
            Dim palette As Imaging.ColorPalette = bmp.Palette
            ' Copy palette entries to pcxPalette array
            pcxPalette = New Color(255) {}
            ' Reads exactly 256 entries, so this relies on the source palette having at least that
            ' many.
            For i As Integer = 0 To 255
                pcxPalette(i) = palette.Entries(i)
            Next
            ' Get pixel indices
            pixelIndices = New Integer(width - 1, height - 1) {}
            Dim bmpData As Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, width, height), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format8bppIndexed)
            ' Rows are read at y*stride, and the stride can include padding past the last pixel,
            ' so it is used instead of the width.
            Dim stride As Integer = Math.Abs(bmpData.Stride)
            Dim pixelBytes((stride * height) - 1) As Byte
            Runtime.InteropServices.Marshal.Copy(bmpData.Scan0, pixelBytes, 0, pixelBytes.Length)
            For y As Integer = 0 To height - 1
                For x As Integer = 0 To width - 1
                    pixelIndices(x, y) = pixelBytes(y * stride + x)
                Next
            Next
            bmp.UnlockBits(bmpData)
        Else
            ' Source image is not indexed, need to build palette
            ' Build a color-to-index map
            Dim colorDict As New Dictionary(Of Integer, Integer)
            For y As Integer = 0 To height - 1
                For x As Integer = 0 To width - 1
                    Dim rgb As Color = bmp.GetPixel(x, y)
                    Dim argb As Integer = rgb.ToArgb()
                    ' Each new colour gets the next index in order of first appearance, so indices
                    ' run 0, 1, 2 and so on.
                    If Not colorDict.ContainsKey(argb) Then
                        colorDict(argb) = colorDict.Count
                        ' The 257th distinct colour pushes Count to 257; both loops stop early,
                        ' and the three-plane path is then used.
                        If colorDict.Count > 256 Then
                            ' More than 256 unique colors, cannot create 8-bit indexed PCX
                            Exit For
                        End If
                    End If
                Next
                If colorDict.Count > 256 Then Exit For
            Next
            If colorDict.Count <= 256 Then
                ' Can save as 8-bit indexed PCX
                isIndexed = True
                pcxPalette = New Color(255) {}
                ' Fill pcxPalette from colorDict
                Dim idx As Integer = 0
                ' Fills palette slots in the dictionary's enumeration order, while pixels take the
                ' dictionary's stored values.
                For Each kvp As KeyValuePair(Of Integer, Integer) In colorDict
                    pcxPalette(idx) = Color.FromArgb(kvp.Key)
                    idx += 1
                Next
                ' Fill the rest of the palette with black
                For i As Integer = idx To 255
                    ' Unused slots are padded with black so the trailing palette always has 256
                    ' entries.
                    pcxPalette(i) = Color.Black
                Next
                ' Map pixels to indices
                pixelIndices = New Integer(width - 1, height - 1) {}
                For y As Integer = 0 To height - 1
                    For x As Integer = 0 To width - 1
                        Dim argb As Integer = bmp.GetPixel(x, y).ToArgb()
                        ' Every colour here was added during the counting pass, so this lookup
                        ' finds a key.
                        pixelIndices(x, y) = colorDict(argb)
                    Next
                Next
            End If
        End If

        ' Write the PCX file
        Using fs As New FileStream(filename, FileMode.Create)
            Using writer As New BinaryWriter(fs)
                ' PCX header
                writer.Write(CByte(10))      ' Manufacturer
                writer.Write(CByte(5))       ' Version
                writer.Write(CByte(1))       ' Encoding
                writer.Write(CByte(8))       ' Bits per pixel

                writer.Write(CUShort(0))     ' Xmin
                writer.Write(CUShort(0))     ' Ymin
                writer.Write(CUShort(width - 1))  ' Xmax
                writer.Write(CUShort(height - 1)) ' Ymax

                writer.Write(CUShort(72))    ' Horizontal DPI
                writer.Write(CUShort(72))    ' Vertical DPI

                ' EGA Palette (48 bytes)
                If isIndexed AndAlso pcxPalette IsNot Nothing Then
                    ' The 48-byte header palette takes only the first 16 colours, at 3 bytes each.
                    For i As Integer = 0 To 15
                        If i < pcxPalette.Length Then
                            writer.Write(pcxPalette(i).R)
                            writer.Write(pcxPalette(i).G)
                            writer.Write(pcxPalette(i).B)
                        Else
                            writer.Write(CByte(0))
                            writer.Write(CByte(0))
                            writer.Write(CByte(0))
                        End If
                    Next
                Else
                    ' For non-indexed images, fill with zeros
                    For i As Integer = 0 To 47
                        writer.Write(CByte(0))
                    Next
                End If

                writer.Write(CByte(0))      ' Reserved

                ' Planes and bits per line
                If isIndexed Then
                    ' Together with 8 bits per pixel, this plane count tells a reader whether to
                    ' expect 256-colour or 24-bit data.
                    writer.Write(CByte(1))       ' Planes = 1 for indexed color
                Else
                    writer.Write(CByte(3))       ' Planes = 3 for RGB color
                End If

                ' Bytes per line
                writer.Write(CUShort(bytesPerLine))

                writer.Write(CUShort(1))     ' Palette type

                writer.Write(CUShort(0))     ' Horizontal screen size
                writer.Write(CUShort(0))     ' Vertical screen size

                ' Filler (54 bytes)
                For i As Integer = 0 To 53
                    writer.Write(CByte(0))
                Next

                ' Image data
                If isIndexed Then
                    ' Write indexed pixel data
                    ' For each scanline
                    For y As Integer = 0 To height - 1
                        ' Create a scanline array
                        Dim scanline(bytesPerLine - 1) As Byte
                        ' Padding bytes past the width stay zero, so a row of width 5 is encoded
                        ' as 6 bytes.
                        For x As Integer = 0 To width - 1
                            scanline(x) = CByte(pixelIndices(x, y))
                        Next
                        ' RLE encode the scanline
                        Dim encodedData As Byte() = RleEncode(scanline)
                        writer.Write(encodedData)
                    Next

                    ' Write palette (VGA palette) at the end of the file
                    writer.Write(CByte(12))
                    ' The palette block follows the pixel data: the marker byte 12, then 256 RGB
                    ' triples (768 bytes).
                    For i As Integer = 0 To 255
                        If pcxPalette IsNot Nothing AndAlso i < pcxPalette.Length Then
                            writer.Write(pcxPalette(i).R)
                            writer.Write(pcxPalette(i).G)
                            writer.Write(pcxPalette(i).B)
                        Else
                            writer.Write(CByte(0))
                            writer.Write(CByte(0))
                            writer.Write(CByte(0))
                        End If
                    Next
                Else
                    ' Write RGB pixel data
                    For y As Integer = 0 To height - 1
                        ' Plane buffers
                        Dim redPlane(bytesPerLine - 1) As Byte
                        Dim greenPlane(bytesPerLine - 1) As Byte
                        Dim bluePlane(bytesPerLine - 1) As Byte
                        ' Each row is written as its full red plane, then green, then blue, and
                        ' each plane is encoded separately.
                        For x As Integer = 0 To width - 1
                            Dim c As Color = bmp.GetPixel(x, y)
                            redPlane(x) = c.R
                            greenPlane(x) = c.G
                            bluePlane(x) = c.B
                        Next
                        ' RLE encode each plane
                        writer.Write(RleEncode(redPlane))
                        writer.Write(RleEncode(greenPlane))
                        writer.Write(RleEncode(bluePlane))
                    Next
                End If
            End Using
        End Using
        ' Disposed only after the writers close, because the three-plane path reads pixels from
        ' bmp while writing.
        bmp.Dispose()
    End Sub

    ''' <summary>
    ''' Applies PCX run-length encoding. A byte whose top two bits are set (&amp;HC0) is a count,
    ''' and the byte after it is repeated that many times. Other bytes are literals.
    ''' </summary>
    Private Function RleEncode(data As Byte()) As Byte()
        Dim encodedData As New List(Of Byte)
        Dim i As Integer = 0
        While i < data.Length
            Dim runLength As Integer = 1
            ' Caps a run at 63 because only the low six bits of the count byte hold the length; a
            ' run of 100 equal bytes becomes runs of 63 and 37.
            While i + runLength < data.Length AndAlso data(i + runLength) = data(i) AndAlso runLength < 63
                runLength += 1
            End While
            ' A run such as five 7s becomes &HC5, 7. A single byte of 200 or more, like &HD0,
            ' cannot be written alone because it would read as a count, so it is written as &HC1,
            ' &HD0.
            If runLength > 1 Then
                ' Run of same color
                encodedData.Add(CByte(&HC0 Or runLength))
                encodedData.Add(data(i))
            ElseIf (data(i) And &HC0) = &HC0 Then
                ' Data byte requires RLE code
                encodedData.Add(CByte(&HC1))
                encodedData.Add(data(i))
            Else
                encodedData.Add(data(i))
            End If
            ' Skips over every byte just emitted; literals advance by one.
            i += runLength
        End While
        Return encodedData.ToArray()
    End Function
End Module
