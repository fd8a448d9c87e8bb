Option Strict Off
Option Explicit On

Imports System.IO

Partial Friend Class clsAFP

    Public Const AFP_ECP As Integer = 13871495
    Public Const AFP_CPC As Integer = 13870983
    Public Const AFP_CPI As Integer = 13864071
    Public Const AFP_CPD As Integer = 13870727

    'load array of resource objects for the afp file
    Function AFPread_GetFileResourceArray(ByVal afpFileName As String, ByRef afpResourceNameArray() As String, ByRef afpResourceCount As Integer, Optional ByVal afpResourceType As Integer = -1) As Boolean
        Dim i As Integer
        Dim resCounter As Integer
        Dim resName As String
        Dim resLoad As Integer

        resLoad = AFPread_LoadHeaderResources(afpFileName, 1)
        afpResourceCount = 0

        If AFPread_RES_Count < 1 Or resLoad = -1 Then
            ReDim afpResourceNameArray(0)
        Else
            ReDim afpResourceNameArray(AFPread_RES_Count - 1)
            For i = 0 To AFPread_RES_Count - 1
                If AFPread_RES_Array(i).resType = afpResourceType Or afpResourceType < 1 Then
                    resName = Trim(AFP_ebcdic2ascii_String(Replace(Replace(AFPread_RES_Array(i).resName, Chr(255), ""), "@", "")))
                    If Len(resName) AndAlso StrComp(afpFileName, AFPread_RES_Array(i).resFileName, CompareMethod.Text) = 0 Then
                        Call ArraySsorted_AddItem(afpResourceNameArray, afpResourceCount, resName, True)
                    End If
                End If
                resCounter = resCounter + 1
                If resCounter > 1000 Then
                    resCounter = 0
                    System.Windows.Forms.Application.DoEvents()
                End If
            Next i
            If afpResourceCount > 0 Then
                ReDim Preserve afpResourceNameArray(afpResourceCount - 1)
            Else
                ReDim afpResourceNameArray(0)
            End If
            AFPread_GetFileResourceArray = True
        End If

    End Function

    Sub AFPfile_ReadFieldFromArray(ByRef byteBuffer() As Byte, ByVal afpFieldPos As Integer, ByRef afpFieldType As Integer, ByRef afpFieldLength As Integer)

        'parse out the field type and length from the three preceeding header bytes.
        'table 1.2, prep2 pg5.
        'return the field len and type.
        'if the length is > 32k then need to read the field in parts. see prep1 sec 5.3.5.2 pg 29
        If byteBuffer(afpFieldPos) = 10 Or byteBuffer(afpFieldPos) = 13 Then
            'if the first byte is a CRLF then it must be padding remaining at end of page. read it as such.
            afpFieldLength = 1  'take up one space
            afpFieldType = 0    'zero will not exist as a valid field type
        Else
            'read the 2 byte len field
            afpFieldLength = AFP_4BytesToLONG(0, 0, byteBuffer(afpFieldPos + 1), byteBuffer(afpFieldPos + 2), 0, False) + 1
            'read the 1 byte type field
            afpFieldType = AFP_4BytesToLONG(0, byteBuffer(afpFieldPos + 3), byteBuffer(afpFieldPos + 4), byteBuffer(afpFieldPos + 5), 0, False)
        End If

    End Sub

    Sub AFP_GetIPDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ipdIOCAimageEncodingCode As Byte, ByRef ipdBottomToTop As Boolean, ByRef ipdBitsRightToLeft As Boolean, ByRef ipdRIDIC As Boolean, ByRef ipdWidth As Integer, ByRef ipdHeight As Integer, ByRef ipdDPIx As Integer, ByRef ipdDPIy As Integer, ByRef ipdBitDepth As Integer, ByRef ipdBandNumber As Integer, ByRef ipdImageData() As Byte, ByRef ipdImageDataLength As Integer, ByRef ipdImageDataInField As Boolean)

        Dim fieldPos As Integer
        Dim iocaSFID As Integer
        Dim iocaSFlen As Integer

        'if we pass a field beginning with either o=X'D390EB or O=X'D3EE EE', then GOTO field[8]
        If fieldData(3) = &HD3 Then
            fieldPos = 9
        Else
            fieldPos = 8
        End If
        'need to know if ioca image data is split into multiple fields
        Dim resultF As Boolean
        Dim ipdImageDataCounter As Integer
        Dim ipdImageDataTemp() As Byte
        ipdBandNumber = 0
        ipdImageDataCounter = 0
        resultF = False
        ReDim ipdImageDataTemp(0)
        ipdImageDataLength = 0
        ipdImageDataInField = False
        'loop through the ioca image data to get the basic ipd info.
        'loop is only left if we run out of fields or the field type is NOT an image data field
        While fieldPos < fieldLength - 1            'should really stop at length-2 to accomodate the len field.
            AFPfield_ReadIOCAcommand_Bytes(fieldData, fieldPos, iocaSFID, iocaSFlen)
            Select Case iocaSFID

                Case 112 'MPO Map Page Outline

                Case 113 'MPS Map Page Segment

                Case 140 'LLX Life Length in X

                Case 141 'LLY Life Length in Y

                Case 142 'LIX Line Increment in X

                Case 143 'LIY Line Increment in Y

                Case 145 'LOX Line Offset in X

                Case 147 'MRS Map Resource to Scale

                Case 148 'SIS Set Image Size Parameters
                    IOCA_GetIMAGESIZEPARAMETERinfo_Bytes(fieldData, fieldPos, ipdWidth, ipdHeight, ipdDPIx, ipdDPIy)

                Case 149 'SEC Set Encoding Parameters
                    'bottom order=X'00', right order=X'01', Left order=X'02', top order=X'03'
                    '00=Reflectance, 01=YCbCr, 10=CIELAB, 11=YCbCrK, 12=Device RGB, 13=device CMYK
                    IOCA_GetIMAGEENCODINGPARAMETERinfo_Bytes(fieldData, fieldPos, ipdIOCAimageEncodingCode, ipdBottomToTop, ipdBitsRightToLeft, ipdRIDIC)

                Case 150 ' 96h - Set IDE Size //color/resolution/depth setting for image
                    'NOTE2: Earlier generation MO:DCA data may have, within
                    'the tag field, a value of 100 representing the resolution value. Actually, though, the
                    'true resolution value is meant to be found in the 3-byte encoded values as described in
                    'the previous paragraph
                    IOCA_GetIDESIZEPARAMETERinfo_Bytes(fieldData, fieldPos, ipdBitDepth)

                Case 151 ' 97h - Begin Tile //logical page tile setting/ Set position multiple tile of image

                Case 152 ' 98h - End Tile //logical page tile setting/ Set position multiple tile of image
                Case 155 ' 9Bh - Include BIM // band image data incldude
                Case 157 ' 9Dh - Transparent Data//Transparency of the pixels 75%,25% transparency
                Case 158 ' 9Eh - No-Op
                Case 159 ' 9Fh - Set Text
                Case 181 ' B5h - Write Text
                Case 182 ' B6h - Write Character
                Case 183 ' B7h - Include Object //object environment layer
                Case 246 ' F6h - Set Align Character
                Case 247 ' F7h - Write Command Sequence

                Case 146        'IMD Image Data //image data
                    'set the length specified by 146 to the imgData byteArray.
                    'keep storing the result until done, then read each item out of it.
                    'detection of a resulting stream longer than the len param is now done internally by getIOCA_ImageData_Bytes.
                    Call IOCA_GetIMAGEDATAinfo_Bytes(fieldData, fieldLength, fieldPos, ipdImageDataTemp, ipdImageDataCounter, 0)
                    resultF = (fieldPos + 4) < fieldLength              'if resultF is false then we've read everything from inside the current mca fld
                    If resultF Then
                        'resize the array to accomodate the newly read data, then copy that data into the totalled array.
                        ReDim Preserve ipdImageData(ipdImageDataLength + ipdImageDataCounter - 1)
                        Array.Copy(ipdImageDataTemp, 0, ipdImageData, ipdImageDataLength, ipdImageDataTemp.Length)
                        ipdImageDataInField = True
                    End If
                    ipdImageDataLength = ipdImageDataLength + ipdImageDataCounter   'add the newly appended bit to the image.

                Case 156 ' 9Ch - Band Image Data // strage image of band data
                    'set the length specified by 156 to the imgData byteArray.
                    'keep storing the result until done, then read each item out of it.
                    'detection of a resulting stream longer than the len param is now done internally by getIOCA_ImageData_Bytes.
                    Call IOCA_GetBANDIMAGEDATAinfo_Bytes(fieldData, fieldPos, ipdBandNumber, ipdImageDataTemp, ipdImageDataCounter, 0)
                    resultF = (fieldPos + 4) < fieldLength              'if resultF is false then we've read everything from inside the current mca fld
                    If resultF Then
                        'resize the array to accomodate the newly read data, then copy that data into the totalled array.
                        ReDim Preserve ipdImageData(ipdImageDataLength + ipdImageDataCounter - 1)
                        Array.Copy(ipdImageDataTemp, 0, ipdImageData, ipdImageDataLength, ipdImageDataCounter)
                        ipdImageDataInField = True
                    End If
                    ipdImageDataLength = ipdImageDataLength + ipdImageDataCounter   'add the newly appended bit to the image.

                Case 184 ' B8h - Text Control
                Case 187 ' BBh - Set Origin
                Case 206 ' CEh - Set Glyph Definition

                Case Else
                    resultF = True
                    ipdImageDataInField = True
                    If ipdImageDataLength = 0 Then
                        ipdImageDataLength = fieldLength - fieldPos
                        ReDim ipdImageData(ipdImageDataLength - 1)
                        Array.Copy(fieldData, fieldPos, ipdImageData, 0, ipdImageDataLength)
                    End If
                    Exit Sub
            End Select
            fieldPos = fieldPos + iocaSFlen
        End While

    End Sub

    Sub AFP_GetIPDinfo_ImageData_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ipdImageData() As Byte)
        'the total number of bytes in the PRESENTATION TEXT DATA array.
        Dim presentationTextDataLength As Integer
        Dim DisplacementPos As Integer


        'if we pass a field beginning with either o=X'D390EB or O=X'D3EE EE', then GOTO field[8]
        If fieldData(3) = &HD3 Then
            DisplacementPos = 9
        Else
            DisplacementPos = 8
        End If

        'get the PTD len
        presentationTextDataLength = fieldLength - DisplacementPos
        ReDim ipdImageData(presentationTextDataLength - 1)
        Array.Copy(fieldData, DisplacementPos, ipdImageData, 0, presentationTextDataLength)
    End Sub

    ''' <summary>
    ''' Get the array count by getting the ubound and adding one ... you can't get a ubound if an array hasn't been dimmed.
    ''' </summary>
    ''' <param name="longArray"></param>
    ''' <returns>Array count of a long array</returns>
    ''' <remarks></remarks>
    Private Function ArrayL_GetUBound(ByRef longArray() As Integer) As Integer

        'ubound is the 'last item' wich is actually the arr+1 if there's no rollback.
        ArrayL_GetUBound = -1
        On Error Resume Next
        ArrayL_GetUBound = UBound(longArray) + 1
        On Error GoTo 0

    End Function

    Function AFPfile_ReadField(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByRef afpFieldType As Integer, ByRef afpFieldLength As Integer, Optional ByVal openFileNumber As Integer = -1) As Boolean
        'read the next MODCA field and return the currently unread portion of that field as a byte array.

        Dim fh As Integer
        Dim x As Integer
        Dim respBytes() As Byte
        ReDim respBytes(5)

        If openFileNumber < 1 Then
            'get the file number
            On Error GoTo afpReadField_FileHandlingError
            Call FileNum_OpenBINARY_ReadOnly(afpFileName, fh)
            On Error GoTo 0
        Else
            'use the supplied file number.
            fh = openFileNumber
        End If

        'read in 6 bytes of data starting at the specified pos
        'if at pos 0 & 3 we have hex crlf then assume that we are simply looking at padding at the end of the page.
        Call FileNum_Binary_GetBytes(fh, afpFileOffset, -1, respBytes)

        'close the file handle
        If openFileNumber < 1 Then
            'close the file handle. if not opened with this function call then don't close it. that is left to the calling function to do it.
            Call FileNum_Close(fh)
        End If

        If respBytes(0) = 10 Or respBytes(0) = 13 Then
            'if the first byte is a CRLF then it must be padding remaining at end of page. read it as such.
            afpFieldLength = 1  'take up one space
            afpFieldType = 0    'zero will not exist as a valid field type
            AFPfile_ReadField = True
            Exit Function
        ElseIf respBytes(3) = &HD3 Then
            x = 1
        Else
            x = 0
        End If

        'bytes 2/6 always have the value 'd3' if they don't then the struc could be 5a1.
        If respBytes(x + 2) <> &HD3 Then
            AFPfile_ReadField = False
            Exit Function
        Else
            'read the 2 byte len field
            afpFieldLength = AFP_4BytesToLONG(0, 0, respBytes(x + 0), respBytes(x + 1), 0, False) + x
            'read the 1 byte type field
            afpFieldType = AFP_4BytesToLONG(0, respBytes(x + 2), respBytes(x + 3), respBytes(x + 4), 0, False)
        End If

        AFPfile_ReadField = True
        Exit Function

