' Walks AFP structured fields by byte offset to find image and graphics objects, read where they
' are placed, list page-segment names, wrap one object as a standalone page segment, and group
' objects whose content is identical. Every scan uses the same pattern: AFPfile_ReadField returns
' the type and length of the field at offset i, the code acts on that type, and i then advances by
' the length until an end field, a length below one or the end of the file stops it. The offset
' finders produce the starting offsets that the positioning, PSEG and content-grouping methods
' take as input. Methods given afpFileNumber work on a handle the caller has already opened and
' leave it open; the others open and close the file themselves.
Option Strict Off
Option Explicit On

Partial Friend Class clsAFPcondenser

    ''' <summary>
    ''' Scans forward from imageOffset through one object and copies the X/Y placement from the
    ''' first IOC or OBP field into imgXpos and imgYpos, then stops. If an EII, EIM or EGR end
    ''' field, a length below one or the end of the file comes first, both ByRef values keep what
    ''' the caller passed in. The result is True in every case, so a caller that needs to detect
    ''' this must preset the values.
    ''' </summary>
    Public Function AFPcondenser_GetImagePositioningInfo(ByVal afpFileName As String, ByVal imageOffset As Long, ByRef imgXpos As Integer, ByRef imgYpos As Integer, ByVal afpFileNumber As Long) As Boolean
        Dim afpFileLength As Long
        Dim afpFileHandle As Long
        Dim fieldLength As Integer
        Dim fieldType As Integer
        Dim i As Long
        Dim fieldBytes() As Byte


        ' The caller owns this handle: it is neither opened nor closed here, so repeated calls can
        ' share one open file.
        afpFileHandle = afpFileNumber
        'get the afp file length
        afpFileLength = FileNum_GetFileSize(afpFileHandle)
        '*** PARSE THE AFP DOCUMENT FILE ***

        i = imageOffset

        ' Stops once fewer than eight bytes remain from i to the end of the file; for a 100-byte
        ' file, the last offset read is 93.
        Do Until i > afpFileLength - 7&
            modAFP.AFPfile_ReadField(afpFileName, i, fieldType, fieldLength, afpFileHandle, False)
            ' A length below one would leave i unchanged and loop forever, so it is treated as the
            ' end of readable data.
            If fieldLength < 1 Then
                Exit Do
            End If
            ' Reaching the end of the object before any placement field ends the search and leaves
            ' the caller's x/y values untouched.
            If (fieldType = &HD3A97B) Or (fieldType = &HD3A9FB) Or (fieldType = &HD3A9BB) Then  'EII, EIM, EGR fields
                Exit Do
            Else
                Select Case fieldType
                    Case &HD3A77B 'IOC
                        ' The field's bytes, read from offset i into an array sized to
                        ' fieldLength, go to the decoder; only its position outputs are kept here.
                        ReDim fieldBytes(fieldLength - 1) 'size the array
                        FileNum_Binary_GetBytes(afpFileHandle, i, -1, fieldBytes)
                        modAFP.AFP_GetIOCinfo_Bytes(fieldBytes, imgXpos, imgYpos, 0, 0)
                        Exit Do
                    Case &HD3AC6B 'OBP
                        ReDim fieldBytes(fieldLength - 1) 'size the array
                        FileNum_Binary_GetBytes(afpFileHandle, i, -1, fieldBytes)
                        modAFP.AFP_GetOBPinfo_Bytes(fieldBytes, imgXpos, imgYpos, 0, 0, 0, 0, 0, 0, 0)
                        Exit Do
                End Select
            End If
            ' Field lengths are the only way to find field boundaries, so one wrong length
            ' misaligns every later read.
            i = i + fieldLength
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Builds a standalone page-segment string for the image at imageOffset: a BR and a BPS named
    ''' psgImageName, then the image's own fields with placement reset to the origin and begin/end
    ''' fields renamed, then the matching EPS and ER. Field bytes travel in a String filled by the
    ''' binary file helpers, so callers must write it back out as binary. Returns an empty string if
    ''' the file cannot be opened or sized; any later failure closes the file and is rethrown.
    ''' </summary>
    Public Function AFPcondenser_GetImageAsPSEGstring(ByVal afpFileName As String, ByVal imageOffset As Long, ByVal psgImageName As String) As String
        Dim fh As Long
        Dim afpFileLength As Long
        Dim fieldLength As Integer
        Dim fieldType As Integer
        Dim i As Long
        Dim fieldBytes() As Byte
        Dim pgPsegStr As String
        Dim data_String As String
        Dim img_xLen As Integer
        Dim img_yLen As Integer
        Dim img_resolution As Integer
        Dim img_bitDepth As Integer
        Dim img_compression As Byte

        ' This first handler covers only opening and sizing, so a missing or unreadable file
        ' yields an empty string instead of an exception.
        On Error GoTo AFPcondenser_GetImageAsPSEGstring_Error

        'open the document file
        FileNum_OpenBINARY(afpFileName, fh)
        afpFileLength = FileNum_GetFileSize(fh)

        ' Errors after this point close the file and are then raised to the caller.
        On Error GoTo AFPcondenser_GetImageAsPSEGstring_ParseError
        '******************************************************************

        pgPsegStr = ""

        ' The resource begin and page-segment begin come first so that every copied image field
        ' lands inside both.
        data_String = modAFP.AFP_BuildBRstring(psgImageName, 251) 'default resource library
        pgPsegStr = pgPsegStr & data_String
        data_String = modAFP.AFP_BuildBPSstring(psgImageName)
        pgPsegStr = pgPsegStr & data_String

        '*** PARSE THE AFP DOCUMENT FILE ***
        'image placement fields (IOC & OBP) and the begin/end fields are rebuilt,
        'all other fields are copied as they are

        i = imageOffset
        ' Here the limit is seven remaining bytes instead of eight as in the positioning scan: for
        ' a 100-byte file, the last offset read is 94.
        Do Until i > afpFileLength - 6
            modAFP.AFPfile_ReadField(afpFileName, i, fieldType, fieldLength, fh, False)
            If fieldLength < 1 Then
                Exit Do
            End If
            Select Case fieldType
                Case &HD3A77B 'IOC
                    ReDim fieldBytes(fieldLength - 1) 'size the array
                    FileNum_Binary_GetBytes(fh, i, -1, fieldBytes)
                    ' Placement is rebuilt at 0,0, so the segment is positioned by whatever
                    ' includes it and not by where the image sat on its original page; only the
                    ' width read from the original field is carried into the new IOC.
                    modAFP.AFP_GetIOCinfo_Bytes(fieldBytes, 0, 0, img_xLen, img_yLen)
                    data_String = modAFP.AFP_BuildIOCstring(0, 0, img_xLen)
                    pgPsegStr = pgPsegStr & data_String
                Case &HD3AC6B 'OBP
                    ReDim fieldBytes(fieldLength - 1) 'size the array
                    FileNum_Binary_GetBytes(fh, i, -1, fieldBytes)
                    ' The OBP is handled the same way: the position is zeroed, while the values
                    ' read into img_xLen, img_yLen, img_resolution, img_bitDepth and
                    ' img_compression are passed on to the rebuilt field.
                    modAFP.AFP_GetOBPinfo_Bytes(fieldBytes, 0, 0, img_xLen, 0, img_yLen, img_resolution, img_bitDepth, 0, img_compression)
                    data_String = modAFP.AFP_BuildOBPstring(0, 0, img_xLen, img_yLen, img_resolution, img_bitDepth, img_compression, True)
                    pgPsegStr = pgPsegStr & data_String
                Case &HD3A8C7 'BOG
                    ' Begin and end fields are regenerated under psgImageName, so every begin/end
                    ' pair in the segment carries the same name, whatever the source used.
                    data_String = modAFP.AFP_BuildBOGstring(psgImageName)
                    pgPsegStr = pgPsegStr & data_String
                Case &HD3A9C7 'EOG
                    data_String = modAFP.AFP_BuildEOGstring(psgImageName)
                    pgPsegStr = pgPsegStr & data_String
                Case &HD3A8FB 'BIM
                    data_String = modAFP.AFP_BuildBIMstring(psgImageName)
                    pgPsegStr = pgPsegStr & data_String
                Case &HD3A9FB 'EIM
                    data_String = modAFP.AFP_BuildEIMstring(psgImageName)
                    pgPsegStr = pgPsegStr & data_String
                Case &HD3A87B 'BII
                    data_String = modAFP.AFP_BuildBIIstring(psgImageName)
                    pgPsegStr = pgPsegStr & data_String
                Case &HD3A97B 'EII
                    data_String = modAFP.AFP_BuildEIIstring(psgImageName)
                    pgPsegStr = pgPsegStr & data_String
                Case Else
                    ' Every other field is copied unchanged into a buffer presized to fieldLength
                    ' characters and read from offset i.
                    data_String = New String(vbNullChar, fieldLength)
                    FileNum_Binary_GetString(fh, i, -1, data_String)
                    pgPsegStr = pgPsegStr & data_String
            End Select
            ' This check comes after the Select so the EII or EIM is appended before leaving; if
            ' neither appears, the loop ends at the end of the file and the closing fields are
            ' still added.
            If (fieldType = &HD3A97B) Or (fieldType = &HD3A9FB) Then 'EII/EIM
                Exit Do
            End If

            i = i + fieldLength
        Loop

        'close the PSEG and Resource Library
        data_String = modAFP.AFP_BuildEPSstring(psgImageName)
        pgPsegStr = pgPsegStr & data_String
        data_String = modAFP.AFP_BuildERstring(psgImageName)
        pgPsegStr = pgPsegStr & data_String

        ' Handlers are switched off before the normal close, so a failure there propagates instead
        ' of jumping to a handler that would close the file again.
        On Error GoTo 0
        FileNum_Close(fh)
        Return pgPsegStr

