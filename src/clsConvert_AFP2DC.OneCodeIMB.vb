' Encodes a digit string into a sequence of four-state bar letters and draws it as rectangles on a
' device context. GetFDAT packs the routing digits into an offset number and folds in the first
' two tracking digits. It then extends the value digit by digit as a binary string of '0' and '1'
' characters, because the full value is larger than a Long can hold. That string and its CRC from
' GetCRC go to BitsToCodeWords, whose ten codewords pass to CodeWordsToCharCodes for 13-bit table
' lookup and CRC-driven inversion before CharCodesToFDATs turns them into bar letters. The drawing
' routine maps each letter A, D, T or F to a bar of a given vertical extent.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Friend Class clsConvert_AFP2DC

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '''                      BBC - OneCodeIMB
    Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(ByVal inpStr1 As String, ByVal divVal As Integer, ByRef retRemainder As Integer) As String
        ' implemented as simple repetitious substraction
        ' of inpStr1 by divVal
        Dim retVal1, retVal2 As Integer
        ' Long division of a binary string by a small integer, returning the quotient bits and
        ' setting retRemainder. The window always starts at the first character and grows by one
        ' bit per pass. Whenever its value reaches the divisor, the divisor is subtracted in
        ' place, so the window's leading bits hold only the running remainder and its value stays
        ' below twice the divisor, small enough for Bin2Dec_INT. Example 13 (1101) by 3 (11):
        ' window 11 gives 1 and leaves 0001, then windows 000 and 0001 give 0 and 0, so the
        ' quotient is 100 (4) with remainder 1.
        Dim CntA, CntB, startPos, lenInpA As Integer
        Dim tmpStrA, retStr, retContent As String
        Dim fourCondTest, fourCondTestPrev As Boolean

        Dim retNeg As Boolean ' dummy
        retContent = "00000000"
        startPos = 0
        retStr = ""
        fourCondTest = False

        ' Both operands lose their leading zeros so that the first window has exactly the
        ' divisor's significant bit count; the byte padding from Dec2Bin_INT and the leading zeros
        ' of an earlier quotient would otherwise shift it.
        tmpStrA = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(divVal, False)
        Do While (Left(tmpStrA, 1) = "0")
            tmpStrA = Mid(tmpStrA, 2)
        Loop
        Do While (Left(inpStr1, 1) = "0")
            inpStr1 = Mid(inpStr1, 2)
        Loop

        Dim tmpStrC, tmpStrD As String
        Dim tmpStrB, CntC, CntD, IntermediateVal As Integer
        Dim substrA, substrB, substrC As String
        tmpStrC = ""

        substrA = tmpStrA
        substrB = inpStr1
        CntD = Len(substrA)
        CntC = Len(substrB)

        retVal1 = 0 ' dummy
        retVal2 = divVal
        CntA = 1
        Do
            ' The window length is CntA+CntD-1. If the dividend is shorter than the divisor, Mid
            ' returns the whole string, a single 0 quotient bit is emitted and the whole input
            ' becomes the remainder.
            tmpStrB = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(Mid(substrB, 1, CntA + CntD - 1))
            If (tmpStrB >= retVal2) Then
                tmpStrD = AFP2DC_DrawBBC_OneCodeIMB_BinStr_SubtractBin(Mid(substrB, 1, CntA + CntD - 1), substrA, retNeg)
                ' SubtractBin pads its result to a multiple of eight characters, so Right trims it
                ' back to the window length before it overwrites the window's characters in place.
                Mid(substrB, 1, CntA + CntD - 1) = Right(tmpStrD, CntA + CntD - 1)
                tmpStrC = tmpStrC & "1"
            Else
                tmpStrC = tmpStrC & "0"
            End If
            CntA = CntA + 1
            ' The loop ends once the window would run past the dividend, so the quotient has
            ' Len(dividend)-Len(divisor)+1 bits, possibly with leading zeros that the next call
            ' strips.
            If ((CntA + CntD - 1) > CntC) Then
                Exit Do
            End If
        Loop

        ' After the last window the bits left in substrB are the remainder, since the subtractions
        ' have zeroed everything above it.
        IntermediateVal = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(substrB)
        retRemainder = IntermediateVal
        retContent = tmpStrC

        AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt = retContent
    End Function

    ''' <summary>
    ''' Ripple-carry addition of two binary strings. Both are left-padded with zeros to equal
    ''' length, digits are summed from the right with the carry kept as a string, a final carry
    ''' becomes a new leading 1, and the result is left-padded to a multiple of eight characters.
    ''' Example 11 + 1: the operands become 11 and 01, each column gives 0 with carry 1, so the sum
    ''' is 100, returned as 00000100.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddBin(ByVal inpStr1 As String, ByVal inpStr2 As String) As String
        ' Addition: start from the last char of the two
        ' binary string and perform the addition. Check for
        ' carrier
        Dim retVal1 As String
        Dim tmpStr As String
        Dim CntA, Len1, Len2, CntB As Integer
        Dim tmpChar As String
        tmpStr = ""
        Len1 = Len(inpStr1)
        Len2 = Len(inpStr2)
        Dim tmpVal As Integer

        If Len1 > Len2 Then inpStr2 = New String("0", Len1 - Len2) & inpStr2
        If Len2 > Len1 Then inpStr1 = New String("0", Len2 - Len1) & inpStr1
        CntB = Len(inpStr1)

        Dim retStr As String
        retStr = ""
        Dim tmpCnt As String
        tmpCnt = "0"
        For CntA = CntB To 1 Step -1
            ' Digits are read with Val, so a non-numeric character counts as 0; for '0'/'1' input
            ' the digit sum plus carry is 0 to 3, which the four cases cover.
            tmpVal = CInt(Val(Mid(inpStr1, CntA, 1))) + CInt(Val(Mid(inpStr2, CntA, 1)))
            Select Case tmpVal + CInt(Val(tmpCnt))
                Case 0
                    tmpStr = "0" & tmpStr
                    tmpCnt = "0"
                Case 1
                    tmpStr = "1" & tmpStr
                    tmpCnt = "0"
                Case 2
                    tmpStr = "0" & tmpStr
                    tmpCnt = "1"
                Case 3
                    tmpStr = "1" & tmpStr
                    tmpCnt = "1"
            End Select
        Next CntA
        If tmpCnt = "1" Then tmpStr = tmpCnt & tmpStr

        ' Make sure that the bin string is divisible by 8
        If Len(tmpStr) Mod 8 <> 0 Then
            tmpStr = New String("0", 8 - Len(tmpStr) Mod 8) & tmpStr
        End If

        retVal1 = tmpStr

        AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddBin = retVal1
    End Function

    ''' <summary>
    ''' Raises numVal to expoVal by repeated Mult2 multiplication starting from 1, so an exponent of
    ''' 0 returns 1 without looping and each further step costs one field multiplication.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(ByVal numVal As Byte, ByVal expoVal As Byte, ByVal moduloVal As Integer) As Integer
        Dim CntA As Integer
        Dim tmpRes As Byte

        If expoVal = 0 Then
            AFP2DC_DrawBBC_DataMatrix_Galois_Exponent = 1
        Else
            tmpRes = 1
            For CntA = 1 To expoVal
                tmpRes = AFP2DC_DrawBBC_DataMatrix_Galois_Mult2(tmpRes, numVal, moduloVal)
            Next
            AFP2DC_DrawBBC_DataMatrix_Galois_Exponent = tmpRes
        End If
    End Function

    ''' <summary>
    ''' Ordinary integer product followed by Mod moduloVal, not the carry-less product of Mult2; a
    ''' moduloVal of 0 raises a division error.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_Galois_Mult(ByVal numVal As Integer, ByVal multVal As Integer, ByVal moduloVal As Integer) As Integer
        Dim tmpVal, retVal As Integer
        tmpVal = numVal * multVal
        retVal = tmpVal Mod moduloVal

        AFP2DC_DrawBBC_DataMatrix_Galois_Mult = retVal
    End Function

    ''' <summary>
    ''' Carry-less byte multiplication by shift and add. For each of the eight bits of multValB, a
    ''' set low bit XORs the current numValA into the result; numValA is then doubled and, if its
    ''' top bit was shifted out, reduced by XOR with &amp;H1B. Example &amp;H80 times 2: the first
    ''' pass only shifts &amp;H80 to 0 and XORs in &amp;H1B, and the second pass adds that, giving
    ''' &amp;H1B.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_Galois_Mult2(ByVal numValA As Byte, ByVal multValB As Byte, ByVal moduloVal As Integer) As Byte
        Dim retVal As Byte
        Dim doModulo As Boolean
        Dim CntA As Integer

        retVal = 0
        doModulo = False

        For CntA = 0 To 7
            ' if LSB in multValB = 1 then XOR subtotal with numValA
            If (multValB And 1) = 1 Then
                retVal = retVal Xor numValA
            End If

            ' The top bit must be sampled before the shift, because shifting a Byte left discards
            ' it.
            doModulo = ((numValA And 128) = 128)

            numValA = numValA << 1

            If (doModulo = True) Then
                ' &H1B is the low byte of the reduction polynomial &H11B; its x^8 term is the bit
                ' that the Byte shift already dropped.
                numValA = numValA Xor &H1B 'get modulo&255
            End If

            multValB = multValB >> 1
        Next

        AFP2DC_DrawBBC_DataMatrix_Galois_Mult2 = retVal
    End Function

    ''' <summary>
    ''' Field addition is XOR, so adding a value to itself gives 0 and subtraction is the same
    ''' operation.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_DataMatrix_Galois_Add(ByVal numVal As Integer, ByVal addVal As Integer) As Integer
        Dim retVal As Integer
        retVal = numVal Xor addVal
        AFP2DC_DrawBBC_DataMatrix_Galois_Add = retVal
    End Function

    ''' <summary>
    ''' Subtracts inpStr2 from inpStr1 digit by digit from the right after left-padding both to
    ''' equal length. A digit difference of -1 writes 1 and borrows by scanning left in inpStr1,
    ''' turning 0s into 1s until a 1 becomes 0. retNegative reflects the last borrow: it is True
    ''' when that borrow found no 1 and ran off the top. Example 100 - 1: the last digit borrows,
    ''' the minuend becomes 011, and the result is 00000011.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_SubtractBin(ByVal inpStr1 As String, ByVal inpStr2 As String, ByRef retNegative As Boolean) As String
        ' Subtraction: start from the last char and perform
        ' substraction. Check for carriers
        Dim retVal1 As String
        Dim tmpStr As String
        Dim CntA, CntB, Len1, Len2, CntC As Integer
        Dim tmpChar As String
        tmpStr = ""
        Len1 = Len(inpStr1)
        Len2 = Len(inpStr2)
        Dim tmpVal As Integer

        If Len1 > Len2 Then inpStr2 = New String("0", Len1 - Len2) & inpStr2
        If Len2 > Len1 Then inpStr1 = New String("0", Len2 - Len1) & inpStr1
        CntB = Len(inpStr1)

        Dim retStr As String
        retStr = ""
        Dim negative As Boolean
        negative = False
        For CntA = CntB To 1 Step -1
            Select Case (CInt(Val(Mid(inpStr1, CntA, 1))) - CInt(Val(Mid(inpStr2, CntA, 1))))
                Case 0
                    tmpStr = "0" & tmpStr
                Case 1
                    tmpStr = "1" & tmpStr
                Case -1
                    tmpStr = "1" & tmpStr
                    negative = True
                    ' The borrow edits this method's own copy of inpStr1 (passed ByVal), so digits
                    ' further left are compared against the already decremented minuend.
                    For CntC = CntA - 1 To 1 Step -1
                        If Mid(inpStr1, CntC, 1) = "1" Then
                            Mid(inpStr1, CntC, 1) = "0"
                            negative = False
                            Exit For
                        Else
                            Mid(inpStr1, CntC, 1) = "1"
                        End If
                    Next CntC
            End Select
        Next CntA

        ' Make sure that the bin string is divisible by 8
        If Len(tmpStr) Mod 8 <> 0 Then
            tmpStr = New String("0", 8 - Len(tmpStr) Mod 8) & tmpStr
        End If

        retNegative = negative

        retVal1 = tmpStr

        AFP2DC_DrawBBC_OneCodeIMB_BinStr_SubtractBin = retVal1
    End Function

    ''' <summary>
    ''' Adds an Integer to a binary string by converting it with Dec2Bin_INT and handing both to
    ''' AddBin, so the result is likewise padded to a multiple of eight characters.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddInt(ByVal inpStr1 As String, ByVal addInt As Integer) As String
        Dim retVal As String
        Dim retStr, tmpStr As String
        retStr = ""
        tmpStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(addInt)

        retStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddBin(inpStr1, tmpStr)
        retVal = retStr

        AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddInt = retVal
    End Function

    ''' <summary>
    ''' Mirrors the sixteen bits. Each pass shifts y left and moves the lowest remaining bit of
    ''' inpVal into its bottom, so bit 0 ends at bit 15: 1 becomes &amp;H8000 and &amp;H8000 becomes
    ''' 1.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_ReverseUShort(ByVal inpVal As UInt16) As UInt16
        Dim retVal As UInt16
        Dim x, y As UInt16
        Dim CntA As Integer

        y = 0
        For CntA = 0 To 15
            y = y << 1
            y = y Or (inpVal And 1)
            inpVal = inpVal >> 1     ' shift the bits to the right
        Next CntA

        retVal = y

        AFP2DC_DrawBBC_OneCodeIMB_ReverseUShort = retVal
    End Function

    ''' <summary>
    ''' Fills retTable with every 13-bit value that has exactly inpN set bits. Each value and its
    ''' 13-bit mirror image are stored side by side from the front, while values equal to their own
    ''' mirror fill from the back. The mirror is the 16-bit reversal shifted right by 3; a value
    ''' whose mirror is smaller is skipped because it was already stored as that mirror's partner.
    ''' For inpN 2, value 3 pairs with 6144 and 4097 goes to the back. Returns True when the two
    ''' fill positions meet exactly.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes_BuildTableNof13(ByRef retTable() As Integer, ByVal inpN As Integer, ByVal inpTableLength As Integer) As Boolean
        Dim retVal As Boolean
        Dim numCnt As UInt16
        Dim CntA, CntB, Cnt1, Cnt2, bitCnt As Integer
        Dim x, y As UInt16

        Cnt1 = 0
        Cnt2 = inpTableLength - 1
        numCnt = 0

        Do
            bitCnt = 0
            For CntA = 0 To 12
                ' Only bits 0 to 12 are counted; numCnt stays at or below 8191 inside the loop, so
                ' this is its full bit count.
                If (numCnt And (1 << CntA)) <> 0 Then bitCnt = bitCnt + 1
            Next CntA

            If (bitCnt = inpN) Then
                y = AFP2DC_DrawBBC_OneCodeIMB_ReverseUShort(numCnt) >> 3
                If y = numCnt Then
                    retTable(Cnt2) = numCnt
                    Cnt2 = Cnt2 - 1
                ElseIf y > numCnt Then
                    retTable(Cnt1) = numCnt
                    Cnt1 = Cnt1 + 1
                    retTable(Cnt1) = y
                    Cnt1 = Cnt1 + 1
                End If
            End If
            ' numCnt is a UInt16, so it can reach 8192 and end the loop after the last 13-bit
            ' value.
            numCnt = numCnt + 1
        Loop While numCnt <= 8191
        ' check if it goes as far as specified (11 bits=2047 / 12 bits=4095 / 13 bits=8191)

        ' If after checks for mirror images result is shorter than required,
        ' return false
        If Cnt1 <> Cnt2 + 1 Then
            retVal = False
        Else
            retVal = True
        End If

        AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes_BuildTableNof13 = retVal
    End Function


    ''' <summary>
    ''' Maps each codeword to a 13-bit character. Values 0 to 1286 index the table of values with
    ''' five bits set, and values from 1287 upward index the table of values with two bits set after
    ''' subtracting 1287. The low ten bits of the CRC then decide which characters are inverted.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes(ByRef inpCodeWords() As Integer, ByRef retCharCodes() As UInt16, ByVal inpCRCvalInt As Integer)
        Dim CntA, CntB, CntC As Integer
        Dim tmpStrA, tmpStrB As String
        Dim num13bitsTable() As Integer
        Dim num2bitsTable() As Integer

        num13bitsTable = New Integer(1286) {}
        num2bitsTable = New Integer(77) {}

        ' Both tables are rebuilt on every call. Their lengths, 1287 and 78, equal the number of
        ' ways to choose 5 and 2 of 13 bits, so each table fills exactly.
        Call AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes_BuildTableNof13(num13bitsTable, 5, num13bitsTable.Length)
        Call AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes_BuildTableNof13(num2bitsTable, 2, num2bitsTable.Length)

        CntC = inpCodeWords.Length
        ReDim retCharCodes(CntC - 1)
        For CntB = 0 To CntC - 1
            If inpCodeWords(CntB) <= 1286 Then
                retCharCodes(CntB) = num13bitsTable(inpCodeWords(CntB))
            Else
                retCharCodes(CntB) = num2bitsTable(inpCodeWords(CntB) - 1287)
            End If
        Next CntB

        ' Character flipping according to CRC check
        ' If the CRC bit is 1, then the character is
        ' bitwise inverted and masked.
        tmpStrA = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(inpCRCvalInt)
        ' Dec2Bin_INT pads to whole bytes, so prefixing eleven zeros and keeping the right eleven
        ' characters yields exactly the low eleven bits of the CRC, most significant first.
        tmpStrA = Right(New String("0", 11) & tmpStrA, 11)

        tmpStrB = ""

        ' Character k of the 11-bit string holds bit 11-k, so CRC bit j inverts character j for j
        ' from 0 to 9, and bit 10 is left to BitsToCodeWords. Not inverts all sixteen bits of the
        ' UInt16, and the &H1FFF mask keeps the low thirteen, e.g. &H001F becomes &H1FE0.
        If Mid(tmpStrA, 2, 1) = "1" Then
            retCharCodes(9) = Not (retCharCodes(9))
            retCharCodes(9) = retCharCodes(9) And &H1FFF
        End If
        If Mid(tmpStrA, 3, 1) = "1" Then
            retCharCodes(8) = Not (retCharCodes(8))
            retCharCodes(8) = retCharCodes(8) And &H1FFF
        End If
        If Mid(tmpStrA, 4, 1) = "1" Then
            retCharCodes(7) = Not (retCharCodes(7))
            retCharCodes(7) = retCharCodes(7) And &H1FFF
        End If
        If Mid(tmpStrA, 5, 1) = "1" Then
            retCharCodes(6) = Not (retCharCodes(6))
            retCharCodes(6) = retCharCodes(6) And &H1FFF
        End If
        If Mid(tmpStrA, 6, 1) = "1" Then
            retCharCodes(5) = Not (retCharCodes(5))
            retCharCodes(5) = retCharCodes(5) And &H1FFF
        End If
        If Mid(tmpStrA, 7, 1) = "1" Then
            retCharCodes(4) = Not (retCharCodes(4))
            retCharCodes(4) = retCharCodes(4) And &H1FFF
        End If
        If Mid(tmpStrA, 8, 1) = "1" Then
            retCharCodes(3) = Not (retCharCodes(3))
            retCharCodes(3) = retCharCodes(3) And &H1FFF
        End If
        If Mid(tmpStrA, 9, 1) = "1" Then
            retCharCodes(2) = Not (retCharCodes(2))
            retCharCodes(2) = retCharCodes(2) And &H1FFF
        End If
        If Mid(tmpStrA, 10, 1) = "1" Then
            retCharCodes(1) = Not (retCharCodes(1))
            retCharCodes(1) = retCharCodes(1) And &H1FFF
        End If
        If Mid(tmpStrA, 11, 1) = "1" Then
            retCharCodes(0) = Not (retCharCodes(0))
            retCharCodes(0) = retCharCodes(0) And &H1FFF
        End If

    End Sub

    ''' <summary>
    ''' Splits the binary number into ten codewords by mixed-radix division. Dividing by 636 gives
    ''' codeword 9, eight divisions by 1365 give codewords 8 down to 1, and the final quotient is
    ''' codeword 0. Each quotient becomes the next dividend, so the order of the calls is fixed.
    ''' Codeword 9 is then doubled to an even value from 0 to 1270, and codeword 0 gains 659 when
    ''' the top of the CRC's eleven bits is set.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_OneCodeIMB_BitsToCodeWords(ByVal binDataStrBits As String, ByRef retCodeWords() As Integer, ByVal inpCRCvalInt As Integer)
        Dim CntA, CntB, CntC, Cnt1, Cnt2, Cnt3, Cnt4 As Integer
        Dim s1, s2, s3, s4 As String
        Dim tmpStrA As String

        ReDim retCodeWords(9)

        Dim tmpRestLast, tmpRest As Integer
        Dim binDataStr As String
        Dim lDec1, lDec2, lDec3, lDec4, tmpBin, calcCRC_INT, Cnt5 As Integer

        binDataStr = ""
        tmpRestLast = 0
        binDataStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 636, tmpRestLast)
        retCodeWords(9) = tmpRestLast

        binDataStrBits = binDataStr
        binDataStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, tmpRestLast)
        retCodeWords(8) = tmpRestLast

        binDataStrBits = binDataStr
        binDataStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, tmpRestLast)
        retCodeWords(7) = tmpRestLast

        binDataStrBits = binDataStr
        binDataStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, tmpRestLast)
        retCodeWords(6) = tmpRestLast

        binDataStrBits = binDataStr
        binDataStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, tmpRestLast)
        retCodeWords(5) = tmpRestLast

        binDataStrBits = binDataStr
        binDataStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, tmpRestLast)
        retCodeWords(4) = tmpRestLast

        binDataStrBits = binDataStr
        binDataStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, tmpRestLast)
        retCodeWords(3) = tmpRestLast

        binDataStrBits = binDataStr
        binDataStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, tmpRestLast)
        retCodeWords(2) = tmpRestLast

        binDataStrBits = binDataStr
        binDataStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, tmpRestLast)
        retCodeWords(1) = tmpRestLast
        binDataStrBits = binDataStr
        ' The remaining quotient is converted with Bin2Dec_INT, relying on it fitting an Integer
        ' after nine divisions.
        retCodeWords(0) = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(binDataStrBits)

        retCodeWords(9) = retCodeWords(9) * 2


        tmpStrA = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(inpCRCvalInt)
        ' Only bit 10 of the CRC is read here, after the same reduction to eleven characters as in
        ' CodeWordsToCharCodes.
        tmpStrA = Right(New String("0", 11) & tmpStrA, 11)

        If Left(tmpStrA, 1) = "1" Then
            retCodeWords(0) = retCodeWords(0) + 659
        End If


    End Sub

    ''' <summary>
    ''' Builds the bar letter string for a digit string whose first 20 characters are tracking
    ''' digits and whose remaining 0, 5, 9 or 11 characters are routing digits. The steps must run
    ''' in the order shown, because each one consumes the previous result.
    ''' </summary>
    Public Function AFP2DC_DrawBBC_OneCodeIMB_GetFDAT(ByVal bdaBCdata As String) As String
        Dim CntA, cntB, cntC, cnt1 As Integer
        Dim tmpStr1, tmpStr2, tmpStr3, postnetDataBinStr As String
        Dim retInt As Integer

        Dim PostnetCurrentWidth As Integer
        Dim PostnetCurrentHeight As Integer
        Dim curLineStartPosX, curLineStartPosY As Integer
        Dim tmpVal As Integer
        Dim codeNum As Long
        Dim codeNum2 As Decimal
        Dim substart As Integer
        Dim substr1 As String

        cntB = 0
        ' substart is the routing length, and the offsets give each length its own range: 5 digits
        ' map to value+1, 9 digits to value+100001, 11 digits to value+1000100001, and no routing
        ' maps to 0. Any other length matches no case and leaves codeNum at 0, the same as no
        ' routing.
        substart = Len(bdaBCdata) - 20
        substr1 = Mid(bdaBCdata, 21)

        ' calculate the value of the substring 1
        Select Case substart
            Case 0
                codeNum = 0
            Case 5
                codeNum = CLng(Val(substr1)) + 1
            Case 9
                codeNum = CLng(Val(substr1)) + 100000 + 1
            Case 11
                codeNum = CLng(Val(substr1)) + 1000000000 + 100000 + 1
        End Select

        postnetDataBinStr = ""
        codeNum2 = codeNum

        ' The first tracking digit is appended in base 10 and the second in base 5, giving
        ' codeNum*50 + d1*5 + d2. Routing 12345 with tracking digits 0 and 1 gives
        ' (12346*10+0)*5+1 = 617301. The Decimal result is converted to Long for Dec2Bin_LONG.
        codeNum2 = codeNum2 * 10
        codeNum2 = codeNum2 + CDec(Val(Mid(bdaBCdata, 1, 1)))
        codeNum2 = codeNum2 * 5
        codeNum2 = codeNum2 + CDec(Val(Mid(bdaBCdata, 2, 1)))

        postnetDataBinStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_LONG(codeNum2)

        tmpStr2 = CStr(codeNum2)
        ' The remaining 18 tracking digits are appended in base 10 on the binary string, because
        ' the growing value no longer fits a Long.
        For cntB = 3 To 20
            tmpStr2 = tmpStr2 & Mid(bdaBCdata, cntB, 1)

            ' shift 1 decimal place left by multiplying times ten
            postnetDataBinStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_MultiplyInt(postnetDataBinStr, 10)

            ' add the next decimal digit using AddInt
            postnetDataBinStr = AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddInt(postnetDataBinStr, Val(Mid(bdaBCdata, cntB, 1)))
        Next cntB

        retInt = 0
        ' The CRC is computed over the finished binary string and used twice below: its top bit
        ' changes codeword 0 and its low ten bits select which characters are inverted.
        retInt = AFP2DC_DrawBBC_OneCodeIMB_GetCRC(postnetDataBinStr)

        Dim tmpCodeA As Integer
        Dim codewords(9) As Integer
        Dim charCodes() As UInt16

        Call AFP2DC_DrawBBC_OneCodeIMB_BitsToCodeWords(postnetDataBinStr, codewords, retInt)

        ReDim charCodes(9)
        Call AFP2DC_DrawBBC_OneCodeIMB_CodeWordsToCharCodes(codewords, charCodes, retInt)


        tmpStr1 = ""
        tmpStr1 = AFP2DC_DrawBBC_OneCodeIMB_CharCodesToFDATs(charCodes)


        AFP2DC_DrawBBC_OneCodeIMB_GetFDAT = tmpStr1
    End Function

    ''' <summary>
    ''' Reads a '0'/'1' string as an unsigned number. By default the last character is the least
    ''' significant bit; with ReverseBits the first character is. Characters other than 1 count as
    ''' 0, and an empty string gives 0. Example: 0101 gives 5, or 10 with ReverseBits.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(ByRef sBin As String, Optional ByVal ReverseBits As Boolean = False) As Integer
        Dim bit_Value As Integer
        Dim curbinval As Integer
        Dim ibit As Integer
        Dim imin, imax, istep As Integer

        curbinval = 0
        bit_Value = 0

        If (ReverseBits = True) Then
            imin = 1
            imax = Len(sBin)
            istep = 1
        Else
            imin = Len(sBin)
            imax = 1
            istep = -1
        End If
        For ibit = imin To imax Step istep
            If StrComp(Mid(sBin, ibit, 1), "1", CompareMethod.Binary) = 0 Then
                curbinval = curbinval + (2 ^ bit_Value)
            End If
            bit_Value = bit_Value + 1
        Next ibit
        AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT = curbinval
    End Function
    ''' <summary>
    ''' Produces binary digits by testing 2^bDec for rising bDec and subtracting each set bit until
    ''' the value reaches 0, so an input of 0 still yields one digit. Zeros pad the digit count to a
    ''' multiple of eight: at the front normally, or at the end with ReverseBits, where the least
    ''' significant bit comes first. Example: 5 gives 00000101, or 10100000 reversed.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT(ByVal lDec As Integer, Optional ByVal ReverseBits As Boolean = False) As String
        Dim adder As Integer
        Dim retVal, tmpStr As String
        Dim bDec As Byte
        Dim tmpVal As Integer

        retVal = ""

        bDec = 0

        If (ReverseBits = False) Then
            Do
                adder = 2 ^ bDec
                If (lDec And adder) = adder Then
                    lDec = lDec - adder
                    retVal = "1" & retVal
                Else
                    retVal = "0" & retVal
                End If
                bDec = bDec + 1
            Loop Until lDec = 0

            tmpVal = bDec Mod 8
            If tmpVal <> 0 Then
                retVal = New String("0", 8 - tmpVal) & retVal
            End If
        Else
            Do
                adder = 2 ^ bDec
                If (lDec And adder) = adder Then
                    lDec = lDec - adder
                    retVal = retVal & "1"
                Else
                    retVal = retVal & "0"
                End If
                bDec = bDec + 1
            Loop Until lDec = 0

            tmpVal = bDec Mod 8
            If tmpVal <> 0 Then
                retVal = retVal & New String("0", 8 - tmpVal)
            End If
        End If

        AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_INT = retVal
    End Function
    ''' <summary>
    ''' Same algorithm as Dec2Bin_INT but on a Long, for the starting value in GetFDAT, which can
    ''' exceed the Integer range.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_LONG(ByVal lDec As Long, Optional ByVal ReverseBits As Boolean = False) As String
        Dim retVal, tmpStr As String
        Dim bDec As Byte
        Dim tmpVal As Integer
        Dim adder As Long

        retVal = ""

        bDec = 0

        If (ReverseBits = False) Then
            Do
                adder = 2 ^ bDec
                If (lDec And adder) = adder Then
                    lDec = lDec - adder
                    retVal = "1" & retVal
                Else
                    retVal = "0" & retVal
                End If
                bDec = bDec + 1
            Loop Until lDec = 0

            tmpVal = bDec Mod 8
            If tmpVal <> 0 Then
                retVal = New String("0", 8 - tmpVal) & retVal
            End If
        Else
            Do
                adder = 2 ^ bDec
                If (lDec And adder) = adder Then
                    lDec = lDec - adder
                    retVal = retVal & "1"
                Else
                    retVal = retVal & "0"
                End If
                bDec = bDec + 1
            Loop Until lDec = 0

            tmpVal = bDec Mod 8
            If tmpVal <> 0 Then
                retVal = retVal & New String("0", 8 - tmpVal)
            End If
        End If

        AFP2DC_DrawBBC_OneCodeIMB_BinStr_Dec2Bin_LONG = retVal
    End Function
    ''' <summary>
    ''' Draws the barcode at (bddXpos, bddYpos) on barcodeDC. Sizes arrive in inches and are scaled
    ''' by the DPI values, with the values 65535 or 255 selecting defaults. Bars are Module_WidthPX
    ''' wide and placed Xwide_WidthPX apart, and retWidth and retHeight report the pixel extent
    ''' covered.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_OneCodeIMB( _
        ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, _
        ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, _
        ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, _
        ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, _
        ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)

        Dim CntA, CntC, CntD, Cnt8 As Integer
        Dim postnetDataBinStr As String
        Dim retInt, tmpInt As Integer

        Dim PostnetCurrentWidth As Integer
        Dim PostnetCurrentHeight As Integer

        Dim HeightPX, Module_WidthPX, Xwide_WidthPX As Integer
        Dim curLineStartPosX, curLineStartPosY As Integer
        Dim useXwide As Boolean
        If bddElementHeightMult = 65535.0# Then bddElementHeightMult = 1.0#
        ' In a single-line If every statement after the colon is conditional, so choosing the
        ' default height of 0.19 inch also resets the multiplier to 1.
        If bddElementHeight_Inches = 65535.0# Then bddElementHeightMult = 1.0# : bddElementHeight_Inches = 0.19
        If bddWideToNarrowRatio = 65535.0# Then bddWideToNarrowRatio = 2
        If bddModuleWidth_Inches = 255.0# Then bddModuleWidth_Inches = 0.019

        ' Pixel sizes are converted to Integer with rounding. At 300 DPI with the defaults, the
        ' height is 0.19*300 = 57, the module width 5.7 becomes 6, and the pitch 11.4 becomes 11.
        HeightPX = bddElementHeight_Inches * bddDPIy
        Module_WidthPX = bddModuleWidth_Inches * bddDPIx
        Xwide_WidthPX = bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio
        Select Case bddModifier
            Case 0
                If Len(bdaBCdata) <> 20 Then
                    ' 20 digits
                End If
            Case 1
                If Len(bdaBCdata) <> 25 Then
                    ' 25 digits
                End If
            Case 2
                If Len(bdaBCdata) <> 29 Then
                    ' 29 digits
                End If
            Case 3
                If Len(bdaBCdata) <> 31 Then
                    ' 31 digits
                End If
        End Select

        Dim tmpSTR As String
        tmpSTR = ""
        tmpSTR = AFP2DC_DrawBBC_OneCodeIMB_GetFDAT(bdaBCdata)

        ' Trim removes leading and trailing spaces, so only interior spaces reach the debug-mark
        ' case.
        tmpSTR = Trim(tmpSTR)
        Dim charcode As String

        Dim CntB As Integer
        Dim codeNum As Integer
        Dim subwidth1 As Double
        Dim xpos, ypos, xposcur, yposcur, tmpVal As Double
        Dim gap As Boolean
        PostnetCurrentWidth = 0
        xpos = bddXpos
        ypos = bddYpos
        gap = True
        ' Each letter draws one bar and advances xpos by the pitch. Bar extents use thirds of
        ' HeightPX from ypos: A covers the first two thirds, D the last two thirds, T the middle
        ' third and F the full height. With HeightPX 57, T spans ypos+19 to ypos+38.
        For CntB = 1 To tmpSTR.Length
            charcode = Mid(tmpSTR, CntB, 1)
            Select Case charcode
                Case " "
                    ' A space does not advance xpos; it only draws an optional red marker reaching
                    ' 30 pixels beyond the bar area at both ends.
                    If (showDebugMarks = True) Then
                        Call hDC_DrawRect(barcodeDC, xpos, ypos - 30, (xpos + 2) - 1, ypos + HeightPX + 30, RGB(255, 0, 0), False)
                    End If
                Case "A"
                    Call hDC_DrawRect(barcodeDC, xpos, ypos, (xpos + Module_WidthPX) - 1, ypos + (HeightPX * 2 / 3), bddColor, False)
                    xpos = xpos + Xwide_WidthPX
                Case "D"
                    Call hDC_DrawRect(barcodeDC, xpos, ypos + (HeightPX * 1 / 3), (xpos + Module_WidthPX) - 1, ypos + HeightPX, bddColor, False)
                    xpos = xpos + Xwide_WidthPX
                Case "T"
                    Call hDC_DrawRect(barcodeDC, xpos, ypos + (HeightPX * 1 / 3), (xpos + Module_WidthPX) - 1, ypos + (HeightPX * 2 / 3), bddColor, False)
                    xpos = xpos + Xwide_WidthPX
                Case "F"
                    Call hDC_DrawRect(barcodeDC, xpos, ypos, (xpos + Module_WidthPX) - 1, ypos + HeightPX, bddColor, False)
                    xpos = xpos + Xwide_WidthPX
            End Select
        Next CntB
        ' The width includes the pitch after the last bar, so it equals the bar count times
        ' Xwide_WidthPX.
        retWidth = (xpos - bddXpos)
        retHeight = HeightPX
    End Sub

End Class
