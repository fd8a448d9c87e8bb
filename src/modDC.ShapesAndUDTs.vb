' Draws shapes, swaps colours and converts colour formats on GDI device contexts passed around as
' Integer handles. Win32 structures are kept as byte arrays: a UDT_Init routine sizes and zeroes
' the buffer, a UDT_Set routine writes each field at its byte offset, and the first byte is handed
' to a _NoUDT API wrapper in place of a structure. Drawing routines select a pen or brush into the
' DC, call the GDI primitive, then reselect the earlier objects. Those that select a pen or brush
' of their own delete it only after the earlier object is back. The colour routines convert
' between packed integers, RGB channels, 15-bit 555 pairs and HSV, and small helpers read, set and
' shift single bits of Integers and Bytes.
Partial Module modDC

    ''' <summary>
    ''' Replaces every pixel exactly equal to findClr with newClr, reading and writing one pixel at
    ''' a time through GetPixel and SetPixelV, so the number of GDI calls grows with width times
    ''' height. The bounds come from hDC_GetDimensions, and colours are compared as the raw values
    ''' GetPixel returns, with no tolerance.
    ''' </summary>
    Public Sub hDC_ReplaceColor(ByVal imgDC As Integer, ByVal findClr As Integer, ByVal newClr As Integer)

        Dim XX As Integer
        Dim YY As Integer

        Dim dibBPP As Integer
        Dim dibDIMx As Integer
        Dim dibDIMy As Integer
        Dim currClr As Integer

        ' If hDC_GetDimensions leaves either dimension at 0, the loops below run no iterations and
        ' nothing changes.
        Call hDC_GetDimensions(imgDC, dibDIMx, dibDIMy)

        For YY = 0 To dibDIMy - 1
            For XX = 0 To dibDIMx - 1
                currClr = (GetPixel(imgDC, XX, YY))
                If currClr = findClr Then
                    ' SetPixelV does not return the colour it set, which is not needed here.
                    Call SetPixelV(imgDC, XX, YY, newClr)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Works on a copy of the picture box image scaled to the box's current Width and Height, then
    ''' installs a fresh Bitmap made from that copy as the new Image. With no image, a blank bitmap
    ''' of the box size is used, so only pixels in that blank that already match findClr can change.
    ''' </summary>
    Public Sub PicBox_ReplaceColor(ByRef pBox As PictureBox, ByVal findClr As Integer, ByVal newClr As Integer)

        Dim tempIMG As System.Drawing.Bitmap
        Dim tempDC As Integer
        Dim tempImgGraphics As System.Drawing.Graphics

        If pBox.Image Is Nothing Then
            tempIMG = New System.Drawing.Bitmap(pBox.Width, pBox.Height)
        Else
            tempIMG = New System.Drawing.Bitmap(pBox.Image, pBox.Width, pBox.Height)
        End If

        tempImgGraphics = System.Drawing.Graphics.FromImage(tempIMG)
        tempDC = GetHdcOfImage(tempIMG)

        Call hDC_ReplaceColor(tempDC, findClr, newClr)

        ' The DC is released before the bitmap is copied, and the Graphics is disposed after that
        ' release; keep this order when editing.
        ReleaseHdcOfImage(tempIMG, tempDC)
        tempImgGraphics.Dispose()

        ' New Bitmap(tempIMG) makes a separate bitmap, so tempIMG can be disposed right after
        ' without affecting what the picture box shows.
        pBox.Image = New System.Drawing.Bitmap(tempIMG)
        tempIMG.Dispose()

    End Sub

    ''' <summary>
    ''' Builds a BITMAPINFO with a colour table and asks CreateDIBSection for a DIB section on
    ''' configDC, returning its handle and passing the pixel-bits pointer back through dibPointer.
    ''' Depths other than 1, 4, 8 or 16 are forced to 1. The table entry count handed to the builder
    ''' is 2 raised to the depth: 4 bpp gives 16 entries, 8 bpp gives 256 and 16 bpp gives 65536.
    ''' </summary>
    Private Function hDIB_Create_WithColorTable(ByVal configDC As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgBitsPerPixel As Integer, ByRef imgColorTable() As Integer, ByRef dibPointer As Integer) As Integer

        Dim newDIBsectionHandle As Integer
        Dim colortableEntryCount As Integer
        Dim bitmapDataSize As Integer
        Dim numBytesPerRow As Integer
        Dim bitmapInfoBytes() As Byte
        Dim lngRet As Integer
        Dim newDibPointer As Integer

        If (imgBitsPerPixel <> 1) And (imgBitsPerPixel <> 4) And (imgBitsPerPixel <> 8) And (imgBitsPerPixel <> 16) Then
            imgBitsPerPixel = 1
        End If

        numBytesPerRow = DIB_GetBytesPerScanLine(imgWidth, imgBitsPerPixel)
        ReDim bitmapInfoBytes(0)
        bitmapDataSize = 0

        colortableEntryCount = CInt(2 ^ imgBitsPerPixel)

        Call DIB_CreateBITMAPINFO_WithColorTable(imgWidth, imgHeight, imgBitsPerPixel, colortableEntryCount, imgColorTable, bitmapInfoBytes)

        ' The third argument is bitmapDataSize, still 0, which CreateDIBSection reads as
        ' DIB_RGB_COLORS, so the table holds RGB values rather than palette indices. The last two
        ' zeros ask for no file-mapping section.
        lngRet = CreateDIBSection_NoUDT(configDC, bitmapInfoBytes(0), bitmapDataSize, newDibPointer, 0, 0)
        dibPointer = newDibPointer

        hDIB_Create_WithColorTable = lngRet

    End Function

    ''' <summary>
    ''' Builds a LOGPALETTE in a byte buffer from the first colortableEntryCount colours of
    ''' imgColorTable and returns the handle from CreatePalette. &amp;H300 is written as the palette
    ''' version, and hPal_Destroy frees such a handle with DeleteObject.
    ''' </summary>
    Private Function hPal_Create(ByRef imgColorTable() As Integer, ByVal colortableEntryCount As Integer) As Integer

        Dim logPalBytes() As Byte
        Dim lngRet As Integer

        ReDim logPalBytes(0)

        Call UDT_InitLOGPALETTE(logPalBytes, colortableEntryCount)
        Call UDT_SetLOGPALETTE(logPalBytes, colortableEntryCount, &H300, imgColorTable)

        lngRet = CreatePalette_NoUDT(logPalBytes(0))
        hPal_Create = lngRet

    End Function

    Private Sub hPal_Destroy(ByVal hPal As Integer)

        Call DeleteObject(hPal)

    End Sub

    ''' <summary>
    ''' Returns a new pen handle that the caller frees with hPen_Destroy.
    ''' </summary>
    Public Function hPen_CreateSolidPen(ByVal penWidth As Integer, ByVal penColor As Integer) As Integer

        ' PS_SOLID

        hPen_CreateSolidPen = CreatePen(0, penWidth, penColor)

    End Function

    Public Function hPen_Create(ByVal penWidth As Integer, ByVal penColor As Integer, ByVal penStyle As Integer) As Integer

        If (penStyle <> 0) AndAlso (penWidth > 0) Then
            penStyle = penStyle
        End If

        ' The style goes straight to CreatePen, and the caller frees the returned pen with
        ' hPen_Destroy.
        hPen_Create = CreatePen(penStyle, penWidth, penColor)

    End Function

    Public Sub Color_HSV_2_RGB(ByVal Hvalue As Double, ByVal sValue As Double, ByVal vValue As Double, ByRef Rvalue As Integer, ByRef Gvalue As Integer, ByRef Bvalue As Integer)
        'Given:     H value (Hue/Color) as type Double - ranges from 0 to 360
        '           S value (Saturation/Color intensity) as type Double - ranges from 0 to 1
        '           V value (Value/grayscale) as type Double - ranges from 0 to 1
        'Returns:   RGB values (byRef) as ranges from 0 to 255 in type Integer
        Dim hueTemp As Double
        ' Zero saturation is grey: all three channels take V scaled to 255 and hue is ignored. V
        ' 0.5 gives 128 each, since CInt rounds 127.5 to the even 128.
        If sValue = 0 Then
            Rvalue = CInt(vValue * 255)
            Gvalue = CInt(vValue * 255)
            Bvalue = CInt(vValue * 255)
        Else
            Dim C1 As Double
            Dim C2 As Double
            Dim C3 As Double
            Dim hueOffset As Double
            Dim hueWhole As Integer

            ' The whole part picks one of six 60-degree sectors and the fraction places the hue
            ' within it. Example: H 90, S 1, V 1 gives sector 1 and fraction 0.5, so C1 is 0 and
            ' C2 and C3 are both 127.5.
            hueTemp = Hvalue / 60 'normalize h to be between 0-6.
            hueWhole = CInt(Fix(hueTemp))
            hueOffset = hueTemp - hueWhole 'fractional part of h
            C1 = vValue * (1 - sValue) * 255
            C2 = vValue * (1 - (sValue * hueOffset)) * 255
            C3 = vValue * (1 - (sValue * (1 - hueOffset))) * 255

            ' Each sector sets one channel to V and takes the other two from C1, the minimum, and
            ' either C2, which falls across the sector, or C3, which rises. The example above
            ' lands in Case 1 and gives R 128, G 255, B 0. H 360 yields sector 6 and a negative H
            ' a negative sector; neither matches a case, so the ByRef outputs keep what the caller
            ' passed in.
            Select Case hueWhole
                Case 0
                    Rvalue = CInt(vValue * 255)
                    Gvalue = CInt(C3)
                    Bvalue = CInt(C1)
                Case 1
                    Rvalue = CInt(C2)
                    Gvalue = CInt(vValue * 255)
                    Bvalue = CInt(C1)
                Case 2
                    Rvalue = CInt(C1)
                    Gvalue = CInt(vValue * 255)
                    Bvalue = CInt(C3)
                Case 3
                    Rvalue = CInt(C1)
                    Gvalue = CInt(C2)
                    Bvalue = CInt(vValue * 255)
                Case 4
                    Rvalue = CInt(C3)
                    Gvalue = CInt(C1)
                    Bvalue = CInt(vValue * 255)
                Case 5
                    Rvalue = CInt(vValue * 255)
                    Gvalue = CInt(C1)
                    Bvalue = CInt(C2)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Fills retBitmapInfoBytes with a BITMAPINFOHEADER for an uncompressed image with no colour
    ''' table. Depths other than 16, 24 or 32 fall back to 16.
    ''' </summary>
    Private Sub DIB_CreateBITMAPINFO(ByVal imgW As Integer, ByVal imgH As Integer, ByVal imgBPP As Integer, ByRef retBitmapInfoBytes() As Byte, ByVal dibDPIx As Integer, ByVal dibDPIy As Integer)

        'NOTE:      With no color table, the default biCompression member is 0. Also, the SizeImage member
        '           can be specified as zero when no compression is used. In this case, the actual image is
        '           calculated and updated with GetDIBits().
        Dim lngCalculatedSizeImage As Integer
        Dim biPelsPerMeterX As Integer
        Dim biPelsPerMeterY As Integer
        'We're dealing only with no color table selections...
        'So, only images with 16 (or higher) BitsPerPixel
        'qualify here.
        If (imgBPP <> 16) And (imgBPP <> 24) And (imgBPP <> 32) Then imgBPP = 16
        ' SizeImage is the scan-line byte count from DIB_GetBytesPerScanLine multiplied by the
        ' height.
        lngCalculatedSizeImage = DIB_GetBytesPerScanLine(imgW, imgBPP) * imgH
        ' 39.37 inches per metre converts DPI to the pixels-per-metre fields: 96 DPI gives
        ' 3779.52, stored as 3780.
        biPelsPerMeterX = CInt(dibDPIx * 39.37)
        biPelsPerMeterY = CInt(dibDPIy * 39.37)
        Call UDT_InitBITMAPINFO_NoColorTable(retBitmapInfoBytes)
        Call UDT_SetBITMAPINFO_NoColorTable(retBitmapInfoBytes, imgW, imgH, 1, CShort(imgBPP), 0, lngCalculatedSizeImage, biPelsPerMeterX, biPelsPerMeterY)
    End Sub

    ''' <summary>
    ''' Draws several polygons from one flat point list. polyPtCounts gives the number of points in
    ''' each polygon, and its length sets the polygon count handed to PolyPolygon, while
    ''' arrayItemCount is the total number of points copied. When fillInside is False no polygon
    ''' split is used: the points are joined in one open chain of lines with hPen.
    ''' </summary>
    Public Sub hDC_DrawMultiPolygon(ByVal imageDC As Integer, ByRef polyPtArray() As Point, ByRef polyPtCounts() As Integer, ByVal arrayItemCount As Integer, ByVal hPen As Integer, ByVal hBrush As Integer, ByVal drawBorder As Boolean, ByVal fillInside As Boolean)

        If arrayItemCount = 1 Then
            ' A count of 1 draws a single line from point 0 to point 1, so the array still needs
            ' two points.
            Call hDC_DrawLine_WithPen(imageDC, polyPtArray(0).X, polyPtArray(0).Y, polyPtArray(1).X, polyPtArray(1).Y, hPen)
        Else
            Dim polyCounts() As Integer
            Dim tmpFlag As Integer
            Dim i As Integer
            Dim pointBytes(,) As Byte
            Dim pointCount As Integer
            Dim oldBrush As Integer
            Dim oldPen As Integer
            Dim lngRet As Integer
            Dim tmpPOINTAPI() As Byte

            If Not fillInside Then
                ' arrayItemCount points give arrayItemCount - 1 segments, and the last point is
                ' not joined back to the first.
                For i = 0 To arrayItemCount - 1 - 1
                    Call hDC_DrawLine_WithPen(imageDC, polyPtArray(i).X, polyPtArray(i).Y, polyPtArray(i + 1).X, polyPtArray(i + 1).Y, hPen)
                Next
            Else
                ReDim tmpPOINTAPI(0)
                Call UDT_InitPOINTAPI(tmpPOINTAPI)

                pointCount = arrayItemCount
                ' Each row holds one point as 8 bytes in POINT layout, X then Y as 32-bit values.
                ' Since the second index varies fastest, the 2-D array is a contiguous POINT array
                ' starting at pointBytes(0, 0).
                ReDim pointBytes(pointCount - 1, 7)
                ' Assigning an array copies only the reference, so polyCounts is the caller's
                ' array itself.
                polyCounts = polyPtCounts

                For i = 0 To arrayItemCount - 1
                    Call UDT_SetPOINTAPI(tmpPOINTAPI, polyPtArray(i).X, polyPtArray(i).Y)
                    ' Each POINT is built in tmpPOINTAPI, then its 8 bytes are copied into row i.
                    Call CopyMemory_FromBYTEtoBYTE(pointBytes(i, 0), tmpPOINTAPI(0), 8)
                Next

                tmpFlag = 1
                oldPen = 0
                oldBrush = 0

                ' The pen is selected when a handle is given, or when drawBorder is False, in
                ' which case hPen is selected as given even if it is 0.
                If (hPen <> 0) Or (Not drawBorder) Then
                    oldPen = SelectObject(imageDC, hPen)
                End If
                ' Inside this branch fillInside is True, so only a nonzero hBrush is selected.
                If (hBrush <> 0) Or (Not fillInside) Then
                    oldBrush = SelectObject(imageDC, hBrush)
                End If

                If fillInside Then
                    ' PolyPolygon gets one polygon per entry of polyPtCounts and reads as many
                    ' points as those counts add up to. pointBytes holds only arrayItemCount
                    ' points, so the counts must add up to no more than that.
                    lngRet = PolyPolygon_NoUDT(imageDC, pointBytes(0, 0), polyCounts(0), UBound(polyCounts) + 1)
                Else
                    lngRet = Polyline_NoUDT(imageDC, pointBytes(0, 0), pointCount)
                End If

                ' Only objects given as nonzero handles are reselected, using the handles
                ' SelectObject returned.
                If hPen <> 0 Then
                    Call SelectObject(imageDC, oldPen)
                End If
                If hBrush <> 0 Then
                    Call SelectObject(imageDC, oldBrush)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws a polygon whose first vertex is (startPosX, startPosY), followed by arrayPosCount
    ''' vertices from the two coordinate arrays. Filled drawing passes all points to Polygon, which
    ''' closes the shape from the last vertex back to the start. Unfilled drawing joins the points
    ''' with separate lines and leaves the shape open.
    ''' </summary>
    Public Sub hDC_DrawPolygon(ByVal imageDC As Integer, ByVal startPosX As Integer, ByVal startPosY As Integer, ByRef arrayPosX() As Integer, ByRef arrayPosY() As Integer, ByVal arrayPosCount As Integer, ByVal hPen As Integer, ByVal hBrush As Integer, ByVal drawBorder As Boolean, ByVal fillInside As Boolean)

        If arrayPosCount = 1 Then
            Call hDC_DrawLine_WithPen(imageDC, startPosX, startPosY, arrayPosX(0), arrayPosY(0), hPen)
        Else
            Dim tmpFlag As Integer
            Dim i As Integer
            Dim pointBytes(,) As Byte
            Dim pointCount As Integer
            Dim oldBrush As Integer
            Dim oldPen As Integer
            Dim lngRet As Integer
            Dim tmpPOINTAPI() As Byte

            If Not fillInside Then
                ' Example: start (0,0) with X {10, 10} and Y {0, 10} draws (0,0)-(10,0) here and
                ' (10,0)-(10,10) in the loop.
                Call hDC_DrawLine_WithPen(imageDC, startPosX, startPosY, arrayPosX(0), arrayPosY(0), hPen)
                For i = 0 To arrayPosCount - 1 - 1
                    Call hDC_DrawLine_WithPen(imageDC, arrayPosX(i), arrayPosY(i), arrayPosX(i + 1), arrayPosY(i + 1), hPen)
                Next
            Else
                ReDim tmpPOINTAPI(0)
                Call UDT_InitPOINTAPI(tmpPOINTAPI)

                ' The start point takes row 0 and array entry i takes row i + 1, so 2 array
                ' entries make 3 points.
                pointCount = arrayPosCount + 1
                ReDim pointBytes(pointCount - 1, 7)

                Call UDT_SetPOINTAPI(tmpPOINTAPI, startPosX, startPosY)
                Call CopyMemory_FromBYTEtoBYTE(pointBytes(0, 0), tmpPOINTAPI(0), 8)

                For i = 0 To arrayPosCount - 1
                    Call UDT_SetPOINTAPI(tmpPOINTAPI, arrayPosX(i), arrayPosY(i))
                    Call CopyMemory_FromBYTEtoBYTE(pointBytes(i + 1, 0), tmpPOINTAPI(0), 8)
                Next

                tmpFlag = 1
                oldPen = 0
                oldBrush = 0

                If (hPen <> 0) Or (Not drawBorder) Then
                    oldPen = SelectObject(imageDC, hPen)
                End If
                ' fillInside is True in this branch, so only a nonzero brush is selected.
                If (hBrush <> 0) Or (Not fillInside) Then
                    oldBrush = SelectObject(imageDC, hBrush)
                End If

                If fillInside Then
                    lngRet = Polygon_NoUDT(imageDC, pointBytes(0, 0), pointCount)
                Else
                    lngRet = Polyline_NoUDT(imageDC, pointBytes(0, 0), pointCount)
                End If

                If hPen <> 0 Then
                    Call SelectObject(imageDC, oldPen)
                End If
                If hBrush <> 0 Then
                    Call SelectObject(imageDC, oldBrush)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws Bézier curves through PolyBezier from the start point plus arrayPosCount points.
    ''' PolyBezier takes the first point as the start and then three points per cubic segment, so
    ''' arrayPosCount should be a multiple of 3: 3 entries give 4 points and one curve, and 6 give 7
    ''' points and two curves. PolyBezier draws with the pen only, so the selected brush fills
    ''' nothing.
    ''' </summary>
    Public Sub hDC_DrawPolyBezier(ByVal imageDC As Integer, ByVal startPosX As Integer, ByVal startPosY As Integer, ByRef arrayPosX() As Integer, ByRef arrayPosY() As Integer, ByVal arrayPosCount As Integer, ByVal hPen As Integer, ByVal hBrush As Integer, ByVal drawBorder As Boolean, ByVal fillInside As Boolean)

        If arrayPosCount = 1 Then
            Call hDC_DrawLine_WithPen(imageDC, startPosX, startPosY, arrayPosX(0), arrayPosY(0), hPen)
        Else
            Dim tmpFlag As Integer
            Dim i As Integer
            Dim pointBytes(,) As Byte
            Dim pointCount As Integer
            Dim oldBrush As Integer
            Dim oldPen As Integer
            Dim lngRet As Integer
            Dim tmpPOINTAPI() As Byte

            ReDim tmpPOINTAPI(0)
            Call UDT_InitPOINTAPI(tmpPOINTAPI)

            pointCount = arrayPosCount
            ' The ReDim bound is inclusive, so this makes pointCount + 1 rows: row 0 for the start
            ' point and rows 1 to pointCount for the array entries.
            ReDim pointBytes(pointCount, 7)

            Call UDT_SetPOINTAPI(tmpPOINTAPI, startPosX, startPosY)
            Call CopyMemory_FromBYTEtoBYTE(pointBytes(0, 0), tmpPOINTAPI(0), 8)

            ' Row i takes array entry i - 1, shifting the array up by one row behind the start
            ' point.
            For i = 1 To pointCount
                Call UDT_SetPOINTAPI(tmpPOINTAPI, arrayPosX(i - 1), arrayPosY(i - 1))
                Call CopyMemory_FromBYTEtoBYTE(pointBytes(i, 0), tmpPOINTAPI(0), 8)
            Next

            tmpFlag = 1
            oldPen = 0
            oldBrush = 0

            If (hPen <> 0) Or (Not drawBorder) Then
                oldPen = SelectObject(imageDC, hPen)
            End If
            If (hBrush <> 0) Or (Not fillInside) Then
                oldBrush = SelectObject(imageDC, hBrush)
            End If

            ' pointCount is raised to include the start point before the call.
            pointCount = arrayPosCount + 1
            lngRet = PolyBezier_NoUDT(imageDC, pointBytes(0, 0), pointCount)

            If hPen <> 0 Then
                Call SelectObject(imageDC, oldPen)
            End If
            If hBrush <> 0 Then
                Call SelectObject(imageDC, oldBrush)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Paints the rectangle between two corners, both inclusive, after swapping coordinates so that
    ''' X1 &lt;= X2 and Y1 &lt;= Y2. Corners given in either order therefore give the same area.
    ''' </summary>
    Public Sub hDC_DrawRect(ByVal imageDC As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal rectColor As Integer, Optional ByVal DrawTransparent As Boolean = False)

        Dim rectBrush As Integer
        Dim rectWidth As Integer
        Dim rectHeight As Integer
        Dim rectBytes() As Byte
        Dim tmpDC As Integer
        Dim swapVal As Integer

        If X2 < X1 Then
            swapVal = X1
            X1 = X2
            X2 = swapVal
        End If
        If Y2 < Y1 Then
            swapVal = Y1
            Y1 = Y2
            Y2 = swapVal
        End If

        ReDim rectBytes(0)

        If Not DrawTransparent Then
            Call UDT_InitRECT(rectBytes)
            ' FillRect leaves out the right and bottom edges, so 1 is added to each. Corners
            ' (10,10) and (12,12) fill a 3 by 3 block.
            Call UDT_SetRECT(rectBytes, X1, Y1, X2 + 1, Y2 + 1)
            rectBrush = CreateSolidBrush(rectColor)
            ' FillRect does not need the brush selected into the DC, so the brush is deleted right
            ' after the call.
            Call FillRect_NoUDT(imageDC, rectBytes(0), rectBrush)
            Call DeleteObject(rectBrush)
        Else
            rectWidth = (X2 - X1 + 1) * 100
            rectHeight = (Y2 - Y1 + 1) * 100
            ' This path makes a 2 by 2, 24-bit DC from hDC_Create with rectColor. StretchBlt
            ' stretches its single source pixel at (0,0) over the whole inclusive rectangle with
            ' SRCCOPY, then the temporary DC is destroyed.
            tmpDC = hDC_Create(2, 2, 24, rectColor)
            Call StretchBlt(imageDC, X1, Y1, X2 - X1 + 1, Y2 - Y1 + 1, tmpDC, 0, 0, 1, 1, SRCCOPY)
            Call hDC_Destroy(tmpDC)
        End If

    End Sub

    ''' <summary>
    ''' Draws a filled circle of radius circleRadius with a 1-pixel pen and a brush, both in
    ''' circleColor, centred one pixel right of and one pixel below (X1, Y1).
    ''' </summary>
    Public Sub hDC_DrawCircle(ByVal imageDC As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal circleRadius As Integer, ByVal circleColor As Integer, Optional ByVal DrawTransparent As Boolean = False)

        Dim circleBrush As Integer
        Dim circlePen As Integer
        Dim oldBrush As Integer
        Dim oldPen As Integer
        Dim lngRet As Integer

        circleBrush = hBrush_CreateSolidBrush(circleColor)
        circlePen = hPen_CreateSolidPen(1, circleColor)
        oldBrush = SelectObject(imageDC, circleBrush)
        oldPen = SelectObject(imageDC, circlePen)

        ' The shift moves the bounding box by one pixel: centre (10,10) with radius 5 passes the
        ' box (6,6) to (16,16) to Ellipse.
        X1 = X1 + 1
        Y1 = Y1 + 1

        lngRet = Ellipse(imageDC, X1 - circleRadius, Y1 - circleRadius, X1 + circleRadius, Y1 + circleRadius)

        ' The original brush and pen are reselected before the temporary ones are destroyed, since
        ' GDI objects still selected into a DC should not be deleted.
        Call SelectObject(imageDC, oldBrush)
        Call SelectObject(imageDC, oldPen)
        Call hBrush_Destroy(circleBrush)
        Call hPen_Destroy(circlePen)

    End Sub

    ''' <summary>
    ''' Draws a circular arc with the caller's pen through AngleArc, centred at (X1, Y1), starting
    ''' at startAngle and sweeping sweepAngle degrees, with positive angles counterclockwise.
    ''' AngleArc also draws a straight line from the DC's current position to the start of the arc,
    ''' and leaves the current position at its end. It does not fill, so hBrush is only held in the
    ''' DC for the length of the call. The caller keeps ownership of both handles.
    ''' </summary>
    Public Sub hDC_DrawArc(ByVal imageDC As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal arcRadius As Integer, ByVal startAngle As Double, ByVal sweepAngle As Double, ByVal hPen As Integer, ByVal hBrush As Integer)

        Dim oldBrush As Integer
        Dim oldPen As Integer

        oldBrush = SelectObject(imageDC, hBrush)
        oldPen = SelectObject(imageDC, hPen)

        Call AngleArc(imageDC, X1, Y1, arcRadius, startAngle, sweepAngle)

        Call SelectObject(imageDC, oldBrush)
        Call SelectObject(imageDC, oldPen)

    End Sub

    ''' <summary>
    ''' Draws an ellipse in the bounding box (X1, Y1)-(X2, Y2), with the caller's pen for the
    ''' outline and the caller's brush for the interior, then reselects the previous objects. The
    ''' caller keeps ownership of both handles.
    ''' </summary>
    Public Sub hDC_DrawEllipseEX(ByVal imageDC As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal hPen As Integer, ByVal hBrush As Integer)

        Dim oldBrush As Integer
        Dim oldPen As Integer

        oldBrush = SelectObject(imageDC, hBrush)
        oldPen = SelectObject(imageDC, hPen)

        Call Ellipse(imageDC, X1, Y1, X2, Y2)

        Call SelectObject(imageDC, oldBrush)
        Call SelectObject(imageDC, oldPen)

    End Sub

    ''' <summary>
    ''' Fills an ellipse with a temporary solid brush of ellipseColor, while the outline uses
    ''' whatever pen is already selected into the DC. The brush is deselected before it is
    ''' destroyed.
    ''' </summary>
    Public Sub hDC_DrawEllipse(ByVal imageDC As Integer, ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal ellipseColor As Integer, Optional ByVal DrawTransparent As Boolean = False)

        Dim ellipseBrush As Integer
        Dim oldBrush As Integer

        ellipseBrush = hBrush_CreateSolidBrush(ellipseColor)
        oldBrush = SelectObject(imageDC, ellipseBrush)

        Call Ellipse(imageDC, X1, Y1, X2, Y2)

        Call SelectObject(imageDC, oldBrush)
        Call hBrush_Destroy(ellipseBrush)

    End Sub

    ''' <summary>
    ''' Writes a BITMAPINFOHEADER into udtBytes after resetting it with
    ''' UDT_InitBITMAPINFO_NoColorTable, so any earlier contents are discarded. Fields go at fixed
    ''' offsets: width 4, height 8, planes 12, bit count 14, compression 16, image size 20, then
    ''' horizontal and vertical pixels per metre at 24 and 28.
    ''' </summary>
    Private Sub UDT_SetBITMAPINFO_NoColorTable(ByRef udtBytes() As Byte, ByVal biWidth As Integer, ByVal biHeight As Integer, ByVal biPlanes As Short, ByVal biBitCount As Short, ByVal biCompression As Integer, ByRef biSizeImage As Integer, ByVal biPelsPerMeterX As Integer, ByVal biPelsPerMeterY As Integer)

        Call UDT_InitBITMAPINFO_NoColorTable(udtBytes)

        Call CopyMemory_FromINT32toBYTE(udtBytes(4), biWidth, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(8), biHeight, 4)
        Call CopyMemory_FromINT16toBYTE(udtBytes(12), biPlanes, 2)
        Call CopyMemory_FromINT16toBYTE(udtBytes(14), biBitCount, 2)
        Call CopyMemory_FromINT32toBYTE(udtBytes(16), biCompression, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(20), biSizeImage, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(24), biPelsPerMeterX, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(28), biPelsPerMeterY, 4)
        ' Colours used, at offset 32, is 0 because there is no colour table.
        Call CopyMemory_FromINT32toBYTE(udtBytes(32), 0, 4)

    End Sub

    ''' <summary>
    ''' Colour entry i starts at byte 40 + 4*i in RGBQUAD order (blue, green, red), so entry 2 uses
    ''' bytes 48 to 50. The fourth byte of each entry is not written. numColors is stored as the
    ''' number of colours used.
    ''' </summary>
    Private Sub UDT_SetBITMAPINFO_WithColorTable(ByRef udtBytes() As Byte, ByVal biWidth As Integer, ByVal biHeight As Integer, ByVal biPlanes As Short, ByVal biBitCount As Short, ByVal biCompression As Integer, ByRef biSizeImage As Integer, ByVal biPelsPerMeterX As Integer, ByVal biPelsPerMeterY As Integer, ByVal numColors As Integer, ByRef imgColorTable() As Integer)

        Dim i As Integer
        Dim bVal As Integer
        Dim gVal As Integer
        Dim rVal As Integer

        Call UDT_InitBITMAPINFO_WithColorTable(udtBytes, numColors)

        Call CopyMemory_FromINT32toBYTE(udtBytes(4), biWidth, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(8), biHeight, 4)
        Call CopyMemory_FromINT16toBYTE(udtBytes(12), biPlanes, 2)
        Call CopyMemory_FromINT16toBYTE(udtBytes(14), biBitCount, 2)
        Call CopyMemory_FromINT32toBYTE(udtBytes(16), biCompression, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(20), biSizeImage, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(24), biPelsPerMeterX, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(28), biPelsPerMeterY, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(32), numColors, 4)

        ' imgColorTable must hold at least numColors entries, and Color_Long_2_RGB splits each one
        ' into its channels.
        For i = 0 To numColors - 1
            Call Color_Long_2_RGB(imgColorTable(i), rVal, gVal, bVal)
            Call CopyMemory_FromINT32toBYTE(udtBytes(40 + i * 4 + 0), bVal, 1)
            Call CopyMemory_FromINT32toBYTE(udtBytes(40 + i * 4 + 1), gVal, 1)
            Call CopyMemory_FromINT32toBYTE(udtBytes(40 + i * 4 + 2), rVal, 1)
        Next

    End Sub

    ''' <summary>
    ''' Writes a LOGPALETTE: the version in bytes 0-1, the entry count in bytes 2-3, then one 4-byte
    ''' entry per colour from byte 4. Unlike the RGBQUAD table in the BITMAPINFO writer, entries are
    ''' stored red, green, blue, so colour 1 uses bytes 8 to 10. The fourth byte of each entry is
    ''' left as initialised.
    ''' </summary>
    Private Sub UDT_SetLOGPALETTE(ByRef udtBytes() As Byte, ByVal colortableEntryCount As Short, ByVal palVersion As Short, ByRef imgColorTable() As Integer)

        Dim bVal As Integer
        Dim gVal As Integer
        Dim i As Integer
        Dim rVal As Integer

        Call UDT_InitLOGPALETTE(udtBytes, colortableEntryCount)

        Call CopyMemory_FromINT16toBYTE(udtBytes(0), palVersion, 2)
        Call CopyMemory_FromINT16toBYTE(udtBytes(2), colortableEntryCount, 2)

        For i = 0 To colortableEntryCount - 1
            Call Color_Long_2_RGB(imgColorTable(i), rVal, gVal, bVal)
            Call CopyMemory_FromINT32toBYTE(udtBytes(4 + i * 4 + 0), rVal, 1)
            Call CopyMemory_FromINT32toBYTE(udtBytes(4 + i * 4 + 1), gVal, 1)
            Call CopyMemory_FromINT32toBYTE(udtBytes(4 + i * 4 + 2), bVal, 1)
        Next

    End Sub

    ''' <summary>
    ''' Writes the RECT fields left, top, right and bottom, 4 bytes each, so udtBytes must be at
    ''' least the 16 bytes that UDT_InitRECT makes.
    ''' </summary>
    Private Sub UDT_SetRECT(ByRef udtBytes() As Byte, ByVal udtLeft As Integer, ByVal udtTop As Integer, ByVal udtRight As Integer, ByVal udtBottom As Integer)

        Call CopyMemory_FromINT32toBYTE(udtBytes(0), udtLeft, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(4), udtTop, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(8), udtRight, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(12), udtBottom, 4)

    End Sub

    ''' <summary>
    ''' X goes at offset 0 and Y at offset 4, which needs the 8-byte buffer from UDT_InitPOINTAPI.
    ''' </summary>
    Private Sub UDT_SetPOINTAPI(ByRef udtBytes() As Byte, ByVal udtX As Integer, ByVal udtY As Integer)

        Call CopyMemory_FromINT32toBYTE(udtBytes(0), udtX, 4)
        Call CopyMemory_FromINT32toBYTE(udtBytes(4), udtY, 4)

    End Sub

    Private Sub UDT_SetDEVMODE(ByRef udtBytes() As Byte, ByVal udtBitsPerPixel As Integer)

        ' Writes 4 bytes at offset 106 of a buffer sized by UDT_InitDEVMODE, and changes no other
        ' byte.
        Call CopyMemory_FromINT32toBYTE(udtBytes(106), udtBitsPerPixel, 4)

    End Sub

    ''' <summary>
    ''' Reports whether fontName comes back unchanged as the face name of a font made from it. An
    ''' 8-unit font is created, its LOGFONT is read back with GetObject into a byte buffer, the font
    ''' is deleted, and the face name from byte 28 onward is compared with fontName. hFont_Create
    ''' keeps only the first 31 characters, so a longer name never compares equal and the result is
    ''' False.
    ''' </summary>
    Public Function hDC_FontExists(ByVal hDC As Integer, ByVal fontName As String) As Boolean

        Dim testFont As Integer
        Dim logFontBytes() As Byte
        Dim fontFound As Boolean = False

        testFont = hFont_Create(fontName, 8, False, False, False, False, 0)

        ReDim logFontBytes(0)
        Call UDT_InitLOGFONT(logFontBytes)

        Dim lngRet As Integer = 0
        lngRet = GetObject_NoUDT(testFont, LOGFONT_UDTsize, logFontBytes(0))

        ' The font can be deleted before the buffer is parsed, because only the bytes already
        ' copied into logFontBytes are needed afterwards.
        Call hFont_Destroy(testFont)

        Dim faceName As String = ""
        Call UDT_GetLOGFONT_Info(logFontBytes, faceName)

        If faceName = fontName Then
            fontFound = True
        End If

        hDC_FontExists = fontFound

    End Function

    'Fonts
    Private Function hFont_Create(ByVal ttfName As String, ByVal ttfSize As Integer, ByVal ttfBold As Boolean, ByVal ttfItalic As Boolean, ByVal ttfULine As Boolean, ByVal ttfStrike As Boolean, ByVal ttfRotationDegrees As Integer) As Integer

        Dim fontHeight As Integer
        Dim lngWeight As Integer

        ' The face name is cut to 31 characters so that, with the null terminator added below, it
        ' fits a 32-character face name field.
        If Len(ttfName) > 31 Then ttfName = Left(ttfName, 31)

        ' ttfSize goes straight in as the CreateFont height, which CreateFont takes as a cell
        ' height in logical units when the value is positive.
        fontHeight = ttfSize

        If ttfBold = True Then
            lngWeight = FW_BOLD
        Else
            lngWeight = FW_NORMAL
        End If

        ' Escapement and orientation are both given in tenths of a degree, so 45 degrees becomes
        ' 450. A width of 0 lets GDI choose the width, and the 1 in the character set position is
        ' DEFAULT_CHARSET.
        hFont_Create = CreateFont(fontHeight, 0, ttfRotationDegrees * 10, ttfRotationDegrees * 10, lngWeight, ttfItalic, ttfULine, ttfStrike, 1, _
                                   0, 0, 0, 0, ttfName & vbNullChar)

    End Function

    Private Sub hFont_Destroy(ByVal hFont As Integer)

        Call DeleteObject(hFont)

    End Sub

    Public Sub hPen_Destroy(ByVal hPen As Integer)

        Call DeleteObject(hPen)

    End Sub

    Public Function Color_RGB_2_Long(ByVal Rvalue As Byte, ByVal Gvalue As Byte, ByVal Bvalue As Byte) As Integer
        'Given:     Red, Green, Blue values as ranges from 0 to 255 in type Byte
        'Returns:   Long integer
        Dim retVal As Integer
        Dim rgb(2) As Byte
        rgb(0) = Rvalue
        rgb(1) = Gvalue
        rgb(2) = Bvalue
        ' Only three bytes are copied into retVal, which starts at 0, so the top byte stays 0. R
        ' lands in the low byte, then G, then B, giving R + 256*G + 65536*B. Example: R 1, G 2, B
        ' 3 gives &H030201, which is 197121.
        Call CopyMemory_FromBYTEtoINT32(retVal, rgb(0), 3&)
        Color_RGB_2_Long = retVal
    End Function

    ''' <summary>
    ''' Blue is the low 5 bits of loByte. Green joins the top 3 bits of loByte with the low 2 bits
    ''' of hiByte. Red comes from bits 2-6 of hiByte; its unused top bit is dropped. Example: lo
    ''' &amp;HFF, hi &amp;H03 gives B 31 and G 31, each scaled to 248, and R 0.
    ''' </summary>
    Public Sub Color_RGB15_2_RGB(ByVal loByte As Byte, ByVal hiByte As Byte, ByRef Rvalue As Integer, ByRef Gvalue As Integer, ByRef Bvalue As Integer)
        'Given:     High order and low order bytes from
        '           a 16bit (2 byte) RGB 555 big-endian bitmap.
        'Returns:   RGB values (byRef) as ranges from 0 to 255 in type Integer
        Dim tmpInt As Integer
        Dim greenHigh As Integer
        '============= get bits for blue =============
        Bvalue = loByte And &H1F
        '============= get bits for red =============
        Rvalue = (hiByte And &H7C) \ 4
        '============= get bits for green =============
        tmpInt = (loByte - Bvalue) \ 32
        greenHigh = hiByte And &H3
        ' Green has five bits: the two low bits of hiByte become its top bits (times 8), and the
        ' three bits from the top of loByte become its low bits. Lo &HE0 with hi &H01 gives 1*8 +
        ' 7 = 15.
        Gvalue = greenHigh * 8 + tmpInt
        '============= convert to bytes =============
        Bvalue = Bvalue * 8
        ' Multiplying by 8 maps 0-31 to 0-248, so full intensity reaches 248, not 255, in this
        ' version.
        Gvalue = Gvalue * 8
        Rvalue = Rvalue * 8
    End Sub

    ''' <summary>
    ''' Uses the same bit extraction as Color_RGB15_2_RGB, writing straight into Byte outputs. Each
    ''' channel stays within 0-31 before scaling, since green can reach at most 3*8 + 7.
    ''' </summary>
    Public Sub Color_RGB15_2_RGB_Byte(ByVal loByte As Byte, ByVal hiByte As Byte, ByRef Rvalue As Byte, ByRef Gvalue As Byte, ByRef Bvalue As Byte)
        'Given:     High order and low order bytes from
        '           a 16bit (2 byte) RGB 555 big-endian bitmap.
        'Returns:   RGB values (byRef) as ranges from 0 to 255 in type Byte
        'NOTE:      This function is designed for use in 'online' byte-position-movement code.
        Dim tmpInt As Integer
        Dim greenHigh As Integer
        '============= get bits for blue =============
        Bvalue = loByte And &H1F
        '============= get bits for red =============
        Rvalue = (hiByte And &H7C) \ 4
        '============= get bits for green =============
        tmpInt = (loByte - Bvalue) \ 32
        greenHigh = hiByte And &H3
        Gvalue = greenHigh * 8 + tmpInt
        '============= scale to 0-255 =============
        Bvalue = Bvalue * 8.2258064516129
        ' The factor is 255 / 31, so 31 scales to 255 and 16 to about 131.6, which the implicit
        ' conversion back to Byte rounds to 132.
        Gvalue = Gvalue * 8.2258064516129
        Rvalue = Rvalue * 8.2258064516129
    End Sub

    Public Sub Color_RGB_2_HSV(ByVal Rvalue As Integer, ByVal Gvalue As Integer, ByVal Bvalue As Integer, ByRef Hvalue As Double, ByRef sValue As Double, ByRef vValue As Double)
        'Given:     R value as Integer (ranges from 0 to 255)
        '           G value as Integer (ranges from 0 to 255)
        '           B value as Integer (ranges from 0 to 255)
        'Returns:   h value ==== called Hvalue (Hue) as type Double
        '           s value ==== called sValue (Saturation) as type Double
        '           v value ==== called vValue (Value) as type Double
        '-- initialize values --
        Dim r As Double
        Dim g As Double
        Dim b As Double
        Dim min As Double
        Dim max As Double
        Dim delta As Double
        r = (Rvalue / 255)
        g = (Gvalue / 255)
        b = (Bvalue / 255)
        ' For inputs from 0 to 255, min starts at 255 and max at 0, well outside the 0-1 range of
        ' the scaled channels, so the first comparisons always replace them.
        min = 255
        max = 0
        delta = 0
        '-- find the min and max values --
        If (r < min) Then
            min = r
        End If
        If (r > max) Then
            max = r
        End If
        If (g < min) Then
            min = g
        End If
        If (g > max) Then
            max = g
        End If
        If (b < min) Then
            min = b
        End If
        If (b > max) Then
            max = b
        End If
        vValue = max
        delta = max - min
        '-- S is in the range of 0-1
        If (max = 0) Then
            ' Black has no hue, so Hvalue is set to -1 rather than an angle, and S is set to 0.
            Hvalue = -1
            sValue = 0
        Else
            sValue = delta / max
            ' Hue is measured from the largest channel, with ties going to red and then green. Red
            ' gives -1 to 1, green 1 to 3 and blue 3 to 5, in sixths of the circle. Example: R
            ' 255, G 0, B 128 gives (0 - 0.502) / 1 = -0.502, times 60 is -30.1, and adding 360
            ' gives 329.9.
            If (r = max) Then
                Hvalue = (g - b) / delta
            Else
                If (g = max) Then
                    Hvalue = 2 + (b - r) / delta
                Else
                    Hvalue = 4 + (r - g) / delta
                End If
            End If
            ' For a non-black grey, delta is 0 and the Double division 0 / 0 gives NaN. NaN is not
            ' below 0, so it stays as Hvalue.
            Hvalue = Hvalue * 60
            If (Hvalue < 0) Then
                Hvalue = Hvalue + 360
            End If
        End If
    End Sub

    Private Function INT32_GetBitAsBOOL(ByVal theNumber As Integer, ByRef theBitNumber As Integer) As Boolean
        ' Tests bit theBitNumber of theNumber against the mask DIB_TwoPowers(theBitNumber),
        ' converted to Integer.
        INT32_GetBitAsBOOL = CBool((theNumber And CInt(DIB_TwoPowers(theBitNumber))) <> 0)
    End Function

    Private Sub UDT_GetLOGFONT_Info(ByRef udtBytes() As Byte, ByRef lfName As String)

        Dim i As Integer
        lfName = ""
        For i = 0 To 31
            If udtBytes(28 + i) = 0 Then
                Exit For
            Else
                lfName = lfName & Chr(udtBytes(28 + i))
            End If
        Next
    End Sub

    Private Sub UDT_GetICONINFO_Info(ByRef udtBytes() As Byte, ByRef isCursor As Boolean, ByRef xHotSpot As Integer, ByRef yHotSpot As Integer)

        Dim tmpLng As Integer
        CopyMemory_FromBYTEtoINT32(tmpLng, udtBytes(0), 4&)
        ' ICONINFO's first field is nonzero for an icon, so a zero there marks a cursor. The
        ' hotspot coordinates follow at bytes 4 and 8.
        isCursor = Not CBool(tmpLng)
        CopyMemory_FromBYTEtoINT32(xHotSpot, udtBytes(4), 4&)
        CopyMemory_FromBYTEtoINT32(yHotSpot, udtBytes(8), 4&)
    End Sub

    Private Function BYTE_GetBitAsBOOL(ByVal theNumber As Byte, ByRef theBitNumber As Integer) As Boolean

        ' CByte throws OverflowException for values above 255, so only masks from 0 to 255 can be
        ' tested here.
        BYTE_GetBitAsBOOL = CBool((theNumber And CByte(DIB_TwoPowers(theBitNumber))) <> 0)

    End Function

    Private Sub INT32_SetBitAsBOOL(ByRef theNumber As Integer, ByRef theBitNumber As Integer, ByVal theBitValue As Boolean)

        If theBitValue = True Then
            theNumber = theNumber Or CInt(DIB_TwoPowers(theBitNumber))
        Else
            ' -1 Xor mask has every bit set except the mask bit, so the And clears just that bit.
            ' With mask 4, 7 And (-1 Xor 4) = 7 And -5 = 3.
            theNumber = theNumber And (-1 Xor CInt(DIB_TwoPowers(theBitNumber)))
        End If
    End Sub

    Private Sub BYTE_SetBitAsBOOL(ByRef theNumber As Byte, ByRef theBitNumber As Integer, ByVal theBitValue As Boolean)

        If theBitValue = True Then
            theNumber = theNumber Or CByte(DIB_TwoPowers(theBitNumber))
        Else
            ' 255 Xor mask keeps the other seven bits. With mask 1, 255 Xor 1 is 254, so 5 becomes
            ' 4.
            theNumber = theNumber And (255 Xor CByte(DIB_TwoPowers(theBitNumber)))
        End If

    End Sub

    Private Sub INT32_SetBitAsINT32(ByRef theNumber As Integer, ByRef theBitNumber As Integer, ByVal theBitValue As Integer)

        ' Any nonzero theBitValue sets the bit, and only zero clears it.
        If theBitValue <> 0 Then
            theNumber = theNumber Or CInt(DIB_TwoPowers(theBitNumber))
        Else
            theNumber = theNumber And (-1 Xor CInt(DIB_TwoPowers(theBitNumber)))
        End If
    End Sub

    Private Function INT32_GetBitAsINT32(ByVal theNumber As Integer, ByRef theBitNumber As Integer) As Integer

        ' Returns 1 or 0 rather than the masked value.
        If (theNumber And CInt(DIB_TwoPowers(theBitNumber))) <> 0 Then
            INT32_GetBitAsINT32 = 1
        Else
            INT32_GetBitAsINT32 = 0
        End If
    End Function

    ''' <summary>
    ''' Values at or above DIB_TwoPowers(30) are masked below that power before doubling, and
    ''' bit 31 is then set from DIB_TwoPowers(31). This keeps the doubling from overflowing Integer.
    ''' </summary>
    Private Sub INT32_ShiftBitsLeft(ByRef theNumber As Integer)

        If theNumber < DIB_TwoPowers(30) Then
            theNumber = theNumber * &H2
        Else
            theNumber = theNumber And CInt(DIB_TwoPowers(30) - 1)
            theNumber = theNumber * &H2 Or CInt(DIB_TwoPowers(31))
        End If
    End Sub

    Private Sub INT32_ShiftBitsRight(ByRef theNumber As Integer)

        ' Subtracting the remainder first makes the division exact, so the result truncates toward
        ' zero. 5 gives 2, and -5 gives (-5 - -1) \ 2 = -2, not -3 as an arithmetic shift would
        ' give.
        theNumber = (theNumber - (theNumber Mod 2)) \ &H2
    End Sub

    ''' <summary>
    ''' Returns the start point and the per-dot and per-line step values for walking an image
    ''' rotated by 0, 90, 180 or 270 degrees. Only those four angles set the outputs; any other
    ''' angle leaves the ByRef values as the caller passed them.
    ''' </summary>
    Private Sub Rotation_GetDrawingSpecs(ByVal imgRotation As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef Xstart As Integer, ByRef Ystart As Integer, ByRef XdotInc As Integer, ByRef YdotInc As Integer, ByRef XlineInc As Integer, ByRef YlineInc As Integer)

        'Get all specs needed to determine drawing coordinates
        If imgRotation < 0 Then imgRotation = imgRotation + 360
        ' One addition of 360 followed by Mod turns -90 into 270 and 450 into 90. -450 only
        ' reaches -90, and since Mod keeps the sign it matches no case.
        imgRotation = imgRotation Mod 360
        Select Case imgRotation
            Case 0
                'ported from 16bpp code...
                Xstart = 0
                Ystart = 0
                XdotInc = 1 '(2 bytes in 16bpp)
                YdotInc = 0
                ' After imgWidth dot steps across a row, X stands at imgWidth, so the line step of
                ' -imgWidth returns it to 0 as Y moves down one.
                XlineInc = -imgWidth
                YlineInc = 1
            Case 90
                ' At 90 degrees the walk starts at X = imgHeight - 1 and moves down one for each
                ' dot. The line step then moves X left by one and resets Y by imgWidth.
                Xstart = imgHeight - 1
                Ystart = 0
                XdotInc = 0
                YdotInc = 1
                XlineInc = -1
                YlineInc = -imgWidth
            Case 180
                Xstart = (imgWidth) - 1
                Ystart = (imgHeight) - 1
                XdotInc = -1
                YdotInc = 0
                XlineInc = imgWidth
                YlineInc = -1
            Case 270
                Xstart = 0
                Ystart = imgWidth - 1
                XdotInc = 0
                YdotInc = -1
                XlineInc = 1
                YlineInc = imgWidth

        End Select

    End Sub

    ''' <summary>
    ''' Sets the DC's stretch mode for later StretchBlt calls: halftone when StretchToGray is True,
    ''' delete-scans otherwise.
    ''' </summary>
    Public Sub hDC_SetStretchToGray(ByVal imageDC As Integer, Optional ByVal StretchToGray As Boolean = True)

        Dim tmpPOINTAPI() As Byte

        ReDim tmpPOINTAPI(0)
        Call UDT_InitPOINTAPI(tmpPOINTAPI)

        If StretchToGray Then
            Call SetStretchBltMode(imageDC, 4) ' STRETCH_HALFTONE
            ' Halftone mode needs the brush origin set again after the mode is selected, so the
            ' origin is placed at (0, 0). The previous origin is written into tmpPOINTAPI.
            Call SetBrushOrgEx_NoUDT(imageDC, 0, 0, tmpPOINTAPI(0))
        Else
            Call SetStretchBltMode(imageDC, 3) ' STRETCH_DELETESCANS
        End If

    End Sub

    'Ye old inits:
    Private Sub UDT_InitPOINTAPI(ByRef udtBytes() As Byte)

        ' ReDim without Preserve gives a fresh zero-filled array, so callers can pass a
        ' one-element placeholder and get back a buffer of the exact structure size with every
        ' field cleared.
        ReDim udtBytes(7) '/ POINTAPI (8 bytes)
    End Sub

    Private Sub UDT_InitSIZE(ByRef udtBytes() As Byte)

        ReDim udtBytes(7) '/ SIZE (8 bytes)
    End Sub

    Private Sub UDT_InitRECT(ByRef udtBytes() As Byte)

        ReDim udtBytes(15) '/ RECT (16 bytes)
    End Sub

    Private Sub UDT_InitDEVMODE(ByRef udtBytes() As Byte)

        ReDim udtBytes(DEVMODE_UDTsize - 1)

    End Sub

    Private Sub UDT_GetDEVMODE_Info(ByRef udtBytes() As Byte)

    End Sub

End Module
