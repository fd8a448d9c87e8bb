' Pulls values out of raw AFP record bytes for bar-code data descriptors, font pattern maps, font
' index entries, codepoint index entries, graphics data descriptors and mapping controls. It also
' turns numeric GOCA, IOCA and image-mapping codes into display strings, dash and hatch numbers,
' or 6x6 dot patterns. Each byte routine first picks its data start, 9 when byte 3 is &HD3 and 8
' otherwise. It then walks fixed-size or length-prefixed entries, builds multi-byte numbers with
' AFP_4BytesToLONG and hands results back through ByRef parameters. The lookup functions hold no
' state and can be called in any order.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

Partial Friend Class clsAFP

#Region "AFP Constants"

    '=== AFP Constants ======='
    Public Const MODCA_TRIP_ESI As Integer = &H50                    ' 1 Byte + Parmlist (Obsoleted in Table-Ref-3)
    Public Const MODCA_OT_CP As Integer = &H41                       ' 1 Byte
    Public Const MODCA_OT_CF As Integer = &H42                       ' 1 Byte
    Public Const GOCA_ORD_CCHST As Integer = &H83                    ' 1 Byte + N Bytes

#End Region

#Region "BDA Module"

    ''' <summary>
    ''' Reads a bar-code descriptor record into separate outputs: the human-readable-text flags, the
    ''' X and Y position, and a fresh array holding the trailing bar-code data bytes. bddTypeCode
    ''' decides how many bytes sit between the position fields and that data.
    ''' </summary>
    Public Sub AFP_GetBDAinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByVal bddTypeCode As Integer, ByRef bdaHRIpresent As Boolean, ByRef bdaHRIabove As Boolean, ByRef bdaHRIbelow As Boolean, ByRef code39HRIasterisk As Boolean, ByRef bdaPosX As Integer, ByRef bdaPosY As Integer, ByRef bdaBCdataBytes() As Byte, ByRef bdaBCdataNumBytes As Integer)

        Dim parmIndex As Integer
        Dim len As Integer

        ' When byte 3 is &HD3 the parameters start one byte later, at 9 instead of 8. Every byte
        ' routine in this file repeats this choice, so a change here must be made in all of them.
        If fieldData(3) = &HD3 Then
            parmIndex = 9
        Else
            parmIndex = 8
        End If

        ' The flags and positions are reset first so a caller that reuses variables never keeps
        ' values from an earlier record.
        bdaHRIpresent = False
        bdaHRIabove = False
        bdaHRIbelow = False
        code39HRIasterisk = False
        bdaPosX = 0
        bdaPosY = 0

        ' The first parameter byte holds the flags, and each one is tested as a character of the
        ' string AFP_Dec2Bin returns.
        Dim strBDAflags As String = AFP_Dec2Bin(fieldData(parmIndex), False)
        If Mid$(strBDAflags, 1, 1) = "1" Then bdaHRIpresent = True
        ' Characters 2 and 3 form one two-character field: "01" sets below, "10" sets above, and
        ' "00" or "11" leave both False.
        If Mid$(strBDAflags, 2, 2) = "01" Then bdaHRIbelow = True
        If Mid$(strBDAflags, 2, 2) = "10" Then bdaHRIabove = True
        If Mid$(strBDAflags, 4, 1) = "1" Then code39HRIasterisk = True

        ' X comes from parameter bytes 1–2 and Y from bytes 3–4, each padded with two zero bytes
        ' in front.
        bdaPosX = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 1), fieldData(parmIndex + 2), 16, False)
        bdaPosY = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 3), fieldData(parmIndex + 4), 16, False)
        ' Each type code moves parmIndex past its own extra bytes, so that parmIndex + 5 points at
        ' the bar-code data. Type codes not listed add nothing, and the data then begins right
        ' after the 5 flag and position bytes.
        Select Case bddTypeCode
            Case &H1C
                parmIndex = parmIndex + 10
            Case &H1D
                parmIndex = parmIndex + 5
            Case &H20
                parmIndex = parmIndex + 9
            Case &H1E
                ' For &H1E, bytes 9–10 past the start hold a length, and the skip grows by it; for
                ' example, a length of 4 makes the skip 6 + 4 = 10.
                len = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 9), fieldData(parmIndex + 10), 16, False)
                parmIndex = parmIndex + 6 + len
        End Select

        ' The data runs from parmIndex + 5 up to the record length. Example: start 9, type &H1D
        ' makes parmIndex 14, so the data begins at 19, and fieldLength 30 gives 30 - 14 - 5 = 11
        ' bytes, indexes 19 to 29.
        bdaBCdataNumBytes = fieldLength - parmIndex - 5
        ' The count is limited to what the array really holds past the data start, so a
        ' fieldLength larger than the buffer cannot push Array.Copy past its end.
        If bdaBCdataNumBytes > fieldData.Length - parmIndex - 5 Then
            bdaBCdataNumBytes = fieldData.Length - parmIndex - 5
        End If
        If bdaBCdataNumBytes < 0 Then
            bdaBCdataNumBytes = 0
        End If
        ' With a count of zero this is ReDim x(-1), which gives an empty array rather than
        ' Nothing, so callers can always read .Length.
        ReDim bdaBCdataBytes(bdaBCdataNumBytes - 1)
        If bdaBCdataNumBytes > 0 Then
            ' The copy is skipped for zero bytes, and the output array keeps exactly
            ' bdaBCdataNumBytes elements.
            Array.Copy(fieldData, parmIndex + 5, bdaBCdataBytes, 0, bdaBCdataNumBytes)
        End If

    End Sub

#End Region

#Region "GOCA Module"

    ''' <summary>
    ''' Codes 0 to 8 get a name, and any other value returns "Unknown Line-Type".
    ''' </summary>
    Public Function AFP_GetGOCALineTypeCodeString(ByVal gocaLineTypeCode As Integer) As String
        Dim retLineTypeString As String = "Unknown Line-Type"

        Select Case gocaLineTypeCode
            Case 0
                retLineTypeString = "Default (solid)"
            Case 1
                retLineTypeString = "Dotted Line"
            Case 2
                retLineTypeString = "Short Dashed Line"
            Case 3
                retLineTypeString = "Dash-Dot Line"
            Case 4
                retLineTypeString = "Double Dotted Line"
            Case 5
                retLineTypeString = "Long Dashed Line"
            Case 6
                retLineTypeString = "Dash-Double-Dot Line"
            Case 7
                retLineTypeString = "Solid Line"
            Case 8
                retLineTypeString = "Invisible Line"
        End Select

        Return retLineTypeString
    End Function

    ''' <summary>
    ''' Turns a line-type code into a small number following the names in the trailing comments.
    ''' Codes 4 and 5, and any code outside 0–8, fall back to 0, the solid value.
    ''' </summary>
    Public Function AFP_GetGOCALineTypeAsGDILineType(ByVal gocaLineTypeCode As Integer) As Integer
        Dim retGdiLineType As Integer = 0

        Select Case gocaLineTypeCode
            Case 0          '  Default (solid) - we'll use Solid as default
                retGdiLineType = 0 'Solid
            Case 1          'Dotted Line
                retGdiLineType = 2  ' Dot
            Case 2          'Short Dashed Line
                retGdiLineType = 1  ' Dash
            Case 3          'Dash-Dot Line
                retGdiLineType = 3  ' DashDot
            Case 4          'Double Dotted Line
                retGdiLineType = 0  ' Don't know what this would be...
            Case 5          'Long Dashed Line
                retGdiLineType = 0  ' Don't know what this would be...
            Case 6          'Dash-Double-Dot Line
                retGdiLineType = 4  ' DashDotDot
            Case 7          'Solid Line
                retGdiLineType = 0  ' Solid
            Case 8          'Invisible Line
                retGdiLineType = 5  ' Null
        End Select

        Return retGdiLineType
    End Function

    ''' <summary>
    ''' Returns a hatch number for a pattern code. Codes 0 and 16 both give 8, and the dot densities
    ''' 1–8 step up from 9 to 16.
    ''' </summary>
    Public Function AFP_GetGOCApatternTypeAsHatchStyle(ByVal gocaPatternTypeCode As Integer) As Integer
        Dim retHatchStyle As Integer = 0

        Select Case gocaPatternTypeCode
            Case 0  'Default
                retHatchStyle = 8
            Case 1  'Dot Pattern Density 88%   (Used to be BLACK)
                retHatchStyle = 9
            Case 2  'Dot Pattern Density 77%   (Used to be DK GRAY)
                retHatchStyle = 10
            Case 3  'Dot Pattern Density 66%   (Used to be GRAY++)
                retHatchStyle = 11
            Case 4  'Dot Pattern Density 55%   (Used to be GRAY+0)
                retHatchStyle = 12
            Case 5  'Dot Pattern Density 44 %   (Used to be GRAY+50)
                retHatchStyle = 13
            Case 6  'Dot Pattern Density 33%   (Used to be LT GRAY)
                retHatchStyle = 14
            Case 7  'Dot Pattern Density 22%   (Used to be DK WHITE)
                retHatchStyle = 15
            Case 8  'Dot Pattern Density 11%   (Used to be WHITE)
                retHatchStyle = 16
            Case 9  'Vertical Lines
                retHatchStyle = 1
            Case 10 'Horizontal Lines
                retHatchStyle = 0
            Case 11 'Diagonal Lines 1 (BtmLeft to TopRgt)
                retHatchStyle = 3
            Case 12 'Diagonal Lines 1 (BtmLeft to TopRgt)
                retHatchStyle = 7
            Case 13 'Diagonal Lines 1 (TopLeft to BtmRgt)
                retHatchStyle = 2
            Case 14 'Diagonal Lines 1 (TopLeft to BtmRgt)
                retHatchStyle = 6
            ' The empty branches for 15 and 64 return the starting value 0 without the message
            ' box, whereas unlisted codes show the box and then also return 0.
            Case 15 'No Fill
            Case 16 'Solid Fill
                retHatchStyle = 8
            Case 64 'Blank
            Case Else
                ' This blocks until the user closes the box, so an unknown code stops a batch run
                ' at this point.
                MsgBox("Unknown GOCA PatternType = " + CStr(gocaPatternTypeCode))
        End Select

        Return retHatchStyle
    End Function

    Public Function AFP_GetGOCAdirectionCodeString(ByVal gocaDirectionCode As Integer) As String
        Dim retDirectionCodeString As String = "Unknown Direction"

        Select Case gocaDirectionCode
            Case 0
                retDirectionCodeString = "Default"
            Case 1
                retDirectionCodeString = "Left-to-Right"
            Case 2
                retDirectionCodeString = "Top-to-Bottom"
            Case 3
                retDirectionCodeString = "Right-to-Left"
            Case 4
                retDirectionCodeString = "Bottom-to-Top"
        End Select

        Return retDirectionCodeString
    End Function

    ''' <summary>
    ''' Builds a 6x6 dot pattern as six rows of "0" and "1" characters, each row ending in vbCrLf,
    ''' so a known code gives 48 characters. The size comes back through retWidth and retHeight,
    ''' which start at 6.
    ''' </summary>
    Public Function GOCA_GetPatternBitString(ByVal patternDensityCode As Integer, ByRef retWidth As Integer, ByRef retHeight As Integer) As String
        Dim retBits As String = ""
        retWidth = 6  'init width
        retHeight = 6  'init height

        Select Case patternDensityCode
            ' Density follows the count of "1" cells: code 1 sets 32 of 36, code 5 is a
            ' checkerboard with 18, and code 8 sets only the top-left cell.
            Case 1
                retBits &= "111111" & vbCrLf
                retBits &= "111110" & vbCrLf
                retBits &= "111110" & vbCrLf
                retBits &= "111111" & vbCrLf
                retBits &= "110111" & vbCrLf
                retBits &= "110111" & vbCrLf
            Case 2
                retBits &= "000110" & vbCrLf
                retBits &= "111000" & vbCrLf
                retBits &= "110001" & vbCrLf
                retBits &= "110000" & vbCrLf
                retBits &= "000111" & vbCrLf
                retBits &= "001110" & vbCrLf
            Case 3
                retBits &= "110001" & vbCrLf
                retBits &= "100001" & vbCrLf
                retBits &= "000000" & vbCrLf
                retBits &= "001110" & vbCrLf
                retBits &= "001100" & vbCrLf
                retBits &= "000000" & vbCrLf
            Case 4
                retBits &= "000100" & vbCrLf
                retBits &= "000110" & vbCrLf
                retBits &= "000000" & vbCrLf
                retBits &= "100000" & vbCrLf
                retBits &= "110000" & vbCrLf
                retBits &= "000000" & vbCrLf
            Case 5
                retBits &= "101010" & vbCrLf
                retBits &= "010101" & vbCrLf
                retBits &= "101010" & vbCrLf
                retBits &= "010101" & vbCrLf
                retBits &= "101010" & vbCrLf
                retBits &= "010101" & vbCrLf
            Case 6
                retBits &= "100000" & vbCrLf
                retBits &= "100000" & vbCrLf
                retBits &= "000000" & vbCrLf
                retBits &= "000100" & vbCrLf
                retBits &= "000100" & vbCrLf
                retBits &= "000000" & vbCrLf
            Case 7
                retBits &= "100000" & vbCrLf
                retBits &= "000000" & vbCrLf
                retBits &= "000000" & vbCrLf
                retBits &= "000100" & vbCrLf
                retBits &= "000000" & vbCrLf
                retBits &= "000000" & vbCrLf
            Case 8
                retBits &= "100000" & vbCrLf
                retBits &= "000000" & vbCrLf
                retBits &= "000000" & vbCrLf
                retBits &= "000000" & vbCrLf
                retBits &= "000000" & vbCrLf
                retBits &= "000000" & vbCrLf
            ' An unknown code returns an empty string with width and height set to 0, which
            ' callers can test before they split the rows.
            Case Else 'Error - Unknown pattern density code
                retWidth = 0
                retHeight = 0
        End Select

        Return retBits
    End Function

    ''' <summary>
    ''' Codes 0 to 10 and 64 get a name, and anything else returns "Unknown Marker-Type".
    ''' </summary>
    Public Function AFP_GetGOCAmarkerTypeCodeString(ByVal gocaMarkerTypeCode As Integer) As String
        Dim retMarkerTypeCodeString As String = "Unknown Marker-Type"

        Select Case gocaMarkerTypeCode
            Case 0
                retMarkerTypeCodeString = "Default (cross)"
            Case 1
                retMarkerTypeCodeString = "Cross"
            Case 2
                retMarkerTypeCodeString = "Plus"
            Case 3
                retMarkerTypeCodeString = "Diamond"
            Case 4
                retMarkerTypeCodeString = "Square"
            Case 5
                retMarkerTypeCodeString = "6-Point Star"
            Case 6
                retMarkerTypeCodeString = "8-Point Star"
            Case 7
                retMarkerTypeCodeString = "Filled Diamond"
            Case 8
                retMarkerTypeCodeString = "Filled Square"
            Case 9
                retMarkerTypeCodeString = "Dot"
            Case 10
                retMarkerTypeCodeString = "Small Circle"
            Case 64
                retMarkerTypeCodeString = "Blank"
        End Select

        Return retMarkerTypeCodeString
    End Function

    ''' <summary>
    ''' Holds the same code set as AFP_GetGOCApatternTypeAsHatchStyle, so a code added there should
    ''' get a name here too. Unlisted codes return "Unknown Pattern-Type".
    ''' </summary>
    Public Function AFP_GetGOCApatternTypeCodeString(ByVal gocaPatternTypeCode As Integer) As String
        Dim retPatternTypeCodeString As String = "Unknown Pattern-Type"

        Select Case gocaPatternTypeCode
            Case 0
                retPatternTypeCodeString = "Default"
            Case 1
                retPatternTypeCodeString = "Dot Pattern Density 88%"
            Case 2
                retPatternTypeCodeString = "Dot Pattern Density 77%"
            Case 3
                retPatternTypeCodeString = "Dot Pattern Density 66%"
            Case 4
                retPatternTypeCodeString = "Dot Pattern Density 55%"
            Case 5
                retPatternTypeCodeString = "Dot Pattern Density 44%"
            Case 6
                retPatternTypeCodeString = "Dot Pattern Density 33%"
            Case 7
                retPatternTypeCodeString = "Dot Pattern Density 22%"
            Case 8
                retPatternTypeCodeString = "Dot Pattern Density 11%"
            Case 9
                retPatternTypeCodeString = "Vertical Lines"
            Case 10
                retPatternTypeCodeString = "Horizontal Lines"
            Case 11
                retPatternTypeCodeString = "Diagonal Lines 1 (BtmLeft to TopRgt)"
            Case 12
                retPatternTypeCodeString = "Diagonal Lines 1 (BtmLeft to TopRgt)"
            Case 13
                retPatternTypeCodeString = "Diagonal Lines 1 (TopLeft to BtmRgt)"
            Case 14
                retPatternTypeCodeString = "Diagonal Lines 1 (TopLeft to BtmRgt)"
            Case 15
                retPatternTypeCodeString = "No Fill"
            Case 16
                retPatternTypeCodeString = "Solid Fill"
            Case 64
                retPatternTypeCodeString = "Blank"
        End Select

        Return retPatternTypeCodeString
    End Function

