' Handles the viewer form's zoom box, keyboard navigation and Document and Edit menu commands, all
' through shared AFPvwr_ state such as the page device context, current page, page count, page
' offsets, zoom and selection rectangle. Most commands do nothing unless AFPvwr_PageDC is nonzero,
' which marks that a page is loaded. The page navigation menu items build a KeyEventArgs with no
' modifiers and pass it to frmMain_KeyDown, so keys and menus share one set of bounds checks.
' Copying text converts the on-screen selection and scroll position into page units before calling
' AFPvwr_GetRectText.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Friend Class frmMain
	Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
	Public WithEvents mnuEdit_CopyImage As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents Picture4 As System.Windows.Forms.PictureBox
	Public WithEvents mnuFile_Print As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuFile_Print_PageSetup As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents mnuFile_Print_Print As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents LabelMousePos As System.Windows.Forms.Label
#End Region
	
	''' <summary>
	''' Picking a zoom entry from the list acts like pressing Enter in the box, but only while a
	''' page is loaded.
	''' </summary>
	Private Sub Combo1_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo1.SelectedIndexChanged
		If AFPvwr_PageDC <> 0 Then
			Combo1.Focus()
			Combo1_KeyPress(Combo1, New System.Windows.Forms.KeyPressEventArgs(Chr(13)))
		End If
	End Sub
	
	Private Sub Combo1_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo1.Enter
		
	End Sub
	
	''' <summary>
	''' PageDown and PageUp are swallowed here so the combo box does not act on them.
	''' </summary>
	Private Sub Combo1_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Combo1.KeyDown
		Dim KeyCode As Short = eventArgs.KeyCode
		Dim Shift As Short = eventArgs.KeyData \ &H10000
		Select Case KeyCode
			Case System.Windows.Forms.Keys.PageDown
				eventArgs.SuppressKeyPress = True
			Case System.Windows.Forms.Keys.PageUp
				eventArgs.SuppressKeyPress = True
		End Select
	End Sub
	
	''' <summary>
	''' Enter redraws the page at the typed zoom and then adds a trailing "%" when the text lacks
	''' one and its value is above zero. Any other key outside "-0123456789.%" and backspace (8) is
	''' turned into Chr(0) and marked handled, so it never reaches the text.
	''' </summary>
	Private Sub Combo1_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Combo1.KeyPress
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		If KeyAscii = 13 And AFPvwr_PageDC <> 0 Then
			AFPvwr_UpdatePageDisplay()
			If VB.Right(Combo1.Text, 1) <> "%" Then
				If Val(Combo1.Text) <= 0 Then
				Else
					Combo1.Text = Combo1.Text & "%"
				End If
			End If
			' Setting zero here makes the filter below mark the Enter key as handled, so it is not
			' inserted into the box.
			KeyAscii = 0
		End If
		If InStr(1, "-0123456789.%", Chr(KeyAscii)) = 0 And KeyAscii <> 8 Then KeyAscii = 0
		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub
	
	Private Sub Combo1_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Combo1.Leave
		
	End Sub
	
	''' <summary>
	''' Maximizing changes the client size without the usual resize path, so the page is redrawn
	''' here and the new form size is stored in AFPvwr_RenderedSize.
	''' </summary>
	Private Sub frmMain_ClientSizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ClientSizeChanged
		'any state changes
		If Me.WindowState = System.Windows.Forms.FormWindowState.Maximized Then
			AFPvwr_UpdatePageDisplay()
			AFPvwr_RenderedSize = Me.Size
		End If
	End Sub
	
	Private Sub frmMain_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
		Dim KeyCode As Short = eventArgs.KeyCode
		' Integer division by &H10000 keeps only the modifier bits of KeyData. Any Shift, Ctrl or
		' Alt makes Shift nonzero, and the next check then ignores the key.
		Dim Shift As Short = eventArgs.KeyData \ &H10000
		' Keys are ignored while AFPvwr_IsProcessing is set, so a page load that is still running
		' is not interrupted by another navigation.
		If AFPvwr_IsProcessing Then Exit Sub
		If Shift <> 0 Then Exit Sub
		
		Select Case KeyCode
			Case System.Windows.Forms.Keys.PageDown
				' Page numbers are 1-based, so PageDown stops at AFPvwr_FilePageCount and PageUp
				' stops at 1.
				If AFPvwr_PageNum < AFPvwr_FilePageCount Then
					AFPvwr_OpenPage(AFPvwr_FileName, AFPvwr_PageNum + 1)
				End If
			Case System.Windows.Forms.Keys.PageUp
				If AFPvwr_PageNum > 1 Then
					AFPvwr_OpenPage(AFPvwr_FileName, AFPvwr_PageNum - 1)
				End If
			Case System.Windows.Forms.Keys.End
				If AFPvwr_PageNum <> AFPvwr_FilePageCount Then
					AFPvwr_OpenPage(AFPvwr_FileName, AFPvwr_FilePageCount)
				End If
			Case System.Windows.Forms.Keys.Home
				If AFPvwr_PageNum <> 1 Then
					AFPvwr_OpenPage(AFPvwr_FileName, 1)
				End If
			Case System.Windows.Forms.Keys.Down
				' The top scroll value a user can reach is Maximum - LargeChange + 1. For example,
				' with Value 95, LargeChange 10 and Maximum 109 the limit is 100, and 105 is not
				' below it, so Value is set to 100.
				If VScroll1.Value + VScroll1.LargeChange < VScroll1.Maximum - VScroll1.LargeChange + 1 Then
					VScroll1.Value = VScroll1.Value + VScroll1.LargeChange
				Else
					VScroll1.Value = VScroll1.Maximum - VScroll1.LargeChange + 1
				End If
				' Setting Value in code does not call the change routine, so it is called directly
				' to redraw the page.
				VScroll1_Change(0)
			Case System.Windows.Forms.Keys.Up
				If VScroll1.Value - VScroll1.LargeChange > VScroll1.Minimum Then
					VScroll1.Value = VScroll1.Value - VScroll1.LargeChange
				Else
					VScroll1.Value = VScroll1.Minimum
				End If
				VScroll1_Change(0)
			Case System.Windows.Forms.Keys.Left
				If HScroll1.Value - HScroll1.LargeChange > HScroll1.Minimum Then
					HScroll1.Value = HScroll1.Value - HScroll1.LargeChange
				Else
					HScroll1.Value = HScroll1.Minimum
				End If
				HScroll1_Change(0)
			Case System.Windows.Forms.Keys.Right
				If HScroll1.Value + HScroll1.LargeChange < HScroll1.Maximum - HScroll1.LargeChange + 1 Then
					HScroll1.Value = HScroll1.Value + HScroll1.LargeChange
				Else
					HScroll1.Value = HScroll1.Maximum - HScroll1.LargeChange + 1
				End If
				HScroll1_Change(0)
		End Select
	End Sub
	
	Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		AFPvwr_Initialize()
	End Sub
	
	Private Sub frmMain_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Resize
		AFPvwr_PositionControls(Me)
	End Sub
	
	Private Sub frmMain_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		' AFPvwr_Terminate runs first, and the End statement then stops the whole application.
		AFPvwr_Terminate()
		End
	End Sub
	
	Private Sub HScroll1_Change(ByVal newScrollValue As Integer)
		' With no page loaded the redraw is skipped.
		If AFPvwr_PageDC = 0 Then newScrollValue = HScroll1.Minimum : Exit Sub
		AFPvwr_UpdatePageDisplay()
	End Sub
	
	Public Sub mnuDocument_ExtractPages_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuDocument_ExtractPages.Click
		' TopMost is cleared while the modal dialog is open and then restored from the View menu's
		' On Top check.
		Me.TopMost = False
		frmExtractPages.ShowDialog()
		Me.TopMost = mnuView_OnTop.Checked
	End Sub
	
	Public Sub mnuDocument_FirstPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuDocument_FirstPage.Click
		frmMain_KeyDown(Me, New System.Windows.Forms.KeyEventArgs(CInt(System.Windows.Forms.Keys.Home) Or System.Windows.Forms.Keys.None))
	End Sub
	
	Public Sub mnuDocument_GoOffset_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuDocument_GoOffset.Click
		Dim pg As Integer
		Dim ReturnString As String
		Dim theOffset As Integer
		Dim i As Integer
		Dim tmpOffset As Integer
		
		' The offset is read from the prompt, and the loop keeps the last page whose start offset
		' is not greater than it. For example, with offsets {10, 500, 900} and input 600,
		' tmpOffset ends at 1 and page 2 opens.
		If AFPvwr_PageDC = 0 Or AFPvwr_FilePageCount < 1 Then Exit Sub
		
		Dim FileLen As Integer
		FileLen = VB.FileSystem.FileLen(AFPvwr_FileName)
		
		
		' The prompt shows the range from one below the first page's offset to one below the file
		' length.
		ReturnString = AFPvwr_ShowInputBox("Enter an offset, from " & AFPvwr_FilePageOffsets(0) - 1 & " to " & FileLen - 1 & ".", "Go to Offset...", "0")
		
		theOffset = Val(ReturnString)
		
		tmpOffset = -1
		For i = 0 To AFPvwr_FilePageCount - 1
			If AFPvwr_FilePageOffsets(i) > theOffset Then Exit For
			tmpOffset = i
		Next i
		
		If tmpOffset <> -1 Then
			If tmpOffset > AFPvwr_FilePageCount - 1 Then tmpOffset = tmpOffset - 1
			If (AFPvwr_FilePageOffsets(tmpOffset) > theOffset) And tmpOffset > 0 Then tmpOffset = tmpOffset - 1
			pg = tmpOffset
		End If
		
		' Empty, negative or past-the-end input is rejected here, after the page search. When no
		' page start is at or below the offset, pg stays 0 and page 1 opens.
		If theOffset < 0 Or theOffset > FileLen - 1 Or ReturnString = "" Then Exit Sub
		
		AFPvwr_OpenPage(AFPvwr_FileName, pg + 1)
	End Sub
	
	Public Sub mnuDocument_GoPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuDocument_GoPage.Click
		Dim ReturnString As String
		Dim pageX As Integer
		
		If AFPvwr_PageDC = 0 Or AFPvwr_FilePageCount < 1 Then Exit Sub
		
		ReturnString = AFPvwr_ShowInputBox("Enter a page number from 1 to " & AFPvwr_FilePageCount & ".", "Go to page...", "1")
		
		' Val returns 0 for text that is not a number, so such input fails the range check and
		' nothing happens.
		pageX = Val(ReturnString)
		
		If pageX < 1 Or pageX > AFPvwr_FilePageCount Then Exit Sub
		
		AFPvwr_OpenPage(AFPvwr_FileName, pageX)
	End Sub
	
	Public Sub mnuDocument_LastPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuDocument_LastPage.Click
		frmMain_KeyDown(Me, New System.Windows.Forms.KeyEventArgs(CInt(System.Windows.Forms.Keys.End) Or System.Windows.Forms.Keys.None))
	End Sub
	
	Public Sub mnuDocument_NextPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuDocument_NextPage.Click
		frmMain_KeyDown(Me, New System.Windows.Forms.KeyEventArgs(CInt(System.Windows.Forms.Keys.PageDown) Or System.Windows.Forms.Keys.None))
	End Sub
	
	Public Sub mnuDocument_PrevPage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuDocument_PrevPage.Click
		frmMain_KeyDown(Me, New System.Windows.Forms.KeyEventArgs(CInt(System.Windows.Forms.Keys.PageUp) Or System.Windows.Forms.Keys.None))
	End Sub
	
	Public Sub mnuEdit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEdit.Click
		
	End Sub
	
	Public Sub mnuEdit_CopyText_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEdit_CopyText.Click
		Dim ExitFunc As Boolean, xscroll As Integer, yscroll As Integer
		Dim xpos As Double, ypos As Double, ClipText As String
		Dim theX1 As Integer, theY1 As Integer, theX2 As Integer, theY2 As Integer
		
		If AFPvwr_PageDC = 0 Or AFPvwr_FilePageCount < 1 Then Exit Sub
		
		Dim xo As Boolean, yo As Boolean
		
		Dim x2 As Boolean, y2 As Boolean
		Dim pX As Integer, pY As Integer, dx As Integer, dy As Integer

		' Each selection value is copied into a local of its own, and these four locals then fill
		' the x and y arguments of AFPvwr_GetRectText in the order the call needs. A negative
		' value, such as the -1 left by Deselect All, is clamped to 0.
		pX = AFPvwr_SelX1
		pY = AFPvwr_SelX2
		dx = AFPvwr_SelY1
		dy = AFPvwr_SelY2

		If pX < 0 Then pX = 0
		If dx < 0 Then dx = 0
		If pY < 0 Then pY = 0
		If dy < 0 Then dy = 0

		' A coordinate greater than the picture's size is pulled back to one less than that size.
		If pX > Picture4.Width Then pX = Picture4.Width - 1
		If pY > Picture4.Width Then pY = Picture4.Width - 1
		If dx > Picture4.Height Then dx = Picture4.Height - 1
		If dy > Picture4.Height Then dy = Picture4.Height - 1

		Dim zoom As Double

		Dim ScrWidth As Integer, ScrHeight As Integer, ScrDepth As Integer
		Display_GetInfo(0, 0, ScrWidth, ScrHeight, ScrDepth)

		zoom = AFPvwr_CurrZoom
		' Screen pixels are converted to page units by undoing the zoom and scaling by page DPI
		' over the ScrWidth or ScrHeight value from Display_GetInfo. For example, 300 at zoom 150,
		' DPIx 240 and ScrWidth 96 gives 300 × 100 / 150 × 240 / 96 = 500.
		pX = CInt(pX * 100 / zoom * AFPvwr_PageDPIx / ScrWidth)
		pY = CInt(pY * 100 / zoom * AFPvwr_PageDPIx / ScrWidth)
		dx = CInt(dx * 100 / zoom * AFPvwr_PageDPIy / ScrHeight)
		dy = CInt(dy * 100 / zoom * AFPvwr_PageDPIy / ScrHeight)

		' Scroll positions become fractions of the bar's travel. For example Value 51 with Maximum
		' 109 and LargeChange 8 gives 51 / 102 = 0.5.
		ypos = VScroll1.Value / (VScroll1.Maximum - VScroll1.LargeChange + 1)
		xpos = HScroll1.Value / (HScroll1.Maximum - HScroll1.LargeChange + 1)

		xscroll = 0
		yscroll = 0
		' The scroll offset is the part of the page not visible in Picture4, in page units,
		' multiplied by the scroll fraction. For example, PageH 2640 with 1000 units visible and
		' ypos 0.5 gives 820. A page smaller than the view would give a negative offset, which is
		' clamped to 0.
		yscroll = (AFPvwr_PageH - Picture4.Height / ScrHeight * AFPvwr_PageDPIy * 100 / zoom) * ypos
		xscroll = (AFPvwr_PageW - Picture4.Width / ScrWidth * AFPvwr_PageDPIx * 100 / zoom) * xpos

		If xscroll < 0 Then xscroll = 0
		If yscroll < 0 Then yscroll = 0

		ClipText = ""
		' AFPvwr_PageNum is 1-based and AFPvwr_FilePageOffsets is 0-based, hence the minus one.
		ClipText = AFPvwr_GetRectText(AFPvwr_FileName, AFPvwr_FilePageOffsets(AFPvwr_PageNum - 1), pX + xscroll, dx + yscroll, pY + xscroll, dy + yscroll)

		Dim AlreadyCopied As Boolean

		AlreadyCopied = False

		Try
			Clipboard.Clear()
		Catch ex As Exception
			MsgBox("Unable to clear ClipBoard.", MsgBoxStyle.Critical, "Error Copying")
			' The flag stops a second error box from appearing when setting the text also fails
			' after the clear already failed.
			AlreadyCopied = True
		End Try

		If ClipText <> "" Then
			Try
				Clipboard.SetText(ClipText)
			Catch ex As Exception
				If AlreadyCopied = False Then MsgBox("Unable to set ClipBoard text.", MsgBoxStyle.Critical, "Error Copying")
			End Try
		End If
	End Sub
	
	Public Sub mnuEdit_DeselectAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEdit_DeselectAll.Click
		' -1 in every selection field means there is no selection, and Refresh redraws the picture
		' without the selection rectangle.
		AFPvwr_SelMDownX = -1
		AFPvwr_SelMDownY = -1
		AFPvwr_SelX1 = -1
		AFPvwr_SelY1 = -1
		AFPvwr_SelX2 = -1
		AFPvwr_SelY2 = -1
		Picture4.Refresh()
	End Sub
	
	Public Sub mnuEdit_Find_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEdit_Find.Click
		If AFPvwr_PageDC = 0 Or AFPvwr_FilePageCount < 1 Then Exit Sub
		
		' The Find window opens without blocking this form and keeps the same On Top setting as
		' the main form.
		frmFind.Show()
		frmFind.TopMost = Me.mnuView_OnTop.Checked
		
		frmFind.Combo1.Focus()
	End Sub
	
	Public Sub mnuEdit_FindAgain_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEdit_FindAgain.Click
		Dim StartPage As Integer

		' The search starts one page beyond the current page in the saved direction, so the
		' current page is not searched again.
		If Not AFPvwr_SearchUP Then
			StartPage = AFPvwr_PageNum + 1
		Else
			StartPage = AFPvwr_PageNum - 1
		End If

		AFPvwr_FindText(AFPvwr_SearchText, AFPvwr_SearchMatchCase, StartPage, AFPvwr_SearchUP, False, False)
	End Sub
	
	Public Sub mnuEdit_Preferences_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEdit_Preferences.Click
		Me.TopMost = False
		frmSettings.ShowDialog()
		Me.TopMost = mnuView_OnTop.Checked
	End Sub
	
	Public Sub mnuEdit_SelectAll_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEdit_SelectAll.Click
		Dim ScrWidth As Integer, ScrHeight As Integer, ScrDepth As Integer

		AFPvwr_SelMDownX = 0
		AFPvwr_SelMDownY = 0
		Display_GetInfo(0, 0, ScrWidth, ScrHeight, ScrDepth)
		AFPvwr_SelX1 = 0
		AFPvwr_SelY1 = 0
		' This is the reverse of the copy conversion, from page units back to screen pixels at the
		' current zoom, so the selection covers the whole page. The width gets two extra page
		' units.
		AFPvwr_SelX2 = ((AFPvwr_PageW + 2) * (AFPvwr_CurrZoom / 100)) * (ScrWidth / AFPvwr_PageDPIx)
		AFPvwr_SelY2 = (AFPvwr_PageH * (AFPvwr_CurrZoom / 100)) * (ScrHeight / AFPvwr_PageDPIy)
		Picture4.Refresh()
	End Sub
	
	Public Sub mnuFile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile.Click
		
	End Sub
	
	Public Sub mnuFile_Close_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_Close.Click
		AFPvwr_CloseFile()
	End Sub
End Class
