' Reads, decodes and rewrites DMF command files, which hold a binary header of page offsets and
' lengths followed by records. Each record starts with a four-character parameter length and a
' two-character command type, then carries fixed-width digit fields or text. Callers get page
' offsets from DMFfile_ReadHeaderInfo, step through records with DMFfile_ReadCommand by adding
' each returned record length, and pass the parameter bytes to a DMF_ReadCmd_* decoder. Most file
' routines accept an already-open file number, or open and close the file themselves when none is
' given. Separate helpers parse KV2 document records, graphics list lines, font short names and
' text start codes. DMFfile_RewriteColorCommands copies a DMF, replacing bare colour commands and
' rebuilding the header.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Module modDMF

    '////////////////////////////////////////////////////////////////////////////
    '///// DMF Command Codes:
    '////////////////////////////////////////////////////////////////////////////
    Public Const DMF_CMD_PageMargins = 0
    ''' <summary>
    ''' Each command code is compared with the two ASCII digits that follow the length at the start
    ''' of every record, as DMFfile_ReadCommand reads them. DMF_GetFieldExplanation maps the same
    ''' numbers to mnemonics, and any code without a case there is reported as "HEADER".
    ''' </summary>
    Public Const DMF_CMD_SetXY = 1
    Public Const DMF_CMD_SetText = 2          'Parm=Text
    Public Const DMF_CMD_Justify = 3          'Parm=Text
    Public Const DMF_CMD_RepJustify = 4       'Parm=Text
    Public Const DMF_CMD_RepSetText = 5       'Parm=Text
    Public Const DMF_CMD_WordWrap = 6         'Parm=Hgt1(ii) Hgt2(iiiii) Txt(cc)
    Public Const DMF_CMD_ImageStatic = 7      'Parm=Text
    Public Const DMF_CMD_ImageDynamic = 8     'Parm=Text
    Public Const DMF_CMD_LineHrep = 9         'Parm=LineLen(iiiii)
    Public Const DMF_CMD_LineVrep = 10        'Parm=LineLen(iiiii)
    Public Const DMF_CMD_DrawBoxTbl = 11
    Public Const DMF_CMD_SetFont = 12
    Public Const DMF_CMD_DrawBox = 13
    Public Const DMF_CMD_LineV = 14           'Parm=LineLen(iiiii)
    Public Const DMF_CMD_SetColor = 15        'Parm=Text
    Public Const DMF_CMD_OffsetsAndRotation = 16
    Public Const DMF_CMD_BarCode = 17
    Public Const DMF_CMD_CloseUpDown = 18
    Public Const DMF_CMD_Misc = 19
    Public Const DMF_CMD_ParagraphInfo = 20

    ''' <summary>
    ''' Misc sub-types are the first two ASCII digits of a Misc command's parameter bytes, read by
    ''' DMF_ReadCmd_Misc_GetMiscType. DMFfile_GetFrameOffsetArray and DMFfile_FindFrameXY compare
    ''' against FrameStart and FrameEnd.
    ''' </summary>
    Public Const DMF_CMDmisc_HeightForLoadGraphic = 1
    Public Const DMF_CMDmisc_TableStart = 2
    Public Const DMF_CMDmisc_TableLineStart = 3
    Public Const DMF_CMDmisc_TableCellStart = 4
    Public Const DMF_CMDmisc_TableLineEnd = 5
    Public Const DMF_CMDmisc_TableVLines = 6
    Public Const DMF_CMDmisc_TableReset = 7
    Public Const DMF_CMDmisc_TableEnd = 8
    Public Const DMF_CMDmisc_FrameStart = 9
    Public Const DMF_CMDmisc_FrameEnd = 10

    ' Swap bytes on a 2 byte int to convert from Motorola to Intel byte order
    ' If Param NumBitForSign=0 then No Sign is adjusted for, and Param retVal is Unsigned.
    Private Function DMF_2BytesToINT32(ByRef ByteHigh As Byte, _
                                      ByRef ByteLow As Byte, _
                                      ByVal NumBitsForSIGN As Integer, _
                                      ByVal reverseBytes As Boolean) As Integer
        ' Combines two bytes into one unsigned value, with the first argument high unless
        ' reverseBytes swaps them. For example, ByteHigh 1 and ByteLow 2 give 258, or 513 when
        ' reversed.
        Dim retVal As Integer
        If reverseBytes = False Then
            retVal = ByteHigh * 256 + ByteLow
        Else
            retVal = ByteLow * 256 + ByteHigh
        End If
        ' With NumBitsForSIGN = 16, values above 32767 wrap to negative, so 65534 becomes 65534 -
        ' 65536 = -2. A count of 0 leaves the value unsigned.
        If NumBitsForSIGN > 0 Then
            If retVal > (2 ^ (NumBitsForSIGN - 1)) - 1 Then
                retVal = retVal - (2 ^ (NumBitsForSIGN))
            End If
        End If
        Return retVal
    End Function


    ' Swap bytes on end to convert from Motorola to Intel byte order
    ' If the Sign bit is set, then it will be a negative number
    Private Function DMF_4BytesToINT32( _
                ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, _
                ByRef ByteMidL As Byte, ByRef ByteLow As Byte, _
                ByVal NumBitsForSIGN As Integer, ByVal reverseBytes As Boolean) As Integer
        'Windows/Intel.  reverseBytes = False
        'Mac/Motorola    reverseBytes = True
        Dim retVal As Integer
        Dim tmpB(0 To 3) As Byte

        retVal = 0

        ' With reverseBytes False the first argument lands in tmpB(3), and with True in tmpB(0).
        ' BitConverter reads tmpB in host byte order, so on a little-endian host True makes the
        ' first argument the least significant byte. Every caller in this module passes file bytes
        ' in stored order with True, so DMF integers are stored low byte first, matching
        ' DMF_4BytesFromINT.
        If reverseBytes = False Then
            tmpB(0) = ByteLow
            tmpB(1) = ByteMidL
            tmpB(2) = ByteMidH
            tmpB(3) = ByteHigh
        Else
            tmpB(3) = ByteLow
            tmpB(2) = ByteMidL
            tmpB(1) = ByteMidH
            tmpB(0) = ByteHigh
        End If

        Dim UintVal As UInt32 = System.BitConverter.ToUInt32(tmpB, 0)
        ' Sign handling mirrors DMF_2BytesToINT32: with NumBitsForSIGN = 16, an input of 40000
        ' becomes 40000 - 65536 = -25536. Callers here pass 0, so header fields come back
        ' unsigned.
        If NumBitsForSIGN > 0 Then
            If UintVal > (2 ^ (NumBitsForSIGN - 1)) - 1 Then
                retVal = UintVal - (2 ^ (NumBitsForSIGN))
            Else
                retVal = UintVal
            End If
        Else
            retVal = UintVal
        End If


        Return retVal
    End Function


    ' Return the portion of a Byte Array as a String.
    Private Function ArrayB_GetString(ByRef byteArray() As Byte, _
                                      ByVal strStartPos As Integer, _
                                      ByVal strLength As Integer) As String
        ' Copies strLength bytes starting at the 0-based strStartPos, one character per byte
        ' through Chr. A length below 1 gives an empty string without touching the array.
        If strLength < 1 Then Return ""

        Dim tmpStr As String
        tmpStr = New String(" "c, strLength)

        ' Reading past the end of byteArray raises an error that jumps to TrapError, which keeps
        ' what was copied so far instead of failing.
        On Error GoTo TrapError

        Dim sI As Integer

        For sI = 1 To strLength
            Mid(tmpStr, sI, 1) = Chr(byteArray(strStartPos + sI - 1))
        Next sI

        Return tmpStr

TrapError:
        ' sI is the index that failed, so sI - 1 characters are valid. With a 10-byte array,
        ' strStartPos 8 and strLength 5, bytes 8 and 9 copy, index 10 fails at sI = 3, and the
        ' result is the first 2 characters.
        If sI > 1 Then
            tmpStr = Left(tmpStr, sI - 1)
        Else
            tmpStr = ""
        End If

        Return tmpStr

    End Function

    ''' <summary>
    ''' Collects, in file order, the 1-based file offsets of every Misc command whose sub-type is
    ''' FrameStart between pgOffset and stopOffset. retFrameCount is 0 when none are found, leaving
    ''' retFrameOffsetArray as passed. It is -1, with a False result, when the file cannot be
    ''' opened.
    ''' </summary>
    Public Function DMFfile_GetFrameOffsetArray(ByVal dmfFileName As String, _
                                                ByVal pgOffset As Long, _
                                                ByVal stopOffset As Long, _
                                                ByRef retFrameOffsetArray() As Long, _
                                                ByRef retFrameCount As Integer, _
                                                Optional ByVal openFileNumber As Long = -1) As Boolean

        '// Save locations of all DMF_CMD_[FrameStart] commands 
        '// starting at pgOffset and ending at stopOffset

        Dim dmfFnum As Long
        Dim cmdLength As Integer
        Dim cmdType As Integer
        Dim cmdDataLen As Integer
        Dim fOffset As Long
        Dim ok As Boolean
        Dim syB() As Byte
        Dim tmpMiscType As Integer

        retFrameCount = 0

        ' -1 means the caller has no open handle, so this routine opens the file and closes it at
        ' the end. Any other value is taken as an open file number and left open.
        If openFileNumber = -1 Then
            On Error GoTo TrapError
            FileNum_OpenBINARY_ReadOnly(dmfFileName, dmfFnum, 100000)
            On Error GoTo 0
        Else
            dmfFnum = openFileNumber
        End If

        fOffset = pgOffset

        ReDim syB(0 To 0)

        ' stopOffset is inclusive, so a command starting exactly at stopOffset is still read. Each
        ' step advances by the full record length (six prefix bytes plus parameters) returned by
        ' DMFfile_ReadCommand.
        Do While fOffset <= stopOffset

            ok = DMFfile_ReadCommand(dmfFileName, fOffset, _
                                     cmdLength, cmdType, syB, cmdDataLen, openFileNumber)

            If cmdType = DMF_CMD_Misc Then
                Call DMF_ReadCmd_Misc_GetMiscType(syB, cmdDataLen, tmpMiscType)
                If tmpMiscType = DMF_CMDmisc_FrameStart Then
                    ' The array grows by one slot per hit with ReDim Preserve, so index
                    ' retFrameCount - 1 holds the latest frame start found.
                    ReDim Preserve retFrameOffsetArray(0 To retFrameCount)
                    retFrameOffsetArray(retFrameCount) = fOffset
                    retFrameCount = retFrameCount + 1
                End If
            End If

            fOffset = fOffset + cmdLength
        Loop

        If openFileNumber = -1 Then
            FileNum_Close(dmfFnum)
        End If


        Return True

