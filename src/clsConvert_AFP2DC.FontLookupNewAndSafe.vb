Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Partial Friend Class clsConvert_AFP2DC
    
    ''' <summary>
    ''' Builds an AFPfont record for a font named either by a coded font or directly by a code page
    ''' and character set. The code page supplies the list of characters, and a scan of the
    ''' character set's structured fields supplies the metrics and the raster pattern locations.
    ''' Fonts already cached for the current resource file are returned straight from that cache.
    ''' Unlike the _SAFE variant, a GCGID that appears at several code page entries gives its
    ''' metrics and pattern to every one of those entries, not only to the first.
    ''' </summary>
    Private Function AFP2DC_GetAFPfont_FromFontName_NEW( _
        ByVal afpFileName As String, _
        ByVal openAFPfileNumber As Integer, _
        Optional ByVal afpCodedFontName As String = "", _
        Optional ByVal afpCodePageName As String = "", _
        Optional ByVal afpCharSetName As String = "", _
        Optional ByVal afpOutlinePtSize As Double = 0, _
        Optional ByVal ExternalResourcePaths As String = "" _
        ) As AFPfont
        
        
        Dim FNTinfo_fileName As String
        Dim FNTinfo_filePosition As Long
        Dim FNTinfo_openFileNumber As Integer
        
        Dim FNMinfo_rowCount As Integer
        Dim FNMinfo_columnCount As Integer
        Dim FNMinfo_dataBytes As Long
        
        Dim FNCinfo_maxH As Integer
        Dim FNCinfo_maxW As Integer
        Dim FNCinfo_dpiX As Integer
        Dim FNCinfo_dpiY As Integer
        Dim FNCinfo_fntTechnology As Byte
        Dim FNCinfo_patAlign As Integer
        Dim FNCinfo_ResN As Byte
        Dim FNCinfo_PtsPerEm As Double
        Dim FNCinfo_SpecialValue As Double
        Dim FNCinfo_resHi As Integer
        Dim FNCinfo_resLo As Integer
        
        Dim FNIinfo_incrm As Integer
        Dim FNIinfo_ascnd As Integer
        Dim FNIinfo_Dcdr As Integer
        Dim FNIinfo_CHidx As Integer
        Dim FNIinfo_aSpce As Integer
        Dim FNIinfo_bSpce As Integer
        Dim FNIinfo_cSpce As Integer
        Dim FNIinfo_bLoff As Integer
        
        Dim FNOinfo_spaceInc As Integer
        Dim FNOinfo_FNIidx As Integer
        Dim FNOinfo_charInc As Integer
        Dim FNOinfo_ascnd As Integer
        Dim FNOinfo_bLoff As Integer
        Dim FNOinfo_Dcdr As Integer
        
        Dim FNGinfo_Bytes As Long
        
        Dim FNDinfo_facename As String
        Dim FNDinfo_PtSize As Double
        
        Dim FNPinfo_ULpos As Integer
        Dim FNPinfo_ULwidth As Double
        
        Dim fontValues As AFPfont
        Dim theFNIindexBufferSize As Integer
        Dim theFNIindexData() As Byte
        
        Dim FNIgcgidBufferSize As Integer
        Dim FNIgcgidBuffers() As String
        Dim FNIindexCount As Integer
        Dim FNIindexesCount As Integer
        
        Dim FNMrep As Integer
        
        Dim FNIidxBufferSize As Integer
        Dim FNIidxBuffers() As Integer
        
        Dim FNMrowRepeats() As Integer
        
        Dim readerPosition As Long
        Dim readerLimit As Long
        Dim afpFileNumber As Integer
        Dim ok As Boolean
        Dim TRNfound As Boolean, FNMfound As Boolean
        Dim TripCount As Integer, IndexCount As Integer
        Dim charIndex As Integer
        Dim tempCS() As Integer
        Dim tempCSidx As Integer
        Dim TRNstartPos As Long
        Dim TRNfnc As Boolean
        Dim TRNrereads As Integer
        Dim FNcharScanStartPos As Long
        Dim FNIresRAW As String
        Dim FNIunitBase As Integer
        Dim FNMdDataBytes As Long
        Dim FNMidx As Integer
        
        Dim FieldID As Integer
        Dim FieldLength As Integer
        Dim FieldBuffer() As Byte
        Dim uniqueCharacterIDs() As String
        Dim var As Integer
        
        Dim begEF As Object
        Dim begG95 As Object
        Dim begG94 As Object
        
        Dim theFNX() As Long
        Dim theFNG() As Integer
        Dim FNGcount As Integer
        
        Dim tempAFPfont As AFPfont
        Dim res As Boolean
        Dim ix As Integer
        
        Dim filesExist As Boolean
        
        ' Starting from the empty defaults means every early return still hands back a record with
        ' a 65536-entry Chars array, fntFontName "UNKNOWN" unless it is set below, DefaultCharVal
        ' and SpaceCharVal &H20, and SpaceCharInc -1.
        Call AFP2DC_GetEmptyAFPfont(tempAFPfont)
        
        Dim FQNx As Integer
        
        ' The AFPread_RES_AFPfonts cache is consulted only when the request is for the file it was
        ' filled from, with file names compared case-insensitively. Names are matched after
        ' removing Chr(255) padding, converting from EBCDIC and trimming, with a case-sensitive
        ' compare. The cached entry is copied and only its outline point size is replaced by the
        ' caller's value.
        If StrComp(afpFileName, AFPread_RES_CurrentFN, vbTextCompare) = 0 Then
            Dim codedFontNameString As String
            codedFontNameString = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(afpCodedFontName, Chr(255), "")))
            If AFPread_RES_AFPfontCount > 0 Then
                For ix = 0 To AFPread_RES_AFPfontCount - 1
                    If StrComp(AFPread_RES_AFPfonts(ix).fntFontName, codedFontNameString, vbBinaryCompare) = 0 Then
                        tempAFPfont = AFPread_RES_AFPfonts(ix)
                        tempAFPfont.mcfOutlinePointSize = afpOutlinePtSize
                        AFP2DC_GetAFPfont_FromFontName_NEW = tempAFPfont
                        Exit Function
                    End If
                Next
            End If
        End If
        
        ' internalID joins the raw names exactly as passed in, before any coded font lookup below
        ' replaces the code page and character set names.
        tempAFPfont.internalID = afpCodedFontName & afpCodePageName & afpCharSetName
        
        Dim cfStr As String = ""
        FNTinfo_fileName = ""
        Dim cpStr As String = ""
        Dim cpFileName As String = ""
        Dim csStr As String = ""
        Dim csFileName As String = ""
        
        ' When a coded font is named, its resource is located first. The code page and character
        ' set names stored in it replace the ones passed in, but only when reading it succeeds;
        ' otherwise the caller's names stay in use.
        If Len(afpCodedFontName) Then
            res = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, _
                                                        afpCodedFontName, _
                                                        FNTinfo_fileName, _
                                                        FNTinfo_filePosition, _
                                                        0, _
                                                        ExternalResourcePaths)
                                                        
            If res Then
                
                cfStr = afpCodedFontName
                
                ' The caller's open file number is reused only when the coded font lives in the
                ' request file; otherwise -1 is passed.
                If FNTinfo_fileName = afpFileName Then
                    FNTinfo_openFileNumber = openAFPfileNumber
                Else
                    FNTinfo_openFileNumber = -1
                End If
                
                res = modAFP.AFPread_GetCodedFontInfo(FNTinfo_fileName, _
                                                        afpCodedFontName, _
                                                        cpStr, _
                                                        csStr, _
                                                        0, 0, _
                                                        True, _
                                                        FNTinfo_filePosition, _
                                                        FNTinfo_openFileNumber)
                If res Then
                    afpCodePageName = cpStr
                    afpCharSetName = csStr
                End If
                
            End If
        End If
        
        Dim cpPosition As Long
        
        Dim csPosition As Long
        
        ' The Boolean results of these two lookups are not checked here. Instead, the
        ' empty-file-name test below decides whether the font can be built, since both file names
        ' start as empty strings.
        res = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, _
                                                    afpCodePageName, _
                                                    cpFileName, _
                                                    cpPosition, _
                                                    0, _
                                                    ExternalResourcePaths)
        
        res = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, _
                                                    afpCharSetName, _
                                                    csFileName, _
                                                    csPosition, _
                                                    0, _
                                                    ExternalResourcePaths)
        
        ' fntFontName prefers the coded font name and falls back to the character set name. Both
        ' are cleaned the same way as for the cache lookup.
        If Len(afpCodedFontName) Then
            tempAFPfont.fntFontName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(afpCodedFontName, Chr(255), "")))
        Else
            tempAFPfont.fntFontName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(afpCharSetName, Chr(255), "")))
        End If
        tempAFPfont.mcfOutlinePointSize = afpOutlinePtSize
        
        ' If either the code page or the character set could not be placed in a file, the font is
        ' returned with only its names, internalID and point size set, and no file is opened.
        If Len(csFileName) = 0 Or Len(cpFileName) = 0 Then
            AFP2DC_GetAFPfont_FromFontName_NEW = tempAFPfont
            Exit Function
        End If

        
        cpStr = afpCodePageName
        csStr = afpCharSetName
        
        ReDim uniqueCharacterIDs(0)
        Dim uniqueCharCount As Integer
        Dim thisCharID As String
        Dim thisNewRAW As String
        thisNewRAW = ""
        Dim FNCdefaultChar As Integer
        Dim FNCcharCount As Integer
        Dim allU() As Integer
        Dim spaceCharIndex As Integer
        
        Dim cgcsfileName As String
        cgcsfileName = ""
        Dim cgcsPosition As Long
        Dim prevFileN As Integer
        prevFileN = -1
        ' As with the coded font, the caller's open file number is handed on only when the code
        ' page sits in the request file; otherwise -1 is passed.
        If StrComp(afpFileName, cpFileName, vbTextCompare) = 0 Then
            prevFileN = openAFPfileNumber
        End If
        ' Fills uniqueCharacterIDs with one GCGID string per code page entry, along with the
        ' default character, the index of the space character and the entry count. An index into
        ' uniqueCharacterIDs is the same index used later into tempAFPfont.Chars.
        Call modAFP.AFPread_GetCodePageInfo( _
                cpFileName, _
                cpPosition, _
                uniqueCharacterIDs, _
                thisNewRAW, _
                FNCdefaultChar, _
                0, _
                spaceCharIndex, _
                cgcsfileName, _
                FNCcharCount, _
                prevFileN)
        
        tempAFPfont.DefaultCharVal = FNCdefaultChar
        tempAFPfont.SpaceCharVal = spaceCharIndex
        
        tempAFPfont.CF_FileName = FNTinfo_fileName
        tempAFPfont.CP_FileName = cpFileName
        tempAFPfont.CS_FileName = csFileName
        
        tempAFPfont.mcfOutlinePointSize = afpOutlinePtSize
        
        ' This non-preserving ReDim replaces the 65536-entry array from the empty font with
        ' FNCcharCount + 1 fresh entries, so Chars and uniqueCharacterIDs line up by index.
        ReDim tempAFPfont.Chars(FNCcharCount)
        
        Dim AFPFontSize As Long
        Dim AFPfile As Integer
        
        ' The character set file is opened here only when it differs from the request file;
        ' otherwise the caller's handle is borrowed. The close after the scan uses the same test,
        ' so a borrowed handle is never closed.
        If StrComp(afpFileName, csFileName, vbTextCompare) <> 0 Then
            Call FileNum_OpenBINARY_ReadOnly(csFileName, AFPfile)
        Else
            AFPfile = openAFPfileNumber
        End If
        AFPFontSize = FileNum_GetFileSize(AFPfile)
        ' The scan starts at the character set's resource position and stops at an EFN field or at
        ' the end of the file, whichever comes first.
        readerPosition = csPosition
        
        ReDim FNIgcgidBuffers(0)