afpReadField_FileHandlingError:
        If openFileNumber < 1 Then
            'close the file handle. if not opened with this function call then don't close it. that is left to the calling function to do it.
            Call FileNum_Close(fh)
        End If
        AFPfile_ReadField = False
        afpFieldType = -1
        afpFieldLength = -1
        Exit Function

    End Function

    Function AFPfile_ReadFieldData_Segmented(ByVal afpFileName As String, ByVal afpFileOffset As Long, ByRef retFieldData() As Byte, ByRef retFieldDataLen As Integer, ByRef retNumFieldsOut As Integer, ByRef numBytesToAdvance As Integer, Optional ByVal openFileNumber As Integer = -1) As Boolean
        'Field length limit of 32763 from:
        'maximum field length being 7fffh = 32767 bytes (TRIPLET1)
        'minimum field length of ESP (segmented field) of 4 bytes (TRIPLET2)
        'Therefore, the maximum length of field data is 7fffh - 4 = 32763 bytes (TRIPLET3)
        'consecutive fields of the same type are read in and their data appended into one array.

        'always contains the idx to find the start of the data field w/o the ESP.
        Dim ESPBytes As Integer
        Dim ESPfound As Boolean
        Dim ESPcountFound As Integer
        Dim ESPReset As Boolean
        Dim dataFieldLen As Integer
        Dim dataFieldStart As Integer
        Dim retFieldLenName As Integer
        Dim consecutiveFieldLength As Integer
        Dim retFieldType As Integer
        Dim currentDataFieldArray() As Byte
        Dim currentDataFieldArrayLen As Integer

        Dim startingFieldType As Integer

        Dim fh As Integer
        Dim fieldCounter As Integer
        Dim currentFieldData() As Byte

        If openFileNumber < 1 Then
            'get the file number
            On Error GoTo afpReadFieldSegmented_FileHandlingError
            Call FileNum_OpenBINARY_ReadOnly(afpFileName, fh)
            On Error GoTo 0
        Else
            'use the supplied file number.
            fh = openFileNumber
        End If

        ReDim currentDataFieldArray(0)
        currentDataFieldArrayLen = 0
        fieldCounter = 0
        dataFieldLen = 9
        ReDim currentFieldData(0)
        ESPBytes = 0
        ESPfound = False
        ESPcountFound = 0
        ESPReset = True
        Call AFPfile_ReadField(afpFileName, afpFileOffset, retFieldType, retFieldLenName, fh)
        startingFieldType = retFieldType
        retNumFieldsOut = 0
        numBytesToAdvance = 0

        While True
            'read a field. 
            If Not AFPfile_ReadField(afpFileName, afpFileOffset, retFieldType, retFieldLenName, fh) OrElse retFieldLenName < 1 Then
                Exit While
            End If

            If retFieldType <> startingFieldType AndAlso currentFieldData(0) <> 10 And currentFieldData(0) <> 13 Then
                'stop reading any further fields
                Exit While
            End If

            numBytesToAdvance = numBytesToAdvance + retFieldLenName
            'skip the wrong field types.
            If currentFieldData(0) = 10 Or currentFieldData(0) = 13 Then
                'if byteOne of the current field is a padding value skip it, do not store it at all. of particular concern when called via 'getIPDinfo'.
            Else
                ReDim currentFieldData(retFieldLenName - 1)
                Call FileNum_Binary_GetBytes(fh, afpFileOffset, -1, currentFieldData)

                'parse out the self defining field if there aren't any NOPs to speak of
                'if it's esp then snip off the esp hdr and then append the result.
                Call AFPfield_ReadESP_Bytes(currentFieldData, retFieldLenName, ESPBytes, ESPfound, ESPcountFound, ESPReset)

                If ESPReset Then
                    dataFieldLen = 9    'default to 9 so that an initial ESP isn't applied prematurely. 
                Else
                    dataFieldLen = 8    'default to 8 in case an ESP has been found. this allows us to adjust the dataFieldLen for the next field that is read.
                End If

                dataFieldStart = dataFieldLen + ESPBytes
                consecutiveFieldLength = retFieldLenName - ESPcountFound - dataFieldStart
                If consecutiveFieldLength < 0 OrElse dataFieldStart + consecutiveFieldLength > currentFieldData.Length Then
                    Exit While
                End If

                'less the field offset sum for this current field from the total len of the cfield, and add the difference to the total
                ReDim Preserve currentDataFieldArray(currentDataFieldArrayLen + consecutiveFieldLength - 1)
                Array.Copy(currentFieldData, dataFieldStart, currentDataFieldArray, currentDataFieldArrayLen, consecutiveFieldLength)
                currentDataFieldArrayLen = currentDataFieldArrayLen + consecutiveFieldLength
                retNumFieldsOut = retNumFieldsOut + 1
            End If
            afpFileOffset = afpFileOffset + retFieldLenName
        End While

        'close the file handle
        If openFileNumber < 1 Then
            'close the file handle. if not opened with this function call then don't close it. that is left to the calling function to do it.
            Call FileNum_Close(fh)
        End If

        retFieldData = currentDataFieldArray
        retFieldDataLen = currentDataFieldArrayLen

        Return True

