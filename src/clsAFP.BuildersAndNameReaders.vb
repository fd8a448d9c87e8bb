' Builds and reads AFP structured-field bytes for clsAFP. The IPO, IPS and MCF builders assemble
' an EBCDIC data string, then prepend the 9-character prefix from AFP_CreateFieldPrefix; that
' prefix measures the data, so the data must be complete first. The readers take a field's byte
' array and pick out 8-byte names or single parameters, placing the data start at 9 or 8 depending
' on whether byte 3 is &HD3. Shared helpers pack and unpack integers through BitConverter, fix
' names to 8 characters and convert EBCDIC string arrays. Others map barcode and font codes to
' text, turn CMYK and CIELAB values into RGB colours, order rule rectangles and format day-of-year
' dates.
Partial Friend Class clsAFP

#Region "PUBLIC - Constants (AFP specific)"
    '=========================================================================================
    ' PUBLIC - Constants (AFP specific) --------------------------------------------------
    '=========================================================================================

    ' ----- Structured Field Constants -----

    ' MCF Structured Field
    Public Const AFP_MCF As Integer = &HD3AB8A

    ' IPO Structured Field
    Public Const AFP_IPO As Integer = &HD3AFD8

    ' IPS Structured Field
    Public Const AFP_IPS As Integer = &HD3AF5F

    ' ----- Triplet Constants -----

    ' Font Descriptor Specification Triplet
    Public Const MODCA_TRIP_FDS As Integer = &H1F

    ' Object Offset Triplet

    ' Object Origin Identifier Triplet
    Public Const MODCA_TRIP_OOI As Integer = &H64

    ' Object Type value

    ' ----- GOCA / IOCA Constants -----


    Public Const IOCA_FIELD_BTM As Integer = &H8E

#End Region

#Region "AFP Barcodes Object Type    -----------------------------------------------------------------------------"
    '=========================================================================================
    ' AFP Barcodes Object Type    ----------------------------------------------------------
    '=========================================================================================

    Public Function BCOCA_GetBarcodeTypeString(ByVal barcodeTypeCode As Integer) As String
        ' Every code starts as "Unknown Barcode Type n", so a value with no Case below keeps that
        ' text. This covers 4, 14 to 16, 18 to 21, 25, anything above 35, zero and negatives; 4
        ' gives "Unknown Barcode Type 4". A listed code overwrites it.
        BCOCA_GetBarcodeTypeString = "Unknown Barcode Type " & CStr(barcodeTypeCode)
        Select Case barcodeTypeCode
            Case 1 : BCOCA_GetBarcodeTypeString = "Code 39 (3-of-9 Code), AIM USS-39"
            Case 2 : BCOCA_GetBarcodeTypeString = "MSI (modified Plessey code)"
            Case 3 : BCOCA_GetBarcodeTypeString = "UPC/CGPC—Version A"
            Case 5 : BCOCA_GetBarcodeTypeString = "UPC/CGPC—Version E"
            Case 6 : BCOCA_GetBarcodeTypeString = "UPC—Two-digit Supplemental (Periodicals)"
            Case 7 : BCOCA_GetBarcodeTypeString = "UPC—Five-digit Supplemental (Paperbacks)"
            Case 8 : BCOCA_GetBarcodeTypeString = "EAN-8 (includes JAN-short)"
            Case 9 : BCOCA_GetBarcodeTypeString = "EAN-13 (includes JAN-standard)"
            Case 10 : BCOCA_GetBarcodeTypeString = "Industrial 2-of-5"
            Case 11 : BCOCA_GetBarcodeTypeString = "Matrix 2-of-5"
            Case 12 : BCOCA_GetBarcodeTypeString = "Interleaved 2-of-5, AIM USS-I 2/5"
            Case 13 : BCOCA_GetBarcodeTypeString = "Codabar, 2-of-7, AIM USS-Codabar"
            Case 17 : BCOCA_GetBarcodeTypeString = "Code 128, AIM USS-128"
            Case 22 : BCOCA_GetBarcodeTypeString = "EAN Two-digit Supplemental"
            Case 23 : BCOCA_GetBarcodeTypeString = "EAN Five-digit Supplemental"
            Case 24 : BCOCA_GetBarcodeTypeString = "POSTNET"
            Case 26 : BCOCA_GetBarcodeTypeString = "RM4SCC"
            Case 27 : BCOCA_GetBarcodeTypeString = "Japan Postal Bar Code"
            Case 28 : BCOCA_GetBarcodeTypeString = "Data Matrix (2D bar code)"
            Case 29 : BCOCA_GetBarcodeTypeString = "MaxiCode (2D bar code)"
            Case 30 : BCOCA_GetBarcodeTypeString = "PDF417 (2D bar code)"
            Case 31 : BCOCA_GetBarcodeTypeString = "Australia Post Bar Code"
            Case 32 : BCOCA_GetBarcodeTypeString = "QR Code (2D bar code)"
            Case 33 : BCOCA_GetBarcodeTypeString = "Code 93"
            Case 34 : BCOCA_GetBarcodeTypeString = "USPS FourState OneCode"
            Case 35 : BCOCA_GetBarcodeTypeString = "Royal Mail RED TAG"
        End Select
        Return BCOCA_GetBarcodeTypeString
    End Function
#End Region

#Region "AFP Font Object Type    -----------------------------------------------------------------------------"
    '========================================================================================
    ' AFP Font Object Type    ------------------------------------------------------------
    '========================================================================================

    Public Function FOCA_GetFontTechnologyCodeString(ByVal focaTechnologyCode As Byte) As String
        ' The cases mix hex and decimal: &H5 is 5, &H1E is 30 and the decimal 31 is &H1F. So the
        ' recognised bytes are 5, 30 and 31, and every other byte gives "UNKNOWN".
        Select Case focaTechnologyCode
            Case &H5
                Return "Laser Matrix (Raster)"
            Case &H1E
                Return "CID Keyed (Outline)"
            Case 31
                Return "Type1 PFB (Outline)"
            Case Else
                Return "UNKNOWN"
        End Select
    End Function
#End Region

