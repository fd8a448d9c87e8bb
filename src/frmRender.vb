Option Strict Off
Option Explicit On
''' <summary>
''' Tool window that shows one rendered object. Each scroll, zoom change or enlarging resize redraws
''' it at the current position through ObjRender_RedrawImage.
''' </summary>
Friend Class frmRender
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' FormClosed fires only after the close is final, so a cancelled close keeps the DC.
    ''' </summary>
    Private Sub frmRender_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        'We are done with the DC, so, destroy it:
        If AFPexp_RenderTrueHDC <> 0 Then Call modDC.hDC_Destroy(AFPexp_RenderTrueHDC)

    End Sub


    Private Sub frmRender_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub frmRender_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        'Set the form's icon to match the project icon
        Me.Icon = frmMain.Icon

        'Center this form in the windows desktop area
        If Me.WindowState = System.Windows.Forms.FormWindowState.Normal Then
            Me.Left = System.Windows.Forms.Screen.FromControl(Me).WorkingArea.Width \ 2 - Me.Width \ 2
            Me.Top = System.Windows.Forms.Screen.FromControl(Me).WorkingArea.Height \ 2 - Me.Height \ 2
        End If
    End Sub

    Private mLastWindowState As System.Windows.Forms.FormWindowState = System.Windows.Forms.FormWindowState.Normal

    Private Sub frmRender_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim lLeftPct As Double
        Dim lTopPct As Double

        'Resize the scroll bars to fit neatly inside the form
        VScrollBar1.Left = Me.ClientRectangle.Width - VScrollBar1.Width
        VScrollBar1.Top = 0
        VScrollBar1.Height = Me.ClientRectangle.Height - HScrollBar1.Height
        HScrollBar1.Top = Me.ClientRectangle.Height - HScrollBar1.Height
        HScrollBar1.Left = 0
        HScrollBar1.Width = Me.ClientRectangle.Width - VScrollBar1.Width

        'Resize the picture box to fit neatly inside the form
        PictureBox1.Left = 0
        PictureBox1.Top = 0
        ' This depends on the scroll bars having been placed above, so the picture fills exactly
        ' the area to their left and above them.
        PictureBox1.Width = VScrollBar1.Left - PictureBox1.Left
        PictureBox1.Height = HScrollBar1.Top - PictureBox1.Top

        'Maximizing does not raise ResizeEnd, so redraw the enlarged area here
        If Me.WindowState <> mLastWindowState Then
            mLastWindowState = Me.WindowState
            If mLastWindowState = System.Windows.Forms.FormWindowState.Maximized Then
                lTopPct = (VScrollBar1.Value / (VScrollBar1.Maximum - VScrollBar1.LargeChange + 1)) * 100
                lLeftPct = (HScrollBar1.Value / (HScrollBar1.Maximum - HScrollBar1.LargeChange + 1)) * 100
                ObjRender_RedrawImage(AFPexp_RenderZoomPct, AFPexp_RenderScaledDPIx, AFPexp_RenderScaledDPIy, PictureBox1, lLeftPct, lTopPct)
            End If
        End If

    End Sub

    Private Sub VScrollBar1_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles VScrollBar1.Scroll

    End Sub


    ''' <summary>
    ''' Both positions are passed even though only one bar moved, because the redraw takes left and
    ''' top together. The divisor is the highest Value a user can scroll to, so the far end maps to
    ''' 100. With Maximum 100 and LargeChange 30 it is 71, and Value 71 gives 100%.
    ''' </summary>
    Private Sub VScrollBar1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VScrollBar1.ValueChanged
        Dim lTopPct As Double
        Dim lLeftPct As Double

        'Set values
        lTopPct = (VScrollBar1.Value / (VScrollBar1.Maximum - VScrollBar1.LargeChange + 1)) * 100
        lLeftPct = (HScrollBar1.Value / (HScrollBar1.Maximum - HScrollBar1.LargeChange + 1)) * 100

        'Redraw the bitmap for this page:
        ObjRender_RedrawImage(AFPexp_RenderZoomPct, AFPexp_RenderScaledDPIx, AFPexp_RenderScaledDPIy, PictureBox1, lLeftPct, lTopPct)

    End Sub


    Private Sub PictureBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        Dim sNewZoom As String
        Dim lNewZoom As Double
        Dim lNewTopPct As Double
        Dim lNewLeftPct As Double

        'Prompt user for zoom percentage
        sNewZoom = InputBox("Enter a new Zoom value: ", "Set Zoom", CStr(AFPexp_RenderZoomPct))
        ' Val gives 0 for empty or non-numeric text, which includes a cancelled InputBox, so those
        ' leave the zoom unchanged. Text such as "150%" reads as 150.
        lNewZoom = Val(sNewZoom)
        If lNewZoom > 0 Then
            AFPexp_RenderZoomPct = lNewZoom

            'Set values
            lNewTopPct = (VScrollBar1.Value / (VScrollBar1.Maximum - VScrollBar1.LargeChange + 1)) * 100
            lNewLeftPct = (HScrollBar1.Value / (HScrollBar1.Maximum - HScrollBar1.LargeChange + 1)) * 100

            'Redraw the bitmap for this page:
            ObjRender_RedrawImage(AFPexp_RenderZoomPct, AFPexp_RenderScaledDPIx, AFPexp_RenderScaledDPIy, PictureBox1, lNewLeftPct, lNewTopPct)
        End If

    End Sub


    Private Sub PictureBox1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.DoubleClick

    End Sub

    Private Sub HScrollBar1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HScrollBar1.ValueChanged
        Dim lTopPct As Double
        Dim lLeftPct As Double

        'Set values
        lTopPct = (VScrollBar1.Value / (VScrollBar1.Maximum - VScrollBar1.LargeChange + 1)) * 100
        lLeftPct = (HScrollBar1.Value / (HScrollBar1.Maximum - HScrollBar1.LargeChange + 1)) * 100

        'Redraw the bitmap for this page:
        ObjRender_RedrawImage(AFPexp_RenderZoomPct, AFPexp_RenderScaledDPIx, AFPexp_RenderScaledDPIy, PictureBox1, lLeftPct, lTopPct)

    End Sub

    ''' <summary>
    ''' The size from before the drag is kept so ResizeEnd can tell whether the window grew.
    ''' </summary>
    Private Sub frmRender_ResizeBegin(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeBegin
        'Store the frmRender size before we resize it
        AFPexp_RenderSize = Me.Size
    End Sub

    ''' <summary>
    ''' This redraws once, when the drag ends, rather than on every Resize event. A smaller window
    ''' is left alone because the current image already covers it.
    ''' </summary>
    Private Sub frmRender_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        Dim lLeftPct As Double
        Dim lTopPct As Double

        'Wait for the resize to complete before we respond... otherwise it climbs to high CPU

        'Handle situations where we enlarge the window
        If Me.Width > AFPexp_RenderSize.Width Or Me.Height > AFPexp_RenderSize.Height Then


            'Set values
            lTopPct = (VScrollBar1.Value / (VScrollBar1.Maximum - VScrollBar1.LargeChange + 1)) * 100
            lLeftPct = (HScrollBar1.Value / (HScrollBar1.Maximum - HScrollBar1.LargeChange + 1)) * 100

            'Redraw the bitmap to fill in the revealed area with the next part of this resource
            ObjRender_RedrawImage(AFPexp_RenderZoomPct, AFPexp_RenderScaledDPIx, AFPexp_RenderScaledDPIy, PictureBox1, lLeftPct, lTopPct)

        End If
    End Sub

    Private Sub HScrollBar1_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles HScrollBar1.Scroll

    End Sub


End Class