buildFont:
            'GET PAGEFONT INFO
        IndexCount = 0
        TripCount = 0
        ' tempCS maps an FNI pattern index (CHidx) to a Chars index, with -1 marking a pattern
        ' index that no character uses. It has 65537 slots (0 to &H10000), and any CHidx outside
        ' that range is ignored when it is filled.
        ReDim tempCS(&H10000)
        
        FNDinfo_facename = ""
            
        FQNx = 0
        For var = 0 To UBound(tempCS)
            tempCS(var) = -1
        Next

        ' For each FNG field in file order, theFNX holds the position 9 bytes past the field's
        ' start and theFNG holds the field's length. Both arrays start with room for 201 entries.
        ReDim theFNX(200)
        ReDim theFNG(200)
            
        TRNfound = False
        FNMfound = False
        
        Dim GCGIDbuffer As String
        Dim GCGIDbufferv2 As String
            
        ' Each pass reads one field header at readerPosition, handles the field, and moves
        ' readerPosition on by FieldLength at the bottom. Branches that jump to readNextField
        ' bypass both the end-of-file test above and that bottom advance, so the position they
        ' leave is exactly where the next header is read.
        Do
            If readerPosition >= AFPFontSize Then Exit Do
readNextField:
            modAFP.AFPfile_ReadField(afpFileName, readerPosition, FieldID, FieldLength, AFPfile)
            ' EFN ends the scan even when more bytes follow in the file.
            If FieldID = &HD3A989 Then  'STRUCTURED FIELD <EFN> End Font
                Exit Do
                
            ElseIf FieldID = &HD3A789 Then  'STRUCTURED FIELD <FNC> Font Control
                ' FieldLength - 1 is the upper bound, so the buffer holds FieldLength bytes.
                ReDim FieldBuffer(FieldLength - 1)
                Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                
                ' FNCinfo_patAlign is kept because FNM data offsets are multiplied by it later. If
                ' an FNM were handled before any FNC, that multiplier would still be 0 and every
                ' pattern offset would come out as 0.
                Call modAFP.AFP_GetFNCinfo_Bytes(FieldBuffer, FieldLength, _
                                                 FNCinfo_maxW, FNCinfo_maxH, FNCinfo_dpiX, FNCinfo_dpiY, FNCinfo_patAlign, _
                                                 0, 0, 0, FNCinfo_resHi, 0, 0, FNCinfo_fntTechnology)
                                        
                tempAFPfont.MaxW = FNCinfo_maxW
                tempAFPfont.MaxH = FNCinfo_maxH
                tempAFPfont.dpiX = FNCinfo_dpiX
                tempAFPfont.dpiY = FNCinfo_dpiY
                
                tempAFPfont.fntTechnology = FNCinfo_fntTechnology
                
            ElseIf FieldID = &HD3A689 Then  'STRUCTURED FIELD <FND> Font Descriptor
                ReDim FieldBuffer(FieldLength - 1)
                Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                Call modAFP.AFP_GetFNDinfo_Bytes(FieldBuffer, FNDinfo_facename, _
                                                 0, 0, _
                                                 FNDinfo_PtSize, _
                                                 False, False, False, False, _
                                                 0, 0)
                
                ' The face name has its Chr(255) padding removed, is converted from EBCDIC and
                ' trimmed, and has embedded null characters stripped before it is stored.
                FNDinfo_facename = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(FNDinfo_facename, Chr(255), "")))
                tempAFPfont.TypeFaceName = Replace(FNDinfo_facename, vbNullChar, "")
                tempAFPfont.NominalVSize = FNDinfo_PtSize
                
            ElseIf FieldID = &HD3EE89 Then  'STRUCTURED FIELD <FNG> Font Patterns
                ' When the count passes the current upper bound, both arrays double while keeping
                ' their entries. For example, the 202nd FNG (FNGcount 201) grows them to an upper
                ' bound of 402.
                If FNGcount > UBound(theFNX) Then
                    ReDim Preserve theFNX(FNGcount * 2)
                    ReDim Preserve theFNG(FNGcount * 2)
                End If
                ' Only the location is recorded here; no pattern bytes are read. The offset pass
                ' after the loop relies on theFNX pointing 9 bytes into each field.
                theFNX(FNGcount) = readerPosition + 9
                theFNG(FNGcount) = FieldLength
                FNGcount = FNGcount + 1
                
            ElseIf FieldID = &HD3AE89 Then  'STRUCTURED FIELD <FNO> Font Orientation
                
                ReDim FieldBuffer(FieldLength - 1)
                Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                ' FNOinfo_FNIidx chooses which FNI field, counted from 0 in file order, supplies
                ' the character metrics. Non-zero FNOinfo_charInc or FNOinfo_bLoff values later
                ' override each character's increment and baseline offset.
                Call modAFP.AFP_GetFNOinfo_Bytes(FieldBuffer, _
                                                 0, _
                                                 FNOinfo_spaceInc, _
                                                 FNOinfo_FNIidx, _
                                                 FNOinfo_charInc, _
                                                 FNOinfo_ascnd, _
                                                 FNOinfo_bLoff, _
                                                 FNOinfo_Dcdr, _
                                                 0, 0)
                ' A value stored here suppresses the space-character fallback after the loop,
                ' which applies only when this ends up as 0.
                tempAFPfont.SpaceCharInc = FNOinfo_spaceInc
                
            ElseIf FieldID = &HD3AC89 Then  'STRUCTURED FIELD <FNP> Font Position
                
                ReDim FieldBuffer(FieldLength - 1)
                Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                Call modAFP.AFP_GetFNPinfo_Bytes(FieldBuffer, _
                                                 0, 0, _
                                                 FNPinfo_ULpos, _
                                                 FNPinfo_ULwidth)
                tempAFPfont.ULpos = FNPinfo_ULpos
                tempAFPfont.ULwidth = FNPinfo_ULwidth
                
            ElseIf FieldID = &HD38C89 Then  'STRUCTURED FIELD <FNI> Font Index
                ' FNI fields before the selected one are only counted and are then stepped over by
                ' the bottom advance. Until an FNO has been read, FNOinfo_FNIidx is 0, so the
                ' first FNI is the one selected.
                If TripCount <> FNOinfo_FNIidx Then
                    TripCount = TripCount + 1
                Else
                    ' An already parsed FNI is stepped over here. This happens when the jump below
                    ' re-reads it, or when the scan passes it again after rewinding to an FNM.
                    ' Because TripCount stops counting once the selected FNI is reached, any later
                    ' FNI also lands here.
                    If TRNfound = True Then
                        readerPosition = readerPosition + FieldLength
                    Else
                        ReDim FieldBuffer(FieldLength - 1)
                        Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                        
                        ' Fills FNIgcgidBuffers with the GCGIDs of the FNI entries and
                        ' FNIindexCount with their count. The entry number var is then passed back
                        ' to read each entry's properties.
                        Call modAFP.AFP_GetFNIinfo_GCGIDarray_Bytes(FieldBuffer, _
                                                                    FieldLength, _
                                                                    FNIgcgidBuffers, _
                                                                    FNIindexCount)
                        
                        
                        ' For each GCGID, the inner loop finds every code page entry that carries
                        ' it, restarting the search one past the last hit, so duplicates all
                        ' receive the same metrics. For example, a GCGID at entries 5 and 9
                        ' updates entry 5, then entry 9, and then the search from 10 returns -1
                        ' and ends the loop.
                        For var = 0 To FNIindexCount - 1
                            FQNx = 0
                            Do
                                charIndex = ArrayS_FindItem(uniqueCharacterIDs, FNIgcgidBuffers(var), FQNx)
                                If charIndex <> -1 Then
                                    
                                    Call modAFP.AFP_GetFNIinfo_CharProps_Bytes(FieldBuffer, var, _
                                                                               FNIinfo_incrm, _
                                                                               FNIinfo_ascnd, _
                                                                               FNIinfo_Dcdr, _
                                                                               FNIinfo_CHidx, _
                                                                               FNIinfo_aSpce, _
                                                                               FNIinfo_bSpce, _
                                                                               FNIinfo_cSpce, _
                                                                               FNIinfo_bLoff)
                                    
                                    tempAFPfont.Chars(charIndex).Increment = FNIinfo_incrm
                                    tempAFPfont.Chars(charIndex).BLoffset = FNIinfo_bLoff
                                    ' Non-zero FNO values replace the increment and baseline
                                    ' offset just copied from the FNI entry.
                                    If FNOinfo_charInc <> 0 Then tempAFPfont.Chars(charIndex).Increment = FNOinfo_charInc
                                    If FNOinfo_bLoff <> 0 Then tempAFPfont.Chars(charIndex).BLoffset = FNOinfo_bLoff
                                    
                                    tempAFPfont.Chars(charIndex).aSpace = FNIinfo_aSpce
                                    tempAFPfont.Chars(charIndex).bSpace = FNIinfo_bSpce + 1
                                    tempAFPfont.Chars(charIndex).cSpace = FNIinfo_cSpce
                                    
                                    tempAFPfont.Chars(charIndex).Ascender = FNIinfo_ascnd
                                    tempAFPfont.Chars(charIndex).Descender = FNIinfo_Dcdr
                                    tempAFPfont.Chars(charIndex).CharName = FNIgcgidBuffers(var)
                                    
                                    ' When several entries share one GCGID, tempCS keeps the last
                                    ' Chars index found. The FNM pass uses that index only to
                                    ' recover the GCGID, so which of the duplicates is kept does
                                    ' not change its result.
                                    If FNIinfo_CHidx >= 0 AndAlso FNIinfo_CHidx <= UBound(tempCS) Then tempCS(FNIinfo_CHidx) = charIndex
                                    IndexCount = IndexCount + 1
                                    FQNx = charIndex + 1
                                End If
                            Loop While charIndex <> -1
                        Next
                        
                        ' TRNfound now records that the selected FNI has been parsed. If an FNM
                        ' was met earlier and skipped, the scan rewinds to that FNM so it can be
                        ' processed now that tempCS is filled.
                        TRNfound = True
                        If FNMfound = True Then
                            readerPosition = TRNstartPos
                        End If
                        
                    End If
                    ' When no FNM has been seen, readerPosition is unchanged, so the next header
                    ' read is this same FNI, which the TRNfound branch above then steps over.
                    GoTo readNextField
                End If
                
            ElseIf FieldID = &HD3A289 Then  'STRUCTURED FIELD <FNM> Font Patterns Map
                ' An FNM met before the selected FNI cannot be resolved yet, because tempCS is
                ' still all -1. Its position is saved and the field is skipped; the FNI branch
                ' rewinds to it once the FNI is parsed. On that second visit TRNfound is set and
                ' the FNM is processed.
                FNMfound = True
                TRNstartPos = readerPosition
                If TRNfound = False Then
                    readerPosition = readerPosition + FieldLength
                    GoTo readNextField
                End If
                
                ReDim FieldBuffer(FieldLength - 1)
                Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                ' Each FNM entry var is tied to a character through tempCS(var), the Chars index
                ' whose FNI entry named var as its pattern index; entries with no character (-1)
                ' are left alone. The search then gives the pattern to every code page entry that
                ' shares that character's GCGID. Only the first FNIindexCount entries of the FNM
                ' are visited.
                For var = 0 To FNIindexCount - 1
                    tempCSidx = tempCS(var)
                    FQNx = 0
                    Do
                        If tempCSidx > -1 Then charIndex = ArrayS_FindItem(uniqueCharacterIDs, uniqueCharacterIDs(tempCSidx), FQNx) Else charIndex = -1
                        If charIndex > -1 Then
                            If tempCSidx > -1 Then
                                Call modAFP.AFP_GetFNMinfo_Bytes(FieldBuffer, _
                                                                 FieldLength, _
                                                                 var, _
                                                                 FNMinfo_columnCount, _
                                                                 FNMinfo_rowCount, _
                                                                 FNMinfo_dataBytes)
                                tempAFPfont.Chars(charIndex).NumCols = FNMinfo_columnCount
                                tempAFPfont.Chars(charIndex).NumRows = FNMinfo_rowCount
                                ' Offset is still relative to the start of the pattern data here.
                                ' For example, a data value of 12 with FNCinfo_patAlign 8 gives
                                ' 96. The pass after the loop turns it into a file position.
                                tempAFPfont.Chars(charIndex).Offset = FNMinfo_dataBytes * FNCinfo_patAlign
                            End If
                            FQNx = charIndex + 1
                        End If
                    Loop While charIndex >= 0
                Next
            End If
            
            readerPosition = readerPosition + FieldLength
            
        Loop
        
        ' This is the same test as at opening, so only a handle opened by this function is closed.
        If StrComp(afpFileName, csFileName, vbTextCompare) <> 0 Then
            Call FileNum_Close(AFPfile)
        End If
            
        Dim charIdx As Integer
        Dim idx As Integer
        
        ' Converts each relative pattern offset into a file position. theFNX(0) is added first;
        ' then, for each later FNG, an offset that reaches that field's start also skips its 9
        ' leading bytes and any gap after the previous field. For example, with FNG fields at 1000
        ' (length 100) and 1100, theFNX is 1009 and 1109. A relative offset of 95 becomes 1104,
        ' which exceeds 1099, so it gains 9 plus a gap of 1109 - (1009 + 100) = 0, ending at 1113,
        ' 4 bytes into the second field. With no FNG at all, theFNX(0) is 0 and offsets stay
        ' relative.
        For charIdx = 0 To ArrayAFPchar_GetUBound(tempAFPfont.Chars)
            tempAFPfont.Chars(charIdx).Offset = tempAFPfont.Chars(charIdx).Offset + theFNX(0)
            For idx = 1 To FNGcount - 1
                If tempAFPfont.Chars(charIdx).Offset > theFNX(idx) - 10 Then
                        
                    tempAFPfont.Chars(charIdx).Offset = tempAFPfont.Chars(charIdx).Offset + 9
                    tempAFPfont.Chars(charIdx).Offset = tempAFPfont.Chars(charIdx).Offset + (theFNX(idx) - (theFNX(idx - 1) + theFNG(idx - 1)))
                End If
            Next
        Next
        ' Only an FNO value of 0 falls back to the space character's increment. If no FNO was
        ' read, the -1 default from the empty font is kept.
        If tempAFPfont.SpaceCharInc = 0 Then
            tempAFPfont.SpaceCharInc = tempAFPfont.Chars(tempAFPfont.SpaceCharVal).Increment
        End If
        
        AFP2DC_GetAFPfont_FromFontName_NEW = tempAFPfont
        
  
    End Function
    
    ''' <summary>
    ''' Builds an AFPfont the same way as the _NEW variant, with one difference: each GCGID in the
    ''' selected FNI updates only the first code page entry that carries it. The FNM pass then
    ''' applies patterns directly through tempCS, so a character repeated at other code page entries
    ''' keeps empty metrics and no pattern at those entries.
    ''' </summary>
    Private Function AFP2DC_GetAFPfont_FromFontName_SAFE( _
            ByVal afpFileName As String, _
            ByVal openAFPfileNumber As Integer, _
            Optional ByVal afpCodedFontName As String = "", _
            Optional ByVal afpCodePageName As String = "", _
            Optional ByVal afpCharSetName As String = "", _
            Optional ByVal afpOutlinePtSize As Double = 0, _
            Optional ByVal ExternalResourcePaths As String = "" _
            ) As AFPfont
        
        
        Dim FNTinfo_fileName As String
        Dim FNTinfo_filePosition As Long
        Dim FNTinfo_openFileNumber As Integer
        
        Dim FNMinfo_rowCount As Integer
        Dim FNMinfo_columnCount As Integer
        Dim FNMinfo_dataBytes As Long
        
        Dim FNCinfo_maxH As Integer
        Dim FNCinfo_maxW As Integer
        Dim FNCinfo_dpiX As Integer
        Dim FNCinfo_dpiY As Integer
        Dim FNCinfo_fntTechnology As Byte
        Dim FNCinfo_patAlign As Integer
        Dim FNCinfo_ResN As Byte
        Dim FNCinfo_PtsPerEm As Double
        Dim FNCinfo_SpecialValue As Double
        Dim FNCinfo_resHi As Integer
        Dim FNCinfo_resLo As Integer
        
        Dim FNIinfo_incrm As Integer
        Dim FNIinfo_ascnd As Integer
        Dim FNIinfo_Dcdr As Integer
        Dim FNIinfo_CHidx As Integer
        Dim FNIinfo_aSpce As Integer
        Dim FNIinfo_bSpce As Integer
        Dim FNIinfo_cSpce As Integer
        Dim FNIinfo_bLoff As Integer
        
        Dim FNOinfo_spaceInc As Integer
        Dim FNOinfo_FNIidx As Integer
        Dim FNOinfo_charInc As Integer
        Dim FNOinfo_ascnd As Integer
        Dim FNOinfo_bLoff As Integer
        Dim FNOinfo_Dcdr As Integer
        
        Dim FNGinfo_Bytes As Long
        
        Dim FNDinfo_facename As String
        Dim FNDinfo_PtSize As Double
        
        Dim FNPinfo_ULpos As Integer
        Dim FNPinfo_ULwidth As Double
        
        Dim fontValues As AFPfont
        Dim theFNIindexBufferSize As Integer
        Dim theFNIindexData() As Byte
        
        Dim FNIgcgidBufferSize As Integer
        Dim FNIgcgidBuffers() As String
        Dim FNIindexCount As Integer
        Dim FNIindexesCount As Integer
        
        Dim FNMrep As Integer
        
        Dim FNIidxBufferSize As Integer
        Dim FNIidxBuffers() As Integer
        
        Dim FNMrowRepeats() As Integer
        
        Dim readerPosition As Long
        Dim readerLimit As Long
        Dim afpFileNumber As Integer
        Dim ok As Boolean
        Dim TRNfound As Boolean, FNMfound As Boolean
        Dim TripCount As Integer, IndexCount As Integer
        Dim charIndex As Integer
        Dim tempCS() As Integer
        Dim TRNstartPos As Long
        Dim TRNfnc As Boolean
        Dim TRNrereads As Integer
        Dim FNcharScanStartPos As Long
        Dim FNIresRAW As String
        Dim FNIunitBase As Integer
        Dim FNMdDataBytes As Long
        Dim FNMidx As Integer
        
        Dim FieldID As Integer
        Dim FieldLength As Integer
        Dim FieldBuffer() As Byte
        Dim uniqueCharacterIDs() As String
        Dim var As Integer
        Dim FQNx As Integer
        
        Dim begEF As Object
        Dim begG95 As Object
        Dim begG94 As Object
        
        Dim theFNX() As Long
        Dim theFNG() As Integer
        Dim FNGcount As Integer
        
        Dim tempAFPfont As AFPfont
        Dim res As Boolean
        Dim ix As Integer
        
        Dim filesExist As Boolean
        
        ' The empty defaults give every early return a complete record, with fntFontName "UNKNOWN"
        ' and SpaceCharInc -1 until they are set below.
        Call AFP2DC_GetEmptyAFPfont(tempAFPfont)
        
        ' The cache is used only for the file it was filled from, and names are compared after the
        ' same EBCDIC cleaning used for fntFontName. Only the outline point size of the copied
        ' entry is replaced.
        If StrComp(afpFileName, AFPread_RES_CurrentFN, vbTextCompare) = 0 Then
            Dim codedFontNameString As String
            codedFontNameString = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(afpCodedFontName, Chr(255), "")))
            If AFPread_RES_AFPfontCount > 0 Then
                For ix = 0 To AFPread_RES_AFPfontCount - 1
                    If StrComp(AFPread_RES_AFPfonts(ix).fntFontName, codedFontNameString, vbBinaryCompare) = 0 Then
                        tempAFPfont = AFPread_RES_AFPfonts(ix)
                        tempAFPfont.mcfOutlinePointSize = afpOutlinePtSize
                        AFP2DC_GetAFPfont_FromFontName_SAFE = tempAFPfont
                        Exit Function
                    End If
                Next
            End If
        End If
        
        tempAFPfont.internalID = afpCodedFontName & afpCodePageName & afpCharSetName
        
        Dim cfStr As String = ""
        FNTinfo_fileName = ""
        Dim cpStr As String = ""
        Dim cpFileName As String = ""
        Dim csStr As String = ""
        Dim csFileName As String = ""
        
        ' Code page and character set names read from the coded font replace the caller's names
        ' only when that read succeeds.
        If Len(afpCodedFontName) Then
            res = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, _
                                                        afpCodedFontName, _
                                                        FNTinfo_fileName, _
                                                        FNTinfo_filePosition, _
                                                        0, _
                                                        ExternalResourcePaths)
                                                        
            If res Then
                
                cfStr = afpCodedFontName
                
                If FNTinfo_fileName = afpFileName Then
                    FNTinfo_openFileNumber = openAFPfileNumber
                Else
                    FNTinfo_openFileNumber = -1
                End If
                
                res = modAFP.AFPread_GetCodedFontInfo(FNTinfo_fileName, _
                                                        afpCodedFontName, _
                                                        cpStr, _
                                                        csStr, _
                                                        0, 0, _
                                                        True, _
                                                        FNTinfo_filePosition, _
                                                        FNTinfo_openFileNumber)
                If res Then
                    afpCodePageName = cpStr
                    afpCharSetName = csStr
                End If
                
            End If
        End If
        
        Dim cpPosition As Long
        
        Dim csPosition As Long
        
        ' Results are not checked; the test on the two file names below, which start empty,
        ' decides whether the font is built.
        res = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, _
                                                    afpCodePageName, _
                                                    cpFileName, _
                                                    cpPosition, _
                                                    0, _
                                                    ExternalResourcePaths)
        
        res = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, _
                                                    afpCharSetName, _
                                                    csFileName, _
                                                    csPosition, _
                                                    0, _
                                                    ExternalResourcePaths)
        
        If Len(afpCodedFontName) Then
            tempAFPfont.fntFontName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(afpCodedFontName, Chr(255), "")))
        Else
            tempAFPfont.fntFontName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(afpCharSetName, Chr(255), "")))
        End If
        tempAFPfont.mcfOutlinePointSize = afpOutlinePtSize
        
        ' Without both files, only names, internalID and point size are filled in.
        If Len(csFileName) = 0 Or Len(cpFileName) = 0 Then
            AFP2DC_GetAFPfont_FromFontName_SAFE = tempAFPfont
            Exit Function
        End If

        
        cpStr = afpCodePageName
        csStr = afpCharSetName
        
        ReDim uniqueCharacterIDs(0)
        Dim uniqueCharCount As Integer
        Dim thisCharID As String
        Dim thisNewRAW As String
        thisNewRAW = ""
        Dim FNCdefaultChar As Integer
        Dim FNCcharCount As Integer
        Dim allU() As Integer
        Dim spaceCharIndex As Integer
        
        Dim cgcsfileName As String
        cgcsfileName = ""
        Dim cgcsPosition As Long
        Dim prevFileN As Integer
        prevFileN = -1
        ' The caller's handle is passed for the code page only when it is in the request file;
        ' otherwise -1 is passed.
        If StrComp(afpFileName, cpFileName, vbTextCompare) = 0 Then
            prevFileN = openAFPfileNumber
        End If
        Call modAFP.AFPread_GetCodePageInfo( _
                cpFileName, _
                cpPosition, _
                uniqueCharacterIDs, _
                thisNewRAW, _
                FNCdefaultChar, _
                0, _
                spaceCharIndex, _
                cgcsfileName, _
                FNCcharCount, _
                prevFileN)
        
        tempAFPfont.DefaultCharVal = FNCdefaultChar
        tempAFPfont.SpaceCharVal = spaceCharIndex
        
        tempAFPfont.CF_FileName = FNTinfo_fileName
        tempAFPfont.CP_FileName = cpFileName
        tempAFPfont.CS_FileName = csFileName
        
        tempAFPfont.mcfOutlinePointSize = afpOutlinePtSize
        
        ' Chars is recreated with FNCcharCount + 1 fresh entries, matching the indexes of
        ' uniqueCharacterIDs.
        ReDim tempAFPfont.Chars(FNCcharCount)
        
        Dim AFPFontSize As Long
        Dim AFPfile As Integer
        
        ' A handle is opened only for a separate character set file, and only such a handle is
        ' closed after the scan.
        If StrComp(afpFileName, csFileName, vbTextCompare) <> 0 Then
            Call FileNum_OpenBINARY_ReadOnly(csFileName, AFPfile)
        Else
            AFPfile = openAFPfileNumber
        End If
        AFPFontSize = FileNum_GetFileSize(AFPfile)
        readerPosition = csPosition
        
        ReDim FNIgcgidBuffers(0)