afpReadFieldSegmented_FileHandlingError:
        If openFileNumber < 1 Then
            'close the file handle. if not opened with this function call then don't close it. that is left to the calling function to do it.
            Call FileNum_Close(fh)
        End If
        Return False
    End Function

    Function AFPfile_ReadField_Stream(ByVal afpStream As Stream, ByVal afpFileOffset As Long, ByRef afpFieldType As Integer, ByRef afpFieldLength As Integer) As Boolean
        'read the next MODCA field and return the currently unread portion of that field as a byte array.

        Dim x As Integer
        Dim respBytes() As Byte

        ReDim respBytes(5)

        'read in 6 bytes of data starting at the current stream position
        'if at pos 0 & 3 we have hex crlf then assume that we are simply looking at padding at the end of the page.
        afpStream.Read(respBytes, 0, 6)

        If respBytes(0) = 10 Or respBytes(0) = 13 Then
            'if the first byte is a CRLF then it must be padding remaining at end of page. read it as such.
            afpFieldLength = 1  'take up one space
            afpFieldType = 0    'zero will not exist as a valid field type
            AFPfile_ReadField_Stream = True
        Else
            If respBytes(3) = &HD3 Then
                x = 1
            Else
                x = 0
            End If

            'bytes 2/6 always have the value 'd3' if they don't then the struc could be 5a1.
            If respBytes(x + 2) <> &HD3 Then
                AFPfile_ReadField_Stream = False
            Else
                'read the 2 byte len field
                afpFieldLength = AFP_4BytesToLONG(0, 0, respBytes(x + 0), respBytes(x + 1), 0, False) + x
                'read the 1 byte type field
                afpFieldType = AFP_4BytesToLONG(0, respBytes(x + 2), respBytes(x + 3), respBytes(x + 4), 0, False)
                AFPfile_ReadField_Stream = True
            End If
        End If

    End Function
    Function AFPfile_GetPageOffsetsAndBNGs(ByVal afpFileName As String, ByRef pgOffsetArray() As Long, ByRef afpPageCount As Integer, ByRef bngOffsetArray() As Long, ByRef bngCount As Integer, Optional ByVal MAXpageCount As Integer = 0, Optional ByVal afpStartOffset As Long = 1) As Boolean
        'identify the start offset and page count of the afp file
        'the afp file must be 'AFP_Optimised_SET' called prior to calling this function
        'return an array of page offsets and the number of fields .
        'return the total page count and the total BNG count.
        Dim fh As Integer
        Dim fLen As Long
        Dim afpFieldLength As Integer
        Dim dummyStr As String
        Dim x As Integer

        Dim pgCount As Integer
        Dim pgFound As Boolean
        Dim pgBDTOffset As Long
        Dim preModcaInt As Boolean
        Dim theModca As Integer
        Dim theModcaPos As Long
        Dim theLastModca As Integer
        Dim theLastModcaPos As Long

        Dim fldBuffer() As Byte

        Dim szCounter As Integer
        szCounter = 4000

        On Error GoTo AFPgetPgOffsets_FileHandlingError
        ReDim pgOffsetArray(szCounter)
        ReDim bngOffsetArray(szCounter)
        On Error GoTo 0
        szCounter = UBound(pgOffsetArray)

        bngCount = 0
        dummyStr = ""
        theLastModca = -1

        'set a flag to stop executable code until the page has been completely read.
        On Error GoTo AFPgetPgOffsets_FileHandlingError
        Call FileNum_OpenBINARY_ReadOnly(afpFileName, fh)
        fLen = FileNum_GetFileSize(fh)
        On Error GoTo 0

        'if required offset is lower than position 1 then restart.
        If afpStartOffset < 1 Then
            afpStartOffset = 1
        End If

        pgBDTOffset = afpStartOffset
        pgCount = 0
        theModcaPos = -1
        Application.DoEvents()
        While pgBDTOffset < fLen

            'if not we haven't passed a PGD 
            'if we have then skip reading in the current page and get the next valid page BDT.
            'that is when you get the next struc fld after the PGD. this should be the BDT.
            pgFound = AFPfile_ReadField("", pgBDTOffset, theModca, afpFieldLength, fh)
            If Not pgFound Then
                pgFound = pgFound   'afpfile_readfield returned false
                Exit While
            End If

            If afpFieldLength < 1 Then
                GoTo AFPgetPgOffsets_FileHandlingError
            End If

            Select Case theModca

                Case AFP_BDT
                    theModcaPos = -1

                Case AFP_TLE, AFP_IMM, AFP_IEL
                    If theModcaPos < 1 Then
                        theModcaPos = pgBDTOffset
                    End If

                Case AFP_BPG
                    preModcaInt = True
                    If pgCount > szCounter Then
                        szCounter = szCounter + 4000
                        ReDim Preserve pgOffsetArray(szCounter)
                        ReDim Preserve bngOffsetArray(szCounter)
                    End If
                    If theModcaPos < 1 Then
                        pgOffsetArray(pgCount) = pgBDTOffset
                    Else
                        pgOffsetArray(pgCount) = theModcaPos
                    End If
                    pgCount = pgCount + 1
                    theModcaPos = -1

                Case AFP_PGD
                    pgFound = True

                Case AFP_EPG
                    preModcaInt = False
                    pgFound = False
                    theModcaPos = -1
                    afpPageCount = pgCount
                    'stop reading the file if a specific page count has been predefined.
                    If MAXpageCount > 0 And pgCount >= MAXpageCount Then
                        Exit While
                    End If

                Case AFP_BNG
                    ReDim fldBuffer(afpFieldLength - 1)
                    Call FileNum_Binary_GetBytes(fh, pgBDTOffset, -1, fldBuffer)
                    Call AFP_GetBNGinfo_Bytes(fldBuffer, afpFieldLength, dummyStr, "")
                    If bngCount > szCounter Then
                        szCounter = szCounter + 4000
                        ReDim Preserve pgOffsetArray(szCounter)
                        ReDim Preserve bngOffsetArray(szCounter)
                    End If
                    bngOffsetArray(bngCount) = pgBDTOffset
                    bngCount = bngCount + 1
                    theModcaPos = -1

            End Select

            theLastModca = theModca
            theLastModcaPos = pgBDTOffset
            pgBDTOffset = pgBDTOffset + afpFieldLength

            x = x + 1
            If x > 2000 Then
                x = 0
                Application.DoEvents()
            End If

        End While

        'return the array to the calling procedure trunkated to the correct size
        On Error Resume Next
        If pgCount > 0 Then
            ReDim Preserve pgOffsetArray(pgCount - 1)
            ReDim Preserve bngOffsetArray(bngCount - 1)
        Else
            ReDim pgOffsetArray(0)
            ReDim bngOffsetArray(0)
        End If

        Call FileNum_Close(fh)
        afpPageCount = pgCount
        AFPfile_GetPageOffsetsAndBNGs = True
        Exit Function