#End Region

#Region "IOCA Module"

    ''' <summary>
    ''' Only the four listed codes get a name, and any other byte returns an empty string rather
    ''' than an "unknown" text.
    ''' </summary>
    Public Function AFP_GetIOCAcolorModelCodeString(ByVal colorModelCode As Byte) As String

        Dim retString As String = ""

        Select Case colorModelCode
            Case &H1
                retString = "RGB"
            Case &H2
                retString = "YCrCb"
            Case &H4
                retString = "CMYK"
            Case &HC
                retString = "YCbCr"
        End Select

        Return retString

    End Function

#End Region

#Region "CPI Module"

    ''' <summary>
    ''' Each output is one bit of the flags byte: &amp;H80 sets invalid, &amp;H40 sets don't-print
    ''' and &amp;H20 sets no-increment. For example, &amp;HA0 sets invalid and no-increment and
    ''' leaves don't-print False, and the lower five bits are ignored.
    ''' </summary>
    Private Sub AFP_GetCPIinfo_FlagsInfo(ByVal cpiCharFlags As Byte, ByRef charIsInvalid As Boolean, ByRef charDontPrint As Boolean, ByRef charNoIncrement As Boolean)

        charIsInvalid = CBool((cpiCharFlags And &H80) = &H80)
        charDontPrint = CBool((cpiCharFlags And &H40) = &H40)
        charNoIncrement = CBool((cpiCharFlags And &H20) = &H20)

    End Sub

#End Region

#Region "FNM Module"

    ''' <summary>
    ''' Reads one 8-byte pattern-map entry picked by its zero-based index and returns width, height
    ''' and offset. A start index at or beyond fieldLength sets all three to -1 rather than raising
    ''' an error.
    ''' </summary>
    Public Sub AFP_GetFNMinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByVal fnmEntryIndex As Integer, ByRef fnmPatternWidth As Integer, ByRef fnmPatternHeight As Integer, ByRef fnmPatternOffset As Long)

        Dim parmIndex As Integer
        If fieldData(3) = &HD3 Then
            parmIndex = 9
        Else
            parmIndex = 8
        End If
        ' Entries are 8 bytes each and follow one another. Example: start 9 and entry 2 give 9 +
        ' 16 = 25, so width comes from bytes 25–26, height from 27–28 and offset from 29–32.
        parmIndex = (fnmEntryIndex * 8) + parmIndex

        If parmIndex >= fieldLength Then    ' NOT found, so make sure code knows by setting field-length parms to -1
            fnmPatternWidth = -1
            fnmPatternHeight = -1
            fnmPatternOffset = -1
        Else
            ' The stored width and height are one less than the real size, so 1 is added; a stored
            ' 0 means 1 pel. The offset uses all four bytes, while width and height are padded
            ' with two zero bytes.
            fnmPatternWidth = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 0), fieldData(parmIndex + 1), 0, False) + 1
            fnmPatternHeight = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 2), fieldData(parmIndex + 3), 0, False) + 1
            fnmPatternOffset = AFP_4BytesToLONG(fieldData(parmIndex + 4), fieldData(parmIndex + 5), fieldData(parmIndex + 6), fieldData(parmIndex + 7), 0, False)
        End If

    End Sub
    ''' <summary>
    ''' Decodes every 8-byte pattern-map entry into three parallel arrays, using the same layout and
    ''' +1 adjustment as AFP_GetFNMinfo_Bytes.
    ''' </summary>
    Public Sub AFP_GetFNMinfoALL_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef fnmEntryCount As Integer, ByRef fnmPatternWidths() As Integer, ByRef fnmPatternHeights() As Integer, ByRef fnmPatternOffsets() As Long)

        Dim i As Integer
        Dim parmIndex As Integer
        Dim startParmIndex As Integer
        If fieldData(3) = &HD3 Then
            startParmIndex = 9
        Else
            startParmIndex = 8
        End If

        'Calculate count of entries
        fnmEntryCount = ((fieldLength - startParmIndex) \ 8)
        ' The count uses integer division, so a trailing part-entry is dropped: fieldLength 41
        ' with start 9 gives 32 \ 8 = 4. The arrays get count + 1 slots, and the last slot stays
        ' zero.
        ReDim fnmPatternWidths(fnmEntryCount)
        ReDim fnmPatternHeights(fnmEntryCount)
        ReDim fnmPatternOffsets(fnmEntryCount)

        ' Only indexes 0 to fnmEntryCount - 1 are filled, so callers should loop on the count and
        ' not on the array length.
        For i = 0 To fnmEntryCount - 1
            parmIndex = (i * 8) + startParmIndex
            fnmPatternWidths(i) = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 0), fieldData(parmIndex + 1), 0, False) + 1
            fnmPatternHeights(i) = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 2), fieldData(parmIndex + 3), 0, False) + 1
            fnmPatternOffsets(i) = AFP_4BytesToLONG(fieldData(parmIndex + 4), fieldData(parmIndex + 5), fieldData(parmIndex + 6), fieldData(parmIndex + 7), 0, False)
        Next

    End Sub

