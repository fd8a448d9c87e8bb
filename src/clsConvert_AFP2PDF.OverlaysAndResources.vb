' Loads and places the resources an AFP-to-PDF conversion needs: fonts, page segment images, page
' overlays and CMYK colour spaces. AFP2PDF_DoAllRes runs once per conversion; it resolves each AFP
' coded font to a PDF font, either from a font file through a cache kept per AFP input file or as
' a Type 3 font built from the AFP font, and reads the image dimensions of page segments and page
' overlay files. For each page, AFP2PDF_DoPGD_GetPageImages walks structured fields from a page
' offset and collects image records into the shared AFP2PDF_PageImages list, which
' AFP2PDF_DoPGD_PutPageImages then draws in PDF points. Page segment and overlay includes go
' through AFP2PDF_DoIPS and AFP2PDF_DoIPO/AFP2PDF_DoOverlay; these read the field bytes, translate
' the EBCDIC name, and either use pre-scanned image info or look the resource up. All output goes
' to the PDF file number in AFP2PDF_CurrFileState, and the GS0/GS1 states are invoked only after
' AFP2PDF_DoCMYKcolorSpaces has defined them.
Partial Friend Class clsConvert_AFP2PDF


    '   ---------------------------------------------------------------
    '   Begin: DO...
    '   ---------------------------------------------------------------

    '
    Private Function AFP2PDF_DoAllRes_GetFont_PDF(ByVal afpFileName As String, ByVal pdfFontFileName As String, ByVal pdfFontOpenFileNumber As Integer, ByVal pdfFontPointSize As Double, ByVal pdfFontID As String, ByRef retPDFfont As PDFfont) As Boolean
        '
        If (AFP2PDF_PrevAFPfileName <> afpFileName) Then
            ' The PDF font cache is scoped to one AFP input file. When the file name differs from
            ' the previous call, the cache is emptied before any lookup, so a font is never reused
            ' across inputs.
            ReDim AFP2PDF_CachedPDFfonts(0)
            AFP2PDF_CachedPDFfontCount = 0
        End If
        AFP2PDF_PrevAFPfileName = afpFileName
        '
        '   DO NOT user View.FileNum_? methods, for PDF font, as we pass in pdfFontOpenFileNumber
        '
        Dim pdfFontFileDate As Date
        Dim pdfFontFileLen As Long
        ' The file's modification time and the length of the already opened handle join the point
        ' size and file name as the cache key. A font file replaced on disk under the same name is
        ' therefore loaded again.
        pdfFontFileDate = FileDateTime(pdfFontFileName)
        pdfFontFileLen = modFileAPI.FileNum_GetFileSize(pdfFontOpenFileNumber)
        '
        Dim TTF_Ext As String
        Dim TTF_Flag As Boolean
        Dim TTF_idx As Integer
        Dim ttf_status As Boolean
        '
        TTF_Flag = False
        ' Linear scan that tries the cheap comparisons first and the case-insensitive name last.
        ' Example: a cached 12345-byte font at 10 points does not match a request for the same
        ' file at 12 points, so the file is loaded again and cached as a second entry.
        For TTF_idx = 0 To AFP2PDF_CachedPDFfontCount - 1
            If (AFP2PDF_CachedPDFfonts(TTF_idx).fntFileLen = pdfFontFileLen) Then
                If (AFP2PDF_CachedPDFfonts(TTF_idx).fntFileDate = pdfFontFileDate) Then
                    If (AFP2PDF_CachedPDFfonts(TTF_idx).fntPointSize = pdfFontPointSize) Then
                        If (StrComp(pdfFontFileName, AFP2PDF_CachedPDFfonts(TTF_idx).fntFileName, CompareMethod.Text) = 0) Then
                            ' A matched .TTF file is treated as a miss: TTF_Flag stays False and
                            ' the loop exits. The font is then reloaded from the file below and
                            ' appended to the cache once more.
                            TTF_Ext = UCase(Right(pdfFontFileName, 4))
                            '   don't cache TTF font
                            If (TTF_Ext = ".TTF") Then
                                TTF_Flag = False
                            Else
                                ' On a hit, retPDFfont takes the cached entry but gets the
                                ' caller's ID as its name. The font resource is then written into
                                ' the PDF again under that ID at the cached offset, so every ID
                                ' has its own resource entry.
                                retPDFfont = AFP2PDF_CachedPDFfonts(TTF_idx)

                                retPDFfont.fntFontName = pdfFontID      'give calling proc's called retFont a TEMP/ALIAS font name

                                ' The status of this write is not checked; a cache hit always
                                ' returns True.
                                ttf_status = modPDF.PDFwrite_AddRes_FontFromPDFfile("", pdfFontFileName, retPDFfont.fntOffset, pdfFontID, AFP2PDF_CurrFileState.pdfFileNumber, pdfFontOpenFileNumber)
                                TTF_Flag = True
                            End If
                            Exit For
                        End If
                    End If
                End If
            End If
        Next TTF_idx
        '
        If (TTF_Flag) Then Return True
        '
        Dim mtxStatus As Boolean
        '
        mtxStatus = AFP2PDF_DoAllRes_GetFont_PDF_FromFile(pdfFontFileName, pdfFontOpenFileNumber, pdfFontPointSize, pdfFontID, retPDFfont)
        ReDim Preserve AFP2PDF_CachedPDFfonts(AFP2PDF_CachedPDFfontCount)
        '
        If (retPDFfont.fntFontName <> "DEFAULT") Then
            AFP2PDF_CachedPDFfonts(AFP2PDF_CachedPDFfontCount) = retPDFfont
            AFP2PDF_CachedPDFfonts(AFP2PDF_CachedPDFfontCount).fntFileDate = pdfFontFileDate
            AFP2PDF_CachedPDFfonts(AFP2PDF_CachedPDFfontCount).fntFileLen = pdfFontFileLen
            AFP2PDF_CachedPDFfonts(AFP2PDF_CachedPDFfontCount).fntPointSize = pdfFontPointSize
            AFP2PDF_CachedPDFfonts(AFP2PDF_CachedPDFfontCount).fntFileName = pdfFontFileName
            AFP2PDF_CachedPDFfontCount = AFP2PDF_CachedPDFfontCount + 1
        End If
        '
        Return mtxStatus
    End Function
    '
    Private Sub AFP2PDF_DoPGD_GetPageImages(ByVal afpFileOffset As Long, ByVal appendArray As Boolean, ByRef afpPSegNames() As String, ByVal afpPSegNamesMAX As Integer, ByRef psegImgInfoArray() As AFP2PDF_ImageInfo, ByVal addXpos As Integer, ByVal addYpos As Integer)
        '
        '   afpPSegNamesMAX - The maximum index of the array pSegNames(), representing the number of previously discovered IPS (object include) names
        '   psegImgInfoArray() - The array of discovered IPS image information.
        '
        Dim afpFieldLen As Integer
        Dim afpFieldID As Integer
        Dim tempLong As Long
        Dim tempLong2 As Long
        Dim tempLong3 As Long
        Dim prevOffset As Long
        '
        If Not (appendArray) Then
            ' Unless appending, the page image list shared with AFP2PDF_DoPGD_PutPageImages is
            ' reset. Appending lets a caller gather images from more than one place into one list.
            ReDim AFP2PDF_PageImages(0)
            AFP2PDF_PageImageCount = 0
        End If
        '
        tempLong = afpFileOffset
        '
        Do While tempLong <= AFP2PDF_CurrFileState.afpFileSize
            '
            '   Read the next AFP field ID
            '
            prevOffset = tempLong
            ' Each case below advances tempLong from where ReadField leaves it. The loop stops
            ' when the offset passes the AFP file size.
            modAFP.AFPfile_ReadField(AFP2PDF_CurrFileState.afpFileName, tempLong, afpFieldID, afpFieldLen, AFP2PDF_CurrFileState.afpFileNumber)
            '
            Select Case CInt(afpFieldID)
                '
                '   may have multiple images
                '
                Case &HD3A87B   'BII, Begin Image Include
                    ' The BII and BIM handlers report how many bytes they consumed through
                    ' tempLong2 and tempLong3. An image object spans several fields, so
                    ' afpFieldLen alone would land inside it.
                    AFP2PDF_DoPGD_GetPageImages_BII(tempLong, tempLong2, addXpos, addYpos)
                    tempLong = tempLong + tempLong2

                    '   may have multiple images
                    '
                Case &HD3A8FB   'BIM, Begin Image Map
                    AFP2PDF_DoPGD_GetPageImages_BIM(tempLong, tempLong3, addXpos, addYpos)   'BIM, Begin Image Map
                    tempLong = tempLong + tempLong3
                    '
                Case &HD3AF5F   'IPS, Include Page Segment
                    ' IPS and IPO records are matched against the previously discovered segment
                    ' names and their image info.
                    AFP2PDF_DoPGD_GetPageImages_IPS(tempLong, afpFieldLen, afpPSegNames, afpPSegNamesMAX, psegImgInfoArray)
                    tempLong = tempLong + afpFieldLen
                    '
                Case &HD3AFD8   'IPO, Include Page Overlay
                    AFP2PDF_DoPGD_GetPageImages_IPO(tempLong, afpFieldLen, afpPSegNames, afpPSegNamesMAX, psegImgInfoArray)
                    tempLong = tempLong + afpFieldLen
                    '
                Case &HD3A9AF   'EPG, End Page
                    ' Scanning stops at End Page, or at the start of another page, the end of a
                    ' page segment or the end of an overlay. Only fields of the current page are
                    ' collected.
                    Exit Do
                    '
                Case &HD3A8AF, &HD3A95F, &HD3A9DF   'BPG, EPS, EMO
                    Exit Do
                    '
                Case Else
                    tempLong = tempLong + afpFieldLen
                    '
            End Select
            '
            If (tempLong <= prevOffset) Then Exit Do
            '
        Loop
    End Sub
    '
    Private Sub AFP2PDF_DoCMYKcolorSpaces()
        '
        If (AFP2PDF_DidJPEGcsCMYK) Then Exit Sub
        '
        Dim mtxStatus As Boolean
        Dim ptnIndexArray() As Byte
        Dim cIdx As Byte
        Dim iIdx As Integer
        '
        '   the following cause all subsequent r,g,b images to be multiplied using the OUTSIDE PDF colorspace
        '
        mtxStatus = modPDF.PDFwrite_AddRes_ExtGState("", "GS0", False, False, False, "Normal", 100.0!, 100.0!, AFP2PDF_CurrFileState.pdfFileNumber)
        mtxStatus = modPDF.PDFwrite_AddRes_ExtGState("", "GS1", True, True, True, "Multiply", 50.0!, 50.0!, AFP2PDF_CurrFileState.pdfFileNumber)
        '
        '   Create 4 CMYK indexed colormspaces, in order to display JPGs that have "colortransform=0"
        '
        ReDim ptnIndexArray(1023)
        cIdx = 0
        For iIdx = 0 To 1023 Step 4
            ptnIndexArray(iIdx) = cIdx
            ' cIdx is a Byte. The loop runs 256 times, so cIdx reaches 255 on the last entry, and
            ' the cap stops the increment before it would overflow.
            On Error Resume Next
            If (cIdx < 255) Then
                cIdx = cIdx + 1
            End If
            On Error GoTo 0
        Next iIdx
        ' The suffix of each name (0 to 3) matches the byte position that its table fills.
        mtxStatus = modPDF.PDFwrite_AddRes_ColorSpace_IndexedCMYK("", "CSCMYK0", ptnIndexArray, AFP2PDF_CurrFileState.pdfFileNumber)
        '
        ReDim ptnIndexArray(1023)
        cIdx = 0
        For iIdx = 1 To 1023 Step 4
            ptnIndexArray(iIdx) = cIdx
            On Error Resume Next
            If (cIdx < 255) Then
                cIdx = cIdx + 1
            End If
            On Error GoTo 0
        Next iIdx
        mtxStatus = modPDF.PDFwrite_AddRes_ColorSpace_IndexedCMYK("", "CSCMYK1", ptnIndexArray, AFP2PDF_CurrFileState.pdfFileNumber)
        '
        ReDim ptnIndexArray(1023)
        cIdx = 0
        For iIdx = 2 To 1023 Step 4
            ptnIndexArray(iIdx) = cIdx
            On Error Resume Next
            If (cIdx < 255) Then
                cIdx = cIdx + 1
            End If
            On Error GoTo 0
        Next iIdx
        mtxStatus = modPDF.PDFwrite_AddRes_ColorSpace_IndexedCMYK("", "CSCMYK2", ptnIndexArray, AFP2PDF_CurrFileState.pdfFileNumber)
        '
        ReDim ptnIndexArray(1023)
        cIdx = 0
        For iIdx = 3 To 1023 Step 4
            ptnIndexArray(iIdx) = cIdx
            On Error Resume Next
            If (cIdx < 255) Then
                cIdx = cIdx + 1
            End If
            On Error GoTo 0
        Next iIdx
        mtxStatus = modPDF.PDFwrite_AddRes_ColorSpace_IndexedCMYK("", "CSCMYK3", ptnIndexArray, AFP2PDF_CurrFileState.pdfFileNumber)
        '
        AFP2PDF_DidJPEGcsCMYK = True
    End Sub
    '
    Private Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, ByVal strLength As Integer) As String
        '
        Dim t As Integer
        '
        If (strLength < 1) Then Return ""
        '
        Dim retString As String
        ' Each byte becomes one character through Chr, at position t of a preallocated string.
        retString = New String(Chr(0), strLength)
        '
        On Error GoTo lastStringIdx
        For t = 1 To strLength
            Mid(retString, t, 1) = Chr(byteArray(strStartPos + t - 1))
        Next t
        Return retString
        '