AFPgetPgOffsets_FileHandlingError:
        Call FileNum_Close(fh)
        On Error Resume Next
        ReDim pgOffsetArray(0)
        ReDim bngOffsetArray(0)
        afpPageCount = -1
        bngCount = -1
        AFPfile_GetPageOffsetsAndBNGs = False
        Exit Function

    End Function


    Function AFPfile_GetPageOffsetArray(ByVal afpFileName As String, ByRef pgOffsetArray() As Long, ByRef afpPageCount As Integer, Optional ByVal MAXpageCount As Integer = 0, Optional ByVal afpStartOffset As Long = 1, Optional ByVal openFileNumber As Integer = -1) As Boolean
        'identify the start offset and page count of the afp file
        'the afp file must be 'AFP_Optimised_SET' called prior to calling this function
        'return an array of page offsets and the number of fields .
        'return the total page count.
        Dim afpFieldLength As Integer
        Dim fLen As Long
        Dim fh As Integer
        Dim x As Integer
        Dim dummyStr As String

        Dim pgCount As Integer
        Dim pgFound As Boolean
        Dim pgBDTOffset As Long
        Dim preModcaInt As Boolean
        Dim theLastModca As Integer
        Dim theLastModcaPos As Long
        Dim theModca As Integer
        Dim theModcaPos As Long

        Dim szCounter As Integer
        szCounter = 4000

        On Error GoTo AFPgetPgOffsets_FileHandlingError
        ReDim pgOffsetArray(szCounter)
        On Error GoTo 0
        szCounter = UBound(pgOffsetArray)

        dummyStr = ""
        theLastModca = -1
        theModcaPos = -1

        On Error GoTo AFPgetPgOffsets_FileHandlingError
        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY_ReadOnly(afpFileName, fh)
        Else
            fh = openFileNumber
        End If
        fLen = FileNum_GetFileSize(fh)
        On Error GoTo 0

        'if required offset is lower than position 1 then restart.
        If afpStartOffset < 1 Then
            afpStartOffset = 1
        End If

        pgBDTOffset = afpStartOffset
        pgCount = 0
        Application.DoEvents()
        While pgBDTOffset < fLen
            If Not AFPfile_ReadField("", pgBDTOffset, theModca, afpFieldLength, fh) Then
                Exit While
            End If

            If afpFieldLength < 1 Then
                GoTo AFPgetPgOffsets_FileHandlingError
            End If

            Select Case theModca

                Case AFP_BDT
                    theModcaPos = -1

                Case AFP_TLE, AFP_IMM, AFP_IEL
                    If theModcaPos < 1 Then
                        theModcaPos = pgBDTOffset
                    End If

                Case AFP_BPG
                    preModcaInt = True
                    If pgCount > szCounter Then
                        szCounter = szCounter + 4000
                        ReDim Preserve pgOffsetArray(szCounter)
                    End If
                    If theModcaPos < 1 Then
                        pgOffsetArray(pgCount) = pgBDTOffset
                    Else
                        pgOffsetArray(pgCount) = theModcaPos
                    End If
                    pgCount = pgCount + 1
                    theModcaPos = -1

                Case AFP_PGD
                    pgFound = True

                Case AFP_EPG
                    preModcaInt = False
                    pgFound = False
                    afpPageCount = pgCount
                    'stop reading the file if a specific page count has been predefined.
                    If MAXpageCount > 0 And pgCount >= MAXpageCount Then
                        Exit While
                    End If
                    theModcaPos = -1


                Case AFP_BNG
                    Dim fldBuffer() As Byte
                    ReDim fldBuffer(afpFieldLength - 1)
                    Call FileNum_Binary_GetBytes(fh, pgBDTOffset, -1, fldBuffer)
                    Call AFP_GetBNGinfo_Bytes(fldBuffer, afpFieldLength, dummyStr, "")
                    theModcaPos = -1

            End Select

            theLastModca = theModca
            theLastModcaPos = pgBDTOffset
            pgBDTOffset = pgBDTOffset + afpFieldLength

            x = x + 1
            If x > 2000 Then
                x = 0
                Application.DoEvents()
            End If

        End While

        'return the array to the calling procedure trunkated to the correct size
        On Error Resume Next
        If pgCount > 0 Then
            ReDim Preserve pgOffsetArray(pgCount - 1)
        Else
            ReDim pgOffsetArray(0)
        End If

        If openFileNumber < 1 Then Call FileNum_Close(fh)
        afpPageCount = pgCount
        AFPfile_GetPageOffsetArray = True
        Exit Function

