Imports System.Drawing.Imaging

' modTIF, modJPG, modTTF and clsConvert_DC2TIF, checked against files that System.Drawing writes or reads.
Public Class CodecTests

    Private Shared Function TempName(ByVal ext As String) As String
        Return Path.Combine(Path.GetTempPath(), "codec_" & Guid.NewGuid().ToString("N") & ext)
    End Function

    <Fact>
    Public Sub DC2TIF_Group3_IsReadBackBySystemDrawing()
        Dim tifName = TempName(".tif")
        ' The black column at x = 0 makes every row start with a black pixel, so each coded row
        ' must open with a white run of length 0, and the full-width band drawn next makes rows 20
        ' to 22 end on black.
        Dim src As Image = New Bitmap(150, 40)
        Using g = Graphics.FromImage(src)
            g.Clear(Color.White)
            g.FillRectangle(Brushes.Black, 0, 0, 1, 40)        'rows begin black
            g.FillRectangle(Brushes.Black, 0, 20, 150, 3)      'and end black
            g.FillRectangle(Brushes.Black, 30, 5, 90, 10)
            g.FillEllipse(Brushes.Black, 60, 24, 70, 14)
        End Using
        ' Takes a separate copy of the drawn pixels, so the comparison below reads a bitmap that
        ' the converter is never given.
        Dim original As New Bitmap(src)

        Assert.True(New clsConvert_DC2TIF().Convert_ImageToTIF_Group3_1D(src, tifName, 0, 0, 200, 200))

        Dim flags(1) As Integer, offsets() As Long = Nothing, count As Integer
        Assert.True(modTIF.TIFread_GetImageOffsetArray(tifName, offsets, count, 1))
        ' The CCITT flags are read from the first image's directory, which is found through the
        ' offset array filled by the previous call, and the first flag must come back as 1 for the
        ' file just written.
        Assert.True(modTIF.TIFread_GetImageCCITTflags(tifName, offsets(0), flags(0), flags(1)))
        Assert.Equal(1, flags(0))
        ' The bitmap is loaded from a MemoryStream over the file's bytes rather than from the
        ' path, so GDI+ holds no lock on the file and the File.Delete at the end can run.
        Using back As New Bitmap(New MemoryStream(File.ReadAllBytes(tifName)))
            Assert.Equal(150, back.Width)
            Assert.Equal(40, back.Height)
            For y = 0 To 39
                For x = 0 To 149
                    ' A bilevel TIFF keeps only black and white, so pixels are compared on the
                    ' test red < 128 rather than by exact colour; all 6000 pixels must agree.
                    Assert.Equal(original.GetPixel(x, y).R < 128, back.GetPixel(x, y).R < 128)
                Next
            Next
        End Using
        File.Delete(tifName)
    End Sub

    <Fact>
    Public Sub TIFread_ReadsATiffOfSystemDrawing()
        Dim tifName = TempName(".tif")
        ' The compression GDI+ picks for this TIFF is not fixed here, so the checks further on
        ' only tighten when the structure is reported as uncompressed.
        Using bmp As New Bitmap(123, 45, PixelFormat.Format32bppArgb)
            bmp.Save(tifName, ImageFormat.Tiff)
        End Using
        Dim offsets() As Long = Nothing, count As Integer
        Dim w, h, dpiX, dpiY, bpp As Integer, struct As String = ""
        Dim starts() As Long = Nothing, lens() As Integer = Nothing, strips, total As Integer

        Assert.True(modTIF.TIFread_GetImageOffsetArray(tifName, offsets, count, 1))
        Assert.Equal(1, count)
        Assert.True(modTIF.TIFread_GetImageInfo(tifName, offsets(0), w, h, dpiX, dpiY, bpp, struct))
        Assert.Equal(123, w)
        Assert.Equal(45, h)
        Assert.True(dpiX > 0 And dpiY > 0)
        Assert.True(modTIF.TIFread_GetImageDataPositions(tifName, offsets(0), starts, lens, strips, total))
        Assert.True(strips >= 1 And starts(0) > 0 And total > 0)
        ' Only uncompressed data has a predictable size: width × height × bpp \ 8, for example 123
        ' × 45 × 32 \ 8 = 22140 bytes when bpp is 32.
        If struct = "Uncompressed" Then Assert.Equal(123 * 45 * bpp \ 8, total)
        Using tifStream As New MemoryStream(File.ReadAllBytes(tifName))
            Dim sOffsets() As Long = Nothing
            ' The stream reader is given the whole stream's length and must find the same first
            ' directory offset as the file-based reader.
            Assert.True(modTIF.TIFstream_GetImageOffsetArray(tifStream, sOffsets, tifStream.Length, count, 0, 1))
            Assert.Equal(offsets(0), sOffsets(0))
        End Using
        File.Delete(tifName)
    End Sub

    <Fact>
    Public Sub JPGread_ReadsAJpegOfSystemDrawing()
        Dim jpgName = TempName(".jpg")
        Using bmp As New Bitmap(77, 33, PixelFormat.Format24bppRgb)
            bmp.Save(jpgName, ImageFormat.Jpeg)
        End Using
        Dim w, h, dpiX, dpiY, bpp, length As Integer, progressive As Boolean

        ' The reported length must equal the file's size in bytes, and the JPEG that GDI+ writes
        ' here is expected to be baseline, not progressive.
        Assert.True(modJPG.JPGread_GetImageInfo(jpgName, w, h, dpiX, dpiY, bpp, length, progressive, 1))
        Assert.Equal(77, w)
        Assert.Equal(33, h)
        Assert.Equal(24, bpp)
        Assert.Equal(CInt(New FileInfo(jpgName).Length), length)
        Assert.False(progressive)
        Using jpgStream As New MemoryStream(File.ReadAllBytes(jpgName))
            ' w is cleared first, so the 77 asserted next can only have come from the stream
            ' reader and not from the earlier file call.
            w = 0
            Assert.True(modJPG.JPGstream_GetImageInfo(jpgStream, w, h, dpiX, dpiY, bpp, length, progressive, 0))
            Assert.Equal(77, w)
        End Using
        File.Delete(jpgName)
    End Sub

    <Fact>
    Public Sub CCITT_RunLengthCodes_RoundTrip()
        Dim runLength, codeLen As Integer
        For Each isBlack In {False, True}
            For run = 0 To 3000
                ' Every run from 0 to 3000 is coded in both colours and decoded again; a "1" is
                ' appended after the code, and codeLen must still equal Len(code), so the decoder
                ' has to stop exactly where the code ends, makeup part and terminating part
                ' together.
                Dim code = modTIF.CCITT_GetHuffmanRunLengthCode(run, isBlack, "")
                Assert.True(modTIF.CCITT_GetHuffmanRunLength(code & "1", 1, isBlack, runLength, codeLen))
                Assert.Equal(run, runLength)
                Assert.Equal(Len(code), codeLen)
            Next
        Next
        ' EOL with fill bits ends on a byte boundary
        Dim eol = modTIF.CCITT_GetHuffmanRunLengthCode(-1, False, "101")
        ' With three bits "101" already pending, the EOL plus its fill bits must end on a byte
        ' boundary; a 12-bit EOL needs one fill bit, giving 3 + 13 = 16.
        Assert.Equal(0, (3 + Len(eol)) Mod 8)
        Assert.True(modTIF.CCITT_GetHuffmanRunLength(eol, 1, False, runLength, codeLen))
        ' Decoding the EOL gives the same -1 that was passed in to ask for it.
        Assert.Equal(-1, runLength)
    End Sub

    <Fact>
    Public Sub TIF_BuildFileHeaderStr_LZW_MakesALoadableTiff()
        ' TIFF LZW of 6 x 3 grey pixels: 0 0 0 255 255 255 / same / six times 128
        Dim lzwData() As Byte = {128, 0, 32, 79, 248, 36, 8, 1, 4, 127, 160, 33, 80, 184, 8}
        Dim header = modTIF.TIF_BuildFileHeaderStr_LZW(6, 3, 0, 0, 8, lzwData.Length, "")
        ' The header string holds one byte per character, so the TIFF is the header's bytes
        ' followed directly by the LZW data, whose count was given to the header builder.
        Dim tiff(Len(header) + lzwData.Length - 1) As Byte
        For i = 0 To Len(header) - 1
            ' Asc gives each character's code-page value, which is stored as the byte at the same
            ' position.
            tiff(i) = CByte(Asc(Mid(header, i + 1, 1)))
        Next
        Array.Copy(lzwData, 0, tiff, Len(header), lzwData.Length)
        Using bmp As New Bitmap(New MemoryStream(tiff))
            Assert.Equal(6, bmp.Width)
            Assert.Equal(0, bmp.GetPixel(0, 0).R)
            Assert.Equal(255, bmp.GetPixel(5, 1).R)
            Assert.Equal(128, bmp.GetPixel(3, 2).R)
        End Using
    End Sub

    <Fact>
    Public Sub TTFread_GetInfoForPDF_ReadsAFontFile()
        Dim ttfName = "/usr/share/fonts/truetype/dejavu/DejaVuSansMono.ttf"
        ' Without this font file the method returns before any assertion.
        If Not File.Exists(ttfName) Then Return
        Dim psName = "", fullName = ""
        Dim isDeco, isSerif, isMono, isItalic, isBold, capH, x0, y0, x1, y1, missW, stemV, charInc, vMaj, vMin, firstC, lastC As Integer
        Dim widths() As Integer = Nothing

        Assert.True(modTTF.TTFread_GetInfoForPDF(ttfName, psName, isDeco, isSerif, isMono, isItalic, isBold, capH, x0, y0, x1, y1, missW, stemV, charInc, fullName, vMaj, vMin, firstC, lastC, widths))
        Assert.Equal("DejaVuSansMono", psName)
        Assert.Equal(1, isMono)
        Assert.Equal(0, isBold)
        Assert.True(x1 > x0 And y1 > y0 And capH > 0)
        ' widths is indexed by character code, and a monospaced font gives "i" and "W" the same
        ' width.
        Assert.Equal(widths(Asc("i")), widths(Asc("W")))
        ' PDF glyph widths are in thousandths of the text size, so a monospaced width must lie
        ' between 500 and 700.
        Assert.True(widths(Asc("W")) > 500 And widths(Asc("W")) < 700)
    End Sub

End Class
