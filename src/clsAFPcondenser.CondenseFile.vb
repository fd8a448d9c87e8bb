' Condenses an AFP file by finding image objects whose bytes are identical. It keeps one copy of
' each image used more than once as a shared resource and makes every page that used it point at
' that copy instead. AFPcondenser_CondenseAFPfile collects image offsets and groups identical
' images with AFPcondenser_GetImageIDsUnique_String, then writes the header and then the pages.
' The writers copy resource and preamble fields, emit the shared images under "S1" names built
' from their position in uniqueIDarray, and rewrite each page so that it has an MPS listing those
' names. On each page, repeated image objects give way to IPS records. The sorted-array helpers
' keep name lists in binary order so the writers can search them by bisection.
Partial Friend Class clsAFPcondenser


    ''' <summary>
    ''' Writes one image to the already open file fNum as three consecutive strings: an IDD, an EOG,
    ''' then the stream's bytes wrapped by AFP_BuildIPDstring_JPEG. Nothing is checked, so the
    ''' result is always True.
    ''' </summary>
    Public Function AFPcondenser_RecodeImages_WriteNewIDDandIPD_JPG1Band _
   (ByVal fNum As Long, _
    modAFP As clsAFP, _
    ByVal imgStream As System.IO.Stream, _
    ByVal imgWidth As Integer, _
    ByVal imgHeight As Integer, _
    ByVal imgDPIx As Integer, _
    ByVal imgDPIy As Integer, _
    ByVal imgBPP As Integer) _
   As Boolean


        Dim strData As String, lngData() As Byte
        Dim imgDataCount As Integer

        strData = ""

        imgDataCount = 0
        ' The 8-bit and the 24/32-bit cases build the same IDD here; for any other bit depth no
        ' IDD is built.
        If imgBPP = 8 Then
            strData = modAFP.AFP_BuildIDDstring(imgWidth, imgHeight, _
                                imgDPIx, imgDPIy, 11, imgDataCount)
        ElseIf imgBPP = 24 Or imgBPP = 32 Then
            strData = modAFP.AFP_BuildIDDstring(imgWidth, imgHeight, _
                                imgDPIx, imgDPIy, 11, imgDataCount)
        End If
        FileNum_Binary_PutString(fNum, -1, strData)

        strData = modAFP.AFP_BuildEOGstring("")
        FileNum_Binary_PutString(fNum, -1, strData)

        ' The buffer holds the whole stream, so the stream must report Length and allow Position
        ' to be reset. Rewinding to 0 matters when the caller has just written the stream and left
        ' it at its end.
        ReDim lngData(imgStream.Length - 1)
        imgStream.Position = 0
        Dim readTotal As Integer = 0, readNow As Integer
        ' Read may return fewer bytes than asked, so the loop keeps going until the buffer is
        ' full. A 10,000-byte stream read 4096 bytes at a time arrives as 4096, 4096 and 1808. If
        ' Read returns 0 early, the rest of the buffer stays zero.
        Do While readTotal < lngData.Length
            readNow = imgStream.Read(lngData, readTotal, lngData.Length - readTotal)
            If readNow < 1 Then Exit Do
            readTotal = readTotal + readNow
        Loop


        If imgBPP = 8 Then
            strData = modAFP.AFP_BuildIPDstring_JPEG(imgWidth, imgHeight, _
                                                      imgDPIx, imgDPIy, _
                                                      imgBPP, lngData, lngData.Length)
        ElseIf imgBPP = 24 Or imgBPP = 32 Then
            strData = modAFP.AFP_BuildIPDstring_JPEG(imgWidth, imgHeight, _
                                                      imgDPIx, imgDPIy, _
                                                      imgBPP, lngData, lngData.Length)
        End If
        FileNum_Binary_PutString(fNum, -1, strData)

        Return True

    End Function


    ''' <summary>
    ''' Drives the whole condensing job, and the calls must run in this order. The image offsets
    ''' feed the ID grouping, and the header writer and page writer both take the arrays it
    ''' produces. Only the page writer's bSuccess is returned, because each call overwrites the one
    ''' before.
    ''' </summary>
    Public Function AFPcondenser_CondenseAFPfile(ByVal afpFileName As String, _
                                     ByVal newAFPfileName As String) _
            As Boolean

        Dim tmpStr As String, ii As Integer
        Dim fSize As Long
        Dim bSuccess As Boolean
        Dim imgOffsetArray() As Long, imgOffsetCount As Integer
        Dim imgIDarray() As Integer, imgIDcount As Integer
        Dim uniqueIDarray() As Integer, uniqueIDcount As Integer

        'strip out path information from fName
        ii = InStrRev(afpFileName, "\")
        ' InStrRev returns 0 when the name has no backslash, so Mid from position 1 keeps the
        ' whole name.
        tmpStr = Mid$(afpFileName, ii + 1)

        '================================================================
        On Error Resume Next
        ' Errors are suppressed so that a missing file leaves fSize at 0 rather than throwing.
        fSize = FileLen(afpFileName)
        On Error GoTo 0
        '================================================================
        'obtain array of our image offsets
        ReDim imgOffsetArray(0)
        bSuccess = AFPcondenser_GetImageOffsets_FromFile(afpFileName, _
                                                   imgOffsetArray, imgOffsetCount, -1)
        '================================================================
        '================================================================
        'obtain array of 'unique image IDs' employed by any/all pages
        'former is array of zero-based IDs of all IDDs in order of
        'their appearance in the file
        ReDim imgIDarray(0)
        ReDim uniqueIDarray(0)
        bSuccess = AFPcondenser_GetImageIDsUnique_String(afpFileName, _
                                imgOffsetArray, imgOffsetCount, _
                                imgIDarray, imgIDcount, _
                                uniqueIDarray, uniqueIDcount)
        '================================================================

        ''build the new Header portions
        bSuccess = AFPcondenser_WriteAFP_Header(afpFileName, newAFPfileName, _
                                 imgOffsetArray, imgOffsetCount, _
                                 uniqueIDarray, uniqueIDcount)

        ''add the pages' data to the new file (and add/change IPSs)
        bSuccess = AFPcondenser_WriteAFP_Pages(afpFileName, newAFPfileName, _
                                 imgOffsetArray, imgOffsetCount, _
                                 imgIDarray, uniqueIDarray, uniqueIDcount)
        '================================================================
        On Error Resume Next
        fSize = FileLen(newAFPfileName)
        On Error GoTo 0

        Return bSuccess

    End Function


    ''' <summary>
    ''' Walks the file one field at a time from startOffset, stepping by each field's length, and
    ''' returns the offset of the first field whose type is afpFieldType, or -1. Offsets are
    ''' 1-based. For fields at 1 (length 20) and 21 (length 50), the walk visits 1, 21 and 71.
    ''' </summary>
    Public Function AFPcondenser_GetFieldOffset(ByVal afpFileName As String, _
                                                ByVal afpFieldType As Integer, _
                                                ByVal stopOffset As Long, _
                                                ByVal startOffset As Long, _
                                                ByVal afpFileNumber As Long) _
            As Long

        Dim fNum As Long = afpFileNumber
        Dim fSize As Long = FileNum_GetFileSize(fNum)
        Dim offs As Long
        Dim fType As Integer, fLen As Integer
        Dim fieldOffset As Long = -1

        ' Any start below 1 is clamped to the first byte of the file.
        If startOffset < 1 Then startOffset = 1
        offs = startOffset
        ' stopOffset is inclusive, and at least six bytes must remain for a field to be read. A
        ' stopOffset of -1 means the loop never runs and the result is -1.
        While offs <= fSize - 6 And offs <= stopOffset
            modAFP.AFPfile_ReadField(afpFileName, offs, fType, fLen, fNum)
            ' A field length below 1 would stop the offset from advancing, so the walk ends with
            ' no match.
            If fLen < 1 Then Exit While
            If fType = afpFieldType Then
                fieldOffset = offs
                Exit While
            End If
            offs = offs + fLen
        End While

        Return fieldOffset

    End Function


    ''' <summary>
    ''' Builds an eight-character name by prefixing "S1" to the base-36 form of the number,
    ''' left-padded with zeros to six digits. For example, 100 becomes "2S", then "00002S", then
    ''' "S100002S". Values of 36^6 or more give longer names, since nothing is cut off.
    ''' </summary>
    Private Function AFPcondenser_GetAlphaIDfromNumeric(ByVal numericValue As Integer) As String

        Dim alphaID As String = AFPcondenser_Base10toANYbase(numericValue, 36)
        If Len(alphaID) < 6 Then alphaID = New String("0"c, 6 - Len(alphaID)) & alphaID
        alphaID = "S1" & alphaID
        Return alphaID

    End Function


    ''' <summary>
    ''' Converts by repeated division, putting each remainder digit in front of the result. The
    ''' Do...Loop While runs at least once, so 0 gives "0". The remainder indexes digitChars, so
    ''' inpVal must not be negative and outBase must be between 2 and 36.
    ''' </summary>
    Private Function AFPcondenser_Base10toANYbase(ByVal inpVal As Integer, ByVal outBase As Integer) As String

        Dim digitChars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim result As String = ""
        Dim remainder As Integer = 0

        Do
            remainder = inpVal Mod outBase
            inpVal = inpVal - remainder
            inpVal = inpVal \ outBase
            result = Mid(digitChars, remainder + 1, 1) & result
        Loop While inpVal <> 0

        Return result

    End Function


    ''' <summary>
    ''' Gives every image offset a group ID, which is the index of the first image in imgOffsetArray
    ''' with exactly the same content. It then drops every group used only once. For example,
    ''' contents A,B,A,C first give IDs 0,1,0,3 with groups 0,1,3. After the pruning pass the IDs
    ''' become 0,-1,0,-1 and uniqueIDarray becomes [0] with a count of 1.
    ''' </summary>
    Public Function AFPcondenser_GetImageIDsUnique_String(ByVal afpFileName As String, _
                                     ByRef imgOffsetArray() As Long, _
                                     ByVal imgOffsetCount As Integer, _
                                     ByRef imgIDarray() As Integer, _
                                     ByRef imgIDcount As Integer, _
                                     ByRef uniqueIDarray() As Integer, _
                                     ByRef uniqueIDcount As Integer) _
            As Boolean

        Dim fNum As Long
        Dim progCount As Integer, resourceCount As Integer, sortedResourceCount As Integer
        Dim lastMatchIndex As Integer, newUniqueCount As Integer

        ' With no images, empty outputs are returned as success without opening the file.
        If imgOffsetCount < 1 Then
            ReDim imgIDarray(0)
            imgIDcount = 0
            ReDim uniqueIDarray(0)
            uniqueIDcount = 0
            Return True
        End If

        ReDim imgIDarray(imgOffsetCount - 1)
        imgIDcount = 0
        ReDim uniqueIDarray(0)

        ' Only a failure to open the file or read its size reaches ERRORHANDLER, which returns
        ' False. After On Error GoTo 0, later errors are raised to the caller.
        On Error GoTo ERRORHANDLER
        FileNum_OpenBINARY(afpFileName, fNum)
        Dim foundID As Integer
        Dim fSize As Long = FileNum_GetFileSize(fNum)
        On Error GoTo 0

        Dim uniqueContents(0) As String
        Dim ii As Integer, jj As Integer
        Dim bSuccess As Boolean
        Dim resourceArray(0) As String
        Dim sortedResources(0) As String

        ' The resource names are inserted into sortedResources with duplicates rejected.
        bSuccess = modAFP.AFPread_GetFileResourceArray(afpFileName, resourceArray, resourceCount, 251)

        Dim imgContent As String, cmpContent As String
        Dim imgContentLen As Integer, cmpContentLen As Integer, useCount As Integer
        Dim keptIDs() As Integer

        For ii = 0 To resourceCount - 1
            ArraySsorted_AddItem(sortedResources, sortedResourceCount, resourceArray(ii), True)
        Next ii

        For ii = 0 To imgOffsetCount - 1
            imgContent = AFPcondenser_GetImageContent_String(afpFileName, imgOffsetArray(ii), fNum, fSize)
            imgContentLen = Len(imgContent)

            ' Calls DoEvents about every thousand images so the UI keeps responding while a large
            ' file is compared.
            progCount = progCount + 1
            If progCount > 1000 Then
                Application.DoEvents()
                progCount = 0
            End If

            ' Each image's content is compared in binary with every distinct content seen so far.
            ' The cost grows with images times distinct images, and the first match wins.
            foundID = -1
            For jj = 0 To uniqueIDcount - 1
                cmpContent = uniqueContents(jj)
                cmpContentLen = Len(cmpContent)
                If StrComp(imgContent, cmpContent, CompareMethod.Binary) = 0 Then
                    foundID = uniqueIDarray(jj)
                    Exit For
                End If
            Next jj

            If foundID = -1 Then
                ' The image's own index becomes its group ID, so every value in uniqueIDarray is
                ' an index into imgOffsetArray.
                imgIDarray(ii) = ii
                ReDim Preserve uniqueIDarray(uniqueIDcount)
                uniqueIDarray(uniqueIDcount) = ii
                ReDim Preserve uniqueContents(uniqueIDcount)
                uniqueContents(uniqueIDcount) = imgContent
                uniqueIDcount = uniqueIDcount + 1
            Else
                imgIDarray(ii) = foundID
            End If
        Next ii

        'images used only once are not shared
        If uniqueIDcount > 0 Then
            ' Each group always matches at least its own first image. Counting stops at two
            ' because only "used more than once" matters. When the count stays at one,
            ' lastMatchIndex is that single image, which is marked -1 as not shared.
            ReDim keptIDs(uniqueIDcount - 1)
            For ii = 0 To uniqueIDcount - 1
                useCount = 0
                For jj = 0 To imgOffsetCount - 1
                    If imgIDarray(jj) = uniqueIDarray(ii) Then
                        useCount = useCount + 1
                        lastMatchIndex = jj
                        If useCount > 1 Then
                            Exit For
                        End If
                    End If
                Next jj
                If useCount < 2 Then
                    imgIDarray(lastMatchIndex) = -1
                    keptIDs(ii) = -1
                Else
                    keptIDs(ii) = uniqueIDarray(ii)
                End If
            Next ii

            ' The surviving IDs are rebuilt with ArrayLsorted_AddItem. The page writers look IDs
            ' up with ArrayLsorted_FindItem, and the position found there is the number used in
            ' the "S1" names. newUniqueCount starts at 0 because it was never assigned before.
            ReDim uniqueIDarray(0)
            For ii = 0 To uniqueIDcount - 1
                If Not keptIDs(ii) = -1 Then
                    ArrayLsorted_AddItem(uniqueIDarray, newUniqueCount, keptIDs(ii), False)
                End If
            Next ii
            uniqueIDcount = newUniqueCount
        End If

        FileNum_Close(fNum)
        Return True