lastStringIdx:
        If (t > 1) Then
            retString = Left(retString, t - 1)
        Else
            retString = ""
        End If
        Return retString
        '
    End Function
    '
    Private Sub AFP2PDF_DoPGD_PutPageImages()
        '
        Dim iIdx As Integer
        Dim iRotation As Integer
        Dim xPos As Double, yPos As Double, xSize As Double, ySize As Double, hPercent As Double, vPercent As Double
        Dim mtxStatus As Boolean
        '
        If (AFP2PDF_DidJPEGcsCMYK) Then mtxStatus = modPDF.PDFwrite_AddPageObject_InvokeExtGState("", "GS1", AFP2PDF_CurrFileState.pdfFileNumber)
        '
        hPercent = 72 / AFP2PDF_CurrPageState.pgdDPIx
        If AFP2PDF_CurrPageState.pgdDPIx = AFP2PDF_CurrPageState.pgdDPIy Then
            vPercent = hPercent
        Else
            vPercent = 72 / AFP2PDF_CurrPageState.pgdDPIy
        End If
        '
        For iIdx = 0 To AFP2PDF_PageImageCount - 1
            '
            xPos = AFP2PDF_PageImages(iIdx).imgPosX * hPercent
            yPos = AFP2PDF_PageImages(iIdx).imgPosY * vPercent
            iRotation = AFP2PDF_PageImages(iIdx).imgRotation
            '
            If (AFP2PDF_PageImages(iIdx).imgIsPattern) Then
                xSize = AFP2PDF_PageImages(iIdx).ptnFillWidth * hPercent
                ySize = AFP2PDF_PageImages(iIdx).ptnFillHeight * vPercent
                ' PDF's y axis starts at the page bottom, so a pattern's lower-left corner is the
                ' page height minus its top and height. Example: a page height of 792 with yPos
                ' 100 and ySize 50 gives 642.
                yPos = AFP2PDF_CurrPageState.pdfPageHeight - (yPos + ySize)
                mtxStatus = modPDF.PDFwrite_AddPageObject_ColoredPatternRect("", xPos, yPos, xSize, ySize, AFP2PDF_PageImages(iIdx).imgName, AFP2PDF_CurrFileState.pdfFileNumber)
            Else
                xSize = AFP2PDF_PageImages(iIdx).imgWidth * hPercent
                ySize = AFP2PDF_PageImages(iIdx).imgHeight * vPercent
                ' Unlike patterns, a plain image passes its flipped top edge; the rotation cases
                ' below shift the anchor from there.
                yPos = AFP2PDF_CurrPageState.pdfPageHeight - yPos
                '
                If (Not AFP2PDF_PageImages(iIdx).ptnFillWidth = 0) And (Not AFP2PDF_PageImages(iIdx).ptnFillWidth = AFP2PDF_PageImages(iIdx).imgWidth) Then
                End If
                '
                If (Not (AFP2PDF_PageImages(iIdx).ptnFillWidth = 0)) Then xSize = AFP2PDF_PageImages(iIdx).ptnFillWidth * hPercent
                If (Not (AFP2PDF_PageImages(iIdx).ptnFillHeight = 0)) Then ySize = AFP2PDF_PageImages(iIdx).ptnFillHeight * vPercent
                ' Each rotation moves the anchor so that the rotated image covers the intended
                ' area; any other angle leaves the position as it is. Example: at 90 degrees, an
                ' image 50 points high has its x moved 50 points left.
                Select Case iRotation
                    Case 0
                        '   ok
                    Case 90
                        '   verified
                        xPos = xPos - ySize
                    Case 180
                        xPos = xPos + xSize
                        yPos = yPos - ySize
                    Case 270
                        yPos = yPos + xSize
                        xPos = xPos + ySize
                End Select
                ' 1-bit images are drawn with the image's stored red, green and blue values. Other
                ' depths pass their bit depth to the writer instead.
                If (AFP2PDF_PageImages(iIdx).imgBitDepth = 1) Then
                    mtxStatus = modPDF.PDFwrite_AddPageObject_ImageRef_1bit("", xPos, yPos, xSize, ySize, iRotation, AFP2PDF_PageImages(iIdx).imgName, AFP2PDF_PageImages(iIdx).img1bitRed, AFP2PDF_PageImages(iIdx).img1bitGreen, AFP2PDF_PageImages(iIdx).img1bitBlue, AFP2PDF_CurrFileState.pdfFileNumber)
                Else
                    mtxStatus = modPDF.PDFwrite_AddPageObject_ImageRef("", xPos, yPos, xSize, ySize, iRotation, AFP2PDF_PageImages(iIdx).imgName, AFP2PDF_PageImages(iIdx).imgBitDepth, AFP2PDF_CurrFileState.pdfFileNumber)
                End If
                '
            End If

        Next iIdx
        '
        If (AFP2PDF_DidJPEGcsCMYK) Then mtxStatus = modPDF.PDFwrite_AddPageObject_InvokeExtGState("", "GS0", AFP2PDF_CurrFileState.pdfFileNumber)
        '
    End Sub
    '
    Private Sub AFP2PDF_DoEPG()
        '
        Call modPDF.PDFwrite_EndPage("", AFP2PDF_CurrFileState.pdfFileNumber)
        '
    End Sub
    '
    Private Function AFP2PDF_DoIPS(ByVal afpFieldOffset As Long, ByVal afpFieldLength As Integer, ByRef afpPSegNames() As String, ByVal afpPSegNamesMAX As Integer, ByRef psegImgInfoArray() As AFP2PDF_ImageInfo, ByVal currOffsetX As Integer, ByVal currOffsetY As Integer, Optional ByVal currScaleX As Double = 1.0, Optional ByVal currScaleY As Double = 1.0) As Boolean
        '
        '   Places an included page segment on the current page, either from the pre-scanned images or from the resources
        '
        Dim iprtnPrgChars As String = ""
        Dim ipsbyte() As Byte
        '
        Dim psegidx As Integer
        Dim tPosX As Integer
        Dim tPosY As Integer
        Dim tHPercent As Double
        Dim tVPercent As Double
        '
        Dim mtxStatus As Boolean
        '
        Dim tPSegName As String
        Dim tPSegOffset As Long
        Dim tPSegLen As Integer

        '
        If (afpFieldLength < 1) Then Return False
        ReDim ipsbyte(afpFieldLength - 1)
        ' The field data is read from the main AFP file into a buffer of exactly the field length.
        ' The segment name and its X/Y position are then parsed from that buffer.
        modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, afpFieldOffset, -1, ipsbyte)
        modAFP.AFP_GetIPSinfo_Bytes(ipsbyte, iprtnPrgChars, tPosX, tPosY)
        mtxStatus = False
        ' These factors convert to points and apply the caller's scale, but they affect only the
        ' position. The image size comes from the image's own DPI.
        tHPercent = 72 / AFP2PDF_CurrPageState.pgdDPIx * currScaleX
        tVPercent = 72 / AFP2PDF_CurrPageState.pgdDPIy * currScaleY

        '
        '   convert EBCDIC name to ascii
        iprtnPrgChars = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(Replace(iprtnPrgChars, "@", ""), Chr(&HFF), "")))
        '   check if pSeg image was discovered and pre-scanned
        psegidx = ArrayS_FindItem(afpPSegNames, afpPSegNamesMAX + 1, iprtnPrgChars)
        ' A pre-scanned segment with non-zero DPI on both axes is placed directly, sized as
        ' pixels*72/DPI. Example: 600 pixels at 300 DPI gives 144 points. Zero DPI falls through
        ' to the resource lookup.
        If (psegidx = -1) Then
        ElseIf (psegImgInfoArray(psegidx).imgDPIx <> 0) And (psegImgInfoArray(psegidx).imgDPIy <> 0) Then
            mtxStatus = modPDF.PDFwrite_AddPageObject_ImageRef("", (tPosX + currOffsetX) * tHPercent, AFP2PDF_CurrPageState.pdfPageHeight - ((tPosY + currOffsetY) * tVPercent), (psegImgInfoArray(psegidx).imgWidth * 72) / psegImgInfoArray(psegidx).imgDPIx, (psegImgInfoArray(psegidx).imgHeight * 72) / psegImgInfoArray(psegidx).imgDPIy, 0, psegImgInfoArray(psegidx).imgName, psegImgInfoArray(psegidx).imgBitDepth, AFP2PDF_CurrFileState.pdfFileNumber)
        Else
            '   no dimension on image
            psegidx = -1
        End If
        tPSegName = ""
        ' For an unknown or dimensionless segment, the name is looked up among the AFP file's
        ' resources and included through AFP2PDF_DoIPS_BII at the combined offset. This path does
        ' not use the scale factors.
        If (psegidx = -1) Then
            '   image not on all resources list, look it up NOW
            mtxStatus = modAFP.AFPread_GetResourceInfo_ASCII(AFP2PDF_CurrFileState.afpFileName, iprtnPrgChars, tPSegName, tPSegOffset, tPSegLen, "")
            If (mtxStatus) Then
                '   found the image, include it on page
                Call Me.AFP2PDF_DoIPS_BII(tPSegOffset, tPosX + currOffsetX, tPosY + currOffsetY)
            End If
        End If
        '
        AFP2PDF_DoIPS = mtxStatus
        '
    End Function
    '
    Private Function AFP2PDF_DoOverlay(ByRef afpPsegNames() As String, ByVal afpPsegNamesMAX As Integer, ByRef psegImgInfoArray() As AFP2PDF_ImageInfo, ByVal currScaleX As Double, ByVal currScaleY As Double, ByRef cachedAFPfonts() As AFPfont, ByRef cachedPDFfonts() As PDFfont, ByRef cachedFontMAX As Integer, ByVal ovlyOffsetX As Integer, ByVal ovlyOffsetY As Integer, ByVal ovlyRotation As Integer, ByVal ovlyName As String) As Boolean
        '
        Dim tOvlySize As Long
        Dim tResFileNum As Integer
        Dim tResFileSize As Long
        Dim prevOffset As Long
        '
        Dim afpOffset As Long
        Dim afpFieldID As Integer
        Dim afpFieldLen As Integer
        Dim tbytes() As Byte
        Dim BaseRecsNDX() As Integer
        Dim TextFidx As Integer
        Dim BaseLineOffset As Integer
        Dim opt_value As String
        Dim tOvlyRecSize As Integer
        '
        Dim ovlyPrtnX As Integer
        Dim ovlyPrtnY As Integer
        '
        Dim tmpLong1 As Long
        '
        Dim afpOvlyOK As Boolean            '   status variable
        Dim tHPercent As Double
        Dim tVPercent As Double
        '
        afpOvlyOK = True
        '
        tHPercent = 72 / AFP2PDF_CurrPageState.pgdDPIx
        tVPercent = 72 / AFP2PDF_CurrPageState.pgdDPIy
        '
        '   convert EBCDIC name to ascii
        ovlyName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(Replace(ovlyName, "@", ""), Chr(&HFF), "")))
        '
        opt_value = ""

        '
        ReDim tbytes(0)
        ReDim BaseRecsNDX(0)
        tmpLong1 = 0
        '

        afpOvlyOK = modAFP.AFPread_GetResourceInfo_ASCII(AFP2PDF_CurrFileState.afpFileName, ovlyName, opt_value, tOvlySize, tOvlyRecSize, "")
        If (Not afpOvlyOK) Then
            Return False
        End If
        afpOffset = tOvlySize
        '
        '   Open OVL/0Z file
        '
        Call modFileAPI.FileNum_OpenBINARY(opt_value, tResFileNum)
        tResFileSize = modFileAPI.FileNum_GetFileSize(tResFileNum)
        '
        Do While (afpOffset <= tResFileSize)
            '
            '   Read the next AFP field ID and Sequence Number
            '
            prevOffset = afpOffset
            ' The AFP file name is passed, but fields are read through tResFileNum.
            Call modAFP.AFPfile_ReadField(AFP2PDF_CurrFileState.afpFileName, afpOffset, afpFieldID, afpFieldLen, tResFileNum)
            '
            Select Case CInt(afpFieldID)
                '
                Case &HD3A6AF   'PGD, Page Descriptor
                    ' The overlay's own page descriptor is read into ovlyPrtnX and ovlyPrtnY.
                    modFileAPI.FileNum_Binary_GetBytes(tResFileNum, afpOffset, afpFieldLen, tbytes)
                    Call modAFP.AFP_GetPGDinfo_Bytes(tbytes, 0, 0, ovlyPrtnX, ovlyPrtnY)
                    afpOffset = afpOffset + afpFieldLen
                    '
                Case &HD3AF5F   'IPS, Include Page Segment
                    ' Page segments inside the overlay are placed at the overlay's offset. The
                    ' default scale is used, as DoIPS applies the 72/DPI conversion itself.
                    Call AFP2PDF_DoIPS(afpOffset, afpFieldLen, afpPsegNames, afpPsegNamesMAX, psegImgInfoArray, ovlyOffsetX, ovlyOffsetY)
                    afpOffset = afpOffset + afpFieldLen
                    '
                Case &HD3AB8A, &HD3B18A    'MCF, Map Coded Font (Format 1) (Format 2)
                    ' Font mappings fill the shared cachedAFPfonts along with BaseRecsNDX and
                    ' TextFidx, which the following BPT text object uses.
                    Call AFP2PDF_DoMCF(afpOffset, afpFieldLen, afpFieldID, cachedAFPfonts, cachedFontMAX, BaseRecsNDX, TextFidx)
                    afpOffset = afpOffset + afpFieldLen
                    '
                Case &HD3A89B   'BPT, Begin Presentation Text Object
                    ' Text is placed with zero extra offset. tmpLong1 reports how many bytes the
                    ' text object consumed, since it spans several fields.
                    Call AFP2PDF_DoBPT(afpOffset, 0, 0, cachedAFPfonts, cachedPDFfonts, cachedFontMAX, BaseRecsNDX, TextFidx, BaseLineOffset, tmpLong1)
                    afpOffset = afpOffset + tmpLong1
                    '
                Case &HD3A9DF   'EMO, End Overlay
                    Exit Do
                    '
                Case Else
                    '
                    '   input record no action
                    '
                    afpOffset = afpOffset + afpFieldLen

            End Select

            ' Stops if a field fails to advance the offset, the same guard as in the page scan.
            If (afpOffset <= prevOffset) Then Exit Do

        Loop
        '
        If (afpOvlyOK) Then
            ' afpOvlyOK is always True here, because a failed lookup has already returned. Image
            ' content at the overlay's start is then included at the overlay's offset.
            Call AFP2PDF_DoIPS_BII(tOvlySize, ovlyOffsetX, ovlyOffsetY)
        End If
        '
        modFileAPI.FileNum_Close(tResFileNum)
        '
        AFP2PDF_DoOverlay = afpOvlyOK
        '
    End Function
    '
    Private Function AFP2PDF_DoIPO(ByVal afpFieldOffset As Long, ByVal afpFieldLength As Integer, ByRef afpPsegNames() As String, ByVal afpPsegNamesMAX As Integer, ByRef psegImgInfoArray() As AFP2PDF_ImageInfo, ByVal currScaleX As Double, ByVal currScaleY As Double, ByRef cachedAFPfonts() As AFPfont, ByRef cachedPDFfonts() As PDFfont, ByRef cachedFontMAX As Integer) As Boolean
        '
        Dim ipoOverlayname As String
        Dim ipoOverlayX As Integer
        Dim ipoOverlayY As Integer
        Dim ipoOverlayRot As Integer
        Dim ipsbyte() As Byte
        '
        ipoOverlayname = ""

        ipoOverlayRot = 0
        ' An empty field returns False without reading the overlay.
        If (afpFieldLength < 1) Then Return False
        ReDim ipsbyte(afpFieldLength - 1)
        modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, afpFieldOffset, -1, ipsbyte)
        ' The name, position and rotation come from the field bytes. Success or failure is
        ' reported by AFP2PDF_DoOverlay.
        modAFP.AFP_GetIPOinfo_Bytes(ipsbyte, afpFieldLength, ipoOverlayname, ipoOverlayX, ipoOverlayY, ipoOverlayRot)
        AFP2PDF_DoIPO = AFP2PDF_DoOverlay(afpPsegNames, afpPsegNamesMAX, psegImgInfoArray, currScaleX, currScaleY, cachedAFPfonts, cachedPDFfonts, cachedFontMAX, ipoOverlayX, ipoOverlayY, ipoOverlayRot, ipoOverlayname)
    End Function
    '
    '
    '
    Private Function AFP2PDF_DoAllRes(ByVal afpFontsPath As String, ByRef afpFontNames() As String, ByVal pdfFontsPath As String, ByRef pdfFontFileNames() As String, ByRef pdfFontSizes() As Double, ByVal psegImagePath As String, ByRef afpPSegNames() As String, ByRef pdfPageOverlayFileNames() As String, ByRef psegImgInfoArray() As AFP2PDF_ImageInfo, ByRef ovlyImgInfoArray() As AFP2PDF_ImageInfo, ByRef cachedPDFfonts() As PDFfont, ByRef cachedAFPfonts() As AFPfont, ByRef cachedFontMAX As Integer) As Boolean
        '
        '   Loads all fonts, page segment images and page overlay images used by the AFP file
        '
        '   afpFontNames() - The list of all AFP Coded Font NAMEs to be extracted from the AFP file.
        '   cachedPDFfonts() - The array of AFP fonts that were converted into a PDF font used to ultimately display the associated AFP font.
        '
        '
        Dim afpFontCount As Integer        '   number of fonts
        Dim pdfFontCount As Integer
        '
        Dim pdfFileFontName As String

        Dim pitchFontName As String         '   pitch name; family - ignore it
        Dim familyFontName As String        '   family name; face - ignore it
        Dim codedFontName As String         '
        Dim afpStatus As String
        Dim pdfStatus As String
        Dim idx As Integer
        Dim pfc1i As Integer
        Dim pdfFontOpenFileNumber As Integer
        '
        If (AFP2PDF_CurrFileState.numPagesToConvert < 1) Then
            AFP2PDF_DoAllRes = True

        Else
            ' A trailing backslash is added only to non-empty paths, so file names can be
            ' appended; an empty path leaves names as given.
            If ((Right(pdfFontsPath, 1) <> "\") And (pdfFontsPath <> "")) Then pdfFontsPath = pdfFontsPath & "\"
            If ((Right(psegImagePath, 1) <> "\") And (psegImagePath <> "")) Then psegImagePath = psegImagePath & "\"
            '
            '   create internal standard font
            '
            Dim mtxStatus As Boolean
            Dim tStr1 As String
            Dim tint2 As Integer
            Dim tintDEF As Long
            '
            mtxStatus = modPDF.PDFwrite_AddRes_Type1Font("", "Courier", "DEFAULT", AFP2PDF_CurrFileState.pdfFileNumber)
            ' GetUBound yields -1 when there are no fonts. The arrays then keep one slot, but
            ' cachedFontMAX becomes -1 so loops over it do nothing. Example: three fonts give
            ' index 2, arrays 0 to 2, and a MAX of 2.
            afpFontCount = ArrayS_GetUBound(afpFontNames)
            If (afpFontCount = -1) Then
                ReDim cachedAFPfonts(0)
                ReDim cachedPDFfonts(0)
                cachedFontMAX = -1
            Else
                ReDim cachedAFPfonts(afpFontCount)
                ReDim cachedPDFfonts(afpFontCount)
                cachedFontMAX = afpFontCount
            End If
            pdfFontCount = ArrayS_GetUBound(pdfFontFileNames)
            pdfFileFontName = ""
            tStr1 = ""
            pitchFontName = ""
            familyFontName = ""
            codedFontName = ""
            ' pdfFontSizes is grown to the font count so that pdfFontSizes(idx) always exists;
            ' added entries are 0.
            If (afpFontCount >= 0) Then ReDim Preserve pdfFontSizes(afpFontCount)    'make sure we have enough points

            '
            For idx = 0 To afpFontCount
                afpStatus = "OK_AFP"
                ' When a pitch name is present, only it is looked up; otherwise both the coded
                ' font name and the family name must be found.
                Call AFP2PDF_SplitCodedFontString(afpFontNames(idx), pitchFontName, familyFontName, codedFontName)
                '
                If (pitchFontName <> "") Then
                    mtxStatus = modAFP.AFPread_GetResourceInfo_ASCII(AFP2PDF_CurrFileState.afpFileName, pitchFontName, tStr1, tintDEF, tint2, afpFontsPath)
                Else
                    mtxStatus = modAFP.AFPread_GetResourceInfo_ASCII(AFP2PDF_CurrFileState.afpFileName, codedFontName, tStr1, tintDEF, tint2, afpFontsPath)

                    If (mtxStatus) Then
                        mtxStatus = modAFP.AFPread_GetResourceInfo_ASCII(AFP2PDF_CurrFileState.afpFileName, familyFontName, tStr1, tintDEF, tint2, afpFontsPath)
                    End If
                    '
                End If
                '
                If (Not mtxStatus) Then
                    ' A missing AFP resource leaves an empty AFP font. Such entries skip both PDF
                    ' paths below and end with the empty PDF font.
                    AFP2PDF_DoAllRes_GetFont_AFP_Empty(cachedAFPfonts(idx), 0)
                    afpStatus = "NO_AFP"
                Else
                    AFP2PDF_DoAllRes_GetFont_AFP_SuperNew(AFP2PDF_CurrFileState.afpFileName, pitchFontName, familyFontName, codedFontName, afpFontsPath, cachedAFPfonts(idx), afpFontsPath)
                    afpStatus = "DONE_AFP"
                End If
                '
                pdfStatus = "OK_PDF"
                ' Each PDF font starts empty and takes the requested point size before either load
                ' is tried.
                AFP2PDF_DoAllRes_GetFont_PDF_Empty(cachedPDFfonts(idx), &HFF)
                cachedPDFfonts(idx).fntPointSize = pdfFontSizes(idx)
                '   check case: do we specify a PDF font?
                If (idx > pdfFontCount) Then
                    pdfStatus = "NO_PDF"
                ElseIf (Len(pdfFontFileNames(idx)) = 0) Then
                    pdfStatus = "NO_PDF"
                Else
                    pdfFileFontName = AFP2PDF_GetPDFfontFileName(pdfFontsPath, pdfFontFileNames, idx)
                    If (pdfFileFontName = "") Then
                        pdfStatus = "NO_PDF"
                    End If
                End If
                '
                If (pdfStatus <> "NO_PDF") And (afpStatus <> "NO_AFP") Then
                    ' The font file is opened read-only just for this load and closed right after.
                    ' AFP2PDF_DoAllRes_GetFont_PDF uses the handle to measure its length.
                    modFileAPI.FileNum_OpenBINARY_ReadOnly(pdfFileFontName, pdfFontOpenFileNumber)
                    mtxStatus = AFP2PDF_DoAllRes_GetFont_PDF(AFP2PDF_CurrFileState.afpFileName, pdfFileFontName, pdfFontOpenFileNumber, pdfFontSizes(idx), "F" & idx, cachedPDFfonts(idx))
                    modFileAPI.FileNum_Close(pdfFontOpenFileNumber)
                    If (Not mtxStatus) Then
                        ' A failed load keeps OK_PDF rather than NO_PDF, so the Type 3 fallback
                        ' below still runs.
                        pdfStatus = "OK_PDF"
                    Else
                        pdfStatus = "DONE_PDF"
                        ' The resource name "F" & idx ties each PDF font to the position of its
                        ' AFP font.
                        cachedPDFfonts(idx).fntFontName = "F" & idx
                        '
                        If (cachedAFPfonts(idx).dpiX = 0) Then
                            ' pdfSpaceAdd is the AFP space width in points minus the PDF font's
                            ' width for character 32, with a dpiX of 0 treated as 72. Example: a
                            ' SpaceCharInc of 60 at 240 DPI is 18 points; if CharWidths(32) is 10,
                            ' pdfSpaceAdd is 8.
                            cachedAFPfonts(idx).pdfSpaceAdd = ((cachedAFPfonts(idx).SpaceCharInc * 72) / 72) - cachedPDFfonts(idx).CharWidths(32)
                        Else
                            cachedAFPfonts(idx).pdfSpaceAdd = ((cachedAFPfonts(idx).SpaceCharInc * 72) / cachedAFPfonts(idx).dpiX) - cachedPDFfonts(idx).CharWidths(32)
                        End If
                        '
                    End If
                End If

                ' Not binds only to the first comparison. The Type 3 fallback therefore runs when
                ' no file font was loaded and the AFP font exists.
                If (Not (pdfStatus = "DONE_PDF") And (afpStatus <> "NO_AFP")) Then
                    '   try to get the converted AFPFont
                    mtxStatus = AFP2PDF_DoAllRes_GetFont_PDF_Type3FromAFPfont(cachedAFPfonts(idx), "F" & idx, cachedPDFfonts(idx))
                    If (Not mtxStatus) Then
                        pdfStatus = "NO_PDF"
                        ' A font that cannot be built is recorded as a MissingFont comment in the
                        ' PDF.
                        modPDF.PDFwrite_AddComment(AFP2PDF_CurrFileState.pdfFileName, "MissingFont=" & cachedAFPfonts(idx).fntFontName, AFP2PDF_CurrFileState.pdfFileNumber)
                    Else
                        pdfStatus = "DONE_PDF"
                        cachedPDFfonts(idx).fntFontName = "F" & idx
                        '
                        If (cachedAFPfonts(idx).dpiX = 0) Then
                            cachedAFPfonts(idx).pdfSpaceAdd = ((cachedAFPfonts(idx).SpaceCharInc * 72) / 72) - cachedPDFfonts(idx).CharWidths(32)
                        Else
                            cachedAFPfonts(idx).pdfSpaceAdd = ((cachedAFPfonts(idx).SpaceCharInc * 72) / cachedAFPfonts(idx).dpiX) - cachedPDFfonts(idx).CharWidths(32)
                        End If
                        '
                    End If
                End If

                ' Any entry still without a PDF font is reset to empty with its point size
                ' restored.
                If (pdfStatus <> "DONE_PDF") Then
                    AFP2PDF_DoAllRes_GetFont_PDF_Empty(cachedPDFfonts(idx), &H20)
                    cachedPDFfonts(idx).fntPointSize = pdfFontSizes(idx)
                End If
                '
            Next idx
            '
            pfc1i = ArrayS_GetUBound(afpPSegNames)
            If (pfc1i <> -1) Then
                ReDim psegImgInfoArray(pfc1i)
            End If
            '
            For idx = 0 To pfc1i
                '   just get the name and pdf/jpeg dimensions
                mtxStatus = AFP2PDF_DoAllRes_GetImageInfo_FromFile(psegImagePath, afpPSegNames(idx), psegImgInfoArray(idx), True)
            Next idx
            '
            pfc1i = ArrayS_GetUBound(pdfPageOverlayFileNames)
            ' At most one overlay file per converted page is read. Example: five files and three
            ' pages give indices 0 to 2.
            If (pfc1i > (AFP2PDF_CurrFileState.numPagesToConvert - 1)) Then pfc1i = AFP2PDF_CurrFileState.numPagesToConvert - 1
            If (pfc1i <> -1) Then
                ReDim ovlyImgInfoArray(pfc1i)
            End If
            '
            For idx = 0 To pfc1i
                '   just get the name and pdf/jpeg dimensions
                mtxStatus = AFP2PDF_DoAllRes_GetImageInfo_FromFile("", pdfPageOverlayFileNames(idx), ovlyImgInfoArray(idx), False)
            Next idx
            ' Success does not depend on the individual image lookups.
            AFP2PDF_DoAllRes = True
        End If
        '
    End Function
    '
End Class
