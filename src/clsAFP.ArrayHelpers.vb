Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Text
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports Microsoft.VisualBasic.Compatibility
Partial Friend Class clsAFP


#Region "----- AFP/MO:DCA structured fields -----"
    '=======================================================================
    '   AFP/MO:DCA structured fields
    '=======================================================================
    Public Const IOCA_FIELD_ISS As Integer = 206

#End Region

#Region "----- AFP file recognition constants -----"
    '=======================================================================
    '   Start codes and other constants identifying AFP file supertypes
    '=======================================================================
#End Region


    '======================================================================================================================================
    '
    ' AFP_BuildPTXstring_Rect_CMYK
    '
    Public Function AFP_BuildPTXstring_Rect_CMYK(ByVal rectX1 As Integer, ByVal rectY1 As Integer, ByVal rectX2 As Integer, ByVal rectY2 As Integer, Optional ByVal rectColorC As Byte = 0, Optional ByVal rectColorM As Byte = 0, Optional ByVal rectColorY As Byte = 0, Optional ByVal rectColorK As Byte = 255) As String
        '======================================================================================================================================
        Dim PTXstring As String
        ' The result holds one byte per character. Each Chr call below appends one byte, and the
        ' finished body is then preceded by a prefix that is computed from it.
        Dim rectWidth As Integer, rectHeight As Integer
        Dim byte0 As Byte, byte1 As Byte

        'check rect sizes
        rectWidth = rectX2 - rectX1 + 1
        ' Both extents include their end coordinates, so x1 = 100 and x2 = 199 give a width of
        ' 100. Equal coordinates give 1, and reversed coordinates give zero or a negative size,
        ' which is used as it is.
        rectHeight = rectY2 - rectY1 + 1

        'init PTX string
        PTXstring = ""
        ' The body is built from fixed literal bytes and two-byte value pairs. The order in which
        ' the pieces are appended is the layout of the result, so the steps below must keep their
        ' order.
        PTXstring = PTXstring & "+" & Chr(&HD3)

        ' The two middle arguments are literal zeros, so anything the call writes there is
        ' discarded. Only byte0 and byte1 are appended for each coordinate or size.
        AFP_4BytesFromLONG(rectX1, 0, 0, byte0, byte1)
        PTXstring = PTXstring & Chr(&H4) & Chr(&HC7)
        PTXstring = PTXstring & Chr(byte0) & Chr(byte1)

        AFP_4BytesFromLONG(rectY1, 0, 0, byte0, byte1)
        ' This follows the same pattern as the X position, with its own two-byte lead-in written
        ' in decimal rather than hex.
        PTXstring = PTXstring & Chr(4) & Chr(211)
        PTXstring = PTXstring & Chr(byte0) & Chr(byte1)

        ' This is a fixed run of eight literal bytes, appended unchanged on every call, between
        ' the position pairs and the color bytes.
        PTXstring = PTXstring & Chr(&H10) & Chr(&H81) & Chr(0) & Chr(4) & Chr(0) & Chr(0) & Chr(0) & Chr(0)

        'rect color bytes (cyan, magenta, yellow, black)
        PTXstring = PTXstring & ""
        ' The color components are written in C, M, Y, K order, one byte each. With the defaults
        ' (0, 0, 0, 255) only the K component is nonzero. Chr maps each value through the ANSI
        ' code page, the same one ArrayB_GetString uses to turn bytes back into characters.
        PTXstring = PTXstring & Chr(rectColorC) & Chr(rectColorM) & Chr(rectColorY) & Chr(rectColorK)

        'rect height and width
        AFP_4BytesFromLONG(rectHeight, 0, 0, byte0, byte1)
        ' Height is written before width, each as a two-byte pair. The height pair gets its own
        ' two-byte lead-in, and the width pair follows it directly.
        PTXstring = PTXstring & Chr(7) & Chr(&HE7)
        PTXstring = PTXstring & Chr(byte0) & Chr(byte1)

        AFP_4BytesFromLONG(rectWidth, 0, 0, byte0, byte1)
        ' A single zero byte follows the width pair.
        PTXstring = PTXstring & Chr(byte0) & Chr(byte1) & Chr(0)

        ' The body ends with a two-byte item whose second byte is PTOCA_CS_NOP.
        PTXstring = PTXstring & Chr(2) & Chr(PTOCA_CS_NOP)

        ' The prefix is computed from the completed body, so it must be built last. Anything
        ' appended to the body after this point would not be covered by the prefix.
        PTXstring = AFP_CreateFieldPrefix(AFP_PTX, PTXstring) & PTXstring

        'return the final string
        AFP_BuildPTXstring_Rect_CMYK = PTXstring
    End Function


    '======================================================================================================================================
    '
    ' AFP_GetMDRinfo_Bytes - return the list of names specified in the input MDR structured field data
    '
    ' NOTES:  Names are returned in resourceNameArray at their index. The count of names found is returned in mdrMapCount.
    '         If no names are found, resourceNameArray holds a single empty entry.
    '
    Public Sub AFP_GetMDRinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef resourceNameArray() As String, ByRef mdrMapCount As Integer)
        '======================================================================================================================================
        Dim TripLeng As Integer, TripID As Integer, LgthFlag As Integer, fieldName As String, setSeqNum As Integer
        Dim maxSetIndex As Integer, thisSetIndex As Integer, mmName As String, thisResourceType As Integer, mmRcount As Integer, subFieldDataPos As Integer
        Dim AFPcodePage As Integer, isTypeRES As Integer, thisLcid As Integer, CSIcodedFont As Integer, CSIcodePage As Integer
        Dim mdrStartPos As Integer, mdrEndPos As Integer
        Dim TripTotal As Integer, trip1 As Integer, trip2 As Integer
        Dim setName As String
        Dim charsRead As Integer

        ' When the byte at index 3 is &HD3, the first repeating group is read from offset 9;
        ' otherwise it is read from offset 8.
        If fieldData(3) = &HD3 Then mdrStartPos = 9 Else mdrStartPos = 8
        mdrEndPos = 0
        ' Only set indices from 0 to 255 are accepted. The names array is allocated at that full
        ' size up front and trimmed after parsing.
        maxSetIndex = 255
        ReDim resourceNameArray(maxSetIndex)

        setName = ""
        mmName = ""
        fieldName = ""
        ' mdrMapCount counts the stored names. It also serves as the default slot: a qualifying
        ' FQN name with no RLI triplet is placed at index mdrMapCount.
        mdrMapCount = 0

        'iterate thru structured fields in main loop
        While mdrStartPos < fieldLength
            'get total trip length
            If Not ArrayB_IsLongEnough(fieldData, mdrStartPos, 2) Then Exit While
            ' Each group opens with a two-byte length that covers the whole group, including those
            ' two bytes. That is why charsRead starts at 2 and the next group starts at
            ' mdrStartPos + TripTotal.
            TripTotal = AFP_4BytesToLONG(0, 0, fieldData(mdrStartPos), fieldData(mdrStartPos + 1), 0, False)
            ' A zero length would leave mdrStartPos unchanged and loop forever, so parsing stops
            ' here and any later groups are ignored.
            If TripTotal < 1 Then Exit While
            ' Only the set index and name are reset for each group. fieldName, setName and the CSI
            ' code-page values carry over from earlier groups.
            thisSetIndex = -1
            mmName = ""
            charsRead = 2

            Do
                'get first byte of next triplet in field, determine total length, and read trip-id
                If Not ArrayB_IsLongEnough(fieldData, mdrStartPos + charsRead, 2) Then Exit Do
                ' trip1 receives the triplet id and trip2 its length. The length is used below to
                ' step over the triplet whatever its id.
                AFPfield_ReadTriplet_Bytes(fieldData, mdrStartPos + charsRead, trip1, trip2)
                ' A zero triplet length would not advance charsRead, so the rest of this group is
                ' skipped.
                If trip2 < 1 Then Exit Do

                Select Case trip1
                    Case 2                          'Fully Qualified Name triplet
                        AFPtrip_GetFQNinfo_Bytes(fieldData, mdrStartPos + charsRead, mmName, thisResourceType, isTypeRES)
                        ' The name is re-encoded with the code page from an earlier CSI triplet
                        ' only when isTypeRES is 0 and no nonzero CSIcodePage has been read. A CSI
                        ' triplet that comes after this FQN cannot affect it.
                        If isTypeRES = 0 And CSIcodePage = 0 Then mmName = AFP_StrEncoding_EncodeString_ByCCSID(mmName, AFPcodePage)
                        ' A type-1 FQN name is remembered in fieldName. From then on, in this
                        ' group and every later one, any FQN name is replaced with it.
                        If thisResourceType = 1 Then fieldName = mmName
                        If fieldName <> "" Then mmName = fieldName

                        ' Only these six resource types make a name eligible for storage. FQN
                        ' triplets of other types are read but leave setName and thisSetIndex
                        ' unchanged.
                        If thisResourceType = &H84 _
                                Or thisResourceType = &H85 _
                                Or thisResourceType = &H8B _
                                Or thisResourceType = &HBE _
                                Or thisResourceType = &HCE _
                                Or thisResourceType = &HDE Then
                            ' Names of zero or one character are not stored.
                            If Len(mmName) > 1 Then
                                setName = mmName
                                ' Without an RLI triplet the name goes into the next sequential
                                ' slot. For example, with two names already stored it lands at
                                ' index 2.
                                thisSetIndex = mdrMapCount
                            End If
                        End If
                    Case 1
                        ' The CSI values read here persist for the rest of the field and feed the
                        ' re-encoding decision for every later FQN triplet.
                        AFPtrip_GetCSIinfo_Bytes(fieldData, mdrStartPos + charsRead, CSIcodedFont, CSIcodePage, AFPcodePage)
                        AFPcodePage = AFPcodePage
                    Case 34
                        ' The RLI triplet supplies the set index directly. It overrides a
                        ' sequential slot chosen by an earlier qualifying FQN in the same group,
                        ' and a later qualifying FQN overrides it in turn.
                        AFPtrip_GetRLIinfo_Bytes(fieldData, mdrStartPos + charsRead, thisSetIndex, thisLcid)
                        'save largest set Seq num found in triplet
                        If thisSetIndex > mdrEndPos And thisSetIndex <= maxSetIndex Then mdrEndPos = thisSetIndex
                    Case Else
                        trip1 = trip1
                End Select
                ' Stepping by trip2 for every id, including ids not handled above, keeps the
                ' cursor on triplet boundaries. The loop ends once the group's declared length is
                ' used up.
                charsRead = charsRead + trip2
            Loop While charsRead < TripTotal

            'save the name in its proper place in the names list
            If thisSetIndex >= 0 And thisSetIndex <= maxSetIndex Then
                ' A later group with the same index overwrites the earlier name but still
                ' increments mdrMapCount.
                resourceNameArray(thisSetIndex) = setName
                mdrMapCount = mdrMapCount + 1
                ' mdrEndPos also follows indices taken from sequential slots, so the final array
                ' always reaches the highest stored index.
                If thisSetIndex > mdrEndPos Then mdrEndPos = thisSetIndex
            End If

            'move index up to next field
            mdrStartPos = mdrStartPos + TripTotal
        End While

        'resize the namelist to the highest sequence number that was found.
        If mdrMapCount > 0 Then
            ' The array is trimmed to the highest index seen, not to the count. For example, RLI
            ' indices 1 and 3 give a four-slot array with slots 0 and 2 empty and mdrMapCount
            ' equal to 2. Because mdrEndPos starts at 0, at least one slot always remains.
            ReDim Preserve resourceNameArray(mdrEndPos)
        Else
            ' With nothing stored, the caller gets a single empty slot.
            ReDim resourceNameArray(0)
        End If
    End Sub

    '======================================================================================================================================
    '
    ' AFPfile_FindFirstFileInDir - return the first file that conforms to the input filespec path.
    '
    ' Notes and contraints:
    '       Returns "" if error condition is encountered, or no files are present conforming to filename search pattern.
    '
    Private Function AFPfile_FindFirstFileInDir(ByVal fullPathAndPattern As String) As String
        '======================================================================================================================================
        Dim fnamePos As Integer, fname As String

        'Check for invalid wildcard char names and return "" if any are encountered
        fnamePos = InStr(fullPathAndPattern, Chr(34), CompareMethod.Binary)
        If fnamePos = 0 Then fnamePos = InStr(fullPathAndPattern, Chr(124), CompareMethod.Binary)
        If fnamePos = 0 Then fnamePos = InStr(fullPathAndPattern, Chr(60), CompareMethod.Binary)
        If fnamePos = 0 Then fnamePos = InStr(fullPathAndPattern, Chr(62), CompareMethod.Binary)
        ' Chr(34), Chr(124), Chr(60) and Chr(62) are the ASCII double quote, vertical bar,
        ' less-than and greater-than characters. If any one appears anywhere in the path, the
        ' function returns "" without touching the file system.
        If fnamePos <> 0 Then
            AFPfile_FindFirstFileInDir = ""
            Exit Function
        End If

        'Search for the first conforming file
        fname = ""
        ' Any error raised by Dir$, for example for a missing drive or a malformed path, is
        ' suppressed, and fname stays "".
        On Error Resume Next
        ' The attribute mask adds read-only, hidden, system and archive files to normal files but
        ' does not include directories. Dir$ returns "" when nothing matches. It keeps its search
        ' state, so a later Dir call with no arguments continues with the next match of this
        ' pattern.
        fname = Dir$(fullPathAndPattern, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Archive)
        On Error GoTo 0

        'return the filename found
        AFPfile_FindFirstFileInDir = fname
    End Function

    '======================================================================================================================================
    '
    ' AFPread_GetPageRequirements - return the resource requirements of an input file's first 'N' pages
    '
    Public Function AFPread_GetPageRequirements(ByVal afpFileName As String, ByVal afpPageOffset As Long, ByVal NumPagesToRead As Integer, _
                            ByRef reqCFs() As String, ByRef reqCFcount As Integer, ByRef reqCPs() As String, ByRef reqCPcount As Integer, _
                            ByRef reqCSs() As String, ByRef reqCScount As Integer, _
                            ByRef reqOVs() As String, ByRef reqOVcount As Integer, _
                            ByRef reqPSs() As String, ByRef reqPScount As Integer, _
                            ByRef reqMMs() As String, ByRef reqMMcount As Integer, _
                            ByRef reqCPCS_CPs() As String, ByRef reqCPCS_CSs() As String, ByRef reqCPCScount As Integer, _
                            ByVal returnASCIInames As Boolean, ByVal onlyFontsInUse As Boolean, ByVal ExternalResourcePaths As String) As Boolean
        '======================================================================================================================================
        Dim dummy_reqSegs(0) As String, reqSegCount As Integer

        'call private function to do work and pass back results
        AFPread_GetPageRequirements = AFPread_GetPageRequirements_PRV(afpFileName, afpPageOffset, NumPagesToRead, _
                            reqCFs, reqCFcount, reqCPs, reqCPcount, reqCSs, reqCScount, _
                            reqOVs, reqOVcount, reqPSs, reqPScount, reqMMs, reqMMcount, reqCPCS_CPs, _
                            reqCPCS_CSs, reqCPCScount, _
                            dummy_reqSegs, reqSegCount, _
                            returnASCIInames, onlyFontsInUse, ExternalResourcePaths, AFP_BPG)
    End Function

    '=========================================================================================
    Private Sub ArrayB_AppendArrayB(ByRef mainArray() As Byte, ByRef mainArrayItemCount As Integer, _
                                    ByRef addArray() As Byte, ByVal addArrayItemCount As Integer)
        ' Copies addArrayItemCount bytes from the start of addArray to just after the first
        ' mainArrayItemCount bytes of mainArray. mainArrayItemCount itself is not advanced here.
        Dim newArrayItemCount As Integer


        'expand the main array to hold the items
        newArrayItemCount = mainArrayItemCount + addArrayItemCount
        ' The resize is to exactly the combined count, so bytes of mainArray beyond its item count
        ' are dropped. For example, counts 4 and 3 give indices 0 to 6, with the new bytes at 4 to
        ' 6.
        ReDim Preserve mainArray(0 To newArrayItemCount - 1)
        ' Array.Copy throws if addArray holds fewer than addArrayItemCount bytes.
        Array.Copy(addArray, 0, mainArray, mainArrayItemCount, addArrayItemCount)
    End Sub

    '=========================================================================================
    Private Function ArrayB_IsLongEnough(ByRef theArray() As Byte, ByVal startPos As Integer, ByVal numBytesNeeded As Integer) As Boolean
        Dim chkArrayUBound As Integer


        chkArrayUBound = -1
        ' UBound raises an error when the array is Nothing. The error is suppressed, so the bound
        ' stays -1 and every length check fails.
        On Error Resume Next
        chkArrayUBound = UBound(theArray, 1)
        On Error GoTo 0

        ' Returns True when the bytes from startPos to startPos + numBytesNeeded - 1 all exist.
        ' For example, startPos 8 with 2 bytes needed requires an upper bound of at least 9.
        ArrayB_IsLongEnough = (chkArrayUBound >= startPos + numBytesNeeded - 1)
    End Function

    '=========================================================================================
    Private Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, ByVal strLength As Integer) As String
        Dim origArrayLength As Integer, gotString As String


        origArrayLength = byteArray.Length
        ' A read that runs past the end is shortened to what remains. With 10 bytes, start 6 and
        ' length 8, the request becomes 4 bytes (indices 6 to 9). A start at or past the end gives
        ' a length below 1, so the function returns "".
        If origArrayLength - (strStartPos + strLength - 1) < 1 Then strLength = origArrayLength - strStartPos
        If strLength < 1 Then
            ArrayB_GetString = ""
            Exit Function
        End If

        ' One character per byte, in the same ANSI code page that Chr and Asc use (Encoding.Default
        ' is UTF-8 under Mono and would merge the bytes above 127).
        gotString = System.Text.Encoding.GetEncoding(System.Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetString(byteArray, strStartPos, strLength)
        ArrayB_GetString = gotString
    End Function

    '=========================================================================================
    Private Function ArrayB_GetUBound(ByRef byteArray() As Byte) As Integer
        Dim lastElement As Integer

        ' Returns -1 for an array that is Nothing, since the UBound error is suppressed. A
        ' zero-length array also gives -1.
        lastElement = -1
        On Error Resume Next
        lastElement = UBound(byteArray, 1)
        On Error GoTo 0
        ArrayB_GetUBound = lastElement
    End Function

    '=========================================================================================
    Private Sub ArraySsorted_AddArrayS(ByRef dstArray() As String, ByRef dstItemCount As Integer, ByRef StrItemsToAdd() As String, ByVal NoDupesAllowed As Boolean)
        Dim tempIndex As Integer, strItemsStartPos As Integer, strItemsEndPos As Integer


        'validate bounds
        strItemsStartPos = 0 : strItemsEndPos = -1
        ' If StrItemsToAdd is Nothing, the bounds stay 0 and -1 and the loop below does nothing.
        On Error Resume Next
        strItemsStartPos = LBound(StrItemsToAdd, 1) : strItemsEndPos = UBound(StrItemsToAdd, 1)
        On Error GoTo 0

        ' Each item goes through sorted insertion on its own, so the input does not need to be
        ' sorted. Each insertion does a search and a shift, so the cost grows with both array
        ' sizes.
        For tempIndex = strItemsStartPos To strItemsEndPos
            ArraySsorted_AddItem(dstArray, dstItemCount, StrItemsToAdd(tempIndex), NoDupesAllowed)
        Next
    End Sub

    '=========================================================================================
    Private Sub ArrayLsorted_AddArrayL(ByRef dstArray() As Integer, ByRef dstItemCount As Integer, ByRef lngItemsToAdd() As Integer, ByVal NoDupesAllowed As Boolean)
        Dim tempIndex As Integer, lngItemsStartPos As Integer, lngItemsEndPos As Integer


        'validate bounds
        lngItemsStartPos = 0 : lngItemsEndPos = -1
        ' This uses the same bounds guard as ArraySsorted_AddArrayS. Items are added one at a time
        ' through ArrayLsorted_AddItem.
        On Error Resume Next
        lngItemsStartPos = LBound(lngItemsToAdd, 1) : lngItemsEndPos = UBound(lngItemsToAdd, 1)
        On Error GoTo 0

        For tempIndex = lngItemsStartPos To lngItemsEndPos
            ArrayLsorted_AddItem(dstArray, dstItemCount, lngItemsToAdd(tempIndex), NoDupesAllowed)
        Next
    End Sub

    '=========================================================================================
    Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal firstItemToShift As Integer)
        Dim tempIndex As Integer, arrayStart As Integer, arrayEnd As Integer


        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(strArray, 1) : arrayEnd = UBound(strArray, 1)
        On Error GoTo 0
        ' An unallocated array is replaced by one empty slot and nothing is shifted. The callers
        ' in this class handle that case before calling.
        If arrayEnd < arrayStart Then
            ReDim strArray(0 To 0)
            Exit Sub
        End If

        ' The array grows by exactly one slot when the counted items already reach the last slot;
        ' for example, count 3 in a 0 to 2 array becomes 0 to 3. Spare slots beyond the count are
        ' reused without resizing.
        If strArrayItemCount - 1 + arrayStart >= arrayEnd Then
            ReDim Preserve strArray(0 To arrayEnd + 1)
        End If

        ' Walking from the top down moves each item before its slot is overwritten. For count 3
        ' and firstItemToShift 1, items move from 2 to 3, then from 1 to 2.
        For tempIndex = (strArrayItemCount - 1) To firstItemToShift Step -1
            strArray(tempIndex + 1) = strArray(tempIndex)
        Next
        ' The opened slot is cleared for the caller to fill. When firstItemToShift equals the
        ' count, nothing moves and the first free slot is simply cleared.
        strArray(firstItemToShift) = ""
    End Sub

    '=========================================================================================
    Private Sub ArrayL_ShiftItemsRight(ByRef lngArray() As Integer, ByVal lngArrayItemCount As Integer, ByVal firstItemToShift As Integer)
        Dim tempIndex As Integer, arrayStart As Integer, arrayEnd As Integer


        ' Same steps as ArrayS_ShiftItemsRight, with 0 as the cleared value.
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(lngArray, 1) : arrayEnd = UBound(lngArray, 1)
        On Error GoTo 0
        If arrayEnd < arrayStart Then
            ReDim lngArray(0 To 0)
            Exit Sub
        End If

        If lngArrayItemCount - 1 + arrayStart >= arrayEnd Then
            ReDim Preserve lngArray(0 To arrayEnd + 1)
        End If

        For tempIndex = (lngArrayItemCount - 1) To firstItemToShift Step -1
            lngArray(tempIndex + 1) = lngArray(tempIndex)
        Next
        lngArray(firstItemToShift) = 0
    End Sub

    '=========================================================================================
    Private Sub ArrayINT32_ShiftItemsRight(ByRef lngArray() As Integer, ByVal lngArrayItemCount As Integer, ByVal firstItemToShift As Integer)
        Dim tempIndex As Integer, arrayStart As Integer, arrayEnd As Integer


        ' Same steps as ArrayL_ShiftItemsRight; ArrayINT32sorted_AddItem uses it to open its
        ' insertion slot.
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(lngArray, 1) : arrayEnd = UBound(lngArray, 1)
        On Error GoTo 0
        If arrayEnd < arrayStart Then
            ReDim lngArray(0 To 0)
            Exit Sub
        End If

        If lngArrayItemCount - 1 + arrayStart >= arrayEnd Then
            ReDim Preserve lngArray(0 To arrayEnd + 1)
        End If

        For tempIndex = (lngArrayItemCount - 1) To firstItemToShift Step -1
            lngArray(tempIndex + 1) = lngArray(tempIndex)
        Next
        lngArray(firstItemToShift) = 0
    End Sub

    '=========================================================================================
    Private Sub ArrayAFPres_ShiftItemsRight(ByRef AFPresArray() As AFPResource, ByVal AFPresArrayItemCount As Integer, ByVal firstItemToShift As Integer)
        Dim tempIndex As Integer, arrayStart As Integer, arrayEnd As Integer


        ' Same shift as ArrayS_ShiftItemsRight, applied to AFPResource entries.
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(AFPresArray, 1) : arrayEnd = UBound(AFPresArray, 1)
        On Error GoTo 0
        If arrayEnd < arrayStart Then
            ReDim AFPresArray(0 To 0)
            Exit Sub
        End If

        If AFPresArrayItemCount - 1 + arrayStart >= arrayEnd Then
            ReDim Preserve AFPresArray(0 To arrayEnd + 1)
        End If

        For tempIndex = (AFPresArrayItemCount - 1) To firstItemToShift Step -1
            AFPresArray(tempIndex + 1) = AFPresArray(tempIndex)
        Next
        ' The five fields of the opened slot are reset to empty strings and zeros before the
        ' caller fills them.
        AFPresArray(firstItemToShift).resFileName = ""
        AFPresArray(firstItemToShift).resName = ""
        AFPresArray(firstItemToShift).resNameASCII = ""
        AFPresArray(firstItemToShift).resOffset = 0
        AFPresArray(firstItemToShift).resType = 0
    End Sub

    '=========================================================================================
    Private Function ArrayS_AddItem(ByRef dstArray() As String, ByRef dstItemCount As Integer, ByVal strItemToAdd As String, ByVal NoDupesAllowed As Boolean) As Integer
        Dim arrayStart As Integer, arrayEnd As Integer, idx As Integer


        'validate bounds and return if strItem is empty
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(dstArray, 1) : arrayEnd = UBound(dstArray, 1)
        On Error GoTo 0
        ' Empty strings are never added, and the array and count are left untouched.
        If Len(strItemToAdd) = 0 Then
            Exit Function
        End If

        'if array highest bound < lowest bound allowed, re-dimension array as starting with size 1
        If arrayEnd < arrayStart Then
            ' An unallocated array becomes a one-slot array holding the item, with count 1 and
            ' index 0.
            ReDim dstArray(0 To 0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            ArrayS_AddItem = 0 : Exit Function
        End If

        'if no dupes allowed, insure no dupes are added
        If NoDupesAllowed Then
            ' The duplicate check scans every allocated slot, not just the first dstItemCount, and
            ' returns -1 on a match.
            For idx = arrayStart To arrayEnd
                If dstArray(idx) = strItemToAdd Then
                    ArrayS_AddItem = -1 : Exit Function
                End If
            Next
        End If

        'increase the array size by 1 element
        ReDim Preserve dstArray(0 To arrayEnd + 1)
        ' The item always goes after the last allocated slot, and its new index is returned.
        dstArray(arrayEnd + 1) = strItemToAdd
        dstItemCount = dstItemCount + 1
        ArrayS_AddItem = arrayEnd + 1
    End Function

    '=========================================================================================
    Private Function ArraySsorted_AddItem(ByRef dstArray() As String, ByRef dstItemCount As Integer, ByVal strItemToAdd As String, ByVal NoDupesAllowed As Boolean) As Integer
        Dim arrayStart As Integer, arrayEnd As Integer, sortposition As Integer, idx As Integer


        'validate bounds and return if strItem is empty
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(dstArray, 1) : arrayEnd = UBound(dstArray, 1)
        On Error GoTo 0
        ' An empty string is not inserted, and the array and count stay as they were.
        If Len(strItemToAdd) = 0 Then
            Exit Function
        End If

        'if array highest bound < lowest bound allowed, re-dimension array as starting with size 1
        If arrayEnd < arrayStart Then
            ReDim dstArray(0 To 0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            ArraySsorted_AddItem = 0 : Exit Function
        End If

        'find the position
        sortposition = ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)

        'if no dupes allowed, insure no dupes are added
        If NoDupesAllowed Then
            ' The binary search lands on an equal entry if one exists, so only that one slot needs
            ' checking. A position past the last slot means the item is larger than every entry
            ' and cannot be a duplicate. A duplicate makes the function return -1.
            If sortposition <= arrayEnd And sortposition >= arrayStart Then
                If StrComp(dstArray(sortposition), strItemToAdd, CompareMethod.Binary) = 0 Then
                    ArraySsorted_AddItem = -1 : Exit Function
                End If
            End If
        End If

        'insert a hole in the array to put this item in
        ArrayS_ShiftItemsRight(dstArray, dstItemCount, sortposition)
        dstArray(sortposition) = strItemToAdd
        dstItemCount = dstItemCount + 1
        ArraySsorted_AddItem = sortposition
        ' After every insertion the whole counted range is checked for ascending order, and a
        ' message box is shown for each adjacent pair found out of order. This makes each
        ' insertion cost a full pass.
        If dstItemCount > 1 Then
            For idx = 1 To dstItemCount - 1
                If dstArray(idx) < dstArray(idx - 1) Then
                    MsgBox("ERROR")
                End If
            Next
        End If
    End Function

    '=========================================================================================
    Private Sub ArrayLsorted_AddItem(ByRef dstArray() As Integer, ByRef dstItemCount As Integer, ByVal lngItemToAdd As Integer, ByVal NoDupesAllowed As Boolean)
        Dim arrayStart As Integer, arrayEnd As Integer, itemAfadd As Integer


        'validate bounds
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(dstArray, 1) : arrayEnd = UBound(dstArray, 1)
        On Error GoTo 0
        'if array highest bound < lowest bound allowed, re-dimension array as starting with size 1
        If arrayEnd < arrayStart Then
            ' The first value placed into an unallocated array sets the count to 1.
            ReDim dstArray(0 To 0)
            dstArray(0) = lngItemToAdd
            dstItemCount = 1
            Exit Sub
        End If

        'find the position
        itemAfadd = ArrayLsorted_FindItemPos(dstArray, dstItemCount, lngItemToAdd)

        'if no dupes allowed, insure no dupes are added
        If NoDupesAllowed Then
            ' As in the string version, only the slot returned by ArrayLsorted_FindItemPos is
            ' compared. A duplicate is dropped without any signal to the caller.
            If itemAfadd <= arrayEnd And itemAfadd >= arrayStart Then
                If dstArray(itemAfadd) = lngItemToAdd Then
                    Exit Sub
                End If
            End If
        End If

        'insert a hole in the array to put this item in
        ArrayL_ShiftItemsRight(dstArray, dstItemCount, itemAfadd)
        dstArray(itemAfadd) = lngItemToAdd
        dstItemCount = dstItemCount + 1
    End Sub

    '=========================================================================================
    Private Sub ArrayINT32sorted_AddItem(ByRef dstArray() As Integer, ByRef dstItemCount As Integer, ByVal lngItemToAdd As Integer, ByVal NoDupesAllowed As Boolean)
        Dim arrayStart As Integer, arrayEnd As Integer, itemAfadd As Integer


        'validate bounds
        arrayStart = 0 : arrayEnd = -1
        ' Same steps as ArrayLsorted_AddItem, but it uses ArrayINT32sorted_FindItemPos and
        ' ArrayINT32_ShiftItemsRight.
        On Error Resume Next
        arrayStart = LBound(dstArray, 1) : arrayEnd = UBound(dstArray, 1)
        On Error GoTo 0
        'if array highest bound < lowest bound allowed, re-dimension array as starting with size 1
        If arrayEnd < arrayStart Then
            ReDim dstArray(0 To 0)
            dstArray(0) = lngItemToAdd
            dstItemCount = 1
            Exit Sub
        End If

        'find the position
        itemAfadd = ArrayINT32sorted_FindItemPos(dstArray, dstItemCount, lngItemToAdd)

        'if no dupes allowed, insure no dupes are added
        If NoDupesAllowed Then
            If itemAfadd <= arrayEnd And itemAfadd >= arrayStart Then
                If dstArray(itemAfadd) = lngItemToAdd Then
                    Exit Sub
                End If
            End If
        End If

        'insert a hole in the array to put this item in
        ArrayINT32_ShiftItemsRight(dstArray, dstItemCount, itemAfadd)
        dstArray(itemAfadd) = lngItemToAdd
        dstItemCount = dstItemCount + 1
    End Sub

    '=========================================================================================
    Private Sub ArrayAFPresSorted_AddItem(ByRef dstArray() As AFPResource, ByRef dstItemCount As Integer, ByVal afpResName As String, ByVal afpResFileName As String, ByVal afpResOffset As Long, ByVal afpResType As Integer, ByVal NoDupesAllowed As Boolean)
        Dim arrayStart As Integer, arrayEnd As Integer, insertPos As Integer


        'validate bounds and return if name is empty
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(dstArray, 1) : arrayEnd = UBound(dstArray, 1)
        On Error GoTo 0
        ' Entries are keyed and ordered by resName, so an entry with an empty name is never
        ' stored.
        If Len(afpResName) = 0 Then Exit Sub

        'if array highest bound < lowest bound allowed, re-dimension array as starting with size 1
        If arrayEnd < arrayStart Then
            ReDim dstArray(0 To 0)
            dstArray(0).resName = afpResName
            ' resNameASCII is derived once, at insertion. Every "@" and Chr(&HFF) character is
            ' removed from the raw name, the rest goes through AFP_ebcdic2ascii_String, and
            ' surrounding spaces are trimmed. The same derivation is repeated for the general
            ' insertion path, so the two copies must stay in step.
            dstArray(0).resNameASCII = Trim(AFP_ebcdic2ascii_String(Replace(Replace(afpResName, "@", ""), Chr(&HFF), "")))
            dstArray(0).resFileName = afpResFileName
            dstArray(0).resOffset = afpResOffset
            dstArray(0).resType = afpResType
            dstItemCount = 1
            Exit Sub
        End If

        'find the position
        insertPos = ArrayAFPresSorted_FindItemPos(dstArray, dstItemCount, afpResName)

        'if no dupes allowed, insure no dupes are added
        If NoDupesAllowed Then
            If insertPos <= arrayEnd And insertPos >= arrayStart Then
                ' Duplicates are judged on the raw resName with binary comparison. When a
                ' duplicate is found, the new entry's file name, offset and type are discarded and
                ' the earlier entry is kept.
                If StrComp(dstArray(insertPos).resName, afpResName, CompareMethod.Binary) = 0 Then
                    Exit Sub
                End If
            End If
        End If

        'insert a hole in the array to put this item in
        ArrayAFPres_ShiftItemsRight(dstArray, dstItemCount, insertPos)
        dstArray(insertPos).resName = afpResName
        dstArray(insertPos).resNameASCII = Trim(AFP_ebcdic2ascii_String(Replace(Replace(afpResName, "@", ""), Chr(&HFF), "")))
        dstArray(insertPos).resFileName = afpResFileName
        dstArray(insertPos).resOffset = afpResOffset
        dstArray(insertPos).resType = afpResType
        dstItemCount = dstItemCount + 1
    End Sub

    '=========================================================================================
    Private Function ArraySsorted_FindItemPos(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal strToFindPos As String) As Integer
        'binary search array
        Dim arrayStart As Integer, arrayEnd As Integer, idx As Integer
        Dim gtn As Integer, highpos As Integer, lowpos As Integer


        'validate bounds
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(strArray, 1) : arrayEnd = UBound(strArray, 1)
        On Error GoTo 0

        'if array highest bound < lowest bound allowed, exit with 0
        If arrayEnd < arrayStart Then
            ArraySsorted_FindItemPos = 0 : Exit Function
        End If

        ' With no counted items the insertion point is 0, whatever the array holds.
        If strArrayItemCount < 1 Then
            ArraySsorted_FindItemPos = 0 : Exit Function
        End If

        ' Only the first strArrayItemCount slots are searched, so spare slots after them are
        ' ignored. That range must be sorted ascending by binary comparison.
        lowpos = arrayStart : highpos = strArrayItemCount - 1 + arrayStart
        Do
            ' The "/" operator yields a Double and Fix truncates it, giving the lower middle
            ' index; for example, positions 0 and 1 give 0.
            idx = Fix((highpos + lowpos) / 2)
            gtn = StrComp(strToFindPos, strArray(idx), CompareMethod.Binary)
            If gtn = 1 Then
                lowpos = idx + 1
                If lowpos > highpos Then
                    idx = lowpos
                    Exit Do
                End If
            ElseIf gtn = -1 Then
                ' When the key is smaller, highpos moves to idx rather than idx - 1, because idx
                ' is still a valid insertion point.
                highpos = idx
                If highpos = lowpos Then Exit Do
            ElseIf gtn = 0 Then
                Exit Do
            End If
        Loop
        ' Returns the index of an equal entry, or the index where the key belongs. In B, D, F: "E"
        ' probes D then F and returns 2. "G" passes F, so lowpos becomes 3 and 3 is returned,
        ' meaning append. "A" probes D then B and returns 0.
        ArraySsorted_FindItemPos = idx
    End Function

    '=========================================================================================
    Private Function ArrayINT32sorted_FindItemPos(ByRef lngArray() As Integer, ByVal lngArrayItemCount As Integer, ByVal lngToFindPos As Integer) As Integer
        'binary search array
        Dim arrayStart As Integer, arrayEnd As Integer, idx As Integer
        Dim highpos As Integer, lowpos As Integer


        'validate bounds
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(lngArray, 1) : arrayEnd = UBound(lngArray, 1)
        On Error GoTo 0
        'if array highest bound < lowest bound allowed, exit with 0
        If arrayEnd < arrayStart Then
            ArrayINT32sorted_FindItemPos = 0 : Exit Function
        End If

        If lngArrayItemCount < 1 Then
            ArrayINT32sorted_FindItemPos = 0 : Exit Function
        End If

        ' This is the same search as ArraySsorted_FindItemPos, but it compares numbers directly.
        ' In 10, 20, 30 the value 25 returns 2, 35 returns 3 and 20 returns 1.
        lowpos = arrayStart : highpos = lngArrayItemCount - 1 + arrayStart
        Do
            idx = Fix((highpos + lowpos) / 2)
            If lngToFindPos > lngArray(idx) Then
                lowpos = idx + 1
                If lowpos > highpos Then
                    idx = lowpos
                    Exit Do
                End If
            ElseIf lngToFindPos < lngArray(idx) Then
                highpos = idx
                If highpos = lowpos Then Exit Do
            ElseIf lngToFindPos = lngArray(idx) Then
                Exit Do
            End If
        Loop
        ArrayINT32sorted_FindItemPos = idx
    End Function

    '=========================================================================================
    Private Function ArrayAFPresSorted_FindItemPos(ByRef AFPresArray() As AFPResource, ByVal AFPresArrayItemCount As Integer, ByVal AFPresNameToFindPos As String) As Integer
        'binary search array
        Dim arrayStart As Integer, arrayEnd As Integer, idx As Integer
        Dim gtn As Integer, highpos As Integer, lowpos As Integer


        'validate bounds
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(AFPresArray, 1) : arrayEnd = UBound(AFPresArray, 1)
        On Error GoTo 0
        'if array highest bound < lowest bound allowed, exit with 0
        If arrayEnd < arrayStart Then
            ArrayAFPresSorted_FindItemPos = 0 : Exit Function
        End If

        If AFPresArrayItemCount < 1 Then
            ArrayAFPresSorted_FindItemPos = 0 : Exit Function
        End If

        ' Searches by raw resName with binary comparison, which matches the order
        ' ArrayAFPresSorted_AddItem keeps.
        lowpos = arrayStart : highpos = AFPresArrayItemCount - 1 + arrayStart
        Do
            idx = Fix((highpos + lowpos) / 2)
            gtn = StrComp(AFPresNameToFindPos, AFPresArray(idx).resName, CompareMethod.Binary)
            If gtn = 1 Then
                lowpos = idx + 1
                If lowpos > highpos Then
                    idx = lowpos
                    Exit Do
                End If
            ElseIf gtn = -1 Then
                highpos = idx
                If highpos = lowpos Then Exit Do
            ElseIf gtn = 0 Then
                Exit Do
            End If
        Loop
        ArrayAFPresSorted_FindItemPos = idx
    End Function


    '=========================================================================================
    Private Function ArrayAFPresSorted_FindItemPos2(ByRef AFPresArray() As AFPResource, ByVal AFPresArrayItemCount As Integer, ByVal AFPresNameToFindPos As String) As Integer
        'shift invalid char to a low range char so binary search works
        'binary search array
        Dim tempStr As String, arrayStart As Integer, arrayEnd As Integer, idx As Integer
        Dim gtn As Integer, highpos As Integer, lowpos As Integer

        ' The Mid statement replaces the second character of the local copy of the key with "?".
        ' The argument is ByVal, so the caller's string is not changed. Each probed name gets the
        ' same treatment, so names that differ only in their second character compare equal.
        Mid(AFPresNameToFindPos, 2, 1) = "?"

        'validate bounds
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(AFPresArray, 1) : arrayEnd = UBound(AFPresArray, 1)
        On Error GoTo 0
        'if array highest bound < lowest bound allowed, exit with 0
        If arrayEnd < arrayStart Then
            ArrayAFPresSorted_FindItemPos2 = 0 : Exit Function
        End If

        If AFPresArrayItemCount < 1 Then
            ArrayAFPresSorted_FindItemPos2 = 0 : Exit Function
        End If

        lowpos = arrayStart : highpos = AFPresArrayItemCount - 1 + arrayStart
        Do
            idx = Fix((highpos + lowpos) / 2)
            tempStr = AFPresArray(idx).resName
            ' The entry's name is copied to tempStr before masking, so the stored resName stays
            ' unchanged. The array is ordered by the full name, so this search finds the right
            ' place only where that order agrees with the masked comparison.
            Mid(tempStr, 2, 1) = "?"
            gtn = StrComp(AFPresNameToFindPos, tempStr, CompareMethod.Binary)
            If gtn = 1 Then
                lowpos = idx + 1
                If lowpos > highpos Then
                    idx = lowpos
                    Exit Do
                End If
            ElseIf gtn = -1 Then
                highpos = idx
                If highpos = lowpos Then Exit Do
            ElseIf gtn = 0 Then
                Exit Do
            End If
        Loop
        ArrayAFPresSorted_FindItemPos2 = idx
    End Function

    '=========================================================================================
    Private Function ArrayAFPresSorted_FindItemPos_ASCII(ByRef AFPresArray() As AFPResource, ByVal AFPresArrayItemCount As Integer, ByVal AFPresNameToFindPos As String) As Integer
        'binary search array
        Dim arrayStart As Integer, arrayEnd As Integer, idx As Integer
        Dim gtn As Integer, highpos As Integer, lowpos As Integer


        'validate bounds
        arrayStart = 0 : arrayEnd = -1
        On Error Resume Next
        arrayStart = LBound(AFPresArray, 1) : arrayEnd = UBound(AFPresArray, 1)
        On Error GoTo 0
        'if array highest bound < lowest bound allowed, exit with 0
        If arrayEnd < arrayStart Then
            ArrayAFPresSorted_FindItemPos_ASCII = 0 : Exit Function
        End If

        If AFPresArrayItemCount < 1 Then
            ArrayAFPresSorted_FindItemPos_ASCII = 0 : Exit Function
        End If

        lowpos = arrayStart : highpos = AFPresArrayItemCount - 1 + arrayStart
        Do
            idx = Fix((highpos + lowpos) / 2)
            ' Compares against resNameASCII, while ArrayAFPresSorted_AddItem orders entries by raw
            ' resName. The result holds only where both orders agree over the searched range.
            gtn = StrComp(AFPresNameToFindPos, AFPresArray(idx).resNameASCII, CompareMethod.Binary)
            If gtn = 1 Then
                lowpos = idx + 1
                If lowpos > highpos Then
                    idx = lowpos
                    Exit Do
                End If
            ElseIf gtn = -1 Then
                highpos = idx
                If highpos = lowpos Then Exit Do
            ElseIf gtn = 0 Then
                Exit Do
            End If
        Loop
        ArrayAFPresSorted_FindItemPos_ASCII = idx
    End Function


End Class