#End Region

#Region "GDD Module"
    ''' <summary>
    ''' Walks the parameters of a graphics data descriptor and reads only the &amp;HF6 scaling
    ''' parameter, setting the resolution in X and Y and the four window edges. When no &amp;HF6
    ''' parameter is present, none of the outputs are written and the caller's values stay as they
    ''' were.
    ''' </summary>
    Public Sub AFP_GetGDDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef gddWinDPIx As Integer, ByRef gddWinDPIy As Integer, ByRef gddWinLeft As Integer, ByRef gddWinRight As Integer, ByRef gddWinBottom As Integer, ByRef gddWinTop As Integer)

        Dim parmIndex As Integer
        Dim parmLen As Integer
        Dim parmID As Integer
        Dim retLeft As Double
        Dim retRight As Single
        Dim retBottom As Single
        Dim retTop As Single
        Dim dByte1Flags As String
        Dim byteMeasurementUnits As Byte

        If fieldData(3) = &HD3 Then
            parmIndex = 9
        Else
            parmIndex = 8
        End If

        ' Each parameter is an ID byte, a length byte and then that many body bytes. If several
        ' &HF6 parameters appear, the last one decides the outputs.
        Do While parmIndex < fieldLength
            parmID = fieldData(parmIndex)
            ' The length counts only the body, which is why the step at the end of the loop adds 2
            ' for the ID and length bytes.
            parmLen = fieldData(parmIndex + 1)

            If parmID = &HF7 Then    ' F7 (Set Field Specifications)

            End If

            If parmID = &HF6 Then    '(246) Coordinate System Scaling
                ' Within &HF6 the body starts at +2 with a flags byte, and the units byte sits at
                ' +5.
                dByte1Flags = AFP_Dec2Bin(fieldData(parmIndex + 2), False)  'Convert to binary string
                byteMeasurementUnits = fieldData(parmIndex + 5)
                ' When character 4 of the flags string is "1", a single value at +10/+11 serves as
                ' both X and Y resolution. Otherwise X and Y are read separately from +6/+7 and
                ' +8/+9.
                If Mid$(dByte1Flags, 4, 1) = "1" Then
                    retLeft = AFP_4BytesToLONG(0, 0, fieldData(parmIndex + 10), fieldData(parmIndex + 11), 0, False)
                    ' Example: Scale used is "Out of Cm" or "degrees OF 36.576" ("Out of" meaning the value divided by that number)
                    If byteMeasurementUnits = 1 Then
                        ' A units byte of 1 means per 10 centimetres: times 2.54 gives per 10
                        ' inches before the division; other unit codes are used as they are.
                        retLeft = retLeft * 2.54
                    End If
                    ' Example: a stored 1181 with units byte 1 becomes 1181 * 2.54 = 2999.74, then
                    ' 299.974 after the division, and CInt rounds it to 300.
                    retLeft = retLeft / 10                                   ' Divide by 10 because of "Out of" value
                    gddWinDPIx = CInt(retLeft)                               ' Assign retLeft value to ret DPIx
                    gddWinDPIy = gddWinDPIx
                Else
                    ' Same steps per axis as the single-value branch. Example: units byte 0 with
                    ' 1440 stored gives 1440 / 10 = 144 with no 2.54 factor.
                    retLeft = AFP_4BytesToLONG(0, 0, fieldData(parmIndex + 6), fieldData(parmIndex + 7), 0, False)
                    ' Example: Scale used is "Out of Cm" or "degrees OF 36.576" ("Out of" meaning the value divided by that number)
                    If byteMeasurementUnits = 1 Then
                        retLeft = retLeft * 2.54
                    End If
                    retLeft = retLeft / 10                                   ' Divide by 10 because of "Out of" value
                    gddWinDPIx = CInt(retLeft)                               ' Assign retLeft value to ret DPIx
                    retLeft = AFP_4BytesToLONG(0, 0, fieldData(parmIndex + 8), fieldData(parmIndex + 9), 0, False)
                    ' Example: Scale used is "Out of Cm" or "degrees OF 36.576" ("Out of" meaning the value divided by that number)
                    If byteMeasurementUnits = 1 Then
                        retLeft = retLeft * 2.54
                    End If
                    retLeft = retLeft / 10                                   ' Divide by 10 because of "Out of" value
                    gddWinDPIy = CInt(retLeft)                               ' Assign retLeft value to ret DPIy
                End If

                ' The four window edges are fixed at body offsets +12 to +19, two bytes each, in
                ' the order left, right, bottom, top. They are read in both branches.
                gddWinLeft = AFP_4BytesToLONG(0, 0, fieldData(parmIndex + 12), fieldData(parmIndex + 13), 16, False)   'IMP!:: only works because first byte is "00"
                gddWinRight = AFP_4BytesToLONG(0, 0, fieldData(parmIndex + 14), fieldData(parmIndex + 15), 16, False)  'IMP!:: only works because first byte is "00"
                gddWinBottom = AFP_4BytesToLONG(0, 0, fieldData(parmIndex + 16), fieldData(parmIndex + 17), 16, False) 'IMP!:: only works because first byte is "00"
                gddWinTop = AFP_4BytesToLONG(0, 0, fieldData(parmIndex + 18), fieldData(parmIndex + 19), 16, False)    'IMP!:: only works because first byte is "00"
            End If

            If parmID = &H21 Then    '(33) Include Coded Graphic ID
            End If

            ' This step is the only thing that moves the loop forward, so a length byte that
            ' points past the real data makes the next pass read beyond fieldLength.
            parmIndex = parmIndex + parmLen + 2
        Loop

    End Sub