AFPgetPgOffsets_FileHandlingError:
        If openFileNumber < 1 Then Call FileNum_Close(fh)
        On Error Resume Next
        ReDim pgOffsetArray(0)
        afpPageCount = -1
        AFPfile_GetPageOffsetArray = False
        Exit Function

    End Function

    Function AFPfile_GetPageOffsetsAndNOPs(ByVal afpFileName As String, ByRef pgOffsets() As Long, ByRef pgOffsetCount As Integer, ByRef nopArray() As String, ByRef nopCount As Integer, ByVal stopAfterOne As Boolean) As Boolean
        Dim fh As Integer

        Dim fLen As Long
        Dim i As Integer

        Dim retResponse As Boolean

        Dim AFPfilePGoffset As Long
        Dim returnPageNops As String
        Dim numOfPagesRequested As Integer

        ReDim pgOffsets(0) 'start with a clean page offset array.
        pgOffsetCount = 0
        ReDim nopArray(0)
        nopCount = 0

        'identify the page offsets.
        If stopAfterOne Then
            numOfPagesRequested = 10    'only process the first 10 pages in the hope that something will be returned. some files will not have aux info!
        Else
            numOfPagesRequested = 0     'go through the entire file, process everhthing.
        End If
        retResponse = AFPfile_GetPageOffsetArray(afpFileName, pgOffsets, pgOffsetCount, numOfPagesRequested, 1)
        If pgOffsetCount < 1 Or Not retResponse Then
            'there aren't any pages so exit the function
            Exit Function
        End If

        If stopAfterOne And pgOffsetCount > 1 Then
            pgOffsetCount = 1
        End If
        'len the file.
        'open the file for read access only
        On Error GoTo AFPgetPgOffsetsAndNOPs_FileHandlingError
        Call FileNum_OpenBINARY_ReadOnly(afpFileName, fh)
        fLen = FileNum_GetFileSize(fh)
        On Error GoTo 0

        ReDim nopArray(pgOffsetCount - 1)
        nopCount = pgOffsetCount
        For i = 0 To pgOffsetCount - 1

            AFPfilePGoffset = pgOffsets(i)

            returnPageNops = AFPfile_GetAllNOPsOnAFPpage(afpFileName, AFPfilePGoffset, fLen, fh)
            'fill up the NOP info
            nopArray(i) = returnPageNops

        Next i

        Call FileNum_Close(fh)
        Return True