' Reached only from failures while opening or sizing the file.
AFPcondenser_GetImageAsPSEGstring_Error:
        FileNum_Close(fh)
        Return ""

AFPcondenser_GetImageAsPSEGstring_ParseError:
        ' The exception is captured, the handle is released and the same exception is rethrown, so
        ' the caller still sees the original parsing failure.
        Dim parseError As Exception = Err.GetException()
        FileNum_Close(fh)
        Throw parseError
    End Function

    ''' <summary>
    ''' Same wrapping as AFPcondenser_GetImageAsPSEGstring, extended to graphics objects: BGR and
    ''' EGR are renamed like the image begin/end fields, and EGR also ends the scan. Output is
    ''' collected in a StringBuilder instead of by repeated concatenation, which avoids copying the
    ''' growing result once per field.
    ''' </summary>
    Public Function testAFPcondenser_GetObjectAsPSEGstring(ByVal afpFileName As String, ByVal imageOffset As Long, ByVal psgImageName As String) As String
        Dim fh As Long
        Dim afpFileLength As Long
        Dim fieldLength As Integer
        Dim fieldType As Integer
        Dim i As Long
        Dim fieldBytes() As Byte
        Dim psegString As New System.Text.StringBuilder
        Dim data_String As String
        Dim img_xLen As Integer
        Dim img_yLen As Integer
        Dim img_resolution As Integer
        Dim img_bitDepth As Integer
        Dim img_compression As Byte

        On Error GoTo AFPcondenser_GetObjectAsPSEGstring_Error

        'open the document file
        FileNum_OpenBINARY(afpFileName, fh)
        afpFileLength = FileNum_GetFileSize(fh)

        On Error GoTo AFPcondenser_GetObjectAsPSEGstring_ParseError
        '******************************************************************

        data_String = ""
        data_String = modAFP.AFP_BuildBRstring(psgImageName, 251) 'default resource library
        psegString.Append(data_String)
        data_String = modAFP.AFP_BuildBPSstring(psgImageName)
        psegString.Append(data_String)

        '*** PARSE THE AFP DOCUMENT FILE ***
        'image placement fields (IOC & OBP) and the begin/end fields are rebuilt,
        'all other fields are copied as they are

        i = imageOffset
        ' Stops when fewer than seven bytes remain from i, as in the image version.
        Do Until i > afpFileLength - 6
            modAFP.AFPfile_ReadField(afpFileName, i, fieldType, fieldLength, fh, False)
            If fieldLength < 1 Then
                Exit Do
            End If
            Select Case fieldType
                Case &HD3A77B 'IOC
                    ReDim fieldBytes(fieldLength - 1) 'size the array
                    FileNum_Binary_GetBytes(fh, i, -1, fieldBytes)
                    modAFP.AFP_GetIOCinfo_Bytes(fieldBytes, 0, 0, img_xLen, img_yLen)
                    data_String = modAFP.AFP_BuildIOCstring(0, 0, img_xLen)
                    psegString.Append(data_String)
                Case &HD3AC6B 'OBP
                    ReDim fieldBytes(fieldLength - 1) 'size the array
                    FileNum_Binary_GetBytes(fh, i, -1, fieldBytes)
                    modAFP.AFP_GetOBPinfo_Bytes(fieldBytes, 0, 0, img_xLen, 0, img_yLen, img_resolution, img_bitDepth, 0, img_compression)
                    data_String = modAFP.AFP_BuildOBPstring(0, 0, img_xLen, img_yLen, img_resolution, img_bitDepth, img_compression, True)
                    psegString.Append(data_String)
                Case &HD3A8C7 'BOG
                    data_String = modAFP.AFP_BuildBOGstring(psgImageName)
                    psegString.Append(data_String)
                Case &HD3A9C7 'EOG
                    data_String = modAFP.AFP_BuildEOGstring(psgImageName)
                    psegString.Append(data_String)
                Case &HD3A8FB 'BIM
                    data_String = modAFP.AFP_BuildBIMstring(psgImageName)
                    psegString.Append(data_String)
                Case &HD3A9FB 'EIM
                    data_String = modAFP.AFP_BuildEIMstring(psgImageName)
                    psegString.Append(data_String)
                Case &HD3A87B 'BII
                    data_String = modAFP.AFP_BuildBIIstring(psgImageName)
                    psegString.Append(data_String)
                Case &HD3A97B 'EII
                    data_String = modAFP.AFP_BuildEIIstring(psgImageName)
                    psegString.Append(data_String)
                ' Graphics begin/end fields also get the segment name, so a BGR...EGR object
                ' becomes a segment just as BII...EII does.
                Case &HD3A8BB 'BGR
                    data_String = modAFP.AFP_BuildBGRstring(psgImageName)
                    psegString.Append(data_String)
                Case &HD3A9BB 'EGR
                    data_String = modAFP.AFP_BuildEGRstring(psgImageName)
                    psegString.Append(data_String)
                Case Else
                    data_String = New String(vbNullChar, fieldLength)
                    FileNum_Binary_GetString(fh, i, -1, data_String)
                    psegString.Append(data_String)
            End Select
            ' Ending on EGR as well as EII/EIM limits the copy to one image or graphics object;
            ' the end field itself is appended before exiting.
            If (fieldType = &HD3A97B) Or (fieldType = &HD3A9FB) Or (fieldType = &HD3A9BB) Then 'EII/EIM/EGR
                Exit Do
            End If

            i = i + fieldLength
        Loop

        'close the PSEG and Resource Library
        data_String = modAFP.AFP_BuildEPSstring(psgImageName)
        psegString.Append(data_String)
        data_String = modAFP.AFP_BuildERstring(psgImageName)
        psegString.Append(data_String)

        On Error GoTo 0
        FileNum_Close(fh)
        Return psegString.ToString

