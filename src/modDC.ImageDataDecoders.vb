Option Strict Off
Option Explicit On
Partial Module modDC
    '==================================================================================================
    '   modDC: Device Context routines
    '==================================================================================================

    'This function draws an array of 1 or 8 bit color data to a specific coordinate, with rotation.
    Public Function hDC_DrawImageDataS_Raster(ByVal imageDC As Integer, _
                                          ByRef rasterData As String, _
                                          ByVal rasterWidth As Integer, _
                                          ByVal rasterHeight As Integer, _
                                          ByVal rasterBitDepth As Integer, _
                                          ByVal dcXoffset As Integer, _
                                          ByVal dcYoffset As Integer, _
                                          ByVal rasterRotation As Integer, _
                                          ByRef ColorTable() As Integer, _
                                          ByVal PadRowTo_Bits As Integer, _
                                          ByVal rasterTransparentColor As Integer, _
                                          ByVal resumeFromPreviousXY As Boolean, _
                                          Optional ByVal onlyDraw1bits As Boolean = False) As Boolean
        ' Walks rasterData one pixel at a time. Each pixel moves the device position by the
        ' rotation's per-pixel delta, and each row end adds the per-row jump. Depths 0 and 1 read
        ' bits and depth 8 reads one character per pixel. Other depths draw nothing, but the call
        ' still returns True and saves the position. ColorTable needs indexes 0-1 for bit data and
        ' 0-255 for 8-bit data.
        Dim bColor As Integer
        Dim bVals(7) As Byte
        Dim dX As Integer, dY As Integer
        Dim theByte As Byte
        Dim tmpBits As Integer
        Dim bCtr As Integer
        Dim i As Integer
        Dim dLen As Integer
        Dim dcDeltaX As Integer
        Dim dcDeltaY As Integer
        Dim dcStartX As Integer, dcStartY As Integer
        Dim dcRowJumpX As Integer, dcRowJumpY As Integer
        Dim dcCurX As Integer, dcCurY As Integer

        For i = 0 To UBound(bVals)
            bVals(i) = 2 ^ i
        Next i

        ' Mod by zero would throw, so zero or negative pads become 1, which ends each row exactly
        ' at rasterWidth.
        If PadRowTo_Bits <= 0 Then
            PadRowTo_Bits = 1
        End If
        dLen = Len(rasterData)

        '1) Determine the rotation
        Rotation_GetDrawingSpecs(rasterRotation, _
                                  rasterWidth, _
                                  rasterHeight, _
                                  dcStartX, dcStartY, _
                                  dcDeltaX, _
                                  dcDeltaY, _
                                  dcRowJumpX, _
                                  dcRowJumpY)

        'Default Values for a new loop
        dX = 0
        dY = 0
        dcCurX = dcStartX
        dcCurY = dcStartY

        'Resume drawing from where we left off
        ' This is for speed improvements from letting us not have to call PaintPicture
        ' everytime we need to draw a scanline.
        If resumeFromPreviousXY And hdcDraw_PrevDC = imageDC Then
            ' Resuming needs the last call to have drawn on this DC. The saved positions continue
            ' the same row, including padding already partly read, so rasterData must hold the
            ' bytes that follow the previous chunk.
            dX = hdcDraw_PrevImgX
            dY = hdcDraw_PrevImgY
            dcCurX = hdcDraw_PrevCrX
            dcCurY = hdcDraw_PrevCrY
        End If

        If rasterBitDepth <= 1 Then
            For bCtr = 1 To dLen
                theByte = Asc(Mid$(rasterData, bCtr, 1))
                ' Bits are read most significant first, so bit 7 is the leftmost pixel of each
                ' byte.
                For i = 7 To 0 Step -1
                    ' Past rasterWidth the bits are row padding. dX still counts them, but nothing
                    ' is drawn and the device position stays put.
                    If dX < rasterWidth Then
                        tmpBits = theByte And bVals(i)
                        ' And leaves the bit's place value, such as 64. It is folded to 1 so it
                        ' can index ColorTable.
                        If tmpBits Then tmpBits = 1
                        bColor = ColorTable(tmpBits)
                        ' In this mode only set bits are painted, in ColorTable(1), and
                        ' rasterTransparentColor is ignored.
                        If onlyDraw1bits Then
                            If tmpBits = 1 Then
                                Call SetPixelV(imageDC, _
                                               dcXoffset + dcCurX, _
                                               dcYoffset + dcCurY, _
                                               bColor)
                            End If
                        Else
                            ' Pixels whose table colour equals rasterTransparentColor are skipped,
                            ' leaving the device content as it was.
                            If Not (bColor = rasterTransparentColor) Then
                                Call SetPixelV(imageDC, _
                                               dcXoffset + dcCurX, _
                                               dcYoffset + dcCurY, _
                                               bColor)
                            End If
                        End If
                        dcCurX = dcCurX + dcDeltaX
                        dcCurY = dcCurY + dcDeltaY
                    End If
                    dX = dX + 1
                    If dX >= rasterWidth Then
                        ' The row ends at the first multiple of PadRowTo_Bits at or past
                        ' rasterWidth. Width 10 with pad 8 skips bits 10-15 and starts the next
                        ' row when dX reaches 16.
                        If dX Mod PadRowTo_Bits = 0 Then
                            'END OF ROW NEXT
                            dY = dY + 1
                            dX = 0
                            dcCurY = dcCurY + dcRowJumpY
                            dcCurX = dcCurX + dcRowJumpX

                            ' GoTo is used because Exit For would leave only the bit loop and keep
                            ' reading bytes after the last row.
                            If dY >= rasterHeight Then GoTo jumpOut
                        End If
                    End If
                Next i
            Next bCtr
        End If

        If rasterBitDepth = 8 Then
            For bCtr = 1 To dLen
                theByte = Asc(Mid$(rasterData, bCtr, 1))
                tmpBits = theByte
                If dX < rasterWidth Then
                    bColor = ColorTable(tmpBits)
                    If Not (bColor = rasterTransparentColor) Then
                        Call SetPixelV(imageDC, _
                                       dcXoffset + dcCurX, _
                                       dcYoffset + dcCurY, _
                                       bColor)
                    End If
                    dcCurX = dcCurX + dcDeltaX
                    dcCurY = dcCurY + dcDeltaY
                End If
                dX = dX + 1
                If dX >= rasterWidth Then
                    ' Padding for 8-bit data counts in pixels. A pad of 8 ends rows exactly at
                    ' rasterWidth. Width 10 with pad 4 skips two bytes and starts the next row at
                    ' byte 12.
                    If dX Mod PadRowTo_Bits = 0 Or rasterBitDepth = PadRowTo_Bits Then
                        'END OF ROW NEXT
                        dY = dY + 1
                        dX = 0
                        dcCurY = dcCurY + dcRowJumpY
                        dcCurX = dcCurX + dcRowJumpX

                        If dY >= rasterHeight Then Exit For
                    End If
                End If
            Next bCtr
        End If

