' Builds a plain-text index of an AFP print file: for each page that carries a NOP comment it
' records the page's position, how many pages run until the next such page, and the comment text,
' then lists the font and page-segment names used. Convert_AFPtoIndexFile gets page offsets, NOP
' texts and resource lists from clsAFP, while Convert_AFPtoIndexFile_OLD walks the structured
' fields itself and gathers names into sorted, duplicate-free arrays through the ArraySsorted
' helpers. Both methods return True only after the closing EOF line is written.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports System.IO
Imports System.Text


Friend Class clsConvert_AFP2Index

    ''' <summary>
    ''' The clsAFP reader used by both index methods for page scanning, NOP decoding and EBCDIC
    ''' conversion.
    ''' </summary>
    Private modAFP As clsAFP

    Public Sub New()

        modAFP = New clsAFP

    End Sub

    ''' <summary>
    ''' A line is written only for a page whose NOP text is non-empty, so pages before the first NOP
    ''' page produce no line. Early exits leave the default False.
    ''' </summary>
    Public Function Convert_AFPtoIndexFile(ByVal afpFileName As String, ByVal indexFileName As String) As Boolean
        ' This function creates a text file that lists, for each page that starts a NOP comment,
        '   the page offset, the number of pages it covers and the comment text, followed by
        '   the fonts and page segments that the pages require.
        '
        ' FILE:<afp file name>
        ' <page offset>|<page count>|<NOP text>
        ' FONTS:<font>|<font>
        ' PSEGS:<pseg>|<pseg>
        ' EOF

        Dim fontList() As String
        Dim fontCount As Integer
        Dim codePageList() As String
        Dim codePageCount As Integer
        Dim charSetList() As String
        Dim charSetCount As Integer
        Dim overlayList() As String
        Dim overlayCount As Integer
        Dim psegList() As String
        Dim psegCount As Integer
        Dim objectList() As String
        Dim objectCount As Integer
        Dim imageList() As String
        Dim imageTypeList() As String
        Dim imageCount As Integer
        Dim pageOffsetArray() As Long
        Dim pageNOPArray() As String
        Dim pageCount As Integer
        Dim resSearchUpperBound As Integer
        Dim indexF As Integer
        Dim afpFileTitle As String
        Dim pageIdx As Integer
        Dim nextIdx As Integer
        Dim pageSpan As Integer
        Dim nopText As String
        Dim LineNum As Integer
        Dim Success As Boolean

        ' exit if the file isn't there
        If AFP2Index_FileExists(afpFileName) = False Then Exit Function

        ' exit if AFP file is not AFP formatted
        Success = modAFP.AFPfile_IsAFPDS(afpFileName)
        If Success = False Then Exit Function

        ReDim pageOffsetArray(0)
        ReDim pageNOPArray(0)

        ' GET START OFFSET AND NOP BY PAGE
        Success = modAFP.AFPfile_GetPageOffsetsAndNOPs(afpFileName, pageOffsetArray, pageCount, pageNOPArray, resSearchUpperBound, False)

        ReDim fontList(0)
        ReDim codePageList(0)
        ReDim charSetList(0)
        ReDim overlayList(0)
        ReDim psegList(0)
        ReDim objectList(0)
        ReDim imageList(0)
        ReDim imageTypeList(0)

        ' get the resources required by all of the pages
        Success = modAFP.AFPread_GetPageRequirements(afpFileName, pageOffsetArray(0), 99999999, fontList, fontCount, codePageList, codePageCount, charSetList, charSetCount, overlayList, overlayCount, psegList, psegCount, objectList, objectCount, imageList, imageTypeList, imageCount, True, True, "")

        LineNum = 1

        ' Only the opening of the index file is trapped; the handler closes indexF and returns
        ' False.
        On Error GoTo ErrorHandler
        ' Opening for output and closing at once creates the file or empties an existing one, so
        ' the binary reopen starts from an empty file instead of overwriting just the start of old
        ' content.
        modFileAPI.FileNum_OpenOUTPUT(indexFileName, indexF)
        modFileAPI.FileNum_Close(indexF)
        modFileAPI.FileNum_OpenBINARY(indexFileName, indexF)
        ' From here errors are raised to the caller instead of reaching ErrorHandler.
        On Error GoTo 0

        ' The title is the text after the last backslash; with no backslash InStrRev returns 0 and
        ' the whole name is kept.
        afpFileTitle = Mid(afpFileName, InStrRev(afpFileName, "\") + 1)
        modFileAPI.FileNum_Binary_PutString(indexF, -1, "FILE:" & afpFileTitle & vbCrLf)

        ' Example: NOP texts "A","","","B","" give spans 3 and 2, so two lines are written and
        ' pageIdx goes 0, 3, 5.
        pageIdx = 0
        Do While pageIdx <= pageCount - 1
            pageSpan = 1
            ' A page with empty NOP text keeps span 1, so the loop steps to the next page without
            ' writing.
            If pageNOPArray(pageIdx) <> "" Then
                ' count the pages up to the next page with a NOP
                For nextIdx = pageIdx + 1 To pageCount - 1
                    If pageNOPArray(nextIdx) <> "" Then Exit For
                    pageSpan = pageSpan + 1
                Next nextIdx
                nopText = pageNOPArray(pageIdx)
                ' NOP text may be stored as EBCDIC and is converted so the index holds ASCII text.
                If modAFP.AFP_IsTextEbcdic(nopText) Then
                    nopText = modAFP.AFP_ebcdic2ascii_String(nopText)
                End If
                ' Offset is padded to ten digits and span to five: offset 1234 covering 3 pages
                ' writes "0000001234|00003|text".
                modFileAPI.FileNum_Binary_PutString(indexF, -1, VB6.Format(pageOffsetArray(pageIdx), "0000000000") & "|" & VB6.Format(pageSpan, "00000") & "|" & nopText & vbCrLf)
            End If
            ' Advancing by the span skips the pages already counted into this entry.
            pageIdx = pageIdx + pageSpan
        Loop

        ' Each list line is written only when its count is non-zero, so a file with no fonts or
        ' segments has no FONTS or PSEGS line.
        If fontCount > 0 Then
            modFileAPI.FileNum_Binary_PutString(indexF, -1, "FONTS:" & Join(fontList, "|") & vbCrLf)
        End If
        If psegCount > 0 Then
            modFileAPI.FileNum_Binary_PutString(indexF, -1, "PSEGS:" & Join(psegList, "|") & vbCrLf)
        End If
        modFileAPI.FileNum_Binary_PutString(indexF, -1, "EOF" & vbCrLf)
        modFileAPI.FileNum_Close(indexF)

        Convert_AFPtoIndexFile = True
        Exit Function

ErrorHandler:
        modFileAPI.FileNum_Close(indexF)
        Convert_AFPtoIndexFile = False
    End Function

    ''' <summary>
    ''' Each entry is written in two parts: the offset and "|" when a page's first NOP is met, then
    ''' "count|text" when the next NOP page or the end of file closes it. Positions are the 1-based
    ''' filePos values of Begin Page fields.
    ''' </summary>
    Public Function Convert_AFPtoIndexFile_OLD(ByVal afpFileName As String, ByVal indexFileName As String) As Boolean
        ' Reads the AFP file field by field, and writes the offset of each page with a NOP comment,
        '   the comment text, and the fonts and page segments used in the file.

        Dim fieldBytes() As Byte
        Dim fieldLen As Integer
        Dim fieldID As Integer
        Dim fontList() As String
        Dim fontCount As Integer
        Dim pagesSinceNOP As Integer
        Dim pageStartOffset As Long
        Dim loopCount As Integer
        Dim afpFileTitle As String
        Dim nopLineCount As Integer
        Dim pageCount As Integer
        Dim nopWritten As Boolean
        Dim idx As Integer
        Dim indexF As Integer
        Dim LineNum As Integer
        Dim inPage As Boolean
        Dim afpFileSize As Long
        Dim afpF As Integer
        Dim filePos As Long
        Dim nopText As String
        Dim psegList() As String
        Dim psegCount As Integer
        Dim mcfFontList() As String
        Dim pageName As String
        Dim mcfCodePageList() As String
        Dim mcfCharSetList() As String
        Dim psegName As String
        Dim mcfPointSizes() As Double
        Dim outBytes() As Byte

        ' A missing file skips this block and falls into the ErrorHandler lines, returning False.
        If AFP2Index_FileExists(afpFileName) Then
            afpFileTitle = Mid(afpFileName, InStrRev(afpFileName, "\") + 1)

            On Error GoTo ErrorHandler
            modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFileName, afpF)
            afpFileSize = modFileAPI.FileNum_GetFileSize(afpF)
            On Error GoTo 0

            filePos = 1
            LineNum = 1

            On Error GoTo ErrorHandler
            modFileAPI.FileNum_OpenOUTPUT(indexFileName, indexF)
            modFileAPI.FileNum_Close(indexF)
            modFileAPI.FileNum_OpenBINARY(indexFileName, indexF)
            On Error GoTo 0

            modFileAPI.FileNum_Binary_PutString(indexF, -1, "FILE:" & afpFileTitle & vbCrLf)
            On Error GoTo ErrorHandler

            inPage = False
            nopWritten = False
            nopText = ""
            ReDim mcfFontList(0)
            ReDim mcfCodePageList(0)
            ReDim mcfCharSetList(0)
            ReDim mcfPointSizes(0)
            ReDim fontList(0)
            pageName = ""
            ReDim psegList(0)
            psegName = ""
            pagesSinceNOP = 0
            pageCount = 0

            ' Each pass reads one field header at filePos, handles it by id, then advances filePos
            ' by fieldLen, so the loop only progresses while fieldLen is positive.
            Do While filePos <= afpFileSize
                modAFP.AFPfile_ReadField(afpFileName, filePos, fieldID, fieldLen, afpF)
                If fieldID = &HD3A8AF Then
                    ' Begin Page
                    pageStartOffset = filePos
                    inPage = True
                    pageCount = pageCount + 1
                ElseIf fieldID = &HD3EEEE Then
                    ' NOP: only the first one in the page is used
                    If Not nopWritten And inPage Then
                        ' The previous entry is finished with its count and text before a new one
                        ' opens; on the first NOP nopText is still "" so nothing is written.
                        If nopText <> "" Then
                            modFileAPI.FileNum_Binary_PutString(indexF, -1, VB6.Format(pagesSinceNOP, "00000") & "|" & nopText & vbCrLf)
                            nopLineCount = nopLineCount + 1
                        End If
                        ' The buffer is sized to fieldLen so the whole field starting at filePos
                        ' is read.
                        ReDim fieldBytes(fieldLen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(afpF, filePos, -1, fieldBytes)
                        modAFP.AFP_GetNOPinfo_Bytes(fieldBytes, fieldLen, nopText)
                        If modAFP.AFP_IsTextEbcdic(nopText) Then
                            nopText = modAFP.AFP_ebcdic2ascii_String(nopText)
                        End If
                        nopWritten = True
                        modFileAPI.FileNum_Binary_PutString(indexF, -1, VB6.Format(pageStartOffset, "0000000000") & "|")
                        ' Counting restarts here and each End Page adds one. Example: NOP on page
                        ' 1, none on page 2, NOP on page 3 gives "00002" when page 3's NOP is met.
                        pagesSinceNOP = 0
                    End If
                ElseIf fieldID = &HD3A9AF Then
                    ' End Page
                    inPage = False
                    ' Clearing nopWritten lets the next page's first NOP open a new entry.
                    nopWritten = False
                    pagesSinceNOP = pagesSinceNOP + 1
                ElseIf fieldID = &HD3AF5F Then
                    ' Include Page Segment
                    ReDim fieldBytes(fieldLen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpF, filePos, -1, fieldBytes)
                    modAFP.AFP_GetIPSinfo_Bytes(fieldBytes, psegName, 0, 0)
                    ' Segment names are kept sorted without duplicates, so each is listed once
                    ' however often it is included.
                    ArraySsorted_AddItem(psegList, psegCount, psegName, True)
                ElseIf fieldID = &HD3AB8A Or fieldID = &HD3B18A Then
                    ' Map Coded Font (format 2 or format 1)
                    ReDim fieldBytes(fieldLen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpF, filePos, -1, fieldBytes)
                    If fieldID = &HD3AB8A Then
                        ' Both formats fill mcfFontList, which is merged into fontList; empty
                        ' names are skipped by ArraySsorted_AddItem.
                        modAFP.AFP_GetMCFinfo_Bytes(fieldBytes, fieldLen, mcfFontList, mcfCodePageList, mcfCharSetList, mcfPointSizes, 0, 0)
                    ElseIf fieldID = &HD3B18A Then
                        modAFP.AFP_GetMCF1info_Bytes(fieldBytes, fieldLen, mcfFontList, mcfCodePageList, mcfCharSetList, 0, 0)
                    End If
                    ArraySsorted_AddArrayS(fontList, fontCount, mcfFontList, True)
                End If

                loopCount = loopCount + 1
                ' DoEvents every 1000 fields lets the application process its messages while a
                ' large file is scanned.
                If loopCount > 1000 Then
                    loopCount = 0
                    Application.DoEvents()
                End If

                filePos = filePos + fieldLen
            Loop

            ' The last open entry gets its count and text after the final field; if no NOP was
            ' seen, no entry lines exist.
            If nopText <> "" Then
                modFileAPI.FileNum_Binary_PutString(indexF, -1, VB6.Format(pagesSinceNOP, "00000") & "|" & nopText & vbCrLf)
            End If

            If fontCount > 0 Then
                For idx = 0 To fontCount - 1
                    ' Names are converted and trimmed only here, so the list order is that of the
                    ' unconverted strings.
                    fontList(idx) = Trim(modAFP.AFP_ebcdic2ascii_String(fontList(idx)))
                Next idx
                ' These lines are written as text in the same way as the rest of the index.
                modFileAPI.FileNum_Binary_PutString(indexF, -1, "FONTS:" & Join(fontList, "|") & vbCrLf)
            End If
            If psegCount > 0 Then
                For idx = 0 To psegCount - 1
                    psegList(idx) = Trim(modAFP.AFP_ebcdic2ascii_String(psegList(idx)))
                Next idx
                modFileAPI.FileNum_Binary_PutString(indexF, -1, "PSEGS:" & Join(psegList, "|") & vbCrLf)
            End If

            modFileAPI.FileNum_Binary_PutString(indexF, -1, "EOF" & vbCrLf)
            modFileAPI.FileNum_Close(afpF)
            modFileAPI.FileNum_Close(indexF)

            Convert_AFPtoIndexFile_OLD = True
            Exit Function
        End If

ErrorHandler:
        modFileAPI.FileNum_Close(afpF)
        modFileAPI.FileNum_Close(indexF)
        Convert_AFPtoIndexFile_OLD = False
    End Function

    ''' <summary>
    ''' True when Dir finds the name, including read-only, hidden, system and archive files; a blank
    ''' name gives False without calling Dir.
    ''' </summary>
    Private Function AFP2Index_FileExists(ByVal theFileName As String) As Boolean
        Dim foundName As String = ""

        ' Resume Next makes a Dir error leave foundName empty, which reads as not found.
        On Error Resume Next
        If Trim(theFileName) <> "" Then
            foundName = Dir(theFileName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Archive)
        End If
        On Error GoTo 0

        AFP2Index_FileExists = Not (Len(foundName) = 0)
    End Function

    ''' <summary>
    ''' Binary search over the first strArrayItemCount items. Example: in ["B","D"], "C" returns 1,
    ''' "E" returns 2 (append) and "A" returns 0.
    ''' </summary>
    Private Function ArraySsorted_FindItemPos(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal strToFindPos As String) As Integer
        ' Returns the position of the item in the sorted array, or the position where it should be inserted
        Dim lowerBound As Integer = 0
        Dim upperBound As Integer = -1

        On Error Resume Next
        lowerBound = LBound(strArray, 1)
        upperBound = UBound(strArray, 1)
        On Error GoTo 0

        ' For an undimensioned array LBound and UBound raise, Resume Next leaves 0 and -1, and
        ' this test catches it.
        If upperBound < lowerBound Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        End If
        If strArrayItemCount < 1 Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        End If

        Dim midPos As Integer
        Dim highPos As Integer
        Dim lowPos As Integer = lowerBound
        highPos = strArrayItemCount - 1 + lowerBound
        ' A greater key moves lowPos past midPos and returns lowPos once the range is empty; a
        ' smaller key pulls highPos to midPos and returns it when the range closes; equality
        ' returns the match.
        Do
            midPos = CInt(Fix((highPos + lowPos) / 2))
            Select Case StrComp(strToFindPos, strArray(midPos), CompareMethod.Binary)
                Case 1
                    lowPos = midPos + 1
                    If lowPos > highPos Then
                        midPos = lowPos
                        Exit Do
                    End If
                Case -1
                    highPos = midPos
                    If highPos = lowPos Then Exit Do
                Case 0
                    Exit Do
            End Select
        Loop

        ArraySsorted_FindItemPos = midPos
    End Function

    ''' <summary>
    ''' Inserts at the sorted position from ArraySsorted_FindItemPos, shifting later items right.
    ''' </summary>
    Private Sub ArraySsorted_AddItem(ByRef dstArray() As String, ByRef dstItemCount As Integer, ByVal strItemToAdd As String, ByVal NoDupesAllowed As Boolean)
        Dim lowerBound As Integer = 0
        Dim upperBound As Integer = -1

        On Error Resume Next
        lowerBound = LBound(dstArray, 1)
        upperBound = UBound(dstArray, 1)
        On Error GoTo 0

        ' Empty strings are never added.
        If Len(strItemToAdd) = 0 Then Exit Sub

        If upperBound < lowerBound Then
            ReDim dstArray(0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            Exit Sub
        End If

        ' For an array made by ReDim (0) with count 0 this returns 0, the shift does nothing and
        ' the blank slot is reused; later adds grow the array by one, so its length stays equal to
        ' the count and Join in the callers lists just the stored names.
        Dim insertPos As Integer = ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)
        If NoDupesAllowed Then
            ' The bounds test is needed because insertPos can be one past the last item when
            ' appending.
            If insertPos <= upperBound And insertPos >= lowerBound Then
                If StrComp(dstArray(insertPos), strItemToAdd, CompareMethod.Binary) = 0 Then Exit Sub
            End If
        End If

        ArrayS_ShiftItemsRight(dstArray, dstItemCount, insertPos)
        dstArray(insertPos) = strItemToAdd
        dstItemCount = dstItemCount + 1
    End Sub

    ''' <summary>
    ''' Adds each source element in turn; an undimensioned source leaves the bounds at 0 and -1, so
    ''' nothing is added.
    ''' </summary>
    Private Sub ArraySsorted_AddArrayS(ByRef dstArray() As String, ByRef dstItemCount As Integer, ByRef StrItemsToAdd() As String, ByVal NoDupesAllowed As Boolean)
        Dim lowerBound As Integer = 0
        Dim upperBound As Integer = -1

        On Error Resume Next
        lowerBound = LBound(StrItemsToAdd, 1)
        upperBound = UBound(StrItemsToAdd, 1)
        On Error GoTo 0

        Dim idx As Integer
        For idx = lowerBound To upperBound
            ArraySsorted_AddItem(dstArray, dstItemCount, StrItemsToAdd(idx), NoDupesAllowed)
        Next idx
    End Sub

    ''' <summary>
    ''' Opens a slot at firstItemToShift by moving the used items after it one place right.
    ''' </summary>
    Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal firstItemToShift As Integer)
        Dim lowerBound As Integer = 0
        Dim upperBound As Integer = -1

        On Error Resume Next
        lowerBound = LBound(strArray, 1)
        upperBound = UBound(strArray, 1)
        On Error GoTo 0

        If upperBound < lowerBound Then
            ReDim strArray(0)
            Exit Sub
        End If

        ' grow the array if there is no room for one more item
        If strArrayItemCount - 1 + lowerBound >= upperBound Then
            ReDim Preserve strArray(upperBound + 1)
        End If

        Dim idx As Integer
        ' Moving from the end backward copies each item before its old slot is overwritten.
        For idx = strArrayItemCount - 1 To firstItemToShift Step -1
            strArray(idx + 1) = strArray(idx)
        Next idx
        ' The cleared slot is the one the caller fills next.
        strArray(firstItemToShift) = ""
    End Sub

End Class