#Region "AFP Image Object Type    -----------------------------------------------------------------------------"
    '========================================================================================
    ' AFP Image Object Type    ------------------------------------------------------------
    '========================================================================================

    Public Sub IOCA_GetFUNCTIONSETIDinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByRef sfsFunctionSetID As Integer)
        ' The function set ID is the single byte three positions after cmdPos, widened to Integer.
        ' cmdPos+3 must lie inside the array, otherwise indexing raises IndexOutOfRangeException.
        sfsFunctionSetID = afpFieldData(cmdPos + 3)
    End Sub

    Public Sub IOCA_GetSETBILEVELIMAGECOLORinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByRef sbcColorCode As Integer, ByRef sbcColorName As String)
        Dim funcPos As Integer
        ' A first byte of &HFE marks a 4-byte parameter header; any other value
        ' marks a 2-byte one. Parameters are read from after that header.
        If afpFieldData(cmdPos) = &HFE Then funcPos = cmdPos + 4 Else funcPos = cmdPos + 2
        ' The colour code is the two bytes two and three past funcPos, read big-endian. They land
        ' in the low two slots of AFP_4BytesToLONG with zeros above and no sign bits, so bytes
        ' &H00 &H08 give 8 and &H01 &H00 give 256.
        sbcColorCode = AFP_4BytesToLONG(0, 0, afpFieldData(funcPos + 2), afpFieldData(funcPos + 3), 0, False)
        sbcColorName = AFP_ColorCode2ColorName(sbcColorCode)
    End Sub

    Public Sub IOCA_GetIMAGELUTIDPARAMETERinfo_Bytes(ByRef afpFieldData() As Byte, ByVal cmdPos As Integer, ByRef pidPaletteID As Integer)
        Dim funcPos As Integer, colorPrec As Integer = 0
        ' The header rule is the same as in the bilevel colour reader: &HFE at cmdPos means a
        ' 4-byte header, anything else a 2-byte one. The palette ID is the single byte right after
        ' that header.
        If afpFieldData(cmdPos) = &HFE Then
            funcPos = cmdPos + 4
            ' In the long form colorPrec is the big-endian value in bytes cmdPos+2 and cmdPos+3,
            ' so &H00 &H02 gives 2. In the short form it is the one byte at cmdPos+1.
            colorPrec = AFP_4BytesToLONG(0, 0, afpFieldData(cmdPos + 2), afpFieldData(cmdPos + 2 + 1), 0, False)
        Else
            funcPos = cmdPos + 2
            colorPrec = CInt(afpFieldData(cmdPos + 1))
        End If
        ' With bytes &HFE, three more bytes, then 7 starting at cmdPos, funcPos is cmdPos+4 and
        ' the palette ID is 7. With any other first byte the ID comes from cmdPos+2.
        pidPaletteID = CInt(afpFieldData(funcPos))
    End Sub
#End Region


#Region "MO:DCA Date Functions    -----------------------------------------------------------------------------"

    '========================================================================================
    ' MO:DCA Date Functions    ------------------------------------------------------------
    '========================================================================================

    Private Function MODCAdate_CCYYDDD_2_DateString(ByVal ccVal As Integer, ByVal yyVal As Integer, ByVal dddVal As Integer) As String
        ' Century and two-digit year are joined arithmetically as ccVal*100 + yyVal, so yyVal must
        ' stay within 0 to 99 for the two parts to line up.
        Dim yearValInt As Integer = ccVal * 100 + yyVal

        ' This one-element array is filled with the month lengths for yearValInt by
        ' MODCAdate_GetMonthLengthArray. The loop below reads it up to ArrayB_GetUBound, so those
        ' lengths must be in place after that call.
        Dim monthLengthArray(0) As Byte
        MODCAdate_GetMonthLengthArray(yearValInt, monthLengthArray)
        Dim dayCount As Integer = 0
        Dim monthCount As Integer
        Dim dayOfMonth As Integer, monthOfYear As Integer
        ' The loop adds month lengths to dayCount until the running total reaches dddVal. With a
        ' 31-day first month and dddVal 45, month one totals 31, below 45, so dayCount becomes 31.
        ' Month two's total passes 45, giving monthOfYear 2 and dayOfMonth 45-31 = 14.
        For monthCount = 0 To ArrayB_GetUBound(monthLengthArray)
            ' The >= keeps a month's last day in that month: dddVal 31 with a 31-day first month
            ' gives month 1, day 31, not month 2, day 0. A dddVal of 0 matches the first month
            ' with day 0.
            If dayCount + monthLengthArray(monthCount) >= dddVal Then
                monthOfYear = monthCount + 1
                dayOfMonth = dddVal - dayCount
                Exit For
            End If
            dayCount = dayCount + monthLengthArray(monthCount)
        Next monthCount

        ' Month and day are padded to two digits by Format, and the year is written as it stands,
        ' month first. If dddVal exceeds the year's total days the loop never exits early, both
        ' values stay 0 and the text starts "00-00-".
        MODCAdate_CCYYDDD_2_DateString = Format(monthOfYear, "00") & "-" & Format(dayOfMonth, "00") & "-" & CStr(yearValInt)
    End Function

#End Region


#Region "AFP Coded Font Control Structured Field -------------------"
    '=========================================================================================
    ' AFP CFC - Structured Fields ------------------------------------------------------
    '=========================================================================================

    Public Sub AFP_GetCFCinfo_Bytes(ByRef fieldData() As Byte, ByRef cfcCFIrepeatLength As Integer)
        Dim bytePos As Integer
        ' AFP_CreateFieldPrefix writes "Z", two length bytes, three type bytes (&HD3 first for
        ' every constant here) and three zero bytes. When index 3 is &HD3 the array is taken to
        ' hold that leading "Z", so data begins at 9. Otherwise the array starts at the length
        ' bytes and data begins at 8.
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        ' The repeat length is the first data byte, so it ranges from 0 to 255.
        cfcCFIrepeatLength = CInt(fieldData(bytePos))
    End Sub
#End Region

