Module modConvert_DMF2PDF

    ''' <summary>
    ''' One PDF writer instance is shared by every conversion in this module.
    ''' </summary>
    Dim modPDF As New clsPDF

    Private Structure DMF2PDF_FontInfo
        Dim dmfFontIndex As Integer
        Dim pdfFontID As String
        Dim charWidths_FU() As Integer
        Dim charWidths_Count As Integer
        Dim charFirst As Integer
        Dim charLast As Integer
        Dim fntFontName As String
        Dim fntFileName As String
    End Structure
    ''' <summary>
    ''' Each array starts with a single slot. The matching count holds how many entries are valid.
    ''' </summary>
    Private DMF2PDF_PDFfonts(0) As DMF2PDF_FontInfo
    Private DMF2PDF_PDFfontCount As Integer = 0

    Private Structure DMF2PDF_ImageInfo
        Dim dmfImageIndex As Integer
        Dim pdfImageID As String
        Dim imgWidth As Integer
        Dim imgHeight As Integer
        Dim imgDPIx As Integer
        Dim imgDPIy As Integer
        Dim imgBPP As Integer
        Dim imgBPC As Integer
        Dim imgFileName As String
    End Structure
    Private DMF2PDF_Images(0) As DMF2PDF_ImageInfo
    Private DMF2PDF_ImageCount As Integer = 0

    Public Function DMF2PDF_ConvertFile(ByVal dmfFileName As String, ByVal pdfFileName As String, ByVal pdfFontResourcesPath As String, ByVal imageResourcesPath As String) As Boolean
        Dim rtnVal As Boolean = True
        Dim rtn As Boolean

        Dim dmfFontsFileName As String = ""
        Dim dmfFonts() As String = New String(0) {}
        Dim dmfFontsCount As Integer = 0

        Dim dmfImagesFileName As String = ""
        Dim dmfImages() As String = New String(0) {}
        Dim dmfImagesCount As Integer = 0

        ' The last four characters, normally the extension, are dropped. For example,
        ' "C:\job\ABC.DMF" gives "C:\job\ABC_Fonts.LST" and "C:\job\ABC_Graphics.LST".
        dmfFontsFileName = Left(dmfFileName, Len(dmfFileName) - 4) & "_Fonts.LST"
        dmfImagesFileName = Left(dmfFileName, Len(dmfFileName) - 4) & "_Graphics.LST"

        'Read fonts and image resources from the appropriate lists and build a list of font file names
        'and a list of associated objects in the DMF file.
        DMFfile_ReadListFile(dmfFontsFileName, dmfFonts, dmfFontsCount)
        DMFfile_ReadListFile(dmfImagesFileName, dmfImages, dmfImagesCount)

        'create the new PDF file
        FileAPI_DeleteFile(pdfFileName)
        rtn = modPDF.PDFwrite_CreateFile(pdfFileName, "1.2", 0)
        If Not rtn Then Return False

        'open the new PDF file
        Dim pdfFNum As Long
        rtn = FileNum_OpenBINARY(pdfFileName, pdfFNum)
        If Not rtn Then Return False

        'write the fonts and image resources to the PDF file
        DMF2PDF_LoadResources(pdfFileName, pdfFNum, dmfFonts, dmfFontsCount, pdfFontResourcesPath, dmfImages, dmfImagesCount, imageResourcesPath)

        'open the DMF file
        Dim dmfFNum As Long
        rtn = FileNum_OpenBINARY(dmfFileName, dmfFNum)
        If Not rtn Then
            FileNum_Close(pdfFNum)
            Return False
        End If
        Dim dmfFileSize As Long = FileNum_GetFileSize(dmfFNum)

        'read the DMF header info
        Dim dmfPageCount As Integer
        Dim dmfPageOffset() As Long = New Long(0) {}
        Dim dmfTypeB_Count As Integer
        Dim dmfTypeB_Index() As Integer = New Integer(0) {}

        Dim pageWidth_Inches As Double = 8.5
        Dim pageHeight_Inches As Double = 11

        rtn = DMFfile_ReadHeaderInfo(dmfFileName, dmfTypeB_Count, dmfPageOffset, dmfTypeB_Index, dmfPageCount, dmfFNum)

        Dim pg As Integer
        Dim nextPageStartOffset As Long
        For pg = 0 To (dmfPageCount - 1)
            ' Page size is fixed at 8.5 x 11 inches, converted at 72 points per inch: 8.5 * 72 =
            ' 612 wide and 11 * 72 = 792 high.
            rtn = modPDF.PDFwrite_BeginPage(pdfFileName, CInt(pageWidth_Inches * 72), CInt(pageHeight_Inches * 72), pdfFNum, False)

            ' The last page runs to the final byte of the file. Every other page stops just
            ' before the offset where the next page begins.
            If pg = (dmfPageCount - 1) Then
                nextPageStartOffset = dmfFileSize - 1
            Else
                nextPageStartOffset = dmfPageOffset(pg + 1) - 1
            End If

            DMF2PDF_ConvertPage(dmfFileName, dmfFNum, pdfFNum, dmfPageOffset(pg), nextPageStartOffset)

            rtn = modPDF.PDFwrite_EndPage(pdfFileName, pdfFNum, Nothing)
        Next pg

        'close the DMF file
        FileNum_Close(dmfFNum)

        'close the PDF file
        modPDF.PDFwrite_CloseFile(pdfFileName, pdfFNum, True, "", False, "", Nothing)
        FileNum_Close(pdfFNum)

        Return rtnVal
    End Function

    Private Function DMF2PDF_LoadResources(ByVal pdfFileName As String, ByVal pdfFNum As Long, _
                                           ByRef dmfFontsArray() As String, _
                                           ByVal dmfFontsCount As Integer, _
                                           ByVal pdfFontResourcesPath As String, _
                                           ByRef dmfGraphicsArray() As String, _
                                           ByVal dmfGraphicsCount As Integer, _
                                           ByVal imageResourcesPath As String) As Boolean
        Dim rtnVal As Boolean
        Dim sortedList() As String
        Dim tmpString As String
        Dim foundString As String
        Dim searchPath As String

        'The fonts are referenced in the DMF file by unique font ID strings.  These
        '  unique font ID's can then be looked up in a ASCII list file that identifies
        '  for each font ID, the associated generic font classification.  This ASCII file
        '  name will usually end in "_Fonts.LST".  Each generic font classification string
        '  then has a PDF font file associated with it, named after the font ID with its
        '  fifth and sixth characters replaced by underscores and ending in ".PDF".

        'First, the contents of every PDF font within a font ID list read from an input DMF file is
        '  copied into the output PDF file that will be compatible with the original input DMF file.
        '  In addition, associated information about the font is extracted from each newly loaded
        '  PDF font and stored.
        Dim arraySlot As Integer
        Dim lastFontID As String
        ' With a count of zero this makes an empty array, so the loop below does not run and no
        ' fonts are added.
        ReDim sortedList(dmfFontsCount - 1)
        Array.Copy(dmfFontsArray, sortedList, dmfFontsCount)
        ' Sorting puts equal IDs next to each other, so comparing against lastFontID is enough to
        ' load each font file only once.
        Array.Sort(sortedList)

        ReDim DMF2PDF_PDFfonts(0)
        DMF2PDF_PDFfontCount = 0
        lastFontID = ""

        For arraySlot = 0 To (dmfFontsCount - 1)
            sortedList(arraySlot) = UCase(Trim(sortedList(arraySlot)))

            ' The font file name is the ID's first four characters, then "__", then everything
            ' from the seventh character on. For example, "ABCDEFGH" becomes "ABCD__GH" and is
            ' looked up as "ABCD__GH.PDF". IDs that differ only in characters five and six map to
            ' the same file.
            tmpString = Left(sortedList(arraySlot), 4) & "__" & Mid(sortedList(arraySlot), 7)
            ' Blank entries are skipped before lastFontID is updated, so a blank line between two
            ' equal IDs does not cause a second load.
            If sortedList(arraySlot) = "" Then GoTo Continue_arraySlot

            If tmpString <> lastFontID Then
                foundString = Dir_FindFirstFile(pdfFontResourcesPath, tmpString & ".PDF")
                If foundString <> "" Then
                    searchPath = pdfFontResourcesPath
                    ' Ensures exactly one separator before the found name. For example, "C:\Fonts"
                    ' becomes "C:\Fonts\ABCD__GH.PDF".
                    If Right(searchPath, 1) <> "\" Then searchPath = searchPath & "\"
                    searchPath = searchPath & foundString

                    Dim fntOffset As Long
                    fntOffset = modPDF.PDFread_GetFirstUsefulFontOffset(searchPath, 10, -1)

                    ' The resource name comes from the running count, which only grows when a file
                    ' is found. That keeps the IDs consecutive (F0, F1, ...) and equal to each
                    ' entry's index in DMF2PDF_PDFfonts.
                    modPDF.PDFwrite_AddRes_FontFromPDFfile(pdfFileName, searchPath, fntOffset, "F" & DMF2PDF_PDFfontCount, pdfFNum, -1)

                    ReDim Preserve DMF2PDF_PDFfonts(DMF2PDF_PDFfontCount)
                    DMF2PDF_PDFfonts(DMF2PDF_PDFfontCount).fntFileName = searchPath
                    DMF2PDF_PDFfonts(DMF2PDF_PDFfontCount).fntFontName = tmpString
                    DMF2PDF_PDFfonts(DMF2PDF_PDFfontCount).pdfFontID = "F" & DMF2PDF_PDFfontCount
                    ' This is the position in the sorted copy, not in the caller's dmfFontsArray.
                    DMF2PDF_PDFfonts(DMF2PDF_PDFfontCount).dmfFontIndex = arraySlot
                    modPDF.PDFread_GetFontInfo_TrueTypeCharWidths_FontUnits(searchPath, fntOffset, DMF2PDF_PDFfonts(DMF2PDF_PDFfontCount).charWidths_FU, DMF2PDF_PDFfonts(DMF2PDF_PDFfontCount).charFirst, DMF2PDF_PDFfonts(DMF2PDF_PDFfontCount).charLast, -1)
                    DMF2PDF_PDFfontCount = DMF2PDF_PDFfontCount + 1
                End If
            End If
            lastFontID = tmpString
