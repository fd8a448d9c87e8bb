' Wraps the Win32 menu API so forms can build, query, change, click and destroy menus by handle,
' working either by zero-based position or by command ID. Most functions forward one call and pass
' back its result, while a few combine calls: text lookup feeds the popup and search routines, and
' item state is rebuilt from Boolean options. Popup display fills raw byte buffers in place of
' POINT and RECT structures and decodes them with private helpers. Handles and IDs are plain
' Integers owned by the caller, who must keep positions and IDs consistent across inserts and
' deletes.
Option Strict Off
Option Explicit On
Module modMenu
	
	''' <summary>
	''' Byte sizes of a POINT (two 32-bit coordinates) and a RECT (four), matching the buffers
	''' allocated by the UDT_Init helpers.
	''' </summary>
	Private Const POINTAPI_UDTsize As Integer = 8
	Private Const RECT_UDTsize As Integer = 16
	
	''' <summary>
	''' TrackPopupMenu flags, combined with Or when the popup is shown.
	''' </summary>
	Private Const TPM_LEFTBUTTON As Integer = &H0
	Private Const TPM_RIGHTBUTTON As Integer = &H2
	Private Const TPM_LEFTALIGN As Integer = &H0
	Private Const TPM_CENTERALIGN As Integer = &H4
	Private Const TPM_RIGHTALIGN As Integer = &H8
	Private Const TPM_RETURNCMD As Integer = &H100
	
	Private Const WM_COMMAND As Integer = &H111
	
	''' <summary>
	''' Menu flags; the zero-valued ones (MF_BYCOMMAND, MF_STRING, MF_ENABLED, MF_UNCHECKED) are the
	''' defaults, so leaving them out has the same effect as passing them.
	''' </summary>
	Private Const MF_INSERT As Integer = &H0
	Private Const MF_CHANGE As Integer = &H80
	Private Const MF_APPEND As Integer = &H100
	Private Const MF_DELETE As Integer = &H200
	Private Const MF_REMOVE As Integer = &H1000
	Private Const MF_BYCOMMAND As Integer = &H0
	Private Const MF_BYPOSITION As Integer = &H400
	Private Const MF_SEPARATOR As Integer = &H800
	Private Const MF_ENABLED As Integer = &H0
	Private Const MF_GRAYED As Integer = &H1
	Private Const MF_DISABLED As Integer = &H2
	Private Const MF_UNCHECKED As Integer = &H0
	Private Const MF_CHECKED As Integer = &H8
	Private Const MF_USECHECKBITMAPS As Integer = &H200
	Private Const MF_STRING As Integer = &H0
	Private Const MF_BITMAP As Integer = &H4
	Private Const MF_OWNERDRAW As Integer = &H100
	Private Const MF_POPUP As Integer = &H10
	Private Const MF_MENUBARBREAK As Integer = &H20
	Private Const MF_MENUBREAK As Integer = &H40
	Private Const MF_UNHILITE As Integer = &H0
	Private Const MF_HILITE As Integer = &H80
	Private Const MF_SYSMENU As Integer = &H2000
	Private Const MF_HELP As Integer = &H4000
	Private Const MF_MOUSESELECT As Integer = &H8000
	
	
	''' <summary>
	''' Simulates a click by posting WM_COMMAND with the item's ID as wParam; posting returns at
	''' once, so the window handles the command later, not before this Sub ends.
	''' </summary>
	Sub hMenu_ClickItem_ByPos(ByVal hWnd As Integer, ByVal hMenu As Integer, ByVal itemPos As Integer)
		
		Dim retMnuID, retPost As Integer
		
		retMnuID = GetMenuItemID(hMenu, itemPos)
		retPost = PostMessage(hWnd, WM_COMMAND, retMnuID, 0)
		
	End Sub
	
	Sub hMenu_ClickItem_ByID(ByVal hWnd As Integer, ByVal hMenu As Integer, ByVal itemID As Integer)
		
		Dim retPost As Integer
		
		retPost = PostMessage(hWnd, WM_COMMAND, itemID, 0)
		
	End Sub
	
	''' <summary>
	''' Returns a menu-bar handle when makePopupMenu is False and a popup handle otherwise; 0 means
	''' creation failed.
	''' </summary>
	Function hMenu_Create(ByVal makePopupMenu As Boolean) As Integer
		
		If makePopupMenu = False Then
			hMenu_Create = CreateMenu()
		Else
			hMenu_Create = CreatePopupMenu()
		End If
		
	End Function
	
	Function hMenu_DeleteItem_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Integer
		
		hMenu_DeleteItem_ByPos = DeleteMenu(hMenu, itemPos, MF_BYPOSITION)
		
	End Function
	
	Function hMenu_DeleteItem_ByID(ByVal hMenu As Integer, ByVal itemID As Integer) As Integer
		
		hMenu_DeleteItem_ByID = DeleteMenu(hMenu, itemID, MF_BYCOMMAND)
		
	End Function
	
	''' <summary>
	''' Returns True at once for a zero handle; otherwise the result of DestroyMenu.
	''' </summary>
	Function hMenu_Destroy(ByVal hMenu As Integer) As Boolean
		
		'Continuously delete items until all are removed.
		'Then destroy the menu
		Dim retDelete As Integer
		
		If hMenu = 0 Then
			hMenu_Destroy = True
			Exit Function
		End If
		
		' Position 0 is deleted repeatedly because the remaining items shift down each time;
		' DeleteMenu returns 0 once no item is left, so an empty menu costs one failed call.
		Do 
			retDelete = DeleteMenu(hMenu, 0, MF_BYPOSITION)
		Loop Until retDelete = 0
		
		retDelete = DestroyMenu(hMenu)
		
		hMenu_Destroy = retDelete
		
	End Function
	
	''' <summary>
	''' Converts IsMenu's nonzero/zero result to True/False.
	''' </summary>
	Function hMenu_Exists(ByVal hMenu As Integer) As Boolean
		
		Dim X As Integer
		
		X = IsMenu(hMenu)
		hMenu_Exists = X
		
	End Function
	
	Function hMenu_GetMenuFromWindow(ByVal hWnd As Integer) As Integer
		
		hMenu_GetMenuFromWindow = GetMenu(hWnd)
		
	End Function
	
	Sub hMenu_InsertSubMenu(ByVal hMenu As Integer, ByVal hMenuPosition As Integer, ByVal hSubMenu As Integer, ByVal subMenuTitle As String)
		
		Dim result As Integer
		' MF_POPUP makes the ID argument carry the submenu handle; the item is inserted before
		' hMenuPosition, and Chr(0) terminates the title for the API.
		result = InsertMenu(hMenu, hMenuPosition, MF_BYPOSITION Or MF_POPUP, hSubMenu, subMenuTitle & Chr(0))
	End Sub
	
	Private Sub UDT_InitRECT(ByRef udtBytes As Byte()) '2 pairs of 2 long
		
		' Sixteen bytes, indexes 0 to 15, one RECT.
		ReDim udtBytes(15)
		
	End Sub
	
	Private Sub UDT_InitPOINTAPI(ByRef udtBytes As Byte()) 'two LONGs == 8 bytes
		
		' Eight bytes: X in bytes 0 to 3, Y in bytes 4 to 7.
		ReDim udtBytes(7)
		
	End Sub
	
	Function hMenu_AddMenuItem(ByVal hMenu As Integer, ByVal mnuText As String, ByRef retMnuID As Integer, Optional ByVal startID As Integer = 0) As Boolean
		
		Dim NewMnuPos, RetVal, posflags As Integer
		
		' The current count is the position the new item will take, since appending adds at the
		' end.
		NewMnuPos = GetMenuItemCount(hMenu)
		posflags = MF_BYPOSITION
		
		' A text of exactly "-" turns the item into a separator.
		If mnuText = "-" Then
			posflags = posflags Or MF_SEPARATOR
		End If
		
		' The requested ID is count + 1 + startID; for example, with 3 items and startID 100 the
		' new item gets position 3 and ID 104.
		RetVal = AppendMenu_Str(hMenu, posflags, NewMnuPos + 1 + startID, mnuText & Chr(0))
		
		If RetVal <> 0 Then
			' Reads back the ID stored at the new position; on failure the caller gets -1 and
			' False.
			retMnuID = GetMenuItemID(hMenu, NewMnuPos)
			hMenu_AddMenuItem = True
		Else
			retMnuID = -1
			hMenu_AddMenuItem = False
		End If
		
	End Function
	
	Function hMenu_GetItemText_ByID(ByVal hMenu As Integer, ByVal mnuItemID As Integer) As String
		
		Dim mnuBuffer As String
		Dim retMnuText As Integer
		' Text is read into a 250-character buffer, so longer item texts come back cut short.
		mnuBuffer = New String(Chr(0), 250)
		
		' Flag 0 means MF_BYCOMMAND; the return value is the number of characters copied, and 0
		' (empty item or not found) yields "".
		retMnuText = GetMenuString(hMenu, mnuItemID, mnuBuffer, Len(mnuBuffer), 0)
		
		If retMnuText > 0 Then
			hMenu_GetItemText_ByID = Left(mnuBuffer, retMnuText)
		Else
			hMenu_GetItemText_ByID = ""
		End If
		
	End Function
	
	Function hMenu_GetItemText_ByPos(ByVal hMenu As Integer, ByVal mnuItemPos As Integer) As String
		
		Dim mnuBuffer As String
		Dim retMnuText As Integer
		mnuBuffer = New String(Chr(0), 250)
		
		retMnuText = GetMenuString(hMenu, mnuItemPos, mnuBuffer, Len(mnuBuffer), MF_BYPOSITION)
		
		If retMnuText > 0 Then
			hMenu_GetItemText_ByPos = Left(mnuBuffer, retMnuText)
		Else
			hMenu_GetItemText_ByPos = ""
		End If
		
	End Function
	
	Function hMenu_ModifyMenuItem_ByID(ByVal hMenu As Integer, ByVal mnuItemID As Integer, ByVal mnuDisabled As Boolean, ByVal mnuDisabledAndGrayed As Boolean, ByVal mnuChecked As Boolean, ByVal mnuCheckedWithBullet As Boolean, ByVal mnuDefaultBold As Boolean) As Boolean
		' The current text is read first so the item keeps its caption when ModifyMenu rebuilds
		' it.
		Dim itemText As String = hMenu_GetItemText_ByID(hMenu, mnuItemID)
		Dim menustate As Integer = 0
		Dim modResult As Integer
		
		If mnuDisabledAndGrayed Then
			menustate = menustate Or MF_GRAYED
		End If
		If mnuDisabled Then
			menustate = menustate Or MF_DISABLED
		End If
		If mnuChecked Then
			menustate = menustate Or MF_CHECKED
		End If
		
		'Now change the menu items appearance
		modResult = ModifyMenu_Str(hMenu, mnuItemID, menustate, mnuItemID, itemText)
		
		' A range of one item with the same check ID draws a radio bullet on that item alone.
		If mnuCheckedWithBullet Then
			modResult = CheckMenuRadioItem(hMenu, mnuItemID, mnuItemID, mnuItemID, 0)
		End If
		
		If mnuDefaultBold Then
			modResult = SetMenuDefaultItem(hMenu, mnuItemID, 0)
		End If
		
		' The result reflects whichever call ran last.
		hMenu_ModifyMenuItem_ByID = CBool(modResult)
		
	End Function
	
	Function hMenu_SetItemText_ByID(ByVal hMenu As Integer, ByVal mnuItemID As Integer, ByVal mnuText As String) As Boolean
		
		Dim retMod As Integer
		retMod = ModifyMenu_Str(hMenu, mnuItemID, MF_BYCOMMAND, mnuItemID, mnuText & Chr(0))
		
		hMenu_SetItemText_ByID = retMod
		
	End Function
	
	Function hPopUpMenu_Show(ByVal ownerFormHWND As Integer, ByVal hMenu As Integer, ByRef selMnuItemID As Integer, ByRef selMnuItemText As String, Optional ByVal mnuOriginX As Integer = -1, Optional ByVal mnuOriginY As Integer = -1) As Boolean
		
		
		
		Dim retSFW As Integer
		' Bringing the owner to the foreground before tracking lets the popup close when the user
		' clicks elsewhere.
		retSFW = SetForegroundWindow(ownerFormHWND)
		
		Dim mnuUDT(0) As Byte
		Dim mnuFlags As Integer
		Dim mnuRECT() As Byte
		Dim retPMN As Integer
		Dim retPost As Integer
		
		' Only the pair (-1, -1) means use the cursor position; if just one coordinate is -1, it
		' is used as a real screen coordinate.
		If mnuOriginX = -1 And mnuOriginY = -1 Then
			UDT_InitPOINTAPI(mnuUDT)
			retSFW = GetCursorPos_NoUDT(mnuUDT(0))
			UDT_GetPOINTAPI_Info(mnuUDT, mnuOriginX, mnuOriginY)
		End If
		
		' TPM_RETURNCMD makes TrackPopupMenu return the chosen ID instead of posting WM_COMMAND,
		' and 0 when the menu is dismissed.
		mnuFlags = TPM_LEFTALIGN Or TPM_LEFTBUTTON Or TPM_RIGHTBUTTON Or TPM_RETURNCMD
		ReDim mnuRECT(0)
		UDT_InitRECT(mnuRECT)
		
		retPMN = TrackPopupMenu_NoUDT(hMenu, mnuFlags, mnuOriginX, mnuOriginY, 0, ownerFormHWND, mnuRECT(0))
		If retPMN > 0 Then
			selMnuItemID = retPMN
			selMnuItemText = hMenu_GetItemText_ByID(hMenu, retPMN)
			hPopUpMenu_Show = True
		Else
			selMnuItemID = -1
			selMnuItemText = ""
			hPopUpMenu_Show = False
		End If
		
		' Posts message 0 (WM_NULL) to the owner so the popup's dismissal is handled correctly the
		' next time it opens.
		retPost = PostMessage(ownerFormHWND, &H0, 0, 0)
		
	End Function
	
	Function hMenu_IsItemEnabled_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Boolean
		
		Dim itemState As Integer
		itemState = GetMenuState(hMenu, itemPos, MF_BYPOSITION)
		' Only the MF_DISABLED bit is tested; a grayed item lacking that bit reports enabled, and
		' a missing item returns -1 with every bit set, which reports not enabled.
		If (itemState And MF_DISABLED) Then
			hMenu_IsItemEnabled_ByPos = False
		Else
			hMenu_IsItemEnabled_ByPos = True
		End If
		
	End Function
	
	Function hMenu_IsItemEnabled_ByID(ByVal hMenu As Integer, ByVal itemID As Integer) As Boolean
		
		Dim itemState As Integer
		itemState = GetMenuState(hMenu, itemID, MF_BYCOMMAND)
		If (itemState And MF_DISABLED) Then
			hMenu_IsItemEnabled_ByID = False
		Else
			hMenu_IsItemEnabled_ByID = True
		End If
		
	End Function
	
	Function hMenu_GetSubMenuHWND_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Integer
		
		hMenu_GetSubMenuHWND_ByPos = GetSubMenu(hMenu, itemPos)
		
	End Function
	
	Function hMenu_FindItemPos_ByText(ByVal hMenu As Integer, ByVal itemText As String) As Integer
		
		' Ampersands are removed from both sides, so "&File" matches "File".
		itemText = Replace(itemText, "&", "")
		
		Dim menuItemCount As Integer = GetMenuItemCount(hMenu)
		Dim currItemText As String
		Dim menuTabCount As Integer
		Dim retVal As Integer = -1
		Dim Cntr As Integer
		
		For Cntr = 0 To menuItemCount - 1
			currItemText = hMenu_GetItemText_ByPos(hMenu, Cntr)
			'for popup menus, strip text before tab - if any
			menuTabCount = InStr(1, currItemText, vbTab)
			If menuTabCount > 0 Then currItemText = Left(currItemText, menuTabCount - 1)
			currItemText = Replace(currItemText, "&", "")
			
			' Case-insensitive compare; the first matching position wins, and -1 is returned when
			' none match.
			If StrComp(currItemText, itemText, vbTextCompare) = 0 Then
				retVal = Cntr
				Exit For
			End If
		Next
		hMenu_FindItemPos_ByText = retVal
		
	End Function
	
	Function hMenu_GetItemCount(ByVal hMenu As Integer) As Integer
		
		hMenu_GetItemCount = GetMenuItemCount(hMenu)
		
	End Function
	
	Function hMenu_GetItemID_ByPos(ByVal hMenu As Integer, ByVal itemPos As Integer) As Integer
		
		hMenu_GetItemID_ByPos = GetMenuItemID(hMenu, itemPos)
		
	End Function
	
	Private Sub UDT_GetPOINTAPI_Info(ByRef udtBytes As Byte(), ByRef udtX As Integer, ByRef udtY As Integer)
		
		' Copies bytes 0 to 3 into X and bytes 4 to 7 into Y, undoing the POINT layout filled by
		' the cursor query.
		CopyMemory_FromBYTEtoINT32(udtX, udtBytes(0), 4)
		CopyMemory_FromBYTEtoINT32(udtY, udtBytes(4), 4)
		
	End Sub
	
End Module
