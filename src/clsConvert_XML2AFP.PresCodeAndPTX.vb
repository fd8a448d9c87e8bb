Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class clsConvert_XML2AFP

    ''' <summary>
    ''' Records an ALPHA presentation variable in the file-wide table XMLtoAFP_FilePresVars, which
    ''' every page's code block shares. The text after the first space is split into a name, an
    ''' optional length spec and an "=" followed by the value.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_ALPHA(presCodeLine As String, ByRef x2aPresCode As VELVODOR_PresCodeBlock)
        Dim n As Integer
        Dim tmpParams() As String
        Dim tmpParamCount As Integer

        'ALPHA A1 L=1000 = "Value"

        Dim tmpPos As Integer
        Dim tmpStr As String
        ' Everything after the first space is kept, so the keyword itself is not among the
        ' parameters and tmpParams(0) is the variable name.
        tmpPos = InStr(1, presCodeLine, " ")
        tmpStr = Trim(Mid(presCodeLine, tmpPos + 1))

        ReDim tmpParams(0)
        tmpParamCount = 0
        VELVODOR_String_SeparateParameters(tmpStr, tmpParams, tmpParamCount)

        Dim tmpIdx As Integer
        Dim tmpVarMaxLen As Integer
        Dim tmpVarName As String
        Dim tmpVarValue As String
        tmpVarValue = ""

        tmpVarName = tmpParams(0)
        ' The maximum length is 64 unless an L parameter says otherwise. The value stays empty
        ' when no "=" token is found.
        tmpVarMaxLen = 64
        For n = 1 To tmpParamCount - 1
            ' An L token is read in one of two forms. A token such as "L1000" gives its digits
            ' directly. A lone "L" takes the number two tokens later and skips those tokens: with
            ' tokens A1, L, =, 1000, =, Value the length is 1000 and the loop resumes at the
            ' second "=".
            If UCase(Left(tmpParams(n), 1)) = "L" Then
                If Len(tmpParams(n)) <> 1 Then
                    tmpVarMaxLen = Val(Mid(tmpParams(n), 2))
                Else
                    tmpVarMaxLen = Val(tmpParams(n + 2))
                    n = n + 2
                End If
            End If
            ' The token after the first standalone "=" becomes the value, and scanning stops
            ' there.
            If tmpParams(n) = "=" Then
                tmpVarValue = tmpParams(n + 1)
                Exit For
            End If
        Next

        ' A name that already exists, compared case-insensitively, is overwritten in place,
        ' including its type. That means a NUMERIC variable redefined as ALPHA keeps its slot but
        ' changes type.
        tmpIdx = JDXobj_ToAFPstream_FindPresCodeVariable(tmpVarName)
        If tmpIdx = -1 Then
            ' The array grows by one slot, to upper bound Count, and the new entry takes index
            ' Count before the count is incremented. Array length and count therefore stay equal.
            ReDim Preserve XMLtoAFP_FilePresVars(XMLtoAFP_FilePresVarCount)
            tmpIdx = XMLtoAFP_FilePresVarCount
            XMLtoAFP_FilePresVarCount = XMLtoAFP_FilePresVarCount + 1
        End If

        XMLtoAFP_FilePresVars(tmpIdx).varName = tmpVarName
        XMLtoAFP_FilePresVars(tmpIdx).varValue = tmpVarValue
        XMLtoAFP_FilePresVars(tmpIdx).varType = "ALPHA"
        XMLtoAFP_FilePresVars(tmpIdx).varMaxLen = tmpVarMaxLen

    End Sub

    ''' <summary>
    ''' Looks a variable up by name in the shared table and returns its index.
    ''' </summary>
    Private Function JDXobj_ToAFPstream_FindPresCodeVariable(varName As String) As Integer
        Dim n As Integer
        Dim tmpIdx As Integer

        tmpIdx = -1

        ' Names are compared upper-cased, and the first match wins. The result is -1 when the name
        ' is absent or the table is empty.
        For n = 0 To XMLtoAFP_FilePresVarCount - 1
            If UCase(XMLtoAFP_FilePresVars(n).varName) = UCase(varName) Then
                tmpIdx = n
                Exit For
            End If
        Next

        JDXobj_ToAFPstream_FindPresCodeVariable = tmpIdx
        Exit Function

    End Function

    ''' <summary>
    ''' Records a NUMERIC variable in the same shared table that the ALPHA handler uses, with the
    ''' same name/value parsing.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_NUMERIC(presCodeLine As String, ByRef x2aPresCode As VELVODOR_PresCodeBlock)
        Dim n As Integer
        Dim tmpParams() As String
        Dim tmpParamCount As Integer

        'NUMERIC A1 L=1000 = "Value"

        Dim tmpPos As Integer
        Dim tmpStr As String
        tmpPos = InStr(1, presCodeLine, " ")
        tmpStr = Trim(Mid(presCodeLine, tmpPos + 1))

        ReDim tmpParams(0)
        tmpParamCount = 0
        VELVODOR_String_SeparateParameters(tmpStr, tmpParams, tmpParamCount)

        Dim tmpIdx As Integer
        Dim tmpVarMaxLen As Integer
        Dim tmpVarName As String
        Dim tmpVarValue As String
        tmpVarValue = ""

        tmpVarName = tmpParams(0)
        tmpVarMaxLen = 64
        For n = 1 To tmpParamCount - 1
            ' Only a lone "L" token is recognised, and it is skipped together with the two tokens
            ' after it. No length is parsed here, so varMaxLen is always stored as 64.
            If UCase(tmpParams(n)) = "L" Then n = n + 2
            If tmpParams(n) = "=" Then
                tmpVarValue = tmpParams(n + 1)
                Exit For
            End If
        Next

        tmpIdx = JDXobj_ToAFPstream_FindPresCodeVariable(tmpVarName)
        If tmpIdx = -1 Then
            ReDim Preserve XMLtoAFP_FilePresVars(XMLtoAFP_FilePresVarCount)
            tmpIdx = XMLtoAFP_FilePresVarCount
            XMLtoAFP_FilePresVarCount = XMLtoAFP_FilePresVarCount + 1
        End If

        XMLtoAFP_FilePresVars(tmpIdx).varName = tmpVarName
        XMLtoAFP_FilePresVars(tmpIdx).varValue = tmpVarValue
        XMLtoAFP_FilePresVars(tmpIdx).varType = "NUMERIC"
        XMLtoAFP_FilePresVars(tmpIdx).varMaxLen = tmpVarMaxLen

    End Sub

    ''' <summary>
    ''' Runs a page's presentation code line by line, in order, and hands each line to the handler
    ''' for its keyword. Because variables persist in the file-wide table, earlier lines and earlier
    ''' blocks affect later ones.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode(ByRef x2aPage As VELVODOR_Page, ByRef x2aPresCode As VELVODOR_PresCodeBlock, Optional disableWrite As Boolean = False)
        Dim n As Integer
        Dim tmpStr As String

        Dim codeLines() As String

        tmpStr = x2aPresCode.codeString
        ReDim codeLines(0)
        ' The block is split on CRLF only, so a line ending in a bare LF stays joined to the next
        ' line.
        codeLines = Split(tmpStr, vbCrLf)

        Dim codeStrType As String
        Dim codeStr As String
        codeStr = ""
        codeStrType = ""
        For n = 0 To codeLines.Length - 1
            codeLines(n) = Trim(codeLines(n))
            codeStr = codeLines(n)

            ' Blank lines, including lines that are only whitespace after trimming, are skipped
            ' before any parsing.
            If codeStr = "" Then Continue For

            Dim tmpParams() As String
            Dim tmpParamCount As Integer

            Dim tmpPos As Integer = InStr(1, codeLines(n), " ")
            If tmpPos > 0 Then
                codeStrType = UCase(Left(codeLines(n), tmpPos - 1))
            End If

            ReDim tmpParams(0)
            tmpParamCount = 0
            VELVODOR_String_SeparateParameters(codeLines(n), tmpParams, tmpParamCount)

            ' The keyword used for dispatch is the first separated parameter of the trimmed line.
            codeStrType = tmpParams(0)

            ' A first token starting with ";" marks a comment line. It is mapped to the empty
            ' keyword, which the Select skips.
            If Left(codeStrType, 1) = ";" Then
                codeStrType = ""
            End If

            Select Case UCase(codeStrType)

                Case "ALPHA"
                    JDXobj_ToAFPstream_AddPage_PresCode_ALPHA(codeStr, x2aPresCode)

                Case "NUMERIC"
                    JDXobj_ToAFPstream_AddPage_PresCode_NUMERIC(codeStr, x2aPresCode)

                Case "FONT"
                    JDXobj_ToAFPstream_AddPage_PresCode_FONT(codeStr, x2aPresCode)

                Case "SETXY"
                    ' Only SETXY, LITREC and the two line-drawing handlers receive the page. Of
                    ' these, only SETXY and the line handlers receive disableWrite, so those are
                    ' the handlers that can be told not to write.
                    JDXobj_ToAFPstream_AddPage_PresCode_SETXY(codeStr, x2aPresCode, x2aPage, disableWrite)

                Case "LITREC"
                    JDXobj_ToAFPstream_AddPage_PresCode_LITREC(codeStr, x2aPresCode, x2aPage)

                Case "ORIENTTEXT"
                    JDXobj_ToAFPstream_AddPage_PresCode_ORIENTTEXT(codeStr, x2aPresCode)

                Case "COLOR"
                    JDXobj_ToAFPstream_AddPage_PresCode_COLOR(codeStr, x2aPresCode)

                Case "APPEND"
                    JDXobj_ToAFPstream_AddPage_PresCode_APPEND(codeStr, x2aPresCode)

                Case "DRAWHLINE"
                    JDXobj_ToAFPstream_AddPage_PresCode_DRAWHLINE(codeStr, x2aPresCode, x2aPage, disableWrite)

                Case "DRAWVLINE"
                    JDXobj_ToAFPstream_AddPage_PresCode_DRAWVLINE(codeStr, x2aPresCode, x2aPage, disableWrite)

                Case "" 'Comment or other line, skip.
                    Continue For

                ' An unknown keyword is treated as an assignment only when its second token is a
                ' standalone "=", as in A1 = "x". Any other unknown line is ignored silently.
                Case Else
                    If tmpParamCount > 1 Then
                        If tmpParams(1) = "=" Then
                            JDXobj_ToAFPstream_AddPage_PresCode_ASSIGN(codeStr)
                        End If
                    End If

            End Select

        Next

    End Sub

    ''' <summary>
    ''' Places an image on the page. The position is resolved first, then the image data is either
    ''' embedded inline or referenced by name.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_Image(ByRef x2aPage As VELVODOR_Page, ByRef x2aImage As VELVODOR_Image, Optional disableWrite As Boolean = False)

        Dim tmpX As Double
        Dim tmpY As Double
        ' Each coordinate comes from the image's own inch value, resolved against the current X/Y
        ' position.
        tmpX = VELVODOR_String_GetValueOrCurrent(x2aImage.imgXpos_Inches, XMLtoAFP_CurrX_Inches)
        tmpY = VELVODOR_String_GetValueOrCurrent(x2aImage.imgYpos_Inches, XMLtoAFP_CurrY_Inches)

        ' The resolved inches are written back before the disableWrite exit. A pass that does not
        ' write still leaves the image with concrete coordinates.
        x2aImage.imgXpos_Inches = tmpX
        x2aImage.imgYpos_Inches = tmpY

        If disableWrite = True Then Exit Sub

        Dim tmpImgIdx As Integer
        tmpImgIdx = x2aImage.imgRefIdx

        ' An image used exactly once is embedded inline. Any other use count goes to the
        ' named-reference branch.
        If XMLtoAFP_FileImages(tmpImgIdx).imgTimesUsed = 1 Then ' Only do this once.

            ' Positions are converted from inches to page units with the page DPI; for example,
            ' 1.5 in at 240 DPI gives 360. Stretch sizes use the image's own DPI instead.
            IOCA_BuildBIM_StartImage(XMLtoAFP_CurrTempAFPstream, XMLtoAFP_CurrTempAFPstreamPos, _
                                     tmpX * x2aPage.pageDPIx, tmpY * x2aPage.pageDPIy, _
                                     XMLtoAFP_FileImages(tmpImgIdx).imgWidth, XMLtoAFP_FileImages(tmpImgIdx).imgHeight, _
                                     XMLtoAFP_FileImages(tmpImgIdx).imgDPIx, XMLtoAFP_FileImages(tmpImgIdx).imgDPIy, _
                                     XMLtoAFP_FileImages(tmpImgIdx).imgIOCAfunctionSet, False, 0, _
                                     XMLtoAFP_FileImages(tmpImgIdx).imgStretchWidth_Inches * XMLtoAFP_FileImages(tmpImgIdx).imgDPIx, _
                                     XMLtoAFP_FileImages(tmpImgIdx).imgStretchHeight_Inches * XMLtoAFP_FileImages(tmpImgIdx).imgDPIy)

            ' The image data stored earlier in the temporary image stream, at imgTempOffset_IPD
            ' for imgTempLength_IPD bytes, is copied into the AFP stream at the current position.
            VELVODOR_Stream_CopyToStream(XMLtoAFP_CurrTempIMGstream, XMLtoAFP_FileImages(tmpImgIdx).imgTempOffset_IPD, _
                                    XMLtoAFP_CurrTempAFPstream, XMLtoAFP_CurrTempAFPstreamPos, _
                                    XMLtoAFP_FileImages(tmpImgIdx).imgTempLength_IPD)
            ' The copy does not move XMLtoAFP_CurrTempAFPstreamPos here, so it is advanced by the
            ' copied length before the end-of-image structure is written.
            XMLtoAFP_CurrTempAFPstreamPos += XMLtoAFP_FileImages(tmpImgIdx).imgTempLength_IPD

            IOCA_BuildBIM_EndImage(XMLtoAFP_CurrTempAFPstream, XMLtoAFP_CurrTempAFPstreamPos)

        Else ' Only if more than once is it worth referencing it by name.

            Dim tmpIPSstring As String
            tmpIPSstring = ""

            Dim tmpAscBuffer(0) As Byte
            Dim tmpAscLen As Integer
            tmpAscLen = 0

            ' If the reference name is empty, nothing at all is written for this placement.
            If x2aImage.imgRefName <> "" Then

                tmpIPSstring = modAFP.AFP_BuildIPSstring(x2aImage.imgRefName, tmpX * x2aPage.pageDPIx, tmpY * x2aPage.pageDPIy)
                ' The stream is positioned explicitly at the tracked offset, and the offset is
                ' then advanced by the number of bytes actually written.
                XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
                ArrayB_FromString(tmpIPSstring, tmpAscBuffer, tmpAscLen)
                XMLtoAFP_CurrTempAFPstream.Write(tmpAscBuffer, 0, tmpAscLen)
                XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + tmpAscLen

            End If

        End If

    End Sub

    ''' <summary>
    ''' Converts a string of "0"/"1" characters to an integer. By default the rightmost character is
    ''' bit 0, so "101" gives 5. An empty string gives 0.
    ''' </summary>
    Private Function VELVODOR_String_Bin2Dec(ByRef sBin As String, Optional ReverseBits As Boolean = False) As Integer
        Dim i As Integer
        Dim limitLo As Integer, limitHi As Integer, limitStep As Integer
        Dim tmpDec As Integer
        Dim tmpBit As Integer
        tmpDec = 0

        tmpBit = 0
        ' With ReverseBits the leftmost character is bit 0, so "110" gives 3 instead of 6.
        If ReverseBits = True Then
            limitLo = 1
            limitHi = Len(sBin)
            limitStep = 1
        Else
            limitLo = Len(sBin)
            limitHi = 1
            limitStep = -1
        End If

        For i = limitLo To limitHi Step limitStep

            ' Only an exact "1" sets a bit; any other character counts as 0.
            If StrComp(Mid(sBin, i, 1), "1", CompareMethod.Binary) = 0 Then
                tmpDec = tmpDec + 2 ^ tmpBit
            End If
            tmpBit = tmpBit + 1

        Next 'i

        VELVODOR_String_Bin2Dec = tmpDec
        Exit Function

    End Function

    ''' <summary>
    ''' Turns an underline bang code into an underline control string and reports the new state
    ''' through retNewULstate.
    ''' </summary>
    Private Function VELVODOR_String_BuildPTXcmd_SetUnderline_FromBangCode(ByVal inpBangStr As String, ByRef retNewULstate As Boolean) As String
        ' The last character is removed unconditionally as the terminator. The text after the
        ' first "=" is then the setting.
        inpBangStr = Left(inpBangStr, Len(inpBangStr) - 1)
        Dim tmpPos As Integer
        tmpPos = InStr(1, inpBangStr, "=")
        inpBangStr = Mid(inpBangStr, tmpPos + 1)
        inpBangStr = Trim(inpBangStr)

        Dim tmpNewState As Boolean
        tmpNewState = False

        ' The setting is on if "ON" appears anywhere in it, ignoring case. "ON" and "on" give
        ' True, while "OFF" or anything else gives False.
        If InStr(1, inpBangStr, "ON", CompareMethod.Text) Then tmpNewState = True
        retNewULstate = tmpNewState

        Dim tmpCmdStr As String
        tmpCmdStr = modAFP.PTOCA_BuildCmdString_SetUnderline(tmpNewState)

        VELVODOR_String_BuildPTXcmd_SetUnderline_FromBangCode = tmpCmdStr
        Exit Function

    End Function

    ''' <summary>
    ''' Parses a font bang code the same way, stripping the last character and taking the text after
    ''' "=". The name is returned as given, and the font number comes from the page's font list.
    ''' </summary>
    Private Function VELVODOR_String_BuildPTXcmd_SetFontNum_FromBangCode(ByVal inpBangStr As String, x2aPage As VELVODOR_Page, ByRef retNewFontNum As Integer, ByRef newFontName As String) As String
        inpBangStr = Left(inpBangStr, Len(inpBangStr) - 1)
        Dim tmpPos As Integer
        tmpPos = InStr(1, inpBangStr, "=")
        inpBangStr = Mid(inpBangStr, tmpPos + 1)
        inpBangStr = Trim(inpBangStr)

        newFontName = inpBangStr

        Dim tmpFontNum As Integer
        tmpFontNum = VELVODOR_GetPageFontNum(x2aPage, inpBangStr)
        retNewFontNum = tmpFontNum

        Dim tmpCmdStr As String
        tmpCmdStr = modAFP.PTOCA_BuildCmdString_SetFontNum(tmpFontNum)
        VELVODOR_String_BuildPTXcmd_SetFontNum_FromBangCode = tmpCmdStr
        Exit Function

    End Function

    ''' <summary>
    ''' Turns a color bang code into a color control string. newColorStr receives the normalized
    ''' color string that text building uses later.
    ''' </summary>
    Private Function VELVODOR_String_BuildPTXcmd_SetColor_FromBangCode(ByVal inpBangStr As String, ByRef newColorStr As String) As String
        Dim tmpCmdStr As String

        ' The trailing "!" is optional here, unlike in the underline and font parsers.
        If Right(inpBangStr, 1) = "!" Then
            inpBangStr = Left(inpBangStr, Len(inpBangStr) - 1)
        End If

        Dim tmpPos As Integer
        tmpPos = InStr(1, inpBangStr, "=")
        inpBangStr = Mid(inpBangStr, tmpPos + 1)
        inpBangStr = Trim(inpBangStr)

        ' Separators are normalized to commas, so "255 0 0" and "255, 0, 0" both become "255,0,0".
        ' The comma count then selects the color form.
        inpBangStr = Replace(inpBangStr, "  ", " ")
        inpBangStr = Replace(inpBangStr, ", ", ",")
        inpBangStr = Replace(inpBangStr, " ", ",")

        inpBangStr = VELVODOR_String_ConvertColorStringToPTXcolorStr(inpBangStr)
        ' newColorStr is set before StartOver, so the name-to-RGB and grey-to-CMYK rewrites below
        ' change only the command string, not the returned color string.
        newColorStr = inpBangStr

StartOver:

        Dim tmpCount As Integer
        Dim tmpParams() As String
        tmpCount = 0
        ReDim tmpParams(0)
        tmpCount = VELVODOR_String_CountOccurrences(inpBangStr, ",", CompareMethod.Binary)
        tmpParams = Split(inpBangStr, ",")

        Dim r As Byte, g As Byte, b As Byte
        Dim c As Byte, m As Byte, y As Byte, k As Byte
        Dim tmpRint As Integer, tmpGint As Integer, tmpBint As Integer
        Dim tmpDec As Integer

        Select Case tmpCount

            ' With no commas, a value whose Val is nonzero is used as a color number.
            Case 0 ' Color name or number
                tmpDec = Val(inpBangStr)
                Dim newDec As Integer
                newDec = tmpDec
                ' A zero value is resolved as a System.Drawing color name, for example "Red"
                ' becomes "255,0,0". Parsing then restarts, so the name is handled as RGB.
                If tmpDec = 0 Then
                    tmpDec = Val(inpBangStr)

                    Try
                        Dim tmpName As System.Drawing.Color
                        tmpName = System.Drawing.Color.FromName(inpBangStr)
                        tmpRint = tmpName.R : tmpGint = tmpName.G : tmpBint = tmpName.B

                        inpBangStr = CStr(tmpRint) & "," & CStr(tmpGint) & "," & CStr(tmpBint)
                        GoTo StartOver

                    Catch ex As Exception
                    End Try

                End If

                tmpCmdStr = modAFP.PTOCA_BuildCmdString_SetColor_MODCA(newDec)

            ' For RGB, equal components (greys) are rewritten by
            ' VELVODOR_String_SwitchColorStringToCMYK and reparsed. All other triples become an
            ' RGB command.
            Case 2 ' RGB
                r = Val(tmpParams(0))
                g = Val(tmpParams(1))
                b = Val(tmpParams(2))

                If r = g And g = b Then
                    inpBangStr = VELVODOR_String_SwitchColorStringToCMYK(inpBangStr, False)
                    GoTo StartOver
                End If

                tmpCmdStr = modAFP.PTOCA_BuildCmdString_SetColor_RGB(r, g, b)

            Case 3 ' CMYK
                c = Val(tmpParams(0))
                m = Val(tmpParams(1))
                y = Val(tmpParams(2))
                k = Val(tmpParams(3))

                tmpCmdStr = modAFP.PTOCA_BuildCmdString_SetColor_CMYK(c, m, y, k)

            ' Any other comma count shows a message box and falls back to color number 0.
            Case Else
                MsgBox("?")
                tmpCmdStr = modAFP.PTOCA_BuildCmdString_SetColor_MODCA(0)

        End Select

        VELVODOR_String_BuildPTXcmd_SetColor_FromBangCode = tmpCmdStr
        Exit Function

    End Function

    ''' <summary>
    ''' Builds one positioned text record. It holds the optional spacing, X/Y, rotation, color,
    ''' font, the text in chunks with optional underline, and a closing sequence, and a field prefix
    ''' is put in front.
    ''' </summary>
    Private Function VELVODOR_String_BuildPTX(fontNum As Integer, txt As String, textX As Integer, textY As Integer, textRotation As Integer, ToEbcdic As Boolean, textULine As Boolean, textStrike As Boolean, textColorStr As String, Optional varSpaceCharInc As Integer = -1) As String
        Dim tmpBinStr As String, tmpBin1 As String, tmpBin2 As String
        Dim i As Integer

        Dim tmpLen As Integer
        Dim bit1 As Integer, bit2 As Integer, bit3 As Integer, bit6 As Integer
        Dim bit4 As Byte, bit5 As Byte

        Dim tmpDec As Integer, tmpDec2 As Integer

        ' Conversion happens before chunking, so the chunk lengths count converted characters.
        If ToEbcdic = True Then
            txt = modAFP.AFP_ascii2ebcdic_String(txt)
        End If

        Dim tmpPTXpostext As String
        tmpPTXpostext = ""

        ' Rotation is folded into 0–359 by a single adjustment, for example -90 becomes 270. The
        ' second angle is that rotation plus 90, wrapped, so 270 gives 0.
        tmpDec = textRotation
        If tmpDec >= 360 Then tmpDec = tmpDec - 360
        If tmpDec < 0 Then tmpDec = tmpDec + 360
        tmpDec2 = tmpDec + 90
        If tmpDec2 >= 360 Then tmpDec2 = tmpDec2 - 360

        ' Each angle is made exactly 9 binary digits wide, keeping the low 9 bits, which is enough
        ' for 0–359.
        tmpBinStr = VELVODOR_String_Dec2Bin(tmpDec, False)
        If Len(tmpBinStr) < 9 Then
            tmpBin1 = New String("0"c, 9 - Len(tmpBinStr)) & tmpBinStr
        Else
            tmpBin1 = Right(tmpBinStr, 9)
        End If

        tmpBinStr = VELVODOR_String_Dec2Bin(tmpDec2, False)
        If Len(tmpBinStr) < 9 Then
            tmpBin2 = New String("0"c, 9 - Len(tmpBinStr)) & tmpBinStr
        Else
            tmpBin2 = Right(tmpBinStr, 9)
        End If

        ' Appending seven zeros shifts the angle left by 7 bits, so 90 becomes 11520.
        tmpDec = VELVODOR_String_Bin2Dec(tmpBin1 & "0000000", False)
        tmpDec2 = VELVODOR_String_Bin2Dec(tmpBin2 & "0000000", False)
        tmpPTXpostext = tmpPTXpostext & "+" & Chr(211)
        ' The spacing sequence is written only when varSpaceCharInc is 0 or more. The default of
        ' -1 leaves it out.
        If varSpaceCharInc > -1 Then
            Call VELVODOR_4BytesFromLONG(varSpaceCharInc, 0, 0, bit4, bit5)
            tmpPTXpostext = tmpPTXpostext & Chr(4) & Chr(197) & Chr(bit4) & Chr(bit5)
        End If

        ' Each sequence starts with a length byte that counts itself and the code byte, then its
        ' data. X and Y each use the last two bytes returned by VELVODOR_4BytesFromLONG.
        Call VELVODOR_4BytesFromLONG(textX, 0, 0, bit4, bit5)
        tmpPTXpostext = tmpPTXpostext & Chr(4) & Chr(199) & Chr(bit4) & Chr(bit5)
        Call VELVODOR_4BytesFromLONG(textY, 0, 0, bit4, bit5)
        tmpPTXpostext = tmpPTXpostext & Chr(4) & Chr(211) & Chr(bit4) & Chr(bit5)

        ' The rotation sequence carries both shifted angles, each written as two bytes.
        tmpPTXpostext = tmpPTXpostext & Chr(6) & Chr(247)
        Call VELVODOR_4BytesFromLONG(tmpDec, 0, 0, bit4, bit5) ' Rotation
        tmpPTXpostext = tmpPTXpostext & Chr(bit4) & Chr(bit5)
        Call VELVODOR_4BytesFromLONG(tmpDec2, 0, 0, bit4, bit5) ' Rotation
        tmpPTXpostext = tmpPTXpostext & Chr(bit4) & Chr(bit5)

        Dim n As Integer

        n = 0
        Dim varParams() As String
        ReDim varParams(0)
        ' The color form is chosen by comma count, as in the bang-code parser. Any count other
        ' than 0, 2 or 3 writes no color sequence.
        n = VELVODOR_String_CountOccurrences(textColorStr, ",", CompareMethod.Binary)
        varParams = Split(textColorStr, ",")

        Select Case n

            Case 0 ' Color number
                tmpDec = Val(textColorStr)
                Call VELVODOR_4BytesFromLONG(tmpDec, 0, 0, bit4, bit5)
                tmpPTXpostext = tmpPTXpostext & Chr(5) & Chr(117) & Chr(bit4) & Chr(bit5) & Chr(1)

            Case 2 ' RGB
                bit1 = Val(varParams(0))
                bit2 = Val(varParams(1))
                bit3 = Val(varParams(2))
                tmpPTXpostext = tmpPTXpostext & Chr(16) & Chr(129) & Chr(0) & Chr(1) & Chr(0) & Chr(0) & Chr(0) & Chr(0)
                tmpPTXpostext = tmpPTXpostext & ""
                tmpPTXpostext = tmpPTXpostext & Chr(bit1) & Chr(bit2) & Chr(bit3) & Chr(0)

            Case 3 ' CMYK
                bit1 = Val(varParams(0))
                bit2 = Val(varParams(1))
                bit3 = Val(varParams(2))
                bit6 = Val(varParams(3))
                tmpPTXpostext = tmpPTXpostext & Chr(16) & Chr(129) & Chr(0) & Chr(4) & Chr(0) & Chr(0) & Chr(0) & Chr(0)
                tmpPTXpostext = tmpPTXpostext & ""
                tmpPTXpostext = tmpPTXpostext & Chr(bit1) & Chr(bit2) & Chr(bit3) & Chr(bit6)

        End Select

        ' The font is written as a single byte, so fontNum must fit in 0–255.
        tmpPTXpostext = tmpPTXpostext & Chr(3) & Chr(241)
        tmpPTXpostext = tmpPTXpostext & Chr(fontNum)

        ' Underline is switched on with parameter 1 before the text and switched off with 0 after
        ' it.
        If textULine Then 'Script determines underline.
            tmpPTXpostext = tmpPTXpostext & Chr(3) & "w" & Chr(1)
        End If

        ' Add string data.
        For i = 1 To Len(txt) Step 253
            ' Text is written in chunks of at most 253 characters, so each length byte (chunk + 2)
            ' stays at or below 255. For example, 600 characters give chunks of 253, 253 and 94.
            tmpLen = Len(txt)
            tmpLen = tmpLen - i + 1
            If tmpLen > 253 Then tmpLen = 253
            tmpPTXpostext = tmpPTXpostext & Chr(tmpLen + 2) & Chr(219)
            tmpPTXpostext = tmpPTXpostext & Mid(txt, i, tmpLen)
        Next i

        If textULine Then 'Script determines underline.
            tmpPTXpostext = tmpPTXpostext & Chr(3) & "w" & vbNullChar
        End If

        ' The closing sequence ends the body. The field prefix is computed from the finished body
        ' and prepended, so it has to be the last step.
        tmpPTXpostext = tmpPTXpostext & Chr(2) & Chr(248)
        ' Add the field prefix.
        tmpPTXpostext = modAFP.AFP_CreateFieldPrefix(&HD3EE9B, tmpPTXpostext) & tmpPTXpostext

        VELVODOR_String_BuildPTX = tmpPTXpostext

    End Function

    ''' <summary>
    ''' Converts an integer to binary digits, padded with zeros to a multiple of 8. For example, 5
    ''' gives "00000101", and 0 gives "00000000" because the loop body runs once.
    ''' </summary>
    Private Function VELVODOR_String_Dec2Bin(lDec As Integer, Optional ReverseBits As Boolean = False) As String
        Dim tmpVal As Integer
        Dim tmpBin As String
        Dim i As Byte
        Dim tmpMod As Integer

        tmpBin = ""
        i = 0

        If ReverseBits = False Then

            ' Bits are tested from bit 0 upward and each set bit is subtracted. The loop ends once
            ' no set bits remain, so no high zeros are produced beyond the padding.
            Do
                tmpVal = 2 ^ i
                If (lDec And tmpVal) = tmpVal Then
                    lDec = lDec - tmpVal
                    tmpBin = "1" & tmpBin
                Else
                    tmpBin = "0" & tmpBin
                End If
                i = i + 1
            Loop Until lDec = 0

            ' Zeros are added on the left until the digit count is a multiple of 8.
            tmpMod = i Mod 8
            If tmpMod <> 0 Then
                tmpBin = New String("0"c, 8 - tmpMod) & tmpBin
            End If

        Else

            ' With ReverseBits the digits come out least significant first and the padding goes on
            ' the right, so 5 gives "10100000".
            Do
                tmpVal = 2 ^ i
                If (lDec And tmpVal) = tmpVal Then
                    lDec = lDec - tmpVal
                    tmpBin = tmpBin & "1"
                Else
                    tmpBin = tmpBin & "0"
                End If
                i = i + 1
            Loop Until lDec = 0

            tmpMod = i Mod 8
            If tmpMod <> 0 Then
                tmpBin = tmpBin & New String("0"c, 8 - tmpMod)
            End If

        End If

        VELVODOR_String_Dec2Bin = tmpBin
        Exit Function

    End Function

End Class
