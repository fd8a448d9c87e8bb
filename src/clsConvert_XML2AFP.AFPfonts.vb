' Builds AFP font metric records from a coded font name or from separate code page and character
' set names, and caches them per output stream; the rest of the file holds small string helpers.
' The main function first checks the cache, which is valid only while the caller's stream is
' XMLtoAFP_CurrOutputStream. It then resolves the coded font to code page and char set names,
' finds those resource files, and walks the char set's structured fields. It matches each code
' page entry to a character name and copies that character's metrics. Only fonts whose code page
' and char set files both resolve are added to XMLtoAFP_FileFonts through
' VELVODOR_AFPfont_AddToResArray.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class clsConvert_XML2AFP
	
	''' <summary>
	''' Returns a fully populated font, or a bare font carrying only its name and point size when a
	''' resource file is missing. ExternalResourcePaths is not read here; searches use the
	''' class-level XMLtoAFP_CurrResPath_* paths.
	''' </summary>
	Private Function VELVODOR_AFPfont_GetFromFontName_SuperNew( _
ByRef outAFPstream As Stream, _
Optional ByVal afpCodedFontName As String = "", _
Optional ByVal afpCodePageName As String = "", _
Optional ByVal afpCharSetName As String = "", _
Optional ByVal afpOutlinePtSize As Double = 0, _
Optional ByVal ExternalResourcePaths As String = "" _
) As VELVODOR_AFPfont
		
		Dim tmpAFPfont As VELVODOR_AFPfont
		' The empty font supplies the defaults: space as the default and space character, 65536
		' Chars and CharIsValid slots, and "UNKNOWN" as the name.
		Call VELVODOR_AFPfont_GetEmptyAFPfont(tmpAFPfont)
		
		' The cache belongs to a single stream, so a different stream skips the lookup and later
		' causes the cache to be cleared when the font is added.
		If outAFPstream Is XMLtoAFP_CurrOutputStream Then
			'******** use the cached font if it exists *************
			Dim tmpFontIDstring As String
			'***** first look for it in the cache *********************
			tmpFontIDstring = Trim(afpCodedFontName)
			Dim i As Integer
			For i = 0 To XMLtoAFP_FileFontCount - 1
				' The match is on the trimmed coded font name against fntFontName, with a binary
				' comparison. A font stored under its char set name, because it had no coded font,
				' will not match here.
				If StrComp(XMLtoAFP_FileFonts(i).fntFontName, tmpFontIDstring) = 0 Then
					tmpAFPfont = XMLtoAFP_FileFonts(i)
					' A cached font keeps its metrics, but the returned record takes the point
					' size requested by this call.
					tmpAFPfont.mcfOutlinePointSize = afpOutlinePtSize
					VELVODOR_AFPfont_GetFromFontName_SuperNew = tmpAFPfont
					GoTo ExitSub
				End If
			Next i
		End If
		
		tmpAFPfont.internalID = afpCodedFontName & afpCodePageName & afpCharSetName
		
		'***** necessary variables *************************************************
		Dim ResID As Long
		Dim ResPath_CharSets As Long
		Dim TotalArrayCharNum As Integer
		
		'********* check for a code font file with this base name ****************
		Dim tmpCharSetName As String
		Dim tmpCodePageName As String
		Dim tmpCodedFontName As String
		
		Dim tmpCharSetFileFile As String
		Dim tmpCodePageFileFile As String
		Dim tmpCodedFontFileFile As String
		Dim Str_Comp As String
		tmpCharSetName = ""
		tmpCodePageName = ""
		tmpCodedFontName = ""
		tmpCharSetFileFile = ""
		tmpCodePageFileFile = ""
		tmpCodedFontFileFile = ""
		Str_Comp = ""
		
		' Under Option Strict Off a nonzero length counts as True, so an empty coded font name
		' skips this block and the passed code page and char set names are used unchanged.
		If Len(afpCodedFontName) Then
			
			tmpCodedFontFileFile = VELVODOR_FindResourceFile(afpCodedFontName, XMLtoAFP_CurrResPath_CodedFonts)
			If tmpCodedFontFileFile <> "" Then
				
				tmpCodedFontName = afpCodedFontName
				
				Dim maxCharInc As Integer
				maxCharInc = -1
				
				Dim ebcdicTwoByteFlag As Long
				ebcdicTwoByteFlag = 1
				
				Dim tmpBool As Boolean
				tmpBool = modAFP.AFPread_GetCodedFontInfo(tmpCodedFontFileFile, afpCodedFontName, tmpCodePageName, tmpCharSetName, 0, 0, True, ebcdicTwoByteFlag, maxCharInc)
				
				' The names read from the coded font are EBCDIC, so they are converted before they
				' replace the caller's names and are used for the file searches below.
				If tmpBool = True Then
					afpCodePageName = tmpCodePageName
					afpCodePageName = modAFP.AFP_ebcdic2ascii_String(afpCodePageName)
					
					afpCharSetName = tmpCharSetName
					afpCharSetName = modAFP.AFP_ebcdic2ascii_String(afpCharSetName)
				End If
				
			End If
		End If
		
		tmpCodePageFileFile = VELVODOR_FindResourceFile(afpCodePageName, XMLtoAFP_CurrResPath_CodePages)
		If tmpCodePageFileFile <> "" Then
			' ResID and ResPath_CharSets become 1 only when their file is found. If either file is
			' missing, the function exits at the check below, so later code always sees both as 1.
			ResID = 1 'for the code page list ONLY
		End If
		
		tmpCharSetFileFile = VELVODOR_FindResourceFile(afpCharSetName, XMLtoAFP_CurrResPath_CharSets)
		If tmpCharSetFileFile <> "" Then
			ResPath_CharSets = 1 'for the Char Sets list ONLY
		End If
		
		
		If Len(afpCodedFontName) Then
			tmpAFPfont.fntFontName = afpCodedFontName
		Else
			tmpAFPfont.fntFontName = afpCharSetName
		End If
		tmpAFPfont.mcfOutlinePointSize = afpOutlinePtSize
		
		' A missing file returns the bare font without caching it, so the next call with the same
		' names searches the disk again.
		If Len(tmpCharSetFileFile) = 0 Or Len(tmpCodePageFileFile) = 0 Then
			VELVODOR_AFPfont_GetFromFontName_SuperNew = tmpAFPfont
			Exit Function
		End If
		
		tmpCodePageName = afpCodePageName
		tmpCharSetName = afpCharSetName
		
		Dim CodePageCharArray(0) As String
		Dim CodePageCharArray_GCGID As String
		Dim tmpBuff As String
		Dim DefaultCharVal As Integer
		Dim SpaceCharVal As Integer
		CodePageCharArray_GCGID = ""
		tmpBuff = ""
		
		Call modAFP.AFPread_GetCodePageInfo(tmpCodePageFileFile, ResID, CodePageCharArray, CodePageCharArray_GCGID, DefaultCharVal, Nothing, SpaceCharVal, tmpBuff, TotalArrayCharNum, -1)
		' A negative count from the code page reader is clamped to 0, so Chars gets at least one
		' slot.
		If TotalArrayCharNum < 0 Then
			TotalArrayCharNum = 0
		End If
		
		ReDim tmpAFPfont.Chars(TotalArrayCharNum)
		
		'********* READ THE CHARSET ****************************
		
		Dim CharSetFileNum As Integer
		Dim CharSetSize As Long
		Dim ResBufferPos As Long
		
		Call FileNum_OpenBINARY_ReadOnly(tmpCharSetFileFile, CharSetFileNum)
		CharSetSize = FileNum_GetFileSize(CharSetFileNum)
		
		'*********** notes *****************************************
		'*** SI Offsets Array must be adjusted for the file as follows
		' > An ALL record could be before or after the SI reference
		' > add 9 bytes after each reference (one byte for Field Identifier, 8 bytes for MFR)
		' > Adjust for size of SI fields(s) up to the header SI ()
		
		ResBufferPos = ResPath_CharSets
		
		Dim ImaginalCharArray(0) As String
		Dim ImaginalCharCount As Integer
		Dim FNIrecordNameArray_COUNT As Integer
		FNIrecordNameArray_COUNT = 0
		Dim tmpRepeat As Integer
		tmpRepeat = 0
		Dim FNIrecordBuffer(0) As Byte
		Dim tmpFNxoffsets(0) As Integer
		Dim tmpFNyoffsets(0) As Integer
		Dim tmpFNGoffsets(0) As Long
		Dim AFPHEXtypeFaceName As String
		AFPHEXtypeFaceName = ""
		Dim FNIrecordBufferPos As Integer
		FNIrecordBufferPos = 0
		
		Dim OffsetsArraySize As Integer
		Dim OffsetsArray() As Long
		Dim FNGoffsets() As Integer
		OffsetsArraySize = 200
		ReDim OffsetsArray(OffsetsArraySize)
		ReDim FNGoffsets(OffsetsArraySize)
		
		Dim gotWidths As Boolean
		gotWidths = False
		
		Dim gotHeights As Boolean
		gotHeights = False
		
		Dim tmpNumOffsets As Integer
		Dim tmpByte() As Byte
		
		Dim tmpSI As Integer
		Dim tmpMaxW As Integer
		Dim tmpMaxH As Integer
		Dim tmpdpiX As Integer
		Dim tmpdpiY As Integer
		Dim tmpffs As Integer
		Dim tmpFontTech As Byte
		Dim tmpNominalVSize As Double
		
		Dim divLenW As Integer
		Dim MFRstartPos As Long
		Dim FNMrecord_Increment As Integer
		
		Dim FNOrecord_Increment As Integer
		Dim FNOrecord_Increment2 As Integer
		Dim FNOrecord_BLoffset As Integer
		Dim FNOrecord_BLoffset2 As Integer
		Dim FNOrecord_DecPtSzFlag As Integer
		Dim FNOrecord_ULposition As Integer
		Dim FNOrecord_ULthickness As Double
		
		Dim fldLen As Integer
		Dim FLDid As Integer
		
		'*** get the CHARSET STRUCTURE and loop through character definitions ***
NextCharSet:
		
		' The field loop ends on any of three conditions: the read position reaches the file size,
		' an EFN field is read, or the reader reports a negative length.
		If ResBufferPos >= CharSetSize Then
			GoTo EndNewCharSet
		End If
		
		' The reader returns the field's identifier and data length. After each case is handled,
		' the position is advanced by fldLen to reach the next field.
		Call modAFP.AFPfile_ReadField(Str_Comp, ResBufferPos, FLDid, fldLen, CharSetFileNum)
		If fldLen < 0 Then
			GoTo EndNewCharSet
		End If
		
		Select Case FLDid
			Case &HD3A989 'END FONT CHARACTER SET (EFN)
				
				GoTo EndNewCharSet
				
				
			Case &HD3A789 'FONT CONTROL (FNC)
				
				ReDim tmpByte(fldLen - 1)
				FileNum_Binary_GetBytes(CharSetFileNum, ResBufferPos, -1, tmpByte)
				Call modAFP.AFP_GetFNCinfo_Bytes(tmpByte, fldLen, tmpMaxW, tmpMaxH, tmpdpiX, tmpdpiY, tmpSI, 0, 0, 0, tmpffs, 0, 0, tmpFontTech)
				
				
			Case &HD3A689 'FONT DESCRIPTOR (FND)
				
				ReDim tmpByte(fldLen - 1)
				FileNum_Binary_GetBytes(CharSetFileNum, ResBufferPos, -1, tmpByte)
				Call modAFP.AFP_GetFNDinfo_Bytes(tmpByte, AFPHEXtypeFaceName, 0, 0, tmpNominalVSize, False, False, False, False, 0, 0)
				
				
			Case &HD3EE89 'FONT GLOBAL DATA (FNG)
				
				' ReDim(200) gives indices 0 to 200, so the arrays grow only once the count passes
				' 200. Each growth doubles the size, for example from 200 to 400.
				If tmpNumOffsets > OffsetsArraySize Then
					OffsetsArraySize = OffsetsArraySize * 2
					ReDim Preserve OffsetsArray(OffsetsArraySize)
					ReDim Preserve FNGoffsets(OffsetsArraySize)
				End If
				' The start of the FNG data and its length are recorded so that character raster
				' offsets can later be converted into file positions.
				OffsetsArray(tmpNumOffsets) = ResBufferPos + 9 'includes SI bytes
				FNGoffsets(tmpNumOffsets) = fldLen
				tmpNumOffsets = tmpNumOffsets + 1
				
				
			Case &HD3AE89 'FONT ORIENTATION (FNO)
				
				ReDim tmpByte(fldLen - 1)
				FileNum_Binary_GetBytes(CharSetFileNum, ResBufferPos, -1, tmpByte)
				' divLenW, read from the FNO, chooses which FNI field is parsed. For that
				' selection to apply, the FNO must come before the FNI fields in the file.
				Call modAFP.AFP_GetFNOinfo_Bytes(tmpByte, 0, FNOrecord_Increment, divLenW, FNOrecord_Increment2, FNOrecord_BLoffset2, FNOrecord_BLoffset, FNOrecord_DecPtSzFlag, 0, 0)
				
				tmpAFPfont.SpaceCharInc = FNOrecord_Increment
				
				
			Case &HD3AC89 'FONT PATTERN (FNP)
				
				ReDim tmpByte(fldLen - 1)
				FileNum_Binary_GetBytes(CharSetFileNum, ResBufferPos, -1, tmpByte)
				Call modAFP.AFP_GetFNPinfo_Bytes(tmpByte, 0, 0, FNOrecord_ULposition, FNOrecord_ULthickness)
				
				
			Case &HD38C89 'FONT CODE PAGE/GLOBAL ID (FNI)   '******** REPEATED FOR EACH CHAR *************
				
				' Only the FNI whose zero-based ordinal equals divLenW is parsed. For example,
				' with divLenW = 2, tmpRepeat goes 0, then 1, then 2, and the third FNI is read.
				' Every later FNI is skipped because tmpRepeat has moved past 2.
				If tmpRepeat <> divLenW Then
					tmpRepeat = tmpRepeat + 1
				Else
					ReDim tmpByte(fldLen - 1)
					FileNum_Binary_GetBytes(CharSetFileNum, ResBufferPos, -1, tmpByte)
					'this call will pre-process the array stored in ImaginalCharArray for all CHARACTER info
					Call modAFP.AFP_GetFNIinfo_GCGIDarray_Bytes(tmpByte, fldLen, ImaginalCharArray, ImaginalCharCount)
					
					tmpRepeat = tmpRepeat + 1
					' The raw bytes are kept so that per-character properties can be pulled from
					' them by index after the loop ends.
					FNIrecordBuffer = tmpByte
					
				End If
				
				
			Case &HD3A289 'FONT MAP (FNM)
				
				MFRstartPos = ResBufferPos
				ReDim tmpByte(fldLen - 1)
				FileNum_Binary_GetBytes(CharSetFileNum, ResBufferPos, -1, tmpByte)
				' The FNM tables of columns, rows and pattern offsets are indexed later by the FNM
				' index stored in each FNI character entry.
				Call modAFP.AFP_GetFNMinfoALL_Bytes(tmpByte, fldLen, FNMrecord_Increment, tmpFNxoffsets, tmpFNyoffsets, tmpFNGoffsets)
				
		End Select
		
		ResBufferPos = ResBufferPos + fldLen
		GoTo NextCharSet
		
EndNewCharSet: 
		
		Call FileNum_Close(CharSetFileNum)
		
		tmpAFPfont.DefaultCharVal = DefaultCharVal
		tmpAFPfont.SpaceCharVal = SpaceCharVal
		tmpAFPfont.CF_FileName = tmpCodedFontFileFile
		tmpAFPfont.CP_FileName = tmpCodePageFileFile
		tmpAFPfont.CS_FileName = tmpCharSetFileFile
		tmpAFPfont.mcfOutlinePointSize = afpOutlinePtSize
		
		tmpAFPfont.MaxW = tmpMaxW
		tmpAFPfont.MaxH = tmpMaxH
		tmpAFPfont.dpiX = tmpdpiX
		tmpAFPfont.dpiY = tmpdpiY
		tmpAFPfont.fntTechnology = tmpFontTech
		' The type face name is cleaned in four steps: strip &HFF fill bytes, convert from EBCDIC,
		' trim, and remove null characters.
		AFPHEXtypeFaceName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(AFPHEXtypeFaceName, Chr(&HFF), "")))
		tmpAFPfont.TypeFaceName = Replace(AFPHEXtypeFaceName, vbNullChar, "")
		tmpAFPfont.NominalVSize = tmpNominalVSize
		
		tmpAFPfont.SpaceCharInc = FNOrecord_Increment
		tmpAFPfont.ULpos = FNOrecord_ULposition
		tmpAFPfont.ULwidth = FNOrecord_ULthickness
		
		ReDim tmpAFPfont.Chars(TotalArrayCharNum)
		
		'Step through the Codepage definitions and find the FONT CHARACTER name
		Dim tmpStr As String
		tmpStr = ""
		Dim FNIrecordNameArray_CharIndex As Integer
		FNIrecordNameArray_CharIndex = -1
		
		Dim tmpByte1 As Integer
		Dim tmpByte2 As Integer
		Dim tmpByte3 As Integer
		Dim tmpByte4 As Integer
		Dim tmpByte5 As Integer
		Dim tmpByte6 As Integer
		Dim tmpByte7 As Integer
		Dim tmpDoubleInt As Integer
		
		Dim itmp As Integer
		Dim itmp2 As Integer
		
		' The loop stops at the smaller of the expected character count and the size of the code
		' page array, so it never indexes past either one.
		For itmp = 0 To Math.Min(TotalArrayCharNum, UBound(CodePageCharArray))
			tmpStr = CodePageCharArray(itmp)
			If tmpStr <> "" Then
				
				'***********************************************************
				'NEW charname Index technique...
				FNIrecordNameArray_CharIndex = ArrayS_FindItem(ImaginalCharArray, tmpStr, 0)
				If FNIrecordNameArray_CharIndex <> -1 Then
					'FOUND
					''---------------------------------------------
					Call modAFP.AFP_GetFNIinfo_CharProps_Bytes(FNIrecordBuffer, FNIrecordNameArray_CharIndex, tmpByte3, tmpDoubleInt, tmpByte7, tmpByte6, tmpByte1, tmpByte2, tmpByte4, tmpByte5)
					'********************************************************************************************
					
					tmpAFPfont.Chars(itmp).Increment = tmpByte3
					tmpAFPfont.CharIsValid(itmp) = True
					tmpAFPfont.Chars(itmp).BLoffset = tmpByte5
					
					' Nonzero uniform values from the FNO replace the per-character increment and
					' baseline offset.
					If FNOrecord_Increment2 <> 0 Then
						tmpAFPfont.Chars(itmp).Increment = FNOrecord_Increment2 'USE THIS VALUE INSTEAD!!!!!!!!!!!!
					End If
					If FNOrecord_BLoffset <> 0 Then
						tmpAFPfont.Chars(itmp).BLoffset = FNOrecord_BLoffset 'USE THIS VALUE INSTEAD!!!!!!!!!!!!
					End If
					
					tmpAFPfont.Chars(itmp).aSpace = tmpByte1
					' The stored B-space is the value read plus 1.
					tmpAFPfont.Chars(itmp).bSpace = tmpByte2 + 1
					tmpAFPfont.Chars(itmp).cSpace = tmpByte4
					tmpAFPfont.Chars(itmp).Ascender = tmpDoubleInt
					tmpAFPfont.Chars(itmp).Descender = tmpByte7
					tmpAFPfont.Chars(itmp).CharName = ImaginalCharArray(FNIrecordNameArray_CharIndex)
					' The FNM index is used only when it falls within all three FNM tables.
					' Otherwise the raster fields stay zero.
					If tmpByte6 >= 0 AndAlso tmpByte6 <= UBound(tmpFNxoffsets) AndAlso tmpByte6 <= UBound(tmpFNyoffsets) AndAlso tmpByte6 <= UBound(tmpFNGoffsets) Then
						tmpAFPfont.Chars(itmp).NumCols = tmpFNxoffsets(tmpByte6)
						tmpAFPfont.Chars(itmp).NumRows = tmpFNyoffsets(tmpByte6)
						tmpAFPfont.Chars(itmp).Offset = tmpFNGoffsets(tmpByte6)
					End If
					' cpIndex is the 1-based position of the character in the FNI list.
					tmpAFPfont.Chars(itmp).cpIndex = FNIrecordNameArray_CharIndex + 1
				End If
				
			End If
		Next itmp
		
		'ADD the Offset to pointer to the first offset (in offests array)
		For itmp = 0 To tmpAFPfont.Chars.Length - 1
			tmpAFPfont.Chars(itmp).Offset = tmpAFPfont.Chars(itmp).Offset + OffsetsArray(0)
			For itmp2 = 1 To tmpNumOffsets - 1
				
				If tmpAFPfont.Chars(itmp).Offset > (OffsetsArray(itmp2) - 10) Then
					tmpAFPfont.Chars(itmp).Offset = tmpAFPfont.Chars(itmp).Offset + 9
					tmpAFPfont.Chars(itmp).Offset = tmpAFPfont.Chars(itmp).Offset + (OffsetsArray(itmp2) - (OffsetsArray(itmp2 - 1) + FNGoffsets(itmp2 - 1)))
				End If
				
				
			Next itmp2
		Next itmp
		
		' SpaceCharInc was set from the FNO increment, which is 0 when there is no FNO. In that
		' case the space character's own increment is used, if its code falls inside Chars.
		If tmpAFPfont.SpaceCharInc = 0 AndAlso tmpAFPfont.SpaceCharVal >= 0 AndAlso tmpAFPfont.SpaceCharVal <= UBound(tmpAFPfont.Chars) Then
			tmpAFPfont.SpaceCharInc = tmpAFPfont.Chars(tmpAFPfont.SpaceCharVal).Increment
		End If
		
		ReDim OffsetsArray(0)
		
		' Only a fully read font reaches the cache. Adding it may reset the cache when the stream
		' has changed.
		Call VELVODOR_AFPfont_AddToResArray(outAFPstream, tmpAFPfont)
		
		VELVODOR_AFPfont_GetFromFontName_SuperNew = tmpAFPfont
		
ExitSub: 
		
	End Function
	
	
	''' <summary>
	''' Every font must start from this state, because the loader relies on the array sizes and
	''' defaults. SpaceCharInc = -1 marks the space increment as not yet known.
	''' </summary>
	Private Sub VELVODOR_AFPfont_GetEmptyAFPfont(ByRef theAFPfont As VELVODOR_AFPfont)
		
		ReDim theAFPfont.Chars(65535)
		ReDim theAFPfont.CharIsValid(65535)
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
		theAFPfont.DefaultCharVal = Asc(" ")
		theAFPfont.SpaceCharInc = -1
		theAFPfont.SpaceCharVal = Asc(" ")
		theAFPfont.ULpos = 0
		theAFPfont.ULwidth = 0
		theAFPfont.outlineHScale = 0
		theAFPfont.outlineVSize = 0
		theAFPfont.mcfOutlinePointSize = 0
		
	End Sub
	
	''' <summary>
	''' Returns the first zero-based index at or after startIdx whose string equals StringToFind
	''' exactly. It returns -1 when there is no match, and also when the array has no bounds,
	''' because the error is suppressed and tmp_UBound stays -1.
	''' </summary>
	Private Function ArrayS_FindItem(ByRef ArrayToSearch() As String, ByVal StringToFind As String, ByVal startIdx As Integer) As Integer
		
		'Finds the first occurence of an item in a
		'string array with a ZERO base
		
		Dim tmp_UBound As Integer
		Dim tmp_lBound As Integer
		tmp_UBound = -1
		On Error Resume Next
		tmp_UBound = UBound(ArrayToSearch)
		tmp_lBound = LBound(ArrayToSearch)
		On Error GoTo 0
		Dim i As Integer
		ArrayS_FindItem = -1
		For i = startIdx To tmp_UBound
			If ArrayToSearch(i) = StringToFind Then
				ArrayS_FindItem = i
				Exit For
			End If
		Next i
		
	End Function
	
	''' <summary>
	''' The cache is tied to one stream, and switching streams discards all cached fonts. It grows
	''' in steps of 100 slots.
	''' </summary>
	Private Sub VELVODOR_AFPfont_AddToResArray(ByRef outAFPstream As Stream, ByRef AFPfont_ToAdd As VELVODOR_AFPfont)
		
		'If the calling output stream is different from the current LOADED/CACHED one
		'clear the array and start over...
		If outAFPstream IsNot XMLtoAFP_CurrOutputStream Then
			On Error Resume Next
			ReDim XMLtoAFP_FileFonts(0)
			XMLtoAFP_FileFontCount = 0
			On Error GoTo 0
		End If
		
		Dim tmpLbound As Integer
		tmpLbound = UBound(XMLtoAFP_FileFonts)
		' A freshly reset array has upper bound 0 and is treated as empty, and this is the only
		' place where the cache takes ownership of the stream. Trace: bound 0 gives -1, count 0
		' exceeds -1, the array grows to 99 slots, and the font is stored at index 0.
		If tmpLbound < 1 Then
			tmpLbound = -1
			XMLtoAFP_FileFontCount = 0
			XMLtoAFP_CurrOutputStream = outAFPstream
		End If
		' When the count reaches the last slot plus one, for example 100 with bound 99, the array
		' grows to 199 before the store.
		If XMLtoAFP_FileFontCount > tmpLbound Then
			tmpLbound = tmpLbound + 100
			ReDim Preserve XMLtoAFP_FileFonts(tmpLbound)
		End If
		If XMLtoAFP_FileFontCount <= tmpLbound Then
			XMLtoAFP_FileFonts(XMLtoAFP_FileFontCount) = AFPfont_ToAdd
			XMLtoAFP_FileFontCount = XMLtoAFP_FileFontCount + 1
			
		End If
		
	End Sub
	
	''' <summary>
	''' Rewrites word and two-character operators as single symbols: AND becomes &amp;, OR becomes
	''' |, MOD becomes %, &lt;&gt; and != become ~, and == becomes =. Word operators are matched
	''' case-insensitively, and only when surrounded by spaces. The string is then uppercased,
	''' spaces are removed and the whole expression is wrapped in parentheses.
	''' </summary>
	Private Function VELVODOR_StringMath_ReduceExpression(ByVal inpStr As String) As String
		
		Dim tmpStr As String
		tmpStr = ""
		
		inpStr = Replace(inpStr, " AND ", "&", 1, -1, CompareMethod.Text)
		inpStr = Replace(inpStr, " OR ", "|", 1, -1, CompareMethod.Text)
		inpStr = Replace(inpStr, " MOD ", "%", 1, -1, CompareMethod.Text)
		inpStr = Replace(inpStr, "<>", "~", 1, -1, CompareMethod.Text)
		inpStr = Replace(inpStr, "!=", "~", 1, -1, CompareMethod.Text)
		inpStr = Replace(inpStr, "==", "=", 1, -1, CompareMethod.Text)
		inpStr = UCase(inpStr)
		inpStr = Replace(inpStr, " ", "")
		
		'add the parentheses
		inpStr = "(" & inpStr & ")"
		
		'start parsing the expression...
		Dim tmpLeftPar As Integer
		Dim tmpRightPar As Integer
		Dim tmpStr2 As String
		Dim tmpStr3 As String
		
		tmpStr2 = ""
		
		tmpLeftPar = 0
		tmpRightPar = 0
		
		tmpStr3 = ""
		
