' Reads a PDF's cross-reference data into parallel arrays and declares enums used across the
' module. PDFreadFile_GetXrefInfo starts at the offset from PDFreadFile_GetXrefOffset and follows
' each /Prev link. A section may be a compressed xref stream, which is decoded and then split by
' PDFreadFile_GetXrefInfo_FromStreamBytes. It may also be a classic "xref" table, which is read
' entry by entry and followed by a scan of its trailer dictionary. All tokens come from
' PDFreadFile_FindNextStopPos and PDFreadFile_ReadItem through one PDFobj_FileBuffer. Each
' section's entries are appended after those already gathered, so the section the start offset
' points at comes first.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Windows
Imports System.Web.HttpUtility
Imports AFPviewer.WordReaderDX
Imports AFPviewer.GCdata
Partial Public Module modPDFobj

    Partial Public Class PDFobj_Document
        Implements IDisposable


        ''' <summary>
        ''' Fills five parallel arrays with one slot per entry: object number, generation, position,
        ''' container object stream ID, and index within that container. Also returns the catalog
        ''' and /Info references, the /Encrypt value and the raw /ID array text. Returns False when
        ''' no xref offset is found or when a classic in-use entry points past the end of the file.
        ''' Returns True once the /Prev chain ends. An open file number, or the document's own disk
        ''' file name, reuses that handle and leaves it open; otherwise the file is opened and
        ''' closed here.
        ''' </summary>
        Protected Friend Function PDFreadFile_GetXrefInfo(pdfFileName As String, ByRef objIDs() As Integer, ByRef objGens() As UShort, ByRef objOffsets() As Long, ByRef objContainerIDs() As Integer, ByRef objIndexInContainers() As Short, ByRef rootID As Integer, ByRef rootGen As UShort, ByRef infoID As Integer, ByRef infoGen As UShort, ByRef encryptDict As String, ByRef trailerIDarray As String, Optional openFileNumber As Long = -1) As Boolean
            'get index of all objects in PDF

            Dim rSize As Long
            Dim readF As Long
            Dim startObjID As Integer
            Dim numObjs As Integer

            rootID = 0
            rootGen = 0
            infoID = 0
            infoGen = 0
            encryptDict = ""
            trailerIDarray = ""

            ' When the name matches, the document's open handle is swapped in. If that handle is 1
            ' or more, the closes further down skip it, because openFileNumber is no longer below
            ' 1.
            If openFileNumber < 1 Then
                If pdfFileName = docDiskFileName Then openFileNumber = docDiskFileNumber
            End If

            Dim readDoEventsCounter As Integer = 0
            If openFileNumber < 1 Then
                modFileAPI.FileNum_OpenBINARY_ReadOnly(pdfFileName, readF, 100000)
            Else
                readF = openFileNumber
            End If

            Try
            Dim fileByteCount As Long = modFileAPI.FileNum_GetFileSize(readF)

            Dim pdfBufr As New PDFobj_FileBuffer(pdfFileName, readF)
            pdfBufr.PDFread_RES_CurrentFN = pdfFileName
            pdfBufr.PDFread_RES_CurrentFLen = fileByteCount

            ' A value below 1 means no usable xref start was found, so a handle opened here is
            ' closed before failing.
            Dim xrefOffset As Long = PDFreadFile_GetXrefOffset(pdfFileName, readF)
            If xrefOffset < 1 Then
                If openFileNumber < 1 Then modFileAPI.FileNum_Close(readF)
                Return False
            End If

            Dim arrIndex As Integer = 0
            Dim totalBytesProcessed As Long = 0L
            Dim streamPosI As Integer = 0
            Dim revisionCnt As Integer = 0

            Dim currPosI As Long = xrefOffset
            Dim nextPosI As Long
            Dim resultStr As String
            Dim newDictInfo As String
            Dim contentsInfo As String
            Dim xIndexInfo As String
            Dim rootRefStr As String
            Dim wItemsInfo As String
            Dim xPrev As String
            Dim infoRefStr As String
            Dim encryptInfo As String
            Dim endPosI As Long
            Dim startPosI As Long
            Dim pdfDictVal As PDFobj_Dict
            Dim resLengthUsed As Integer
            Dim resultFilter As String
            Dim resultDecodeParms As String
            Dim resultDecodeParms_DP As String
            Dim resultTrailerIDarray As String
            Dim xrefStreamDataBytes() As Byte
            Dim rootRefInfo() As String

            Dim objStreamCount As Integer
            Dim subI As Integer

            Dim objIDsTemp() As Integer
            Dim objGensTemp() As UShort
            Dim objOffsetsTemp() As Long
            Dim objContainerIDsTemp() As Integer
            Dim objIndexInContainersTemp() As Short

            Dim streamID As String
            ' Each section position is recorded, so a /Prev chain that loops back to an earlier
            ' section stops instead of repeating forever.
            Dim visitedXrefPositions As New HashSet(Of Long)
            Do
                If Not visitedXrefPositions.Add(currPosI) Then Exit Do
                ' revisionCnt is 1 only for the first section read, which is the one the start
                ' offset points at. /Info and /Encrypt are taken only from that section.
                revisionCnt = revisionCnt + 1

                nextPosI = currPosI
                resultStr = PDFreadFile_ReadItem(pdfFileName, nextPosI, pdfBufr, readF)
                ' A section that starts with a number rather than the "xref" keyword is read as an
                ' "N G obj" xref stream. Any other first token falls through to classic table
                ' parsing.
                If resultStr <> "xref" And IsNumeric(resultStr) Then 'xref may be missing if it is the newer type. End result is same if expected xref not found
                    newDictInfo = PDFreadFile_GetEntireObjectHeader(pdfFileName, currPosI, False, readF)
                    'analyze the stream dictionary
                    pdfDictVal = New PDFobj_Dict(Nothing, 0, 0, "", -1, -1, -1, -1, newDictInfo)
                    contentsInfo = pdfDictVal.GetPropValue("/Size")
                    xIndexInfo = pdfDictVal.GetPropValue("/Index")
                    rootRefStr = pdfDictVal.GetPropValue("/Root")
                    wItemsInfo = pdfDictVal.GetPropValue("/W")
                    xPrev = pdfDictVal.GetPropValue("/Prev")
                    infoRefStr = pdfDictVal.GetPropValue("/Info")
                    encryptInfo = pdfDictVal.GetPropValue("/Encrypt")
                    resLengthUsed = Val(pdfDictVal.GetPropValue("/Length"))
                    resultFilter = pdfDictVal.GetPropValue("/Filter")
                    resultDecodeParms = pdfDictVal.GetPropValue("/DecodeParms")
                    resultDecodeParms_DP = pdfDictVal.GetPropValue("/DP")
                    ' /DP is the abbreviated key for decode parameters and is used only when
                    ' /DecodeParms is absent.
                    If resultDecodeParms = "" And resultDecodeParms_DP <> "" Then resultDecodeParms = resultDecodeParms_DP
                    resultTrailerIDarray = pdfDictVal.GetPropValue("/ID")
                    pdfDictVal = Nothing
                    If resultTrailerIDarray <> "" Then trailerIDarray = resultTrailerIDarray

                    ReDim xrefStreamDataBytes(0)
                    ' Reference text such as "5 0 R" splits on spaces into ID 5 and generation 0.
                    ' The rootID = 0 test keeps the first /Root met along the chain.
                    If rootRefStr <> "" AndAlso rootID = 0 Then
                        rootRefInfo = Split(rootRefStr, " ")
                        rootID = Val(rootRefInfo(0))
                        rootGen = Val(rootRefInfo(1))
                    End If
                    ' Info and Encrypt come only from the newest section. /Root is taken from
                    ' the first section along the chain that has one, which is the newest.
                    If revisionCnt = 1 Then
                        If infoRefStr <> "" Then
                            Dim infoRefInfo() As String
                            infoRefInfo = Split(infoRefStr, " ")
                            infoID = Val(infoRefInfo(0))
                            infoGen = Val(infoRefInfo(1))
                        End If
                        encryptDict = encryptInfo
                    End If
                    ' The stream bytes are decoded in place, with the same array passed as source
                    ' and destination. The decoded binary entries are then parsed against /W,
                    ' /Index and /Size.
                    PDFreadFile_GetResourceStreamBytes(pdfFileName, currPosI, resLengthUsed, xrefStreamDataBytes, readF)
                    PDFstream_DecodeBytes(resultFilter, resultDecodeParms, xrefStreamDataBytes, xrefStreamDataBytes, Nothing, False)

                    ReDim objIDsTemp(0)
                    ReDim objGensTemp(0)
                    ReDim objOffsetsTemp(0)
                    ReDim objContainerIDsTemp(0)
                    ReDim objIndexInContainersTemp(0)

                    objStreamCount = 0
                    streamID = ""
                    PDFreadFile_GetXrefInfo_FromStreamBytes(xrefStreamDataBytes, contentsInfo, xIndexInfo, wItemsInfo, objIDsTemp, objGensTemp, objOffsetsTemp, objContainerIDsTemp, objIndexInContainersTemp, objStreamCount)

                    ' The output arrays grow by every decoded entry past arrIndex. arrIndex then
                    ' advances by objStreamCount, so slots beyond that count are overwritten or
                    ' trimmed when a later section resizes.
                    ReDim Preserve objIDs(0 To arrIndex - 1 + objIDsTemp.Length)
                    ReDim Preserve objGens(0 To arrIndex - 1 + objIDsTemp.Length)
                    ReDim Preserve objOffsets(0 To arrIndex - 1 + objIDsTemp.Length)
                    ReDim Preserve objContainerIDs(0 To arrIndex - 1 + objIDsTemp.Length)
                    ReDim Preserve objIndexInContainers(0 To arrIndex - 1 + objIDsTemp.Length)
                    Array.Copy(objIDsTemp, 0, objIDs, arrIndex, objIDsTemp.Length)
                    Array.Copy(objGensTemp, 0, objGens, arrIndex, objGensTemp.Length)
                    Array.Copy(objOffsetsTemp, 0, objOffsets, arrIndex, objOffsetsTemp.Length)
                    Array.Copy(objContainerIDsTemp, 0, objContainerIDs, arrIndex, objContainerIDsTemp.Length)
                    Array.Copy(objIndexInContainersTemp, 0, objIndexInContainers, arrIndex, objIndexInContainersTemp.Length)

                    arrIndex = arrIndex + objStreamCount
                    ' /Prev holds the older section's byte offset. Adding one matches the plus-one
                    ' shift given to classic entry offsets, e.g. /Prev 1200 resumes at 1201. A
                    ' missing or zero /Prev ends the walk.
                    If Val(xPrev) > 0 Then
                        currPosI = CLng(Val(xPrev)) + 1
                        Continue Do
                    End If
                    Exit Do

                End If
                ' Each pass reads one subsection header, a first object number and a count, until
                ' the "trailer" keyword appears.
                Do
                    nextPosI = PDFreadFile_FindNextStopPos(pdfFileName, nextPosI, pdfBufr, readF)
                    resultStr = PDFreadFile_ReadItem(pdfFileName, nextPosI, pdfBufr, readF)

                    If resultStr = "trailer" Then Exit Do
                    startObjID = Val(resultStr)
                    nextPosI = PDFreadFile_FindNextStopPos(pdfFileName, nextPosI, pdfBufr, readF)
                    resultStr = PDFreadFile_ReadItem(pdfFileName, nextPosI, pdfBufr, readF)
                    numObjs = Val(PDFreadFile_ReadItem(pdfFileName, nextPosI, pdfBufr, readF))
                    If numObjs < 0 Then numObjs = 0
                    ' The count is capped at the bytes left after the current position, so a huge
                    ' count cannot size the arrays beyond the file. For example, a count of
                    ' 1000000 with 5000 bytes remaining becomes 5000.
                    If numObjs > fileByteCount - nextPosI Then numObjs = CInt(Math.Max(0L, fileByteCount - nextPosI))

                    ' The resize starts from arrIndex, which counts only filled slots. Room left
                    ' unused by free entries in the previous subsection is therefore dropped here.
                    ReDim Preserve objIDs(0 To arrIndex - 1 + numObjs)
                    ReDim Preserve objGens(0 To arrIndex - 1 + numObjs)
                    ReDim Preserve objOffsets(0 To arrIndex - 1 + numObjs)
                    ReDim Preserve objContainerIDs(0 To arrIndex - 1 + numObjs)
                    ReDim Preserve objIndexInContainers(0 To arrIndex - 1 + numObjs)

                    Dim objGen As UShort
                    Dim inUseStr As String
                    For subI = 0 To numObjs - 1
                        nextPosI = PDFreadFile_FindNextStopPos(pdfFileName, nextPosI, pdfBufr, readF)
                        resultStr = PDFreadFile_ReadItem(pdfFileName, nextPosI, pdfBufr, readF)
                        If StrComp(resultStr, "trailer", CompareMethod.Binary) = 0 Then GoTo STEP3
                        ' The position stored is the entry's offset plus one, e.g. an entry
                        ' "0000000017 00000 n" gives 18.
                        rSize = CInt(Val(resultStr)) + 1
                        nextPosI = PDFreadFile_FindNextStopPos(pdfFileName, nextPosI, pdfBufr, readF)
                        'get the objGen from this
                        resultStr = PDFreadFile_ReadItem(pdfFileName, nextPosI, pdfBufr, readF)
                        ' A "trailer" token at any read inside an entry means the table ended
                        ' early, so scanning moves on to the trailer dictionary.
                        If StrComp(resultStr, "trailer", CompareMethod.Binary) = 0 Then GoTo STEP3

                        nextPosI = PDFreadFile_FindNextStopPos(pdfFileName, nextPosI, pdfBufr, readF)
                        inUseStr = PDFreadFile_ReadItem(pdfFileName, nextPosI, pdfBufr, readF)
                        ' The generation is parsed only for in-use entries and capped at 65535 to
                        ' fit a UShort; other entries get 0.
                        If inUseStr = "n" Then
                            Dim newVal As Integer = Val(resultStr)
                            If newVal > 65535 Then newVal = 65535
                            objGen = newVal
                        Else
                            objGen = 0
                        End If


                        If StrComp(inUseStr, "n", CompareMethod.Text) = 0 Then
                            ' An in-use position beyond the file length aborts the whole read with
                            ' False rather than skipping the entry.
                            If rSize > fileByteCount Then
                                GoTo STEP4
                            End If
                            objIDs(arrIndex) = startObjID
                            objGens(arrIndex) = objGen
                            objOffsets(arrIndex) = rSize
                            ' Classic table entries are never inside an object stream, so each
                            ' gets container 0 and index -1.
                            objContainerIDs(arrIndex) = 0
                            objIndexInContainers(arrIndex) = -1
                            arrIndex = arrIndex + 1

                        ElseIf StrComp(inUseStr, "f", CompareMethod.Text) = 0 Then

                        ElseIf StrComp(inUseStr, "trailer", CompareMethod.Binary) = 0 Then
                            GoTo STEP3
                        End If

                        readDoEventsCounter += 1
                        If readDoEventsCounter > 2000 Then
                            readDoEventsCounter = 0
                        End If
                        ' startObjID advances for every entry, in use or free, because entries in
                        ' a subsection are numbered consecutively. For example, header "10 3"
                        ' covers objects 10, 11 and 12.
                        startObjID += 1
                    Next

                Loop
' Scans the trailer token by token. streamPosI counts << >> nesting, so keys inside nested
' dictionaries are still matched, but the scan ends only when the outer dictionary closes.
STEP3:
                startPosI = nextPosI
                Dim xrefStreamDataMaxPos As Long = -1 'End of the xref stream data (or maybe we should use the expected length)
                Dim prevTerminateID As Long = -1
                Dim tempPosI As Long
                endPosI = startPosI
                Do

                    endPosI = PDFreadFile_FindNextStopPos(pdfFileName, endPosI, pdfBufr, readF)
                    If endPosI < 1 Then Exit Do
                    resultStr = PDFreadFile_ReadItem(pdfFileName, endPosI, pdfBufr, readF)
                    If resultStr = "<<" Then
                        totalBytesProcessed = endPosI
                        resultStr = resultStr
                        streamPosI = streamPosI + 1
                    End If

                    ' This sets the next section's position. prevTerminateID stays -1 when the
                    ' trailer has no /Prev, which ends the walk below.
                    If StrComp(resultStr, "/Prev", CompareMethod.Text) = 0 Then
                        endPosI = PDFreadFile_FindNextStopPos(pdfFileName, endPosI, pdfBufr, readF)
                        resultStr = PDFreadFile_ReadItem(pdfFileName, endPosI, pdfBufr, readF)
                        prevTerminateID = CInt(Val(resultStr))
                    End If

                    ' The object number is read at endPosI and the generation one token further
                    ' through tempPosI, so endPosI stays on the number.
                    If StrComp(resultStr, "/Info", CompareMethod.Text) = 0 Then
                        If revisionCnt = 1 Then
                            endPosI = PDFreadFile_FindNextStopPos(pdfFileName, endPosI, pdfBufr, readF)
                            resultStr = PDFreadFile_ReadItem(pdfFileName, endPosI, pdfBufr, readF)
                            infoID = Val(resultStr)
                            tempPosI = PDFreadFile_FindNextStopPos(pdfFileName, endPosI, pdfBufr, readF)
                            resultStr = PDFreadFile_ReadItem(pdfFileName, tempPosI, pdfBufr, readF)
                            infoGen = Val(resultStr)
                        End If
                    End If

                    ' /Encrypt may be an indirect reference or an inline dictionary. Up to three
                    ' tokens are peeked through tempPosI to tell which.
                    If StrComp(resultStr, "/Encrypt", CompareMethod.Text) = 0 Then
                        If revisionCnt = 1 Then
                            endPosI = PDFreadFile_FindNextStopPos(pdfFileName, endPosI, pdfBufr, readF)
                            resultStr = PDFreadFile_ReadItem(pdfFileName, endPosI, pdfBufr, readF)
                            Dim encID As Integer = Val(resultStr)
                            tempPosI = PDFreadFile_FindNextStopPos(pdfFileName, endPosI, pdfBufr, readF)
                            resultStr = PDFreadFile_ReadItem(pdfFileName, tempPosI, pdfBufr, readF)
                            Dim encGen As UShort = Val(resultStr)
                            tempPosI = PDFreadFile_FindNextStopPos(pdfFileName, tempPosI, pdfBufr, readF)
                            resultStr = PDFreadFile_ReadItem(pdfFileName, tempPosI, pdfBufr, readF)
                            ' When the third token is "R", the reference is stored as text such as
                            ' "7 0 R". Otherwise the raw dictionary text is copied, from its first
                            ' token to the end found by PDFreadFile_FindEndOfItem.
                            If resultStr = "R" Then
                                encryptDict = encID & " " & encGen & " R"
                            Else
                                Dim eDictEndPosI As Long = PDFreadFile_FindEndOfItem(pdfFileName, endPosI, Nothing, readF, True)
                                modFileAPI.FileNum_Binary_GetString(readF, endPosI, CInt(eDictEndPosI - endPosI + 1), encryptDict)
                            End If
                            encryptDict = encryptDict
                        End If
                    End If


                    ' /Root is read only while rootID is still 0, so the first trailer along the
                    ' chain that names it wins.
                    If StrComp(resultStr, "/Root", CompareMethod.Text) = 0 AndAlso rootID = 0 Then
                        endPosI = PDFreadFile_FindNextStopPos(pdfFileName, endPosI, pdfBufr, readF)
                        resultStr = PDFreadFile_ReadItem(pdfFileName, endPosI, pdfBufr, readF)
                        rootID = Val(resultStr)
                        tempPosI = PDFreadFile_FindNextStopPos(pdfFileName, endPosI, pdfBufr, readF)
                        resultStr = PDFreadFile_ReadItem(pdfFileName, tempPosI, pdfBufr, readF)
                        rootGen = Val(resultStr)
                    End If

                    ' The /ID array is copied as raw text only when the seventh token after its
                    ' opening token is "]". Any other shape leaves trailerIDarray as it was.
                    If StrComp(resultStr, "/ID", CompareMethod.Text) = 0 Then
                        If revisionCnt = 1 Then
                            endPosI = PDFreadFile_FindNextStopPos(pdfFileName, endPosI, pdfBufr, readF)
                            resultStr = PDFreadFile_ReadItem(pdfFileName, endPosI, pdfBufr, readF)
                            tempPosI = endPosI
                            For subI = 0 To 6
                                tempPosI = PDFreadFile_FindNextStopPos(pdfFileName, tempPosI, pdfBufr, readF)
                                resultStr = PDFreadFile_ReadItem(pdfFileName, tempPosI, pdfBufr, readF)
                                resultStr = resultStr
                            Next
                            If resultStr = "]" Then
                                modFileAPI.FileNum_Binary_GetString(readF, endPosI, CInt(tempPosI - endPosI + 1), resultStr)
                                trailerIDarray = resultStr
                            End If
                        End If
                    End If

                    ' Each ">>" closes one nesting level, and reaching depth 0 ends the trailer
                    ' scan.
                    If resultStr = ">>" Then
                        xrefStreamDataMaxPos = tempPosI + 1
                        streamPosI = streamPosI - 1
                        If streamPosI < 1 Then
                            Exit Do
                        End If

                    End If

                    ' A ">" followed by another ">" also ends the scan, whatever the current
                    ' depth.
                    If StrComp(resultStr, ">", CompareMethod.Binary) = 0 Then
                        tempPosI = PDFreadFile_FindNextStopPos(pdfFileName, endPosI, pdfBufr, readF)
                        resultStr = PDFreadFile_ReadItem(pdfFileName, tempPosI, pdfBufr, readF)
                        If resultStr = ">" Then
                            xrefStreamDataMaxPos = tempPosI
                            Exit Do
                        End If
                    End If

                Loop

                ' With no /Prev in this trailer the walk ends. Otherwise it resumes one past the
                ' /Prev offset, the same shift used for xref streams.
                If prevTerminateID = -1 Then Exit Do
                currPosI = prevTerminateID + 1
            Loop

            ' Only a handle opened by this method is closed; a caller's or the document's handle
            ' stays open.
            If openFileNumber < 1 Then modFileAPI.FileNum_Close(readF)
            Return True

' Reached only from an in-use classic entry whose position exceeds the file length.
STEP4:
            If openFileNumber < 1 Then modFileAPI.FileNum_Close(readF)
            Return False
            Catch
                If openFileNumber < 1 Then modFileAPI.FileNum_Close(readF)
                Throw
            End Try
        End Function


        Protected Friend Class PDFobj_FileSyncObj
            Private SomeVal As Object
        End Class


        ''' <summary>
        ''' Passed to PDFreadFile_FindNextStopPos and PDFreadFile_ReadItem. It holds the file name
        ''' and length, plus fields for a previous position and a byte buffer with its position and
        ''' offset.
        ''' </summary>
        Private Class PDFobj_FileBuffer
            Public PDFread_RES_CurrentFN As String = ""
            Public PDFread_RES_CurrentFLen As Long = 0
            Public fns_PrevFN As String = ""
            Public fns_PrevPos As Long = 0
            Public fns_PrevBufr() As Byte = New Byte(0) {}
            Public fns_PrevBufrPos As Integer = -1
            Public fns_PrevBufrOffset As Long = -1
            Public fns_MaxBufferLength As Integer = 8000

            ''' <summary>
            ''' The length comes from the document's cached size when the handle matches its disk or
            ''' temp file; otherwise the open file is queried. bufferMaxLength defaults to 20000 and
            ''' replaces the 8000 set by the field initializer.
            ''' </summary>
            Public Sub New(inpFN As String, inpFNum As Long, Optional bufferMaxLength As Integer = 20000, Optional objDoc As PDFobj_Document = Nothing)

                If Not IsNothing(objDoc) AndAlso inpFNum = objDoc.docDiskFileNumber Then
                    PDFread_RES_CurrentFLen = objDoc.docDiskFileSize
                ElseIf Not IsNothing(objDoc) AndAlso inpFNum = objDoc.tempDiskFileNumber Then
                    PDFread_RES_CurrentFLen = objDoc.tempDiskFileSize
                Else
                    PDFread_RES_CurrentFLen = modFileAPI.FileNum_GetFileSize(inpFNum)
                End If

                ' Long.MinValue compares unequal to any real file position.
                fns_PrevPos = Long.MinValue
                fns_MaxBufferLength = bufferMaxLength

            End Sub

        End Class

        Public Class FontBuilder_Type3
            Public Sub New(numChars As Integer, firstCharVal As Integer, lastCharVal As Integer)

            End Sub

        End Class

    End Class


    ''' <summary>
    ''' The standard 14 base fonts: four each for Courier, Helvetica and Times, plus Symbol and
    ''' ZapfDingbats. Values run from 0 in declared order.
    ''' </summary>
    Public Enum PDFbaseFontNameEnum
        Courier
        CourierBold
        CourierOblique
        CourierBoldOblique
        Helvetica
        HelveticaBold
        HelveticaOblique
        HelveticaBoldOblique
        TimesRoman
        TimesBold
        TimesItalic
        TimesBoldItalic
        Symbol
        ZapfDingbats
    End Enum
    ''' <summary>
    ''' None is -1, which keeps it apart from Unknown at 0. The other values are the named version
    ''' times ten, e.g. 16 for the 1.6 AES entry.
    ''' </summary>
    Public Enum PDFencryptionType
        Unknown = 0
        None = -1
        Version1pt3_RC4_40bit = 13 '1.3 is an internal version number name, to match up with 1.3 Version of PDF specs, where it was used at the time
        Version1pt4_RC4_128bit = 14 '1.4 is an internal version number name, to match up with 1.4 Version of PDF specs, where it was introduced at the time (Acrobat 5.0 and onwards)
        Version1pt5_RC4_128bit = 15 '1.5 is an internal version number name, to match up with 1.5 Version of PDF specs, where it was introduced at the time (Acrobat 6.0 and onwards)
        Version1pt6_AES2_128bit = 16
        Version1pt8_AES3_256bit_XL3 = 18
        Version1pt9_AES3_256bit_XL8 = 19 'Acrobat X
        Version2pt1_AES3_256bit_GCM = 21 'PDF version 2.0, Acrobat 22
    End Enum
    Public Enum PDFobjInternalType
        Unknown
        Xref
        Dict
        Value
    End Enum

    ''' <summary>
    ''' Each value is the version times ten, e.g. Version1pt7 = 17, so the values rise with the
    ''' version.
    ''' </summary>
    Public Enum PDFsaveVersion
        Version1pt4 = 14
        Version1pt5 = 15
        Version1pt6 = 16
        Version1pt7 = 17
        Version1pt8 = 18
        Version1pt9 = 19
        Version2pt0 = 20
    End Enum
    ''' <summary>
    ''' Unknown is 0 and the rest count up from 1 in declared order, so Dict is 8.
    ''' </summary>
    Public Enum PDFvalType
        Unknown = 0
        Bool
        Number
        LiteralStr
        HexStr
        Name
        Array
        Null
        Dict
    End Enum

    ''' <summary>
    ''' The values are distinct powers of two, so several filters can be combined with Or into one
    ''' value and tested with And. For example, Flate Or Ascii85 gives 10.
    ''' </summary>
    Private Enum PDFstreamFilterEnum
        None = 0
        AsciiHex = 1
        Ascii85 = 2
        LZW = 4
        Flate = 8
        RLE = 16
        CCITTfax = 32
        JPEGdct = 64
        JPX = 128
        JBIG = 256
        Crypt = 512

    End Enum

End Module