jumpOut:
        hDC_DrawImageDataS_Raster = True

        'Set the global vars for Optional DrawFromLastPosition
        hdcDraw_PrevImgX = dX
        ' Saved on every call, so a later resumed call picks up at the exact pixel and device
        ' position where this one stopped.
        hdcDraw_PrevImgY = dY
        hdcDraw_PrevCrX = dcCurX
        hdcDraw_PrevCrY = dcCurY
        hdcDraw_PrevDC = imageDC
    End Function

    ''' <summary>
    ''' Same walk as hDC_DrawImageDataS_Raster, but each character of rasterData is one pixel
    ''' written as text. Only depths 0 and 1 draw anything.
    ''' </summary>
    Public Function hDC_DrawImageDataS_Raster_BitString(ByVal imageDC As Integer, _
                                                    ByRef rasterData As String, _
                                                    ByVal rasterWidth As Integer, _
                                                    ByVal rasterHeight As Integer, _
                                                    ByVal rasterBitDepth As Integer, _
                                                    ByVal dcXoffset As Integer, _
                                                    ByVal dcYoffset As Integer, _
                                                    ByVal rasterRotation As Integer, _
                                                    ByRef ColorTable() As Integer, _
                                                    ByVal PadRowTo_Bits As Integer, _
                                                    ByVal rasterTransparentColor As Integer, _
                                                    ByVal resumeFromPreviousXY As Boolean, _
                                                    Optional ByVal onlyDraw1bits As Boolean = False) As Boolean
        Dim bColor As Integer
        Dim bVals(7) As Byte
        Dim dX As Integer, dY As Integer
        Dim tmpBits As Integer
        Dim bCtr As Integer
        Dim i As Integer
        Dim dLen As Integer
        Dim dcDeltaX As Integer
        Dim dcDeltaY As Integer
        Dim dcStartX As Integer, dcStartY As Integer
        Dim dcRowJumpX As Integer, dcRowJumpY As Integer
        Dim dcCurX As Integer, dcCurY As Integer

        For i = 0 To UBound(bVals)
            bVals(i) = 2 ^ i
        Next i

        If PadRowTo_Bits <= 0 Then
            PadRowTo_Bits = 1
        End If
        dLen = Len(rasterData)

        '1) Determine the rotation
        Rotation_GetDrawingSpecs(rasterRotation, _
                                  rasterWidth, _
                                  rasterHeight, _
                                  dcStartX, dcStartY, _
                                  dcDeltaX, _
                                  dcDeltaY, _
                                  dcRowJumpX, _
                                  dcRowJumpY)

        'Default Values for a new loop
        dX = 0
        dY = 0
        dcCurX = dcStartX
        dcCurY = dcStartY

        'Resume drawing from where we left off
        ' This is for speed improvements from letting us not have to call PaintPicture
        ' everytime we need to draw a scanline.
        If resumeFromPreviousXY And hdcDraw_PrevDC = imageDC Then
            dX = hdcDraw_PrevImgX
            dY = hdcDraw_PrevImgY
            dcCurX = hdcDraw_PrevCrX
            dcCurY = hdcDraw_PrevCrY
        End If

        If rasterBitDepth <= 1 Then
            For bCtr = 1 To dLen
                If dX < rasterWidth Then
                    ' Val reads "0" and any non-digit as 0, while "1" to "9" give a set pixel.
                    tmpBits = Val(Mid$(rasterData, bCtr, 1))
                    If tmpBits Then tmpBits = 1
                    bColor = ColorTable(tmpBits)
                    If onlyDraw1bits Then
                        If tmpBits = 1 Then
                            Call SetPixelV(imageDC, _
                                           dcXoffset + dcCurX, _
                                           dcYoffset + dcCurY, _
                                           bColor)
                        End If
                    Else
                        If Not (bColor = rasterTransparentColor) Then
                            Call SetPixelV(imageDC, _
                                           dcXoffset + dcCurX, _
                                           dcYoffset + dcCurY, _
                                           bColor)
                        End If
                    End If

                    dcCurX = dcCurX + dcDeltaX
                    dcCurY = dcCurY + dcDeltaY
                End If
                dX = dX + 1
                If dX >= rasterWidth Then
                    If dX Mod PadRowTo_Bits = 0 Then
                        'END OF ROW NEXT
                        dY = dY + 1
                        dX = 0
                        dcCurY = dcCurY + dcRowJumpY
                        dcCurX = dcCurX + dcRowJumpX

                        ' One loop covers all input here, so Exit For ends the drawing.
                        If dY >= rasterHeight Then Exit For
                    End If
                End If
            Next bCtr
        End If

        hDC_DrawImageDataS_Raster_BitString = True

        'Set the global vars for Optional DrawFromLastPosition
        hdcDraw_PrevImgX = dX
        hdcDraw_PrevImgY = dY
        hdcDraw_PrevCrX = dcCurX
        hdcDraw_PrevCrY = dcCurY
        hdcDraw_PrevDC = imageDC
    End Function

    ''' <summary>
    ''' Mirrors the clip box of imageDC onto itself. A negative destination width or height, with
    ''' the origin moved to the far edge, makes StretchBlt draw the copy reversed. Returns True
    ''' whatever StretchBlt reports.
    ''' </summary>
    Public Function hDC_Flip(ByVal imageDC As Integer, Optional ByVal FlipVertical As Boolean = False) As Boolean
        Dim pWidth As Integer
        Dim pHeight As Integer
        Dim apiResult As Integer

        Call hDC_GetDimensions(imageDC, pWidth, pHeight)
        If FlipVertical = False Then
            'HORIZONTAL FLIP
            apiResult = StretchBlt(imageDC, pWidth, 0, -pWidth, pHeight, imageDC, 0, 0, pWidth, pHeight, SRCCOPY)
        Else
            'VERTICAL FLIP
            apiResult = StretchBlt(imageDC, 0, pHeight, pWidth, -pHeight, imageDC, 0, 0, pWidth, pHeight, SRCCOPY)
        End If
        hDC_Flip = True
    End Function

    Public Function hDC_Invert(ByVal imageDC As Integer) As Boolean
        Dim pWidth As Integer
        Dim pHeight As Integer
        Dim apiResult As Integer
        Call hDC_GetDimensions(imageDC, pWidth, pHeight)
        ' NOTSRCERASE gives NOT (source OR destination). With both the same DC this is NOT of each
        ' pixel, which inverts the image.
        apiResult = BitBlt(imageDC, 0, 0, pWidth, pHeight, imageDC, 0, 0, NOTSRCERASE)
        hDC_Invert = True
    End Function

    ''' <summary>
    ''' The size comes from GetClipBox, so it is the clip region's bounding box in logical units.
    ''' That can be smaller than the bitmap when a clip region is set. Callers may ask for the width
    ''' or the height alone.
    ''' </summary>
    Public Sub hDC_GetDimensions(ByVal imgDC As Integer, Optional ByRef imgWidth As Integer = 0, Optional ByRef imgHeight As Integer = 0)
        Dim tlngTop As Integer
        Dim tudtRect() As Byte
        Dim tlngLeft As Integer
        Dim tlngBottom As Integer
        Dim tlngRight As Integer
        ReDim tudtRect(0)
        Call UDT_InitRECT(tudtRect)
        Call GetClipBox_NoUDT(imgDC, tudtRect(0))
        Call UDT_GetRECT_Info(tudtRect, tlngLeft, tlngTop, tlngRight, tlngBottom)
        ' RECT right and bottom are exclusive, so left 0 and right 640 give a width of 640.
        imgWidth = tlngRight - tlngLeft
        imgHeight = tlngBottom - tlngTop
    End Sub
    ''' <summary>
    ''' Reads a Win32 RECT from raw bytes: four Int32 at offsets 0, 4, 8 and 12 for left, top, right
    ''' and bottom. udtBytes needs at least 16 bytes.
    ''' </summary>
    Private Sub UDT_GetRECT_Info(ByRef udtBytes() As Byte, _
                            ByRef udtLeft As Integer, _
                            ByRef udtTop As Integer, _
                            ByRef udtRight As Integer, _
                            ByRef udtBottom As Integer)

        Call CopyMemory_FromBYTEtoINT32(udtLeft, udtBytes(0), 4)

        Call CopyMemory_FromBYTEtoINT32(udtTop, udtBytes(4), 4)

        Call CopyMemory_FromBYTEtoINT32(udtRight, udtBytes(8), 4)

        Call CopyMemory_FromBYTEtoINT32(udtBottom, udtBytes(12), 4)

    End Sub

    ''' <summary>
    ''' Reads the two Int32 of a SIZE at offsets 0 and 4, so udtBytes needs at least 8 bytes.
    ''' </summary>
    Private Sub UDT_GetSIZE_Info(ByRef udtBytes() As Byte, _
                             ByRef udtX As Integer, _
                             ByRef udtY As Integer)
        Call CopyMemory_FromBYTEtoINT32(udtX, udtBytes(0), 4)
        Call CopyMemory_FromBYTEtoINT32(udtY, udtBytes(4), 4)
    End Sub

    ''' <summary>
    ''' Reads a POINT with the same layout as SIZE: Int32 x at offset 0 and y at offset 4.
    ''' </summary>
    Private Sub UDT_GetPOINTAPI_Info(ByRef udtBytes() As Byte, _
                                 ByRef udtX As Integer, _
                                 ByRef udtY As Integer)
        Call CopyMemory_FromBYTEtoINT32(udtX, udtBytes(0), 4)
        Call CopyMemory_FromBYTEtoINT32(udtY, udtBytes(4), 4)
    End Sub

    ''' <summary>
    ''' Bytes per row, rounded up to whole bytes and then up to a multiple of imgPadto_Bytes, which
    ''' must be at least 1. Width 10 at 1 bit is 2 bytes, padded to 4 on a 4-byte boundary. Width 3
    ''' at 24 bits is 9 bytes, padded to 12.
    ''' </summary>
    Private Function Image_GetBytesPerScanLine(ByVal imgWidth As Integer, _
                                            ByVal imgBitsPerPixel As Integer, _
                                            ByVal imgPadto_Bytes As Integer) As Integer
        '/////////////////////////////////////////////////////////////
        'PADS EACH SCANLINE TO A imgPadto_Bytes BYTE BOUNDARY (not bit aligned)
        '/////////////////////////////////////////////////////////////
        Dim baseBytesToShow As Double
        Dim baseBytesCorrection As Integer
        Dim PaddingBytesNeeded As Integer
        Dim TotalBytesPerScanLine As Integer
        Dim WholeLinePixels As Double
        Dim BaseBytesPerLine As Double

        '1) Get number of bytes per row
        WholeLinePixels = (imgWidth * imgBitsPerPixel)
        BaseBytesPerLine = WholeLinePixels / 8
        baseBytesToShow = Fix(BaseBytesPerLine)

        ' A fraction left by the division means a partly filled last byte, which still takes a
        ' whole byte.
        If BaseBytesPerLine > baseBytesToShow Then baseBytesCorrection = 1 Else baseBytesCorrection = 0

        '2) Get the number of padding bytes needed to reach the byte boundary
        If ((baseBytesToShow + baseBytesCorrection) Mod imgPadto_Bytes) <> 0 Then
            PaddingBytesNeeded = imgPadto_Bytes - ((baseBytesToShow + baseBytesCorrection) Mod imgPadto_Bytes)
        Else
            PaddingBytesNeeded = 0
        End If

        '3) Add the base bytes, the correctional bytes and the padding bytes
        TotalBytesPerScanLine = PaddingBytesNeeded + (baseBytesToShow + baseBytesCorrection)

        Image_GetBytesPerScanLine = TotalBytesPerScanLine
    End Function

    '################################### DRAW IMAGE SUPPORT ###############################

    Public Function Rotation_GetDistBetweenPoints(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Double
        ' Euclidean distance: (0,0) to (3,4) gives 5.
        Dim rValue As Double
        Dim tmpA, tmpB As Double

        tmpA = ((x2 - x1) ^ 2)
        tmpB = ((y2 - y1) ^ 2)
        rValue = Math.Sqrt(tmpA + tmpB)
        Rotation_GetDistBetweenPoints = rValue
    End Function

    ''' <summary>
    ''' Screen Y grows downward, so Y is negated before the standard counterclockwise rotation and
    ''' again after it. Positive angles therefore turn counterclockwise as seen on screen. The
    ''' Double results are rounded when stored in the Integer outputs.
    ''' </summary>
    Private Sub Rotation_RotatePoint(ByVal aPoint_X As Integer, _
                                    ByVal aPoint_Y As Integer, _
                                    ByVal RotateAngle As Double, _
                                    ByRef newPoint_X As Integer, _
                                    ByRef newPoint_Y As Integer, _
                                    Optional ByVal originPoint_X As Integer = 0, _
                                    Optional ByVal originPoint_Y As Integer = 0, _
                                    Optional ByVal PositiveIsClockWise As Boolean = False)
        Dim degInRad As Double

        degInRad = Convert_Deg2Rad(RotateAngle)

        'reverse values due to screen circle
        aPoint_Y = -1 * aPoint_Y

        'rotate counterclockwise
        newPoint_X = (aPoint_X * Math.Cos(degInRad)) - (aPoint_Y * Math.Sin(degInRad))
        newPoint_Y = (aPoint_Y * Math.Cos(degInRad)) + (aPoint_X * Math.Sin(degInRad))

        'translate back
        newPoint_X = newPoint_X + originPoint_X
        newPoint_Y = newPoint_Y + originPoint_Y

        'reverse values due to screen circle
        newPoint_Y = -1 * newPoint_Y
    End Sub

    ' THIS FUNCTION DRAWS IMAGES THAT ARE STORED USING RUN-LENGTH4 (RL4) ENCODING.
    ' THE IMAGE DATA IS READ BYTE BY BYTE AND CONVERTED TO A BINARY 1 & 0 STREAM.
    Public Function hDC_DrawImageDataS_RL4(ByVal imageDC As Integer, _
                                       ByRef imgData As String, _
                                       ByVal imgWidth As Integer, _
                                       ByVal imgHeight As Integer, _
                                       Optional ByVal dcXoffset As Integer = 0, _
                                       Optional ByVal dcYoffset As Integer = 0, _
                                       Optional ByVal rasterRotation As Integer = 0, _
                                       Optional ByVal BlackIsZERO As Boolean = False, _
                                       Optional ByVal pxlColor As Integer = 0, _
                                       Optional ByVal reverseBits As Boolean = False) As Boolean

        ' Decodes RL4 data into horizontal runs drawn in pxlColor. Each row starts white and
        ' colours alternate. A zero-length run switches colour without drawing, so a row can begin
        ' black. Row positions come from the data, not from a counter.
        Dim dcX As Integer, dcY As Integer
        Dim pIndex As Integer = 1
        Dim imgDataLen As Integer = Len(imgData)
        Dim tIndex As Integer
        Dim tmpStr As String
        Dim DrawBlack As Boolean
        Dim horzRunLength As Integer, _
            horzRunLength_Len As Integer
        Dim sPxlCtr As Integer, _
            endCapLenBytes As Integer
        Dim horzRunLengthAdd As Integer
        Dim distToNext As Integer

        'default values
        dcX = 0
        dcY = 0
        tIndex = 1
        distToNext = 0
        tmpStr = ""
        DrawBlack = False
        horzRunLength = 0
        horzRunLength_Len = 0

        'reads the endcap length
        If imgDataLen >= 2 Then
            endCapLenBytes = (Asc(Mid$(imgData, pIndex, 1)) * 256) + Asc(Mid$(imgData, pIndex + 1, 1))
        End If
        ' The first two bytes, read as high * 256 + low, give the first row's Y. All four
        ' header bytes are skipped.
        pIndex = pIndex + 4

        dcY = endCapLenBytes

        'reads and decodes all of the imgData
        Do
            ' A refill runs when fewer than 100 unread bits remain. It drops consumed bits and
            ' turns up to 1001 more bytes into 8-character bit strings. Decoding stops once all
            ' bytes are converted and the cursor is past the last bit.
            If (distToNext - tIndex) < 100 Then
                If pIndex > imgDataLen And tIndex > distToNext Then Exit Do

                tmpStr = Mid$(tmpStr, tIndex)
                distToNext = Len(tmpStr)
                tIndex = 1

                'convert the next block of bytes to bits
                For sPxlCtr = 0 To 1000
                    If pIndex <= imgDataLen Then
                        tmpStr = tmpStr & Convert_Dec2Bin(Asc(Mid$(imgData, pIndex, 1)), reverseBits)
                        distToNext = distToNext + 8
                        pIndex = pIndex + 1

                        'count the bytes in groups of 16
                        horzRunLengthAdd = horzRunLengthAdd + 1
                        If horzRunLengthAdd > 15 Then
                            horzRunLengthAdd = 0
                        End If
                    Else
                        Exit For
                    End If
                Next
                ' No bits at all means empty input, so nothing is drawn.
                If Len(tmpStr) = 0 Then Exit Do
            End If

            If Not RL4_GetRunLength(tmpStr, tIndex, horzRunLength, horzRunLength_Len) Then Exit Do
            tIndex = tIndex + horzRunLength_Len

            'end of line or end of scan: go to the next row
            If horzRunLength = -1 Then
            Else
                If DrawBlack And Not (horzRunLength = 0) Then
                    Call hDC_DrawLine(imageDC, _
                                      (dcXoffset + dcX), _
                                      (dcYoffset + dcY), _
                                      ((dcXoffset + dcX) + (horzRunLength - 1)), _
                                      (dcYoffset + dcY), _
                                      1, _
                                      pxlColor)
                End If
                dcX = dcX + horzRunLength

                DrawBlack = Not (DrawBlack)

                ' A row that reaches imgWidth stays open when an EOL code follows, so that EOL's
                ' -1 closes it. Otherwise the row would close twice, once here and once for the
                ' EOL.
                If dcX < imgWidth OrElse Mid$(tmpStr, tIndex, 8) = "11111111" Then
                    GoTo skipNextRow
                End If
            End If

            dcX = 0
            dcY = dcY + 1
            ' The height check uses the counted row, before the next header replaces dcY.
            If dcY >= imgHeight Then
                Exit Do
            End If

            DrawBlack = False
            horzRunLength = 0

            'NOW SET THE NEXT ENDCAP LINE LENGTH
            dcY = Convert_Bin2Dec(Mid$(tmpStr, tIndex, (8 * 2)))
            ' Each new row begins with a four-byte header in the bit stream. Its first 16 bits
            ' replace the counted Y, and all 32 bits are skipped.
            tIndex = tIndex + (8 * 4)
