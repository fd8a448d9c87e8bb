' Renders linear barcodes onto a device context given as a handle. There is one routine per
' symbology, plus a placeholder box for unsupported types. Each barcode routine first swaps the
' 65535/255 inputs for defaults and converts inch sizes to device units with the DPI. It then
' builds a string of element widths from a per-character lookup table and walks that string,
' moving an x cursor and drawing only the bar elements through modDC.hDC_DrawRect. Spaces in the
' width string mark character boundaries and reset the bar/space alternation, and
' retWidth/retHeight report the size that was drawn.
Imports System.Runtime.InteropServices
Partial Friend Class clsConvert_AFP2DC


   ''' <summary>
   ''' Draws an orange outline with a black X through it. Its size stands in for the barcode's
   ''' footprint so the caller still gets a width and height back.
   ''' </summary>
   Private Sub AFP2DC_DrawBBC_Unsupported(ByVal barcodeDC As Int32, ByVal bdaBCdata As String, ByVal bddWidth As Int32, ByVal bddHeight As Int32, ByVal bddDPIx As Int32, ByVal bddDPIy As Int32, ByVal bddColor As Int32, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Int32, ByVal bddXpos As Int32, ByVal bddYpos As Int32, ByRef retWidth As Int32, ByRef retHeight As Int32, ByVal draw2D As Boolean)


      'Draw an 'X' in the box 

      If bddElementHeightMult = 65535 Then ' FFFF => default value
         bddElementHeightMult = 1
      End If
      ' A default element height also forces the multiplier back to 1, overriding any multiplier
      ' that was passed; the other routines do the same.
      If bddElementHeight_Inches = 65535 Then ' FFFF => default value
         bddElementHeightMult = 1
         bddElementHeight_Inches = 0.3
      End If
      If bddWideToNarrowRatio = 65535 Then ' FFFF => default value
         bddWideToNarrowRatio = 2.25
      End If
      If bddModuleWidth_Inches = 255 Then ' FF => default
         bddModuleWidth_Inches = 0.009

      End If


      ' CInt rounds to whole device units with banker's rounding, e.g. 0.3 in at 300 dpi gives 90,
      ' and 0.009 in gives CInt(2.7) = 3, which is used below as the pen width.
      Dim fH As Double = CInt((bddElementHeight_Inches * bddDPIy))
      Dim nW As Double = CInt(bddModuleWidth_Inches * bddDPIx)
      Dim wW As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

      Dim iHgt As Int32
      Dim iWid As Int32


      Dim cX As Double = bddXpos
      Dim cY As Double = bddYpos
      ' A 2D placeholder is 0.66 in square, e.g. 198 x 198 at 300 dpi.
      If draw2D Then
         iWid = CInt(bddDPIx * 0.66)
         iHgt = CInt(bddDPIy * 0.66)
      Else
         ' A 1D placeholder is a tenth of an inch wide per data character, e.g. 12 characters at
         ' 300 dpi gives 360, and it takes the element height as its own height.
         iWid = CInt((bddDPIx * bdaBCdata.Length) / 10)
         iHgt = CInt(fH)
      End If

      ' The outline goes first, then the two diagonals from corner to corner, drawn nW wide.
      modDC.hDC_DrawRect(barcodeDC, CInt(cX), CInt(cY), CInt(cX + iWid), CInt(cY + iHgt), RGB(255, 128, 0), False)
      modDC.hDC_DrawLine(barcodeDC, CInt(cX), CInt(cY), CInt(cX + iWid), CInt(cY + iHgt), CInt(nW), CInt(RGB(0, 0, 0)))
      modDC.hDC_DrawLine(barcodeDC, CInt(cX + iWid), CInt(cY), CInt(cX), CInt(cY + iHgt), CInt(nW), CInt(RGB(0, 0, 0)))

      retWidth = iWid
      retHeight = iHgt
   End Sub
   ''' <summary>
   ''' Draws Codabar as alternating bars and spaces, painting only the bars, and returns the total
   ''' width including the gaps between characters.
   ''' </summary>
   Private Sub AFP2DC_DrawBBC_Codabar(ByVal barcodeDC As Int32, ByVal bdaBCdata As String, ByVal bddWidth As Int32, ByVal bddHeight As Int32, ByVal bddDPIx As Int32, ByVal bddDPIy As Int32, ByVal bddColor As Int32, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Int32, ByVal bddXpos As Int32, ByVal bddYpos As Int32, ByRef retWidth As Int32, ByRef retHeight As Int32, ByVal showDebugMarks As Boolean)

      If bddElementHeightMult = 65535 Then ' FFFF => default value
         bddElementHeightMult = 1
      End If
      If bddElementHeight_Inches = 65535 Then ' FFFF => default value
         bddElementHeightMult = 1
         bddElementHeight_Inches = 0.3
      End If
      If bddWideToNarrowRatio = 65535 Then ' FFFF => default value
         bddWideToNarrowRatio = 2.25
      End If
      If bddModuleWidth_Inches = 255 Then ' FF => default
         bddModuleWidth_Inches = 0.007

      End If

      Dim usefgColor As Boolean
      ' The height includes the multiplier, e.g. 0.3 in × 1 × 300 dpi = 90.
      Dim fH As Double = CInt((bddElementHeight_Inches * bddElementHeightMult * bddDPIy))
      Dim nW As Double = CInt(bddModuleWidth_Inches * bddDPIx)
      Dim wW As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

      Dim NarrowBarWd As Double
      Dim WideBarWd As Double

      Dim cX As Double
      Dim cY As Double

      Dim x As Int32

      ' The table is indexed by character code. Each entry has seven elements, alternating bar and
      ' space and starting with a bar; 1 means nW and 2 means wW. A character with no entry yields
      ' Nothing, which concatenates as empty, so it draws nothing but still adds a gap.
      Dim strarr(255) As String

      strarr(AscW("$")) = "1122111" ' 36
      strarr(AscW("*")) = "1112122" ' 42
      strarr(AscW("+")) = "1121212" ' 43
      strarr(AscW("-")) = "1112211" ' 45
      strarr(AscW(".")) = "2121211" ' 46
      strarr(AscW("/")) = "2121112" ' 47
      strarr(AscW("0")) = "1111122" ' 48
      strarr(AscW("1")) = "1111221" ' 49
      strarr(AscW("2")) = "1112112" ' 50
      strarr(AscW("3")) = "2211111" ' 51
      strarr(AscW("4")) = "1121121" ' 52
      strarr(AscW("5")) = "2111121" ' 53
      strarr(AscW("6")) = "1211112" ' 54
      strarr(AscW("7")) = "1211211" ' 55
      strarr(AscW("8")) = "1221111" ' 56
      strarr(AscW("9")) = "2112111" ' 57
      strarr(AscW(":")) = "2111212" ' 58

      ' Lower and upper case letters share patterns, so either case can serve as a start or stop
      ' character.
      strarr(AscW("a")) = "1122121" ' 97
      strarr(AscW("b")) = "1212112" ' 98
      strarr(AscW("c")) = "1112122" ' 99
      strarr(AscW("d")) = "1112221" '100
      strarr(AscW("e")) = "1112221"
      strarr(AscW("n")) = "1212112" '110
      strarr(AscW("t")) = "1122121" '116  

      strarr(AscW("A")) = "1122121" ' 65
      strarr(AscW("B")) = "1212112" ' 66
      strarr(AscW("C")) = "1112122" ' 67
      strarr(AscW("D")) = "1112221" ' 68
      strarr(AscW("E")) = "1112221"
      strarr(AscW("N")) = "1212112" ' 78
      strarr(AscW("T")) = "1122121" ' 84


      ' For modifier 2 the checksum routine's result n selects the (n+1)th character of the
      ' string, e.g. 10 gives "-". It is inserted ahead of the last character so the stop
      ' character stays last.
      Select Case bddModifier
         Case 1
            'do nothing
         Case 2
            ' Any other modifier draws the data as given. The check value goes in as its Codabar
            ' character just before the stop character.
            bdaBCdata = Left(bdaBCdata, bdaBCdata.Length - 1) & Mid("0123456789-$:/.+", AFP2DC_DrawBBC_Codabar_GetCheckDigit(bdaBCdata) + 1, 1) & Right(bdaBCdata, 1)
      End Select

      Dim strwork As String
      strwork = ""
      x = 0
      Dim i As Int32
      For i = 1 To bdaBCdata.Length
         x = Asc(Mid(bdaBCdata, i, 1))

         ' The trailing space becomes the narrow gap between characters when drawing.
         strwork = strwork & strarr(x) & " "
      Next i

      strwork = Trim(strwork)
      WideBarWd = 0


      'start
      cX = bddXpos
      cY = bddYpos

      usefgColor = True
      For i = 1 To strwork.Length

         ' A space moves the cursor one narrow width and resets to bar. This reset is needed
         ' because each seven-element character ends on a bar, so the toggle would otherwise start
         ' the next character on a space.
         If Mid(strwork, i, 1) = " " Then
            WideBarWd = nW
            usefgColor = True
            If showDebugMarks Then
               modDC.hDC_DrawRect(barcodeDC, CInt(cX), CInt(cY) - 30, CInt(cX + 2) - 1, CInt(cY + fH) + 30, RGB(255, 0, 0), False)
            End If
         Else
            ' Val gives 1 or 2 modules, and a 2 is then replaced by wW so the wide-to-narrow ratio
            ' applies. For example, at 300 dpi and 0.007 in, nW = 2 and wW = CInt(4.725) = 5.
            WideBarWd = Val(Mid(strwork, i, 1)) * nW

            If Mid(strwork, i, 1) = "2" Then
               WideBarWd = wW
            End If

            ' Only bars are painted; spaces stay as background and merely move cX.
            If usefgColor Then
               modDC.hDC_DrawRect(barcodeDC, CInt(cX), CInt(cY), CInt(cX + WideBarWd) - 1, CInt(cY + fH), CInt(bddColor), False)
            End If
            usefgColor = Not usefgColor
         End If
         cX += WideBarWd
      Next i


      ' For example, "0" alone measures 2+2+2+2+2+5+5 = 20 units at the widths above.
      retWidth = CInt(cX - bddXpos)
      retHeight = CInt(fH)

   End Sub
   ''' <summary>
   ''' Draws Interleaved 2 of 5, in which digits are encoded in pairs: one digit in the bars and the
   ''' next in the spaces, framed by start and stop patterns.
   ''' </summary>
   Private Sub AFP2DC_DrawBBC_2of5int(ByVal barcodeDC As Int32, ByVal bdaBCdata As String, ByVal bddWidth As Int32, ByVal bddHeight As Int32, ByVal bddDPIx As Int32, ByVal bddDPIy As Int32, ByVal bddColor As Int32, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Int32, ByVal bddXpos As Int32, ByVal bddYpos As Int32, ByRef retWidth As Int32, ByRef retHeight As Int32, ByVal showDebugMarks As Boolean)

      If bddElementHeightMult = 65535 Then ' FFFF => default value
         bddElementHeightMult = 1
      End If
      If bddElementHeight_Inches = 65535 Then ' FFFF => default value
         bddElementHeightMult = 1
         bddElementHeight_Inches = 0.3
      End If
      If bddWideToNarrowRatio = 65535 Then ' FFFF => default value
         bddWideToNarrowRatio = 2.25
      End If
      If bddModuleWidth_Inches = 255 Then ' FF => default
         bddModuleWidth_Inches = 0.009

      End If

      Dim fH As Double = CInt((bddElementHeight_Inches * bddElementHeightMult * bddDPIy))
      Dim nW As Double = CInt(bddModuleWidth_Inches * bddDPIx)
      Dim wW As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

      Dim NarrowBarWd As Double
      Dim WideBarWd As Double

      Dim cX As Double
      Dim cY As Double

      Dim x As Int32
      Dim m As Int32

      Dim strarr(255) As String
      Dim strarr1 As String
      Dim strarr2 As String

      ' Five elements per digit, exactly two of them wide (2).
      strarr(AscW("0")) = "11221"
      strarr(AscW("1")) = "21112"
      strarr(AscW("2")) = "12112"
      strarr(AscW("3")) = "22111"
      strarr(AscW("4")) = "11212"
      strarr(AscW("5")) = "21211"
      strarr(AscW("6")) = "12211"
      strarr(AscW("7")) = "11122"
      strarr(AscW("8")) = "21121"
      strarr(AscW("9")) = "12121"

      Dim usefgColor As Boolean

      Select Case bddModifier
         Case 1
            'do nothing
         Case 2
            Dim iCheckDigit1 As Integer

            ' The check digit is appended before the padding below, so it counts toward the
            ' length.
            iCheckDigit1 = AFP2DC_DrawBBC_EAN13_GetCheckDigit(bdaBCdata)
            bdaBCdata = bdaBCdata & iCheckDigit1
      End Select
      ' Pairs need an even count, e.g. "123" becomes "0123".
      If Len(bdaBCdata) Mod 2 = 1 Then ' if length is odd then add start char
         bdaBCdata = "0" & bdaBCdata
      End If

      Dim strwork As String
      strwork = ""
      x = 0

      strarr1 = ""
      strarr2 = ""
      Dim i As Int32
      Dim k As Int32

      ' Stepping by 2 is safe because the length is now even. The first digit's elements land at
      ' odd positions (bars) and the second digit's at even positions (spaces), e.g. "12" gives
      ' "2112111122".
      For i = 1 To bdaBCdata.Length Step 2
         x = Asc(Mid(bdaBCdata, i, 1))
         strarr1 = strarr(x)
         x = Asc(Mid(bdaBCdata, i + 1, 1))
         strarr2 = strarr(x)

         For k = 1 To 5
            strwork = strwork & Mid(strarr1, k, 1)
            strwork = strwork & Mid(strarr2, k, 1)
         Next
         strwork = strwork & " "
      Next
      strwork = Trim(strwork)

      ' The start guard is narrow bar, space, bar, space. The stop guard is a wide bar, a narrow
      ' space and a narrow bar.
      strwork = "1111" & " " & strwork & " " & "211"

      WideBarWd = 0

      'start
      cX = bddXpos
      cY = bddYpos

      usefgColor = True
      For i = 1 To strwork.Length
         If Mid(strwork, i, 1) = " " Then
            ' The separator here has zero width, so pairs abut. Each ten-element pair ends on a
            ' space, so the alternation is already back at bar.
            WideBarWd = 0
            usefgColor = True
            If showDebugMarks Then
               modDC.hDC_DrawRect(barcodeDC, CInt(cX), CInt(cY) - 30, CInt(cX + 2) - 1, CInt(cY + fH) + 30, RGB(255, 0, 0), False)
            End If
         Else
            ' As in Codabar, a 2 becomes wW; a 1 stays nW.
            WideBarWd = Val(Mid(strwork, i, 1)) * nW

            If Mid(strwork, i, 1) = "2" Then
               WideBarWd = wW
            End If

            If usefgColor Then
               modDC.hDC_DrawRect(barcodeDC, CInt(cX), CInt(cY), CInt(cX + WideBarWd) - 1, CInt(cY + fH), CInt(bddColor), False)
            End If
            usefgColor = Not usefgColor
         End If
         cX += WideBarWd
      Next i



      retWidth = CInt(cX - bddXpos)
      retHeight = CInt(fH)

   End Sub

   ''' <summary>
   ''' Draws UPC-A: a computed check digit is appended, and the digits are laid out as a left half
   ''' and a right half around a center guard, with a guard at each end.
   ''' </summary>
   Private Sub AFP2DC_DrawBBC_UPCA(ByVal barcodeDC As Int32, ByVal bdaBCdata As String, ByVal bddWidth As Int32, ByVal bddHeight As Int32, ByVal bddDPIx As Int32, ByVal bddDPIy As Int32, ByVal bddColor As Int32, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Int32, ByVal bddXpos As Int32, ByVal bddYpos As Int32, ByRef retWidth As Int32, ByRef retHeight As Int32, ByVal showDebugMarks As Boolean)

      If bddElementHeightMult = 65535 Then ' FFFF => default value
         bddElementHeightMult = 1
      End If
      If bddElementHeight_Inches = 65535 Then ' FFFF => default value
         bddElementHeightMult = 1
         ' UPC has its own larger defaults: 0.7 in height and 0.013 in module.
         bddElementHeight_Inches = 0.7
      End If
      If bddWideToNarrowRatio = 65535 Then ' FFFF => default value
         bddWideToNarrowRatio = 2.25
      End If
      If bddModuleWidth_Inches = 255 Then ' FF => default
         bddModuleWidth_Inches = 0.013

      End If


      Dim fH As Double = CInt((bddElementHeight_Inches * bddElementHeightMult * bddDPIy))
      ' Only nW is used for UPC, since elements are 1 to 4 modules wide; at 300 dpi nW = CInt(3.9)
      ' = 4. wW is computed but not used.
      Dim nW As Double = CInt(bddModuleWidth_Inches * bddDPIx)
      Dim wW As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

      Dim NarrowBarWd As Double
      Dim WideBarWd As Double

      Dim cX As Double
      Dim cY As Double

      Dim x As Int32

      Dim strarr(255) As String

      ' Four elements per digit, whose widths sum to 7 modules.
      strarr(AscW("0")) = "3211"
      strarr(AscW("1")) = "2221"
      strarr(AscW("2")) = "2122"
      strarr(AscW("3")) = "1411"
      strarr(AscW("4")) = "1132"
      strarr(AscW("5")) = "1231"
      strarr(AscW("6")) = "1114"
      strarr(AscW("7")) = "1312"
      strarr(AscW("8")) = "1213"
      strarr(AscW("9")) = "3112"


      Dim usefgColor As Boolean
      Dim i As Int32

      Dim iCheckDigit As Int32
      ' The check digit is always appended; bddModifier plays no part here.
      iCheckDigit = AFP2DC_DrawBBC_UPC_GetCheckDigit(bdaBCdata)
      bdaBCdata = bdaBCdata & iCheckDigit

      Dim strwork As String
      strwork = ""
      x = 0

      ' The first six characters form the left half. With fewer than six, Mid returns an empty
      ' string and Asc raises an error.
      For i = 1 To 6
         x = Asc(Mid(bdaBCdata, i, 1))
         strwork = strwork & strarr(x) & " "
      Next i

      ' The center guard is five narrow elements.
      strwork = strwork & "11111 "

      For i = 7 To bdaBCdata.Length
         x = Asc(Mid(bdaBCdata, i, 1))
         strwork = strwork & strarr(x) & " "
      Next i

      strwork = Trim(strwork)
      ' The start and end guards are narrow bar, space, bar.
      strwork = "111" & " " & strwork & " " & "111"
      WideBarWd = 0

      'start
      cX = bddXpos
      cY = bddYpos
      usefgColor = True
      For i = 1 To strwork.Length
         If Mid(strwork, i, 1) = " " Then
            WideBarWd = 0
            usefgColor = True
            ' Position 40 is the space after the center guard (3 guard + 1 + 6×5 + 5 = 39). Spaces
            ' before it start the next group on a space, which covers the left digits and the
            ' center guard. The spaces from 40 on start on a bar, which covers the right digits
            ' and the end guard. This only holds while the left half is six four-element patterns.
            If (i < 40 And i >= 4) Then
               usefgColor = False
            End If
            If showDebugMarks Then
               modDC.hDC_DrawRect(barcodeDC, CInt(cX), CInt(cY) - 30, CInt(cX + 2) - 1, CInt(cY + fH) + 30, RGB(255, 0, 0), False)
            End If
         Else
            ' The digit itself gives the width in modules, e.g. "3" gives 3 × nW.
            WideBarWd = Val(Mid(strwork, i, 1)) * nW
            If usefgColor Then
               modDC.hDC_DrawRect(barcodeDC, CInt(cX), CInt(cY), CInt(cX + WideBarWd) - 1, CInt(cY + fH), CInt(bddColor), False)
            End If
            usefgColor = Not usefgColor
         End If
         cX += WideBarWd
      Next i

      ' For 12 digits the width is 3 + 5 + 3 + 12 × 7 = 95 modules, e.g. 380 units at nW = 4.
      retWidth = CInt(cX - bddXpos)
      retHeight = CInt(fH)
   End Sub


End Class
