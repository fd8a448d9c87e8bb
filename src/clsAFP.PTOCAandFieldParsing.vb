Option Strict Off
Option Explicit On
Partial Friend Class clsAFP


    Public Const AFP_NOP As Integer = &HD3EEEE
    Public Const GOCA_ORD_FLT As Integer = 197

    Public Function PTOCA_BuildCmdString_SetRotation(ByVal ilRotation As Integer) As String

        Dim cmdStr As String = ""

        Dim ilStr As String
        Dim blStr As String

        Dim ilOffset As Integer
        Dim blOffset As Integer

        ilOffset = ilRotation
        If ilOffset >= 360 Then ilOffset -= 360
        If ilOffset < 0 Then ilOffset += 360

        blOffset = ilOffset + 90
        If blOffset >= 360 Then blOffset -= 360

        'Build the real binary strings from the current rotation values...
        Dim k As String = Me.AFP_Dec2Bin(ilOffset, False)
        If Len(k) < 9 Then
            ilStr = New String("0"c, 9 - Len(k)) & k
        Else
            ilStr = Left(k, 9)
        End If

        k = Me.AFP_Dec2Bin(blOffset, False)
        If Len(k) < 9 Then
            blStr = New String("0"c, 9 - Len(k)) & k
        Else
            blStr = Right(k, 9)
        End If


        'Convert the binary string representation to 16-bit numbers...
        ilOffset = Me.AFP_Bin2Dec(ilStr & "0000000", False)
        blOffset = Me.AFP_Bin2Dec(blStr & "0000000", False)

        'And make an STO control sequence based on the required values...
        Dim afpData(3) As Byte

        'First add the IL...
        cmdStr &= Chr(6) & Chr(247)
        Me.AFP_4BytesFromLONG(ilOffset, 0, 0, afpData(0), afpData(1))
        cmdStr &= Chr(afpData(0)) & Chr(afpData(1))

        'Then add the BL...
        Me.AFP_4BytesFromLONG(blOffset, 0, 0, afpData(0), afpData(1))
        cmdStr &= Chr(afpData(0)) & Chr(afpData(1))

        Return cmdStr

    End Function

    Public Function PTOCA_BuildCmdString_Text(ByVal textString As String) As String

        Dim cmdStr As String = ""

        Dim pos As Integer
        Dim k As Integer

        'To avoid problems with large text, we need to divide text longer than
        'X'FD' into multiple TRN's...
        For pos = 1 To Len(textString) Step 253
            k = Len(textString)
            k -= pos - 1
            If k > 253 Then k = 253
            cmdStr &= Chr(k + 2) & Chr(219)
            cmdStr &= Mid(textString, pos, k)
        Next

        Return cmdStr

    End Function

    Public Function PTOCA_BuildCmdString_SetFontNum(ByVal fontNum As Byte) As String

        Dim cmdStr As String = ""

        cmdStr &= Chr(3) & Chr(241)
        cmdStr &= Chr(fontNum)

        Return cmdStr

    End Function

    Public Function PTOCA_BuildCmdString_SetUnderline(ByVal ULenabled As Boolean) As String

        Dim cmdStr As String = ""

        If ULenabled Then
            cmdStr &= Chr(3) & "w" & Chr(1)
        Else
            cmdStr &= Chr(3) & "w" & Chr(0)
        End If

        Return cmdStr

    End Function

    Public Function PTOCA_BuildCmdString_SetVarSpaceInc(ByVal varSpaceInc As Integer) As String

        Dim cmdStr As String = ""

        Dim afpData(3) As Byte

        Me.AFP_4BytesFromLONG(varSpaceInc, 0, 0, afpData(0), afpData(1))
        cmdStr &= Chr(4) & Chr(197) & Chr(afpData(0)) & Chr(afpData(1))

        Return cmdStr

    End Function

    Public Function PTOCA_BuildCmdString_SetBLpos(ByVal posBL As Integer) As String

        Dim cmdStr As String = ""

        Dim afpData(3) As Byte

        Me.AFP_4BytesFromLONG(posBL, 0, 0, afpData(0), afpData(1))
        cmdStr &= Chr(4) & Chr(211) & Chr(afpData(0)) & Chr(afpData(1))

        Return cmdStr

    End Function

    Public Function PTOCA_BuildCmdString_EscapeSequence() As String

        Dim cmdStr As String = ""

        cmdStr &= "+" & Chr(211)

        Return cmdStr

    End Function


    Public Sub PTOCA_GetAMBinfo_Bytes(ByRef afpFieldData() As Byte, ByVal ambCSpos As Integer, ByRef ambBaselinePos As Integer)

        'PREREQ: TRUE

        ambBaselinePos = Me.AFP_4BytesToLONG(0, 0, afpFieldData(ambCSpos + 2), afpFieldData(ambCSpos + 3), 16, False)

    End Sub


    Public Sub PTOCA_GetBSUinfo_Bytes(ByRef afpFieldData() As Byte, ByVal bsuCSpos As Integer, ByRef bsuLID As Integer)

        'PREREQ: TRUE

        bsuLID = Me.AFP_4BytesToLONG(0, 0, 0, afpFieldData(bsuCSpos + 2), 0, False)

    End Sub


    Public Sub PTOCA_GetESUinfo_Bytes(ByRef afpFieldData() As Byte, ByVal esuCSpos As Integer, ByRef esuLID As Integer)

        'PREREQ: TRUE

        esuLID = Me.AFP_4BytesToLONG(0, 0, 0, afpFieldData(esuCSpos + 2), 0, False)

    End Sub


    Public Sub PTOCA_GetAMIinfo_Bytes(ByRef afpFieldData() As Byte, ByVal amiCSpos As Integer, ByRef amiInlinePos As Integer)

        'PREREQ: TRUE

        amiInlinePos = Me.AFP_4BytesToLONG(0, 0, afpFieldData(amiCSpos + 2), afpFieldData(amiCSpos + 3), 16, False)

    End Sub


    Public Sub PTOCA_GetRMBinfo_Bytes(ByRef afpFieldData() As Byte, ByVal rmbCSpos As Integer, ByRef rmbBaselineMove As Integer)

        'PREREQ: TRUE

        rmbBaselineMove = Me.AFP_4BytesToLONG(0, 0, afpFieldData(rmbCSpos + 2), afpFieldData(rmbCSpos + 3), 16, False)

    End Sub


    Public Sub PTOCA_GetRMIinfo_Bytes(ByRef afpFieldData() As Byte, ByVal rmiCSpos As Integer, ByRef rmiInlineMove As Integer)

        'PREREQ: TRUE

        rmiInlineMove = Me.AFP_4BytesToLONG(0, 0, afpFieldData(rmiCSpos + 2), afpFieldData(rmiCSpos + 3), 16, False)

    End Sub


    Public Sub PTOCA_GetSTCinfo_Bytes(ByRef afpFieldData() As Byte, ByVal stcCSpos As Integer, ByRef stcRed As Integer, ByRef stcGreen As Integer, ByRef stcBlue As Integer, ByRef modcaColorName As String)

        'PREREQ: TRUE

        Dim colorCode As Integer

        colorCode = Me.AFP_4BytesToLONG(0, 0, afpFieldData(stcCSpos + 2), afpFieldData(stcCSpos + 3), 0, False)
        Me.AFP_ColorCode2ColorRGB(colorCode, stcRed, stcGreen, stcBlue)
        modcaColorName = Me.AFP_ColorCode2ColorName(colorCode)

    End Sub


    Public Sub PTOCA_GetTRNinfo_Bytes(ByRef afpFieldData() As Byte, ByVal trnCSpos As Integer, ByRef trnTextBytes() As Byte, ByRef trnTextLen As Integer)

        'PREREQ: TRUE

        'Extract the relevant info from the structured field as given in Table 31...
        Dim sfInfoLen As Integer = afpFieldData(trnCSpos)

        trnTextLen = sfInfoLen - 2

        If trnTextLen < 1 Then Exit Sub

        Dim textPos As Integer = trnCSpos + 2
        If textPos + trnTextLen > afpFieldData.Length Then trnTextLen = afpFieldData.Length - textPos
        If trnTextLen < 1 Then Exit Sub
        ReDim trnTextBytes(trnTextLen - 1)
        Array.Copy(afpFieldData, trnCSpos + 2, trnTextBytes, 0, trnTextLen)

    End Sub


    Public Sub PTOCA_GetRPSinfo_Bytes(ByRef afpFieldData() As Byte, ByVal rpsCSpos As Integer, ByRef rpsTextBytes() As Byte, ByRef rpsTextLength As Integer, ByRef rpsRepeatLen As Integer)

        'PREREQ: TRUE

        ' Return the data as given in Table 31...

        'First get the total length of the data field...
        Dim sfInfoLen As Integer = afpFieldData(rpsCSpos)

        rpsRepeatLen = Me.AFP_4BytesToLONG(0, 0, afpFieldData(rpsCSpos + 2), afpFieldData(rpsCSpos + 3), 0, False)

        Dim textAvail As Integer = afpFieldData.Length - (rpsCSpos + 4)

        rpsTextLength = sfInfoLen - 4
        If rpsTextLength > textAvail Then rpsTextLength = textAvail
        If rpsTextLength < 0 Then rpsTextLength = 0
        ReDim rpsTextBytes(rpsTextLength - 1)
        If rpsTextLength > 0 Then Array.Copy(afpFieldData, rpsCSpos + 4, rpsTextBytes, 0, rpsTextLength)

    End Sub


    Public Sub PTOCA_GetSIMinfo_Bytes(ByRef afpFieldData() As Byte, ByVal simCSpos As Integer, ByRef simInlineMargin As Integer)

        'PREREQ: TRUE

        simInlineMargin = Me.AFP_4BytesToLONG(0, 0, afpFieldData(simCSpos + 2), afpFieldData(simCSpos + 3), 16, False)

    End Sub


    Public Sub PTOCA_GetSVIinfo_Bytes(ByRef afpFieldData() As Byte, ByVal sviCSpos As Integer, ByRef sviSpaceInc As Integer)

        'PREREQ: TRUE

        sviSpaceInc = Me.AFP_4BytesToLONG(0, 0, afpFieldData(sviCSpos + 2), afpFieldData(sviCSpos + 3), 0, False)

    End Sub


    Public Sub PTOCA_GetTBMinfo_Bytes(ByRef afpFieldData() As Byte, ByVal tbmCSpos As Integer, ByRef tbmBLmove As Integer, ByRef tbmReset As Boolean)

        'PREREQ: TRUE

        tbmReset = False
        tbmBLmove = 0

        ' Return the data as given in Table 157...
        Dim byteLength As Integer = afpFieldData(tbmCSpos)
        Dim tbmType As Integer = afpFieldData(tbmCSpos + 2)
        If byteLength > 4 Then tbmBLmove = Me.AFP_4BytesToLONG(0, 0, afpFieldData(tbmCSpos + 3), afpFieldData(tbmCSpos + 4), 0, False)

        Select Case tbmType

            Case 0  ' set BL offset to last bitmap
                tbmBLmove = 0

            Case 1  ' Reset BL
                tbmReset = True

            Case 2  ' positive BL move from last bitmap
                '(value already filled in by Me.AFP_4BytesToLONG)

            Case 3  ' negative BL move from last bitmap
                tbmBLmove *= -1

        End Select

    End Sub


    Public Sub PTOCA_GetUSCinfo_Bytes(ByRef afpFieldData() As Byte, ByVal uscCSpos As Integer, ByRef uscEnabled As Boolean, ByRef uscBypassRMI As Boolean, ByRef uscBypassAMI As Boolean, ByRef uscBypassSpace As Boolean)

        'PREREQ: TRUE

        'Prepare the return values...

        uscEnabled = Me.AFP_GetBITfromBYTEasBOOL(afpFieldData(uscCSpos + 2), 0)
        uscBypassSpace = Me.AFP_GetBITfromBYTEasBOOL(afpFieldData(uscCSpos + 2), 1)
        uscBypassAMI = Me.AFP_GetBITfromBYTEasBOOL(afpFieldData(uscCSpos + 2), 2)
        uscBypassRMI = Me.AFP_GetBITfromBYTEasBOOL(afpFieldData(uscCSpos + 2), 3)

        If uscEnabled Then

            'Bypass info is NOT valid...
            uscBypassSpace = False
            uscBypassAMI = False
            uscBypassRMI = False

        End If

        uscEnabled = uscBypassSpace Or uscBypassAMI Or uscBypassRMI Or uscEnabled

    End Sub


    Public Sub PTOCA_GetOVSinfo_Bytes(ByRef afpFieldData() As Byte, ByVal ovsCSpos As Integer, ByRef ovsCharVal As Integer, ByRef ovsEnabled As Boolean, ByRef ovsBypassRMI As Boolean, ByRef ovsBypassAMI As Boolean, ByRef ovsBypassSpace As Boolean)

        'PREREQ: TRUE

        'Extract the relevant info from the structured field...
        'Value actual character code to return...


        ovsEnabled = Me.AFP_GetBITfromBYTEasBOOL(afpFieldData(ovsCSpos + 2), 0)
        ovsBypassSpace = Me.AFP_GetBITfromBYTEasBOOL(afpFieldData(ovsCSpos + 2), 1)
        ovsBypassAMI = Me.AFP_GetBITfromBYTEasBOOL(afpFieldData(ovsCSpos + 2), 2)
        ovsBypassRMI = Me.AFP_GetBITfromBYTEasBOOL(afpFieldData(ovsCSpos + 2), 3)

        If ovsEnabled Then

            'Bypass info is NOT valid...
            ovsBypassSpace = False
            ovsBypassAMI = False
            ovsBypassRMI = False

        End If

        ovsEnabled = ovsBypassSpace Or ovsBypassAMI Or _
                                       ovsBypassRMI Or ovsEnabled

        'Return the complix value...
        ovsCharVal = Me.AFP_4BytesToLONG(0, 0, afpFieldData(ovsCSpos + 3), afpFieldData(ovsCSpos + 4), 0, False)

    End Sub


    Public Sub PTOCA_GetSTOinfo_Bytes(ByRef afpFieldData() As Byte, ByVal stoCSpos As Integer, ByRef stoILorient As Integer, ByRef stoBLorient As Integer)

        'PREREQ: TRUE

        'ABOUT UNITS:  Since BL are measured along BL, the orientation specifies the direction in which BL
        '              increase, with 0 being off towards the left of the current line. Similarly, IL
        '              orientations are measured along IL and specifies the direction in which IL increase,
        '              with 0 being off towards the top of the current line...

        'Return the complix values...

        stoILorient = Me.AFP_4BytesToLONG(0, 0, afpFieldData(stoCSpos + 2), afpFieldData(stoCSpos + 3), 0, False) \ &H80&

        stoBLorient = Me.AFP_4BytesToLONG(0, 0, afpFieldData(stoCSpos + 4), afpFieldData(stoCSpos + 5), 0, False) \ &H80&

    End Sub


    Public Sub PTOCA_GetSIAinfo_Bytes(ByRef afpFieldData() As Byte, ByVal siaCSpos As Integer, ByRef siaCharAdjustment As Integer)

        'PREREQ: TRUE

        Dim sia As Integer

        'Return the complix value...
        sia = Me.AFP_4BytesToLONG(0, 0, afpFieldData(siaCSpos + 2), afpFieldData(siaCSpos + 3), 0, False)
        If afpFieldData(siaCSpos + 4) = 1 Then sia = sia * -1

        siaCharAdjustment = sia

    End Sub


    Private Sub MODCAdate_GetMonthLengthArray(ByVal yearVal As Integer, ByRef byteMonthLengthArray() As Byte)

        ReDim byteMonthLengthArray(11)
        Dim leapYear As Boolean = MODCAdate_IsLeapYear(yearVal)

        byteMonthLengthArray(0) = 31
        If leapYear Then
            byteMonthLengthArray(1) = 29
        Else
            byteMonthLengthArray(1) = 28
        End If
        byteMonthLengthArray(2) = 31
        byteMonthLengthArray(3) = 30
        byteMonthLengthArray(4) = 31
        byteMonthLengthArray(5) = 30
        byteMonthLengthArray(6) = 31
        byteMonthLengthArray(7) = 31
        byteMonthLengthArray(8) = 30
        byteMonthLengthArray(9) = 31
        byteMonthLengthArray(10) = 30
        byteMonthLengthArray(11) = 31

    End Sub

    Private Function MODCAdate_IsLeapYear(ByVal yearVal As Integer) As Boolean

        Dim leapYear As Boolean = False

        If yearVal Mod 4 = 0 Then leapYear = True
        If yearVal Mod 100 = 0 Then leapYear = False
        If yearVal Mod 400 = 0 Then leapYear = True
        If yearVal Mod 4000 = 0 Then leapYear = False

        Return leapYear

    End Function

    Public Sub AFPfield_ReadIOCAcommand_Bytes(ByRef afpFieldData() As Byte, _
                                              ByVal afpIOCAcommandPos As Integer, _
                                              ByRef afpIOCAcommandType As Integer, _
                                              ByRef afpIOCAcommandLength As Integer)

        'Return the length / type of the current IOCA command found at the
        'given position in the given buffer...

        'IOCA commands are just like any other triplets, however with a slight
        'twist...
        'If the length byte of the command was x'FE', then it's assumed that
        'the next two bytes define the ID on the COMMAND (different from the
        'field type!) while the next four (two x 2) in fact reflects the length
        'of the COMMAND...

        Dim k As Integer
        Dim l As Integer
        Dim p As Integer

        Dim b As Byte
        Dim b2 As Byte

        p = afpIOCAcommandPos

        b = afpFieldData(p)

        If b = 0 Then

            afpIOCAcommandType = 0
            afpIOCAcommandLength = 1

        Else

            If b = &HFE Then
                b = afpFieldData(p + 0)
                b2 = afpFieldData(p + 1)
                l = Me.AFP_4BytesToLONG(0, 0, b, b2, 0, False)
                l = b2
                b = afpFieldData(p + 2)
                b2 = afpFieldData(p + 3)
                k = Me.AFP_4BytesToLONG(0, 0, b, b2, 0, False)
                k += 4
            Else
                l = afpFieldData(p + 0)
                k = afpFieldData(p + 1)
                k += 2
            End If

            afpIOCAcommandType = l
            afpIOCAcommandLength = k

        End If

    End Sub


    Public Sub AFPfield_ReadGOCAorder_Bytes(ByRef afpFieldData() As Byte, _
                                            ByVal afpGOCAcommandPos As Integer, _
                                            ByRef afpGOCAcommandType As Integer, _
                                            ByRef afpGOCAcommandLength As Integer)

        'Return the length / type of the current GOCA ORDER found at the
        'given position in the given buffer...

        'Some orders has special way of detemining length, just like commands...


        afpGOCAcommandType = afpFieldData(afpGOCAcommandPos)

        Dim sfType As Integer = &H2&

        Select Case afpGOCAcommandType

            Case &H0 : sfType = 1
            Case &H70 : sfType = 3
            Case &H1 : sfType = 3
            Case &H4 : sfType = 3
            Case &H11 : sfType = 3
            Case &H21 : sfType = 3
            Case &H22 : sfType = 3
            Case &H25 : sfType = 3
            Case &H26 : sfType = 3
            Case &H33 : sfType = 3
            Case &H34 : sfType = 3
            Case &H35 : sfType = 3
            Case &H37 : sfType = 3
            Case &H60 : sfType = 3
            Case &H80 : sfType = 3
            Case &H81 : sfType = 3
            Case &H82 : sfType = 3
            Case &H83 : sfType = 3
            Case &H85 : sfType = 3
            Case &H91 : sfType = 3
            Case &H92 : sfType = 3
            Case &H93 : sfType = 3
            Case &HA1 : sfType = 3
            Case &HA3 : sfType = 3
            Case &HB2 : sfType = 3
            Case &HC0 : sfType = 3
            Case &HC1 : sfType = 3
            Case &HC2 : sfType = 3
            Case &HC3 : sfType = 3
            Case &HC5 : sfType = 3
            Case &HC7 : sfType = 3
            Case &HD1 : sfType = 3
            Case &HE1 : sfType = 3
            Case &HE3 : sfType = 3

        End Select

        If sfType = 1 Then afpGOCAcommandLength = 1 '(Single byte command...)
        If sfType = 2 Then afpGOCAcommandLength = 2 '(Two bytes command...)
        If sfType = 3 Then afpGOCAcommandLength = afpFieldData(afpGOCAcommandPos + 1) + 2

    End Sub


    Public Sub AFPfield_ReadControlSequence_Bytes(ByRef afpFieldData() As Byte, _
                                                  ByVal afpFieldCSpos As Integer, _
                                                  ByRef afpCSfuncType As Integer, _
                                                  ByRef afpCSLength As Integer)

        'Given the start position of a PTOCA control sequence, this routine
        'will return its info.

        Dim cID As Integer

        If afpFieldData(afpFieldCSpos) = PTOCA_CS_ESC Then
            'Escape sequence...
            cID = afpFieldData(afpFieldCSpos + 1)
            If cID = 211 Then 'x'D3'
                'Handle OS/2 bug...
                afpCSLength = 2
                afpCSfuncType = PTOCA_CS_ESC
                Exit Sub
            End If
        End If

        ' Get the control sequence length and type.
        Dim ctrlSeqLen As Integer
        Dim ctrlSeqFuncType As Integer

        If afpFieldCSpos + 1 >= afpFieldData.Length - 1 Then
            ctrlSeqLen = 1
            ctrlSeqFuncType = 0
        Else
            ctrlSeqLen = afpFieldData(afpFieldCSpos)
            ctrlSeqFuncType = afpFieldData(afpFieldCSpos + 1)
            If (ctrlSeqFuncType And 1) = 1 Then ctrlSeqFuncType -= 1

        End If

        afpCSLength = ctrlSeqLen
        afpCSfuncType = ctrlSeqFuncType

    End Sub


    Public Sub AFPfield_ReadTriplet_Bytes(ByRef afpFieldData() As Byte, ByVal afpFieldTripletPos As Integer, ByRef afpTripletType As Integer, ByRef afpTripletLength As Integer)

        'Given the start position of a triplet, this routine will return
        'some of the elements that describes it:

        'First get the total length of the data field...
        Dim sfInfoLen As Integer = afpFieldData(afpFieldTripletPos)

        afpTripletLength = sfInfoLen
        afpTripletType = afpFieldData(afpFieldTripletPos + 1)

    End Sub


    Public Sub AFPfield_ReadESP_Bytes(ByRef afpFieldData() As Byte, ByVal afpFieldLength As Integer, ByRef introExtensionBytes As Integer, ByRef fieldSegmented As Boolean, ByRef fieldPaddingBytes As Integer, ByRef fieldHasX5A As Boolean)

        'Read the info from the field introducer.
        'This info is also returned... 

        'ESP use SF flags as given below...

        introExtensionBytes = 0
        fieldPaddingBytes = 0

        Dim sfInfo As String
        Dim ceFlag As Boolean
        Dim pFlag As Boolean
        Dim sfStartPos As Integer

        If afpFieldData(3) = 211 Then   'x'D3'
            sfStartPos = 9
            fieldHasX5A = True
        Else
            sfStartPos = 8
            fieldHasX5A = False
        End If

        sfInfo = Me.AFP_Dec2Bin(afpFieldData(sfStartPos - 3), False)

        ceFlag = False
        pFlag = False

        If Mid(sfInfo, 1, 1) = "1" Then ceFlag = True
        fieldSegmented = (Mid(sfInfo, 3, 1) = "1")
        If Mid(sfInfo, 5, 1) = "1" Then pFlag = True

        'If CE-flag is set, the first byte after the id byte holds the CE length...
        If ceFlag Then introExtensionBytes = afpFieldData(sfStartPos)

        'If P-flag is set, skip the defined number of padding bytes at the end
        'of the field...
        If pFlag Then

            Dim padByte As Byte
            padByte = afpFieldData(afpFieldLength - 1)

            If padByte = 0 Then

                'Ok, must read length from last two bytes...
                Dim b1 As Byte
                Dim b2 As Byte

                b2 = afpFieldData(afpFieldLength - 2)
                b1 = afpFieldData(afpFieldLength - 3)

                fieldPaddingBytes = Me.AFP_4BytesToLONG(0, 0, b1, b2, 0, False)

            Else

                'Padding defined with just a single byte...
                fieldPaddingBytes = padByte

            End If

        End If

    End Sub


    Public Function AFPfile_AddQESPnops(ByVal afpFileName As String, ByVal qespPkgNum As Integer, ByVal qespPostageCode As Integer, Optional ByVal afpIsDuplex As Boolean = False, Optional ByVal newAFPfileName As String = "", Optional ByVal newPageDPI As Integer = 0) As Boolean

        'Add the required QESP command data ahead of the END PAGE command.
        'If page size should change, this method will also update the PGD
        'for all pages so that they reflect the new page size...

        Dim outAFPfileName As String

        If Len(newAFPfileName) = 0 Then
            outAFPfileName = My.Application.Info.DirectoryPath
            If Right(outAFPfileName, 1) <> "\" Then outAFPfileName = outAFPfileName & "\"
            outAFPfileName = outAFPfileName & "TempQESP.afp"
        Else
            outAFPfileName = newAFPfileName
        End If

        Dim afpData() As Byte
        Dim afpFieldLen As Integer
        Dim afpFieldType As Integer

        Dim iAFPfileNum As Integer
        Call modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFileName, iAFPfileNum)
        Dim fSize As Long = modFileAPI.FileNum_GetFileSize(iAFPfileNum)

        Dim iOUTPUTAFPfileNum As Integer
        Call modFileAPI.FileNum_OpenOUTPUT(outAFPfileName, iOUTPUTAFPfileNum)
        Call modFileAPI.FileNum_Close(iOUTPUTAFPfileNum)
        Call modFileAPI.FileNum_OpenBINARY(outAFPfileName, iOUTPUTAFPfileNum)

        Dim afpPGD As String
        Dim afpPTD As String
        Dim qespNOP As String

        Dim afpNOP As String
        Dim varPageNum As Integer = 0
        Dim scanPos As Long = 1

        afpPGD = Me.AFP_BuildPGDstring(2550, 3300, newPageDPI, newPageDPI)
        afpPTD = Me.AFP_BuildPTDstring(2550, 3300, newPageDPI, newPageDPI)

        Try
        Do While scanPos < fSize

            'Read current field...
            Me.AFPfile_ReadField(afpFileName, scanPos, afpFieldType, afpFieldLen, iAFPfileNum)

            ReDim afpData(afpFieldLen - 1)
            Call modFileAPI.FileNum_Binary_GetBytes(iAFPfileNum, scanPos, -1, afpData)

            Select Case afpFieldType

                Case AFP_PGD

                    If newPageDPI <> 0 Then
                        Call modFileAPI.FileNum_Binary_PutString(iOUTPUTAFPfileNum, -1, afpPGD)
                    Else
                        Call modFileAPI.FileNum_Binary_PutBytes(iOUTPUTAFPfileNum, -1, afpData)
                    End If

                Case AFP_PTD

                    If newPageDPI <> 0 Then
                        Call modFileAPI.FileNum_Binary_PutString(iOUTPUTAFPfileNum, -1, afpPTD)
                    Else
                        Call modFileAPI.FileNum_Binary_PutBytes(iOUTPUTAFPfileNum, -1, afpData)
                    End If

                Case AFP_EPG

                    'The page gets its NOP right ahead of the EPG...
                    If (afpIsDuplex And (varPageNum Mod 2) = 0) Or (Not afpIsDuplex) Then

                        qespNOP = Me.QESP_BuildString(qespPkgNum, varPageNum + 1, qespPostageCode, 0, 0)
                        afpNOP = Me.AFP_BuildNOPstring(qespNOP, False)

                        Call modFileAPI.FileNum_Binary_PutString(iOUTPUTAFPfileNum, -1, afpNOP)

                    End If

                    varPageNum += 1

                    Call modFileAPI.FileNum_Binary_PutBytes(iOUTPUTAFPfileNum, -1, afpData)

                Case Else

                    Call modFileAPI.FileNum_Binary_PutBytes(iOUTPUTAFPfileNum, -1, afpData)

            End Select

            scanPos += afpFieldLen

        Loop

        Finally
            Call modFileAPI.FileNum_Close(iAFPfileNum)
            Call modFileAPI.FileNum_Close(iOUTPUTAFPfileNum)
        End Try

        'When no new file name was given, the temporary version is copied
        'onto the original afp-file...
        If Len(newAFPfileName) = 0 Then
            Kill(afpFileName)
            Application.DoEvents()
            FileCopy(outAFPfileName, afpFileName)
            Kill(outAFPfileName)
        End If

        Return True

    End Function


    Public Function AFPfile_GetFileProps(ByVal afpFileName As String, ByRef afpFileModDate As String, ByRef afpFileModTime As String, ByRef afpFileAttribs As String) As Boolean

        If Not AFPfile_FileExists(afpFileName) Then
            afpFileModDate = ""
            afpFileModTime = ""
            afpFileAttribs = ""
            Return False
        End If

        Dim k As Integer
        Dim attribVal As Integer

        Dim t As String = FileDateTime(afpFileName)
        Dim mDate As String
        Dim mTime As String

        k = InStr(t, " ")
        If k > 0 Then
            mDate = Left(t, k - 1)
            mTime = Mid(t, k + 1)
        Else
            mDate = t
            mTime = ""
        End If

        attribVal = GetAttr(afpFileName)
        t = ""
        If (attribVal And vbArchive) = vbArchive Then t &= "A"
        If (attribVal And vbReadOnly) = vbReadOnly Then t &= "R"
        If (attribVal And vbSystem) = vbSystem Then t &= "S"
        If (attribVal And vbHidden) = vbHidden Then t &= "H"
        If (attribVal And vbDirectory) = vbDirectory Then t &= "D"

        afpFileModDate = mDate
        afpFileModTime = mTime
        afpFileAttribs = t

        Return True

    End Function


    Public Function AFPfile_GetInitialComments(ByVal afpFileName As String, ByRef retComments As String) As Boolean

        Dim iAFPfileNum As Integer

        Dim afpFieldLen As Integer
        Dim afpFieldType As Integer

        Dim scanPos As Long = 1
        Dim fSize As Long
        Dim afpNOPbytes() As Byte
        Dim afpNOPinfo As String

        retComments = ""

        On Error GoTo Err_Renamed

        Call modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFileName, iAFPfileNum)

        fSize = modFileAPI.FileNum_GetFileSize(iAFPfileNum)

        On Error GoTo 0

        afpNOPinfo = ""

        Dim scanCnt As Integer = 0

        Do While scanPos < fSize

            Call Me.AFPfile_ReadField(afpFileName, scanPos, afpFieldType, afpFieldLen, iAFPfileNum)

            If afpFieldType = AFP_NOP Then

                ReDim afpNOPbytes(afpFieldLen - 1)
                Call modFileAPI.FileNum_Binary_GetBytes(iAFPfileNum, scanPos, -1, afpNOPbytes)

                Me.AFP_GetNOPinfo_Bytes(afpNOPbytes, afpFieldLen, afpNOPinfo)

                afpNOPinfo = Trim(afpNOPinfo)
                If Len(afpNOPinfo) > 0 Then retComments = retComments & afpNOPinfo & vbNewLine

            Else

                If scanCnt > 10 Then Exit Do

            End If

            scanCnt += 1

            scanPos += afpFieldLen

        Loop

        Call modFileAPI.FileNum_Close(iAFPfileNum)

        Return True

Err_Renamed:

        Call modFileAPI.FileNum_Close(iAFPfileNum)
        Return False

    End Function


    Public Function AFPfile_IsCharSet(ByVal afpFileName As String) As Boolean

        'Read the first field in the file and test if it's a CPD (other info not in used)...

        Dim resourceType As Integer
        Dim resName As String = ""
        Dim resIsCount As Boolean = False

        Me.AFPfile_GetResourceFileInfo(afpFileName, resourceType, resName, resIsCount)

        Return resourceType = &H40&

    End Function


    Public Function AFPfile_IsCodedFont(ByVal afpFileName As String) As Boolean

        'Read the first field in the file and test if it's a CFD (other info not in used)...

        Dim resourceType As Integer
        Dim resName As String = ""
        Dim resIsCount As Boolean = False

        Me.AFPfile_GetResourceFileInfo(afpFileName, resourceType, resName, resIsCount)

        Return resourceType = MODCA_OT_CF

    End Function

End Class
