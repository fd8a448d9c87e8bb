Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Friend Class clsConvert_AFP2DC

    ''' <summary>
    ''' Draws a five-digit add-on on barcodeDC, either alone or after an EAN-13 symbol (bddModifier
    ''' 1), and returns the drawn size in device pixels. Only five add-on characters are read. If
    ''' there are fewer, Mid returns an empty string and Asc throws an ArgumentException. retWidth
    ''' is measured from the caller's original x: bddXpos is shifted by marginL before drawing, and
    ''' marginL is added back at the end. For example, marginL of 392 plus a 192-pixel add-on gives
    ''' 584.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_EAN5(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        Dim barcodeElementHeight As Double
        Dim moduleWidthX As Double
        Dim moduleWidthXW As Double

        ' A value of 65535 (255 for module width) means the parameter was not given, so a default
        ' replaces it before any pixel size is derived.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' A missing element height also forces the multiplier to 1, whatever value was passed.
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.6
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        ' Module width is rounded to whole pixels below, so 0.013 inch gives 4 pixels at 300 DPI
        ' (3.9) and 1 pixel at 96 DPI (1.248).
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013 '"X" Dimension;

        'Portrait orientation modules are oriented in the X-dimension (width);
        'Landscape orientation modules are oriented in the Y-dimension (height);
        barcodeElementHeight = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        ' Every bar and space is a whole multiple of this width. At 38 DPI or less the 0.013-inch
        ' default rounds to 0, so every element has zero width.
        moduleWidthX = CInt(bddModuleWidth_Inches * bddDPIx)
        moduleWidthXW = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        Dim pattern As String
        Dim bCode As Integer
        Dim bcSet() As String  'Holds the modules' bar pattern for the a-set
        Dim bcChk() As String  'Holds the modules' bar pattern for the b-set
        ' When a main symbol is drawn first, this becomes the offset from the caller's x to the
        ' add-on. It stays 0 for a lone add-on.
        Dim marginL As Integer = 0 'Left manufactured "quiet zone" position;
        ' Used only as a band height, for vertical centring and as retHeight when it is nonzero.
        Dim marginR As Integer = 0 'Right manufactured "quiet zone" position;
        Dim mid5Pattern As Integer
        Dim ln As Integer

        '[0 = EAN-13 Add-On (addon.txt);
        '1 = EAN-13 (ean13.txt);
        '2 = UPC-A (upca.txt)];
        Select Case bddModifier
            ' A lone add-on starts at the caller's position and takes the first five characters of
            ' bdaBCdata.
            Case 0 'EAN-5
            ' Characters 1 to 12 go to the main symbol and 13 to 17 become the add-on. marginL and
            ' marginR stay 0 unless that call sets them. Three modules of gap are added before the
            ' add-on. The add-on is then centred in a band marginR high: with marginR 300 and
            ' element height 180 it moves down 150 - 90 = 60 pixels. If marginR is still 0, it
            ' moves up by half its own height.
            Case 1 'EAN-13
                'Call to adjust the "quiet zone" position for following data;
                Me.AFP2DC_DrawBBC_EAN13(barcodeDC, VB.Left(bdaBCdata, 12), bddWidth, bddHeight, bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, marginL, marginR, showDebugMarks)
                'Adjust the JBig data-stream past Supplementary data;
                bdaBCdata = Mid(bdaBCdata, 13, 5)
                'Call to adjust the "quiet zone" position for following data;
                marginL = CInt(marginL + (moduleWidthX * 3))
                'Adjust the left starting position of this module (barcode);
                bddXpos = bddXpos + marginL
                'Because the Bar code data origin is in the upper-left; center
                'vertically;
                bddYpos = bddYpos + (marginR / 2) - (barcodeElementHeight / 2)
        End Select

        '[NONE]

        'Establish the A- and B-set patterns;
        bcSet = New String(255) {}
        ' Each entry is four element widths in modules, space first, summing to 7. Only digit
        ' characters have entries. Any other character maps to Nothing, which adds no elements, so
        ' the symbol comes out 7 modules short.
        bcSet(Asc("0")) = "3211"
        bcSet(Asc("1")) = "2221"
        bcSet(Asc("2")) = "2122"
        bcSet(Asc("3")) = "1411"
        bcSet(Asc("4")) = "1132"
        bcSet(Asc("5")) = "1231"
        bcSet(Asc("6")) = "1114"
        bcSet(Asc("7")) = "1312"
        bcSet(Asc("8")) = "1213"
        bcSet(Asc("9")) = "3112"
        ' Each bcChk entry is the matching bcSet entry read backwards: bcSet "3211" for 0 becomes
        ' bcChk "1123". Editing one table without the other breaks this mirroring.
        bcChk = New String(255) {}
        bcChk(Asc("0")) = "1123"
        bcChk(Asc("1")) = "1222"
        bcChk(Asc("2")) = "2212"
        bcChk(Asc("3")) = "1141"
        bcChk(Asc("4")) = "2311"
        bcChk(Asc("5")) = "1321"
        bcChk(Asc("6")) = "4111"
        bcChk(Asc("7")) = "2131"
        bcChk(Asc("8")) = "3121"
        bcChk(Asc("9")) = "2113"

        'Establish the "checking" marks;
        pattern = "1112 "

        'Retrieve the pattern(s) in question;
        bCode = 0 : ln = 0
        ' The returned value chooses which two of the five digits take bcChk; the other three take
        ' bcSet. Value 0 gives Chk, Chk, Set, Set, Set, and value 6 gives Set, Set, Set, Chk, Chk.
        ' Every case uses exactly two bcChk digits. A value outside 0 to 9 matches no case, so
        ' only the start group is drawn.
        mid5Pattern = AFP2DC_DrawBBC_EAN5_GetCheckDigit(bdaBCdata)
        Select Case (mid5Pattern)
            ' Each case keeps the same order: digit pattern, a space so the next element starts
            ' unpainted, then the "11" separator (one space module, one bar module). The fifth
            ' digit has no separator after it, so nothing trails the symbol.
            Case 0
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 1
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 2
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 3
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcChk(bCode)
            Case 4
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 5
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 6
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcChk(bCode)
            Case 7
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 8
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcChk(bCode)
            Case 9
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcChk(bCode)
        End Select

        '[END DATA, NONE]

        'The rectangle variables;
        Dim barWidth As Double, lx As Double, ly As Double, tx As Double, ty As Double, bo As Boolean

        'Initialize the x and y positions of the first rectangle;
        pattern = Trim(pattern) : barWidth = 0 : lx = bddXpos : ly = bddYpos : bo = False

        'The barcode design manages the (quiet) left zone with the first bar (which
        'is specified in the BC design as spaces);
        For ln = 1 To pattern.Length
            ' A space marks a group boundary, not an element. It resets bo so the next width is
            ' unpainted, and it does not move lx. So the start group "1112" reads as unpainted 1,
            ' bar 1, space 1, bar 2, and every digit group also begins with a space. A full symbol
            ' is 5 + 5 × 7 + 4 × 2 = 48 modules, which is 192 pixels with 4-pixel modules. With
            ' showDebugMarks, each boundary gets a 2-pixel red mark reaching 30 pixels above and
            ' below the bars.
            If Mid(pattern, ln, 1) = " " Then
                'The barlength element is "space" or "white";
                barWidth = 0 : bo = False
                '- debug rectangle;
                If showDebugMarks Then Call modDC.hDC_DrawRect(barcodeDC, CInt(lx), CInt(ly) - 30, CInt(lx + 2) - 1, CInt(ly + barcodeElementHeight) + 30, VB.RGB(255, 0, 0), False)
            Else
                'The barlength element is "bar" or "black";
                barWidth = VB.Val(Mid(pattern, ln, 1)) * moduleWidthX
                ' Elements alternate and only those reached with bo True are filled. Element
                ' height is rounded to pixels as well: 0.6 inch at 300 DPI gives 180.
                If bo = True Then Call modDC.hDC_DrawRect(barcodeDC, CInt(lx), CInt(ly), CInt(lx + barWidth) - 1, CInt(ly + barcodeElementHeight), bddColor, False)
                ' Unpainted elements still advance lx, which is how spaces get their width. The
                ' alternation follows the element count, not the pixel sizes.
                bo = Not (bo)
                'Advance the rectangles left position;
                lx = lx + barWidth
            End If
        Next ln

        'Return the calculated width;
        retWidth = lx - bddXpos
        'Return the manufactured width;
        retWidth = retWidth + marginL
        'Return the calculated height;
        retHeight = barcodeElementHeight
        'Return the adjusted height (contains "quiet zone");
        If marginR <> 0 Then retHeight = marginR
    End Sub

    ''' <summary>
    ''' Same drawing as the EAN-5 routine, but bddModifier 1 draws a UPC-A main symbol from the
    ''' first 11 characters and 2 a UPC-E one from the first 10. The add-on is the five characters
    ''' after them. retWidth counts from the caller's original x, and retHeight becomes marginR when
    ''' that is nonzero. Fewer than five add-on characters makes Asc throw an ArgumentException.
    ''' </summary>
    Private Sub AFP2DC_DrawBBC_UPC5(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        Dim barcodeElementHeight As Double
        Dim moduleWidthX As Double
        Dim moduleWidthXW As Double

        ' 65535 (255 for module width) means not given, so a default is used instead.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' A missing element height also forces the multiplier to 1.
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.6
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013 '"X" Dimension;

        'Portrait orientation modules are oriented in the X-dimension (width);
        'Landscape orientation modules are oriented in the Y-dimension (height);
        barcodeElementHeight = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        ' Rounded to whole pixels: 0.013 inch is 4 pixels at 300 DPI and 0 at 38 DPI or less.
        moduleWidthX = CInt(bddModuleWidth_Inches * bddDPIx)
        moduleWidthXW = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        Dim pattern As String
        Dim bCode As Integer
        Dim bcSet() As String  'Holds the modules' bar pattern for the a-set
        Dim bcChk() As String  'Holds the modules' bar pattern for the b-set
        ' Offset from the caller's x to the add-on when a main symbol comes first; 0 otherwise.
        Dim marginL As Integer = 0 'Left manufactured "quiet zone" position;
        ' Used only as band height, for centring and as retHeight.
        Dim marginR As Integer = 0 'Right manufactured "quiet zone" position;
        Dim mid5Pattern As Integer
        Dim ln As Integer

        '[0 = Add-On only;
        '1 = UPC-A;
        '2 = UPC-E];
        Select Case bddModifier
            ' A lone add-on reads the first five characters at the caller's position.
            Case 0 'EAN-5
            ' Characters 1 to 11 form the main symbol and 12 to 16 the add-on. marginL gains three
            ' modules of gap. The add-on is centred in a marginR-high band: marginR 300 and height
            ' 180 move it down 60 pixels.
            Case 1 'UPC-A
                'Call to adjust the "quiet zone" position for following data;
                Me.AFP2DC_DrawBBC_UPCA(barcodeDC, VB.Left(bdaBCdata, 11), bddWidth, bddHeight, bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, marginL, marginR, showDebugMarks)
                'Adjust the JBig data-stream past Supplementary data;
                bdaBCdata = Mid(bdaBCdata, 12, 5)
                'Call to adjust the "quiet zone" position for following data;
                marginL = CInt(marginL + (moduleWidthX * 3))
                'Adjust the left starting position of this module (barcode);
                bddXpos = bddXpos + marginL
                'Because the Bar code data origin is in the upper-left; center
                'vertically;
                bddYpos = bddYpos + (marginR / 2) - (barcodeElementHeight / 2)
            ' Characters 1 to 10 form the main symbol and 11 to 15 the add-on. Gap and centring
            ' work as for UPC-A.
            Case 2 'UPC/E
                'Call to adjust the "quiet zone" position for following data;
                Me.AFP2DC_DrawBBC_UPCE(barcodeDC, VB.Left(bdaBCdata, 10), bddWidth, bddHeight, bddDPIx, bddDPIy, bddColor, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, marginL, marginR, showDebugMarks)
                'Adjust the JBig data-stream past Supplementary data;
                bdaBCdata = Mid(bdaBCdata, 11, 5)
                'Call to adjust the "quiet zone" position for following data;
                marginL = CInt(marginL + (moduleWidthX * 3))
                'Adjust the left starting position of this module (barcode);
                bddXpos = bddXpos + marginL
                'Because the Bar code data origin is in the upper-left; center
                'vertically;
                bddYpos = bddYpos + (marginR / 2) - (barcodeElementHeight / 2)
        End Select

        'Establish the A- and B-set patterns;
        bcSet = New String(255) {}
        ' Four space-first widths per digit, 7 modules each. Non-digit characters map to Nothing
        ' and add no elements.
        bcSet(Asc("0")) = "3211"
        bcSet(Asc("1")) = "2221"
        bcSet(Asc("2")) = "2122"
        bcSet(Asc("3")) = "1411"
        bcSet(Asc("4")) = "1132"
        bcSet(Asc("5")) = "1231"
        bcSet(Asc("6")) = "1114"
        bcSet(Asc("7")) = "1312"
        bcSet(Asc("8")) = "1213"
        bcSet(Asc("9")) = "3112"
        ' Each entry is the matching bcSet entry reversed, so the two tables must be changed
        ' together.
        bcChk = New String(255) {}
        bcChk(Asc("0")) = "1123"
        bcChk(Asc("1")) = "1222"
        bcChk(Asc("2")) = "2212"
        bcChk(Asc("3")) = "1141"
        bcChk(Asc("4")) = "2311"
        bcChk(Asc("5")) = "1321"
        bcChk(Asc("6")) = "4111"
        bcChk(Asc("7")) = "2131"
        bcChk(Asc("8")) = "3121"
        bcChk(Asc("9")) = "2113"

        'Establish the "checking" marks;
        pattern = "1112 "

        'Retrieve the pattern(s) in question;
        bCode = 0 : ln = 0
        ' Picks which two digits use bcChk. A result outside 0 to 9 leaves only the start group.
        mid5Pattern = AFP2DC_DrawBBC_EAN5_GetCheckDigit(bdaBCdata)
        Select Case (mid5Pattern)
            Case 0
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 1
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 2
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 3
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcChk(bCode)
            Case 4
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 5
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 6
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcChk(bCode)
            Case 7
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcSet(bCode)
            Case 8
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcChk(bCode)
            Case 9
                '1ST:
                bCode = Asc(VB.Mid(bdaBCdata, 1, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '2ND:
                bCode = Asc(VB.Mid(bdaBCdata, 2, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '3RD:
                bCode = Asc(VB.Mid(bdaBCdata, 3, 1))
                pattern = pattern & bcChk(bCode) & " "
                pattern = pattern & "11"
                '4TH:
                bCode = Asc(VB.Mid(bdaBCdata, 4, 1))
                pattern = pattern & bcSet(bCode) & " "
                pattern = pattern & "11"
                '5TH (END DIGIT):
                bCode = Asc(VB.Mid(bdaBCdata, 5, 1))
                pattern = pattern & bcChk(bCode)
        End Select

        '[END DATA, NONE]

        'The rectangle variables;
        Dim barWidth As Double, lx As Double, ly As Double, tx As Double, ty As Double, bo As Boolean

        'Initialize the x and y positions of the first rectangle;
        pattern = Trim(pattern) : barWidth = 0 : lx = bddXpos : ly = bddYpos : bo = False

        'The barcode design manages the (quiet) left zone with the first bar (which
        'is specified in the BC design as spaces);
        For ln = 1 To pattern.Length
            ' A space resets bo so the next group starts unpainted, without moving lx. The full
            ' symbol is 48 modules including the leading unpainted module.
            If Mid(pattern, ln, 1) = " " Then
                'The barlength element is "space" or "white";
                barWidth = 0 : bo = False
                '- debug rectangle;
                If showDebugMarks Then Call modDC.hDC_DrawRect(barcodeDC, CInt(lx), CInt(ly) - 30, CInt(lx + 2) - 1, CInt(ly + barcodeElementHeight) + 30, VB.RGB(255, 0, 0), False)
            Else
                'The barlength element is "bar" or "black";
                barWidth = VB.Val(Mid(pattern, ln, 1)) * moduleWidthX
                ' Only every second element is filled; unpainted ones still advance lx below.
                If bo = True Then Call modDC.hDC_DrawRect(barcodeDC, CInt(lx), CInt(ly), CInt(lx + barWidth) - 1, CInt(ly + barcodeElementHeight), bddColor, False)
                bo = Not (bo)
                'Advance the rectangles left position;
                lx = lx + barWidth
            End If
        Next ln

        'Return the calculated width;
        retWidth = lx - bddXpos
        'Return the manufactured width;
        retWidth = retWidth + marginL
        'Return the calculated height;
        retHeight = barcodeElementHeight
        'Return the adjusted height (contains "quiet zone");
        If marginR <> 0 Then retHeight = marginR
    End Sub
End Class
