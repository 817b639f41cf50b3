Public Class PcxDecoderTests
    ' A 128-byte header, the 16-colour header palette (entry i is i, 2i, 3i), then the raster as given.
    Private Shared Function Pcx(bitsPerPixel As Byte, planes As Byte, width As Integer, bytesPerLine As Integer, raster As Byte()) As Byte()
        Dim header(127) As Byte
        header(0) = 10 : header(1) = 5 : header(2) = 1 : header(3) = bitsPerPixel
        BitConverter.GetBytes(CUShort(width - 1)).CopyTo(header, 8)
        For i = 0 To 47
            header(16 + i) = CByte((i \ 3) * (i Mod 3 + 1))
        Next
        header(65) = planes
        BitConverter.GetBytes(CUShort(bytesPerLine)).CopyTo(header, 66)
        Return header.Concat(raster).ToArray()
    End Function

    Private Shared Function Pixels(file As Byte()) As Integer()
        Dim bmp = PcxDecoder.ToBitmap(New PcxDecoder().DecodeFrame(file))
        Return Enumerable.Range(0, bmp.Width).Select(Function(x) bmp.GetPixel(x, 0).ToArgb() And &HFFFFFF).ToArray()
    End Function

    Private Shared Function Header(i As Integer) As Integer
        Return Color.FromArgb(i, 2 * i, 3 * i).ToArgb() And &HFFFFFF
    End Function

    <Fact>
    Public Sub DecodesAnEightBitFileThatSavePcxWrote()
        ' 256 grey levels: the VGA palette ends in 255, 255, 255, a byte that looks like a run marker.
        Dim picture As New Bitmap(64, 4)
        For i = 0 To 255
            picture.SetPixel(i Mod 64, i \ 64, Color.FromArgb(i, i, i))
        Next
        Dim decoded = PcxDecoder.ToBitmap(New PcxDecoder().DecodeFrame(PcxWriterTests.Save(picture)))
        For i = 0 To 255
            Assert.Equal(Color.FromArgb(i, i, i).ToArgb(), decoded.GetPixel(i Mod 64, i \ 64).ToArgb())
        Next
    End Sub

    <Fact>
    Public Sub EightBitWithoutVgaPaletteUsesTheHeaderPaletteThenGrey()
        ' Index 200 has both top bits set, so it comes as a run of one.
        Assert.Equal({Header(15), 200 * &H10101}, Pixels(Pcx(8, 1, 2, 2, {15, &HC1, 200})))
    End Sub

    <Fact>
    Public Sub DecodesTwentyFourBitInThreePlanes()
        ' The red line is a run of two.
        Dim raster As Byte() = {&HC2, 10, 30, 40, 50, 60}
        Assert.Equal({&HA1E32, &HA283C}, Pixels(Pcx(8, 3, 2, 2, raster)))
    End Sub

    <Fact>
    Public Sub DecodesFourBitOneBitAndFourPlanePictures()
        Assert.Equal({Header(1), Header(2), Header(3)}, Pixels(Pcx(4, 1, 3, 2, {&H12, &H30})))
        Assert.Equal({&HFFFFFF, 0, 0, 0, 0, 0, 0, 0, &HFFFFFF}, Pixels(Pcx(1, 1, 9, 2, {&H80, &H80})))
        ' Pixel 0 has planes 0 and 2 set (index 5), pixel 1 planes 1 and 3 (index 10).
        Assert.Equal({Header(5), Header(10)}, Pixels(Pcx(1, 4, 2, 2, {&H80, 0, &H40, 0, &H80, 0, &H40, 0})))
    End Sub

    <Fact>
    Public Sub RejectsOtherLayouts()
        Dim e = Assert.Throws(Of Exception)(Function() New PcxDecoder().DecodeFrame(Pcx(2, 1, 2, 2, {0, 0})))
        Assert.Contains("Unsupported", e.Message)
    End Sub
End Class