#Region "PUBLIC - Shared Coordinate Rectangle Functions"
    '=========================================================================================
    ' PUBLIC - Shared Coordinate Rectangle Functions -------------------------------------
    '=========================================================================================

    Public Sub AFP_GetDIRrect(ByVal currX As Integer, ByVal currY As Integer, _
                        ByVal pgWidth As Integer, ByVal pgHeight As Integer, _
                        ByVal ILRotation As Integer, ByVal BLrotation As Integer, _
                        ByVal ruleLength As Integer, ByVal ruleWidth As Integer, _
                        ByRef rectX1 As Integer, ByRef rectY1 As Integer, _
                        ByRef rectX2 As Integer, ByRef rectY2 As Integer)
        ' x1 and y1 start at the current position and are then given the result of moving by 1 and
        ' 1 under both rotations. That point becomes the rectangle's first corner.
        Dim x1 As Integer = currX : Dim y1 As Integer = currY
        AFP_CoordinateMove(currX, currY, pgWidth, pgHeight, ILRotation, BLrotation, 1, 1, x1, y1)
        Dim x2 As Integer : Dim y2 As Integer
        ' The second corner is found from the first by moving ruleLength, then ruleWidth, under
        ' the same rotations. AFP_GetDIRrect passes length first; AFP_GetDBRrect passes the two
        ' the other way round.
        AFP_CoordinateMove(x1, y1, pgWidth, pgHeight, ILRotation, BLrotation, ruleLength, ruleWidth, x2, y2)
        Dim tmpVal As Integer
        ' On a single-line If every colon-separated statement belongs to the Then, so the
        ' three-step swap runs only when the corners are out of order. For example, x1 500 and x2
        ' 200 become 200 and 500. As a result rectX1 <= rectX2 and rectY1 <= rectY2 for any
        ' rotation.
        If x2 < x1 Then tmpVal = x2 : x2 = x1 : x1 = tmpVal
        If y2 < y1 Then tmpVal = y2 : y2 = y1 : y1 = tmpVal
        rectX1 = x1 : rectY1 = y1 : rectX2 = x2 : rectY2 = y2
    End Sub

    Public Sub AFP_GetDBRrect(ByVal currX As Integer, ByVal currY As Integer, _
                        ByVal pgWidth As Integer, ByVal pgHeight As Integer, _
                        ByVal ILRotation As Integer, ByVal BLrotation As Integer, _
                        ByVal ruleLength As Integer, ByVal ruleWidth As Integer, _
                        ByRef rectX1 As Integer, ByRef rectY1 As Integer, _
                        ByRef rectX2 As Integer, ByRef rectY2 As Integer)
        Dim x1 As Integer = currX : Dim y1 As Integer = currY
        AFP_CoordinateMove(currX, currY, pgWidth, pgHeight, ILRotation, BLrotation, 1, 1, x1, y1)
        Dim x2 As Integer : Dim y2 As Integer
        ' This matches AFP_GetDIRrect except that ruleWidth is the first distance and ruleLength
        ' the second. For equal inputs the two subs therefore move by swapped amounts.
        AFP_CoordinateMove(x1, y1, pgWidth, pgHeight, ILRotation, BLrotation, ruleWidth, ruleLength, x2, y2)
        Dim tmpVal As Integer
        ' The corners are ordered as in AFP_GetDIRrect, so the outputs always run from the smaller
        ' to the larger coordinate.
        If x2 < x1 Then tmpVal = x2 : x2 = x1 : x1 = tmpVal
        If y2 < y1 Then tmpVal = y2 : y2 = y1 : y1 = tmpVal
        rectX1 = x1 : rectY1 = y1 : rectX2 = x2 : rectY2 = y2
    End Sub
#End Region


    '=========================================================================================
    ' PRIVATE - AFP to Byte Array Conversion Functions -----------------------------------
    '=========================================================================================

    '----- Conversion functions to alter the variable AFP Integer format -----

    Private Function AFP_4BytesToLONG(ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, _
                                     ByRef ByteMidL As Byte, ByRef ByteLow As Byte, _
                                     Optional ByVal NumBitsForSIGN As Integer = 0, Optional ByVal reverseBytes As Boolean = False) As Integer
        ' The four bytes arrive most significant first and are copied into tmpBytes least
        ' significant first, matching BitConverter's host order on a little-endian host. With
        ' reverseBytes True the arguments are treated as least significant first instead.
        Dim sLNG As Integer = 0
        Dim tmpBytes(3) As Byte
        If Not reverseBytes Then
            tmpBytes(0) = ByteLow : tmpBytes(1) = ByteMidL : tmpBytes(2) = ByteMidH : tmpBytes(3) = ByteHigh
        Else
            tmpBytes(3) = ByteLow : tmpBytes(2) = ByteMidL : tmpBytes(1) = ByteMidH : tmpBytes(0) = ByteHigh
        End If
        ' The bytes are read as UInt32 so all 32 bits are unsigned before any sign handling. For
        ' example, 0, 0, &H12, &H34 gives &H1234 = 4660.
        Dim tmpULng As UInt32 = System.BitConverter.ToUInt32(tmpBytes, 0)
        ' NumBitsForSIGN n treats the low n bits as two's complement: a value above 2^(n-1)-1 has
        ' 2^n subtracted. With n 16, &HFFFE (65534) is above 32767 and becomes 65534-65536 = -2,
        ' while &H7FFF stays 32767. The ^ operator makes this arithmetic Double before CInt.
        If NumBitsForSIGN > 0 Then
            If tmpULng > 2 ^ (NumBitsForSIGN - 1) - 1 Then
                sLNG = CInt(tmpULng - 2 ^ NumBitsForSIGN)
            Else
                sLNG = CInt(tmpULng)
            End If
        Else
            ' With no sign bits the unsigned value goes straight to CInt. CInt throws
            ' OverflowException for values above 2147483647, that is whenever the high byte is
            ' &H80 or more.
            sLNG = CInt(tmpULng)
        End If
        Return sLNG
    End Function

    Private Sub AFP_4BytesFromLONG(ByRef longVar As Integer, ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, ByRef ByteMidL As Byte, ByRef ByteLow As Byte)
        ' BitConverter.GetBytes returns a new four-byte array in host order, replacing the one
        ' just dimensioned. On a little-endian host index 0 is the least significant byte.
        Dim tmpBytes(3) As Byte
        tmpBytes = System.BitConverter.GetBytes(longVar)
        ' Outputs go most significant first by parameter position, so callers choose bytes by
        ' where they pass their variables. Passing (v, 0, a, b, c) sends the top byte into a
        ' discarded temporary and leaves a, b, c as bits 16-23, 8-15 and 0-7; for 300 that is 0,
        ' 1, &H2C.
        ByteLow = tmpBytes(0) : ByteMidL = tmpBytes(1) : ByteMidH = tmpBytes(2) : ByteHigh = tmpBytes(3)
    End Sub


