''' <summary>
''' A form that searches a list of files for a text string, page by page, and lists each hit as a
''' file and page number. Files come from the command line or from drag-and-drop into lvFilesIn.
''' Each item's Name holds the full path and its Text holds the bare file name. Button1 runs the
''' search: for each file it opens a handle, gets the page offsets, reads each page's text lines and
''' tests them against several encodings of the search text. Button2 and Timer1 work through the
''' shared cancelFlag and statusStr fields. Those only take effect while the search loop yields via
''' Application.DoEvents.
''' </summary>
Public Class frmSearchFiles

  ''' <summary>
  ''' Set by Button2 and checked at file, page and line level; a click is only processed when the
  ''' search loop calls DoEvents.
  ''' </summary>
  Public cancelFlag As Boolean = False
  Public statusStr As String = ""
  ''' <summary>
  ''' Filled by AFPfile_GetPageOffsetArray for the current file and shown by Timer1 while the status
  ''' starts with "Counting".
  ''' </summary>
  Public currFilePgCount As Integer

  Dim modAFP As New clsAFP

  Private Sub frmSearchFiles_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress

    Dim KeyAscii As Short = Asc(e.KeyChar)
    ' Escape (27) closes the form.
    If KeyAscii = 27 Then Me.Close()
    e.KeyChar = Chr(KeyAscii)
    If KeyAscii = 0 Then e.Handled = True

  End Sub

  Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    '--- get options from command line

    Dim arguments As String() = New String(My.Application.CommandLineArgs.Count - 1) {}
    My.Application.CommandLineArgs.CopyTo(arguments, 0)

    Dim p As Integer
    Dim lvi As ListViewItem = Nothing
    For p = 0 To arguments.Length - 1 Step 1
      lvi = lvFilesIn.Items.Add(IO.Path.GetFileName(arguments(p)))
      lvi.Name = arguments(p)
    Next

  End Sub

  Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

    '--- start the search

    Dim searchForStr As String = ""
    Dim searchForStrEbcdic As String = ""
    Dim searchForStringAltEbcdic As String = ""
    Dim compareMode As CompareMethod = CompareMethod.Text
    Dim itemCnt As Integer
    Dim pageText() As String = {""}
    Dim pageTextCnt As Integer
    Dim pageAfp As String = ""
    Dim fileOK As Boolean
    Dim i, p, idx As Integer
    Dim returnStrAscii As String = ""
    Dim fhndlr As Long
    Dim pageOffset() As Long = {0}
    Dim pgLineFromIdx As Integer
    Dim afpFilePath As String = ""
    Dim lvi As ListViewItem = Nothing

    cancelFlag = False

    lvResults.Items.Clear()

    searchForStr = tbTextToFind.Text

    ' Text ignores case and Binary requires an exact match.
    If cbCaseSensitive.Checked Then compareMode = CompareMethod.Binary

    ' The search text is converted both ways between ASCII and EBCDIC, so a line matches whether
    ' it is stored in either encoding.
    searchForStrEbcdic = modAFP.AFP_ascii2ebcdic_String(searchForStr)
    searchForStringAltEbcdic = modAFP.AFP_ebcdic2ascii_String(searchForStr)

    itemCnt = lvFilesIn.Items.Count

    For i = 0 To itemCnt - 1 Step 1

      ' Re-checked because Button3 can clear the list during a DoEvents call, which would make the
      ' cached itemCnt too large.
      If i >= lvFilesIn.Items.Count Then Exit For
      afpFilePath = lvFilesIn.Items(i).Name
      currFilePgCount = 0

      If cancelFlag Then Exit For

      ' The handle fhndlr is shared by every page read of this file and is closed after its last
      ' page.
      fileOK = modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFilePath, fhndlr, 100000)
      modAFP.AFPfile_GetPageOffsetArray(afpFilePath, pageOffset, currFilePgCount, 0, 1L)

      For pgLineFromIdx = 0 To currFilePgCount - 1 Step 1

        statusStr = "Counting pages in File # " & (i + 1)
        ' Fills pageText with pageTextCnt lines for the page that starts at this offset.
        fileOK = modAFP.AFPread_GetPageTextArray(afpFilePath, pageOffset(pgLineFromIdx), pageText, pageTextCnt, fhndlr)

        If cancelFlag Then Exit For

        statusStr = "Searching File # " & (i + 1) & " of " & lvFilesIn.Items.Count & "    Page # " & (pgLineFromIdx + 1) & " of " & currFilePgCount

        For p = 0 To pageTextCnt - 1 Step 1
          pageAfp = modAFP.AFP_ebcdic2ascii_String(pageText(p))

          If cancelFlag Then Exit For

          idx = 0
          ' InStr gives a 1-based position or 0; the six tries stop at the first non-zero result,
          ' covering raw and converted line text against the three search variants.
          idx = InStr(1, pageText(p), searchForStr, compareMode)

          If idx = 0 Then idx = InStr(1, pageText(p), searchForStrEbcdic, compareMode)
          If idx = 0 Then idx = InStr(1, pageText(p), searchForStringAltEbcdic, compareMode)

          If idx = 0 Then idx = InStr(1, pageAfp, searchForStr, compareMode)
          If idx = 0 Then idx = InStr(1, pageAfp, searchForStringAltEbcdic, compareMode)
          If idx = 0 Then idx = InStr(1, pageAfp, searchForStrEbcdic, compareMode)

          ' Any non-zero position counts as a hit, giving one row per matching line; a page with
          ' three matching lines gets three rows.
          If idx Then
            lvi = lvResults.Items.Add(IO.Path.GetFileName(afpFilePath))
            lvi.Name = afpFilePath
            lvi.SubItems.Add(CStr(pgLineFromIdx + 1))
            lvResults.Refresh()
          End If

        Next p

        ' Yields on pages 0, 100, 200 and so on, so cancel, status updates and list edits happen
        ' only at these points.
        If (pgLineFromIdx Mod 100) = 0 Then Application.DoEvents()

      Next pgLineFromIdx

      modFileAPI.FileNum_Close(fhndlr)

    Next i

    If cancelFlag Then
      MsgBox("Search Cancelled!")
    Else
      MsgBox("Done searching!")
    End If

  End Sub

  Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

    cancelFlag = True

  End Sub

  Private Sub lvFilesIn_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lvFilesIn.DragDrop

    Dim sFiles() As String = New String() {}
    Dim itemCount As Integer = 0
    Dim i As Integer

    ' A file drop supplies an array of full paths.
    sFiles = CType(e.Data.GetData(DataFormats.FileDrop), String())
    itemCount = sFiles.Length

    Dim lvi As ListViewItem = Nothing
    For i = 0 To itemCount - 1 Step 1
      lvi = lvFilesIn.Items.Add(IO.Path.GetFileName(sFiles(i)))
      lvi.Name = sFiles(i)
    Next

  End Sub

  Private Sub lvFilesIn_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lvFilesIn.DragEnter

    ' Only file drops are accepted; anything else shows the no-drop cursor.
    If e.Data.GetDataPresent(DataFormats.FileDrop) Then
      e.Effect = DragDropEffects.Copy
    Else
      e.Effect = DragDropEffects.None
    End If

  End Sub

  Private Sub lvFilesIn_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvFilesIn.SelectedIndexChanged

  End Sub

  Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

    ' A return of 1 means the status starts with "counting" in any case, so the page count is
    ' appended.
    If InStr(1, statusStr, "counting", CompareMethod.Text) = 1 Then
      lblStatus.Text = statusStr & "  (" & currFilePgCount & ")"
    Else
      lblStatus.Text = statusStr
    End If

    lblStatus.Refresh()

  End Sub

  Private Sub lvResults_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvResults.DoubleClick

    '--- double-clicked on result, so start a new instance with the file and page #

    If lvResults.SelectedItems.Count = 0 Then Exit Sub

    Dim exePath As String = My.Application.Info.DirectoryPath
    ' Adds a trailing separator before the executable name.
    If Strings.Right(exePath, 1) <> "\" Then exePath &= "\"
    exePath &= My.Application.Info.AssemblyName & ".exe"         ' this does not include a file extension, such as .vb 

    Dim filePath As String = lvResults.SelectedItems(0).Name
    ' Val turns text that is not numeric into 0, so a malformed cell gives page 0 instead of an
    ' error.
    Dim pgNum As Integer = CInt(Val(lvResults.SelectedItems(0).SubItems(1).Text))

    Dim newProcess As New Process
    newProcess.StartInfo.FileName = exePath
    ' The path is quoted so spaces survive, followed by the page number as a second argument.
    newProcess.StartInfo.Arguments = """" & filePath & """" & " " & CStr(pgNum)
    newProcess.Start()

  End Sub

  Private Sub lvResults_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvResults.SelectedIndexChanged

  End Sub

  Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

    ' Clearing during a search is tolerated by the item-count check in the search loop.
    lvFilesIn.Items.Clear()

  End Sub

End Class