#End Region

#Region "FNI Module"

    ''' <summary>
    ''' Collects the 8-byte GCGID string at the start of each 28-byte font index entry into
    ''' fniGCGIDarray and returns how many were read in fniGCGIDcount.
    ''' </summary>
    Public Sub AFP_GetFNIinfo_GCGIDarray_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef fniGCGIDarray() As String, ByRef fniGCGIDcount As Integer)
        Dim strGCGID As String
        Dim parmIndex As Integer
        If fieldData(3) = &HD3 Then
            parmIndex = 9
        Else
            parmIndex = 8
        End If

        Dim FNI_DataRepeatLen As Integer = 28
        Const FNI_GCGID_fieldLen As Integer = 8    'in bytes
        ' The array gets one slot more than the integer quotient because the loop also reads a
        ' trailing part-entry. Example: start 9 and fieldLength 100 give 91 \ 28 = 3, yet the loop
        ' reads at 9, 37, 65 and 93, filling 4 slots.
        Dim fniGCGIDarrayCount As Integer = (fieldLength - parmIndex) \ FNI_DataRepeatLen 'calc array size
        ReDim fniGCGIDarray(fniGCGIDarrayCount)

        fniGCGIDcount = 0
        ' The loop runs while an entry's first byte lies before fieldLength, and each pass
        ' advances by 28.
        Do While parmIndex < fieldLength
            fniGCGIDarray(fniGCGIDcount) = ArrayB_GetString(fieldData, parmIndex, FNI_GCGID_fieldLen)
            fniGCGIDcount += 1
            parmIndex = parmIndex + FNI_DataRepeatLen
        Loop

        ' The array is cut to the number actually read. With no entries it becomes a single slot
        ' holding Nothing, so callers must rely on fniGCGIDcount rather than the array length.
        If fniGCGIDcount > 0 Then
            ReDim Preserve fniGCGIDarray(fniGCGIDcount - 1)
        Else   'no repeating data 
            ReDim fniGCGIDarray(0)
        End If

    End Sub

