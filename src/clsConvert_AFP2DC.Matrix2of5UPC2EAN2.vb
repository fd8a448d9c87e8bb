' Draws three barcode types as filled rectangles on a device context passed as an Integer handle:
' Matrix 2 of 5, and the 2-digit supplement added to UPC and to EAN codes. Each routine replaces
' sentinel input values with defaults and converts inch sizes to pixels using the DPI. It then
' builds a text pattern from per-character lookup tables and walks that pattern left to right,
' drawing bars through modDC.hDC_DrawRect and advancing X for spaces. The supplement routines can
' first draw the main UPC-A, UPC-E or EAN-13 code through other members of the partial class, then
' place the 2-digit part to its right and report the combined size through the ByRef results.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.ComponentModel
Partial Friend Class clsConvert_AFP2DC

    'Draws Barcode on barcodeDC
    Private Sub AFP2DC_DrawBBC_2of5mat(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        'Description according to Printronix barcode manual

        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' The height sentinel also forces the multiplier to 1, so the default height is used
        ' unscaled even if a multiplier was passed.
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.24
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 3
        ' The module width uses its own sentinel, 255, unlike the 65535 used by the other three
        ' inputs.
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.01

        ' Inch values become whole device pixels; at 300 DPI the defaults give a height of
        ' CInt(0.24*1*300) = 72 and a narrow width of CInt(0.01*300) = 3.
        Dim BCheight As Double = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        Dim BCnarrow As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        ' The wide element is rounded once from the full product, so at 300 DPI with ratio 3 it is
        ' CInt(9.0) = 9 rather than three rounded narrow widths.
        Dim BCwide As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        Dim BCcombo As String

        Dim i, j As Integer
        Dim BCdigit As Integer
        ' The table is indexed by the character code, so only the entries for "0" to "9" (48 to
        ' 57) are filled; each is a 5-character pattern in which 0 is a narrow element and 1 a
        ' wide one.
        Dim BCDigits(255) As String
        Dim Bars As Boolean

        BCDigits(48) = "00110"
        BCDigits(49) = "10001"
        BCDigits(50) = "01001"
        BCDigits(51) = "11000"
        BCDigits(52) = "00101"
        BCDigits(53) = "10100"
        BCDigits(54) = "01100"
        BCDigits(55) = "00011"
        BCDigits(56) = "10010"
        BCDigits(57) = "01010"

        ' Modifier 1 takes the same path as 0; only modifier 2 changes the data, by appending the
        ' check digit before encoding.
        Select Case bddModifier
            Case 0 'No Modifier
            Case 1
            Case 2
                Dim checkDigit As Integer
                checkDigit = AFP2DC_DrawBBC_EAN13_GetCheckDigit(bdaBCdata)
                bdaBCdata = bdaBCdata & checkDigit
        End Select
        BCcombo = ""
        BCdigit = 0

        ' Any character other than 0 to 9 hits an empty table entry, so it adds only its
        ' separating space, which is drawn as an extra narrow gap.
        For i = 1 To bdaBCdata.Length
            BCdigit = Asc(Mid(bdaBCdata, i, 1))
            BCcombo = BCcombo & BCDigits(BCdigit) & " "
        Next i
        ' Trim drops the separator after the last digit so that the stop pattern follows it with
        ' only one space.
        BCcombo = Trim(BCcombo)
        ' The same 5-character pattern is used as start and stop, each separated from the data by
        ' a single narrow space.
        BCcombo = "10000 " & BCcombo & " 10000"

        Dim barcodeWidth As Double = 0
        Dim currposX As Double = bddXpos
        Dim currposY As Double = bddYpos
        ' Drawing begins with a bar; within each pattern the elements then alternate bar, space,
        ' bar, space, bar.
        Bars = True
        For i = 1 To BCcombo.Length
            Select Case Mid(BCcombo, i, 1)
                ' The separator is always a narrow space, and resetting Bars makes the next
                ' pattern begin with a bar whatever parity the previous pattern ended in.
                Case " " 'Space
                    currposX += BCnarrow
                    If showDebugMarks Then modDC.hDC_DrawRect(barcodeDC, CInt(currposX), CInt(currposY) - 30, CInt(currposX + 2) - 1, CInt(currposY + BCheight) + 30, RGB(255, 0, 0), False) 'Debug
                    Bars = True
                Case "0" 'Narrow
                    ' The right edge is reduced by 1 so the rectangle covers exactly BCnarrow
                    ' pixels and does not overlap the next element.
                    If Bars Then modDC.hDC_DrawRect(barcodeDC, CInt(currposX), CInt(currposY), CInt(currposX + BCnarrow) - 1, CInt(currposY + BCheight), bddColor, False)
                    currposX += BCnarrow
                    Bars = Not Bars
                Case "1" 'Wide
                    If Bars Then modDC.hDC_DrawRect(barcodeDC, CInt(currposX), CInt(currposY), CInt(currposX + BCwide) - 1, CInt(currposY + BCheight), bddColor, False)
                    currposX += BCwide
                    Bars = Not Bars
            End Select
        Next i
        ' The width is the total X advance, including the final stop pattern; Option Strict Off
        ' lets the Double values be assigned to the Integer results.
        retWidth = currposX - bddXpos
        retHeight = BCheight

    End Sub

    'Draws Barcode on barcodeDC
    Private Sub AFP2DC_DrawBBC_UPC2(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        'Description according to Printronix barcode manual

        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' The supplement defaults differ from Matrix 2 of 5: 0.6 inch height, ratio 2.25 and a
        ' 0.013 inch module.
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.6
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        Dim BCheight As Double = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        ' Only BCnarrow is used for drawing here; each pattern digit gives a width in narrow
        ' modules, so at 300 DPI one module is CInt(3.9) = 4 pixels.
        Dim BCnarrow As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim BCwide As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        Dim BCcombo As String

        Dim i, j As Integer
        Dim BCdigit As Integer
        ' BCdigitsS and BCDigits hold two encodings of each digit, both indexed by character code;
        ' each entry is four module counts for alternating space and bar.
        Dim BCDigits(255), BCdigitsS(255) As String
        Dim Bars As Boolean

        'Sequence repeats if supplemental barcode is present!!
        Dim AFP2DC_DrawBBC_UPC2_SupplementalBarcodeWidth As Integer = 0
        ' Despite their names, these two variables receive the width and height of the main
        ' barcode drawn below, which the supplement then uses for its offset and for the final
        ' size.
        Dim AFP2DC_DrawBBC_UPC2_SupplementalBarcodeHeight As Integer = 0
        Select Case bddModifier
            Case 0 'No Modifier
            Case 1 'UPC-A with 2-digit supplemental barcode
                ' The main code is drawn with modifier 0 so it does not recurse into supplement
                ' handling, and it writes its size into the two variables above.
                AFP2DC_DrawBBC_UPCA(barcodeDC, VB.Left(bdaBCdata, 11), bddWidth, bddHeight, bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, AFP2DC_DrawBBC_UPC2_SupplementalBarcodeWidth, AFP2DC_DrawBBC_UPC2_SupplementalBarcodeHeight, showDebugMarks)
                ' With a supplement, the data must hold the 11 main characters followed by the 2
                ' supplement digits.
                bdaBCdata = Mid(bdaBCdata, 12, 2)
                ' A gap of three narrow modules separates the main code from the supplement.
                AFP2DC_DrawBBC_UPC2_SupplementalBarcodeWidth = AFP2DC_DrawBBC_UPC2_SupplementalBarcodeWidth + BCnarrow * 3
                bddXpos = bddXpos + AFP2DC_DrawBBC_UPC2_SupplementalBarcodeWidth
                ' The supplement is centred vertically on the main code; for example, a main
                ' height of 200 and a supplement height of 180 move it down by 100 - 90 = 10
                ' pixels.
                bddYpos = bddYpos + AFP2DC_DrawBBC_UPC2_SupplementalBarcodeHeight / 2 - BCheight / 2
            Case 2 'UPC-E with 2-digit supplemental barcode
                AFP2DC_DrawBBC_UPCE(barcodeDC, VB.Left(bdaBCdata, 10), bddWidth, bddHeight, bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, AFP2DC_DrawBBC_UPC2_SupplementalBarcodeWidth, AFP2DC_DrawBBC_UPC2_SupplementalBarcodeHeight, showDebugMarks)
                ' For UPC-E the first 10 characters form the main code, so the supplement digits
                ' are characters 11 and 12.
                bdaBCdata = Mid(bdaBCdata, 11, 2)
                AFP2DC_DrawBBC_UPC2_SupplementalBarcodeWidth = AFP2DC_DrawBBC_UPC2_SupplementalBarcodeWidth + BCnarrow * 3
                bddXpos = bddXpos + AFP2DC_DrawBBC_UPC2_SupplementalBarcodeWidth
                bddYpos = bddYpos + AFP2DC_DrawBBC_UPC2_SupplementalBarcodeHeight / 2 - BCheight / 2
        End Select

        BCdigitsS(48) = "3211"
        BCdigitsS(49) = "2221"
        BCdigitsS(50) = "2122"
        BCdigitsS(51) = "1411"
        BCdigitsS(52) = "1132"
        BCdigitsS(53) = "1231"
        BCdigitsS(54) = "1114"
        BCdigitsS(55) = "1312"
        BCdigitsS(56) = "1213"
        BCdigitsS(57) = "3112"

        BCDigits(48) = "1123"
        BCDigits(49) = "1222"
        BCDigits(50) = "2212"
        BCDigits(51) = "1141"
        BCDigits(52) = "2311"
        BCDigits(53) = "1321"
        BCDigits(54) = "4111"
        BCDigits(55) = "2131"
        BCDigits(56) = "3121"
        BCDigits(57) = "2113"

        ' The guard pattern begins with a 1-module space because drawing starts with Bars False,
        ' then alternates bar 1, space 1, bar 2.
        BCcombo = "1112 "
        BCdigit = 0

        Dim parity As Integer
        i = 0
        ' The numeric value mod 4 picks which table encodes each digit; "07" gives 7 Mod 4 = 3, so
        ' both digits use BCDigits, while "12" gives 0 and both use BCdigitsS. Val returns 0 for
        ' non-numeric text, which selects case 0.
        parity = CInt(Val(bdaBCdata)) Mod 4

        'Left half of UPC-2
        Select Case parity
            Case 0
                BCdigit = Asc(Mid(bdaBCdata, 1, 1))
                BCcombo = BCcombo & BCdigitsS(BCdigit) & " "
                ' The "11" delineator is appended right after the separator and with no space
                ' before the second digit; its space and bar leave Bars False, so the second digit
                ' starts with a space as required.
                BCcombo = BCcombo & "11"
                BCdigit = Asc(Mid(bdaBCdata, 2, 1))
                BCcombo = BCcombo & BCdigitsS(BCdigit)
            Case 1
                BCdigit = Asc(Mid(bdaBCdata, 1, 1))
                BCcombo = BCcombo & BCdigitsS(BCdigit) & " "
                BCcombo = BCcombo & "11"
                BCdigit = Asc(Mid(bdaBCdata, 2, 1))
                BCcombo = BCcombo & BCDigits(BCdigit)
            Case 2
                BCdigit = Asc(Mid(bdaBCdata, 1, 1))
                BCcombo = BCcombo & BCDigits(BCdigit) & " "
                BCcombo = BCcombo & "11"
                BCdigit = Asc(Mid(bdaBCdata, 2, 1))
                BCcombo = BCcombo & BCdigitsS(BCdigit)
            Case 3
                BCdigit = Asc(Mid(bdaBCdata, 1, 1))
                BCcombo = BCcombo & BCDigits(BCdigit) & " "
                BCcombo = BCcombo & "11"
                BCdigit = Asc(Mid(bdaBCdata, 2, 1))
                BCcombo = BCcombo & BCDigits(BCdigit)
        End Select

        BCcombo = Trim(BCcombo)

        Dim barcodeWidth As Double = 0
        Dim currposX As Double = bddXpos
        Dim currposY As Double = bddYpos
        Bars = False
        ' Each digit character advances X by that many modules and toggles between space and bar;
        ' only the current bar state decides whether a rectangle is drawn.
        For i = 1 To BCcombo.Length
            If Mid(BCcombo, i, 1) = " " Then 'Short Space
                ' A separator character adds no width here, unlike in Matrix 2 of 5; it only
                ' resets the state so the next element is a space.
                barcodeWidth = 0
                Bars = False
                If showDebugMarks Then modDC.hDC_DrawRect(barcodeDC, CInt(currposX), CInt(currposY) - 30, CInt(currposX + 2) - 1, CInt(currposY + BCheight) + 30, RGB(255, 0, 0), False) 'Debug
            Else 'Bars/Spaces
                barcodeWidth = Val(Mid(BCcombo, i, 1)) * BCnarrow
                If Bars Then modDC.hDC_DrawRect(barcodeDC, CInt(currposX), CInt(currposY), CInt(currposX + barcodeWidth) - 1, CInt(currposY + BCheight), bddColor, False)
                Bars = Not Bars
                currposX += barcodeWidth
            End If
        Next i
        ' The supplement width plus the main width and gap gives the distance from the original X
        ' position to the right edge of the whole symbol.
        retWidth = CInt(currposX - bddXpos) + AFP2DC_DrawBBC_UPC2_SupplementalBarcodeWidth
        retHeight = CInt(BCheight) + AFP2DC_DrawBBC_UPC2_SupplementalBarcodeHeight
        ' When a main code was drawn, its height replaces the sum computed above, so the reported
        ' height is the main code's height and not main plus supplement.
        If AFP2DC_DrawBBC_UPC2_SupplementalBarcodeHeight <> 0 Then retHeight = AFP2DC_DrawBBC_UPC2_SupplementalBarcodeHeight

    End Sub

    'Draws Barcode on barcodeDC
    Private Sub AFP2DC_DrawBBC_EAN2(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        'Description according to Printronix barcode manual

        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' The same defaults as the UPC supplement are applied.
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.6
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013

        Dim BCheight As Double = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        Dim BCnarrow As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim BCwide As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        Dim BCcombo As String

        Dim i, j As Integer
        Dim BCdigit As Integer
        ' The encoding tables and the parity rule below are the same as in the UPC supplement
        ' routine.
        Dim BCDigits(255), BCdigitsS(255) As String
        Dim Bars As Boolean

        'Sequence repeats if supplemental barcode is present!!
        Dim AFP2DC_DrawBBC_EAN2_SupplementalBarcodeWidth As Integer = 0
        Dim AFP2DC_DrawBBC_EAN2_SupplementalBarcodeHeight As Integer = 0
        Select Case bddModifier
            Case 0 'No Modifier
            Case 1 'EAN-2 Supplemental Barcode
                ' The first 12 characters are drawn as an EAN-13 main code with modifier 0, and
                ' its size is written into the two variables above.
                AFP2DC_DrawBBC_EAN13(barcodeDC, VB.Left(bdaBCdata, 12), bddWidth, bddHeight, bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, AFP2DC_DrawBBC_EAN2_SupplementalBarcodeWidth, AFP2DC_DrawBBC_EAN2_SupplementalBarcodeHeight, showDebugMarks)
                ' The supplement digits are characters 13 and 14 of the combined data.
                bdaBCdata = Mid(bdaBCdata, 13, 2)
                AFP2DC_DrawBBC_EAN2_SupplementalBarcodeWidth = AFP2DC_DrawBBC_EAN2_SupplementalBarcodeWidth + BCnarrow * 3
                bddXpos = bddXpos + AFP2DC_DrawBBC_EAN2_SupplementalBarcodeWidth
                ' The supplement is shifted by half the difference in height so that it is centred
                ' on the main code.
                bddYpos = bddYpos + AFP2DC_DrawBBC_EAN2_SupplementalBarcodeHeight / 2 - BCheight / 2
        End Select

        BCdigitsS(48) = "3211"
        BCdigitsS(49) = "2221"
        BCdigitsS(50) = "2122"
        BCdigitsS(51) = "1411"
        BCdigitsS(52) = "1132"
        BCdigitsS(53) = "1231"
        BCdigitsS(54) = "1114"
        BCdigitsS(55) = "1312"
        BCdigitsS(56) = "1213"
        BCdigitsS(57) = "3112"

        BCDigits(48) = "1123"
        BCDigits(49) = "1222"
        BCDigits(50) = "2212"
        BCDigits(51) = "1141"
        BCDigits(52) = "2311"
        BCDigits(53) = "1321"
        BCDigits(54) = "4111"
        BCDigits(55) = "2131"
        BCDigits(56) = "3121"
        BCDigits(57) = "2113"

        BCcombo = "1112 "
        BCdigit = 0

        Dim parity As Integer
        i = 0
        ' Both digit characters are read directly below, so data shorter than two characters
        ' leaves Mid returning an empty string for the missing digit.
        parity = CInt(Val(bdaBCdata)) Mod 4

        'Left half of EAN-2
        Select Case parity
            Case 0
                BCdigit = Asc(Mid(bdaBCdata, 1, 1))
                BCcombo = BCcombo & BCdigitsS(BCdigit) & " "
                BCcombo = BCcombo & "11"
                BCdigit = Asc(Mid(bdaBCdata, 2, 1))
                BCcombo = BCcombo & BCdigitsS(BCdigit)
            Case 1
                BCdigit = Asc(Mid(bdaBCdata, 1, 1))
                BCcombo = BCcombo & BCdigitsS(BCdigit) & " "
                BCcombo = BCcombo & "11"
                BCdigit = Asc(Mid(bdaBCdata, 2, 1))
                BCcombo = BCcombo & BCDigits(BCdigit)
            Case 2
                BCdigit = Asc(Mid(bdaBCdata, 1, 1))
                BCcombo = BCcombo & BCDigits(BCdigit) & " "
                BCcombo = BCcombo & "11"
                BCdigit = Asc(Mid(bdaBCdata, 2, 1))
                BCcombo = BCcombo & BCdigitsS(BCdigit)
            Case 3
                BCdigit = Asc(Mid(bdaBCdata, 1, 1))
                BCcombo = BCcombo & BCDigits(BCdigit) & " "
                BCcombo = BCcombo & "11"
                BCdigit = Asc(Mid(bdaBCdata, 2, 1))
                BCcombo = BCcombo & BCDigits(BCdigit)
        End Select

        BCcombo = Trim(BCcombo)

        Dim barcodeWidth As Double = 0
        Dim currposX As Double = bddXpos
        Dim currposY As Double = bddYpos
        ' As in the UPC routine, the first element of the guard is a space, so nothing is drawn
        ' until the second module.
        Bars = False
        For i = 1 To BCcombo.Length
            If Mid(BCcombo, i, 1) = " " Then 'Short Space
                barcodeWidth = 0
                Bars = False
                If showDebugMarks Then modDC.hDC_DrawRect(barcodeDC, CInt(currposX), CInt(currposY) - 30, CInt(currposX + 2) - 1, CInt(currposY + BCheight) + 30, RGB(255, 0, 0), False) 'Debug
            Else 'Bars/Spaces
                ' Each pattern digit counts narrow modules, so "2" at 4 pixels per module gives an
                ' 8-pixel element.
                barcodeWidth = Val(Mid(BCcombo, i, 1)) * BCnarrow
                If Bars Then modDC.hDC_DrawRect(barcodeDC, CInt(currposX), CInt(currposY), CInt(currposX + barcodeWidth) - 1, CInt(currposY + BCheight), bddColor, False)
                Bars = Not Bars
                currposX += barcodeWidth
            End If
        Next i
        ' Option Strict Off allows the Integer result to be built from the Double X position after
        ' explicit rounding with CInt.
        retWidth = CInt(currposX - bddXpos) + AFP2DC_DrawBBC_EAN2_SupplementalBarcodeWidth
        retHeight = CInt(BCheight) + AFP2DC_DrawBBC_EAN2_SupplementalBarcodeHeight
        ' If no main code was drawn the height stays BCheight, since the supplement height
        ' variable is still 0.
        If AFP2DC_DrawBBC_EAN2_SupplementalBarcodeHeight <> 0 Then retHeight = AFP2DC_DrawBBC_EAN2_SupplementalBarcodeHeight

    End Sub

End Class
