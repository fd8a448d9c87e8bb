' Turns raster images and paragraph text into AFP byte output. Images take three steps:
' IOCA_BuildBIM_StartImage writes the header fields, IOCA_BuildBIM_IPD re-encodes the pixels as
' packed bilevel bits, 8-bit gray or JPEG and writes the IPD, and IOCA_BuildBIM_EndImage writes
' the closing field. Each step writes at a caller-held outStreamPos and moves it forward, so calls
' in that order give contiguous output. JDXobj_ToAFPstream_AddPage_TextBox runs every paragraph
' twice, first with output disabled to measure the total height for an optional fill rectangle,
' then for real. Between the two passes it restores the shared XMLtoAFP_Curr* position, font,
' spacing and colour fields, because each paragraph leaves its end state in them for the next
' paragraph.
Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports System.IO
Partial Public Class clsConvert_XML2AFP

    '============================================================
    Private Sub VELVODOR_4BytesFromLONG(ByRef longVar As Integer, ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte)
        ' Splits an Integer into four bytes using BitConverter, which follows the machine's byte
        ' order; on a little-endian machine &H01020304 gives ByteHigh=1, ByteMidH=2, ByteMidL=3,
        ' ByteLow=4.
        Dim bytes() As Byte
        ReDim bytes(3)

        ' GetBytes returns a new 4-element array, which replaces the one sized by the ReDim above.
        bytes = BitConverter.GetBytes(longVar)
        ByteLow = bytes(0)
        ByteMidL = bytes(1)
        ByteMidH = bytes(2)
        ByteHigh = bytes(3)
    End Sub

    '============================================================
    '============================================================

    Private Sub IOCA_BuildBIM_IPD(ByRef imgStream As System.IO.MemoryStream, ByVal convertToBPP As Integer, ByVal outStream As IO.Stream, ByRef outStreamPos As Long, ByRef retIOCAfunctionSet As Integer, ByRef retIPDdataLen As Long, ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retDPIx As Integer, ByRef retDPIy As Integer)

        ' Loads imgStream as a Bitmap and converts its pixels to convertToBPP (forced to 1 for
        ' 1bpp sources). It picks the IOCA function set, builds the IPD through a modAFP builder
        ' and writes it at outStreamPos. It returns the byte count, size and DPI so the caller can
        ' describe the same image in the header fields.
        Dim pxByte As Byte
        Dim pxColor As System.Drawing.Color
        Dim pxGray As Double
        Dim imageByte As Byte
        Dim imageByteStartPos As Integer
        Dim maxImageByteCount As Integer


        ' The Bitmap is read pixel by pixel below and disposed only after all pixel data has been
        ' built; imgStream itself is also re-read by the TIF and JPG helpers and by the raw-copy
        ' branch.
        Dim bmp As Drawing.Bitmap = New Bitmap(imgStream)
        Dim pxX As Integer, pxY As Integer

        Dim xParam As System.Drawing.Imaging.EncoderParameters
        Dim curParam As Integer
        Dim strReturn As String

        Dim imageWidth As Integer
        Dim imageHeight As Integer
        Dim dpiX As Integer
        Dim dpiY As Integer
        Dim ByteCount As Integer
        Dim decoder As System.Drawing.Imaging.ImageCodecInfo

        imageWidth = bmp.Width
        imageHeight = bmp.Height
        ' HorizontalResolution is a Single, and it is rounded to the nearest Integer here under
        ' Option Strict Off, so 299.9994 becomes 300.
        dpiX = bmp.HorizontalResolution
        dpiY = bmp.VerticalResolution

        Dim decoders As System.Drawing.Imaging.ImageCodecInfo()
        ' The loop below keeps the first codec whose MIME type is image/jpeg; it is used by Save
        ' in the 24/32 bpp branch to write JPEG data.
        decoders = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()

        ' A source that is already 1bpp is always kept bilevel, whatever depth the caller asked
        ' for.
        If (bmp.PixelFormat = PixelFormat.Format1bppIndexed) Then
            convertToBPP = 1
        End If


        'Get JPG decoder (needed later if doing JPG conversion
        decoder = Nothing
        xParam = New System.Drawing.Imaging.EncoderParameters()

        Dim j As Integer
        For j = 0 To decoders.Length - 1 Step 1
            If (decoders(j).MimeType = "image/jpeg") Then
                decoder = decoders(j)
                Exit For
            End If
        Next

        ' The parameterless EncoderParameters constructor holds one slot, so index 0 exists;
        ' quality 100 is the highest JPEG quality setting.
        xParam.Param(0) = New System.Drawing.Imaging.EncoderParameter(Encoder.Quality, 100L)

        Dim newData() As Byte
        Dim newImageStream As MemoryStream
        Dim newWidth As Integer
        Dim newHeight As Integer
        Dim newBPP As Integer
        Dim newDataIndex As Integer
        newDataIndex = 0
        newImageStream = New MemoryStream
        Dim thisByte As Byte
        Dim bitsToStuff As Integer
        Dim bytesWide As Integer, tmpBytesWide As Double
        Dim newImageReady As Boolean
        newImageReady = False

        ReDim newData(0)

        thisByte = 0
        imageByteStartPos = 0
        ' bitsToStuff is the bit position for the next pixel in the current byte; 7 is the most
        ' significant bit, so the leftmost pixel of each group of eight lands in the high bit.
        bitsToStuff = 7
        newBPP = convertToBPP

        newHeight = imageHeight
        newWidth = imageWidth

        Dim isGroup4 As Boolean = False

        ' Only 1, 8, 24 and 32 are handled; any other depth leaves newData as the one-byte array
        ' from the ReDim above and falls to the JPEG header builder further down.
        Select Case newBPP


            Case 1
                Dim imgBytes As Long()
                ReDim imgBytes(0)
                Dim imgFormat As String = ""
                Dim imgOffsets() As Long
                Dim imgLens() As Integer
                ReDim imgOffsets(0)
                ReDim imgLens(0)
                Dim imgDataCount As Integer = 0

                ' For TIFF sources the first image's offsets and format name are read. When that
                ' name contains "Group4", its strip offsets and lengths are also loaded for the
                ' pass-through branch.
                If bmp.RawFormat.Equals(Imaging.ImageFormat.Tiff) Then
                    modTIF.TIFstream_GetImageOffsetArray(imgStream, imgBytes, imgStream.Length, Nothing, 0, 1)
                    modTIF.TIFstream_GetImageInfo(imgStream, imgBytes(0), Nothing, Nothing, Nothing, Nothing, Nothing, imgFormat)
                    ' CompareMethod.Text makes the match case-insensitive, so "group4" also
                    ' matches.
                    If InStr(1, imgFormat, "Group4", CompareMethod.Text) Then
                        modTIF.TIFstream_GetImageDataPositions(imgStream, imgBytes(0), imgOffsets, imgLens, imgDataCount, False)
                    End If
                End If


                ' Pass-through path: the first strip (imgLens(0) bytes from imgOffsets(0)) is
                ' copied unchanged instead of decoding pixels.
                If isGroup4 Then
                    'No changes!
                    ReDim newData(imgLens(0) - 1)
                    imgStream.Position = imgOffsets(0)
                    imgStream.Read(newData, 0, newData.Length)
                Else


                    ' Bytes per row is width/8 rounded up; for a width of 100, 100\8=12 and
                    ' 12.5>12, so 13 bytes, with the last byte holding 4 pixels in its high bits
                    ' and zeros below.
                    bytesWide = imageWidth \ 8
                    tmpBytesWide = imageWidth / 8
                    If tmpBytesWide > bytesWide Then bytesWide += 1

                    ' Rows are packed back to back, each padded only to a whole byte, so the
                    ' buffer is bytesWide*imageHeight bytes.
                    ReDim newData(bytesWide * imageHeight - 1) 'BMP YES
                    'Try build b&w data
                    For pxY = 0 To imageHeight - 1
                        ' Resetting at each row start makes every row begin on a fresh byte, even
                        ' when the previous row ended part-way through one.
                        bitsToStuff = 7
                        thisByte = 0
                        For pxX = 0 To imageWidth - 1
                            ' GetBrightness is the HSL lightness, (max+min)/2 of the RGB channels
                            ' scaled to 0..1, so pure red counts as 0.5 and ends up as white.
                            pxGray = bmp.GetPixel(pxX, pxY).GetBrightness


                            ' Pixels darker than half brightness set their bit; at bitsToStuff=7
                            ' the OR adds 128, and at 0 it adds 1.
                            If pxGray < 0.5 Then thisByte = thisByte Or CByte(Math.Pow(2, bitsToStuff)) 'Darker = on bit, Lighter = off bit

                            ' A byte is stored when its eighth pixel is placed or when the row
                            ' ends, so a partial last byte keeps its unused low bits at zero.
                            If (bitsToStuff = 0 Or pxX = imageWidth - 1) Then 'Only write byte each 8 pixels

                                newData(newDataIndex) = thisByte
                                newDataIndex += 1
                                thisByte = 0

                            End If

                            bitsToStuff -= 1
                            ' After bit 0 the position wraps back to 7 for the next byte in the
                            ' same row.
                            If bitsToStuff < 0 Then bitsToStuff = 7

                        Next
                    Next
                End If

            ' Grayscale uses one byte per pixel with no row padding, so the buffer is width*height
            ' bytes.
            Case 8
                'Try to convert color image to grayscale

                bytesWide = imageWidth
                ReDim newData(bytesWide * imageHeight - 1)
                For pxY = 0 To imageHeight - 1
                    thisByte = 0

                    For pxX = 0 To imageWidth - 1
                        pxGray = bmp.GetPixel(pxX, pxY).GetBrightness

                        ' Brightness times 255 is rounded into a Byte, so black gives 0, white
                        ' gives 255, and 0.5 gives 127.5, which rounds to even as 128.
                        thisByte = pxGray * 255
                        newData(newDataIndex) = thisByte
                        newDataIndex += 1

                    Next pxX
                Next pxY

            Case 24, 32

                ' isJPG is filled by modJPG.JPGstream_GetImageInfo only for JPEG sources; for
                ' every other format it stays 0.
                Dim isJPG As Integer = 0 '1=BMP, (future JPG)=JPG data
                If bmp.RawFormat.Equals(Imaging.ImageFormat.Jpeg) Then
                    modJPG.JPGstream_GetImageInfo(imgStream, Nothing, Nothing, Nothing, Nothing, isJPG, Nothing, Nothing, 0)
                End If

                ' A nonzero value other than 32 makes the original file bytes go out unchanged as
                ' the JPEG data. A value of 0 (any non-JPEG source) or 32 sends the image through
                ' the redraw-and-re-encode path instead.
                If isJPG <> 0 And isJPG <> 32 Then
                    ReDim newData(imgStream.Length - 1)
                    imgStream.Position = 0
                    ' The whole stream from position 0 is copied; Length is a Long and is narrowed
                    ' to Integer for Read.
                    imgStream.Read(newData, 0, imgStream.Length)

                Else

                    Dim resizeBMP As Bitmap

                    ' The new 24bpp bitmap has the source's pixel size, so only the pixel format
                    ' and encoding change.
                    resizeBMP = New Bitmap(imageWidth, imageHeight, System.Drawing.Imaging.PixelFormat.Format24bppRgb) 'Convert at same DPI

                    ' DrawImage(image, x, y) draws at the source's physical size, and matching the
                    ' DPI keeps that a 1:1 pixel copy instead of a rescale.
                    resizeBMP.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution) 'Convert at same DPI

                    Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(resizeBMP)

                    g.DrawImage(bmp, 0, 0)
                    g.Dispose()
                    ' newImageStream starts empty, so ToArray below returns just the encoded JPEG.
                    resizeBMP.Save(newImageStream, decoder, xParam)
                    resizeBMP.Dispose()
                    newData = newImageStream.ToArray
                End If

        End Select


        ' The function set passed back depends only on the output depth: 1bpp gives 10, 8bpp gives
        ' 11, and every other depth gives 45.
        Select Case newBPP
            Case 1 : retIOCAfunctionSet = 10
            Case 8 : retIOCAfunctionSet = 11
            Case Else : retIOCAfunctionSet = 45
        End Select


        strReturn = ""
        Dim streamByte() As Byte

        Dim byteIdx As Integer = 0
        ReDim streamByte(0)
        retIPDdataLen = 0

        ' The IPD builder matches the data layout: pass-through strips for Group4, packed bits or
        ' gray bytes for the bitmap builder, and JPEG bytes for every other depth.
        Select Case newBPP
            Case 1
                If isGroup4 Then
                    strReturn = modAFP.AFP_BuildIPDstring_Group4(imageWidth, imageHeight, dpiX, dpiY, newBPP, newData, newData.Length)
                Else
                    strReturn = modAFP.AFP_BuildIPDstring_BMP(imageWidth, imageHeight, dpiX, dpiY, newBPP, newData, newData.Length)
                End If
            Case 8
                strReturn = modAFP.AFP_BuildIPDstring_BMP(imageWidth, imageHeight, dpiX, dpiY, newBPP, newData, newData.Length)
            Case Else
                strReturn = modAFP.AFP_BuildIPDstring_JPEG(imageWidth, imageHeight, dpiX, dpiY, newBPP, newData, newData.Length)
        End Select


        ' The string is turned into bytes; byteIdx as returned is the count written, and it
        ' becomes both the advance of outStreamPos and retIPDdataLen, so the length covers
        ' whatever framing the builder adds.
        outStream.Position = outStreamPos
        ArrayB_FromString(strReturn, streamByte, byteIdx)
        outStream.Write(streamByte, 0, byteIdx)
        outStreamPos = outStreamPos + byteIdx
        retIPDdataLen = byteIdx


        bmp.Dispose()

        ' No resizing happens in any branch, so the returned size is the source pixel size.
        retWidth = newWidth
        retHeight = newHeight
        retDPIx = dpiX
        retDPIy = dpiY

    End Sub

    '============================================================
    Private Sub IOCA_BuildBIM_StartImage(ByRef outStream As IO.Stream, ByRef outStreamPos As Long, ByVal imgPosX As Integer, ByVal imgPosY As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, ByVal iocaFunctionSet As Integer, ByVal imgIsInPSEG As Boolean, Optional ByVal bilevelColorCode As Integer = 0, Optional ByVal scaleWidth As Integer = 0, Optional ByVal scaleHeight As Integer = 0)
        '**********************
        '* NOTE: imgWidth/imgHeight are dimensions of image data, scaleWidth/scaleWeight are the size to scale image to on print (0=no scale)
        '**********************
        Dim bmpScaleW As Integer
        ' Writes the fields that come before the image data, in this order: BIM, BOG, OBD, OBP,
        ' MIO, IDD, EOG. Each one goes at outStreamPos, which then advances, so data written next
        ' through the same position variable lands directly after. imgWidth and imgHeight describe
        ' the pixel data; scaleWidth and scaleHeight are the printed size.
        Dim bmpScaleH As Integer
        Dim dpix As Integer
        Dim dpiy As Integer
        Dim strReturn As String
        Dim allowScale As Boolean
        Dim maintainAspectRatio As Boolean
        Dim imgPosXTrans As Integer
        Dim imgPosYTrans As Integer

        dpix = imgDPIx
        dpiy = imgDPIy

        imgPosXTrans = imgPosX
        imgPosYTrans = imgPosY

        ' Zero or negative means no scaling: the printed size equals the data size.
        If scaleWidth <= 0 Then scaleWidth = imgWidth
        If scaleHeight <= 0 Then scaleHeight = imgHeight

        allowScale = True
        maintainAspectRatio = False
        ' If either side differs from the data size, the flags flip. With data 600x400 and scale
        ' 0x0 they are allowScale True and maintainAspectRatio False; with scale 300x200 they are
        ' False and True. Both are passed to the MIO builder.
        If scaleWidth <> imgWidth Or scaleHeight <> imgHeight Then
            allowScale = False
            maintainAspectRatio = True
        End If

        bmpScaleW = scaleWidth
        bmpScaleH = scaleHeight

        strReturn = ""
        Dim streamByte() As Byte

        Dim byteIdx As Integer = 0
        ReDim streamByte(0)

        strReturn = modAFP.AFP_BuildBIMstring("")
        ' Same write pattern for each field: seek to outStreamPos, convert the string into
        ' streamByte, write byteIdx bytes, and advance the position by that count.
        outStream.Position = outStreamPos
        ArrayB_FromString(strReturn, streamByte, byteIdx)
        outStream.Write(streamByte, 0, byteIdx)
        outStreamPos = outStreamPos + byteIdx

        strReturn = modAFP.AFP_BuildBOGstring("")
        outStream.Position = outStreamPos
        ArrayB_FromString(strReturn, streamByte, byteIdx)
        outStream.Write(streamByte, 0, byteIdx)
        outStreamPos = outStreamPos + byteIdx

        ' The OBD takes the printed (scaled) size together with the data DPI, while the IDD
        ' further down takes the pixel size of the data.
        strReturn = modAFP.AFP_BuildOBDstring(bmpScaleW, bmpScaleH, dpix, dpiy, 1)
        outStream.Position = outStreamPos
        ArrayB_FromString(strReturn, streamByte, byteIdx)
        outStream.Write(streamByte, 0, byteIdx)
        outStreamPos = outStreamPos + byteIdx

        ' The position goes through unchanged; the zeros and imgIsInPSEG are passed straight to
        ' the OBP builder.
        strReturn = modAFP.AFP_BuildOBPstring(imgPosXTrans, imgPosYTrans, 0, 0, 0, 0, 0, imgIsInPSEG)
        outStream.Position = outStreamPos
        ArrayB_FromString(strReturn, streamByte, byteIdx)
        outStream.Write(streamByte, 0, byteIdx)
        outStreamPos = outStreamPos + byteIdx

        strReturn = modAFP.AFP_BuildMIOstring(allowScale, maintainAspectRatio, False, False, False)
        outStream.Position = outStreamPos
        ArrayB_FromString(strReturn, streamByte, byteIdx)
        outStream.Write(streamByte, 0, byteIdx)
        outStreamPos = outStreamPos + byteIdx

        strReturn = modAFP.AFP_BuildIDDstring(imgWidth, imgHeight, imgDPIx, imgDPIy, iocaFunctionSet, bilevelColorCode)
        outStream.Position = outStreamPos
        ArrayB_FromString(strReturn, streamByte, byteIdx)
        outStream.Write(streamByte, 0, byteIdx)
        outStreamPos = outStreamPos + byteIdx


        strReturn = modAFP.AFP_BuildEOGstring("")
        outStream.Position = outStreamPos
        ArrayB_FromString(strReturn, streamByte, byteIdx)
        outStream.Write(streamByte, 0, byteIdx)
        outStreamPos = outStreamPos + byteIdx

    End Sub

    '============================================================
    Private Sub IOCA_BuildBIM_EndImage(ByRef outStream As IO.Stream, ByRef outStreamPos As Long)
        ' Writes the single EIM field at outStreamPos and advances it by the byte count, closing
        ' an image opened by IOCA_BuildBIM_StartImage.
        Dim strReturn As String

        Dim streamByte() As Byte
        Dim byteIdx As Integer

        strReturn = ""
        byteIdx = 0
        ReDim streamByte(0)


        strReturn = modAFP.AFP_BuildEIMstring("")
        outStream.Position = outStreamPos
        ArrayB_FromString(strReturn, streamByte, byteIdx)
        outStream.Write(streamByte, 0, byteIdx)
        outStreamPos = outStreamPos + byteIdx

    End Sub

    '============================================================
    '============================================================
    Private Function VELVODOR_GetPageFontNum(ByRef x2aPage As VELVODOR_Page, ByVal fntInternalID As String) As Integer

        ' Returns the 1-based position of the first page font whose internalID matches, or 0 when
        ' none matches or the page has no fonts; a match at index 2 returns 3.
        Dim i As Integer
        Dim retNum As Integer

        retNum = 0
        For i = 0 To x2aPage.pageFontCount - 1
            If x2aPage.pageFonts(i).internalID = fntInternalID Then
                retNum = i + 1
                Exit For
            End If
        Next

        VELVODOR_GetPageFontNum = retNum

    End Function

    '============================================================


    '(returns height of paragraph)
    Private Function JDXobj_ToAFPstream_AddPage_TextBox_Paragraph_PresText(ByRef x2aPage As VELVODOR_Page, ByRef x2aPara As VELVODOR_Paragraph, ByRef x2aTextBox As VELVODOR_Textbox, ByVal paraIdx As Integer, ByVal paraCount As Integer, Optional ByVal disableWrite As Boolean = False) As Double

        '========== PARAGRAPH PROPERTIES ========== 
        Dim paraAFPFontInternalID As String : paraAFPFontInternalID = ""
        ' Lays out one paragraph inside a textbox and returns its height in inches. It wraps the
        ' text, then for each wrapped line it works out the baseline and the start position for
        ' the alignment, and, unless disableWrite is set, writes one BPT, text field and EPT
        ' group. Both passes update the shared XMLtoAFP_Curr* fields, which the next paragraph
        ' starts from.
        Dim paraDrawColor As String : paraDrawColor = ""
        Dim paraLineInc_Inches As String : paraLineInc_Inches = ""
        Dim paraIncA_Inches As Double : paraIncA_Inches = 0
        Dim paraIncB_Inches As Double : paraIncB_Inches = 0
        Dim paraWidth_Inches As Double : paraWidth_Inches = 0
        Dim paraWidth_Pixels As Integer : paraWidth_Pixels = 0
        Dim paraX_Inches As Double : paraX_Inches = 0
        Dim paraY_Inches As Double : paraY_Inches = 0
        Dim paraRotation As Integer : paraRotation = 0
        Dim paraIndentL_Inches As Double
        Dim paraIndentR_Inches As Double
        Dim paraIndentF_Inches As Double
        Dim paraIndentH_Inches As Double
        Dim wrapWidth_PointsArrayIdx As Integer
        Dim retParaHeight As Double
        Dim BPTtestStr As String : BPTtestStr = ""
        '========== STATIC PARAGRAPH ELEMENTS ========== 
        Dim paraFontNum As Integer : paraFontNum = 0
        Dim wordUnderline As Boolean : wordUnderline = False
        '========== WRAPPING PROPERTIES ========== 
        Dim wrapWidthPixels As Integer
        ' wrapPoints holds the available width in inches for each wrapped line, one slot per line
        ' index (1001 slots); wrapPointSize is the last index, 1000.
        Dim wrapPoints(1000) As Double
        Dim wrapPointSize As Integer : wrapPointSize = (wrapPoints.Length - 1)
        Dim thisTBwrapBlock As VELVODOR_WrapBlock
        '==========
        Dim xyz As Integer
        '==========
        '========== LINE NUMBERS ========== 
        Dim paraLineCount As Integer : paraLineCount = 0
        Dim paraLineSpacingPointsStr As String : paraLineSpacingPointsStr = ""
        Dim paraLineSpacingPoints As Double : paraLineSpacingPoints = 0
        '========== PARAGRAPH DIMENSIONS ========== 
        Dim paraPosILrunning As Double : paraPosILrunning = 0
        Dim paraPosBLrunning As Double : paraPosBLrunning = 0
        '========== ALIGNMENT and REPOSITIONING VARS ========== 
        Dim paraAlignmentByte As String : paraAlignmentByte = ""
        Dim lastWordRightPosX As Integer : lastWordRightPosX = 0
        Dim lastWordRightPosXoriginal As Integer : lastWordRightPosXoriginal = 0
        Dim lastWordLastCharCspace As Integer : lastWordLastCharCspace = 0
        Dim paraLineSpaceCount As Integer : paraLineSpaceCount = 0
        Dim paraLineSpaceStartPos As Integer : paraLineSpaceStartPos = 0
        Dim paraLineSpaceCurrPos As Integer : paraLineSpaceCurrPos = 0
        Dim paraLineLengthNoSpaces As Integer : paraLineLengthNoSpaces = 0
        Dim paraLineSpaceInc As Integer : paraLineSpaceInc = 0
        Dim wrapWordPartsCount As Integer : wrapWordPartsCount = 0
        Dim wrapWordPartsAFP As String : wrapWordPartsAFP = ""
        Dim wrapWordPartsBangAFP As String : wrapWordPartsBangAFP = ""
        Dim wrapWordPartsText As String : wrapWordPartsText = ""
        '========== 
        Dim retParaWidthPixels As Integer : retParaWidthPixels = 0
        Dim defaultParaIndent As Integer : defaultParaIndent = 0
        '==========
        Dim tabPosArray() As Double
        Dim tabAlignArray() As String
        Dim tabArraySize As Integer
        '========== BUILD AFP STREAM ========== 
        Dim BPTstr As String
        Dim BPTstream() As Byte
        Dim BPTidx As Integer
        '========== BUILD AFP STREAM ========== 
        Dim wordCurrChar As String
        Dim wordCurrCharASCII As Integer
        Dim wordCharIncPos As Integer
        Dim wordCharIncSpace As Integer
        Dim wordCharIncSpaceLine As Integer
        Dim curParaLineStartPos As Double
        '==========
        Dim wrapLineIDX As Integer
        Dim wordIdx As Integer
        Dim wordPartIdx As Integer

        Dim z As Integer, y As Integer
        '==========
        '==========

        For z = 0 To wrapPoints.Length - 1
            wrapPoints(z) = Val(x2aTextBox.tboxWrapWidth_Inches)
            wrapPoints(z) = wrapPoints(z) - Val(x2aPara.paraIndentL_Inches) - Val(x2aPara.paraIndentR_Inches)
            If z = 0 Then
                wrapPoints(z) = wrapPoints(z) - Val(x2aPara.paraIndentFL_Inches)
            End If
        Next

        ' ReDim takes an upper bound, so each array has paraTabCount+1 slots; tabArraySize counts
        ' only the filled ones.
        ReDim tabPosArray(x2aPara.paraTabCount)
        ReDim tabAlignArray(x2aPara.paraTabCount)
        tabArraySize = 0
        For z = 0 To x2aPara.paraTabCount - 1
            tabPosArray(z) = x2aPara.paraTabs(z).tabPos_Inches
            tabAlignArray(z) = x2aPara.paraTabs(z).tabAlignment
            tabArraySize = tabArraySize + 1 '** Non-psuedo indexed so can be used with functions that receive array size
        Next

        'Handle PresText if exists
        Dim testPresText As String
        testPresText = ""
        ' A "!F=name!" code is put before the text so that the wrapper measures from the
        ' paragraph's own font.
        testPresText = testPresText & "!F=" & x2aPara.textCodedFontName & "!"

        thisTBwrapBlock = New VELVODOR_WrapBlock
        ' The wrapper fills thisTBwrapBlock with lines, words, word parts and pixel widths, using
        ' the page's horizontal DPI, the per-line widths and the tab stops.
        JDXobj_ToAFPstream_PresTextToJDXwrap(testPresText & x2aPara.presText, x2aPage.pageDPIx, thisTBwrapBlock, wrapPoints, wrapPointSize, tabPosArray, tabAlignArray, tabArraySize)


        ' The font number is looked up from textCodedFontName against the page fonts' internalIDs;
        ' 0 when there is no match.
        paraFontNum = VELVODOR_GetPageFontNum(x2aPage, x2aPara.textCodedFontName)
        wordUnderline = x2aPara.textUnderline

        '========== BUILD AFP STREAM ========== 
        BPTstr = ""
        ReDim BPTstream(0)
        BPTidx = 0
        '========== BUILD AFP STREAM ========== 

        paraLineCount = thisTBwrapBlock.wrapLineCount
        BPTtestStr = ""

        Dim wordNextIncChars As Integer : wordNextIncChars = 0
        Dim paraAlignWordSpaceInc As Integer
        Dim paraAlignWordSpaceCount As Integer
        paraAlignWordSpaceInc = 0
        paraAlignWordSpaceCount = -1
        Dim noSpacesBoxWidth_Pixels As Integer

        paraIndentF_Inches = 0
        paraIndentL_Inches = 0
        paraIndentR_Inches = 0
        paraIndentH_Inches = 0

        '========== PARAGRAPH PROPERTIES ========== 
        paraLineInc_Inches = x2aPara.paraLineSpacing_Inches
        ' A blank line-spacing value inherits the one left by the previous paragraph.
        If paraLineInc_Inches = "" Then
            paraLineInc_Inches = XMLtoAFP_CurrLineInc_Inches
        End If
        paraIncA_Inches = VELVODOR_String_GetValueOrCurrent(x2aPara.paraSpacingA_Inches, XMLtoAFP_CurrParaIncA_Inches)
        paraIncB_Inches = VELVODOR_String_GetValueOrCurrent(x2aPara.paraSpacingB_Inches, XMLtoAFP_CurrParaIncB_Inches)
        paraRotation = x2aTextBox.tboxRotation

        paraX_Inches = VELVODOR_String_GetValueOrCurrent(x2aTextBox.tboxX_Inches, XMLtoAFP_CurrX_Inches)
        paraY_Inches = VELVODOR_String_GetValueOrCurrent(x2aTextBox.tboxY_Inches, XMLtoAFP_CurrY_Inches)

        paraIndentL_Inches = Val(x2aPara.paraIndentL_Inches)
        paraIndentR_Inches = Val(x2aPara.paraIndentR_Inches)
        paraIndentF_Inches = Val(x2aPara.paraIndentFL_Inches)
        paraIndentH_Inches = Val(x2aPara.paraIndentH_Inches)

        'First paragraph never inherits paraLineInc -- just starts at Page LID
        If paraIdx <> 0 Then
            ' Every paragraph after the first ignores the box Y and starts at
            ' XMLtoAFP_CurrY_Inches, which the previous paragraph set to its last baseline plus
            ' its spacing-after.
            paraY_Inches = VELVODOR_String_GetValueOrCurrent("", XMLtoAFP_CurrY_Inches)
        End If

        '== Indent / Spacing running calcs 
        paraPosBLrunning = paraY_Inches

        paraWidth_Inches = 0

        paraWidth_Inches = Val(x2aTextBox.tboxWrapWidth_Inches)

        ' Inches times DPI is rounded to whole pixels: 6 in at 300 dpi gives 1800.
        paraWidth_Pixels = paraWidth_Inches * x2aPage.pageDPIx

        'Set default font and init lineHeight
        paraAFPFontInternalID = x2aPara.textFont.internalID
        If paraAFPFontInternalID = "" Then paraAFPFontInternalID = XMLtoAFP_CurrFontInternalID

        'Set paraDrawColor
        paraDrawColor = XMLtoAFP_CurrDrawColor
        If Trim(x2aPara.textColor) <> "" Then paraDrawColor = x2aPara.textColor


        paraPosBLrunning = paraY_Inches
        paraPosILrunning = paraX_Inches

        paraPosILrunning = paraPosILrunning + paraIndentL_Inches

        ' The left and right indents come off the width in pixels: 1800 - (0.5+0.5)*300 = 1500.
        paraWidth_Pixels = paraWidth_Pixels - CInt((paraIndentL_Inches + paraIndentR_Inches) * x2aPage.pageDPIx)

        wrapWordPartsText = ""

        '==================================================

        lastWordRightPosX = 0
        lastWordRightPosXoriginal = 0
        lastWordLastCharCspace = 0
        noSpacesBoxWidth_Pixels = 0

        paraLineSpaceStartPos = 0
        paraLineSpaceCurrPos = 0
        paraLineSpaceCount = 0
        paraLineLengthNoSpaces = 0
        paraLineSpaceInc = 0

        paraLineSpacingPointsStr = ""
        paraLineSpacingPoints = 0

        ' The spacing-before is added once, ahead of the first line's advance.
        paraPosBLrunning = paraPosBLrunning + paraIncB_Inches

        Dim wordWidthWithoutSpaces As Integer : wordWidthWithoutSpaces = 0
        Dim lineStartedWithTAB As Boolean : lineStartedWithTAB = False

        Dim paraStartPosIL As Double
        Dim paraStartWidth As Integer
        ' The start position and width without the first-line indent are saved here, so every line
        ' can reset from them.
        paraStartPosIL = paraPosILrunning
        paraStartWidth = paraWidth_Pixels

        '--- Line loop - create and writeout each line
        For wrapLineIDX = 0 To paraLineCount - 1


            If wrapLineIDX = 0 Then
                paraPosILrunning = paraStartPosIL + paraIndentF_Inches
                ' With a start of 1.5 in and FL=0.25 at 300 dpi, the first line starts at 1.75 in
                ' and its width drops from 1500 to 1425 pixels.
                paraWidth_Pixels = paraStartWidth - CInt(paraIndentF_Inches * x2aPage.pageDPIx)
            Else
                paraPosILrunning = paraStartPosIL
                paraWidth_Pixels = paraStartWidth
            End If

            ' The keywords are compared with their double quotes included. The result is in
            ' inches: SINGLE with a 12-point tallest glyph gives (12+1.5)/72 = 0.1875, and DOUBLE
            ' gives (14/72)*2 ≈ 0.389. Any other value is taken as a plain number.
            Select Case paraLineInc_Inches
                Case """SINGLE"""
                    paraLineSpacingPoints = ((thisTBwrapBlock.wrapLines(wrapLineIDX).wrapLineMaxHeight_Points + 1.5) / 72) * 1
                Case """DOUBLE"""
                    paraLineSpacingPoints = ((thisTBwrapBlock.wrapLines(wrapLineIDX).wrapLineMaxHeight_Points + 2) / 72) * 2
                Case """1.5LINES"""
                    paraLineSpacingPoints = ((thisTBwrapBlock.wrapLines(wrapLineIDX).wrapLineMaxHeight_Points + 2) / 72) * 1.5
                Case Else 'Assume set from constants
                    paraLineSpacingPoints = VELVODOR_String_GetValueOrCurrent(x2aPara.paraLineSpacing_Inches, Val(XMLtoAFP_CurrLineInc_Inches))
            End Select

            ' The first paragraph overrides this with the tallest glyph height alone, so 12 points
            ' advances 12/72 ≈ 0.167 in with no added leading.
            If paraIdx = 0 Then
                paraLineSpacingPoints = (thisTBwrapBlock.wrapLines(wrapLineIDX).wrapLineMaxHeight_Points / 72) * 1
            End If


            ' The baseline moves down before the line is drawn, so the first baseline sits one
            ' line advance below the paragraph top plus the spacing-before.
            paraPosBLrunning = paraPosBLrunning + paraLineSpacingPoints

            noSpacesBoxWidth_Pixels = thisTBwrapBlock.wrapLines(wrapLineIDX).wrapLineWidth_Pixels
            ' Only the first letter counts, case-insensitively. A value starting with any other
            ' letter matches no case, so the positions carry over from the previous line, or stay
            ' 0 on the first line.
            Select Case UCase(Left(x2aPara.paraAlignment, 1))
                Case "L"
                    ' Left: the line starts at the inline start converted to pixels, and its right
                    ' end is that start plus the line width. The -1 is passed on to
                    ' PTOCA_BuildCmdString_SetVarSpaceInc when the line is written.
                    lastWordRightPosXoriginal = paraPosILrunning * x2aPage.pageDPIx
                    paraLineSpaceInc = -1
                    lastWordRightPosX = lastWordRightPosXoriginal + noSpacesBoxWidth_Pixels
                Case "R"
                    ' This needs at least one word on the line. The last word's trailing character
                    ' space is removed, so the visible ink, not the advance, meets the right edge.
                    ' At 300 dpi, with a start of 1 in, width 1500 and a line of 900, the start is
                    ' 300+1500-900=900 and the end is 1800.
                    noSpacesBoxWidth_Pixels = noSpacesBoxWidth_Pixels - thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWords(thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWordCount - 1).wordLastCharCspace_Pixels
                    ' Start = line start × DPI + the line's available width − line width, so the line
                    ' ends at the right indent.
                    lastWordRightPosXoriginal = (paraPosILrunning * x2aPage.pageDPIx) + paraWidth_Pixels - noSpacesBoxWidth_Pixels
                    paraLineSpaceInc = -1
                    lastWordRightPosX = lastWordRightPosXoriginal + noSpacesBoxWidth_Pixels
                Case "C"
                    ' As with right alignment, the trailing character space is excluded. With the
                    ' same numbers, the start is 300+750-450=600.
                    noSpacesBoxWidth_Pixels = noSpacesBoxWidth_Pixels - thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWords(thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWordCount - 1).wordLastCharCspace_Pixels
                    ' Start = centre of the line's available width in pixels − half the line width.
                    ' Integer division drops an odd pixel.
                    lastWordRightPosXoriginal = (paraPosILrunning * x2aPage.pageDPIx) + (paraWidth_Pixels \ 2) - (noSpacesBoxWidth_Pixels \ 2)
                    paraLineSpaceInc = -1
                    lastWordRightPosX = lastWordRightPosXoriginal + noSpacesBoxWidth_Pixels
                Case "J"
                    ' An empty line gives a zero width instead of reading a word at index -1.
                    If thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWordCount = 0 Then
                        noSpacesBoxWidth_Pixels = 0
                    Else
                        noSpacesBoxWidth_Pixels = noSpacesBoxWidth_Pixels - thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWords(thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWordCount - 1).wordLastCharCspace_Pixels
                    End If
                    lastWordRightPosXoriginal = paraPosILrunning * x2aPage.pageDPIx
                    paraLineSpaceCount = thisTBwrapBlock.wrapLines(wrapLineIDX).wrapLineSpaceCount
                    paraAlignWordSpaceInc = x2aPara.textFont.SpaceCharInc
                    wordWidthWithoutSpaces = thisTBwrapBlock.wrapLines(wrapLineIDX).wrapLineWidth_Pixels_NoSpaces
                    ' The last line of a justified paragraph is not stretched; it is set like a
                    ' left-aligned line.
                    If wrapLineIDX = paraLineCount - 1 Then
                        paraLineSpaceInc = -1
                        lastWordRightPosX = lastWordRightPosXoriginal + noSpacesBoxWidth_Pixels
                        paraAlignWordSpaceCount = 0
                    Else
                        If paraLineSpaceCount > 0 Then
                            ' The current width per space is found, then the spare box width is
                            ' spread over the gaps. Line width 1200, no-space width 1000, 4 spaces
                            ' and box width 1500 give (200\4=50)+75=125. The check below drops the
                            ' result by one when CInt rounded up, so 302/4=75.5 gives 125, not
                            ' 126.
                            paraAlignWordSpaceInc = (noSpacesBoxWidth_Pixels - wordWidthWithoutSpaces) \ paraLineSpaceCount
                            paraLineSpaceInc = paraAlignWordSpaceInc + CInt((paraWidth_Pixels - noSpacesBoxWidth_Pixels) / paraLineSpaceCount)
                            If paraLineSpaceInc > paraAlignWordSpaceInc + ((paraWidth_Pixels - noSpacesBoxWidth_Pixels) / paraLineSpaceCount) Then
                                paraLineSpaceInc = paraLineSpaceInc - 1
                            End If
                        Else
                            paraLineSpaceInc = -1
                        End If
                        ' This is the last word's width without its trailing character space; it
                        ' lets the last word be placed flush against the right edge in the word
                        ' loop below.
                        paraLineLengthNoSpaces = thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWords(thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWordCount - 1).wordWidth_Pixels - thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWords(thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWordCount - 1).wordLastCharCspace_Pixels
                    End If

            End Select

            '== if noWrite mode = True, then skip
            If disableWrite = False Then


                ' In measuring mode nothing is written, but the baseline and shared-state updates
                ' still run, so the height returned matches the real pass.
                XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
                BPTstr = modAFP.AFP_BuildBPTstring("")
                ArrayB_FromString(BPTstr, BPTstream, BPTidx)
                XMLtoAFP_CurrTempAFPstream.Write(BPTstream, 0, BPTidx)
                XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + BPTidx

                Dim lineStr As String : lineStr = ""
                ' The control sequence is, in order: escape, variable space increment, inline
                ' start in pixels, baseline (inches times vertical DPI), rotation, font number,
                ' then colour from the paragraph's colour code.
                lineStr = lineStr & modAFP.PTOCA_BuildCmdString_EscapeSequence()
                lineStr = lineStr & modAFP.PTOCA_BuildCmdString_SetVarSpaceInc(paraLineSpaceInc)
                lineStr = lineStr & modAFP.PTOCA_BuildCmdString_SetILpos(lastWordRightPosXoriginal)
                lineStr = lineStr & modAFP.PTOCA_BuildCmdString_SetBLpos(paraPosBLrunning * x2aPage.pageDPIy)
                lineStr = lineStr & modAFP.PTOCA_BuildCmdString_SetRotation(paraRotation)
                lineStr = lineStr & modAFP.PTOCA_BuildCmdString_SetFontNum(paraFontNum)
                lineStr = lineStr & VELVODOR_String_BuildPTXcmd_SetColor_FromBangCode(paraDrawColor, "")


                Dim curWordCount As Integer

                ' For each word: a tab flushes pending text and moves right by its pixel width; a
                ' space is added to the pending text; a real word's parts are either bang codes,
                ' which flush pending text and insert their commands, or text, which is added to
                ' the pending text.
                For wordIdx = 0 To thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWordCount - 1
                    If thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWords(wordIdx).wordIsTab Then
                        If wrapWordPartsText <> "" Then
                            lineStr = lineStr & modAFP.PTOCA_BuildCmdString_Text(wrapWordPartsText)
                            wrapWordPartsText = ""
                        End If
                        lineStr = lineStr & modAFP.PTOCA_BuildCmdString_RelativeMoveIL(thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWords(wordIdx).wordWidth_Pixels)

                    ElseIf thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWords(wordIdx).wordIsSpace Then
                        wrapWordPartsText = wrapWordPartsText & " "
                    Else 'Real word
                        For wordPartIdx = 0 To thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWords(wordIdx).wordPartCount - 1

                            wrapWordPartsAFP = thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWords(wordIdx).wordParts(wordPartIdx)

                            ' VELVODOR_String_IsBangCode returns an empty string for plain text;
                            ' any other return is inserted as-is as the command output for that
                            ' part.
                            wrapWordPartsBangAFP = VELVODOR_String_IsBangCode(wrapWordPartsAFP, x2aPage, "", paraFontNum, paraDrawColor, wordUnderline)
                            If wrapWordPartsBangAFP <> "" Then ' It's a BANG command -- process command
                                If wrapWordPartsText <> "" Then
                                    lineStr = lineStr & modAFP.PTOCA_BuildCmdString_Text(wrapWordPartsText)
                                    wrapWordPartsText = ""
                                End If
                                lineStr = lineStr & wrapWordPartsBangAFP
                            Else 'Regular text
                                ' For the last word of a justified line that is not the
                                ' paragraph's last, pending text is flushed and the inline
                                ' position is set absolutely. With a start of 300, width 1500 and
                                ' a 200-pixel word, it goes to 1600, so the word ends at 1800.
                                If UCase(Left(x2aPara.paraAlignment, 1)) = "J" Then
                                    If wordIdx = thisTBwrapBlock.wrapLines(wrapLineIDX).wrapWordCount - 1 And wrapLineIDX <> thisTBwrapBlock.wrapLineCount - 1 Then
                                        If wrapWordPartsText <> "" Then
                                            lineStr = lineStr & modAFP.PTOCA_BuildCmdString_Text(wrapWordPartsText)
                                            wrapWordPartsText = ""
                                        End If
                                        lineStr = lineStr & modAFP.PTOCA_BuildCmdString_SetILpos(lastWordRightPosXoriginal + paraWidth_Pixels - paraLineLengthNoSpaces)
                                    End If
                                End If

                                wrapWordPartsText = wrapWordPartsText & wrapWordPartsAFP

                            End If
                        Next
                    End If

                Next

                ' Text still pending when the line ends is flushed, so no characters carry over
                ' into the next line.
                If wrapWordPartsText <> "" Then
                    lineStr = lineStr & modAFP.PTOCA_BuildCmdString_Text(wrapWordPartsText)
                    wrapWordPartsText = ""
                End If

                'Write out Field
                wrapWordPartsAFP = modAFP.AFP_CreateFieldPrefix(&HD3EE9B, lineStr)
                wrapWordPartsAFP = wrapWordPartsAFP & lineStr


                ' The stream is still positioned just after the BPT written above, so the field
                ' follows it directly.
                ArrayB_FromString(wrapWordPartsAFP, BPTstream, BPTidx)
                XMLtoAFP_CurrTempAFPstream.Write(BPTstream, 0, BPTidx)
                XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + BPTidx

                XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
                ' The EPT closes this line's group; every wrapped line gets its own BPT, field and
                ' EPT.
                wrapWordPartsAFP = modAFP.AFP_BuildEPTstring("")
                ArrayB_FromString(wrapWordPartsAFP, BPTstream, BPTidx)
                XMLtoAFP_CurrTempAFPstream.Write(BPTstream, 0, BPTidx)
                XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + BPTidx

            End If


        Next wrapLineIDX


        ' The spacing-after is added once after the last line and is included in both the returned
        ' height and the next paragraph's start Y.
        paraPosBLrunning = paraPosBLrunning + paraIncA_Inches

        ' Start Y 1.0, before 0.1, two lines of 0.1875 and after 0.05 end at 1.525, so the height
        ' is 0.525 in.
        retParaHeight = paraPosBLrunning - paraY_Inches

        ' Shared state passed on: X is the right end of the last line in inches, and Y is where
        ' the next paragraph starts; font, line spacing (with its quotes kept), spacing and colour
        ' become the next defaults.
        XMLtoAFP_CurrX_Inches = lastWordRightPosX / x2aPage.pageDPIx
        XMLtoAFP_CurrY_Inches = paraPosBLrunning
        XMLtoAFP_CurrFontInternalID = paraAFPFontInternalID
        XMLtoAFP_CurrLineInc_Inches = paraLineInc_Inches

        XMLtoAFP_CurrParaIncA_Inches = paraIncA_Inches

        XMLtoAFP_CurrParaIncB_Inches = paraIncB_Inches

        XMLtoAFP_CurrDrawColor = paraDrawColor

        JDXobj_ToAFPstream_AddPage_TextBox_Paragraph_PresText = retParaHeight

    End Function

    ''' <summary>
    ''' When presText is blank, the plain textString is copied into it and laid out the same way.
    ''' Because x2aPara is ByRef, the copy stays in the caller's paragraph, so the later writing
    ''' pass finds presText already filled.
    ''' </summary>
    Private Function JDXobj_ToAFPstream_AddPage_TextBox_Paragraph(ByRef x2aPage As VELVODOR_Page, ByRef x2aPara As VELVODOR_Paragraph, ByRef x2aTextBox As VELVODOR_Textbox, ByVal paraIdx As Integer, ByVal paraCount As Integer, Optional ByVal disableWrite As Boolean = False) As Double

        If x2aPara.presText <> "" Then
            JDXobj_ToAFPstream_AddPage_TextBox_Paragraph = JDXobj_ToAFPstream_AddPage_TextBox_Paragraph_PresText(x2aPage, x2aPara, x2aTextBox, paraIdx, paraCount, disableWrite)
        Else
            x2aPara.presText = x2aPara.textString
            JDXobj_ToAFPstream_AddPage_TextBox_Paragraph = JDXobj_ToAFPstream_AddPage_TextBox_Paragraph_PresText(x2aPage, x2aPara, x2aTextBox, paraIdx, paraCount, disableWrite)
        End If

    End Function

    '(big function)
    Private Sub JDXobj_ToAFPstream_AddPage_TextBox(ByRef x2aPage As VELVODOR_Page, ByRef x2aText As VELVODOR_Textbox, Optional ByVal disableWrite As Boolean = False)

        ' Lays out a textbox. It resolves and stores the box position, measures every paragraph
        ' with output disabled, and writes a fill rectangle of that measured height when a fill
        ' colour is set. It then lays out the paragraphs again for real, leaving the running
        ' height in tboxHeight_Inches.
        Dim newX_Inches As Double
        Dim newY_Inches As Double

        '========== STATIC PARAGRAPH ELEMENTS ========== 
        'Note: *Each new paragraph within the Taxtbox object starts fresh with alignment and fonts
        '========== PARAGRAPH PROPERTIES ========== 
        Dim retParaHeight As Double
        '========== BUILD AFP STREAM ========== 
        Dim BPTstr As String
        Dim BPTstream() As Byte
        Dim BPTidx As Integer
        '========== BUILD TEXT FILE ========== 
        Dim outFileLine As String : outFileLine = ""
        '==========
        Dim firstCharLineStartXY As String
        Dim lineLatentFontSize As Integer
        '==========
        Dim wordsSeen As Integer
        Dim paraLineCount As Integer
        Dim fillBoxColor As String
        '==========
        Dim paraIdx As Integer
        '==========


        '========== INIT TEXTBOX OBJECT ========== 
        'First Check for inherited coordinates.  If none (i.e. no trailing ";....."), inherit x/y from previous textbox.
        BPTstr = ""
        ReDim BPTstream(0)
        BPTidx = 0

        ' Blank box coordinates fall back to the current shared position; the resolved values are
        ' written back into the textbox, which the paragraphs and the fill rectangle both read.
        newX_Inches = VELVODOR_String_GetValueOrCurrent(x2aText.tboxX_Inches, XMLtoAFP_CurrX_Inches)
        newY_Inches = VELVODOR_String_GetValueOrCurrent(x2aText.tboxY_Inches, XMLtoAFP_CurrY_Inches)
        XMLtoAFP_CurrTextOrientationIL = x2aText.tboxRotation


        XMLtoAFP_CurrX_Inches = newX_Inches
        XMLtoAFP_CurrY_Inches = newY_Inches
        x2aText.tboxX_Inches = newX_Inches
        x2aText.tboxY_Inches = newY_Inches

        '== 


        '== Preprocess paragraphs and find total height (allows for filled box background)
        Dim totalTboxHeight As Double : totalTboxHeight = 0
        Dim thisParaHeight As Double : thisParaHeight = 0
        Dim tObj As VELVODOR_Rect
        ' The paragraph routine overwrites these shared fields even when not writing, so they are
        ' saved here to be restored after the measuring pass.
        Dim savedCurrX As Double = XMLtoAFP_CurrX_Inches
        Dim savedCurrY As Double = XMLtoAFP_CurrY_Inches
        Dim savedCurrFont As String = XMLtoAFP_CurrFontInternalID
        Dim savedCurrLineInc As String = XMLtoAFP_CurrLineInc_Inches
        Dim savedCurrIncA As Double = XMLtoAFP_CurrParaIncA_Inches
        Dim savedCurrIncB As Double = XMLtoAFP_CurrParaIncB_Inches
        Dim savedCurrColor As String = XMLtoAFP_CurrDrawColor
        'Paragraph
        For paraIdx = 0 To x2aText.tboxParagraphCount - 1
            ' disableWrite True: only the heights are computed. Each paragraph's start Y depends
            ' on the one before, so they must run in order.
            thisParaHeight = JDXobj_ToAFPstream_AddPage_TextBox_Paragraph(x2aPage, x2aText.tboxParagraphs(paraIdx), x2aText, paraIdx, x2aText.tboxParagraphCount, True)
            totalTboxHeight = totalTboxHeight + thisParaHeight
            x2aText.tboxHeight_Inches = totalTboxHeight
        Next paraIdx

        ' The restore makes the writing pass start from the same state as the measuring pass, so
        ' both produce the same positions and heights.
        XMLtoAFP_CurrX_Inches = savedCurrX
        XMLtoAFP_CurrY_Inches = savedCurrY
        XMLtoAFP_CurrFontInternalID = savedCurrFont
        XMLtoAFP_CurrLineInc_Inches = savedCurrLineInc
        XMLtoAFP_CurrParaIncA_Inches = savedCurrIncA
        XMLtoAFP_CurrParaIncB_Inches = savedCurrIncB
        XMLtoAFP_CurrDrawColor = savedCurrColor

        '== If FillColor, write BOX
        If x2aText.tboxFillColor <> "" Then
            ' The rectangle is written before any text of the box; it uses the box's top-left, its
            ' wrap width, and the height measured above.
            tObj = New VELVODOR_Rect
            tObj.rectX_Inches = x2aText.tboxX_Inches
            tObj.rectY_Inches = x2aText.tboxY_Inches
            tObj.rectWidth_Inches = Val(x2aText.tboxWrapWidth_Inches)
            tObj.rectHeight_Inches = totalTboxHeight
            tObj.rectFillColor = x2aText.tboxFillColor
            JDXobj_ToAFPstream_AddPage_Rect(x2aPage, tObj, False, disableWrite)
        End If

        '== Write out paragraphs
        totalTboxHeight = 0
        For paraIdx = 0 To x2aText.tboxParagraphCount - 1
            thisParaHeight = JDXobj_ToAFPstream_AddPage_TextBox_Paragraph(x2aPage, x2aText.tboxParagraphs(paraIdx), x2aText, paraIdx, x2aText.tboxParagraphCount, disableWrite)
            totalTboxHeight = totalTboxHeight + thisParaHeight
            x2aText.tboxHeight_Inches = totalTboxHeight
        Next paraIdx

    End Sub

    '============================================================
    Private Sub JDXobj_ToAFPstream_WrapSimpleText_GetLastWordInfo(ByVal inpLine As String, ByRef txtAFPfont As VELVODOR_AFPfont, ByRef lastWordStr As String, ByRef lastWordWidth As Integer, ByRef lastWordStartPos As Integer)

        'This function finds the width of the last word on the currrent line of reading and also any leading spaces

        Dim prevASCII As Integer
        ' Finds the word after the last space in the line, ignoring trailing spaces, and its width
        ' in font units. lastWordStartPos is the 1-based start in the trimmed line. "ab cd  "
        ' trims to "ab cd", the last space is at 3, so the start is 4 and the word is "cd".
        Dim prevStr As String
        Dim prevCharIncWidth As Integer


        inpLine = RTrim(inpLine)
        ' InStrRev returns 0 when there is no space, so the start becomes 1 and the whole line is
        ' the word; an empty line gives an empty word and width 0.
        lastWordStartPos = InStrRev(inpLine, " ")

        lastWordStartPos = lastWordStartPos + 1

        lastWordStr = Mid(inpLine, lastWordStartPos)
        lastWordWidth = 0

        Dim i As Integer, tmpCount As Integer
        tmpCount = Len(lastWordStr)
        For i = 1 To tmpCount

            prevStr = Mid(lastWordStr, i, 1)
            ' Asc gives the character's code in the current ANSI code page, which is used as the
            ' index into the font's Chars table.
            prevASCII = Asc(prevStr)

            prevCharIncWidth = txtAFPfont.Chars(prevASCII).Increment
            ' Every character adds its full increment except the last, which subtracts its cSpace
            ' so the width ends at the visible edge of the word.
            If i = tmpCount Then
                prevCharIncWidth = prevCharIncWidth - txtAFPfont.Chars(prevASCII).cSpace
            End If
            lastWordWidth = lastWordWidth + prevCharIncWidth
        Next


    End Sub


End Class
