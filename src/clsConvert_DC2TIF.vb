Option Strict On
Option Explicit On

Imports System.IO

''' <summary>
''' Encodes pixel sources row by row as CCITT Group 3 1D: each row is a run of alternating white and
''' black lengths, starting with white and closed by an EOL code.
''' </summary>
Friend Class clsConvert_DC2TIF

    ''' <summary>
    ''' Reads one COLORREF per call, so every pixel of every row in the DC variants costs one call.
    ''' </summary>

    ''' <summary>
    ''' Keeps the source's pixel grid without rescaling; pixels are reduced to black or white by
    ''' Color_Long_2_1bit with 120.
    ''' </summary>
    Public Function Convert_ImageToTIF_Group3_1D(ByRef inpImage As Image, _
                                                 ByVal tifFileName As String, _
                                                 Optional ByVal inpWidth As Int32 = 0, _
                                                 Optional ByVal inpHeight As Int32 = 0, _
                                                 Optional ByVal inpDPIx As Int32 = 0, _
                                                 Optional ByVal inpDPIy As Int32 = 0) As Boolean
        '    ***************************************************************
        '    PURPOSE:   Copy given Image to a new G3 Compressed TIFF-image
        '    PARAMETERS: inpImage -> Sourceimage for Copy
        '                tifFileName -> Name for new Group3 1D compressed TIF-File
        '                inpWidth -> If > 0 it will be the width of image (Default = 0)
        '                inpHeight -> If > 0 it will be the height of image (Default = 0)
        '                inpDPIx -> If > 0 it will be the horizontal resolution (Default = 0)
        '                inpDPIy -> If > 0 it will be the vertical resolution (Default = 0)
        '    RETURNS:    True or False
        '    ***************************************************************
        Dim imgWidth, imgHeight As Integer
        Dim imgDPIx, imgDPIy As Integer
        imgWidth = inpImage.Width
        imgHeight = inpImage.Height
        imgDPIx = inpDPIx
        imgDPIy = inpDPIy

        Dim rowNo, colNo, runLength, byteCount As Integer

        Dim isBlackPixel As Boolean
        Dim writeBlackPixel As Boolean

        Dim tifFileNum As Integer

        Dim huffCodeString As String

        Dim byteArray() As Byte
        Dim TIFbyteAdress As Long

        Dim inpbitmap As Bitmap
        Dim pixelColor, lastPixelColor As Color
        Dim totalbytecount As Integer

        ' GetPixel needs a Bitmap, so the image is copied into one; this copy is disposed at the
        ' end, while inpImage stays with the caller.
        inpbitmap = New Bitmap(inpImage)

        ' Check DPI
        If imgDPIx = 0 Then imgDPIx = CInt(inpImage.HorizontalResolution)
        If imgDPIy = 0 Then imgDPIy = CInt(inpImage.VerticalResolution)

        ' Only zero means "use the image size". inpWidth and inpHeight must not exceed the bitmap,
        ' since GetPixel throws for coordinates outside it.
        If Not inpWidth = 0 Then imgWidth = inpWidth
        If Not inpHeight = 0 Then imgHeight = inpHeight

        ' Create TIF-File with header and all needed informations except the IMAGEBYTECOUNT des Images
        ' This informations will be added at the end of the conversion
        TIFwrite_AddHeader_Group3(tifFileName, imgWidth, imgHeight, imgDPIx, imgDPIy, 1, TIFbyteAdress)

        ' Open TIF-File to add Pixeldata
        FileNum_OpenBINARY(tifFileName, tifFileNum)
        ' FileNum offsets count from 1 here: file size + 1 is the first byte after the header.
        FileNum_SetCurrentOffset(tifFileNum, FileNum_GetFileSize(tifFileNum) + 1)

        ' Start processing Pixel
        byteCount = 0
        ' A Color from GetPixel never equals the named Color.AliceBlue, because Color equality
        ' also compares known-color identity, so the first pixel of the image is always
        ' classified. lastPixelColor is set only here, before the first row, and then carries over
        ' from row to row.
        lastPixelColor = System.Drawing.Color.AliceBlue

        For rowNo = 0 To imgHeight - 1

            ' Each row starts in the white state with a run of 0, so a row beginning with black
            ' first emits a zero-length white code; Group 3 1D lines always begin with a white
            ' run.
            isBlackPixel = False
            runLength = 0

            huffCodeString = ""
            ' Get next pixeldata

            totalbytecount = 0

            For colNo = 0 To imgWidth - 1
                ' Read Pixel data (only one pixel per call)
                pixelColor = inpbitmap.GetPixel(colNo, rowNo)

                ' Classification runs only when the color differs from the previous pixel; an
                ' unchanged color extends the current run without a new threshold test.
                If Not pixelColor = lastPixelColor Then
                    ' return 1 for black-pixel, 0 for white-pixel
                    writeBlackPixel = CBool(Color_Long_2_1bit(pixelColor.ToArgb, 120))
                    ' check writeBlackPixel
                    If Not writeBlackPixel = isBlackPixel Then
                        ' black-change found -> write Huffman-Code into huffCodeString
                        huffCodeString += CCITT_GetHuffmanRunLengthCode(runLength, isBlackPixel, huffCodeString)
                        ' memorize new tarGet
                        isBlackPixel = Not isBlackPixel
                        ' set new run length
                        runLength = 1
                    Else
                        ' no change - white adds to runLength
                        runLength += 1
                    End If
                Else
                    'pixelvalue and lastpixelvalue are identical - inc runLength
                    runLength += 1
                End If
                lastPixelColor = pixelColor
            Next

            'Last change detected (black/white) - write last Huffman Code
            huffCodeString += CCITT_GetHuffmanRunLengthCode(runLength, isBlackPixel, huffCodeString)
            ' and write EOL
            huffCodeString += CCITT_GetHuffmanRunLengthCode(-1, Nothing, huffCodeString)
            totalbytecount = Len(huffCodeString)

            Dim CompressedByteArray() As Byte
            ' Holds Len(huffCodeString) \ 8 bytes: 40 code characters give indices 0 to 4. A
            ' string under 8 characters gives an empty array, which DC2TIF_BinString2ByteArray
            ' leaves untouched.
            ReDim CompressedByteArray(totalbytecount \ 8 - 1)

            ' byteCount sums exactly the bytes written per row, so the value patched into the
            ' header matches the data length.
            byteCount += totalbytecount \ 8
            ' Make Byte-Array from HuffCode-String read from CCITT_GetHuffmanRunLengthCode
            DC2TIF_BinString2ByteArray(huffCodeString, CompressedByteArray)

            ' Write Pixeldata into TIF-File
            FileNum_Binary_PutBytes(tifFileNum, -1, CompressedByteArray)
            ' DoEvents pumps the message queue once per row so the UI keeps responding during the
            ' per-pixel loop; other event handlers, including ones that call into this class
            ' again, can run here.
            System.Windows.Forms.Application.DoEvents()
            huffCodeString = ""

        Next

        ' convert byteCount to ByteArray for writing to TIF-File
        ReDim byteArray(3)
        ' The ByRef call consumes byteCount; byteArray(0) receives its most significant byte.
        DC2TIF_4BytesFromLONG(byteCount, byteArray(3), byteArray(2), byteArray(1), byteArray(0), False)
        ' Add Value of last Image-Byte into header
        FileNum_Binary_PutBytes(tifFileNum, TIFbyteAdress, byteArray)

        ' Close TIF-File
        FileNum_Close(tifFileNum)

        inpbitmap.Dispose()

        ' No path sets False; failures come out as exceptions.
        Convert_ImageToTIF_Group3_1D = True
    End Function

    ''' <summary>
    ''' Writes only the compressed rows, each ending in EOL, to tifStream; no TIFF header or byte
    ''' count is written, and the stream is neither flushed nor closed here.
    ''' </summary>
    Public Function Convert_DCtoTIFstream_Group3_1D(ByVal imageDC As Int32, _
                                            ByVal dcDPIx As Int32, _
                                            ByVal dcDPIy As Int32, _
                                            ByVal tifStream As Stream, _
                                            Optional ByVal dcWidth As Int32 = 0, _
                                            Optional ByVal dcHeight As Int32 = 0) As Boolean
        '    ***************************************************************
        '    PURPOSE:    Copy given DC as G3 Compressed pixeldata into a stream
        '    PARAMETERS: imageDC -> hDC of source
        '                dcDPIx -> horizontal resolution
        '                dcDPIy -> vertical resolution
        '                tifStream -> Stream for the Group3 1D compressed pixeldata
        '                dcWidth -> If > 0 it will be the width of DC (Default = 0)
        '                dcHeight -> If > 0 it will be the height of DC (Default = 0)
        '    RETURNS:    True or False
        '    ***************************************************************
        Dim rowNo, colNo, runLength, byteCount As Integer

        Dim isBlackPixel As Boolean
        Dim writeBlackPixel As Boolean

        Dim huffCodeString As String
        Dim totalbytecount As Integer

        Dim pixelValue As Int32

        ' Check DC
        If dcWidth < 1 Then modDC.hDC_GetDimensions(imageDC, dcWidth)
        If dcHeight < 1 Then modDC.hDC_GetDimensions(imageDC, , dcHeight)

        ' Start processing Pixel (only one pixel per call)
        Dim lastPixelValue As Int32 = -1

        byteCount = 0

        For rowNo = 0 To dcHeight - 1

            isBlackPixel = False
            runLength = 0
            huffCodeString = "" 'memorize huffman-encoded data here
            totalbytecount = 0

            For colNo = 0 To dcWidth - 1
                ' Read Pixel data (only one pixel per call)
                pixelValue = GetPixel(imageDC, colNo, rowNo)

                ' Reclassifies only when the COLORREF changes. lastPixelValue starts at -1, which
                ' no pixel inside the DC returns, and is set only once, before the first row.
                If Not pixelValue = lastPixelValue Then
                    ' return 1 for black-pixel, 0 for white-pixel
                    writeBlackPixel = CBool(Color_Long_2_1bit(pixelValue, 120))
                    If Not writeBlackPixel = isBlackPixel Then
                        ' black-change found -> write Huffman-Code into huffCodeString
                        huffCodeString += CCITT_GetHuffmanRunLengthCode(runLength, isBlackPixel, huffCodeString)

                        ' memorize new tarGet
                        isBlackPixel = Not isBlackPixel
                        ' set new run length
                        runLength = 1
                    Else
                        ' no change - white adds to runLength
                        runLength += 1
                    End If
                Else
                    ' pixel(value) unchanged - inc run length
                    runLength += 1
                End If
                lastPixelValue = pixelValue
            Next

            'Last change detected (black/white) - write last Huffman Code
            huffCodeString += CCITT_GetHuffmanRunLengthCode(runLength, isBlackPixel, huffCodeString)
            ' and write EOL
            huffCodeString += CCITT_GetHuffmanRunLengthCode(-1, Nothing, huffCodeString)

            totalbytecount = Len(huffCodeString)

            Dim CompressedByteArray() As Byte
            ReDim CompressedByteArray(totalbytecount \ 8 - 1)

            byteCount += totalbytecount \ 8

            ' Make Byte-Array from HuffCode-String read from CCITT_GetHuffmanRunLengthCode
            DC2TIF_BinString2ByteArray(huffCodeString, CompressedByteArray)

            ' Write Pixeldata Stream
            tifStream.Write(CompressedByteArray, 0, totalbytecount \ 8)

            huffCodeString = ""
        Next

        Convert_DCtoTIFstream_Group3_1D = True
    End Function

    ''' <summary>
    ''' Same encoding as the stream variant, but into a TIFF file with header and patched byte
    ''' count; dcDPIx and dcDPIy go into the header unchanged.
    ''' </summary>
    Public Function Convert_DCtoTIF_Group3_1D(ByVal imageDC As Int32, _
                                              ByVal dcDPIx As Int32, _
                                              ByVal dcDPIy As Int32, _
                                              ByVal tifFileName As String, _
                                              Optional ByVal dcWidth As Int32 = 0, _
                                              Optional ByVal dcHeight As Int32 = 0) As Boolean
        '    ***************************************************************
        '    PURPOSE:    Copy given DC to a new G3 Compressed TIFF-image
        '    PARAMETERS: imageDC -> hDC of source
        '                dcDPIx -> horizontal resolution
        '                dcDPIy -> vertical resolution
        '                tifFileName -> Name for new Group3 1D compressed TIF-File
        '                dcWidth -> If > 0 it will be the width of DC (Default = 0)
        '                dcHeight -> If > 0 it will be the height of DC (Default = 0)
        '    RETURNS:    True or False
        '    ***************************************************************
        Dim rowNo, colNo, runLength, byteCount As Integer

        Dim isBlackPixel As Boolean
        Dim writeBlackPixel As Boolean

        Dim tifFileNum As Integer

        Dim huffCodeString As String
        Dim totalbytecount As Integer

        Dim byteArray() As Byte
        Dim TIFbyteAdress As Long
        Dim pixelValue As Int32

        ' Check DC
        If dcWidth < 1 Then modDC.hDC_GetDimensions(imageDC, dcWidth)
        If dcHeight < 1 Then modDC.hDC_GetDimensions(imageDC, , dcHeight)

        'Create TIF-File with header and all needed infos
        'Imagebytecount will be added at the End of Conversion
        modTIF.TIFwrite_AddHeader_Group3(tifFileName, dcWidth, dcHeight, dcDPIx, dcDPIy, 1, TIFbyteAdress)

        ' Open TIF-File to add Pixeldata
        modFileAPI.FileNum_OpenBINARY(tifFileName, tifFileNum)
        modFileAPI.FileNum_SetCurrentOffset(tifFileNum, modFileAPI.FileNum_GetFileSize(tifFileNum) + 1)
        ' Start processing Pixel (only one pixel per call)
        Dim lastPixelValue As Int32 = -1

        byteCount = 0

        For rowNo = 0 To dcHeight - 1

            isBlackPixel = False
            runLength = 0
            huffCodeString = ""     'memorize huffman-encoded data here
            totalbytecount = 0

            For colNo = 0 To dcWidth - 1
                ' Read Pixel data (only one pixel per call)
                pixelValue = GetPixel(imageDC, colNo, rowNo)

                ' Reclassifies only when the COLORREF changes. lastPixelValue starts at -1, which
                ' no pixel inside the DC returns, and is set only once, before the first row.
                If Not pixelValue = lastPixelValue Then
                    ' return 1 for black-pixel, 0 for white-pixel
                    writeBlackPixel = CBool(Color_Long_2_1bit(pixelValue, 120))
                    If Not writeBlackPixel = isBlackPixel Then
                        ' black-change found -> write Huffman-Code into huffCodeString
                        huffCodeString += CCITT_GetHuffmanRunLengthCode(runLength, isBlackPixel, huffCodeString)
                        ' memorize new tarGet
                        isBlackPixel = Not isBlackPixel
                        ' set new run length
                        runLength = 1

                    Else
                        ' no change - white adds to runLength
                        runLength += 1
                    End If
                Else
                    ' pixel(value) unchanged - inc run length
                    runLength += 1
                End If
                lastPixelValue = pixelValue
            Next

            'Last change detected (black/white) - write last Huffman Code
            huffCodeString += CCITT_GetHuffmanRunLengthCode(runLength, isBlackPixel, huffCodeString)
            ' and write EOL
            huffCodeString += CCITT_GetHuffmanRunLengthCode(-1, Nothing, huffCodeString)

            totalbytecount = Len(huffCodeString)

            Dim CompressedByteArray() As Byte
            ReDim CompressedByteArray(totalbytecount \ 8 - 1)

            byteCount += totalbytecount \ 8

            ' Make Byte-Array from HuffCode-String read from CCITT_GetHuffmanRunLengthCode
            DC2TIF_BinString2ByteArray(huffCodeString, CompressedByteArray)

            ' Write Pixeldata into TIF-File
            modFileAPI.FileNum_Binary_PutBytes(tifFileNum, -1, CompressedByteArray)
            System.Windows.Forms.Application.DoEvents()
            huffCodeString = ""
        Next

        ' convert byteCount to ByteArray for writing to TIF-File
        ReDim byteArray(3)
        DC2TIF_4BytesFromLONG(byteCount, byteArray(3), byteArray(2), byteArray(1), byteArray(0), False)
        ' Add Value of last Image-Byte into header
        modFileAPI.FileNum_Binary_PutBytes(tifFileNum, TIFbyteAdress, byteArray)

        ' Close TIF-File
        modFileAPI.FileNum_Close(tifFileNum)
        Convert_DCtoTIF_Group3_1D = True
    End Function


    ''' <summary>
    ''' Rescales to 204×196 dpi and pads or cuts each row to a fax width of 1728, 2048 or 2482
    ''' pixels.
    ''' </summary>
    Public Function Convert_DCtoTIF_Group3_1D_FAX( _
                                    ByVal imageDC As Int32, _
                                            ByVal dcDPIx As Int32, _
                                            ByVal dcDPIy As Int32, _
                                            ByVal tifFileName As String, _
                                            Optional ByVal dcWidth As Int32 = 0, _
                                            Optional ByVal dcHeight As Int32 = 0) As Boolean
        '    ***************************************************************
        '    PURPOSE:    Copy given DC to a new G3 Compressed TIFF-image
        '                Generates a "G3-FAX-Compliant" TIF
        '    PARAMETERS: imageDC -> hDC of source
        '                dcDPIx -> horizontal resolution
        '                dcDPIy -> vertical resolution
        '                tifFileName -> Name for new Group3 1D compressed TIF-File
        '                dcWidth -> If > 0 it will be the width of DC (Default = 0)
        '                dcHeight -> If > 0 it will be the height of DC (Default = 0)
        '    RETURNS:    True or False
        '    ***************************************************************
        Dim rowNo, colNo, runLength, byteCount As Integer

        Dim isBlackPixel As Boolean
        Dim writeBlackPixel As Boolean

        Dim tifFileNum As Integer

        Dim huffCodeString As String
        Dim totalbytecount As Integer

        Dim byteArray() As Byte
        Dim TIFbyteAdress As Long
        Dim pixelValue As Int32

        Dim outputHDC As Int32
        Dim intImageDCwidth As Int32
        Dim intImageDCheight As Int32


        ' Aufgrund der Recherche über die BELLETIA-Dokus:
        ' IOCA-tif reales dpi-muster:
        ' 204 x 196 dpi
        Dim imageDPIx As Int32
        Dim imageDPIy As Int32
        imageDPIx = 204
        imageDPIy = 196

        ' Definition vom BELLETIA-real-moster-tif-Anforderungen:
        '
        ' Fall 1:
        ' breite > 1728 bis 1738 ist 1728 hoch X
        '
        ' breite > 2048 bis 2058 ist 2048 hoch Y
        '
        ' breite > 2482 bis 2492 ist 2482 hoch Z
        '
        ' breite > 2492 stauchen auf 2482
        '
        Dim intRequiredDCWidth As Int32
        Dim XinInch As Double
        Dim XinPixels As Double
        Dim XinPixels_OrgScale As Double
        Dim YinInch As Double
        Dim YinPixels As Double
        Dim YinPixels_OrgScale As Double

        ' Now: First determine New X/Y-percent values (transform to 204x196,then to 100%)
        If dcWidth < 1 Then
            modDC.hDC_GetDimensions(imageDC, dcWidth)
        End If
        If dcHeight < 1 Then
            modDC.hDC_GetDimensions(imageDC, , dcHeight)
        End If
        '
        '
        ' here we get the BELLETIA-196dpi GIF-resolution-values if DC is NOT scaled
        XinInch = dcWidth / dcDPIx ' x in inch
        XinPixels = XinInch * imageDPIx ' x in 204dpi-pixel
        XinPixels_OrgScale = XinPixels * 100.0 / dcWidth ' to get 100% from given original pixels, because we copy non-scaled
        '
        YinInch = dcHeight / dcDPIy
        ' Same for the height: 3300 pixels at 300 dpi become 2156 rows at 196 dpi.
        YinPixels = YinInch * imageDPIy ' x in 196dpi-pixel
        YinPixels_OrgScale = YinPixels * 100.0 / dcHeight ' to get 100% from given original pixels, because we copy non-scaled
        '
        ' Now set new dpi-values to the finally stored tiff-dpi-values
        dcDPIx = imageDPIx
        dcDPIy = imageDPIy
        '


        ' got nu x dpi-percent-rate for source-bitmap-generation, dpi percent values = size-percent values
        intImageDCwidth = CInt(dcWidth * XinPixels_OrgScale / 100.0)
        intImageDCheight = CInt(dcHeight * YinPixels_OrgScale / 100.0)


        ' now copy from given sourcde to a calculated new source-hdc
        '

        ' now copy original source DC to selected, calculated DC-area with calculated resolution (percentage scaling)
        ' this generates HDC of scaled file
        ' copy Source DC to new DC
        outputHDC = hDC_Create(intImageDCwidth, intImageDCheight, 24, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White))
        ' copy original source DC to selected, calculated DC-area with calculated resolution (percentage scaling)
        ' this generates HDC of scaled file
        ' CopySection("Bitmap-Handle to be scaled", "bitmap handle to the scaled", "XSource", "YSource", "Width to be Copied from given source", "height to be copied from given source", "X Destination", "Ydestination", "Scale X in percent", "Scale Y in percent", "correct true color if true")
        hDC_CopySection(imageDC, outputHDC, 0, 0, dcWidth, dcHeight, 0, 0, XinPixels_OrgScale, YinPixels_OrgScale, False)

        ' Every scaled width up to 1738 becomes 1728: narrower rows are padded white, widths 1729
        ' to 1738 lose their rightmost columns, e.g. 1734 drops 6. Above 2492 only the first 2482
        ' columns are encoded.
        If intImageDCwidth <= 1738 Then
            ' Fall 1:
            ' breite > 1728 bis 1738 ist 1728 hoch X
            intRequiredDCWidth = 1728
        ElseIf intImageDCwidth <= 2058 Then
            ' breite > 2048 bis 2058 ist 2048 hoch Y
            intRequiredDCWidth = 2048
        ElseIf intImageDCwidth <= 2492 Then
            ' breite > 2482 bis 2492 ist 2482 hoch Z
            intRequiredDCWidth = 2482
        Else
            ' breite > 2492 stauchen auf 2482
            intRequiredDCWidth = 2482
        End If

        'Create TIF-File with header and all needed infos
        'Imagebytecount will be added at the End of Conversion
        modTIF.TIFwrite_AddHeader_Group3(tifFileName, intRequiredDCWidth, intImageDCheight, imageDPIx, imageDPIy, 1, TIFbyteAdress)

        ' Open TIF-File to add Pixeldata
        modFileAPI.FileNum_OpenBINARY(tifFileName, tifFileNum)
        modFileAPI.FileNum_SetCurrentOffset(tifFileNum, modFileAPI.FileNum_GetFileSize(tifFileNum) + 1)
        ' Start processing Pixel (only one pixel per call)

        byteCount = 0

        For rowNo = 0 To intImageDCheight - 1

            isBlackPixel = False
            runLength = 0
            huffCodeString = ""     'memorize huffman-encoded data here
            totalbytecount = 0

            For colNo = 0 To intRequiredDCWidth - 1
                ' Read Pixel data (only one pixel per call)
                If colNo >= intImageDCwidth Then
                    writeBlackPixel = False
                Else
                    pixelValue = GetPixel(outputHDC, colNo, rowNo)
                    ' No threshold here: any pixel that is not exactly the white of the fill
                    ' becomes black, so grey edges turn black.
                    writeBlackPixel = Not (pixelValue = System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White))
                End If

                ' Each pixel is classified on its own; there is no color cache as in the non-fax
                ' variants.
                If Not writeBlackPixel = isBlackPixel Then
                    ' black-change found -> write Huffman-Code into huffCodeString
                    huffCodeString += CCITT_GetHuffmanRunLengthCode(runLength, isBlackPixel, huffCodeString)
                    ' memorize new tarGet
                    isBlackPixel = Not isBlackPixel
                    ' set new run length
                    runLength = 1

                Else
                    ' no change - white adds to runLength
                    runLength += 1
                End If

            Next

            'Last change detected (black/white) - write last Huffman Code
            huffCodeString += CCITT_GetHuffmanRunLengthCode(runLength, isBlackPixel, huffCodeString)
            ' and write EOL
            huffCodeString += CCITT_GetHuffmanRunLengthCode(-1, Nothing, huffCodeString)

            totalbytecount = Len(huffCodeString)

            Dim CompressedByteArray() As Byte
            ReDim CompressedByteArray(totalbytecount \ 8 - 1)

            byteCount += totalbytecount \ 8

            ' Make Byte-Array from HuffCode-String read from CCITT_GetHuffmanRunLengthCode
            DC2TIF_BinString2ByteArray(huffCodeString, CompressedByteArray)

            ' Write Pixeldata into TIF-File
            modFileAPI.FileNum_Binary_PutBytes(tifFileNum, -1, CompressedByteArray)
            System.Windows.Forms.Application.DoEvents()
            huffCodeString = ""
        Next

        ' convert byteCount to ByteArray for writing to TIF-File
        ReDim byteArray(3)
        DC2TIF_4BytesFromLONG(byteCount, byteArray(3), byteArray(2), byteArray(1), byteArray(0), False)
        ' Add Value of last Image-Byte into header
        modFileAPI.FileNum_Binary_PutBytes(tifFileNum, TIFbyteAdress, byteArray)

        ' Close TIF-File
        modFileAPI.FileNum_Close(tifFileNum)

        ' outputHDC is created by this method and released only here, after the file is closed.
        modDC.hDC_Destroy(outputHDC)
        Convert_DCtoTIF_Group3_1D_FAX = True
    End Function

    ''' <summary>
    ''' Same fax rescaling and width rules as the DC fax variant, for an Image.
    ''' </summary>
    Public Function Convert_ImagetoTIF_Group3_1D_FAX( _
                                    ByRef inpImage As Image, _
                                            ByVal tifFileName As String, _
                                            Optional ByVal inpWidth As Int32 = 0, _
                                            Optional ByVal inpHeight As Int32 = 0, _
                                            Optional ByVal inpDPIx As Int32 = 0, _
                                            Optional ByVal inpDPIy As Int32 = 0) As Boolean
        '    ***************************************************************
        '    PURPOSE:    Copy given Image to a new G3 Compressed TIFF-image
        '                Generates a "G3-FAX-Compliant" TIF
        '    PARAMETERS: inpImage -> Sourceimage for Copy
        '                tifFileName -> Name for new Group3 1D compressed TIF-File
        '                inpWidth -> If > 0 it will be the width of Image (Default = 0)
        '                inpHeight -> If > 0 it will be the height of Image (Default = 0)
        '                inpDPIx -> If > 0 it will be the horizontal DPI (Default = 0 = Use HorizontalResolution of Source-Image)
        '                inpDPIy -> If > 0 it will be the vertical DPI (Default = 0 = Use VerticalResolution of Source-Image)
        '    RETURNS:    True or False
        '    ***************************************************************
        Dim rowNo, colNo, runLength, byteCount As Integer

        Dim isBlackPixel As Boolean
        Dim writeBlackPixel As Boolean

        Dim tifFileNum As Integer

        Dim huffCodeString As String

        Dim byteArray() As Byte
        Dim TIFbyteAdress As Long

        Dim totalbytecount As Integer
        Dim pixelValue As Int32

        ' Aufgrund der Recherche über die BELLETIA-Dokus:
        ' IOCA-tif reales dpi-muster:
        ' 204 x 196 dpi
        Dim imageDPIx As Int32
        Dim imageDPIy As Int32
        imageDPIx = 204
        imageDPIy = 196

        ' Definition vom BELLETIA-real-moster-tif-Anforderungen:
        '
        ' Fall 1:
        ' breite > 1728 bis 1738 ist 1728 hoch X
        '
        ' breite > 2048 bis 2058 ist 2048 hoch Y
        '
        ' breite > 2482 bis 2492 ist 2482 hoch Z
        '
        ' breite > 2492 stauchen auf 2482
        '
        Dim intinpImageUnmodifiedWidth As Int32
        Dim intinpImageUnmodifiedHeight As Int32
        Dim XinInch As Double
        Dim XinPixels As Double ' for unscaled pixel width
        Dim XinPixels_OrgScale As Double
        Dim YinInch As Double
        Dim YinPixels As Double ' for un scaled pixel height
        Dim YinPixels_OrgScale As Double
        Dim blackBitmap As Bitmap
        Dim blackGraphics As System.Drawing.Graphics
        Dim intTiffWidth As Int32

        intinpImageUnmodifiedWidth = inpImage.Width
        intinpImageUnmodifiedHeight = inpImage.Height

        Dim inpbitmap As Bitmap
        inpbitmap = New Bitmap(inpImage)
        ' Check DPI
        If inpDPIx = 0 Then inpDPIx = CInt(inpImage.HorizontalResolution)
        ' inpDPIx and inpDPIy must end up above 0, whether passed or taken from the image; a zero
        ' gives an infinite scale and CInt throws.
        If inpDPIy = 0 Then inpDPIy = CInt(inpImage.VerticalResolution)

        If Not inpWidth = 0 Then intinpImageUnmodifiedWidth = inpWidth
        If Not inpHeight = 0 Then intinpImageUnmodifiedHeight = inpHeight

        ' Now: First determine New X/Y-percent values (transform to 204x196,then to 100%)

        ' here we get the BELLETIA-196dpi GIF-resolution-values if DC is NOT scaled
        XinInch = intinpImageUnmodifiedWidth / inpDPIx ' x in inch
        XinPixels = XinInch * imageDPIx ' x in 204dpi-pixel
        XinPixels_OrgScale = XinPixels * 100.0 / intinpImageUnmodifiedWidth ' to get 100% from given original pixels, because we copy non-scaled
        '
        YinInch = intinpImageUnmodifiedHeight / inpDPIy
        YinPixels = YinInch * imageDPIy ' x in 196dpi-pixel
        YinPixels_OrgScale = YinPixels * 100.0 / intinpImageUnmodifiedHeight ' to get 100% from given original pixels, because we copy non-scaled
        '
        ' Now set new dpi-values to the finally stored tiff-dpi-values
        inpDPIx = imageDPIx
        inpDPIy = imageDPIy
        '


        ' got nu x dpi-percent-rate for source-bitmap-generation, dpi percent values = size-percent values



        ' now copy from given sourcde to a calculated new source-hdc
        '
        intinpImageUnmodifiedWidth = CInt(intinpImageUnmodifiedWidth * XinPixels_OrgScale / 100.0)
        intinpImageUnmodifiedHeight = CInt(intinpImageUnmodifiedHeight * YinPixels_OrgScale / 100.0)


        ' here we copy the source image to the CORRECTLY scaled source-DC, but TIF-dpi-values are WRONG
        blackBitmap = New Bitmap(intinpImageUnmodifiedWidth, intinpImageUnmodifiedHeight)
        blackGraphics = Graphics.FromImage(blackBitmap)
        blackGraphics.DrawImage(inpImage, 0, 0)

        If intinpImageUnmodifiedWidth <= 1738 Then
            ' Fall 1:
            ' breite > 1728 bis 1738 ist 1728 hoch X
            intTiffWidth = 1728
        ElseIf intinpImageUnmodifiedWidth <= 2058 Then
            ' breite > 2048 bis 2058 ist 2048 hoch Y
            intTiffWidth = 2048
        ElseIf intinpImageUnmodifiedWidth <= 2492 Then
            ' breite > 2482 bis 2492 ist 2482 hoch Z
            intTiffWidth = 2482
        Else
            ' breite > 2492 stauchen auf 2482
            intTiffWidth = 2482
        End If

        'Create TIF-File with header and all needed infos
        'Imagebytecount will be added at the End of Conversion
        modTIF.TIFwrite_AddHeader_Group3(tifFileName, intTiffWidth, intinpImageUnmodifiedHeight, imageDPIx, imageDPIy, 1, TIFbyteAdress)

        ' Open TIF-File to add Pixeldata
        modFileAPI.FileNum_OpenBINARY(tifFileName, tifFileNum)
        modFileAPI.FileNum_SetCurrentOffset(tifFileNum, modFileAPI.FileNum_GetFileSize(tifFileNum) + 1)

        byteCount = 0
        ' Start processing Pixel

        For rowNo = 0 To intinpImageUnmodifiedHeight - 1

            isBlackPixel = False
            runLength = 0

            huffCodeString = ""
            ' Get next pixeldata


            totalbytecount = 0
            For colNo = 0 To intTiffWidth - 1
                ' Read Pixel data (only one pixel per call)
                If colNo >= intinpImageUnmodifiedWidth Then
                    writeBlackPixel = False
                Else
                    ' Pixels are read from inpbitmap at these coordinates, so the scaled width and
                    ' height must stay within inpbitmap's size, or GetPixel throws.
                    pixelValue = inpbitmap.GetPixel(colNo, rowNo).ToArgb
                    ' Compares the full ARGB value, alpha included: only opaque pure white is
                    ' white, and a transparent pixel counts as black.
                    writeBlackPixel = Not (pixelValue = System.Drawing.Color.White.ToArgb)
                End If
                ' check writeBlackPixel

                If Not writeBlackPixel = isBlackPixel Then
                    ' black-change found -> write Huffman-Code into huffCodeString
                    huffCodeString += CCITT_GetHuffmanRunLengthCode(runLength, isBlackPixel, huffCodeString)
                    ' memorize new tarGet
                    isBlackPixel = Not isBlackPixel
                    ' set new run length
                    runLength = 1

                Else
                    ' no change - white adds to runLength
                    runLength += 1
                End If
            Next

            'Last change detected (black/white) - write last Huffman Code
            huffCodeString += CCITT_GetHuffmanRunLengthCode(runLength, isBlackPixel, huffCodeString)
            ' and write EOL
            huffCodeString += CCITT_GetHuffmanRunLengthCode(-1, Nothing, huffCodeString)
            totalbytecount = Len(huffCodeString)

            Dim CompressedByteArray() As Byte
            ReDim CompressedByteArray(totalbytecount \ 8 - 1)

            byteCount += totalbytecount \ 8
            ' Make Byte-Array from HuffCode-String read from CCITT_GetHuffmanRunLengthCode
            DC2TIF_BinString2ByteArray(huffCodeString, CompressedByteArray)

            ' Write Pixeldata into TIF-File
            modFileAPI.FileNum_Binary_PutBytes(tifFileNum, -1, CompressedByteArray)
            System.Windows.Forms.Application.DoEvents()
            huffCodeString = ""

        Next

        ' convert byteCount to ByteArray for writing to TIF-File
        ReDim byteArray(3)
        DC2TIF_4BytesFromLONG(byteCount, byteArray(3), byteArray(2), byteArray(1), byteArray(0), False)
        ' Add Value of last Image-Byte into header
        modFileAPI.FileNum_Binary_PutBytes(tifFileNum, TIFbyteAdress, byteArray)

        ' Close TIF-File
        modFileAPI.FileNum_Close(tifFileNum)
        blackBitmap.Dispose()
        blackGraphics.Dispose()
        inpbitmap.Dispose()

        Convert_ImagetoTIF_Group3_1D_FAX = True
    End Function

    ''' <summary>
    ''' Packs the '0'/'1' code string into bytes, most significant bit first, 24 characters at a
    ''' time. Example: "000000010000000000000011" becomes bytes 1, 0, 3 at positions 0, 1, 2. The
    ''' destination must already be sized; bytes past its upper bound are skipped, never grown.
    ''' </summary>
    Private Sub DC2TIF_BinString2ByteArray(ByVal binString As String, ByRef byteArray() As Byte)
        '    ***************************************************************
        '    PURPOSE:    Copy variable length Bin-String to a byte-array
        '    PARAMETERS: binString -> bin-string to be copied
        '                byteArray -> converted byte-array
        '    RETURNS:
        '    ***************************************************************

        Dim binByteArrayPos, binStringPos, binStringSourceLen, binLongMaxVar As Integer
        Dim lowByteVar, highByteVar As Integer
        Dim byteLen = 24
        ' "/" is floating division; CInt turns 24/8 into 3 bytes per chunk.
        Dim byteCount = CInt(byteLen / 8)
        Dim byteCountIndex, byteArrayIndex As Integer

        byteCountIndex = byteCount - 1
        highByteVar = -1 ' Setting minimum variable Valuer for type-identification
        ' Check if Highbyte of byteArray contains anything for filling
        ' makes highByteVar = Maximum Index of destination byteArray
        On Error Resume Next
        ' If byteArray is Nothing, UBound raises, the error is swallowed and highByteVar stays -1,
        ' so the sub returns without writing; an array from ReDim x(-1) also gives -1.
        highByteVar = UBound(byteArray)
        On Error GoTo 0
        If highByteVar = -1 Then Exit Sub
        ' Get LBound of byteArray
        lowByteVar = LBound(byteArray)
        binByteArrayPos = 0

        ' Now transfer the String-byteValue into byteArray
        ' loop over complete String
        ' Maybe odd behaviour at higher start-vars than 0 after binLongVar = DC2TIF_BinString2Long (Mid(binString, binPos, byteLen))
        ' because of cut of higher bytes of binLongVar 
        For binStringPos = 1 To Len(binString) Step byteLen
            ' take byteLen of bin-String (Max 32 Bit = Integer)
            ' convert to Long-number (that's why Microsoft uses conversion functions from Hex or Bin to Long even for binArray-String functions)
            binLongMaxVar = DC2TIF_BinString2Long(Mid(binString, binStringPos, byteLen))
            ' loop from highbyte = 0 to highbyte = 3 (Integer)
            For byteArrayIndex = 0 To byteCountIndex
                ' transfer low 8 bits from binLongVar into variable length byte-Array from left to right
                binStringSourceLen = binByteArrayPos + byteCountIndex - byteArrayIndex
                If Not binStringSourceLen > highByteVar Then
                    byteArray(binStringSourceLen) = CByte(binLongMaxVar Mod 256)
                    ' cut lower byte and prepare next byte in high-byte-position
                    binLongMaxVar = CInt(binLongMaxVar - byteArray(binStringSourceLen)) \ 256
                End If
            Next
            binByteArrayPos += byteCount
        Next
    End Sub
#Region "Binary 2-long, long 2 4 bytes conversion"
    ''' <summary>
    ''' With ReverseBits False the rightmost character weighs 1, the next 2, and so on: "101" gives
    ''' 5, "110" gives 6, and with ReverseBits True "110" gives 3. binFactor doubles after every
    ''' character, so 31 or more characters push it past Int32; the only caller passes at most 24.
    ''' </summary>
    Private Function DC2TIF_BinString2Long(ByRef sBin As String, Optional ByVal ReverseBits As Boolean = False) As Int32
        '    ***************************************************************
        '    PURPOSE:    Convert any Binary String in String-type into long
        '                To convert String to Long, read all Chars from Left to right and make for every bin-digit with value 1
        '                a calculated power of two with the number of the Digit counted from right to left
        '    PARAMETERS: sBIN -> Binary String
        '                ReverseBits (Optional) -> reverses Binary String
        '    RETURNS:    Integer with converted Value of String
        '    ***************************************************************
        Dim posCurrent, sBinLen, lngResult, binFactor, i, binPos, stepValue As Integer

        ' Preset values
        lngResult = 0

        'Indicates when to start processing
        stepValue = 0
        'Start position, end position and step of the loop
        If ReverseBits Then
            posCurrent = 1 'Start Position
            sBinLen = Len(sBin)
            i = 1
        Else
            posCurrent = Len(sBin) 'Start Position
            sBinLen = 1
            i = -1
        End If

        'Start increment of loop values
        binFactor = 1  ' Start factor which will be increment with functino
        ' Start loop for increment of power of 2

        For binPos = posCurrent To sBinLen Step i
            ' only make calculation if Bit value of string is 1
            If StrComp(Mid(sBin, binPos, 1), "1") = 0 Then
                lngResult = lngResult + binFactor
            End If
            stepValue = stepValue + 1
            binFactor = binFactor * 2
        Next
        ' return Value
        DC2TIF_BinString2Long = lngResult
    End Function

    ''' <summary>
    ''' longVar is ByRef and is consumed: the caller's variable is left holding the shifted-down
    ''' remainder, and the callers do not read byteCount afterwards. With reverseBytes False the
    ''' parameters get the bytes crosswise: ByteHigh receives the low byte. The callers pass
    ''' byteArray(3) as ByteHigh, so byteArray(0) ends up most significant: 1000 (hex 3E8) gives {0,
    ''' 0, 3, 232}.
    ''' </summary>
    Private Sub DC2TIF_4BytesFromLONG(ByRef longVar As Int32, ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte, _
                                    ByVal reverseBytes As Boolean)
        '    ***************************************************************
        '    PURPOSE:    Convert any Integer value to a 4 bytes divided Integer
        '                1. Divide into / 256, keep rest, round down --> rest = Low-type
        '                2. Divide rounded-down-Integer into / 256, keep rest, round down --> rest = Midlow-type
        '                3. Divide rounded-down-Integer into / 256, keep rest, round down --> rest = Midhigh-type
        '                4. Divide rounded-down-Integer into / 256, keep rest, round down --> rest = High-type
        '    PARAMETERS: longVar -> Variable Integer value
        '                ByteHigh -> High Byte Value
        '                ByteMidH -> Mid High Byte Value
        '                ByteMidL -> Mid Low Byte Value
        '                ByteLow -> Low Byte Value
        '    RETURNS:    Modified values of ByteHigh ... ByteLow
        '    ***************************************************************
        Dim rByteHigh As Integer
        Dim rByteMidL As Integer
        Dim rByteMidH As Integer
        Dim rByteLow As Integer

        If longVar > 0 Then
            ' for integer values > 0
            rByteLow = longVar Mod 256
            longVar = CInt(longVar - rByteLow) \ 256
            rByteMidL = longVar Mod 256
            longVar = CInt(longVar - rByteMidL) \ 256
            rByteMidH = longVar Mod 256
            longVar = CInt(longVar - rByteMidH) \ 256
            rByteHigh = longVar Mod 256
        Else
            ' for negative long values
            ' first step: remove bit variable to keep highest bit to restore it after
            '             decoding of all bytes, this is very important
            longVar = longVar Xor Int32.MinValue 'Remove mxs bit
            rByteLow = longVar Mod 256
            longVar = CInt(longVar - rByteLow) \ 256
            rByteMidL = longVar Mod 256
            longVar = CInt(longVar - rByteMidL) \ 256
            rByteMidH = longVar Mod 256
            longVar = CInt(longVar - rByteMidH) \ 256

            ' ***************************************************************************************
            ' should be done with highest Bit
            longVar = longVar Or 128 'Set estimated highest bit
            ' ***************************************************************************************
            rByteHigh = longVar Mod 256
        End If

        If reverseBytes Then
            ByteHigh = CByte(rByteHigh)
            ByteMidH = CByte(rByteMidH)
            ByteMidL = CByte(rByteMidL)
            ByteLow = CByte(rByteLow)
        Else
            ByteHigh = CByte(rByteLow)
            ByteMidH = CByte(rByteMidL)
            ByteMidL = CByte(rByteMidH)
            ByteLow = CByte(rByteHigh)
        End If
    End Sub


#End Region

End Class
