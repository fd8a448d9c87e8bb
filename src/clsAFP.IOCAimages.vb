' Reads AFP image (IOCA) and graphics (GOCA) structures out of byte buffers, and writes image
' objects into an output stream. Each IOCA_Get..._Bytes reader takes a field buffer and a cmdPos
' that points at a parameter's length marker. It applies the same rule: &HFE means a two-byte
' length at cmdPos+2 with parameters from cmdPos+4, and any other value means a one-byte length at
' cmdPos+1 with parameters from cmdPos+2. It then decodes fixed offsets into ByRef outputs. On the
' writing side, IOCA_BuildBIM_IPD decodes a picture with System.Drawing, turns it into bi-level
' rows, grey bytes or JPEG, and AFP_BuildIPDstring_Segment wraps the result as a chain of IPD
' fields. IOCA_BuildBIM_StartImage, IOCA_BuildBIM_IPD and IOCA_BuildBIM_EndImage share outStream
' and a ByRef outStreamPos: each seeks there, writes and advances it, so calling them in that
' order lays down one contiguous image object.
Imports System.IO
Imports System.Text

Partial Friend Class clsAFP


    '***************************** General Functions **********************************


    Public Function AFPfile_IsCodePage(afpFileName As String) As Boolean
        'Return True if the AFP code page structure exists in the AFP file

        Dim resType As Integer
        Dim resName As String = ""
        Dim resIsNamed As Boolean = False

        ' Only the resource type matters here; the name and the named flag that
        ' AFPfile_GetResourceFileInfo also returns are thrown away.
        AFPfile_GetResourceFileInfo(afpFileName, resType, resName, resIsNamed)

        Return (resType = MODCA_OT_CP)

    End Function


    '****************************** IOCA Functions ************************************

    Public Sub IOCA_GetIMAGEDATAinfo_Bytes(ByRef afpFieldData() As Byte, afpFieldLength As Integer, cmdPos As Integer, ByRef ipdImageData() As Byte, ByRef ipdImageDataLen As Integer, ByRef ipdImageBytesRetrieved As Integer)
        'Reassemble the AFP IPD Image data

        Dim releasePlistLengthInfo As Byte = afpFieldData(cmdPos)
        Dim parmsPos As Integer = 0

        ' Long form: the two length bytes at cmdPos+2 and cmdPos+3 are passed as the low-order
        ' pair of a four-byte value, so the declared length is at most 16 bits.
        If releasePlistLengthInfo = &HFE Then
            ipdImageDataLen = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 0, False)
            parmsPos = cmdPos + 4
        Else
            ipdImageDataLen = afpFieldData(cmdPos + 1)
            parmsPos = cmdPos + 2
        End If

        ReDim ipdImageData(ipdImageDataLen - 1)

        ' The declared length can run past this field when the data continues in a later record.
        ' In that case only the bytes present are returned, while ipdImageDataLen keeps the full
        ' count so the caller can tell how much is still to come. Example: afpFieldLength 100,
        ' parmsPos 4, declared 200 gives 96 bytes retrieved.
        If ipdImageDataLen + parmsPos > afpFieldLength Then  'reassembling split across multiple AFP records/fields
            ipdImageBytesRetrieved = afpFieldLength - parmsPos
            ReDim ipdImageData(ipdImageBytesRetrieved - 1)
        Else
            ipdImageBytesRetrieved = ipdImageDataLen
        End If
        ' When the parameters start at or beyond the end of the field there is nothing to copy,
        ' and the buffer is left as sized above.
        If parmsPos < afpFieldLength Then
            Array.Copy(afpFieldData, parmsPos, ipdImageData, 0, ipdImageBytesRetrieved)
        End If

    End Sub

    Public Sub IOCA_GetIMAGESIZEPARAMETERinfo_Bytes(ByRef afpFieldData() As Byte, cmdPos As Integer, ByRef ispWidth As Integer, ByRef ispHeight As Integer, ByRef ispDPIx As Integer, ByRef ispDPIy As Integer)
        'Get the AFP Image Size Parameters from the AFP field data, return the results

        Dim releasePlistLengthInfo As Byte = afpFieldData(cmdPos)
        Dim parmsPos As Integer
        Dim tempRes As Integer

        If releasePlistLengthInfo = &HFE Then
            parmsPos = cmdPos + 4
        Else
            parmsPos = cmdPos + 2
        End If

        Dim unitType As Byte
        ' Layout after the header: one unit byte, X and Y resolution as two bytes each, then width
        ' and height as two bytes each, at offsets 1-2, 3-4, 5-6 and 7-8.
        unitType = afpFieldData(parmsPos)
        ' Resolution is stored in tenths. Example: 3000 gives 300. Unit type 1 gives units per 10
        ' centimetres, which times 2.54 gives units per 10 inches.
        tempRes = AFP_4BytesToLONG(0, 0, afpFieldData(parmsPos + 1), afpFieldData(parmsPos + 2), 0, False)
        If unitType = 1 Then                 'Centimeters
            ' Example for centimetre units: 1181 gives 118.1 × 2.54 = 299.97, which CInt rounds to
            ' 300 dpi.
            ispDPIx = CInt(tempRes / 10 * 2.54)
        Else
            ispDPIx = CInt(tempRes / 10)
        End If
        tempRes = AFP_4BytesToLONG(0, 0, afpFieldData(parmsPos + 3), afpFieldData(parmsPos + 4), 0, False)
        If unitType = 1 Then                 'Centimeters
            ispDPIy = CInt(tempRes / 10 * 2.54)
        Else
            ispDPIy = CInt(tempRes / 10)
        End If

        ' Width and height are pixel counts read from two bytes each, so they never exceed 65535.
        ispWidth = AFP_4BytesToLONG(0, 0, afpFieldData(parmsPos + 5), afpFieldData(parmsPos + 6), 0, False)
        ispHeight = AFP_4BytesToLONG(0, 0, afpFieldData(parmsPos + 7), afpFieldData(parmsPos + 8), 0, False)

    End Sub

    Public Sub IOCA_GetTILEPOSITIONinfo_Bytes(ByRef afpFieldData() As Byte, cmdPos As Integer, ByRef tpXOffset As Integer, ByRef tpYOffset As Integer)
        'Get the AFP Image Tile Position from the AFP field data, return the results

        Dim releasePlistLengthInfo As Byte = afpFieldData(cmdPos)
        Dim parmsPos As Integer

        If releasePlistLengthInfo = &HFE Then
            parmsPos = cmdPos + 4
        Else
            parmsPos = cmdPos + 2
        End If

        ' Unlike the size parameters, the tile offsets use all four bytes: X at parameter offsets
        ' 0-3 and Y at 4-7.
        tpXOffset = AFP_4BytesToLONG(afpFieldData(parmsPos + 0), afpFieldData(parmsPos + 1), afpFieldData(parmsPos + 2), afpFieldData(parmsPos + 3), 0, False)
        tpYOffset = AFP_4BytesToLONG(afpFieldData(parmsPos + 4), afpFieldData(parmsPos + 5), afpFieldData(parmsPos + 6), afpFieldData(parmsPos + 7), 0, False)

    End Sub

    Public Sub IOCA_GetImageSizeFromIPDimageData(ByRef imgData_Bytes() As Byte, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer)
        'Load the image data into a dummy image that can give us back the image info

        retWidth = 0
        retHeight = 0
        retDPIx = 0
        retDPIy = 0
        Dim imgStream As System.IO.MemoryStream = Nothing
        Dim imageFromData As System.Drawing.Image = Nothing
        Try
            ' GetUpperBound(0) > 0 demands at least two bytes. An empty or one-byte array, or any
            ' decoding exception, leaves all four outputs at the zeros set above.
            If imgData_Bytes.GetUpperBound(0) > 0 Then
                imgStream = New System.IO.MemoryStream(imgData_Bytes)
                imageFromData = System.Drawing.Image.FromStream(imgStream)
            Else
                imageFromData = Nothing
            End If
        Catch ex As Exception
            imageFromData = Nothing
        End Try
        If Not IsNothing(imageFromData) Then
            retWidth = imageFromData.Width
            retHeight = imageFromData.Height
            ' Resolution comes from the decoded image's own metadata and is rounded to whole dots
            ' per inch.
            retDPIx = CInt(imageFromData.HorizontalResolution)
            retDPIy = CInt(imageFromData.VerticalResolution)
            ' The image is disposed before its stream because Image.FromStream needs the stream to
            ' stay open for as long as the image lives.
            imageFromData.Dispose()
        End If
        If Not IsNothing(imgStream) Then
            imgStream.Close()
            imgStream.Dispose()
        End If
    End Sub

    Public Sub IOCA_GetTILESIZEinfo_Bytes(ByRef afpFieldData() As Byte, cmdPos As Integer, cmdLength As Integer, ByRef tsWidth As Integer, ByRef tsHeight As Integer, ByRef tsRelativeResolutionValue As Integer)
        'Get the AFP Image Tile Size from the AFP field data, return the results

        tsRelativeResolutionValue = 0
        Dim releasePlistLengthInfo As Byte = afpFieldData(cmdPos)
        Dim parmsPos As Integer

        If releasePlistLengthInfo = &HFE Then
            parmsPos = cmdPos + 4
        Else
            parmsPos = cmdPos + 2
        End If

        ' Width and height of the tile are four-byte values at parameter offsets 0-3 and 4-7.
        tsWidth = AFP_4BytesToLONG(afpFieldData(parmsPos + 0), afpFieldData(parmsPos + 1), afpFieldData(parmsPos + 2), afpFieldData(parmsPos + 3), 0, False)
        tsHeight = AFP_4BytesToLONG(afpFieldData(parmsPos + 4), afpFieldData(parmsPos + 5), afpFieldData(parmsPos + 6), afpFieldData(parmsPos + 7), 0, False)
        ' Only a parameter of exactly nine bytes carries the extra relative-resolution byte. Any
        ' other length leaves the value at 0.
        If cmdLength = 9 Then
            tsRelativeResolutionValue = afpFieldData(parmsPos + 8)
        End If

    End Sub

    Public Sub IOCA_GetIDESIZEPARAMETERinfo_Bytes(ByRef afpFieldData() As Byte, cmdPos As Integer, ByRef ibdBitsPerComponent As Integer)
        'Get image depth from the IDE Size Parameters

        Dim releasePlistLengthInfo As Byte = afpFieldData(cmdPos)
        Dim parmsPos As Integer = 0

        If releasePlistLengthInfo = &HFE Then
            parmsPos = cmdPos + 4
        Else
            parmsPos = cmdPos + 2
        End If

        ' Only the first parameter byte is read, so a single-component depth is all that is
        ' returned.
        ibdBitsPerComponent = afpFieldData(parmsPos)   'Bits per pixel

    End Sub

    Public Sub IOCA_GetIDESTRUCTUREinfo_Bytes(ByRef afpFieldData() As Byte, cmdPos As Integer, ByRef colorAdditive As Boolean, ByRef colorGrey As Boolean, ByRef colorModelCode As Byte, ByRef Comp1_BitsPerIDE As Integer, ByRef Comp2_BitsPerIDE As Integer, ByRef Comp3_BitsPerIDE As Integer, ByRef Comp4_BitsPerIDE As Integer)
        'Get the AFP Image Structure Parameters from the AFP field data, return the results

        colorAdditive = False
        colorGrey = False
        colorModelCode = 0
        Comp1_BitsPerIDE = 0
        Comp2_BitsPerIDE = 0
        Comp3_BitsPerIDE = 0
        Comp4_BitsPerIDE = 0

        Dim releasePlistLengthInfo As Byte = afpFieldData(cmdPos)
        Dim parmsPos As Integer
        Dim parmsLength As Integer
        Dim tmpBinStr As String

        If releasePlistLengthInfo = &HFE Then
            parmsPos = cmdPos + 4
            ' parmsLength decides below how many component depths are present.
            parmsLength = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 2 + 1), 0, False)
        Else
            parmsPos = cmdPos + 2
            parmsLength = afpFieldData(cmdPos + 1)
        End If

        ' The first parameter byte holds the flags and is examined as a string of binary digits:
        ' character 1 clear means additive colour, and character 2 set means grey.
        tmpBinStr = AFP_Dec2Bin(afpFieldData(parmsPos), False)

        If Mid(tmpBinStr, 1, 1) = "0" Then
            colorAdditive = True
        End If
        If Mid(tmpBinStr, 2, 1) = "1" Then
            colorGrey = True
        End If

        colorModelCode = afpFieldData(parmsPos + 1)

        ' Component 1's depth sits at parameter offset 5. The later components exist only when the
        ' declared length reaches past it. Example: parmsLength 8 reads components 2 and 3 and
        ' leaves component 4 at 0.
        Comp1_BitsPerIDE = afpFieldData(parmsPos + 5)

        If parmsLength > 6 Then
            Comp2_BitsPerIDE = afpFieldData(parmsPos + 6)
        End If
        If parmsLength > 7 Then
            Comp3_BitsPerIDE = afpFieldData(parmsPos + 7)
        End If
        If parmsLength > 8 Then
            Comp4_BitsPerIDE = afpFieldData(parmsPos + 8)
        End If


    End Sub

    Public Sub IOCA_BuildBIM_StartImage(ByRef outStream As System.IO.Stream, ByRef outStreamPos As Long, imgPosX As Integer, imgPosY As Integer, imgWidth As Integer, imgHeight As Integer, imgDPIx As Integer, imgDPIy As Integer, iocaFunctionSet As Integer, imgIsInPSEG As Boolean, Optional bilevelColorCode As Integer = 0, Optional scaleWidth As Integer = 0, Optional scaleHeight As Integer = 0)
        'Build the structures that begin the image object

        Dim psegPosX, psegPosY As Integer
        Dim psegWidth, psegHeight As Integer
        Dim psegDPIx, psegDPIy As Integer
        Dim inlineOBO, scaleToFit As Boolean
        Dim gocaTempStr As String

        psegDPIx = imgDPIx
        psegDPIy = imgDPIy
        psegPosX = imgPosX
        psegPosY = imgPosY
        ' A scale size of zero or less means "use the image size". Any difference from the image
        ' size switches the mapping from inline to scale-to-fit. Example: a 1000×500 image with
        ' scaleWidth 2000 gets scaleToFit True.
        If scaleWidth <= 0 Then scaleWidth = imgWidth
        If scaleHeight <= 0 Then scaleHeight = imgHeight
        inlineOBO = True
        scaleToFit = False
        If scaleWidth <> imgWidth Or scaleHeight <> imgHeight Then
            inlineOBO = False
            scaleToFit = True
        End If
        psegWidth = scaleWidth
        psegHeight = scaleHeight

        gocaTempStr = ""

        Dim cmdBytes(0) As Byte
        Dim cmdLength As Integer = 0

        gocaTempStr = AFP_BuildBIMstring("")            '(begin the image segment)
        ' The stream is repositioned before every write, so output lands at outStreamPos even if
        ' something else moved the stream. Every structure is turned into bytes in the reused
        ' cmdBytes buffer and written for cmdLength bytes.
        outStream.Position = outStreamPos
        ArrayB_FromString(gocaTempStr, cmdBytes, cmdLength)
        outStream.Write(cmdBytes, 0, cmdLength)
        outStreamPos += cmdLength

        gocaTempStr = AFP_BuildBOGstring("")            '(begin the object environment group)
        outStream.Position = outStreamPos
        ArrayB_FromString(gocaTempStr, cmdBytes, cmdLength)
        outStream.Write(cmdBytes, 0, cmdLength)
        outStreamPos += cmdLength

        ' The object area gets the scaled size, while the image descriptor written further down
        ' keeps the real pixel size. That pair of sizes is what the scale-to-fit mapping works
        ' from.
        gocaTempStr = AFP_BuildOBDstring(psegWidth, psegHeight, psegDPIx, psegDPIy, 1)    '(image content area)
        outStream.Position = outStreamPos
        ArrayB_FromString(gocaTempStr, cmdBytes, cmdLength)
        outStream.Write(cmdBytes, 0, cmdLength)
        outStreamPos += cmdLength

        ' imgIsInPSEG is passed through so the position structure is built for placement inside a
        ' page segment when needed.
        gocaTempStr = AFP_BuildOBPstring(psegPosX, psegPosY, 0, 0, 0, 0, 0, imgIsInPSEG)    '(object position)
        outStream.Position = outStreamPos
        ArrayB_FromString(gocaTempStr, cmdBytes, cmdLength)
        outStream.Write(cmdBytes, 0, cmdLength)
        outStreamPos += cmdLength

        gocaTempStr = AFP_BuildMIOstring(inlineOBO, scaleToFit, False, False, False)  '(mapping option)
        outStream.Position = outStreamPos
        ArrayB_FromString(gocaTempStr, cmdBytes, cmdLength)
        outStream.Write(cmdBytes, 0, cmdLength)
        outStreamPos += cmdLength

        gocaTempStr = AFP_BuildIDDstring(imgWidth, imgHeight, imgDPIx, imgDPIy, iocaFunctionSet, bilevelColorCode)    '(begin image content - image as-is width/height/resolution)
        outStream.Position = outStreamPos
        ArrayB_FromString(gocaTempStr, cmdBytes, cmdLength)
        outStream.Write(cmdBytes, 0, cmdLength)
        outStreamPos += cmdLength

        gocaTempStr = AFP_BuildEOGstring("")           '(end the object environment group)
        outStream.Position = outStreamPos
        ArrayB_FromString(gocaTempStr, cmdBytes, cmdLength)
        outStream.Write(cmdBytes, 0, cmdLength)
        outStreamPos += cmdLength


    End Sub

    Public Sub IOCA_BuildBIM_EndImage(ByRef outStream As System.IO.Stream, ByRef outStreamPos As Long)
        'Build the structure that ends the image object

        Dim gocaTempStr As String = ""

        Dim cmdBytes(0) As Byte
        Dim cmdLength As Integer = 0

        ' This closes the image object that IOCA_BuildBIM_StartImage opened, written at the shared
        ' outStreamPos after the IPD data.
        gocaTempStr = AFP_BuildEIMstring("")             '(end the image segment)
        outStream.Position = outStreamPos
        ArrayB_FromString(gocaTempStr, cmdBytes, cmdLength)
        outStream.Write(cmdBytes, 0, cmdLength)
        outStreamPos += cmdLength

    End Sub

    Public Sub IOCA_BuildBIM_IPD(imgStream As System.IO.Stream, convertToBPP As Integer, ByRef outStream As System.IO.Stream, ByRef outStreamPos As Long, ByRef retIOCAfunctionSet As Integer, ByRef retIPDdataLen As Long, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer)
        'Build the BIM Image Data from the image

        Dim imageFromData As System.Drawing.Bitmap = Nothing
        Dim iW2 As Integer, iH2 As Integer  'image width and height
        Dim imgDPIx As Integer, imgDPIy As Integer
        Dim pColor As Double
        Dim imgByte As Byte
        Dim bytePtr As Integer
        Dim byteBitIdx As Integer


        ' The whole image is decoded once here, and every conversion below reads pixels from this
        ' bitmap.
        imageFromData = New System.Drawing.Bitmap(imgStream)
        iW2 = imageFromData.Width
        iH2 = imageFromData.Height
        imgDPIx = CInt(imageFromData.HorizontalResolution)
        imgDPIy = CInt(imageFromData.VerticalResolution)
        ' A source that is already 1 bit per pixel overrides the requested depth, so it is always
        ' written as a bi-level image.
        If imageFromData.PixelFormat = System.Drawing.Imaging.PixelFormat.Format1bppIndexed Then
            convertToBPP = 1
        End If

        Dim encoderInfoArray() As System.Drawing.Imaging.ImageCodecInfo = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
        Dim jpgEncoderInfo As System.Drawing.Imaging.ImageCodecInfo = Nothing
        Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters()
        Dim encoderIdx As Integer
        ' The first encoder whose MIME type is image/jpeg is kept for the colour path.
        For encoderIdx = 0 To encoderInfoArray.Length - 1
            If encoderInfoArray(encoderIdx).MimeType = "image/jpeg" Then jpgEncoderInfo = encoderInfoArray(encoderIdx) : Exit For
        Next
        ' Quality 100 keeps JPEG re-encoding loss as low as the encoder allows.
        myEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 100L)
        Dim jpgStream As MemoryStream = New MemoryStream

        Dim retIPDdata(0) As Byte
        Dim y As Integer, x As Integer
        imgByte = 0
        bytePtr = 0
        byteBitIdx = 7
        Dim compressGrp4 As Boolean = False

        If convertToBPP = 1 Then        'load a single bi-level frame
            Dim pSize() As Long
            Dim struct As String
            Dim imOffsets() As Long
            Dim imLens() As Integer
            Dim frameCount As Integer
            ReDim pSize(0)
            struct = ""
            ReDim imOffsets(0)
            ReDim imLens(0)
            frameCount = 0

            ' For TIFF sources the first frame's structure string is checked. When it names
            ' Group4, the data offsets and lengths are gathered into imOffsets and imLens.
            If imageFromData.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Tiff) Then
                TIFstream_GetImageOffsetArray(imgStream, pSize, imgStream.Length, 0, 0, 1)
                TIFstream_GetImageInfo(imgStream, pSize(0), 0, 0, 0, 0, 0, struct)
                If InStr(1, struct, "Group4", vbTextCompare) <> 0 Then  'The image file was already CCITT Group 4 encoded
                    TIFstream_GetImageDataPositions(imgStream, pSize(0), imOffsets, imLens, frameCount, 0)
                End If
            End If
            ' With compressGrp4 True, the first data block is copied unchanged from imgStream
            ' instead of being rebuilt pixel by pixel.
            If compressGrp4 = True Then
                ReDim retIPDdata(imLens(0) - 1)
                imgStream.Position = imOffsets(0)
                imgStream.Read(retIPDdata, 0, retIPDdata.Length)
            Else
                Dim colCount As Integer        'The number of bytes in a row
                Dim colCount2 As Double
                ' Each row takes the width divided by 8, rounded up. Example: 10 pixels gives 10\8
                ' = 1, and 1.25 > 1, so 2 bytes per row.
                colCount = iW2 \ 8
                colCount2 = iW2 / 8
                If colCount2 > colCount Then colCount += 1
                ReDim retIPDdata(colCount * iH2 - 1)
                For y = 0 To iH2 - 1
                    ' Every row restarts at the high bit, so rows are byte-aligned and the unused
                    ' low bits of a row's last byte stay 0.
                    byteBitIdx = 7
                    imgByte = 0
                    For x = 0 To iW2 - 1
                        pColor = imageFromData.GetPixel(x, y).GetBrightness                          'convert the pixel color to grayscale
                        ' Dark pixels (brightness below 0.5) become 1 bits and light pixels stay
                        ' 0. Example: a black pixel at x = 0 sets bit 7, value 128.
                        If pColor < 0.5 Then                                                         'save every pixel that is not white
                            imgByte = CByte(imgByte Or CByte(2 ^ byteBitIdx))                        'set the bit on
                        End If
                        ' A byte is stored either when its lowest bit has been filled or at the
                        ' row's last pixel. With width 10 the second byte is flushed at x = 9,
                        ' holding only two pixels.
                        If byteBitIdx = 0 Or x = iW2 - 1 Then                                        'save the bit string byte to the array if in position 0 or at end of row
                            retIPDdata(bytePtr) = imgByte
                            bytePtr += 1
                            imgByte = 0
                        End If
                        byteBitIdx -= 1                                                              'track the next bit position
                        If byteBitIdx < 0 Then byteBitIdx = 7
                    Next
                Next

            End If
        ElseIf convertToBPP = 8 Then        'load a single gray scale frame
            Dim colCount As Integer        'The number of bytes in a row
            ' One byte per pixel and no padding, so the buffer is exactly width × height bytes.
            colCount = iW2
            ReDim retIPDdata(colCount * iH2 - 1)
            For y = 0 To iH2 - 1
                imgByte = 0
                For x = 0 To iW2 - 1
                    pColor = imageFromData.GetPixel(x, y).GetBrightness                              'convert the pixel color to grayscale
                    ' Brightness 0 to 1 is scaled to 0 to 255. Example: 0.5 gives 127.5, which
                    ' CByte rounds to the even value 128.
                    imgByte = CByte(pColor * 255)
                    retIPDdata(bytePtr) = imgByte
                    bytePtr += 1
                Next
            Next
        ElseIf convertToBPP = 24 Or convertToBPP = 32 Then       'load a single color frame

            Dim iocaCompression As Integer = 0        '0=none, 32=JPEG baseline
            ' Only a JPEG source is probed for its compression code. Other formats keep 0 and fall
            ' through to re-encoding.
            If imageFromData.RawFormat.Equals(System.Drawing.Imaging.ImageFormat.Jpeg) Then
                JPGstream_GetImageInfo(imgStream, 0, 0, 0, 0, iocaCompression, 0, False, 0)
            End If
            ' When the JPEG header reports a code other than 0 or 32, the source file bytes are
            ' taken unchanged, from position 0 to the end of the stream.
            If iocaCompression <> 0 And iocaCompression <> 32 Then               '32 = JPEG baseline
                ReDim retIPDdata(CInt(imgStream.Length - 1))
                imgStream.Position = 0
                imgStream.Read(retIPDdata, 0, CInt(imgStream.Length))
            Else    'save as a compressed JPG
                ' Drawing onto a fresh 24-bit RGB bitmap hands the JPEG encoder the same pixel
                ' format whatever the source was, while keeping the source resolution.
                Dim tempBMP As System.Drawing.Bitmap = New System.Drawing.Bitmap(iW2, iH2, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                tempBMP.SetResolution(imageFromData.HorizontalResolution, imageFromData.VerticalResolution)
                Dim tempGraph As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(tempBMP)
                tempGraph.DrawImage(imageFromData, 0, 0)
                tempBMP.Save(jpgStream, jpgEncoderInfo, myEncoderParameters)
                tempBMP.Dispose()
                retIPDdata = jpgStream.ToArray()
                tempGraph.Dispose()
            End If
        End If

        ' Per the comments, 1-bit requests give function set 10 and 8-bit give 11. Every other
        ' depth reports 45 and is built as JPEG.
        If convertToBPP = 1 Then
            retIOCAfunctionSet = 10    '1-bit = bi-level image
        ElseIf convertToBPP = 8 Then
            retIOCAfunctionSet = 11    '8-bit = gray-scale image
        Else
            retIOCAfunctionSet = 45
        End If

        Dim gocaTempStr As String

        gocaTempStr = ""
        Dim cmdBytes(0) As Byte
        Dim cmdLength As Integer = 0
        retIPDdataLen = 0

        ' The builder is chosen by depth: bi-level and grey go out uncompressed (or as Group 4),
        ' and everything else goes out as JPEG.
        If convertToBPP = 1 Then        '1-bit = bi-level image
            If compressGrp4 = True Then
                gocaTempStr = AFP_BuildIPDstring_Group4(iW2, iH2, imgDPIx, imgDPIy, convertToBPP, retIPDdata, retIPDdata.Length)                   '(begin image content - image as-is width/height/resolution)
            Else
                gocaTempStr = AFP_BuildIPDstring_BMP(iW2, iH2, imgDPIx, imgDPIy, convertToBPP, retIPDdata, retIPDdata.Length)               '(begin image content - image as-is width/height/resolution)
            End If
        ElseIf convertToBPP = 8 Then        '8-bit = gray-scale image
            gocaTempStr = AFP_BuildIPDstring_BMP(iW2, iH2, imgDPIx, imgDPIy, convertToBPP, retIPDdata, retIPDdata.Length)
        Else        '24-bit RGB color image
            gocaTempStr = AFP_BuildIPDstring_JPEG(iW2, iH2, imgDPIx, imgDPIy, convertToBPP, retIPDdata, retIPDdata.Length)
        End If

        outStream.Position = outStreamPos
        ArrayB_FromString(gocaTempStr, cmdBytes, cmdLength)
        outStream.Write(cmdBytes, 0, cmdLength)
        outStreamPos += cmdLength
        jpgStream.Close()
        jpgStream.Dispose()
        ' retIPDdataLen reports the bytes written to outStream, field prefixes and segment fields
        ' included, not the size of the raw image data.
        retIPDdataLen = cmdLength

        retWidth = iW2
        retHeight = iH2
        retDPIx = imgDPIx
        retDPIy = imgDPIy
        imageFromData.Dispose()

    End Sub

    Public Function AFP_BuildIPDstring_Group4(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBPP As Integer, ByRef imgData() As Byte, ByVal imgDataLen As Integer) As String
        'Image data already encoded as CCITT Group 4 (MMR), compression X'82'
        AFP_BuildIPDstring_Group4 = AFP_BuildIPDstring_Segment(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBPP, &H82, imgData, imgDataLen)
    End Function

    Public Function AFP_BuildIPDstring_BMP(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBPP As Integer, ByRef imgData() As Byte, ByVal imgDataLen As Integer) As String
        'Uncompressed rows (1 bit or 8 bit gray per pixel), compression X'03'
        AFP_BuildIPDstring_BMP = AFP_BuildIPDstring_Segment(imgWidth, imgHeight, imgDPIx, imgDPIy, imgBPP, &H3, imgData, imgDataLen)
    End Function

    ''' <summary>
    ''' imgBPP is ignored and 24 is always passed, so JPEG output always carries the extra colour
    ''' structure field.
    ''' </summary>
    Public Function AFP_BuildIPDstring_JPEG(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBPP As Integer, ByRef imgData() As Byte, ByVal imgDataLen As Integer) As String
        'JPEG file data (24 bit YCbCr), compression X'83'
        AFP_BuildIPDstring_JPEG = AFP_BuildIPDstring_Segment(imgWidth, imgHeight, imgDPIx, imgDPIy, 24, &H83, imgData, imgDataLen)
    End Function

    Private Function AFP_BuildIPDstring_Segment(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal imgBPP As Integer, ByVal iocaCompression As Integer, ByRef imgData() As Byte, ByVal imgDataLen As Integer) As String
        'One IOCA image segment as IPD fields: Begin Segment, Begin Image Content, Image Size
        '(resolution per 10 inches), Image Encoding (compression, RIDIC), IDE Size (and for color
        'the IDE Structure), the image data in pieces that fit a field, then End Image Content and
        'End Segment in a last IPD.
        Const maxDataChunk As Integer = 8192
        ' b1 and b2 from each conversion are never used; only the low two bytes of each value are
        ' written.
        Dim b1, b2, b3, b4 As Byte
        Dim segStr As String
        Dim outStr As String = ""
        Dim dataPos As Integer = 0
        Dim chunkLen As Integer

        ' These fixed leading bytes open the segment and image content described above. Together
        ' with the following fields they all land in the first IPD field, ahead of the first data
        ' chunk.
        segStr = Chr(&H70) & Chr(0) & Chr(&H91) & Chr(1) & Chr(&HFF)
        segStr &= Chr(IOCA_FIELD_ISP) & Chr(9) & Chr(0)
        ' Resolution is written in units per 10 inches, so 300 dpi becomes 3000, the inverse of
        ' IOCA_GetIMAGESIZEPARAMETERinfo_Bytes. Each value must fit in 16 bits.
        AFP_4BytesFromLONG(imgDPIx * 10, b1, b2, b3, b4) : segStr &= Chr(b3) & Chr(b4)
        AFP_4BytesFromLONG(imgDPIy * 10, b1, b2, b3, b4) : segStr &= Chr(b3) & Chr(b4)
        AFP_4BytesFromLONG(imgWidth, b1, b2, b3, b4) : segStr &= Chr(b3) & Chr(b4)
        AFP_4BytesFromLONG(imgHeight, b1, b2, b3, b4) : segStr &= Chr(b3) & Chr(b4)
        segStr &= Chr(IOCA_FIELD_IEP) & Chr(2) & Chr(iocaCompression) & Chr(1)
        segStr &= Chr(IOCA_FIELD_IBD) & Chr(1) & Chr(imgBPP)
        ' Only 24-bit output gets this extra field, ending in three component depths of 8.
        If imgBPP = 24 Then segStr &= Chr(IOCA_FIELD_PXD) & Chr(8) & Chr(0) & Chr(&H12) & New String(Chr(0), 3) & Chr(8) & Chr(8) & Chr(8)

        ' A Do...Loop While runs at least once, so even zero-length data produces one IPD with the
        ' header and an empty chunk.
        Do
            chunkLen = imgDataLen - dataPos
            ' Chunks are capped at 8192 bytes. Example: 20000 bytes becomes 8192, 8192 and 3616,
            ' in three IPD fields.
            If chunkLen > maxDataChunk Then chunkLen = maxDataChunk
            AFP_4BytesFromLONG(chunkLen, b1, b2, b3, b4)
            ' Each chunk uses the &HFE long form with a two-byte length, the same layout
            ' IOCA_GetIMAGEDATAinfo_Bytes reads back.
            segStr &= Chr(&HFE) & Chr(&H92) & Chr(b3) & Chr(b4) & ArrayB_GetString(imgData, dataPos, chunkLen)
            ' Every chunk becomes its own IPD field with a prefix sized to its content. segStr is
            ' then cleared, so only the first field carries the header.
            outStr &= AFP_CreateFieldPrefix(AFP_IPD, segStr) & segStr
            segStr = ""
            dataPos += chunkLen
        Loop While dataPos < imgDataLen

        ' The closing pair goes into a separate final IPD after all the data chunks.
        segStr = Chr(&H93) & Chr(0) & Chr(&H71) & Chr(0)
        AFP_BuildIPDstring_Segment = outStr & AFP_CreateFieldPrefix(AFP_IPD, segStr) & segStr
    End Function

    Public Sub IOCA_GetBANDIMAGEDATAinfo_Bytes(ByRef afpFieldData() As Byte, cmdPos As Integer, ByRef bandNumber As Integer, ByRef bandImageData() As Byte, ByRef bandImageDataLen As Integer, ByRef bandImageDataBytesRetrieved As Integer)
        'Reassemble the AFP Band Image data

        Dim fullImageLen As Integer
        Dim releasePlistLengthInfo As Byte = afpFieldData(cmdPos)
        Dim parmsPos As Integer
        Dim parmsLength As Integer

        If releasePlistLengthInfo = &HFE Then
            parmsPos = cmdPos + 4
            parmsLength = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 2 + 1), 0, False)
        Else
            parmsPos = cmdPos + 2
            parmsLength = afpFieldData(cmdPos + 1)
        End If
        ' The band number is the first parameter byte. Data starts three bytes later, so the data
        ' length is the parameter length minus 3. Example: parmsLength 10 gives 7 data bytes.
        bandNumber = afpFieldData(parmsPos)
        bandImageDataLen = parmsLength - 3
        ReDim bandImageData(bandImageDataLen - 1)
        parmsPos += 3
        ' Unlike IOCA_GetIMAGEDATAinfo_Bytes, the limit here is the whole buffer length rather
        ' than a separate field length, so a split is detected only at the end of afpFieldData.
        fullImageLen = afpFieldData.Length

        If bandImageDataLen + parmsPos > fullImageLen Then           'reassembling split across multiple AFP records/fields
            bandImageDataBytesRetrieved = fullImageLen - parmsPos
            ReDim bandImageData(bandImageDataBytesRetrieved - 1)
        Else
            bandImageDataBytesRetrieved = bandImageDataLen
        End If

        If parmsPos < fullImageLen Then
            Array.Copy(afpFieldData, parmsPos, bandImageData, 0, bandImageDataBytesRetrieved)
        End If

    End Sub

    Public Sub IOCA_GetBEGINSEGMENTinfo_Bytes(ByRef afpFieldData() As Byte, cmdPos As Integer, cmdLength As Integer, ByRef bsgImageName As String)
        'Get the AFP Image segment name

        bsgImageName = ""
        Dim releasePlistLengthInfo As Byte = afpFieldData(cmdPos)
        Dim parmsPos As Integer
        Dim parmsLength As Integer

        If releasePlistLengthInfo = &HFE Then
            parmsPos = cmdPos + 4
            ' The name takes all of the command after its header: cmdLength minus 4 in long form,
            ' minus 2 otherwise.
            parmsLength = cmdLength - 4
        Else
            parmsPos = cmdPos + 2
            parmsLength = cmdLength - 2
        End If
        bsgImageName = ArrayB_GetString(afpFieldData, parmsPos, parmsLength)

    End Sub

    '****************************** Graphics Functions *******************************


    Public Sub GOCA_GetBSGinfo_Bytes(ByRef afpFieldData() As Byte, cmdPos As Integer, cmdLength As Integer, ByRef bsgName As String, ByRef bsgChained As Boolean, ByRef bsgProlog As Boolean, ByRef bsgAppendExisting As Boolean)
        'Reassemble the AFP BSG data

        Dim intBytes As Integer
        Dim bitStr As String

        ' The segment name is the four bytes at cmdPos+2, and the flag byte sits at cmdPos+7.
        bsgName = ArrayB_GetString(afpFieldData, cmdPos + 2, 4)

        intBytes = afpFieldData(cmdPos + 7)
        bitStr = AFP_Dec2Bin(intBytes, False)

        ' Flags are read as characters of the binary string: character 1 means chained, character
        ' 4 means prolog, and characters 6 and 7 must both be 1 for append-to-existing.
        If Mid(bitStr, 1, 1) = "1" Then
            bsgChained = True
        Else
            bsgChained = False
        End If

        If Mid(bitStr, 4, 1) = "1" Then
            bsgProlog = True
        Else
            bsgProlog = False
        End If

        If Mid(bitStr, 6, 2) = "11" Then
            bsgAppendExisting = True
        Else
            bsgAppendExisting = False
        End If

    End Sub

    Public Sub GOCA_GetBARinfo_Bytes(ByRef afpFieldData() As Byte, cmdPos As Integer, cmdLength As Integer, ByRef barDrawBoundary As Boolean)
        'Reassemble the AFP BAR data

        Dim intBytes As Integer
        Dim bitStr As String

        intBytes = afpFieldData(cmdPos + 1)      'Bar definition state
        bitStr = AFP_Dec2Bin(intBytes, False)

        ' Only the second character of the definition-state byte is used, and it decides whether
        ' the boundary is drawn.
        If Mid(bitStr, 2, 1) = "1" Then
            barDrawBoundary = True
        Else
            barDrawBoundary = False
        End If

    End Sub

    Public Sub GOCA_GetBIMGinfo_Bytes(ByRef afpFieldData() As Byte, cmdPos As Integer, cmdLength As Integer, ByRef bimgPosX As Integer, ByRef bimgPosY As Integer, ByRef bimgWidth As Integer, ByRef bimgHeight As Integer)
        'Reassemble the AFP BIMG data

        bimgPosX = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        bimgPosY = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)

        bimgWidth = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 8), afpFieldData(cmdPos + 9), 0, False)
        bimgHeight = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 10), afpFieldData(cmdPos + 11), 0, False)

    End Sub

    Public Sub GOCA_GetBOXinfo_Bytes(ByRef afpFieldData() As Byte, cmdPos As Integer, cmdLength As Integer, ByRef boxPosX1 As Integer, ByRef boxPosY1 As Integer, ByRef boxPosX2 As Integer, ByRef boxPosY2 As Integer, ByRef boxRoundedX As Integer, ByRef boxRoundedY As Integer)
        'Reassemble the AFP BOX data

        boxPosX1 = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)
        boxPosY1 = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 6), afpFieldData(cmdPos + 7), 16, False)
        boxPosX2 = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 8), afpFieldData(cmdPos + 9), 16, False)
        boxPosY2 = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 10), afpFieldData(cmdPos + 11), 16, False)
        boxRoundedX = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 12), afpFieldData(cmdPos + 13), 0, False)
        boxRoundedY = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 14), afpFieldData(cmdPos + 15), 0, False)

    End Sub

End Class
