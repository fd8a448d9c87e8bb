Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
''' <summary>
''' Find window opened by Edit>Find. Find Next goes to the next page holding the text (as Find Again
''' does); with "List all matches" every page holding it is listed, and a double-click on an entry
''' opens that page. A search runs only while this window is shown.
''' </summary>
Friend Class frmFind
	Inherits System.Windows.Forms.Form
	
	Private Sub frmFind_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Me.Icon = frmMain.Icon
		If AFPvwr_SearchText <> "" Then Combo1.Text = AFPvwr_SearchText
		Check1.Checked = AFPvwr_SearchMatchCase
		Option1.Checked = AFPvwr_SearchUP
		Option2.Checked = Not AFPvwr_SearchUP
	End Sub
	
	Public Sub Command1_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command1.Click
		Dim StartPage As Integer
		
		If Len(Combo1.Text) = 0 Or AFPvwr_FilePageCount < 1 Then Exit Sub
		
		AFPvwr_SearchText = Combo1.Text
		AFPvwr_SearchMatchCase = Check1.Checked
		AFPvwr_SearchUP = Option1.Checked
		' The text is kept at the top of the list for the next search.
		If Combo1.FindStringExact(AFPvwr_SearchText) < 0 Then Combo1.Items.Insert(0, AFPvwr_SearchText)
		
		If Check2.Checked Then
			' The list covers the whole file, from its first page (its last when searching up).
			If AFPvwr_SearchUP Then StartPage = AFPvwr_FilePageCount Else StartPage = 1
			AFPvwr_FindText(AFPvwr_SearchText, AFPvwr_SearchMatchCase, StartPage, AFPvwr_SearchUP, True, False)
		Else
			frmMain.mnuEdit_FindAgain_Click(Me, EventArgs.Empty)
		End If
	End Sub
	
	Private Sub Command2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Command2.Click
		Me.Close()
	End Sub
	
	Private Sub List1_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles List1.DoubleClick
		Dim sItem As String
		
		If List1.SelectedIndex < 0 Then Exit Sub
		' Each entry is the page number, a tab, then the matching text.
		sItem = List1.Items(List1.SelectedIndex)
		AFPvwr_OpenPage(AFPvwr_FileName, Val(VB.Left(sItem, InStr(sItem, vbTab) - 1)))
	End Sub
End Class
