Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.IO

Partial Module modAFPviewer

    ''' <summary>
    ''' Zero-based; only the first AFPvwr_FileResCount entries are valid.
    ''' </summary>
    Public AFPvwr_FileResArray() As String
    Public AFPvwr_FileResCount As Integer
    ''' <summary>
    ''' Zero-based by page, so page n's offset is at index n - 1.
    ''' </summary>
    Public AFPvwr_FilePageOffsets() As Long
    Public AFPvwr_FilePageCount As Integer

    Public AFPvwr_FileName As String
    Public AFPvwr_FileTitle As String

    Public AFPvwr_AFPresPath As String
    Public AFPvwr_AFPresSubPaths As String

    Public AFPvwr_CurrStatus As String
    Public AFPvwr_IsProcessing As Boolean
    Public AFPvwr_StopExtract As Boolean

    Public AFPvwr_NoErrReport As Boolean

    Private modAFP As New clsAFP

    Private modConvert_AFP2XML As New clsConvert_AFP2XML

    'last search made through frmFind (Find Again repeats it)
    Public AFPvwr_SearchText As String = ""
    Public AFPvwr_SearchMatchCase As Boolean
    Public AFPvwr_SearchUP As Boolean

    ''' <summary>
    ''' Returns the name of a new temporary file (the caller deletes it when done).
    ''' </summary>
    Public Function AFPvwr_GetTempFileName() As String
        AFPvwr_GetTempFileName = TempFile_GetTempFile()
    End Function

    ''' <summary>
    ''' Downloads resName from the FTP site of the resource settings into the resource path.
    ''' Returns False when no FTP site is set or the download fails.
    ''' </summary>
    Private Function AFPvwr_GetFTPresource(ByVal resName As String, ByVal ftpTimeoutSecs As Integer) As Boolean
        Dim sURL As String, sDestFN As String

        If AFPvwr_FTPaddress = "" Then Return False

        sURL = "ftp://" & AFPvwr_FTPaddress
        If AFPvwr_FTPport <> "" Then sURL = sURL & ":" & AFPvwr_FTPport
        sURL = sURL & "/" & AFPvwr_FTPpath
        If VB.Right(sURL, 1) <> "/" Then sURL = sURL & "/"
        sDestFN = AFPvwr_AFPresPath
        If VB.Right(sDestFN, 1) <> "\" Then sDestFN = sDestFN & "\"

        ' A timeout of 0 or less waits the usual 100 seconds.
        If ftpTimeoutSecs < 1 Then ftpTimeoutSecs = 100
        Try
            My.Computer.Network.DownloadFile(sURL & resName, sDestFN & resName, AFPvwr_FTPuserName, AFPvwr_FTPpassword, False, ftpTimeoutSecs * 1000, True)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    '## resPath_SubDirArray is zero-based
    Private Function AFPvwr_FindExternalResource(ByVal resName As String, ByVal resType As String, ByRef resPath_SubDirArray() As String, ByVal resPath_SubDirCount As Integer, ByRef retDownloadedFromFTP As Boolean) As Boolean
        ' Search order: the resource path, then each subdirectory in array order, then FTP, then a
        ' retry with the second character of the name set to "0". The first hit returns at once.
        Dim sTempPath As String, sDir As String, sFileName As String
        Dim sBaseName As String
        Dim bFound As Boolean = False
        Dim i As Integer

        ' Cleared first so the caller's flag is never left set by an earlier call.
        retDownloadedFromFTP = False

        sTempPath = AFPvwr_AFPresPath


        If VB.Right(sTempPath, 1) <> "\" Then sTempPath = sTempPath & "\"

        ' Only the base name is matched, with any extension. The resType argument is used only in
        ' the message.
        If Dir_FindFirstFile(sTempPath, resName & ".*") <> "" Then
            'Find any file with resName
            bFound = True
            GoTo FindExt_Exit
        End If

        'Now look in all subdirs
        For i = 0 To resPath_SubDirCount - 1
            ' Subdirectory entries are joined onto the resource path. Only the first
            ' resPath_SubDirCount entries are read.
            sDir = sTempPath & resPath_SubDirArray(i)
            If VB.Right(sDir, 1) <> "\" Then sDir = sDir & "\"

            If Dir_FindFirstFile(sDir, resName & ".*") <> "" Then
                'Find any file with resName
                bFound = True
                GoTo FindExt_Exit
            End If
        Next i

        'Else see if retrieve from FTP site
        bFound = AFPvwr_GetFTPresource(resName, 0)

        If bFound Then
            retDownloadedFromFTP = True
            GoTo FindExt_Exit
        End If

        'Else check for a NULL version of resName (if 2nd char of resName <> '0')
        If VB.Mid(resName, 2, 1) <> "0" Then

            sBaseName = resName
            ' The Mid statement replaces in place and keeps the length: "S1ABC" becomes "S0ABC".
            Mid(sBaseName, 2, 1) = "0"

            ' The retry name already has "0" in position 2, so the nested call skips this branch
            ' and the recursion stops after one level. retDownloadedFromFTP is passed through, so
            ' an FTP hit on the "0" name is still reported to the caller.
            bFound = AFPvwr_FindExternalResource(sBaseName, resType, resPath_SubDirArray, resPath_SubDirCount, retDownloadedFromFTP)

            If bFound Then
                bFound = True
                GoTo FindExt_Exit
            Else
                ' Only the outer call can prompt, because the nested "0" call never enters this
                ' branch. A name that already has "0" in position 2 and is not found returns False
                ' with no message. Answering No sets AFPvwr_NoErrReport, which silences every
                ' later prompt while it stays True.
                If Not AFPvwr_NoErrReport Then
                    Dim iMsg As Integer
                    iMsg = AFPvwr_ShowMsgBox("Missing " & resType & " Resource '" & resName & "'." & vbCrLf & vbCrLf & "Do you want to continue to see these messages for this file?", MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.DefaultButton2, "Missing Resource")
                    If iMsg = vbNo Then AFPvwr_NoErrReport = True
                End If
                bFound = False
                GoTo FindExt_Exit
            End If
        End If

FindExt_Exit:

        AFPvwr_FindExternalResource = bFound

    End Function

    ''' <summary>
    ''' The comparison is an exact string match over the first AFPvwr_FileResCount entries.
    ''' </summary>
    Public Function AFPvwr_FindInLineResource(ByVal resName As String, ByVal checkForZEROversion As Boolean) As Boolean
        Dim bFound As Boolean = False
        Dim i As Integer

        For i = 0 To AFPvwr_FileResCount - 1
            If AFPvwr_FileResArray(i) = resName Then
                bFound = True
                Exit For
            End If
        Next i

        ' resName is ByVal, so setting its second character to "0" changes only the local copy.
        ' The second scan runs only after the exact name misses.
        If Not bFound And checkForZEROversion Then
            'Else check for a NULL version of resName
            Mid(resName, 2, 1) = "0"

            For i = 0 To AFPvwr_FileResCount - 1
                If AFPvwr_FileResArray(i) = resName Then
                    bFound = True
                    Exit For
                End If
            Next i
        End If


        AFPvwr_FindInLineResource = bFound

