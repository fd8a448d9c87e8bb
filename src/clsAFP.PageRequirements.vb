Option Strict Off
Option Explicit On

Partial Friend Class clsAFP

    ''' <summary>
    ''' Cache of resource entries for one file: AFPread_RES_CurrentFN names the file,
    ''' AFPread_RES_Array holds the entries kept in order by ArrayAFPresSorted_AddItem, and
    ''' AFPread_RES_Count is the number in use.
    ''' </summary>
    Dim AFPread_RES_CurrentFN As String
    Dim AFPread_RES_Array() As AFPResource
    Dim AFPread_RES_Count As Integer
    Public Const AFP_MCF1 As Integer = &HD3B18A 'Map Coded Font (Format 1)
    ''' <summary>
    ''' Three-byte field identifiers compared against tmpFieldType in the page scan. AFP_BMO and
    ''' AFP_BPS are also passed as pvtCurrAFPobjType to tell a recursive scan which end field stops
    ''' it.
    ''' </summary>
    Public Const AFP_IMM As Integer = &HD3ABCC
    Public Const AFP_BMO As Integer = &HD3A8DF
    Public Const AFP_EMO As Integer = &HD3A9DF
    Public Const AFP_BPS As Integer = &HD3A85F
    Public Const AFP_EPS As Integer = &HD3A95F

    'TRIP5 constants
    'PTX constants

    '----------------------------------------------------------------------------------
    'GetPageRequirements_PRV
    'Purpose: build a list of resources which are required for the specified page
    'Accepts: afpFilename - filename of afp file to read
    '         afpPageOffset - beginning of page to examine
    '----------------------------------------------------------------------------------
    Public Function AFPread_GetPageRequirements_PRV(ByVal afpFileName As String, ByVal afpPageOffset As Long, ByVal NumPagesToRead As Integer, ByRef reqCFs() As String, ByRef reqCFcount As Integer, ByRef reqCPs() As String, ByRef reqCPcount As Integer, ByRef reqCSs() As String, ByRef reqCScount As Integer, ByRef reqOVs() As String, ByRef reqOVcount As Integer, ByRef reqPSs() As String, ByRef reqPScount As Integer, ByRef reqMMs() As String, ByRef reqMMcount As Integer, ByRef reqCPCS_CPs() As String, ByRef reqCPCS_CSs() As String, ByRef reqCPCScount As Integer, ByRef tempCPCSarray() As String, ByRef tempCPCScount As Integer, ByVal returnASCIInames As Boolean, ByVal onlyFontsInUse As Boolean, ByVal ExternalResourcePaths As String, Optional ByVal pvtCurrAFPobjType As Integer = AFP_BPG) As Boolean
        '----------------------------------------------------------------------------------
        'Returns a combined total (sorted and uniqueness enforced) of all required resources
        'Used for both DOCUMENTS requirements and specific pages within a FILE

        'INITIALIZE arrays, etc. if starting from the beginning of a Print Job
        Dim i, pagecount, tmpRefVal As Integer
        ' Walks the file field by field from afpPageOffset and gathers names into the ByRef lists:
        ' included segments and overlays, invoked medium maps, and font names from MCF or MCF1
        ' maps. Each newly seen segment or overlay is located and scanned by a recursive call that
        ' writes into the same lists. Only the outermost call clears the lists, resolves coded
        ' fonts and converts names.
        Dim addedPos As Integer
        Dim docmt_bpg As Integer
        Dim docmt_epg As Integer
        Dim ii, j As Integer
        Dim docIFN As String
        Dim tmp1 As String
        Dim tmpCP As String
        Dim tmpCS As String
        Dim tmpAFPResourceFileName As String
        Dim fieldDATA() As Byte
        Dim readOffset As Long
        Dim vFileLen As Long
        Dim afpFileNum As Integer

        ' A value of 0 is treated as the top-level AFP_BPG case. Clearing happens only there, so
        ' recursive calls made with AFP_BPS or AFP_BMO add to the caller's lists, and the sorted
        ' lookups below keep names unique across levels.
        If pvtCurrAFPobjType = 0 Then pvtCurrAFPobjType = AFP_BPG
        If pvtCurrAFPobjType = AFP_BPG Then
            ReDim reqCFs(0)
            reqCFcount = 0
            ReDim reqCPs(0)
            reqCPcount = 0
            ReDim reqCSs(0)
            reqCScount = 0
            ReDim reqOVs(0)
            reqOVcount = 0
            ReDim reqPSs(0)
            reqPScount = 0
            ReDim reqMMs(0)
            reqMMcount = 0
            ReDim reqCPCS_CPs(0)
            ReDim reqCPCS_CSs(0)
            reqCPCScount = 0
            ReDim tempCPCSarray(0)
            tempCPCScount = 0
        End If

        '######################################
        'SCAN THE AFP INPUT FILE UP TO EOF
        Dim resFound As Boolean
        Dim actReadOffsetMIN As Long = afpPageOffset
        ' An offset below 1 is raised to 1, so 0 or a negative value scans from the first
        ' position.
        If actReadOffsetMIN < 1 Then actReadOffsetMIN = 1 'use default starting point if NONE!
        ' From here on any runtime error jumps to out, which closes the file and returns False.
        ' Recursive calls report failure only through that return value.
        On Error GoTo out
        FileNum_OpenBINARY_ReadOnly(afpFileName, afpFileNum)
        vFileLen = FileNum_GetFileSize(afpFileNum)
        On Error GoTo out

        Dim ipo_IPS_BR_pos As Integer
        Dim ipo_BR() As String
        Dim isfntIncluded As Boolean
        Dim fntlist() As Integer
        Dim currentPTOCAfield() As Integer
        Dim currentPTOCAfontNum As Integer
        ' CFn, CPc and CSc hold the font names per font number, and tmpRefVal is their highest
        ' valid index (-1 while nothing is mapped). fntlist holds the font numbers used on the
        ' current page, with i as its count.
        Dim CFn() As String
        Dim CPc() As String
        Dim CSc() As String
        Dim ubound_pgF_pos As Integer

        tmp1 = ""
        tmpAFPResourceFileName = ""
        docmt_bpg = 0
        docmt_epg = 0
        ReDim ipo_BR(0)
        isfntIncluded = False
        ReDim fntlist(0)
        ReDim currentPTOCAfield(0)
        ReDim CFn(0)
        ReDim CPc(0)
        ReDim CSc(0)
        tmpCP = ""
        docIFN = ""
        tmpCS = ""
        ' caCF, caCP, caCS and caCV receive the arrays rebuilt by the MCF readers on each map
        ' field.
        Dim caCF(0) As String
        Dim caCP(0) As String
        Dim caCS(0) As String
        Dim caCV(0) As Double
        tmpRefVal = -1
        Dim tmpFieldType, tmpTripletCount As Integer

        While actReadOffsetMIN < vFileLen

            AFPfile_ReadField("", actReadOffsetMIN, tmpFieldType, tmpTripletCount, afpFileNum)

            ' tmpTripletCount serves as the length of the whole field: it sizes the buffer and
            ' advances the offset. A value below 1, or one that runs past the end of the file,
            ' ends the scan.
            If tmpTripletCount < 1 Or tmpTripletCount > vFileLen - actReadOffsetMIN + 1 Then
                Exit While
            End If

            Select Case tmpFieldType

                Case AFP_EPG
                    ' At top level an end-page field stops the scan after NumPagesToRead pages
                    ' when that is positive. With 2, the first EPG sees pagecount 1 and continues,
                    ' and the second sees 2 and stops. Inside a segment or overlay scan, the first
                    ' end-page field ends it.
                    If pvtCurrAFPobjType = AFP_BPG Then
                        If pagecount >= NumPagesToRead And NumPagesToRead > 0 Then
                            Exit While
                        End If
                    Else
                        Exit While
                    End If


                Case AFP_EPS
                    ' A recursive page-segment scan ends at its end-segment field.
                    If pvtCurrAFPobjType = AFP_BPS Then
                        Exit While
                    End If

                Case AFP_EMO
                    ' A recursive overlay scan ends at its end-overlay field.
                    If pvtCurrAFPobjType = AFP_BMO Then
                        Exit While
                    End If


                Case AFP_IPS
                    ReDim fieldDATA(tmpTripletCount - 1)
                    ' The include-segment field is read into fieldDATA and its name taken into
                    ' tmp1; the 0 literals passed for the offsets discard those outputs.
                    FileNum_Binary_GetBytes(afpFileNum, actReadOffsetMIN, -1, fieldDATA)
                    AFP_GetIPSinfo_Bytes(fieldDATA, tmp1, 0, 0)
                    ' A segment not yet listed is added even when it cannot be located, so a
                    ' missing one is looked up only once. When found, its contents are scanned
                    ' with AFP_BPS and returnASCIInames False, so names stay unconverted until the
                    ' top level converts everything.
                    If ArraySsorted_FindItem(reqPSs, reqPScount, tmp1, CompareMethod.Binary) = -1 Then
                        resFound = AFPread_GetResourceInfo_EBCDIC(afpFileName, tmp1, tmpAFPResourceFileName, readOffset, 0, ExternalResourcePaths)
                        ArraySsorted_AddItem(reqPSs, reqPScount, tmp1, True)
                        If resFound Then
                            AFPread_GetPageRequirements_PRV(tmpAFPResourceFileName, readOffset, NumPagesToRead, reqCFs, reqCFcount, reqCPs, reqCPcount, reqCSs, reqCScount, reqOVs, reqOVcount, reqPSs, reqPScount, reqMMs, reqMMcount, reqCPCS_CPs, reqCPCS_CSs, reqCPCScount, tempCPCSarray, tempCPCScount, False, onlyFontsInUse, ExternalResourcePaths, AFP_BPS)
                        End If
                    End If


                Case AFP_IPO
                    ReDim fieldDATA(tmpTripletCount - 1)
                    FileNum_Binary_GetBytes(afpFileNum, actReadOffsetMIN, -1, fieldDATA)
                    AFP_GetIPOinfo_Bytes(fieldDATA, tmpTripletCount, tmp1, 0, 0, 0)
                    ' Overlays follow the same once-only rule as segments, and a located overlay
                    ' is scanned with AFP_BMO so that its end-overlay or end-page field stops the
                    ' recursive call.
                    If ArraySsorted_FindItem(reqOVs, reqOVcount, tmp1, CompareMethod.Binary) = -1 Then
                        resFound = AFPread_GetResourceInfo_EBCDIC(afpFileName, tmp1, tmpAFPResourceFileName, readOffset, 0, ExternalResourcePaths)
                        ArraySsorted_AddItem(reqOVs, reqOVcount, tmp1, True)
                        If resFound Then
                            AFPread_GetPageRequirements_PRV(tmpAFPResourceFileName, readOffset, NumPagesToRead, reqCFs, reqCFcount, reqCPs, reqCPcount, reqCSs, reqCScount, reqOVs, reqOVcount, reqPSs, reqPScount, reqMMs, reqMMcount, reqCPCS_CPs, reqCPCS_CSs, reqCPCScount, tempCPCSarray, tempCPCScount, False, onlyFontsInUse, ExternalResourcePaths, AFP_BMO)
                        End If
                    End If


                Case AFP_BPG

                    'UPDATE THE REQUIREMENTS SETS WITH ALL AVAILABLE FONT INFO FOR THIS PAGE
                    If Not (onlyFontsInUse) Then
                        For j = 0 To tmpRefVal
                            If Not (CFn(j) = "") Then ArraySsorted_AddItem(reqCFs, reqCFcount, CFn(j), True)
                            If Not (CSc(j) = "") Then ArraySsorted_AddItem(reqCSs, reqCScount, CSc(j), True)
                            If Not (CPc(j) = "") Then ArraySsorted_AddItem(reqCPs, reqCPcount, CPc(j), True)
                            'collect pgCPCSarray() data
                            If CFn(j) = "" And (Not (CSc(j) = "")) And (Not (CPc(j) = "")) Then
                                addedPos = ArraySsorted_AddItem(tempCPCSarray, tempCPCScount, CPc(j) & ":" & CSc(j), True)
                                If addedPos <> -1 Then
                                    ReDim Preserve reqCPCS_CPs(reqCPCScount)
                                    ReDim Preserve reqCPCS_CSs(reqCPCScount)
                                    reqCPCS_CPs(reqCPCScount) = CPc(j)
                                    reqCPCS_CSs(reqCPCScount) = CSc(j)
                                    reqCPCScount = reqCPCScount + 1
                                End If
                            End If
                        Next j
                    Else
                        For j = 0 To i - 1
                            If fntlist(j) <= tmpRefVal Then
                                If Not (CFn(fntlist(j)) = "") Then ArraySsorted_AddItem(reqCFs, reqCFcount, CFn(fntlist(j)), True)
                                If Not (CSc(fntlist(j)) = "") Then ArraySsorted_AddItem(reqCSs, reqCScount, CSc(fntlist(j)), True)
                                If Not (CPc(fntlist(j)) = "") Then ArraySsorted_AddItem(reqCPs, reqCPcount, CPc(fntlist(j)), True)
                                'collect pgCPCSarray() data
                                If CFn(fntlist(j)) = "" And (Not (CSc(fntlist(j)) = "")) And (Not (CPc(fntlist(j)) = "")) Then
                                    addedPos = ArraySsorted_AddItem(tempCPCSarray, tempCPCScount, CPc(fntlist(j)) & ":" & CSc(fntlist(j)), True)
                                    If addedPos <> -1 Then
                                        ReDim Preserve reqCPCS_CPs(reqCPCScount)
                                        ReDim Preserve reqCPCS_CSs(reqCPCScount)
                                        reqCPCS_CPs(reqCPCScount) = CPc(fntlist(j))
                                        reqCPCS_CSs(reqCPCScount) = CSc(fntlist(j))
                                        reqCPCScount = reqCPCScount + 1
                                    End If
                                End If
                            End If
                        Next j
                    End If

                    ' pagecount counts begin-page fields, so with NumPagesToRead 3 a fourth BPG
                    ' would end the scan before reading its page. fntlist is then emptied so font
                    ' use is tracked per page, while CFn, CPc and CSc keep earlier mappings.
                    pagecount = pagecount + 1
                    If pagecount > NumPagesToRead And NumPagesToRead > 0 Then
                        Exit While
                    End If
                    ReDim fntlist(0) : i = 0
                    ' Calling DoEvents every tenth page lets the application process its messages
                    ' during a long scan.
                    If pagecount Mod 10 = 0 Then Application.DoEvents()

                    ReDim fieldDATA(tmpTripletCount - 1)
                    FileNum_Binary_GetBytes(afpFileNum, actReadOffsetMIN, -1, fieldDATA)
                    ' AFP_GetBPGinfo_Bytes fills tmp1 with a medium map name and sets docmt_bpg
                    ' and docmt_epg. When docmt_bpg is below 1 and docmt_epg is positive,
                    ' docmt_bpg takes docmt_epg's value before it is passed on.
                    AFP_GetBPGinfo_Bytes(fieldDATA, tmpTripletCount, "", tmp1, docmt_bpg, docmt_epg)
                    If docmt_bpg < 1 And docmt_epg > 0 Then docmt_bpg = docmt_epg

                    If tmp1 <> "" Then
                        'tmp1 -string holding Map Medium name that this Begin Page Group refers to
                        If ArraySsorted_FindItem(reqMMs, reqMMcount, tmp1, CompareMethod.Binary) = -1 Then
                            resFound = AFPread_GetResourceInfo_EBCDIC(afpFileName, tmp1, tmpAFPResourceFileName, readOffset, 0, ExternalResourcePaths)
                            ArraySsorted_AddItem(reqMMs, reqMMcount, tmp1, True)
                            If resFound Then
                                AFPread_GetMediumMapInfo(tmpAFPResourceFileName, readOffset, docmt_bpg, 0, 0, 0, 0, 0, 0, 0, 0, False, 0, isfntIncluded, 0, ipo_BR, ipo_IPS_BR_pos, 0, -1)
                                For ii = 0 To ipo_IPS_BR_pos - 1
                                    resFound = AFPread_GetResourceInfo_EBCDIC(afpFileName, ipo_BR(ii), tmpAFPResourceFileName, readOffset, 0, ExternalResourcePaths)
                                    If resFound Then
                                        AFPread_GetPageRequirements_PRV(tmpAFPResourceFileName, readOffset, NumPagesToRead, reqCFs, reqCFcount, reqCPs, reqCPcount, reqCSs, reqCScount, reqOVs, reqOVcount, reqPSs, reqPScount, reqMMs, reqMMcount, reqCPCS_CPs, reqCPCS_CSs, reqCPCScount, tempCPCSarray, tempCPCScount, False, onlyFontsInUse, ExternalResourcePaths, AFP_BMO)
                                        readOffset = readOffset
                                    End If
                                Next ii
                            End If
                        End If
                    End If

                ' Same medium map handling as in the begin-page case, except that
                ' AFPread_GetMediumMapInfo receives 0 instead of docmt_bpg and the open file
                ' number instead of -1.
                Case AFP_IMM
                    ReDim fieldDATA(tmpTripletCount - 1)
                    FileNum_Binary_GetBytes(afpFileNum, actReadOffsetMIN, -1, fieldDATA)
                    AFP_GetIMMinfo_Bytes(fieldDATA, tmp1)
                    If tmp1 <> "" Then
                        'tmp1 -string holding Map Medium name that this Include Medium Map refers to
                        If ArraySsorted_FindItem(reqMMs, reqMMcount, tmp1, CompareMethod.Binary) = -1 Then
                            resFound = AFPread_GetResourceInfo_EBCDIC(afpFileName, tmp1, tmpAFPResourceFileName, readOffset, 0, ExternalResourcePaths)
                            ArraySsorted_AddItem(reqMMs, reqMMcount, tmp1, True)
                            If resFound Then
                                AFPread_GetMediumMapInfo(tmpAFPResourceFileName, readOffset, 0, 0, 0, 0, 0, 0, 0, 0, 0, False, 0, isfntIncluded, 0, ipo_BR, ipo_IPS_BR_pos, 0, afpFileNum)
                                For ii = 0 To ipo_IPS_BR_pos - 1
                                    resFound = AFPread_GetResourceInfo_EBCDIC(afpFileName, ipo_BR(ii), tmpAFPResourceFileName, readOffset, 0, ExternalResourcePaths)
                                    If resFound Then
                                        resFound = AFPread_GetPageRequirements_PRV(tmpAFPResourceFileName, readOffset, NumPagesToRead, reqCFs, reqCFcount, reqCPs, reqCPcount, reqCSs, reqCScount, reqOVs, reqOVcount, reqPSs, reqPScount, reqMMs, reqMMcount, reqCPCS_CPs, reqCPCS_CSs, reqCPCScount, tempCPCSarray, tempCPCScount, False, onlyFontsInUse, ExternalResourcePaths, AFP_BMO)
                                        readOffset = readOffset
                                    End If
                                Next ii
                            End If
                        End If
                    End If


                Case AFP_MCF, AFP_MCF1
                    ReDim fieldDATA(tmpTripletCount - 1)
                    FileNum_Binary_GetBytes(afpFileNum, actReadOffsetMIN, -1, fieldDATA)
                    ' MCF and MCF1 fields are parsed by different readers into the same ca arrays.
                    ' ubound_pgF_pos comes back as the highest font number they hold.
                    If tmpFieldType = AFP_MCF Then
                        AFP_GetMCFinfo_Bytes(fieldDATA, tmpTripletCount, caCF, caCP, caCS, caCV, 0, ubound_pgF_pos)
                    Else
                        AFP_GetMCF1info_Bytes(fieldDATA, tmpTripletCount, caCF, caCP, caCS, 0, ubound_pgF_pos)
                    End If

                    ' The font arrays only ever grow: they are extended when this map's highest
                    ' font number exceeds tmpRefVal, and the earlier entries are kept.
                    If ubound_pgF_pos > tmpRefVal Then
                        '(re)set bounds of Font arrays
                        ReDim Preserve CFn(ubound_pgF_pos)
                        ReDim Preserve CPc(ubound_pgF_pos)
                        ReDim Preserve CSc(ubound_pgF_pos)
                        tmpRefVal = ubound_pgF_pos
                    End If
                    'pull in set of fonts defined by MCF or MCF1
                    For j = 0 To ubound_pgF_pos
                        ' Only non-blank entries are copied, so a font number left blank by this
                        ' map keeps what an earlier map put there. A negative ubound_pgF_pos
                        ' copies nothing.
                        If Not (caCF(j) = "") Or Not (caCP(j) = "") Or Not (caCS(j) = "") Then
                            'only "add" entries containing data
                            CFn(j) = caCF(j)
                            CPc(j) = caCP(j)
                            CSc(j) = caCS(j)
                        End If
                    Next j


                Case AFP_PTX
                    'PTX (character strings) - can reference / change fonts mid-stream!!!
                    If onlyFontsInUse Then
                        ReDim fieldDATA(tmpTripletCount - 1)
                        FileNum_Binary_GetBytes(afpFileNum, actReadOffsetMIN, -1, fieldDATA)
                        AFP_GetPTXinfo_FontNumArray_Bytes(fieldDATA, tmpTripletCount, currentPTOCAfield, currentPTOCAfontNum)
                        ArrayLsorted_AddArrayL(fntlist, i, currentPTOCAfield, True)
                    End If

            End Select

            ' Every field, handled or not, is skipped by its full length to reach the next field
            ' header.
            actReadOffsetMIN = actReadOffsetMIN + tmpTripletCount

        End While
        '####################################################################
        '##### Fill up ReqSets()'s with rest of page-level Font info #############
        '####################################################################
        If Not (onlyFontsInUse) Then
            For j = 0 To tmpRefVal
                If Not (CFn(j) = "") Then ArraySsorted_AddItem(reqCFs, reqCFcount, CFn(j), True)
                If Not (CPc(j) = "") Then ArraySsorted_AddItem(reqCPs, reqCPcount, CPc(j), True)
                If Not (CSc(j) = "") Then ArraySsorted_AddItem(reqCSs, reqCScount, CSc(j), True)
                'collect pgCPCSarray() data
                If CFn(j) = "" And (Not (CSc(j) = "")) And (Not (CPc(j) = "")) Then
                    addedPos = ArraySsorted_AddItem(tempCPCSarray, tempCPCScount, CPc(j) & ":" & CSc(j), True)
                    If addedPos <> -1 Then
                        ReDim Preserve reqCPCS_CPs(reqCPCScount)
                        ReDim Preserve reqCPCS_CSs(reqCPCScount)
                        reqCPCS_CPs(reqCPCScount) = CPc(j)
                        reqCPCS_CSs(reqCPCScount) = CSc(j)
                        reqCPCScount = reqCPCScount + 1
                    End If
                End If
            Next j
        Else
            For j = 0 To i - 1
                If fntlist(j) <= tmpRefVal Then
                    If Not (CFn(fntlist(j)) = "") Then ArraySsorted_AddItem(reqCFs, reqCFcount, CFn(fntlist(j)), True)
                    If Not (CPc(fntlist(j)) = "") Then ArraySsorted_AddItem(reqCPs, reqCPcount, CPc(fntlist(j)), True)
                    If Not (CSc(fntlist(j)) = "") Then ArraySsorted_AddItem(reqCSs, reqCScount, CSc(fntlist(j)), True)
                    'collect pgCPCSarray() data
                    If CFn(fntlist(j)) = "" And (Not (CSc(fntlist(j)) = "")) And (Not (CPc(fntlist(j)) = "")) Then
                        addedPos = ArraySsorted_AddItem(tempCPCSarray, tempCPCScount, CPc(fntlist(j)) & ":" & CSc(fntlist(j)), True)
                        If addedPos <> -1 Then
                            ReDim Preserve reqCPCS_CPs(reqCPCScount)
                            ReDim Preserve reqCPCS_CSs(reqCPCScount)
                            reqCPCS_CPs(reqCPCScount) = CPc(fntlist(j))
                            reqCPCS_CSs(reqCPCScount) = CSc(fntlist(j))
                            reqCPCScount = reqCPCScount + 1
                        End If
                    End If
                End If
            Next j
        End If

        ' Only the top-level call resolves each listed coded font to code page and character set
        ' names. A font found in the file being read is read through the already open file number;
        ' one found elsewhere is read with True and -1.
        If pvtCurrAFPobjType = AFP_BPG Then
            ' For AFP_BPG only: look up each coded font and add its CP & CS names...
            For j = 0 To reqCFcount - 1
                '##GET AFPresource DETAILS
                resFound = AFPread_GetResourceInfo_EBCDIC(afpFileName, reqCFs(j), tmpAFPResourceFileName, readOffset, 0, ExternalResourcePaths)
                If resFound Then
                    Dim tcp, tcs As Double
                    tcp = 0.0 : tcs = 0.0
                    If tmpAFPResourceFileName = afpFileName Then
                        'Get info from ALREADY OPEN AFP FILE
                        resFound = AFPread_GetCodedFontInfo(tmpAFPResourceFileName, reqCFs(j), tmpCP, tmpCS, tcp, tcs, False, readOffset, afpFileNum)
                    Else
                        'Get info from SEPARATE (included) RESOURCE FILE
                        resFound = AFPread_GetCodedFontInfo(tmpAFPResourceFileName, reqCFs(j), tmpCP, tmpCS, tcp, tcs, True, readOffset, -1)
                    End If

                    If resFound Then
                        ArraySsorted_AddItem(reqCPs, reqCPcount, tmpCP, True)
                        ArraySsorted_AddItem(reqCSs, reqCScount, tmpCS, True)
                    End If
                End If
            Next j
        End If

        ' Names are converted to ASCII only at the top level, after every recursive scan has
        ' finished. The sorted lists use ArraySsorted_Ebcdic2Ascii, and the paired CP and CS lists
        ' use ArrayS_Ebcdic2Ascii.
        If returnASCIInames Then
            If pvtCurrAFPobjType = AFP_BPG Then
                ArraySsorted_Ebcdic2Ascii(reqCFs, True)
                ArraySsorted_Ebcdic2Ascii(reqCPs, True)
                ArraySsorted_Ebcdic2Ascii(reqCSs, True)
                ArraySsorted_Ebcdic2Ascii(reqOVs, True)
                ArraySsorted_Ebcdic2Ascii(reqPSs, True)
                ArraySsorted_Ebcdic2Ascii(reqMMs, True)
                ArrayS_Ebcdic2Ascii(reqCPCS_CPs, True)
                ArrayS_Ebcdic2Ascii(reqCPCS_CSs, True)
            End If
        End If

        ' The file opened by this call is closed on both the normal path and the error path. Each
        ' recursive call opens and closes its own file number.
        FileNum_Close(afpFileNum)
        Return True

