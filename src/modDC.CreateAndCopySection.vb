Option Strict Off
Option Explicit On

Partial Module modDC

    '----------------------------------------------------------------------------------
    '   hBrush_CreatePatternBrush_1bit
    '
    '   Returns a handle to a 8x8 brush (handle to bitmap). Forground color is used
    '   for any '1' values in pattern, background is transparent. The brush
    '   handle should be destroyed with DeleteObject after usage. Optionally the
    '   temp brush DC is destroyed with hDC_Destroy
    '
    '   Valid image DC for brush returned in retDC param
    '
    '   pattern string uses ascii representation, eg:
    '
    '   01010101
    '   10101010
    '   01010101
    '   10101010
    '   01010101
    '   10101010
    '   01010101
    '   10101010
    '
    '   Function fixup now supports any size pattern (eg: 8x8, 5x27, etc)
    '
    Public Function hBrush_CreatePatternBrush_1bit(ByVal patternStr As String, ByVal patWidth As Integer, ByVal patHeight As Integer, ByVal patForeColor As Integer, ByRef retDC As Integer) As Integer
        ' Returns the brush and, in retDC, the 1 bpp DC holding its bitmap, which stays selected
        ' there. The caller frees the brush with DeleteObject and the DC with hDC_Destroy.
        Dim patDC As Integer
        Dim colorTable(1) As Integer
        Dim patBitmap As Integer
        Dim retBrush As Integer

        ' Entry 0 is white and entry 1 the foreground, and the DC is cleared to white, so only
        ' cells mapped to entry 1 take the foreground color.
        colorTable(0) = RGB(255, 255, 255)
        colorTable(1) = patForeColor
        patDC = hDC_Create_WithColorTable(patWidth, patHeight, 1, colorTable, RGB(255, 255, 255))
        hDC_DrawImageDataS_Raster_BitString(patDC, patternStr, patWidth, patHeight, 1, 0, 0, 0, colorTable, 0, RGB(255, 255, 255), False, True)
        patBitmap = hDC_GetHBitMap(patDC)
        retBrush = CreatePatternBrush(patBitmap)
        retDC = patDC
        hBrush_CreatePatternBrush_1bit = retBrush
    End Function
    ''' <summary>
    ''' Builds a DIB section at the passed depth, not always 32. Depths other than 16, 24 or 32 fall
    ''' back to 16. The memory behind dibPointer belongs to the returned bitmap and is valid only
    ''' until it is deleted with DeleteObject.
    ''' </summary>
    Public Function hDIB_Create(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgBitsPerPixel As Integer, ByRef dibPointer As Integer) As Integer
        '   Uses WinAPI function CreateDIBSection to create a 32 bit device independent bitmap to 'DC'.
        '   Returns handle to bitmap and pointer to it's memory area.
        '
        Dim bytesPerScanLine As Integer
        Dim bmpInfo() As Byte
        Dim rbgFlag As Integer
        Dim tempDC As Integer
        Dim bmpHandle As Integer
        Dim bmpPointer As Integer

        '   Validate Parameters
        If (imgBitsPerPixel <> 16) And (imgBitsPerPixel <> 24) And (imgBitsPerPixel <> 32) Then
            imgBitsPerPixel = 16
        End If

        '   Get Array Size for bmpInfo and Array in First Index
        bytesPerScanLine = DIB_GetBytesPerScanLine(imgWidth, imgBitsPerPixel)
        ReDim bmpInfo(0)
        ' 0 tells CreateDIBSection the color table holds RGB values (DIB_RGB_COLORS), not palette
        ' indices.
        rbgFlag = 0

        '   Get CreateDIBSection Parameters; BitmapInfo & TempDC
        DIB_CreateBITMAPINFO(imgWidth, imgHeight, imgBitsPerPixel, bmpInfo, 0, 0)
        ' The header above carries zero DPI; hDIB_Create2 passes real values. This memory DC only
        ' serves as the device for CreateDIBSection and is deleted right after, while the bitmap
        ' outlives it.
        tempDC = CreateCompatibleDC(0)
        bmpHandle = CreateDIBSection_NoUDT(tempDC, bmpInfo(0), rbgFlag, bmpPointer, 0, 0)
        DeleteDC(tempDC)

        '   Pass Back Bitmap Pointer And Return Handle To Bitmap
        dibPointer = bmpPointer
        hDIB_Create = bmpHandle
    End Function
    Public Sub hDC_RotateOntoNewDC_MOD90(ByVal srcDC As Integer, ByVal srcDCwidth As Integer, ByVal srcDCheight As Integer, ByVal rotateValue As Integer, ByRef retDstDC As Integer, ByRef retDstDCwidth As Integer, ByRef retDstDCheight As Integer, ByVal newDCbpp As Integer)
        '   Purpose:
        '       Rotates rectangular bitmap 0, 90, 180 or 270 degrees to a new bitmap
        '       and DC. Returns handle to new DC and stores the rotated width
        '       and height in retDstDCwidth and retDstDCheight. Caller is responsible
        '       for deleting the 'new' DC created by this function.
        '
        '   Parameters:
        '       srcDC: source DC which holds bitmap to be rotated
        '       srcDCwidth: width of bitmap on srcDC
        '       srcDCheight: Height of bitmap on srcDC
        '       rotateValue: amount to rotate bitmap, pass 0, 90, 180 or 270
        '       retDstDC: Returns handle to new DC and rotated bitmap.
        '       retDstDCwidth: returns width of rotated bitmap (swaps if 90/270)
        '       retDstDCheight: returns height of rotated bitmap (swaps if 90/270)
        '       newDCbpp: bits per pixel for newly created bitmap and DC
        '
        Dim tempImage As System.Drawing.Image
        ' retDstDC comes from hDC_Create and sits in its handle table, so release it with
        ' hDC_Destroy. Only the bitmap handle is read from srcDC, so srcDCwidth and srcDCheight
        ' must match that bitmap; they drive both the translation and the output size.
        Dim tempGraphics As System.Drawing.Graphics
        Dim srcBMPhandle As Integer
        Dim srcBMPwidth As Integer
        Dim srcBMPheight As Integer
        Dim srcBMPbpp As Integer
        Dim srcBMPpointer As Integer
        Dim translateX As Integer
        Dim translateY As Integer
        Dim srcImage As System.Drawing.Image

        '   Work out the translate and rotate parameters depending on the 
        '   direction the character is rotated. Also, calculate the size
        '   of the bitmap to create depending on the direction of rotation.
        '   I used a calculator to figure out the relationships and arrived at
        '   the following code. Mod with 360 returns problems on some codes, so
        '   the specific values are hard coded.

        translateX = 0
        translateY = 0
        retDstDCwidth = 0
        retDstDCheight = 0

        ' Only 0/360, 90/-270, 180/-180 and 270/-90 are handled. Any other value leaves both
        ' output sizes at 0, which hDC_Create turns into a 1x1 DC.
        Select Case rotateValue

            Case 0, 360

                retDstDCwidth = srcDCwidth
                retDstDCheight = srcDCheight

            Case 90, -270

                translateX = 0
                translateY = -srcDCheight
                retDstDCwidth = srcDCheight
                retDstDCheight = srcDCwidth

            Case 180, -180

                translateX = -srcDCwidth
                translateY = -srcDCheight
                retDstDCwidth = srcDCwidth
                retDstDCheight = srcDCheight

            Case 270, -90

                translateX = -srcDCwidth
                translateY = 0
                retDstDCwidth = srcDCheight
                retDstDCheight = srcDCwidth

        End Select

        '   Create DC for rotated bitmap (or make unrotated bitmap into
        '   its very own DC so all the bitmaps are accessed through
        '   a common DC mechanism; this simplifies calling code)
        retDstDC = hDC_Create(retDstDCwidth, retDstDCheight, newDCbpp, RGB(255, 255, 255))

        '==================
        '   Use GDI+ to rotate and copy the image

        '   Setup the dest bitmap.
        '
        tempGraphics = GraphicsFromHdc(retDstDC)

        '   Get an image object from the source bitmap handle.
        If 1 = 1 Then
            Call hDC_GetObjectHandles(srcDC, srcBMPhandle, 0, 0, 0, 0)
            srcImage = BitmapFromHbitmap(srcBMPhandle)
        End If

        '   Locate the origin of rotation correctly and then rotate
        '   about the origin.
        '
        If 1 = 1 Then
            tempGraphics.TranslateTransform(translateX, translateY)
            ' With Append the translation runs first and the rotation second. For 90 degrees a
            ' source point (x, y) lands at (h - y, x), so a 100x40 source fills a 40x100
            ' destination exactly. Swapping the two calls or the order flag moves the image off
            ' the bitmap.
            tempGraphics.RotateTransform(rotateValue, Drawing2D.MatrixOrder.Append)
            tempGraphics.DrawImageUnscaled(srcImage, 0, 0)
            srcImage.Dispose()
        End If

        ' Disposing the Graphics releases its hold on retDstDC before other GDI calls use that DC.
        tempGraphics.Dispose()

    End Sub
    ''' <summary>
    ''' Same as hDIB_Create, except the requested DPI goes into the bitmap header.
    ''' </summary>
    Private Function hDIB_Create2(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgBitsPerPixel As Integer, ByRef dibPointer As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer) As Integer
        '   Uses WinAPI function CreateDIBSection to create a 32 bit device independent bitmap to 'DC'.
        '   Returns handle to bitmap and pointer to it's memory area.
        '
        Dim bytesPerScanLine As Integer
        Dim bmpInfo() As Byte
        Dim rbgFlag As Integer
        Dim tempDC As Integer
        Dim bmpHandle As Integer
        Dim bmpPointer As Integer

        '   Validate Parameters
        If (imgBitsPerPixel <> 16) And (imgBitsPerPixel <> 24) And (imgBitsPerPixel <> 32) Then
            imgBitsPerPixel = 16
        End If

        '   Get Array Size for bmpInfo and Array in First Index
        bytesPerScanLine = DIB_GetBytesPerScanLine(imgWidth, imgBitsPerPixel)
        ReDim bmpInfo(0)
        rbgFlag = 0

        '   Get CreateDIBSection Parameters; BitmapInfo & TempDC
        DIB_CreateBITMAPINFO(imgWidth, imgHeight, imgBitsPerPixel, bmpInfo, imgDPIx, imgDPIy)
        tempDC = CreateCompatibleDC(0)
        bmpHandle = CreateDIBSection_NoUDT(tempDC, bmpInfo(0), rbgFlag, bmpPointer, 0, 0)
        DeleteDC(tempDC)

        '   Pass Back Bitmap Pointer And Return Handle To Bitmap
        dibPointer = bmpPointer
        hDIB_Create2 = bmpHandle
    End Function
    Private Sub hDIB_Destroy(ByVal imgDIB As Integer)
        Call DeleteObject(imgDIB)
    End Sub
    Private Function DIB_GetBytesPerScanLine(ByVal imgWidth As Integer, ByVal imgBitsPerPixel As Integer) As Integer
        '   Returns number of bytes used for each scan line of DIB bitmap.
        '   Created for internal module use.
        '
        Dim temp As Double
        Dim result As Integer
        Dim paddingBytes As Integer
        Dim totalBytesPerScanLine As Integer
        Dim isAlignedToDoubleWord As Integer

        '   Calculate number of bits and bytes per scan line
        temp = imgWidth * imgBitsPerPixel
        temp = (temp / 8)
        result = Fix(temp)
        ' A partial byte counts as a whole one. For example, 3 pixels at 4 bpp is 12 bits, 1.5
        ' bytes, rounded up to 2.
        If (temp > result) Then result = result + 1

        '    If the number of bytes is not an even multiple of 4 -- because GDI bitmaps must be --
        '    the system automatically adds enough blank bytes to pad the scanline to a 4-byte boundary.
        '    Therefore, the pointer that returns the address of the bitmap data must be
        '   adjusted to point to the beginning of an actual pixel, not one of these extra, nonexistant bytes.
        '    BUT if you create a DIB with CreateDIBSection, GDI assumes that the bitmap memory block is padded to
        '    the 4-byte boundary unless the bitmap is specified as top-down (use negative heights!)

        If (result Mod 4) <> 0 Then
            paddingBytes = 4 - (result Mod 4)
        Else
            paddingBytes = 0
        End If

        ' Example: 10 pixels at 24 bpp is 30 bytes, padded by 2 to 32. 3 pixels at 16 bpp is 6
        ' bytes, padded to 8.
        totalBytesPerScanLine = paddingBytes + result
        DIB_GetBytesPerScanLine = totalBytesPerScanLine
    End Function
    Public Function hDC_DrawText(ByVal imageDC As Integer, _
    ByVal txtText As String, _
    ByVal txtX As Integer, _
    ByVal txtY As Integer, _
    ByVal txtFontName As String, _
    ByVal fontPointSize As Integer, _
    Optional ByVal fontBold As Boolean = False, _
    Optional ByVal fontItalic As Boolean = False, _
    Optional ByVal fontUnderlined As Boolean = False, _
    Optional ByVal fontStrike As Boolean = False, _
    Optional ByVal txtOrientation As Integer = 0, _
    Optional ByVal txtForeColor As Integer = 0) As Boolean

        Dim fontHandle As Integer
        Dim oldFont As Integer
        Dim weight As Integer

        If fontBold = True Then
            weight = FW_BOLD
        Else
            weight = FW_NORMAL
        End If

        ' LOGFONT face names hold 32 characters including the terminator, so longer names are cut
        ' to 31.
        If Len(txtFontName) > 31 Then txtFontName = Left(txtFontName, 31)

        ' fontPointSize goes to CreateFont as a cell height in logical units, not converted from
        ' points. Escapement and orientation are in tenths of a degree, so txtOrientation 90
        ' becomes 900. The value 1 is DEFAULT_CHARSET.
        fontHandle = CreateFont(fontPointSize, 0, txtOrientation * 10, txtOrientation * 10, weight, fontItalic, fontUnderlined, fontStrike, 1, OUT_DEFAULT_PRECIS, CLIP_DEFAULT_PRECIS, DEFAULT_QUALITY, DEFAULT_PITCH Or DEFAULT_PITCH, txtFontName & vbNullChar)
        oldFont = SelectObject(imageDC, fontHandle)

        SetTextColor(imageDC, txtForeColor)
        ' Transparent background mode leaves the pixels between glyphs untouched.
        SetBkMode(imageDC, TRANSPARENT)
        TextOut(imageDC, txtX, txtY, txtText, Len(txtText))
        ' The previous font is selected back before the new one is deleted, because a font still
        ' selected into a DC must not be deleted.
        SelectObject(imageDC, oldFont)
        DeleteObject(fontHandle)

    End Function

    ''' <summary>
    ''' Copies the inclusive rectangle srcX1..srcX2, srcY1..srcY2 with a single StretchBlt, scaled
    ''' by percentages. Returns True when StretchBlt reports success.
    ''' </summary>
    Public Function hDC_CopySection(ByVal srcDC As Integer, _
                                    ByVal destDC As Integer, _
                                    Optional ByVal srcX1 As Integer = 0, _
                                    Optional ByVal srcY1 As Integer = 0, _
                                    Optional ByVal srcX2 As Integer = -1, _
                                    Optional ByVal srcY2 As Integer = -1, _
                                    Optional ByVal destX As Integer = 0, _
                                    Optional ByVal destY As Integer = 0, _
                                    Optional ByVal HscalePct As Double = 100.0, _
                                    Optional ByVal VscalePct As Double = 100.0, _
                                    Optional ByVal pasteTransparent As Boolean = False) As Boolean

        Dim retStretchBlt As Integer
        Dim blitDestWidth As Integer
        Dim blitDestHeight As Integer
        Dim blitSrcWidth As Integer
        Dim blitSrcHeight As Integer
        Dim tempRasterOp As Integer

        '   Get tempRasterop, if any
        If pasteTransparent = True Then
            Call hDC_SetStretchToGray(destDC, True)
            ' SRCAND leaves the destination unchanged under white source pixels and darkens it
            ' under colored ones, which is how white reads as transparent here.
            tempRasterOp = SRCAND
        Else
            Call hDC_SetStretchToGray(destDC, False)
            tempRasterOp = SRCCOPY
        End If

        '   Validate coordinates
        If (srcX2 = -1) Or (srcY2 = -1) Then
            ' Both ends are reset from the DC size when either one is -1, so a given srcX2 is
            ' discarded if srcY2 is -1. Reversed ends are swapped below.
            Call hDC_GetDimensions(srcDC, blitSrcWidth, blitSrcHeight)
            srcX2 = blitSrcWidth - 1
            srcY2 = blitSrcHeight - 1
        End If
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)
        blitSrcWidth = (srcX2 - srcX1) + 1
        blitSrcHeight = (srcY2 - srcY1) + 1

        '   Compute width
        blitDestWidth = Fix((blitSrcWidth * HscalePct) / 100.0)
        ' Both sizes are truncated. 201 pixels at 50% give 100, and a 1-pixel section below 100%
        ' gives 0.
        blitDestHeight = Fix((blitSrcHeight * VscalePct) / 100.0)

        '   Perform stretchBlt call
        retStretchBlt = StretchBlt(destDC, _
        destX, _
        destY, _
        blitDestWidth, _
        blitDestHeight, _
        srcDC, _
        srcX1, _
        srcY1, _
        blitSrcWidth, _
        blitSrcHeight, _
        tempRasterOp)

        hDC_CopySection = retStretchBlt <> 0

    End Function
    Public Function hDC_CopySection_InTiles_SUBT(ByVal srcDC As Integer, _
                                            ByVal destDC As Integer, _
                                            Optional ByVal srcX1 As Integer = 0, _
                                            Optional ByVal srcY1 As Integer = 0, _
                                            Optional ByVal srcX2 As Integer = -1, _
                                            Optional ByVal srcY2 As Integer = -1, _
                                            Optional ByVal destX As Integer = 0, _
                                            Optional ByVal destY As Integer = 0, _
                                            Optional ByVal destWidth As Integer = -1, _
                                            Optional ByVal destHeight As Integer = -1) As Boolean
        Dim destX2 As Integer
        Dim destY2 As Integer
        Dim blitSrcHeight As Integer
        Dim blitSrcWidth As Integer

        '   Validate coordinates
        If (srcX2 = -1) Or (srcY2 = -1) Then
            Call hDC_GetDimensions(srcDC, blitSrcWidth, blitSrcHeight)
            srcX2 = blitSrcWidth - 1
            srcY2 = blitSrcHeight - 1
        Else
            blitSrcWidth = (srcX2 - srcX1) + 1
            blitSrcHeight = (srcY2 - srcY1) + 1
        End If
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)

        If (destWidth = -1) Or (destHeight = -1) Then
            destWidth = blitSrcWidth
            destHeight = blitSrcHeight
            destX2 = destWidth - 1
            destY2 = destHeight - 1
        Else
            destX2 = (destX + destWidth) - 1
            destY2 = (destY + destHeight) - 1
        End If

    End Function
    ''' <summary>
    ''' Loads an image file into a new 32 bpp DC from hDC_Create, which the caller frees with
    ''' hDC_Destroy. An empty name returns False with every output zeroed. A missing or unreadable
    ''' file raises the FileStream exception; a file that isn't an image returns False.
    ''' </summary>
    Public Function hDC_CreateFromImageFile(ByVal imgFileName As String, ByRef retDC As Integer, ByRef retDCwidth As Integer, ByRef retDCheight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer) As Boolean

        Dim cnt As Integer
        Dim fBuffer() As Byte
        Dim imgStream As System.IO.MemoryStream
        Dim imgFile As System.IO.FileStream
        Dim inImage As System.Drawing.Image
        Dim outImage As System.Drawing.Bitmap
        Dim outGraphics As System.Drawing.Graphics

        If imgFileName = "" Then
            retDC = 0
            retDCwidth = 0
            retDCheight = 0
            retDPIx = 0
            retDPIy = 0
            hDC_CreateFromImageFile = False
            Exit Function
        End If

        imgFile = New System.IO.FileStream(imgFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
        ' The whole file is copied into memory in 32000-byte chunks so the file can be closed
        ' before decoding. A length beyond the Integer range fails in CInt.
        imgStream = New System.IO.MemoryStream(CInt(imgFile.Length))
        cnt = 32000
        ReDim fBuffer(cnt - 1)
        Do
            cnt = imgFile.Read(fBuffer, 0, cnt)
            If cnt = 0 Then Exit Do
            imgStream.Write(fBuffer, 0, cnt)
        Loop
        imgStream.Position = 0
        imgFile.Close()

        On Error GoTo notAnImage
        inImage = System.Drawing.Image.FromStream(imgStream)

        outImage = New System.Drawing.Bitmap(inImage, inImage.Width, inImage.Height)
        outGraphics = System.Drawing.Graphics.FromImage(outImage)

        retDC = hDC_Create(inImage.Width, inImage.Height, 32, RGB(255, 255, 255))
        retDCwidth = inImage.Width
        retDCheight = inImage.Height
        ' The resolutions are Single values converted to Integer, so 71.99 becomes 72.
        retDPIx = inImage.HorizontalResolution
        retDPIy = inImage.VerticalResolution

        '   NOTE: Make sure pbprinter.DC stays CREATED!!!!!!!!
        outGraphics = GraphicsFromHdc(retDC)
        ' This Graphics draws onto retDC, so retDC must stay alive until outGraphics is disposed.
        outGraphics.DrawImageUnscaled(outImage, 0, 0)

        outImage.Dispose()
        inImage.Dispose()
        imgStream.Close()
        outGraphics.Dispose()
        imgStream.Dispose()
        imgFile.Dispose()
        hDC_CreateFromImageFile = True
        Exit Function
notAnImage:
    End Function
    ''' <summary>
    ''' Copies an inclusive source rectangle to destX, destY, scaled to destWidth x destHeight, in
    ''' blocks of at most 1000x1000 source pixels. If either dest size is -1, both take the source
    ''' size, giving a 1:1 copy. A transparentColor other than -1 sends every tile through
    ''' TransparentBlt instead of StretchBlt. rasterOp is used only when pasteTransparent is True.
    ''' </summary>
    Public Function hDC_CopySection_InTiles(ByVal srcDC As Integer, _
                                        ByVal destDC As Integer, _
                                        Optional ByVal srcX1 As Integer = 0, _
                                        Optional ByVal srcY1 As Integer = 0, _
                                        Optional ByVal srcX2 As Integer = -1, _
                                        Optional ByVal srcY2 As Integer = -1, _
                                        Optional ByVal destX As Integer = 0, _
                                        Optional ByVal destY As Integer = 0, _
                                        Optional ByVal destWidth As Integer = -1, _
                                        Optional ByVal destHeight As Integer = -1, _
                                        Optional ByVal pasteTransparent As Boolean = False, _
                                        Optional ByVal pasteAntiAlias As Boolean = False, _
                                        Optional ByVal rasterOp As Integer = 8913094, _
                                        Optional ByVal transparentColor As Integer = -1) As Boolean

        Dim endX As Integer
        Dim endY As Integer
        Dim tileDestY As Integer
        Dim tileDestY2 As Integer
        Dim tileDestX As Integer
        Dim tileDestX2 As Integer
        Dim tileSrcY As Integer
        Dim tileSrcY2 As Integer
        Dim tileSrcX As Integer
        Dim tileSrcX2 As Integer
        Dim tileDestH As Integer
        Dim tileDestW As Integer
        Dim tileSrcW As Integer
        Dim tileSrcH As Integer
        Dim blitResult As Boolean
        Dim retStretchBlt As Integer
        Dim titeRopFlag As Integer
        Dim blitSrcHeight As Integer
        Dim blitSrcWidth As Integer
        Dim scaleRatioW As Double
        Dim scaleRatioH As Double

        '   Setup Stretch Mode
        Call hDC_SetStretchToGray(destDC, pasteAntiAlias)

        '   Get tempRasterop, if any
        If pasteTransparent = True Then
            titeRopFlag = rasterOp
        Else
            titeRopFlag = SRCCOPY ' Default is to copy matching rectangle to destination
        End If

        '   Validate coordinates
        If (srcX2 = -1) Or (srcY2 = -1) Then
            Call hDC_GetDimensions(srcDC, blitSrcWidth, blitSrcHeight)
            ' When srcX2 or srcY2 is -1, the size is the whole DC even if srcX1 or srcY1 is not
            ' zero, so the scale ratios are based on the full source.
            srcX2 = blitSrcWidth - 1
            srcY2 = blitSrcHeight - 1
        Else
            blitSrcWidth = (srcX2 - srcX1) + 1
            blitSrcHeight = (srcY2 - srcY1) + 1
        End If
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)

        If (destWidth = -1) Or (destHeight = -1) Then
            destWidth = blitSrcWidth
            destHeight = blitSrcHeight
            endX = destWidth - 1
            endY = destHeight - 1
        Else
            endX = (destX + destWidth) - 1
            endY = (destY + destHeight) - 1
        End If

        '   Setup source and destination region sizes
        If (blitSrcWidth <= 0) Or (blitSrcHeight <= 0) Then
            ' The sizes above are taken before the ends are swapped. Reversed coordinates
            ' therefore give a non-positive size and fall back to a 1:1 scale.
            scaleRatioW = 1.0
            scaleRatioH = 1.0
        Else
            scaleRatioW = destWidth / blitSrcWidth
            scaleRatioH = destHeight / blitSrcHeight
        End If

        tileDestY = destY
        tileSrcY = srcY1
        Do
            ' A band is a full 1000 rows unless 1000 or fewer remain. With srcY1 = 0 and srcY2 =
            ' 2499 the bands are 1000, 1000 and 500 rows.
            If (tileSrcY + 1000) > srcY2 Then
                tileSrcH = (srcY2 - tileSrcY) + 1
            Else
                tileSrcH = 1000
            End If
            ' Each tile is truncated on its own, so losses add up. Scaling 3000 source rows to
            ' 1000 gives three bands of 333 rows each, leaving the last destination row unfilled.
            ' The cursors advance by the truncated sizes, so tiles abut with no gaps between them.
            tileDestH = Fix(tileSrcH * scaleRatioH)

            tileDestX = destX
            tileSrcX = srcX1
            Do
                If (tileSrcX + 1000) > srcX2 Then
                    tileSrcW = (srcX2 - tileSrcX) + 1
                Else
                    tileSrcW = 1000
                End If
                tileDestW = Fix(tileSrcW * scaleRatioW)

                '   Copy the tile
                If transparentColor = -1 Then
                    retStretchBlt = StretchBlt(destDC, _
                    tileDestX, _
                    tileDestY, _
                    tileDestW, _
                    tileDestH, _
                    srcDC, _
                    tileSrcX, _
                    tileSrcY, _
                    tileSrcW, _
                    tileSrcH, _
                    titeRopFlag)
                Else
                    Call TransparentBlt(destDC, _
                    tileDestX, _
                    tileDestY, _
                    tileDestW, _
                    tileDestH, _
                    srcDC, _
                    tileSrcX, _
                    tileSrcY, _
                    tileSrcW, _
                    tileSrcH, _
                    transparentColor)
                End If

                '   Inc LHS for next iteration
                tileSrcX = (tileSrcX + tileSrcW)
                tileDestX = tileDestX + tileDestW
            Loop While tileSrcX <= srcX2

            '   Inc Y Cursors
            tileSrcY = tileSrcY + tileSrcH
            tileDestY = tileDestY + tileDestH
        Loop While tileSrcY <= srcY2

        '   Figure out return result
        hDC_CopySection_InTiles = retStretchBlt <> 0
    End Function
    ''' <summary>
    ''' Same tiling as hDC_CopySection_InTiles, but every tile goes through TransparentBlt with
    ''' transparentColor, which defaults to 0. pasteTransparent is not read.
    ''' </summary>
    Public Function hDC_CopySection_InTiles_Transparent(ByVal srcDC As Integer, _
                                                        ByVal destDC As Integer, _
                                                        Optional ByVal srcX1 As Integer = 0, _
                                                        Optional ByVal srcY1 As Integer = 0, _
                                                        Optional ByVal srcX2 As Integer = -1, _
                                                        Optional ByVal srcY2 As Integer = -1, _
                                                        Optional ByVal destX As Integer = 0, _
                                                        Optional ByVal destY As Integer = 0, _
                                                        Optional ByVal destWidth As Integer = -1, _
                                                        Optional ByVal destHeight As Integer = -1, _
                                                        Optional ByVal pasteTransparent As Boolean = False, _
                                                        Optional ByVal pasteAntiAlias As Boolean = False, _
                                                        Optional ByVal transparentColor As Integer = 0) As Boolean

        Dim endX As Integer
        Dim endY As Integer
        Dim tileDestY As Integer
        Dim tileDestY2 As Integer
        Dim tileDestX As Integer
        Dim tileDestX2 As Integer
        Dim tileSrcY As Integer
        Dim tileSrcY2 As Integer
        Dim tileSrcX As Integer
        Dim tileSrcX2 As Integer
        Dim tileDestH As Integer
        Dim tileDestW As Integer
        Dim tileSrcW As Integer
        Dim tileSrcH As Integer
        Dim blitResult As Boolean
        Dim retStretchBlt As Integer
        Dim titeRopFlag As Integer
        Dim blitSrcHeight As Integer
        Dim blitSrcWidth As Integer
        Dim scaleRatioW As Double
        Dim scaleRatioH As Double

        '   Setup Stretch Mode
        Call hDC_SetStretchToGray(destDC, pasteAntiAlias)

        titeRopFlag = SRCCOPY ' Default is to copy matching rectangle to destination

        '   Validate coordinates
        If (srcX2 = -1) Or (srcY2 = -1) Then
            Call hDC_GetDimensions(srcDC, blitSrcWidth, blitSrcHeight)
            srcX2 = blitSrcWidth - 1
            srcY2 = blitSrcHeight - 1
        Else
            blitSrcWidth = (srcX2 - srcX1) + 1
            blitSrcHeight = (srcY2 - srcY1) + 1
        End If
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)

        If (destWidth = -1) Or (destHeight = -1) Then
            destWidth = blitSrcWidth
            destHeight = blitSrcHeight
            endX = destWidth - 1
            endY = destHeight - 1
        Else
            endX = (destX + destWidth) - 1
            endY = (destY + destHeight) - 1
        End If

        '   Setup source and destination region sizes
        If (blitSrcWidth <= 0) Or (blitSrcHeight <= 0) Then
            scaleRatioW = 1.0
            scaleRatioH = 1.0
        Else
            scaleRatioW = destWidth / blitSrcWidth
            scaleRatioH = destHeight / blitSrcHeight
        End If

        tileDestY = destY
        tileSrcY = srcY1
        Do
            If (tileSrcY + 1000) > srcY2 Then
                tileSrcH = (srcY2 - tileSrcY) + 1
            Else
                tileSrcH = 1000
            End If
            tileDestH = Fix(tileSrcH * scaleRatioH)

            tileDestX = destX
            tileSrcX = srcX1
            Do
                If (tileSrcX + 1000) > srcX2 Then
                    tileSrcW = (srcX2 - tileSrcX) + 1
                Else
                    tileSrcW = 1000
                End If
                tileDestW = Fix(tileSrcW * scaleRatioW)

                '   Copy the tile
                Call TransparentBlt(destDC, _
                tileDestX, _
                tileDestY, _
                tileDestW, _
                tileDestH, _
                srcDC, _
                tileSrcX, _
                tileSrcY, _
                tileSrcW, _
                tileSrcH, _
                transparentColor)

                '   Inc LHS for next iteration
                tileSrcX = (tileSrcX + tileSrcW)
                tileDestX = tileDestX + tileDestW
            Loop While tileSrcX <= srcX2

            '   Inc Y Cursors
            tileSrcY = tileSrcY + tileSrcH
            tileDestY = tileDestY + tileDestH
        Loop While tileSrcY <= srcY2

        '   Figure out return result
        hDC_CopySection_InTiles_Transparent = retStretchBlt <> 0
    End Function
    ''' <summary>
    ''' Same tiling as hDC_CopySection_InTiles, always using StretchBlt with the chosen raster
    ''' operation.
    ''' </summary>
    Private Function hDC_CopySection_InTiles_PRV(ByVal srcDC As Integer, _
                                            ByVal destDC As Integer, _
                                            Optional ByVal srcX1 As Integer = 0, _
                                            Optional ByVal srcY1 As Integer = 0, _
                                            Optional ByVal srcX2 As Integer = -1, _
                                            Optional ByVal srcY2 As Integer = -1, _
                                            Optional ByVal destX As Integer = 0, _
                                            Optional ByVal destY As Integer = 0, _
                                            Optional ByVal destWidth As Integer = -1, _
                                            Optional ByVal destHeight As Integer = -1, _
                                            Optional ByVal pasteTransparent As Boolean = False, _
                                            Optional ByVal pasteAntiAlias As Boolean = False, _
                                            Optional ByVal rasterOp As Integer = 8913094) As Boolean
        Dim endX As Integer
        Dim endY As Integer
        Dim tileDestY As Integer
        Dim tileDestY2 As Integer
        Dim tileDestX As Integer
        Dim tileDestX2 As Integer
        Dim tileSrcY As Integer
        Dim tileSrcY2 As Integer
        Dim tileSrcX As Integer
        Dim tileSrcX2 As Integer
        Dim tileDestH As Integer
        Dim tileDestW As Integer
        Dim tileSrcW As Integer
        Dim tileSrcH As Integer
        Dim blitResult As Boolean
        Dim retStretchBlt As Integer
        Dim titeRopFlag As Integer
        Dim blitSrcHeight As Integer
        Dim blitSrcWidth As Integer

        '   Setup Stretch Mode
        Call hDC_SetStretchToGray(destDC, pasteAntiAlias)

        '   Get tempRasterop, if any
        If pasteTransparent = True Then
            titeRopFlag = rasterOp
        Else
            titeRopFlag = SRCCOPY ' Default is to copy matching rectangle to destination
        End If

        '   Validate coordinates
        If (srcX2 = -1) Or (srcY2 = -1) Then
            Call hDC_GetDimensions(srcDC, blitSrcWidth, blitSrcHeight)
            srcX2 = blitSrcWidth - 1
            srcY2 = blitSrcHeight - 1
        Else
            blitSrcWidth = (srcX2 - srcX1) + 1
            blitSrcHeight = (srcY2 - srcY1) + 1
        End If
        Call hDC_SetLowHigh_Long(srcX1, srcX2)
        Call hDC_SetLowHigh_Long(srcY1, srcY2)

        If (destWidth = -1) Or (destHeight = -1) Then
            destWidth = blitSrcWidth
            destHeight = blitSrcHeight
            endX = destWidth - 1
            endY = destHeight - 1
        Else
            endX = (destX + destWidth) - 1
            endY = (destY + destHeight) - 1
        End If

        '   Setup source and destination region sizes
        Dim scaleRatioW As Double
        Dim scaleRatioH As Double
        ' The ratios divide by the source size with no check, so the source must be at least 1x1.
        scaleRatioW = destWidth / blitSrcWidth
        scaleRatioH = destHeight / blitSrcHeight

        tileDestY = destY
        tileSrcY = srcY1
        Do
            If (tileSrcY + 1000) > srcY2 Then
                tileSrcH = (srcY2 - tileSrcY) + 1
            Else
                tileSrcH = 1000
            End If
            tileDestH = Fix(tileSrcH * scaleRatioH)

            tileDestX = destX
            tileSrcX = srcX1
            Do
                If (tileSrcX + 1000) > srcX2 Then
                    tileSrcW = (srcX2 - tileSrcX) + 1
                Else
                    tileSrcW = 1000
                End If
                tileDestW = Fix(tileSrcW * scaleRatioW)

                '   Copy the tile
                retStretchBlt = StretchBlt(destDC, _
                tileDestX, _
                tileDestY, _
                tileDestW, _
                tileDestH, _
                srcDC, _
                tileSrcX, _
                tileSrcY, _
                tileSrcW, _
                tileSrcH, _
                titeRopFlag)

                '   Inc LHS for next iteration
                tileSrcX = (tileSrcX + tileSrcW)
                tileDestX = tileDestX + tileDestW
            Loop While tileSrcX <= srcX2

            '   Inc Y cursors
            tileSrcY = tileSrcY + tileSrcH
            tileDestY = tileDestY + tileDestH
        Loop While tileSrcY <= srcY2

        '   Figure out return result
        hDC_CopySection_InTiles_PRV = retStretchBlt <> 0
    End Function
    Private Function Convert_Deg2Rad(ByVal numDegrees As Double) As Double
        Dim t As Double
        ' 180 degrees gives pi, and 90 gives pi / 2.
        t = (numDegrees * 3.14159265358979) / 180.0#
        Convert_Deg2Rad = t
    End Function
    Public Function Display_GetInfo(ByRef dispW As Integer, ByRef dispH As Integer, ByRef dpiX As Integer, ByRef dpiY As Integer, ByRef dispBitDepth As Integer) As Integer
        Dim dispDC As Integer

        ' GetDC(0) gives the screen DC, which must be handed back with ReleaseDC. Every value is
        ' read before that release.
        dispDC = GetDC(0)
        dpiY = GetDeviceCaps(dispDC, LOGPIXELSY)
        dpiX = GetDeviceCaps(dispDC, LOGPIXELSX)
        dispW = GetDeviceCaps(dispDC, HORZRES)
        dispH = GetDeviceCaps(dispDC, VERTRES)
        dispBitDepth = GetDeviceCaps(dispDC, BITSPIXEL)
        Dim colorBits As Integer
        colorBits = GetDeviceCaps(dispDC, COLORRES)
        Call ReleaseDC(0, dispDC)
    End Function
    Public Function hDC_Clear(ByVal imgDC As Integer, ByVal imgFillColor As Integer) As Boolean
        Dim imgW As Integer
        Dim imgH As Integer
        Dim rectBrush As Integer
        Dim tempRect() As Byte

        If imgDC = 0 Then
            hDC_Clear = False
            Exit Function
        End If

        '   Get useful Dimensions
        Call hDC_GetDimensions(imgDC, imgW, imgH)

        '   Setup RECT UDT
        ReDim tempRect(0)
        Call UDT_InitRECT(tempRect)
        ' FillRect excludes the right and bottom edges, so the rectangle (0, 0, imgW, imgH) covers
        ' every pixel of the bitmap.
        Call UDT_SetRECT(tempRect, 0, 0, imgW, imgH)

        '   Setup Fill Brush
        rectBrush = CreateSolidBrush(imgFillColor)

        '   Fill RECT using FillRect
        Call FillRect_NoUDT(imgDC, tempRect(0), rectBrush)
        ' The brush is created for each call and deleted once the fill is done.
        Call DeleteObject(rectBrush)

        hDC_Clear = True
    End Function
    ''' <summary>
    ''' Creates a memory DC holding a new DIB cleared to imgBackColor. Widths or heights of 0 become
    ''' 1, and unsupported depths become 16.
    ''' </summary>
    Public Function hDC_Create(ByVal imgW As Integer, ByVal imgH As Integer, ByVal imgBPP As Integer, ByVal imgBackColor As Integer) As Integer

        Dim tempMemDC As Integer
        Dim retDC As Integer
        Dim dibPointer As Integer
        Dim dibHandle As Integer
        Dim oldBMP As Integer
        Dim tempIndex As Integer

        If (imgBPP <> 16) And (imgBPP <> 24) And (imgBPP <> 32) Then imgBPP = 16
        If imgW = 0 Then imgW = 1
        If imgH = 0 Then imgH = 1

        tempMemDC = CreateCompatibleDC(0)
        dibHandle = hDIB_Create(imgW, imgH, imgBPP, dibPointer)
        ' The displaced default bitmap is stored in the table so hDC_Destroy can select it back,
        ' since the DIB cannot be freed while selected.
        oldBMP = SelectObject(tempMemDC, dibHandle)
        Call hDC_Clear(tempMemDC, imgBackColor)

        '   Store Default Windows Settings So hDC_StretchColorToGray Can Be Called Freely.
        Call hDC_SetStretchToGray(tempMemDC, True)

        '   Return
        retDC = tempMemDC

        '   Store Global References To All Bitmaps Loaded Into Memory
        Dim i As Integer
        ' The DC takes the first free slot. If no slot is free, the DC is still returned but
        ' nothing is recorded.
        For i = 0 To hDC_MaxHandles
            If hDC_LoadedHandles(i).hdc = 0 Then
                hDC_LoadedHandles(i).hdc = tempMemDC
                hDC_LoadedHandles(i).currFON = 0
                hDC_LoadedHandles(i).oldFon = 0
                hDC_LoadedHandles(i).oldBMP = oldBMP
                hDC_LoadedHandles(i).currBMP = dibHandle
                hDC_LoadedHandles(i).currPtr = dibPointer
                hDC_LoadedHandles(i).currBPP = imgBPP

                Exit For
            End If
        Next

        hDC_Create = retDC
    End Function
    ''' <summary>
    ''' Same as hDC_Create, except the DPI is written into the bitmap header.
    ''' </summary>
    Public Function hDC_Create2(ByVal imgW As Integer, ByVal imgH As Integer, ByVal imgBPP As Integer, ByVal imgBackColor As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer) As Integer
        Dim tempMemDC As Integer
        Dim retDC As Integer
        Dim dibPointer As Integer
        Dim dibHandle As Integer
        Dim oldBMP As Integer
        Dim tempIndex As Integer

        If (imgBPP <> 16) And (imgBPP <> 24) And (imgBPP <> 32) Then imgBPP = 16
        If imgW = 0 Then imgW = 1
        If imgH = 0 Then imgH = 1

        tempMemDC = CreateCompatibleDC(0)
        dibHandle = hDIB_Create2(imgW, imgH, imgBPP, dibPointer, imgDPIx, imgDPIy)
        oldBMP = SelectObject(tempMemDC, dibHandle)
        Call hDC_Clear(tempMemDC, imgBackColor)

        '   Store Default Windows Settings So hDC_StretchColorToGray Can Be Called Freely.
        Call hDC_SetStretchToGray(tempMemDC, True)

        '   Return
        retDC = tempMemDC

        '   Store Global References To All Bitmaps Loaded Into Memory
        Dim i As Integer
        For i = 0 To hDC_MaxHandles
            If hDC_LoadedHandles(i).hdc = 0 Then
                hDC_LoadedHandles(i).hdc = tempMemDC
                hDC_LoadedHandles(i).currFON = 0
                hDC_LoadedHandles(i).oldFon = 0
                hDC_LoadedHandles(i).oldBMP = oldBMP
                hDC_LoadedHandles(i).currBMP = dibHandle
                hDC_LoadedHandles(i).currPtr = dibPointer
                hDC_LoadedHandles(i).currBPP = imgBPP

                Exit For
            End If
        Next

        hDC_Create2 = retDC
    End Function
    Public Sub Image_ScaleSizeAndResolution(ByVal inpWidth As Integer, ByVal inpHeight As Integer, ByVal inpDPIx As Integer, ByVal inpDPIy As Integer, ByVal outMaxPixels As Integer, ByRef outWidth As Integer, ByRef outHeight As Integer, ByRef outDPIx As Integer, ByRef outDPIy As Integer)
        '   Purpose:
        '       Caculates output width/height that is always less than Max pixels
        '       given input dimentions and maximum. Also scales resolution the same way
        '       so input physical dimentions remain the same as output.

        outDPIx = inpDPIx
        outDPIy = inpDPIy

        ' Example: 2480x3508 pixels at 300 dpi is about 8.7 million pixels. With outMaxPixels at
        ' 4,000,000, one halving gives 150 dpi and 1240x1754, about 2.2 million. Both DPIs halve
        ' together, so the aspect ratio holds. inpDPIx and inpDPIy must not be 0.
        While ((inpWidth * outDPIx) / inpDPIx) * ((inpHeight * outDPIy) / inpDPIy) > outMaxPixels
            ' Integer division makes later steps uneven: 300 goes to 150, 75, 37, 18. Once a DPI
            ' reaches 0 the product is 0, so the loop stops for any outMaxPixels of 0 or more.
            outDPIx = outDPIx \ 2
            outDPIy = outDPIy \ 2
        End While

        outWidth = CInt(inpWidth * (outDPIx / inpDPIx))
        outHeight = CInt(inpHeight * (outDPIy / inpDPIy))

    End Sub
    Public Function hDC_Destroy(ByVal theDC As Integer) As Boolean
        '   Purpose:
        '       Destroy DC (after selecting old bitmap into it). Removes bitmap
        '       from DC and deletes it, then deletes DC and clears internal references
        Dim result As Boolean
        Dim tempReturn As Integer
        Dim oldBMP As Integer
        Dim index As Integer
        Dim oldFON As Integer
        Dim oldPAL As Integer
        Dim tempIndex As Integer

        ' A zero handle counts as already destroyed. Every path returns True, including when theDC
        ' was not in the table.
        If theDC = 0 Then
            hDC_Destroy = True
            Exit Function
        End If

        result = False

        '   Erase 
        For index = 0 To hDC_MaxHandles
            If hDC_LoadedHandles(index).hdc = theDC Then
                If hDC_LoadedHandles(index).oldBMP <> 0 Then
                    oldBMP = hDC_LoadedHandles(index).oldBMP
                    oldFON = hDC_LoadedHandles(index).oldFon
                    oldPAL = hDC_LoadedHandles(index).oldPal
                Else
                    '   Else, must have already been cleaned up
                    '   (for example, by calling function)

                End If

                '   Clear Handle From Our Data
                hDC_LoadedHandles(index).hdc = 0
                hDC_LoadedHandles(index).oldPal = 0
                hDC_LoadedHandles(index).currPAL = 0
                hDC_LoadedHandles(index).oldBMP = 0
                hDC_LoadedHandles(index).currBMP = 0
                hDC_LoadedHandles(index).oldFon = 0
                hDC_LoadedHandles(index).currFON = 0

                result = True
                Exit For
            End If
        Next

        '   if old palette, put it back
        If (oldPAL <> 0) Or (result = False) Then
            tempIndex = SelectPalette(theDC, oldPAL, 0)
            Call DeleteObject(tempIndex)
        End If

        '   If old bitmap found, put it back
        '   Also, set selection to old bitmap even if old one not found (if out of memory condition
        '   occured, for example). Stuff returned by windows gets deleted. 
        If (oldBMP <> 0) Or (result = False) Then
            ' SelectObject returns the bitmap currently selected, normally the DIB that hDC_Create
            ' put there, so deleting that return value frees it. A bitmap still selected into a DC
            ' cannot be freed, so this must come before DeleteDC.
            tempReturn = SelectObject(theDC, oldBMP)
            Call DeleteObject(tempReturn)
        End If

        '   Also, if old font found, put it back. This is important
        '   because you clear out the current font below, invalidating it
        If (oldFON <> 0) Or (result = False) Then
            tempIndex = SelectObject(theDC, oldFON)
            Call DeleteObject(tempIndex)
        End If

        ' DeleteDC comes last, after the bitmap, font and palette have been swapped back.
        Call DeleteDC(theDC)
        hDC_Destroy = True
    End Function
    Public Sub hDC_SetPixel(ByVal imageDC As Integer, ByVal pxlX As Integer, ByVal pxlY As Integer, ByVal pxlColor As Integer)
        Dim result As Integer
        result = SetPixelV(imageDC, pxlX, pxlY, pxlColor)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Returns the colour of one pixel as RGB() packs it, or -1 outside the DC.
    ''' </summary>
    Public Function hDC_GetPixel(ByVal imageDC As Integer, ByVal pxlX As Integer, ByVal pxlY As Integer) As Integer
        hDC_GetPixel = GetPixel(imageDC, pxlX, pxlY)
    End Function
    Public Function ImageFile_GetFileProps(ByVal imgFileName As String, ByRef imgFileModDate As String, ByRef imgFileModTime As String, ByRef imgFileAttribs As String) As Boolean

        Dim tempBuff As String
        Dim tempPos As Integer
        Dim tempAttrib As String
        Dim tempAttribNum As Integer
        Dim tempDate As String
        Dim tempTime As String

        ' A name Dir cannot find returns False with all three outputs empty.
        If ImageFile_FileExists(imgFileName) = False Then
            imgFileModDate = ""
            imgFileModTime = ""
            imgFileAttribs = ""
            ImageFile_GetFileProps = False
            Exit Function
        End If

        ' The Date is turned into text in the current culture's format, and everything before the
        ' first space is taken as the date. At exactly midnight VB omits the time part, so
        ' imgFileModTime comes back empty.
        tempBuff = FileDateTime(imgFileName)

        '   extract the date time to seperate vars
        '   and convert to something we can use
        tempPos = InStr(tempBuff, " ")
        If tempPos > 0 Then
            tempDate = Left(tempBuff, tempPos - 1)
            tempTime = Mid(tempBuff, tempPos + 1)
        Else
            tempDate = tempBuff
            tempTime = ""
        End If

        '   Get File Attrib and Convert to String
        tempAttribNum = GetAttr(imgFileName)
        tempAttrib = ""
        ' Letters are appended in the fixed order A, R, S, H, D, so a read-only file with the
        ' archive bit gives "AR".
        If (tempAttribNum And vbArchive) = vbArchive Then tempAttrib = tempAttrib & "A"
        If (tempAttribNum And vbReadOnly) = vbReadOnly Then tempAttrib = tempAttrib & "R"
        If (tempAttribNum And vbSystem) = vbSystem Then tempAttrib = tempAttrib & "S"
        If (tempAttribNum And vbHidden) = vbHidden Then tempAttrib = tempAttrib & "H"
        If (tempAttribNum And vbDirectory) = vbDirectory Then tempAttrib = tempAttrib & "D"
        imgFileModDate = tempDate
        imgFileModTime = tempTime
        imgFileAttribs = tempAttrib

        ImageFile_GetFileProps = True
    End Function
    Private Function ImageFile_FileExists(ByVal imageFileName As String) As Boolean
        Dim tempName As String

        tempName = ""
        ' Errors from Dir, such as an invalid path, are swallowed, and the name then reports as
        ' missing.
        On Error Resume Next
        If Trim(imageFileName) <> "" Then
            ' The read-only, hidden, system and archive flags let such files count as existing,
            ' while directories are not matched. Calling Dir with a name starts a new search,
            ' which resets any Dir loop the caller had running.
            tempName = Dir(imageFileName, vbReadOnly + vbHidden + vbSystem + vbArchive)
        End If
        On Error GoTo 0

        ImageFile_FileExists = (Len((tempName)) > 0)
    End Function
    Public Function Coordinate_Translate(ByVal inpVal As Integer, ByVal inpMin As Integer, ByVal inpMax As Integer, ByVal outMin As Integer, ByVal outMax As Integer) As Integer
        '   Purpose:
        '       Given an input number, min and max value for input range, min and max
        '       value for output range, return the value in the output range that is
        '       equivelent to the distance from inpmin to inpmax/outmin to outmax. The
        '       result is converted to a 32 bit integer.

        Dim result As Integer
        Dim inpOffset As Integer
        Dim inpPercent As Double
        Dim outPercent As Double
        Dim outValue As Double
        Dim retValue As Double

        '   Shift inputs so inpMin starts at zero
        inpOffset = inpMin * -1
        ' Example: inpMin 0, inpMax 100, inpVal 99, outMin 0, outMax 500. inpMax drops to 99, 99 /
        ' 99 = 1.0, and the result is 500. The input maximum is treated as exclusive, so inpMax -
        ' 1 maps to outMax.
        inpMin = inpMin + inpOffset
        inpMax = inpMax + inpOffset
        inpVal = inpVal + inpOffset

        '   Convert inpVal to a percentage of the input range
        retValue = 0
        inpPercent = 0
        ' A reversed input range, with inpMin above inpMax, is measured downward from inpMin - 1.
        If inpMin > inpMax Then
            inpMin = inpMin - 1
            inpPercent = (inpMin - inpVal) / (inpMin - inpMax)
        Else
            inpMax = inpMax - 1
            inpPercent = inpVal / (inpMax - inpMin)
        End If

        '   Apply the input percentage as a percentage of the output range
        outPercent = 0
        outValue = 0
        If outMin > outMax Then
            outPercent = inpPercent * (outMax - outMin)
            outValue = outPercent
            outValue = (outMin + outValue)
        Else
            outPercent = inpPercent * (outMax - outMin)
            outValue = outPercent + outMin
        End If

        retValue = outValue
        ' CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
        Coordinate_Translate = CInt(retValue)

    End Function

End Module
