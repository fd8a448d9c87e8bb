Imports System.Drawing.Text
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Security.Permissions


Partial Module modBarcodes


    ''' <summary>
    ''' Characters at odd positions from the left count three times. For "03600029145": the odd
    ''' digits sum to 14, times 3 is 42; the even digits sum to 16; the total is 58; 58 Mod 10 = 8,
    ''' so the check digit is 2.
    ''' </summary>
    Private Function BarCode_UPC_CalculateCheckDigit(ByVal bdaBCdata As String) As Integer

        Dim result As Integer
        Dim odd_Even As Boolean = False
        Dim addOdd As Integer
        Dim addEven As Integer
        Dim sumAdded As Integer
        Dim i As Integer
        Dim dataLength As Integer

        dataLength = bdaBCdata.Length
        For i = 1 To dataLength
            If odd_Even = True Then
                ' Val returns 0 for a non-digit, so it adds nothing but still flips the parity.
                addEven = addEven + CInt(Val(Mid(bdaBCdata, i, 1)))
            Else
                addOdd = addOdd + CInt(Val(Mid(bdaBCdata, i, 1)))
            End If
            odd_Even = Not odd_Even 'Flip the boolean value.
        Next i

        addOdd = addOdd * 3    'Multiply the odd total by 3.
        sumAdded = addOdd + addEven    'Add the two totals together.
        result = sumAdded Mod 10 'Take the modulus 10 of the total.

        'Get the check digit.
        If result <> 0 Then
            ' A remainder of 0 keeps the check digit at 0 rather than 10.
            result = 10 - result
        End If

        Return result


    End Function

    ''' <summary>
    ''' Builds Code 39 rectangles starting at (bddXpos, bddYpos) in device pixels. retWidthOfBC is
    ''' the full run from the start position, and retHeightOfBC is the rounded bar height.
    ''' </summary>
    Public Sub BarCode_Code39_GetRects(ByVal bdaBCdata As String, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, ByRef retRectangles As List(Of RectangleF))

        'bddModifier: 1 = no check digit; 2 = add check digit.

        retRectangles = New List(Of RectangleF)

        ' A value of 65535, or 255 for the module width, is treated as not supplied and replaced
        ' with a default. Setting the default height also resets the multiplier.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1.0
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1.0
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then
            bddModuleWidth_Inches = 1 / bddDPIx * 6 / 2
            bddModuleWidth_Inches = 0.013
        End If

        ' CInt rounds to whole device pixels, with .5 going to even. At 300 dpi, 0.013 in gives
        ' 3.9, so W = 4; with ratio 2.25 it gives 8.775, so WW = 9; and 0.3 in gives H = 90.
        Dim H As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim W As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim WW As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        Dim charBars(255) As String

        charBars(32) = "100110101101" 'CH32
        charBars(36) = "100100100101" 'CH36
        charBars(37) = "101001001001" 'CH37
        charBars(42) = "100101101101" 'CH42
        charBars(43) = "100101001001" 'CH43
        charBars(45) = "100101011011" 'CH45
        charBars(46) = "110010101101" 'CH46
        charBars(47) = "100100101001" 'CH47
        charBars(48) = "101001101101" 'CH48
        charBars(49) = "110100101011" 'CH49
        charBars(50) = "101100101011" 'CH50
        charBars(51) = "110110010101" 'CH51
        charBars(52) = "101001101011" 'CH52
        charBars(53) = "110100110101" 'CH53
        charBars(54) = "101100110101" 'CH54
        charBars(55) = "101001011011" 'CH55
        charBars(56) = "110100101101" 'CH56
        charBars(57) = "101100101101" 'CH57
        charBars(65) = "110101001011" 'CH65
        charBars(66) = "101101001011" 'CH66
        charBars(67) = "110110100101" 'CH67
        charBars(68) = "101011001011" 'CH68
        charBars(69) = "110101100101" 'CH69
        charBars(70) = "101101100101" 'CH70
        charBars(71) = "101010011011" 'CH71
        charBars(72) = "110101001101" 'CH72
        charBars(73) = "101101001101" 'CH73
        charBars(74) = "101011001101" 'CH74
        charBars(75) = "110101010011" 'CH75
        charBars(76) = "101101010011" 'CH76
        charBars(77) = "110110101001" 'CH77
        charBars(78) = "101011010011" 'CH78
        charBars(79) = "110101101001" 'CH79
        charBars(80) = "101101101001" 'CH80
        charBars(81) = "101010110011" 'CH81
        charBars(82) = "110101011001" 'CH82
        charBars(83) = "101101011001" 'CH83
        charBars(84) = "101011011001" 'CH84
        charBars(85) = "110010101011" 'CH85
        charBars(86) = "100110101011" 'CH86
        charBars(87) = "110011010101" 'CH87
        charBars(88) = "100101101011" 'CH88
        charBars(89) = "110010110101" 'CH89
        charBars(90) = "100110110101" 'CH90

        Dim checkDigit As Integer       'Numeric
        Dim checkChar As String = ""    'Text
        Dim checkBits As String = ""    'Bits

        'Calculate check digit.
        If bddModifier = 2 Then BarCode_Code39_CalculateCheckDigit(bdaBCdata, charBars, checkChar, checkDigit, checkBits)

        ' This call must stay after the check-digit call and before the data is encoded. The check
        ' bits are looked up in the base table, and this step overwrites entries 33-44 and 47 and
        ' fills the control and lowercase codes.
        BarCode_Code39_GetExtendedCodes(charBars)

        'Build encoded barcode data.
        Dim secureData As String = ""
        Dim ch As Integer = 0
        Dim ii As Integer = 0
        Dim barLength As Double
        Dim Xpos As Double
        Dim Ypos As Double

        Dim c As Integer

        c = bdaBCdata.Length
        For ii = 1 To c
            ' Codes with no pattern are Nothing and add only the separator. A code above 255 falls
            ' outside charBars.
            ch = Asc(Mid(bdaBCdata, ii, 1))
            secureData = secureData & charBars(ch) & " "
        Next ii

        ' Trim drops the trailing separator before the check bits are appended. Without a check
        ' character, checkBits is empty.
        secureData = Trim(secureData)
        secureData = secureData & " " & checkBits

        ' The start/stop pattern is a literal because entry 42 has already been overwritten by the
        ' extended-code step.
        secureData = "100101101101 " & secureData & " 100101101101"

        barLength = 0
        Xpos = bddXpos
        Ypos = bddYpos
        c = secureData.Length
        For ii = 1 To c
            ' Pairs must be tested before single digits. "11" is one wide bar and "00" one wide
            ' space, and ii is advanced past the second digit. Reading is greedy from the left, so
            ' "111" gives a wide bar and then a narrow bar.
            If Mid(secureData, ii, 2) = "11" Then
                barLength = WW
                retRectangles.Add(New RectangleF(Xpos, Ypos, barLength, H))
                ii = ii + 1
            ElseIf Mid(secureData, ii, 2) = "00" Then
                barLength = WW
                ii = ii + 1
            ElseIf Mid(secureData, ii, 1) = "1" Then
                barLength = W
                retRectangles.Add(New RectangleF(Xpos, Ypos, barLength, H))
            ElseIf Mid(secureData, ii, 1) = "0" Then
                barLength = W
            ElseIf Mid(secureData, ii, 1) = " " Then
                ' A space is the gap between characters. It advances by one narrow width without
                ' drawing.
                barLength = W
            End If
            Xpos = Xpos + barLength
        Next ii
        retWidthOfBC = CInt(Xpos - bddXpos)
        retHeightOfBC = H

    End Sub

    ''' <summary>
    ''' Mod 43 check character from the unweighted sum. charBars must still hold the base patterns.
    ''' </summary>
    Public Sub BarCode_Code39_CalculateCheckDigit(ByVal bdaBCdata As String,
                                                  ByRef charBars() As String,
                                                  ByRef retCheckChar As String,
                                                  ByRef retCheckInt As Integer,
                                                  ByRef retCheckBits As String)

        'Set converted values to default values.
        retCheckChar = ""
        retCheckInt = -1
        retCheckBits = ""

        Dim b(46) As String

        'Generate characters 0-9.
        For i = 0 To 9

            ' The Integer converts to the strings "0" to "9", so each digit sits at the index of
            ' its value.
            b(i) = i

        Next i

        'Generate characters A-Z.
        For i = 10 To 35
            ' Chr(55 + i) maps 10 to "A" through 35 to "Z".
            b(i) = Chr(55 + i)
        Next i

        'Generate special characters.
        b(36) = "-"
        b(37) = "."
        b(38) = " "
        b(39) = "$"
        b(40) = "/"
        b(41) = "+"
        b(42) = "%"

        'Calculate the weighted value.
        Dim weight As Integer = 1
        Dim isFound As Boolean = False
        Dim weightedValue As Integer = 0
        ' Empty data leaves the sum at 0, so the check character is "0".
        For i = bdaBCdata.Length To 1 Step -1

            isFound = False

            ' A shifted character adds its shift symbol ($ 39, % 42, / 40, + 41) and its letter.
            For Each x As Integer In BarCode_Code93_GetSymbolValues(Asc(Mid(bdaBCdata, i, 1)))
                weightedValue = weightedValue + If(x > 42, CInt(Choose(x - 42, 39, 42, 40, 41)), x)
                isFound = True
            Next x

            weight = weight + 1

            ' Weights run 1..20 from the rightmost character and then restart at 1, but the Mod 43
            ' sum does not use them. For "AB": B = 11 and A = 10, so the sum is 21; 21 Mod 43 =
            ' 21, which is "L".
            If weight > 20 Then
                weight = 1
            End If

        Next i

        'Get the check digit.
        retCheckInt = weightedValue Mod 43
        retCheckChar = b(retCheckInt)
        ' This reads the base table, which has not yet been extended when this runs.
        retCheckBits = charBars(Asc(retCheckChar))

    End Sub

    Private Sub BarCode_Code39_GetExtendedCodes(ByRef charBars() As String)

        Dim char45 As String = "111011010" '-
        Dim char36 As String = "100100110" '$
        Dim char43 As String = "111010110" '+
        Dim char37 As String = "100110010" '%
        ' The prefixes are read from the table before the loops below overwrite entries 36, 37, 43
        ' and 47, so these four lines must come first. The literal values above are replaced here
        ' before any use.
        char45 = charBars(37) & " "
        char36 = charBars(36) & " "
        char43 = charBars(47) & " "
        char37 = charBars(43) & " "

        ' Each extended entry is a prefix pattern, a separator and a base letter pattern, so it
        ' renders as two symbols.
        charBars(0) = char45 & charBars(85) 'NUL

        For i = 0 To 25
            charBars(1 + i) = char36 & charBars(65 + i) 'SOH-SUB
        Next

        For i = 0 To 4
            charBars(27 + i) = char45 & charBars(65 + i) 'ESC-US
        Next

        For i = 0 To 11
            charBars(33 + i) = char43 & charBars(65 + i) 'Codes 33-44
        Next

        charBars(47) = char43 & charBars(79) 'Code 47

        charBars(58) = char43 & charBars(90) 'Code 58

        For i = 0 To 4
            charBars(59 + i) = char45 & charBars(65 + i + 5) 'Codes 59-63
        Next
        charBars(64) = char45 & charBars(86) 'Code 64
        For i = 0 To 4
            charBars(91 + i) = char45 & charBars(65 + i + 5 + 5) 'Codes 91-95
        Next
        charBars(96) = char45 & charBars(87)  'Code 96
        For i = 0 To 25
            charBars(97 + i) = char37 & charBars(65 + i) 'a-z
        Next
        For i = 0 To 4
            charBars(123 + i) = char45 & charBars(65 + i + 5 + 5 + 5) 'Codes 123-127
        Next

    End Sub

    Public Sub BarCode_Code93_GetRects(ByVal bdaBCdata As String, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, ByRef retRectangles As List(Of RectangleF))

        retRectangles = New List(Of RectangleF)

        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1.0
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1.0
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        Dim H As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim W As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim WW As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        Dim charBars(255) As String

        charBars(32) = "111010010" 'CH32
        charBars(36) = "111001010" 'CH36
        charBars(37) = "110101110" 'CH37
        charBars(42) = "101011110" 'CH42
        charBars(43) = "101110110" 'CH43
        charBars(45) = "100101110" 'CH45
        charBars(46) = "111010100" 'CH46
        charBars(47) = "101101110" 'CH47
        charBars(48) = "100010100" 'CH48
        charBars(49) = "101001000" 'CH49
        charBars(50) = "101000100" 'CH50
        charBars(51) = "101000010" 'CH51
        charBars(52) = "100101000" 'CH52
        charBars(53) = "100100100" 'CH53
        charBars(54) = "100100010" 'CH54
        charBars(55) = "101010000" 'CH55
        charBars(56) = "100010010" 'CH56
        charBars(57) = "100001010" 'CH57
        charBars(65) = "110101000" 'CH65
        charBars(66) = "110100100" 'CH66
        charBars(67) = "110100010" 'CH67
        charBars(68) = "110010100" 'CH68
        charBars(69) = "110010010" 'CH69
        charBars(70) = "110001010" 'CH70
        charBars(71) = "101101000" 'CH71
        charBars(72) = "101100100" 'CH72
        charBars(73) = "101100010" 'CH73
        charBars(74) = "100110100" 'CH74
        charBars(75) = "100011010" 'CH75
        charBars(76) = "101011000" 'CH76
        charBars(77) = "101001100" 'CH77
        charBars(78) = "101000110" 'CH78
        charBars(79) = "100101100" 'CH79
        charBars(80) = "100010110" 'CH80
        charBars(81) = "110110100" 'CH81
        charBars(82) = "110110010" 'CH82
        charBars(83) = "110101100" 'CH83
        charBars(84) = "110100110" 'CH84
        charBars(85) = "110010110" 'CH85
        charBars(86) = "110011010" 'CH86
        charBars(87) = "101101100" 'CH87
        charBars(88) = "101100110" 'CH88
        charBars(89) = "100110110" 'CH89
        charBars(90) = "100111010" 'CH90

        Dim checkDigitC As Integer          'Numeric
        Dim checkCharC As String = ""       'Text
        Dim checkBitsC As String = ""       'Bits
        Dim checkDigitK As Integer          'Numeric
        Dim checkCharK As String = ""       'Text
        Dim checkBitsK As String = ""       'Bits

        'Calculate check digit C.
        BarCode_Code93_GetCheckDigit_C(bdaBCdata, charBars, checkCharC, checkDigitC, checkBitsC)

        'Calculate check digit K.
        BarCode_Code93_GetCheckDigit_K(bdaBCdata, charBars, checkDigitC, checkCharK, checkDigitK, checkBitsK)

        ' Same ordering as the Code 39 path. Both check characters read base entries such as 36,
        ' 37 and 43, which this step then overwrites.
        BarCode_Code93_GetExtendedCodes(charBars, False)

        'Build encoded barcode data.
        Dim secureData As String = ""
        Dim ch As Integer = 0
        Dim ii As Integer = 0
        Dim Xpos As Double
        Dim Ypos As Double
        Dim c As Integer
        c = bdaBCdata.Length
        For ii = 1 To c
            ch = Asc(Mid(bdaBCdata, ii, 1))
            secureData = secureData & charBars(ch) & " "
        Next ii

        secureData = Trim(secureData)
        secureData = secureData & " " & checkBitsC & " " & checkBitsK

        ' The start/stop is a literal for the same reason as in Code 39. The final "1" is one
        ' extra bar module after the stop pattern.
        secureData = "101011110 " & secureData & " 101011110 1" 'Add ending bars.

        Xpos = bddXpos
        Ypos = bddYpos
        c = secureData.Length
        For ii = 1 To c
            ' Spaces only separate symbols here and take no width. Every other digit is one module
            ' of width W.
            If Mid(secureData, ii, 1) = " " Then
                Continue For 'Space.
            ElseIf Mid(secureData, ii, 1) = "1" Then
                retRectangles.Add(New RectangleF(Xpos, Ypos, W, H))
            End If
            Xpos = Xpos + W
        Next ii
        ' For example, data "A" gives start, A, C, K and stop at 9 modules each, plus the final
        ' bar, for 46 modules. At W = 4 the width is 184.
        retWidthOfBC = CInt(Xpos - bddXpos)
        retHeightOfBC = H

    End Sub
    Private Sub BarCode_Code93_GetCheckDigit_C(ByVal bdaBCdata As String, ByRef charBars() As String, ByRef retCheckChar As String, ByRef retCheckInt As Integer, ByRef retCheckBits As String)

        'Set converted values to default values.
        retCheckChar = ""
        retCheckInt = -1
        retCheckBits = ""

        Dim b(46) As String

        'Generate characters 0-9.
        For i = 0 To 9

            b(i) = i

        Next i

        'Generate characters A-Z.
        For i = 10 To 35
            b(i) = Chr(55 + i)
        Next i

        'Generate special characters.
        b(36) = "-"
        b(37) = "."
        b(38) = " "
        b(39) = "$"
        b(40) = "/"
        b(41) = "+"
        b(42) = "%"

        'Extra special characters used for Extended Code 93.
        b(43) = ""
        b(44) = ""
        b(45) = ""
        b(46) = ""

        'Calculate the weighted value for the check digit.
        Dim weight As Integer = 1
        Dim isFound As Boolean = False
        Dim weightedValue As Integer = 0
        For i = bdaBCdata.Length To 1 Step -1

            isFound = False

            ' A shifted character counts as two symbols, the shift and then the letter, each
            ' taking its own weight from the right.
            Dim symbolValues() As Integer = BarCode_Code93_GetSymbolValues(Asc(Mid(bdaBCdata, i, 1)))
            For x As Integer = symbolValues.Length - 1 To 0 Step -1

                weightedValue = weightedValue + symbolValues(x) * weight
                isFound = True

                weight = weight + 1

                ' Weights run 1..20 from the rightmost symbol and then restart at 1, reduced Mod
                ' 47. For "AB": 31 Mod 47 = 31, which is "V".
                If weight > 20 Then
                    weight = 1
                End If

            Next x

        Next

        'Get the check digit.
        retCheckInt = weightedValue Mod 47
        ' These four patterns are the same literals that GetExtendedCodes uses as prefixes when
        ' isCode39 is False.
        Dim char_h As String = "100100110"
        Dim char_i As String = "111011010"
        Dim char_j As String = "111010110"
        Dim char_k As String = "100110010"
        ' The value is always 0-46. Values 43-46 have no character in b, so fixed patterns are
        ' used and retCheckChar stays empty.
        Select Case retCheckInt
            Case 0 To 42
                retCheckChar = b(retCheckInt)
                retCheckBits = charBars(Asc(retCheckChar))
            Case 43
                retCheckChar = ""
                retCheckBits = char_h
            Case 44
                retCheckChar = ""
                retCheckBits = char_i
            Case 45
                retCheckChar = ""
                retCheckBits = char_j
            Case 46
                retCheckChar = ""
                retCheckBits = char_k
        End Select

    End Sub

    ''' <summary>
    ''' checkIntC must be the C value computed from the same data.
    ''' </summary>
    Private Sub BarCode_Code93_GetCheckDigit_K(ByVal bdaBCdata As String, ByRef charBars() As String, ByVal checkIntC As Integer, ByRef retCheckChar As String, ByRef retCheckInt As Integer, ByRef retCheckBits As String)

        'Set converted values to default values.
        retCheckChar = ""
        retCheckInt = -1
        retCheckBits = ""

        Dim b(46) As String

        'Generate characters 0-9.
        For i = 0 To 9

            b(i) = i

        Next i

        'Generate characters A-Z.
        For i = 10 To 35
            b(i) = Chr(55 + i)
        Next i

        'Generate special characters.
        b(36) = "-"
        b(37) = "."
        b(38) = " "
        b(39) = "$"
        b(40) = "/"
        b(41) = "+"
        b(42) = "%"

        'Extra special characters used for Extended Code 93.
        b(43) = ""
        b(44) = ""
        b(45) = ""
        b(46) = ""

        'Calculate the weighted value for the check digit.
        Dim weight As Integer = 2
        ' The C check value enters at weight 1, so the data weights start at 2.
        Dim weightedValue As Integer = checkIntC
        For i = bdaBCdata.Length To 1 Step -1

            Dim symbolValues() As Integer = BarCode_Code93_GetSymbolValues(Asc(Mid(bdaBCdata, i, 1)))
            For x As Integer = symbolValues.Length - 1 To 0 Step -1

                weightedValue = weightedValue + symbolValues(x) * weight

                weight = weight + 1

                ' K weights run 2..15 on the first cycle, then 1..15. For "AB": 31 + 11*2 + 10*3 = 83,
                ' and 83 Mod 47 = 36, which gives "-".
                If weight > 15 Then
                    weight = 1
                End If

            Next x

        Next

        'Get the check digit.
        retCheckInt = weightedValue Mod 47
        Dim char_h As String = "100100110"
        Dim char_i As String = "111011010"
        Dim char_j As String = "111010110"
        Dim char_k As String = "100110010"
        Select Case retCheckInt
            Case 0 To 42
                retCheckChar = b(retCheckInt)
                retCheckBits = charBars(Asc(retCheckChar))
            Case 43
                retCheckChar = ""
                retCheckBits = char_h
            Case 44
                retCheckChar = ""
                retCheckBits = char_i
            Case 45
                retCheckChar = ""
                retCheckBits = char_j
            Case 46
                retCheckChar = ""
                retCheckBits = char_k
        End Select

    End Sub

    ''' <summary>
    ''' Symbol values for one data character in encoded order. A shifted character gives the
    ''' shift value (43-46) followed by the letter value.
    ''' </summary>
    Private Function BarCode_Code93_GetSymbolValues(ByVal ch As Integer) As Integer()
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

    Private Sub BarCode_Code93_GetExtendedCodes(ByRef charBars() As String, ByVal isCode39 As Boolean)

        Dim char45 As String = "111011010" '-
        Dim char36 As String = "100100110" '$
        Dim char43 As String = "111010110" '+
        Dim char37 As String = "100110010" '%
        ' With isCode39 False the literal prefixes are kept. True reads them from the table, which
        ' must then still hold the base Code 39 patterns.
        If isCode39 = True Then
            char45 = charBars(37)
            char36 = charBars(36)
            char43 = charBars(47)
            char37 = charBars(43)
        End If

        charBars(0) = char45 & charBars(85) 'NUL

        For i = 0 To 25
            charBars(1 + i) = char36 & charBars(65 + i) 'SOH-SUB
        Next

        For i = 0 To 4
            charBars(27 + i) = char45 & charBars(65 + i) 'ESC-US
        Next

        For i = 0 To 11
            charBars(33 + i) = char43 & charBars(65 + i) 'Codes 33-44
        Next

        charBars(47) = char43 & charBars(79) 'Code 47

        charBars(58) = char43 & charBars(90) 'Code 58

        For i = 0 To 4
            charBars(59 + i) = char45 & charBars(65 + i + 5) 'Codes 59-63
        Next
        charBars(64) = char45 & charBars(86) 'Code 64
        For i = 0 To 4
            charBars(91 + i) = char45 & charBars(65 + i + 5 + 5) 'Codes 91-95
        Next
        charBars(96) = char45 & charBars(87)  'Code 96
        For i = 0 To 25
            charBars(97 + i) = char37 & charBars(65 + i) 'a-z
        Next
        For i = 0 To 4
            charBars(123 + i) = char45 & charBars(65 + i + 5 + 5 + 5) 'Codes 123-127
        Next

    End Sub


End Module
