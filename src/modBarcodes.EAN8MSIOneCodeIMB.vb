' Turns a digit string into a list of filled rectangles, in device pixels, for three barcode
' types: EAN-8, MSI and a four-state code whose bars differ in height and vertical offset. Each
' GetRects routine fills in missing settings, converts inches to pixels with the given DPI, builds
' an element string, then walks it left to right to add bar rectangles and advance an X position.
' The routine returns the finished width and height. For the four-state code, GetFDAT packs the
' digits into a 104-bit binary string, splits it into ten codewords, and maps them to 13-bit
' character codes through generated lookup tables before they become bar letters.
' BarCode_Rectangles_GetBounds can then measure any rectangle list these routines return.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Partial Module modBarcodes

    ''' <summary>
    ''' Builds the EAN-8 bar rectangles starting at (bddXpos, bddYpos). retWidthOfBC is the distance
    ''' the X position moved, and retHeightOfBC is the bar height in pixels. bddElementHeightMult is
    ''' normalised here but not used in any size calculation.
    ''' </summary>
    Public Sub BarCode_EAN8_GetRects(ByVal bdaBCdata As String, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, _
                            ByVal bddModuleWidth_Inches As Double, _
                            ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, _
                            ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, _
                            ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, _
                            ByRef retRectangles As List(Of RectangleF))
        'bddElementHeightMult   default=1.0
        'bddElementHeight_Inches=0.7
        'bddWideToNarrowRatio   default=2.25
        'bddModuleWidth_Inches  default=0.013
        retRectangles = New List(Of RectangleF)
        ' 65535 (255 for module width) acts as "not set" and is swapped for the default shown in
        ' the comment above.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1.0
        ' Resetting the height also forces the multiplier back to 1.0, because the colon puts both
        ' assignments under the same If.
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1.0 : bddElementHeight_Inches = 0.7
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        'Convert some numbers for usage with inches and DPI
        Dim BarHeight As Double = CInt(bddElementHeight_Inches * bddDPIy)
        ' Pixel sizes are rounded to whole pixels. For example, 0.013 inch at 300 DPI gives
        ' CInt(3.9) = 4 pixels per module.
        Dim NarrowBar As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim WideBar As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        'Setup the constituting patterns per numeric character
        Dim Patterns(255) As String
        ' Each entry holds four element widths in modules, alternating between space and bar. The
        ' table is indexed by character code, so only the digits 0 to 9 have entries.
        Patterns(Asc("0")) = "3211" '0
        Patterns(Asc("1")) = "2221" '1
        Patterns(Asc("2")) = "2122" '2
        Patterns(Asc("3")) = "1411" '3
        Patterns(Asc("4")) = "1132" '4
        Patterns(Asc("5")) = "1231" '5
        Patterns(Asc("6")) = "1114" '6
        Patterns(Asc("7")) = "1312" '7
        Patterns(Asc("8")) = "1213" '8
        Patterns(Asc("9")) = "3112" '9

        'Add checksum to end of string
        Dim CheckSumCharacter As Integer = BarCode_EAN13_CalculateCheckDigit(bdaBCdata)
        ' The check digit is added as text, so the loops below treat it like any other digit.
        bdaBCdata = bdaBCdata & CheckSumCharacter
        'Start with front guardbar
        Dim Pattern As String = ""
        Dim Character As Integer = 0
        ' The first four characters form the left half. The center guard "11111" is inserted after
        ' them.
        For i As Integer = 1 To 4
            Character = Asc(Mid(bdaBCdata, i, 1))
            Pattern += Patterns(Character) & " "
        Next
        Pattern = Pattern & "11111 "
        For i As Integer = 5 To bdaBCdata.Length
            Character = Asc(Mid(bdaBCdata, i, 1))
            Pattern += Patterns(Character) & " "
        Next
        ' Trim removes the trailing separator so the closing guard joins with exactly one space.
        Pattern = Trim(Pattern)

        '8 characters introduce a center bar 01010
        Pattern = "111 " & Pattern & " 111"

        'Draw the barcode iteratively, if the current item is an 1 the next item is printed bolded by the for statement
        Dim LastSize As Double = 0
        Dim PosX As Double = bddXpos
        Dim PosY As Double = bddYpos
        ' True means the next width character is drawn as a bar. False means it only advances X as
        ' a gap. The value toggles after every width.
        Dim WhiteSpace As Boolean = True
        For i As Integer = 1 To Pattern.Length
            ' A space resets the state to "bar next". The exception is a space at positions 4 to
            ' 29, which is the space after the opening guard and after each left digit. There the
            ' next element becomes a gap, so each left digit and the center guard start with a
            ' space. Position 30 is the space after "11111", so the right digits start with a bar.
            If Mid(Pattern, i, 1) = " " Then
                LastSize = 0
                WhiteSpace = True
                If (i < (8 * 3) + 6) And i >= 4 Then WhiteSpace = False
            Else
                ' The width is the digit value times the narrow module. For example, "3211" at 4
                ' px/module gives a gap of 12, a bar of 8, a gap of 4 and a bar of 4.
                LastSize = Val(Mid(Pattern, i, 1)) * NarrowBar
                If WhiteSpace = True Then retRectangles.Add(New RectangleF(PosX, PosY, LastSize, BarHeight))
                WhiteSpace = Not (WhiteSpace)
            End If
            ' Separators add 0 here, so they take up no horizontal space.
            PosX += LastSize
        Next
        retWidthOfBC = PosX - bddXpos
        retHeightOfBC = BarHeight
    End Sub

    ''' <summary>
    ''' Builds MSI bar rectangles. Every element is one narrow module wide, and wider bars arise
    ''' from adjacent "1" modules that touch. bddModifier selects which check digits are appended
    ''' before encoding.
    ''' </summary>
    Public Sub BarCode_MSI_GetRects(ByVal bdaBCdata As String, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, _
                        ByVal bddModuleWidth_Inches As Double, _
                        ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, _
                        ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, _
                        ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, _
                        ByRef retRectangles As List(Of RectangleF))
        'bddElementHeightMult   default=1.0
        'bddElementHeight_Inches=0.3
        'bddWideToNarrowRatio   default=2.25
        'bddModuleWidth_Inches  default=0.013
        retRectangles = New List(Of RectangleF)
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1.0
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1.0 : bddElementHeight_Inches = 0.3
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        'Convert some numbers for usage with inches and DPI
        Dim BarHeight As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim NarrowBar As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim WideBar As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        'Setup the constituting patterns per numeric character
        Dim Patterns(255) As String
        ' Each digit is written as its 4-bit binary value, most significant bit first, with "100"
        ' for a 0 bit and "110" for a 1 bit. For example, 5 = 0101 gives 100 110 100 110.
        Patterns(Asc("0")) = "100100100100" '0
        Patterns(Asc("1")) = "100100100110" '1
        Patterns(Asc("2")) = "100100110100" '2
        Patterns(Asc("3")) = "100100110110" '3
        Patterns(Asc("4")) = "100110100100" '4
        Patterns(Asc("5")) = "100110100110" '5
        Patterns(Asc("6")) = "100110110100" '6
        Patterns(Asc("7")) = "100110110110" '7
        Patterns(Asc("8")) = "110100100100" '8
        Patterns(Asc("9")) = "110100100110" '9

        'Add checksum to end of string
        Dim CheckSumCharacter As Integer
        ' Each check digit is appended as text before the next one is computed, so a second check
        ' digit also covers the first. Modifier 1, or any value without a Case, adds none.
        Select Case bddModifier
            Case 1 : 'no checksum
            Case 2 'checksum MOD 10
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & CheckSumCharacter
            ' Two IBM10 digits are added. The second is computed over the data plus the first.
            Case 3 'checksum MOD 10
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & CheckSumCharacter
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & CheckSumCharacter
            ' In cases 4 and 5 the raw remainder, 0 to 10, is appended as is. A remainder of 10
            ' therefore adds the two characters "10" before the IBM10 digit.
            Case 4 'checksum MOD 11+10
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_NCR11remainder(bdaBCdata)
                bdaBCdata = bdaBCdata & CheckSumCharacter
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & CheckSumCharacter
            Case 5 'checksum MOD 11+10
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM11remainder(bdaBCdata)
                bdaBCdata = bdaBCdata & CheckSumCharacter
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & CheckSumCharacter

            ' Here the remainder is turned into 11 minus the remainder, and results of 10 or 11
            ' become 0, so a single digit is always appended. Case 8 repeats this exact sequence,
            ' and case 9 matches case 7.
            Case 6 'checksum MOD NCR11remainder(bdaBCdata
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_NCR11remainder(bdaBCdata)
                CheckSumCharacter = 11 - CheckSumCharacter
                If CheckSumCharacter >= 10 Then CheckSumCharacter = 0
                bdaBCdata = bdaBCdata & CheckSumCharacter

                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & CheckSumCharacter
            Case 7 'checksum MOD IBM11remainder(bdaBCdata)
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM11remainder(bdaBCdata)
                CheckSumCharacter = 11 - CheckSumCharacter
                If CheckSumCharacter >= 10 Then CheckSumCharacter = 0
                bdaBCdata = bdaBCdata & CheckSumCharacter
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & CheckSumCharacter
            Case 8 'checksum MOD NCR11remainder(bdaBCdata
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_NCR11remainder(bdaBCdata)
                CheckSumCharacter = 11 - CheckSumCharacter
                If CheckSumCharacter >= 10 Then CheckSumCharacter = 0
                bdaBCdata = bdaBCdata & CheckSumCharacter
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & CheckSumCharacter
            Case 9 'checksum MOD IBM11remainder(bdaBCdata)
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM11remainder(bdaBCdata)
                CheckSumCharacter = 11 - CheckSumCharacter
                If CheckSumCharacter >= 10 Then CheckSumCharacter = 0
                bdaBCdata = bdaBCdata & CheckSumCharacter
                CheckSumCharacter = BarCode_MSI_CalculateChecDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & CheckSumCharacter
        End Select

        'Start with front guardbar
        Dim Pattern As String = ""
        Dim Character As Integer = 0

        ' Characters without a table entry add only a separator.
        For i As Integer = 1 To bdaBCdata.Length
            Character = Asc(Mid(bdaBCdata, i, 1))
            Pattern += Patterns(Character) & " "
        Next
        Pattern = Trim(Pattern)
        ' The "110" start pattern and the "1001" stop pattern are bit modules just like the digit
        ' patterns.
        Pattern = "110 " + Pattern + " 1001"

        'Draw the barcode iteratively, if the current item is an 1 the next item is printed bolded by the for statement
        Dim PosX As Double = bddXpos
        Dim PosY As Double = bddYpos

        ' Each "1" is a one-module black rectangle and each "0" a one-module gap. Spaces are
        ' skipped without moving X.
        For i As Integer = 1 To Pattern.Length
            Select Case Mid(Pattern, i, 1)
                Case " "
                Case "0" : PosX += NarrowBar
                Case "1" : retRectangles.Add(New RectangleF(PosX, PosY, NarrowBar, BarHeight)) : PosX += NarrowBar
            End Select
        Next
        retWidthOfBC = PosX - bddXpos
        retHeightOfBC = BarHeight
    End Sub

    ''' <summary>
    ''' Returns a single check digit from 0 to 9. Walking from the right, the rightmost digit and
    ''' every second digit after it are doubled, and the digits of each product are added. The other
    ''' digits are added as they are. The result is the amount needed to reach the next multiple of
    ''' 10. For example, "1234" gives 8+3+4+1 = 16, so the check digit is 4.
    ''' </summary>
    Private Function BarCode_MSI_CalculateChecDigit_IBM10(ByVal bdaBCdata As String) As Integer
        'bdaBCdata=blablabla7
        'first  sum digits in ODD  pos and multiply then by 2
        'second sum digits in EVEN pos
        'third  sum the subtotals and devide by 10
        'remainder is new MOD10checkdigit  
        Dim Remainder As Integer
        Dim Modulus As Integer = 10
        Dim EvenPos As Boolean = True
        Dim OddPosTotal As Integer
        Dim EvenPosTotalDouble As Integer
        Dim GrandTotal As Integer
        Dim Ttemp As String = ""
        For i As Integer = bdaBCdata.Length To 1 Step -1
            If EvenPos Then
                ' The product is stored in a string so that a two-character result such as 7*2 =
                ' "14" can be split into 1 + 4.
                Ttemp = CInt(Val(Mid(bdaBCdata, i, 1))) * 2
                If Len(Ttemp) = 2 Then 'multiply result of x2 with a 2 digit number
                    EvenPosTotalDouble = EvenPosTotalDouble + Val(Mid(Ttemp, 1, 1))
                    EvenPosTotalDouble = EvenPosTotalDouble + Val(Mid(Ttemp, 2, 1))
                Else
                    EvenPosTotalDouble = EvenPosTotalDouble + Val(Mid(Ttemp, 1, 1))
                End If
            Else
                OddPosTotal = OddPosTotal + Val(Mid(bdaBCdata, i, 1))
            End If
            EvenPos = Not (EvenPos)
        Next

        GrandTotal = OddPosTotal + EvenPosTotalDouble
        Remainder = GrandTotal Mod Modulus

        ' A remainder of 0 stays 0, so the result never becomes 10.
        If Not (Remainder = 0) Then
            Remainder = Modulus - Remainder
        End If
        'L remainder is the checksum
        Return Remainder
    End Function
    ''' <summary>
    ''' Weights 2, 3, ... 7, 2, 3, ... are applied from the rightmost digit, and the weighted sum
    ''' mod 11 is returned unchanged (0 to 10). For example, "123" gives 3*2 + 2*3 + 1*4 = 16, and
    ''' 16 mod 11 = 5. The callers decide whether to use this value as it is or as 11 minus it.
    ''' </summary>
    Private Function BarCode_MSI_CalculateChecDigit_IBM11remainder(ByVal bdaBCdata As String) As Integer
        Dim Remainder As Integer
        Dim Modulus As Integer = 11
        Dim GrandTotal As Integer
        Dim Calc As Integer = 2
        Dim Ttemp As String = ""
        For i As Integer = bdaBCdata.Length To 1 Step -1
            GrandTotal += Val(Mid(bdaBCdata, i, 1)) * Calc
            Calc += 1
            If Calc > 7 Then Calc = 2
        Next
        Remainder = GrandTotal Mod Modulus
        'L remainder is the checksum
        Return Remainder
    End Function
    ''' <summary>
    ''' Works the same way as the IBM11 variant, except that the weights cycle from 2 to 9 before
    ''' wrapping back to 2.
    ''' </summary>
    Private Function BarCode_MSI_CalculateChecDigit_NCR11remainder(ByVal bdaBCdata As String) As Integer
        Dim Remainder As Integer
        Dim Modulus As Integer = 11
        Dim GrandTotal As Integer
        Dim Calc As Integer = 2
        Dim Ttemp As String = ""
        For i As Integer = bdaBCdata.Length To 1 Step -1
            GrandTotal += Val(Mid(bdaBCdata, i, 1)) * Calc
            Calc += 1
            If Calc > 9 Then Calc = 2
        Next
        Remainder = GrandTotal Mod Modulus
        'L remainder is the checksum
        Return Remainder
    End Function

    ''' <summary>
    ''' Returns the smallest box that holds every rectangle by checking both horizontal and both
    ''' vertical edges of each one. The list is read but not changed.
    ''' </summary>
    Public Sub BarCode_Rectangles_GetBounds(ByRef inpRects As List(Of RectangleF), _
                                ByRef ptUpperLeft As PointF, ByRef ptLowerRight As PointF)
        Dim i As Integer
        Dim MinX As Single = Single.MaxValue
        Dim MinY As Single = Single.MaxValue
        Dim MaxX As Single = Single.MinValue
        Dim MaxY As Single = Single.MinValue
        Dim aRect As RectangleF

        For i = 0 To inpRects.Count - 1
            aRect = inpRects(i)
            If aRect.Left < MinX Then MinX = aRect.Left
            If aRect.Right < MinX Then MinX = aRect.Right
            If aRect.Top < MinY Then MinY = aRect.Top
            If aRect.Bottom < MinY Then MinY = aRect.Bottom

            If aRect.Left > MaxX Then MaxX = aRect.Left
            If aRect.Right > MaxX Then MaxX = aRect.Right
            If aRect.Top > MaxY Then MaxY = aRect.Top
            If aRect.Bottom > MaxY Then MaxY = aRect.Bottom
        Next i
        ' With an empty list nothing updates the extremes, so the upper-left point is (MaxValue,
        ' MaxValue) and the lower-right point is (MinValue, MinValue).
        ptUpperLeft = New PointF(MinX, MinY)
        ptLowerRight = New PointF(MaxX, MaxY)
    End Sub
    ''' <summary>
    ''' Draws the four-state code. Every bar is NarrowBar wide and placed one WideBar pitch after
    ''' the previous one. Bar height and vertical offset come from the letter GetFDAT produces for
    ''' that bar. Here, unlike the other types, 0 also counts as "not set".
    ''' </summary>
    Public Sub BarCode_OneCodeIMB_GetRects(ByVal bdaBCdata As String, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, _
                            ByVal bddModuleWidth_Inches As Double, _
                            ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, _
                            ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, _
                            ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, _
                            ByRef retRectangles As List(Of RectangleF))

        retRectangles = New List(Of RectangleF)
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1.0
        If bddElementHeight_Inches = 65535 Or bddElementHeight_Inches = 0 Then bddElementHeightMult = 1.0 : bddElementHeight_Inches = 0.15
        If bddWideToNarrowRatio = 65535 Or bddWideToNarrowRatio = 0 Then bddWideToNarrowRatio = 2
        If bddModuleWidth_Inches = 255 Or bddModuleWidth_Inches = 0 Then bddModuleWidth_Inches = 0.019
        ' Whatever was passed or defaulted above, the module width used from here on is 0.021
        ' inch. At 300 DPI with ratio 2 that gives 6.3 px bars on a 12.6 px pitch.
        bddModuleWidth_Inches = 0.021
        'Convert some numbers for usage with inches and DPI
        Dim BarHeight As Double = bddElementHeight_Inches * bddDPIy
        Dim NarrowBar As Double = bddModuleWidth_Inches * bddDPIx
        Dim WideBar As Double = bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio
        Dim iCount As Integer 'on input ID Tag code 20 25 29 31 characters
        Select Case bddModifier
            Case 0 'routing code field is omitted
                iCount = Len(bdaBCdata)
                If iCount = 20 Then
                End If
            Case 1
                iCount = Len(bdaBCdata)
                If iCount = 25 Then
                End If
            Case 2
                iCount = Len(bdaBCdata)
                If iCount = 29 Then
                End If
            Case 3
                iCount = Len(bdaBCdata)
                If iCount = 31 Then
                End If
        End Select
        Dim IF_FDAT As String 'string with 'T', 'D', 'A', 'F' characters
        Dim i As Integer
        Dim ch As String = ""
        ' All of bdaBCdata is passed along. GetFDAT takes the first 20 characters as the main
        ' digits and the rest as the routing digits.
        IF_FDAT = BarCode_OneCodeIMB_GetFDAT(bdaBCdata)
        IF_FDAT = Trim(IF_FDAT) 'exclude 1 character that simulates quiet zone


        'Draw the barcode iteratively

        Dim LastSize As Double = 0
        Dim PosX As Double = bddXpos
        Dim PosY As Double = bddYpos
        Dim WhiteSpace As Boolean = True

        For i = 1 To IF_FDAT.Length
            ch = Mid(IF_FDAT, i, 1)
            Select Case ch
                Case " "
                ' Top two thirds of the bar height.
                Case "A"
                    retRectangles.Add(New RectangleF(PosX, PosY, NarrowBar, BarHeight * 2 / 3))
                    PosX = PosX + WideBar
                ' Bottom two thirds, starting one third down.
                Case "D"
                    retRectangles.Add(New RectangleF(PosX, PosY + BarHeight * 1 / 3, NarrowBar, BarHeight * 2 / 3))
                    PosX = PosX + WideBar
                ' Middle third only.
                Case "T"
                    retRectangles.Add(New RectangleF(PosX, PosY + BarHeight * 1 / 3, NarrowBar, BarHeight * 1 / 3))
                    PosX = PosX + WideBar

                ' Full height.
                Case "F"
                    retRectangles.Add(New RectangleF(PosX, PosY, NarrowBar, BarHeight * 3 / 3))
                    PosX = PosX + WideBar
            End Select

        Next

        retWidthOfBC = PosX - bddXpos
        retHeightOfBC = BarHeight
    End Sub

    ''' <summary>
    ''' Subtracts bit by bit from the right, writing digits in front of the result. On 0 minus 1 it
    ''' writes 1 and borrows by scanning left in inpStr1, turning 0s into 1s until a 1 is found and
    ''' cleared. If no 1 is found, the result wraps within the input width and retNegative is True.
    ''' For example, "0001" - "0010" gives "1111", returned as "00001111" with retNegative True.
    ''' </summary>
    Private Function BarCode_OneCodeIMB_BinStr_SubtractBin(ByVal inpStr1 As String, ByVal inpStr2 As String, _
                                    ByRef retNegative As Boolean) As String
        'assume inpStr1/2 are binary numbers with same length
        'returns inpStr1-inpStr2
        'android, this function returns 
        'regardless of positive or negative result of subtraction

        '  pls note result may have more chars then input strings

        Dim retStr As String = ""
        ' Shorter inputs are left-padded with zeros so both strings line up digit for digit.
        Dim iLen1 As Integer = Len(inpStr1)
        Dim iLen2 As Integer = Len(inpStr2)

        'first make both strings same length
        If iLen1 > iLen2 Then inpStr2 = New String("0"c, (iLen1 - iLen2)) + inpStr2
        If iLen2 > iLen1 Then inpStr1 = New String("0"c, (iLen2 - iLen1)) + inpStr1


        iLen1 = Len(inpStr1)

        Dim Operator_Char As String = ""
        Dim i As Integer
        Dim j As Integer
        Dim NegLast As Boolean = False

        For i = iLen1 To 1 Step -1
            Select Case CInt(Val(Mid(inpStr1, i, 1))) - CInt(Val(Mid(inpStr2, i, 1)))
                Case 0 : retStr = "0" + retStr
                Case 1 : retStr = "1" + retStr
                Case -1
                    retStr = "1" + retStr 'leen 0-1=1 NegBX, the third reslt from 278 10=1 too.
                    NegLast = True

                    For j = i - 1 To 1 Step -1
                        If Mid(inpStr1, j, 1) = "1" Then
                            Mid(inpStr1, j, 1) = "0"
                            NegLast = False
                            Exit For
                        Else
                            Mid(inpStr1, j, 1) = "1"
                        End If
                    Next
                Case Else
            End Select
        Next
        ' The result is left-padded to a whole number of 8-bit groups.
        If Len(retStr) Mod 8 <> 0 Then retStr = New String("0"c, (8 - (Len(retStr) Mod 8))) + retStr
        ' Only the borrow from the last 0-minus-1 step is reported.
        retNegative = NegLast
        Return retStr
    End Function
    ''' <summary>
    ''' Converts addInt with BarCode_OneCodeIMB_BinStr_Dec2Bin_INT and adds the result with
    ''' BarCode_OneCodeIMB_BinStr_AddBin. What happens with a negative addInt depends on those two
    ''' helpers.
    ''' </summary>
    Private Function BarCode_OneCodeIMB_BinStr_AddInt(ByVal inpStr1 As String, ByVal addInt As Integer) As String
        'inpStr1=binary number
        'addint  =integer (may be negative)
        'returns inpStr1+addInt
        Dim retstr As String = ""
        Dim addStr As String = BarCode_OneCodeIMB_BinStr_Dec2Bin_INT(addInt, False)
        retstr = BarCode_OneCodeIMB_BinStr_AddBin(inpStr1, addStr)
        Return retstr
    End Function

    ''' <summary>
    ''' Reverses all 16 bits. For example, 1 becomes 32768. Callers shift right by 3 to reverse only
    ''' the low 13 bits.
    ''' </summary>
    Private Function BarCode_OneCodeIMB_ReverseUShort(ByVal inpVal As UInt16) As UInt16
        Dim retVal As UInt16 = 0
        For i As Integer = 0 To 15
            retVal = retVal << 1
            retVal = retVal Or (inpVal And 1)
            inpVal = inpVal >> 1
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Fills retTable with every 13-bit value that has exactly inpN bits set. A value and its
    ''' 13-bit mirror are stored as an adjacent pair from the front, while values that are their own
    ''' mirror are stored from the back. Returns True only when the two ends meet with no gap and no
    ''' overlap. For example, with N = 2, 3 and 6144 form a pair, while 4097 is its own mirror and
    ''' goes at the end.
    ''' </summary>
    Private Function BarCode_OneCodeIMB_CodeWordsToCharCodes_BuildTableNof13(ByRef retTable() As Integer, _
                                                        ByVal inpN As Integer, ByVal inpTableLength As Integer) As Boolean
        Dim retSucces As Boolean
        'find values between 0-8191 with exactly inpN bits set...
        Dim uShortTest As UInt16
        Dim uShortTest_low As Integer
        Dim uShortTest_high As Integer
        Dim uShortTestRev As UInt16
        Dim iCntBits As Integer
        Dim i As Integer

        uShortTest_low = 0 'table to be filled from first position on
        uShortTest_high = inpTableLength - 1 'table to be filled from last position backwards

        For uShortTest = 0 To 8191
            iCntBits = 0
            For i = 0 To 12
                ' Bit i is tested by masking with BarCode_TwoPowersINT(i).
                If uShortTest And BarCode_TwoPowersINT(i) Then iCntBits += 1
            Next
            If iCntBits = inpN Then
                ' The 16-bit reversal puts the 13 relevant bits in the top positions, and shifting
                ' right by 3 brings them back to bits 0 to 12.
                uShortTestRev = BarCode_OneCodeIMB_ReverseUShort(uShortTest) >> 3

                ' A mirror smaller than the value is skipped, because that pair was already stored
                ' when the loop reached the smaller value.
                If uShortTestRev = uShortTest Then
                    'store only one value to table (its palindrom)
                    retTable(uShortTest_high) = uShortTest
                    uShortTest_high -= 1
                ElseIf uShortTestRev > uShortTest Then
                    'store both values to table
                    retTable(uShortTest_low) = uShortTest
                    uShortTest_low += 1
                    retTable(uShortTest_low) = uShortTestRev
                    uShortTest_low += 1
                End If
            End If
        Next

        ' The exact fit depends on the table length matching the number of qualifying values.
        If uShortTest_low <> uShortTest_high + 1 Then
            retSucces = False
        Else
            retSucces = True
        End If
        Return retSucces
    End Function

    ''' <summary>
    ''' Converts each codeword to a 13-bit character code through two generated tables. Then, for
    ''' every 1 in bits 2 to 11 of the 11-bit CRC string, the matching character code is inverted
    ''' (bit 2 for code 9, down to bit 11 for code 0). Bit 1 is handled in BitsToCodeWords instead.
    ''' </summary>
    Private Sub BarCode_OneCodeIMB_CodeWordsToCharCodes(ByRef inpCodeWords() As Integer, ByRef retCharCodes() As UInt16, _
                                            ByVal inpCRCvalInt As Integer)
        ' The 5-of-13 table has 1287 slots (13 choose 5) and the 2-of-13 table has 78 (13 choose
        ' 2), so each table is filled exactly.
        Dim LookUp5bitTable(1286) As Integer
        Dim LookUp2bitTable(77) As Integer
        BarCode_OneCodeIMB_CodeWordsToCharCodes_BuildTableNof13(LookUp5bitTable, 5, LookUp5bitTable.Length)
        BarCode_OneCodeIMB_CodeWordsToCharCodes_BuildTableNof13(LookUp2bitTable, 2, LookUp2bitTable.Length)

        Dim iTableSize As Integer = inpCodeWords.Length
        ReDim retCharCodes(iTableSize - 1)
        Dim i As Integer
        For i = 0 To inpCodeWords.Length - 1
            ' Codewords 0 to 1286 index the 5-bit table. Higher codewords start again at index 0
            ' of the 2-bit table.
            If inpCodeWords(i) <= 1286 Then
                retCharCodes(i) = LookUp5bitTable(inpCodeWords(i))
            Else
                retCharCodes(i) = LookUp2bitTable(inpCodeWords(i) - 1287)
            End If
        Next
        'add extra ones...
        Dim str11bits As String
        str11bits = BarCode_OneCodeIMB_BinStr_Dec2Bin_INT(inpCRCvalInt, False)
        ' Only the last 11 binary digits are kept. The Mid positions below assume the string still
        ' has 11 characters after this.
        str11bits = Microsoft.VisualBasic.Right(str11bits, 11)
        Dim strtemp As String = ""
        If Mid(str11bits, 2, 1) = "1" Then
            'inverting codeword 9 is the same as added a 659 to the frame group value of codeword 9.
            'so substract  1365(total of 11 bits)-659=636
            'subtract 636*2 from previous codeword
            retCharCodes(9) = Not retCharCodes(9)
            ' Not on a UInt16 also sets the three bits above bit 12, and the mask clears them. For
            ' example, 31 becomes 8160.
            retCharCodes(9) = retCharCodes(9) And CUInt(8191)
        End If
        If Mid(str11bits, 3, 1) = "1" Then
            retCharCodes(8) = Not retCharCodes(8)
            retCharCodes(8) = retCharCodes(8) And CUInt(8191)
        End If

        If Mid(str11bits, 4, 1) = "1" Then
            retCharCodes(7) = Not retCharCodes(7)
            retCharCodes(7) = retCharCodes(7) And CUInt(8191)
        End If

        If Mid(str11bits, 5, 1) = "1" Then
            retCharCodes(6) = Not retCharCodes(6)
            retCharCodes(6) = retCharCodes(6) And CUInt(8191)
        End If

        If Mid(str11bits, 6, 1) = "1" Then
            retCharCodes(5) = Not retCharCodes(5)
            retCharCodes(5) = retCharCodes(5) And CUInt(8191)
        End If

        If Mid(str11bits, 7, 1) = "1" Then
            retCharCodes(4) = Not retCharCodes(4)
            retCharCodes(4) = retCharCodes(4) And CUInt(8191)
        End If

        If Mid(str11bits, 8, 1) = "1" Then
            retCharCodes(3) = Not retCharCodes(3)
            retCharCodes(3) = retCharCodes(3) And CUInt(8191)
        End If

        If Mid(str11bits, 9, 1) = "1" Then
            retCharCodes(2) = Not retCharCodes(2)
            retCharCodes(2) = retCharCodes(2) And CUInt(8191)
        End If

        If Mid(str11bits, 10, 1) = "1" Then
            retCharCodes(1) = Not retCharCodes(1)
            retCharCodes(1) = retCharCodes(1) And CUInt(8191)
        End If

        If Mid(str11bits, 11, 1) = "1" Then
            retCharCodes(0) = Not retCharCodes(0)
            retCharCodes(0) = retCharCodes(0) And CUInt(8191)
        End If

    End Sub

    ''' <summary>
    ''' Splits the 104-bit binary string into ten codewords by repeated division, starting with
    ''' codeword 9. Each quotient string feeds the next division. Codeword 9 is then doubled, and
    ''' codeword 0 gets 659 added when the leftmost of the 11 CRC bits is 1.
    ''' </summary>
    Private Sub BarCode_OneCodeIMB_BitsToCodeWords(ByVal binDataStrBits As String, ByRef retCodeWords() As Integer, _
                                   ByVal inpCRCvalInt As Integer)
        ReDim retCodeWords(9)
        Dim strTemp As String = ""
        Dim Rt As Integer = 0


        'convert total string (binary format) to codewords
        strTemp = BarCode_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 636, Rt) : retCodeWords(9) = Rt : binDataStrBits = strTemp
        ' Each call returns the quotient as a binary string and puts the remainder in Rt. Here the
        ' divisor is 636, so codeword 9 ranges from 0 to 635. The following eight calls divide by
        ' 1365 for codewords 8 down to 1.
        strTemp = BarCode_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, Rt) : retCodeWords(8) = Rt : binDataStrBits = strTemp
        strTemp = BarCode_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, Rt) : retCodeWords(7) = Rt : binDataStrBits = strTemp
        strTemp = BarCode_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, Rt) : retCodeWords(6) = Rt : binDataStrBits = strTemp
        strTemp = BarCode_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, Rt) : retCodeWords(5) = Rt : binDataStrBits = strTemp
        strTemp = BarCode_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, Rt) : retCodeWords(4) = Rt : binDataStrBits = strTemp
        strTemp = BarCode_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, Rt) : retCodeWords(3) = Rt : binDataStrBits = strTemp
        strTemp = BarCode_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, Rt) : retCodeWords(2) = Rt : binDataStrBits = strTemp
        strTemp = BarCode_OneCodeIMB_BinStr_DivideInt(binDataStrBits, 1365, Rt) : retCodeWords(1) = Rt : binDataStrBits = strTemp
        ' Whatever quotient is left after the last division becomes codeword 0.
        retCodeWords(0) = BarCode_OneCodeIMB_BinStr_Bin2Dec_INT(binDataStrBits, False)

        'adjust values...

        retCodeWords(9) *= 2

        Dim str11bits As String
        str11bits = BarCode_OneCodeIMB_BinStr_Dec2Bin_INT(inpCRCvalInt, False)
        str11bits = Microsoft.VisualBasic.Right(str11bits, 11)

        If Left(str11bits, 1) = "1" Then
            retCodeWords(0) += 659
        End If

    End Sub
    ''' <summary>
    ''' Packs the tracking digits (the first 20 characters) and an optional 0-, 5-, 9- or 11-digit
    ''' routing code into one 104-bit binary number. That number is then turned into the CRC, the
    ''' codewords, the character codes and finally the bar-letter string.
    ''' </summary>
    Public Function BarCode_OneCodeIMB_GetFDAT(ByVal bdaBCdata As String) As String
        Dim iPos As Integer = 0
        Dim LenRoutingcode As Integer = Len(bdaBCdata) - 20
        Dim ActualRoutingCode As String = Mid(bdaBCdata, 1 + 20) 'USPS routing code
        Dim LongValue As Long

        ' Routing lengths get different offsets, so 5-, 9- and 11-digit codes never map to the
        ' same value. Any other length leaves LongValue at 0.
        If LenRoutingcode = 0 Then
            LongValue = 0
        ElseIf LenRoutingcode = 5 Then
            LongValue = CLng(Val(ActualRoutingCode)) + 1
        ElseIf LenRoutingcode = 9 Then
            LongValue = CLng(Val(ActualRoutingCode)) + 100000 + 1
        ElseIf LenRoutingcode = 11 Then
            LongValue = CLng(Val(ActualRoutingCode)) + 1000000000 + 100000 + 1
        End If
        Dim bdecTemp As Decimal
        Dim binTemp As String = ""

        ' The first digit is mixed in with a factor of 10 and the second with a factor of 5. For
        ' example, routing "12345" gives 12346, and data starting "01" gives (12346*10 + 0)*5 + 1
        ' = 617301.
        bdecTemp = CDec(LongValue)
        bdecTemp *= 10
        bdecTemp += CDec(Val(Mid(bdaBCdata, 1, 1)))
        bdecTemp *= 5
        bdecTemp += CDec(Val(Mid(bdaBCdata, 2, 1)))
        binTemp = BarCode_OneCodeIMB_BinStr_Dec2Bin_LONG(Convert.ToInt64(bdecTemp), False)
        Dim Binlen = Len(binTemp)

        Dim IntPartBinDataStr_Dec As String = bdecTemp
        ' Digits 3 to 20 are appended in base 10 using binary-string arithmetic, because the total
        ' goes beyond the range of Long.
        For iPos = 3 To 20
            IntPartBinDataStr_Dec += Mid(bdaBCdata, iPos, 1)
            binTemp = BarCode_OneCodeIMB_BinStr_MultiplyInt(binTemp, 10)
            Binlen = Len(binTemp)
            binTemp = BarCode_OneCodeIMB_BinStr_AddInt(binTemp, CInt(Val(Mid(bdaBCdata, iPos, 1))))
            Binlen = Len(binTemp)
        Next iPos

        ' The value is left-padded to exactly 104 bits before the CRC and codeword steps, which
        ' both depend on that width.
        If Len(binTemp) <> 104 Then
            binTemp = New String("0"c, (104 - Len(binTemp))) + binTemp
        End If

        'Convert binary string to 11bit crc code
        Dim CRCvalInt As Integer = 0
        ' The CRC has to be computed before the codewords, because both following steps read its
        ' bits.
        CRCvalInt = BarCode_OneCodeIMB_GetCRC(binTemp)

        'Convert binary string to 10 codeword values
        Dim CodeWords(9) As Integer
        BarCode_OneCodeIMB_BitsToCodeWords(binTemp, CodeWords, CRCvalInt)

        'retrieve 10 charcodes (13bit codes) values from codeword index 0-1286 or 1287-1363 
        Dim CharCodes_13(9) As UInt16
        BarCode_OneCodeIMB_CodeWordsToCharCodes(CodeWords, CharCodes_13, CRCvalInt)

        'Translate 10 charcodes to FDAT value string
        Dim retStr As String = ""

        retStr = BarCode_OneCodeIMB_CharCodesToFDATs(CharCodes_13)
        Return retStr
    End Function

    ''' <summary>
    ''' Parses a binary string with Convert.ToInt32, optionally reversing it first. A 32-digit
    ''' string starting with 1 comes back as a negative Int32.
    ''' </summary>
    Private Function BarCode_OneCodeIMB_BinStr_Bin2Dec_INT(ByRef sBin As String, Optional ByVal ReverseBits As Boolean = False) As Integer
        Dim retInt As Integer = 0
        If ReverseBits Then
            retInt = Convert.ToInt32(StrReverse(sBin), 2)
        Else
            retInt = Convert.ToInt32(sBin, 2)
        End If
        Return retInt
    End Function


End Module
