' Converts an AFP file into a PDF by reading its structured fields in order and passing each
' recognised field to an AFP2PDF_Do* handler that writes into the open PDF. Both public functions
' follow the same steps. They record the file names and page target in AFP2PDF_CurrFileState, open
' the AFP file read-only, and create or append the PDF. They then convert fonts, page segments and
' overlays once through AFP2PDF_DoAllRes, and loop over fields from a start offset. At each BPG
' the medium map values go into AFP2PDF_CurrPageState, and at each EPG the page's overlays are
' drawn before AFP2PDF_DoEPG finishes it. Any failure jumps to ErrOnConvert, which closes both
' files and returns False.
Partial Friend Class clsConvert_AFP2PDF

    ''' <summary>
    ''' Converts one run of pages starting at the 1-based byte offset afpPageOffset and returns True
    ''' when the loop ends normally. The font, page-segment, overlay and crop arrays are handed
    ''' unchanged to AFP2PDF_DoAllRes and the field handlers.
    ''' </summary>
    Public Function Convert_AFPtoPDF( _
                        ByVal afpFileName As String, ByVal pdfFileName As String, ByVal afpPageOffset As Long, ByVal numPagesToConvert As Integer, _
                        ByVal afpFontPath As String, ByRef afpFontNames() As String, _
                        ByVal pdfFontPath As String, ByRef pdfFontFileNames() As String, ByRef pdfFontSizes() As Double, _
                        ByVal psegImagePath As String, ByRef afpPSegNames() As String, ByRef pdfPageOverlayFileNames() As String, _
                        ByRef pdfPageCropWidths() As Integer, ByRef pdfPageCropHeights() As Integer, _
                        ByVal appendPDFifExists As Boolean, Optional ByVal replaceSpotBrown As Integer = -1) As Boolean

        ' pt is the 1-based byte position of the current field. AFPfile_ReadField fills pf with
        ' the field identifier and pb with the byte count that moves pt past the field.
        Dim pt As Long, pf As Integer
        ' Extra bytes consumed by AFP2PDF_DoBPT past the BPT field, added to pt so the loop
        ' resumes after the whole block.
        Dim tp As Long
        Dim pb As Integer
        ' Extra bytes consumed by AFP2PDF_DoBII, used in the same way as tp.
        Dim bt As Long

        ' Millisecond totals per field type, each summed from TickCount differences around its
        ' handler.
        Dim bpN As Integer, bpI As Integer
        Dim isTime As Integer, pgdN As Integer
        Dim mcfN As Integer
        ' Medium map results: PGX/PGY are copied into AFP2PDF_CurrPageState as the page offsets,
        ' and PGO is also passed to AFP2PDF_DoBPT.
        Dim PGX As Integer, PGY As Integer, PGO As Integer
        ' Number of overlay names in oln; each EPG draws oln(0) through oln(omL - 1), so 0 draws
        ' none.
        Dim omL As Integer

        Dim pPT As Integer

        ' Upper bounds of the crop width and height arrays, or -1 when an array has no elements.
        Dim stc As Integer, tg As Integer
        Dim sfN As Integer
        Dim aft() As AFPfont
        Dim oi() As Integer
        Dim pft() As PDFfont

        Dim uT As Integer

        ' fcc is the resource name looked up after each BPG. mif and pex receive what
        ' AFPread_GetResourceInfo_EBCDIC returns and feed AFPread_GetMediumMapInfo.
        Dim fcc As String, pex As Long
        Dim mif As String

        Dim mmid As Integer, pgNum As Integer
        ' Set to -1 at every BPG and then passed to AFP2PDF_DoBPT and AFP2PDF_DoMCF for that page.
        Dim pgWin As Integer
        Dim pgPIN As Integer

        ' Name returned by AFP2PDF_DoBPG; it replaces fcc only when it is non-empty.
        Dim p1 As String

        Dim oln() As String

        ' Overlay and page-segment image tables filled by AFP2PDF_DoAllRes; ain and PsegsN hold
        ' the upper bounds of the matching name arrays.
        Dim aii() As AFP2PDF_ImageInfo
        Dim ain As Integer

        Dim PSI() As AFP2PDF_ImageInfo
        Dim PsegsN As Integer

        Dim epN As Integer


        AFP2PDF_CurrFileState.afpFileName = afpFileName
        AFP2PDF_CurrFileState.pdfFileName = pdfFileName
        AFP2PDF_CurrFileState.numPagesToConvert = numPagesToConvert

        ' Empties the class-level image list and its count, so each conversion starts with no
        ' images recorded.
        ReDim AFP2PDF_FileImages(0)
        AFP2PDF_FileImageCount = 0

        AFP2PDF_DidJPEGcsCMYK = False

        '  file not converted yet
        AFP2PDF_CurrFileState.numPagesConverted = -1

        ' init file special color
        AFP2PDF_CurrFileState.spotBrown = Nothing

        ' -1 is the "no replacement" sentinel. Any other value is read by Color.FromArgb as a
        ' packed ARGB integer, so opaque white (ARGB -1) cannot be requested.
        If (replaceSpotBrown <> -1) Then
            Dim cc As System.Drawing.Color
            cc = System.Drawing.Color.FromArgb(replaceSpotBrown)
            AFP2PDF_CurrFileState.spotBrown = cc
        End If

        Dim tSt As Integer, tmpSt As Integer
        tSt = System.Environment.TickCount

        ' A missing AFP file goes straight to ErrOnConvert. Errors while opening it or reading its
        ' size also jump there, and error trapping is switched off again afterwards.
        If (Not AFP2PDF_FileExists(afpFileName)) Then
            GoTo ErrOnConvert
        Else
            On Error GoTo ErrOnConvert
            modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFileName, AFP2PDF_CurrFileState.afpFileNumber)
            ' The file size bounds the main field loop.
            AFP2PDF_CurrFileState.afpFileSize = modFileAPI.FileNum_GetFileSize(AFP2PDF_CurrFileState.afpFileNumber)
            On Error GoTo 0
        End If

        Dim fr As Boolean

        ' A new PDF is written when none exists or when appending is not requested; otherwise the
        ' existing file is reopened for appending.
        If (Not AFP2PDF_FileExists(pdfFileName)) Then
            fr = modPDF.PDFwrite_CreateFile(pdfFileName, "1.2")
        Else
            If (Not appendPDFifExists) Then
                fr = modPDF.PDFwrite_CreateFile(pdfFileName, "1.2")
            Else
                fr = modPDF.PDFwrite_AppendExistingFile(pdfFileName)
            End If
        End If

        If (Not fr) Then GoTo ErrOnConvert

        On Error GoTo ErrOnConvert
        ' Opened only after PDFwrite_CreateFile or PDFwrite_AppendExistingFile succeeds. This
        ' handle is later given to PDFwrite_CloseFile.
        modFileAPI.FileNum_OpenBINARY(pdfFileName, AFP2PDF_CurrFileState.pdfFileNumber)
        On Error GoTo 0

        ' init resources array
        ReDim aft(0), pft(0), PSI(0), aii(0)

        Dim aT As Integer, aAT As Integer
        aT = System.Environment.TickCount

        ' convert resources
        Call AFP2PDF_DoAllRes(afpFontPath, afpFontNames, pdfFontPath, pdfFontFileNames, pdfFontSizes, psegImagePath, afpPSegNames, pdfPageOverlayFileNames, PSI, aii, pft, aft, sfN)

        aAT = aAT + (System.Environment.TickCount - aT)

        ' The -1 defaults stand for "no elements". If an array was never dimensioned, UBound
        ' raises an error, On Error Resume Next skips the assignment, and the -1 stays.
        PsegsN = -1 : ain = -1
        tg = -1 : stc = -1
        On Error Resume Next
        tg = UBound(pdfPageCropWidths) : stc = UBound(pdfPageCropHeights)
        PsegsN = UBound(afpPSegNames) : ain = UBound(pdfPageOverlayFileNames)
        ' From here on any run-time error closes both files and returns False.
        On Error GoTo ErrOnConvert

        ' init page state
        ReDim oi(0)
        fcc = "" : p1 = "" : mif = "" : ReDim oln(0)

        ' init dump section
        pt = afpPageOffset : If (pt < 1) Then pt = 1

        ' Each branch below moves pt forward by at least pb, so the loop ends at the file end
        ' unless a page-limit check exits first.
        While (pt <= AFP2PDF_CurrFileState.afpFileSize)

            modAFP.AFPfile_ReadField(AFP2PDF_CurrFileState.afpFileName, pt, pf, pb, AFP2PDF_CurrFileState.afpFileNumber)

            Select Case pf
                ' pt is moved past the BPT field before AFP2PDF_DoBPT reads the block. The handler
                ' reports its extra length in tp.
                Case &HD3A89B ' BPT
                    aT = System.Environment.TickCount
                    pt = pt + pb
                    AFP2PDF_DoBPT(pt, 0, 0, aft, pft, sfN, oi, pgWin, PGO, tp)
                    pt = pt + tp
                    bpN = bpN + (System.Environment.TickCount - aT)

                Case &HD3AF5F ' IPS
                    aT = System.Environment.TickCount
                    ' The page-segment handler gets pt at the field start, zero offsets and unit
                    ' scale. pt moves past the field only afterwards.
                    AFP2PDF_DoIPS(pt, pb, afpPSegNames, PsegsN, PSI, 0, 0, 1.0, 1.0)
                    pt = pt + pb
                    isTime = isTime + (System.Environment.TickCount - aT)

                Case &HD3AFD8 ' IPO
                    aT = System.Environment.TickCount
                    AFP2PDF_DoIPO(pt, pb, afpPSegNames, PsegsN, PSI, 1.0, 1.0, aft, pft, sfN)
                    pt = pt + pb
                    isTime = isTime + (System.Environment.TickCount - aT)

                ' Same two-step advance as BPT: past the field, then past the bt bytes
                ' AFP2PDF_DoBII reports.
                Case &HD3A87B ' BII
                    aT = System.Environment.TickCount
                    pt = pt + pb
                    AFP2PDF_DoBII(pt, pb, bt, 0, 0)
                    pt = pt + bt
                    bpI = bpI + (System.Environment.TickCount - aT)

                Case &HD3A6AF ' PGD
                    aT = System.Environment.TickCount
                    ' The PGD handler receives the overlay, crop and page-segment tables with
                    ' their bounds, along with oln and omL.
                    AFP2PDF_DoPGD(pt, pb, pdfPageOverlayFileNames, ain, aii, pdfPageCropWidths, tg, pdfPageCropHeights, stc, afpPSegNames, PsegsN, PSI, oln, omL)
                    pt = pt + pb
                    pgdN = pgdN + (System.Environment.TickCount - aT)

                ' Both identifiers share one handler. pf is passed so AFP2PDF_DoMCF can tell them
                ' apart.
                Case &HD3AB8A, &HD3B18A ' MCF
                    aT = System.Environment.TickCount
                    AFP2PDF_DoMCF(pt, pb, pf, aft, sfN, oi, pgWin)
                    pt = pt + pb
                    mcfN = mcfN + (System.Environment.TickCount - aT)

                Case &HD3A9AF ' EPG
                    aT = System.Environment.TickCount
                    ' Overlays named by the current medium map are drawn before AFP2PDF_DoEPG ends
                    ' the page, so they land on this page.
                    For uT = 0 To omL - 1
                        Call AFP2PDF_DoOverlay(afpPSegNames, PsegsN, PSI, _
                                              1.0, 1.0, aft, pft, sfN, _
                                              0, 0, 0, _
                                              oln(uT) _
                                              )
                    Next uT

                    AFP2PDF_DoEPG()

                    ' check if all pages have been converted
                    If (AFP2PDF_CurrFileState.numPagesConverted >= numPagesToConvert) Then Exit While

                    pt = pt + pb
                    epN = epN + (System.Environment.TickCount - aT)
                    ' With fcc cleared, the next BPG looks up a medium map only if AFP2PDF_DoBPG
                    ' or AFP2PDF_DoIMM supplies a name again.
                    fcc = ""

                Case &HD3A8AF ' BPG
                    ' The per-page array used by AFP2PDF_DoBPT and AFP2PDF_DoMCF starts empty on
                    ' every page.
                    ReDim oi(0)

                    ' The counter starts at -1, so at each BPG it equals the number of pages
                    ' already finished. With numPagesToConvert = 2 it becomes 0, then 1, and at
                    ' the third BPG reaches 2 and exits, so two pages are written.
                    AFP2PDF_CurrFileState.numPagesConverted = AFP2PDF_CurrFileState.numPagesConverted + 1

                    ' Exiting here leaves the extra page unstarted, before its BPG is handled.
                    If (AFP2PDF_CurrFileState.numPagesConverted >= numPagesToConvert) Then Exit While

                    pt = pt + pb

                    pgWin = -1

                    Call AFP2PDF_DoBPG(pt, pb, p1, mmid, pgNum)

                    If (p1 <> "") Then fcc = p1

                    ' Reads the medium map for fcc and copies its offsets, page number, page index
                    ' and suppression value into AFP2PDF_CurrPageState. The same call also
                    ' refreshes oln and omL for the EPG overlays.
                    If (fcc <> "") Then
                        fr = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, fcc, mif, pex, 0, "")
                        If (fr) Then
                            modAFP.AFPread_GetMediumMapInfo(mif, pex, mmid, 0, 0, 0, 0, PGX, PGY, pgPIN, 0, False, 0, False, 0, oln, omL, PGO, -1)
                            AFP2PDF_CurrPageState.mmPGPoffsetX = PGX
                            AFP2PDF_CurrPageState.mmPGPoffsetY = PGY
                            AFP2PDF_CurrPageState.mmPageNumber = mmid
                            AFP2PDF_CurrPageState.mmPGPrgIndex = pgNum
                            AFP2PDF_CurrPageState.mmSupressionID = PGO
                        End If
                    End If

                ' fcc is passed to the IMM handler; this is the field that can set the medium map
                ' name used at later BPGs.
                Case &HD3ABCC ' IMM
                    AFP2PDF_DoIMM(pt, pb, fcc)
                    pt = pt + pb

                ' Unrecognised fields are skipped by their length.
                Case Else
                    pt = pt + pb
            End Select

            ' Every 251 fields the message loop is pumped so the application keeps handling events
            ' during long files.
            pPT = pPT + 1 : If (pPT > 250) Then pPT = 0 : Application.DoEvents()
        End While
        On Error GoTo 0

        ' ensure that pdf file is closed & info written to disk
        aT = System.Environment.TickCount
        ' The success path passes an empty name to PDFwrite_CloseFile, whereas ErrOnConvert passes
        ' pdfFileName.
        Call modPDF.PDFwrite_CloseFile("", AFP2PDF_CurrFileState.pdfFileNumber)
        tmpSt = System.Environment.TickCount - aT

        modFileAPI.FileNum_Close(AFP2PDF_CurrFileState.afpFileNumber)
        modFileAPI.FileNum_Close(AFP2PDF_CurrFileState.pdfFileNumber)


        Convert_AFPtoPDF = True
        ' Releases the per-call font, image and page arrays before returning.
        ReDim oi(0)
        ReDim aft(0)
        ReDim pft(0)
        ReDim PSI(0)
        ReDim aii(0)

        aT = System.Environment.TickCount - tSt

        Exit Function

' Reached when the AFP file is missing, when the PDF cannot be created or appended, or on any
' run-time error while an On Error GoTo ErrOnConvert is active.
ErrOnConvert:
        Call modPDF.PDFwrite_CloseFile(pdfFileName, AFP2PDF_CurrFileState.pdfFileNumber)
        modFileAPI.FileNum_Close(AFP2PDF_CurrFileState.afpFileNumber)
        modFileAPI.FileNum_Close(AFP2PDF_CurrFileState.pdfFileNumber)

        Convert_AFPtoPDF = False

    End Function

    ''' <summary>
    ''' Converts several page ranges into one PDF. Each pair (afpPageOffsetArray(i),
    ''' afpPageCountArray(i)), for i below afpOffsetCount, gives a start offset and the number of
    ''' pages to take from it. Unlike Convert_AFPtoPDF it has no replaceSpotBrown parameter and does
    ''' not reset AFP2PDF_CurrFileState.spotBrown.
    ''' </summary>
    Public Function Convert_AFPtoPDF_PageArray( _
                        ByVal afpFileName As String, ByVal pdfFileName As String, ByRef afpPageOffsetArray() As Long, ByRef afpPageCountArray() As Integer, ByVal afpOffsetCount As Integer, _
                        ByVal afpFontPath As String, ByRef afpFontNames() As String, _
                        ByVal pdfFontPath As String, ByRef pdfFontFileNames() As String, ByRef pdfFontSizes() As Double, _
                        ByVal psegImagePath As String, ByRef afpPSegNames() As String, ByRef pdfPageOverlayFileNames() As String, _
                        ByRef pdfPageCropWidths() As Integer, ByRef pdfPageCropHeights() As Integer, _
                        ByVal appendPDFifExists As Boolean) As Boolean

        Dim pt As Long, pf As Integer
        Dim tp As Long
        Dim pb As Integer
        Dim bt As Long

        Dim bpN As Integer, bpI As Integer
        Dim isTime As Integer, pgdN As Integer
        Dim mcfN As Integer
        Dim PGX As Integer, PGY As Integer, PGO As Integer
        Dim omL As Integer

        Dim pPT As Integer

        Dim stc As Integer, tg As Integer
        Dim sfN As Integer
        Dim aft() As AFPfont
        Dim oi() As Integer
        Dim pft() As PDFfont

        Dim uT As Integer

        Dim fcc As String, pex As Long
        Dim mif As String

        Dim mmid As Integer, pgNum As Integer
        Dim pgWin As Integer
        Dim pgPIN As Integer

        Dim p1 As String

        Dim oln() As String

        Dim aii() As AFP2PDF_ImageInfo
        Dim ain As Integer

        Dim PSI() As AFP2PDF_ImageInfo
        Dim PsegsN As Integer

        Dim epN As Integer

        ' pageCount is the page limit for the current range. fPGI counts BPG fields met in that
        ' range, starting at -1.
        Dim pageCount As Integer
        Dim fPGI As Integer

        AFP2PDF_CurrFileState.afpFileName = afpFileName
        AFP2PDF_CurrFileState.pdfFileName = pdfFileName
        AFP2PDF_CurrFileState.numPagesToConvert = 0

        Dim ax As Integer
        ' The stored target is the sum of all range counts; for counts {2, 1} it is 3.
        For ax = 0 To afpOffsetCount - 1
            AFP2PDF_CurrFileState.numPagesToConvert = AFP2PDF_CurrFileState.numPagesToConvert + afpPageCountArray(ax)
        Next ax

        ReDim AFP2PDF_FileImages(0)
        AFP2PDF_FileImageCount = 0

        AFP2PDF_DidJPEGcsCMYK = False

        '  file not converted yet
        AFP2PDF_CurrFileState.numPagesConverted = -1

        Dim tSt As Integer, tmpSt As Integer
        tSt = System.Environment.TickCount

        If (Not AFP2PDF_FileExists(afpFileName)) Then
            GoTo ErrOnConvert
        Else
            On Error GoTo ErrOnConvert
            modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFileName, AFP2PDF_CurrFileState.afpFileNumber)
            AFP2PDF_CurrFileState.afpFileSize = modFileAPI.FileNum_GetFileSize(AFP2PDF_CurrFileState.afpFileNumber)
            On Error GoTo 0
        End If

        Dim fr As Boolean

        If (Not AFP2PDF_FileExists(pdfFileName)) Then
            fr = modPDF.PDFwrite_CreateFile(pdfFileName, "1.2")
        Else
            If (Not appendPDFifExists) Then
                fr = modPDF.PDFwrite_CreateFile(pdfFileName, "1.2")
            Else
                fr = modPDF.PDFwrite_AppendExistingFile(pdfFileName)
            End If
        End If

        If (Not fr) Then GoTo ErrOnConvert

        On Error GoTo ErrOnConvert
        modFileAPI.FileNum_OpenBINARY(pdfFileName, AFP2PDF_CurrFileState.pdfFileNumber)
        On Error GoTo 0

        ' init resources array
        ReDim aft(0), pft(0), PSI(0), aii(0)

        Dim aT As Integer, aAT As Integer
        aT = System.Environment.TickCount

        ' convert resources
        Call AFP2PDF_DoAllRes(afpFontPath, afpFontNames, pdfFontPath, pdfFontFileNames, pdfFontSizes, psegImagePath, afpPSegNames, pdfPageOverlayFileNames, PSI, aii, pft, aft, sfN)

        aAT = aAT + (System.Environment.TickCount - aT)

        PsegsN = -1 : ain = -1
        tg = -1 : stc = -1
        On Error Resume Next
        tg = UBound(pdfPageCropWidths) : stc = UBound(pdfPageCropHeights)
        PsegsN = UBound(afpPSegNames) : ain = UBound(pdfPageOverlayFileNames)
        On Error GoTo ErrOnConvert

        ' init page state
        ReDim oi(0)
        fcc = "" : p1 = "" : mif = "" : ReDim oln(0)

        ' run thru offsets array
        Dim az As Integer
        ' Each range restarts the field loop at its own offset. fcc, oln, omL and pgWin are not
        ' reset between ranges, so a range starts with the values left by the previous one.
        For az = 0 To afpOffsetCount - 1

            pt = afpPageOffsetArray(az)
            pageCount = afpPageCountArray(az)

            ' init dump section
            If (pt < 1) Then pt = 1

            ' Starting at -1 makes the first BPG of the range count as 0, mirroring the -1 start
            ' of numPagesConverted.
            fPGI = -1

            While (pt <= AFP2PDF_CurrFileState.afpFileSize)

                modAFP.AFPfile_ReadField(AFP2PDF_CurrFileState.afpFileName, pt, pf, pb, AFP2PDF_CurrFileState.afpFileNumber)

                Select Case pf
                    Case &HD3A89B ' BPT
                        aT = System.Environment.TickCount
                        pt = pt + pb
                        AFP2PDF_DoBPT(pt, 0, 0, aft, pft, sfN, oi, pgWin, PGO, tp)
                        pt = pt + tp
                        bpN = bpN + (System.Environment.TickCount - aT)

                    Case &HD3AF5F ' IPS
                        aT = System.Environment.TickCount
                        AFP2PDF_DoIPS(pt, pb, afpPSegNames, PsegsN, PSI, 0, 0, 1.0, 1.0)
                        pt = pt + pb
                        isTime = isTime + (System.Environment.TickCount - aT)

                    Case &HD3AFD8 ' IPO
                        aT = System.Environment.TickCount
                        AFP2PDF_DoIPO(pt, pb, afpPSegNames, PsegsN, PSI, 1.0, 1.0, aft, pft, sfN)
                        pt = pt + pb
                        isTime = isTime + (System.Environment.TickCount - aT)

                    Case &HD3A87B ' BII
                        aT = System.Environment.TickCount
                        pt = pt + pb
                        AFP2PDF_DoBII(pt, pb, bt, 0, 0)
                        pt = pt + bt
                        bpI = bpI + (System.Environment.TickCount - aT)

                    Case &HD3A6AF ' PGD
                        aT = System.Environment.TickCount
                        AFP2PDF_DoPGD(pt, pb, pdfPageOverlayFileNames, ain, aii, pdfPageCropWidths, tg, pdfPageCropHeights, stc, afpPSegNames, PsegsN, PSI, oln, omL)
                        pt = pt + pb
                        pgdN = pgdN + (System.Environment.TickCount - aT)

                    Case &HD3AB8A, &HD3B18A ' MCF
                        aT = System.Environment.TickCount
                        AFP2PDF_DoMCF(pt, pb, pf, aft, sfN, oi, pgWin)
                        pt = pt + pb
                        mcfN = mcfN + (System.Environment.TickCount - aT)

                    Case &HD3A9AF ' EPG
                        aT = System.Environment.TickCount
                        For uT = 0 To omL - 1
                            Call AFP2PDF_DoOverlay(afpPSegNames, PsegsN, PSI, _
                                                  1.0, 1.0, aft, pft, sfN, _
                                                  0, 0, 0, _
                                                  oln(uT) _
                                                  )
                        Next uT

                        AFP2PDF_DoEPG()

                        ' check if all pages of this range have been converted
                        If (fPGI >= pageCount) Then Exit While

                        pt = pt + pb
                        epN = epN + (System.Environment.TickCount - aT)
                        fcc = ""

                    Case &HD3A8AF ' BPG
                        ReDim oi(0)

                        AFP2PDF_CurrFileState.numPagesConverted = AFP2PDF_CurrFileState.numPagesConverted + 1

                        ' With pageCount = 2, fPGI goes 0, 1, then 2 at the third BPG, which exits
                        ' the While loop so exactly two pages come from this range.
                        fPGI = fPGI + 1 : If (fPGI >= pageCount) Then Exit While

                        pt = pt + pb

                        pgWin = -1

                        Call AFP2PDF_DoBPG(pt, pb, p1, mmid, pgNum)

                        If (p1 <> "") Then fcc = p1

                        If (fcc <> "") Then
                            fr = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, fcc, mif, pex, 0, "")
                            If (fr) Then
                                modAFP.AFPread_GetMediumMapInfo(mif, pex, mmid, 0, 0, 0, 0, PGX, PGY, pgPIN, 0, False, 0, False, 0, oln, omL, PGO, -1)
                                AFP2PDF_CurrPageState.mmPGPoffsetX = PGX
                                AFP2PDF_CurrPageState.mmPGPoffsetY = PGY
                                AFP2PDF_CurrPageState.mmPageNumber = mmid
                                AFP2PDF_CurrPageState.mmPGPrgIndex = pgNum
                                AFP2PDF_CurrPageState.mmSupressionID = PGO
                            End If
                        End If

                    Case &HD3ABCC ' IMM
                        AFP2PDF_DoIMM(pt, pb, fcc)
                        pt = pt + pb

                    Case Else
                        pt = pt + pb
                End Select

                pPT = pPT + 1 : If (pPT > 250) Then pPT = 0 : Application.DoEvents()
            End While
        Next az
        ' Error trapping is switched off only after every range has been processed.
        On Error GoTo 0

        ' ensure that pdf file is closed & info written to disk
        aT = System.Environment.TickCount
        Call modPDF.PDFwrite_CloseFile("", AFP2PDF_CurrFileState.pdfFileNumber)
        tmpSt = System.Environment.TickCount - aT

        modFileAPI.FileNum_Close(AFP2PDF_CurrFileState.afpFileNumber)
        modFileAPI.FileNum_Close(AFP2PDF_CurrFileState.pdfFileNumber)


        Convert_AFPtoPDF_PageArray = True
        ReDim oi(0)
        ReDim aft(0)
        ReDim pft(0)
        ReDim PSI(0)
        ReDim aii(0)

        aT = System.Environment.TickCount - tSt

        Exit Function

' Cleanup matches Convert_AFPtoPDF; the PDF is closed even when it was only partly written.
ErrOnConvert:
        Call modPDF.PDFwrite_CloseFile(pdfFileName, AFP2PDF_CurrFileState.pdfFileNumber)
        modFileAPI.FileNum_Close(AFP2PDF_CurrFileState.afpFileNumber)
        modFileAPI.FileNum_Close(AFP2PDF_CurrFileState.pdfFileNumber)

        Convert_AFPtoPDF_PageArray = False

    End Function

End Class
