' Handles the main form's menu commands, navigation buttons, page-number box, timers and scroll
' bars, and enables menu items to match the viewer's shared state. Most handlers read and update
' shared AFPvwr_* values. A nonzero AFPvwr_PageDC is treated as "a file is open", and
' AFPvwr_FileName and AFPvwr_PageNum give the current file and page. Zoom commands write the
' chosen zoom into Combo1's text and then call AFPvwr_UpdatePageDisplay to redraw. Modal dialogs
' first clear TopMost and afterwards restore it from the mnuView_OnTop check mark. The picture-box
' navigation buttons pass synthesized key presses to frmMain_KeyDown, so they share the keyboard's
' page logic.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Friend Class frmMain
	Inherits System.Windows.Forms.Form
	
	Public Sub mnuFile_CopyTo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_CopyTo.Click
		' With no file open there is nothing to copy, so the command does nothing.
		If AFPvwr_PageDC = 0 Then Exit Sub
		
		Dim SvFN, NewFN, ts As String
		Dim X As Integer
		' X starts as Yes so that, when the target does not exist and no overwrite prompt is
		' shown, the check below lets the copy go ahead.
		X = MsgBoxResult.Yes
		' Takes the base name to suggest in the dialog: for "C:\a\b.afp" InStrRev returns 5 and
		' Mid from 6 gives "b.afp". A name with no backslash gives 0, so Mid starts at 1 and keeps
		' the whole name.
		SvFN = Mid(AFPvwr_FileName, InStrRev(AFPvwr_FileName, "\") + 1)
		NewFN = CmDlgDLL_ShowSave("AFP File               (*.AFP)", "*.AFP", Me, AFPvwr_SavePath, SvFN, True)
		If Len(NewFN) = 0 Then Exit Sub
		' Compare mode 1 is a text comparison, so "C:\X.AFP" and "c:\x.afp" count as the same file
		' and the copy is refused.
		If StrComp(NewFN, AFPvwr_FileName, 1) = 0 Then
            MsgBox("The input file name is equal to the output file name." & vbCrLf & "The file cannot be copied to itself.", 48, "Error")
			Exit Sub
		End If
        ' Style 52 is exclamation (48) plus Yes/No (4). The answer replaces X, so anything other
        ' than Yes cancels.
        If System.IO.File.Exists(NewFN) Then X = MsgBox("A file with that name already exists in the selected folder!" & vbCrLf & vbCrLf & "Click YES to over-write, NO to cancel.", 52, "Overwrite file?")
		If X <> MsgBoxResult.Yes Then Exit Sub
		
		' Remembers the target folder as the starting folder for the next save dialog. The
		' trailing backslash is added only when missing, because a root such as "C:\" already ends
		' with one.
		AFPvwr_SavePath = System.IO.Path.GetDirectoryName(NewFN)
		If VB.Right(AFPvwr_SavePath, 1) <> "\" Then AFPvwr_SavePath = AFPvwr_SavePath & "\"
		
		' Captures the start time as a clock string. The message shows start and end times, not an
		' elapsed count.
		ts = TimeString
		
		File_CopyFile(AFPvwr_FileName, NewFN, False)
		
        MsgBox("Done copying file.  Duration:  " & ts & " - " & TimeString)
		
	End Sub

    ''' <summary>
    ''' The Delete item is disabled whenever no file is open (see mnuFile_DropDownOpening), so this
    ''' handler has no AFPvwr_PageDC check of its own.
    ''' </summary>
    Public Sub mnuFile_Delete_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_Delete.Click

        'Delete the current file
        Dim OldFN As String
        Dim X As Integer
        Dim L_OK As Boolean

        X = MsgBox("Are you sure you want to close and delete '" & AFPvwr_FileName & "'?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Confirm Delete")

        If X = MsgBoxResult.Yes Then
            ' The path is captured before closing, because closing works on the same shared file
            ' state that holds AFPvwr_FileName.
            OldFN = AFPvwr_FileName

            AFPvwr_CloseFile()
            ' Lets pending window messages run after the close and before the file is deleted.
            Application.DoEvents()

            L_OK = File_Delete(OldFN)

            If L_OK Then
                AFPvwr_CloseFile()
            Else
                MsgBox("Failed to delete file '" & OldFN & "'.", MsgBoxStyle.Critical, "Failed to Delete")
            End If
        End If
    End Sub

    Public Sub mnuFile_Exit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_Exit.Click
        Me.Close()
    End Sub

    Public Sub mnuFile_FileAssociation_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_FileAssociation.Click

        ' A drive-letter path has ":" as its second character, as in "C:\Tools"; on Unix a local
        ' path starts with "/". A UNC path such as "\\server\share" fails this test and is refused.
        If Mid(My.Application.Info.DirectoryPath, 2, 1) <> ":" And VB.Left(My.Application.Info.DirectoryPath, 1) <> "/" Then
            MsgBox("Cannot create a file association to a non-local executable." & vbCrLf & vbCrLf & "Install this program locally to enable file association.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        Dim ext, Msg, exepath As String
        Dim style, response As Integer

        ' The default offered is ".AFP". An empty or all-blank answer is treated as a cancel after
        ' trimming.
        ext = AFPvwr_ShowInputBox("Enter a file extension to associate with this program.  The period '.' before the extension is optional.", "Associate File Type", ".AFP")
        ext = Trim(ext)
        If Len(ext) = 0 Then Exit Sub

        ' A leading dot is added only when missing, so "afp" and ".afp" both become ".afp".
        If VB.Left(ext, 1) <> "." Then ext = "." & ext

        Msg = "Are you sure you want to associate " & UCase(ext) & " files with this program?"

        style = MsgBoxStyle.Question + MsgBoxStyle.YesNo
        response = MsgBox(Msg, style, "Confirm File Association")
        If response <> MsgBoxResult.Yes Then Exit Sub

        ' Builds the full executable path: "C:\Tools" becomes "C:\Tools\", then the assembly name
        ' plus ".exe" is appended.
        exepath = My.Application.Info.DirectoryPath
        If VB.Right(exepath, 1) <> "\" Then exepath = exepath & "\"
        exepath = exepath & My.Application.Info.AssemblyName & ".exe"

        Reg_CreateFileAssociation(ext, "AFPDS PrintFile", "AFPviewer", exepath, 0)
    End Sub
	
	Public Sub mnuFile_FileProps_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_FileProps.Click
        ' The dialog needs both an open file and a file name, otherwise it is not shown.
        If AFPvwr_PageDC = 0 Or Len(AFPvwr_FileName) = 0 Then Exit Sub
        ' TopMost is cleared while the modal dialog is up so the main window cannot stay above it.
        ' It is then restored from the On Top menu check, not from its previous value.
        Me.TopMost = False
        frmFileProps.ShowDialog()
        Me.TopMost = mnuView_OnTop.Checked
    End Sub
	
	''' <summary>
	''' Follows the same validation steps as Copy To, then moves the file and points the viewer at
	''' the new path.
	''' </summary>
	Public Sub mnuFile_MoveTo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_MoveTo.Click
		
		If AFPvwr_PageDC = 0 Then Exit Sub
		
        Dim SvFN, NewFN, ts As String
        Dim X As Integer
        X = MsgBoxResult.Yes
        SvFN = Mid(AFPvwr_FileName, InStrRev(AFPvwr_FileName, "\") + 1)
        NewFN = CmDlgDLL_ShowSave("AFP File               (*.AFP)", "*.AFP", Me, AFPvwr_SavePath, SvFN, True)
        If Len(NewFN) = 0 Then Exit Sub
        ' Compare mode 1 makes the check case-insensitive, so a move onto the same path in
        ' different case is refused.
        If StrComp(NewFN, AFPvwr_FileName, 1) = 0 Then
            MsgBox("The input file name is equal to the output file name." & vbCrLf & "The file cannot be moved to itself.", 48, "Error")
            Exit Sub
        End If
        ' Style 52 is an exclamation icon with Yes/No buttons. X stays Yes when no file exists at
        ' the target.
        If System.IO.File.Exists(NewFN) Then X = MsgBox("A file with that name already exists in the selected folder!" & vbCrLf & vbCrLf & "Click YES to over-write, NO to cancel.", 52, "Overwrite file?")
        If X <> MsgBoxResult.Yes Then Exit Sub

        AFPvwr_SavePath = System.IO.Path.GetDirectoryName(NewFN)
        If VB.Right(AFPvwr_SavePath, 1) <> "\" Then AFPvwr_SavePath = AFPvwr_SavePath & "\"

        ts = TimeString

        File_MoveFile(AFPvwr_FileName, NewFN, True)

        MsgBox("Done moving file.  Duration:  " & ts & " - " & TimeString)

        ' AFPvwr_FileName is updated after the move so later commands and page reloads use the
        ' file's new location.
        AFPvwr_FileName = NewFN
		
	End Sub
	
	Public Sub mnuFile_Open_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_Open.Click
		
		'Show dialog to allow user to select a file to open
		Dim DlgFiltersP() As String
		' The two arrays run in parallel: entry i of DlgFiltersP is the label shown and entry i of
		' DlgFiltersN is its wildcard pattern.
		Dim DlgFiltersN(1) As String
		Dim NewFN As String
		
		ReDim DlgFiltersP(1)
		DlgFiltersP(0) = "AFP Files   (*.AFP)"
		DlgFiltersN(0) = "*.afp"
		DlgFiltersP(1) = "All Files   (*.*)"
		DlgFiltersN(1) = "*.*"
		
		NewFN = CmDlgDLL_ShowOpenEx_SingleFile(DlgFiltersP, DlgFiltersN, Me, AFPvwr_OpenPath)
		
		' An empty result means the dialog was cancelled.
		If NewFN = "" Then Exit Sub
		' A newly chosen file always opens at page 1.
		AFPvwr_OpenAFPfile(NewFN, 1, False)
		
	End Sub
	
	Public Sub mnuFile_PageProps_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_PageProps.Click
        ' Uses the same open-file guard and TopMost handling as the file-properties command.
        If AFPvwr_PageDC = 0 Or Len(AFPvwr_FileName) = 0 Then Exit Sub
        Me.TopMost = False
        frmPageProps.ShowDialog()
        Me.TopMost = mnuView_OnTop.Checked
    End Sub

    Public Sub mnuFile_ResManager_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_ResManager.Click
        ' Uses the same guard as the other property dialogs. The menu item is also disabled while
        ' processing or counting is underway.
        If AFPvwr_PageDC = 0 Or Len(AFPvwr_FileName) = 0 Then Exit Sub
        Me.TopMost = False
        frmResourceManager.ShowDialog()
        Me.TopMost = mnuView_OnTop.Checked
    End Sub

	Public Sub mnuHelp_About_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuHelp_About.Click
        Me.TopMost = False
        frmAbout.ShowDialog()
        Me.TopMost = mnuView_OnTop.Checked
    End Sub

    Public Sub mnuMRU_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuMRU.Click
        ' The clicked item's position in the mnuMRU control array selects the matching entry in
        ' AFPvwr_MRU, which then opens at page 1.
        Dim Index As Short = mnuMRU.GetIndex(eventSender)
        AFPvwr_OpenAFPfile(AFPvwr_MRU(Index), 1, False)
    End Sub
	
	Public Sub mnuView_ActualSize_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_ActualSize.Click
		' Unlike the fit commands, this one has no open-file check. It only sets the zoom text and
		' redraws.
		Combo1.Text = "100%"
		AFPvwr_UpdatePageDisplay()
	End Sub
	
	Public Sub mnuView_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView.Click
		
	End Sub
	
	Public Sub mnuView_FitWidth_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_FitWidth.Click
		If AFPvwr_PageDC = 0 Then Exit Sub
		' The fit mode is chosen by its display text in Combo1, which must match the wording the
		' combo uses.
		Combo1.Text = "Fit Width"
		AFPvwr_UpdatePageDisplay()
	End Sub
	
	Public Sub mnuView_FitWindow_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_FitWindow.Click
		If AFPvwr_PageDC = 0 Then Exit Sub
		Combo1.Text = "Fit in Window"
		AFPvwr_UpdatePageDisplay()
	End Sub
	
	Public Sub mnuView_Grid_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_Grid.Click
		
		' Flips the check mark and redraws, so the grid setting takes effect at once.
		If Not mnuView_Grid.Checked Then
			mnuView_Grid.Checked = True
		Else
			mnuView_Grid.Checked = False
		End If
		
		AFPvwr_UpdatePageDisplay()
		
	End Sub
	
	Public Sub mnuView_OnTop_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_OnTop.Click
		
		' The check mark is the single record of the on-top setting. Dialog handlers restore
		' TopMost from it.
		If Not mnuView_OnTop.Checked Then
			mnuView_OnTop.Checked = True
		Else
			mnuView_OnTop.Checked = False
		End If
		
		Me.TopMost = mnuView_OnTop.Checked
		
	End Sub
	
	''' <summary>
	''' There is no Handles clause, so this runs only where an event is attached to it in code.
	''' </summary>
	Public Sub mnuView_Overlay_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		AFPvwr_Overlay_Choose()
	End Sub
	
	Public Sub mnuView_Refresh_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_Refresh.Click
		If AFPvwr_PageDC = 0 Or AFPvwr_FileName = "" Then Exit Sub
		' Reloads the current page from the file on disk, which shows any change made to the file
		' since it was opened.
		AFPvwr_OpenPage(AFPvwr_FileName, AFPvwr_PageNum)
	End Sub
	
	Public Sub mnuView_SSoptions_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_SSoptions.Click
		' AFPvwr_Settings_DefIdx is set before the dialog opens so the value is in place when
		' frmSettings loads.
		AFPvwr_Settings_DefIdx = 3
		Me.TopMost = False
		frmSettings.ShowDialog()
		Me.TopMost = mnuView_OnTop.Checked
	End Sub
	
	Public Sub mnuView_SSstart_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_SSstart.Click
		
		' A checked item means a slide show is running. Clicking again stops the timer and clears
		' the check.
		If mnuView_SSstart.Checked Then
			
			mnuView_SSstart.Checked = False
			TimerSlideShow.Enabled = False
			
		Else
			
			Dim ThisPath As String
			' Starting needs an open file, because the slide show uses that file's folder.
			If AFPvwr_FileName = "" Then Exit Sub
			ThisPath = System.IO.Path.GetDirectoryName(AFPvwr_FileName)
            ' The file list is taken once, at start. Files added later are not seen until the show
            ' is restarted.
            AFPvwr_SS_FileArray = System.IO.Directory.GetFiles(ThisPath, "*.afp")
            AFPvwr_SS_FileCount = AFPvwr_SS_FileArray.Length
			
			' Both counters are reset so the new show starts its page and time counting from zero.
			AFPvwr_SSincPages = 0
			AFPvwr_SSincSeconds = 0
			mnuView_SSstart.Checked = True
			TimerSlideShow.Enabled = True
			
		End If
		
	End Sub
	
	Public Sub mnuView_ZoomIn_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_ZoomIn.Click
		
		If AFPvwr_PageDC = 0 Then Exit Sub
		
		Dim Num As Single
		' Steps to the next zoom level up from the current one. The result is written as, for
		' example, "150%" and then applied by the redraw.
		Num = AFPvwr_GetNextZoom(AFPvwr_CurrZoom, True)
		Combo1.Text = Num & "%"
		
		AFPvwr_UpdatePageDisplay()
		
	End Sub
	
	Public Sub mnuView_ZoomOut_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_ZoomOut.Click
		
		If AFPvwr_PageDC = 0 Then Exit Sub
		
		Dim Num As Single
		' Steps to the next level down from the current zoom, written into Combo1 the same way as
		' Zoom In.
		Num = AFPvwr_GetNextZoom(AFPvwr_CurrZoom, False)
		Combo1.Text = Num & "%"
		
		AFPvwr_UpdatePageDisplay()
		
	End Sub
	
	Public Sub mnuView_ZoomTo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuView_ZoomTo.Click
		
		'Set the zoom level
		Dim UrInput As String
		
		If AFPvwr_PageDC = 0 Then Exit Sub
		
		Me.TopMost = False
        UrInput = AFPvwr_ShowInputBox("Magnification Factor (1 - 32,767):", "Set Zoom", "100")
        ' A "%" typed by the user is removed, so "150%" and "150" give the same value.
        UrInput = Replace(UrInput, "%", "")
        Me.TopMost = mnuView_OnTop.Checked

        ' Val returns 0 for non-numeric text such as "abc", so that input and zero or negative
        ' values end the command. The 32,767 upper limit in the prompt is not checked here.
        If Val(UrInput) <= 0 Then Exit Sub

        ' Val also keeps fractions: "2.5" becomes "2.5%".
        Combo1.Text = Val(UrInput) & "%"

        AFPvwr_UpdatePageDisplay()
    End Sub

    Private Sub navPic_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles navPic.MouseDown
        ' Integer division turns the mouse-button flags into 1 for left (&H100000), 2 for right
        ' and 4 for middle. The modifier flags are scaled the same way, giving Shift 1, Control 2
        ' and Alt 4.
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        ' Coordinates are converted from pixels to twips, so bounds tests must compare them
        ' against widths converted the same way.
        Dim X As Single = VB6.PixelsToTwipsX(eventArgs.X)
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)
        Dim Index As Short = navPic.GetIndex(eventSender)
        Dim SizeNow As System.Drawing.Size
        SizeNow = navPic(Index).Size
        navPic(Index).MaximumSize = SizeNow
        If Button = 1 Then
            ' On a left press, the button is raised above nearby controls and given a sunken 3D
            ' border to look pressed.
            navPic(Index).BringToFront()
            navPic(Index).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        End If
    End Sub

    Private Sub navPic_MouseMove(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles navPic.MouseMove
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = VB6.PixelsToTwipsX(eventArgs.X)
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)
        Dim Index As Short = navPic.GetIndex(eventSender)
        ' While the left button is held, the pressed border is shown only while the pointer is
        ' inside the button. With 20 pixels at 15 twips per pixel, X must lie strictly between 0
        ' and 300.
        If Button = 1 Then
            If X > 0 And X < VB6.PixelsToTwipsX(navPic(Index).Width) And Y > 0 And Y < VB6.PixelsToTwipsY(navPic(Index).Height) Then
                navPic(Index).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            Else
                navPic(Index).BorderStyle = System.Windows.Forms.BorderStyle.None
            End If
        End If

    End Sub
    Private Sub navPic_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles navPic.MouseUp
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = VB6.PixelsToTwipsX(eventArgs.X)
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)
        Dim Index As Short = navPic.GetIndex(eventSender)
        ' The border is cleared on every release, including releases outside the button.
        navPic(Index).BorderStyle = System.Windows.Forms.BorderStyle.None
        If Button = 1 Then
            If X > 0 And X < VB6.PixelsToTwipsX(navPic(Index).Width) And Y > 0 And Y < VB6.PixelsToTwipsY(navPic(Index).Height) Then
                ' A release inside the button acts as a key press. Button 0 is Home (first page),
                ' 1 is PageUp (Prior), 2 is PageDown (Next) and 3 is End (last page).
                Select Case Index
                    Case 0
                        frmMain_KeyDown(Me, New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Home))
                    Case 1
                        frmMain_KeyDown(Me, New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Prior))
                    Case 2
                        frmMain_KeyDown(Me, New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.Next))
                    Case 3
                        frmMain_KeyDown(Me, New System.Windows.Forms.KeyEventArgs(System.Windows.Forms.Keys.End))
                End Select
            End If
        End If
    End Sub
    Private Sub NavTextPgNum_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles NavTextPgNum.Enter
        ' Form-level key preview is turned off while the page-number box has focus, so typed
        ' digits and Enter reach the box and not the form's own key handler. Leave turns it back
        ' on.
        Me.KeyPreview = False
    End Sub
    Private Sub NavTextPgNum_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles NavTextPgNum.KeyDown

        ' Key combinations with Shift, Alt or Control are ignored here.
        If e.Shift Or e.Alt Or e.Control Then Exit Sub

        ' Page changes happen only when they stay within pages 1 to AFPvwr_FilePageCount.
        If e.KeyCode = Keys.PageDown And AFPvwr_PageNum < AFPvwr_FilePageCount Then
            AFPvwr_OpenPage(AFPvwr_FileName, AFPvwr_PageNum + 1)
        ElseIf e.KeyCode = Keys.PageUp And AFPvwr_PageNum > 1 Then
            AFPvwr_OpenPage(AFPvwr_FileName, AFPvwr_PageNum - 1)
        ElseIf e.KeyCode = Keys.End And AFPvwr_PageNum <> AFPvwr_FilePageCount Then
            AFPvwr_OpenPage(AFPvwr_FileName, AFPvwr_FilePageCount)
        ElseIf e.KeyCode = Keys.Home And AFPvwr_PageNum <> 1 Then
            AFPvwr_OpenPage(AFPvwr_FileName, 1)
        ElseIf e.KeyCode = Keys.Down Then
            ' Maximum - LargeChange + 1 is the highest value a user can scroll to. With Maximum
            ' 1000, LargeChange 100 and Value 850, the step would reach 950, which is not below
            ' 901, so the value is set to 901.
            If VScroll1.Value + VScroll1.LargeChange < VScroll1.Maximum - VScroll1.LargeChange + 1 Then
                VScroll1.Value = VScroll1.Value + VScroll1.LargeChange
            Else
                VScroll1.Value = VScroll1.Maximum - VScroll1.LargeChange + 1
            End If
            ' Setting Value in code does not trigger the page redraw, so the change routine is
            ' called directly.
            VScroll1_Change(0)
        ElseIf e.KeyCode = Keys.Up Then
            ' Scrolling up is clamped at Minimum, so the value never goes below the start.
            If VScroll1.Value - VScroll1.LargeChange > VScroll1.Minimum Then
                VScroll1.Value = VScroll1.Value - VScroll1.LargeChange
            Else
                VScroll1.Value = VScroll1.Minimum
            End If
            VScroll1_Change(0)
        End If
    End Sub
    Private Sub NavTextPgNum_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles NavTextPgNum.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        Dim ts, UrInput As String
        Dim SpPos, HardPgNum As Integer
		
		'Only process carriage returns
		If KeyAscii <> 13 Then GoTo EventExitSub
		
		' With no file open, the box is cleared and the Enter is swallowed.
		If AFPvwr_FileName = "" Then
			NavTextPgNum.Text = ""
			KeyAscii = 0
			GoTo EventExitSub
		End If
		
		' Only the text before the first space is used, so "12 of 40" gives "12". With no space,
		' the whole text is used.
		SpPos = InStr(NavTextPgNum.Text, " ")
		If SpPos < 1 Then SpPos = Len(NavTextPgNum.Text) + 1
		
		UrInput = VB.Left(NavTextPgNum.Text, SpPos - 1)
		HardPgNum = Val(UrInput)
		' Val gives 0 for text that is not a number, so such input fails the range check and gets
		' the message.
		If HardPgNum < 1 Or HardPgNum > AFPvwr_FilePageCount Then
			ts = "There is no page numbered '" & Trim(NavTextPgNum.Text) & "' in this document."
            MsgBox(ts, 32, "AFPviewer")
		Else
			AFPvwr_OpenPage(AFPvwr_FileName, HardPgNum)
		End If
		
		' Setting KeyAscii to 0 marks the Enter as handled, so the text box does not also act on
		' it.
		KeyAscii = 0
		
		'exit the navigational logic
EventExitSub: 
        ' Every path ends here. A zero code sets Handled so the key is discarded.
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
	End Sub
	
	Private Sub NavTextPgNum_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles NavTextPgNum.Leave
		Me.KeyPreview = True
	End Sub
	
	Private Sub TimerOLEDrop_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerOLEDrop.Tick
		' The pending name is cleared before the file opens, so a later tick cannot open the same
		' dropped file again.
		If AFPvwr_DropFN <> "" Then
			Dim NewFN As String
			NewFN = AFPvwr_DropFN
			AFPvwr_DropFN = ""
			AFPvwr_OpenAFPfile(NewFN, 1, True)
		End If
	End Sub
	
	Private Sub TimerProc_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerProc.Tick
		AFPvwr_UpdateStatus()
	End Sub
	
	Private Sub TimerSlideShow_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerSlideShow.Tick
		AFPvwr_SlideShow_DoTick()
	End Sub
	
    ''' <summary>
    ''' The page is redrawn only when a file is open. The argument does not take part in the redraw.
    ''' </summary>
    Private Sub VScroll1_Change(ByVal newScrollValue As Integer)
        If AFPvwr_PageDC = 0 Then
            newScrollValue = VScroll1.Minimum
        Else
            AFPvwr_UpdatePageDisplay()
        End If
	End Sub
	
    Private Sub HScroll1_Scroll(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ScrollEventArgs) Handles HScroll1.Scroll
        ' Each scroll event routes to the change routine with 0, whatever the scroll position.
        HScroll1_Change(0)
    End Sub
	Private Sub VScroll1_Scroll(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ScrollEventArgs) Handles VScroll1.Scroll
        VScroll1_Change(0)
    End Sub
	
    Private Sub mnuFile_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFile.DropDownOpening
        Dim FileOpen, NotProc As Boolean
        ' Menu items are enabled each time the menu opens, so they always reflect the current
        ' state.
        FileOpen = Not (AFPvwr_PageDC = 0)
        NotProc = Not AFPvwr_IsProcessing
        ' NotProc is true only when neither processing nor counting is underway. The Resource
        ' Manager item needs that as well as an open file.
        If NotProc Then NotProc = Not AFPvwr_IsCounting
        mnuFile_Close.Enabled = FileOpen
        mnuFile_Print.Enabled = FileOpen
        mnuFile_CopyTo.Enabled = FileOpen
        mnuFile_MoveTo.Enabled = FileOpen
        mnuFile_Delete.Enabled = FileOpen
        mnuFile_FileProps.Enabled = FileOpen
        mnuFile_PageProps.Enabled = FileOpen
        TLEManagerToolStripMenuItem.Enabled = FileOpen
        mnuFile_ResManager.Enabled = FileOpen And NotProc
        ThumbnailsMenuItem.Enabled = FileOpen
    End Sub

    Private Sub mnuEdit_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEdit.DropDownOpening
        Dim IsSelection As Boolean = False
        ' VB's And binds tighter than Or, so a selection exists when either corner has both
        ' coordinates at 0 or above. Picture4_MouseDown sets all four to -1 to clear the
        ' selection.
        If AFPvwr_SelX1 >= 0 And AFPvwr_SelY1 >= 0 Or AFPvwr_SelX2 >= 0 And AFPvwr_SelY2 >= 0 Then IsSelection = True
        Dim FileOpen As Boolean
        FileOpen = Not (AFPvwr_PageDC = 0)

        mnuEdit_SelectAll.Enabled = FileOpen
        mnuEdit_DeselectAll.Enabled = FileOpen And IsSelection
        mnuEdit_CopyText.Enabled = FileOpen And IsSelection
        mnuEdit_CopyImage.Enabled = FileOpen And IsSelection
        mnuEdit_Find.Enabled = FileOpen
        ' Find Again needs text left over from an earlier search.
        mnuEdit_FindAgain.Enabled = FileOpen And Not (Len(AFPvwr_SearchText) = 0)
    End Sub

    Private Sub mnuDocument_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDocument.DropDownOpening
        Dim FileOpen, CanPrev, CanNext As Boolean
        FileOpen = Not (AFPvwr_PageDC = 0)
        ' On page 1 of 5, First and Previous are disabled and Next and Last are enabled. On a
        ' one-page file, all four are disabled.
        CanPrev = AFPvwr_PageNum > 1
        CanNext = AFPvwr_PageNum < AFPvwr_FilePageCount
        mnuDocument_FirstPage.Enabled = FileOpen And CanPrev
        mnuDocument_PrevPage.Enabled = FileOpen And CanPrev
        mnuDocument_NextPage.Enabled = FileOpen And CanNext
        mnuDocument_LastPage.Enabled = FileOpen And CanNext
        mnuDocument_GoPage.Enabled = FileOpen
        mnuDocument_GoOffset.Enabled = FileOpen
        mnuDocument_ExtractPages.Enabled = FileOpen

    End Sub

    Private Sub mnuView_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView.DropDownOpening
        Dim FileOpen As Boolean = False
        FileOpen = Not (AFPvwr_PageDC = 0)

        mnuView_Rotate.Enabled = FileOpen

        mnuView_ZoomIn.Enabled = FileOpen
        mnuView_ZoomOut.Enabled = FileOpen
        mnuView_ZoomTo.Enabled = FileOpen

        mnuView_Refresh.Enabled = FileOpen

        mnuView_SpotColor.Enabled = FileOpen
        mnuView_ManageOvrs.Enabled = FileOpen

        mnuView_FitWindow.Enabled = FileOpen
        mnuView_ActualSize.Enabled = FileOpen
        mnuView_FitWidth.Enabled = FileOpen

        ' -1 marks an override that has not been set yet. It is replaced with brown's ARGB value
        ' the first time this menu opens.
        If AFPvwr_SpotColorOverride = -1 Then AFPvwr_SpotColorOverride = System.Drawing.Color.Brown.ToArgb

        Dim UColor As System.Drawing.Color = System.Drawing.Color.FromArgb(AFPvwr_SpotColorOverride)
        ' The swatch color is rebuilt with alpha forced to 255 so the menu item's background is
        ' always opaque, whatever alpha the stored value has.
        mnuView_SpotColor_Brown.BackColor = System.Drawing.Color.FromArgb(255, UColor.R, UColor.G, UColor.B)
    End Sub

    Private Sub mnuHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelp.Click

    End Sub

    Private Sub Picture4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Picture4.Click

    End Sub


    Private Sub Picture4_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Picture4.MouseDown

        ' A left press clears any selection by setting all four corners to -1, then refreshes to
        ' erase it. It records the press point in pixels, not twips, as the anchor for a new
        ' selection.
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            AFPvwr_SelX1 = -1
            AFPvwr_SelY1 = -1
            AFPvwr_SelX2 = -1
            AFPvwr_SelY2 = -1
            Picture4.Refresh()
            AFPvwr_SelMDownX = e.X
            AFPvwr_SelMDownY = e.Y
        End If
    End Sub
End Class
