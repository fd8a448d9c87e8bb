Option Strict Off
Option Explicit On

Imports System.io


Partial Friend Class clsAFP

    ''' <summary>
    ''' The values 75 and 76 are the same ones that AFP_GetOBDinfo_Bytes matches for its OMU and OAS
    ''' triplets, though that method writes the literals rather than these constants.
    ''' </summary>
    Public Const MODCA_TRIP_OMU As Integer = 75
    Public Const MODCA_TRIP_OAS As Integer = 76
    Public Const MODCA_TRIP_PPM As Integer = 39
    Public Const GOCA_ORD_CRLINE As Integer = 161
    Public Const IOCA_FIELD_TIP As Integer = 181

    ''' <summary>
    ''' Builds a complete ICP structured field. Each of the six cell values is split by
    ''' AFP_4BytesFromLONG, and only the last two bytes it returns are appended. The data is
    ''' therefore 12 bytes, two per value, in the order X, Y, width, height, fill width and fill
    ''' height. AFP_CreateFieldPrefix then builds a prefix for AFP_ICP from that data, and the
    ''' prefix is placed in front of it.
    ''' </summary>
    Public Function AFP_BuildICPstring(ByVal icpCellXpos As Integer, ByVal icpCellYpos As Integer, ByVal icpCellWidth As Integer, ByVal icpCellHeight As Integer, ByVal icpCellFillWidth As Integer, ByVal icpCellFillHeight As Integer) As String

        Dim pre As String
        Dim field As String = ""
        Dim byteA As Byte
        Dim byteB As Byte
        Dim byte1 As Byte
        Dim byte2 As Byte

        ' byteA and byteB are reset before each split but are never appended, so any part of a
        ' value beyond what the last two output bytes hold is dropped from the field.
        byteA = 0
        byteB = 0
        Call AFP_4BytesFromLONG(icpCellXpos, byteA, byteB, byte1, byte2)
        field = field & Chr(byte1) & Chr(byte2)

        byteA = 0
        byteB = 0
        Call AFP_4BytesFromLONG(icpCellYpos, byteA, byteB, byte1, byte2)
        field = field & Chr(byte1) & Chr(byte2)

        byteA = 0
        byteB = 0
        Call AFP_4BytesFromLONG(icpCellWidth, byteA, byteB, byte1, byte2)
        field = field & Chr(byte1) & Chr(byte2)

        byteA = 0
        byteB = 0
        Call AFP_4BytesFromLONG(icpCellHeight, byteA, byteB, byte1, byte2)
        field = field & Chr(byte1) & Chr(byte2)

        byteA = 0
        byteB = 0
        Call AFP_4BytesFromLONG(icpCellFillWidth, byteA, byteB, byte1, byte2)
        field = field & Chr(byte1) & Chr(byte2)

        byteA = 0
        byteB = 0
        Call AFP_4BytesFromLONG(icpCellFillHeight, byteA, byteB, byte1, byte2)
        field = field & Chr(byte1) & Chr(byte2)

        ' The prefix is built only after all six values are appended, because it is given the
        ' finished data string.
        pre = AFP_CreateFieldPrefix(AFP_ICP, field)
        AFP_BuildICPstring = pre & field

    End Function

    ''' <summary>
    ''' Divides by a value just under 2.54 centimetres per inch. For example, 5.08 cm gives roughly
    ''' 2.0 inches, slightly above exactly 2.
    ''' </summary>
    Public Function AFP_Cm2In(ByVal NumCentimeters As Double) As Double
        AFP_Cm2In = NumCentimeters / 2.53999998
    End Function

    ''' <summary>
    ''' Reads the fixed part of a CPC field: an 8-byte default character name, then one byte each
    ''' for the CPI repeating-group length, the space character section number and the space
    ''' character value. The byte right after the name, at data offset 8, is skipped.
    ''' </summary>
    Public Sub AFP_GetCPCinfo_Bytes(ByRef fieldData() As Byte, ByRef cpcDefaultCharName As String, ByRef cpcSpaceCharSectionNum As Integer, ByRef cpcSpaceCharVal As Integer, ByRef cpcCPIrepeatLength As Integer)

        Dim fieldDataOffset As Integer

        ' Every method here that takes fieldData makes the same test. When byte 3 of the record is
        ' 211, the field data begins at index 9, otherwise at index 8, and all later indexes are
        ' counted from that start.
        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        'get repeating CPI group
        cpcDefaultCharName = ArrayB_GetString(fieldData, fieldDataOffset, 8)

        cpcCPIrepeatLength = fieldData(fieldDataOffset + 9) '1 byte

        cpcSpaceCharSectionNum = fieldData(fieldDataOffset + 10) '1 byte
        cpcSpaceCharVal = fieldData(fieldDataOffset + 11) '1 byte

    End Sub

    ''' <summary>
    ''' Reads the GCGID length, the number of code points and the code point length from a CPD
    ''' field.
    ''' </summary>
    Public Sub AFP_GetCPDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef cpdCodePointCount As Integer, ByRef cpdCodepointLength As Integer, ByRef cpdGCGIDlength As Integer)

        Dim fieldDataOffset As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        ' The GCGID length is a 2-byte value at data bytes 32-33, and the code point count is a
        ' 4-byte value at 34-37. Each is assembled by AFP_4BytesToLONG, with zeros passed for the
        ' unused high bytes.
        cpdGCGIDlength = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 32), fieldData(fieldDataOffset + 33))
        cpdCodePointCount = AFP_4BytesToLONG(fieldData(fieldDataOffset + 34), fieldData(fieldDataOffset + 35), fieldData(fieldDataOffset + 36), fieldData(fieldDataOffset + 37))
        ' When fieldLength is below data start plus 44, the field has no usable byte 42 and the
        ' length defaults to 1. Otherwise only the low four bits of byte 42 are kept; for example,
        ' a byte of 34 gives 34 Mod 16 = 2.
        If fieldLength < 44 + fieldDataOffset Then
            cpdCodepointLength = 1
        Else
            cpdCodepointLength = fieldData(fieldDataOffset + 42) Mod 16
        End If

    End Sub

    ''' <summary>
    ''' Decodes an FNC field into the font's technology code, maximum character box, resolution,
    ''' pattern alignment, pattern data size and the repeating-group lengths of the related font
    ''' fields. fieldLength is compared against absolute indexes into fieldData, so it counts the
    ''' record from index 0, not just the data.
    ''' </summary>
    Public Sub AFP_GetFNCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef fncMaxW As Integer, ByRef fncMaxH As Integer, ByRef fncDPIx As Integer, ByRef fncDPIy As Integer, ByRef fncByteAlignment As Integer, ByRef fncFNORepLen As Integer, ByRef fncFNIRepLen As Integer, ByRef fncFNPRepLen As Integer, ByRef fncFNMRepLen As Integer, ByRef fncFNNRepLen As Integer, ByRef PatternsDataSize As Integer, ByRef fncFontTechnologyCode As Byte)


        Dim fieldDataOffset As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        Dim ix As Byte
        Dim iy As Byte
        Dim ux As Integer
        Dim uy As Integer
        Dim FncBytes As Byte
        Dim FncBits As String
        Dim fwx As Integer
        Dim fwy As Integer
        Dim PointsPerUnitBaseX As Integer
        Dim PointsPerUnitBaseY As Integer
        Dim FncUnitBase As Integer

        fncFontTechnologyCode = fieldData(fieldDataOffset + 1) '1 byte
        FncBytes = fieldData(fieldDataOffset + 3) '1 byte
        FncBits = AFP_Dec2Bin(FncBytes, False)

        fncMaxW = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 10), fieldData(fieldDataOffset + 11))
        fncMaxH = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 12), fieldData(fieldDataOffset + 13))
        ' For technology code 5, both maximum dimensions are stored one less than the value
        ' returned, so 1 is added; a stored width of 63 becomes 64.
        If fncFontTechnologyCode = 5 Then 'descriptors are 1 less for this format font
            fncMaxW = fncMaxW + 1
            fncMaxH = fncMaxH + 1
        End If


        fncFNORepLen = fieldData(fieldDataOffset + 14) '1 byte
        fncFNIRepLen = fieldData(fieldDataOffset + 15) '1 byte
        fncFNPRepLen = fieldData(fieldDataOffset + 20) '1 byte
        fncFNMRepLen = fieldData(fieldDataOffset + 21) '1 byte
        ' The FNN repeating-group length is read only when data byte 35 lies inside the record. A
        ' result of 0 therefore also covers a record too short to hold it.
        If fieldLength > (35 + fieldDataOffset) Then
            fncFNNRepLen = fieldData(fieldDataOffset + 35)  '1 byte
        Else
            fncFNNRepLen = 0
        End If

        '7=64 byte; 5=32 byte; 4=16 byte; 3=8 byte; 2=4 byte; 1=2 byte; 0=1 byte
        fncByteAlignment = fieldData(fieldDataOffset + 16)
        ' The stored byte is an exponent: 3 gives 2^3 = 8 and 0 gives 1, matching the table above.
        ' The Double produced by ^ is converted to Integer implicitly because Option Strict is
        ' off.
        fncByteAlignment = 2 ^ fncByteAlignment

        ' Technology code 5 stores the pattern data size as 3 bytes at data bytes 17-19; every
        ' other code uses 4 bytes at 28-31.
        If fncFontTechnologyCode = 5 Then 'Uses increased length field
            PatternsDataSize = AFP_4BytesToLONG(0, fieldData(fieldDataOffset + 17), fieldData(fieldDataOffset + 18), fieldData(fieldDataOffset + 19))
        Else
            PatternsDataSize = AFP_4BytesToLONG(fieldData(fieldDataOffset + 28), fieldData(fieldDataOffset + 29), fieldData(fieldDataOffset + 30), fieldData(fieldDataOffset + 31))
        End If

        'unit base
        ix = fieldData(fieldDataOffset + 4)
        iy = fieldData(fieldDataOffset + 5)
        ' When a unit-base byte is 0, the stored unit count is divided by 10 to give the
        ' resolution; any other byte leaves the count as it is.
        If ix = 0 Then
            PointsPerUnitBaseX = 10
        Else
            PointsPerUnitBaseX = 1
        End If
        If iy = 0 Then
            PointsPerUnitBaseY = 10
        Else
            PointsPerUnitBaseY = 1
        End If

        ux = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 6), fieldData(fieldDataOffset + 7))
        ' For example, ix = 0 with a stored 2400 gives 2400 / 10 = 240. The division yields a
        ' Double, which is rounded when stored in the Integer output.
        If ix = 2 Then 'metric: 10 units per centimetre
            fncDPIx = 0
        Else
            fncDPIx = ux / PointsPerUnitBaseX
        End If

        uy = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 8), fieldData(fieldDataOffset + 9))
        If iy = 2 Then 'metric: 10 units per centimetre
            fncDPIy = 0
        Else
            fncDPIy = uy / PointsPerUnitBaseY
        End If

        'fontwidth in pt10 (longs, mbcs)
        If (fieldLength - 1) >= (fieldDataOffset + 25) Then
            fwx = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 24), fieldData(fieldDataOffset + 25))
            fwx = fwx \ 10
            fwy = fwx
            If (fieldLength - 1) >= (fieldDataOffset + 27) Then
                fwy = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 24), fieldData(fieldDataOffset + 25))
                fwy = fwy \ 10
            End If
        End If

    End Sub

    ''' <summary>
    ''' Computes how many bytes of font information come before the font data in the first FNG of an
    ''' outline font. The result is 8, plus the general section length, plus, for fonts that are not
    ''' PFB, the name-keyed section length that follows the general section. For example, a general
    ''' section of 100 and a name-keyed section of 38 give 8 + 100 + 38 = 146.
    ''' </summary>
    Public Sub AFP_GetFNGinfo_OutlineFirstFNG(ByRef fieldData() As Byte, ByVal fontIsPFB As Boolean, ByRef lengthOfFontInfoBeforeData As Integer)

        '37-5 X'96' Character Rotation
        '38 X'FB' Count of Units in Em Space (11)
        '0 X'0384' Count of Units in Em Space (900)
        '32-29 X'01' Unit Definitions
        '0 X'01' Point Size Units
        '0 X'01' Vector Units
        '1 X'0001' Point Size Units per Unit Base
        '2 X'0001' Vector Units per Unit Base
        '49-38 X'0016' Length of CID-Keyed Section (22)
        '86-51 X'00000064' Length of General Section (100)
        '30 X'0000000A' Size Increase Rounding Value
        '34 X'00000414' Font Coordinate Page Width (1044)
        '38 X'00000498' Font Coordinate Page Height (1176)
        '44 X'FF' Font Metric Definition Method
        '45 X'01' Length of CID/Code Page Name (1)
        '46 X'F8F100' CID/Code Page Name (xF8F100)
        '50 X'00000026' Length of Name-Keyed Section (38)
        '70 X'00000000' Length of Font Pattern Section (0)

        Dim fieldDataOffset As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        Dim generalSectionLength As Integer
        Dim namekeyedSectionLength As Integer

        ' Only two bytes are read for each section length: data bytes 8-9 for the general section,
        ' and the two bytes at the same place shifted by the general section length for the
        ' name-keyed section.
        generalSectionLength = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 8), fieldData(fieldDataOffset + 9))
        namekeyedSectionLength = 0
        ' For PFB fonts, the name-keyed length stays 0 and adds nothing to the result.
        If fontIsPFB = False Then 'i.e. font is CID-Keyed
            namekeyedSectionLength = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 8 + generalSectionLength), fieldData(fieldDataOffset + 9 + generalSectionLength))
        End If

        lengthOfFontInfoBeforeData = 8 + generalSectionLength + namekeyedSectionLength


    End Sub

    ''' <summary>
    ''' Reads an FND field: a 32-byte face name, then weight and width class bytes. Three 2-byte
    ''' sizes are stored in tenths (maximum at 34-35, nominal at 36-37, minimum at 38-39), so a
    ''' stored 120 becomes 12.0. A 2-byte flag word follows at data bytes 64-65.
    ''' </summary>
    Public Sub AFP_GetFNDinfo_Bytes(ByRef fieldData() As Byte, ByRef fndFaceName As String, ByRef fndWeightClassCode As Integer, ByRef fndWidthClassCode As Integer, ByRef fndNominalVerticalSize As Double, ByRef fndItalic As Boolean, ByRef fndUnderlined As Boolean, ByRef fndHollow As Boolean, ByRef fndOverStruck As Boolean, ByRef fndMaxVerticalSize As Double, ByRef fndMinVerticalSize As Double)

        Dim fieldDataOffset As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        Dim fndFlags As Integer

        fndFaceName = ArrayB_GetString(fieldData, fieldDataOffset, 32)
        fndWeightClassCode = fieldData(fieldDataOffset + 32) '1 byte
        fndWidthClassCode = fieldData(fieldDataOffset + 33) '1 byte
        fndNominalVerticalSize = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 36), fieldData(fieldDataOffset + 37)) / 10
        fndMaxVerticalSize = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 34), fieldData(fieldDataOffset + 35)) / 10
        fndMinVerticalSize = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 38), fieldData(fieldDataOffset + 39)) / 10

        'Flags	A set of bit flags specifying attributes of the font:
        '   Bit
        '   *~~~*~~~~~~~~~~~~~~~~~~~~~~~*
        '   |	Value	|		Meaning				|
        '   |	0	| the font is an Italic font	    |
        '   |	1	| the font is an Underline font    	|
        '   |	2	| the font is an Hollow font	    |
        '   |	3	| the font is an OverStruck font	|
        '   |4-31	| reserved (must be zero)	        |
        '   *~~~*~~~~~~~~~~~~~~~~~~~~~~~*

        fndFlags = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 64), fieldData(fieldDataOffset + 65))
        'test fncFlags in binary
        fndItalic = False
        fndUnderlined = False
        fndHollow = False
        fndOverStruck = False
        ' The flag word is peeled one bit at a time, starting from the lowest: test the low bit,
        ' clear it, then halve. For example, flags of 5 (binary 101) set Italic and Hollow but not
        ' Underlined or OverStruck. Bits above the fourth are ignored.
        If (fndFlags Mod 2) = 1 Then fndItalic = True : fndFlags = fndFlags - 1
        fndFlags = fndFlags \ 2
        If (fndFlags Mod 2) = 1 Then fndUnderlined = True : fndFlags = fndFlags - 1
        fndFlags = fndFlags \ 2
        If (fndFlags Mod 2) = 1 Then fndHollow = True : fndFlags = fndFlags - 1
        fndFlags = fndFlags \ 2
        If (fndFlags Mod 2) = 1 Then fndOverStruck = True : fndFlags = fndFlags - 1
        fndFlags = fndFlags \ 2


    End Sub

    ''' <summary>
    ''' Turns FNN codes into display text. Only character ID format 2 and technology types 3 and 5
    ''' are recognised; any other value yields "Unknown".
    ''' </summary>
    Public Sub AFP_GetFNNcodeStrings(ByVal fnnCharIDformatCode As Integer, ByVal fnnTechnologyTypeCode As Integer, ByRef retCharIDformatString As String, ByRef retTechnologyTypeString As String)

        Select Case fnnCharIDformatCode
            Case 2 : retCharIDformatString = "EBCDIC"
            Case Else : retCharIDformatString = "Unknown"
        End Select

        Select Case fnnTechnologyTypeCode
            Case 3 : retTechnologyTypeString = "ASCII Char Name for PFB fonts"
            Case 5 : retTechnologyTypeString = "CMAP binary code point for CID-Keyed fonts"
            Case Else : retTechnologyTypeString = "Unknown"
        End Select

    End Sub

    ''' <summary>
    ''' Reads the first two data bytes of an FNN field; the codes can be passed to
    ''' AFP_GetFNNcodeStrings for display. fieldLength is not used.
    ''' </summary>
    Public Sub AFP_GetFNNinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef fnnCharIDformatCode As Integer, ByRef fnnTechnologyTypeCode As Integer)

        Dim fieldDataOffset As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        fnnCharIDformatCode = fieldData(fieldDataOffset) '1 byte
        fnnTechnologyTypeCode = fieldData(fieldDataOffset + 1) '1 byte

    End Sub

    ''' <summary>
    ''' Reads only the first group of a CFI field. It takes 8-byte character set and code page
    ''' names, 2-byte point size and horizontal scale factor at data bytes 16-19, and one byte at
    ''' 24. Bytes 20-23 are skipped.
    ''' </summary>
    Public Sub AFP_GetCFIinfo_Bytes(ByRef fieldData() As Byte, ByRef cfiCharSetName As String, ByRef cfiCodePageName As String, ByRef outlinePtSize As Integer, ByRef outlineHScaleFactor As Integer, ByRef doublebyteRasterSection As Integer)

        Dim fieldDataOffset As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        cfiCharSetName = ArrayB_GetString(fieldData, fieldDataOffset, 8)
        cfiCodePageName = ArrayB_GetString(fieldData, fieldDataOffset + 8, 8)

        outlinePtSize = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 16), fieldData(fieldDataOffset + 17))
        outlineHScaleFactor = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 18), fieldData(fieldDataOffset + 19))

        doublebyteRasterSection = fieldData(fieldDataOffset + 24)

    End Sub

    ''' <summary>
    ''' The IMM name is the first 8 data bytes; no triplets are examined.
    ''' </summary>
    Public Sub AFP_GetIMMinfo_Bytes(ByRef fieldData() As Byte, ByRef immName As String)

        Dim fieldDataOffset As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        immName = ArrayB_GetString(fieldData, fieldDataOffset, 8)

    End Sub

    ''' <summary>
    ''' Works like the IMM reader: the BMM name is the first 8 data bytes, and no triplets are
    ''' examined.
    ''' </summary>
    Public Sub AFP_GetBMMinfo_Bytes(ByRef fieldData() As Byte, ByRef bmmName As String)

        Dim fieldDataOffset As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        bmmName = ArrayB_GetString(fieldData, fieldDataOffset, 8)

    End Sub

    ''' <summary>
    ''' Reads a BMO field: the 8-byte name, then the triplets after it. An FQN triplet of type 1
    ''' replaces the name. Each NOP is appended on a new line, so a non-empty comment starts with a
    ''' line break. An ODT fills the date and time, and a later ODT overwrites an earlier one.
    ''' </summary>
    Public Sub AFP_GetBMOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bmoName As String, ByRef bmoComment As String, ByRef bmoDateStamp As String, ByRef bmoTimeStamp As String)

        Dim fieldDataOffset As Integer
        Dim trip As Integer
        Dim tripLength As Integer

        Dim bmoString As String
        Dim fqType As Integer
        Dim BMOnopString As String

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        bmoName = ArrayB_GetString(fieldData, fieldDataOffset, 8)
        bmoComment = ""
        bmoDateStamp = ""
        bmoTimeStamp = ""

        bmoString = ""
        BMOnopString = ""

        fieldDataOffset = fieldDataOffset + 8
        ' The loop walks triplets by absolute index. AFPfield_ReadTriplet_Bytes returns the ID and
        ' length at the current index, and the index then advances by that length. A length of
        ' zero or less would never advance the index, so it ends the loop.
        Do Until fieldDataOffset >= fieldLength
            'code does not check if there are more triplets than BNGs
            AFPfield_ReadTriplet_Bytes(fieldData, fieldDataOffset, trip, tripLength)
            If tripLength <= 0 Then Exit Do
            Select Case trip
                Case 2 'FQN
                    Call AFPtrip_GetFQNinfo_Bytes(fieldData, fieldDataOffset, bmoString, fqType, 0)
                    If fqType = 1 Then bmoName = bmoString 'AFP resource name (BMM name)
                Case 101 'NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, fieldDataOffset, BMOnopString)
                    bmoComment = bmoComment & vbNewLine & BMOnopString
                Case 98 'ODT
                    AFPtrip_GetODTinfo_Bytes(fieldData, fieldDataOffset, bmoDateStamp, bmoTimeStamp)
            End Select
            fieldDataOffset = fieldDataOffset + tripLength
        Loop

    End Sub

    'The BPS must be referenced in a Begin Document (BDT) or 
    '    End Document File Index (EDI) structured field. A BPS can
    '    reference Image Objects (IObj) and Include Page Overlay (IPO), see PSEGCTL
    '    BPS context specifications below.
    Public Sub AFP_GetBPSinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bpsName As String, ByRef bpsComment As String, ByRef bpsDateStamp As String, ByRef bpsTimeStamp As String)

        Dim fieldDataOffset As Integer
        Dim trip As Integer
        Dim tripLength As Integer

        Dim strNOPinfo As String

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        ' Unlike the BMO and BBC readers, this one does not match FQN triplets. The name therefore
        ' stays the first 8 data bytes, and only NOP comments and the ODT date and time are taken
        ' from the triplets.
        bpsName = ArrayB_GetString(fieldData, fieldDataOffset, 8)  'BPG name
        bpsComment = ""
        bpsDateStamp = ""
        bpsTimeStamp = ""

        strNOPinfo = ""

        fieldDataOffset = fieldDataOffset + 8
        Do Until fieldDataOffset >= fieldLength
            AFPfield_ReadTriplet_Bytes(fieldData, fieldDataOffset, trip, tripLength)
            If tripLength <= 0 Then Exit Do
            Select Case trip
                Case 101 'NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, fieldDataOffset, strNOPinfo)
                    bpsComment = bpsComment & vbNewLine & strNOPinfo
                Case 98 'ODT
                    AFPtrip_GetODTinfo_Bytes(fieldData, fieldDataOffset, bpsDateStamp, bpsTimeStamp)
            End Select
            fieldDataOffset = fieldDataOffset + tripLength
        Loop

    End Sub

    ''' <summary>
    ''' Reads a BBC field the same way AFP_GetBMOinfo_Bytes reads a BMO field. The 8-byte name is
    ''' replaced by an FQN triplet of type 1, NOP text is appended line by line, and an ODT fills
    ''' the date and time.
    ''' </summary>
    Public Sub AFP_GetBBCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bbcName As String, ByRef bbcComment As String, ByRef bbcDateStamp As String, ByRef bbcTimeStamp As String)

        Dim fieldDataOffset As Integer
        Dim trip As Integer
        Dim tripLength As Integer

        Dim retFQNstring As String
        Dim retFQNtype As Integer
        Dim BBCnopString As String

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        bbcName = ArrayB_GetString(fieldData, fieldDataOffset, 8)
        bbcComment = ""
        bbcDateStamp = ""
        bbcTimeStamp = ""

        retFQNstring = ""
        BBCnopString = ""

        fieldDataOffset = fieldDataOffset + 8
        Do Until fieldDataOffset >= fieldLength
            'code does not check if there are more triplets than BNGs
            AFPfield_ReadTriplet_Bytes(fieldData, fieldDataOffset, trip, tripLength)
            If tripLength <= 0 Then Exit Do
            Select Case trip
                Case 2 'FQN
                    Call AFPtrip_GetFQNinfo_Bytes(fieldData, fieldDataOffset, retFQNstring, retFQNtype, 0)
                    If retFQNtype = 1 Then bbcName = retFQNstring 'AFP resource name (BBC name)
                Case 101 'NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, fieldDataOffset, BBCnopString)
                    bbcComment = bbcComment & vbNewLine & BBCnopString
                Case 98 'ODT
                    AFPtrip_GetODTinfo_Bytes(fieldData, fieldDataOffset, bbcDateStamp, bbcTimeStamp)
            End Select
            fieldDataOffset = fieldDataOffset + tripLength
        Loop

    End Sub

    ''' <summary>
    ''' Reads a BFM field's name, then takes NOP comments and the ODT date and time from its
    ''' triplets; FQN triplets are not matched.
    ''' </summary>
    Public Sub AFP_GetBFMinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bfmName As String, ByRef bfmComment As String, ByRef bfmDateStamp As String, ByRef bfmTimeStamp As String)

        Dim fieldDataOffset As Integer
        Dim trip As Integer
        Dim tripLength As Integer
        Dim BFMnopString As String
        Dim nameLength As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        ' The name is limited to the bytes left in the field, up to 8. For example, fieldLength 14
        ' with a data start of 9 gives a 5-byte name.
        nameLength = (fieldLength - fieldDataOffset)
        If nameLength > 8 Then nameLength = 8
        bfmName = ArrayB_GetString(fieldData, fieldDataOffset, nameLength)
        'BFM record variables

        bfmComment = ""
        bfmDateStamp = ""
        bfmTimeStamp = ""

        BFMnopString = ""

        ' The index still advances by a full 8, so after a short name it passes fieldLength and
        ' the triplet loop does not run.
        fieldDataOffset = fieldDataOffset + 8
        Do Until fieldDataOffset >= fieldLength
            AFPfield_ReadTriplet_Bytes(fieldData, fieldDataOffset, trip, tripLength)
            If tripLength <= 0 Then Exit Do
            Select Case trip
                Case 101 'NOP
                    AFPtrip_GetNOPinfo_Bytes(fieldData, fieldDataOffset, BFMnopString)
                    bfmComment = bfmComment & vbNewLine & BFMnopString
                Case 98 'ODT
                    AFPtrip_GetODTinfo_Bytes(fieldData, fieldDataOffset, bfmDateStamp, bfmTimeStamp)
            End Select
            fieldDataOffset = fieldDataOffset + tripLength
        Loop

    End Sub

    ''' <summary>
    ''' Copies everything from the data start up to fieldLength into ocdBytes and reports the count,
    ''' leaving all parsing to a later call. For example, fieldLength 20 with a data start of 9
    ''' copies 11 bytes.
    ''' </summary>
    Public Sub AFP_GetOCDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ocdBytes() As Byte, ByRef ocdNumBytes As Integer)

        'does not process X'18' NOP triplet
        'for this type of field, does not process more than one triplets
        ' (such as X'18' and X'02', that relates to document)
        'this function gets all data to be processed later, by AFP_GetOCDdetails_Bytes()
        '     outside of the read loop for the file/document

        Dim fieldDataOffset As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        ocdNumBytes = fieldLength - fieldDataOffset
        ' An upper bound of count - 1 sizes the array exactly. When fieldLength equals the data
        ' start, the result is an empty array and nothing is copied.
        ReDim ocdBytes(ocdNumBytes - 1)

        Array.Copy(fieldData, fieldDataOffset, ocdBytes, 0, ocdNumBytes)

    End Sub

    ''' <summary>
    ''' Reads a BDT name from the first 8 data bytes; any FQN triplet of type 1 replaces it, and
    ''' when several qualify, the last one wins.
    ''' </summary>
    Public Sub AFP_GetBDTinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bdtName As String)

        Dim fieldDataOffset As Integer
        Dim trip As Integer
        Dim tripLength As Integer
        Dim bdtString As String
        Dim fqType As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        bdtName = ArrayB_GetString(fieldData, fieldDataOffset, 8)
        'BDT variables

        bdtString = ""

        fieldDataOffset = fieldDataOffset + 10 ' 8 for name, 2 for triplet index
        Do Until fieldDataOffset >= fieldLength
            AFPfield_ReadTriplet_Bytes(fieldData, fieldDataOffset, trip, tripLength)
            If tripLength <= 0 Then Exit Do
            ' Only FQN triplets are examined; every other triplet is stepped over by its length.
            Select Case trip
                Case 2 'FQN
                    AFPtrip_GetFQNinfo_Bytes(fieldData, fieldDataOffset, bdtString, fqType, 0)
                    If fqType = 1 Then 'AFP resource name
                        bdtName = bdtString
                    End If
            End Select
            fieldDataOffset = fieldDataOffset + tripLength
        Loop

    End Sub

    ''' <summary>
    ''' Reads only the first repeat group: the start and end numbers as 2-byte values. The count
    ''' includes both ends, so 1 to 3 gives 3 - 1 + 1 = 3. An end below the start gives zero or a
    ''' negative count.
    ''' </summary>
    Public Sub AFP_GetMCCinfo_Bytes(ByRef fieldData() As Byte, ByRef mccCopyCount As Integer)

        Dim fieldDataOffset As Integer
        Dim R As Integer
        Dim RG As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        R = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 0), fieldData(fieldDataOffset + 1))
        RG = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 2), fieldData(fieldDataOffset + 3))
        mccCopyCount = RG - R + 1

    End Sub

    ''' <summary>
    ''' Reads the MDD resolution and, when present, the area size and orientation. Width, height and
    ''' orientation are left as the caller passed them when the record ends before data byte 11.
    ''' </summary>
    Public Sub AFP_GetMDDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef areaDPIx As Integer, ByRef areaDPIy As Integer, ByRef areaWidth As Integer, ByRef areaHeight As Integer, ByRef areaOrientation As Integer)

        Dim fieldDataOffset As Integer
        Dim DPIxbase As Integer
        Dim DPIybase As Integer
        Dim DPIx As Double
        Dim DPIy As Double
        Dim fncDPIstring As String
        Dim ainX As Double
        Dim ainY As Double
        Dim dpi As Double
        Dim AreaMeasureX As Integer
        Dim AreaMeasureY As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        DPIxbase = fieldData(fieldDataOffset + 0)
        DPIybase = fieldData(fieldDataOffset + 1)
        DPIx = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 2), fieldData(fieldDataOffset + 3))
        ' For example, a stored 1200 with base 1 gives 1200 * 2.54 / 10 = 304.8, which becomes 305
        ' once stored in the Integer output. A stored 2400 with base 0 gives 240.
        If DPIxbase = 1 Then DPIx = DPIx * 2.54 'per 10 centimetres, times 2.54 gives per 10 inches
        DPIx = DPIx / 10
        areaDPIx = DPIx
        DPIy = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 4), fieldData(fieldDataOffset + 5))
        If DPIybase = 1 Then DPIy = DPIy * 2.54 'per 10 centimetres, times 2.54 gives per 10 inches
        DPIy = DPIy / 10
        areaDPIy = DPIy

        ' Width and height are 3-byte values at data bytes 6-8 and 9-11. 16777215, the largest
        ' 3-byte value, is turned into 0.
        If (fieldLength - 1) >= (fieldDataOffset + 11) Then 'there is also XCCXRG triplet
            ainX = AFP_4BytesToLONG(0, fieldData(fieldDataOffset + 6), fieldData(fieldDataOffset + 7), fieldData(fieldDataOffset + 8))
            If ainX = 16777215 Then ainX = 0
            areaWidth = ainX
            ainY = AFP_4BytesToLONG(0, fieldData(fieldDataOffset + 9), fieldData(fieldDataOffset + 10), fieldData(fieldDataOffset + 11))
            If ainY = 16777215 Then ainY = 0
            areaHeight = ainY
            If (fieldLength - 1) >= (fieldDataOffset + 14) Then
                ' Orientation is taken from data byte 15 only when bytes 13 and 14 hold 3 and 104.
                ' If the record reaches byte 14 but those bytes differ, areaOrientation keeps the
                ' caller's value; a record ending before byte 14 sets it to 0.
                If fieldData(fieldDataOffset + 13) = 3 And fieldData(fieldDataOffset + 14) = 104 Then
                    areaOrientation = fieldData(fieldDataOffset + 15)
                End If
            Else
                areaOrientation = 0
            End If
        End If

    End Sub

    ''' <summary>
    ''' Decodes like AFP_GetMDDinfo_Bytes, but width and height are always read from data bytes 6-11
    ''' and there is no orientation. Width and height are zeroed first.
    ''' </summary>
    Public Sub AFP_GetCDDinfo_Bytes(ByRef fieldData() As Byte, ByRef areaWidth As Integer, ByRef areaHeight As Integer, ByRef areaDPIx As Integer, ByRef areaDPIy As Integer)


        Dim fieldDataOffset As Integer
        Dim DPIxbase As Integer
        Dim DPIybase As Integer
        Dim DPIx As Double
        Dim DPIy As Double
        Dim fncDPIstring As String
        Dim ainX As Double
        Dim ainY As Double
        Dim dpi As Double

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        areaWidth = 0
        areaHeight = 0

        DPIxbase = fieldData(fieldDataOffset + 0)
        DPIybase = fieldData(fieldDataOffset + 1)
        DPIx = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 2), fieldData(fieldDataOffset + 3))
        If DPIxbase = 1 Then DPIx = DPIx * 2.54 'per 10 centimetres, times 2.54 gives per 10 inches
        DPIx = DPIx / 10
        areaDPIx = DPIx
        DPIy = AFP_4BytesToLONG(0, 0, fieldData(fieldDataOffset + 4), fieldData(fieldDataOffset + 5))
        If DPIybase = 1 Then DPIy = DPIy * 2.54 'per 10 centimetres, times 2.54 gives per 10 inches
        DPIy = DPIy / 10
        areaDPIy = DPIy

        ainX = AFP_4BytesToLONG(0, fieldData(fieldDataOffset + 6), fieldData(fieldDataOffset + 7), fieldData(fieldDataOffset + 8))
        If ainX = 16777215 Then ainX = 0
        areaWidth = ainX
        ainY = AFP_4BytesToLONG(0, fieldData(fieldDataOffset + 9), fieldData(fieldDataOffset + 10), fieldData(fieldDataOffset + 11))
        If ainY = 16777215 Then ainY = 0
        areaHeight = ainY

    End Sub

    ''' <summary>
    ''' Decodes an MMC field into jog, duplex, N-up, tray, quality, overlay IDs and a suppression
    ''' ID. After two header bytes, the data is a series of two-byte pairs: a keyword byte followed
    ''' by its one-byte parameter.
    ''' </summary>
    Public Sub AFP_GetMMCinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef Jog As Boolean, ByRef Duplex As Integer, ByRef Nup As Integer, ByRef TrayNum As Integer, ByRef Quality As Integer, ByRef ovlyIDarray() As Integer, ByRef ovlyIDcount As Integer, ByRef txtSupressionID As Integer)


        Dim fieldDataOffset As Integer
        Dim mmcSelect As String
        Dim fc As String
        Dim mma As Integer
        Dim mmb As Integer
        Dim noLength As Integer
        Dim maxCount As Integer
        Dim tempULong As Integer ' UInt32
        Dim bytA As Byte
        Dim bytB As Byte
        Dim bytC As Byte
        Dim bytD As Byte

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        'initialise variables on first record
        Jog = False
        ' These defaults hold when a keyword is absent: no jog, duplex 0, tray 0, 1-up and quality
        ' 255. txtSupressionID is not reset, so it keeps the caller's value unless an F3 pair is
        ' found.
        Duplex = 0
        TrayNum = 0
        Nup = 1
        Quality = 255
        ovlyIDcount = 0
        maxCount = 255
        ' The overlay array starts with 256 slots (0 to 255). maxCount is then read back from the
        ' array, so the growth check uses the real upper bound.
        ReDim ovlyIDarray(maxCount)
        maxCount = ArrayL_GetUBound(ovlyIDarray)

        fieldDataOffset = fieldDataOffset + 2
        Do Until fieldDataOffset >= fieldLength
            mma = fieldData(fieldDataOffset)
            mmb = fieldData(fieldDataOffset + 1)
            ' Keywords listed with no body are accepted and skipped, as are keywords not listed at
            ' all; each pair is consumed either way.
            Select Case mma
                Case 14 '&HE
                Case 160 'A0
                Case 161 'A1
                Case 162 'A2
                Case 180 'B4
                Case 181 'B5
                Case 209 'D1
                    Jog = (mmb = 1)
                Case 224 'E0
                Case 225 'E1
                    TrayNum = mmb
                Case 241 'F1
                Case 242 'F2
                    ' When the count passes the upper bound, the array grows by 20 slots and keeps
                    ' its existing IDs. For example, the 257th overlay ID raises the bound from
                    ' 255 to 275.
                    If ovlyIDcount > maxCount Then
                        maxCount = maxCount + 20
                        ReDim Preserve ovlyIDarray(maxCount)
                    End If
                    ovlyIDarray(ovlyIDcount) = mmb
                    ovlyIDcount = ovlyIDcount + 1
                Case 243 'F3
                    txtSupressionID = mmb
                Case 244 'F4
                    ' The parameter is stored one lower: a parameter of 1 gives Duplex 0, and 2
                    ' gives 1.
                    Duplex = mmb - 1
                Case 248 'F8
                    Quality = mmb
                Case 252 'FC
                    Nup = mmb
            End Select
            fieldDataOffset = fieldDataOffset + 2 'MMC structured fields only have 1 byte length data
        Loop
        ' The array is trimmed to exactly the IDs found. With none found, it still holds one
        ' element, so callers must rely on ovlyIDcount rather than the array length.
        If ovlyIDcount > 0 Then
            ReDim Preserve ovlyIDarray(ovlyIDcount - 1)
        Else
            ReDim ovlyIDarray(0)
        End If

    End Sub

    ''' <summary>
    ''' Reads an OBD field's triplets from the start of its data. OMU sets the resolution, OAS the
    ''' width and height, and DPO the descriptor position, each through its own triplet reader.
    ''' Triplet 78 and any other ID are stepped over, and outputs whose triplet is absent keep the
    ''' caller's values.
    ''' </summary>
    Public Sub AFP_GetOBDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef obdWidth As Integer, ByRef obdHeight As Integer, ByRef obdDPIx As Integer, ByRef obdDPIy As Integer, ByRef obdDescriptorPosition As Integer)

        Dim fieldDataOffset As Integer
        Dim trip As Integer
        Dim tripLength As Integer

        If fieldData(3) = 211 Then
            fieldDataOffset = 9
        Else
            fieldDataOffset = 8
        End If

        ' The loop stops at fieldLength, or at a triplet length of zero or less, which would
        ' otherwise leave the index in place forever.
        Do Until fieldDataOffset >= fieldLength
            AFPfield_ReadTriplet_Bytes(fieldData, fieldDataOffset, trip, tripLength)
            If tripLength <= 0 Then Exit Do
            Select Case trip
                Case 75 'OMU
                    Call AFPtrip_GetOMUinfo_Bytes(fieldData, fieldDataOffset, obdDPIx, obdDPIy)
                Case 76 'OAS
                    Call AFPtrip_GetOASinfo_Bytes(fieldData, fieldDataOffset, obdWidth, obdHeight)
                Case 67 'DPO
                    Call AFPtrip_GetDPOinfo_Bytes(fieldData, fieldDataOffset, obdDescriptorPosition)
                Case 78
            End Select
            fieldDataOffset = fieldDataOffset + tripLength
        Loop

    End Sub

End Class
