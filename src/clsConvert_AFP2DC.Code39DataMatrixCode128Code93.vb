Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports System.Drawing.KnownColor

Partial Friend Class clsConvert_AFP2DC

    '-------------------------------------------------
    'Processing: Do Actual Barcode Drawing
    '-------------------------------------------------


    '======================================================
    'BarCode Processing: Code39
    '======================================================
    Private Sub AFP2DC_DrawBBC_Code39(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        '------------------------------------------------
        'When this subroutine is entered:
        '   * barcode graphics context has already been established with proper size
        '   * barcode graphics context is already filled with background color
        '   * `bdaBCdata` contains one or more binary codepoints captured from
        '     StartDataBCorSF (x'D3'EB) through to End (x'D3'A9-ED), inclusive
        '   * data needed to draw this barcode has been copied into locals defined in this
        '     routine from StartDataBCorSF.  the more important data is noted below.
        '----------------------------------------
        '   Alternative names:
        '       3 of 9 barcode
        '       USS39
        '   shortname = "C39"
        '   ascii encoding with bar and space starts and stops
        '   implied check digit (optional)
        '   reference: ANSI/AIM-BC1-1995
        '----------------------------------------
        Dim bdal_module_height As Double
        Dim bdal_width_char As Double
        Dim bdal_width_wnc As Double
        Dim bail_text As String


        '----------------------------------------
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        ' 65535 means the height was not given. The default is then 0.3 inch with a multiplier of
        ' 1.
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.3

        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        ' 255 means the module width was not given. The default is six device pixels whatever the
        ' resolution.
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 1 / bddDPIx * 6

        '----------------------------------------
        'height of the bars in pixels
        bdal_module_height = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        'narrow char has width of 1 module width
        bdal_width_char = CInt(bddModuleWidth_Inches * bddDPIx)
        ' With 6 px per narrow module, 6 × 2.25 = 13.5 px, which CInt rounds to a whole pixel.
        ' Rounding is done once here, so every wide element has the same width.
        bdal_width_wnc = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        '----------------------------------------
        'Variables need in drawBarcode
        Dim bail_pattern As String
        Dim bail_Char As Integer
        Dim bail_ShowText As Boolean

        '----------------------------------------
        'Variables needed for this sub
        Dim bail_pattern_massaged As String
        Dim bail_pos_bit As Integer

        Dim bail_patt_square_w_h As Integer

        Dim showCheckDigit As Boolean
        Dim bail_cd_byte As String
        Dim bail_cd_display As String = ""

        Dim bail_cd_253 As Integer
        Dim bail_cd_253_byte As String

        Dim bail_cd_16 As Integer
        Dim bail_cd_B56 As Integer
        Dim bail_cd_B56_byte As String


        '========================================
        'Setup variables
        Dim bail_pattern_local(0 To 255) As String

        bail_pattern_local(32) = "100110101101"
        bail_pattern_local(36) = "100" & "10" & "0" & "10" & "0" & "10" & "1"
        bail_pattern_local(37) = "101" & "00" & "1" & "00" & "1" & "00" & "1"
        bail_pattern_local(42) = "100101101101"
        bail_pattern_local(43) = "100" & "10" & "1" & "00" & "1" & "00" & "1"
        bail_pattern_local(45) = "100" & "10" & "1" & "01" & "1" & "01" & "1"
        bail_pattern_local(46) = "110010101101"
        bail_pattern_local(47) = "100" & "10" & "0" & "10" & "1" & "00" & "1"
        bail_pattern_local(48) = "101001101101"
        bail_pattern_local(49) = "110" & "10" & "0" & "10" & "1" & "01" & "1"
        bail_pattern_local(50) = "101" & "10" & "0" & "10" & "1" & "01" & "1"
        bail_pattern_local(51) = "110" & "11" & "0" & "10" & "0" & "10" & "1"
        bail_pattern_local(52) = "101" & "00" & "1" & "10" & "1" & "01" & "1"
        bail_pattern_local(53) = "110" & "10" & "0" & "11" & "0" & "10" & "1"
        bail_pattern_local(54) = "101" & "10" & "0" & "11" & "0" & "10" & "1"
        bail_pattern_local(55) = "101" & "00" & "1" & "01" & "1" & "01" & "1"
        bail_pattern_local(56) = "110100101101"
        bail_pattern_local(57) = "101100101101"
        bail_pattern_local(65) = "110101001011"
        bail_pattern_local(66) = "101101001011"
        bail_pattern_local(67) = "110110100101"
        bail_pattern_local(68) = "101011001011"
        bail_pattern_local(69) = "110101100101"
        bail_pattern_local(70) = "101101100101"
        bail_pattern_local(71) = "101" & "01" & "0" & "01" & "1" & "01" & "1"
        bail_pattern_local(72) = "110101001101"
        bail_pattern_local(73) = "101101001101"
        bail_pattern_local(74) = "101011001101"
        bail_pattern_local(75) = "110101010011"
        bail_pattern_local(76) = "101101010011"
        bail_pattern_local(77) = "110110101001"
        bail_pattern_local(78) = "101011010011"
        bail_pattern_local(79) = "110101101001"
        bail_pattern_local(80) = "101101101001"
        bail_pattern_local(81) = "101010110011"
        bail_pattern_local(82) = "110101011001"
        bail_pattern_local(83) = "101101011001"
        bail_pattern_local(84) = "101011011001"
        bail_pattern_local(85) = "110" & "01" & "0" & "10" & "1" & "01" & "1"
        bail_pattern_local(86) = "100" & "11" & "0" & "10" & "1" & "01" & "1"
        bail_pattern_local(87) = "110011010101"
        bail_pattern_local(88) = "100101101011"
        bail_pattern_local(89) = "110010110101"
        bail_pattern_local(90) = "100110110101"

        bail_cd_B56_byte = ""

        '----------------------------------------
        'Get the check digit when it is requested
        If bddModifier = 2 Then
            ' A check digit is added only for modifier 2; otherwise bail_cd_B56_byte stays empty.
            AFP2DC_DrawBBC_Code39_GetCheckDigit(bdaBCdata, bail_pattern_local, bail_cd_display, bail_cd_253, bail_cd_B56_byte)
        End If

        ' After this call, entries 0-127 hold two-character shift sequences, and punctuation
        ' entries such as 36, 37, 42, 43 and 47 are replaced. The check digit above must therefore
        ' be computed first, while the table still holds the base patterns.
        AFP2DC_DrawBBC_Code93_GetExtendedCodes(bail_pattern_local, True)

        '----------------------------------------
        'Local vars
        Dim chr93 As String
        Dim ii As Integer
        Dim jj As Integer
        chr93 = ""
        ii = 0
        jj = 0


        '----------------------------------------
        For ii = 1 To bdaBCdata.Length

            'Convert the current character into an ASCII code
            jj = Asc(VB.Mid(bdaBCdata, ii, 1))
            chr93 = chr93 & bail_pattern_local(jj) & " "

        Next ii

        '----------------------------------------
        chr93 = VB.Trim(chr93)

        'Add check digit
        chr93 = chr93 & " " & bail_cd_B56_byte

        'massage to have complete bar scan
        chr93 = "100101101101" & " " & chr93 & " " & "100101101101"

        ' The start/stop pattern is written literally, not read from entry 42, because
        ' GetExtendedCodes has already replaced that entry.
        Dim x_pointer_width As Double
        Dim x_pointer_Xpos As Double
        Dim x_pointer_Ypos As Double
        x_pointer_width = 0
        x_pointer_Xpos = bddXpos
        x_pointer_Ypos = bddYpos

        '----------------------------------------
        'two equal digits are a wide element, a single digit is a narrow element
        For jj = 1 To chr93.Length

            ' Pairs are matched greedily from the left: "11" is a wide bar and "00" a wide space,
            ' and any other digit is a narrow element. A run like "111" therefore reads as one
            ' wide bar followed by one narrow bar, so table entries depend on this left-to-right
            ' pairing.
            If VB.Mid(chr93, jj, 2) = "11" Then
                x_pointer_width = bdal_width_wnc
                ' The right edge passed is inclusive, hence the -1. This keeps adjacent rectangles
                ' from overlapping by a pixel.
                modDC.hDC_DrawRect(barcodeDC, CInt(x_pointer_Xpos), CInt(x_pointer_Ypos), CInt(x_pointer_Xpos + x_pointer_width) - 1, CInt(x_pointer_Ypos + bdal_module_height), bddColor, False)
                ' This skips the second digit of the pair; the For loop's own step then moves on
                ' to the next element.
                jj = jj + 1
            ElseIf VB.Mid(chr93, jj, 2) = "00" Then
                x_pointer_width = bdal_width_wnc
                jj = jj + 1
            ElseIf VB.Mid(chr93, jj, 1) = "1" Then
                x_pointer_width = bdal_width_char
                modDC.hDC_DrawRect(barcodeDC, CInt(x_pointer_Xpos), CInt(x_pointer_Ypos), CInt(x_pointer_Xpos + x_pointer_width) - 1, CInt(x_pointer_Ypos + bdal_module_height), bddColor, False)
            ElseIf VB.Mid(chr93, jj, 1) = "0" Then
                x_pointer_width = bdal_width_char
            ElseIf VB.Mid(chr93, jj, 1) = " " Then
                ' In Code 39 a separator blank is drawn as a narrow space, which is the gap
                ' between characters. Each blank therefore adds one narrow width to the total.
                x_pointer_width = bdal_width_char
                If showDebugMarks = True Then
                    ' The debug mark is a 2 px red line extending 30 px above and below the bars
                    ' at each character boundary.
                    modDC.hDC_DrawRect(barcodeDC, CInt(x_pointer_Xpos), CInt(x_pointer_Ypos) - 30, CInt(x_pointer_Xpos + 2) - 1, CInt(x_pointer_Ypos + bdal_module_height) + 30, VB.RGB(255, 0, 0), False)
                End If
            End If

            x_pointer_Xpos = x_pointer_Xpos + x_pointer_width
        Next jj
        ' The width counts every element and gap from the start position. With a 6 px narrow and
        ' 14 px wide width, a nine-element character with three wide elements spans 78 px plus a 6
        ' px gap.
        retWidth = CInt(x_pointer_Xpos - bddXpos)
        retHeight = CInt(bdal_module_height)

    End Sub
    '======================================================
    'BarCode Processing: Data Matrix
    '======================================================
    Private Sub AFP2DC_DrawBBC_DataMatrix(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        '------------------------------------------------
        'When this subroutine is entered:
        '   * barcode graphics context has already been established with proper size
        '   * barcode graphics context is already filled with background color
        '   * `bdaBCdata` contains one or more binary codepoints captured from
        '     StartDataBCorSF (x'D3'EB) through to End (x'D3'A9-ED), inclusive
        '   * data needed to draw this barcode has been copied into locals defined in this
        '     routine from StartDataBCorSF.  the more important data is noted below.
        '----------------------------------------
        'shortname = "DM"
        '----------------------------------------
        Dim bdal_module_height As Double
        Dim bdal_width_char As Double
        Dim bdal_width_wnc As Double
        Dim bail_text As String

        '----------------------------------------
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.3

        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        ' Data Matrix defaults to a 0.03 inch module, which is 9 px at 300 dpi.
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.03

        '----------------------------------------
        'height of the bars in pixels
        bdal_module_height = CInt(bddElementHeight_Inches * bddDPIy)
        'narrow char has width of 1 module width
        bdal_width_char = CInt(bddModuleWidth_Inches * bddDPIx)
        bdal_width_wnc = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        '----------------------------------------
        'Variables need in drawBarcode
        Dim bail_pattern As String
        Dim bail_Char As Integer
        Dim bail_ShowText As Boolean

        '----------------------------------------
        'Variables needed for this sub
        Dim bail_pattern_massaged As String
        Dim bail_pos_bit As Integer

        Dim bail_patt_square_w_h As Integer

        Dim showCheckDigit As Boolean
        Dim bail_cd_byte As String
        Dim bail_cd_display As String

        Dim bail_cd_253 As Integer
        Dim bail_cd_253_byte As String

        Dim bail_cd_16 As Integer
        Dim bail_cd_B56 As Integer
        Dim bail_cd_B56_byte As String

        '========================================
        'Setup variables
        Dim bdal_codeWords As String
        bdal_codeWords = ""
        bail_cd_B56_byte = ""

        bdal_codeWords = AFP2DC_DrawBBC_DataMatrix_StringToCodeWords(bdaBCdata, bail_cd_B56_byte)

        '----------------------------------------
        'Setup input data
        Dim message_Len As Integer
        message_Len = VB.Len(bdal_codeWords)
        Dim isNum As Boolean
        Dim codeWords() As Integer
        'Init the main array
        ReDim codeWords(message_Len - 1)

        Dim c_loop As Integer

        '----------------------------------------
        'Copy data into input
        For c_loop = 1 To message_Len
            ' There is one codeword per character, taken from its Asc value.
            codeWords(c_loop - 1) = Asc(VB.Mid(bdal_codeWords, c_loop, 1))
        Next

        '----------------------------------------
        '
        c_loop = c_loop
        Dim c_pick As Byte
        Dim c_term_f5 As Integer
        Dim c_term_f4 As Integer
        Dim c_term_f3 As Integer
        Dim c_term_f2 As Integer
        Dim c_term_f1 As Integer
        Dim c_term_f0 As Integer
        ' codeWords(0) is read, so the codeword string must not be empty.
        c_pick = CByte(codeWords(0))
        c_term_f5 = AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(c_pick, 5, 301)
        c_term_f5 = AFP2DC_DrawBBC_DataMatrix_Galois_Mult2(CByte(c_term_f5), 1, 301)
        c_term_f4 = AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(c_pick, 4, 301)
        c_term_f4 = AFP2DC_DrawBBC_DataMatrix_Galois_Mult(c_term_f4, 62, 301)
        c_term_f3 = AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(c_pick, 3, 301)
        c_term_f3 = AFP2DC_DrawBBC_DataMatrix_Galois_Mult(c_term_f3, 111, 301)
        c_term_f2 = AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(c_pick, 2, 301)
        c_term_f2 = AFP2DC_DrawBBC_DataMatrix_Galois_Mult(c_term_f2, 15, 301)
        c_term_f1 = AFP2DC_DrawBBC_DataMatrix_Galois_Exponent(c_pick, 1, 301)
        c_term_f1 = AFP2DC_DrawBBC_DataMatrix_Galois_Mult(c_term_f1, 48, 301)
        c_term_f0 = 228

        Dim f_sum As Integer
        f_sum = 0
        f_sum = AFP2DC_DrawBBC_DataMatrix_Galois_Add(f_sum, c_term_f5)
        f_sum = AFP2DC_DrawBBC_DataMatrix_Galois_Add(f_sum, c_term_f4)
        f_sum = AFP2DC_DrawBBC_DataMatrix_Galois_Add(f_sum, c_term_f3)
        f_sum = AFP2DC_DrawBBC_DataMatrix_Galois_Add(f_sum, c_term_f2)
        f_sum = AFP2DC_DrawBBC_DataMatrix_Galois_Add(f_sum, c_term_f1)
        f_sum = AFP2DC_DrawBBC_DataMatrix_Galois_Add(f_sum, c_term_f0)

    End Sub
    '======================================================
    'BarCode Processing: Code128
    '======================================================
    Private Sub AFP2DC_DrawBBC_Code128(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        '------------------------------------------------
        'When this subroutine is entered:
        '   * barcode graphics context has already been established with proper size
        '   * barcode graphics context is already filled with background color
        '   * `bdaBCdata` contains one or more binary codepoints captured from
        '     StartDataBCorSF (x'D3'EB) through to End (x'D3'A9-ED), inclusive
        '   * data needed to draw this barcode has been copied into locals defined in this
        '     routine from StartDataBCorSF.  the more important data is noted below.
        '----------------------------------------
        '   Alternative names:
        '       code 128
        '   shortname = "C128"
        '   modes A, B, C with an implied check digit
        '----------------------------------------
        Dim bdal_module_height As Double
        Dim bdal_width_char As Double
        Dim bdal_width_wnc As Double
        Dim bail_text As String

        '----------------------------------------
        Dim bdal_include_die93_check As Boolean

        '----------------------------------------
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.3

        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 1 / bddDPIx * 6

        '----------------------------------------
        'height of the bars in pixels
        bdal_module_height = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        'narrow char has width of 1 module width
        bdal_width_char = CInt(bddModuleWidth_Inches * bddDPIx)
        bdal_width_wnc = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        '----------------------------------------
        'Variables need in drawBarcode
        Dim bail_pattern As String
        Dim bail_Char As Integer
        Dim bail_ShowText As Boolean

        '----------------------------------------
        'Variables needed for this sub
        Dim bail_pattern_massaged As String
        Dim bail_pos_bit As Integer

        Dim bail_patt_square_w_h As Integer

        Dim showCheckDigit As Boolean
        Dim bail_cd_byte As String
        Dim bail_cd_display As String

        Dim bail_cd_253 As Integer
        Dim bail_cd_253_byte As String

        Dim bail_cd_16 As Integer
        Dim bail_cd_B56 As Integer
        Dim bail_cd_B56_byte As String

        '----------------------------------------
        Dim bail_pattern_local(0 To 106) As String

        '========================================
        'Setup variables
        bail_pattern_local(0) = "212222"
        bail_pattern_local(1) = "222122"
        bail_pattern_local(2) = "222221"
        bail_pattern_local(3) = "121223"
        bail_pattern_local(4) = "121322"
        bail_pattern_local(5) = "131222"
        bail_pattern_local(6) = "122213"
        bail_pattern_local(7) = "122312"
        bail_pattern_local(8) = "132212"
        bail_pattern_local(9) = "221213"
        bail_pattern_local(10) = "221312"
        bail_pattern_local(11) = "231212"
        bail_pattern_local(12) = "112232"
        bail_pattern_local(13) = "122132"
        bail_pattern_local(14) = "122231"
        bail_pattern_local(15) = "113222"
        bail_pattern_local(16) = "123122"
        bail_pattern_local(17) = "123221"
        bail_pattern_local(18) = "223211"
        bail_pattern_local(19) = "221132"
        bail_pattern_local(20) = "221231"
        bail_pattern_local(21) = "213212"
        bail_pattern_local(22) = "223112"
        bail_pattern_local(23) = "312131"
        bail_pattern_local(24) = "311222"
        bail_pattern_local(25) = "321122"
        bail_pattern_local(26) = "321221"
        bail_pattern_local(27) = "312212"
        bail_pattern_local(28) = "322112"
        bail_pattern_local(29) = "322211"
        bail_pattern_local(30) = "212123"
        bail_pattern_local(31) = "212321"
        bail_pattern_local(32) = "232121"
        bail_pattern_local(33) = "111323"
        bail_pattern_local(34) = "131123"
        bail_pattern_local(35) = "131321"
        bail_pattern_local(36) = "112313"
        bail_pattern_local(37) = "132113"
        bail_pattern_local(38) = "132311"
        bail_pattern_local(39) = "211313"
        bail_pattern_local(40) = "231113"
        bail_pattern_local(41) = "231311"
        bail_pattern_local(42) = "112133"
        bail_pattern_local(43) = "112331"
        bail_pattern_local(44) = "132131"
        bail_pattern_local(45) = "113123"
        bail_pattern_local(46) = "113321"
        bail_pattern_local(47) = "133121"
        bail_pattern_local(48) = "313121"
        bail_pattern_local(49) = "211331"
        bail_pattern_local(50) = "231131"
        bail_pattern_local(51) = "213113"
        bail_pattern_local(52) = "213311"
        bail_pattern_local(53) = "213131"
        bail_pattern_local(54) = "311123"
        bail_pattern_local(55) = "311321"
        bail_pattern_local(56) = "331121"
        bail_pattern_local(57) = "312113"
        bail_pattern_local(58) = "312311"
        bail_pattern_local(59) = "332111"
        bail_pattern_local(60) = "314111"
        bail_pattern_local(61) = "221411"
        bail_pattern_local(62) = "431111"
        bail_pattern_local(63) = "111224"
        bail_pattern_local(64) = "111422"
        bail_pattern_local(65) = "121124"
        bail_pattern_local(66) = "121421"
        bail_pattern_local(67) = "141122"
        bail_pattern_local(68) = "141221"
        bail_pattern_local(69) = "112214"
        bail_pattern_local(70) = "112412"
        bail_pattern_local(71) = "122114"
        bail_pattern_local(72) = "122411"
        bail_pattern_local(73) = "142112"
        bail_pattern_local(74) = "142211"
        bail_pattern_local(75) = "241211"
        bail_pattern_local(76) = "221114"
        bail_pattern_local(77) = "413111"
        bail_pattern_local(78) = "241112"
        bail_pattern_local(79) = "134111"
        bail_pattern_local(80) = "111242"
        bail_pattern_local(81) = "121142"
        bail_pattern_local(82) = "121241"
        bail_pattern_local(83) = "114212"
        bail_pattern_local(84) = "124112"
        bail_pattern_local(85) = "124211"
        bail_pattern_local(86) = "411212"
        bail_pattern_local(87) = "421112"
        bail_pattern_local(88) = "421211"
        bail_pattern_local(89) = "212141"
        bail_pattern_local(90) = "214121"
        bail_pattern_local(91) = "412121"
        bail_pattern_local(92) = "111143"
        bail_pattern_local(93) = "111341"
        bail_pattern_local(94) = "131141"
        bail_pattern_local(95) = "114113"
        bail_pattern_local(96) = "114311"
        bail_pattern_local(97) = "411113"
        bail_pattern_local(98) = "411311"
        bail_pattern_local(99) = "113141"
        bail_pattern_local(100) = "114131"
        bail_pattern_local(101) = "311141"
        bail_pattern_local(102) = "411131"
        bail_pattern_local(103) = "211412" 'remember 103 is START A, so allow in middle, but don't allow as what code128_codes would return
        bail_pattern_local(104) = "211214" 'remember 104 is START B, so allow in middle, but don't allow as what code128_codes would return
        bail_pattern_local(105) = "211232" 'remember 105 is START C, so allow in middle, but don't allow as what code128_codes would return
        ' Stop has seven elements; the last is the termination bar.
        bail_pattern_local(106) = "2331112"

        '----------------------------------------
        'Assume using Extended code 128
        Dim allowModeA As Boolean
        allowModeA = True

        Select Case bddModifier
            Case 2
            Case 3
            Case 4
            ' Only modifier 5 turns mode A off; modifiers 2, 3 and 4 keep the default.
            Case 5 'not allowed on printer
                allowModeA = False
        End Select

        '----------------------------------------
        '----------------------------------------
        'Make codes from string
        Dim codes(0 To 0) As Integer
        Dim codesLength As Integer
        Dim checkdigit As Integer

        ' codes is passed ByRef and redimensioned inside, so its 0 To 0 declaration is only a
        ' placeholder.
        AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes(bdaBCdata, codes, codesLength, allowModeA) 'return vars codes, codesLength


        '----------------------------------------
        'Calc the checkdigit
        checkdigit = AFP2DC_DrawBBC_Code128_GetCheckDigit(codes, codesLength)

        '----------------------------------------
        'add checkdigit and STOP to codes
        ReDim Preserve codes(0 To codesLength)
        codes(codesLength) = checkdigit
        codesLength += 1

        ReDim Preserve codes(0 To codesLength)
        codes(codesLength) = 106 '106 = STOP
        codesLength += 1

        '----------------------------------------
        'build pattern string from codes
        bail_pattern = ""
        bail_Char = 0

        Dim ii As Integer
        ii = 0

        For ii = 0 To codesLength - 1

            ' Every code must be 0-106 to index the table.
            bail_Char = codes(ii)

            bail_pattern = bail_pattern & bail_pattern_local(bail_Char) & " "

        Next ii

        bail_pattern = VB.Trim(bail_pattern)

        '----------------------------------------
        Dim x_pointer_width As Double
        Dim x_pointer_Xpos As Double
        Dim x_pointer_Ypos As Double
        x_pointer_width = 0
        x_pointer_Xpos = bddXpos
        x_pointer_Ypos = bddYpos

        Dim bdal_color As Integer

        '----------------------------------------
        Dim bail_first_bar As Boolean
        bail_first_bar = True

        'Each digit is the width of a bar or space in modules; bars and spaces alternate
        For ii = 1 To bail_pattern.Length

            If VB.Mid(bail_pattern, ii, 1) = " " Then
                ' Separators have zero width in Code 128, so characters abut.
                x_pointer_width = 0
                If showDebugMarks = True Then
                    modDC.hDC_DrawRect(barcodeDC, CInt(x_pointer_Xpos), CInt(x_pointer_Ypos) - 30, CInt(x_pointer_Xpos + 2) - 1, CInt(x_pointer_Ypos + bdal_module_height) + 30, VB.RGB(255, 0, 0), False)
                End If

            Else
                ' Each character's digits sum to 11 modules and the stop's to 13. Example: six
                ' codes (five of 11, one of 13) give 68 modules, which is 408 px at 6 px per
                ' module.
                x_pointer_width = (VB.Val(VB.Mid(bail_pattern, ii, 1)) * bdal_width_char)
                ' Digits alternate bar and space across the whole string. Every character pattern
                ' has six digits, so each character starts with a bar. The seven-digit stop ends
                ' on a bar.
                If bail_first_bar = True Then
                    modDC.hDC_DrawRect(barcodeDC, CInt(x_pointer_Xpos), CInt(x_pointer_Ypos), CInt(x_pointer_Xpos + x_pointer_width) - 1, CInt(x_pointer_Ypos + bdal_module_height), bddColor, False)
                End If

                bail_first_bar = Not bail_first_bar
            End If

            x_pointer_Xpos = x_pointer_Xpos + x_pointer_width
        Next ii

        retWidth = CInt(x_pointer_Xpos - bddXpos)
        retHeight = CInt(bdal_module_height)

    End Sub
    '----------------------------------------------------------
    'Get a checksum for array of code numbers
    '----------------------------------------------------------
    Private Function AFP2DC_DrawBBC_Code128_GetCheckDigit(ByRef bcCodes() As Integer, ByVal bcCodesLength As Integer) As Integer
        '----------------------------------------
        'Algorithm for calculating check digit
        Dim bdaCB56 As Integer
        Dim bdaCB56_mult As Integer

        bdaCB56 = 0
        bdaCB56_mult = 1

        '----------------------------------------
        Dim loop_count As Integer
        For loop_count = 0 To bcCodesLength - 1
            bdaCB56 = bdaCB56 + (bcCodes(loop_count) * bdaCB56_mult)
            ' The weight stays 1 for both the start code and the first data code, then rises by
            ' one per code. For 105, 12, 100, 19 the sum is 105 + 12 + 200 + 57 = 374, and 374 mod
            ' 103 = 65.
            If loop_count > 0 Then bdaCB56_mult = bdaCB56_mult + 1
        Next

        ' The result is 0-102, which always indexes a data pattern.
        AFP2DC_DrawBBC_Code128_GetCheckDigit = bdaCB56 Mod 103


    End Function
    '----------------------------------------------------------
    'https://www.devart.com/dotconnect/oracle/docs/Codabar.html#:~:text=CheckSum&text=If%20it%E2%80%99s%20different%20from%200,divides%20by%2016%20without%20remainder.&text=Note%3A%20For%20this%20property%20values,should%20be%20filled%20by%20zeros.
    '----------------------------------------------------------
    ''Optionally, Codabar uses a Mod 16 check digit (or no check digit). The sum of the character values is divided by 16; the remainder is subtracted from 16 to yield the value of the check digit character. If the resulting value is 16, it is converted to a value of 0. This checksum is calculated before the start and end characters are appended.
    Private Function AFP2DC_DrawBBC_Codabar_GetCheckDigit(ByVal bdaBCdata As String) As Integer
        '----------------------------------------
        'Calculate checksum for Codabar pattern
        Dim loopCount As Integer
        Dim bdaCB56 As Integer
        Dim bdaCB56_mult As Integer

        bdaCB56 = 0
        bdaCB56_mult = 1

        For loopCount = 1 To bdaBCdata.Length
            ' Digits count 0-9, - $ : / . + count 10-15 and the start/stop letters 16-19 (T N * E as
            ' A B C D mod 16); any other character adds nothing.
            bdaCB56 = bdaCB56 + Math.Max(0, VB.InStr("0123456789-$:/.+ABCDTN*E", VB.UCase(VB.Mid(bdaBCdata, loopCount, 1))) - 1) Mod 20
        Next

        '----------------------------------------
        bdaCB56 = bdaCB56 Mod 16
        ' Example: "123" sums to 6, and 16 - 6 = 10. A sum divisible by 16 gives 0.
        If bdaCB56 <> 0 Then bdaCB56 = 16 - bdaCB56

        '----------------------------------------
        'Return value
        AFP2DC_DrawBBC_Codabar_GetCheckDigit = bdaCB56

    End Function
    '----------------------------------------------------------
    '   https://www.seagullscientific.com/barcode-symbology/code-128/
    '----------------------------------------------------------
    Private Sub AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes(ByVal bdaBCdata As String, ByRef bcCodes() As Integer, ByRef bcCodesLength As Integer, ByVal allowModeA As Boolean)
        '------------------------------------------------
        'Convert string into array of numbers
        bcCodesLength = 0
        ' Each DoNextChars call adds at most two codes (a start, switch or shift code plus one
        ' value) and consumes at least one character. So 10001 slots cover input of up to 5000
        ' characters.
        ReDim bcCodes(0 To 10000)

        '----------------------------------------
        Dim strLen As Integer
        ' Code sets A and B hold ASCII 0-127 only: a character above has no code and is left out.
        bdaBCdata = New String(bdaBCdata.Where(Function(c) Asc(c) < 128).ToArray())
        strLen = bdaBCdata.Length

        '----------------------------------------
        'Setup intial global vars
        Dim currMode As String
        currMode = "" 'when empty go into default mode
        '----------------------------------------
        'currMode:
        '- "" = no mode yet
        '- "A" = Uppercase Alphanumberic symbols, numbers, Control chars
        '- "B" = Upper and lowercase Alphanumberic symbols, numbers
        '- "C" = numeric (00-99)

        'Loop through each character in string
        Dim current_pos As Integer
        current_pos = 1

        Do
            ' Do...Loop Until runs the body before testing, so bdaBCdata must hold at least one
            ' character. Each call consumes one or two characters.
            AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes_DoNextChars(currMode, bdaBCdata, current_pos, bcCodes, bcCodesLength, allowModeA)
        Loop Until current_pos > strLen

    End Sub
    '----------------------------------------------------------
    Private Function AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes_GetCodeFromAsciiValue(ByVal inpAsc As Integer, ByVal currMode As String) As Integer
        '------------------------------------------------
        'Given a ascii value and current mode, return a code
        Dim c_code As Integer
        c_code = -1

        '------------------------------------------------
        'if mode is A, the values are:
        '   32-95 = 0-63
        '   0-31 = 64-95
        If currMode = "A" Then
            If inpAsc >= 32 Then
                c_code = inpAsc - 32
            Else
                c_code = inpAsc + 64
            End If
        Else 'mode is B
            ' Any mode other than A is treated as B: ASCII 32-127 maps to 0-95, e.g. "a" (97)
            ' gives 65.
            c_code = inpAsc - 32
        End If

        '----------------------------------------
        AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes_GetCodeFromAsciiValue = c_code

    End Function
    '----------------------------------------------------------
    Private Sub AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes_DoNextChars(ByRef currMode As String, ByVal bdaBCdata As String, ByRef currPos As Integer, ByRef bcCodes() As Integer, ByRef bcCodesLength As Integer, ByVal allowModeA As Boolean)
        '------------------------------------------------
        'Given a current mode and one (or more?) characters
        '   add the codes for the next character to the bcCodes
        '
        Dim switch_code_next_char As String
        switch_code_next_char = ""

        '----------------------------------------
        '"C' has 2 digit numbers
        '----------------------------------------
        If currMode = "C" Then

            ' Blocks are tested in sequence, C then A then B then no-mode. A mode set by an
            ' earlier block is therefore seen again by later blocks in the same call. On the first
            ' call only the last block fires.
            If String_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) = True Then
                'all good
            Else

                ' A printable character leaves C for B (code 100). A control character leaves C
                ' for A (code 101) only when mode A is allowed; otherwise the mode stays C.
                If Asc(VB.Mid(bdaBCdata, currPos, 1)) >= 32 Then
                    bcCodes(bcCodesLength) = 100 'code 100 = switch to "B"
                    bcCodesLength = bcCodesLength + 1
                    currMode = "B"
                ElseIf allowModeA = True Then ' control codes
                    bcCodes(bcCodesLength) = 101
                    bcCodesLength = bcCodesLength + 1
                    currMode = "A"
                End If

            End If

        End If

        '----------------------------------------
        'See if next characters can start a bunch of numbers in "C"
        '----------------------------------------
        If currMode = "A" Then
            ' Two digits in a row latch C (code 99). A single digit is encoded in the current
            ' mode.
            If String_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) = True Then
                bcCodes(bcCodesLength) = 99
                bcCodesLength = bcCodesLength + 1
                currMode = "C"
            ElseIf Asc(VB.Mid(bdaBCdata, currPos, 1)) > 95 Then

                ' Two characters in 96-127 latch B with code 100. A lone one uses shift code 98,
                ' which changes the mode for the next character only.
                If String_AreBytesWithinRange(bdaBCdata, currPos, 2, 96, 127) = True Then
                    bcCodes(bcCodesLength) = 100 'code 100 = switch to "B"
                    bcCodesLength = bcCodesLength + 1
                    currMode = "B"
                Else
                    bcCodes(bcCodesLength) = 98
                    bcCodesLength = bcCodesLength + 1
                    ' A shift leaves currMode unchanged, so the following call is still in A.
                    switch_code_next_char = "B"
                End If
            End If
        End If

        '----------------------------------------
        'See if next characters can start a bunch of numbers in "C"
        '----------------------------------------
        If currMode = "B" Then
            If String_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) = True Then
                bcCodes(bcCodesLength) = 99
                bcCodesLength = bcCodesLength + 1
                currMode = "C"
            ElseIf Asc(VB.Mid(bdaBCdata, currPos, 1)) < 32 Then
                If allowModeA = True Then
                    ' The range 0-32 includes the space, so a control character followed by a
                    ' space also latches A.
                    If String_AreBytesWithinRange(bdaBCdata, currPos, 2, 0, 32) = True Then
                        bcCodes(bcCodesLength) = 101 'code 101 = switch to "A"
                        bcCodesLength = bcCodesLength + 1
                        currMode = "A"
                    Else
                        bcCodes(bcCodesLength) = 98 'code 98 = shift for one character
                        bcCodesLength = bcCodesLength + 1
                        switch_code_next_char = "A"
                    End If
                End If
            End If
        End If



        '----------------------------------------
        'If no currMode, start out with one
        If currMode = "" Then
            ' Start choice example: "123" starts in C (105) and encodes 12. The lone "3" then
            ' fails the two-digit test, switches to B (100) and encodes as 19. The full code list
            ' is 105, 12, 100, 19, check digit 65, 106.
            If String_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) = True Then
                bcCodes(bcCodesLength) = 105 'START with starting in C
                bcCodesLength = bcCodesLength + 1
                currMode = "C"
            Else

                If Asc(VB.Mid(bdaBCdata, currPos, 1)) >= 32 Then
                    bcCodes(bcCodesLength) = 104 'START with starting in B
                    bcCodesLength = bcCodesLength + 1
                    currMode = "B"
                Else
                    bcCodes(bcCodesLength) = 103 'START with starting in A
                    bcCodesLength = bcCodesLength + 1
                    currMode = "A"

                End If
            End If
        End If
        '------------------------------------------------
        'if want to switch to other mode for this one character
        If switch_code_next_char = "" Then switch_code_next_char = currMode


        Select Case switch_code_next_char
            Case "A"
                bcCodes(bcCodesLength) = AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes_GetCodeFromAsciiValue(Asc(VB.Mid(bdaBCdata, currPos, 1)), switch_code_next_char)
                bcCodesLength = bcCodesLength + 1
                currPos = currPos + 1
            Case "B"
                bcCodes(bcCodesLength) = AFP2DC_DrawBBC_Code128_ConvertAsciiToCodes_GetCodeFromAsciiValue(Asc(VB.Mid(bdaBCdata, currPos, 1)), switch_code_next_char)
                bcCodesLength = bcCodesLength + 1
                currPos = currPos + 1
            Case "C"
                ' Two ASCII digits give their numeric value, e.g. "07" gives 7.
                bcCodes(bcCodesLength) = Val(VB.Mid(bdaBCdata, currPos, 2))
                bcCodesLength = bcCodesLength + 1
                currPos = currPos + 2

        End Select

    End Sub
    '-------------------------------------------
    Private Function ArrayB_AreBytesWithinRange(ByRef byteArray() As Byte, ByVal byteArrayLen As Integer, ByVal startPos As Integer, ByVal numBytesToRead As Integer, ByVal valMin As Integer, ByVal valMax As Integer) As Boolean
        '----------------------------------------
        'Quick way to test if isText(Byte Array, starting point, numBytesToCheck, valMin, valMax)
        Dim ii As Integer

        For ii = startPos To (startPos + numBytesToRead - 1)
            ' Positions are zero-based here; reading past byteArrayLen - 1 returns False.
            If ii > (byteArrayLen - 1) Then Return False

            ' Both limits are inclusive.
            If (byteArray(ii) >= valMin) And (byteArray(ii) <= valMax) Then
                'ok
            Else
                Return False
            End If
        Next ii

        Return True

    End Function
    '----------------------------------------------------------
    ' Quick way to test if string(starting point, numBytesToCheck, valMin, valMax)
    Private Function String_AreBytesWithinRange(ByVal inpString As String, ByVal startPos As Integer, ByVal numBytesToRead As Integer, ByVal valMin As Integer, ByVal valMax As Integer) As Boolean
        '------------------------------------------------

        'Quick way to test if string(starting point, numBytesToCheck, valMin, valMax)
        Dim inpStringLen As Integer
        inpStringLen = inpString.Length

        Dim ii As Integer
        For ii = startPos To (startPos + numBytesToRead - 1)
            ' Positions are 1-based, as in Mid. A test running past the last character returns
            ' False, so a two-digit test on the final character always fails. A count of zero or
            ' less returns True.
            If ii > inpStringLen Then Return False

            If (Asc(VB.Mid(inpString, ii, 1)) >= valMin) And (Asc(VB.Mid(inpString, ii, 1)) <= valMax) Then
                'ok
            Else
                Return False
            End If
        Next ii

        Return True

    End Function
    '======================================================
    'BarCode Processing: Code93
    '======================================================
    Private Sub AFP2DC_DrawBBC_Code93(ByVal barcodeDC As Integer, ByVal bdaBCdata As String, ByVal bddWidth As Integer, ByVal bddHeight As Integer, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddColor As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer, ByVal showDebugMarks As Boolean)
        '------------------------------------------------
        'When this subroutine is entered:
        '       * barcode graphics context has already been established with proper size
        '       * barcode graphics context is already filled with background color
        '       * `bdaBCdata` contains one or more binary codepoints captured from
        '         StartDataBCorSF (x'D3'EB) through to End (x'D3'A9-ED), inclusive
        '       * data needed to draw this barcode has been copied into locals defined in this
        '         routine from StartDataBCorSF.  the more important data is noted below.
        '----------------------------------------
        '   Alternative names:
        '     shortname = "C93"
        '     ascii encoding with bar and space starts and stops
        '     check digits C and K
        '----------------------------------------
        Dim bdal_module_height As Double
        Dim bdal_width_char As Double
        Dim bdal_width_wnc As Double
        Dim bail_text As String


        '----------------------------------------
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.3

        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 1 / bddDPIx * 6

        '----------------------------------------
        'height of the bars in pixels
        bdal_module_height = CInt(bddElementHeight_Inches * bddElementHeightMult * bddDPIy)
        'narrow char has width of 1 module width
        bdal_width_char = CInt(bddModuleWidth_Inches * bddDPIx)
        bdal_width_wnc = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        '----------------------------------------
        'Variables need in drawBarcode
        Dim bail_pattern As String
        Dim bail_Char As Integer
        Dim bail_ShowText As Boolean

        '----------------------------------------
        'Variables needed for this sub
        Dim bail_pattern_massaged As String
        Dim bail_pos_bit As Integer

        Dim bail_patt_square_w_h As Integer

        Dim showCheckDigit As Boolean
        Dim bail_cd_byte As String
        Dim bail_cd_display As String

        Dim bail_cd_253 As Integer
        Dim bail_cd_253_byte As String

        Dim bail_cd_16 As Integer
        Dim bail_cd_B56 As Integer
        Dim bail_cd_B56_byte As String

        '----------------------------------------
        Dim bail_pattern_local(0 To 255) As String

        '========================================
        'Setup variables
        bail_pattern_local(32) = "111010010" ' " "
        bail_pattern_local(36) = "111001010" '$
        bail_pattern_local(37) = "110101110" '%
        bail_pattern_local(42) = "101011110" '*
        bail_pattern_local(43) = "101110110" '+
        bail_pattern_local(45) = "100101110" '-
        bail_pattern_local(46) = "111010100" '.
        bail_pattern_local(47) = "101101110" '/

        bail_pattern_local(48) = "100010100" '0
        bail_pattern_local(49) = "101001000" '1
        bail_pattern_local(50) = "101000100" '2
        bail_pattern_local(51) = "101000010" '3
        bail_pattern_local(52) = "100101000" '4
        bail_pattern_local(53) = "100100100" '5
        bail_pattern_local(54) = "100100010" '6
        bail_pattern_local(55) = "101010000" '7
        bail_pattern_local(56) = "100010010" '8
        bail_pattern_local(57) = "100001010" '9
        bail_pattern_local(65) = "110101000" 'A
        bail_pattern_local(66) = "110100100" 'B
        bail_pattern_local(67) = "110100010" 'C
        bail_pattern_local(68) = "110010100" 'D
        bail_pattern_local(69) = "110010010" 'E
        bail_pattern_local(70) = "110001010" 'F
        bail_pattern_local(71) = "101101000" 'G
        bail_pattern_local(72) = "101100100" 'H
        bail_pattern_local(73) = "101100010" 'I
        bail_pattern_local(74) = "100110100" 'J
        bail_pattern_local(75) = "100011010" 'K
        bail_pattern_local(76) = "101011000" 'L
        bail_pattern_local(77) = "101001100" 'M
        bail_pattern_local(78) = "101000110" 'N
        bail_pattern_local(79) = "100101100" 'O
        bail_pattern_local(80) = "100010110" 'P
        bail_pattern_local(81) = "110110100" 'Q
        bail_pattern_local(82) = "110110010" 'R
        bail_pattern_local(83) = "110101100" 'S
        bail_pattern_local(84) = "110100110" 'T
        bail_pattern_local(85) = "110010110" 'U
        bail_pattern_local(86) = "110011010" 'V
        bail_pattern_local(87) = "101101100" 'W
        bail_pattern_local(88) = "101100110" 'X
        bail_pattern_local(89) = "100110110" 'Y
        bail_pattern_local(90) = "100111010" 'Z


        '----------------------------------------
        Dim bdal_CheckDigit_C As String
        Dim bdal_CheckDigit_K As String
        Dim checkDigitCharC As Integer
        Dim checkDigitcharK As Integer

        Dim bdal_CheckDigit_C_code93 As String
        Dim bdal_CheckDigit_K_code93 As String

        'Get checkdigit for C
        bdal_CheckDigit_C_code93 = ""
        bdal_CheckDigit_C = ""
        ' Both check digits are computed against the base table. GetExtendedCodes below replaces
        ' punctuation entries, so these calls must stay before it. K also takes the C value, so C
        ' must come first.
        AFP2DC_DrawBBC_Code93_GetCheckDigit_C(bdaBCdata, bail_pattern_local, bdal_CheckDigit_C, checkDigitCharC, bdal_CheckDigit_C_code93)

        'Get checkdigit for K (append to the end)
        '   uses the C check value too
        bdal_CheckDigit_K_code93 = ""
        bdal_CheckDigit_K = ""
        AFP2DC_DrawBBC_Code93_GetCheckDigit_K(bdaBCdata, bail_pattern_local, checkDigitCharC, bdal_CheckDigit_K, checkDigitcharK, bdal_CheckDigit_K_code93)

        'Add extended characters to pattern dictionary
        AFP2DC_DrawBBC_Code93_GetExtendedCodes(bail_pattern_local, False)

        '----------------------------------------
        'Local vars
        Dim chr93 As String
        Dim char_code As Integer
        Dim ii As Integer
        Dim jj As Integer
        chr93 = ""
        char_code = 0
        ii = 0

        '----------------------------------------
        'Turn string being drawn into ascii codes
        For ii = 1 To bdaBCdata.Length

            'Convert the current character into an ASCII code
            char_code = Asc(VB.Mid(bdaBCdata, ii, 1))
            ' Codes above 127 have no table entry. They add an empty pattern and only a separator
            ' blank.
            chr93 = chr93 & bail_pattern_local(char_code) & " "

        Next ii

        '----------------------------------------
        chr93 = VB.Trim(chr93)


        'massage to have complete bar scan
        chr93 = chr93 & " " & bdal_CheckDigit_C_code93 & " " & bdal_CheckDigit_K_code93
        ' Start and stop both use the base pattern that entry 42 held before it was extended. The
        ' trailing "1" is a single-module termination bar after the stop character.
        chr93 = "101011110" & " " & chr93 & " " & "101011110" & " " & "1"

        Dim x_pointer_Xpos As Double
        Dim x_pointer_Ypos As Double
        x_pointer_Xpos = bddXpos
        x_pointer_Ypos = bddYpos

        '----------------------------------------------------------------------------
        'each 1 is a bar module, each 0 a space module; blanks only separate characters
        For jj = 1 To chr93.Length
            ' Blanks take no width in Code 93; they only mark character boundaries for the debug
            ' marks.
            If VB.Mid(chr93, jj, 1) = " " Then
                If showDebugMarks = True Then
                    modDC.hDC_DrawRect(barcodeDC, CInt(x_pointer_Xpos), CInt(x_pointer_Ypos) - 30, CInt(x_pointer_Xpos + 2) - 1, CInt(x_pointer_Ypos + bdal_module_height) + 30, VB.RGB(255, 0, 0), False)
                End If
            Else
                If VB.Mid(chr93, jj, 1) = "1" Then
                    modDC.hDC_DrawRect(barcodeDC, CInt(x_pointer_Xpos), CInt(x_pointer_Ypos), CInt(x_pointer_Xpos + bdal_width_char) - 1, CInt(x_pointer_Ypos + bdal_module_height), bddColor, False)
                End If
                ' Every digit, bar or space, advances one module. With n base characters plus
                ' start, C, K and stop, the width is 9 × (n + 4) + 1 modules. For example, n = 3
                ' gives 64 modules, which is 384 px at 6 px per module. An extended character
                ' takes 18 modules.
                x_pointer_Xpos = x_pointer_Xpos + bdal_width_char
            End If

        Next jj
        retWidth = CInt(x_pointer_Xpos - bddXpos)
        retHeight = CInt(bdal_module_height)

    End Sub

    '=================================================================
    'Special code for modifying C39 dictionary to be code93 extended
    '=================================================================
    '----------------------------------------------------------
    'Convert from C39 ascii character patterns to C93 extended character patterns
    '   builds the extended patterns from a shift character and a letter
    Private Sub AFP2DC_DrawBBC_Code93_GetExtendedCodes(ByRef charBars() As String, ByVal isCode39 As Boolean)
        '------------------------------------------------
        Dim c93_start_start As String
        Dim c93_start_next As String
        Dim c93_stop_start As String
        Dim c93_stop_next As String

        '----------------------------------------
        'Default to Code93 shift characters

        c93_start_start = "111011010"
        c93_start_next = "100100110"
        c93_stop_start = "111010110"
        c93_stop_next = "100110010"

        '----------------------------------------
        'Code39 uses its own shift characters
        If isCode39 = True Then
            ' The four shift patterns are copied out before the loops below overwrite entries
            ' 33-44 and 47. Moving this read after them would pick up extended sequences instead.
            c93_start_start = charBars(37) & " "
            c93_start_next = charBars(36) & " "
            c93_stop_start = charBars(47) & " "
            c93_stop_next = charBars(43) & " "
        End If


        '----------------------------------------
        charBars(0) = c93_start_start & charBars(85)

        ' Each extended entry is a shift pattern followed by a base letter pattern. Entries 65-90
        ' are never written here, so they always hold plain letters when they are read.
        Dim bail_extended_offset As Integer
        For bail_extended_offset = 0 To 25
            charBars(1 + bail_extended_offset) = c93_start_next & charBars(65 + bail_extended_offset)
        Next bail_extended_offset

        For bail_extended_offset = 0 To 4
            charBars(27 + bail_extended_offset) = c93_start_start & charBars(65 + bail_extended_offset)
        Next bail_extended_offset

        For bail_extended_offset = 0 To 11
            charBars(33 + bail_extended_offset) = c93_stop_start & charBars(65 + bail_extended_offset)
        Next bail_extended_offset

        charBars(47) = c93_stop_start & charBars(79)
        charBars(58) = c93_stop_start & charBars(90)

        For bail_extended_offset = 0 To 4
            charBars(59 + bail_extended_offset) = c93_start_start & charBars(65 + bail_extended_offset + 5)
        Next bail_extended_offset

        charBars(64) = c93_start_start & charBars(86)

        For bail_extended_offset = 0 To 4
            charBars(91 + bail_extended_offset) = c93_start_start & charBars(65 + bail_extended_offset + 5 + 5)
        Next bail_extended_offset

        charBars(96) = c93_start_start & charBars(87)

        'lowercase letters
        For bail_extended_offset = 0 To 25
            charBars(97 + bail_extended_offset) = c93_stop_next & charBars(65 + bail_extended_offset)
        Next bail_extended_offset

        For bail_extended_offset = 0 To 4
            charBars(123 + bail_extended_offset) = c93_start_start & charBars(65 + bail_extended_offset + 5 + 5 + 5)
        Next bail_extended_offset

    End Sub

End Class
