' Drives the main viewer form's page interaction: rubber-band selection and pointer readout over
' the rendered page, copying the selection to the clipboard, page setup and printing, rotation,
' and the brown spot-color override. The selection corners AFPvwr_SelX1..AFPvwr_SelY2 are shared
' state in Picture4 pixels. The mouse-move handler writes them, the Paint handler draws them, and
' the copy command maps them into page-bitmap coordinates using zoom, page resolution and scroll
' position before copying from AFPvwr_PageDC. Rotation re-renders through
' AFPvwr_UpdatePageDisplay, and spot-color changes reload the current page through
' AFPvwr_OpenPage.
Option Strict Off
Option Explicit On

Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub Picture4_MouseMove(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Picture4.MouseMove
        ' A left-button drag updates the selection only after a mouse-down has set
        ' AFPvwr_SelMDownX (-1 means no drag started) and a page device context exists.
        If eventArgs.Button = System.Windows.Forms.MouseButtons.Left AndAlso AFPvwr_SelMDownX <> -1 And AFPvwr_PageDC <> 0 Then
            ' Corners are ordered so X1 <= X2 and Y1 <= Y2 whatever the drag direction, which
            ' keeps the rectangle width and height in Picture4_Paint non-negative.
            If AFPvwr_SelMDownX < eventArgs.X Then
                AFPvwr_SelX1 = AFPvwr_SelMDownX
                AFPvwr_SelX2 = eventArgs.X

            Else
                AFPvwr_SelX1 = eventArgs.X
                AFPvwr_SelX2 = AFPvwr_SelMDownX

            End If

            If AFPvwr_SelMDownY < eventArgs.Y Then
                AFPvwr_SelY1 = AFPvwr_SelMDownY
                AFPvwr_SelY2 = eventArgs.Y

            Else
                AFPvwr_SelY1 = eventArgs.Y
                AFPvwr_SelY2 = AFPvwr_SelMDownY

            End If
            ' Forces Picture4_Paint to redraw the selection box at its new size.
            Picture4.Refresh()
        End If

        ' Everything below runs on every move, not just drags, to keep the position readout
        ' current.
        If AFPvwr_PageDC = 0 Or AFPvwr_FilePageCount < 1 Then Exit Sub
        Dim SelX1, SelX2, SelY1, SelY2 As Integer

        SelX1 = eventArgs.X
        SelX2 = eventArgs.X
        SelY1 = eventArgs.Y
        SelY2 = eventArgs.Y
        ' Clamps the pointer into the control, since a captured mouse can report coordinates
        ' outside it; a value exactly equal to Width or Height is left unchanged.
        If SelX1 < 0 Then SelX1 = 0
        If SelY1 < 0 Then SelY1 = 0
        If SelX2 < 0 Then SelX2 = 0
        If SelY2 < 0 Then SelY2 = 0
        If SelX1 > Picture4.Width Then SelX1 = Picture4.Width - 1
        If SelX2 > Picture4.Width Then SelX2 = Picture4.Width - 1
        If SelY1 > Picture4.Height Then SelY1 = Picture4.Height - 1
        If SelY2 > Picture4.Height Then SelY2 = Picture4.Height - 1

        Dim Zoom As Double
        Dim DpiX, DpiY, W, H, BitsPP, Pal As Integer
        Display_GetInfo(DpiX, DpiY, W, H, BitsPP)
        Zoom = AFPvwr_CurrZoom

        ' Maps control pixels to page pixels by undoing the zoom percentage and rescaling by page
        ' DPI over the W returned by Display_GetInfo. Example: X=200, Zoom=100, PageDPIx=240, W=96
        ' gives 200*100/100*240/96 = 500.
        SelX1 = SelX1 * 100 / Zoom * AFPvwr_PageDPIx / W
        SelX2 = SelX2 * 100 / Zoom * AFPvwr_PageDPIx / W
        SelY1 = SelY1 * 100 / Zoom * AFPvwr_PageDPIy / H
        SelY2 = SelY2 * 100 / Zoom * AFPvwr_PageDPIy / H

        Dim vP, hP As Double
        ' Value / (Maximum - LargeChange + 1) is the scroll fraction, from 0 at the top to 1 at
        ' the largest value a user can reach.
        vP = VScroll1.Value / (VScroll1.Maximum - VScroll1.LargeChange + 1)
        hP = HScroll1.Value / (HScroll1.Maximum - HScroll1.LargeChange + 1)

        Dim VAdjust, HAdjust As Integer

        HAdjust = 0
        VAdjust = 0
        ' The page size minus the visible span in page pixels is the scrollable distance;
        ' multiplying it by the fraction gives the page offset of the view's top-left corner. It
        ' goes negative when the whole page fits, so it is clamped to 0 below.
        VAdjust = (AFPvwr_PageH - (Picture4.Height / H * AFPvwr_PageDPIy * 100 / Zoom)) * vP
        HAdjust = (AFPvwr_PageW - (Picture4.Width / W * AFPvwr_PageDPIx * 100 / Zoom)) * hP
        If HAdjust < 0 Then HAdjust = 0
        If VAdjust < 0 Then VAdjust = 0

        SelX1 = SelX1 + HAdjust
        SelY1 = SelY1 + VAdjust
        ' Dividing by the page DPI turns page pixels into inches. For example, 480 at 240 DPI
        ' shows "2.0", since the format keeps one or two decimals.
        Dim dX As Double = SelX1 / AFPvwr_PageDPIx
        Dim dY As Double = SelY1 / AFPvwr_PageDPIy

        LabelMousePos.Text = "XY =  " & Format(dX, "#0.0#") & ", " & Format(dY, "#0.0#")
    End Sub
    ''' <summary>
    ''' Only the first dropped file is stored in AFPvwr_DropFN; any others in the drop are ignored
    ''' here.
    ''' </summary>
    Private Sub Frame1_DragDrop(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.DragEventArgs) Handles Frame1.DragDrop
        Dim vArray(0) As String
        Dim TotFiles As Integer

        vArray = eventArgs.Data.GetData(DataFormats.FileDrop)


        'Determine total dropped file count
        TotFiles = vArray.Length

        ' Remember dropped file...
        AFPvwr_DropFN = vArray(0)

    End Sub
    Private Sub Frame1_DragEnter(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.DragEventArgs) Handles Frame1.DragEnter
        'Is this file format supported?
        If eventArgs.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Accepting a Copy effect only for file-drop data is what lets Frame1_DragDrop fire;
            ' any other data is refused.
            eventArgs.Effect = DragDropEffects.Copy
        Else
            eventArgs.Effect = DragDropEffects.None
        End If
    End Sub
    Private Sub mnuFile_Print_PageSetup_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_Print_PageSetup.Click
        Dim Res As String
        Dim Res2 As Boolean
        Dim Msg As String
        Dim PrinterName As String
        Dim PortName As String
        Dim DMDump() As Byte = New [Byte](0) {}
        Dim ResCmdCtr As Short
        PrinterName = ""
        Msg = ""
        PortName = ""
        ' With no stored DPI, the margins are passed as 1 rather than divided by a DPI below 1,
        ' which would divide by zero.
        If AFPvwr_Print_PageDPI < 1 Then
            Res2 = PrnDlg_ShowPageSetup(Handle.ToInt32, AFPvwr_Print_DefPrinter, PrinterName, PortName, AFPvwr_Print_PageWidth, AFPvwr_Print_PageHeight, AFPvwr_Print_PageDPI, DMDump, AFPvwr_Print_PageMarginTop, AFPvwr_Print_PageMarginLeft, AFPvwr_Print_PageMarginBottom, AFPvwr_Print_PageMarginRight, 0, 0, 0, 0, False, False, False, False, AFPvwr_Print_DefPrinter, 1, 1, 1, 1)
        Else
            ' Stored margins are divided by the stored DPI before being passed. For example, a top
            ' margin of 300 at 300 DPI passes 1.
            Res2 = PrnDlg_ShowPageSetup(Handle.ToInt32, AFPvwr_Print_DefPrinter, PrinterName, PortName, AFPvwr_Print_PageWidth, AFPvwr_Print_PageHeight, AFPvwr_Print_PageDPI, DMDump, AFPvwr_Print_PageMarginTop, AFPvwr_Print_PageMarginLeft, AFPvwr_Print_PageMarginBottom, AFPvwr_Print_PageMarginRight, 0, 0, 0, 0, False, False, False, False, AFPvwr_Print_DefPrinter, AFPvwr_Print_PageMarginTop / AFPvwr_Print_PageDPI, AFPvwr_Print_PageMarginLeft / AFPvwr_Print_PageDPI, AFPvwr_Print_PageMarginRight / AFPvwr_Print_PageDPI, AFPvwr_Print_PageMarginBottom / AFPvwr_Print_PageDPI)
        End If
        If Res2 = False Then Exit Sub
    End Sub
    Private Sub mnuFile_Print_Print_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFile_Print_Print.Click
        AFPvwr_PrintPages()
    End Sub
    Private Sub Frame1_MouseMove(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Frame1.MouseMove
    End Sub
    Private Sub Frame1_Paint(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles Frame1.Paint
    End Sub
    Private Sub mnuDocument_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuDocument.Click
    End Sub
    Private Sub _mnuMRU_0_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _mnuMRU_0.Click
    End Sub
    Private Sub frmMain_ResizeEnd(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.ResizeEnd
        Dim sz As Size = Picture4.Size
        ' Re-renders only when the picture box has grown beyond the last rendered size in either
        ' direction; shrinking reuses the existing render.
        If sz.Width > AFPvwr_RenderedSize.Width Or Picture4.Size.Height > AFPvwr_RenderedSize.Height Then AFPvwr_UpdatePageDisplay()
    End Sub
    Private Sub frmMain_StyleChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.StyleChanged
    End Sub
    Private Sub MainMenu1_ItemClicked(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles MainMenu1.ItemClicked
    End Sub
    Private Sub mnuEdit_CopyImage_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEdit_CopyImage.Click
        Dim ClipBoardOK As Boolean
        If AFPvwr_PageDC = 0 Or AFPvwr_FilePageCount < 1 Then Exit Sub
        Dim SelX1, SelX2, SelY1, SelY2, W, H As Integer
        Dim Img As Bitmap

        ' With no selection (all -1), the corners clamp to 0 and a one-pixel image is copied from
        ' the view origin.
        SelX1 = AFPvwr_SelX1
        SelX2 = AFPvwr_SelX2
        SelY1 = AFPvwr_SelY1
        SelY2 = AFPvwr_SelY2
        If SelX1 < 0 Then SelX1 = 0
        If SelY1 < 0 Then SelY1 = 0
        If SelX2 < 0 Then SelX2 = 0
        If SelY2 < 0 Then SelY2 = 0
        If SelX1 > Picture4.Width Then SelX1 = Picture4.Width - 1
        If SelX2 > Picture4.Width Then SelX2 = Picture4.Width - 1
        If SelY1 > Picture4.Height Then SelY1 = Picture4.Height - 1
        If SelY2 > Picture4.Height Then SelY2 = Picture4.Height - 1

        Dim Zoom As Double
        Dim DpiX, DpiY, BitsPP, Pal As Integer
        Display_GetInfo(DpiX, DpiY, W, H, BitsPP)
        Zoom = AFPvwr_CurrZoom

        ' Same mapping as the pointer readout, but into the scaled page bitmap's resolution
        ' (AFPvwr_ScaledPageDPIx/y), because the copy reads from AFPvwr_PageDC.
        SelX1 = SelX1 * 100 / Zoom * AFPvwr_ScaledPageDPIx / W
        SelX2 = SelX2 * 100 / Zoom * AFPvwr_ScaledPageDPIx / W
        SelY1 = SelY1 * 100 / Zoom * AFPvwr_ScaledPageDPIy / H
        SelY2 = SelY2 * 100 / Zoom * AFPvwr_ScaledPageDPIy / H

        Dim vP, hP As Double
        vP = VScroll1.Value / (VScroll1.Maximum - VScroll1.LargeChange + 1)
        hP = HScroll1.Value / (HScroll1.Maximum - HScroll1.LargeChange + 1)

        Dim VAdjust, HAdjust As Integer

        HAdjust = 0
        VAdjust = 0
        ' The page size is first converted from page DPI to scaled DPI, so the scroll offset is
        ' measured in the same pixels as the corners above.
        VAdjust = (AFPvwr_PageH * AFPvwr_ScaledPageDPIy / AFPvwr_PageDPIy - (Picture4.Height / H * AFPvwr_ScaledPageDPIy * 100 / Zoom)) * vP
        HAdjust = (AFPvwr_PageW * AFPvwr_ScaledPageDPIx / AFPvwr_PageDPIx - (Picture4.Width / W * AFPvwr_ScaledPageDPIx * 100 / Zoom)) * hP
        If HAdjust < 0 Then HAdjust = 0
        If VAdjust < 0 Then VAdjust = 0

        SelX1 = SelX1 + HAdjust
        SelX2 = SelX2 + HAdjust
        SelY1 = SelY1 + VAdjust
        SelY2 = SelY2 + VAdjust

        ' The +1 makes the bitmap inclusive of both corners; for example, corners 10 and 19 give a
        ' width of 10.
        Img = New Bitmap(SelX2 - SelX1 + 1, SelY2 - SelY1 + 1)
        ' Tags the bitmap with the scaled resolution so pasted images keep the page's physical
        ' size.
        Img.SetResolution(AFPvwr_ScaledPageDPIx, AFPvwr_ScaledPageDPIy)

        Dim g As Graphics = Graphics.FromImage(Img)
        Dim bmphDC As Integer = GetHdcOfImage(Img)

        ' A white fill means any part the section copy does not cover comes out white rather than
        ' transparent.
        hDC_Clear(bmphDC, RGB(255, 255, 255))
        hDC_CopySection(AFPvwr_PageDC, bmphDC, SelX1, SelY1, SelX2, SelY2, 0, 0, 100, 100, False)

        ' The device context is released before the bitmap reaches the clipboard, pairing with
        ' GetHdcOfImage above.
        ReleaseHdcOfImage(Img, bmphDC)
        Try
            Clipboard.SetImage(Img)
        Catch ex As Exception
            ' A busy clipboard is reported by the guarded clear and set below.
        End Try

        ' Despite its name, True here means the clear failed; it suppresses the second error box
        ' so the user sees only one message.
        ClipBoardOK = False
        Try
            Clipboard.Clear()
        Catch ex As Exception
            MsgBox("Unable to clear ClipBoard.", MsgBoxStyle.Critical, "Error Copying")
            ClipBoardOK = True
        End Try

        If Not (Img Is Nothing) Then
            Try
                Clipboard.SetImage(Img)
            Catch ex As Exception
                If ClipBoardOK = False Then MsgBox("Unable to set ClipBoard image.", MsgBoxStyle.Critical, "Error Copying")
            End Try
        End If
        ' Img stays undisposed: the clipboard holds the bitmap itself until it is pasted.
        g.Dispose()
    End Sub
    Private Sub Picture4_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Picture4.Resize
    End Sub
    Private Sub Picture4_Paint(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs) Handles Picture4.Paint
        ' Draws the selection box over the page image; -1 corners mean no selection.
        If AFPvwr_SelX1 < 0 Or AFPvwr_SelY1 < 0 Or AFPvwr_SelX2 < 0 Or AFPvwr_SelY2 < 0 Then Exit Sub
        ' Width and height stay non-negative because the mouse-move handler keeps X1 <= X2 and Y1
        ' <= Y2.
        eventArgs.Graphics.DrawRectangle(AFPvwr_SelPen, AFPvwr_SelX1, AFPvwr_SelY1, AFPvwr_SelX2 - AFPvwr_SelX1, AFPvwr_SelY2 - AFPvwr_SelY1)
    End Sub
    Private Sub frmMain_MouseWheel(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel

        ' Each wheel event becomes one Up or Down key press through frmMain_KeyDown, so wheel
        ' scrolling follows the keyboard rules. The size of Delta is ignored, and a Delta of 0
        ' counts as Down.
        Dim Down As New KeyEventArgs(Keys.Down)
        Dim Up As New KeyEventArgs(Keys.Up)
        If eventArgs.Delta > 0 Then
            frmMain_KeyDown(Me, Up)
        Else
            frmMain_KeyDown(Me, Down)
        End If
        Up = Nothing
        Down = Nothing
    End Sub
    Private Sub NavSizeLabel_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

    End Sub
    Private Sub NavTextPgNum_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles NavTextPgNum.TextChanged
    End Sub
    Private Sub _navPic_2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles _navPic_2.Click


    End Sub

    Private Sub TLEManagerToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TLEManagerToolStripMenuItem.Click
        frmTLEs.Show()
    End Sub

    Private Sub LabelMousePos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LabelMousePos.Click

    End Sub

    Private Sub mnuView_Rotate_CW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView_Rotate_CW.Click
        ' The page is rotated first and then redrawn; the menu handlers pass +90, -90 and 180 to
        ' the same rotation routine.
        AFPvwr_RotatePage(90)
        AFPvwr_UpdatePageDisplay()
    End Sub

    Private Sub mnuView_Rotate_CCW_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView_Rotate_CCW.Click
        AFPvwr_RotatePage(-90)
        AFPvwr_UpdatePageDisplay()
    End Sub
    Private Sub mnuView_Rotate_180degs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView_Rotate_180degs.Click
        AFPvwr_RotatePage(180)
        AFPvwr_UpdatePageDisplay()
    End Sub

    Private Sub mnuView_ManageOvrs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView_ManageOvrs.Click
        ' Topmost is dropped while the modal overlay dialog is open so the main form cannot cover
        ' it. It is then restored from the On Top menu check, not from its earlier value.
        TopMost = False
        frmOverlays.ShowDialog()
        TopMost = mnuView_OnTop.Checked
    End Sub

    Private Sub ThumbnailsMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ThumbnailsMenuItem.Click
        frmThumbs.Show()
    End Sub

    Private Sub mnuView_SpotColor_Brown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView_SpotColor_Brown.Click
        Dim BgColor As Integer
        Dim BgColorR, BgColorG, BgColorB As Integer
        Dim Ok As Boolean
        Dim cuBgColor As Color
        BgColor = Color.Brown.ToArgb
        If AFPvwr_SpotColorOverride <> -1 Then
        End If
        ' The color dialog opens on brown; on OK, the chosen color comes back in cuBgColor.
        Ok = CmDlgDLL_ShowColor(Me, cuBgColor, False, BgColor)
        If Ok Then
            BgColorR = cuBgColor.R
            BgColorG = cuBgColor.G
            BgColorB = cuBgColor.B
            mnuView_SpotColor_Brown.Text = "MODCA:Brown = " & BgColorR & ", " & BgColorG & ", " & BgColorB
            Dim cTheColor As Color
            ' The override is stored with alpha 0, while the menu swatch below uses alpha 255 so
            ' the color is visible.
            cTheColor = Color.FromArgb(0, BgColorR, BgColorG, BgColorB)
            AFPvwr_SpotColorOverride = cTheColor.ToArgb
            mnuView_SpotColor_Brown.BackColor = Color.FromArgb(255, BgColorR, BgColorG, BgColorB)
            ' Reloading the current page makes the renderer apply the new override.
            AFPvwr_OpenPage(AFPvwr_FileName, AFPvwr_PageNum)
        End If
    End Sub

    Private Sub mnuView_SpotColor_Reset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuView_SpotColor_Reset.Click
        mnuView_SpotColor_Brown.Text = "MODCA:Brown = Brown"
        ' Reset stores brown's full ARGB value with alpha 255, unlike the picker path, which
        ' stores alpha 0, and then reloads the page.
        AFPvwr_SpotColorOverride = Color.Brown.ToArgb
        mnuView_SpotColor_Brown.BackColor = Color.Brown
        AFPvwr_OpenPage(AFPvwr_FileName, AFPvwr_PageNum)
    End Sub
End Class
