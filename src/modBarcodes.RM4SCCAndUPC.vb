' Computes a check character for a string of four-state letters and turns UPC-A data and two- or
' five-digit add-ons into lists of RectangleF bars measured in pixels. Each GetRects routine
' converts inch sizes to pixels with the given DPI and builds a text of element widths in modules.
' It then walks that text, alternating space and bar, adding a rectangle for each bar and
' advancing x by each width. The add-on routines can first draw a main UPC-A or UPC-E symbol into
' the same list by calling the matching GetRects, then place the add-on three modules to its
' right. Because the called routine assigns a new list to retRectangles, add-on bars must be
' appended only after that call. Widths and heights come back through ByRef integers.
Partial Module modBarcodes


    ''' <summary>
    ''' Sums weights per group of four characters: the position weights 4, 2, 1, 0 go to the row
    ''' total for T, to the column total for B, to both for F and to neither for M. Both totals are
    ''' reduced mod 6, and the pair picks a character from the 6×6 table below. Example: "TTBB"
    ''' gives row 4+2=6 → 0 and column 1+0=1, so "U". An empty string leaves both totals at 0 and
    ''' gives "Z".
    ''' </summary>
    Private Function BarCode_RM4SCC_CalculateCheckDigitChar(tbmfBitString As String) As String
        ' Weight of each position inside a group of four; the fourth position always contributes
        ' 0, whatever its letter.
        Dim RowValue(3) As Integer
        RowValue(0) = 4
        RowValue(1) = 2
        RowValue(2) = 1
        RowValue(3) = 0

        Dim x As Integer
        Dim y As Integer
        Dim TotalRow As Integer
        Dim TotalCol As Integer
        Dim R As String
        Dim LenBitString As Integer

        TotalRow = 0
        TotalCol = 0

        LenBitString = tbmfBitString.Length
        ' Steps through the string one group at a time. If the length is not a multiple of four,
        ' Mid past the end returns an empty string, which matches no Case, so a partial last group
        ' counts only the characters it has. Any character other than T, M, B or F is ignored the
        ' same way.
        For y = 1 To LenBitString Step 4
            For x = 0 To 3
                Select Case Mid(tbmfBitString, y + x, 1)
                    Case "T"
                        TotalRow += RowValue(x)
                    Case "M"
                    Case "B"
                        TotalCol += RowValue(x)
                    Case "F"
                        TotalRow += RowValue(x)
                        TotalCol += RowValue(x)
                End Select
            Next
        Next

        ' Every weight is non-negative, so both totals land in 0–5 and every pair below assigns R;
        ' R is never returned empty.
        TotalRow = TotalRow Mod 6
        TotalCol = TotalCol Mod 6

        R = ""
        ' The outer Select picks the table row from TotalRow and the inner Select picks the column
        ' from TotalCol.
        Select Case TotalRow
            Case 0
                Select Case TotalCol
                    Case 0
                        R = "Z"
                    Case 1
                        R = "U"
                    Case 2
                        R = "V"
                    Case 3
                        R = "W"
                    Case 4
                        R = "X"
                    Case 5
                        R = "Y"
                End Select
            Case 1
                Select Case TotalCol
                    Case 0
                        R = "5"
                    Case 1
                        R = "0"
                    Case 2
                        R = "1"
                    Case 3
                        R = "2"
                    Case 4
                        R = "3"
                    Case 5
                        R = "4"
                End Select
            Case 2
                Select Case TotalCol
                    Case 0
                        R = "B"
                    Case 1
                        R = "6"
                    Case 2
                        R = "7"
                    Case 3
                        R = "8"
                    Case 4
                        R = "9"
                    Case 5
                        R = "A"
                End Select
            Case 3
                Select Case TotalCol
                    Case 0
                        R = "H"
                    Case 1
                        R = "C"
                    Case 2
                        R = "D"
                    Case 3
                        R = "E"
                    Case 4
                        R = "F"
                    Case 5
                        R = "G"
                End Select
            Case 4
                Select Case TotalCol
                    Case 0
                        R = "N"
                    Case 1
                        R = "I"
                    Case 2
                        R = "J"
                    Case 3
                        R = "K"
                    Case 4
                        R = "L"
                    Case 5
                        R = "M"
                End Select
            Case 5
                Select Case TotalCol
                    Case 0
                        R = "T"
                    Case 1
                        R = "O"
                    Case 2
                        R = "P"
                    Case 3
                        R = "Q"
                    Case 4
                        R = "R"
                    Case 5
                        R = "S"
                End Select
        End Select
        Return R
    End Function


    ''' <summary>
    ''' Returns the rectangles required to draw a UPC-E2 Barcode
    ''' </summary>
    ''' <param name="bdaBCdata">Data to display as a barcode</param>
    ''' <param name="bddDPIx">X DPI (dots per inch)</param>
    ''' <param name="bddDPIy">Y DPI (dots per inch)</param>
    ''' <param name="bddModuleWidth_Inches">Width in inches of a Module (bar)</param>
    ''' <param name="bddWideToNarrowRatio">Width ratio of NarrowBar to WideBar</param>
    ''' <param name="bddModifier">0=Normal|1=UPCA|2=UPCE</param>
    ''' <param name="bddXpos">Xpos where to start Barcode (e.g. 100px)</param>
    ''' <param name="bddYpos">Ypos where to start Barcode (e.g. 100px) </param>
    ''' <param name="retWidthOfBC">Return value of the Width of the Barcode</param>
    ''' <param name="retHeightOfBC">Return value of the height of the Barcode</param>
    ''' <param name="retRectangles">Return all Rectangles that make up the Barcode</param>
    Public Sub BarCode_UPC2_GetRects(bdaBCdata As String,
                                               bddDPIx As Integer,
                                               bddDPIy As Integer,
                                               bddModuleWidth_Inches As Double,
                                               bddElementHeight_Inches As Double,
                                               bddElementHeightMult As Double,
                                               bddWideToNarrowRatio As Double,
                                               bddModifier As Integer,
                                               bddXpos As Integer,
                                               bddYpos As Integer,
                                               ByRef retWidthOfBC As Integer,
                                               ByRef retHeightOfBC As Integer,
                                               ByRef retRectangles As List(Of RectangleF))


        ' Draws a two-digit add-on, optionally after a full main symbol. It replaces sentinel
        ' inputs with defaults and converts inches to pixels. If bddModifier asks for it, it draws
        ' the main symbol first. It then chooses each digit's width table from the numeric value
        ' mod 4, builds a width string and turns it into rectangles.
        Dim bdpElementHeight As Double
        Dim bdpModuleWidth As Double
        Dim bdpWideBarWidth As Double

        ' With bddModifier 1 or 2 this list is replaced, because the main-symbol routine assigns
        ' its own new list through the ByRef argument. With 0, this is the list the caller
        ' receives.
        retRectangles = New List(Of RectangleF)

        ' 65535 in the height multiplier, height or ratio and 255 in the module width mean "use
        ' default": multiplier 1, height 0.6 in, ratio 2.25 and module 0.013 in. Any other value
        ' passes through unchanged.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.6
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013


        ' CInt rounds to whole pixels, with halves going to even, so every element is a whole
        ' multiple of the rounded module width. Example at 300 DPI: 0.6 in → 180 px high, and
        ' 0.013 in → 3.9 → 4 px per module.
        bdpElementHeight = CInt(bddElementHeight_Inches * bddDPIy) 'Hight Of Barcode
        bdpModuleWidth = CInt(bddModuleWidth_Inches * bddDPIx)
        bdpWideBarWidth = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)


        Dim BCextWidth As Integer = 0
        Dim BCextHeight As Integer = 0
        ' 0 draws only the add-on at bddXpos/bddYpos. Any value other than 1 or 2 behaves like 0.
        Select Case bddModifier
            Case 0
            Case 1  'UPCA
                ' Draws the main symbol from the first 11 characters into retRectangles and
                ' returns its size in BCextWidth/BCextHeight. The inch values passed on have
                ' already received this routine's defaults.
                BarCode_UPCA_GetRects(Left(bdaBCdata, 11), bddDPIx, bddDPIy, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, BCextWidth, BCextHeight, retRectangles)
                ' Characters 12 and 13 become the add-on digits, so the input must hold the 11
                ' main characters followed by the 2 add-on digits.
                bdaBCdata = Mid(bdaBCdata, 12, 2)             'Get CheckDigit and NS (2)
                ' Adds a three-module gap, so the add-on starts at main width plus gap from the
                ' original x. Example: a 95-module main symbol at 4 px gives 380 + 12 = 392 px.
                BCextWidth += CInt(bdpModuleWidth * 3)        'Vorspann einfügen
                bddXpos += BCextWidth                         'Neuen Xpos ermitteln
                ' Moves y so the add-on's vertical centre matches the main symbol's. In the UPC-A
                ' case both heights come from the same inches and DPI, so the shift is 0.
                bddYpos = CInt(bddYpos + BCextHeight / 2 - bdpElementHeight / 2)   'UPCE unten angleichen
            Case 2  'UPCE
                ' Same sequence for a UPC-E main symbol: the first 10 characters go to
                ' BarCode_UPCE_GetRects, and characters 11–12 become the add-on.
                BarCode_UPCE_GetRects(Left(bdaBCdata, 10), bddDPIx, bddDPIy, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, BCextWidth, BCextHeight, retRectangles)
                bdaBCdata = Mid(bdaBCdata, 11, 2)             'Get CheckDigit and NS (2)
                BCextWidth += CInt(bdpModuleWidth * 3)        'Vorspann einfügen
                bddXpos += BCextWidth                         'Neuen Xpos ermitteln
                bddYpos = CInt(bddYpos + BCextHeight / 2 - bdpElementHeight / 2)   'UPCE unten angleichen
        End Select

        ' Each entry lists four element widths in modules and is indexed by the character code of
        ' a digit ('0' = 48 … '9' = 57). Every pattern sums to 7 modules. Other indices stay
        ' Nothing, which concatenates as an empty string, so a non-digit adds no elements.
        Dim UPCCode(255) As String
        UPCCode(48) = "3211"
        UPCCode(49) = "2221"
        UPCCode(50) = "2122"
        UPCCode(51) = "1411"
        UPCCode(52) = "1132"
        UPCCode(53) = "1231"
        UPCCode(54) = "1114"
        UPCCode(55) = "1312"
        UPCCode(56) = "1213"
        UPCCode(57) = "3112"

        ' Second set of four-width patterns for the same digits, also 7 modules each. The Select
        ' below decides which set each digit uses.
        Dim UPCCodeEven(255) As String
        UPCCodeEven(48) = "1123"
        UPCCodeEven(49) = "1222"
        UPCCodeEven(50) = "2212"
        UPCCodeEven(51) = "1141"
        UPCCodeEven(52) = "2311"
        UPCCodeEven(53) = "1321"
        UPCCodeEven(54) = "4111"
        UPCCodeEven(55) = "2131"
        UPCCodeEven(56) = "3121"
        UPCCodeEven(57) = "2113"


        ' Widths are written as digits, with blanks separating groups. The drawing loop resets to
        ' a space element at every blank, so each group starts with a space.
        Dim DataUPCA As String = "1112 " 'Start
        Dim CurrentChar As Integer = 0
        Dim UPC5i As Integer = 0

        ' Val reads the add-on characters as a number, and the remainder mod 4 picks the table for
        ' each digit: 0 → first, first; 1 → first, second; 2 → second, first; 3 → second, second.
        ' Example: "34" gives 34 mod 4 = 2, producing "1112 1141 111132". With fewer than two
        ' characters, Asc receives an empty string and throws.
        Select Case CInt(Val(bdaBCdata)) Mod 4
            Case 0
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 1
                ' The two-module separator is joined to the second digit without a blank, so the
                ' alternation runs through it instead of restarting.
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) 'Digit 2
            Case 1
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) 'Digit 2
            Case 2
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) 'Digit 2
            Case 3
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) 'Digit 2
        End Select
        DataUPCA = Trim(DataUPCA)

        Dim tb6mfWidth As Double = 0
        Dim tb6mfXpos As Double = bddXpos
        Dim tb6mfYpos As Double = bddYpos
        ' Starts as space, so the first width of each group is skipped and only every second width
        ' becomes a rectangle.
        Dim tb6mfBar As Boolean = False

        ' Each width digit moves x by width × module pixels, and each bar becomes a rectangle at
        ' the current x with full element height. For "1112 1141 111132" with 4 px modules, the
        ' span is 5 + 7 + 9 = 21 modules = 84 px.
        For UPC5i = 1 To DataUPCA.Length
            If Mid(DataUPCA, UPC5i, 1) = " " Then
                tb6mfWidth = 0
                tb6mfBar = False
            Else
                tb6mfWidth = Val(Mid(DataUPCA, UPC5i, 1)) * bdpModuleWidth

                If tb6mfBar = True Then
                    retRectangles.Add(New RectangleF(CSng(tb6mfXpos), CSng(tb6mfYpos), CSng(tb6mfWidth), CSng(bdpElementHeight)))
                End If
                tb6mfBar = Not (tb6mfBar)
                tb6mfXpos += tb6mfWidth
            End If
        Next UPC5i
        ' When a main symbol was drawn, bddXpos had already been moved by BCextWidth, so adding it
        ' back makes the width cover main symbol, gap and add-on.
        retWidthOfBC = CInt(tb6mfXpos - bddXpos) + BCextWidth
        ' The sum here is overwritten below whenever a main symbol returned a nonzero height. Only
        ' with no main symbol does the add-on's own pixel height remain.
        retHeightOfBC = CInt(bdpElementHeight) + BCextHeight
        If BCextHeight <> 0 Then
            retHeightOfBC = BCextHeight
        End If

    End Sub
    ''' <summary>
    ''' Returns the rectangles required to draw a UPC-E5 Barcode
    ''' </summary>
    ''' <param name="bdaBCdata">Data to display as a barcode</param>
    ''' <param name="bddDPIx">X DPI (dots per inch)</param>
    ''' <param name="bddDPIy">Y DPI (dots per inch)</param>
    ''' <param name="bddModuleWidth_Inches">Width in inches of a Module (bar)</param>
    ''' <param name="bddWideToNarrowRatio">Width ratio of NarrowBar to WideBar</param>
    ''' <param name="bddModifier">0=Normal|1=UPCA|2=UPCE</param>
    ''' <param name="bddXpos">Xpos where to start Barcode (e.g. 100px)</param>
    ''' <param name="bddYpos">Ypos where to start Barcode (e.g. 100px) </param>
    ''' <param name="retWidthOfBC">Return value of the Width of the Barcode</param>
    ''' <param name="retHeightOfBC">Return value of the height of the Barcode</param>
    ''' <param name="retRectangles">Return all Rectangles that make up the Barcode</param>
    Public Sub BarCode_UPC5_GetRects(bdaBCdata As String,
                                               bddDPIx As Integer,
                                               bddDPIy As Integer,
                                               bddModuleWidth_Inches As Double,
                                               bddElementHeight_Inches As Double,
                                               bddElementHeightMult As Double,
                                               bddWideToNarrowRatio As Double,
                                               bddModifier As Integer,
                                               bddXpos As Integer,
                                               bddYpos As Integer,
                                               ByRef retWidthOfBC As Integer,
                                               ByRef retHeightOfBC As Integer,
                                               ByRef retRectangles As List(Of RectangleF))


        ' Same structure as the two-digit routine, but for five add-on digits. A separator comes
        ' before every digit after the first, and the per-digit table choice comes from
        ' BarCode_EAN5_GetCheckDigit instead of a mod-4 value.
        Dim bdpElementHeight As Double
        Dim bdpModuleWidth As Double
        Dim bdpWideBarWidth As Double

        retRectangles = New List(Of RectangleF)

        ' Same sentinel defaults as the two-digit routine: multiplier 1, height 0.6 in, ratio 2.25
        ' and module 0.013 in.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.6
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013


        ' Rounded to whole pixels; at 600 DPI a 0.013 in module gives 7.8 → 8 px.
        bdpElementHeight = CInt(bddElementHeight_Inches * bddDPIy) 'Hight Of Barcode
        bdpModuleWidth = CInt(bddModuleWidth_Inches * bddDPIx)
        bdpWideBarWidth = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)


        Dim BCextWidth As Integer = 0
        Dim BCextHeight As Integer = 0
        ' 0 draws the five digits alone at the given position; values other than 1 or 2 act like
        ' 0.
        Select Case bddModifier
            Case 0


            Case 1  'UPCA
                BarCode_UPCA_GetRects(Left(bdaBCdata, 11), bddDPIx, bddDPIy, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, BCextWidth, BCextHeight, retRectangles)
                ' Characters 12–16 are taken as the five add-on digits after the 11 main
                ' characters.
                bdaBCdata = Mid(bdaBCdata, 12, 5)             'Get CheckDigit and NS (2) and 5 Add-On
                BCextWidth += CInt(bdpModuleWidth * 3)        'Vorspann einfügen
                bddXpos += BCextWidth                         'Neuen Xpos ermitteln
                ' Centres the add-on vertically on the main symbol. The add-on bars are appended
                ' below to the list the main routine created.
                bddYpos = CInt(bddYpos + BCextHeight / 2 - bdpElementHeight / 2)   'UPCE unten angleichen
            Case 2  'UPCE
                BarCode_UPCE_GetRects(Left(bdaBCdata, 10), bddDPIx, bddDPIy, bddModuleWidth_Inches, bddElementHeight_Inches, bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos, BCextWidth, BCextHeight, retRectangles)
                ' Characters 11–15 are the add-on after the 10 characters given to the UPC-E
                ' routine.
                bdaBCdata = Mid(bdaBCdata, 11, 5)             'Get CheckDigit and NS (2) and 5 Add-On
                BCextWidth += CInt(bdpModuleWidth * 3)        'Vorspann einfügen
                bddXpos += BCextWidth                         'Neuen Xpos ermitteln
                bddYpos = CInt(bddYpos + BCextHeight / 2 - bdpElementHeight / 2)   'UPCE unten angleichen
        End Select

        ' Same two tables as in the two-digit routine, indexed by character code; unset entries
        ' add nothing.
        Dim UPCCode(255) As String
        UPCCode(48) = "3211"
        UPCCode(49) = "2221"
        UPCCode(50) = "2122"
        UPCCode(51) = "1411"
        UPCCode(52) = "1132"
        UPCCode(53) = "1231"
        UPCCode(54) = "1114"
        UPCCode(55) = "1312"
        UPCCode(56) = "1213"
        UPCCode(57) = "3112"

        Dim UPCCodeEven(255) As String
        UPCCodeEven(48) = "1123"
        UPCCodeEven(49) = "1222"
        UPCCodeEven(50) = "2212"
        UPCCodeEven(51) = "1141"
        UPCCodeEven(52) = "2311"
        UPCCodeEven(53) = "1321"
        UPCCodeEven(54) = "4111"
        UPCCodeEven(55) = "2131"
        UPCCodeEven(56) = "3121"
        UPCCodeEven(57) = "2113"


        ' A start group comes first, then each digit as its own group, with a two-module separator
        ' leading every digit after the first.
        Dim DataUPCA As String = "1112 " 'Start
        Dim CurrentChar As Integer = 0
        Dim UPC5i As Integer = 0

        ' The value returned for the five digits picks one of ten fixed patterns that say, digit
        ' by digit, which table to use. Each pattern uses the second table for exactly two digits;
        ' 0, for example, uses it for digits 1–2 and the first table for 3–5. A value outside 0–9
        ' matches no Case and leaves only the start group to draw.
        Select Case BarCode_EAN5_GetCheckDigit(bdaBCdata)
            Case 0
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 1
                ' The separator follows the blank that ended the previous digit, so "11" plus the
                ' next digit's widths form one group that starts with a space element.
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 2
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 3, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 3
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 4, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 4
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 5, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) 'Digit 5
            Case 1
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 2
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 3, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 3
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 4, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 4
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 5, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) 'Digit 5
            Case 2
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 2
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 3, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 3
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 4, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 4
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 5, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) 'Digit 5
            Case 3
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 2
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 3, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 3
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 4, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 4
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 5, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) 'Digit 5
            Case 4
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 2
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 3, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 3
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 4, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 4
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 5, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) 'Digit 5
            Case 5
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 2
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 3, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 3
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 4, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 4
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 5, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) 'Digit 5
            Case 6
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 2
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 3, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 3
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 4, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 4
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 5, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) 'Digit 5
            Case 7
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 2
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 3, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 3
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 4, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 4
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 5, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) 'Digit 5
            Case 8
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 2
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 3, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 3
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 4, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 4
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 5, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) 'Digit 5
            Case 9
                CurrentChar = Asc(Mid(bdaBCdata, 1, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 1
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 2, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 2
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 3, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) & " " 'Digit 3
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 4, 1))
                DataUPCA = DataUPCA & UPCCode(CurrentChar) & " " 'Digit 4
                DataUPCA = DataUPCA & "11" 'Add on Start
                CurrentChar = Asc(Mid(bdaBCdata, 5, 1))
                DataUPCA = DataUPCA & UPCCodeEven(CurrentChar) 'Digit 5
        End Select

        DataUPCA = Trim(DataUPCA)

        Dim tb6mfWidth As Double = 0
        Dim tb6mfXpos As Double = bddXpos
        Dim tb6mfYpos As Double = bddYpos
        ' Starts as space, and every blank forces space again, so each group opens with a space
        ' and bars are every second width.
        Dim tb6mfBar As Boolean = False

        ' With 4 px modules the five-digit add-on spans 5 + 5×7 + 4×2 = 48 modules = 192 px.
        For UPC5i = 1 To DataUPCA.Length
            If Mid(DataUPCA, UPC5i, 1) = " " Then
                tb6mfWidth = 0
                tb6mfBar = False
            Else
                tb6mfWidth = Val(Mid(DataUPCA, UPC5i, 1)) * bdpModuleWidth

                If tb6mfBar = True Then
                    retRectangles.Add(New RectangleF(CSng(tb6mfXpos), CSng(tb6mfYpos), CSng(tb6mfWidth), CSng(bdpElementHeight)))
                End If
                tb6mfBar = Not (tb6mfBar)
                tb6mfXpos += tb6mfWidth
            End If
        Next UPC5i

        ' Width adds the main symbol and gap when one was drawn. The height set here is replaced
        ' below when a main symbol returned a nonzero height.
        retWidthOfBC = CInt(tb6mfXpos - bddXpos) + BCextWidth
        retHeightOfBC = CInt(bdpElementHeight)

        If BCextHeight <> 0 Then
            retHeightOfBC = BCextHeight
        End If

    End Sub


    ''' <summary>
    ''' Returns the rectangles required to draw a UPCA Barcode
    ''' </summary>
    ''' <param name="bdaBCdata">Data to display as a barcode</param>
    ''' <param name="bddDPIx">X DPI (dots per inch)</param>
    ''' <param name="bddDPIy">Y DPI (dots per inch)</param>
    ''' <param name="bddModuleWidth_Inches">Width in inches of a Module (bar)</param>
    ''' <param name="bddWideToNarrowRatio">Width ratio of NarrowBar to WideBar</param>
    ''' <param name="bddModifier">0=Normal|1=UPCA|2=UPCE</param>
    ''' <param name="bddXpos">Xpos where to start Barcode (e.g. 100px)</param>
    ''' <param name="bddYpos">Ypos where to start Barcode (e.g. 100px) </param>
    ''' <param name="retWidthOfBC">Return value of the Width of the Barcode</param>
    ''' <param name="retHeightOfBC">Return value of the height of the Barcode</param>
    ''' <param name="retRectangles">Return all Rectangles that make up the Barcode</param>
    Public Sub BarCode_UPCA_GetRects(bdaBCdata As String,
                                               bddDPIx As Integer,
                                               bddDPIy As Integer,
                                               bddModuleWidth_Inches As Double,
                                               bddElementHeight_Inches As Double,
                                               bddElementHeightMult As Double,
                                               bddWideToNarrowRatio As Double,
                                               bddModifier As Integer,
                                               bddXpos As Integer,
                                               bddYpos As Integer,
                                               ByRef retWidthOfBC As Integer,
                                               ByRef retHeightOfBC As Integer,
                                               ByRef retRectangles As List(Of RectangleF))

        ' Builds the full symbol: an opening guard, six left digits, a centre pattern, the
        ' remaining digits plus a computed check digit, and a closing guard, drawn from one width
        ' table.
        Dim bdpElementHeight As Double
        Dim bdpModuleWidth As Double
        Dim bdpWideBarWidth As Double

        ' The add-on routines get this new list back through ByRef and keep appending to it.
        retRectangles = New List(Of RectangleF)

        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' The default height here is 0.7 in, unlike the 0.6 in default of the add-on routines.
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.7
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013


        bdpElementHeight = CInt(bddElementHeight_Inches * bddDPIy) 'Hight Of Barcode
        bdpModuleWidth = CInt(bddModuleWidth_Inches * bddDPIx)
        bdpWideBarWidth = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)


        ' Only one width table is used; for the right half, the drawing loop swaps bar and space
        ' order instead of using a second table.
        Dim UPCCode(255) As String
        UPCCode(48) = "3211"
        UPCCode(49) = "2221"
        UPCCode(50) = "2122"
        UPCCode(51) = "1411"
        UPCCode(52) = "1132"
        UPCCode(53) = "1231"
        UPCCode(54) = "1114"
        UPCCode(55) = "1312"
        UPCCode(56) = "1213"
        UPCCode(57) = "3112"

        Dim Upcai As Integer = 0
        Dim CheckDigit As Integer = 0
        ' The value from BarCode_UPC_CalculateCheckDigit is appended as text, so an 11-digit input
        ' becomes the 12 digits drawn below.
        CheckDigit = BarCode_UPC_CalculateCheckDigit(bdaBCdata)
        bdaBCdata = bdaBCdata & CheckDigit

        Dim DataUPCA As String = ""
        Dim CurrentChar As Integer = 0
        Upcai = 1
        ' The first six characters form the left half. The body runs before its test, so with
        ' fewer than six characters after the append, Asc receives an empty string and throws.
        Do
            CurrentChar = Asc(Mid(bdaBCdata, Upcai, 1))
            DataUPCA = DataUPCA & UPCCode(CurrentChar) & " "
            Upcai += 1
        Loop While Upcai <= 6

        DataUPCA = DataUPCA & "11111 " 'Center

        ' Every remaining character goes to the right half. Nothing limits their count here, but
        ' the fixed positions checked in the drawing loop assume exactly six digits before the
        ' centre.
        For Upcai = 7 To bdaBCdata.Length
            CurrentChar = Asc(Mid(bdaBCdata, Upcai, 1))
            DataUPCA = DataUPCA & UPCCode(CurrentChar) & " "
        Next
        DataUPCA = Trim(DataUPCA)
        ' The guards are added around the trimmed text last. With six left digits, the centre
        ' occupies positions 35–39 and its trailing blank is position 40, which the drawing loop
        ' relies on.
        DataUPCA = "111 " & DataUPCA & " 111"

        Dim tb6mfWidth As Double = 0
        Dim tb6mfXpos As Double = bddXpos
        Dim tb6mfYpos As Double = bddYpos
        ' Starts as bar, so the opening guard "111" draws bar, space, bar.
        Dim tb6mfBar As Boolean = True

        For Upcai = 1 To DataUPCA.Length
            If Mid(DataUPCA, Upcai, 1) = " " Then
                tb6mfWidth = 0
                tb6mfBar = True
                ' Blanks at positions 4 to 39 (the one after the guard and those ending each left
                ' digit) make the next group start with a space. Blanks from 40 on make it start
                ' with a bar, so right-half digits and the closing guard invert the colours of the
                ' same patterns. Example: position 9 ends the first digit, so the next begins with
                ' a space; position 40 ends the centre, so a bar comes first.
                If Upcai < 40 And Upcai >= 4 Then  '39 , 4
                    tb6mfBar = False ''CenterSingle
                End If
            Else
                tb6mfWidth = Val(Mid(DataUPCA, Upcai, 1)) * bdpModuleWidth
                If tb6mfBar = True Then
                    retRectangles.Add(New RectangleF(CSng(tb6mfXpos), CSng(tb6mfYpos), CSng(tb6mfWidth), CSng(bdpElementHeight)))
                End If
                tb6mfBar = Not (tb6mfBar)
            End If
            ' Blanks have width 0, so moving x for every character equals moving it only for
            ' widths. For 12 digits the total is 3 + 6×7 + 5 + 6×7 + 3 = 95 modules, e.g. 380 px
            ' at 4 px per module.
            tb6mfXpos += tb6mfWidth
        Next Upcai
        ' Width runs from the start x to the end of the closing guard; nothing is added on either
        ' side.
        retWidthOfBC = CInt(tb6mfXpos - bddXpos)
        retHeightOfBC = CInt(bdpElementHeight)

    End Sub


End Module
