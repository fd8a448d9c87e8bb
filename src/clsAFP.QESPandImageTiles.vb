Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Friend Class clsAFP


    ''' <summary>
    ''' Table indexed by bit number, where entry n holds 2 to the power n. AFP_GetBITfromBYTEasBOOL
    ''' calls AFP_InitConstants immediately before it reads the table.
    ''' </summary>
    Private afpTable_2Powers() As Integer '2^0 to 2^31 as INTEGER

    ''' <summary>
    ''' Groups one resource's name (kept as EBCDIC, with an ASCII copy beside it), the file it was
    ''' found in, its byte offset in that file and a type code.
    ''' </summary>
    Private Structure AFPResource
        Dim resName As String  'as EBCDIC
        Dim resNameASCII As String
        Dim resFileName As String
        Dim resOffset As Long
        Dim resType As Integer
    End Structure


    ''' <summary>
    ''' Tests one bit of a byte by masking it with the power-of-two entry for theBitNumber, where
    ''' bit 0 is the least significant. For example, theNumber = 5 (binary 00000101) with bit 2
    ''' masks with 4, and 5 And 4 = 4, which gives True. Bit 1 masks with 2, and 5 And 2 = 0, which
    ''' gives False. The ByRef bit number is only read.
    ''' </summary>
    Private Function AFP_GetBITfromBYTEasBOOL(ByVal theNumber As Byte, ByRef theBitNumber As Integer) As Boolean
        'bitnumber = 0 to 7 for normal bits 0 to 7
        Dim tempInt As Integer

        ' Called on every test so that afpTable_2Powers has been set up before it is indexed.
        AFP_InitConstants()
        tempInt = theNumber And afpTable_2Powers(theBitNumber)
        ' Any nonzero masked value means the bit is set, so only zero maps to False.
        If tempInt = 0 Then
            AFP_GetBITfromBYTEasBOOL = False
        Else
            AFP_GetBITfromBYTEasBOOL = True
        End If

    End Function

    ''' <summary>
    ''' Walks the structured fields of one page from afpPageOffset until an AFP_EPG field or the end
    ''' of the file. It looks in the text of every PTX field for three markers: "BANNER PAGE",
    ''' "StreamWeaver" and "Postage Code". The markers may sit in different PTX fields of the same
    ''' page. The page counts as a banner only when all three were seen. Any other field type is
    ''' stepped over without being read.
    ''' </summary>
    Public Function QESP_IsBannerPage(ByVal afpFileNumber As Integer, ByVal afpPageOffset As Long) As Boolean
        Dim DataByte() As Byte
        Dim ptxLen As Integer
        Dim buffer As String = ""
        Dim locstr As String = ""
        Dim tempInt As Integer
        Dim fileSize As Long
        Dim idType As Integer
        Dim fPTXfound As Boolean = False
        Dim PTXcount As Integer = 0

        Dim fSWread As Boolean = False
        Dim fPCread As Boolean = False
        Dim qcount As Integer
        Dim textOffset As Integer
        Dim textLen As Integer
        Dim textFlags As Integer
        Dim isPageBanner As Boolean = False

        locstr = ""

        ' The file size bounds the loop, so a page that has no EPG field stops at the end of the
        ' file.
        fileSize = FileNum_GetFileSize(afpFileNumber)

        Do While afpPageOffset < fileSize
            ' Reports the type and length of the field at afpPageOffset. For a non-PTX field, the
            ' length reported here is what moves the offset on.
            AFPfile_ReadField("", afpPageOffset, idType, ptxLen, afpFileNumber)
            If idType = AFP_PTX Then
                ' Sizes the buffer to the field length reported above before the segmented read
                ' fills it.
                ReDim DataByte(0 To ptxLen - 1)
                AFPfile_ReadFieldData_Segmented("", afpPageOffset, DataByte, textOffset, textFlags, textLen, afpFileNumber)
                ' From here, the length reported by the segmented read replaces the header length.
                ' The step at the bottom of the loop therefore moves by textLen for PTX fields.
                ptxLen = textLen

                'determine if this page is a BANNER PAGE
                AFP_GetPTXinfo_Text_String(DataByte, textOffset, buffer, False)
                ' Each marker is searched first in the text as it was extracted, then again after
                ' EBCDIC-to-ASCII conversion, so it is found in either encoding.
                ' CompareMethod.Text makes the match case-insensitive.
                tempInt = InStr(1, buffer, "BANNER PAGE", CompareMethod.Text)
                If tempInt < 1 Then
                    buffer = AFP_ebcdic2ascii_String(buffer)
                    tempInt = InStr(1, buffer, "BANNER PAGE", CompareMethod.Text)
                End If
                ' InStr returns 1 or more on a match and 0 when there is none, so a positive value
                ' sets the flag.
                If tempInt > 0 Then
                    fPTXfound = True
                    PTXcount = PTXcount + 1
                End If

                'determine if this page has the Structured WSFDATA record
                AFP_GetPTXinfo_Text_String(DataByte, textOffset, buffer, False)
                ' The text is extracted again before this search because the previous check may
                ' have replaced buffer with its converted form.
                tempInt = InStr(1, buffer, "StreamWeaver", CompareMethod.Text)
                If tempInt < 1 Then
                    buffer = AFP_ebcdic2ascii_String(buffer)
                    tempInt = InStr(1, buffer, "StreamWeaver", CompareMethod.Text)
                End If
                If tempInt > 0 Then
                    fSWread = True
                End If

                'determine if this page has the Postage Code info
                AFP_GetPTXinfo_Text_String(DataByte, textOffset, buffer, False)
                ' The same extract-then-convert search as above is used for the third marker, so
                ' each of the three checks starts from the raw PTX text.
                tempInt = InStr(1, buffer, "Postage Code", CompareMethod.Text)
                If tempInt < 1 Then
                    buffer = AFP_ebcdic2ascii_String(buffer)
                    tempInt = InStr(1, buffer, "Postage Code", CompareMethod.Text)
                End If
                If tempInt > 0 Then
                    fPCread = True
                End If

            ElseIf idType = AFP_EPG Then
                ' Stops at the end of the page so that markers on the following page cannot count
                ' toward this one.
                Exit Do
            End If
            ' Moves to the next field. This is textLen for PTX fields and the header length for
            ' everything else.
            afpPageOffset = afpPageOffset + ptxLen
        Loop

        ' Each flag adds at most one, so qcount ranges from 0 to 3 and reaching 3 needs every
        ' marker. For example, a page with "BANNER PAGE" and "Postage Code" but no "StreamWeaver"
        ' scores 2 and returns False.
        qcount = 0
        If fPTXfound Then qcount = qcount + 1
        If fSWread Then qcount = qcount + 1
        If fPCread Then qcount = qcount + 1

        If qcount >= 3 Then
            isPageBanner = True
        End If

        QESP_IsBannerPage = isPageBanner
    End Function

    ''' <summary>
    ''' Scans one page from afpPageOffset until AFP_EPG or the end of the file. It looks in NOP
    ''' fields and in PTX text for "(QESP)" or "(QESN)". When found, it keeps the text from the
    ''' marker to the end of that field's string. locstr is overwritten on each match, so the last
    ''' matching field on the page wins. An empty string is returned when nothing matches.
    ''' </summary>
    Public Function QESP_GetQESPfromAFPpage(ByVal afpFileNumber As Integer, ByVal afpPageOffset As Long) As String
        Dim DataByte() As Byte
        Dim nopLen As Integer
        Dim buffer As String = ""
        Dim locstr As String = ""
        Dim tempInt As Integer
        Dim fileSize As Long
        Dim idType As Integer
        Dim textOffset As Integer
        Dim textLen As Integer
        Dim textFlags As Integer

        locstr = ""

        fileSize = FileNum_GetFileSize(afpFileNumber)

        ' The loop is bounded by the file size, so a page with no EPG field ends at the end of the
        ' file.
        Do While afpPageOffset < fileSize
            AFPfile_ReadField("", afpPageOffset, idType, nopLen, afpFileNumber)
            If idType = AFP_NOP Then
                ' NOP fields are read whole from the file into a buffer of the header length.
                ' nopLen is left unchanged, so the offset advances by the header length.
                ReDim DataByte(0 To nopLen - 1)
                FileNum_Binary_GetBytes(afpFileNumber, afpPageOffset, -1, DataByte)
                AFP_GetNOPinfo_Bytes(DataByte, 0, buffer)
                ' CompareMethod.Binary makes this search case-sensitive, unlike the banner
                ' markers. "(QESP)" is tried before "(QESN)". Conversion from EBCDIC is attempted
                ' only when neither marker is found in the text as read.
                tempInt = InStr(1, buffer, "(QESP)", CompareMethod.Binary)
                If tempInt < 1 Then
                    tempInt = InStr(1, buffer, "(QESN)", CompareMethod.Binary)
                End If
                If tempInt < 1 Then
                    buffer = AFP_ebcdic2ascii_String(buffer)
                    tempInt = InStr(1, buffer, "(QESP)", CompareMethod.Binary)
                    If tempInt < 1 Then tempInt = InStr(1, buffer, "(QESN)", CompareMethod.Binary)
                End If
                If tempInt > 0 Then
                    ' Mid from the match position keeps the marker and everything after it. For
                    ' example, buffer "ABC (QESP)123" gives tempInt = 5 and returns "(QESP)123".
                    locstr = VB.Mid(buffer, tempInt)
                End If

            ElseIf idType = AFP_PTX Then
                ReDim DataByte(0 To nopLen - 1)
                AFPfile_ReadFieldData_Segmented("", afpPageOffset, DataByte, textOffset, textFlags, textLen, afpFileNumber)
                ' As in QESP_IsBannerPage, PTX fields advance by the textLen from the segmented
                ' read rather than by the header length.
                nopLen = textLen

                AFP_GetPTXinfo_Text_String(DataByte, textOffset, buffer, False)
                ' The same QESP-then-QESN search, with conversion as a fallback, is applied to the
                ' PTX text.
                tempInt = InStr(1, buffer, "(QESP)", CompareMethod.Binary)
                If tempInt < 1 Then
                    tempInt = InStr(1, buffer, "(QESN)", CompareMethod.Binary)
                End If
                If tempInt < 1 Then
                    buffer = AFP_ebcdic2ascii_String(buffer)
                    tempInt = InStr(1, buffer, "(QESP)", CompareMethod.Binary)
                    If tempInt < 1 Then tempInt = InStr(1, buffer, "(QESN)", CompareMethod.Binary)
                End If
                If tempInt > 0 Then
                    ' A PTX match replaces any earlier NOP or PTX match on the page.
                    locstr = VB.Mid(buffer, tempInt)
                End If

            ElseIf idType = AFP_EPG Then
                ' Ends at the page boundary so that markers from the next page are not picked up.
                Exit Do
            End If
            afpPageOffset = afpPageOffset + nopLen
        Loop

        QESP_GetQESPfromAFPpage = locstr
    End Function

    ''' <summary>
    ''' Builds a form definition by concatenating the strings returned by the builder functions in a
    ''' fixed nesting order. BR and BFM open it. Four medium-map blocks follow, named mmName0 to
    ''' mmName3, each made of BMM, BFG, PGP, MDD, MCC, MMC, EFG and EMM. EFM and ER close it. All
    ''' four blocks share the same duplex flag, pixel size and resolution; only their names differ.
    ''' </summary>
    Public Function AFPwrite_BuildFormDef_String(ByVal formdefName As String, ByVal mmIsDuplex As Boolean, ByVal mmWidth_Pixels As Integer, ByVal mmHeight_Pixels As Integer, ByVal mmDPIx As Integer, ByVal mmDPIy As Integer, ByVal mmName0 As String, ByVal mmName1 As String, ByVal mmName2 As String, ByVal mmName3 As String) As String
        Dim locstr As String
        Dim tempstr As String = ""
        Dim formdefstr As String = ""

        'warning: this routine is for constructing hardcoded FormDefs for specific users.  It may not generate valid FormDefs
        tempstr = AFP_BuildBRstring(formdefName, MODCA_OT_FD)
        ' The resource and form-definition wrappers both carry formdefName, and the matching end
        ' records at the bottom repeat it.
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildBFMstring(formdefName)
        formdefstr = formdefstr & tempstr

        'p1
        tempstr = AFP_BuildBMMstring(mmName0)
        ' Each block opens with BMM and closes with EMM using the same mmName, so each begin pairs
        ' with its end.
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildBFGstring("")
        formdefstr = formdefstr & tempstr

        ' The duplex flag is passed both here and to the MMC builder below, so the two records in
        ' a block agree.
        tempstr = AFP_BuildPGPstring(0, 0, 0, mmIsDuplex)
        formdefstr = formdefstr & tempstr

        ' The medium size goes in as pixels together with the x and y DPI. The same four values
        ' are used in every block.
        tempstr = AFP_BuildMDDstring(mmWidth_Pixels, mmHeight_Pixels, mmDPIx, mmDPIy)
        formdefstr = formdefstr & tempstr

        ' Each block passes the same constant arguments to MCC and MMC. Only mmIsDuplex varies
        ' between calls.
        tempstr = AFP_BuildMCCstring(1)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildMMCstring(0, False, mmIsDuplex, False, 1)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildEFGstring("")
        formdefstr = formdefstr & tempstr

        ' Closes the first block with the name it was opened with.
        tempstr = AFP_BuildEMMstring(mmName0)
        formdefstr = formdefstr & tempstr

        'p2
        tempstr = AFP_BuildBMMstring(mmName1)
        ' The second block repeats the first exactly, with mmName1 as its name.
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildBFGstring("")
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildPGPstring(0, 0, 0, mmIsDuplex)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildMDDstring(mmWidth_Pixels, mmHeight_Pixels, mmDPIx, mmDPIy)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildMCCstring(1)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildMMCstring(0, False, mmIsDuplex, False, 1)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildEFGstring("")
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildEMMstring(mmName1)
        formdefstr = formdefstr & tempstr

        'p3
        tempstr = AFP_BuildBMMstring(mmName2)
        ' The third block repeats the same record sequence with mmName2.
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildBFGstring("")
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildPGPstring(0, 0, 0, mmIsDuplex)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildMDDstring(mmWidth_Pixels, mmHeight_Pixels, mmDPIx, mmDPIy)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildMCCstring(1)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildMMCstring(0, False, mmIsDuplex, False, 1)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildEFGstring("")
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildEMMstring(mmName2)
        formdefstr = formdefstr & tempstr

        'p4
        tempstr = AFP_BuildBMMstring(mmName3)
        ' The fourth block repeats the same record sequence with mmName3.
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildBFGstring("")
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildPGPstring(0, 0, 0, mmIsDuplex)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildMDDstring(mmWidth_Pixels, mmHeight_Pixels, mmDPIx, mmDPIy)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildMCCstring(1)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildMMCstring(0, False, mmIsDuplex, False, 1)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildEFGstring("")
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildEMMstring(mmName3)
        formdefstr = formdefstr & tempstr

        ' Closes the form definition and then the resource, in the reverse order of the BR and BFM
        ' at the start.
        tempstr = AFP_BuildEFMstring(formdefName)
        formdefstr = formdefstr & tempstr

        tempstr = AFP_BuildERstring(formdefName)
        formdefstr = formdefstr & tempstr

        locstr = formdefstr
        AFPwrite_BuildFormDef_String = locstr
    End Function


    ''' <summary>
    ''' Walks fields from afpFieldOffset until AFP_EIM or the end of the file and totals the image
    ''' data bytes carried by IPD fields. When returnDataBytes is set, it also appends those bytes
    ''' to retTotalImageData. Untiled data (tile number 0) is taken whole. For tiled data, only the
    ''' tile whose number equals testBandNumber is collected, and the scan stops when that tile
    ''' ends. The result is the byte count, or -1 when the error handler runs.
    ''' </summary>
    Public Function AFPfile_GetBIMimageDataLen(ByVal afpFileName As String, ByVal afpFieldOffset As Long, ByVal testBandNumber As Integer, ByVal returnDataBytes As Boolean, ByRef retTotalImageData() As Byte, Optional ByVal openFileNumber As Integer = -1) As Integer
        Dim tempbyte() As Byte
        Dim fileNum As Integer
        Dim idLen As Integer
        Dim idType As Integer
        Dim fileSize As Long
        Dim fieldOffset As Long

        Dim ipdDataLen As Integer
        Dim tempDataBytes() As Byte
        Dim ipdDataOffset As Integer

        Dim tempInt As Integer
        Dim tempInt1 As Integer
        Dim tempInt2 As Integer
        Dim tempInt3 As Integer
        Dim tempInt4 As Integer

        Dim imagedataLen As Integer
        Dim tempImageInt As Integer
        Dim tempImageByte As Byte

        Dim ipdbpd_mmo As Byte
        Dim ipdImageTopToBottom As Boolean
        Dim ipdImageBitsLeftToRight As Boolean
        Dim ipdImageReversedInkColor As Boolean
        Dim ipdTileNumber As Integer

        Dim activeBandNumber As Integer
        Dim tempFoundBand As Boolean

        ' The array is reset only when bytes are requested. imagedataLen, not the array length, is
        ' the real count.
        If returnDataBytes Then
            ReDim retTotalImageData(0 To 0)
        End If
        imagedataLen = 0

        ' A file number below 1 means the file is opened here and closed before returning; a
        ' caller's open file is used as is and left open. On Error GoTo L0 is set only in this
        ' branch and stays active for the rest of the method, so any later runtime error returns
        ' -1. With a caller's file, errors reach the caller instead.
        If openFileNumber < 1 Then
            On Error GoTo L0
            FileNum_OpenBINARY_ReadOnly(afpFileName, fileNum)
        Else
            fileNum = openFileNumber
        End If

        fileSize = FileNum_GetFileSize(fileNum)

        ipdImageReversedInkColor = False
        ' activeBandNumber starts at -1, so the first tiled IPD always counts as a tile change.
        ReDim tempDataBytes(0 To 0)
        tempFoundBand = False
        activeBandNumber = -1

        fieldOffset = afpFieldOffset
        ' Uses <= fileSize, so a field starting exactly at the file size is still handed to
        ' AFPfile_ReadField.
        Do While fieldOffset <= fileSize
            AFPfile_ReadField(afpFileName, fieldOffset, idType, idLen, fileNum)

            If idType = AFP_EIM Then
                Exit Do
            End If

            ' A MIO field sets ipdbpd_mmo, and the value carries over to every later IPD. The Case
            ' 3 data below is kept or dropped by whatever MIO preceded it.
            If idType = AFP_MIO Then
                ReDim tempbyte(0 To idLen - 1)
                FileNum_Binary_GetBytes(fileNum, fieldOffset, -1, tempbyte)
                AFP_GetMIOinfo_Bytes(tempbyte, idLen, ipdbpd_mmo)

            ElseIf idType = AFP_IPD Then
                ReDim tempbyte(0 To idLen - 1)
                FileNum_Binary_GetBytes(fileNum, fieldOffset, -1, tempbyte)

                ' Of the many outputs, this method uses tempImageByte as a data code,
                ' ipdTileNumber, tempDataBytes, and ipdDataOffset as the number of bytes in
                ' tempDataBytes to append and count.
                AFP_GetIPDinfo_Bytes(tempbyte, idLen, tempImageByte, False, ipdImageTopToBottom, ipdImageReversedInkColor, tempInt, tempInt1, tempInt2, tempInt3, tempInt4, ipdTileNumber, tempDataBytes, ipdDataOffset, ipdImageBitsLeftToRight)

                ' A zero code leaves ipdDataLen as it was. Such an IPD is therefore handled under
                ' the code of the last IPD that gave one. ipdDataLen starts at 0, which matches no
                ' case.
                If tempImageByte > 0 Then
                    ipdDataLen = tempImageByte
                    tempImageInt = tempInt4
                End If

                Select Case ipdDataLen
                    Case 3
                        ' Case 3 data counts only when the last MIO value was &H50. Otherwise the
                        ' field adds nothing.
                        If ipdbpd_mmo = &H50 Then
                            'use it
                            If returnDataBytes Then
                                ArrayB_AppendArrayB(retTotalImageData, imagedataLen, tempDataBytes, ipdDataOffset)
                            End If
                            imagedataLen = imagedataLen + ipdDataOffset
                        Else
                            'ignore it
                        End If

                    Case &H82
                        ' Data under &H82 is appended whatever the tile number, and marks that a
                        ' band of data has been found.
                        If ipdDataOffset > 0 Then
                            If returnDataBytes Then
                                ArrayB_AppendArrayB(retTotalImageData, imagedataLen, tempDataBytes, ipdDataOffset)
                            End If
                            imagedataLen = imagedataLen + ipdDataOffset
                            tempFoundBand = True
                            ipdDataOffset = 0
                        End If

                    Case &HD
                        ' A tile number of 0 takes the data as a whole image, with no tile
                        ' filtering.
                        If ipdTileNumber = 0 Then 'it's full image, not tiled
                            If ipdDataOffset > 0 Then
                                If returnDataBytes Then
                                    ArrayB_AppendArrayB(retTotalImageData, imagedataLen, tempDataBytes, ipdDataOffset)
                                End If
                                imagedataLen = imagedataLen + ipdDataOffset
                                tempFoundBand = True
                                ipdDataOffset = 0
                            End If
                        Else
                            'it's tiled
                            If ipdTileNumber <> activeBandNumber Then
                                'the tile number has changed
                                If tempFoundBand = True Then
                                    'we found a band of data so exit
                                    If activeBandNumber = testBandNumber Then
                                        ' On a tile change after data was collected: if that data
                                        ' belonged to the requested tile, the scan ends with it.
                                        ' Otherwise the count is reset and collection starts over.
                                        ' Trace with testBandNumber = 2 over IPD tiles 1, 1, 2, 2,
                                        ' 3: tile 1 data is skipped, both tile 2 fields are
                                        ' counted, and the change to tile 3 exits.
                                        Exit Do
                                    Else
                                        ' Reaching here means the data found so far did not belong
                                        ' to the requested tile (for example, data from the &H82
                                        ' case or from untiled fields), so the count restarts at
                                        ' zero.
                                        imagedataLen = 0
                                        tempFoundBand = False
                                    End If
                                End If
                                activeBandNumber = ipdTileNumber
                            End If

                            If ipdDataOffset > 0 Then
                                ' Data is only added while the active tile is the requested one.
                                ' Bytes from other tiles are neither counted nor appended.
                                If activeBandNumber = testBandNumber Then
                                    If returnDataBytes Then
                                        ArrayB_AppendArrayB(retTotalImageData, imagedataLen, tempDataBytes, ipdDataOffset)
                                    End If
                                    imagedataLen = imagedataLen + ipdDataOffset
                                    tempFoundBand = True
                                    ipdDataOffset = 0
                                End If
                            End If
                        End If
                    ' &H83 takes exactly the same untiled and tiled paths as &HD.
                    Case &H83
                        If ipdTileNumber = 0 Then 'it's full image, not tiled
                            If ipdDataOffset > 0 Then
                                If returnDataBytes Then
                                    ArrayB_AppendArrayB(retTotalImageData, imagedataLen, tempDataBytes, ipdDataOffset)
                                End If
                                imagedataLen = imagedataLen + ipdDataOffset
                                tempFoundBand = True
                                ipdDataOffset = 0
                            End If
                        Else
                            'it's tiled
                            If ipdTileNumber <> activeBandNumber Then
                                'the tile number has changed
                                If tempFoundBand = True Then
                                    'we found a band of data so exit
                                    If activeBandNumber = testBandNumber Then
                                        Exit Do
                                    Else
                                        imagedataLen = 0
                                        tempFoundBand = False
                                    End If
                                End If
                                activeBandNumber = ipdTileNumber
                            End If

                            If ipdDataOffset > 0 Then
                                If activeBandNumber = testBandNumber Then
                                    If returnDataBytes Then
                                        ArrayB_AppendArrayB(retTotalImageData, imagedataLen, tempDataBytes, ipdDataOffset)
                                    End If
                                    imagedataLen = imagedataLen + ipdDataOffset
                                    tempFoundBand = True
                                    ipdDataOffset = 0
                                End If
                            End If
                        End If
                End Select
                ' Cleared after every IPD so that the next field starts with no pending data and
                ' the default bit order.
                ipdDataOffset = 0
                ipdImageBitsLeftToRight = False
            End If

            ' Steps by the header length to the next field.
            fieldOffset = fieldOffset + idLen
        Loop

        AFPfile_GetBIMimageDataLen = imagedataLen

        ' Closes the file only when it was opened here. A caller's file is left open.
        If openFileNumber < 1 Then FileNum_Close(fileNum)
        Exit Function
