Option Strict Off
Option Explicit On

Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Partial Module modAFPviewer

    'File info

    'Resource paths

    'Slide show defaults
    Public AFPvwr_SSincSeconds As Integer
    Public AFPvwr_SSincPages As Integer
    Public AFPvwr_SS_AllFiles As Boolean
    Public AFPvwr_SS_FileMode As String
    Public AFPvwr_SS_NumPages As Integer
    Public AFPvwr_SS_PageMode As String
    Public AFPvwr_SS_PageTime As Integer
    Public AFPvwr_SS_FileArray() As String
    Public AFPvwr_SS_FileCount As Integer
    Public AFPvwr_SS_CurrFileIndex As Integer

    'Page info
    Public AFPvwr_PageDC As Int32
    Public AFPvwr_PageW As Int32
    Public AFPvwr_PageH As Int32
    Public AFPvwr_PageNum As Int32
    Public AFPvwr_PageCurrRotation As Int32

    Public AFPvwr_ScaledPageDPIx As Int32
    Public AFPvwr_ScaledPageDPIy As Int32

    'dialog boxes
    Public AFPvwr_OpenPath As String
    Public AFPvwr_SpotColorOverride As Int32 = -1

    'overlay
    Public AFPvwr_Overlay_FN As String
    Public AFPvwr_Overlay_Stretch As Boolean
    Public AFPvwr_Overlay_Width As Int32
    Public AFPvwr_Overlay_Height As Int32
    Public AFPvwr_Overlay_DPIy As Int32
    Public AFPvwr_Overlay_DPIx As Int32
    Public AFPvwr_Overlay_hDC As Int32
    Public AFPvwr_PageOverlays() As AFPvwr_OverlayRule

    'PDF font map
    Public AFPvwr_PDFfonts() As AFPvwr_FontMap
    Public AFPvwr_PDFfontCount As Int32

    'library objects
    Private modConvert_AFP2DC As New clsConvert_AFP2DC
    Private modConvert_DC2TIF As New clsConvert_DC2TIF

    Public Function AFPvwr_ASCIItoEBCDIC(ByVal inpStr As String) As String
        AFPvwr_ASCIItoEBCDIC = modAFP.AFP_ascii2ebcdic_String(inpStr)
    End Function

    Public Function AFPvwr_EBCDICtoASCII(ByVal inpStr As String) As String
        AFPvwr_EBCDICtoASCII = modAFP.AFP_ebcdic2ascii_String(inpStr)
    End Function

    ''' <summary>
    ''' Returns the file's opening comments as ASCII text and reports through commentsAreEBCDIC
    ''' whether they were stored in EBCDIC.
    ''' </summary>
    Public Function AFPvwr_GetInitialComments(ByVal afpFileName As String, ByRef commentsAreEBCDIC As Boolean) As String
        Dim retStr As String
        Dim isOK As Boolean
        'get initial comments
        commentsAreEBCDIC = False
        retStr = ""
        isOK = modAFP.AFPfile_GetInitialComments(AFPvwr_FileName, retStr)

        'replace nulls with spaces
        retStr = Replace(retStr, Chr(0), " ")

        'convert EBCDIC comments to ASCII 
        If Len(retStr) > 0 Then
            If modAFP.AFP_IsTextEbcdic(retStr) Then
                commentsAreEBCDIC = True
                retStr = modAFP.AFP_ebcdic2ascii_String(retStr)
            End If
        End If

        'return initial comments
        AFPvwr_GetInitialComments = retStr
    End Function

    ''' <summary>
    ''' Returns the text inside a screen rectangle of one page. The page is converted to a temporary
    ''' XML file and its TEXT and STRING elements are scanned in file order.
    ''' </summary>
    Public Function AFPvwr_GetRectText(ByVal afpFileName As String, ByVal afpPageOffset As Integer, ByVal afpPageRectX1 As Integer, ByVal afpPageRectY1 As Integer, ByVal afpPageRectX2 As Integer, ByVal afpPageRectY2 As Integer) As String
        Dim retStr As String, tmpXMLfile As String, tmpFN As Integer, tmpStr As String
        Dim prevTextY As Integer, prevTextX2 As Integer, prevTextH As Integer, prevTextW As Integer, prevTextString As String
        Dim isOK As Boolean, TextX1 As Integer, TextX2 As Integer, TextY1 As Integer, TextY2 As Integer, tmpW As Integer
        Dim TextW As Integer, TextH As Integer
        Dim rectX1 As Integer, rectX2 As Integer, rectY1 As Integer, rectY2 As Integer

        'adjust param coords for page rotation
        'note the adjusted rect coords will not be the same size if the rect is NOT selected when page rotation is 90 or 270
        Select Case AFPvwr_PageCurrRotation
            ' Maps the selection back to unrotated page coordinates. At 180 both axes are
            ' mirrored, e.g. PageW 1000 and X 100..300 become X 700..900.
            Case 0 : rectX1 = afpPageRectX1 : rectX2 = afpPageRectX2 : rectY1 = afpPageRectY1 : rectY2 = afpPageRectY2
            Case 90 : rectX1 = afpPageRectY1 : rectX2 = afpPageRectY2 : rectY1 = AFPvwr_PageW - afpPageRectX2 : rectY2 = AFPvwr_PageW - afpPageRectX1
            Case 180 : rectX1 = AFPvwr_PageW - afpPageRectX2 : rectX2 = AFPvwr_PageW - afpPageRectX1 : rectY1 = AFPvwr_PageH - afpPageRectY2 : rectY2 = AFPvwr_PageH - afpPageRectY1
            Case 270 : rectX1 = AFPvwr_PageH - afpPageRectY2 : rectX2 = AFPvwr_PageH - afpPageRectY1 : rectY1 = afpPageRectX1 : rectY2 = afpPageRectX2
        End Select
        afpPageRectX1 = rectX1 : afpPageRectX2 = rectX2 : afpPageRectY1 = rectY1 : afpPageRectY2 = rectY2

        'swap coords if rect defines area in reverse
        If afpPageRectX1 > afpPageRectX2 Then tmpW = afpPageRectX1 : afpPageRectX1 = afpPageRectX2 : afpPageRectX2 = tmpW
        If afpPageRectY1 > afpPageRectY2 Then tmpW = afpPageRectY1 : afpPageRectY1 = afpPageRectY2 : afpPageRectY2 = tmpW

        'init
        retStr = ""
        tmpStr = ""
        tmpXMLfile = ""
        tmpXMLfile = AFPvwr_GetTempFileName
        prevTextY = 0
        prevTextX2 = 0
        prevTextH = 0
        prevTextW = 0
        prevTextString = ""

        'convert page to XML file
        isOK = modConvert_AFP2XML.Convert_AFPtoXML(afpFileName, afpPageOffset, 1, AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths, tmpXMLfile)

        'read XML file to collect all text strings
        modFileAPI.FileNum_OpenINPUT(tmpXMLfile, tmpFN)
        Do Until modFileAPI.FileNum_IsEOF(tmpFN)
            'get a line of text from the XML file
            tmpStr = ""
            modFileAPI.FileNum_Input_GetLineString(tmpFN, -1, tmpStr)
            tmpStr = Trim(tmpStr)

            'if TEXT element then get x & y & h
            If Left(tmpStr, 6) = "<TEXT " Then
                'get TEXT props from XML
                AFPvwrXML_GetTextProps(tmpStr, TextX1, TextY1, TextW, TextH)
                TextX2 = TextX1 + TextW - 1
                ' The TEXT Y is treated as the baseline, so the top is Y minus height, e.g. Y 500
                ' and H 40 give Y1 460 and Y2 499.
                TextY1 = TextY1 - TextH
                TextY2 = TextY1 + TextH - 1
            End If

            'if STRING element then get string
            If ((TextX1 >= afpPageRectX1 And TextX1 <= afpPageRectX2) Or (TextX2 >= afpPageRectX1 And TextX2 <= afpPageRectX2)) Then
                If ((TextY1 >= afpPageRectY1 And TextY1 <= afpPageRectY2) Or (TextY2 >= afpPageRectY1 And TextY2 <= afpPageRectY2)) Then
                    If Left(tmpStr, 8) = "<STRING>" Then
                        'get STRING string from XML
                        AFPvwrXML_GetTextString(tmpStr, prevTextString)

                        'got a string, add it to the returned textstring
                        If retStr.Length = 0 Then
                            retStr = retStr & prevTextString
                        Else
                            ' Runs are on the same line only if their bottom edges match exactly
                            ' and the new run starts to the right of the last one. Anything else
                            ' starts a new line.
                            If prevTextY = TextY2 And prevTextX2 < TextX1 Then 'on same line
                                ' A gap under 20% of the previous run's height joins the runs
                                ' without a space, e.g. H 50 gives a 10-unit threshold.
                                If TextX1 - prevTextX2 < prevTextH * 0.2 Then retStr = retStr & prevTextString Else retStr = retStr & " " & prevTextString
                            Else 'on diff line
                                retStr = retStr & vbCrLf & prevTextString
                            End If
                        End If

                        'save parms for next time
                        prevTextY = TextY2
                        prevTextX2 = TextX2
                        prevTextW = TextW
                        prevTextH = TextH
                    End If
                End If
            End If
        Loop
        modFileAPI.FileNum_Close(tmpFN)

        'return string value
        AFPvwr_GetRectText = retStr
    End Function

    ''' <summary>
    ''' Slide show timer step: counts ticks and, when the page time is reached, shows the next page
    ''' or opens the next file.
    ''' </summary>
    Public Sub AFPvwr_SlideShow_DoTick()
        'if processing then wait for next tick
        If AFPvwr_IsProcessing Then Exit Sub

        'see if slides should advance
        AFPvwr_SSincSeconds = AFPvwr_SSincSeconds + 1
        ' Each tick adds one. The page changes once the count reaches the page time.
        If AFPvwr_SSincSeconds >= AFPvwr_SS_PageTime Then
            'variables
            Dim currPage As Integer, maxF As Integer, rnd1 As Integer
            Dim currFN As String, currFI As Integer

            'init
            currFN = Mid(AFPvwr_FileName, InStrRev(AFPvwr_FileName, "\") + 1)
            currPage = AFPvwr_SS_NumPages
            currFI = AFPvwr_SS_CurrFileIndex
            maxF = AFPvwr_SS_FileCount
            ' A page count below 1 means show every page of the file.
            If currPage < 1 Then currPage = AFPvwr_FilePageCount
            Randomize()

            'increment file or goto next page
            If AFPvwr_SS_AllFiles = True And AFPvwr_SSincPages >= currPage - 1 Then
                'get new file index
                AFPvwr_SS_CurrFileIndex = AFPvwr_SS_CurrFileIndex + 1
                ' Wraps to the first file after the last array entry.
                If AFPvwr_SS_CurrFileIndex > AFPvwr_SS_FileArray.Length - 1 Then
                    'loop back to 1st file
                    AFPvwr_SS_CurrFileIndex = 0
                End If

                If (InStr(1, AFPvwr_SS_FileMode, "sequential", vbTextCompare) <> 0) Or (AFPvwr_SS_FileCount <= 1) Then
                    'sequential
                    If currFI >= (maxF - 1) Then
                        'reset index
                        currFI = 0
                    Else
                        'increment file index
                        currFI = currFI + 1
                    End If

                    AFPvwr_SSincPages = 0
                Else
                    'random
                    Do
                        rnd1 = Int(Rnd() * AFPvwr_SS_FileCount)
                    Loop While rnd1 = currFI
                    AFPvwr_SS_CurrFileIndex = rnd1
                    AFPvwr_SSincPages = 0
                End If

                'open next file in slide show
                If AFPvwr_SS_FileArray(AFPvwr_SS_CurrFileIndex) <> "" Then
                    AFPvwr_OpenAFPfile(AFPvwr_SS_FileArray(AFPvwr_SS_CurrFileIndex), 1, False)
                End If

                AFPvwr_SSincSeconds = 0
            Else
                'random page
                If InStr(1, AFPvwr_SS_PageMode, "sequential", vbTextCompare) <> 0 Then
                    'sequential
                    currFI = AFPvwr_PageNum
                    ' After the last page the show goes on at page 1.
                    If AFPvwr_PageNum >= AFPvwr_FilePageCount Then
                        currFI = 1
                    Else
                        currFI = currFI + 1
                    End If

                    AFPvwr_OpenPage(AFPvwr_FileName, currFI)
                    AFPvwr_SSincPages = AFPvwr_SSincPages + 1
                Else
                    'random page
                    Do
                        ' Rnd is in [0,1), so after conversion to Integer the result falls between
                        ' 1 and the page count.
                        rnd1 = (Rnd() * (AFPvwr_FilePageCount - 1)) + 1
                        ' With one page every draw is 1, so the loop would never end while that
                        ' page is showing.
                        If AFPvwr_FilePageCount = 1 Then Exit Do
                    Loop While rnd1 = AFPvwr_PageNum
                    AFPvwr_OpenPage(AFPvwr_FileName, rnd1)
                    If AFPvwr_FilePageCount = 1 Then
                        ' A one-page file adds the whole page target at once, so the next advance
                        ' moves to another file.
                        AFPvwr_SSincPages = AFPvwr_SSincPages + AFPvwr_SS_NumPages
                    Else
                        AFPvwr_SSincPages = AFPvwr_SSincPages + 1
                    End If
                End If

                'reset time
                AFPvwr_SSincSeconds = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the AFP-to-PDF font mapping from the application settings. The array is always
    ''' rebuilt, even when the stored count is zero.
    ''' </summary>
    Public Sub AFPvwrPDF_InitFontMap()
        'init var
        Dim ct As Integer, tmpStr As String, a As Integer, fm() As AFPvwr_FontMap

        'get reg setting for font map count
        ct = Val(GetSetting("AFPviewer", "FontMap", "Count", ""))

        'redim array to this count (even if zero)
        If ct = 0 Then
            ' With no mapping, a one-element array is kept so element 0 can still be read. The
            ' count of 0 tells callers it holds nothing.
            ReDim AFPvwr_PDFfonts(0)
            AFPvwr_PDFfontCount = 0
        Else
            ReDim AFPvwr_PDFfonts(ct - 1)
            For a = 0 To ct - 1
                ' Each numbered value names a settings section that holds CodedFont, PDF and
                ' PtSize. An empty name leaves that slot at its defaults.
                tmpStr = GetSetting("AFPviewer", "FontMap", a, "")
                If tmpStr <> "" Then
                    AFPvwr_PDFfonts(a).AFPfontName = GetSetting("AFPviewer", tmpStr, "CodedFont", "")
                    AFPvwr_PDFfonts(a).pdfFontName = GetSetting("AFPviewer", tmpStr, "PDF", "")
                    ' Val returns 0 for a missing or non-numeric point size.
                    AFPvwr_PDFfonts(a).PDFpointSize = Val(GetSetting("AFPviewer", tmpStr, "PtSize", ""))
                End If
            Next
            AFPvwr_PDFfontCount = ct
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick an image file, asks whether to stretch it, loads it into a DC and
    ''' reapplies the page overlay rules.
    ''' </summary>
    Public Sub AFPvwr_Overlay_Choose()
        'choose overlay image file
        Dim tmpDir As String, fn As String, sa1(4) As String, sa2(4) As String
        Dim aMgtResult As Integer

        'get image file
        sa1(0) = "Bitmap Files         (*.BMP)" : sa2(0) = "*.bmp"
        sa1(1) = "TIF Files         (*.TIF)" : sa2(1) = "*.tif"
        sa1(2) = "JPG Files         (*.JPG)" : sa2(2) = "*.jpg"
        sa1(3) = "GIF Files         (*.GIF)" : sa2(3) = "*.gif"
        sa1(4) = "PNG Files         (*.PNG)" : sa2(4) = "*.png"
        ' ReDim without Preserve discards the five single-type filters, so only the combined
        ' filter is offered.
        ReDim sa1(0) : ReDim sa2(0)
        sa1(0) = "Image Files (JPG, BMP, PNG, GIF, TIF)" : sa2(0) = "*.tif; *.gif; *.bmp; *.png; *.jpg"
        fn = CmDlgDLL_ShowOpenEx_SingleFile(sa1, sa2, frmMain, AFPvwr_OpenPath)
        If Len(fn) = 0 Then Exit Sub

        'get if image should be stretched to fit page
        aMgtResult = AFPvwr_ShowMsgBox("Should the overlay be stretched to fit the size of the page?", MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question, "Stretch overlay?")
        If aMgtResult = MsgBoxResult.Cancel Then Exit Sub

        AFPvwr_Overlay_FN = fn
        ' Any answer other than Yes, once Cancel has returned, means the overlay is not stretched.
        If aMgtResult = MsgBoxResult.Yes Then AFPvwr_Overlay_Stretch = True Else AFPvwr_Overlay_Stretch = False

        'open image file to hDC
        hDC_Destroy(AFPvwr_Overlay_hDC)
        hDC_CreateFromImageFile(AFPvwr_Overlay_FN, AFPvwr_Overlay_hDC, AFPvwr_Overlay_Width, AFPvwr_Overlay_Height, AFPvwr_Overlay_DPIx, AFPvwr_Overlay_DPIy)

        'change pageOverlay with this overlay image
        AFPvwr_Overlay_ApplyRules(False, -1)
    End Sub

    ''' <summary>
    ''' Draws an overlay DC onto the current page image, stretched to the page or scaled by the ratio
    ''' of page DPI to overlay DPI, and refreshes the display.
    ''' </summary>
    Public Sub AFPvwr_Overlay_Apply2(ByVal ovrDC As Int32, ByVal ovrWidth As Int32, ByVal ovrHeight As Int32, ByVal ovrDPIx As Int32, ByVal ovrDPIy As Int32, ByVal ovrStretch As Boolean)
        'vars
        Dim a As Int32, b As Int32, aScreenDC As Int32

        'get overlay's width & height
        If ovrStretch = True Or ovrWidth < 1 Or ovrHeight < 1 Then
            b = AFPvwr_PageW * AFPvwr_ScaledPageDPIx / AFPvwr_PageDPIx
            a = AFPvwr_PageH * AFPvwr_ScaledPageDPIy / AFPvwr_PageDPIy
        Else
            'get screen's dpi if the overlay's dpi were not retrieved at app startup
            If ovrDPIx = 0 Or ovrDPIy = 0 Then Call Display_GetInfo(0, 0, ovrDPIx, ovrDPIy, 0)

            'scale overlay's size to screen
            b = ovrWidth * AFPvwr_ScaledPageDPIx / ovrDPIx
            a = ovrHeight * AFPvwr_ScaledPageDPIy / ovrDPIy
        End If

        'put overlay image onto page image
        modDC.hDC_CopySection_InTiles(ovrDC, AFPvwr_PageDC, 0, 0, -1, -1, 0, 0, b, a, True, True, &H8800C6, -1)

        'mod759 -display result
        AFPvwr_UpdatePageDisplay()
    End Sub

    ''' <summary>
    ''' Renders a page range, given as 1-based inclusive numbers, to one TIF per page. A matching
    ''' overlay is applied when the option is checked, and the loop honours AFPvwr_StopExtract.
    ''' </summary>
    Public Sub AFPvwr_ConvertPages_2_TIF(ByVal startPage As Integer, ByVal endPage As Integer, ByVal outputDir As String, ByVal cropWidthInches As Single, ByVal cropHeightInches As Single, ByVal CreateTIFforFAX As Boolean, ByVal overlayImage As String)
        'vars
        Dim imageFolder As String, x As String, imgW As Integer, imgH As Integer, pgcnt As Integer, i As Integer, fn As String
        Dim outDCw As Integer, outDCh As Integer, outDC As Int32, hasOK As Boolean, bColor As Int32
        Dim afpPageWidth As Int32, afpPageHeight As Int32, afpPageOffset As Int64, hasOverlay As Boolean
        Dim tmpI As Int32, newW As Int32, newH As Int32
        Dim overlayDC As Int32, overlayW As Int32, overlayH As Int32
        Dim overlayDPIx As Int32, overlayDPIy As Int32
        Dim overlayStretch As Boolean, overlayX As Int32, overlayY As Int32, overlayR As Int32
        Dim imgBDP As Int32, imgDPIx As Int32, imgDPIy As Int32, aExtractedToDC As Int32

        'init globals
        AFPvwr_StopExtract = False
        If Right(outputDir, 1) <> "\" Then outputDir = outputDir & "\"
        imageFolder = AFPvwr_FileTitle
        AFPvwr_IsProcessing = True
        AFPvwr_VerifyPageResources(AFPvwr_FilePageOffsets(startPage - 1), endPage - startPage + 1)
        x = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths
        hasOverlay = False
        overlayY = 0
        overlayX = 0

        'process pages
        For pgcnt = startPage - 1 To endPage - 1
            'update status
            AFPvwr_CurrStatus = "Converting page # " & (pgcnt + 1) & " to TIF..."

            'get offset to page in afp file
            afpPageOffset = AFPvwr_FilePageOffsets(pgcnt)
            ' The format pads to at least eight digits, e.g. page 7 gives "_Pg00000007.TIF", so
            ' the files sort in page order.
            fn = outputDir & imageFolder & "_Pg" & VB6.Format(pgcnt + 1, "####00000000") & ".TIF"

            'get AFP page dimensions
            modAFP.AFPread_GetPageInfo(AFPvwr_FileName, afpPageOffset, imgW, imgH, afpPageWidth, afpPageHeight, "", AFPvwr_AFPresPath)
            outDCw = afpPageWidth : outDCh = afpPageHeight
            Do
                '999-fix issue with very large images (8x11 inches @ 600Xppi = 19800x13200 pxls = 261,360,000 bytes ... too large).
                'the max image size should not exceed 25,624,000 bytes (avoid out-of-mem issues when enlarged to 24bpp)
                If (imgW * outDCw / afpPageWidth) * (imgH * outDCh / afpPageHeight) > 25624000 Then
                    outDCw = outDCw \ 2
                    outDCh = outDCh \ 2
                Else
                    Exit Do
                End If
            Loop

            'get output image dimensions
            outDC = modDC.hDC_Create(imgW * (outDCw / afpPageWidth), imgH * (outDCh / afpPageHeight), 24, RGB(255, 255, 255))

            'convert afp to bitmap
            hasOK = modConvert_AFP2DC.Convert_AFPtoDC(AFPvwr_FileName, outDC, afpPageOffset, imgW, imgH, outDCw, outDCh, 0, 0, x, &HD3A8AF, AFPvwr_SpotColorOverride)

            'look for overlay to apply to image
            overlayDC = 0
            If frmExtractPages.CheckBox1.Checked = True Then
                tmpI = -1
                ' Returns the index of the overlay rule matching this 1-based page, or -1 when
                ' none applies.
                tmpI = AFPvwr_Overlay_ApplyRules(True, pgcnt + 1)
                If tmpI <> -1 Then
                    overlayDC = AFPvwr_PageOverlays(tmpI).ovrDC
                    overlayW = AFPvwr_PageOverlays(tmpI).ovrWidth
                    overlayH = AFPvwr_PageOverlays(tmpI).ovrHeight
                    overlayDPIx = AFPvwr_PageOverlays(tmpI).ovrDPIx
                    overlayDPIy = AFPvwr_PageOverlays(tmpI).ovrDPIy
                    overlayStretch = AFPvwr_PageOverlays(tmpI).ovrStretch
                End If
            End If

            'put overlay image onto page image
            If overlayDC <> 0 Then
                'get overlay image dimensions
                If overlayStretch = True Then
                    ' A stretched overlay is sized to the whole output image.
                    overlayX = imgW * (outDCw / afpPageWidth)
                    overlayY = imgH * (outDCh / afpPageHeight)
                Else
                    ' Overlay pixels divided by overlay DPI gives inches, and outDCw is the output
                    ' pixels per inch, e.g. 1700 px at 200 DPI is 8.5 in, which becomes 2550 px at
                    ' 300.
                    overlayX = overlayW * outDCw / overlayDPIx
                    overlayY = overlayH * outDCh / overlayDPIy
                End If

                modDC.hDC_CopySection_InTiles(overlayDC, outDC, 0, 0, -1, -1, 0, 0, overlayX, overlayY, True, True, &H8800C6, -1)
            End If

            'convert to TIF
            If Not CreateTIFforFAX Then
                ' Crop sizes are converted from inches to pixels with the same per-inch factor,
                ' outDCw and outDCh.
                modConvert_DC2TIF.Convert_DCtoTIF_Group3_1D(outDC, outDCw, outDCh, fn, cropWidthInches * outDCw, cropHeightInches * outDCh)
            Else
                modConvert_DC2TIF.Convert_DCtoTIF_Group3_1D_FAX(outDC, outDCw, outDCh, fn, cropWidthInches * outDCw, cropHeightInches * outDCh)
            End If

            'destroy output image
            modDC.hDC_Destroy(outDC)

            'check if user stopped extraction
            If AFPvwr_StopExtract Then Exit For
        Next

        'destroy output image
        modDC.hDC_Destroy(outDC)

        'extraction complete
        AFPvwr_IsProcessing = False
    End Sub

    ''' <summary>
    ''' Shows an input box above the main form and returns the text entered.
    ''' </summary>
    Public Function AFPvwr_ShowInputBox(ByVal inpText As String, Optional ByVal inpBoxTitle As String = "", Optional ByVal inpDefaultValue As String = "") As String
        Dim wasTopMost As Boolean, retStr As String

        'let the input box show above the main form
        wasTopMost = frmMain.TopMost
        ' TopMost is cleared so the dialog is not hidden behind the main form, then put back to
        ' its prior state.
        frmMain.TopMost = False
        retStr = InputBox(inpText, inpBoxTitle, inpDefaultValue)
        frmMain.TopMost = wasTopMost

        AFPvwr_ShowInputBox = retStr
    End Function

    Public Function AFPvwr_ShowMsgBox(ByVal msgText As String, Optional ByVal msgStyle As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal msgBoxTitle As String = "") As MsgBoxResult
        Dim wasTopMost As Boolean, retVal As MsgBoxResult

        'let the message box show above the main form
        wasTopMost = frmMain.TopMost
        ' TopMost is cleared so the message box is not hidden behind the main form, then put back
        ' to its prior state.
        frmMain.TopMost = False
        retVal = MsgBox(msgText, msgStyle, msgBoxTitle)
        frmMain.TopMost = wasTopMost

        AFPvwr_ShowMsgBox = retVal
    End Function

    ''' <summary>
    ''' Renders a page range to one image file per page with the given extension, using the same
    ''' scaling and overlay steps as the TIF export.
    ''' </summary>
    Public Sub AFPvwr_ConvertPages_2_ImageFile(ByVal startPage As Integer, ByVal endPage As Integer, ByVal outputDir As String, ByVal cropWidthInches As Single, ByVal cropHeightInches As Single, ByVal xtnFileType As String, ByVal overlayImage As String)
        'vars
        Dim imageFolder As String, x As String, imgW As Integer, imgH As Integer, pgcnt As Integer, i As Integer, fn As String
        Dim outDCw As Integer, outDCh As Integer, outDC As Int32, hasOK As Boolean, bColor As Int32
        Dim afpPageWidth As Int32, afpPageHeight As Int32, afpPageOffset As Int64, hasOverlay As Boolean
        Dim tmpI As Int32, newW As Int32, newH As Int32
        Dim overlayDC As Int32, overlayW As Int32, overlayH As Int32
        Dim overlayDPIx As Int32, overlayDPIy As Int32
        Dim overlayStretch As Boolean, overlayX As Int32, overlayY As Int32, overlayR As Int32
        Dim imgBDP As Int32, imgDPIx As Int32, imgDPIy As Int32, aExtractedToDC As Int32

        'init globals
        AFPvwr_StopExtract = False
        xtnFileType = Trim(UCase(xtnFileType))
        ' The extension is upper-cased and dotted, e.g. "tif" becomes ".TIF".
        If Left(xtnFileType, 1) <> "." Then xtnFileType = "." & xtnFileType
        If Right(outputDir, 1) <> "\" Then outputDir = outputDir & "\"
        imageFolder = AFPvwr_FileTitle
        AFPvwr_IsProcessing = True
        AFPvwr_VerifyPageResources(AFPvwr_FilePageOffsets(startPage - 1), endPage - startPage + 1)
        x = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths
        hasOverlay = False
        overlayY = 0
        overlayX = 0

        'process pages
        For pgcnt = startPage - 1 To endPage - 1
            'update status
            AFPvwr_CurrStatus = "Converting page # " & (pgcnt + 1) & " to Image..."

            'get offset to page in afp file
            afpPageOffset = AFPvwr_FilePageOffsets(pgcnt)
            fn = outputDir & imageFolder & "_Pg" & VB6.Format(pgcnt + 1, "####00000000") & xtnFileType

            'get AFP page dimensions
            modAFP.AFPread_GetPageInfo(AFPvwr_FileName, afpPageOffset, imgW, imgH, afpPageWidth, afpPageHeight, "", AFPvwr_AFPresPath)

            ' These dimensions replace the ones read just above.
            modAFP.AFPread_GetObjectDimensions(AFPvwr_FileName, afpPageOffset, imgW, imgH, afpPageWidth, afpPageHeight, 0, 0, 0, "", 0, "", -1)
            outDCw = afpPageWidth : outDCh = afpPageHeight
            Do
                If (imgW * outDCw / afpPageWidth) * (imgH * outDCh / afpPageHeight) > 25624000 Then
                    outDCw = outDCw \ 2
                    outDCh = outDCh \ 2
                Else
                    Exit Do
                End If
            Loop
            ' A crop of zero or less keeps the full scaled page size.
            If cropWidthInches > 0 Then
                newW = cropWidthInches * outDCw
            Else
                newW = imgW * outDCw / afpPageWidth
            End If
            If cropHeightInches > 0 Then
                newH = cropHeightInches * outDCh
            Else
                newH = imgH * outDCh / afpPageHeight
            End If

            'get output image dimensions
            outDC = modDC.hDC_Create(newW, newH, 24, RGB(255, 255, 255))

            'convert afp to bitmap
            modConvert_AFP2DC.Convert_AFPtoDC(AFPvwr_FileName, outDC, afpPageOffset, imgW, imgH, outDCw, outDCh, 0, 0, x, &HD3A8AF, AFPvwr_SpotColorOverride)

            'look for overlay to apply to image
            overlayDC = 0
            If frmExtractPages.CheckBox1.Checked = True Then
                tmpI = -1
                tmpI = AFPvwr_Overlay_ApplyRules(True, pgcnt + 1)
                If tmpI <> -1 Then
                    overlayDC = AFPvwr_PageOverlays(tmpI).ovrDC
                    overlayW = AFPvwr_PageOverlays(tmpI).ovrWidth
                    overlayH = AFPvwr_PageOverlays(tmpI).ovrHeight
                    overlayDPIx = AFPvwr_PageOverlays(tmpI).ovrDPIx
                    overlayDPIy = AFPvwr_PageOverlays(tmpI).ovrDPIy
                    overlayStretch = AFPvwr_PageOverlays(tmpI).ovrStretch
                End If
            End If

            'put overlay image onto page image
            If overlayDC <> 0 Then
                'get overlay image dimensions
                If overlayStretch = True Then
                    overlayX = imgW * (outDCw / afpPageWidth)
                    overlayY = imgH * (outDCh / afpPageHeight)
                Else
                    overlayX = overlayW * outDCw / overlayDPIx
                    overlayY = overlayH * outDCh / overlayDPIy
                End If

                modDC.hDC_CopySection_InTiles(overlayDC, outDC, 0, 0, -1, -1, 0, 0, overlayX, overlayY, True, True, &H8800C6, -1)
            End If

            'save outDC to output image file
            modDC.hDC_SaveToFile(outDC, fn, outDCw, outDCh)

            'destroy output image
            modDC.hDC_Destroy(outDC)

            'check if user stopped extraction
            If AFPvwr_StopExtract Then Exit For
        Next

        'destroy output image
        modDC.hDC_Destroy(outDC)

        'extraction complete
        AFPvwr_IsProcessing = False
    End Sub

End Module