Continue_arraySlot:
        Next arraySlot

        'Second, the image resource name in the file is extracted and processed for every
        '  image within an image name list read from an input DMF file.  The image header
        '  info is obtained and stored in an array.
        ReDim sortedList(dmfGraphicsCount - 1)
        Array.Copy(dmfGraphicsArray, sortedList, dmfGraphicsCount)
        Array.Sort(sortedList)

        ' Reset so the first image name is never compared with the last font name.
        lastFontID = ""
        ReDim DMF2PDF_Images(0)
        DMF2PDF_ImageCount = 0

        Dim imgWidth As Integer
        Dim imgHeight As Integer
        Dim imgDPIx As Integer
        Dim imgDPIy As Integer
        Dim imgBPP As Integer
        Dim imgBPC As Integer
        For arraySlot = 0 To (dmfGraphicsCount - 1)
            sortedList(arraySlot) = UCase(Trim(sortedList(arraySlot)))

            tmpString = sortedList(arraySlot)
            If sortedList(arraySlot) = "" Then GoTo Continue_graphicSlot

            If tmpString <> lastFontID Then

                foundString = Dir_FindFirstFile(imageResourcesPath, tmpString & ".JPG")
                If foundString <> "" Then
                    searchPath = imageResourcesPath
                    If Right(searchPath, 1) <> "\" Then searchPath = searchPath & "\"
                    searchPath = searchPath & foundString

                    ' The width, height and bit depths read from the JPEG header are passed
                    ' straight into the image resource, so they must be read first.
                    JPGread_GetImageInfo(searchPath, imgWidth, imgHeight, imgDPIx, imgDPIy, imgBPP, imgBPC, 0, False, False, 1, -1)

                    ' Image resources are named "I" plus the running count, in the same way fonts
                    ' use "F".
                    modPDF.PDFwrite_AddRes_Jpeg(pdfFileName, searchPath, imgWidth, imgHeight, imgBPC, imgBPP, "I" & DMF2PDF_ImageCount, pdfFNum, -1)

                    ReDim Preserve DMF2PDF_Images(DMF2PDF_ImageCount)
                    DMF2PDF_Images(DMF2PDF_ImageCount).imgFileName = searchPath
                    DMF2PDF_Images(DMF2PDF_ImageCount).imgBPC = imgBPC
                    DMF2PDF_Images(DMF2PDF_ImageCount).imgBPP = imgBPP
                    DMF2PDF_Images(DMF2PDF_ImageCount).imgDPIx = imgDPIx
                    DMF2PDF_Images(DMF2PDF_ImageCount).imgDPIy = imgDPIy
                    DMF2PDF_Images(DMF2PDF_ImageCount).imgHeight = imgHeight
                    DMF2PDF_Images(DMF2PDF_ImageCount).imgWidth = imgWidth
                    DMF2PDF_Images(DMF2PDF_ImageCount).pdfImageID = "I" & DMF2PDF_ImageCount
                    DMF2PDF_Images(DMF2PDF_ImageCount).dmfImageIndex = arraySlot
                    DMF2PDF_ImageCount = DMF2PDF_ImageCount + 1
                End If
            End If
            lastFontID = tmpString
