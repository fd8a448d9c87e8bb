Partial Friend Class clsConvert_AFP2PDF

    ''' <summary>
    ''' Per-file conversion state. The font loaders below read afpFileNumber and afpFileSize through
    ''' AFP2PDF_CurrFileState. They do this when a font resource sits inside the AFP file being
    ''' converted, so the already-open handle and known size are reused instead of opening the file
    ''' a second time.
    ''' </summary>
    Private Structure AFP2PDF_FileState
        Public afpFileName As String
        Public afpFileSize As Long
        Public afpFileNumber As Integer
        Public pdfFileName As String
        Public pdfFileNumber As Integer
        Public spotBrown As Color
        Public numPagesToConvert As Integer
        Public numPagesConverted As Integer
    End Structure

    ''' <summary>
    ''' Per-page values: placement offsets, page size in its own units and its resolution, the PDF
    ''' page size, and three string arrays each paired with an Integer count.
    ''' </summary>
    Private Structure AFP2PDF_PageState
        Public mmSupressionID As Integer
        Public mmPageNumber As Integer
        Public mmPGPrgIndex As Integer
        Public mmPGPoffsetX As Integer
        Public mmPGPoffsetY As Integer
        '..
        Public pgdWidth As Integer
        Public pgdHeight As Integer
        '..
        Public pgdDPIx As Integer
        Public pgdDPIy As Integer
        '..
        Public pdfPageWidth As Integer
        Public pdfPageHeight As Integer
        '..
        Public MCF_CFarray() As String
        Public MCF_CFcount As Integer
        Public MCF_CParray() As String
        Public MCF_CPcount As Integer
        Public MCF_CSarray() As String
        Public MCF_CScount As Integer
    End Structure

    ''' <summary>
    ''' Placement, size, resolution, bit depth, one-bit colour and raw data for one image, or for a
    ''' fill pattern when imgIsPattern is set.
    ''' </summary>
    Private Structure AFP2PDF_ImageInfo
        Public imgPosX As Integer
        Public imgPosY As Integer
        Public imgWidth As Integer
        Public imgHeight As Integer
        '..
        Public imgDPIx As Integer
        Public imgDPIy As Integer
        Public imgBitDepth As Integer
        '..
        Public imgName As String
        Public img1bitRed As Integer
        Public img1bitGreen As Integer
        Public img1bitBlue As Integer
        Public ptnFillWidth As Integer
        Public ptnFillHeight As Integer
        '..
        Public imgDataBytes() As Byte
        Public imgDataLen As Integer
        '..
        Public imgRotation As Integer
        Public imgIsPattern As Boolean
    End Structure

    ''' <summary>
    ''' Running text state: inline and baseline positions and rotations, spacing adjustments, the
    ''' current font number and colour, and the underline and overstrike switches with their bypass
    ''' rules.
    ''' </summary>
    Private Structure AFP2PDF_TextState
        Public ILpos As Integer
        Public BLpos As Integer
        '..
        Public ILRotation As Integer
        Public BLrotation As Integer
        '..
        Public ILmargin As Integer
        '..
        Public BLincrement As Integer
        Public VarSpaceInc As Integer '..variable space adjustment
        Public CharIncAdjust As Integer 'used when the resolution of the font is small.
        '..
        Public FontNumber As Integer
        Public ColorRGB As Integer
        '..
        Public UL_Enabled As Boolean
        Public UL_BypassRMI As Boolean
        Public UL_BypassAMI As Boolean
        Public UL_BypassSpace As Boolean
        '..
        Public OS_Enabled As Boolean
        Public OS_BypassRMI As Boolean
        Public OS_BypassAMI As Boolean
        Public OS_BypassSpace As Boolean
        Public OS_CharVal As Integer
        '..
        Public SupressionEnabled As Boolean
    End Structure

    ''' <summary>
    ''' Per-character metrics. The loaders below fill these fields on a font's Chars entries. bSpace
    ''' is stored one higher than the value read from the font index. Offset ends as an absolute
    ''' byte position in the character-set file.
    ''' </summary>
    Private Structure AFPchar
        Public aSpace As Integer
        Public bSpace As Integer
        Public cSpace As Integer
        Public BLoffset As Integer
        Public Increment As Integer
        Public Offset As Long
        Public BitsPerRow As Integer
        Public NumRows As Integer
        Public NumCols As Integer
        Public CharName As String
        Public Ascender As Integer
        Public Descender As Integer
    End Structure

    ''' <summary>
    ''' Builds retAFPfont from AFP resources. A coded font name, when given and found, supplies the
    ''' code page and character set names. Both resource files are then located, and the code page
    ''' gives the character name for each character slot. The character set's structured fields are
    ''' walked from the resource's start until End Font or end of file. Font-level fields set dpi,
    ''' height, spacing and underline values. The selected index (FNI) gives per-slot metrics, and
    ''' the patterns map (FNM) gives raster sizes and offsets. If either resource file cannot be
    ''' found, retAFPfont is left untouched.
    ''' </summary>
    Private Sub AFP2PDF_DoAllRes_GetFont_AFP(ByVal afpFileName As String, ByVal afpCodedFontName As String, ByVal afpCodePageName As String, ByVal afpCharSetName As String, ByVal afpFontsPath As String, ByRef retAFPfont As AFPfont, ByVal ExternalResourcePaths As String)

        Dim retValLoaded As Boolean

        Dim newCPfilename As String
        Dim newPCHfilename As String
        Dim newCPcsName As String
        Dim newPCItems() As String
        Dim newCPlength As Long
        Dim newCSIDlength As Long
        Dim newCFlength As Long

        Dim newCSfilename As String
        Dim newCSfilenum As Integer
        Dim newFCname As String
        Dim newFCCPN As String
        Dim newFCCSN As String
        Dim newFCCslen As Integer

        Dim newCFfilename As String
        Dim newFMLptr As Long

        Dim newFNCavg As Integer
        Dim newFNDft As String

        Dim newNCHAR As Integer
        Dim newNumDefaults As Integer

        Dim newFNIcharWidth As Integer
        Dim newFNIsAscend As Integer
        Dim newFNIsDescend As Integer
        Dim newFNIgcid As Integer
        Dim newFNIbsA As Integer
        Dim newFNIbsC As Integer
        Dim newFNIbsD As Integer
        Dim newFNIbsLeft As Integer

        Dim tmpBytes() As Byte

        Dim i, j, k As Integer

        Dim SFid As Integer

        Dim tmpGCidx As Integer
        Dim tmpGCcount As Integer
        Dim tmpGCarray() As String

        Dim tmpPCHfilenum As Integer
        Dim tmpCSIDfilenum As Integer
        Dim Z As Long

        Dim X As Integer

        Dim tmpFieldLen As Integer
        Dim tmpFieldID As Integer

        ' Position of the FNM field, kept so the scan can jump back to it after the index has
        ' supplied the character names.
        Dim tmpFNMendOffset As Long

        Dim tmpFNCdpX As Integer
        Dim tmpFNCdpY As Integer
        Dim tmpFNCpixA As Integer
        Dim tmpFNCmaxB As Integer
        Dim tmpFNCnc As Integer
        Dim tmpFNCavg As Integer
        Dim tmpFNCesc As Byte

        Dim tmpGCmetricOrder() As Integer
        Dim tmpOrderIdx As Integer

        Dim tmpFNDpointS As Double

        Dim tmpFNOspaceInc As Integer
        Dim tmpFNOindexNum As Integer
        Dim tmpFNIdefGC As Integer
        Dim tmpFNOicBias As Integer
        Dim tmpFNIdefNC As Integer

        Dim tmpFNPyincrm As Double
        Dim tmpFNPyoffst As Integer

        Dim tmpNumCols As Integer
        Dim tmpNumRows As Integer
        Dim tmpCharOffset As Long

        ' Start position and length of every FNG field, in file order; the relocation after
        ' LabelExitFont turns relative pattern offsets into file positions with them.
        Dim tmpFMPtrList() As Long
        Dim tmpFMPlenList() As Integer
        Dim tmpFMPmax As Integer
        Dim tmpFMPptrListIDX As Integer

        ' tmpSetMMignore turns true once the selected FNI has been applied, so later FNI fields
        ' are skipped; tmpSetBigChars turns true once any FNM has been seen.
        Dim tmpSetMMignore As Boolean
        Dim tmpSetBigChars As Boolean

        Const tmpSpaceStr As String = "        "
        Dim tmpKeyStr As String

        ' The key joins the caller's three names, each followed by eight spaces, before any name
        ' is replaced by the coded-font lookup. For example "F1", "" and "CS" give "F1", eight
        ' spaces, eight more spaces, "CS", eight spaces.
        tmpKeyStr = afpCodedFontName & tmpSpaceStr & afpCodePageName & tmpSpaceStr & afpCharSetName & tmpSpaceStr

        newFCname = ""
        newCSfilename = ""
        newFCCPN = ""
        newCPfilename = ""
        newFCCSN = ""
        newCFfilename = ""

        ' A coded font is looked up first under an ASCII name, then under an EBCDIC name;
        ' newCSfilename receives the file that holds it.
        If Len(afpCodedFontName) <> 0 Then
            retValLoaded = modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, afpCodedFontName, newCSfilename, newCSIDlength, 0, ExternalResourcePaths)

            If retValLoaded = False Then
                retValLoaded = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCodedFontName, newCSfilename, newCSIDlength, 0, ExternalResourcePaths)
            End If

            If retValLoaded = True Then

                newFCname = afpCodedFontName
                ' When the coded font lives in the input file, its open handle is passed along;
                ' otherwise -1 is passed.
                If newCSfilename = afpFileName Then
                    tmpCSIDfilenum = AFP2PDF_CurrFileState.afpFileNumber
                Else
                    tmpCSIDfilenum = -1
                End If
                retValLoaded = modAFP.AFPread_GetCodedFontInfo(newCSfilename, afpCodedFontName, newFCCPN, newFCCSN, 0, 0, _
                                                                True, newCSIDlength, tmpCSIDfilenum)
                ' Names taken from the coded font override the code page and character set names
                ' the caller passed.
                If retValLoaded = True Then
                    afpCodePageName = newFCCPN
                    afpCharSetName = newFCCSN
                End If
            End If
        End If


        ' The second lookup is And-ed with the first, so retValLoaded is True only when both
        ' resources were found. The Long outputs later serve as start positions for reading each
        ' resource.
        retValLoaded = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCodePageName, newCPfilename, newCPlength, 0, ExternalResourcePaths)
        retValLoaded = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCharSetName, newCFfilename, newCFlength, 0, ExternalResourcePaths) And retValLoaded

        'if the AFP resource library is not set-up properly either
        '   these files exist as simple ASCII file names, or
        '   they exist as either ASCII or EBCDIC resources.
        If (Len(afpCodedFontName) = 0) And (Len(afpCodePageName) <> 0) And (Len(afpCharSetName) <> 0) Then
            ' The ASCII fallback runs only without a coded font, with both names given, and after
            ' the EBCDIC lookup failed for at least one. Its result is overwritten before use;
            ' success is judged by the file names checked below.
            If retValLoaded = False Then
                retValLoaded = modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, afpCodePageName, newCPfilename, newCPlength, 0, ExternalResourcePaths)
                retValLoaded = modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, afpCharSetName, newCFfilename, newCFlength, 0, ExternalResourcePaths)
            End If
        End If

        Dim tmpCodedFontName As String
        ' Display name: the coded font name, or otherwise code page and character set joined by a
        ' colon, e.g. "CPA" and "CSB" give "CPA:CSB".
        If (Len(afpCodedFontName) <> 0) Then
            tmpCodedFontName = afpCodedFontName
        Else
            tmpCodedFontName = afpCodePageName & ":" & afpCharSetName
        End If

        ' Both files are needed; without either one the routine leaves before retAFPfont is
        ' touched.
        If (Len(newCPfilename) = 0) Or (Len(newCFfilename) = 0) Then
            Exit Sub
        End If

        newFCCPN = afpCodePageName
        newFCCSN = afpCharSetName

        ReDim newPCItems(0)
        newPCHfilename = ""
        newCPcsName = ""

        tmpPCHfilenum = -1
        ' A code page inside the input file is read through the input's open handle; the match
        ' here is case-sensitive.
        If StrComp(afpFileName, newCPfilename, CompareMethod.Binary) = 0 Then
            tmpPCHfilenum = AFP2PDF_CurrFileState.afpFileNumber
        End If
        ' newPCItems receives the character name for each slot, and newFCCslen receives the
        ' highest slot value; every per-character array below is indexed by these slots.
        retValLoaded = modAFP.AFPread_GetCodePageInfo(newCPfilename, newCPlength, _
                        newPCItems, newPCHfilename, newNumDefaults, 0, newNCHAR, newCPcsName, newFCCslen, tmpPCHfilenum)

        ' The font is emptied and set up for newFCCslen before any CharWidths, CharIsValid or
        ' Chars entry is written below.
        AFP2PDF_DoAllRes_GetFont_AFP_Empty(retAFPfont, newFCCslen)

        retAFPfont.internalID = tmpKeyStr
        retAFPfont.fntFontName = tmpCodedFontName
        retAFPfont.DefaultCharVal = newNumDefaults
        retAFPfont.SpaceCharVal = newNCHAR
        retAFPfont.CF_FileName = newCSfilename
        retAFPfont.CP_FileName = newCPfilename
        retAFPfont.CS_FileName = newCFfilename

        retAFPfont.HighestCharVal = newFCCslen

        '//++   All of the Char Offsets stored relative to this point.

        If StrComp(afpFileName, newCFfilename, CompareMethod.Text) <> 0 Then
            modFileAPI.FileNum_OpenBINARY_ReadOnly(newCFfilename, newCSfilenum)
            Z = FileNum_GetFileSize(newCSfilenum)
        Else
            newCSfilenum = AFP2PDF_CurrFileState.afpFileNumber
            Z = AFP2PDF_CurrFileState.afpFileSize
        End If

        ' Scanning starts at the character set's position as reported by the resource lookup.
        newFMLptr = newCFlength
        ReDim tmpGCarray(0)
        tmpGCidx = 0
        SFid = 0

        newFNCavg = -1

        ' Indices 0 to 65536 cover any 16-bit graphic character id; other ids are skipped by the
        ' guard where entries are stored.
        ReDim tmpGCmetricOrder(65536)

        newFNDft = ""

        ReDim tmpFMPtrList(0)
        ReDim tmpFMPlenList(0)
        ' The pattern lists start with 201 slots (0 to 200) and double when full.
        tmpFMPmax = 200
        ReDim tmpFMPtrList(tmpFMPmax)
        ReDim tmpFMPlenList(tmpFMPmax)

        tmpSetMMignore = False
        tmpSetBigChars = False

        ' The outer loop ends at the end of the file or by jumping to LabelExitFont on End Font.
        Do While (newFMLptr < Z)

            ' Cases ending in Exit Do are stepped past by the advance after this inner loop. The
            ' FNI and FNM branches that do not exit move newFMLptr themselves and read the next
            ' field at once. This lets a finished FNI jump back to a remembered FNM.
            Do
                ' Reads the structured field id and length at newFMLptr through the character
                ' set's handle.
                modAFP.AFPfile_ReadField(afpFileName, newFMLptr, tmpFieldID, tmpFieldLen, newCSfilenum)

                Select Case tmpFieldID

                    ' End Font goes straight to the offset relocation, skipping the final advance.
                    Case &HD3A989 'EFN - End Font
                        GoTo LabelExitFont

                    Case &HD3A789 'FNC - Font Control
                        ReDim tmpBytes(tmpFieldLen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                        modAFP.AFP_GetFNCinfo_Bytes(tmpBytes, tmpFieldLen, tmpFNCpixA, _
                                    tmpFNCmaxB, tmpFNCdpX, tmpFNCdpY, tmpFNCnc, 0, _
                                    0, 0, _
                                    tmpFNCavg, 0, _
                                    0, tmpFNCesc)

                        retAFPfont.dpiX = tmpFNCdpX
                        retAFPfont.dpiY = tmpFNCdpY
                        retAFPfont.maxHeight = tmpFNCmaxB

                        ' FNC also supplies tmpFNCnc, which scales each character's pattern offset
                        ' in the FNM branch, so FNC has to come before the FNM that is applied.
                        retAFPfont.fntTechnology = tmpFNCesc

                        Exit Do

                    Case &HD3A689 'FND - Font Descriptor
                        ReDim tmpBytes(tmpFieldLen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                        modAFP.AFP_GetFNDinfo_Bytes(tmpBytes, newFNDft, 0, 0, _
                                    tmpFNDpointS, False, False, False, False, _
                                    0, 0)
                        ' Chr(255) padding is removed, the name is converted from EBCDIC and then
                        ' trimmed.
                        newFNDft = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(newFNDft, Chr(255), "")))

                        retAFPfont.NominalVSize = tmpFNDpointS

                        Exit Do

                    Case &HD3EE89 'FNG - Font Patterns
                        ' With the start capacity of 200, index 201 triggers growth to 400; ReDim
                        ' Preserve keeps the recorded entries.
                        If tmpFMPptrListIDX > tmpFMPmax Then
                            tmpFMPmax = tmpFMPmax * 2
                            ReDim Preserve tmpFMPtrList(tmpFMPmax)
                            ReDim Preserve tmpFMPlenList(tmpFMPmax)
                        End If
                        ' newFMLptr + 9 is stored with the field length; the relocation after
                        ' LabelExitFont uses these pairs.
                        tmpFMPtrList(tmpFMPptrListIDX) = newFMLptr + 9
                        tmpFMPlenList(tmpFMPptrListIDX) = tmpFieldLen
                        tmpFMPptrListIDX = tmpFMPptrListIDX + 1

                        Exit Do

                    Case &HD3AE89 'FNO - Font Orientation
                        ReDim tmpBytes(tmpFieldLen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                        modAFP.AFP_GetFNOinfo_Bytes(tmpBytes, 0, _
                                tmpFNOspaceInc, tmpFNOindexNum, tmpFNIdefGC, tmpFNOicBias, tmpFNIdefNC, 0, 0, 0)
                        ' FNO also sets tmpFNOindexNum, which picks the FNI used, and the defaults
                        ' tmpFNIdefGC and tmpFNIdefNC. If no FNO precedes the index, the number
                        ' stays 0 and the first FNI is taken.
                        retAFPfont.SpaceCharInc = tmpFNOspaceInc

                        Exit Do

                    Case &HD3AC89 'FNP - Font Position
                        ReDim tmpBytes(tmpFieldLen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                        modAFP.AFP_GetFNPinfo_Bytes(tmpBytes, 0, 0, _
                                        tmpFNPyoffst, tmpFNPyincrm)
                        retAFPfont.ULpos = tmpFNPyoffst
                        retAFPfont.ULwidth = tmpFNPyincrm

                        Exit Do

                    Case &HD38C89 'FNI - Font Index
                        '..
                        '.. Only the index that matches the orientation is used.
                        '..
                        If SFid <> tmpFNOindexNum Then
                            SFid = SFid + 1
                            Exit Do
                        End If

                        ' Reached on a reread after the selected index was applied; stepping past
                        ' here lets the inner loop read the next field.
                        If tmpSetMMignore Then
                            'Ignore Metric records -
                            newFMLptr = newFMLptr + tmpFieldLen
                        Else

                            ReDim tmpBytes(tmpFieldLen - 1)
                            modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                            ' tmpGCarray receives the graphic character names in index order and
                            ' tmpGCcount their number; the FNM branch relies on the same order.
                            modAFP.AFP_GetFNIinfo_GCGIDarray_Bytes(tmpBytes, tmpFieldLen, _
                                tmpGCarray, tmpGCcount)

                            ' Every code page slot carrying the same name receives the metrics. X
                            ' = j + 1 resumes the search after each hit, so names at slots 65 and
                            ' 97 both get filled.
                            For i = 0 To tmpGCcount - 1

                                X = 0
                                Do
                                    j = ArrayS_FindItem2(newPCItems, newFCCslen + 1, tmpGCarray(i), X)
                                    If j <> -1 Then

                                        modAFP.AFP_GetFNIinfo_CharProps_Bytes(tmpBytes, i, _
                                                    newFNIcharWidth, newFNIsAscend, newFNIsDescend, newFNIgcid, newFNIbsA, newFNIbsC, newFNIbsD, newFNIbsLeft)

                                        retAFPfont.CharWidths(j) = newFNIcharWidth
                                        retAFPfont.CharIsValid(j) = True

                                        ' Records which slot each graphic character id landed on;
                                        ' when several slots share a name, the last one wins.
                                        If newFNIgcid >= 0 AndAlso newFNIgcid <= UBound(tmpGCmetricOrder) Then
                                            tmpGCmetricOrder(newFNIgcid) = j
                                        End If
                                        tmpGCidx = tmpGCidx + 1

                                        retAFPfont.Chars(j).Increment = newFNIcharWidth
                                        retAFPfont.Chars(j).BLoffset = newFNIbsLeft

                                        ' Nonzero defaults from FNO replace the per-character
                                        ' increment and baseline offset.
                                        If tmpFNIdefGC <> 0 Then
                                            retAFPfont.Chars(j).Increment = tmpFNIdefGC
                                        End If
                                        If tmpFNIdefNC <> 0 Then
                                            retAFPfont.Chars(j).BLoffset = tmpFNIdefNC
                                        End If

                                        retAFPfont.Chars(j).aSpace = newFNIbsA
                                        retAFPfont.Chars(j).bSpace = newFNIbsC + 1
                                        retAFPfont.Chars(j).cSpace = newFNIbsD

                                        retAFPfont.Chars(j).Ascender = newFNIsAscend
                                        retAFPfont.Chars(j).Descender = newFNIsDescend

                                        retAFPfont.Chars(j).CharName = tmpGCarray(i)

                                        X = j + 1
                                    End If
                                Loop Until j = -1

                            Next

                            ' After the index, the scan jumps back to a previously seen FNM so its
                            ' map can be applied now that the names are known. Without one the
                            ' pointer stays put, and the same FNI is reread and skipped.
                            tmpSetMMignore = True

                            '// Use the Index or Metrics depending on the flag.
                            If tmpSetBigChars = True Then
                                newFMLptr = tmpFNMendOffset
                            End If
                        End If

                    Case &HD3A289 'FNM - Font Patterns Map

                        ' An FNM met before the selected index is only remembered and stepped
                        ' over; the jump from the FNI branch brings the scan back here.
                        tmpSetBigChars = True

                        tmpFNMendOffset = newFMLptr
                        tmpFNMendOffset = newFMLptr

                        If tmpSetMMignore Then
                            ReDim tmpBytes(tmpFieldLen - 1)
                            modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                            ' Entry i of the map goes to every slot whose name matches entry i of
                            ' the index. Example: a relative offset of 12 with tmpFNCnc of 4
                            ' stores 48.
                            For i = 0 To tmpGCcount - 1
                                tmpOrderIdx = tmpGCmetricOrder(i)
                                X = 0
                                Do
                                    j = ArrayS_FindItem2(newPCItems, newFCCslen + 1, tmpGCarray(i), X)
                                    If j <> -1 AndAlso tmpOrderIdx > -1 Then
                                        modAFP.AFP_GetFNMinfo_Bytes(tmpBytes, tmpFieldLen, i, tmpNumCols, tmpNumRows, tmpCharOffset)
                                        retAFPfont.Chars(j).NumCols = tmpNumCols
                                        retAFPfont.Chars(j).NumRows = tmpNumRows
                                        retAFPfont.Chars(j).Offset = tmpCharOffset * tmpFNCnc
                                    End If
                                    ' When j is -1 the loop ends anyway, so the reset of X does
                                    ' not matter.
                                    X = j + 1
                                Loop Until j = -1
                            Next

                            Exit Do
                        End If

                        newFMLptr = newFMLptr + tmpFieldLen

                    Case Else
                        Exit Do

                End Select
            Loop

            ' Moves past the field handled by a case that exited the inner loop.
            newFMLptr = newFMLptr + tmpFieldLen

        Loop

' Each Offset is rebased on the first FNG's recorded position. For each later FNG whose position
' minus 10 it passes, 9 plus the gap after the previous FNG is added. Example: FNGs at 109 (length
' 100) and 218; relative 150 gives 259, which exceeds 208, then 268, plus 218 − 209 = 9, so 277.
' Unfilled slots get the base as well.
LabelExitFont:

        For i = 0 To UBound(retAFPfont.Chars)
            retAFPfont.Chars(i).Offset = retAFPfont.Chars(i).Offset + tmpFMPtrList(0)
            For k = 1 To tmpFMPptrListIDX - 1
                If retAFPfont.Chars(i).Offset > tmpFMPtrList(k) - 10 Then
                    retAFPfont.Chars(i).Offset = retAFPfont.Chars(i).Offset + 9
                    retAFPfont.Chars(i).Offset = retAFPfont.Chars(i).Offset + (tmpFMPtrList(k) - (tmpFMPtrList(k - 1) + tmpFMPlenList(k - 1)))
                End If
            Next
        Next

        ' Only the handle opened for a separate character-set file is closed; the input's handle
        ' stays open.
        If StrComp(afpFileName, newCFfilename, CompareMethod.Text) <> 0 Then
            modFileAPI.FileNum_Close((newCSfilenum))
        End If

        ReDim tmpFMPtrList(0)

    End Sub

    ''' <summary>
    ''' Resolves the same resources as the method above, then reads every structured field once, in
    ''' order, until End Font or end of file. Font-level values are kept from the last field of each
    ''' kind. The bytes of the selected FNI and the whole FNM table are held until the scan ends.
    ''' Afterwards each code page slot is matched by name to the index, and its raster data is taken
    ''' from the map by graphic character id.
    ''' </summary>
    Private Sub AFP2PDF_DoAllRes_GetFont_AFP_SuperNew(ByVal afpFileName As String, ByVal afpCodedFontName As String, ByVal afpCodePageName As String, ByVal afpCharSetName As String, ByVal afpFontsPath As String, ByRef retAFPfont As AFPfont, ByVal ExternalResourcePaths As String)

        Dim retValLoaded As Boolean

        Dim newCPfilename As String
        Dim newPCHfilename As String
        Dim newCPcsName As String
        Dim newPCItems() As String

        Dim newCPlength, newCSIDlength, newCFlength As Long

        Dim newCSfilename As String
        Dim newCSfilenum As Integer
        Dim newFCname As String

        Dim newFCCPN As String
        Dim newFCCSN As String
        Dim newFCCslen As Integer

        Dim newCFfilename As String
        Dim newFMLptr As Long

        Dim newFNDft As String

        Dim newNCHAR As Integer
        Dim newNumDefaults As Integer

        Dim newFNIcharWidth As Integer
        Dim newFNIsAscend As Integer
        Dim newFNIsDescend As Integer
        Dim newFNIgcid As Integer
        Dim newFNIbsA As Integer
        Dim newFNIbsC As Integer
        Dim newFNIbsD As Integer
        Dim newFNIbsLeft As Integer

        Dim tmpBytes() As Byte
        Dim tmpFNIbytes() As Byte

        Dim i, j, k As Integer

        Dim SFid As Integer

        Dim tmpGCidx As Integer
        Dim tmpGCcount As Integer
        Dim tmpGCarray() As String
        Dim tmpCharName As String

        Dim tmpPCHfilenum As Integer
        Dim tmpCSIDfilenum As Integer
        Dim z As Long

        Dim tmpFieldLen As Integer
        Dim tmpFieldID As Integer

        Dim tmpSetMMignore As Boolean

        Dim tmpFNCdpX As Integer
        Dim tmpFNCdpY As Integer
        Dim tmpFNCpixA As Integer
        Dim tmpFNCmaxB As Integer
        Dim tmpFNCnc As Integer
        Dim tmpFNCavg As Integer
        Dim tmpFNCesc As Byte

        Dim tmpFNDpointS As Double

        Dim tmpFNOspaceInc As Integer
        Dim tmpFNOindexNum As Integer
        Dim tmpFNIdefGC As Integer
        Dim tmpFNOicBias As Integer
        Dim tmpFNIdefNC As Integer
        Dim tmpFNOnMrows As Integer

        Dim tmpFNPyincrm As Double
        Dim tmpFNPyoffst As Integer

        Dim tmpFNMcount As Integer
        ' Parallel arrays filled from the last FNM; entries are looked up by the graphic character
        ' id read from the index.
        Dim tmpFNMnumCols() As Integer
        Dim tmpFNMnumRows() As Integer
        Dim tmpFNMoffsets() As Long

        Dim tmpFMPtrList() As Long
        Dim tmpFMPlenList() As Integer
        Dim tmpFMPptrListIDX As Integer

        Const tmpSpaceStr As String = "        "
        Dim tmpKeyStr As String

        tmpKeyStr = afpCodedFontName & tmpSpaceStr & afpCodePageName & tmpSpaceStr & afpCharSetName & tmpSpaceStr

        newFCname = ""
        newCSfilename = ""
        newFCCPN = ""
        newCPfilename = ""
        newFCCSN = ""
        newCFfilename = ""

        If (Len(afpCodedFontName) <> 0) Then
            retValLoaded = modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, afpCodedFontName, newCSfilename, newCSIDlength, 0, ExternalResourcePaths)

            If retValLoaded = False Then
                retValLoaded = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCodedFontName, newCSfilename, newCSIDlength, 0, ExternalResourcePaths)
            End If

            If (retValLoaded = True) Then
                newFCname = afpCodedFontName
                If (newCSfilename = afpFileName) Then
                    tmpCSIDfilenum = AFP2PDF_CurrFileState.afpFileNumber
                Else
                    tmpCSIDfilenum = -1
                End If
                retValLoaded = modAFP.AFPread_GetCodedFontInfo(newCSfilename, afpCodedFontName, newFCCPN, newFCCSN, 0, 0, _
                                                                True, newCSIDlength, tmpCSIDfilenum)
                If (retValLoaded = True) Then
                    afpCodePageName = newFCCPN
                    afpCharSetName = newFCCSN
                End If
            End If
        End If

        retValLoaded = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCodePageName, newCPfilename, newCPlength, 0, ExternalResourcePaths)
        retValLoaded = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCharSetName, newCFfilename, newCFlength, 0, ExternalResourcePaths) And retValLoaded

        'if the AFP resource library is not set-up properly either
        '   these files exist as simple ASCII file names, or
        '   they exist as either ASCII or EBCDIC resources.
        If (Len(afpCodedFontName) = 0) And (Len(afpCodePageName) <> 0) And (Len(afpCharSetName) <> 0) Then
            If retValLoaded = False Then
                retValLoaded = modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, afpCodePageName, newCPfilename, newCPlength, 0, ExternalResourcePaths)
                retValLoaded = modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, afpCharSetName, newCFfilename, newCFlength, 0, ExternalResourcePaths)
            End If
        End If

        Dim tmpCodedFontName As String
        If (Len(afpCodedFontName) <> 0) Then
            tmpCodedFontName = afpCodedFontName
        Else
            tmpCodedFontName = afpCodePageName & ":" & afpCharSetName
        End If

        ' Leaving here keeps retAFPfont unchanged, as in the method above.
        If (Len(newCPfilename) = 0) Or (Len(newCFfilename) = 0) Then
            'not all of the resources were found.
            Exit Sub
        End If

        newFCCPN = afpCodePageName
        newFCCSN = afpCharSetName

        ReDim newPCItems(0)
        newPCHfilename = ""
        newCPcsName = ""

        tmpPCHfilenum = -1
        If StrComp(afpFileName, newCPfilename, CompareMethod.Binary) = 0 Then
            tmpPCHfilenum = AFP2PDF_CurrFileState.afpFileNumber
        End If
        retValLoaded = modAFP.AFPread_GetCodePageInfo(newCPfilename, newCPlength, _
                        newPCItems, newPCHfilename, newNumDefaults, 0, newNCHAR, newCPcsName, newFCCslen, tmpPCHfilenum)

        ' Empty runs before the scan, but Chars is dimensioned again after it, so the
        ' per-character entries come only from that later pass.
        AFP2PDF_DoAllRes_GetFont_AFP_Empty(retAFPfont, newFCCslen)

        If StrComp(afpFileName, newCFfilename, CompareMethod.Text) <> 0 Then
            modFileAPI.FileNum_OpenBINARY_ReadOnly(newCFfilename, newCSfilenum)
            z = FileNum_GetFileSize(newCSfilenum)
        Else
            newCSfilenum = AFP2PDF_CurrFileState.afpFileNumber
            z = AFP2PDF_CurrFileState.afpFileSize
        End If

        newFMLptr = newCFlength
        ReDim tmpGCarray(0)
        tmpGCidx = 0
        SFid = 0
        ReDim tmpFNIbytes(0)
        ReDim tmpFNMnumCols(0)
        ReDim tmpFNMnumRows(0)
        ReDim tmpFNMoffsets(0)

        newFNDft = ""

        ReDim tmpFMPtrList(0)
        ReDim tmpFMPlenList(0)
        ReDim tmpFMPtrList(200)
        ReDim tmpFMPlenList(200)

        tmpSetMMignore = False

        ' Each field is handled once and stepped past at the end of the loop body; End Font leaves
        ' the loop.
        Do While (newFMLptr < z)

            modAFP.AFPfile_ReadField(afpFileName, newFMLptr, tmpFieldID, tmpFieldLen, newCSfilenum)

            Select Case tmpFieldID

                Case &HD3A989 'EFN - End Font
                    Exit Do

                Case &HD3A789 'FNC - Font Control
                    ReDim tmpBytes(tmpFieldLen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                    modAFP.AFP_GetFNCinfo_Bytes(tmpBytes, tmpFieldLen, tmpFNCpixA, _
                                tmpFNCmaxB, tmpFNCdpX, tmpFNCdpY, tmpFNCnc, 0, _
                                0, 0, _
                                tmpFNCavg, 0, _
                                0, tmpFNCesc)

                Case &HD3A689 'FND - Font Descriptor
                    ReDim tmpBytes(tmpFieldLen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                    modAFP.AFP_GetFNDinfo_Bytes(tmpBytes, newFNDft, 0, 0, _
                                tmpFNDpointS, False, False, False, False, _
                                0, 0)

                Case &HD3EE89 'FNG - Font Patterns
                    If tmpFMPptrListIDX > UBound(tmpFMPtrList) Then
                        ' Doubles the capacity, e.g. 200 to 400; the length list is sized from the
                        ' new bound so both lists stay the same length.
                        ReDim Preserve tmpFMPtrList(UBound(tmpFMPtrList) * 2)
                        ReDim Preserve tmpFMPlenList(UBound(tmpFMPtrList))
                    End If
                    tmpFMPtrList(tmpFMPptrListIDX) = newFMLptr + 9
                    tmpFMPlenList(tmpFMPptrListIDX) = tmpFieldLen
                    tmpFMPptrListIDX = tmpFMPptrListIDX + 1

                Case &HD3AE89 'FNO - Font Orientation
                    ReDim tmpBytes(tmpFieldLen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                    modAFP.AFP_GetFNOinfo_Bytes(tmpBytes, 0, _
                            tmpFNOspaceInc, tmpFNOindexNum, tmpFNIdefGC, tmpFNOicBias, tmpFNIdefNC, tmpFNOnMrows, 0, 0)

                Case &HD3AC89 'FNP - Font Position
                    ReDim tmpBytes(tmpFieldLen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                    modAFP.AFP_GetFNPinfo_Bytes(tmpBytes, 0, 0, _
                                    tmpFNPyoffst, tmpFNPyincrm)

                Case &HD38C89 'FNI - Font Index
                    ' Here SFid also advances on the match, so only the (index number + 1)-th FNI
                    ' is read. If none matches, tmpGCarray keeps one empty name and no slot gets
                    ' metrics.
                    If SFid <> tmpFNOindexNum Then
                        SFid = SFid + 1
                    Else
                        ReDim tmpBytes(tmpFieldLen - 1)
                        modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                        modAFP.AFP_GetFNIinfo_GCGIDarray_Bytes(tmpBytes, tmpFieldLen, _
                            tmpGCarray, tmpGCcount)

                        SFid = SFid + 1
                        ' The next ReDim of tmpBytes creates a new array, so tmpFNIbytes keeps
                        ' this index's contents until the scan ends.
                        tmpFNIbytes = tmpBytes
                    End If

                Case &HD3A289 'FNM - Font Patterns Map
                    ReDim tmpBytes(tmpFieldLen - 1)
                    modFileAPI.FileNum_Binary_GetBytes(newCSfilenum, newFMLptr, -1, tmpBytes)

                    modAFP.AFP_GetFNMinfoALL_Bytes(tmpBytes, tmpFieldLen, tmpFNMcount, tmpFNMnumCols, tmpFNMnumRows, tmpFNMoffsets)

            End Select

            newFMLptr = newFMLptr + tmpFieldLen

        Loop

        ' Assigned after the scan, so each value comes from the last field of its kind, or stays 0
        ' when that field never appeared.
        retAFPfont.internalID = tmpKeyStr
        retAFPfont.fntFontName = tmpCodedFontName
        retAFPfont.DefaultCharVal = newNumDefaults
        retAFPfont.SpaceCharVal = newNCHAR
        retAFPfont.CF_FileName = newCSfilename
        retAFPfont.CP_FileName = newCPfilename
        retAFPfont.CS_FileName = newCFfilename
        retAFPfont.HighestCharVal = newFCCslen
        retAFPfont.SpaceCharInc = tmpFNOspaceInc
        retAFPfont.NominalVSize = tmpFNDpointS
        retAFPfont.dpiX = tmpFNCdpX
        retAFPfont.dpiY = tmpFNCdpY
        retAFPfont.maxHeight = tmpFNCmaxB
        retAFPfont.fntTechnology = tmpFNCesc
        retAFPfont.ULpos = tmpFNPyoffst
        retAFPfont.ULwidth = tmpFNPyincrm

        ' ReDim without Preserve gives fresh Chars entries for slots 0 to newFCCslen, the range
        ' the loop below covers.
        ReDim retAFPfont.Chars(newFCCslen)

        tmpCharName = ""
        j = -1
        ' Slots whose code page name is empty are skipped. Otherwise the first index entry with
        ' that exact name supplies the metrics, so a shared name gives every such slot the same
        ' values.
        For i = 0 To newFCCslen
            tmpCharName = newPCItems(i)
            If tmpCharName <> "" Then
                j = ArrayS_FindItem(tmpGCarray, tmpGCarray.Length, tmpCharName)
                If j <> -1 Then
                    modAFP.AFP_GetFNIinfo_CharProps_Bytes(tmpFNIbytes, j, _
                                newFNIcharWidth, newFNIsAscend, newFNIsDescend, newFNIgcid, newFNIbsA, newFNIbsC, newFNIbsD, newFNIbsLeft)

                    With retAFPfont
                        .CharWidths(i) = newFNIcharWidth
                        .CharIsValid(i) = True

                        .Chars(i).Increment = newFNIcharWidth
                        .Chars(i).BLoffset = newFNIbsLeft

                        ' Nonzero FNO defaults override the per-character increment and baseline
                        ' offset, as in the method above.
                        If tmpFNIdefGC <> 0 Then
                            .Chars(i).Increment = tmpFNIdefGC
                        End If
                        If tmpFNIdefNC <> 0 Then
                            .Chars(i).BLoffset = tmpFNIdefNC
                        End If

                        .Chars(i).aSpace = newFNIbsA
                        .Chars(i).bSpace = newFNIbsC + 1
                        .Chars(i).cSpace = newFNIbsD

                        .Chars(i).Ascender = newFNIsAscend
                        .Chars(i).Descender = newFNIsDescend
                        .Chars(i).CharName = tmpGCarray(j)

                        ' The map is indexed by graphic character id; ids outside any of the three
                        ' arrays leave the raster fields at 0.
                        If newFNIgcid >= 0 AndAlso newFNIgcid <= UBound(tmpFNMnumCols) _
                            AndAlso newFNIgcid <= UBound(tmpFNMnumRows) _
                            AndAlso newFNIgcid <= UBound(tmpFNMoffsets) Then
                            .Chars(i).NumCols = tmpFNMnumCols(newFNIgcid)
                            .Chars(i).NumRows = tmpFNMnumRows(newFNIgcid)
                            .Chars(i).Offset = tmpFNMoffsets(newFNIgcid)
                        End If
                    End With
                End If
            End If
        Next

        ' Add this on so it is a real file offset not the relative offset.
        For i = 0 To UBound(retAFPfont.Chars)
            ' Same relocation as after LabelExitFont above: rebases on the first FNG and adds 9
            ' plus the gap for each later FNG passed.
            retAFPfont.Chars(i).Offset = retAFPfont.Chars(i).Offset + tmpFMPtrList(0)
            For k = 1 To tmpFMPptrListIDX - 1
                If retAFPfont.Chars(i).Offset > tmpFMPtrList(k) - 10 Then
                    retAFPfont.Chars(i).Offset = retAFPfont.Chars(i).Offset + 9
                    retAFPfont.Chars(i).Offset = retAFPfont.Chars(i).Offset + (tmpFMPtrList(k) - (tmpFMPtrList(k - 1) + tmpFMPlenList(k - 1)))
                End If
            Next
        Next

        ' Closes only the character-set handle this method opened.
        If StrComp(afpFileName, newCFfilename, CompareMethod.Text) <> 0 Then
            modFileAPI.FileNum_Close((newCSfilenum))
        End If

        ReDim tmpFMPtrList(0)

    End Sub

    ''' <summary>
    ''' Returns the index of the first of the first arrayItemCount entries that equals StringToFind
    ''' exactly (case-sensitive), or -1. A count of 0 or less returns -1. Example: {"A","B","B"}
    ''' with count 3 and "B" gives 1.
    ''' </summary>
    Private Function ArrayS_FindItem(ByRef ArrayToSearch() As String, ByVal arrayItemCount As Integer, ByVal StringToFind As String) As Integer

        Dim TheIndex As Integer
        Dim TheItem As Integer

        TheIndex = -1

        For TheItem = 0 To arrayItemCount - 1
            If (StrComp(ArrayToSearch(TheItem), StringToFind, CompareMethod.Binary) = 0) Then
                TheIndex = TheItem
                Exit For
            End If
        Next

        ArrayS_FindItem = TheIndex

    End Function

    ''' <summary>
    ''' Scans from startingIndex up to the array's upper bound; arrayItemCount does not limit the
    ''' search. Returns the first exact case-sensitive match or -1. A startingIndex past the bound
    ''' gives -1, which ends the callers' repeat-search loops.
    ''' </summary>
    Private Function ArrayS_FindItem2(ByRef ArrayToSearch() As String, ByVal arrayItemCount As Integer, ByVal StringToFind As String, ByVal startingIndex As Integer) As Integer

        Dim TheIndex, StartBound, EndBound As Integer
        Dim TheItem As Integer

        TheIndex = -1

        ' Errors from reading the bounds are suppressed, leaving EndBound at 0.
        On Error Resume Next
        EndBound = UBound(ArrayToSearch)
        StartBound = LBound(ArrayToSearch)
        On Error GoTo 0

        TheIndex = -1
        For TheItem = startingIndex To EndBound
            If (StrComp(ArrayToSearch(TheItem), StringToFind, CompareMethod.Binary) = 0) Then
                TheIndex = TheItem
                Exit For
            End If
        Next

        ArrayS_FindItem2 = TheIndex

    End Function
    ''' <summary>
    ''' Returns UBound of the array. Errors are suppressed, so an array that cannot be read leaves
    ''' the result at its starting -1. An empty array also gives -1, since that is its UBound.
    ''' </summary>
    Private Function ArrayS_GetUBound(ByRef stringArray() As String) As Integer
        Dim retUBound As Integer
        Dim tmpStrA As String
        Dim tmpUbound As Integer = -1
        retUBound = -1
        tmpStrA = ""
        On Error Resume Next
        tmpStrA = stringArray(0)
        tmpUbound = UBound(stringArray)
        On Error GoTo 0
        retUBound = tmpUbound
        ArrayS_GetUBound = retUBound
    End Function
    ''' <summary>
    ''' Fits a size inside maxWidth by maxHeight while keeping its aspect ratio, enlarging as well
    ''' as shrinking. For example, 400×300 into 200×100 scales by 0.5 to 200×150. That is too tall,
    ''' so it scales by 1/3 instead, giving 133×100. A size of 100×50 into 200×200 gives 200×100.
    ''' </summary>
    Public Sub Math_ScaleSize(ByVal inpWidth As Double, _
                                ByVal inpHeight As Double, _
                                ByVal maxWidth As Integer, _
                                ByVal maxHeight As Integer, _
                                ByRef newWidth As Integer, _
                                ByRef newHeight As Integer)

        Dim tmpHeight As Integer
        Dim tmpWidth As Integer

        Dim scaleDivisor As Double


        scaleDivisor = maxWidth / inpWidth

        ' Assigning the Double products to Integer rounds them to the nearest whole number, with
        ' halves going to the even neighbour.
        tmpWidth = inpWidth * scaleDivisor
        tmpHeight = inpHeight * scaleDivisor

        ' Width is fitted first; only when that makes the height too large is the height used to
        ' set the scale instead.
        If tmpHeight > maxHeight Then
            scaleDivisor = maxHeight / inpHeight
            tmpWidth = inpWidth * scaleDivisor
            tmpHeight = inpHeight * scaleDivisor
        End If

        newWidth = tmpWidth
        newHeight = tmpHeight

    End Sub

End Class
