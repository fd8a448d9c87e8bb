Option Strict Off
Option Explicit On

''' <summary>
''' Preferences: resource paths, FTP, the PDF font map and the slide show. Each page shows the
''' settings the viewer reads with GetSetting("AFPviewer", ...); OK saves them and reloads them
''' into the viewer. AFPvwr_Settings_DefIdx chooses the page that opens.
''' </summary>
Friend Class frmSettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills every control from the stored settings before the form shows. A missing key returns
    ''' the default given as the last argument.
    ''' </summary>
    Private Sub frmSettings_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim i As Integer, ct As Integer, fmName As String

        Me.Icon = frmMain.Icon

        'Resources
        chkUsePath1.Checked = (GetSetting("AFPviewer", "Resources", "UsePath1", "") = "TRUE")
        ' A box comes up checked only for the exact text "TRUE", which is what OK writes.
        txtPath1.Text = GetSetting("AFPviewer", "Resources", "Path1", "")
        chkUsePDFfontsPath.Checked = (GetSetting("AFPviewer", "Resources", "UsePDFfontsPath", "") = "TRUE")
        txtPDFfontsPath.Text = GetSetting("AFPviewer", "Resources", "PDFfontsPath", "")
        ' Older versions kept one "PDFpath" for fonts and images.
        If txtPDFfontsPath.Text = "" Then txtPDFfontsPath.Text = GetSetting("AFPviewer", "Resources", "PDFpath", "")
        chkUsePDFimagesPath.Checked = (GetSetting("AFPviewer", "Resources", "UsePDFimagesPath", "") = "TRUE")
        txtPDFimagesPath.Text = GetSetting("AFPviewer", "Resources", "PDFimagesPath", "")
        ' The images path falls back to the same single old value. OK then saves the fonts and
        ' images paths under separate keys.
        If txtPDFimagesPath.Text = "" Then txtPDFimagesPath.Text = GetSetting("AFPviewer", "Resources", "PDFpath", "")

        'FTP
        chkUseFTP.Checked = (GetSetting("AFPviewer", "Resources", "UseFTP", "") = "TRUE")
        txtFTPaddress.Text = GetSetting("AFPviewer", "Resources", "FTPaddress", "")
        txtFTPusername.Text = GetSetting("AFPviewer", "Resources", "FTPusername", "")
        txtFTPpassword.Text = GetSetting("AFPviewer", "Resources", "FTPpassword", "")
        txtFTPport.Text = GetSetting("AFPviewer", "Resources", "FTPport", "")
        txtFTPpath.Text = GetSetting("AFPviewer", "Resources", "FTPpath", "")

        'PDF font map: "FontMap" holds Count and the names 0 to Count - 1; each name's own section
        'holds CodedFont, PDF and PtSize
        dgvFontMap.Rows.Clear()
        ' Val turns a missing or non-numeric Count into 0, so the loop runs no times. The integer
        ' index i is used as the key, and names that come back empty are skipped.
        ct = Val(GetSetting("AFPviewer", "FontMap", "Count", ""))
        For i = 0 To ct - 1
            fmName = GetSetting("AFPviewer", "FontMap", i, "")
            If fmName <> "" Then dgvFontMap.Rows.Add(fmName, GetSetting("AFPviewer", fmName, "PDF", ""), GetSetting("AFPviewer", fmName, "PtSize", ""))
        Next i

        'Slide show
        chkSSAllFiles.Checked = (InStr(1, GetSetting("AFPviewer", "SlideShow", "AllFiles", "TRUE"), "TRUE", CompareMethod.Text) <> 0)
        ' InStr with CompareMethod.Text matches without regard to case and anywhere in the stored
        ' value. Any value not containing "SEQUENTIAL" shows as "Random".
        cboSSFileMode.Text = IIf(InStr(1, GetSetting("AFPviewer", "SlideShow", "FileMode", "SEQUENTIAL"), "SEQUENTIAL", CompareMethod.Text) <> 0, "Sequential", "Random")
        ' Val followed by CStr normalises the stored number, so text that is not numeric shows as
        ' "0". A missing page time shows as "5".
        txtSSNumPages.Text = CStr(Val(GetSetting("AFPviewer", "SlideShow", "NumPages", "0")))
        cboSSPageMode.Text = IIf(InStr(1, GetSetting("AFPviewer", "SlideShow", "PageMode", "SEQUENTIAL"), "SEQUENTIAL", CompareMethod.Text) <> 0, "Sequential", "Random")
        txtSSPageTime.Text = CStr(Val(GetSetting("AFPviewer", "SlideShow", "PageTime", "5")))

        ' An index outside the tab range leaves the first page selected.
        If AFPvwr_Settings_DefIdx >= 0 And AFPvwr_Settings_DefIdx < TabControl1.TabPages.Count Then TabControl1.SelectedIndex = AFPvwr_Settings_DefIdx
    End Sub

    Private Sub frmSettings_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' The next Preferences opens on the first page unless a caller chooses another.
        AFPvwr_Settings_DefIdx = 0
    End Sub

    ''' <summary>
    ''' Every setting is saved before the three reload calls at the end, so the viewer rereads the
    ''' new values. Cancel and Escape save nothing.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim i As Integer, ct As Integer, fmName As String

        'Resources
        SaveSetting("AFPviewer", "Resources", "UsePath1", IIf(chkUsePath1.Checked, "TRUE", "FALSE"))
        SaveSetting("AFPviewer", "Resources", "Path1", Trim(txtPath1.Text))
        SaveSetting("AFPviewer", "Resources", "UsePDFfontsPath", IIf(chkUsePDFfontsPath.Checked, "TRUE", "FALSE"))
        SaveSetting("AFPviewer", "Resources", "PDFfontsPath", Trim(txtPDFfontsPath.Text))
        SaveSetting("AFPviewer", "Resources", "UsePDFimagesPath", IIf(chkUsePDFimagesPath.Checked, "TRUE", "FALSE"))
        SaveSetting("AFPviewer", "Resources", "PDFimagesPath", Trim(txtPDFimagesPath.Text))

        'FTP
        SaveSetting("AFPviewer", "Resources", "UseFTP", IIf(chkUseFTP.Checked, "TRUE", "FALSE"))
        SaveSetting("AFPviewer", "Resources", "FTPaddress", Trim(txtFTPaddress.Text))
        SaveSetting("AFPviewer", "Resources", "FTPusername", Trim(txtFTPusername.Text))
        ' Unlike the other fields, the password is stored untrimmed, so leading and trailing
        ' spaces are kept.
        SaveSetting("AFPviewer", "Resources", "FTPpassword", txtFTPpassword.Text)
        SaveSetting("AFPviewer", "Resources", "FTPport", Trim(txtFTPport.Text))
        SaveSetting("AFPviewer", "Resources", "FTPpath", Trim(txtFTPpath.Text))

        'PDF font map
        ct = 0
        ' ct counts only the rows that are kept, so the stored indexes stay dense. For example,
        ' rows "A", blank and "B" save as 0=A, 1=B and Count=2. The grid's new-row placeholder is
        ' skipped.
        For i = 0 To dgvFontMap.Rows.Count - 1
            If Not dgvFontMap.Rows(i).IsNewRow Then
                ' Appending "" turns an empty (Nothing) cell into an empty string before Trim.
                fmName = Trim(CStr(dgvFontMap.Rows(i).Cells(0).Value & ""))
                If fmName <> "" Then
                    SaveSetting("AFPviewer", "FontMap", ct, fmName)
                    ' Each name gets its own section. Two rows with the same name share one
                    ' section, so the later row's PDF and PtSize win while both index entries
                    ' remain.
                    SaveSetting("AFPviewer", fmName, "CodedFont", fmName)
                    SaveSetting("AFPviewer", fmName, "PDF", Trim(CStr(dgvFontMap.Rows(i).Cells(1).Value & "")))
                    ' The size goes through Val, so "10pt" is stored as "10" and a blank cell as
                    ' "0".
                    SaveSetting("AFPviewer", fmName, "PtSize", CStr(Val(dgvFontMap.Rows(i).Cells(2).Value & "")))
                    ct = ct + 1
                End If
            End If
        Next i
        ' Count is written last. Index entries at Count or above are left in place, but Load reads
        ' only 0 to Count - 1.
        SaveSetting("AFPviewer", "FontMap", "Count", ct)

        'Slide show
        SaveSetting("AFPviewer", "SlideShow", "AllFiles", IIf(chkSSAllFiles.Checked, "TRUE", "FALSE"))
        ' UCase makes the combo's "Sequential" into the "SEQUENTIAL" that Load looks for.
        SaveSetting("AFPviewer", "SlideShow", "FileMode", UCase(cboSSFileMode.Text))
        SaveSetting("AFPviewer", "SlideShow", "NumPages", CStr(Val(txtSSNumPages.Text)))
        SaveSetting("AFPviewer", "SlideShow", "PageMode", UCase(cboSSPageMode.Text))
        SaveSetting("AFPviewer", "SlideShow", "PageTime", CStr(Val(txtSSPageTime.Text)))

        'the viewer takes the new settings at once
        AFPvwr_InitPaths()
        AFPvwr_InitSSoptions()
        AFPvwrPDF_InitFontMap()

        ' DialogResult is set before Close, so a ShowDialog caller sees OK only on this path.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closes without saving, the same as Cancel.
    ''' </summary>
    Private Sub frmSettings_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' 27 is Escape.
        If Asc(eventArgs.KeyChar) = 27 Then Me.Close()
    End Sub
End Class