#End Region

#Region "CPI Module"

    ''' <summary>
    ''' Splits codepoint index records into parallel arrays: an 8-byte GCGID, a flags byte at +8,
    ''' and a codepoint of 1 to 4 bytes at +9. cpdCodepointLength and the record stride
    ''' cpcCPIrepeatLength come from the caller.
    ''' </summary>
    Public Sub AFP_GetCPIinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByVal cpdCodepointLength As Integer, ByVal cpcCPIrepeatLength As Integer, ByRef cpiGCGIDarray() As String, ByRef cpiCodepointArray() As Integer, ByRef cpiFlagsArray() As Byte, ByRef cpiEntryCount As Integer)

        Dim maxCount As Integer
        Dim curParmIndex As Integer
        Dim parmIndex As Integer
        If fieldData(3) = &HD3 Then
            parmIndex = 9
        Else
            parmIndex = 8
        End If

        ' cpcCPIrepeatLength divides the data length here, so it must be nonzero. The arrays get
        ' one extra slot for the same part-entry reason as in the font index reader.
        maxCount = (fieldLength - parmIndex) \ cpcCPIrepeatLength
        ReDim cpiGCGIDarray(maxCount)
        ReDim cpiCodepointArray(maxCount)
        ReDim cpiFlagsArray(maxCount)
        cpiEntryCount = 0

        ' The codepoint width picks the loop. The codepoint bytes fill the trailing arguments of
        ' AFP_4BytesToLONG, and zero bytes pad the leading ones.
        Select Case cpdCodepointLength
            Case 1
                Do While parmIndex < fieldLength
                    cpiGCGIDarray(cpiEntryCount) = ArrayB_GetString(fieldData, parmIndex, 8)
                    cpiFlagsArray(cpiEntryCount) = fieldData(CInt(parmIndex + 8))
                    cpiCodepointArray(cpiEntryCount) = fieldData(CInt(parmIndex + 9))
                    cpiEntryCount += 1
                    parmIndex = parmIndex + cpcCPIrepeatLength
                Loop
            Case 2
                Do While parmIndex < fieldLength
                    cpiGCGIDarray(cpiEntryCount) = ArrayB_GetString(fieldData, parmIndex, 8)
                    cpiFlagsArray(cpiEntryCount) = fieldData(CInt(parmIndex + 8))
                    ' Example for width 2: with parmIndex 9, the flags come from byte 17 and the
                    ' codepoint from bytes 18–19, and the next entry starts at 9 +
                    ' cpcCPIrepeatLength.
                    cpiCodepointArray(cpiEntryCount) = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(CInt(parmIndex + 9 + 0)), fieldData(CInt(parmIndex + 9 + 1)), 0, False)
                    cpiEntryCount += 1
                    parmIndex = parmIndex + cpcCPIrepeatLength
                Loop
            Case 3
                Do While parmIndex < fieldLength
                    cpiGCGIDarray(cpiEntryCount) = ArrayB_GetString(fieldData, parmIndex, 8)
                    cpiFlagsArray(cpiEntryCount) = fieldData(CInt(parmIndex + 8))
                    cpiCodepointArray(cpiEntryCount) = AFP_4BytesToLONG(CByte(0), fieldData(CInt(parmIndex + 9 + 0)), fieldData(CInt(parmIndex + 9 + 1)), fieldData(CInt(parmIndex + 9 + 2)), 0, False)
                    cpiEntryCount += 1
                    parmIndex = parmIndex + cpcCPIrepeatLength
                Loop
            Case 4
                Do While parmIndex < fieldLength
                    cpiGCGIDarray(cpiEntryCount) = ArrayB_GetString(fieldData, parmIndex, 8)
                    cpiFlagsArray(cpiEntryCount) = fieldData(CInt(parmIndex + 8))
                    cpiCodepointArray(cpiEntryCount) = AFP_4BytesToLONG(fieldData(CInt(parmIndex + 9 + 0)), fieldData(CInt(parmIndex + 9 + 1)), fieldData(CInt(parmIndex + 9 + 2)), fieldData(CInt(parmIndex + 9 + 3)), 0, False)
                    cpiEntryCount += 1
                    parmIndex = parmIndex + cpcCPIrepeatLength
                Loop
            ' Any other width reads nothing and reports zero entries, and the arrays fall back to
            ' single slots below.
            Case Else
                cpiEntryCount = 0
        End Select

        ' Only the GCGID and codepoint arrays are trimmed to the count, while cpiFlagsArray keeps
        ' its maxCount + 1 slots. Index all three by cpiEntryCount.
        If cpiEntryCount > 0 Then
            ReDim Preserve cpiGCGIDarray(cpiEntryCount - 1)
            ReDim Preserve cpiCodepointArray(cpiEntryCount - 1)
        Else
            ReDim cpiGCGIDarray(0)
            ReDim cpiCodepointArray(0)
        End If

    End Sub

#End Region

#Region "FNI Module"

    ''' <summary>
    ''' Reads the metrics of one font index entry, chosen by its zero-based position gcgidNumber
    ''' among the 28-byte entries. No bound is checked, so the index must be below the entry count.
    ''' </summary>
    Public Sub AFP_GetFNIinfo_CharProps_Bytes(ByRef fieldData() As Byte, ByVal gcgidNumber As Integer, ByRef fniIncrement As Integer, ByRef fniAscender As Integer, ByRef fniDescender As Integer, ByRef fniFNMindex As Integer, ByRef fniASpace As Integer, ByRef fniBSpace As Integer, ByRef fniCSpace As Integer, ByRef fniBaselineOffset As Integer)

        Dim parmIndex As Integer
        If fieldData(3) = &HD3 Then
            parmIndex = 9
        Else
            parmIndex = 8
        End If
        Const FNI_DataRepeatLen As Integer = 28
        ' Example: start 9 and gcgidNumber 2 give 9 + 56 = 65, so the increment comes from bytes
        ' 73–74 and the baseline offset from bytes 91–92.
        parmIndex = parmIndex + (FNI_DataRepeatLen * gcgidNumber)

        ' Within an entry the increment is at +8, ascender +10, descender +12, pattern-map index
        ' +16, A, B and C spaces at +18, +20 and +22, and baseline offset +26. Bytes +14/+15 and
        ' +24/+25 are not read.
        fniIncrement = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 8), fieldData(parmIndex + 9), 0, False)
        fniAscender = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 10), fieldData(parmIndex + 11), 16, False)    'only works if first byte is "00"!
        fniDescender = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 12), fieldData(parmIndex + 13), 16, False)   'only works if first byte is "00"!
        ' This index is read unsigned and can serve as the entry number for AFP_GetFNMinfo_Bytes.
        fniFNMindex = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 16), fieldData(parmIndex + 17), 0, False)
        fniASpace = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 18), fieldData(parmIndex + 19), 16, False)    'only works if first byte is "00"!
        fniBSpace = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 20), fieldData(parmIndex + 21), 16, False)    'only works if first byte is "00"!
        fniCSpace = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 22), fieldData(parmIndex + 23), 16, False)    'only works if first byte is "00"!
        fniBaselineOffset = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 26), fieldData(parmIndex + 27), 16, False)   'only works if first byte is "00"!

    End Sub
    ''' <summary>
    ''' Does the work of AFP_GetFNIinfo_GCGIDarray_Bytes and AFP_GetFNIinfo_CharProps_Bytes for
    ''' every entry in one pass, filling nine parallel arrays with the same offsets.
    ''' </summary>
    Public Sub AFP_GetFNIinfo_All(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef fniGCGIDarray() As String, ByRef fniGCGIDcount As Integer, ByRef fniIncrements() As Integer, ByRef fniAscenders() As Integer, ByRef fniDescenders() As Integer, ByRef fniFNMindexes() As Integer, ByRef fniASpaces() As Integer, ByRef fniBSpaces() As Integer, ByRef fniCSpaces() As Integer, ByRef fniBaselineOffsets() As Integer)
        Dim strGCGID As String
        Dim FNI_DataRepeatLen As Integer = 28
        Const FNI_GCGID_fieldLen As Integer = 8    'in bytes
        Dim parmIndex As Integer
        If fieldData(3) = &HD3 Then
            parmIndex = 9
        Else
            parmIndex = 8
        End If

        ' Every array is sized quotient + 1 so that a trailing part-entry read by the loop still
        ' has a slot.
        Dim fniGCGIDarrayCount As Integer = (fieldLength - parmIndex) \ FNI_DataRepeatLen 'calc array size
        ReDim fniGCGIDarray(fniGCGIDarrayCount)
        ReDim fniIncrements(fniGCGIDarrayCount)
        ReDim fniAscenders(fniGCGIDarrayCount)
        ReDim fniDescenders(fniGCGIDarrayCount)
        ReDim fniFNMindexes(fniGCGIDarrayCount)
        ReDim fniASpaces(fniGCGIDarrayCount)
        ReDim fniBSpaces(fniGCGIDarrayCount)
        ReDim fniCSpaces(fniGCGIDarrayCount)
        ReDim fniBaselineOffsets(fniGCGIDarrayCount)

        fniGCGIDcount = 0
        ' Each pass reads every field of one 28-byte entry, so the field offsets must stay in step
        ' with AFP_GetFNIinfo_CharProps_Bytes.
        Do While parmIndex < fieldLength
            fniGCGIDarray(fniGCGIDcount) = ArrayB_GetString(fieldData, parmIndex, FNI_GCGID_fieldLen)
            fniIncrements(fniGCGIDcount) = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 8), fieldData(parmIndex + 9), 0, False)
            fniAscenders(fniGCGIDcount) = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 10), fieldData(parmIndex + 11), 16, False)                'only works if first byte is "00"!
            fniDescenders(fniGCGIDcount) = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 12), fieldData(parmIndex + 13), 16, False)               'only works if first byte is "00"!
            fniFNMindexes(fniGCGIDcount) = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 16), fieldData(parmIndex + 17), 0, False)
            fniASpaces(fniGCGIDcount) = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 18), fieldData(parmIndex + 19), 16, False)                'only works if first byte is "00"!
            fniBSpaces(fniGCGIDcount) = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 20), fieldData(parmIndex + 21), 16, False)                'only works if first byte is "00"!
            fniCSpaces(fniGCGIDcount) = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 22), fieldData(parmIndex + 23), 16, False)                'only works if first byte is "00"!
            fniBaselineOffsets(fniGCGIDcount) = AFP_4BytesToLONG(CByte(0), CByte(0), fieldData(parmIndex + 26), fieldData(parmIndex + 27), 16, False)  'only works if first byte is "00"!
            fniGCGIDcount += 1
            parmIndex = parmIndex + FNI_DataRepeatLen
        Loop

        ' Only the GCGID array is trimmed, and the eight metric arrays keep their extra slots.
        ' Loop on fniGCGIDcount, not on any array's length.
        If fniGCGIDcount > 0 Then
            ReDim Preserve fniGCGIDarray(fniGCGIDcount - 1)
        Else
            ReDim fniGCGIDarray(0)
        End If

    End Sub

#End Region

#Region "IMM Module"

    ''' <summary>
    ''' Maps the listed compression bytes to names, and anything else returns "UNKNOWN".
    ''' </summary>
    Public Function AFP_GetIOCAencodingString(ByVal iocaEncoding As Byte) As String
        Dim retEncodingString As String

        Select Case iocaEncoding
            Case &H1
                retEncodingString = "IBM Modified Modified READ"
            Case &H3
                retEncodingString = "None"
            Case &H6
                retEncodingString = "RL-4"
            Case &H8
                retEncodingString = "ABIC"
            Case &HA
                retEncodingString = "Concatenated ABIC"
            Case &HB
                retEncodingString = "IBM Color Compression"
            Case &HD
                retEncodingString = "TIFF LZW"
            Case &H20
                retEncodingString = "Solid Fill Rectangle"
            Case &H80
                retEncodingString = "Group3 1-Dimensional Modified Huffman"
            Case &H81
                retEncodingString = "Group3 2-Dimensional Modified READ"
            Case &H82
                retEncodingString = "Group4 2-Dimensional Modified Modified READ"
            Case &H83
                retEncodingString = "JPEG"
            Case Else
                retEncodingString = "UNKNOWN"
        End Select

        Return retEncodingString
    End Function

