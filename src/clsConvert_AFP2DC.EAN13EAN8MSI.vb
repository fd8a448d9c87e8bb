' Draws EAN-13, EAN-8 and MSI barcodes onto a device context with rectangles through
' modDC.hDC_DrawRect. Each routine replaces sentinel size values with defaults and converts inch
' sizes to whole pixels with the DPI. It then appends check digits through helper methods and
' builds a text pattern from per-digit lookup tables, with a space after each character's pattern.
' A final loop walks that pattern from left to right, drawing bars and moving x, and returns the
' drawn width and bar height through the ByRef arguments.
Imports System.Text
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Partial Friend Class clsConvert_AFP2DC

    ''' <summary>
    ''' Expects digits only, with at least six after the first; the check digit is computed and
    ''' appended here, so it must not be in bdaBCdata already.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_EAN13(ByVal barcodeDC As Integer, _
    ByVal bdaBCdata As String, _
    ByVal bddWidth As Integer, _
    ByVal bddHeight As Integer, _
    ByVal bddDPIx As Integer, _
    ByVal bddDPIy As Integer, _
    ByVal bddColor As Integer, _
    ByVal bddModuleWidth_Inches As Double, _
    ByVal bddElementHeight_Inches As Double, _
    ByVal bddElementHeightMult As Double, _
    ByVal bddWideToNarrowRatio As Double, _
    ByVal bddModifier As Integer, _
    ByVal bddXpos As Integer, _
    ByVal bddYpos As Integer, _
    ByRef retWidth As Integer, _
    ByRef retHeight As Integer, _
    ByVal showDebugMarks As Boolean)

        Dim i As Integer
        ' 65535 in the height fields and 255 in the module width mean no value was given, so the
        ' defaults below are used instead.
        If (bddElementHeightMult = 65535) Then
            bddElementHeightMult = 1
        End If
        ' A defaulted height also resets the multiplier, so a supplied multiplier is ignored
        ' whenever the height itself is defaulted.
        If (bddElementHeight_Inches = 65535) Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.7
        End If
        If (bddWideToNarrowRatio = 65535) Then
            bddWideToNarrowRatio = 2.25
        End If
        If (bddModuleWidth_Inches = 255) Then
            bddModuleWidth_Inches = 0.013
        End If

        ' CInt rounds to whole pixels, so every module has the same width. For example, 0.7 inch
        ' at 300 DPI gives 210 rows, and 0.013 inch at 300 DPI gives 3.9, which rounds to 4 pixels
        ' per module.
        Dim BarInPixelsY As Double = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        Dim BarInPixelsX As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim BarInPixelsXw As Double = CInt((bddModuleWidth_Inches * bddDPIx) * bddWideToNarrowRatio)

        Dim binString As String             '----bar string to write
        Dim asciiValue As Integer           '----ascii code of data character (string)
        ' The tables are indexed by character code, so only the entries for "0" to "9" are filled.
        ' Any other character finds Nothing, which concatenates as an empty string and adds only a
        ' separator.
        Dim EANLTab(0 To 255) As String     '----left  side/A
        EANLTab(Asc("0")) = "0001101"
        EANLTab(Asc("1")) = "0011001"
        EANLTab(Asc("2")) = "0010011"
        EANLTab(Asc("3")) = "0111101"
        EANLTab(Asc("4")) = "0100011"
        EANLTab(Asc("5")) = "0110001"
        EANLTab(Asc("6")) = "0101111"
        EANLTab(Asc("7")) = "0111011"
        EANLTab(Asc("8")) = "0110111"
        EANLTab(Asc("9")) = "0001011"
        ' The left-hand digits use this even-parity set or the odd set above. Which set each
        ' position uses depends on the first digit, so the first digit is carried by parity and is
        ' not drawn as bars of its own.
        Dim EANLTab_Even(0 To 255) As String '----left  side/B
        EANLTab_Even(Asc("0")) = "0100111"
        EANLTab_Even(Asc("1")) = "0110011"
        EANLTab_Even(Asc("2")) = "0011011"
        EANLTab_Even(Asc("3")) = "0100001"
        EANLTab_Even(Asc("4")) = "0011101"
        EANLTab_Even(Asc("5")) = "0111001"
        EANLTab_Even(Asc("6")) = "0000101"
        EANLTab_Even(Asc("7")) = "0010001"
        EANLTab_Even(Asc("8")) = "0001001"
        EANLTab_Even(Asc("9")) = "0010111"
        ' The right-half set is used for positions 8 to the end, including the appended check
        ' digit.
        Dim EANRTab(0 To 255) As String     '----right side/C
        EANRTab(Asc("0")) = "1110010"
        EANRTab(Asc("1")) = "1100110"
        EANRTab(Asc("2")) = "1101100"
        EANRTab(Asc("3")) = "1000010"
        EANRTab(Asc("4")) = "1011100"
        EANRTab(Asc("5")) = "1001110"
        EANRTab(Asc("6")) = "1010000"
        EANRTab(Asc("7")) = "1000100"
        EANRTab(Asc("8")) = "1001000"
        EANRTab(Asc("9")) = "1110100"

        Dim checkChar As Integer = 0 '----use check character
        Dim checkDigit As Integer
        checkDigit = Me.AFP2DC_DrawBBC_EAN13_GetCheckDigit(bdaBCdata)
        ' The integer check digit is concatenated as its decimal text, so 12 input digits become
        ' 13 characters.
        bdaBCdata = bdaBCdata & checkDigit

        binString = ""
        asciiValue = 0

        '--parsing data structure
        Dim ean_first_num As String = Mid(bdaBCdata, 1, 1)
        ' Each branch fixes the odd/even pattern for positions 2 to 7. For example, a leading "1"
        ' gives odd, odd, even, odd, even, even. Any other leading character adds no left-half
        ' patterns.
        If (ean_first_num = "0") Then
            checkChar = 2
            ' checkChar is reused here only as the starting position 2, so positions 2 to 7 all
            ' use the odd set.
            For i = checkChar To 7
                asciiValue = Asc(Mid(bdaBCdata, i, 1))
                binString = binString & EANLTab(asciiValue) & " "
            Next
        ElseIf (ean_first_num = "1") Then
            asciiValue = Asc(Mid(bdaBCdata, 2, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 3, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 4, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 5, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 6, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 7, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
        ElseIf (ean_first_num = "2") Then
            asciiValue = Asc(Mid(bdaBCdata, 2, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 3, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 4, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 5, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 6, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 7, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
        ElseIf (ean_first_num = "3") Then
            asciiValue = Asc(Mid(bdaBCdata, 2, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 3, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 4, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 5, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 6, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 7, 1))
            binString = binString & EANLTab(asciiValue) & " "
        ElseIf (ean_first_num = "4") Then
            asciiValue = Asc(Mid(bdaBCdata, 2, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 3, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 4, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 5, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 6, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 7, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
        ElseIf (ean_first_num = "5") Then
            asciiValue = Asc(Mid(bdaBCdata, 2, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 3, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 4, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 5, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 6, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 7, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
        ElseIf (ean_first_num = "6") Then
            asciiValue = Asc(Mid(bdaBCdata, 2, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 3, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 4, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 5, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 6, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 7, 1))
            binString = binString & EANLTab(asciiValue) & " "
        ElseIf (ean_first_num = "7") Then
            asciiValue = Asc(Mid(bdaBCdata, 2, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 3, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 4, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 5, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 6, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 7, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
        ElseIf (ean_first_num = "8") Then
            asciiValue = Asc(Mid(bdaBCdata, 2, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 3, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 4, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 5, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 6, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 7, 1))
            binString = binString & EANLTab(asciiValue) & " "
        ElseIf (ean_first_num = "9") Then
            asciiValue = Asc(Mid(bdaBCdata, 2, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 3, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 4, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 5, 1))
            binString = binString & EANLTab(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 6, 1))
            binString = binString & EANLTab_Even(asciiValue) & " "
            asciiValue = Asc(Mid(bdaBCdata, 7, 1))
            binString = binString & EANLTab(asciiValue) & " "
        End If

        '----handle center marker
        binString = binString & "01010" & " "

        '----Loop through each char of the data to be encoded:
        For i = 8 To bdaBCdata.Length
            ' With 13 characters, positions 8 to 13 give six right-hand patterns. A longer input
            ' adds one more seven-module pattern for each extra character.
            asciiValue = Asc(Mid(bdaBCdata, i, 1))
            binString = binString & EANRTab(asciiValue) & " "
        Next

        '----end handle center marker
        binString = Trim(binString)

        '----Add start and terminate sequences
        binString = "101 " & binString & " 101"

        '----draw the binary barcode
        Dim x As Double
        Dim y As Double
        Dim ccy As String
        ' A 13-digit code has 3 + 42 + 5 + 42 + 3 = 95 modules. At 4 pixels per module, that is
        ' 380 pixels.
        x = bddXpos
        y = bddYpos
        For i = 1 To Len(binString)
            ccy = Mid(binString, i, 1)
            ' Separators take up no width. They exist so that debug mode can draw a red 2-pixel
            ' marker, reaching 30 pixels above and below the bars, at each character boundary.
            If ccy = " " Then
                If (showDebugMarks) Then
                    Call modDC.hDC_DrawRect(barcodeDC, CInt(x), CInt(y) - 30, CInt(x + 2) - 1, CInt(y + BarInPixelsY) + 30, VB.RGB(255, 0, 0), False)
                End If
            ElseIf ccy = "0" Then
                x = x + BarInPixelsX
            ElseIf ccy = "1" Then
                ' The right edge is x plus the module width minus one, so the bar stops one pixel
                ' short of where the next module starts.
                Call modDC.hDC_DrawRect(barcodeDC, CInt(x), CInt(y), CInt(x + BarInPixelsX) - 1, CInt(y + BarInPixelsY), bddColor, False)
                x = x + BarInPixelsX
            End If
        Next

        ' The width is the total x advance from the start guard to the end guard. The height is
        ' the bar height only; the debug markers are not counted.
        retWidth = CInt(x - bddXpos)
        retHeight = CInt(BarInPixelsY)

    End Sub


    ''' <summary>
    ''' Expects seven digits; the check digit is appended by the same helper used for EAN-13. The
    ''' table here holds run widths in modules rather than bit patterns.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_EAN8(ByVal barcodeDC As Integer, _
    ByVal bdaBCdata As String, _
    ByVal bddWidth As Integer, _
    ByVal bddHeight As Integer, _
    ByVal bddDPIx As Integer, _
    ByVal bddDPIy As Integer, _
    ByVal bddColor As Integer, _
    ByVal bddModuleWidth_Inches As Double, _
    ByVal bddElementHeight_Inches As Double, _
    ByVal bddElementHeightMult As Double, _
    ByVal bddWideToNarrowRatio As Double, _
    ByVal bddModifier As Integer, _
    ByVal bddXpos As Integer, _
    ByVal bddYpos As Integer, _
    ByRef retWidth As Integer, _
    ByRef retHeight As Integer, _
    ByVal showDebugMarks As Boolean)

        Dim i As Integer
        If (bddElementHeightMult = 65535) Then
            bddElementHeightMult = 1
        End If
        If (bddElementHeight_Inches = 65535) Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.7
        End If
        If (bddWideToNarrowRatio = 65535) Then
            bddWideToNarrowRatio = 2.25
        End If
        If (bddModuleWidth_Inches = 255) Then
            bddModuleWidth_Inches = 0.013
        End If

        Dim BarInPixelsY As Double = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        Dim BarInPixelsX As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim BarInPixelsXw As Double = CInt((bddModuleWidth_Inches * bddDPIx) * bddWideToNarrowRatio)

        Dim binString As String             '----bar string to write
        Dim asciiValue As Integer           '----ascii code of data character (string)
        ' Each entry is four run widths that add up to 7 modules. For example, "0" is 3, 2, 1, 1.
        ' The runs alternate between light and dark; which one comes first depends on the half of
        ' the code, as set in the drawing loop.
        Dim EANTab(0 To 255) As String      '----left  side/A
        EANTab(Asc("0")) = "3211"
        EANTab(Asc("1")) = "2221"
        EANTab(Asc("2")) = "2122"
        EANTab(Asc("3")) = "1411"
        EANTab(Asc("4")) = "1132"
        EANTab(Asc("5")) = "1231"
        EANTab(Asc("6")) = "1114"
        EANTab(Asc("7")) = "1312"
        EANTab(Asc("8")) = "1213"
        EANTab(Asc("9")) = "3112"

        Dim checkChar As Integer = 0 '----use check character
        Dim checkDigit As Integer
        Dim BarIsWide As Boolean
        ' At least four characters, check digit included, are needed, because the first loop
        ' always reads positions 1 to 4, and Asc raises an error on the empty string that Mid
        ' returns past the end.
        checkDigit = Me.AFP2DC_DrawBBC_EAN13_GetCheckDigit(bdaBCdata)
        bdaBCdata = bdaBCdata & checkDigit

        binString = ""
        asciiValue = 0

        '--parsing data structure
        For i = 1 To 4
            ' Exactly four left-hand patterns are always produced. That fixes the text layout that
            ' the position test in the drawing loop depends on.
            asciiValue = Asc(Mid(bdaBCdata, i, 1))
            binString = binString & EANTab(asciiValue) & " "
        Next

        '----handle center marker
        binString = binString & "11111" & " "

        '----Loop through each char of the data to be encoded:
        For i = 5 To bdaBCdata.Length
            asciiValue = Asc(Mid(bdaBCdata, i, 1))
            binString = binString & EANTab(asciiValue) & " "
        Next

        '----end handle center marker
        binString = Trim(binString)

        '----Add start and terminate sequences
        binString = "111 " & binString & " 111"

        '----draw the binary barcode
        Dim barWidth As Double
        Dim x As Double
        Dim y As Double
        barWidth = 0
        x = bddXpos
        y = bddYpos
        ' BarIsWide really means the next run is dark. It starts True, so the start guard "111" is
        ' drawn as bar, space, bar.
        BarIsWide = True
        For i = 1 To Len(binString)
            If Mid(binString, i, 1) = " " Then
                ' A separator has zero width and resets the dark/light phase for the next
                ' character's runs.
                barWidth = 0
                BarIsWide = True
                ' In the pattern "111 dddd dddd dddd dddd 11111 dddd…", the separators at text
                ' positions 4, 9, 14, 19 and 24 come before the left digits and the centre guard,
                ' which start light. The separator at 30 and those after it come before the right
                ' digits and the end guard, which start dark.
                If (i < 30) And (i >= 4) Then
                    BarIsWide = False
                End If
                If (showDebugMarks) Then
                    Call modDC.hDC_DrawRect(barcodeDC, CInt(x), CInt(y) - 30, CInt(x + 2) - 1, CInt(y + BarInPixelsY) + 30, VB.RGB(255, 0, 0), False)
                End If
            Else
                ' Val turns the width digit into a module count. For example, a run of 3 at 4
                ' pixels per module is 12 pixels wide.
                barWidth = Val(Mid(binString, i, 1)) * BarInPixelsX
                If (BarIsWide) Then
                    Call modDC.hDC_DrawRect(barcodeDC, CInt(x), CInt(y), CInt(x + barWidth) - 1, CInt(y + BarInPixelsY), bddColor, False)
                End If
                ' Runs alternate between dark and light inside a character, so the flag flips
                ' after every width digit, whether or not anything was drawn.
                BarIsWide = Not (BarIsWide)
            End If
            ' An 8-digit code has 3 + 28 + 5 + 28 + 3 = 67 modules. At 4 pixels per module, that
            ' is 268 pixels.
            x = x + barWidth
        Next

        retWidth = CInt(x - bddXpos)
        retHeight = CInt(BarInPixelsY)

    End Sub


    ''' <summary>
    ''' Has no fixed length. bddModifier chooses which check digits are appended before encoding,
    ''' and the default bar height is 0.3 inch.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_MSI(ByVal barcodeDC As Integer, _
    ByVal bdaBCdata As String, _
    ByVal bddWidth As Integer, _
    ByVal bddHeight As Integer, _
    ByVal bddDPIx As Integer, _
    ByVal bddDPIy As Integer, _
    ByVal bddColor As Integer, _
    ByVal bddModuleWidth_Inches As Double, _
    ByVal bddElementHeight_Inches As Double, _
    ByVal bddElementHeightMult As Double, _
    ByVal bddWideToNarrowRatio As Double, _
    ByVal bddModifier As Integer, _
    ByVal bddXpos As Integer, _
    ByVal bddYpos As Integer, _
    ByRef retWidth As Integer, _
    ByRef retHeight As Integer, _
    ByVal showDebugMarks As Boolean)

        Dim i As Integer
        If (bddElementHeightMult = 65535) Then
            bddElementHeightMult = 1
        End If
        If (bddElementHeight_Inches = 65535) Then
            bddElementHeightMult = 1
            bddElementHeight_Inches = 0.3
        End If
        If (bddWideToNarrowRatio = 65535) Then
            bddWideToNarrowRatio = 2.25
        End If
        If (bddModuleWidth_Inches = 255) Then
            bddModuleWidth_Inches = 0.013
        End If

        Dim BarInPixelsY As Double = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        Dim BarInPixelsX As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim BarInPixelsXw As Double = CInt((bddModuleWidth_Inches * bddDPIx) * bddWideToNarrowRatio)

        Dim binString As String             '----bar string to write
        Dim asciiValue As Integer           '----ascii code of data character (string)
        ' Each digit is its four binary bits from high to low. Each 0 bit becomes "100" and each 1
        ' bit becomes "110". For example, "5" is 0101, which gives 100 110 100 110.
        Dim MSITab(0 To 255) As String      '----48=0 49=1 50=2 ...
        MSITab(Asc("0")) = "100100100100"
        MSITab(Asc("1")) = "100100100110"
        MSITab(Asc("2")) = "100100110100"
        MSITab(Asc("3")) = "100100110110"
        MSITab(Asc("4")) = "100110100100"
        MSITab(Asc("5")) = "100110100110"
        MSITab(Asc("6")) = "100110110100"
        MSITab(Asc("7")) = "100110110110"
        MSITab(Asc("8")) = "110100100100"
        MSITab(Asc("9")) = "110100100110"

        Dim checkChar As Integer = 0
        ' Modifier 1, or any value not listed, appends nothing. Modifiers 2 to 9 append one or two
        ' digits in the order shown.
        Select Case bddModifier
            Case 1
                'nothing to do
            Case 2
                ' A single modulus-10 digit is taken over the data and appended.
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checkChar
            Case 3
                ' The second modulus-10 digit is taken over the data with the first check digit
                ' already appended.
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checkChar
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checkChar
            Case 4
                ' The remainder is appended as returned. If it is 10, two characters are added.
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_NCR11remainder(bdaBCdata)
                bdaBCdata = bdaBCdata & checkChar
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checkChar
            Case 5
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM11remainder(bdaBCdata)
                bdaBCdata = bdaBCdata & checkChar
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checkChar
            Case 6
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_NCR11remainder(bdaBCdata)
                ' 11 minus the remainder is used as the digit. For example, a remainder of 3 gives
                ' 8, and a remainder of 0 or 1 gives 11 or 10, which are both written as 0. The
                ' modulus-10 digit is then computed over the result.
                checkChar = 11 - checkChar
                If checkChar >= 10 Then checkChar = 0
                bdaBCdata = bdaBCdata & checkChar
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checkChar
            Case 7
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM11remainder(bdaBCdata)
                checkChar = 11 - checkChar
                If checkChar >= 10 Then checkChar = 0
                bdaBCdata = bdaBCdata & checkChar
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checkChar
            Case 8
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_NCR11remainder(bdaBCdata)
                checkChar = 11 - checkChar
                If checkChar >= 10 Then checkChar = 0
                bdaBCdata = bdaBCdata & checkChar
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checkChar
            Case 9
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM11remainder(bdaBCdata)
                checkChar = 11 - checkChar
                If checkChar >= 10 Then checkChar = 0
                bdaBCdata = bdaBCdata & checkChar
                checkChar = AFP2DC_DrawBBC_MSI_GetCheckDigit_IBM10(bdaBCdata)
                bdaBCdata = bdaBCdata & checkChar
        End Select


        binString = ""
        asciiValue = 0
        ' Every character is looked up by its code, so only the digits "0" to "9" produce bars.
        For i = 1 To bdaBCdata.Length
            asciiValue = Asc(Mid(bdaBCdata, i, 1))
            binString = binString & MSITab(asciiValue) & " "
        Next

        binString = Trim(binString)
        ' The pattern is wrapped in the start pattern "110" and the stop pattern "1001". For
        ' example, "123" with modifier 1 is 3 + 36 + 4 = 43 modules.
        binString = "110 " & binString & " 1001"


        '----draw the binary barcode
        Dim x As Double
        Dim y As Double
        Dim ccy As String
        x = bddXpos
        y = bddYpos
        ' The drawing loop works the same way as for EAN-13: a "1" draws one module and moves x
        ' on, a "0" only moves x on, and separators take up no width.
        For i = 1 To Len(binString)
            ccy = Mid(binString, i, 1)
            If ccy = " " Then
                If (showDebugMarks) Then
                    Call modDC.hDC_DrawRect(barcodeDC, CInt(x), CInt(y) - 30, CInt(x + 2) - 1, CInt(y + BarInPixelsY) + 30, VB.RGB(255, 0, 0), False)
                End If
            ElseIf ccy = "0" Then
                x = x + BarInPixelsX
            ElseIf ccy = "1" Then
                Call modDC.hDC_DrawRect(barcodeDC, CInt(x), CInt(y), CInt(x + BarInPixelsX) - 1, CInt(y + BarInPixelsY), bddColor, False)
                x = x + BarInPixelsX
            End If
        Next

        ' The width is the x advance over all the modules, and the height is the rounded bar
        ' height.
        retWidth = CInt(x - bddXpos)
        retHeight = CInt(BarInPixelsY)

    End Sub


End Class
