' Runs a spell check through Microsoft Word over a chosen page range and lists each page's
' misspellings in a tree. Button1 picks the pages (all pages, the typed range, or the page in
' AFPvwr_PageNum). It opens one Word instance, hands it to AFPvwr_SpellCheckPage_NEW for each
' page, and quits it afterwards. Button2 sets a flag that the page loop polls. Typing in either
' range box selects the range option.
Imports Microsoft.Office.Interop

Public Class frmSpellCheck
    Private cancelSpellCheck As Boolean = False

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim i As Integer, aryErrors(0) As String
        Dim fPageFirst As Integer, fPageLast As Integer, nPtr As Integer, nErrCount As Integer, lGoodData As Boolean
        Dim pNodeListParent As System.Windows.Forms.TreeNode = Nothing, pNodeList As System.Windows.Forms.TreeNode = Nothing

        cancelSpellCheck = False

        If rdoPagesAll.Checked Then
            fPageFirst = 1
            fPageLast = AFPvwr_FilePageCount
        ElseIf rdoRange.Checked Then
            ' Val yields 0 for non-numeric text, so a blank From box starts at page 0. If From
            ' exceeds To, the loop checks no pages and still reports success.
            fPageFirst = Val(txFrom.Text)
            fPageLast = Val(txTo.Text)
        Else
            fPageFirst = AFPvwr_PageNum
            fPageLast = fPageFirst
        End If

        '----Clear TreeView control---'
        TreeView1.Nodes.Clear()

        '-----------Initialize MS Word object and pass it over to spell check routines
        Dim fError As Boolean = True
        Dim MyWordApplication As Word.Application = Nothing
        Try
            ' This throws when Word cannot be started, leaving fError True; the page loop is then
            ' skipped and the error message appears.
            MyWordApplication = New Microsoft.Office.Interop.Word.Application()
            fError = False
        Catch ex As Exception
        End Try

        If Not fError Then
            ' Tree redraws are held back until EndUpdate after the loop, so nodes are added
            ' without flicker.
            TreeView1.BeginUpdate()

            For i = fPageFirst To fPageLast
                ' Cancel is checked once per page, and pages already listed stay in the tree.
                If cancelSpellCheck Then Exit For

                ' The error list and count are reset per page because the checker reports through
                ' aryErrors and nErrCount.
                ReDim aryErrors(0)
                nErrCount = 0
                lGoodData = AFPvwr_SpellCheckPage_NEW(i, rdoFormatEBC.Checked, cbxUPPER.Checked, aryErrors, nErrCount, MyWordApplication)

                ' Pages without errors add no node. A False return counts as a Word failure and
                ' ends the whole run.
                If lGoodData And nErrCount > 0 Then
                    pNodeListParent = TreeView1.Nodes.Add("Page # " & i & "  --  Errors:  " & nErrCount)
                    For nPtr = 0 To nErrCount - 1
                        pNodeList = pNodeListParent.Nodes.Add(aryErrors(nPtr))
                        ' This only stops listing the current page's errors; the check at the top
                        ' of the page loop ends the run.
                        If cancelSpellCheck Then
                            Exit For
                        End If
                    Next

                    ' A single-page run expands its node so the errors show at once.
                    If fPageFirst = fPageLast Then pNodeListParent.Expand()
                ElseIf Not lGoodData Then
                    fError = True
                    Exit For
                End If
            Next i

            TreeView1.EndUpdate()
        End If

        '-----------------Close MS Word---------------'
        If MyWordApplication IsNot Nothing Then
            ' Word is quit whether the run finished, was cancelled or failed.
            MyWordApplication.Quit()
            ' Drops this runtime's reference to the Word object after Quit (a stand-in is no COM
            ' object and has none to drop).
            If System.Runtime.InteropServices.Marshal.IsComObject(MyWordApplication) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(MyWordApplication)
        End If

        If fError Then
            MsgBox("Error invoking MS Word for Spell-Check.", MsgBoxStyle.Critical)
        Else
            MsgBox("Done with Spell-Check!", MsgBoxStyle.OkOnly)
        End If
    End Sub

    Private Sub frmSpellCheck_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        cancelSpellCheck = True
    End Sub

    Private Sub txFrom_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txFrom.TextChanged
        rdoRange.Checked = True
    End Sub

    Private Sub txTo_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txTo.TextChanged
        rdoRange.Checked = True
    End Sub
End Class