skipNextRow:
        Loop

        hDC_DrawImageDataS_RL4 = True
    End Function

    ''' <summary>
    ''' Reads one prefix code at currPos. "0"+3 bits gives 1-8, "10"+6 gives 9-72, "110"+9 gives
    ''' 73-584, "1110"+12 gives 585-4680 and "11110"+15 gives 4681-37448, each range starting where
    ''' the last ends. For example "0101" is 5 + 1 = 6. currRunLengthLength is the whole code's bit
    ''' count.
    ''' </summary>
    Private Function RL4_GetRunLength(ByVal binString As String, ByVal currPos As Integer, ByRef currRunLength As Integer, ByRef currRunLengthLength As Integer) As Boolean
        Dim handledRun As Boolean = False
        ' The checks run in order and later matches overwrite earlier ones, so twelve ones read as
        ' end of scan, not end of line. Both ends give -1. If no pattern matches, both outputs
        ' keep the values passed in.
        If (Mid$(binString, currPos, 8) = "11111110") Then currRunLength = 0 : currRunLengthLength = 8 : handledRun = True
        If (Mid$(binString, currPos, 1) = "0") Then currRunLength = (Convert_Bin2Dec(Mid$(binString, currPos + 1, 3))) + 1 : currRunLengthLength = 4 : handledRun = True
        If (Mid$(binString, currPos, 2) = "10") Then currRunLength = (Convert_Bin2Dec(Mid$(binString, currPos + 2, 6))) + 9 : currRunLengthLength = 8 : handledRun = True
        If (Mid$(binString, currPos, 3) = "110") Then currRunLength = (Convert_Bin2Dec(Mid$(binString, currPos + 3, 9))) + 73 : currRunLengthLength = 12 : handledRun = True
        If (Mid$(binString, currPos, 4) = "1110") Then currRunLength = (Convert_Bin2Dec(Mid$(binString, currPos + 4, 12))) + 585 : currRunLengthLength = 16 : handledRun = True
        If (Mid$(binString, currPos, 5) = "11110") Then currRunLength = (Convert_Bin2Dec(Mid$(binString, currPos + 5, 15))) + 4681 : currRunLengthLength = 20 : handledRun = True
        'EOLine
        If (Mid$(binString, currPos, 8) = "11111111") Then currRunLength = -1 : currRunLengthLength = 8 : handledRun = True
        'EOSCan
        If (Mid$(binString, currPos, 12) = "111111111111") Then currRunLength = -1 : currRunLengthLength = 12 : handledRun = True
        RL4_GetRunLength = handledRun
    End Function

