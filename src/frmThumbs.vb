' Thumbnail window with one list item per page, where the item index equals the zero-based page
' index; double-clicking an item opens that page. The list is filled on first show only while it
' is empty. While a file name is set, closing hides the window instead of closing it, so the
' loaded thumbnails survive until the next show.
Imports Microsoft.VisualBasic.Compatibility.VB6

Public Class frmThumbs

    Private Sub frmThumbs_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.Visible Then
            Form_SavePosition(Me, "AFPviewer", Name)
        End If
        ' Cancelling keeps the form and its items, so the Shown handler sees a non-empty list and
        ' skips reloading.
        If AFPvwr_FileName <> "" Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    Private Sub frmThumbs_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Centres the form on the primary screen, for example a 1920-pixel screen and 400-pixel
        ' form give Left 760. Form_RestorePosition runs afterwards.
        If Me.WindowState = FormWindowState.Normal Then
            Me.Left = TwipsToPixelsX(PixelsToTwipsX(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width) / 2.0 - PixelsToTwipsX(Me.Width) / 2.0)
            Me.Top = TwipsToPixelsY(PixelsToTwipsY(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height) / 2.0 - PixelsToTwipsY(Me.Height) / 2.0)
        End If
        Me.Icon = frmMain.Icon
        Me.TopMost = True

        Form_RestorePosition(Me, "AFPviewer", True, False, True, Name)
    End Sub

    Private Sub frmThumbs_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        If ListViewThumbs.Items.Count = 0 Then
            AFPvwr_Thumbnails_Load()
        End If

    End Sub

    Private Sub ListViewThumbs_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewThumbs.DoubleClick
        If ListViewThumbs.SelectedItems.Count = 0 Then Exit Sub
        Dim itmX As ListViewItem
        itmX = ListViewThumbs.SelectedItems.Item(0)
        Dim idxPage As Integer = itmX.Index
        ' Index 0 opens page 1.
        AFPvwr_OpenPage(AFPvwr_FileName, idxPage + 1)
    End Sub

    Private Sub ListViewThumbs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewThumbs.SelectedIndexChanged

    End Sub

End Class
