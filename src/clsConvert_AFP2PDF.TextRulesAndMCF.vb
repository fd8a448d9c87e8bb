Option Strict Off
Option Explicit On

Partial Friend Class clsConvert_AFP2PDF

#Region "Sub AFP2PDF_DoBPT_PTX_TRN"
    ''' <summary>
    ''' Draws one run of AFP text straight into the open PDF file as page objects and moves the
    ''' inline position past it. The start point goes from AFP inline/baseline units to PDF points.
    ''' The text is repeated to the repeat length, and the font ID is looked up through
    ''' cacheMapIndex. Unmapped fonts, or fonts with point size 0, fall back to a 10-point default.
    ''' Otherwise the text is scaled horizontally so its PDF width matches the AFP width, and an
    ''' underline can be added. Both ptxILpos and trnTxtBytes are ByRef, so the caller's position
    ''' advances and its byte array is replaced by the repeated text.
    ''' </summary>
    Private Sub AFP2PDF_DoBPT_PTX_TRN(ByRef ptxILpos As Integer, ByRef ptxBLpos As Integer, ByVal ptxILrotation As Integer, ByVal ptxBLrotation As Integer, ByVal ptxFontID As Integer, ByRef trnTxtBytes() As Byte, ByVal trnTxtLen As Integer, ByVal ptxColorR As Integer, ByVal ptxColorG As Integer, ByVal ptxColorB As Integer, ByVal originXoffset As Integer, ByVal originYoffset As Integer, ByRef cachedAFPfonts() As AFPfont, ByRef cachedPDFfonts() As PDFfont, ByVal cachedFontMAX As Integer, ByRef cacheMapIndex() As Integer, ByVal mcfAFPfontMaxNum As Integer, ByVal ptxULine As Boolean, ByVal ptxStrike As Boolean, ByVal ptxIntercharAdjust As Integer, ByVal ptxVarSpaceInc As Integer, ByVal ptxRPSrepeatLen As Integer)

        Dim i As Integer
        Dim cacheMapFontIdx As Integer
        Dim curILpos As Integer
        Dim curBLpos As Integer
        Dim pdfXpos As Double
        Dim pdfYpos As Double
        Dim PDFhscale As Double
        Dim pdfTextWidth As Double
        Dim pdfTextWidthDiff As Double
        Dim rulePtAx As Integer
        Dim rulePtAy As Integer
        Dim rulePtBx As Integer
        Dim rulePtBy As Integer
        Dim ULpdfXpos1 As Double
        Dim ULpdfYpos1 As Double
        Dim ULpdfLength As Double
        Dim ULpdfWidth As Double
        Dim curILposUL As Integer
        Dim curBLposUL1 As Integer
        Dim curBLposUL2 As Integer
        Dim curILposUL2 As Integer
        Dim newTrnTxtByteArray() As Byte
        Dim defaultTextWidth As Integer
        Dim pdfFontTextWidth As Integer
        Dim pdfFontTextHeight As Integer

        'Quit if string empty
        If trnTxtLen < 1 Then
            ' An empty run returns here, before any drawing, so ptxILpos does not move.
            Exit Sub
        End If

        'Set default REPEAT length to one line
        If ptxRPSrepeatLen < 1 Then
            ' A repeat length below 1 means the text is used once, at its own length.
            ptxRPSrepeatLen = trnTxtLen
        End If

        'Get starting coordinates in points
        Call modAFP.AFPcoordinate_GetXYfromIB(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, curILpos, curBLpos)
        curILpos = curILpos + originXoffset
        curBLpos = curBLpos + originYoffset
        ' Page units become points at 72 per inch. For example, curILpos 1440 at 1440 DPI gives 72
        ' points, one inch. Y is flipped because PDF measures up from the bottom of the page.
        pdfXpos = (curILpos * 72) / AFP2PDF_CurrPageState.pgdDPIx
        pdfYpos = AFP2PDF_CurrPageState.pdfPageHeight - (curBLpos * 72) / AFP2PDF_CurrPageState.pgdDPIy

        'Get PTX current preferred rotation
        Dim ptxPDFrotation As Integer = ptxILrotation

        'Expand Text if REPEAT set
        ReDim newTrnTxtByteArray(ptxRPSrepeatLen + trnTxtLen)
        ' Each pass copies the whole text, stepping by its length. The buffer has repeatLen +
        ' trnTxtLen + 1 slots, so a last copy that runs past the repeat length still fits. For
        ' example, "AB" with repeat length 5 copies at 0, 2 and 4, filling slots 0..5 of an 8-slot
        ' buffer.
        For i = 0 To ptxRPSrepeatLen - 1 Step trnTxtLen
            Array.Copy(trnTxtBytes, 0, newTrnTxtByteArray, i, trnTxtLen)
        Next i
        ' Trimming to the repeat length cuts the last, partial copy. The "AB" example ends as
        ' ABABA, five bytes.
        ReDim Preserve newTrnTxtByteArray(ptxRPSrepeatLen - 1)
        trnTxtLen = ptxRPSrepeatLen
        ' The caller's array is replaced by an unconverted copy of the repeated bytes. The AFP
        ' width below is measured on this copy, while newTrnTxtByteArray may be converted to ASCII
        ' and then drawn.
        ReDim trnTxtBytes(ptxRPSrepeatLen - 1)
        Array.Copy(newTrnTxtByteArray, trnTxtBytes, ptxRPSrepeatLen)

        'Get mapped font index
        If ptxFontID >= 0 AndAlso ptxFontID <= mcfAFPfontMaxNum AndAlso cacheMapIndex IsNot Nothing AndAlso ptxFontID <= UBound(cacheMapIndex) Then
            ' The ID must be inside both the MCF font range and the map array. A map value of -1,
            ' set by AFP2PDF_DoMCF when no cached font name matched, is handled the same as an
            ' out-of-range ID.
            cacheMapFontIdx = cacheMapIndex(ptxFontID)
        Else
            cacheMapFontIdx = -1
        End If

        'If valid font not found then draw NO-FONT text at BOTTOM-LEFT
        If cacheMapFontIdx = -1 Then

            'Convert Text To ASCII Or Latin1
            If ArrayB_IsEBCDIC(newTrnTxtByteArray, trnTxtLen) = True Then
                ' The conversion only happens when the bytes look like EBCDIC; anything else is
                ' drawn as it stands.
                Call modAFP.AFP_ebcdic2ascii_Bytes(newTrnTxtByteArray, trnTxtLen)
            Else
                'Leave as LATIN1 (Necessary Accents for Spanish and other Latin languages)
            End If

            'BOTTOM LEFT corner
            Call modDC.TTF_GetTextDimensions_Bytes(newTrnTxtByteArray, trnTxtLen, "Courier New", 10, False, False, False, False, pdfFontTextWidth, pdfFontTextHeight)

            ' The fallback text is drawn at the start point in the "DEFAULT" font at 10 points,
            ' with the fixed colour values 0, 0, 255 instead of the run's colour.
            Call modPDF.PDFwrite_AddPageObject_Text_Bytes("", newTrnTxtByteArray, trnTxtLen, pdfXpos, pdfYpos, "DEFAULT", 10, ptxPDFrotation, 0, 0, 255, 0, 0, 0, AFP2PDF_CurrFileState.pdfFileNumber)

            ' The fallback advance comes from measuring Courier New at 10 points and turning the
            ' points back into page units. For example, 60 points at 240 DPI gives 200. The
            ' Integer result is rounded.
            defaultTextWidth = ((pdfFontTextWidth * AFP2PDF_CurrPageState.pgdDPIx) / 72)
            ptxILpos = ptxILpos + defaultTextWidth

        Else

            ' An index past the cached-font range gets only the EBCDIC-detect conversion and then
            ' goes on to the point-size test below.
            If cacheMapFontIdx > cachedFontMAX Then
                'Convert Text To ASCII Or Latin1
                If ArrayB_IsEBCDIC(newTrnTxtByteArray, trnTxtLen) = True Then
                    Call modAFP.AFP_ebcdic2ascii_Bytes(newTrnTxtByteArray, trnTxtLen)
                Else
                    'Leave as LATIN1 (Necessary Accents for Spanish and other Latin languages)
                End If
            ElseIf cachedPDFfonts(cacheMapFontIdx).fntFileName <> AFP2PDF_CurrFileState.afpFileName Then
                ' Both the default and the space character must differ from 32 before any
                ' conversion is considered.
                If cachedAFPfonts(cacheMapFontIdx).DefaultCharVal <> 32 And cachedAFPfonts(cacheMapFontIdx).SpaceCharVal <> 32 Then
                    ' If either character is 64 (the EBCDIC space), the text is converted without
                    ' testing. Otherwise the EBCDIC test decides.
                    If cachedAFPfonts(cacheMapFontIdx).DefaultCharVal = 64 Or cachedAFPfonts(cacheMapFontIdx).SpaceCharVal = 64 Then
                        'Convert Text To ASCII Or Latin1
                        Call modAFP.AFP_ebcdic2ascii_Bytes(newTrnTxtByteArray, trnTxtLen)
                    Else
                        'Convert Text To ASCII Or Latin1
                        If ArrayB_IsEBCDIC(newTrnTxtByteArray, trnTxtLen) = True Then
                            Call modAFP.AFP_ebcdic2ascii_Bytes(newTrnTxtByteArray, trnTxtLen)
                        Else
                            'Leave as LATIN1 (Necessary Accents for Spanish and other Latin languages)
                        End If
                    End If
                End If
            End If

            ' A cached font with point size 0 is drawn and measured like an unmapped font, and no
            ' underline is added.
            If cachedPDFfonts(cacheMapFontIdx).fntPointSize = 0 Then
                'BOTTOM LEFT corner
                Call modDC.TTF_GetTextDimensions_Bytes(newTrnTxtByteArray, trnTxtLen, "Courier New", 10, False, False, False, False, pdfFontTextWidth, pdfFontTextHeight)

                Call modPDF.PDFwrite_AddPageObject_Text_Bytes("", newTrnTxtByteArray, trnTxtLen, pdfXpos, pdfYpos, "DEFAULT", 10, ptxPDFrotation, 0, 0, 255, 0, 0, 0, AFP2PDF_CurrFileState.pdfFileNumber)

                defaultTextWidth = ((pdfFontTextWidth * AFP2PDF_CurrPageState.pgdDPIx) / 72)
                ptxILpos = ptxILpos + defaultTextWidth
            Else

                'Get AFP text width
                pdfTextWidth = AFP2PDF_DoBPT_PTX_TRN_GetTextWidth_AFP(trnTxtBytes, trnTxtLen, cachedAFPfonts(cacheMapFontIdx), ptxIntercharAdjust, ptxVarSpaceInc, AFP2PDF_CurrPageState.pgdDPIx)

                'Get BASE PDF width
                pdfTextWidthDiff = AFP2PDF_DoBPT_PTX_TRN_GetTextWidth_PDF(newTrnTxtByteArray, trnTxtLen, cachedPDFfonts(cacheMapFontIdx), cachedAFPfonts(cacheMapFontIdx), AFP2PDF_CurrPageState.pgdDPIx)

                '+++
                'check newTrnTxtByteArray() for characters lower than FirstChar
                '(These may have been used as the non-printing placeholder in AFP or characters ignored by AFP
                'As a work-around, change these characters to spaces which follows the upper font-mapping)
                For i = 0 To newTrnTxtByteArray.Length - 1
                    ' This runs after both widths have been measured, so the substitution changes
                    ' only the bytes that are drawn. After the truncation above, the array length
                    ' equals trnTxtLen.
                    If newTrnTxtByteArray(i) < cachedPDFfonts(cacheMapFontIdx).FirstCharVal Then
                        newTrnTxtByteArray(i) = &H20
                    End If
                Next i
                '++++

                If pdfTextWidthDiff = 0 Then
                    ' When the PDF width is zero there is nothing to divide by, so a scale of 0 is
                    ' passed and the font's own space-add value is used unchanged.
                    PDFhscale = 0
                    Call modPDF.PDFwrite_AddPageObject_Text_Bytes("", newTrnTxtByteArray, trnTxtLen, pdfXpos, pdfYpos, cachedPDFfonts(cacheMapFontIdx).fntFontName, cachedPDFfonts(cacheMapFontIdx).fntPointSize, ptxPDFrotation, ptxColorR, ptxColorG, ptxColorB, PDFhscale, cachedAFPfonts(cacheMapFontIdx).pdfSpaceAdd, 0, AFP2PDF_CurrFileState.pdfFileNumber)
                Else
                    If cachedAFPfonts(cacheMapFontIdx).dpiX = 0 Then
                        ' With no font DPI, the AFP width is in page units. The scale is AFP
                        ' inches over PDF inches, times 100. For example, 480 units at 240 DPI is
                        ' 2 inches. Against 120 points (1.667 inches) that gives a scale of 120.
                        PDFhscale = ((pdfTextWidth / AFP2PDF_CurrPageState.pgdDPIx) / (pdfTextWidthDiff / 72)) * 100
                        ' When the PDF font's file name equals the current AFP file name, a fixed
                        ' size of 0.25 is passed instead of fntPointSize.
                        If cachedPDFfonts(cacheMapFontIdx).fntFileName = AFP2PDF_CurrFileState.afpFileName Then
                            ' The page DPI cancels in the space-add expression, so it reduces to
                            ' pdfSpaceAdd × NominalVSize / 1000. For example, 10 × 1200 / 1000 =
                            ' 12.
                            Call modPDF.PDFwrite_AddPageObject_Text_Bytes("", newTrnTxtByteArray, trnTxtLen, pdfXpos, pdfYpos, cachedPDFfonts(cacheMapFontIdx).fntFontName, 0.25, ptxPDFrotation, ptxColorR, ptxColorG, ptxColorB, PDFhscale, (cachedAFPfonts(cacheMapFontIdx).pdfSpaceAdd * ((cachedAFPfonts(cacheMapFontIdx).NominalVSize * AFP2PDF_CurrPageState.pgdDPIx) / 72000)) * (72 / AFP2PDF_CurrPageState.pgdDPIx), 0, AFP2PDF_CurrFileState.pdfFileNumber)
                        Else
                            Call modPDF.PDFwrite_AddPageObject_Text_Bytes("", newTrnTxtByteArray, trnTxtLen, pdfXpos, pdfYpos, cachedPDFfonts(cacheMapFontIdx).fntFontName, cachedPDFfonts(cacheMapFontIdx).fntPointSize, ptxPDFrotation, ptxColorR, ptxColorG, ptxColorB, PDFhscale, (cachedAFPfonts(cacheMapFontIdx).pdfSpaceAdd * ((cachedAFPfonts(cacheMapFontIdx).NominalVSize * AFP2PDF_CurrPageState.pgdDPIx) / 72000)) * (72 / AFP2PDF_CurrPageState.pgdDPIx), 0, AFP2PDF_CurrFileState.pdfFileNumber)
                        End If
                    Else
                        ' With a font DPI, the AFP width is in font units. The PDF width is turned
                        ' into those units before dividing. For example, 72 points at dpiX 240 is
                        ' 240 units, and an AFP width of 264 gives a scale of 110.
                        PDFhscale = ((pdfTextWidth / (pdfTextWidthDiff * cachedAFPfonts(cacheMapFontIdx).dpiX / 72)) * 100)
                        Call modPDF.PDFwrite_AddPageObject_Text_Bytes("", newTrnTxtByteArray, trnTxtLen, pdfXpos, pdfYpos, cachedPDFfonts(cacheMapFontIdx).fntFontName, cachedPDFfonts(cacheMapFontIdx).fntPointSize, ptxPDFrotation, ptxColorR, ptxColorG, ptxColorB, PDFhscale, cachedAFPfonts(cacheMapFontIdx).pdfSpaceAdd, 0, AFP2PDF_CurrFileState.pdfFileNumber)
                    End If
                End If

                If cachedAFPfonts(cacheMapFontIdx).dpiX <> 0 Then
                    ' The AFP width is rescaled from font DPI to page DPI, because the underline
                    ' end and the final ptxILpos advance are in page units. For example, 300 at
                    ' 240 DPI becomes 1800 at 1440 DPI.
                    pdfTextWidth = ((pdfTextWidth * AFP2PDF_CurrPageState.pgdDPIx) / cachedAFPfonts(cacheMapFontIdx).dpiX)
                End If

                ' The underline is placed from the cached font's underline position and thickness.
                ' It starts at the unmoved ptxILpos, so it must be built before the position
                ' advances.
                If ptxULine = True Then

                    'ADD Underline from CACHED Font table attributes

                    'Get IM coordinates for line 1 (upper left)
                    curILposUL = ptxILpos
                    ' ULpos is an offset from the baseline in the baseline direction, and ULwidth
                    ' is the thickness added to it for the opposite edge.
                    curBLposUL1 = ptxBLpos + cachedAFPfonts(cacheMapFontIdx).ULpos

                    'Get IM coordinates for line 2 (lower right)
                    curBLposUL2 = curBLposUL1 + cachedAFPfonts(cacheMapFontIdx).ULwidth
                    ' The end point is inclusive, hence the -1 here; the +1 in the length below
                    ' undoes it.
                    curILposUL2 = curILposUL + pdfTextWidth - 1

                    'Convert line 1 IM to origin left bottom-up for AddPDFmoveAbs
                    Call modAFP.AFPcoordinate_GetXYfromIB(curILposUL, curBLposUL1, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, rulePtAx, rulePtAy)
                    'Convert line 2 IM to origin left bottom-up for AddPDFmoveAbs
                    Call modAFP.AFPcoordinate_GetXYfromIB(curILposUL2, curBLposUL2, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, rulePtBx, rulePtBy)

                    'Convert to PDF user coordinates
                    ULpdfXpos1 = ((rulePtAx) * 72) / AFP2PDF_CurrPageState.pgdDPIx
                    ' The corners go through the same rotation-aware conversion and Y flip as the
                    ' text start point, so the underline follows the text's rotation.
                    ULpdfYpos1 = AFP2PDF_CurrPageState.pdfPageHeight - ((rulePtAy) * 72) / AFP2PDF_CurrPageState.pgdDPIy

                    'Convert Length to PDF length
                    ULpdfLength = (((rulePtBx - rulePtAx) + 1) * 72) / AFP2PDF_CurrPageState.pgdDPIx
                    'Convert Width to PDF width
                    ULpdfWidth = (((rulePtBy - rulePtAy) + 1) * 72) / AFP2PDF_CurrPageState.pgdDPIy

                    ' The underline is a filled rectangle in the run's colour, written to the same
                    ' PDF file as the text.
                    Call modPDF.PDFwrite_AddPageObject_Rect("", ULpdfXpos1, ULpdfYpos1, ULpdfLength, ULpdfWidth, ptxColorR, ptxColorG, ptxColorB, AFP2PDF_CurrFileState.pdfFileNumber)

                End If

                ' ------------- Changed 041103 from adding PDF textwidth to adding AFP textwidth
                ptxILpos = ptxILpos + pdfTextWidth

            End If
        End If

    End Sub
#End Region

#Region "Function AFP2PDF_DoBPT2_PTX2_TRN2"
    ''' <summary>
    ''' Does the same placement, repetition, font mapping and scaling as AFP2PDF_DoBPT_PTX_TRN, but
    ''' returns PDF text-stream operators as a string instead of writing page objects. Font,
    ''' horizontal scale and space-add operators are added only when they differ from the
    ''' AFP2PDF_TextStream_Prev* fields. Those fields are then updated, so successive calls rely on
    ''' them carrying over. The caller's trnTxtBytes is not replaced, and an empty run returns ""
    ''' without moving ptxILpos.
    ''' </summary>
    Private Function AFP2PDF_DoBPT2_PTX2_TRN2(ByRef ptxILpos As Integer, ByRef ptxBLpos As Integer, ByVal ptxILrotation As Integer, ByVal ptxBLrotation As Integer, ByVal ptxFontID As Integer, ByRef trnTxtBytes() As Byte, ByVal trnTxtLen As Integer, ByVal ptxColorR As Integer, ByVal ptxColorG As Integer, ByVal ptxColorB As Integer, ByVal originXoffset As Integer, ByVal originYoffset As Integer, ByRef cachedAFPfonts() As AFPfont, ByRef cachedPDFfonts() As PDFfont, ByVal cachedFontMAX As Integer, ByRef cacheMapIndex() As Integer, ByVal mcfAFPfontMaxNum As Integer, ByVal ptxULine As Boolean, ByVal ptxStrike As Boolean, ByVal ptxIntercharAdjust As Integer, ByVal ptxVarSpaceInc As Integer, ByVal ptxRPSrepeatLen As Integer) As String

        Dim i As Integer
        Dim cacheMapFontIdx As Integer
        Dim curILpos As Integer
        Dim curBLpos As Integer
        Dim pdfXpos As Double
        Dim pdfYpos As Double
        Dim PDFhscale As Double
        Dim pdfTextWidth As Double
        Dim pdfTextWidthDiff As Double
        Dim rulePtAx As Integer
        Dim rulePtAy As Integer
        Dim rulePtBx As Integer
        Dim rulePtBy As Integer
        Dim ULpdfXpos1 As Double
        Dim ULpdfYpos1 As Double
        Dim ULpdfLength As Double
        Dim ULpdfWidth As Double
        Dim curILposUL As Integer
        Dim curBLposUL1 As Integer
        Dim curBLposUL2 As Integer
        Dim curILposUL2 As Integer
        Dim newTrnTxtByteArray() As Byte
        Dim defaultTextWidth As Integer
        Dim pdfFontTextWidth As Integer
        Dim pdfFontTextHeight As Integer

        Dim pdfFontName As String
        Dim pdfFontSize As Double
        Dim pdfColorR As Integer
        Dim pdfColorG As Integer
        Dim pdfColorB As Integer
        Dim pdfFontHorzScale As Double
        Dim pdfSpaceAdd As Double

        'Quit if string empty
        If trnTxtLen < 1 Then
            ' An empty result means no operators for this run and no change in position.
            AFP2PDF_DoBPT2_PTX2_TRN2 = ""
            Exit Function
        End If

        'Get starting coordinates in points
        Call modAFP.AFPcoordinate_GetXYfromIB(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, curILpos, curBLpos)

        ' Operators are joined onto this string in output order: font, scale, space-add, origin,
        ' text, and then any underline rectangle.
        Dim returnStr As String = ""

        curILpos = curILpos + originXoffset
        curBLpos = curBLpos + originYoffset
        pdfXpos = (curILpos * 72) / AFP2PDF_CurrPageState.pgdDPIx
        pdfYpos = AFP2PDF_CurrPageState.pdfPageHeight - (curBLpos * 72) / AFP2PDF_CurrPageState.pgdDPIy

        'Get PTX current preferred rotation
        Dim ptxPDFrotation As Integer = ptxILrotation

        'Copy text bytes (expand if REPEAT set)
        If ptxRPSrepeatLen < 1 Then
            ' A repeat length below 1 means the text is used once.
            ptxRPSrepeatLen = trnTxtLen
        End If
        ' The expansion is the same as in the Sub version: whole copies stepped by text length,
        ' then trimmed to the repeat length.
        ReDim newTrnTxtByteArray(ptxRPSrepeatLen + trnTxtLen)
        For i = 0 To ptxRPSrepeatLen - 1 Step trnTxtLen
            Array.Copy(trnTxtBytes, 0, newTrnTxtByteArray, i, trnTxtLen)
        Next i
        ReDim Preserve newTrnTxtByteArray(ptxRPSrepeatLen - 1)
        trnTxtLen = ptxRPSrepeatLen
        ' This local untranslated copy feeds the AFP width measurement; newTrnTxtByteArray may
        ' later be converted to ASCII.
        Dim rptTxtBytes(trnTxtLen - 1) As Byte
        Array.Copy(newTrnTxtByteArray, rptTxtBytes, trnTxtLen)

        'Fill in defaults incase no font found
        pdfFontName = "DEFAULT"
        ' These defaults stay in force when the font is unmapped or has point size 0. That means
        ' the "DEFAULT" font at 10 points, the fixed colour 0, 0, 255, no horizontal scale and no
        ' space-add.
        pdfFontSize = 10
        pdfColorR = 0
        pdfColorG = 0
        pdfColorB = 255
        pdfFontHorzScale = 0
        pdfSpaceAdd = 0

        'Get mapped font index
        If ptxFontID >= 0 AndAlso ptxFontID <= mcfAFPfontMaxNum AndAlso cacheMapIndex IsNot Nothing AndAlso ptxFontID <= UBound(cacheMapIndex) Then
            cacheMapFontIdx = cacheMapIndex(ptxFontID)

            ' The mapped font's name, size, space-add and the run's colour are taken only when the
            ' index is not -1 and the point size is not 0.
            If cacheMapFontIdx <> -1 AndAlso cachedPDFfonts(cacheMapFontIdx).fntPointSize <> 0 Then
                pdfFontName = cachedPDFfonts(cacheMapFontIdx).fntFontName
                pdfFontSize = cachedPDFfonts(cacheMapFontIdx).fntPointSize
                pdfColorR = ptxColorR
                pdfColorG = ptxColorG
                pdfColorB = ptxColorB
                pdfSpaceAdd = cachedAFPfonts(cacheMapFontIdx).pdfSpaceAdd
                If cachedAFPfonts(cacheMapFontIdx).dpiX = 0 Then
                    ' With no font DPI, space-add becomes pdfSpaceAdd × NominalVSize / 1000, as
                    ' the page DPI cancels. Unlike the Sub version, the font's own point size is
                    ' still used whatever its file name.
                    pdfSpaceAdd = cachedAFPfonts(cacheMapFontIdx).pdfSpaceAdd * ((cachedAFPfonts(cacheMapFontIdx).NominalVSize * AFP2PDF_CurrPageState.pgdDPIx) / 72000) * (72 / AFP2PDF_CurrPageState.pgdDPIx)
                End If
            End If
        Else
            ' An out-of-range ID is marked -1 so the fallback block below handles it.
            cacheMapFontIdx = -1
        End If

        'If valid font not found then measure and add NO-FONT text
        If cacheMapFontIdx = -1 Then
            'Convert Text To ASCII Or Latin1
            If ArrayB_IsEBCDIC(newTrnTxtByteArray, trnTxtLen) = True Then
                Call modAFP.AFP_ebcdic2ascii_Bytes(newTrnTxtByteArray, trnTxtLen)
            Else
                'Leave as LATIN1 (Necessary Accents for Spanish and other Latin languages)
            End If

            'BOTTOM LEFT corner
            Call modDC.TTF_GetTextDimensions_Bytes(newTrnTxtByteArray, trnTxtLen, "Courier New", 10, False, False, False, False, pdfFontTextWidth, pdfFontTextHeight)
            ' The Courier New 10-point width in points is turned into page units for the advance.
            ' For example, 60 points at 240 DPI gives 200.
            defaultTextWidth = ((pdfFontTextWidth * AFP2PDF_CurrPageState.pgdDPIx) / 72)
            pdfTextWidth = defaultTextWidth

            'Add default text to stream
            If AFP2PDF_TextStream_PrevFontID <> pdfFontName Or AFP2PDF_TextStream_PrevFontSize <> pdfFontSize Then
                ' A set-font operator is emitted only when the name or size differs from the last
                ' one output, so runs in the same font share one.
                returnStr = returnStr & modPDF.PDF_BuildStreamEntryEx_Text_SetFont(pdfFontName, pdfFontSize)
                AFP2PDF_TextStream_PrevFontID = pdfFontName
                AFP2PDF_TextStream_PrevFontSize = pdfFontSize
            End If
            ' The fallback run's scale is 0, so a scale operator appears only if a scale other
            ' than 0 was emitted last.
            If AFP2PDF_TextStream_PrevHScale <> pdfFontHorzScale Then
                returnStr = returnStr & modPDF.PDF_BuildStreamEntryEx_Text_SetHScale(pdfFontHorzScale)
                AFP2PDF_TextStream_PrevHScale = pdfFontHorzScale
            End If
            ' Space-add follows the same on-change rule, and the tracking field is updated so the
            ' next run can compare.
            If AFP2PDF_TextStream_PrevSpaceAdd <> pdfSpaceAdd Then
                returnStr = returnStr & modPDF.PDF_BuildStreamEntryEx_Text_SetAdditionalSpaceWidth(pdfSpaceAdd)
                AFP2PDF_TextStream_PrevSpaceAdd = pdfSpaceAdd
            End If
            ' Each run sets its own text origin at its start point in points.
            returnStr = returnStr & modPDF.PDF_BuildStreamEntryEx_Text_SetTransformOffset(pdfXpos, pdfYpos)
            ' The text is added as bytes after any EBCDIC conversion.
            returnStr = returnStr & modPDF.PDF_BuildStreamEntryEx_Text_AddText(newTrnTxtByteArray, trnTxtLen)
            ' The fallback advance is the measured default width; no underline is drawn for
            ' unmapped fonts.
            ptxILpos = ptxILpos + pdfTextWidth
        End If

        ' The -1 case handled above matches neither branch here, so its bytes are never converted
        ' twice.
        If cacheMapFontIdx > cachedFontMAX Then
            'Convert Text To ASCII Or Latin1
            If ArrayB_IsEBCDIC(newTrnTxtByteArray, trnTxtLen) = True Then
                Call modAFP.AFP_ebcdic2ascii_Bytes(newTrnTxtByteArray, trnTxtLen)
            Else
                'Leave as LATIN1 (Necessary Accents for Spanish and other Latin languages)
            End If
        ElseIf cacheMapFontIdx <> -1 Then
            ' The same test as the Sub version: conversion is considered only when the font's file
            ' name is not the current AFP file's name.
            If cachedPDFfonts(cacheMapFontIdx).fntFileName <> AFP2PDF_CurrFileState.afpFileName Then
                If cachedAFPfonts(cacheMapFontIdx).DefaultCharVal <> 32 And cachedAFPfonts(cacheMapFontIdx).SpaceCharVal <> 32 Then
                    ' A default or space character of 64 forces conversion. Otherwise the EBCDIC
                    ' test decides, and a value of 32 in either leaves the text unconverted.
                    If cachedAFPfonts(cacheMapFontIdx).DefaultCharVal = 64 Or cachedAFPfonts(cacheMapFontIdx).SpaceCharVal = 64 Then
                        'Convert Text To ASCII Or Latin1
                        Call modAFP.AFP_ebcdic2ascii_Bytes(newTrnTxtByteArray, trnTxtLen)
                    Else
                        'Convert Text To ASCII Or Latin1
                        If ArrayB_IsEBCDIC(newTrnTxtByteArray, trnTxtLen) = True Then
                            Call modAFP.AFP_ebcdic2ascii_Bytes(newTrnTxtByteArray, trnTxtLen)
                        Else
                            'Leave as LATIN1 (Necessary Accents for Spanish and other Latin languages)
                        End If
                    End If
                End If
            End If
        End If

        ' Everything from here to the advance applies only to mapped fonts. The font and colour
        ' settings come from the defaults block, so a point-size-0 font still emits the "DEFAULT"
        ' settings.
        If cacheMapFontIdx <> -1 Then
            ' For point size 0 only the default width is measured. PDFhscale is never assigned on
            ' this path, so it stays 0.
            If cachedPDFfonts(cacheMapFontIdx).fntPointSize = 0 Then
                'BOTTOM LEFT corner
                Call modDC.TTF_GetTextDimensions_Bytes(newTrnTxtByteArray, trnTxtLen, "Courier New", 10, False, False, False, False, pdfFontTextWidth, pdfFontTextHeight)
                defaultTextWidth = ((pdfFontTextWidth * AFP2PDF_CurrPageState.pgdDPIx) / 72)
                pdfTextWidth = defaultTextWidth
            Else
                'Get AFP text width
                pdfTextWidth = AFP2PDF_DoBPT_PTX_TRN_GetTextWidth_AFP(rptTxtBytes, trnTxtLen, cachedAFPfonts(cacheMapFontIdx), ptxIntercharAdjust, ptxVarSpaceInc, AFP2PDF_CurrPageState.pgdDPIx)

                'Get BASE PDF width
                pdfTextWidthDiff = AFP2PDF_DoBPT_PTX_TRN_GetTextWidth_PDF(newTrnTxtByteArray, trnTxtLen, cachedPDFfonts(cacheMapFontIdx), cachedAFPfonts(cacheMapFontIdx), AFP2PDF_CurrPageState.pgdDPIx)

                '+++
                'check newTrnTxtByteArray() for characters lower than FirstChar
                '(These may have been used as the non-printing placeholder in AFP or characters ignored by AFP
                'As a work-around, change these characters to spaces which follows the upper font-mapping)
                For i = 0 To newTrnTxtByteArray.Length - 1
                    ' The substitution runs after both widths are measured, so it changes only the
                    ' bytes added to the stream.
                    If newTrnTxtByteArray(i) < cachedPDFfonts(cacheMapFontIdx).FirstCharVal Then
                        newTrnTxtByteArray(i) = &H20
                    End If
                Next i
                '++++

                If pdfTextWidthDiff = 0 Then
                    ' A zero PDF width gives a scale of 0 and avoids dividing by zero.
                    PDFhscale = 0
                Else
                    If cachedAFPfonts(cacheMapFontIdx).dpiX = 0 Then
                        ' With no font DPI the scale is AFP inches over PDF inches, times 100. For
                        ' example, 2 inches against 1.667 inches gives 120.
                        PDFhscale = ((pdfTextWidth / AFP2PDF_CurrPageState.pgdDPIx) / (pdfTextWidthDiff / 72)) * 100
                    Else
                        ' With a font DPI, the PDF width is turned into font units first. For
                        ' example, 72 points at 240 DPI is 240 units, and an AFP width of 264
                        ' gives 110.
                        PDFhscale = ((pdfTextWidth / (pdfTextWidthDiff * cachedAFPfonts(cacheMapFontIdx).dpiX / 72)) * 100)
                    End If
                End If
            End If

            ' The computed scale is handed to the on-change check below, so identical scales
            ' across runs emit one operator.
            pdfFontHorzScale = PDFhscale

            'Changed to output string

            'Set font
            If AFP2PDF_TextStream_PrevFontID <> pdfFontName Or AFP2PDF_TextStream_PrevFontSize <> pdfFontSize Then
                ' The font name and size compared here are the defaults or the mapped font chosen
                ' earlier.
                returnStr = returnStr & modPDF.PDF_BuildStreamEntryEx_Text_SetFont(pdfFontName, pdfFontSize)
                AFP2PDF_TextStream_PrevFontID = pdfFontName
                AFP2PDF_TextStream_PrevFontSize = pdfFontSize
            End If
            'Set hscale (width)
            If AFP2PDF_TextStream_PrevHScale <> pdfFontHorzScale Then
                ' The scale operator is emitted only when it differs from the last scale written.
                returnStr = returnStr & modPDF.PDF_BuildStreamEntryEx_Text_SetHScale(pdfFontHorzScale)
                AFP2PDF_TextStream_PrevHScale = pdfFontHorzScale
            End If
            'Set additional intercharacter width
            If AFP2PDF_TextStream_PrevSpaceAdd <> pdfSpaceAdd Then
                ' Space-add is emitted only on change, mirroring the font and scale checks.
                returnStr = returnStr & modPDF.PDF_BuildStreamEntryEx_Text_SetAdditionalSpaceWidth(pdfSpaceAdd)
                AFP2PDF_TextStream_PrevSpaceAdd = pdfSpaceAdd
            End If
            'Set horizontal/vertical transform origin
            returnStr = returnStr & modPDF.PDF_BuildStreamEntryEx_Text_SetTransformOffset(pdfXpos, pdfYpos)
            'Add text to stream
            returnStr = returnStr & modPDF.PDF_BuildStreamEntryEx_Text_AddText(newTrnTxtByteArray, trnTxtLen)

            ' The width is rescaled from font DPI to page DPI, because the underline end and the
            ' advance are in page units. For example, 300 at 240 DPI becomes 1800 at 1440 DPI.
            If cachedAFPfonts(cacheMapFontIdx).dpiX <> 0 Then
                pdfTextWidth = ((pdfTextWidth * AFP2PDF_CurrPageState.pgdDPIx) / cachedAFPfonts(cacheMapFontIdx).dpiX)
            End If

            ' The underline is placed from the cached font's ULpos and ULwidth, starting at the
            ' unmoved ptxILpos. It must therefore be built before the advance.
            If ptxULine = True Then
                'Get IM coordinates for line 1 (upper left)
                curILposUL = ptxILpos
                ' ULpos is added to the baseline position, and ULwidth gives the opposite edge of
                ' the underline.
                curBLposUL1 = ptxBLpos + cachedAFPfonts(cacheMapFontIdx).ULpos

                'Get IM coordinates for line 2 (lower right)
                curBLposUL2 = curBLposUL1 + cachedAFPfonts(cacheMapFontIdx).ULwidth
                ' The end point is inclusive, hence -1; the length below adds 1 back.
                curILposUL2 = curILposUL + pdfTextWidth - 1

                'Convert line 1 IM to origin left bottom-up for AddPDFmoveAbs
                Call modAFP.AFPcoordinate_GetXYfromIB(curILposUL, curBLposUL1, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, rulePtAx, rulePtAy)
                'Convert line 2 IM to origin left bottom-up for AddPDFmoveAbs
                Call modAFP.AFPcoordinate_GetXYfromIB(curILposUL2, curBLposUL2, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, rulePtBx, rulePtBy)

                'Convert to PDF user coordinates
                ULpdfXpos1 = ((rulePtAx) * 72) / AFP2PDF_CurrPageState.pgdDPIx
                ' Both corners are converted with the text's rotation, then Y is flipped to PDF's
                ' bottom-up axis.
                ULpdfYpos1 = AFP2PDF_CurrPageState.pdfPageHeight - ((rulePtAy) * 72) / AFP2PDF_CurrPageState.pgdDPIy

                'Convert Length to PDF length
                ULpdfLength = (((rulePtBx - rulePtAx) + 1) * 72) / AFP2PDF_CurrPageState.pgdDPIx
                'Convert Width to PDF width
                ULpdfWidth = (((rulePtBy - rulePtAy) + 1) * 72) / AFP2PDF_CurrPageState.pgdDPIy

                ' The underline rectangle goes into the same returned string, after the text, in
                ' the run's colour.
                returnStr = returnStr & modPDF.PDF_BuildStreamEntryEx_Text_AddRect(ULpdfXpos1, ULpdfYpos1, ULpdfLength, ULpdfWidth, ptxColorR, ptxColorG, ptxColorB)
            End If

            ' ------------- Changed 041103 from adding PDF textwidth to adding AFP textwidth
            ptxILpos = ptxILpos + pdfTextWidth
        End If

        ' The caller receives all operators for this run, or just the changed settings plus the
        ' text when nothing else applies.
        AFP2PDF_DoBPT2_PTX2_TRN2 = returnStr

    End Function
#End Region

#Region "Sub AFP2PDF_DoBPT_PTX_DIR"
    ''' <summary>
    ''' Draws an AFP rule as a filled rectangle straight into the PDF file. The start position goes
    ''' through the rotation-aware conversion, then AFP_GetDIRrect builds the rule's corners from
    ''' its length and width. The corners are scaled to points and Y is flipped. ptxILpos is ByVal,
    ''' so drawing a rule never moves the caller's text position.
    ''' </summary>
    Private Sub AFP2PDF_DoBPT_PTX_DIR(ByVal dirRuleLength As Integer, ByVal dirRuleWidth As Integer, ByVal ptxILpos As Integer, ByVal ptxBLpos As Integer, ByVal ptxILrotation As Integer, ByVal ptxBLrotation As Integer, ByVal ptxColorR As Integer, ByVal ptxColorG As Integer, ByVal ptxColorB As Integer, ByVal originXoffset As Integer, ByVal originYoffset As Integer)

        Dim curILposTL As Integer
        Dim curBLposTL As Integer
        Dim dirILposTL As Integer
        Dim dirBLposTL As Integer
        Dim dirILposBR As Integer
        Dim dirBLposBR As Integer
        Dim pdfXpos As Double
        Dim pdfYpos As Double
        Dim pdfWidth As Double
        Dim pdfLength As Double
        Dim pdfDPIx As Double
        Dim pdfDPIy As Double

        'Don't draw if currently suppressed
        If AFP2PDF_CurrTextState.SupressionEnabled = True Then
            ' Nothing is drawn while suppression is active in the current text state.
            Exit Sub
        End If

        'Get current AFP coordinates in IM
        Call modAFP.AFPcoordinate_GetXYfromIB(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, curILposTL, curBLposTL)

        'Convert AFP coordinates to PDF coordinates
        Call modAFP.AFP_GetDIRrect(curILposTL, curBLposTL, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, ptxILrotation, ptxBLrotation, dirRuleLength, dirRuleWidth, dirILposTL, dirBLposTL, dirILposBR, dirBLposBR)

        'Convert INCHES To PDF POINTS in User space
        pdfDPIx = 72 / AFP2PDF_CurrPageState.pgdDPIx

        ' When both DPIs are equal, the X factor is reused for Y.
        If AFP2PDF_CurrPageState.pgdDPIx = AFP2PDF_CurrPageState.pgdDPIy Then
            pdfDPIy = pdfDPIx
        Else
            pdfDPIy = 72 / AFP2PDF_CurrPageState.pgdDPIy
        End If

        ' The origin offsets are added after the corners are built, in page units, and then
        ' scaled. For example, 240 at 240 DPI with zero offset gives 72 points.
        pdfXpos = (dirILposTL + originXoffset) * pdfDPIx
        ' Y is measured from the top-left corner and flipped so PDF's bottom-up axis places the
        ' rectangle correctly.
        pdfYpos = AFP2PDF_CurrPageState.pdfPageHeight - ((dirBLposTL + originYoffset) * pdfDPIy)

        ' The size is the plain corner difference, with no +1, unlike the underline rectangles in
        ' the text methods.
        pdfLength = ((dirILposBR) - dirILposTL) * pdfDPIx
        pdfWidth = ((dirBLposBR) - dirBLposTL) * pdfDPIy

        ' The rule is written with the caller's colour to the current PDF file.
        Call modPDF.PDFwrite_AddPageObject_Rect("", pdfXpos, pdfYpos, pdfLength, pdfWidth, ptxColorR, ptxColorG, ptxColorB, AFP2PDF_CurrFileState.pdfFileNumber)

    End Sub
#End Region

#Region "Sub AFP2PDF_DoBPT2_PTX2_DIR2 - Return String"
    ''' <summary>
    ''' Computes the same rule rectangle as AFP2PDF_DoBPT_PTX_DIR but returns it as a stream
    ''' operator string instead of writing a page object. It returns "" while suppression is active.
    ''' </summary>
    Private Function AFP2PDF_DoBPT2_PTX2_DIR2(ByVal dirRuleLength As Integer, ByVal dirRuleWidth As Integer, ByVal ptxILpos As Integer, ByVal ptxBLpos As Integer, ByVal ptxILrotation As Integer, ByVal ptxBLrotation As Integer, ByVal ptxColorR As Integer, ByVal ptxColorG As Integer, ByVal ptxColorB As Integer, ByVal originXoffset As Integer, ByVal originYoffset As Integer) As String

        Dim curILposTL As Integer
        Dim curBLposTL As Integer
        Dim dirILposTL As Integer
        Dim dirBLposTL As Integer
        Dim dirILposBR As Integer
        Dim dirBLposBR As Integer
        Dim pdfXpos As Double
        Dim pdfYpos As Double
        Dim pdfWidth As Double
        Dim pdfLength As Double
        Dim pdfDPIx As Double
        Dim pdfDPIy As Double

        'Don't draw if currently suppressed
        If AFP2PDF_CurrTextState.SupressionEnabled = True Then
            ' An empty string means no rectangle for this rule.
            Return ""
        End If

        'Get current AFP coordinates in IM
        Call modAFP.AFPcoordinate_GetXYfromIB(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, curILposTL, curBLposTL)

        'Convert AFP coordinates to PDF coordinates
        Call modAFP.AFP_GetDIRrect(curILposTL, curBLposTL, AFP2PDF_CurrPageState.pgdWidth, AFP2PDF_CurrPageState.pgdHeight, ptxILrotation, ptxBLrotation, dirRuleLength, dirRuleWidth, dirILposTL, dirBLposTL, dirILposBR, dirBLposBR)

        'Convert INCHES To PDF POINTS in User space
        pdfDPIx = 72 / AFP2PDF_CurrPageState.pgdDPIx

        ' Equal DPIs reuse the X factor, as in the Sub version.
        If AFP2PDF_CurrPageState.pgdDPIx = AFP2PDF_CurrPageState.pgdDPIy Then
            pdfDPIy = pdfDPIx
        Else
            pdfDPIy = 72 / AFP2PDF_CurrPageState.pgdDPIy
        End If

        ' The offsets are added to the corner in page units before scaling, and Y is flipped to
        ' PDF's bottom-up axis.
        pdfXpos = (dirILposTL + originXoffset) * pdfDPIx
        pdfYpos = AFP2PDF_CurrPageState.pdfPageHeight - ((dirBLposTL + originYoffset) * pdfDPIy)

        ' Length and width are corner differences scaled by each axis's factor.
        pdfLength = ((dirILposBR) - dirILposTL) * pdfDPIx
        pdfWidth = ((dirBLposBR) - dirBLposTL) * pdfDPIy

        Dim rturnStr As String = ""
        ' The rectangle operators use the caller's colour.
        rturnStr = modPDF.PDF_BuildStreamEntryEx_Text_AddRect(pdfXpos, pdfYpos, pdfLength, pdfWidth, ptxColorR, ptxColorG, ptxColorB)
        AFP2PDF_DoBPT2_PTX2_DIR2 = rturnStr

    End Function
#End Region

#Region "Sub AFP2PDF_DoMCF"
    ''' <summary>
    ''' Builds cacheMapFontIDs, which maps each local font ID in a map-coded-font field to an index
    ''' in cachedAFPfonts, or -1 when no name matches. The field's bytes are read from the AFP file
    ''' at fieldOffset and parsed according to fieldType. Each ID's name is turned into ASCII and
    ''' looked up by exact name. The text methods then use this map to turn a text font ID into a
    ''' cached font. mcfHighestFontNum is returned as the highest ID parsed, or -1 when nothing was
    ''' parsed.
    ''' </summary>
    Private Sub AFP2PDF_DoMCF(ByVal fieldOffset As Long, ByVal fieldLength As Integer, ByVal fieldType As Integer, ByRef cachedAFPfonts() As AFPfont, ByRef cachedFontMAX As Integer, ByRef cacheMapFontIDs() As Integer, ByRef mcfHighestFontNum As Integer)

        Dim i As Integer
        Dim j As Integer
        Dim n As Integer
        Dim fullFontName As String

        'FNC=10 for encoded font ID
        Dim mcfFontFullName() As String
        'FNC=16 for character set name
        Dim mcfCharSetName() As String
        'FNC=16 for code page name
        Dim mcfCodePageName() As String

        Dim mcfTextOrientation(0) As Double
        Dim mcfBytesUsed As Integer

        'Note: Internal counter mcfHighestFontNum always starts at 0 no matter which type font ID is used
        '      as a result, it must add 1 when used as a bounds counter

        mcfHighestFontNum = -1

        ' The buffer is sized to fieldLength, and that many bytes are read from the AFP file at
        ' fieldOffset.
        Dim mcfByteArray(fieldLength - 1) As Byte
        Call modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, fieldOffset, -1, mcfByteArray)

        ' The name arrays start with one element; the parsing calls receive them ByRef and fill
        ' them.
        ReDim mcfFontFullName(0)
        ReDim mcfCharSetName(0)
        ReDim mcfCodePageName(0)

        'Load MCF fields into 1st LOAD
        If fieldType = &HD3AB8A Then
            ' The first type code is parsed by AFP_GetMCFinfo_Bytes, which also fills text
            ' orientation. The second is parsed by AFP_GetMCF1info_Bytes. Any other type leaves
            ' mcfBytesUsed at 0.
            Call modAFP.AFP_GetMCFinfo_Bytes(mcfByteArray, fieldLength, mcfFontFullName, mcfCharSetName, mcfCodePageName, mcfTextOrientation, mcfBytesUsed, mcfHighestFontNum)
        ElseIf fieldType = &HD3B18A Then
            Call modAFP.AFP_GetMCF1info_Bytes(mcfByteArray, fieldLength, mcfFontFullName, mcfCharSetName, mcfCodePageName, mcfBytesUsed, mcfHighestFontNum)
        Else
            'UNSUPPORTED MCF TYPE
        End If

        ' When nothing was parsed, the map shrinks to a single element and the highest ID becomes
        ' -1, so later lookups fall through to the no-font path.
        If mcfBytesUsed < 1 Then
            ReDim cacheMapFontIDs(0)
            mcfHighestFontNum = -1
        Else
            ' Preserve keeps existing entries. An ID with neither a full name nor both charset and
            ' code page names keeps whatever value the array already held.
            ReDim Preserve cacheMapFontIDs(mcfHighestFontNum)

            For j = 0 To mcfHighestFontNum
                ' A non-zero length counts as True, so a full font name takes precedence over the
                ' charset/code page pair.
                If Len(mcfFontFullName(j)) Then
                    ' Chr(255) padding is removed before converting from EBCDIC and trimming, so
                    ' the key can match the cached font's name text.
                    fullFontName = Trim$(modAFP.AFP_ebcdic2ascii_String(Replace(mcfFontFullName(j), Chr(255), "")))
                    n = -1
                    ' The cached fonts are searched in order, and the first exact name match wins.
                    ' If nothing matches, n stays -1.
                    For i = 0 To cachedFontMAX
                        If cachedAFPfonts(i).fntFontName = fullFontName Then
                            n = i
                            Exit For
                        End If
                    Next i
                    cacheMapFontIDs(j) = n

                ElseIf mcfCharSetName(j) <> "" And mcfCodePageName(j) <> "" Then

                    ' ------ Full Font Name = Character Set:Code Page

                    fullFontName = Trim$(modAFP.AFP_ebcdic2ascii_String(Replace(mcfCharSetName(j), Chr(255), ""))) & ":" & Trim$(modAFP.AFP_ebcdic2ascii_String(Replace(mcfCodePageName(j), Chr(255), "")))
                    ' Here the key is "charset:codepage", built the same way, and it must equal a
                    ' cached font name exactly.
                    n = -1
                    For i = 0 To cachedFontMAX
                        If cachedAFPfonts(i).fntFontName = fullFontName Then
                            n = i
                            Exit For
                        End If
                    Next i
                    ' An unmatched pair also records -1.
                    cacheMapFontIDs(j) = n
                End If
            Next j
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Shifts a whole byte array right by shiftCount bits, growing it by one byte to catch the bits
    ''' that fall off the last byte. Bytes are handled from last to first so each byte's low bits
    ''' land in the high bits of the next byte after that byte has already been shifted. For
    ''' example, {&amp;H03} shifted by 1 gives {&amp;H01, &amp;H80} and byteCount 2. The trace holds
    ''' for shift counts 0 through 8.
    ''' </summary>
    Private Sub ArrayB_ShiftBitsRight(ByRef byteArray() As Byte, ByRef byteCount As Integer, ByVal shiftCount As Integer)

        Dim i As Integer
        Dim shrinkimum As Integer
        Dim carryBits As Integer

        'Move array up to avoid overloading 8 bytes
        ReDim Preserve byteArray(byteCount)

        For i = byteCount - 1 To 0 Step -1
            'Shift bits for this byte and store remainder
            shrinkimum = CInt(2 ^ shiftCount)
            ' The carry is the low shiftCount bits, which move to the top of the next byte.
            carryBits = byteArray(i) Mod shrinkimum
            byteArray(i) = byteArray(i) - carryBits
            byteArray(i) = byteArray(i) \ shrinkimum
            'Now add previous byte shift bit with carry bits
            byteArray(i + 1) = byteArray(i + 1) Or CByte(carryBits * (2 ^ (8 - shiftCount)))
        Next i
        ' The count grows by one to cover the added byte.
        byteCount = byteCount + 1
    End Sub

#Region "Function ArrayB_FindNonMatchingByte"
    ''' <summary>
    ''' Scans from startIdx up to byteArrayLen - 1 and returns the index of the first byte that is
    ''' not compareVal. It returns -1 when every byte matches or when startIdx is at or past
    ''' byteArrayLen. For example, {32, 32, 65} with compareVal 32 from index 0 gives 2.
    ''' </summary>
    Public Function ArrayB_FindNonMatchingByte(ByRef byteArray() As Byte, ByVal startIdx As Integer, ByVal byteArrayLen As Integer, ByVal compareVal As Byte) As Integer
        '*******************************************************
        'START: ArrayB_FindNonMatchingByte
        '   05/2003 - New function
        '*******************************************************

        Dim i As Integer
        Dim nonMatchPos As Integer

        'Return the first index of a non-matching byte
        nonMatchPos = -1
        ' The upper bound is byteArrayLen, not the array's own length, so bytes past that length
        ' are never checked.
        For i = startIdx To byteArrayLen - 1
            If byteArray(i) <> compareVal Then
                nonMatchPos = i
                Exit For
            End If
        Next i

        ArrayB_FindNonMatchingByte = nonMatchPos

    End Function
#End Region


End Class
