Imports System.Drawing.Imaging

Public Class MedianCutQuantizerTests
    ''' <summary>
    ''' Colours repeat cyclically along a single row.
    ''' </summary>
    Private Shared Function Picture(width As Integer, ParamArray colours As Color()) As Bitmap
        Dim bmp As New Bitmap(width, 1)
        For x = 0 To width - 1
            bmp.SetPixel(x, 0, colours(x Mod colours.Length))
        Next
        Return bmp
    End Function

    Private Shared Function Rgb(c As Color) As Integer
        Return c.ToArgb() And &HFFFFFF
    End Function

    <Fact>
    Public Sub CreatesAPaletteOfTheAverageOfEachBox()
        Dim palette = New MedianCutQuantizer(2).CreatePalette(Picture(4, Color.FromArgb(0, 0, 0), Color.FromArgb(10, 20, 0), Color.FromArgb(250, 200, 100), Color.FromArgb(250, 200, 100)))
        ' The dark pair averages to (5, 10, 0) and the two identical light pixels stay (250, 200,
        ' 100); the palette is sorted because its order is not asserted.
        Assert.Equal({&H50A00, &HFAC864}, palette.Select(AddressOf Rgb).OrderBy(Function(c) c))
    End Sub

    <Theory>
    <InlineData(1, 2)>
    <InlineData(1000, 256)>
    Public Sub KeepsTheColourCountWithinTwoAnd256(colours As Integer, expected As Integer)
        Dim bmp As New Bitmap(20, 15)
        For i = 0 To 299
            ' This gives 300 distinct colours: red is i mod 256, green is 0 or 1, and blue is 7.
            bmp.SetPixel(i Mod 20, i \ 20, Color.FromArgb(i Mod 256, i \ 256, 7))
        Next
        ' A request for 1 colour rises to 2, and 1000 is capped at 256, which 300 distinct colours
        ' can fill.
        Assert.Equal(expected, New MedianCutQuantizer(colours).CreatePalette(bmp).Count)
    End Sub

    <Fact>
    Public Sub QuantizesEachPixelToTheNearestPaletteEntry()
        Dim result = New MedianCutQuantizer(2).Quantize(Picture(4, Color.FromArgb(0, 0, 0), Color.FromArgb(10, 10, 10), Color.FromArgb(250, 250, 250), Color.FromArgb(250, 250, 250)))
        Assert.Equal(PixelFormat.Format1bppIndexed, result.PixelFormat)
        ' With two colours the result is 1 bit per pixel, and 0 and 10 average to 5, or &H050505.
        Assert.Equal({&H50505, &H50505, &HFAFAFA, &HFAFAFA}, Enumerable.Range(0, 4).Select(Function(x) Rgb(result.GetPixel(x, 0))))
    End Sub

    <Theory>
    <InlineData(16, PixelFormat.Format4bppIndexed)>
    <InlineData(17, PixelFormat.Format8bppIndexed)>
    Public Sub UsesFourBitsUpTo16ColoursAndEightAbove(colours As Integer, format As PixelFormat)
        Dim source = Picture(9, Color.Red, Color.Lime, Color.Blue)
        Dim result = New MedianCutQuantizer(colours).Quantize(source)
        Assert.Equal(format, result.PixelFormat)
        ' Three distinct colours fit either palette exactly, so the pixel format depends only on
        ' the requested count.
        Assert.Equal(Enumerable.Range(0, 9).Select(Function(x) Rgb(source.GetPixel(x, 0))), Enumerable.Range(0, 9).Select(Function(x) Rgb(result.GetPixel(x, 0))))
    End Sub
End Class
