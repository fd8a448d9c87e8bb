Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Imports System
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Friend Class clsConvert_AFP2PDF


    ''' <summary>
    ''' Binary search over the first strArrayItemCount entries of a sorted string array. It returns
    ''' the index of a match, or the index where strToFindPos would be inserted to keep the order.
    ''' An empty, unallocated or zero-count array returns 0. Paired with ArrayS_ShiftItemsRight, the
    ''' result gives the slot to open for a sorted insert. Example with {"A","C","E"} and count 3:
    ''' "D" probes index 1 then 2 and returns 2. "F" pushes minValue past maxValue and returns 3.
    ''' "A" matches at index 0.
    ''' </summary>
    Private Function ArraySsorted_FindItemPos(ByRef strArray() As String, strArrayItemCount As Integer, strToFindPos As String) As Integer

        Dim loopIndex As Integer = 0
        Dim LBoundValue As Integer
        Dim UBoundValue As Integer = -1
        Dim CompVar As Integer

        ' An unallocated array makes LBound/UBound raise an error. The error is skipped, so
        ' UBoundValue keeps -1 and the next test returns 0.
        On Error Resume Next
        LBoundValue = LBound(strArray)
        UBoundValue = UBound(strArray)
        On Error GoTo 0

        If UBoundValue < LBoundValue Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        End If

        If strArrayItemCount < 1 Then
            ArraySsorted_FindItemPos = 0
            Exit Function
        End If

        Dim minValue As Integer = LBoundValue
        ' maxValue is the last used slot, not UBound, so spare capacity at the end of the array is
        ' never probed.
        Dim maxValue As Integer = (strArrayItemCount - 1 + LBoundValue)
        Do

            ' Fix truncates the midpoint, so when two candidates are left the lower one is probed
            ' first.
            loopIndex = Fix((maxValue + minValue) / 2)
            CompVar = StrComp(strToFindPos, strArray(loopIndex))

            ' StrComp gives 1 when the search string sorts after the probed entry, so the lower
            ' bound moves past that entry. Once minValue passes maxValue, minValue is the
            ' insertion index.
            If CompVar = 1 Then
                minValue = loopIndex + 1
                If minValue > maxValue Then
                    loopIndex = minValue
                    Exit Do
                End If
            ElseIf CompVar = -1 Then
                ' maxValue stays on the probed entry rather than one below it, because that entry
                ' is still a valid insertion point. The loop ends when the range narrows to that
                ' single index.
                maxValue = loopIndex
                If maxValue = minValue Then
                    Exit Do
                End If
            ElseIf CompVar = 0 Then
                Exit Do
            End If

        Loop

        ArraySsorted_FindItemPos = loopIndex

    End Function

    ''' <summary>
    ''' Grows the array by one element and moves each item from firstItemToShift to the old end one
    ''' place right. It leaves an empty string at firstItemToShift for the caller to fill. Example:
    ''' {"A","C","E"} shifted at 2 becomes {"A","C","","E"}. An unallocated array is instead made a
    ''' one-element array, and firstItemToShift is ignored.
    ''' </summary>
    Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, firstItemToShift As Integer)

        Dim loopIndex As Integer
        Dim LBoundValue As Integer = 0
        Dim UBoundValue As Integer = -1

        On Error Resume Next
        LBoundValue = LBound(strArray)
        UBoundValue = UBound(strArray)
        On Error GoTo 0

        If UBoundValue < LBoundValue Then
            ReDim strArray(0)
            Exit Sub
        End If

        ReDim Preserve strArray(UBoundValue + 1)
        ' Copying runs from the top down so each item is moved before its old slot is overwritten.
        For loopIndex = UBoundValue To firstItemToShift Step -1
            strArray(loopIndex + 1) = strArray(loopIndex)
        Next

        'clear the 'new blank' space
        strArray(firstItemToShift) = ""

    End Sub


    ''' <summary>
    ''' Appends the first addArrayItemCount bytes of addArray after the first mainArrayItemCount
    ''' bytes of mainArray, resizing mainArray to exactly the combined count. Example: 4 existing
    ''' bytes and 3 added bytes give indices 0 to 6, with the new bytes at 4 to 6.
    ''' mainArrayItemCount is not updated here, so the caller must add addArrayItemCount to it.
    ''' </summary>
    Private Sub ArrayB_AppendArrayB(ByRef mainArray() As Byte, ByRef mainArrayItemCount As Integer, _
                                    ByRef addArray() As Byte, addArrayItemCount As Integer)

        Dim newBytesCount As Integer = (mainArrayItemCount + addArrayItemCount)
        ReDim Preserve mainArray(newBytesCount - 1)

        Call System.Array.Copy(addArray, 0, mainArray, mainArrayItemCount, addArrayItemCount)

    End Sub

    ''' <summary>
    ''' Returns -1 when no difference is found, otherwise the index of a differing byte. In plain
    ''' mode each byte up to arrayItemCount-1 is tested in order, and the first difference wins. In
    ''' image mode only a probe pattern is tested, so -1 there does not prove the arrays are equal.
    ''' </summary>
    Private Function ArrayB_Compare(ByRef arrayB1() As Byte, ByRef arrayB2() As Byte, _
                                    arrayItemCount As Integer, imgCompare As Boolean) As Integer

        Dim compareResult As Integer = -1
        Dim loopIndex As Integer
        Dim diffIndex As Integer
        Dim queryIndex As Integer

        If imgCompare = False Then

            'simple byte compare
            For loopIndex = 0 To arrayItemCount - 1
                If arrayB1(loopIndex) <> arrayB2(loopIndex) Then
                    compareResult = loopIndex
                    Exit For
                End If
            Next loopIndex

        Else

            'do some imaage line/row byte checking

            '--start at edges and work your way in
            '----check first, last, half way point of arrayB1 and arrayB2, then
            '----check 2nd byte (+/-) from half way point
            '----check 3rd byte (+/-) from half way point
            '----etc.
            '----as soon as a difference is found, return the byte index

            'check the first byte, then check the last byte
            If arrayB1(0) <> arrayB2(0) Then
                compareResult = 0
            End If
            ' When both the first and the last bytes differ, this later test overwrites the
            ' result, so the last index is the one reported.
            If arrayB1(arrayItemCount - 1) <> arrayB2(arrayItemCount - 1) Then
                compareResult = arrayItemCount - 1
            End If

            'no difference found yet? check the middle byte, then the surrounding bytes
            If compareResult = -1 Then
                ' The half is computed as a Double and rounded when assigned to the Integer. For
                ' example, 10 gives 5 and 7 gives 4.
                diffIndex = arrayItemCount / 2
                If arrayB1(diffIndex) <> arrayB2(diffIndex) Then
                    compareResult = diffIndex
                End If
                If compareResult = -1 Then
                    ' Probes pairs moving outward from the middle. With 10 bytes the middle is 5
                    ' and the pairs are (5,5), (4,6), (3,7) and (2,8). Together with indices 0 and
                    ' 9, these are the bytes tested.
                    For loopIndex = 0 To diffIndex - 2
                        queryIndex = diffIndex - loopIndex
                        If arrayB1(queryIndex) <> arrayB2(queryIndex) Then
                            compareResult = queryIndex
                            Exit For
                        End If
                        queryIndex = diffIndex + loopIndex
                        If arrayB1(queryIndex) <> arrayB2(queryIndex) Then
                            compareResult = queryIndex
                            Exit For
                        End If
                    Next loopIndex
                End If
            End If


        End If

        ArrayB_Compare = compareResult

    End Function

    ''' <summary>
    ''' Returns True when bytes 0 through numBytesToCompare-1 match in both arrays, and False at the
    ''' first mismatch. A count of zero or less returns True without reading either array.
    ''' </summary>
    Private Function ArrayB_CompareRange(ByRef inpArray1() As Byte, ByRef inpArray2() As Byte, startIndex As Integer, numBytesToCompare As Integer) As Boolean

        Dim returnValue As Boolean = True
        Dim loopIndex As Integer

        For loopIndex = 0 To numBytesToCompare - 1
            If inpArray1(loopIndex) <> inpArray2(loopIndex) Then
                returnValue = False
                Exit For
            End If
        Next loopIndex

        ArrayB_CompareRange = returnValue

    End Function


    ''' <summary>
    ''' Copies outNumItems bytes from inpArray, starting at inpStartPos, into outArray starting at
    ''' outStartPos. It first resizes outArray with Preserve so its upper bound is exactly
    ''' outStartPos+outNumItems-1, which drops any bytes beyond that bound. Example: outStartPos 10
    ''' and 5 items give an upper bound of 14. Returns False only when the resize did not reach that
    ''' bound. Returns True for zero items without touching outArray.
    ''' </summary>
    Private Function ArrayB_GetArrayB(ByRef inpArray() As Byte, inpStartPos As Integer, outNumItems As Integer, ByRef outArray() As Byte, outStartPos As Integer) As Boolean

        If outNumItems = 0 Then
            ArrayB_GetArrayB = True
            Exit Function
        End If

        ' A failed resize is swallowed here and caught instead by the bound check that follows.
        On Error Resume Next
        ReDim Preserve outArray(outStartPos + outNumItems - 1)
        On Error GoTo 0

        Dim newUBound As Integer = UBound(outArray)
        If newUBound <> (outStartPos + outNumItems - 1) Then
            ArrayB_GetArrayB = False
            Exit Function
        End If

        System.Array.Copy(inpArray, inpStartPos, outArray, outStartPos, outNumItems)
        ArrayB_GetArrayB = True

    End Function


    ''' <summary>
    ''' Walks the structured fields that follow afpFieldOffset, keeping the descriptor, origin and
    ''' cell position in locals, and writes raster data fields to the PDF as image resources. It
    ''' stops after the field type that ends the loop, and biiBytesRead includes that ending field.
    ''' A cell whose data is smaller than its area is written as a coloured tile pattern. A cell
    ''' whose data covers its area and exceeds AFP2PDF_MaxImageComparisonSize pixels is streamed as
    ''' one 1-bit raster. Other cells produce no output here.
    ''' </summary>
    Private Sub AFP2PDF_DoPGD_GetPageImages_BII(ByVal afpFieldOffset As Long, ByRef biiBytesRead As Long, addXpos As Integer, addYpos As Integer)

        Dim tmpImgName As String
        Dim tmpIID_byteData() As Byte

        Dim tmpIID_length As Integer
        Dim tmpIID_type As Integer

        Dim imgAddFileOffset As Long
        Dim imgBegunWrite As Boolean

        Dim imgBii_pxWidth_max As Integer
        Dim imgBii_pxHeight_max As Integer

        biiBytesRead = 0I

        Dim imgColor_OLE As Integer = ColorTranslator.ToOle(Color.Black)
        Dim imgColor_R As Integer
        Dim imgColor_G As Integer
        Dim imgColor_B As Integer
        Dim imgColor_B24 As Integer

        Dim imgData_DPIx As Integer
        Dim imgData_DPIy As Integer
        Dim imgData_pxWidth As Integer
        Dim imgData_pxHeight As Integer
        Dim imgData_bpp As Integer
        Dim imgData_ScaleX As Double
        Dim imgData_ScaleY As Double

        Dim imgBii_pxHeight As Integer
        Dim imgBii_pxWidth As Integer
        Dim imgBii_Xpos As Integer
        Dim imgBii_Ypos As Integer
        Dim imgBii_XorgAdd As Integer
        Dim imgBii_YorgAdd As Integer
        Dim imgBii_Align As Integer
        Dim imgBii_Order As Integer
        Dim imgBii_pxWidth_toEncode As Integer
        Dim imgBii_pxHeight_toEncode As Integer

        Dim imgCurrentDataByteCount As Integer
        Dim tmpImageEncodeData() As Byte

        Dim tmpBytesWrote As Integer

        imgBegunWrite = False

        imgAddFileOffset = afpFieldOffset
        ' Each pass reads one field header. tmpIID_length serves both as the field's size and as
        ' the step to the next field, so a zero length would re-read the same offset.
        Do Until imgAddFileOffset > AFP2PDF_CurrFileState.afpFileSize

            Call modAFP.AFPfile_ReadField(AFP2PDF_CurrFileState.afpFileName, imgAddFileOffset, _
                               tmpIID_type, tmpIID_length, AFP2PDF_CurrFileState.afpFileNumber)

            Select Case tmpIID_type

                ' This field type ends the loop. An image still being streamed is closed first,
                ' using the running count of bytes written to it.
                Case &HD3A97B
                    'we use this because the page may have multiple...
                    If tmpBytesWrote > 0 Then
                        Call modPDF.PDFwrite_AddRes_EndImageData("", tmpBytesWrote, AFP2PDF_CurrFileState.pdfFileNumber)
                    End If
                    ' The offset is advanced here because Exit Do skips the step at the bottom of
                    ' the loop, and biiBytesRead must include this field.
                    imgAddFileOffset = imgAddFileOffset + tmpIID_length
                    Exit Do

                ' The field parsed by AFP_GetIIDinfo_Bytes supplies the maximum pixel size and the
                ' image resolution. It also supplies the value that AFP_ColorCode2ColorRGB turns
                ' into the R, G and B drawing colour.
                Case &HD3A67B
                    ReDim tmpIID_byteData(tmpIID_length - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, imgAddFileOffset, -1, tmpIID_byteData)
                    Call modAFP.AFP_GetIIDinfo_Bytes(tmpIID_byteData, imgBii_pxWidth_max, imgBii_pxHeight_max, imgData_DPIx, imgData_DPIy, _
                                                     0I, 0I, _
                                imgData_bpp)
                    imgColor_B24 = modAFP.AFP_ColorCode2ColorRGB(imgData_bpp, imgColor_R, imgColor_G, imgColor_B)
                    ' Scale is page units per image pixel. For example, a 1440-unit page and a 240
                    ' DPI image give 6, so 100 pixels span 600 page units.
                    imgData_ScaleX = (AFP2PDF_CurrPageState.pgdDPIx / imgData_DPIx)
                    imgData_ScaleY = (AFP2PDF_CurrPageState.pgdDPIy / imgData_DPIy)

                Case &HD3A77B
                    'get the coordinates of the image
                    ReDim tmpIID_byteData(tmpIID_length - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, imgAddFileOffset, -1, tmpIID_byteData)
                    ' The origin offsets from this field are added to every later cell position,
                    ' and the alignment is passed on to AFP2PDF_DoPGD_AddPageImage.
                    Call modAFP.AFP_GetIOCinfo_Bytes(tmpIID_byteData, imgBii_XorgAdd, imgBii_YorgAdd, imgBii_Align, imgBii_Order)

                Case &HD3AC7B
                    'get the coordinates of the image
                    ReDim tmpIID_byteData(tmpIID_length - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, imgAddFileOffset, -1, tmpIID_byteData)
                    ' A new cell starts here. Any image still being streamed is closed, and the
                    ' counters are reset so the next data field opens a fresh image.
                    Call modAFP.AFP_GetICPinfo_Bytes(tmpIID_byteData, tmpIID_length, imgBii_Xpos, imgBii_Ypos, imgData_pxWidth, imgData_pxHeight, imgBii_pxWidth, imgBii_pxHeight)
                    If tmpBytesWrote > 0 Then
                        Call modPDF.PDFwrite_AddRes_EndImageData("", tmpBytesWrote, AFP2PDF_CurrFileState.pdfFileNumber)
                    End If
                    tmpBytesWrote = 0
                    imgBegunWrite = False

                Case &HD3EE7B
                    ' A size of 0 or 65535 is treated as unspecified. The data size then falls
                    ' back to the descriptor's maximum, and the cell area falls back to the data
                    ' size.
                    If imgData_pxWidth = 65535 Or imgData_pxWidth = 0 Then
                        imgData_pxWidth = imgBii_pxWidth_max
                    End If
                    If imgData_pxHeight = 65535 Or imgData_pxHeight = 0 Then
                        imgData_pxHeight = imgBii_pxHeight_max
                    End If
                    If imgBii_pxWidth = 65535 Or imgBii_pxWidth = 0 Then
                        imgBii_pxWidth = imgData_pxWidth
                    End If
                    If imgBii_pxHeight = 65535 Or imgBii_pxHeight = 0 Then
                        imgBii_pxHeight = imgData_pxHeight
                    End If
                    ' The first 9 bytes of the field are skipped, and the rest is read into
                    ' tmpImageEncodeData as the raster payload.
                    imgCurrentDataByteCount = tmpIID_length - 9
                    ReDim tmpImageEncodeData(imgCurrentDataByteCount - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, imgAddFileOffset + 9, -1, tmpImageEncodeData)

                    ' Data smaller than the cell area in either direction is registered with the
                    ' data size as the image size and the cell area as the fill size. It is then
                    ' written as a coloured 1-bit tile pattern.
                    If imgData_pxWidth < imgBii_pxWidth Or imgData_pxHeight < imgBii_pxHeight Then

                        tmpImgName = AFP2PDF_DoPGD_AddPageImage(1, _
                                CInt(imgData_pxWidth * imgData_ScaleX), _
                                CInt(imgData_pxHeight * imgData_ScaleY), _
                                CInt((imgBii_Xpos + imgBii_XorgAdd) * imgData_ScaleX + addXpos), _
                                CInt((imgBii_Ypos + imgBii_YorgAdd) * imgData_ScaleY + addYpos), _
                                imgColor_R, _
                                imgColor_G, _
                                imgColor_B, _
                                CInt(imgBii_pxWidth * imgData_ScaleX), _
                                CInt(imgBii_pxHeight * imgData_ScaleY), _
                                tmpImageEncodeData, _
                                imgCurrentDataByteCount, _
                                "", _
                                True, _
                                imgBii_Align)
                        If tmpImgName <> "" Then
                            ' Point sizes follow px*72/pgdDPI*scale. For example, 100 pixels on a
                            ' 1440 DPI page with scale 6 give 30 points. Y is taken from
                            ' pdfPageHeight because PDF measures upward from the bottom of the
                            ' page.
                            Call modPDF.PDFwrite_AddRes_ColoredTilePatternBytes_1bit("", tmpImgName, imgColor_R, imgColor_G, imgColor_B, tmpImageEncodeData, imgCurrentDataByteCount, _
                                     imgData_pxWidth, imgData_pxHeight, _
                                     (imgData_pxWidth * 72) / AFP2PDF_CurrPageState.pgdDPIx * imgData_ScaleX, (imgData_pxHeight * 72) / AFP2PDF_CurrPageState.pgdDPIy * imgData_ScaleY, _
                                     (imgData_pxWidth * 72) / AFP2PDF_CurrPageState.pgdDPIx * imgData_ScaleX, (imgData_pxHeight * 72) / AFP2PDF_CurrPageState.pgdDPIy * imgData_ScaleY, _
                                     ((imgBii_Xpos + imgBii_XorgAdd) * 72) / AFP2PDF_CurrPageState.pgdDPIx * imgData_ScaleX, AFP2PDF_CurrPageState.pdfPageHeight - ((imgBii_Ypos + imgBii_YorgAdd) * 72) / AFP2PDF_CurrPageState.pgdDPIy * imgData_ScaleY, AFP2PDF_CurrFileState.pdfFileNumber)

                        End If
                    End If

                    ' Data at least as large as the area in both directions is streamed as a
                    ' raster, but only when its pixel count is above
                    ' AFP2PDF_MaxImageComparisonSize.
                    If imgData_pxWidth >= imgBii_pxWidth And imgData_pxHeight >= imgBii_pxHeight Then

                        If (imgData_pxWidth * imgData_pxHeight) > AFP2PDF_MaxImageComparisonSize Then

                            ' The image resource is opened only for the first data field of a
                            ' cell. Later fields of the same cell append to it until the cell or
                            ' the loop ends.
                            If Not imgBegunWrite Then
                                imgBii_pxWidth_toEncode = imgData_pxWidth : imgBii_pxHeight_toEncode = imgData_pxHeight
                                tmpImgName = AFP2PDF_DoPGD_AddPageImage(1, _
                                        CInt(imgData_pxWidth * imgData_ScaleX), _
                                        CInt(imgData_pxHeight * imgData_ScaleY), _
                                        CInt((imgBii_Xpos + imgBii_XorgAdd) * imgData_ScaleX + addXpos), _
                                        CInt((imgBii_Ypos + imgBii_YorgAdd) * imgData_ScaleY + addYpos), _
                                        imgColor_R, _
                                        imgColor_G, _
                                        imgColor_B, _
                                        0I, _
                                        0I, _
                                        tmpImageEncodeData, _
                                        imgCurrentDataByteCount, _
                                        "", _
                                        True, _
                                        imgBii_Align)
                                ' An empty name from AFP2PDF_DoPGD_AddPageImage leaves
                                ' imgBegunWrite False. This cell's data is then skipped rather
                                ' than written to an image that was never opened.
                                If tmpImgName <> "" Then
                                    Call modPDF.PDFwrite_AddRes_BeginImageData_Raster1bit("", imgData_pxWidth, imgData_pxHeight, tmpImgName, AFP2PDF_CurrFileState.pdfFileNumber)
                                    imgBegunWrite = True
                                End If
                            End If

                            If imgCurrentDataByteCount > 0 And imgBegunWrite Then
                                ' The routine may replace the buffer with one of a different size,
                                ' so the byte count is re-read from its Length before writing.
                                Call modDC.ArrayB_AdjustImageBitsToByteBoundary(tmpImageEncodeData, imgData_pxWidth, (imgData_pxWidth * imgData_pxHeight))
                                imgCurrentDataByteCount = tmpImageEncodeData.Length
                                Call modPDF.PDFwrite_WriteBytes("", tmpImageEncodeData, AFP2PDF_CurrFileState.pdfFileNumber)
                                ' tmpBytesWrote accumulates over all data fields of the cell and
                                ' is passed to PDFwrite_AddRes_EndImageData when the image is
                                ' closed.
                                tmpBytesWrote = tmpBytesWrote + imgCurrentDataByteCount
                                imgCurrentDataByteCount = 0
                            End If


                        End If


                    End If


            End Select
            imgAddFileOffset = imgAddFileOffset + tmpIID_length

        Loop

        ' Counts the bytes from the first field up to and including the ending field, or up to
        ' where the loop passed the file size.
        biiBytesRead = imgAddFileOffset - afpFieldOffset

    End Sub

    ''' <summary>
    ''' Handles an include field by reading a name and an x/y offset from it. When the name is not
    ''' in afpPSegNames with a usable resolution, it looks the resource up in the AFP file and
    ''' recursively collects that resource's images. A name already listed with nonzero resolutions
    ''' produces nothing here.
    ''' </summary>
    Private Sub AFP2PDF_DoPGD_GetPageImages_IPS(ByVal afpFieldOffset As Long, afpFieldLength As Integer, _
                                                ByRef afpPSegNames() As String, afpPSegNamesMAX As Integer, _
                                                ByRef psegImgInfoArray() As AFP2PDF_ImageInfo)

        Dim inpFieldBytes() As Byte
        Dim tmpUsePageSegPos As Integer
        Dim inpFilePatternName As String = ""   'not actually a pattern name, just an alternative name
        Dim inpFileXoffset As Integer
        Dim inpFileYoffset As Integer

        ReDim inpFieldBytes(afpFieldLength - 1)
        Call modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, afpFieldOffset, -1, inpFieldBytes)
        Call modAFP.AFP_GetIPSinfo_Bytes(inpFieldBytes, inpFilePatternName, inpFileXoffset, inpFileYoffset)

        Dim tmpPat_fontID As String
        Dim tmpScaleX As Double
        Dim tmpScaleY As Double
        Dim tmpNewObjNum As Long
        Dim tmpResType As Integer
        Dim foundRes As Boolean = False

        ' The raw name has its '@' and Chr(255) characters removed before EBCDIC-to-ASCII
        ' conversion and trimming, so it can match the ASCII names in afpPSegNames and in the
        ' resource lookup.
        inpFilePatternName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(Replace(inpFilePatternName, "@", ""), Chr(255), "")))
        ' afpPSegNamesMAX is an upper index, so one is added to pass a count. A result of -1 is
        ' handled as not found.
        tmpUsePageSegPos = ArrayS_FindItem(afpPSegNames, afpPSegNamesMAX + 1, inpFilePatternName)
        If tmpUsePageSegPos = -1 Then
        Else
            ' A listed name with either resolution at zero is treated as not found, so it goes
            ' through the resource lookup below.
            If psegImgInfoArray(tmpUsePageSegPos).imgDPIx <> 0 And psegImgInfoArray(tmpUsePageSegPos).imgDPIy <> 0 Then
            Else
                tmpUsePageSegPos = -1
            End If
        End If

        tmpPat_fontID = ""

        If tmpUsePageSegPos = -1 Then   'Not in use_on_page_objects collection, so must be an unparsed object

            ' Scale stays 1, so the include offsets reach the recursive call unchanged apart from
            ' rounding to Integer.
            tmpScaleX = 1
            tmpScaleY = 1

            foundRes = modAFP.AFPread_GetResourceInfo_ASCII(AFP2PDF_CurrFileState.afpFileName, inpFilePatternName, _
                    tmpPat_fontID, tmpNewObjNum, tmpResType, "")
            If foundRes Then

                ' Recursion: the resource's own fields are processed, with the include offsets
                ' passed as the last two arguments.
                Call AFP2PDF_DoPGD_GetPageImages(tmpNewObjNum, True, afpPSegNames, afpPSegNamesMAX, psegImgInfoArray, _
                                       CInt(inpFileXoffset * tmpScaleX), CInt(inpFileYoffset * tmpScaleY))

            End If

        End If

    End Sub

    ''' <summary>
    ''' Follows the same lookup as the include handler above, but parses the field with
    ''' AFP_GetIPOinfo_Bytes, which also yields a rotation value. Only the name and the offsets are
    ''' used below.
    ''' </summary>
    Private Sub AFP2PDF_DoPGD_GetPageImages_IPO(ByVal afpFieldOffset As Long, afpFieldLength As Integer, _
                                                ByRef afpPSegNames() As String, afpPSegNamesMAX As Integer, _
                                                ByRef psegImgInfoArray() As AFP2PDF_ImageInfo)

        Dim inpFieldBytes() As Byte
        Dim tmpUsePageSegPos As Integer
        Dim inpFilePatternName As String = ""   'not actually a pattern name, just an alternative name
        Dim inpFileXoffset As Integer
        Dim inpFileYoffset As Integer
        Dim inpFileRotOffset As Integer

        ReDim inpFieldBytes(afpFieldLength - 1)
        Call modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, afpFieldOffset, -1, inpFieldBytes)
        Call modAFP.AFP_GetIPOinfo_Bytes(inpFieldBytes, afpFieldLength, _
                                  inpFilePatternName, inpFileXoffset, inpFileYoffset, inpFileRotOffset)

        Dim tmpPat_fontID As String
        Dim tmpScaleX As Double
        Dim tmpScaleY As Double
        Dim tmpNewObjNum As Long
        Dim tmpResType As Integer
        Dim foundRes As Boolean = False

        ' Same name cleanup as above, so that names from both include kinds compare alike.
        inpFilePatternName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(Replace(inpFilePatternName, "@", ""), Chr(255), "")))
        tmpUsePageSegPos = ArrayS_FindItem(afpPSegNames, afpPSegNamesMAX + 1, inpFilePatternName)
        If tmpUsePageSegPos = -1 Then
        Else
            If psegImgInfoArray(tmpUsePageSegPos).imgDPIx <> 0 And psegImgInfoArray(tmpUsePageSegPos).imgDPIy <> 0 Then
            Else
                tmpUsePageSegPos = -1
            End If
        End If

        tmpPat_fontID = ""

        If tmpUsePageSegPos = -1 Then   'Not in use_on_page_objects collection, so must be an unparsed object

            tmpScaleX = 72 / AFP2PDF_CurrPageState.pgdDPIx
            tmpScaleY = 72 / AFP2PDF_CurrPageState.pgdDPIy

            foundRes = modAFP.AFPread_GetResourceInfo_ASCII(AFP2PDF_CurrFileState.afpFileName, inpFilePatternName, _
                    tmpPat_fontID, tmpNewObjNum, tmpResType, "")
            If foundRes Then

                ' The offsets are passed on exactly as read from the field.
                Call AFP2PDF_DoPGD_GetPageImages(tmpNewObjNum, True, afpPSegNames, afpPSegNamesMAX, psegImgInfoArray, _
                                       inpFileXoffset, inpFileYoffset)

            End If

        End If

    End Sub


    ''' <summary>
    ''' Walks fields from afpFieldOffset until the ending field type, like
    ''' AFP2PDF_DoPGD_GetPageImages_BII, but writes raster data as inline page-content images
    ''' instead of named resources. It only writes cells whose data covers the cell area and whose
    ''' pixel count is at most AFP2PDF_MaxImageComparisonSize. These are the covering cells the
    ''' resource version leaves out. biiBytesRead again includes the ending field.
    ''' </summary>
    Private Sub AFP2PDF_DoBII(ByVal afpFieldOffset As Long, afpFieldLength As Integer, ByRef biiBytesRead As Long, _
                              addXpos As Integer, addYpos As Integer)

        Dim tmpIID_byteData() As Byte

        Dim tmpIID_length As Integer
        Dim tmpIID_type As Integer

        Dim imgAddFileOffset As Long
        Dim imgBegunWrite As Boolean

        Dim imgBii_pxWidth_max As Integer
        Dim imgBii_pxHeight_max As Integer

        biiBytesRead = 0I

        Dim imgColor_OLE As Integer = ColorTranslator.ToOle(Color.Black)
        Dim imgColor_R As Integer
        Dim imgColor_G As Integer
        Dim imgColor_B As Integer
        Dim imgColor_B24 As Integer

        Dim imgData_DPIx As Integer
        Dim imgData_DPIy As Integer
        Dim imgData_pxWidth As Integer
        Dim imgData_pxHeight As Integer
        Dim imgData_bpp As Integer
        Dim imgData_ScaleX As Double
        Dim imgData_ScaleY As Double

        Dim imgBii_pxHeight As Integer
        Dim imgBii_pxWidth As Integer
        Dim imgBii_Xpos As Integer
        Dim imgBii_Ypos As Integer
        Dim imgBii_XorgAdd As Integer
        Dim imgBii_YorgAdd As Integer
        Dim imgBii_pxWidth_toEncode As Integer
        Dim imgBii_pxHeight_toEncode As Integer

        Dim imgCurrentDataByteCount As Integer
        Dim tmpImageEncodeData() As Byte

        Dim tmpBytesWrote As Integer

        imgBegunWrite = False

        imgAddFileOffset = afpFieldOffset
        Do Until imgAddFileOffset > AFP2PDF_CurrFileState.afpFileSize

            Call modAFP.AFPfile_ReadField(AFP2PDF_CurrFileState.afpFileName, imgAddFileOffset, _
                               tmpIID_type, tmpIID_length, AFP2PDF_CurrFileState.afpFileNumber)

            Select Case tmpIID_type

                Case &HD3A97B
                    'we use this because the page may have multiple...
                    If tmpBytesWrote > 0 Then
                        ' Closes an inline image that is still open. Unlike the resource version,
                        ' no byte count is passed.
                        Call modPDF.PDFwrite_AddPageObject_EndImageData("", AFP2PDF_CurrFileState.pdfFileNumber)
                    End If
                    ' Advanced before leaving because Exit Do skips the step at the bottom of the
                    ' loop.
                    imgAddFileOffset = imgAddFileOffset + tmpIID_length
                    Exit Do

                Case &HD3A67B
                    ReDim tmpIID_byteData(tmpIID_length - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, imgAddFileOffset, -1, tmpIID_byteData)
                    Call modAFP.AFP_GetIIDinfo_Bytes(tmpIID_byteData, imgBii_pxWidth_max, imgBii_pxHeight_max, imgData_DPIx, imgData_DPIy, _
                                                     0I, 0I, _
                                            imgData_bpp)
                    imgColor_B24 = modAFP.AFP_ColorCode2ColorRGB(imgData_bpp, imgColor_R, imgColor_G, imgColor_B)

                    imgData_ScaleX = (AFP2PDF_CurrPageState.pgdDPIx / imgData_DPIx)
                    imgData_ScaleY = (AFP2PDF_CurrPageState.pgdDPIy / imgData_DPIy)

                Case &HD3A77B
                    'get the coordinates of the image
                    ReDim tmpIID_byteData(tmpIID_length - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, imgAddFileOffset, -1, tmpIID_byteData)
                    ' Only the origin offsets are kept. Alignment and order go to literal
                    ' arguments and are discarded.
                    Call modAFP.AFP_GetIOCinfo_Bytes(tmpIID_byteData, imgBii_XorgAdd, imgBii_YorgAdd, 0I, 0I)

                Case &HD3AC7B
                    'get the coordinates of the image
                    ReDim tmpIID_byteData(tmpIID_length - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, imgAddFileOffset, -1, tmpIID_byteData)
                    Call modAFP.AFP_GetICPinfo_Bytes(tmpIID_byteData, tmpIID_length, imgBii_Xpos, imgBii_Ypos, imgData_pxWidth, imgData_pxHeight, imgBii_pxWidth, imgBii_pxHeight)
                    If tmpBytesWrote > 0 Then
                        ' A new cell closes any open inline image, so each cell's data forms its
                        ' own image.
                        Call modPDF.PDFwrite_AddPageObject_EndImageData("", AFP2PDF_CurrFileState.pdfFileNumber)
                    End If

                    tmpBytesWrote = 0
                    imgBegunWrite = False

                Case &HD3EE7B
                    ' Same fallback for an unspecified size (0 or 65535) as in the resource
                    ' version.
                    If imgData_pxWidth = 65535 Or imgData_pxWidth = 0 Then
                        imgData_pxWidth = imgBii_pxWidth_max
                    End If
                    If imgData_pxHeight = 65535 Or imgData_pxHeight = 0 Then
                        imgData_pxHeight = imgBii_pxHeight_max
                    End If
                    If imgBii_pxWidth = 65535 Or imgBii_pxWidth = 0 Then
                        imgBii_pxWidth = imgData_pxWidth
                    End If
                    If imgBii_pxHeight = 65535 Or imgBii_pxHeight = 0 Then
                        imgBii_pxHeight = imgData_pxHeight
                    End If
                    ' The 9-byte field header is skipped here too.
                    imgCurrentDataByteCount = tmpIID_length - 9
                    ReDim tmpImageEncodeData(imgCurrentDataByteCount - 1)
                    Call modFileAPI.FileNum_Binary_GetBytes(AFP2PDF_CurrFileState.afpFileNumber, imgAddFileOffset + 9, -1, tmpImageEncodeData)

                    ' Covering data at or below the pixel limit is written inline, and all other
                    ' cells are skipped by this method.
                    If imgData_pxWidth >= imgBii_pxWidth And imgData_pxHeight >= imgBii_pxHeight Then

                        If (imgData_pxWidth * imgData_pxHeight) <= AFP2PDF_MaxImageComparisonSize Then

                            If Not imgBegunWrite Then
                                imgBii_pxWidth_toEncode = imgData_pxWidth : imgBii_pxHeight_toEncode = imgData_pxHeight
                                ' The encoded width is rounded up to a multiple of 8 so each row
                                ' fills whole bytes. For example, 100 pixels becomes 104. The
                                ' placed size still uses the unpadded width.
                                If (imgBii_pxWidth_toEncode Mod 8) <> 0 Then
                                    imgBii_pxWidth_toEncode = imgBii_pxWidth_toEncode + 8I - (imgBii_pxWidth_toEncode Mod 8I)
                                End If
                                ' addXpos is converted to points with 72/pgdDPIx alone, while the
                                ' cell position is first multiplied by the image scale. For
                                ' example, addXpos 1440, Xpos 10 and scale 6 at 1440 DPI give 72 +
                                ' 3 = 75 points. Y is measured down from pdfPageHeight.
                                Call modPDF.PDFwrite_AddPageObject_BeginImageData_Raster1bit("", imgBii_pxWidth_toEncode, imgData_pxHeight, _
                                              (addXpos * 72) / AFP2PDF_CurrPageState.pgdDPIx + (imgBii_Xpos + imgBii_XorgAdd) * imgData_ScaleX * 72 / AFP2PDF_CurrPageState.pgdDPIx, _
                                              AFP2PDF_CurrPageState.pdfPageHeight - ((addYpos * 72) / AFP2PDF_CurrPageState.pgdDPIy + (imgBii_Ypos + imgBii_YorgAdd) * imgData_ScaleY * 72 / AFP2PDF_CurrPageState.pgdDPIy), _
                                              imgData_pxWidth * imgData_ScaleX * 72 / AFP2PDF_CurrPageState.pgdDPIx, imgData_pxHeight * imgData_ScaleY * 72 / AFP2PDF_CurrPageState.pgdDPIy, _
                                              imgColor_R, imgColor_G, imgColor_B, AFP2PDF_CurrFileState.pdfFileNumber)

                                imgBegunWrite = True

                            End If

                            If imgCurrentDataByteCount > 0 And imgBegunWrite Then
                                ' The buffer may come back a different size, so the count is
                                ' re-read from its Length before writing and adding to
                                ' tmpBytesWrote.
                                Call modDC.ArrayB_AdjustImageBitsToByteBoundary(tmpImageEncodeData, imgData_pxWidth, (imgData_pxWidth * imgData_pxHeight))
                                imgCurrentDataByteCount = tmpImageEncodeData.Length
                                Call modPDF.PDFwrite_WriteBytes("", tmpImageEncodeData, AFP2PDF_CurrFileState.pdfFileNumber)
                                tmpBytesWrote = tmpBytesWrote + imgCurrentDataByteCount
                                imgCurrentDataByteCount = 0
                            End If

                        End If


                    End If


            End Select
            imgAddFileOffset = imgAddFileOffset + tmpIID_length

        Loop

        biiBytesRead = imgAddFileOffset - afpFieldOffset

    End Sub


    ''' <summary>
    ''' Draws an object into a bitmap handle through clsConvert_AFP2DC and re-encodes it as JPEG in
    ''' memory. If AFP2PDF_DoPGD_AddPageImage returns a name, the JPEG is written as a resource
    ''' under that name. bbcBytesRead returns the byte count reported by the drawing call. The
    ''' handle is created by the draw call and destroyed before returning.
    ''' </summary>
    Private Sub AFP2PDF_DoPGD_GetPageImages_BBC(ByVal bimFieldOffset As Long, ByRef bbcBytesRead As Long, _
                                                addXpos As Integer, addYpos As Integer)

        Dim tmpImgName As String
        Dim tmpIID_byteData() As Byte
        Dim tmpIID_length As Integer

        Dim myClsConvertAFP2DC As clsConvert_AFP2DC
        Dim tmpImageEncoding As String
        Dim tmpPgdImage As Bitmap

        Dim tmpImgData_BytesRead As Integer
        Dim tmpImgData_HBitmap As Integer = 0
        Dim tmpImgData_DPIx As Integer
        Dim tmpImgData_DPIy As Integer
        Dim tmpImgData_pxHeight As Integer
        Dim tmpImgType As Integer
        Dim tmpImgData_pxWidth As Integer

        Dim tmpBMPloc As Integer = 0

        Dim tmpImgData_XPos As Integer
        Dim tmpImgData_YPos As Integer

        Dim memoryStream1 As MemoryStream
        Dim tmpImgLen As Integer


        myClsConvertAFP2DC = New clsConvert_AFP2DC
        ' The draw call fills the bitmap handle and returns the pixel size, resolution, position,
        ' image type and the number of AFP bytes it consumed.
        Call myClsConvertAFP2DC.AFP2DC_DrawBBC(AFP2PDF_CurrFileState.afpFileNumber, CInt(bimFieldOffset), AFP2PDF_CurrFileState.afpFileSize, _
                                          tmpImgData_HBitmap, tmpImgData_pxWidth, _
                                          tmpImgData_pxHeight, tmpImgData_DPIx, tmpImgData_DPIy, _
                                          tmpImgData_XPos, tmpImgData_YPos, _
                                          tmpImgType, tmpImgData_BytesRead, False)

        ' the drawn image is taken from the memory DC through a stream
        memoryStream1 = New MemoryStream()
        Call modDC.hDC_SaveToStream(tmpImgData_HBitmap, memoryStream1, Imaging.ImageFormat.Png)
        memoryStream1.Position = 0
        tmpPgdImage = New Bitmap(Image.FromStream(memoryStream1))
        ' The resolution reported by the draw call is set on the bitmap before JPEG encoding.
        Call tmpPgdImage.SetResolution(tmpImgData_DPIx, tmpImgData_DPIy)


        ' The PNG copy is re-encoded as JPEG in a second stream, because the resource written
        ' below is a JPEG stream.
        memoryStream1 = New MemoryStream()
        tmpPgdImage.Save(memoryStream1, Imaging.ImageFormat.Jpeg)
        memoryStream1.Position = 0
        tmpPgdImage.Dispose()
        ' The bitmap reloaded from the JPEG stream supplies the PixelFormat passed later. GDI+
        ' needs the source stream open while such an image lives, so the stream is closed only
        ' after this bitmap is disposed.
        tmpPgdImage = Bitmap.FromStream(memoryStream1)
        ReDim tmpIID_byteData(0)
        tmpImgLen = memoryStream1.Length
        ' The JPEG bytes are copied out for AFP2PDF_DoPGD_AddPageImage. The position is reset
        ' first so the copy starts at byte 0.
        ReDim tmpIID_byteData(tmpImgLen - 1)
        memoryStream1.Position = 0
        memoryStream1.Read(tmpIID_byteData, 0I, memoryStream1.Length)
        tmpIID_length = memoryStream1.Length

        tmpImgName = ""
        tmpImageEncoding = ""

        ' Non-empty JPEG data of at most AFP2PDF_MaxImageComparisonSize bytes is passed with its
        ' length, and larger data is passed with a length of 0. Here the limit applies to the
        ' encoded byte size, not to pixels.
        If tmpIID_length <= AFP2PDF_MaxImageComparisonSize And tmpIID_length > 0I Then
            ' Sizes are converted to page units. For example, 600 pixels at 300 DPI on a 1440-unit
            ' page become 2880.
            tmpImgName = AFP2PDF_DoPGD_AddPageImage(24I, _
                                                    CInt((tmpImgData_pxWidth * AFP2PDF_CurrPageState.pgdDPIx) / tmpImgData_DPIx), _
                                                    CInt((tmpImgData_pxHeight * AFP2PDF_CurrPageState.pgdDPIy) / tmpImgData_DPIy), _
                                    tmpImgData_XPos + addXpos, tmpImgData_YPos + addYpos, _
                                    0I, 0I, 0I, 0I, 0I, _
                                    tmpIID_byteData, tmpIID_length, tmpImageEncoding, False, _
                                    tmpImgType)
        Else
            tmpImgName = AFP2PDF_DoPGD_AddPageImage(24I, _
                        CInt((tmpImgData_pxWidth * AFP2PDF_CurrPageState.pgdDPIx) / tmpImgData_DPIx), _
                        CInt((tmpImgData_pxHeight * AFP2PDF_CurrPageState.pgdDPIy) / tmpImgData_DPIy), _
                        tmpImgData_XPos + addXpos, tmpImgData_YPos + addYpos, _
                        0I, 0I, 0I, 0I, 0I, _
                        tmpIID_byteData, 0I, "", False, _
                        tmpImgType)
            tmpImageEncoding = ""

        End If
        If tmpImgName <> "" Then
            ' memoryStream1 still holds the JPEG. Bits per component is fixed at 8, and the pixel
            ' format size of the reloaded bitmap is passed alongside it.
            Call modPDF.PDFwrite_AddRes_JpegStream("", memoryStream1, _
                tmpImgData_pxWidth, tmpImgData_pxHeight, _
                8, System.Drawing.Image.GetPixelFormatSize(tmpPgdImage.PixelFormat), _
                tmpImgName, AFP2PDF_CurrFileState.pdfFileNumber)
        End If


        tmpPgdImage.Dispose()
        memoryStream1.Close()
        memoryStream1.Dispose()

        ' The bitmap handle from the draw call is released through modDC, and the consumed byte
        ' count is handed back to the caller.
        Call modDC.hDC_Destroy(tmpImgData_HBitmap)
        bbcBytesRead = tmpImgData_BytesRead

    End Sub


End Class
