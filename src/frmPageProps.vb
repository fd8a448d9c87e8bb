Option Strict Off
Option Explicit On

''' <summary>
''' File > Page Properties: the current page's number, name, offset, size and resolution, and the
''' resources it calls for.
''' </summary>
Friend Class frmPageProps
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rows are added only when AFPvwr_PageNum lies in 1 to AFPvwr_FilePageCount; any other page
    ''' number leaves the list empty. Each row holds a name and its value.
    ''' </summary>
    Private Sub frmPageProps_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim pgOffset As Long
        Dim modAFP As New clsAFP
        ' Each array starts with one empty element, so it is never Nothing when passed by
        ' reference. The matching count, not the array length, says how many entries are real.
        Dim reqCFs() As String = {""}, reqCPs() As String = {""}, reqCSs() As String = {""}, reqOVs() As String = {""}, reqPSs() As String = {""}, reqMMs() As String = {""}
        Dim reqCPCS_CPs() As String = {""}, reqCPCS_CSs() As String = {""}
        Dim reqCFcount As Integer, reqCPcount As Integer, reqCScount As Integer, reqOVcount As Integer, reqPScount As Integer, reqMMcount As Integer, reqCPCScount As Integer

        Me.Icon = frmMain.Icon

        lvwProps.Items.Clear()
        If AFPvwr_PageNum < 1 Or AFPvwr_PageNum > AFPvwr_FilePageCount Then Exit Sub
        ' Page numbers are 1-based and the offset table is 0-based, so page 3 reads
        ' AFPvwr_FilePageOffsets(2).
        pgOffset = AFPvwr_FilePageOffsets(AFPvwr_PageNum - 1)

        AddProp("Page", AFPvwr_PageNum & " of " & AFPvwr_FilePageCount)
        AddProp("Page Name", AFPvwr_PageName)
        AddProp("File Offset", CStr(pgOffset))
        AddProp("Width", AFPvwr_PageW & " units")
        AddProp("Height", AFPvwr_PageH & " units")
        AddProp("Resolution", AFPvwr_PageDPIx & " x " & AFPvwr_PageDPIy & " units per inch")
        ' Both resolutions must be positive before dividing. For example, 2550 units at 300 units
        ' per inch shows as "8.50".
        If AFPvwr_PageDPIx > 0 And AFPvwr_PageDPIy > 0 Then
            AddProp("Size", Format(AFPvwr_PageW / AFPvwr_PageDPIx, "0.00") & " x " & Format(AFPvwr_PageH / AFPvwr_PageDPIy, "0.00") & " inches")
        End If
        AddProp("Rotation", AFPvwr_PageCurrRotation & " degrees")

        'resources the page calls for
        modAFP.AFPread_GetPageRequirements(AFPvwr_FileName, pgOffset, 1, reqCFs, reqCFcount, reqCPs, reqCPcount, reqCSs, reqCScount, _
                                           reqOVs, reqOVcount, reqPSs, reqPScount, reqMMs, reqMMcount, reqCPCS_CPs, reqCPCS_CSs, reqCPCScount, _
                                           True, False, AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths)
        ' Only the first count entries of each array are shown, so a count of 0 adds no row and
        ' the empty starting element never appears.
        AddPropList("Coded Font", reqCFs, reqCFcount)
        AddPropList("Code Page", reqCPs, reqCPcount)
        AddPropList("Character Set", reqCSs, reqCScount)
        AddPropList("Overlay", reqOVs, reqOVcount)
        AddPropList("Page Segment", reqPSs, reqPScount)
        AddPropList("Medium Map", reqMMs, reqMMcount)
    End Sub

    ''' <summary>
    ''' The name goes in the first column and the value in its first subitem.
    ''' </summary>
    Private Sub AddProp(ByVal propName As String, ByVal propValue As String)
        lvwProps.Items.Add(propName).SubItems.Add(propValue)
    End Sub

    Private Sub AddPropList(ByVal propName As String, ByRef propValues() As String, ByVal propCount As Integer)
        Dim i As Integer
        ' Runs no times when propCount is 0. Every entry gets its own row under the same name.
        For i = 0 To propCount - 1
            AddProp(propName, propValues(i))
        Next i
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
