' Wraps text into lines and measures its width from per-character font metrics, normalizes color
' strings, writes filled and bordered rectangles into the temporary AFP stream, and splits
' parameter lines into tokens. JDXobj_ToAFPstream_AddPage_Rect resolves position and color through
' VELVODOR_String_GetValueOrCurrent and VELVODOR_String_ConvertColorStringToPTXcolorStr. The comma
' count of the converted color picks the record builder, and borders are drawn by calling the same
' method again for four frame strips. The method shares the class's current X/Y, current draw
' color, temp stream and stream position with the rest of the conversion.
' VELVODOR_String_SeparateParameters relies on the quote-aware
' VELVODOR_String_GetValueFromDelimitedString.
Imports System.IO

Partial Public Class clsConvert_XML2AFP

    '^helpers for drawing elements   ('for drawing various objects in the XML document...
    Private Sub JDXobj_ToAFPstream_WrapSimpleText_GetLineArray(ByVal txtString As String, ByRef txtAFPfont As VELVODOR_AFPfont, ByRef retLines() As String, ByRef retLineCount As Integer, ByVal wrapWidth_Pixels As Integer, Optional ByVal widthFirstLine As Integer = -1)
        ' Splits txtString into lines no wider than wrapWidth_Pixels, summing each character's
        ' Increment from the font. Only the first line uses widthFirstLine, and a value below 1
        ' falls back to the normal wrap width.
        If widthFirstLine < 1 Then widthFirstLine = wrapWidth_Pixels
        Dim charVal As Integer
        Dim currCharCspace As Integer
        Dim currCharIncrement As Integer
        Dim startPos As Integer
        Dim scanPos As Integer
        Dim currLineStr As String
        Dim currLineWidth As Integer

        ' Empty input still yields a one-element array with retLineCount 1, so callers get at
        ' least one line to place.
        If txtString = "" Then
            ReDim retLines(0)
            retLineCount = 1
        Else
            Dim txtLen As Integer
            txtLen = Len(txtString)

            ReDim retLines(0)
            retLineCount = 0
            startPos = 1
            scanPos = 1
            currLineStr = ""
            currLineWidth = 0

            Dim currWrapWidth As Integer
            currWrapWidth = wrapWidth_Pixels
            Do
                ' Positions are 1-based. startPos marks the first character of the line being
                ' built, and scanPos is the character being measured.
                charVal = Asc(Mid(txtString, scanPos, 1))

                currCharCspace = txtAFPfont.Chars(charVal).aSpace + txtAFPfont.Chars(charVal).bSpace + txtAFPfont.Chars(charVal).cSpace
                currCharIncrement = txtAFPfont.Chars(charVal).Increment

                ' A space (Asc 32) is measured with the font's SpaceCharInc rather than its own
                ' character entry.
                If charVal = 32 Then currCharIncrement = txtAFPfont.SpaceCharInc

                ' The first-line width applies only until one line has been emitted.
                If retLineCount = 0 Then
                    currWrapWidth = widthFirstLine
                Else
                    currWrapWidth = wrapWidth_Pixels
                End If

                ' Example: increments of 20, width 100, text "abc def". The width reaches 100 at
                ' "d", which still fits because the test is strictly greater. At "e", 100 + 20 >
                ' 100, so the backward search splits off "abc" and measuring restarts at "d".
                If currLineWidth + currCharIncrement > currWrapWidth Then
                    ' Searches backwards from the overflowing character to the line start for the
                    ' rightmost space or hyphen to break at.
                    For i As Integer = scanPos To startPos Step -1
                        charVal = Asc(Mid(txtString, i, 1))
                        If charVal = 32 Then
                            ' Trailing spaces are dropped from the emitted line. For "ab  cd", the
                            ' break space found is the one at position 4, position 3 is also a
                            ' space, and the line ends at "b", giving "ab".
                            For scanPosterior As Integer = i - 1 To startPos Step -1
                                charVal = Asc(Mid(txtString, scanPosterior, 1))
                                If charVal <> 32 Then
                                    currLineStr = Mid(txtString, startPos, scanPosterior - startPos + 1)
                                    ReDim Preserve retLines(retLineCount)
                                    retLines(retLineCount) = currLineStr
                                    retLineCount = retLineCount + 1
                                    currLineWidth = 0
                                    ' scanPos is set to the break point so that the increment at
                                    ' the bottom of the loop lands on startPos. The carried-over
                                    ' characters are then measured again from width 0.
                                    scanPos = i
                                    startPos = i + 1
                                    Exit For
                                End If
                            Next
                            Exit For
                        ElseIf charVal = 45 Then  '--->assumed a "hyphen" case (Asc = 45)
                            ' A hyphen (Asc 45) stays at the end of the line it breaks, and the
                            ' next line starts right after it.
                            currLineStr = Mid(txtString, startPos, i - startPos + 1)
                            ReDim Preserve retLines(retLineCount)    '<---and save this line as a member of the retLines array, incrementing retLineCount as well
                            retLines(retLineCount) = currLineStr
                            retLineCount = retLineCount + 1
                            currLineWidth = 0
                            startPos = i + 1
                            scanPos = i  'move the startposition to the next available character following the hyphen
                            Exit For
                        End If
                    Next
                Else
                    'this char fits within the line so add it to the width
                    If scanPos = txtLen Then  '<---if the scanPos pointer is at the end of the txtString then dump whatever has yet to printed
                        ' The last character fits, so everything from startPos to the end becomes
                        ' the final line.
                        currLineStr = Mid(txtString, startPos, scanPos - startPos + 1)
                        ReDim Preserve retLines(retLineCount)
                        retLines(retLineCount) = currLineStr
                        retLineCount = retLineCount + 1
                        currLineWidth = 0
                        Exit Do
                    Else
                        ' Width accumulates only here, after a character is known to fit.
                        currLineWidth = currLineWidth + currCharIncrement  'increment the currLineWidth by the widthof the currCharIncrement measurement
                    End If
                End If
                scanPos = scanPos + 1
                ' Once the scan passes the end after a break, any text not yet emitted from
                ' startPos onward becomes the final line.
                If scanPos > txtLen Then
                    If startPos <= txtLen Then
                        ReDim Preserve retLines(retLineCount)
                        retLines(retLineCount) = Mid(txtString, startPos)
                        retLineCount = retLineCount + 1
                    End If
                    Exit Do
                End If
            Loop
        End If
    End Sub
    ''' <summary>
    ''' Sums the font Increment of each character plus txtIntercharacterAdjustment. Word spaces use
    ''' txtVarSpaceInc when it is given. The result is optionally reduced by the last character's
    ''' cSpace, and that cSpace is also returned through retLastCharCspace.
    ''' </summary>
    Private Function JDXobj_ToAFPstream_WrapSimpleText_GetTextWidth(ByVal txtString As String, ByRef txtAFPfont As VELVODOR_AFPfont, ByVal txtIntercharacterAdjustment As Integer, ByVal txtVarSpaceInc As Integer, ByVal txtAFPpageDPIx As Integer, Optional ByVal dropLastCharCspace As Boolean = False, Optional ByRef retLastCharCspace As Integer = 0) As Integer
        ' -1 is mapped to 65535, which means "no line-specific space increment", so the font's own
        ' SpaceCharInc is used.
        If txtVarSpaceInc = -1 Then txtVarSpaceInc = 65535
        retLastCharCspace = 0

        Dim charVal As Integer
        If txtString = "" Then
            JDXobj_ToAFPstream_WrapSimpleText_GetTextWidth = 0
        Else
            Dim i As Integer
            Dim txtWidth As Integer
            Dim currSpaceInc As Integer
            If txtVarSpaceInc <> 65535 Then currSpaceInc = txtVarSpaceInc Else currSpaceInc = txtAFPfont.SpaceCharInc

            Dim txtLen As Integer
            txtLen = Len(txtString)
            For i = 1 To txtLen
                charVal = Asc(Mid$(txtString, i, 1))
                ' Characters the font rejects add neither their increment nor the intercharacter
                ' adjustment.
                If txtAFPfont.CharIsValid(charVal) Then
                    If charVal <> txtAFPfont.SpaceCharVal Then
                        txtWidth = txtWidth + txtAFPfont.Chars(charVal).Increment + txtIntercharacterAdjustment
                    Else
                        txtWidth = txtWidth + currSpaceInc + txtIntercharacterAdjustment  'if word space then use variable spaceinc from the line
                    End If
                Else
                    'do nothing
                End If
            Next

            ' After the loop, charVal still holds the final character, so the cSpace removed and
            ' returned belongs to that character.
            If dropLastCharCspace Then
                txtWidth = txtWidth - txtAFPfont.Chars(charVal).cSpace
            End If
            ' Set whether or not dropLastCharCspace is requested. It stays 0 only for empty input.
            retLastCharCspace = txtAFPfont.Chars(charVal).cSpace
            ' When the font has no dpiX, the summed units are scaled by NominalVSize and the page
            ' DPI. Example: 1000 × 10 × 240 / 72000 = 33.33, which is stored as 33.
            If txtAFPfont.dpiX = 0 Then
                txtWidth = txtWidth * txtAFPfont.NominalVSize * txtAFPpageDPIx / 72000.0F
            End If

            JDXobj_ToAFPstream_WrapSimpleText_GetTextWidth = txtWidth
        End If
    End Function

    ''' <summary>
    ''' Normalizes a color string for the rectangle writer. It returns a native AFP color code as
    ''' digits, "R,G,B" for other named colors and non-gray triples, "0,0,0,K" for grays, or a
    ''' four-value string unchanged. Blank input gives "".
    ''' </summary>
    Private Function VELVODOR_String_ConvertColorStringToPTXcolorStr(ByVal inpStr As String) As String
        Dim docColor() As String
        Dim r As Integer, g As Integer, b As Integer
        Dim docColorRangeCount As Integer
        Dim retVal As String

        inpStr = UCase(Trim(inpStr))
        If inpStr = "" Then
            VELVODOR_String_ConvertColorStringToPTXcolorStr = ""
            Exit Function
        End If

        retVal = ""

        ReDim docColor(0)
        ' The comma count decides the format. Counts other than 0, 2 or 3 fall through and return
        ' "".
        docColorRangeCount = VELVODOR_String_CountOccurrences(inpStr, ",", CompareMethod.Binary)
        docColor = Split(inpStr, ",")
        Select Case docColorRangeCount
            Case 0
                Dim ndxAFPcolor As Integer = modAFP.AFP_ColorName2ColorCode(inpStr)
                ' A code of 0 is treated as "not a native AFP color name".
                If ndxAFPcolor = 0 Then  '<---color name is NOT a native AFP color, see if it is an html or other well known color
                    Dim knownColor As Color
                    Try
                        ' Color.FromName gives zero components for an unrecognized name, so
                        ' unknown names end up as "0,0,0". The Catch branch falls back to the same
                        ' black.
                        knownColor = Drawing.Color.FromName(inpStr)
                        r = knownColor.R
                        g = knownColor.G
                        b = knownColor.B
                    Catch ex As Exception
                        r = 0
                        g = 0
                        b = 0
                    End Try
                    retVal = r & "," & g & "," & b
                Else
                    ' The numeric code is stored as its digits. JDXobj_ToAFPstream_AddPage_Rect
                    ' later reads it back with Val.
                    retVal = ndxAFPcolor   '<---assumed to be a native AFP color name
                End If
            Case 2
                ' CByte rounds the Val result, and a component outside 0–255 raises an
                ' OverflowException that is not caught here.
                r = CByte(Val(Trim(docColor(0))))
                g = CByte(Val(Trim(docColor(1))))
                b = CByte(Val(Trim(docColor(2))))

                ' Equal components become a K-only four-value string with K = 255 − r. For
                ' example, "128,128,128" gives "0,0,0,127", white gives K 0 and black gives K 255.
                If r = g And g = b Then
                    retVal = "0,0,0," & 255 - r
                Else
                    retVal = inpStr
                End If
            Case 3
                ' Four values pass through exactly as trimmed and upper-cased.
                retVal = inpStr '<---assumed to be a color mix string (c, m, y, k values, 0-255 range, NO 0.00-1.00 range support yet)
        End Select

        VELVODOR_String_ConvertColorStringToPTXcolorStr = retVal
    End Function

    ''' <summary>
    ''' Returns the numeric value of inputValue, or currValue when inputValue is blank or only
    ''' whitespace.
    ''' </summary>
    Private Function VELVODOR_String_GetValueOrCurrent(ByVal inputValue As String, ByVal currValue As Double) As Double
        Dim retVal As Double
        retVal = 0.0
        If Trim(inputValue) = "" Then
            retVal = currValue
        Else
            ' Val reads only a leading number and uses a period as the decimal separator. "1.5in"
            ' gives 1.5, and non-numeric text gives 0.
            retVal = Val(Trim(inputValue))
        End If
        VELVODOR_String_GetValueOrCurrent = retVal
    End Function


    ''' <summary>
    ''' Resolves the rectangle's position and fill color, then writes BPT, rectangle and EPT records
    ''' for each repeat at the tracked stream position. Unless it is a frame, it adds four border
    ''' strips. At the end, the class's current X/Y is left just past the last repeat.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_Rect(ByRef x2aPage As VELVODOR_Page, ByRef x2aRect As VELVODOR_Rect, ByVal rectIsFrame As Boolean, Optional ByVal disableWrite As Boolean = False)
        Dim docColor As String
        Dim currX_Inches As Double, currY_Inches As Double
        Dim repeat As Boolean
        Dim loopX As Integer
        Dim tagR As Byte, tagG As Byte, tagB As Byte, tagK As Byte
        Dim pageX1 As Integer, pageY1 As Integer, pageX2 As Integer, pageY2 As Integer
        Dim currRepeatCount As Integer
        Dim currRepeatXinc As Double, currRepeatYinc As Double
        Dim docColorRangeCount As Integer
        Dim WriteString As String = ""
        Dim tmpBuff(0) As Byte
        Dim lenBuff As Integer = 0
        Dim tmpColor() As String
        Dim ndxAFPcolor As Integer

        docColorRangeCount = 0
        ReDim tmpColor(0)

        ' Blank coordinates take the class's current position. The resolved values are written
        ' back into the ByRef rect so the caller sees them.
        currX_Inches = VELVODOR_String_GetValueOrCurrent(x2aRect.rectX_Inches, XMLtoAFP_CurrX_Inches)
        currY_Inches = VELVODOR_String_GetValueOrCurrent(x2aRect.rectY_Inches, XMLtoAFP_CurrY_Inches)
        x2aRect.rectX_Inches = currX_Inches 'set the x2arect to the current val (this should be inited when the object is intialized but maybe not properly)
        x2aRect.rectY_Inches = currY_Inches 'set the x2arect to the current val (this should be inited when the object is intialized but maybe not properly)

        currRepeatCount = x2aRect.rectRepeatCount
        currRepeatXinc = x2aRect.rectRepeatXinc_Inches
        currRepeatYinc = x2aRect.rectRepeatYinc_Inches

        docColor = XMLtoAFP_CurrDrawColor
        ' An empty fill color inherits the current draw color, and the chosen color is stored back
        ' on the rect.
        If Trim(x2aRect.rectFillColor) <> "" Then
            docColor = x2aRect.rectFillColor
        End If
        x2aRect.rectFillColor = docColor

        ' With disableWrite set, only the resolution above happens. Nothing is written and the
        ' current X/Y is not advanced.
        If disableWrite Then Exit Sub

        ' After conversion, 0 commas means a native color code, 2 means RGB and 3 means CMYK. Each
        ' selects a different record builder below.
        docColor = VELVODOR_String_ConvertColorStringToPTXcolorStr(docColor)
        docColorRangeCount = VELVODOR_String_CountOccurrences(docColor, ",", CompareMethod.Binary)
        tmpColor = Split(docColor, ",")

        repeat = True
        ' The fill is drawn only for frames or fill-enabled rects. Borders below are drawn even
        ' when the fill is skipped.
        If Not rectIsFrame And x2aRect.rectFillEnabled = False Then repeat = False
        ' The bounds are inclusive, so rectRepeatCount 0 draws once. Example: count 2, X increment
        ' 1.0, start 0.5 draws at 0.5, 1.5 and 2.5 and leaves the current X at 3.5.
        For loopX = 0 To currRepeatCount
            pageX1 = (currX_Inches * x2aPage.pageDPIx)
            pageY1 = currY_Inches * x2aPage.pageDPIy
            ' The far edge is the last pixel inside the rect. Example: x 1.0, width 0.5, 300 DPI
            ' gives X1 300 and X2 449, which is 150 pixels.
            pageX2 = CInt((currX_Inches + x2aRect.rectWidth_Inches) * x2aPage.pageDPIx) - 1
            pageY2 = CInt((currY_Inches + x2aRect.rectHeight_Inches) * x2aPage.pageDPIy) - 1

            If repeat Then
                If Not disableWrite Then
                    ' Each write first seeks to the tracked position, then advances it by the
                    ' bytes written. Other writers sharing the stream continue from the same
                    ' offset.
                    XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
                    ' Every rectangle is bracketed by its own BPT and EPT pair.
                    WriteString = modAFP.AFP_BuildBPTstring("")
                    ArrayB_FromString(WriteString, tmpBuff, lenBuff)
                    XMLtoAFP_CurrTempAFPstream.Write(tmpBuff, 0, lenBuff)
                    XMLtoAFP_CurrTempAFPstreamPos += lenBuff
                End If

                Select Case docColorRangeCount
                    Case 0
                        ndxAFPcolor = modAFP.AFP_ColorName2ColorCode(docColor)
                        If Not disableWrite Then
                            XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
                            ' docColor holds the native code's digits here, so Val turns it back
                            ' into the number.
                            WriteString = modAFP.AFP_BuildPTXstring_Rect_MODCA(pageX1, pageY1, pageX2, pageY2, Val(docColor))
                            ArrayB_FromString(WriteString, tmpBuff, lenBuff)
                            XMLtoAFP_CurrTempAFPstream.Write(tmpBuff, 0, lenBuff)
                            XMLtoAFP_CurrTempAFPstreamPos += lenBuff
                        End If

                    Case 2  'simple handler
                        ' Val results are narrowed into the Byte tag variables.
                        tagR = Val(Trim(tmpColor(0)))
                        tagG = Val(Trim(tmpColor(1)))
                        tagB = Val(Trim(tmpColor(2)))
                        If Not disableWrite Then
                            XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
                            WriteString = modAFP.AFP_BuildPTXstring_Rect_RGB(pageX1, pageY1, pageX2, pageY2, tagR, tagG, tagB)
                            ArrayB_FromString(WriteString, tmpBuff, lenBuff)
                            XMLtoAFP_CurrTempAFPstream.Write(tmpBuff, 0, lenBuff)
                            XMLtoAFP_CurrTempAFPstreamPos += lenBuff
                        End If

                    Case 3  'simple handler
                        tagR = Val(Trim(tmpColor(0)))
                        tagG = Val(Trim(tmpColor(1)))
                        tagB = Val(Trim(tmpColor(2)))
                        ' The fourth value is K, completing a CMYK record.
                        tagK = Val(Trim(tmpColor(3)))
                        If Not disableWrite Then
                            XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
                            WriteString = modAFP.AFP_BuildPTXstring_Rect_CMYK(pageX1, pageY1, pageX2, pageY2, tagR, tagG, tagB, tagK)
                            ArrayB_FromString(WriteString, tmpBuff, lenBuff)
                            XMLtoAFP_CurrTempAFPstream.Write(tmpBuff, 0, lenBuff)
                            XMLtoAFP_CurrTempAFPstreamPos += lenBuff
                        End If

                End Select

                If Not disableWrite Then
                    XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos
                    WriteString = modAFP.AFP_BuildEPTstring("")
                    ArrayB_FromString(WriteString, tmpBuff, lenBuff)
                    XMLtoAFP_CurrTempAFPstream.Write(tmpBuff, 0, lenBuff)
                    XMLtoAFP_CurrTempAFPstreamPos += lenBuff
                End If

            End If

            If Not rectIsFrame Then
                ' A border needs both a non-zero width and a color. Each side is drawn as a
                ' separate frame rectangle in the border color.
                If x2aRect.rectBorderWidth_Inches <> 0 And x2aRect.rectBorderColor <> "" Then
                    'draw the called border here
                    Dim x2aTempRect As VELVODOR_Rect
                    'top border
                    x2aTempRect = Nothing
                    x2aTempRect.rectFillColor = x2aRect.rectBorderColor
                    ' Str formats with a period decimal separator, which Val inside
                    ' VELVODOR_String_GetValueOrCurrent reads back unchanged in the recursive
                    ' call.
                    x2aTempRect.rectX_Inches = Str(currX_Inches)
                    x2aTempRect.rectY_Inches = Str(currY_Inches)
                    x2aTempRect.rectHeight_Inches = x2aRect.rectBorderWidth_Inches
                    x2aTempRect.rectWidth_Inches = x2aRect.rectWidth_Inches
                    ' The recursive frame call always fills, draws no borders of its own and runs
                    ' one pass because its repeat count is reset. It also resets the class's
                    ' current X/Y, but this call's own assignment after the loop overwrites that.
                    JDXobj_ToAFPstream_AddPage_Rect(x2aPage, x2aTempRect, True, disableWrite)

                    'bottom border
                    x2aTempRect = Nothing
                    x2aTempRect.rectFillColor = x2aRect.rectBorderColor
                    x2aTempRect.rectX_Inches = Str(currX_Inches)
                    ' The bottom strip sits one border width above the bottom edge. Example: y
                    ' 2.0, height 1.0, border 0.1 gives 2.9.
                    x2aTempRect.rectY_Inches = Str(currY_Inches + x2aRect.rectHeight_Inches - x2aRect.rectBorderWidth_Inches)
                    x2aTempRect.rectHeight_Inches = x2aRect.rectBorderWidth_Inches
                    x2aTempRect.rectWidth_Inches = x2aRect.rectWidth_Inches
                    JDXobj_ToAFPstream_AddPage_Rect(x2aPage, x2aTempRect, True, disableWrite)

                    'left border
                    x2aTempRect = Nothing
                    x2aTempRect.rectFillColor = x2aRect.rectBorderColor
                    x2aTempRect.rectX_Inches = Str(currX_Inches)
                    x2aTempRect.rectY_Inches = Str(currY_Inches)
                    x2aTempRect.rectHeight_Inches = x2aRect.rectHeight_Inches
                    x2aTempRect.rectWidth_Inches = x2aRect.rectBorderWidth_Inches
                    JDXobj_ToAFPstream_AddPage_Rect(x2aPage, x2aTempRect, True, disableWrite)

                    'right border
                    x2aTempRect = Nothing
                    x2aTempRect.rectFillColor = x2aRect.rectBorderColor
                    ' The right strip starts one border width left of the right edge, so it stays
                    ' inside the rect's width.
                    x2aTempRect.rectX_Inches = Str(currX_Inches + x2aRect.rectWidth_Inches - x2aRect.rectBorderWidth_Inches)
                    x2aTempRect.rectY_Inches = Str(currY_Inches)
                    x2aTempRect.rectHeight_Inches = x2aRect.rectHeight_Inches
                    x2aTempRect.rectWidth_Inches = x2aRect.rectBorderWidth_Inches
                    JDXobj_ToAFPstream_AddPage_Rect(x2aPage, x2aTempRect, True, disableWrite)
                End If
            End If

            ' The next repeat is offset by the repeat increments. Both axes may move at once.
            currX_Inches = currX_Inches + currRepeatXinc
            currY_Inches = currY_Inches + currRepeatYinc
        Next
        ' Leaves the current position at start + (count + 1) × increment for the next element that
        ' omits coordinates.
        XMLtoAFP_CurrX_Inches = currX_Inches
        XMLtoAFP_CurrY_Inches = currY_Inches
    End Sub

    ''' <summary>
    ''' Splits a line into tokens on spaces, ignoring spaces inside double quotes, then splits each
    ''' token on commas. Example: "POS 1.5,2 ; note" gives "POS", "1.5", "2".
    ''' </summary>
    Private Sub VELVODOR_String_SeparateParameters(ByVal inpLine As String, ByRef retParams() As String, ByRef retParamCount As Integer)
        ' Padding "=" with spaces makes "x=1" produce the three tokens "x", "=" and "1".
        inpLine = Replace(inpLine, "=", " = ")  'separate any possible params that use an = string inside them as a separator
        Dim i As Integer, j As Integer
        Dim currParamStr As String = ""
        Dim currSubparamStr As String = ""
        Dim dummyRetValStartPos As Integer
        Dim dummyRetValLen As Integer
        retParamCount = 0  'init the retparamcount variable in the calling proc
        ' At most 50 space-separated tokens are read. Requests past the last token come back empty
        ' and are skipped by the emptiness check.
        For i = 1 To 50
            currParamStr = VELVODOR_String_GetValueFromDelimitedString(inpLine, " ", i, True, dummyRetValStartPos, dummyRetValLen)
            If dummyRetValStartPos = -1 Then Exit For
            ' A token starting with ";" ends the line, so trailing remarks are dropped.
            If Left(currParamStr, 1) = ";" Then Exit For '<---this is to strip off trailing ";" remarks
            'at this point we should see if the retCurrParamStr includes a "," subdelimited set of params
            'if it to, then split it up into the retParams() array
            'if does not, then add the single arg to the retParams() array
            If currParamStr <> "" Then
                ' Each token is split on commas, up to 50 pieces. Empty pieces from doubled commas
                ' or spaces are not added.
                For j = 1 To 50
                    currSubparamStr = VELVODOR_String_GetValueFromDelimitedString(currParamStr, ",", j, True, dummyRetValStartPos, dummyRetValLen)
                    If dummyRetValStartPos = -1 Then Exit For
                    If currSubparamStr <> "" Then
                        ' The array is grown one slot at a time, and only the first retParamCount
                        ' entries belong to this call.
                        ReDim Preserve retParams(retParamCount)
                        retParams(retParamCount) = currSubparamStr
                        retParamCount = retParamCount + 1
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the ValueNumber-th (1-based) field of StringToScan split on DelimiterString. It can
    ''' skip delimiters that fall inside double quotes, and the quotes stay in the returned text. It
    ''' also reports the field's start position and length.
    ''' </summary>
    Private Function VELVODOR_String_GetValueFromDelimitedString(ByVal StringToScan As String, ByVal DelimiterString As String, ByVal ValueNumber As Integer, ByVal IgnoreDelimiterWithinQuotes As Boolean, ByRef retValStartPos As Integer, ByRef retValLen As Integer) As String
        'note this new version adds a new option to enable or disable the internal checking for an odd-numbered "wrapping" case with Dquotes (ignores delimiters within quotes)
        Dim DelimiterCount As Integer
        Dim StartPos As Integer
        Dim DelimiterLen As Integer
        Dim RetVal As String
        Dim currCharPos As Integer
        Dim blnValidDelimiter As Boolean
        Dim DelimiterPos As Integer
        Dim DQcount As Integer

        RetVal = ""
        DelimiterCount = 0
        StartPos = 0

        DelimiterLen = Len(DelimiterString)

        ' Appending a trailing delimiter ensures the last field is terminated like the others.
        If Right(StringToScan, DelimiterLen) <> DelimiterString Then
            StringToScan = StringToScan & DelimiterString
        End If

        Do
            ' DelimiterPos starts at 0, so the first search begins at position 1.
            DelimiterPos = InStr(DelimiterPos + 1, StringToScan, DelimiterString, CompareMethod.Binary)
            If DelimiterPos Then
                blnValidDelimiter = True
                If IgnoreDelimiterWithinQuotes = True Then
                    DQcount = 0
                    'count to the delimiterpos, checking for [if DQcount is even, then a character is NOT withing quotes];
                    ' [if DQcount is odd, then we are within quotes and this delimiter is NOT valid and should be skipped over]
                    For currCharPos = 1 To DelimiterPos
                        ' An odd count of double quotes up to this delimiter means it lies inside
                        ' a quoted span.
                        If Mid(StringToScan, currCharPos, 1) = """" Then
                            DQcount = DQcount + 1
                        End If
                    Next
                    If DQcount Mod 2 = 0 Then
                        'this delimiter is OK becuase count is even NO wrapping DQ is present
                        DelimiterCount = DelimiterCount + 1
                    Else
                        'this delimiter will be ignored because count is odd which means that
                        ' at this current char position, there is an ODD # of DQ which means
                        ' this delimiter is INSIDE a "wrapping" DQ and therefore cannot be a separation character
                        blnValidDelimiter = False
                    End If
                Else
                    DelimiterCount = DelimiterCount + 1
                End If

                If DelimiterCount = ValueNumber Then
                    'this is the start position of the string
                    'and the end of this being built up is the position of the
                    'next occurence of the string
                    RetVal = Mid(StringToScan, StartPos + 1, DelimiterPos - (StartPos + 1))
                    Exit Do
                Else
                    If blnValidDelimiter Then
                        ' StartPos points at the delimiter's last character, so the next field
                        ' begins at StartPos + 1. Consecutive delimiters therefore yield empty
                        ' fields.
                        StartPos = DelimiterPos + (DelimiterLen - 1)
                    End If
                End If
            Else
                Exit Do
            End If
        Loop

        ' When the field is not found, InStr has returned 0 and the result stays empty, so
        ' retValLen comes out negative.
        retValStartPos = StartPos + 1
        retValLen = (DelimiterPos - (StartPos + 1))

        VELVODOR_String_GetValueFromDelimitedString = RetVal
    End Function
    ''' <summary>
    ''' Counts occurrences of findStr in searchStr using the given comparison method.
    ''' </summary>
    Private Function VELVODOR_String_CountOccurrences(ByVal searchStr As String, ByVal findStr As String, ByVal compMethod As CompareMethod) As Integer
        Dim instrPos As Integer
        Dim scanStartPos As Integer
        Dim retVal As Integer

        scanStartPos = 0
        instrPos = 0
        retVal = 0

        Do
            instrPos = InStr(scanStartPos + 1, searchStr, findStr, compMethod)
            If instrPos > 0 Then
                retVal = retVal + 1
                ' The next search starts one character after the match, so multi-character matches
                ' may overlap. For example, "aa" is counted twice in "aaa".
                scanStartPos = instrPos
            Else
                Exit Do
            End If
        Loop

        VELVODOR_String_CountOccurrences = retVal
    End Function

End Class
