Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.IO

Partial Friend Class clsConvert_AFP2DC

    ''' <summary>
    ''' Draws a run of text whose font could not be rendered from font data, using Courier New as a
    ''' placeholder. The start point comes from the current inline and baseline position, so the
    ''' text is placed where the page put it. The raw bytes may first be converted in place to
    ''' ASCII. The font size comes from the font's outline point size, scaled to image pixels. The
    ''' text is drawn in blue unless suppression is on.
    ''' </summary>
    Private Sub AFP2DC_DoBPT_DrawText_MissingFont(ByVal imageDC As Integer, ByRef ptxTRNtextBytes() As Byte, ByVal ptxTRNtextLength As Integer, ByRef currAFPfont As AFPfont, ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer)

        ' Page-space position of the text start, filled in by AFP2DC_GetXYfromIB from the inline
        ' and baseline position plus any temporary baseline offset.
        Dim newX As Double
        Dim newY As Double
        Dim textWidth As Integer
        Dim textHeight As Integer
        Dim xOrYmove As Double
        Dim yOrXmove As Double
        Dim xMover As Integer
        Dim yMover As Integer
        Dim totalXmove As Double
        Dim totalYmove As Double

        'get printing position
        AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.tempBLoffset, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLRotation, pgWidth, pgHeight, newX, newY)

        'calcualte the size of the box to draw - single byte lengths, every character is the same size
        xMover = 0 : yMover = 0
        ' Page units per image pixel on each axis. For example, 1440 page DPI over a 300 DPI image
        ' gives 4.8. Page-space offsets are divided by this before drawing, and pixel sizes are
        ' multiplied by it before being added to page positions.
        totalXmove = PageDPIx / imageDPIx
        totalYmove = PageDPIy / imageDPIy

        Dim pageTextBOX_Text As String
        Dim pageTextBOX_FontSize As Double
        Dim zoomResA As Single

        ' A non-empty code page file name means the font was resolved from resources. An empty one
        ' is what AFP2DC_GetAFPfont_FromFontName_SuperNew returns when the code page or character
        ' set file was not found.
        If currAFPfont.CP_FileName <> "" Then
            'if we have a .cp file, then use the default space char val to determine
            'if we should convert to ascii or not
            If currAFPfont.DefaultCharVal = 64 Or currAFPfont.SpaceCharVal = 64 Then
                ' Converts the bytes in place, so later use of ptxTRNtextBytes by the caller sees
                ' the converted text.
                modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
            End If
        Else
            'a default built-in font was used so convert to txt
            Dim cleanFontCodeName As String = modAFP.AFP_ebcdic2ascii_String((currAFPfont.internalID))
            ' internalID starts with the raw coded font name as set in
            ' AFP2DC_GetAFPfont_FromFontName_SuperNew. Only the first eight converted characters
            ' are kept, and their last three decide the conversion.
            cleanFontCodeName = VB.Trim(Left(cleanFontCodeName, 8))
            If VB.Right(cleanFontCodeName, 3) = "437" Then
                'ok - keep the text as it is
            ElseIf VB.Right(cleanFontCodeName, 3) = "500" Then
                'convert to txt the raw bytes
                modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
            Else
                ' No known suffix, so the bytes are inspected, and they are converted only when
                ' they test as EBCDIC.
                If modAFP.AFP_IsTextEbcdic_Bytes(ptxTRNtextBytes, ptxTRNtextLength) Then
                    modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
                End If
            End If
        End If

        ' Pixels per point on the image's vertical axis. At 300 DPI this is about 4.1667, so the
        ' default 9 point size becomes CInt(37.5) = 38 pixels, because CInt rounds halves to even.
        zoomResA = imageDPIy / 72

        ' Fallback size in points when the font carries no outline point size; zero or negative
        ' sizes also fall back to it.
        pageTextBOX_FontSize = 9
        If currAFPfont.mcfOutlinePointSize > 0 Then
            pageTextBOX_FontSize = currAFPfont.mcfOutlinePointSize
        End If

        ' Builds the string from exactly ptxTRNtextLength bytes starting at index 0, after any
        ' conversion above.
        pageTextBOX_Text = ArrayB_GetString(ptxTRNtextBytes, 0, ptxTRNtextLength)
        ' Measures the text in image pixels with the same face and pixel size used for drawing, so
        ' the height can shift the start point and the width can advance past the text.
        modDC.TTF_GetTextDimensions(pageTextBOX_Text, "Courier New", CInt(pageTextBOX_FontSize * zoomResA), False, False, False, False, textWidth, textHeight)

        'start writing the text at the bottom left of where we want it
        AFP2DC_CoordinateMove(newX, newY, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLRotation, 0, (0 - textHeight) * totalYmove, xOrYmove, yOrXmove)

        ' The move just above shifts the start point by minus the text height along the baseline
        ' direction, converted to page units, so the box's top edge sits one text height above the
        ' baseline. Both coordinates are divided back into image pixels when drawn.
        If AFP2DC_CurrTextState.SupressionEnabled = False Then
            ' The inline rotation is negated before being passed, and the colour goes through
            ' ColorTable ToOle because hDC_DrawText takes an OLE colour integer.
            modDC.hDC_DrawText(imageDC, pageTextBOX_Text, xOrYmove / totalXmove, yOrXmove / totalYmove, "Courier New", CInt(pageTextBOX_FontSize * zoomResA), False, False, AFP2DC_CurrTextState.UL_Enabled, AFP2DC_CurrTextState.OS_Enabled, 0 - AFP2DC_CurrTextState.ILRotation, Drawing.ColorTranslator.ToOle(System.Drawing.Color.Blue))
        End If

        'write the next character back at the BL starting position tho
        AFP2DC_CoordinateMove(newX, newY, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLRotation, textWidth, 0, newX, newY)

    End Sub
    ''' <summary>
    ''' Marks the area of an image that cannot be rendered with a filled rectangle. The width and
    ''' height are added to the top-left corner to give the opposite corner. Callers may pass their
    ''' own colour in place of the default value.
    ''' </summary>
    Private Sub AFP2DC_DrawUnsupportedImageBox(ByVal imageDC As Integer, _
        ByVal imageXpos As Integer, ByVal imageYpos As Integer, _
        ByVal ImageWidth As Integer, ByVal ImageHeight As Integer, _
        Optional ByVal ImageColor As Integer = &H7F7F7F)

        modDC.hDC_DrawRect(imageDC, imageXpos, imageYpos, imageXpos + ImageWidth, imageYpos + ImageHeight, ImageColor, True)

    End Sub

    ''' <summary>
    ''' Turns a move along the inline and baseline directions into page x and y for the given
    ''' rotation pair. For example, inline 0 and baseline 90 from (100, 200) with ILmove 10 and
    ''' BLmove 5 gives (110, 205). A baseline rotation that is not listed under a matching inline
    ''' case assigns nothing, so newX and newY keep whatever the caller passed in. An unlisted
    ''' inline rotation copies the position unchanged.
    ''' </summary>
    Public Sub AFP2DC_CoordinateMove(ByVal posX As Double, ByVal posY As Double, _
        ByVal pgWidth As Integer, ByVal pgHeight As Integer, _
        ByVal RotationIL As Integer, ByVal RotationBL As Integer, _
        ByVal ILmove As Integer, ByVal BLmove As Integer, _
        ByRef newX As Double, ByRef newY As Double)

        'Printing specific codes. Translate coordinates to their compliment space.
        Select Case RotationIL
            ' Inline 0: the inline move adds to x. Baseline 90 adds the baseline move to y and
            ' baseline 270 subtracts it.
            Case 0
                If RotationBL = 90 Then
                    newX = posX + ILmove
                    newY = posY + BLmove
                ElseIf RotationBL = 270 Then
                    newX = posX + ILmove
                    newY = posY - BLmove
                End If
            ' Inline 90: the inline move adds to y and the baseline move goes along x, subtracted
            ' for baseline 180 and added for baseline 0.
            Case 90
                If RotationBL = 180 Then
                    newX = posX - BLmove
                    newY = posY + ILmove
                ElseIf RotationBL = 0 Then
                    newX = posX + BLmove
                    newY = posY + ILmove
                End If
            ' Inline 180: the inline move subtracts from x. The baseline move subtracts from y for
            ' baseline 270 and adds for baseline 90.
            Case 180
                If RotationBL = 270 Then
                    newX = posX - ILmove
                    newY = posY - BLmove
                ElseIf RotationBL = 90 Then
                    newX = posX - ILmove
                    newY = posY + BLmove
                End If
            ' Inline 270: the inline move subtracts from y and the baseline move goes along x,
            ' added for baseline 0 and subtracted for baseline 180.
            Case 270
                If RotationBL = 0 Then
                    newX = posX + BLmove
                    newY = posY - ILmove
                ElseIf RotationBL = 180 Then
                    newX = posX - BLmove
                    newY = posY - ILmove
                End If
            Case Else
                newX = posX
                newY = posY
        End Select

    End Sub
    ''' <summary>
    ''' Scales a raw font metric by the multiplier worked out in AFP2DC_GetCharPositioningInfo. When
    ''' that multiplier is 1, the value passes through unchanged.
    ''' </summary>
    Private Function AFP2DC_GetCharMetricValue(ByVal inpVal As Double, ByVal relativeMult As Double) As Double
        Dim retVal As Double
        retVal = inpVal * (relativeMult)
        AFP2DC_GetCharMetricValue = retVal
    End Function
    ''' <summary>
    ''' Returns the scaled metrics for one code point of a loaded font, and reports which code point
    ''' was actually used through retAdjustedCharVal. The caller gets increment, A/B/C spaces,
    ''' baseline offset, ascender, descender, image size, underline position and width, and a
    ''' height. Every value except a page-supplied space increment goes through
    ''' AFP2DC_GetCharMetricValue with the same multiplier.
    ''' </summary>
    Private Sub AFP2DC_GetCharPositioningInfo(ByRef theAFPfont As AFPfont, ByVal theCharVal As Integer, ByVal pageVarSpaceInc As Integer, _
        ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, _
        ByRef retCharIncrement As Double, ByRef retCharAspace As Double, ByRef retCharBspace As Double, ByRef retCharCspace As Double, ByRef retCharBaseLineOffset As Double, ByRef retCharAscender As Double, ByRef retCharDescender As Double, ByRef retCharImageWidth As Double, ByRef retCharImageHeight As Double, ByRef retAdjustedCharVal As Integer, ByRef retULpos As Double, ByRef retULwidth As Double, ByRef retCharHeight As Double)

        Dim relativeMult As Double

        'if the charValue's char iD matches ... we dont have a record for it
        If theCharVal < 0 OrElse theCharVal > ArrayAFPchar_GetUBound(theAFPfont.Chars) OrElse (VB.Len(theAFPfont.Chars(theCharVal).CharName) = 0 Or theAFPfont.Chars(theCharVal).Offset = -1) Then
            ' Out-of-range, unnamed or image-less code points fall back to the font's default
            ' character. The default value itself is used without repeating these checks.
            theCharVal = theAFPfont.DefaultCharVal
        End If
        retAdjustedCharVal = theCharVal

        ' Fonts that recorded no X resolution are scaled from their nominal vertical size. The
        ' multiplier that takes effect is 0.001 × (PageDPIx / 72) × NominalVSize. For example, 240
        ' DPI and a size of 100 give 0.001 × 3.333 × 100 ≈ 0.333. Fonts with a resolution keep
        ' their metrics as they are.
        If theAFPfont.dpiX = 0 Then
            relativeMult = ((theAFPfont.NominalVSize * PageDPIx) / 72000)
            relativeMult = ((0.001 * (PageDPIx / 72)) * theAFPfont.NominalVSize)
        Else
            relativeMult = 1
        End If

        If theCharVal = theAFPfont.SpaceCharVal Then
            ' &HFFFF marks that the page set no variable space increment. Any other value is used
            ' as given, without scaling.
            If pageVarSpaceInc <> &HFFFF Then
                retCharIncrement = pageVarSpaceInc
            Else
                retCharIncrement = AFP2DC_GetCharMetricValue(theAFPfont.SpaceCharInc, relativeMult)
            End If
        Else
            retCharIncrement = AFP2DC_GetCharMetricValue(theAFPfont.Chars(theCharVal).Increment, relativeMult)
        End If

        retCharBaseLineOffset = AFP2DC_GetCharMetricValue(theAFPfont.Chars(theCharVal).BLoffset, relativeMult)
        retULpos = AFP2DC_GetCharMetricValue(theAFPfont.ULpos, relativeMult)
        retULwidth = AFP2DC_GetCharMetricValue(theAFPfont.ULwidth, relativeMult)

        retCharAscender = AFP2DC_GetCharMetricValue(theAFPfont.Chars(theCharVal).Ascender, relativeMult)
        retCharDescender = AFP2DC_GetCharMetricValue(theAFPfont.Chars(theCharVal).Descender, relativeMult)

        retCharAspace = AFP2DC_GetCharMetricValue(theAFPfont.Chars(theCharVal).aSpace, relativeMult)
        retCharBspace = AFP2DC_GetCharMetricValue(theAFPfont.Chars(theCharVal).bSpace, relativeMult)
        retCharCspace = AFP2DC_GetCharMetricValue(theAFPfont.Chars(theCharVal).cSpace, relativeMult)

        retCharImageWidth = AFP2DC_GetCharMetricValue(theAFPfont.Chars(theCharVal).NumCols, relativeMult)
        retCharImageHeight = AFP2DC_GetCharMetricValue(theAFPfont.Chars(theCharVal).NumRows, relativeMult)

        'what is the max hieght of the characters?
        retCharHeight = retCharAscender + retCharDescender
        If retCharDescender > 0 Then
            retCharHeight = retCharAscender + retCharDescender + 1
        End If
        ' Only this final rule decides the returned height. With a non-zero B space it is NumRows
        ' × (scaled bSpace / NumCols), or plain NumRows when the multiplier is 1. Otherwise it is
        ' 0. Because bSpace is stored as a position plus one, it is zero only when that position
        ' was -1. A zero NumCols would make the division fail here.
        If retCharBspace <> 0 Then
            retCharHeight = theAFPfont.Chars(theCharVal).NumRows * (retCharBspace / theAFPfont.Chars(theCharVal).NumCols)
            If relativeMult = 1 Then
                retCharHeight = theAFPfont.Chars(theCharVal).NumRows
            End If
        Else
            retCharHeight = 0
        End If

    End Sub

    ''' <summary>
    ''' Plots a 1-bit-per-pixel image, reading the most significant bit first and drawing each set
    ''' bit in ColorTable(1). Clear bits are left untouched. Each set pixel is repeated every
    ''' imgWidth and imgHeight pixels to tile the fill area, clipped to imgFillWidth by
    ''' imgFillHeight from the start point. On return, imgYpos holds the row after the last one
    ''' processed, so a caller can continue below.
    ''' </summary>
    Private Sub AFP2DC_DrawTiledImage(ByRef imgDataBytes() As Byte, ByVal imgDataLen As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, _
        ByVal imgFillWidth As Integer, ByVal imgFillHeight As Integer, _
        ByVal imgDC As Integer, ByRef imgXpos As Integer, ByRef imgYpos As Integer, ByRef ColorTable() As Integer, ByVal rowsPaddedTo8Bits As Boolean)

        Dim tixBit As Integer
        Dim tByteNum As Integer
        Dim theBitValue As Integer
        Dim theByte As Integer

        Dim ByteValue(7) As Byte

        Dim imageX As Integer
        Dim imageY As Integer

        Dim colLimit As Integer
        Dim rowLimit As Integer

        ' Bit masks 1, 2, 4 up to 128, built by doubling, so that ByteValue(7) selects the
        ' leftmost pixel of each byte.
        ByteValue(0) = 1
        For tixBit = 1 To 7
            ByteValue(tixBit) = ByteValue(tixBit - 1) + ByteValue(tixBit - 1)
        Next tixBit

        imageX = imgXpos
        imageY = imgYpos

        For tByteNum = 0 To imgDataLen - 1

            theByte = imgDataBytes(tByteNum)                        'get the byte to read from
            For tixBit = 7 To 0 Step -1                                 'work out if the bit's on or not
                theBitValue = (theByte And ByteValue(tixBit))             'store it

                ' A set bit is drawn at its own spot and at every tile repeat. The rowLimit and
                ' colLimit loops step by the image size, and the two checks below drop repeats
                ' that would fall outside the fill rectangle.
                If (theByte And ByteValue(tixBit)) = ByteValue(tixBit) Then
                    For rowLimit = 0 To imgFillHeight - 1 Step imgHeight
                        For colLimit = 0 To imgFillWidth - 1 Step imgWidth
                            If imageX + colLimit < imgXpos + imgFillWidth Then
                                If imageY + rowLimit < imgYpos + imgFillHeight Then
                                    modDC.hDC_SetPixel(imgDC, imageX + colLimit, imageY + rowLimit, ColorTable(1))
                                End If
                            End If
                        Next colLimit
                    Next rowLimit
                End If
                imageX = imageX + 1

                ' A row ends after imgWidth pixels. When rows are padded to whole bytes, the rest
                ' of the current byte is skipped. For example, a width of 10 uses two bytes per
                ' row and drops the last 6 bits.
                If imageX >= imgWidth + imgXpos Then
                    'onto a new line
                    imageX = imgXpos
                    imageY = imageY + 1
                    If rowsPaddedTo8Bits Then
                        Exit For
                    End If
                End If
            Next tixBit

        Next tByteNum

        imgYpos = imageY

    End Sub

    ''' <summary>
    ''' Appends a parsed font to a cache that is kept for one AFP file at a time. A different file
    ''' name unloads outlines and empties the cache first, with errors during that reset ignored.
    ''' The array grows in blocks of 2000. For example, after a reset the upper bound is 0, so the
    ''' count restarts at 0, the file name is recorded and the array is resized to 1999 before the
    ''' first store.
    ''' </summary>
    Private Sub AFP2DC_AddFontResToArray(ByVal currentAFPfilename As String, ByRef AFPfont_ToAdd As AFPfont)

        If StrComp(currentAFPfilename, AFPread_RES_CurrentFN, CompareMethod.Text) <> 0 Then
            On Error Resume Next
            AFP2DC_UnloadOutlines()
            ReDim AFPread_RES_AFPfonts(0)
            On Error GoTo 0
        End If

        ' Static, so it keeps its value between calls, but it is recomputed from the array's upper
        ' bound on every call anyway.
        Static AFPread_RES_AFPfontMax As Integer
        AFPread_RES_AFPfontMax = ArrayAFPfont_GetUBound((AFPread_RES_AFPfonts))

        If AFPread_RES_AFPfontMax < 1 Then
            AFPread_RES_AFPfontMax = -1
            AFPread_RES_AFPfontCount = 0
            AFPread_RES_CurrentFN = currentAFPfilename
        End If

        If AFPread_RES_AFPfontCount > AFPread_RES_AFPfontMax Then
            AFPread_RES_AFPfontMax = AFPread_RES_AFPfontMax + 2000
            ReDim Preserve AFPread_RES_AFPfonts(AFPread_RES_AFPfontMax)
        End If

        If AFPread_RES_AFPfontCount <= AFPread_RES_AFPfontMax Then
            AFPread_RES_AFPfonts(AFPread_RES_AFPfontCount) = AFPfont_ToAdd
            AFPread_RES_AFPfontCount = AFPread_RES_AFPfontCount + 1
        End If

    End Sub

    ''' <summary>
    ''' Builds an AFPfont from a coded font name, or from a code page and character set pair. It
    ''' first checks the per-file cache. It then resolves the coded font into its code page and
    ''' character set names and locates both resources. Next it reads the code page, then scans the
    ''' character set's structured fields up to the end field. Each code page entry is matched by
    ''' name to the character set's character list to fill Chars, image offsets are rebased to file
    ''' positions, and the result is cached.
    ''' </summary>
    Private Function AFP2DC_GetAFPfont_FromFontName_SuperNew(ByVal afpFileName As String, ByVal openAFPfileNumber As Integer, Optional ByVal afpCodedFontName As String = "", Optional ByVal afpCodePageName As String = "", Optional ByVal afpCharSetName As String = "", Optional ByVal afpOutlinePtSize As Double = 0, Optional ByVal ExternalResourcePaths As String = "") As AFPfont

        Dim AFPsearch_Fnmres As Integer
        Dim AFPsearch_ResultLength As Long

        Dim AFPsearch_Metric_MAXWIDTH As Integer
        Dim AFPsearch_Metric_MAXHEIGHT As Integer
        Dim AFPsearch_Metric_DPIX As Integer
        Dim AFPsearch_Metric_DPIY As Integer
        Dim AFPsearch_Metric_UNITBASE As Integer
        Dim AFPsearch_Metric_PATTALIGN As Integer
        Dim AFPsearch_Technology As Byte
        Dim AFPsearch_DefaultSPACEINCR As Integer
        Dim AFPsearch_DefaultBLOFFSET As Integer
        Dim AFPsearch_DefaultJBIAS As Integer
        Dim AFPsearch_DefaultJSPACE As Integer
        Dim AFPsearch_DefaultHCINCRDIR As Integer
        Dim AFPsearch_DefaultVCINCRDIR As Integer
        Dim AFPsearch_TypeFaceName As String
        Dim NominalVSize As Double
        Dim Position As Long
        Dim FieldID As Integer
        Dim FieldLength As Integer

        Dim AFPread_FNBcodePageGCGID() As String
        Dim AFPread_FNBdefCharVal As Integer
        Dim AFPread_FNBspaceCharVal As Integer
        Dim AFPread_FNBmaxCharIndex As Integer

        Dim AFPread_FNMlastFM As Integer
        Dim AFPread_FNMtripletNum As Integer
        Dim AFPread_FNMcount As Integer
        Dim AFPread_FNMdefCharCelIW() As Integer
        Dim AFPread_FNMdefCharCelIH() As Integer
        Dim AFPread_FNMdefCharImgPtr() As Long

        Dim AFPread_FNITripletCounter As Integer
        Dim AFPread_FNIcharGCGIDs() As String
        Dim AFPread_FNImaxCharsIndex As Integer
        Dim AFPread_FNIIncVal As Integer
        Dim AFPread_FNIHeight As Integer
        Dim AFPfontDescender As Integer
        Dim AFPfontBitmapNum As Integer
        Dim AFPfontAsciiVals As Integer
        Dim AFPfontAsciiPos As Integer
        Dim AFPcpIndex As Integer
        Dim AFPfontBaselineVAL As Integer
        Dim AFPfontULoffset As Integer
        Dim AFPfontULwidth As Double
        Dim AFPfontChar_Bytes() As Byte
        Dim AFPfontMetricStart As Long

        Dim AFPImgPtrsArray() As Long
        Dim AFPImgLenArray() As Integer
        Dim AFPImgArrayCount As Integer
        Dim AFPImgArrayPos As Integer
        Dim MaxImgArraysIndex As Integer

        Dim ExcpSP As Integer
        Dim AFPfontI As Integer
        Dim AFPfontCurrentChar As String
        Dim AFPfontCurrentCharIndex As Integer

        Dim extractedData() As Byte

        Dim AFP_returnedFontInfo As AFPfont

        AFP_returnedFontInfo = New AFPfont
        AFP2DC_GetEmptyAFPfont(AFP_returnedFontInfo)

        Dim thePrimaryFontName As String
        ' The cache is searched only when this file is the one it was built for. Entries are
        ' matched by their trimmed ASCII name with Chr(255) removed, as stored in fntFontName. A
        ' hit returns at once, with the outline point size set to the requested value.
        If StrComp(afpFileName, AFPread_RES_CurrentFN, CompareMethod.Text) = 0 Then
            thePrimaryFontName = VB.Trim(modAFP.AFP_ebcdic2ascii_String(Replace(afpCodedFontName, Chr(255), "", 1, -1, CompareMethod.Binary)))

            If AFPread_RES_AFPfontCount > 0 Then
                For AFPfontI = 0 To AFPread_RES_AFPfontCount - 1
                    If StrComp(AFPread_RES_AFPfonts(AFPfontI).fntFontName, thePrimaryFontName, CompareMethod.Binary) = 0 Then
                        AFP_returnedFontInfo = AFPread_RES_AFPfonts(AFPfontI)
                        AFP_returnedFontInfo.mcfOutlinePointSize = afpOutlinePtSize
                        AFP2DC_GetAFPfont_FromFontName_SuperNew = AFP_returnedFontInfo
                        Exit Function
                    End If
                Next AFPfontI
            End If

        End If

        ' The raw, unconverted names are joined into internalID. AFP2DC_DoBPT_DrawText_MissingFont
        ' later reads the first eight converted characters of this value.
        AFP_returnedFontInfo.internalID = afpCodedFontName & afpCodePageName & afpCharSetName

        Dim copyIN_afpCodedFontName As String
        Dim copyIN_afpCodePageName As String
        Dim copyIN_afpCharSetName As String
        Dim workingFontFileName As String
        Dim workingCPFileName As String
        Dim workingCSFileName As String
        copyIN_afpCodedFontName = "" : workingFontFileName = ""
        copyIN_afpCodePageName = "" : workingCPFileName = ""
        copyIN_afpCharSetName = "" : workingCSFileName = ""
        Dim workingFontFilePos As Long
        Dim workingCPFilePos As Long
        Dim workingCSFilePos As Long

        Dim AFPfontRES As Boolean
        Dim activeAFPidNum As Integer
        ' A coded font that is found is opened through the already-open file number when it lives
        ' in the same AFP file, and through -1 otherwise. When its details are read, the code page
        ' and character set names come from the coded font, replacing whatever was passed in.
        If Len(afpCodedFontName) <> 0 Then
            'check for an external font file ...
            AFPfontRES = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCodedFontName, workingFontFileName, workingFontFilePos, 0, ExternalResourcePaths)

            If AFPfontRES Then
                copyIN_afpCodedFontName = afpCodedFontName

                If workingFontFileName = afpFileName Then
                    activeAFPidNum = openAFPfileNumber
                Else
                    activeAFPidNum = -1
                End If

                AFPfontRES = modAFP.AFPread_GetCodedFontInfo(workingFontFileName, afpCodedFontName, copyIN_afpCodePageName, copyIN_afpCharSetName, 0, 0, True, workingFontFilePos, activeAFPidNum)
                If AFPfontRES Then
                    afpCodePageName = copyIN_afpCodePageName
                    afpCharSetName = copyIN_afpCharSetName
                End If
            End If
        End If

        'set the name of the codepage to read and its current presentation mode
        AFPfontRES = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCodePageName, workingCPFileName, workingCPFilePos, 0, ExternalResourcePaths)

        'set the name of the character set to read ... the offset value also needs to be set
        AFPfontRES = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCharSetName, workingCSFileName, workingCSFilePos, 0, ExternalResourcePaths)

        'ok - copy in the stuff that we have gathered so far ...
        If Len(afpCodedFontName) <> 0 Then
            AFP_returnedFontInfo.fntFontName = VB.Trim(modAFP.AFP_ebcdic2ascii_String(Replace(afpCodedFontName, Chr(255), "", 1, -1, CompareMethod.Binary)))
        Else
            AFP_returnedFontInfo.fntFontName = VB.Trim(modAFP.AFP_ebcdic2ascii_String(Replace(afpCharSetName, Chr(255), "", 1, -1, CompareMethod.Binary)))
        End If
        AFP_returnedFontInfo.mcfOutlinePointSize = afpOutlinePtSize

        ' If either resource was not found, the font returns with names and point size only. It
        ' has no Chars and is not cached, and its empty CP_FileName sends the missing-font drawing
        ' down its built-in branch.
        If (Len(workingCSFileName)) = 0 Or (Len(workingCPFileName)) = 0 Then
            AFP2DC_GetAFPfont_FromFontName_SuperNew = AFP_returnedFontInfo
            Exit Function
        End If
        copyIN_afpCodePageName = afpCodePageName
        copyIN_afpCharSetName = afpCharSetName

        ReDim AFPread_FNBcodePageGCGID(0)
        Dim AFPread_FNBcodePageTRNS As String              'if each character has it's own character transformation
        Dim AFPread_FNBcodePagedefIND As String            'index to the default symbol in the code page array
        AFPread_FNBcodePageTRNS = ""
        AFPread_FNBcodePagedefIND = ""

        ExcpSP = -1
        ' Reuses the open file number when the code page is inside the AFP file being converted,
        ' and passes -1 otherwise.
        If StrComp(afpFileName, workingCPFileName, CompareMethod.Text) = 0 Then ExcpSP = openAFPfileNumber

        Call modAFP.AFPread_GetCodePageInfo(workingCPFileName, workingCPFilePos, AFPread_FNBcodePageGCGID, AFPread_FNBcodePageTRNS, AFPread_FNBdefCharVal, 0, AFPread_FNBspaceCharVal, AFPread_FNBcodePagedefIND, AFPread_FNBmaxCharIndex, ExcpSP)

        ReDim AFP_returnedFontInfo.Chars(AFPread_FNBmaxCharIndex)

        'read the Character set info
        If StrComp(afpFileName, workingCSFileName, CompareMethod.Text) <> 0 Then
            ' The character set is opened on its own only when it lives in another file. The
            ' Finally block closes it under the same condition, so the caller's open file is never
            ' closed here.
            FileNum_OpenBINARY_ReadOnly(workingCSFileName, AFPsearch_Fnmres)
        Else
            AFPsearch_Fnmres = openAFPfileNumber
        End If

        ' The scan starts at the character set's own offset and runs to the end of the file,
        ' unless the end field stops it first.
        AFPsearch_ResultLength = FileNum_GetFileSize(AFPsearch_Fnmres)
        Position = workingCSFilePos

        ReDim AFPread_FNIcharGCGIDs(0)
        AFPread_FNMlastFM = 0
        AFPread_FNMtripletNum = 0
        ReDim AFPfontChar_Bytes(0)
        ReDim AFPread_FNMdefCharCelIW(0)        'these arrays must start with a ZERO'th index
        ReDim AFPread_FNMdefCharCelIH(0)
        ReDim AFPread_FNMdefCharImgPtr(0)
        AFPsearch_TypeFaceName = ""

        AFPread_FNITripletCounter = 0
        ' Starting slots for image field positions and lengths. The arrays double whenever the
        ' count passes the upper bound.
        MaxImgArraysIndex = 200
        ReDim AFPImgPtrsArray(MaxImgArraysIndex)
        ReDim AFPImgLenArray(MaxImgArraysIndex)

        Dim AFPfontIsBitStream As Boolean
        AFPfontIsBitStream = False
        Dim AFPreadFontFromSystem As Boolean
        AFPreadFontFromSystem = False

        Try
        ' Each pass reads one field's ID and length at Position. After the Select, Position
        ' advances by FieldLength to reach the next field.
        Do Until Position >= AFPsearch_ResultLength

            modAFP.AFPfile_ReadField(afpFileName, Position, FieldID, FieldLength, AFPsearch_Fnmres)

            Select Case FieldID

                Case &HD3A989                    'End of the font character set

                    Exit Do

                Case &HD3A789                    'We have found the FNC field ...

                    ReDim extractedData(FieldLength - 1)
                    Call FileNum_Binary_GetBytes(AFPsearch_Fnmres, Position, -1, extractedData)                          'read the data from the file ...
                    Call modAFP.AFP_GetFNCinfo_Bytes(extractedData, FieldLength, AFPsearch_Metric_MAXWIDTH, AFPsearch_Metric_MAXHEIGHT, AFPsearch_Metric_DPIX, _
                                    AFPsearch_Metric_DPIY, AFPsearch_Metric_UNITBASE, 0, 0, 0, AFPsearch_Metric_PATTALIGN, 0, 0, AFPsearch_Technology)

                Case &HD3A689                    'We have found the FND field ...

                    ReDim extractedData(FieldLength - 1)
                    Call FileNum_Binary_GetBytes(AFPsearch_Fnmres, Position, -1, extractedData)                          'read the data from the file ...
                    Call modAFP.AFP_GetFNDinfo_Bytes(extractedData, AFPsearch_TypeFaceName, 0, 0, NominalVSize, False, False, False, False, 0, 0)

                Case &HD3EE89                    'We have found the FNG field ...

                    ' AFPImgArrayCount starts at 0 by default. The image data itself is not read
                    ' here; only where each of these fields sits and how long it is are recorded,
                    ' for the offset rebasing after the loop.
                    If AFPImgArrayCount > MaxImgArraysIndex Then
                        MaxImgArraysIndex = MaxImgArraysIndex * 2
                        ReDim Preserve AFPImgPtrsArray(MaxImgArraysIndex)
                        ReDim Preserve AFPImgLenArray(MaxImgArraysIndex)
                    End If
                    AFPImgPtrsArray(AFPImgArrayCount) = Position + 9
                    AFPImgLenArray(AFPImgArrayCount) = FieldLength
                    AFPImgArrayCount = AFPImgArrayCount + 1

                Case &HD3AE89                    'We have found the FNO field ...

                    ReDim extractedData(FieldLength - 1)
                    Call FileNum_Binary_GetBytes(AFPsearch_Fnmres, Position, -1, extractedData)                          'read the data from the file ...
                    Call modAFP.AFP_GetFNOinfo_Bytes(extractedData, 0, AFPsearch_DefaultSPACEINCR, AFPsearch_DefaultHCINCRDIR, AFPsearch_DefaultVCINCRDIR, AFPsearch_DefaultBLOFFSET, AFPsearch_DefaultJSPACE, AFPsearch_DefaultJBIAS, 0, 0)
                    ' Set here and again after the loop from the same value. Zero is replaced
                    ' after the loop by the space character's own increment.
                    AFP_returnedFontInfo.SpaceCharInc = AFPsearch_DefaultSPACEINCR

                Case &HD3AC89                    'We have found the FNP field ...

                    ReDim extractedData(FieldLength - 1)
                    Call FileNum_Binary_GetBytes(AFPsearch_Fnmres, Position, -1, extractedData)                          'read the data from the file ...
                    Call modAFP.AFP_GetFNPinfo_Bytes(extractedData, 0, 0, AFPfontULoffset, AFPfontULwidth)

                Case &HD38C89                    'We have found the FNI field ...

                    ' Only the FNI field whose zero-based ordinal equals
                    ' AFPsearch_DefaultHCINCRDIR, taken from the FNO field read earlier, is
                    ' decoded. Every other FNI field is just counted. With a value of 0, the first
                    ' FNI field is used.
                    If AFPread_FNMtripletNum <> AFPsearch_DefaultHCINCRDIR Then
                        AFPread_FNMtripletNum = AFPread_FNMtripletNum + 1
                    Else
                        ReDim extractedData(FieldLength - 1)
                        Call FileNum_Binary_GetBytes(AFPsearch_Fnmres, Position, -1, extractedData)                          'read the data from the file ...
                        Call modAFP.AFP_GetFNIinfo_GCGIDarray_Bytes(extractedData, FieldLength, AFPread_FNIcharGCGIDs, AFPread_FNImaxCharsIndex)
                        AFPread_FNMtripletNum = AFPread_FNMtripletNum + 1

                        ' The raw bytes are kept so that each character's properties can be read
                        ' from them by index after the scan.
                        AFPfontChar_Bytes = extractedData
                    End If

                Case &HD3A289                    'We have found the FNM field ...

                    AFPfontMetricStart = Position

                    ReDim extractedData(FieldLength - 1)
                    Call FileNum_Binary_GetBytes(AFPsearch_Fnmres, Position, -1, extractedData)                          'read the data from the file ...
                    ' Fills parallel arrays, indexed by bitmap number, holding each character's
                    ' cell width, cell height and image pointer. The character loop below checks
                    ' its bitmap numbers against the bounds of these arrays.
                    Call modAFP.AFP_GetFNMinfoALL_Bytes(extractedData, FieldLength, AFPread_FNMcount, AFPread_FNMdefCharCelIW, AFPread_FNMdefCharCelIH, AFPread_FNMdefCharImgPtr)

            End Select

            Position = Position + FieldLength             'set us up to read the next field from the file
        Loop
        Finally
        If StrComp(afpFileName, workingCSFileName, CompareMethod.Text) <> 0 Then FileNum_Close(AFPsearch_Fnmres)
        End Try

        ' These values are copied into the result only after the scan; before this point only
        ' SpaceCharInc has been set on AFP_returnedFontInfo.
        AFP_returnedFontInfo.DefaultCharVal = AFPread_FNBdefCharVal
        AFP_returnedFontInfo.SpaceCharVal = AFPread_FNBspaceCharVal
        AFP_returnedFontInfo.CF_FileName = workingFontFileName
        AFP_returnedFontInfo.CP_FileName = workingCPFileName
        AFP_returnedFontInfo.CS_FileName = workingCSFileName

        AFP_returnedFontInfo.mcfOutlinePointSize = afpOutlinePtSize

        AFP_returnedFontInfo.MaxW = AFPsearch_Metric_MAXWIDTH
        AFP_returnedFontInfo.MaxH = AFPsearch_Metric_MAXHEIGHT
        AFP_returnedFontInfo.dpiX = AFPsearch_Metric_DPIX
        AFP_returnedFontInfo.dpiY = AFPsearch_Metric_DPIY
        AFP_returnedFontInfo.fntTechnology = AFPsearch_Technology

        ' Removes Chr(255) padding, converts to ASCII, trims, then strips any null characters.
        AFPsearch_TypeFaceName = VB.Trim(modAFP.AFP_ebcdic2ascii_String(Replace(AFPsearch_TypeFaceName, Chr(255), "", 1, -1, CompareMethod.Binary)))
        AFP_returnedFontInfo.TypeFaceName = Replace(AFPsearch_TypeFaceName, vbNullChar, "", 1, -1, CompareMethod.Binary)
        AFP_returnedFontInfo.NominalVSize = CSng(NominalVSize)
        AFP_returnedFontInfo.SpaceCharInc = AFPsearch_DefaultSPACEINCR

        AFP_returnedFontInfo.ULpos = AFPfontULoffset
        AFP_returnedFontInfo.ULwidth = AFPfontULwidth

        ' ReDim without Preserve gives a fresh, default-valued entry for every code point up to
        ' the code page's highest index. Entries that find no match below keep those defaults,
        ' which AFP2DC_GetCharPositioningInfo treats as missing when their CharName is empty.
        ReDim AFP_returnedFontInfo.Chars(AFPread_FNBmaxCharIndex)                              'now that we know the array size ... let's populate it with the gcgid values

        AFPfontCurrentChar = ""
        AFPfontCurrentCharIndex = -1

        ' Each code point's name from the code page is looked up in the character set's name list.
        ' Empty names and names that are not found are skipped.
        For AFPfontI = 0 To AFPread_FNBmaxCharIndex
            AFPfontCurrentChar = AFPread_FNBcodePageGCGID(AFPfontI)
            If AFPfontCurrentChar <> "" Then

                AFPfontCurrentCharIndex = ArrayS_FindItem(AFPread_FNIcharGCGIDs, AFPfontCurrentChar, 0)
                If AFPfontCurrentCharIndex <> -1 Then
                    Call modAFP.AFP_GetFNIinfo_CharProps_Bytes(AFPfontChar_Bytes, AFPfontCurrentCharIndex, AFPread_FNIIncVal, AFPread_FNIHeight, AFPfontDescender, AFPfontBitmapNum, AFPfontAsciiVals, AFPfontAsciiPos, AFPcpIndex, AFPfontBaselineVAL)

                    ' For this technology value, every character uses bitmap entry 0 whatever its
                    ' own number was.
                    If AFPsearch_Technology = &H1F Then
                        AFPfontBitmapNum = 0
                    End If

                    ' A bitmap number outside any of the three metric arrays leaves the entry at
                    ' its defaults.
                    If AFPfontBitmapNum < 0 OrElse AFPfontBitmapNum > UBound(AFPread_FNMdefCharCelIW) OrElse AFPfontBitmapNum > UBound(AFPread_FNMdefCharCelIH) OrElse AFPfontBitmapNum > UBound(AFPread_FNMdefCharImgPtr) Then
                        Continue For
                    End If

                    AFP_returnedFontInfo.Chars(AFPfontI).Increment = AFPread_FNIIncVal
                    AFP_returnedFontInfo.Chars(AFPfontI).BLoffset = AFPfontBaselineVAL

                    ' Non-zero FNO values replace the per-character increment and baseline offset
                    ' for every character.
                    If AFPsearch_DefaultVCINCRDIR <> 0 Then
                        AFP_returnedFontInfo.Chars(AFPfontI).Increment = AFPsearch_DefaultVCINCRDIR
                    End If
                    If AFPsearch_DefaultJSPACE <> 0 Then
                        AFP_returnedFontInfo.Chars(AFPfontI).BLoffset = AFPsearch_DefaultJSPACE
                    End If

                    ' The aSpace, bSpace and cSpace fields hold the values named AsciiVals,
                    ' AsciiPos + 1 and cpIndex as returned by the character property read.
                    ' AFP2DC_GetCharPositioningInfo uses bSpace when it works out a character's
                    ' height.
                    AFP_returnedFontInfo.Chars(AFPfontI).aSpace = AFPfontAsciiVals
                    AFP_returnedFontInfo.Chars(AFPfontI).bSpace = AFPfontAsciiPos + 1
                    AFP_returnedFontInfo.Chars(AFPfontI).cSpace = AFPcpIndex

                    AFP_returnedFontInfo.Chars(AFPfontI).Ascender = AFPread_FNIHeight
                    AFP_returnedFontInfo.Chars(AFPfontI).Descender = AFPfontDescender
                    AFP_returnedFontInfo.Chars(AFPfontI).CharName = AFPread_FNIcharGCGIDs(AFPfontCurrentCharIndex)

                    AFP_returnedFontInfo.Chars(AFPfontI).NumCols = AFPread_FNMdefCharCelIW(AFPfontBitmapNum)
                    AFP_returnedFontInfo.Chars(AFPfontI).NumRows = AFPread_FNMdefCharCelIH(AFPfontBitmapNum)
                    AFP_returnedFontInfo.Chars(AFPfontI).Offset = AFPread_FNMdefCharImgPtr(AFPfontBitmapNum)

                    ' One-based position of the character in the character set's name list.
                    AFP_returnedFontInfo.Chars(AFPfontI).cpIndex = AFPfontCurrentCharIndex + 1

                End If
            End If

        Next AFPfontI

        'now ADD the image positions to the real file offsets ....
        For AFPfontI = 0 To ArrayAFPchar_GetUBound(AFP_returnedFontInfo.Chars)
            ' Every entry, matched or not, first gets the first image field's data position added.
            ' Then, for each later image field that the offset has already passed (offset greater
            ' than that field's start minus 10), it adds 9 plus the gap between the end of the
            ' previous field and the start of this one. For example, starts of 1009 and 1518 with
            ' a first length of 500 turn offset 600 into 1609, and then into 1609 + 9 + 9 = 1627.
            ' Each step compares the offset as adjusted so far.
            AFP_returnedFontInfo.Chars(AFPfontI).Offset = AFP_returnedFontInfo.Chars(AFPfontI).Offset + AFPImgPtrsArray(0)
            For AFPImgArrayPos = 1 To AFPImgArrayCount - 1
                If AFP_returnedFontInfo.Chars(AFPfontI).Offset > AFPImgPtrsArray(AFPImgArrayPos) - 10 Then
                    AFP_returnedFontInfo.Chars(AFPfontI).Offset = AFP_returnedFontInfo.Chars(AFPfontI).Offset + 9
                    'now add the extra gaps
                    AFP_returnedFontInfo.Chars(AFPfontI).Offset = AFP_returnedFontInfo.Chars(AFPfontI).Offset + (AFPImgPtrsArray(AFPImgArrayPos) - (AFPImgPtrsArray(AFPImgArrayPos - 1) + AFPImgLenArray(AFPImgArrayPos - 1)))
                End If
            Next AFPImgArrayPos

        Next AFPfontI

        ' When no default space increment was read, the space character's own increment is used,
        ' as long as its code point has an entry in Chars.
        If AFP_returnedFontInfo.SpaceCharInc = 0 AndAlso AFP_returnedFontInfo.SpaceCharVal >= 0 AndAlso AFP_returnedFontInfo.SpaceCharVal <= ArrayAFPchar_GetUBound(AFP_returnedFontInfo.Chars) Then
            AFP_returnedFontInfo.SpaceCharInc = AFP_returnedFontInfo.Chars(AFP_returnedFontInfo.SpaceCharVal).Increment
        End If

        ' Adding to the cache can first clear it if this font came from a different AFP file than
        ' the cached fonts.
        Call AFP2DC_AddFontResToArray(afpFileName, AFP_returnedFontInfo)

        AFP2DC_GetAFPfont_FromFontName_SuperNew = AFP_returnedFontInfo

    End Function

End Class