#Region "PUBLIC - String Array Handling Functions"
    '=========================================================================================
    ' PUBLIC - String Array Handling Functions -------------------------------------------
    '=========================================================================================

    Private Sub ArraySsorted_Ebcdic2Ascii(ByRef strArray() As String, ByVal trimStrings As Boolean)
        'Convert an EBCDIC string array to an ASCII string array
        '  if (trimStrings = True) spaces are trimmed, 0xFF characters are removed and the items are re-added as a sorted list
        Dim lastElement As Integer = ArrayS_GetLBound(strArray)
        Dim elementCount As Integer
        Dim i As Integer
        ' For an array with no bounds the guarded helper returns -1. tmpStrArray is then empty and
        ' neither loop runs.
        Dim uFix As Integer = ArrayS_GetUBound(strArray)
        Dim tmpStrArray(uFix) As String

        For i = lastElement To uFix
            ' Conversion comes before trimming, so Trim and the Chr(255) removal act on the
            ' converted text.
            strArray(i) = AFP_ebcdic2ascii_String(strArray(i))
            If trimStrings Then
                strArray(i) = Trim(strArray(i))
                strArray(i) = Replace(strArray(i), Chr(255), "")
                ' The cleaned string goes to ArraySsorted_AddItem together with tmpStrArray and
                ' elementCount. elementCount is the number of items the second loop copies back.
                Call ArraySsorted_AddItem(tmpStrArray, elementCount, strArray(i), False)
            End If
        Next

        ' Sorted items are written back from index 0, whatever the array's lower bound, and
        ' positions from elementCount up keep their converted, unsorted values. When trimStrings
        ' is False, elementCount stays 0, so the array is only converted in place.
        For i = 0 To elementCount - 1
            strArray(i) = tmpStrArray(i)
        Next
    End Sub

    Private Sub ArrayS_Ebcdic2Ascii(ByRef strArray() As String, ByVal trimStrings As Boolean)
        'Convert an EBCDIC string array to an ASCII string array
        '  if (trimStrings = True) spaces are trimmed and 0xFF characters are removed (ie. for EDGs/EMMs which use 0xFF as a separator/terminator)
        Dim i As Integer
        ' The bounds come from the guarded helpers, so an array that is Nothing gives 0 to -1 and
        ' the loop does not run.
        For i = ArrayS_GetLBound(strArray) To ArrayS_GetUBound(strArray)
            ' Each item is converted before it is trimmed, so the trim and the Chr(255) removal
            ' see the converted characters.
            strArray(i) = AFP_ebcdic2ascii_String(strArray(i))
            If trimStrings Then
                strArray(i) = Trim(strArray(i))
                strArray(i) = Replace(strArray(i), Chr(255), "")
            End If
        Next
    End Sub
#End Region

#Region "AFP Include Page Overlay Structured Field"
    '===========================================================================================
    ' AFP Include Page Overlay Structured Field --------------------------------------------
    '===========================================================================================

    Public Function AFP_BuildIPOstring(ByVal afpPageOverlayName As String,
                                       ByVal ovrXoffset As Integer, ByVal ovrYoffset As Integer,
                                       ByVal ovrRotation As Integer) As String

        Dim tmpAfpData As String 'String to build the data portion of the AFP IPO Structured Field
        Dim bytePosn1 As Integer 'length of the name as passed in

        'Get Page Overlay name
        bytePosn1 = Len(afpPageOverlayName)  'Get the Page Name String length... then fix string length to exactly 8 bytes
        ' A shorter name is padded with spaces and a longer one cut, before EBCDIC conversion, so
        ' the name always fills exactly 8 characters. For example, "OVL1" becomes "OVL1" plus four
        ' spaces.
        afpPageOverlayName = AFP_FixStrLen(afpPageOverlayName, 8)
        afpPageOverlayName = AFP_ascii2ebcdic_String(afpPageOverlayName)
        Dim ByteHigh As Byte, ByteLow As Byte, ByteMidL As Byte, ByteMidH As Byte 'The values needed to store the "Object x/y Offset" Integer
        tmpAfpData = afpPageOverlayName
        ' The top byte goes into a discarded literal, so each offset is written as three bytes,
        ' most significant first. 300 becomes 0, 1, &H2C, and -10 becomes &HFF, &HFF, &HF6 through
        ' two's complement. Offsets outside -8388608 to 8388607 lose their top byte.
        Call AFP_4BytesFromLONG(ovrXoffset, 0, ByteHigh, ByteLow, ByteMidL)
        tmpAfpData = tmpAfpData & Chr(ByteHigh) & Chr(ByteLow) & Chr(ByteMidL)
        Call AFP_4BytesFromLONG(ovrYoffset, 0, ByteHigh, ByteLow, ByteMidL)
        tmpAfpData = tmpAfpData & Chr(ByteHigh) & Chr(ByteLow) & Chr(ByteMidL)

        'Get the AFP value for the new "Object Area Orientation" Value
        Dim newOrientation As String = Chr(0) & Chr(0)
        ' Only exactly 0, 90, 180 and 270 are recognised. Any other value, such as 45 or -90, is
        ' written as the 0-degree pair.
        Select Case ovrRotation
            Case 0 : newOrientation = Chr(0) & Chr(0) '  Chr(0) & Chr(0) = 0 degrees
            Case 90 : newOrientation = Chr(45) & Chr(0) '  Chr(45) & Chr(0) = 90 degrees
            Case 180 : newOrientation = Chr(90) & Chr(0) '  Chr(90) & Chr(0) = 180 degrees
            Case 270 : newOrientation = Chr(135) & Chr(0) '  Chr(135) & Chr(0) = 270 degrees
            Case Else : newOrientation = Chr(0) & Chr(0)
        End Select
        ' The data is now 8 name bytes, 3+3 offset bytes and 2 orientation bytes, 16 in all, so
        ' the prefix will carry a length of 24.
        tmpAfpData = tmpAfpData & newOrientation


        'Create the data for the AFP field (AFP Field Prefix and Data String) and return the result
        AFP_BuildIPOstring = AFP_CreateFieldPrefix(AFP_IPO, tmpAfpData) & tmpAfpData
    End Function

    ''' <summary>
    ''' UBound raises an error for an array that is Nothing. On Error Resume Next skips that
    ''' assignment and the preset -1 is kept, so a loop from the lower bound to this value runs zero
    ''' times.
    ''' </summary>
    Private Function ArrayS_GetUBound(ByRef stringArray() As String) As Integer
        ArrayS_GetUBound = -1
        On Error Resume Next
        ArrayS_GetUBound = UBound(stringArray)
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' The fallback of 0 pairs with ArrayS_GetUBound's -1, so a Nothing array gives an empty 0 to
    ''' -1 range.
    ''' </summary>
    Private Function ArrayS_GetLBound(ByRef stringArray() As String) As Integer
        ArrayS_GetLBound = 0
        On Error Resume Next
        ArrayS_GetLBound = LBound(stringArray)
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' This byte-array guard also falls back to 0 when LBound raises an error.
    ''' </summary>
    Private Function ArrayB_GetLBound(ByRef byteArray() As Byte) As Integer
        ArrayB_GetLBound = 0
        On Error Resume Next
        ArrayB_GetLBound = LBound(byteArray)
        On Error GoTo 0
    End Function
