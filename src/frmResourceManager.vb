' A form for picking resources from a list and extracting them. It uses check boxes as push
' buttons: each handler ignores the change to unchecked and then sets its box back to unchecked.
' On load, the form centers itself, puts the folder of AFPvwr_FileName into Text1 and runs
' AFPvwr_ResAnalyzer_Load, with extraction kept disabled until that call returns. The form shares
' module state with the extraction code: AFPvwr_StopExtract is set by Cancel, and a timer animates
' AFPvwr_CurrStatus while AFPvwr_IsProcessing is set.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Friend Class frmResourceManager
    Inherits System.Windows.Forms.Form

    Private Sub Check1_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check1.CheckStateChanged
        'Extract button
        Dim TimeStr As String
        ' ResourceArray is sized to the selection, but only its first Count entries get filled,
        ' which is why Count is passed along with it.
        Dim ResourceArray(), CurrentResource, OutputFolder As String
        Dim Count, i As Integer
        ' Resetting the box at the end raises this event again, and this exit keeps that from
        ' starting a second extraction.
        If Check1.CheckState = System.Windows.Forms.CheckState.Unchecked Then Exit Sub
        If ListView1.SelectedItems.Count < 1 Then
            Check1.CheckState = System.Windows.Forms.CheckState.Unchecked
            Exit Sub
        End If
        ' Only the start and end clock times are shown to the user; no elapsed time is computed.
        TimeStr = TimeString
        'Build array of resources....take only the first "number selected" of
        'resources that are selected and have an offset...
        ReDim ResourceArray(ListView1.SelectedItems.Count - 1)
        Count = 0
        For i = 0 To ListView1.Items.Count - 1
            ' Val returns 0 for blank or non-numeric text, so a selected row whose column 5 is ""
            ' or "0" is skipped, while "128" is taken.
            If (ListView1.Items.Item(i).Selected = True And Val(ListView1.Items.Item(i).SubItems(5).Text) > 0) Then
                CurrentResource = ListView1.Items.Item(i).Text
                ResourceArray(Count) = CurrentResource
                Count = Count + 1
                ' Rows skipped for having no offset leave Count below the array size, so the loop
                ' runs to the last item in that case.
                If Count = ListView1.SelectedItems.Count Then Exit For
            End If
        Next i
        OutputFolder = ""
        ' When Option4 is not checked, an empty folder string is passed.
        If Me.Option4.Checked = True Then OutputFolder = Me.Text3.Text
        Call AFPvwr_ExtractResources(ResourceArray, Count, Me.Option1.Checked, Me.Option2.Checked, Me.Option3.Checked, Me.Text2.Text, Me.Text1.Text, OutputFolder)
        MsgBox("Resource Extraction Complete.  Duration:  " & TimeStr & " - " & TimeString)
        Check1.CheckState = System.Windows.Forms.CheckState.Unchecked
    End Sub

    Private Sub Check2_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check2.CheckStateChanged
        'Browse Directory Button
        Dim Selpath As String
        If Check2.CheckState = System.Windows.Forms.CheckState.Unchecked Then Exit Sub
        Selpath = CmDlgDLL_ShowOpenFolder(Me, "Select a Folder...")
        If Selpath <> "" Then
            Me.Text1.Text = Selpath
        End If
        Check2.CheckState = System.Windows.Forms.CheckState.Unchecked
    End Sub

    Private Sub Check3_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Check3.CheckStateChanged
        'Cancel button
        If Check1.CheckState = System.Windows.Forms.CheckState.Unchecked Then
            Me.Close()
        Else
            Check3.CheckState = System.Windows.Forms.CheckState.Unchecked
            AFPvwr_StopExtract = True
        End If
    End Sub

    Private Sub frmResourceManager_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' Escape (27) closes the form, and the key is written back unchanged.
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = 27 Then Me.Close()
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub frmResourceManager_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Centers the form on the primary screen; for example, a 1920-pixel screen and a 600-pixel
        ' form give Left = 960 - 300 = 660.
        If Me.WindowState = System.Windows.Forms.FormWindowState.Normal Then Me.Left = VB6.TwipsToPixelsX((VB6.PixelsToTwipsX(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width) / 2) - (VB6.PixelsToTwipsX(Me.Width) / 2))
        If Me.WindowState = System.Windows.Forms.FormWindowState.Normal Then Me.Top = VB6.TwipsToPixelsY((VB6.PixelsToTwipsY(System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height) / 2) - (VB6.PixelsToTwipsY(Me.Height) / 2))
        Me.Icon = frmMain.Icon
        Dim PathOnly As String
        ' Keeps the path up to and including the last separator ("\" or, on Unix, "/"). With no
        ' separator the path is empty.
        PathOnly = VB.Left(AFPvwr_FileName, Math.Max(InStrRev(AFPvwr_FileName, "\"), InStrRev(AFPvwr_FileName, "/")))
        Me.Text1.Text = PathOnly
        Check1.Enabled = False 'don't let user do anything until ready
        ' Showing the form and pumping events lets it paint before the long load call blocks.
        Me.Show()
        System.Windows.Forms.Application.DoEvents()
        Call AFPvwr_ResAnalyzer_Load()
        Check1.Enabled = True
        Label4.Text = "Ready..."
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub Timer_Status_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Timer_Status.Tick
        If AFPvwr_IsProcessing = False Then Exit Sub
        ' Cycles the trailing dots, so "Loading" becomes "Loading.", then "Loading..", then
        ' "Loading...", then "Loading" again.
        If VB.Right(AFPvwr_CurrStatus, 3) <> "..." Then
            AFPvwr_CurrStatus = AFPvwr_CurrStatus & "."
        Else
            AFPvwr_CurrStatus = VB.Left(AFPvwr_CurrStatus, Len(AFPvwr_CurrStatus) - 3)
        End If
        Label4.Text = AFPvwr_CurrStatus
        ' Pumps events so the label repaints.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub ListView1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView1.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Extraction is handled in Check1_CheckStateChanged, and this handler does nothing.
    ''' </summary>
    Private Sub Check1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Check1.CheckedChanged

    End Sub

    Private Sub Frame2_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Frame2.Enter

    End Sub

    Private Sub Check2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Check2.CheckedChanged

    End Sub
End Class