' Error path. It is reached only when the file was opened here, since that is the only place the
' handler is installed.
L0:
        If openFileNumber < 1 Then
            FileNum_Close(fileNum)
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Scans IOCA commands inside IPD fields from afpFieldOffset until AFP_EIM, counting begin-tile
    ''' commands (&amp;H8C) to locate tile ipdTileNumber. Position and size are taken only inside
    ''' that tile. Encoding, bit depth and band parameters are taken inside it, or before any tile
    ''' begins. &amp;H9B updates tileColorModelCode with no tile check, so the last one seen wins;
    ''' that output is not reset at the start. True is returned even when the tile is never found,
    ''' leaving the reset defaults.
    ''' </summary>
    Public Function AFPread_GetObjectInfo_BIM_Tile(ByVal afpFileName As String, ByVal afpFieldOffset As Long, ByVal ipdTileNumber As Integer, ByRef tilePosX As Integer, ByRef tilePosY As Integer, ByRef tileWidth As Integer, ByRef tileHeight As Integer, ByRef tileNumBands As Integer, ByRef tileBitDepth As Integer, ByRef tileEncodingType As Byte, ByRef tileBottomToTop As Boolean, ByRef tileBitsRightToLeft As Boolean, ByRef tileColorModelCode As Byte, ByRef tileEncodingRIDIC As Boolean, Optional ByVal openFileNumber As Integer = -1) As Boolean
        Dim tempbyte() As Byte
        Dim fileNum As Integer
        Dim idLen As Integer
        Dim idType As Integer
        Dim fileSize As Long
        Dim fieldOffset As Long

        Dim iocaOffset As Integer
        Dim iocaLen As Integer
        Dim iocaMajor As Integer

        Dim tempInt4 As Integer

        Dim iocaTileCount As Integer
        Dim iocaBandCount As Integer

        Dim tempBitDepths() As Integer

        tilePosX = 0
        tilePosY = 0
        tileWidth = 0
        tileHeight = 0
        tileNumBands = 0
        tileBitDepth = 0
        tileEncodingType = 0
        tileBottomToTop = False
        tileBitsRightToLeft = False
        tileEncodingRIDIC = False

        ' The handler covers only the open. On Error GoTo 0 switches it off, so L1 is reached only
        ' when opening fails, and later errors go to the caller.
        If openFileNumber < 1 Then
            On Error GoTo L1
            FileNum_OpenBINARY_ReadOnly(afpFileName, fileNum)
            On Error GoTo 0
        Else
            fileNum = openFileNumber
        End If

        fileSize = FileNum_GetFileSize(fileNum)

        ' Starting offset of the first IOCA command in a field. It is recomputed for every IPD
        ' below.
        iocaOffset = 9
        ReDim tempBitDepths(0 To 0)
        iocaTileCount = 0
        iocaBandCount = 0

        fieldOffset = afpFieldOffset
        Do While fieldOffset <= fileSize
            AFPfile_ReadField(afpFileName, fieldOffset, idType, idLen, fileNum)

            If idType = AFP_EIM Then
                Exit Do
            End If

            If idType = AFP_IPD Then
                ReDim tempbyte(0 To idLen - 1)
                FileNum_Binary_GetBytes(fileNum, fieldOffset, -1, tempbyte)

                ' Commands start at byte 9 when byte 3 of the field equals 211, and at byte 8
                ' otherwise. The length check keeps the byte 3 test inside the array.
                If tempbyte.Length > 3 AndAlso tempbyte(3) = 211 Then
                    iocaOffset = 9
                Else
                    iocaOffset = 8
                End If

                ' Walks the commands, using the length each one reports, until fewer than two
                ' bytes of the field remain.
                Do While iocaOffset < idLen - 1
                    AFPfield_ReadIOCAcommand_Bytes(tempbyte, iocaOffset, iocaMajor, iocaLen)
                    ' A False result skips the rest of this field; scanning resumes at the next
                    ' field.
                    If Not IOCA_GetCommandExplanation(iocaMajor, "", "") Then Exit Do

                    Select Case iocaMajor
                        Case &H92 'Improvement Damage Marker
                            'ignore this command
                        Case &H9C 'Image Segment Control
                            'ignore this command
                        Case &H8C 'begin tile
                            ' The count persists across IPD fields, so tiles are numbered from 1
                            ' over the whole image object. The first &H8C makes the count 1.
                            iocaTileCount = iocaTileCount + 1
                        Case &H8D 'end tile
                            ' Leaves only the command loop of this field. The field loop carries
                            ' on, but the count now exceeds ipdTileNumber, so tile-matched cases
                            ' no longer fire.
                            If iocaTileCount = ipdTileNumber Then
                                'we found our tile so quit
                                Exit Do
                            End If
                        Case &H94 'Graphics Data Descriptor
                            'ignore this command
                        Case &H95
                            'IO 04 66  B.1.2.1 Set Image Encoding Parameters (98)
                            If iocaTileCount = ipdTileNumber Or iocaTileCount = 0 Then
                                ' Matching count 0 as well lets parameters given before the first
                                ' tile act as defaults, which the requested tile's own values then
                                ' overwrite.
                                IOCA_GetIMAGEENCODINGPARAMETERinfo_Bytes(tempbyte, iocaOffset, tileEncodingType, tileBottomToTop, _
                                                                         tileBitsRightToLeft, tileEncodingRIDIC)
                            End If
                        Case &H96
                            'IO 03 4B 10   B.1.2.2 Set Intensity Depth Parameter (97)
                            If iocaTileCount = ipdTileNumber Or iocaTileCount = 0 Then
                                ' Uses the same tile-or-untiled test as the encoding parameters,
                                ' so a later tile-specific depth replaces an earlier default.
                                IOCA_GetIDESIZEPARAMETERinfo_Bytes(tempbyte, iocaOffset, tileBitDepth)
                            End If
                        Case &H98
                            'IO 03 62 10   B.1.2.3 Set Band-Image IPD Parameters (89)
                            If iocaTileCount = ipdTileNumber Or iocaTileCount = 0 Then
                                ' The band count goes to tileNumBands. The per-band depths are
                                ' read into a local array that this method does not return.
                                IOCA_GetBANDIMAGEPARAMETERinfo_Bytes(tempbyte, iocaOffset, tileNumBands, tempBitDepths)
                            End If
                        Case &HB5 'IO 05 D1 00 00 00    B.1.3.2 Tile Position
                            If iocaTileCount = ipdTileNumber Then
                                ' Position is read only inside the requested tile. With no match,
                                ' it stays at 0,0.
                                IOCA_GetTILEPOSITIONinfo_Bytes(tempbyte, iocaOffset, tilePosX, tilePosY)
                            End If
                        Case &HB6 'IO 05 D2 00 40 00 40 Tile Size
                            If iocaTileCount = ipdTileNumber Then
                                ' Width and height are kept. The extra value returned in tempInt4
                                ' is discarded.
                                IOCA_GetTILESIZEinfo_Bytes(tempbyte, iocaOffset, iocaLen, tileWidth, tileHeight, _
                                                           tempInt4)
                            End If
                        Case &H9D
                            'IO 04 3E FF FF  B.1.2.4 Set Comment Parameters (CE)
                            'ignore this command
                        Case &H9E
                            'IO 03 18 00 09 LengthB
                            'ignore this command
                        Case &H9F
                            'IO 03 08 00 09 NOP
                            'ignore this command
                        Case &HB7
                            'ignore this command
                        Case &H9B
                            'Set Image Data By ID
                            IOCA_GetIDESTRUCTUREinfo_Bytes(tempbyte, iocaOffset, False, False, tileColorModelCode, 0, 0, _
                                                           0, 0)
                        ' The remaining listed codes and Case Else have no effect; the scan just
                        ' advances by iocaLen.
                        Case &HF6
                            'Include Page Segment
                            'ignore this command
                        Case &HF7
                            'Invoke Page Overlay
                            'ignore this command
                        Case &HB8
                            'End Page, alternate
                            'ignore this command
                        Case &HBB
                            'NOP, alternate
                            'ignore this command
                        Case Else
                            'unknown and ignored command
                            iocaMajor = iocaMajor
                    End Select

                    ' Advances by the length that AFPfield_ReadIOCAcommand_Bytes reported for the
                    ' current command.
                    iocaOffset = iocaOffset + iocaLen
                Loop
            End If
            fieldOffset = fieldOffset + idLen
        Loop

        ' True marks a completed scan, whether or not the tile was found.
        AFPread_GetObjectInfo_BIM_Tile = True

        If openFileNumber < 1 Then FileNum_Close(fileNum)
        Exit Function
