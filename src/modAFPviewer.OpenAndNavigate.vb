' Opens AFP files and pages for the viewer, and keeps the navigation bar, recent-files menu and
' shared viewer state in step with them. AFPvwr_OpenAFPfile checks and loads a file: it closes the
' previous one through AFPvwr_CloseFile, reads resources and page offsets, records the file's
' modified time, renders the requested page with AFPvwr_OpenPage and then scans the file for its
' page and BNG offsets. AFPvwr_OpenPage renders one page into a memory DC, applies any matching
' overlays and refreshes the navigation bar. If the file's modified time has changed since it was
' opened, AFPvwr_OpenPage reopens the whole file instead. Page numbers are 1-based, while
' AFPvwr_FilePageOffsets is 0-based.
Imports System.IO
Imports Microsoft.VisualBasic.Compatibility

Partial Module modAFPviewer

    ''' <summary>
    ''' Modified date and time captured when the file opens, in the same format AFPvwr_OpenPage
    ''' later builds for comparison; a mismatch makes it reload the file.
    ''' </summary>
    Public AFPvwr_FileDateTime As String
    ''' <summary>
    ''' Re-entry guard: AFPvwr_OpenPage returns at once while this is True, and clears it on every
    ''' path that gets past the guard.
    ''' </summary>
    Public AFPvwr_PageIsLoading As Boolean
    ''' <summary>
    ''' Filled, together with the offsets below, by the full scan in AFPvwr_OpenAFPfile;
    ''' AFPvwr_CloseFile sets the count back to zero.
    ''' </summary>
    Public AFPvwr_FileBNGcount As Integer
    Public AFPvwr_FileBNGoffsets() As Long
    Public AFPvwr_PageName As String
    ''' <summary>
    ''' Recent-file paths, resized in AFPvwr_UpdateMRUmenu to match the number of mnuMRU items.
    ''' </summary>
    Public AFPvwr_MRU() As String
    Public AFPvwr_MRU_Size As Integer
    ''' <summary>
    ''' Number of entries in AFPvwr_PageOverlays that AFPvwr_Overlay_ApplyRules walks.
    ''' </summary>
    Public AFPvwr_PageOverlayCount As Integer
    ''' <summary>
    ''' True only while AFPvwr_OpenAFPfile runs the full page and BNG scan.
    ''' </summary>
    Public AFPvwr_IsCounting As Boolean
    ''' <summary>
    ''' Set to the folder of the first file opened, and only while it is still empty.
    ''' </summary>
    Public AFPvwr_SavePath As String
    ''' <summary>
    ''' Holds a dropped image's path only while frmOverlays is shown for it, and is cleared again
    ''' afterwards.
    ''' </summary>
    Public AFPvwr_Overlay_DragDropFN As String
    ' A file dropped on the window waits here until TimerOLEDrop opens it.
    Public AFPvwr_DropFN As String = ""

    ''' <summary>
    ''' Returns the zero-based index of the page that holds a file offset (the last page starting
    ''' at or before it), or -1 when the offset lies before the first page.
    ''' </summary>
    Public Function AFPvwr_GetPageIndexFromOffset(ByVal afpOffset As Long) As Integer
        Dim i As Integer

        AFPvwr_GetPageIndexFromOffset = -1
        For i = 0 To AFPvwr_FilePageCount - 1
            ' The loop relies on the offsets being in ascending order. With offsets 0, 100 and 250
            ' and an offset of 120, i reaches 1 and then stops at 250, so the result is 1.
            If AFPvwr_FilePageOffsets(i) > afpOffset Then Exit For
            AFPvwr_GetPageIndexFromOffset = i
        Next i
    End Function


    Public Sub AFPvwr_UpdateNavFrame()
        Dim pbI As Short
        Dim sVal As String
        Dim sVal2 As String

        ' With no page shown, all four buttons are switched from black to the 10526880 colour and
        ' disabled, and both text boxes are cleared.
        If AFPvwr_FilePageCount < 1 Or AFPvwr_PageNum < 1 Then
            For pbI = frmMain.navPic.LBound To frmMain.navPic.UBound
                PicBox_ReplaceColor(frmMain.navPic(pbI), System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black), 10526880)
                frmMain.navPic(pbI).Refresh()
                frmMain.navPic(pbI).Enabled = False
            Next
            frmMain.NavTextPgNum.Text = ""
            frmMain.NavTextPGD.Text = ""
            Exit Sub
        End If

        ' Page size in inches is pixels divided by DPI, formatted to one or two decimals; a
        ' trailing ".0" is then removed. For example, 1700/200 gives "8.5" and 2200/200 gives
        ' "11.0", which becomes "11", so the box shows "8.5 x 11 in".
        sVal = VB6.Format(CDbl(AFPvwr_PageW) / CDbl(AFPvwr_PageDPIx), "##0.0#")
        sVal2 = VB6.Format(CDbl(AFPvwr_PageH) / CDbl(AFPvwr_PageDPIy), "##0.0#")
        If Right(sVal, 2) = ".0" Then sVal = Left(sVal, Len(sVal) - 2)
        If Right(sVal2, 2) = ".0" Then sVal2 = Left(sVal2, Len(sVal2) - 2)
        frmMain.NavTextPGD.Text = sVal & " x " & sVal2 & " in"

        frmMain.NavTextPgNum.Text = AFPvwr_PageNum & " of " & AFPvwr_FilePageCount
        ' NavSizeLabel is used to measure text: its text is set first, and then its width is
        ' copied into the box that shows the same text.
        frmMain.NavSizeLabel.Text = "  " & frmMain.NavTextPgNum.Text & "  "
        frmMain.NavTextPgNum.Width = frmMain.NavSizeLabel.Width

        ' The next/last buttons follow the page-number box, and navPic(3) is kept at the same gap
        ' from navPic(2) as navPic(1) has from navPic(0). The horizontal scroll bar then fills the
        ' space up to the vertical scroll bar.
        frmMain.navPic(2).Left = frmMain.NavTextPgNum.Left + frmMain.NavTextPgNum.Width
        frmMain.navPic(3).Left = frmMain.navPic(2).Left + frmMain.navPic(1).Left - frmMain.navPic(0).Left
        frmMain.NavTextPGD.Left = frmMain.navPic(3).Left + frmMain.navPic(3).Width
        frmMain.NavSizeLabel.Text = "x" & frmMain.NavTextPGD.Text & "x"
        frmMain.NavTextPGD.Width = frmMain.NavSizeLabel.Width
        frmMain.NavTextPGD.Width = frmMain.NavSizeLabel.Width

        frmMain.HScroll1.Left = frmMain.NavTextPGD.Right
        frmMain.HScroll1.Width = frmMain.VScroll1.Left - frmMain.HScroll1.Left

        ' navPic(0) and navPic(1) work only past page 1, and navPic(2) and navPic(3) only before
        ' the last page. Each button is recoloured between black and 10526880 so its look matches
        ' its enabled state.
        If AFPvwr_PageNum > 1 Then
            PicBox_ReplaceColor(frmMain.navPic(0), 10526880, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))
            PicBox_ReplaceColor(frmMain.navPic(1), 10526880, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))
            frmMain.navPic(0).Refresh()
            frmMain.navPic(1).Refresh()
            frmMain.navPic(0).Enabled = True
            frmMain.navPic(1).Enabled = True
        Else
            PicBox_ReplaceColor(frmMain.navPic(0), System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black), 10526880)
            PicBox_ReplaceColor(frmMain.navPic(1), System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black), 10526880)
            frmMain.navPic(0).Refresh()
            frmMain.navPic(1).Refresh()
            frmMain.navPic(0).Enabled = False
            frmMain.navPic(1).Enabled = False
        End If

        If AFPvwr_PageNum < AFPvwr_FilePageCount Then
            PicBox_ReplaceColor(frmMain.navPic(2), 10526880, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))
            PicBox_ReplaceColor(frmMain.navPic(3), 10526880, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black))
            frmMain.navPic(2).Refresh()
            frmMain.navPic(3).Refresh()
            frmMain.navPic(2).Enabled = True
            frmMain.navPic(3).Enabled = True
        Else
            PicBox_ReplaceColor(frmMain.navPic(2), System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black), 10526880)
            PicBox_ReplaceColor(frmMain.navPic(3), System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Black), 10526880)
            frmMain.navPic(2).Refresh()
            frmMain.navPic(3).Refresh()
            frmMain.navPic(2).Enabled = False
            frmMain.navPic(3).Enabled = False
        End If
    End Sub

    Public Sub AFPvwr_UpdateMRUmenu()
        Dim I As Integer
        Dim J As Short
        Dim sVal As String
        Dim sTemp As String
        Dim sLast As String

        ' The stored list is first forced to exactly as many slots as the menu has items, growing
        ' or truncating it as needed.
        Form_RestoreMRUList("AFPviewer", AFPvwr_MRU, AFPvwr_MRU_Size)
        If AFPvwr_MRU_Size < frmMain.mnuMRU.UBound() + 1 Then
            AFPvwr_MRU_Size = frmMain.mnuMRU.UBound() + 1
            ReDim Preserve AFPvwr_MRU(AFPvwr_MRU_Size - 1)
        End If
        If AFPvwr_MRU_Size > frmMain.mnuMRU.UBound() + 1 Then
            AFPvwr_MRU_Size = frmMain.mnuMRU.UBound() + 1
            ReDim Preserve AFPvwr_MRU(AFPvwr_MRU_Size - 1)
        End If
        J = 0
        ' Non-empty entries are packed to the front of the menu, so J counts only the items
        ' actually shown. Each caption shows only the file name after the last "\".
        For I = 0 To AFPvwr_MRU_Size - 1
            If AFPvwr_MRU(I) <> "" Then
                sTemp = Mid(AFPvwr_MRU(I), InStrRev(AFPvwr_MRU(I), "\") + 1)
                sVal = Trim(Str(J + 1))
                sLast = Right(sVal, 1)
                ' The last digit of the number gets an "&" before it to make it the access key: 1
                ' becomes "&1", and 10 becomes "1&0".
                Mid(sVal, Len(sVal), 1) = "&"
                sVal = sVal & sLast
                frmMain.mnuMRU(J).Text = sVal & "   " & sTemp
                frmMain.mnuMRU(J).Visible = True
                J = J + 1
            End If
        Next I
        ' When there are no entries, the first item shows "<Empty>"; otherwise every item from J
        ' onward is hidden and blanked.
        If J = 0 Then
            frmMain.mnuMRU(0).Text = ("<Empty>")
            frmMain.mnuMRU(0).Visible = True
            For I = 1 To frmMain.mnuMRU.UBound
                frmMain.mnuMRU(I).Visible = False
                frmMain.mnuMRU(I).Text = ""
            Next I
        Else
            For I = J To frmMain.mnuMRU.UBound
                frmMain.mnuMRU(I).Visible = False
                frmMain.mnuMRU(I).Text = ""
            Next I
        End If
    End Sub

    Public Sub AFPvwr_CloseFile()
        AFPvwr_ClosePage()

        AFPvwr_FileName = ""

        AFPvwr_Thumbnails_Unload()

        ' The overlay DC and the rendered size are released along with the page, so a new file
        ' starts without an overlay.
        hDC_Destroy(AFPvwr_Overlay_hDC)
        AFPvwr_RenderedSize = New Size(0, 0)

        AFPvwr_Overlay_FN = ""

        AFPvwr_PageNum = 0
        AFPvwr_FileName = ""
        AFPvwr_FilePageCount = 0
        AFPvwr_FileBNGcount = 0
        frmMain.HScroll1.Value = frmMain.HScroll1.Minimum
        frmMain.VScroll1.Value = frmMain.VScroll1.Minimum

        frmTLEs.tvwByValue.Nodes.Clear()
        frmTLEs.tvwByPage.Nodes.Clear()
        frmTLEs.ListView1.Items.Clear()
        frmFind.Close()
        frmResourceManager.Close()
        frmFileProps.Close()
        frmTLEs.Close()

        ' The page count is zero by now, so this takes the navigation bar's empty branch and
        ' disables all four buttons.
        AFPvwr_UpdateNavFrame()

        Erase AFPvwr_FilePageOffsets

        frmMain.Text = "AFPviewer"
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Sub AFPvwr_ClosePage()
        ' The DC handle is zeroed after it is destroyed, and AFPvwr_OpenPage reads a zero handle
        ' as a failed render. All four selection corners are set to -1.
        hDC_Destroy(AFPvwr_PageDC)
        AFPvwr_PageDC = 0
        frmMain.Picture4.Visible = False
        AFPvwr_SelX1 = -1
        AFPvwr_SelY1 = -1
        AFPvwr_SelX2 = -1
        AFPvwr_SelY2 = -1
        frmMain.Picture4.Refresh()
        frmMain.HScroll1.Value = frmMain.HScroll1.Minimum
        frmMain.VScroll1.Value = frmMain.VScroll1.Minimum
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Function AFPvwr_OpenPage(ByVal afpFileName As String, ByVal afpPageNum As Integer) As Boolean

        Dim tempBoolean As Boolean
        Dim ResOffset As Long
        Dim tempString As String

        ' On an empty name, or while another page is loading, the function returns its default of
        ' False and changes nothing.
        If afpFileName = "" Then
            Exit Function
        End If

        If AFPvwr_PageIsLoading Then
            Exit Function
        End If
        AFPvwr_PageIsLoading = True

        AFPvwr_PageCurrRotation = 0

        AFPvwr_CurrStatus = ("Loading page...")
        AFPvwr_IsProcessing = True
        System.Windows.Forms.Application.DoEvents()

        AFPvwr_ClosePage()

        ' afpPageNum is 1-based; the offset array is 0-based.
        ResOffset = AFPvwr_FilePageOffsets(afpPageNum - 1)
        System.Windows.Forms.Application.DoEvents()

        ' If the file has changed on disk since it was opened, the parser and converter objects
        ' are recreated and the whole file is reopened. The loading flag is cleared first because
        ' AFPvwr_OpenAFPfile calls back into this function, which would otherwise stop at the
        ' guard. This path returns False.
        If File_GetDateModified(afpFileName) & " " & File_GetTimeModified(afpFileName) <> AFPvwr_FileDateTime Then
            modAFP = Nothing
            modAFP = New clsAFP
            modConvert_AFP2DC = Nothing
            modConvert_AFP2DC = New clsConvert_AFP2DC
            AFPvwr_PageIsLoading = False
            tempBoolean = AFPvwr_OpenAFPfile(afpFileName, afpPageNum, False)
            Exit Function
        End If

        frmMain.Picture4.Left = CInt(VB6.TwipsToPixelsX(60))
        frmMain.Picture4.Top = CInt(VB6.TwipsToPixelsY(60))

        AFPvwr_VerifyPageResources(ResOffset, 1)
        modAFP.AFPread_GetObjectDimensions(afpFileName, ResOffset, _
                         AFPvwr_PageW, AFPvwr_PageH, AFPvwr_PageDPIx, AFPvwr_PageDPIy, _
                         0, 0, _
                         0, AFPvwr_PageName, 0, _
                         AFPvwr_AFPresPath, _
                         -1)

        frmMain.Cursor = System.Windows.Forms.Cursors.WaitCursor

        ' Resource search string passed to the converter: the main resource path, then "; ", then
        ' the sub-paths.
        tempString = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths

        AFPvwr_ScaledPageDPIx = AFPvwr_PageDPIx
        AFPvwr_ScaledPageDPIy = AFPvwr_PageDPIy

        ' Both DPIs are halved together until the scaled pixel area is at most 25,624,000. For
        ' example, an 8.5 x 11 in page at 1440 DPI (12240 x 15840) gives an area of about 193.9
        ' million. At 720 DPI it is about 48.5 million, and at 360 DPI (3060 x 3960) it is
        ' 12,117,600, so rendering uses 360 DPI.
        Do While AFPvwr_PageW * AFPvwr_ScaledPageDPIx / AFPvwr_PageDPIx * (AFPvwr_PageH * AFPvwr_ScaledPageDPIy / AFPvwr_PageDPIy) > 25624000
            AFPvwr_ScaledPageDPIx = AFPvwr_ScaledPageDPIx \ 2
            AFPvwr_ScaledPageDPIy = AFPvwr_ScaledPageDPIy \ 2
        Loop
        If AFPvwr_PageDPIx < AFPvwr_ScaledPageDPIx Then AFPvwr_ScaledPageDPIx = AFPvwr_PageDPIx
        If AFPvwr_PageDPIy < AFPvwr_ScaledPageDPIy Then AFPvwr_ScaledPageDPIy = AFPvwr_PageDPIy

        ' The DC is 16 bits per pixel with a white background, sized at the scaled DPI. Success is
        ' judged by the DC handle, not by the converter's return value.
        AFPvwr_PageDC = hDC_Create(CInt(AFPvwr_PageW * (AFPvwr_ScaledPageDPIx / AFPvwr_PageDPIx)), CInt(AFPvwr_PageH * (AFPvwr_ScaledPageDPIy / AFPvwr_PageDPIy)), 16, RGB(255, 255, 255))
        tempBoolean = modConvert_AFP2DC.Convert_AFPtoDC(afpFileName, _
                                      AFPvwr_PageDC, ResOffset, _
                                      AFPvwr_PageW, AFPvwr_PageH, _
                                      AFPvwr_ScaledPageDPIx, AFPvwr_ScaledPageDPIy, _
                                      0, 0, tempString, clsAFP.AFP_BPG, AFPvwr_SpotColorOverride)

        If AFPvwr_PageDC <> 0 Then
            AFPvwr_OpenPage = True
            ' AFPvwr_PageNum changes only when the render succeeds.
            AFPvwr_PageNum = afpPageNum
        Else
            AFPvwr_OpenPage = False
        End If

        AFPvwr_UpdateNavFrame()
        ' Overlays are drawn after the page has rendered and before the display refreshes.
        AFPvwr_Overlay_ApplyRules(False, -1)
        AFPvwr_UpdatePageDisplay()

        AFPvwr_IsProcessing = False
        frmMain.Cursor = System.Windows.Forms.Cursors.Default

        AFPvwr_UpdateNavFrame()

        AFPvwr_PageIsLoading = False
    End Function

    ''' <summary>
    ''' Returns the index of the last overlay whose rule matches the page, or -1 if none match. When
    ''' testOnly is True, nothing is drawn. A pageNum of -1 means the current page.
    ''' </summary>
    Private Function AFPvwr_Overlay_ApplyRules(Optional ByVal testOnly As Boolean = False, Optional ByVal pageNum As Integer = -1) As Integer
        Dim I As Integer
        Dim newOverlayIndex As Integer = -1

        If pageNum = -1 Then pageNum = AFPvwr_PageNum

        ' Each overlay is tested against one rule in order: odd pages, even pages, then page text.
        ' Every matching overlay is drawn in index order. For example, with overlay 0 on odd pages
        ' and overlay 1 on even pages, page 3 (3 Mod 2 = 1) draws overlay 0 and returns 0.
        For I = 0 To AFPvwr_PageOverlayCount - 1
            If AFPvwr_PageOverlays(I).ovrRule_AllOdd And (pageNum Mod 2 = 1) Then
                If Not testOnly Then AFPvwr_Overlay_Apply2(AFPvwr_PageOverlays(I).ovrDC, AFPvwr_PageOverlays(I).ovrWidth, AFPvwr_PageOverlays(I).ovrHeight, AFPvwr_PageOverlays(I).ovrDPIx, AFPvwr_PageOverlays(I).ovrDPIy, AFPvwr_PageOverlays(I).ovrStretch)
                newOverlayIndex = I
            ElseIf AFPvwr_PageOverlays(I).ovrRule_AllEven And ((pageNum Mod 2 = 0)) Then
                If Not testOnly Then AFPvwr_Overlay_Apply2(AFPvwr_PageOverlays(I).ovrDC, AFPvwr_PageOverlays(I).ovrWidth, AFPvwr_PageOverlays(I).ovrHeight, AFPvwr_PageOverlays(I).ovrDPIx, AFPvwr_PageOverlays(I).ovrDPIy, AFPvwr_PageOverlays(I).ovrStretch)
                newOverlayIndex = I
            ElseIf AFPvwr_PageOverlays(I).ovrRule_PageText <> "" Then
                ' The overlay applies only if its rule text is found on the page being tested.
                If AFPvwr_FindText(AFPvwr_PageOverlays(I).ovrRule_PageText, False, pageNum, False, False, True) Then
                    If Not testOnly Then AFPvwr_Overlay_Apply2(AFPvwr_PageOverlays(I).ovrDC, AFPvwr_PageOverlays(I).ovrWidth, AFPvwr_PageOverlays(I).ovrHeight, AFPvwr_PageOverlays(I).ovrDPIx, AFPvwr_PageOverlays(I).ovrDPIy, AFPvwr_PageOverlays(I).ovrStretch)
                    newOverlayIndex = I
                End If
            End If
        Next I
        Return (newOverlayIndex)
    End Function

    Public Function AFPvwr_OpenAFPfile(ByVal afpFileName As String, ByVal showPageNum As Integer, ByVal fromDragDrop As Boolean) As Boolean
        Dim tempBoolean As Boolean
        Dim tempPos As Integer
        Dim slashPos As Integer
        Dim FileExtCheck As String

        ' Quotes are removed and the name is trimmed, so a quoted path from a command line or a
        ' drop works. An empty result returns False.
        afpFileName = Trim(Replace(afpFileName, """", ""))
        If Len(afpFileName) = 0 Then
            Exit Function
        End If

        If Not File.Exists(afpFileName) Then
            AFPvwr_ShowMsgBox("Unable to open file.  The file does not exist." & vbNewLine & vbNewLine & "'" & afpFileName & "'", MsgBoxStyle.Critical, "File Error")
            Return False
        End If

        Dim tempFileExtension As String

        ' The extension is upper-cased and always starts with a dot; a name without an extension
        ' becomes ".".
        tempFileExtension = UCase(Path.GetExtension(afpFileName))
        If Left(tempFileExtension, 1) <> "." Then tempFileExtension = "." & tempFileExtension

        FileExtCheck = tempFileExtension
        ' A non-AFP file is never opened as a document, so this branch always returns False. A
        ' dropped image is offered to frmOverlays only when a file is already open. TopMost is
        ' turned off while that modal dialog is shown, then restored from the View menu's check
        ' state.
        If modAFP.AFPfile_IsAFPDS(afpFileName) = False Then
            If fromDragDrop Then
                Select Case FileExtCheck
                    Case ".TIF", ".GIF", ".BMP", ".JPG", ".PNG", ".WMF", ".EMF"

                        If AFPvwr_FileName <> "" Then
                            AFPvwr_Overlay_DragDropFN = afpFileName
                            frmMain.TopMost = False
                            frmOverlays.ShowDialog()
                            frmMain.TopMost = frmMain.mnuView_OnTop.Checked
                            AFPvwr_Overlay_DragDropFN = ""
                        Else
                            AFPvwr_ShowMsgBox("Unable to open file.  The file does not appear to be valid AFP." _
                                              & vbNewLine & vbNewLine & "'" & afpFileName & "'", MsgBoxStyle.Critical, "File Error")
                        End If
                    Case Else
                        AFPvwr_ShowMsgBox("Unable to open file.  The file does not appear to be valid AFP." _
                  & vbNewLine & vbNewLine & "'" & afpFileName & "'", MsgBoxStyle.Critical, "File Error")

                End Select
            Else
                AFPvwr_ShowMsgBox("Unable to open file.  The file does not appear to be valid AFP." _
                            & vbNewLine & vbNewLine & "'" & afpFileName & "'", MsgBoxStyle.Critical, "File Error")
            End If
            Return (False)
        End If

        afpFileName = File_GetLongFileName(afpFileName)

        AFPvwr_InitPaths()

        AFPvwr_NoErrReport = False

        ' The previous file is closed only after the new one has passed the checks above, so a
        ' rejected file leaves the current one open.
        AFPvwr_CloseFile()

        AFPvwr_CurrStatus = ("Loading file...")
        AFPvwr_IsProcessing = True
        AFPvwr_UpdateStatus()
        System.Windows.Forms.Application.DoEvents()

        Erase AFPvwr_FileResArray
        AFPvwr_FileResCount = 0
        modAFP.AFPread_GetFileResourceArray(afpFileName, AFPvwr_FileResArray, AFPvwr_FileResCount, -1)

        ' If no pages are found, the file may itself be a single renderable object; its offset
        ' then becomes the only page, and tempPos records where it is.
        tempBoolean = modAFP.AFPfile_GetPageOffsetArray(afpFileName, AFPvwr_FilePageOffsets, AFPvwr_FilePageCount, showPageNum, 1)
        tempPos = -1

        If AFPvwr_FilePageCount < 1 Then
            tempBoolean = modAFP.AFPfile_IsFileRenderableObject(afpFileName, tempPos)
            If tempBoolean = True Then
                ReDim AFPvwr_FilePageOffsets(0)
                AFPvwr_FilePageOffsets(0) = tempPos
                AFPvwr_FilePageCount = 1
            End If
        End If

        If AFPvwr_FilePageCount <= 0 Then
            AFPvwr_IsProcessing = False
            AFPvwr_ShowMsgBox("Unable to open file." & vbNewLine & vbNewLine & "'" & afpFileName & "'", MsgBoxStyle.Critical, "File Error")
            Return (False)
        Else
            ' The page count is held at 1 while the first page opens; when tempPos is -1, the scan
            ' below replaces it and the offsets with the file's full page and BNG lists.
            AFPvwr_FilePageCount = 1
            AFPvwr_FileName = afpFileName
            ' The folder separator is "\" or, where the program runs on Unix, "/".
            slashPos = Math.Max(InStrRev(afpFileName, "\"), InStrRev(afpFileName, "/"))
            If slashPos > 0 Then
                AFPvwr_FileTitle = Mid(afpFileName, slashPos + 1)
            End If
            If InStrRev(AFPvwr_FileTitle, ".") > 1 Then
                AFPvwr_FileTitle = Left(AFPvwr_FileTitle, InStrRev(AFPvwr_FileTitle, ".") - 1)
            Else
                AFPvwr_FileTitle = AFPvwr_FileTitle
            End If
            System.Windows.Forms.Application.DoEvents()
            ' Recorded here so AFPvwr_OpenPage can detect a later change to the file on disk.
            AFPvwr_FileDateTime = File_GetDateModified(AFPvwr_FileName) & " " & File_GetTimeModified(AFPvwr_FileName)

            tempBoolean = AFPvwr_OpenPage(AFPvwr_FileName, showPageNum)

            If tempPos = -1 Then
                AFPvwr_IsCounting = True
                System.Windows.Forms.Application.DoEvents()
                modAFP.AFPfile_GetPageOffsetsAndBNGs(AFPvwr_FileName, AFPvwr_FilePageOffsets, AFPvwr_FilePageCount, AFPvwr_FileBNGoffsets, AFPvwr_FileBNGcount, 0, 1)
                AFPvwr_IsCounting = False
            End If

            AFPvwr_UpdateNavFrame()
            ' The window title uses the file name with its extension. AFPvwr_OpenPath keeps the
            ' folder, including its trailing separator.
            frmMain.Text = Microsoft.VisualBasic.Right(AFPvwr_FileName, Len(AFPvwr_FileName) - slashPos) & "  -  AFPviewer"
            AFPvwr_OpenPath = Microsoft.VisualBasic.Left(afpFileName, slashPos)
            If AFPvwr_SavePath = "" Then AFPvwr_SavePath = AFPvwr_OpenPath
        End If

        AFPvwr_IsProcessing = False

        ' The MRU list is saved and the menu rebuilt only after a successful open, and thumbnails
        ' are reloaded only when that window is showing.
        Form_AddMRUitem(AFPvwr_MRU, AFPvwr_FileName)
        Form_SaveMRUList("AFPviewer", AFPvwr_MRU, AFPvwr_MRU_Size)

        AFPvwr_UpdateNavFrame()
        AFPvwr_UpdateMRUmenu()

        If frmThumbs.Visible = True Then
            AFPvwr_Thumbnails_Load()
        End If

        Return (True)
    End Function

End Module
