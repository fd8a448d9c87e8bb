Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Interop

''' <summary>
''' The viewer's members behind its other screens: the settings page, the page object inspector,
''' the object render window, spell check, resource manager, TLE browser and thumbnails.
''' </summary>
Partial Module modAFPviewer

    ''' <summary>
    ''' The page frmSettings opens on: 0 Resources, 1 PDF Font Map, 2 Printing, 3 Slide Show.
    ''' </summary>
    Public AFPvwr_Settings_DefIdx As Integer

    '------------------------------------------------------------------------------
    ' Page objects (frmPageObjects)
    '------------------------------------------------------------------------------

    ''' <summary>
    ''' One page object as the inspector shows it: the object with its coordinates relative to its
    ''' container and in page coordinates, the control that stands for it and its tree node.
    ''' </summary>
    Public Class AFPvwr_PgObjectInfo
        Public relObj As XMLprnObjectTreeNode
        Public absObj As XMLprnObj
        Public ctrlOnScreen As Control
        Public nodeInTree As TreeNode
    End Class

    ''' <summary>
    ''' The object control last right-clicked, which the context menu's commands act on.
    ''' </summary>
    Public AFPvwr_PgObjRightClicked As Control

    ''' <summary>
    ''' Blinks a control's back colour three times and leaves its own colour in place.
    ''' </summary>
    Public Sub AFPvwr_FlashControl(ByVal ctrl As Control, ByVal flashColor As Color)
        Dim i As Integer
        Dim oldColor As Color = ctrl.BackColor
        For i = 1 To 3
            ctrl.BackColor = flashColor
            ctrl.Refresh()
            System.Threading.Thread.Sleep(80)
            ctrl.BackColor = oldColor
            ctrl.Refresh()
            System.Threading.Thread.Sleep(80)
        Next i
    End Sub

    ''' <summary>
    ''' Reads the current page's objects (page, text runs and rules, from the page's XML) and shows
    ''' each as a control on pbxObjects, scaled to its width, and as a node in the tree.
    ''' </summary>
    Public Sub AFPvwr_DisplayPageObjects_AsControls(ByVal pbxObjects As PictureBox, ByVal tvwObjects As TreeView, ByVal ttTips As ToolTip)
        Dim tmpXMLfile As String, xmlLines() As String, xmlLine As String
        Dim pgObj As New XMLprnObjectTreeNode
        Dim subObj As XMLprnObjectTreeNode = Nothing
        Dim i As Integer, x1 As Double, y1 As Double, x2 As Double, y2 As Double
        Dim pgOffset As Long

        AFPvwr_DisplayPageObjects_DisposeSubObjects(pbxObjects)
        tvwObjects.Nodes.Clear()
        If AFPvwr_FileName = "" Or AFPvwr_PageNum < 1 Then Exit Sub

        'convert page to XML file
        pgOffset = AFPvwr_FilePageOffsets(AFPvwr_PageNum - 1)
        tmpXMLfile = AFPvwr_GetTempFileName()
        modConvert_AFP2XML.Convert_AFPtoXML(AFPvwr_FileName, pgOffset, 1, AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths, tmpXMLfile)
        xmlLines = System.IO.File.ReadAllLines(tmpXMLfile)
        AFPvwr_KillTempFile(tmpXMLfile)

        'the page is the root object
        pgObj.objType = XMLprn_ObjType.Page
        pgObj.objPrnOffset = pgOffset
        pgObj.objRect_Pixels = New RectangleF(0, 0, AFPvwr_PageW, AFPvwr_PageH)
        pgObj.dpiX = AFPvwr_PageDPIx
        pgObj.dpiY = AFPvwr_PageDPIy

        For i = 0 To xmlLines.Length - 1
            xmlLine = Trim(xmlLines(i))
            If VB.Left(xmlLine, 6) = "<PAGE " Then
                pgObj.objName = AFPvwrXML_GetAttr(xmlLine, "Name")
                If Val(AFPvwrXML_GetAttr(xmlLine, "DPIX")) > 0 Then
                    pgObj.dpiX = Val(AFPvwrXML_GetAttr(xmlLine, "DPIX"))
                    pgObj.dpiY = Val(AFPvwrXML_GetAttr(xmlLine, "DPIY"))
                    pgObj.objRect_Pixels = New RectangleF(0, 0, Val(AFPvwrXML_GetAttr(xmlLine, "Width")), Val(AFPvwrXML_GetAttr(xmlLine, "Height")))
                End If
            ElseIf VB.Left(xmlLine, 6) = "<TEXT " Then
                'the text run is placed at its baseline start; its box rises from there
                subObj = New XMLprnObjectTreeNode
                subObj.objType = XMLprn_ObjType.Text
                subObj.objRect_Pixels = New RectangleF(Val(AFPvwrXML_GetAttr(xmlLine, "X")), Val(AFPvwrXML_GetAttr(xmlLine, "Y")), Val(AFPvwrXML_GetAttr(xmlLine, "Width")), Val(AFPvwrXML_GetAttr(xmlLine, "Height")))
                subObj.txtBaselineOffset = subObj.objRect_Pixels.Height
                subObj.objRotationX = Val(AFPvwrXML_GetAttr(xmlLine, "Rotation"))
                subObj.objRotationY = (subObj.objRotationX + 90) Mod 360
                subObj.foreColor = Val(AFPvwrXML_GetAttr(xmlLine, "RGB"))
                subObj.fntCodedFont = AFPvwrXML_GetAttr(xmlLine, "CodedFont")
                subObj.fntCodePage = AFPvwrXML_GetAttr(xmlLine, "CodePage")
                subObj.fntCharSet = AFPvwrXML_GetAttr(xmlLine, "CharSet")
                subObj.objName = subObj.fntCodedFont
            ElseIf VB.Left(xmlLine, 8) = "<STRING>" And Not IsNothing(subObj) Then
                AFPvwrXML_GetTextString(xmlLine, subObj.txtString)
                subObj.txtString = System.Net.WebUtility.HtmlDecode(subObj.txtString)
            ElseIf VB.Left(xmlLine, 7) = "</TEXT>" And Not IsNothing(subObj) Then
                subObj.objParent = pgObj
                subObj.dpiX = pgObj.dpiX
                subObj.dpiY = pgObj.dpiY
                pgObj.subObjects.Add(subObj)
                subObj = Nothing
            ElseIf VB.Left(xmlLine, 6) = "<RECT " Then
                x1 = Val(AFPvwrXML_GetAttr(xmlLine, "X1")) : x2 = Val(AFPvwrXML_GetAttr(xmlLine, "X2"))
                y1 = Val(AFPvwrXML_GetAttr(xmlLine, "Y1")) : y2 = Val(AFPvwrXML_GetAttr(xmlLine, "Y2"))
                subObj = New XMLprnObjectTreeNode
                subObj.objType = XMLprn_ObjType.Rect
                subObj.objRect_Pixels = New RectangleF(Math.Min(x1, x2), Math.Min(y1, y2), Math.Abs(x2 - x1) + 1, Math.Abs(y2 - y1) + 1)
                subObj.foreColor = Val(AFPvwrXML_GetAttr(xmlLine, "RGB"))
                subObj.objParent = pgObj
                subObj.dpiX = pgObj.dpiX
                subObj.dpiY = pgObj.dpiY
                pgObj.subObjects.Add(subObj)
                subObj = Nothing
            End If
        Next i

        'show the page and its objects
        Dim pgScale As Double = pbxObjects.Width / Math.Max(1, pgObj.objRect_Pixels.Width)
        Dim rootNode As TreeNode = AFPvwr_DisplayPageObjects_AddObject(pgObj, Nothing, pbxObjects, tvwObjects, ttTips, pgScale)
        For i = 0 To pgObj.subObjects.Count - 1
            AFPvwr_DisplayPageObjects_AddObject(pgObj.subObjects(i), rootNode, pbxObjects, tvwObjects, ttTips, pgScale)
        Next i
        CType(rootNode.Tag, AFPvwr_PgObjectInfo).ctrlOnScreen.SendToBack()
        rootNode.Expand()
    End Sub

    Private Function AFPvwr_DisplayPageObjects_AddObject(ByVal theObj As XMLprnObjectTreeNode, ByVal parentNode As TreeNode, ByVal pbxObjects As PictureBox, ByVal tvwObjects As TreeView, ByVal ttTips As ToolTip, ByVal pgScale As Double) As TreeNode
        Dim pgObjInfo As New AFPvwr_PgObjectInfo
        Dim ctrl As Control
        Dim nodeText As String
        Dim frmPO As frmPageObjects

        pgObjInfo.relObj = theObj
        pgObjInfo.absObj = theObj.ToAbsoluteObject()

        Select Case theObj.objType
            Case XMLprn_ObjType.Page
                ctrl = New Panel
                ctrl.BackColor = Color.Transparent
                nodeText = "Page " & theObj.objName
            Case XMLprn_ObjType.Text
                ctrl = New Label
                ctrl.Text = theObj.txtString
                CType(ctrl, Label).BorderStyle = BorderStyle.FixedSingle
                ctrl.BackColor = Color.Transparent
                nodeText = "Text: " & theObj.txtString
            Case Else
                ctrl = New Panel
                ctrl.BackColor = Color.FromArgb(255, Color.FromArgb(theObj.foreColor))
                nodeText = "Rule"
        End Select

        With pgObjInfo.absObj.objRect_Pixels
            ctrl.SetBounds(.X * pgScale, .Y * pgScale, Math.Max(1, .Width * pgScale), Math.Max(1, .Height * pgScale))
        End With
        ctrl.Tag = pgObjInfo
        frmPO = TryCast(pbxObjects.FindForm(), frmPageObjects)
        If Not IsNothing(frmPO) Then ctrl.ContextMenuStrip = frmPO.mnuPgObjects
        AddHandler ctrl.MouseDown, AddressOf AFPvwr_DisplayPageObjects_MouseDown
        pbxObjects.Controls.Add(ctrl)
        ttTips.SetToolTip(ctrl, nodeText & "  (offset " & theObj.objPrnOffset & ")")
        pgObjInfo.ctrlOnScreen = ctrl

        If IsNothing(parentNode) Then
            pgObjInfo.nodeInTree = tvwObjects.Nodes.Add(nodeText)
        Else
            pgObjInfo.nodeInTree = parentNode.Nodes.Add(nodeText)
        End If
        pgObjInfo.nodeInTree.Tag = pgObjInfo

        Return pgObjInfo.nodeInTree
    End Function

    Private Sub AFPvwr_DisplayPageObjects_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = MouseButtons.Right Then AFPvwr_PgObjRightClicked = sender
    End Sub

    ''' <summary>
    ''' Removes and disposes the object controls placed on pbxObjects.
    ''' </summary>
    Public Sub AFPvwr_DisplayPageObjects_DisposeSubObjects(ByVal pbxObjects As PictureBox)
        Dim ctrl As Control
        Do While pbxObjects.Controls.Count > 0
            ctrl = pbxObjects.Controls(0)
            pbxObjects.Controls.RemoveAt(0)
            ctrl.Dispose()
        Loop
        AFPvwr_PgObjRightClicked = Nothing
    End Sub

    ''' <summary>
    ''' Returns the value of attrName='...' in a line of the page XML, or "".
    ''' </summary>
    Private Function AFPvwrXML_GetAttr(ByVal xmlLine As String, ByVal attrName As String) As String
        Dim p1 As Integer, p2 As Integer
        p1 = InStr(1, xmlLine, " " & attrName & "='", CompareMethod.Binary)
        If p1 = 0 Then Return ""
        p1 = p1 + Len(attrName) + 3
        p2 = InStr(p1, xmlLine, "'")
        If p2 = 0 Then Return ""
        Return Mid(xmlLine, p1, p2 - p1)
    End Function

    '------------------------------------------------------------------------------
    ' Object rendering (frmRender)
    '------------------------------------------------------------------------------

    ''' <summary>
    ''' The DC holding the rendered object at its own resolution; frmRender destroys it on close.
    ''' </summary>
    Public AFPexp_RenderTrueHDC As Integer
    Public AFPexp_RenderZoomPct As Double = 100
    Public AFPexp_RenderScaledDPIx As Integer
    Public AFPexp_RenderScaledDPIy As Integer
    ''' <summary>
    ''' frmRender's size when a resize began.
    ''' </summary>
    Public AFPexp_RenderSize As Size

    ''' <summary>
    ''' Draws the part of the rendered object that the scroll positions (0 to 100 percent) point at
    ''' into the picture box, at the zoom given.
    ''' </summary>
    Public Sub ObjRender_RedrawImage(ByVal zoomPct As Double, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer, ByVal pBox As PictureBox, ByVal leftPct As Double, ByVal topPct As Double)
        If AFPexp_RenderTrueHDC = 0 Then Exit Sub
        modDC.hDC_2_PicBox(AFPexp_RenderTrueHDC, pBox, zoomPct, imageDPIx, imageDPIy, leftPct, topPct)
    End Sub

    '------------------------------------------------------------------------------
    ' Spell check (frmSpellCheck)
    '------------------------------------------------------------------------------

    ''' <summary>
    ''' Checks each word of a page's text (pageNum is 1-based) with Word. The page text is taken as
    ''' EBCDIC or ASCII; words in capitals are checked only when checkUPPER is set. Each misspelled
    ''' word is listed once in aryErrors, and nErrCount is their number. Returns False when the
    ''' page cannot be read.
    ''' </summary>
    Public Function AFPvwr_SpellCheckPage_NEW(ByVal pageNum As Integer, ByVal textIsEBCDIC As Boolean, ByVal checkUPPER As Boolean, ByRef aryErrors() As String, ByRef nErrCount As Integer, ByVal wordApp As Word.Application) As Boolean
        Dim txtArray() As String = {""}
        Dim txtCount As Integer, i As Integer
        Dim txtLine As String
        Dim aWord As System.Text.RegularExpressions.Match

        nErrCount = 0
        ReDim aryErrors(0)
        If pageNum < 1 Or pageNum > AFPvwr_FilePageCount Then Return False

        If Not modAFP.AFPread_GetPageTextArray(AFPvwr_FileName, AFPvwr_FilePageOffsets(pageNum - 1), txtArray, txtCount) Then Return False

        For i = 0 To txtCount - 1
            txtLine = txtArray(i)
            If textIsEBCDIC Then txtLine = modAFP.AFP_ebcdic2ascii_String(txtLine)
            For Each aWord In System.Text.RegularExpressions.Regex.Matches(txtLine, "[A-Za-z]+('[A-Za-z]+)?")
                If Not checkUPPER And aWord.Value = UCase(aWord.Value) Then Continue For
                If Array.IndexOf(aryErrors, aWord.Value, 0, nErrCount) >= 0 Then Continue For
                If Not wordApp.CheckSpelling(aWord.Value) Then
                    ReDim Preserve aryErrors(nErrCount)
                    aryErrors(nErrCount) = aWord.Value
                    nErrCount = nErrCount + 1
                End If
            Next
        Next i

        Return True
    End Function

    '------------------------------------------------------------------------------
    ' Resource manager (frmResourceManager)
    '------------------------------------------------------------------------------

    ''' <summary>
    ''' Lists the file's in-line resources and the resources its pages call for in
    ''' frmResourceManager: name, type, in-line, referenced by a page, used, and the in-line offset.
    ''' </summary>
    Public Sub AFPvwr_ResAnalyzer_Load()
        Dim reqNames(6)() As String, reqCounts(6) As Integer, reqTypes() As String = {"Coded Font", "Code Page", "Character Set", "Overlay", "Page Segment", "Medium Map"}
        Dim usedNames(6)() As String, usedCounts(6) As Integer
        Dim cpcsCPs() As String = {""}, cpcsCSs() As String = {""}, cpcsCount As Integer
        Dim resPaths As String, resFileName As String, resOffset As Long, resType As Integer
        Dim i As Integer, k As Integer, itemX As ListViewItem
        Dim isReferenced As Boolean, isUsed As Boolean

        frmResourceManager.ListView1.Items.Clear()
        If AFPvwr_FileName = "" Or AFPvwr_FilePageCount < 1 Then Exit Sub

        AFPvwr_IsProcessing = True
        AFPvwr_CurrStatus = "Reading resources"
        resPaths = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths

        'resources the pages call for, and those that text on the pages really uses
        For k = 0 To 5 : reqNames(k) = New String() {""} : usedNames(k) = New String() {""} : Next k
        modAFP.AFPread_GetPageRequirements(AFPvwr_FileName, AFPvwr_FilePageOffsets(0), AFPvwr_FilePageCount, reqNames(0), reqCounts(0), reqNames(1), reqCounts(1), reqNames(2), reqCounts(2), reqNames(3), reqCounts(3), reqNames(4), reqCounts(4), reqNames(5), reqCounts(5), cpcsCPs, cpcsCSs, cpcsCount, True, False, resPaths)
        modAFP.AFPread_GetPageRequirements(AFPvwr_FileName, AFPvwr_FilePageOffsets(0), AFPvwr_FilePageCount, usedNames(0), usedCounts(0), usedNames(1), usedCounts(1), usedNames(2), usedCounts(2), usedNames(3), usedCounts(3), usedNames(4), usedCounts(4), usedNames(5), usedCounts(5), cpcsCPs, cpcsCSs, cpcsCount, True, True, resPaths)

        'in-line resources
        AFPvwr_FileResCount = 0
        modAFP.AFPread_GetFileResourceArray(AFPvwr_FileName, AFPvwr_FileResArray, AFPvwr_FileResCount)
        For i = 0 To AFPvwr_FileResCount - 1
            resFileName = "" : resOffset = 0 : resType = 0
            modAFP.AFPread_GetResourceInfo_ASCII(AFPvwr_FileName, AFPvwr_FileResArray(i), resFileName, resOffset, resType, "")
            isReferenced = False : isUsed = False
            For k = 0 To 5
                If AFPvwr_ResAnalyzer_InList(reqNames(k), reqCounts(k), AFPvwr_FileResArray(i)) Then isReferenced = True
                If AFPvwr_ResAnalyzer_InList(usedNames(k), usedCounts(k), AFPvwr_FileResArray(i)) Then isUsed = True
            Next k
            itemX = frmResourceManager.ListView1.Items.Add(AFPvwr_FileResArray(i))
            itemX.SubItems.Add(modAFP.AFP_GetResourceTypeString(resType))
            itemX.SubItems.Add("Yes")
            itemX.SubItems.Add(IIf(isReferenced, "Yes", "No"))
            itemX.SubItems.Add(IIf(isUsed, "Yes", "No"))
            itemX.SubItems.Add(CStr(resOffset))
        Next i

        'referenced resources that are not in-line
        For k = 0 To 5
            For i = 0 To reqCounts(k) - 1
                If Not AFPvwr_ResAnalyzer_InList(AFPvwr_FileResArray, AFPvwr_FileResCount, reqNames(k)(i)) Then
                    itemX = frmResourceManager.ListView1.Items.Add(reqNames(k)(i))
                    itemX.SubItems.Add(reqTypes(k))
                    itemX.SubItems.Add("No")
                    itemX.SubItems.Add("Yes")
                    itemX.SubItems.Add(IIf(AFPvwr_ResAnalyzer_InList(usedNames(k), usedCounts(k), reqNames(k)(i)), "Yes", "No"))
                    itemX.SubItems.Add("")
                End If
            Next i
        Next k
        frmResourceManager.Label2.Text = "Resources:  " & frmResourceManager.ListView1.Items.Count

        AFPvwr_IsProcessing = False
    End Sub

    Private Function AFPvwr_ResAnalyzer_InList(ByRef nameList() As String, ByVal nameCount As Integer, ByVal resName As String) As Boolean
        Dim i As Integer
        If IsNothing(nameList) Then Return False
        For i = 0 To Math.Min(nameCount, nameList.Length) - 1
            If StrComp(Trim(nameList(i)), Trim(resName), CompareMethod.Text) = 0 Then Return True
        Next i
        Return False
    End Function

    '------------------------------------------------------------------------------
    ' TLE browser (frmTLEs)
    '------------------------------------------------------------------------------

    ''' <summary>
    ''' Reads the TLEs of every page: for each page, its offset and name with its attribute names
    ''' and values.
    ''' </summary>
    Private Sub AFPvwr_GetFileTLEs(ByRef tleNames()() As String, ByRef tleValues()() As String, ByRef tleCounts() As Integer, ByRef pageNames() As String)
        Dim i As Integer, j As Integer
        Dim pgTLEnames() As String = {""}, pgTLEvalNames() As String = {""}, pgTLEvalDatas() As String = {""}

        ReDim tleNames(Math.Max(0, AFPvwr_FilePageCount - 1)), tleValues(Math.Max(0, AFPvwr_FilePageCount - 1))
        ReDim tleCounts(Math.Max(0, AFPvwr_FilePageCount - 1)), pageNames(Math.Max(0, AFPvwr_FilePageCount - 1))
        For i = 0 To AFPvwr_FilePageCount - 1
            modAFP.AFPread_GetPageTLEarray(AFPvwr_FileName, AFPvwr_FilePageOffsets(i), pgTLEnames, pgTLEvalNames, pgTLEvalDatas, tleCounts(i), pageNames(i))
            If modAFP.AFP_IsTextEbcdic(pageNames(i)) Then pageNames(i) = modAFP.AFP_ebcdic2ascii_String(pageNames(i))
            ReDim tleNames(i)(Math.Max(0, tleCounts(i) - 1)), tleValues(i)(Math.Max(0, tleCounts(i) - 1))
            For j = 0 To tleCounts(i) - 1
                'the attribute's name, and its value
                tleNames(i)(j) = Trim(pgTLEvalNames(j))
                tleValues(i)(j) = Trim(pgTLEvalDatas(j))
                If modAFP.AFP_IsTextEbcdic(tleNames(i)(j)) Then tleNames(i)(j) = Trim(modAFP.AFP_ebcdic2ascii_String(tleNames(i)(j)))
                If modAFP.AFP_IsTextEbcdic(tleValues(i)(j)) Then tleValues(i)(j) = Trim(modAFP.AFP_ebcdic2ascii_String(tleValues(i)(j)))
            Next j
            If i Mod 100 = 0 Then System.Windows.Forms.Application.DoEvents()
        Next i
    End Sub

    ''' <summary>
    ''' Fills the tree with one node per page that has TLEs, holding a "name = value" node for each;
    ''' every node's Name is the page's file offset.
    ''' </summary>
    Public Sub AFPvwr_FillTreeWithTLEs_ByPage(ByVal tvwTLEs As TreeView)
        Dim tleNames()() As String = Nothing, tleValues()() As String = Nothing, tleCounts() As Integer = Nothing, pageNames() As String = Nothing
        Dim i As Integer, j As Integer, pgNode As TreeNode

        tvwTLEs.Nodes.Clear()
        If AFPvwr_FileName = "" Then Exit Sub
        AFPvwr_GetFileTLEs(tleNames, tleValues, tleCounts, pageNames)

        tvwTLEs.BeginUpdate()
        For i = 0 To AFPvwr_FilePageCount - 1
            If tleCounts(i) > 0 Then
                pgNode = tvwTLEs.Nodes.Add(CStr(AFPvwr_FilePageOffsets(i)), "Page " & (i + 1) & IIf(pageNames(i) <> "", "  (" & pageNames(i) & ")", ""))
                For j = 0 To tleCounts(i) - 1
                    pgNode.Nodes.Add(CStr(AFPvwr_FilePageOffsets(i)), tleNames(i)(j) & " = " & tleValues(i)(j))
                Next j
            End If
        Next i
        tvwTLEs.EndUpdate()
    End Sub

    ''' <summary>
    ''' Fills the tree with one node per TLE name, holding a node for each of its values; a value
    ''' node's Name is the file offset of the page it stands on.
    ''' </summary>
    Public Sub AFPvwr_FillTreeWithTLEs_ByValue(ByVal tvwTLEs As TreeView)
        Dim tleNames()() As String = Nothing, tleValues()() As String = Nothing, tleCounts() As Integer = Nothing, pageNames() As String = Nothing
        Dim i As Integer, j As Integer, nameNode As TreeNode

        tvwTLEs.Nodes.Clear()
        If AFPvwr_FileName = "" Then Exit Sub
        AFPvwr_GetFileTLEs(tleNames, tleValues, tleCounts, pageNames)

        tvwTLEs.BeginUpdate()
        For i = 0 To AFPvwr_FilePageCount - 1
            For j = 0 To tleCounts(i) - 1
                If tvwTLEs.Nodes.ContainsKey("TLE:" & tleNames(i)(j)) Then
                    nameNode = tvwTLEs.Nodes("TLE:" & tleNames(i)(j))
                Else
                    nameNode = tvwTLEs.Nodes.Add("TLE:" & tleNames(i)(j), tleNames(i)(j))
                End If
                nameNode.Nodes.Add(CStr(AFPvwr_FilePageOffsets(i)), tleValues(i)(j))
            Next j
        Next i
        tvwTLEs.EndUpdate()
    End Sub

    ''' <summary>
    ''' Lists the TLEs under a tree node (or the node itself when it has none) with the page each
    ''' stands on.
    ''' </summary>
    Public Sub AFPvwr_FillListWithTLEs(ByVal tleNode As TreeNode, ByVal lvwTLEs As ListView, ByVal clearList As Boolean)
        Dim subNode As TreeNode, itemX As ListViewItem
        Dim nodeList As New List(Of TreeNode)

        If clearList Then lvwTLEs.Items.Clear()
        If lvwTLEs.Columns.Count = 0 Then
            lvwTLEs.View = View.Details
            lvwTLEs.Columns.Add("TLE", 150)
            lvwTLEs.Columns.Add("Page", 60)
        End If
        If IsNothing(tleNode) Then Exit Sub

        If tleNode.Nodes.Count = 0 Then
            nodeList.Add(tleNode)
        Else
            For Each subNode In tleNode.Nodes
                nodeList.Add(subNode)
            Next
        End If

        For Each subNode In nodeList
            If Not IsNothing(subNode.Parent) AndAlso VB.Left(subNode.Parent.Name, 4) = "TLE:" Then
                itemX = lvwTLEs.Items.Add(subNode.Parent.Text & " = " & subNode.Text)
            Else
                itemX = lvwTLEs.Items.Add(subNode.Text)
            End If
            itemX.SubItems.Add(CStr(AFPvwr_GetPageIndexFromOffset(Val(subNode.Name)) + 1))
        Next
    End Sub

    '------------------------------------------------------------------------------
    ' Thumbnails (frmThumbs)
    '------------------------------------------------------------------------------

    ''' <summary>
    ''' Draws every page of the file as a thumbnail that fits the image list's size.
    ''' </summary>
    Public Sub AFPvwr_Thumbnails_Load()
        Dim i As Integer, pgOffset As Long, resPaths As String
        Dim pgW As Integer, pgH As Integer, pgDPIx As Integer, pgDPIy As Integer
        Dim outDC As Integer, outDPIx As Integer, outDPIy As Integer, outW As Integer, outH As Integer
        Dim thumbSize As Integer, imgStream As System.IO.MemoryStream

        AFPvwr_Thumbnails_Unload()
        If AFPvwr_FileName = "" Then Exit Sub

        AFPvwr_StopExtract = False
        AFPvwr_IsProcessing = True
        resPaths = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths
        thumbSize = frmThumbs.ImgListThumbs.ImageSize.Width
        frmThumbs.ListViewThumbs.BeginUpdate()
        For i = 0 To AFPvwr_FilePageCount - 1
            AFPvwr_CurrStatus = "Drawing thumbnail # " & (i + 1) & "..."
            pgOffset = AFPvwr_FilePageOffsets(i)
            modAFP.AFPread_GetPageInfo(AFPvwr_FileName, pgOffset, pgW, pgH, pgDPIx, pgDPIy, "", AFPvwr_AFPresPath)
            If pgW < 1 Or pgH < 1 Or pgDPIx < 1 Or pgDPIy < 1 Then pgW = 2040 : pgH = 2640 : pgDPIx = 240 : pgDPIy = 240

            'the page's longer side becomes the thumbnail size
            outDPIx = Math.Max(1, pgDPIx * thumbSize / Math.Max(pgW, pgH * pgDPIx / pgDPIy))
            outDPIy = Math.Max(1, pgDPIy * outDPIx / pgDPIx)
            outW = Math.Max(1, pgW * outDPIx / pgDPIx)
            outH = Math.Max(1, pgH * outDPIy / pgDPIy)
            outDC = modDC.hDC_Create(outW, outH, 24, RGB(255, 255, 255))
            modConvert_AFP2DC.Convert_AFPtoDC(AFPvwr_FileName, outDC, pgOffset, pgW, pgH, outDPIx, outDPIy, 0, 0, resPaths, clsAFP.AFP_BPG, AFPvwr_SpotColorOverride)

            imgStream = New System.IO.MemoryStream
            modDC.hDC_SaveToStream(outDC, imgStream, System.Drawing.Imaging.ImageFormat.Png)
            modDC.hDC_Destroy(outDC)
            imgStream.Position = 0
            frmThumbs.ImgListThumbs.Images.Add(Image.FromStream(imgStream))
            frmThumbs.ListViewThumbs.Items.Add("Page " & (i + 1), i)

            If AFPvwr_StopExtract Then Exit For
            If i Mod 10 = 0 Then System.Windows.Forms.Application.DoEvents()
        Next i
        frmThumbs.ListViewThumbs.EndUpdate()
        AFPvwr_IsProcessing = False
    End Sub

    ''' <summary>
    ''' Drops the thumbnails. A shown window stays for the next file's pages; a hidden one is closed
    ''' once no file is open, so that its next show loads them.
    ''' </summary>
    Public Sub AFPvwr_Thumbnails_Unload()
        frmThumbs.ListViewThumbs.Items.Clear()
        frmThumbs.ImgListThumbs.Images.Clear()
        If AFPvwr_FileName = "" And Not frmThumbs.Visible Then frmThumbs.Close()
    End Sub

End Module
