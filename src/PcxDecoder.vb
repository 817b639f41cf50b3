Imports System.IO

Public Class PcxDecoder
    ''' <summary>
    ''' Holds the decoded header values and a Color grid indexed (x, y). Palette stays Nothing for
    ''' 3-plane images.
    ''' </summary>
    Public Class PcxFrame
        Public Width As Integer
        Public Height As Integer
        Public BitsPerPixel As Integer
        Public NPlanes As Integer
        Public BytesPerLine As Integer
        Public Palette As Color()
        Public Pixels As Color(,)
    End Class

    ''' <summary>
    ''' Reads the 128-byte header field by field and RLE-decodes the raster into a byte list. It
    ''' then converts pixels by the planes/bits combination, and any unsupported combination throws.
    ''' </summary>
    Public Function DecodeFrame(data As Byte()) As PcxFrame
        Using ms As New MemoryStream(data)
            Using br As New BinaryReader(ms)
                Dim frame As New PcxFrame()

                Dim manufacturer As Byte = br.ReadByte()
                Dim version As Byte = br.ReadByte()
                Dim encode As Byte = br.ReadByte()
                frame.BitsPerPixel = br.ReadByte()
                Dim xMin As UInt16 = br.ReadUInt16()
                Dim yMin As UInt16 = br.ReadUInt16()
                Dim xMax As UInt16 = br.ReadUInt16()
                Dim yMax As UInt16 = br.ReadUInt16()
                Dim hDpi As UInt16 = br.ReadUInt16()
                Dim vDpi As UInt16 = br.ReadUInt16()
                ' This is the 16-entry, 3-bytes-per-entry palette stored inside the header.
                Dim colorData As Byte() = br.ReadBytes(48)
                Dim reserved As Byte = br.ReadByte()
                frame.NPlanes = br.ReadByte()
                frame.BytesPerLine = br.ReadUInt16()
                Dim paletteType As UInt16 = br.ReadUInt16()
                Dim hscreenSize As UInt16 = br.ReadUInt16()
                Dim vscreenSize As UInt16 = br.ReadUInt16()
                ' Skips filler so that the stream sits at byte 128, where the raster begins.
                br.ReadBytes(54)

                ' The bounds are inclusive, so xMin 0 and xMax 639 give width 640.
                frame.Width = (xMax - xMin) + 1
                frame.Height = (yMax - yMin) + 1

                Dim raster As New List(Of Byte)()
                ' Decoding stops once BytesPerLine*NPlanes*Height bytes exist or the input ends. A
                ' final run can overshoot that target by up to 62 bytes.
                While ms.Position < ms.Length AndAlso raster.Count < frame.BytesPerLine * frame.NPlanes * frame.Height
                    Dim b As Byte = br.ReadByte()
                    ' When the top two bits are set, the low six bits give a repeat count for the
                    ' next byte. For example, 0xC5 followed by 0x20 adds five 0x20 bytes, and a
                    ' count of 0 stores the marker byte itself.
                    If (b And &HC0) = &HC0 Then
                        Dim count As Integer = b And &H3F
                        If count > 0 Then
                            Dim val As Byte = br.ReadByte()
                            For i As Integer = 1 To count
                                raster.Add(val)
                            Next
                        Else
                            raster.Add(b)
                        End If
                    Else
                        raster.Add(b)
                    End If
                End While

                ' Pixels not covered by a short raster keep the default all-zero Color.
                frame.Pixels = New Color(frame.Width - 1, frame.Height - 1) {}

                If frame.NPlanes = 1 AndAlso frame.BitsPerPixel = 8 Then
                    ' A 256-color palette occupies the last 769 bytes: a 0x0C marker followed by
                    ' 768 RGB bytes. Requiring vgaPos > 128 keeps the check past the header.
                    Dim vgaPos = data.Length - 769
                    Dim palette As Color()
                    If vgaPos > 128 AndAlso data(vgaPos) = &HC Then
                        palette = New Color(255) {}
                        For i As Integer = 0 To 255
                            Dim r = data(vgaPos + 1 + i * 3)
                            Dim g = data(vgaPos + 1 + i * 3 + 1)
                            Dim b = data(vgaPos + 1 + i * 3 + 2)
                            palette(i) = Color.FromArgb(r, g, b)
                        Next
                    Else
                        ' ReadBytes returns fewer than 48 bytes only if the data ended early. Here
                        ' the header's 16 colors are used and slots 16..255 fall back to a gray
                        ' ramp.
                        If colorData.Length >= 48 Then
                            palette = New Color(255) {}
                            For i As Integer = 0 To 15
                                Dim r = colorData(i * 3)
                                Dim g = colorData(i * 3 + 1)
                                Dim b = colorData(i * 3 + 2)
                                palette(i) = Color.FromArgb(r, g, b)
                            Next

                            For i As Integer = 16 To 255
                                palette(i) = Color.FromArgb(i, i, i)
                            Next
                        Else
                            palette = New Color(255) {}
                            For i As Integer = 0 To 255
                                palette(i) = Color.FromArgb(i, i, i)
                            Next
                        End If
                    End If

                    frame.Palette = palette


                    For yp As Integer = 0 To frame.Height - 1
                        For xp As Integer = 0 To frame.Width - 1
                            ' There is one byte per pixel. Rows advance by BytesPerLine, which can
                            ' exceed Width because of padding.
                            Dim offset As Integer = yp * frame.BytesPerLine + xp
                            If offset < raster.Count Then
                                Dim index As Byte = raster(offset)
                                frame.Pixels(xp, yp) = palette(index)
                            End If
                        Next
                    Next

                ElseIf frame.NPlanes = 3 AndAlso frame.BitsPerPixel = 8 Then

                    For y As Integer = 0 To frame.Height - 1
                        ' Each scanline holds a full R plane, then G, then B, each BytesPerLine
                        ' long. With BytesPerLine 100, pixel x's G byte sits at y*300+100+x.
                        Dim rowBase As Integer = y * frame.NPlanes * frame.BytesPerLine
                        For x As Integer = 0 To frame.Width - 1

                            Dim rOff As Integer = rowBase + x
                            Dim gOff As Integer = rowBase + frame.BytesPerLine + x
                            Dim bOff As Integer = rowBase + frame.BytesPerLine * 2 + x
                            If rOff < raster.Count AndAlso gOff < raster.Count AndAlso bOff < raster.Count Then
                                Dim r = raster(rOff)
                                Dim g = raster(gOff)
                                Dim b = raster(bOff)
                                frame.Pixels(x, y) = Color.FromArgb(r, g, b)
                            End If
                        Next
                    Next

                ElseIf frame.NPlanes = 1 AndAlso frame.BitsPerPixel = 4 Then

                    frame.Palette = New Color(15) {}
                    For i As Integer = 0 To 15
                        Dim r = colorData(i * 3)
                        Dim g = colorData(i * 3 + 1)
                        Dim b = colorData(i * 3 + 2)
                        frame.Palette(i) = Color.FromArgb(r, g, b)
                    Next


                    For yp As Integer = 0 To frame.Height - 1
                        For xp As Integer = 0 To frame.Width - 1
                            ' Two pixels share a byte, and the even x takes the high nibble.
                            Dim offset As Integer = yp * frame.BytesPerLine + xp \ 2
                            If offset < raster.Count Then
                                Dim b As Byte = raster(offset)
                                Dim idx As Integer = If((xp And 1) = 0, (b >> 4) And 15, b And 15)
                                frame.Pixels(xp, yp) = frame.Palette(idx)
                            End If
                        Next
                    Next

                ElseIf frame.NPlanes = 1 AndAlso frame.BitsPerPixel = 1 Then

                    frame.Palette = New Color(1) {}
                    frame.Palette(0) = Color.Black
                    frame.Palette(1) = Color.White

                    For yp As Integer = 0 To frame.Height - 1
                        For xp As Integer = 0 To frame.Width - 1
                            ' One bit per pixel, most significant bit first: 0 is black and 1 is
                            ' white.
                            Dim offset As Integer = yp * frame.BytesPerLine + xp \ 8
                            If offset < raster.Count Then
                                Dim b As Byte = raster(offset)
                                Dim bit As Integer = 7 - (xp Mod 8)
                                Dim idx As Integer = (b >> bit) And 1
                                frame.Pixels(xp, yp) = frame.Palette(idx)
                            End If
                        Next
                    Next

                ElseIf frame.NPlanes = 4 AndAlso frame.BitsPerPixel = 1 Then

                    frame.Palette = New Color(15) {}
                    For i As Integer = 0 To 15
                        Dim r = colorData(i * 3)
                        Dim g = colorData(i * 3 + 1)
                        Dim b = colorData(i * 3 + 2)
                        frame.Palette(i) = Color.FromArgb(r, g, b)
                    Next

                    For yp As Integer = 0 To frame.Height - 1
                        For xp As Integer = 0 To frame.Width - 1
                            ' Each plane contributes one bit of the index, with plane p giving bit
                            ' p. For example, bits set in planes 0 and 2 make index 5.
                            Dim index As Integer = 0
                            For p As Integer = 0 To frame.NPlanes - 1
                                Dim offset As Integer = yp * frame.BytesPerLine * frame.NPlanes + p * frame.BytesPerLine + xp \ 8
                                If offset < raster.Count Then
                                    Dim b As Byte = raster(offset)
                                    Dim bit As Integer = 7 - (xp Mod 8)
                                    Dim plane As Integer = (b >> bit) And 1
                                    index = index Or (plane << p)
                                End If
                            Next
                            frame.Pixels(xp, yp) = frame.Palette(index And 15)
                        Next
                    Next
                Else
                    ' Any other pairing, for example 3 planes at 1 bit, ends up here.
                    Throw New Exception("Unsupported PCX format: Planes=" & frame.NPlanes & ", BPP=" & frame.BitsPerPixel)
                End If

                Return frame
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Copies the frame pixel by pixel into a 24bpp bitmap, so any alpha is dropped.
    ''' </summary>
    Public Shared Function ToBitmap(frame As PcxFrame) As Bitmap
        Dim bmp As New Bitmap(frame.Width, frame.Height, Imaging.PixelFormat.Format24bppRgb)
        For y As Integer = 0 To frame.Height - 1
            For x As Integer = 0 To frame.Width - 1
                bmp.SetPixel(x, y, frame.Pixels(x, y))
            Next
        Next
        Return bmp
    End Function
End Class
