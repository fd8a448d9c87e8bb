' Stand-in for the rest of the Windows DLL functions the program declares (user32 menus, window
' messages and the cursor; gdi32 font resources), with the names and parameter lists of their
' Declare lines. A menu is a list of items kept under an Integer handle in the stand-in's handle
' table (see WinAPI.vb); TrackPopupMenu shows it as a ContextMenuStrip. Messages to windows are
' accepted and dropped: WinForms under Mono has no Win32 message queue to post them to. Font files
' added with AddFontResourceEx go into a PrivateFontCollection that CreateFont looks in.
Imports System.Drawing.Text

Friend Class GdiMenuItem
    Public ID As Integer
    Public Text As String
    Public Flags As Integer
    Public SubMenu As Integer
End Class

Friend Class GdiMenu
    Public Items As New List(Of GdiMenuItem)
    Public DefaultID As Integer = -1
End Class

Partial Friend Module WinAPI

    Private Const MF_BYPOSITION As Integer = &H400
    Private Const MF_POPUP As Integer = &H10
    Private Const MF_SEPARATOR As Integer = &H800
    Private Const MF_CHECKED As Integer = &H8
    Private Const MF_GRAYED As Integer = &H1
    Private Const MF_DISABLED As Integer = &H2
    Private Const MF_HILITE As Integer = &H80
    Private Const MFT_RADIOCHECK As Integer = &H200

    Private menuHandles As New Dictionary(Of Integer, GdiMenu)
    Private menuNextHandle As Integer = &H3000

    Private Function Menu_Get(ByVal hMenu As Integer) As GdiMenu
        Dim m As GdiMenu = Nothing
        menuHandles.TryGetValue(hMenu, m)
        Return m
    End Function

    ''' <summary>The index of an item by position or, searching submenus too, by command ID.</summary>
    Private Function Menu_Find(ByVal hMenu As Integer, ByVal item As Integer, ByVal byPosition As Boolean, ByRef owner As GdiMenu) As Integer
        owner = Menu_Get(hMenu)
        If owner Is Nothing Then Return -1
        If byPosition Then
            If item >= 0 AndAlso item < owner.Items.Count Then Return item
            Return -1
        End If
        For i As Integer = 0 To owner.Items.Count - 1
            If owner.Items(i).SubMenu = 0 AndAlso owner.Items(i).ID = item Then Return i
        Next
        For i As Integer = 0 To owner.Items.Count - 1
            If owner.Items(i).SubMenu <> 0 Then
                Dim subOwner As GdiMenu = Nothing
                Dim found As Integer = Menu_Find(owner.Items(i).SubMenu, item, False, subOwner)
                If found >= 0 Then owner = subOwner : Return found
            End If
        Next
        Return -1
    End Function

    Private Function Menu_Text(ByVal s As String) As String
        If s Is Nothing Then Return ""
        If s.IndexOf(Chr(0)) >= 0 Then s = s.Substring(0, s.IndexOf(Chr(0)))
        Return s
    End Function

    Private Function Menu_NewItem(ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByVal text As String) As GdiMenuItem
        Dim it As New GdiMenuItem With {.Flags = wFlags And Not MF_BYPOSITION, .Text = Menu_Text(text)}
        If (wFlags And MF_POPUP) <> 0 Then it.SubMenu = wIDNewItem Else it.ID = wIDNewItem
        Return it
    End Function

    Public Function CreateMenu() As Integer
        menuNextHandle += 4
        menuHandles(menuNextHandle) = New GdiMenu()
        Return menuNextHandle
    End Function

    Public Function CreatePopupMenu() As Integer
        Return CreateMenu()
    End Function

    Public Function DestroyMenu(ByVal hMenu As Integer) As Integer
        Dim m As GdiMenu = Menu_Get(hMenu)
        If m Is Nothing Then Return 0
        For Each it As GdiMenuItem In m.Items
            If it.SubMenu <> 0 Then DestroyMenu(it.SubMenu)
        Next
        menuHandles.Remove(hMenu)
        Return 1
    End Function

    Public Function IsMenu(ByVal hMenu As Integer) As Integer
        Return If(Menu_Get(hMenu) Is Nothing, 0, 1)
    End Function

    Public Function GetMenu(ByVal hWnd As Integer) As Integer
        ' WinForms windows have no Win32 menu bar.
        Return 0
    End Function

    Public Function AppendMenu_Str(ByVal hMenu As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByRef lpNewItem As String) As Integer
        Dim m As GdiMenu = Menu_Get(hMenu)
        If m Is Nothing Then Return 0
        m.Items.Add(Menu_NewItem(wFlags, wIDNewItem, lpNewItem))
        Return 1
    End Function

    Public Function InsertMenu(ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByRef lpNewItem As String) As Integer
        Dim owner As GdiMenu = Nothing
        Dim idx As Integer = Menu_Find(hMenu, nPosition, (wFlags And MF_BYPOSITION) <> 0, owner)
        If owner Is Nothing Then Return 0
        If idx < 0 Then idx = owner.Items.Count
        owner.Items.Insert(idx, Menu_NewItem(wFlags, wIDNewItem, lpNewItem))
        Return 1
    End Function

    Public Function ModifyMenu_Str(ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByRef lpString As String) As Integer
        Dim owner As GdiMenu = Nothing
        Dim idx As Integer = Menu_Find(hMenu, nPosition, (wFlags And MF_BYPOSITION) <> 0, owner)
        If idx < 0 Then Return 0
        owner.Items(idx) = Menu_NewItem(wFlags, wIDNewItem, lpString)
        Return 1
    End Function

    ''' <summary>
    ''' lpString is ignored and the item keeps its old text. In Windows, this form of the call
    ''' passes a bitmap handle (MF_BITMAP) or item data (MF_OWNERDRAW), which the item then shows or
    ''' carries.
    ''' </summary>
    Public Function ModifyMenu_Lng(ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal wIDNewItem As Integer, ByVal lpString As Integer) As Integer
        Dim owner As GdiMenu = Nothing
        Dim idx As Integer = Menu_Find(hMenu, nPosition, (wFlags And MF_BYPOSITION) <> 0, owner)
        If idx < 0 Then Return 0
        Dim text As String = owner.Items(idx).Text
        owner.Items(idx) = Menu_NewItem(wFlags, wIDNewItem, text)
        Return 1
    End Function

    Public Function DeleteMenu(ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer) As Integer
        Dim owner As GdiMenu = Nothing
        Dim idx As Integer = Menu_Find(hMenu, nPosition, (wFlags And MF_BYPOSITION) <> 0, owner)
        If idx < 0 Then Return 0
        If owner.Items(idx).SubMenu <> 0 Then DestroyMenu(owner.Items(idx).SubMenu)
        owner.Items.RemoveAt(idx)
        Return 1
    End Function

    ''' <summary>
    ''' The bitmaps are ignored, and the call only reports whether the item exists. Windows draws
    ''' them as the item's check-mark images.
    ''' </summary>
    Public Function SetMenuItemBitmaps(ByVal hMenu As Integer, ByVal nPosition As Integer, ByVal wFlags As Integer, ByVal hBitmapUnchecked As Integer, ByVal hBitmapChecked As Integer) As Integer
        Dim owner As GdiMenu = Nothing
        Return If(Menu_Find(hMenu, nPosition, (wFlags And MF_BYPOSITION) <> 0, owner) < 0, 0, 1)
    End Function

    Public Function CheckMenuRadioItem(ByVal hMenu As Integer, ByVal un1 As Integer, ByVal un2 As Integer, ByVal un3 As Integer, ByVal un4 As Integer) As Integer
        ' Items un1 to un2 are unchecked, un3 gets the radio check.
        Dim m As GdiMenu = Menu_Get(hMenu)
        If m Is Nothing Then Return 0
        Dim byPos As Boolean = (un4 And MF_BYPOSITION) <> 0
        Dim hit As Boolean = False
        For i As Integer = 0 To m.Items.Count - 1
            Dim key As Integer = If(byPos, i, m.Items(i).ID)
            If key >= Math.Min(un1, un2) AndAlso key <= Math.Max(un1, un2) Then
                If key = un3 Then
                    m.Items(i).Flags = m.Items(i).Flags Or MF_CHECKED Or MFT_RADIOCHECK
                    hit = True
                Else
                    m.Items(i).Flags = m.Items(i).Flags And Not MF_CHECKED
                End If
            End If
        Next
        Return If(hit, 1, 0)
    End Function

    Public Function CheckMenuItem(ByVal hMenu As Integer, ByVal wIDCheckItem As Integer, ByVal wCheck As Integer) As Integer
        Dim owner As GdiMenu = Nothing
        Dim idx As Integer = Menu_Find(hMenu, wIDCheckItem, (wCheck And MF_BYPOSITION) <> 0, owner)
        If idx < 0 Then Return -1
        Dim old As Integer = owner.Items(idx).Flags And MF_CHECKED
        owner.Items(idx).Flags = (owner.Items(idx).Flags And Not MF_CHECKED) Or (wCheck And MF_CHECKED)
        Return old
    End Function

    ''' <summary>
    ''' Only the flag is stored, and hWnd is ignored. Windows redraws the item highlighted in that
    ''' window's menu bar.
    ''' </summary>
    Public Function HiliteMenuItem(ByVal hWnd As Integer, ByVal hMenu As Integer, ByVal wIDHiliteItem As Integer, ByVal wHilite As Integer) As Integer
        Dim owner As GdiMenu = Nothing
        Dim idx As Integer = Menu_Find(hMenu, wIDHiliteItem, (wHilite And MF_BYPOSITION) <> 0, owner)
        If idx < 0 Then Return 0
        owner.Items(idx).Flags = (owner.Items(idx).Flags And Not MF_HILITE) Or (wHilite And MF_HILITE)
        Return 1
    End Function

    Public Function EnableMenuItem(ByVal hMenu As Integer, ByVal wIDEnableItem As Integer, ByVal wEnable As Integer) As Integer
        Dim owner As GdiMenu = Nothing
        Dim idx As Integer = Menu_Find(hMenu, wIDEnableItem, (wEnable And MF_BYPOSITION) <> 0, owner)
        If idx < 0 Then Return -1
        Dim old As Integer = owner.Items(idx).Flags And (MF_GRAYED Or MF_DISABLED)
        owner.Items(idx).Flags = (owner.Items(idx).Flags And Not (MF_GRAYED Or MF_DISABLED)) Or (wEnable And (MF_GRAYED Or MF_DISABLED))
        Return old
    End Function

    Public Function SetMenuDefaultItem(ByVal hMenu As Integer, ByVal uItem As Integer, ByVal fByPos As Integer) As Integer
        Dim m As GdiMenu = Menu_Get(hMenu)
        If m Is Nothing Then Return 0
        If fByPos <> 0 AndAlso uItem >= 0 AndAlso uItem < m.Items.Count Then uItem = m.Items(uItem).ID
        m.DefaultID = uItem
        Return 1
    End Function

    Public Function GetSubMenu(ByVal hMenu As Integer, ByVal nPos As Integer) As Integer
        Dim m As GdiMenu = Menu_Get(hMenu)
        If m Is Nothing OrElse nPos < 0 OrElse nPos >= m.Items.Count Then Return 0
        Return m.Items(nPos).SubMenu
    End Function

    Public Function GetMenuItemID(ByVal hMenu As Integer, ByVal nPos As Integer) As Integer
        Dim m As GdiMenu = Menu_Get(hMenu)
        If m Is Nothing OrElse nPos < 0 OrElse nPos >= m.Items.Count Then Return -1
        If m.Items(nPos).SubMenu <> 0 Then Return -1
        Return m.Items(nPos).ID
    End Function

    Public Function GetMenuState(ByVal hMenu As Integer, ByVal wID As Integer, ByVal wFlags As Integer) As Integer
        Dim owner As GdiMenu = Nothing
        Dim idx As Integer = Menu_Find(hMenu, wID, (wFlags And MF_BYPOSITION) <> 0, owner)
        If idx < 0 Then Return -1
        Dim it As GdiMenuItem = owner.Items(idx)
        If it.SubMenu <> 0 Then
            Dim sm As GdiMenu = Menu_Get(it.SubMenu)
            Dim n As Integer = If(sm Is Nothing, 0, sm.Items.Count)
            Return (n << 8) Or (it.Flags And &HFF) Or MF_POPUP
        End If
        Return it.Flags And &HFFFF
    End Function

    Public Function GetMenuString(ByVal hMenu As Integer, ByVal wIDItem As Integer, ByRef lpString As String, ByVal nMaxCount As Integer, ByVal wFlag As Integer) As Integer
        Dim owner As GdiMenu = Nothing
        Dim idx As Integer = Menu_Find(hMenu, wIDItem, (wFlag And MF_BYPOSITION) <> 0, owner)
        If idx < 0 Then Return 0
        Dim text As String = owner.Items(idx).Text
        If nMaxCount > 0 AndAlso text.Length > nMaxCount - 1 Then text = text.Substring(0, nMaxCount - 1)
        If lpString IsNot Nothing AndAlso lpString.Length > text.Length Then
            lpString = text & Chr(0) & lpString.Substring(text.Length + 1)
        Else
            lpString = text
        End If
        Return text.Length
    End Function

    Public Function GetMenuItemCount(ByVal hMenu As Integer) As Integer
        Dim m As GdiMenu = Menu_Get(hMenu)
        If m Is Nothing Then Return -1
        Return m.Items.Count
    End Function

    Private Sub Menu_Fill(ByVal items As ToolStripItemCollection, ByVal m As GdiMenu, ByVal chosen As Integer())
        For Each it As GdiMenuItem In m.Items
            If (it.Flags And MF_SEPARATOR) <> 0 Then
                items.Add(New ToolStripSeparator())
                Continue For
            End If
            ' A tab becomes spaces, where Windows aligns the text after a tab in a separate
            ' column. A radio-check item shows an ordinary check mark, not the bullet Windows
            ' draws.
            Dim tsi As New ToolStripMenuItem(Replace(it.Text, vbTab, "    "))
            tsi.Enabled = (it.Flags And (MF_GRAYED Or MF_DISABLED)) = 0
            tsi.Checked = (it.Flags And MF_CHECKED) <> 0
            If it.ID = m.DefaultID AndAlso it.SubMenu = 0 Then tsi.Font = New Font(tsi.Font, FontStyle.Bold)
            If it.SubMenu <> 0 Then
                Dim sm As GdiMenu = Menu_Get(it.SubMenu)
                If sm IsNot Nothing Then Menu_Fill(tsi.DropDownItems, sm, chosen)
            Else
                Dim id As Integer = it.ID
                AddHandler tsi.Click, Sub() chosen(0) = id
            End If
            items.Add(tsi)
        Next
    End Sub

    Public Function TrackPopupMenu_NoUDT(ByVal hMenu As Integer, ByVal wFlags As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal nReserved As Integer, ByVal hWnd As Integer, ByRef lprc As Byte) As Integer
        ' Shows the menu at screen point X, Y and waits until it closes. With TPM_RETURNCMD
        ' (&H100) the chosen item's ID is returned, 0 when none was chosen.
        Dim m As GdiMenu = Menu_Get(hMenu)
        If m Is Nothing Then Return 0
        Dim chosen() As Integer = {0}
        Using cms As New ContextMenuStrip()
            Menu_Fill(cms.Items, m, chosen)
            Dim closed As Boolean = False
            AddHandler cms.Closed, Sub() closed = True
            cms.Show(New Point(X, Y))
            While Not closed AndAlso cms.Visible
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Application.DoEvents()
        End Using
        ' Nothing is sent to hWnd here, where Windows sends the chosen command to it as WM_COMMAND
        ' when TPM_RETURNCMD is absent. The alignment flags and lprc are ignored as well.
        If (wFlags And &H100) <> 0 Then Return chosen(0)
        Return If(chosen(0) <> 0, 1, 0)
    End Function

    Public Function GetCursorPos_NoUDT(ByRef lpPoint As Byte) As Integer
        Dim p As Point = Cursor.Position
        Gdi_WriteInt32(lpPoint, 0, p.X)
        Gdi_WriteInt32(lpPoint, 4, p.Y)
        Return 1
    End Function

    Public Function SetForegroundWindow(ByVal hWnd As Integer) As Integer
        ' Only windows of this program's WinForms controls are found, and any other handle returns
        ' 0. Windows can also bring another process's window forward.
        Dim c As Control = Control.FromHandle(New IntPtr(hWnd))
        If c Is Nothing Then Return 0
        Dim f As Form = c.FindForm()
        If f IsNot Nothing Then f.Activate()
        Return 1
    End Function

    Public Function PostMessage(ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        Return 1
    End Function

    Public Function PostMessage_Long(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        Return New IntPtr(1)
    End Function

    Public Function SendMessage_Long(ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef LParam As Integer) As Integer
        Return 0
    End Function

    Public Function SendMessage_Long(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByRef lParam As IntPtr) As IntPtr
        Return IntPtr.Zero
    End Function

    Public Function SendMessageTimeout(ByVal hWnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer, ByVal fuFlags As Integer, ByVal uTimeout As Integer, ByRef lpdwResult As Integer) As Integer
        lpdwResult = 0
        Return 1
    End Function

    '------------------------ gdi32 font resources -----------------------

    Private fontResources As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Public Function AddFontResourceEx(ByVal lpFileName As String, ByVal dwFl As Integer, ByVal pdv As Integer) As Integer
        ' Several files may be joined by "|" (a Type 1 .pfm|.pfb pair); the count of fonts added is
        ' returned, 0 when none could be read.
        Dim key As String = Menu_Text(lpFileName)
        ' dwFl is ignored, and the fonts stay private to this process, whereas Windows shares them
        ' with other programs unless FR_PRIVATE is set. The count is of new families, so a file
        ' whose family is already loaded, such as a bold face, returns 0 and is not recorded.
        ' Windows counts each font added.
        Dim before As Integer = privateFonts.Families.Length
        For Each fn As String In key.Split("|"c)
            If fn <> "" AndAlso IO.File.Exists(fn) AndAlso Not fn.EndsWith(".pfm", StringComparison.OrdinalIgnoreCase) Then
                Try
                    privateFonts.AddFontFile(fn)
                Catch
                End Try
            End If
        Next
        Dim added As Integer = privateFonts.Families.Length - before
        If added > 0 Then fontResources(key) = added
        Return added
    End Function

    Public Function AddFontResource(ByVal lpFileName As String) As Integer
        Return AddFontResourceEx(lpFileName, 0, 0)
    End Function

    Public Function RemoveFontResourceEx(ByVal lpFileName As String, ByVal dwFl As Integer, ByVal pdv As Integer) As Integer
        ' A PrivateFontCollection cannot drop one file; the font stays usable until the program ends.
        Dim key As String = Menu_Text(lpFileName)
        If Not fontResources.ContainsKey(key) Then Return 0
        fontResources.Remove(key)
        Return 1
    End Function

End Module