' On an open failure the count becomes -1 and False is returned. The handle is closed only when
' this routine was asked to open it.
TrapError:
        If openFileNumber = -1 Then
            FileNum_Close(dmfFnum)
        End If
        retFrameCount = -1
        Return False


    End Function

    ''' <summary>
    ''' Scans forward from fOffset, stopping before stopOffset, for the first SetXY command and
    ''' writes its position to frameX and frameY. A FrameEnd Misc command ends the search early. If
    ''' neither is met, frameX and frameY keep the values the caller passed in.
    ''' </summary>
    Public Sub DMFfile_FindFrameXY(ByVal dmfFileName As String, _
                                   ByVal dmfFnum As Long, _
                                   ByVal fOffset As Long, _
                                   ByVal stopOffset As Long, _
                                   ByRef frameX As Double, _
                                   ByRef frameY As Double)

        Dim cmdLength As Integer
        Dim cmdType As Integer
        Dim ok As Boolean

        Dim syB() As Byte
        ReDim syB(0 To 0)

        Dim cmdParmLength As Integer = 0
        Dim tmpMiscType As Integer = 0

        Dim foundXY As Boolean = False
        Do While (fOffset < stopOffset)
            ok = DMFfile_ReadCommand(dmfFileName, fOffset, cmdLength, cmdType, syB, cmdParmLength, dmfFnum)

            ' Only the first SetXY counts; later ones inside the frame are not read.
            If cmdType = DMF_CMD_SetXY Then
                DMF_ReadCmd_SetXY(syB, cmdParmLength, frameX, frameY, 0)
                foundXY = True
                Exit Do
            ElseIf cmdType = DMF_CMD_Misc Then
                Call DMF_ReadCmd_Misc_GetMiscType(syB, cmdParmLength, tmpMiscType)
                If tmpMiscType = DMF_CMDmisc_FrameEnd Then
                    Exit Do
                End If
            End If

            fOffset = fOffset + cmdLength
        Loop

        If foundXY = False Then
            foundXY = foundXY
        End If
    End Sub

    ' Find the highest Y-value set in the specified DMF page.
    ' All other command management is ignored or deleted.  This function
    ' does not work with frames or tables, it is only useful for Pages.
    Public Function DMFfile_GetHighestYvalue(ByVal dmfFileName As String, _
                                             ByRef retHighestYinches As Double, _
                                             Optional ByVal openFileNumber As Long = -1) As Boolean

        ' Walks every command from the first page offset to the end of the file and keeps the
        ' largest Y of the SetXY commands. Because the result starts at 0, a file with no SetXY or
        ' only negative Y values reports 0. An error opening the file gives -1 and False.
        Dim dmfFnum As Long
        Dim ok As Boolean
        Dim cmdType As Integer
        Dim retHdrLength As Integer
        Dim retPageOffsetArray() As Long
        Dim currOffset As Long
        Dim currLength As Integer
        Dim eof As Long
        Dim syb() As Byte
        Dim cmdParmLength As Integer
        Dim yPosValue As Double

        retHighestYinches = 0

        If openFileNumber = -1 Then
            On Error GoTo TrapError
            FileNum_OpenBINARY_ReadOnly(dmfFileName, dmfFnum, 100000)
            On Error GoTo 0
        Else
            dmfFnum = openFileNumber
        End If

        ReDim retPageOffsetArray(0 To 0)
        ' Only element 0 is used. The scan begins at the first page and runs on through the
        ' following pages without consulting their offsets.
        Call DMFfile_GetPageOffsetArray(dmfFileName, retPageOffsetArray, _
                                        retHdrLength, openFileNumber)

        currOffset = retPageOffsetArray(0)
        ReDim syb(0)
        yPosValue = 0

        eof = FileNum_GetFileSize(dmfFnum)

        ' eof is the file size, and offsets are 1-based, so the last record starts no later than
        ' it. The loop also ends as soon as DMFfile_ReadCommand reports a failure.
        Do While currOffset <= eof
            ok = DMFfile_ReadCommand(dmfFileName, currOffset, _
                                     currLength, cmdType, syb, _
                                     cmdParmLength, openFileNumber)
            If ok = False Then Exit Do

            ' 1 is DMF_CMD_SetXY. The X output is given a literal 0, so only Y is kept: a SetXY
            ' parameter of "0425008000" gives Y = 8000 / 1000 = 8.0.
            If cmdType = 1 Then
                Call DMF_ReadCmd_SetXY(syb, cmdParmLength, _
                                           0, yPosValue, 0)
                If yPosValue > retHighestYinches Then
                    retHighestYinches = yPosValue
                End If
            End If

            currOffset = currOffset + currLength
        Loop


        If openFileNumber < 1 Then
            FileNum_Close(dmfFnum)
        End If

        Return True

TrapError:
        If openFileNumber < 1 Then
            FileNum_Close(dmfFnum)
        End If
        retHighestYinches = -1
        Return False

    End Function

    ''' <summary>
    ''' Thin wrapper over DMFfile_ReadHeaderInfo that drops the page lengths and header length. On
    ''' failure retPageCount is -1 and the result is False.
    ''' </summary>
    Public Function DMFfile_GetPageOffsetArray(ByVal dmfFileName As String, _
                                               ByRef retPageOffsetArray() As Long, _
                                               ByRef retPageCount As Integer, _
                                               Optional ByVal openFileNumber As Long = -1) As Boolean

        '// Read the DMF Header info from the file
        '// Always resets count=-1 when error occurs

        Dim retPageLengthArray(0 To 0) As Integer
        Dim retHdrLength As Integer

        Return DMFfile_ReadHeaderInfo(dmfFileName, retHdrLength, retPageOffsetArray, _
                                      retPageLengthArray, retPageCount, openFileNumber)

    End Function

    ''' <summary>
    ''' Reads the fixed header starting at file position 1: a four-byte page count, then from byte
    ''' 12 a four-byte offset and a four-byte length per page. Offsets and lengths come back with 1
    ''' added, so offsets are 1-based file positions ready for DMFfile_ReadCommand. On error both
    ''' counts are set to -1 and False is returned.
    ''' </summary>
    Public Function DMFfile_ReadHeaderInfo(ByVal dmfFileName As String, _
                                           ByRef retHdrLength As Integer, _
                                           ByRef retPageOffsetArray() As Long, _
                                           ByRef retPageLengthArray() As Integer, _
                                           ByRef retPageCount As Integer, _
                                           Optional ByVal openFileNumber As Long = -1) As Boolean

        '// Read the DMF Header info from the file
        '// Always resets count=-1 when error occurs

        Dim dmfFnum As Long
        ' A fixed 32001-byte buffer holds the header, and only the first 32000 bytes of the file
        ' are read into it, which bounds how many pages the header can describe.
        Dim daty(0 To 32000) As Byte
        Dim retVal As Integer
        Dim pg As Integer
        Dim pS As Integer

        If openFileNumber < 1 Then
            On Error GoTo TrapError
            FileNum_OpenBINARY_ReadOnly(dmfFileName, dmfFnum, 100000)
            On Error GoTo 0
        Else
            dmfFnum = openFileNumber
        End If

        ' Positions are 1-based, so position 1 is the first byte of the file and daty(0) receives
        ' it.
        FileNum_Binary_GetBytes(dmfFnum, 1, 32000, daty)

        ' The page count occupies bytes 0-3, read unsigned and low byte first. Bytes 4-11 are
        ' skipped here.
        retVal = DMF_4BytesToINT32(daty(0), daty(1), daty(2), daty(3), 0, True)
        retPageCount = retVal
        ' Rejects a page count whose pairs would not fit in the buffer: at most (32001 - 12) \ 8 =
        ' 3998 pages, and negative counts are refused.
        If retPageCount < 0 OrElse retPageCount > (daty.Length - 12) \ 8 Then
            GoTo TrapError
        End If

        ' Bytes 12-15 are also the first page's stored offset, so the header length equals the
        ' 0-based position of page 1. DMFfile_RewriteColorCommands relies on this to copy the
        ' header and to start reading commands at retHdrLength + 1.
        retVal = DMF_4BytesToINT32(daty(12), _
                                   daty(13), _
                                   daty(14), _
                                   daty(15), _
                                   0, _
                                   True)
        retHdrLength = retVal

        ' A page count of 0 makes empty arrays, and both loops are skipped.
        ReDim retPageOffsetArray(0 To retPageCount - 1)
        pS = 0
        For pg = 0 To retPageCount - 1
            ' Each page owns 8 bytes starting at byte 12, so page 0 uses bytes 12-15 and page 1
            ' uses bytes 20-23. A stored offset of 28 becomes position 29.
            pS = 12 + (pg * 8)
            retPageOffsetArray(pg) = DMF_4BytesToINT32(daty(pS + 0), _
                                                       daty(pS + 1), _
                                                       daty(pS + 2), _
                                                       daty(pS + 3), _
                                                       0, True) + 1
        Next pg

        ReDim retPageLengthArray(0 To retPageCount - 1)
        For pg = 0 To retPageCount - 1
            ' Lengths sit in the second half of each 8-byte pair, at 16 + pg * 8.
            pS = 16 + (pg * 8)
            retPageLengthArray(pg) = DMF_4BytesToINT32(daty(pS + 0), _
                                                       daty(pS + 1), _
                                                       daty(pS + 2), _
                                                       daty(pS + 3), _
                                                       0, True) + 1
        Next pg

        ' Handles below 1 count as not supplied, so in that case this routine opened the file
        ' itself and closes it.
        If openFileNumber < 1 Then
            FileNum_Close(dmfFnum)
        End If

        Return True

TrapError:
        If openFileNumber < 1 Then
            FileNum_Close(dmfFnum)
        End If
        retPageCount = -1
        retHdrLength = -1
        Return False


    End Function

    '============================================================================

    ' Return color name string from rgbStr for inputs like "255 0 0".
    Public Function DMF_GetColorStringFromRGB(ByVal rgbStr As String, ByRef colorName As String) As Boolean
        'Return True if color string was obtained, false if not.

        rgbStr = UCase(Trim(rgbStr))
        ' Only exact matches after trimming and upper-casing are recognised, with one space
        ' between components. "255 0 0" gives RED, while "255  0 0" or "255,0,0" leaves colorName
        ' empty.
        colorName = ""

        Select Case rgbStr

            Case "0 0 0"
                colorName = "BLACK"
            Case "255 0 0"
                colorName = "RED"
            Case "0 255 0"
                colorName = "GREEN"
            Case "0 0 255"
                colorName = "BLUE"
            Case "255 255 0"
                colorName = "YELLOW"
            Case "255 0 255"
                colorName = "MAGENTA"
            Case "0 255 255"
                colorName = "CYAN"
            Case "255 255 255"
                colorName = "WHITE"

        End Select

        ' True exactly when one of the eight names was assigned.
        Return (colorName <> "")
    End Function

    Public Function DMF_GetColorRGBfromString( _
                        ByVal inpColorInfo As String, _
                        ByRef retColorR As Integer, _
                        ByRef retColorG As Integer, _
                        ByRef retColorB As Integer) As Boolean
        'Return True if no color was given (original is used).
        'Return False if retColor(RGB) was filled in.

        If inpColorInfo = "" Then Return True

        ' Empty input has already returned True with the RGB outputs untouched. Named colours are
        ' matched after trimming and upper-casing, so " red " gives 255, 0, 0. There is no later
        ' Return, so every non-empty input returns the default False.
        inpColorInfo = UCase(Trim(inpColorInfo))

        Select Case inpColorInfo
            Case "RED"
                retColorR = 255 : retColorG = 0 : retColorB = 0
            Case "GREEN"
                retColorR = 0 : retColorG = 255 : retColorB = 0
            Case "BLUE"
                retColorR = 0 : retColorG = 0 : retColorB = 255
            Case "CYAN"
                retColorR = 0 : retColorG = 255 : retColorB = 255
            Case "MAGENTA"
                retColorR = 255 : retColorG = 0 : retColorB = 255
            Case "YELLOW"
                retColorR = 255 : retColorG = 255 : retColorB = 0
            Case "WHITE"
                retColorR = 255 : retColorG = 255 : retColorB = 255
            Case "BLACK"
                retColorR = 0 : retColorG = 0 : retColorB = 0
            Case Else
                ' Any other text is treated as space-separated numbers read with Val, so "0 0 128"
                ' gives 0, 0, 128. The branch indexes vals(0) to vals(2), so the input needs at
                ' least three parts.
                Dim vals() As String : ReDim vals(0)
                vals = Split(inpColorInfo, " ")

                retColorR = Val(vals(0))
                retColorG = Val(vals(1))
                retColorB = Val(vals(2))
        End Select
    End Function


    Public Sub DMF_GraphicsListLine_GetInfo(ByVal gfxListLine As String, _
                                            ByRef posX As Double, ByRef posY As Double, _
                                            ByRef imgFileName As String, ByRef imgPageNum As Integer)

        'EXAMPLE:     <  4.375> <  8.000> COHRA.PCX
        'EXAMPLE:     <  0.000> <  5.000> COHRA.PCX-2     (PageNum is 2)

        imgPageNum = 1

        ' X is taken from the start of the line up to and including the first ">" after position
        ' 2. For "<  4.375>", the "<" is removed, trimming leaves "4.375>", and Val stops at ">"
        ' to give 4.375.
        Dim posA As Integer = 1
        Dim posB As Integer = 0
        posB = InStr(posA + 1, gfxListLine, ">")
        Dim tmpStr As String = Left(gfxListLine, posB)
        tmpStr = Trim(Replace(tmpStr, "<", ""))
        posX = Val(tmpStr)

        ' The Y field runs from just after the first ">" up to, but not including, the second one,
        ' so "<  8.000" yields 8.0.
        posA = posB + 1
        posB = InStr(posB + 1, gfxListLine, ">")
        tmpStr = Mid(gfxListLine, posA, posB - posA)
        tmpStr = Trim(Replace(tmpStr, "<", ""))
        posY = Val(tmpStr)

        ' Whatever follows the second ">" is the image name, possibly with a page suffix.
        ' imgPageNum stays 1 when no suffix is found.
        gfxListLine = Trim(Mid(gfxListLine, posB + 1))

        Dim lineLen As Integer = Len(gfxListLine)
        ' A "-" second from the end marks a one-digit page. "COHRA.PCX-2" has 11 characters and
        ' position 10 is "-", which gives page 2 and name "COHRA.PCX".
        If Mid(gfxListLine, lineLen - 1, 1) = "-" Then
            imgPageNum = Val(Right(gfxListLine, 1))
            gfxListLine = Left(gfxListLine, lineLen - 2)
        End If
        ' A "-" third from the end marks a two-digit page: "A.PCX-12" has 8 characters, position 6
        ' is "-", which gives page 12 and name "A.PCX".
        If Mid(gfxListLine, lineLen - 2, 1) = "-" Then
            imgPageNum = Val(Right(gfxListLine, 2))
            gfxListLine = Left(gfxListLine, lineLen - 3)
        End If

        imgFileName = gfxListLine

    End Sub

    Public Sub DMF_FontName_GetFontInfo(ByVal shortFontName As String, _
                                        ByRef retFontName As String, _
                                        ByRef retFontSize As Double, _
                                        ByRef retFontBold As Boolean, _
                                        ByRef retFontItalic As Boolean)

        'Example: "X0PVR4NB" is read as "PVR4NB"
        'Name="PV", Size=Mid(shortFontName,3,2), Style=last char (B, I, N or Z)

        shortFontName = UCase(shortFontName)
        ' Upper-cases the code and drops an optional "X0" prefix. After that, characters 1-2 are
        ' the name, characters 3-4 are the size read with Val, and the last character is the
        ' style. "TR12B" gives name "TR", size 12 and bold. Val stops at the first non-numeric
        ' character, so a letter in positions 3-4 ends the number there.
        If Left(shortFontName, 2) = "X0" Then
            shortFontName = Mid(shortFontName, 3)
        End If
        retFontSize = Val(Mid(shortFontName, 3, 2))

        ' A last character other than B, I, N or Z leaves retFontBold and retFontItalic as the
        ' caller passed them.
        Select Case Right(shortFontName, 1)
            Case "B"
                retFontBold = True : retFontItalic = False
            Case "I"
                retFontBold = False : retFontItalic = True
            Case "N"
                retFontBold = False : retFontItalic = False
            Case "Z"
                retFontBold = True : retFontItalic = True
        End Select

        Dim tmpText As String = Left(shortFontName, 2)

        retFontName = tmpText

    End Sub

    '// Obtain the Machine/Commands code and Explanation
    '//   given the ModL numeric field code
    Public Sub DMF_GetFieldExplanation(ByVal dmfFieldCode As Integer, _
                              Optional ByRef DMF_MachineCode As String = "", _
                              Optional ByRef DMF_Explanation As String = "", _
                              Optional ByRef DMF_cLevelChange As Integer = 0)

        ' Every output is cleared first, so an unmatched code still returns defined strings.
        ' DMF_cLevelChange is 0 in every branch below.
        DMF_MachineCode = ""
        DMF_Explanation = ""
        DMF_cLevelChange = 0

        '// Return the Machine/Commands name for the ModL Field Code
        If dmfFieldCode = -1 Then ' -1 = Header
            DMF_MachineCode = "HEADER"
            DMF_Explanation = "Header"
            DMF_cLevelChange = 0
        Else
            ' The case values are the same numbers as the DMF_CMD_* constants, written as
            ' literals.
            Select Case dmfFieldCode

                Case 17 '"BARCODE"
                    DMF_MachineCode = "BARCODE"
                    DMF_Explanation = "BarCode"
                    DMF_cLevelChange = 0

                Case 18 ' "CLOSE"
                    DMF_MachineCode = "CLOSE"
                    DMF_Explanation = "Close Up/Down"
                    DMF_cLevelChange = 0

                Case 13 ' "BOX"
                    DMF_MachineCode = "BOX"
                    DMF_Explanation = "Draw Box"
                    DMF_cLevelChange = 0

                Case 11 ' "BOXTBL"
                    DMF_MachineCode = "BOXTBL"
                    DMF_Explanation = "Box In Table"
                    DMF_cLevelChange = 0

                Case 8 '"IMGDYN"
                    DMF_MachineCode = "IMGDYN"
                    DMF_Explanation = "Image (Dynamic)"
                    DMF_cLevelChange = 0

                Case 7 '"IMGSTAT"
                    DMF_MachineCode = "IMGSTAT"
                    DMF_Explanation = "Image (Static)"
                    DMF_cLevelChange = 0

                Case 3 '"JUSTIFY"
                    DMF_MachineCode = "JUSTIFY"
                    DMF_Explanation = "Justify"
                    DMF_cLevelChange = 0

                Case 9 '"LINEHREP"
                    DMF_MachineCode = "LINEHREP"
                    DMF_Explanation = "Line-H (Repeat)"
                    DMF_cLevelChange = 0

                Case 14 '"LINEV"
                    DMF_MachineCode = "LINEV"
                    DMF_Explanation = "Line-V"
                    DMF_cLevelChange = 0

                Case 10 '"LINEVREP"
                    DMF_MachineCode = "LINEVREP"
                    DMF_Explanation = "Line-V (Repeat)"
                    DMF_cLevelChange = 0

                Case 16 '"ROTATE"
                    DMF_MachineCode = "ROTATE"
                    DMF_Explanation = "Set Rotation"
                    DMF_cLevelChange = 0

                Case 0 '"MARGINS"
                    DMF_MachineCode = "MARGINS"
                    DMF_Explanation = "Page Margins"
                    DMF_cLevelChange = 0

                Case 20 '"PARAGPH"
                    DMF_MachineCode = "PARAGPH"
                    DMF_Explanation = "Paragraph Info"
                    DMF_cLevelChange = 0

                Case 4 '"JUSTREPL"
                    DMF_MachineCode = "JUSTREPL"
                    DMF_Explanation = "Justify (Replace)"
                    DMF_cLevelChange = 0

                Case 5 '"TEXTREPL"
                    DMF_MachineCode = "TEXTREPL"
                    DMF_Explanation = "Set Text (Replace)"
                    DMF_cLevelChange = 0

                Case 15 '"COLOR"
                    DMF_MachineCode = "COLOR"
                    DMF_Explanation = "Set Color"
                    DMF_cLevelChange = 0

                Case 12 '"FONT"
                    DMF_MachineCode = "FONT"
                    DMF_Explanation = "Set Font"
                    DMF_cLevelChange = 0

                Case 2 '"TEXT"
                    DMF_MachineCode = "TEXT"
                    DMF_Explanation = "Set Text"
                    DMF_cLevelChange = 0

                Case 1 '"SETXY"
                    DMF_MachineCode = "SETXY"
                    DMF_Explanation = "Set X Y"
                    DMF_cLevelChange = 0

                Case 6 '"WRAP"
                    DMF_MachineCode = "WRAP"
                    DMF_Explanation = "Word Wrap"
                    DMF_cLevelChange = 0

                Case 19 '"MISC"
                    DMF_MachineCode = "MISC"
                    DMF_Explanation = "Miscellaneous"
                    DMF_cLevelChange = 0

                ' Codes that have no case fall back to "HEADER" with a question mark in the
                ' explanation, which distinguishes them from the explicit -1 header code.
                Case Else
                    DMF_MachineCode = "HEADER"
                    DMF_Explanation = "Header?"
                    DMF_cLevelChange = 0

            End Select

        End If


    End Sub


    '// Return an array of the lines in ListFile
    Public Sub DMFfile_ReadListFile(ByVal lstFileName As String, _
                          ByRef lstLines() As String, _
                          ByRef lstLineCount As Integer)

        ' The placeholder ReDim is replaced by the array File.ReadAllLines returns, so an empty
        ' file yields a zero-length array and lstLineCount 0. A missing file throws, since nothing
        ' here catches errors.
        ReDim lstLines(0 To 0)

        '         5030  38  MARGINS  Page Margins
        '         5074  24  JUSTIFY  Justify ("std paper proto numbering sys")

        lstLines = IO.File.ReadAllLines(lstFileName)
        lstLineCount = lstLines.Length

    End Sub

    ' Get the DMF file name and dmf font list from specified .KV2 mod file.
    Public Sub DMF_KV2_GetDocInfo_OLD(ByVal kv2fileName As String, _
                                  ByVal docOffset As Long, _
                                  ByVal dmfRootPath As String, _
                                  ByRef dmfFullFileName As String, _
                                  ByRef kv2fnts() As String, _
                                  ByRef kv2fntCount As Integer, _
                                  ByRef kv2gfx() As String, _
                                  ByRef kv2gfxCount As Integer, _
                                  ByRef kv2varNames() As String, _
                                  ByRef kv2varVals() As String, _
                                  ByRef kv2varCount As Integer, _
                                  Optional ByVal includePfonts As Boolean = False)

        'KV2 file records in this routine for a single Doc:
        ' FirstByte(rows):
        '  <D>ata = tells dir
        '  <F>ile = tells .DMF filename
        '  <T>ext = tell ttf fontname
        '  <P>font = tells pfm fontname
        ' <G>graphics
        '  <V>ariable = tells variable name and value
        '  <&>End of Doc

        Dim tmpFS As IO.FileStream
        Dim tmpTr As IO.TextReader

        ' Reads one document's records from a KV2 text file, starting at the 1-based byte offset
        ' docOffset, until a "&&" line or the end of the file. Counts start at 0, but the arrays
        ' are only grown, not cleared, so entries beyond each count may still hold data the caller
        ' passed in.
        kv2fntCount = 0
        kv2gfxCount = 0
        kv2varCount = 0

        tmpFS = New IO.FileStream(kv2fileName, IO.FileMode.Open, IO.FileAccess.Read)


        ' docOffset is 1-based while FileStream.Position is 0-based, hence the -1. The reader is
        ' created after seeking so that it starts at the document.
        tmpFS.Position = docOffset - 1
        tmpTr = New IO.StreamReader(tmpFS)


        Dim tmpDMFfolder As String = dmfRootPath
        ' A trailing backslash is ensured before "D>" directories are appended.
        If Right(tmpDMFfolder, 1) <> "\" Then tmpDMFfolder = tmpDMFfolder & "\"
        Dim usr2aStartPos As Integer = 0

        Dim kv2row As String = ""
        Dim Mkr As String
        Do
            Try
                kv2row = tmpTr.ReadLine()
                If IsNothing(kv2row) Then Exit Do
            Catch ex As Exception
                Exit Do
            End Try
            ' The marker is the first two characters upper-cased, so "d>" and "D>" match alike.
            ' Lines with any other marker are skipped.
            Mkr = UCase(Left(kv2row, 2))
            If Mkr = "D>" Then
                ' Each "D>" line is appended to the folder without a separator, so two such lines
                ' in one document join into one path segment unless their text supplies the
                ' backslash.
                tmpDMFfolder = tmpDMFfolder & Trim(Mid(kv2row, 3))

            ElseIf Mkr = "F>" Then 'Found the DMF File
                dmfFullFileName = tmpDMFfolder
                If Right(dmfFullFileName, 1) <> "\" Then dmfFullFileName = dmfFullFileName & "\"
                ' The DMF name is built from the folder accumulated so far, so "D>" lines must
                ' come before "F>" to affect it. Root "Root", "D>Sub" and "F>Letter" give
                ' "Root\Sub\Letter.DMF".
                dmfFullFileName = dmfFullFileName & Trim(Mid(kv2row, 3)) & ".DMF"

            ElseIf Mkr = "T>" Then 'text=user font
                ReDim Preserve kv2fnts(0 To kv2fntCount)
                kv2fnts(kv2fntCount) = Trim(Mid(kv2row, 3))
                kv2fntCount = kv2fntCount + 1

            ElseIf Mkr = "P>" Then
                ' "P>" entries go into the same kv2fnts array as "T>" entries, in file order, but
                ' only when includePfonts is True.
                If includePfonts = True Then
                    ReDim Preserve kv2fnts(0 To kv2fntCount)
                    kv2fnts(kv2fntCount) = Trim(Mid(kv2row, 3))
                    kv2fntCount = kv2fntCount + 1
                End If

            ElseIf Mkr = "G>" Then
                ReDim Preserve kv2gfx(0 To kv2gfxCount)
                kv2gfx(kv2gfxCount) = Trim(Mid(kv2row, 3))
                kv2gfxCount = kv2gfxCount + 1

            ElseIf Mkr = "V<" Then
                ReDim Preserve kv2varNames(0 To kv2varCount)
                ReDim Preserve kv2varVals(0 To kv2varCount)
                ' The variable name is the text from character 2 through the first ">".
                ' "V<NAME>text" gives the name "<NAME>" with its brackets kept and the value
                ' "text", untrimmed.
                usr2aStartPos = InStr(1, kv2row, ">")
                kv2varNames(kv2varCount) = Trim(Mid(kv2row, 2, usr2aStartPos - 1))
                kv2varVals(kv2varCount) = Mid(kv2row, usr2aStartPos + 1)
                kv2varCount = kv2varCount + 1

            ElseIf Mkr = "&&" Then
                ' A "&&" line closes the document, so the next document's records are not read.
                Exit Do
            ElseIf UCase(Left(kv2row, 4)) = "SPL:" Then
                Continue Do
            End If
        Loop


        ' Both the reader and the stream are closed on the normal path. An exception from opening
        ' the file propagates to the caller.
        tmpTr.Close() : tmpTr.Dispose()
        tmpFS.Close() : tmpFS.Dispose()


    End Sub

    'Get the DMF file name and dmf font list from specified .KV2 mod file.
    Public Function DMF_KV2_GetDocInfo2(ByVal kv2fileName As String, _
                                  ByVal docOffset As Long, _
                                  ByVal dmfRootPath As String, _
                                  ByRef dmfFullFileName As String, _
                                  ByRef kv2fnts() As String, _
                                  ByRef kv2fntCount As Integer, _
                                  ByRef kv2gfx() As String, _
                                  ByRef kv2gfxCount As Integer, _
                                  ByRef kv2varNames() As String, _
                                  ByRef kv2varVals() As String, _
                                  ByRef kv2varCount As Integer, _
                                  Optional ByVal includePfonts As Boolean = False, _
                                  Optional ByVal openFileNumber As Integer = -1) As Boolean

        'KV2 file records in this routine for a single Doc:
        ' FirstByte(rows):
        '  <D>ata = tells dir
        '  <F>ile = tells .DMF filename
        '  <T>ext = tell ttf fontname
        '  <P>font = tells pfm fontname
        ' <G>graphics
        '  <V>ariable = tells variable name and value
        '  <&>End of Doc

        Dim kv2fnum As Long


        ' Uses the same record parsing as DMF_KV2_GetDocInfo_OLD but reads through numbered file
        ' handles, so a caller can keep the KV2 file open across documents by passing
        ' openFileNumber. It returns False only when opening the file fails.
        kv2fntCount = 0
        kv2gfxCount = 0
        kv2varCount = 0

        If openFileNumber < 1 Then
            On Error GoTo TrapError
            FileNum_OpenBINARY_ReadOnly(kv2fileName, kv2fnum, 100000)
            On Error GoTo 0
        Else
            kv2fnum = openFileNumber
        End If

        ' docOffset is 1-based, as stored by DMF_KV2_GetDocOffsets2, so 1 is subtracted before
        ' positioning the handle.
        FileAPI_SetFileOffset(kv2fnum, docOffset - 1)

        Dim tmpDMFfolder As String = dmfRootPath
        If Right(tmpDMFfolder, 1) <> "\" Then tmpDMFfolder = tmpDMFfolder & "\"
        Dim usr2aStartPos As Integer = 0
        Dim kv2row As String = ""
        Dim Mkr As String

        Do While FileNum_IsEOF(kv2fnum) = False
            kv2row = ""
            ' Reads the next text line from the handle's current position.
            FileNum_Input_GetLineString(kv2fnum, -1, kv2row, -1)
            Mkr = UCase(Left(kv2row, 2))
            If Mkr = "D>" Then
                tmpDMFfolder = tmpDMFfolder & Trim(Mid(kv2row, 3))
                Continue Do
            ElseIf Mkr = "F>" Then 'Found the DMF File
                dmfFullFileName = tmpDMFfolder
                If Right(dmfFullFileName, 1) <> "\" Then dmfFullFileName = dmfFullFileName & "\"
                dmfFullFileName = dmfFullFileName & Trim(Mid(kv2row, 3)) & ".DMF"

            ElseIf Mkr = "T>" Then 'text=user font
                ReDim Preserve kv2fnts(0 To kv2fntCount)
                kv2fnts(kv2fntCount) = Trim(Mid(kv2row, 3))
                kv2fntCount = kv2fntCount + 1

            ElseIf Mkr = "P>" Then
                If includePfonts = True Then
                    ReDim Preserve kv2fnts(0 To kv2fntCount)
                    kv2fnts(kv2fntCount) = Trim(Mid(kv2row, 3))
                    kv2fntCount = kv2fntCount + 1
                End If

            ElseIf Mkr = "G>" Then
                ReDim Preserve kv2gfx(0 To kv2gfxCount)
                kv2gfx(kv2gfxCount) = Trim(Mid(kv2row, 3))
                kv2gfxCount = kv2gfxCount + 1

            ElseIf Mkr = "V<" Then
                ReDim Preserve kv2varNames(0 To kv2varCount)
                ReDim Preserve kv2varVals(0 To kv2varCount)
                usr2aStartPos = InStr(1, kv2row, ">")
                kv2varNames(kv2varCount) = Trim(Mid(kv2row, 2, usr2aStartPos - 1))
                kv2varVals(kv2varCount) = Mid(kv2row, usr2aStartPos + 1)
                kv2varCount = kv2varCount + 1

            ElseIf Mkr = "&&" Then
                Exit Do
            ElseIf UCase(Left(kv2row, 4)) = "SPL:" Then
                Continue Do
            End If
        Loop

        ' Only a handle opened here (openFileNumber = -1) is closed. A caller-supplied handle
        ' stays open, positioned after the lines read.
        If openFileNumber = -1 Then
            FileNum_Close(kv2fnum)
        End If

        Return True

TrapError:
        If openFileNumber = -1 Then
            FileNum_Close(kv2fnum)
        End If
        Return False


    End Function

    '// Obtain the offsets of each document within the orig KV2 file
    Public Function DMF_KV2_GetDocOffsets_OLD(ByVal kv2fileName As String, _
                                          ByRef docOffsets() As Long, _
                                          ByRef docOffsetCount As Integer) As Boolean

        'KV2 file records in this routine for a single Doc:
        ' FirstByte(rows):
        '  <D>ata = shows dir, contained in UL
        '  <F>ile = contained in UL
        '  <T>ext = contained in UL
        ' <G>graphics = display X positions in ML, and graphic name in UL
        '  <V>ariable = not displayed
        '  <&>End of Doc = stops displaying current UL
        ' SPL! = UL: SPL: /no-cl /no-cr
        '    any other = not displayed

        Dim tmpFS As IO.FileStream
        Dim tmpTr As IO.TextReader


        ' Reads the whole KV2 file and records where each document starts, as a running byte count
        ' plus 1, which DMF_KV2_GetDocInfo_OLD turns back into a 0-based position. docOffsetCount
        ' is not reset, so results are appended after whatever count the caller holds.
        tmpFS = New IO.FileStream(kv2fileName, IO.FileMode.Open, IO.FileAccess.Read)


        tmpFS.Position = 0
        tmpTr = New IO.StreamReader(tmpFS)


        Dim fSize As Long = 0


        Dim kv2row As String = ""

        Dim Mkr As String

        Do
            Try
                kv2row = tmpTr.ReadLine()
                If IsNothing(kv2row) Then Exit Do
            Catch ex As Exception
                Exit Do
            End Try
            Mkr = UCase(Left(kv2row, 2))
            If Mkr = "D>" Then
                ReDim Preserve docOffsets(0 To docOffsetCount)
                ' A "D>" line starts a document at its own offset. Its length plus 2 for CR LF is
                ' added here, and the next line is read and consumed, so an "F>" right after a
                ' "D>" does not add a second offset for the same document.
                docOffsets(docOffsetCount) = fSize + 1
                docOffsetCount = docOffsetCount + 1
                fSize = fSize + Len(kv2row) + 2
                kv2row = tmpTr.ReadLine()

            ElseIf Mkr = "F>" Then 'Found the DMF File
                ReDim Preserve docOffsets(0 To docOffsetCount)
                ' An "F>" not directly preceded by a "D>" starts a document by itself.
                docOffsets(docOffsetCount) = fSize + 1
                docOffsetCount = docOffsetCount + 1

            ElseIf Mkr = "T>" Then 'text=user font

            ElseIf Mkr = "P>" Then

            ElseIf Mkr = "G>" Then

            ElseIf Mkr = "V<" Then

            ElseIf Mkr = "&&" Then

            ElseIf UCase(Left(kv2row, 4)) = "SPL:" Then

            End If

            ' The running offset holds only if each line ends in CR LF and each character is one
            ' byte. For the lines "D>Sub" and "F>Letter" the document offset is 1, and the next
            ' document starts at 5 + 2 + 8 + 2 + 1 = 18.
            fSize = fSize + Len(kv2row) + 2
        Loop


        tmpTr.Close() : tmpTr.Dispose()
        tmpFS.Close() : tmpFS.Dispose()


    End Function

    '// Obtain the offsets of each document within the KV2 file.  Offsets are returned
    '//   as Byte starting locations relative to offset 0.
    Public Function DMF_KV2_GetDocOffsets2(ByVal kv2fileName As String, _
                                          ByRef docOffsets() As Long, _
                                          ByRef docOffsetCount As Integer, _
                            Optional ByVal openFileNumber As Integer = -1) As Boolean

        'KV2 file records in this routine for a single Doc:
        ' FirstByte(rows):
        '  <D>ata = shows dir, contained in UL
        '  <F>ile = contained in UL
        '  <T>ext = contained in UL
        ' <G>graphics = display X positions in ML, and graphic name in UL
        '  <V>ariable = not displayed
        '  <&>End of Doc = stops displaying current UL
        ' SPL! = UL: SPL: /no-cl /no-cr
        '    any other = not displayed


        Dim kv2fnum As Long


        ' Runs the same scan as DMF_KV2_GetDocOffsets_OLD through numbered handles. Each stored
        ' value is 1-based, the form DMF_KV2_GetDocInfo2 expects. It returns False only if opening
        ' the file fails, leaving the arrays as they were.
        If openFileNumber < 1 Then
            On Error GoTo TrapError
            FileNum_OpenBINARY_ReadOnly(kv2fileName, kv2fnum, 100000)
            On Error GoTo 0
        Else
            kv2fnum = openFileNumber
        End If


        Dim kv2RecordOffset As Long = 0
        Dim kv2row As String = ""

        Dim Mkr As String

        Do While FileNum_IsEOF(kv2fnum) = False
            kv2row = ""
            FileNum_Input_GetLineString(kv2fnum, -1, kv2row, -1)

            Mkr = UCase(Left(kv2row, 2))
            If Mkr = "D>" Then
                ReDim Preserve docOffsets(0 To docOffsetCount)
                docOffsets(docOffsetCount) = kv2RecordOffset + 1
                docOffsetCount = docOffsetCount + 1
                kv2RecordOffset = kv2RecordOffset + Len(kv2row) + 2
                kv2row = ""
                ' As in the stream version, the line after a "D>" is read here and skipped from
                ' classification, and its length is counted at the bottom of the loop.
                FileNum_Input_GetLineString(kv2fnum, -1, kv2row, -1)

            ElseIf Mkr = "F>" Then 'Found the DMF File
                ReDim Preserve docOffsets(0 To docOffsetCount)
                docOffsets(docOffsetCount) = kv2RecordOffset + 1
                docOffsetCount = docOffsetCount + 1

            ElseIf Mkr = "T>" Then 'text=user font
            ElseIf Mkr = "P>" Then
            ElseIf Mkr = "G>" Then
            ElseIf Mkr = "V<" Then
            ElseIf Mkr = "&&" Then
            ElseIf UCase(Left(kv2row, 4)) = "SPL:" Then

            End If

            ' Advances by the line's character count plus the two line-end bytes.
            kv2RecordOffset = kv2RecordOffset + Len(kv2row) + 2
        Loop

        If openFileNumber = -1 Then
            FileNum_Close(kv2fnum)
        End If

        Return True

TrapError:
        If openFileNumber = -1 Then
            FileNum_Close(kv2fnum)
        End If
        Return False

    End Function

    Public Sub DMF_ReadTextStartCodes(ByVal inpStr As String, _
                                    ByRef retJustifyType As String, _
                                    ByRef retJustifyWidth As Double, _
                                    ByRef retWrapLineSpacing As Double, _
                                    ByRef retFontNum As Integer, _
                                    ByRef retTrimmedText As String, _
                                    ByRef retFirstLineIndent As Double)

        'NOTE:  This routine reads the TEXT starting codes.  Any OTHER field
        '       other than TEXT will have the starting codes removed with
        '       sub: DMF_RemoveTextStartCodes.

        'S
        'start code !S=  sets the line spacing to the spec'd value for this paragraph.
        'J
        'start code !J=  sets the justification type & width value for this paragraph.
        'I
        'start code !I=  sets the first line indent for following paragraph
        '   !I=0.0000!, Example: !I=0.2000!This paragraph is indented.
        'U
        '"!U" followed immediately by a <field> for raw underline codes

        retFirstLineIndent = 0

        Dim ptrA As Integer = 1
        Dim ptrB As Integer = 0
        Dim tmpCmd As String = ""

        'S = set wrap line spacing !S=3.0000!
        If UCase(Left(inpStr, 3)) = "!S=" Then
            ' The code ends at the first "!" after position 1. For "!S=3.0000!Hello", ptrB is 10,
            ' tmpCmd is "!S=3.0000", spacing is Val("3.0000") = 3, and the text continues with
            ' "Hello".
            ptrB = InStr(2, inpStr, "!")
            tmpCmd = Mid(inpStr, ptrA, ptrB - ptrA)
            retWrapLineSpacing = Val(Mid(tmpCmd, 4))
            inpStr = Mid(inpStr, ptrB + 1)
        End If

        'J = justify type and width
        If UCase(Left(inpStr, 3)) = "!J=" Then
            ptrB = InStr(2, inpStr, "!")
            tmpCmd = Mid(inpStr, ptrA, ptrB - ptrA)
            ' The fourth character is the justify type and the rest is the width, so "!J=C5.5000!"
            ' gives type "C" and width 5.5.
            retJustifyType = UCase(Mid(tmpCmd, 4, 1))
            retJustifyWidth = Val(Mid(tmpCmd, 5))
            inpStr = Mid(inpStr, ptrB + 1)
        End If

        'I = indent !I=0.0000!
        If UCase(Left(inpStr, 3)) = "!I=" Then
            ptrB = InStr(2, inpStr, "!")
            tmpCmd = Mid(inpStr, ptrA, ptrB - ptrA)
            ' The indent is read the same way, so "!I=0.2000!" gives 0.2.
            retFirstLineIndent = Val(Mid(tmpCmd, 4))
            inpStr = Mid(inpStr, ptrB + 1)
        End If

        'U = raw underline codes are left in the text
        If UCase(Left(inpStr, 3)) = "!U=" Then
        End If

        'Font number code, Example: !3! or !B!
        If Left(inpStr, 1) = "!" And Mid(inpStr, 3, 1) = "!" Then
            ' A font code is exactly one character between two "!" at the start of the text.
            ptrB = InStr(2, inpStr, "!")
            If ptrB = ptrA + 2 Then
                tmpCmd = Mid(inpStr, ptrA, ptrB - ptrA)
                ' Characters from "A" upward count from 10, so "A" gives 65 - 65 + 10 = 10 and "B"
                ' gives 11. A digit such as "3" is read with Val as 3.
                If Asc(Mid(tmpCmd, 2, 1)) >= 65 Then
                    retFontNum = Asc(Mid(tmpCmd, 2, 1)) - 65 + 10
                Else
                    retFontNum = CInt(Val(Mid(tmpCmd, 2)))
                End If
            End If
        End If

        ' Any font code is left in retTrimmedText here, whereas DMF_RemoveTextStartCodes strips
        ' it.
        retTrimmedText = inpStr
    End Sub

    Public Sub DMF_RemoveTextStartCodes(ByVal inpStr As String, _
                                        ByRef retTrimmedText As String)

        'Remove any system generated start codes.

        Dim ptrA As Integer = 1
        ' Removes the same prefixes as DMF_ReadTextStartCodes, in the same order, and discards
        ' their values. It also removes an "!U=...!" code and a one-character font code, so
        ' "!S=3.0000!!2!Hello" becomes "Hello".
        Dim ptrB As Integer = 0
        Dim tmpCmd As String = ""

        'S = set wrap line spacing !S=3.0000!
        If UCase(Left(inpStr, 3)) = "!S=" Then
            ptrB = InStr(2, inpStr, "!")
            tmpCmd = Mid(inpStr, ptrA, ptrB - ptrA)
            inpStr = Mid(inpStr, ptrB + 1)
        End If

        'J = justify
        If UCase(Left(inpStr, 3)) = "!J=" Then
            ptrB = InStr(2, inpStr, "!")
            tmpCmd = Mid(inpStr, ptrA, ptrB - ptrA)
            inpStr = Mid(inpStr, ptrB + 1)
        End If

        'I = indent !I=0.0000!, Example: !I=0.2000!This paragraph is indented.
        If UCase(Left(inpStr, 3)) = "!I=" Then
            ptrB = InStr(2, inpStr, "!")
            tmpCmd = Mid(inpStr, ptrA, ptrB - ptrA)
            inpStr = Mid(inpStr, ptrB + 1)
        End If

        '"!U" followed immediately by a <field> for raw underline codes
        If UCase(Left(inpStr, 3)) = "!U=" Then
            ptrB = InStr(2, inpStr, "!")
            inpStr = Mid(inpStr, ptrB + 1)
        End If

        If Left(inpStr, 1) = "!" And Mid(inpStr, 3, 1) = "!" Then
            ptrB = InStr(2, inpStr, "!")
            If ptrB = ptrA + 2 Then
                tmpCmd = Mid(inpStr, ptrA, ptrB - ptrA)
                inpStr = Mid(inpStr, ptrB + 1)
            End If
        End If


        retTrimmedText = inpStr
    End Sub

    ' Reads a DMF command from a DMF file.
    Public Function DMFfile_ReadCommand(ByVal dmfFileName As String, _
                                        ByVal cmdOffset As Long, _
                                        ByRef retCmdLength As Integer, _
                                        ByRef retCmdType As Integer, _
                                        ByRef retCmdParmData() As Byte, _
                                        ByRef retCmdParmLen As Integer, _
                                        ByVal openFileNumber As Long) As Boolean

        '// GET RETCMDLEN, RETCMDTYPE, AND RETCMDPARMDATA() 
        '// (0-BASED ARRAY) PARM INFO AFTER LENGTH AND CMDNUM

        'NOTE:
        '1st 4 chars is the parameter Length, and
        'next 2 chars is the CommandType

        Dim dmfFnum As Long
        ' Reads one record at the 1-based cmdOffset: six ASCII bytes (four for the parameter
        ' length, two for the command type), then that many parameter bytes. A record "000115" +
        ' "1" gives retCmdParmLen 1, retCmdType 15 and retCmdLength 7, which is the step callers
        ' add to reach the next record.
        If openFileNumber < 1 Then
            On Error GoTo TrapError
            FileNum_OpenBINARY_ReadOnly(dmfFileName, dmfFnum, 100000)
            On Error GoTo 0
        Else
            dmfFnum = openFileNumber
        End If

        Dim retLenType(0 To 5) As Byte      ' Get 6 bytes to define Length and CmdType
        FileNum_Binary_GetBytes(dmfFnum, cmdOffset, 6, retLenType)

        ' Val reads the digits, so a non-numeric prefix gives 0 rather than an error. A length of
        ' 0 makes an empty parameter array and a record length of 6.
        retCmdLength = Val(ArrayB_GetString(retLenType, 0, 4))
        retCmdType = Val(ArrayB_GetString(retLenType, 4, 2))
        ' A negative length such as "-001" is treated as a failure: the error path sets
        ' retCmdLength and retCmdType to -1 and returns a one-element array.
        If retCmdLength < 0 Then GoTo TrapError

        ' The caller's array is replaced on each call, sized to exactly the parameter length, so
        ' no bytes from a previous command remain.
        ReDim retCmdParmData(0 To retCmdLength - 1)
        '                                                 Get remainder of bytes
        FileNum_Binary_GetBytes(dmfFnum, cmdOffset + 6, retCmdLength, retCmdParmData)

        ' retCmdParmLen is the parameter length alone, for the DMF_ReadCmd_* decoders;
        ' retCmdLength becomes the whole record length.
        retCmdParmLen = retCmdLength
        retCmdLength = retCmdLength + 6

        ' Only a handle opened here (-1) is closed; other values belong to the caller.
        If openFileNumber = -1 Then
            FileNum_Close(dmfFnum)
        End If

        Return True

TrapError:

        If openFileNumber = -1 Then
            FileNum_Close(dmfFnum)
        End If
        ReDim retCmdParmData(0 To 0)
        retCmdLength = -1
        retCmdType = -1
        Return False

    End Function

    '// 00 = DMF_CMD_PageMargins
    Public Sub DMF_ReadCmd_PageMargins(ByRef cmdParmData() As Byte, _
                                       ByVal cmdParmLength As Integer, _
                                       ByRef mgnTop As Double, _
                                       ByRef mgnLeft As Double, _
                                       ByRef mgnRight As Double, _
                                       ByRef mgnBottom As Double)
        ' Four 5-digit fields in thousandths, read as top, left, right and bottom. "01000" gives
        ' 1.0.
        Dim tmpVal As Integer
        tmpVal = CLng(Val(ArrayB_GetString(cmdParmData, 0, 5)))
        mgnTop = tmpVal / 1000
        tmpVal = CLng(Val(ArrayB_GetString(cmdParmData, 5, 5)))
        mgnLeft = tmpVal / 1000
        tmpVal = CLng(Val(ArrayB_GetString(cmdParmData, 10, 5)))
        mgnRight = tmpVal / 1000
        tmpVal = CLng(Val(ArrayB_GetString(cmdParmData, 15, 5)))
        mgnBottom = tmpVal / 1000
    End Sub

    Private Sub DMF_4BytesFromINT(ByRef longVar As Integer, _
                                 ByRef ByteHigh As Byte, ByRef ByteMidH As Byte, _
                                 ByRef ByteMidL As Byte, ByRef ByteLow As Byte)

        ' Splits an Integer into four bytes with BitConverter, which uses host byte order. On a
        ' little-endian host ByteLow gets the least significant byte, the inverse of
        ' DMF_4BytesToINT32 with reverseBytes True.
        Dim tmpB() As Byte : ReDim tmpB(0 To 3)
        tmpB = BitConverter.GetBytes(longVar)
        ByteLow = tmpB(0)
        ByteMidL = tmpB(1)
        ByteMidH = tmpB(2)
        ByteHigh = tmpB(3)

    End Sub

    Public Function DMFfile_RewriteColorCommands(ByVal inpDMFfileName As String, _
                                             ByVal inpRTFfileName As String, _
                                             ByVal outDMFfileName As String, _
                                             ByRef retNumCmdsChanged As Integer, _
                                             ByRef retChangeReport As String) As Boolean

        'The Mod data file and associated RTF using basic colors like Red, Blue, Green
        'etc do not work well with the downloaded Doc Types.
        'Here is a sample of the var DTC for consecutive pages in the Mod data with colors
        'using \cf codes.
        ' -- Pg 1 --- \cf2 TKT
        ' -- Pg 2 --- \cf2 TKT
        ' -- Pg 3 --- \cf7 JFY 0000000018-41 \cf14 JFYDO
        ' -- Pg 4 --- \cf7 JFY 0000000018-41 \cf14 JFYDO
        ' -- Pg 5 --- \cf7 JFY 0000000018-41 \cf14 JFYDO 
        ' -- Pg 6 --- \cf7 JFY 0000000018-41 \cf14 JFYDO 
        ' -- Pg 7 --- \cf15 OPPSTK
        'The color commands are changed to friendly colors
        'like:  Color R=255 G=0 B=0 or Color R=0 G=0 B=128

        Dim tmpRTFstr As String = ""

        ' Copies a DMF file to outDMFfileName command by command. Each colour-on command that
        ' carries no colour is replaced with one carrying an explicit RGB string. The header is
        ' then rebuilt, because replaced commands are longer. The RTF text is tracked alongside
        ' the commands, and retChangeReport gets one line per replacement.
        retNumCmdsChanged = 0
        retChangeReport = ""

        '// Open the INPUT Files Read/only
        Dim inpDMFfnum, inpRTFfnum As Long, ok As Boolean
        On Error GoTo TrapError
        ' All three files stay open for the whole run. Any error jumps to TrapError, which closes
        ' whichever handles were assigned and returns False, leaving whatever output was already
        ' written.
        ok = FileNum_OpenBINARY_ReadOnly(inpDMFfileName, inpDMFfnum, 100000)
        Dim inpDMFsize As Long = FileNum_GetFileSize(inpDMFfnum)

        ok = FileNum_OpenBINARY_ReadOnly(inpRTFfileName, inpRTFfnum, 100000)
        Dim inpRTFsize As Long = FileNum_GetFileSize(inpRTFfnum)

        '// Get the RTF content
        FileNum_Binary_GetString(inpRTFfnum, 1, inpRTFsize, tmpRTFstr)

        '// The RTF position to look for colors from
        Dim rtfColorCurrentPos As Integer = 1
        Dim rtfColorNextPos As Integer

        '// Build the table of all colors listed in the RTF
        Dim rtfColorTbl() As System.Drawing.Color : ReDim rtfColorTbl(0 To 0)
        Dim rtfColorTblCount As Integer = 0
        ' The colour table is built once from the whole RTF string and indexed by \cf number in
        ' DMFfile_RewriteColorCommands_GetColorFromRTF.
        Call RTFstr_GetColorTbl(tmpRTFstr, rtfColorTbl, rtfColorTblCount)

        '// Open the output file Create/only
        Dim outDMFfnum As Long
        Dim outDMFfPtr As Long = 1
        ok = FileNum_OpenOUTPUT(outDMFfileName, outDMFfnum)

        '// Read the DMF Header and determine it's length (First Page Offset)
        Dim retHdrLength As Integer
        Dim tmpBytes() As Byte : ReDim tmpBytes(0 To 0)
        Dim retPageOffsets() As Long : ReDim retPageOffsets(0 To 0)
        Dim retPageLengths() As Integer : ReDim retPageLengths(0 To 0)
        Dim retPageTextLength As Integer = 0

        ' This call provides the page count, the input page offsets that mark page boundaries, and
        ' the header length.
        Call DMFfile_ReadHeaderInfo(inpDMFfileName, _
                                    retHdrLength, _
                                    retPageOffsets, _
                                    retPageLengths, _
                                    retPageTextLength, _
                                    inpDMFfnum)

        'Save the orig DMF Header to the new/output DMF file
        FileNum_Binary_GetBytes(inpDMFfnum, 1, retHdrLength, tmpBytes)
        ' The original header is copied unchanged first, so command bytes in the output start at
        ' the same position as in the input. The rebuilt header later overwrites its start.
        FileNum_Binary_PutBytes(outDMFfnum, outDMFfPtr, tmpBytes)
        outDMFfPtr = outDMFfPtr + retHdrLength

        '// Read each page, check for need to change color
        '     Loop until Current Ptr = Next Page Ptr

        Dim tmpPtrNext As Long
        Dim cmdLength, cmdType As Integer
        Dim syB() As Byte : ReDim syB(0 To 0)
        ' retHdrLength equals the 0-based offset of page 1, so the first command is at
        ' retHdrLength + 1.
        Dim startCmdPos As Long = retHdrLength + 1
        Dim retUnused1 As Integer
        ' New offsets and lengths are collected per page. ReDim zero-fills the length array, which
        ' the loop then sums into.
        Dim tmpPageOffsets() As Long : ReDim tmpPageOffsets(0 To retPageTextLength - 1)
        Dim tmpPageLengths() As Integer : ReDim tmpPageLengths(0 To retPageTextLength - 1)
        Dim tmpCmdData() As Byte : ReDim tmpCmdData(0)

        Dim cmdJustified As Boolean = False
        Dim cmdAttribute As String = ""
        Dim cmdText As String = ""
        Dim cmdTrfText As String = ""
        Dim colorInfo As String = ""

        Dim currClr As String = "0 0 0"

        Dim cmdPosX As Double = 0
        Dim cmdPosY As Double = 0
        Dim longestCmdLen As Integer = 0

        ' Pages are processed in order, and startCmdPos carries over from one page to the next, so
        ' commands are read contiguously.
        For pgC As Integer = 0 To retPageTextLength - 1

            'Determine NEXT PAGE VALUE
            If pgC < retPageTextLength - 1 Then
                ' A page ends where the next page's stored offset begins, and the last page runs
                ' to the file size.
                tmpPtrNext = retPageOffsets(pgC + 1)
            Else
                tmpPtrNext = inpDMFsize 'EOF
            End If

            ' The page's new offset is the output position before its first command, which moves
            ' later once earlier colour commands have grown.
            tmpPageOffsets(pgC) = outDMFfPtr

            Do While startCmdPos < tmpPtrNext
                Call DMFfile_ReadCommand(inpDMFfileName, startCmdPos, _
                                         cmdLength, cmdType, syB, retUnused1, _
                                         inpDMFfnum)

                ' The whole record, prefix included, is read again into tmpCmdData. Unless it is
                ' replaced below, these exact bytes are copied to the output.
                ReDim tmpCmdData(0 To cmdLength - 1)
                FileNum_Binary_GetBytes(inpDMFfnum, startCmdPos, cmdLength, tmpCmdData)

                cmdText = ""

                Select Case cmdType
                    Case DMF_CMD_SetColor
                        'Retrieve the command
                        Call DMF_ReadCmd_SetColor(syB, retUnused1, cmdJustified, cmdAttribute)
                        'Only a color ON command without color info is changed
                        If cmdJustified = True And cmdAttribute = "" Then
                            'Get the next color
                            colorInfo = DMFfile_RewriteColorCommands_GetColorFromRTF(rtfColorCurrentPos, _
                                                                            tmpRTFstr, rtfColorTbl, rtfColorTblCount)
                            ' The colour written depends on the Y of the last SetXY seen. After a
                            ' SetXY with Y = 8.0 the command gets "255 0 0". With Y at 7.5 or
                            ' below, or before any SetXY, it gets "0 0 128".
                            If cmdPosY > 7.5 Then
                                currClr = "255 0 0"
                                colorInfo = currClr
                            Else
                                currClr = "0 0 128"
                                colorInfo = currClr
                            End If

                            ' A record "000115" + "1" is 7 bytes, and its replacement "000815" +
                            ' "2" + "0 0 128" is 14. Each change therefore adds 7 bytes to its
                            ' page and moves every later page offset.
                            If colorInfo <> "" Then
                                'If the color has changed, write a new cmd for the new color else write orig cmd
                                If colorInfo = "0 0 0" Then
                                    Call DMF_BuildCmdBytes_SetColor(cmdJustified, currClr, tmpCmdData)
                                Else
                                    Call DMF_BuildCmdBytes_SetColor(cmdJustified, colorInfo, tmpCmdData)
                                    currClr = colorInfo
                                End If
                                'Report the change
                                retChangeReport = retChangeReport & "SetColor " & colorInfo & vbCrLf
                                ' retNumCmdsChanged counts replacements, one per report line.
                                retNumCmdsChanged = retNumCmdsChanged + 1
                            Else
                                colorInfo = colorInfo
                            End If
                        End If

                    ' Start codes are stripped so that the search in the RTF uses only the
                    ' remaining text.
                    Case DMF_CMD_SetText, DMF_CMD_RepSetText
                        Call DMF_ReadCmd_SetText(syB, retUnused1, cmdText)
                        Call DMF_RemoveTextStartCodes(cmdText, cmdTrfText)
                        cmdText = cmdTrfText

                    Case DMF_CMD_Justify, DMF_CMD_RepJustify
                        Call DMF_ReadCmd_Justify(syB, retUnused1, cmdText)
                        Call DMF_RemoveTextStartCodes(cmdText, cmdTrfText)
                        cmdText = cmdTrfText
                    Case DMF_CMD_WordWrap
                        Dim tmpX1 As Integer = 0, tmpX2 As Double = 0
                        Call DMF_ReadCmd_WordWrap(syB, retUnused1, _
                                                  tmpX1, tmpX2, cmdText)
                        Call DMF_RemoveTextStartCodes(cmdText, cmdTrfText)
                        cmdText = cmdTrfText
                    Case DMF_CMD_SetXY
                        ' Only Y is used later, and it persists across pages until the next SetXY.
                        Call DMF_ReadCmd_SetXY(syB, retUnused1, cmdPosX, cmdPosY, 0)
                End Select

                'Determine the Current RTF Position to Look for Color near
                If cmdText <> "" Then
                    ' The RTF pointer moves only to the start of the next case-insensitive match
                    ' of the command's text. Text that is not found leaves it in place, so later
                    ' colour lookups start from the last matched text.
                    rtfColorNextPos = InStr(rtfColorCurrentPos, tmpRTFstr, cmdText, CompareMethod.Text)
                    If rtfColorNextPos < 1 Then
                        rtfColorCurrentPos = rtfColorCurrentPos 'Not Found, leave the same
                    Else
                        rtfColorCurrentPos = rtfColorNextPos    'Found, set the Ptr to the Next Position
                    End If
                End If

                'Write the command after it is decided if it needs its color changed
                FileNum_Binary_PutBytes(outDMFfnum, outDMFfPtr, tmpCmdData)
                ' outDMFfPtr is the 1-based output position. It advances by the bytes actually
                ' written, which differ from cmdLength after a replacement.
                outDMFfPtr = outDMFfPtr + tmpCmdData.Length

                ' The input pointer advances by the original record length, so input and output
                ' positions move independently.
                startCmdPos = startCmdPos + cmdLength

                'Build the page offset and length arrays
                tmpPageLengths(pgC) = tmpPageLengths(pgC) + tmpCmdData.Length
                ' The longest record written, prefix included, becomes the header's longest field
                ' length.
                If tmpCmdData.Length > longestCmdLen Then
                    longestCmdLen = tmpCmdData.Length
                End If

            Loop
        Next pgC

        '// Write the Header info
        Dim tmpHdr() As Byte : ReDim tmpHdr(0)

        '//BUILD HEADER INFO for the Rewritten DMF file
        Call DMF_BuildHeaderBytes(tmpPageOffsets, tmpPageLengths, _
                                  retPageTextLength, longestCmdLen, tmpHdr)
        ' The rebuilt header is 12 bytes plus 8 per page and is written at position 1. If the
        ' original header was longer, its remaining bytes stay as copied.
        FileNum_Binary_PutBytes(outDMFfnum, 1, tmpHdr)

        '// Close the files
        FileNum_Close(inpDMFfnum)
        FileNum_Close(inpRTFfnum)
        FileNum_Close(outDMFfnum)

        Return True

TrapError:
        ' Handles start at 0, so only those actually opened are closed.
        If inpDMFfnum > 0 Then FileNum_Close(inpDMFfnum)
        If inpRTFfnum > 0 Then FileNum_Close(inpRTFfnum)
        If outDMFfnum > 0 Then FileNum_Close(outDMFfnum)
        Return False

    End Function

    Public Function DMFfile_RewriteColorCommands_GetColorFromRTF( _
                                                ByVal rtfOffset As Integer, _
                                                ByRef rtfFileString As String, _
                                                ByRef rtfColorTbl() As System.Drawing.Color, _
                                                ByVal rtfColorTblCount As Integer) As String

        'NOTES:
        'Using an RTF file as input, this routine looks for the color
        'at or after rtfOffset.
        'First the "\dpfillfgcr", "\dpfillfgcg" and "\dpfillfgcb" values are read as R, G and B.
        'If a "\cf" tag follows rtfOffset, the color from the RTF color table is used instead.

        Dim ptr, colorR, colorG, colorB, colorIdx As Integer

        ' Searches from rtfOffset for the three \dpfillfgc tags and reads up to three characters
        ' after each 11-character tag with Val, so "\dpfillfgcr255" gives 255. A later \cf tag, if
        ' present, overrides this with the colour table entry. The result is an "R G B" string
        ' with single spaces.
        ptr = InStr(rtfOffset, rtfFileString, "\dpfillfgcr", CompareMethod.Text)
        colorR = Val(Mid(rtfFileString, ptr + 11, 3))
        ptr = InStr(rtfOffset, rtfFileString, "\dpfillfgcg", CompareMethod.Text)
        colorG = Val(Mid(rtfFileString, ptr + 11, 3))
        ptr = InStr(rtfOffset, rtfFileString, "\dpfillfgcb", CompareMethod.Text)
        colorB = Val(Mid(rtfFileString, ptr + 11, 3))

        Dim colorInfo As String = colorR & " " & colorG & " " & colorB


        ptr = InStr(rtfOffset, rtfFileString, "\cf", CompareMethod.Text)
        If ptr <> 0 Then
            ' Up to two characters after "\cf" are read with Val, so "\cf2 " gives 2 and "\cf14"
            ' gives 14. The table entry at that index is then used; index 0 is the empty first
            ' entry that RTFstr_GetColorTbl stores as black.
            colorIdx = Val(Mid(rtfFileString, ptr + 3, 2))

            colorInfo = rtfColorTbl(colorIdx).R & " " & rtfColorTbl(colorIdx).G & " " & rtfColorTbl(colorIdx).B
            colorInfo = colorInfo
        Else
            colorInfo = colorInfo
        End If

        Return colorInfo

    End Function

    '// Get the SetColor command bytes based on the ClrOnOff value.
    Public Sub DMF_BuildCmdBytes_SetColor(ByVal clrOnOff As Boolean, _
                                          ByVal clrInfo As String, _
                                          ByRef retBytes() As Byte)


        ' Turns the command string into bytes, one per character through Asc.
        Dim cmdStr As String = DMF_BuildCmdStr_SetColor(clrOnOff, clrInfo)

        Dim iLen As Integer = Len(cmdStr)
        ReDim retBytes(0 To iLen - 1)
        Dim ic As Integer
        For ic = 0 To iLen - 1
            retBytes(ic) = CByte(Asc(Mid(cmdStr, ic + 1, 1)))
        Next

    End Sub

    '// Get the SetColor command string based on the ClrOnOff value.
    Public Function DMF_BuildCmdStr_SetColor(ByVal clrOnOff As Boolean, _
                                             ByVal clrInfo As String) As String


        ' Builds a complete SetColor record: a four-digit parameter length, the two-digit type 15,
        ' then "0" for off, "1" for on without colour, or "2" followed by the colour. For on with
        ' "255 0 0" the length is 1 + 7 = 8, giving "000815" + "2" + "255 0 0". Off forces the
        ' colour to empty, so its length is 1.
        If clrOnOff = False Then clrInfo = ""
        Dim cmdType As Integer = DMF_CMD_SetColor
        Dim cmdLen As Integer = 1 + Len(clrInfo)
        Dim dmfCmd As String = Format(cmdLen, "0000") & Format(cmdType, "00")
        If clrOnOff = False Then
            dmfCmd = dmfCmd & "0"
        Else 'ClrOn
            If clrInfo = "" Then
                dmfCmd = dmfCmd & "1"
            Else
                dmfCmd = dmfCmd & "2" & clrInfo
            End If
        End If

        Return dmfCmd

    End Function

    Public Sub DMF_BuildHeaderBytes(ByRef pgOffsets() As Long, _
                                     ByRef pgLengths() As Integer, _
                                     ByVal pgCount As Integer, _
                                     ByVal longestFieldLen As Integer, _
                                     ByRef retBytes() As Byte)

        ' Builds a header that DMFfile_ReadHeaderInfo and DMF_ReadCmd_HEADER read back, with
        ' integers stored low byte first and page offsets converted from 1-based to 0-based. i
        ' holds the longest page length, found by a scan that starts from 0.
        Dim ptr, i, totalBytes, startOfOffsets As Integer


        'HEADER BYTES THAT WILL BE RETURNED:
        ' 0-3      Page Count
        ' 4-7      Longest Page Length
        ' 8-11     Longest Field Length
        ' 12...    Page Offset/Length pairs (4 + 4 bytes per page)

        For ptr = 0 To pgCount - 1
            If pgLengths(ptr) > i Then i = pgLengths(ptr)
        Next ptr

        ' Two pages need 12 + 2 * 8 = 28 bytes.
        totalBytes = (pgCount * (4 + 4)) + (12)
        ReDim retBytes(0 To totalBytes - 1)

        ' The byte arguments run from index 3 down to index 0, so a page count of 2 is stored as
        ' the bytes 2, 0, 0, 0.
        Call DMF_4BytesFromINT(pgCount, retBytes(3), retBytes(2), retBytes(1), retBytes(0))
        Call DMF_4BytesFromINT(i, retBytes(7), retBytes(6), retBytes(5), retBytes(4))
        Call DMF_4BytesFromINT(longestFieldLen, retBytes(11), retBytes(10), retBytes(9), retBytes(8))

        startOfOffsets = 12
        For ptr = 0 To pgCount - 1
            startOfOffsets = 12 + (ptr * 8)
            ' Offsets arrive as 1-based positions, and subtracting 1 stores the 0-based value that
            ' the readers add 1 back to.
            Dim tmpLong As Integer = pgOffsets(ptr) - 1
            Call DMF_4BytesFromINT(tmpLong, retBytes(startOfOffsets + 3), retBytes(startOfOffsets + 2), _
                                   retBytes(startOfOffsets + 1), retBytes(startOfOffsets + 0))
            ' Page lengths are written as given.
            tmpLong = pgLengths(ptr)
            Call DMF_4BytesFromINT(tmpLong, retBytes(startOfOffsets + 7), retBytes(startOfOffsets + 6), _
                                  retBytes(startOfOffsets + 5), retBytes(startOfOffsets + 4))
        Next ptr


    End Sub

    Public Sub DMF_ReadCmd_HEADER(ByRef cmdParmData() As Byte, _
                                       ByVal cmdParmLength As Integer, _
                                       ByRef retNumPages As Integer, _
                                       ByRef retPageOffsets() As Long, _
                                       ByRef retPageLengths() As Integer)

        ' Decodes a header held in memory rather than in the file. Unlike DMFfile_ReadHeaderInfo,
        ' it throws InvalidDataException on a bad page count instead of returning a flag.
        Dim tmpVal As Integer
        tmpVal = DMF_4BytesToINT32(cmdParmData(0), cmdParmData(1), cmdParmData(2), cmdParmData(3), 0, True)
        retNumPages = tmpVal
        tmpVal = DMF_4BytesToINT32(cmdParmData(4), cmdParmData(5), cmdParmData(6), cmdParmData(7), 0, True)
        Dim longestPageLen As Integer = tmpVal
        tmpVal = DMF_4BytesToINT32(cmdParmData(8), cmdParmData(9), cmdParmData(10), cmdParmData(11), 0, True)
        Dim longestFieldLen As Integer = tmpVal
        tmpVal = DMF_4BytesToINT32(cmdParmData(12), cmdParmData(13), cmdParmData(14), cmdParmData(15), 0, True)
        Dim hdrLength As Integer = tmpVal

        ' The limit comes from the data length: a 28-byte header allows (28 - 12) \ 8 = 2 pages,
        ' and negative counts are refused.
        If retNumPages < 0 OrElse retNumPages > (cmdParmData.Length - 12) \ 8 Then
            Throw New IO.InvalidDataException("DMF header page count does not match the header data.")
        End If

        ReDim retPageOffsets(0 To retNumPages - 1)
        Dim pg As Integer
        Dim pS As Integer = 0
        For pg = 0 To retNumPages - 1
            pS = 12 + (pg * 8)
            retPageOffsets(pg) = DMF_4BytesToINT32(cmdParmData(pS + 0), _
                                                   cmdParmData(pS + 1), _
                                                   cmdParmData(pS + 2), _
                                                   cmdParmData(pS + 3), _
                                                   0, True) + 1
        Next pg

        ReDim retPageLengths(0 To retNumPages - 1)
        For pg = 0 To retNumPages - 1
            pS = 16 + (pg * 8)
            retPageLengths(pg) = DMF_4BytesToINT32(cmdParmData(pS + 0), _
                                                   cmdParmData(pS + 1), _
                                                   cmdParmData(pS + 2), _
                                                   cmdParmData(pS + 3), _
                                                   0, True) + 1
        Next pg
    End Sub

    Public Sub DMF_ReadCmd_SetXY(ByRef cmdParmData() As Byte, _
                                 ByVal cmdParmLength As Integer, _
                                 ByRef posX As Double, _
                                 ByRef posY As Double, _
                                 ByRef objLock As Integer)

        ' Two 5-digit thousandths fields followed by one lock digit. "04250" + "08000" + "1" gives
        ' X 4.25, Y 8.0 and objLock 1.
        Dim tmpVal As Integer
        tmpVal = CLng(Val(ArrayB_GetString(cmdParmData, 0, 5)))
        posX = tmpVal / 1000
        tmpVal = CLng(Val(ArrayB_GetString(cmdParmData, 5, 5)))
        posY = tmpVal / 1000
        objLock = Val(ArrayB_GetString(cmdParmData, 10, 1))
    End Sub

    Public Sub DMF_ReadCmd_SetText(ByRef cmdParmData() As Byte, _
                                   ByVal cmdParmLength As Integer, _
                                   ByRef retText As String)

        ' The whole parameter is the text. The Justify, RepJustify, RepSetText and image readers
        ' all delegate here.
        retText = ArrayB_GetString(cmdParmData, 0, cmdParmLength)

    End Sub

    Public Sub DMF_ReadCmd_Justify(ByRef cmdParmData() As Byte, _
                          ByVal cmdParmLength As Integer, _
                          ByRef retTextTRF As String)


        Call DMF_ReadCmd_SetText(cmdParmData, cmdParmLength, retTextTRF)

    End Sub

    Public Sub DMF_ReadCmd_RepJustify(ByRef cmdParmData() As Byte, _
                            ByVal cmdParmLength As Integer, _
                            ByRef retTextTRF As String)

        Call DMF_ReadCmd_SetText(cmdParmData, cmdParmLength, retTextTRF)

    End Sub

    Public Sub DMF_ReadCmd_RepSetText(ByRef cmdParmData() As Byte, _
                            ByVal cmdParmLength As Integer, _
                            ByRef retTextTRF As String)

        Call DMF_ReadCmd_SetText(cmdParmData, cmdParmLength, retTextTRF)

    End Sub

    Public Sub DMF_ReadCmd_WordWrap(ByRef cmdParmData() As Byte, _
                           ByVal cmdParmLength As Integer, _
                           ByRef retHeight1 As Integer, _
                           ByRef retHeight2 As Double, _
                           ByRef retTextTRF As String)


        ' The layout is a 2-digit integer, a 5-digit value in thousandths, then the text to the
        ' end. "12" + "00150" + "Hello" gives 12, 0.15 and "Hello".
        retHeight1 = CLng(Val(ArrayB_GetString(cmdParmData, 0, 2)))
        Dim tmpLong As Integer = CLng(Val(ArrayB_GetString(cmdParmData, 2, 5)))
        retHeight2 = tmpLong / 1000
        retTextTRF = ArrayB_GetString(cmdParmData, 7, cmdParmLength - 7)

    End Sub

    Public Sub DMF_ReadCmd_ImageStatic(ByRef cmdParmData() As Byte, _
                         ByVal cmdParmLength As Integer, _
                         ByRef retImageName As String)

        Call DMF_ReadCmd_SetText(cmdParmData, cmdParmLength, retImageName)

    End Sub

    Public Sub DMF_ReadCmd_ImageDynamic(ByRef cmdParmData() As Byte, _
                          ByVal cmdParmLength As Integer, _
                          ByRef retImageName As String)

        Call DMF_ReadCmd_SetText(cmdParmData, cmdParmLength, retImageName)

    End Sub

    Public Sub DMF_ReadCmd_LineHRep(ByRef cmdParmData() As Byte, _
                          ByVal cmdParmLength As Integer, _
                          ByRef retLineLength As Double, _
                          ByRef retLineWidth As Double, _
                          ByRef retRepeatCount As Integer, _
                          ByRef retLineIncrement As Double)


        Dim tmpValue As Integer
        ' Four 5-digit fields: length, width and increment in thousandths, and a plain repeat
        ' count. A length of "05000" gives 5.0.
        tmpValue = Val(ArrayB_GetString(cmdParmData, 0, 5))
        retLineLength = tmpValue / 1000
        tmpValue = Val(ArrayB_GetString(cmdParmData, 5, 5))
        retLineWidth = tmpValue / 1000
        retRepeatCount = Val(ArrayB_GetString(cmdParmData, 10, 5))
        tmpValue = Val(ArrayB_GetString(cmdParmData, 15, 5))
        retLineIncrement = tmpValue / 1000


    End Sub

    Public Sub DMF_ReadCmd_LineVRep(ByRef cmdParmData() As Byte, _
                          ByVal cmdParmLength As Integer, _
                          ByRef retLineLength As Double, _
                          ByRef retLineWidth As Double, _
                          ByRef retRepeatCount As Integer, _
                          ByRef retLineIncrement As Double)


        Dim tmpValue As Integer
        ' Same 20-byte layout as DMF_ReadCmd_LineHRep, with each value passed through CInt.
        tmpValue = CInt(Val(ArrayB_GetString(cmdParmData, 0, 5)))
        retLineLength = tmpValue / 1000
        tmpValue = CInt(Val(ArrayB_GetString(cmdParmData, 5, 5)))
        retLineWidth = tmpValue / 1000
        retRepeatCount = CInt(Val(ArrayB_GetString(cmdParmData, 10, 5)))
        tmpValue = CInt(Val(ArrayB_GetString(cmdParmData, 15, 5)))
        retLineIncrement = tmpValue / 1000


    End Sub

    Public Sub DMF_ReadCmd_DrawBoxTbl(ByRef cmdParmData() As Byte, _
                            ByVal cmdParmLength As Integer, _
                            ByRef retHeight As Double, _
                            ByRef retLength As Double, _
                            ByRef retLineWidth As Double, _
                            ByRef retFillPattern As Integer)

        Dim tmpValue As Integer
        ' Three 5-digit thousandths fields followed by a 3-digit fill pattern, 18 bytes in all.
        tmpValue = Val(ArrayB_GetString(cmdParmData, 0, 5))
        retHeight = tmpValue / 1000
        tmpValue = Val(ArrayB_GetString(cmdParmData, 5, 5))
        retLength = tmpValue / 1000
        tmpValue = Val(ArrayB_GetString(cmdParmData, 10, 5))
        retLineWidth = tmpValue / 1000
        retFillPattern = Val(ArrayB_GetString(cmdParmData, 15, 3))


    End Sub

    Public Sub DMF_ReadCmd_SetFont(ByRef cmdParmData() As Byte, _
                         ByVal cmdParmLength As Integer, _
                         ByRef retFontName As String)


        ' The whole parameter is the font name text.
        retFontName = ArrayB_GetString(cmdParmData, 0, cmdParmLength)
    End Sub

    Public Sub DMF_ReadCmd_DrawBox(ByRef cmdParmData() As Byte, _
                         ByVal cmdParmLength As Integer, _
                         ByRef retHeight As Double, _
                         ByRef retLength As Double, _
                         ByRef retLineWidth As Double, _
                         ByRef retFillPattern As Integer)


        Dim tmpValue As Integer
        ' Same layout as DMF_ReadCmd_DrawBoxTbl: height, length and line width in thousandths,
        ' then a 3-digit fill pattern.
        tmpValue = CLng(Val(ArrayB_GetString(cmdParmData, 0, 5)))
        retHeight = tmpValue / 1000
        tmpValue = CLng(Val(ArrayB_GetString(cmdParmData, 5, 5)))
        retLength = tmpValue / 1000
        tmpValue = CLng(Val(ArrayB_GetString(cmdParmData, 10, 5)))
        retLineWidth = tmpValue / 1000
        retFillPattern = CInt(Val(ArrayB_GetString(cmdParmData, 15, 3)))

    End Sub

    Public Sub DMF_ReadCmd_LineV(ByRef cmdParmData() As Byte, _
                         ByVal cmdParmLength As Integer, _
                         ByRef retLineLength As Double, _
                         ByRef retLineWidth As Double)


        Dim tmpValue As Integer
        ' Two 5-digit thousandths fields, length then width.
        tmpValue = CLng(Val(ArrayB_GetString(cmdParmData, 0, 5)))
        retLineLength = tmpValue / 1000
        tmpValue = CLng(Val(ArrayB_GetString(cmdParmData, 5, 5)))
        retLineWidth = tmpValue / 1000

    End Sub

    Public Sub DMF_ReadCmd_SetColor(ByRef cmdParmData() As Byte, _
                          ByVal cmdParmLength As Integer, _
                          ByRef retColorOnOff As Boolean, _
                          ByRef retColorInfo As String)

        'Char 1: 0=off, 1=on, 2=on followed by the RGB info

        retColorInfo = "" 'OFF

        ' The first digit picks the state: 0 is off, 1 is on with no colour, and any other value
        ' is on with the colour text that follows, as DMF_BuildCmdStr_SetColor writes it. A
        ' non-digit first byte reads as 0, meaning off.
        Dim clrOnOff As Integer = CInt(Val(ArrayB_GetString(cmdParmData, 0, 1)))

        If clrOnOff = 0 Then
            retColorOnOff = False
        Else
            retColorOnOff = True
            If clrOnOff = 1 Then
                retColorInfo = ""
            Else
                retColorInfo = ArrayB_GetString(cmdParmData, 1, cmdParmLength - 1)
            End If
        End If


    End Sub

    Public Sub DMF_ReadCmd_SetRotation(ByRef cmdParmData() As Byte, _
                              ByVal cmdParmLength As Integer, _
                              ByRef rotationIL As Integer, _
                              ByRef rotationBL As Integer)


        ' Two 3-digit integers, read in that order.
        rotationIL = CInt(Val(ArrayB_GetString(cmdParmData, 0, 3)))
        rotationBL = CInt(Val(ArrayB_GetString(cmdParmData, 3, 3)))

    End Sub

    Public Sub DMF_ReadCmd_BarCode(ByRef cmdParmData() As Byte, _
                        ByVal cmdParmLength As Integer)

        MsgBox("!??!")

    End Sub

    Public Sub DMF_ReadCmd_CloseUpDown(ByRef cmdParmData() As Byte, _
                        ByVal cmdParmLength As Integer, _
                        ByRef retCloseDown As Boolean, _
                        ByRef retPlainTextFlag As Boolean, _
                        ByRef retTextTRF As String)

        'Char 1: 1=Close Down, Char 2: 1=Plain Text, then the text

        Dim tmpCloseONOFF As Integer = CInt(Val(ArrayB_GetString(cmdParmData, 0, 1)))
        ' A first digit of 1 means close down and anything else means not. The plain-text digit
        ' that follows is likewise True only when it is 1. The text starts at the third byte.
        If tmpCloseONOFF = 1 Then retCloseDown = True Else retCloseDown = False

        Dim tmpPlainTextFlag As Integer = CInt(Val(ArrayB_GetString(cmdParmData, 1, 1)))
        If tmpPlainTextFlag = 1 Then retPlainTextFlag = True Else retPlainTextFlag = False
        retTextTRF = ArrayB_GetString(cmdParmData, 2, cmdParmLength - 2)
    End Sub


    Public Sub DMF_ReadCmd_Misc_GetMiscType(ByRef cmdParmData() As Byte, _
                        ByVal cmdParmLength As Integer, _
                        ByRef retMiscType As Integer)

        ' The first two digits are returned as the sub-type that callers compare with the
        ' DMF_CMDmisc_* values.
        retMiscType = CInt(Val(ArrayB_GetString(cmdParmData, 0, 2)))
        Dim retJustifyWidth As Double = Val(ArrayB_GetString(cmdParmData, 2, 5)) / 1000
    End Sub

    Public Sub DMF_ReadCmd_ParagraphInfo(ByRef cmdParmData() As Byte, _
                        ByVal cmdParmLength As Integer, _
                        ByRef retFlagVars As Integer, _
                        ByRef retFlagKeepPars As Integer, _
                        ByRef retFlagBorderShading As Integer, _
                        ByRef retEstimatedHeight As Double)

        'Flags for: Vars present, Keep Pars, Borders and/or shading present
        'followed by (iiiii) = estimated height

        retFlagVars = CInt(Val(ArrayB_GetString(cmdParmData, 0, 1)))
        retFlagKeepPars = CInt(Val(ArrayB_GetString(cmdParmData, 1, 1)))
        retFlagBorderShading = CInt(Val(ArrayB_GetString(cmdParmData, 2, 1)))
        ' After the three one-digit flags comes the estimated height from byte 3, so "00500" gives
        ' 0.5.
        Dim tmpLong As Integer = CLng(Val(ArrayB_GetString(cmdParmData, 3, 5)))
        retEstimatedHeight = tmpLong / 1000
    End Sub

    Public Sub DMF_ReadCmd_Misc_HeightForLoadGraphic(ByRef cmdParmData() As Byte, _
                        ByVal cmdParmLength As Integer, _
                        ByRef retHeight As Double)

        Dim tmpLong As Integer
        ' Bytes 0-1 hold the Misc sub-type, so the value starts at byte 2: "01" + "02500" gives
        ' 2.5.
        tmpLong = CInt(Val(ArrayB_GetString(cmdParmData, 2, 5)))
        retHeight = tmpLong / 1000

    End Sub

    Public Sub DMF_ReadCmd_Misc_TableStartY(ByRef cmdParmData() As Byte, _
                        ByVal cmdParmLength As Integer, _
                        ByRef tblStartY As Double)

        Dim tmpLong As Integer
        ' Same layout for the table start: "02" + "03000" gives a start Y of 3.0.
        tmpLong = CInt(Val(ArrayB_GetString(cmdParmData, 2, 5)))
        tblStartY = tmpLong / 1000

    End Sub
    Public Sub DMF_ReadCmd_Misc_TableStartCell(ByRef cmdParmData() As Byte, _
                        ByVal cmdParmLength As Integer, _
                        ByRef tblStartCellY As Double)

        Dim tmpLong As Integer
        ' Also read from byte 2, after the sub-type digits, in thousandths.
        tmpLong = CInt(Val(ArrayB_GetString(cmdParmData, 2, 5)))
        tblStartCellY = tmpLong / 1000

    End Sub


    Public Function DMFfile_FindNextTextCommand(ByVal dmfFileName As String, _
                                                ByVal dmfStartOffset As Long, _
                                                ByRef retText As String, _
                                                Optional ByVal openFileNumber As Long = -1) As Long
        'Return the Offset of the next text command from dmfStartOffset,
        '  or -1 if not found or if an ERROR occurs.

        Dim retCmdLength As Integer
        ' Finds the first SetText, RepSetText, Justify, RepJustify or WordWrap command at or after
        ' dmfStartOffset and returns its 1-based offset, with its text (start codes included) in
        ' retText. -1 means none was found before the end of the file, or the open failed.
        Dim tmpCmdData() As Byte
        Dim cmdType As Integer
        Dim retCmdDataLen As Integer
        Dim eofOffset As Long
        Dim retValue As Long
        Dim tmpFnum As Long


        Dim fOffset As Long = dmfStartOffset

        Dim retSearchCount As Integer = 0

        retText = ""
        retValue = -1

        If openFileNumber < 1 Then
            On Error GoTo TrapError
            FileNum_OpenBINARY_ReadOnly(dmfFileName, tmpFnum, 100000)
            eofOffset = FileNum_GetFileSize(tmpFnum)
            On Error GoTo 0
        Else
            tmpFnum = openFileNumber
            eofOffset = FileNum_GetFileSize(tmpFnum)
        End If

        Dim foundOffset As Long = -1

        ReDim tmpCmdData(0)

        ' eofOffset is the file size, so a record starting at the last byte is still read.
        Do Until fOffset > eofOffset
            Call DMFfile_ReadCommand(dmfFileName, fOffset, _
                        retCmdLength, cmdType, tmpCmdData, retCmdDataLen, tmpFnum)

            Select Case cmdType
                Case DMF_CMD_SetText
                    Call DMF_ReadCmd_SetText(tmpCmdData, retCmdDataLen, retText)
                    foundOffset = fOffset : Exit Do

                Case DMF_CMD_RepSetText
                    Call DMF_ReadCmd_RepSetText(tmpCmdData, retCmdDataLen, retText)
                    foundOffset = fOffset : Exit Do

                Case DMF_CMD_Justify
                    Call DMF_ReadCmd_Justify(tmpCmdData, retCmdDataLen, retText)
                    foundOffset = fOffset : Exit Do

                Case DMF_CMD_RepJustify
                    Call DMF_ReadCmd_RepJustify(tmpCmdData, retCmdDataLen, retText)
                    foundOffset = fOffset : Exit Do

                Case DMF_CMD_WordWrap
                    Dim tmpInt As Integer = 0
                    Dim tmpDouble As Double = 0
                    Call DMF_ReadCmd_WordWrap(tmpCmdData, retCmdDataLen, tmpInt, tmpDouble, retText)
                    foundOffset = fOffset : Exit Do
            End Select

            retSearchCount = retSearchCount + 1
            ' Every 100 commands, DoEvents lets the Windows Forms message loop run, keeping the
            ' user interface responsive during long scans.
            If retSearchCount >= 100 Then
                retSearchCount = 0
                System.Windows.Forms.Application.DoEvents()
            End If

            ' Advances by the whole record, prefix included.
            fOffset = fOffset + retCmdLength
        Loop

        retValue = foundOffset
        If openFileNumber < 1 Then
            FileNum_Close(tmpFnum)
        End If
        Return retValue

TrapError:
        If openFileNumber < 1 Then
            FileNum_Close(tmpFnum)
        End If
        Return -1

    End Function

    ' Return the rtf color table as an array of colors.
    Public Function RTFstr_GetColorTbl(ByVal rtfFileString As String, _
                                     ByRef clrArray() As System.Drawing.Color, _
                                     ByRef clrCount As Integer) As Boolean

        'Example:
        '{\colortbl;\red000\green000\blue000;\red064\green064\blue064;\red255\green128\blue000;}
        'Entries without a \red value are returned as Black.

        Dim startPtr As Integer = InStr(1, rtfFileString, "{\colortbl", CompareMethod.Text)
        ' Without a colour table the count is 0 and clrArray is left as passed.
        If startPtr = 0 Then
            clrCount = 0
            Return False
        End If
        Dim endPtr As Integer = InStr(startPtr + 1, rtfFileString, "}")

        Dim clrList As String = Mid(rtfFileString, startPtr, endPtr - startPtr)
        ' The table ends at the first "}" after its start, and Mid drops the 10 characters of
        ' "{\colortbl".
        clrList = Mid(clrList, 11)
        Dim colorEntries() As String : ReDim colorEntries(0)
        colorEntries = Split(clrList, ";")

        ' Split on ";" keeps the empty text before the first ";" and after the last one. The
        ' example above gives 5 entries: entries 0 and 4 are black, and \cf2 maps to (64, 64, 64).
        clrCount = colorEntries.Length
        ReDim clrArray(0 To clrCount - 1)

        Dim ptrRed, valR, valG, valB As Integer
        Dim ptrIdx As Integer

        For ptrIdx = 0 To clrCount - 1

            ptrRed = InStr(colorEntries(ptrIdx), "\red", CompareMethod.Text)
            If ptrRed = 0 Then
                clrArray(ptrIdx) = Color.FromArgb(0, 0, 0)
            Else

                ' Each component is up to three characters after its tag, read with Val. "\red255"
                ' gives 255, and "\red0\green" gives 0 because Val stops at the backslash.
                valR = Val(Mid(colorEntries(ptrIdx), ptrRed + 4, 3))
                ptrRed = InStr(colorEntries(ptrIdx), "\green", CompareMethod.Text)
                valG = Val(Mid(colorEntries(ptrIdx), ptrRed + 6, 3))
                ptrRed = InStr(colorEntries(ptrIdx), "\blue", CompareMethod.Text)
                valB = Val(Mid(colorEntries(ptrIdx), ptrRed + 5, 3))

                clrArray(ptrIdx) = Color.FromArgb(valR, valG, valB)
            End If

        Next


    End Function

    Public Function DMFwrite_StartFile() As Boolean

    End Function

End Module