#Region "G3 Routines"

    ''' <summary>
    ''' Decodes Group 3 one-dimensional data, drawing black runs as lines in pxlColor. Every row
    ''' restarts white. No resume state is kept, so each call starts at row 0.
    ''' </summary>
    Public Function hDC_DrawImageDataS_Group3(ByVal imageDC As Integer, _
                                       ByRef imgData As String, _
                                       ByVal imgWidth As Integer, _
                                       ByVal imgHeight As Integer, _
                                       Optional ByVal dcXoffset As Integer = 0, _
                                       Optional ByVal dcYoffset As Integer = 0, _
                                       Optional ByVal rasterRotation As Integer = 0, _
                                       Optional ByVal BlackIsZERO As Boolean = False, _
                                       Optional ByVal pxlColor As Integer = 0, _
                                       Optional ByVal reverseBits As Boolean = False) As Boolean
        ' DoEvents here and every 16 bytes lets queued window messages run during a long decode.
        ' Handlers that run then can start other drawing.
        System.Windows.Forms.Application.DoEvents()
        Dim dcX As Integer, dcY As Integer 'Current drawing X and Y for the DC
        Dim bCtr As Integer 'Loop Counter
        Dim pIndex As Integer = 1 'Current Position in the data
        Dim charIndex As Integer 'Current Position in the bit buffer
        Dim charIndexLen As Integer = Len(imgData) 'Total Data Length
        Dim tmpStr As String 'Used for data manipulation
        Dim DrawBlack As Boolean 'Color tracker, is this run black or white?
        Dim horzRunLength As Integer, horzRunLength_Len As Integer 'Current run length and length of run length data
        Dim horzRunLengthAdd As Integer 'Counts bytes to keep the UI responsive every 16 bytes
        Dim distToNext As Integer

        'default values
        dcX = 0
        dcY = 0
        charIndex = 1
        distToNext = 0
        tmpStr = ""
        DrawBlack = False
        horzRunLength = 0
        horzRunLength_Len = 0

        'reads and decodes all of the imgData
        Do
            ' Same refill as the RL4 decoder: below 100 unread bits, consumed bits are dropped
            ' and up to 1001 bytes appended.
            If (distToNext - charIndex) < 100 Then
                If pIndex > charIndexLen And charIndex > distToNext Then Exit Do

                tmpStr = Mid$(tmpStr, charIndex)
                distToNext = Len(tmpStr)
                charIndex = 1

                'convert the next block of bytes to bits
                For bCtr = 0 To 1000
                    If pIndex <= charIndexLen Then
                        tmpStr = tmpStr & Convert_Dec2Bin(Asc(Mid$(imgData, pIndex, 1)), reverseBits)
                        distToNext = distToNext + 8
                        pIndex = pIndex + 1

                        'keep the UI responsive every 16 bytes
                        horzRunLengthAdd = horzRunLengthAdd + 1
                        If horzRunLengthAdd > 15 Then
                            System.Windows.Forms.Application.DoEvents()
                            horzRunLengthAdd = 0
                        End If
                    Else
                        Exit For
                    End If

                Next
                If Len(tmpStr) = 0 Then Exit Do

            End If

            Call modTIF.CCITT_GetHuffmanRunLength(tmpStr, charIndex, DrawBlack, horzRunLength, horzRunLength_Len)
            charIndex = charIndex + horzRunLength_Len

            'end of line: go to the next row
            If horzRunLength = -1 Then
            Else
                If DrawBlack Then
                    Call hDC_DrawLine(imageDC, _
                                      (dcXoffset + dcX), _
                                      (dcYoffset + dcY), _
                                      ((dcXoffset + dcX) + (horzRunLength - 1)), _
                                      (dcYoffset + dcY), _
                                      1, _
                                      pxlColor)
                End If

                dcX = dcX + horzRunLength
                DrawBlack = Not (DrawBlack)

                ' At imgWidth, an all-zero 11-bit prefix means an EOL code follows. The row
                ' stays open so that EOL's -1 ends it once.
                If dcX < imgWidth OrElse Mid$(tmpStr, charIndex, 11) = "00000000000" Then
                    GoTo skipNextRow
                End If
            End If

            dcX = 0
            dcY = dcY + 1
            If dcY >= imgHeight Then
                Exit Do
            End If

            DrawBlack = False
            horzRunLength = 0