#End Region

#Region "AFP Include Page Segment Structured Field"
    '===========================================================================================
    ' AFP Include Page Segment Structured Field --------------------------------------------
    '===========================================================================================

    Public Function AFP_BuildIPSstring(ByVal afpPageSegmentName As String, ByVal psegXoffset As Integer, ByVal psegYoffset As Integer) As String

        Dim tmpAfpData As String 'String to build the data portion of the AFP IPS Structured Field
        Dim bytePosn1 As Integer 'length of the name as passed in

        'Get Page Segment Name
        bytePosn1 = Len(afpPageSegmentName)  'Get the Page Name String length... then fix string length to exactly 8 bytes
        ' The name is fixed to 8 characters and converted to EBCDIC exactly as in
        ' AFP_BuildIPOstring.
        afpPageSegmentName = AFP_FixStrLen(afpPageSegmentName, 8)
        afpPageSegmentName = AFP_ascii2ebcdic_String(afpPageSegmentName)
        Dim ByteHigh As Byte, ByteLow As Byte, ByteMidL As Byte, ByteMidH As Byte 'The values needed to store the "Object x/y Offset" Integer
        tmpAfpData = afpPageSegmentName
        ' The offsets use the same 3-byte big-endian packing as the IPO builder. There is no
        ' orientation, so the data is 14 bytes and the prefix length 22.
        Call AFP_4BytesFromLONG(psegXoffset, 0, ByteHigh, ByteLow, ByteMidL)
        tmpAfpData = tmpAfpData & Chr(ByteHigh) & Chr(ByteLow) & Chr(ByteMidL)
        Call AFP_4BytesFromLONG(psegYoffset, 0, ByteHigh, ByteLow, ByteMidL)
        tmpAfpData = tmpAfpData & Chr(ByteHigh) & Chr(ByteLow) & Chr(ByteMidL)

        'Create the data for the AFP field (AFP Field Prefix and Data String) and return the result
        AFP_BuildIPSstring = AFP_CreateFieldPrefix(AFP_IPS, tmpAfpData) & tmpAfpData

    End Function
#End Region

