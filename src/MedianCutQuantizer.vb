Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class MedianCutQuantizer
    ' Creates paletted image using Median-Cut quantization
    Private Structure ColorPoint
        Public R As Byte
        Public G As Byte
        Public B As Byte

        Public Sub New(c As Color)
            R = c.R
            G = c.G
            B = c.B
        End Sub

        Public Function ToColor() As Color
            Return Color.FromArgb(R, G, B)
        End Function
    End Structure

    ''' <summary>
    ''' Holds a group of pixels together with their per-channel bounds. The bounds are computed
    ''' once, in the constructor. Split later re-sorts Pixels in place but keeps the same set of
    ''' pixels, so the bounds stay valid.
    ''' </summary>
    Private Class ColorBox
        Public Pixels As List(Of ColorPoint)
        ''' <summary>
        ''' These are inclusive minimum and maximum values over Pixels. For an empty list, the
        ''' minimums stay 255 and the maximums stay 0, so every Range comes out negative.
        ''' </summary>
        Public MinR, MaxR, MinG, MaxG, MinB, MaxB As Integer

        Public Sub New(list As List(Of ColorPoint))
            Me.Pixels = list
            UpdateBounds()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Pixels.Count
            End Get
        End Property

        Public ReadOnly Property RangeR As Integer
            Get
                Return MaxR - MinR
            End Get
        End Property

        Public ReadOnly Property RangeG As Integer
            Get
                Return MaxG - MinG
            End Get
        End Property

        Public ReadOnly Property RangeB As Integer
            Get
                Return MaxB - MinB
            End Get
        End Property

        ''' <summary>
        ''' Returns 0, 1 or 2 for R, G or B, in the order Split's Select Case expects. Ties go to R,
        ''' then to G. For example, ranges R=40, G=40, B=10 return 0.
        ''' </summary>
        Public ReadOnly Property LargestDimension As Integer
            Get
                If RangeR >= RangeG AndAlso RangeR >= RangeB Then Return 0
                If RangeG >= RangeR AndAlso RangeG >= RangeB Then Return 1
                Return 2
            End Get
        End Property

        Private Sub UpdateBounds()
            ' Starting the minimums at the top of the byte range and the maximums at the bottom
            ' lets the first pixel set both.
            MinR = 255 : MinG = 255 : MinB = 255
            MaxR = 0 : MaxG = 0 : MaxB = 0
            For Each p In Pixels
                If p.R < MinR Then MinR = p.R
                If p.R > MaxR Then MaxR = p.R
                If p.G < MinG Then MinG = p.G
                If p.G > MaxG Then MaxG = p.G
                If p.B < MinB Then MinB = p.B
                If p.B > MaxB Then MaxB = p.B
            Next
        End Sub

        ''' <summary>
        ''' Only the pixel count matters here. A box holding many identical pixels still counts as
        ''' splittable, with a range of 0.
        ''' </summary>
        Public Function CanSplit() As Boolean
            Return Pixels.Count > 1
        End Function

        ''' <summary>
        ''' Long sums keep large boxes from overflowing. Integer division truncates, so pixels 255
        ''' and 0 average to 127.
        ''' </summary>
        Public Function AverageColor() As Color
            Dim sumR As Long = 0, sumG As Long = 0, sumB As Long = 0
            For Each p In Pixels
                sumR += p.R
                sumG += p.G
                sumB += p.B
            Next
            ' An empty box maps to black instead of dividing by zero.
            If Pixels.Count = 0 Then Return Color.Black
            Return Color.FromArgb(CInt(sumR \ Pixels.Count), CInt(sumG \ Pixels.Count), CInt(sumB \ Pixels.Count))
        End Function

        ''' <summary>
        ''' Sorts the pixels in place along the widest channel and cuts at the median index. The
        ''' lower half gets floor(n/2) pixels, so 5 pixels split into 2 and 3, and each half
        ''' computes its own bounds.
        ''' </summary>
        Public Function Split() As ColorBox()
            ' Sort by longest dimension
            Select Case LargestDimension
                Case 0
                    Pixels.Sort(Function(a, b) a.R.CompareTo(b.R))
                Case 1
                    Pixels.Sort(Function(a, b) a.G.CompareTo(b.G))
                Case Else
                    Pixels.Sort(Function(a, b) a.B.CompareTo(b.B))
            End Select

            ' Callers split only when Count > 1, so mid is at least 1 and both halves are
            ' non-empty.
            Dim mid = Pixels.Count \ 2
            Dim list1 As New List(Of ColorPoint)
            Dim list2 As New List(Of ColorPoint)

            For i As Integer = 0 To Pixels.Count - 1
                If i < mid Then
                    list1.Add(Pixels(i))
                Else
                    list2.Add(Pixels(i))
                End If
            Next

            Return {
                New ColorBox(list1),
                New ColorBox(list2)
            }
        End Function
    End Class

    ''' <summary>
    ''' Requested palette size, clamped to 2..256. It bounds the box count in BuildPalette and picks
    ''' the output pixel format in Quantize.
    ''' </summary>
    Private ReadOnly _maxColors As Integer

    Public Sub New(maxColors As Integer)
        ' For example, New(1) stores 2 and New(1000) stores 256.
        If maxColors < 2 Then maxColors = 2
        If maxColors > 256 Then maxColors = 256
        _maxColors = maxColors
    End Sub

    ''' <summary>
    ''' Returns one ColorPoint per pixel in row-major order, Width*Height entries in all. Drawing
    ''' the source onto a 24bpp bitmap first gives one byte layout to read, whatever the source
    ''' format.
    ''' </summary>
    Private Function CollectPixels(source As Bitmap) As List(Of ColorPoint)
        Dim result As New List(Of ColorPoint)
        Dim rect As New Rectangle(0, 0, source.Width, source.Height)

        ' Copy to safe Format24bppRgb - this handles ALL input formats
        Dim safeCopy As New Bitmap(source.Width, source.Height, PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(safeCopy)
            g.DrawImage(source, 0, 0, source.Width, source.Height)
        End Using

        ' The locked buffer is copied in full, padding included, and unlocked straight away, so
        ' the loops below read only managed memory.
        Dim pd = safeCopy.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
        Dim stride = pd.Stride
        Dim pixelBuffer(stride * safeCopy.Height - 1) As Byte
        Marshal.Copy(pd.Scan0, pixelBuffer, 0, pixelBuffer.Length)
        safeCopy.UnlockBits(pd)

        For y = 0 To safeCopy.Height - 1
            ' Rows start at y*stride and not at y*Width*3, because stride rounds each row up to a
            ' multiple of 4. For example, width 5 needs 15 bytes but has stride 16.
            Dim row = y * stride
            For x = 0 To safeCopy.Width - 1
                Dim si = row + x * 3
                Dim r = pixelBuffer(si + 2) ' Format24bppRgb: BGR byte order
                Dim g = pixelBuffer(si + 1)
                Dim b = pixelBuffer(si)
                Dim cp As New ColorPoint()
                cp.B = b : cp.G = g : cp.R = r
                result.Add(cp)
            Next
        Next
        safeCopy.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Starts with one box of all pixels. On each pass it halves the splittable box whose widest
    ''' channel range is largest. It stops when the box count reaches _maxColors or no box has more
    ''' than one pixel, and each box's mean becomes one entry. The palette can therefore be shorter
    ''' than _maxColors: a 3-pixel image yields at most 3 entries.
    ''' </summary>
    Private Function BuildPalette(source As Bitmap) As List(Of Color)
        Dim allPixels = CollectPixels(source)

        ' Start with single large box
        Dim boxes As New List(Of ColorBox)
        boxes.Add(New ColorBox(allPixels))

        ' Split until max colors or all boxes have 1 pixel
        While boxes.Count < _maxColors
            Dim boxToSplit As ColorBox = Nothing
            Dim indexToSplit As Integer = -1
            Dim bestRange = -1

            For i As Integer = 0 To boxes.Count - 1
                If boxes(i).CanSplit() Then
                    Dim r = Math.Max(boxes(i).RangeR, Math.Max(boxes(i).RangeG, boxes(i).RangeB))
                    ' The strict comparison keeps the earliest box on ties.
                    If r > bestRange Then
                        bestRange = r
                        boxToSplit = boxes(i)
                        indexToSplit = i
                    End If
                End If
            Next

            If boxToSplit Is Nothing Then Exit While

            Dim newBoxes = boxToSplit.Split()
            ' The halves are appended at the end, so box order, and with it palette index order,
            ' shifts after each split.
            boxes.RemoveAt(indexToSplit)
            boxes.Add(newBoxes(0))
            boxes.Add(newBoxes(1))
        End While

        Dim result As New List(Of Color)
        For Each box In boxes
            result.Add(box.AverageColor())
        Next
        Return result
    End Function

    ' Simple distance squared
    Private Function ColorDistance(c1 As Color, c2 As Color) As Integer
        ' Ordering each subtraction larger-minus-smaller keeps the Byte arithmetic from going
        ' negative. The largest possible sum, 3*255*255 = 195075, fits in an Integer.
        Dim dr As Integer = If(c1.R > c2.R, c1.R - c2.R, c2.R - c1.R)
        Dim dg As Integer = If(c1.G > c2.G, c1.G - c2.G, c2.G - c1.G)
        Dim db As Integer = If(c1.B > c2.B, c1.B - c2.B, c2.B - c1.B)
        Return dr * dr + dg * dg + db * db
    End Function

    ''' <summary>
    ''' Linear scan for the smallest squared distance. The strict &lt; sends ties to the lowest
    ''' index, an exact match ends the scan early, and an empty palette yields 0.
    ''' </summary>
    Private Function FindNearestColor(c As Color, palette As List(Of Color)) As Integer
        Dim minIndex As Integer = 0
        Dim minDistance As Integer = Integer.MaxValue
        For i As Integer = 0 To palette.Count - 1
            Dim d = ColorDistance(c, palette(i))
            If d < minDistance Then
                minDistance = d
                minIndex = i
                If d = 0 Then Exit For
            End If
        Next
        Return minIndex
    End Function

    ''' <summary>
    ''' Creates an optimized palette from the source bitmap.
    ''' </summary>
    Public Function CreatePalette(source As Bitmap) As List(Of Color)
        ' Returns the unpadded palette, which may hold fewer than the requested number of colors.
        Return BuildPalette(source)
    End Function

    ''' <summary>
    ''' Creates a palettized version of the source bitmap.
    ''' The result has paletted pixel format (1bpp/4bpp/8bpp) with correct palette.
    ''' </summary>
    Public Function Quantize(source As Bitmap) As Bitmap
        ' Builds the palette, picks the smallest indexed format for _maxColors, maps each pixel to
        ' its nearest entry and packs the indices into the bitmap's rows.
        Dim palette = BuildPalette(source)

        Dim resultFormat As PixelFormat
        ' For example, 16 colors gives 4bpp and 17 gives 8bpp.
        If _maxColors <= 2 Then
            resultFormat = PixelFormat.Format1bppIndexed
        ElseIf _maxColors <= 16 Then
            resultFormat = PixelFormat.Format4bppIndexed
        Else
            resultFormat = PixelFormat.Format8bppIndexed
        End If

        ' Create indexed result and set the palette FIRST
        Dim result As New Bitmap(source.Width, source.Height, resultFormat)
        ' Bitmap.Palette hands back a copy, so the edited entries take effect only when assigned
        ' back below. Slots beyond the built palette are filled with black.
        Dim pal = result.Palette
        For i As Integer = 0 To pal.Entries.Length - 1
            If i < palette.Count Then
                pal.Entries(i) = palette(i)
            Else
                pal.Entries(i) = Color.Black
            End If
        Next
        result.Palette = pal

        ' Copy to a safe Format24bppRgb bitmap instead of using
        ' Bitmap.LockBits on the source
        Dim rgbSource As New Bitmap(source.Width, source.Height, PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(rgbSource)
            g.DrawImage(source, 0, 0, source.Width, source.Height)
        End Using

        Dim srcData = rgbSource.LockBits(New Rectangle(0, 0, rgbSource.Width, rgbSource.Height),
                                       ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
        Dim dstData = result.LockBits(New Rectangle(0, 0, result.Width, result.Height),
                                    ImageLockMode.WriteOnly, resultFormat)

        Dim srcStride = srcData.Stride
        Dim dstStride = dstData.Stride
        Dim srcBuf(srcStride * rgbSource.Height - 1) As Byte
        ' dstBuf starts zeroed. The 4bpp branch ORs odd pixels into the byte the even pixel just
        ' wrote, and the 1bpp branch only sets bits, so both rely on that zero start.
        Dim dstBuf(dstStride * result.Height - 1) As Byte
        Marshal.Copy(srcData.Scan0, srcBuf, 0, srcBuf.Length)

        For y = 0 To source.Height - 1
            For x = 0 To source.Width - 1
                Dim srcIdx = y * srcStride + x * 3
                Dim srcColor = Color.FromArgb(srcBuf(srcIdx + 2), srcBuf(srcIdx + 1), srcBuf(srcIdx))

                Dim bestIdx As Integer = FindNearestColor(srcColor, palette)

                Select Case resultFormat
                    Case PixelFormat.Format8bppIndexed
                        ' The index always fits a byte, because the palette has at most 256
                        ' entries.
                        dstBuf(y * dstStride + x) = CByte(bestIdx)
                    Case PixelFormat.Format4bppIndexed
                        ' Two pixels share a byte, with the even x in the high nibble. For
                        ' example, x=5 lands in the low nibble of byte 2. The even pixel's plain
                        ' assignment must run first, and the ascending x loop ensures it does.
                        Dim dIdx = y * dstStride + x \ 2
                        If (x And 1) = 0 Then
                            dstBuf(dIdx) = CByte(bestIdx << 4)
                        Else
                            dstBuf(dIdx) = dstBuf(dIdx) Or CByte(bestIdx)
                        End If
                    Case PixelFormat.Format1bppIndexed
                        ' Eight pixels share a byte, most significant bit first. For example, x=10
                        ' maps to byte 1, bit 5. Index 0 leaves the bit clear.
                        Dim dIdx = y * dstStride + x \ 8
                        Dim bit = 7 - (x Mod 8)
                        If bestIdx <> 0 Then
                            dstBuf(dIdx) = dstBuf(dIdx) Or CByte(1 << bit)
                        End If
                End Select
            Next
        Next

        ' The whole buffer, padding included, is written back before the bitmaps are unlocked.
        Marshal.Copy(dstBuf, 0, dstData.Scan0, dstBuf.Length)
        rgbSource.UnlockBits(srcData)
        result.UnlockBits(dstData)
        rgbSource.Dispose()
        Return result
    End Function
End Class
