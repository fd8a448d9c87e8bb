' Shows the status box, keeps the page view inset inside its frame, checks page resources and
' prints a chosen page range; small XML-value and array helpers sit alongside. AFPvwr_UpdateStatus
' reads the shared AFPvwr_IsProcessing, AFPvwr_IsCounting and AFPvwr_CurrStatus values, so callers
' set those first and then call it. AFPvwr_PrintPages sets them, calls AFPvwr_UpdateStatus after
' each page, and clears them when printing ends. For each page it renders the AFP data into an
' off-screen DC and blends in any overlay that AFPvwr_Overlay_ApplyRules selects. It then copies
' the result to the printer DC. AFPvwr_PositionControls only calls AFPvwr_UpdateViewPos while the
' form is visible and not minimized.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility.VB6


Partial Module modAFPviewer
	
	''' <summary>
	''' Print DPI and margins are read by AFPvwr_PrintPages only when the chosen printer equals
	''' AFPvwr_Print_DefPrinter, where they shrink the logical printable area.
	''' </summary>
	Public AFPvwr_Print_PageDPI As Integer
	Public AFPvwr_Print_PageMarginTop As Integer
	Public AFPvwr_Print_PageMarginLeft As Integer
	Public AFPvwr_Print_PageMarginBottom As Integer
	Public AFPvwr_Print_PageMarginRight As Integer
	Public AFPvwr_Print_PageWidth, AFPvwr_Print_PageHeight As Integer
	
	''' <summary>
	''' Describes one page overlay; AFPvwr_PrintPages reads its DC, size, DPI and stretch flag for
	''' the entry whose index AFPvwr_Overlay_ApplyRules returns.
	''' </summary>
	Public Structure AFPvwr_OverlayRule
		Public ovrFileName As String
		''' <summary>
		''' When True the overlay is scaled to the full rendered page size; when False it is
		''' rescaled from its own ovrDPIx/ovrDPIy to the render DPI.
		''' </summary>
		Public ovrStretch As Boolean
		Public ovrWidth As Integer
		Public ovrHeight As Integer
		Public ovrDPIx As Integer
		Public ovrDPIy As Integer
		''' <summary>
		''' A value of 0 means no overlay is blended, because AFPvwr_PrintPages tests this handle as
		''' a Boolean.
		''' </summary>
		Public ovrDC As Integer
		
		Public ovrRule_MMname As String
		Public ovrRule_AllOdd As Boolean
		Public ovrRule_AllEven As Boolean
		Public ovrRule_PageText As String
	End Structure
	
	''' <summary>
	''' Hides the status box when neither counting nor processing is active; otherwise it rebuilds
	''' the text, resizes the box to the label and docks it at the bottom-right of Frame1.
	''' </summary>
	Public Sub AFPvwr_UpdateStatus()
		
		Dim statText As String
		
		If Not AFPvwr_IsCounting And Not AFPvwr_IsProcessing Then
			
			frmMain.Picture2.Visible = False
			
		Else
			statText = "" 
			If AFPvwr_IsProcessing Then
				statText = "Status:  " & AFPvwr_CurrStatus
			End If
			' If both flags are set, the counting message replaces the processing message because
			' it is assigned second; counting also refreshes the navigation frame.
			If AFPvwr_IsCounting Then
				statText = "Status:  Counting pages (" & CStr(AFPvwr_FilePageCount) & ")..."
				AFPvwr_UpdateNavFrame()
			End If
			statText = statText & "  " 
			
			' Unchanged text on an already visible box returns early, so repeated calls during
			' long loops cause no redraw.
			If frmMain.StatusLabel.Text = statText And frmMain.Picture2.Visible Then Exit Sub
			
			frmMain.StatusLabel.Visible = False
			frmMain.StatusLabel.Text = statText
			frmMain.StatusLabel.Refresh()
			
			' Box width is the label width plus the label's left offset on both sides; the label
			' is refreshed first so its width reflects the new text.
			frmMain.Picture2.Width = frmMain.StatusLabel.Width + frmMain.StatusLabel.Left * 2
			frmMain.Picture2.Top = frmMain.Frame1.Height - frmMain.Picture2.Height
			frmMain.Picture2.Left = TwipsToPixelsX(PixelsToTwipsX(frmMain.Frame1.Width) - PixelsToTwipsX(frmMain.Picture2.Width))
			
			frmMain.StatusLabel.Visible = True
			frmMain.Picture2.Visible = True
			frmMain.Picture2.BringToFront()
			frmMain.Picture2.Refresh()
			
		End If
		
	End Sub
	
	''' <summary>
	''' Keeps a 60-twip gap between Picture4 and Frame1's edges at the scroll extremes. When
	''' scrolled away from an edge, it removes the gap and extends Picture4 by 60 twips to cover it.
	''' </summary>
	Public Sub AFPvwr_UpdateViewPos()
		
		'move all graphics slightly if necessary
		'  to keep view symetrical
		Dim offsetChangedY As Boolean
		Dim offsetChangedX As Boolean
		Dim dpiX As Integer
		Dim dpiY As Integer
		Dim dispW As Integer
		Dim dispH As Integer
		Dim dispBits As Integer
		
		offsetChangedY = False
		offsetChangedX = False
		
		Call Display_GetInfo(dispW, dispH, dpiX, dpiY, dispBits)
		
		' Compares the frame height with the zoomed page height converted from page DPI to screen
		' DPI; e.g. 1100 units at 100 DPI, 50% zoom and 96 DPI screen gives 1100*0.5*0.96 = 528
		' pixels.
		If frmMain.Frame1.Height > AFPvwr_PageH * (AFPvwr_CurrZoom / 100) * (dpiY / AFPvwr_PageDPIy) Then
			offsetChangedY = True
		End If
		
		If frmMain.VScroll1.Value > frmMain.VScroll1.Minimum Then
			If PixelsToTwipsY(frmMain.Picture4.Top) > 0 Then
				frmMain.Picture4.Height = TwipsToPixelsY(PixelsToTwipsY(frmMain.Picture4.Height) + 60)
				frmMain.Picture4.Top = 0
			End If
		Else
			frmMain.Picture4.Top = TwipsToPixelsY(60)
		End If
		
		' A scroll bar's reachable top Value is Maximum - LargeChange + 1, so this tests whether
		' the view is not yet at the bottom.
		If frmMain.VScroll1.Value < frmMain.VScroll1.Maximum - frmMain.VScroll1.LargeChange + 1 Then
			If PixelsToTwipsY(frmMain.Picture4.Height) < PixelsToTwipsY(frmMain.Frame1.Height) Then
				frmMain.Picture4.Height = frmMain.Frame1.Height - frmMain.Picture4.Top + 1
			End If
		Else
			' At the bottom, Picture4 ends 60 twips plus two form border widths above Frame1's
			' lower edge.
			frmMain.Picture4.Height = TwipsToPixelsY(PixelsToTwipsY(frmMain.Frame1.Height) - PixelsToTwipsY(frmMain.Picture4.Top) - 60 - modForms.Control_GetBorderWidth(frmMain) * 2)
		End If
		
		If frmMain.HScroll1.Value > frmMain.HScroll1.Minimum Then
			If PixelsToTwipsX(frmMain.Picture4.Left) > 0 Then
				frmMain.Picture4.Width = TwipsToPixelsX(PixelsToTwipsX(frmMain.Picture4.Width) + 60)
				frmMain.Picture4.Left = 0
			End If
		Else
			frmMain.Picture4.Left = TwipsToPixelsX(60)
		End If
		
		If frmMain.HScroll1.Value < frmMain.HScroll1.Maximum - frmMain.HScroll1.LargeChange + 1 Then
			If PixelsToTwipsX(frmMain.Picture4.Width) < PixelsToTwipsX(frmMain.Frame1.Width) Then
				frmMain.Picture4.Width = frmMain.Frame1.Width - frmMain.Picture4.Left + 1
			End If
		Else
			frmMain.Picture4.Width = TwipsToPixelsX(PixelsToTwipsX(frmMain.Frame1.Width) - PixelsToTwipsX(frmMain.Picture4.Left) - 60 - modForms.Control_GetBorderWidth(frmMain) * 2)
		End If
		
	End Sub
	
	''' <summary>
	''' Gets the resource names needed by numPages pages starting at afpPageOffset, then checks each
	''' name inline first and in the resource path's subdirectories second. If any coded font, page
	''' segment, overlay or medium map was loaded externally, the whole query is repeated. The loop
	''' ends only on a pass that loads none of those kinds; code page and character set loads never
	''' trigger a repeat.
	''' </summary>
	Public Sub AFPvwr_VerifyPageResources(ByVal afpPageOffset As Long, ByVal numPages As Integer)
		
		Dim resCount As Integer
		Dim resNames() As String
		Dim resFAPcount As Integer
		Dim resFAPs() As String
		Dim resSourceCount As Integer
		Dim resSources() As String
		
		Dim resMediumMapCount As Integer
		Dim resMediumMapNames() As String
		
		Dim resOverlayCount As Integer
		Dim resOverlayFAPs() As String
		
		Dim resPageSegmentCount As Integer
		Dim resPageSegmentFAPs() As String
		
		Dim resBarcodeFontCount As Integer
		Dim resBarcodeFontNames() As String
		Dim resBarcodeSymSetNames() As String
		
		Dim resIsInline As Boolean
		Dim resFound As Boolean
		Dim tmpBool As Boolean
		Dim resLoaded As Boolean
		Dim i As Integer
		
		Dim searchPaths As String
		
		ReDim resNames(0)
		ReDim resFAPs(0)
		ReDim resSources(0)
		ReDim resMediumMapNames(0)
		ReDim resOverlayFAPs(0)
		ReDim resPageSegmentFAPs(0)
		ReDim resBarcodeFontNames(0)
		ReDim resBarcodeSymSetNames(0)
		
VerifyAgain: 
		
		' Search list passed to the requirements reader is the base resource path followed by the
		' configured sub-paths, separated by "; ".
		searchPaths = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths
		
		Call modAFP.AFPread_GetPageRequirements(AFPvwr_FileName, afpPageOffset, numPages, resNames, resCount, resFAPs, resFAPcount, resSources, resSourceCount, resOverlayFAPs, resOverlayCount, resPageSegmentFAPs, resPageSegmentCount, resMediumMapNames, resMediumMapCount, resBarcodeFontNames, resBarcodeSymSetNames, resBarcodeFontCount, True, True, searchPaths)
		
		Dim resPath_subDirs() As String
		Dim resPath_subDirCount As Integer
		
		Dim resPath_wTrailingSlash As String
		
		resPath_wTrailingSlash = AFPvwr_AFPresPath
		If VB.Right(resPath_wTrailingSlash, 1) <> "\" Then resPath_wTrailingSlash = resPath_wTrailingSlash & "\"
		ReDim resPath_subDirs(0)
		' Subdirectory list is read once per pass and shared by every external lookup below.
		resPath_subDirCount = modFileAPI.Dir_GetSubDirArray(AFPvwr_AFPresPath, resPath_subDirs)
		
		resLoaded = False
		For i = 0 To resCount - 1
			' DoEvents lets the window repaint and handle input between lookups, which can be many
			' per page.
			System.Windows.Forms.Application.DoEvents()
			resIsInline = AFPvwr_FindInLineResource((resNames(i)), True)
			If Not resIsInline Then
				resFound = AFPvwr_FindExternalResource((resNames(i)), "Coded Font", resPath_subDirs, resPath_subDirCount, tmpBool)
				If tmpBool Then
					resLoaded = True
				End If
			End If
		Next 
		For i = 0 To resFAPcount - 1
			System.Windows.Forms.Application.DoEvents()
			resIsInline = AFPvwr_FindInLineResource((resFAPs(i)), True)
			If Not resIsInline Then
				resFound = AFPvwr_FindExternalResource((resFAPs(i)), "Code Page", resPath_subDirs, resPath_subDirCount, tmpBool)
			End If
		Next 
		For i = 0 To resSourceCount - 1
			System.Windows.Forms.Application.DoEvents()
			resIsInline = AFPvwr_FindInLineResource((resSources(i)), True)
			If Not resIsInline Then
				resFound = AFPvwr_FindExternalResource((resSources(i)), "Character Set", resPath_subDirs, resPath_subDirCount, tmpBool)
			End If
		Next 
		
		For i = 0 To resPageSegmentCount - 1
			System.Windows.Forms.Application.DoEvents()
			resIsInline = AFPvwr_FindInLineResource((resPageSegmentFAPs(i)), False)
			If Not resIsInline Then
				resFound = AFPvwr_FindExternalResource((resPageSegmentFAPs(i)), "Page Segment", resPath_subDirs, resPath_subDirCount, tmpBool)
				If tmpBool Then
					resLoaded = True
				End If
			End If
		Next 
		For i = 0 To resOverlayCount - 1
			System.Windows.Forms.Application.DoEvents()
			'Check if Overlay has already been copied into the DC
			resIsInline = AFPvwr_FindInLineResource((resOverlayFAPs(i)), False)
			If Not resIsInline Then
				resFound = AFPvwr_FindExternalResource((resOverlayFAPs(i)), "Overlay", resPath_subDirs, resPath_subDirCount, tmpBool)
				If tmpBool Then
					resLoaded = True
				End If
			End If
		Next 
		
		For i = 0 To resMediumMapCount - 1
			System.Windows.Forms.Application.DoEvents()
			'Check if Medium Map has already been copied into the DC
			resIsInline = AFPvwr_FindInLineResource((resMediumMapNames(i)), False)
			If Not resIsInline Then
				resFound = AFPvwr_FindExternalResource((resMediumMapNames(i)), "Medium Map", resPath_subDirs, resPath_subDirCount, tmpBool)
				If tmpBool Then
					resLoaded = True
				End If
			End If
		Next 
		
		' Requirements are recomputed from scratch on the repeat, with the same offset and page
		' count.
		If resLoaded Then GoTo VerifyAgain
		
	End Sub
	
	
	''' <summary>
	''' Pulls X, Y, Width and Height from one XML line, case-insensitively. Each key is searched
	''' after the previous one, so the attributes must appear in that order. Double values go into
	''' Integer parameters with VB's rounding, e.g. X="12.5" becomes 12 and Width="100.6" becomes
	''' 101.
	''' </summary>
	Private Sub AFPvwrXML_GetTextProps(ByVal xmlLine As String, ByRef txtX As Integer, ByRef txtY As Integer, ByRef txtWidth As Integer, ByRef txtHeight As Integer)
		
		Dim xmlStrLen As Integer
		Dim xmlPos As Integer
		Dim xmlValue As Double
		
		xmlStrLen = Len(xmlLine)
		
		xmlPos = InStr(6, xmlLine, "X=", CompareMethod.Text)
		xmlValue = AFPvwrXML_GetValFromString(xmlLine, xmlPos, xmlStrLen)
		txtX = xmlValue
		
		xmlPos = InStr(xmlPos + 1, xmlLine, "Y=", CompareMethod.Text)
		xmlValue = AFPvwrXML_GetValFromString(xmlLine, xmlPos, xmlStrLen)
		txtY = xmlValue
		
		xmlPos = InStr(xmlPos + 1, xmlLine, "Width=", CompareMethod.Text)
		xmlValue = AFPvwrXML_GetValFromString(xmlLine, xmlPos, xmlStrLen)
		txtWidth = xmlValue
		
		xmlPos = InStr(xmlPos + 1, xmlLine, "Height=", CompareMethod.Text)
		xmlValue = AFPvwrXML_GetValFromString(xmlLine, xmlPos, xmlStrLen)
		txtHeight = xmlValue
		
	End Sub
	
	''' <summary>
	''' Drops the first 8 and last 9 characters; a 30-character line yields characters 9 through 21.
	''' </summary>
	Private Sub AFPvwrXML_GetTextString(ByVal xmlLine As String, ByRef txtString As String)
		
		Dim xmlStrLen As Integer
		
		xmlStrLen = Len(xmlLine)
		txtString = Mid(xmlLine, 9, xmlStrLen - 17)
		
	End Sub
	
	''' <summary>
	''' Scans from valPosition for the first digit or '+', '-' or '.', then lets Val read from
	''' there. Val stops at the first non-numeric character, so a closing quote ends the number:
	''' scanning X="-4.5" from the X gives -4.5. If no such character is found, the result is 0.
	''' </summary>
	Private Function AFPvwrXML_GetValFromString(ByRef theString As String, ByVal valPosition As Integer, ByVal theStringLength As Integer) As Double
		
		Dim curChar As Integer
		Dim charPos As Integer
		Dim numPos As Integer
		
		numPos = -1
		
		For charPos = valPosition To theStringLength
			curChar = Asc(Mid(theString, charPos, 1))
			If curChar > 47 And curChar < 58 Then
				numPos = charPos
				Exit For
			Else
				If curChar = 43 Or curChar = 45 Or curChar = 46 Then
					numPos = charPos
					Exit For
				End If
			End If
		Next 
		
		If numPos > 0 Then
			AFPvwrXML_GetValFromString = Val(Mid(theString, numPos))
		Else
			AFPvwrXML_GetValFromString = 0
		End If
		
	End Function
	
	''' <summary>
	''' Fills theArray with numItems distinct values from minVal..maxVal; e.g. 5..9 with numItems 3
	''' gives three different values from 5 to 9. Picked slots are marked -1 and re-drawn on a hit.
	''' numItems must not exceed maxVal - minVal + 1, or the retry loop cannot finish.
	''' </summary>
	Private Sub ArrayL_BuildRandom(ByRef theArray() As Integer, ByVal minVal As Integer, ByVal maxVal As Integer, ByVal numItems As Integer)
		
		Dim i As Integer
		Dim j As Integer
		Dim totalNum As Integer
		Dim testVal As Integer
		Dim altList() As Integer
		
		ReDim theArray(numItems - 1)
		
		totalNum = maxVal - minVal + 1
		ReDim altList(totalNum - 1)
		
		For i = 0 To totalNum - 1
			altList(i) = minVal + i
		Next 
		
		Call ArrayL_Shuffle(altList)
		
		Randomize()
		For i = 0 To numItems - 1