ERRORHANDLER:
        Return False

    End Function


    ''' <summary>
    ''' Inserts a string at its binary-sorted position and returns that index. It returns -1 when
    ''' NoDupesAllowed finds an equal item. An empty string changes nothing and returns the default
    ''' 0. An array created with ReDim(0) and a count of 0 takes the Else branch: FindItemPos
    ''' returns 0 and the item lands in slot 0.
    ''' </summary>
    Private Function ArraySsorted_AddItem(ByRef dstArray() As String, _
                                          ByRef dstItemCount As Integer, _
                                          ByVal strItemToAdd As String, _
                                          ByVal NoDupesAllowed As Boolean) As Integer

        Dim lBnd As Integer = 0
        Dim uBnd As Integer = -1

        On Error Resume Next
        ' An array that was never allocated makes LBound throw. The error is ignored and uBnd
        ' stays -1, which selects the branch that creates the array.
        lBnd = LBound(dstArray, 1)
        uBnd = UBound(dstArray, 1)
        On Error GoTo 0

        If Len(strItemToAdd) = 0 Then
            Exit Function
        End If

        If uBnd < lBnd Then
            ReDim dstArray(0)
            dstArray(0) = strItemToAdd
            dstItemCount = 1
            ArraySsorted_AddItem = 0
        Else
            Dim insPos As Integer = ArraySsorted_FindItemPos(dstArray, dstItemCount, strItemToAdd)
            If NoDupesAllowed Then
                ' FindItemPos returns the index of an equal item when one exists, so checking that
                ' single slot is enough to detect a duplicate.
                If insPos <= uBnd And insPos >= lBnd Then
                    If StrComp(dstArray(insPos), strItemToAdd, CompareMethod.Binary) = 0 Then
                        ArraySsorted_AddItem = -1
                        Exit Function
                    End If
                End If
            End If
            ArrayS_ShiftItemsRight(dstArray, dstItemCount, insPos)
            dstArray(insPos) = strItemToAdd
            dstItemCount = dstItemCount + 1
            ArraySsorted_AddItem = insPos
        End If

    End Function


    ''' <summary>
    ''' Opens an empty slot at firstItemToShift by moving the items above it up by one, last item
    ''' first, so nothing is overwritten before it has moved. The array grows by one only when the
    ''' item count already fills it. With ReDim(0) and a count of 0 it does not grow and the loop
    ''' does not run. With a count of 1 it grows to two slots.
    ''' </summary>
    Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, _
                                       ByVal strArrayItemCount As Integer, _
                                       ByVal firstItemToShift As Integer)

        Dim lBnd As Integer = 0
        Dim uBnd As Integer = -1

        On Error Resume Next
        lBnd = LBound(strArray, 1)
        uBnd = UBound(strArray, 1)
        On Error GoTo 0

        If uBnd < lBnd Then
            ReDim strArray(0)
        Else
            If Not (strArrayItemCount - 1 + lBnd < uBnd) Then
                ReDim Preserve strArray(uBnd + 1)
            End If
            Dim ii As Integer
            For ii = strArrayItemCount - 1 To firstItemToShift Step -1
                strArray(ii + 1) = strArray(ii)
            Next ii
            strArray(firstItemToShift) = ""
        End If

    End Sub


    ''' <summary>
    ''' Returns the index of an exact match, or -1. The position is found by binary ordering, and
    ''' compMethod applies only to the final equality check.
    ''' </summary>
    Private Function ArraySsorted_FindItem(ByRef strArray() As String, _
                                           ByVal strArrayItemCount As Integer, _
                                           ByVal strToFind As String, _
                                           Optional ByVal compMethod As CompareMethod = CompareMethod.Binary) As Integer

        Dim uBnd As Integer
        Dim lBnd As Integer = 0

        uBnd = -1
        On Error Resume Next
        lBnd = LBound(strArray, 1)
        uBnd = UBound(strArray, 1)
        On Error GoTo 0

        If uBnd < lBnd Then
            Return -1
        Else
            Dim itemPos As Integer = ArraySsorted_FindItemPos(strArray, strArrayItemCount, strToFind)
            ' FindItemPos can return one past the last item when the string sorts after
            ' everything, so that position is treated as not found.
            If itemPos < lBnd Or itemPos > strArrayItemCount - 1 + lBnd Then
                Return -1
            Else
                If StrComp(strArray(itemPos), strToFind, compMethod) = 0 Then
                    Return itemPos
                Else
                    Return -1
                End If
            End If
        End If

    End Function


    ''' <summary>
    ''' Bisects the first strArrayItemCount items. It returns the index of an equal item if one
    ''' exists, otherwise the index where the string should be inserted. In ["B","D","F"], "E" gives
    ''' 2, "G" gives 3 and "A" gives 0. An empty array or a count of 0 gives 0.
    ''' </summary>
    Private Function ArraySsorted_FindItemPos(ByRef strArray() As String, _
                                              ByVal strArrayItemCount As Integer, _
                                              ByVal strToFindPos As String) As Integer

        Dim lBnd As Integer = 0
        Dim uBnd As Integer = -1

        On Error Resume Next
        lBnd = LBound(strArray, 1)
        uBnd = UBound(strArray, 1)
        On Error GoTo 0

        If uBnd < lBnd Then
            Return 0
        Else
            If strArrayItemCount < 1 Then
                Return 0
            Else
                Dim cmpResult As Integer, hiPos As Integer
                Dim loPos As Integer = lBnd
                hiPos = strArrayItemCount - 1 + lBnd
                Dim midPos As Integer
                Do
                    ' Fix on the average of two non-negative bounds rounds down, so midPos always
                    ' lies within loPos..hiPos.
                    midPos = Fix((hiPos + loPos) / 2)
                    cmpResult = StrComp(strToFindPos, strArray(midPos), CompareMethod.Binary)
                    If cmpResult = 1 Then
                        loPos = midPos + 1
                        If loPos > hiPos Then
                            midPos = loPos
                            Exit Do
                        End If
                    ElseIf cmpResult = -1 Then
                        ' hiPos is set to midPos rather than midPos - 1 so that, when the loop
                        ' stops with hiPos equal to loPos, that slot is the first item greater
                        ' than the string.
                        hiPos = midPos
                        If hiPos = loPos Then
                            Exit Do
                        End If
                    ElseIf cmpResult = 0 Then
                        Exit Do
                    End If
                Loop
                Return midPos
            End If
        End If

    End Function


    ''' <summary>
    ''' Creates the new file and writes it in this order. First come the fields before the first
    ''' page, minus unused resources when omitUnusedResources is set. Next come the shared images as
    ''' PSEG strings, wrapped in BRG/ERG when the file has no &amp;HD3A8C6 field. Then come the
    ''' remaining fields up to the first page, and finally every page through the page writer.
    ''' Resources whose type code is 252 are passed to the page writer instead of being copied.
    ''' </summary>
    Public Function test2AFPcondenser_WriteFile _
                        (ByVal afpFileName As String, _
                         ByVal newAFPfileName As String, _
                         ByRef imgOffsetArray() As Long, _
                         ByVal imgOffsetCount As Integer, _
                         ByRef imgIDarray() As Integer, _
                         ByRef uniqueIDarray() As Integer, _
                         ByVal uniqueIDcount As Integer, _
                         ByVal omitUnusedResources As Boolean) _
            As Boolean


        Dim fNumOrig As Long, lenOrig As Long
        Dim offs As Long
        Dim newFnum As Long
        Dim newOffs As Long

        '================================================================
        offs = 1

        FileNum_OpenBINARY_ReadOnly(afpFileName, fNumOrig, 100000)
        lenOrig = FileNum_GetFileSize(fNumOrig)
        '==========
        FileNum_OpenOUTPUT(newAFPfileName, newFnum)

        ' Writing starts after whatever size the newly opened output file reports.
        newOffs = FileNum_GetFileSize(newFnum) + 1
        FileNum_SetCurrentOffset(newFnum, newOffs)
        On Error GoTo 0

        ''generate an array of page offsets
        Dim currPage As Integer
        currPage = 0
        Dim pageOffsets(0) As Long
        Dim pageCount As Integer
        modAFP.AFPfile_GetPageOffsetArray(afpFileName, pageOffsets, pageCount, _
                 -1, 1, fNumOrig)

        ''=====
        Dim reSourcesArray(0) As String
        Dim rCount As Integer
        modAFP.AFPread_GetFileResourceArray(afpFileName, reSourcesArray, rCount, 252)

        Dim fType As Integer, fLen As Integer
        Dim lngByte() As Byte
        Dim ii3 As Integer
        Dim firstPageOffset As Long, firstPageFieldOffset As Long, usedResourcesOffset As Long

        Dim tempUsedImages() As String, usedImages() As String
        Dim usedFonts() As String, tempUsedResources() As String
        Dim usedSegments() As String, usedOverlays() As String
        Dim usedSegmentsCount As Integer, usedFontsCount As Integer
        Dim tempUsedImagesCount As Integer, usedImagesCount As Integer
        Dim tempUsedResourcesCount As Integer, usedOverlaysCount As Integer
        Dim usedObjectNames() As String, usedObjectTypes() As String
        Dim usedObjectsCount As Integer
        Dim usedDataObjects() As String
        Dim usedDataObjectsCount As Integer

        Dim discardResource As Boolean
        Dim workStr As String
        Dim tmp_fType As Integer
        Dim resourceUsed As Boolean
        Dim matchingImgIndex As Integer
        Dim offset_idd As Long
        Dim idd_ID As String
        Dim thisBRG As String, ioc_ID As String
        Dim pageWriteLen As Integer
        Dim tmpOffsets() As Long
        Dim jj3 As Integer
        Dim resourceWriteLen As Integer
        Dim pageSizeName As String

        ' The offsets of the type-252 resources are placed ahead of the page offsets, so
        ' pageOffsets holds rCount resource entries and then the pages. With 2 resources and 3
        ' pages it has 5 entries, and the first real page is at index 2.
        If rCount > 0 Then
            ''put the resources ahead of the pages in the offsets array
            ReDim tmpOffsets(pageCount + rCount - 1)
            For jj3 = 0 To rCount - 1
                modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, reSourcesArray(jj3), _
                                                  "", tmpOffsets(jj3), 0, "", False, 252)
            Next jj3
            For jj3 = 0 To pageCount - 1
                tmpOffsets(rCount + jj3) = pageOffsets(jj3)
            Next jj3
            pageOffsets = tmpOffsets
            pageCount = tmpOffsets.Length
        End If

        If pageCount > 0 Then
            firstPageOffset = pageOffsets(0 + rCount)
        Else
            firstPageOffset = -1
        End If

        '================================================================
        firstPageFieldOffset = AFPcondenser_GetFieldOffset(afpFileName, 13871558, _
                            firstPageOffset, 1, fNumOrig) '&HD3A8C6
        usedResourcesOffset = AFPcondenser_GetFieldOffset(afpFileName, 13871272, _
                            firstPageOffset, 1, fNumOrig) '&HD3A8A8
        '================================================================

        ReDim tempUsedImages(0)
        ReDim usedImages(0)
        ReDim usedFonts(0)
        ReDim tempUsedResources(0)
        ReDim usedSegments(0)
        ReDim usedOverlays(0)
        ReDim usedObjectNames(0)
        ReDim usedObjectTypes(0)
        ReDim usedDataObjects(0)
        ' Collects the resource names the document uses, scanning from the used-resources field to
        ' the end, so unused ones can be left out below.
        If omitUnusedResources = True Then
            modAFP.AFPread_GetPageRequirements(afpFileName, _
                                      usedResourcesOffset, 999999999, _
                                      tempUsedImages, tempUsedImagesCount, _
                                      usedImages, usedImagesCount, _
                                      usedFonts, usedFontsCount, _
                                      tempUsedResources, tempUsedResourcesCount, _
                                      usedSegments, usedSegmentsCount, _
                                      usedOverlays, usedOverlaysCount, _
                                      usedObjectNames, usedObjectTypes, usedObjectsCount, _
                                      usedDataObjects, usedDataObjectsCount, _
                                      True, True, "")
        End If

        '================================================================
        discardResource = False
        workStr = ""
        resourceUsed = False
        matchingImgIndex = -1
        offset_idd = -1
        idd_ID = ""
        '================================================================
        While offs <= lenOrig - 6 And _
                offs < firstPageFieldOffset And _
                offs < usedResourcesOffset

            ' Copies the fields that come before whichever is earlier, the &HD3A8C6 field or the
            ' &HD3A8A8 field. discardResource carries over between iterations, so it controls
            ' every field from a resource's start up to its end.
            modAFP.AFPfile_ReadField(afpFileName, offs, fType, fLen, fNumOrig)
            If fLen < 1 Then Exit While
            If omitUnusedResources = True Then
                ' At the start of a resource, its name is decoded from EBCDIC and trimmed, and its
                ' type code selects which list of used names must contain it.
                If fType = 13871310 Then '&HD3A8CE
                    resourceUsed = True
                    discardResource = False

                    ReDim lngByte(fLen - 1)
                    FileNum_Binary_GetBytes(fNumOrig, offs, -1, lngByte)

                    modAFP.AFP_GetBRinfo_Bytes(lngByte, fLen, workStr, "", tmp_fType)
                    idd_ID = Trim$(modAFP.AFP_ebcdic2ascii_String(workStr))
                    Select Case tmp_fType
                        Case 6
                            resourceUsed = False
                            For ii3 = 0 To usedDataObjectsCount - 1
                                If usedDataObjects(ii3) = idd_ID Then
                                    resourceUsed = True
                                    Exit For
                                End If
                            Next ii3
                            If Not resourceUsed Then
                                discardResource = True
                            End If
                        Case 251
                            resourceUsed = False
                            For ii3 = 0 To usedSegmentsCount - 1
                                If usedSegments(ii3) = idd_ID Then
                                    resourceUsed = True
                                    Exit For
                                End If
                            Next ii3
                            If Not resourceUsed Then
                                discardResource = True
                            End If
                        ' A matching index into reSourcesArray is also an index into pageOffsets,
                        ' because the resource offsets fill its first rCount slots. offs is moved
                        ' by resourceWriteLen - fLen so that, after the loop's closing + fLen, it
                        ' has moved resourceWriteLen from this field.
                        Case 252
                            resourceUsed = False
                            For ii3 = 0 To reSourcesArray.Length - 1
                                If reSourcesArray(ii3) = idd_ID Then
                                    'do NOT discard this interior page and its contents
                                    matchingImgIndex = ii3
                                    resourceUsed = True
                                    Exit For
                                End If
                            Next ii3
                            If Not resourceUsed Then
                                discardResource = True
                            Else
                                test2AFPcondenser_WriteAFP_Pages_WritePage _
                                   (afpFileName, fNumOrig, lenOrig, _
                                    pageOffsets, pageCount, _
                                    matchingImgIndex, _
                                    newFnum, imgOffsetArray, imgOffsetCount, imgIDarray, _
                                    uniqueIDarray, uniqueIDcount, _
                                    currPage, resourceWriteLen)
                                offs = offs + resourceWriteLen - fLen
                            End If
                        Case 64
                            resourceUsed = False
                            pageSizeName = UCase$(modAFP.AFP_ebcdic2ascii_String(workStr))
                            For ii3 = 0 To usedFontsCount - 1
                                If usedFonts(ii3) = modAFP.AFP_ebcdic2ascii_String(workStr) Then
                                    resourceUsed = True
                                    Exit For
                                End If
                            Next ii3
                            If Not resourceUsed Then
                                discardResource = True
                            End If
                            discardResource = False
                    End Select
                    ' The start field is written unless the resource is being discarded or the
                    ' page writer has already written this type-252 resource.
                    If Not discardResource And Not (tmp_fType = 252 And resourceUsed) Then
                        FileNum_Binary_PutBytes(newFnum, -1, lngByte)
                        newOffs = newOffs + fLen
                    End If

                ElseIf fType = 13871566 Then '&HD3A9CE
                    ' The resource's end field is copied unless the resource is being dropped. The
                    ' flag is then cleared so the next resource starts kept.
                    If Not discardResource Then
                        ReDim lngByte(fLen - 1)
                        FileNum_Binary_GetBytes(fNumOrig, offs, -1, lngByte)
                        FileNum_Binary_PutBytes(newFnum, -1, lngByte)
                        newOffs = newOffs + fLen
                    End If
                    discardResource = False
                Else
                    If Not discardResource Then
                        ReDim lngByte(fLen - 1)
                        FileNum_Binary_GetBytes(fNumOrig, offs, -1, lngByte)
                        FileNum_Binary_PutBytes(newFnum, -1, lngByte)
                        newOffs = newOffs + fLen
                    End If
                End If

            Else
                ' Without filtering, every field is copied unchanged.
                ReDim lngByte(fLen - 1)
                FileNum_Binary_GetBytes(fNumOrig, offs, -1, lngByte)
                FileNum_Binary_PutBytes(newFnum, -1, lngByte)
                newOffs = newOffs + fLen
            End If
            '==========
            offset_idd = offs
            offs = offs + fLen
            '==========
        End While
        '================================================================
        ''write BRG record
        If firstPageFieldOffset = -1 Then
            thisBRG = modAFP.AFP_BuildBRGstring("CONDENSR")
            FileNum_Binary_PutString(newFnum, -1, thisBRG)
        End If
        '================================================================
        ''write our shared images
        For ii3 = 0 To uniqueIDcount - 1
            ' Each shared image is named "S1" followed by its position in uniqueIDarray as six
            ' decimal digits, so position 7 gives "S1000007". The page writers build the same name
            ' from ArrayLsorted_FindItem, so the references match. uniqueIDarray(ii3) indexes
            ' imgOffsetArray to find that image.
            If uniqueIDarray(ii3) <> -1 Then
                ioc_ID = testAFPcondenser_GetObjectAsPSEGstring(afpFileName, _
                                          imgOffsetArray(uniqueIDarray(ii3)), _
                                          "S1" & Format$(ii3, "000000"))
                FileNum_Binary_PutString(newFnum, -1, ioc_ID)
            End If
        Next ii3
        '================================================================
        ''write ERG record
        If firstPageFieldOffset = -1 Then
            thisBRG = modAFP.AFP_BuildERGstring("CONDENSR")
            FileNum_Binary_PutString(newFnum, -1, thisBRG)
        End If
        '================================================================

        ''scan original AFP for remaining fields until we reach 1st page
        ''write remaining fields with NO modifications
        While offs <= lenOrig - 6 And _
                offs < firstPageOffset

            ' Resumes where the filtered loop stopped and copies the fields unchanged up to the
            ' first page.
            modAFP.AFPfile_ReadField(afpFileName, offs, fType, fLen, fNumOrig)
            If fLen < 1 Then Exit While
            ReDim lngByte(fLen - 1)
            FileNum_Binary_GetBytes(fNumOrig, offs, -1, lngByte)
            FileNum_Binary_PutBytes(newFnum, -1, lngByte)
            offs = offs + fLen
            newOffs = newOffs + fLen
        End While
        '================================================================
        ''write each page worth of data for the majority of the doc
        pageWriteLen = 0
        ' Starts at rCount so that the resource offsets merged earlier are not written a second
        ' time as pages.
        For ii3 = rCount To pageCount - 1
            test2AFPcondenser_WriteAFP_Pages_WritePage _
                    (afpFileName, fNumOrig, lenOrig, _
                    pageOffsets, pageCount, _
                    ii3, _
                    newFnum, imgOffsetArray, imgOffsetCount, imgIDarray, _
                    uniqueIDarray, uniqueIDcount, _
                    currPage, pageWriteLen)
        Next ii3
        '================================================================
        FileNum_Close(fNumOrig)
        '==========
        FileNum_Close(newFnum)

        Return True

    End Function


    ''' <summary>
    ''' Appends the rewritten pages to the new file. For each page, the MPS names already present
    ''' are combined with the shared images the page uses, without duplicates. The page's fields are
    ''' then copied, with the MPS written in place of, or ahead of, a chosen field. Each shared
    ''' image object is replaced by a single IPS. imgBaseIndex walks imgIDarray and imgOffsetArray
    ''' page by page, so both arrays must list images in page order.
    ''' </summary>
    Public Function testAFPcondenser_WriteAFP_Pages _
                        (ByVal afpFileName As String, _
                         ByVal newAFPfileName As String, _
                         ByRef imgOffsetArray() As Long, _
                         ByVal imgOffsetCount As Integer, _
                         ByRef imgIDarray() As Integer, _
                         ByRef uniqueIDarray() As Integer, _
                         ByVal uniqueIDcount As Integer) _
           As Boolean


        Dim fNumOrig As Long
        Dim lenOrig As Long

        Dim newfNum As Long

        Dim lngByte() As Byte

        Dim ii2ptoc As Integer, ii2 As Integer, jj2 As Integer, loc As Integer
        Dim chkFieldLoc As Long
        Dim imgBaseIndex As Integer
        Dim newOffsValue As Long
        Dim bSuccess As Boolean

        Dim pageOffsetCount As Integer
        Dim pageOffsetArray() As Long

        Dim pageImgOffsetArray() As Long
        Dim pageImgOffsetCount As Integer
        Dim pageImgCount As Integer

        Dim pageMPSarray() As String

        ''variables to hold primary pass Fld Types & Len
        Dim fType As Integer
        Dim fLen As Integer
        Dim mpsFieldType As Integer
        Dim strData As String
        Dim ipsStr As String
        Dim bIsIPS As Boolean
        Dim pgdFieldLoc As Long

        Dim imgXpos As Integer, imgYpos As Integer
        Dim imgFieldIndex As Integer

        Dim newImageCount As Integer

        Dim lgIPSopen As Long

        Dim isMPSfield As Boolean

        ''progress bar threshold
        Dim lngProgThreshA As Integer = 0

        '================================================================
        On Error GoTo ERRORHANDLER
        FileNum_OpenBINARY(afpFileName, fNumOrig)
        lenOrig = FileNum_GetFileSize(fNumOrig)
        '==========
        FileNum_OpenBINARY(newAFPfileName, newfNum)

        ' Writing starts at the end of the file, so the header must already have been written
        ' there.
        newOffsValue = FileNum_GetFileSize(newfNum) + 1
        FileNum_SetCurrentOffset(newfNum, newOffsValue)
        On Error GoTo 0

        '================================================================
        ''generate an array of page offsets
        imgBaseIndex = 0
        ReDim pageOffsetArray(0)
        modAFP.AFPfile_GetPageOffsetArray(afpFileName, pageOffsetArray, pageOffsetCount, _
                 -1, 1, fNumOrig)

        ReDim pageImgOffsetArray(0)
        ReDim pageMPSarray(0)

        For ii2ptoc = 0 To pageOffsetCount - 1
            ' Calls DoEvents every 500 pages so the UI stays responsive.
            If ii2ptoc Mod 500 = 0 Then
                Application.DoEvents()
            End If
            'get array of image objects in this page
            AFPcondenser_GetMPSimageArray_FromPage(afpFileName, _
                                        pageOffsetArray(ii2ptoc), _
                                        pageMPSarray, _
                                        pageImgCount, _
                                        fNumOrig)
            'get array of image object offsets in this page
            testAFPcondenser_GetObjectOffsets_FromPage(afpFileName, _
                                        pageOffsetArray(ii2ptoc), _
                                        pageImgOffsetArray, _
                                        pageImgOffsetCount, _
                                        fNumOrig)

            newImageCount = 0
            imgFieldIndex = 0

            'get each image id and signify the id replacement in the MPS array
            ReDim Preserve pageMPSarray(pageImgCount + pageImgOffsetCount)
            ' Unshared images and repeated shared names add to newImageCount, which keeps the new
            ' names packed. With one existing name and images marked -1, shared, shared (the same
            ' ID), the first is skipped and the second fills slot 1. The third finds its name
            ' already in slot 1, so two names remain.
            For ii2 = 0 To pageImgOffsetCount - 1
                If imgIDarray(imgBaseIndex + ii2) = -1 Then
                    newImageCount = newImageCount + 1
                Else
                    loc = ArrayLsorted_FindItem(uniqueIDarray, uniqueIDcount, _
                                               imgIDarray(imgBaseIndex + ii2))
                    If loc <> -1 Then
                        'unless this unique ID # has already been added
                        For jj2 = 0 To (pageImgCount + ii2 - newImageCount) - 1
                            If pageMPSarray(jj2) = "S1" & Format$(loc, "000000") Then
                                loc = -1
                                Exit For
                            End If
                        Next jj2
                        If loc <> -1 Then
                            pageMPSarray(pageImgCount + ii2 - newImageCount) = "S1" & Format$(loc, "000000")
                        Else
                            newImageCount = newImageCount + 1
                        End If
                    End If
                End If
            Next ii2

            If pageImgCount > 0 Then
                mpsFieldType = 13873503 '&HD3B15F = MPS
            Else
                mpsFieldType = 13871561 '&HD3A9C9
            End If

            ' The array is trimmed to the final count, or reset to one slot when the page needs no
            ' MPS.
            If pageImgCount + pageImgOffsetCount - newImageCount > 0 Then
                ReDim Preserve pageMPSarray(pageImgCount + pageImgOffsetCount - newImageCount)
            Else
                ReDim pageMPSarray(0)
            End If

            ''find the field that the MPS goes in place of / ahead of
            If pageImgCount > 0 Then
                mpsFieldType = 13873503 '&HD3B15F = MPS
            Else
                mpsFieldType = 13871561 '&HD3A9C9
                If ii2ptoc < pageOffsetCount - 1 Then
                    lgIPSopen = pageOffsetArray(ii2ptoc + 1)
                Else
                    lgIPSopen = lenOrig
                End If
                pgdFieldLoc = AFPcondenser_GetFieldOffset _
                                 (afpFileName, 13870767, lgIPSopen, _
                                  pageOffsetArray(ii2ptoc), fNumOrig) '&HD3A6AF
                If pgdFieldLoc > 0 Then
                    mpsFieldType = 13870767 '&HD3A6AF
                End If

            End If
            '================================================================
            chkFieldLoc = pageOffsetArray(ii2ptoc)
            bIsIPS = False
            isMPSfield = False

            While chkFieldLoc <= lenOrig - 6

                bSuccess = modAFP.AFPfile_ReadField(afpFileName, chkFieldLoc, _
                                              fType, fLen, fNumOrig)
                If fLen < 1 Then Exit While
                '==========
                If fType = mpsFieldType Then
                    If pageImgCount + pageImgOffsetCount - newImageCount > 0 Then
                        strData = modAFP.AFP_BuildMPSstring _
                                        (pageMPSarray, pageImgCount + pageImgOffsetCount - newImageCount)
                        FileNum_Binary_PutString(newfNum, -1, strData)
                    End If
                    If fType <> 13873503 Then '&HD3B15F = MPS
                        ReDim lngByte(fLen - 1)
                        FileNum_Binary_GetBytes(fNumOrig, chkFieldLoc, -1, lngByte)
                        FileNum_Binary_PutBytes(newfNum, -1, lngByte)
                    End If
                Else
                    ' At the page's &HD3A9AF field, imgBaseIndex moves past this page's image
                    ' objects so the next page indexes its own entries.
                    If fType = 13871535 Then '&HD3A9AF
                        imgBaseIndex = imgBaseIndex + pageImgOffsetCount
                    End If

                    'begin of an image or graphics object
                    If fType = 13871227 Or fType = 13871355 Or fType = 13871291 Then
                        If imgIDarray(imgBaseIndex + imgFieldIndex) <> -1 Then
                            bIsIPS = True
                            Dim matchIndex As Integer = -1
                            For ii2 = 0 To pageImgOffsetCount - 1
                                If pageImgOffsetArray(ii2) = chkFieldLoc Then
                                    matchIndex = ii2
                                    loc = ArrayLsorted_FindItem(uniqueIDarray, uniqueIDcount, _
                                                  imgIDarray(imgBaseIndex + ii2))
                                    testAFPcondenser_GetImagePositioningInfo(afpFileName, _
                                                       imgOffsetArray(imgBaseIndex + ii2), _
                                                       imgXpos, imgYpos, fNumOrig)
                                    ipsStr = modAFP.AFP_BuildIPSstring _
                                                                ("S1" & Format$(loc, "000000"), _
                                                                 imgXpos, imgYpos)
                                    FileNum_Binary_PutString(newfNum, -1, ipsStr)
                                    Exit For
                                End If
                            Next ii2
                        Else
                            bIsIPS = False
                        End If
                    End If
                    '==========
                    If Not bIsIPS Then
                        ReDim lngByte(fLen - 1)
                        FileNum_Binary_GetBytes(fNumOrig, chkFieldLoc, -1, lngByte)
                        FileNum_Binary_PutBytes(newfNum, -1, lngByte)
                    End If
                    '==========
                    'end of an image or graphics object
                    If fType = 13871483 Or fType = 13871611 Or fType = 13871547 Then
                        bIsIPS = False
                        imgFieldIndex = imgFieldIndex + 1
                    End If
                End If
                '==========
                If fType = 13871535 AndAlso ii2ptoc < pageOffsetCount - 1 Then '&HD3A9AF
                    Exit While
                End If
                '==========
                If fType = 13871528 Then Exit While '&HD3A9A8
                '==========
                chkFieldLoc = chkFieldLoc + fLen
                '================================================================
                lngProgThreshA = lngProgThreshA + 1
                ' Calls DoEvents about every thousand fields so the UI keeps responding on long
                ' pages.
                If lngProgThreshA > 1000 Then
                    Application.DoEvents()
                    lngProgThreshA = 0
                End If

            End While
            '================================================================
        Next ii2ptoc
        FileNum_Close(fNumOrig)
        '==========
        FileNum_Close(newfNum)

        Return True

' Reached only when opening a file or reading its size fails. Both file numbers are closed and
' False is returned.
ERRORHANDLER:
        FileNum_Close(fNumOrig)
        FileNum_Close(newfNum)
        Return False
    End Function

End Class