AFPcondenser_GetObjectAsPSEGstring_Error:
        FileNum_Close(fh)
        Return ""

' Same capture, close and rethrow sequence as the image version.
AFPcondenser_GetObjectAsPSEGstring_ParseError:
        Dim parseError As Exception = Err.GetException()
        FileNum_Close(fh)
        Throw parseError
    End Function

    ''' <summary>
    ''' Scans the whole file and records the offset of each BII or BIM field that appears after the
    ''' first BPG, so images that come before any page are not listed. imgOffsetArray ends with
    ''' exactly imgOffsetCount entries, or one unused slot when none are found, so callers must rely
    ''' on imgOffsetCount, not UBound. maxImages of -1 means no limit; any other value stops the
    ''' scan once that many offsets are stored, and since the test runs after storing, 0 still
    ''' yields one offset. Returns False only when the file cannot be opened or sized.
    ''' </summary>
    Public Function AFPcondenser_GetImageOffsets_FromFile(afpFileName As String, ByRef imgOffsetArray() As Long, ByRef imgOffsetCount As Integer, Optional maxImages As Integer = -1) As Boolean
        Dim fh As Long 'document afp file handle
        Dim afpFileLength As Long 'document afp file length
        Dim fieldType As Integer
        Dim fieldLength As Integer
        Dim i As Long 'document afp file pointer position
        Dim arraySize As Integer
        Dim arrayIncrement As Integer
        Dim sliceCount As Integer


        'open the document file
        On Error GoTo AFPcondenser_GetImageOffsets_FromFile_Error
        FileNum_OpenBINARY(afpFileName, fh)
        'get the afp file length
        afpFileLength = FileNum_GetFileSize(fh)
        ' Only opening and sizing go to the handler; errors raised during the scan reach the
        ' caller.
        On Error GoTo 0

        ' The array starts with an upper bound of 1000, giving 1001 slots, grows by 1000 whenever
        ' it is full, and is trimmed to the exact count at the end.
        arrayIncrement = 1000
        arraySize = arrayIncrement
        ReDim imgOffsetArray(arraySize)

        imgOffsetCount = 0
        Dim beginPage As Boolean = False

        ' The first field is read at offset 1, and stored offsets use these same positions, which
        ' the other scans take as their starting points.
        i = 1
        Do While i <= afpFileLength
            modAFP.AFPfile_ReadField(afpFileName, i, fieldType, fieldLength, fh, False)
            If fieldLength < 1 Then
                Exit Do
            End If
            ' Every 1001 fields the UI message loop gets a turn through Application.DoEvents,
            ' which keeps a form responsive on large files; event handlers can therefore run in
            ' the middle of this loop.
            sliceCount += 1
            If sliceCount > 1000 Then
                Application.DoEvents()
                sliceCount = 0
            End If
            If beginPage Then
                If (fieldType = &HD3A87B) Or (fieldType = &HD3A8FB) Then 'BII or BIM Field
                    'o.k. - a new image is starting
                    If imgOffsetCount > arraySize Then 'make array bigger
                        arraySize = arraySize + arrayIncrement
                        ReDim Preserve imgOffsetArray(arraySize)
                    End If
                    imgOffsetArray(imgOffsetCount) = i 'save the byte offset of the BII
                    imgOffsetCount = imgOffsetCount + 1
                    If maxImages > -1 Then 'test if we have enough images
                        If imgOffsetCount >= maxImages Then
                            Exit Do
                        End If
                    End If
                End If
            End If
            ' beginPage is set after the current field has been checked and is never cleared, so
            ' every image begin from the field after the first BPG onward counts, including any
            ' between pages.
            If fieldType = &HD3A8AF Then 'BPG - begin page
                beginPage = True
            End If
            i = i + fieldLength
        Loop

        FileNum_Close(fh)

        ' Trims to exactly imgOffsetCount slots; when none were found, a one-element array is
        ' returned with a count of 0.
        If imgOffsetCount > 0 Then
            ReDim Preserve imgOffsetArray(imgOffsetCount - 1)
        Else
            ReDim imgOffsetArray(0)
        End If

        Return True

