Public Class PcxWriterTests
    Friend Shared Function Save(picture As Bitmap) As Byte()
        Dim path = IO.Path.GetTempFileName()
        PcxWriter.SavePcx(path, picture)
        Dim data = File.ReadAllBytes(path)
        File.Delete(path)
        Return data
    End Function

    <Fact>
    Public Sub SavesFewColoursAsEightBitWithAVgaPalette()
        Dim picture As New Bitmap(3, 1)
        picture.SetPixel(0, 0, Color.FromArgb(10, 20, 30))
        picture.SetPixel(1, 0, Color.FromArgb(40, 50, 60))
        picture.SetPixel(2, 0, Color.FromArgb(10, 20, 30))
        Dim data = Save(picture)
        Assert.Equal({10, 5, 1, 8}, data.Take(4).Select(Function(b) CInt(b)))
        Assert.Equal(2, BitConverter.ToUInt16(data, 8))
        Assert.Equal(1, data(65))
        Assert.Equal(4, BitConverter.ToUInt16(data, 66))
        ' The line of indices 0, 1, 0 is padded to 4 bytes (the last two a run), then marker 12 and 256 colours.
        Assert.Equal({0, 1, &HC2, 0, 12, 10, 20, 30, 40, 50, 60, 0}, data.Skip(128).Take(12).Select(Function(b) CInt(b)))
        Assert.Equal(128 + 4 + 769, data.Length)
    End Sub

    <Fact>
    Public Sub SavesMoreColoursAsThreePlanesWithRunsAndEscapes()
        ' 257 colours: red is 200 throughout, green counts 0 to 255 then 0, blue is 0 then 1 at the end.
        Dim picture As New Bitmap(257, 1)
        For x = 0 To 256
            picture.SetPixel(x, 0, Color.FromArgb(200, x Mod 256, x \ 256))
        Next
        Dim expected As New List(Of Integer)
        ' 258 bytes a plane: 257 pixels and one byte of padding. Runs stop at 63.
        For i = 1 To 4
            expected.AddRange({&HFF, 200})
        Next
        expected.AddRange({&HC5, 200, 0})
        For g = 0 To 255
            If g >= 192 Then expected.Add(&HC1)
            expected.Add(g)
        Next
        expected.AddRange({&HC2, 0})
        For i = 1 To 4
            expected.AddRange({&HFF, 0})
        Next
        expected.AddRange({&HC4, 0, 1, 0})

        Dim data = Save(picture)
        Assert.Equal(3, data(65))
        Assert.Equal(258, BitConverter.ToUInt16(data, 66))
        Assert.Equal(expected, data.Skip(128).Select(Function(b) CInt(b)))
    End Sub
End Class