TryAgain: 
			j = CInt(Int(Rnd() * totalNum))
			testVal = altList(j)
			If testVal <> -1 Then
				theArray(i) = testVal
				altList(j) = -1
			Else
				GoTo TryAgain
			End If
		Next 
		
	End Sub
	
	''' <summary>
	''' Swaps each position with a random one. CInt rounds Rnd*highRange, so j covers 0..highRange;
	''' e.g. highRange 4 gives 0 through 4. An empty or unallocated array leaves highRange at -1 and
	''' skips the loop.
	''' </summary>
	Private Sub ArrayL_Shuffle(ByRef theArray() As Integer)
		
		Dim i As Integer
		Dim j As Integer
		Dim swp As Integer
		Dim lowRange As Integer
		Dim highRange As Integer
		
		lowRange = 0
		highRange = -1
		
		On Error Resume Next
		lowRange = LBound(theArray)
		highRange = UBound(theArray)
		On Error GoTo 0
		
		
		Randomize()
		For i = 0 To highRange - lowRange
			j = CInt(Rnd() * highRange) + lowRange
			swp = theArray(j)
			theArray(j) = theArray(i)
			theArray(i) = swp
		Next 
	End Sub
	
	'DPI of each screen (x, y), in the order of Screen.AllScreens
	Public AFPvwr_ScreensDPI() As Point
	
	''' <summary>
	''' Stores one DPI pair per screen, indexed like Screen.AllScreens, using the monitor that
	''' contains each screen's top-left corner.
	''' </summary>
	Public Sub GetAllScreensDPIs()
		Dim i As Integer
		Dim dpiX As UInteger
		Dim dpiY As UInteger
		
		ReDim AFPvwr_ScreensDPI(Screen.AllScreens.Length - 1)
		For i = 0 To Screen.AllScreens.Length - 1
			Display_GetDPI(Display_GetMonitorFromPoint(Screen.AllScreens(i).Bounds.Location), dpiX, dpiY)
			AFPvwr_ScreensDPI(i) = New Point(dpiX, dpiY)
		Next 
	End Sub
	
	Public Sub AFPvwr_PositionControls(ByRef parentForm As frmMain)
		
		If Not parentForm.Visible Then Exit Sub
		If parentForm.WindowState = System.Windows.Forms.FormWindowState.Minimized Then Exit Sub
		
		Call AFPvwr_UpdateViewPos()
		
	End Sub
	
	''' <summary>
	''' Shows the print dialog, then renders and prints each page in the chosen range. Each page is
	''' drawn at up to its native DPI into a temporary 24-bit DC and copied to the printer DC. The
	''' print menu item stays disabled until every page is sent.
	''' </summary>
	Public Sub AFPvwr_PrintPages()
		
		Dim prnOK As Boolean
		Dim prnPage1 As Short
		Dim prnPage2 As Short
		Dim prnTray As Short
		Dim prnOrientation As Short
		Dim prnNoUI As Short
		Dim prnCopy2File As Boolean
		
		Dim prnPgSelect As Integer
		Dim prnTrayNames() As Byte
		Dim prnCurTray As Short
		
		Dim prnHandle As Integer
		Dim prnDC As Integer
		
		Dim dcHandle As Integer
		Dim afpPageOffset As Long
		Dim afpPageH As Integer
		Dim afpPageW As Integer
		Dim afpPageDPIx As Integer
		Dim afpPageDPIy As Integer
		Dim afpPageInfo As clsAFP
		
		Dim dcLogicalHeight As Integer
		Dim dcLogicalWidth As Integer
		Dim dcLogicalDPIx As Integer
		Dim dcLogicalDPIy As Integer
		Dim dcOffsetL As Integer
		Dim dcOffsetT As Integer
		Dim dcOffsetR As Integer
		Dim dcOffsetB As Integer
		
		Dim pgSizeW As Integer
		Dim pgSizeH As Integer
		Dim imgSizeW As Integer
		Dim imgSizeH As Integer
		
		Dim prnPrinter As String
		Dim prnPage As String
		Dim prnOrientationString As String
		
		Dim imgScaleW As Integer
		Dim imgScaleH As Integer
		
		ReDim prnTrayNames(0)
		prnPage = ""
		prnPrinter = ""
		prnOrientationString = ""
		
		' Dialog starts with pages 1..AFPvwr_FilePageCount and the current page selected; it
		' returns printer, paper, orientation, tray names and the page range. Cancel returns
		' before anything is created.
		prnOK = PrnDlg_ShowPrint(frmMain.Handle.ToInt32, 1, AFPvwr_FilePageCount, AFPvwr_PageNum, AFPvwr_PageNum, 1, prnTrayNames, prnPrinter, prnPage, prnOrientationString, prnPage1, prnPage2, prnOrientation, prnNoUI, prnTray, prnCurTray, prnCopy2File, False, True, False, AFPvwr_Print_DefPrinter)
		If Not prnOK Then Exit Sub
		
		frmMain.mnuFile_Print_Print.Enabled = False
		
		AFPvwr_CurrStatus = "Printing..."
		AFPvwr_IsProcessing = True
		Call AFPvwr_UpdateStatus()
		
		prnHandle = hPrn_Create(prnPrinter)
		prnDC = hPrnDC_Create(prnHandle, prnTrayNames, prnPrinter, prnPage)
		Call hPrnDC_GetDimensions(prnDC, pgSizeW, pgSizeH, dcOffsetL, dcOffsetT, dcOffsetR, dcOffsetB, dcLogicalDPIx, dcLogicalDPIy, dcLogicalWidth, dcLogicalHeight)
		
		Call hPrnDC_StartDoc(prnDC, AFPvwr_FileTitle & " - AFPviewer", prnOrientationString)
		
		For prnPgSelect = prnPage1 To prnPage2
			
			AFPvwr_CurrStatus = "Printing page #" & prnPgSelect & "..."
			Call System.Windows.Forms.Application.DoEvents()
			
			' Page numbers are 1-based while AFPvwr_FilePageOffsets is 0-based.
			afpPageOffset = AFPvwr_FilePageOffsets(prnPgSelect - 1)
			
			' A short-lived clsAFP reads only this page's size and DPI.
			afpPageInfo = New clsAFP
			' Get page info such as page dimension
			Call afpPageInfo.AFPread_GetPageInfo(AFPvwr_FileName, afpPageOffset, afpPageW, afpPageH, afpPageDPIx, afpPageDPIy, "", AFPvwr_AFPresPath)
			afpPageInfo = Nothing
			
			' Halves both scales until the render DC holds at most 25,624,000 pixels. A letter
			' page at 600 DPI is 5100x6600 = 33,660,000, so it drops to 300 DPI: 2550x3300 =
			' 8,415,000.
			imgScaleW = afpPageDPIx
			imgScaleH = afpPageDPIy
			'Make sure render DC does not exceed the maximum pixel count
			Do While (afpPageW * imgScaleW / afpPageDPIx * (afpPageH * imgScaleH / afpPageDPIy)) > 25624000
				imgScaleW = imgScaleW \ 2
				imgScaleH = imgScaleH \ 2
			Loop 
			
			' White background DC, sized to the page at the reduced scale.
			dcHandle = hDC_Create(afpPageW * (imgScaleW / afpPageDPIx), afpPageH * (imgScaleH / afpPageDPIy), 24, RGB(255, 255, 255))
			prnOK = modConvert_AFP2DC.Convert_AFPtoDC(AFPvwr_FileName, dcHandle, afpPageOffset, afpPageW, afpPageH, imgScaleW, imgScaleH, 0, 0, AFPvwr_AFPresPath, clsAFP.AFP_BPG, AFPvwr_SpotColorOverride)
			
			' start printing page
			Call hPrnDC_StartPage(prnDC)
			'Print page
			
			'Check if we are using the system default printer or one of the included printers
			'If we are using the default printer we need to re-calculate the page size and printable area
			If prnPrinter = AFPvwr_Print_DefPrinter Then
				' Printable size is the page size minus the margins scaled by AFPvwr_Print_PageDPI
				' over the printer DPI. Left+right margins of 100 at 600 over 300 DPI take 200 off
				' a width of 5100, giving 4900.
				dcLogicalWidth = pgSizeW - (AFPvwr_Print_PageMarginLeft + AFPvwr_Print_PageMarginRight) * AFPvwr_Print_PageDPI / dcLogicalDPIx
				dcLogicalHeight = pgSizeH - (AFPvwr_Print_PageMarginTop + AFPvwr_Print_PageMarginBottom) * AFPvwr_Print_PageDPI / dcLogicalDPIy
			End If
			
			' imgSizeW/imgSizeH from this set the size at which the page is copied onto the
			' printer DC.
			Call DC_GetImageDisplaySize(afpPageW, afpPageH, imgSizeW, imgSizeH, dcLogicalWidth, dcLogicalHeight)
			
			Dim ovrDC As Integer
			Dim ovrWidth As Integer
			Dim ovrHeight As Integer
			Dim ovrDPIx As Integer
			Dim ovrDPIy As Integer
			Dim ovrstretch As Boolean
			ovrstretch = False 
			ovrDC = 0
			Dim OverlayMatchIndex As Integer
			OverlayMatchIndex = -1 
			
			' -1 means no overlay rule matched this page number, leaving ovrDC at 0.
			OverlayMatchIndex = AFPvwr_Overlay_ApplyRules(True, prnPgSelect)
			If OverlayMatchIndex <> -1 Then
				ovrDC = AFPvwr_PageOverlays(OverlayMatchIndex).ovrDC
				ovrWidth = AFPvwr_PageOverlays(OverlayMatchIndex).ovrWidth
				ovrHeight = AFPvwr_PageOverlays(OverlayMatchIndex).ovrHeight
				ovrDPIx = AFPvwr_PageOverlays(OverlayMatchIndex).ovrDPIx
				ovrDPIy = AFPvwr_PageOverlays(OverlayMatchIndex).ovrDPIy
				ovrstretch = AFPvwr_PageOverlays(OverlayMatchIndex).ovrStretch
			End If
			
			If ovrDC Then
				Dim ovrStretchWidth As Integer
				Dim ovrStretchHeight As Integer
				' Unstretched overlays keep their physical size: 2550 pixels at 300 DPI become
				' 5100 at a 600 render scale.
				If ovrstretch Then
					ovrStretchWidth = afpPageW * (imgScaleW / afpPageDPIx)
					ovrStretchHeight = afpPageH * (imgScaleH / afpPageDPIy)
				Else
					ovrStretchWidth = ovrWidth * imgScaleW / ovrDPIx
					ovrStretchHeight = ovrHeight * imgScaleH / ovrDPIy
				End If
				' Overlay is merged into the page DC before the page DC goes to the printer, so it
				' appears in the printed output.
				Call hDC_CopySection_InTiles(ovrDC, dcHandle, 0, 0, -1, -1, 0, 0, ovrStretchWidth, ovrStretchHeight, True, True, 8913094, -1)
			End If
			
			Call hDC_CopySection_InTiles(dcHandle, prnDC, 0, 0, -1, -1, 0, 0, imgSizeW, imgSizeH, False, True, 8913094, -1)
			' then stop printing page
			Call hPrnDC_EndPage(prnDC)
			' Page DC is freed every page; the printer DC and printer handle are released only
			' after EndDoc, in the reverse of their creation order.
			Call hDC_Destroy(dcHandle)
			
			Call AFPvwr_UpdateStatus()
			
		Next 
		
		Call hPrnDC_EndDoc(prnDC)
		Call hPrnDC_Destroy(prnDC)
		Call hPrn_Destroy(prnHandle)
		
		AFPvwr_IsProcessing = False
		Call AFPvwr_UpdateStatus()
		
		frmMain.mnuFile_Print_Print.Enabled = True
		
	End Sub
	
	''' <summary>
	''' Inserts strItemToAdd at the sorted position from ArraySsorted_FindItemPos and returns that
	''' index. An unallocated array becomes a one-item array with count 1. An empty string adds
	''' nothing and returns 0. With NoDupesAllowed, only the item already at the insertion index is
	''' compared, binary and case-sensitive, and a match returns -1.
	''' </summary>
	Private Function ArraySsorted_AddItem(ByRef dstArray() As String, ByRef dstItemCount As Integer, ByVal strItemToAdd As String, ByVal NoDupesAllowed As Boolean) As Integer
		
		Dim lastItem As Integer
		Dim newItemPos As Integer
		
		If Len(strItemToAdd) = 0 Then Exit Function
		
		lastItem = -1 
		On Error Resume Next
		lastItem = UBound(dstArray)
		On Error GoTo 0
		
		
		If lastItem = -1 Then
			ReDim dstArray(0)
			dstArray(0) = strItemToAdd
			dstItemCount = 1
			ArraySsorted_AddItem = 0
			Exit Function
		End If
		
		newItemPos = ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)
		
		If NoDupesAllowed Then
			If newItemPos <= lastItem And newItemPos >= 0 Then
				If StrComp(dstArray(newItemPos), strItemToAdd) = 0 Then
					ArraySsorted_AddItem = -1
					Exit Function
				End If
			End If
		End If
		
		' Grows the array by one and opens a slot at newItemPos, which is then filled.
		Call ArrayS_ShiftItemsRight(dstArray, newItemPos)
		dstArray(newItemPos) = strItemToAdd
		dstItemCount = dstItemCount + 1
		
		ArraySsorted_AddItem = newItemPos
		
	End Function
	
	''' <summary>
	''' Grows the array by one and moves items from firstItemToShift up one place, blanking that
	''' slot; e.g. {"a","c"} at 1 becomes {"a","","c"}. An unallocated array becomes one empty
	''' element with nothing shifted.
	''' </summary>
	Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, ByVal firstItemToShift As Integer)
		
		Dim i As Integer
		Dim lowRange As Integer
		Dim highRange As Integer
		lowRange = 0
		highRange = -1 
		On Error Resume Next
		lowRange = LBound(strArray)
		highRange = UBound(strArray)
		On Error GoTo 0
		
		
		If highRange < lowRange Then
			ReDim strArray(0)
			Exit Sub
		End If
		
		ReDim Preserve strArray(highRange + 1)
		
		For i = highRange To firstItemToShift Step -1
			strArray(i + 1) = strArray(i)
		Next 
		
		strArray(firstItemToShift) = ""
		
	End Sub
	
	Public Structure AFPvwr_FontMap
		Dim AFPfontName As String
		Dim pdfFontName As String
		Dim PDFpointSize As Double
	End Structure
End Module
