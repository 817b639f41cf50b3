' Shows how a program uses the library: reads IN, reduces it to COLOURS when given, writes OUT.
Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("usage: ImageAlchemy.Example IN OUT [COLOURS]")
            Return
        End If

        Dim picture As Bitmap
        ' The format is picked from the input's extension, ignoring case: IFF, ILBM and LBM files
        ' go to IlbmDecoder, PCX to PcxDecoder, and anything else is opened by the Bitmap
        ' constructor.
        Select Case Path.GetExtension(args(0)).ToLowerInvariant()
            Case ".iff", ".ilbm", ".lbm"
                picture = IlbmDecoder.ToBitmap(New IlbmDecoder().DecodeFrame(File.ReadAllBytes(args(0))))
            Case ".pcx"
                picture = PcxDecoder.ToBitmap(New PcxDecoder().DecodeFrame(File.ReadAllBytes(args(0))))
            Case Else
                picture = New Bitmap(args(0))
        End Select

        ' The optional third argument is the colour count; CInt throws if it is not a number.
        If args.Length > 2 Then picture = New MedianCutQuantizer(CInt(args(2))).Quantize(picture)

        ' Only a .pcx output name gives a PCX file; any other name is written as PNG data.
        If Path.GetExtension(args(1)).ToLowerInvariant() = ".pcx" Then
            PcxWriter.SavePcx(args(1), picture)
        Else
            picture.Save(args(1), Imaging.ImageFormat.Png)
        End If
    End Sub
End Module