L1:
        If openFileNumber < 1 Then
            FileNum_Close(fileNum)
        End If
        AFPread_GetObjectInfo_BIM_Tile = False
    End Function

    ''' <summary>
    ''' Finds the first &amp;H94 IOCA command in the IPD fields from afpFieldOffset and reads width,
    ''' height and x/y DPI from it. Scanning stops at that command, at AFP_EIM or at the end of the
    ''' file. The outputs start at 0 and remain 0 if no such command exists, yet True is still
    ''' returned. False comes only from a failed open of a file opened here.
    ''' </summary>
    Public Function AFPread_GetObjectInfo_ISP(ByVal afpFileName As String, ByVal afpFieldOffset As Long, ByRef ispWidth As Integer, ByRef ispHeight As Integer, ByRef ispDPIx As Integer, ByRef ispDPIy As Integer, Optional ByVal openFileNumber As Integer = -1) As Boolean
        Dim tempbyte() As Byte
        Dim fileNum As Integer
        Dim idLen As Integer
        Dim idType As Integer
        Dim fileSize As Long
        Dim fieldOffset As Long

        Dim iocaOffset As Integer
        Dim iocaLen As Integer
        Dim iocaMajor As Integer

        Dim iocaTileCount As Integer
        Dim iocaBandCount As Integer

        ispWidth = 0
        ispHeight = 0
        ispDPIx = 0
        ispDPIy = 0

        ' The handler guards only the open, as in AFPread_GetObjectInfo_BIM_Tile.
        If openFileNumber < 1 Then
            On Error GoTo L1
            FileNum_OpenBINARY_ReadOnly(afpFileName, fileNum)
            On Error GoTo 0
        Else
            fileNum = openFileNumber
        End If

        fileSize = FileNum_GetFileSize(fileNum)

        iocaOffset = 9
        Dim tempBitDepths() As Integer

        iocaTileCount = 0
        iocaBandCount = 0

        fieldOffset = afpFieldOffset
        Dim tempFoundISP As Boolean = False
        ReDim tempBitDepths(0 To 0)

        Do While fieldOffset <= fileSize
            AFPfile_ReadField(afpFileName, fieldOffset, idType, idLen, fileNum)

            If idType = AFP_EIM Then
                Exit Do
            End If

            If idType = AFP_IPD Then
                ReDim tempbyte(0 To idLen - 1)
                FileNum_Binary_GetBytes(fileNum, fieldOffset, -1, tempbyte)

                ' The same byte 3 test as in the other readers picks offset 9 or 8 for the first
                ' command.
                If tempbyte.Length > 3 AndAlso tempbyte(3) = 211 Then
                    iocaOffset = 9
                Else
                    iocaOffset = 8
                End If

                ' There is no IOCA_GetCommandExplanation check here. A code not listed in the
                ' Select does nothing, and the loop still advances by iocaLen.
                Do While iocaOffset < idLen - 1
                    AFPfield_ReadIOCAcommand_Bytes(tempbyte, iocaOffset, iocaMajor, iocaLen)

                    Select Case iocaMajor
                        Case &H92 'Improvement Damage Marker
                            'ignore this command
                        Case &H9C 'Image Segment Control
                            'ignore this command
                        Case &H8C 'begin tile
                            iocaTileCount = iocaTileCount + 1
                        Case &H8D 'end tile
                            'ignore this command

                        Case &H94 'Graphics Data Descriptor
                            ' The first &H94 supplies the result. Any later &H94 is never reached.
                            IOCA_GetIMAGESIZEPARAMETERinfo_Bytes(tempbyte, iocaOffset, ispWidth, ispHeight, ispDPIx, ispDPIy)
                            tempFoundISP = True
                            ' Leaves the command loop. tempFoundISP then ends the field loop
                            ' before the offset moves on.
                            Exit Do

                        Case &H95
                            'IO 04 66  B.1.2.1 Set Image Encoding Parameters (98)
                            'ignore this command
                        Case &H96
                            'IO 03 4B 10   B.1.2.2 Set Intensity Depth Parameter (97)
                            'ignore this command
                        Case &H98
                            'IO 03 62 10   B.1.2.3 Set Band-Image IPD Parameters (89)
                            'ignore this command
                        Case &HB5 'IO 05 D1 00 00 00    B.1.3.2 Tile Position
                            'ignore this command
                        Case &HB6 'IO 05 D2 00 40 00 40 Tile Size
                            'ignore this command
                        Case &H9D
                            'IO 04 3E FF FF  B.1.2.4 Set Comment Parameters (CE)
                            'ignore this command
                        Case &H9E
                            'IO 03 18 00 09 LengthB
                            'ignore this command
                        Case &H9F
                            'IO 03 08 00 09 NOP
                            'ignore this command
                        Case &HB7
                            'ignore this command
                        Case &H9B
                            'Set Image Data By ID
                            'ignore this command
                        Case &HF6
                            'Include Page Segment
                            'ignore this command
                        Case &HF7
                            'Invoke Page Overlay
                            'ignore this command
                        Case &HB8
                            'End Page, alternate
                            'ignore this command
                        Case &HBB
                            'NOP, alternate
                            'ignore this command
                    End Select

                    iocaOffset = iocaOffset + iocaLen
                Loop
            End If
            ' Exits before advancing, so no further fields are read once the values are known.
            If tempFoundISP Then Exit Do
            fieldOffset = fieldOffset + idLen
        Loop

        If openFileNumber < 1 Then FileNum_Close(fileNum)
        Return True
