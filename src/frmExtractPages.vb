' Exports a range of pages of the open document into a chosen folder, in one of eight formats
' (PDF, TIF, XML, AFP, JPG, PNG, BMP, GIF). Load fills the page range and folder from the shared
' AFPvwr_ state and fills the format list. Choosing a format rebuilds the encoding list and
' enables or disables the related options. Check3, Check4 and Check5 act as push buttons: they
' browse for a folder, run the export, or stop or close. The export reads the fields, makes sure
' the folder exists, and may write a stretched copy of the overlay to a temporary file. It then
' hands the work to a conversion routine picked by the format index and Radio2.
Option Strict Off
Option Explicit On
Friend Class frmExtractPages
	Inherits System.Windows.Forms.Form
	
	Private Sub Check1_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check1.CheckStateChanged
		
		' The text box is usable only while its check box is ticked; clearing it when disabled
		' leaves nothing stale, since Check4 reads Text4 only while Check1 is ticked.
		Text4.Enabled = (Check1.CheckState = System.Windows.Forms.CheckState.Checked)
		If Text4.Enabled = False Then
			Text4.Text = ""
			Text4.BackColor = System.Drawing.SystemColors.Control
		Else
			Text4.BackColor = System.Drawing.SystemColors.Window
			Text4.Focus()
		End If
		
	End Sub
	
	Private Sub Check2_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check2.CheckStateChanged
		
		Text5.Enabled = (Check2.CheckState = System.Windows.Forms.CheckState.Checked)
		If Text5.Enabled = False Then
			Text5.Text = ""
			Text5.BackColor = System.Drawing.SystemColors.Control
		Else
			Text5.BackColor = System.Drawing.SystemColors.Window
			Text5.Focus()
		End If
		
	End Sub
	
	Private Sub Check3_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check3.CheckStateChanged
		
		Dim strPath As String
		
		' Resetting the box to Unchecked below raises this event again, so this empty branch makes
		' that second call do nothing.
		If Check3.CheckState = System.Windows.Forms.CheckState.Unchecked Then
			
		Else
			
			' An empty result means no folder was chosen, so the current path is kept.
			strPath = CmDlgDLL_ShowOpenFolder(Me, "Select a Folder...")
			If strPath <> "" Then
				Text3.Text = strPath
			End If
			Check3.CheckState = System.Windows.Forms.CheckState.Unchecked
		End If
	End Sub
	
	Private Sub Check4_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check4.CheckStateChanged
		
		Dim intPageNoS As Integer
		Dim intPageNoE As Integer
		Dim strPath As String
		Dim blnCust As Boolean
		Dim sngWidth As Single
		Dim sngHeight As Single
		Dim tempFile As String
		' This is a Boolean flag despite its prefix; it is True only when Radio2 is checked.
		Dim intSysFontEncod As Boolean
		
		If Check4.CheckState = System.Windows.Forms.CheckState.Unchecked Then
			
		Else
			
			' Val reads the leading number and gives 0 for empty or non-numeric text; with Option
			' Strict Off the Double is rounded into the Integer, so "3.5" becomes 4 and "2.5"
			' becomes 2.
			intPageNoS = Val(Text1.Text)
			intPageNoE = Val(Text2.Text)
			strPath = Text3.Text
			' Width and height stay 0 unless their check boxes are ticked.
			If Check1.CheckState <> System.Windows.Forms.CheckState.Unchecked Then sngWidth = Val(Text4.Text)
			If Check2.CheckState <> System.Windows.Forms.CheckState.Unchecked Then sngHeight = Val(Text5.Text)
			' Radio2 is enabled only while frmThumbs is visible, so otherwise the routines without
			' the _NEW suffix are used.
			intSysFontEncod = Radio2.Checked
			
			If Not System.IO.Directory.Exists(strPath) Then
				If MsgBox("The path '" & strPath & "' does not exist.  Create it now?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel, "Create Path?") = MsgBoxResult.Cancel Then
					Check4.CheckState = System.Windows.Forms.CheckState.Unchecked
					Exit Sub
				Else
					' Success is judged by checking again whether the directory exists, not by the
					' value Dir_Make returns.
					blnCust = Dir_Make(strPath)
					If Not System.IO.Directory.Exists(strPath) Then
						MsgBox("The path '" & strPath & "' could not be created.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Create Path?")
						Check4.CheckState = System.Windows.Forms.CheckState.Unchecked
						Exit Sub
					End If
				End If
			End If
			
			' Only clock times are kept; the final message shows start and end (for example
			' "10:02:15 - 10:04:40"), not a computed duration.
			Dim strStartTime As String = TimeString()
			
			'----- set the overlay filename if required (create new temp file if the overlay needs stretched)
			tempFile = ""
			Dim blnDel As Boolean = False
			' With the overlay box unticked, tempFile stays empty. An unstretched overlay is
			' passed as its own file and is never deleted.
			If Me.CheckBox1.Checked = True Then
				If AFPvwr_Overlay_Stretch = False Then
					tempFile = AFPvwr_Overlay_FN
					blnDel = False
				Else
					'----- create a temp file and copy the overlay image, stretched, into it
					tempFile = TempFile_GetTempFile & ".JPG"
					Dim imgOverlay As New System.Drawing.Bitmap(AFPvwr_Overlay_FN)
					Dim bmpOverlay As New System.Drawing.Bitmap(AFPvwr_PageW, AFPvwr_PageH)
					' The bitmap is given the page DPI so the saved JPEG keeps the page resolution
					' as well as its pixel size.
					bmpOverlay.SetResolution(AFPvwr_PageDPIx, AFPvwr_PageDPIy)
					Dim gImage As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmpOverlay)
					' Drawing into the full page rectangle scales the overlay to AFPvwr_PageW by
					' AFPvwr_PageH, whatever its own size.
					gImage.DrawImage(imgOverlay, 0, 0, AFPvwr_PageW, AFPvwr_PageH)
					bmpOverlay.Save(tempFile, System.Drawing.Imaging.ImageFormat.Jpeg)
					blnDel = True
					
					bmpOverlay.Dispose()
					gImage.Dispose()
					imgOverlay.Dispose()
				End If
			End If
			
			' Both branches map Combo1 indexes to formats in the order the items were added in
			' Load; the _NEW routines also receive the flag.
			If intSysFontEncod = True Then
				Select Case Combo1.SelectedIndex
					Case 0 '----- PDF
						AFPvwr_ConvertPages_2_PDF_NEW(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, Option2.Checked, tempFile, intSysFontEncod)
					Case 1 '----- TIF
						' For TIF, Combo2 index 0 (Group4) uses the generic image routine, while
						' indexes 1 and 2 use the TIF routine; only index 2 (FAX) passes True.
						If Combo2.SelectedIndex > 0 Then
							AFPvwr_ConvertPages_2_TIF_NEW(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, Combo2.SelectedIndex = 2, tempFile, intSysFontEncod)
						Else
							AFPvwr_ConvertPages_2_ImageFile_NEW(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, "TIF", tempFile, intSysFontEncod)
						End If
					Case 2 '----- XML
						AFPvwr_ConvertPages_2_XML_NEW(intPageNoS, intPageNoE, strPath, Option2.Checked, intSysFontEncod)
					Case 3 '----- AFP
						' For AFP, Combo2 index 0 is "With In-Line Resources", so True selects
						' in-line resources.
						AFPvwr_ConvertPages_2_AFP_NEW(intPageNoS, intPageNoE, strPath, Combo2.SelectedIndex = 0, Option2.Checked, sngWidth, sngHeight, intSysFontEncod)
					Case 4 '----- JPG
						AFPvwr_ConvertPages_2_ImageFile_NEW(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, "JPG", tempFile, intSysFontEncod)
					Case 5 '----- PNG
						AFPvwr_ConvertPages_2_ImageFile_NEW(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, "PNG", tempFile, intSysFontEncod)
					Case 6 '----- BMP
						AFPvwr_ConvertPages_2_ImageFile_NEW(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, "BMP", tempFile, intSysFontEncod)
					Case 7 '----- GIF
						AFPvwr_ConvertPages_2_ImageFile_NEW(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, "GIF", tempFile, intSysFontEncod)
				End Select
			Else
				Select Case Combo1.SelectedIndex
					Case 0 '----- PDF
						AFPvwr_ConvertPages_2_PDF(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, Option2.Checked, tempFile)
					Case 1 '----- TIF
						If Combo2.SelectedIndex > 0 Then
							AFPvwr_ConvertPages_2_TIF(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, Combo2.SelectedIndex = 2, tempFile)
						Else
							AFPvwr_ConvertPages_2_ImageFile(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, "TIF", tempFile)
						End If
					Case 2 '----- XML
						AFPvwr_ConvertPages_2_XML(intPageNoS, intPageNoE, strPath, Option2.Checked)
					Case 3 '----- AFP
						AFPvwr_ConvertPages_2_AFP(intPageNoS, intPageNoE, strPath, Combo2.SelectedIndex = 0, Option2.Checked, sngWidth, sngHeight)
					Case 4 '----- JPG
						AFPvwr_ConvertPages_2_ImageFile(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, "JPG", tempFile)
					Case 5 '----- PNG
						AFPvwr_ConvertPages_2_ImageFile(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, "PNG", tempFile)
					Case 6 '----- BMP
						AFPvwr_ConvertPages_2_ImageFile(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, "BMP", tempFile)
					Case 7 '----- GIF
						AFPvwr_ConvertPages_2_ImageFile(intPageNoS, intPageNoE, strPath, sngWidth, sngHeight, "GIF", tempFile)
				End Select
			End If
			
			' Resetting the button raises this event again and lands in the empty Unchecked
			' branch.
			Check4.CheckState = System.Windows.Forms.CheckState.Unchecked
			
			' Only the stretched temp copy is deleted, never the user's overlay file.
			If blnDel = True Then
				Call File_Delete(tempFile)
			End If
			
			MsgBox("Extraction complete!  Duration:  " & strStartTime & " - " & TimeString(), MsgBoxStyle.OkOnly)
		End If
	End Sub
	
	Private Sub Check5_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check5.CheckStateChanged
		
		If Check5.CheckState = System.Windows.Forms.CheckState.Unchecked Then
			' Leaving the stop button unchecked closes the form; checking it sets the shared
			' AFPvwr_StopExtract flag instead.
			Me.Close()
		Else
			Check5.CheckState = System.Windows.Forms.CheckState.Unchecked
			AFPvwr_StopExtract = True
		End If
		
	End Sub
	
	Private Sub Combo1_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo1.SelectedIndexChanged
		' Check4 reads Combo2.SelectedIndex by position, so each format's entries must stay in
		' this order.
		Combo2.Items.Clear()
		Select Case Combo1.SelectedIndex
			Case 0 '----- PDF
				Combo2.Items.Add("PDF 1.2  (Adobe Acrobat 3.0)")
				Option2.Enabled = True
				' The overlay option is offered only when an overlay file name is set.
				If AFPvwr_Overlay_FN = "" Then
					CheckBox1.Enabled = False
					CheckBox1.Checked = False
				Else
					CheckBox1.Enabled = True
				End If
			Case 1 '----- TIF
				Combo2.Items.Add("Group4 2-Dimensional Encoding")
				Combo2.Items.Add("Group3 1-Dimensional Encoding")
				Combo2.Items.Add("Group3 1-Dimensional FAX Encoding")
				' Option1 is forced for formats that disable Option2, so Option2.Checked is False
				' if read later.
				Option1.Checked = True
				Option2.Enabled = False
				If AFPvwr_Overlay_FN = "" Then
					CheckBox1.Enabled = False
					CheckBox1.Checked = False
				Else
					CheckBox1.Enabled = True
				End If
			Case 2 '----- XML
				Combo2.Items.Add("AFPviewer Custom XML Encoding")
				Option2.Enabled = True
				CheckBox1.Enabled = False
			Case 3 '----- AFP
				Combo2.Items.Add("AFP With In-Line Resources")
				Combo2.Items.Add("AFP WithOut In-Line Resources")
				Option2.Enabled = True
				CheckBox1.Enabled = False
			Case 4 '----- JPG
				Combo2.Items.Add("24bit JPEG Encoding")
				Option1.Checked = True
				Option2.Enabled = False
				If AFPvwr_Overlay_FN = "" Then
					CheckBox1.Enabled = False
					CheckBox1.Checked = False
				Else
					CheckBox1.Enabled = True
				End If
			Case 5 '----- PNG
				Combo2.Items.Add("24bit PNG Encoding")
				Option1.Checked = True
				Option2.Enabled = False
				If AFPvwr_Overlay_FN = "" Then
					CheckBox1.Enabled = False
					CheckBox1.Checked = False
				Else
					CheckBox1.Enabled = True
				End If
			Case 6 '----- BMP
				Combo2.Items.Add("24bit Uncompressed Bitmap")
				Option1.Checked = True
				Option2.Enabled = False
				If AFPvwr_Overlay_FN = "" Then
					CheckBox1.Enabled = False
					CheckBox1.Checked = False
				Else
					CheckBox1.Enabled = True
				End If
			Case 7 '----- GIF
				Combo2.Items.Add("8bit LZW Encoding")
				Option1.Checked = True
				Option2.Enabled = False
				If AFPvwr_Overlay_FN = "" Then
					CheckBox1.Enabled = False
					CheckBox1.Checked = False
				Else
					CheckBox1.Enabled = True
				End If
		End Select
		' Selecting the first entry keeps Combo2.SelectedIndex at 0 or above for Check4.
		Combo2.SelectedIndex = 0
	End Sub
	
	Private Sub frmExtractPages_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
		' Escape (27) closes the form; a key code of 0 is marked as handled.
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		If KeyAscii = 27 Then
			Me.Close()
		End If
		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub
	
	Private Sub frmExtractPages_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		
		'----- center form on the primary screen
		If Me.WindowState = System.Windows.Forms.FormWindowState.Normal Then
			' Converting to twips and back gives (screen width - form width) / 2 in pixels; for
			' example a 1920-pixel screen and a 600-pixel form give Left = 660.
			Me.Left = Microsoft.VisualBasic.Compatibility.VB6.Support.TwipsToPixelsX((Microsoft.VisualBasic.Compatibility.VB6.Support.PixelsToTwipsX(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width) / 2) - (Microsoft.VisualBasic.Compatibility.VB6.Support.PixelsToTwipsX(Me.Width) / 2))
			Me.Top = Microsoft.VisualBasic.Compatibility.VB6.Support.TwipsToPixelsY((Microsoft.VisualBasic.Compatibility.VB6.Support.PixelsToTwipsY(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height) / 2) - (Microsoft.VisualBasic.Compatibility.VB6.Support.PixelsToTwipsY(Me.Height) / 2))
		End If
		
		Me.Icon = frmMain.Icon
		' The range defaults to the current page through the last page.
		Text1.Text = AFPvwr_PageNum
		Text2.Text = AFPvwr_FilePageCount
		' Folder of the open file, keeping the trailing separator ("\" or, where the program runs
		' on Unix, "/"). It is empty when the name has no separator.
		Dim strPath As String = Strings.Left(AFPvwr_FileName, Math.Max(InStrRev(AFPvwr_FileName, "\"), InStrRev(AFPvwr_FileName, "/")))
		Text3.Text = strPath
		Label3.Text = "of " & AFPvwr_FilePageCount
		Combo1.Items.Clear()
		Combo1.Items.Add("PDF - Adobe Portable Document Format")
		Combo1.Items.Add("TIF - Aldus/Adobe Tag Image File Format")
		Combo1.Items.Add("XML - Extensible Markup Language")
		Combo1.Items.Add("AFP - Advanced Function Presentation")
		Combo1.Items.Add("JPG - Joint Photographic Exchange Group")
		Combo1.Items.Add("PNG - Portable Network Graphics")
		Combo1.Items.Add("BMP - Bitmap")
		Combo1.Items.Add("GIF - Graphics Interchange Format")
		' Setting the index raises SelectedIndexChanged, which fills Combo2, so the items must be
		' added first.
		Combo1.SelectedIndex = 0
		' This is set after PDF is selected, so Option2 is still enabled at this point.
		Option2.Checked = True
	End Sub
	
	Private Sub Text1_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text1.Enter
		' Selecting all the text lets a typed page number replace the old one.
		Text1.SelectAll()
	End Sub
	
	Private Sub Text2_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Text2.Enter
		Text2.SelectAll()
	End Sub
	
	Private Sub Check4_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Check4.CheckedChanged
		
	End Sub
	
	Private Sub Check3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Check3.CheckedChanged
		
	End Sub
	
	Private Sub frmExtractPages_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
		
		' Each time visibility changes, the overlay box is ticked and enabled if the page has
		' overlays. This can override the state set by Combo1, which checks the overlay file name
		' instead.
		If AFPvwr_PageOverlayCount = 0 Then
			CheckBox1.Enabled = False
			CheckBox1.Checked = False
		Else
			CheckBox1.Enabled = True
			CheckBox1.Checked = True
		End If
		
		' Radio2 is offered only while frmThumbs is shown; otherwise Radio1 is forced.
		If frmThumbs.Visible = False Then
			Radio2.Enabled = False
			Radio1.Checked = True
		Else
			Radio2.Enabled = True
		End If
	End Sub
	
  Private Sub Frame1_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Frame1.Enter
	 
  End Sub
End Class