AFPgetPgOffsetsAndNOPs_FileHandlingError:
        Call FileNum_Close(fh)
        pgOffsetCount = 0
        ReDim pgOffsets(0)
        nopCount = 0
        ReDim nopArray(0)
        Return False

    End Function

    Function AFPfile_GetAllNOPsOnAFPpage(ByVal afpFileName As String, ByVal pgOffset As Long, ByVal afpFileLen As Long, ByVal openFileNumber As Integer) As String
        'return the text of every NOP field of the page that starts at pgOffset, one per line.
        'the page ends at the next EPG field.
        Dim fieldType As Integer
        Dim fieldLen As Integer
        Dim fieldPos As Long
        Dim nopBytes() As Byte
        Dim nopText As String = ""
        Dim allNOPs As String = ""

        fieldPos = pgOffset
        While fieldPos < afpFileLen
            Call AFPfile_ReadField(afpFileName, fieldPos, fieldType, fieldLen, openFileNumber)
            If fieldLen < 1 Then
                Exit While
            End If
            If fieldType = AFP_EPG Then
                Exit While
            ElseIf fieldType = AFP_NOP Then
                ReDim nopBytes(fieldLen - 1)
                Call FileNum_Binary_GetBytes(openFileNumber, fieldPos, -1, nopBytes)
                Call AFP_GetNOPinfo_Bytes(nopBytes, fieldLen, nopText)
                nopText = Trim(nopText)
                If Len(nopText) > 0 Then allNOPs = allNOPs & nopText & vbNewLine
            End If
            fieldPos = fieldPos + fieldLen
        End While

        AFPfile_GetAllNOPsOnAFPpage = allNOPs

    End Function

    Function AFPread_GetPageNumBytes(ByVal afpFileName As String, ByRef pgOffset As Long) As Integer
        'assume that the correct offset has been identified as the start of the afp page
        'the page ends at the next EPG field.
        Dim fhAFP As Integer
        Dim afpFileLen As Long
        Dim pgFieldLength As Integer
        Dim pgFieldType As Integer
        Dim pgLen As Integer
        Dim pgFieldOffset As Long

        On Error GoTo AFPfileReadText_FileHandlingError
        Call FileNum_OpenBINARY_ReadOnly(afpFileName, fhAFP)
        afpFileLen = FileNum_GetFileSize(fhAFP)
        On Error GoTo 0

        'if pgOffset is 0 the de facto default is 1
        If pgOffset < 1 Then
            pgOffset = 1
        End If
        pgFieldOffset = pgOffset
        pgLen = 0
        Application.DoEvents()
        While pgFieldOffset < afpFileLen
            Call AFPfile_ReadField("", pgFieldOffset, pgFieldType, pgFieldLength, fhAFP)
            If pgFieldLength < 1 Then
                GoTo AFPfileReadText_FileHandlingError
            End If

            pgLen = pgLen + pgFieldLength
            If pgFieldType = AFP_EPG Then
                Exit While
            Else
                pgFieldOffset = pgFieldOffset + pgFieldLength
            End If
        End While

        Call FileNum_Close(fhAFP)
        AFPread_GetPageNumBytes = pgLen
        Exit Function

