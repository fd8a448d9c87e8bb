Option Strict Off
Option Explicit On

''' <summary>
''' File > File Properties: the open file's name, size, date, page and page group counts, and the
''' comments (NOPs) at its start.
''' </summary>
Friend Class frmFileProps
    Inherits System.Windows.Forms.Form

    Private Sub frmFileProps_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Starts False and is read after it has been passed to AFPvwr_GetInitialComments, where it
        ' picks the label's suffix below.
        Dim commentsAreEBCDIC As Boolean
        Dim fileLen As Long

        Me.Icon = frmMain.Icon

        fileLen = 0
        ' A missing file leaves the size at 0, since FileInfo.Length would throw for it; 1234567
        ' shows as "1,234,567 bytes".
        If System.IO.File.Exists(AFPvwr_FileName) Then fileLen = New System.IO.FileInfo(AFPvwr_FileName).Length

        ' The list is emptied first so it holds just these five rows.
        lvwProps.Items.Clear()
        AddProp("File Name", AFPvwr_FileName)
        AddProp("File Size", Format(fileLen, "#,##0") & " bytes")
        AddProp("Modified", AFPvwr_GetFileModifiedDateTime(AFPvwr_FileName))
        AddProp("Pages", CStr(AFPvwr_FilePageCount))
        AddProp("Page Groups", CStr(AFPvwr_FileBNGcount))

        txtComments.Text = AFPvwr_GetInitialComments(AFPvwr_FileName, commentsAreEBCDIC)
        lblComments.Text = "Initial comments" & IIf(commentsAreEBCDIC, " (EBCDIC):", ":")
    End Sub

    Private Sub AddProp(ByVal propName As String, ByVal propValue As String)
        ' Items.Add puts the name in the first column, and SubItems.Add puts the value in the
        ' second column of that same row.
        lvwProps.Items.Add(propName).SubItems.Add(propValue)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
