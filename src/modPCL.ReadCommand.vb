Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Drawing2D
Partial Module modPCL

    ''' <summary>
    ''' The type strings built below put "#" before the final character only when a parameter was
    ''' present. So a raster start with a value, such as Esc*r1A, reads back as "Esc*r#A", while
    ''' Esc*rB and Esc*rC carry no "#".
    ''' </summary>
    Public Const PCL_RAS_Start As String = "Esc*r#A"
    Public Const PCL_RAS_End1 As String = "Esc*rB"
    Public Const PCL_RAS_End2 As String = "Esc*rC"

    ''' <summary>
    ''' Decodes the single command that starts at the 1-based file offset pclFileOffset and returns
    ''' its type, total length and parameter through the ByRef arguments. pclBufferBytes and
    ''' pclFileBufferOffset form a cache that callers pass back on each call, so consecutive reads
    ''' share one file read. Passing 0 as the buffer offset forces a fresh load. The result is
    ''' always True.
    ''' </summary>
    Public Function PCLfile_ReadCommand_FromFileBuffer(ByVal fNum As Long, ByVal pclFileName As String, ByVal pclFileOffset As Long, ByRef pclBufferBytes() As Byte, ByRef pclFileBufferOffset As Long, ByRef pclFieldType As String, ByRef pclFieldLength As Integer, ByRef pclFieldParam As String) As Boolean

        Dim bytesA() As Byte
        Dim variableLength As Integer = 33768
        Dim varFilePos As Long = pclFileOffset - 1000
        variableLength = 100000
        ' Reading starts 80 bytes before the command so that a parameter in a combined command can
        ' look back to its Esc. Near the file start the window is clamped to 1: for offset 50,
        ' varFilePos is 1 and varBytePos is 49.
        varFilePos = pclFileOffset - 80
        If varFilePos < 1 Then varFilePos = 1
        Dim varBytePos As Integer = pclFileOffset - varFilePos
        Dim fileBytes(0) As Byte

        ' The cache is reloaded when it was never filled, when the offset lies in its last 1000
        ' bytes, when fewer than 80 of its bytes precede the offset, or when it is still the
        ' one-byte placeholder. For a 100,000-byte buffer starting at 1, offsets 81 to 99001 reuse
        ' it.
        If pclFileBufferOffset < 1 OrElse pclFileOffset > pclFileBufferOffset + pclBufferBytes.Length - 1000 OrElse pclFileOffset < pclFileBufferOffset + 80 OrElse _
            pclBufferBytes.Length < 2 _
            Then
            ReDim fileBytes(variableLength - 1)
            FileNum_Binary_GetBytes(fNum, varFilePos, variableLength, fileBytes)
            pclBufferBytes = fileBytes
            pclFileBufferOffset = varFilePos
        Else
            ' When the cache is reused, the command position is measured from the buffer's own
            ' start rather than from the 80-byte window.
            fileBytes = pclBufferBytes
            varBytePos = pclFileOffset - pclFileBufferOffset
        End If

        Dim currentChar As Char
        Dim currentPCLchar As String = ""
        Dim currentPCL_1stParam As String = ""
        Dim currentPCL_2ndParam As String = ""
        Dim pclFieldSuffixPrefix As String = "#"

        ' Byte 12 is a one-byte form feed and byte 27 starts an Esc command. Anything else is
        ' either a parameter that continues a combined command or plain text.
        Select Case fileBytes(varBytePos)
            Case 12
                pclFieldLength = 1
                pclFieldType = VB.Chr(fileBytes(varBytePos))
                pclFieldParam = ""

                GoTo finishPCL
            Case 27
                pclFieldParam = ""
                pclFieldType = "PCL_BeginGrp"
                pclFieldLength = 2

                ' A second byte from 33 to 47 marks a parameterized command. An optional lowercase
                ' third byte is its group character, and it makes the header 3 bytes long.
                If fileBytes(varBytePos + 1) >= 33 And fileBytes(varBytePos + 1) <= 47 Then
                    currentPCL_1stParam = VB.Chr(fileBytes(varBytePos + 1))
                    If fileBytes(varBytePos + 2) >= 96 And fileBytes(varBytePos + 2) <= 126 Then
                        currentPCL_2ndParam = VB.Chr(fileBytes(varBytePos + 2))
                        pclFieldLength = 3
                    End If
                    ' The scan stops at the first lowercase or uppercase byte after the header. A
                    ' lowercase byte means several parameters share the header, so only the header
                    ' is consumed. For Esc&l1o2A the type stays "PCL_BeginGrp", the parameter is
                    ' "Esc&l" and the length is 3, leaving "1o" and "2A" to later calls.
                    For i As Integer = varBytePos + pclFieldLength To fileBytes.Length - 1
                        If fileBytes(i) >= 96 And fileBytes(i) <= 126 Then
                            currentPCLchar = VB.Chr(fileBytes(i))
                            pclFieldLength = pclFieldLength
                            pclFieldParam = "Esc" & currentPCL_1stParam & currentPCL_2ndParam
                            Exit For
                        ElseIf fileBytes(i) >= 64 And fileBytes(i) <= 94 Then
                            currentPCLchar = VB.Chr(fileBytes(i))
                            pclFieldParam = ArrayB_GetString(fileBytes, varBytePos + pclFieldLength, i - varBytePos - pclFieldLength)
                            pclFieldLength = i - varBytePos + 1
                            ' A length of 4 means the terminator directly follows the
                            ' two-character header, as in Esc*rB. There is then no parameter and
                            ' the "#" is dropped, giving "Esc*rB".
                            If pclFieldLength = 4 Then
                                If currentPCLchar <> "" And currentPCL_1stParam <> "" And currentPCL_2ndParam <> "" Then
                                    pclFieldParam = ""
                                End If
                            End If
                            If pclFieldParam = "" Then pclFieldSuffixPrefix = ""
                            pclFieldType = "Esc" & currentPCL_1stParam & currentPCL_2ndParam & pclFieldSuffixPrefix & currentPCLchar
                            Exit For
                        End If
                    Next
                    pclFieldType = pclFieldType
                ElseIf fileBytes(varBytePos + 1) >= 48 And fileBytes(varBytePos + 1) <= 126 Then
                    currentPCLchar = VB.Chr(fileBytes(varBytePos + 1))
                    pclFieldLength = 2
                    pclFieldType = "Esc" & currentPCLchar
                    GoTo finishPCL
                End If

            Case Else
                ' A lowercase byte just before this one means the previous call consumed a group
                ' header or an earlier parameter of the same combined command. The varBytePos
                ' check keeps the look-back inside the buffer.
                If varBytePos > 0 AndAlso fileBytes(varBytePos - 1) >= 96 AndAlso fileBytes(varBytePos - 1) <= 126 Then
                    pclFieldLength = 1  'argument size
                    For i As Integer = varBytePos + pclFieldLength To fileBytes.Length - 1
                        ' The parameter is every byte from this position up to the terminator,
                        ' excluding it; for "1o" it is "1".
                        If fileBytes(i) >= 96 And fileBytes(i) <= 126 Then
                            currentPCLchar = VB.Chr(fileBytes(i))
                            pclFieldParam = ArrayB_GetString(fileBytes, varBytePos, i - varBytePos - pclFieldLength + 1)
                            pclFieldLength = pclFieldLength
                            If pclFieldParam = "" Then pclFieldSuffixPrefix = ""
                            pclFieldType = "Esc" & currentPCL_1stParam & currentPCL_2ndParam & pclFieldSuffixPrefix & currentPCLchar
                            Exit For
                        ElseIf fileBytes(i) >= 64 And fileBytes(i) <= 94 Then
                            currentPCLchar = VB.Chr(fileBytes(i))
                            pclFieldParam = ArrayB_GetString(fileBytes, varBytePos, i - varBytePos - pclFieldLength + 1)
                            pclFieldLength = i - varBytePos + 1
                            If pclFieldLength = 4 Then
                                If currentPCLchar <> "" And currentPCL_1stParam <> "" And currentPCL_2ndParam <> "" Then
                                    pclFieldParam = ""
                                End If
                            End If
                            If pclFieldParam = "" Then pclFieldSuffixPrefix = ""
                            pclFieldType = "Esc" & currentPCL_1stParam & currentPCL_2ndParam & pclFieldSuffixPrefix & currentPCLchar
                            Exit For
                        End If
                    Next
                    ' The group characters are recovered from the nearest Esc before this
                    ' position, which is why the 80-byte lead-in is kept. Continuing Esc&l1o2A,
                    ' "1o" gives "Esc&l#O" with length 2, and "2A" gives "Esc&l#A" with length 2.
                    For i As Integer = varBytePos - 1 To 0 Step -1
                        If fileBytes(i) = 27 Then
                            currentPCL_1stParam = VB.Chr(fileBytes(i + 1))
                            If fileBytes(i + 2) >= 96 And fileBytes(i + 2) <= 126 Then currentPCL_2ndParam = VB.Chr(fileBytes(i + 2))
                            ' A lowercase terminator is lowered by 32 to its uppercase form, so
                            ' 'o' (111) becomes 'O' (79). The part then gets the same type as the
                            ' standalone command.
                            If currentPCLchar <> "" AndAlso Asc(currentPCLchar) >= 96 Then currentPCLchar = VB.Chr(Asc(currentPCLchar) - 32)
                            If pclFieldParam = "" Then pclFieldSuffixPrefix = ""
                            pclFieldType = "Esc" & currentPCL_1stParam & currentPCL_2ndParam & pclFieldSuffixPrefix & currentPCLchar
                            ' The length is recomputed as the parameter plus its terminator,
                            ' replacing the value the forward scan set.
                            pclFieldLength = Len(pclFieldParam) + 1
                            Exit For
                        End If
                    Next
                Else    'PCL_Text?
                    Dim maxLen As Integer = 200
                    Dim moreFilePos As Integer = 0
                    Dim escFound As Boolean = False

                    pclFieldParam = ""
                    ' Text runs until the next Esc in the buffer, and its length is the distance
                    ' to it.
                    For i As Integer = varBytePos To fileBytes.Length - 1
                        If fileBytes(i) = 27 Then
                            pclFieldType = PCL_Text
                            pclFieldLength = i - varBytePos
                            pclFieldParam = pclFieldParam & ArrayB_GetString(fileBytes, varBytePos, i - varBytePos)
                            pclFileOffset = pclFileOffset + pclFieldLength
                            escFound = True
                            Exit For
                        End If
                    Next
                    ' When the buffer holds no later Esc, the text scanned so far is dropped and
                    ' the file is read again from the command's offset in 200-byte chunks. Each
                    ' chunk replaces the shared cache. Because 200 bytes is less than the
                    ' 1000-byte margin, the next call reloads it.
                    If escFound = False Then
                        pclFieldParam = ""

                        Do
                            ' At end of file the length counts only whole chunks already read, so
                            ' two chunks with no Esc give 400.
                            If pclFileOffset + maxLen * moreFilePos > FileNum_GetFileSize(fNum) Then
                                pclFieldType = PCL_Text
                                pclFieldLength = maxLen * moreFilePos
                                GoTo gotText
                            End If
                            'set new buffer and buf pos
                            ReDim fileBytes(maxLen - 1)
                            FileNum_Binary_GetBytes(fNum, pclFileOffset + maxLen * moreFilePos, fileBytes.Length, fileBytes)
                            pclBufferBytes = fileBytes
                            pclFileBufferOffset = pclFileOffset + maxLen * moreFilePos

                            'search through looking for Esc
                            varBytePos = 0  'always at beginning of buffer
                            For i As Integer = varBytePos To fileBytes.Length - 1
                                If fileBytes(i) = 27 Then
                                    pclFieldType = PCL_Text
                                    ' Earlier chunks count in full: an Esc at index 30 of the
                                    ' second chunk gives 200 + 30 = 230.
                                    pclFieldLength = i - varBytePos + maxLen * moreFilePos
                                    pclFieldParam = pclFieldParam & ArrayB_GetString(fileBytes, varBytePos, i - varBytePos)
                                    GoTo gotText
                                End If
                            Next
                            'didn't find a esc; keep reading more chars
                            moreFilePos = moreFilePos + 1
                            pclFieldParam = pclFieldParam & ArrayB_GetString(fileBytes, 0, fileBytes.Length)
                        Loop