AFPfileReadText_FileHandlingError:
        Call FileNum_Close(fhAFP)
        AFPread_GetPageNumBytes = 0

    End Function

    Function AFPread_GetPageTextArray(ByVal afpFileName As String, ByVal pgOffset As Long, ByRef txtArray() As String, ByRef txtCount As Integer, Optional ByVal openFileNumber As Integer = -1, Optional ByVal MAXtxtCount As Integer = -1, Optional ByVal numPagesToRead As Integer = 1) As Boolean

        Dim fh As Integer
        Dim afpFileLen As Long
        Dim fieldType As Integer
        Dim fieldLen As Integer
        Dim fieldPos As Long

        Dim txtLine As String

        Dim iDataLen As Integer
        Dim iData() As Byte
        Dim numFieldsRead As Integer
        Dim theDataFieldDefaultOffset As Integer
        Dim szCounter As Integer
        txtCount = 0
        szCounter = 100
        ReDim txtArray(szCounter)

        'get the page length
        If openFileNumber < 1 Then
            On Error GoTo AFPfileReadText_FileHandlingError
            Call FileNum_OpenBINARY_ReadOnly(afpFileName, fh)
            On Error GoTo 0
        Else
            fh = openFileNumber
        End If

        fieldPos = pgOffset
        afpFileLen = FileNum_GetFileSize(fh)

        txtLine = ""
        Application.DoEvents()
        While fieldPos < afpFileLen
            'read the modca field.
            'don't need to read the entire page, just to the NEXT 'EPG' field. no nead to carry on past that just to get the next PGOFFSET.
            Call AFPfile_ReadField("", fieldPos, fieldType, fieldLen, fh)
            If fieldType = AFP_EPG Then
                'stop at the EPG of the last page to read
                numPagesToRead = numPagesToRead - 1
                If numPagesToRead < 1 Then Exit While
            ElseIf fieldType = AFP_PTX Then
                ReDim iData(fieldLen - 1)

                Call AFPfile_ReadFieldData_Segmented("", fieldPos, iData, iDataLen, numFieldsRead, theDataFieldDefaultOffset, fh)
                fieldLen = theDataFieldDefaultOffset

                Call AFP_GetPTXinfo_Text_String(iData, iDataLen, txtLine, False)

                If txtCount > szCounter Then
                    szCounter = szCounter + 100
                    ReDim Preserve txtArray(szCounter)
                End If
                txtArray(txtCount) = txtLine
                txtCount = txtCount + 1
                If MAXtxtCount > 0 And txtCount >= MAXtxtCount Then Exit While

            End If
            If fieldLen < 1 Then
                Exit While
            End If
            fieldPos = fieldPos + fieldLen
        End While

        'return the array to the calling procedure trunkated to the correct size
        On Error Resume Next
        If txtCount > 0 Then
            ReDim Preserve txtArray(txtCount - 1)
        Else
            ReDim txtArray(0)
        End If

        If openFileNumber < 1 Then
            Call FileNum_Close(fh)
        End If
        AFPread_GetPageTextArray = True

        Exit Function

