Option Strict Off
Option Explicit On

''' <summary>
''' View > Manage Overlays: the overlay images laid on pages (AFPvwr_PageOverlays) and the rule
''' that chooses the pages for each: all odd pages, all even pages, or pages holding a text. An
''' image dropped on an open document arrives in AFPvwr_Overlay_DragDropFN.
''' </summary>
Friend Class frmOverlays
    Inherits System.Windows.Forms.Form

    Private Sub frmOverlays_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Me.Icon = frmMain.Icon
        txtFile.Text = AFPvwr_Overlay_DragDropFN
        chkStretch.Checked = False
        rdoAllOdd.Checked = True
        FillOverlayList()
    End Sub

    Private Sub FillOverlayList()
        Dim i As Integer, itemX As ListViewItem, ruleText As String
        lvwOverlays.Items.Clear()
        For i = 0 To AFPvwr_PageOverlayCount - 1
            With AFPvwr_PageOverlays(i)
                If .ovrRule_AllOdd Then
                    ruleText = "All odd pages"
                ElseIf .ovrRule_AllEven Then
                    ruleText = "All even pages"
                Else
                    ruleText = "Pages with text '" & .ovrRule_PageText & "'"
                End If
                If .ovrRule_MMname <> "" Then ruleText = ruleText & ", medium map " & .ovrRule_MMname
                itemX = lvwOverlays.Items.Add(.ovrFileName)
                itemX.SubItems.Add(IIf(.ovrStretch, "Yes", "No"))
                itemX.SubItems.Add(ruleText)
            End With
        Next i
    End Sub

    Private Sub btnChoose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChoose.Click
        Dim prevFN As String = AFPvwr_Overlay_FN
        AFPvwr_Overlay_Choose()
        If AFPvwr_Overlay_FN <> "" And AFPvwr_Overlay_FN <> prevFN Then
            txtFile.Text = AFPvwr_Overlay_FN
            chkStretch.Checked = AFPvwr_Overlay_Stretch
        End If
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim newRule As New AFPvwr_OverlayRule

        If Trim(txtFile.Text) = "" Or Not System.IO.File.Exists(Trim(txtFile.Text)) Then
            MsgBox("Choose an image file for the overlay.", MsgBoxStyle.Exclamation, "Overlay")
            Exit Sub
        End If
        If rdoPageText.Checked And Trim(txtPageText.Text) = "" Then
            MsgBox("Enter the text that chooses the pages.", MsgBoxStyle.Exclamation, "Overlay")
            Exit Sub
        End If

        'each overlay keeps the image in a DC of its own
        newRule.ovrFileName = Trim(txtFile.Text)
        newRule.ovrStretch = chkStretch.Checked
        hDC_CreateFromImageFile(newRule.ovrFileName, newRule.ovrDC, newRule.ovrWidth, newRule.ovrHeight, newRule.ovrDPIx, newRule.ovrDPIy)
        If newRule.ovrDC = 0 Then
            MsgBox("Unable to read the image file '" & newRule.ovrFileName & "'.", MsgBoxStyle.Critical, "Overlay")
            Exit Sub
        End If
        newRule.ovrRule_AllOdd = rdoAllOdd.Checked
        newRule.ovrRule_AllEven = rdoAllEven.Checked
        If rdoPageText.Checked Then newRule.ovrRule_PageText = Trim(txtPageText.Text) Else newRule.ovrRule_PageText = ""
        newRule.ovrRule_MMname = Trim(txtMMname.Text)

        ReDim Preserve AFPvwr_PageOverlays(AFPvwr_PageOverlayCount)
        AFPvwr_PageOverlays(AFPvwr_PageOverlayCount) = newRule
        AFPvwr_PageOverlayCount = AFPvwr_PageOverlayCount + 1

        FillOverlayList()
        RedrawPage()
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        Dim i As Integer, idx As Integer
        If lvwOverlays.SelectedIndices.Count = 0 Then Exit Sub
        idx = lvwOverlays.SelectedIndices(0)

        ' Frees the removed overlay's image DC before the shift, because the shift overwrites that
        ' slot and the handle would be lost. The later entries then move down one slot: removing
        ' index 1 of 3 copies slot 2 into slot 1, leaves a count of 2 and trims the array to 0..1.
        ' When the count reaches 0, the array is erased.
        hDC_Destroy(AFPvwr_PageOverlays(idx).ovrDC)
        For i = idx To AFPvwr_PageOverlayCount - 2
            AFPvwr_PageOverlays(i) = AFPvwr_PageOverlays(i + 1)
        Next i
        AFPvwr_PageOverlayCount = AFPvwr_PageOverlayCount - 1
        If AFPvwr_PageOverlayCount > 0 Then ReDim Preserve AFPvwr_PageOverlays(AFPvwr_PageOverlayCount - 1) Else Erase AFPvwr_PageOverlays

        FillOverlayList()
        RedrawPage()
    End Sub

    ''' <summary>
    ''' Draws the current page again, with the overlays whose rules fit it.
    ''' </summary>
    Private Sub RedrawPage()
        If AFPvwr_FileName <> "" And AFPvwr_PageNum > 0 Then AFPvwr_OpenPage(AFPvwr_FileName, AFPvwr_PageNum)
    End Sub

    Private Sub txtPageText_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPageText.TextChanged
        rdoPageText.Checked = True
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