gotText:
                    End If
                End If
        End Select

finishPCL:

        ' Text length is left as it is. For commands flagged by PCL_DoesFieldHaveTrailingData, the
        ' numeric parameter is the size of the data block that follows, so it is added to skip the
        ' block. A 7-byte command with parameter "120" gets length 127. A parameter with no
        ' leading number gives 0 and adds nothing. A sum beyond Integer.MaxValue is not added.
        If pclFieldType = PCL_Text Then
        Else
            If PCL_DoesFieldHaveTrailingData(pclFieldType) Then
                Dim trailingLength As Double = Val(pclFieldParam)
                If trailingLength > 0 AndAlso trailingLength <= Integer.MaxValue - pclFieldLength Then pclFieldLength = pclFieldLength + trailingLength
            End If
        End If

SkipPCL:
        PCLfile_ReadCommand_FromFileBuffer = True
    End Function

    ''' <summary>
    ''' Walks the file command by command from pclFileOffset and returns the offset of the first
    ''' command whose type equals either search string. It returns -1 once the offset reaches the
    ''' file size. fileBytes and bufPos start as the placeholder and 0, so the first read loads the
    ''' cache, which later calls reuse.
    ''' </summary>
    Public Function PCLfile_FindFieldByType(ByVal pclFileName As String, ByVal pclFieldTypeToFind As String, ByVal pclFileOffset As Long, ByVal pclFileNum As Long, Optional ByVal altFieldToFind As String = "") As Long

        Dim fieldType As String = ""
        Dim fieldLen As Integer
        Dim fieldData As String = ""
        Dim fileBytes(0) As Byte
        Dim bufPos As Long = 0
        Dim maxFilesize As Long = FileNum_GetFileSize(pclFileNum)

        While pclFileOffset < maxFilesize

            PCLfile_ReadCommand_FromFileBuffer(pclFileNum, pclFileName, pclFileOffset, fileBytes, bufPos, fieldType, fieldLen, fieldData)

            If fieldType = pclFieldTypeToFind Then
                Return pclFileOffset
            End If
            If altFieldToFind <> "" Then
                If fieldType = altFieldToFind Then
                    Return pclFileOffset
                End If
            End If

            ' The next command starts right after this one, including any trailing data counted
            ' into fieldLen.
            pclFileOffset = pclFileOffset + fieldLen
        End While

        PCLfile_FindFieldByType = -1
    End Function

    ''' <summary>
    ''' Uses the same walk as PCLfile_FindFieldByType, but returns the offset of the command that
    ''' closes the object opened by pclStartFieldType. That is a raster end for a raster start, or
    ''' re-entry to PCL for a GL2 start. Any other start type matches nothing, so the result is -1.
    ''' </summary>
    Public Function PCLfile_FindEndOfObject(ByVal pclFileName As String, ByVal pclFileOffset As Long, ByVal pclFileNum As Long, ByVal pclStartFieldType As String) As Long

        Dim fieldType As String = ""
        Dim fieldLen As Integer
        Dim fieldData As String = ""
        Dim fileBytes(0) As Byte
        Dim bufPos As Long = 0
        Dim maxFilesize As Long = FileNum_GetFileSize(pclFileNum)

        While pclFileOffset < maxFilesize

            PCLfile_ReadCommand_FromFileBuffer(pclFileNum, pclFileName, pclFileOffset, fileBytes, bufPos, fieldType, fieldLen, fieldData)

            If fieldType = PCL_RAS_End1 Or fieldType = PCL_RAS_End2 Then
                If pclStartFieldType = PCL_RAS_Start Then Return pclFileOffset
            ElseIf fieldType = PCL_FRAME_EnterPCL Then
                If pclStartFieldType = PCL_FRAME_EnterGL2 Then Return pclFileOffset
            End If

            pclFileOffset = pclFileOffset + fieldLen
        End While

        PCLfile_FindEndOfObject = -1
    End Function

    ''' <summary>
    ''' Decodes one command like PCLfile_ReadCommand_FromFileBuffer, but without a cache: every call
    ''' reads a fresh 1000-byte window starting 80 bytes before the offset. When openFileNumber is
    ''' below 1, the file is opened here and closed in the Finally block, even on an exception.
    ''' </summary>
    Public Function PCLfile_ReadCommand(ByVal pclFileName As String, ByVal pclFileOffset As Long, ByRef pclFieldType As String, ByRef pclFieldLength As Integer, ByRef pclFieldParam As String, Optional ByVal openFileNumber As Long = -1) As Boolean

        Dim fileNum As Long
        Dim bytesA() As Byte

        If openFileNumber < 1 Then
            FileNum_OpenBINARY(pclFileName, fileNum)
        Else
            fileNum = openFileNumber
        End If

        Try

        Dim variableLength As Integer = 33768
        Dim varFilePos As Long = pclFileOffset - 1000
        variableLength = 33768
        varFilePos = pclFileOffset - 1000

        If varFilePos < 1 Then varFilePos = 1
        Dim varBytePos As Integer = pclFileOffset - varFilePos

        ' Only these values take effect; the 33,768-byte window set above is replaced before any
        ' read. For offset 500 the window covers file bytes 420 to 1419, and the command sits at
        ' index 80.
        variableLength = 1000
        varFilePos = pclFileOffset - 80
        If varFilePos < 1 Then varFilePos = 1
        varBytePos = pclFileOffset - varFilePos

        ReDim bytesA(variableLength - 1)
        FileNum_Binary_GetBytes(fileNum, varFilePos, variableLength, bytesA)

        Dim currentChar As Char
        Dim currentPCLchar As String = ""
        Dim currentPCL_1stParam As String = ""
        Dim currentPCL_2ndParam As String = ""
        Dim pclFieldSuffixPrefix As String = "#"

        Select Case bytesA(varBytePos)
            Case 12
                pclFieldLength = 1
                pclFieldType = VB.Chr(bytesA(varBytePos))
                pclFieldParam = ""

                GoTo finishPCL
            Case 27
                pclFieldParam = ""
                pclFieldType = "PCL_BeginGrp"
                pclFieldLength = 2

                ' Decoding matches PCLfile_ReadCommand_FromFileBuffer, except that the forward
                ' scans are limited to the 1000-byte window.
                If bytesA(varBytePos + 1) >= 33 And bytesA(varBytePos + 1) <= 47 Then
                    currentPCL_1stParam = VB.Chr(bytesA(varBytePos + 1))
                    If bytesA(varBytePos + 2) >= 96 And bytesA(varBytePos + 2) <= 126 Then
                        currentPCL_2ndParam = VB.Chr(bytesA(varBytePos + 2))
                        pclFieldLength = 3
                    End If
                    For i As Integer = varBytePos + pclFieldLength To bytesA.Length - 1
                        If bytesA(i) >= 96 And bytesA(i) <= 126 Then
                            currentPCLchar = VB.Chr(bytesA(i))
                            pclFieldLength = pclFieldLength
                            pclFieldParam = "Esc" & currentPCL_1stParam & currentPCL_2ndParam
                            Exit For
                        ElseIf bytesA(i) >= 64 And bytesA(i) <= 94 Then
                            currentPCLchar = VB.Chr(bytesA(i))
                            pclFieldParam = ArrayB_GetString(bytesA, varBytePos + pclFieldLength, i - varBytePos - pclFieldLength)
                            pclFieldLength = i - varBytePos + 1
                            If pclFieldLength = 4 Then
                                If currentPCLchar <> "" And currentPCL_1stParam <> "" And currentPCL_2ndParam <> "" Then
                                    pclFieldParam = ""
                                End If
                            End If
                            If pclFieldParam = "" Then pclFieldSuffixPrefix = ""
                            pclFieldType = "Esc" & currentPCL_1stParam & currentPCL_2ndParam & pclFieldSuffixPrefix & currentPCLchar
                            Exit For
                        End If
                    Next
                    pclFieldType = pclFieldType
                ElseIf bytesA(varBytePos + 1) >= 48 And bytesA(varBytePos + 1) <= 126 Then
                    currentPCLchar = VB.Chr(bytesA(varBytePos + 1))
                    pclFieldLength = 2
                    pclFieldType = "Esc" & currentPCLchar
                    GoTo finishPCL
                End If

            Case Else
                If varBytePos > 0 AndAlso bytesA(varBytePos - 1) >= 96 AndAlso bytesA(varBytePos - 1) <= 126 Then
                    pclFieldLength = 1  'argument size
                    For i As Integer = varBytePos + pclFieldLength To bytesA.Length - 1
                        If bytesA(i) >= 96 And bytesA(i) <= 126 Then
                            currentPCLchar = VB.Chr(bytesA(i))
                            pclFieldParam = ArrayB_GetString(bytesA, varBytePos, i - varBytePos - pclFieldLength + 1)
                            pclFieldLength = pclFieldLength
                            If pclFieldParam = "" Then pclFieldSuffixPrefix = ""
                            pclFieldType = "Esc" & currentPCL_1stParam & currentPCL_2ndParam & pclFieldSuffixPrefix & currentPCLchar
                            Exit For
                        ElseIf bytesA(i) >= 64 And bytesA(i) <= 94 Then
                            currentPCLchar = VB.Chr(bytesA(i))
                            pclFieldParam = ArrayB_GetString(bytesA, varBytePos, i - varBytePos - pclFieldLength + 1)
                            pclFieldLength = i - varBytePos + 1
                            If pclFieldLength = 4 Then
                                If currentPCLchar <> "" And currentPCL_1stParam <> "" And currentPCL_2ndParam <> "" Then
                                    pclFieldParam = ""
                                End If
                            End If
                            If pclFieldParam = "" Then pclFieldSuffixPrefix = ""
                            pclFieldType = "Esc" & currentPCL_1stParam & currentPCL_2ndParam & pclFieldSuffixPrefix & currentPCLchar
                            Exit For
                        End If
                    Next
                    For i As Integer = varBytePos - 1 To 0 Step -1
                        If bytesA(i) = 27 Then
                            currentPCL_1stParam = VB.Chr(bytesA(i + 1))
                            If bytesA(i + 2) >= 96 And bytesA(i + 2) <= 126 Then currentPCL_2ndParam = VB.Chr(bytesA(i + 2))
                            If currentPCLchar <> "" AndAlso Asc(currentPCLchar) >= 96 Then currentPCLchar = VB.Chr(Asc(currentPCLchar) - 32)
                            If pclFieldParam = "" Then pclFieldSuffixPrefix = ""
                            pclFieldType = "Esc" & currentPCL_1stParam & currentPCL_2ndParam & pclFieldSuffixPrefix & currentPCLchar
                            pclFieldLength = Len(pclFieldParam) + 1
                            Exit For
                        End If
                    Next
                Else    'PCL_Text?
                    ' Text past the window is read in 2000-byte chunks held only in bytesA, so no
                    ' caller state changes.
                    Dim maxLen As Integer = 2000
                    Dim moreFilePos As Integer = 0
                    Dim escFound As Boolean = False

                    pclFieldParam = ""
                    For i As Integer = varBytePos To bytesA.Length - 1
                        If bytesA(i) = 27 Then
                            pclFieldType = PCL_Text
                            pclFieldLength = i - varBytePos
                            pclFieldParam = pclFieldParam & ArrayB_GetString(bytesA, varBytePos, i - varBytePos)
                            pclFileOffset = pclFileOffset + pclFieldLength
                            escFound = True
                            Exit For
                        End If
                    Next
                    If escFound = False Then
                        pclFieldParam = ""

                        Do
                            If pclFileOffset + maxLen * moreFilePos > FileNum_GetFileSize(fileNum) Then
                                pclFieldType = PCL_Text
                                pclFieldLength = maxLen * moreFilePos
                                GoTo gotText
                            End If
                            'set new buffer and buf pos
                            ReDim bytesA(maxLen - 1)
                            FileNum_Binary_GetBytes(fileNum, pclFileOffset + maxLen * moreFilePos, bytesA.Length, bytesA)

                            'search through looking for Esc
                            varBytePos = 0  'always at beginning of buffer
                            For i As Integer = varBytePos To bytesA.Length - 1
                                If bytesA(i) = 27 Then
                                    pclFieldType = PCL_Text
                                    ' Earlier chunks count in full: an Esc at index 30 of the
                                    ' second chunk gives 2000 + 30 = 2030.
                                    pclFieldLength = i - varBytePos + maxLen * moreFilePos
                                    pclFieldParam = pclFieldParam & ArrayB_GetString(bytesA, varBytePos, i - varBytePos)
                                    GoTo gotText
                                End If
                            Next
                            'didn't find a esc; keep reading more chars
                            moreFilePos = moreFilePos + 1
                            pclFieldParam = pclFieldParam & ArrayB_GetString(bytesA, 0, bytesA.Length)
                        Loop
gotText:
                    End If
                End If
        End Select

finishPCL:

        ' Trailing data is added as in the buffered version, under the same Integer.MaxValue
        ' limit.
        If pclFieldType = PCL_Text Then
        Else
            If PCL_DoesFieldHaveTrailingData(pclFieldType) Then
                Dim trailingLength As Double = Val(pclFieldParam)
                If trailingLength > 0 AndAlso trailingLength <= Integer.MaxValue - pclFieldLength Then pclFieldLength = pclFieldLength + trailingLength
            End If
        End If

SkipPCL:
            ' The Finally block still runs after this Return, so a file opened here is closed.
            Return True
        Finally
            If openFileNumber < 1 Then
                FileNum_Close(fileNum)
            End If
        End Try
    End Function


End Module
