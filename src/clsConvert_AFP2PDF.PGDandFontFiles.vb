' Converts one AFP page into PDF and prepares the resources it uses. The page-descriptor step
' reads the page size, chooses the PDF page size from crop tables or the descriptor, and gathers
' page-segment and MMAP overlay images into AFP2PDF_PageImages. It then begins the PDF page,
' places any IOCA overlay image, writes the gathered images and clears the list for the next page.
' Helper routines find image and font files on disk, embed them in the output PDF and fill width
' tables, measure text in AFP or PDF units, guess whether bytes are EBCDIC, and walk a text
' block's fields until its EPT. State is shared through AFP2PDF_CurrFileState and
' AFP2PDF_CurrPageState, so the page descriptor must be processed before text that relies on its
' DPI.
Partial Friend Class clsConvert_AFP2PDF


    Private Function AFP2PDF_DoPGD(ByVal afpFieldOffset As Long, ByVal afpFieldLength As Integer, ByRef olvyFileNames() As String, ByVal ovlyFileNamesMAX As Integer, ByRef ovlyImgInfoArray() As AFP2PDF_ImageInfo, ByRef pageCropWidths() As Integer, ByVal pageCropWidthsMAX As Integer, ByRef pageCropHeights() As Integer, ByVal pageCropHeightsMAX As Integer, ByRef afpPSegNames() As String, ByVal afpPSegNamesMAX As Integer, ByRef psegImgInfoArray() As AFP2PDF_ImageInfo, ByRef mmapOvlyNameArray() As String, ByVal mmapOvlyNameCount As Integer) As Boolean
        Dim fieldBytes() As Byte
        Dim i As Integer, pdfFileName As String
        Dim ovlyStartOffset As Long, ovlyUnits As Integer
        Dim ret As Boolean

        ' The buffer holds exactly afpFieldLength bytes, read from afpFieldOffset in the open AFP
        ' file; AFP_GetPGDinfo_Bytes parses only this copy.
        ReDim fieldBytes(afpFieldLength - 1)
        FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, afpFieldOffset, -1, fieldBytes)
        'get PGD details (page width/height)
        modAFP.AFP_GetPGDinfo_Bytes(fieldBytes, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, AFP2PDF_CurrPageState.pgdDPIx, AFP2PDF_CurrPageState.pgdDPIy)
        'decide pdf page size (may be cropped by PCA, but not expanded)
        AFP2PDF_CurrPageState.pdfPageHeight = 0
        ' Crop tables are indexed by the number of pages already converted, so the first page uses
        ' entry 0; an index past the table's MAX leaves the height at 0.
        If AFP2PDF_CurrFileState.numPagesConverted <= pageCropHeightsMAX Then AFP2PDF_CurrPageState.pdfPageHeight = pageCropHeights(AFP2PDF_CurrFileState.numPagesConverted)
        ' A crop height below 1 falls back to the descriptor height converted from pels to points,
        ' e.g. 3300 pels at 300 DPI gives 3300*72/300 = 792 points.
        If AFP2PDF_CurrPageState.pdfPageHeight < 1 Then AFP2PDF_CurrPageState.pdfPageHeight = (AFP2PDF_CurrPageState.pgdHeight * 72) / AFP2PDF_CurrPageState.pgdDPIy

        AFP2PDF_CurrPageState.pdfPageWidth = 0
        ' Same rule as the height: the crop entry for this page is used only when it exists and is
        ' at least 1.
        If AFP2PDF_CurrFileState.numPagesConverted <= pageCropWidthsMAX Then AFP2PDF_CurrPageState.pdfPageWidth = pageCropWidths(AFP2PDF_CurrFileState.numPagesConverted)
        ' e.g. 2550 pels at 300 DPI gives 2550*72/300 = 612 points.
        If AFP2PDF_CurrPageState.pdfPageWidth < 1 Then AFP2PDF_CurrPageState.pdfPageWidth = (AFP2PDF_CurrPageState.pgdWidth * 72) / AFP2PDF_CurrPageState.pgdDPIx

        'get page-level Pseg images
        AFP2PDF_DoPGD_GetPageImages(afpFieldOffset, False, afpPSegNames, afpPSegNamesMAX, psegImgInfoArray, 0, 0)

        'add MMAP overlays to page-level images
        pdfFileName = ""
        ' Each MMAP overlay name is looked up as a resource in the AFP file. When the lookup
        ' succeeds, its images are gathered from the overlay's start offset with the page-position
        ' offsets applied, so they join the same list as the page segments. A failed lookup skips
        ' that overlay silently, and a count of 0 runs no iterations.
        For i = 0 To mmapOvlyNameCount - 1
            ret = modAFP.AFPread_GetResourceInfo_EBCDIC(AFP2PDF_CurrFileState.afpFileName, mmapOvlyNameArray(i), pdfFileName, ovlyStartOffset, ovlyUnits, "")
            If ret Then AFP2PDF_DoPGD_GetPageImages(ovlyStartOffset, True, afpPSegNames, afpPSegNamesMAX, psegImgInfoArray, AFP2PDF_CurrPageState.mmPGPoffsetX, AFP2PDF_CurrPageState.mmPGPoffsetY)
        Next i

        'always add blank page - it may be used for a "base-10 font"
        ret = modPDF.PDFwrite_BeginPage("", AFP2PDF_CurrPageState.pdfPageWidth, AFP2PDF_CurrPageState.pdfPageHeight, AFP2PDF_CurrFileState.pdfFileNumber)

        'add IOCA OVLY images to page
        If AFP2PDF_CurrFileState.numPagesConverted <= ovlyFileNamesMAX Then
            ' An empty overlay name for this page means it has no IOCA overlay, and nothing is
            ' drawn.
            If olvyFileNames(AFP2PDF_CurrFileState.numPagesConverted) <> "" Then
                ' Both DPI values divide the image size on the next line, so an overlay whose DPI
                ' is 0 in either direction is skipped rather than drawn.
                If Not (ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgDPIx = 0) And Not (ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgDPIy = 0) Then
                    ' The image size is converted from pels to points by its own DPI, e.g. 2480 x
                    ' 3508 pels at 300 DPI gives 595.2 x 841.92 points. It is placed at x = 0 with
                    ' y = pdfPageHeight.
                    ret = modPDF.PDFwrite_AddPageObject_ImageRef("", 0, AFP2PDF_CurrPageState.pdfPageHeight, ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgWidth * 72 / ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgDPIx, ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgHeight * 72 / ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgDPIy, 0, ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgName, ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgBitDepth, AFP2PDF_CurrFileState.pdfFileNumber)
                End If
            End If
        End If

        ' Writes the images gathered for this page onto the page just begun.
        AFP2PDF_DoPGD_PutPageImages()

        ' Resetting the shared list and its count keeps this page's images from being written
        ' again on the next page; ReDim(0) leaves one empty slot while the count says none are
        ' used.
        ReDim AFP2PDF_PageImages(0)
        AFP2PDF_PageImageCount = 0
    End Function
    ''' <summary>
    ''' Variant of the page-descriptor step that draws the overlay and page images into a form
    ''' XObject named "TF" plus the page index (e.g. "TF0" for the first page). It then begins the
    ''' page and places that form at full page size. Unlike AFP2PDF_DoPGD, it does not add MMAP
    ''' overlays.
    ''' </summary>
    Private Function AFP2PDF_DoPGD_NEWbutUNNECESSARY(ByVal afpFieldOffset As Long, ByVal afpFieldLength As Integer, ByRef olvyFileNames() As String, ByVal ovlyFileNamesMAX As Integer, ByRef ovlyImgInfoArray() As AFP2PDF_ImageInfo, ByRef pageCropWidths() As Integer, ByVal pageCropWidthsMAX As Integer, ByRef pageCropHeights() As Integer, ByVal pageCropHeightsMAX As Integer, ByRef afpPSegNames() As String, ByVal afpPSegNamesMAX As Integer, ByRef psegImgInfoArray() As AFP2PDF_ImageInfo) As Boolean
        Dim fieldBytes() As Byte
        Dim ret As Boolean

        ' Reads the descriptor field exactly as AFP2PDF_DoPGD does.
        ReDim fieldBytes(afpFieldLength - 1)
        FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, afpFieldOffset, -1, fieldBytes)
        'get PGD details (page width/height)
        modAFP.AFP_GetPGDinfo_Bytes(fieldBytes, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, AFP2PDF_CurrPageState.pgdDPIx, AFP2PDF_CurrPageState.pgdDPIy)
        'decide pdf page size (may be cropped by PCA, but not expanded)
        AFP2PDF_CurrPageState.pdfPageHeight = 0
        ' Crop entries are chosen by page index with the same fallback to the descriptor size as
        ' in AFP2PDF_DoPGD.
        If AFP2PDF_CurrFileState.numPagesConverted <= pageCropHeightsMAX Then AFP2PDF_CurrPageState.pdfPageHeight = pageCropHeights(AFP2PDF_CurrFileState.numPagesConverted)
        If AFP2PDF_CurrPageState.pdfPageHeight < 1 Then AFP2PDF_CurrPageState.pdfPageHeight = (AFP2PDF_CurrPageState.pgdHeight * 72) / AFP2PDF_CurrPageState.pgdDPIy

        AFP2PDF_CurrPageState.pdfPageWidth = 0
        If AFP2PDF_CurrFileState.numPagesConverted <= pageCropWidthsMAX Then AFP2PDF_CurrPageState.pdfPageWidth = pageCropWidths(AFP2PDF_CurrFileState.numPagesConverted)
        If AFP2PDF_CurrPageState.pdfPageWidth < 1 Then AFP2PDF_CurrPageState.pdfPageWidth = (AFP2PDF_CurrPageState.pgdWidth * 72) / AFP2PDF_CurrPageState.pgdDPIx

        ' Page-segment images are gathered with zero offsets before the form is opened.
        AFP2PDF_DoPGD_GetPageImages(afpFieldOffset, False, afpPSegNames, afpPSegNamesMAX, psegImgInfoArray, 0, 0)

        'add images and text as XFORM (so that PCA fits page to image in pdf file)
        modPDF.PDFwrite_AddRes_BeginFormXObject("", AFP2PDF_CurrPageState.pdfPageWidth, AFP2PDF_CurrPageState.pdfPageHeight, "TF" & CStr(AFP2PDF_CurrFileState.numPagesConverted), "/DeviceCMYK", AFP2PDF_CurrFileState.pdfFileNumber)
        'add IOCA OVLY images to page
        If AFP2PDF_CurrFileState.numPagesConverted <= ovlyFileNamesMAX Then
            If olvyFileNames(AFP2PDF_CurrFileState.numPagesConverted) <> "" Then
                If Not (ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgDPIx = 0) And Not (ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgDPIy = 0) Then
                    ret = modPDF.PDFwrite_AddPageObject_ImageRef("", 0, AFP2PDF_CurrPageState.pdfPageHeight, ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgWidth * 72 / ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgDPIx, ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgHeight * 72 / ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgDPIy, 0, ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgName, ovlyImgInfoArray(AFP2PDF_CurrFileState.numPagesConverted).imgBitDepth, AFP2PDF_CurrFileState.pdfFileNumber)
                End If
            End If
        End If
        'then other page-level vector graphics are added
        AFP2PDF_DoPGD_PutPageImages()
        ' The form is closed before the page is begun, because the page only refers to it by name.
        modPDF.PDFwrite_AddRes_EndFormXObject("", AFP2PDF_CurrFileState.pdfFileNumber)

        ret = modPDF.PDFwrite_BeginPage("", AFP2PDF_CurrPageState.pdfPageWidth, AFP2PDF_CurrPageState.pdfPageHeight, AFP2PDF_CurrFileState.pdfFileNumber)
        ' The name must match the one given when the form was begun, so both are built from the
        ' same numPagesConverted value.
        ret = modPDF.PDFwrite_AddPageObject_FormXObject("", 0, AFP2PDF_CurrPageState.pdfPageHeight, AFP2PDF_CurrPageState.pdfPageWidth, AFP2PDF_CurrPageState.pdfPageHeight, 0, "TF" & CStr(AFP2PDF_CurrFileState.numPagesConverted), AFP2PDF_CurrFileState.pdfFileNumber)

        ReDim AFP2PDF_PageImages(0)
        AFP2PDF_PageImageCount = 0
    End Function

    ''' <summary>
    ''' Dir$ includes hidden, read-only, system and archive files, so those count as existing. A
    ''' blank or whitespace-only name skips the lookup, and errors from Dir$ are suppressed, leaving
    ''' "" and a False result. Because Dir$ accepts wildcards, a pattern returns True when any file
    ''' matches.
    ''' </summary>
    Private Function AFP2PDF_FileExists(ByVal theFileName As String) As Boolean
        Dim theNewFile As String = ""
        On Error Resume Next
        If Trim$(theFileName) <> "" Then theNewFile = Dir$(theFileName, vbHidden + vbReadOnly + vbSystem + vbArchive)
        On Error GoTo 0
        AFP2PDF_FileExists = IIf(Len(theNewFile) = 0, False, True)
        Exit Function
    End Function
    ''' <summary>
    ''' Gives a placeholder AFP font whose arrays cover codes 0 to lastCharVal, so lookups in that
    ''' range stay in bounds. CharIsValid is all False after ReDim, so
    ''' AFP2PDF_DoBPT_PTX_TRN_GetTextWidth_AFP skips every character of this font.
    ''' </summary>
    Private Sub AFP2PDF_DoAllRes_GetFont_AFP_Empty(ByRef theAFPfont As AFPfont, ByVal lastCharVal As Integer)
        ReDim theAFPfont.CharWidths(lastCharVal)
        ReDim theAFPfont.CharIsValid(lastCharVal)
        theAFPfont.fntFontName = "UNKNOWN"
        theAFPfont.fntTechnology = 0
        theAFPfont.dpiX = 0
        theAFPfont.dpiY = 0
        theAFPfont.CharRotation = 0                             'characters are rotated counter clockwise from their baseline by this amount (degrees)
        theAFPfont.DefaultCharVal = 32
        theAFPfont.SpaceCharVal = 32
        theAFPfont.SpaceCharInc = 0
        theAFPfont.ULpos = 0
        theAFPfont.ULwidth = 0
        theAFPfont.outlineHScale = 0
        theAFPfont.outlineVSize = 0
        theAFPfont.pdfSpaceAdd = 0
        theAFPfont.HighestCharVal = lastCharVal
        ReDim theAFPfont.Chars(lastCharVal)
    End Sub
    ''' <summary>
    ''' Placeholder PDF font: every width in 0 to lastCharVal is 0, so each character contributes
    ''' nothing in AFP2PDF_DoBPT_PTX_TRN_GetTextWidth_PDF.
    ''' </summary>
    Private Sub AFP2PDF_DoAllRes_GetFont_PDF_Empty(ByRef thePDFfont As PDFfont, ByVal lastCharVal As Integer)
        ReDim thePDFfont.CharWidths(lastCharVal)
        thePDFfont.FirstCharVal = 0
        thePDFfont.lastCharVal = lastCharVal
        thePDFfont.fntPointSize = 0
        thePDFfont.fntFontName = "DEFAULT"
    End Sub
    ''' <summary>
    ''' A folder inside filePattern overrides filePath, e.g. filePath "C:\res" with "D:\img\X.*"
    ''' searches D:\img\ (a folder given with "/" as well). Returns the full path of the first match
    ''' only, or "" when there is none.
    ''' </summary>
    Private Function AFP2PDF_GetFirstFileInDIR(ByVal filePath As String, ByVal filePattern As String) As String
        Dim i As Integer
        Dim strDRIVE As String

        ' Takes the last separator of either kind; e.g. "D:\img\X.*" gives i = 7, so the path
        ' becomes "D:\img\" and the pattern becomes "X.*".
        i = Math.Max(InStrRev(filePattern, "\"), InStrRev(filePattern, "/"))
        If Not i = 0 Then
            filePath = Left(filePattern, i)
            filePattern = Mid(filePattern, i + 1)
        ElseIf Not Right(filePath, 1) = "\" Then
            filePath = filePath & "\"
        End If

        On Error Resume Next
        ' Suppressing errors means an invalid path or pattern yields no match instead of raising.
        strDRIVE = Dir$(filePath & filePattern, vbHidden + vbReadOnly + vbSystem + vbArchive)
        On Error GoTo 0

        If strDRIVE <> "" Then
            ' Dir$ returns only the file name, so the folder is put back to give a full path.
            strDRIVE = filePath & strDRIVE
        End If

        Return strDRIVE
    End Function
    ''' <summary>
    ''' Finds the image file, embeds it in the output PDF as a named resource and reports its size,
    ''' DPI, depth and resource name. When searchDotStar is True, imageName is matched with any
    ''' extension. The result is False on no match, an unknown extension or a failed embed.
    ''' </summary>
    Private Function AFP2PDF_DoAllRes_GetImageInfo_FromFile(ByVal imagePath As String, ByVal imageName As String, ByRef retImageInfo As AFP2PDF_ImageInfo, ByVal searchDotStar As Boolean) As Boolean
        Dim dotPos As Integer
        Dim imageSizeInBytes As Long
        Dim retImDepthBits As Integer
        Dim retImWidthPels As Integer
        Dim retImHeightPels As Integer
        Dim retImDPIx As Integer
        Dim retImDPIy As Integer
        Dim tmpx As String = ""         'not used - image name is only output from this function
        'image file propoerties
        Dim iSTART(0) As Long
        Dim iLEN(0) As Integer
        Dim iCCIT As Integer    '2=Group3 2D
        Dim iCCL2 As Integer    '1=white is ZERO

        Dim filePattern As String
        Dim imageFlag As Boolean = False
        Dim totalImgLen As Integer
        Dim imgOffsets(0) As Long
        Dim imgOffsetsMAX As Integer = 0
        Dim imgCount As Integer

        Dim imageLength As Integer
        Dim strXX As String
        Dim returnImage As Boolean

        If searchDotStar Then
            filePattern = AFP2PDF_GetFirstFileInDIR(imagePath, imageName & ".*")
        Else
            filePattern = AFP2PDF_GetFirstFileInDIR(imagePath, imageName)
        End If

        ' The extension is taken from the resolved path; no match gives "" and dotPos 0.
        dotPos = InStrRev(filePattern, ".")
        ' Both no matching file and an empty name clear every output field and return False before
        ' any file is read.
        If (dotPos = 0) Or (imageName = "") Or (imageName = vbNullString) Then
            retImageInfo.imgBitDepth = 0
            retImageInfo.imgDPIx = 0
            retImageInfo.imgDPIy = 0
            retImageInfo.imgHeight = 0
            retImageInfo.imgWidth = 0
            retImageInfo.imgName = ""
            Return False
        End If

        'get file size
        imageSizeInBytes = FileLen(filePattern)

        ' The resource name is the full path with backslashes and spaces replaced by "*", followed
        ' by "*" and the file size. For example, "D:\img\X.jpg" of 1234 bytes becomes
        ' "D:*img*X.jpg*1234", so a file at the same path with a different size gets a different
        ' name.
        imageName = filePattern
        imageName = Replace(imageName, "\", "*")
        imageName = Replace(imageName, " ", "*")
        imageName = imageName & "*" & CStr(imageSizeInBytes)
        strXX = imageName & "*CS"

        ' The comparison is on the upper-cased extension including the dot. Any extension other
        ' than the four listed embeds nothing, leaves returnImage False and returns zero sizes
        ' with the built name.
        Select Case UCase$(Mid$(filePattern, dotPos))
            Case ".JPG", ".JPEG"
                ' Reads the JPEG's pixel size, DPI, bit depth and data length; the embed call
                ' below uses those values.
                returnImage = JPGread_GetImageInfo(filePattern, retImWidthPels, retImHeightPels, retImDPIx, retImDPIy, retImDepthBits, imageLength, imageFlag, 1)
                If imageFlag = False Then
                    returnImage = modPDF.PDFwrite_AddRes_Jpeg("", filePattern, retImWidthPels, retImHeightPels, imageLength, retImDepthBits, imageName, AFP2PDF_CurrFileState.pdfFileNumber)
                Else
                    returnImage = modPDF.PDFwrite_AddRes_Jpeg("", filePattern, retImWidthPels, retImHeightPels, imageLength, retImDepthBits, imageName, AFP2PDF_CurrFileState.pdfFileNumber)
                End If
            Case ".TIF", ".TIFF"
                'get image's file position(s)
                returnImage = TIFread_GetImageOffsetArray(filePattern, imgOffsets, imgOffsetsMAX, 1)
                returnImage = TIFread_GetImageInfo(filePattern, imgOffsets(0), retImWidthPels, retImHeightPels, retImDPIx, retImDPIy, retImDepthBits, tmpx)
                ' Collects the strip start positions and lengths, their count and their total
                ' length; the embed call uses these to copy the compressed data.
                returnImage = TIFread_GetImageDataPositions(filePattern, imgOffsets(0), iSTART, iLEN, imgCount, totalImgLen)
                returnImage = TIFread_GetImageCCITTflags(filePattern, imgOffsets(0), iCCIT, iCCL2)
                ' Each TIFF call overwrites returnImage, so only this embed call decides the
                ' result.
                returnImage = modPDF.PDFwrite_AddRes_Tiff_Group3or4("", filePattern, retImWidthPels, retImHeightPels, iSTART, iLEN, imgCount, totalImgLen, iCCL2, iCCIT, imageName, AFP2PDF_CurrFileState.pdfFileNumber)
        End Select

        ' The size and DPI fields are filled even when the embed failed; callers that place the
        ' image divide by the DPI fields.
        retImageInfo.imgBitDepth = retImDepthBits
        retImageInfo.imgDPIx = retImDPIx
        retImageInfo.imgDPIy = retImDPIy
        retImageInfo.imgHeight = retImHeightPels
        retImageInfo.imgWidth = retImWidthPels
        retImageInfo.imgName = imageName                        'only this variable's value is used

        Return returnImage
    End Function
    ''' <summary>
    ''' Builds the font file path. A name without a backslash or slash is appended directly to
    ''' pdfFontsPath, which must therefore end in "\". An empty name or path gives "".
    ''' </summary>
    Private Function AFP2PDF_GetPDFfontFileName(ByVal pdfFontsPath As String, ByRef pdfFontFileNames() As String, ByVal pdfFontIndex As Integer) As String
        Dim pdfExt As String
        Dim pdfFontFileName As String

        ' An empty entry or an empty folder yields "" without touching the disk.
        If Len(pdfFontFileNames(pdfFontIndex)) = 0 Then
            pdfFontFileName = ""
        ElseIf Len(pdfFontsPath) = 0 Then
            pdfFontFileName = ""
        ElseIf InStr(1, pdfFontFileNames(pdfFontIndex), "\") = 0 And InStr(1, pdfFontFileNames(pdfFontIndex), "/") = 0 Then
            pdfFontFileName = pdfFontsPath & pdfFontFileNames(pdfFontIndex)
        Else
            pdfFontFileName = pdfFontFileNames(pdfFontIndex)
        End If

        ' The extension is taken before any swap, so the fallback below replaces exactly the last
        ' four characters.
        pdfExt = UCase$(Right$(pdfFontFileName, 4))

        If (Not pdfFontFileName = "") Then
            ' A missing .TTF is retried as .PDF and the reverse, e.g. "C:\fonts\A.TTF" becomes
            ' "C:\fonts\A.PDF". Any other missing name becomes "".
            If AFP2PDF_FileExists(pdfFontFileName) = False Then
                Select Case pdfExt
                    Case ".TTF"
                        pdfFontFileName = Left$(pdfFontFileName, Len(pdfFontFileName) - 4) & ".PDF"
                    Case ".PDF"
                        pdfFontFileName = Left$(pdfFontFileName, Len(pdfFontFileName) - 4) & ".TTF"
                    Case Else
                        pdfFontFileName = ""
                End Select
            End If
        End If

        ' The final existence check means the result is either an existing file or "".
        If Not pdfFontFileName = "" Then
            If (AFP2PDF_FileExists(pdfFontFileName) = False) Then pdfFontFileName = ""
        End If

        AFP2PDF_GetPDFfontFileName = pdfFontFileName
    End Function
    ''' <summary>
    ''' The extension test ignores case: ".TTF" is parsed as a TrueType font, and every other name
    ''' is treated as a PDF file holding a font.
    ''' </summary>
    Private Function AFP2PDF_DoAllRes_GetFont_PDF_FromFile(ByVal pdfFontFileName As String, ByVal pdfFontOpenFileNumber As Integer, ByVal pdfFontPointSize As Double, ByVal pdfFontID As String, ByRef retPDFfont As PDFfont) As Boolean
        Dim pdfExt As String

        pdfExt = UCase$(Right$(pdfFontFileName, 4))

        If pdfExt = ".TTF" Then
            Return AFP2PDF_DoAllRes_GetFont_PDF_FromFile_TTF(pdfFontFileName, pdfFontOpenFileNumber, pdfFontPointSize, pdfFontID, retPDFfont)
        Else
            Return AFP2PDF_DoAllRes_GetFont_PDF_FromFile_PDF(pdfFontFileName, pdfFontOpenFileNumber, pdfFontPointSize, pdfFontID, retPDFfont)
        End If
    End Function
    ''' <summary>
    ''' Reads TrueType metrics, embeds the font in the output PDF under pdfFontID, and fills
    ''' retPDFfont's widths in points. On either failure, the font is marked "DEFAULT" with offset 0
    ''' and its width table is left untouched.
    ''' </summary>
    Private Function AFP2PDF_DoAllRes_GetFont_PDF_FromFile_TTF(ByVal ttfFontFileName As String, ByVal ttfFontOpenFileNumber As Integer, ByVal pdfFontPointSize As Double, ByVal pdfFontID As String, ByRef retPDFfont As PDFfont) As Boolean
        Dim ttfPSname As String = ""
        Dim ttfIsDecorative As Integer
        Dim ttfIsSerif As Integer
        Dim ttfIsMonospace As Integer
        Dim ttfIsItalic As Integer
        Dim ttfIsBold As Integer
        Dim ttfCapHeight As Integer
        Dim ttfFontBBoxXmin As Integer
        Dim ttfFontBBoxYmin As Integer
        Dim ttfFontBBoxXmax As Integer
        Dim ttfFontBBoxYmax As Integer
        Dim ttfMissingWidth As Integer
        Dim ttfStemV As Integer
        Dim ttfCharInc As Integer
        Dim ttfFontFullName As String = ""
        Dim ttfVersionMajor As Integer
        Dim ttfVersionMinor As Integer
        Dim ttfFirstChar As Integer
        Dim ttfLastChar As Integer
        Dim ttfCharWidths() As Integer
        ReDim ttfCharWidths(0)
        Dim ttfIsFont As Boolean

        ttfIsFont = TTFread_GetInfoForPDF(ttfFontFileName, ttfPSname, ttfIsDecorative, ttfIsSerif, ttfIsMonospace, ttfIsItalic, ttfIsBold, ttfCapHeight, ttfFontBBoxXmin, ttfFontBBoxYmin, ttfFontBBoxXmax, ttfFontBBoxYmax, ttfMissingWidth, ttfStemV, ttfCharInc, ttfFontFullName, ttfVersionMajor, ttfVersionMinor, ttfFirstChar, ttfLastChar, ttfCharWidths)

        If ttfIsFont = False Then
            retPDFfont.fntPointSize = pdfFontPointSize
            retPDFfont.fntFontName = "DEFAULT"
            retPDFfont.fntOffset = 0
            Return False
        End If

        'add current file offset
        retPDFfont.fntOffset = FileNum_GetFileSize(AFP2PDF_CurrFileState.pdfFileNumber)
        'write font descriptor as pdf object
        ttfIsFont = modPDF.PDFwrite_AddRes_TrueTypeFont("", ttfFontFileName, pdfFontID, ttfPSname, ttfIsDecorative, ttfIsSerif, ttfIsMonospace, ttfIsItalic, ttfIsBold, ttfCapHeight, ttfFontBBoxXmin, ttfFontBBoxYmin, ttfFontBBoxXmax, ttfFontBBoxYmax, ttfMissingWidth, ttfStemV, ttfCharInc, ttfFontFullName, ttfVersionMajor, ttfVersionMinor, ttfFirstChar, ttfLastChar, ttfCharWidths, AFP2PDF_CurrFileState.pdfFileNumber)

        If ttfIsFont = False Then
            retPDFfont.fntPointSize = pdfFontPointSize
            retPDFfont.fntFontName = "DEFAULT"
            retPDFfont.fntOffset = 0
            Return False
        End If

        'TTF font widths are in 1/1000 of unit scale (i.e. 1 = 1/1000 of the current font point size)
        'Only copy chars between firstCharVal and lastCharVal
        Dim fontEMsize As Double = pdfFontPointSize * 0.001
        Dim i As Integer
        ' These clamps keep the copy loop inside both arrays. If the first character ends up above
        ' the last, the loop runs zero times.
        If ttfFirstChar < 0 Then ttfFirstChar = 0
        If ttfCharWidths Is Nothing Then ReDim ttfCharWidths(0)
        If ttfLastChar > UBound(ttfCharWidths) Then ttfLastChar = UBound(ttfCharWidths)
        ' The table only grows, and Preserve keeps widths already stored above or below the copied
        ' range.
        If retPDFfont.CharWidths Is Nothing OrElse ttfLastChar > UBound(retPDFfont.CharWidths) Then ReDim Preserve retPDFfont.CharWidths(Math.Max(ttfLastChar, 0))
        For i = ttfFirstChar To ttfLastChar
            retPDFfont.CharWidths(i) = ttfCharWidths(i) * fontEMsize
        Next i
        retPDFfont.FirstCharVal = ttfFirstChar
        retPDFfont.lastCharVal = ttfLastChar
        retPDFfont.fntPointSize = pdfFontPointSize
        retPDFfont.fntFontName = pdfFontID
        Return True
    End Function
    ''' <summary>
    ''' Finds a usable font inside another PDF file, reads its widths in points into retPDFfont, and
    ''' copies the font into the output PDF. An offset of 0 or less, or a failed copy, marks the
    ''' font "DEFAULT" with offset 0 and returns False.
    ''' </summary>
    Private Function AFP2PDF_DoAllRes_GetFont_PDF_FromFile_PDF(ByVal pdfFontFileName As String, ByVal pdfFontOpenFileNumber As Integer, ByVal pdfFontPointSize As Double, ByVal pdfFontID As String, ByRef retPDFfont As PDFfont) As Boolean
        Dim pdfFontOffset As Long
        Dim pdfFontWidthMatches_tmp As Integer
        Dim fontAdded As Boolean

        pdfFontOffset = modPDF.PDFread_GetMostUsefulFontOffset(pdfFontFileName, pdfFontOpenFileNumber)

        If pdfFontOffset > 0 Then
            retPDFfont.fntPointSize = pdfFontPointSize
            retPDFfont.fntFontName = pdfFontID
            retPDFfont.fntOffset = pdfFontOffset
            ' The call is given retPDFfont's width array and its first and last fields to fill.
            pdfFontWidthMatches_tmp = modPDF.PDFread_GetFontInfo_TrueTypeCharWidths_Points(pdfFontFileName, pdfFontOffset, pdfFontPointSize, retPDFfont.CharWidths, retPDFfont.FirstCharVal, retPDFfont.lastCharVal, pdfFontOpenFileNumber)

            ' Makes sure the table reaches code 32 (space); new entries added by Preserve are 0.
            If retPDFfont.lastCharVal < 32 Then
                ReDim Preserve retPDFfont.CharWidths(32)
                retPDFfont.lastCharVal = 32
            End If

            'add font element to output PDF file
            fontAdded = modPDF.PDFwrite_AddRes_FontFromPDFfile(AFP2PDF_CurrFileState.pdfFileName, pdfFontFileName, pdfFontOffset, pdfFontID, AFP2PDF_CurrFileState.pdfFileNumber, pdfFontOpenFileNumber)
            If Not fontAdded Then
                retPDFfont.fntFontName = "DEFAULT"
                retPDFfont.fntOffset = 0
                Return False
            End If
            Return True
        Else
            retPDFfont.fntPointSize = pdfFontPointSize
            retPDFfont.fntFontName = "DEFAULT"
            retPDFfont.fntOffset = 0
            Return False
        End If
    End Function
    ''' <summary>
    ''' Sums the PDF width of each byte, skipping bytes above lastCharVal or the table's bound. A
    ''' space byte also adds the AFP font's pdfSpaceAdd.
    ''' </summary>
    Private Function AFP2PDF_DoBPT_PTX_TRN_GetTextWidth_PDF(ByRef txtBytes_ASCII() As Byte, ByVal txtBytesLen As Integer, ByRef txtPDFfont As PDFfont, ByRef txtAFPfont As AFPfont, ByVal txtAFPpageDPIx As Integer) As Double
        Dim j As Integer
        Dim widthPT As Double

        widthPT = 0
        For j = 0 To txtBytesLen - 1
            If txtBytes_ASCII(j) <= txtPDFfont.lastCharVal AndAlso txtBytes_ASCII(j) <= UBound(txtPDFfont.CharWidths) Then
                'txtPDFfont should always be a TTF - TTF char units always are in 1000ths
                If txtAFPfont.dpiX = 0 And txtPDFfont.fntFileName = AFP2PDF_CurrFileState.afpFileName Then
                    widthPT = widthPT + (txtPDFfont.CharWidths(txtBytes_ASCII(j)) * txtAFPfont.NominalVSize * txtAFPpageDPIx / 72000 * (72 / txtAFPpageDPIx))
                Else
                    widthPT = widthPT + txtPDFfont.CharWidths(txtBytes_ASCII(j))
                End If
                If txtBytes_ASCII(j) = 32 Then
                    ' The extra space amount follows the same rule: it is scaled by
                    ' NominalVSize/1000 when dpiX is 0, and added as is otherwise.
                    If txtAFPfont.dpiX = 0 Then
                        If txtPDFfont.fntFileName = AFP2PDF_CurrFileState.afpFileName Then
                            widthPT = widthPT + (txtAFPfont.pdfSpaceAdd * txtAFPfont.NominalVSize * txtAFPpageDPIx / 72000 * (72 / txtAFPpageDPIx))
                        Else
                            widthPT = widthPT + (txtAFPfont.pdfSpaceAdd * txtAFPfont.NominalVSize * txtAFPpageDPIx / 72000 * (72 / txtAFPpageDPIx))
                        End If
                    Else
                        widthPT = widthPT + txtAFPfont.pdfSpaceAdd
                    End If
                End If
            End If
        Next j
        Return widthPT

    End Function
    ''' <summary>
    ''' Sums AFP character increments for the text. The inter-character adjustment is added per
    ''' counted byte, and bytes that are invalid or beyond either table are skipped without it.
    ''' widthPT is an Integer, so the result is always a whole number even though it is returned as
    ''' Double.
    ''' </summary>
    Private Function AFP2PDF_DoBPT_PTX_TRN_GetTextWidth_AFP(ByRef txtBytes() As Byte, ByVal txtBytesLen As Integer, ByRef txtAFPfont As AFPfont, ByVal txtIntercharacterAdjustment As Integer, ByVal txtVarSpaceInc As Integer, ByVal txtAFPpageDPIx As Integer) As Double
        Dim j, k As Integer, SpaceCharInc As Integer, widthPT As Integer
        'NOTE:TXTwidth needs to: multiply the FONT-relative-width by the the FNM (horizontal scale (expansion) factor) and FNO (default vertical & horizontal size of font) - and be page (DPI)relative - only done for TrueType fonts

        If Not (txtVarSpaceInc = 65535) Then SpaceCharInc = txtVarSpaceInc Else SpaceCharInc = txtAFPfont.SpaceCharInc 'The SpaceCharInc (and the AFM variant spaces dont depend on font size)

        widthPT = 0
        For j = 0 To txtBytesLen - 1
            k = txtBytes(j)
            ' The space character takes the variable space increment instead of its table width.
            If k <= UBound(txtAFPfont.CharIsValid) AndAlso k <= UBound(txtAFPfont.CharWidths) AndAlso txtAFPfont.CharIsValid(k) Then
                If Not (k = txtAFPfont.SpaceCharVal) Then
                    widthPT = widthPT + txtAFPfont.CharWidths(k) + txtIntercharacterAdjustment
                Else
                    widthPT = widthPT + SpaceCharInc + txtIntercharacterAdjustment
                End If
            End If
        Next j

        ' The result is rounded to an Integer; e.g. 1000 x NominalVSize 100 x 240 DPI / 72000 =
        ' 333.33 gives 333.
        If txtAFPfont.dpiX = 0 Then widthPT = widthPT * txtAFPfont.NominalVSize * txtAFPpageDPIx / 72000 'Modify relative to page factors
        Return widthPT
    End Function

    ''' <summary>
    ''' Guesses whether bytes are EBCDIC by comparing counts in two sets of byte ranges; it returns
    ''' False only when the first count exceeds the second. Both counts start at 1, so a tie, or any
    ''' input of 1 to 3 bytes, returns True, while an empty input returns False. For example,
    ''' &amp;H4A &amp;H4B &amp;H20 &amp;H6A gives LCCNT 4 against UCCNT 1, so the result is False.
    ''' </summary>
    Private Function ArrayB_IsEBCDIC(ByRef byteArray() As Byte, ByVal byteArrayLen As Integer) As Boolean
        Dim ATS As Integer
        Dim THISBYTE As Integer
        Dim COUNT As Integer
        Dim ESPACE As Integer
        Dim OUTCNT As Integer

        If byteArrayLen < 1 Then Return False

        Dim PUNC As Integer = &H4A   'lowest punctuation range for EBCDIC (74 decimal)
        Dim PUNC2 As Integer = &H50   'highest punctuation range for EBCDIC (80 decimal)
        Dim LC As Integer = &H6A   'lowest range of lower case letters EBCDIC (106 decimal)
        Dim UC As Integer = &H70   'highest range of lower case letters EBCDIC (112 decimal)

        Dim BINDATA As Integer = &HD1    'lowest range for UPPER case letter EBCDIC (209 decimal)
        Dim BINDATA2 As Integer = &HD7    'highest range for UPPER case letter EBCDIC (215 decimal)
        Dim BINDATA3 As Integer = &H91    'lowest range for UPPER case letter EBCDIC (145 decimal)
        Dim BINDATA4 As Integer = &H97    'highest range for UPPER case letter EBCDIC (151 decimal)

        Dim UCCNT As Integer = 1
        Dim LCCNT As Integer = 1                  'these 2 start with 1 - so they can act as a minimum before checking for length (text is allowed so only "poor" length check done)

        For COUNT = 0 To byteArrayLen - 1
            THISBYTE = byteArray(COUNT)
            If (THISBYTE = 32) Then ESPACE += 1
            If (THISBYTE = 64) Then ATS += 1
            If (THISBYTE > 127) Then OUTCNT += 1 'not needed - as language indepedent (language specific is the problem) but this applications use is cheap
            If (((THISBYTE >= PUNC) And (THISBYTE <= PUNC2)) Or ((THISBYTE >= LC) And (THISBYTE <= UC))) And byteArrayLen > 3 Then LCCNT += 1
            If (((THISBYTE >= BINDATA) And (THISBYTE <= BINDATA2)) Or ((THISBYTE >= BINDATA3) And (THISBYTE <= BINDATA4))) And byteArrayLen > 3 Then UCCNT += 1 'allow for first two (0-1) compression tags and x followed by n and then the 3rd byte is the compression count 0-255 so can be over 127 (invalid ASCII not EBCDIC)
        Next

        ' Setting LCCNT to 0 forces a True result.
        If ATS > ESPACE And ATS > 2 Then LCCNT = 0 'look for more @ than spaces (electric mail address use @ symbol)
        ' The same forcing applies when more than half of the bytes are above 127.
        If OUTCNT > byteArrayLen / 2 Then LCCNT = 0 'invalid outside range contant for ASCII data

        If LCCNT > UCCNT Then
            Return False
        End If

        Return True 'Else it is EBCDIC (as BINDATA is found before lower case letters from most Lang)
    End Function
    ''' <summary>
    ''' Walks the structured fields of one text block starting at afpFieldOffset, handing each PTX
    ''' field to AFP2PDF_DoBPT_PTX until the EPT is reached or the file ends. bptBytesRead reports
    ''' the bytes consumed, including the EPT. The text state is cleared first so nothing carries
    ''' over from an earlier block.
    ''' </summary>
    Private Sub AFP2PDF_DoBPT(ByVal afpFieldOffset As Long, ByVal originXoffset As Integer, ByVal originYoffset As Integer, ByRef cachedAFPfonts() As AFPfont, ByRef cachedPDFfonts() As PDFfont, ByVal cachedFontMAX As Integer, ByRef cacheMapIndex() As Integer, ByVal mcfAFPfontMaxNum As Integer, ByVal mmSupressionID As Integer, ByRef bptBytesRead As Long)
        Dim fieldLength As Integer
        Dim fieldID As Integer
        Dim fieldOffset As Long

        AFP2PDF_ClearTextState(AFP2PDF_CurrTextState)
        bptBytesRead = 0

        Dim PTXratX As Integer
        Dim PTXratY As Integer
        Dim PTXoffset As Integer
        Dim PTXorientation As Integer

        Dim microSpace0 As Integer = 0
        Dim microSpace1 As Integer = 0
        Dim microSpace2 As Integer = 90
        ' Integer division of the page's vertical DPI, e.g. 240 \ 6 = 40, so the page descriptor
        ' must be read before the text block.
        Dim Rub As Integer = AFP2PDF_CurrPageState.pgdDPIy \ 6
        Dim SpaceLim As Integer = 255
        ' These values are declared once, outside the loop, so every PTX call in the block
        ' receives the same variables.
        Dim OffsetX As Integer = 0
        Dim IRG As Integer = 0

        fieldOffset = afpFieldOffset
        Do While fieldOffset <= AFP2PDF_CurrFileState.afpFileSize
            ' Reads the ID and length of the field at fieldOffset; the next offset is derived from
            ' that length.
            Call modAFP.AFPfile_ReadField(AFP2PDF_CurrFileState.afpFileName, fieldOffset, fieldID, fieldLength, AFP2PDF_CurrFileState.afpFileNumber)
            If fieldID = 13889179 Then          'D3EE9B - PTX
                Call AFP2PDF_DoBPT_PTX(fieldLength, fieldOffset, originXoffset, originYoffset, cachedAFPfonts, cachedPDFfonts, cachedFontMAX, cacheMapIndex, mcfAFPfontMaxNum, microSpace0, microSpace1, PTXoffset, microSpace2, SpaceLim, OffsetX, Rub, IRG, PTXorientation, PTXratX, PTXratY, mmSupressionID, fieldLength)
            ElseIf fieldID = 13871515 Then      'D3A99B - EPT
                ' The EPT's own length is added before leaving, so the byte count includes it.
                fieldOffset = fieldOffset + fieldLength
                Exit Do
            End If
            fieldOffset = fieldOffset + fieldLength
        Loop
        ' The count runs from the block's start to just past the EPT, or to the point where the
        ' loop reached the file size.
        bptBytesRead = fieldOffset - afpFieldOffset
    End Sub

End Class