skipNextRow:
        Loop

        hDC_DrawImageDataS_Group3 = True
    End Function

#End Region

#Region "G4 Routines"

    ''' <summary>
    ''' Decodes Group 4 two-dimensional data. Each row is coded against the previous one, which
    ''' TwoDLine holds as cumulative change positions. Black runs are drawn as one-pixel lines in
    ''' pxlColor, and every row restarts white.
    ''' </summary>
    Public Function hDC_DrawImageDataS_Group4(ByVal imageDC As Integer, _
                                       ByRef imgData As String, _
                                       ByVal imgWidth As Integer, _
                                       ByVal imgHeight As Integer, _
                                       Optional ByVal dcXoffset As Integer = 0, _
                                       Optional ByVal dcYoffset As Integer = 0, _
                                       Optional ByVal rasterRotation As Integer = 0, _
                                       Optional ByVal BlackIsZERO As Boolean = False, _
                                       Optional ByVal resumeFromPreviousXY As Boolean = False, _
                                       Optional ByVal pxlColor As Integer = 0, _
                                       Optional ByVal reverseBits As Boolean = False) As Boolean
        Dim dStart As Integer, dFin As Integer 'Position in and length of the image data
        Dim bCtr As Integer 'Loop Counter
        Dim charIndex As Integer 'Current Position in the bit buffer
        Dim charIndexLen As Integer 'Length of the bit buffer
        Dim tmpStr As String 'Used for data manipulation
        Dim DrawBlack As Boolean 'Color tracker, is this run black or white?
        Dim horzRunLength As Integer, horzRunLength_Len As Integer 'Current run length and length of run length data
        Dim gotRunLength As Boolean

        '////////////////
        Dim tmpStartX As Integer = 0
        Dim tmpStartY As Integer = 0
        Dim rowCountCtr As Integer = 0
        Dim prevRLCount As Integer
        Dim currRLCount As Integer
        Dim currRL() As Integer
        '################################
        Dim newLineHit As Boolean
        Dim abpLimit As Integer
        Dim maxImageAllowed As Integer
        Dim endOfImageWarning As Integer = 0
        Dim rowRemoveCtr As Integer
        Dim TwoDLine() As Integer

        'default values
        dStart = 1
        dFin = Len(imgData)
        abpLimit = 2000
        maxImageAllowed = 2000
        charIndex = 1
        charIndexLen = 0
        tmpStr = ""
        DrawBlack = False
        horzRunLength = 0
        horzRunLength_Len = 0
        newLineHit = False
        rowRemoveCtr = 0
        ReDim currRL(0)
        currRLCount = 0
        ReDim TwoDLine(0)
        prevRLCount = 1
        ' The first reference line holds a single change at imgWidth, that is, no colour change
        ' before the right edge. The first two-dimensional row is coded against it.
        TwoDLine(0) = imgWidth
        Dim FixPadValue As Integer
        FixPadValue = 8 - (imgWidth Mod 8)

        ' Resuming restores the unread bits, the reference line, the partial current line, the
        ' colour and the newLineHit state saved by the last call on this DC. The leftover bits are
        ' read first and imgData is appended after them, so imgData must be the data that follows
        ' the previous call's data.
        If resumeFromPreviousXY And hdcDraw_PrevDC = imageDC Then
            endOfImageWarning = hdcDraw_PrevImgX
            rowCountCtr = hdcDraw_PrevImgY
            tmpStartX = hdcDraw_PrevCrX
            tmpStartY = hdcDraw_PrevCrY

            ' A saved position already at imgWidth moves on to the next row. A saved row at or
            ' past imgHeight restarts drawing at 0,0 with an empty buffer and the initial
            ' reference line.
            If tmpStartX >= imgWidth Then tmpStartX = 0 : tmpStartY = tmpStartY + 1
            If tmpStartY < imgHeight Then
                tmpStr = hdcDraw_PrevBuffer
                charIndexLen = Len(tmpStr)
                Call ArrayL_CopyTo_ArrayL(hdcDraw_PrevPrevRunPos, TwoDLine, 0, hdcDraw_PrevPrevRunCount - 1, 0)
                prevRLCount = hdcDraw_PrevPrevRunCount
                Call ArrayL_CopyTo_ArrayL(hdcDraw_PrevCurrRunPos, currRL, 0, hdcDraw_PrevCurrRunCount - 1, 0)
                currRLCount = hdcDraw_PrevCurrRunCount
                newLineHit = hdcDraw_PrevLineHitH
                rowRemoveCtr = hdcDraw_PrevLineHitHnum
                DrawBlack = hdcDraw_PrevBlackRun
                If hdcDraw_PrevCrX >= imgWidth And currRLCount > 0 Then
                    ReDim TwoDLine(currRLCount - 1)
                    Call ArrayL_CopyTo_ArrayL(currRL, TwoDLine, 0, currRLCount - 1, 0)
                    prevRLCount = currRLCount
                    currRLCount = 0
                    DrawBlack = False
                    newLineHit = False
                    rowRemoveCtr = 0
                End If
            Else
                tmpStartX = 0
                tmpStartY = 0
            End If
        End If

        'read and decode all of the imgData
        Do
            'Loads some data
            If charIndexLen - charIndex + 1 < abpLimit Then
                ' A refill runs when fewer than abpLimit unread bits remain. The loop ends only
                ' when every input byte has been converted and every bit read.
                If dStart > dFin And charIndex > charIndexLen Then Exit Do
jumpPoint1:
                ' Only the unread bits are kept, and charIndexLen becomes their count. Consumed
                ' bits never build up in the buffer.
                charIndexLen = charIndexLen - charIndex + 1
                tmpStr = Mid$(tmpStr, charIndex, charIndexLen)
                charIndex = 1
                ' Room for 2000 new bit characters is reserved as Chr(0) and overwritten in place
                ' with Mid. Only the first charIndexLen characters are real bits. Anything past
                ' them is Chr(0), never "0" or "1", so no code or zero prefix can match into it.
                tmpStr = tmpStr & New String(Chr(0), maxImageAllowed)

                ' maxImageAllowed \ 8 bytes fill exactly the reserved bit characters: 2000 \ 8 =
                ' 250 bytes give 2000 bits.
                For bCtr = 0 To (maxImageAllowed \ 8) - 1
                    If dStart <= dFin Then
                        Mid(tmpStr, charIndexLen + 1, 8) = Convert_Dec2Bin(Asc(Mid$(imgData, dStart, 1)), reverseBits)
                        charIndexLen = charIndexLen + 8
                        dStart = dStart + 1
                    Else
                        Exit For
                    End If
                Next
                ' DoEvents lets window messages run mid-decode. A handler that draws with these
                ' routines changes the shared hdcDraw_ globals, and this call overwrites them when
                ' it ends.
                System.Windows.Forms.Application.DoEvents()
            End If

            'Get run length for pixel counts
            gotRunLength = CCITT_GetGroup4RunLength(tmpStr, charIndex, _
                            DrawBlack, _
                            tmpStartX, _
                            TwoDLine, _
                            prevRLCount, _
                            horzRunLength, _
                            horzRunLength_Len, _
                            newLineHit)
            ' A failed decode that is not an end code is retried from the same charIndex after
            ' jumpPoint1 loads more bits. With no input left the loop ends, so undecodable data
            ' cannot loop forever.
            If Not gotRunLength And Not (horzRunLength = -1) Then
                'Hit potential BAD Characters make another loop
                If dStart > dFin Then Exit Do
                GoTo jumpPoint1
            End If


            'SUMMARY:
            ' We need to keep track of how many a1 b1 are in a row. a 0,0 of one row is
            ' the next row just one after the other.
            ' new line signals toggles at the and of transitions.


            'Add pixel length to total current length
            charIndex = charIndex + horzRunLength_Len

            'Used for better EOF support
            If newLineHit Then rowRemoveCtr = rowRemoveCtr + 1
            ' Each decode that leaves newLineHit set adds one to rowRemoveCtr. On the second such
            ' decode the flag and count are both cleared, so the flag holds a row open past
            ' imgWidth only until then.
            If rowRemoveCtr Mod 2 = 0 Then newLineHit = False : rowRemoveCtr = 0

            'Compile 2D RL info
            If horzRunLength = -1 Then
                'End of feed Keep populating
            Else
                ' Reached only for real runs. An end code (-1) skips this block and goes straight
                ' to the row change below.
                ReDim Preserve currRL(currRLCount)
                If currRLCount > 0 Then
                    ' currRL holds cumulative end positions, not lengths: runs 3, 5, 2 give 3, 8,
                    ' 10. This is the form TwoDLine needs as the next row's reference.
                    currRL(currRLCount) = currRL(currRLCount - 1) + horzRunLength
                Else
                    currRL(currRLCount) = horzRunLength
                End If
                currRLCount = currRLCount + 1

                If DrawBlack Then
                    Call hDC_DrawLine(imageDC, _
                                      (dcXoffset + tmpStartX), _
                                      (tmpStartY + dcYoffset), _
                                      ((dcXoffset + tmpStartX) + (horzRunLength - 1)), _
                                      (tmpStartY + dcYoffset), _
                                      1, _
                                      pxlColor)
                End If

                tmpStartX = tmpStartX + horzRunLength
                DrawBlack = Not DrawBlack

                ' At imgWidth with newLineHit clear, an all-zero prefix next skips 12 bits and
                ' leaves the row counters as they are; without that prefix the row ends below.
                ' Below imgWidth, or while newLineHit is set, the row stays open.
                If tmpStartX >= imgWidth And newLineHit = False Then
                    If Mid$(tmpStr, charIndex, 11) = "00000000000" Then
                        GoTo skipEndOfLine
                    End If
                Else
                    GoTo skipTheRowSwitchReset
                End If
            End If

            'This Code is executed after a complete line of data is obtained
            'SHIFT SCANLINE
            tmpStartX = 0
            tmpStartY = tmpStartY + 1

            'Reset the line state
            newLineHit = False
            rowRemoveCtr = 0
            rowCountCtr = rowCountCtr + 1
            endOfImageWarning = 0
            DrawBlack = False

            If tmpStartY >= imgHeight Then
                Exit Do
            End If

            'we reset the current line to the old one if this is the second line or higher
            If currRLCount > 0 Then
                ' The finished row becomes the reference line for the next one. A row with no runs
                ' falls back to the single imgWidth entry.
                ReDim TwoDLine(currRLCount - 1)
                Call ArrayL_CopyTo_ArrayL(currRL, TwoDLine, 0, currRLCount - 1, 0)
                prevRLCount = currRLCount
            Else
                'only attempt this if we don't have a current line yet to compare to
                ReDim TwoDLine(0)
                TwoDLine(0) = imgWidth
                prevRLCount = 1
            End If
            currRLCount = 0
            horzRunLength = 0
            GoTo skipTheRowSwitchReset

skipEndOfLine:
            charIndex = charIndex + 12

skipTheRowSwitchReset:
        Loop

        hDC_DrawImageDataS_Group4 = True

        'Put stats in the globals to make this faster
        Call ArrayL_CopyTo_ArrayL(currRL, hdcDraw_PrevCurrRunPos, 0, -1, 0)
        Call ArrayL_CopyTo_ArrayL(TwoDLine, hdcDraw_PrevPrevRunPos, 0, -1, 0)

        hdcDraw_PrevCurrRunCount = currRLCount
        hdcDraw_PrevPrevRunCount = prevRLCount
        ' Only the unread real bits are kept for the next call, never the Chr(0) space after them.
        hdcDraw_PrevBuffer = Mid$(tmpStr, charIndex, charIndexLen - charIndex + 1)
        hdcDraw_PrevBlackRun = DrawBlack
        hdcDraw_PrevLineHitH = newLineHit
        hdcDraw_PrevLineHitHnum = rowRemoveCtr

        'Set the global vars for Optional DrawFromLastPosition
        hdcDraw_PrevImgX = endOfImageWarning
        hdcDraw_PrevImgY = rowCountCtr
        hdcDraw_PrevCrX = tmpStartX
        hdcDraw_PrevCrY = tmpStartY
        hdcDraw_PrevDC = imageDC
    End Function

#End Region

#Region "MMR Support"

    ''' <summary>
    ''' Same decoder as Group 4, but lines may switch between one-dimensional Huffman runs and
    ''' two-dimensional coding. The mode starts one-dimensional and changes only through the tag bit
    ''' after an EOL, and hdcDraw_Prev1Dmode keeps it for resuming.
    ''' </summary>
    Public Function hDC_DrawImageDataS_IBM_MMR(ByVal imageDC As Integer, _
                                       ByRef imgData As String, _
                                       ByVal imgWidth As Integer, _
                                       ByVal imgHeight As Integer, _
                                       Optional ByVal dcXoffset As Integer = 0, _
                                       Optional ByVal dcYoffset As Integer = 0, _
                                       Optional ByVal rasterRotation As Integer = 0, _
                                       Optional ByVal BlackIsZERO As Boolean = False, _
                                       Optional ByVal resumeFromPreviousXY As Boolean = False, _
                                       Optional ByVal pxlColor As Integer = 0, _
                                       Optional ByVal reverseBits As Boolean = False) As Boolean
        System.Windows.Forms.Application.DoEvents()
        Dim dStart As Integer, dFin As Integer 'Position in and length of the image data
        Dim bCtr As Integer 'Loop Counter
        Dim charIndex As Integer 'Current Position in the bit buffer
        Dim charIndexLen As Integer 'Length of the bit buffer
        Dim tmpStr As String 'Used for data manipulation
        Dim DrawBlack As Boolean 'Color tracker, is this run black or white?
        Dim horzRunLength As Integer, horzRunLength_Len As Integer 'Current run length and length of run length data
        Dim gotRunLength As Boolean

        '////////////////
        Dim tmpStartX As Integer = 0
        Dim tmpStartY As Integer = 0
        Dim rowCountCtr As Integer = 0
        Dim prevRLCount As Integer
        Dim currRLCount As Integer
        Dim currRL() As Integer
        '################################
        Dim newLineHit As Boolean
        Dim abpLimit As Integer
        Dim maxImageAllowed As Integer
        Dim endOfImageWarning As Integer = 0
        Dim rowRemoveCtr As Integer
        Dim TwoDLine() As Integer

        'default values
        dStart = 1
        dFin = Len(imgData)
        abpLimit = 2000
        maxImageAllowed = 2000
        charIndex = 1
        charIndexLen = 0
        tmpStr = ""
        DrawBlack = False
        horzRunLength = 0
        horzRunLength_Len = 0
        newLineHit = False
        rowRemoveCtr = 0
        ReDim currRL(0)
        currRLCount = 0
        ReDim TwoDLine(0)
        prevRLCount = 1
        TwoDLine(0) = imgWidth
        Dim What1Dor2D As Boolean = True

        ' Same restore as Group 4 plus the coding mode. imgData must continue the stream at the
        ' point where the last call on this DC stopped.
        If resumeFromPreviousXY And hdcDraw_PrevDC = imageDC Then
            endOfImageWarning = hdcDraw_PrevImgX
            rowCountCtr = hdcDraw_PrevImgY
            tmpStartX = hdcDraw_PrevCrX
            tmpStartY = hdcDraw_PrevCrY

            If tmpStartX >= imgWidth Then tmpStartX = 0 : tmpStartY = tmpStartY + 1
            If tmpStartY < imgHeight Then
                tmpStr = hdcDraw_PrevBuffer
                charIndexLen = Len(tmpStr)
                Call ArrayL_CopyTo_ArrayL(hdcDraw_PrevPrevRunPos, TwoDLine, 0, hdcDraw_PrevPrevRunCount - 1, 0)
                prevRLCount = hdcDraw_PrevPrevRunCount
                Call ArrayL_CopyTo_ArrayL(hdcDraw_PrevCurrRunPos, currRL, 0, hdcDraw_PrevCurrRunCount - 1, 0)
                currRLCount = hdcDraw_PrevCurrRunCount
                newLineHit = hdcDraw_PrevLineHitH
                rowRemoveCtr = hdcDraw_PrevLineHitHnum
                DrawBlack = hdcDraw_PrevBlackRun
                What1Dor2D = hdcDraw_Prev1Dmode    'MMR support
                If hdcDraw_PrevCrX >= imgWidth And currRLCount > 0 Then
                    ReDim TwoDLine(currRLCount - 1)
                    Call ArrayL_CopyTo_ArrayL(currRL, TwoDLine, 0, currRLCount - 1, 0)
                    prevRLCount = currRLCount
                    currRLCount = 0
                    DrawBlack = False
                    newLineHit = False
                    rowRemoveCtr = 0
                End If
            Else
                tmpStartX = 0
                tmpStartY = 0
            End If
        End If

        'read and decode all of the imgData
        Do
            'Loads some data
            If charIndexLen - charIndex + 1 < abpLimit Then
                If dStart > dFin And charIndex > charIndexLen Then Exit Do