' Each pass takes the first ")" and the nearest "(" before it, which is always an innermost group,
' and replaces that group with its reduced form. For example, "A AND (B OR C)" becomes
' "(A&(B|C))", and "B|C" is reduced first. The loop stops when no ")" remains or a ")" has no "("
' before it.
Recalc: 
		
		tmpRightPar = InStr(1, inpStr, ")")
		If tmpRightPar <> 0 Then
			tmpLeftPar = InStrRev(inpStr, "(", tmpRightPar)
			If tmpLeftPar <> 0 Then
				tmpStr2 = Mid(inpStr, tmpLeftPar + 1, tmpRightPar - tmpLeftPar - 1)
				tmpStr3 = VELVODOR_StringMath_ReduceExpression_InsideParenthesis(tmpStr2)
				inpStr = Left(inpStr, tmpLeftPar - 1) & tmpStr3 & Mid(inpStr, tmpRightPar + 1)
				GoTo Recalc
			End If
		End If
		tmpStr = inpStr
		VELVODOR_StringMath_ReduceExpression = tmpStr
		
	End Function
	
	Private Function VELVODOR_String_Str2Bool(ByVal TorF_String As String) As Boolean
		
		Dim tmpBool As Boolean
		' Only the first non-blank character decides the result. "true", "T" and "Tx" give True,
		' while "yes", "1" and "" give False.
		If UCase(Left(Trim(TorF_String), 1)) = "T" Then
			tmpBool = True
		Else
			tmpBool = False
		End If
		VELVODOR_String_Str2Bool = tmpBool
		
	End Function
	
	''' <summary>
	''' A character check rather than a parse: digits, "-", "." and "+" are accepted at any
	''' position. For example, "1-2.3+" passes and "1e5" fails. An empty string is False.
	''' </summary>
	Private Function VELVODOR_StringMath_IsNumericValue(ByVal inpString As String) As Boolean
		
		Dim result As Boolean
		Dim i As Integer
		Dim endPos As Integer
		Dim AscChar As Integer
		If inpString = "" Then
			VELVODOR_StringMath_IsNumericValue = False
			Exit Function
		End If
		
		result = True
		endPos = Len(inpString)
		For i = 1 To endPos
			AscChar = Asc(Mid(inpString, i, 1))
			If AscChar < 48 Or AscChar > 57 Then
				If AscChar <> 45 And AscChar <> 46 And AscChar <> 43 Then '"-", "." and "+"
					result = False
					Exit For
				End If
			End If
		Next i
		
		VELVODOR_StringMath_IsNumericValue = result
		
	End Function
	
	''' <summary>
	''' Returns the smallest comma-separated value that is at least minVal, or -1 when none
	''' qualifies. Example: "5, 2, 8" with minVal 3 returns 5. Val reads leading digits, so an item
	''' such as "x" counts as 0.
	''' </summary>
	Private Function VELVODOR_StringMath_GetLowestValue(ByVal delimStr As String, ByVal minVal As Integer) As Integer
		
		Dim tmpStrArray() As String
		
		tmpStrArray = Split(delimStr, ",")
		
		Dim tpmNum As Integer 'Int32
		Dim mxVal As Integer 'Int32
		Dim i As Integer 'Int32
		
		Dim lowIdx As Integer 'Int32
		lowIdx = -1
		
		tpmNum = 0
		' Starting at Int32's maximum with a strict less-than test means a value equal to
		' 2147483647 is never chosen.
		mxVal = 2147483647 'DATA TYPE BOUNDARY
		For i = 0 To UBound(tmpStrArray)
			If Trim(tmpStrArray(i)) <> "" Then
				tpmNum = Val(tmpStrArray(i))
				If tpmNum < mxVal Then
					If tpmNum >= minVal Then
						mxVal = tpmNum
						lowIdx = mxVal
					End If
				End If
			End If
		Next i
		
		VELVODOR_StringMath_GetLowestValue = lowIdx
		
	End Function
End Class
