Partial Friend Class clsAFP

    ''' <summary>
    ''' Structured field identifiers, compared with the afpStructID values that AFPfile_ReadField
    ''' returns. AFP_BCF, AFP_ECF and AFP_CFI drive the coded font search in
    ''' AFPread_GetCodedFontInfo. AFP_BFN and AFP_BCP are among the cases that
    ''' AFPfile_GetResourceFileInfo recognises.
    ''' </summary>
    Public Const AFP_BCF As Integer = &HD3A88A
    Public Const AFP_ECF As Integer = &HD3A98A
    Public Const AFP_CFI As Integer = &HD38C8A
    Public Const AFP_BFN As Integer = &HD3A889
    Public Const AFP_BCP As Integer = &HD3A887

#Region "Reading"

    ''' <summary>
    ''' Each triplet reader takes the whole field buffer and the index where the triplet starts. The
    ''' text readers below treat the byte at that index as the triplet length. This reader turns the
    ''' four bytes at +2 to +5 into objOffset. No bounds check is made, so a triplet cut short by
    ''' the buffer end raises an index error.
    ''' </summary>
    Private Sub AFPtrip_GetOBOinfo_Bytes(ByRef afpFieldData() As Byte, ByVal oboTripletPos As Integer, ByRef objOffset As Long)
        objOffset = AFP_4BytesToLONG(afpFieldData(oboTripletPos + 2), afpFieldData(oboTripletPos + 3), afpFieldData(oboTripletPos + 4), afpFieldData(oboTripletPos + 5), 0, False)

    End Sub

    ''' <summary>
    ''' Same layout as the OBO reader: the four bytes at +2 to +5 become objOffset.
    ''' </summary>
    Private Sub AFPtrip_GetOOFinfo_Bytes(ByRef afpFieldData() As Byte, ByVal oofTripletPos As Integer, ByRef objOffset As Long)
        objOffset = AFP_4BytesToLONG(afpFieldData(oofTripletPos + 2), afpFieldData(oofTripletPos + 3), afpFieldData(oofTripletPos + 4), afpFieldData(oofTripletPos + 5), 0, False)

    End Sub

    Private Sub AFPtrip_GetOCLinfo_Bytes(ByRef afpFieldData() As Byte, ByVal oclTripletPos As Integer, ByRef objID As String)
        Dim i As Integer

        ' The ID is always 16 characters starting at +8, whatever the triplet's length byte says.
        i = 16 ' fixed size field
        objID = ArrayB_GetString(afpFieldData, oclTripletPos + 8, i)

    End Sub

    Private Sub AFPtrip_GetOBEinfo_Bytes(ByRef afpFieldData() As Byte, ByVal obeTripletPos As Integer, ByRef objByteExtent As Integer)
        ' The four bytes at +2 to +5 are combined and stored in an Integer.
        objByteExtent = AFP_4BytesToLONG(afpFieldData(obeTripletPos + 2), afpFieldData(obeTripletPos + 3), afpFieldData(obeTripletPos + 4), afpFieldData(obeTripletPos + 5), 0, False)

    End Sub

    ''' <summary>
    ''' Used to get size of unplaced object
    ''' </summary>
    Private Sub AFPtrip_GetOASinfo_Bytes(ByRef afpFieldData() As Byte, ByVal oasTripletPos As Integer, ByRef oasWidth As Integer, ByRef oasHeight As Integer)
        ' Width uses the three bytes at +3 to +5 and height the three at +6 to +8, with 0 passed
        ' as the first byte to the four-byte helper. The byte at +2 is not read.
        oasWidth = AFP_4BytesToLONG(0, afpFieldData(oasTripletPos + 3), afpFieldData(oasTripletPos + 4), afpFieldData(oasTripletPos + 5), 0, False)
        oasHeight = AFP_4BytesToLONG(0, afpFieldData(oasTripletPos + 6), afpFieldData(oasTripletPos + 7), afpFieldData(oasTripletPos + 8), 0, False)

    End Sub

    Private Sub AFPtrip_GetCHRinfo_Bytes(ByRef afpFieldData() As Byte, ByVal chrTripletPos As Integer, ByRef chrRotation As Integer)
        ' Only the single byte at +3 is used. Example: a stored 45 gives chrRotation 90 after the
        ' doubling below.
        chrRotation = afpFieldData(chrTripletPos + 3)
        chrRotation = chrRotation * 2   ' value stored as +xx.xx/180
    End Sub

    Private Sub AFPtrip_GetFQNinfo_Bytes(ByRef afpFieldData() As Byte, ByVal fqnTripletPos As Integer, ByRef fqnName As String, ByRef fqnUsage As Integer, Optional ByRef fqnFormat As Integer = 0)
        Dim a As Integer
        Dim i As Integer

        ' Usage is at +2, format at +3 and the name starts at +4. Bytes become characters one by
        ' one through Chr with no code page translation, so the name keeps the byte values it had
        ' in the field.
        fqnUsage = afpFieldData(fqnTripletPos + 2)
        fqnFormat = afpFieldData(fqnTripletPos + 3)
        ' The name length is the triplet length byte minus the 4 header bytes, clamped to what the
        ' buffer holds. Example: a length byte of 12 gives 8 characters from +4 to +11. A length
        ' byte below 4 gives a negative request, which becomes 0 and an empty name.
        a = AFPtrip_DataLength(afpFieldData, fqnTripletPos + 4, CInt(afpFieldData(fqnTripletPos)) - 4)
        fqnName = Space(a)
        For i = 1 To a ' a = true length of outline coded font name starting in position fqnTripletPos + 4
            ' i starts at 1, so fqnTripletPos + 3 + i reads +4 on the first pass.
            Mid(fqnName, i, 1) = Chr(afpFieldData(fqnTripletPos + 3 + i))
        Next

    End Sub

    ''' <summary>
    ''' Clamps declaredLength so a read starting at dataStart cannot pass the buffer end, and never
    ''' returns below zero. Example: a 20-byte buffer, dataStart 16 and declared 8 give 4. A
    ''' dataStart past the end makes available negative, and the result is 0.
    ''' </summary>
    Private Function AFPtrip_DataLength(ByRef afpFieldData() As Byte, ByVal dataStart As Integer, ByVal declaredLength As Integer) As Integer
        Dim available As Integer = afpFieldData.Length - dataStart

        If declaredLength > available Then declaredLength = available
        If declaredLength < 0 Then declaredLength = 0
        Return declaredLength

    End Function

    Private Sub ArrayB_FromString(ByVal inpString As String, ByRef retArrayB() As Byte)
        Dim j As Integer
        Dim i As Integer

        ' Each character becomes one byte through Asc, so the string is treated as a carrier of
        ' raw byte values.
        j = Len(inpString)
        If j = 0 Then
            ' An empty string still yields a one-element array holding 0, so callers always get at
            ' least one byte.
            ReDim retArrayB(0)
        Else
            ReDim retArrayB(0 To j - 1)
            For i = 0 To j - 1
                retArrayB(i) = Asc(Mid(inpString, i + 1, 1))
            Next
        End If

    End Sub

    Private Function AFP_StrEncoding_ConvertStrToUnicode(ByVal inpString As String) As String
        Dim u16inp() As Byte
        Dim u16buf() As Byte
        Dim brp As String
        Dim le As Integer

        ' convert incoming UTF16 (BigEndian 2byteUnicode) string to ANSI string
        le = Len(inpString)
        ReDim u16inp(0)
        Call ArrayB_FromString(inpString, u16inp)
        ReDim u16buf(0 To le - 1)
        u16buf = System.Text.Encoding.Convert(System.Text.Encoding.BigEndianUnicode, System.Text.Encoding.Default, u16inp)
        ' The count passed is the input length, not the converted buffer's length.
        brp = ArrayB_GetString(u16buf, 0, le)
        AFP_StrEncoding_ConvertStrToUnicode = brp

    End Function

    ''' <summary>
    ''' Converts a string to Unicode using the encoding given by its name
    ''' </summary>
    ''' <param name="SourceData">String data from a color-mapping array or Attribute Value</param>
    ''' <param name="CharSet">String representing the character set to be used to convert String to Unicode</param>
    ''' <returns>decoded string</returns>
    Private Function AFP_StrEncoding_EncodeString_ByCharSetName(ByRef SourceData As String, ByRef CharSet As String) As String
        Dim qq() As Byte
        Dim aa As System.Text.Encoding
        Dim bb As System.Text.Encoding
        Dim dd As Byte()
        Dim r As String

        ' convert StringData (ie. AttributeValue) to 'qq'
        ReDim qq(0)
        ' SourceData's characters are turned into bytes one per character, so the string must hold
        ' raw byte values for the named encoding to decode correctly.
        Call ArrayB_FromString(SourceData, qq)

        ' GetEncoding raises ArgumentException for a name the runtime does not recognise. There is
        ' no handler here, so the error reaches the caller.
        aa = System.Text.Encoding.GetEncoding(CharSet)
        bb = System.Text.Encoding.Unicode

        ReDim dd(0)
        ' Convert decodes qq with the source encoding and re-encodes it as little-endian UTF-16,
        ' which bb.GetString turns into a .NET string.
        dd = System.Text.Encoding.Convert(aa, bb, qq)
        r = ""
        r = bb.GetString(dd)

        AFP_StrEncoding_EncodeString_ByCharSetName = r

    End Function

    Private Function AFP_StrEncoding_EncodeString_ByCodePage(ByRef SourceData As String, ByRef codePageInt As Integer) As String
        Dim qq() As Byte
        Dim aa As System.Text.Encoding
        Dim bb As System.Text.Encoding
        Dim dd As Byte()
        Dim r As String

        ' convert StringData (ie. AttributeValue) to 'qq'
        ReDim qq(0)
        Call ArrayB_FromString(SourceData, qq)
        ' Same steps as the name-based version, but the source encoding is chosen by code page
        ' number. An unsupported number raises an error from GetEncoding.
        aa = System.Text.Encoding.GetEncoding(codePageInt)
        bb = System.Text.Encoding.Unicode
        ReDim dd(0)
        dd = System.Text.Encoding.Convert(aa, bb, qq)
        r = ""
        r = bb.GetString(dd)
        AFP_StrEncoding_EncodeString_ByCodePage = r

    End Function

    ''' <summary>
    ''' Converts a string to Unicode using a Code Character Set ID instead of a character set name
    ''' </summary>
    Private Function AFP_StrEncoding_EncodeString_ByCCSID(ByRef SourceData As String, inpCCSID As Integer) As String
        Dim qq() As Byte
        Dim aa As System.Text.Encoding
        Dim bb As System.Text.Encoding
        Dim dd As Byte()
        Dim r As String
        Dim codePageToDecodeWith As Integer

        ' convert StringData (ie. AttributeValue) to 'qq'
        ReDim qq(0)
        Call ArrayB_FromString(SourceData, qq)
        ' Any CCSID other than 0, 1200 or 500 is decoded with the system default code page.
        ' Example: 37 is not decoded as code page 37 but with Encoding.Default.
        aa = System.Text.Encoding.Default
        codePageToDecodeWith = inpCCSID
        ' special cases
        Select Case codePageToDecodeWith
            ' 0 and 1200 are both decoded as big-endian UTF-16.
            Case 1200, 0
                aa = System.Text.Encoding.BigEndianUnicode
            Case 500
                aa = System.Text.Encoding.GetEncoding(500)
                ' For 500 the conversion below is skipped entirely and the input is returned as it
                ' came in.
                Return SourceData ' returned unchanged
        End Select
        bb = System.Text.Encoding.Unicode
        ReDim dd(0)
        dd = System.Text.Encoding.Convert(aa, bb, qq)
        r = ""
        r = bb.GetString(dd)
        AFP_StrEncoding_EncodeString_ByCCSID = r

    End Function

    Private Sub AFPtrip_GetATVinfo_Bytes(ByRef afpFieldData() As Byte, ByVal atvTripletPos As Integer, ByRef atvValue As String)
        Dim a As Integer
        Dim i As Integer

        ' The value starts at +4 and its length is the length byte minus 4, clamped like the FQN
        ' name. The bytes at +2 and +3 are not read.
        a = AFPtrip_DataLength(afpFieldData, atvTripletPos + 4, CInt(afpFieldData(atvTripletPos)) - 4)
        atvValue = Space(a)
        For i = 1 To a ' a = length of an ATV triplet's data
            Mid(atvValue, i, 1) = Chr(afpFieldData(atvTripletPos + 3 + i))
        Next

    End Sub

    Private Sub AFPtrip_GetNOPinfo_Bytes(ByRef afpFieldData() As Byte, ByVal nopTripletPos As Integer, ByRef nopString As String)
        Dim i As Integer
        Dim j As Integer

        ' Data starts at +2, so the length is the length byte minus 2. Example: a length byte of
        ' 10 gives 8 characters from +2 to +9.
        j = AFPtrip_DataLength(afpFieldData, nopTripletPos + 2, CInt(afpFieldData(nopTripletPos)) - 2)
        nopString = Space(j)
        For i = 1 To j ' j = length of a NOP triplet's data
            Mid(nopString, i, 1) = Chr(afpFieldData(nopTripletPos + 1 + i))
        Next

    End Sub

    Private Sub AFPtrip_GetADFinfo_Bytes(ByRef afpFieldData() As Byte, ByVal adfTripletPos As Integer, ByRef adfXoffset As Integer, ByRef adfYoffset As Integer, ByRef adfWidth As Integer, ByRef adfHeight As Integer)
        ' Four three-byte values are read: X at +3 to +5, Y at +6 to +8, width at +9 to +11 and
        ' height at +12 to +14. The byte at +2 is skipped.
        adfXoffset = AFP_4BytesToLONG(0, afpFieldData(adfTripletPos + 3), afpFieldData(adfTripletPos + 4), afpFieldData(adfTripletPos + 5), 0, False)
        adfYoffset = AFP_4BytesToLONG(0, afpFieldData(adfTripletPos + 6), afpFieldData(adfTripletPos + 7), afpFieldData(adfTripletPos + 8), 0, False)
        adfWidth = AFP_4BytesToLONG(0, afpFieldData(adfTripletPos + 9), afpFieldData(adfTripletPos + 10), afpFieldData(adfTripletPos + 11), 0, False)
        adfHeight = AFP_4BytesToLONG(0, afpFieldData(adfTripletPos + 12), afpFieldData(adfTripletPos + 13), afpFieldData(adfTripletPos + 14), 0, False)

    End Sub

    Private Sub AFPtrip_GetATQinfo_Bytes(ByRef afpFieldData() As Byte, ByVal atqTripletPos As Integer, ByRef atqSequence As Integer, ByRef atqLevel As Integer)
        ' Two full four-byte values are read, one at +2 to +5 and one at +6 to +9.
        atqSequence = AFP_4BytesToLONG(afpFieldData(atqTripletPos + 2), afpFieldData(atqTripletPos + 3), afpFieldData(atqTripletPos + 4), afpFieldData(atqTripletPos + 5), 0, False)
        atqLevel = AFP_4BytesToLONG(afpFieldData(atqTripletPos + 6), afpFieldData(atqTripletPos + 7), afpFieldData(atqTripletPos + 8), afpFieldData(atqTripletPos + 9), 0, False)

    End Sub

    Private Sub AFPtrip_GetDPOinfo_Bytes(ByRef afpFieldData() As Byte, ByVal dpoTripletPos As Integer, ByRef dpoPosition As Integer)
        ' A single byte, so dpoPosition is always 0 to 255.
        dpoPosition = afpFieldData(dpoTripletPos + 2)

    End Sub

    Private Sub AFPtrip_GetOMUinfo_Bytes(ByRef afpFieldData() As Byte, ByVal omuTripletPos As Integer, ByRef omuDPIx As Integer, ByRef omuDPIy As Integer)
        Dim xBase As Byte
        Dim yBase As Byte
        Dim xx As Double

        ' The two base bytes at +2 and +3 choose the scaling for X and Y separately. The values
        ' are two bytes each, at +4 to +5 and +6 to +7.
        xBase = afpFieldData(omuTripletPos + 2)
        yBase = afpFieldData(omuTripletPos + 3)
        xx = AFP_4BytesToLONG(0, 0, afpFieldData(omuTripletPos + 4), afpFieldData(omuTripletPos + 5), 0, False)
        ' Example: a stored 2400 with base 0 gives 240. With base 1 it gives 2400 × 2.54 / 10 =
        ' 609.6.
        If xBase = 1 Then
            xx = xx * 2.54
        End If
        xx = xx / 10
        ' Assigning the Double to an Integer rounds to the nearest whole number, so 609.6 becomes
        ' 610.
        omuDPIx = xx
        xx = AFP_4BytesToLONG(0, 0, afpFieldData(omuTripletPos + 6), afpFieldData(omuTripletPos + 7), 0, False)
        If yBase = 1 Then
            xx = xx * 2.54
        End If
        xx = xx / 10
        omuDPIy = xx

    End Sub

    Private Sub AFPtrip_GetCSIinfo_Bytes(ByRef afpFieldData() As Byte, ByVal csiTripletPos As Integer, ByRef retChatSetID As Integer, ByRef retCodePageID As Integer, ByRef cdraCCSIDinstead As Integer)
        Dim CHhi As Integer
        Dim CHlo As Integer

        ' # NOTES:
        ' * returns charSetID and Codepage by default, but if the first value is zero, instead returns the CDRA CCSID

        CHhi = AFP_4BytesToLONG(0, 0, afpFieldData(csiTripletPos + 2), afpFieldData(csiTripletPos + 3), 0, False)
        CHlo = AFP_4BytesToLONG(0, 0, afpFieldData(csiTripletPos + 4), afpFieldData(csiTripletPos + 5), 0, False)
        ' All three outputs are set on both branches, so nothing from the caller's variables
        ' survives.
        If CHhi = 0 Then
            retChatSetID = 0
            retCodePageID = 0
            cdraCCSIDinstead = CHlo
        Else
            retChatSetID = CHhi
            retCodePageID = CHlo
            cdraCCSIDinstead = 0
        End If

    End Sub

    Private Sub AFPtrip_GetMAOinfo_Bytes(ByRef afpFieldData() As Byte, ByVal maoTripletPos As Integer, ByRef maoMappingOption As Byte)
        ' A single byte at +2, returned as a Byte without any conversion.
        maoMappingOption = afpFieldData(maoTripletPos + 2)

    End Sub

    Private Sub AFPtrip_GetRLIinfo_Bytes(ByRef afpFieldData() As Byte, ByVal rliTripletPos As Integer, ByRef rliResourceID As Integer, ByRef rliResourceType As Integer)
        ' The type comes from +2 and the ID from +3, which is the opposite of their order in the
        ' parameter list.
        rliResourceType = afpFieldData(rliTripletPos + 2)
        rliResourceID = afpFieldData(rliTripletPos + 3)

    End Sub

    Private Sub AFPtrip_GetFDSinfo_Bytes(ByRef afpFieldData() As Byte, ByVal fdsTripletPos As Integer, ByRef fdsWtClass As Integer, ByRef fdsWdClass As Integer, ByRef fdsFtHeight_Inches As Double, ByRef fdsFtWidth_Inches As Double)
        ' Weight and width classes are single bytes at +2 and +3. The height and width are
        ' two-byte values at +4 to +5 and +6 to +7.
        fdsWtClass = afpFieldData(fdsTripletPos + 2)
        fdsWdClass = afpFieldData(fdsTripletPos + 3)
        fdsFtHeight_Inches = AFP_4BytesToLONG(0, 0, afpFieldData(fdsTripletPos + 4), afpFieldData(fdsTripletPos + 5), 0, False)
        fdsFtWidth_Inches = AFP_4BytesToLONG(0, 0, afpFieldData(fdsTripletPos + 6), afpFieldData(fdsTripletPos + 7), 0, False)
        ' Example: a stored 720 becomes 0.5 after division by 1440.
        fdsFtHeight_Inches = fdsFtHeight_Inches / 1440
        fdsFtWidth_Inches = fdsFtWidth_Inches / 1440

    End Sub

    Private Sub AFPtrip_GetROTinfo_Bytes(ByRef afpFieldData() As Byte, ByVal rotTripletPos As Integer, ByRef rotObjType As Integer, ByRef rotObjTypeStr As String)
        rotObjType = afpFieldData(rotTripletPos + 2)
        ' The Case values mix literals with the MODCA_OT_* constants. An unmatched type gives an
        ' empty label, while rotObjType still holds the raw byte so a caller can tell the two
        ' apart.
        Select Case rotObjType
            Case 3   ' X03_BDD
                rotObjTypeStr = "Graphics Object"
            Case 5  ' X05_BBC
                rotObjTypeStr = "BarCode Object"
            Case 6   ' X06_BIM
                rotObjTypeStr = "IOCA Image Object"
            Case 64  ' X40_BFN
                rotObjTypeStr = "Font Character Set Object"
            Case MODCA_OT_CP    ' X41_BCP
                rotObjTypeStr = "CodePage Object"
            Case MODCA_OT_CF    ' X42_BCF
                rotObjTypeStr = "CodedFont Object"
            Case 146  ' X92_BOC
                rotObjTypeStr = "Object Container"
            Case MODCA_OT_DT    ' XA8_BDT
                rotObjTypeStr = "Document Object"
            Case 251  ' XFB_BPS
                rotObjTypeStr = "PageSegment Object"
            Case MODCA_OT_OL   ' xFC_BMO
                rotObjTypeStr = "Overlay Object"
            Case MODCA_OT_PD   ' xFD_BPM
                rotObjTypeStr = "PageDef Object"
            Case MODCA_OT_FD   ' XFE_BMM
                rotObjTypeStr = "FormDef Object"
            Case Else
                rotObjTypeStr = ""
        End Select

    End Sub

    Private Sub AFPtrip_GetROIinfo_Bytes(ByRef afpFieldData() As Byte, ByVal roiTripletPos As Integer, ByRef objName As String, ByRef objXoffset As Integer, ByRef objYoffset As Integer)
        Dim i As Integer

        ' The name is always 8 characters, from +3 to +10. The offsets that follow are three bytes
        ' each, at +11 to +13 and +14 to +16.
        objName = Space(8)
        For i = 1 To 8
            Mid(objName, i, 1) = Chr(afpFieldData(roiTripletPos + 2 + i))
        Next
        objXoffset = AFP_4BytesToLONG(0, afpFieldData(roiTripletPos + 11), afpFieldData(roiTripletPos + 12), afpFieldData(roiTripletPos + 13), 0, False)
        objYoffset = AFP_4BytesToLONG(0, afpFieldData(roiTripletPos + 14), afpFieldData(roiTripletPos + 15), afpFieldData(roiTripletPos + 16), 0, False)

    End Sub

