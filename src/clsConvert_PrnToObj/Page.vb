' Wraps one page of a print file held by a Document. The constructor asks the document's prvPrnObj
' for the page as a structured object tree, then flattens that tree into a list; the other methods
' read only these two results and the document's per-page arrays. GetPageText walks the flat list
' to join text objects, adding spaces by position. GetImage finds one object by its file offset in
' the tree and renders it to a bitmap, using the AFP or PCL converter depending on the file type.
Namespace clsConvert_PrnToObj

Public Class Page
    ''' <summary>
    ''' Root of the page tree; its rectangle and DPI describe the whole page, which is what
    ''' GetPageDimensions reports.
    ''' </summary>
    Protected pgObjTree As XMLprnObjectTreeNode = Nothing
    Private pgObjList As List(Of XMLprnObj) = Nothing
    Private pgIndex As Integer = -1
    Private pgDoc As Document = Nothing

    Public Sub New(inpDoc As Document, pgIdx As Integer)
        Dim Success As Boolean = True

        pgDoc = inpDoc

        ' The tree must be built first because the flattening call below takes it as input and
        ' fills pgObjList from it.
        Success = pgDoc.prvPrnObj.GetPage_Structured(pgIdx, pgObjTree)
        Success = pgDoc.prvPrnObj.GetPageSubObjects_Resolved(pgIdx, pgObjTree, pgObjList)

        pgIndex = pgIdx
    End Sub

    Public Function GetObjectTree() As XMLprnObjectTreeNode
        Return pgObjTree
    End Function

    ''' <summary>
    ''' Returns a new list so callers can change it without touching pgObjList; the tree root is
    ''' inserted at index 0, so the count is one more than the flat list.
    ''' </summary>
    Public Function GetObjectList() As List(Of XMLprnObj)
        Dim retList As New List(Of XMLprnObj)(pgObjList)
        Dim pgObj As New XMLprnObj
        pgObj = Me.pgObjTree
        retList.Insert(0, pgObj)
        Return retList
    End Function

    Public Sub GetPageDimensions(ByRef retSize_Inches As SizeF, ByRef retSize_Pixels As Size, ByRef retDPI_Pixels As Point)
        retSize_Pixels = New Size(pgObjTree.objRect_Pixels.Width, pgObjTree.objRect_Pixels.Height)
        retDPI_Pixels = New Point(pgObjTree.dpiX, pgObjTree.dpiY)
        ' Inches come from pixels divided by DPI, e.g. 2550 x 3300 pixels at 300 DPI gives 8.5 x
        ' 11.
        retSize_Inches = New SizeF(retSize_Pixels.Width / retDPI_Pixels.X, retSize_Pixels.Height / retDPI_Pixels.Y)
    End Sub

    Public Function GetPageInfo(ByRef retPgOffset As Long, ByRef retPageName As String, ByRef retPgIsBack As Boolean, ByRef retPgTrayNum As Integer, ByRef retPgMediaName As String, ByRef retPgDuplexType As Integer, ByRef retPgJog As Boolean) As Boolean
        Dim idx As Integer = pgIndex

        ' Page names, media names and jog flags are length-checked and fall back to "" or False;
        ' the other arrays are indexed directly, so pgIndex must lie within them.
        retPageName = If(idx < pgDoc.prvPrnObj.PRNobj_PageNames.Length, pgDoc.prvPrnObj.PRNobj_PageNames(idx), "")
        retPgIsBack = pgDoc.prvPrnObj.PRNobj_FilePageInfos_IsBack(idx)
        retPgTrayNum = pgDoc.prvPrnObj.PRNobj_FilePageInfos_TrayNum(idx)
        retPgMediaName = If(idx < pgDoc.prvPrnObj.PRNobj_FilePageInfos_MMapName.Length, pgDoc.prvPrnObj.PRNobj_FilePageInfos_MMapName(idx), "")
        retPgDuplexType = pgDoc.prvPrnObj.PRNobj_FilePageInfos_DuplexType(idx)
        retPgJog = If(idx < pgDoc.prvPrnObj.PRNobj_FilePageInfos_Jog.Length, pgDoc.prvPrnObj.PRNobj_FilePageInfos_Jog(idx), False)

        retPgOffset = pgDoc.prvPrnObj.PRNobj_FilePageOffsets(idx)

        Return True
    End Function

    Public Function GetPageText(Optional ByVal autoAddSpaces As Boolean = True, Optional ByVal ignoreWhiteText As Boolean = False) As String
        ' A rectangle starting at -20000 and extending Integer.MaxValue in each direction
        ' intersects every object on the page, so all text is returned.
        Dim selRect As New RectangleF(-20000, -20000, Integer.MaxValue, Integer.MaxValue)
        Return GetPageText(selRect, autoAddSpaces, ignoreWhiteText)
    End Function

    Public Function GetPageText(selRect As RectangleF, ByVal autoAddSpaces As Boolean, ByVal ignoreWhiteText As Boolean) As String
        Dim pgObjList As List(Of XMLprnObj) = Me.pgObjList

        Dim sb As New System.Text.StringBuilder

        ' Only read once sb is non-empty, by which point it already holds a real object's
        ' rectangle.
        Dim prevRect As New RectangleF(-1, -1, 1, 1)

        Dim i As Integer
        For i = 0 To pgObjList.Count - 1
            If (pgObjList(i).objType = XMLprn_ObjType.Text) Then
                If (pgObjList(i).foreColor = RGB(255, 255, 255)) Then
                    ' White text is skipped only when ignoreWhiteText is set, and then it also
                    ' leaves prevRect unchanged.
                    If (ignoreWhiteText) Then Continue For
                End If
                If (pgObjList(i).objRect_Pixels.IntersectsWith(selRect)) Then
                    If (autoAddSpaces) Then 'if auto add spaces is off, then just build the string without spaces or newlines
                        If sb.Length > 0 Then
                            ' No space is added after a hyphen or an existing space, so hyphenated
                            ' words rejoin and spaces never double.
                            If (sb(sb.Length - 1) <> "-") Then
                                If (sb(sb.Length - 1) <> " ") Then
                                    If pgObjList(i).objRect_Pixels.Y = prevRect.Y Then
                                        ' On the same Y, a space is added only for a gap wider
                                        ' than 40% of the previous height, e.g. prev X=100, width
                                        ' 50, height 20 gives Right 150 and threshold 158, so
                                        ' X=160 gets a space and X=155 does not.
                                        If (pgObjList(i).objRect_Pixels.X > prevRect.Right + prevRect.Height * 0.4) Then
                                            sb.Append(" ")

                                        ElseIf (pgObjList(i).objRect_Pixels.X < prevRect.Left) Then
                                            sb.Append(" ")
                                        End If
                                    Else
                                        ' A change of Y is joined with a space, not a newline.
                                        sb.Append(" ")
                                    End If
                                End If
                            End If
                        End If
                    End If
                    sb.Append(pgObjList(i).txtString)
                End If
                ' Updated for every text object that is not skipped, including ones outside
                ' selRect, so spacing follows page order rather than the selection.
                prevRect = New RectangleF(pgObjList(i).objRect_Pixels.Location, pgObjList(i).objRect_Pixels.Size)
            End If
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' The returned bitmap is the caller's to dispose.
    ''' </summary>
    Public Function GetImage(inpObjPrnOffset As Long) As Image
        Dim pgNum As Integer = 0

        Dim prnOffset As Long = inpObjPrnOffset

        Dim objInpFileName As String = pgDoc.prvPrnObj.PRNobj_FileName
        Dim objInpFileType As String = pgDoc.prvPrnObj.PRNobj_FileType

        Dim tmpNode As XMLprnObjectTreeNode = Nothing
        tmpNode = Me.GetObjectTree.FindSubObject(prnOffset)
        tmpNode.objRotationX = tmpNode.objRotationX
        ' Math.Abs keeps the bitmap size positive when the node's rectangle has a negative width
        ' or height.
        Dim tmpWidth As Integer = Math.Abs(CInt(tmpNode.objRect_Pixels.Width))
        Dim tmpHeight As Integer = Math.Abs(CInt(tmpNode.objRect_Pixels.Height))
        Dim isTransp_W As Integer = 0

        'Get DPI info
        Dim resX As Integer = tmpNode.dpiX
        Dim resY As Integer = tmpNode.dpiY

        Dim outputImg As Image = Nothing
        outputImg = New Bitmap(tmpWidth, tmpHeight, Imaging.PixelFormat.Format24bppRgb)
        Dim newDC As IntPtr
        If (objInpFileType = "AFP") Then

            Dim objRect As RectangleF = tmpNode.objRect_Pixels
            Dim bufferDC As Image = Nothing
            ' Sized from the page origin to the object's far corner so the object can be drawn at
            ' its page position, e.g. an object at (100,200) of 50x30 needs a 150x230 buffer.
            bufferDC = New Bitmap(objRect.X + tmpWidth, objRect.Y + tmpHeight, Imaging.PixelFormat.Format24bppRgb)
            Image_Clear(bufferDC, Color.White)

            pgDoc.objAFPtoDC.AFP2DC_GDIplus_DoBIMorBIIorBGRorBBC(objInpFileName, bufferDC, pgDoc.prvPrnObj.PRNobj_FileNum, inpObjPrnOffset, 0, pgDoc.prvPrnObj.PRNobj_FileSize,
                                                                 resX, resY, resX, resY,
                                                                 isTransp_W, 0, 0, "", -1)

            ' Copies just the object's rectangle out of the page-sized buffer into the output at
            ' 0,0.
            Image_CopySection(bufferDC, outputImg, objRect.X, objRect.Y, objRect.Right, objRect.Bottom,
                                  0, 0, -1, -1, False, False, &H8800C6, -1)
            bufferDC.Dispose()

        ElseIf (objInpFileType = "PCL") Then

            Image_Clear(outputImg, Color.White)
            newDC = pgDoc.objPCLtoDC.ConvertPCL_FileImageToDC(pgDoc.prvPrnObj.PRNobj_FileName, inpObjPrnOffset, tmpWidth, tmpHeight, pgDoc.prvPrnObj.PRNobj_FileNum, pgNum)
            outputImg.Dispose()
            ' A fresh bitmap of the object's size receives the copy from the converter's DC.
            outputImg = New Bitmap(tmpWidth, tmpHeight, Imaging.PixelFormat.Format24bppRgb)

            Image_CopyDCsection_GDIplus(newDC, outputImg, 0, 0, -1, -1, 0, 0, -1, -1, False, False, &H8800C6, -1)
            ' The DC returned by the converter is released here once its pixels are copied.
            hDC_Destroy(newDC)

        End If

        ' For file types other than AFP and PCL the blank bitmap is returned as is.
        Return outputImg
    End Function

End Class

End Namespace