#Region "AFP Map Coded Font Structured Field"
    '===========================================================================================
    ' AFP Map Coded Font Structured Field --------------------------------------------
    '===========================================================================================

    Public Function AFP_BuildMCFstring(ByRef CodedFontNameArray() As String, ByRef CodePageNameArray() As String, ByRef CharSetNameArray() As String, ByRef mcfMapCount As Integer, ByRef mcfHighestFontNum As Integer) As String
        'The mcfHighestFontNum value generally refers to the index within the CodedFontNameArray() array for the last included Font
        'However the function assumes that ALL other arrays are preloaded (values unrequired by a specific Font will be ignored, as long as the index is in the array)

        Dim fieldCountCodedFont As String, fieldCountCodePage As String
        Dim tmpStr As String, tmpStr2 As String, tmpStr3 As String
        Dim byteHigh As Byte, byteLow As Byte, ByteMidL As Byte, ByteMidH As Byte, tmpLng As Integer
        Dim fontIndx As Integer

        tmpStr = "" : tmpStr2 = "" : tmpStr3 = ""

        ' Every index from 0 to mcfHighestFontNum is visited, so all three arrays need at least
        ' that many elements. The code-page and character-set arrays are read whenever the
        ' coded-font entry is empty, and And evaluates both sides.
        For fontIndx = 0 To mcfHighestFontNum
            'For each font set up the CodedFont, or the CodePage and CharacterSet names

            'Write the Coded Font Name Repeating Group in AFP character text
            If Len(CodedFontNameArray(fontIndx)) Then
                ' A non-empty coded font name takes precedence; Len of Nothing is 0, so Nothing
                ' counts as empty. This group holds the name triplet followed by the local ID
                ' triplet.
                tmpStr2 = AFP_FixStrLen(CodedFontNameArray(fontIndx), 8)
                tmpStr2 = AFP_ascii2ebcdic_String(tmpStr2)
                fieldCountCodedFont = ""
                tmpStr = ""
                tmpStr = tmpStr & Chr(2) & Chr(&H8E)
                tmpStr = tmpStr & Chr(0)
                tmpStr = tmpStr & tmpStr2
                ' Each triplet length counts its own length byte. Chr(2), Chr(&H8E), Chr(0) and 8
                ' name bytes make 11 characters, so this triplet starts with Chr(12).
                tmpLng = Len(tmpStr) + 1
                fieldCountCodedFont = fieldCountCodedFont & Chr(tmpLng) & tmpStr
                'Font local ID
                tmpStr = ""
                tmpStr = tmpStr & "$" & Chr(5)
                ' The local ID is the array index written as one character, so font 3 gets ID 3.
                ' This triplet is 3 characters plus its length byte, 4.
                tmpStr = tmpStr & Chr(fontIndx)
                tmpLng = Len(tmpStr) + 1
                fieldCountCodedFont = fieldCountCodedFont & Chr(tmpLng) & tmpStr
                ' The group length also counts its own two bytes: 12 + 4 + 2 = 18. Passing
                ' (tmpLng, 0, 0, byteHigh, byteLow) keeps bits 8-15 and 0-7, so &H00 &H12 is
                ' written ahead of the group.
                tmpLng = Len(fieldCountCodedFont) + 2
                Call AFP_4BytesFromLONG(tmpLng, 0, 0, byteHigh, byteLow)
                fieldCountCodedFont = Chr(byteHigh) & Chr(byteLow) & fieldCountCodedFont
                'Add the Coded Font Name Repeating Group to the current field
                tmpStr3 = tmpStr3 & fieldCountCodedFont
            ElseIf Len(CodePageNameArray(fontIndx)) <> 0 And Len(CharSetNameArray(fontIndx)) <> 0 Then
                'Write the Code Page Name/Character Set Name Repeating Group in AFP character text

                'Get the variable length Code Page name and fix it at 8 characters
                tmpStr2 = AFP_FixStrLen(CodePageNameArray(fontIndx), 8)
                ' This branch is reached only when the coded font name is empty and both the code
                ' page and the character set names are non-empty. An index that has neither form
                ' adds nothing to the field.
                tmpStr2 = AFP_ascii2ebcdic_String(tmpStr2)

                'Write the Code Page Name/Character Set Name Repeating Group in AFP character text
                fieldCountCodePage = ""
                tmpStr = ""
                ' In this group the local ID triplet comes first, then the code page triplet
                ' (&H85) and the character set triplet (&H86). This is the reverse of the
                ' coded-font group, where the ID comes last.
                tmpStr = tmpStr & "$" & Chr(5)
                tmpStr = tmpStr & Chr(fontIndx)
                tmpLng = Len(tmpStr) + 1
                fieldCountCodePage = fieldCountCodePage & Chr(tmpLng) & tmpStr

                tmpStr = ""
                tmpStr = tmpStr & Chr(2) & Chr(&H85)
                tmpStr = tmpStr & Chr(0)
                tmpStr = tmpStr & tmpStr2
                tmpLng = Len(tmpStr) + 1
                fieldCountCodePage = fieldCountCodePage & Chr(tmpLng) & tmpStr

                'Fix the Character Set Name at 8 characters
                tmpStr2 = AFP_FixStrLen(CharSetNameArray(fontIndx), 8)
                tmpStr2 = AFP_ascii2ebcdic_String(tmpStr2)

                'Write the CharSet Name in AFP character text
                tmpStr = ""
                tmpStr = tmpStr & Chr(2) & Chr(&H86)
                tmpStr = tmpStr & Chr(0)
                tmpStr = tmpStr & tmpStr2
                tmpLng = Len(tmpStr) + 1
                fieldCountCodePage = fieldCountCodePage & Chr(tmpLng) & tmpStr

                'Finally add the Code Page Name/Character Set Name Repeating Group to the current field
                tmpLng = Len(fieldCountCodePage) + 2
                ' The group length is 4 + 12 + 12 + 2 = 30, written as &H00 &H1E.
                Call AFP_4BytesFromLONG(tmpLng, 0, 0, byteHigh, byteLow)
                fieldCountCodePage = Chr(byteHigh) & Chr(byteLow) & fieldCountCodePage
                ' Groups are appended in index order. If none is written, tmpStr3 stays empty and
                ' the field is just the 9-character prefix with a length of 8.
                tmpStr3 = tmpStr3 & fieldCountCodePage

            End If
        Next fontIndx

        'Create the data for the AFP field (AFP Field Prefix and Data String) and return the result
        AFP_BuildMCFstring = AFP_CreateFieldPrefix(AFP_MCF, tmpStr3) & tmpStr3

    End Function
#End Region

