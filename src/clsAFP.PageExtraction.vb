Partial Friend Class clsAFP

    ''' <summary>
    ''' Three-byte structured field identifier that AFP_BuildPTDstring hands to
    ''' AFP_CreateFieldPrefix. It fits in 24 bits, so the fourth, high byte of the Integer is zero.
    ''' </summary>
    Public Const AFP_PTD As Integer = &HD3B19B

    ''' <summary>
    ''' Copies a run of pages to a new file, optionally embedding the resources those pages need
    ''' </summary>
    Public Function AFPfile_ExtractPages(ByVal afpFileName As String, ByVal afpPageOffset As Long, ByVal numPagesToExtract As Integer, ByVal outputFileName As String, ByVal embedResources As Boolean, Optional ByVal ExternalResourcePaths As String = "") As Boolean
        ' File handles filled in by modFileAPI. The L0 block closes both, on any open failure.
        Dim inFileNum As Integer
        Dim outFileNum As Integer
        Dim fileSize As Long
        Dim readPos As Long
        ' Output positions are 1-based, like the input positions. The first byte of the file is
        ' position 1.
        Dim writePos As Long
        Dim fieldBuf() As Byte
        Dim fieldLen As Integer
        Dim fieldType As Integer
        Dim fieldStr As String
        ' Starts at 0 and goes up once per End Page field copied. It is checked against
        ' numPagesToExtract after each increment.
        Dim pageCount As Integer
        Dim i As Integer
        Dim retVal As Boolean
        ' These counts are filled by AFPread_GetPageRequirements, each with the number of names it
        ' placed in the matching array.
        Dim cfCount As Integer
        Dim res2Count As Integer
        Dim res3Count As Integer
        Dim res4Count As Integer
        Dim res5Count As Integer
        Dim res6Count As Integer
        Dim extraCount As Integer

        ' A missing input file returns False before any output file is opened, so nothing is
        ' created.
        If Not AFPfile_FileExists(afpFileName) Then
            Return False
        End If

        ' Only the open calls are guarded. On Error GoTo 0 switches the handler off again, so an
        ' error in the copy loop goes back to the caller instead of reaching L0.
        On Error GoTo L0
        modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFileName, inFileNum)
        fileSize = modFileAPI.FileNum_GetFileSize(inFileNum)
        On Error GoTo 0

        ' afpPageOffset is used directly as the 1-based byte position of the first field to copy.
        ' It must point at the start of a field, because the loop reads a field header there.
        readPos = afpPageOffset

        On Error GoTo L0
        ' The output file is opened for output and closed before the binary open, so the binary
        ' handle writes into a freshly created file from position 1.
        modFileAPI.FileNum_OpenOUTPUT(outputFileName, outFileNum)
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_OpenBINARY(outputFileName, outFileNum)
        On Error GoTo 0

        writePos = 1
        ' The resource group's begin record goes at position 1. Any embedded resources are then
        ' appended after it, and the end record is placed at the file's end afterwards.
        fieldStr = AFP_BuildBRGstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)

        Dim cfArray(0) As String
        Dim res2Array(0) As String
        Dim res3Array(0) As String
        Dim res4Array(0) As String
        Dim res5Array(0) As String
        Dim res6Array(0) As String
        Dim extraArray1(0) As String
        Dim extraArray2(0) As String

        ' Resources are listed for the same offset and page count as the copy below. Each name is
        ' then written through outFileNum, so the resources land inside the group that was just
        ' opened.
        If embedResources Then
            AFPread_GetPageRequirements(afpFileName, afpPageOffset, numPagesToExtract, cfArray, cfCount, res2Array, res2Count, res3Array, res3Count, res4Array, res4Count, res5Array, res5Count, res6Array, res6Count, extraArray1, extraArray2, extraCount, True, False, ExternalResourcePaths)
            For i = 0 To cfCount - 1
                retVal = AFPread_ExtractResource(afpFileName, cfArray(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
            For i = 0 To res2Count - 1
                retVal = AFPread_ExtractResource(afpFileName, res2Array(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
            For i = 0 To res3Count - 1
                retVal = AFPread_ExtractResource(afpFileName, res3Array(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
            ' The lists are embedded in the order cf, 2, 3, 5, 4, 6, with list 5 ahead of list 4.
            ' Changing this loop order changes the order of resources in the output.
            For i = 0 To res5Count - 1
                retVal = AFPread_ExtractResource(afpFileName, res5Array(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
            For i = 0 To res4Count - 1
                retVal = AFPread_ExtractResource(afpFileName, res4Array(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
            For i = 0 To res6Count - 1
                retVal = AFPread_ExtractResource(afpFileName, res6Array(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
        End If

        ' AFPread_ExtractResource wrote through the same handle, so writePos no longer marks the
        ' end of the file. It is recomputed from the file size before the group is closed.
        writePos = modFileAPI.FileNum_GetFileSize(outFileNum) + 1
        fieldStr = AFP_BuildERGstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)

        ' From here on writePos is advanced by hand after each write instead of being read back
        ' from the file size.
        writePos = modFileAPI.FileNum_GetFileSize(outFileNum) + 1
        fieldStr = AFP_BuildBDTstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)
        writePos = writePos + Len(fieldStr)

        ' Each pass reads one field header at readPos and copies exactly fieldLen bytes unchanged.
        ' The loop ends after the requested number of End Page fields, at end of file, or on a bad
        ' length.
        Do
            If readPos > fileSize Then Exit Do
            AFPfile_ReadField(afpFileName, readPos, fieldType, fieldLen, inFileNum)
            ' A length of zero or less would never move readPos. A length larger than the bytes
            ' left would read past the end. Either case ends the copy, for example with fileSize
            ' 1000 and readPos 995, fieldLen may be at most 6.
            If fieldLen <= 0 OrElse fieldLen > fileSize - readPos + 1 Then Exit Do
            ' The buffer is sized to the field, so the read at readPos fetches exactly that field.
            ReDim fieldBuf(fieldLen - 1)
            modFileAPI.FileNum_Binary_GetBytes(inFileNum, readPos, -1, fieldBuf)
            modFileAPI.FileNum_Binary_PutBytes(outFileNum, writePos, fieldBuf)
            readPos = readPos + fieldLen
            writePos = writePos + fieldLen
            If fieldType = AFP_EPG Then
                pageCount = pageCount + 1
                ' With numPagesToExtract at 0 or below, the first End Page still makes pageCount
                ' 1, which is >= the limit. At least one page is copied when one is found.
                If pageCount >= numPagesToExtract Then Exit Do
            End If
        Loop

        ' The end-document record goes right after the last byte copied, and both handles are
        ' closed after it.
        fieldStr = AFP_BuildEDTstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_Close(inFileNum)
        Return True

' Reached only from a failure while opening the input or the output file; the function then
' reports False.
L0:
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_Close(inFileNum)
        Return False
    End Function

    ''' <summary>
    ''' Copies the file header and a run of pages to a new file, optionally changing the page size
    ''' </summary>
    Public Function AFPfile_ExtractPages2(ByVal afpFileName As String, ByVal afpPageOffset As Long, ByVal numPagesToExtract As Integer, ByVal outputFileName As String, ByVal embedResources As Boolean, Optional ByVal ExternalResourcePaths As String = "", Optional ByVal newPgWidth_Inches As Double = 0, Optional ByVal newPgHeight_Inches As Double = 0, Optional ByVal includeX5A As Boolean = True) As Boolean
        Dim inFileNum As Integer
        Dim outFileNum As Integer
        Dim fileSize As Long
        Dim readPos As Long
        ' Byte size from AFPfile_GetHeaderSize. The header loop copies fields while readPos is
        ' below it.
        Dim headerSize As Long
        Dim writePos As Long
        Dim fieldLen As Integer
        Dim fieldType As Integer
        Dim fieldStr As String
        Dim pgdStr As String
        Dim pgWidth As Integer
        Dim pgHeight As Integer
        Dim pgDPIx As Integer
        Dim pgDPIy As Integer
        Dim pageCount As Integer

        If Not AFPfile_FileExists(afpFileName) Then
            Return False
        End If

        ' The header size is taken from the file name alone, before the file is opened here.
        headerSize = AFPfile_GetHeaderSize(afpFileName, False)

        On Error GoTo L0
        modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFileName, inFileNum)
        fileSize = modFileAPI.FileNum_GetFileSize(inFileNum)
        On Error GoTo 0

        ' Header copying starts at the first byte of the input.
        readPos = 1

        On Error GoTo L0
        modFileAPI.FileNum_OpenOUTPUT(outputFileName, outFileNum)
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_OpenBINARY(outputFileName, outFileNum)
        On Error GoTo 0

        writePos = 1
        ' Both buffers start with one element and are resized for each field read.
        Dim fieldBuf(0) As Byte
        Dim tmpBuf(0) As Byte

        '------------------------- copy the header -------------------------
        Do
            ' This check and the Loop Until test both stop at headerSize. A field that starts
            ' below headerSize is still copied whole, even if it runs past it.
            If readPos >= headerSize Then Exit Do
            AFPfile_ReadField(afpFileName, readPos, fieldType, fieldLen, inFileNum)
            If fieldLen <= 0 OrElse fieldLen > fileSize - readPos + 1 Then Exit Do
            ReDim fieldBuf(fieldLen - 1)
            modFileAPI.FileNum_Binary_GetBytes(inFileNum, readPos, -1, fieldBuf)
            ' With includeX5A set, a field whose first byte is not &H5A gets that byte written in
            ' front of it. writePos then moves one extra byte, so every copied field begins with
            ' &H5A.
            If includeX5A AndAlso fieldBuf(0) <> &H5A Then
                modFileAPI.FileNum_Binary_PutByte(outFileNum, writePos, &H5A)
                writePos = writePos + 1
            End If
            ' Without includeX5A, a leading &H5A is dropped. For fieldLen 10, tmpBuf gets bytes 1
            ' to 9 at 0 to 8, fieldBuf is resized to 9 elements and takes those 9 bytes back.
            If Not includeX5A AndAlso fieldBuf(0) = &H5A Then
                ReDim tmpBuf(fieldLen - 1)
                Array.Copy(fieldBuf, 1, tmpBuf, 0, fieldLen - 1)
                ReDim fieldBuf(fieldLen - 2)
                Array.Copy(tmpBuf, 0, fieldBuf, 0, fieldLen - 1)
            End If
            modFileAPI.FileNum_Binary_PutBytes(outFileNum, writePos, fieldBuf)
            ' writePos moves by the buffer's length, not fieldLen, because the step above can
            ' shorten the buffer by one. readPos still moves by the full fieldLen.
            writePos = writePos + fieldBuf.Length
            readPos = readPos + fieldLen
        Loop Until readPos >= headerSize Or modFileAPI.FileNum_IsEOF(inFileNum)

        '------------------------- copy the pages -------------------------
        readPos = afpPageOffset
        ' The page section starts at afpPageOffset. The begin-document record is appended at the
        ' current end of the output, after the header.
        writePos = modFileAPI.FileNum_GetFileSize(outFileNum) + 1
        fieldStr = AFP_BuildBDTstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)
        writePos = writePos + Len(fieldStr)

        pgdStr = ""
        Do
            If readPos > fileSize Then Exit Do
            AFPfile_ReadField(afpFileName, readPos, fieldType, fieldLen, inFileNum)
            If fieldLen <= 0 OrElse fieldLen > fileSize - readPos + 1 Then Exit Do
            ReDim fieldBuf(fieldLen - 1)
            modFileAPI.FileNum_Binary_GetBytes(inFileNum, readPos, -1, fieldBuf)
            readPos = readPos + fieldLen

            ' When a new size is requested, only PGD fields are rebuilt and every other field is
            ' copied byte for byte. The &H5A option is applied only in the Else branch, where no
            ' size is given.
            If newPgWidth_Inches > 0 Or newPgHeight_Inches > 0 Then
                If fieldType = AFP_PGD Then
                    ' Resolution and size come from the original PGD. The new dimension is
                    ' resolution times inches, so 300 and 8.5 inches give 2550. A dimension left
                    ' at 0 inches keeps its original value.
                    AFP_GetPGDinfo_Bytes(fieldBuf, pgWidth, pgHeight, pgDPIx, pgDPIy)
                    If newPgWidth_Inches > 0 Then
                        pgWidth = CInt(pgDPIx * newPgWidth_Inches)
                    End If
                    If newPgHeight_Inches > 0 Then
                        pgHeight = CInt(pgDPIy * newPgHeight_Inches)
                    End If
                    ' The rebuilt PGD takes the place of the original field. writePos moves by
                    ' Len(pgdStr), which need not equal the original fieldLen.
                    pgdStr = AFP_BuildPGDstring(pgWidth, pgHeight, pgDPIx, pgDPIy)
                    modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, pgdStr)
                    writePos = writePos + Len(pgdStr)
                Else
                    modFileAPI.FileNum_Binary_PutBytes(outFileNum, writePos, fieldBuf)
                    ' An unchanged field advances writePos by its own length.
                    writePos = writePos + fieldLen
                End If
            Else
                If includeX5A AndAlso fieldBuf(0) <> &H5A Then
                    modFileAPI.FileNum_Binary_PutByte(outFileNum, writePos, &H5A)
                    writePos = writePos + 1
                End If
                If Not includeX5A AndAlso fieldBuf(0) = &H5A Then
                    ReDim tmpBuf(fieldLen - 1)
                    Array.Copy(fieldBuf, 1, tmpBuf, 0, fieldLen - 1)
                    ReDim fieldBuf(fieldLen - 2)
                    Array.Copy(tmpBuf, 0, fieldBuf, 0, fieldLen - 1)
                End If
                modFileAPI.FileNum_Binary_PutBytes(outFileNum, writePos, fieldBuf)
                writePos = writePos + fieldBuf.Length
            End If

            ' Pages are counted the same way as in AFPfile_ExtractPages, so the copy stops after
            ' the requested number of End Page fields.
            If fieldType = AFP_EPG Then
                pageCount = pageCount + 1
                If pageCount >= numPagesToExtract Then Exit Do
            End If
        Loop

        ' The end-document record follows the last field written.
        fieldStr = AFP_BuildEDTstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_Close(inFileNum)
        Return True

