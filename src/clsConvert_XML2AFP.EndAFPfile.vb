' Converts XML page descriptions into an AFP byte stream in two phases that share the class's
' temporary AFP and image streams and its XMLtoAFP_ arrays. JDXstream_ToAFPstream_AddJDXdoc is
' called once per XML document. It appends a BNG record, the pages and an ENG record to the
' temporary AFP stream at the tracked offset XMLtoAFP_CurrTempAFPstreamPos.
' JDXstream_ToAFPstream_EndAFPfile must come last: starting at offset 0 it writes a BRG/ERG
' resource group of reused images, font files and medium maps, then the page data between BDT and
' EDT, and then it closes both temporary streams.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Xml

Partial Public Class clsConvert_XML2AFP


    '=======================================================

    '***  AFP & XML STREAM GLOBAL VARIABLES ***

    '***  XML-to-AFP CURRENT POS & PAGE SETTINGS ***

    '***  XML-to-AFP ARRAYS ***
    ''' <summary>
    ''' Each array has a count; loops read only the first Count entries, and the array may be
    ''' longer.
    ''' </summary>


    '=======================================================

    Public Sub JDXstream_ToAFPstream_AddJDXdoc(ByRef xmlStream As System.IO.Stream, ByRef replaceVarNames() As String, ByRef replaceVarValues() As String, ByVal replaceVarCount As Integer)

        ' pageNum counts the PAGE elements handled so far; only its zero test is used, to detect
        ' the first page.
        Dim pageNum As Integer
        ' doneDocName records that the BNG record was written, so the closing ENG is written only
        ' to match it.
        Dim doneDocName As Boolean
        Dim docName As String
        ' tmpAFPstr and tmpAFPstrLen are a reusable byte buffer and its used length;
        ' ArrayB_FromString reallocates the buffer on every conversion.
        Dim tmpAFPstr() As Byte
        Dim tmpAFPstrLen As Integer
        Dim tmpAFPstrData As String
        Dim tmpPage As VELVODOR_Page
        Dim xmlDoc As XmlDocument
        Dim fileNode As XmlNode
        Dim nodeName As String
        Dim pageNode As XmlNode
        Dim tmpName As String
        Dim tmpValue As String

        tmpPage = New VELVODOR_Page

        '========================================
        '===  READ XML FILES    =================
        '========================================
        tmpAFPstrData = ""
        ReDim tmpAFPstr(0)
        tmpAFPstrLen = 0

        xmlDoc = New XmlDocument
        ' Load reads the whole XML from the stream's current position; malformed XML throws here,
        ' before anything is written to the temporary AFP stream.
        xmlDoc.Load(xmlStream)

        '**************************************************
        '*** PARSE VELVODOR DOC
        '**************************************************
        docName = ""
        doneDocName = False
        pageNum = 0

        If xmlDoc.HasChildNodes Then
            nodeName = ""

            ' Top-level children include the XML declaration and comments as well as the root
            ' element; only a node whose cleaned, upper-cased name is XMLDOCUMENT is processed, so
            ' any other root produces no output.
            For Each fileNode In xmlDoc.ChildNodes

                '=========================================
                '  I.  FIND A FILE NODE >>>> READ FILE
                '=========================================
                nodeName = UCase(VELVODOR_String_CleanSimpleXMLtext(fileNode.Name))
                tmpName = ""
                tmpValue = ""

                If nodeName = "XMLDOCUMENT" Then

                    For Each pageNode In fileNode.ChildNodes

                        tmpName = pageNode.Name
                        tmpName = UCase(VELVODOR_String_CleanSimpleXMLtext(tmpName))
                        ' InnerText joins all descendant text, so a PAGE value here includes the
                        ' text of every element inside the page.
                        tmpValue = pageNode.InnerText

                        ' Values of every child other than STRING are upper-cased before variable
                        ' replacement, and Replace compares case-sensitively, so a replacement
                        ' name containing lower-case letters never matches inside these values;
                        ' STRING text keeps its case.
                        If tmpName <> "STRING" Then
                            tmpValue = UCase(VELVODOR_String_CleanSimpleXMLtext(tmpValue))
                        End If

                        tmpValue = VELVODOR_String_ReplaceVars(tmpValue, replaceVarNames, replaceVarValues, replaceVarCount)

                        ' Children are handled in document order: NAME only sets docName, PAGE
                        ' emits a page, and anything else is ignored. For NAME, PAGE, NAME the BNG
                        ' record and the first page carry the first name, while the ENG record
                        ' carries the second.
                        Select Case tmpName
                            ' The NAME value goes through the cleaning function again after
                            ' replacement, so text brought in by replacement values is cleaned
                            ' too.
                            Case "NAME"
                                '=== DOC NAME ===
                                docName = VELVODOR_String_CleanSimpleXMLtext(tmpValue)

                            Case "PAGE"

                                ' The BNG record is written lazily on the first PAGE, so an
                                ' XMLDOCUMENT with no PAGE children writes neither BNG nor ENG.
                                If pageNum = 0 Then
                                    '=== 1st PAGE ===
                                    '--- start doc updating ---
                                    XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
                                    tmpAFPstrData = modAFP.AFP_BuildBNGstring(docName)
                                    ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
                                    XMLtoAFP_CurrTempAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
                                    ' Advancing the shared offset by the bytes written makes the
                                    ' next write to the temporary stream, including the ENG record
                                    ' below, continue after this record.
                                    XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + tmpAFPstrLen
                                    doneDocName = True
                                End If

                                '=== DO PAGE =====
                                tmpPage = New VELVODOR_Page
                                ' Each page gets a fresh VELVODOR_Page named after the document
                                ' name known at this point. JDXstream_ToJDXobj_ReadDoc_Page fills
                                ' it from the element using the same replacement variables, and
                                ' JDXobj_ToAFPstream_AddPage writes it out.
                                tmpPage.pageName = docName
                                JDXstream_ToJDXobj_ReadDoc_Page(pageNode, tmpPage, replaceVarNames, replaceVarValues, replaceVarCount)

                                JDXobj_ToAFPstream_AddPage(tmpPage)

                                pageNum = pageNum + 1
                                tmpPage = Nothing

                        End Select

                    Next pageNode

                End If

            Next fileNode
        End If

        '==========================================
        '===  TIDY UP =============================
        '==========================================
        If doneDocName = True Then
            ' The closing ENG record is written at the tracked offset and carries whatever docName
            ' holds after all children were read.
            XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
            tmpAFPstrData = modAFP.AFP_BuildENGstring(docName)
            ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
            XMLtoAFP_CurrTempAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
            XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + tmpAFPstrLen
        End If

        '==================================================
        '===  FINISHED!  ==================================
        '==================================================

    End Sub

    ''' <summary>
    ''' Turns a record string into bytes, one byte per character through Asc, and returns the count
    ''' in retNumBytes; "AB" gives {65, 66} with a count of 2. An empty string still yields a
    ''' one-element array but a count of 0, so callers that write retNumBytes bytes write nothing.
    ''' </summary>
    Private Sub ArrayB_FromString(ByRef inpString As String, ByRef retByteArray() As Byte, ByRef retNumBytes As Integer)

        Dim cntr As Integer

        retNumBytes = inpString.Length

        If retNumBytes = 0 Then
            ReDim retByteArray(0)
        Else
            '---
            ReDim retByteArray(retNumBytes - 1)

            ' Mid is 1-based while the array is 0-based, hence the cntr - 1 index.
            For cntr = 1 To retNumBytes Step 1
                retByteArray(cntr - 1) = Asc(Mid(inpString, cntr, 1))
            Next
        End If


    End Sub

    '***************************************************************************************
    '***            END OF VELVODOR FILE
    '***************************************************************************************

    Private Sub JDXobj_ToAFPstream_EndAFPfile(ByRef outAFPstream As System.IO.Stream)

        ' Starting at 0 means the output is written from the beginning of outAFPstream whatever
        ' its current position, overwriting any bytes already there.
        Dim outStreamPos As Long 'used as within function counter

        outStreamPos = 0
        ' The resource group goes first and advances outStreamPos by reference, so the page
        ' section written next starts right after it.
        JDXobj_ToAFPstream_EndAFPfile_WriteHeader(outAFPstream, outStreamPos)
        JDXobj_ToAFPstream_EndAFPfile_WritePages(outAFPstream, outStreamPos)

        '--- kill temp file ---
        XMLtoAFP_CurrTempAFPstream.Close()
        ' Both temporary streams are closed and disposed here, so this must be the final call; a
        ' later AddJDXdoc or EndAFPfile would work on closed streams.
        XMLtoAFP_CurrTempAFPstream.Dispose()
        XMLtoAFP_CurrTempIMGstream.Close()
        XMLtoAFP_CurrTempIMGstream.Dispose()

        '--- done! ---

    End Sub

    ''' <summary>
    ''' Public entry point for finishing the output; all work is done by
    ''' JDXobj_ToAFPstream_EndAFPfile.
    ''' </summary>
    Public Sub JDXstream_ToAFPstream_EndAFPfile(ByRef outAFPstream As System.IO.Stream)

        JDXobj_ToAFPstream_EndAFPfile(outAFPstream)

    End Sub

    ''' <summary>
    ''' Wraps the entire temporary AFP stream between BDT and EDT records named "XMLtoAFP", copying
    ''' it in blocks of at most 32000 bytes rather than all at once. With an empty temporary stream
    ''' the loop is skipped and BDT is directly followed by EDT.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_EndAFPfile_WritePages(ByRef outAFPstream As System.IO.Stream, ByVal outStreamPos As Long)


        Dim tmpAFPstrData As String = ""
        Dim tmpAFPstr() As Byte
        Dim tmpAFPstrLen As Integer
        Dim tmpCopyLen As Long
        Dim tmpBLKlen As Integer
        Dim tmpBLKpos As Long

        ReDim tmpAFPstr(0)
        tmpAFPstrLen = 0

        outAFPstream.Position = outStreamPos
        tmpAFPstrData = modAFP.AFP_BuildBDTstring("XMLtoAFP")
        ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
        outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
        outStreamPos = outStreamPos + tmpAFPstrLen

        tmpCopyLen = XMLtoAFP_CurrTempAFPstream.Length

        tmpBLKpos = 0
        tmpBLKlen = 32000
        ' For a 70000-byte stream the blocks are 32000, 32000 and 6000 bytes, after which
        ' tmpBLKpos is 70000 and exceeds Length - 1. A remainder of exactly 32000 takes the Else
        ' branch, which yields the same length.
        Do Until (tmpBLKpos > XMLtoAFP_CurrTempAFPstream.Length - 1)

            ' The output position is reset before each block from the running offset.
            outAFPstream.Position = outStreamPos

            If (XMLtoAFP_CurrTempAFPstream.Length - tmpBLKpos - 1) >= tmpBLKlen Then
                tmpAFPstrLen = tmpBLKlen
            Else
                tmpAFPstrLen = XMLtoAFP_CurrTempAFPstream.Length - tmpBLKpos
            End If

            ' The buffer is resized to the block length so Read and Write move exactly
            ' tmpAFPstrLen bytes.
            ReDim tmpAFPstr(tmpAFPstrLen - 1)
            XMLtoAFP_CurrTempAFPstream.Position = tmpBLKpos
            XMLtoAFP_CurrTempAFPstream.Read(tmpAFPstr, 0, tmpAFPstrLen)
            outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)

            outStreamPos = outStreamPos + tmpAFPstrLen
            tmpBLKpos = tmpBLKpos + tmpAFPstrLen
        Loop

        outAFPstream.Position = outStreamPos
        tmpAFPstrData = modAFP.AFP_BuildEDTstring("XMLtoAFP")
        ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
        outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
        outStreamPos = outStreamPos + tmpAFPstrLen

    End Sub

    '***  START DOC UPDATING  *************************************************
    Private Sub JDXobj_ToAFPstream_EndAFPfile_WriteHeader(ByRef outAFPstream As System.IO.Stream, ByRef outStreamPos As Long)

        ' Builds the resource group: a BRG named "X2A_RGRP", then the image, font and medium-map
        ' resources in that order, then the matching ERG. Each helper takes outStreamPos by
        ' reference, so the sections follow one another and the caller gets the offset after the
        ' ERG.
        Dim tmpAFPstrData As String = ""
        Dim tmpAFPstr() As Byte
        Dim tmpAFPstrLen As Integer

        ReDim tmpAFPstr(0)
        tmpAFPstrLen = 0

        outAFPstream.Position = outStreamPos
        outAFPstream.Position = outStreamPos
        tmpAFPstrData = modAFP.AFP_BuildBRGstring("X2A_RGRP")
        ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
        outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
        outStreamPos = outStreamPos + tmpAFPstrLen

        JDXobj_ToAFPstream_EndAFPfile_WriteHeader_WriteImages(outAFPstream, outStreamPos)
        JDXobj_ToAFPstream_EndAFPfile_WriteHeader_WriteFonts(outAFPstream, outStreamPos)
        JDXobj_ToAFPstream_EndAFPfile_WriteHeader_WriteMediumMaps(outAFPstream, outStreamPos)

        outAFPstream.Position = outStreamPos
        tmpAFPstrData = modAFP.AFP_BuildERGstring("X2A_RGRP")
        ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
        outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
        outStreamPos = outStreamPos + tmpAFPstrLen

    End Sub

    ''' <summary>
    ''' Appends each distinct font resource file once. A first pass over all fonts writes every
    ''' distinct code page file, and a second pass writes each font's character set file followed by
    ''' its font file, skipping names already written. For fonts (cp1, cs1, cf1) and (cp1, cs2, cf2)
    ''' the output order is cp1, cs1, cf1, cs2, cf2.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_EndAFPfile_WriteHeader_WriteFonts(ByRef outAFPstream As System.IO.Stream, ByRef outStreamPos As Long)

        Dim cntr As Integer
        Dim foundCntr_FI As Integer
        Dim foundCntr_FC As Integer
        Dim tmpFile_FI As String
        Dim tmpFile_FC As String
        Dim tmpResName As String
        Dim tmpAFPstrData As String = ""
        Dim tmpAFPstr() As Byte
        Dim tmpAFPstrLen As Integer
        Dim fileFontCF_written() As String 'CF files
        Dim fileFontCF_writtenCount As Integer
        Dim fileFontCP_written() As String 'CP files
        Dim fileFontCP_writtenCount As Integer
        Dim fileFontCS_written() As String 'CS files
        Dim fileFontCS_writtenCount As Integer

        ReDim tmpAFPstr(0)
        tmpAFPstrLen = 0

        outAFPstream.Position = outStreamPos

        ' Each written-name list starts as a one-slot array with count 0; the sorted-array helpers
        ' read only the first Count entries and grow the array as needed.
        ReDim fileFontCF_written(0)
        fileFontCF_writtenCount = 0

        ReDim fileFontCP_written(0)
        fileFontCP_writtenCount = 0

        ReDim fileFontCS_written(0)
        fileFontCS_writtenCount = 0

        tmpFile_FC = ""
        tmpResName = ""
        For cntr = 0 To XMLtoAFP_FileFontCount - 1

            '=============================================
            '=== FIND A CODEPAGE FILE & APPEND IT ========
            '=============================================

            tmpFile_FC = XMLtoAFP_FileFonts(cntr).CP_FileName
            ' Names are compared case-sensitively, so the same path spelled with different letter
            ' case is appended twice.
            foundCntr_FC = ArraySsorted_FindItem(fileFontCP_written, fileFontCP_writtenCount, tmpFile_FC)

            If foundCntr_FC = -1 Then

                ' The resource name passed on is the file name without folder or extension, and it
                ' overrides the name read from the file itself.
                tmpResName = System.IO.Path.GetFileNameWithoutExtension(tmpFile_FC)

                JDXobj_ToAFPstream_EndAFPfile_WriteHeader_AppendStreamWithResFile(outAFPstream, outStreamPos, tmpFile_FC, tmpResName)
                ' Recording the name after the append makes later fonts that share this file skip
                ' it.
                ArraySsorted_AddItem(fileFontCP_written, fileFontCP_writtenCount, tmpFile_FC, True)

            End If

        Next cntr

        For cntr = 0 To XMLtoAFP_FileFontCount - 1

            '=============================================
            '=== FIND A CHARSET FILE & APPEND IT =========
            '=============================================

            tmpFile_FC = XMLtoAFP_FileFonts(cntr).CS_FileName
            ' The character set list is kept apart from the code page and font lists, so one file
            ' name used in two roles is appended once per role.
            foundCntr_FC = ArraySsorted_FindItem(fileFontCS_written, fileFontCS_writtenCount, tmpFile_FC)

            If foundCntr_FC = -1 Then

                tmpResName = System.IO.Path.GetFileNameWithoutExtension(tmpFile_FC)

                JDXobj_ToAFPstream_EndAFPfile_WriteHeader_AppendStreamWithResFile(outAFPstream, outStreamPos, tmpFile_FC, tmpResName)
                ArraySsorted_AddItem(fileFontCS_written, fileFontCS_writtenCount, tmpFile_FC, True)

            End If

            '=============================================
            '=== FIND A FONT FILE & APPEND IT ============
            '=============================================

            tmpFile_FI = XMLtoAFP_FileFonts(cntr).CF_FileName
            foundCntr_FI = ArraySsorted_FindItem(fileFontCF_written, fileFontCF_writtenCount, tmpFile_FI)

            If foundCntr_FI = -1 Then

                tmpResName = System.IO.Path.GetFileNameWithoutExtension(tmpFile_FI)

                JDXobj_ToAFPstream_EndAFPfile_WriteHeader_AppendStreamWithResFile(outAFPstream, outStreamPos, tmpFile_FI, tmpResName)
                ArraySsorted_AddItem(fileFontCF_written, fileFontCF_writtenCount, tmpFile_FI, True)

            End If

        Next cntr


    End Sub

    ''' <summary>
    ''' Returns the index of strToFind among the first strArrayItemCount sorted entries, or -1. The
    ''' candidate comes from the binary search in ArraySsorted_FindItemPos, which always orders by
    ''' binary comparison; compMethod affects only the final equality test.
    ''' </summary>
    Private Function ArraySsorted_FindItem(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal strToFind As String, Optional ByVal compMethod As CompareMethod = CompareMethod.Binary) As Integer

        Dim arrayLBound As Integer = 0
        Dim arrayUBound As Integer = -1
        Dim foundCntr As Integer

        ' LBound and UBound throw on an unallocated array; errors are ignored so the defaults 0
        ' and -1 remain and the function reports not found.
        On Error Resume Next
        arrayLBound = LBound(strArray)
        arrayUBound = UBound(strArray)
        On Error GoTo 0

        If arrayUBound < arrayLBound Then
            ArraySsorted_FindItem = -1
            Exit Function
        End If

        foundCntr = ArraySsorted_FindItemPos(strArray, strArrayItemCount, strToFind)
        ' The search can return the insertion point one past the last used entry, such as 3 for a
        ' three-item list, and that position is rejected here before the array is indexed.
        If foundCntr < arrayLBound Or foundCntr > strArrayItemCount - 1 + arrayLBound Then
            ArraySsorted_FindItem = -1
        Else
            If StrComp(strArray(foundCntr), strToFind, compMethod) = 0 Then
                ArraySsorted_FindItem = foundCntr
            Else
                ArraySsorted_FindItem = -1
            End If
        End If

    End Function


    ''' <summary>
    ''' Binary search over the first strArrayItemCount entries, which must be in ascending binary
    ''' order. It returns the index of an equal entry, or else the position where strToFindPos would
    ''' be inserted to keep that order, which may be one past the last used entry. An unallocated
    ''' array or a count below 1 gives 0.
    ''' </summary>
    Private Function ArraySsorted_FindItemPos(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal strToFindPos As String) As Integer

        Dim arrayLBound As Integer = 0
        Dim arrayUBound As Integer = -1
        Dim testPos As Integer
        Dim searchTo As Integer
        Dim searchFrom As Integer
        Dim compare As Integer

        On Error Resume Next
        arrayLBound = LBound(strArray)
        arrayUBound = UBound(strArray)
        On Error GoTo 0

        If arrayUBound < arrayLBound Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        End If

        If strArrayItemCount < 1 Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        End If

        searchFrom = arrayLBound
        searchTo = strArrayItemCount - 1 + arrayLBound

        ' Tracing on B, D, F: searching E tests D, then F, and stops at 2; searching G moves
        ' searchFrom to 3, past searchTo, and returns 3; searching A narrows searchTo to 0 and
        ' returns 0, where B now sits.
        Do

            ' The / operator divides as Double and Fix truncates, so (0 + 1) / 2 gives 0 and the
            ' midpoint leans left.
            testPos = Fix((searchTo + searchFrom) / 2)
            compare = StrComp(strToFindPos, strArray(testPos), CompareMethod.Binary)
            If compare = 1 Then
                searchFrom = testPos + 1
                If searchFrom > searchTo Then
                    testPos = searchFrom
                    Exit Do
                End If
            ElseIf compare = -1 Then
                ' On a smaller comparison searchTo becomes testPos rather than testPos - 1,
                ' because testPos itself may be the insertion point; the range still shrinks,
                ' since testPos is below searchTo whenever the two differ.
                searchTo = testPos
                If searchTo = searchFrom Then
                    Exit Do
                End If
            ElseIf compare = 0 Then
                'item found
                Exit Do
            End If
        Loop

        ArraySsorted_FindItemPos = testPos

    End Function

    ''' <summary>
    ''' Inserts strItemToAdd into the sorted array, bumps the count and returns the insert position,
    ''' or -1 when NoDupesAllowed is set and an equal entry exists. An empty string is ignored,
    ''' leaving the array and count unchanged and returning 0. An unallocated array becomes a
    ''' one-item array and the count is reset to 1.
    ''' </summary>
    Private Function ArraySsorted_AddItem(ByRef dstArray() As String, ByRef dstItemCount As Integer, ByVal strItemToAdd As String, ByVal NoDupesAllowed As Boolean) As Integer

        Dim arrayLBound As Integer = 0
        Dim arrayUBound As Integer = -1
        Dim addPos As Integer
        Dim cntr As Integer

        On Error Resume Next
        arrayLBound = LBound(dstArray)
        arrayUBound = UBound(dstArray)
        On Error GoTo 0

        If Len(strItemToAdd) = 0 Then Exit Function

        '=== ARRAY EMPTY =================
        If arrayUBound < arrayLBound Then
            ReDim dstArray(0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            ArraySsorted_AddItem = 0
            Exit Function
        End If

        '=== FIND & SHIFT ================
        addPos = ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)

        If NoDupesAllowed Then
            ' Only the entry at the returned position can equal the item, because the search
            ' returns the matching index whenever one exists.
            If addPos <= arrayUBound And addPos >= arrayLBound Then
                If StrComp(dstArray(addPos), strItemToAdd, CompareMethod.Binary) = 0 Then
                    ArraySsorted_AddItem = -1
                    Exit Function
                End If
            End If
        End If

        ' Shifting first opens the slot at addPos, growing the array when it is full, and the item
        ' then fills that slot.
        ArrayS_ShiftItemsRight(dstArray, dstItemCount, addPos)

        '=== ADD TO ARRAY =================
        dstArray(addPos) = strItemToAdd
        dstItemCount = dstItemCount + 1
        ArraySsorted_AddItem = addPos

        '=== QUICK TEST ===
        If dstItemCount > 1 Then
            ' Checks that the first Count entries are still in ascending order and shows a message
            ' box for each adjacent pair found out of order.
            For cntr = 1 To dstItemCount - 1
                If dstArray(cntr) < dstArray(cntr - 1) Then
                    MsgBox("ERROR")
                End If
            Next cntr
        End If

    End Function

    ''' <summary>
    ''' Makes room at firstItemToShift by moving the used entries from that index onward one slot
    ''' right and blanking the freed slot. When the used entries already reach the last slot, the
    ''' array first grows by exactly one element; a three-slot array holding B, D, F with count 3
    ''' and index 2 ends as B, D, empty, F.
    ''' </summary>
    Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal firstItemToShift As Integer)

        Dim arrayLBound As Integer = 0
        Dim arrayUBound As Integer = -1
        Dim cntr As Integer

        On Error Resume Next
        arrayLBound = LBound(strArray)
        arrayUBound = UBound(strArray)
        On Error GoTo 0

        ' An unallocated array only receives one slot, and nothing is shifted.
        If arrayUBound < arrayLBound Then
            ReDim strArray(0)
            Exit Sub
        End If

        If strArrayItemCount - 1 + arrayLBound >= arrayUBound Then
            ReDim Preserve strArray(arrayUBound + 1)
        End If

        ' Copying from the last used entry downward avoids overwriting entries not yet moved; with
        ' count 0 the loop does not run.
        For cntr = strArrayItemCount - 1 To firstItemToShift Step -1
            strArray(cntr + 1) = strArray(cntr)
        Next cntr

        strArray(firstItemToShift) = ""

    End Sub

    ''' <summary>
    ''' Writes the form definition as a BR/ER resource named "F1XMLAFP" with type 254, enclosing BFM
    ''' and EFM records with one medium map per XMLtoAFP_FileMediumMaps entry, in array order.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_EndAFPfile_WriteHeader_WriteMediumMaps(ByRef outAFPstream As System.IO.Stream, ByRef outStreamPos As Long)

        Dim cntr As Integer
        Dim tmpAFPstrData As String = ""
        Dim tmpAFPstr() As Byte
        Dim tmpAFPstrLen As Integer

        Dim tmpMMapName As String
        Dim tmpMMapWidth_Inches As Double
        Dim tmpMMapHeight_Inches As Double
        Dim tmpMMapDPI As Integer

        ReDim tmpAFPstr(0)
        tmpAFPstrLen = 0

        outAFPstream.Position = outStreamPos

        tmpMMapName = ""
        tmpMMapWidth_Inches = 0
        tmpMMapHeight_Inches = 0
        tmpMMapDPI = 300

        ' Every medium map uses the page width, height and DPI held in the shared current-page
        ' fields at the time the file is finished, not per-map values.
        tmpMMapWidth_Inches = XMLtoAFP_CurrPageWidth_Inches
        tmpMMapHeight_Inches = XMLtoAFP_CurrPageHeight_Inches
        tmpMMapDPI = XMLtoAFP_CurrPageDPI

        tmpAFPstrData = modAFP.AFP_BuildBRstring("F1XMLAFP", 254)
        outAFPstream.Position = outStreamPos
        ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
        outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
        outStreamPos = outStreamPos + tmpAFPstrLen

        tmpAFPstrData = modAFP.AFP_BuildBFMstring("")
        outAFPstream.Position = outStreamPos
        ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
        outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
        outStreamPos = outStreamPos + tmpAFPstrLen

        For cntr = 0 To XMLtoAFP_FileMediumMapCount - 1

            tmpMMapName = XMLtoAFP_FileMediumMaps(cntr)
            tmpAFPstrData = VELVODOR_String_BuildFORMDEF_MMAP(tmpMMapName, tmpMMapWidth_Inches, tmpMMapHeight_Inches, tmpMMapDPI)
            outAFPstream.Position = outStreamPos
            ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
            outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
            outStreamPos = outStreamPos + tmpAFPstrLen

        Next cntr

        tmpAFPstrData = modAFP.AFP_BuildEFMstring("")
        outAFPstream.Position = outStreamPos
        ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
        outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
        outStreamPos = outStreamPos + tmpAFPstrLen

        tmpAFPstrData = modAFP.AFP_BuildERstring("F1XMLAFP")
        outAFPstream.Position = outStreamPos
        ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
        outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
        outStreamPos = outStreamPos + tmpAFPstrLen

    End Sub

    ''' <summary>
    ''' Builds one medium map as a single string: BMM, BFG, PGP, MDD, MCC, one MMC record (two when
    ''' duplex), EFG and EMM. The map name selects settings: a sixth character of D or d marks
    ''' duplex, and the fifth character's numeric value plus one becomes the first MMC argument.
    ''' "MMAP3D" at 8.5 by 11 inches and 300 DPI gives duplex, argument 4 and a medium size of 2550
    ''' by 3300.
    ''' </summary>
    Private Function VELVODOR_String_BuildFORMDEF_MMAP(ByVal mmapName As String, ByVal mmapWidth_Inches As Double, ByVal mmapHeight_Inches As Double, ByVal mmapDPI As Integer) As String

        Dim tmpAFPstrData As String = ""
        Dim tmpMMC_Param3 As Integer
        Dim IsDuplex As Boolean
        Dim tmpMMC_Param1 As Integer
        Dim tmpMMC_Param2 As Integer
        Dim tmpFILstr As String
        Dim tmpAFPstr() As Byte
        Dim tmpAFPstrLen As Integer

        ReDim tmpAFPstr(0)
        tmpAFPstrLen = 0

        IsDuplex = False
        If UCase(Mid(mmapName, 6, 1)) = "D" Then
            IsDuplex = True
        End If

        ' Val of a non-digit, or of the empty result for a name shorter than five characters, is
        ' 0, so such names give 1.
        tmpMMC_Param1 = CInt(Val(Mid(mmapName, 5, 1))) + 1
        ' Assigning the Double product to an Integer rounds to the nearest whole number, with
        ' halves going to the even neighbour.
        tmpMMC_Param2 = mmapWidth_Inches * mmapDPI
        tmpMMC_Param3 = mmapHeight_Inches * mmapDPI
        tmpFILstr = ""

        tmpAFPstrData = modAFP.AFP_BuildBMMstring(mmapName)
        tmpFILstr = tmpFILstr & tmpAFPstrData

        tmpAFPstrData = modAFP.AFP_BuildBFGstring("")
        tmpFILstr = tmpFILstr & tmpAFPstrData

        tmpAFPstrData = modAFP.AFP_BuildPGPstring(0, 0, 0, IsDuplex)
        tmpFILstr = tmpFILstr & tmpAFPstrData

        tmpAFPstrData = modAFP.AFP_BuildMDDstring(tmpMMC_Param2, tmpMMC_Param3, mmapDPI, mmapDPI)
        tmpFILstr = tmpFILstr & tmpAFPstrData

        tmpAFPstrData = modAFP.AFP_BuildMCCstring(1)
        tmpFILstr = tmpFILstr & tmpAFPstrData

        tmpAFPstrData = modAFP.AFP_BuildMMCstring(tmpMMC_Param1, False, IsDuplex, False, 1)
        tmpFILstr = tmpFILstr & tmpAFPstrData

        If IsDuplex Then
            tmpAFPstrData = modAFP.AFP_BuildMMCstring(tmpMMC_Param1, False, IsDuplex, False, 1)
            tmpFILstr = tmpFILstr & tmpAFPstrData
        End If

        tmpAFPstrData = modAFP.AFP_BuildEFGstring("")
        tmpFILstr = tmpFILstr & tmpAFPstrData

        tmpAFPstrData = modAFP.AFP_BuildEMMstring(mmapName)
        tmpFILstr = tmpFILstr & tmpAFPstrData

        VELVODOR_String_BuildFORMDEF_MMAP = tmpFILstr

    End Function


    ''' <summary>
    ''' Writes each image used more than once as its own BR/ER resource of type 251 holding a
    ''' BPS/EPS pair; images used at most once are skipped here. Inside that pair, the IOCA
    ''' begin-image data carries the image's pixel size, resolution and function set, plus the
    ''' stretch size converted from inches to pixels.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_EndAFPfile_WriteHeader_WriteImages(ByRef outAFPstream As System.IO.Stream, ByRef outStreamPos As Long)

        Dim cntr As Integer
        Dim tmpResName As String
        Dim tmpAFPstrData As String = ""
        Dim tmpAFPstr() As Byte
        Dim tmpAFPstrLen As Integer

        Dim imgResXinDPI As Integer
        Dim imgResYinDPI As Integer

        ReDim tmpAFPstr(0)
        tmpAFPstrLen = 0

        outAFPstream.Position = outStreamPos

        tmpResName = ""

        imgResXinDPI = XMLtoAFP_CurrPageDPI
        imgResYinDPI = XMLtoAFP_CurrPageDPI

        For cntr = 0 To XMLtoAFP_FileImageCount - 1

            If XMLtoAFP_FileImages(cntr).imgTimesUsed > 1 Then

                tmpResName = XMLtoAFP_FileImages(cntr).imgRefName
                tmpAFPstrData = modAFP.AFP_BuildBRstring(tmpResName, 251)
                outAFPstream.Position = outStreamPos
                ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
                outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
                outStreamPos = outStreamPos + tmpAFPstrLen

                tmpAFPstrData = modAFP.AFP_BuildBPSstring(tmpResName)
                outAFPstream.Position = outStreamPos
                ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
                outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
                outStreamPos = outStreamPos + tmpAFPstrLen

                ' The stretch width and height are stored in inches and multiplied by the image's
                ' horizontal and vertical DPI; 2 inches at 300 DPI becomes 600.
                IOCA_BuildBIM_StartImage(outAFPstream, outStreamPos, 0, 0, XMLtoAFP_FileImages(cntr).imgWidth, XMLtoAFP_FileImages(cntr).imgHeight, XMLtoAFP_FileImages(cntr).imgDPIx, XMLtoAFP_FileImages(cntr).imgDPIy, XMLtoAFP_FileImages(cntr).imgIOCAfunctionSet, True, 0, XMLtoAFP_FileImages(cntr).imgStretchWidth_Inches * XMLtoAFP_FileImages(cntr).imgDPIx, XMLtoAFP_FileImages(cntr).imgStretchHeight_Inches * XMLtoAFP_FileImages(cntr).imgDPIy)

                ' Image data is copied from the temporary image stream at its recorded offset and
                ' length; the running offset is then advanced here by that length, so the
                ' end-image record follows it.
                VELVODOR_Stream_CopyToStream(XMLtoAFP_CurrTempIMGstream, XMLtoAFP_FileImages(cntr).imgTempOffset_IPD, outAFPstream, outStreamPos, XMLtoAFP_FileImages(cntr).imgTempLength_IPD)
                outStreamPos = outStreamPos + XMLtoAFP_FileImages(cntr).imgTempLength_IPD

                IOCA_BuildBIM_EndImage(outAFPstream, outStreamPos)

                tmpAFPstrData = modAFP.AFP_BuildEPSstring(tmpResName)
                outAFPstream.Position = outStreamPos
                ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
                outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
                outStreamPos = outStreamPos + tmpAFPstrLen

                tmpAFPstrData = modAFP.AFP_BuildERstring(tmpResName)
                outAFPstream.Position = outStreamPos
                ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
                outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
                outStreamPos = outStreamPos + tmpAFPstrLen

            End If

        Next cntr

    End Sub

    ''' <summary>
    ''' Appends the configured form definition file as a resource named after its file name without
    ''' extension; nothing is written when no file name is set or FileAPI_FileExists reports the
    ''' file missing.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_EndAFPfile_WriteHeader_WriteFormDef(ByRef outAFPstream As System.IO.Stream, ByRef outStreamPos As Long)

        Dim tmpResName As String = ""
        Dim tmpResFilePath As String = ""
        Dim tmpResFileName As String = ""

        If XMLtoAFP_CurrResPath_FormDefFileName = "" Then
            Exit Sub
        End If

        outAFPstream.Position = outStreamPos
        tmpResName = System.IO.Path.GetFileNameWithoutExtension(XMLtoAFP_CurrResPath_FormDefFileName)
        tmpResFilePath = XMLtoAFP_CurrResPath_FormDefFileName

        If FileAPI_FileExists(tmpResFilePath) Then
            tmpResFileName = System.IO.Path.GetFileNameWithoutExtension(tmpResFilePath)
            JDXobj_ToAFPstream_EndAFPfile_WriteHeader_AppendStreamWithResFile(outAFPstream, outStreamPos, tmpResFilePath, tmpResFileName)
        End If

    End Sub

    ''' <summary>
    ''' Finds a resource file in resPath. A name without a dot matches any extension through the
    ''' pattern name.*, while a name with a dot must match exactly. Returns the first path found, or
    ''' an empty string when resPath is empty or nothing matches; Directory.GetFiles guarantees no
    ''' order, so with several extensions the choice is not fixed, and a missing directory makes it
    ''' throw.
    ''' </summary>
    Private Function VELVODOR_FindResourceFile(ByVal resName As String, ByVal resPath As String) As String

        Dim tmpFile As String = ""
        Dim tmpFilesFound() As String
        Dim tmpResExt As String
        Dim tmpExtPos As Integer

        If resPath = "" Then
            Return ""
        End If

        tmpExtPos = InStrRev(resName, ".")
        tmpResExt = Mid(resName, tmpExtPos + 1)

        ReDim tmpFilesFound(0)
        If tmpExtPos = 0 Then
            tmpFilesFound = System.IO.Directory.GetFiles(resPath, resName & ".*")
        Else
            tmpFilesFound = System.IO.Directory.GetFiles(resPath, resName)
        End If

        If tmpFilesFound.Length > 0 Then
            tmpFile = tmpFilesFound(0)
        End If

        Return tmpFile

    End Function

    ''' <summary>
    ''' Copies an AFP resource file into the output field by field.
    ''' modAFP.AFPfile_GetResourceFileInfo supplies the resource type, the name (converted from
    ''' EBCDIC to ASCII) and fileIsBNR, and a non-empty forceResName replaces that name. When
    ''' fileIsBNR is False the copied fields are wrapped in a BR/ER pair with that name and type;
    ''' otherwise the file is copied unchanged.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_EndAFPfile_WriteHeader_AppendStreamWithResFile(ByRef outAFPstream As System.IO.Stream, ByRef outStreamPos As Long, ByVal resFileName As String, Optional ByVal forceResName As String = "")

        Dim tempFont_Reader As System.IO.Stream
        Dim tempFont_StreamLen As Long
        Dim tmpBLKlen As Integer
        Dim tmpBLKtype As Integer
        Dim tmpBLKpos As Long
        Dim tmpBLKdata() As Byte
        Dim fileIsBNR As Boolean
        Dim resName As String = ""
        Dim resType As Integer
        Dim tmpHasRecordHeaders As Boolean

        tmpHasRecordHeaders = modAFP.AFPfile_GetResourceFileInfo(resFileName, resType, resName, fileIsBNR)
        resName = modAFP.AFP_ebcdic2ascii_String(resName)
        If forceResName <> "" Then
            resName = forceResName
        End If

        '--- append file ---
        Dim tmpAFPstrData As String = ""
        Dim tmpAFPstr() As Byte
        Dim tmpAFPstrLen As Integer

        ReDim tmpAFPstr(0)
        tmpAFPstrLen = 0

        ' The file is opened read-only with read sharing, and the Finally block closes it even
        ' when reading or writing throws.
        tempFont_Reader = New IO.FileStream(resFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Try

        If fileIsBNR = False Then
            tmpAFPstrData = modAFP.AFP_BuildBRstring(resName, resType)
            outAFPstream.Position = outStreamPos
            ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
            outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
            outStreamPos = outStreamPos + tmpAFPstrLen
        End If

        tempFont_StreamLen = tempFont_Reader.Length
        tmpBLKpos = 0
        ' Each step asks modAFP.AFPfile_ReadField_Stream for the type and length of the field at
        ' tmpBLKpos, copies that many bytes and takes the next field to start right after them.
        Do Until (tmpBLKpos > tempFont_StreamLen - 1)

            modAFP.AFPfile_ReadField_Stream(tempFont_Reader, tmpBLKpos, tmpBLKtype, tmpBLKlen)
            ReDim tmpBLKdata(tmpBLKlen - 1)
            tempFont_Reader.Position = tmpBLKpos
            tempFont_Reader.Read(tmpBLKdata, 0, tmpBLKlen)
            ' Writes go to the output stream's current position, which the earlier writes leave
            ' equal to outStreamPos.
            outAFPstream.Write(tmpBLKdata, 0, tmpBLKlen)
            outStreamPos = outStreamPos + tmpBLKlen
            tmpBLKpos = tmpBLKpos + tmpBLKlen

        Loop

        If fileIsBNR = False Then
            tmpAFPstrData = modAFP.AFP_BuildERstring(resName)
            outAFPstream.Position = outStreamPos
            ArrayB_FromString(tmpAFPstrData, tmpAFPstr, tmpAFPstrLen)
            outAFPstream.Write(tmpAFPstr, 0, tmpAFPstrLen)
            outStreamPos = outStreamPos + tmpAFPstrLen
        End If

        Finally
        tempFont_Reader.Close()
        tempFont_Reader.Dispose()
        End Try

    End Sub

    '***  XML VARIABLE REPLACEMENT  *******************************************

    Private Function VELVODOR_String_ReplaceVars(ByVal inpString As String, ByRef replaceVarNames() As String, ByRef replaceVarValues() As String, ByVal replaceVarCount As Integer) As String

        ' Applies each name/value pair in array order with Replace, case-sensitively and for every
        ' occurrence, each pass working on the previous result. With names $A and $B and values $B
        ' and x, the text $A becomes $B and then x. A count of 0 returns the input unchanged.
        Dim replaceCntr As Integer
        Dim retString As String

        retString = inpString
        For replaceCntr = 0 To replaceVarCount - 1
            retString = Replace(retString, replaceVarNames(replaceCntr), replaceVarValues(replaceCntr))
        Next replaceCntr

        Return retString

    End Function

    ''' <summary>
    ''' Replaces the file's presentation variables first, case-sensitively, then the built-in tokens
    ''' case-insensitively with the current position, page size, resolution, font and pitch. Because
    ''' of this order, a presentation variable whose value contains $Font ends up holding the value
    ''' of XMLtoAFP_CurrFontInternalID.
    ''' </summary>
    Private Function VELVODOR_String_ReplacePresVars(ByVal inpString As String) As String

        Dim cntr As Integer
        Dim retString As String

        retString = inpString
        For cntr = 0 To XMLtoAFP_FilePresVarCount - 1
            retString = Replace(retString, XMLtoAFP_FilePresVars(cntr).varName, XMLtoAFP_FilePresVars(cntr).varValue)
        Next cntr

        ' CStr formats numbers with the current culture, so 1.5 can become "1,5" where a comma is
        ' the decimal separator.
        retString = Replace(retString, "$Xposition", CStr(XMLtoAFP_CurrX_Inches), 1, -1, CompareMethod.Text)
        retString = Replace(retString, "$Yposition", CStr(XMLtoAFP_CurrY_Inches), 1, -1, CompareMethod.Text)
        retString = Replace(retString, "$PageWidth", CStr(XMLtoAFP_CurrPageWidth_Inches), 1, -1, CompareMethod.Text)
        retString = Replace(retString, "$PageHeight", CStr(XMLtoAFP_CurrPageHeight_Inches), 1, -1, CompareMethod.Text)
        retString = Replace(retString, "$Resolution", CStr(XMLtoAFP_CurrPageDPI), 1, -1, CompareMethod.Text)
        retString = Replace(retString, "$Font", XMLtoAFP_CurrFontInternalID, 1, -1, CompareMethod.Text)
        retString = Replace(retString, "$Pitch", XMLtoAFP_CurrLineInc_Inches, 1, -1, CompareMethod.Text)

        Return retString

    End Function

    '=============================================

    Private Function VELVODOR_String_ReplaceBackSlashCodes(ByVal inpString As String) As String

        ' Decodes backslash escapes in three passes. The first replaces \x or \X plus two hex
        ' digits with that character, so A\x41B becomes AAB, unless the backslash is itself
        ' preceded by a backslash. The second replaces a backslash not followed by another one,
        ' together with the three characters after it, by CR LF. The last turns each \\ into one
        ' backslash, so \\x41 ends as the literal text \x41.
        Dim compPos As Integer
        Dim findPos As Integer
        Dim compChars As String
        Dim replceString As String
        Dim hasPrecursor As Boolean
        Dim tmpLeft As String
        Dim tmpRight As String

        '=== INPUT X CHAR CODES ==============
        compPos = 0
        findPos = 0
        tmpLeft = ""
        tmpRight = ""
        compChars = ""
        replceString = ""
        hasPrecursor = False
        Do
            ' Searching resumes one character after the previous match, which is also just past
            ' any character substituted there.
            compPos = InStr(findPos + 1, inpString, "\x", CompareMethod.Text)
            If compPos = 0 Then Exit Do

            hasPrecursor = False
            If compPos > 1 Then
                If Mid(inpString, compPos - 1, 1) = "\" Then
                    hasPrecursor = True
                End If
            End If
            If Not hasPrecursor Then

                compChars = Mid(inpString, compPos + 2, 2)
                ' Val of non-hex text after &h yields 0, so a malformed code inserts Chr(0).
                replceString = Chr(Val("&h" & compChars))
                tmpLeft = Left(inpString, compPos - 1)
                tmpRight = Mid(inpString, compPos + 4)
                inpString = tmpLeft & replceString & tmpRight
            End If

            findPos = compPos
        Loop

        '=== INPUT LITERAL BACKSLASH =============
        findPos = 0
        Do
            compPos = InStr(findPos + 1, inpString, "\", CompareMethod.Text)
            If compPos = 0 Then Exit Do

            hasPrecursor = False
            If Mid(inpString, compPos + 1, 1) = "\" Then
                hasPrecursor = True
            End If
            If Not hasPrecursor Then
                replceString = vbCrLf
                tmpLeft = Left(inpString, compPos - 1)
                tmpRight = Mid(inpString, compPos + 4)
                inpString = tmpLeft & replceString & tmpRight
            Else
                ' Stepping past the second backslash of a pair keeps the pair intact for the final
                ' pass.
                compPos = compPos + 1
            End If

            findPos = compPos
        Loop

        '=== INPUT \ BACKSLASH ==============
        inpString = Replace(inpString, "\\", "\", 1, -1, CompareMethod.Binary)

        Return inpString

    End Function


End Class
