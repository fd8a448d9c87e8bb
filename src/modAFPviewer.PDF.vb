Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

Partial Module modAFPviewer

	''' <summary>
	''' Extract Pages to PDF from frmExtractPages. Without useThumbsSel it is AFPvwr_ConvertPages_2_PDF
	''' for startPage to endPage. With it, the pages are the thumbnails selected in frmThumbs, in
	''' selection order, as its siblings (_XML_NEW, _TIF_NEW) take them: one file holds them all
	''' (Convert_AFPtoPDF_PageArray), or each page gets its own file numbered by its page number.
	''' </summary>
	Public Sub AFPvwr_ConvertPages_2_PDF_NEW(ByVal startPage As Integer, ByVal endPage As Integer, ByVal outputDir As String, ByVal cropWidthInches As Single, ByVal cropHeightInches As Single, ByVal createMultiPageFile As Boolean, ByVal overlayImage As String, ByVal useThumbsSel As Boolean)
		Dim n As Integer
		Dim I As Integer
		Dim resp As Integer
		Dim pageCount As Integer
		Dim m_MapItemCount As Integer
		Dim IDXobjectCount As Integer
		Dim pgReqs_GraphCount As Integer
		Dim afpResPaths As String
		Dim pdfFileTitle As String
		Dim AFPstatus As Boolean
		Dim ovlyFileGetCount As Integer
		Dim m_FontMapDef As AFPvwr_FontMap
		Dim iPageMin As Integer, iPageMax As Integer
		Dim iPagesList() As Integer, iPagesListOffset() As Long, iPagesRepeat() As Integer
		Dim m_IncludeOnly() As String, pgReqs_Fonts() As String, pgReqs_Graph() As String, pgReqs_Objects() As String
		Dim pgReqs_Notes() As String, m_MissingFontMaps() As String, IDXnames() As String, IDXoffsets() As String
		Dim m_FontNames() As String, m_FontSizes() As Double
		Dim m_PageOverlayFiles() As String, m_BoxClipX() As Integer, m_BoxClipY() As Integer
		' One-element array reused for each page in the separate-file loop, so Convert_AFPtoPDF
		' receives only that page's overlay.
		Dim pgOverlayFile(0) As String

		If Not useThumbsSel Then
			AFPvwr_ConvertPages_2_PDF(startPage, endPage, outputDir, cropWidthInches, cropHeightInches, createMultiPageFile, overlayImage)
			Exit Sub
		End If

		' Cleared before the run; the per-file loop below checks it after each page, so a stop
		' request ends the loop after the current file.
		AFPvwr_StopExtract = False
		If frmThumbs.ListViewThumbs.SelectedItems.Count < 1 Then
			MsgBox("No pages/thumbnails are selected to extract!", MsgBoxStyle.Critical, "AFPviewer")
			Exit Sub
		End If

		' The output path is built by plain concatenation, so a folder like "C:\out" becomes
		' "C:\out\" before the title is appended.
		If Right(outputDir, 1) <> "\" Then outputDir = outputDir & "\"
		pdfFileTitle = AFPvwr_FileTitle

		' selected list positions are zero-based page indexes; min and max bound the span whose
		' resources are checked
		iPageMin = 999999999
		' Any selected index replaces both seeds. For a selection of 7, 2, 5, min is 2 and max is
		' 7, so six pages starting at index 2 are checked, including unselected pages 3, 4 and 6.
		iPageMax = -1
		ReDim iPagesList(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
		ReDim iPagesListOffset(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
		ReDim iPagesRepeat(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
		For n = 0 To frmThumbs.ListViewThumbs.SelectedIndices.Count - 1
			iPagesList(n) = frmThumbs.ListViewThumbs.SelectedIndices.Item(n)
			' Offsets are looked up by zero-based page index, and each selected page is emitted
			' once.
			iPagesListOffset(n) = AFPvwr_FilePageOffsets(iPagesList(n))
			iPagesRepeat(n) = 1
			If iPagesList(n) < iPageMin Then iPageMin = iPagesList(n)
			If iPagesList(n) > iPageMax Then iPageMax = iPagesList(n)
		Next

		AFPvwr_CurrStatus = "Verifying Resources..."
		AFPvwr_IsProcessing = True
		AFPvwr_UpdateStatus()
		' Resources for the whole span are verified before its requirements are read below, using
		' the same start offset and page count.
		AFPvwr_VerifyPageResources(AFPvwr_FilePageOffsets(iPageMin), iPageMax - iPageMin + 1)

		' One-element arrays give the ByRef parameters an allocated array for the reader to fill.
		ReDim m_IncludeOnly(0)
		ReDim pgReqs_Fonts(0)
		ReDim pgReqs_Graph(0)
		ReDim pgReqs_Objects(0)
		ReDim pgReqs_Notes(0)
		ReDim m_MissingFontMaps(0)
		ReDim IDXnames(0)
		ReDim IDXoffsets(0)
		afpResPaths = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths
		modAFP.AFPread_GetPageRequirements(AFPvwr_FileName, AFPvwr_FilePageOffsets(iPageMin), iPageMax - iPageMin + 1, m_IncludeOnly, pageCount, pgReqs_Fonts, m_MapItemCount, pgReqs_Graph, pgReqs_GraphCount, pgReqs_Objects, 0, pgReqs_Notes, 0, m_MissingFontMaps, 0, IDXnames, IDXoffsets, IDXobjectCount, True, True, afpResPaths)

		' as in AFPvwr_ConvertPages_2_PDF: fonts without a map entry are offered to the settings
		' dialog until all are mapped, No converts anyway, Cancel stops
		Dim mmf() As String
		Dim mmfCt As Integer
again_fontmap:
		' At most pageCount names can be unmapped, and there is at least one slot. The list and
		' its count are rebuilt on every retry.
		ReDim mmf(Math.Max(pageCount - 1, 0))
		mmfCt = 0
		For I = 0 To pageCount - 1
			If AFPvwrPDF_IsFontMapped(m_IncludeOnly(I)) = False Then
				mmf(mmfCt) = m_IncludeOnly(I)
				mmfCt = mmfCt + 1
			End If
		Next
		If mmfCt > 0 Then
			resp = AFPvwr_ShowMsgBox("Some (" & mmfCt & ") of the fonts required for this page are not mapped." & vbNewLine & "Would you like to map these fonts now?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNoCancel, "FontMap Error")
			If resp = MsgBoxResult.Cancel Then
				AFPvwr_IsProcessing = False
				Exit Sub
			ElseIf resp = MsgBoxResult.Yes Then
				For I = 0 To mmfCt - 1
					AFPvwrPDF_AddEmptyMapItem(mmf(I))
				Next
				' TopMost is dropped while the modal settings dialog is open, then restored from
				' the menu's check state.
				frmMain.TopMost = False
				frmSettings.ShowDialog()
				frmMain.TopMost = frmMain.mnuView_OnTop.Checked
				' Every font is checked again after the dialog. The loop repeats until none are
				' unmapped, or until the user answers No or Cancel.
				GoTo again_fontmap
			End If
		End If

		AFPvwr_CurrStatus = "Converting AFP to PDF..."
		AFPvwr_UpdateStatus()

		' Index objects go after the font names as "name:offset" entries. With 3 names and 2
		' objects, the array grows to 5 and the entries land at 3 and 4. The guard avoids a ReDim
		' to -1 when both counts are zero.
		If pageCount + IDXobjectCount > 0 Then
			ReDim Preserve m_IncludeOnly(pageCount + IDXobjectCount - 1)
		End If
		For I = 0 To IDXobjectCount - 1
			m_IncludeOnly(pageCount + I) = IDXnames(I) & ":" & IDXoffsets(I)
		Next
		pageCount = pageCount + IDXobjectCount

		' These arrays run parallel to m_IncludeOnly. Each non-empty entry is looked up, and a
		' name stays unset when its map entry has none.
		ReDim m_FontNames(Math.Max(pageCount - 1, 0))
		ReDim m_FontSizes(Math.Max(pageCount - 1, 0))
		For I = 0 To pageCount - 1
			If m_IncludeOnly(I) <> "" Then
				m_FontMapDef = AFPvwrPDF_GetFontMapEntry(m_IncludeOnly(I))
				If Len(m_FontMapDef.pdfFontName) <> 0 Then m_FontNames(I) = m_FontMapDef.pdfFontName
				m_FontSizes(I) = m_FontMapDef.PDFpointSize
			End If
		Next

		' crop sizes (points) and overlay files go by the place of the page in the list
		ReDim m_BoxClipX(0)
		ReDim m_BoxClipY(0)
		' Inches become points at 72 per inch; the Single product is stored as an Integer, so 8.25
		' in gives 594. When a crop is not positive, its array stays a single zero element.
		If cropWidthInches > 0 Then
			ReDim m_BoxClipX(iPagesList.Length - 1)
			For n = 0 To iPagesList.Length - 1
				m_BoxClipX(n) = cropWidthInches * 72
			Next
		End If
		If cropHeightInches > 0 Then
			ReDim m_BoxClipY(iPagesList.Length - 1)
			For n = 0 To iPagesList.Length - 1
				m_BoxClipY(n) = cropHeightInches * 72
			Next
		End If
		ReDim m_PageOverlayFiles(iPagesList.Length - 1)
		If frmExtractPages.CheckBox1.Checked Then
			For n = 0 To iPagesList.Length - 1
				' Overlay rules take the 1-based page number. A result of -1 means no rule
				' matched, and the page's slot is left unset.
				ovlyFileGetCount = AFPvwr_Overlay_ApplyRules(True, iPagesList(n) + 1)
				If ovlyFileGetCount <> -1 Then m_PageOverlayFiles(n) = AFPvwr_PageOverlays(ovlyFileGetCount).ovrFileName
			Next
		End If

		' A multi-page request, or a single selected page, writes one file named after the AFP
		' file title alone.
		If createMultiPageFile Or iPagesList.Length = 1 Then
			AFPstatus = modConvert_AFP2PDF.Convert_AFPtoPDF_PageArray(AFPvwr_FileName, outputDir & pdfFileTitle & ".PDF", iPagesListOffset, iPagesRepeat, iPagesListOffset.Length, afpResPaths, m_IncludeOnly, AFPvwr_PDFfontsPath, m_FontNames, m_FontSizes, AFPvwr_PDFimagesPath, pgReqs_Notes, m_PageOverlayFiles, m_BoxClipX, m_BoxClipY, False)
			If AFPstatus = False Then Call AFPvwr_ShowMsgBox("Unable to access file '" & outputDir & pdfFileTitle & ".PDF'.", MsgBoxStyle.Critical, "Error extracting pages")
		Else
			' Each file is named by its 1-based page number padded to at least eight digits, so
			' index 4 gives "_Pg00000005.PDF".
			For n = 0 To iPagesListOffset.Length - 1
				pgOverlayFile(0) = m_PageOverlayFiles(n)
				AFPstatus = modConvert_AFP2PDF.Convert_AFPtoPDF(AFPvwr_FileName, outputDir & pdfFileTitle & "_Pg" & VB6.Format(iPagesList(n) + 1, "####00000000") & ".PDF", iPagesListOffset(n), 1, afpResPaths, m_IncludeOnly, AFPvwr_PDFfontsPath, m_FontNames, m_FontSizes, AFPvwr_PDFimagesPath, pgReqs_Notes, pgOverlayFile, m_BoxClipX, m_BoxClipY, False, -1)
				If AFPvwr_StopExtract Then Exit For
			Next
		End If

		' The early exits above return before the flag is set, except Cancel in the font check,
		' which clears it itself.
		AFPvwr_IsProcessing = False

	End Sub

End Module
