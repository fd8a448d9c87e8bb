Partial Friend Class clsAFP


    '*****************************************************************
    '  AFP constants for STRUCTURED FIELD IDs with known prefix length
    '****************************************************************

    '// Structured field identifiers from 1st and 2nd byte

    'PAGE PPO's
    '------------------------------------------------------------------------------
    'DOCUMENT PPO's
    'PAGE GROUP PPO's
    Public Const AFP_MPS = &HD3B15F
    ''' <summary>
    ''' AFP_MPO is the field ID that AFP_BuildMPOstring passes to AFP_CreateFieldPrefix.
    ''' </summary>
    Public Const AFP_MPO = &HD3ABD8
    '-----------------------------------------------------------------------
    '=======================================================================
    ' AFP constants for known Triplet IDs
    '=======================================================================
    Public Const MODCA_TRIP_ROI = &H6C
    '=======================================================================
    '----- AFP GOCA Orders ------------
    '------------------------------------------------------------------------
    '----- AFP IOCA FIELDS ------------
    Public Const IOCA_FIELD_PID = &H97 '- Pixel Data       decimal 151
    '------------------------------------------------------------------------
    Public Sub AFP_GetOBPinfo_Bytes(ByRef fieldData() As Byte,
                                   ByRef obpAreaXoffset As Integer,
                                   ByRef obpAreaYoffset As Integer,
                                   ByRef obpAreaXrotation As Integer,
                                   ByRef obpAreaYrotation As Integer,
                                   ByRef obpContentXoffset As Integer,
                                   ByRef obpContentYoffset As Integer,
                                   ByRef obpContentXrotation As Integer,
                                   ByRef obpContentYrotation As Integer,
                                   ByRef obpAreaPosID As Byte)
        ' Outputs follow the byte layout read below: an area position ID, three-byte X and Y
        ' offsets and two-byte X and Y rotations, then the same set again for the content origin,
        ' so one field yields two separate origins.
        Dim tmpValue As Integer
        Dim tmpByte As Byte
        Dim O1 As Integer
        'Out> AreaPosID, x/y - afp Pels
        'In> byte array holding the OBP structured field data
        'Note: tmpByte can/should be returned by this function when needed.
        'Note #2: Page Position and Object Definition Origin in different planes.
        'This is why there are two sets of X/Y offset values here!
        If fieldData(3) = &HD3 Then
            ' When byte 3 holds &HD3, the array is treated as carrying one extra byte before the
            ' field data, so every data offset shifts by one (9 instead of 8); each reader in this
            ' class makes the same test.
            O1 = 9
        Else
            O1 = 8
        End If
        obpAreaPosID = fieldData(O1 + 0)
        ' Byte O1+1 is skipped; the X offset comes from the three bytes at O1+2 to O1+4 and the Y
        ' offset from O1+5 to O1+7.
        obpAreaXoffset = AFP_4BytesToLONG(0, fieldData(O1 + 2), fieldData(O1 + 3), fieldData(O1 + 4), 24, False)
        obpAreaYoffset = AFP_4BytesToLONG(0, fieldData(O1 + 5), fieldData(O1 + 6), fieldData(O1 + 7), 24, False)
        tmpValue = AFP_4BytesToLONG(0, 0, fieldData(O1 + 8), fieldData(O1 + 9), 0, False)
        ' Rotation is a two-byte value: dividing by 256 keeps the high byte and doubling it gives
        ' the 0/90/180/270 scale, e.g. 11520 (&H2D00) gives 11520 / 256 * 2 = 90; the division is
        ' floating point, and an Integer target rounds away a lone low byte such as 1 (about 0.008
        ' becomes 0).
        obpAreaXrotation = tmpValue / 256 * 2
        tmpValue = AFP_4BytesToLONG(0, 0, fieldData(O1 + 10), fieldData(O1 + 11), 0, False)
        obpAreaYrotation = tmpValue / 256 * 2
        ' Byte O1+12 is skipped; the content origin repeats the area pattern starting at O1+13.
        obpContentXoffset = AFP_4BytesToLONG(0, fieldData(O1 + 13), fieldData(O1 + 14), fieldData(O1 + 15), 24, False)
        obpContentYoffset = AFP_4BytesToLONG(0, fieldData(O1 + 16), fieldData(O1 + 17), fieldData(O1 + 18), 24, False)
        tmpValue = AFP_4BytesToLONG(0, 0, fieldData(O1 + 19), fieldData(O1 + 20), 0, False)
        obpContentXrotation = tmpValue / 256 * 2
        tmpValue = AFP_4BytesToLONG(0, 0, fieldData(O1 + 21), fieldData(O1 + 22), 0, False)
        obpContentYrotation = tmpValue / 256 * 2
        tmpByte = fieldData(O1 + 23)
    End Sub
    '---------------------------------------------------------------------------
    ' Retrieves IoB info from an object area descriptor
    '---------------------------------------------------------------------------
    Public Sub AFP_GetIOBinfo_Bytes(ByRef fieldData() As Byte,
                                   fieldLength As Integer,
                                   ByRef iobObjName As String,
                                   ByRef iobObjType As Integer,
                                   ByRef iobAreaXoffset As Integer,
                                   ByRef iobAreaYoffset As Integer,
                                   ByRef iobAreaXrotation As Integer,
                                   ByRef iobAreaYrotation As Integer,
                                   ByRef iobAreaWidth As Integer,
                                   ByRef iobAreaHeight As Integer,
                                   ByRef iobContentXoffset As Integer,
                                   ByRef iobContentYoffset As Integer,
                                   ByRef iobDPIx As Integer,
                                   ByRef iobDPIy As Integer)
        ' Width, height and resolution are written only when their triplets appear, so callers see
        ' their own prior values for any triplet the field lacks.
        Dim tmpValue As Integer
        Dim trpLen As Integer
        Dim trpID As Integer
        Dim offsetAdjust As Integer
        Dim fqName As String
        Dim fqType As Integer
        If fieldData(3) = &HD3 Then
            offsetAdjust = 9
        Else
            offsetAdjust = 8
        End If
        ' The name comes from the eight bytes at the data start; byte offsetAdjust+8 is skipped
        ' and the object type is read from +9.
        iobObjName = ArrayB_GetString(fieldData, offsetAdjust, 8)
        iobObjType = fieldData(offsetAdjust + 9)
        iobAreaXoffset = AFP_4BytesToLONG(0, fieldData(offsetAdjust + 10), fieldData(offsetAdjust + 11), fieldData(offsetAdjust + 12), 0, False)
        ' Three &HFF bytes assemble to 16777215 (&HFFFFFF); that all-ones value becomes -1 so
        ' callers can tell it apart from a real offset.
        If iobAreaXoffset = 16777215 Then iobAreaXoffset = -1
        iobAreaYoffset = AFP_4BytesToLONG(0, fieldData(offsetAdjust + 13), fieldData(offsetAdjust + 14), fieldData(offsetAdjust + 15), 0, False)
        If iobAreaYoffset = 16777215 Then iobAreaYoffset = -1
        tmpValue = AFP_4BytesToLONG(0, 0, fieldData(offsetAdjust + 16), fieldData(offsetAdjust + 17), 0, False)
        ' An all-ones rotation (&HFFFF = 65535) is passed through unscaled, so callers get 65535
        ' rather than 65535 / 256 * 2 = 512.
        If tmpValue <> &HFFFF Then
            iobAreaXrotation = tmpValue / 256 * 2
        Else
            iobAreaXrotation = tmpValue
        End If
        tmpValue = AFP_4BytesToLONG(0, 0, fieldData(offsetAdjust + 18), fieldData(offsetAdjust + 19), 0, False)
        If tmpValue <> &HFFFF Then
            iobAreaYrotation = tmpValue / 256 * 2
        Else
            iobAreaYrotation = tmpValue
        End If
        ' The content offsets have no all-ones test, so &HFFFFFF arrives here as 16777215.
        iobContentXoffset = AFP_4BytesToLONG(0, fieldData(offsetAdjust + 20), fieldData(offsetAdjust + 21), fieldData(offsetAdjust + 22), 0, False)
        iobContentYoffset = AFP_4BytesToLONG(0, fieldData(offsetAdjust + 23), fieldData(offsetAdjust + 24), fieldData(offsetAdjust + 25), 0, False)
        ' The fixed part is 26 bytes long, and the triplets start right after it.
        offsetAdjust = offsetAdjust + 26
        fqName = ""
        ' The loop runs while at least two bytes remain before fieldLength.
        Do Until offsetAdjust >= fieldLength - 1
            ' FQN triplet is: len &H02 fqType ... name
            AFPfield_ReadTriplet_Bytes(fieldData, offsetAdjust, trpID, trpLen)
            ' A later triplet of the same kind overwrites values set by an earlier one.
            If trpID = MODCA_TRIP_OMU Then
                AFPtrip_GetOMUinfo_Bytes(fieldData, offsetAdjust, iobDPIx, iobDPIy)
            ElseIf trpID = MODCA_TRIP_OAS Then
                AFPtrip_GetOASinfo_Bytes(fieldData, offsetAdjust, iobAreaWidth, iobAreaHeight)
            ElseIf trpID = &H2 Then
                AFPtrip_GetFQNinfo_Bytes(fieldData, offsetAdjust, fqName, fqType, 0)
                ' Only an FQN of type 1 replaces the name taken from the fixed part; other types
                ' are read and dropped.
                If fqType = 1 Then iobObjName = fqName
            End If
            ' A triplet length below 1 would never advance the offset, so the loop exits instead
            ' of repeating on the same bytes.
            If trpLen < 1 Then Exit Do
            offsetAdjust = offsetAdjust + trpLen
        Loop
    End Sub
    '---------------------------------------------------------------------------
    ' returns X,Y offsets in AFP units
    '---------------------------------------------------------------------------
    Public Sub AFP_GetPGP1info_Bytes(ByRef fieldData() As Byte,
                                    ByRef Xoffset As Integer,
                                    ByRef Yoffset As Integer)
        ' No triplets or repeating groups are parsed; two three-byte offsets are read straight
        ' from the data start, so fieldData needs at least O1+6 bytes.
        Dim O1 As Integer
        If fieldData(3) = &HD3 Then
            O1 = 9
        Else
            O1 = 8
        End If
        Xoffset = AFP_4BytesToLONG(0, fieldData(O1 + 0), fieldData(O1 + 1), fieldData(O1 + 2), 0, False)
        Yoffset = AFP_4BytesToLONG(0, fieldData(O1 + 3), fieldData(O1 + 4), fieldData(O1 + 5), 0, False)
    End Sub
    ''' <summary>
    ''' pmcID comes from the first data byte. The name, offsets and resolution are written only when
    ''' matching triplets exist, so callers should preset them.
    ''' </summary>
    Public Sub AFP_GetPMCinfo_Bytes(ByRef fieldData() As Byte,
                                   fieldLength As Integer,
                                   ByRef pmcID As Integer,
                                   ByRef pmcObjName As String,
                                   ByRef pmcObjXoffset As Integer,
                                   ByRef pmcObjYoffset As Integer,
                                   ByRef pmcObjDPIx As Integer,
                                   ByRef pmcObjDPIy As Integer)
        'Parameters
        'In> fieldData>all field data
        '    fieldLength>length of the field data
        'Out> Valid data extracted from map page references
        Dim fileIndex As Integer
        Dim trpLen As Integer
        Dim trpID As Integer
        Dim O1 As Integer
        'The last instance of the object-related triplets wins.
        If fieldData(3) = &HD3 Then
            O1 = 9
        Else
            O1 = 8
        End If
        pmcID = fieldData(O1)
        ' Byte O1+1 is skipped; triplets begin at O1+2.
        fileIndex = O1 + 2
        ' Unlike the IOB triplet loop, this one runs up to fieldLength itself.
        Do Until fileIndex >= fieldLength
            AFPfield_ReadTriplet_Bytes(fieldData, fileIndex, trpID, trpLen)
            If trpID = MODCA_TRIP_OMU Then
                AFPtrip_GetOMUinfo_Bytes(fieldData, fileIndex, pmcObjDPIx, pmcObjDPIy)
            ElseIf trpID = MODCA_TRIP_ROI Then
                ' One ROI triplet supplies the name and both offsets together.
                AFPtrip_GetROIinfo_Bytes(fieldData, fileIndex, pmcObjName, pmcObjXoffset, pmcObjYoffset)
            End If
            ' A length below 1 would stall the index, so parsing stops there.
            If trpLen < 1 Then Exit Do
            fileIndex = fileIndex + trpLen
        Loop
    End Sub
    ''' <summary>
    ''' Copies the repeating group at 1-based position rgIndex; any rgIndex below 1 matches the
    ''' first group. If rgIndex exceeds the group count, every output keeps the zero or False value
    ''' set below.
    ''' </summary>
    Public Sub AFP_GetPGPinfo_ByRGindex_Bytes(ByRef fieldData() As Byte,
                                            fieldLength As Integer,
                                            rgIndex As Integer,
                                            ByRef pgpXoffset As Integer,
                                            ByRef pgpYoffset As Integer,
                                            ByRef pgpRotation As Integer,
                                            ByRef pgpNupPartition As Integer,
                                            ByRef pgpBackSide As Boolean)
        Dim curIndex As Integer
        Dim rgCount As Integer
        Dim testLen As Integer
        Dim tmpValue As Integer
        Dim tmpString As String
        Dim O1 As Integer
        If fieldData(3) = &HD3 Then
            O1 = 9
        Else
            O1 = 8
        End If
        tmpString = ""
        ' The first group begins one byte after the data start.
        curIndex = O1 + 1
        pgpXoffset = 0
        pgpYoffset = 0
        pgpRotation = 0
        pgpNupPartition = 0
        pgpBackSide = False
        rgCount = 0
        ' The loop stops once fewer than 10 bytes remain before fieldLength, since each group read
        ' reaches curIndex+9.
        Do Until curIndex >= fieldLength - 9
            rgCount = rgCount + 1
            ' The first byte of each group is that group's length and is used to step to the next
            ' group.
            testLen = fieldData(curIndex)
            If rgCount = rgIndex Or rgIndex < 1 Then
                pgpXoffset = AFP_4BytesToLONG(0, fieldData(curIndex + 1), fieldData(curIndex + 2), fieldData(curIndex + 3), 0, False)
                pgpYoffset = AFP_4BytesToLONG(0, fieldData(curIndex + 4), fieldData(curIndex + 5), fieldData(curIndex + 6), 0, False)
                ' The rotation byte is doubled, so 45 gives 90 and 135 gives 270.
                pgpRotation = fieldData(curIndex + 7)
                pgpRotation = pgpRotation * 2
                ' Byte curIndex+8 is skipped; byte +9 packs the partition into its high hex digit
                ' and the side flag into its low hex digit.
                tmpValue = fieldData(curIndex + 9)
                tmpString = Hex(tmpValue)
                ' Hex drops a leading zero, so a single digit is padded: &H01 becomes "1", then
                ' "01", giving partition 0 and back side; &H21 gives partition 2 and back side;
                ' &H20 gives partition 2, front side.
                If Len(tmpString) Mod 2 = 1 Then
                    tmpString = "0" & tmpString
                End If
                pgpNupPartition = Val(Left(tmpString, 1))
                If Right(tmpString, 1) = "1" Then
                    pgpBackSide = True
                End If
                ' The loop stops at the first match, so later groups are never read.
                Exit Do
            End If
            If testLen < 1 Then Exit Do
            curIndex = curIndex + testLen
        Loop
    End Sub
    '---------------------------------------------------------------------------
    ' return full pgp collection, up to 256 repeating groups...
    ' calling code must handle errors when more groups are present
    '---------------------------------------------------------------------------
    Public Sub AFP_GetPGPinfo_Bytes(ByRef fieldData() As Byte,
                                   fieldLength As Integer,
                                   ByRef pgpXoffsets() As Integer,
                                   ByRef pgpYoffsets() As Integer,
                                   ByRef pgpRotations() As Integer,
                                   ByRef pgpNupPartitions() As Integer,
                                   ByRef pgpBackSides() As Boolean,
                                   ByRef pgpValueCount As Integer)
        'Out> offsets, rotations, NupPartitions (and face) of each repeating group
        Dim curIndex As Integer
        ' Uses the same group layout as AFP_GetPGPinfo_ByRGindex_Bytes but stores every group,
        ' zero-based, in parallel arrays; rgCount starts at 0, as every local Integer does, and
        ' serves as the next free slot.
        Dim rgCount As Integer
        Dim testLen As Integer
        Dim tmpValue As Integer
        Dim tmpString As String
        Dim O1 As Integer
        If fieldData(3) = &HD3 Then
            O1 = 9
        Else
            O1 = 8
        End If
        ' Moves the start one byte past the data start, where the first group begins.
        O1 = O1 + 1
        ' Each array gets 256 slots, 0 to 255, for the groups below.
        ReDim pgpXoffsets(255)
        ReDim pgpYoffsets(255)
        ReDim pgpRotations(255)
        ReDim pgpNupPartitions(255)
        ReDim pgpBackSides(255)
        tmpString = ""
        curIndex = O1
        'Entirely arbitrary limit of only 256 RG's here...
        Do Until curIndex >= fieldLength - 9
            testLen = fieldData(curIndex)
            pgpXoffsets(rgCount) = AFP_4BytesToLONG(0, fieldData(curIndex + 1), fieldData(curIndex + 2), fieldData(curIndex + 3), 0, False)
            pgpYoffsets(rgCount) = AFP_4BytesToLONG(0, fieldData(curIndex + 4), fieldData(curIndex + 5), fieldData(curIndex + 6), 0, False)
            ' The rotation byte is doubled, e.g. 90 for a stored 45.
            pgpRotations(rgCount) = fieldData(curIndex + 7)
            pgpRotations(rgCount) = pgpRotations(rgCount) * 2
            tmpValue = fieldData(curIndex + 9)
            tmpString = Hex(tmpValue)
            If Len(tmpString) Mod 2 = 1 Then
                tmpString = "0" & tmpString
            End If
            pgpNupPartitions(rgCount) = Val(Left(tmpString, 1))
            If Right(tmpString, 1) = "1" Then
                pgpBackSides(rgCount) = True
            Else
                pgpBackSides(rgCount) = False
            End If
            ' The count goes up before the length test, so a group whose length byte is 0 is still
            ' counted once.
            rgCount = rgCount + 1
            If testLen < 1 Then Exit Do
            curIndex = curIndex + testLen
        Loop
        'Small array accomodation
        If rgCount < 1 Then
            ' With no groups, the three coordinate arrays shrink to one slot while pgpValueCount
            ' reports 0.
            ReDim pgpXoffsets(0) : ReDim pgpYoffsets(0) : ReDim pgpRotations(0)
            pgpValueCount = 0
        Else
            ' Only the X, Y and rotation arrays are trimmed to rgCount; the partition and side
            ' arrays keep 256 entries, so read them only up to pgpValueCount - 1.
            ReDim Preserve pgpXoffsets(rgCount - 1)
            ReDim Preserve pgpYoffsets(rgCount - 1)
            ReDim Preserve pgpRotations(rgCount - 1)
            pgpValueCount = rgCount
        End If
    End Sub
    '**************************************************************************************************************
    '** extracts all useful medium map information at once, based on the bpgMMpageNum parameter.
    '** handles rotation in 0, 90, 180, 270 and N-up partitioning information.
    '** MMO is read for the overlay list, MMC for text suppression (TxtSupressionID).
    '**************************************************************************************************************
    '---------------------------------------------------------------------------
    ' returns X,Y offsets and rotation in afp units...
    ' returns FALSE whenever mediumMap is not found...
    '---------------------------------------------------------------------------
    Public Function AFPread_GetMediumMapInfo(
                      ByVal afpMMfileName As String,
                      ByVal afpMMoffset As Long,
                      ByVal bpgMMpageNum As Integer,
                      ByRef mmapWidth As Integer,
                      ByRef mmapHeight As Integer,
                      ByRef mmapDPIx As Integer,
                      ByRef mmapDPIy As Integer,
                      ByRef mmapXoffset As Integer,
                      ByRef mmapYoffset As Integer,
                      ByRef mmapRotation As Integer,
                      ByRef mmapCopyCount As Integer,
                      ByRef mmapJog As Boolean,
                      ByRef mmapNupPartition As Integer,
                      ByRef mmapBackSide As Boolean,
                      ByRef mmapTrayNum As Integer,
                      ByRef mmapOverlaysToApply() As String,
                      ByRef mmapOverlayCount As Integer,
                      ByRef mmapTxtSupressionID As Integer,
                      openFileNumber As Integer) As Boolean
        'parameters>
        '---------------------------------------------------------------------
        'out>mmapOverlaysToApply -the overlay name list
        'out>mmapOverlayCount- number of overlays to apply
        'in>bpgMMpageNum- the page number used to select the medium map
        '   (0 = any)
        Dim tmpLong As Long
        ' Walks the fields from afpMMoffset until an EMM field or end of file, reading each
        ' relevant field into byteVar for a parser that writes straight into the outputs. Later
        ' fields of one kind overwrite earlier values, except MMC, which is filtered by position.
        Dim tlen As Integer
        Dim useQ As Integer
        Dim Setup As Integer
        Dim k As Integer
        Dim j As Integer
        Dim binCount As Integer
        Dim fileNum As Integer
        Dim fileSize As Long
        ' aBin and aOVRs start as one-element arrays and are passed ByRef to the MMC and MMO
        ' parsers, which fill the overlay index list and the overlay name table.
        Dim aBin(0) As Integer
        Dim aOVRs(0) As String
        Dim byteVar() As Byte
        'Initialize output variables
        mmapWidth = 0
        mmapHeight = 0
        mmapDPIx = 0
        mmapDPIy = 0
        mmapXoffset = 0
        mmapYoffset = 0
        mmapRotation = 0
        ' On this path the copy count defaults to 1, while the error path below sets 0.
        mmapCopyCount = 1 'default simplex/single copy
        mmapOverlayCount = 0
        mmapJog = False
        mmapNupPartition = 0
        mmapBackSide = False
        mmapTrayNum = 0
        ' -1 remains when no parsed MMC supplies a text suppression value.
        mmapTxtSupressionID = -1
        'Check for valid parameters passed
        If afpMMfileName = "" Or afpMMoffset < 1 Then
            ReDim mmapOverlaysToApply(0)
            AFPread_GetMediumMapInfo = False
            Exit Function
        End If
        ' The trap covers only opening the file and reading its size; On Error GoTo 0 below turns
        ' it off, so errors while parsing fields reach the caller, not NF.
        On Error GoTo NF
        'use the openFileNumber argument when a file is already open
        If openFileNumber < 1 Then
            ' A handle is opened only when the caller passes none, and that choice decides whether
            ' it is closed later.
            modFileAPI.FileNum_OpenBINARY_ReadOnly(afpMMfileName, fileNum)
        Else
            fileNum = openFileNumber
        End If
        fileSize = modFileAPI.FileNum_GetFileSize(fileNum)
        On Error GoTo 0
        'lookup the MM in its AFP location, get the width, height, DPI,
        'rotation and copycount of this medium map...
        'start with afpMMoffset to find the exact mm
        tmpLong = afpMMoffset
        Setup = 0
        ' AFPfile_ReadField gives the field ID in useQ and its length in tlen for the field at
        ' tmpLong; the position is advanced by tlen at the loop's end.
        Do Until tmpLong >= fileSize
            AFPfile_ReadField("", tmpLong, useQ, tlen, fileNum)
            Select Case useQ
                Case AFP_PGP
                    ' The buffer holds exactly tlen bytes (0 to tlen - 1) and is filled from the
                    ' field start at tmpLong.
                    ReDim byteVar(tlen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(
                        fileNum, tmpLong, -1, byteVar)
                    ' The page number doubles as the repeating-group index, so page 2 picks the
                    ' second group and 0 picks the first.
                    AFP_GetPGPinfo_ByRGindex_Bytes(byteVar,
                          tlen, bpgMMpageNum, mmapXoffset,
                          mmapYoffset, mmapRotation,
                          mmapNupPartition, mmapBackSide)
                Case AFP_PGP1
                    ReDim byteVar(tlen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(
                        fileNum, tmpLong, -1, byteVar)
                    AFP_GetPGP1info_Bytes(byteVar, mmapXoffset, mmapYoffset)
                ' EMM ends this medium map, so fields after it are not applied.
                Case AFP_EMM
                    Exit Do
                Case AFP_MDD
                    ReDim byteVar(tlen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(
                        fileNum, tmpLong, -1, byteVar)
                    AFP_GetMDDinfo_Bytes(byteVar, tlen,
                          mmapDPIx, mmapDPIy, mmapWidth, mmapHeight, 0)
                Case AFP_MCC
                    ReDim byteVar(tlen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(
                        fileNum, tmpLong, -1, byteVar)
                    AFP_GetMCCinfo_Bytes(byteVar, mmapCopyCount)
                Case AFP_MMC
                    ReDim byteVar(tlen - 1)
                    ' Setup counts MMC fields in order, 1-based, and only the matching one is
                    ' parsed; 0 parses every MMC, so the last one's values stand. Example: with
                    ' three MMC fields and bpgMMpageNum 2, only the second is read.
                    Setup += 1
                    If bpgMMpageNum = Setup Or bpgMMpageNum = 0 Then
                        modFileAPI.FileNum_Binary_GetBytes(
                            fileNum, tmpLong, -1, byteVar)
                        AFP_GetMMCinfo_Bytes(byteVar,
                              tlen, mmapJog, 0, 0, mmapTrayNum,
                              0, aBin, binCount, mmapTxtSupressionID)
                    End If
                Case AFP_MMO
                    ReDim byteVar(tlen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(
                        fileNum, tmpLong, -1, byteVar)
                    ' j receives the overlay count and gates the overlay list built after the
                    ' loop.
                    AFP_GetMMOinfo_Bytes(byteVar, tlen, aOVRs, j)
            End Select
            ' A length below 1 could never advance tmpLong, so the walk ends there.
            If tlen < 1 Then Exit Do
            tmpLong = tmpLong + tlen
        Loop

        ' A handle supplied by the caller stays open; only one opened here is closed.
        If openFileNumber < 1 Then
            modFileAPI.FileNum_Close(fileNum)
        End If
        ' Setup is reused here as the counter of overlay names returned.
        Setup = 0
        ' Both a bin list from MMC and a name table from MMO are needed; otherwise the overlay
        ' list stays empty.
        If binCount > 0 And j > 0 Then
            ' The list holds at most 255 names (0 to 254) before trimming.
            ReDim mmapOverlaysToApply(254)
            For k = 0 To ArrayL_GetUBound(aBin)
                ' Each aBin entry indexes aOVRs, and empty names are skipped. Example: aBin = {1,
                ' 3} with aOVRs(1) = "X" and aOVRs(3) = "" yields one name and mmapOverlayCount 1.
                If aOVRs(aBin(k)) <> "" Then
                    mmapOverlaysToApply(Setup) = aOVRs(aBin(k))
                    Setup += 1
                End If
            Next
        End If
        If Setup > 0 Then
            ' Trims the list to exactly the names found.
            ReDim Preserve mmapOverlaysToApply(Setup - 1)
        Else
            ' With no overlays, callers get one empty slot and a count of 0.
            ReDim mmapOverlaysToApply(0)
        End If
        mmapOverlayCount = Setup
        AFPread_GetMediumMapInfo = True
        Exit Function
' Reached only when opening the file or reading its size fails. It closes a handle opened here,
' zeroes the outputs and returns False, while mmapTxtSupressionID keeps the -1 set earlier.
NF:
        'MM not found, or error?
        'Use default values
        If openFileNumber < 1 Then
            modFileAPI.FileNum_Close(fileNum)
        End If
        mmapWidth = 0
        mmapHeight = 0
        mmapDPIx = 0
        mmapDPIy = 0
        mmapXoffset = 0
        mmapYoffset = 0
        mmapRotation = 0
        mmapCopyCount = 0
        mmapJog = False
        mmapNupPartition = 0
        mmapBackSide = False
        mmapTrayNum = 0
        mmapOverlayCount = 0
        ReDim mmapOverlaysToApply(0)
        AFPread_GetMediumMapInfo = False
    End Function
    '---------------------------------------------------------------------------
    ' guesses whether a string holds EBCDIC text rather than structured field data:
    ' counts bytes in structured-field-like ranges against object-like ranges,
    ' ASCII spaces against EBCDIC spaces, and high bytes
    '---------------------------------------------------------------------------
    Public Function AFP_IsTextEbcdic(ByRef theTXT As String) As Boolean
        'returns False whenever structured-field-like bytes outnumber the others.
        ' for TXT = "" returns true...
        Dim txtLen As Integer
        Dim aseSfc As Integer ' =74 to 80
        Dim aseSba As Integer
        Dim aseScc As Integer ' =106 to 112
        Dim aseSef As Integer
        Dim aseGoc As Integer ' =209 to 215
        Dim aseIoc As Integer
        Dim aseCid As Integer ' =145 to 151
        Dim aseLid As Integer
        Dim ebcCntl As Integer
        Dim ebcCode As Integer
        Dim ebcLoop As Integer
        Dim ebcSoh As Integer
        Dim asxSF As Integer
        Dim asxOBJ As Integer
        Dim m8 As Integer
        txtLen = Len(theTXT)
        'structured field ranges
        aseSfc = &H4A
        aseSba = &H50
        aseScc = &H6A
        aseSef = &H70
        'object ranges
        aseGoc = &HD1
        aseIoc = &HD7
        aseCid = &H91
        aseLid = &H97
        ' Both tallies start at 1, so a tie returns True; so does any string of three characters
        ' or fewer, which never moves the range tallies, and "" skips the loop entirely.
        asxOBJ = 1
        asxSF = 1
        For ebcLoop = 1 To txtLen
            ebcCode = Asc(Mid(theTXT, ebcLoop, 1))
            'ASCII space
            If ebcCode = 32 Then ebcCntl = ebcCntl + 1
            'EBCDIC space
            If ebcCode = 64 Then ebcSoh = ebcSoh + 1
            If ebcCode > 127 Then m8 = m8 + 1
            ' Range hits count only when txtLen exceeds 3; each character can add to at most one
            ' of the two tallies.
            If ((ebcCode >= aseSfc And ebcCode <= aseSba) Or (ebcCode >= aseScc And ebcCode <= aseSef)) And txtLen > 3 Then asxSF = asxSF + 1
            If ((ebcCode >= aseGoc And ebcCode <= aseIoc) Or (ebcCode >= aseCid And ebcCode <= aseLid)) And txtLen > 3 Then asxOBJ = asxOBJ + 1
        Next ebcLoop
        ' More EBCDIC spaces than ASCII spaces, with at least three, forces True, since asxSF = 0
        ' can never exceed asxOBJ, which is at least 1.
        If ebcSoh > ebcCntl And ebcSoh > 2 Then asxSF = 0
        ' Gives the same forced True when more than half the characters are above 127, e.g. six of
        ' ten.
        If m8 > txtLen / 2 Then asxSF = 0
        ' Example: "JKLMN" has codes 74 to 78, all inside 74 to 80, so asxSF is 6 against asxOBJ 1
        ' and the result is False.
        If asxSF > asxOBJ Then
            AFP_IsTextEbcdic = False
        Else
            AFP_IsTextEbcdic = True
        End If
    End Function
    '---------------------------------------------------------------------------
    ' same test as AFP_IsTextEbcdic, on the first txtLen bytes of a byte array
    '---------------------------------------------------------------------------
    Public Function AFP_IsTextEbcdic_Bytes(ByRef theTXT() As Byte, txtLen As Integer) As Boolean
        ' Only theTXT(0) to theTXT(txtLen - 1) are examined, so txtLen must not exceed the array
        ' length; txtLen 0 returns True.
        Dim aseSfc As Integer ' =74 to 80
        Dim aseSba As Integer
        Dim aseScc As Integer ' =106 to 112
        Dim aseSef As Integer
        Dim aseGoc As Integer ' =209 to 215
        Dim aseIoc As Integer
        Dim aseCid As Integer ' =145 to 151
        Dim aseLid As Integer
        Dim ebcCntl As Integer
        Dim ebcCode As Integer
        Dim ebcLoop As Integer
        Dim ebcSoh As Integer
        Dim asxSF As Integer
        Dim asxOBJ As Integer
        Dim m8 As Integer
        'Definitions
        aseSfc = &H4A
        aseSba = &H50
        aseScc = &H6A
        aseSef = &H70
        aseGoc = &HD1
        aseIoc = &HD7
        aseCid = &H91
        aseLid = &H97
        ' Starting both tallies at 1 makes a tie, or an input of three bytes or fewer, return
        ' True.
        asxOBJ = 1
        asxSF = 1
        'Collect count
        For ebcLoop = 0 To txtLen - 1
            ebcCode = theTXT(ebcLoop)
            'ASCII space
            If ebcCode = 32 Then ebcCntl = ebcCntl + 1
            'EBCDIC space
            If ebcCode = 64 Then ebcSoh = ebcSoh + 1
            If ebcCode > 127 Then m8 = m8 + 1
            If ((ebcCode >= aseSfc And ebcCode <= aseSba) Or
                   (ebcCode >= aseScc And ebcCode <= aseSef)) And
                   txtLen > 3 Then asxSF = asxSF + 1
            If ((ebcCode >= aseGoc And ebcCode <= aseIoc) Or
                   (ebcCode >= aseCid And ebcCode <= aseLid)) And
                   txtLen > 3 Then asxOBJ = asxOBJ + 1
        Next ebcLoop
        ' The same overrides apply: a majority of EBCDIC spaces, or of high bytes, forces True.
        If ebcSoh > ebcCntl And ebcSoh > 2 Then asxSF = 0
        If m8 > txtLen / 2 Then asxSF = 0
        If asxSF > asxOBJ Then
            AFP_IsTextEbcdic_Bytes = False
        Else
            AFP_IsTextEbcdic_Bytes = True
        End If
    End Function
    '---------------------------------------------------------------------------
    Public Function AFP_BuildMCF1string(ByRef CodedFontNameArray() As String,
                                       ByRef CodePageNameArray() As String,
                                       ByRef CharSetNameArray() As String,
                                       ByRef mcfMapCount As Integer,
                                       ByRef mcfHighestFontNum As Integer) As String
        'Parameters
        'Out> AFP_BuildMCF1string
        'In (CFNA)>CodedFontNameArray
        '(CPNA)>CodePageNameArray
        '(CSNA)>CharSetNameArray
        ' mcfMapCount and mcfHighestFontNum are not used...

        Dim mcfData As String
        ' Each group built below is 30 bytes when AFP_FixStrLen yields 8 characters (1 ID byte, 3
        ' zeros, 24 name bytes, 2 filler), matching the 30 written as the lead-in's first byte.
        Dim codePage As String
        Dim charSet As String
        Dim fontName As String
        Dim sfPrefix As String
        Dim useID As Integer
        Dim fontNum As Integer
        mcfData = ""
        codePage = ""
        charSet = ""
        fontName = ""
        'MCF-1 data lead-in: (char 30, 0*3)
        useID = 30
        mcfData = mcfData & Chr(useID)
        mcfData = mcfData & vbNullChar & vbNullChar & vbNullChar
        'Loop on CFNA building one repeating group per font,
        'then create, return concatenated string...
        For fontNum = 0 To CodedFontNameArray.Length - 1
            ' Len serves as a truth value: a non-empty coded font name wins. Code page and
            ' character set names are used only when it is empty and both are non-empty; otherwise
            ' that index writes no group.
            If Len(CodedFontNameArray(fontNum)) Then
                fontName = AFP_FixStrLen(CodedFontNameArray(fontNum), 8)
                fontName = AFP_ascii2ebcdic_String(fontName)
                ' The array index itself becomes the font ID byte, so skipped indexes leave gaps
                ' in the IDs.
                mcfData = mcfData & Chr(fontNum)
                mcfData = mcfData & vbNullChar & vbNullChar & vbNullChar
                mcfData = mcfData & fontName
                'Use FF to fill out the code page and character set names
                mcfData = mcfData & New String(Chr(255), 24 - Len(fontName))
                mcfData = mcfData & vbNullChar & vbNullChar 'filler
            ElseIf Len(CodePageNameArray(fontNum)) <> 0 And Len(CharSetNameArray(fontNum)) <> 0 Then
                codePage = AFP_FixStrLen(CodePageNameArray(fontNum), 8)
                codePage = AFP_ascii2ebcdic_String(codePage)
                charSet = AFP_FixStrLen(CharSetNameArray(fontNum), 8)
                charSet = AFP_ascii2ebcdic_String(charSet)
                mcfData = mcfData & Chr(fontNum)
                mcfData = mcfData & vbNullChar & vbNullChar & vbNullChar
                'Use FF to fill out the coded font name
                mcfData = mcfData & New String(Chr(255), 8)
                mcfData = mcfData & codePage & charSet
                mcfData = mcfData & vbNullChar & vbNullChar 'filler
            End If
        Next
        'Structured Field
        sfPrefix = AFP_CreateFieldPrefix(AFP_MCF1, mcfData)
        AFP_BuildMCF1string = sfPrefix & mcfData
    End Function
    '---------------------------------------------------------------------------
    Public Function AFP_BuildMPSstring(ByRef psgNameArray() As String, psgNameCount As Integer) As String
        'Parameters
        'Out> AFP_BuildMPSstring
        'In> psgNameArray and psgNameCount
        '-------------------------
        Dim mpsData As String
        ' Each group is 4 zero bytes plus an 8-byte EBCDIC name, 12 bytes when AFP_FixStrLen
        ' yields 8 characters, matching the lead-in value 12.
        Dim sfPrefix As String
        Dim Loop1 As Integer
        Dim useID As Integer
        Dim psgName As String
        mpsData = ""
        psgName = ""
        'MPS data lead-in: (char 12, 0*3)
        useID = 12
        mpsData = mpsData & Chr(useID)
        mpsData = mpsData & vbNullChar & vbNullChar & vbNullChar
        'Repeat the following psg name data for each PSG
        '- and return/concatenate all the pieces
        For Loop1 = 0 To psgNameCount - 1
            If Len(psgNameArray(Loop1)) Then
                psgName = AFP_FixStrLen(psgNameArray(Loop1), 8)
                psgName = AFP_ascii2ebcdic_String(psgName)
                mpsData = mpsData & New String(Chr(0), 4)
                'psg NAME in EBCDIC
                mpsData = mpsData & psgName
            End If
        Next
        'create the correct SF prefix
        sfPrefix = AFP_CreateFieldPrefix(AFP_MPS, mpsData)
        AFP_BuildMPSstring = sfPrefix & mpsData 'returns = SF prefix + data
    End Function
    '----------------------------------------------------------------------------
    Public Function AFP_BuildMPOstring(ByRef ovrNameArray() As String, ByRef ovrIDarray() As Integer, ovrNameCount As Integer) As String
        'Map Page Overlay
        Dim mpoData As String
        ' Each non-empty overlay name yields one group: a two-byte group length, a name triplet
        ' and an overlay ID triplet, with names and IDs paired by index.
        Dim eachRecordString As String
        Dim useID As String
        Dim Idx As Integer
        Dim recLen As Integer
        Dim resourceName As String
        Dim recHDR As String
        Dim recDATA As String
        Dim loopVar As Integer
        Dim listCount As Integer
        Dim Lo As Byte
        Dim Hi As Byte
        mpoData = ""
        eachRecordString = ""
        Idx = 0
        listCount = -1
        ' The suppressed errors let an unallocated array pass: Idx stays 0 and listCount -1, so
        ' the loop never runs and only the prefix with empty data returns.
        On Error Resume Next
        Idx = LBound(ovrNameArray)
        listCount = UBound(ovrNameArray)
        On Error GoTo 0
        For loopVar = Idx To listCount
            If Len(ovrNameArray(loopVar)) Then
                resourceName = AFP_FixStrLen(ovrNameArray(loopVar), 8)
                resourceName = AFP_ascii2ebcdic_String(resourceName)
                eachRecordString = ""
                recHDR = ""
                'resource name triplet
                recHDR = recHDR & Chr(2) & Chr(&H84)
                'Filler NUL byte
                recHDR = recHDR & vbNullChar
                'FRM name
                recHDR = recHDR & resourceName
                ' A triplet length counts its own length byte: 2 + 1 + 8 = 11 header characters
                ' plus 1 gives 12 for an 8-character name.
                recLen = Len(recHDR) + 1
                'Prepend recLen
                eachRecordString = eachRecordString & Chr(recLen) & recHDR

                recDATA = ""
                'overlay id triplet
                recDATA = recDATA & Chr(&H24) & Chr(2)
                ' The ID is written as one character, so each ovrIDarray value must fit in one
                ' byte.
                recDATA = recDATA & Chr(ovrIDarray(loopVar))
                ' The ID triplet is 3 characters, so its length byte is 4.
                recLen = Len(recDATA) + 1
                eachRecordString = eachRecordString & Chr(recLen) & recDATA

                'prefix the repeating group length (record length + 2)
                AFP_4BytesFromLONG(Len(eachRecordString) + 2, 0, 0, Lo, Hi)
                ' Lo and Hi from AFP_4BytesFromLONG lead each group, in that order.
                eachRecordString = Chr(Lo) & Chr(Hi) & eachRecordString
                mpoData = mpoData & eachRecordString

            End If

        Next

        ' useID here holds the field prefix string, not a numeric ID.
        useID = AFP_CreateFieldPrefix(AFP_MPO, mpoData)

        AFP_BuildMPOstring = useID & mpoData

    End Function
    '---------------------------------------------------------------------------
    ' writes basic data string for standard images 1:1
    ' note that pgd is applicable to both 1bit and multibit images
    '---------------------------------------------------------------------------
    Public Function AFP_BuildPGDstring(pgWidth As Integer,
                                       pgHeight As Integer,
                                       pgDPIx As Integer,
                                       pgDPIy As Integer) As String
        ' The data is 15 bytes: 2 zero bytes, two 2-byte resolutions, two 3-byte sizes and 3 zero
        ' filler bytes.
        Dim PGDdata As String
        Dim pgdSF As String
        Dim Lo As Byte
        Dim Hi As Byte
        Dim Ebc As Byte
        PGDdata = ""
        PGDdata = PGDdata & vbNullChar & vbNullChar
        ' Resolution is multiplied by 10 before being split, e.g. 300 becomes 3000, and the result
        ' must fit in the two bytes written.
        AFP_4BytesFromLONG((pgDPIx * &HA), 0, 0, Lo, Hi)
        PGDdata = PGDdata & Chr(Lo) & Chr(Hi)
        AFP_4BytesFromLONG((pgDPIy * &HA), 0, 0, Lo, Hi)
        PGDdata = PGDdata & Chr(Lo) & Chr(Hi)
        ' Width and height take three bytes each, concatenated in the order of the third, fourth
        ' and fifth outputs of AFP_4BytesFromLONG.
        AFP_4BytesFromLONG(pgWidth, 0, Lo, Ebc, Hi)
        PGDdata = PGDdata & Chr(Lo) & Chr(Ebc) & Chr(Hi)
        AFP_4BytesFromLONG(pgHeight, 0, Lo, Ebc, Hi)
        PGDdata = PGDdata & Chr(Lo) & Chr(Ebc) & Chr(Hi)
        'filler
        PGDdata = PGDdata & New String(Chr(0), 3)
        ' The prefix is built from the finished 15-byte data and placed in front of it.
        pgdSF = AFP_CreateFieldPrefix(AFP_PGD, PGDdata)
        AFP_BuildPGDstring = pgdSF & PGDdata
    End Function

End Class