jumpPoint1:
                charIndexLen = charIndexLen - charIndex + 1
                tmpStr = Mid$(tmpStr, charIndex, charIndexLen)
                charIndex = 1
                tmpStr = tmpStr & New String(Chr(0), maxImageAllowed)

                For bCtr = 0 To (maxImageAllowed \ 8) - 1
                    If dStart <= dFin Then
                        Mid(tmpStr, charIndexLen + 1, 8) = Convert_Dec2Bin(Asc(Mid$(imgData, dStart, 1)), reverseBits)
                        charIndexLen = charIndexLen + 8
                        dStart = dStart + 1
                    Else
                        Exit For
                    End If
                Next
            End If

            'Get run length for pixel counts
            If What1Dor2D Then
                gotRunLength = CCITT_GetHuffmanRunLength(tmpStr, _
                                charIndex, _
                                DrawBlack, _
                                horzRunLength, _
                                horzRunLength_Len)
            Else
                gotRunLength = CCITT_GetGroup4RunLength(tmpStr, charIndex, _
                                DrawBlack, _
                                tmpStartX, _
                                TwoDLine, _
                                prevRLCount, _
                                horzRunLength, _
                                horzRunLength_Len, _
                                newLineHit)
            End If
            ' A failed decode that is not an end code is retried from the same charIndex after
            ' jumpPoint1 loads more bits. With no input left the loop ends, so undecodable data
            ' cannot loop forever.
            If Not gotRunLength And Not (horzRunLength = -1) Then
                'Hit potential BAD Characters make another loop
                If dStart > dFin Then Exit Do
                GoTo jumpPoint1
            End If

            'SUMMARY:
            ' We need to keep track of how many a1 b1 are in a row. a 0,0 of one row is
            ' the next row just one after the other.
            ' new line signals toggles at the and of transitions.

            'Add pixel length to total current length
            charIndex = charIndex + horzRunLength_Len

            'Used for better EOF support
            If newLineHit Then rowRemoveCtr = rowRemoveCtr + 1
            ' Same newLineHit counting as Group 4: a set flag is cleared with its count on the
            ' second decode that reports it.
            If rowRemoveCtr Mod 2 = 0 Then newLineHit = False : rowRemoveCtr = 0

            'Compile 2D RL info
            If horzRunLength = -1 Then
                'EOL code: the next bit selects 1D or 2D coding for the next line
                If Mid$(tmpStr, charIndex, 1) = "1" Then What1Dor2D = True Else What1Dor2D = False

                charIndex = charIndex + 1

                ' An EOL read at column 0 does not start a row. A leading EOL, or one after a row
                ' already closed at full width, only sets the coding mode, so one EOL never
                ' advances two rows.
                If tmpStartX > 0 Then GoTo doNextRow
            Else
                ' Same cumulative positions as Group 4: runs 3, 5, 2 give 3, 8, 10.
                ' One-dimensional rows build them too, because the next row may be coded
                ' two-dimensionally against them.
                ReDim Preserve currRL(currRLCount)
                If currRLCount > 0 Then
                    currRL(currRLCount) = currRL(currRLCount - 1) + horzRunLength
                Else
                    currRL(currRLCount) = horzRunLength
                End If
                currRLCount = currRLCount + 1

                If DrawBlack Then
                    Call hDC_DrawLine(imageDC, _
                                      (dcXoffset + tmpStartX), _
                                      (tmpStartY + dcYoffset), _
                                      ((dcXoffset + tmpStartX) + (horzRunLength - 1)), _
                                      (tmpStartY + dcYoffset), _
                                      1, _
                                      pxlColor)
                End If

                tmpStartX = tmpStartX + horzRunLength
                DrawBlack = Not DrawBlack
            End If

            ' A row that reaches imgWidth stays open while newLineHit is set, or when an all-zero
            ' 11-bit prefix shows an EOL code coming next. In that case the EOL's -1 closes
            ' the row through doNextRow. Otherwise the row ends here.
            If tmpStartX >= imgWidth And newLineHit = False Then
                If Mid$(tmpStr, charIndex, 11) = "00000000000" Then
                    GoTo skipTheRowSwitchReset
                End If
            Else
                GoTo skipTheRowSwitchReset
            End If

            'This Code is executed after a complete line of data is obtained
            'SHIFT SCANLINE
