' Tests of modDC: device contexts drawn through modDC's own members (over the Windows DLL stand-in),
' with the pixels read back.
Public Class ModDCTests

    ''' <summary>
    ''' VB's RGB packs red into the low byte (r + g × 256 + b × 65536), which is why the text test
    ''' masks pixels with &amp;HFF.
    ''' </summary>
    Private ReadOnly White As Integer = RGB(255, 255, 255)
    Private ReadOnly Black As Integer = RGB(0, 0, 0)

    Private Shared Function Px(ByVal dc As Integer, ByVal x As Integer, ByVal y As Integer) As Integer
        Return hDC_GetPixel(dc, x, y)
    End Function

    <Fact>
    Public Sub Create_GivesADCOfTheSizeAndColour()
        Dim dc As Integer = hDC_Create(40, 30, 24, RGB(255, 0, 0))
        Assert.NotEqual(0, dc)
        Dim w As Integer, h As Integer
        hDC_GetDimensions(dc, w, h)
        Assert.Equal(40, w)
        Assert.Equal(30, h)
        Assert.Equal(RGB(255, 0, 0), Px(dc, 0, 0))
        Assert.Equal(RGB(255, 0, 0), Px(dc, 39, 29))
        ' A coordinate outside the DC returns -1 rather than a colour; x = 40 is one column past
        ' the last one.
        Assert.Equal(-1, Px(dc, 40, 0))
        Assert.True(hDC_Destroy(dc))
    End Sub

    <Fact>
    Public Sub DrawRect_FillsBothCornersAndNoMore()
        Dim dc As Integer = hDC_Create(50, 50, 32, White)
        ' The corners may be given in either order and are inclusive: the fill covers x 10 to 20
        ' and y 10 to 15, and the three white points each lie one pixel outside that area.
        hDC_DrawRect(dc, 20, 15, 10, 10, RGB(0, 0, 255))
        Assert.Equal(RGB(0, 0, 255), Px(dc, 10, 10))
        Assert.Equal(RGB(0, 0, 255), Px(dc, 20, 15))
        Assert.Equal(White, Px(dc, 9, 10))
        Assert.Equal(White, Px(dc, 21, 15))
        Assert.Equal(White, Px(dc, 20, 16))
        ' The transparent branch stretches a one-colour DC over the same area.
        hDC_DrawRect(dc, 30, 30, 35, 36, RGB(0, 128, 0), True)
        Assert.Equal(RGB(0, 128, 0), Px(dc, 30, 30))
        Assert.Equal(RGB(0, 128, 0), Px(dc, 35, 36))
        Assert.Equal(White, Px(dc, 36, 36))
        hDC_Destroy(dc)
    End Sub

    <Fact>
    Public Sub DrawPolygon_FillsInsideAndDrawsBorder()
        Dim dc As Integer = hDC_Create(60, 60, 24, White)
        Dim xs() As Integer = {50, 30}
        Dim ys() As Integer = {10, 50}
        Dim pen As Integer = hPen_CreateSolidPen(1, Black)
        Dim brush As Integer = hBrush_CreateSolidBrush(RGB(0, 255, 0))
        ' The coordinate lists hold absolute points, and 10, 10 is the starting point, so the
        ' shape is the triangle (10, 10), (50, 10), (30, 50); (30, 20) lies inside it and (5, 45)
        ' and (55, 45) lie outside.
        hDC_DrawPolygon(dc, 10, 10, xs, ys, 2, pen, brush, True, True)
        Assert.Equal(RGB(0, 255, 0), Px(dc, 30, 20))
        Assert.Equal(Black, Px(dc, 10, 10))
        Assert.Equal(Black, Px(dc, 30, 10))
        Assert.Equal(White, Px(dc, 5, 45))
        Assert.Equal(White, Px(dc, 55, 45))
        hBrush_Destroy(brush)
        hPen_Destroy(pen)

        ' Without fill only the open outline start, p0, p1 is drawn.
        Dim dc2 As Integer = hDC_Create(60, 60, 24, White)
        hDC_DrawPolygon(dc2, 10, 10, xs, ys, 2, hPen_CreateSolidPen(1, Black), 0, True, False)
        ' (30, 10) lies on the edge from the start to (50, 10), and (40, 30) is the midpoint of
        ' the edge from (50, 10) to (30, 50); the closing edge and the interior stay white.
        Assert.Equal(Black, Px(dc2, 30, 10))
        Assert.Equal(Black, Px(dc2, 40, 30))
        Assert.Equal(White, Px(dc2, 30, 20))
        hDC_Destroy(dc)
        hDC_Destroy(dc2)
    End Sub

    <Fact>
    Public Sub DrawMultiPolygon_FillsEachPolygonOfItsCounts()
        Dim dc As Integer = hDC_Create(60, 30, 24, White)
        Dim pts() As Point = {New Point(0, 0), New Point(20, 0), New Point(0, 20), New Point(40, 0), New Point(59, 0), New Point(59, 20)}
        Dim counts() As Integer = {3, 3}
        Dim brush As Integer = hBrush_CreateSolidBrush(RGB(0, 255, 0))
        ' The counts split the six points into two triangles, the first three at the left and the
        ' last three at the right, each filled on its own; (30, 25) lies below both.
        hDC_DrawMultiPolygon(dc, pts, counts, 6, 0, brush, False, True)
        Assert.Equal(RGB(0, 255, 0), Px(dc, 4, 4))
        Assert.Equal(RGB(0, 255, 0), Px(dc, 55, 4))
        Assert.Equal(White, Px(dc, 30, 25))
        hBrush_Destroy(brush)
        hDC_Destroy(dc)
    End Sub

    <Fact>
    Public Sub DrawText_DrawsGlyphsInsideTheTextBox()
        Dim dc As Integer = hDC_Create(300, 80, 24, White)
        Dim tw As Integer, th As Integer
        TTF_GetTextDimensions("HELLO", "Arial", 30, False, False, False, False, tw, th)
        Assert.True(tw > 30 AndAlso th >= 25, "extent " & tw & "x" & th)
        hDC_DrawText(dc, "HELLO", 20, 10, "Arial", 30, False, False, False, False, 0, RGB(0, 0, 0))
        Dim dark As Integer = 0, minX As Integer = 999, minY As Integer = 999, maxX As Integer = -1, maxY As Integer = -1
        For y As Integer = 0 To 79
            For x As Integer = 0 To 299
                Dim c As Integer = Px(dc, x, y)
                ' Masking with &HFF keeps the red byte, and a red value under 128 counts the pixel
                ' as dark.
                If (c And &HFF) < 128 Then
                    dark += 1
                    minX = Math.Min(minX, x) : maxX = Math.Max(maxX, x)
                    minY = Math.Min(minY, y) : maxY = Math.Max(maxY, y)
                End If
            Next
        Next
        Assert.True(dark > 100, "dark pixels " & dark)
        Assert.True(minX >= 20 AndAlso minY >= 10, "text starts at " & minX & "," & minY)
        ' The glyphs must fall inside the box from (20, 10) with the measured extent tw × th,
        ' allowing up to 2 pixels beyond tw horizontally and none beyond th vertically.
        Assert.True(maxX < 20 + tw + 2 AndAlso maxY < 10 + th + 1, "text ends at " & maxX & "," & maxY)
        hDC_Destroy(dc)
    End Sub

    <Fact>
    Public Sub CopySectionInTiles_CopiesScalesAndKeysOutWhite()
        Dim src As Integer = hDC_Create(30, 20, 24, RGB(255, 0, 0))
        hDC_DrawRect(src, 15, 0, 29, 19, RGB(0, 0, 255))
        Dim dst As Integer = hDC_Create(80, 50, 24, White)
        ' Scaled two times at an offset.
        hDC_CopySection_InTiles(src, dst, 0, 0, -1, -1, 10, 5, 60, 40)
        Assert.Equal(RGB(255, 0, 0), Px(dst, 10, 5))
        Assert.Equal(RGB(255, 0, 0), Px(dst, 39, 44))
        Assert.Equal(RGB(0, 0, 255), Px(dst, 40, 5))
        Assert.Equal(RGB(0, 0, 255), Px(dst, 69, 44))
        Assert.Equal(White, Px(dst, 9, 5))
        Assert.Equal(White, Px(dst, 70, 44))
        Assert.Equal(White, Px(dst, 40, 45))

        ' SRCAND: white source leaves the destination; black source darkens it.
        Dim mark As Integer = hDC_Create(10, 10, 24, White)
        hDC_DrawRect(mark, 2, 2, 4, 4, Black)
        Dim green As Integer = hDC_Create(10, 10, 24, RGB(0, 200, 0))
        ' &H8800C6 is the GDI raster operation SRCAND, so green AND white stays green, and green
        ' AND black becomes black.
        hDC_CopySection_InTiles(mark, green, 0, 0, -1, -1, 0, 0, -1, -1, True, False, &H8800C6)
        Assert.Equal(RGB(0, 200, 0), Px(green, 0, 0))
        Assert.Equal(Black, Px(green, 3, 3))

        ' A transparent colour keys it out of the copy.
        Dim red As Integer = hDC_Create(10, 10, 24, RGB(255, 0, 0))
        ' With White given as the transparent colour, the white source pixels are not copied, so
        ' the red background stays red and only the black square appears.
        hDC_CopySection_InTiles(mark, red, 0, 0, -1, -1, 0, 0, -1, -1, False, False, &H8800C6, White)
        Assert.Equal(RGB(255, 0, 0), Px(red, 0, 0))
        Assert.Equal(Black, Px(red, 4, 4))

        ' More than one tile of 1000 pixels.
        Dim wide As Integer = hDC_Create(1500, 4, 24, White)
        ' A 1500-pixel width needs two tiles of 1000; the black column at x 1200 and 1201 lies in
        ' the second tile, and x 999 is the last column of the first tile.
        hDC_DrawRect(wide, 1200, 0, 1201, 3, Black)
        Dim wideCopy As Integer = hDC_Create(1500, 4, 24, RGB(0, 0, 255))
        hDC_CopySection_InTiles(wide, wideCopy)
        Assert.Equal(Black, Px(wideCopy, 1200, 2))
        Assert.Equal(White, Px(wideCopy, 999, 2))
        Assert.Equal(White, Px(wideCopy, 1499, 3))
        For Each dc As Integer In New Integer() {src, dst, mark, green, red, wide, wideCopy}
            hDC_Destroy(dc)
        Next
    End Sub

    ''' <summary>Bits as "0"/"1" text to a string of byte characters, padded with zero bits.</summary>
    Private Shared Function BitsToData(ByVal bits As String) As String
        ' Padding with zeros brings the length to a whole number of bytes, and each 8-bit group
        ' becomes one Chr; for example "1011" becomes "10110000", which is Chr(176).
        While bits.Length Mod 8 <> 0
            bits &= "0"
        End While
        Dim sb As New System.Text.StringBuilder()
        For i As Integer = 0 To bits.Length - 1 Step 8
            sb.Append(Chr(Convert.ToInt32(bits.Substring(i, 8), 2)))
        Next
        Return sb.ToString()
    End Function

    <Fact>
    Public Sub DrawImageDataGroup4_MatchesItsRaster()
        ' 16 x 4 pixels: rows 0 and 1 black at 4..11, row 2 black at 2..13, row 3 white.
        Dim raster() As String = {"0000111111110000", "0000111111110000", "0011111111111100", "0000000000000000"}
        ' T.6 codes: row 0 horizontal (001, white 4 = 1011, black 8 = 000101) then V0 (1);
        ' row 1 three V0; row 2 VL2 (000010), VR2 (000011), V0; row 3 pass (0001), V0; then EOFB.
        Dim bits As String = "001" & "1011" & "000101" & "1" &
                             "1" & "1" & "1" &
                             "000010" & "000011" & "1" &
                             "0001" & "1" &
                             "000000000001" & "000000000001"
        Dim dc As Integer = hDC_Create(16, 4, 24, White)
        ' Each row is decoded against the row above it, so V0 repeats a change position; in row 2,
        ' VL2 moves the black start from 4 to 2 and VR2 moves its end from 12 to 14, giving black
        ' at 2 to 13.
        Assert.True(hDC_DrawImageDataS_Group4(dc, BitsToData(bits), 16, 4, 0, 0, 0, False, False, Black, False))
        For y As Integer = 0 To 3
            Dim row As String = ""
            For x As Integer = 0 To 15
                row &= If(Px(dc, x, y) = Black, "1", "0")
            Next
            Assert.Equal(raster(y), row)
        Next
        hDC_Destroy(dc)
    End Sub

    <Fact>
    Public Sub DrawImageDataRL4_EndsOnEmptyDataAndOnAnUnknownCode()
        Dim dc As Integer = hDC_Create(8, 2, 24, White)
        ' Empty data returns True and draws nothing.
        Assert.True(hDC_DrawImageDataS_RL4(dc, "", 8, 2))
        ' After the 4-byte header, 11111100 is no RL4 code: the decode stops there.
        Dim data As String = Chr(0) & Chr(0) & Chr(0) & Chr(0) & Chr(&HFC)
        ' The decode runs on a task with a 10-second wait, so a decode that never stops fails the
        ' test instead of hanging the run.
        Dim decode = System.Threading.Tasks.Task.Run(Function() hDC_DrawImageDataS_RL4(dc, data, 8, 2))
        Assert.True(decode.Wait(10000), "the decode does not end")
        Assert.Equal(White, Px(dc, 0, 0))
        hDC_Destroy(dc)
    End Sub

    <Fact>
    Public Sub AdjustImageBitsToByteBoundary_StartsEachRowOnAByte()
        ' Three rows of 10 bits, packed: 1111111111 0000000001 1000000000.
        Dim data() As Byte = {&HFF, &HC0, &H18, &H0}
        ArrayB_AdjustImageBitsToByteBoundary(data, 10, 30)
        ' Each 10-bit row is padded to 16 bits: the first row becomes FF C0, the second (its last
        ' bit set) 00 40, and the third (its first bit set) 80 00.
        Assert.Equal(New Byte() {&HFF, &HC0, &H0, &H40, &H80, &H0}, data)
    End Sub

    <Fact>
    Public Sub SaveToFile_WritesAReadableImage()
        Dim dc As Integer = hDC_Create(64, 48, 24, White)
        hDC_DrawRect(dc, 0, 0, 31, 47, RGB(200, 0, 0))
        For Each ext As String In New String() {".png", ".bmp", ".tif"}
            Dim fn As String = Path.Combine(Path.GetTempPath(), "moddc_test_" & Guid.NewGuid().ToString("N") & ext)
            Try
                ' The file type follows the extension, and all three formats are written at 300 ×
                ' 300 DPI.
                Assert.True(hDC_SaveToFile(dc, fn, 300, 300))
                Assert.True(File.Exists(fn), ext)
                Using img As New Bitmap(fn)
                    Assert.Equal(64, img.Width)
                    Assert.Equal(48, img.Height)
                    If ext <> ".tif" Then
                        Assert.Equal(Color.FromArgb(255, 200, 0, 0).ToArgb(), img.GetPixel(5, 5).ToArgb())
                        Assert.Equal(Color.White.ToArgb(), img.GetPixel(60, 40).ToArgb())
                    Else
                        ' The TIFF is written through a black and white DC: dark red becomes black.
                        Assert.Equal(Color.Black.ToArgb(), img.GetPixel(5, 5).ToArgb())
                        Assert.Equal(Color.White.ToArgb(), img.GetPixel(60, 40).ToArgb())
                    End If
                End Using
            Finally
                If File.Exists(fn) Then File.Delete(fn)
            End Try
        Next
        hDC_Destroy(dc)
    End Sub

    <Fact>
    Public Sub ColorRGB15_IgnoresTheUnusedTopBit()
        ' 555 pixel with the unused top bit set: red 31, green 0, blue 0.
        Dim r As Byte, g As Byte, b As Byte
        Color_RGB15_2_RGB_Byte(&H0, &HFC, r, g, b)
        Assert.Equal(New Byte() {255, 0, 0}, New Byte() {r, g, b})
        Dim ri As Integer, gi As Integer, bi As Integer
        Color_RGB15_2_RGB(&H0, &HFC, ri, gi, bi)
        ' The 5-bit red value of 31 becomes 255 in the byte variant, but 248 (31 × 8) in the
        ' integer variant.
        Assert.Equal(248, ri)
    End Sub

    <Fact>
    Public Sub CoordinateTranslate_MapsOntoADescendingOutputRange()
        ' A value of 50 in the range 0 to 101, mapped onto the descending range 100 to 0, must
        ' come out as 50.
        Assert.Equal(50, Coordinate_Translate(50, 0, 101, 100, 0))
    End Sub

End Class
