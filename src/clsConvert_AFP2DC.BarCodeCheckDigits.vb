Option Strict Off
Option Explicit On

Partial Friend Class clsConvert_AFP2DC
	
    ''' <summary>
    ''' Builds the 65-character bar string for a four-state code from ten 13-bit character codes.
    ''' There is one letter per bar, left to right, and each letter is T, A, D or F as chosen in
    ''' BitsToBars.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs(ByRef charCodes() As UShort) As String
        '  -----------------------------------------------------------------------
        '  Purpose - Converts U.S. Postal Service 65 bit 4 state barcode character
        '            codes to FDAT bits
        '
        '  Input  - charCodes() array holds 10 character codes (0...8191)
        '
        '  Output - Function returns FDAT code bits, one character per bar
        '
        '  Reference - http://www.usps.com/cpim/ftp/pubs/pub25.pdf
        '  -----------------------------------------------------------------------
        '
        Dim i As Integer
        Dim j As Integer
        Dim posH As Integer
        Dim posTF As Integer
        Dim posTA As Integer
        Dim posD As Integer
        '
        Dim bitStr_CharCodesB() As String   '10 items with strings of 13 bits
        Dim hexStr_CharCodesH() As String   '10 items with strings of hex representation of bitStr_CharCodesB()
        '
        Dim retStr_FDATBits As String
        '
        Dim bitsHexTF As String
        Dim bitsHexTA As String
        Dim bitsHexD As String
        Dim bitsHexH As String
        Dim bitStr_FDATBits As String
        '
        Dim retVal As String
        '
        'convert 10 character codes from decimal to binary string (13 bits)
        ReDim bitStr_CharCodesB(9)
        ' charCodes must have at least indices 0 to 9, or this loop raises an index error.
        For i = 0 To 9
            bitStr_CharCodesB(i) = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(charCodes(i), False)
            ' Pads to 13 characters and keeps the last 13. BitsToBars reads character 13 − bit, so each
            ' string must be exactly 13 characters long with bit 0 last.
            bitStr_CharCodesB(i) = Right(New String("0", 13) & bitStr_CharCodesB(i), 13)
        Next i
        '
        'convert character codes to hex string
        ReDim hexStr_CharCodesH(9)
        For i = 0 To 9
            hexStr_CharCodesH(i) = Hex(charCodes(i))
        Next i
        '
        'convert pattern bits to FDAT bits
        retStr_FDATBits = ""
        '
        bitStr_FDATBits = ""
        ' Each call yields one bar. The first letter and bit pick the descender bit, the second
        ' pair picks the ascender bit. The call order is the bar order, so rows must not be moved.
        ' The 65 calls read 130 bit positions, the 10 × 13 bits of the codes.
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "H", 2, "E", 3)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "B", 10, "A", 0)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "J", 12, "C", 8)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "F", 5, "G", 11)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "I", 9, "D", 1)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "A", 1, "F", 12)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "C", 5, "B", 8)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "E", 4, "J", 11)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "G", 3, "I", 10)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "D", 9, "H", 6)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "F", 11, "B", 4)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "I", 5, "C", 12)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "J", 10, "A", 2)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "H", 1, "G", 7)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "D", 6, "E", 9)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "A", 3, "I", 6)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "G", 4, "C", 7)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "B", 1, "J", 9)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "H", 10, "F", 2)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "E", 0, "D", 8)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "G", 2, "A", 4)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "I", 11, "B", 0)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "J", 8, "D", 12)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "C", 6, "H", 7)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "F", 1, "E", 10)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "B", 12, "G", 9)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "H", 3, "I", 0)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "F", 8, "J", 7)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "E", 6, "C", 10)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "D", 4, "A", 5)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "I", 4, "F", 7)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "H", 11, "B", 9)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "G", 0, "J", 6)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "A", 6, "E", 8)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "C", 1, "D", 2)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "F", 9, "I", 12)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "E", 11, "G", 1)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "J", 5, "H", 4)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "D", 3, "B", 2)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "A", 7, "C", 0)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "B", 3, "E", 1)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "G", 10, "D", 5)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "I", 7, "J", 4)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "C", 11, "F", 6)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "A", 8, "H", 12)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "E", 2, "I", 1)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "F", 10, "D", 0)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "J", 3, "A", 9)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "G", 5, "C", 4)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "H", 8, "B", 7)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "F", 0, "E", 5)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "C", 3, "A", 10)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "G", 12, "J", 2)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "D", 11, "B", 6)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "I", 8, "H", 9)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "F", 4, "A", 11)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "B", 5, "C", 2)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "J", 1, "E", 12)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "I", 3, "G", 6)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "H", 0, "D", 7)
        '
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "E", 7, "H", 5)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "A", 12, "B", 11)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "C", 9, "J", 0)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "G", 8, "F", 3)
        bitStr_FDATBits = bitStr_FDATBits & AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(bitStr_CharCodesB, "D", 10, "I", 2)
        '
        retStr_FDATBits = bitStr_FDATBits
        '
        retVal = retStr_FDATBits
        AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs = retVal
    End Function
	
    ''' <summary>
    ''' Returns one bar letter from two bits. Letters A to J select charsBits(0) to charsBits(9).
    ''' Only the first character of each letter argument counts, and letters past J index outside a
    ''' ten-element array.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars(ByRef charsBits() As String, ByVal bytePosStrD As String, ByVal bitPosD As Integer, ByVal bytePosStrA As String, ByVal bitPosA As Integer) As String
        '  -----------------------------------------------------------------------
        '  Purpose - Converts pair of bits to FDAT codes
        '
        '  Input  - byte positions A-J
        '         - bit positions 0-12
        '           Each byte has position A-J and specific bit position to
        '           represent the byte.
        '           For example:
        '             A0 represents first  bit of the first  byte
        '             A1 represents second bit of the first  byte
        '             B0 represents first  bit of the second byte
        '             J12 represents last  bit of the tenth  byte
        '
        '  REMARK: private subroutine
        '  -----------------------------------------------------------------------
        '
        Dim posD As Integer
        Dim posA As Integer
        Dim retStr_FDATBits As String
        Dim bits_DA As String
        '
        retStr_FDATBits = ""
        bits_DA = ""
        '
        bytePosStrD = UCase(bytePosStrD)
        bytePosStrA = UCase(bytePosStrA)
        '
        posD = Asc(bytePosStrD) - Asc("A")
        posA = Asc(bytePosStrA) - Asc("A")
        '
        bits_DA = Mid(charsBits(posD), 13 - bitPosD, 1) & Mid(charsBits(posA), 13 - bitPosA, 1)
        '
        Select Case bits_DA
            Case "00"
                retStr_FDATBits = retStr_FDATBits & "T"
            Case "01"
                retStr_FDATBits = retStr_FDATBits & "A"
            Case "10"
                retStr_FDATBits = retStr_FDATBits & "D"
            Case "11"
                retStr_FDATBits = retStr_FDATBits & "F"
        End Select
        '
        AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs_BitsToBars = retStr_FDATBits
    End Function
	
    ''' <summary>
    ''' UPC-A check digit. Characters at odd positions counted from the left weigh 3 and even
    ''' positions weigh 1; the check digit brings the sum up to a multiple of 10. Example
    ''' 03600029145: 3 × (0+6+0+2+1+5) = 42, plus 3+0+0+9+4 = 16, gives 58, so the check digit is 2.
    ''' Non-digit characters count as 0 through Val.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_UPC_GetCheckDigit(ByVal bdaBCdata As String) As Integer
        '----------------------------------------------------------------------
        '  Purpose - Determine check digit for UPC A type barcode (11 digit code
        '            plus 1 auto generated).
        '
        '  Input  - bdaBCdata = UPC A code (11 numeric digits)
        '
        '  Output - Function = UPC Check Digit (single numeric digit: 0...9)
        '  --------------------------------------------------------------------
        '
        Dim help_appendCD As Integer
        Dim help_abDigitsEven As Boolean
        Dim i As Integer
        Dim help_sumB As Integer
        Dim help_sumA As Integer
        Dim help_divider As Integer
        Dim help_CD As Integer
        '
        'Odd/even digits
        help_appendCD = 0
        help_abDigitsEven = False
        ' Weights are fixed from the left end, so with an input of even length the rightmost digit
        ' weighs 1.
        For i = 1 To Len(bdaBCdata)
            If help_abDigitsEven Then
                help_appendCD = help_appendCD + CInt(Val(Mid(bdaBCdata, i, 1)))
            Else
                help_sumA = help_sumA + CInt(Val(Mid(bdaBCdata, i, 1)))
            End If
            help_abDigitsEven = Not (help_abDigitsEven)
        Next i
        help_sumA = help_sumA * 3
        help_divider = help_sumA + help_appendCD
        help_CD = help_divider Mod 10
        ' A remainder of 0 keeps the check digit at 0 rather than 10.
        If help_CD <> 0 Then
            help_CD = 10 - help_CD
        End If
        AFP2DC_DrawBBC_UPC_GetCheckDigit = help_CD
    End Function
	
    ''' <summary>
    ''' EAN-13 check digit. The rightmost digit weighs 3, alternating with 1 towards the left, so
    ''' the weights follow the right end whatever the length. Example 400638133393: 3 × 23 = 69,
    ''' plus 20, gives 89, so the check digit is 1.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_EAN13_GetCheckDigit(ByVal bdaBCdata As String) As Integer
        '----------------------------------------------------------------------
        '  Purpose - Determine check digit for EAN 13 type barcode
        '            (12 digit code plus 1 auto generated).
        '
        '  Input  - bdaBCdata = EAN 13 code (12 numeric digits)
        '
        '  Output - Function = EAN 13 check digit (single numeric digit: 0...9)
        '  --------------------------------------------------------------------
        '
        Dim help_appendCD As Integer
        Dim help_abDigitsEven As Boolean
        Dim i As Integer
        Dim help_sumB As Integer
        Dim help_sumA As Integer
        Dim help_divider As Integer
        Dim help_CD As Integer
        '
        'Odd/even digits
        help_appendCD = 0
        help_abDigitsEven = False
        For i = Len(bdaBCdata) To 1 Step -1
            If help_abDigitsEven Then
                help_appendCD = help_appendCD + CInt(Val(Mid(bdaBCdata, i, 1)))
            Else
                help_sumA = help_sumA + CInt(Val(Mid(bdaBCdata, i, 1)))
            End If
            help_abDigitsEven = Not (help_abDigitsEven)
        Next i
        help_sumA = help_sumA * 3
        help_appendCD = help_appendCD * 1
        help_divider = help_sumA + help_appendCD
        help_CD = help_divider Mod 10
        If help_CD <> 0 Then
            help_CD = 10 - help_CD
        End If
        AFP2DC_DrawBBC_EAN13_GetCheckDigit = help_CD
    End Function
	
    ''' <summary>
    ''' EAN-5 check value. Weights 3 and 9 alternate starting from the rightmost digit, and the
    ''' result is the sum mod 10 itself, without the 10 − n step. Example 52495: 3 × (5+4+5) = 42,
    ''' plus 9 × (9+2) = 99, gives 141, so the result is 1.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_EAN5_GetCheckDigit(ByVal bdaBCdata As String) As Integer
        '----------------------------------------------------------------------
        '  Purpose - Determine check digit for EAN 5 type barcode
        '            (5 digit code plus 1 auto generated).
        '
        '  Input  - bdaBCdata = EAN 5 code (5 numeric digits)
        '
        '  Output - Function = EAN 5 check digit (single numeric digit: 0...9)
        '  --------------------------------------------------------------------
        '
        Dim help_appendCD As Integer
        Dim help_abDigitsEven As Boolean
        Dim i As Integer
        Dim help_sumB As Integer
        Dim help_sumA As Integer
        Dim help_divider As Integer
        Dim help_CD As Integer
        '
        'Odd/even digits
        help_appendCD = 0
        help_abDigitsEven = False
        For i = Len(bdaBCdata) To 1 Step -1
            If help_abDigitsEven Then
                help_appendCD = help_appendCD + CInt(Val(Mid(bdaBCdata, i, 1)))
            Else
                help_sumA = help_sumA + CInt(Val(Mid(bdaBCdata, i, 1)))
            End If
            help_abDigitsEven = Not (help_abDigitsEven)
        Next i
        help_sumA = help_sumA * 3
        help_appendCD = help_appendCD * 9
        help_divider = help_sumA + help_appendCD
        help_CD = help_divider Mod 10
        AFP2DC_DrawBBC_EAN5_GetCheckDigit = help_CD
    End Function
	
    ''' <summary>
    ''' Code 93 C check value. Values are 0-9 for the digits, 10-35 for A-Z, and 36-42 for - . space
    ''' $ / + %. Weights run 1 to 20 from the rightmost symbol and wrap to 1 after 20; the sum is
    ''' taken mod 47. Example "AB": 11 × 1 + 10 × 2 = 31, check character "V".
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_Code93_GetCheckDigit_C(ByVal bdaBCdata As String, ByRef charBars() As String, ByRef retCheckChar As String, ByRef retCheckInt As Integer, ByRef retCheckBits As String)
        '  -----------------------------------------------------------------------
        '  Purpose - Determine single check character for given bar code data object
        '            (BDA) based on Code 93 "C" type modulo 47 check digit system.
        '
        '  Input  - bdaBCdata - bar code data object (BDA)
        '
        '  Output - retCheckChar (string)  - single check character
        '           retCheckInt (integer)  - integer value of the check character
        '           retCheckBits (string)  - bar/space bit pattern (length=9) for
        '                                    retCheckChar character
        '  -----------------------------------------------------------------------
        '
        Dim bits_start As String
        Dim bits_stop As String
        Dim bits_TR1 As String
        Dim bits_TR2 As String
        Dim bits_EOB As String
        '
        Dim help_abCharValue As Integer
        Dim help_abFound As Boolean
        Dim help_iCheckDigitModulo As Integer
        Dim i As Integer
        Dim help_weightFactor As Integer
        Dim help_sum As Integer
        Dim help_mod As Integer
        Dim j As Integer
        '
        Dim CodeChars(0 To 46) As String
        '
        retCheckChar = ""
        retCheckInt = -1
        retCheckBits = ""
        '
        For i = 0 To 9
            CodeChars(i) = CStr(i)
        Next i
        For i = 10 To Asc("Z") - Asc("A") + 10
            CodeChars(i) = Chr(i + Asc("A") - 10)
        Next i
        CodeChars(36) = "-"
        CodeChars(37) = "."
        CodeChars(38) = " "
        CodeChars(39) = "$"
        CodeChars(40) = "/"
        CodeChars(41) = "+"
        CodeChars(42) = "%"
        '
        'Not used character codes
        CodeChars(43) = ""
        CodeChars(44) = ""
        CodeChars(45) = ""
        CodeChars(46) = ""
        '
        help_weightFactor = 1
        help_abFound = False
        help_sum = 0
        ' Characters above 127 add nothing but still advance the weight.
        For i = Len(bdaBCdata) To 1 Step -1
            help_abFound = False
            ' A shifted character counts as two symbols, the shift and then the letter, each
            ' taking its own weight from the right.
            Dim symbolValues() As Integer = AFP2DC_DrawBBC_Code93_GetSymbolValues(Asc(Mid(bdaBCdata, i, 1)))
            For j = symbolValues.Length - 1 To 0 Step -1
                help_sum = help_sum + (symbolValues(j) * help_weightFactor)
                help_abFound = True
                '
                help_weightFactor = help_weightFactor + 1
                If help_weightFactor > 20 Then help_weightFactor = 1
            Next j
        Next i
        help_iCheckDigitModulo = help_sum Mod 47
        retCheckInt = help_iCheckDigitModulo
        '
        bits_start = "100100110"
        bits_stop = "111011010"
        bits_TR1 = "111010110"
        bits_EOB = "100110010"
        '
        Select Case retCheckInt
            Case 0 To 42
                retCheckChar = CodeChars(retCheckInt)
                retCheckBits = charBars(Asc(retCheckChar))
            Case 43
                retCheckChar = ""
                retCheckBits = bits_start
            Case 44
                retCheckChar = ""
                retCheckBits = bits_stop
            Case 45
                retCheckChar = ""
                retCheckBits = bits_TR1
            Case 46 '(EOB) 
                retCheckChar = ""
                retCheckBits = bits_EOB
        End Select
        '
    End Sub
	
    ''' <summary>
    ''' Code 93 K check value. The C value enters with weight 1, as if it were the rightmost
    ''' character. Data weights then run 2 to 15 from the rightmost data symbol and wrap to 1,
    ''' and the sum is taken mod 47. Example "AB" with C = 31: 31 + 11 × 2 + 10 × 3 = 83, and 83 mod
    ''' 47 = 36, check character "-". checkIntC must be retCheckInt from the C routine.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_Code93_GetCheckDigit_K(ByVal bdaBCdata As String, ByRef charBars() As String, ByVal checkIntC As Integer, ByRef retCheckChar As String, ByRef retCheckInt As Integer, ByRef retCheckBits As String)
        '  --------------------------------------------------------------------------------
        '  Purpose - Determine double check character for given bar code data object (BDA)
        '            based on Code 93 "K" type modulo 47 double check digit system.
        '
        '  Input  - bdaBCdata - bar code data object (BDA)
        '           checkIntC - integer check digit value of the first check digit "C"
        '
        '  Output - retCheckChar (string)  - single check character
        '           retCheckInt (integer)  - integer value of the check character
        '           retCheckBits (string)  - bar/space bit pattern (length=9) for
        '                                    retCheckChar character
        '  --------------------------------------------------------------------------------
        '
        Dim bits_start As String
        Dim bits_stop As String
        Dim bits_TR1 As String
        Dim bits_TR2 As String
        Dim bits_EOB As String
        '
        Dim help_abCharValue As Integer
        Dim help_abFound As Boolean
        Dim help_iCheckDigitModulo As Integer
        Dim i As Integer
        Dim help_weightFactor As Integer
        Dim help_sum As Integer
        Dim help_mod As Integer
        Dim j As Integer
        '
        Dim CodeChars(0 To 46) As String
        '
        retCheckChar = ""
        retCheckInt = -1
        retCheckBits = ""
        '
        For i = 0 To 9
            CodeChars(i) = CStr(i)
        Next i
        For i = 10 To Asc("Z") - Asc("A") + 10
            CodeChars(i) = Chr(i + Asc("A") - 10)
        Next i
        CodeChars(36) = "-"
        CodeChars(37) = "."
        CodeChars(38) = " "
        CodeChars(39) = "$"
        CodeChars(40) = "/"
        CodeChars(41) = "+"
        CodeChars(42) = "%"
        '
        'Not used character codes
        CodeChars(43) = ""
        CodeChars(44) = ""
        CodeChars(45) = ""
        CodeChars(46) = ""
        '
        help_weightFactor = 2
        ' Starting the sum at checkIntC is the weight-1 term for the C value.
        help_sum = checkIntC
        For i = Len(bdaBCdata) To 1 Step -1
            Dim symbolValues() As Integer = AFP2DC_DrawBBC_Code93_GetSymbolValues(Asc(Mid(bdaBCdata, i, 1)))
            For j = symbolValues.Length - 1 To 0 Step -1
                help_sum = help_sum + (symbolValues(j) * help_weightFactor)
                '
                help_weightFactor = help_weightFactor + 1
                If help_weightFactor > 15 Then help_weightFactor = 1
            Next j
        Next i
        help_iCheckDigitModulo = help_sum Mod 47
        retCheckInt = help_iCheckDigitModulo
        '
        bits_start = "100100110"
        bits_stop = "111011010"
        bits_TR1 = "111010110"
        bits_EOB = "100110010"
        '
        Select Case retCheckInt
            Case 0 To 42
                retCheckChar = CodeChars(retCheckInt)
                retCheckBits = charBars(Asc(retCheckChar))
            Case 43
                retCheckChar = ""
                retCheckBits = bits_start
            Case 44
                retCheckChar = ""
                retCheckBits = bits_stop
            Case 45
                retCheckChar = ""
                retCheckBits = bits_TR1
            Case 46 '(EOB) 
                retCheckChar = ""
                retCheckBits = bits_EOB
        End Select
        '
    End Sub
	
    ''' <summary>
    ''' Symbol values for one data character in drawn order. A shifted character gives the shift
    ''' value (43-46 for $ % / +) followed by the letter value.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_Code93_GetSymbolValues(ByVal ch As Integer) As Integer()
        Select Case ch
            Case 0 : Return {44, 30}
            Case 1 To 26 : Return {43, ch + 9}
            Case 27 To 31 : Return {44, ch - 17}
            Case 32 : Return {38}
            Case 33 To 44 : Return {45, ch - 23}
            Case 45 : Return {36}
            Case 46 : Return {37}
            Case 47 : Return {45, 24}
            Case 48 To 57 : Return {ch - 48}
            Case 58 : Return {45, 35}
            Case 59 To 63 : Return {44, ch - 44}
            Case 64 : Return {44, 31}
            Case 65 To 90 : Return {ch - 55}
            Case 91 To 95 : Return {44, ch - 71}
            Case 96 : Return {44, 32}
            Case 97 To 122 : Return {46, ch - 87}
            Case 123 To 127 : Return {44, ch - 98}
            Case Else : Return {0}
        End Select
    End Function
	
    ''' <summary>
    ''' RM4SCC check character. The string is read in groups of four letters weighted 4, 2, 1, 0. T
    ''' adds to count_Spaces, B adds to count_Bars, F adds to both, and M or any other letter adds
    ''' to neither. Both sums are taken mod 6 and pick the row and column of a 6 × 6 table. Example
    ''' "TMBF": spaces 4, bars 1, result "I".
    ''' </summary>
    Private Function AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar(ByVal tbmfBitString As String) As String
        '  --------------------------------------------------------------------------------
        '  Purpose - Determine check digit character based on TBMF bit/bar pattern using
        '            square root of 36 system.
        '            (1 bit = "T", 0 bit = "M", Bar = "B", Space = "F")
        '
        '  Input  - tbmfBitString (bit/bar pattern)
        '
        '  Output - Function returns check digit character
        '  --------------------------------------------------------------------------------
        '
        Dim count_Bars As Integer
        Dim count_Spaces As Integer
        Dim i As Integer
        Dim j As Integer
        Dim bitPos(0 To 3) As Integer
        '
        bitPos(0) = 4
        bitPos(1) = 2
        bitPos(2) = 1
        bitPos(3) = 0
        '
        count_Bars = 0
        count_Spaces = 0
        '
        'loop through data codes
        For i = 1 To Len(tbmfBitString) Step 4
            'loop for one data code
            For j = 0 To 3
                Select Case Mid(tbmfBitString, (i + j), 1)
                    Case "T" '1 bit
                        count_Spaces = count_Spaces + bitPos(j)
                    Case "M" '0 bit
                    Case "B" 'Bar
                        count_Bars = count_Bars + bitPos(j)
                    Case "F" 'Space
                        count_Spaces = count_Spaces + bitPos(j)
                        count_Bars = count_Bars + bitPos(j)
                End Select
            Next j
        Next i
        '
        count_Spaces = count_Spaces Mod 6
        count_Bars = count_Bars Mod 6
        '
        AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = ""
        Select Case count_Spaces
            Case 0
                Select Case count_Bars
                    Case 0 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "Z"
                    Case 1 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "U"
                    Case 2 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "V"
                    Case 3 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "W"
                    Case 4 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "X"
                    Case 5 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "Y"
                End Select
            Case 1
                Select Case count_Bars
                    Case 0 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "5"
                    Case 1 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "0"
                    Case 2 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "1"
                    Case 3 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "2"
                    Case 4 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "3"
                    Case 5 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "4"
                End Select
            Case 2
                Select Case count_Bars
                    Case 0 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "B"
                    Case 1 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "6"
                    Case 2 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "7"
                    Case 3 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "8"
                    Case 4 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "9"
                    Case 5 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "A"
                End Select
            Case 3
                Select Case count_Bars
                    Case 0 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "H"
                    Case 1 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "C"
                    Case 2 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "D"
                    Case 3 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "E"
                    Case 4 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "F"
                    Case 5 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "G"
                End Select
            Case 4
                Select Case count_Bars
                    Case 0 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "N"
                    Case 1 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "I"
                    Case 2 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "J"
                    Case 3 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "K"
                    Case 4 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "L"
                    Case 5 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "M"
                End Select
            Case 5
                Select Case count_Bars
                    Case 0 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "T"
                    Case 1 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "O"
                    Case 2 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "P"
                    Case 3 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "Q"
                    Case 4 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "R"
                    Case 5 : AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar = "S"
                End Select
        End Select
    End Function
	
    ''' <summary>
    ''' MSI modulo 10 check digit. Starting with the rightmost digit, every other digit is doubled
    ''' and the digits of the product are added (7 × 2 = 14 counts 5); the others add as they are.
    ''' The check digit brings the total to a multiple of 10. Example 1234567: 5 + 1 + 6 + 2 = 14,
    ''' plus 6 + 4 + 2 = 12, gives 26, so the check digit is 4.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(ByVal bdaBCdata As String) As Integer
        '----------------------------------------------------------------------
        '  Purpose - Determine check digit for MSI type barcode based
        '            on IBM's modulo 10 algorithm.
        '            (combined even digits are multiplied by 2 first)
        '  Input  - bdaBCdata = MSI code
        '
        '  Output - Function = MSI check digit (single numeric digit: 0...9)
        '  --------------------------------------------------------------------
        '
        Dim ibmMod As Integer
        Dim sum_D1 As Integer
        Dim D1 As Integer
        Dim help_sum As Integer
        Dim Modulo As Integer
        Dim char_ As String
        Dim isOdd As Boolean
        '
        Dim i As Integer
        '
        ibmMod = 10
        isOdd = True
        char_ = ""
        '
        For i = Len(bdaBCdata) To 1 Step -1
            If isOdd Then
                char_ = CStr(CInt(Val(Mid(bdaBCdata, i, 1))) * 2)
                ' A doubled digit is at most 18, so one or two characters cover every case.
                If Len(char_) = 2 Then
                    sum_D1 = sum_D1 + CInt(Val(Mid(char_, 1, 1)))
                    sum_D1 = sum_D1 + CInt(Val(Mid(char_, 2, 1)))
                Else
                    sum_D1 = sum_D1 + CInt(Val(Mid(char_, 1, 1)))
                End If
            Else
                D1 = D1 + CInt(Val(Mid(bdaBCdata, i, 1)))
            End If
            isOdd = Not (isOdd)
        Next i
        help_sum = D1 + sum_D1
        Modulo = help_sum Mod ibmMod
        If Modulo <> 0 Then
            Modulo = ibmMod - Modulo
        End If
        AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10 = Modulo
    End Function
	
    ''' <summary>
    ''' Code 39 modulo 43 check value. It uses the same value table as Code 93 for 0 to 42. Values
    ''' are summed without weights, mod 43.
    ''' Example "AB": 10 + 11 = 21, giving "L". Any remainder 0 to 42 has a character, so
    ''' retCheckChar is never empty here; charBars must be indexable up to 90.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_Code39_GetCheckDigit(ByVal bdaBCdata As String, ByRef charBars() As String, ByRef retCheckChar As String, ByRef retCheckInt As Integer, ByRef retCheckBits As String)
        '  -----------------------------------------------------------------------
        '  Purpose - Determine check character for given bar code data object
        '            (BDA) based on Code 39 type modulo 43 check digit system.
        '
        '  Input  - bdaBCdata - bar code data object (BDA)
        '
        '  Output - retCheckChar (string)  - single check character
        '           retCheckInt (integer)  - integer value of the check character
        '           retCheckBits (string)  - bar/space bit pattern (length=9) for
        '                                    retCheckChar character
        '  -----------------------------------------------------------------------
        '
        Dim help_abCharValue As Integer
        Dim help_abFound As Boolean
        Dim help_iCheckDigitModulo As Integer
        Dim i As Integer
        Dim help_weightFactor As Integer
        Dim help_sum As Integer
        Dim help_mod As Integer
        Dim j As Integer
        '
        Dim CodeChars(0 To 46) As String
        '
        retCheckChar = ""
        retCheckInt = -1
        retCheckBits = ""
        '
        For i = 0 To 9
            CodeChars(i) = CStr(i)
        Next i
        For i = 10 To Asc("Z") - Asc("A") + 10
            CodeChars(i) = Chr(i + Asc("A") - 10)
        Next i
        CodeChars(36) = "-"
        CodeChars(37) = "."
        CodeChars(38) = " "
        CodeChars(39) = "$"
        CodeChars(40) = "/"
        CodeChars(41) = "+"
        CodeChars(42) = "%"
        '
        help_weightFactor = 1
        help_abFound = False
        help_sum = 0
        '
        For i = Len(bdaBCdata) To 1 Step -1
            help_abFound = False
            ' A shifted character adds its shift symbol ($ 39, % 42, / 40, + 41) and its letter.
            For Each j In AFP2DC_DrawBBC_Code93_GetSymbolValues(Asc(Mid(bdaBCdata, i, 1)))
                help_sum = help_sum + If(j > 42, CInt(Choose(j - 42, 39, 42, 40, 41)), j)
                help_abFound = True
            Next j
            help_weightFactor = help_weightFactor + 1
            If help_weightFactor > 20 Then
                help_weightFactor = 1
            End If
        Next i
        '
        help_iCheckDigitModulo = help_sum Mod 43
        retCheckInt = help_iCheckDigitModulo
        '
        retCheckChar = CodeChars(retCheckInt)
        retCheckBits = charBars(Asc(retCheckChar))
        '
    End Sub
	
    ''' <summary>
    ''' Weights 2 to 7 from the rightmost digit, repeating. Returns the remainder mod 11 unchanged,
    ''' so the value lies in 0 to 10. Example 1234567: 14+18+20+20+18+14+2 = 106, and 106 mod 11 =
    ''' 7.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM11remainder(ByVal bdaBCdata As String) As Integer
        '----------------------------------------------------------------------
        '  Purpose - Determine check digit for MSI type barcode based
        '            on IBM's modulo 11 remainder algorithm.
        '  Input  - bdaBCdata = MSI code
        '
        '  Output - Function = MSI check digit (single numeric digit: 0...9)
        '  --------------------------------------------------------------------
        '
        Dim ibmMod As Integer
        Dim sum_D As Integer
        Dim i As Integer
        Dim Modulo As Integer
        Dim val_i As Integer
        Dim char_ As String
        '
        ibmMod = 11
        sum_D = 0
        val_i = 2
        char_ = ""
        '
        For i = Len(bdaBCdata) To 1 Step -1
            sum_D = sum_D + CInt(Val(Mid(bdaBCdata, i, 1)) * val_i)
            val_i = val_i + 1
            If val_i > 7 Then val_i = 2
        Next i
        Modulo = sum_D Mod ibmMod
        AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM11remainder = Modulo
    End Function
	
    ''' <summary>
    ''' Weights 2 to 9 from the rightmost digit, repeating. Returns the remainder mod 11 unchanged,
    ''' 0 to 10. Example 1234567: 14+18+20+20+18+14+8 = 112, giving 2.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_MSI_GetCheckDigit_NCR11remainder(ByVal bdaBCdata As String) As Integer
        '----------------------------------------------------------------------
        '  Purpose - Determine check digit for MSI type barcode based
        '            on New Cash Register Corporation (NCR)
        '            modulo 11 remainder algorithm.
        '  Input  - bdaBCdata = MSI code
        '
        '  Output - Function = MSI check digit (single numeric digit: 0...9)
        '  --------------------------------------------------------------------
        '
        Dim ncrModulo As Integer
        Dim sum_D As Integer
        Dim i As Integer
        Dim Modulo As Integer
        Dim val_i As Integer
        Dim char_ As String
        '
        ncrModulo = 11
        sum_D = 0
        val_i = 2
        char_ = ""
        '
        For i = Len(bdaBCdata) To 1 Step -1
            sum_D = sum_D + CInt(Val(Mid(bdaBCdata, i, 1)) * val_i)
            val_i = val_i + 1
            If val_i > 9 Then val_i = 2
        Next i
        '
        Modulo = sum_D Mod ncrModulo
        '
        AFP2DC_DrawBBC_MSI_GetCheckDigit_NCR11remainder = Modulo
    End Function
	
    ''' <summary>
    ''' Only bars carry data; every gap is one narrow width. Each digit is five bars, "1" wide and
    ''' "0" narrow. The start is wide, wide, narrow and the stop is wide, narrow, wide. retWidth and
    ''' retHeight return the drawn size in device pixels.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_2of5ind(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        '----------------------------------------------------------------------
        '
        '  Purpose - Draw industrial 2 of 5 barcode.
        '
        '  Input   barcodeDC - Device context for drawing of the barcode
        '          bdaBCdata - barcode data to be drawn
        '
        Dim barElementHeight As Double
        Dim narrowBarWidth As Double
        Dim wideBarWidth As Double
        Dim MOD_MODULE_WIDTH As Double
        Dim bars2off5() As String
        Dim help_bdaBarPattern As String
        Dim help_curChar As Integer
        Dim i As Integer
        Dim bits_start As String
        Dim bits_stop As String
        Dim bits_Even As String
        Dim bits_Odd As String
        Dim help_CD As Integer
        Dim Modulo As Integer
        Dim curPosX As Double
        Dim curPosY As Double
        Dim abModuleBar As Boolean
        '
        If bddElementHeightMult = &HFFFF& Then bddElementHeightMult = 1
        If (bddElementHeight_Inches = &HFFFF&) Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.24 '6mm in Inches
        End If
        If (bddWideToNarrowRatio = &HFFFF&) Then bddWideToNarrowRatio = 3 '3 is default value according to manual
        If (bddModuleWidth_Inches = &HFF) Then bddModuleWidth_Inches = 0.01 '1/100 of inch
        barElementHeight = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        narrowBarWidth = CInt(bddModuleWidth_Inches * bddDPIx)
        wideBarWidth = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        '
        ReDim bars2off5(255)
        bars2off5(AscW("0")) = "00110"
        bars2off5(AscW("1")) = "10001"
        bars2off5(AscW("2")) = "01001"
        bars2off5(AscW("3")) = "11000"
        bars2off5(AscW("4")) = "00101"
        bars2off5(AscW("5")) = "10100"
        bars2off5(AscW("6")) = "01100"
        bars2off5(AscW("7")) = "00011"
        bars2off5(AscW("8")) = "10010"
        bars2off5(AscW("9")) = "01010"
        '
        Select Case bddModifier
            Case 1
                'implied decimal point
            Case 2
                help_CD = AFP2DC_DrawBBC_EAN13_GetCheckDigit(bdaBCdata)
                bdaBCdata = bdaBCdata & CStr(help_CD)
        End Select
        '
        help_bdaBarPattern = ""
        help_curChar = 0
        '
        For i = 1 To Len(bdaBCdata)
            help_curChar = Asc(Mid(bdaBCdata, i, 1))
            ' The space after each digit is a separator only. It draws nothing unless debug marks
            ' are on, and it does not move x.
            help_bdaBarPattern = help_bdaBarPattern & bars2off5(help_curChar) & " "
        Next i
        '
        help_bdaBarPattern = Trim(help_bdaBarPattern)
        help_bdaBarPattern = "110" & " " & help_bdaBarPattern & " " & "101"
        curPosX = 0
        curPosX = bddXpos
        curPosY = bddYpos
        abModuleBar = True
        '
        For i = 1 To Len(help_bdaBarPattern)
            Select Case Mid(help_bdaBarPattern, i, 1)
                Case " "
                    'Just render spot labels
                    If showDebugMarks = True Then
                        modDC.hDC_DrawRect(barcodeDC, CInt(curPosX), CInt(curPosY) - 30, CInt(curPosX + 2) - 1, CInt(curPosY + barElementHeight) + 30, RGB(255, 0, 0), False)
                    End If
                Case "0"
                    modDC.hDC_DrawRect(barcodeDC, CInt(curPosX), CInt(curPosY), CInt(curPosX + narrowBarWidth) - 1, CInt(curPosY + barElementHeight), bddColor, False)
                    ' Each bar is followed by one narrow gap, so "0" advances 2 × narrow and "1"
                    ' advances wide + narrow.
                    curPosX = curPosX + narrowBarWidth + narrowBarWidth
                Case "1"
                    modDC.hDC_DrawRect(barcodeDC, CInt(curPosX), CInt(curPosY), CInt(curPosX + wideBarWidth) - 1, CInt(curPosY + barElementHeight), bddColor, False)
                    curPosX = curPosX + wideBarWidth + narrowBarWidth
            End Select
        Next i
        '
        retWidth = curPosX - bddXpos
        retHeight = barElementHeight
        '
    End Sub
End Class