FindInlineRes_Exit:

    End Function

    ''' <summary>
    ''' Returns the text of the first &lt;STRING&gt; line that contains searchText, or "" when
    ''' nothing matches or the file is empty. Lines are trimmed, so tags must begin a line.
    ''' </summary>
    Private Function AFPvwrXML_FindTextLine(ByVal afpXMLfileName As String, ByVal searchText As String, ByVal compMethod As VB.CompareMethod) As String
        Dim sFirstLine As String
        Dim FileNum As Integer
        Dim sData As String
        Dim iFontNum As Integer, iPos As Integer, iPosY As Integer
        Dim iSize As Integer
        Dim sText As String = ""
        Dim sSpace As String

        sFirstLine = ""

        FileNum_OpenINPUT(afpXMLfileName, FileNum)

        Do
            ' Checked before each read, so an empty file is never read from.
            If FileNum_IsEOF(FileNum) Then Exit Do

            sData = ""
            FileNum_Input_GetLineString(FileNum, -1, sData)

            sData = Trim(sData)

            If Left(sData, 6) = "<TEXT " Then
                AFPvwrXML_GetTextProps(sData, iFontNum, iSize, iPos, iPosY)
            ElseIf Left(sData, 8) = "<STRING>" Then
                AFPvwrXML_GetTextString(sData, sText)

                If InStr(1, sText, searchText, compMethod) Then
                    'Found on this line
                    sFirstLine = sText

                    Exit Do
                End If

            End If

        Loop While Not FileNum_IsEOF(FileNum)

        ' Runs after both the match exit and end of file, so the file is always closed.
        FileNum_Close((FileNum))

        AFPvwrXML_FindTextLine = sFirstLine

    End Function

    ''' <summary>
    ''' Worked example with {10,20,30,40} and a count of 4. Finding 30 returns 2. Finding 25 returns
    ''' 2, the slot before 30. Finding 50 returns 4, one past the last item. Finding 5 returns 0.
    ''' </summary>
    Public Function ArrayLsorted_FindItemPos(ByRef lngArray() As Integer, ByVal lngArrayItemCount As Integer, ByVal lngToFindPos As Integer) As Integer
        'binary searching algorithm (list is assumed sorted)
        'Returns pos of searched item found, else pos of insert to keep list sorted

        Dim pLow As Integer, pHigh As Integer, pMid As Integer
        Dim retVal As Integer
        Dim i As Integer
        Dim lbnd As Integer = 0
        Dim ubnd As Integer = -1

        ' LBound and UBound fail on an array that was never allocated. The defaults lbnd 0 and
        ' ubnd -1 then force the early return of 0.
        On Error Resume Next
        lbnd = LBound(lngArray)
        ubnd = UBound(lngArray)
        On Error GoTo 0

        If ubnd < lbnd Then
            ArrayLsorted_FindItemPos = 0
            Exit Function
        End If

        If lngArrayItemCount < 1 Then
            ArrayLsorted_FindItemPos = 0

            Exit Function
        End If


        pLow = lbnd
        ' Only the first lngArrayItemCount items are searched, counted from lbnd, so spare
        ' capacity after them is ignored.
        pHigh = (lngArrayItemCount - 1) + lbnd

