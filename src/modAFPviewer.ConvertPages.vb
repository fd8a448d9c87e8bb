' Converts AFP pages into PDF, TIFF or other image files. PDF export checks page resources and
' gathers the entries the pages need. It asks the user to map any fonts that are not yet mapped,
' then builds font, crop-box and overlay arrays and passes them to one shared clsConvert_AFP2PDF
' instance, for a single file or one file per page. TIFF and image export build a list of 0-based
' page indexes, taken from the thumbnail selection or a page range, and draw each page into a
' white 24-bit DC, scaled down until its pixel area fits under a cap. They then tile any overlay
' onto it, save the file and destroy the DC. All three methods share module state:
' AFPvwr_StopExtract is reset at entry, AFPvwr_IsProcessing is set while they run and cleared
' before they return, and page offsets come from AFPvwr_FilePageOffsets.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility

Partial Module modAFPviewer

	''' <summary>
	''' Folder passed to every PDF conversion as the location of PDF font files.
	''' </summary>
	Public AFPvwr_PDFfontsPath As String
	''' <summary>
	''' Folder passed to every PDF conversion as the location of PDF image files.
	''' </summary>
	Public AFPvwr_PDFimagesPath As String
	
	''' <summary>
	''' One converter instance, created with the module and reused by every PDF export, including
	''' each call in the page-by-page loop.
	''' </summary>
	Private modConvert_AFP2PDF As New clsConvert_AFP2PDF
	
	
	''' <summary>
	''' Exports pages startPage..endPage (1-based, inclusive) to PDF. This is one file named after
	''' AFPvwr_FileTitle, or one file per page when createMultiPageFile is False and the range has
	''' more than one page.
	''' </summary>
	Public Sub AFPvwr_ConvertPages_2_PDF(ByVal startPage As Integer, ByVal endPage As Integer, ByVal outputDir As String, ByVal cropWidthInches As Single, ByVal cropHeightInches As Single, ByVal createMultiPageFile As Boolean, ByVal overlayImage As String)
		Dim m_MapItemCount As Integer
		Dim pageCount As Integer
		Dim fileOffset As Long
		Dim m_MissingFontMaps() As String
		Dim IDXobjectCount As Integer
		Dim m_IncludeOnly() As String
		Dim m_FontNames() As String
		Dim m_FontSizes() As Double
		Dim resp As Integer
		Dim afpResPaths As String
		Dim pgReqs_Fonts() As String
		Dim pgReqs_GraphCount As Integer
		Dim pgReqs_Objects() As String
		Dim pdfFileTitle As String
		Dim m_PageOverlayFiles() As String
		Dim m_BoxClipX() As Integer
		Dim m_BoxClipY() As Integer
		Dim StartTime As String
		Dim STOPTime As String
		Dim IDXoffsets() As String
		Dim IDXnames() As String
		Dim pgReqs_Notes() As String
		Dim pgReqs_Graph() As String
		Dim AFPstatus As Boolean
		Dim I As Integer
		Dim m_FontMapDef As AFPvwr_FontMap
		Dim ovlyFileGetCount As Integer

		AFPvwr_StopExtract = False

		' Adds a trailing backslash so that file names can be added straight onto outputDir.
		If Right(outputDir, 1) <> "\" Then outputDir = outputDir & "\"
		pdfFileTitle = AFPvwr_FileTitle

		AFPvwr_CurrStatus = "Verifying Resources..."
		AFPvwr_IsProcessing = True
		AFPvwr_UpdateStatus()

		' AFPvwr_FilePageOffsets is 0-based, so startPage 3 reads slot 2. A range 3..5 gives a
		' count of (5 - 3) + 1 = 3 pages.
		fileOffset = AFPvwr_FilePageOffsets(startPage - 1)
		AFPvwr_VerifyPageResources(fileOffset, (endPage - startPage) + 1)

		' Each array gets one empty slot before the requirements call below fills them.
		ReDim m_IncludeOnly(0)
		ReDim pgReqs_Fonts(0)
		ReDim pgReqs_Graph(0)
		ReDim pgReqs_Objects(0)
		ReDim pgReqs_Notes(0)
		ReDim m_MissingFontMaps(0)

		ReDim IDXnames(0)
		ReDim IDXoffsets(0)

		' The resource search list is the main resource path and its sub-paths, joined by "; ".
		afpResPaths = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths

		StartTime = TimeString

		' pageCount comes back as the number of entries in m_IncludeOnly, and the loop below looks
		' each entry up in the font map. IDXnames and IDXoffsets come back with IDXobjectCount
		' entries.
		modAFP.AFPread_GetPageRequirements(AFPvwr_FileName, fileOffset, (endPage - startPage) + 1, m_IncludeOnly, pageCount, pgReqs_Fonts, m_MapItemCount, pgReqs_Graph, pgReqs_GraphCount, pgReqs_Objects, 0, pgReqs_Notes, 0, m_MissingFontMaps, 0, IDXnames, IDXoffsets, IDXobjectCount, True, True, afpResPaths)
		
		'check for missing fontmaps
		Dim mmf() As String
		ReDim mmf(0)
' Jump target used after the settings dialog closes, so every entry is checked again against the
' font map as it now stands.
again_fontmap: 
		If pageCount > 0 Then
			' Sized for the worst case, where every entry is unmapped, and trimmed below to the
			' real count. For example, 5 entries with 2 unmapped leave a 2-slot array.
			ReDim mmf(pageCount - 1)
		Else
			ReDim mmf(0)
		End If
		Dim mmfCt As Integer = 0
		For I = 0 To pageCount - 1
			'recheck fontmap each time
			If AFPvwrPDF_IsFontMapped(m_IncludeOnly(I)) = False Then
				mmf(mmfCt) = m_IncludeOnly(I)
				mmfCt = mmfCt + 1
			End If
		Next 
		If mmfCt > 0 Then
			ReDim Preserve mmf(mmfCt - 1)
		End If
		If mmfCt > 0 Then
			' Cancel aborts the export and clears the processing flag. No goes on with the fonts
			' still unmapped. Yes adds an empty map item for each missing name, opens the settings
			' dialog and checks again. If the user maps nothing, the prompt comes back.
			resp = AFPvwr_ShowMsgBox("Some (" & mmfCt & ") of the fonts required for this page are not mapped." & vbNewLine & "Would you like to map these fonts now?", MsgBoxStyle.Exclamation + MsgBoxStyle.YesNoCancel, "FontMap Error")
			If resp = MsgBoxResult.Cancel Then
				AFPvwr_IsProcessing = False
				Exit Sub
			ElseIf resp = MsgBoxResult.Yes Then
				For I = 0 To mmfCt - 1
					AFPvwrPDF_AddEmptyMapItem(mmf(I))
				Next 
				' The main form's TopMost is turned off while the modal settings dialog is shown,
				' then restored from the checked state of the On Top menu item.
				frmMain.TopMost = False
				frmSettings.ShowDialog()
				frmMain.TopMost = frmMain.mnuView_OnTop.Checked
				GoTo again_fontmap
			End If
		End If

		STOPTime = TimeString

		AFPvwr_CurrStatus = "Converting AFP to PDF..."
		AFPvwr_IsProcessing = True
		AFPvwr_UpdateStatus()

		' The IDX objects are added after the font entries as "name:offset" strings. With 4 font
		' entries and 2 IDX objects, slots 4 and 5 get them and pageCount becomes 6.
		If pageCount + IDXobjectCount > 0 Then
			ReDim Preserve m_IncludeOnly(pageCount + IDXobjectCount - 1)
		End If
		For I = 0 To IDXobjectCount - 1
			m_IncludeOnly(pageCount + I) = IDXnames(I) & ":" & IDXoffsets(I)
		Next 
		pageCount = pageCount + IDXobjectCount

		ReDim m_FontNames(0)
		ReDim m_FontSizes(0)
		' m_FontNames and m_FontSizes run parallel to m_IncludeOnly. An empty entry keeps its
		' default name and a size of 0. The size is copied even when the map entry has no PDF font
		' name.
		If pageCount > 0 Then
			ReDim m_FontNames(pageCount - 1)
			ReDim m_FontSizes(pageCount - 1)
			'map the fonts & get the sizes
			For I = 0 To UBound(m_IncludeOnly)
				If m_IncludeOnly(I) <> "" Then
					m_FontMapDef = AFPvwrPDF_GetFontMapEntry(m_IncludeOnly(I))
					If Len(m_FontMapDef.pdfFontName) <> 0 Then m_FontNames(I) = m_FontMapDef.pdfFontName
					m_FontSizes(I) = m_FontMapDef.PDFpointSize
				End If
			Next 
		End If

		'build array of sizes per page (even if same size for now)
		ReDim m_BoxClipX(0)
		ReDim m_BoxClipY(0)
		' Crop sizes in inches become points at 72 per inch, so 8.5 in gives 612, with one slot
		' per page in the range. With no crop, the array stays a single slot holding 0.
		If cropWidthInches > 0 Then
			ReDim m_BoxClipX(endPage - startPage)
			For I = 0 To endPage - startPage
				m_BoxClipX(I) = cropWidthInches * 72
			Next 
		End If
		If cropHeightInches > 0 Then
			ReDim m_BoxClipY(endPage - startPage)
			For I = 0 To endPage - startPage
				m_BoxClipY(I) = cropHeightInches * 72
			Next 
		End If

		ReDim m_PageOverlayFiles(0)
		' Filled by position in the range, not by page number: page 7 of range 5..9 goes to slot
		' 2. The array has endPage + 1 slots, which is at least as many as the range needs.
		ReDim m_PageOverlayFiles(endPage)
		ovlyFileGetCount = -1
		' Overlays apply only when the extract dialog's checkbox is ticked.
		' AFPvwr_Overlay_ApplyRules is given the 1-based page number and returns an index into
		' AFPvwr_PageOverlays, or -1 when no overlay applies.
		If frmExtractPages.CheckBox1.Checked Then
			For I = startPage - 1 To endPage - 1
				ovlyFileGetCount = AFPvwr_Overlay_ApplyRules(True, I + 1)
				If ovlyFileGetCount <> -1 Then m_PageOverlayFiles(I - startPage + 1) = AFPvwr_PageOverlays(ovlyFileGetCount).ovrFileName
			Next 
		End If

		' One PDF is written from the start page's offset, covering the whole range, with the full
		' overlay array and the spot-colour override. A False result reports the output path.
		If createMultiPageFile Or startPage = endPage Then
			AFPstatus = modConvert_AFP2PDF.Convert_AFPtoPDF(AFPvwr_FileName, outputDir & pdfFileTitle & ".PDF", fileOffset, (endPage - startPage) + 1, afpResPaths, m_IncludeOnly, AFPvwr_PDFfontsPath, m_FontNames, m_FontSizes, AFPvwr_PDFimagesPath, pgReqs_Notes, m_PageOverlayFiles, m_BoxClipX, m_BoxClipY, False, AFPvwr_SpotColorOverride)
			If AFPstatus = False Then Call AFPvwr_ShowMsgBox("Unable to access file '" & outputDir & pdfFileTitle & ".PDF'.", MsgBoxStyle.Critical, "Error extracting pages")
		Else
			' One file per page is written, each from its own offset. Its name ends in "_Pg" and
			' an eight-digit zero-padded page number, so page 12 gives _Pg00000012. Each call gets
			' a one-slot overlay array and -1 in place of the spot-colour override.
			For I = startPage - 1 To endPage - 1
				fileOffset = AFPvwr_FilePageOffsets(I)
				AFPstatus = modConvert_AFP2PDF.Convert_AFPtoPDF(AFPvwr_FileName, outputDir & pdfFileTitle & "_Pg" & VB6.Format(I + 1, "####00000000") & ".PDF", fileOffset, 1, afpResPaths, m_IncludeOnly, AFPvwr_PDFfontsPath, m_FontNames, m_FontSizes, AFPvwr_PDFimagesPath, pgReqs_Notes, New String() {m_PageOverlayFiles(I - startPage + 1)}, m_BoxClipX, m_BoxClipY, False, -1)
			Next
		End If

		AFPvwr_IsProcessing = False

	End Sub
	
	''' <summary>
	''' Renders each chosen page to its own TIFF file, using Group 3 1-D or its fax variant
	''' depending on CreateTIFforFAX.
	''' </summary>
	Public Sub AFPvwr_ConvertPages_2_TIF_NEW(ByVal startPage As Integer, ByVal endPage As Integer, ByVal outputDir As String, ByVal cropWidthInches As Single, ByVal cropHeightInches As Single, ByVal CreateTIFforFAX As Boolean, ByVal overlayImage As String, ByVal useThumbsSel As Boolean)
		Dim k As Integer
		Dim I As Integer
		Dim pageWidth As Integer
		Dim pageHeight As Integer
		Dim outputFileName As String
		Dim fileOffset As Long
		Dim pageOffset As Long
		Dim afpResPaths As String
		Dim tifFileTitle As String
		Dim AFPstatus As Boolean

		Dim min As Integer
		Dim max As Integer
		Dim MaxPage As Integer
		Dim MinPage As Integer

		Dim ovrlayDC As Integer
		Dim ovrlayWidth As Integer
		Dim ovrlayHeight As Integer
		Dim ovrlayDpiX As Integer
		Dim ovrlayDpiY As Integer
		Dim useStretch As Boolean
		Dim ovrlayWidthDef As Integer
		Dim ovrlayHeightDef As Integer
		Dim ovrlayCheck As Integer
		Dim PREdc_WidthReducerC As Integer
		Dim PREdc_HeightReducerC As Integer
		Dim pgPRESdc As Integer
		AFPvwr_StopExtract = False

		If Right(outputDir, 1) <> "\" Then outputDir = outputDir & "\"
		tifFileTitle = AFPvwr_FileTitle

		AFPvwr_IsProcessing = True

		' Start values that the selection scan below replaces with the lowest and highest selected
		' indexes.
		min = 999999999
		max = -1

		Dim sel_Pages_0based() As Integer
		Dim sel_pageOffsets() As Long
		Dim sel_docPage_0based() As Integer
		ReDim sel_Pages_0based(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
		ReDim sel_pageOffsets(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
		ReDim sel_docPage_0based(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
		' Thumbnail selected indexes are used directly as 0-based page indexes. A range is
		' converted to 0-based instead, so 3..5 gives 2, 3, 4. An empty selection shows an error
		' and writes nothing.
		If useThumbsSel Then
			If frmThumbs.ListViewThumbs.SelectedItems.Count > 0 Then
				ReDim sel_Pages_0based(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
				ReDim sel_pageOffsets(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
				ReDim sel_docPage_0based(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
				For I = 0 To frmThumbs.ListViewThumbs.SelectedIndices.Count - 1
					sel_Pages_0based(I) = frmThumbs.ListViewThumbs.SelectedIndices.Item(I)
					sel_pageOffsets(I) = AFPvwr_FilePageOffsets(sel_Pages_0based(I))
					sel_docPage_0based(I) = 1
					If sel_Pages_0based(I) < min Then min = sel_Pages_0based(I)
					If sel_Pages_0based(I) > max Then max = sel_Pages_0based(I)
				Next 
			Else
				' nothing selected means nothing is written
				MsgBox("No pages/thumbnails are selected to extract!", MsgBoxStyle.Critical, "AFPviewer")
				AFPvwr_IsProcessing = False
				Exit Sub
			End If
		Else
			ReDim sel_Pages_0based(endPage - startPage)
			ReDim sel_pageOffsets(endPage - startPage)
			ReDim sel_docPage_0based(endPage - startPage)
			For I = 0 To endPage - startPage
				sel_Pages_0based(I) = startPage + I - 1
				sel_pageOffsets(I) = AFPvwr_FilePageOffsets(sel_Pages_0based(I))
				sel_docPage_0based(I) = 1
			Next 
			min = startPage - 1
			max = endPage - 1
		End If
		' Resources are checked over the whole span from the lowest to the highest page, gaps
		' included. Selecting 0-based pages 2 and 9 checks 8 pages starting at page 2's offset.
		fileOffset = AFPvwr_FilePageOffsets(min)
		AFPvwr_VerifyPageResources(fileOffset, (max - min) + 1)

		afpResPaths = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths
		useStretch = False

		ovrlayWidth = 0
		ovrlayHeight = 0

		For k = 0 To sel_pageOffsets.Length - 1
			' get page information
			AFPvwr_CurrStatus = "Converting page # " & sel_Pages_0based(k) + 1 & " to TIF..."

			pageOffset = sel_pageOffsets(k)
			outputFileName = outputDir & tifFileTitle & "_Pg" & Format(sel_Pages_0based(k) + 1, "####00000000") & ".TIF"
			modAFP.AFPread_GetPageInfo(AFPvwr_FileName, pageOffset, MinPage, MaxPage, pageWidth, pageHeight, "", AFPvwr_AFPresPath)
			PREdc_WidthReducerC = pageWidth
			PREdc_HeightReducerC = pageHeight
			' Starting from a full-size DC of MinPage × MaxPage pixels, both reducers are halved
			' (integer division) until the area is no more than 25624000. For 10200 × 13200, the
			' loop passes through 5100 × 6600 to 2550 × 3300 = 8415000, with the reducers at a
			' quarter of pageWidth and pageHeight.
			While (MinPage * PREdc_WidthReducerC / pageWidth * (MaxPage * PREdc_HeightReducerC / pageHeight)) > 25624000
				PREdc_WidthReducerC = PREdc_WidthReducerC \ 2
				PREdc_HeightReducerC = PREdc_HeightReducerC \ 2
			End While

			' White 24-bit DC, sized to the page scaled by the reducer ratios.
			pgPRESdc = modDC.hDC_Create(MinPage * (PREdc_WidthReducerC / pageWidth), MaxPage * (PREdc_HeightReducerC / pageHeight), 24, RGB(255, 255, 255))

			' Draws the page into the DC at the reduced resolution, starting at the origin.
			AFPstatus = modConvert_AFP2DC.Convert_AFPtoDC(AFPvwr_FileName, pgPRESdc, pageOffset, MinPage, MaxPage, PREdc_WidthReducerC, PREdc_HeightReducerC, 0, 0, afpResPaths, clsAFP.AFP_BPG, AFPvwr_SpotColorOverride)

			ovrlayDC = 0
			If frmExtractPages.CheckBox1.Checked = True Then
				'see if the overlay needs to be applied
				ovrlayCheck = -1

				ovrlayCheck = AFPvwr_Overlay_ApplyRules(True, sel_Pages_0based(k) + 1)

				If ovrlayCheck <> -1 Then
					ovrlayDC = AFPvwr_PageOverlays(ovrlayCheck).ovrDC
					ovrlayWidthDef = AFPvwr_PageOverlays(ovrlayCheck).ovrWidth
					ovrlayHeightDef = AFPvwr_PageOverlays(ovrlayCheck).ovrHeight
					ovrlayDpiX = AFPvwr_PageOverlays(ovrlayCheck).ovrDPIx
					ovrlayDpiY = AFPvwr_PageOverlays(ovrlayCheck).ovrDPIy
					useStretch = AFPvwr_PageOverlays(ovrlayCheck).ovrStretch
				End If
			End If

			' A non-zero overlay DC counts as true. Stretch sizes the overlay to the whole scaled
			' page. Otherwise its pixel size is scaled by reducer/DPI, so 2550 px at 300 DPI with
			' a reducer of 150 gives 2550 × 150 / 300 = 1275. It is then copied onto the page DC
			' in tiles.
			If ovrlayDC Then
				If useStretch Then
					'determine the size of the overlay to use
					ovrlayWidth = MinPage * (PREdc_WidthReducerC / pageWidth)
					ovrlayHeight = MaxPage * (PREdc_HeightReducerC / pageHeight)
				Else
					'use original image size
					ovrlayWidth = (ovrlayWidthDef * PREdc_WidthReducerC) / ovrlayDpiX
					ovrlayHeight = (ovrlayHeightDef * PREdc_HeightReducerC) / ovrlayDpiY
				End If
				'copy overlay to new 'flattend' graphic
				modDC.hDC_CopySection_InTiles(ovrlayDC, pgPRESdc, 0, 0, -1, -1, 0, 0, ovrlayWidth, ovrlayHeight, True, True, 8913094, -1)
			End If

			' Crop inches times the reducer gives the crop in output pixels, so 8.5 in at 150 is
			' 1275. The same reducers are passed as the file's resolution.
			If CreateTIFforFAX = False Then
				'save DC to TIFF file
				Call modConvert_DC2TIF.Convert_DCtoTIF_Group3_1D(pgPRESdc, PREdc_WidthReducerC, PREdc_HeightReducerC, outputFileName, cropWidthInches * PREdc_WidthReducerC, cropHeightInches * PREdc_HeightReducerC)
			Else
				Call modConvert_DC2TIF.Convert_DCtoTIF_Group3_1D_FAX(pgPRESdc, PREdc_WidthReducerC, PREdc_HeightReducerC, outputFileName, cropWidthInches * PREdc_WidthReducerC, cropHeightInches * PREdc_HeightReducerC)
			End If

			' The DC is freed after each page, so every iteration draws on a fresh one.
			modDC.hDC_Destroy(pgPRESdc)

			' The stop flag is read only after a page is saved, so the current page always
			' finishes.
			If AFPvwr_StopExtract Then
				Exit For
			End If
		Next 

		modDC.hDC_Destroy(pgPRESdc)

		AFPvwr_IsProcessing = False

	End Sub
	
	
	''' <summary>
	''' Same page selection, scaling and overlay flow as the TIFF export. The difference is that the
	''' DC is sized to the crop box when one is given, and it is saved with whatever extension
	''' xtnFileType names.
	''' </summary>
	Public Sub AFPvwr_ConvertPages_2_ImageFile_NEW(ByVal startPage As Integer, ByVal endPage As Integer, ByVal outputDir As String, ByVal cropWidthInches As Single, ByVal cropHeightInches As Single, ByVal xtnFileType As String, ByVal overlayImage As String, ByVal useThumbsSel As Boolean)
		Dim k As Integer
		Dim I As Integer
		Dim pageWidth As Integer
		Dim pageHeight As Integer
		Dim dcWidth As Integer
		Dim dcHeight As Integer
		Dim outputFileName As String
		Dim fileOffset As Long
		Dim pageOffset As Long
		Dim afpResPaths As String
		Dim tifFileTitle As String

		Dim min As Integer
		Dim max As Integer
		Dim MaxPage As Integer
		Dim MinPage As Integer

		Dim ovrlayDC As Integer
		Dim ovrlayWidth As Integer
		Dim ovrlayHeight As Integer
		Dim ovrlayDpiX As Integer
		Dim ovrlayDpiY As Integer
		Dim useStretch As Boolean
		Dim ovrlayWidthDef As Integer
		Dim ovrlayHeightDef As Integer
		Dim ovrlayCheck As Integer
		Dim PREdc_WidthReducerC As Integer
		Dim PREdc_HeightReducerC As Integer
		Dim pgPRESdc As Integer
		AFPvwr_StopExtract = False

		' Normalises the extension, so "png " becomes ".PNG".
		xtnFileType = Trim(UCase(xtnFileType))
		If Left(xtnFileType, 1) <> "." Then xtnFileType = "." & xtnFileType
		If Right(outputDir, 1) <> "\" Then outputDir = outputDir & "\"
		tifFileTitle = AFPvwr_FileTitle

		AFPvwr_IsProcessing = True

		min = 999999999
		max = -1

		Dim sel_Pages_0based() As Integer
		Dim sel_pageOffsets() As Long
		Dim sel_docPage_0based() As Integer
		ReDim sel_Pages_0based(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
		ReDim sel_pageOffsets(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
		ReDim sel_docPage_0based(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
		If useThumbsSel = True Then
			If frmThumbs.ListViewThumbs.SelectedItems.Count > 0 Then
				ReDim sel_Pages_0based(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
				ReDim sel_pageOffsets(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
				ReDim sel_docPage_0based(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
				For I = 0 To frmThumbs.ListViewThumbs.SelectedIndices.Count - 1
					sel_Pages_0based(I) = frmThumbs.ListViewThumbs.SelectedIndices.Item(I)
					sel_pageOffsets(I) = AFPvwr_FilePageOffsets(sel_Pages_0based(I))
					sel_docPage_0based(I) = 1
					If sel_Pages_0based(I) < min Then min = sel_Pages_0based(I)
					If sel_Pages_0based(I) > max Then max = sel_Pages_0based(I)
				Next 
			Else
				MsgBox("No pages/thumbnails are selected to extract!", MsgBoxStyle.Critical, "AFPviewer")
				AFPvwr_IsProcessing = False
				Exit Sub
			End If
		Else
			ReDim sel_Pages_0based(endPage - startPage)
			ReDim sel_pageOffsets(endPage - startPage)
			ReDim sel_docPage_0based(endPage - startPage)
			For I = 0 To endPage - startPage
				sel_Pages_0based(I) = startPage + I - 1
				sel_pageOffsets(I) = AFPvwr_FilePageOffsets(sel_Pages_0based(I))
				sel_docPage_0based(I) = 1
			Next 
			min = startPage - 1
			max = endPage - 1
		End If
		fileOffset = AFPvwr_FilePageOffsets(min)
		AFPvwr_VerifyPageResources(fileOffset, (max - min) + 1)

		afpResPaths = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths
		useStretch = False

		ovrlayWidth = 0
		ovrlayHeight = 0

		For k = 0 To sel_pageOffsets.Length - 1
			' get page information
			AFPvwr_CurrStatus = "Converting page # " & sel_Pages_0based(k) + 1 & " to Image..."

			pageOffset = sel_pageOffsets(k)
			outputFileName = outputDir & tifFileTitle & "_Pg" & VB6.Format(sel_Pages_0based(k) + 1, "####00000000") & xtnFileType
			modAFP.AFPread_GetPageInfo(AFPvwr_FileName, pageOffset, MinPage, MaxPage, pageWidth, pageHeight, "", AFPvwr_AFPresPath)

			' The same size variables are passed again after GetPageInfo, and the scaling below
			' reads them only after this call returns.
			modAFP.AFPread_GetObjectDimensions(AFPvwr_FileName, pageOffset, MinPage, MaxPage, pageWidth, pageHeight, 0, 0, 0, "", 0, "", -1)
			PREdc_WidthReducerC = pageWidth
			PREdc_HeightReducerC = pageHeight
			While (MinPage * PREdc_WidthReducerC / pageWidth * (MaxPage * PREdc_HeightReducerC / pageHeight)) > 25624000
				PREdc_WidthReducerC = PREdc_WidthReducerC \ 2
				PREdc_HeightReducerC = PREdc_HeightReducerC \ 2
			End While

			' Here the DC itself is cropped: 8.5 in with a reducer of 150 gives a width of 1275.
			' Without a crop, it is the scaled page size.
			If cropWidthInches > 0 Then
				dcWidth = cropWidthInches * PREdc_WidthReducerC
			Else	
				dcWidth = (MinPage * PREdc_WidthReducerC) / pageWidth
			End If
			If cropHeightInches > 0 Then
				dcHeight = cropHeightInches * PREdc_HeightReducerC
			Else	
				dcHeight = (MaxPage * PREdc_HeightReducerC) / pageHeight
			End If
			' create a blank DC the size of the page
			pgPRESdc = modDC.hDC_Create(dcWidth, dcHeight, 24, RGB(255, 255, 255))
			' The conversion result is not kept, so the save below runs whether or not drawing
			' succeeded.
			modConvert_AFP2DC.Convert_AFPtoDC(AFPvwr_FileName, pgPRESdc, pageOffset, MinPage, MaxPage, PREdc_WidthReducerC, PREdc_HeightReducerC, 0, 0, afpResPaths, clsAFP.AFP_BPG, AFPvwr_SpotColorOverride)

			ovrlayDC = 0
			If frmExtractPages.CheckBox1.Checked = True Then
				'see if the overlay needs to be applied
				ovrlayCheck = -1

				ovrlayCheck = AFPvwr_Overlay_ApplyRules(True, sel_Pages_0based(k) + 1)

				If ovrlayCheck <> -1 Then
					ovrlayDC = AFPvwr_PageOverlays(ovrlayCheck).ovrDC
					ovrlayWidthDef = AFPvwr_PageOverlays(ovrlayCheck).ovrWidth
					ovrlayHeightDef = AFPvwr_PageOverlays(ovrlayCheck).ovrHeight
					ovrlayDpiX = AFPvwr_PageOverlays(ovrlayCheck).ovrDPIx
					ovrlayDpiY = AFPvwr_PageOverlays(ovrlayCheck).ovrDPIy
					useStretch = AFPvwr_PageOverlays(ovrlayCheck).ovrStretch
				End If
			End If

			If ovrlayDC Then
				If useStretch Then
					'determine the size of the overlay to use
					ovrlayWidth = MinPage * (PREdc_WidthReducerC / pageWidth)
					ovrlayHeight = MaxPage * (PREdc_HeightReducerC / pageHeight)
				Else
					'use original image size
					ovrlayWidth = (ovrlayWidthDef * PREdc_WidthReducerC) / ovrlayDpiX
					ovrlayHeight = (ovrlayHeightDef * PREdc_HeightReducerC) / ovrlayDpiY
				End If
				'copy overlay to new 'flattend' graphic
				modDC.hDC_CopySection_InTiles(ovrlayDC, pgPRESdc, 0, 0, -1, -1, 0, 0, ovrlayWidth, ovrlayHeight, True, True, 8913094, -1)
			End If

			'save DC to image file
			modDC.hDC_SaveToFile(pgPRESdc, outputFileName, PREdc_WidthReducerC, PREdc_HeightReducerC)
			' The DC is freed right after saving and before the stop flag is checked.
			modDC.hDC_Destroy(pgPRESdc)

			If AFPvwr_StopExtract Then
				Exit For
			End If
		Next 

		modDC.hDC_Destroy(pgPRESdc)

		' Clears the processing flag once the loop has finished or been stopped.
		AFPvwr_IsProcessing = False

	End Sub
	
End Module
