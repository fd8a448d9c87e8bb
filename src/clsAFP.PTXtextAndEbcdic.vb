Partial Friend Class clsAFP

    Dim afpTable_ASC2EBC() As Byte
    Dim afpTable_EBC2ASC() As Byte
    Dim AFP_InitComplete As Boolean


    Public Function AFP_BuildPTXstring_Text(ByVal fontNum As Integer, _
                                            ByVal txt As String, _
                                            ByVal textX As Integer, _
                                            ByVal textY As Integer, _
                                            ByVal textRotation As Integer, _
                                            ByVal ToEbcdic As Boolean, _
                                            ByVal textULine As Boolean, _
                                            ByVal textStrike As Boolean, _
                                            Optional ByVal textMODCAcolorCode As Integer = 8, _
                                            Optional ByVal varSpaceCharInc As Integer = -1 _
                                                ) As String

        ' The same text line as AFP_BuildPTXstring_Text_RGB, its colour given as a MO:DCA colour
        ' code (8 = black) that is turned into its RGB value first.
        Dim textColorR, textColorG, textColorB As Integer

        AFP_ColorCode2ColorRGB(textMODCAcolorCode, textColorR, textColorG, textColorB)
        AFP_BuildPTXstring_Text = AFP_BuildPTXstring_Text_RGB(fontNum, txt, textX, textY, textRotation, ToEbcdic, textULine, textStrike, _
                                            varSpaceCharInc, textColorR, textColorG, textColorB)

    End Function

    Public Function AFP_BuildPTXstring_Text_RGB(ByVal fontNum As Integer, _
                                            ByVal txt As String, _
                                            ByVal textX As Integer, _
                                            ByVal textY As Integer, _
                                            ByVal textRotation As Integer, _
                                            ByVal ToEbcdic As Boolean, _
                                            ByVal textULine As Boolean, _
                                            ByVal textStrike As Boolean, _
                                            Optional ByVal varSpaceCharInc As Integer = -1, _
                                            Optional ByVal textColorR As Byte = 0, _
                                            Optional ByVal textColorG As Byte = 0, _
                                            Optional ByVal textColorB As Byte = 0 _
                                                ) As String


        '----------------------------------------------------------------------
        ' NAME       : AFP_BuildPTXstring_Text_RGB
        ' PURPOSE    :
        '      generates the PTOCA control sequences that describe a text line.
        '      PTOCA rotates anti-clockwise; the rotation is first brought
        '      into the range 0 to 359 degrees.
        ' INPUT      :
        '   fontNum       : Font Local ID relative to current page
        '   txt           : Text String
        '   textX         : Text Column
        '   textY         : Text Row
        '   textRotation  : Rotation of text (degrees)
        '   ToEbcdic      : Boolean if requires to Convert to Ebcdic
        ' RETURN     : PTX command prefixing the text ready to write to AFP output
        '-----------------------------------------------------------------------

        ' NOTE: PTOCA rotates anti-clockwise, ie. 90 degrees turns text
        '       up from horizontal to vertical.

        If (ToEbcdic) Then
            txt = AFP_ascii2ebcdic_String(txt)
        End If

        Dim strStub As String
        Dim strStubA As String
        Dim D2B_Stub As String
        Dim rotation As Integer
        Dim afpRotation As Integer
        Dim TextBlockLen As Integer
        Dim idx As Integer
        Dim byte3 As Byte
        Dim byte4 As Byte
        Dim BuildPTXstring_Text As String

        BuildPTXstring_Text = ""

        '> normalise the rotation of the text
        rotation = textRotation
        If (rotation >= 360) Then
            rotation = rotation - 360
        End If
        'kludge for MD rotated draw bug
        If (rotation < 0) Then
            rotation = rotation + 360
        End If

        ' the baseline direction is 90 degrees on from the character rotation
        afpRotation = rotation + 90
        If (afpRotation >= 360) Then
            afpRotation = afpRotation - 360
        End If

        'build rotated PTX string
        D2B_Stub = AFP_Dec2Bin(rotation, False)

        ' the degrees take the upper 9 bits of the 2 byte value,
        ' so pad to 9 bits and add 7 zero bits on the right

        If (Len(D2B_Stub) < 9) Then
            strStub = New String("0"c, 9 - Len(D2B_Stub)) & D2B_Stub
        Else
            strStub = Left(D2B_Stub, 9)
        End If

        D2B_Stub = AFP_Dec2Bin(afpRotation, False)

        If (Len(D2B_Stub) < 9) Then
            strStubA = New String("0"c, 9 - Len(D2B_Stub)) & D2B_Stub
        Else
            strStubA = Right(D2B_Stub, 9)
        End If

        rotation = AFP_Bin2Dec(strStub & "0000000")

        afpRotation = AFP_Bin2Dec(strStubA & "0000000")

        ' begin assembling PTX string
        BuildPTXstring_Text = BuildPTXstring_Text & "+" & Chr(&HD3)

        ' set the increment between the chars
        If (varSpaceCharInc > -1) Then

            AFP_4BytesFromLONG(varSpaceCharInc, 0, 0, byte3, byte4)

            BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H4) & Chr(&HC5) & Chr(byte3) & Chr(byte4)
        End If

        AFP_4BytesFromLONG(textX, 0, 0, byte3, byte4)

        BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H4) & Chr(&HC7) & Chr(byte3) & Chr(byte4)

        ' set Start Y
        AFP_4BytesFromLONG(textY, 0, 0, byte3, byte4)

        BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H4) & Chr(&HD3) & Chr(byte3) & Chr(byte4)

        ' *** ADD STRING DIRECTION OR ROTATION ***
        ' ula is the rotation of the character.
        ' ulb is how a string "block" is built. If the ula is 0, it's 90. If ula is 90, it's 180 etc.
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H6) & Chr(&HF7)
        AFP_4BytesFromLONG(rotation, 0, 0, byte3, byte4)
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(byte3) & Chr(byte4)

        AFP_4BytesFromLONG(afpRotation, 0, 0, byte3, byte4)
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(byte3) & Chr(byte4)

        ' ADD SPECIAL FACE COLOURING COMMAND
        ' -----------------------------------
        BuildPTXstring_Text = BuildPTXstring_Text & _
                                    Chr(&H10) & Chr(&H81) & Chr(&H0) & Chr(&H1) & Chr(&H0) & Chr(&H0) & Chr(&H0) & Chr(&H0)

        ' bits per component (8, 8, 8), then the components: 16 bytes as the length byte says
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(8) & Chr(8) & Chr(8) & Chr(0)
        BuildPTXstring_Text = BuildPTXstring_Text & _
                                    Chr(textColorR) & Chr(textColorG) & Chr(textColorB) & Chr(&H0)

        ' SET TEXT FONT - RESET FOR EACH TEXT GROUP
        ' -------------------------------------------
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H3) & Chr(&HF1)
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(fontNum)

        ' UNDERLINE     X3  77  01
        If (textULine) Then BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H3) & Chr(&H77) & Chr(&H1)
        ' PAGINATE TEXT STRINGS TO 253 BYTES MAX PER LINE
        Const maxTBL As Integer = 253

        ' print the text
        For idx = 1 To Len(txt) Step maxTBL

            ' PTOCA only takes 253 byte max packets of data, need to split it up to 253 chunks
            ' get length
            TextBlockLen = Len(txt)
            TextBlockLen = TextBlockLen - idx + 1
            ' paginate
            If (TextBlockLen > maxTBL) Then TextBlockLen = maxTBL

            ' Begin Text Chain String
            BuildPTXstring_Text = BuildPTXstring_Text & Chr(TextBlockLen + 2) & Chr(&HDB)
            BuildPTXstring_Text = BuildPTXstring_Text & Mid(txt, idx, TextBlockLen)

        Next idx


        ' RESET UNDERLINE X3  77  00
        If (textULine) Then BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H3) & Chr(&H77) & Chr(&H0)

        ' Add NO-OP (PTOCA NO-OP for Padding) 02 F8
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(2) & Chr(PTOCA_CS_NOP)

        ' Create the field prefix and add it to the returned data
        BuildPTXstring_Text = AFP_CreateFieldPrefix(AFP_PTX, BuildPTXstring_Text) & _
                            BuildPTXstring_Text

        AFP_BuildPTXstring_Text_RGB = BuildPTXstring_Text

    End Function

    Public Function AFP_BuildPTXstring_Text_CMYK(ByVal fontNum As Integer, _
                                            ByVal txt As String, _
                                            ByVal textX As Integer, _
                                            ByVal textY As Integer, _
                                            ByVal textRotation As Integer, _
                                            ByVal ToEbcdic As Boolean, _
                                            ByVal textULine As Boolean, _
                                            ByVal textStrike As Boolean, _
                                            Optional ByVal varSpaceCharInc As Integer = -1, _
                                            Optional ByVal textColorC As Byte = 0, _
                                            Optional ByVal textColorM As Byte = 0, _
                                            Optional ByVal textColorY As Byte = 0, _
                                            Optional ByVal textColorK As Byte = 255 _
                                                ) As String


        '----------------------------------------------------------------------
        ' NAME       : AFP_BuildPTXstring_Text_CMYK
        ' PURPOSE    :
        '      generates the PTOCA control sequences that describe a text line.
        '      PTOCA rotates anti-clockwise; the rotation is first brought
        '      into the range 0 to 359 degrees.
        ' INPUT      :
        '   fontNum       : Font Local ID relative to current page
        '   txt           : Text String
        '   textX         : Text Column
        '   textY         : Text Row
        '   textRotation  : Rotation of text (degrees)
        '   ToEbcdic      : Boolean if requires to Convert to Ebcdic
        ' RETURN     : PTX command prefixing the text ready to write to AFP output
        '-----------------------------------------------------------------------

        ' NOTE: PTOCA rotates anti-clockwise, ie. 90 degrees turns text
        '       up from horizontal to vertical.

        If (ToEbcdic) Then
            txt = AFP_ascii2ebcdic_String(txt)
        End If

        Dim strStub As String
        Dim strStubA As String
        Dim D2B_Stub As String
        Dim rotation As Integer
        Dim afpRotation As Integer
        Dim TextBlockLen As Integer
        Dim idx As Integer
        Dim byte3 As Byte
        Dim byte4 As Byte
        Dim BuildPTXstring_Text As String

        BuildPTXstring_Text = ""

        '> normalise the rotation of the text
        rotation = textRotation
        If (rotation >= 360) Then
            rotation = rotation - 360
        End If
        'kludge for MD rotated draw bug
        If (rotation < 0) Then
            rotation = rotation + 360
        End If

        ' the baseline direction is 90 degrees on from the character rotation
        afpRotation = rotation + 90
        If (afpRotation >= 360) Then
            afpRotation = afpRotation - 360
        End If

        'build rotated PTX string
        D2B_Stub = AFP_Dec2Bin(rotation, False)

        ' the degrees take the upper 9 bits of the 2 byte value,
        ' so pad to 9 bits and add 7 zero bits on the right

        If (Len(D2B_Stub) < 9) Then
            strStub = New String("0"c, 9 - Len(D2B_Stub)) & D2B_Stub
        Else
            strStub = Left(D2B_Stub, 9)
        End If

        D2B_Stub = AFP_Dec2Bin(afpRotation, False)

        If (Len(D2B_Stub) < 9) Then
            strStubA = New String("0"c, 9 - Len(D2B_Stub)) & D2B_Stub
        Else
            strStubA = Right(D2B_Stub, 9)
        End If

        rotation = AFP_Bin2Dec(strStub & "0000000")

        afpRotation = AFP_Bin2Dec(strStubA & "0000000")

        ' begin assembling PTX string
        BuildPTXstring_Text = BuildPTXstring_Text & "+" & Chr(&HD3)

        ' set the increment between the chars
        If (varSpaceCharInc > -1) Then

            AFP_4BytesFromLONG(varSpaceCharInc, 0, 0, byte3, byte4)

            BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H4) & Chr(&HC5) & Chr(byte3) & Chr(byte4)
        End If

        AFP_4BytesFromLONG(textX, 0, 0, byte3, byte4)

        BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H4) & Chr(&HC7) & Chr(byte3) & Chr(byte4)

        ' set Start Y
        AFP_4BytesFromLONG(textY, 0, 0, byte3, byte4)

        BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H4) & Chr(&HD3) & Chr(byte3) & Chr(byte4)

        ' *** ADD STRING DIRECTION OR ROTATION ***
        ' ula is the rotation of the character.
        ' ulb is how a string "block" is built. If the ula is 0, it's 90. If ula is 90, it's 180 etc.
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H6) & Chr(&HF7)
        AFP_4BytesFromLONG(rotation, 0, 0, byte3, byte4)
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(byte3) & Chr(byte4)

        AFP_4BytesFromLONG(afpRotation, 0, 0, byte3, byte4)
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(byte3) & Chr(byte4)

        ' ADD SPECIAL FACE COLOURING COMMAND
        ' -----------------------------------
        BuildPTXstring_Text = BuildPTXstring_Text & _
                                    Chr(&H10) & Chr(&H81) & Chr(&H0) & Chr(&H4) & Chr(&H0) & Chr(&H0) & Chr(&H0) & Chr(&H0)

        ' bits per component (8, 8, 8, 8), then the components: 16 bytes as the length byte says
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(8) & Chr(8) & Chr(8) & Chr(8)
        BuildPTXstring_Text = BuildPTXstring_Text & _
                                    Chr(textColorC) & Chr(textColorM) & Chr(textColorY) & Chr(textColorK)

        ' SET TEXT FONT - RESET FOR EACH TEXT GROUP
        ' -------------------------------------------
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H3) & Chr(&HF1)
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(fontNum)

        ' UNDERLINE     X3  77  01
        If (textULine) Then BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H3) & Chr(&H77) & Chr(&H1)
        ' PAGINATE TEXT STRINGS TO 253 BYTES MAX PER LINE
        Const maxTBL As Integer = 253

        ' print the text
        For idx = 1 To Len(txt) Step maxTBL

            ' PTOCA only takes 253 byte max packets of data, need to split it up to 253 chunks
            ' get length
            TextBlockLen = Len(txt)
            TextBlockLen = TextBlockLen - idx + 1
            ' paginate
            If (TextBlockLen > maxTBL) Then TextBlockLen = maxTBL

            ' Begin Text Chain String
            BuildPTXstring_Text = BuildPTXstring_Text & Chr(TextBlockLen + 2) & Chr(&HDB)
            BuildPTXstring_Text = BuildPTXstring_Text & Mid(txt, idx, TextBlockLen)

        Next idx


        ' RESET UNDERLINE X3  77  00
        If (textULine) Then BuildPTXstring_Text = BuildPTXstring_Text & Chr(&H3) & Chr(&H77) & Chr(&H0)

        ' Add NO-OP (PTOCA NO-OP for Padding) 02 F8
        BuildPTXstring_Text = BuildPTXstring_Text & Chr(2) & Chr(PTOCA_CS_NOP)

        ' Create the field prefix and add it to the returned data
        BuildPTXstring_Text = AFP_CreateFieldPrefix(AFP_PTX, BuildPTXstring_Text) & _
                            BuildPTXstring_Text

        AFP_BuildPTXstring_Text_CMYK = BuildPTXstring_Text

    End Function

    Public Function AFP_Bin2Dec(ByRef sBin As String, _
            Optional ByVal ReverseBits As Boolean = False _
            ) As Integer

        ' PURPOSE:  Convert Binary to Decimal for AFP text rotations
        ' INPUT: binary string, eg. 8bits 11110000; with ReverseBits the leftmost bit is the least significant
        ' RETURN: Integer conversion to a decimal of the string

        Dim i As Integer
        Dim p As Integer
        Dim start As Integer
        Dim tend As Integer
        Dim Incr As Integer
        Dim Tot As Integer

        Tot = 0
        p = 0

        If (ReverseBits) Then
            start = 1
            tend = Len(sBin)
            Incr = 1
        Else
            start = Len(sBin)
            tend = 1
            Incr = -1
        End If

        For i = start To tend Step Incr
            If (StrComp(Mid(sBin, i, 1), "1") = 0) Then
                Tot = Tot + 2 ^ p
            End If
            p = p + 1
        Next i
        AFP_Bin2Dec = Tot
    End Function

    Public Sub AFP_ebcdic2ascii_Bytes(ByRef strBytes() As Byte, ByVal strBytesLen As Integer)

        ' PURPOSE: Convert a ebcdic string to ascii

        ' Initialise the ibmcp500 array if necessary
        AFP_InitConstants()

        Dim strPtr As Integer
        For strPtr = 0 To strBytesLen - 1
            strBytes(strPtr) = afpTable_EBC2ASC(strBytes(strPtr))
        Next

    End Sub

    Public Function AFP_ebcdic2ascii_String(ByVal ebcdicStr As String) As String

        ' PURPOSE: Convert a ebcdic string (one character per byte) to ascii

        ' Initialise the ibmcp500 array if necessary
        AFP_InitConstants()

        Dim strChars() As Char = (ebcdicStr & "").ToCharArray()
        Dim strPtr As Integer
        For strPtr = 0 To strChars.Length - 1
            strChars(strPtr) = Chr(afpTable_EBC2ASC(Asc(strChars(strPtr))))
        Next
        AFP_ebcdic2ascii_String = New String(strChars)

    End Function

    Public Function AFP_ascii2ebcdic_String(ByVal asciiStr As String) As String

        ' PURPOSE: Convert a ascii string (one character per byte) to ebcdic

        ' Initialise the ibmcp500 array if necessary
        AFP_InitConstants()

        Dim strChars() As Char = (asciiStr & "").ToCharArray()
        Dim strPtr As Integer
        For strPtr = 0 To strChars.Length - 1
            strChars(strPtr) = Chr(afpTable_ASC2EBC(Asc(strChars(strPtr))))
        Next
        AFP_ascii2ebcdic_String = New String(strChars)

    End Function

    Public Sub AFP_ascii2ebcdic_Bytes(ByRef strBytes() As Byte)

        ' PURPOSE: Convert a ascii string (of bytes) to ebcdic.
        ' Also note the use of LBound() && UBound() functions.
        ' An uninitialised array leaves the bounds at 0 and -1.

        Dim lowerBnd As Integer = 0
        Dim upperBnd As Integer = -1

        On Error Resume Next
        lowerBnd = LBound(strBytes)
        upperBnd = UBound(strBytes)
        On Error GoTo 0

        ' Check for uninitialised arrays
        If (upperBnd < lowerBnd) Then Exit Sub

        ' Initialise the ibmcp500 array if necessary
        AFP_InitConstants()

        ' Perform the convertion
        Dim strPtr As Integer
        For strPtr = lowerBnd To upperBnd
            strBytes(strPtr) = afpTable_ASC2EBC(strBytes(strPtr))
        Next

    End Sub

    Public Function AFP_FieldCode2String(ByVal afpFieldCode As Integer) As String
        ' PURPOSE : translate afpFieldCode to a (B/O) string
        '   D3 xx xx ==> "xx xx xx"

        Dim b1 As Byte, b2 As Byte, b3 As Byte

        AFP_4BytesFromLONG(afpFieldCode, 0, b1, b3, b2)
        AFP_FieldCode2String = Chr(b1) & Chr(b3) & Chr(b2)
    End Function

End Class
