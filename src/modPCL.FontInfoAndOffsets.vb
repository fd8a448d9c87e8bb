Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Module modPCL


    'PCL file Syntax constants...
    'Note: '#' represents a variable numeric value
    Public Const PCL_Text As String = "PCL_Text"
    Public Const PCL_JOB_SimDuplex As String = "Esc&l#S"
    Public Const PCL_PAGE_PaperSize As String = "Esc&l#A"
    Public Const PCL_PAGE_PaperSrc As String = "Esc&l#H"
    Public Const PCL_PAGE_Orient As String = "Esc&l#O"
    Public Const PCL_UDSS_CharData As String = "Esc(s#W"
    Public Const PCL_UDSS_Descript As String = "Esc)s#W"
    Public Const PCL_UDSS_CharCode As String = "Esc*c#E"
    Public Const PCL_FMAN_FontID As String = "Esc*c#D"
    Public Const PCL_RECT_Fill As String = "Esc*c#P"
    Public Const PCL_MACRO_MacID As String = "Esc&f#Y"
    Public Const PCL_MACRO_MacCtrl As String = "Esc&f#X"
    Public Const PCL_FONT_TranData As String = "Esc&p#X"
    Public Const PCL_JOB_Resolution As String = "Esc&u#D"
    Public Const PCL_FONT_SelIDP As String = "Esc(#X"
    Public Const PCL_FONT_SelIDS As String = "Esc)#X"
    Public Const PCL_RAS_TransRow As String = "Esc*b#W"
    Public Const PCL_FRAME_EnterGL2 As String = "Esc%#B"
    Public Const PCL_FRAME_EnterPCL As String = "Esc%#A"

    ''' <summary>
    ''' Walks commands from pclFontOffset: font ID, descriptor, and char-code and char-data pairs.
    ''' It stops at the first command of any other kind or at a second descriptor. Returns False
    ''' only if the file cannot be opened.
    ''' </summary>
    Public Function PCLfile_GetFontInfo(ByVal inpPCLfileName As String, ByVal pclFontOffset As Long,
                                        ByRef charCodes As Integer(),
                                        ByRef charOffsets As Long(),
                                        ByRef fntNumChars As Integer, ByRef fntID As String,
                                        ByRef fntFontName As String, ByRef fntMaxW As Integer, ByRef fntMaxH As Integer,
                                        ByRef fntBLpos As Integer, ByRef fntULpos As Integer, ByRef fntULwidth As Integer,
                                        ByRef fntPitch As Double, ByRef fntHighestCharVal As Integer, ByRef fntFixedSpacing As Integer,
                                        Optional ByVal openFileNumber As Long = -1) As Boolean

        Dim OK As Boolean
        Dim dataLen As Integer = 0

        Dim fCmdExtBytes4data() As Byte
        Dim fNumCharCodeOffsets As Integer = 0

        Dim lngFontType As Integer = 0
        Dim dblCellWidth As Integer = Nothing
        Dim dblCellHeight As Integer = Nothing
        Dim dblOrient As Integer = Nothing
        Dim dblSpacing As Integer = Nothing
        Dim dblSerifStyle As Integer = Nothing
        Dim dblStrokeWt As Integer = Nothing
        Dim dblBoldFace As Integer = Nothing
        Dim dblTypeface As Integer = Nothing
        Dim intFirstCode As Integer
        Dim intLastCode As Integer
        Dim intCapHeight As Integer
        Dim intFontNumber As Integer
        Dim dblTextHeight As Double
        Dim dblTextWidth As Double

        Dim fCurCharCode As Integer
        Dim fCharCodeCount As Integer
        Dim vBitsWLPlus32bits() As Byte
        Dim vMaxBitsWLPlus32bit As Integer

        Dim intReturnOK As Boolean

        Dim lngPasses As Integer = 0

        'UDSS Char Data...
        Dim vDataType As Integer
        Dim vContType As Integer
        Dim vClass As Integer
        Dim vOrient As Integer
        Dim vLeftOffset As Integer
        Dim vTopOffset As Integer
        Dim vCharWidth As Integer
        Dim vCharHeight As Integer
        Dim vCharxAdv As Double

        'init...
        Dim lngNxtOffset As Long = pclFontOffset
        Dim fNextCmdPrefix As String = ""
        Dim fNextCmdSuffix As String = ""
        Dim fNextCmdExtBytes() As Byte = New Byte(0) {}
        Dim fNextCmdExtStr As String = ""
        Dim fNextCmdTempBytes() As Byte = New Byte(0) {}
        Dim lngNextOffset As Long = -1
        fntMaxW = 0
        fntMaxH = 0
        fntFontName = ""
        fntID = ""
        fntBLpos = 0
        fntULpos = 0
        fntULwidth = 0
        fntPitch = 0
        fntFixedSpacing = 0
        fntNumChars = 0

        Dim vCharHexData() As Byte = New Byte(0) {}
        Dim vAsciiHeCharDataLen As Integer
        Dim fWID As Long = 0

        Try
            ' Below 1 means no caller handle, so the file is opened here and closed at the end. A
            ' caller handle is never closed here.
            If openFileNumber < 1 Then
                modFileAPI.FileNum_OpenBINARY_ReadOnly(inpPCLfileName, fWID, 100000)
            Else
                fWID = openFileNumber
            End If
        Catch
            Return False
        End Try

        ' Both start at -1, so the first char-code command brings the count to 0 and fills slot 0.
        fCurCharCode = -1
        fCharCodeCount = -1

        'read the font...
        Do
            'get the next command...
            PCLfile_ReadCommand_FromFileBuffer(fWID, inpPCLfileName, lngNxtOffset,
                                               fNextCmdTempBytes, lngNextOffset, fNextCmdPrefix, dataLen, fNextCmdSuffix)


            Select Case fNextCmdPrefix

                ' Any of these three commands sets the ID. The last one before the stopping
                ' command wins.
                Case PCL_FMAN_FontID, PCL_FONT_SelIDP, PCL_FONT_SelIDS
                    fntID = fNextCmdSuffix

                Case PCL_UDSS_CharCode
                    fCurCharCode = CInt(Val(fNextCmdSuffix))
                    fCharCodeCount = fCharCodeCount + 1
                    fntNumChars = fntNumChars + 1


                Case PCL_UDSS_Descript

                    ' A descriptor met after one has already been parsed belongs to the next font
                    ' and ends the scan. The pass counter is cleared before leaving.
                    If lngPasses <> 0 Or fntFontName <> "" Then
                        lngPasses = 0
                        Exit Do
                    End If

                    'get the full string of data bytes...
                    fNextCmdExtBytes = PCLfile_ReadCommandExtendedBytes_FromFileBuffer(fWID, inpPCLfileName, lngNxtOffset,
                                                                                       fNextCmdTempBytes, lngNextOffset,
                                                                                       fNumCharCodeOffsets)
                    fNextCmdExtStr = ArrayB_GetString(fNextCmdExtBytes, 0, dataLen)

                    PCL_GetFieldInfo_UDSS_Descript(fNextCmdExtStr, lngPasses, lngFontType,
                                                   fntBLpos, fntMaxW, fntMaxH, dblCellWidth, fntFixedSpacing,
                                                   dblCellHeight, fntPitch, dblOrient, dblSpacing, dblSerifStyle,
                                                   dblStrokeWt, dblBoldFace, dblTypeface, fntULpos, fntULwidth,
                                                   dblTextHeight, dblTextWidth, intFirstCode, intLastCode, intCapHeight,
                                                   fntFontName, intFontNumber)
                    ' The arrays are reallocated here with 256 slots (0 to 255), indexed by the
                    ' char-code count. A char-data command must follow a descriptor and a
                    ' char-code command so that the count is a valid index.
                    ReDim charOffsets(255)
                    ReDim charCodes(255)


                Case PCL_UDSS_CharData
                    'get the full string of data bytes...
                    fNextCmdExtBytes = PCLfile_ReadCommandExtendedBytes_FromFileBuffer(fWID, inpPCLfileName, lngNxtOffset,
                                                                                       fNextCmdTempBytes, lngNextOffset,
                                                                                       fNumCharCodeOffsets)
                    fNextCmdExtStr = ArrayB_GetString(fNextCmdExtBytes, 0, dataLen)

                    PCL_GetFieldInfo_UDSS_CharData(fNextCmdExtStr, 0, vDataType, vContType, vClass, vOrient, vLeftOffset,
                                                   vTopOffset, vCharWidth, vCharHeight, vCharxAdv, vCharHexData)


                    ' Rows are byte-aligned, so the bit width is rounded up to a multiple of 8.
                    ' Example: width 13 becomes 13 + (8 - 5) = 16; width 16 stays 16.
                    vMaxBitsWLPlus32bit = vCharWidth
                    If vCharWidth Mod 8 <> 0 Then vMaxBitsWLPlus32bit = vCharWidth + (8 - vCharWidth Mod 8)

                    If Math.Abs(vLeftOffset) > 32000 Then
                        vLeftOffset = vLeftOffset
                    End If
                    ' Only type 0 character data is recorded. The stored offset is that of the
                    ' char-data command itself, filed under the code from the latest char-code
                    ' command.
                    If vDataType <> 0 Then
                    Else
                        'Type 0 data...
                        charOffsets(fCharCodeCount) = lngNxtOffset
                        charCodes(fCharCodeCount) = fCurCharCode

                    End If


                ' Any command not listed ends the font.
                Case Else
                    Exit Do
            End Select

            'find the next command...
            lngNxtOffset = lngNxtOffset + dataLen

        Loop

        If openFileNumber < 1 Then
            modFileAPI.FileNum_Close(fWID)
        End If

        PCLfile_GetFontInfo = True

    End Function

    ''' <summary>
    ''' Reads one character starting at pclCharOffset. It gathers every char-data command up to the
    ''' next char-code command or any other command, and returns True once the file is open.
    ''' </summary>
    Public Function PCLfile_GetCharInfo(ByVal inpPCLfileName As String, ByVal pclCharOffset As Long,
                                               ByRef charWidth As Integer, ByRef charHeight As Integer,
                                               ByRef charAscender As Integer, ByRef charDescender As Integer,
                                               ByRef charAspace As Integer, ByRef charBspace As Integer,
                                               ByRef charCspace As Integer,
                                               ByRef charBLoffset As Integer, ByRef charInc As Double, ByRef charEncoding As Integer,
                                               ByRef charImageBytes() As Byte, ByRef charImageNumBytes As Integer,
                                               ByRef charImageBitsPerRow As Integer, ByRef charName As String,
                                               Optional ByVal openFileNumber As Long = -1) As Boolean

        '
        'NOTE: this func assumes that the info for a single character will be held
        'in a single sequence of one, or more, commands (consequetively accessed
        'commands, ie: "SetCharCode...AddCharData(if 1+ times)...SetCharCode").
        'during the reading of the sequence the data for the charactr will be aggragated
        'together. when the command sequence ends the data will be returned.
        'if the next command is a 'AddCharData' then data will be added to the previous
        'aggragated data until the end of command seq. (next is 'SetCharCode').
        '

        Dim OK As Boolean
        Dim dataLen As Integer = 0

        Dim fCmdExtBytes4data() As Byte

        Dim fCurCharCode As Integer
        Dim vBitsWLPlus32bits() As Byte
        Dim vMaxBitsWLPlus32bit As Integer

        Dim intReturnOK As Boolean

        'GetCharInfo variables...
        Dim vDataType As Integer
        Dim vContType As Integer
        Dim vClass As Integer
        Dim vOrient As Integer
        Dim vLeftOffset As Integer
        Dim vTopOffset As Integer
        Dim vCharWidth As Integer
        Dim vCharHeight As Integer
        Dim vCharxAdv As Double
        Dim charOffset As Long
        'from GetFontInfo...
        Dim fntMaxW As Integer
        Dim fntMaxH As Integer
        Dim fntFontName As String
        Dim fntNumChars As Integer
        Dim fntSpacing As Integer
        Dim fntBLOffset As Integer
        Dim fntBLpos As Integer
        Dim fntULOffset As Integer
        Dim fntULpos As Integer
        Dim fntPitch As Double
        Dim fntChr0 As Integer

        'init...
        Dim lngNxtOffset As Long = pclCharOffset
        Dim fNextCmdPrefix As String = ""
        Dim fNextCmdSuffix As String = ""
        Dim fNextCmdExtBytes() As Byte = New Byte(0) {}
        Dim fNextCmdExtStr As String = ""
        Dim fNextCmdTempBytes() As Byte = New Byte(0) {}
        Dim lngNextOffset As Long = -1
        charWidth = 0
        charHeight = 0
        charAscender = 0
        charDescender = 0
        charAspace = 0
        charBspace = 0
        charCspace = 0
        charBLoffset = 0
        charInc = 0
        charEncoding = 0
        charImageBytes = New Byte(0) {}
        charImageNumBytes = 0
        charImageBitsPerRow = 0
        charName = ""

        Dim vCharHexData() As Byte = New Byte(0) {}
        Dim vAsciiHeCharDataLen As Integer
        Dim fWID As Long = 0

        Dim fNumCharCodeOffsets As Integer
        Dim lngCurCharCodeA As Integer
        Dim lngCurCharCodeB As Integer

        Dim lngCurCharDataBytesPerRow As Integer
        Dim lngCurCharDataActualBytesPerRow As Integer
        Dim lngCurCharDataWidth As Integer
        Dim lngCurCharDataHeight As Integer
        Dim bytErrorCode As Byte

        Try
            If openFileNumber < 1 Then
                modFileAPI.FileNum_OpenBINARY_ReadOnly(inpPCLfileName, fWID, 100000)
            Else
                fWID = openFileNumber
            End If
        Catch
            Return False
        End Try

        fCurCharCode = -1
        lngCurCharCodeB = -1
        lngCurCharCodeA = 0

        'read the font...
        Do
            'get the next command...
            PCLfile_ReadCommand_FromFileBuffer(fWID, inpPCLfileName, lngNxtOffset,
                                               fNextCmdTempBytes, lngNextOffset, fNextCmdPrefix, dataLen, fNextCmdSuffix)

            Select Case fNextCmdPrefix

                Case PCL_UDSS_CharCode
                    lngCurCharCodeB = CInt(Val(fNextCmdSuffix))
                    ' lngCurCharCodeA counts commands already handled. A char-code command as the
                    ' very first command sets the code; any later one belongs to the next
                    ' character and ends the read.
                    If lngCurCharCodeA > 0 Then
                        Exit Do
                    End If


                Case PCL_UDSS_CharData

                    'IMPORTANT NOTE: add the char data from multiple AddCharData commands...
                    'BUT, when ayst reads the next SetCharCode (different char) or ReadFont
                    ' then stop.
                    '

                    'get the full string of data bytes...
                    fNextCmdExtBytes = PCLfile_ReadCommandExtendedBytes_FromFileBuffer(fWID, inpPCLfileName, lngNxtOffset,
                                                                                       fNextCmdTempBytes, lngNextOffset,
                                                                                       fNumCharCodeOffsets)
                    fNextCmdExtStr = ArrayB_GetString(fNextCmdExtBytes, 0, dataLen)


                    PCL_GetFieldInfo_UDSS_CharData(fNextCmdExtStr, 0, vDataType, vContType, vClass, vOrient, vLeftOffset,
                                                   vTopOffset, vCharWidth, vCharHeight, vCharxAdv, vCharHexData)


                    'get field data to display for this command...
                    vMaxBitsWLPlus32bit = vCharWidth
                    ' Byte-aligned row width, as in PCLfile_GetFontInfo. Example: width 21 becomes
                    ' 24 bits per row.
                    If vCharWidth Mod 8 <> 0 Then vMaxBitsWLPlus32bit = vCharWidth + (8 - vCharWidth Mod 8)
                    ' Metrics are overwritten by each char-data command, so the header of the last
                    ' one read is what is returned.
                    charAscender = vTopOffset
                    charAspace = vLeftOffset
                    charImageBitsPerRow = vMaxBitsWLPlus32bit
                    ' Baseline offset is top offset minus height. Example: top 18, height 23 gives
                    ' -5.
                    charBLoffset = vTopOffset - vCharHeight
                    charBspace = vCharWidth
                    ' Str puts a leading space before a non-negative number, so code 65 gives "Chr
                    ' 65".
                    charName = "Chr" & Str(lngCurCharCodeB)
                    ' Right side bearing is advance minus width minus left offset. Example:
                    ' advance 20, width 13, left 2 gives 5. CInt rounds a fractional advance to
                    ' the nearest even whole number on ties.
                    charCspace = CInt(vCharxAdv - vCharWidth - vLeftOffset)
                    charDescender = 0
                    charInc = vCharxAdv
                    charWidth = vCharWidth
                    charHeight = vCharHeight
                    charEncoding = vClass
                    If Math.Abs(vLeftOffset) > 32000 Then
                        vLeftOffset = vLeftOffset
                    End If
                    ' For nonzero data types, bytes from each char-data command are appended.
                    ' Starting from 0 bytes, 40 then 24 bytes give indices 0 to 63, with the
                    ' second block copied at 40. The placeholder byte from the init is overwritten
                    ' by the first append. Type 0 data replaces the buffer instead.
                    If vDataType <> 0 Then
                        'add the data to the image buffer...
                        ReDim Preserve charImageBytes(0 To charImageNumBytes - 1 + vCharHexData.Length)
                        Array.Copy(vCharHexData, 0, charImageBytes, charImageNumBytes, vCharHexData.Length)
                        charImageNumBytes = charImageNumBytes + vCharHexData.Length

                    Else
                        'Type 0 data...
                        charImageBytes = vCharHexData
                        charImageNumBytes = vCharHexData.Length

                    End If


                Case Else
                    Exit Do
            End Select


            ' The counter grows after every handled command, including the first, so only
            ' char-code commands after it end the read.
            lngCurCharCodeA = lngCurCharCodeA + 1

            'find the next command...
            lngNxtOffset = lngNxtOffset + dataLen

        Loop

        If openFileNumber < 1 Then
            modFileAPI.FileNum_Close(fWID)
        End If

        PCLfile_GetCharInfo = True

    End Function

    '[END] INTERMEZZO formats Retrieval Functions...
    '******************************************************************************

    Public Function PCLfile_GetAllResourceOffsetArrays(
            ByVal pclFileName As String,
            ByRef retMacroOffsets As Long(), ByRef retMacroIDs As String(),
            ByRef retNumMacros As Integer,
            ByRef retFontOffsets As Long(), ByRef retFontIDs As String(),
            ByRef retNumFonts As Integer,
            ByRef retPaletteOffsets As Long(), ByRef retPaletteIDs As String(),
            ByRef retNumPalettes As Integer,
            Optional ByVal stopAtOffset As Long = -1, Optional ByVal openFileNumber As Long = -1,
            Optional ByVal appendArraysStartingAtOffset As Long = 1) As Boolean

        '
        Dim fileNum As Long = 0
        ' Collects the offsets and IDs of fonts and macros from offset
        ' appendArraysStartingAtOffset (1-based) to the end of the file. With stopAtOffset set, it
        ' stops after the first command that passes it; that command is still processed.
        Try
            If openFileNumber > 0 Then
                fileNum = openFileNumber
            Else
                modFileAPI.FileNum_OpenBINARY_ReadOnly(pclFileName, fileNum, 100000)
            End If
        Catch
            Return False
        End Try

        Dim fCmdPrefix As String = ""
        Dim fCmdSuffix As String = ""

        Dim lngNxtOffset As Long = appendArraysStartingAtOffset
        Dim fNextCmdExtStr As String = ""
        Dim lngNextOffset As Integer = -1

        Dim dataLen As Integer
        Dim lngTemp As Long
        Dim intTemp As Integer

        Dim curMacroID As String = ""
        Dim curMacroOffset As Long = 0

        Dim macroOffsetsMaxCount As Integer = 100
        Dim fontOffsetsMaxCount As Integer = 100
        Dim paletteOffsetsMaxCount As Integer = 100

        '[BEGIN] Init TEXT Resource Arrays if this is Not an append request...
        If appendArraysStartingAtOffset <= 1 Then
            ' Only a start offset of 1 or less resets the counts and arrays. A larger start
            ' appends to what the caller passes in, so the caller's arrays and counts must belong
            ' together.
            retNumMacros = 0
            ReDim retMacroOffsets(macroOffsetsMaxCount)
            ReDim retMacroIDs(macroOffsetsMaxCount)
            retNumFonts = 0
            ReDim retFontOffsets(fontOffsetsMaxCount)
            ReDim retFontIDs(fontOffsetsMaxCount)
            retNumPalettes = 0
            ReDim retPaletteOffsets(fontOffsetsMaxCount)
            ReDim retPaletteIDs(fontOffsetsMaxCount)

        Else

            '[BEGIN] This is an ADD to Existing request...
            'NOTE: Init the Max[ResourceNames]Count Value...
            fontOffsetsMaxCount = retNumFonts - 1
            ' In append mode these hold count minus 1. The first growth then gives Length = count
            ' + 100. Growth is triggered by Length, not by these values.
            macroOffsetsMaxCount = retNumMacros - 1
            paletteOffsetsMaxCount = retNumPalettes - 1
            '[END] This is an ADD to Existing request...
            '
        End If
        '[END] Init TEXT Resource Arrays if this is Not an append request...
        '


        'retrieve the data...

        Dim curFontID As String = ""
        Dim curFontOffset As Long = 0
        Dim lngFileLen As Long = modFileAPI.FileNum_GetFileSize(fileNum)
        Dim fCmdTempBytes() As Byte = New Byte(0) {}
        Dim lngCmdOffset As Long = -1

        '[BEGIN] read all the PCL commands from the PCL file...
        Do While lngNxtOffset < lngFileLen

            PCLfile_ReadCommand_FromFileBuffer(fileNum, pclFileName, lngNxtOffset,
                                               fCmdTempBytes, lngCmdOffset,
                                               fCmdPrefix, dataLen, fCmdSuffix)


            Select Case fCmdPrefix

                Case PCL_FMAN_FontID, PCL_FONT_SelIDP, PCL_FONT_SelIDS
                    curFontID = fCmdSuffix
                    ' The offset saved is that of the ID command, not the descriptor. A font read
                    ' from here sees its ID first.
                    curFontOffset = lngNxtOffset

                Case PCL_UDSS_Descript

                    'make sure we have room for another font...
                    If retNumFonts >= retFontOffsets.Length Then
                        'we don't...add some room...
                        fontOffsetsMaxCount = fontOffsetsMaxCount + 100    '<- number of cols to add...
                        ReDim Preserve retFontOffsets(fontOffsetsMaxCount)   '<- the new number of cols in the array...
                        ReDim Preserve retFontIDs(fontOffsetsMaxCount)   '<- the new number of cols in the array...
                    End If

                    'We do.
                    retFontOffsets(retNumFonts) = curFontOffset
                    ' A descriptor takes the most recent ID and its offset. A descriptor with no
                    ' ID of its own reuses the previous one, or offset 0 and "" if none came
                    ' before.
                    retFontIDs(retNumFonts) = curFontID
                    retNumFonts = retNumFonts + 1

                Case PCL_MACRO_MacID
                    curMacroID = fCmdSuffix
                    curMacroOffset = lngNxtOffset

                ' Only control value "0" records a macro, and the suffix is compared as text. The
                ' offset and ID come from the latest macro ID command.
                Case PCL_MACRO_MacCtrl

                    'ignore the MacroPalette resource data from the TEXT resources collections...
                    If fCmdSuffix = "0" Then

                        'we're defining a macro
                        'make sure we have room for another macro...
                        If retNumMacros >= retMacroOffsets.Length Then
                            'we don't...add some room...
                            macroOffsetsMaxCount = macroOffsetsMaxCount + 100    '<- number of cols to add...
                            ReDim Preserve retMacroOffsets(macroOffsetsMaxCount)   '<- the new number of cols in the array...
                            ReDim Preserve retMacroIDs(macroOffsetsMaxCount)   '<- the new number of cols in the array...
                        End If

                        'We do.
                        retMacroOffsets(retNumMacros) = curMacroOffset
                        retMacroIDs(retNumMacros) = curMacroID
                        retNumMacros = retNumMacros + 1

                    End If

            End Select


            'get next command...
            lngNxtOffset = lngNxtOffset + dataLen

            '
            If stopAtOffset >= 0 And lngNxtOffset > stopAtOffset Then Exit Do

        Loop

        If openFileNumber > 0 Then
        Else
            modFileAPI.FileNum_Close(fileNum)
        End If


        Return True

    End Function

    ''' <summary>
    ''' Macro-only scan from offset 1 that always resets the arrays. It reads commands one at a time
    ''' with PCLfile_ReadCommand rather than the buffered reader.
    ''' </summary>
    Public Function X_PCLfile_GetMacroOffsetArray(
            ByVal pclFileName As String,
            ByRef retMacroOffsets As Long(), ByRef retMacroIDs As String(),
            ByRef retNumMacros As Integer,
            Optional ByVal stopAtOffset As Long = -1, Optional ByVal openFileNumber As Long = -1) As Boolean

        Dim fileNum As Long = 0
        Try
            If openFileNumber > 0 Then
                fileNum = openFileNumber
            Else
                modFileAPI.FileNum_OpenBINARY_ReadOnly(pclFileName, fileNum, 100000)
            End If
        Catch
            Return False
        End Try

        Dim fCmdPrefix As String = ""
        Dim fCmdSuffix As String = ""

        Dim lngNxtOffset As Long = 1
        Dim fCmdExtStr As String = ""
        Dim lngCmdOffset As Integer = -1

        Dim dataLen As Integer
        Dim lngTemp As Long
        Dim intTemp As Integer

        Dim curMacroID As String = ""
        Dim curMacroOffset As Long = 0

        'init...
        retNumMacros = 0
        Dim macroOffsetsMaxCount As Integer = 100
        ReDim retMacroOffsets(macroOffsetsMaxCount)
        ReDim retMacroIDs(macroOffsetsMaxCount)

        'retrieve the data...

        Dim lngFileLen As Long = New System.IO.FileInfo(pclFileName).Length

        ' The length comes from the file name, not from the open handle.
        Do While lngNxtOffset < lngFileLen

            PCLfile_ReadCommand(pclFileName, lngNxtOffset, fCmdPrefix, dataLen, fCmdSuffix, fileNum)


            Select Case fCmdPrefix

                Case PCL_MACRO_MacID
                    curMacroID = fCmdSuffix
                    curMacroOffset = lngNxtOffset

                Case PCL_MACRO_MacCtrl

                    'ignore the MacroPalette resource data from the TEXT resources collections...
                    If fCmdSuffix = "0" Then

                        'we're defining a macro
                        'make sure we have room for another macro...
                        If retNumMacros >= retMacroOffsets.Length Then
                            'we don't...add some room...
                            macroOffsetsMaxCount = macroOffsetsMaxCount + 100    '<- number of cols to add...
                            ReDim Preserve retMacroOffsets(macroOffsetsMaxCount)   '<- the new number of cols in the array...
                            ReDim Preserve retMacroIDs(macroOffsetsMaxCount)   '<- the new number of cols in the array...
                        End If

                        'We do.
                        retMacroOffsets(retNumMacros) = curMacroOffset
                        retMacroIDs(retNumMacros) = curMacroID
                        retNumMacros = retNumMacros + 1

                    End If

            End Select


            lngNxtOffset = lngNxtOffset + dataLen

            '
            If stopAtOffset >= 0 And lngNxtOffset > stopAtOffset Then Exit Do

        Loop

        If openFileNumber > 0 Then
        Else
            modFileAPI.FileNum_Close(fileNum)
        End If


        Return True

    End Function

    ''' <summary>
    ''' Finds the byte offset where each page starts, with that page's size in inches, DPI, tray,
    ''' side and duplex value. A stopAtPage above zero ends the scan once that many pages are
    ''' recorded. A handle passed in openFileNumber is left open; otherwise the file is opened and
    ''' closed here.
    ''' </summary>
    Public Function PCLfile_GetPageOffsetArray(
            ByVal pclFileName As String,
            ByRef retPgOffsets As Long(),
            ByRef retPgWidthsInches As Double(), ByRef retPgHeightsInches As Double(),
            ByRef retPgDPIs As Integer(), ByRef retPgTrayNums As Integer(),
            ByRef retIsPgBack As Boolean(), ByRef retDuplexType As Integer(),
            ByRef retNumPages As Integer,
            Optional ByVal stopAtPage As Integer = 0, Optional ByVal openFileNumber As Long = -1) As Boolean


        '
        Dim fileNum As Long = 0
        Try
            If openFileNumber > 0 Then
                fileNum = openFileNumber
            Else
                modFileAPI.FileNum_OpenBINARY_ReadOnly(pclFileName, fileNum, 100000000)
            End If
        Catch
            Return False
        End Try

        Dim fCmdPrefix As String = ""
        Dim fCmdSuffix As String = ""

        Dim lngNxtOffset As Long = 1
        Dim fCmdExtStr As String = ""

        Dim dataLen As Integer = 0
        Dim lngTemp As Long
        Dim intTemp As Integer

        retNumPages = 0
        Dim curPgNum As Integer = -1
        ' Defaults used until the file sets them: 300 DPI, 8.5 x 11 inches, tray 0, simplex.
        Dim curPgDPI As Integer = 300
        Dim curPgWidthInches As Double = 8.5
        Dim curPgHeightInches As Double = 11
        Dim curPgTrayNum As Integer = 0
        Dim curPgDuplexType As Integer = 0
        Dim curPgIsBack As Boolean = False
        Dim pgOffsetsMaxCount As Integer = 1000
        ReDim retPgOffsets(pgOffsetsMaxCount)
        ReDim retPgWidthsInches(pgOffsetsMaxCount)
        ReDim retPgHeightsInches(pgOffsetsMaxCount)
        ReDim retPgDPIs(pgOffsetsMaxCount)
        ReDim retPgTrayNums(pgOffsetsMaxCount)
        ReDim retIsPgBack(pgOffsetsMaxCount)
        ReDim retDuplexType(pgOffsetsMaxCount)
        Dim ii As Integer = 0
        Dim lngFileLen As Long = 0
        lngFileLen = modFileAPI.FileNum_GetFileSize(fileNum)

        Dim isReset As Boolean = False
        Dim isRasterGraphic As Boolean = False
        Dim isPclCmds As Boolean = True
        Dim pgOffset As Long = -1
        Dim txtOffset As Long = -1
        Dim fCmdBytes() As Byte = New Byte(0) {}
        Dim fCmdOffset As Long = 0

        'Note: PCL will have no page begin Or end flags. so, BeginPage can occur after
        'the first page has started. That means that the First page caused by a Form Feed
        'will not be detected. So, we need to process any stray commands (beyond a Form Feed)
        'after the first page.

        Do While lngNxtOffset < lngFileLen

            PCLfile_ReadCommand_FromFileBuffer(fileNum, pclFileName, lngNxtOffset,
                                               fCmdBytes, fCmdOffset, fCmdPrefix, dataLen, fCmdSuffix)
            Select Case fCmdPrefix
                ' A page is closed only on a paper-source, orientation or form-feed command.
                ' Paper-size, resolution and duplex commands never close a page; they only change
                ' the settings captured at the next close.
                Case PCL_PAGE_PaperSrc, vbFormFeed, PCL_PAGE_Orient
                    '
                    '<- ESC&l#O sets the Orientation for all pages following it.


                    If pgOffset = -1 Then
                        pgOffset = lngNxtOffset + dataLen
                    End If
                    ' Until the first page closes and while no content has been seen, the start
                    ' keeps moving past each leading setup command. The first page therefore
                    ' begins after the last of them. Example: three setup commands before any text
                    ' put page 0 at the byte after the third.
                    If isPclCmds AndAlso curPgNum = -1 Then
                        pgOffset = lngNxtOffset + dataLen
                    End If

                    ' isPclCmds False means page content (text, rectangle fill, raster row, macro
                    ' call or a later PJL line) was seen since the last page start. A form feed
                    ' always closes the page, even with no content.
                    If Not isPclCmds Or (fCmdPrefix = vbFormFeed) Then

                        curPgNum = curPgNum + 1

                        'make sure we have room for another page...
                        If curPgNum >= retPgOffsets.Length Then
                            'we don't...add some room...
                            pgOffsetsMaxCount = pgOffsetsMaxCount + 1000      '<- number of cols to add...
                            ReDim Preserve retPgOffsets(pgOffsetsMaxCount)    '<- the new number of cols in the array...
                            ReDim Preserve retPgWidthsInches(pgOffsetsMaxCount)       '<- the new number of cols in the array...
                            ReDim Preserve retPgHeightsInches(pgOffsetsMaxCount)      '<- the new number of cols in the array...
                            ReDim Preserve retPgDPIs(pgOffsetsMaxCount)       '<- the new number of cols in the array...
                            ReDim Preserve retPgTrayNums(pgOffsetsMaxCount)   '<- the new number of cols in the array...
                            ReDim Preserve retIsPgBack(pgOffsetsMaxCount)     '<- the new number of cols in the array...
                            ReDim Preserve retDuplexType(pgOffsetsMaxCount)     '<- the new number of cols in the array...
                        End If

                        'We do.
                        retPgOffsets(curPgNum) = pgOffset
                        ' Size, resolution, tray, side and duplex are stored as they stand when
                        ' the page closes. A setting met anywhere inside the page therefore
                        ' applies to the whole page. After storing, the side flips whenever duplex
                        ' is nonzero, giving front, back, front, and so on.
                        retPgWidthsInches(curPgNum) = curPgWidthInches
                        retPgHeightsInches(curPgNum) = curPgHeightInches
                        retPgDPIs(curPgNum) = curPgDPI
                        retPgTrayNums(curPgNum) = curPgTrayNum
                        retIsPgBack(curPgNum) = curPgIsBack
                        retDuplexType(curPgNum) = curPgDuplexType
                        retNumPages = curPgNum + 1

                        'check if we've reached the requested page...
                        If stopAtPage > 0 Then
                            If curPgNum + 1 >= stopAtPage Then
                                Exit Do
                            End If
                        End If

                        'setup for the next page...
                        isPclCmds = True
                        ' The next page starts right after the closing command. Any setup commands
                        ' that follow are counted inside that page.
                        pgOffset = lngNxtOffset + dataLen

                        '
                        'IMPORTANT NOTE: what we think is the Start of Page n+1 may very well be
                        'just the first of many commands (spoolid initialization commands). but
                        'eventually Text data will start as we know as Page n+1.
                        '


                        If curPgDuplexType <> 0 Then curPgIsBack = Not curPgIsBack

                    End If

                    ' The tray is taken after the close above. A paper-source command that ends
                    ' page n sets the tray of page n+1, not page n.
                    If fCmdPrefix = PCL_PAGE_PaperSrc Then curPgTrayNum = CInt(Val(fCmdSuffix))


                Case PCL_PAGE_PaperSize
                    PCL_GetFieldInfo_PAGE_PaperSize(fCmdSuffix, 0, "", curPgWidthInches, curPgHeightInches)


                Case PCL_JOB_SimDuplex
                    curPgDuplexType = CInt(Val(fCmdSuffix))


                Case PCL_JOB_Resolution
                    curPgDPI = CInt(Val(fCmdSuffix))


                Case PCL_Text, PCL_FONT_TranData

                    ' Text is not counted as content inside a macro definition (between macro
                    ' control 0 and 1) or while in HP-GL/2 mode (between enter-GL/2 and
                    ' enter-PCL).
                    If Not isReset And Not isRasterGraphic Then
                        'a new page is implied if there is some text data...

                        Dim fNextCmdTempBytes((dataLen + 0) - 1) As Byte
                        Dim fNextCmdExtStr As String = ""
                        modFileAPI.FileNum_Binary_GetBytes(fileNum, lngNxtOffset, dataLen, fNextCmdTempBytes)
                        fNextCmdExtStr = ArrayB_GetString(fNextCmdTempBytes, 0, fNextCmdTempBytes.Length)
                        ' Runs made only of spaces and NUL bytes are not content. Trim removes
                        ' spaces, not tabs.
                        If Trim(Replace(fNextCmdExtStr, vbNullChar, "")) <> "" Then


                            ' A PJL line is ignored before the first page is recorded. After that
                            ' it counts as content, so the next paper-source, orientation or
                            ' form-feed command closes the page.
                            If InStr(1, fNextCmdExtStr, "@PJL") = 1 Then
                                'we found a PJL command...
                                'IF WE HAVE NOT PROCESSED ANY PAGES YET THEN JUST
                                'IGNORE THIS PJL COMMAND...
                                '
                                'If this is NOT our first page then forcibly end this page...
                                If retNumPages > 0 Then isPclCmds = False


                            Else
                                'text data...
                                isPclCmds = False


                                If txtOffset = -1 Then txtOffset = lngNxtOffset


                            End If
                        End If
                    End If


                Case PCL_RECT_Fill
                    If Not isReset Then
                        isPclCmds = False
                    End If


                Case PCL_FRAME_EnterGL2
                    isRasterGraphic = True

                Case PCL_FRAME_EnterPCL
                    isRasterGraphic = False

                Case PCL_MACRO_MacCtrl
                    If fCmdSuffix = "0" Then
                        ' Macro control 0 starts a definition and 1 ends it. Commands between them
                        ' do not mark content, except that macro control 2 or 3 always does.
                        isReset = True
                    ElseIf fCmdSuffix = "1" Then
                        isReset = False
                    ElseIf fCmdSuffix = "2" Or fCmdSuffix = "3" Then
                        'treat as a new page...
                        isPclCmds = False
                    End If

                Case PCL_RAS_TransRow
                    If Not isReset Then
                        isPclCmds = False
                    End If

            End Select

            '
            ii = ii + 1
            ' DoEvents runs every 20000 commands to keep the form responsive. UI handlers can run
            ' while the scan is in progress.
            If ii > 20000 Then
                ii = 0
                Application.DoEvents()
            End If

            lngNxtOffset = lngNxtOffset + dataLen
        Loop

        ' Offsets are 1-based and the loop runs only while below the file length. The byte at
        ' offset lngFileLen is read here so that a trailing form feed is seen by the check below.
        If lngNxtOffset = lngFileLen Then
            PCLfile_ReadCommand(pclFileName, lngNxtOffset, fCmdPrefix, dataLen, fCmdSuffix, fileNum)
        End If

        'do we have a final page (partial) to write...

        'since PCLS files do not have PCL commands to signal the page end...
        'determine if we just passed a page end even when no characters mak it to the bitmap to force a start of page...
        If Not isPclCmds Or (fCmdPrefix = vbFormFeed) Then

            curPgNum = curPgNum + 1

            'make sure we have room for another page...
            If curPgNum >= retPgOffsets.Length Then
                'we don't...add some room...
                pgOffsetsMaxCount = pgOffsetsMaxCount + 1000      '<- number of cols to add...
                ReDim Preserve retPgOffsets(pgOffsetsMaxCount)    '<- the new number of cols in the array...
                ReDim Preserve retPgWidthsInches(pgOffsetsMaxCount)       '<- the new number of cols in the array...
                ReDim Preserve retPgHeightsInches(pgOffsetsMaxCount)      '<- the new number of cols in the array...
                ReDim Preserve retPgDPIs(pgOffsetsMaxCount)       '<- the new number of cols in the array...
                ReDim Preserve retPgTrayNums(pgOffsetsMaxCount)   '<- the new number of cols in the array...
                ReDim Preserve retIsPgBack(pgOffsetsMaxCount)     '<- the new number of cols in the array...
                ReDim Preserve retDuplexType(pgOffsetsMaxCount)     '<- the new number of cols in the array...
            End If

            If curPgNum = 0 Then
                'this is the first page in the collection so just write it to the array...
                retPgOffsets(curPgNum) = pgOffset
                pgOffset = lngNxtOffset    'since we're within a page and no new page has started yet, the curPg offset is now the lngNxtOffset value
                retPgWidthsInches(curPgNum) = curPgWidthInches
                retPgHeightsInches(curPgNum) = curPgHeightInches
                retPgDPIs(curPgNum) = curPgDPI
                retPgTrayNums(curPgNum) = curPgTrayNum
                retIsPgBack(curPgNum) = curPgIsBack
                retDuplexType(curPgNum) = curPgDuplexType
                retNumPages = curPgNum + 1
                isPclCmds = True

            Else

                ' A trailing page is added only if its start differs from the previous page start.
                ' This prevents recording the same page twice when the last close already set this
                ' offset.
                If retPgOffsets(curPgNum - 1) <> pgOffset Then

                    'this is not the first page in the collection so only writes
                    'if the current page does not equal the previous page (page begin offsets must be different)...
                    retPgOffsets(curPgNum) = pgOffset
                    pgOffset = lngNxtOffset    'since we're within a page and no new page has started yet, the curPg offset is now the lngNxtOffset value
                    retPgWidthsInches(curPgNum) = curPgWidthInches
                    retPgHeightsInches(curPgNum) = curPgHeightInches
                    retPgDPIs(curPgNum) = curPgDPI
                    retDuplexType(curPgNum) = curPgDuplexType
                    retPgTrayNums(curPgNum) = curPgTrayNum
                    retIsPgBack(curPgNum) = curPgIsBack
                    retNumPages = curPgNum + 1
                    isPclCmds = True

                End If
            End If
        End If

        'force the page-offset arrays to the actual number of pages...
        If retNumPages > 0 Then
            ' Arrays are cut to the page count only when pages were found. With none, they keep
            ' their allocated length, so callers must rely on retNumPages.
            ReDim Preserve retPgOffsets(0 To retNumPages - 1)
            ReDim Preserve retPgWidthsInches(0 To retNumPages - 1)
            ReDim Preserve retPgHeightsInches(0 To retNumPages - 1)
            ReDim Preserve retPgDPIs(0 To retNumPages - 1)
            ReDim Preserve retPgTrayNums(0 To retNumPages - 1)
            ReDim Preserve retIsPgBack(0 To retNumPages - 1)
            ReDim Preserve retDuplexType(0 To retNumPages - 1)
        End If

        If openFileNumber > 0 Then
        Else
            modFileAPI.FileNum_Close(fileNum)
        End If

        Return True


    End Function

End Module