buildFont:
            'GET PAGEFONT INFO
        IndexCount = 0
        TripCount = 0
        ' tempCS maps FNI pattern indexes to Chars indexes, with -1 meaning unused, across 65537
        ' slots.
        ReDim tempCS(&H10000)
        
        FNDinfo_facename = ""
        For var = 0 To UBound(tempCS)
            tempCS(var) = -1
        Next

        ReDim theFNX(200)
        ReDim theFNG(200)
            
        TRNfound = False
        FNMfound = False
        
        Dim GCGIDbuffer As String
        Dim GCGIDbufferv2 As String
            
        ' Jumps to readNextField skip both the end-of-file test and the bottom advance, so those
        ' branches set the position for the next header themselves.
        Do
            If readerPosition >= AFPFontSize Then Exit Do
readNextField:
            modAFP.AFPfile_ReadField(afpFileName, readerPosition, FieldID, FieldLength, AFPfile)
            If FieldID = &HD3A989 Then  'STRUCTURED FIELD <EFN> End Font
                Exit Do
                
            ElseIf FieldID = &HD3A789 Then  'STRUCTURED FIELD <FNC> Font Control
                ReDim FieldBuffer(FieldLength - 1)
                Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                
                Call modAFP.AFP_GetFNCinfo_Bytes(FieldBuffer, FieldLength, _
                                                 FNCinfo_maxW, FNCinfo_maxH, FNCinfo_dpiX, FNCinfo_dpiY, FNCinfo_patAlign, _
                                                 0, 0, 0, FNCinfo_resHi, 0, 0, FNCinfo_fntTechnology)
                                        
                tempAFPfont.MaxW = FNCinfo_maxW
                tempAFPfont.MaxH = FNCinfo_maxH
                tempAFPfont.dpiX = FNCinfo_dpiX
                tempAFPfont.dpiY = FNCinfo_dpiY
                
                tempAFPfont.fntTechnology = FNCinfo_fntTechnology
                
            ElseIf FieldID = &HD3A689 Then  'STRUCTURED FIELD <FND> Font Descriptor
                ReDim FieldBuffer(FieldLength - 1)
                Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                Call modAFP.AFP_GetFNDinfo_Bytes(FieldBuffer, FNDinfo_facename, _
                                                 0, 0, _
                                                 FNDinfo_PtSize, _
                                                 False, False, False, False, _
                                                 0, 0)
                
                FNDinfo_facename = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(FNDinfo_facename, Chr(255), "")))
                tempAFPfont.TypeFaceName = Replace(FNDinfo_facename, vbNullChar, "")
                tempAFPfont.NominalVSize = FNDinfo_PtSize
                
            ElseIf FieldID = &HD3EE89 Then  'STRUCTURED FIELD <FNG> Font Patterns
                If FNGcount > UBound(theFNX) Then
                    ReDim Preserve theFNX(FNGcount * 2)
                    ReDim Preserve theFNG(FNGcount * 2)
                End If
                ' The position 9 bytes into the FNG and its length feed the offset pass after the
                ' loop.
                theFNX(FNGcount) = readerPosition + 9
                theFNG(FNGcount) = FieldLength
                FNGcount = FNGcount + 1
                
            ElseIf FieldID = &HD3AE89 Then  'STRUCTURED FIELD <FNO> Font Orientation
                
                ReDim FieldBuffer(FieldLength - 1)
                Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                Call modAFP.AFP_GetFNOinfo_Bytes(FieldBuffer, _
                                                 0, _
                                                 FNOinfo_spaceInc, _
                                                 FNOinfo_FNIidx, _
                                                 FNOinfo_charInc, _
                                                 FNOinfo_ascnd, _
                                                 FNOinfo_bLoff, _
                                                 FNOinfo_Dcdr, _
                                                 0, 0)
                tempAFPfont.SpaceCharInc = FNOinfo_spaceInc
                
            ElseIf FieldID = &HD3AC89 Then  'STRUCTURED FIELD <FNP> Font Position
                
                ReDim FieldBuffer(FieldLength - 1)
                Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                Call modAFP.AFP_GetFNPinfo_Bytes(FieldBuffer, _
                                                 0, 0, _
                                                 FNPinfo_ULpos, _
                                                 FNPinfo_ULwidth)
                tempAFPfont.ULpos = FNPinfo_ULpos
                tempAFPfont.ULwidth = FNPinfo_ULwidth
                
            ElseIf FieldID = &HD38C89 Then  'STRUCTURED FIELD <FNI> Font Index
                ' Only the FNI whose order number equals FNOinfo_FNIidx is parsed; the first FNI
                ' is selected until an FNO sets another number.
                If TripCount <> FNOinfo_FNIidx Then
                    TripCount = TripCount + 1
                Else
                    If TRNfound = True Then
                        readerPosition = readerPosition + FieldLength
                    Else
                        ReDim FieldBuffer(FieldLength - 1)
                        Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                        
                        Call modAFP.AFP_GetFNIinfo_GCGIDarray_Bytes(FieldBuffer, _
                                                                    FieldLength, _
                                                                    FNIgcgidBuffers, _
                                                                    FNIindexCount)
                        
                        
                        ' The search always starts at 0, so only the first code page entry with
                        ' this GCGID is found and filled. Later entries with the same GCGID get no
                        ' metrics here.
                        For var = 0 To FNIindexCount - 1
                            charIndex = ArrayS_FindItem(uniqueCharacterIDs, FNIgcgidBuffers(var), 0)
                            If charIndex <> -1 Then
                                
                                Call modAFP.AFP_GetFNIinfo_CharProps_Bytes(FieldBuffer, var, _
                                                                           FNIinfo_incrm, _
                                                                           FNIinfo_ascnd, _
                                                                           FNIinfo_Dcdr, _
                                                                           FNIinfo_CHidx, _
                                                                           FNIinfo_aSpce, _
                                                                           FNIinfo_bSpce, _
                                                                           FNIinfo_cSpce, _
                                                                           FNIinfo_bLoff)
                                
                                tempAFPfont.Chars(charIndex).Increment = FNIinfo_incrm
                                tempAFPfont.Chars(charIndex).BLoffset = FNIinfo_bLoff
                                If FNOinfo_charInc <> 0 Then tempAFPfont.Chars(charIndex).Increment = FNOinfo_charInc
                                If FNOinfo_bLoff <> 0 Then tempAFPfont.Chars(charIndex).BLoffset = FNOinfo_bLoff
                                
                                tempAFPfont.Chars(charIndex).aSpace = FNIinfo_aSpce
                                tempAFPfont.Chars(charIndex).bSpace = FNIinfo_bSpce + 1
                                tempAFPfont.Chars(charIndex).cSpace = FNIinfo_cSpce
                                
                                tempAFPfont.Chars(charIndex).Ascender = FNIinfo_ascnd
                                tempAFPfont.Chars(charIndex).Descender = FNIinfo_Dcdr
                                tempAFPfont.Chars(charIndex).CharName = FNIgcgidBuffers(var)
                                
                                ' tempCS maps the pattern index to this single entry, and the FNM
                                ' pass writes to that entry directly.
                                If FNIinfo_CHidx >= 0 AndAlso FNIinfo_CHidx <= UBound(tempCS) Then tempCS(FNIinfo_CHidx) = charIndex
                                IndexCount = IndexCount + 1
                                
                            End If
                        Next
                        
                        ' If an FNM was skipped earlier, the scan rewinds to it. Otherwise the
                        ' unchanged position makes the next read return this FNI again, which the
                        ' TRNfound branch then steps over.
                        TRNfound = True
                        If FNMfound = True Then
                            readerPosition = TRNstartPos
                        End If
                        
                    End If
                    GoTo readNextField
                End If
                
            ElseIf FieldID = &HD3A289 Then  'STRUCTURED FIELD <FNM> Font Patterns Map
                ' An FNM met before the selected FNI is remembered and skipped, then revisited
                ' after the FNI rewinds to it.
                FNMfound = True
                TRNstartPos = readerPosition
                If TRNfound = False Then
                    readerPosition = readerPosition + FieldLength
                    GoTo readNextField
                End If
                
                ReDim FieldBuffer(FieldLength - 1)
                Call FileNum_Binary_GetBytes(AFPfile, readerPosition, -1, FieldBuffer)
                ' FQNx holds the Chars index taken from tempCS rather than a search start. FNM
                ' entries with no mapped character (-1) are skipped.
                For var = 0 To FNIindexCount - 1
                    FQNx = tempCS(var)
                    
                    If FQNx > -1 Then
                        Call modAFP.AFP_GetFNMinfo_Bytes(FieldBuffer, _
                                                         FieldLength, _
                                                         var, _
                                                         FNMinfo_columnCount, _
                                                         FNMinfo_rowCount, _
                                                         FNMinfo_dataBytes)
                        tempAFPfont.Chars(FQNx).NumCols = FNMinfo_columnCount
                        tempAFPfont.Chars(FQNx).NumRows = FNMinfo_rowCount
                        ' The offset is relative, for example a data value of 12 times
                        ' FNCinfo_patAlign 8 gives 96, and is made absolute below.
                        tempAFPfont.Chars(FQNx).Offset = FNMinfo_dataBytes * FNCinfo_patAlign
                    End If
                Next
            End If
            
            readerPosition = readerPosition + FieldLength
            
        Loop
        
        If StrComp(afpFileName, csFileName, vbTextCompare) <> 0 Then
            Call FileNum_Close(AFPfile)
        End If
            
        Dim charIdx As Integer
        Dim idx As Integer
        
        ' Adds theFNX(0), then 9 bytes plus any gap between fields for each later FNG that the
        ' offset reaches, exactly as in the _NEW variant.
        For charIdx = 0 To ArrayAFPchar_GetUBound(tempAFPfont.Chars)
            tempAFPfont.Chars(charIdx).Offset = tempAFPfont.Chars(charIdx).Offset + theFNX(0)
            For idx = 1 To FNGcount - 1
                If tempAFPfont.Chars(charIdx).Offset > theFNX(idx) - 10 Then
                        
                    tempAFPfont.Chars(charIdx).Offset = tempAFPfont.Chars(charIdx).Offset + 9
                    tempAFPfont.Chars(charIdx).Offset = tempAFPfont.Chars(charIdx).Offset + (theFNX(idx) - (theFNX(idx - 1) + theFNG(idx - 1)))
                End If
            Next
        Next
        ' The space character's increment is used only when FNO left SpaceCharInc at 0; the -1
        ' default stays when no FNO was read.
        If tempAFPfont.SpaceCharInc = 0 Then
            tempAFPfont.SpaceCharInc = tempAFPfont.Chars(tempAFPfont.SpaceCharVal).Increment
        End If
        
        AFP2DC_GetAFPfont_FromFontName_SAFE = tempAFPfont
        
  
    End Function
    
    ''' <summary>
    ''' Linear search that returns the first index from startIdx up to the array's upper bound whose
    ''' element equals StringToFind, or -1 when none does. A startIdx above the upper bound returns
    ''' -1 without any comparison. The font builders pass one past their previous hit to walk
    ''' through repeated entries.
    ''' </summary>
    Private Function ArrayS_FindItem(ByRef ArrayToSearch() As String, _
                                     ByVal StringToFind As String, _
                                     ByVal startIdx As Integer) As Integer
        
        Dim LB As Integer, UB As Integer
        Dim theItemIndex As Integer
        Dim theIdx As Integer, offsetIdx As Integer
        
        theItemIndex = -1
        
        ' Errors raised while reading the bounds are ignored, and UB then keeps its starting value
        ' of 0.
        On Error Resume Next
        UB = UBound(ArrayToSearch, 1)
        LB = LBound(ArrayToSearch, 1)
        On Error GoTo 0
        
        theItemIndex = -1
        For theIdx = startIdx To UB
            If ArrayToSearch(theIdx) = StringToFind Then
                theItemIndex = theIdx
                Exit For
            End If
        Next
        ArrayS_FindItem = theItemIndex
        
    End Function
    
    ''' <summary>
    ''' Sets an AFPfont to the starting state used by the font builders: 65536 empty characters, one
    ''' FNGoffsets slot, empty file names and face name, "UNKNOWN" as font name, &amp;H20 as both
    ''' default and space character, zero metrics, and SpaceCharInc -1. The space-increment fallback
    ''' in the builders replaces only 0, so the -1 survives when no FNO field is read.
    ''' </summary>
    Private Sub AFP2DC_GetEmptyAFPfont(ByRef theAFPfont As AFPfont)
        
        ReDim theAFPfont.Chars(&HFFFF)
        ReDim theAFPfont.FNGoffsets(0)
        theAFPfont.CF_FileName = ""
        theAFPfont.CP_FileName = ""
        theAFPfont.CS_FileName = ""
        theAFPfont.fntFontName = "UNKNOWN"
        theAFPfont.fntTechnology = 0
        theAFPfont.TypeFaceName = ""
        theAFPfont.dpiX = 0
        theAFPfont.dpiY = 0
        theAFPfont.MaxH = 0
        theAFPfont.MaxW = 0
        theAFPfont.CharRotation = 0
        theAFPfont.DefaultCharVal = &H20
        theAFPfont.SpaceCharInc = -1
        theAFPfont.SpaceCharVal = &H20
        theAFPfont.ULpos = 0
        theAFPfont.ULwidth = 0.0#
        theAFPfont.outlineHScale = 0
        theAFPfont.outlineVSize = 0
        theAFPfont.mcfOutlinePointSize = 0.0#
       
    End Sub

End Class