doNextRow:
            tmpStartX = 0
            tmpStartY = tmpStartY + 1

            'Reset the line state
            newLineHit = False
            rowRemoveCtr = 0
            rowCountCtr = rowCountCtr + 1
            endOfImageWarning = 0
            DrawBlack = False

            If tmpStartY >= imgHeight Then
                Exit Do
            End If

            'we reset the current line to the old one if this is the second line or higher
            If currRLCount > 0 Then
                ' The finished row, whichever mode coded it, becomes the reference for the next
                ' two-dimensional line.
                ReDim TwoDLine(currRLCount - 1)
                Call ArrayL_CopyTo_ArrayL(currRL, TwoDLine, 0, currRLCount - 1, 0)
                prevRLCount = currRLCount
            Else
                'only attempt this if we don't have a current line yet to compare to
                ReDim TwoDLine(0)
                TwoDLine(0) = imgWidth
                prevRLCount = 1
            End If
            currRLCount = 0
            horzRunLength = 0

skipTheRowSwitchReset:

        Loop

        hDC_DrawImageDataS_IBM_MMR = True

        'Put stats in the globals to make this faster
        Call ArrayL_CopyTo_ArrayL(currRL, hdcDraw_PrevCurrRunPos, 0, -1, 0)
        Call ArrayL_CopyTo_ArrayL(TwoDLine, hdcDraw_PrevPrevRunPos, 0, -1, 0)

        hdcDraw_PrevCurrRunCount = currRLCount
        hdcDraw_PrevPrevRunCount = prevRLCount
        ' Only the unread real bits are kept for the next call, never the Chr(0) space after them.
        hdcDraw_PrevBuffer = Mid$(tmpStr, charIndex, charIndexLen - charIndex + 1)
        hdcDraw_PrevBlackRun = DrawBlack
        hdcDraw_PrevLineHitH = newLineHit
        hdcDraw_PrevLineHitHnum = rowRemoveCtr
        hdcDraw_Prev1Dmode = What1Dor2D 'MMR support

        'Set the global vars for Optional DrawFromLastPosition
        hdcDraw_PrevImgX = endOfImageWarning
        hdcDraw_PrevImgY = rowCountCtr
        hdcDraw_PrevCrX = tmpStartX
        hdcDraw_PrevCrY = tmpStartY
        hdcDraw_PrevDC = imageDC
    End Function

#End Region

End Module
