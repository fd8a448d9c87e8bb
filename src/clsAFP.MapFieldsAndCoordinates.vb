' Decodes MO:DCA structured-field byte buffers into names, IDs and mapping options, turns
' media-type OIDs and resource type codes into readable text, and converts positions between
' inline/baseline and X/Y coordinates. Each parser first picks a data start offset of 8 or 9 from
' byte 3 of the buffer. It then walks the triplets with AFPfield_ReadTriplet_Bytes and passes the
' ones it wants to the AFPtrip_Get*info_Bytes helpers, which decode at a given offset. The map
' parsers (MMD, MMT, MPG, MCA) follow one pattern: each repeating group starts with a two-byte
' length, an RLI triplet supplies the slot index and an FQN triplet supplies the name, stored in a
' 256-slot array that is resized at the end. All results go back through ByRef parameters, and the
' two coordinate routines undo each other for every rotation pair they handle.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Partial Friend Class clsAFP

    ''' <summary>
    ''' Resource type codes mixed in hex and decimal (for example &amp;H40 is 64 and &amp;HFB is
    ''' 251), matched in AFP_GetResourceTypeString; code 0 maps to an empty string there instead of
    ''' "Unknown".
    ''' </summary>
    Enum ResourceTypes
        rsrcGraphic = 3
        rsrcBarCode = 5
        rsrcImage = 6
        rsrcCharacterSet = &H40
        rsrcCodePage = 65
        rsrcCodedFont = 66
        rsrcContainer = &H92
        rsrcDocument = 168
        rsrcPageSegment = &HFB
        rsrcOverlay = 252
        rsrcPageDef = 253
        rsrcFormDef = 254
        rsrcResourceEnvironmentGroup = 0
    End Enum

    ''' <summary>
    ''' Triplet IDs compared against the IDs returned by AFPfield_ReadTriplet_Bytes; NOP selects
    ''' comment triplets in the BCA parser and RLI selects the index triplet in the MPG and MCA
    ''' parsers.
    ''' </summary>
    Public Const MODCA_TRIP_FRM As Integer = &H84
    Public Const MODCA_TRIP_NOP As Integer = &H65
    Public Const MODCA_TRIP_OOF As Integer = &H5A
    Public Const MODCA_TRIP_RLI As Integer = &H24

    'openType:
    Public Const MODCA_OT_DT As Integer = &HA8 'begin doc
    Public Const MODCA_OT_PD As Integer = &HFD ' begin pagedef
    Public Const MODCA_OT_FD As Integer = &HFE 'begin formdef

    'GOCA Commands
    'GOCA Control Values

    '-------------------------------------------------------
    'GET MIO Sub Routines
    '-------------------------------------------------------

    Public Sub AFP_GetMIOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef imgMappingTypeCode As Byte)

        ' Finds the data start (9 when byte 3 is 211, otherwise 8) and decodes the triplet found 2
        ' bytes past it as a mapping-option triplet, without checking its ID first; the byte
        ' result comes back through imgMappingTypeCode.
        Dim i As Integer

        If fieldData(3) = 211 Then
            i = 9
        Else
            i = 8
        End If
        ' Offset i + 2 steps over the two-byte length at the start of the data, so the first
        ' triplet is read directly.
        AFPtrip_GetMAOinfo_Bytes(fieldData, i + 2, imgMappingTypeCode)

    End Sub

    '9.1.5.49  Begin Object Container  BOC
    'Page 253
    Public Sub AFP_GetMCDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef containerMappingTypeCode As Byte)

        ' Same layout and decoding as the MIO routine: the triplet 2 bytes past the data start is
        ' read as a mapping option into containerMappingTypeCode.
        Dim i As Integer
        If fieldData(3) = 211 Then
            i = 9
        Else
            i = 8
        End If
        AFPtrip_GetMAOinfo_Bytes(fieldData, i + 2, containerMappingTypeCode)

    End Sub

    '9.1.5.55  Begin Suppression Group  BSG
    'Page 261
    Public Sub AFP_GetMSUinfo_Bytes(ByRef fieldData() As Byte, ByRef msuSupressionNames() As String, ByRef msuSupressionIDs() As Integer, ByRef msuSupressionCount As Integer)

        ' Reads a list of fixed 10-byte entries, each an 8-byte name followed by an ID byte at
        ' offset 9, into two parallel zero-based arrays and returns how many entries the length
        ' allows.
        Dim i, j, k, supressionsEndPos, supressionsPointer As Integer
        If fieldData(3) = 211 Then
            j = 9
        Else
            j = 8
        End If
        ' The end position is built by AFP_4BytesToLONG from the two bytes at j - 8 and j - 7
        ' (offsets 1 and 2 when j is 9), plus one.
        supressionsEndPos = AFP_4BytesToLONG(0, 0, fieldData(j - 8), fieldData(j - 7), 0, False) + 1
        ' Integer division by the 10-byte entry size; for example a value of 28 from the bytes
        ' with j = 9 gives an end position of 29 and a count of (29 - 9) \ 10 = 2.
        msuSupressionCount = (supressionsEndPos - j) \ 10
        ' With too few bytes for one entry, both arrays hold a single empty slot, while the count
        ' keeps the computed value of zero or less, so callers must go by the count.
        If msuSupressionCount < 1 Then
            ReDim msuSupressionNames(0)
            ReDim msuSupressionIDs(0)
        Else
            ReDim msuSupressionNames(msuSupressionCount - 1)
            ReDim msuSupressionIDs(msuSupressionCount - 1)
            i = 10
            supressionsPointer = j
            k = 0
            ' Stops when a full entry no longer fits before the end position or when the computed
            ' count is reached, whichever comes first.
            Do Until supressionsPointer > supressionsEndPos - 9 OrElse k >= msuSupressionCount
                msuSupressionNames(k) = ArrayB_GetString(fieldData, supressionsPointer, 8)
                ' The ID is the single byte at offset 9 of the entry; byte 8 is skipped.
                msuSupressionIDs(k) = fieldData(supressionsPointer + 9)
                k = k + 1
                supressionsPointer = supressionsPointer + i
            Loop
        End If

    End Sub

    '9.1.5.68  Begin Color Attribute Table  BCA 104-

    'MO:DCA Page 266
    '-------------------------------------------------------
    'in Bca structured Field for BeginColorAttributeTable see Tripplet X'02' for FullyQualified established between a parents
    'Page 301
    '----------------------------------------------------
    'id 1 for Resource names  of a  BeginColorAttributeTable resource
    'Page 302
    Public Sub AFP_GetBCAinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef bcaTableName As String, ByRef bcaComment As String)

        ' Returns the 8-byte table name from the start of the data, which an FQN triplet with
        ' namespace ID 1 can override, plus all NOP comment texts joined together.
        Dim i, nameSpaceId As Integer
        Dim bcaName, commentName As String
        Dim trippletID As Integer
        Dim trippletLength As Integer


        If fieldData(3) = 211 Then
            i = 9
        Else
            i = 8
        End If
        ' The first 8 data bytes are always read as the table name, so a table without an FQN
        ' override still gets a name.
        bcaTableName = ArrayB_GetString(fieldData, i, 8)
        bcaComment = ""
        bcaName = ""
        commentName = ""
        ' Triplets start right after the 8-byte name.
        i = i + 8

        While i < fieldLength
            AFPfield_ReadTriplet_Bytes(fieldData, i, trippletID, trippletLength)
            ' A zero or negative triplet length would stop i from moving forward, so the walk ends
            ' here rather than looping forever.
            If trippletLength < 1 Then Exit While
            If trippletID = 2 Then
                AFPtrip_GetFQNinfo_Bytes(fieldData, i, bcaName, nameSpaceId, 0)
                ' If several FQN triplets carry namespace 1, the last one read wins.
                If nameSpaceId = 1 Then bcaTableName = bcaName
            ElseIf trippletID = MODCA_TRIP_NOP Then
                AFPtrip_GetNOPinfo_Bytes(fieldData, i, commentName)
                ' Each comment is prefixed with a line break, so a non-empty bcaComment always
                ' starts with vbCrLf.
                bcaComment = bcaComment & vbCrLf & commentName
            End If
            i = i + trippletLength
        End While

    End Sub

    ''' <summary>
    ''' Fills mmdDestArray so that index N holds the name from the group whose RLI triplet gave ID
    ''' N. mmdMapCount counts the groups stored, and mmdHighestID is the largest RLI ID seen, or -1
    ''' if none was seen.
    ''' </summary>
    Public Sub AFP_GetMMDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef mmdDestArray() As String, ByRef mmdMapCount As Integer, ByRef mmdHighestID As Integer)
        Dim i, j, mapListSize As Integer
        Dim oid As String
        Dim nameSpaceID As Integer
        Dim fqnFormat As Integer
        Dim trippletID As Integer
        Dim trippletLength As Integer
        Dim sfllength As Integer
        Dim dataLinkID As Integer
        Dim chainedID As Integer
        Dim pageResourceName As String
        Dim oidResourceName As String

        If fieldData(3) = 211 Then
            j = 9
        Else
            j = 8
        End If
        'hard set highest possible DataLinkId
        mapListSize = 255
        ' 256 slots (0 to 255) cover every ID the range check below accepts.
        ReDim mmdDestArray(mapListSize)
        pageResourceName = ""
        oidResourceName = ""
        'map data
        mmdMapCount = 0
        mmdHighestID = -1
        While j < fieldLength
            ' Each repeating group begins with a two-byte length that counts those two bytes, so
            ' the triplets start at j + 2 and the next group starts at j + sfllength.
            sfllength = AFP_4BytesToLONG(0, 0, fieldData(j), fieldData(j + 1), 0, False)
            If sfllength < 1 Then Exit While
            ' The per-group values are reset so that a group without an RLI triplet (dataLinkID
            ' stays -1) is not stored and does not reuse the previous group's name.
            dataLinkID = -1
            oidResourceName = ""
            fqnFormat = 0
            pageResourceName = ""
            oid = ""
            i = 2
            Do
                AFPfield_ReadTriplet_Bytes(fieldData, j + i, trippletID, trippletLength)
                If trippletLength < 1 Then Exit Do
                If trippletID = 2 Then
                    AFPtrip_GetFQNinfo_Bytes(fieldData, j + i, oidResourceName, nameSpaceID, fqnFormat)
                    ' Only FQN triplets with namespace 18 are used; format 0 supplies the name
                    ' that is stored, and format &H10 is kept apart in oid.
                    If nameSpaceID = 18 Then
                        If fqnFormat = 0 Then
                            pageResourceName = oidResourceName
                        ElseIf fqnFormat = &H10 Then
                            oid = oidResourceName
                        End If
                    End If
                End If

                If trippletID = 34 Then
                    AFPtrip_GetRLIinfo_Bytes(fieldData, j + i, dataLinkID, chainedID)
                    ' The highest ID is tracked before the range check, so an ID above 255 still
                    ' raises mmdHighestID even though nothing is stored for it.
                    If (dataLinkID > mmdHighestID) Then mmdHighestID = dataLinkID
                End If

                i = i + trippletLength
            Loop Until i >= sfllength
            ' A later group with the same ID overwrites the earlier name but still adds to
            ' mmdMapCount, so the count can exceed the number of filled slots.
            If dataLinkID >= 0 AndAlso dataLinkID <= mapListSize Then
                mmdDestArray(dataLinkID) = pageResourceName
                mmdMapCount = mmdMapCount + 1
            End If
            j = j + sfllength
        End While

        On Error Resume Next
        ' Resizes the array to mmdHighestID + 1 entries; for example, IDs 1 and 4 give five slots,
        ' with 0, 2 and 3 left empty. If the resize fails, the error is ignored and the 256-slot
        ' array is kept.
        ReDim Preserve mmdDestArray(mmdHighestID)
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Same group walk as the MMD parser, but it keeps FQN triplets with namespace 17 and fills two
    ''' parallel arrays: the format 0 name and the format &amp;H10 media OID, both indexed by RLI
    ''' ID.
    ''' </summary>
    Public Sub AFP_GetMMTinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef mmtMediaTypeArray() As String, ByRef mmtMediaOIDarray() As String, ByRef mmtMapCount As Integer, ByRef mmtHighestID As Integer)
        Dim i, j, mapListSize As Integer
        Dim nameSpaceID As Integer
        Dim fqnFormat As Integer
        Dim trippletID As Integer
        Dim trippletLength As Integer
        Dim sfllength As Integer
        Dim dataLinkID As Integer
        Dim chainedID As Integer
        Dim pageResourceName As String
        Dim oidResourceName As String
        Dim mediaOID As String

        If fieldData(3) = 211 Then
            j = 9
        Else
            j = 8
        End If
        'hard set highest possible DataLinkId
        mapListSize = 255
        ReDim mmtMediaTypeArray(mapListSize)
        ReDim mmtMediaOIDarray(mapListSize)
        pageResourceName = ""
        oidResourceName = ""
        mmtMapCount = 0
        mmtHighestID = -1
        While j < fieldLength
            sfllength = AFP_4BytesToLONG(0, 0, fieldData(j), fieldData(j + 1), 0, False)
            If sfllength < 1 Then Exit While
            dataLinkID = -1
            oidResourceName = ""
            fqnFormat = 0
            pageResourceName = ""
            ' Reset per group so that a group without a format &H10 FQN stores an empty OID
            ' instead of the previous group's value.
            mediaOID = ""
            i = 2
            Do
                AFPfield_ReadTriplet_Bytes(fieldData, j + i, trippletID, trippletLength)
                If trippletLength < 1 Then Exit Do
                If trippletID = 2 Then
                    AFPtrip_GetFQNinfo_Bytes(fieldData, j + i, oidResourceName, nameSpaceID, fqnFormat)
                    If nameSpaceID = 17 Then
                        If fqnFormat = 0 Then
                            pageResourceName = oidResourceName
                        ElseIf fqnFormat = &H10 Then
                            mediaOID = oidResourceName
                        End If
                    End If
                End If
                If trippletID = 34 Then
                    AFPtrip_GetRLIinfo_Bytes(fieldData, j + i, dataLinkID, chainedID)
                    If (dataLinkID > mmtHighestID) Then mmtHighestID = dataLinkID
                End If
                i = i + trippletLength
            Loop Until i >= sfllength
            If dataLinkID >= 0 AndAlso dataLinkID <= mapListSize Then
                mmtMediaTypeArray(dataLinkID) = pageResourceName
                ' The stored OID is the text AFP_GetMediaOIDcodeString expects as its input.
                mmtMediaOIDarray(dataLinkID) = mediaOID
                mmtMapCount = mmtMapCount + 1
            End If
            j = j + sfllength
        End While

        On Error Resume Next
        ' Both arrays are resized to the same bound so they stay parallel; a failed resize is
        ' ignored and leaves both arrays at 256 slots.
        ReDim Preserve mmtMediaTypeArray(mmtHighestID)
        ReDim Preserve mmtMediaOIDarray(mmtHighestID)
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Turns each character of the OID into two uppercase hex digits and looks the resulting string
    ''' up in a fixed table of media names; an unlisted OID returns an empty string.
    ''' </summary>
    Public Function AFP_GetMediaOIDcodeString(ByVal inpMediaTypeOID As String) As String
        Dim i, byteLen, pos As Integer
        Dim result As String
        Dim resultString As String
        byteLen = Len(inpMediaTypeOID)
        result = ""
        i = 0
        For pos = 1 To byteLen
            ' Asc returns the character code; codes up to 15 give one hex digit from Hex, so they
            ' are padded below, for example code 11 gives "0B" and code 43 gives "2B".
            i = Asc(Mid$(inpMediaTypeOID, pos, 1))
            If i > 15 Then
                result = result & Hex(i)
            Else
                result = result & "0" & Right$(Hex(i), 1)
            End If
        Next pos

        resultString = ""

        ' The match is exact and case-sensitive on uppercase hex, which is why Hex output is used
        ' unchanged.
        Select Case result
        Case "06072B120004030100"
            resultString = "ISO A4 white (210 × 297 mm)"
        Case "06072B120004030101"
            resultString = "CO ISO A4 colored"
        Case "06072B120004030102"
            resultString = "TR ISO A4 transparent"
        Case "06072B120004030105"
            resultString = "THD ISO 1/3 A4"
        Case "06072B120004030107"
            resultString = "TAB ISO A4 tab (225 × 297 mm)"
        Case "06072B12000403010A"
            resultString = "ISO A3 white (297 × 420 mm)"
        Case "06072B12000403010B"
            resultString = "CO ISO A3 colored"
        Case "06072B120004030114"
            resultString = "ISO A5 white (148.5 × 210 mm)"
        Case "06072B120004030115"
            resultString = "CO ISO A5 colored"
        Case "06072B12000403011E"
            resultString = "ISO B4 white (257 × 364 mm)"
        Case "06072B12000403011F"
            resultString = "CO ISO B4 colored"
        Case "06072B120004030128"
            resultString = "ISO B5 white (176 × 250 mm)"
        Case "06072B120004030129"
            resultString = "CO ISO B5 colored"
        Case "06072B12000403012A"
            resultString = "JIS B4 (257 × 364 mm)"
        Case "06072B12000403012B" '43 in hex
            resultString = "JIS B5 (182 × 257 mm)"
        Case "06072B120004030132"
            resultString = "American letter white (8.5 × 11 in.)"
        Case "06072B120004030133"
            resultString = "North American letter colored"
        Case "06072B120004030134"
            resultString = "North American letter transparent"
        Case "06072B12000403013C"
            resultString = "American legal white (8.5 × 14 in.)"
        Case "06072B12000403013D"
            resultString = "North American legal colored"
        Case "06072B12000403013F"
            resultString = "North American legal 13 (Folio) (8.5 × 13 in.)"
        Case "06072B120004030141"
            resultString = "American executive (7.25 × 10.5 in.)"
        Case "06072B120004030143"
            resultString = "American ledger (11 × 17 in.)"
        Case "06072B120004030145"
            resultString = "American statement (5.5 × 8.5 in.)"
        Case "06072B120004030149"
            resultString = "ENV ISO B5 envelope (176 × 250 mm)"
        Case "06072B12000403014B"
            resultString = "ENV Com10 envelope (9.5 × 4.125 in.)"
        Case "06072B12000403014C"
            resultString = "Monarch envelope (7.5 × 3.875 in.)"
        Case "06072B12000403014D"
            resultString = "DL envelope (220 × 110 mm)"
        Case "06072B12000403014F"
            resultString = "C5 envelope (229 × 162 mm)"
        Case "06072B120004030150"
            resultString = "ENV Japan postcard envelope (200 × 150"
        Case "06072B120004030151"
            resultString = "Japan postcard (Hagaki) (100 × 148 mm)"
        Case "06072B120004030153"
            resultString = "ENV ISO B4 envelope (250 × 353 mm)"
        Case "06072B12000403015D"
            resultString = "ENV ISO C4 envelope (229 × 324 mm)"
        Case "06072B120004030167"
            resultString = "ENV ISO C5 envelope (162 × 229 mm)"
        Case "06072B120004030171"
            resultString = "ENV ISO long envelope"
        Case "06072B12000403017B"
            resultString = "North American 10×13 envelope"
        Case "06082B12000403018105"
            resultString = "North American 9×12 envelope"
        Case "06082B1200040301810F"
            resultString = "North American business envelope (9.5 x 4.125 in)"
        Case "06082B12000403018111"
            resultString = "Letter tab (9 × 11 in.)"
        Case "06082B12000403018112"
            resultString = "Legal tab (9 × 14 in.)"
        Case "06082B12000403018113"
            resultString = "Manual (9 × 12 in.)"
        Case "06082B12000403018114"
            resultString = "Media (8 × 10.5 in.)"
        Case "06082B12000403018115"
            resultString = "Media (9 × 14 in.)"
        Case "06082B12000403018116"
            resultString = "Index Card"
        Case "06082B12000403018117"
            resultString = "US Postcard"
        Case "06082B12000403018118"
            resultString = "PC ISO A6 Postcard (105 × 148 mm)"
        Case "06082B12000403018119"
            resultString = "A3 (16.923 × 12.007 in.)"
        Case "06082B1200040301811A"
            resultString = "Media (14 × 17 in.)"
        Case "06082B1200040301811B"
            resultString = "Media (12 × 18 in.)"
        Case "06082B1200040301811C"
            resultString = "Media (14 × 18 in.)"
        Case "06082B1200040301811D"
            resultString = "Media (8.5 × 10 in.)"
        Case "06082B12000403018120"
            resultString = "Media (8 × 10 in.)"
        Case "06082B12000403018122"
            resultString = "A4 (8.465 × 12.007 in.)"
        Case "06082B12000403018123"
            resultString = "Media (8 × 13 in)"
        Case "06082B12000403018124"
            resultString = "Media (8.25 × 13 in)"
        Case "06082B12000403018125"
            resultString = "Media (8.25 × 14 in)"
        Case "06082B12000403018126"
            resultString = "Media (8.5 × 12.4 in)"
        Case "06082B12000403018127"
            resultString = "Media (10 × 14 in)"
        Case "06082B12000403018128"
            resultString = "Media (10 × 15 in)"
        Case "06082B12000403018129"
            resultString = "Media (11 × 14 in)"
        Case "06082B1200040301812A"
            resultString = "Media (11 × 15 in)"
        Case "06082B1200040301812B"
            resultString = "ISO B6 (128 × 182 mm)"
        Case "06082B1200040301812C"
            resultString = "PC Reply-paid PC (148 × 200 mm)"
        Case "06082B1200040301812D"
            resultString = "Media (170 × 210 in)"
        Case "06082B1200040301812E"
            resultString = "Media (182 × 210 in)"
        Case "06082B1200040301812F"
            resultString = "Media (210 × 340 in)"
        Case "06082B12000403018130"
            resultString = "Media (267 × 290 mm)"
        Case "06082B12000403018131"
            resultString = "Media (195 × 267 mm)"
        End Select
        AFP_GetMediaOIDcodeString = resultString
    End Function

    ''' <summary>
    ''' Same group walk as the MMD parser, but it keeps the FQN name whose namespace ID is 132 and
    ''' reads the index from triplets with ID MODCA_TRIP_RLI, filling mpgPageArray by that index.
    ''' </summary>
    Public Sub AFP_GetMPGinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef mpgPageArray() As String, ByRef mpgMapCount As Integer, ByRef mpgHighestID As Integer)

        Dim i, j, mapListsize As Integer
        Dim sfllength As Integer
        Dim intInvokedResourceId As Integer
        Dim strInvokedResource As String
        Dim pageName As String
        Dim chainedID As Integer
        Dim trippletID As Integer
        Dim trippletLen As Integer, p As Integer

        If fieldData(3) = 211 Then
            p = 9
        Else
            p = 8
        End If

        mapListsize = 255
        ReDim mpgPageArray(mapListsize)

        pageName = ""
        strInvokedResource = ""
        intInvokedResourceId = 0
        mpgMapCount = 0
        mpgHighestID = -1


        While p < fieldLength
            sfllength = AFP_4BytesToLONG(0, 0, fieldData(p), fieldData(p + 1), 0, False)
            If sfllength < 1 Then Exit While
            ' i holds the RLI index for the current group; -1 means the group had no RLI triplet
            ' and is not stored.
            i = -1
            pageName = ""
            strInvokedResource = ""
            j = 2

            Do
                AFPfield_ReadTriplet_Bytes(fieldData, p + j, trippletID, trippletLen)
                If trippletLen < 1 Then Exit Do
                If trippletID = 2 Then
                    AFPtrip_GetFQNinfo_Bytes(fieldData, p + j, strInvokedResource, intInvokedResourceId, 0)
                    If intInvokedResourceId = 132 Then
                        pageName = strInvokedResource
                    End If
                End If
                If trippletID = MODCA_TRIP_RLI Then
                    AFPtrip_GetRLIinfo_Bytes(fieldData, p + j, i, chainedID)
                    If (i > mpgHighestID) Then mpgHighestID = i
                End If
                j = j + trippletLen
            Loop Until j >= sfllength
            If i >= 0 AndAlso i <= mapListsize Then
                mpgPageArray(i) = pageName
                mpgMapCount = mpgMapCount + 1
            End If
            p = p + sfllength
        End While
        On Error Resume Next
        ' Resized to mpgHighestID + 1 entries; a failed resize is ignored and the 256-slot array
        ' is kept.
        ReDim Preserve mpgPageArray(mpgHighestID)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Identical walk to the MPG parser (FQN namespace 132 for the name, MODCA_TRIP_RLI for the
    ''' index), storing table names by index in mcaTableNameArray.
    ''' </summary>
    Public Sub AFP_GetMCAinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef mcaTableNameArray() As String, ByRef mcaMapCount As Integer, ByRef mcaHighestTableID As Integer)

        Dim i, j, mapListsize As Integer
        Dim sfllength As Integer
        Dim intInvokedResourceId As Integer
        Dim strInvokedResource As String
        Dim tableName As String
        Dim chainedID As Integer
        Dim trippletID As Integer
        Dim trippletLen As Integer, p As Integer

        If fieldData(3) = 211 Then
            p = 9
        Else
            p = 8
        End If
        'set size
        mapListsize = 255
        ReDim mcaTableNameArray(mapListsize)

        tableName = ""
        strInvokedResource = ""
        intInvokedResourceId = 0
        mcaMapCount = 0
        mcaHighestTableID = -1

        While p < fieldLength
            sfllength = AFP_4BytesToLONG(0, 0, fieldData(p), fieldData(p + 1), 0, False)
            If sfllength < 1 Then Exit While
            i = -1
            tableName = ""
            strInvokedResource = ""
            j = 2
            Do
                AFPfield_ReadTriplet_Bytes(fieldData, p + j, trippletID, trippletLen)
                If trippletLen < 1 Then Exit Do
                If trippletID = 2 Then
                    AFPtrip_GetFQNinfo_Bytes(fieldData, p + j, strInvokedResource, intInvokedResourceId, 0)
                    If intInvokedResourceId = 132 Then tableName = strInvokedResource
                End If
                If trippletID = MODCA_TRIP_RLI Then
                    AFPtrip_GetRLIinfo_Bytes(fieldData, p + j, i, chainedID)
                    If (i > mcaHighestTableID) Then mcaHighestTableID = i
                End If
                j = j + trippletLen
            Loop Until j >= sfllength
            If i >= 0 AndAlso i <= mapListsize Then
                mcaTableNameArray(i) = tableName
                mcaMapCount = mcaMapCount + 1
            End If
            p = p + sfllength
        End While
        On Error Resume Next
        ' Resized to mcaHighestTableID + 1 entries; a failed resize is ignored and the 256-slot
        ' array is kept.
        ReDim Preserve mcaTableNameArray(mcaHighestTableID)
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Walks every repeating group and decodes each triplet with ID 4 into mgoMappingOption; the
    ''' last such triplet wins, and with none the caller's value is left unchanged.
    ''' </summary>
    Public Sub AFP_GetMGOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef mgoMappingOption As Byte)

        Dim j, i, p As Integer
        Dim trippletID As Integer
        Dim trippletLen As Integer

        If fieldData(3) = 211 Then
            p = 9
        Else
            p = 8
        End If
        While p < fieldLength
            j = AFP_4BytesToLONG(0, 0, fieldData(p), fieldData(p + 1), 0, False)
            ' A zero or negative group length would stop p from moving forward, so the walk ends.
            If j < 1 Then Exit While
            i = 2
            Do
                AFPfield_ReadTriplet_Bytes(fieldData, p + i, trippletID, trippletLen)
                If trippletLen < 1 Then Exit Do
                If trippletID = 4 Then
                    AFPtrip_GetMAOinfo_Bytes(fieldData, p + i, mgoMappingOption)
                End If
                i = i + trippletLen
            Loop Until i >= j
            p = p + j
        End While

    End Sub


    ''' <summary>
    ''' Maps a resource type code to its display name: values not in ResourceTypes give "Unknown",
    ''' and code 0 gives an empty string.
    ''' </summary>
    Public Function AFP_GetResourceTypeString(ByVal afpResourceType As Integer) As String

        Dim resultString As String
        Select Case afpResourceType
            Case ResourceTypes.rsrcGraphic
                resultString = "Graphic"
            Case ResourceTypes.rsrcBarCode
                resultString = "BarCode"
            Case ResourceTypes.rsrcImage
                resultString = "Image"
            Case ResourceTypes.rsrcCharacterSet
                resultString = "CharacterSet"
            Case ResourceTypes.rsrcCodePage
                resultString = "CodePage"
            Case ResourceTypes.rsrcCodedFont
                resultString = "CodedFont"
            Case ResourceTypes.rsrcContainer
                resultString = "Container"
            Case ResourceTypes.rsrcDocument
                resultString = "Document"
            Case ResourceTypes.rsrcPageSegment
                resultString = "PageSegment"
            Case ResourceTypes.rsrcOverlay
                resultString = "Overlay"
            Case ResourceTypes.rsrcPageDef
                resultString = "PageDef"
            Case ResourceTypes.rsrcFormDef
                resultString = "FormDef"
            Case ResourceTypes.rsrcResourceEnvironmentGroup
                resultString = ""
            Case Else
                resultString = "Unknown"
        End Select
        AFP_GetResourceTypeString = resultString
    End Function


    '---------------------------------------------------------
    'convert coordinates from AFP orientation (Inline/Baseline)
    'to window orientation (X/Y)
    '---------------------------------------------------------
    Public Sub AFPcoordinate_GetXYfromIB(ByVal coordinateIL As Integer, ByVal coordinateBL As Integer, ByVal RotationIL As Integer, ByVal RotationBL As Integer, ByVal pageWidth As Integer, ByVal pageHeight As Integer, ByRef coordinateX As Integer, ByRef coordinateY As Integer)

        ' Only the rotation pairs listed here are converted. An inline rotation of 0, 90, 180 or
        ' 270 paired with any other baseline rotation sets neither output, so the caller's X and Y
        ' are left as they were. For 0/270 with pageHeight 1000, IL 100 and BL 200 give X = 100
        ' and Y = 800.
        Select Case RotationIL
            Case 0 '0 DEG
                If RotationBL = 90 Then
                    coordinateX = coordinateIL
                    coordinateY = coordinateBL
                ElseIf RotationBL = 270 Then
                    coordinateX = coordinateIL
                    coordinateY = pageHeight - coordinateBL
                End If
            ' At inline rotations of 90 and 270 the axes swap: the baseline value becomes X and is
            ' flipped against pageWidth, while the inline value becomes Y and is flipped against
            ' pageHeight.
            Case 90 '90 DEG
                If RotationBL = 180 Then
                    coordinateX = pageWidth - coordinateBL
                    coordinateY = coordinateIL
                ElseIf RotationBL = 0 Then
                    coordinateX = coordinateBL
                    coordinateY = coordinateIL
                End If
            Case 180 '180 DEG
                If RotationBL = 270 Then
                    coordinateX = pageWidth - coordinateIL
                    coordinateY = pageHeight - coordinateBL
                ElseIf RotationBL = 90 Then
                    coordinateX = pageWidth - coordinateIL
                    coordinateY = coordinateBL
                End If
            Case 270 '270 DEG
                If RotationBL = 0 Then
                    coordinateX = coordinateBL
                    coordinateY = pageHeight - coordinateIL
                ElseIf RotationBL = 180 Then
                    coordinateX = pageWidth - coordinateBL
                    coordinateY = pageHeight - coordinateIL
                End If
            ' Any other inline rotation passes the values through unchanged.
            Case Else
                coordinateX = coordinateIL
                coordinateY = coordinateBL
        End Select


    End Sub


    '---------------------------------------------------------
    'convert coordinates from window orientation (X/Y)
    'to AFP orientation (Inline/Baseline)
    '---------------------------------------------------------
    Public Sub AFPcoordinate_GetIBfromXY(ByVal coordinateX As Integer, ByVal coordinateY As Integer, ByVal RotationIL As Integer, ByVal RotationBL As Integer, ByVal pageWidth As Integer, ByVal pageHeight As Integer, ByRef coordinateIL As Integer, ByRef coordinateBL As Integer)

        ' Reverses AFPcoordinate_GetXYfromIB for each pair it handles, so a round trip through
        ' both returns the starting values. For example, 90/180 maps X = pageWidth - BL back to BL
        ' = pageWidth - X. Unlisted baseline rotations leave IL and BL untouched.
        Select Case RotationIL
            Case 0 '0 DEG
                If RotationBL = 90 Then
                    coordinateIL = coordinateX
                    coordinateBL = coordinateY
                ElseIf RotationBL = 270 Then
                    coordinateIL = coordinateX
                    coordinateBL = pageHeight - coordinateY
                End If
            Case 90 '90 DEG
                If RotationBL = 180 Then
                    coordinateBL = pageWidth - coordinateX
                    coordinateIL = coordinateY
                ElseIf RotationBL = 0 Then
                    coordinateBL = coordinateX
                    coordinateIL = coordinateY
                End If
            Case 180 '180 DEG
                If RotationBL = 270 Then
                    coordinateIL = pageWidth - coordinateX
                    coordinateBL = pageHeight - coordinateY
                ElseIf RotationBL = 90 Then
                    coordinateIL = pageWidth - coordinateX
                    coordinateBL = coordinateY
                End If
            ' For 270/0, X was BL and Y was pageHeight - IL, so IL is recovered as pageHeight - Y;
            ' with pageHeight 1000 and Y 700, IL is 300.
            Case 270 '270 DEG
                If RotationBL = 0 Then
                    coordinateBL = coordinateX
                    coordinateIL = pageHeight - coordinateY
                ElseIf RotationBL = 180 Then
                    coordinateBL = pageWidth - coordinateX
                    coordinateIL = pageHeight - coordinateY
                End If
            Case Else
                coordinateIL = coordinateX
                coordinateBL = coordinateY
        End Select


    End Sub

End Class