AFPcondenser_GetImageOffsets_FromFile_Error:
        FileNum_Close(fh)
        ReDim imgOffsetArray(0)
        imgOffsetCount = 0
        Return False
    End Function


    ''' <summary>
    ''' Like AFPcondenser_GetImageOffsets_FromFile, but BGR graphics begins are recorded as well, so
    ''' the offsets suit the object-level PSEG and content methods. The array shape, the maxImages
    ''' rule and the False-only-on-open result are the same.
    ''' </summary>
    Public Function testAFPcondenser_GetObjectOffsets_FromFile(afpFileName As String, ByRef imgOffsetArray() As Long, ByRef imgOffsetCount As Integer, Optional maxImages As Integer = -1) As Boolean
        Dim fh As Long 'document afp file handle
        Dim afpFileLength As Long 'document afp file length
        Dim fieldType As Integer
        Dim fieldLength As Integer
        Dim i As Long 'document afp file pointer position
        Dim arraySize As Integer
        Dim arrayIncrement As Integer
        Dim sliceCount As Integer


        'open the document file
        On Error GoTo testAFPcondenser_GetObjectOffsets_FromFile_Error
        FileNum_OpenBINARY(afpFileName, fh)
        'get the afp file length
        afpFileLength = FileNum_GetFileSize(fh)
        On Error GoTo 0

        arrayIncrement = 1000
        arraySize = arrayIncrement
        ReDim imgOffsetArray(arraySize)

        imgOffsetCount = 0
        Dim beginPage As Boolean = False
        Dim beginOverlay As Boolean = False

        i = 1
        Do While i <= afpFileLength
            modAFP.AFPfile_ReadField(afpFileName, i, fieldType, fieldLength, fh, False)
            If fieldLength < 1 Then
                Exit Do
            End If
            sliceCount += 1
            If sliceCount > 1000 Then
                Application.DoEvents()
                sliceCount = 0
            End If
            If beginPage Then
                If (fieldType = &HD3A87B) Or (fieldType = &HD3A8FB) Or (fieldType = &HD3A8BB) Then 'BII or BIM/ BGR Field
                    'o.k. - a new object is starting
                    If imgOffsetCount > arraySize Then 'make array bigger
                        arraySize = arraySize + arrayIncrement
                        ReDim Preserve imgOffsetArray(arraySize)
                    End If
                    imgOffsetArray(imgOffsetCount) = i 'save the byte offset of the startObject
                    imgOffsetCount = imgOffsetCount + 1
                    If maxImages > -1 Then 'test if we have enough images
                        If imgOffsetCount >= maxImages Then
                            Exit Do
                        End If
                    End If
                End If
            End If
            ' A BPG turns recording on for the rest of the file; BMO and EMO set and clear the
            ' overlay flag.
            Select Case fieldType
                Case &HD3A8AF '"BPG" 'begin page
                    beginPage = True
                Case &HD3A8DF '"BMO" 'begin overlay
                    beginOverlay = True
                Case &HD3A9DF '"EMO" 'end overlay
                    beginOverlay = False
            End Select
            i = i + fieldLength
        Loop

        FileNum_Close(fh)

        If imgOffsetCount > 0 Then
            ReDim Preserve imgOffsetArray(imgOffsetCount - 1)
        Else
            ReDim imgOffsetArray(0)
        End If

        Return True

testAFPcondenser_GetObjectOffsets_FromFile_Error:
        FileNum_Close(fh)
        ReDim imgOffsetArray(0)
        imgOffsetCount = 0
        Return False
    End Function

    ''' <summary>
    ''' Same as testAFPcondenser_GetObjectOffsets_FromFile, except that objects are also recorded
    ''' while inside an overlay between BMO and EMO, so overlays that appear before the first page
    ''' contribute their images and graphics.
    ''' </summary>
    Public Function test2AFPcondenser_GetObjectOffsets_FromFile(afpFileName As String, ByRef imgOffsetArray() As Long, ByRef imgOffsetCount As Integer, Optional maxImages As Integer = -1) As Boolean
        Dim fh As Long 'document afp file handle
        Dim afpFileLength As Long 'document afp file length
        Dim fieldType As Integer
        Dim fieldLength As Integer
        Dim i As Long 'document afp file pointer position
        Dim arraySize As Integer
        Dim arrayIncrement As Integer
        Dim sliceCount As Integer


        'open the document file
        On Error GoTo test2AFPcondenser_GetObjectOffsets_FromFile_Error
        FileNum_OpenBINARY(afpFileName, fh)
        'get the afp file length
        afpFileLength = FileNum_GetFileSize(fh)
        On Error GoTo 0

        arrayIncrement = 1000
        arraySize = arrayIncrement
        ReDim imgOffsetArray(arraySize)

        imgOffsetCount = 0
        Dim beginPage As Boolean = False
        Dim beginOverlay As Boolean = False

        i = 1
        Do While i <= afpFileLength
            modAFP.AFPfile_ReadField(afpFileName, i, fieldType, fieldLength, fh, False)
            If fieldLength < 1 Then
                Exit Do
            End If
            sliceCount += 1
            If sliceCount > 1000 Then
                Application.DoEvents()
                sliceCount = 0
            End If
            ' beginOverlay is cleared by EMO but beginPage never is, so once a page has begun this
            ' test holds for the rest of the file; before that, only objects inside BMO...EMO
            ' pass.
            If beginPage Or beginOverlay Then
                If (fieldType = &HD3A87B) Or (fieldType = &HD3A8FB) Or (fieldType = &HD3A8BB) Then 'BII or BIM/ BGR Field
                    'o.k. - a new object is starting
                    If imgOffsetCount > arraySize Then 'make array bigger
                        arraySize = arraySize + arrayIncrement
                        ReDim Preserve imgOffsetArray(arraySize)
                    End If
                    imgOffsetArray(imgOffsetCount) = i 'save the byte offset of the startObject
                    imgOffsetCount = imgOffsetCount + 1
                    If maxImages > -1 Then 'test if we have enough images
                        If imgOffsetCount >= maxImages Then
                            Exit Do
                        End If
                    End If
                End If
            End If
            Select Case fieldType
                Case &HD3A8AF '"BPG" 'begin page
                    beginPage = True
                Case &HD3A8DF '"BMO" - begin overlay
                    beginOverlay = True
                Case &HD3A9DF '"EMO" - end overlay
                    beginOverlay = False
            End Select
            i = i + fieldLength
        Loop

        FileNum_Close(fh)

        If imgOffsetCount > 0 Then
            ReDim Preserve imgOffsetArray(imgOffsetCount - 1)
        Else
            ReDim imgOffsetArray(0)
        End If

        Return True

