' Collects GDI constants and byte sizes of Windows structures, a fixed table for device-context
' handle records, and helper routines for colors, bits and arrays. The helpers convert colors
' (YCbCr to RGB, packing into 15-bit form, resolving system color codes) and build zero-filled
' byte buffers sized for BITMAPINFO, LOGPALETTE and LOGFONT so they can be passed to API calls as
' byte arrays. Bit routines copy bits between byte arrays and realign packed 1-bit image rows to
' byte boundaries. The GetUBound helpers return -1 for unallocated arrays, which the copy and
' realign routines rely on. DIB_TwoPowers is filled once, lazily, by DIB_InitConstants.
Option Strict Off
Option Explicit On

Partial Module modDC

    'This new version generates a data structure holding all the handles, so the programs DEL function can erase all of them
    'when the file is closed
    Private Const hDC_MaxHandles As Integer = 250
    ''' <summary>
    ''' Because a VB array declaration gives the upper bound, not the count, this table has 251
    ''' slots, indices 0 through 250.
    ''' </summary>
    Private hDC_LoadedHandles(hDC_MaxHandles) As hDC_Handles

    Public Structure hDC_Handles
        Dim hdc As Integer
        Dim oldBMP As Integer
        Dim currBMP As Integer
        Dim currPtr As Integer
        Dim currBPP As Integer
        Dim oldFon As Integer
        Dim currFON As Integer
        Dim oldPal As Integer
        Dim currPAL As Integer
    End Structure


    'BitBlt Raster Operation codes
    Private Const SRCCOPY = &HCC0020 'dest = source
    Private Const SRCPAINT = &HEE0086 'dest = source OR dest
    Private Const SRCAND = &H8800C6 'dest = source AND dest
    Private Const SRCINVERT = &H660046 'dest = source XOR dest
    Private Const SRCERASE = &H440328 'dest = source AND (NOT dest)
    Private Const NOTSRCCOPY = &H330008 'dest = (NOT source)
    Private Const NOTSRCERASE = &H1100A6 'dest = (NOT src) AND (NOT dest) (or dest = NOT (src OR dest) )
    Private Const MERGECOPY = &HC000CA 'dest = (source AND pattern)
    Private Const MERGEPAINT = &HBB0226 'dest = (NOT source) OR dest
    Private Const PATCOPY = &HF00021 'dest = pattern
    Private Const PATPAINT = &HFB0A09 'dest = DPSnoo (or pattern OR (source OR An0))
    Private Const PATINVERT = &H5A0049 'dest = pattern XOR dest
    Private Const DSTINVERT = &H550009 'dest = (NOT dest) (this seems not to work as advertised by MSDN at win9x/ME)
    Private Const BLACKNESS = &H42 'dest = BLACK
    Private Const WHITENESS = &HFF0062 'dest = WHITE

    ' The gdi32, user32, kernel32 and msimg32 functions called here come from the stand-in in
    ' stubs/WinAPI.vb. The ByRef Byte and Int32 parameters take one element of an array, so the
    ' function gets the buffer from that element on. cbCopy, and any size a function writes, must
    ' fit in the bytes from that element to the end of the array.

    '------------------------ CONSTANTS -----------------------
    Private Const POLYFILLMODE_ALTERNATE = 1
    Private Const POLYFILLMODE_WINDING = 2
    Private Const POLYFILLMODE_LAST = 2

    'Sizes in bytes of various User Defined Types:
    Private Const RECT_UDTsize As Int32 = 16
    Private Const POINTAPI_UDTsize As Int32 = 8
    Private Const BI_RGB As Int32 = 0
    Private Const BI_RLE8 As Int32 = 1
    Private Const BI_RLE4 As Int32 = 2
    Private Const BI_bitfields As Int32 = 3
    Private Const BITMAPINFOHEADER_UDTsize As Int32 = 40
    Private Const RGBQUAD_UDTsize As Int32 = 4
    ''' <summary>
    ''' 40 header bytes plus 256 four-byte color entries gives 1064 bytes, the largest buffer
    ''' UDT_InitBITMAPINFO_WithColorTable makes for an 8-bit table.
    ''' </summary>
    Private Const BITMAPINFO_UDTsize As Int32 = (BITMAPINFOHEADER_UDTsize + (RGBQUAD_UDTsize * 256))

    'DeviceCapabilities constants:
    Private Const CCHDEVICENAME As Int32 = 32
    Private Const CCHFORMNAME As Int32 = 32
    Private Const DEVMODE_UDTsize As Int32 = 126

    'GetDeviceCaps indexes
    Private Const DRIVERVERSION As Int32 = 0
    Private Const TECHNOLOGY As Int32 = 2
    Private Const HORZSIZE As Int32 = 4
    Private Const VERTSIZE As Int32 = 6
    Private Const HORZRES As Int32 = 8
    Private Const VERTRES As Int32 = 10
    Private Const BITSPIXEL As Int32 = 12
    Private Const PLANES As Int32 = 14
    Private Const NUMBRUSHES As Int32 = 16
    Private Const NUMPENS As Int32 = 18
    Private Const NUMMARKERS As Int32 = 20
    Private Const NUMFONTS As Int32 = 22
    Private Const numColors As Int32 = 24
    Private Const PDEVICESIZE As Int32 = 26
    Private Const CURVECAPS As Int32 = 28
    Private Const LINECAPS As Int32 = 30
    Private Const POLYGONALCAPS As Int32 = 32
    Private Const TEXTCAPS As Int32 = 34
    Private Const CLIPCAPS As Int32 = 36
    Private Const RASTERCAPS As Int32 = 38
    Private Const ASPECTX As Int32 = 40
    Private Const ASPECTY As Int32 = 42
    Private Const ASPECTXY As Int32 = 44
    Private Const LOGPIXELSX As Int32 = 88
    Private Const LOGPIXELSY As Int32 = 90
    Private Const SIZEPALETTE As Int32 = 104
    Private Const NUMRESERVED As Int32 = 106
    Private Const COLORRES As Int32 = 108

    'Device Context Types
    Private Const OBJ_PEN As Int32 = 1
    Private Const OBJ_BRUSH As Int32 = 2
    Private Const OBJ_DC As Int32 = 3
    Private Const OBJ_METADC As Int32 = 4
    Private Const OBJ_PAL As Int32 = 5
    Private Const OBJ_FONT As Int32 = 6
    Private Const OBJ_BITMAP As Int32 = 7

    'Background affects
    Private Const TRANSPARENT As Int32 = 1
    Private Const BM_TRANSPARENT As Int32 = 1
    Private Const BM_OPAQUE As Int32 = 2
    Private Const BM_BKMODE_LAST As Int32 = 2

    'hatch styles
    Private Const HS_HORIZONTAL As Int32 = 0       '  /* ----- */
    Private Const HS_VERTICAL As Int32 = 1       '  /* ||||| */
    Private Const HS_FDIAGONAL As Int32 = 2       '  /* \\\\\ */
    Private Const HS_BDIAGONAL As Int32 = 3       '  /* ///// */
    Private Const HS_CROSS As Int32 = 4       '  /* +++++ */
    Private Const HS_DIAGCROSS As Int32 = 5       '  /* xxxxx */
    Private Const HS_FDIAGONAL1 As Int32 = 6
    Private Const HS_BDIAGONAL1 As Int32 = 7
    Private Const HS_SOLID As Int32 = 8
    Private Const HS_DENSE1 As Int32 = 9
    Private Const HS_DENSE2 As Int32 = 10
    Private Const HS_DENSE3 As Int32 = 11
    Private Const HS_DENSE4 As Int32 = 12
    Private Const HS_DENSE5 As Int32 = 13
    Private Const HS_DENSE6 As Int32 = 14
    Private Const HS_DENSE7 As Int32 = 15
    Private Const HS_DENSE8 As Int32 = 16
    Private Const HS_NOSHADE As Int32 = 17
    Private Const HS_HALFTONE As Int32 = 18
    Private Const HS_SOLIDCLR As Int32 = 19
    Private Const HS_DITHEREDCLR As Int32 = 20
    Private Const HS_SOLIDTEXTCLR As Int32 = 21
    Private Const HS_DITHEREDTEXTCLR As Int32 = 22
    Private Const HS_SOLIDBKCLR As Int32 = 23
    Private Const HS_DITHEREDBKCLR As Int32 = 24
    Private Const HS_API_MAX As Int32 = 25


    'pen constants
    Private Const PS_SOLID As Int32 = 0
    Private Const PS_DASH As Int32 = 1       '/* -------  */
    Private Const PS_DOT As Int32 = 2       '/* .......  */
    Private Const PS_DASHDOT As Int32 = 3       '/* _._._._ */
    Private Const PS_DASHDOTDOT As Int32 = 4       '/* _.._.._ */
    Private Const PS_NULL As Int32 = 5
    Private Const PS_INSIDEFRAME As Int32 = 6
    Private Const PS_USERSTYLE As Int32 = 7
    Private Const PS_ALTERNATE As Int32 = 8
    Private Const PS_STYLE_MASK As Int32 = &HF

    Private Const PS_ENDCAP_ROUND As Int32 = &H0
    Private Const PS_ENDCAP_SQUARE As Int32 = &H100
    Private Const PS_ENDCAP_FLAT As Int32 = &H200
    Private Const PS_ENDCAP_MASK As Int32 = &HF00

    Private Const PS_JOIN_ROUND As Int32 = &H0
    Private Const PS_JOIN_BEVEL As Int32 = &H1000
    Private Const PS_JOIN_MITER As Int32 = &H2000
    Private Const PS_JOIN_MASK As Int32 = &HFFFFF000

    'font constants
    Private Const FW_DONTCARE As Int32 = 0
    Private Const FW_THIN As Int32 = 100
    Private Const FW_NORMAL As Int32 = 400
    Private Const FW_BOLD As Int32 = 700
    Private Const OUT_DEFAULT_PRECIS As Int32 = 0
    Private Const CLIP_DEFAULT_PRECIS As Int32 = 0
    Private Const DEFAULT_QUALITY As Int32 = 0
    Private Const DEFAULT_PITCH As Int32 = 0
    Private Const SIZE_UDTsize As Int32 = 8

    'StretchBlt Modes:
    Private Const BLACKONWHITE As Int32 = 1
    Private Const WHITEONBLACK As Int32 = 2
    Private Const COLORONCOLOR As Int32 = 3
    Private Const HALFTONE As Int32 = 4

    'CreateDIBColors = Clr
    Private Const DIB_RGB_COLORS As Int32 = 0     'The color table should consist of literal red, green, blue values.
    Private Const DIB_PAL_COLORS As Int32 = 1     'The color table should consist of an array of 16-bit indexes into the currently realized logical palette

    Private Const LOGFONT_UDTsize As Int32 = 60

    Private Const PALETTEENTRY_UDTsize As Int32 = 4
    ''' <summary>
    ''' Covers only the two 16-bit header fields, version and entry count; the palette entries
    ''' follow it in the buffer.
    ''' </summary>
    Private Const LOGPALETTE_UDTsize As Int32 = 4
    '------------------------ /CONSTANTS -----------------------

    '------------------------ GLOBAL VARIABLES -----------------------
    Private DIB_TwoPowers(0) As Double
    Private DIB_InitComplete As Boolean

    'Try to speed up blits when we come across simple white/black run pairs, since they are pretty common
    Private hdcDraw_PrevBuffer As String
    Private hdcDraw_PrevPrevRunPos(0) As Int32
    Private hdcDraw_PrevPrevRunCount As Int32
    Private hdcDraw_PrevCurrRunPos(0) As Int32
    Private hdcDraw_PrevCurrRunCount As Int32
    Private hdcDraw_PrevBlackRun As Boolean
    Private hdcDraw_PrevLineHitH As Boolean
    Private hdcDraw_PrevLineHitHnum As Int32
    Private hdcDraw_PrevImgX As Int32
    Private hdcDraw_PrevImgY As Int32
    Private hdcDraw_PrevCrX As Int32
    Private hdcDraw_PrevCrY As Int32
    Private hdcDraw_Prev1Dmode As Boolean
    Private hdcDraw_PrevDC As Int32

    '------------------------ /GLOBAL VARIABLES -----------------------

    Public Function Color_YCbCr_2_RGB(ByVal yValue As Double, ByVal CbValue As Double, ByVal CrValue As Double, ByRef rgbRed As Int32, ByRef rgbGreen As Int32, ByRef rgbBlue As Int32) As Int32
        ' Standard full-range YCbCr to RGB, with chroma centred on 128. Example: Y=128, Cb=128,
        ' Cr=255 gives red 128+1.402*127 = 306, green 128-0.71414*127 = 37 after rounding, blue
        ' 128.
        rgbRed = CInt(yValue + 1.402 * (CrValue - 128))
        rgbGreen = CInt(yValue - 0.34414 * (CbValue - 128) - 0.71414 * (CrValue - 128))
        rgbBlue = CInt(yValue + 1.772 * (CbValue - 128))
        ' Each channel is clamped into 0..255 before packing, so the red of 306 in the example
        ' becomes 255.
        If rgbRed > 255 Then
            rgbRed = 255
        End If
        If rgbRed < 0 Then
            rgbRed = 0
        End If
        If rgbGreen > 255 Then
            rgbGreen = 255
        End If
        If rgbGreen < 0 Then
            rgbGreen = 0
        End If
        If rgbBlue > 255 Then
            rgbBlue = 255
        End If
        If rgbBlue < 0 Then
            rgbBlue = 0
        End If
        ' RGB packs red in the low byte, then green, then blue, so the example returns 255 +
        ' 37*256 + 128*65536. The same values also come back through the ByRef channel arguments.
        Color_YCbCr_2_RGB = RGB(rgbRed, rgbGreen, rgbBlue)
    End Function

    ''' <summary>
    ''' Orders two values in place so that valLOW &lt;= valHIGH afterwards; equal or already ordered
    ''' values are left untouched. Example: 9 and 4 come back as 4 and 9.
    ''' </summary>
    Private Sub hDC_SetLowHigh_Long(ByRef valLOW As Int32, ByRef valHIGH As Int32)
        If valLOW <= valHIGH Then
            Exit Sub
        Else
            Dim tmpVal As Int32 = valHIGH
            valHIGH = valLOW
            valLOW = tmpVal
        End If
    End Sub

    Private Sub UDT_InitBITMAPINFOHEADER(ByRef udtBytes() As Byte)
        ReDim udtBytes(BITMAPINFOHEADER_UDTsize - 1)
        ' 40 written to byte 0 is the low byte of the header's little-endian 32-bit size field;
        ' every other field stays 0.
        udtBytes(0) = BITMAPINFOHEADER_UDTsize
    End Sub

    Public Sub UDT_InitLOGFONT(ByRef udtBytes() As Byte)
        ' All 60 bytes are zero; callers set the fields they need afterwards.
        ReDim udtBytes(LOGFONT_UDTsize - 1)
    End Sub

    Public Sub UDT_InitLOGPALETTE(ByRef udtBytes() As Byte, ByVal palNumEntries As Int16)
        ' Buffer is the 4-byte header plus 4 bytes per entry, e.g. 16 entries give 68 bytes.
        ' palNumEntries is widened to Int32 in the product, so it cannot overflow.
        ReDim udtBytes(LOGPALETTE_UDTsize + palNumEntries * PALETTEENTRY_UDTsize - 1)
        ' Writes the entry count into bytes 2 and 3; the version in bytes 0 and 1 stays 0.
        CopyMemory_FromINT16toBYTE(udtBytes(2), palNumEntries, 2)
    End Sub

    Private Sub UDT_InitRGBQUAD(ByRef udtBytes() As Byte)
        ReDim udtBytes(RGBQUAD_UDTsize - 1)
    End Sub

    Private Sub UDT_InitPALETTEENTRY(ByRef udtBytes() As Byte)
        ReDim udtBytes(PALETTEENTRY_UDTsize - 1)
    End Sub

    Private Sub UDT_InitBITMAPINFO_WithColorTable(ByRef udtBytes() As Byte, ByVal numColors As Int32)
        ' Example: 16 colors give 40 + 64 = 104 bytes; the color entries after the header stay
        ' zero.
        Dim udtSize As Int32 = BITMAPINFOHEADER_UDTsize + numColors * RGBQUAD_UDTsize
        ReDim udtBytes(udtSize - 1)
        udtBytes(0) = BITMAPINFOHEADER_UDTsize
    End Sub

    Private Sub UDT_InitBITMAPINFO_NoColorTable(ByRef udtBytes() As Byte)
        ' Gives the same 40-byte result as UDT_InitBITMAPINFOHEADER, with no space after the
        ' header for color entries.
        ReDim udtBytes(BITMAPINFOHEADER_UDTsize - 1)
        udtBytes(0) = BITMAPINFOHEADER_UDTsize
    End Sub

    ''' <summary>
    ''' Copies numBitsToSet bits, from bit index 7 of source byte 0 downward, into byteArray
    ''' starting at startBit_FromLeft. byteArray must already be large enough, because it is not
    ''' resized.
    ''' </summary>
    Private Sub ArrayB_SetBits_FromBytes(ByRef byteArray() As Byte, ByVal startBit_FromLeft As Int32, ByRef ByteArrayOfBits() As Byte, ByRef numBitsToSet As Int32)
        Dim srcBit As Int32, srcByte As Int32
        ' Converts the left-counted bit position into a byte and an in-byte index counting down
        ' from 7. Example: startBit_FromLeft 11 gives dstByte 1 and dstBit 7-3 = 4.
        Dim dstBit As Int32 = startBit_FromLeft Mod 8
        dstBit = 7 - dstBit
        Dim dstByte As Int32 = startBit_FromLeft \ 8
        srcBit = 7
        srcByte = 0
        Dim i As Int32
        Dim bitVal As Boolean
        For i = 0 To numBitsToSet - 1
            bitVal = BYTE_GetBitAsBOOL(ByteArrayOfBits(srcByte), srcBit)
            BYTE_SetBitAsBOOL(byteArray(dstByte), dstBit, bitVal)
            ' Both indices run from 7 down to 0 and then move on to the next byte, so source and
            ' destination can be misaligned by any number of bits.
            dstBit = dstBit - 1
            If dstBit < 0 Then
                dstBit = 7
                dstByte = dstByte + 1
            End If
            srcBit = srcBit - 1
            If srcBit < 0 Then
                srcBit = 7
                srcByte = srcByte + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rewrites 1-bit image data whose rows follow each other with no padding, so that each row of
    ''' bitsPerRow bits starts on a byte boundary, as PDF image data needs. totalBits is the number
    ''' of image bits, rows times bitsPerRow. Example: 3 rows of 10 bits take 4 bytes packed and 6
    ''' bytes after, 2 per row with the last 6 bits of each row 0. Rows of a multiple of 8 bits
    ''' are already aligned and are left as they are.
    ''' </summary>
    Public Sub ArrayB_AdjustImageBitsToByteBoundary(ByRef imgBytes() As Byte, ByVal bitsPerRow As Int32, ByVal totalBits As Int32)
        ' A width of zero or less, or one already a multiple of 8, leaves the array unchanged.
        If bitsPerRow <= 0 OrElse bitsPerRow Mod 8 = 0 Then Exit Sub
        ' Integer division drops any partial row left over when totalBits is not a whole number of
        ' rows.
        Dim numRows As Int32 = totalBits \ bitsPerRow
        Dim bytesPerRow As Int32 = (bitsPerRow + 7) \ 8
        Dim lastByte As Int32 = ArrayB_GetUBound(imgBytes)
        ' The new array starts all zero, so only set bits need to be copied, and the padding bits
        ' at the end of each row stay 0. Its size is at least one byte, even when numRows is 0.
        Dim outBytes(Math.Max(numRows * bytesPerRow, 1) - 1) As Byte
        Dim rowNum As Int32, bitNum As Int32, srcBit As Int32, dstBit As Int32
        For rowNum = 0 To numRows - 1
            For bitNum = 0 To bitsPerRow - 1
                srcBit = rowNum * bitsPerRow + bitNum
                ' When the source array is shorter than totalBits implies, Exit For only ends the
                ' current row. Later rows stop at their first bit as well, so the rest of the
                ' output stays zero.
                If srcBit \ 8 > lastByte Then Exit For
                ' Bit 7 is the leftmost pixel of a byte.
                If (imgBytes(srcBit \ 8) And (128 >> (srcBit Mod 8))) <> 0 Then
                    ' Example with 10-bit rows: row 1, bit 2 is source bit 12 (byte 1, mask 8) and
                    ' lands at bit 18 (byte 2, mask 32), because each output row starts on a
                    ' 16-bit boundary.
                    dstBit = rowNum * bytesPerRow * 8 + bitNum
                    outBytes(dstBit \ 8) = outBytes(dstBit \ 8) Or CByte(128 >> (dstBit Mod 8))
                End If
            Next
        Next
        ' Replaces the caller's array, so its length changes to numRows * bytesPerRow.
        imgBytes = outBytes
    End Sub

    ''' <summary>
    ''' Returns False, copying nothing, when the source is unallocated or empty or when srcFirstItem
    ''' &gt; srcLastItem. A srcLastItem of -1 means copy to the end of the source.
    ''' </summary>
    Private Function ArrayL_CopyTo_ArrayL(ByRef srcArray() As Int32, ByRef dstArray() As Int32, Optional ByVal srcFirstItem As Int32 = 0, Optional ByVal srcLastItem As Int32 = -1, Optional ByVal dstFirstItem As Int32 = 0) As Boolean
        Dim numItems As Int32, dstUBound As Int32
        Dim srcUBound As Int32 = -1
        srcUBound = ArrayL_GetUBound(srcArray)
        If srcUBound = -1 Then
            ArrayL_CopyTo_ArrayL = False
        Else
            If srcLastItem = -1 Then
                srcLastItem = srcUBound
            End If
            If srcFirstItem > srcLastItem Then
                ArrayL_CopyTo_ArrayL = False
            Else
                numItems = srcLastItem - srcFirstItem + 1
                dstUBound = -1
                dstUBound = ArrayL_GetUBound(dstArray)
                ' The destination is grown with ReDim Preserve when it is too short or
                ' unallocated, keeping its existing items, and it is never shrunk. Example:
                ' copying 8 items to dstFirstItem 0 in a 4-item array grows it to 8 items.
                If dstUBound < dstFirstItem + numItems - 1 Then
                    ReDim Preserve dstArray(dstFirstItem + numItems - 1)
                    dstUBound = dstFirstItem + numItems - 1
                End If
                ' Array.Copy does no bounds checks of its own here; a srcFirstItem below 0 or a
                ' srcLastItem past the source end raises an exception.
                Array.Copy(srcArray, srcFirstItem, dstArray, dstFirstItem, numItems)
                ArrayL_CopyTo_ArrayL = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Gives -1 both for an empty array and for an unallocated one, since On Error Resume Next
    ''' swallows the error UBound raises for Nothing and keeps the preset -1.
    ''' </summary>
    Private Function ArrayL_GetUBound(ByRef longArray() As Int32) As Int32
        ArrayL_GetUBound = -1
        On Error Resume Next
        ArrayL_GetUBound = UBound(longArray, 1)
        On Error GoTo 0
    End Function

    Private Function ArrayS_GetUBound(ByRef stringArray() As String) As Int32
        ArrayS_GetUBound = -1
        On Error Resume Next
        ArrayS_GetUBound = UBound(stringArray, 1)
        On Error GoTo 0
    End Function

    Private Function ArrayB_GetUBound(ByRef byteArray() As Byte) As Int32
        ArrayB_GetUBound = -1
        On Error Resume Next
        ArrayB_GetUBound = UBound(byteArray, 1)
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Runs its body only once; after that, the DIB_InitComplete flag makes later calls return at
    ''' once.
    ''' </summary>
    Private Sub DIB_InitConstants()
        If DIB_InitComplete Then
            Exit Sub
        Else
            ReDim DIB_TwoPowers(63)
            Dim i As Int32
            For i = 0 To 63
                ' Doubles hold powers up to 2^63 exactly, beyond the range an Int32 or Int64 can
                ' hold for the top values.
                DIB_TwoPowers(i) = 2 ^ i
            Next
            DIB_InitComplete = True
        End If
    End Sub

    ''' <summary>
    ''' Packs a color into 15 bits as two bytes: hiByte holds red in bits 2 to 6 and the top 2 green
    ''' bits, and loByte holds the low 3 green bits above 5 bits of blue.
    ''' </summary>
    Public Sub Color_Long_2_RGB15(ByVal aColor As Int32, ByRef hiByte As Byte, ByRef loByte As Byte)
        Dim blue As Int32, green As Int32, greenHi As Int32, greenLo As Int32, red As Int32
        Color_Long_2_RGB(aColor, red, green, blue)
        ' Integer division by 8 keeps the top 5 bits of each 8-bit channel, giving 0..31.
        red \= 8
        green \= 8
        blue \= 8
        ' Green is split across the two bytes. Example: white gives 31 for each channel, greenLo 7
        ' and greenHi 3, so loByte = 7*32+31 = 255 and hiByte = 3+31*4 = 127.
        greenLo = green Mod 8
        greenHi = CInt((green - greenLo) / 8)
        loByte = CByte(greenLo * 32 + blue)
        hiByte = CByte(greenHi + red * 4)
    End Sub

    ''' <summary>
    ''' Values with the top bit clear are returned as they are. Values with it set are resolved
    ''' through GetSysColor.
    ''' </summary>
    Public Function Color_SystemColor_2_Long(ByVal sysColor As Int32) As Int32
        If (sysColor And &H80000000) = 0 Then
            Color_SystemColor_2_Long = sysColor
        Else
            ' Xor clears the top bit, and Mod 256 keeps the low byte as the system color index;
            ' e.g. &H80000005 looks up index 5.
            Color_SystemColor_2_Long = GetSysColor((sysColor Xor &H80000000) Mod 256)
        End If
    End Function

    Public Function ColorTable_CreateBasicTable(ByVal imgBitDepth As Int32, ByRef retColorTable() As Int32) As Boolean
        Dim blue As Double
        Dim stepSize As Double, numLevels As Double, green As Double
        Dim i As Int32, colorIndex As Int32
        ' The table has 2^imgBitDepth entries, e.g. 256 for 8 bits, and starts all zero.
        Dim nColors As Int32 = CInt(2 ^ imgBitDepth)
        ReDim retColorTable(nColors - 1)
        Dim red As Double
        If imgBitDepth = 1 Then
            ' ToOle gives the same red-low byte order that RGB produces, so these entries match
            ' the ones built in the other branches.
            retColorTable(0) = ColorTranslator.ToOle(Color.White)
            retColorTable(1) = ColorTranslator.ToOle(Color.Black)
            ColorTable_CreateBasicTable = True
        ElseIf imgBitDepth = 4 Then
            For i = 0 To 15
                ' QBColor supplies the 16 classic console colors in its index order.
                retColorTable(i) = QBColor(i)
            Next
            ColorTable_CreateBasicTable = True
        Else
            If imgBitDepth = 8 Then
                numLevels = 6
            ElseIf imgBitDepth = 16 Then
                numLevels = 32
            End If
            ' For 8 bits, 6 levels give a step of 51, so each channel takes 0, 51, ..., 255.
            stepSize = 255 / (numLevels - 1)
            Do
                retColorTable(colorIndex) = RGB(CInt(red), CInt(green), CInt(blue))
                colorIndex = colorIndex + 1
                red = red + stepSize
                ' Red changes fastest, then green, then blue. For 8 bits, 6*6*6 = 216 entries are
                ' written before blue passes 255, and entries 216 to 255 stay black.
                If red > 255 Then
                    red = 0
                    green = green + stepSize
                    If green > 255 Then
                        green = 0
                        blue = blue + stepSize
                        If blue > 255 Then
                            Exit Do
                        End If
                    End If
                End If
            Loop Until colorIndex > 2 ^ imgBitDepth - 1
            ColorTable_CreateBasicTable = True
        End If
    End Function
End Module