FindIt1:
        ' Fix truncates, so the lower middle is taken. With low 2 and high 3, mid is 2.
        pMid = VB.Fix((pHigh + pLow) / 2)

        If lngArray(pMid) > lngToFindPos Then
            retVal = -1
        ElseIf lngArray(pMid) < lngToFindPos Then
            retVal = 1
        Else
            retVal = 0
        End If

        Select Case retVal
            Case 1
                pLow = pMid + 1
                ' Crossing the bounds means the item is larger than everything in range, so pLow
                ' is returned as the insert position. It can equal the item count, which means
                ' append.
                If pLow > pHigh Then
                    pMid = pLow
                    Exit Select
                End If
                GoTo FindIt1

            Case -1
                ' pHigh moves to pMid, not pMid - 1, because pMid may itself be the insert slot
                ' when no equal item exists.
                pHigh = pMid
                If pHigh = pLow Then Exit Select
                GoTo FindIt1

            Case 0
        End Select

        'RETURN
        ArrayLsorted_FindItemPos = pMid

    End Function

    Public Sub AFPvwr_ConvertPages_2_XML(ByVal startPage As Integer, ByVal endPage As Integer, ByVal outputDir As String, ByVal createMultiPageFile As Boolean)
        Dim i As Integer, iRetV As Integer
        Dim sFileTitle As String
        Dim sFileName As String
        Dim lngSegLen As Long, iBytesRead As Integer
        Dim pageOffset As Long
        Dim resPath As String

        ' Cleared at the start so a stop flag left over from an earlier run does not carry into
        ' this one.
        AFPvwr_StopExtract = False

        If Right(outputDir, 1) <> "\" Then outputDir = outputDir & "\"

        sFileTitle = AFPvwr_FileTitle

        AFPvwr_CurrStatus = "Converting AFP to XML..."
        AFPvwr_IsProcessing = True
        AFPvwr_UpdateStatus()

        ' startPage and endPage are 1-based, while AFPvwr_FilePageOffsets is zero-based, hence the
        ' -1.
        pageOffset = AFPvwr_FilePageOffsets(startPage - 1)

        ' Resources for the whole range are checked once, before any file is written.
        AFPvwr_VerifyPageResources(pageOffset, endPage - startPage + 1)

        resPath = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths

        ' One file is built from a start offset plus a page count, so the pages are read as a
        ' contiguous run from startPage.
        If createMultiPageFile Or startPage = endPage Then
            'Create ONE file or only ONE page selected
            iRetV = modConvert_AFP2XML.Convert_AFPtoXML(AFPvwr_FileName, pageOffset, endPage - startPage + 1, resPath, outputDir & sFileTitle & ".XML")
        Else
            'Create page oriented files
            For i = startPage - 1 To endPage - 1

                pageOffset = AFPvwr_FilePageOffsets(i)

                ' "####00000000" pads to at least 8 digits. Page 7 becomes "_Pg00000007", so the
                ' names sort in page order.
                iRetV = modConvert_AFP2XML.Convert_AFPtoXML(AFPvwr_FileName, pageOffset, 1, resPath, outputDir & sFileTitle & "_Pg" & VB6.Format(i + 1, "####00000000") & ".XML")

            Next i
        End If

        AFPvwr_IsProcessing = False

    End Sub

    Public Sub AFPvwr_ConvertPages_2_XML_NEW(ByVal startPage As Integer, ByVal endPage As Integer, ByVal outputDir As String, ByVal createMultiPageFile As Boolean, ByVal useThumbsSel As Boolean)
        Dim i As Integer, n As Integer, iRetV As Integer
        Dim sFileTitle As String
        Dim sFileName As String
        Dim lngSegLen As Long, iBytesRead As Integer
        Dim pageOffset As Long
        Dim resPath As String

        Dim iPage As Integer, iPageMin As Integer, iPageMax As Integer
        Dim iPagesCnt As Integer, iPagesListOffset() As Long, iPagesList() As Integer, iPagesRepeat() As Integer

        AFPvwr_StopExtract = False

        If Right(outputDir, 1) <> "\" Then outputDir = outputDir & "\"

        sFileTitle = AFPvwr_FileTitle

        AFPvwr_CurrStatus = "Converting AFP to XML..."
        AFPvwr_IsProcessing = True
        AFPvwr_UpdateStatus()

        iPageMin = 999999999
        iPageMax = -1

        ' Sized up front from the selection count. Each branch below resizes the arrays to its own
        ' length.
        ReDim iPagesList(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
        ReDim iPagesListOffset(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
        ReDim iPagesRepeat(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)

        If useThumbsSel Then
            'xtract selected pages ONLY - not just those displayed

            If frmThumbs.ListViewThumbs.SelectedItems.Count > 0 Then
                'for each selected item, extract the corresponding page (assume page #'s sorted in Delimited List)
                ReDim iPagesList(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
                ReDim iPagesListOffset(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
                ReDim iPagesRepeat(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
                For n = 0 To frmThumbs.ListViewThumbs.SelectedIndices.Count - 1
                    ' Selected list positions are used directly as zero-based page indexes, so
                    ' thumbnail n must stand for page n + 1. Offsets follow selection order.
                    iPagesList(n) = frmThumbs.ListViewThumbs.SelectedIndices.Item(n)
                    iPagesListOffset(n) = AFPvwr_FilePageOffsets(iPagesList(n))
                    iPagesRepeat(n) = 1

                    ' Min and max bound the span whose resources are checked. Indexes 2 and 9
                    ' verify 8 pages starting at the offset of index 2.
                    If iPagesList(n) < iPageMin Then iPageMin = iPagesList(n)
                    If iPagesList(n) > iPageMax Then iPageMax = iPagesList(n)

                Next
            Else
                MsgBox("No pages/thumbnails are selected to extract!", MsgBoxStyle.Critical, "AFPviewer")
                GoTo ExitHere
            End If
        Else
            'xtract every page from startPage thru endPage
            ReDim iPagesList(endPage - startPage)
            ReDim iPagesListOffset(endPage - startPage)
            ReDim iPagesRepeat(endPage - startPage)
            For iPage = 0 To endPage - startPage
                iPagesList(iPage) = startPage + iPage - 1
                iPagesListOffset(iPage) = AFPvwr_FilePageOffsets(iPagesList(iPage))
                iPagesRepeat(iPage) = 1
            Next

            iPageMin = startPage - 1
            iPageMax = endPage - 1
        End If

        pageOffset = AFPvwr_FilePageOffsets(iPageMin)

        AFPvwr_VerifyPageResources(pageOffset, iPageMax - iPageMin + 1)

        resPath = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths

        ' This test uses the page list, so it holds whether the pages come from the range or the
        ' thumbnail selection.
        If createMultiPageFile Or iPagesListOffset.Length = 1 Then
            'Create ONE file or only ONE page selected
            iRetV = modConvert_AFP2XML.Convert_AFPtoXML_PageArray(AFPvwr_FileName, iPagesListOffset, iPagesRepeat, iPagesListOffset.Length, resPath, outputDir & sFileTitle & ".XML")
        Else
            'Create page oriented files
            For n = 0 To iPagesListOffset.Length - 1
                pageOffset = iPagesListOffset(n)
                ' Files are numbered by page number. Selecting pages 3 and 7 writes _Pg00000003
                ' and _Pg00000007.
                iRetV = modConvert_AFP2XML.Convert_AFPtoXML(AFPvwr_FileName, pageOffset, 1, resPath, outputDir & sFileTitle & "_Pg" & VB6.Format(iPagesList(n) + 1, "####00000000") & ".XML")
            Next
        End If

ExitHere:
        AFPvwr_IsProcessing = False

    End Sub

    Public Sub AFPvwr_ConvertPages_2_AFP(ByVal startPage As Integer, ByVal endPage As Integer, ByVal outputDir As String, ByVal embedResources As Boolean, ByVal createMultiPageFile As Boolean, Optional ByVal cropWidth_Inches As Double = 0, Optional ByVal cropHeight_Inches As Double = 0)
        Dim i As Integer, iRetV As Integer
        Dim sFileTitle As String
        Dim sFileName As String
        Dim lngSegLen As Long, iBytesRead As Integer
        Dim pageOffset As Long

        AFPvwr_StopExtract = False

        If Right(outputDir, 1) <> "\" Then outputDir = outputDir & "\"

        sFileTitle = AFPvwr_FileTitle

        AFPvwr_CurrStatus = "Extracting AFP..."
        AFPvwr_IsProcessing = True
        AFPvwr_UpdateStatus()

        pageOffset = AFPvwr_FilePageOffsets(startPage - 1)

        ' A single output file is named like "Pages 3-7 from <title>.AFP".
        If createMultiPageFile Or startPage = endPage Then
            'Create ONE file for ALL pages
            iRetV = modAFP.AFPfile_ExtractPages2(AFPvwr_FileName, pageOffset, endPage - startPage + 1, outputDir & "Pages " & startPage & "-" & endPage & " from " & sFileTitle & ".AFP", embedResources, "", cropWidth_Inches, cropHeight_Inches, True)
        Else
            'Create page oriented files
            For i = startPage - 1 To endPage - 1

                pageOffset = AFPvwr_FilePageOffsets(i)

                iRetV = modAFP.AFPfile_ExtractPages2(AFPvwr_FileName, pageOffset, 1, outputDir & sFileTitle & "_Pg" & VB6.Format(i + 1, "####00000000") & ".AFP", embedResources, "", cropWidth_Inches, cropHeight_Inches, True)

            Next i
        End If

        AFPvwr_IsProcessing = False

    End Sub

    Public Sub AFPvwr_ConvertPages_2_AFP_NEW(ByVal startPage As Integer, ByVal endPage As Integer, ByVal outputDir As String, ByVal embedResources As Boolean, ByVal createMultiPageFile As Boolean, Optional ByVal cropWidth_Inches As Double = 0, Optional ByVal cropHeight_Inches As Double = 0, Optional ByVal useThumbsSel As Boolean = False)
        Dim i As Integer, n As Integer, iRetV As Integer
        Dim sFileTitle As String
        Dim sFileName As String
        Dim lngSegLen As Long, iBytesRead As Integer
        Dim pageOffset As Long, startPageOffset As Long

        Dim iPage As Integer, iPageMin As Integer, iPageMax As Integer
        Dim iPagesCnt As Integer, iPagesListOffset() As Long, iPagesList() As Integer, iPagesRepeat() As Integer

        AFPvwr_StopExtract = False

        If Right(outputDir, 1) <> "\" Then outputDir = outputDir & "\"

        sFileTitle = AFPvwr_FileTitle

        AFPvwr_CurrStatus = "Extracting AFP..."
        AFPvwr_IsProcessing = True
        AFPvwr_UpdateStatus()

        iPageMin = 999999999
        iPageMax = -1

        ReDim iPagesList(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
        ReDim iPagesListOffset(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
        ReDim iPagesRepeat(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)

        If useThumbsSel Then
            'xtract selected pages ONLY - not just those displayed

            If frmThumbs.ListViewThumbs.SelectedItems.Count > 0 Then
                'for each selected item, extract the corresponding page (assume page #'s sorted in Delimited List)
                ReDim iPagesList(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
                ReDim iPagesListOffset(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
                ReDim iPagesRepeat(frmThumbs.ListViewThumbs.SelectedIndices.Count - 1)
                For n = 0 To frmThumbs.ListViewThumbs.SelectedIndices.Count - 1
                    iPagesList(n) = frmThumbs.ListViewThumbs.SelectedIndices.Item(n)
                    iPagesListOffset(n) = AFPvwr_FilePageOffsets(iPagesList(n))
                    iPagesRepeat(n) = 1

                    If iPagesList(n) < iPageMin Then iPageMin = iPagesList(n)
                    If iPagesList(n) > iPageMax Then iPageMax = iPagesList(n)

                Next
            Else
                MsgBox("No pages/thumbnails are selected to extract!", MsgBoxStyle.Critical, "AFPviewer")
                GoTo ExitHere

            End If

        Else
            'xtract every page from startPage thru endPage
            ReDim iPagesList(endPage - startPage)
            ReDim iPagesListOffset(endPage - startPage)
            ReDim iPagesRepeat(endPage - startPage)
            For iPage = 0 To endPage - startPage
                iPagesList(iPage) = startPage + iPage - 1
                iPagesListOffset(iPage) = AFPvwr_FilePageOffsets(iPagesList(iPage))
                iPagesRepeat(iPage) = 1
            Next

            iPageMin = startPage - 1
            iPageMax = endPage - 1
        End If

        startPageOffset = AFPvwr_FilePageOffsets(iPageMin)
        pageOffset = AFPvwr_FilePageOffsets(startPage - 1)

        ' ExtractPages3 takes the explicit offset list, so the pages need not be contiguous. The
        ' file name is built from the lowest and highest pages in the list.
        If createMultiPageFile Or iPagesListOffset.Length = 1 Then
            'Create ONE file for ALL pages
            iRetV = modAFP.AFPfile_ExtractPages3(AFPvwr_FileName, iPagesListOffset, iPagesListOffset.Length, outputDir & "Pages " & (iPageMin + 1) & "-" & (iPageMax + 1) & " from " & sFileTitle & ".AFP", embedResources, "", cropWidth_Inches, cropHeight_Inches, True)
        Else
            'Create page oriented files
            For n = 0 To iPagesList.Length - 1

                pageOffset = iPagesListOffset(n)

                iRetV = modAFP.AFPfile_ExtractPages2(AFPvwr_FileName, pageOffset, 1, outputDir & sFileTitle & "_Pg" & VB6.Format(iPagesList(n) + 1, "####00000000") & ".AFP", embedResources, "", cropWidth_Inches, cropHeight_Inches, True)

            Next n
        End If

ExitHere:
        AFPvwr_IsProcessing = False

    End Sub

    ''' <summary>
    ''' One resource group file is written when fnSingleResGroup is set. Otherwise each resource
    ''' gets its own file.
    ''' </summary>
    Public Sub AFPvwr_ExtractResources(ByRef afpResourceNames_ASCII() As String, ByVal afpResourceCount As Integer, ByVal fnPrompt As Boolean, ByVal fnUseResName As Boolean, ByVal fnUseResNamePlus As Boolean, ByVal fnResExtension As String, ByVal fnResOutputPath As String, ByVal fnSingleResGroup As String)
        Dim i As Integer
        Dim sFile As String
        Dim iDestUnit As Integer, iDestUnitFileLen As Long
        Dim sStream As String
        Dim sResOutputPath As String
        Dim sResExtension As String
        Dim sResName_ASCII As String
        Dim bResult As Boolean
        Dim iMsg As Integer

        AFPvwr_IsProcessing = True

        sResOutputPath = fnResOutputPath
        If Right(sResOutputPath, 1) <> "\" Then sResOutputPath = sResOutputPath & "\"

        sResExtension = fnResExtension
        ' Adds a leading dot when missing: "res" becomes ".res".
        If Left(fnResExtension, 1) <> "." Then sResExtension = "." & sResExtension

        AFPvwr_StopExtract = False

        sFile = ""
        iDestUnit = -1
        sStream = ""

        If fnSingleResGroup <> "" Then
            sFile = CmDlgDLL_ShowSave("All Files         (*.*)", "*.*", frmMain, sResOutputPath, fnSingleResGroup & ".RES", True)
            'create the resGroup destination file
            FileNum_OpenOUTPUT(sFile, iDestUnit)

            ' *** Do "Begin Resource Group" Structured Field ***
            'build the initial " Begin Resource Group" SF record info that will include this resource 
            sStream = modAFP.AFP_BuildBRGstring(fnSingleResGroup)
            ' Binary positions are 1-based, so position 1 puts the Begin Resource Group at the
            ' start of the file.
            FileNum_Binary_PutString(iDestUnit, 1, sStream)

        End If

        For i = 0 To afpResourceCount - 1

            sResName_ASCII = afpResourceNames_ASCII(i)

            ' fnPrompt takes priority, then fnUseResName, then fnUseResNamePlus. If none is set,
            ' sFile keeps its earlier value.
            If fnPrompt Then
                'Prompt user for each Res output filename
                sFile = CmDlgDLL_ShowSave("All Files         (*.*)", "*.*", frmMain, sResOutputPath, sResName_ASCII & sResExtension, True)
            ElseIf fnUseResName Then
                'build Res output filename using only the res name and the output Res path
                sFile = sResOutputPath & sResName_ASCII
            ElseIf fnUseResNamePlus Then
                'build Res output filename using the res name, the prefix/suffix, and the output Res path
                sFile = sResOutputPath & sResName_ASCII & sResExtension
            End If

            ' A blank name, such as from a cancelled dialog, skips that resource without a
            ' message.
            If sFile <> "" Then

                If fnSingleResGroup = "" Then
                    bResult = modAFP.AFPread_ExtractResource(AFPvwr_FileName, sResName_ASCII, True, sFile, "", iDestUnit, False)
                Else
                    ' The final True appends the resource into the open group unit instead of its
                    ' own file.
                    bResult = modAFP.AFPread_ExtractResource(AFPvwr_FileName, sResName_ASCII, True, sFile, "", iDestUnit, True)
                End If

                If Not bResult Then
                    iMsg = AFPvwr_ShowMsgBox("Error extracting resource '" & sResName_ASCII & "'.", MsgBoxStyle.OkCancel + MsgBoxStyle.Critical, "Resource Extraction Error")
                    'NOTE: result values are 1 = OK, 2 = Cancel
                    If iMsg = 2 Then Exit For
                End If

            End If

            If AFPvwr_StopExtract Then Exit For

        Next i

        ' This runs after Cancel or a stop as well, so an opened group file is always closed with
        ' an End Resource Group.
        If fnSingleResGroup <> "" Then
            'finish up with the ResGroup destination file

            iDestUnitFileLen = FileNum_GetFileSize((iDestUnit))

            'append the " End Resource Group" Structured Field record
            'build the initial " End Resource Group" SF record info that will terminate this resGroup
            sStream = modAFP.AFP_BuildERGstring(fnSingleResGroup)
            ' Writes at file size + 1, the first byte past the end. A 100-byte file gets the End
            ' Resource Group at 101.
            FileNum_Binary_PutString(iDestUnit, iDestUnitFileLen + 1, sStream)

            FileNum_Close((iDestUnit))

        End If

        AFPvwr_IsProcessing = False

    End Sub

    Public Function AFPvwr_FindText(ByVal searchText As String, ByVal searchMatchCase As Boolean, ByVal searchStartPage As Integer, ByVal searchUP As Boolean, ByVal searchListResults As Boolean, ByVal searchJustOnePage As Boolean) As Boolean
        Dim i As Integer, myCount_Records As Integer
        Dim bFindResult As Boolean, sResPath As String
        Dim cmpMethod As VB.CompareMethod, iFoundXMLitemPos As Integer
        Dim sTempXMLfileName As String, sTextLine As String
        Dim asciiPageTextArray(0 To 0) As String, asciiPageTextCount As Integer, ebcdicSearchText As String, ascii2fieldSearchText As String
        Dim iPos As Integer, iLastSpace As Integer
        Dim bFirstPgFound As Boolean, iFirstPgFoundNum As Integer
        Dim iPageMax As Integer, iPageStepNum As Integer
        Dim pgOffset As Long

        If searchListResults Then
            'clear old search results list before beginning the next search
            frmFind.List1.Items.Clear()
            frmFind.Label4.Text = "Total Items Found:   0"
        End If

        If Not searchJustOnePage Then
            'update AFPviewer Status Strip
            AFPvwr_CurrStatus = "Searching..."
            AFPvwr_IsProcessing = True
            AFPvwr_UpdateStatus()
        End If

        If searchMatchCase = False Then
            cmpMethod = VB.CompareMethod.Text
        Else : cmpMethod = VB.CompareMethod.Binary
        End If


        If searchUP = False Then
            'searchDIRECTION = True   'To bottom
            iPageMax = AFPvwr_FilePageCount
            iPageStepNum = 1

        Else
            'searchDIRECTION = False  'To top
            iPageMax = 1
            iPageStepNum = -1
        End If

        sTempXMLfileName = AFPvwr_GetTempFileName()

        ' Each text line is tried three ways: as typed, converted to EBCDIC, and converted from
        ' EBCDIC to ASCII. This catches text stored in either encoding.
        ebcdicSearchText = modAFP.AFP_ascii2ebcdic_String(searchText)
        ascii2fieldSearchText = modAFP.AFP_ebcdic2ascii_String(searchText)

        bFirstPgFound = False
        iFirstPgFoundNum = -1

        sResPath = AFPvwr_AFPresPath & "; " & AFPvwr_AFPresSubPaths

        ' With searchJustOnePage, the loop makes a single pass over searchStartPage in either
        ' direction.
        If searchJustOnePage Then iPageMax = searchStartPage

        Dim j As Integer
        ' i is a zero-based page index, while searchStartPage is 1-based. Searching up from page 5
        ' visits indexes 4, 3, 2, 1, 0.
        For i = searchStartPage - 1 To iPageMax - 1 Step iPageStepNum

            ' Closing the find form ends a multi-page search at the next page.
            If Not frmFind.Visible And Not searchJustOnePage Then Exit For

            pgOffset = AFPvwr_FilePageOffsets(i)

            If frmFind.Visible Then
                AFPvwr_CurrStatus = "Searching Page # " & (i + 1) & "..."
            End If

            'Load the ASCII version of the TEXT controls on this page into the search array to be searched
            bFindResult = modAFP.AFPread_GetPageTextArray(AFPvwr_FileName, pgOffset, asciiPageTextArray, asciiPageTextCount, -1)

            For j = 0 To asciiPageTextCount - 1
                'search this page's text for the search text - if matches, set the flag
                iFoundXMLitemPos = 0
                iFoundXMLitemPos = VB.InStr(1, asciiPageTextArray(j), searchText, cmpMethod)   '## 1 means start at the beginning of the string
                If iFoundXMLitemPos = 0 Then iFoundXMLitemPos = VB.InStr(1, asciiPageTextArray(j), ebcdicSearchText, cmpMethod)
                If iFoundXMLitemPos = 0 Then iFoundXMLitemPos = VB.InStr(1, asciiPageTextArray(j), ascii2fieldSearchText, cmpMethod)

                ' The cheap raw-text scan gates the costly per-page XML conversion. The XML check
                ' below uses only the as-typed text, so a line matched only through an encoded
                ' form yields "" and is not counted.
                If iFoundXMLitemPos Then

                    '## Get the VelreVan XML of this page ########
                    bFindResult = modConvert_AFP2XML.Convert_AFPtoXML(AFPvwr_FileName, pgOffset, 1, sResPath, sTempXMLfileName)

                    '## Now a quick scan of the VelreVan XML file to identify & retrieve the single TEXT line of VelreVan XML which contains the searchText - no deconstruction needed...
                    sTextLine = AFPvwrXML_FindTextLine(sTempXMLfileName, searchText, cmpMethod)


                    If sTextLine <> "" Then
                        If searchJustOnePage Then
                            'ONLY need the search starting page so EXIT immediately (this is being used only to next LOCATE
                            'a successful search found in the next page of the FIND NEXT button search...)
                            iFirstPgFoundNum = i
                            bFirstPgFound = True

                            Exit For
                        Else
                            If searchListResults = False Then
                                'only need the first page match -  text was found on CURRENT page so EUREKA ! - find didnt fail after all...
                                bFirstPgFound = True
                                iFirstPgFoundNum = i

                                Exit For

                            Else
                                'still searching until end of file

                                'Find the col pos of the searchText itself - add one so includes the space preceeding the searchText
                                iPos = VB.InStr(1, sTextLine, searchText, cmpMethod)
                                'Now look backwards for a space (1 + leading space in " <string>...")
                                iLastSpace = 0
                                ' Backs up to the start of the word that holds the match. In
                                ' "Total overdue", searching "due" gives iPos 11 and the space at
                                ' 6, so the listing starts at 7 with "overdue". With no earlier
                                ' space, it starts at 1.
                                If iPos > 1 Then iLastSpace = VB.InStrRev(sTextLine, " ", iPos - 1, VB.CompareMethod.Binary)
                                If iLastSpace < 1 Then
                                    iLastSpace = 1
                                Else : iLastSpace = iLastSpace + 1
                                End If

                                'Print the page # and the selection text starting just after that last space then add it to the find results list
                                frmFind.List1.Items.Add(i + 1 & vbTab & VB.Mid(sTextLine, iLastSpace, 100))

                                frmFind.Label4.Text = "Total Items Found:   " & VB6.Format(frmFind.List1.Items.Count, "###,###,##0")

                                ' Leaves only the line loop, so each page adds at most one entry
                                ' (its first matching line) and the page loop goes on.
                                Exit For
                            End If

                        End If
                    End If

                End If
            Next j

            'update progress indicator every 10 pages searched
            myCount_Records += 1
            ' The counter is reset only after it passes 10, so DoEvents runs every 11th page. This
            ' lets the UI repaint and lets closing frmFind be seen by the check at the top of the
            ' loop.
            If myCount_Records > 10 Then
                myCount_Records = 0
                System.Windows.Forms.Application.DoEvents()
            End If

            If bFirstPgFound And Not searchListResults Then Exit For

        Next i

        'delete the temp XML file
        File_Delete(sTempXMLfileName)

        If Not searchJustOnePage Then
            'update status bar
            AFPvwr_IsProcessing = False
            AFPvwr_UpdateStatus()

            'Open search result page in viewer
            If searchListResults = False AndAlso iFirstPgFoundNum <> -1 Then
                ' Converts the zero-based index back to a 1-based page number.
                AFPvwr_OpenPage(AFPvwr_FileName, iFirstPgFoundNum + 1)
            End If

        End If

        ' In list mode bFirstPgFound is never set, so the return is False even when items were
        ' listed.
        AFPvwr_FindText = bFirstPgFound

    End Function

    ''' <summary>
    ''' Month 3 and day 22 become "March 22nd, &lt;year&gt;, &lt;time&gt;".
    ''' </summary>
    Public Function AFPvwr_GetFileModifiedDateTime(ByVal aFileName As String) As String

        Dim sDate As String, sTime As String
        Dim retStr As String

        sDate = File_GetDateModified(aFileName)
        sTime = File_GetTimeModified(aFileName)

        'NOTE: File_GetDate_Modified returns m/d/yyyy
        sDate = VB.Replace(sDate, "/", "-")

        Dim iPos As Integer, iMonth As Integer, iDay As Integer, iYear As Integer
        Dim sMonthDate As String

        'get the Month number first
        iPos = InStr(sDate, "-")
        ' Expects m-d-yyyy after the slash replacement. Val of a non-number gives 0.
        iMonth = Val(Left(sDate, iPos - 1))
        sDate = Mid(sDate, iPos + 1)

        'get the Day number second
        iPos = InStr(sDate, "-")
        iDay = Val(Left(sDate, iPos - 1))
        sDate = Mid(sDate, iPos + 1)

        'get the Year number third
        iYear = Val(sDate)

        'now reconstruct as "mmmm d", yyyy

        sMonthDate = ""
        ' A month outside 1 to 12 leaves the name empty.
        Select Case iMonth
            Case 1 : sMonthDate = "January"
            Case 2 : sMonthDate = "February"
            Case 3 : sMonthDate = "March"
            Case 4 : sMonthDate = "April"
            Case 5 : sMonthDate = "May"
            Case 6 : sMonthDate = "June"
            Case 7 : sMonthDate = "July"
            Case 8 : sMonthDate = "August"
            Case 9 : sMonthDate = "September"
            Case 10 : sMonthDate = "October"
            Case 11 : sMonthDate = "November"
            Case 12 : sMonthDate = "December"
        End Select

        sMonthDate = sMonthDate & " " & CStr(iDay)

        ' 11, 12 and 13 fall to Case Else and get "th".
        Select Case iDay
            Case 1 : sMonthDate = sMonthDate & "st, "
            Case 21 : sMonthDate = sMonthDate & "st, "
            Case 31 : sMonthDate = sMonthDate & "st, "
            Case 2 : sMonthDate = sMonthDate & "nd, "
            Case 22 : sMonthDate = sMonthDate & "nd, "
            Case 3 : sMonthDate = sMonthDate & "rd, "
            Case 23 : sMonthDate = sMonthDate & "rd, "
            Case Else : sMonthDate = sMonthDate & "th, "
        End Select

        sMonthDate = sMonthDate & CStr(iYear) & ", " & sTime

        retStr = sMonthDate

        Return retStr

    End Function

End Module
