' Turns barcode data into drawable geometry for EAN-13, QR and Data Matrix symbols. The EAN-13
' routine appends a check digit and builds a string of 0/1 module patterns from three digit
' tables, chosen by the leading digit. It then turns each 1 into a filled rectangle at pixel
' coordinates. The QR helper converts a symbol's edge length in modules into a version number. The
' Data Matrix routine passes the data to the DataMatrix.net encoder to get a Boolean module grid,
' or only reports the pixel size when asked for a size test. The routines share no state; both
' drawing routines convert inches to pixels by multiplying by the given DPI and return width and
' height through ByRef parameters.
Partial Module modBarcodes

    ''' <summary>
    ''' Lays out an EAN-13 symbol as bars starting at (bddXpos, bddYpos), with nothing painted here.
    ''' The input is expected to be the 12 data digits; the check digit is appended, so 13
    ''' characters are encoded. Each module is one cell of bdaBC_CellWidth pixels. The layout is 3
    ''' guard + 42 left + 5 centre + 42 right + 3 guard = 95 modules, so at 300 DPI and 4 px per
    ''' module the returned width is 380 px.
    ''' </summary>
    Public Sub BarCode_EAN13_GetRects(ByVal bdaBCdata As String, ByVal bddDPIx As Integer, ByVal bddDPIy As Integer, ByVal bddModuleWidth_Inches As Double, ByVal bddElementHeight_Inches As Double, ByVal bddElementHeightMult As Double, ByVal bddWideToNarrowRatio As Double, _
                                      ByVal bddModifier As Integer, ByVal bddXpos As Integer, ByVal bddYpos As Integer, ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, ByRef retRectangles As List(Of RectangleF))

        Dim i As Integer
        Dim CellX As Double
        Dim CellY As Double
        Dim bdaBC_CellWidth As Double
        Dim bdaBC_CellHeight As Double
        Dim bdaBC_CellSmallWidth As Double
        Dim OUTstr As String

        ' A new list replaces whatever the caller passed in, so rectangles never accumulate across
        ' calls.
        retRectangles = New List(Of RectangleF)

        ' 65535, and 255 for the module width, act as "not set" markers. They are swapped for
        ' defaults before any pixel sizes are derived, and the height marker also resets the
        ' multiplier.
        If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
        If bddElementHeight_Inches = 65535 Then bddElementHeightMult = 1 : bddElementHeight_Inches = 0.7
        If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013
        ' Inches times DPI, rounded to whole pixels by CInt, which rounds .5 to even. Example: 0.7
        ' in at 300 DPI gives a 210 px bar height, and 0.013 in at 300 DPI gives 3.9, rounded to 4
        ' px per module. A module under half a pixel rounds to 0, so every bar would get zero
        ' width.
        bdaBC_CellHeight = CInt(bddElementHeight_Inches * bddDPIy)
        bdaBC_CellWidth = CInt(bddModuleWidth_Inches * bddDPIx)
        bdaBC_CellSmallWidth = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        ' The tables are indexed by a digit's character code, so only indices 48 to 57 are filled.
        ' Any other character looks up Nothing, which concatenates as an empty pattern. Every
        ' pattern is 7 modules; table C is the bit-for-bit inverse of table A, and table B is
        ' table C reversed.
        Dim lTable_A As String()
        ReDim lTable_A(255)
        lTable_A(Asc("0")) = "0001101"
        lTable_A(Asc("1")) = "0011001"
        lTable_A(Asc("2")) = "0010011"
        lTable_A(Asc("3")) = "0111101"
        lTable_A(Asc("4")) = "0100011"
        lTable_A(Asc("5")) = "0110001"
        lTable_A(Asc("6")) = "0101111"
        lTable_A(Asc("7")) = "0111011"
        lTable_A(Asc("8")) = "0110111"
        lTable_A(Asc("9")) = "0001011"

        Dim lTable_B As String()
        ReDim lTable_B(255)
        lTable_B(Asc("0")) = "0100111"
        lTable_B(Asc("1")) = "0110011"
        lTable_B(Asc("2")) = "0011011"
        lTable_B(Asc("3")) = "0100001"
        lTable_B(Asc("4")) = "0011101"
        lTable_B(Asc("5")) = "0111001"
        lTable_B(Asc("6")) = "0000101"
        lTable_B(Asc("7")) = "0010001"
        lTable_B(Asc("8")) = "0001001"
        lTable_B(Asc("9")) = "0010111"

        Dim lTable_C As String()
        ReDim lTable_C(255)
        lTable_C(Asc("0")) = "1110010"
        lTable_C(Asc("1")) = "1100110"
        lTable_C(Asc("2")) = "1101100"
        lTable_C(Asc("3")) = "1000010"
        lTable_C(Asc("4")) = "1011100"
        lTable_C(Asc("5")) = "1001110"
        lTable_C(Asc("6")) = "1010000"
        lTable_C(Asc("7")) = "1000100"
        lTable_C(Asc("8")) = "1001000"
        lTable_C(Asc("9")) = "1110100"


        Dim bitVal As Integer
        Dim bdaBC_Check As Integer
        bitVal = 0
        ' The check digit from BarCode_EAN13_CalculateCheckDigit is appended as decimal text,
        ' making it the last character the right-half loop encodes.
        bdaBC_Check = BarCode_EAN13_CalculateCheckDigit(bdaBCdata)
        bdaBCdata = bdaBCdata & bdaBC_Check
        OUTstr = ""
        Dim CellValue As Integer

        ' The leading digit is not drawn as bars; it only chooses which of digits 2 to 7 use table
        ' A and which use table B. Digit 2 uses table A in every case. For example, a leading 5
        ' gives the sequence A B B A A B. A leading character outside 0 to 9 matches no case, so
        ' the whole left half is omitted.
        Select Case Mid(bdaBCdata, 1, 1)
            Case "0"
                ' A leading 0 sends all six left-half digits through table A.
                For i = 2 To 7
                    CellValue = Asc(Mid(bdaBCdata, i, 1))
                    OUTstr = OUTstr & lTable_A(CellValue) & " "
                Next
            Case "1"
                CellValue = Asc(Mid(bdaBCdata, 2, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 3, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 4, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 5, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 6, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 7, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "
            Case "2"
                CellValue = Asc(Mid(bdaBCdata, 2, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 3, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 4, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 5, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 6, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 7, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "
            Case "3"
                CellValue = Asc(Mid(bdaBCdata, 2, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 3, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 4, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 5, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 6, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 7, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "
            Case "4"
                CellValue = Asc(Mid(bdaBCdata, 2, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 3, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 4, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 5, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 6, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 7, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "
            Case "5"
                CellValue = Asc(Mid(bdaBCdata, 2, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 3, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 4, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 5, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 6, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 7, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "
            Case "6"
                CellValue = Asc(Mid(bdaBCdata, 2, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 3, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 4, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 5, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 6, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 7, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "
            Case "7"
                CellValue = Asc(Mid(bdaBCdata, 2, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 3, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 4, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 5, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 6, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 7, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "
            Case "8"
                CellValue = Asc(Mid(bdaBCdata, 2, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 3, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 4, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 5, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 6, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 7, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "
            Case "9"
                CellValue = Asc(Mid(bdaBCdata, 2, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 3, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 4, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 5, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 6, 1))
                OUTstr = OUTstr & lTable_B(CellValue) & " "

                CellValue = Asc(Mid(bdaBCdata, 7, 1))
                OUTstr = OUTstr & lTable_A(CellValue) & " "
        End Select
        ' Five-module centre guard between the left and right halves.
        OUTstr = OUTstr & "01010 "

        Dim lenInput As Integer
        lenInput = bdaBCdata.Length
        ' Digits 8 to the end, normally 8 to 13 with the check digit last, all use table C. Extra
        ' input digits lengthen the right half instead of being rejected.
        For i = 8 To lenInput
            CellValue = Asc(Mid(bdaBCdata, i, 1))
            OUTstr = OUTstr & lTable_C(CellValue) & " "
        Next
        ' Trim drops the trailing separator before the three-module edge guards are added on both
        ' sides.
        OUTstr = Trim(OUTstr)
        OUTstr = "101 " & OUTstr & " 101"

        Dim bTmp As String
        ' X advances per module while Y stays fixed, since every bar spans the full height from
        ' the top edge.
        CellX = bddXpos : CellY = bddYpos
        Dim lenOUT As Integer
        lenOUT = OUTstr.Length


        ' Walks the pattern one character at a time. Spaces are separators and take no width, 0
        ' advances one module without drawing, and 1 adds a one-module-wide rectangle of full
        ' height. Adjacent 1s produce separate touching rectangles, not one merged bar, so a
        ' three-module bar becomes three rectangles.
        For i = 1 To lenOUT
            bTmp = Mid(OUTstr, i, 1)
            Select Case bTmp
                Case " "
                    'skip
                Case "0"
                    ' skip
                    CellX = CellX + bdaBC_CellWidth
                Case "1"
                    'add rect
                    retRectangles.Add(New RectangleF(CellX, CellY, bdaBC_CellWidth, bdaBC_CellHeight))
                    'incrment
                    CellX = CellX + bdaBC_CellWidth
            End Select
        Next

        ' Width is the distance moved from the start X, which is the module count times the cell
        ' width. Height is the single bar height, since all bars are equal.
        retWidthOfBC = CInt(CellX - bddXpos)
        retHeightOfBC = CInt(bdaBC_CellHeight)
    End Sub

    ''' <summary>
    ''' Converts a QR symbol's edge length in modules to the smallest version whose size, 17 + 4 ×
    ''' version, is at least that length. Version 1 is 21 modules and each step adds 4, up to
    ''' version 40 at 177. Sizes between steps round up, so 30 gives version 4 (33 modules). Zero,
    ''' negative values and values above 177 match no case and return 0.
    ''' </summary>
    Public Function Barcode_QRcode_GetVersionFromSize(ByVal inpSize As Integer) As Byte
        Dim RetVal As Byte = 0
        Select Case inpSize
            Case 1 To 21
                RetVal = 1
            Case 22 To 25
                RetVal = 2
            Case 26 To 29
                RetVal = 3
            Case 30 To 33
                RetVal = 4
            Case 34 To 37
                RetVal = 5
            Case 38 To 41
                RetVal = 6
            Case 42 To 45
                RetVal = 7
            Case 46 To 49
                RetVal = 8
            Case 50 To 53
                RetVal = 9
            Case 54 To 57
                RetVal = 10
            Case 58 To 61
                RetVal = 11
            Case 62 To 65
                RetVal = 12
            Case 66 To 69
                RetVal = 13
            Case 70 To 73
                RetVal = 14
            Case 74 To 77
                RetVal = 15
            Case 78 To 81
                RetVal = 16
            Case 82 To 85
                RetVal = 17
            Case 86 To 89
                RetVal = 18
            Case 90 To 93
                RetVal = 19
            Case 94 To 97
                RetVal = 20
            Case 98 To 101
                RetVal = 21
            Case 102 To 105
                RetVal = 22
            Case 106 To 109
                RetVal = 23
            Case 110 To 113
                RetVal = 24
            Case 114 To 117
                RetVal = 25
            Case 118 To 121
                RetVal = 26
            Case 122 To 125
                RetVal = 27
            Case 126 To 129
                RetVal = 28
            Case 130 To 133
                RetVal = 29
            Case 134 To 137
                RetVal = 30
            Case 138 To 141
                RetVal = 31
            Case 142 To 145
                RetVal = 32
            Case 146 To 149
                RetVal = 33
            Case 150 To 153
                RetVal = 34
            Case 154 To 157
                RetVal = 35
            Case 158 To 161
                RetVal = 36
            Case 162 To 165
                RetVal = 37
            Case 166 To 169
                RetVal = 38
            Case 170 To 173
                RetVal = 39
            Case 174 To 177
                RetVal = 40
        End Select
        Return RetVal
    End Function

    ''' <summary>
    ''' Encodes bdaBCdata as a Data Matrix grid through DataMatrix.net and reports its size in
    ''' pixels. dmtxSymbolSize gives columns as Width and rows as Height. With doSizeTestOnly set,
    ''' nothing is encoded and only the size is computed. The result is False only when the encoder
    ''' throws, and the size outputs are then left unchanged.
    ''' </summary>
    Public Function BarCode_DataMatrix_GetBits_DLL(bdaBCdata As String, _
                                              bddDPIx As Integer, bddDPIy As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, _
                                              bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, _
                                              ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, ByRef retBits As Boolean(,), _
                                              ByVal dmtxSymbolSize As Size, Optional ByVal dmtxNumRegions As Integer = 1, Optional ByVal doSizeTestOnly As Boolean = False) As Boolean
        Dim outVal As Boolean

        ' 255 marks the module width as not set; it falls back to 0.03 in.
        If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.03
        Dim dmtxEncOpts As New DataMatrix.net.DmtxImageEncoderOptions

        ' Module size in whole pixels, rounded up: CInt rounds to nearest, and one pixel is added
        ' if that landed below the exact product. Example: 0.03 in at 203 DPI is 6.09, which CInt
        ' makes 6, so the module becomes 7 px.
        dmtxEncOpts.ModuleSize = CInt(bddModuleWidth_Inches * bddDPIx)
        If dmtxEncOpts.ModuleSize < bddModuleWidth_Inches * bddDPIx Then dmtxEncOpts.ModuleSize += 1

        If doSizeTestOnly = True Then
            ' The size test uses (Width + 1) modules across and (Height + 1) down, the same
            ' formula as the encoding branch, so both branches report the same size for a given
            ' request. Example: 7 px modules and a 24 × 24 symbol give 175 × 175 px.
            retWidthOfBC = dmtxEncOpts.ModuleSize * 1 * (dmtxSymbolSize.Width + 1)
            retHeightOfBC = dmtxEncOpts.ModuleSize * 1 * (dmtxSymbolSize.Height + 1)
            outVal = True
        Else

            dmtxEncOpts.MarginSize = 0

            ' Starts with automatic square sizing and switches to a fixed symbol only when Width
            ' and Height exactly match one of the listed pairs. The library names put rows first,
            ' so Width 26 by Height 12 selects 12x26. Any other pair, including 0 × 0, keeps
            ' automatic square sizing.
            dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbolSquareAuto
            If dmtxSymbolSize.Width = 104 And dmtxSymbolSize.Height = 104 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol104x104
            If dmtxSymbolSize.Width = 10 And dmtxSymbolSize.Height = 10 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol10x10
            If dmtxSymbolSize.Width = 120 And dmtxSymbolSize.Height = 120 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol120x120
            If dmtxSymbolSize.Width = 12 And dmtxSymbolSize.Height = 12 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol12x12
            If dmtxSymbolSize.Width = 26 And dmtxSymbolSize.Height = 12 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol12x26
            If dmtxSymbolSize.Width = 36 And dmtxSymbolSize.Height = 12 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol12x36
            If dmtxSymbolSize.Width = 132 And dmtxSymbolSize.Height = 132 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol132x132
            If dmtxSymbolSize.Width = 144 And dmtxSymbolSize.Height = 144 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol144x144
            If dmtxSymbolSize.Width = 14 And dmtxSymbolSize.Height = 14 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol14x14
            If dmtxSymbolSize.Width = 16 And dmtxSymbolSize.Height = 16 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol16x16
            If dmtxSymbolSize.Width = 36 And dmtxSymbolSize.Height = 16 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol16x36
            If dmtxSymbolSize.Width = 48 And dmtxSymbolSize.Height = 16 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol16x48
            If dmtxSymbolSize.Width = 18 And dmtxSymbolSize.Height = 18 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol18x18
            If dmtxSymbolSize.Width = 20 And dmtxSymbolSize.Height = 20 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol20x20
            If dmtxSymbolSize.Width = 22 And dmtxSymbolSize.Height = 22 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol22x22
            If dmtxSymbolSize.Width = 24 And dmtxSymbolSize.Height = 24 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol24x24
            If dmtxSymbolSize.Width = 26 And dmtxSymbolSize.Height = 26 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol26x26
            If dmtxSymbolSize.Width = 32 And dmtxSymbolSize.Height = 32 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol32x32
            If dmtxSymbolSize.Width = 36 And dmtxSymbolSize.Height = 36 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol36x36
            If dmtxSymbolSize.Width = 40 And dmtxSymbolSize.Height = 40 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol40x40
            If dmtxSymbolSize.Width = 44 And dmtxSymbolSize.Height = 44 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol44x44
            If dmtxSymbolSize.Width = 48 And dmtxSymbolSize.Height = 48 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol48x48
            If dmtxSymbolSize.Width = 52 And dmtxSymbolSize.Height = 52 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol52x52
            If dmtxSymbolSize.Width = 64 And dmtxSymbolSize.Height = 64 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol64x64
            If dmtxSymbolSize.Width = 72 And dmtxSymbolSize.Height = 72 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol72x72
            If dmtxSymbolSize.Width = 80 And dmtxSymbolSize.Height = 80 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol80x80
            If dmtxSymbolSize.Width = 88 And dmtxSymbolSize.Height = 88 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol88x88
            If dmtxSymbolSize.Width = 18 And dmtxSymbolSize.Height = 8 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol8x18
            If dmtxSymbolSize.Width = 32 And dmtxSymbolSize.Height = 8 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol8x32
            If dmtxSymbolSize.Width = 96 And dmtxSymbolSize.Height = 96 Then dmtxEncOpts.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol96x96

            Dim dmtxEncoder As New DataMatrix.net.DmtxImageEncoder

            Dim retBool As Boolean = True
            ' retBits is reset to a 1 × 1 array first, so a failed encode leaves the caller with
            ' that array rather than its earlier grid.
            ReDim retBits(0, 0)
            Try
                ' Any exception from the encoder ends the call with False, before the size outputs
                ' are written.
                retBits = dmtxEncoder.EncodeRawData(bdaBCdata, dmtxEncOpts)
            Catch ex As Exception
                Return False
            End Try

            ' Pixel size comes from the requested dmtxSymbolSize, not from the bounds of retBits,
            ' and adds one module in each direction as the size-test branch does. With a 0 × 0
            ' request under automatic sizing, each dimension comes out as a single module.
            retWidthOfBC = dmtxEncOpts.ModuleSize * dmtxSymbolSize.Width + dmtxEncOpts.ModuleSize
            retHeightOfBC = dmtxEncOpts.ModuleSize * dmtxSymbolSize.Height + dmtxEncOpts.ModuleSize

            dmtxEncOpts = Nothing
            dmtxEncoder = Nothing

            outVal = retBool
        End If

        Return outVal

    End Function

End Module
