Option Strict Off
Option Explicit On

Partial Friend Class clsAFP



    '=========================
    'triplet IDs (single byte values)
    '=========================
    Public Const MODCA_TRIP_ATV As Integer = &H36

    '=========================
    'GOCA order codes
    '=========================

    '=========================
    'PTOCA Control Sequence codes
    '=========================

    Public Sub AFP_GetIPSinfo_Bytes(ByRef fieldData() As Byte, ByRef psegName As String, ByRef psegXoffset As Integer, ByRef psegYoffset As Integer)
        ' Reads a fixed layout: an 8-byte name at the data start, then two 3-byte offsets at
        ' offset+8 and offset+11. All three outputs are overwritten on every call, and no triplets
        ' are examined.
        Dim offset As Integer

        ' Each reader here chooses its data start the same way: when byte 3 of the buffer equals
        ' &HD3 the parameters begin at index 9, otherwise at index 8. The buffer must therefore
        ' hold the field from its first byte, and every later position is relative to offset.
        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        psegName = Me.ArrayB_GetString(fieldData, offset + 0, 8)

        ' Each 3-byte offset is first assembled with 0 as the fifth argument, so the raw value can
        ' be compared with &HFFFFFF, the value produced when all three bytes are &HFF.
        psegXoffset = AFP_4BytesToLONG(0, fieldData(offset + 8), fieldData(offset + 9), fieldData(offset + 10), 0, False)
        psegYoffset = AFP_4BytesToLONG(0, fieldData(offset + 11), fieldData(offset + 12), fieldData(offset + 13), 0, False)
        ' Only a value that is not all &HFF bytes is re-read with 24 as the fifth argument. An
        ' all-&HFF value comes back unchanged as &HFFFFFF, so a caller must test for it before
        ' using it as a position.
        If psegXoffset <> &HFFFFFF Then
            psegXoffset = AFP_4BytesToLONG(0, fieldData(offset + 8), fieldData(offset + 9), fieldData(offset + 10), 24, False)
        End If
        If psegYoffset <> &HFFFFFF Then
            psegYoffset = AFP_4BytesToLONG(0, fieldData(offset + 11), fieldData(offset + 12), fieldData(offset + 13), 24, False)
        End If
    End Sub

    ''' <summary>
    ''' Same name and offset layout as AFP_GetIPSinfo_Bytes, plus an optional rotation byte at
    ''' offset+14 and, from offset+16 on, triplets that can replace the 8-byte name.
    ''' </summary>
    Public Sub AFP_GetIPOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ovlyName As String, ByRef ovlyXoffset As Integer, ByRef ovlyYoffset As Integer, ByRef ovlyRotation As Integer)
        Dim offset As Integer
        Dim newName As String, newType As Integer, rotationCode As Integer, tripletID As Integer, tripletLength As Integer

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        ovlyName = Me.ArrayB_GetString(fieldData, offset + 0, 8)

        ovlyXoffset = AFP_4BytesToLONG(0, fieldData(offset + 8), fieldData(offset + 9), fieldData(offset + 10), 0, False)
        ovlyYoffset = AFP_4BytesToLONG(0, fieldData(offset + 11), fieldData(offset + 12), fieldData(offset + 13), 0, False)
        ' Same all-&HFF test as in AFP_GetIPSinfo_Bytes: only values that are not &HFFFFFF are
        ' re-read with 24 as the fifth argument.
        If ovlyXoffset <> &HFFFFFF Then
            ovlyXoffset = AFP_4BytesToLONG(0, fieldData(offset + 8), fieldData(offset + 9), fieldData(offset + 10), 24, False)
        End If
        If ovlyYoffset <> &HFFFFFF Then
            ovlyYoffset = AFP_4BytesToLONG(0, fieldData(offset + 11), fieldData(offset + 12), fieldData(offset + 13), 24, False)
        End If
        ' The rotation byte is used only when fieldLength shows the field reaching past offset+14.
        ' The byte is doubled, so a byte of 45 yields 90, and a field that ends earlier reports
        ' rotation 0.
        If fieldLength > offset + 14 Then
            rotationCode = fieldData(offset + 14)
            ovlyRotation = (rotationCode * 2)
        Else
            ovlyRotation = 0
        End If

        newName = ""
        ' Triplets start two bytes after the rotation byte. Each pass reads one triplet's ID and
        ' length and steps by that length. A length of zero or less stops the walk, so a bad
        ' triplet cannot hold the loop in place.
        offset = offset + 16
        Do While offset < fieldLength
            Me.AFPfield_ReadTriplet_Bytes(fieldData, offset, tripletID, tripletLength)
            If tripletLength <= 0 Then Exit Do
            ' A triplet with ID 2 goes to AFPtrip_GetFQNinfo_Bytes. The name it carries replaces
            ' the 8-byte name only when the reported type is 1, and a later such triplet overrides
            ' an earlier one.
            If tripletID = &H2 Then
                Me.AFPtrip_GetFQNinfo_Bytes(fieldData, offset, newName, newType, 0)
                If newType = &H1 Then
                    ovlyName = newName
                End If
            End If
            offset = offset + tripletLength
        Loop

    End Sub

    ''' <summary>
    ''' The two offsets and the two orientations are each 2-byte values at offset+2 through
    ''' offset+9. The first two bytes after the data start are not read.
    ''' </summary>
    Public Sub AFP_GetLNDinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef LNDoffsetX As Integer, ByRef LNDoffsetY As Integer, ByRef lndOrientIL As Integer, ByRef lndOrientBL As Integer)
        Dim offset As Integer

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        LNDoffsetX = AFP_4BytesToLONG(0, 0, fieldData(offset + 2), fieldData(offset + 3), 0, False)
        LNDoffsetY = AFP_4BytesToLONG(0, 0, fieldData(offset + 4), fieldData(offset + 5), 0, False)
        ' These defaults hold whenever an orientation value is not one of the four listed codes:
        ' the inline value stays 0 and the baseline value stays 90.
        lndOrientIL = 0
        lndOrientBL = 90

        Dim tmp As Integer = AFP_4BytesToLONG(0, 0, fieldData(offset + 6), fieldData(offset + 7), 0, False)
        ' Maps the four recognised 2-byte codes to degrees: &H0 to 0, &H2D00 to 90, &H5A00 to 180
        ' and &H8700 to 270. Any other code keeps the default set above.
        Select Case tmp
            Case &H0
                lndOrientIL = 0
            Case &H2D00
                lndOrientIL = 90
            Case &H5A00
                lndOrientIL = 180
            Case &H8700
                lndOrientIL = 270
        End Select

        tmp = AFP_4BytesToLONG(0, 0, fieldData(offset + 8), fieldData(offset + 9), 0, False)
        ' The baseline orientation uses the same four-code table, read from offset+8 and offset+9.
        Select Case tmp
            Case &H0
                lndOrientBL = 0
            Case &H2D00
                lndOrientBL = 90
            Case &H5A00
                lndOrientBL = 180
            Case &H8700
                lndOrientBL = 270
        End Select


    End Sub

    Public Sub AFP_GetLNCinfo_Bytes(ByRef fieldData() As Byte, ByRef LNDcount As Integer)
        Dim offset As Integer

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        ' The count is the 2-byte value at the very start of the parameter data; nothing after it
        ' is read.
        LNDcount = AFP_4BytesToLONG(0, 0, fieldData(offset + 0), fieldData(offset + 1), 0, False)
    End Sub

    Public Sub AFP_GetMCF1info_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef CodedFontNameArray() As String, ByRef CodePageNameArray() As String, ByRef CharSetNameArray() As String, ByRef mcf1MapCount As Integer, ByRef mcf1HighestFontNum As Integer)
        Dim offset As Integer, maxFonts As Integer
        Dim fontNum As Integer, sectionLength As Integer
        Dim cFName As String, cPName As String, csLname As String

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        ' All three name arrays are cleared and sized to indexes 0 through 255. A font number read
        ' from one byte can then be used directly as an index, and unused slots stay Nothing until
        ' the trim at the end.
        maxFonts = 255
        ReDim CodedFontNameArray(maxFonts)
        ReDim CodePageNameArray(maxFonts)
        ReDim CharSetNameArray(maxFonts)
        ' The first data byte gives the length of every repeating group, and the groups begin four
        ' bytes later. That single length is applied to all groups, and a length of 0 skips the
        ' loop entirely.
        sectionLength = fieldData(offset + 0)
        offset = offset + 4

        mcf1MapCount = 0
        mcf1HighestFontNum = -1
        ' Each group carries its font number in its first byte and three 8-byte names at +4, +12
        ' and +20, which go to CodedFontNameArray, CodePageNameArray and CharSetNameArray in that
        ' order.
        Do While offset < fieldLength AndAlso sectionLength > 0
            fontNum = fieldData(offset + 0)
            cFName = Me.ArrayB_GetString(fieldData, offset + 4, 8)
            cPName = Me.ArrayB_GetString(fieldData, offset + 12, 8)
            csLname = Me.ArrayB_GetString(fieldData, offset + 20, 8)
            ' A name whose first two characters are Chr(255) is treated as absent and becomes an
            ' empty string, so it cannot overwrite a slot below.
            If Left$(cFName, 2) = Chr(255) & Chr(255) Then cFName = ""
            If Left$(cPName, 2) = Chr(255) & Chr(255) Then cPName = ""
            If Left$(csLname, 2) = Chr(255) & Chr(255) Then csLname = ""

            ' Only non-empty names are stored, so a later group with the same font number fills in
            ' names without clearing ones set earlier. mcf1MapCount counts every group handled,
            ' repeats of a number included.
            If fontNum <= maxFonts Then
                If Len(cFName) Then
                    CodedFontNameArray(fontNum) = cFName
                End If
                If Len(cPName) Then
                    CodePageNameArray(fontNum) = cPName
                End If
                If Len(csLname) Then
                    CharSetNameArray(fontNum) = csLname
                End If
                If fontNum > mcf1HighestFontNum Then mcf1HighestFontNum = fontNum
                mcf1MapCount = mcf1MapCount + 1
            End If
            offset = offset + sectionLength
        Loop

        ' The arrays are cut to end at the highest font number seen; with no groups that value is
        ' still -1. Any error from this resizing is ignored by On Error Resume Next, and normal
        ' error handling is restored afterwards.
        On Error Resume Next
        ReDim Preserve CodedFontNameArray(mcf1HighestFontNum) 'shrink array size to exclude trailing null values
        ReDim Preserve CodePageNameArray(mcf1HighestFontNum)
        ReDim Preserve CharSetNameArray(mcf1HighestFontNum)
        On Error GoTo 0
    End Sub

    Public Sub AFP_GetMMOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef strArray() As String, ByRef ovlyCount As Integer)
        Dim offset As Integer

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        ' The output starts with slots 0 through 255, and maxCount is re-read from the array
        ' itself. Each group's first byte is its index, and the 8-byte name at +4 is stored in
        ' that slot.
        Dim maxCount As Integer = 255
        ReDim strArray(maxCount)
        maxCount = ArrayS_GetUBound(strArray)
        ' As in AFP_GetMCF1info_Bytes, one group length is read from the first data byte and
        ' applied to every group, and the groups begin four bytes in.
        Dim recordLen As Integer = fieldData(offset)
        Dim recOffset As Integer = offset + 4
        ovlyCount = 0
        Dim highestID As Integer

        Do While recOffset < fieldLength AndAlso recordLen > 0
            Dim recID As Integer = fieldData(recOffset)
            Dim overlayName As String = Me.ArrayB_GetString(fieldData, recOffset + 4, 8)

            ' An index beyond the current upper bound extends the array to exactly that index,
            ' keeping the names already stored.
            If recID > maxCount Then
                maxCount = recID
                ReDim Preserve strArray(maxCount)
            End If

            ' A repeated index overwrites the earlier name but still raises ovlyCount, so the
            ' count is of groups read, not of distinct slots.
            strArray(recID) = overlayName
            ovlyCount += 1
            If recID > highestID Then highestID = recID


            recOffset += recordLen
        Loop
        ' The array is trimmed to end at the highest index used. highestID starts at 0, so with no
        ' groups one empty slot remains while ovlyCount is 0.
        ReDim Preserve strArray(highestID)
    End Sub


    Public Sub AFP_GetMPOinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ovlyArray() As String, ByRef ovlyCount As Integer)
        Dim offset As Integer, newName As String

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        ' Unlike the other map readers, each repeating group here starts with its own 2-byte
        ' length, and its triplets begin two bytes into the group.
        Dim maxCount As Integer = 0
        Dim highestID As Integer = 255
        ReDim ovlyArray(highestID)


        ' formName is set only by a name triplet of type &H84 and is not cleared between groups,
        ' so a group without one is stored with the last such name found earlier in the field.
        Dim formName As String = ""
        ovlyCount = 0
        Do While offset < fieldLength
            Dim recLen As Integer = Me.AFP_4BytesToLONG(0, 0, fieldData(offset), fieldData(offset + 1), 0, False)
            If recLen <= 0 Then Exit Do

            ' recID stays -1 unless a triplet with ID MODCA_TRIP_RLI supplies an index; a group
            ' without one is not stored.
            Dim recID As Integer = -1
            newName = ""
            Dim xOff As Integer
            Dim yOff As Integer

            Dim triplOffset As Integer = 2
            Dim tripLen As Integer
            Dim triplID As Integer
            ' The inner loop runs at least once per group and walks the group's triplets until
            ' their lengths reach recLen. The FQN type comes back through yOff.
            Do
                Me.AFPfield_ReadTriplet_Bytes(fieldData, offset + triplOffset, triplID, tripLen)
                If tripLen <= 0 Then Exit Do
                If triplID = &H2 Then
                    Me.AFPtrip_GetFQNinfo_Bytes(fieldData, offset + triplOffset, newName, yOff, 0)
                    If yOff = &H84 Then formName = newName
                End If
                If triplID = MODCA_TRIP_RLI Then
                    Me.AFPtrip_GetRLIinfo_Bytes(fieldData, offset + triplOffset, recID, xOff)
                    If recID > maxCount Then maxCount = recID
                End If
                triplOffset = triplOffset + tripLen
            Loop While triplOffset < recLen

            ' The name is stored at the index taken from the RLI triplet, and maxCount has tracked
            ' the largest such index for the final trim.
            If recID <> -1 Then
                ovlyArray(recID) = formName
                ovlyCount = ovlyCount + 1
            End If

            offset = offset + recLen
        Loop

        ' With at least one stored group the array ends at the largest index; otherwise it becomes
        ' a single empty slot.
        If ovlyCount > 0 Then
            ReDim Preserve ovlyArray(maxCount)
        Else
            ReDim ovlyArray(0)
        End If
    End Sub

    Public Sub AFP_GetMPSinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef strArray() As String, ByRef psegCount As Integer)
        Dim offset As Integer, recLen As Integer

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        ' Names are stored in reading order from slot 0, not at an index taken from the data;
        ' maxCount is re-read from the array as its current upper bound.
        Dim maxCount As Integer = 255
        ReDim strArray(maxCount)
        maxCount = ArrayS_GetUBound(strArray)
        ' The first data byte is the length used for every record, and the first name is read
        ' eight bytes past the data start.
        recLen = fieldData(offset)
        psegCount = 0
        offset = offset + 8 'skip past 1st row of FOBs (not in FKS)

        Dim psegName As String
        Do While offset < fieldLength AndAlso recLen > 0
            psegName = Me.ArrayB_GetString(fieldData, offset, 8)
            ' When psegCount passes the current upper bound the array grows by 50 slots: the 257th
            ' name (psegCount 256) raises the bound from 255 to 305.
            If psegCount > maxCount Then
                maxCount = maxCount + 50
                ReDim Preserve strArray(maxCount)
            End If
            strArray(psegCount) = psegName
            psegCount = psegCount + 1

            offset = offset + recLen
        Loop

        ' The array is trimmed to exactly psegCount names; with none, one empty slot is left and
        ' psegCount is 0.
        If psegCount > 0 Then
            ReDim Preserve strArray(psegCount - 1)
        Else
            ReDim strArray(0)
        End If
    End Sub

    Private Function ArraySsorted_FindItem(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal strToFind As String, Optional ByVal compMethod As CompareMethod = CompareMethod.Binary) As Integer
        ' Reading the bounds of an array that was never dimensioned raises an error. On Error
        ' Resume Next then leaves minSub 0 and maxSub -1, which the next test turns into a result
        ' of -1.
        Dim minSub As Integer = 0
        Dim maxSub As Integer = -1
        On Error Resume Next
        minSub = LBound(strArray)
        maxSub = UBound(strArray)
        On Error GoTo 0

        If maxSub < minSub Then ArraySsorted_FindItem = -1 : Exit Function

        'First binary search for the specified string
        Dim foundIT As Integer = -1

        ' ArraySsorted_FindItemPos gives a candidate position. It counts only if it lies within
        ' the first strArrayItemCount slots from the lower bound and the string there equals
        ' strToFind under compMethod, so slots beyond the item count never match.
        foundIT = ArraySsorted_FindItemPos(strArray, strArrayItemCount, strToFind)
        If foundIT < minSub Or foundIT > (strArrayItemCount - 1 + minSub) Then
            ArraySsorted_FindItem = -1
        ElseIf StrComp(strArray(foundIT), strToFind, compMethod) = 0 Then
            ArraySsorted_FindItem = foundIT
        Else
            ArraySsorted_FindItem = -1
        End If
    End Function

    Private Function ArrayAFPresSorted_FindItem(ByRef AFPresArray() As AFPResource, ByVal AFPresArrayItemCount As Integer, ByVal AFPresNameToFind As String, Optional ByVal compMethod As CompareMethod = CompareMethod.Binary) As Integer
        'This function is called to locate the array index of the specified AFP resource in the array

        Dim minSub As Integer = 0
        Dim maxSub As Integer = -1
        On Error Resume Next
        minSub = LBound(AFPresArray)
        maxSub = UBound(AFPresArray)
        On Error GoTo 0

        ' An empty or undimensioned array, or an item count of 0, returns -1 without searching.
        If maxSub < minSub Or AFPresArrayItemCount = 0 Then ArrayAFPresSorted_FindItem = -1 : Exit Function

        'First binary search for the specified resource (should almost always bet hit here)
        Dim foundIT As Integer = -1

        ' ArrayAFPresSorted_FindItemPos supplies the candidate. It is accepted only inside the
        ' counted range and only if its resName matches under compMethod.
        Dim foundItem As Integer = ArrayAFPresSorted_FindItemPos(AFPresArray, AFPresArrayItemCount, AFPresNameToFind)

        If foundItem < minSub Or foundItem > (AFPresArrayItemCount - 1 + minSub) Then
            foundIT = -1
        ElseIf StrComp(AFPresArray(foundItem).resName, AFPresNameToFind, compMethod) = 0 Then
            foundIT = foundItem
        Else
            foundIT = -1
        End If

        ' On a miss, ArrayAFPresSorted_FindItem2 retries with the second character of both names
        ' ignored. That is a linear scan, and it returns the first such match.
        If foundIT = -1 Then
            'Now see if a fuzzy search is in order (look for names with wildcard chars)
            foundIT = ArrayAFPresSorted_FindItem2(AFPresArray, AFPresArrayItemCount, AFPresNameToFind, compMethod)
        End If

        ArrayAFPresSorted_FindItem = foundIT
    End Function

    Private Function ArrayAFPresSorted_FindItem2BAD(ByRef AFPresArray() As AFPResource, ByVal AFPresArrayItemCount As Integer, ByVal AFPresNameToFind As String, Optional ByVal compMethod As CompareMethod = CompareMethod.Binary) As Integer
        'This function is called to locate the array index of the specified AFP resource in the array

        Dim minSub As Integer = 0
        Dim maxSub As Integer = -1
        On Error Resume Next
        minSub = LBound(AFPresArray)
        maxSub = UBound(AFPresArray)
        On Error GoTo 0

        If maxSub < minSub Or AFPresArrayItemCount = 0 Then ArrayAFPresSorted_FindItem2BAD = -1 : Exit Function

        'First binary search for the specified resource (should almost always bet hit here)
        Dim foundIT As Integer = -1

        ' Same range and name check as ArrayAFPresSorted_FindItem, but the candidate comes from
        ' ArrayAFPresSorted_FindItemPos2 and a miss goes straight to -1 with no second-character
        ' scan.
        Dim foundItem As Integer = ArrayAFPresSorted_FindItemPos2(AFPresArray, AFPresArrayItemCount, AFPresNameToFind)

        If foundItem < minSub Or foundItem > (AFPresArrayItemCount - 1 + minSub) Then
            foundIT = -1
        ElseIf StrComp(AFPresArray(foundItem).resName, AFPresNameToFind, compMethod) = 0 Then
            foundIT = foundItem
        Else
            foundIT = -1
        End If

        ArrayAFPresSorted_FindItem2BAD = foundIT
    End Function

    Private Function ArrayAFPresSorted_FindItem_ASCII(ByRef AFPresArray() As AFPResource, ByVal AFPresArrayItemCount As Integer, ByVal AFPresNameToFind As String, Optional ByVal compMethod As CompareMethod = CompareMethod.Binary) As Integer
        'This function is called to locate the array index of the specified AFP resource in the array

        Dim minSub As Integer = 0
        Dim maxSub As Integer = -1
        On Error Resume Next
        minSub = LBound(AFPresArray)
        maxSub = UBound(AFPresArray)
        On Error GoTo 0

        If maxSub < minSub Or AFPresArrayItemCount = 0 Then ArrayAFPresSorted_FindItem_ASCII = -1 : Exit Function

        'First binary search for the specified resource (should almost always bet hit here)
        Dim foundIT As Integer = -1

        ' Compares resNameASCII rather than resName. The candidate comes from
        ' ArrayAFPresSorted_FindItemPos_ASCII, and ArrayAFPresSorted_FindItem2_ASCII is the
        ' fallback.
        Dim foundItem As Integer = ArrayAFPresSorted_FindItemPos_ASCII(AFPresArray, AFPresArrayItemCount, AFPresNameToFind)

        If foundItem < minSub Or foundItem > (AFPresArrayItemCount - 1 + minSub) Then
            foundIT = -1
        ElseIf StrComp(AFPresArray(foundItem).resNameASCII, AFPresNameToFind, compMethod) = 0 Then
            foundIT = foundItem
        Else
            foundIT = -1
        End If

        If foundIT = -1 Then
            'Now see if a fuzzy search is in order (look for names with wildcard chars)
            foundIT = ArrayAFPresSorted_FindItem2_ASCII(AFPresArray, AFPresArrayItemCount, AFPresNameToFind, compMethod)
        End If

        ArrayAFPresSorted_FindItem_ASCII = foundIT
    End Function

    Private Function ArrayAFPresSorted_FindItem2(ByRef AFPresArray() As AFPResource, ByVal AFPresArrayItemCount As Integer, ByVal AFPresNameToFind As String, Optional ByVal compMethod As CompareMethod = CompareMethod.Binary) As Integer
        ' A Nothing name or a one-character name returns -1; only names of two or more characters
        ' are rewritten for the comparison.
        If IsNothing(AFPresNameToFind) Then ArrayAFPresSorted_FindItem2 = -1 : Exit Function

        If Len(AFPresNameToFind) < 2 Then ArrayAFPresSorted_FindItem2 = -1 : Exit Function

        Dim Name1 As String
        Name1 = AFPresNameToFind
        ' The second character is replaced by ?, so C0XYZ and C1XYZ both become C?XYZ and match.
        ' StrComp treats ? as an ordinary character, so every other character must still match.
        Name1 = Left$(Name1, 1) & "?" & Mid$(Name1, 3)
        Dim minSub As Integer = 0
        Dim maxSub As Integer = -1
        On Error Resume Next
        minSub = LBound(AFPresArray)
        maxSub = UBound(AFPresArray)
        On Error GoTo 0

        If maxSub < minSub Then ArrayAFPresSorted_FindItem2 = -1 : Exit Function

        'Now search for the replaceable first char wildcard
        Dim i As Integer
        Dim Name2 As String
        Dim foundIT As Integer = -1

        ' The scan covers the whole array from lower to upper bound, not just the first
        ' AFPresArrayItemCount entries. It skips entries that are Nothing or no longer than two
        ' characters, and the first match wins.
        For i = minSub To maxSub
            Name2 = AFPresArray(i).resName
            If IsNothing(Name2) = False Then
                If Name2.Length > 2 Then
                    Name2 = Left$(Name2, 1) & "?" & Mid$(Name2, 3)
                    If StrComp(Name2, Name1, compMethod) = 0 Then
                        foundIT = i
                        Exit For
                    End If
                End If
            End If
        Next

        ArrayAFPresSorted_FindItem2 = foundIT
    End Function

    Private Function ArrayAFPresSorted_FindItem2_ASCII(ByRef AFPresArray() As AFPResource, ByVal AFPresArrayItemCount As Integer, ByVal AFPresNameToFind As String, Optional ByVal compMethod As CompareMethod = CompareMethod.Binary) As Integer
        ' Same second-character match as ArrayAFPresSorted_FindItem2, but against resNameASCII. A
        ' Nothing search name also returns -1 here, because Len of Nothing is 0.
        If Len(AFPresNameToFind) < 2 Then ArrayAFPresSorted_FindItem2_ASCII = -1 : Exit Function

        Dim Name1 As String
        Name1 = AFPresNameToFind
        Name1 = Left$(Name1, 1) & "?" & Mid$(Name1, 3)
        Dim minSub As Integer = 0
        Dim maxSub As Integer = -1
        On Error Resume Next
        minSub = LBound(AFPresArray)
        maxSub = UBound(AFPresArray)
        On Error GoTo 0

        If maxSub < minSub Then ArrayAFPresSorted_FindItem2_ASCII = -1 : Exit Function

        'Now search for the replaceable first char wildcard
        Dim i As Integer
        Dim Name2 As String
        Dim foundIT As Integer = -1

        For i = minSub To maxSub
            Name2 = AFPresArray(i).resNameASCII
            If IsNothing(Name2) = False Then
                If Name2.Length > 2 Then
                    Name2 = Left$(Name2, 1) & "?" & Mid$(Name2, 3)
                    If StrComp(Name2, Name1, compMethod) = 0 Then
                        foundIT = i
                        Exit For
                    End If
                End If
            End If
        Next

        ArrayAFPresSorted_FindItem2_ASCII = foundIT
    End Function

    Public Sub AFP_GetPTD1info_Bytes(ByRef fieldData() As Byte, ByRef ptd1Width As Integer, ByRef ptd1Height As Integer, ByRef ptd1DPIx As Integer, ByRef ptd1DPIy As Integer)
        Dim offset As Integer
        Dim newValue As Double

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        ' The first two data bytes select the unit for the x and y resolutions, and a 2-byte count
        ' follows for each.
        Dim u As Integer = fieldData(offset + 0)
        Dim v As Integer = fieldData(offset + 1)
        newValue = AFP_4BytesToLONG(0, 0, fieldData(offset + 2), fieldData(offset + 3), 0, False)
        If u = 1 Then newValue = newValue * 2.54   'per 10 centimetres: times 2.54 gives per 10 inches
        ' The count is divided by 10 and rounded by CInt. So 14400 with unit byte 0 gives 1440,
        ' and 1000 with unit byte 1 gives 1000 * 2.54 / 10 = 254.
        newValue = newValue / 10
        ptd1DPIx = CInt(newValue)

        newValue = AFP_4BytesToLONG(0, 0, fieldData(offset + 4), fieldData(offset + 5), 0, False)
        If v = 1 Then newValue = newValue * 2.54
        newValue = newValue / 10
        ptd1DPIy = CInt(newValue)

        ' Width and height here are 2-byte values, whereas AFP_GetPTDinfo_Bytes reads 3 bytes for
        ' each.
        ptd1Width = AFP_4BytesToLONG(0, 0, fieldData(offset + 6), fieldData(offset + 7), 0, False)
        ptd1Height = AFP_4BytesToLONG(0, 0, fieldData(offset + 8), fieldData(offset + 9), 0, False)
    End Sub

    Public Sub AFP_GetPTDinfo_Bytes(ByRef fieldData() As Byte, ByRef ptdWidth As Integer, ByRef ptdHeight As Integer, ByRef ptdDPIx As Integer, ByRef ptdDPIy As Integer)
        Dim offset As Integer
        Dim newValue As Double

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        ' Resolution is computed exactly as in AFP_GetPTD1info_Bytes; only the width and height
        ' layout differs.
        Dim u As Integer = fieldData(offset + 0)
        Dim v As Integer = fieldData(offset + 1)
        newValue = AFP_4BytesToLONG(0, 0, fieldData(offset + 2), fieldData(offset + 3), 0, False)
        If u = 1 Then newValue = newValue * 2.54   'per 10 centimetres: times 2.54 gives per 10 inches
        newValue = newValue / 10
        ptdDPIx = CInt(newValue)

        newValue = AFP_4BytesToLONG(0, 0, fieldData(offset + 4), fieldData(offset + 5), 0, False)
        If v = 1 Then newValue = newValue * 2.54
        newValue = newValue / 10
        ptdDPIy = CInt(newValue)

        ' Width and height are 3-byte values at offset+6 and offset+9.
        ptdWidth = AFP_4BytesToLONG(0, fieldData(offset + 6), fieldData(offset + 7), fieldData(offset + 8), 0, False)
        ptdHeight = AFP_4BytesToLONG(0, fieldData(offset + 9), fieldData(offset + 10), fieldData(offset + 11), 0, False)
    End Sub

    Public Sub AFP_GetPTXinfo_FontNumArray_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ptxFontNums() As Integer, ByRef ptxFontCount As Integer)
        Dim offset As Integer
        Dim ctrlIntroLen As Integer, ctrlDataLen As Integer, fontNum As Integer
        Dim fontArray() As Boolean
        Dim x As Integer, i As Integer, highestFont As Integer

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        ' fontArray flags each font number 0 through 255 found in the field, and highestFont
        ' counts the distinct numbers flagged.
        ptxFontCount = 0
        ReDim fontArray(255)

        x = offset
        ' The walk stops one byte before fieldLength. Each control sequence's intro value and data
        ' length come from AFPfield_ReadControlSequence_Bytes, and a data length of 0 ends the
        ' walk because x would otherwise never advance.
        Do While x < fieldLength - 1
            Me.AFPfield_ReadControlSequence_Bytes(fieldData, x, ctrlIntroLen, ctrlDataLen)
            ' Only a sequence whose intro value equals PTOCA_CS_SCFL names a font. Number 255 is
            ' never recorded, and a repeated number is counted once.
            If ctrlIntroLen = PTOCA_CS_SCFL Then
                Me.PTOCA_GetSCFLinfo_Bytes(fieldData, x, fontNum)
                If fontArray(fontNum) = False AndAlso fontNum <> 255 Then
                    highestFont = highestFont + 1
                    fontArray(fontNum) = True
                End If
            End If
            If ctrlDataLen = 0 Then Exit Do
            x = x + ctrlDataLen
        Loop

        ' Scanning the flags from 0 to 255 fills ptxFontNums in ascending order: fonts set as 5,
        ' 2, 5 give {2, 5} with count 2. With none, a one-slot array and a count of 0 are
        ' returned.
        If highestFont < 1 Then
            ReDim ptxFontNums(0)
            ptxFontCount = 0
        Else
            ReDim ptxFontNums(highestFont - 1)
            ptxFontCount = 0
            For i = 0 To 255
                If fontArray(i) Then
                    ptxFontNums(ptxFontCount) = i
                    ptxFontCount = ptxFontCount + 1
                End If
            Next
        End If
    End Sub

    Public Sub AFP_GetPTXinfo_Text_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ptxText() As Byte, ByRef ptxTextNumBytes As Integer)
        Dim offset As Integer
        Dim ctrlIntroLen As Integer, ctrlDataLen As Integer, x As Integer
        Dim returnDataLen As Integer

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        ptxTextNumBytes = 0
        ' Text is gathered in a buffer of 32768 bytes that grows when needed; ptxTextLen is the
        ' number of bytes used so far.
        ReDim ptxText(32767)
        Dim returnData(0) As Byte
        Dim ptxTextLen As Integer = 0

        Dim separator(0) As Byte
        separator(0) = &H20     'the separator between each PTOCA data item (get stripped off at end)


        x = offset
        Do While x < fieldLength
            Me.AFPfield_ReadControlSequence_Bytes(fieldData, x, ctrlIntroLen, ctrlDataLen)
            ' Only sequences whose intro value equals PTOCA_CS_TRN contribute bytes, and their
            ' reported length is clamped to 0..returnData.Length before copying.
            If ctrlIntroLen = PTOCA_CS_TRN Then
                Me.PTOCA_GetTRNinfo_Bytes(fieldData, x, returnData, returnDataLen)
                If returnDataLen < 0 Then returnDataLen = 0
                If returnDataLen > returnData.Length Then returnDataLen = returnData.Length
                ' Room is needed for the data plus one separator byte. The buffer grows to twice
                ' its size or to exactly what is needed, whichever is larger.
                If ptxTextLen + returnDataLen + 1 > ptxText.Length Then
                    ReDim Preserve ptxText(Math.Max(ptxText.Length * 2, ptxTextLen + returnDataLen + 1) - 1)
                End If
                Array.Copy(returnData, 0, ptxText, ptxTextLen, returnDataLen)
                ptxTextLen = ptxTextLen + returnDataLen
                ptxText(ptxTextLen) = &H20 'use a space to separate each data element (will get stripped off at end)
                ptxTextLen = ptxTextLen + 1
            End If
            ' A zero data length is treated as 1 so the position always advances, whereas
            ' AFP_GetPTXinfo_FontNumArray_Bytes stops on zero.
            If ctrlDataLen = 0 Then ctrlDataLen = 1
            x = x + ctrlDataLen
        Loop

        ' Every item was followed by a space, so only the last space is dropped: items AB and C
        ' give AB C, 4 bytes. With no items, the array is resized to upper bound -1 and is left
        ' empty.
        If ptxTextLen > 0 Then ptxTextLen = ptxTextLen - 1 'strip off trailing separator
        ReDim Preserve ptxText(ptxTextLen - 1)
        ptxTextNumBytes = ptxTextLen
    End Sub

    Public Sub AFP_GetPTXinfo_Text_String(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef ptxText As String, ByVal dataHasHeader As Boolean)
        Dim offset As Integer, z As Integer
        Dim ctrlIntroLen As Integer, ctrlDataLen As Integer, x As Integer
        Dim returnDataLen As Integer

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8
        ' When dataHasHeader is False, fieldData is read as starting directly with control
        ' sequences, and reading begins at index 0.
        If dataHasHeader = False Then offset = 0

        ptxText = ""
        Dim returnData(0) As Byte
        Dim separator(0) As Byte
        separator(0) = &H20     'the separator between each PTOCA data item (get stripped off at end)


        x = offset
        Do While x < fieldLength
            Me.AFPfield_ReadControlSequence_Bytes(fieldData, x, ctrlIntroLen, ctrlDataLen)
            If ctrlIntroLen = PTOCA_CS_TRN Then
                Me.PTOCA_GetTRNinfo_Bytes(fieldData, x, returnData, returnDataLen)
                ' A space goes before each item once ptxText is non-empty, so an empty first item
                ' adds no separator. Each byte becomes one character through Chr.
                If Len(ptxText) Then ptxText = ptxText & " "    'add separator between text-data elements
                For z = 0 To returnDataLen - 1
                    ptxText = ptxText & Chr(returnData(z))
                Next
            End If
            ' A data length of zero or less becomes 1, so the position always advances.
            If ctrlDataLen <= 0 Then ctrlDataLen = 1
            x = x + ctrlDataLen
        Loop
    End Sub

    Public Sub AFP_GetTLEinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef tleName As String, ByRef tleValueName As String, ByRef tleValueData As String, ByRef beginPageName As String, ByRef beginPageGroupName As String)
        Dim offset As Integer, tripletID As Integer, tripletLength As Integer
        Dim newName As String, newFQNType As Integer

        If fieldData(3) = &HD3 Then offset = 9 Else offset = 8

        ' All outputs start empty, so any kind of triplet missing from the field returns an empty
        ' string.
        tleName = ""
        tleValueName = ""
        tleValueData = ""
        beginPageName = ""
        beginPageGroupName = ""
        newName = ""

        ' Triplets are read from the data start. A later triplet of the same kind overwrites an
        ' earlier one, and a length of zero or less stops the walk.
        Do While offset < fieldLength
            Me.AFPfield_ReadTriplet_Bytes(fieldData, offset, tripletID, tripletLength)
            If tripletLength <= 0 Then Exit Do
            If tripletID = &H2 Then
                Me.AFPtrip_GetFQNinfo_Bytes(fieldData, offset, newName, newFQNType, 0)
                ' The FQN type picks the output: &HB goes to tleValueName, &HC to tleName, &H87 to
                ' beginPageName and &HD to beginPageGroupName. Other types are ignored.
                If newFQNType = &HB Then
                    tleValueName = newName
                ElseIf newFQNType = &HC Then
                    tleName = newName
                ElseIf newFQNType = &H87 Then
                    beginPageName = newName
                ElseIf newFQNType = &HD Then
                    beginPageGroupName = newName
                End If
            ElseIf tripletID = MODCA_TRIP_ATV Then
                Me.AFPtrip_GetATVinfo_Bytes(fieldData, offset, tleValueData)
            End If
            offset = offset + tripletLength
        Loop
    End Sub


End Class
