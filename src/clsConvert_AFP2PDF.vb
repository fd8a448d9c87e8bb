Partial Friend Class clsConvert_AFP2PDF

    Private modAFP As New clsAFP
    Private modPDF As New clsPDF

    'max # of active fonts is 254 per doc (255 is reserved by the printer (IBM)
    Private AFP2PDF_CachedPDFfonts() As PDFfont
    Private AFP2PDF_CachedPDFfontCount As Integer

    Private AFP2PDF_PrevAFPfileName As String
    Private AFP2PDF_DidJPEGcsCMYK As Boolean

    'Page and file images (used for image de-duping)
    Private AFP2PDF_FileImages() As AFP2PDF_ImageInfo
    ''' <summary>
    ''' Counts hold the used slots; the arrays grow one slot at a time with ReDim Preserve (0 To
    ''' count).
    ''' </summary>
    Private AFP2PDF_FileImageCount As Integer
    Private AFP2PDF_PageImages() As AFP2PDF_ImageInfo
    Private AFP2PDF_PageImageCount As Integer
    'Max size of image in bytes that will be cached, and possibly de-duped
    '(for performance, don't put the larger (TIFFs) in the image cache)
    Private Const AFP2PDF_MaxImageComparisonSize As Integer = 777777

    'text stream command settings
    Private AFP2PDF_TextStream_PrevFontID As String = ""
    Private AFP2PDF_TextStream_PrevFontSize As Double = 0
    Private AFP2PDF_TextStream_PrevHScale As Double = 100
    Private AFP2PDF_TextStream_PrevSpaceAdd As Double = 0

    'Current state variables
    Private AFP2PDF_CurrFileState As AFP2PDF_FileState
    Private AFP2PDF_CurrPageState As AFP2PDF_PageState
    Private AFP2PDF_CurrTextState As AFP2PDF_TextState

    Private Sub AFP2PDF_ClearFileState(ByRef currFileState As AFP2PDF_FileState)

        With currFileState
            .afpFileName = ""
            .afpFileNumber = 0
            .afpFileSize = 0
            .pdfFileName = ""
            .pdfFileNumber = 0

            .numPagesConverted = 0
            .numPagesToConvert = 0

        End With

    End Sub

    Private Sub AFP2PDF_ClearTextState(ByRef currTextState As AFP2PDF_TextState)

        'XGP TextState
        currTextState.SupressionEnabled = False

        currTextState.ILpos = 0
        currTextState.BLpos = 0
        currTextState.ILRotation = 0
        currTextState.BLrotation = 90
        currTextState.ILmargin = 0
        currTextState.BLincrement = 0

        currTextState.FontNumber = 0 'proper values should come from MCF
        ' ToOle gives a Win32 color value; black is 0.
        currTextState.ColorRGB = ColorTranslator.ToOle(Drawing.Color.Black)
        currTextState.VarSpaceInc = 65535
        currTextState.CharIncAdjust = 0

        currTextState.UL_Enabled = False
        currTextState.UL_BypassRMI = False
        currTextState.UL_BypassAMI = False
        currTextState.UL_BypassSpace = False

        currTextState.OS_Enabled = False
        currTextState.OS_BypassRMI = False
        currTextState.OS_BypassAMI = False
        currTextState.OS_BypassSpace = False
        currTextState.OS_CharVal = -1

    End Sub

    Private Sub AFP2PDF_DoBPG(afpFieldOffset As Long, afpFieldLength As Integer, ByRef mmName As String, ByRef mmPageNumber As Integer, ByRef mmPGPrgIndex As Integer)

        'mm page name and page number
        Dim tmpBytes() As Byte
        Dim tmpPageName As String

        mmName = ""
        mmPageNumber = 0
        mmPGPrgIndex = 0

        ReDim tmpBytes(afpFieldLength - 1)
        FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, afpFieldOffset, -1, tmpBytes)

        tmpPageName = ""
        modAFP.AFP_GetBPGinfo_Bytes(tmpBytes, afpFieldLength, "", tmpPageName, mmPageNumber, mmPGPrgIndex)
        ' '@' is the character of byte 0x40, the EBCDIC space, so padding is dropped; the name is
        ' trimmed after conversion.
        tmpPageName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(Replace(tmpPageName, "@", ""), Chr(255), "")))

        'if no page name, and there is a page name from the page map use that
        'we don't support it now, but this holds the place.
        If mmName = "" And tmpPageName <> "" Then mmName = tmpPageName

    End Sub

    Private Sub AFP2PDF_DoIMM(afpFieldOffset As Long, afpFieldLength As Integer, ByRef currMM As String)

        Dim tmpBytes() As Byte

        currMM = ""

        ReDim tmpBytes(afpFieldLength - 1)
        FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, afpFieldOffset, -1, tmpBytes)

        currMM = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(Replace(currMM, "@", ""), Chr(255), "")))
        modAFP.AFP_GetIMMinfo_Bytes(tmpBytes, currMM)

    End Sub

    Private Sub AFP2PDF_DoIPS_BII(bpsOffset As Long, psegOffsetX As Integer, psegOffsetY As Integer)

        Dim currSFlen As Integer
        Dim currSFid As Integer
        Dim currSFfileOffset As Long
        Dim bIIlen As Long

        currSFfileOffset = bpsOffset
        ' Scanning starts at bpsOffset and stops at the end of the AFP file if no ending field is
        ' found.
        Do While currSFfileOffset <= AFP2PDF_CurrFileState.afpFileSize
            modAFP.AFPfile_ReadField(AFP2PDF_CurrFileState.afpFileName, currSFfileOffset, currSFid, currSFlen, AFP2PDF_CurrFileState.afpFileNumber)
            Select Case currSFid
                Case &HD3A87B 'BII
                    ' A BII advances by the length DoBII reports instead of the field length.
                    AFP2PDF_DoBII(currSFfileOffset, currSFlen, bIIlen, psegOffsetX, psegOffsetY)
                    currSFfileOffset = currSFfileOffset + bIIlen
                ' Either of these field IDs ends the scan.
                Case &HD3A95F, &HD3A9DF
                    Exit Do
                Case Else
                    currSFfileOffset = currSFfileOffset + currSFlen
            End Select

        Loop


    End Sub

    ''' <summary>
    ''' Returns a new stream name when the image must be written, else "" with retMatchedImageName
    ''' holding the earlier identical image's name.
    ''' </summary>
    Private Function AFP2PDF_DoPGD_AddPageImage(imgBitDepth As Integer, imgWidth As Integer, imgHeight As Integer, imgPosX As Integer, imgPosY As Integer, img1bitRed As Integer, img1bitGreen As Integer, img1bitBlue As Integer, ptnFillWidth As Integer, ptnFillHeight As Integer, ByRef imgDataBytes() As Byte, imgDataByteCount As Integer, ByRef retMatchedImageName As String, imgIsPATTERN As Boolean, imgRotation As Integer) As String

        Dim TmpImageName As String
        Dim tmpImageStreamName As String

        'returns tmpImageStreamName if image needs to be written
        'return retMatchedImageName if an exact match

        retMatchedImageName = ""

        'see if we have a match
        TmpImageName = AFP2PDF_DoPGD_FindMatchingPageImage(imgBitDepth, imgWidth, imgHeight, imgPosX, imgPosY, img1bitRed, img1bitGreen, img1bitBlue, ptnFillWidth, ptnFillHeight, imgDataBytes, imgDataByteCount)
        ' The current page is searched before the whole file; the first match wins.
        If TmpImageName = "" Then
            TmpImageName = AFP2PDF_DoPGD_FindMatchingFileImage(imgBitDepth, imgWidth, imgHeight, imgPosX, imgPosY, img1bitRed, img1bitGreen, img1bitBlue, ptnFillWidth, ptnFillHeight, imgDataBytes, imgDataByteCount)
        End If
        retMatchedImageName = TmpImageName

        'make stream name
        tmpImageStreamName = ""
        If TmpImageName = "" Then
            'this is a new image, make up a new name for it, add it to image or file collection
            TmpImageName = "P" & AFP2PDF_CurrFileState.numPagesConverted & "*II" & AFP2PDF_PageImageCount
            tmpImageStreamName = TmpImageName
        End If

        'add new image to array
        ReDim Preserve AFP2PDF_PageImages(0 To AFP2PDF_PageImageCount)
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).imgBitDepth = imgBitDepth
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).imgWidth = imgWidth
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).imgHeight = imgHeight
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).imgPosX = imgPosX
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).imgPosY = imgPosY
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).imgName = TmpImageName
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).img1bitRed = img1bitRed
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).img1bitGreen = img1bitGreen
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).img1bitBlue = img1bitBlue
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).ptnFillWidth = ptnFillWidth
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).ptnFillHeight = ptnFillHeight
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).imgIsPattern = imgIsPATTERN
        AFP2PDF_PageImages(AFP2PDF_PageImageCount).imgRotation = imgRotation

        ' Only new images small enough get a data copy; matched and oversized images are still
        ' recorded with name and geometry.
        If imgDataByteCount <= AFP2PDF_MaxImageComparisonSize AndAlso tmpImageStreamName <> "" Then
            'only store copy of data to image dup check array for small images
            ArrayB_GetArrayB(imgDataBytes, 0, imgDataByteCount, AFP2PDF_PageImages(AFP2PDF_PageImageCount).imgDataBytes, 0)
            AFP2PDF_PageImages(AFP2PDF_PageImageCount).imgDataLen = imgDataByteCount

            'add new image to file array if it has data
            If imgDataByteCount > 0 Then
                ' Small new page images also go to the file array under their P name, so later
                ' pages can reuse them.
                ReDim Preserve AFP2PDF_FileImages(0 To AFP2PDF_FileImageCount)
                AFP2PDF_FileImages(AFP2PDF_FileImageCount) = AFP2PDF_PageImages(AFP2PDF_PageImageCount)
                AFP2PDF_FileImageCount = AFP2PDF_FileImageCount + 1
            End If
        End If
        ' The count rises for every image, matched or not, so each new name on a page is unique.
        AFP2PDF_PageImageCount = AFP2PDF_PageImageCount + 1

        'return stream name if the image needs to be written
        AFP2PDF_DoPGD_AddPageImage = tmpImageStreamName

    End Function

    ''' <summary>
    ''' Same contract as AddPageImage, but searches and stores only in the file array.
    ''' </summary>
    Private Function AFP2PDF_DoPGD_AddFileImage(imgBitDepth As Integer, imgWidth As Integer, imgHeight As Integer, imgPosX As Integer, imgPosY As Integer, img1bitRed As Integer, img1bitGreen As Integer, img1bitBlue As Integer, ptnFillWidth As Integer, ptnFillHeight As Integer, ByRef imgDataBytes() As Byte, imgDataByteCount As Integer, ByRef retMatchedImageName As String) As String

        Dim TmpImageName As String
        Dim tmpImageStreamName As String
        Dim tmpRetMatchedImageName As String

        'returns retMatchedImageName if an exact match
        'returns a new image name if no match, and needs to be written out

        'see if we have a complete match in the File array
        tmpImageStreamName = ""
        tmpRetMatchedImageName = AFP2PDF_DoPGD_FindMatchingFileImage(imgBitDepth, imgWidth, imgHeight, imgPosX, imgPosY, img1bitRed, img1bitGreen, img1bitBlue, ptnFillWidth, ptnFillHeight, imgDataBytes, imgDataByteCount)
        retMatchedImageName = tmpRetMatchedImageName

        'return new image name if we need to write it out
        If tmpRetMatchedImageName = "" Then
            ' Example: numPagesConverted 3 with 5 file images gives "F3*II5".
            TmpImageName = "F" & AFP2PDF_CurrFileState.numPagesConverted & "*II" & AFP2PDF_FileImageCount
            tmpImageStreamName = TmpImageName
        End If

        'store new image in array
        If retMatchedImageName = "" Then
            ReDim Preserve AFP2PDF_FileImages(0 To AFP2PDF_FileImageCount)
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).imgBitDepth = imgBitDepth
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).imgWidth = imgWidth
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).imgHeight = imgHeight
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).imgPosX = imgPosX
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).imgPosY = imgPosY
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).imgName = TmpImageName
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).img1bitRed = img1bitRed
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).img1bitGreen = img1bitGreen
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).img1bitBlue = img1bitBlue
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).ptnFillWidth = ptnFillWidth
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).ptnFillHeight = ptnFillHeight

            'store copy of data to file array
            ArrayB_GetArrayB(imgDataBytes, 0, imgDataByteCount, AFP2PDF_FileImages(AFP2PDF_FileImageCount).imgDataBytes, 0)
            AFP2PDF_FileImages(AFP2PDF_FileImageCount).imgDataLen = imgDataByteCount
            AFP2PDF_FileImageCount = AFP2PDF_FileImageCount + 1
        End If


        'return stream name if the image needs to be written
        AFP2PDF_DoPGD_AddFileImage = tmpImageStreamName

    End Function

    Private Function AFP2PDF_DoPGD_FindMatchingFileImage(imgBitDepth As Integer, imgWidth As Integer, imgHeight As Integer, imgPosX As Integer, imgPosY As Integer, img1bitRed As Integer, img1bitGreen As Integer, img1bitBlue As Integer, ptnFillWidth As Integer, ptnFillHeight As Integer, ByRef imgDataBytes() As Byte, imgDataByteCount As Integer) As String

        Dim TmpImageName As String
        Dim i As Integer
        Dim currCompr As Integer

        'returns "" if no match
        'returns name of matching file image (if one is found)

        TmpImageName = ""
        currCompr = -1
        ' Empty images and images above the size limit are never matched and are always written as
        ' new.
        If imgDataByteCount <= AFP2PDF_MaxImageComparisonSize And imgDataByteCount > 0 Then
            'image is <= MaxComparisonSize, see if we can/should de-dup it

            For i = 0 To AFP2PDF_FileImageCount - 1 Step 1
                If AFP2PDF_FileImages(i).imgDataLen = imgDataByteCount Then
                    If AFP2PDF_FileImages(i).imgWidth = imgWidth And AFP2PDF_FileImages(i).imgHeight = imgHeight And AFP2PDF_FileImages(i).imgBitDepth = imgBitDepth And AFP2PDF_FileImages(i).ptnFillWidth = ptnFillWidth And AFP2PDF_FileImages(i).ptnFillHeight = ptnFillHeight Then
                        ' And binds tighter than Or here, so position must match only for patterns
                        ' (ptnFillWidth > 0); a plain image with equal data matches at any
                        ' position.
                        If (ptnFillWidth < 1 Or ptnFillWidth > 0 And AFP2PDF_FileImages(i).imgPosX = imgPosX And AFP2PDF_FileImages(i).imgPosY = imgPosY) Then
                            'we have matched size, position and pattern dims (before we compare data)
                            currCompr = ArrayB_Compare(AFP2PDF_FileImages(i).imgDataBytes, imgDataBytes, imgDataByteCount, True)
                            If currCompr = -1 Then
                                'we have match, stop looking
                                TmpImageName = AFP2PDF_FileImages(i).imgName
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next i
        End If

        'return image name
        AFP2PDF_DoPGD_FindMatchingFileImage = TmpImageName

    End Function

    Private Function AFP2PDF_DoPGD_FindMatchingPageImage(imgBitDepth As Integer, imgWidth As Integer, imgHeight As Integer, imgPosX As Integer, imgPosY As Integer, img1bitRed As Integer, img1bitGreen As Integer, img1bitBlue As Integer, ptnFillWidth As Integer, ptnFillHeight As Integer, ByRef imgDataBytes() As Byte, imgDataByteCount As Integer) As String

        Dim TmpImageName As String
        Dim i As Integer
        Dim currCompr As Integer

        'returns "" if no match
        'returns name of matching page image (if one is found)

        TmpImageName = ""
        currCompr = -1
        If imgDataByteCount <= AFP2PDF_MaxImageComparisonSize And imgDataByteCount > 0 Then
            'image is <= MaxComparisonSize, see if we can/should de-dup it

            For i = 0 To AFP2PDF_PageImageCount - 1 Step 1
                If AFP2PDF_PageImages(i).imgDataLen = imgDataByteCount Then
                    If AFP2PDF_PageImages(i).imgWidth = imgWidth And AFP2PDF_PageImages(i).imgHeight = imgHeight And AFP2PDF_PageImages(i).imgBitDepth = imgBitDepth And AFP2PDF_PageImages(i).ptnFillWidth = ptnFillWidth And AFP2PDF_PageImages(i).ptnFillHeight = ptnFillHeight Then
                        ' Same rule as the file search: position counts only when ptnFillWidth >
                        ' 0, because And is evaluated before Or.
                        If (ptnFillWidth < 1 Or ptnFillWidth > 0 And AFP2PDF_PageImages(i).imgPosX = imgPosX And AFP2PDF_PageImages(i).imgPosY = imgPosY) Then
                            'we have matched size, position and pattern dims (before we compare data)
                            currCompr = ArrayB_Compare(AFP2PDF_PageImages(i).imgDataBytes, imgDataBytes, imgDataByteCount, True)
                            If currCompr = -1 Then
                                'we have match, stop looking
                                TmpImageName = AFP2PDF_PageImages(i).imgName
                                Exit For
                            End If
                        End If
                    End If
                End If
            Next i
        End If

        'return image name
        AFP2PDF_DoPGD_FindMatchingPageImage = TmpImageName

    End Function

    Private Sub AFP2PDF_DoResources_AlphaSortFontArrays(ByRef afpFontNames() As String, ByRef pdfFontFileNames() As String, ByRef pdfFontSizes() As Single, afpFontCount As Integer)

        Dim i As Integer
        Dim pos As Integer
        Dim Cnt1 As Integer
        Dim Arr() As String

        'alpha sort font data
        If afpFontCount = 0 Then Exit Sub
        ' Arr already spans the final count, so AddItem never takes its empty-array branch; Cnt1
        ' counts the slots filled.
        ReDim Arr(0 To afpFontCount - 1)
        For i = 0 To afpFontCount - 1
            ' Each entry holds file name, size and AFP name, each followed by a tab; the trailing
            ' tab lets the last field be split out like the others.
            ArraySsorted_AddItem(Arr, Cnt1, pdfFontFileNames(i) & vbTab & pdfFontSizes(i) & vbTab & afpFontNames(i) & vbTab, False)
        Next i
        ' Sorted entries are written back over all three arrays, so row i stays matched across
        ' them.
        For i = 0 To afpFontCount - 1
            pos = InStr(1, Arr(i), vbTab) : pdfFontFileNames(i) = Left(Arr(i), pos - 1) : Arr(i) = Mid(Arr(i), pos + 1)
            pos = InStr(1, Arr(i), vbTab) : pdfFontSizes(i) = Val(Left(Arr(i), pos - 1)) : Arr(i) = Mid(Arr(i), pos + 1)
            pos = InStr(1, Arr(i), vbTab) : afpFontNames(i) = Left(Arr(i), pos - 1) : Arr(i) = Mid(Arr(i), pos + 1)
        Next i

    End Sub

    Private Function AFP2PDF_DoAllRes_GetFont_PDF_Type3FromAFPfont(ByRef inpAFPfont As AFPfont, pdfFontID As String, ByRef retPDFfont As PDFfont) As Boolean

        Dim AFPfileNum As Integer

        Dim currCharVal As Integer
        Dim currAFPchar As AFPchar
        Dim charData1 As String

        Dim i As Integer
        Dim maxWidth As Integer

        'open AFP font resource file and make sure it exists
        If inpAFPfont.CS_FileName <> AFP2PDF_CurrFileState.afpFileName Then
            ' The handler is set only when the font lives in its own file, and stays on for the
            ' rest of the function; for fonts inside the AFP file, errors go to the caller.
            On Error GoTo ERR_HANDLER
            FileNum_OpenBINARY_ReadOnly(inpAFPfont.CS_FileName, AFPfileNum)
        Else
            ' The main AFP file is shared with the caller, so both close paths check the file name
            ' first and leave it open.
            AFPfileNum = AFP2PDF_CurrFileState.afpFileNumber
        End If

        AFP2PDF_DoAllRes_GetFont_PDF_Empty(retPDFfont, inpAFPfont.HighestCharVal)

        'see if we need raw widths
        Dim Raw As Boolean = False

        ' dpiX = 0 switches to raw widths, which also keeps the scaling below from dividing by
        ' zero.
        If inpAFPfont.dpiX = 0 Then
            Raw = True
        End If

        'first get width so we know how wide the size of our image is
        Dim intWidths(0 To inpAFPfont.HighestCharVal) As Integer
        Dim fontMaxWidth As Integer 'width to nominal to make square matrix

        If Raw = True Then
            For i = 0 To inpAFPfont.HighestCharVal
                ' Multiplying by 72 / 72 leaves the width unchanged; raw widths are used as given.
                retPDFfont.CharWidths(i) = inpAFPfont.CharWidths(i) * 72 / 72
                intWidths(i) = retPDFfont.CharWidths(i)
                If retPDFfont.CharWidths(i) > fontMaxWidth Then
                    fontMaxWidth = retPDFfont.CharWidths(i)
                End If
            Next i
        Else
            ' In this branch fontMaxWidth is the largest unscaled width, in the same units as the
            ' dpiX passed to BeginType3Font.
            For i = 0 To inpAFPfont.HighestCharVal
                If inpAFPfont.CharWidths(i) > fontMaxWidth Then
                    fontMaxWidth = inpAFPfont.CharWidths(i)
                End If
                ' Widths go from font units to points, e.g. 30 at dpiX 240 gives 30 * 72 / 240 =
                ' 9.
                retPDFfont.CharWidths(i) = inpAFPfont.CharWidths(i) * 72 / inpAFPfont.dpiX
            Next i
        End If

        retPDFfont.fntFileLen = AFP2PDF_CurrFileState.afpFileSize
        retPDFfont.fntFileName = AFP2PDF_CurrFileState.afpFileName
        retPDFfont.fntFontName = pdfFontID & ""
        retPDFfont.fntOffset = 1
        retPDFfont.lastCharVal = inpAFPfont.HighestCharVal
        ' Example: dpiX 240 gives 240 / 72, about 3.33; raw fonts use NominalVSize instead.
        retPDFfont.fntPointSize = inpAFPfont.dpiX / 72
        If Raw = True Then
            retPDFfont.fntPointSize = inpAFPfont.NominalVSize
        End If

        'now that new file is open, output comment and new print commands
        Dim ok As Boolean

        ok = modPDF.PDFwrite_AddComment("", inpAFPfont.fntFontName, AFP2PDF_CurrFileState.pdfFileNumber)

        'print Type3 fontBegin
        If Raw = True Then
            ' Raw fonts pass 72 for both resolutions, matching the unscaled widths set above.
            ok = modPDF.PDFwrite_AddRes_BeginType3Font("", pdfFontID, 0, inpAFPfont.HighestCharVal, inpAFPfont.CharWidths, 72, 72, fontMaxWidth, inpAFPfont.maxHeight, inpAFPfont.fntFontName, AFP2PDF_CurrFileState.pdfFileNumber)
        Else
            ok = modPDF.PDFwrite_AddRes_BeginType3Font("", pdfFontID, 0, inpAFPfont.HighestCharVal, inpAFPfont.CharWidths, inpAFPfont.dpiX, inpAFPfont.dpiY, fontMaxWidth, inpAFPfont.maxHeight, inpAFPfont.fntFontName, AFP2PDF_CurrFileState.pdfFileNumber)
        End If

        'fixes issue with dropped chars. On drop char, uses default char
        'read char data into charData1
        For i = 0 To inpAFPfont.HighestCharVal
            ' An invalid code gets the default character's raster but keeps slot i, so its width
            ' still comes from CharWidths(i).
            If inpAFPfont.CharIsValid(i) = False Then
                'char map is incorrect, we must assume all defaults are blank
                currCharVal = inpAFPfont.SpaceCharVal
                currCharVal = inpAFPfont.DefaultCharVal
                currAFPchar = inpAFPfont.Chars(currCharVal)
                charData1 = AFP2PDF_DoAllRes_GetFont_PDF_Type3FromAFPfont_GetCharData(inpAFPfont, currAFPchar, currCharVal, AFPfileNum)
            Else
                currAFPchar = inpAFPfont.Chars(i)
                charData1 = AFP2PDF_DoAllRes_GetFont_PDF_Type3FromAFPfont_GetCharData(inpAFPfont, currAFPchar, i, AFPfileNum)
            End If
            If currAFPchar.NumCols = 0 Then 'space char
            End If

            ok = modPDF.PDFwrite_AddRes_Type3char_RasterString_1bit("", i, currAFPchar.NumCols, currAFPchar.NumRows, inpAFPfont.dpiX, inpAFPfont.dpiY, charData1, inpAFPfont.CharWidths(i), currAFPchar.BLoffset, currAFPchar.aSpace, AFP2PDF_CurrFileState.pdfFileNumber)

            ok = ok

        Next i


        'close AFP font resource file
        If inpAFPfont.CS_FileName <> AFP2PDF_CurrFileState.afpFileName Then
            FileNum_Close(AFPfileNum)
        End If

        ' The font is ended only after all slots, 0 through HighestCharVal, were written.
        ok = modPDF.PDFwrite_AddRes_EndType3Font("", 0, inpAFPfont.HighestCharVal, AFP2PDF_CurrFileState.pdfFileNumber)

        AFP2PDF_DoAllRes_GetFont_PDF_Type3FromAFPfont = ok
        Exit Function

ERR_HANDLER:
        If inpAFPfont.CS_FileName <> AFP2PDF_CurrFileState.afpFileName Then
            FileNum_Close(AFPfileNum)
        End If
        AFP2PDF_DoAllRes_GetFont_PDF_Type3FromAFPfont = False

    End Function

    Private Function AFP2PDF_DoAllRes_GetFont_PDF_Type3FromAFPfont_GetCharData(ByRef currAFPfont As AFPfont, ByRef currAFPchar As AFPchar, CurrCharVal As Integer, currAFPfontFNum As Integer) As String

        'NOTE: raw X3A88C data. (but with the WI lengths removed)
        '      if the WI's are not stripped, then many invalid patterns
        '      appear on the output.

        Dim ret As String

        Dim bytesPerRow As Integer

        Dim TmpLen As Integer

        ' No offset, rows or columns gives an empty glyph.
        If currAFPchar.Offset = 0 Or currAFPchar.NumRows = 0 Or currAFPchar.NumCols = 0 Then
            Return ""
        End If

        'bytesPerRow
        bytesPerRow = currAFPchar.NumCols
        ' Rows are padded to whole bytes: 13 columns round up to 16 bits, giving 2 bytes per row;
        ' with 20 rows that is 40 bytes before the slack.
        If bytesPerRow Mod 8 <> 0 Then bytesPerRow = bytesPerRow + (8 - bytesPerRow Mod 8)
        bytesPerRow = bytesPerRow \ 8
        TmpLen = bytesPerRow * currAFPchar.NumRows
        ' The 120 extra bytes are read so that bytes removed by the stripping loop are made up
        ' from what follows.
        TmpLen = TmpLen + 120


        'raw char pattern data
        Dim pos As Integer
        Dim tmpRetCD As String
        ' The space character always gets empty data, even if it has a raster.
        If (currAFPchar.Offset < 1) Or (CurrCharVal = currAFPfont.SpaceCharVal) Then
            Return ""
        Else
            'now that each row is "CR LF" terminated, we have to remove these special delim for each row
            'before we strip off the 1st two bytes.
            'This is done to allow  resources to be visually edited by hand using a text editor.
            tmpRetCD = New String(Chr(0), TmpLen)
            FileNum_Binary_GetString(currAFPfontFNum, currAFPchar.Offset, -1, tmpRetCD)

            'strip out crlf row breaks
            Do
                ' Each hit of this three-byte marker removes nine bytes, from three before it to
                ' three after it, plus a CRLF ending right before them, so only raster bytes
                ' remain.
                pos = InStr(tmpRetCD, Chr(211) & Chr(238) & Chr(137))
                If pos < 1 Then Exit Do
                If (pos < 4) Then tmpRetCD = Mid(tmpRetCD, pos + 6)
                If (pos >= 4 And pos < 6) Then tmpRetCD = Left(tmpRetCD, pos - 4) & Mid(tmpRetCD, pos + 6)
                If ((pos >= 6)) Then
                    Dim pos2 As Integer
                    ' pos2 = pos - 5 means a CRLF sits directly before the three bytes ahead of
                    ' the marker, so it is cut along with them.
                    pos2 = InStrRev(tmpRetCD, vbCrLf, pos - 3)
                    If pos2 = pos - 5 Then
                        ' A CRLF at the very start leaves nothing to keep in front, so the text
                        ' resumes after the removed bytes.
                        If pos2 < 2 Then
                            tmpRetCD = Mid(tmpRetCD, pos + 6)
                        Else
                            tmpRetCD = Left(tmpRetCD, pos2 - 1) & Mid(tmpRetCD, pos + 6)
                        End If
                    Else
                        tmpRetCD = Left(tmpRetCD, pos - 4) & Mid(tmpRetCD, pos + 6)
                    End If
                End If
            Loop Until pos = 0

            ' Recomputed without the slack, so the result is exactly bytesPerRow * NumRows.
            bytesPerRow = currAFPchar.NumCols
            If bytesPerRow Mod 8 <> 0 Then bytesPerRow = bytesPerRow + (8 - bytesPerRow Mod 8)
            bytesPerRow = bytesPerRow \ 8
            TmpLen = bytesPerRow * currAFPchar.NumRows

            ' Short data is padded with zero bytes so the glyph always has every row; extra bytes
            ' from the slack are cut by Left.
            If Len(tmpRetCD) < TmpLen Then
                tmpRetCD = tmpRetCD & New String(Chr(0), TmpLen - Len(tmpRetCD))
            End If

            ret = Left(tmpRetCD, TmpLen)
            Return ret
        End If

    End Function

    Private Sub AFP2PDF_SplitCodedFontString(inpString As String, ByRef retCodedFont As String, ByRef retCodePage As String, ByRef retCharSet As String)

        Dim AltPos As Integer

        'parse codedFONT string into codedFONT, codePAGE, charSET
        AltPos = InStr(1, inpString, ":")
        If AltPos < 2 Then
            retCodedFont = inpString
            retCodePage = ""
            retCharSet = ""
        Else
            retCodedFont = ""
            retCodePage = Left(inpString, AltPos - 1)
            retCharSet = Mid(inpString, AltPos + 1)
        End If

    End Sub

    Private Function ArraySsorted_AddItem(ByRef dstArray() As String, ByRef dstItemCount As Integer, strItemToAdd As String, NoDupesAllowed As Boolean) As Integer

        Dim newItemPos As Integer
        Dim arrayMaxSubscript As Integer

        ' An empty string is not added, and the call returns 0.
        If Len(strItemToAdd) = 0 Then Exit Function
        Dim lTemp As Integer = -1
        ' UBound throws on an unset array; the error is ignored so lTemp stays -1 and the array
        ' counts as empty.
        On Error Resume Next
        lTemp = UBound(dstArray)
        On Error GoTo 0
        arrayMaxSubscript = lTemp
        If arrayMaxSubscript = -1 Then
            ReDim dstArray(0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            ArraySsorted_AddItem = 0
            Exit Function
        End If
        newItemPos = ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)
        If NoDupesAllowed = True Then
            ' With NoDupesAllowed, an exact case-sensitive match at the insert position returns -1
            ' and leaves the array unchanged.
            If newItemPos <= arrayMaxSubscript And newItemPos >= 0 Then
                If StrComp(dstArray(newItemPos), strItemToAdd, CompareMethod.Binary) = 0 Then
                    ArraySsorted_AddItem = -1
                    Exit Function
                End If
            End If
        End If
        ArrayS_ShiftItemsRight(dstArray, newItemPos)
        dstArray(newItemPos) = strItemToAdd
        dstItemCount = dstItemCount + 1
        ArraySsorted_AddItem = newItemPos

    End Function

    Private Function ArraySsorted_FindItem(ByRef strArray() As String, strArrayItemCount As Integer, strToFind As String, Optional ByVal compMethod As Microsoft.VisualBasic.CompareMethod = Microsoft.VisualBasic.CompareMethod.Binary) As Integer

        Dim arrayMinSubscript, itemPos, arrayMaxSubscript As Integer

        arrayMinSubscript = 0
        arrayMaxSubscript = -1

        ' An unset array keeps 0 and -1 here, which returns -1 below.
        On Error Resume Next
        arrayMinSubscript = LBound(strArray)
        arrayMaxSubscript = UBound(strArray)
        On Error GoTo 0

        If arrayMaxSubscript < arrayMinSubscript Then
            ArraySsorted_FindItem = -1
            Exit Function
        End If

        itemPos = ArraySsorted_FindItemPos(strArray, strArrayItemCount, strToFind)
        ' Positions outside the used slots, LBound to LBound + count - 1, mean not found.
        If itemPos < arrayMinSubscript Or itemPos > strArrayItemCount + arrayMinSubscript - 1 Then
            ArraySsorted_FindItem = -1
        Else
            ' compMethod applies only to this final check; the position comes from FindItemPos
            ' regardless.
            If StrComp(strArray(itemPos), strToFind, compMethod) = 0 Then
                ArraySsorted_FindItem = itemPos
            Else
                ArraySsorted_FindItem = -1
            End If
        End If

    End Function

End Class
