Imports System.IO
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Partial Module modAFPviewer

    Public AFPvwr_Print_DefPrinter As String
    Public AFPvwr_FTPaddress As String
    Public AFPvwr_FTPuserName As String
    Public AFPvwr_FTPpassword As String
    Public AFPvwr_FTPport As String
    Public AFPvwr_FTPpath As String
    Public AFPvwr_PageDPIx As Integer '/* dpi of the bitmap (pic1) */
    Public AFPvwr_PageDPIy As Integer '/*       "         "     */
    Public AFPvwr_RenderedSize As Size
    Public AFPvwr_QualityBPP As Integer '/* # of colors for the bitmap */
    Public AFPvwr_SelMDownX As Integer       'store the mouse position to drag a box selection
    Public AFPvwr_SelMDownY As Integer
    Public AFPvwr_SelPen As Pen         'used to draw the selection box
    Public AFPvwr_SelX1 As Integer       'selection coordinates (in terms of the displayed image P4)
    Public AFPvwr_SelY1 As Integer
    Public AFPvwr_SelX2 As Integer
    Public AFPvwr_SelY2 As Integer
    Public AFPvwr_CurrZoom As Double

    Public Sub AFPvwr_Initialize()
        'initialize a new instance of the AFPviewer program

        Dim proFile$, usrFile$, ft%
        Dim setCurrZoom$, setOnTop$, lW%, tmpStr$, winText$, i%, prevBR%, prevLbl$
        Dim ret As Boolean
        Dim str$, tempZoom$
        Dim ftpAddress$, ftpPassword$, ftpUser$, ftpPort$
        Dim printerFileName$
        Dim arrFiles() As String

        proFile = "C:\TestUp.txt"      'this is for FTP
        usrFile = "/u/cust/resources/shared/ddp/300dpi/USERTEST.TXT"    'include the path on the mainframe with the file name

        printerFileName = "C:\TestDown.txt"

        ftpAddress = "ftp.example"
        ftpUser = "root"
        ftpPassword = "<FTP_PASSWORD>"
        ftpPort = 21

        ret = False

        ReDim arrFiles(0)

        frmMain.Text = "AFPviewer"
        ' This depth is passed on when a rotated copy of the page is made.
        AFPvwr_QualityBPP = 16
        AFPvwr_UpdateMRUmenu()

        AFPvwr_NoErrReport = False      'it does no good to set this anywhere else but here
        AFPvwr_IsProcessing = False         'start with the nav frame enabled
        ' -1 marks that no selection box exists.
        AFPvwr_SelX1 = -1
        AFPvwr_SelY1 = -1
        AFPvwr_SelX2 = -1
        AFPvwr_SelY2 = -1
        AFPvwr_SelPen = New Pen(Color.Red)
        AFPvwr_SelPen.DashStyle = Drawing2D.DashStyle.Dash

        'create a module-wide copy to access
        AFPvwr_Print_DefPrinter = Prn_GetDefaultDeviceName()


        'change the min/max values to keep from causing a scroll bar to show up (when there's no need)
        frmMain.HScroll1.Maximum = 1000 + frmMain.HScroll1.LargeChange - 1
        frmMain.HScroll1.Minimum = 0
        ' Maximum was set so the usable range (Maximum - LargeChange + 1) is 1000. A fifth of
        ' that, 200, becomes the page step, and Maximum is reworked so the range stays 1000.
        ' With a starting LargeChange of 10: Maximum 1009, then 1009 + 200 - 10 = 1199,
        ' LargeChange 200, range 1199 - 200 + 1 = 1000, and SmallChange is 1000 / 12 rounded
        ' to 83.
        lW = CInt((frmMain.HScroll1.Maximum - frmMain.HScroll1.LargeChange + 1) / 5)
        frmMain.HScroll1.Maximum = frmMain.HScroll1.Maximum + lW - frmMain.HScroll1.LargeChange
        frmMain.HScroll1.LargeChange = lW
        frmMain.HScroll1.SmallChange = CInt((frmMain.HScroll1.Maximum - frmMain.HScroll1.LargeChange + 1) / 12)
        frmMain.VScroll1.Maximum = 1000 + frmMain.VScroll1.LargeChange - 1
        frmMain.VScroll1.Minimum = 0
        lW = CInt((frmMain.VScroll1.Maximum - frmMain.VScroll1.LargeChange + 1) / 5)
        frmMain.VScroll1.Maximum = frmMain.VScroll1.Maximum + lW - frmMain.VScroll1.LargeChange
        frmMain.VScroll1.LargeChange = lW
        frmMain.VScroll1.SmallChange = CInt((frmMain.VScroll1.Maximum - frmMain.VScroll1.LargeChange + 1) / 12)

        'set the spacing of the items in the menu
        Dim fCtl As Control
        Dim j%, tmpLng%

        tmpLng = 0
        For j = 0 To frmMain.MainMenu1.Items.Count - 1
            tmpLng = tmpLng + frmMain.MainMenu1.Items(j).Width + frmMain.MainMenu1.Items(j).Margin.Horizontal
        Next j
        tmpLng = tmpLng + frmMain.MainMenu1.Items(0).Width  'move over just a little more
        frmMain.Label1.Left = tmpLng
        frmMain.Combo1.Left = frmMain.Label1.Left + (frmMain.Label1.Width * 1.4)

        frmMain.Combo1.Items.Clear()
        frmMain.Combo1.Items.Add("1600%")
        frmMain.Combo1.Items.Add("800%")
        frmMain.Combo1.Items.Add("400%")
        frmMain.Combo1.Items.Add("200%")
        frmMain.Combo1.Items.Add("150%")
        frmMain.Combo1.Items.Add("125%")
        frmMain.Combo1.Items.Add("100%")
        frmMain.Combo1.Items.Add("50%")
        frmMain.Combo1.Items.Add("25%")
        frmMain.Combo1.Items.Add("Fit Width")
        frmMain.Combo1.Items.Add("Fit in Window")

        'set the mouse pos for the MouseDown() event
        AFPvwr_SelMDownX = -1
        AFPvwr_SelMDownY = -1

        'set the current page number & pgd name
        frmMain.NavTextPgNum.Text = ""
        frmMain.NavTextPGD.Text = ""

        'set the package/viewer zoom to the value from last viewing
        prevBR = 0
        ' Only a number is saved at exit, so a fit mode chosen last time comes back as its
        ' last computed percentage.
        tempZoom = GetSetting("AFPviewer", "Settings", "DefaultZoom", "")
        tempZoom = Replace(tempZoom, "%", "")
        On Error Resume Next    'this value could be garbage (if registry was messed with, etc.)
        ' A number too big for an Integer raises an overflow that is skipped here, leaving
        ' prevBR at 0 so the fallback below applies. A fractional saved zoom is rounded to a
        ' whole percent, e.g. 87.5 becomes 88.
        prevBR = Val(tempZoom)
        On Error GoTo 0
        If prevBR > 0 Then
            frmMain.Combo1.Text = prevBR & "%"
        ElseIf Len(frmMain.Combo1.Text) = 0 Then
            frmMain.Combo1.Text = "100%"
        End If
        ' Val stops at the "%", so "125%" gives 125.
        AFPvwr_CurrZoom = Val(frmMain.Combo1.Text)

        setCurrZoom = GetSetting("AFPviewer", "Settings", "ShowGrid", "")
        If StrComp(setCurrZoom, "TRUE", vbTextCompare) = 0 Then frmMain.mnuView_Grid.Checked = True

        setOnTop = GetSetting("AFPviewer", "Settings", "OnTop", "")
        If StrComp(setOnTop, "TRUE", vbTextCompare) = 0 Then frmMain.mnuView_OnTop.Checked = True
        ' Applied whether or not the setting was read, so TopMost always matches the menu
        ' check.
        frmMain.TopMost = frmMain.mnuView_OnTop.Checked

        AFPvwr_InitSSoptions()

        AFPvwr_InitPaths()

        'set the resource path (need to do this before we load the registry settings)
        If Not (Directory.Exists(AFPvwr_AFPresPath) = True) Or (Len(AFPvwr_AFPresPath) = 0) Then AFPvwr_AFPresPath = My.Application.Info.DirectoryPath

        ' Runs before AFPvwr_PositionControls so the controls are laid out for the restored
        ' window size.
        ret = Form_RestorePosition(frmMain, "AFPviewer", True, True, True, "")
        AFPvwr_PositionControls(frmMain)

        'load the main form & show it
        frmMain.Show()
        ' Lets the form paint before a file given on the command line is opened.
        System.Windows.Forms.Application.DoEvents()

        'open a file (if one was passed on the command line)
        If Command() <> "" Then
            prevBR = 0
            prevLbl = TimeString
            AFPvwr_OpenAFPfile(Command(), 1, False)
            ' End stops the process at once, without the usual form closing.
            If AFPvwr_FileName = "" Then End       '/* the file name was not a valid file so quit  */
        End If

        ' Runs even when no file was opened.
        Call AFPvwr_UpdateNavFrame()

    End Sub

    Public Sub AFPvwr_InitPaths()

        Dim fn As DirectoryInfo
        Dim di As DirectoryInfo
        Dim arrDir(0) As String
        Dim ret As Boolean, sKey As String, sSection As String, usePath1 As String
        Dim tmpPath$, searchPath$


        '/* set the user path */ (may be a list of subdirectories)
        AFPvwr_AFPresSubPaths = ""
        sSection = "Resources"
        sKey = "UsePath1"
        usePath1 = GetSetting("AFPviewer", sSection, sKey, "")
        ' Binary compare, so only an exact uppercase "TRUE" turns this on, unlike the
        ' case-blind checks in AFPvwr_Initialize.
        If StrComp(usePath1, "TRUE", vbBinaryCompare) = 0 Then
            sKey = "Path1"
            AFPvwr_AFPresPath = GetSetting("AFPviewer", sSection, sKey, "")
            ' A missing Path1 folder falls back to the application folder with no subpaths.
            If Not (Directory.Exists(AFPvwr_AFPresPath) = True) Then
                AFPvwr_AFPresPath = My.Application.Info.DirectoryPath
            Else

                tmpPath = AFPvwr_AFPresPath
                ' Ensures the separator so each folder name joins onto the path.
                If Not (Right$(tmpPath, 1) = "\") Then tmpPath = tmpPath & "\"
                di = New DirectoryInfo(AFPvwr_AFPresPath)
                For Each fn In di.GetDirectories()
                    ' Lists the immediate subfolders only, each as its full path followed by
                    ' "; ", e.g. "C:\res\a; C:\res\b; ". The list stays empty when the folder
                    ' has none.
                    AFPvwr_AFPresSubPaths = AFPvwr_AFPresSubPaths & tmpPath & fn.Name & "; "
                Next fn

            End If
        Else
            AFPvwr_AFPresPath = My.Application.Info.DirectoryPath      '/* eliminate .DefaultDirectory */
        End If


        sKey = "UseFTP"
        usePath1 = GetSetting("AFPviewer", sSection, sKey, "")
        If StrComp(usePath1, "TRUE", vbBinaryCompare) = 0 Then
            sKey = "FTPaddress"
            AFPvwr_FTPaddress = GetSetting("AFPviewer", sSection, sKey, "")
            sKey = "FTPusername"
            AFPvwr_FTPuserName = GetSetting("AFPviewer", sSection, sKey, "")
            sKey = "FTPpassword"
            AFPvwr_FTPpassword = GetSetting("AFPviewer", sSection, sKey, "")
            sKey = "FTPport"
            AFPvwr_FTPport = GetSetting("AFPviewer", sSection, sKey, "")
            sKey = "FTPpath"
            AFPvwr_FTPpath = GetSetting("AFPviewer", sSection, sKey, "")
        Else
            ' Only the address is reset; the other FTP fields keep whatever they held.
            AFPvwr_FTPaddress = ""
        End If

        sKey = "UsePDFfontsPath"
        usePath1 = GetSetting("AFPviewer", sSection, sKey, "")
        If StrComp(usePath1, "TRUE", vbBinaryCompare) = 0 Then
            sKey = "PDFfontsPath"
            AFPvwr_PDFfontsPath = GetSetting("AFPviewer", sSection, sKey, "")

            'this shouldn't happen, but if settings are corrupt due to older version it could
            If AFPvwr_PDFfontsPath = "" Then
                ' The fonts and images paths both fall back to the same "PDFpath" key.
                sKey = "PDFpath"
                AFPvwr_PDFfontsPath = GetSetting("AFPviewer", sSection, sKey, "")
            End If
        Else
            AFPvwr_PDFfontsPath = ""
        End If

        sKey = "UsePDFimagesPath"
        usePath1 = GetSetting("AFPviewer", sSection, sKey, "")
        If StrComp(usePath1, "TRUE", vbBinaryCompare) = 0 Then
            sKey = "PDFimagesPath"
            AFPvwr_PDFimagesPath = GetSetting("AFPviewer", sSection, sKey, "")

            'this shouldn't happen, but if settings are corrupt due to older version it could
            If AFPvwr_PDFimagesPath = "" Then
                sKey = "PDFpath"
                AFPvwr_PDFimagesPath = GetSetting("AFPviewer", sSection, sKey, "")
            End If
        Else
            AFPvwr_PDFimagesPath = ""
        End If

    End Sub

    Public Sub AFPvwr_InitSSoptions()

        Dim tempStr$

        tempStr = GetSetting("AFPviewer", "SlideShow", "AllFiles", "TRUE")
        tempStr = UCase(Trim(tempStr))
        ' InStr gives the match position, and any nonzero position converts to True, so any
        ' value containing TRUE counts.
        AFPvwr_SS_AllFiles = InStr(1, tempStr, "TRUE", vbTextCompare)

        tempStr = GetSetting("AFPviewer", "SlideShow", "FileMode", "SEQUENTIAL")
        tempStr = UCase(Trim(tempStr))
        AFPvwr_SS_FileMode = tempStr

        tempStr = GetSetting("AFPviewer", "SlideShow", "NumPages", "0")
        tempStr = Trim(tempStr)
        ' Non-numeric text reads as 0.
        AFPvwr_SS_NumPages = Val(tempStr)

        tempStr = GetSetting("AFPviewer", "SlideShow", "PageMode", "SEQUENTIAL")
        tempStr = UCase(Trim(tempStr))
        AFPvwr_SS_PageMode = tempStr

        tempStr = GetSetting("AFPviewer", "SlideShow", "PageTime", "5")
        tempStr = Trim(tempStr)
        ' Page time is kept at one or more. A blank or non-numeric value reads as 0 and
        ' becomes 1.
        If Val(tempStr) < 1 Then tempStr = "1"
        AFPvwr_SS_PageTime = tempStr

    End Sub

    Public Function AFPvwr_KillTempFile(tempFileName As String) As Boolean
        'needed function because on a delete failure we get an Err_Handler from modForms (old global error
        '     handler); if the file doesn't delete OK, on exit from this function (from Err_Handler)
        '     the global .Err_Flag (*_9x) is checked and an error of 70 is generated
        'note that this function will return TRUE if the file somehow doesn't exist

        File_Delete(tempFileName)

        ' True whenever the file is absent afterwards, including when it never existed.
        If File.Exists(tempFileName) = False Then
            AFPvwr_KillTempFile = True
        Else
            AFPvwr_KillTempFile = False
        End If

    End Function


    Public Sub AFPvwrPDF_AddEmptyMapItem(fontMapName As String)
        'make an empty registry item for the specified font name
        'we just make an empty setting item in the registry with the name specified
        '     by appending it to the list of font map items in the "FontMap" section

        Dim fontMapIdx%
        Dim i%, tempStr1$, tempStr2$

        tempStr1 = fontMapName
        ' These run before the duplicate check, so a name already listed also has its three
        ' values reset to empty.
        Call SaveSetting("AFPviewer", tempStr1, "CodedFont", "")
        Call SaveSetting("AFPviewer", tempStr1, "PDF", "")
        Call SaveSetting("AFPviewer", tempStr1, "PtSize", "")
        ' The "FontMap" section keeps a "Count" key and keys "0" to Count - 1 holding the
        ' names. A missing Count reads as 0.
        fontMapIdx = Val(GetSetting("AFPviewer", "FontMap", "Count", ""))
        For i = 0 To fontMapIdx - 1
            tempStr2 = GetSetting("AFPviewer", "FontMap", i, "")
            ' Case-blind, so a name that differs only in case is not listed twice.
            If StrComp(tempStr2, tempStr1, vbTextCompare) = 0 Then Exit Sub        'found a match
        Next i
        'if we get to this point, then we need to add the font name to our list of mapped fonts
        Call SaveSetting("AFPviewer", "FontMap", fontMapIdx, tempStr1)
        ' The new name goes at index Count, then Count grows by one.
        Call SaveSetting("AFPviewer", "FontMap", "Count", fontMapIdx + 1)
    End Sub

    Public Function AFPvwrPDF_GetFontMapEntry(cfName As String) As AFPvwr_FontMap
        'so we don't have to hard-code the number of entries, this uses the number of items that we know about
        '     (assuming the array has been initialized)
        'if the array has not been initialized, we automatically call it here

        Dim fontMap As AFPvwr_FontMap, i%

        AFPvwrPDF_InitFontMap()

        fontMap = Nothing   'so we know whether or not we've filled the structure (if we haven't fill it as "" 0 0)

        For i = 0 To AFPvwr_PDFfontCount - 1
            ' Case-blind match; the first match wins.
            If StrComp(AFPvwr_PDFfonts(i).AFPfontName, cfName, vbTextCompare) = 0 Then
                fontMap = AFPvwr_PDFfonts(i)
                Exit For
            End If
        Next i

        AFPvwrPDF_GetFontMapEntry = fontMap
    End Function

    Public Function AFPvwrPDF_IsFontMapped(afpCodedFontName As String) As Boolean
        'check to see if a registry entry exists for the specified font
        Dim ret As Boolean, tempStr1$, tempStr2$, tempStr3$, tempDbl#
        Dim i%, cnt%, fontMapName$

        fontMapName = afpCodedFontName
        tempStr2 = GetSetting("AFPviewer", fontMapName, "PDF")
        tempDbl = Val(GetSetting("AFPviewer", fontMapName, "PtSize"))
        ' A font counts as mapped only when its PDF value is non-empty and its name is in the
        ' FontMap list.
        If tempStr2 = "" Then
            AFPvwrPDF_IsFontMapped = False
            Exit Function
        End If

        ' A missing Count reads as 0, so the loop is skipped and the result is False.
        cnt = Val(GetSetting("AFPviewer", "FontMap", "Count"))
        ret = False
        For i = 0 To cnt - 1
            tempStr3 = GetSetting("AFPviewer", "FontMap", i)
            If StrComp(tempStr3, fontMapName, vbTextCompare) = 0 Then
                ret = True
                Exit For
            End If
        Next i

        If ret = False Then
            AFPvwrPDF_IsFontMapped = False
        Else
            AFPvwrPDF_IsFontMapped = ret
        End If

    End Function

    Public Sub AFPvwr_Terminate()

        'release memory (set any object variables to 'nothing') then unload the forms
        'AFP forms
        Call AFPvwr_CloseFile()

        ' Skipped while minimized so the layout restored at the next start is not the
        ' minimized one.
        If frmMain.WindowState <> FormWindowState.Minimized Then Form_SavePosition(frmMain, "AFPviewer", "")

        'save the default zoom
        Call SaveSetting("AFPviewer", "Settings", "DefaultZoom", AFPvwr_CurrZoom)

        If frmMain.mnuView_Grid.Checked = True Then
            Call SaveSetting("AFPviewer", "Settings", "ShowGrid", "TRUE")
        Else
            Call SaveSetting("AFPviewer", "Settings", "ShowGrid", "FALSE")
        End If

        If frmMain.mnuView_OnTop.Checked = True Then
            SaveSetting("AFPviewer", "Settings", "OnTop", "TRUE")
        Else
            SaveSetting("AFPviewer", "Settings", "OnTop", "FALSE")
        End If

    End Sub

    Public Sub AFPvwr_RotatePage(rotateValue%)
        'rotate the current page RotateValue clockwise (in degrees)

        Dim currBmpWidth%, currBmpHeight%, newBmpWidth%, newBmpHeight%
        Dim newDC1 As Integer
        Dim newDC2 As Integer

        ' An unset DC (0) means no page is loaded.
        If AFPvwr_PageDC = Nothing Then Exit Sub

        ' Maps inputs from -360 upward into 0..359, e.g. -90 to 270 and 450 to 90. A value
        ' below -360 stays negative, since Mod keeps the sign.
        If rotateValue < 0 Then rotateValue = rotateValue + 360
        rotateValue = rotateValue Mod 360

        ' Size of the bitmap behind AFPvwr_PageDC at the scaled dpi: 2550 pixels at 300 dpi
        ' scaled to 100 dpi gives 850.
        currBmpWidth = AFPvwr_PageW * AFPvwr_ScaledPageDPIx / AFPvwr_PageDPIx
        currBmpHeight = AFPvwr_PageH * AFPvwr_ScaledPageDPIy / AFPvwr_PageDPIy
        'the following rotates the DC onto a new DC (so we have to destroy the old DC)
        hDC_RotateOntoNewDC_MOD90(AFPvwr_PageDC, currBmpWidth, currBmpHeight,
                                  rotateValue, newDC1, newBmpWidth, newBmpHeight,
                                  AFPvwr_QualityBPP)

        ' The rotated copy replaces the page, and the old DC is freed only after the copy has
        ' been made from it.
        Call hDC_Destroy(AFPvwr_PageDC)
        AFPvwr_PageDC = newDC1

        ' Only quarter turns swap the dimensions and dpi pairs. 0 and 180 keep them, so the
        ' size formula above stays valid on the next rotation.
        If rotateValue = 90 Or rotateValue = 270 Then
            'flip the width, height
            newBmpHeight = AFPvwr_PageW
            AFPvwr_PageW = AFPvwr_PageH
            AFPvwr_PageH = newBmpHeight
            newBmpHeight = AFPvwr_PageDPIx
            AFPvwr_PageDPIx = AFPvwr_PageDPIy
            AFPvwr_PageDPIy = newBmpHeight
            'flip the scaled dpi values also
            newBmpHeight = AFPvwr_ScaledPageDPIx
            AFPvwr_ScaledPageDPIx = AFPvwr_ScaledPageDPIy
            AFPvwr_ScaledPageDPIy = newBmpHeight
        End If

        ' Keeps the total turn in 0..359, e.g. 270 followed by 180 gives 450, stored as 90.
        AFPvwr_PageCurrRotation = AFPvwr_PageCurrRotation + rotateValue
        If AFPvwr_PageCurrRotation < 0 Then AFPvwr_PageCurrRotation = AFPvwr_PageCurrRotation + 360
        AFPvwr_PageCurrRotation = AFPvwr_PageCurrRotation Mod 360

    End Sub

    ''' <summary>
    ''' Returns the next zoom step above (zoomIn) or below the current zoom, from the
    ''' percentages listed in the zoom box. Past the last step the zoom stays as it is.
    ''' </summary>
    Public Function AFPvwr_GetNextZoom(ByVal currZoom As Double, ByVal zoomIn As Boolean) As Single
        Dim zoomSteps() As Single = {25, 50, 100, 125, 150, 200, 400, 800, 1600}
        Dim i As Integer

        AFPvwr_GetNextZoom = currZoom
        If zoomIn Then
            For i = 0 To UBound(zoomSteps)
                If zoomSteps(i) > currZoom Then Return zoomSteps(i)
            Next i
        Else
            For i = UBound(zoomSteps) To 0 Step -1
                If zoomSteps(i) < currZoom Then Return zoomSteps(i)
            Next i
        End If
    End Function

    Public Sub AFPvwr_UpdatePageDisplay()

        Dim outOption, wRgn As Int32, fitWinAspect#
        Dim tmpZoom#, ratioDiff#, wasScroll%
        Dim ScrollVal#, ScrollVal2#, pageWd%, pageHt%, xdpi%, ydpi%

        'if the view is full-page or page-width, adjust the zoom % if the user resizes
        'must do this before anything else is changed so if there's a scroll bar, the calculated % will be correct
        'and if the form is resized between calls to 'AFPvwr_DisplayPage()' each call the % will be
        '    evaluated & used instead of being left over (and broken) from the last call

        If AFPvwr_PageDC = Nothing Then Exit Sub

        'first, we need to make sure the combo box has a value in it (occurs during startup)
        If Len(frmMain.Combo1.Text) = 0 Then
            frmMain.Combo1.Text = "100%"
        End If

        ' With the % removed, Val reads "125" as 125, while "Fit Width" and "Fit in Window"
        ' read as 0, which selects the fit branches below.
        tmpZoom = Val(Trim$(Replace(frmMain.Combo1.Text, "%", "")))

        wasScroll = 0
        'don't account for scrollbars here
        Call Display_GetInfo(0, 0, pageWd, pageHt, 0)

        AFPvwr_CurrStatus = "Drawing page..."
        AFPvwr_IsProcessing = True

        If tmpZoom <= 0 Then
            If InStr(1, frmMain.Combo1.Text, "width", vbTextCompare) Then
                'resize to page width
                'we need to resize the picbox to the appropriate width here but not the height (so we handle the height in the Picture2.Paint() event
                frmMain.Picture4.Width = VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(frmMain.Frame1.Width) - VB6.PixelsToTwipsX(frmMain.Picture4.Left) * 2 - Control_GetBorderWidth(frmMain) * 2)
                ' Zoom is the box width in pixels over the page width, times 100, over pageWd
                ' / AFPvwr_PageDPIx. A box of 800, AFPvwr_PageW 2550, AFPvwr_PageDPIx 300 and
                ' pageWd 96 give about 98.0.
                tmpZoom = VB6.PixelsToTwipsX(frmMain.Picture4.Width) / VB6.TwipsPerPixelX / AFPvwr_PageW * 100 / (pageWd / AFPvwr_PageDPIx)
            ElseIf InStr(1, frmMain.Combo1.Text, "window", vbTextCompare) Then
                'resize to page
                'we need to resize the picbox to the appropriate width and height here
                fitWinAspect = AFPvwr_PageW / AFPvwr_PageH
                frmMain.Picture4.Width = VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(frmMain.Frame1.Width) - VB6.PixelsToTwipsX(frmMain.Picture4.Left) * 2 - Control_GetBorderWidth(frmMain) * 2)
                frmMain.Picture4.Height = VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(frmMain.Frame1.Height) - VB6.PixelsToTwipsY(frmMain.Picture4.Top) * 2 - Control_GetBorderWidth(frmMain) * 2)
                tmpZoom = VB6.PixelsToTwipsX(frmMain.Picture4.Width) / VB6.PixelsToTwipsY(frmMain.Picture4.Height)
                ' Compares the box's width/height ratio with the page's. A page of 2550 x 3300
                ' (0.77) in a box of 800 x 600 (1.33) is limited by height, so the height
                ' formula is used.
                If tmpZoom <= fitWinAspect Then
                    'vertical and horizontal scroll bars not shown
                    tmpZoom = VB6.PixelsToTwipsX(frmMain.Picture4.Width) / VB6.TwipsPerPixelX / AFPvwr_PageW * 100 / (pageWd / AFPvwr_PageDPIx)
                Else
                    'vertical scroll bar is shown
                    tmpZoom = VB6.PixelsToTwipsY(frmMain.Picture4.Height) / VB6.TwipsPerPixelY / AFPvwr_PageH * 100 / (pageHt / AFPvwr_PageDPIy)
                End If
            End If
            ' From here on the combo holds a number, so a later call reads a positive zoom and
            ' skips the fit branches. The format gives at most two decimals, e.g. 98.039 shows
            ' as "98.04%" and 100 as "100.0%".
            frmMain.Combo1.Text = VB6.Format(tmpZoom, "####0.0#") & "%"
        End If
        AFPvwr_CurrZoom = tmpZoom

        If frmMain.mnuView_Grid.Checked = True Then
            outOption = 4
        Else
            outOption = 0
        End If

        Call AFPvwr_UpdateViewPos()
        If wasScroll = 0 Then
            ' Scroll positions are passed as percentages of the usable range. With a range of
            ' 1000, a Value of 250 is passed as 25.
            Call hDC_2_PicBox(AFPvwr_PageDC, frmMain.Picture4, tmpZoom, AFPvwr_ScaledPageDPIx, AFPvwr_ScaledPageDPIy, frmMain.HScroll1.Value / (frmMain.HScroll1.Maximum - frmMain.HScroll1.LargeChange + 1) * 100, frmMain.VScroll1.Value / (frmMain.VScroll1.Maximum - frmMain.VScroll1.LargeChange + 1) * 100, outOption, 0)
        Else
            Call hDC_2_PicBox(AFPvwr_PageDC, frmMain.Picture4, tmpZoom, AFPvwr_ScaledPageDPIx, AFPvwr_ScaledPageDPIy, frmMain.HScroll1.Value / (frmMain.HScroll1.Maximum - frmMain.HScroll1.LargeChange + 1) * 100, frmMain.VScroll1.Value / (frmMain.VScroll1.Maximum - frmMain.VScroll1.LargeChange + 1) * 100, outOption, 0)
        End If
        AFPvwr_RenderedSize = frmMain.Picture4.Size

        AFPvwr_IsProcessing = False
        frmMain.Picture4.Focus()

    End Sub

End Module
