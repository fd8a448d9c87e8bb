Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports System.IO
Imports System.Drawing.Color
Imports System.Drawing.Bitmap


Partial Friend Class clsConvert_AFP2DC


    'Basic Image Model - Related Functions and Methods
    'Common to use of image data in environments such as the Internet and laser printers.

    Public Function AFP2DC_DrawBIM(ByVal afpFileNumber As Integer, ByRef afpFileOffset As Long, ByVal afpFileSize As Long, ByRef retImgDC As Integer, ByRef retImgDCwidth As Integer, ByRef retImgDCheight As Integer, ByRef retImgDCdpiX As Integer, ByRef retImgDCdpiY As Integer, ByRef retImgXpos As Integer, ByRef retImgYpos As Integer, ByRef retAreaXrot As Integer, ByRef bimNumBytesRead As Integer, ByRef colorToMakeTransparent As Integer) As Boolean

        ' Reads a BIM image object at afpFileOffset and renders it in stages. Each tile's bands
        ' are drawn into tempImgDC and merged into imgDataDC. Each tile is then placed into
        ' cellDC. cellDC is rotated and finally mapped into imgDC, which is sized from the
        ' object's area. The result comes back through the ByRef arguments. The output context and
        ' its size are zeroed first, so a caller never sees values left over from an earlier call.
        bimNumBytesRead = 0

        retImgDC = 0
        retImgDCwidth = 0
        retImgDCheight = 0

        Dim bimSize As Integer

        Dim retTiledImgWidth, retTiledImgHeight As Integer
        Dim retTiledImgDefaultSize As Integer

        Dim imgDataDC As Integer

        Dim tempImgDC As Integer

        Dim imgData() As Byte
        Dim imgDataSize As Integer
        Dim imgOffset As Long

        Dim cellWidth As Integer
        Dim cellHeight As Integer

        Dim y_byteBlock As Integer
        Dim x_byteBlock As Integer

        Dim imgDC, imgDCx, imgDCy As Integer

        Dim cellDC As Integer

        Dim ispWidth, ispHeight As Integer
        Dim ispResolX, ispResolY As Integer

        Dim defaultColorResolution As Integer

        Dim imgBitDepth As Integer
        Dim imgBitDepthDefault As Integer

        ' Passed to every Image_ScaleSizeAndResolution call in this method as the resolution
        ' argument.
        defaultColorResolution = 47624000 'BIM: used when the color resolution is undefined
        imgOffset = afpFileOffset
        bimSize = 0

        Dim encodingType As Byte
        Dim imgBottomToTop As Boolean
        Dim imgBitsRightToLeft As Boolean
        Dim imgTile As Boolean

        Dim imgWIDTH_px As Integer
        Dim imgHEIGHT_px As Integer
        Dim imgWIDTH_xdpi As Integer
        Dim imgHEIGHT_ydpi As Integer

        Dim imgXpos As Integer
        Dim imgYpos As Integer
        Dim areaXrot As Integer
        Dim areaYrot As Integer
        Dim contentPosX As Integer
        Dim contentPosY As Integer
        Dim imgRotation As Integer
        Dim imgReserved As Integer

        Dim colorModel As Byte
        Dim imgMIO_Byte As Byte
        Dim imgColor1bit As Integer

        Dim imgWIDTHresol As Integer
        Dim imgHEIGHTresol As Integer

        Dim tilePosX, tilePosY As Integer
        Dim tileWidth, tileHeight As Integer
        Dim tileNumBands As Integer
        Dim firstTileBands As Integer
        Dim firstTileEncoding As Byte

        Dim defaultDPIx As Integer
        Dim defaultDPIy As Integer

        Dim rotatedImgDC As Integer

        Dim retWidth As Integer
        Dim retHeight As Integer

        Dim currColorComponentForDisplay As String

        Dim dpiX, dpiY, bitsPerPel As Integer

        Dim imgData_Bitmap() As Byte


        currColorComponentForDisplay = "K" 'Black used as default (for monochromatic images)

        Display_GetInfo(dpiX, dpiY, defaultDPIx, defaultDPIy, bitsPerPel)

        ' Fills the object area size and resolution, positions, rotation, tiled image size and
        ' resolution, 1-bit colour, MIO mapping byte, default tile count and the byte length
        ' bimSize. All later sizing starts from these values.
        Call modAFP.AFPread_GetObjectInfo_BIM("", afpFileOffset, imgWIDTH_px, imgHEIGHT_px, imgWIDTH_xdpi, imgHEIGHT_ydpi, imgXpos, imgYpos, areaXrot, areaYrot, contentPosX, contentPosY, imgRotation, imgReserved, retTiledImgWidth, retTiledImgHeight, imgWIDTHresol, imgHEIGHTresol, imgColor1bit, imgMIO_Byte, retTiledImgDefaultSize, bimSize, "", afpFileNumber) 'Legge parametri dell'oggetto BIM

        ' Image size parameter values are read separately. Where they are nonzero they replace the
        ' BIM values below.
        Call modAFP.AFPread_GetObjectInfo_ISP("", afpFileOffset, ispWidth, ispHeight, ispResolX, ispResolY, afpFileNumber)
        ReDim imgData_Bitmap(0)

        ' When neither the ISP data nor the object area gives a horizontal resolution, the first
        ' tile is probed for its encoding. The tile index is 0 when there is no default tile
        ' count, otherwise 1. For encoding 131 only, size and resolution are read out of the band
        ' data itself.
        If ispResolX = 0 And imgWIDTH_xdpi = 0 Then


            If retTiledImgDefaultSize = 0 Then
                Call modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, 0, 0, 0, 0, 0, firstTileBands, 0, firstTileEncoding, False, False, 0, False, afpFileNumber)
            Else
                Call modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, 1, 0, 0, 0, 0, firstTileBands, 0, firstTileEncoding, False, False, 0, False, afpFileNumber)
            End If

            If firstTileEncoding = 131 Then
                Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, 1, 0, 0, 0, imgData_Bitmap, afpFileNumber)
                Call modAFP.IOCA_GetImageSizeFromIPDimageData(imgData_Bitmap, ispWidth, ispHeight, ispResolX, ispResolY)
            End If

        End If

        ' ISP values win only when nonzero, so a zero from the ISP read keeps the BIM value.
        If ispWidth <> 0 Then retTiledImgWidth = ispWidth
        If ispHeight <> 0 Then retTiledImgHeight = ispHeight
        If ispResolX <> 0 Then imgWIDTHresol = ispResolX
        If ispResolY <> 0 Then imgHEIGHTresol = ispResolY

        ' A missing area resolution falls back to the image resolution.
        If imgWIDTH_xdpi = 0 Then imgWIDTH_xdpi = imgWIDTHresol
        If imgHEIGHT_ydpi = 0 Then imgHEIGHT_ydpi = imgHEIGHTresol

        ' If either area resolution is finer than the image resolution, both axes are brought down
        ' to the image resolution and the pixel counts are scaled to match. For example, 1000 px
        ' at 600 dpi with a 300 dpi image becomes 1000*(300/600) = 500 px at 300 dpi. An axis
        ' whose values are equal keeps its size, because its ratio is 1.
        If imgWIDTH_xdpi > imgWIDTHresol Or imgHEIGHT_ydpi > imgHEIGHTresol Then

            imgWIDTH_px = (imgWIDTH_px * (imgWIDTHresol / imgWIDTH_xdpi))
            imgWIDTH_xdpi = imgWIDTHresol
            imgHEIGHT_px = (imgHEIGHT_px * (imgHEIGHTresol / imgHEIGHT_ydpi))
            imgHEIGHT_ydpi = imgHEIGHTresol

        End If

        ' The area resolution is captured before the rescaling calls below. The band loop later
        ' rescales it together with the tile size.
        cellWidth = imgWIDTH_xdpi
        cellHeight = imgHEIGHT_ydpi

        ' Input and output arguments are the same variables, so the scaled size and resolution
        ' overwrite the originals.
        Call Image_ScaleSizeAndResolution(imgWIDTH_px, imgHEIGHT_px, imgWIDTH_xdpi, imgHEIGHT_ydpi, defaultColorResolution, imgWIDTH_px, imgHEIGHT_px, imgWIDTH_xdpi, imgHEIGHT_ydpi)

        Call Image_ScaleSizeAndResolution(retTiledImgWidth, retTiledImgHeight, imgWIDTHresol, imgHEIGHTresol, defaultColorResolution, retTiledImgWidth, retTiledImgHeight, imgWIDTHresol, imgHEIGHTresol)

        ' -1 means no transparent colour. It changes only when a 1-bit white image is met in the
        ' band loop.
        colorToMakeTransparent = -1

        Dim imgWidthOffset As Integer

        Dim tileSizeX As Integer
        Dim tileSizeY As Integer

        imgTile = False
        imgWidthOffset = 0

        tileSizeX = 0
        tileSizeY = 0

        ' Tile loop bounds. With no default tile count both bounds stay 0, so the loop runs once
        ' with tile index 0. With a count of N, tiles 1 to N are read. For example, N = 4 visits
        ' 1, 2, 3 and 4.
        If retTiledImgDefaultSize > 0 Then

            tileSizeX = 1
            tileSizeY = retTiledImgDefaultSize
        End If

        x_byteBlock = 0
        y_byteBlock = 0

        ReDim imgData(0)
        imgDataSize = 0

        ' imgDC is the final output and is handed to the caller at the end. cellDC collects the
        ' tiles at the tiled image size.
        imgDC = hDC_Create(imgWIDTH_px, imgHEIGHT_px, 24, RGB(255, 255, 255))

        cellDC = hDC_Create(retTiledImgWidth, retTiledImgHeight, 24, RGB(255, 255, 255))

        'Caso in cui l'immagine e' formata da più tasselli

        'Riproduzione delle singole tessere
        For imgDCy = tileSizeX To tileSizeY

            ' Reads this tile's position, size, band count, default bit depth, encoding, row and
            ' bit order, colour model and the flag later passed to the byte decoder.
            Call modAFP.AFPread_GetObjectInfo_BIM_Tile("", afpFileOffset, imgDCy, tilePosX, tilePosY, tileWidth, tileHeight, tileNumBands, imgBitDepthDefault, encodingType, imgBottomToTop, imgBitsRightToLeft, colorModel, imgTile, afpFileNumber)

            ' A zero tile size means the tile covers the whole tiled image. A zero default bit
            ' depth is treated as 1 bit.
            If tileWidth = 0 Then tileWidth = retTiledImgWidth
            If tileHeight = 0 Then tileHeight = retTiledImgHeight
            If imgBitDepthDefault = 0 Then imgBitDepthDefault = 1

            ' Both working contexts are created fresh for every tile and destroyed once the tile
            ' is placed.
            imgDataDC = hDC_Create(tileWidth, tileHeight, 24, RGB(255, 255, 255))
            tempImgDC = hDC_Create(tileWidth, tileHeight, 24, RGB(255, 255, 255))

            x_byteBlock = 0
            y_byteBlock = 0
            ' Band bounds follow the same pattern as the tiles: index 0 only when no band count is
            ' given, otherwise bands 1 to N.
            If tileNumBands > 0 Then
                x_byteBlock = 1
                y_byteBlock = tileNumBands
            End If

            'Oggetto suddiviso in layer di colore (CMYK)
            For imgDCx = x_byteBlock To y_byteBlock

                ' Loads the bytes, byte count and bit depth of band imgDCx of tile imgDCy.
                Call modAFP.AFPread_GetObjectInfo_BIM_TileAndBand("", afpFileOffset, imgDCy, imgDCx, imgBitDepth, imgDataSize, imgData, afpFileNumber)

                ' Runs once per band. The tile size and cellWidth/cellHeight are both inputs and
                ' outputs.
                Call Image_ScaleSizeAndResolution(tileWidth, tileHeight, cellWidth, cellHeight, defaultColorResolution, tileWidth, tileHeight, cellWidth, cellHeight)

                ' For a 1-bit image whose foreground colour is white, the band background is
                ' painted mid grey instead of white. That grey is reported to the caller through
                ' colorToMakeTransparent.
                If imgBitDepthDefault = 1 And imgColor1bit = RGB(255, 255, 255) Then
                    colorToMakeTransparent = RGB(127, 127, 127)
                    Call hDC_Clear(tempImgDC, colorToMakeTransparent)
                Else
                    Call hDC_Clear(tempImgDC, RGB(255, 255, 255))

                End If
                'Color Multi-Layer image
                If colorModel = 4 Then

                    'Ciano
                    If y_byteBlock > x_byteBlock Then

                        ' Only applies when there are several bands. The band's offset from the
                        ' first band chooses C, M, Y or K together with its drawing colour. For
                        ' example, with bands 1 to 4: band 1 is C, 2 is M, 3 is Y and 4 is K. A
                        ' fifth band keeps the K settings.
                        If imgDCx = (x_byteBlock + 0) Then
                            currColorComponentForDisplay = "C"
                            imgColor1bit = RGB(0, 205, 255)
                        End If

                        'Magenta
                        If imgDCx = (x_byteBlock + 1) Then
                            currColorComponentForDisplay = "M"
                            imgColor1bit = RGB(255, 40, 210)
                        End If

                        'Giallo
                        If imgDCx = (x_byteBlock + 2) Then
                            currColorComponentForDisplay = "Y"
                            imgColor1bit = RGB(255, 255, 40)
                        End If

                        'Chiave
                        If imgDCx = (x_byteBlock + 3) Then
                            currColorComponentForDisplay = "K"
                            imgColor1bit = 0
                        End If

                    End If

                End If

                ' A band without its own bit depth uses the tile default.
                If imgBitDepth = 0 Then imgBitDepth = imgBitDepthDefault

                ' imgWidthOffset is 0 here, so the band is decoded at the tile width.
                Call AFP2DC_DrawBIM_DrawBytes(tempImgDC, tileWidth + imgWidthOffset, tileHeight, imgBitDepth, encodingType, imgBottomToTop, imgBitsRightToLeft, imgDataSize, imgData, imgColor1bit, defaultDPIx, defaultDPIy, currColorComponentForDisplay, colorModel, imgTile)

                ' Every band is merged into the same imgDataDC. All copies in this file pass the
                ' same raster-operation code.
                Call hDC_CopySection_InTiles(tempImgDC, imgDataDC, 0, 0, -1, -1, 0, 0, -1, -1, True, True, &H8800C6, -1)

            Next

            ' The finished tile is placed at its tile position inside cellDC, clipped to the tiled
            ' image size.
            Call hDC_CopySection_InTiles(imgDataDC, cellDC, 0, 0, tileWidth - 1, tileHeight - 1, tilePosX, tilePosY, retTiledImgWidth, retTiledImgHeight, False, True, &H8800C6, -1)
            Call hDC_Destroy(imgDataDC)
            Call hDC_Destroy(tempImgDC)
        Next

        ' Rotates the assembled image by imgRotation. The rotated size returned in
        ' retWidth/retHeight replaces the tiled size from here on.
        Call hDC_RotateOntoNewDC_MOD90(cellDC, retTiledImgWidth, retTiledImgHeight, imgRotation, rotatedImgDC, retWidth, retHeight, 24)
        Call hDC_Destroy(cellDC)

        ' The rotated result is copied into a new white context, so cellDC again holds exactly
        ' retWidth by retHeight pixels.
        cellDC = hDC_Create(retWidth, retHeight, 24, RGB(255, 255, 255))
        Call hDC_Clear(cellDC, RGB(255, 255, 255))

        Call hDC_CopySection_InTiles(rotatedImgDC, cellDC, 0, 0, -1, -1, 0, 0, -1, -1, False, True, &H8800C6, -1)
        Call hDC_Destroy(rotatedImgDC)

        retTiledImgWidth = retWidth
        retTiledImgHeight = retHeight

        ' Places the image into imgDC at the content offsets, according to the MIO mapping byte.
        Call AFP2DC_DrawBIM_DrawImageWithMIO(cellDC, imgDC, retTiledImgWidth, retTiledImgHeight, imgWIDTHresol, imgHEIGHTresol, imgWIDTH_px, imgHEIGHT_px, imgWIDTH_xdpi, imgHEIGHT_ydpi, imgMIO_Byte, contentPosX, contentPosY)

        Call hDC_Destroy(cellDC)


        ' imgDC now belongs to the caller. bimNumBytesRead tells the caller how many bytes the
        ' object used.
        retImgDC = imgDC
        retImgDCwidth = imgWIDTH_px
        retImgDCheight = imgHEIGHT_px
        retImgDCdpiX = imgWIDTH_xdpi
        retImgDCdpiY = imgHEIGHT_ydpi

        retImgXpos = imgXpos
        retImgYpos = imgYpos
        retAreaXrot = areaXrot

        bimNumBytesRead = bimSize
        AFP2DC_DrawBIM = True

    End Function

    ''' <summary>
    ''' Copies srcDC into dstDC according to the MIO mapping type. The source size is first
    ''' converted to destination pixels with the ratio of the two resolutions. For example, 100 px
    ''' at 300 dpi drawn into a 600 dpi destination becomes 200 px. Types 0, 10, 41 and 20 draw from
    ''' the content position. 30 centres the image, 50 repeats it across the destination, 60
    ''' stretches it to the full destination, and 42 draws nothing.
    ''' </summary>
    Sub AFP2DC_DrawBIM_DrawImageWithMIO(ByVal srcDC As Integer, ByVal dstDC As Integer, ByVal srcDCwidth As Integer, ByVal srcDCheight As Integer, ByVal srcDPIx As Integer, ByVal srcDPIy As Integer, ByVal dstDCwidth As Integer, ByVal dstDCheight As Integer, ByVal dstDPIx As Integer, ByVal dstDPIy As Integer, ByVal mioMappingType As Integer, ByVal contentPosX As Integer, ByVal contentPosY As Integer)

        Dim scalingFactorX As Double
        Dim scalingFactorY As Double

        Dim outDCdrawPosX, outDCdrawPosY As Integer
        Dim posX, posY As Integer
        Dim srcDCxAbsoluteSize, srcDCyAbsoluteSize As Integer

        Dim ratioX, ratioY As Double
        Dim imgScaleFactor As Double

        scalingFactorX = dstDPIx / srcDPIx
        scalingFactorY = dstDPIy / srcDPIy

        srcDCxAbsoluteSize = (srcDCwidth * scalingFactorX)
        srcDCyAbsoluteSize = (srcDCheight * scalingFactorY)

        'Define reference position parameters
        outDCdrawPosX = contentPosX
        outDCdrawPosY = contentPosY

        ' The products of pixels and resolution for source and destination. Only mapping type 20
        ' reads them, to decide which side to fit.
        ratioX = (srcDCwidth * srcDPIx) / (srcDCheight * srcDPIy)
        ratioY = (dstDCwidth * dstDPIx) / (dstDCheight * dstDPIy)

        imgScaleFactor = 1

        'Maps image into MIO rectangular region according to MIO mapping type value
        Select Case mioMappingType

            ' Draws at the content position at the converted size. Anything past the destination
            ' edge is not drawn into dstDC.
            Case &H0 ' Left - top, no scaling (may overflow)

                Call hDC_CopySection_InTiles(srcDC, dstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, outDCdrawPosX, outDCdrawPosY, srcDCxAbsoluteSize, srcDCyAbsoluteSize, False, True, &H8800C6, -1)

            ' Drawn the same way as type 0.
            Case &H10

                Call hDC_CopySection_InTiles(srcDC, dstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, outDCdrawPosX, outDCdrawPosY, srcDCxAbsoluteSize, srcDCyAbsoluteSize, False, True, &H8800C6, -1)

            Case &H20 ' Content area scaled to match one side of MIO

                If ratioY <= ratioX Then

                    ' dstDPIx cancels out, so the factor is simply the ratio of destination width
                    ' to source width. For example, 400/200 = 2 doubles both sides in source
                    ' pixels.
                    imgScaleFactor = (dstDCwidth * dstDPIx) / (srcDCwidth * dstDPIx)

                Else
                    ' The height-based counterpart, used when the destination product ratio
                    ' exceeds the source one.
                    imgScaleFactor = (dstDCheight * dstDpiy) / (srcDCheight * dstDpiy)

                End If


                srcDCxAbsoluteSize = srcDCwidth * imgScaleFactor
                srcDCyAbsoluteSize = srcDCheight * imgScaleFactor

                Call hDC_CopySection_InTiles(srcDC, dstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, outDCdrawPosX, outDCdrawPosY, srcDCxAbsoluteSize, srcDCyAbsoluteSize, False, True, &H8800C6, -1)

            Case &H30 ' Centered, no scaling

                ' Integer division centres the converted size. For example, a destination width of
                ' 1000 and an image width of 400 give 500 - 200 = 300.
                outDCdrawPosX = (dstDCwidth \ 2) - (srcDCxAbsoluteSize \ 2)
                outDCdrawPosY = (dstDCheight \ 2) - (srcDCyAbsoluteSize \ 2)

                Call hDC_CopySection_InTiles(srcDC, dstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, outDCdrawPosX, outDCdrawPosY, srcDCxAbsoluteSize, srcDCyAbsoluteSize, False, True, &H8800C6, -1)

            ' Drawn the same way as type 0.
            Case &H41

                Call hDC_CopySection_InTiles(srcDC, dstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, outDCdrawPosX, outDCdrawPosY, srcDCxAbsoluteSize, srcDCyAbsoluteSize, False, True, &H8800C6, -1)

            ' Nothing is drawn for this mapping type.
            Case &H42

            Case &H50 'Tile

                ' Steps a copy of the image from the content position to the destination edges.
                ' The size check prevents a Step of 0 or less.
                If srcDCxAbsoluteSize > 0 And srcDCyAbsoluteSize > 0 Then
                    For posY = outDCdrawPosY To dstDCheight - 1 Step srcDCyAbsoluteSize
                        For posX = outDCdrawPosX To dstDCwidth - 1 Step srcDCxAbsoluteSize
                            Call hDC_CopySection_InTiles(srcDC, dstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, posX, posY, srcDCxAbsoluteSize, srcDCyAbsoluteSize, False, True, &H8800C6, -1)
                        Next
                    Next
                End If

            Case &H60 'Stretched to the whole MIO

                ' The target size becomes the whole destination, while drawing still starts at the
                ' content position.
                srcDCxAbsoluteSize = dstDCwidth
                srcDCyAbsoluteSize = dstDCheight

                Call hDC_CopySection_InTiles(srcDC, dstDC, 0, 0, srcDCwidth - 1, srcDCheight - 1, outDCdrawPosX, outDCdrawPosY, srcDCxAbsoluteSize, srcDCyAbsoluteSize, False, True, &H8800C6, -1)

        End Select


    End Sub

    ''' <summary>
    ''' Decodes one band's bytes into destDC. The encoding type chooses the decoder. For colour
    ''' model 0, the raster and fax-style decoders draw straight into destDC. For other colour
    ''' models, or encodings 13 and 131, the data first becomes a System.Drawing image. That image
    ''' is tinted for the current colour component, drawn into a 32-bit context, and copied into
    ''' destDC at the origin. For encoding 3, colour models other than 0 or 4 draw nothing.
    ''' </summary>
    Function AFP2DC_DrawBIM_DrawBytes(ByVal destDC As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgBitDepth As Integer, ByVal imgEncodingType As Integer, ByVal imgBottomToTop As Boolean, ByVal imgBitsRightToLeft As Boolean, ByVal imgData_Size As Integer, ByRef imgData_Bytes() As Byte, ByVal pixelColor_1bit As Integer, ByVal scrDPIx As Integer, ByVal scrDPIy As Integer, ByVal currColorComponent As String, ByVal imgColorModelCode As Byte, ByVal tileRIDIC As Boolean) As Boolean

        Dim sysGraph As System.Drawing.Graphics
        Dim outPtr As Integer

        Dim imgDataBitmapType As Integer
        Dim bitmapHBmp As Integer
        Dim bitmapToMakeTransparent As System.Drawing.Image

        Dim sysPix() As Integer

        Dim row As Integer
        Dim numBidingBoxBytesAppended As Integer
        Dim imgDataString As String

        numBidingBoxBytesAppended = 0
        ' For these tiles, the width is padded up to a multiple of 8 before the encodings 1, 128
        ' and 6 decode. For example, a width of 21 gives 21 Mod 8 = 5, so 3 is added and the width
        ' becomes 24.
        If tileRIDIC = True AndAlso (imgWidth Mod 8) <> 0 Then
            numBidingBoxBytesAppended = 8 - (imgWidth Mod 8)
        End If

        ' Clamps the byte count to the range 0 to the array length before conversion to a string.
        If imgData_Size < 0 Then imgData_Size = 0
        If Not IsNothing(imgData_Bytes) AndAlso imgData_Size > imgData_Bytes.Length Then
            imgData_Size = imgData_Bytes.Length
        End If

        imgDataString = ArrayB_GetString(imgData_Bytes, 0, imgData_Size)

        ' Palette. Depths 0 and 1 get white for index 0 and the band colour for index 1. Depth 8
        ' gets 256 greys. Any other depth keeps a two-entry palette of zeros.
        ReDim sysPix(1)
        Select Case imgBitDepth
            Case 0, 1
                ReDim sysPix(1)
                sysPix(0) = System.Drawing.ColorTranslator.ToOle(Color.White)
                sysPix(1) = pixelColor_1bit
            Case 8
                ReDim sysPix(255)
                For row = 0 To 255
                    sysPix(row) = RGB(row, row, row)
                Next row
        End Select

        bitmapToMakeTransparent = Nothing

        Dim dpiX, dpiY, bitsPerPel As Integer

        ' scrDPIx and scrDPIy are ByVal, so the display values read here are only local.
        Call Display_GetInfo(dpiX, dpiY, scrDPIx, scrDPIy, bitsPerPel)

        Select Case imgEncodingType

            Case 3 'Uncompressed bits
                If imgColorModelCode = 0 Then

                    Call hDC_DrawImageDataS_Raster(destDC, imgDataString, imgWidth, imgHeight, imgBitDepth, 0, 0, 0, sysPix, 8, ColorTranslator.ToOle(Color.White), True, False)

                ElseIf imgColorModelCode = 4 Then

                    'Full color LOGO support
                    If imgBitDepth = 1 Then
                        ' For colour model 4, index 0 becomes black and index 1 white, the reverse
                        ' of the palette above.
                        ReDim sysPix(1)
                        sysPix(0) = 0
                        sysPix(1) = RGB(255, 255, 255)
                    End If


                    ' The intermediate bitmap is created with this palette and a white fill, drawn
                    ' into, and turned into an Image. The intermediate context is then destroyed.
                    imgDataBitmapType = hDC_Create_WithColorTable(imgWidth, imgHeight, imgBitDepth, sysPix, RGB(255, 255, 255))

                    Call hDC_DrawImageDataS_Raster(imgDataBitmapType, imgDataString, imgWidth, imgHeight, imgBitDepth, 0, 0, 0, sysPix, 8, ColorTranslator.ToOle(Color.White), True, False)

                    bitmapHBmp = hDC_GetHBitMap(imgDataBitmapType)
                    bitmapToMakeTransparent = BitmapFromHbitmap(bitmapHBmp)

                    Call hDC_Destroy(imgDataBitmapType)

                End If


            Case 130 'CCITT Group 4

                If imgColorModelCode = 0 Then

                    ' The band colour is passed as sysPix(1), so for depth 1 it comes from
                    ' pixelColor_1bit.
                    Call hDC_DrawImageDataS_Group4(destDC, imgDataString, imgWidth, imgHeight, 0, 0, 0, False, True, sysPix(1), imgBitsRightToLeft)

                Else

                    'Full color resource (BIM) support
                    If imgBitDepth = 1 Then
                        ' For compressed data with other colour models, index 0 is white and index
                        ' 1 black. sysPix(1) is the fill and sysPix(0) goes to the decoder.
                        ReDim sysPix(1)
                        sysPix(0) = RGB(255, 255, 255)
                        sysPix(1) = 0
                    End If


                    imgDataBitmapType = hDC_Create_WithColorTable(imgWidth, imgHeight, imgBitDepth, sysPix, sysPix(1))

                    Call hDC_DrawImageDataS_Group4(imgDataBitmapType, imgDataString, imgWidth, imgHeight, 0, 0, 0, False, True, sysPix(0), imgBitsRightToLeft)

                    bitmapHBmp = hDC_GetHBitMap(imgDataBitmapType)
                    bitmapToMakeTransparent = BitmapFromHbitmap(bitmapHBmp)

                    Call hDC_Destroy(imgDataBitmapType)

                End If

            Case 1  'CCITT 1-dimensional, MMR coding
                ' Uses the padded width computed at the top, which is nonzero only for those tiles
                ' whose width is not a multiple of 8.
                imgWidth = imgWidth + numBidingBoxBytesAppended

                If imgColorModelCode = 0 Then

                    Call hDC_DrawImageDataS_IBM_MMR(destDC, imgDataString, imgWidth, imgHeight, 0, 0, 0, False, True, sysPix(1), imgBitsRightToLeft)

                Else

                    If imgBitDepth = 1 Then
                        ReDim sysPix(1)
                        sysPix(0) = RGB(255, 255, 255)
                        sysPix(1) = 0
                    End If

                    imgDataBitmapType = hDC_Create_WithColorTable(imgWidth, imgHeight, imgBitDepth, sysPix, sysPix(1))

                    Call hDC_DrawImageDataS_IBM_MMR(imgDataBitmapType, imgDataString, imgWidth, imgHeight, 0, 0, 0, False, True, sysPix(0), imgBitsRightToLeft)
                    bitmapHBmp = hDC_GetHBitMap(imgDataBitmapType)
                    bitmapToMakeTransparent = BitmapFromHbitmap(bitmapHBmp)

                    Call hDC_Destroy(imgDataBitmapType)

                End If

            Case 128 ' CCITT Group 3
                imgWidth = imgWidth + numBidingBoxBytesAppended

                If imgColorModelCode = 0 Then

                    Call hDC_DrawImageDataS_Group3(destDC, imgDataString, imgWidth, imgHeight, 0, 0, 0, False, sysPix(1), imgBitsRightToLeft)

                Else
                    If imgBitDepth = 1 Then
                        ReDim sysPix(1)
                        sysPix(0) = RGB(255, 255, 255)
                        sysPix(1) = 0
                    End If

                    imgDataBitmapType = hDC_Create_WithColorTable(imgWidth, imgHeight, imgBitDepth, sysPix, sysPix(1))

                    Call hDC_DrawImageDataS_Group3(imgDataBitmapType, imgDataString, imgWidth, imgHeight, 0, 0, 0, False, sysPix(0), imgBitsRightToLeft)
                    bitmapHBmp = hDC_GetHBitMap(imgDataBitmapType)
                    bitmapToMakeTransparent = BitmapFromHbitmap(bitmapHBmp)

                    Call hDC_Destroy(imgDataBitmapType)

                End If


            Case 6 'Modified run-length
                imgWidth = imgWidth + numBidingBoxBytesAppended

                If imgColorModelCode = 0 Then

                    Call hDC_DrawImageDataS_RL4(destDC, imgDataString, imgWidth, imgHeight, 0, 0, 0, False, sysPix(1), imgBitsRightToLeft)

                Else
                    If imgBitDepth = 1 Then
                        ReDim sysPix(1)
                        sysPix(0) = RGB(255, 255, 255)
                        sysPix(1) = 0
                    End If

                    imgDataBitmapType = hDC_Create_WithColorTable(imgWidth, imgHeight, imgBitDepth, sysPix, sysPix(1))
                    Call hDC_DrawImageDataS_RL4(imgDataBitmapType, imgDataString, imgWidth, imgHeight, 0, 0, 0, False, sysPix(0), imgBitsRightToLeft)
                    bitmapHBmp = hDC_GetHBitMap(imgDataBitmapType)
                    bitmapToMakeTransparent = BitmapFromHbitmap(bitmapHBmp)

                    Call hDC_Destroy(imgDataBitmapType)
                End If

            Case 13 ' LZW via tiff

                Dim tiffHeader As String
                Dim tiffHeaderLen As Integer
                Dim rawImg() As Byte

                ' Builds a TIFF header describing an LZW strip of this size and depth. The header
                ' is placed in front of the band bytes so the whole buffer can be loaded as an
                ' image file.
                tiffHeader = TIF_BuildFileHeaderStr_LZW(imgWidth, imgHeight, 0, 0, imgBitDepth, imgData_Size, "")
                tiffHeaderLen = Len(tiffHeader)

                ' The buffer holds the header followed by exactly imgData_Size data bytes.
                ReDim rawImg((imgData_Size + tiffHeaderLen) - 1)

                'Scrive header TIFF LZW davanti a image data
                For row = 0 To tiffHeaderLen - 1
                    ' Mid is 1-based, so character row+1 supplies byte row.
                    rawImg(row) = Asc(Mid(tiffHeader, row + 1, 1))
                Next

                'Copia immagine TIFF LZW alla fine del TIFF header
                Array.Copy(imgData_Bytes, 0, rawImg, tiffHeaderLen, imgData_Size)

                Call ArrayB_to_Image(rawImg, bitmapToMakeTransparent)

            Case 131

                ' The band bytes are loaded whole as an image. When loading succeeds, the decoded
                ' image's own size replaces the width and height passed in.
                Call ArrayB_to_Image(imgData_Bytes, bitmapToMakeTransparent)

                If Not IsNothing(bitmapToMakeTransparent) Then
                    imgWidth = bitmapToMakeTransparent.Width
                    imgHeight = bitmapToMakeTransparent.Height
                End If

            Case Else

                ' Any other encoding gets an orange placeholder box of the band size.
                Call AFP2DC_DrawUnsupportedImageBox(destDC, 0, 0, imgWidth, imgHeight, RGB(255, 128, 0))

        End Select

        If Not IsNothing(bitmapToMakeTransparent) Then

            ' Tints the decoded image with the same colours the band loop assigns to C, M and Y. K
            ' is tinted black only for colour model 4.
            currColorComponent = UCase(Trim(currColorComponent))

            If currColorComponent = "C" Then Call AFP2DC_DrawBIM_ApplyColorComponent(bitmapToMakeTransparent, 0, 205, 255, 255)
            If currColorComponent = "M" Then Call AFP2DC_DrawBIM_ApplyColorComponent(bitmapToMakeTransparent, 255, 40, 210, 255)
            If currColorComponent = "Y" Then Call AFP2DC_DrawBIM_ApplyColorComponent(bitmapToMakeTransparent, 255, 255, 40, 255)

            If currColorComponent = "K" Then
                If imgColorModelCode = 4 Then Call AFP2DC_DrawBIM_ApplyColorComponent(bitmapToMakeTransparent, 0, 0, 0, 255)
            End If

            'Riscrive l'immagine come bitmap a 32 bit
            Dim bmp32bit As New Bitmap(bitmapToMakeTransparent, imgWidth, imgHeight)

            ' The image is drawn through GDI+ into a 32-bit context, copied into destDC at
            ' imgWidth by imgHeight, and every temporary is released.
            outPtr = hDC_Create(imgWidth, imgHeight, 32, RGB(255, 255, 255))
            sysGraph = GraphicsFromHdc(outPtr)

            sysGraph.DrawImage(bmp32bit, 0, 0, imgWidth, imgHeight)
            sysGraph.Dispose()

            Call hDC_CopySection_InTiles(outPtr, destDC, 0, 0, imgWidth - 1, imgHeight - 1, 0, 0, imgWidth, imgHeight, True, True, &H8800C6, -1)

            Call hDC_Destroy(outPtr)

            bmp32bit.Dispose()

            bitmapToMakeTransparent.Dispose()
            sysGraph.Dispose()

        End If

    End Function


    'Draws a single object (BOC) into a new device context
    'and returns the size of the new picture
    Function AFP2DC_DrawBOC(ByVal afpFileNumber As Integer, ByRef afpFileOffset As Long, ByVal afpFileSize As Long, ByRef retImgDC As Integer, ByRef retImgDCwidth As Integer, ByRef retImgDCheight As Integer, ByRef retImgDCdpiX As Integer, ByRef retImgDCdpiY As Integer, ByRef retImgXpos As Integer, ByRef retImgYpos As Integer, ByRef retAreaXrot As Integer) As Boolean

        ' Scans structured fields from afpFileOffset. The payload of each Object Container Data
        ' field is appended into fixedBytes. The joined bytes are then decoded as one image and
        ' drawn into a new 24-bit context. The function returns True only when decoding gives an
        ' image. Otherwise retImgDC and the sizes stay 0.
        Dim uniPix() As Byte
        Dim uniPixIndex As Integer

        Dim currSFLiD As Integer
        Dim currSFLlen As Integer
        Dim sflBytes() As Byte
        Dim fixedBytes() As Byte
        Dim fixedByteMoved As Integer

        Dim retImg As System.Drawing.Image
        Dim retImgGraph As System.Drawing.Graphics

        Dim startOffset As Long

        retImgDC = 0

        startOffset = afpFileOffset

        'Inizializza sistema
        ReDim fixedBytes(0)
        ReDim uniPix(0)
        uniPixIndex = 0

        ' The scan ends at the end-of-document field, at a field length of zero or less, or once
        ' the offset passes afpFileSize.
        Do While 1 = 1

            'File size limit reached
            If afpFileOffset > afpFileSize Then
                Exit Do
            End If

            'Legge SFL
            Call modAFP.AFPfile_ReadField("", afpFileOffset, currSFLiD, currSFLlen, afpFileNumber)

            'End of Document (ENDDOC : 13871506)
            If currSFLiD = 13871506 Then
                Exit Do
            End If

            If currSFLlen <= 0 Then
                Exit Do
            End If

            If currSFLiD = 13889170 Then 'Object Container Data (OCD)

                ReDim sflBytes(currSFLlen - 1)

                'Reads total SFL as byte array
                Call FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, sflBytes)
                Call modAFP.AFP_GetOCDinfo_Bytes(sflBytes, currSFLlen, uniPix, fixedByteMoved)
                ' Grows fixedBytes to fit the newly extracted bytes and appends them at
                ' uniPixIndex. For example, 500 bytes then 300 bytes fill indices 0 to 499 and
                ' then 500 to 799. If no OCD field is found, fixedBytes stays a single zero byte.
                ReDim Preserve fixedBytes(uniPixIndex - 1 + fixedByteMoved)
                Array.Copy(uniPix, 0, fixedBytes, uniPixIndex, fixedByteMoved)
                uniPixIndex = uniPixIndex + fixedByteMoved

            End If

            ' Every field is skipped by its length, whether or not it was read, so the offset
            ' stays on field boundaries.
            afpFileOffset = afpFileOffset + currSFLlen 'Punta al prossimo campo

        Loop

        retImg = Nothing

        Call ArrayB_to_Image(fixedBytes, retImg)

        retImgXpos = 0
        retImgYpos = 0
        retAreaXrot = 0

        retImgDCwidth = 0
        retImgDCheight = 0
        retImgDCdpiX = 0
        retImgDCdpiY = 0

        If IsNothing(retImg) = False Then

            retImgDCwidth = retImg.Width
            retImgDCheight = retImg.Height
            ' The image resolutions are Single values and are rounded into the Integer outputs.
            retImgDCdpiX = retImg.HorizontalResolution
            retImgDCdpiY = retImg.VerticalResolution

            retImgDC = hDC_Create(retImgDCwidth, retImgDCheight, 24, RGB(255, 255, 255))

            retImgGraph = GraphicsFromHdc(retImgDC)
            ' The image is drawn at its native pixel size into a context of exactly that size.
            retImgGraph.DrawImageUnscaled(retImg, 0, 0, retImgDCwidth, retImgDCheight)
            retImgGraph.Dispose()

            retImg.Dispose()

            AFP2DC_DrawBOC = True

        End If

    End Function


End Class
