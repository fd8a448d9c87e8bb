Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports System.Security

Partial Friend Class clsAFPcondenser

    ''' <summary>
    ''' Writes page i of the source to newFNum, which must already be positioned for appending. A
    ''' new MPS listing the page's shared images goes out before the field matching currResourceMay,
    ''' and each object whose imgIDarray entry is not -1 is replaced by an IPS call at its place.
    ''' currImgIndex is ByRef and moves past this page's objects, so consecutive calls walk
    ''' imgIDarray page by page. The Boolean result is always False (Return Nothing); results come
    ''' back through the ByRef arguments.
    ''' </summary>
    Public Function test2AFPcondenser_WriteAFP_Pages_WritePage(ByVal afpFileName As String, ByVal afpFNum As Long, ByVal afpFLen As Long, ByRef pgOffsetArray() As Long, ByVal pgOffsetCount As Integer, ByVal i As Integer, ByVal newFNum As Long, ByRef imgOffsetArray() As Long, ByVal imgOffsetCount As Integer, ByRef imgIDarray() As Integer, ByRef uniqueIDarray() As Integer, ByVal uniqueIDcount As Integer, ByRef currImgIndex As Integer, ByRef retNumBytesRead As Integer) As Boolean
        ' Calling DoEvents every 500th page keeps the window responsive during long runs; i = 0
        ' also triggers it.
        If (i Mod 500) = 0 Then Application.DoEvents()
        retNumBytesRead = 0
        Dim retAFPlen As Integer : Dim retCheckSum As Integer
        Dim searchLen As Long : Dim fieldOffset As Long
        Dim currOffset As Long
        Dim testPageOffsetArray(0) As Long
        Dim retNumObjectsOnPage, retNumImagesOnPage As Integer
        Dim currResourceMPSdefIDarray(0) As String
        Dim newMPSstring, currIPSstring As String
        Dim currIPSx, currIPSy As Integer

        'Get list of resource IDs called-for on the current page, and a list of the offsets of
        '   each image called-for...
        Call AFPcondenser_GetMPSimageArray_FromPage(afpFileName, pgOffsetArray(i), currResourceMPSdefIDarray, retNumImagesOnPage, afpFNum)
        Call testAFPcondenser_GetObjectOffsets_FromPage(afpFileName, pgOffsetArray(i), testPageOffsetArray, retNumObjectsOnPage, afpFNum)

        'Adjust the arrays handed to this function to account for duplicate images...
        Dim x As Integer = 0
        Dim n As Integer
        Dim imgCounter As Integer = 0
        Dim currUniqueImgIndex As Integer
        Dim currResourceMay As Integer
        ' An upper bound of images plus objects leaves room for every candidate before duplicates
        ' are known. The array is shrunk after the loop.
        ReDim Preserve currResourceMPSdefIDarray(retNumImagesOnPage + retNumObjectsOnPage)
        ' Builds the resource names for this page's MPS. Names already on the page fill slots 0 to
        ' retNumImagesOnPage - 1. x counts objects that add no name (left in place, repeated or not
        ' found), so the next slot for object j is retNumImagesOnPage + j - x. A name already in the
        ' filled slots is not added again, so an image placed twice on one page is declared once.
        For j As Integer = 0 To retNumObjectsOnPage - 1
            If imgIDarray(currImgIndex + j) = -1 Then
                x += 1
            Else
                '2.0.7355
                'Find the ImageUniqueID of the image at this offset-position, and write the offset at the end of the offset array for that uniqueID; increment the offset count...
                currUniqueImgIndex = ArrayLsorted_FindItem(uniqueIDarray, uniqueIDcount, imgIDarray(currImgIndex + j))
                If currUniqueImgIndex = -1 Then
                    x += 1
                Else
                    For y As Integer = 0 To retNumImagesOnPage + j - x - 1
                        If currResourceMPSdefIDarray(y) = "S1" & Format(currUniqueImgIndex, "000000") Then
                            currUniqueImgIndex = -1
                            Exit For
                        End If
                    Next y

                    If currUniqueImgIndex = -1 Then
                        x += 1
                    Else
                        'this object/resource-call is unique so far, add it to the end of the historic array...
                        currResourceMPSdefIDarray(retNumImagesOnPage + j - x) = "S1" & Format(currUniqueImgIndex, "000000")
                    End If
                End If
            End If
        Next j
        If retNumImagesOnPage > 0 Then
            currResourceMay = 13873503
        Else
            currResourceMay = 13871561
        End If

        'Set the size of the array to the number of unique resources...
        If (retNumImagesOnPage + retNumObjectsOnPage - x) > 0 Then
            ' ReDim takes an upper bound, so one spare element remains; that is why
            ' AFP_BuildMPSstring is given the count separately. With nothing to declare, the array
            ' is reset to one empty element and no MPS is written.
            ReDim Preserve currResourceMPSdefIDarray(retNumImagesOnPage + retNumObjectsOnPage - x)
        Else
            ReDim currResourceMPSdefIDarray(0)
        End If

        'The first MPG is highest QNS.
        If retNumImagesOnPage > 0 Then
            ' This later assignment is the one the loop uses. With images on the page, the
            ' existing 13873503 field anchors the new MPS. Without them the anchor is 13871561, or
            ' 13870767 when a field with that checksum exists inside this page.
            currResourceMay = 13873503
        Else
            currResourceMay = 13871561
            'If no MPG fields are found, then the first MCF field is highest QNS.
            If i >= pgOffsetCount - 1 Then
                ' The search for 13870767 stays within the current page: it ends at the next
                ' page's offset, or at the file length for the last page.
                searchLen = afpFLen
            Else
                searchLen = pgOffsetArray(i + 1)
            End If
            fieldOffset = AFPcondenser_GetFieldOffset(afpFileName, 13870767, searchLen, pgOffsetArray(i), afpFNum)
            'If no MCF fields found, then Document position of first page -- this is handled by the original IPS fields themselves...
            If fieldOffset > 0 Then
                currResourceMay = 13870767
            End If
        End If

        'Cycle through the page, writing the MPS and IPS fields, and
        '   skipping the image objects that are replaced by the IPS calls...
        currOffset = pgOffsetArray(i)
        Dim skipField As Boolean = False
        Dim writeRecord As Boolean = False
        ' With 1-based offsets, the loop stops when fewer than 7 bytes remain from currOffset. For
        ' example, with afpFLen 100 the last field read may start at 94.
        While currOffset <= afpFLen - 6
            'Write the AFP field from the original file to the new file, unless we are on
            '   an IMAGE RECORD, in which case we have to replace it with a call to
            '   the image resource...
            '3.0.7413 -- need to write current field earlier, so that Objects (not MPGs!) are written BEFORE the page marker -- not AFTER!
            Call modAFP.AFPfile_ReadField(afpFileName, currOffset, retCheckSum, retAFPlen, afpFNum, False)
            'MPG/MCF Fields are the highest QNS in a current AFPfile.  If an MPG parsed, then the current MPG is the new highest QNS.
            'Therefore, we need to write the new MPG BEFORE we write the current MPG.  It may also happen that we do not write the
            'original MPG at all.
            retNumBytesRead += retAFPlen
            ' The new MPS is written before the anchor field, so the resource declarations come
            ' ahead of it in the output.
            If retCheckSum = currResourceMay Then
                If retNumImagesOnPage + retNumObjectsOnPage - x > 0 Then
                    '3.0.7410 changed array references from i to j
                    newMPSstring = modAFP.AFP_BuildMPSstring(currResourceMPSdefIDarray, retNumImagesOnPage + retNumObjectsOnPage - x)
                    Call modFileAPI.FileNum_Binary_PutString(newFNum, -1, newMPSstring)
                End If
                ' An existing 13873503 field is not copied, because the MPS just written already
                ' holds its names: currResourceMPSdefIDarray starts with the names read from the
                ' page. Other anchor fields are copied unchanged after the new MPS.
                If Not retCheckSum = 13873503 Then
                    Dim currByteArray(retAFPlen - 1) As Byte
                    modFileAPI.FileNum_Binary_GetBytes(afpFNum, currOffset, -1, currByteArray)
                    Call modFileAPI.FileNum_Binary_PutBytes(newFNum, -1, currByteArray)
                End If
            Else
                'This code applies to NON-MPG resources -- MPGs are handled above...
                If retCheckSum = 13871535 Or retCheckSum = 13871583 Then
                    ' Advancing here, on a checksum that also ends the page walk below, moves
                    ' currImgIndex to the next page's entries for the following call.
                    currImgIndex += retNumObjectsOnPage
                End If
                'Object Begin fields...
                If retCheckSum = 13871227 Or retCheckSum = 13871355 Or retCheckSum = 13871291 Then
                    ' skipField stays True for every following field until an object-end checksum
                    ' resets it below, so the whole object is left out. The end field itself is
                    ' also left out, because the reset comes after the write test.
                    If Not imgIDarray(currImgIndex + imgCounter) = -1 Then
                        'Skip this object and write an IPS to call its resource on the page instead...
                        skipField = True
                        Dim currObjIndex As Integer = -1
                        For j As Integer = 0 To retNumObjectsOnPage - 1
                            ' The IPS is matched to the object by its starting offset and written
                            ' where the object stood. If no entry of testPageOffsetArray matches,
                            ' the object is still skipped but no IPS is written.
                            If testPageOffsetArray(j) = currOffset Then
                                currObjIndex = j
                                currUniqueImgIndex = ArrayLsorted_FindItem(uniqueIDarray, uniqueIDcount, imgIDarray(currImgIndex + j))
                                Call testAFPcondenser_GetImagePositioningInfo(afpFileName, imgOffsetArray(currImgIndex + j), currIPSx, currIPSy, afpFNum)
                                ' Names the call with the uniqueIDarray position, matching the
                                ' "S1" + six-digit resource name the header writers give that
                                ' position.
                                currIPSstring = modAFP.AFP_BuildIPSstring("S1" & Format(currUniqueImgIndex, "000000"), currIPSx, currIPSy)
                                Call modFileAPI.FileNum_Binary_PutString(newFNum, -1, currIPSstring)
                                Exit For
                            End If
                        Next j
                    Else
                        skipField = False
                    End If
                End If
                'Write the field, and keep track of the current image being written...
                If skipField = False Then
                    Dim currByteArray(retAFPlen - 1) As Byte
                    modFileAPI.FileNum_Binary_GetBytes(afpFNum, currOffset, -1, currByteArray)
                    modFileAPI.FileNum_Binary_PutBytes(newFNum, -1, currByteArray)
                End If
                If retCheckSum = 13871483 Or retCheckSum = 13871611 Or retCheckSum = 13871547 Then
                    skipField = False
                    imgCounter += 1
                End If
            End If

            'If we are testing for multiple pages, and are at the end of a page in the offset array, exit...
            If retCheckSum = 13871535 Or retCheckSum = 13871583 Then
                ' Only a page that is not the last stops at its end field. The last page keeps
                ' copying trailing fields until 13871528 or the end of the file.
                If i < pgOffsetCount - 1 Then Exit While
            End If
            'If we have reached the end of the file, exit...
            If retCheckSum = 13871528 Then Exit While

            'Increment the current offset...
            currOffset += retAFPlen
            n += 1
            ' The counter is local, so within one call DoEvents runs after every 1001 fields read.
            If n > 1000 Then
                System.Windows.Forms.Application.DoEvents()
                n = 0
            End If
        End While
        ' The loop added every field's length, including the one read last. Subtracting retAFPlen
        ' leaves retNumBytesRead without that final field.
        retNumBytesRead -= retAFPlen

        Return Nothing
    End Function

    ''' <summary>
    ''' Appends every page of afpFileName to the end of newAFPfileName, which is expected to hold
    ''' the header already. For each page it declares the shared images in a new MPS and skips their
    ''' image objects. At the 13871535 field it writes the IPS calls, before copying that field.
    ''' Returns False only when opening fails. After On Error GoTo 0, later runtime errors go to the
    ''' caller and do not reach errHand.
    ''' </summary>
    Function AFPcondenser_WriteAFP_Pages(ByVal afpFileName As String, ByVal newAFPfileName As String, ByRef imgOffsetArray() As Long, ByVal imgOffsetCount As Integer, ByRef imgIDarray() As Integer, ByRef uniqueIDarray() As Integer, ByVal uniqueIDcount As Integer) As Boolean
        Dim afpFNum As Long
        Dim newFNum As Long
        Dim afpFLen As Long
        Dim pgCount As Integer
        Dim currIPSx, currIPSy As Integer
        Dim n As Integer
        On Error GoTo errHand
        Call modFileAPI.FileNum_OpenBINARY(afpFileName, afpFNum)
        afpFLen = modFileAPI.FileNum_GetFileSize(afpFNum)
        Call modFileAPI.FileNum_OpenBINARY(newAFPfileName, newFNum)
        ' Offsets here are 1-based (the header writers start reading at 1), so size + 1 is the
        ' first byte past the end. The writes below pass -1 as the position, so the pages land
        ' after what the file already holds.
        Dim newFLen As Long = modFileAPI.FileNum_GetFileSize(newFNum) + 1
        Call modFileAPI.FileNum_SetCurrentOffset(newFNum, newFLen)
        On Error GoTo 0

        'Cycle through each page, adjusting the offset array each time...
        Dim currImgIndex As Integer = 0
        Dim pgOffsetArray(0) As Long
        Call modAFP.AFPfile_GetPageOffsetArray(afpFileName, pgOffsetArray, pgCount, -1, 1, 0)
        Dim imgObjectOffsetArray(0) As Long
        Dim currResourceMay As Integer
        Dim currResourceMPSdefIDarray(0) As String
        Dim newMPSstring, currIPSstring As String
        Dim currOffset As Long
        Dim retCheckSum As Integer
        Dim retAFPlen As Integer
        Dim retNumResources As Integer
        Dim testAFPlen As Integer
        Dim searchLen As Long
        Dim fieldOffset As Long
        For i As Integer = 0 To pgCount - 1
            'Get list of resource IDs called-for on the current page, and a list of the offsets of
            '   each image called-for...
            Call AFPcondenser_GetMPSimageArray_FromPage(afpFileName, pgOffsetArray(i), currResourceMPSdefIDarray, retNumResources, afpFNum)
            Call AFPcondenser_GetImageOffsets_FromPage(afpFileName, pgOffsetArray(i), imgObjectOffsetArray, testAFPlen, afpFNum)

            'Adjust the arrays handed to this function to account for duplicate images...
            Dim xnum As Integer = 0
            Dim nnum As Integer = 0
            Dim currUniqueImgIndex As Integer
            ReDim Preserve currResourceMPSdefIDarray(retNumResources + testAFPlen)
            For j As Integer = 0 To testAFPlen - 1
                If imgIDarray(currImgIndex + j) = -1 Then
                    xnum += 1
                Else
                    '2.0.7355
                    'Find the ImageUniqueID of the image at this offset-position, and write the offset at the end of the offset array for that uniqueID; increment the offset count...
                    currUniqueImgIndex = ArrayLsorted_FindItem(uniqueIDarray, uniqueIDcount, imgIDarray(currImgIndex + j))
                    If currUniqueImgIndex = -1 Then
                        xnum += 1
                    Else
                        For l As Integer = 0 To retNumResources + j - xnum - 1
                            If currResourceMPSdefIDarray(l) = "S1" & Format(currUniqueImgIndex, "000000") Then
                                currUniqueImgIndex = -1
                                Exit For
                            End If
                        Next l

                        If currUniqueImgIndex = -1 Then
                            xnum += 1
                        Else
                            'this object/resource-call is unique so far, add it to the end of the historic array...
                            currResourceMPSdefIDarray(retNumResources + j - xnum) = "S1" & Format(currUniqueImgIndex, "000000")
                        End If
                    End If
                End If
            Next j
            If retNumResources > 0 Then
                currResourceMay = 13873503
            Else
                currResourceMay = 13871561
            End If

            'Set the size of the array to the number of unique resources...
            If (retNumResources + testAFPlen - xnum) > 0 Then
                ReDim Preserve currResourceMPSdefIDarray(retNumResources + testAFPlen - xnum)
            Else
                ReDim currResourceMPSdefIDarray(0)
            End If

            If (retNumResources) > 0 Then
                currResourceMay = 13873503
            Else
                currResourceMay = 13871561
                'If no MPG fields are found, then the first MCF field is highest QNS.
                If i >= pgCount - 1 Then
                    searchLen = afpFLen
                Else
                    searchLen = pgOffsetArray(i + 1)
                End If
                fieldOffset = AFPcondenser_GetFieldOffset(afpFileName, 13870767, searchLen, pgOffsetArray(i), afpFNum)
                'If no MCF fields found, then Document position of first page...
                If fieldOffset > 0 Then
                    currResourceMay = 13870767
                End If
            End If

            'Cycle through the page, writing the MPS and IPS fields, and
            '   skipping the image objects that are replaced by the IPS calls...
            currOffset = pgOffsetArray(i)
            Dim skipField As Boolean = False
            Dim writeRecord As Boolean = False
            While currOffset <= afpFLen - 6
                '3.0.7413 -- need to write current field earlier, so that Objects (not MPGs!) are written BEFORE the page marker -- not AFTER!
                writeRecord = modAFP.AFPfile_ReadField(afpFileName, currOffset, retCheckSum, retAFPlen, afpFNum, False)
                'MPG/MCF Fields are the highest QNS in a current AFPfile.  If an MPG parsed, then the current MPG is the new highest QNS.
                'Therefore, we need to write the new MPG BEFORE we write the current MPG.  It may also happen that we do not write the
                'original MPG at all.
                If retCheckSum = currResourceMay Then
                    If retNumResources + testAFPlen > 0 Then
                        '3.0.7410 changed array references from i to j
                        newMPSstring = modAFP.AFP_BuildMPSstring(currResourceMPSdefIDarray, retNumResources + testAFPlen - xnum)
                        Call modFileAPI.FileNum_Binary_PutString(newFNum, -1, newMPSstring)
                    End If
                    If Not retCheckSum = 13873503 Then
                        Dim currByteArray(retAFPlen - 1) As Byte
                        modFileAPI.FileNum_Binary_GetBytes(afpFNum, currOffset, -1, currByteArray)
                        Call modFileAPI.FileNum_Binary_PutBytes(newFNum, -1, currByteArray)
                    End If
                Else
                    'This code applies to NON-MPG resources -- MPGs are handled above...
                    If retCheckSum = 13871535 Then
                        'Write an IPS for each unique image on the page...
                        For j As Integer = 0 To testAFPlen - 1
                            ' IPS calls for all of the page's replaced images are written together
                            ' here, before the current field is copied. Entries of -1, and ids not
                            ' found in uniqueIDarray, get no call.
                            Call AFPcondenser_GetImagePositioningInfo(afpFileName, imgOffsetArray(currImgIndex + j), currIPSx, currIPSy, afpFNum)
                            If imgIDarray(currImgIndex + j) = -1 Then
                            Else
                                currUniqueImgIndex = ArrayLsorted_FindItem(uniqueIDarray, uniqueIDcount, imgIDarray(currImgIndex + j))
                                If currUniqueImgIndex = -1 Then
                                Else
                                    currIPSstring = modAFP.AFP_BuildIPSstring("S1" & Format(currUniqueImgIndex, "000000"), currIPSx, currIPSy)
                                    Call modFileAPI.FileNum_Binary_PutString(newFNum, -1, currIPSstring)
                                End If
                            End If
                        Next j
                        currImgIndex += testAFPlen
                    End If
                    'Object Begin fields...
                    If retCheckSum = 13871227 Or retCheckSum = 13871355 Then
                        ' nnum counts objects ended on this page. Once skipField is set, the
                        ' object and its end field are left out, as in the single-page writer.
                        If Not imgIDarray(currImgIndex + nnum) = -1 Then
                            'Skip this object -- it is called via IPS...
                            skipField = True
                        End If
                    End If
                    'Write the field, and keep track of the current image being written...
                    If skipField = False Then
                        Dim currByteArray(retAFPlen - 1) As Byte
                        modFileAPI.FileNum_Binary_GetBytes(afpFNum, currOffset, -1, currByteArray)
                        modFileAPI.FileNum_Binary_PutBytes(newFNum, -1, currByteArray)
                    End If
                    If retCheckSum = 13871483 Or retCheckSum = 13871611 Then
                        skipField = False
                        nnum += 1
                    End If
                End If

                'If we testing for multiple pages, and are at the end of a page in the offset array, exit...
                If retCheckSum = 13871535 Then
                    If i < pgCount - 1 Then Exit While
                End If
                'If we have reached the end of the file, exit...
                If retCheckSum = 13871528 Then Exit While

                'Increment the current offset...
                currOffset += retAFPlen
                n += 1
                If n > 1000 Then
                    System.Windows.Forms.Application.DoEvents()
                    n = 0
                End If
            End While
        Next i

        Call modFileAPI.FileNum_Close(afpFNum)
        Call modFileAPI.FileNum_Close(newFNum)
        Return True
errHand:
        Call modFileAPI.FileNum_Close(afpFNum)
        Call modFileAPI.FileNum_Close(newFNum)
        Return False
    End Function

    'This is used by the AFPtoPDF/AFPtoTIF codes in WriteType = 0|1|2 for the front of the document.
    '   It gets everything up to the first page, then stops.  It also includes ALL IOB fields -- it
    '   does not distinguish from duplicates!  This is so that we can create the complete header
    '   for the new file.
    Function AFPcondenser_WriteAFP_Header(ByVal afpFileName As String, ByVal newAFPfileName As String, ByRef imgOffsetArray() As Long, ByVal imgOffsetCount As Integer, ByRef uniqueIDarray() As Integer, ByVal uniqueIDcount As Integer) As Boolean
        ' Writes a new file in this order: fields up to the first 13871558 or 13871272 field, then
        ' one PSEG per unique image, then the remaining fields before the first page. The PSEGs
        ' are wrapped in a "CONDENSR" BRG/ERG pair only when no 13871558 field was found. Every
        ' unique image is written here, so pages only refer to them by name.
        Dim maxInt As Integer
        Dim pgOffsetArray(0) As Long
        Call modAFP.AFPfile_GetPageOffsetArray(afpFileName, pgOffsetArray, maxInt, 1, 1, 0)
        Dim firstPageOffset As Long
        If maxInt > 0 Then
            firstPageOffset = pgOffsetArray(0)
        Else
            ' With no pages, firstPageOffset is -1, and the last copy loop exits at once because
            ' every offset is >= -1.
            firstPageOffset = -1
        End If
        Dim newFNum, afpFNum As Long
        Dim afpFLen As Long
        Dim newFLen As Long
        On Error GoTo errHand
        Call modFileAPI.FileNum_OpenBINARY(afpFileName, afpFNum)
        afpFLen = modFileAPI.FileNum_GetFileSize(afpFNum)
        newFLen = 1
        ' Opening for output and closing again empties any existing file before it is reopened for
        ' binary writes, so the output starts at offset 1.
        Call modFileAPI.FileNum_OpenOUTPUT(newAFPfileName, newFNum)
        Call modFileAPI.FileNum_Close(newFNum)
        Call modFileAPI.FileNum_OpenBINARY(newAFPfileName, newFNum)
        Dim currNumBytes As Long = 1
        On Error GoTo 0
        Dim dcp As Long
        Dim pgp As Long
        dcp = Me.AFPcondenser_GetFieldOffset(afpFileName, 13871558, firstPageOffset, 1, afpFNum)
        pgp = Me.AFPcondenser_GetFieldOffset(afpFileName, 13871272, firstPageOffset, 1, afpFNum)

        'Cycle through the file writing each object to te new AFP file until we reach the page or trailer data...
        Dim currOffset As Long = 1
        Dim retAFPlen As Integer
        Dim retCheckSum As Integer
        Dim currBytes() As Byte
        Dim writeRecord As Boolean
        While currOffset <= afpFLen - 6
            ' dcp and pgp are -1 when that field is not found before the first page, and a bound
            ' of -1 is ignored.
            If dcp <> -1 And currOffset >= dcp Then
                Exit While
            End If
            If pgp <> -1 And currOffset >= pgp Then
                Exit While
            End If
            writeRecord = modAFP.AFPfile_ReadField(afpFileName, currOffset, retCheckSum, retAFPlen, afpFNum, False)
            ReDim currBytes(retAFPlen - 1)
            modFileAPI.FileNum_Binary_GetBytes(afpFNum, currOffset, -1, currBytes)
            modFileAPI.FileNum_Binary_PutBytes(newFNum, -1, currBytes)
            currOffset += retAFPlen
            currNumBytes += retAFPlen
        End While

        'Write all of the MPGs needed for the document: duplicate resources have already been accounted for...
        Dim newMPGstring As String
        If dcp = -1 Then
            'If we are just writing the header...
            newMPGstring = modAFP.AFP_BuildBRGstring("CONDENSR")
            Call modFileAPI.FileNum_Binary_PutString(newFNum, -1, newMPGstring)
        End If
        For i As Integer = 0 To uniqueIDcount - 1
            If uniqueIDarray(i) = -1 Then
            Else
                ' The resource name comes from the loop index i, which is the position in
                ' uniqueIDarray, not the value stored there. The page writers name their IPS calls
                ' from the position ArrayLsorted_FindItem returns in the same array, so both sides
                ' must see the same sorted uniqueIDarray. For example, position 42 gives
                ' "S1000042". Entries of -1 are skipped but still use up their number, which keeps
                ' later names lined up with their positions.
                newMPGstring = AFPcondenser_GetImageAsPSEGstring(afpFileName, imgOffsetArray(uniqueIDarray(i)), "S1" & Format(i, "000000"))
                Call modFileAPI.FileNum_Binary_PutString(newFNum, -1, newMPGstring)
            End If
        Next i
        If dcp = -1 Then
            newMPGstring = modAFP.AFP_BuildERGstring("CONDENSR")
            Call modFileAPI.FileNum_Binary_PutString(newFNum, -1, newMPGstring)
        End If

        'Write the page area and tiff trailer area to the output file...
        '3.0.7416
        While currOffset <= afpFLen - 6
            ' Copying resumes at the field where the first loop stopped, so fields between that
            ' point and the first page come after the resources.
            If currOffset >= firstPageOffset Then
                Exit While
            End If
            '3.0.7416
            writeRecord = modAFP.AFPfile_ReadField(afpFileName, currOffset, retCheckSum, retAFPlen, afpFNum, False)
            ReDim currBytes(retAFPlen - 1)
            modFileAPI.FileNum_Binary_GetBytes(afpFNum, currOffset, -1, currBytes)
            modFileAPI.FileNum_Binary_PutBytes(newFNum, -1, currBytes)
            currOffset += retAFPlen
            currNumBytes += retAFPlen
        End While

        Call modFileAPI.FileNum_Close(afpFNum)
        Call modFileAPI.FileNum_Close(newFNum)
        Return True
errHand:
        Call modFileAPI.FileNum_Close(afpFNum)
        Call modFileAPI.FileNum_Close(newFNum)
        Return False
    End Function


    '2.0.6670 copied from AFPcondenser_WriteAFP_Header...
    'Currently set-up for the AFPtoPDF/AFPtoTIF codes in WriteType = 0|1|2 for the front of the document.
    'It gets everything up to the first page or ordered field, then stops.  It also includes ALL IOB fields -- it
    '   does not distinguish from duplicates!  This is so that we can create the complete header
    '   for the new file.
    'The logic here starts with AFPtoTIF writing a TIF-question, then writes the header up to the
    '   first page, then asks for each page...  Thus, if the TIF file is to include a cover page, you will
    '   answer Yes to the first question and the header will be converted to the cover page.  If you
    '   answer No, then the header is skipped.  Then, for each page, you are asked if you want that page
    '   converted, and for each page you say yes you will be taken to the PDF/TIF conversion codes.
    'Then, where you go depends on whether or not there are more pages or not.  If there are no more pages,
    '  then you go on the write an ordered-file.  If there are more pages, you ask if a blank page is wanted
    '   at the end of the file.  Then you are asked if you want to convert the next page, and on it goes...
    'The main goal is to be able to ask for each part, and to write the file ONLY via a call to
    '  AFPcondenser_WriteAFP_Header -- otherwise, the ImageObject-ID-numbering changes because
    '  it assumes that the PSEG resources are all at the beginning of the file and the image pages are at
    '  the end -- not incremental as image-pages are written...

    Function testAFPcondenser_WriteAFP_Header(ByVal afpFileName As String, ByVal newAFPfileName As String, ByRef imgOffsetArray() As Long, ByVal imgOffsetCount As Integer, ByRef uniqueIDarray() As Integer, ByVal uniqueIDcount As Integer, ByVal omitUnusedResources As Boolean) As Boolean
        ' Works like AFPcondenser_WriteAFP_Header, but builds the PSEGs with
        ' testAFPcondenser_GetObjectAsPSEGstring. When omitUnusedResources is True, it also leaves
        ' out resource groups whose names the pages do not require.
        Dim maxInt As Integer
        Dim pgOffsetArray(0) As Long
        Call modAFP.AFPfile_GetPageOffsetArray(afpFileName, pgOffsetArray, maxInt, 1, 1, 0)
        Dim firstPageOffset As Long
        If maxInt > 0 Then
            firstPageOffset = pgOffsetArray(0)
        Else
            firstPageOffset = -1
        End If
        Dim newFNum, afpFNum As Long
        Dim afpFLen As Long
        Dim newFLen As Long
        On Error GoTo errHand
        Call modFileAPI.FileNum_OpenBINARY(afpFileName, afpFNum)
        afpFLen = modFileAPI.FileNum_GetFileSize(afpFNum)
        newFLen = 1
        Call modFileAPI.FileNum_OpenOUTPUT(newAFPfileName, newFNum)
        Call modFileAPI.FileNum_Close(newFNum)
        Call modFileAPI.FileNum_OpenBINARY(newAFPfileName, newFNum)
        Dim currNumBytes As Long = 1
        On Error GoTo 0
        Dim dcp As Long
        Dim pgp As Long
        dcp = Me.AFPcondenser_GetFieldOffset(afpFileName, 13871558, firstPageOffset, 1, afpFNum)
        pgp = Me.AFPcondenser_GetFieldOffset(afpFileName, 13871272, firstPageOffset, 1, afpFNum)


        Dim retExtList() As String = New String(0) {}
        Dim exidList() As String = New String(0) {}
        Dim retObjList() As String = New String(0) {}
        Dim prtnList() As String = New String(0) {}
        Dim fontList() As String = New String(0) {}
        Dim noprList() As String = New String(0) {}
        Dim pcgfList() As String = New String(0) {}
        Dim mtcnList() As String = New String(0) {}
        Dim maplList() As String = New String(0) {}
        Dim retExtCount, exidCount, retObjCount, prtnCount, fontCount, noprCount, mtcnCount, maplCount As Integer
        If omitUnusedResources = True Then
            ' The name lists collected here, from pgp onward, decide below which resource groups
            ' are kept.
            Call modAFP.AFPread_GetPageRequirements(afpFileName, pgp, 999999999, retExtList, retExtCount, exidList, exidCount, retObjList, retObjCount, prtnList, prtnCount, fontList, fontCount, noprList, noprCount, pcgfList, mtcnList, mtcnCount, maplList, maplCount, True, True, "")
        End If

        'Cycle through the file writing each object to te new AFP file until we reach the page or trailer data...
        Dim currOffset As Long = 1
        Dim retAFPlen As Integer
        Dim retCheckSum As Integer
        Dim currBytes() As Byte
        Dim newMPGstring As String
        Dim writeRecord As Boolean
        Dim writeMPGflag As Boolean = False
        Dim currFontName As String = ""
        Dim retFontFound As Boolean = False
        Dim currBRtype As Integer
        While currOffset <= afpFLen - 6
            If dcp <> -1 And currOffset >= dcp Then
                Exit While
            End If
            If pgp <> -1 And currOffset >= pgp Then
                Exit While
            End If
            writeRecord = modAFP.AFPfile_ReadField(afpFileName, currOffset, retCheckSum, retAFPlen, afpFNum, False)

            ' writeMPGflag True means drop. From a 13871310 field whose name is in none of the
            ' matching lists, that field and every later field are skipped, up to and including
            ' the next 13871566 field, which clears the flag. For example, a type 251 entry whose
            ' converted name is missing from fontList is dropped together with its group.
            If omitUnusedResources = True Then
                If retCheckSum = 13871310 Then
                    retFontFound = True
                    writeMPGflag = False
                    ReDim currBytes(retAFPlen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpFNum, currOffset, -1, currBytes)
                    Call modAFP.AFP_GetBRinfo_Bytes(currBytes, retAFPlen, currFontName, "", currBRtype)
                    Select Case currBRtype
                        Case 6 'DATAMAP
                            retFontFound = False
                            For i As Integer = 0 To maplCount - 1
                                ' The field name is converted from EBCDIC before comparing, so the
                                ' lists must hold converted names.
                                If maplList(i) = modAFP.AFP_ebcdic2ascii_String(currFontName) Then
                                    retFontFound = True
                                    Exit For
                                End If
                            Next i
                            If retFontFound = False Then
                                writeMPGflag = True
                            End If
                        Case 251 'Font Supplimental Information
                            retFontFound = False
                            For i As Integer = 0 To fontCount - 1
                                If fontList(i) = modAFP.AFP_ebcdic2ascii_String(currFontName) Then
                                    retFontFound = True
                                    Exit For
                                End If
                            Next i
                            If retFontFound = False Then
                                writeMPGflag = True
                            End If
                        Case 252 'Font Equivalance
                            retFontFound = False
                            For i As Integer = 0 To prtnCount - 1
                                If prtnList(i) = modAFP.AFP_ebcdic2ascii_String(currFontName) Then
                                    retFontFound = True
                                    Exit For
                                End If
                            Next i
                            If retFontFound = False Then
                                writeMPGflag = True
                            Else

                            End If
                        Case 64 'All other resources...
                            retFontFound = False
                            For i As Integer = 0 To retObjCount - 1
                                If retObjList(i) = modAFP.AFP_ebcdic2ascii_String(currFontName) Then
                                    If retObjList(i) = "C0FNT002" Then
                                        retFontFound = retFontFound
                                    End If
                                    retFontFound = True
                                    Exit For
                                End If

                            Next i
                            For i As Integer = 0 To mtcnCount - 1
                                If mtcnList(i) = modAFP.AFP_ebcdic2ascii_String(currFontName) Then
                                    retFontFound = True
                                    Exit For
                                End If
                            Next i
                            If retFontFound = False Then
                                writeMPGflag = True
                            End If
                            ' Type 64 groups are always kept, because the flag is cleared after
                            ' the searches. Types not listed keep the False set above.
                            writeMPGflag = False
                    End Select
                    If writeMPGflag = False Then
                        modFileAPI.FileNum_Binary_PutBytes(newFNum, -1, currBytes)
                        currNumBytes += retAFPlen
                    End If
                ElseIf retCheckSum = 13871566 Then 'MCF
                    If writeMPGflag = False Then
                        ReDim currBytes(retAFPlen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(afpFNum, currOffset, -1, currBytes)
                        modFileAPI.FileNum_Binary_PutBytes(newFNum, -1, currBytes)
                        currNumBytes += retAFPlen
                    End If
                    writeMPGflag = False
                Else
                    If writeMPGflag = False Then
                        ReDim currBytes(retAFPlen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(afpFNum, currOffset, -1, currBytes)
                        modFileAPI.FileNum_Binary_PutBytes(newFNum, -1, currBytes)
                        currNumBytes += retAFPlen
                    End If
                End If
            Else
                ReDim currBytes(retAFPlen - 1)
                modFileAPI.FileNum_Binary_GetBytes(afpFNum, currOffset, -1, currBytes)
                modFileAPI.FileNum_Binary_PutBytes(newFNum, -1, currBytes)
                currNumBytes += retAFPlen
            End If
            currOffset += retAFPlen
        End While

        'Write all of the MPGs needed for the document: duplicate resources have already been accounted for...
        If dcp = -1 Then
            'if we are just writing the header...
            newMPGstring = modAFP.AFP_BuildBRGstring("CONDENSR")
            Call modFileAPI.FileNum_Binary_PutString(newFNum, -1, newMPGstring)
        End If
        ' Same naming as the other header writer: position i in uniqueIDarray gives "S1" + six
        ' digits, matching the page calls.
        For i As Integer = 0 To uniqueIDcount - 1
            If uniqueIDarray(i) = -1 Then
            Else
                newMPGstring = testAFPcondenser_GetObjectAsPSEGstring(afpFileName, imgOffsetArray(uniqueIDarray(i)), "S1" & Format(i, "000000"))
                Call modFileAPI.FileNum_Binary_PutString(newFNum, -1, newMPGstring)
            End If
        Next i
        If dcp = -1 Then
            newMPGstring = modAFP.AFP_BuildERGstring("CONDENSR")
            Call modFileAPI.FileNum_Binary_PutString(newFNum, -1, newMPGstring)
        End If

        'Write the page area and tiff trailer area to the output file...
        'Execution is at the start of the page area...
        While currOffset <= afpFLen - 6
            If currOffset >= firstPageOffset Then
                Exit While
            End If
            '3.0.7416
            writeRecord = modAFP.AFPfile_ReadField(afpFileName, currOffset, retCheckSum, retAFPlen, afpFNum, False)
            ReDim currBytes(retAFPlen - 1)
            modFileAPI.FileNum_Binary_GetBytes(afpFNum, currOffset, -1, currBytes)
            modFileAPI.FileNum_Binary_PutBytes(newFNum, -1, currBytes)
            currOffset += retAFPlen
            currNumBytes += retAFPlen
        End While

        Call modFileAPI.FileNum_Close(afpFNum)
        Call modFileAPI.FileNum_Close(newFNum)
        Return True
errHand:
        Call modFileAPI.FileNum_Close(afpFNum)
        Call modFileAPI.FileNum_Close(newFNum)
        Return False
    End Function


    '*****************************************************************
    '*****************************************************************
    'SECTION #: -5 ARRAY INDEXING UTILITY FUNCTIONS
    '*****************************************************************
    '*****************************************************************
    Private Function ArrayLsorted_FindItem(ByRef lngArray() As Integer, ByVal lngArrayItemCount As Integer, ByVal lngToFindPos As Integer) As Integer
        ' Returns the position of lngToFindPos among the sorted first lngArrayItemCount items of
        ' lngArray, or -1 when it is not there.
        Dim i As Integer = 0
        Dim j As Integer = -1
        ' LBound and UBound raise an error on an unallocated array. The error is ignored, which
        ' leaves j = -1 below i = 0, and that is treated as empty.
        On Error Resume Next
        i = LBound(lngArray)
        j = UBound(lngArray)
        On Error GoTo 0

        If (j < i) Or (lngArrayItemCount = 0) Then Return -1

        Dim currVal As Integer = -1
        Dim currPos As Integer
        currPos = ArrayLsorted_FindItemPos(lngArray, lngArrayItemCount, lngToFindPos)
        ' FindItemPos can return one past the last item, so the position is range-checked before
        ' the array is read. Any miss returns -1, which callers treat as having no shared
        ' resource.
        If currPos < i Or currPos > lngArrayItemCount - 1 + i Then
            currVal = -1
        Else
            If lngArray(currPos) = lngToFindPos Then
                currVal = currPos
            Else
                currVal = -1
            End If
        End If

        Return currVal
    End Function

    ''' <summary>
    ''' This is a binary search over the first lngArrayItemCount items, starting at LBound, and
    ''' those items must be sorted low to high. It returns the index of a match, or else the index
    ''' where the value would be inserted, which can be one past the last item. It returns 0 for an
    ''' unallocated array or a count below 1. Example with {2, 5, 9}: 5 gives 1, 6 gives 2, 10 gives
    ''' 3, and 1 gives 0.
    ''' </summary>
    Private Function ArrayLsorted_FindItemPos(ByRef lngArray() As Integer, ByVal lngArrayItemCount As Integer, ByVal lngToFindPos As Integer) As Integer
        Dim i As Integer = 0
        Dim j As Integer = -1
        On Error Resume Next
        i = LBound(lngArray)
        j = UBound(lngArray)
        On Error GoTo 0

        If (j < i) Then Return 0
        If (lngArrayItemCount < 1) Then Return 0

        Dim lowPos As Integer = i
        Dim highPos As Integer = lngArrayItemCount - 1 + i
        Dim compVal As Integer
        Dim currPos As Integer
        Do
            ' The / operator divides as floating point and Fix truncates, so for these
            ' non-negative indexes the midpoint rounds down. For example, (2 + 5) / 2 = 3.5 gives
            ' 3.
            currPos = Fix((lowPos + highPos) / 2)
            If lngArray(currPos) > lngToFindPos Then
                compVal = -1
                '0 -- Too High
            ElseIf lngArray(currPos) < lngToFindPos Then
                compVal = 1
                '2 -- Too Low
            Else
                compVal = 0
                '1 -- Match Found
            End If
            If compVal = 1 Then
                'The current check-value is < than the current item...
                lowPos = currPos + 1
                If lowPos > highPos Then
                    currPos = lowPos
                    Exit Do
                End If
            ElseIf compVal = -1 Then
                'The current check-value is > than the current item...
                highPos = currPos
                ' highPos keeps currPos, not currPos - 1, because currPos may be the insertion
                ' point. The loop ends once the range has narrowed to one slot.
                If highPos = lowPos Then
                    Exit Do 'currPos remains unchanged...
                End If
            Else
                'The check-value is found at the current position...
                Exit Do
            End If
        Loop

        Return currPos
    End Function

    ''' <summary>
    ''' Inserts lngItemToAdd so the first dstItemCount items stay sorted, and returns the insertion
    ''' position. Returns -1 when NoDupesAllowed rejects an equal item, and dstItemCount is
    ''' incremented only when an item is added. An unallocated array becomes a one-element array
    ''' holding the item.
    ''' </summary>
    Private Function ArrayLsorted_AddItem(ByRef dstArray() As Integer, ByRef dstItemCount As Integer, ByVal lngItemToAdd As Integer, ByVal NoDupesAllowed As Boolean) As Integer
        Dim i As Integer = 0
        Dim j As Integer = -1
        On Error Resume Next
        i = LBound(dstArray)
        j = UBound(dstArray)
        On Error GoTo 0
        If j < i Then
            ReDim dstArray(0)
            dstArray(0) = lngItemToAdd
            ArrayLsorted_AddItem = 0
            dstItemCount = 1
            Exit Function
        End If

        Dim currPos As Integer = 0
        currPos = ArrayLsorted_FindItemPos(dstArray, dstItemCount, lngItemToAdd)
        If NoDupesAllowed Then
            If currPos <= j And currPos >= i Then
                If dstArray(currPos) = lngItemToAdd Then
                    ArrayLsorted_AddItem = -1
                    Exit Function
                End If
            End If
        End If
        'Shift everybody down a notch to make room for the newly added item...
        ArrayL_ShiftItemsRight(dstArray, dstItemCount, currPos)
        dstArray(currPos) = lngItemToAdd
        ArrayLsorted_AddItem = currPos
        dstItemCount += 1
    End Function

    ''' <summary>
    ''' If the used count already reaches the upper bound, the array grows by one element; otherwise
    ''' the spare slot at the end is reused. Example: bounds 0..3 holding 4 items grow to 0..4, and
    ''' shifting from position 1 moves items 3, 2, 1 into 4, 3, 2.
    ''' </summary>
    Private Sub ArrayL_ShiftItemsRight(ByRef lngArray() As Integer, ByVal lngArrayItemCount As Integer, ByVal firstItemToShift As Integer)
        'This function assumes that the highest item in the array is empty, and the rest of the items are filled
        'with the given number of items.  This function works on an arrayY sorted low to high.  Please DO
        'NOT call it unless these conditions are met.
        Dim i As Integer = 0
        Dim j As Integer = -1
        On Error Resume Next
        i = LBound(lngArray)
        j = UBound(lngArray)
        On Error GoTo 0
        If j < i Then
            'this might not find all cases, because the array may be single-element (from a ReDim with no Preserve)...
            ReDim lngArray(0)
        ElseIf lngArrayItemCount - 1 + i >= j Then
            'There are no empty spaces at the end of the array, so add a new element and make it empty...
            ReDim Preserve lngArray(j + 1)
        End If

        'Working from the top of the array down to the current item,
        Dim k As Integer
        ' The copy must run from the top down. Going upward would copy the same value into every
        ' slot above firstItemToShift.
        For k = lngArrayItemCount - 1 To firstItemToShift Step -1
            '   Shift all items up a notch from the current position to the highest position...
            lngArray(k + 1) = lngArray(k)
        Next k
        'The new insertion position is now empty -- you will add the new item there.
        lngArray(firstItemToShift) = 0
    End Sub

    ''' <summary>
    ''' Concatenates, in file order, the whole fields from imageOffset up to the first 13871483 or
    ''' 13871611 field, leaving out the checksums listed below. afpFileLength is used as given, with
    ''' no fallback to the file size.
    ''' </summary>
    Public Function AFPcondenser_GetImageContent_String(ByVal afpFileName As String, ByVal imageOffset As Long, ByVal afpFileNumber As Long, ByVal afpFileLength As Long) As String
        Dim retAFPnum As Long = afpFileNumber
        Dim retAFPlen As Long = afpFileLength
        Dim currOffset As Long
        Dim retCheckSum As Integer
        Dim retAFPlen2 As Integer
        Dim currTxt As String
        Dim retTxt As String = ""
        currOffset = imageOffset
        While currOffset <= retAFPlen - 6
            Call modAFP.AFPfile_ReadField(afpFileName, currOffset, retCheckSum, retAFPlen2, retAFPnum, False)
            If retCheckSum = 13871483 Or retCheckSum = 13871611 Then  'the end of an image
                Exit While
            Else
                Select Case retCheckSum
                    Case 13870971 'mpg
                    Case 13871227, 13871303, 13871355, 13871559, 13871611, 13872235
                    Case 13871483
                        'stop, return the string...
                    Case Else
                        ' The Chr(0) string sets how much GetString reads: retAFPlen2 characters,
                        ' one whole field.
                        currTxt = New String(Chr(0), retAFPlen2)
                        modFileAPI.FileNum_Binary_GetString(retAFPnum, currOffset, -1, currTxt)
                        retTxt &= currTxt
                End Select
            End If
            currOffset += retAFPlen2
        End While

        Return retTxt
    End Function
    ''' <summary>
    ''' Works like AFPcondenser_GetImageContent_String, but also stops at 13871547, leaves out a
    ''' longer list of checksums, and builds the result with a StringBuilder.
    ''' </summary>
    Public Function testAFPcondenser_GetObjectContent_String(ByVal afpFileName As String, ByVal imageOffset As Long, ByVal afpFileNumber As Long, ByVal afpFileLength As Long) As String
        Dim retAFPnum As Long = afpFileNumber
        Dim retAFPlen As Long = afpFileLength
        ' A length below 1 is replaced by the open file's size, so callers may pass 0.
        If retAFPlen < 1 Then
            retAFPlen = modFileAPI.FileNum_GetFileSize(retAFPnum)
        End If
        Dim currOffset As Long
        Dim retCheckSum As Integer
        Dim retAFPlen2 As Integer
        Dim currTxt As String
        Dim strBldr As New System.Text.StringBuilder
        currOffset = imageOffset
        Dim rotateFlag As Boolean = False
        While currOffset <= retAFPlen - 6
            Call modAFP.AFPfile_ReadField(afpFileName, currOffset, retCheckSum, retAFPlen2, retAFPnum, False)
            If retCheckSum = 13871483 Or retCheckSum = 13871611 Or retCheckSum = 13871547 Then  'the end of an image
                Exit While
            Else
                If retCheckSum = 13871259 Then 'Map Image Object
                    rotateFlag = True
                End If
                Select Case retCheckSum
                    Case 13870971, 13871227, 13871291, 13871303, 13871355, 13871483, 13871547, 13871559, 13871611, 13872235
                        'mpg, iob, idd, iomm, stop, return the string...
                    Case Else
                        currTxt = New String(Chr(0), retAFPlen2)
                        modFileAPI.FileNum_Binary_GetString(retAFPnum, currOffset, -1, currTxt)
                        strBldr.Append(currTxt)
                End Select
            End If
            currOffset += retAFPlen2
        End While

        Return strBldr.ToString()
    End Function

End Class