#End Region

    ''' <summary>
    ''' Searches a coded font resource file for the given coded font and returns its code page and character set names
    ''' </summary>
    ''' <param name="cfFileName">Coded font file's directory + full name, e.g.: "c:\afp\cf01_360"</param>
    ''' <param name="afpCodedFontName">coded font name to search for</param>
    ''' <param name="afpCodePageName">returns found codepage name</param>
    ''' <param name="afpCharacterSetName">returns found character set name</param>
    ''' <param name="openFileNumber">When analyzing many BPG page of the same file, open it and give the open file-number here to avoid repeated open/close calls which impact performance</param>
    ''' <returns>Boolean</returns>
    Public Function AFPread_GetCodedFontInfo(ByVal cfFileName As String, ByRef afpCodedFontName As String, ByRef afpCodePageName As String, ByRef afpCharacterSetName As String, ByRef outlineCodedFontVSize As Double, ByRef outlineCodedFontHScale As Double, UseFirstFontFound As Boolean, ByVal SearchStartOffset As Long, Optional openFileNumber As Integer = -1) As Boolean
        Dim afpFound As Boolean
        Dim CharacterSet As String
        Dim codePage As String
        Dim a() As Byte
        Dim FileLength As Long
        Dim posn As Long
        Dim afpStructID As Integer
        Dim lenField As Integer
        Dim afpFileHandle As Integer
        Dim fontReferenceName As String
        Dim resourceType As Integer
        Dim hscale As Integer
        Dim vscale As Integer
        Dim atOrientation As Integer
        Dim newCodedFontName As String

        ' File offsets are 1-based, so a start below 1 begins at the first byte.
        If SearchStartOffset < 1 Then SearchStartOffset = 1
        ' The size outputs are zeroed up front and stay zero unless a matching CFI is read. The
        ' name outputs keep the caller's values unless a match is found.
        outlineCodedFontVSize = 0
        outlineCodedFontHScale = 0
        fontReferenceName = ""

        On Error GoTo ErrorOpeningFile
        ' A caller-supplied handle of 1 or more is reused and left open. Otherwise the file is
        ' opened here and closed before returning.
        If openFileNumber >= 1 Then
            afpFileHandle = openFileNumber
        Else
            Call FileNum_OpenBINARY_ReadOnly(cfFileName, afpFileHandle)
        End If
        FileLength = FileNum_GetFileSize(afpFileHandle)
        ' The error handler covers only opening the file and reading its size. Errors during the
        ' scan go to the caller.
        On Error GoTo 0
        posn = SearchStartOffset
        afpFound = False
        codePage = ""
        newCodedFontName = ""
        CharacterSet = ""
        newCodedFontName = afpCodedFontName
        ' The copy has its second character replaced by EBCDIC "0", so a reference naming the same
        ' font with that position zeroed also matches. Names shorter than 2 characters are
        ' compared unchanged.
        If Len(newCodedFontName) > 1 Then
            Mid(newCodedFontName, 2, 1) = AFP_ascii2ebcdic_String("0")     ' pt. size char
        End If

        Do While posn < FileLength
            Call AFPfile_ReadField("", posn, afpStructID, lenField, afpFileHandle)
            Select Case afpStructID

                ' The scan stops at the end of the coded font or at the first page (AFP_BPG
                ' below), whichever comes first.
                Case AFP_ECF
                    Exit Do

                Case AFP_BCF
                    ' With UseFirstFontFound, the first BCF marks a match without comparing any
                    ' name.
                    If UseFirstFontFound Then
                        afpFound = True
                    End If

                Case AFP_BR ' this section added to allow selection of a coded font from the one included in the file
                    ReDim a(0 To lenField - 1)
                    ' The field's bytes, lenField long, are read from posn into a, and the
                    ' resource name and type come from that buffer.
                    Call FileNum_Binary_GetBytes(afpFileHandle, posn, -1, a)
                    Call AFP_GetBRinfo_Bytes(a, lenField, fontReferenceName, "", resourceType)
                    If resourceType = MODCA_OT_CF Then
                        ' Both the requested name and its zeroed-size variant are accepted.
                        If fontReferenceName = afpCodedFontName Or fontReferenceName = newCodedFontName Then
                            afpFound = True
                        End If
                    End If

                Case AFP_CFI
                    ' afpFound is never reset, so every CFI after a match overwrites the outputs,
                    ' and the last one before ECF or BPG wins.
                    If afpFound Then ' this extracts parts of font we're currently searching for
                        ReDim a(0 To lenField - 1)
                        Call FileNum_Binary_GetBytes(afpFileHandle, posn, -1, a)
                        Call AFP_GetCFIinfo_Bytes(a, CharacterSet, codePage, vscale, hscale, atOrientation)

                        ' Every "@" and Chr(&HFF) is removed wherever it occurs before trimming,
                        ' not only trailing padding.
                        CharacterSet = Trim(Replace(Replace(CharacterSet, "@", ""), Chr(&HFF), ""))
                        codePage = Trim(Replace(Replace(codePage, "@", ""), Chr(&HFF), ""))
                        afpCharacterSetName = CharacterSet
                        afpCodePageName = codePage
                        ' The scales are divided by 20. Example: a vscale of 240 gives 12.
                        outlineCodedFontVSize = vscale / 20
                        outlineCodedFontHScale = hscale / 20
                    End If

                Case AFP_BPG
                    Exit Do

            End Select

            ' Fields are walked back to back, each field's length taking posn to the next field.
            posn += lenField
        Loop

        If openFileNumber < 1 Then FileNum_Close(afpFileHandle)
        AFPread_GetCodedFontInfo = afpFound

Exit Function

ErrorOpeningFile:
        ' On failure, both name outputs are cleared and the function returns False. A
        ' caller-supplied handle is not closed.
        If openFileNumber < 1 Then FileNum_Close(afpFileHandle)
        AFPread_GetCodedFontInfo = False
        afpCodePageName = ""
        afpCharacterSetName = ""

Exit Function

    End Function

    ''' <summary>
    ''' Identifies a resource file by the first field that sets a resource type, and returns that
    ''' type and, for most types, its name.
    ''' </summary>
    Public Function AFPfile_GetResourceFileInfo(afpFileName As String, ByRef resType As Integer, ByRef resName As String, ByRef resContainsBRandER As Boolean) As Boolean
        Dim m As Integer
        Dim b() As Byte
        Dim lenField As Integer
        Dim afpStructID As Integer
        Dim FileLength As Long
        Dim posn As Long
        Dim foundName As String
        Dim foundType As Integer

        resContainsBRandER = False
        ' A missing file gives resType -1 and an empty name, and returns False without opening
        ' anything.
        If Not AFPfile_FileExists(afpFileName) Then
            resType = -1
            resName = ""
            AFPfile_GetResourceFileInfo = False
            Exit Function
        End If

        foundName = ""
        foundType = 0
        ' This handler stays active through the whole scan, so any read error also lands in
        ' FileError.
        On Error GoTo FileError
        Call FileNum_OpenBINARY_ReadOnly(afpFileName, m)
        FileLength = FileNum_GetFileSize(m)
        On Error GoTo FileError
        posn = 1
        Do While posn < FileLength
            Call AFPfile_ReadField(afpFileName, posn, afpStructID, lenField, m)

            Select Case afpStructID
                Case AFP_BR
                    ' A BR field does not end the scan. The flag only reports whether a BR
                    ' appeared before the first typed field.
                    resContainsBRandER = True
                Case AFP_BII
                    ' The BII, BBC and BIM cases set a type without reading a name, so resName
                    ' comes back empty for them.
                    foundType = 3 ' subroutine
                Case AFP_BBC
                    foundType = 5 ' barcode object
                Case AFP_BIM
                    foundType = 6 ' image data
                Case AFP_BFN
                    foundType = 64 'font character set
                    ReDim b(0 To lenField - 1)
                    Call FileNum_Binary_GetBytes(m, posn, -1, b)
                    Call AFP_GetBFNinfo_Bytes(b, foundName)
                Case AFP_BCF
                    foundType = 66 'coded font
                    ReDim b(0 To lenField - 1)
                    Call FileNum_Binary_GetBytes(m, posn, -1, b)
                    Call AFP_GetBCFinfo_Bytes(b, foundName)

                Case AFP_BCP
                    foundType = 65 'code page 
                    ReDim b(0 To lenField - 1)
                    Call FileNum_Binary_GetBytes(m, posn, -1, b)
                    Call AFP_GetBCPinfo_Bytes(b, foundName)

                Case AFP_BPS
                    foundType = 251 'page segment
                    ReDim b(0 To lenField - 1)
                    Call FileNum_Binary_GetBytes(m, posn, -1, b)
                    Call AFP_GetBPSinfo_Bytes(b, lenField, foundName, "", "", "")

                Case AFP_BFM
                    ' Both AFP_BFM and AFP_BMM report type 254.
                    foundType = 254  ' FORMDEF resource
                    ReDim b(0 To lenField - 1)
                    Call FileNum_Binary_GetBytes(m, posn, -1, b)
                    Call AFP_GetBFMinfo_Bytes(b, lenField, foundName, "", "", "")

                Case AFP_BPM
                    foundType = 253 ' PAGEDEF resource
                    ReDim b(0 To lenField - 1)
                    Call FileNum_Binary_GetBytes(m, posn, -1, b)
                    Call AFP_GetBPMinfo_Bytes(b, foundName)

                Case AFP_BMM
                    foundType = 254 ' FORMDEF resource
                    ReDim b(0 To lenField - 1)
                    Call FileNum_Binary_GetBytes(m, posn, -1, b)
                    Call AFP_GetBMMinfo_Bytes(b, foundName)

                Case AFP_BMO
                    foundType = 252 ' Overlay resource
                    ReDim b(0 To lenField - 1)
                    Call FileNum_Binary_GetBytes(m, posn, -1, b)
                    Call AFP_GetBCPinfo_Bytes(b, foundName)

                Case AFP_BDT
                    foundType = 168 ' Document resource
                    ReDim b(0 To lenField - 1)
                    Call FileNum_Binary_GetBytes(m, posn, -1, b)
                    Call AFP_GetBDTinfo_Bytes(b, lenField, foundName)
            End Select

            ' The first field that sets a type ends the scan. If none does, the function returns
            ' True with type 0 and an empty name.
            If foundType <> 0 Then
                Exit Do
            End If

            posn = posn + lenField
        Loop

        FileNum_Close(m)
        resType = foundType
        resName = foundName
        AFPfile_GetResourceFileInfo = True

Exit Function

FileError:
        ' On this path resType and resName are left as the caller passed them.
        FileNum_Close(m)  ' insure file stream is closed
        AFPfile_GetResourceFileInfo = False

Exit Function

    End Function

    ''' <summary>
    ''' Quick & dirty utility to get a file's size (use open file number if file is already open)
    ''' </summary>
    ''' <returns>Long file-size</returns>
    Private Function AFP_FileLen(afpFileName As String, Optional openFileNumber As Integer = -1) As Long
        Dim ff As Integer

        ' Without an open handle, the file is opened just to read its size and then closed again.
        If openFileNumber < 1 Then
            On Error GoTo AFP_FileLen_File_Missing
            Call FileNum_OpenBINARY_ReadOnly(afpFileName, ff)
            On Error GoTo 0
            AFP_FileLen = FileNum_GetFileSize(ff)
            FileNum_Close(ff)
        Else
            ' A caller's handle is only queried, never closed.
            AFP_FileLen = FileNum_GetFileSize(openFileNumber)
        End If
        Exit Function

AFP_FileLen_File_Missing:
        ' -1 marks a file that could not be opened.
        AFP_FileLen = -1
        If openFileNumber < 1 Then FileNum_Close(ff)
    End Function

    ''' <summary>
    ''' Copies an AFP file, adding OMR marks at the end of each printed sheet and a banner page whenever the postal split changes
    ''' </summary>
    ''' <param name="fileIsDuplex">
    ''' caller determines if the file being processed is singlesided or duplex (it knows how it was printed)
    ''' </param>
    ''' <returns>
    ''' Boolean
    ''' </returns>
    Public Function QESP_ApplyOMRtoAFPfile(ByVal inpAFPfileName As String, ByVal outAFPfileName As String, ByVal yPos_OfBottomMark_Inches As Double, ByVal bannerCodedFont As String, Optional ByVal omrXpos_Inches As Double = 0, Optional ByVal omrLineSpacing_Inches As Double = 0.125, Optional ByVal omrLineThickness_Inches As Double = 0.016, Optional ByVal omrLineLength_Inches As Double = 0.44, Optional ByVal fileIsDuplex As Boolean = False) As Boolean
        Dim fnOut As Integer
        Dim qespString As String
        Dim inumOMR As Integer
        Dim prevQESP As String
        Dim pageSequence As String
        Dim postalSplit As String
        Dim prevPostalSplit As String
        Dim displayEndorsement As Integer
        Dim oldData() As Byte
        Dim fLen As Integer
        Dim fType As Integer
        Dim afpFileSize As Long
        Dim posn As Long = 1
        Dim x0 As Integer
        Dim y0 As Integer
        Dim xsize As Integer
        Dim ysize As Integer
        Dim iHandle As Integer
        Dim pgQuery As Integer
        Dim pageCount As Integer
        Dim pgOffset(0) As Long
        Dim sheetCount As Integer
        Dim pageSheets As Integer
        Dim oneSecEstimate As Integer
        Dim oneMilEstimate As Integer
        Dim outStr As String
        Dim pkgTray As String
        Dim prevTray As String
        Dim trayStr As String

        ' Any error anywhere in the copy jumps to ApplyOMRError, which closes both handles and
        ' returns False.
        On Error GoTo ApplyOMRError
        Call FileNum_OpenBINARY_ReadOnly(inpAFPfileName, iHandle)
        afpFileSize = FileNum_GetFileSize(iHandle)
        ' Only the first page's offset is needed. Its pgQuery and time estimates are read once and
        ' reused for every banner page.
        Call AFPfile_GetPageOffsetArray(inpAFPfileName, pgOffset, pageCount, 0, 1)
        ' fetch page information from page 1
        Call AFPread_GetPageInfo(inpAFPfileName, pgOffset(0), pgQuery, oneSecEstimate, oneMilEstimate, pageSheets, "", "")
        Call FileNum_OpenOUTPUT(outAFPfileName, fnOut)          ' overwrites any existing file
        Call FileNum_Close(fnOut)
        Call FileNum_OpenBINARY(outAFPfileName, fnOut)      ' reopens for output from beginning
        qespString = ""
        prevQESP = ""
        postalSplit = ""
        prevPostalSplit = ""
        pkgTray = ""
        pageSequence = ""
        inumOMR = 0
        trayStr = ""
        prevTray = ""
        displayEndorsement = 0
        ' posn is 1-based and advances by each field's length. Every input field is copied, with
        ' inserted data written just before the field that triggers it.
        Do Until posn >= afpFileSize
            Call AFPfile_ReadField(inpAFPfileName, posn, fType, fLen, iHandle)
            ReDim oldData(0 To fLen - 1)
            Call FileNum_Binary_GetBytes(iHandle, posn, -1, oldData)  ' always returns the original record which gets written back out at the end of this call

            Select Case fType

                Case AFP_BPG
                    qespString = ""
                    x0 = 0
                    y0 = 0
                    xsize = 0
                    ysize = 0
                    ' sheetCount counts every BPG, so in duplex it counts pages rather than
                    ' physical sheets.
                    sheetCount = sheetCount + 1
                    qespString = QESP_GetQESPfromAFPpage(iHandle, posn)
                    ' The tray is read even when the page has no QESP string.
                    trayStr = QESP_GetPkgTray(qespString)
                    If qespString <> "" Then
                        pageSequence = QESP_GetPageSequence(qespString)
                        postalSplit = QESP_GetPostalSplit(qespString)
                        ' A banner is written ahead of this BPG, so it lands before the page. The
                        ' first page with a non-empty split always gets one, because
                        ' prevPostalSplit starts empty.
                        If postalSplit <> prevPostalSplit Then   ' add banner page as needed
                            outStr = QESP_BuildBannerPage(inpAFPfileName, postalSplit, trayStr, fileIsDuplex, bannerCodedFont, pgQuery, oneSecEstimate, oneMilEstimate)
                            Call FileNum_Binary_PutString(fnOut, -1, outStr)
                        End If
                    End If
                    If trayStr <> prevTray Then
                        ' A tray change arms the endorsement flag for the next 4 pages that
                        ' receive OMR marks.
                        displayEndorsement = 4
                    End If
                    prevTray = trayStr
                    prevQESP = qespString
                    prevPostalSplit = postalSplit

                Case AFP_PGD
                    ' The page's origin and size from the PGD are passed into the OMR builder for
                    ' this page.
                    AFP_GetPGDinfo_Bytes(oldData, x0, y0, xsize, ysize)

                Case AFP_EPG

                    ' Pages without a QESP string get no marks and do not advance the OMR counter.
                    If qespString = "" Then
                        ' NOP
                    ElseIf fileIsDuplex = False Or (fileIsDuplex = True And sheetCount Mod 2 = 1) Then
                        inumOMR = inumOMR + 1
                        ' The counter cycles 1 to 15, so the 16th marked page gets 1 again.
                        If inumOMR > 15 Then
                            inumOMR = 1
                        End If
                        ' A page sequence of 1 passes True to the builder, and any other sequence
                        ' passes False.
                        If Val(pageSequence) = 1 Then
                            outStr = QESP_BuildPTXforOMR_Cycle15(qespString, inumOMR, yPos_OfBottomMark_Inches, omrXpos_Inches, x0, y0, xsize, ysize, omrLineSpacing_Inches,
                                                      omrLineThickness_Inches, omrLineLength_Inches, True, Not (displayEndorsement = 0))
                        Else
                            outStr = QESP_BuildPTXforOMR_Cycle15(qespString, inumOMR, yPos_OfBottomMark_Inches, omrXpos_Inches, x0, y0, xsize, ysize, omrLineSpacing_Inches,
                                                      omrLineThickness_Inches, omrLineLength_Inches, False, Not (displayEndorsement = 0))
                        End If
                        Call FileNum_Binary_PutString(fnOut, -1, outStr)      ' add OMR marks before the end of the page
                        ' The flag passed to the builder stays on until this countdown reaches 0.
                        If displayEndorsement > 0 Then
                            displayEndorsement = displayEndorsement - 1
                        End If
                    End If
            End Select

            ' The original field is written after any inserted OMR data, so the marks sit before
            ' the EPG.
            Call FileNum_Binary_PutBytes(fnOut, -1, oldData)  ' copy the AFP record into the output file

            posn = posn + fLen
        Loop

        Call FileNum_Close(iHandle)
        Call FileNum_Close(fnOut)
        QESP_ApplyOMRtoAFPfile = True

Exit Function

ApplyOMRError:
        ' Both handles are closed on failure, and any partly written output file remains.
        Call FileNum_Close(iHandle)
        Call FileNum_Close(fnOut)
        QESP_ApplyOMRtoAFPfile = False

    End Function

End Class
