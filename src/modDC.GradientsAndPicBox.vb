' Builds GDI memory device contexts and draws into them: interpolated color tables, gradient
' fills, brushes, lines, and palettes backed by DIB sections, plus decisions that map a color to
' black or white. hDC_Create_WithColorTable creates a DC, selects a palette and a DIB into it, and
' records the handles in the shared hDC_LoadedHandles table. hDC_GetObjectHandles later searches
' that table to recover the DIB pointer. hDC_2_PicBox and hDIB_2_PicBox render a scrolled, zoomed
' section of a DC or a raw DIB into a PictureBox, optionally rotated and overlaid with an inch
' grid. Brushes and screen DCs obtained here are paired with hBrush_Destroy and Display_CloseDC.
Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices


Partial Module modDC

    ''' <summary>
    ''' Fills retColorTable with a linear ramp from startColor to endColor that has one entry per
    ''' possible pixel value. The array is always reallocated, and no path returns False.
    ''' </summary>
    Function ColorTable_CreateComponentTable(ByVal imgBitDepth As Integer, ByVal startColor As Integer, ByVal endColor As Integer, ByRef retColorTable() As Integer) As Boolean

        Dim maxColors As Integer
        Dim maxColorNum As Integer
        Dim cI As Integer
        Dim cColor As Integer
        Dim R As Integer, G As Integer, B As Integer
        Dim incR As Double
        Dim incG As Double
        Dim incB As Double
        Dim t1 As Integer

        ' The entry count is 2 ^ depth, so depth 1 gives 2 entries and depth 8 gives 256.
        maxColors = 2 ^ imgBitDepth
        ReDim retColorTable(maxColors - 1)

        ' The start components are held in Doubles so that fractional steps accumulate without
        ' rounding drift. R, G and B are then reused to receive the end components.
        Color_Long_2_RGB(startColor, R, G, B)
        Dim curR As Double = R
        Dim curG As Double = G
        Dim curB As Double = B
        Color_Long_2_RGB(endColor, R, G, B)

        incR = R - curR
        incG = G - curG
        incB = B - curB


        For cI = 0 To maxColors - 1


            ' Assigning the running Doubles to Integers rounds them; under Option Strict Off this
            ' is banker's rounding, so 2.5 becomes 2.
            R = curR
            G = curG
            B = curB


            If R > 255 Then R = 255
            If R < 0 Then R = 0
            If G > 255 Then G = 255
            If G < 0 Then G = 0
            If B > 255 Then B = 255
            If B < 0 Then B = 0


            ' RGB packs red into the low byte, giving the same layout that Color_Long_2_RGB
            ' decodes.
            cColor = RGB(R, G, B)
            retColorTable(cI) = cColor

            ' Dividing the total change by maxColors - 1 makes the last entry land on endColor.
            ' For example, going from black to pure red at depth 8 adds exactly 1.0 red per entry,
            ' so entry k has red = k.
            curR = curR + incR / (maxColors - 1)
            curG = curG + incG / (maxColors - 1)
            curB = curB + incB / (maxColors - 1)

        Next

        ColorTable_CreateComponentTable = True


    End Function

    ''' <summary>
    ''' Fills retBitmapInfoBytes with a BITMAPINFO header and color table that describe an
    ''' uncompressed image of the given size and depth.
    ''' </summary>
    Private Sub DIB_CreateBITMAPINFO_WithColorTable(ByVal imgW As Integer, ByVal imgH As Integer, ByVal imgBPP As Integer, ByVal numColors As Integer, ByRef imgColorTable() As Integer, ByRef retBitmapInfoBytes() As Byte)


        ' Depths other than 1, 4, 8 and 16 fall back to 1 bpp, the same normalization that
        ' hDC_Create_WithColorTable applies.
        If imgBPP <> 1 And imgBPP <> 4 And imgBPP <> 8 And imgBPP <> 16 Then imgBPP = 1
        Dim bytesPerScanLine As Integer
        Dim bytesPerImage As Integer
        Dim pixelsPerScanLine As Integer
        Dim maxColorNum As Integer

        bytesPerScanLine = DIB_GetBytesPerScanLine(imgW, imgBPP)
        ' The image size is the padded scanline stride from DIB_GetBytesPerScanLine times the row
        ' count, so row padding is included.
        bytesPerImage = bytesPerScanLine * imgH

        ' The color count written into the header is 2 ^ bpp (256 at 8 bpp), while numColors is
        ' what is passed to the init step.
        maxColorNum = 2 ^ imgBPP

        UDT_InitBITMAPINFO_WithColorTable(retBitmapInfoBytes, numColors)
        UDT_SetBITMAPINFO_WithColorTable(retBitmapInfoBytes, imgW, imgH, 1, CShort(imgBPP), 0, bytesPerImage, 0, 0, maxColorNum, imgColorTable)

    End Sub

    ''' <summary>
    ''' Returns True when the packed color falls on the black side and False for white. Exact black
    ''' and white are answered directly, without a color-space conversion.
    ''' </summary>
    Function Color_Long_2_1bit(ByVal aColor As Integer, Optional ByVal maxYellow As Integer = 120) As Boolean
        Dim R As Integer, G As Integer, B As Integer
        Dim Y As Double, Cb As Double, Cr As Double
        If aColor = ColorTranslator.ToOle(Color.Black) Then Color_Long_2_1bit = True : Exit Function
        If aColor = ColorTranslator.ToOle(Color.White) Then Color_Long_2_1bit = False : Exit Function
        Color_Long_2_RGB(aColor, R, G, B)
        Color_RGB_2_YCbCr(R, G, B, Y, Cb, Cr)
        ' Only the Y output of the conversion decides the result. A Y exactly equal to maxYellow
        ' still counts as black.
        If Y > maxYellow Then
            Color_Long_2_1bit = False
        Else
            Color_Long_2_1bit = True
        End If
    End Function

    ''' <summary>
    ''' Uses the same Y threshold as Color_Long_2_1bit, but works on separate components and has no
    ''' shortcut for pure black or white.
    ''' </summary>
    Function Color_RGB_2_1bit(ByVal Rvalue As Integer, ByVal Gvalue As Integer, ByVal Bvalue As Integer, Optional ByVal maxYellow As Integer = 120) As Boolean

        Dim Y As Double, Cb As Double, Cr As Double

        Color_RGB_2_YCbCr(Rvalue, Gvalue, Bvalue, Y, Cb, Cr)

        If Y > maxYellow Then
            Color_RGB_2_1bit = False
        Else
            Color_RGB_2_1bit = True
        End If

    End Function

    ''' <summary>
    ''' Releases a screen DC obtained from Display_OpenDC; the window handle 0 must match the one
    ''' used in GetDC.
    ''' </summary>
    Sub Display_CloseDC(ByVal dispDC As Integer)
        ReleaseDC(0, dispDC)
    End Sub

    ''' <summary>
    ''' GetDC(0) returns a DC for the whole screen, which must be returned through Display_CloseDC.
    ''' </summary>
    Function Display_OpenDC() As Integer
        Dim sysDC As Integer
        sysDC = GetDC(0)
        Display_OpenDC = sysDC
    End Function

    ''' <summary>
    ''' The returned GDI brush handle belongs to the caller and is freed with hBrush_Destroy.
    ''' </summary>
    Function hBrush_CreateSolidBrush(ByVal brushColor As Integer) As Integer

        hBrush_CreateSolidBrush = CreateSolidBrush(brushColor)

    End Function

    ''' <summary>
    ''' Chooses among a solid brush, a custom 1-bit pattern brush built from text, and a stock GDI
    ''' hatch, based on hatchType. The caller owns the returned brush, and hatchPatternDC is passed
    ''' through to the pattern builder.
    ''' </summary>
    Function hBrush_CreateHatchBrush(ByVal brushColor As Integer, ByVal hatchType As Integer, ByVal hatchPatternStr As String, ByVal hatchPatternWidth As Integer, ByVal hatchPatternHeight As Integer, ByRef hatchPatternDC As Integer) As Integer

        ' Line breaks are removed so that a pattern can be written across several lines without
        ' changing its length.
        hatchPatternStr = Replace(hatchPatternStr, vbCrLf, "")

        If hatchType = 8 Then
            hBrush_CreateHatchBrush = CreateSolidBrush(brushColor)
        ElseIf hatchType >= 9 And hatchType <= 16 Then

            ' Types 9 to 16 use the caller's pattern text and its dimensions.
            hBrush_CreateHatchBrush = hBrush_CreatePatternBrush_1bit(hatchPatternStr, hatchPatternWidth, hatchPatternHeight, brushColor, hatchPatternDC)

        Else

            ' As an Integer, &HFFFFFFFF equals -1. This case builds an 8 by 8 pattern from 64 "0"
            ' characters, replacing whatever pattern and size were passed in.
            If hatchType = &HFFFFFFFF Then
                hatchPatternStr = New String("0"c, 64)
                hatchPatternWidth = 8
                hatchPatternHeight = 8
                hBrush_CreateHatchBrush = hBrush_CreatePatternBrush_1bit(hatchPatternStr, hatchPatternWidth, hatchPatternHeight, brushColor, hatchPatternDC)
            Else
                ' Any other value is passed straight to the GDI hatch-style brush call.
                hBrush_CreateHatchBrush = CreateHatchBrush(hatchType, brushColor)
            End If

        End If


    End Function

    Sub hBrush_Destroy(ByVal hBrush As Integer)
        DeleteObject(hBrush)
    End Sub

    ''' <summary>
    ''' Creates a memory DC holding a DIB section with the given color table, clears it to
    ''' imgBackColor, and registers it in hDC_LoadedHandles. Zero width or height becomes 1, and
    ''' unsupported depths become 1 bpp.
    ''' </summary>
    Function hDC_Create_WithColorTable(ByVal imgW As Integer, ByVal imgH As Integer, ByVal imgBPP As Integer, ByRef imgColorTable() As Integer, ByVal imgBackColor As Integer) As Integer


        Dim tBitmapInfo() As Byte
        Dim maxColorNum As Integer
        Dim DIB_ptr As Integer
        Dim BITMAP_ptr As Integer
        Dim cDC As Integer
        Dim dispDC As Integer
        Dim DUMMY_DEVMODE() As Byte
        Dim LOGPAL_ptr As Integer
        Dim OLD_PAL_ptr As Integer
        Dim i As Integer
        Dim old_bmp As Integer

        If imgBPP <> 1 And imgBPP <> 4 And imgBPP <> 8 And imgBPP <> 16 Then imgBPP = 1

        If imgW = 0 Then imgW = 1
        If imgH = 0 Then imgH = 1


        ReDim DUMMY_DEVMODE(0)
        UDT_InitDEVMODE(DUMMY_DEVMODE)
        ' A throwaway DEVMODE buffer satisfies the CreateDC signature. The display DC serves only
        ' as the template for the compatible DC.
        dispDC = CreateDC_NoUDT("DISPLAY", Nothing, Nothing, DUMMY_DEVMODE(0))

        cDC = CreateCompatibleDC(dispDC)
        ' The compatible DC stays valid after its template is deleted, so the display DC is freed
        ' at once.
        DeleteDC(dispDC)


        maxColorNum = 2 ^ imgBPP
        ' The palette gets 2 ^ bpp entries from imgColorTable, so the table must hold at least
        ' that many values. The palette is selected and realized before the DIB is created, so the
        ' DC already has the palette when the DIB is made.
        LOGPAL_ptr = hPal_Create(imgColorTable, maxColorNum)
        OLD_PAL_ptr = SelectPalette(cDC, LOGPAL_ptr, 0)
        RealizePalette(cDC)

        BITMAP_ptr = hDIB_Create_WithColorTable(cDC, imgW, imgH, imgBPP, imgColorTable, DIB_ptr)
        ' The bitmap that was selected before is kept so that it can be stored with the handle
        ' record.
        old_bmp = SelectObject(cDC, BITMAP_ptr)


        Call hDC_Clear(cDC, imgBackColor)
        ' Stretch mode is set to gray at creation, so later scaled copies from this DC average
        ' pixels rather than dropping them.
        Call hDC_SetStretchToGray(cDC, True)

        hDC_Create_WithColorTable = cDC

        ' An hdc of 0 marks a free slot, and the first free one is taken. If every slot is used,
        ' the DC is still returned but is not recorded, and hDC_GetObjectHandles will then report
        ' a DIB pointer of 0 for it.
        For i = 0 To hDC_MaxHandles
            If hDC_LoadedHandles(i).hdc = 0 Then
                hDC_LoadedHandles(i).hdc = cDC
                hDC_LoadedHandles(i).currFON = 0
                hDC_LoadedHandles(i).oldFon = 0
                hDC_LoadedHandles(i).oldPal = OLD_PAL_ptr
                hDC_LoadedHandles(i).currPAL = LOGPAL_ptr
                hDC_LoadedHandles(i).oldBMP = old_bmp
                hDC_LoadedHandles(i).currBMP = BITMAP_ptr
                hDC_LoadedHandles(i).currPtr = DIB_ptr
                hDC_LoadedHandles(i).currBPP = imgBPP
                Exit For
            End If

        Next


    End Function

    ''' <summary>
    ''' Fills the whole DC with one-pixel rows (or columns) whose color steps from startColor toward
    ''' endColor. With doubleGradient, the color runs to the end color and back again.
    ''' </summary>
    Sub hDC_DrawGradient(ByVal imageDC As Integer, ByVal startColor As Integer, ByVal endColor As Integer, ByVal TopToBottom As Boolean, ByVal doubleGradient As Boolean)

        Dim cI As Integer
        Dim lineHeight As Integer

        Dim incSR As Double
        Dim incSG As Double
        Dim incSB As Double

        Dim cSR As Double
        Dim cSG As Double
        Dim cSB As Double

        Dim cER As Integer
        Dim cEG As Integer
        Dim cEB As Integer

        Dim t1 As Integer

        Dim imageW As Integer
        Dim imageH As Integer

        Dim R1 As Integer
        Dim G1 As Integer
        Dim B1 As Integer

        Dim maxGradents As Integer

        Dim incR As Double
        Dim incG As Double
        Dim incB As Double

        Dim curR As Double
        Dim curG As Double
        Dim curB As Double

        Call hDC_GetDimensions(imageDC, imageW, imageH)

        '
        '   GET ORIGINAL ENDCAP COLORS AND RGB VALUES
        '
        R1 = startColor Mod 256
        startColor = (startColor - R1) \ 256
        G1 = startColor Mod 256
        startColor = (startColor - G1) \ 256
        B1 = startColor Mod 256
        cER = endColor Mod 256
        endColor = (endColor - cER) \ 256
        cEG = endColor Mod 256
        endColor = (endColor - cEG) \ 256
        cEB = endColor Mod 256

    
        If doubleGradient = True Then
            maxGradents = 2
        Else
            maxGradents = 1
        End If

        curR = R1
        curG = G1
        curB = B1

        If TopToBottom = True Then

            ' Doubling the step for a double gradient makes the end color arrive halfway. For a
            ' height of 100, going from red 0 to red 200 gives a step of 4 per row.
            incR = ((cER - R1) / imageH) * maxGradents
            incG = ((cEG - G1) / imageH) * maxGradents
            incB = ((cEB - B1) / imageH) * maxGradents

            For cI = 0 To imageH - 1

                ' A rect call with equal top and bottom draws a single row. The color is sampled
                ' before the step, so the last row is one step short of the target; with a height
                ' of 100 and a target of 200, the last row is 198.
                Call hDC_DrawRect(imageDC, 0, cI, imageW, cI, RGB(curR, curG, curB), False)

                curR = curR + incR
                curG = curG + incG
                curB = curB + incB

                ' Clamping after each step keeps RGB in range even after the doubled step
                ' overshoots.
                If curR < 0 Then curR = 0
                If curR > 255 Then curR = 255
                If curG < 0 Then curG = 0
                If curG > 255 Then curG = 255
                If curB < 0 Then curB = 0
                If curB > 255 Then curB = 255

                If doubleGradient = True Then
                    ' The direction flips once, on the first row past the midpoint. In the 100-row
                    ' example, the flip comes at row 51 after red has reached 208, and the rows
                    ' then fall back by 4 each to 20 at the bottom. Because doubleGradient is
                    ' ByVal, clearing it affects only this call.
                    If cI > (imageH / maxGradents) Then
                        incR = incR * -1
                        incG = incG * -1
                        incB = incB * -1
                        doubleGradient = False
                    End If
                End If

            Next

        ElseIf TopToBottom = False Then


            ' The horizontal branch repeats the same stepping across columns, using the image
            ' width.
            incR = ((cER - R1) / imageW) * maxGradents
            incG = ((cEG - G1) / imageW) * maxGradents
            incB = ((cEB - B1) / imageW) * maxGradents

            For cI = 0 To imageW - 1

                Call hDC_DrawRect(imageDC, cI, 0, cI, imageH, RGB(curR, curG, curB), False)

                curR = curR + incR
                curG = curG + incG
                curB = curB + incB

                If curR < 0 Then curR = 0
                If curR > 255 Then curR = 255
                If curG < 0 Then curG = 0
                If curG > 255 Then curG = 255
                If curB < 0 Then curB = 0
                If curB > 255 Then curB = 255

                If doubleGradient = True Then
                    If cI > (imageW / maxGradents) Then
                        incR = incR * -1
                        incG = incG * -1
                        incB = incB * -1
                        doubleGradient = False
                    End If
                End If

            Next
        End If
      
    End Sub

    ''' <summary>
    ''' Same gradient as hDC_DrawGradient, but limited to the rectangle from X1,Y1 to X2,Y2 with
    ''' both corners included. Rows or columns are offset by the rectangle origin.
    ''' </summary>
    Sub hDC_DrawGradientRect(ByVal imageDC As Integer, ByVal startColor As Integer, ByVal endColor As Integer, ByVal TopToBottom As Boolean, ByVal doubleGradient As Boolean, ByVal rectX1 As Integer, ByVal rectY1 As Integer, ByVal rectX2 As Integer, ByVal rectY2 As Integer)

        Dim rectW As Integer
        Dim rectH As Integer
        Dim cI As Integer
        Dim lineHeight As Integer

        Dim incSR As Double
        Dim incSG As Double
        Dim incSB As Double

        Dim cSR As Double
        Dim cSG As Double
        Dim cSB As Double

        Dim cER As Integer
        Dim cEG As Integer
        Dim cEB As Integer

        Dim t1 As Integer

        Dim imageW As Integer
        Dim imageH As Integer

        Dim R1 As Integer
        Dim G1 As Integer
        Dim B1 As Integer

        Dim maxGradents As Integer

        Dim incR As Double
        Dim incG As Double
        Dim incB As Double

        Dim curR As Double
        Dim curG As Double
        Dim curB As Double

        ' Both corners are inclusive, so X1 = 10 and X2 = 19 give a width of 10 steps.
        rectW = rectX2 - rectX1 + 1
        rectH = rectY2 - rectY1 + 1

        '
        '   GET ORIGINAL ENDCAP COLORS AND RGB VALUES
        '
        R1 = startColor Mod 256
        startColor = (startColor - R1) \ 256
        G1 = startColor Mod 256
        startColor = (startColor - G1) \ 256
        B1 = startColor Mod 256
        cER = endColor Mod 256
        endColor = (endColor - cER) \ 256
        cEG = endColor Mod 256
        endColor = (endColor - cEG) \ 256
        cEB = endColor Mod 256

        If doubleGradient = True Then
            maxGradents = 2
        Else
            maxGradents = 1
        End If

        curR = R1
        curG = G1
        curB = B1

        If TopToBottom = True Then

            incR = ((cER - R1) / rectH) * maxGradents
            incG = ((cEG - G1) / rectH) * maxGradents
            incB = ((cEB - B1) / rectH) * maxGradents

            For cI = 0 To rectH - 1

                ' Each row spans rectX1 to rectX2 at a single y.
                Call hDC_DrawRect(imageDC, rectX1, rectY1 + cI, rectX2, rectY1 + cI, RGB(curR, curG, curB), False)

                curR = curR + incR
                curG = curG + incG
                curB = curB + incB

                If curR < 0 Then curR = 0
                If curR > 255 Then curR = 255
                If curG < 0 Then curG = 0
                If curG > 255 Then curG = 255
                If curB < 0 Then curB = 0
                If curB > 255 Then curB = 255


                If doubleGradient = True Then
                    ' The midpoint test uses the rectangle height, so the color reverses partway
                    ' down the rectangle rather than partway down the image.
                    If cI > (rectH / maxGradents) Then
                        incR = incR * -1
                        incG = incG * -1
                        incB = incB * -1
                        doubleGradient = False
                    End If
                End If

            Next

        ElseIf TopToBottom = False Then


            incR = ((cER - R1) / rectW) * maxGradents
            incG = ((cEG - G1) / rectW) * maxGradents
            incB = ((cEB - B1) / rectW) * maxGradents

            For cI = 0 To rectW - 1

                ' The column index is offset by rectX1, while each column spans rectY1 to rectY2.
                Call hDC_DrawRect(imageDC, cI + rectX1, rectY1, cI + rectX1, rectY2, RGB(curR, curG, curB), False)

                curR = curR + incR
                curG = curG + incG
                curB = curB + incB

                If curR < 0 Then curR = 0
                If curR > 255 Then curR = 255
                If curG < 0 Then curG = 0
                If curG > 255 Then curG = 255
                If curB < 0 Then curB = 0
                If curB > 255 Then curB = 255


                If doubleGradient = True Then
                    If cI > (rectW / maxGradents) Then
                        incR = incR * -1
                        incG = incG * -1
                        incB = incB * -1
                        doubleGradient = False
                    End If
                End If


            Next
        End If


    End Sub

    ''' <summary>
    ''' Rotates all four corners of the rectangle about the rotation point and returns the
    ''' axis-aligned bounds that enclose them. Callers can use these bounds to size the area a
    ''' rotated rectangle will cover.
    ''' </summary>
    Sub Rotation_GetRotatedRectRange(ByVal rectX1 As Integer, ByVal rectY1 As Integer, ByVal rectX2 As Integer, ByVal rectY2 As Integer, ByVal rotationPointX As Integer, ByVal rotationPointY As Integer, ByVal rotationAngle As Double, ByRef newTop As Integer, ByRef newLeft As Integer, ByRef newBottom As Integer, ByRef newRight As Integer)
        Dim sX1 As Integer, sY1 As Integer, sX2 As Integer, sY2 As Integer, sX3 As Integer, sY3 As Integer, sX4 As Integer, sY4 As Integer
        Dim maxXr As Integer
        Dim maxYr As Integer
        Dim minXr As Integer
        Dim minYr As Integer

        Rotation_RotatePoint(rectX1, rectY1, rotationAngle, sX1, sY1, rotationPointX, rotationPointY, False)
        Rotation_RotatePoint(rectX1, rectY2, rotationAngle, sX2, sY2, rotationPointX, rotationPointY, False)
        Rotation_RotatePoint(rectX2, rectY1, rotationAngle, sX3, sY3, rotationPointX, rotationPointY, False)
        Rotation_RotatePoint(rectX2, rectY2, rotationAngle, sX4, sY4, rotationPointX, rotationPointY, False)

        ' The minimums start at 32767 and the maximums at -32768, so the first corner within that
        ' range replaces each seed.
        minXr = 32767
        minYr = 32767
        maxXr = -32768
        maxYr = -32768


        If sX1 < minXr Then minXr = sX1
        If sX1 > maxXr Then maxXr = sX1
        If sX2 < minXr Then minXr = sX2
        If sX2 > maxXr Then maxXr = sX2
        If sX3 < minXr Then minXr = sX3
        If sX3 > maxXr Then maxXr = sX3
        If sX4 < minXr Then minXr = sX4
        If sX4 > maxXr Then maxXr = sX4

        If sY1 < minYr Then minYr = sY1
        If sY1 > maxYr Then maxYr = sY1
        If sY2 < minYr Then minYr = sY2
        If sY2 > maxYr Then maxYr = sY2
        If sY3 < minYr Then minYr = sY3
        If sY3 > maxYr Then maxYr = sY3
        If sY4 < minYr Then minYr = sY4
        If sY4 > maxYr Then maxYr = sY4

        ' The outputs are mapped as follows: the smallest y becomes newTop and the smallest x
        ' becomes newLeft.
        newTop = minYr
        newLeft = minXr
        newBottom = maxYr
        newRight = maxXr

    End Sub

    ''' <summary>
    ''' Renders part of a DC into a PictureBox's Image. The part shown comes from the zoom, the
    ''' scroll percentages, the image DPI versus the screen DPI, and an optional rotation of 0, 90,
    ''' 180 or 270. A minor and major inch grid can be drawn on top. The box size is restored before
    ''' returning.
    ''' </summary>
    Function hDC_2_PicBox(ByVal imageDC As Integer, ByRef pBox As PictureBox, Optional ByVal zoomPct As Double = 100, Optional ByVal imageDPIx As Integer = 0, Optional ByVal imageDPIy As Integer = 0, Optional ByVal ScrollPctH As Double = 0, Optional ByVal ScrollPctV As Double = 0, Optional ByVal gridLinesPerInch As Integer = 0, Optional ByVal imgRotate As Integer = 0) As Boolean
        Dim ri As Integer
        Dim rj As Integer
        Dim imageW As Integer
        Dim imageH As Integer
        Dim scrnDisplayDC As Integer
        Dim scrnDisplayW As Integer
        Dim scrnDisplayH As Integer
        Dim scrnDisplayBPP As Integer
        Dim scrnDisplayDPIx As Integer
        Dim scrnDisplayDPIy As Integer
        Dim pBoxW As Integer
        Dim pBoxH As Integer
        Dim gI As Integer
        Dim gJ As Integer
        Dim gX As Double
        Dim gX1 As Integer
        Dim gY1 As Integer
        Dim gX2 As Integer
        Dim gY2 As Integer
        Dim gW As Integer
        Dim gH As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim cI As Integer
        Dim totalW As Integer
        Dim totalH As Integer
        Dim sRotation As System.Drawing.RotateFlipType
        Dim tmpBoxX1 As Integer
        Dim tmpBoxY1 As Integer
        Dim tmpBoxX2 As Integer
        Dim tmpBoxY2 As Integer
        Dim bmp As System.Drawing.Bitmap
        Dim GDIdc As Integer
        Dim g As System.Drawing.Graphics
        pBoxW = pBox.Width
        pBoxH = pBox.Height
        Call hDC_GetDimensions(imageDC, imageW, imageH)
        Call Display_GetInfo(scrnDisplayW, scrnDisplayH, scrnDisplayDPIx, scrnDisplayDPIy, 0)
        ' If either DPI is 0, both fall back to the screen DPI, which makes the scale factor
        ' depend on zoom alone.
        If imageDPIx = 0 Or imageDPIy = 0 Then imageDPIx = scrnDisplayDPIx : imageDPIy = scrnDisplayDPIy
        '
        '   GET NORMAL IMAGE SIZE
        '
        Call hDC_GetDimensions(imageDC, gW, gH)
        ' A zoom below 1 means fit to width. A 500-pixel box showing a 1000-pixel image at equal
        ' DPI gives 50.
        If zoomPct < 1 Then
            zoomPct = ((pBoxW / imageW) * 100) / (scrnDisplayDPIx / imageDPIx)
        End If
        '
        '   GET PART OF THE ORIGINAL TO PRINT BASED ON SCROLL PERCENT
        '   AND HOW MANY CANVAS PIXELS SHOWN AT CURRENT ZOOM
        '
        gI = (ScrollPctH * ((imageW - 1) - (pBoxW / ((scrnDisplayDPIx / imageDPIx) * (zoomPct / 100)))) / 100)
        gJ = (ScrollPctV * ((imageH - 1) - (pBoxH / ((scrnDisplayDPIy / imageDPIy) * (zoomPct / 100)))) / 100)
        ri = imageW - 1
        rj = imageH - 1

        If gI < 0 Then gI = 0 : ScrollPctH = 0
        If gJ < 0 Then gJ = 0 : ScrollPctV = 0

        tmpBoxX1 = 0
        tmpBoxY1 = 0
        tmpBoxX2 = 0
        tmpBoxY2 = 0
        sRotation = System.Drawing.RotateFlipType.RotateNoneFlipNone
        ' Each case maps the scroll window onto source coordinates for the rotation that
        ' RotateFlip applies at the end. For 180 the start and end coordinates are mirrored, so
        ' the start is larger than the end. For the 90 case (paired with Rotate90FlipNone)
        ' and for 270 the axes swap: X comes from the vertical scroll and Y from the horizontal
        ' one.
        Select Case imgRotate
            Case 90
                tmpBoxY1 = imageW - ri
                tmpBoxY2 = imageW - gI
                tmpBoxX1 = gJ
                tmpBoxX2 = rj
                sRotation = System.Drawing.RotateFlipType.Rotate90FlipNone
            Case 180
                tmpBoxY1 = imageH - gJ
                tmpBoxY2 = imageH - rj
                tmpBoxX1 = imageW - gI
                tmpBoxX2 = imageW - ri
                sRotation = System.Drawing.RotateFlipType.Rotate180FlipNone
            Case 270
                tmpBoxY1 = gI
                tmpBoxY2 = ri
                tmpBoxX1 = imageH - rj
                tmpBoxX2 = imageH - gJ
                sRotation = System.Drawing.RotateFlipType.Rotate270FlipNone
            Case Else
                tmpBoxX1 = gI
                tmpBoxX2 = ri
                tmpBoxY1 = gJ
                tmpBoxY2 = rj
        End Select
        gI = tmpBoxX1
        gJ = tmpBoxY1
        ri = tmpBoxX2
        rj = tmpBoxY2
        '
        '   CALCULATE WHERE THE SRC IMAGE WILL FIT IN THE DISPLAY PICTUREBOX DC
        '
        gX1 = 0
        gY1 = 0
        ' The destination extent is the source span times the scale, screen DPI / image DPI * zoom
        ' / 100. A 300 DPI image at 100% on a 96 DPI screen uses 0.32 screen pixels per image
        ' pixel.
        gX2 = (ri - gI) * ((scrnDisplayDPIx / imageDPIx) * (zoomPct / 100))
        gY2 = (rj - gJ) * ((scrnDisplayDPIy / imageDPIy) * (zoomPct / 100))
        '
        '   IF PICTURE BOX WIL BE SMALLER THAN SCREEN DISPLAY DIMENSIONS, RESET SO PICTURE BOX
        '   IS SAME SIZE AS SCREEN DISPLAY SO THE GRABBED IMAGE
        '   GOOD. LATER, SCREEN GRAB IS SIZED FOR THE PBOX
        '
        If gX2 > scrnDisplayW - 1 Then
            pBox.Width = scrnDisplayW
            ri = ri - (gX2 - (scrnDisplayW - 1)) / ((scrnDisplayDPIx / imageDPIx) * (zoomPct / 100))
            gX2 = scrnDisplayW - 1
        End If
        If gY2 > scrnDisplayH - 1 Then
            pBox.Height = scrnDisplayH
            rj = rj - (gY2 - (scrnDisplayH - 1)) / ((scrnDisplayDPIy / imageDPIy) * (zoomPct / 100))
            gY2 = scrnDisplayH - 1
        End If
        ' The section is clamped again to the box. In the example (250 to 999 at scale 1,
        ' 500-pixel box), ri becomes 749 and gX2 becomes 499.
        If gX2 > pBoxW - 1 Then
            ri = ri - (gX2 - (pBoxW - 1)) / ((scrnDisplayDPIx / imageDPIx) * (zoomPct / 100))
            gX2 = pBoxW - 1
        End If
        If gY2 > pBoxH - 1 Then
            rj = rj - (gY2 - (pBoxH - 1)) / ((scrnDisplayDPIy / imageDPIy) * (zoomPct / 100))
            gY2 = pBoxH - 1
        End If
        If gX2 > pBoxW - 1 Then pBox.Width = gX2
        If gY2 > pBoxH - 1 Then pBox.Height = gY2
        '
        '   SETUP TO DRAW THE IMAGE ON THE PICTURE BOX
        '   CREATE BMP AND A GDI DC
        '   ONCE THE LINES ARE DRAWN ON THE BMP, THE GDI DC IS DELETED AND
        '   SO IS THE BMP
        '
        If pBox.Image Is Nothing Then
            bmp = New Bitmap(pBox.Width, pBox.Height)
        Else
            ' An existing image is scaled into the new bitmap first, and the clear that follows
            ' paints over it with the back color.
            bmp = New Bitmap(pBox.Image, pBox.Width, pBox.Height)
        End If
        g = System.Drawing.Graphics.FromImage(bmp)
        GDIdc = GetHdcOfImage(bmp)
        ' The box's BackColor may be a system color, so it is converted to a plain RGB value
        ' before clearing.
        Call hDC_Clear(GDIdc, Color_SystemColor_2_Long(ColorTranslator.ToOle(pBox.BackColor)))
        Call hDC_SetStretchToGray(GDIdc, True)
        ' The selected source span is stretched into the destination span.
        Call hDC_CopySection_InTiles(imageDC, GDIdc, gI, gJ, ri, rj, gX1, gY1, gX2 - gX1 + 1, gY2 - gY1 + 1, False, True, SRCAND, -1)
        '
        '   DRAW LINES/GRID ON PBOX
        '

        If gridLinesPerInch <> 0 Then


            ' The grid starts at the image origin shifted left by the scroll offset, so the lines
            ' stay attached to image inches while scrolling. The cI > 0 and gX > 0 checks skip the
            ' origin and positions left of the box.
            gX = -((gI * scrnDisplayDPIx) / imageDPIx) * (zoomPct / 100)
            cI = 0
            Do
                If cI > 0 And gX > 0 Then
                    If cI Mod gridLinesPerInch <> 0 Then Call hDC_DrawRect(GDIdc, gX, 0, gX, gY2 - 1, RGB(220, 220, 220), False)
                End If
                cI = cI + 1
                ' Lines are spaced at screen DPI * zoom / 100 / gridLinesPerInch pixels, which is
                ' 24 at 96 DPI, 100% zoom and 4 lines per inch.
                gX = gX + ((scrnDisplayDPIx * (zoomPct / 100)) / gridLinesPerInch)
            Loop Until gX >= gX2


            gX = -((gJ * scrnDisplayDPIy) / imageDPIy) * (zoomPct / 100)
            cI = 0
            Do
                If cI > 0 And gX > 0 Then
                    If cI Mod gridLinesPerInch <> 0 Then Call hDC_DrawRect(GDIdc, 0, gX, gX2 - 1, gX, RGB(220, 220, 220), False)
                End If
                cI = cI + 1
                gX = gX + ((scrnDisplayDPIy * (zoomPct / 100)) / gridLinesPerInch)
            Loop Until gX >= gY2


            ' The blue passes run after the gray ones and draw only every gridLinesPerInch-th
            ' line, one per inch, so the inch lines appear above the minor lines.
            gX = -((gI * scrnDisplayDPIx) / imageDPIx) * (zoomPct / 100)
            cI = 0
            Do
                If cI > 0 And gX > 0 Then
                    If cI Mod gridLinesPerInch = 0 Then Call hDC_DrawRect(GDIdc, gX, 0, gX, gY2 - 1, RGB(100, 100, 255), False)
                End If
                cI = cI + 1
                gX = gX + ((scrnDisplayDPIx * (zoomPct / 100)) / gridLinesPerInch)
            Loop Until gX >= gX2


            gX = -((gJ * scrnDisplayDPIy) / imageDPIy) * (zoomPct / 100)
            cI = 0
            Do
                If cI > 0 And gX > 0 Then
                    If cI Mod gridLinesPerInch = 0 Then Call hDC_DrawRect(GDIdc, 0, gX, gX2 - 1, gX, RGB(100, 100, 255), False)
                End If
                cI = cI + 1
                gX = gX + ((scrnDisplayDPIy * (zoomPct / 100)) / gridLinesPerInch)
            Loop Until gX >= gY2
        End If
        '   DELETE THE GDI DC AND THE BMP

        ReleaseHdcOfImage(bmp, GDIdc)
        g.Dispose()
        bmp.RotateFlip(sRotation)
        ' The new copy is assigned before the old image is disposed, so the box never shows a
        ' disposed image.
        Dim oldImage As System.Drawing.Image = pBox.Image
        pBox.Image = New Bitmap(bmp)
        If oldImage IsNot Nothing Then oldImage.Dispose()
        bmp.Dispose()
        pBox.Width = pBoxW
        pBox.Height = pBoxH
        pBox.Visible = True
        pBox.Refresh()
        g = Nothing
        bmp = Nothing
    End Function

    ''' <summary>
    ''' Works like hDC_2_PicBox, but reads pixels straight from memory at dibPointer through
    ''' StretchDIBits, without rotation. A negative dibHeight marks a top-down DIB, and its absolute
    ''' value is the row count.
    ''' </summary>
    Function hDIB_2_PicBox(ByVal dibPointer As Integer, ByVal dibWidth As Integer, ByVal dibHeight As Integer, ByRef dibBitsPerPixel As Integer, ByVal dibBytesPerScanline As Integer, ByRef pBox As PictureBox, Optional ByVal zoomPct As Double = 100, Optional ByVal imageDPIx As Integer = 0, Optional ByVal imageDPIy As Integer = 0, Optional ByVal ScrollPctH As Double = 0, Optional ByVal ScrollPctV As Double = 0, Optional ByVal gridLinesPerInch As Integer = 0) As Boolean
        Dim ri As Integer
        Dim rj As Integer
        Dim imageW As Integer
        Dim imageH As Integer
        Dim scrnDisplayDC As Integer
        Dim scrnDisplayW As Integer
        Dim scrnDisplayH As Integer
        Dim scrnDisplayBPP As Integer
        Dim scrnDisplayDPIx As Integer
        Dim scrnDisplayDPIy As Integer
        Dim pBoxW As Integer
        Dim pBoxH As Integer
        Dim gI As Integer
        Dim gJ As Integer
        Dim gX As Double
        Dim gX1 As Integer
        Dim gY1 As Integer
        Dim gX2 As Integer
        Dim gY2 As Integer
        Dim gW As Integer
        Dim gH As Integer
        Dim t1 As Integer
        Dim t2 As Integer
        Dim cI As Integer
        Dim totalW As Integer
        Dim totalH As Integer
        Dim tmRet As Integer
        Dim tmpBitmapInfo() As Byte
        imageW = dibWidth
        imageH = Math.Abs(dibHeight)
        pBoxW = pBox.Width
        pBoxH = pBox.Height
        Dim bmp As System.Drawing.Bitmap
        Dim GDIdc As Integer
        Dim g As System.Drawing.Graphics
        Call Display_GetInfo(scrnDisplayW, scrnDisplayH, scrnDisplayDPIx, scrnDisplayDPIy, 0)
        If imageDPIx = 0 Or imageDPIy = 0 Then imageDPIx = scrnDisplayDPIx : imageDPIy = scrnDisplayDPIy
        '
        '   GET NORMAL IMAGE SIZE
        '
        gW = dibWidth
        gH = Math.Abs(dibHeight)
        If zoomPct < 1 Then
            zoomPct = ((pBoxW / imageW) * 100) / (scrnDisplayDPIx / imageDPIx)
        End If
        '
        '   GET PART OF THE ORIGINAL TO PRINT BASED ON SCROLL PERCENT
        '   AND HOW MANY CANVAS PIXELS SHOWN AT CURRENT ZOOM
        '
        gI = (ScrollPctH * ((imageW - 1) - (pBoxW / ((scrnDisplayDPIx / imageDPIx) * (zoomPct / 100)))) / 100)
        gJ = (ScrollPctV * ((imageH - 1) - (pBoxH / ((scrnDisplayDPIy / imageDPIy) * (zoomPct / 100)))) / 100)
        ri = imageW - 1
        rj = imageH - 1
        If gI < 0 Then gI = 0 : ScrollPctH = 0
        If gJ < 0 Then gJ = 0 : ScrollPctV = 0
        '
        '   CALCULATE WHERE THE SRC IMAGE WILL FIT IN THE DISPLAY PICTUREBOX DC
        '
        gX1 = 0
        gY1 = 0
        gX2 = (ri - gI) * ((scrnDisplayDPIx / imageDPIx) * (zoomPct / 100))
        gY2 = (rj - gJ) * ((scrnDisplayDPIy / imageDPIy) * (zoomPct / 100))
        '
        '   IF PICTURE BOX WIL BE SMALLER THAN SCREEN DISPLAY DIMENSIONS, RESET SO PICTURE BOX
        '   IS SAME SIZE AS SCREEN DISPLAY SO THE GRABBED IMAGE
        '   GOOD. LATER, SCREEN GRAB IS SIZED FOR THE PBOX
        '
        If gX2 > scrnDisplayW - 1 Then
            pBox.Width = scrnDisplayW
            ri = ri - (gX2 - (scrnDisplayW - 1)) / ((scrnDisplayDPIx / imageDPIx) * (zoomPct / 100))
            gX2 = scrnDisplayW - 1
        End If
        If gY2 > scrnDisplayH - 1 Then
            pBox.Height = scrnDisplayH
            rj = rj - (gY2 - (scrnDisplayH - 1)) / ((scrnDisplayDPIy / imageDPIy) * (zoomPct / 100))
            gY2 = scrnDisplayH - 1
        End If
        ' Only the screen clamp shrinks the source here. If the scaled section is still wider than
        ' the box, the temporary bitmap is enlarged to hold it, and the box size is restored at
        ' the end.
        If gX2 > pBoxW - 1 Then pBox.Width = gX2
        If gY2 > pBoxH - 1 Then pBox.Height = gY2
        '
        '   SETUP TO DRAW THE IMAGE ON THE PICTURE BOX
        '   CREATE BMP AND A GDI DC
        '   ONCE THE LINES ARE DRAWN ON THE BMP, THE GDI DC IS DELETED AND
        '   SO IS THE BMP
        '
        If pBox.Image Is Nothing Then
            bmp = New Bitmap(pBox.Width, pBox.Height)
        Else
            bmp = New Bitmap(pBox.Image, pBox.Width, pBox.Height)
        End If
        g = System.Drawing.Graphics.FromImage(bmp)
        GDIdc = GetHdcOfImage(bmp)
        Call hDC_Clear(GDIdc, Color_SystemColor_2_Long(ColorTranslator.ToOle(pBox.BackColor)))
        Call hDC_SetStretchToGray(GDIdc, True)
        '
        '   CREATE A BITMAPINFO STRUCT AND COPY/STRETCH PART OF THE DIB TO THE DISPLAY HDC
        '
        ReDim tmpBitmapInfo(0)
        ' The header is rebuilt from the given width, signed height and depth, so the sign of
        ' dibHeight tells GDI the row order.
        Call DIB_CreateBITMAPINFO(dibWidth, dibHeight, dibBitsPerPixel, tmpBitmapInfo, 0, 0)
        ' For a bottom-up DIB (positive height), StretchDIBits measures the source y from the
        ' bottom row, so the top of the section is imageH - 1 - rj. For example, 600 rows with rj
        ' = 399 gives 200. Top-down DIBs use gJ directly.
        t1 = StretchDIBits_NoUDT_ByVal(GDIdc, gX1, gY1, gX2 - gX1 + 1, gY2 - gY1 + 1, gI, If(dibHeight > 0, imageH - 1 - rj, gJ), ri - gI + 1, rj - gJ + 1, dibPointer, tmpBitmapInfo(0), 0, SRCCOPY)
        '
        '   DRAW LINES/GRID ON PBOX
        '
        If gridLinesPerInch <> 0 Then
            ' The grid passes are the same as in hDC_2_PicBox: gray lines off the inch marks
            ' first, then blue inch lines.
            gX = -((gI * scrnDisplayDPIx) / imageDPIx) * (zoomPct / 100)
            cI = 0
            Do
                If cI > 0 And gX > 0 Then
                    If cI Mod gridLinesPerInch <> 0 Then Call hDC_DrawRect(GDIdc, gX, 0, gX, gY2 - 1, RGB(220, 220, 220), False)
                End If
                cI = cI + 1
                gX = gX + ((scrnDisplayDPIx * (zoomPct / 100)) / gridLinesPerInch)
            Loop Until gX >= gX2
            gX = -((gJ * scrnDisplayDPIy) / imageDPIy) * (zoomPct / 100)
            cI = 0
            Do
                If cI > 0 And gX > 0 Then
                    If cI Mod gridLinesPerInch <> 0 Then Call hDC_DrawRect(GDIdc, 0, gX, gX2 - 1, gX, RGB(220, 220, 220), False)
                End If
                cI = cI + 1
                gX = gX + ((scrnDisplayDPIy * (zoomPct / 100)) / gridLinesPerInch)
            Loop Until gX >= gY2
            gX = -((gI * scrnDisplayDPIx) / imageDPIx) * (zoomPct / 100)
            cI = 0
            Do
                If cI > 0 And gX > 0 Then
                    If cI Mod gridLinesPerInch = 0 Then Call hDC_DrawRect(GDIdc, gX, 0, gX, gY2 - 1, RGB(100, 100, 255), False)
                End If
                cI = cI + 1
                gX = gX + ((scrnDisplayDPIx * (zoomPct / 100)) / gridLinesPerInch)
            Loop Until gX >= gX2
            gX = -((gJ * scrnDisplayDPIy) / imageDPIy) * (zoomPct / 100)
            cI = 0
            Do
                If cI > 0 And gX > 0 Then
                    If cI Mod gridLinesPerInch = 0 Then Call hDC_DrawRect(GDIdc, 0, gX, gX2 - 1, gX, RGB(100, 100, 255), False)
                End If
                cI = cI + 1
                gX = gX + ((scrnDisplayDPIy * (zoomPct / 100)) / gridLinesPerInch)
            Loop Until gX >= gY2
        End If
        '   DELETE THE GDI DC AND THE BMP
        ReleaseHdcOfImage(bmp, GDIdc)
        g.Dispose()
        Dim oldImage As System.Drawing.Image = pBox.Image
        pBox.Image = New Bitmap(bmp)
        If oldImage IsNot Nothing Then oldImage.Dispose()
        bmp.Dispose()
        pBox.Width = pBoxW
        pBox.Height = pBoxH
        pBox.Visible = True
        pBox.Refresh()
    End Function

    ''' <summary>
    ''' Draws a line with a caller-supplied pen, or with the pen already in the DC when hPen is 0.
    ''' The previous pen is selected back before hPen is deleted, so the caller must not use hPen
    ''' after this call.
    ''' </summary>
    Sub hDC_DrawLine_WithPen(ByVal imageDC As Integer, ByVal lineX1 As Integer, ByVal lineY1 As Integer, ByVal lineX2 As Integer, ByVal lineY2 As Integer, ByVal hPen As Integer)

        Dim curPen As Integer
        Dim old_dc1 As Integer
        Dim tLocation() As Byte

        If hPen <> 0 Then
            curPen = SelectObject(imageDC, hPen)

        End If

        '
        '   FIX FOR LINES THAT BEGIN/END AT THE SAME POINT
        '
        If lineY2 = lineY1 Then
            If lineX2 >= lineX1 Then
                lineX2 = lineX2 + 1
            ElseIf lineX2 < lineX1 Then
                lineX1 = lineX1 + 1
            End If
        ElseIf lineX2 = lineX1 Then
            If lineY2 >= lineY1 Then
                lineY2 = lineY2 + 1
            ElseIf lineY2 < lineY1 Then
                lineY1 = lineY1 + 1
            End If
        End If


        ReDim tLocation(0)
        Call UDT_InitPOINTAPI(tLocation)
        ' MoveToEx writes the previous position into tLocation, which is why that buffer is
        ' initialized first.
        old_dc1 = MoveToEx_NoUDT(imageDC, lineX1, lineY1, tLocation(0))

        old_dc1 = LineTo(imageDC, lineX2, lineY2)

        If hPen <> 0 Then
            old_dc1 = SelectObject(imageDC, curPen)
        End If

        Call DeleteObject(hPen)


    End Sub

    ''' <summary>
    ''' Draws a solid line of the given width and color with a temporary pen, then restores the
    ''' previous pen and deletes the temporary one. Deleting it only after restoring avoids deleting
    ''' a pen that is still selected.
    ''' </summary>
    Sub hDC_DrawLine(ByVal imageDC As Integer, ByVal lineX1 As Integer, ByVal lineY1 As Integer, ByVal lineX2 As Integer, ByVal lineY2 As Integer, ByVal lineWidth As Integer, ByVal lineColor As Integer)

        Dim curPen As Integer
        Dim tPen As Integer
        Dim old_dc1 As Integer
        Dim xC As Integer
        Dim tLocation() As Byte


        curPen = CreatePen(PS_SOLID, lineWidth, lineColor)
        tPen = SelectObject(imageDC, curPen)

        '
        '   FIX FOR LINES THAT BEGIN/END AT THE SAME POINT
        '
        If lineY2 = lineY1 Then
            If lineX2 >= lineX1 Then
                lineX2 = lineX2 + 1
            ElseIf lineX2 < lineX1 Then
                lineX1 = lineX1 + 1
            End If
        ElseIf lineX2 = lineX1 Then
            If lineY2 >= lineY1 Then
                lineY2 = lineY2 + 1
            ElseIf lineY2 < lineY1 Then
                lineY1 = lineY1 + 1
            End If
        Else
            ' For diagonal lines the omitted end pixel is set directly, because it cannot be
            ' reached by lengthening along one axis.
            Call SetPixelV(imageDC, lineX2, lineY2, lineColor)
        End If


        ReDim tLocation(0)
        Call UDT_InitPOINTAPI(tLocation)
        old_dc1 = MoveToEx_NoUDT(imageDC, lineX1, lineY1, tLocation(0))
        old_dc1 = LineTo(imageDC, lineX2, lineY2)

        tPen = SelectObject(imageDC, tPen)

        Call DeleteObject(curPen)

    End Sub

    ''' <summary>
    ''' Returns the bitmap, pen, brush and font currently selected into the DC. It also returns the
    ''' DIB bits pointer that hDC_Create_WithColorTable stored for that DC, or 0 if the DC is not in
    ''' hDC_LoadedHandles.
    ''' </summary>
    Sub hDC_GetObjectHandles(ByVal imageDC As Integer, ByRef hBitmap As Integer, ByRef hPen As Integer, ByRef hBrush As Integer, ByRef hFont As Integer, ByRef hDIBptr As Integer)
        Dim i As Integer


        hBitmap = GetCurrentObject(imageDC, OBJ_BITMAP)
        hPen = GetCurrentObject(imageDC, OBJ_PEN)
        hBrush = GetCurrentObject(imageDC, OBJ_BRUSH)
        hFont = GetCurrentObject(imageDC, OBJ_FONT)
        hDIBptr = 0

        ' The search matches on the DC handle and takes the first matching slot.
        For i = 0 To hDC_MaxHandles
            If hDC_LoadedHandles(i).hdc = imageDC Then
                hDIBptr = hDC_LoadedHandles(i).currPtr
                Exit For
            End If

        Next

    End Sub


End Module