#Region "PUBLIC - Colour functions"
    '=========================================================================================
    ' PUBLIC - Colour functions ----------------------------------------------------------
    '=========================================================================================

    Public Function AFP_ColorCMYK2ColorRGB(ByVal valC As Integer, ByVal valM As Integer, ByVal valY As Integer, ByVal valK As Integer, ByRef cRed As Integer, ByRef cGreen As Integer, ByRef cBlue As Integer) As Integer
        ' COLOR CONVERSION ROUTINES
        ' ==============================================================

        ' from C, M, Y and K (values between 0 and 255) to RGB values (between 0 and 255)
        ' -----------------------------------------------------------------------------------------
        ' returns a Microsoft Windows standard RGB colour

        Dim cFactor As Double
        ' cFactor is the share of light left after black: K 0 keeps 1.0, and K 255 gives 0, so
        ' every channel is 0 whatever C, M and Y are.
        cFactor = (255 - valK) / 255.0#

        ' Each channel is the complement of its ink scaled by cFactor, so C 0, M 255, Y 255, K 0
        ' gives 255, 0, 0. CInt rounds half to even, so 127.5 becomes 128 and 126.5 becomes 126.
        cRed = CInt((255 - valC) * cFactor)
        cGreen = CInt((255 - valM) * cFactor)
        cBlue = CInt((255 - valY) * cFactor)

        ' RGB puts red in the low byte, green in the next and blue above it, the same layout
        ' AFP_ColorRGB2ColorRGB splits apart; pure red is 255.
        AFP_ColorCMYK2ColorRGB = RGB(cRed, cGreen, cBlue)

    End Function

    Public Function AFP_ColorCIELAB2ColorRGB(ByVal valL As Integer, ByVal valA As Integer, ByVal valB As Integer, ByVal valK As Integer, ByRef cRed As Integer, ByRef cGreen As Integer, ByRef cBlue As Integer) As Integer
        ' from LAB values to RGB values using Simplified CIELAB algorithms
        ' -----------------------------------------------------------------------------------------

        Dim cY As Double = ((valL + 16) / 116.0#)
        ' cY is (L+16)/116, and a and b shift it to give cX and cZ, with the b term subtracted. L
        ' 100 with a and b both 0 gives 1 for all three.
        Dim cX As Double = valA / 500.0# + cY
        Dim cZ As Double = (0 - valB) / 200.0# + cY

        ' back from the cube-root values to XYZ (D65 white point), linear near black
        If cX ^ 3 > 0.008856 Then cX = cX ^ 3 Else cX = (cX - 16 / 116.0#) / 7.787
        If cY ^ 3 > 0.008856 Then cY = cY ^ 3 Else cY = (cY - 16 / 116.0#) / 7.787
        If cZ ^ 3 > 0.008856 Then cZ = cZ ^ 3 Else cZ = (cZ - 16 / 116.0#) / 7.787
        ' Scaling by the white point turns the L 100 example into X 0.95047, Y 1, Z 1.08883. L 0
        ' gives cY 16/116, whose cube is below 0.008856, so the linear branch yields 0 and the
        ' colour is black.
        cX = cX * 0.95047
        cZ = cZ * 1.08883

        ' XYZ to linear sRGB, then the sRGB gamma
        Dim lR As Double = cX * 3.2406 - cY * 1.5372 - cZ * 0.4986
        Dim lG As Double = -cX * 0.9689 + cY * 1.8758 + cZ * 0.0415
        Dim lB As Double = cX * 0.0557 - cY * 0.204 + cZ * 1.057
        ' For the white example lR works out to about 1.0, and the gamma step gives 1.055*1-0.055
        ' = 1, which becomes 255.
        If lR > 0.0031308 Then lR = 1.055 * lR ^ (1 / 2.4) - 0.055 Else lR = 12.92 * lR
        If lG > 0.0031308 Then lG = 1.055 * lG ^ (1 / 2.4) - 0.055 Else lG = 12.92 * lG
        If lB > 0.0031308 Then lB = 1.055 * lB ^ (1 / 2.4) - 0.055 Else lB = 12.92 * lB

        ' Colours outside the sRGB range give channel values below 0 or above 1, so each is
        ' clamped to 0 to 255 before CInt. This keeps the RGB arguments in range.
        cRed = CInt(Math.Max(0, Math.Min(255, lR * 255)))
        cGreen = CInt(Math.Max(0, Math.Min(255, lG * 255)))
        cBlue = CInt(Math.Max(0, Math.Min(255, lB * 255)))

        AFP_ColorCIELAB2ColorRGB = RGB(cRed, cGreen, cBlue)

    End Function

    Private Function AFP_ColorRGB2ColorRGB(ByVal valColor As Integer, ByRef cRed As Integer, ByRef cGreen As Integer, ByRef cBlue As Integer) As Integer
        ' from AFP RGBcolor to a vbColor

        AFP_ColorRGB2ColorRGB = valColor
        Dim byteBlue As Byte, byteGreen As Byte, byteRed As Byte
        ' Passing (valColor, 0, byteBlue, byteGreen, byteRed) drops the top byte and takes bits
        ' 16-23 as blue, 8-15 as green and 0-7 as red. For example, &HFF8000 gives red 0, green
        ' &H80 and blue &HFF.
        AFP_4BytesFromLONG(valColor, 0, byteBlue, byteGreen, byteRed)
        cRed = byteRed
        cGreen = byteGreen
        cBlue = byteBlue

    End Function

#End Region

#Region "PUBLIC - AFP Field Construction"
    '==========================================================================================
    ' PUBLIC - AFP Field Construction -----------------------------------------------------
    '==========================================================================================

    Public Function AFP_CreateFieldPrefix(ByRef afpFieldType As Integer, ByRef FieldDataOnly As String) As String
        'NOTE FieldDataOnly parameter is the data destined for the Structured Field
        'NOTE: This function determines the data length, so build FieldDataOnly before calling here, then concatenate the prefix and the data into one string for writing

        Dim overallFieldLng As Integer = Len(FieldDataOnly) + 8
        ' The length counts the data plus the eight prefix bytes after the leading "Z", so 16 data
        ' bytes give 24.
        Dim ByteHigh As Byte, ByteLow As Byte, ByteMidL As Byte, ByteMidH As Byte, ByteEighth As Byte, ByteSeventh As Byte
        ' The type's top byte is dropped and its other three land in ByteMidL, ByteMidH and
        ' ByteSeventh, most significant first. Only the low 24 bits of afpFieldType are written.
        Call AFP_4BytesFromLONG(afpFieldType, 0, ByteMidL, ByteMidH, ByteSeventh)
        ' Despite their names, ByteLow gets bits 8-15 and ByteHigh bits 0-7, so the length is
        ' written big-endian: 24 gives &H00 &H18. Lengths above 65535 lose their upper bits.
        Call AFP_4BytesFromLONG(overallFieldLng, 0, 0, ByteLow, ByteHigh)
        ' The prefix is "Z", 2 length bytes, 3 type bytes and 3 zero bytes, 9 characters in all,
        ' and the caller appends the data. The readers' test on index 3 looks at the first type
        ' byte in this layout.
        AFP_CreateFieldPrefix = "Z" & Chr(ByteLow) & Chr(ByteHigh) & Chr(ByteMidL) & Chr(ByteMidH) & Chr(ByteSeventh) & New String(Chr(0), 3)
    End Function

    Private Function AFP_FixStrLen(ByVal inpStr As String, ByVal fixedStrLen As Integer) As String
        Dim srcStrLen As Integer
        srcStrLen = Len(inpStr)
        ' Fixing "ABC" to 8 gives "ABC" plus five spaces, and "ABCDEFGHIJ" gives "ABCDEFGH". A
        ' string already of that length comes back unchanged.
        If srcStrLen < fixedStrLen Then
            AFP_FixStrLen = (inpStr & Space(fixedStrLen - srcStrLen))
        ElseIf srcStrLen > fixedStrLen Then
            ' A zero or negative target with a longer input gives an empty string. Left would
            ' raise ArgumentException for a negative length.
            If fixedStrLen > 0 Then
                AFP_FixStrLen = Left(inpStr, fixedStrLen)
            Else
                AFP_FixStrLen = ""
            End If
        Else
            AFP_FixStrLen = inpStr
        End If
    End Function

#End Region

#Region "AFP Begin/End Structured Fields"
    '===========================================================================================
    ' AFP Begin/End Structured Fields ------------------------------------------------------
    '===========================================================================================

    Public Sub AFP_GetBFNinfo_Bytes(ByRef fieldData() As Byte, ByRef bfnName As String)
        Dim bytePos As Integer
        ' The 8 bytes at the data start go to ArrayB_GetString, with the start found by the rule
        ' described in AFP_GetCFCinfo_Bytes. Every reader from here to AFP_GetEFNinfo_Bytes, apart
        ' from AFP_GetIPGinfo_Bytes, differs only in its output variable.
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        bfnName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetIPGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ipgPageName As String, ByRef ipgDocName As String, ByRef ipgObjectOffset As Long)
        Dim tripType As Integer, tripLng As Integer, tripPos As Integer, tripId As Integer
        If fieldData(3) = &HD3 Then tripPos = 9 Else tripPos = 8
        ' The page name is taken from the first 8 data bytes as a default; an FQN triplet with id
        ' 1 can replace it.
        ipgPageName = ArrayB_GetString(fieldData, tripPos, 8)
        ipgDocName = ""
        ipgObjectOffset = 0
        Dim tmpStr As String = ""

        ' Triplets are read from 16 bytes after the data start, and the loop stops once tripPos
        ' reaches fieldLength. fieldLength must therefore count positions in the same array as
        ' fieldData.
        tripPos = tripPos + 16
        Do Until tripPos >= fieldLength
            'Get the next triplet
            AFPfield_ReadTriplet_Bytes(fieldData, tripPos, tripType, tripLng)
            ' A zero length would leave tripPos unchanged, so without this exit the loop would
            ' never advance.
            If tripLng = 0 Then Exit Do 'last triplet has 0 len

            ' For FQN triplets (type 2), id &H83 fills the document name, and id
            ' 1 replaces the 8-byte page name read above. A later matching triplet overwrites an
            ' earlier one.
            If tripType = 2 Then
                AFPtrip_GetFQNinfo_Bytes(fieldData, tripPos, tmpStr, tripId, 0)
                If tripId = &H83 Then
                    ipgDocName = tmpStr
                ElseIf tripId = 1 Then
                    ipgPageName = tmpStr
                End If
            End If
            ' An object offset triplet fills ipgObjectOffset, which starts at 0 and ends with the
            ' value of the last such triplet.
            If tripType = MODCA_TRIP_OOF Then
                AFPtrip_GetOOFinfo_Bytes(fieldData, tripPos, ipgObjectOffset)
            End If

            'Increase the Triplet Position to the next triplet ready for the next loop
            tripPos = tripPos + tripLng
        Loop
    End Sub

    Public Sub AFP_GetBDMinfo_Bytes(ByRef fieldData() As Byte, ByRef bdmName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        ' The name is the 8 bytes at the data start, located by the same index-3 test.
        bdmName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetBPMinfo_Bytes(ByRef fieldData() As Byte, ByRef bpmName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        bpmName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetBSGinfo_Bytes(ByRef fieldData() As Byte, ByRef bsgName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        ' This reader uses the same data-start test and 8-byte read as AFP_GetBFNinfo_Bytes.
        bsgName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEPMinfo_Bytes(ByRef fieldData() As Byte, ByRef epmName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        epmName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetESGinfo_Bytes(ByRef fieldData() As Byte, ByRef esgName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        esgName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetBDXinfo_Bytes(ByRef fieldData() As Byte, ByRef bdxName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        ' Only the first 8 data bytes are read, so any later bytes in the field have no effect on
        ' bdxName.
        bdxName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetIDMinfo_Bytes(ByRef fieldData() As Byte, ByRef idmName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        idmName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEDXinfo_Bytes(ByRef fieldData() As Byte, ByRef edxName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        edxName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEDMinfo_Bytes(ByRef fieldData() As Byte, ByRef edmName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        edmName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetBAGinfo_Bytes(ByRef fieldData() As Byte, ByRef bagName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        bagName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEAGinfo_Bytes(ByRef fieldData() As Byte, ByRef eagName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        ' The data start is 9 when index 3 is &HD3 and 8 otherwise; the name is the 8 bytes from
        ' there.
        eagName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetERinfo_Bytes(ByRef fieldData() As Byte, ByRef erName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        erName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEPSinfo_Bytes(ByRef fieldData() As Byte, ByRef epsName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        epsName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEIIinfo_Bytes(ByRef fieldData() As Byte, ByRef eiiName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        eiiName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetBFGinfo_Bytes(ByRef fieldData() As Byte, ByRef bfgName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        bfgName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEFGinfo_Bytes(ByRef fieldData() As Byte, ByRef efgName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        efgName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEDGinfo_Bytes(ByRef fieldData() As Byte, ByRef edgName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        ' fieldData must hold at least bytePos+8 bytes for the 8-byte read.
        edgName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEMMinfo_Bytes(ByRef fieldData() As Byte, ByRef emmName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        emmName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEOGinfo_Bytes(ByRef fieldData() As Byte, ByRef eogName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        eogName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEFMinfo_Bytes(ByRef fieldData() As Byte, ByRef efmName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        efmName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub


    Public Sub AFP_GetBCPinfo_Bytes(ByRef fieldData() As Byte, ByRef bcpName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        ' This reader uses the same 8-byte name read at the data start as the other readers in
        ' this region.
        bcpName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetBCFinfo_Bytes(ByRef fieldData() As Byte, ByRef bcfName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        bcfName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetECFinfo_Bytes(ByRef fieldData() As Byte, ByRef ecfName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        ecfName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub

    Public Sub AFP_GetEFNinfo_Bytes(ByRef fieldData() As Byte, ByRef efnName As String)
        Dim bytePos As Integer
        If fieldData(3) = &HD3 Then bytePos = 9 Else bytePos = 8
        ' Like every name reader here, this one assumes index 3 exists; an array shorter than 4
        ' bytes raises IndexOutOfRangeException at the test.
        efnName = ArrayB_GetString(fieldData, bytePos, 8)
    End Sub
#End Region

End Class
