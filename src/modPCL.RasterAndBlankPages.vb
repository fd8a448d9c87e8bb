Option Explicit On
Imports AFPviewer.modFileAPI


Partial Module modPCL

    'PCL commands:
    Public Const PCL_RAS_SrcWidth As String = "Esc*r#S"
    Public Const PCL_RAS_SrcHeight As String = "Esc*r#T"
    Public Const PCL_RAS_Yoffset As String = "Esc*b#Y"
    Public Const PCL_RAS_CompMethod As String = "Esc*b#M"
    '

    Private Function PCL_4BytesToLONG(ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte, NumBitsForSIGN As Integer, reverseBytes As Boolean) As Integer
        '
        'This function converts 4 bytes (little-endian unless reverseBytes is set) to 1 long value.
        '
        Dim ret As Integer = 0
        Dim b(3) As Byte
        If reverseBytes = False Then
            b(0) = ByteLow
            b(1) = ByteMidL
            b(2) = ByteMidH
            b(3) = ByteHigh
        Else
            b(3) = ByteLow
            b(2) = ByteMidL
            b(1) = ByteMidH
            b(0) = ByteHigh
        End If
        Dim AFPlong As UInt32 = BitConverter.ToUInt32(b, 0)
        If NumBitsForSIGN > 0 Then
            If AFPlong > Math.Pow(2, NumBitsForSIGN - 1) - 1 Then
                ret = AFPlong - Math.Pow(2, NumBitsForSIGN)
            Else
                ret = AFPlong
            End If
        Else
            ret = AFPlong
        End If
        Return ret
    End Function

    Private Function ArrayB_GetString(ByRef byteArray() As Byte, strStartPos As Integer, strLength As Integer) As String
        Dim numBytes As Integer = byteArray.Length
        If numBytes - (strStartPos + strLength - 1) < 1 Then
            strLength = numBytes - strStartPos
        End If
        If strLength < 1 Then Return ""

        Dim ret As String = System.Text.Encoding.Default.GetString(byteArray, strStartPos, strLength)
        Return ret
    End Function

    Private Sub ArrayB_FromString(ByRef inpString As String, ByRef retByteArray() As Byte, ByRef retNumBytes As Integer)
        retNumBytes = inpString.Length
        If retNumBytes = 0 Then ReDim retByteArray(0) : Exit Sub
        ReDim retByteArray(retNumBytes - 1)
        For i As Integer = 1 To retNumBytes
            retByteArray(i - 1) = Asc(Mid(inpString, i, 1))
        Next i

    End Sub

    '
    Public Sub PCLfile_GetRasterDimensions(pclFileName As String, pclRASfieldOffset As Long,
                                           ByRef retWidth As Integer, ByRef retHeight As Integer,
                                           Optional openFileNumber As Integer = 0)
        'As of 1/November/2016
        '
        Dim byteLen As Integer
        Dim byteLen2 As Integer
        Dim byteLen3 As Integer
        Dim byteLen4 As Integer

        Dim currFileNum As Long = 0
        'open file now:
        If openFileNumber > 0 Then
            currFileNum = openFileNumber
        Else
            Try
                FileNum_OpenBINARY_ReadOnly(pclFileName, currFileNum, 100000)
            Catch
                Exit Sub
            End Try
        End If
        Dim cmd As String = ""
        Dim parm As String = ""
        retWidth = 0
        retHeight = 0
        Dim rasCMpressType As Integer = 0
        Dim rasSrcWidth As Integer
        Dim rasSrcHeight As Integer
        Dim rasCompressedNumBytes As Integer
        Dim rasCompressedNumBytes_float As Double
        Do
            PCLfile_ReadCommand(pclFileName, pclRASfieldOffset, cmd, byteLen, parm, currFileNum)
            Select Case cmd
                Case PCL_RAS_Yoffset 'add to top margin
                    rasCompressedNumBytes = Val(parm)
                    retHeight = retHeight + rasCompressedNumBytes
                Case PCL_RAS_TransRow 'possibly increase "left" margin
                    retHeight = retHeight + 1
                    Select Case rasCMpressType
                        Case 0 'unencoded (straight bytes)
                            rasCompressedNumBytes = Val(parm)
                            rasCompressedNumBytes_float = Val(parm)
                            If rasCompressedNumBytes_float > rasCompressedNumBytes Then 'as of 13/July/2109
                                rasCompressedNumBytes = rasCompressedNumBytes + 1
                            End If
                            rasCompressedNumBytes = rasCompressedNumBytes * 8
                            If rasCompressedNumBytes > retWidth Then retWidth = rasCompressedNumBytes
                        Case 1 'RLE
                            'NOTE: data is in BYTE(s), not nibbles!!!
                            Dim rasBytes() As Byte
                            ReDim rasBytes(0)
                            rasBytes = PCLfile_ReadCommandExtendedBytes(pclFileName, pclRASfieldOffset, byteLen2, currFileNum)
                            rasCompressedNumBytes = 0
                            Dim i As Integer
                            For i = 0 To rasBytes.Length - 1 Step 2
                                rasCompressedNumBytes = rasCompressedNumBytes + rasBytes(i) + 1
                            Next i
                            rasCompressedNumBytes = rasCompressedNumBytes * 8
                            If rasCompressedNumBytes > retWidth Then retWidth = rasCompressedNumBytes
                        Case 2 'PackBITS RLE
                            'NOTE: data is in BYTE(s), not nibbles!!!
                            Dim rasBytes() As Byte
                            Dim currRASbyte As Integer 'signed byte
                            ReDim rasBytes(0)
                            rasBytes = PCLfile_ReadCommandExtendedBytes(pclFileName, pclRASfieldOffset, byteLen3, currFileNum)
                            Dim currByteIdx As Integer = 0
                            rasCompressedNumBytes = 0
                            Do While currByteIdx < rasBytes.Length
                                currRASbyte = rasBytes(currByteIdx)
                                If currRASbyte = 128 Then Exit Do
                                If currRASbyte > 127 Then currRASbyte = currRASbyte - 256
                                If currRASbyte >= 0 Then
                                    rasCompressedNumBytes = rasCompressedNumBytes + currRASbyte + 1
                                    currByteIdx = currByteIdx + currRASbyte + 2
                                ElseIf currRASbyte < 0 Then 'repeat run: next byte repeated (-n + 1) times
                                    rasCompressedNumBytes = rasCompressedNumBytes + Math.Abs(currRASbyte) + 1
                                    currByteIdx = currByteIdx + 2
                                End If
                            Loop
                            rasCompressedNumBytes = rasCompressedNumBytes * 8
                            If rasCompressedNumBytes > retWidth Then retWidth = rasCompressedNumBytes
                        Case 3 'Delta Row
                            'NOTE: data is in BYTE(s), not nibbles!!!
                            Dim rasBytes() As Byte
                            ReDim rasBytes(0)
                            rasBytes = PCLfile_ReadCommandExtendedBytes(pclFileName, pclRASfieldOffset, byteLen4, currFileNum)
                            Dim currByteIdx As Integer = 0
                            rasCompressedNumBytes = 0
                            Do While currByteIdx < rasBytes.Length
                                Dim currByte As Integer = rasBytes(currByteIdx)
                                Dim numExtraBytes As Integer = 0 'normally it's 1, but if 1st nibble is 31 then it's 1 + extrabytes.Count
                                Dim currRASrowOffset As Integer = currByte And 31 'first nibble
                                If currRASrowOffset = 31 Then
                                    Do
                                        numExtraBytes = numExtraBytes + 1
                                        If currByteIdx + numExtraBytes > rasBytes.Length - 1 Then Exit Do
                                        currRASrowOffset = currRASrowOffset + rasBytes(currByteIdx + numExtraBytes) 'add repeated offset bytes of "255"
                                    Loop While rasBytes(currByteIdx + numExtraBytes) = 255
                                End If

                                Dim currRASrowNumBytes As Integer = currByte And 224 'second nibble => # of bytes that follow
                                currRASrowNumBytes \= 32 '(2^5=32 => the factor for the second nibble)
                                currRASrowNumBytes = currRASrowNumBytes + 1 '"add 1 to the value of the field to compute the number of bytes in the field and the following block of data"
                                'foll.line added as of 13/July/2109:
                                rasCompressedNumBytes = rasCompressedNumBytes + currRASrowNumBytes * 8 + currRASrowOffset

                                currByteIdx = currByteIdx + currRASrowNumBytes + numExtraBytes
                            Loop
                            If rasCompressedNumBytes > retWidth Then retWidth = rasCompressedNumBytes
                        Case Else
                            rasCompressedNumBytes = Val(parm)
                            rasCompressedNumBytes_float = Val(parm)
                            If rasCompressedNumBytes_float > rasCompressedNumBytes Then rasCompressedNumBytes = rasCompressedNumBytes + 1 'to account for partial byte 
                            rasCompressedNumBytes = rasCompressedNumBytes * 8
                            If rasCompressedNumBytes > retWidth Then retWidth = rasCompressedNumBytes
                    End Select
                Case PCL_RAS_CompMethod
                    rasCMpressType = Val(parm)
                Case PCL_RAS_End1, PCL_RAS_End2
                    Exit Do
                Case PCL_RAS_SrcWidth
                    rasSrcWidth = Val(parm)
                Case PCL_RAS_SrcHeight
                    rasSrcHeight = Val(parm)
                Case Else
                    Exit Do
            End Select
            pclRASfieldOffset = pclRASfieldOffset + byteLen
        Loop
        If openFileNumber > 0 Then 'caller willl close
        Else
            FileNum_Close(currFileNum)
        End If
    End Sub
    '
    Public Function PCLfile_IsPageBlank(pclFileName As String, pgOffset As Long, nextPgOffset As Long, Optional openFileNumber As Long = 0) As Boolean
        Dim currFileNum As Long = 0
        'open file now:
        If openFileNumber > 0 Then
            currFileNum = openFileNumber
        Else
            Try
                FileNum_OpenBINARY_ReadOnly(pclFileName, currFileNum, 100000)
            Catch
                Return False
            End Try
        End If
        Dim ret As Boolean = True

        Dim currPGOFF As Long = pgOffset
        Dim fileLen As Long = FileNum_GetFileSize(currFileNum)
        '
        Dim pclCmd As String = ""
        Dim parm As String = ""
        Dim numBytes As Integer

        Dim sillyBalnkString() As Byte
        ReDim sillyBalnkString(0)
        Dim foundRASdata As Boolean = False
        Dim inENCAPS As Boolean = False
        '
        Dim currHEXchar() As Byte '<SO>, <SI>, etc.
        ReDim currHEXchar(0)
        Dim nextHEXcharOffset As Long = -1
        '
        Do Until currPGOFF >= nextPgOffset
            PCLfile_ReadCommand_FromFileBuffer(currFileNum, pclFileName, currPGOFF, currHEXchar, nextHEXcharOffset, pclCmd, numBytes, parm)
            '
            Select Case pclCmd 'function 1
                Case PCL_Text, PCL_FONT_TranData 'print it as is (this actually might be just a "magic")
                    If foundRASdata = False And inENCAPS = False Then 'disregard any sillyBlankString detected in PCL data/control codes before <ESC>B
                        Dim inpByteArr(numBytes - 1) As Byte
                        Dim InpString As String = ""
                        FileNum_Binary_GetBytes(currFileNum, currPGOFF, numBytes, inpByteArr)
                        InpString = ArrayB_GetString(inpByteArr, 0, inpByteArr.Length)
                        If Trim(Replace(InpString, vbNullChar, "")) <> "" Then
                            If InStr(1, InpString, "@PJL") = 1 Then
                                'ignore PJL text
                            Else
                                ret = False
                                Exit Do
                            End If
                        End If
                    End If
                Case PCL_RECT_Fill 'print it, if rasData was already encountered
                    If foundRASdata = False Then
                        ret = False
                        Exit Do
                    End If

                Case PCL_FRAME_EnterGL2 'set inENCAPS
                    inENCAPS = True

                Case PCL_FRAME_EnterPCL 'reset inENCAPS
                    inENCAPS = False

                Case PCL_MACRO_MacCtrl 'for now only toggle between the 1st two (delimited) macros...
                    If parm = "0" Then 'disable raster graphic
                        foundRASdata = True
                    ElseIf parm = "1" Then 'enable raster graphic/image
                        foundRASdata = False
                    ElseIf parm = "2" Or parm = "3" Then ' ("Delete"): May be used to delete macro contents under Environment or User Defined names.
                        ret = False
                        Exit Do
                    End If
                Case PCL_RAS_TransRow
                    If foundRASdata = False Then
                        ret = False
                        Exit Do
                    End If

                Case Else
                    'ignore command
                    '
            End Select
            currPGOFF = currPGOFF + numBytes
        Loop
        If openFileNumber > 0 Then 'caller willl close
        Else
            FileNum_Close(currFileNum)
        End If

        If ret = True Then
            'Breakpoint can be set now...
            '
            Debug.Print("A BLANK page was found at offset " & pgOffset)
        End If

        Return ret
    End Function

    Public Function PCLfile_RemoveBlankPages(inpPCLfileName As String, outPCLfileName As String) As Boolean
        Dim ret As Boolean = True
        Dim inpFNum As Long
        Dim inpLnByteArr() As Byte
        ReDim inpLnByteArr(0)
        FileNum_OpenBINARY_ReadOnly(inpPCLfileName, inpFNum, 100000)
        Dim outFNum As Long
        Try
        Dim inpFS As Long = FileNum_GetFileSize(inpFNum)
        '
        'create/open binary file for WRITING 
        FileNum_OpenOUTPUT_LockAll(outPCLfileName, outFNum)
        Dim isBlankPCLpage As Boolean = False
        '
        'officially open input file and read indexes:
        Dim inArrOfPgOffsets() As Long
        Dim currPGOFF As Long
        Dim nextPgOffset As Long
        Dim numPgOffsets As Integer

        ReDim inArrOfPgOffsets(0)
        Dim marginLeft_mainSpace() As Double
        Dim marginTop_mainSpace() As Double
        Dim LDDSpecUnits() As Integer

        ReDim marginLeft_mainSpace(0)
        ReDim marginTop_mainSpace(0)
        ReDim LDDSpecUnits(0)
        Dim pgOrientationArr() As Integer
        Dim pgPlexArr() As Boolean
        Dim pgRecordTypeArr() As Integer

        ReDim pgOrientationArr(0)
        ReDim pgPlexArr(0)
        ReDim pgRecordTypeArr(0)
        PCLfile_GetPageOffsetArray(inpPCLfileName, inArrOfPgOffsets, marginLeft_mainSpace, marginTop_mainSpace, LDDSpecUnits, pgOrientationArr, pgPlexArr, pgRecordTypeArr, numPgOffsets, 0, inpFNum)

        'copy everything before the first page as is:
        Dim numHeaderBytes As Integer = inArrOfPgOffsets(0) - 1
        ReDim inpLnByteArr(numHeaderBytes - 1)
        FileNum_Binary_GetBytes(inpFNum, 1, numHeaderBytes, inpLnByteArr)
        FileNum_Binary_PutBytes(outFNum, -1, inpLnByteArr)

        For i As Integer = 0 To numPgOffsets - 1
            currPGOFF = inArrOfPgOffsets(i)
            'nextPgOffset is inclusive, but we need a record until the next "checkpoint", hence inpFS +1:
            If i < numPgOffsets - 1 Then nextPgOffset = inArrOfPgOffsets(i + 1) Else nextPgOffset = inpFS + 1
            isBlankPCLpage = PCLfile_IsPageBlank(inpPCLfileName, currPGOFF, nextPgOffset, inpFNum)

            If isBlankPCLpage = False Then '"insert" this page at the end of the new file (last page)
                'WRITE the line to new file
                Dim numBytesInLine As Integer = nextPgOffset - currPGOFF - 1 'next checkpoint line offset points to the "line after the last line"
                ReDim inpLnByteArr(numBytesInLine - 1)
                FileNum_Binary_GetBytes(inpFNum, currPGOFF, numBytesInLine, inpLnByteArr)
                FileNum_Binary_PutBytes(outFNum, -1, inpLnByteArr)
                FileNum_Binary_PutByte(outFNum, -1, 12)

            End If
        Next
        '
        Finally
            If outFNum > 0 Then FileNum_Close(outFNum)
            FileNum_Close(inpFNum)
        End Try

        Return ret
    End Function

    '
    Public Function PCLfile_IsPCL(pclFNum As Long) As Boolean
        Dim ret As Boolean = True

        'binary location 1:
        Dim byte7() As Byte
        ReDim byte7(0)
        FileNum_Binary_GetByte(pclFNum, 1, byte7(0))
        If byte7(0) = 27 Then
        Else 'invalid !!!
            ret = False
        End If

        Return ret

    End Function

    '
    Public Function PCLfile_IsPCL(pclFileName As String) As Boolean
        Dim ret As Boolean = True

        Dim fnum As Long
        Try
            FileNum_OpenBINARY_ReadOnly(pclFileName, fnum, 100000)
        Catch ae As Exception
            Return False
        End Try
        'binary location 1:
        Dim byte7() As Byte
        ReDim byte7(0)
        FileNum_Binary_GetByte(fnum, 1, byte7(0))
        FileNum_Close(fnum)
        If byte7(0) = 27 Then
        Else 'invalid !!!
            ret = False
        End If

        Return ret

    End Function

    '
    Public Function PCL_PaperSize_GetDefaultMargin_Inches(sizeCode As Integer, ByRef marginLeftInches As Double, ByRef marginTopInches As Double, ByRef marginRightInches As Double, ByRef marginBottomInches As Double) As Double
        Dim ret As Double = 0
        Dim PageSizeCode As String = ""

        Select Case sizeCode
            Case 0
                PageSizeCode = "NextSide"
            Case 1
                PageSizeCode = "Executive"
                ret = 1000 / 6000 'Left Margin 0.167"    '4.24 mm
            Case 2
                PageSizeCode = "Letter"
                ret = 1000 / 6000 'Left Margin 0.167"    '4.24 mm
            Case 3
                PageSizeCode = "Legal"
                ret = 1000 / 6000 'Left Margin 0.167"    '4.24 mm
            Case 6
                PageSizeCode = "Ledger" 'also used for "A3"
                ret = 1000 / 6000 'Left Margin 0.167"    '4.24 mm
            Case 26
                PageSizeCode = "A4"
                ret = 1000 / 6000 'Left Margin 0.167"    '4.24 mm
            Case 27
                PageSizeCode = "A3"
                ret = 1000 / 6000 'Left Margin 0.167"    '4.24 mm
            Case 100
                PageSizeCode = "B5"
                ret = 1000 / 6000 'Left Margin 0.167"    '4.24 mm
            Case 80
                PageSizeCode = "Monarch"
                ret = 1000 / 6000 'Left Margin 0.167"    '4.24 mm
            Case 81
                PageSizeCode = "COM10"
                ret = 1000 / 6000 'Left Margin 0.167"    4.24 mm
            Case 90
                PageSizeCode = "DL"
                ret = 1000 / 6000 'Left Margin 0.167"    '4.24 mm
            Case 91
                PageSizeCode = "C5"
                ret = 1000 / 6000 'Left Margin 0.167"    4.24 mm
        End Select
        Return ret
    End Function

    Public Sub PCL_GetMonochromePalette(ByRef retColors() As Integer, colorForSpotColor As Integer)
        ReDim retColors(2)
        retColors(0) = 0 'black
        retColors(1) = RGB(255, 255, 255) 'white
        retColors(2) = colorForSpotColor 'spot color
    End Sub
    '
    '
    Public Sub PCL_GetSimplePalette(ByRef retColors() As Integer, numPlanes As Integer)
        'code "3" => identifies the color space to be CMY. The following two parameters ‘7’ and ‘2’ specify white and black 
        'as 7 and 2 respectively. the PCL parser already interprets 1 as 1 and 0 as 0 and hence these are implicitly 
        'understood to be black and white, respectively.For the RGB color space : Color pallette entry 4 = 255 0 0 
        '(for red), color pallette entry 5 = , 0 255 0 (for green), color pallette entry 6 = 255 255 0 (for yellow) 
        'color pallette 7 = 0 0 255 (for blue), color pallette 8 = 255 0 255 (for magenta), color pallette 9 = 0 255 
        '255 (for cyan). As your palette is a 3 bit palette (i.e 8 entries) you can ignore the rest.
        '
        ReDim retColors(7)
        Select Case numPlanes
            Case -1, 1
                retColors(0) = RGB(255, 255, 255)
                retColors(1) = 0
            Case -3
                retColors(7) = 0 'black
                retColors(6) = RGB(255, 0, 0)
                retColors(5) = RGB(0, 255, 0)
                retColors(4) = RGB(255, 255, 0)
                retColors(3) = RGB(0, 0, 255)
                retColors(2) = RGB(255, 0, 255)
                retColors(1) = RGB(0, 255, 255)
                retColors(0) = RGB(255, 255, 255)
            Case 3
                retColors(0) = 0 'black
                retColors(1) = RGB(255, 0, 0)
                retColors(2) = RGB(0, 255, 0)
                retColors(3) = RGB(255, 255, 0)
                retColors(4) = RGB(0, 0, 255)
                retColors(5) = RGB(255, 0, 255)
                retColors(6) = RGB(0, 255, 255)
                retColors(7) = RGB(255, 255, 255) 'white
            Case Else
                'not supported
        End Select

    End Sub
    '
    Public Function PCLfile_ReadBytes_Image(pclFileName As String, pclFileOffset As Long, Optional openFileNumber As Long = 0) As Byte()
        '
        Dim currFilenum As Long = 0
        Dim ret() As Byte
        ReDim ret(0)
        Dim byteLen As Integer
        If openFileNumber > 0 Then
            currFilenum = openFileNumber
        Else
            Try
                FileNum_OpenBINARY_ReadOnly(pclFileName, currFilenum, 100000)
            Catch
                Return ret
            End Try
        End If

        Dim fNumSize As Long = FileNum_GetFileSize(currFilenum)
        Dim retIndex As Integer = 0
        '
        Dim cmdString As String = ""
        Dim ParmString As String = ""
        Dim currPGOFF As Long = pclFileOffset
        '
        Dim ba() As Byte
        ReDim ba(0)

        Do While currPGOFF < fNumSize
            PCLfile_ReadCommand(pclFileName, currPGOFF, cmdString, byteLen, ParmString, currFilenum)
            ReDim ba(byteLen - 1)
            FileNum_Binary_GetBytes(currFilenum, currPGOFF, byteLen, ba)

            ReDim Preserve ret(retIndex - 1 + byteLen)
            System.Array.Copy(ba, 0, ret, retIndex, byteLen)
            retIndex = retIndex + byteLen
            '
            If cmdString = PCL_RAS_End1 OrElse cmdString = PCL_RAS_End2 Then
                Exit Do
            End If
            currPGOFF = currPGOFF + byteLen
        Loop
        If openFileNumber > 0 Then 'caller willl close
        Else
            FileNum_Close(currFilenum)
        End If

        Return ret

    End Function

    '
    '
    Public Function PCL_DecodeRowBytes(pclRAScompressionType As Integer, ByRef rasBytes() As Byte, rasNumBytes As Integer, ByRef pclRASprevUncompressedRow() As Byte, pclRASprevUncompressedCount As Integer, ByRef retUncompressedBytes() As Byte, ByRef retUncompressedNumBytes As Integer) As Boolean
        Select Case pclRAScompressionType
            Case 0  'unencoded pixels (pixels per byte == 8)
                retUncompressedNumBytes = rasNumBytes
                ReDim retUncompressedBytes(retUncompressedNumBytes - 1)
                System.Array.Copy(rasBytes, 0, retUncompressedBytes, 0, retUncompressedBytes.Length)
                Return True 'no uncompress required
            Case 1
                Return PCL_DecodeRowBytes_RLE(rasBytes, rasNumBytes, retUncompressedBytes, retUncompressedNumBytes)
            Case 2
                Return PCL_DecodeRowBytes_PackBits(rasBytes, rasNumBytes, pclRASprevUncompressedRow, pclRASprevUncompressedCount, retUncompressedBytes, retUncompressedNumBytes)
            Case 3
                Return PCL_DecodeRowBytes_DeltaRow(rasBytes, rasNumBytes, pclRASprevUncompressedRow, pclRASprevUncompressedCount, retUncompressedBytes, retUncompressedNumBytes)
            Case 5
                Return PCL_DecodeRowBytes_Adaptive(rasBytes, rasNumBytes, pclRASprevUncompressedRow, pclRASprevUncompressedCount, retUncompressedBytes, retUncompressedNumBytes)
            Case Else
                Return False
        End Select

    End Function
    '
    '
    Public Function PCL_DecodeRowBytes_RLE(ByRef rasBytes() As Byte, rasNumBytes As Integer, ByRef retUncompressedBytes() As Byte, ByRef retUncompressedNumBytes As Integer) As Boolean 'RLE (Run-Length Encoding, mode 1)
        '/////////////////////////////////////////////////////////
        '/////////////////////////////////////////////////////////
        '/////////////////    NOT TESTED YET   ///////////////////
        '/////////////////////////////////////////////////////////
        '/////////////////////////////////////////////////////////
        '
        'Run-Length Encoding (RLE), raster compression mode 1:
        'The data consists of byte pairs: a count byte followed by a data byte.
        'The data byte is repeated (count + 1) times,
        'e.g. if the count byte is 4, then the following data byte is repeated 4+1=5 times.
        '
        retUncompressedBytes = New Byte(0) {}       'initialize
        retUncompressedNumBytes = 0
        Dim i As Integer
        Dim currRepeatCount As Integer = 0
        For i = 0 To rasNumBytes - 1 Step 2 'bytes specified by "raster compressed count" ARE the actual data bytes
            currRepeatCount = rasBytes(i)
            currRepeatCount = currRepeatCount + 1
            'readjust dimension of retBytes:
            ReDim Preserve retUncompressedBytes(retUncompressedNumBytes - 1 + currRepeatCount)
            Dim j As Integer
            For j = 1 To currRepeatCount
                retUncompressedBytes(retUncompressedNumBytes) = rasBytes(i + 1)
                retUncompressedNumBytes = retUncompressedNumBytes + 1
            Next j
        Next i
        retUncompressedNumBytes = retUncompressedBytes.Length
        Return True

    End Function
    '
    ' PackBits sets byte parameter to “nnnnnnnn” , where the n’s represent the value of the number n as an 8-bit signed 2s-complement integer
    ' n = 0 to 127:        (n + 1) bytes of data follow
    ' n = -1 to -127:       The next byte of data is to be repeated (-n + 1) times
    ' n = -128:             No action
    '
    ' Adaptive compression (mode 5) is not decoded: the function below returns False.
    Public Function PCL_DecodeRowBytes_Adaptive(ByRef rasBytes() As Byte, rasNumBytes As Integer, ByRef pclRASprevUncompressedRow() As Byte, pclRASprevUncompressedCount As Integer, ByRef retUncompressedBytes() As Byte, ByRef retUncompressedNumBytes As Integer) As Boolean 'Adaptive (mode 5)
        '
        Return False
    End Function
    '
    '
    Public Function PCL_DecodeRowBytes_PackBits(ByRef rasBytes() As Byte, rasNumBytes As Integer, ByRef pclRASprevUncompressedRow() As Byte, pclRASprevUncompressedCount As Integer, ByRef retUncompressedBytes() As Byte, ByRef retUncompressedNumBytes As Integer) As Boolean 'PackBits (mode 2)
        '
        retUncompressedBytes = New Byte(0) {}       'initialize
        retUncompressedNumBytes = 0


        ReDim retUncompressedBytes(pclRASprevUncompressedCount - 1)
        Dim rasIndex As Integer = 0
        Dim currByte As Integer = 0
        Dim i As Integer
        Dim repeatCount As Integer
        Do While rasIndex <= rasBytes.Length - 1
            currByte = rasBytes(rasIndex)
            If currByte >= 0 AndAlso currByte <= 127 Then
                repeatCount = currByte
                If retUncompressedNumBytes - 1 + repeatCount + 1 < retUncompressedBytes.Length Then
                Else
                    ReDim Preserve retUncompressedBytes(retUncompressedNumBytes - 1 + repeatCount + 1)
                End If
                For i = 1 To repeatCount + 1
                    retUncompressedBytes(retUncompressedNumBytes) = rasBytes(rasIndex + i)
                    retUncompressedNumBytes = retUncompressedNumBytes + 1
                Next i
                rasIndex = rasIndex + repeatCount + 2
            ElseIf currByte > 128 Then
                repeatCount = 256 - currByte + 1
                If retUncompressedNumBytes - 1 + repeatCount < retUncompressedBytes.Length Then
                Else
                    ReDim Preserve retUncompressedBytes(retUncompressedNumBytes - 1 + repeatCount)
                End If
                For i = 1 To repeatCount
                    retUncompressedBytes(retUncompressedNumBytes) = rasBytes(rasIndex + 1)
                    retUncompressedNumBytes = retUncompressedNumBytes + 1
                Next i
                rasIndex = rasIndex + 2
            Else 'n = -128: no action
                rasIndex = rasIndex + 1
            End If
        Loop
        retUncompressedNumBytes = retUncompressedBytes.Length
        Return True

    End Function
    '
    Public Function PCL_DecodeRowBytes_DeltaRow(ByRef rasBytes() As Byte, rasNumBytes As Integer, ByRef pclRASprevUncompressedRow() As Byte, pclRASprevUncompressedCount As Integer, ByRef retUncompressedBytes() As Byte, ByRef retUncompressedNumBytes As Integer) As Boolean 'Delta Row (mode 3)
        'Microsoft PCL: "A delta row is defined as the differences between the previous row and the current row of image data. Each delta row data is encoded as a sequence of replacement data blocks/bytes. Each replacement data block/bytes specifies the byte offset from the previous replacement data block and the replacement bytes."
        '
        retUncompressedBytes = New Byte(0) {}       'initialize
        retUncompressedNumBytes = 0
        ReDim retUncompressedBytes(pclRASprevUncompressedCount - 1)
        retUncompressedNumBytes = pclRASprevUncompressedCount
        System.Array.Copy(pclRASprevUncompressedRow, 0, retUncompressedBytes, 0, pclRASprevUncompressedCount)
        If rasNumBytes = 0 Then
            Return True
        End If
        'otherwise, KEEP GOING:
        Dim rasIndex As Integer = 0
        Dim currByte As Integer
        Dim OffsetAllNibbles As Integer
        Dim byteLenAllNibbles As Integer
        Dim offsetNibbleLen As Integer
        Dim offsetColBytePos As Integer = 0
        Dim byteLenColBytePos As Integer = 0
        Dim rasLimit As Integer = Math.Min(rasNumBytes, rasBytes.Length)
        Do While rasIndex <= rasLimit - 1
            currByte = rasBytes(rasIndex)
            offsetNibbleLen = 0
            OffsetAllNibbles = currByte And 31 'first nibble
            If OffsetAllNibbles = 31 Then 'means that add also next byte(s) if they're value 255
                Do
                    offsetNibbleLen = offsetNibbleLen + 1
                    If rasIndex + offsetNibbleLen > rasLimit - 1 Then Exit Do
                    OffsetAllNibbles = Math.Min(OffsetAllNibbles + rasBytes(rasIndex + offsetNibbleLen), retUncompressedBytes.Length)
                Loop While rasBytes(rasIndex + offsetNibbleLen) = 255
            End If
            '///////////////////////////////////////////////////////////////////////
            byteLenAllNibbles = currByte And 224 'second nibble => # of bytes that follow
            byteLenAllNibbles = byteLenAllNibbles \ 32 '(2^5=32 => the factor for the second nibble)
            byteLenAllNibbles = byteLenAllNibbles + 1 'need to add 1 as per PCL documentation
            Dim idx As Integer
            For idx = 0 To byteLenAllNibbles - 1
                Dim srcIdx As Long = CLng(rasIndex) + 1 + offsetNibbleLen + idx
                Dim dstIdx As Long = CLng(OffsetAllNibbles) + offsetColBytePos + idx
                If srcIdx > rasLimit - 1 OrElse dstIdx > retUncompressedBytes.Length - 1 Then Exit For
                retUncompressedBytes(CInt(dstIdx)) = rasBytes(CInt(srcIdx))
            Next idx
            offsetColBytePos = CInt(Math.Min(CLng(offsetColBytePos) + OffsetAllNibbles + byteLenAllNibbles, CLng(retUncompressedBytes.Length)))
            rasIndex = rasIndex + byteLenAllNibbles + offsetNibbleLen + 1
        Loop
        retUncompressedNumBytes = retUncompressedBytes.Length
        Return True
    End Function
    '

    Public Sub GL2_ClampNumber(ByRef inpInteger As Integer, minVal As Integer, maxVal As Integer)
        If inpInteger > maxVal Then inpInteger = maxVal
        If inpInteger < minVal Then inpInteger = minVal
    End Sub
    Public Sub GL2_ClampNumber(ByRef inpDouble As Double, minVal As Double, maxVal As Double)
        If inpDouble > maxVal Then inpDouble = maxVal
        If inpDouble < minVal Then inpDouble = minVal
    End Sub
    '
    Public Function GL2_GetOptionalParam(ByRef cmdParams() As String, cmdIdx As Integer, ByRef retCmd As String, defaultVal As String) As Boolean
        'defaultVal is for retCmd, thet written to it if parameter is omitted (in that case function returns "False")
        If cmdIdx > cmdParams.Length - 1 Then 'this optional parameter is omitted
            retCmd = defaultVal
            Return False
        Else
            retCmd = cmdParams(cmdIdx)
            Return True
        End If
    End Function

End Module
