Partial Friend Class clsAFP

    'TRIPLETs
    '--------
    'Triplet Definition (General Triplet Format)
    'X'02'   Length of the triplet, including the length byte  (byte 0)
    'xx      Type of triplet                                  (byte 1)
    'xxxxx... Data portion of the triplet                    (byte 2-x)

    'Structured field identifiers (Begin/End Coded Font)
    '-----------------------------------------------------
    ''' <summary>
    ''' Identifiers are three-byte values written in decimal; for example 13871242 is hex D3A88A.
    ''' Each End identifier equals its Begin identifier plus 256, so only the middle byte changes.
    ''' </summary>

    'Structured field identifiers (Coded Font Control / Index)
    '-----------------------------------------------------
    Public Const AFP_CFC As Int32 = 13870986

    'Structured field identifiers (Begin/End Font)
    '-----------------------------------------------------
    Public Const AFP_EFN As Int32 = 13871497

    'Structured field identifiers (Begin/End Code Page)
    '-----------------------------------------------------

    'Structured field identifiers (within a code page):
    '   AFP_CPC  Code Page Control
    '   AFP_CPI  Code Page Index (character names and code points)
    '   AFP_CPD  Code Page Descriptor

    'Length of the name field in the code page descriptor


    ''' <summary>
    ''' Returns the banner as one string: page "J-BANR" with nine text lines, plus a blank back page
    ''' "J-BANR2" when makeDuplex is set. Positions are inches times pgDPI, rounded by CInt.
    ''' </summary>
    Public Function QESP_BuildBannerPage(ByVal afpFileName As String, _
                                ByVal postalSplitCode As String, _
                                ByVal postalSplitCost As String, _
                                ByVal makeDuplex As Boolean, _
                                ByVal bannerCodedFontName As String, _
                                ByVal pgWidth As Integer, _
                                ByVal pgHeight As Integer, _
                                ByVal pgDPI As Integer) As String
        '---------------------------------------------------------------------
        'This routine builds a psuedo-MODCA object string tailored to produce 
        ' a simple banner page (with AFP filename, date/time & postage code).
        '---------------------------------------------------------------------

        Dim currPgWidth_DPIx_UOW As Integer
        Dim currPgHeight_DPIy_UOW As Integer
        Dim currPgDPIx As Integer
        Dim currPgDPIy As Integer
        Dim iLen As Integer
        Dim Fnames(1) As String
        Dim Fprefs(1) As String
        Dim Fweights(1) As String

        'Locate position of localName within raw filename string:
        iLen = InStrRev(afpFileName, "\")
        ' InStrRev returns 0 when there is no backslash, so Mid then starts at 1 and keeps the
        ' whole name.
        afpFileName = Mid(afpFileName, iLen + 1)

        'Establish DPI of banner page (same as for current page):
        currPgDPIx = pgDPI
        currPgDPIy = pgDPI
        currPgWidth_DPIx_UOW = pgWidth
        currPgHeight_DPIy_UOW = pgHeight

        Dim pageStr As String    'string holding the page description

        'Init pageStr to zero-length string (so we can add to it later):
        pageStr = ""
        ' Only element 1 of the font arrays is used.
        Fnames(1) = bannerCodedFontName

        'Gen banner page
        pageStr += AFP_BuildBPGstring("J-BANR", "", -1, -1)
        pageStr += AFP_BuildBAGstring("")
        ' Without a font name no font map is written.
        If Fnames(1) <> "" Then
            pageStr += AFP_BuildMCFstring(Fnames, Fprefs, Fweights, 1, 1)
        End If

        'Build page descriptor with current page's DPI values
        pageStr += AFP_BuildPGDstring(currPgWidth_DPIx_UOW, _
                                      currPgHeight_DPIy_UOW, _
                                      currPgDPIx, _
                                      currPgDPIy)
        pageStr += AFP_BuildEAGstring(CStr(Chr(255)) & CStr(Chr(255)))

        'Build BEGIN PRESENTATION TEXT object (BPT)
        pageStr += AFP_BuildBPTstring("")
        'Build several Presentation-Text-X (PTX) strings on the banner page
        pageStr += AFP_BuildPTXstring_Text(1, "BANNER PAGE", CInt(0.75 * pgDPI), CInt(0.33 * pgDPI), 0, False, False, False, 8, -1)
        ' All lines sit at x = 0.75 in. Three "BANNER PAGE" lines are near the top (0.33, 0.54,
        ' 0.75 in), the details are at 1.32 to 2.85 in, and three more banner lines are at 7.33 to
        ' 7.75 in. Example at 300 DPI: 0.33 in becomes 99 dots and 7.75 in becomes 2325.
        pageStr += AFP_BuildPTXstring_Text(1, "BANNER PAGE", CInt(0.75 * pgDPI), CInt(0.54 * pgDPI), 0, False, False, False, 8, -1)
        pageStr += AFP_BuildPTXstring_Text(1, "BANNER PAGE", CInt(0.75 * pgDPI), CInt(0.75 * pgDPI), 0, False, False, False, 8, -1)
        pageStr += AFP_BuildPTXstring_Text(1, "File = " & afpFileName, CInt(0.75 * pgDPI), CInt(1.32 * pgDPI), 0, False, False, False, 8, -1)
        ' DateString and TimeString read the machine clock at build time, so every call stamps the
        ' current moment.
        pageStr += AFP_BuildPTXstring_Text(1, "Date/Time = " & DateString & "  " & TimeString, CInt(0.75 * pgDPI), CInt(1.5 * pgDPI), 0, False, False, False, 8, -1)
        pageStr += AFP_BuildPTXstring_Text(1, "Postage Code = " & postalSplitCode & ".   Set meter to " & postalSplitCost, CInt(0.75 * pgDPI), CInt(2.85 * pgDPI), 0, False, False, False, 8, -1)
        pageStr += AFP_BuildPTXstring_Text(1, "BANNER PAGE", CInt(0.75 * pgDPI), CInt(7.33 * pgDPI), 0, False, False, False, 8, -1)
        pageStr += AFP_BuildPTXstring_Text(1, "BANNER PAGE", CInt(0.75 * pgDPI), CInt(7.54 * pgDPI), 0, False, False, False, 8, -1)
        pageStr += AFP_BuildPTXstring_Text(1, "BANNER PAGE", CInt(0.75 * pgDPI), CInt(7.75 * pgDPI), 0, False, False, False, 8, -1)
        'End presentation text object (EPT)
        pageStr += AFP_BuildEPTstring("")
        pageStr += AFP_BuildEPGstring("J-BANR")

        'create another pageName for 2nd side of page:
        If makeDuplex Then
            ' The back side repeats the page size and resolution but has no font map and no text.
            pageStr += AFP_BuildBPGstring("J-BANR2", "", -1, -1)
            pageStr += AFP_BuildBAGstring("")
            pageStr += AFP_BuildPGDstring(currPgWidth_DPIx_UOW, _
                                          currPgHeight_DPIy_UOW, _
                                          currPgDPIx, _
                                          currPgDPIy)
            pageStr += AFP_BuildEAGstring(CStr(Chr(255)) & CStr(Chr(255)))
            pageStr += AFP_BuildEPGstring("J-BANR2")
        End If

        QESP_BuildBannerPage = pageStr
    End Function

    ''' <summary>
    ''' Builds the inserter mark column for one page as a presentation text object. Its name is
    ''' "J-OMR-" plus the cycle number in two digits, taken before the cycle bits are used up below.
    ''' There are twelve slots from the bottom up: bottom mark, optional end-of-chapter, four cycle
    ''' bits, optional zip/tray, the always-drawn 1-up mark, then one slot per insert flag.
    ''' </summary>
    Public Function QESP_BuildPTXforOMR_Cycle15(ByVal currPageQESP As String, _
                                            ByVal currQESPcycler As Integer, _
                                            ByVal yPos_OfBottomMark_Inches As Double, _
                                            ByVal omrXpos_Inches As Double, _
                                            ByVal currPageWidth As Integer, _
                                            ByVal currPageHeight As Integer, _
                                            ByVal currPageDPIx As Integer, _
                                            ByVal currPageDPIy As Integer, _
                                            ByVal omrLineSpacing_Inches As Double, _
                                            ByVal omrLineThickness_Inches As Double, _
                                            ByVal omrLineLength_Inches As Double, _
                                            ByVal omrIncludeEOCbar As Boolean, _
                                            ByVal omrIncludeZIPTRAYbar As Boolean) As String

        Dim i As Integer
        Dim QESP_insertions As String
        Dim currYpos As Double
        Dim currXPos As Integer
        Dim lineThickness As Double
        Dim lineSpacing As Double

        'Extract needed variables from the QESP string:
        QESP_insertions = QESP_GetPkgInsertions(currPageQESP)

        'Set variables aside for calculations:
        lineSpacing = omrLineSpacing_Inches * currPageDPIy
        lineThickness = omrLineThickness_Inches * currPageDPIy
        'Convert the Inches values to corresponding DPI values:
        currYpos = yPos_OfBottomMark_Inches * currPageDPIy
        ' Assigning the Double to an Integer rounds to the nearest dot, with halves going to the
        ' even value.
        currXPos = omrXpos_Inches * currPageDPIx

        'Create presentation text object:
        QESP_BuildPTXforOMR_Cycle15 = AFP_BuildBPTstring("J-OMR-" & Format(currQESPcycler, "00"))

        'start POSITION 1 mark [bottom mark]:
        QESP_BuildPTXforOMR_Cycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 3)
        ' Marks stack upward. Each rectangle spans lineThickness above currYpos, and y drops by
        ' lineSpacing per slot. Example: at 300 DPI, a bottom mark at 10 in with spacing 1/6 in
        ' and thickness 0.02 in is drawn from y 2994 to 3000, and the next slot is at 2950.
        currYpos = currYpos - lineSpacing

        'start POSITION 2:
        If omrIncludeEOCbar Then
            'Include an end-of-chapter mark:
            QESP_BuildPTXforOMR_Cycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 3)
        End If
        currYpos = currYpos - lineSpacing

        'start POSITIONs 3 to 6: Document sequence mark:
        For i = 1 To 4
            ' Bits 0 to 3 of currQESPcycler, lowest bit first. Each bit found is subtracted, so
            ' the remainder mod 2^i is either 0 or 2^(i-1), and each slot shows exactly one bit.
            ' Example: 11 (binary 1011) marks slots 3, 4 and 6 and leaves slot 5 blank. Values of
            ' 16 or more lose their higher bits here.
            Dim tmpDocSeq As Integer, tmpPositionBar As Integer
            tmpDocSeq = 2 ^ i
            tmpPositionBar = currQESPcycler Mod tmpDocSeq
            If tmpPositionBar <> 0 Then
                QESP_BuildPTXforOMR_Cycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 3)
                currQESPcycler = currQESPcycler - tmpPositionBar
            End If
            ' The slot moves up even when no mark is drawn, so each position keeps a fixed
            ' distance from the bottom mark.
            currYpos = currYpos - lineSpacing
        Next i

        'start POSITIONs 7: included-pocket mark:
        If omrIncludeZIPTRAYbar Then
            'Include zip/tray mark in this MRU bin:
            QESP_BuildPTXforOMR_Cycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 3)
        End If
        currYpos = currYpos - lineSpacing

        'start POSITION 8:
        'Include a mark to differentiate a 1-up from a regular booklet page-block:
        QESP_BuildPTXforOMR_Cycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 3)

        'start POSITIONS 9.-12 (only for Inserters that accomodate an in-line-finisher):
        currYpos = currYpos - lineSpacing
        ' Slot 9 starts one spacing above slot 8 because of the step just above. Only the first
        ' four characters of the insertion field are read. Any character other than "1" leaves a
        ' blank slot, and an empty field (missing or rejected) draws none of these marks.
        For i = 1 To 4
            'Only a digit 1 denotes that a certain insert is to be added to the pkg:
            Select Case Mid(QESP_insertions, i, 1)
                Case "1"
                    QESP_BuildPTXforOMR_Cycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 3)
            End Select
            currYpos = currYpos - lineSpacing
        Next i
        'End presentation text object (EPT)
        QESP_BuildPTXforOMR_Cycle15 += AFP_BuildEPTstring("")

    End Function

    ''' <summary>
    ''' Uses the same units and slot spacing as QESP_BuildPTXforOMR_Cycle15, in a different order,
    ''' bottom up: six insert slots, the always-drawn zip separation mark, optional zip/tray, four
    ''' cycle bits, optional end-of-chapter, then the always-drawn 1-up mark.
    ''' </summary>
    Public Function QESP_BuildPTXforOMR_VegasCycle15(ByVal currPageQESP As String, _
                                            ByVal currQESPcycler As Integer, _
                                            ByVal yPos_OfBottomMark_Inches As Double, _
                                            ByVal omrXpos_Inches As Double, _
                                            ByVal currPageWidth As Integer, _
                                            ByVal currPageHeight As Integer, _
                                            ByVal currPageDPIx As Integer, _
                                            ByVal currPageDPIy As Integer, _
                                            ByVal omrLineSpacing_Inches As Double, _
                                            ByVal omrLineThickness_Inches As Double, _
                                            ByVal omrLineLength_Inches As Double, _
                                            ByVal omrIncludeEOCbar As Boolean, _
                                            ByVal omrIncludeZIPTRAYbar As Boolean) As String

        Dim i As Integer
        Dim QESP_insertions As String

        Dim currYpos As Double
        Dim currXPos As Integer
        Dim lineThickness As Double
        Dim lineSpacing As Double

        'Extract needed variables from the QESP string:
        QESP_insertions = QESP_GetPkgInsertions(currPageQESP)

        'Set variables aside for calculations:
        lineSpacing = omrLineSpacing_Inches * currPageDPIy
        lineThickness = omrLineThickness_Inches * currPageDPIy
        'Convert the Inches values to corresponding DPI values:
        currYpos = yPos_OfBottomMark_Inches * currPageDPIy
        currXPos = omrXpos_Inches * currPageDPIx

        'Create presentation text object:
        QESP_BuildPTXforOMR_VegasCycle15 = AFP_BuildBPTstring("J-OMR-" & Format(currQESPcycler, "00"))

        'add the inserter mark (inserter No. 1 is the "bottom" insert)
        For i = 6 To 1 Step -1
            ' Read right to left, so the sixth character of the insertion field lands in the
            ' bottom slot. With a four-character field, Mid returns "" for characters 6 and 5, so
            ' the two bottom slots stay blank but keep their spacing.
            Select Case Mid(QESP_insertions, i, 1)
                Case "1" 'Use a mark
                    'Build rectangle:
                    QESP_BuildPTXforOMR_VegasCycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 0)
                Case Else
            End Select
            currYpos = currYpos - lineSpacing
        Next i

        'Add the zip code bin separation mark:
        QESP_BuildPTXforOMR_VegasCycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 0)
        currYpos = currYpos - lineSpacing

        'Include zip/tray mark in this MRU bin on bottom of the OMR page, and ...
        If omrIncludeZIPTRAYbar Then
            QESP_BuildPTXforOMR_VegasCycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 0)
        End If
        currYpos = currYpos - lineSpacing

        'Add the pkg, stray and new-cycle MARKs:
        For i = 1 To 4
            ' Same bit decomposition as in QESP_BuildPTXforOMR_Cycle15. Example: 5 marks the first
            ' and third of these four slots.
            Dim tmpDocSeq As Integer, tmpPositionBar As Integer
            tmpDocSeq = 2 ^ i 'NOTE: This formulation makes cycles 2, 4, 8 & 16
            tmpPositionBar = currQESPcycler Mod tmpDocSeq
            If tmpPositionBar <> 0 Then
                QESP_BuildPTXforOMR_VegasCycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 0)
                currQESPcycler = currQESPcycler - tmpPositionBar
            End If
            currYpos = currYpos - lineSpacing
        Next i
        If omrIncludeEOCbar Then
            'Include an end-of-chapter mark:
            QESP_BuildPTXforOMR_VegasCycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 0)
        End If
        currYpos = currYpos - lineSpacing
        'Add a mark to differentiate a 1-up from a regular booklet page-block:
        QESP_BuildPTXforOMR_VegasCycle15 += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 0)
        currYpos = currYpos - lineSpacing

        'End presentation text object (EPT)
        QESP_BuildPTXforOMR_VegasCycle15 += AFP_BuildEPTstring("")

    End Function

    ''' <summary>
    ''' Variant where slots 1, 7 and 8 are always marked, slot 2 is marked only on page 1 of a
    ''' package, and slots 9 to 12 follow the first four insertion characters.
    ''' </summary>
    Private Function QESP_BuildPTXforOMR_Simple(ByVal currPageQESP As String, _
                                            ByVal currQESPcycler As Integer, _
                                            ByVal yPos_OfBottomMark_Inches As Double, _
                                            ByVal omrXpos_Inches As Double, _
                                            ByVal currPageWidth As Integer, _
                                            ByVal currPageHeight As Integer, _
                                            ByVal currPageDPIx As Integer, _
                                            ByVal currPageDPIy As Integer, _
                                            ByVal omrLineSpacing_Inches As Double, _
                                            ByVal omrLineThickness_Inches As Double, _
                                            ByVal omrLineLength_Inches As Double) As String

        Dim i As Integer
        Dim QESP_insertions As String
        Dim currYpos As Double
        Dim currXPos As Integer
        Dim lineThickness As Double
        Dim lineSpacing As Double
        Dim QESP_PGSEQ_NUM As String
        Dim QESP_PKGSEQ_NUM As String


        'Extract needed variables from the QESP string:
        QESP_PGSEQ_NUM = QESP_GetPageSequence(currPageQESP)
        QESP_insertions = QESP_GetPkgInsertions(currPageQESP)
        QESP_PKGSEQ_NUM = QESP_GetPkgSequence(currPageQESP)

        'Set variables aside for calculations:
        lineSpacing = omrLineSpacing_Inches * currPageDPIy
        lineThickness = omrLineThickness_Inches * currPageDPIy
        'Convert the Inches values to corresponding DPI values:
        currYpos = yPos_OfBottomMark_Inches * currPageDPIy
        currXPos = omrXpos_Inches * currPageDPIx

        'Create presentation text object:
        QESP_BuildPTXforOMR_Simple = AFP_BuildBPTstring("J-OMR-" & Format(currQESPcycler, "00"))

        'Add pocket-fill-mark to lift progressively thicker cycles of packages (in MRU fashion):
        'start POSITION 1:
        QESP_BuildPTXforOMR_Simple += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 8)
        currYpos = currYpos - lineSpacing
        'start POSITION 2:
        'Add stray separation bar on the first page:
        If Val(QESP_PGSEQ_NUM) = 1 Then
            ' Val turns "001" into 1. An empty page field gives 0, so a string without a page
            ' field gets no stray bar.
            QESP_BuildPTXforOMR_Simple += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 8)
        End If
        currYpos = currYpos - lineSpacing

        'start POSITIONS 3 to 6: Document sequence mark:
        For i = 1 To 4
            Dim tmpDocSeq As Integer, tmpPositionBar As Integer
            tmpDocSeq = 2 ^ i
            tmpPositionBar = currQESPcycler Mod tmpDocSeq
            If tmpPositionBar <> 0 Then
                QESP_BuildPTXforOMR_Simple += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 8)
                currQESPcycler = currQESPcycler - tmpPositionBar
            End If
            currYpos = currYpos - lineSpacing
        Next i

        'start POSITION 7:
        QESP_BuildPTXforOMR_Simple += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 8)
        currYpos = currYpos - lineSpacing
        'start POSITION 8:
        QESP_BuildPTXforOMR_Simple += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 8)

        'start POSITIONS 9.-12 (only for Inserters that use insertion-control marks):
        currYpos = currYpos - lineSpacing
        For i = 1 To 4
            'Only a digit 1 denotes that a certain insert is to be added to the pkg:
            Select Case Mid(QESP_insertions, i, 1)
                Case "1"
                    QESP_BuildPTXforOMR_Simple += AFP_BuildPTXstring_Rect_MODCA(currXPos, currYpos - lineThickness, omrLineLength_Inches * currPageDPIx, currYpos, 8)
            End Select
            currYpos = currYpos - lineSpacing
        Next i

        'End presentation text object (EPT)
        QESP_BuildPTXforOMR_Simple += AFP_BuildEPTstring("")

    End Function

    Public Function QESP_BuildString(ByVal PackageSeq As Integer, ByVal PageSeq As Integer, _
                              ByVal postageCode As Integer, Optional ByVal USPStrayNum As Integer = 0, _
                              Optional ByVal InserterTrayNum As Integer = 0) As String

        'Build QESP object for one page:

        Dim tmpQESPstring As String
        ' Every field is fixed width and ends with a colon. The getters find fields by counting
        ' colons, so no field may contain ":". Example: package 42, page 3, postage code 7, tray
        ' 5, inserter 0 give "(QESP)07:T005:000042:003:0000:". Values wider than their pattern are
        ' written in full, not cut.
        tmpQESPstring = String.Empty
        tmpQESPstring += "(QESP)"
        tmpQESPstring += Format(postageCode, "00") + ":"
        tmpQESPstring += "T" + Format(USPStrayNum, "000") + ":"
        tmpQESPstring += Format(PackageSeq, "000000") + ":"
        tmpQESPstring += Format(PageSeq, "000") + ":"
        ' The four-digit inserter field is one of the two lengths (4 or 6) that
        ' QESP_GetPkgInsertions accepts.
        tmpQESPstring += Format(InserterTrayNum, "0000") + ":"

        Return tmpQESPstring

    End Function

    ''' <summary>
    ''' Rebuilds the string from its parsed fields. Text before the marker or after the fifth field
    ''' is dropped, and a "(QESN)" input comes back as "(QESP)". newInserterBars is written as
    ''' given. QESP_GetPkgInsertions later returns "" for it unless it is 4 or 6 characters long.
    ''' </summary>
    Public Function QESP_ChangeInsertion(ByVal inpQESPstring As String, ByVal newInserterBars As String) As String

        'Leave everything unchanged except the inserter bar field:

        Dim tmpQESPstring As String
        tmpQESPstring = String.Empty
        'Copy previous sequencing prefix marker:
        tmpQESPstring = "(QESP)" + QESP_GetPostalSplit(inpQESPstring) + _
                          ":T" + QESP_GetPkgTray(inpQESPstring) + ":" + _
                          QESP_GetPkgSequence(inpQESPstring) + ":" + _
                          QESP_GetPageSequence(inpQESPstring) + ":" + _
                          newInserterBars + ":"

        Return tmpQESPstring

    End Function

    '-------------------------------------------------------------
    ' Extract a variable from the QESP command's inputs 
    '-------------------------------------------------------------
    Public Function QESP_GetPkgSequence(ByVal QESPstring As String) As String

        Dim beginLocation As Integer, endLocation As Integer
        'Sample QESP string:
        '"(QESP)17:T003:this_is_a_docName:2299:23:"
        '  |    |  |....   Pkg Number      Page   |__ InserterCode (BLANK FOR NON-INSERTER PKGS)
        '  |    |__USPS Sack Number     (ALPHA-DOC NUM)  
        '  |__ postal classfication code

        'Locate position of QESP (or QESN) command within raw output string:
        beginLocation = InStr(1, QESPstring, "(QESP)", CompareMethod.Text)
        ' CompareMethod.Text makes the marker match regardless of case. "(QESP)" is searched
        ' first, so it wins even over an earlier "(QESN)".
        If beginLocation = 0 Then
            beginLocation = InStr(1, QESPstring, "(QESN)", CompareMethod.Text)
        End If

        'Retrieve package number:
        If beginLocation > 0 Then
            ' Skips the postal code and tray fields. The package field is the third one, between
            ' the second and third colons, and is returned as text, not as a number.
            beginLocation = InStr(beginLocation + 1, QESPstring, ":")
            beginLocation = InStr(beginLocation + 1, QESPstring, ":")
            endLocation = InStr(beginLocation + 1, QESPstring, ":")
            QESP_GetPkgSequence = Mid(QESPstring, beginLocation + 1, endLocation - beginLocation - 1)
        Else
            QESP_GetPkgSequence = ""
        End If

    End Function

    Public Function QESP_GetPageSequence(ByVal QESPstring As String) As String

        Dim beginLocation As Integer, endLocation As Integer
        'Sample QESP string:
        '"(QESP)17:T003:this_is_a_docName:2299:23:"
        '  |    |  |....   Pkg Number      Page   |__ InserterCode (BLANK FOR NON-INSERTER PKGS)
        '  |    |__USPS Sack Number     (ALPHA-DOC NUM)  
        '  |__ postal classfication code
        'Extract page number:

        beginLocation = InStr(1, QESPstring, "(QESP)", CompareMethod.Text)
        If beginLocation = 0 Then
            beginLocation = InStr(1, QESPstring, "(QESN)", CompareMethod.Text)
        End If

        'Retrieve page number:
        If beginLocation > 0 Then
            ' The page field is the fourth one, after the third colon.
            beginLocation = InStr(beginLocation + 1, QESPstring, ":")
            beginLocation = InStr(beginLocation + 1, QESPstring, ":")
            beginLocation = InStr(beginLocation + 1, QESPstring, ":")
            endLocation = InStr(beginLocation + 1, QESPstring, ":")
            QESP_GetPageSequence = Mid(QESPstring, beginLocation + 1, endLocation - beginLocation - 1)
        Else
            QESP_GetPageSequence = ""
        End If

    End Function

    Public Function QESP_GetPkgInsertions(ByVal QESPstring As String) As String

        Dim beginLocation As Integer, endLocation As Integer
        'Sample QESP string:
        '"(QESP)17:T003:this_is_a_docName:2299:1100:"
        '  |    |  |....   Pkg Number      Page   |__ InserterCode (BLANK FOR NON-INSERTER PKGS)
        '  |    |__USPS Sack Number     Page Number
        '  |__ postal classfication code

        'Locate position of QESP (or QESN) command within raw output string:
        beginLocation = InStr(1, QESPstring, "(QESP)", CompareMethod.Text)
        If beginLocation = 0 Then
            beginLocation = InStr(1, QESPstring, "(QESN)", CompareMethod.Text)
        End If

        'Retrieve inserter name (or number):
        If beginLocation > 0 Then
            ' The insertion field is the fifth one, after the fourth colon.
            beginLocation = InStr(beginLocation + 1, QESPstring, ":")
            beginLocation = InStr(beginLocation + 1, QESPstring, ":")
            beginLocation = InStr(beginLocation + 1, QESPstring, ":")
            beginLocation = InStr(beginLocation + 1, QESPstring, ":")
            endLocation = InStr(beginLocation + 1, QESPstring, ":")
            QESP_GetPkgInsertions = Mid(QESPstring, beginLocation + 1, endLocation - beginLocation - 1)
            ' endLocation - beginLocation is the field length plus one, so 5 and 7 accept fields
            ' of 4 or 6 characters. Any other length, including an empty field, returns "".
            Select Case endLocation - beginLocation
                Case 5, 7 'value OK.
                Case Else 'any other length is not a valid insertion field.
                    QESP_GetPkgInsertions = ""
            End Select
        Else
            QESP_GetPkgInsertions = ""
        End If

    End Function

    Public Function QESP_GetPkgTray(ByVal QESPstring As String) As String

        Dim beginLocation As Integer, endLocation As Integer
        'Sample QESP string:
        '"(QESP)17:T003:this_is_a_docName:2299:23:"
        '  |    |  |....   Pkg Number      Page   |__ InserterCode (BLANK FOR NON-INSERTER PKGS)
        '  |    |__USPS Sack Number     (ALPHA-DOC NUM)  
        '  |__ postal classfication code
        'Extract pkg tray:
        beginLocation = InStr(1, QESPstring, "(QESP)", CompareMethod.Text)
        If beginLocation = 0 Then
            beginLocation = InStr(1, QESPstring, "(QESN)", CompareMethod.Text)
        End If

        'Retrieve tray number:
        If beginLocation > 0 Then
            ' Tray: from the first "T" after the marker up to the next colon, so "T005:" gives
            ' "005". The postage field must hold no "T"; the digits written by QESP_BuildString
            ' never do.
            beginLocation = InStr(beginLocation + 1, QESPstring, "T")
            endLocation = InStr(beginLocation + 1, QESPstring, ":")
            QESP_GetPkgTray = Mid(QESPstring, beginLocation + 1, endLocation - beginLocation - 1)
        Else
            QESP_GetPkgTray = ""
        End If

    End Function

    Public Function QESP_GetPostalSplit(ByVal QESPstring As String) As String

        Dim beginLocation As Integer, endLocation As Integer
        'Sample QESP string:
        '"(QESP)17:T003:this_is_a_docName:2299:23:"
        '  |    |  |....   Pkg Number      Page   |__ InserterCode (BLANK FOR NON-INSERTER PKGS)
        '  |    |__USPS Sack Number     (ALPHA-DOC NUM)  
        '  |__ postal classfication code
        'Extract postal split code:
        beginLocation = InStr(1, QESPstring, "(QESP)", CompareMethod.Text)
        If beginLocation = 0 Then
            beginLocation = InStr(1, QESPstring, "(QESN)", CompareMethod.Text)
        End If

        'Retrieve postal split code:
        If beginLocation > 0 Then
            ' Postal split: from the ")" that closes the marker up to the first colon, so
            ' "(QESP)07:" gives "07".
            beginLocation = InStr(beginLocation + 1, QESPstring, ")")
            endLocation = InStr(beginLocation + 1, QESPstring, ":")
            QESP_GetPostalSplit = Mid(QESPstring, beginLocation + 1, endLocation - beginLocation - 1)
        Else
            QESP_GetPostalSplit = ""
        End If

    End Function

    Public Function AFP_BuildBCFstring(Optional ByVal bcfName As String = "") As String

        AFP_BuildBCFstring = AFP_CreateBasicField(AFP_BCF, bcfName, True)

    End Function

    Public Function AFP_BuildBFNstring(Optional ByVal bfnName As String = "") As String

        AFP_BuildBFNstring = AFP_CreateBasicField(AFP_BFN, bfnName, True)

    End Function

    Public Function AFP_BuildEFNstring(Optional ByVal efnName As String = "") As String

        AFP_BuildEFNstring = AFP_CreateBasicField(AFP_EFN, efnName, True)

    End Function

    Public Function AFP_BuildBCPstring(Optional ByVal bcpName As String = "") As String

        'This string marks the beginning of a code page
        AFP_BuildBCPstring = AFP_CreateBasicField(AFP_BCP, bcpName, True)

    End Function

    Public Function AFP_BuildECPstring(Optional ByVal ecpName As String = "") As String

        'This string marks the end of a code page
        AFP_BuildECPstring = AFP_CreateBasicField(AFP_ECP, ecpName, True)

    End Function

    Public Function AFP_BuildBPTstring(Optional ByVal bptName As String = "") As String

        'This string marks the begin of a presentation text object
        AFP_BuildBPTstring = AFP_CreateBasicField(AFP_BPT, bptName, True)

    End Function

    Public Function AFP_BuildEPTstring(Optional ByVal eptName As String = "") As String

        'This string marks the end of a presentation text object
        AFP_BuildEPTstring = AFP_CreateBasicField(AFP_EPT, eptName, True)

    End Function

    Public Function AFP_BuildEPGstring(Optional ByVal epgName As String = "") As String

        'This string marks the end of a page
        AFP_BuildEPGstring = AFP_CreateBasicField(AFP_EPG, epgName, True)

    End Function

    Public Function AFP_BuildBAGstring(Optional ByVal bagName As String = "") As String

        'This string marks the begin of an active environment group
        AFP_BuildBAGstring = AFP_CreateBasicField(AFP_BAG, bagName, True)

    End Function

    Public Function AFP_BuildEAGstring(Optional ByVal eagName As String = "") As String

        'This string marks the end of an active environment group
        AFP_BuildEAGstring = AFP_CreateBasicField(AFP_EAG, eagName, True)

    End Function

    Public Function AFP_BuildBRGstring(Optional ByVal brgName As String = "") As String

        'This string marks the begin of a resource group
        AFP_BuildBRGstring = AFP_CreateBasicField(AFP_BRG, brgName, True)

    End Function

    Public Function AFP_BuildERGstring(Optional ByVal ergName As String = "") As String

        'This string marks the end of a resource group
        AFP_BuildERGstring = AFP_CreateBasicField(AFP_ERG, ergName, True)

    End Function

    Public Function AFP_BuildBOGstring(Optional ByVal bogName As String = "") As String

        'This string marks the begin of an object environment group
        AFP_BuildBOGstring = AFP_CreateBasicField(AFP_BOG, bogName, True)

    End Function

    Public Function AFP_BuildEOGstring(Optional ByVal eogName As String = "") As String

        'This string marks the end of an object environment group
        AFP_BuildEOGstring = AFP_CreateBasicField(AFP_EOG, eogName, True)

    End Function

    Public Function AFP_BuildBIMstring(Optional ByVal bimName As String = "") As String

        'This string marks the begin of an image object
        AFP_BuildBIMstring = AFP_CreateBasicField(AFP_BIM, bimName, True)

    End Function

    Public Function AFP_BuildEIMstring(Optional ByVal eimName As String = "") As String

        'This string marks the end of an image object
        AFP_BuildEIMstring = AFP_CreateBasicField(AFP_EIM, eimName, True)

    End Function

    Public Function AFP_BuildBPSstring(Optional ByVal bpsName As String = "") As String

        'This string marks the begin of a page segment
        AFP_BuildBPSstring = AFP_CreateBasicField(AFP_BPS, bpsName, True)

    End Function

    Public Function AFP_BuildEPSstring(Optional ByVal epsName As String = "") As String

        'This string marks the end of a page segment
        AFP_BuildEPSstring = AFP_CreateBasicField(AFP_EPS, epsName, True)

    End Function

    Public Function AFP_BuildBNGstring(Optional ByVal bngName As String = "") As String

        'This string marks the begin of a named page group
        AFP_BuildBNGstring = AFP_CreateBasicField(AFP_BNG, bngName, True)

    End Function

    Public Function AFP_BuildENGstring(Optional ByVal engName As String = "") As String

        'This string marks the end of a named page group
        AFP_BuildENGstring = AFP_CreateBasicField(AFP_ENG, engName, True)

    End Function

    Public Function AFP_BuildBFMstring(Optional ByVal bfmName As String = "") As String

        'This string marks the begin of a form map
        AFP_BuildBFMstring = AFP_CreateBasicField(AFP_BFM, bfmName, True)

    End Function

    Public Function AFP_BuildEFMstring(Optional ByVal efmName As String = "") As String

        'This string marks the end of a form map
        AFP_BuildEFMstring = AFP_CreateBasicField(AFP_EFM, efmName, True)

    End Function

    Public Function AFP_BuildBMMstring(Optional ByVal bmmName As String = "") As String

        'This string marks the begin of a medium map
        AFP_BuildBMMstring = AFP_CreateBasicField(AFP_BMM, bmmName, True)

    End Function

    Public Function AFP_BuildEMMstring(Optional ByVal emmName As String = "") As String

        'This string marks the end of a medium map
        AFP_BuildEMMstring = AFP_CreateBasicField(AFP_EMM, emmName, True)

    End Function

    Public Function AFP_BuildBFGstring(Optional ByVal bfgName As String = "") As String

        'This string marks the begin of a form environment group
        AFP_BuildBFGstring = AFP_CreateBasicField(AFP_BFG, bfgName, True)

    End Function

    Public Function AFP_BuildEFGstring(Optional ByVal efgName As String = "") As String

        'This string marks the end of a form environment group
        AFP_BuildEFGstring = AFP_CreateBasicField(AFP_EFG, efgName, True)

    End Function

    Public Function AFP_BuildIMMstring(ByVal immName As String) As String

        'This string invokes the named medium map
        AFP_BuildIMMstring = AFP_CreateBasicField(AFP_IMM, immName, True)

    End Function

    Public Function AFP_BuildNOPstring(ByVal nopText As String, Optional ByVal toEBCDIC As Boolean = True) As String

        'This string holds a comment: the text keeps its own length
        AFP_BuildNOPstring = AFP_CreateBasicField(AFP_NOP, nopText, toEBCDIC)

    End Function

    ''' <summary>
    ''' The 8-character page name in EBCDIC, then an FQN triplet (type &amp;H8D) naming the medium map
    ''' when bpgMediumMapName is given, an MMP triplet when bpgMediumMapPageNum is not -1 and a
    ''' PPI triplet when bpgPGPrgIndex is not -1: the triplets AFP_GetBPGinfo_Bytes reads back.
    ''' </summary>
    Public Function AFP_BuildBPGstring(ByVal bpgName As String, ByVal bpgMediumMapName As String, ByVal bpgMediumMapPageNum As Integer, ByVal bpgPGPrgIndex As Integer) As String

        Dim dataStr As String
        Dim b1, b2, b3, b4 As Byte

        dataStr = AFP_ascii2ebcdic_String(AFP_FixStrLen(bpgName, 8))
        If bpgMediumMapName <> "" Then
            dataStr &= Chr(Len(bpgMediumMapName) + 4) & Chr(2) & Chr(&H8D) & Chr(0) & AFP_ascii2ebcdic_String(bpgMediumMapName)
        End If
        If bpgMediumMapPageNum <> -1 Then
            AFP_4BytesFromLONG(bpgMediumMapPageNum, b1, b2, b3, b4)
            dataStr &= Chr(6) & Chr(MODCA_TRIP_MMP) & Chr(b1) & Chr(b2) & Chr(b3) & Chr(b4)
        End If
        If bpgPGPrgIndex <> -1 Then
            dataStr &= Chr(3) & Chr(&H81) & Chr(bpgPGPrgIndex)
        End If

        AFP_BuildBPGstring = AFP_CreateFieldPrefix(AFP_BPG, dataStr) & dataStr

    End Function

    ''' <summary>
    ''' cfiRepLen must equal the size of each group written by AFP_BuildCFIstring: 8 + 8 + 2 + 2 + 4
    ''' + 1 = 25 bytes, which is the default.
    ''' </summary>
    Public Function AFP_BuildCFCstring(Optional ByVal cfiRepLen As Byte = 25) As String

        Dim tmpData As String, retVal As String, retCode As Int32
        'Establishes the length of the repeating groups within CFI fields:

        tmpData = Chr(cfiRepLen) + Chr(1)
        retCode = AFP_CFC
        retVal = Me.AFP_CreateFieldPrefix(retCode, tmpData)
        AFP_BuildCFCstring = retVal & tmpData

    End Function

    ''' <summary>
    ''' Writes one 25-byte group: character set name (8), code page name (8), point size (2), scale
    ''' factor (2), four zero bytes and one raster-section byte. Any change to this layout must also
    ''' change the CFC group length.
    ''' </summary>
    Public Function AFP_BuildCFIstring(ByVal CharSetName As String, _
                                  ByVal CodePageName As String, _
                                  ByVal outlinePtSize As Integer, _
                                  ByVal outlineHScaleFactor As Integer, _
                                  ByVal doublebyteRasterSection As Integer) As String

        Dim tmpData As String, retVal As String, retCode As Int32

        Dim tmpB1 As Byte
        Dim tmpB2 As Byte

        'Pad or truncate names to 8 characters:
        CharSetName = AFP_FixStrLen(CharSetName, 8)
        CodePageName = AFP_FixStrLen(CodePageName, 8)

        ' Converted after padding, so the fill characters are converted together with the name.
        CharSetName = AFP_ascii2ebcdic_String(CharSetName)
        CodePageName = AFP_ascii2ebcdic_String(CodePageName)

        tmpData = ""
        tmpData += CharSetName 'Font character set name
        tmpData += CodePageName 'Code page name

        Call Me.AFP_4BytesFromLONG(outlinePtSize, 0, 0, tmpB1, tmpB2)
        tmpData += Chr(tmpB1) + Chr(tmpB2)
        Call Me.AFP_4BytesFromLONG(outlineHScaleFactor, 0, 0, tmpB1, tmpB2)
        tmpData += Chr(tmpB1) + Chr(tmpB2)

        '4 reserved zero bytes:
        tmpData += New String(Chr(0), 4)

        tmpData += Chr(doublebyteRasterSection)

        retCode = AFP_CFI
        retVal = Me.AFP_CreateFieldPrefix(retCode, tmpData)
        AFP_BuildCFIstring = retVal & tmpData

    End Function

    ''' <summary>
    ''' The data is 12 bytes: the 8-byte default character name followed by four control bytes.
    ''' </summary>
    Public Function AFP_BuildCPCstring(ByVal DefaultCharName As String, _
                                  Optional ByVal EBCDICfont As Boolean = False) As String

        Dim tmpData As String, retVal As String, retCode As Int32

        DefaultCharName = AFP_FixStrLen(DefaultCharName, 8)
        DefaultCharName = AFP_ascii2ebcdic_String(DefaultCharName)

        'This field establishes the default character if none is specified
        'to be printed in the PTX data fields
        '-----------------------------------------------------------------------------
        tmpData = ""
        tmpData += DefaultCharName  'Default 8-byte name of character
        'Add control byte(s):
        tmpData += CStr(Chr(128))
        tmpData += vbLf
        ' "@" is 0x40, the EBCDIC space, so each branch writes two blanks in the font's own
        ' encoding.
        If Not EBCDICfont Then
            tmpData += "  " 'Two blank spaces
        Else
            tmpData += "@@"
        End If
        tmpData += Chr(8)

        retCode = AFP_CPC
        retVal = Me.AFP_CreateFieldPrefix(retCode, tmpData)
        AFP_BuildCPCstring = retVal & tmpData

    End Function

    ''' <summary>
    ''' Writes one 10-byte entry per non-blank name: the 8-byte EBCDIC name, a zero byte, then the
    ''' array index as the code point. Index equals code point, so blank names leave gaps instead of
    ''' shifting later characters.
    ''' </summary>
    Public Function AFP_BuildCPIstring(ByRef CharNamesArray() As String, _
                                  Optional ByVal HighestCharVal As Integer = 255, _
                                  Optional ByVal EBCDICfont As Boolean = False) As String

        Dim tmpData As String, retVal As String, retCode As Int32
        Dim ILen As Integer, q As Integer, currName As String

        tmpData = ""
        If HighestCharVal = 0 Then
            ' Zero means no limit. q never exceeds UBound + 1, so every element is written.
            HighestCharVal = ArrayS_GetUBound(CharNamesArray) + 1 'common case
        End If
        For q = 0 To ArrayS_GetUBound(CharNamesArray)
            ' Indexes above HighestCharVal are skipped. With the default 255 the Mod below never
            ' wraps. Example: with a limit of 300, index 257 would be written as code point 1, the
            ' same as index 1.
            If q > HighestCharVal Then 'speed up execution
                Exit For
            End If

            'Each CPI element names one character and the byte value (0 to 255)
            ' it is assigned to.

            ILen = Len((Trim(CharNamesArray(q))))
            If ILen <> 0 Then 'Only send valid-length strings (ie. >0 characters):
                'Define char name, correct length, and convert to EBCDIC:
                currName = CharNamesArray(q)
                currName = AFP_FixStrLen(currName, 8)

                tmpData += AFP_ascii2ebcdic_String(currName)
                tmpData += Chr(0)

                tmpData += Chr(q Mod 256) 'Code go 0 to 255 only; char values>256 equated to "k mod 256"
            End If
        Next q

        retCode = AFP_CPI
        retVal = Me.AFP_CreateFieldPrefix(retCode, tmpData)
        AFP_BuildCPIstring = retVal & tmpData

    End Function

    ''' <summary>
    ''' Data layout: a 32-byte blank name, two control bytes, HighestCharVal in four bytes, two 255
    ''' bytes and two zero bytes, 42 bytes in all.
    ''' </summary>
    Public Function AFP_BuildCPDstring(Optional ByVal HighestCharVal As Integer = 255) As String

        Dim pageRef As String, tmpData As String, retVal As String, retCode As Int32
        Dim tmpB1 As Byte
        Dim tmpB2 As Byte
        Dim tmpB3 As Byte
        Dim tmpB4 As Byte
        tmpData = ""

        ' The descriptor name is all blanks, converted to EBCDIC below.
        tmpData = Space(32)
        'Insure the exact field length by padding or truncating:
        If Len(tmpData) < 32 Then
            tmpData = tmpData + Space(32 - Len(tmpData))
        ElseIf Len(tmpData) > 32 Then
            tmpData = Left(tmpData, 32)
        End If
        'Convert name to EBCDIC:
        tmpData = Me.AFP_ascii2ebcdic_String(tmpData)
        'Add name and follow with control bytes:
        pageRef = ""
        pageRef += tmpData
        pageRef += Chr(0)
        pageRef += Chr(8)

        'Add the 4 bytes of the highest character value:
        Call AFP_4BytesFromLONG(HighestCharVal, tmpB1, tmpB2, tmpB3, tmpB4)
        pageRef += Chr(tmpB1) + Chr(tmpB2) + Chr(tmpB3) + Chr(tmpB4)
        pageRef += Chr(255) + Chr(255)

        'Adds an extra 2 null bytes at end
        pageRef += Chr(0) & Chr(0)

        retCode = AFP_CPD
        retVal = Me.AFP_CreateFieldPrefix(retCode, pageRef)
        AFP_BuildCPDstring = retVal & pageRef

    End Function

    Public Function AFP_BuildECFstring(Optional ByVal ecfName As String = "") As String

        AFP_BuildECFstring = AFP_CreateBasicField(AFP_ECF, ecfName, True)

    End Function

    ''' <summary>
    ''' Unlike the other builders, this one makes no AFP_CreateFieldPrefix call. The result starts
    ''' with the three fixed bytes 211, 167, 137 and is returned exactly as built.
    ''' </summary>
    Public Function AFP_BuildFNCstring(ByVal fontDPI As Integer, _
                                       ByVal MaxW As Integer, _
                                       ByVal MaxH As Integer) As String
        Dim retVal As String
        retVal = ""
        retVal += Chr(211) + Chr(167) + Chr(137)
        retVal += New String(Chr(0), 3)
        retVal += Chr(1) + Chr(5) + Chr(0)
        retVal += Chr(0)
        retVal += Chr(0) + Chr(0)

        Dim tmpB1 As Byte
        Dim tmpB2 As Byte
        ' Resolution is stored in tenths and written twice in a row. Example: 300 DPI becomes
        ' 3000.
        Call Me.AFP_4BytesFromLONG(fontDPI * 10, 0, 0, tmpB1, tmpB2)
        retVal += Chr(tmpB1) + Chr(tmpB2) + Chr(tmpB1) + Chr(tmpB2)

        ' MaxW and MaxH follow, two bytes each.
        Call Me.AFP_4BytesFromLONG(MaxW, 0, 0, tmpB1, tmpB2)
        retVal += Chr(tmpB1) + Chr(tmpB2)
        Call Me.AFP_4BytesFromLONG(MaxH, 0, 0, tmpB1, tmpB2)
        retVal += Chr(tmpB1) + Chr(tmpB2)

        Return retVal
    End Function

End Class