out:
        ' Reached only through On Error GoTo out; the lists keep whatever was gathered before the
        ' error.
        FileNum_Close(afpFileNum)
        Return False

    End Function

    '----------------------------------------------------------------------------------
    'ArrayLsorted_FindItemPos - returns position of value in array (or next higher value).
    '----------------------------------------------------------------------------------
    Private Function ArrayLsorted_FindItemPos(ByRef lngArray() As Integer, ByVal lngArrayItemCount As Integer, ByVal lngToFindPos As Integer) As Integer
        ' Binary search over the first lngArrayItemCount entries. It returns the index of the
        ' value or the position where it would be inserted; an undimensioned array or a count
        ' below 1 returns 0.
        Dim lowBound As Integer = 0
        Dim upBound As Integer = -1
        On Error Resume Next
        lowBound = LBound(lngArray, 1)
        upBound = UBound(lngArray, 1)
        On Error GoTo 0
        If upBound < lowBound Then
            ArrayLsorted_FindItemPos = 0
            Exit Function
        End If
        If lngArrayItemCount < 1 Then
            ArrayLsorted_FindItemPos = 0
            Exit Function
        End If
        Dim midPos As Integer
        Dim lo As Integer
        Dim hi As Integer
        lo = lowBound
        hi = (lngArrayItemCount - 1) + lowBound
        Do
            midPos = CInt(Fix((hi + lo) / 2))
            Dim cmp As Integer
            If lngArray(midPos) > lngToFindPos Then
                cmp = -1
            ElseIf lngArray(midPos) < lngToFindPos Then
                cmp = 1
            Else
                cmp = 0
            End If
            ' lo moves past midPos, and hi moves onto midPos, so hi always sits on a value known
            ' to be larger. The search ends when lo passes hi (the value is larger than all
            ' entries) or when hi meets lo.
            If cmp = 1 Then
                lo = midPos + 1
                If lo > hi Then
                    midPos = lo
                    Exit Do
                End If
            ElseIf cmp = -1 Then
                hi = midPos
                If hi = lo Then Exit Do
            ElseIf cmp = 0 Then
                Exit Do
            End If
        Loop
        ' With {10, 20, 30}: 25 returns 2, the slot of 30; 15 returns 1; 20 returns 1; 35 returns
        ' 3, one past the last entry; and 5 returns 0.
        ArrayLsorted_FindItemPos = midPos
    End Function


    '----------------------------------------------------------------------------------
    'AFPread_GetResourceInfo_ASCII - Search AFP FILE, its Include Resource files (if any), and
    '                                the default Resource path(s) for a SPECIFIC ASCII-named resource.
    'INPUTS: afpFileName - current AFP filename for searching included resources files
    '        afpResourceName - name of resource to find
    'OUTPUTS:  afpResourceFileName - filename of AFP file containing the resource
    '          afpResourceOffset - offset of resource within AFP file
    '          afpResourceType - type of resource location
    'RESULT:  TRUE if found
    '         FALSE if not found (afpResourceFileName="", afpResourceOffset=-1, afpResourceType=0)
    '----------------------------------------------------------------------------------
    Public Function AFPread_GetResourceInfo_ASCII(ByVal afpFileName As String, ByVal afpResourceName As String, ByRef afpResourceFileName As String, ByRef afpResourceOffset As Long, ByRef afpResourceType As Integer, ByVal ExternalResourcePaths As String) As Boolean
        Dim result As AFPResource
        ' An empty name fails at once with the not-found outputs, without any search.
        If afpResourceName = "" Then
            afpResourceFileName = ""
            afpResourceOffset = -1
            afpResourceType = 0
            Return False
        End If
        '#########################################################################
        'FIRST, Find all LOCAL support resources listed on the CURRENT FILE ONLY
        '#########################################################################
        result = AFPread_FindResource(afpFileName, afpResourceName, ExternalResourcePaths, True)
        If (result.resOffset > 0) Then
            afpResourceFileName = result.resFileName
            afpResourceOffset = result.resOffset
            afpResourceType = result.resType
            Return True
        End If

        '#########################################################################
        'SECOND, CONVERT & FIND all ebcdic LOCAL support resources listed on the FILE
        '#########################################################################
        afpResourceName = AFP_ascii2ebcdic_String(afpResourceName)

        result = AFPread_FindResource(afpFileName, afpResourceName, ExternalResourcePaths, False)
        If (result.resOffset > 0) Then
            afpResourceFileName = result.resFileName
            afpResourceOffset = result.resOffset
            afpResourceType = result.resType
            Return True
        Else
            afpResourceFileName = ""
            afpResourceOffset = -1
            afpResourceType = 0
            Return False
        End If
    End Function


    '----------------------------------------------------------------------------------
    'AFPread_GetResourceInfo_EBCDIC - Search AFP FILE, its Include Resource files (if any), and
    '                                the default Resource path(s) for a SPECIFIC EBCDIC-named resource.
    'INPUTS: afpFileName - current AFP filename for searching included resources files
    '        afpResourceName - name of resource to find
    'OUTPUTS:  afpResourceFileName - filename of AFP file containing the resource
    '          afpResourceOffset - offset of resource within AFP file
    '          afpResourceType - type of resource location
    'RESULT:  TRUE if found
    '         FALSE if not found (afpResourceFileName="", afpResourceOffset=-1, afpResourceType=0)
    '----------------------------------------------------------------------------------
    Public Function AFPread_GetResourceInfo_EBCDIC(ByVal afpFileName As String, ByVal afpResourceName As String, ByRef afpResourceFileName As String, ByRef afpResourceOffset As Long, ByRef afpResourceType As Integer, ByVal ExternalResourcePaths As String) As Boolean
        Dim result As AFPResource
        If afpResourceName = "" Then
            afpResourceFileName = ""
            afpResourceOffset = -1
            afpResourceType = 0
            Return False
        End If
        '#########################################################################
        'FIRST, Find all LOCAL support resources listed on the CURRENT FILE ONLY
        '#########################################################################
        result = AFPread_FindResource(afpFileName, afpResourceName, ExternalResourcePaths, False)
        If (result.resOffset > 0) Then
            afpResourceFileName = result.resFileName
            afpResourceOffset = result.resOffset
            afpResourceType = result.resType
            Return True
        End If

        '#########################################################################
        'SECOND, CONVERT & FIND the resource by its ASCII name
        '#########################################################################
        afpResourceName = AFP_ebcdic2ascii_String(afpResourceName)

        result = AFPread_FindResource(afpFileName, afpResourceName, ExternalResourcePaths, True)
        If (result.resOffset > 0) Then
            afpResourceFileName = result.resFileName
            afpResourceOffset = result.resOffset
            afpResourceType = result.resType
            Return True
        Else
            afpResourceFileName = ""
            afpResourceOffset = -1
            afpResourceType = 0
            Return False
        End If
    End Function


    '----------------------------------------------------------------------------------
    'AFPresource_AddToArray - core function used to add information to stack of RESOURCE information
    '                         (This information is collected as AFP files are read in-GetResources_PRV etc.).
    'INPUTS: resName - string holding internal resource name
    '        currentAFPfilename - string holding name of current AFP file to which the resource belongs
    '        resFileName - string holding name of resource file
    '        resOffset - long value >0 which holds the start offset within the resource file
    '        resObjType - type of object resource: Coded Font, PagSeg etc (at GetResources_PRV).
    '----------------------------------------------------------------------------------
    Private Function AFPread_AddResToArray(ByVal currentAFPfilename As String, ByVal resName As String, ByVal resFileName As String, ByVal resOffset As Long, ByVal resObjType As Integer) As Boolean
        ' The cache belongs to one file at a time. A different file name, compared without regard
        ' to case, empties it before the new entry is added, so entries from several files are
        ' never mixed.
        If StrComp(currentAFPfilename, AFPread_RES_CurrentFN, vbTextCompare) <> 0 Then
            'Reinitialize arrays (if different AFP file being processed...)
            On Error Resume Next
            ReDim AFPread_RES_Array(0)
            AFPread_RES_Count = 0
            AFPread_RES_CurrentFN = currentAFPfilename
            On Error GoTo 0
        End If

        ArrayAFPresSorted_AddItem(AFPread_RES_Array, AFPread_RES_Count, resName, resFileName, resOffset, resObjType, True)
    End Function

    '----------------------------------------------------------------------------
    ' PURPOSE: Access components of AFP Triplets
    '
    Private Sub AFPtrip_GetMMPinfo_Bytes(ByRef afpFieldData() As Byte, ByVal mmpTripletPos As Integer, ByRef mmpPageNumber As Integer)
        ' The page number is built from the four bytes at +2 through +5 of the triplet that begins
        ' at mmpTripletPos.
        mmpPageNumber = AFP_4BytesToLONG(afpFieldData(mmpTripletPos + 2), afpFieldData(mmpTripletPos + 3), afpFieldData(mmpTripletPos + 4), afpFieldData(mmpTripletPos + 5), 0, False)
    End Sub
    Private Sub AFPtrip_GetPPIinfo_Bytes(ByRef afpFieldData() As Byte, ByVal ppiTripletPos As Integer, ByRef ppiPGPrgIndex As Integer)
        ' Only the single byte at +2 is used, so the index lies between 0 and 255.
        ppiPGPrgIndex = AFP_4BytesToLONG(0, 0, 0, afpFieldData(ppiTripletPos + 2), 0, False)
    End Sub
    Private Sub AFPtrip_GetODTinfo_Bytes(ByRef afpFieldData() As Byte, ByVal odtTripletPos As Integer, ByRef objDate As String, ByRef objTime As String)
        'Converts OBJECT creation date & time data from the triplet into working date & time strings
        Dim CC As Integer
        Dim YY As Integer
        Dim DDD As Integer
        Dim hh As Integer
        Dim mm As Integer
        Dim ss As Integer
        Dim TMPm As Integer
        Dim TMPs As Integer
        Dim TMPd As Integer
        ' The century byte is special-cased: &H40 gives 19, and any other value has &HDC
        ' subtracted.
        TMPd = afpFieldData(odtTripletPos + 3)  '"CC"
        If TMPd = &H40 Then
            CC = 19
        Else
            CC = TMPd - &HDC
        End If
        TMPd = afpFieldData(odtTripletPos + 4)  '"YY"
        TMPs = afpFieldData(odtTripletPos + 5)
        ' Every other date and time digit is one byte minus &HF0. So bytes &HF2 and &HF4 give the
        ' year 24, and the three day bytes &HF0, &HF3, &HF2 give day 32.
        TMPd = TMPd - &HF0
        TMPs = TMPs - &HF0
        YY = TMPd * 10 + TMPs
        TMPd = afpFieldData(odtTripletPos + 6) '"DDD"
        TMPm = afpFieldData(odtTripletPos + 7)
        TMPs = afpFieldData(odtTripletPos + 8)
        TMPd = TMPd - &HF0
        TMPm = TMPm - &HF0
        TMPs = TMPs - &HF0
        DDD = TMPd * 100 + TMPm * 10 + TMPs

        TMPd = afpFieldData(odtTripletPos + 9) '"HH"
        TMPs = afpFieldData(odtTripletPos + 10)
        TMPd = TMPd - &HF0
        TMPs = TMPs - &HF0
        hh = TMPd * 10 + TMPs
        TMPd = afpFieldData(odtTripletPos + 11) '"MM"
        TMPs = afpFieldData(odtTripletPos + 12)
        TMPd = TMPd - &HF0
        TMPs = TMPs - &HF0
        mm = TMPd * 10 + TMPs
        TMPd = afpFieldData(odtTripletPos + 13) '"SS"
        TMPs = afpFieldData(odtTripletPos + 14)
        TMPd = TMPd - &HF0
        TMPs = TMPs - &HF0
        ss = TMPd * 10 + TMPs
        'POPULATE the combined info AFP field data as String
        objDate = MODCAdate_CCYYDDD_2_DateString(CC, YY, DDD)
        objTime = Format(hh, "00") & ":" & Format(mm, "00") & ":" & Format(ss, "00")
    End Sub


End Class