L1:
        If openFileNumber < 1 Then
            FileNum_Close(fileNum)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Gathers the data bytes of one band in one tile into ipdBandData_Bytes, with ipdBandData_Size
    ''' as the count. When image data runs past the end of an IPD field, the bytes still owed are
    ''' carried into the next IPD and copied from its start before its commands are parsed. An
    ''' ipdBandNumber of 0 accepts every band. bandBitDepth is set from &amp;H98 when the band index
    ''' is in range.
    ''' </summary>
    Public Function AFPread_GetObjectInfo_BIM_TileAndBand(ByVal afpFileName As String, ByVal afpFieldOffset As Long, ByVal ipdTileNumber As Integer, ByVal ipdBandNumber As Integer, ByRef bandBitDepth As Integer, ByRef ipdBandData_Size As Integer, ByRef ipdBandData_Bytes() As Byte, Optional ByVal openFileNumber As Integer = -1) As Boolean
        Dim tempbyte() As Byte
        Dim fileNum As Integer
        Dim idLen As Integer
        Dim idType As Integer
        Dim fileSize As Long
        Dim fieldOffset As Long

        Dim iocaOffset As Integer
        Dim iocaLen As Integer
        Dim iocaMajor As Integer

        Dim iocaTileCount As Integer

        Dim tempBands As Integer
        Dim tempDataBytes() As Byte
        Dim tempDataOffset As Integer
        Dim tempBandNumber As Integer
        Dim tempBitDepths() As Integer
        Dim ipdBandDataRemaining_Size As Integer
        Dim tempSuccess As Boolean
        Dim tempBIMdataLen As Integer

        ' Even with no data, the array keeps one element, so callers must rely on
        ' ipdBandData_Size, not the array length.
        ipdBandData_Size = 0
        ReDim ipdBandData_Bytes(0)

        If openFileNumber < 1 Then
            On Error GoTo L1
            FileNum_OpenBINARY_ReadOnly(afpFileName, fileNum)
            On Error GoTo 0
        Else
            fileNum = openFileNumber
        End If

        fileSize = FileNum_GetFileSize(fileNum)

        ' The offset is recomputed per field. The depth array starts with room for four bands but
        ' may be replaced by the band-parameter call.
        iocaOffset = 9
        ReDim tempDataBytes(0 To 0)
        tempBIMdataLen = 0
        iocaTileCount = 0
        tempBandNumber = 0

        fieldOffset = afpFieldOffset
        ReDim tempBitDepths(0 To 3)

        Do While fieldOffset <= fileSize
            tempSuccess = AFPfile_ReadField(afpFileName, fieldOffset, idType, idLen, fileNum)

            If idType = AFP_EIM Then Exit Do

            If idType = AFP_IPD Then

                ReDim tempbyte(0 To idLen - 1)
                FileNum_Binary_GetBytes(fileNum, fieldOffset, -1, tempbyte)

                If tempbyte.Length > 3 AndAlso tempbyte(3) = 211 Then
                    iocaOffset = 9
                Else
                    iocaOffset = 8
                End If

                ' ipdBandDataRemaining_Size is an Integer local, so it starts at 0. Clamping keeps
                ' a negative carry from being used as a length.
                If ipdBandDataRemaining_Size < 0 Then ipdBandDataRemaining_Size = 0

                ' Copies the continuation of earlier image data: the smaller of the bytes after
                ' iocaOffset and the bytes still owed. Example: with 5000 owed and an 8200-byte
                ' field starting at offset 9, 5000 bytes are copied and parsing resumes at 5009.
                ' With a 3000-byte field, 2991 bytes are copied, 2009 remain owed, and no commands
                ' are read from it.
                If ipdBandDataRemaining_Size <> 0 Then
                    tempBIMdataLen = tempbyte.Length - iocaOffset
                    If tempBIMdataLen > ipdBandDataRemaining_Size Then tempBIMdataLen = ipdBandDataRemaining_Size
                    If tempBIMdataLen > 0 Then
                        ReDim Preserve ipdBandData_Bytes(0 To ipdBandData_Size + tempBIMdataLen - 1)
                        Array.Copy(tempbyte, iocaOffset, ipdBandData_Bytes, ipdBandData_Size, tempBIMdataLen)
                        ipdBandData_Size = ipdBandData_Size + tempBIMdataLen
                        iocaOffset = iocaOffset + tempBIMdataLen
                        ipdBandDataRemaining_Size = ipdBandDataRemaining_Size - tempBIMdataLen
                    End If
                    ' Cleared so that the first step below reads a real command instead of
                    ' treating bytes as data.
                    tempBIMdataLen = 0
                End If

                ' Runs to idLen, one byte further than the other readers, since a data tail may
                ' end on the final byte.
                Do While iocaOffset < idLen

                    ' A nonzero tempBIMdataLen left by an &H92 command means raw data follows. In
                    ' that case, no command is read, and the -1 code sends the step to Case Else.
                    If tempBIMdataLen < 1 Then
                        AFPfield_ReadIOCAcommand_Bytes(tempbyte, iocaOffset, iocaMajor, iocaLen)
                    Else
                        iocaMajor = -1
                    End If

                    Select Case iocaMajor
                        ' The listed codes with no body are stepped over by their reported length.
                        Case &H70 'Improvement Damage Marker - IO 02 70
                        Case &H71 'Invoke Image Data Object Container
                        Case &H8E 'Image Programmable Resolution Data
                        Case &H8F 'Color Table
                        Case &H91 'Composite Keyset
                        Case &H93 'enumerated type data
                        Case &H94 'Graphics Data Descriptor - IO 04 43 FF FF
                        Case &H95 'IO 04 66  B.1.2.1 Set Image Encoding Parameters (98)
                        Case &H96 'IO 03 4B 10   B.1.2.2 Set Intensity Depth Parameter (97)
                        Case &H97 'Image Output Control
                        Case &H98 'IO 03 62 10   B.1.2.3 Set Band-Image IPD Parameters (89)
                            IOCA_GetBANDIMAGEPARAMETERinfo_Bytes(tempbyte, iocaOffset, tempBands, tempBitDepths)
                            ' The band index must be within both the reported band count and the
                            ' array bound. Otherwise bandBitDepth keeps its value, since it is not
                            ' reset at the start.
                            If ipdBandNumber >= 0 AndAlso ipdBandNumber < tempBands AndAlso ipdBandNumber <= UBound(tempBitDepths) Then
                                bandBitDepth = tempBitDepths(ipdBandNumber)
                            End If
                        Case &H9B
                        Case &H9D 'Image Cell Origin - IO 05 D1 00 00 00 - B.1.3.2 Tile Position (18)
                        Case &H9E 'Image Cell Size - IO 05 D2 00 40 00 40
                        Case &H9F 'IO 03 18 00 09
                        Case &HB5 'Comment - IO 02 75
                        Case &HB6 'NOP - IO 02 14
                        Case &HB7 'B.1.2.3 Set Band-Image IPD Parameters (98)
                        Case &HF6
                        Case &HF7
                        Case &HB8
                        Case &HBB
                        Case &HCE 'IO 04 3E FF FF  B.1.2.4 Set Comment Parameters (CE)
                        Case &H8C
                            ' Tiles are counted from 1 across all fields, so 0 means no tile has
                            ' begun.
                            iocaTileCount = iocaTileCount + 1
                        Case &H8D
                            ' Ends parsing of this field at the close of the requested tile. Later
                            ' fields see a higher tile count and add no more tile data.
                            If iocaTileCount = ipdTileNumber Then Exit Do
                        Case &H9C
                            'new band
                            If iocaTileCount = ipdTileNumber Or iocaTileCount = 0 Then
                                IOCA_GetBANDIMAGEDATAinfo_Bytes(tempbyte, iocaOffset, tempBandNumber, tempDataBytes, tempBIMdataLen, tempDataOffset)
                                ' With ipdBandNumber = 0, every band's data is appended in file
                                ' order, so all bands end up concatenated.
                                If tempBandNumber = ipdBandNumber Or ipdBandNumber = 0 Then
                                    ArrayB_AppendArrayB(ipdBandData_Bytes, ipdBandData_Size, tempDataBytes, tempDataOffset)
                                    ipdBandData_Size = ipdBandData_Size + tempDataOffset
                                    If tempDataBytes.Length = tempBIMdataLen Then
                                        tempBIMdataLen = 0
                                    End If
                                End If
                                ' Always cleared after band data, so no raw-data continuation step
                                ' follows a &H9C command.
                                tempBIMdataLen = 0
                            End If
                        Case &H92
                            'Image Data
                            If iocaTileCount = ipdTileNumber Or iocaTileCount = 0 Then
                                ' tempBIMdataLen is taken as the full length and tempDataOffset as
                                ' the bytes obtained in this field. Their difference is owed by
                                ' the next IPD. Example: a length of 10000 with 8100 bytes here
                                ' leaves 1900 to copy from the next field's start.
                                IOCA_GetIMAGEDATAinfo_Bytes(tempbyte, idLen, iocaOffset, tempDataBytes, tempBIMdataLen, tempDataOffset)
                                ipdBandDataRemaining_Size = tempBIMdataLen - tempDataOffset

                                ' Appends only when the data obtained ends before the field does.
                                If iocaOffset + tempDataOffset < idLen Then
                                    'add data to band buffer
                                    ArrayB_AppendArrayB(ipdBandData_Bytes, ipdBandData_Size, tempDataBytes, tempDataOffset)
                                    ipdBandData_Size = ipdBandData_Size + tempDataOffset
                                    ' If the returned array is shorter or longer than the full
                                    ' length, tempBIMdataLen stays nonzero. The next step then
                                    ' takes the Case Else path without reading a command.
                                    If tempDataBytes.Length = tempBIMdataLen Then
                                        tempBIMdataLen = 0
                                    End If
                                End If
                            End If

                        Case Else
                            'unknown byte, so just save it as data

                            If iocaTileCount = ipdTileNumber Or iocaTileCount = 0 Then
                                ' The byte count is clamped to what is left in this field, then
                                ' floored at 0. A zero count makes an empty array, so nothing is
                                ' added.
                                If tempBIMdataLen > tempbyte.Length - iocaOffset Then tempBIMdataLen = tempbyte.Length - iocaOffset
                                If tempBIMdataLen < 0 Then tempBIMdataLen = 0
                                ReDim tempDataBytes(0 To tempBIMdataLen - 1)
                                Array.Copy(tempbyte, iocaOffset, tempDataBytes, 0, tempBIMdataLen)
                                ArrayB_AppendArrayB(ipdBandData_Bytes, ipdBandData_Size, tempDataBytes, tempBIMdataLen)
                                ipdBandData_Size = ipdBandData_Size + tempBIMdataLen
                                ' A one-byte step is widened so that the offset moves past the
                                ' copied bytes. For example, 40 copied bytes with iocaLen 1 make
                                ' iocaLen 40.
                                If iocaLen = 1 Then
                                    iocaLen = iocaLen + tempBIMdataLen - 1
                                End If
                            End If
                            ' Cleared so that the next step reads a command again.
                            tempBIMdataLen = 0
                    End Select
                    ' Advances by the command length, or by the widened data length from Case
                    ' Else.
                    iocaOffset = iocaOffset + iocaLen
                Loop 'iocaOffset
            End If
            ' Steps to the next field by its header length. Any data still owed is picked up at
            ' the top of the next IPD.
            fieldOffset = fieldOffset + idLen
        Loop

        ' True marks a completed scan even when no matching band data was found, in which case
        ' ipdBandData_Size is 0.
        AFPread_GetObjectInfo_BIM_TileAndBand = True

        If openFileNumber < 1 Then FileNum_Close(fileNum)
        Exit Function
L1:
        If openFileNumber < 1 Then
            FileNum_Close(fileNum)
        End If
        AFPread_GetObjectInfo_BIM_TileAndBand = False
    End Function

    ''' <summary>
    ''' Turns each character into one byte through Asc, which yields its code in the system ANSI
    ''' code page. retNumBytes equals the string length. For example, "AB" gives bytes 65 and 66
    ''' with a count of 2.
    ''' </summary>
    Private Sub ArrayB_FromString(ByRef inpString As String, ByRef retByteArray() As Byte, ByRef retNumBytes As Integer)
        Dim tempInt As Integer

        retNumBytes = inpString.Length
        ' An empty string still leaves a one-element array, with a count of 0.
        If retNumBytes = 0 Then
            ReDim retByteArray(0)
        Else
            ReDim retByteArray(0 To retNumBytes - 1)
            ' Mid is 1-based while the array is 0-based, hence the tempInt - 1 index.
            For tempInt = 1 To retNumBytes
                retByteArray(tempInt - 1) = Asc(VB.Mid(inpString, tempInt, 1))
            Next tempInt
        End If
    End Sub

End Class
