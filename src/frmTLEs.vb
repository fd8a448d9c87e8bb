''' <summary>
''' Shows the TLEs of the open document in two tree views, one grouped by page and one by value,
''' with a list view that shows the entries under whichever node is selected. On load both trees are
''' filled once, and radio buttons choose which tree sits in front. Double-clicking a node turns the
''' number in its Name into a page index and opens that page. The find box scans the children of the
''' by-value tree for an exact, case-insensitive text match, resuming after the current selection.
''' The window position is saved on close and restored on load under the AFPviewer key.
''' </summary>
Public Class frmTLEs

    Private Sub frmTLEs_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Me.Visible Then
            Form_SavePosition(Me, "AFPviewer", Name)
        End If
    End Sub

    Private Sub frmTLEs_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The by-page tree copies the by-value tree's bounds and anchor so both fill the same
        ' area, and the radio buttons can switch views by z-order alone.
        Me.tvwByPage.Bounds = Me.tvwByValue.Bounds
        Me.tvwByPage.Anchor = Me.tvwByValue.Anchor
        Me.Icon = frmMain.Icon
        Me.TopMost = True

        Form_RestorePosition(Me, "AFPviewer", True, False, False, Name)

        AFPvwr_FillTreeWithTLEs_ByPage(Me.tvwByPage)
        Me.tvwByValue.Sort()
        AFPvwr_FillTreeWithTLEs_ByValue(Me.tvwByValue)

    End Sub

    Private Sub tvwByValue_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwByValue.AfterSelect
        AFPvwr_FillListWithTLEs(Me.tvwByValue.SelectedNode, ListView1, True)
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        AFPvwr_FillListWithTLEs(Me.tvwByValue.SelectedNode, ListView1, True)
    End Sub

    Private Sub tvwByValue_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvwByValue.DoubleClick
        Dim nodSelected As TreeNode = Me.tvwByValue.SelectedNode
        If IsNothing(nodSelected) Then Exit Sub
        ' The node's Name carries the offset. Val reads its leading number and gives 0 when there
        ' is none.
        Dim lngOffset As Long = Val(nodSelected.Name)
        Dim idxPage As Integer = AFPvwr_GetPageIndexFromOffset(lngOffset)
        If idxPage = -1 AndAlso nodSelected.Nodes.Count > 0 Then
        End If
        ' -1 means no page was found. The index is zero-based while AFPvwr_OpenPage takes a page
        ' number, so index 0 opens page 1.
        If idxPage > -1 Then
            AFPvwr_OpenPage(AFPvwr_FileName, idxPage + 1)
        End If
    End Sub

    Private Sub rdoByPage_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoByPage.CheckedChanged
        ' CheckedChanged also fires on the radio button being unchecked, so only the newly checked
        ' one acts. The find controls are hidden here because the search only covers the by-value
        ' tree.
        If rdoByPage.Checked Then
            tvwByPage.Visible = True
            tvwByPage.BringToFront()
            LblFindVal.Visible = False
            txtFindVal.Visible = False
            btnFindVal.Visible = False
        End If
    End Sub

    Private Sub rdoByValue_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoByValue.CheckedChanged
        If rdoByValue.Checked Then
            tvwByValue.Visible = True
            tvwByValue.BringToFront()
            LblFindVal.Visible = True
            txtFindVal.Visible = True
            btnFindVal.Visible = True
        End If
    End Sub

    Private Sub tvwByPage_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwByPage.AfterSelect
        AFPvwr_FillListWithTLEs(Me.tvwByPage.SelectedNode, ListView1, True)
    End Sub

    Private Sub tvwByPage_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvwByPage.DoubleClick
        Dim nodSelected As TreeNode = Me.tvwByPage.SelectedNode
        If IsNothing(nodSelected) Then Exit Sub
        Dim lngOffset As Long = Val(nodSelected.Name)
        Dim idxPage As Integer = AFPvwr_GetPageIndexFromOffset(lngOffset)
        If idxPage = -1 AndAlso nodSelected.Nodes.Count > 0 Then
        End If
        If idxPage > -1 Then
            AFPvwr_OpenPage(AFPvwr_FileName, idxPage + 1)
        End If
    End Sub

    Public Sub DoFindVal(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFindVal.Click
        Dim nodSelected As TreeNode = Me.tvwByValue.SelectedNode
        Dim nodStart As TreeNode = Nothing
        Dim idxStartRoot As Integer = 0
        ' An empty tree gives -1 here, so the outer loop never runs.
        Dim idxRoot As Integer = Me.tvwByValue.Nodes.Count - 1
        Dim idxStartNode As Integer = 0
        Dim idxNode As Integer = 0
        If Not IsNothing(nodSelected) Then
            ' With a root node selected, both start indexes stay 0 and the search begins at the
            ' first root.
            If IsNothing(nodSelected.Parent) Then
                nodStart = nodSelected
            Else
                ' With a child selected, the search resumes at its next sibling, so pressing Find
                ' again steps through later matches. For example, child 2 of root 1 starts the
                ' search at root 1, child 3.
                nodStart = nodSelected.Parent
                idxStartRoot = nodSelected.Parent.Index
                idxStartNode = nodSelected.Index + 1
            End If
        End If
        Dim i As Integer  'For each Root node
        Dim j As Integer  'For each child node of root
        Dim lngFound As Long = 0
        Dim blnFound As Boolean = False
        ' Only child nodes are compared, never root texts. The search does not wrap, so when
        ' nothing matches after the selection, the selection stays as it was.
        For i = idxStartRoot To idxRoot
            idxNode = Me.tvwByValue.Nodes(i).Nodes.Count - 1
            For j = idxStartNode To idxNode
                ' Compares whole strings ignoring case, so "abc" matches "ABC" but not "abcd".
                If StrComp(Me.tvwByValue.Nodes(i).Nodes(j).Text, Me.txtFindVal.Text, CompareMethod.Text) = 0 Then
                    'Have Found First instance of text
                    lngFound = Val(Me.tvwByValue.Nodes(i).Nodes(j).Name)
                    If rdoByValue.Checked Then
                        Me.tvwByValue.SelectedNode = Me.tvwByValue.Nodes(i).Nodes(j)
                    End If
                    blnFound = True
                    ' This leaves only the inner loop; blnFound then ends the outer one.
                    Exit For
                End If
            Next
            ' Later roots are searched from their first child.
            idxStartNode = 0
            If blnFound Then Exit For
        Next
        'Have finished search of values
    End Sub

    Private Sub txtFindVal_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtFindVal.KeyPress
        ' Enter runs the search. Nothing is passed for e, which DoFindVal never reads.
        If Asc(e.KeyChar) = Keys.Enter Then
            Me.DoFindVal(sender, Nothing)
        End If
    End Sub

    Private Sub txtFindVal_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFindVal.TextChanged

    End Sub
End Class