#End Region

#Region "MPO Module"

    ''' <summary>
    ''' Only the eight listed mapping bytes get a name, and any other value returns an empty string.
    ''' </summary>
    Public Function AFP_GetImageMappingCodeString(ByVal mappingTypeCode As Byte) As String
        Dim retImgMappingString As String = ""

        Select Case mappingTypeCode
            Case &H0
                retImgMappingString = "Position"
            Case &H10
                retImgMappingString = "Position and Trim"
            Case &H20
                retImgMappingString = "Scale to Fit"
            Case &H30
                retImgMappingString = "Center and Trim"
            Case &H41
                retImgMappingString = "Point to Pel"
            Case &H42
                retImgMappingString = "Point to Pel with Double-Dot"
            Case &H50
                retImgMappingString = "Replicate and Trim"
            Case &H60
                retImgMappingString = "Scale to Fill"
        End Select

        Return retImgMappingString
    End Function

#End Region

#Region "MBC Module"

    ''' <summary>
    ''' Reads the mapping type from a bar-code mapping record by passing the parameter start, moved
    ''' 2 bytes further, to AFPtrip_GetMAOinfo_Bytes, which sets barcodeMappingTypeCode.
    ''' </summary>
    Public Sub AFP_GetMBCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef barcodeMappingTypeCode As Byte)

        Dim parmIndex As Integer
        If fieldData(3) = &HD3 Then
            parmIndex = 9
        Else
            parmIndex = 8
        End If

        ' The first two parameter bytes are skipped, so the reader starts at index 11 or 10
        ' depending on byte 3.
        AFPtrip_GetMAOinfo_Bytes(fieldData, parmIndex + 2, barcodeMappingTypeCode)

    End Sub

#End Region

End Class
