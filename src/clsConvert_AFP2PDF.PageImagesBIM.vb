Partial Friend Class clsConvert_AFP2PDF

#Region "    Private Members"

#End Region


#Region "PGD FUNCTIONS - BIM (Begin Image)"

    ''' <summary>
    ''' Walks the structured fields of one image object from bimFieldOffset until End Image, a
    ''' non-positive field length, or the end of the AFP file. Descriptor fields (OBP, OBD, IDD,
    ''' MIO) only store values in locals, and each Image Pixel Data field is turned into PDF image
    ''' resources from whatever values have been stored so far. Descriptors therefore must come
    ''' before the IPD fields that depend on them. addXpos/addYpos shift every placed image, and
    ''' bimBytesRead returns the distance walked.
    ''' </summary>
    Private Sub AFP2PDF_DoPGD_GetPageImages_BIM(ByVal bimFieldOffset As Long, ByRef bimBytesRead As Long, ByVal addXpos As Integer, ByVal addYpos As Integer)

        'THIS FUNCTION RETURNS THE NUMBER OF BYTES READ FROM AFP FILE

        'Handled Structured Fields:     BASIC:          EXTENDED
        'BIM - Begin Image              OK
        'IDD - Image Data Descriptor                    OK
        'IPD - Image Picture Data                       OK
        'MIO - Mode Set IO                              OK
        'OBD - Object Area Data                         OK
        'OBP - Object area Position                     OK
        'EIM - End Image                                OK

        bimBytesRead = 0

        Dim newfld As Boolean
        Dim uFieldBytes() As Byte
        Dim fldLen As Integer
        Dim fldId As Integer

        ' Read position in the AFP file; each pass adds the current field's length, and
        ' bimBytesRead is computed from it at the end.
        Dim currOffset As Long = bimFieldOffset

        ' Tile number of the tile whose image data is currently open in the method-131 path;
        ' starting at -1 makes the first IPD always count as a new tile.
        Dim tleIndex As Integer = -1

        ' True while a PDF image data stream is open and IPD bytes are being appended to it; the
        ' 130 and 131 paths set it, and End Image checks it to close the stream.
        Dim isImageT6encodingBegun As Boolean = False
        Dim isAllWhiteData As Boolean = False

        Dim ieIDDmeasUnit As Integer
        Dim ieIDDheightOfimageTileBB As Integer
        Dim ieIDDwidthOfimageTileBB As Integer
        Dim ieIDDxResolution As Integer
        Dim ieIDDyResolution As Integer
        Dim ieIDDcolorCode As Integer
        Dim ieIDDncomps As Integer
        Dim ieIDDcompMethod As Integer

        Dim xresIDD As Double
        Dim yresIDD As Double

        Dim ieMIOData As Byte

        Dim ieIPDencodingMethod As Byte
        Dim ieIPDreverseBits As Boolean
        Dim ieIPDotherFlag As Boolean
        Dim ieIPDwidth As Integer
        Dim ieIPDheight As Integer
        Dim ieIPDresX As Integer
        Dim ieIPDresY As Integer
        Dim bandNum As Integer
        Dim tileNum As Integer
        Dim imageDataLen As Integer
        ' Whole-image data gathered from the file by the tile-and-band reader or by the JPEG
        ' export, as opposed to the single-field bytes in uBitDataRemaining.
        Dim uImageData(0) As Byte
        Dim newFieldComplete As Boolean
        ' Pixel bytes of the current IPD field only, with their count in lenBitDataRemaining; both
        ' are refilled by each IPD parse.
        Dim uBitDataRemaining(0) As Byte
        Dim lenBitDataRemaining As Integer

        Dim ieOBPxPos As Integer
        Dim ieOBPyPos As Integer
        Dim ieOBPviewPortXoff As Integer
        Dim ieOBPviewPortYoff As Integer
        Dim ieOBPviewPortXsize As Integer
        Dim ieOBPviewPortYsize As Integer
        Dim ieOBPreslevelIndicator As Integer
        Dim ieOBPplaneOrientation As Integer

        Dim ieOBDxSizeObjectArea As Integer
        Dim ieOBDySizeObjectArea As Integer
        Dim ieOBDxUnits As Integer
        Dim ieOBDyUnits As Integer

        Dim imgFileName As String = ""


        'WS IMAGE OBJECT
        Dim imgObWidth As Integer
        Dim imgObHeight As Integer
        Dim imgObBitsPerPixel As Integer
        Dim imgObXpos As Integer
        Dim imgObYpos As Integer
        Dim imgObRed As Integer
        Dim imgObGreen As Integer
        Dim imgObBlue As Integer
        Dim imgObImageFormat As Integer
        ' Declared outside the loop, so a name returned while handling the first IPD stays set and
        ' lets later IPDs of the same image append their bytes.
        Dim rtnImgName As String = ""

        ' One resource or file name per tile in the method-131 path; imgNameIdx is both the next
        ' free slot and the count, and a count of four triggers the transparency group at End
        ' Image.
        Dim imgName() As String
        Dim imgNameIdx As Integer
        ReDim imgName(0)

        Dim jpgBitmap As Bitmap
        Dim jpgFileStream As IO.MemoryStream

        ' Stops once the read position passes the file size, even if End Image was never found.
        Do Until currOffset > AFP2PDF_CurrFileState.afpFileSize
            newfld = modAFP.AFPfile_ReadField(AFP2PDF_CurrFileState.afpFileName, currOffset, fldId, fldLen, AFP2PDF_CurrFileState.afpFileNumber)
            ' A False result is not acted on; only a non-positive length ends the walk, which also
            ' keeps the loop from repeating the same offset forever.
            If newfld = False Then

                'PROBABLY AT END-OF-FILE
            End If
            If fldLen <= 0 Then
                Exit Do
            End If

            Select Case fldId
                Case &HD3A9FB 'End Image

                    ' Closes an open method-130 or method-131 image stream with the byte total
                    ' accumulated in imgObBitsPerPixel; when imgFileName is set, no stream was
                    ' opened and nothing is closed.
                    If isImageT6encodingBegun = True And imgFileName = "" Then
                        modPDF.PDFwrite_AddRes_EndImageData("", imgObBitsPerPixel, AFP2PDF_CurrFileState.pdfFileNumber)
                    End If

                    ' Once four tile names have been collected, adds an 8-bit page image sized in
                    ' pixels as area * DPI / units (e.g. area 600, units 300, pgdDPIx 1440 gives
                    ' 2880) and a transparency group over the four names sized in points as area *
                    ' 72 / DPI.
                    If (ieIDDcompMethod = 131) And (ieIDDncomps = 32) AndAlso (imgNameIdx = 4) Then
                        rtnImgName = AFP2PDF_DoPGD_AddPageImage(8, CInt((ieOBDxSizeObjectArea * AFP2PDF_CurrPageState.pgdDPIx) / ieOBDxUnits), CInt((ieOBDySizeObjectArea * AFP2PDF_CurrPageState.pgdDPIy) / ieOBDyUnits), ieOBPxPos + addXpos, ieOBPyPos + addYpos, 0, 0, 0, 0, 0, uBitDataRemaining, 0, "", False, ieOBPreslevelIndicator)
                        If Not rtnImgName = "" Then
                            modPDF.PDFwrite_AddRes_TransparencyGroup("", rtnImgName, imgName, 4, CDbl((ieOBDxSizeObjectArea * 72)) / AFP2PDF_CurrPageState.pgdDPIx, CDbl((ieOBDySizeObjectArea * 72)) / AFP2PDF_CurrPageState.pgdDPIy, "GS1", AFP2PDF_CurrFileState.pdfFileNumber)
                        End If
                    End If

                    ' The End Image field itself is counted into bimBytesRead before leaving the
                    ' loop.
                    currOffset += fldLen
                    Exit Do

                Case &HD3AC6B 'Object Area Position
                    ' Each descriptor case reads the whole field at currOffset into a buffer of
                    ' its length and hands it to the matching modAFP parser; the parsed values
                    ' stay in locals for later IPD fields.
                    ReDim uFieldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, currOffset, -1, uFieldBytes)
                    modAFP.AFP_GetOBPinfo_Bytes(uFieldBytes, ieOBPxPos, ieOBPyPos, ieOBPreslevelIndicator, ieOBPviewPortXoff, ieOBPviewPortYoff, ieOBPviewPortXsize, ieOBPviewPortYsize, ieOBPplaneOrientation, 0)

                Case &HD3A66B 'Object Area Data
                    ReDim uFieldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, currOffset, -1, uFieldBytes)
                    modAFP.AFP_GetOBDinfo_Bytes(uFieldBytes, fldLen, ieOBDxSizeObjectArea, ieOBDySizeObjectArea, ieOBDxUnits, ieOBDyUnits, 0)

                Case &HD3A6FB 'Image Data Descriptor
                    ReDim uFieldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, currOffset, -1, uFieldBytes)
                    modAFP.AFP_GetIDDinfo_Bytes(uFieldBytes, fldLen, ieIDDwidthOfimageTileBB, ieIDDheightOfimageTileBB, ieIDDxResolution, ieIDDyResolution, ieIDDmeasUnit, ieIDDcolorCode)

                    modAFP.AFP_ColorCode2ColorRGB(ieIDDcolorCode, imgObRed, imgObGreen, imgObBlue)
                    ' Ratio of page DPI to image resolution, used below as CInt(area * xresIDD);
                    ' e.g. pgdDPIx 1440 with ieIDDxResolution 240 gives 6.0, so an area of 100
                    ' becomes 600.
                    xresIDD = AFP2PDF_CurrPageState.pgdDPIx / ieIDDxResolution
                    yresIDD = AFP2PDF_CurrPageState.pgdDPIy / ieIDDyResolution


                ' Field parsed by the MIO routine; its single byte ieMIOData picks which of the
                ' method-3 branches below runs.
                Case &HD3ABFB
                    ReDim uFieldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, currOffset, -1, uFieldBytes)
                    modAFP.AFP_GetMIOinfo_Bytes(uFieldBytes, fldLen, ieMIOData)

                Case &HD3EEFB 'Image Pixel Data
                    ReDim uFieldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, currOffset, -1, uFieldBytes)
                    ' The parser is given locals for encoding, bit-reversal flag, IPD size and
                    ' resolution, band and tile numbers, and this field's pixel bytes with their
                    ' count; the code below treats them as this field's values.
                    modAFP.AFP_GetIPDinfo_Bytes(uFieldBytes, fldLen, ieIPDencodingMethod, False, ieIPDreverseBits, ieIPDotherFlag, ieIPDwidth, ieIPDheight, ieIPDresX, ieIPDresY, bandNum, tileNum, uBitDataRemaining, lenBitDataRemaining, newFieldComplete)

                    ' Only an IPD with a nonzero encoding overrides the compression method and
                    ' component count; IPDs carrying zero keep the values set earlier.
                    If ieIPDencodingMethod > 0 Then
                        ieIDDcompMethod = ieIPDencodingMethod
                        ieIDDncomps = bandNum
                    End If


                    ' For mode 32 the object area is passed to Math_ScaleSize as both input and
                    ' output, so every later size in this field uses the scaled area.
                    If ieMIOData = 32 Then
                        Math_ScaleSize(ieIDDwidthOfimageTileBB, ieIDDheightOfimageTileBB, ieOBDxSizeObjectArea, ieOBDySizeObjectArea, ieOBDxSizeObjectArea, ieOBDySizeObjectArea)
                    End If


                    ' compMethod picks the output: 3 emits one-bit rasters or fill patterns, 1
                    ' renders the object and embeds it as JPEG, 130 streams data into a TIFF Group
                    ' 4 image, and 131 streams per-tile data into 8-bit JPEG images with CMYK
                    ' colour spaces.
                    Select Case ieIDDcompMethod
                        Case 3
                            If ieMIOData = 80 Then 'FILL
                                If ieIPDreverseBits Then
                                    ' Bits are reversed in place before the bytes are tested or
                                    ' written, so the white check and the pattern both see the
                                    ' corrected order.
                                    ArrayB_ReverseBitsInBytes(uBitDataRemaining, 0, lenBitDataRemaining)
                                End If

                                'DO THE PREVIOUS DATA CONTAIN THE WHITE FILL DATA?
                                isAllWhiteData = False

                                ' For one band, the whole image data is read from the BIM start,
                                ' and its first lenBitDataRemaining bytes are checked.
                                ' ArrayB_FindNonMatchingByte returning -1 means every checked byte
                                ' is 255. For more bands only the total length is measured, with
                                ' no bytes returned, and the image is never treated as white.
                                If bandNum <= 1 Then
                                    modAFP.AFPread_GetObjectInfo_BIM_TileAndBand(AFP2PDF_CurrFileState.afpFileName, bimFieldOffset, 0, 0, 0, imageDataLen, uImageData, AFP2PDF_CurrFileState.afpFileNumber)
                                    If ArrayB_FindNonMatchingByte(uImageData, 0, lenBitDataRemaining, 255) = -1 Then
                                        'ALL WHITE DATA
                                        isAllWhiteData = True
                                    End If
                                Else
                                    imageDataLen = AFP2PDF_DoPGD_GetPageImages_BIM_GetTotalImageDataLen(bimFieldOffset, 0, False, uImageData)
                                End If


                                If isAllWhiteData = True Then

                                    ' Only the first byte of uBitDataRemaining is passed for the
                                    ' 1x1 image; the object area scaled by xresIDD/yresIDD sets
                                    ' its displayed size.
                                    lenBitDataRemaining = 1

                                    rtnImgName = AFP2PDF_DoPGD_AddPageImage(1, 1, 1, ieOBPxPos + addXpos, ieOBPyPos + addYpos, imgObRed, imgObGreen, imgObBlue, CInt(ieOBDxSizeObjectArea * xresIDD), CInt(ieOBDySizeObjectArea * yresIDD), uBitDataRemaining, lenBitDataRemaining, "", False, ieOBPreslevelIndicator)
                                    If Not rtnImgName = "" Then
                                        If bandNum <= 1 Then
                                            modPDF.PDFwrite_AddRes_RasterBytes_1bit("", ieIDDwidthOfimageTileBB, ieIDDheightOfimageTileBB, uImageData, imageDataLen, rtnImgName, AFP2PDF_CurrFileState.pdfFileNumber)
                                        End If
                                    End If

                                Else

                                    ' A non-white fill becomes a one-bit page image whose IPD
                                    ' bytes are later written as a tiling pattern; this call is
                                    ' the only one in the fill path passing True in that argument
                                    ' position.
                                    rtnImgName = AFP2PDF_DoPGD_AddPageImage(1, _
                                                        CInt((ieOBDxSizeObjectArea * AFP2PDF_CurrPageState.pgdDPIx) / ieOBDxUnits), _
                                                        CInt((ieOBDySizeObjectArea * AFP2PDF_CurrPageState.pgdDPIy) / ieOBDyUnits), _
                                                        ieOBPxPos + addXpos, _
                                                        ieOBPyPos + addYpos, _
                                                        imgObRed, _
                                                        imgObGreen, _
                                                        imgObBlue, _
                                                        CInt(ieOBDxSizeObjectArea * xresIDD), _
                                                        CInt(ieOBDySizeObjectArea * yresIDD), _
                                                        uBitDataRemaining, _
                                                        lenBitDataRemaining, "", True, ieOBPreslevelIndicator)
                                    ' Tile size and step in points are pixels * 72 / DPI, e.g. 8
                                    ' pixels at 1440 DPI gives 0.4. The y origin is flipped from
                                    ' the top-down AFP position, e.g. 1440 at 1440 DPI on a
                                    ' 792-point page gives 720. Only bandNum up to 1 or exactly 8
                                    ' writes a pattern.
                                    If Not rtnImgName = "" Then
                                        If bandNum <= 1 Then
                                            modPDF.PDFwrite_AddRes_ColoredTilePatternBytes_1bit("", rtnImgName, _
                                                imgObRed, imgObGreen, imgObBlue, uBitDataRemaining, lenBitDataRemaining, _
                                                ieIPDwidth, _
                                                ieIPDheight, _
                                                (ieIPDwidth * 72) / AFP2PDF_CurrPageState.pgdDPIx, _
                                                (ieIPDheight * 72) / AFP2PDF_CurrPageState.pgdDPIy, _
                                                (ieIPDwidth * 72) / AFP2PDF_CurrPageState.pgdDPIx, _
                                                (ieIPDheight * 72) / AFP2PDF_CurrPageState.pgdDPIy, _
                                                ((ieOBPxPos + addXpos) * 72) / AFP2PDF_CurrPageState.pgdDPIx, _
                                                AFP2PDF_CurrPageState.pdfPageHeight - ((ieOBPyPos + addYpos) * 72) / AFP2PDF_CurrPageState.pgdDPIy, _
                                                AFP2PDF_CurrFileState.pdfFileNumber)
                                        ElseIf bandNum = 8 Then
                                            modPDF.PDFwrite_AddRes_ColoredTilePatternBytes_8bitGrey("", rtnImgName, _
                                                imgObRed, imgObGreen, imgObBlue, uBitDataRemaining, lenBitDataRemaining, _
                                                ieIPDwidth, _
                                                ieIPDheight, _
                                                (ieIPDwidth * 72) / AFP2PDF_CurrPageState.pgdDPIx, _
                                                (ieIPDheight * 72) / AFP2PDF_CurrPageState.pgdDPIy, _
                                                (ieIPDwidth * 72) / AFP2PDF_CurrPageState.pgdDPIx, _
                                                (ieIPDheight * 72) / AFP2PDF_CurrPageState.pgdDPIy, _
                                                ((ieOBPxPos + addXpos) * 72) / AFP2PDF_CurrPageState.pgdDPIx, _
                                                AFP2PDF_CurrPageState.pdfPageHeight - ((ieOBPyPos + addYpos) * 72) / AFP2PDF_CurrPageState.pgdDPIy, _
                                                AFP2PDF_CurrFileState.pdfFileNumber)

                                        End If
                                    End If
                                End If
                            End If

                            ' Mode 16 always reads the whole image data and writes it as a one-bit
                            ' raster sized by the IPD width and height, but only for a single
                            ' band.
                            If ieMIOData = 16 Then
                                If ieIPDreverseBits Then
                                    ArrayB_ReverseBitsInBytes(uBitDataRemaining, 0, lenBitDataRemaining)
                                End If
                                modAFP.AFPread_GetObjectInfo_BIM_TileAndBand(AFP2PDF_CurrFileState.afpFileName, bimFieldOffset, 0, 0, 0, imageDataLen, uImageData, AFP2PDF_CurrFileState.afpFileNumber)
                                rtnImgName = AFP2PDF_DoPGD_AddPageImage(1, CInt((ieOBDxSizeObjectArea * AFP2PDF_CurrPageState.pgdDPIx) / ieOBDxUnits), CInt((ieOBDySizeObjectArea * AFP2PDF_CurrPageState.pgdDPIy) / ieOBDyUnits), ieOBPxPos + addXpos, ieOBPyPos + addYpos, imgObRed, imgObGreen, imgObBlue, CInt(ieOBDxSizeObjectArea * xresIDD), CInt(ieOBDySizeObjectArea * yresIDD), uImageData, imageDataLen, "", False, ieOBPreslevelIndicator)
                                If Not rtnImgName = "" Then
                                    If bandNum <= 1 Then
                                        modPDF.PDFwrite_AddRes_RasterBytes_1bit("", ieIPDwidth, ieIPDheight, uImageData, imageDataLen, rtnImgName, AFP2PDF_CurrFileState.pdfFileNumber)
                                    End If
                                End If
                            End If

                            ' Mode 32 differs from mode 16 by sizing both the page image and the
                            ' raster from the IDD tile box instead of the object area and IPD
                            ' size.
                            If ieMIOData = 32 Then
                                If ieIPDreverseBits Then
                                    ArrayB_ReverseBitsInBytes(uBitDataRemaining, 0, lenBitDataRemaining)
                                End If
                                modAFP.AFPread_GetObjectInfo_BIM_TileAndBand(AFP2PDF_CurrFileState.afpFileName, bimFieldOffset, 0, 0, 0, imageDataLen, uImageData, AFP2PDF_CurrFileState.afpFileNumber)
                                rtnImgName = AFP2PDF_DoPGD_AddPageImage(1, CInt((ieIDDwidthOfimageTileBB * AFP2PDF_CurrPageState.pgdDPIx) / ieOBDxUnits), CInt((ieIDDheightOfimageTileBB * AFP2PDF_CurrPageState.pgdDPIy) / ieOBDyUnits), ieOBPxPos + addXpos, ieOBPyPos + addYpos, imgObRed, imgObGreen, imgObBlue, CInt(ieOBDxSizeObjectArea * xresIDD), CInt(ieOBDySizeObjectArea * yresIDD), uImageData, imageDataLen, "", False, ieOBPreslevelIndicator)
                                If Not rtnImgName = "" Then
                                    If bandNum <= 1 Then
                                        modPDF.PDFwrite_AddRes_RasterBytes_1bit("", ieIDDwidthOfimageTileBB, ieIDDheightOfimageTileBB, uImageData, imageDataLen, rtnImgName, AFP2PDF_CurrFileState.pdfFileNumber)
                                    End If
                                End If
                            End If


                        Case 1
                            Dim byDev As Integer
                            Dim itmp1 As Integer
                            byDev = 0
                            itmp1 = 0

                            Dim jpeMap As clsConvert_AFP2DC
                            ' A new renderer is created for each image; byDev is passed to
                            ' AFP2DC_DrawBIM and then used as the device to export and to destroy.
                            jpeMap = New clsConvert_AFP2DC

                            'DRAW BITMAP IMAGE TO VIRTUAL DEVICE
                            jpeMap.AFP2DC_DrawBIM(AFP2PDF_CurrFileState.afpFileNumber, CInt(bimFieldOffset), AFP2PDF_CurrFileState.afpFileSize, byDev, imgObWidth, imgObHeight, imgObXpos, imgObYpos, 0, 0, imgObImageFormat, 0, -1)

                            ' the drawn image is taken from the memory DC through a stream
                            jpgFileStream = New System.IO.MemoryStream
                            ' The device is exported as PNG, reloaded, given the OBD units as its
                            ' resolution, then re-encoded as JPEG into a new MemoryStream; those
                            ' JPEG bytes are what get embedded.
                            hDC_SaveToStream(byDev, jpgFileStream, System.Drawing.Imaging.ImageFormat.Png)
                            jpgFileStream.Position = 0
                            jpgBitmap = New System.Drawing.Bitmap(System.Drawing.Image.FromStream(jpgFileStream))

                            jpgBitmap.SetResolution(ieOBDxUnits, ieOBDyUnits)

                            jpgFileStream = New System.IO.MemoryStream

                            jpgBitmap.Save(jpgFileStream, System.Drawing.Imaging.ImageFormat.Jpeg)
                            jpgBitmap.Dispose()
                            jpgFileStream.Position = 0
                            jpgBitmap = System.Drawing.Bitmap.FromStream(jpgFileStream)

                            ' imgObBitsPerPixel briefly holds the JPEG byte count to size
                            ' uImageData, and imageDataLen gets the same count.
                            imgObBitsPerPixel = CType(jpgFileStream.Length, Integer)
                            ReDim uImageData(imgObBitsPerPixel - 1)
                            jpgFileStream.Position = 0
                            jpgFileStream.Read(uImageData, 0, CInt(jpgFileStream.Length))

                            imageDataLen = CInt(jpgFileStream.Length)

                            ' Within the size limit the JPEG bytes and imgFileName go to
                            ' AddPageImage; otherwise it gets an empty buffer with length zero and
                            ' imgFileName is cleared.
                            If imageDataLen <= AFP2PDF_MaxImageComparisonSize And imageDataLen > 0 Then
                                rtnImgName = AFP2PDF_DoPGD_AddPageImage(24, _
                                    CInt((ieOBDxSizeObjectArea * AFP2PDF_CurrPageState.pgdDPIx) / ieOBDxUnits), _
                                    CInt((ieOBDySizeObjectArea * AFP2PDF_CurrPageState.pgdDPIy) / ieOBDyUnits), _
                                    ieOBPxPos + addXpos, _
                                    ieOBPyPos + addYpos, _
                                    imgObRed, imgObGreen, imgObBlue, 0, 0, uImageData, imageDataLen, imgFileName, False, _
                                    ieOBPreslevelIndicator)
                            Else

                                rtnImgName = AFP2PDF_DoPGD_AddPageImage(24, _
                                    CInt((ieOBDxSizeObjectArea * AFP2PDF_CurrPageState.pgdDPIx) / ieOBDxUnits), _
                                    CInt((ieOBDySizeObjectArea * AFP2PDF_CurrPageState.pgdDPIy) / ieOBDyUnits), _
                                    ieOBPxPos + addXpos, _
                                    ieOBPyPos + addYpos, imgObRed, _
                                    imgObGreen, imgObBlue, 0, 0, uBitDataRemaining, 0, "", False, _
                                    ieOBPreslevelIndicator)

                                imgFileName = "" 'CANNOT ADD IMAGE BECAUSE SIZE IS TOO LARGE.
                            End If


                            If Not rtnImgName = "" Then
                                ' Registers the JPEG stream with the renderer's width and height,
                                ' 8 bits per component and the bitmap's pixel format size.
                                modPDF.PDFwrite_AddRes_JpegStream("", jpgFileStream, imgObWidth, imgObHeight, 8, System.Drawing.Image.GetPixelFormatSize(jpgBitmap.PixelFormat), rtnImgName, AFP2PDF_CurrFileState.pdfFileNumber)
                            End If

                            ' Releases bitmap, stream and device, then leaves the loop at once, so
                            ' bimBytesRead ends at the start of this IPD and no later field of
                            ' this image is walked here.
                            jpgBitmap.Dispose()
                            jpgFileStream.Close()
                            jpgFileStream.Dispose()
                            Call hDC_Destroy(byDev)

                            Exit Do

                        Case 130 'T6Ref
                            ' The image resource is set up only on the first IPD; later IPDs of
                            ' the same image only append their bytes below.
                            If isImageT6encodingBegun = False Then
                                ' The total compressed size over all IPDs decides whether the
                                ' whole data is read and passed to AddPageImage or an empty buffer
                                ' is passed instead.
                                imageDataLen = AFP2PDF_DoPGD_GetPageImages_BIM_GetTotalImageDataLen(bimFieldOffset, 0, False, uImageData)
                                If imageDataLen <= AFP2PDF_MaxImageComparisonSize And imageDataLen > 0 Then
                                    modAFP.AFPread_GetObjectInfo_BIM_TileAndBand(AFP2PDF_CurrFileState.afpFileName, bimFieldOffset, 0, 0, 0, imageDataLen, uImageData, AFP2PDF_CurrFileState.afpFileNumber)
                                    rtnImgName = AFP2PDF_DoPGD_AddPageImage(1, _
                                        CInt((ieOBDxSizeObjectArea * AFP2PDF_CurrPageState.pgdDPIx) / ieOBDxUnits), _
                                        CInt((ieOBDySizeObjectArea * AFP2PDF_CurrPageState.pgdDPIy) / ieOBDyUnits), _
                                        ieOBPxPos + addXpos, _
                                        ieOBPyPos + addYpos, _
                                        imgObRed, imgObGreen, imgObBlue, 0, 0, uImageData, imageDataLen, imgFileName, False, _
                                        ieOBPreslevelIndicator)
                                Else

                                    rtnImgName = AFP2PDF_DoPGD_AddPageImage(1, _
                                        CInt((ieOBDxSizeObjectArea * AFP2PDF_CurrPageState.pgdDPIx) / ieOBDxUnits), _
                                        CInt((ieOBDySizeObjectArea * AFP2PDF_CurrPageState.pgdDPIy) / ieOBDyUnits), _
                                        ieOBPxPos + addXpos, _
                                        ieOBPyPos + addYpos, imgObRed, _
                                        imgObGreen, imgObBlue, 0, 0, uBitDataRemaining, 0, "", False, _
                                        ieOBPreslevelIndicator)

                                    imgFileName = "" 'CANNOT ADD IMAGE BECAUSE SIZE IS TOO LARGE.
                                End If
                                '-----------------------
                                If Not rtnImgName = "" Then
                                    ' Opens the image data object with the IPD width and height;
                                    ' setting the flag stops this from repeating and lets End
                                    ' Image close it.
                                    modPDF.PDFwrite_AddRes_BeginImageData_TiffGroup4("", ieIPDwidth, ieIPDheight, rtnImgName, AFP2PDF_CurrFileState.pdfFileNumber)
                                    isImageT6encodingBegun = True
                                Else
                                    If imgFileName <> "" Then
                                        'USING EXTERNAL IMAGE FILE; IMAGE BEGUN.
                                        isImageT6encodingBegun = True
                                    End If
                                End If
                            End If

                            ' Each IPD's bytes are written straight into the open stream, after
                            ' bit reversal if flagged, and counted in imgObBitsPerPixel; e.g. IPDs
                            ' of 4000 and 2500 bytes leave 6500 for the closing call.
                            If lenBitDataRemaining > 0 And Not rtnImgName = "" Then
                                If ieIPDreverseBits Then
                                    ArrayB_ReverseBitsInBytes(uBitDataRemaining, 0, lenBitDataRemaining)
                                End If
                                modPDF.PDFwrite_WriteBytes("", uBitDataRemaining, AFP2PDF_CurrFileState.pdfFileNumber) 'WRITE THE BYTES TO IMAGE DATA
                                imgObBitsPerPixel += lenBitDataRemaining
                                lenBitDataRemaining = 0
                            End If
                            '-----------------------------------------


                        Case 131
                            'e.g. AFP TLE 1FC3 1944 01 "Band-1" 1FC3 1844 02 "Band-2" 1FC3 1744 03 "Band-3"

                            If ieIDDncomps = 32 Then

                                'DO WE NEED TO BUILD JPEG BAND COLORSPACE PDF OBJECTS
                                AFP2PDF_DoCMYKcolorSpaces()

                                ' A change of tile number closes the previous tile's stream,
                                ' unless a file name is in use, and resets the byte counter and
                                ' flag so the next bytes open a new image.
                                If tileNum <> tleIndex Then
                                    tleIndex = tileNum
                                    If isImageT6encodingBegun = True Then
                                        If imgFileName = "" Then
                                            modPDF.PDFwrite_AddRes_EndImageData("", imgObBitsPerPixel, AFP2PDF_CurrFileState.pdfFileNumber)
                                        End If
                                        imgObBitsPerPixel = 0 'RESET THE ACCUMULATED IMAGE COMPRESSED-DATA-SIZE VAR
                                        isImageT6encodingBegun = False
                                    End If
                                End If

                                ' An IPD with no pixel bytes only has its tile number checked
                                ' above; nothing is opened or written.
                                If lenBitDataRemaining > 0 Then

                                    'HAVE WE BEGUN PROCESSING IMAGE DATA
                                    If isImageT6encodingBegun = False Then

                                        ''BASIC COMPRESSION STRATEGY
                                        imageDataLen = AFP2PDF_DoPGD_GetPageImages_BIM_GetTotalImageDataLen(bimFieldOffset, tleIndex, False, uImageData)

                                        ' The first pass only measures this tile; when small
                                        ' enough, a second pass collects its bytes, the
                                        ' tile-and-band reader then fills uImageData for tile
                                        ' tleIndex, and AddFileImage receives that data.
                                        If imageDataLen <= AFP2PDF_MaxImageComparisonSize And imageDataLen > 0 Then

                                            'IMAGE DATA LEN IS NOT GREATER THAN 777777 BYTES
                                            imageDataLen = AFP2PDF_DoPGD_GetPageImages_BIM_GetTotalImageDataLen(bimFieldOffset, tleIndex, True, uImageData)
                                            modAFP.AFPread_GetObjectInfo_BIM_TileAndBand(AFP2PDF_CurrFileState.afpFileName, bimFieldOffset, 1, tleIndex, 0, imageDataLen, uImageData, AFP2PDF_CurrFileState.afpFileNumber)

                                            rtnImgName = AFP2PDF_DoPGD_AddFileImage(1, _
                                                    CInt((ieOBDxSizeObjectArea * AFP2PDF_CurrPageState.pgdDPIx) / ieOBDxUnits), _
                                                    CInt((ieOBDySizeObjectArea * AFP2PDF_CurrPageState.pgdDPIy) / ieOBDyUnits), _
                                                    ieOBPxPos + addXpos, ieOBPyPos + addYpos, imgObRed, imgObGreen, imgObBlue, 0, 0, uImageData, imageDataLen, _
                                                    imgFileName)

                                        Else

                                            'IMAGE DATA LEN IS GREATER THAN 777777 BYTES.
                                            'BUILD FILE IMAGE INSTEAD
                                            rtnImgName = AFP2PDF_DoPGD_AddFileImage(1, _
                                                CInt((ieOBDxSizeObjectArea * AFP2PDF_CurrPageState.pgdDPIx) / ieOBDxUnits), _
                                                CInt((ieOBDySizeObjectArea * AFP2PDF_CurrPageState.pgdDPIy) / ieOBDyUnits), _
                                                ieOBPxPos + addXpos, ieOBPyPos + addYpos, imgObRed, _
                                                imgObGreen, imgObBlue, 0, 0, uImageData, 0, "")

                                            'RETURNS A BLANK FILENAME
                                            imgFileName = ""
                                        End If
                                        '------------------------------------------------------------------------
                                        If Not rtnImgName = "" Then

                                            ' The colour space name is "CSCMYK" plus the current
                                            ' index, so the first tile uses CSCMYK0, the next
                                            ' CSCMYK1, and so on.
                                            modPDF.PDFwrite_AddRes_BeginImageData_Jpeg8bit("", ieIDDwidthOfimageTileBB, ieIDDheightOfimageTileBB, "CSCMYK" & CStr(imgNameIdx), rtnImgName, AFP2PDF_CurrFileState.pdfFileNumber)
                                            isImageT6encodingBegun = True

                                            ' ReDim Preserve grows imgName one slot per tile and
                                            ' keeps earlier names; the first name fits the array's
                                            ' initial single slot.
                                            ReDim Preserve imgName(imgNameIdx)
                                            imgName(imgNameIdx) = rtnImgName
                                            imgNameIdx += 1

                                        Else
                                            ' With no resource name but a file name, that file
                                            ' name is recorded in imgName instead, so the count
                                            ' toward four still advances.
                                            If imgFileName <> "" Then
                                                isImageT6encodingBegun = True

                                                ReDim Preserve imgName(imgNameIdx)
                                                imgName(imgNameIdx) = imgFileName
                                                imgNameIdx += 1
                                            End If
                                        End If
                                    End If


                                    ' Same append as in the 130 path, into the current tile's
                                    ' stream; the byte total restarts at each tile change.
                                    If lenBitDataRemaining > 0 And Not rtnImgName = "" Then
                                        If ieIPDreverseBits Then
                                            ArrayB_ReverseBitsInBytes(uBitDataRemaining, 0, lenBitDataRemaining)
                                        End If
                                        modPDF.PDFwrite_WriteBytes("", uBitDataRemaining, AFP2PDF_CurrFileState.pdfFileNumber) 'WRITE THE BYTES TO IMAGE DATA
                                        imgObBitsPerPixel += lenBitDataRemaining
                                        lenBitDataRemaining = 0
                                    End If
                                End If
                            End If
                    End Select
                    ' Cleared after every IPD so a later branch that checks the count does not
                    ' write this field's bytes a second time.
                    lenBitDataRemaining = 0
                    newFieldComplete = False

            End Select
            ' Advances past the whole field for every case that did not already leave the loop.
            currOffset += fldLen

        Loop
        'BYTES READ
        bimBytesRead = currOffset - bimFieldOffset

    End Sub

    ''' <summary>
    ''' Returns the set bits of lDec as "0"/"1" characters padded to whole bytes. By default the
    ''' lowest bit is rightmost, e.g. 5 gives "00000101". With ReverseBits the lowest bit is
    ''' leftmost, e.g. 1 gives "10000000" and 6 gives "01100000". Zero gives "00000000".
    ''' </summary>
    Private Function Convert_Dec2Bin(ByVal lDec As Integer, Optional ByVal ReverseBits As Boolean = False) As String
        Dim lTmp As Integer
        Dim ky As Byte
        ' Fixed 32-character buffer of zeros; bits are set by position, and the result is cut from
        ' the left or right end.
        Dim szBytes As String = New String("0"c, 32) '32 BITS
        Dim tmodres As Integer

        If ReverseBits Then
            lTmp = 1
            ky = 1

            Do

                ' Each set bit is cleared from lDec as it is written, so the loop ends right after
                ' the highest set bit, with ky holding that bit's position counted from 1.
                If (lDec And lTmp) = lTmp Then
                    lDec -= lTmp
                    Mid(szBytes, ky, 1) = "1"
                End If

                If lDec = 0 Then Exit Do

                ky += 1
                lTmp *= 2
            Loop

            'PAD WITH ZEROS TO MAKE IT BYTE BOUNDARY
            tmodres = ky Mod 8

            ' The kept length is ky rounded up to a multiple of 8; e.g. highest bit at position 3
            ' gives 3 + 5 = 8 characters, and position 9 gives 16.
            If tmodres Then
                tmodres = ky + (8 - tmodres)
                ' In reversed order the bits start at the left end, so the left part of the buffer
                ' is kept.
                Convert_Dec2Bin = Left(szBytes, tmodres)
            Else
                Convert_Dec2Bin = Left(szBytes, ky)
            End If

        Else
            lTmp = 1
            ky = 1

            Do

                If (lDec And lTmp) = lTmp Then
                    lDec -= lTmp
                    ' Position 33 - ky puts bit 1 in the last character and higher bits further
                    ' left, so the right part of the buffer is kept.
                    Mid(szBytes, (33 - ky), 1) = "1"
                End If

                If lDec = 0 Then Exit Do

                ky += 1
                lTmp *= 2
            Loop

            'PAD WITH ZEROS TO MAKE IT BYTE BOUNDARY
            tmodres = ky Mod 8

            If tmodres Then
                tmodres = ky + (8 - tmodres)
                Convert_Dec2Bin = Right(szBytes, tmodres)
            Else
                Convert_Dec2Bin = Right(szBytes, ky)
            End If

        End If
    End Function

    ''' <summary>
    ''' Adds 2^j for each "1", with j counting from the first character read. By default reading
    ''' starts at the right end, so the rightmost character weighs 1; with ReverseBits the leftmost
    ''' does. Any other character counts as 0, and an empty string gives 0. E.g. "00000101" gives 5.
    ''' </summary>
    Private Function Convert_Bin2Dec(ByRef sBin As String, Optional ByVal ReverseBits As Boolean = False) As Integer
        Dim ic, i, io As Integer
        Dim ky As Integer = 0
        Dim j As Integer = 0

        If ReverseBits Then
            i = 1
            ic = Len(sBin)
            io = 1
        Else
            i = Len(sBin)
            ic = 1
            io = -1
        End If

        Dim k As Integer

        ' The start, end and step chosen above set the reading direction; for an empty string the
        ' loop does not run.
        For k = i To ic Step io
            If StrComp(Mid(sBin, k, 1), "1") = 0 Then
                ky = ky + 2 ^ j
            End If
            j = j + 1
        Next

        Convert_Bin2Dec = ky
    End Function

    ''' <summary>
    ''' Reverses the bit order of each byte in the range in place, by building a reversed bit string
    ''' and reading it back in normal order. E.g. 1 becomes 128, and 6 (00000110) becomes 96
    ''' (01100000).
    ''' </summary>
    Private Function ArrayB_ReverseBitsInBytes(ByRef byteArray() As Byte, ByVal startIndex As Integer, ByVal numBytesToModify As Integer) As Boolean
        Dim maxIndex As Integer
        Dim i As Integer
        Dim origByteBin As String = ""

        maxIndex = UBound(byteArray)

        For i = startIndex To startIndex + numBytesToModify - 1
            ' An index outside the array ends the whole loop, so a negative startIndex changes
            ' nothing and a count past the end stops at the last element.
            If i < 0 OrElse i > maxIndex Then Exit For
            origByteBin = Convert_Dec2Bin(byteArray(i), True)
            byteArray(i) = CByte(Convert_Bin2Dec(origByteBin))
        Next

    End Function

    ''' <summary>
    ''' Walks fields from afpFieldOffset to End Image and sums the compressed IPD byte counts,
    ''' optionally appending the bytes to retTotalImageData. For methods 3 and 130 the sum covers
    ''' the whole image. For method 131 with 32 components the sum restarts per tile and stops when
    ''' tile testBandNumber is complete. E.g. tiles 1, 2, 3 with testBandNumber 2 give tile 2's
    ''' count; with no match, the last tile's count is returned.
    ''' </summary>
    Private Function AFP2PDF_DoPGD_GetPageImages_BIM_GetTotalImageDataLen(ByVal afpFieldOffset As Long, ByVal testBandNumber As Integer, ByVal returnDataBytes As Boolean, ByRef retTotalImageData() As Byte) As Integer

        ' Resets the output buffer only when bytes are wanted, so appends start at offset zero of
        ' a fresh array.
        If returnDataBytes = True Then
            ReDim retTotalImageData(0)
        End If

        Dim imageDataLen As Integer = 0

        Dim uFieldBytes() As Byte
        Dim fldLen As Integer
        Dim fldId As Integer
        Dim newfld As Boolean
        Dim currOffset As Long

        Dim ieIDDcompMethod As Integer
        Dim ieIDDncomps As Integer

        Dim ieIPDencodingMethod As Byte
        Dim ieIPDreverseBits As Boolean
        Dim ieIPDotherFlag As Boolean
        Dim ieIPDwidth As Integer
        Dim ieIPDheight As Integer
        Dim ieIPDresX As Integer
        Dim ieIPDresY As Integer
        Dim bandNum As Integer
        Dim tileNum As Integer

        Dim imageNewData(0) As Byte
        Dim imgComprSizeIPD As Integer
        Dim newFieldComplete As Boolean

        Dim ieMIOData As Byte
        Dim newBandStarted As Boolean = False
        Dim previousBandNum As Integer = -1


        currOffset = afpFieldOffset

        ' Same bounds as the main walk; a non-positive length also ends it.
        Do Until currOffset > AFP2PDF_CurrFileState.afpFileSize
            newfld = modAFP.AFPfile_ReadField(AFP2PDF_CurrFileState.afpFileName, currOffset, fldId, fldLen, AFP2PDF_CurrFileState.afpFileNumber)
            If fldLen <= 0 Then
                Exit Do
            End If
            Select Case fldId
                Case &HD3A9FB 'End Image
                    ' End Image ends the walk without being counted.
                    Exit Do


                Case &HD3ABFB
                    ReDim uFieldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, currOffset, -1, uFieldBytes)
                    modAFP.AFP_GetMIOinfo_Bytes(uFieldBytes, fldLen, ieMIOData)

                Case &HD3EEFB 'Image Pixel Data
                    ReDim uFieldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, currOffset, -1, uFieldBytes)

                    Dim tmplastinfo As Integer
                    tmplastinfo = 0

                    If (imgComprSizeIPD <> 0) And (newFieldComplete = False) Then
                        tmplastinfo = imgComprSizeIPD
                    End If


                    ' imageNewData and imgComprSizeIPD are given to the parser as left by the
                    ' previous IPD, which keeps their values after an incomplete field.
                    modAFP.AFP_GetIPDinfo_Bytes(uFieldBytes, fldLen, ieIPDencodingMethod, False, ieIPDreverseBits, ieIPDotherFlag, ieIPDwidth, ieIPDheight, ieIPDresX, ieIPDresY, bandNum, tileNum, imageNewData, imgComprSizeIPD, newFieldComplete)
                    If ieIPDencodingMethod > 0 Then
                        ieIDDcompMethod = ieIPDencodingMethod
                        ieIDDncomps = bandNum
                    End If

                    ' For an incomplete field nothing is summed yet; the size and completion flag
                    ' are left as they are for the next IPD's parse.
                    If newFieldComplete = False Then
                        'NEW FIELD IS INCOMPLETE.  READ THE NEXT FIELD AS WELL
                    Else
                        'NEW FIELD IS COMPLETE.  IT IS OKAY TO PROCESS IT ALL

                        Select Case ieIDDcompMethod
                            ' Modes 80, 16 and 32 are summed the same way; any other mode with
                            ' method 3 adds nothing.
                            Case 3
                                If ieMIOData = 80 Then 'FILL
                                    If returnDataBytes = True Then
                                        ArrayB_AppendArrayB(retTotalImageData, imageDataLen, imageNewData, imgComprSizeIPD)
                                    End If
                                    imageDataLen += imgComprSizeIPD
                                End If
                                If ieMIOData = 16 Then
                                    If returnDataBytes = True Then
                                        ArrayB_AppendArrayB(retTotalImageData, imageDataLen, imageNewData, imgComprSizeIPD)
                                    End If
                                    imageDataLen += imgComprSizeIPD
                                End If
                                If ieMIOData = 32 Then
                                    If returnDataBytes = True Then
                                        ArrayB_AppendArrayB(retTotalImageData, imageDataLen, imageNewData, imgComprSizeIPD)
                                    End If
                                    imageDataLen += imgComprSizeIPD
                                End If


                            Case 130 'T6Ref
                                ' Method 130 counts only IPDs that carry bytes, and clears the
                                ' size right after adding so it is never counted twice.
                                If imgComprSizeIPD > 0 Then
                                    If returnDataBytes = True Then
                                        ArrayB_AppendArrayB(retTotalImageData, imageDataLen, imageNewData, imgComprSizeIPD)
                                    End If
                                    imageDataLen += imgComprSizeIPD
                                    newBandStarted = True
                                    imgComprSizeIPD = 0
                                End If


                            Case 131
                                'e.g. AFP TLE 1FC3 1944 01 "Band-1" 1FC3 1844 02 "Band-2" 1FC3 1744 03 "Band-3"

                                If ieIDDncomps = 32 Then
                                    ' On a tile change, if bytes were already counted for the
                                    ' previous tile, that tile is complete: the walk stops when it
                                    ' is the requested tile, otherwise the count resets for the
                                    ' new tile.
                                    If tileNum <> previousBandNum Then

                                        'IPD IS A NEW COMPONENT.  CHANGE CURRENT BITMAPFILESTREAM
                                        If newBandStarted = True Then
                                            'NEW BAND ALREADY BEGUN; THE PREVIOUS BAND IS COMPLETE.
                                            If previousBandNum = testBandNumber Then
                                                Exit Do
                                            End If
                                            imageDataLen = 0
                                            newBandStarted = False
                                        End If
                                        previousBandNum = tileNum
                                    End If
                                    If imgComprSizeIPD > 0 Then
                                        If returnDataBytes = True Then
                                            ArrayB_AppendArrayB(retTotalImageData, imageDataLen, imageNewData, imgComprSizeIPD)
                                        End If
                                        imageDataLen += imgComprSizeIPD
                                        newBandStarted = True
                                        imgComprSizeIPD = 0
                                    End If
                                End If
                        End Select
                        ' Cleared after every complete field so the next IPD starts with no
                        ' carried size.
                        imgComprSizeIPD = 0
                        newFieldComplete = False
                    End If
            End Select
            ' Advances past the whole field, including fields that are not image fields.
            currOffset += fldLen
        Loop
        ' Returns the summed byte count; when bytes were requested they are in retTotalImageData,
        ' appended in field order.
        AFP2PDF_DoPGD_GetPageImages_BIM_GetTotalImageDataLen = imageDataLen
    End Function

#End Region

End Class