L0:
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_Close(inFileNum)
        Return False
    End Function

    ''' <summary>
    ''' Copies the file header and the pages at the given offsets to a new file, optionally changing the page size
    ''' </summary>
    Public Function AFPfile_ExtractPages3(ByVal afpFileName As String, ByVal pgOffsetArray() As Long, ByVal pgOffsetCount As Integer, ByVal outputFileName As String, ByVal embedResources As Boolean, Optional ByVal ExternalResourcePaths As String = "", Optional ByVal newPgWidth_Inches As Double = 0, Optional ByVal newPgHeight_Inches As Double = 0, Optional ByVal includeX5A As Boolean = True) As Boolean
        Dim inFileNum As Integer
        Dim outFileNum As Integer
        Dim fileSize As Long
        Dim readPos As Long
        Dim headerSize As Long
        Dim writePos As Long
        Dim fieldLen As Integer
        Dim fieldType As Integer
        Dim fieldStr As String
        Dim pgdStr As String
        Dim pgWidth As Integer
        Dim pgHeight As Integer
        Dim pgDPIx As Integer
        Dim pgDPIy As Integer
        Dim pageCount As Integer
        Dim i As Integer

        If Not AFPfile_FileExists(afpFileName) Then
            Return False
        End If

        ' The header copied below runs from position 1 up to this size.
        headerSize = AFPfile_GetHeaderSize(afpFileName, False)

        On Error GoTo L0
        modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFileName, inFileNum)
        fileSize = modFileAPI.FileNum_GetFileSize(inFileNum)
        On Error GoTo 0

        readPos = 1

        On Error GoTo L0
        modFileAPI.FileNum_OpenOUTPUT(outputFileName, outFileNum)
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_OpenBINARY(outputFileName, outFileNum)
        On Error GoTo 0

        writePos = 1
        Dim fieldBuf(0) As Byte
        Dim tmpBuf(0) As Byte

        '------------------------- copy the header -------------------------
        Do
            If readPos >= headerSize Then Exit Do
            AFPfile_ReadField(afpFileName, readPos, fieldType, fieldLen, inFileNum)
            If fieldLen <= 0 OrElse fieldLen > fileSize - readPos + 1 Then Exit Do
            ReDim fieldBuf(fieldLen - 1)
            modFileAPI.FileNum_Binary_GetBytes(inFileNum, readPos, -1, fieldBuf)
            If includeX5A AndAlso fieldBuf(0) <> &H5A Then
                modFileAPI.FileNum_Binary_PutByte(outFileNum, writePos, &H5A)
                writePos = writePos + 1
            End If
            If Not includeX5A AndAlso fieldBuf(0) = &H5A Then
                ReDim tmpBuf(fieldLen - 1)
                Array.Copy(fieldBuf, 1, tmpBuf, 0, fieldLen - 1)
                ReDim fieldBuf(fieldLen - 2)
                Array.Copy(tmpBuf, 0, fieldBuf, 0, fieldLen - 1)
            End If
            modFileAPI.FileNum_Binary_PutBytes(outFileNum, writePos, fieldBuf)
            writePos = writePos + fieldBuf.Length
            readPos = readPos + fieldLen
        Loop Until readPos >= headerSize Or modFileAPI.FileNum_IsEOF(inFileNum)

        ' The begin-document record follows the header directly. writePos is not advanced here,
        ' because each page below recomputes it from the file size.
        fieldStr = AFP_BuildBDTstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)

        '------------------------- copy each page -------------------------
        For i = 0 To pgOffsetCount - 1
            ' Each entry is a 1-based byte position where one page's fields begin. The inner loop
            ' copies from there up to that page's first End Page field.
            readPos = pgOffsetArray(i)
            ' Reading the file size before each page appends the page after everything already
            ' written, including the begin-document record.
            writePos = modFileAPI.FileNum_GetFileSize(outFileNum) + 1

            pgdStr = ""
            Do
                If readPos > fileSize Then Exit Do
                AFPfile_ReadField(afpFileName, readPos, fieldType, fieldLen, inFileNum)
                If fieldLen <= 0 OrElse fieldLen > fileSize - readPos + 1 Then Exit Do
                ReDim fieldBuf(fieldLen - 1)
                modFileAPI.FileNum_Binary_GetBytes(inFileNum, readPos, -1, fieldBuf)
                readPos = readPos + fieldLen

                ' PGD fields are rebuilt the same way as in AFPfile_ExtractPages2. Other fields
                ' either pass through unchanged or get the &H5A handling when no size is
                ' requested.
                If newPgWidth_Inches > 0 Or newPgHeight_Inches > 0 Then
                    If fieldType = AFP_PGD Then
                        ' For example, a PGD with 240 DPI horizontally and a width of 8 inches is
                        ' rewritten with width 1920.
                        AFP_GetPGDinfo_Bytes(fieldBuf, pgWidth, pgHeight, pgDPIx, pgDPIy)
                        If newPgWidth_Inches > 0 Then
                            pgWidth = CInt(pgDPIx * newPgWidth_Inches)
                        End If
                        If newPgHeight_Inches > 0 Then
                            pgHeight = CInt(pgDPIy * newPgHeight_Inches)
                        End If
                        pgdStr = AFP_BuildPGDstring(pgWidth, pgHeight, pgDPIx, pgDPIy)
                        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, pgdStr)
                        writePos = writePos + Len(pgdStr)
                    Else
                        modFileAPI.FileNum_Binary_PutBytes(outFileNum, writePos, fieldBuf)
                        writePos = writePos + fieldLen
                    End If
                Else
                    If includeX5A AndAlso fieldBuf(0) <> &H5A Then
                        modFileAPI.FileNum_Binary_PutByte(outFileNum, writePos, &H5A)
                        writePos = writePos + 1
                    End If
                    If Not includeX5A AndAlso fieldBuf(0) = &H5A Then
                        ReDim tmpBuf(fieldLen - 1)
                        Array.Copy(fieldBuf, 1, tmpBuf, 0, fieldLen - 1)
                        ReDim fieldBuf(fieldLen - 2)
                        Array.Copy(tmpBuf, 0, fieldBuf, 0, fieldLen - 1)
                    End If
                    modFileAPI.FileNum_Binary_PutBytes(outFileNum, writePos, fieldBuf)
                    writePos = writePos + fieldBuf.Length
                End If

                ' Exactly one End Page is copied per offset, so an offset that points into the
                ' middle of a page copies only the rest of that page. pageCount is counted but
                ' does not limit the loop.
                If fieldType = AFP_EPG Then
                    pageCount = pageCount + 1
                    Exit Do
                End If
            Loop
        Next i

        ' writePos is the position just after the last field written, where the end-document
        ' record goes.
        fieldStr = AFP_BuildEDTstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_Close(inFileNum)
        Return True

L0:
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_Close(inFileNum)
        Return False
    End Function

    ''' <summary>
    ''' Copies the pages at the given offsets to a new file, optionally embedding the resources of the whole file
    ''' </summary>
    Public Function AFPfile_ExtractPageArray(ByVal afpFileName As String, ByRef pageOffsetArray() As Long, ByVal pageOffsetCount As Integer, ByVal outputFileName As String, ByVal embedResources As Boolean, Optional ByVal ExternalResourcePaths As String = "") As Boolean
        Dim inFileNum As Integer
        Dim outFileNum As Integer
        Dim fileSize As Long
        Dim readPos As Long
        Dim writePos As Long
        Dim fieldBuf() As Byte
        Dim fieldLen As Integer
        Dim fieldType As Integer
        Dim fieldStr As String
        Dim pageCount As Integer
        Dim i As Integer
        Dim retVal As Boolean
        Dim cfCount As Integer
        Dim res2Count As Integer
        Dim res3Count As Integer
        Dim res4Count As Integer
        Dim res5Count As Integer
        Dim res6Count As Integer
        Dim extraCount As Integer

        If Not AFPfile_FileExists(afpFileName) Then
            Return False
        End If

        On Error GoTo L0
        modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFileName, inFileNum)
        fileSize = modFileAPI.FileNum_GetFileSize(inFileNum)
        On Error GoTo 0

        On Error GoTo L0
        modFileAPI.FileNum_OpenOUTPUT(outputFileName, outFileNum)
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_OpenBINARY(outputFileName, outFileNum)
        On Error GoTo 0

        writePos = 1
        fieldStr = AFP_BuildBRGstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)

        Dim cfArray(0) As String
        Dim res2Array(0) As String
        Dim res3Array(0) As String
        Dim res4Array(0) As String
        Dim res5Array(0) As String
        Dim res6Array(0) As String
        Dim extraArray1(0) As String
        Dim extraArray2(0) As String

        If embedResources Then
            ' Requirements are gathered from offset 0 for 99999999 pages, which covers the whole
            ' file. The embedded resources can therefore include ones that the listed pages do not
            ' use.
            AFPread_GetPageRequirements(afpFileName, 0, 99999999, cfArray, cfCount, res2Array, res2Count, res3Array, res3Count, res4Array, res4Count, res5Array, res5Count, res6Array, res6Count, extraArray1, extraArray2, extraCount, True, False, ExternalResourcePaths)
            For i = 0 To cfCount - 1
                retVal = AFPread_ExtractResource(afpFileName, cfArray(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
            For i = 0 To res2Count - 1
                retVal = AFPread_ExtractResource(afpFileName, res2Array(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
            For i = 0 To res3Count - 1
                retVal = AFPread_ExtractResource(afpFileName, res3Array(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
            For i = 0 To res5Count - 1
                retVal = AFPread_ExtractResource(afpFileName, res5Array(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
            For i = 0 To res4Count - 1
                retVal = AFPread_ExtractResource(afpFileName, res4Array(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
            For i = 0 To res6Count - 1
                retVal = AFPread_ExtractResource(afpFileName, res6Array(i), True, outputFileName, ExternalResourcePaths, outFileNum, True)
            Next i
        End If

        ' writePos is recomputed because the resource extraction wrote through the same handle.
        writePos = modFileAPI.FileNum_GetFileSize(outFileNum) + 1
        fieldStr = AFP_BuildERGstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)

        ' Same recompute for the begin-document record. After it, writePos tracks each write by
        ' hand.
        writePos = modFileAPI.FileNum_GetFileSize(outFileNum) + 1
        fieldStr = AFP_BuildBDTstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)
        writePos = writePos + Len(fieldStr)

        ' Pages are written in array order, and each is copied unchanged up to and including its
        ' End Page field. An offset listed twice copies that page twice.
        For i = 0 To pageOffsetCount - 1
            readPos = pageOffsetArray(i)
            Do
                ' The same bounds as the other copy loops apply. An offset past the end of the
                ' file, or a bad field length, skips to the next offset.
                If readPos > fileSize Then Exit Do
                AFPfile_ReadField(afpFileName, readPos, fieldType, fieldLen, inFileNum)
                If fieldLen <= 0 OrElse fieldLen > fileSize - readPos + 1 Then Exit Do
                ReDim fieldBuf(fieldLen - 1)
                modFileAPI.FileNum_Binary_GetBytes(inFileNum, readPos, -1, fieldBuf)
                modFileAPI.FileNum_Binary_PutBytes(outFileNum, writePos, fieldBuf)
                readPos = readPos + fieldLen
                writePos = writePos + fieldLen
                If fieldType = AFP_EPG Then
                    pageCount = pageCount + 1
                    Exit Do
                End If
            Loop
        Next i

        fieldStr = AFP_BuildEDTstring("")
        modFileAPI.FileNum_Binary_PutString(outFileNum, writePos, fieldStr)
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_Close(inFileNum)
        Return True

L0:
        modFileAPI.FileNum_Close(outFileNum)
        modFileAPI.FileNum_Close(inFileNum)
        Return False
    End Function

    ''' <summary>
    ''' Lists the coded fonts used by a range of pages that can't be found in the resource path
    ''' </summary>
    Public Sub AFPread_GetMissingCodedFonts(ByVal afpFileName As String, ByVal afpStartPageOffset As Long, ByVal numPagesToCheck As Integer, ByVal afpResourcePath As String, ByRef missingCFarray() As String, ByRef missingCFcount As Integer)
        Dim cfArray(0) As String
        Dim cfCount As Integer
        Dim res2Array(0) As String
        Dim res3Array(0) As String
        Dim i As Integer
        Dim res5Array(0) As String
        Dim res4Array(0) As String
        Dim res6Array(0) As String
        Dim extraArray1(0) As String
        Dim extraArray2(0) As String
        Dim extraCount As Integer
        Dim found As Boolean

        ' Only the coded-font list is used. The other counts are given as the literal 0, so a
        ' ByRef argument receives a temporary copy and their results are discarded.
        AFPread_GetPageRequirements(afpFileName, afpStartPageOffset, numPagesToCheck, cfArray, cfCount, res2Array, 0, res3Array, 0, res4Array, 0, res5Array, 0, res6Array, 0, extraArray1, extraArray2, extraCount, True, True, afpResourcePath)

        ' The output is reset on each call, so names from an earlier call do not carry over. It
        ' stays empty when no coded font is listed or all of them are found.
        missingCFcount = 0
        ReDim missingCFarray(0)
        For i = 0 To cfCount - 1
            ' A font counts as found when AFPread_GetResourceInfo_ASCII returns True for it with
            ' the given resource path.
            found = AFPread_GetResourceInfo_ASCII(afpFileName, cfArray(i), "", 0, 0, afpResourcePath)
            If Not found Then
                ' ArraySsorted_AddItem places the name in missingCFarray and updates
                ' missingCFcount.
                ArraySsorted_AddItem(missingCFarray, missingCFcount, cfArray(i), True)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Builds a Presentation Text Descriptor record
    ''' </summary>
    Public Function AFP_BuildPTDstring(ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal pgDPIx As Integer, ByVal pgDPIy As Integer) As String
        Dim result As String
        Dim prefix As String
        Dim hiByte As Byte, loByte As Byte, midByte As Byte
        Dim fieldData As String = ""

        ' The data starts with two zero bytes, ahead of the resolutions.
        fieldData &= vbNullChar & vbNullChar

        ' Resolutions are stored times 10, the tenths that AFP_GetPGDinfo_Bytes divides back out,
        ' so 300 is written as 3000. Only the two bytes returned in hiByte and loByte are
        ' appended.
        AFP_4BytesFromLONG(pgDPIx * 10, 0, 0, hiByte, loByte)
        fieldData = fieldData & Chr(hiByte) & Chr(loByte)

        AFP_4BytesFromLONG(pgDPIy * 10, 0, 0, hiByte, loByte)
        fieldData = fieldData & Chr(hiByte) & Chr(loByte)

        ' Width and height take three bytes each, matching the three-byte reads for PGD size.
        AFP_4BytesFromLONG(pgWidth, 0, hiByte, midByte, loByte)
        fieldData = fieldData & Chr(hiByte) & Chr(midByte) & Chr(loByte)

        AFP_4BytesFromLONG(pgHeight, 0, hiByte, midByte, loByte)
        fieldData = fieldData & Chr(hiByte) & Chr(midByte) & Chr(loByte)

        ' Two closing zero bytes bring the data to 14 bytes: 2 + 2 + 2 + 3 + 3 + 2.
        fieldData &= New String(Chr(0), 2)

        ' The prefix is computed from the identifier and the finished data, so any change to
        ' fieldData must happen before this call.
        prefix = AFP_CreateFieldPrefix(AFP_PTD, fieldData)
        result = prefix & fieldData
        Return result
    End Function

    ''' <summary>
    ''' Builds a Presentation Text record that draws a filled rectangle in a MO:DCA named color
    ''' </summary>
    Public Function AFP_BuildPTXstring_Rect_MODCA(ByVal rectX1 As Integer, ByVal rectY1 As Integer, ByVal rectX2 As Integer, ByVal rectY2 As Integer, Optional ByVal rectMODCAcolorCode As Integer = 8) As String
        Dim result As String
        Dim hiByte As Byte, loByte As Byte
        Dim ptx As String
        Dim rectHeight As Integer
        ' Both ends of the rectangle are included, so X1 100 and X2 199 give a width of 100. The
        ' same holds for the height.
        Dim rectWidth As Integer = rectX2 - rectX1 + 1

        rectHeight = rectY2 - rectY1 + 1
        ptx = ""
        ' Each control sequence after these two opening characters is a length byte, a type byte
        ' and then parameters. The length counts itself and the type byte, as the 4, 5, 7 and 2
        ' below show.
        ptx = ptx & "+" & Chr(211)

        ' The X position goes in two bytes after a length of 4.
        AFP_4BytesFromLONG(rectX1, 0, 0, hiByte, loByte)
        ptx = ptx & Chr(4) & Chr(199)
        ptx = ptx & Chr(hiByte) & Chr(loByte)

        ' The Y position follows in its own sequence of length 4.
        AFP_4BytesFromLONG(rectY1, 0, 0, hiByte, loByte)
        ptx = ptx & Chr(4) & Chr(211)
        ptx = ptx & Chr(hiByte) & Chr(loByte)

        ' The colour code takes two bytes, then a trailing 1, for a sequence of length 5. It
        ' defaults to 8 when not given.
        AFP_4BytesFromLONG(rectMODCAcolorCode, 0, 0, hiByte, loByte)
        ptx &= Chr(5) & "u"
        ptx = ptx & Chr(hiByte) & Chr(loByte) & Chr(1)

        ' This sequence carries the height before the width, then a zero byte, for a length of 7.
        ptx = ptx & Chr(7) & Chr(231)
        AFP_4BytesFromLONG(rectHeight, 0, 0, hiByte, loByte)
        ptx = ptx & Chr(hiByte) & Chr(loByte)
        AFP_4BytesFromLONG(rectWidth, 0, 0, hiByte, loByte)
        ptx = ptx & Chr(hiByte) & Chr(loByte) & Chr(0)

        ' The chain closes with a two-byte sequence that has no parameters.
        ptx = ptx & Chr(2) & Chr(PTOCA_CS_NOP)

        ' The field prefix is computed over the finished chain and placed in front of it.
        ptx = AFP_CreateFieldPrefix(AFP_PTX, ptx) & ptx
        result = ptx
        Return result
    End Function

    ''' <summary>
    ''' Builds a Presentation Text record that draws a filled rectangle in an RGB color
    ''' </summary>
    Public Function AFP_BuildPTXstring_Rect_RGB(ByVal rectX1 As Integer, ByVal rectY1 As Integer, ByVal rectX2 As Integer, ByVal rectY2 As Integer, Optional ByVal rectColorR As Byte = 0, Optional ByVal rectColorG As Byte = 0, Optional ByVal rectColorB As Byte = 0) As String
        Dim result As String
        Dim hiByte As Byte, loByte As Byte
        Dim ptx As String
        Dim rectHeight As Integer
        Dim rectWidth As Integer = rectX2 - rectX1 + 1

        rectHeight = rectY2 - rectY1 + 1
        ptx = ""
        ptx = ptx & "+" & Chr(211)

        AFP_4BytesFromLONG(rectX1, 0, 0, hiByte, loByte)
        ptx = ptx & Chr(4) & Chr(199)
        ptx = ptx & Chr(hiByte) & Chr(loByte)

        AFP_4BytesFromLONG(rectY1, 0, 0, hiByte, loByte)
        ptx = ptx & Chr(4) & Chr(211)
        ptx = ptx & Chr(hiByte) & Chr(loByte)

        ' The colour sequence is 16 bytes long: a length byte, a type byte and 14 parameter bytes.
        ' The colour values sit after eight fixed bytes and before a final zero.
        ptx = ptx & Chr(16) & Chr(129) & Chr(0) & Chr(1) & Chr(0) & Chr(0) & Chr(0) & Chr(0)
        ptx = ptx & Chr(8) & Chr(8) & Chr(8) & Chr(0)
        ' Pure red, for example, is passed as 255, 0, 0. All three default to 0.
        ptx = ptx & Chr(rectColorR) & Chr(rectColorG) & Chr(rectColorB) & Chr(0)

        ' The rule sequence matches the one in the MO:DCA version: height, then width, then a zero
        ' byte.
        ptx = ptx & Chr(7) & Chr(231)
        AFP_4BytesFromLONG(rectHeight, 0, 0, hiByte, loByte)
        ptx = ptx & Chr(hiByte) & Chr(loByte)
        AFP_4BytesFromLONG(rectWidth, 0, 0, hiByte, loByte)
        ptx = ptx & Chr(hiByte) & Chr(loByte) & Chr(0)

        ptx = ptx & Chr(2) & Chr(PTOCA_CS_NOP)

        ' As in the MO:DCA version, the prefix is built from the completed chain.
        ptx = AFP_CreateFieldPrefix(AFP_PTX, ptx) & ptx
        result = ptx
        Return result
    End Function

End Class