Continue_graphicSlot:
        Next arraySlot

        Return rtnVal
    End Function

    Private Sub DMF2PDF_ConvertPage(ByVal dmfFileName As String, _
                                    ByVal dmfFNum As Long, _
                                    ByVal pdfFNum As Long, _
                                    ByVal dmfPageOffset As Long, _
                                    ByVal stopOffset As Long)

        ' Frames are converted in their own pass first. The loop below then skips every command
        ' between a misc type 9 and a misc type 10.
        DMF2PDF_ConvertPage_Frames(dmfFileName, dmfFNum, pdfFNum, dmfPageOffset, stopOffset)

        'Read DMF commands outside of frames and convert them into PDF commands.
        Dim cmdLen As Integer
        Dim cmdHex As Integer
        Dim cmd(0) As Byte
        Dim cmdValidLen As Integer = 0
        Dim cmdOffset As Long = dmfPageOffset

        '
        Dim dmfLayoutX As Double = 0
        Dim dmfLayoutY As Double = 0
        Dim dmfBaseLine As Integer = 0
        Dim dmfResourceName As String = ""
        Dim dmfMiscType As Integer = 0
        Dim dmfCharStart As Double = 0
        Dim dmfLineOffset As Double = 0
        Dim dmfFontID As String = ""
        Dim dmfTextColor As String = ""
        Dim dmfCharSet As Double = 0
        Dim dmfSpaceJustification As Double = 0
        Dim dmfSpaceJustifyStart As Integer = 0
        Dim curCmd_TextData As String = ""
        Dim dmfSpaceIncrement As Double = 0
        Dim dmfWordSpacing As Double = 0
        Dim insideFrame As Boolean = False

        ' stopOffset is an inclusive bound. Progress depends on DMFfile_ReadCommand returning a
        ' positive cmdLen for each command.
        While cmdOffset <= stopOffset
            'read a DMF command
            DMFfile_ReadCommand(dmfFileName, cmdOffset, cmdLen, cmdHex, cmd, cmdValidLen, dmfFNum)

            'skip the commands of a frame (misc type 9 starts it, misc type 10 ends it)
            If cmdHex = &H13 Then
                DMF_ReadCmd_Misc_GetMiscType(cmd, cmdValidLen, dmfMiscType)
                If dmfMiscType = 9 Then insideFrame = True
                If dmfMiscType = 10 Then insideFrame = False
            End If

            'process a DMF cmd
            If Not insideFrame Then
                Select Case cmdHex
                    Case &HC  '12
                        DMF_ReadCmd_SetFont(cmd, cmdValidLen, dmfFontID)

                    Case &H1  '01
                        DMF_ReadCmd_SetXY(cmd, cmdValidLen, dmfLayoutX, dmfLayoutY, dmfBaseLine)
                        ' Each new position also resets where the current character run starts.
                        dmfCharStart = dmfLayoutX
                        dmfLineOffset = dmfLineOffset + dmfWordSpacing

                    Case &H2, &H5  '02, 05
                        DMF_ReadCmd_SetText(cmd, cmdValidLen, curCmd_TextData)

                    Case &H3, &H4  '03, 04
                        DMF_ReadCmd_RepJustify(cmd, cmdValidLen, dmfResourceName)
                        DMF_ReadTextStartCodes(dmfResourceName, dmfTextColor, dmfCharSet, dmfSpaceJustification, dmfSpaceJustifyStart, curCmd_TextData, dmfSpaceIncrement)
                        dmfWordSpacing = dmfSpaceIncrement

                    Case &H6  '06
                        Dim dirCode As Integer = 0
                        Dim length As Double = 0
                        DMF_ReadCmd_WordWrap(cmd, cmdValidLen, dirCode, length, dmfResourceName)
                        DMF_ReadTextStartCodes(dmfResourceName, dmfTextColor, dmfCharSet, dmfSpaceJustification, dmfSpaceJustifyStart, curCmd_TextData, dmfSpaceIncrement)
                        dmfWordSpacing = dmfSpaceIncrement
                End Select
            End If

            'get the next cmd
            cmdOffset = cmdOffset + cmdLen
        End While
    End Sub
    Private Sub DMF2PDF_ConvertPage_Frames(ByVal dmfFileName As String, _
                                           ByVal dmfFNum As Long, _
                                           ByVal pdfFNum As Long, _
                                           ByVal dmfPageOffset As Long, _
                                           ByVal stopOffset As Long)

        'Read DMF commands and convert them into PDF commands.
        Dim cmdLen As Integer
        Dim cmdHex As Integer
        Dim cmd(0) As Byte
        Dim cmdValidLen As Integer = 0
        Dim cmdOffset As Long = dmfPageOffset

        'Get offsets where each frame starts or ends.
        Dim frameOffsets() As Long = New Long(0) {}
        Dim cntFrameOffsets As Integer = 0
        DMFfile_GetFrameOffsetArray(dmfFileName, dmfPageOffset, stopOffset, frameOffsets, cntFrameOffsets, dmfFNum)

        '
        Dim dmfLayoutX As Double = 0
        Dim dmfLayoutY As Double = 0
        Dim dmfBaseLine As Integer = 0
        Dim dmfResourceName As String = ""
        Dim dmfMiscType As Integer = 0
        Dim dmfCharStart As Double = 0
        Dim dmfLineOffset As Double = 0
        Dim dmfFontID As String = ""
        Dim dmfTextColor As String = ""
        Dim dmfCharSet As Double = 0
        Dim dmfSpaceJustification As Double = 0
        Dim dmfSpaceJustifyStart As Integer = 0
        Dim curCmd_TextData As String = ""
        Dim dmfSpaceIncrement As Double = 0
        Dim dmfWordSpacing As Double = 0

        'Process each frame, if any exist.
        Dim frame As Integer
        ' Each frame is scanned from its own start offset until a misc type 10 command or
        ' stopOffset. Font and position state declared above carries over from one frame to the
        ' next.
        For frame = 0 To (cntFrameOffsets - 1)
            cmdOffset = frameOffsets(frame)
            While cmdOffset <= stopOffset
                'read a DMF command
                DMFfile_ReadCommand(dmfFileName, cmdOffset, cmdLen, cmdHex, cmd, cmdValidLen, dmfFNum)

                'process a DMF cmd
                Select Case cmdHex
                    Case &HC  '12
                        DMF_ReadCmd_SetFont(cmd, cmdValidLen, dmfFontID)

                    Case &H1  '01
                        DMF_ReadCmd_SetXY(cmd, cmdValidLen, dmfLayoutX, dmfLayoutY, dmfBaseLine)
                        dmfCharStart = dmfLayoutX
                        dmfLineOffset = dmfLineOffset + dmfWordSpacing

                    Case &H2, &H5  '02, 05
                        DMF_ReadCmd_SetText(cmd, cmdValidLen, curCmd_TextData)

                    Case &H3, &H4  '03, 04
                        DMF_ReadCmd_RepJustify(cmd, cmdValidLen, dmfResourceName)
                        DMF_ReadTextStartCodes(dmfResourceName, dmfTextColor, dmfCharSet, dmfSpaceJustification, dmfSpaceJustifyStart, curCmd_TextData, dmfSpaceIncrement)
                        dmfWordSpacing = dmfSpaceIncrement

                    Case &H6  '06
                        Dim dirCode As Integer = 0
                        Dim length As Double = 0
                        DMF_ReadCmd_WordWrap(cmd, cmdValidLen, dirCode, length, dmfResourceName)
                        DMF_ReadTextStartCodes(dmfResourceName, dmfTextColor, dmfCharSet, dmfSpaceJustification, dmfSpaceJustifyStart, curCmd_TextData, dmfSpaceIncrement)
                        dmfWordSpacing = dmfSpaceIncrement

                    Case &H13  '19
                        DMF_ReadCmd_Misc_GetMiscType(cmd, cmdValidLen, dmfMiscType)
                        ' A misc type 10 command ends only the current frame. The scan then
                        ' continues with the next frame offset.
                        If dmfMiscType = 10 Then GoTo exit_frame

                    ' These command codes are recognised but produce no output.
                    Case &H7, &H8, &H9, &HA, &HB  '07 - 11
                        'Nothing to do.
                End Select

                'get the next cmd
                cmdOffset = cmdOffset + cmdLen
            End While
exit_frame:
        Next frame
    End Sub
End Module