AFPfileReadText_FileHandlingError:
        If openFileNumber < 1 Then
            Call FileNum_Close(fh)
        End If
        'return the array to the calling procedure trunkated to the correct size
        On Error Resume Next
        ReDim txtArray(0)
        txtCount = 0
        AFPread_GetPageTextArray = False
        Exit Function

    End Function

    Function AFPread_GetCodePageInfo(ByVal cpFileName As String, ByVal cpResOffset As Long, ByRef charNameMap() As String, ByRef defCharName As String, ByRef defCharNum As Integer, ByRef spcCharSectionNum As Integer, ByRef spcCharNum As Integer, ByRef spcCharName As String, ByRef highestCodepoint As Integer, Optional ByVal openFileNumber As Integer = -1) As Boolean
        highestCodepoint = -1

        'we read cp's until we read an EDR.
        'we start with a BCP and stop when we've read the first EDR
        Dim cdaRes As String
        Dim cpPosition As Integer
        Dim cpSectionNumber As Integer
        Dim cpcValue As Integer
        Dim cpIDE() As Integer
        Dim cpCGID() As String
        Dim cpPercentCoverage() As Byte
        Dim fieldLen As Integer
        Dim fieldType As Integer
        Dim locPos As Long
        Dim fh As Integer
        Dim fLen As Long
        Dim fIter As Integer
        Dim fontPct As Byte
        Dim fontCGID As String
        Dim fontIDE As Integer
        Dim bufferAfpFieldData() As Byte
        Dim fieldCounter As Integer
        Dim nm_CO_Flg As Boolean
        Dim nm_D_Flg As Boolean
        Dim nm_GT_Flg As Boolean

        If openFileNumber < 1 Then
            Call FileNum_OpenBINARY_ReadOnly(cpFileName, fh)
        Else
            fh = openFileNumber
        End If
        fLen = FileNum_GetFileSize(fh)
        On Error GoTo 0
        locPos = cpResOffset
        cdaRes = ""

        ReDim cpCGID(0)
        ReDim cpIDE(0)
        ReDim cpPercentCoverage(0)
        fontCGID = ""
        defCharNum = -1
        ReDim charNameMap(65535)

        Do Until locPos >= fLen
            Call AFPfile_ReadField("", locPos, fieldType, fieldLen, fh)
            If fieldLen < 1 Then
                Exit Do
            End If
            Select Case fieldType

                Case AFP_ECP
                    Exit Do

                Case AFP_CPD
                    ReDim bufferAfpFieldData(fieldLen - 1)
                    Call FileNum_Binary_GetBytes(fh, locPos, -1, bufferAfpFieldData)
                    Call AFP_GetCPDinfo_Bytes(bufferAfpFieldData, fieldLen, 0, cpPosition, cpSectionNumber)

                Case AFP_CPC
                    ReDim bufferAfpFieldData(fieldLen - 1)
                    Call FileNum_Binary_GetBytes(fh, locPos, -1, bufferAfpFieldData)
                    Call AFP_GetCPCinfo_Bytes(bufferAfpFieldData, defCharName, spcCharSectionNum, spcCharNum, cpcValue)

                Case AFP_CPI
                    ReDim bufferAfpFieldData(fieldLen - 1)
                    Call FileNum_Binary_GetBytes(fh, locPos, -1, bufferAfpFieldData)
                    Call AFP_GetCPIinfo_Bytes(bufferAfpFieldData, fieldLen, cpPosition, cpcValue, cpCGID, cpIDE, cpPercentCoverage, fieldCounter)      'cpPercentCoverage represents reserved in the modca structured field
                    For fIter = 0 To fieldCounter - 1
                        fontCGID = cpCGID(fIter)
                        fontPct = cpPercentCoverage(fIter)
                        fontIDE = cpIDE(fIter)
                        Call AFP_GetCPIinfo_FlagsInfo(fontPct, nm_GT_Flg, nm_D_Flg, nm_CO_Flg)
                        'the current code does not treat D! and GT records differently from other records.
                        charNameMap(fontIDE) = fontCGID
                        If fontIDE > highestCodepoint Then
                            highestCodepoint = fontIDE
                        End If
                        If fontCGID = defCharName AndAlso defCharNum = -1 Then defCharNum = fontIDE
                        If fontIDE = spcCharNum Then spcCharName = fontCGID
                    Next

                Case AFP_BPG
                    Exit Do

            End Select

            locPos = locPos + fieldLen
        Loop
        ReDim Preserve charNameMap(highestCodepoint)
        If openFileNumber < 1 Then
            Call FileNum_Close(fh)
        End If
        AFPread_GetCodePageInfo = True
        If defCharNum = -1 Then
            'if the D! record exists but is not referenced in the cpc record then this will otherwise remain as -1.
            'it is also possible that the cpc record could be missing.
            'NOTE: the stk and D code points just get MAPPED IN to the actual CODE PAGE via a GCGID & GT RECORD in the CPC, (they are NOT defined in CODE PAGE ITSELF)

            'with the default char not being referenced, use the space character instead.
            defCharNum = spcCharNum
        End If

    End Function

End Class
