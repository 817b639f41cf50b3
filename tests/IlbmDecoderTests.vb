''' <summary>
''' Builds small IFF files in memory from chunk helpers, decodes each with IlbmDecoder and compares
''' the RGB of the bottom row against expected colours. Chunk writes the id, a big-endian length,
''' the data and a pad byte; Form wraps chunks after a type id; Bmhd, Camg, Cmap and Row build the
''' header, display mode, palette and planar body data. The facts cover plain and PBM pictures,
''' ByteRun1 with a mask plane, the grey ramp used without a CMAP, HAM6, HAM8, Extra Halfbrite and
''' 24-bit bodies, and the messages raised for files that are not a whole ILBM.
''' </summary>
Public Class IlbmDecoderTests
    Private Shared Function Chunk(id As String, data As Byte()) As Byte()
        Dim size = BitConverter.GetBytes(data.Length)
        ' IFF lengths are big-endian, and reversing the BitConverter bytes gives that order on a
        ' little-endian machine.
        Array.Reverse(size)
        ' The pad byte is not counted in the length: 3 data bytes give a size of 3 but 12 bytes in
        ' all.
        Dim pad As Byte() = If(data.Length Mod 2 = 1, New Byte() {0}, New Byte() {})
        Return Text.Encoding.ASCII.GetBytes(id).Concat(size).Concat(data).Concat(pad).ToArray()
    End Function

    Private Shared Function Form(type As String, ParamArray chunks As Byte()()) As Byte()
        ' The FORM length covers the four-byte type id as well as every chunk.
        Return Chunk("FORM", Text.Encoding.ASCII.GetBytes(type).Concat(chunks.SelectMany(Function(c) c)).ToArray())
    End Function

    Private Shared Function Bmhd(width As Byte, height As Byte, depth As Byte, Optional masking As Byte = 0, Optional compression As Byte = 0) As Byte()
        ' A 20-byte BMHD: width and height have a zero high byte, so both stay under 256; byte 8
        ' is the plane count, 9 masking, 10 compression; aspect is 1:1 and the page size equals
        ' the picture.
        Return Chunk("BMHD", New Byte() {0, width, 0, height, 0, 0, 0, 0, depth, masking, compression, 0, 0, 0, 1, 1, 0, width, 0, height})
    End Function

    Private Shared Function Camg(mode As Integer) As Byte()
        ' Only the low 16 bits of the 32-bit CAMG value are set; the tests use &H800 for HAM and
        ' &H80 for Extra Halfbrite.
        Return Chunk("CAMG", New Byte() {0, 0, CByte(mode >> 8), CByte(mode And &HFF)})
    End Function

    Private Shared Function Cmap(ParamArray colours As Color()) As Byte()
        Return Chunk("CMAP", colours.SelectMany(Function(c) New Byte() {c.R, c.G, c.B}).ToArray())
    End Function

    ' One uncompressed row of up to 16 pixels: plane p holds bit p of each pixel.
    Private Shared Function Row(planes As Integer, ParamArray pixels As Integer()) As Byte()
        Dim data(planes * 2 - 1) As Byte
        For p = 0 To planes - 1
            For x = 0 To pixels.Length - 1
                ' For pixel 1 with value 3, plane 1 sets bit &H40 of data(2).
                If ((pixels(x) >> p) And 1) = 1 Then data(p * 2 + x \ 8) = data(p * 2 + x \ 8) Or CByte(&H80 >> (x Mod 8))
            Next
        Next
        Return data
    End Function

    Private Shared Function Pixels(file As Byte()) As Color()
        Dim bmp = IlbmDecoder.ToBitmap(New IlbmDecoder().DecodeFrame(file))
        ' Only the bottom row is read, which is row 1 in the two-row ByteRun1 test.
        Return Enumerable.Range(0, bmp.Width).Select(Function(x) bmp.GetPixel(x, bmp.Height - 1)).ToArray()
    End Function

    Private Shared Sub AssertRgb(expected As Color(), actual As Color())
        ' Alpha is masked off so that only RGB is compared.
        Assert.Equal(expected.Select(Function(c) c.ToArgb() And &HFFFFFF), actual.Select(Function(c) c.ToArgb() And &HFFFFFF))
    End Sub

    Private Shared ReadOnly Red As Color = Color.FromArgb(200, 0, 0)
    Private Shared ReadOnly Green As Color = Color.FromArgb(0, 200, 0)
    Private Shared ReadOnly Blue As Color = Color.FromArgb(0, 0, 200)

    <Fact>
    Public Sub DecodesAnIndexedPicture()
        ' Plane 0 is &HA0 and plane 1 is &HC0, giving indices 3, 2, 1, 0.
        Dim file = Form("ILBM", Bmhd(4, 1, 2), Cmap(Color.Black, Red, Green, Blue), Camg(0), Chunk("BODY", Row(2, 3, 2, 1, 0)))
        AssertRgb({Blue, Green, Red, Color.Black}, Pixels(file))
        ' PBM: one byte per pixel, each row padded to an even length.
        Dim pbm = Form("PBM ", Bmhd(3, 1, 8), Cmap(Color.Black, Red, Green, Blue), Chunk("BODY", New Byte() {3, 2, 1, 0}))
        ' The fourth body byte is only padding, so the width of 3 yields three pixels.
        AssertRgb({Blue, Green, Red}, Pixels(pbm))
    End Sub

    <Fact>
    Public Sub ReadsByteRun1AndSkipsTheMaskWithAGreyRampForNoCmap()
        ' Row 0 is three runs of two zero bytes. In row 1, planes 0 and 1 are literals, then a
        ' no-op (-128) and the mask plane as a run.
        Dim body As Byte() = {&HFF, 0, &HFF, 0, &HFF, 0, 1, &H50, 0, 1, &H30, 0, &H80, &HFF, &HFF}
        Dim file = Form("ILBM", Bmhd(4, 2, 2, masking:=1, compression:=1), Chunk("BODY", body))
        ' Row 1 decodes to plane 0 &H50 and plane 1 &H30, giving indices 0, 1, 2, 3; without a
        ' CMAP, depth 2 maps them to greys in steps of 85.
        AssertRgb({Color.FromArgb(0, 0, 0), Color.FromArgb(85, 85, 85), Color.FromArgb(170, 170, 170), Color.FromArgb(255, 255, 255)}, Pixels(file))
    End Sub

    <Fact>
    Public Sub HamModifiesOneComponentOfThePreviousPixel()
        Dim palette = {Color.FromArgb(1, 2, 3), Color.FromArgb(16, 32, 48), Color.FromArgb(7, 8, 9)}
        ' HAM6: palette 1, red := 15, green := 0, blue := 1 (each four bits times 17).
        Dim ham6 = Form("ILBM", Bmhd(4, 1, 6), Cmap(palette), Camg(&H800), Chunk("BODY", Row(6, 1, 47, 48, 17)))
        ' The top two bits choose the action: 47 is 10 (red) with 15, 48 is 11 (green) with 0, and
        ' 17 is 01 (blue) with 1.
        AssertRgb({palette(1), Color.FromArgb(255, 32, 48), Color.FromArgb(255, 0, 48), Color.FromArgb(255, 0, 17)}, Pixels(ham6))
        ' HAM8: the first pixel modifies palette 0, then palette 2, then red := 0.
        Dim ham8 = Form("ILBM", Bmhd(3, 1, 8), Cmap(palette), Camg(&H800), Chunk("BODY", Row(8, 127, 2, 128)))
        ' 127 is blue with 63, which gives 255; 128 is red with 0.
        AssertRgb({Color.FromArgb(1, 2, 255), palette(2), Color.FromArgb(0, 8, 9)}, Pixels(ham8))
    End Sub

    <Fact>
    Public Sub DecodesExtraHalfbriteAnd24Bit()
        Dim palette = Enumerable.Range(0, 32).Select(Function(i) Color.FromArgb(i * 8, 100, 201)).ToArray()
        Dim ehb = Form("ILBM", Bmhd(2, 1, 6), Cmap(palette), Camg(&H80), Chunk("BODY", Row(6, 3, 35)))
        ' Index 35 is 32 plus 3, so it halves palette 3, (24, 100, 201), to (12, 50, 100).
        AssertRgb({palette(3), Color.FromArgb(12, 50, 100)}, Pixels(ehb))
        Dim deep = Form("ILBM", Bmhd(2, 1, 24), Chunk("BODY", Row(24, &H30201, &HC0FF80)))
        ' Planes 0 to 7 hold red, 8 to 15 green and 16 to 23 blue, so &HC0FF80 gives red &H80 and
        ' blue &HC0, and no CMAP is needed.
        AssertRgb({Color.FromArgb(1, 2, 3), Color.FromArgb(&H80, &HFF, &HC0)}, Pixels(deep))
    End Sub

    <Theory>
    <InlineData("LIST", "ILBM", True, True, "FORM")>
    <InlineData("FORM", "ANIM", True, True, "ANIM")>
    <InlineData("FORM", "ILBM", False, True, "BMHD")>
    <InlineData("FORM", "ILBM", True, False, "BODY")>
    Public Sub RejectsFilesThatAreNotAWholeIlbm(id As String, type As String, withBmhd As Boolean, withBody As Boolean, message As String)
        Dim chunks As New List(Of Byte())
        If withBmhd Then chunks.Add(Bmhd(2, 1, 1))
        If withBody Then chunks.Add(Chunk("BODY", Row(1, 0, 1)))
        Dim file = Form(type, chunks.ToArray())
        ' The first four bytes are overwritten with the given id, so that the LIST case keeps a
        ' valid body.
        Text.Encoding.ASCII.GetBytes(id).CopyTo(file, 0)
        ' The message must name what is wrong: the outer id, the form type, or the missing chunk.
        Dim e = Assert.Throws(Of Exception)(Function() New IlbmDecoder().DecodeFrame(file))
        Assert.Contains(message, e.Message)
    End Sub
End Class
