' Draws UPC-E, Postnet and RM4SCC barcodes as filled rectangles through hDC_DrawRect, and adds two
' helpers: an 11-bit CRC over a string of bits, and multiplication of a binary string by repeated
' addition. Each draw routine follows the same path. It replaces marker parameter values with
' defaults and converts inch sizes to dots. It maps each data character, by its character code,
' through a local table to a pattern string, then adds check and guard elements. Finally it walks
' the pattern left to right, drawing and moving an x position forward. Every routine returns the
' drawn width and height in dots through its ByRef arguments and keeps all of its state in locals.
Option Strict Off
Option Explicit On


Imports VB = Microsoft.VisualBasic

Partial Friend Class clsConvert_AFP2DC

    'DBLEPS() EPS21=var. height multiplier, EPS22=element height in INCHES
    '----------------------------------------------
    'UPC-E bar and space widths
    '  3-Digit  3-Base Value    Bar     Spade/Even Parity
    '       000         00000    3211            ttff
    '       001         00001    2221            tdaf
    '       002         00002    2122            tdfa
    '       003         00010    1411            dtaf
    '       004         00011    1132            dtfa
    '       005         00012    1231            ddaa
    '       006         00020    1114            tadf
    '       007         00021    1312            tfda
    '       008         00022    1213            tfad
    '       009         00100    3112            datf

    Private Sub AFP2DC_DrawBBC_UPCE(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        'bddModifier = check digit: 0 or 1

        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' A parameter equal to 65535 is replaced by a fixed default. When the element height is
        ' defaulted, the multiplier is also forced back to 1, so a caller-supplied multiplier is
        ' lost in that case.
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.7
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        ' The module width uses 255 as its marker rather than 65535; every later width in this
        ' routine is a whole multiple of the module width.
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        ' CInt rounds to whole dots before the value is stored as Double. For example, 0.7 in × 1
        ' × 300 dpi gives 210 dots of bar height.
        Dim barcodeHeight_DOTS As Double = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        ' One module in dots. For example, 0.013 in at 300 dpi is 3.9, which rounds to 4 dots;
        ' digit widths from the table below are multiplied by this value.
        Dim narrowW_DOTS As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim wideW_DOTS As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        Dim retStr As String
        Dim convertorChar As Integer

        'UPC-E bar and space widths should be multipled with narrowW_DOTS:
        Dim bcUPCE_Alphabet(255) As String
        ' The indices 48 to 57 are the character codes of "0" to "9". Each entry holds four widths
        ' in modules, read as space, bar, space, bar by the drawing loop, and every entry sums to
        ' 7 modules.
        bcUPCE_Alphabet(48) = "3211"
        bcUPCE_Alphabet(49) = "2221"
        bcUPCE_Alphabet(50) = "2122"
        bcUPCE_Alphabet(51) = "1411"
        bcUPCE_Alphabet(52) = "1132"
        bcUPCE_Alphabet(53) = "1231"
        bcUPCE_Alphabet(54) = "1114"
        bcUPCE_Alphabet(55) = "1312"
        bcUPCE_Alphabet(56) = "1213"
        bcUPCE_Alphabet(57) = "3112"

        Dim parityInt As Integer
        Dim isSpade As Boolean
        Dim i As Integer = 0
        Dim m As Integer
        Dim barWidth_DOTS As Double
        Dim spaceWidth_DOTS As Double
        Dim currX As Double
        Dim currY As Double

        'calculate the 8th digit of the string (for checksum) as stated in the specs at:
        '  http://www.grocerybarcode.com/barcodes/formats/upcformat/upcE.php
        Dim BCfullData As String = "0" & Left(bdaBCdata, 5) & "-" & Mid(bdaBCdata, 6)
        ' The dash is stripped so that the check-digit helper sees only the eleven digits. Its
        ' result is then reused as the parity selector in the Select Case below, so only a value
        ' from 0 to 9 produces any digits.
        parityInt = AFP2DC_DrawBBC_UPC_GetCheckDigit(Replace(BCfullData, "-", ""))
        ' After this line, BCfullData has the form "0ddddd-ddddd" plus the check digit, so its
        ' character positions are fixed: the dash is at 7 and the digits after it start at 8.
        BCfullData = BCfullData & parityInt

        ' Each test below looks for a run of zeros around the dash and, if it finds one, builds
        ' the six-digit compressed form from fixed positions. Every test runs, so when several
        ' patterns match, the last one wins.
        Dim UPCE_specialChar As String = ""
        'process the checkDigit
        m = InStr(1, BCfullData, "000-00", CompareMethod.Binary)
        ' Example: data "1200000345" gives "012000-00345". That string contains "000-00", so the
        ' result is "12" & "345" & "0" = "123450".
        If m <> 0 Then UPCE_specialChar = Mid(BCfullData, 2, 2) & Mid(BCfullData, 10, 3) & "0"
        m = InStr(1, BCfullData, "100-00", CompareMethod.Binary)
        If m <> 0 Then UPCE_specialChar = Mid(BCfullData, 2, 2) & Mid(BCfullData, 10, 3) & "1"
        m = InStr(1, BCfullData, "200-00", CompareMethod.Binary)
        If m <> 0 Then UPCE_specialChar = Mid(BCfullData, 2, 2) & Mid(BCfullData, 10, 3) & "2"
        m = InStr(1, BCfullData, "00-000", CompareMethod.Binary)
        If m <> 0 Then UPCE_specialChar = Mid(BCfullData, 2, 3) & Mid(BCfullData, 11, 2) & "3"
        m = InStr(1, BCfullData, "0-0000", CompareMethod.Binary)
        If m <> 0 Then UPCE_specialChar = Mid(BCfullData, 2, 4) & Mid(BCfullData, 12, 1) & "4"
        m = InStr(1, BCfullData, "-00005", CompareMethod.Binary)
        ' Example: data "1234500006" gives "012345-00006". That string matches "-00006", so the
        ' result is "12345" & "6" = "123456".
        If m <> 0 Then UPCE_specialChar = Mid(BCfullData, 2, 5) & "5"
        m = InStr(1, BCfullData, "-00006", CompareMethod.Binary)
        If m <> 0 Then UPCE_specialChar = Mid(BCfullData, 2, 5) & "6"
        m = InStr(1, BCfullData, "-00007", CompareMethod.Binary)
        If m <> 0 Then UPCE_specialChar = Mid(BCfullData, 2, 5) & "7"
        m = InStr(1, BCfullData, "-00008", CompareMethod.Binary)
        If m <> 0 Then UPCE_specialChar = Mid(BCfullData, 2, 5) & "8"
        m = InStr(1, BCfullData, "-00009", CompareMethod.Binary)
        If m <> 0 Then UPCE_specialChar = Mid(BCfullData, 2, 5) & "9"

        ' From here on, bdaBCdata holds the six symbol digits instead of the caller's data.
        bdaBCdata = UPCE_specialChar
        ' If no pattern matched, the selector is set to -1, which matches no Case. Only the guard
        ' bars are then drawn.
        If bdaBCdata = "" Then parityInt = -1

        retStr = ""
        convertorChar = 0
        ' The check digit decides which of the six digits are written with their width order
        ' reversed. For example, with check digit 6 and digits "123456", digit 1 becomes "1222"
        ' (reversed from "2221"), digits 2 to 4 stay as they are, digit 5 becomes "1321" and digit
        ' 6 becomes "4111".
        Select Case parityInt
            Case 0
                ' The character code of each digit indexes the width table directly. A character
                ' outside "0" to "9" finds an empty entry and adds only the separator.
                convertorChar = Asc(Mid(bdaBCdata, 1, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 2, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 3, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 4, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 5, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 6, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
            Case 1
                convertorChar = Asc(Mid(bdaBCdata, 1, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 2, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 3, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 4, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 5, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 6, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
            Case 2
                convertorChar = Asc(Mid(bdaBCdata, 1, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 2, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 3, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 4, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 5, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 6, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
            Case 3
                convertorChar = Asc(Mid(bdaBCdata, 1, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 2, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 3, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 4, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 5, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 6, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
            Case 4
                convertorChar = Asc(Mid(bdaBCdata, 1, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 2, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 3, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 4, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 5, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 6, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
            Case 5
                convertorChar = Asc(Mid(bdaBCdata, 1, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 2, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 3, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 4, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 5, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 6, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
            Case 6
                convertorChar = Asc(Mid(bdaBCdata, 1, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 2, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 3, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 4, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 5, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 6, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
            Case 7
                convertorChar = Asc(Mid(bdaBCdata, 1, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 2, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 3, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 4, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 5, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 6, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
            Case 8
                convertorChar = Asc(Mid(bdaBCdata, 1, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 2, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 3, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 4, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 5, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 6, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
            Case 9
                convertorChar = Asc(Mid(bdaBCdata, 1, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 2, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 3, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 4, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
                convertorChar = Asc(Mid(bdaBCdata, 5, 1))
                retStr = retStr & (bcUPCE_Alphabet(convertorChar)) & " "
                convertorChar = Asc(Mid(bdaBCdata, 6, 1))
                retStr = retStr & String_Reverse((bcUPCE_Alphabet(convertorChar))) & " "
        End Select

        ' Trim removes the trailing separator left by the last digit, so that the end guard is
        ' joined with exactly one space.
        retStr = Trim(retStr)

        ' The start guard "111" is drawn as bar, space, bar. The end guard follows a separator, so
        ' "111111" is drawn as space, bar, space, bar, space, bar. Each element is one module
        ' wide.
        retStr = "111 " & retStr & " 111111"

        currX = 0
        ' barWidth_DOTS is used as the running x position, starting at bddXpos. spaceWidth_DOTS is
        ' used as the fixed top y, taken from bddYpos.
        barWidth_DOTS = bddXpos
        spaceWidth_DOTS = bddYpos
        ' Starting in the bar state makes the first width of the start guard a bar.
        isSpade = True
        For i = 1 To Len(retStr)
            ' A separator takes up no width. It resets the state so that the first width of each
            ' digit group is a space, which keeps bars and spaces aligned with the table's
            ' space-bar-space-bar order.
            If Mid(retStr, i, 1) = " " Then
                currX = 0
                isSpade = False
                If showDebugMarks = True Then
                    ' In debug mode, a red marker 2 dots wide, extending 30 dots above and below
                    ' the symbol, shows each group boundary.
                    Call hDC_DrawRect(barcodeDC, CInt(barWidth_DOTS), CInt(spaceWidth_DOTS) - 30, CInt(barWidth_DOTS + (2)) - 1, CInt(spaceWidth_DOTS + barcodeHeight_DOTS) + 30, RGB(255, 0, 0), False)
                End If
            Else
                ' A width digit is multiplied by the module size. For example, "3" at 4 dots per
                ' module gives 12 dots.
                currX = (Val(Mid(retStr, i, 1))) * narrowW_DOTS
                If isSpade = True Then
                    ' Only bar widths are filled; a space width just moves x forward.
                    Call hDC_DrawRect(barcodeDC, CInt(barWidth_DOTS), CInt(spaceWidth_DOTS), CInt(barWidth_DOTS + (currX)) - 1, CInt(spaceWidth_DOTS + barcodeHeight_DOTS), bddColor, False)
                End If
                ' Bars and spaces alternate within a group, so the state flips after every width
                ' digit.
                isSpade = Not (isSpade)
            End If
            ' x moves forward for bars and spaces alike. It stays put on a separator because currX
            ' was set to 0 there.
            barWidth_DOTS = barWidth_DOTS + (currX)
        Next i

        ' Example: a full symbol is 3 + 6×7 + 6 = 51 modules, which is 204 dots at 4 dots per
        ' module.
        retWidth = barWidth_DOTS - bddXpos
        retHeight = barcodeHeight_DOTS

    End Sub


    '------------------------------------------------------------
    Private Sub AFP2DC_DrawBBC_Postnet(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        'bddModifier = check digit: 0 or 1

        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' Postnet defaults are a 0.19 in height, a pitch ratio of 3.1 and a 0.018 in bar width.
        ' The marker values work the same way as in the UPC-E routine.
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.19
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 3.1
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.018

        ' Unlike the UPC-E routine, the height here is the element height times the vertical DPI.
        ' For example, 0.19 × 300 = 57 dots.
        Dim barcodeHeight_DOTS As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim narrowW_DOTS As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        ' wideW_DOTS is the pitch from one bar to the next, not a bar width. For example, 0.018 ×
        ' 300 × 3.1 = 16.74, which rounds to 17 dots, while each bar is CInt(5.4) = 5 dots wide.
        Dim wideW_DOTS As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        Dim retStr As String
        Dim convertorChar As Integer

        Dim bcPostnet_Alphabet(255) As String
        ' Each digit is five bars, where "1" is a full-height bar and "0" is a short bar. Every
        ' entry has exactly two "1"s.
        bcPostnet_Alphabet(48) = "11000"
        bcPostnet_Alphabet(49) = "00011"
        bcPostnet_Alphabet(50) = "00101"
        bcPostnet_Alphabet(51) = "00110"
        bcPostnet_Alphabet(52) = "01001"
        bcPostnet_Alphabet(53) = "01010"
        bcPostnet_Alphabet(54) = "01100"
        bcPostnet_Alphabet(55) = "10001"
        bcPostnet_Alphabet(56) = "10010"
        bcPostnet_Alphabet(57) = "10100"

        ' Every Case here is empty, so this block has no effect. Only modifier 4 changes the
        ' output, further down.
        Select Case bddModifier
            Case &H0 'nontraditional Postnet barcode, using Courier font (somehow they're missing some habitual Postnet codes, by changing the start/stop code with the pseudo-SNBC one (11000 = F), it allowes to print the full necessary codes)
            Case &H1 'nontraditional Postnet barcode, using Courier font
            Case &H2 'nontraditional Postnet barcode
            Case &H3 'nontraditional POSTNET barcode using OCR/other user defined fonts
            Case &H4 'Inverts the bar and space elements
        End Select

        Dim parityInt As Integer
        Dim isSpade As Boolean
        Dim i As Integer = 0
        Dim m As Integer
        Dim barWidth_DOTS As Double
        Dim spaceWidth_DOTS As Double
        Dim currX As Double
        Dim currY As Double

        'STEP1: calculate checksum, as stated in specs at:
        '  http://www.grocerybarcode.com/barcodes/formats/postnet.php
        parityInt = 0
        ' The check digit is the amount needed to bring the sum of all digits up to a multiple of
        ' 10. For example, "12345" sums to 15, 15 Mod 10 = 5, so the check digit is 10 − 5 = 5 and
        ' the data becomes "123455".
        For i = 1 To bdaBCdata.Length
            ' Val of a non-digit character returns 0, so such characters add nothing to the sum.
            parityInt += Val(Mid(bdaBCdata, i, 1))
        Next
        parityInt = parityInt Mod 10
        ' A remainder of 0 is left as 0, so the check digit always stays in the range 0 to 9.
        If parityInt Then parityInt = 10 - parityInt
        bdaBCdata &= parityInt


        'STEP2: start processing

        retStr = ""
        convertorChar = 0
        For i = 1 To bdaBCdata.Length
            ' Characters other than "0" to "9" have no table entry. They add only a separator,
            ' which draws nothing.
            convertorChar = Asc(Mid(bdaBCdata, i, 1))
            retStr = retStr & (bcPostnet_Alphabet(convertorChar)) & " "
        Next i

        retStr = Trim(retStr)

        '------------

        If bddModifier = 4 Then
            ' Modifier 4 swaps full and short bars. The three replacements go through "2" as a
            ' temporary value so that the two swaps do not cancel each other out.
            retStr = Replace(retStr, "1", "2")
            retStr = Replace(retStr, "0", "1")
            retStr = Replace(retStr, "2", "0")
        End If

        ' A full-height frame bar is added at each end, after any inversion, so the frame bars
        ' themselves are never inverted.
        retStr = "1" & retStr & "1"

        currX = 0
        barWidth_DOTS = bddXpos
        spaceWidth_DOTS = bddYpos
        isSpade = True
        ' Separators draw nothing and do not move x, so the digit grouping never affects spacing.
        For i = 1 To Len(retStr)
            Select Case (Mid(retStr, i, 1))
                Case " "
                    If showDebugMarks = True Then
                        Call hDC_DrawRect(barcodeDC, CInt(barWidth_DOTS), CInt(spaceWidth_DOTS) - 30, CInt(barWidth_DOTS + (2)) - 1, CInt(spaceWidth_DOTS + barcodeHeight_DOTS) + 30, RGB(255, 0, 0), False)
                    End If
                Case "0"
                    ' A short bar covers only the lower 45% of the height. With 57 dots, it runs
                    ' from y + 31 (CInt of 31.35) down to y + 57.
                    Call hDC_DrawRect(barcodeDC, CInt(barWidth_DOTS), CInt(spaceWidth_DOTS + barcodeHeight_DOTS * 0.55), CInt(barWidth_DOTS + (narrowW_DOTS)) - 1, CInt(spaceWidth_DOTS + barcodeHeight_DOTS), bddColor, False)
                    ' Every bar moves x forward by the pitch, so the gap between bars is the pitch
                    ' minus the bar width.
                    barWidth_DOTS = barWidth_DOTS + (wideW_DOTS)
                Case "1"
                    Call hDC_DrawRect(barcodeDC, CInt(barWidth_DOTS), CInt(spaceWidth_DOTS), CInt(barWidth_DOTS + (narrowW_DOTS)) - 1, CInt(spaceWidth_DOTS + barcodeHeight_DOTS), bddColor, False)
                    barWidth_DOTS = barWidth_DOTS + (wideW_DOTS)
            End Select
        Next i

        ' Example: six digits give 6 × 5 + 2 = 32 bars, and 32 × 17 = 544 dots.
        retWidth = barWidth_DOTS - bddXpos
        retHeight = barcodeHeight_DOTS

    End Sub


    '-----------------------------------------------
    Private Sub AFP2DC_DrawBBC_RM4SCC(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)

        ' RM4SCC defaults are a 0.19 in height, a pitch ratio of 2 and a 0.019 in bar width. As in
        ' the other routines, the height ignores the multiplier.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.19
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.019

        Dim barcodeHeight_DOTS As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim narrowW_DOTS As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        ' Pitch between bars: for example, 0.019 × 300 × 2 = 11.4, which rounds to 11 dots, with
        ' each bar CInt(5.7) = 6 dots wide.
        Dim wideW_DOTS As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        Dim retStr As String
        Dim convertorChar As Integer

        Dim bcRM4SCC_Alphabet(255) As String
        ' Entries exist for "0" to "9" and uppercase "A" to "Z". Each entry is four bars drawn as
        ' A, D, T or F in the drawing loop. Lowercase letters and other characters have no entry.
        bcRM4SCC_Alphabet(48) = "TTFF"
        bcRM4SCC_Alphabet(49) = "TDAF"
        bcRM4SCC_Alphabet(50) = "TDFA"
        bcRM4SCC_Alphabet(51) = "DTAF"
        bcRM4SCC_Alphabet(52) = "DTFA"
        bcRM4SCC_Alphabet(53) = "DDAA"
        bcRM4SCC_Alphabet(54) = "TADF"
        bcRM4SCC_Alphabet(55) = "TFTF"
        bcRM4SCC_Alphabet(56) = "TFDA"
        bcRM4SCC_Alphabet(57) = "DATF"
        bcRM4SCC_Alphabet(65) = "DADA"
        bcRM4SCC_Alphabet(66) = "DFTA"
        bcRM4SCC_Alphabet(67) = "TAFD"
        bcRM4SCC_Alphabet(68) = "TFAD"
        bcRM4SCC_Alphabet(69) = "TFFT"
        bcRM4SCC_Alphabet(70) = "DAAD"
        bcRM4SCC_Alphabet(71) = "DAFT"
        bcRM4SCC_Alphabet(72) = "DFAT"
        bcRM4SCC_Alphabet(73) = "ATDF"
        bcRM4SCC_Alphabet(74) = "ADTF"
        bcRM4SCC_Alphabet(75) = "ADDA"
        bcRM4SCC_Alphabet(76) = "FTTF"
        bcRM4SCC_Alphabet(77) = "FTDA"
        bcRM4SCC_Alphabet(78) = "FDTA"
        bcRM4SCC_Alphabet(79) = "ATFD"
        bcRM4SCC_Alphabet(80) = "ADAD"
        bcRM4SCC_Alphabet(81) = "ADFT"
        bcRM4SCC_Alphabet(82) = "FTAD"
        bcRM4SCC_Alphabet(83) = "FTFT"
        bcRM4SCC_Alphabet(84) = "FDAT"
        bcRM4SCC_Alphabet(85) = "AADD"
        bcRM4SCC_Alphabet(86) = "AFTD"
        bcRM4SCC_Alphabet(87) = "AFDT"
        bcRM4SCC_Alphabet(88) = "FATD"
        bcRM4SCC_Alphabet(89) = "FADT"
        bcRM4SCC_Alphabet(90) = "FFTT"

        Dim isSpade As Boolean
        Dim i As Integer = 0
        Dim m As Integer
        Dim barWidth_DOTS As Double
        Dim spaceWidth_DOTS As Double
        Dim currX As Double, currY As Double

        'generate the check digit for the string, and append it
        retStr = ""
        convertorChar = 0
        ' The check character is worked out from this encoded letter string, so the bar patterns
        ' must be built before the check step.
        For i = 1 To bdaBCdata.Length
            convertorChar = Asc(Mid(bdaBCdata, i, 1))
            retStr = retStr & (bcRM4SCC_Alphabet(convertorChar)) & " "
        Next i

        retStr = Trim(retStr)

        '------------
        If bddModifier <> 1 Then 'no check digit
        End If


        If bddModifier <> 1 Then
            Dim checkDigit As String
            ' The helper receives the space-separated bar letters, not the raw data. Only the
            ' first character of its result is looked up in the table.
            checkDigit = AFP2DC_DrawBBC_RM4SCC_GetCheckDigitChar(retStr)
            convertorChar = Asc(Mid(checkDigit, 1, 1))
            retStr = retStr & " " & (bcRM4SCC_Alphabet(convertorChar)) & " "
            ' The start bar "A" and the stop bar "F" are added only together with the check
            ' character. With modifier 1, the symbol has no check character and no start or stop
            ' bars.
            retStr = "A " & retStr & "F"
        End If

        ' Trim removes the leading space left when modifier 1 skips the block above.
        retStr = Trim(retStr)

        currX = 0
        barWidth_DOTS = bddXpos
        spaceWidth_DOTS = bddYpos
        isSpade = True
        For i = 1 To Len(retStr)
            Select Case (Mid(retStr, i, 1))
                Case " "
                    If showDebugMarks = True Then
                        Call hDC_DrawRect(barcodeDC, CInt(barWidth_DOTS), CInt(spaceWidth_DOTS) - 30, CInt(barWidth_DOTS + (2)) - 1, CInt(spaceWidth_DOTS + barcodeHeight_DOTS) + 30, RGB(255, 0, 0), False)
                    End If
                Case "A"
                    ' "A" runs from the top down to two thirds of the height. With 57 dots, that
                    ' is y to y + 38.
                    Call hDC_DrawRect(barcodeDC, CInt(barWidth_DOTS), CInt(spaceWidth_DOTS), CInt(barWidth_DOTS + (narrowW_DOTS)) - 1, CInt(spaceWidth_DOTS + barcodeHeight_DOTS * 2 / 3), bddColor, False)
                    barWidth_DOTS = barWidth_DOTS + (wideW_DOTS)
                Case "D"
                    ' "D" runs from one third of the height down to the bottom, y + 19 to y + 57
                    ' for a 57-dot height.
                    Call hDC_DrawRect(barcodeDC, CInt(barWidth_DOTS), CInt(spaceWidth_DOTS + barcodeHeight_DOTS * 1 / 3), CInt(barWidth_DOTS + (narrowW_DOTS)) - 1, CInt(spaceWidth_DOTS + barcodeHeight_DOTS), bddColor, False)
                    barWidth_DOTS = barWidth_DOTS + (wideW_DOTS)
                Case "T"
                    ' "T" is the short middle bar, covering only one third to two thirds of the
                    ' height.
                    Call hDC_DrawRect(barcodeDC, CInt(barWidth_DOTS), CInt(spaceWidth_DOTS + barcodeHeight_DOTS * 1 / 3), CInt(barWidth_DOTS + (narrowW_DOTS)) - 1, CInt(spaceWidth_DOTS + barcodeHeight_DOTS * 2 / 3), bddColor, False)
                    barWidth_DOTS = barWidth_DOTS + (wideW_DOTS)
                Case "F"
                    ' "F" covers the full height.
                    Call hDC_DrawRect(barcodeDC, CInt(barWidth_DOTS), CInt(spaceWidth_DOTS), CInt(barWidth_DOTS + (narrowW_DOTS)) - 1, CInt(spaceWidth_DOTS + barcodeHeight_DOTS), bddColor, False)
                    barWidth_DOTS = barWidth_DOTS + (wideW_DOTS)
            End Select
        Next i

        ' Example: each character is four bars, which is 44 dots at an 11-dot pitch. Separators
        ' add nothing.
        retWidth = barWidth_DOTS - bddXpos
        retHeight = barcodeHeight_DOTS

    End Sub

    '@@@@@@@@@@@@@@@@@@@@
    'FOR OneCodeIMB class
    '@@@@@@@@@@@@@@@@@@@@
    Private Function AFP2DC_DrawBBC_OneCodeIMB_GetCRC(ByVal binDataStrBits As String) As Integer
        '   http://zxing.org/w/docs/javadoc/com/google/zxing/oned/orphan/AMBCode/OneCodeIMB.html

        Dim GEN_POLY As UShort = &HF35
        ' The register is 11 bits wide. Each step below tests bit 10 (&H400), XORs in the
        ' generator when the input bit and the register's top bit differ, and then masks back to
        ' 11 bits.
        Const CODE_MASK As Integer = &H7FF
        Dim CRChex As String

        Dim retVal As Integer

        ' The register starts with all 11 bits set.
        Dim CRCreg As UShort = CODE_MASK
        Dim BinReg As UShort = 0
        Dim BinDataPtr, codewordCnt As Integer

        ' The input must be a string of "0" and "1" characters, read 8 at a time: one leading
        ' group followed by 12 more, for 104 characters in total.
        BinReg = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(Mid(binDataStrBits, 1, 8), False)
        ' Shifting left by 5 puts bit 5 of the first byte at bit 10. The six passes below then
        ' test bits 5 down to 0, so the top two bits of the first byte never enter the CRC,
        ' leaving 6 + 12 × 8 = 102 bits.
        BinReg = BinReg << 5

        ' Dropping the 8 characters just read lets each loop pass take its group from position 1.
        binDataStrBits = Mid(binDataStrBits, 9)

        'do the bit test operation on the first codeword

        For BinDataPtr = 2 To 7
            ' The register's top bit is compared with the current input bit. Only when they differ
            ' is the generator XORed in after the shift.
            If (((CRCreg) Xor (BinReg)) And &H400) Then
                CRCreg = (CRCreg << 1) Xor GEN_POLY
            Else
                CRCreg = CRCreg << 1
            End If
            ' The UShort shift can push bits above bit 10, so this mask keeps the register inside
            ' 11 bits.
            CRCreg = CRCreg And CODE_MASK
            BinReg = BinReg << 1
        Next BinDataPtr

        'do the remaining common bits test operations for the remaining codewords

        For codewordCnt = 1 To 12
            BinReg = AFP2DC_DrawBBC_OneCodeIMB_BinStr_Bin2Dec_INT(Mid(binDataStrBits, 1, 8), False)
            ' Shifting by 3 puts bit 7 of each later byte at bit 10, so all 8 bits are tested from
            ' the most significant bit down.
            BinReg = BinReg << 3

            binDataStrBits = Mid(binDataStrBits, 9)

            For BinDataPtr = 0 To 7
                If (((CRCreg) Xor (BinReg)) And &H400) Then
                    CRCreg = (CRCreg << 1) Xor GEN_POLY
                Else
                    CRCreg = CRCreg << 1
                End If
                CRCreg = CRCreg And CODE_MASK
                BinReg = BinReg << 1
            Next BinDataPtr

        Next codewordCnt

        CRChex = Hex(CRCreg)
        ' The result is the 11-bit register value, always in the range 0 to 2047.
        retVal = CRCreg

        Return retVal
    End Function

    ''' <summary>
    ''' Multiplies a binary string by an integer by adding it to an accumulator multVal times with
    ''' AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddBin. The work grows in line with multVal.
    ''' </summary>
    Private Function AFP2DC_DrawBBC_OneCodeIMB_BinStr_MultiplyInt(ByVal inpStr1 As String, ByVal multVal As Integer) As String
        Dim i As Integer
        Dim result As String

        ' The accumulator starts as eight zeros. With multVal of 0 or less, the loop does not run
        ' and this zero string is returned.
        result = "00000000"
        For i = 0 To multVal - 1
            ' For example, multVal = 3 computes ((0 + x) + x) + x.
            result = AFP2DC_DrawBBC_OneCodeIMB_BinStr_AddBin(result, inpStr1)
        Next
        Return result
    End Function

End Class
