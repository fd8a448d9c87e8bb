Option Strict Off
Option Explicit On

''' <summary>
''' Window helpers: form positions and the recent-files list kept with SaveSetting/GetSetting, border
''' widths, the window under a screen point, and the file association in the registry.
''' </summary>
Module modForms

    ''' <summary>
    ''' The section for a form's position: "Position" for the main form, "Position frmName" for others.
    ''' </summary>
    Private Function Form_PositionSection(ByVal formKey As String) As String
        Return Trim("Position " & formKey)
    End Function

    ''' <summary>
    ''' Saves the bounds of the form as it is when not maximized, and whether it is maximized.
    ''' </summary>
    Public Sub Form_SavePosition(ByVal frm As Form, ByVal appName As String, ByVal formKey As String)
        Dim section As String = Form_PositionSection(formKey)
        Dim bounds As Rectangle = frm.Bounds
        If frm.WindowState <> FormWindowState.Normal Then bounds = frm.RestoreBounds
        SaveSetting(appName, section, "Left", CStr(bounds.Left))
        SaveSetting(appName, section, "Top", CStr(bounds.Top))
        SaveSetting(appName, section, "Width", CStr(bounds.Width))
        SaveSetting(appName, section, "Height", CStr(bounds.Height))
        SaveSetting(appName, section, "Maximized", CStr(frm.WindowState = FormWindowState.Maximized))
    End Sub

    ''' <summary>
    ''' Puts back what Form_SavePosition saved: the place, the size and the maximized state, each when
    ''' asked for. False when nothing was saved for the form.
    ''' </summary>
    Public Function Form_RestorePosition(ByVal frm As Form, ByVal appName As String, ByVal restorePlace As Boolean, ByVal restoreSize As Boolean, ByVal restoreState As Boolean, ByVal formKey As String) As Boolean
        Dim section As String = Form_PositionSection(formKey)
        If GetSetting(appName, section, "Left", "") = "" Then Return False
        If restoreSize Then
            frm.Width = Val(GetSetting(appName, section, "Width", CStr(frm.Width)))
            frm.Height = Val(GetSetting(appName, section, "Height", CStr(frm.Height)))
        End If
        If restorePlace Then
            frm.StartPosition = FormStartPosition.Manual
            frm.Left = Val(GetSetting(appName, section, "Left", CStr(frm.Left)))
            frm.Top = Val(GetSetting(appName, section, "Top", CStr(frm.Top)))
        End If
        If restoreState And GetSetting(appName, section, "Maximized", "False") = "True" Then frm.WindowState = FormWindowState.Maximized
        Return True
    End Function

    ''' <summary>
    ''' Reads the saved recent-files list into mruList, mruSize items.
    ''' </summary>
    Public Sub Form_RestoreMRUList(ByVal appName As String, ByRef mruList() As String, ByRef mruSize As Integer)
        mruSize = Val(GetSetting(appName, "Recent Files", "Count", "0"))
        ReDim mruList(mruSize - 1)
        For i As Integer = 0 To mruSize - 1
            mruList(i) = GetSetting(appName, "Recent Files", "File" & (i + 1), "")
        Next
    End Sub

    Public Sub Form_SaveMRUList(ByVal appName As String, ByRef mruList() As String, ByVal mruSize As Integer)
        SaveSetting(appName, "Recent Files", "Count", CStr(mruSize))
        For i As Integer = 0 To mruSize - 1
            SaveSetting(appName, "Recent Files", "File" & (i + 1), mruList(i) & "")
        Next
    End Sub

    ''' <summary>
    ''' Puts fileName at the top of the list and moves the others down; the list keeps its length, so
    ''' the last item drops off. A name already in the list (any case) moves up instead.
    ''' </summary>
    Public Sub Form_AddMRUitem(ByRef mruList() As String, ByVal fileName As String)
        If mruList Is Nothing OrElse mruList.Length = 0 Then ReDim mruList(0)
        Dim last As Integer = UBound(mruList)
        For i As Integer = 0 To UBound(mruList)
            If StrComp(mruList(i), fileName, CompareMethod.Text) = 0 Then last = i : Exit For
        Next
        For i As Integer = last To 1 Step -1
            mruList(i) = mruList(i - 1)
        Next
        mruList(0) = fileName
    End Sub

    ''' <summary>
    ''' The width of the control's border, in twips: half of what its outer width has more than its
    ''' client area.
    ''' </summary>
    Public Function Control_GetBorderWidth(ByVal ctl As Control) As Single
        Return Microsoft.VisualBasic.Compatibility.VB6.PixelsToTwipsX((ctl.Width - ctl.ClientSize.Width) / 2)
    End Function

    ''' <summary>
    ''' The handle of the control (or form) of this program under the screen point, IntPtr.Zero when
    ''' none is there.
    ''' </summary>
    Public Function WindowAPI_GetWindowFromPoint(ByVal x As Integer, ByVal y As Integer) As IntPtr
        Dim pt As New Point(x, y)
        Dim ctl As Control = Nothing
        For Each frm As Form In Application.OpenForms
            If frm.Visible AndAlso frm.Bounds.Contains(pt) Then ctl = frm
        Next
        If ctl Is Nothing Then Return IntPtr.Zero
        Dim child As Control = ctl.GetChildAtPoint(ctl.PointToClient(pt))
        Do While child IsNot Nothing
            ctl = child
            child = ctl.GetChildAtPoint(ctl.PointToClient(pt))
        Loop
        Return ctl.Handle
    End Function

    ''' <summary>
    ''' Lets files with the extension open in exeFileName: the extension points at progID, which names
    ''' the file type, its icon (iconIndex within the program) and the open command.
    ''' </summary>
    Public Sub Reg_CreateFileAssociation(ByVal fileExt As String, ByVal fileTypeName As String, ByVal progID As String, ByVal exeFileName As String, ByVal iconIndex As Integer)
        Dim classes As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Classes")
        classes.CreateSubKey(fileExt).SetValue("", progID)
        classes.CreateSubKey(progID).SetValue("", fileTypeName)
        classes.CreateSubKey(progID & "\DefaultIcon").SetValue("", exeFileName & "," & iconIndex)
        classes.CreateSubKey(progID & "\shell\open\command").SetValue("", """" & exeFileName & """ ""%1""")
        classes.Close()
    End Sub

End Module
