Partial Friend Class clsAFP
    'indicates a resource has begun
    Public Const AFP_BR As Integer = &HD3A8CE 'i.e. 13871310
    'indicates a resource has ended
    Public Const AFP_ER As Integer = &HD3A9CE 'i.e. 13871566

    ''' <summary>
    ''' Reads two 16-bit values that follow the first two bytes at cmdPos: bytes 2–3 become
    ''' schDividend and bytes 4–5 become schDivisor, with the two high bytes passed to
    ''' AFP_4BytesToLONG as zero. cmdLength is not checked, so the caller must make sure six bytes
    ''' are present from cmdPos.
    ''' </summary>
    Public Sub GOCA_GetSCHinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef schDividend As Integer, ByRef schDivisor As Integer)
        schDividend = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False) 'e.g. 7200
        schDivisor = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False) 'i.e. the decimal part e.g. 16
    End Sub
    ''' <summary>
    ''' Returns the single byte at cmdPos + 1 unchanged; cmdLength is ignored.
    ''' </summary>
    Public Sub GOCA_GetSCSinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef scsCharSetID As Integer)
        scsCharSetID = afpFieldData(cmdPos + 1) '4 = S/38 OCA option
    End Sub
    ''' <summary>
    ''' Returns the single byte at cmdPos + 1 as the direction code; cmdLength is ignored.
    ''' </summary>
    Public Sub GOCA_GetSCDinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef scdDirectionCode As Integer)
        scdDirectionCode = afpFieldData(cmdPos + 1) '0=baseline; 16=inline
    End Sub
    ''' <summary>
    ''' The byte at cmdPos + 1 gives the text length and the characters start at cmdPos + 2, so a
    ''' length byte of 5 reads bytes 2 through 6; cmdLength is not checked against this count.
    ''' </summary>
    Public Sub GOCA_GetCCHSTinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef cchstText As String)
        Dim textlength As Integer

        textlength = afpFieldData(cmdPos + 1)
        cchstText = ArrayB_GetString(afpFieldData, cmdPos + 2, textlength)
    End Sub

    ''' <summary>
    ''' The byte at cmdPos + 1 is the image byte count and the data starts at cmdPos + 2; the output
    ''' array is re-dimensioned to exactly that count, so a count of 0 yields an empty array and the
    ''' loop does not run.
    ''' </summary>
    Public Sub GOCA_GetIMDinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, _
                                ByRef imdImageBytes() As Byte, ByRef imdImageByteCount As Integer)
        Dim iLoop As Integer
        imdImageByteCount = afpFieldData(cmdPos + 1) 'i.e. the number of image bytes in the command 
        ReDim imdImageBytes(0 To imdImageByteCount - 1)
        For iLoop = 0 To imdImageByteCount - 1
            imdImageBytes(iLoop) = afpFieldData(cmdPos + 2 + iLoop) 'Pixel Coded Data: Continue till the end of the command
        Next iLoop
    End Sub

    ''' <summary>
    ''' Same layout as GOCA_GetCCHSTinfo_Bytes: a length byte at cmdPos + 1, followed by that many
    ''' bytes of text from cmdPos + 2.
    ''' </summary>
    Public Sub GOCA_GetCOMTinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, ByRef comtText As String)
        Dim textlength As Integer

        textlength = afpFieldData(cmdPos + 1)
        comtText = ArrayB_GetString(afpFieldData, cmdPos + 2, textlength)
    End Sub

    ''' <summary>
    ''' Width and height are 16-bit values at offsets 4–5 and 6–7 from cmdPos; bytes 2–3 are skipped
    ''' and the high bytes are zero.
    ''' </summary>
    Public Sub GOCA_GetCBIMGinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, _
                                       ByRef cbimgWidth As Integer, ByRef cbimgHeight As Integer)
        cbimgWidth = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 0, False)
        cbimgHeight = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 6), afpFieldData(cmdPos + 7), 0, False)
    End Sub

    ''' <summary>
    ''' The first byte at cmdPos decides the layout. When it is &amp;HFE the band table starts at
    ''' cmdPos + 4; otherwise it starts at cmdPos + 2. The table is a count byte followed by one
    ''' bit-count byte per band. For example, a table of 03 08 08 08 gives bpBandCount = 3 and bit
    ''' counts {8, 8, 8}.
    ''' </summary>
    Public Sub IOCA_GetBANDIMAGEPARAMETERinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, _
                                   ByRef bpBandCount As Integer, ByRef bpBandsBitCounts() As Integer)
        'This table is based on the 5th byte of the BCF, which can be either be 14h (Bi-level rendition,Degenerate band, all significant) 
        'or FEh (Receiver-Default; or a number in the five to thirty-two inclusive range (rs_mq3iocas.pdf, page 97).
        Dim tableStartPos As Integer
        Dim firstByte As Byte, b3Loop As Integer

        firstByte = afpFieldData(cmdPos)
        If firstByte = &HFE Then
            tableStartPos = cmdPos + 4
        Else
            tableStartPos = cmdPos + 2
        End If
        bpBandCount = afpFieldData(tableStartPos)
        ReDim bpBandsBitCounts(0 To bpBandCount - 1)
        For b3Loop = 0 To bpBandCount - 1
            bpBandsBitCounts(b3Loop) = afpFieldData(tableStartPos + 1 + b3Loop)
        Next b3Loop
    End Sub

    ''' <summary>
    ''' X comes from bytes 2–3 and Y from bytes 4–5 after cmdPos, each built as a 16-bit value with
    ''' zero high bytes; cmdLength is not used.
    ''' </summary>
    Public Sub GOCA_GetSCAinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, _
                                          ByRef scaPosX As Integer, ByRef scaPosY As Integer)
        scaPosX = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        scaPosY = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)
    End Sub

    ''' <summary>
    ''' Each dimension is a 16-bit whole part, with an optional 16-bit fraction in 1/256 units that
    ''' is added only when cmdLength shows the bytes exist. For example, a width whole part of 1 and
    ''' fraction bytes giving 128 produce 1 + 128/256 = 1.5.
    ''' </summary>
    Public Sub GOCA_GetSCCinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, _
                                          ByRef sccCellWidth As Double, ByRef sccCellHeight As Double)
        Dim wholePart As Double
        Dim decPart As Integer

        sccCellWidth = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False) 'whole part e.g. 1
        sccCellHeight = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False) 'whole part e.g. 1

        ' A length above 6 means bytes 6–7 hold the width fraction. Without this guard a short
        ' command would read past its end.
        If cmdLength > 6 Then
            decPart = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 6), afpFieldData(cmdPos + 7), 16, False) 'decimal part (bytes 6 + 7)
            wholePart = decPart
            wholePart = wholePart / 256
            sccCellWidth = sccCellWidth + wholePart
        End If

        ' The height fraction in bytes 8–9 is present only when cmdLength exceeds 8; otherwise the
        ' height stays a whole number.
        If cmdLength > 8 Then
            decPart = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 8), afpFieldData(cmdPos + 9), 16, False) 'decimal part (bytes 8 + 9)
            wholePart = decPart
            wholePart = wholePart / 256
            sccCellHeight = sccCellHeight + wholePart
        End If
    End Sub

    ''' <summary>
    ''' Decodes fixed offsets from cmdPos. Bytes 2–9 hold four 16-bit coordinates: start X, start Y,
    ''' center X and center Y. Byte 10 is the whole multiplier and byte 11 its 1/256 fraction. Bytes
    ''' 12–15 and 16–19 are 32-bit angles in 1/65536 degree units. cmdLength is not consulted, so
    ''' twenty bytes must follow cmdPos.
    ''' </summary>
    Public Sub GOCA_GetPARCinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, _
                                      ByRef parcStartXpos As Integer, ByRef parcStartYpos As Integer, ByRef parcCenterXpos As Integer, ByRef parcCenterYpos As Integer, _
                                      ByRef parcMultiplier As Double, ByRef parcStartAngle As Double, ByRef parcSweepAngle As Double)
        Dim wholePart As Double
        Dim decPart As Integer

        parcStartXpos = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        parcStartYpos = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)
        parcCenterXpos = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 6), afpFieldData(cmdPos + 7), 16, False)
        parcCenterYpos = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 8), afpFieldData(cmdPos + 9), 16, False)
        ' Whole byte 2 with fraction byte 128 gives a multiplier of 2 + 128/256 = 2.5.
        parcMultiplier = afpFieldData(cmdPos + 10) 'i.e. whole part
        decPart = afpFieldData(cmdPos + 11) 'i.e. the decimal part
        wholePart = decPart
        wholePart = wholePart / 256 'decimal value e.g. 0.5
        parcMultiplier = parcMultiplier + wholePart

        decPart = AFP_4BytesToLONG(afpFieldData(cmdPos + 12), afpFieldData(cmdPos + 13), afpFieldData(cmdPos + 14), afpFieldData(cmdPos + 15), 32, False)
        ' Division binds before Mod, so the angle is first scaled to degrees and then wrapped. A
        ' raw value of 450 × 65536 gives 450, which becomes 90.
        wholePart = decPart / 65536 Mod 360
        parcStartAngle = wholePart

        decPart = AFP_4BytesToLONG(afpFieldData(cmdPos + 16), afpFieldData(cmdPos + 17), afpFieldData(cmdPos + 18), afpFieldData(cmdPos + 19), 32, False)
        ' The sweep is scaled the same way but not wrapped, so a sweep above 360 degrees is kept.
        wholePart = decPart / 65536
        parcSweepAngle = wholePart
    End Sub

    ''' <summary>
    ''' Uses the same decoding as GOCA_GetPARCinfo_Bytes without the start point. Every field
    ''' therefore sits four bytes earlier: center at 2–5, multiplier at 6–7, start angle at 8–11 and
    ''' sweep at 12–15.
    ''' </summary>
    Public Sub GOCA_GetCPARCinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, _
                                            ByRef cparcCenterXpos As Integer, ByRef cparcCenterYpos As Integer, _
                                            ByRef cparcMultiplier As Double, ByRef cparcStartAngle As Double, ByRef cparcSweepAngle As Double)
        Dim wholePart As Double
        Dim decPart As Integer

        cparcCenterXpos = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 16, False)
        cparcCenterYpos = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 4), afpFieldData(cmdPos + 5), 16, False)
        cparcMultiplier = afpFieldData(cmdPos + 6) 'i.e. whole part
        decPart = afpFieldData(cmdPos + 7) 'i.e. the decimal part
        wholePart = decPart
        wholePart = wholePart / 256 'decimal value e.g. 0.5
        cparcMultiplier = cparcMultiplier + wholePart

        decPart = AFP_4BytesToLONG(afpFieldData(cmdPos + 8), afpFieldData(cmdPos + 9), afpFieldData(cmdPos + 10), afpFieldData(cmdPos + 11), 32, False)
        ' A raw value of 5898240 (90 × 65536) gives a start angle of 90; values of 360 degrees or
        ' more wrap back into range.
        wholePart = decPart / 65536 Mod 360
        cparcStartAngle = wholePart

        decPart = AFP_4BytesToLONG(afpFieldData(cmdPos + 12), afpFieldData(cmdPos + 13), afpFieldData(cmdPos + 14), afpFieldData(cmdPos + 15), 32, False)
        wholePart = decPart / 65536
        cparcSweepAngle = wholePart
    End Sub

    ''' <summary>
    ''' The color code is the byte at cmdPos + 1, and its name comes from AFP_ColorCode2ColorName
    ''' for that same code.
    ''' </summary>
    Public Sub GOCA_GetSCOLinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, _
                                        ByRef scolColorCode As Integer, ByRef scolColorName As String)
        scolColorCode = afpFieldData(cmdPos + 1)
        scolColorName = AFP_ColorCode2ColorName(scolColorCode)
    End Sub

    ''' <summary>
    ''' Returns the single byte at cmdPos + 1 as the line type code.
    ''' </summary>
    Public Sub GOCA_GetSLTinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, _
                                        ByRef sltLineTypeCode As Integer)
        sltLineTypeCode = afpFieldData(cmdPos + 1)
    End Sub

    ''' <summary>
    ''' Returns the byte at cmdPos + 1 as a whole-number line width; GOCA_GetSFLWinfo_Bytes gives a
    ''' fractional width instead.
    ''' </summary>
    Public Sub GOCA_GetSLWinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, _
                                        ByRef slwLineWidth As Integer)
        slwLineWidth = afpFieldData(cmdPos + 1)
    End Sub

    ''' <summary>
    ''' Byte 2 is the whole width and byte 3 the fraction in 1/256 units; cmdLength is not checked.
    ''' </summary>
    Public Sub GOCA_GetSFLWinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, _
                                                        ByRef sflwLineWidth As Double)
        Dim wholePart As Double
        Dim decPart As Byte

        sflwLineWidth = afpFieldData(cmdPos + 2) 'e.g. 2

        decPart = afpFieldData(cmdPos + 3) 'decimal part e.g. 128 (i.e. &H80 or 8 / 16 or 1/2)
        wholePart = decPart / 256 'e.g. non-integer equivalent 0.5
        sflwLineWidth = sflwLineWidth + wholePart '2.5 (bytes 2 + 3)
    End Sub

    ''' <summary>
    ''' The color code is a 16-bit value from bytes 2–3 after cmdPos.
    ''' </summary>
    Public Sub GOCA_GetSECOLinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByVal cmdLength As Integer, _
                                        ByRef secolColorCode As Integer)
        secolColorCode = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 0, False) 'e.g. 000006 (dec. 6)
    End Sub

    ''' <summary>
    ''' The first byte at cmdPos picks the length form. With &amp;HFE, a 16-bit length is read from
    ''' bytes 2–3 and the parameters start at cmdPos + 4. Otherwise the length is the byte at cmdPos
    ''' + 1 and the parameters start at cmdPos + 2. The parameter bytes are, in order, the encoding
    ''' type, option byte 1 and an optional option byte 2.
    ''' </summary>
    Public Sub IOCA_GetIMAGEENCODINGPARAMETERinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, _
                     ByRef iepEncodingType As Byte, ByRef iepBottomToTop As Boolean, ByRef iepReverseBitOrder As Boolean, ByRef iepRIDIC_8pixelAlignment As Boolean)
        Dim firstByte As Byte, cmdLength As Integer, tableStartPos As Integer
        Dim optionByte1 As Byte, optionByte2 As Byte

        firstByte = afpFieldData(cmdPos)
        If firstByte = &HFE Then
            cmdLength = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 3), 0, False) 'e.g. 12 'the 3rd and 4th bytes of the BAP command (but this shouldn't happen)
            tableStartPos = cmdPos + 4
        Else
            cmdLength = afpFieldData(cmdPos + 1) 'i.e. the length of the command e.g. 5 (i.e. 0-56 3 bytes), (3rd byte is for option1 & option2)
            tableStartPos = cmdPos + 2
        End If
        iepEncodingType = afpFieldData(tableStartPos)

        optionByte1 = afpFieldData(tableStartPos + 1)
        ' Option byte 1 selects exactly one of two flags: 3 sets iepBottomToTop and 1 sets
        ' iepRIDIC_8pixelAlignment. Any other value leaves both False.
        iepBottomToTop = (optionByte1 = 3)
        iepRIDIC_8pixelAlignment = (optionByte1 = 1)

        ' Option byte 2 is read only when cmdLength + cmdPos exceeds tableStartPos. In the short
        ' form, a length of 3 reads it and a length of 2 does not, leaving optionByte2 at 0 so
        ' that iepReverseBitOrder is False.
        If cmdLength + cmdPos > tableStartPos Then
            optionByte2 = afpFieldData(tableStartPos + 2)
        End If
        iepReverseBitOrder = (optionByte2 <> 0)
    End Sub

    ''' <summary>
    ''' Returns -1 when UBound raises an error, for example on an array that was never dimensioned.
    ''' It returns the normal upper bound otherwise.
    ''' </summary>
    Private Function ArrayAFPres_GetUBound(ByRef afpResourceArray() As clsAFP.AFPResource) As Integer
        Dim ub As Integer

        ub = -1
        On Error Resume Next 'to trap empty arrays
        ub = UBound(afpResourceArray, 1)
        On Error GoTo 0
        ArrayAFPres_GetUBound = ub
    End Function

    ''' <summary>
    ''' Copies one named resource from an AFP file to an output file. A lookup by ASCII or EBCDIC
    ''' name supplies the file holding the resource and its start offset. Fields are then copied
    ''' from that offset until an end-resource field or the end of the file. Begin/end-resource
    ''' fields are written only when includeBRandER is True. It returns False if the resource is not
    ''' found or an error occurs.
    ''' </summary>
    Public Function AFPread_ExtractResource(ByVal afpFileName As String, ByVal afpResourceName As String, ByVal resNameIsASCII As Boolean, _
                    ByVal outputFileName As String, _
                    Optional ByVal ExternalResourcePaths As String = "", _
                    Optional ByVal openOutputFileNumber As Integer = -1, _
                    Optional ByVal includeBRandER As Boolean = False) As Boolean
        Dim fileSize As Long
        Dim fID As Integer, outputFileID As Integer, afpFilePos As Long, gotResource As Boolean, afpResourceIDCode As Integer
        Dim fileSizeOUT As Long
        Dim resLength As Integer, resStartPos As Long, resxxFileName As String, sourceRecord1Bytes() As Byte

        resxxFileName = ""
        resStartPos = 0
        If resNameIsASCII Then
            gotResource = AFPread_GetResourceInfo_ASCII(afpFileName, afpResourceName, resxxFileName, resStartPos, 0, ExternalResourcePaths)
        Else
            gotResource = AFPread_GetResourceInfo_EBCDIC(afpFileName, afpResourceName, resxxFileName, resStartPos, 0, ExternalResourcePaths)
        End If
        If gotResource = False Then
            AFPread_ExtractResource = False
            Exit Function
        End If
        ' Without a caller-supplied file number, the output is opened for output and closed, which
        ' empties it. It is then reopened in binary mode and closed again before returning. A file
        ' number passed in is left open for the caller.
        If openOutputFileNumber < 1 Then
            On Error GoTo getResourceExit
            Call FileNum_OpenOUTPUT(outputFileName, outputFileID)
            Call FileNum_Close(outputFileID)
            Call FileNum_OpenBINARY(outputFileName, outputFileID)
        Else
            outputFileID = openOutputFileNumber
        End If
        ' Writes start one past the output file's current size, so data is appended after anything
        ' already written to a supplied open file.
        fileSizeOUT = FileNum_GetFileSize(outputFileID) + 1

        afpFilePos = resStartPos
        Call FileNum_OpenBINARY_ReadOnly(resxxFileName, fID)
        fileSize = FileNum_GetFileSize(fID)
        On Error GoTo getResourceExit
        ' Each pass reads the header of the field at afpFilePos to get its identifier and length,
        ' copies those resLength bytes when required, and then moves afpFilePos past the field.
        Do While afpFilePos < fileSize
            Call AFPfile_ReadField("", afpFilePos, afpResourceIDCode, resLength, fID)
            Select Case afpResourceIDCode
                Case AFP_BR
                    If includeBRandER Then
                        ReDim sourceRecord1Bytes(0 To resLength - 1)
                        Call FileNum_Binary_GetBytes(fID, afpFilePos, -1, sourceRecord1Bytes)
                        Call FileNum_Binary_PutBytes(outputFileID, fileSizeOUT, sourceRecord1Bytes)
                        fileSizeOUT = fileSizeOUT + resLength
                    End If
                Case AFP_ER
                    If includeBRandER Then
                        ReDim sourceRecord1Bytes(0 To resLength - 1)
                        Call FileNum_Binary_GetBytes(fID, afpFilePos, -1, sourceRecord1Bytes)
                        Call FileNum_Binary_PutBytes(outputFileID, fileSizeOUT, sourceRecord1Bytes)
                        fileSizeOUT = fileSizeOUT + resLength
                    End If
                    ' An end-resource field ends the copy even when more data follows in the file.
                    ' Any later resources are therefore never included.
                    Exit Do
                Case Else
                    ReDim sourceRecord1Bytes(0 To resLength - 1)
                    Call FileNum_Binary_GetBytes(fID, afpFilePos, -1, sourceRecord1Bytes)
                    Call FileNum_Binary_PutBytes(outputFileID, fileSizeOUT, sourceRecord1Bytes)
                    fileSizeOUT = fileSizeOUT + resLength
            End Select
            ' The advance depends entirely on resLength from AFPfile_ReadField. Every field is
            ' skipped or copied by its full length, including begin-resource fields that are not
            ' written.
            afpFilePos = afpFilePos + resLength
        Loop
        Call FileNum_Close(fID)
        If openOutputFileNumber < 1 Then
            Call FileNum_Close(outputFileID)
        End If
        AFPread_ExtractResource = True
        Exit Function
' Any error after the handler is set lands here. The input file and any output file this function
' opened are closed, and the function reports failure.
getResourceExit:
        Call FileNum_Close(fID)
        If openOutputFileNumber < 1 Then
            Call FileNum_Close(outputFileID)
        End If
        AFPread_ExtractResource = False
    End Function
End Class
