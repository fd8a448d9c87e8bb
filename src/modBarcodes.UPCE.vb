' Turns a digit string into the filled rectangles of a six-digit zero-suppressed barcode. The
' input is padded with a leading zero and a hyphen, and a check digit is obtained from
' BarCode_UPC_CalculateCheckDigit. The text is then compressed to six digits by matching zero
' patterns around the hyphen. Each digit expands to a four-run width group, and the check digit
' decides which groups are mirrored with BarCode_String_Reverse. Guard runs are added at both
' ends, and one loop converts the resulting width string into RectangleF bars at the requested
' position, reporting the total size in device pixels.
Imports System.Drawing
Imports System.Drawing.Imaging

Partial Module modBarcodes


    ''' <summary>
    ''' Results come back through the ByRef parameters, and all sizes are inches times the given
    ''' DPI. bdaBCdata is expected to hold only digits: the first five characters form one half, and
    ''' everything from the sixth character on forms the other half.
    ''' </summary>
    Public Sub BarCode_UPCE_GetRects(ByVal bdaBCdata As String, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, ByRef retRectangles As List(Of RectangleF))

        ' A new list is assigned on every call, so any list the caller passed in is replaced
        ' rather than appended to.
        retRectangles = New List(Of RectangleF)

        ' The value 65535, and 255 for the module width below, serves as a "not set" marker that
        ' selects a built-in default.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1.0
        ' An unset height also forces the multiplier back to 1.0, even if the caller supplied one.
        If bddElementHeight_Inches = 65535 Then
            bddElementHeightMult = 1.0 : bddElementHeight_Inches = 0.7
        End If
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 9 / 4
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 13 / 1000

        ' CInt rounds to whole pixels, using banker's rounding at .5. For example, 0.7 in at 300
        ' dpi gives 210, and 0.013 in at 300 dpi gives 3.9, which rounds to 4. Every run drawn
        ' below is a whole multiple of bddFt.
        Dim bddElemHeight As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim bddFt As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim bddWideElemWidth As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        ' The table is indexed by character code, so only '0' (48) through '9' (57) have entries.
        ' Each entry is four single-digit run widths that add up to seven, and the drawing loop
        ' reads them as multiples of bddFt. Any other character code gives Nothing.
        Dim bdaBC(255) As String
        bdaBC(48) = "3211"
        bdaBC(49) = "2221"
        bdaBC(50) = "2122"
        bdaBC(51) = "1411"
        bdaBC(52) = "1132"
        bdaBC(53) = "1231"
        bdaBC(54) = "1114"
        bdaBC(55) = "1312"
        bdaBC(56) = "1213"
        bdaBC(57) = "3112"


        Dim intCtr As Integer = 0
        Dim intCharAsc As Integer = 0

        Dim l As Integer
        ' The hyphen is the only one in tempS, so every zero pattern below, each of which contains
        ' a hyphen, can match at only one alignment. For example, input "1200000005" gives
        ' "012000-00005".
        Dim s1 As String, tempS As String = "0" + Left(bdaBCdata, 5) + "-" + Mid(bdaBCdata, 6)

        ' The hyphen is stripped before the check digit is computed. The result l is both appended
        ' to the text and used to choose the mirroring pattern.
        l = BarCode_UPC_CalculateCheckDigit(Replace(tempS, "-", ""))


        ' For a ten-digit input, tempS is now thirteen characters: position 1 is the zero, 2-6 the
        ' first half, 7 the hyphen, 8-12 the second half and 13 the check digit. The Mid$ offsets
        ' below depend on this layout.
        tempS = tempS & l

        ' When a pattern matches, fg$ is replaced by five kept digits plus a final digit naming
        ' that pattern. The tests run in sequence and none of them stops the others, so the last
        ' matching pattern wins.
        Const zero$ = "000-00"
        Const one$ = "100-00"
        Const two$ = "200-00"
        Const three$ = "00-000"
        Const four$ = "0-0000"
        Const five$ = "-00005"
        Const six$ = "-00006"
        Const seven$ = "-00007"
        Const eight$ = "-00008"
        Const nine$ = "-00009"
        Dim d%
        Dim fg$ = ""
        ' Trace for "012000-00005": "000-00" gives "120050", "00-000" gives "120053", "0-0000"
        ' gives "120054", and finally "-00005" gives "120005", which is kept. If nothing matches,
        ' fg$ stays empty, and Asc on an empty string later raises ArgumentException.
        d% = InStr(1, tempS, zero, CompareMethod.Binary) 'create the UPCE
        If d% Then fg$ = Mid$(tempS, 2, 2) + Mid$(tempS, 10, 3) + "0"
        d% = InStr(1, tempS, one, CompareMethod.Binary)
        If d% Then fg$ = Mid$(tempS, 2, 2) + Mid$(tempS, 10, 3) + "1"
        d% = InStr(1, tempS, two, CompareMethod.Binary)
        If d% Then fg$ = Mid$(tempS, 2, 2) + Mid$(tempS, 10, 3) + "2"
        d% = InStr(1, tempS, three, CompareMethod.Binary)
        If d% Then fg$ = Mid$(tempS, 2, 3) + Mid$(tempS, 11, 2) + "3"
        d% = InStr(1, tempS, four, CompareMethod.Binary)
        If d% Then fg$ = Mid$(tempS, 2, 4) + Mid$(tempS, 12, 1) + "4"
        d% = InStr(1, tempS, five, CompareMethod.Binary)
        If d% Then fg$ = Mid$(tempS, 2, 5) + "5"
        d% = InStr(1, tempS, six, CompareMethod.Binary)
        If d% Then fg$ = Mid$(tempS, 2, 5) + "6"
        d% = InStr(1, tempS, seven, CompareMethod.Binary)
        If d% Then fg$ = Mid$(tempS, 2, 5) + "7"
        d% = InStr(1, tempS, eight, CompareMethod.Binary)
        If d% Then fg$ = Mid$(tempS, 2, 5) + "8"
        d% = InStr(1, tempS, nine, CompareMethod.Binary)
        If d% Then fg$ = Mid$(tempS, 2, 5) + "9"
        ' From here bdaBCdata holds the six compressed digits. The check digit is not drawn as a
        ' group of its own; it only selects which groups are mirrored.
        bdaBCdata = fg$
        s1 = ""
        ' Each case states, digit by digit, whether the width group is reversed or used as stored.
        ' The first digit is reversed in every case. A value of l outside 0 to 9 leaves s1 empty,
        ' so only the guard runs are drawn.
        Select Case l
            ' With l = 0, the first three groups are reversed. For example, digit '0' reversed is
            ' "1123": space 1, bar 1, space 2, bar 3 modules.
            Case 0
                intCharAsc = Asc(Mid$(bdaBCdata, 1, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 2, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 3, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 4, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 5, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 6, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
            Case 1
                intCharAsc = Asc(Mid$(bdaBCdata, 1, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 2, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 3, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 4, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 5, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 6, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
            Case 2
                intCharAsc = Asc(Mid$(bdaBCdata, 1, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 2, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 3, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 4, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 5, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 6, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
            Case 3
                intCharAsc = Asc(Mid$(bdaBCdata, 1, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 2, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 3, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 4, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 5, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 6, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
            Case 4
                intCharAsc = Asc(Mid$(bdaBCdata, 1, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 2, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 3, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 4, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 5, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 6, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
            Case 5
                intCharAsc = Asc(Mid$(bdaBCdata, 1, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 2, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 3, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 4, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 5, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 6, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
            Case 6
                intCharAsc = Asc(Mid$(bdaBCdata, 1, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 2, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 3, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 4, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 5, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 6, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
            Case 7
                intCharAsc = Asc(Mid$(bdaBCdata, 1, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 2, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 3, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 4, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 5, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 6, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
            Case 8
                intCharAsc = Asc(Mid$(bdaBCdata, 1, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 2, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 3, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 4, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 5, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 6, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
            Case 9
                intCharAsc = Asc(Mid$(bdaBCdata, 1, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 2, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 3, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 4, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 5, 1))
                s1 = s1 + bdaBC(intCharAsc) + " "
                intCharAsc = Asc(Mid$(bdaBCdata, 6, 1))
                s1 = s1 + BarCode_String_Reverse(bdaBC(intCharAsc)) + " "
        End Select

        ' Trim removes the trailing space, so the closing guard follows after exactly one
        ' separator.
        s1 = Trim(s1)
        ' Because of the alternation in the loop, the leading "111" draws bar, space, bar. The
        ' trailing "111111" starts after a separator and so draws space, bar, space, bar, space,
        ' bar. The total is 3 + 6 × 7 + 6 = 51 modules.
        s1 = "111 " & s1 & " 111111"

        Dim bddCurrWidth As Double = 0
        Dim bddCurrXpos As Double = bddXpos
        Dim bddCurrYpos As Double = bddYpos
        ' The state starts as bar, so the first run of the start guard is drawn.
        Dim bddDrawBar = True

        For intCtr = 1 To s1.Length
            ' A separator adds no width and resets the state, so the first run of the next group
            ' is always a space.
            If Mid(s1, intCtr, 1) = " " Then
                bddCurrWidth = 0
                bddDrawBar = False
                GoTo nextintCtr
            End If
            ' Val of one digit is 0 to 9, making a run that many module widths. For example, '3'
            ' with bddFt = 4 is 12 pixels.
            bddCurrWidth = Val(Mid(s1, intCtr, 1)) * bddFt

            ' Only bar runs produce rectangles. They all share the same top and height, so the
            ' guard bars are the same height as the data bars.
            If bddDrawBar Then retRectangles.Add(New RectangleF(CSng(bddCurrXpos), CSng(bddCurrYpos), CSng(bddCurrWidth), CSng(bddElemHeight)))
            bddDrawBar = Not bddDrawBar

nextintCtr:
            ' The position advances for both bars and spaces, and separators arrive here with a
            ' width of zero.
            bddCurrXpos += bddCurrWidth

        Next intCtr

        ' The width is the distance travelled, 51 × bddFt, for example 204 pixels when bddFt is 4.
        ' The height is the rounded element height.
        retWidthOfBC = CInt(bddCurrXpos - bddXpos)
        retHeightOfBC = CInt(bddElemHeight)

    End Sub
    ''' <summary>
    ''' Returns the characters in reverse order, turning a run group into its mirror image, for
    ''' example "3211" into "1123". A Nothing argument, as produced by looking up a non-digit
    ''' character, raises NullReferenceException at ToCharArray.
    ''' </summary>
    Private Function BarCode_String_Reverse(ByVal targetString As String) As String
        Dim s As Char() = targetString.ToCharArray()
        Array.Reverse(s)
        Return New String(s)
    End Function


End Module