test2AFPcondenser_GetObjectOffsets_FromFile_Error:
        FileNum_Close(fh)
        ReDim imgOffsetArray(0)
        imgOffsetCount = 0
        Return False
    End Function


    ''' <summary>
    ''' Lists the BII and BIM offsets on one page, from pgOffset up to its EPG, using the caller's
    ''' open handle. The array follows the same shape rules as the file-wide scan: exactly
    ''' imgOffsetCount entries, or a single unused slot when the page has no images. There is no
    ''' maxImages limit, and the result is always True.
    ''' </summary>
    Public Function AFPcondenser_GetImageOffsets_FromPage(ByVal afpFileName As String, ByVal pgOffset As Long, ByRef imgOffsetArray() As Long, ByRef imgOffsetCount As Integer, ByVal afpFileNumber As Long) As Boolean
        Dim afpFileLength As Long
        Dim afpFileHandle As Long
        Dim fieldLength As Integer
        Dim fieldType As Integer
        Dim i As Long
        Dim imgOffsetArrayIncrement As Integer
        Dim imgOffsetArraySize As Integer

        afpFileHandle = afpFileNumber
        'get the afp file length
        afpFileLength = FileNum_GetFileSize(afpFileHandle)
        '*** PARSE THE AFP DOCUMENT FILE ***

        'create the array that will store imgOffsets
        imgOffsetArrayIncrement = 1000
        imgOffsetArraySize = imgOffsetArrayIncrement
        ReDim imgOffsetArray(imgOffsetArraySize)
        imgOffsetCount = 0

        i = pgOffset
        ' Stops when fewer than seven bytes remain or at the first EPG; starting at a BPG offset
        ' therefore confines the list to that page.
        Do Until i > afpFileLength - 6
            modAFP.AFPfile_ReadField(afpFileName, i, fieldType, fieldLength, afpFileHandle, False)
            If fieldLength < 1 Then
                Exit Do
            End If
            If fieldType = &HD3A9AF Then 'EPG - end page
                Exit Do
            Else
                If (fieldType = &HD3A87B) Or (fieldType = &HD3A8FB) Then ' BII or BIM fields
                    ' Grows only once every slot from 0 to imgOffsetArraySize has been used, as in
                    ' the file-wide scan.
                    If imgOffsetCount > imgOffsetArraySize Then 'make array bigger
                        imgOffsetArraySize = imgOffsetArraySize + imgOffsetArrayIncrement
                        ReDim Preserve imgOffsetArray(imgOffsetArraySize)
                    End If
                    imgOffsetArray(imgOffsetCount) = i 'save the byte offset of each image
                    imgOffsetCount = imgOffsetCount + 1
                End If
            End If
            i = i + fieldLength
        Loop

        If imgOffsetCount > 0 Then
            ReDim Preserve imgOffsetArray(imgOffsetCount - 1)
        Else
            ReDim imgOffsetArray(0)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Behaves exactly like AFPcondenser_GetImagePositioningInfo: placement comes from the first
    ''' IOC or OBP before an EII, EIM or EGR, the caller's values are untouched otherwise, and the
    ''' result is always True.
    ''' </summary>
    Public Function testAFPcondenser_GetImagePositioningInfo(ByVal afpFileName As String, ByVal imageOffset As Long, ByRef imgXpos As Integer, ByRef imgYpos As Integer, ByVal afpFileNumber As Long) As Boolean
        Dim afpFileLength As Long
        Dim afpFileHandle As Long
        Dim fieldLength As Integer
        Dim fieldType As Integer
        Dim i As Long
        Dim fieldBytes() As Byte


        afpFileHandle = afpFileNumber
        'get the afp file length
        afpFileLength = FileNum_GetFileSize(afpFileHandle)
        '*** PARSE THE AFP DOCUMENT FILE ***

        i = imageOffset
        Do Until i > afpFileLength - 7&
            modAFP.AFPfile_ReadField(afpFileName, i, fieldType, fieldLength, afpFileHandle, False)
            If fieldLength < 1 Then
                Exit Do
            End If
            If (fieldType = &HD3A97B) Or (fieldType = &HD3A9FB) Or (fieldType = &HD3A9BB) Then 'EII, EIM, EGR fields
                Exit Do
            Else
                Select Case fieldType
                    Case &HD3A77B 'IOC
                        ReDim fieldBytes(fieldLength - 1) 'size the array
                        FileNum_Binary_GetBytes(afpFileHandle, i, -1, fieldBytes)
                        modAFP.AFP_GetIOCinfo_Bytes(fieldBytes, imgXpos, imgYpos, 0, 0)
                        Exit Do
                    Case &HD3AC6B 'OBP
                        ReDim fieldBytes(fieldLength - 1) 'size the array
                        FileNum_Binary_GetBytes(afpFileHandle, i, -1, fieldBytes)
                        modAFP.AFP_GetOBPinfo_Bytes(fieldBytes, imgXpos, imgYpos, 0, 0, 0, 0, 0, 0, 0)
                        Exit Do
                End Select
            End If
            i = i + fieldLength
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Object-level counterpart of AFPcondenser_GetImageOffsets_FromPage: it also records BGR
    ''' graphics begins and also stops at EMO, so pgOffset may point at an overlay's BMO as well as
    ''' at a page's BPG.
    ''' </summary>
    Public Function testAFPcondenser_GetObjectOffsets_FromPage(ByVal afpFileName As String, ByVal pgOffset As Long, ByRef imgOffsetArray() As Long, ByRef imgOffsetCount As Integer, ByVal afpFileNumber As Long) As Boolean
        Dim afpFileLength As Long
        Dim afpFileHandle As Long
        Dim fieldLength As Integer
        Dim fieldType As Integer
        Dim i As Long
        Dim imgOffsetArrayIncrement As Integer
        Dim imgOffsetArraySize As Integer

        afpFileHandle = afpFileNumber
        'get the afp file length
        afpFileLength = FileNum_GetFileSize(afpFileHandle)
        '*** PARSE THE AFP DOCUMENT FILE ***

        'create the array that will store imgOffsets
        imgOffsetArrayIncrement = 1000
        imgOffsetArraySize = imgOffsetArrayIncrement
        ReDim imgOffsetArray(imgOffsetArraySize)
        imgOffsetCount = 0

        i = pgOffset
        Do Until i > afpFileLength - 6
            modAFP.AFPfile_ReadField(afpFileName, i, fieldType, fieldLength, afpFileHandle, False)
            If fieldLength < 1 Then
                Exit Do
            End If
            If (fieldType = &HD3A9AF) Or (fieldType = &HD3A9DF) Then 'EPG - end page, EMO - end overlay
                Exit Do
            Else
                If (fieldType = &HD3A87B) Or (fieldType = &HD3A8FB) Or (fieldType = &HD3A8BB) Then ' BII or BIM or BGR fields
                    If imgOffsetCount > imgOffsetArraySize Then 'make array bigger
                        imgOffsetArraySize = imgOffsetArraySize + imgOffsetArrayIncrement
                        ReDim Preserve imgOffsetArray(imgOffsetArraySize)
                    End If
                    imgOffsetArray(imgOffsetCount) = i 'save the byte offset of each image
                    imgOffsetCount = imgOffsetCount + 1
                End If
            End If
            i = i + fieldLength
        Loop

        If imgOffsetCount > 0 Then
            ReDim Preserve imgOffsetArray(imgOffsetCount - 1)
        Else
            ReDim imgOffsetArray(0)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the page-segment names from the first MPS field on a page or overlay, converted from
    ''' EBCDIC to ASCII. The scan ends at EPG, EAG or EMO, so an MPS is found only if it comes
    ''' before those. With none found, mpsImageArray is a one-element array and mpsImageCount is 0.
    ''' Only the first MPS is read, even if more follow.
    ''' </summary>
    Public Function AFPcondenser_GetMPSimageArray_FromPage(ByVal afpFileName As String, ByVal pgOffset As Long, ByRef mpsImageArray() As String, ByRef mpsImageCount As Integer, ByVal afpFileNumber As Long) As Boolean
        Dim afpFileLength As Long
        Dim afpFileHandle As Long
        Dim fieldLength As Integer
        Dim fieldType As Integer
        Dim i As Long
        Dim fieldBytes() As Byte
        Dim j As Integer

        afpFileHandle = afpFileNumber
        'get the afp file length
        afpFileLength = FileNum_GetFileSize(afpFileHandle)
        '*** PARSE THE AFP DOCUMENT FILE ***

        'create the array that will store mpsNames
        ReDim mpsImageArray(0)
        mpsImageCount = 0

        i = pgOffset
        Do Until i > afpFileLength - 6
            modAFP.AFPfile_ReadField(afpFileName, i, fieldType, fieldLength, afpFileHandle, False)
            If fieldLength < 1 Then
                Exit Do
            End If
            ' Any of these three end fields means no MPS was found before it.
            If fieldType = &HD3A9AF Then 'EPG - end page
                Exit Do
            ElseIf fieldType = &HD3A9C9 Then '"EAG" - end active environment group
                Exit Do
            ElseIf fieldType = &HD3A9DF Then '"EMO" - end overlay
                Exit Do
            ElseIf fieldType = &HD3B15F Then 'MPS - map page segment
                ReDim fieldBytes(fieldLength - 1)
                FileNum_Binary_GetBytes(afpFileHandle, i, -1, fieldBytes)
                ' AFP_GetMPSinfo_Bytes fills mpsImageArray and mpsImageCount from the field bytes;
                ' each name is then converted in place.
                modAFP.AFP_GetMPSinfo_Bytes(fieldBytes, fieldLength, mpsImageArray, mpsImageCount)
                For j = 0 To mpsImageCount - 1
                    'names are usually in EBCDIC - convert them to ASCII
                    mpsImageArray(j) = modAFP.AFP_ebcdic2ascii_String(mpsImageArray(j))
                Next j
                Exit Do
            Else
                ' The offset advances only in this branch because every other branch leaves the
                ' loop.
                i = i + fieldLength
            End If
        Loop

        ' Trims to exactly mpsImageCount entries, or leaves a single slot when there were none.
        If mpsImageCount > 0 Then
            ReDim Preserve mpsImageArray(mpsImageCount - 1)
        Else
            ReDim mpsImageArray(0)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Groups objects with identical content so repeated ones can be handled once. imgIDarray(k)
    ''' ends as the index of the first object with the same content, or -1 if that content occurs
    ''' only once, and uniqueIDarray lists, sorted, the first-occurrence indices of content used at
    ''' least twice. Example: contents A,B,A,C,A give imgIDarray 0,-1,0,-1,0, uniqueIDarray 0 and
    ''' uniqueIDcount 1. Returns False only if the file cannot be opened or sized.
    ''' </summary>
    Public Function testAFPcondenser_GetObjectIDsUnique_String(afpFileName As String, ByRef imgOffsetArray() As Long, ByVal imgOffsetCount As Integer, ByRef imgIDarray() As Integer, ByRef imgIDcount As Integer, ByRef uniqueIDarray() As Integer, ByRef uniqueIDcount As Integer) As Boolean
        Dim fh As Long 'document afp file handle
        Dim afpFileLength As Long 'document afp file length
        Dim uniqueContentString() As String
        Dim imgIndex As Integer
        Dim imgContentString As String
        Dim imgContentLength As Integer
        Dim imgUniqueContentString As String
        Dim imgUniqueContentLength As Integer
        Dim foundPtr As Integer
        Dim m As Integer
        Dim foundCount As Integer
        Dim foundIndex As Integer
        Dim sliceCount As Integer
        Dim fileResourceArray() As String
        Dim fileResourceCount As Integer
        Dim sortedResourceArray() As String
        Dim sortedResourceCount As Integer
        Dim resourceResult As Boolean
        Dim tempIMGidarray() As Integer
        Dim loopIndex As Integer

        ' With no offsets, both outputs are single-slot arrays with zero counts, and the file is
        ' never opened.
        If imgOffsetCount < 1 Then
            ReDim imgIDarray(0)
            imgIDcount = 0
            ReDim uniqueIDarray(0)
            uniqueIDcount = 0
            Return True
        End If

        ReDim imgIDarray(0 To imgOffsetCount - 1) 'imageIndex array ready to receive data
        imgIDcount = 0
        ReDim uniqueIDarray(0) 'imageIndex array ready to receive data

        'open the document file
        On Error GoTo testAFPcondenser_GetObjectIDsUnique_String_Error
        FileNum_OpenBINARY(afpFileName, fh)
        'get the afp file length
        afpFileLength = FileNum_GetFileSize(fh)

        On Error GoTo 0
        '******************************************************************

        ReDim uniqueContentString(0)
        ReDim uniqueContentString(0 To imgOffsetCount - 1)
        ReDim uniqueIDarray(0 To imgOffsetCount - 1)

        'load the file's resources into a sorted array
        ReDim fileResourceArray(0)
        ReDim sortedResourceArray(0)
        ' The file's resource names are read and inserted one at a time into sortedResourceArray,
        ' keeping it ordered.
        resourceResult = modAFP.AFPread_GetFileResourceArray(afpFileName, fileResourceArray, fileResourceCount, 251)
        For imgIndex = 0 To fileResourceCount - 1
            ArraySsorted_AddItem(sortedResourceArray, sortedResourceCount, fileResourceArray(imgIndex), True)
        Next imgIndex

        'parse for 'pageContent' and save into a string array
        For imgIndex = 0 To imgOffsetCount - 1
            ' Content is read through the shared open handle and the known file length, so the
            ' file is not reopened for each object.
            imgContentString = testAFPcondenser_GetObjectContent_String(afpFileName, imgOffsetArray(imgIndex), fh, afpFileLength) 'get image content
            imgContentLength = Len(imgContentString)
            sliceCount += 1
            If sliceCount > 1000 Then
                Application.DoEvents()
                sliceCount = 0
            End If

            ' Linear search over the distinct contents seen so far; comparing lengths first skips
            ' the binary comparison for most mismatches. foundPtr receives the object index stored
            ' for that content, not its position in uniqueContentString. For n objects this costs
            ' up to n times the number of distinct contents.
            foundPtr = -1 'look thru unique content array to see if image is already contained in array
            For loopIndex = 0 To uniqueIDcount - 1
                imgUniqueContentString = uniqueContentString(loopIndex)
                imgUniqueContentLength = Len(imgUniqueContentString)
                If imgContentLength = imgUniqueContentLength Then
                    If StrComp(imgContentString, imgUniqueContentString, CompareMethod.Binary) = 0 Then
                        foundPtr = uniqueIDarray(loopIndex)
                        Exit For
                    End If
                End If
            Next loopIndex

            ' New content becomes its own representative: the object maps to its own index, and
            ' that index and the content are appended in parallel to uniqueIDarray and
            ' uniqueContentString.
            If foundPtr = -1 Then 'if not found, add this image to the array of unique images
                imgIDarray(imgIndex) = imgIndex
                uniqueIDarray(uniqueIDcount) = imgIndex
                uniqueContentString(uniqueIDcount) = imgContentString
                uniqueIDcount = uniqueIDcount + 1
            Else
                imgIDarray(imgIndex) = foundPtr
            End If
        Next imgIndex

        ' uniqueIDcount is at least 1 here, since the first object always counts as new, so the
        ' trim keeps at least one slot.
        ReDim Preserve uniqueContentString(uniqueIDcount - 1)
        ReDim Preserve uniqueIDarray(uniqueIDcount - 1)

        'now, parse thru the imgIDarray and discard any uniquePageContent string that has
        'a single use!!!!
        If uniqueIDcount > 0 Then
            ' Second pass: for each representative, count how many objects map to it, stopping at
            ' 2 because that is enough to keep it. In the A,B,A,C,A example, representative 1 is
            ' seen only at index 1, so imgIDarray(1) becomes -1, while representative 0 is seen at
            ' 0 and 2 and kept.
            ReDim tempIMGidarray(0 To uniqueIDcount - 1)
            For imgIndex = 0 To uniqueIDcount - 1
                foundCount = 0
                For loopIndex = 0 To imgOffsetCount - 1
                    If imgIDarray(loopIndex) = uniqueIDarray(imgIndex) Then
                        foundCount += 1
                        foundIndex = loopIndex
                        If foundCount > 1 Then
                            Exit For
                        End If
                    End If
                Next loopIndex
                If foundCount < 2 Then
                    ' The single match is always the representative's own index, because its own
                    ' entry in imgIDarray points to itself.
                    imgIDarray(foundIndex) = -1 'eliminate this imageID since it is used only once
                    tempIMGidarray(imgIndex) = -1
                Else
                    tempIMGidarray(imgIndex) = uniqueIDarray(imgIndex)
                End If
            Next imgIndex

            'eliminate the unused unique pageContent entries
            ReDim uniqueIDarray(0)
            For imgIndex = 0 To uniqueIDcount - 1
                If tempIMGidarray(imgIndex) <> -1 Then
                    ArrayLsorted_AddItem(uniqueIDarray, m, tempIMGidarray(imgIndex), False)
                End If
            Next imgIndex
            uniqueIDcount = m
        End If

        ' The handle opened above is closed only after both passes, because each content read
        ' needs it.
        FileNum_Close(fh)
        Return True

testAFPcondenser_GetObjectIDsUnique_String_Error:
        Return False
    End Function


End Class
