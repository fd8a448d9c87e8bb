' Turns presentation-code command lines into changes to the converter's shared state (current X/Y
' position in inches, text orientation, presentation variables and the temporary AFP output
' stream), and wraps presentation text into measured lines. Every command handler parses the same
' way: the text after the first space is trimmed and split by VELVODOR_String_SeparateParameters.
' APPEND, LENGTH, LOCATE and CONVERT do not store results themselves; they build a
' "destination=value" line and pass it to ASSIGN, which substitutes variables, reduces the
' expression and stores it. The drawing commands build a rectangle from the current position and
' draw color, hand it to JDXobj_ToAFPstream_AddPage_Rect, and then move the current position past
' what they drew, so later commands depend on the order in which earlier ones ran. Text wrapping
' runs in three steps: split the string into words, measure them, then pack them into lines
' against per-line widths and tab stops.
Option Strict Off
Option Explicit On

Partial Public Class clsConvert_XML2AFP


    ''' <summary>
    ''' Packs the measured words into lines, in pixels at pageDPIx. It resolves each tab word's
    ''' width against the tab stops, starts a new line on a CR/LF word or when a word would go past
    ''' the line width, and then trims leading and trailing space words from each line and
    ''' recomputes its width, space count and tallest word height. Words are copied into the lines,
    ''' so x2aWords only changes where a tab width is rewritten.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_PresTextToJDXwrap_AssembleX2Alines( _
                ByRef x2aWords() As VELVODOR_WrapWord, _
                ByRef x2aWordCount As Integer, _
                ByRef x2aLines() As VELVODOR_WrapLine, _
                ByRef x2aLineCount As Integer, _
                ByVal pageDPIx As Integer, _
                ByRef lineWidths_Inches() As Double, _
                ByVal lineWidthCount As Integer, _
                ByRef tabPositions_Inches() As Double, _
                ByRef tabAlignments() As String, _
                ByVal tabCount As Integer)
        Dim xl As Integer
        Dim xw As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        Dim x2aLineWidth As Integer
        Dim i_lineWidth_inches As Double
        Dim x2aLineNum As Integer
        Dim wordWidth As Integer
        Dim lineWidth As Integer
        Dim lineWidth_noSpaces As Integer
        Dim lineSpaceCount As Integer
        Dim maxHeight As Double
        Dim alignFlag As String

        x2aLineCount = 0
        ' Each word can advance the line number by at most one, so the highest line index
        ' reachable is x2aWordCount, which is the upper bound set here.
        ReDim x2aLines(x2aWordCount)
        x2aLineNum = 0 '-start with line #1
        maxHeight = 0#

        'Clear line 1
        lineWidth = 0
        lineWidth_noSpaces = 0

        For xw = 0 To x2aWordCount - 1
            ' Each of the first lineWidthCount lines loads its own width. From line lineWidthCount
            ' on, x2aLineWidth keeps the width loaded for the line before it.
            If (x2aLineNum < lineWidthCount) Then
                i_lineWidth_inches = lineWidths_Inches(x2aLineNum)
                ' Assigning the Double to an Integer rounds it, e.g. 6.5 inches at 300 DPI gives
                ' 1950 pixels.
                x2aLineWidth = i_lineWidth_inches * pageDPIx
            End If

            '-- if word is tab, determine width
            If (x2aWords(xw).wordIsTab = True) Then
                wordWidth = 0
                ' Finds the first tab stop to the right of the text placed so far. The tab's width
                ' is the gap to that stop: a stop at 2.0 inches at 300 DPI is 600 pixels, so with
                ' 450 pixels on the line the gap is 150. If no stop lies beyond the line, the gap
                ' stays 0 and the tab keeps its own measured width.
                For j = 0 To tabCount - 1
                    If (tabPositions_Inches(j) * pageDPIx > lineWidth) Then
                        wordWidth = CInt(tabPositions_Inches(j) * pageDPIx) - lineWidth
                        Exit For
                    End If
                Next j
                ' A positive gap means the loop above exited early, so j still indexes the
                ' matching stop. An alignment other than L, R or C leaves the tab's measured width
                ' unchanged.
                If (wordWidth > 0) Then
                    alignFlag = UCase(tabAlignments(j))
                    If (alignFlag = "L") Then
                        '-left-aligned
                        x2aWords(xw).wordWidth_Pixels = wordWidth


                    ElseIf (alignFlag = "R") Then
                        '-right-aligned
                        k = 0
                        ' Adds up the widths of the words that follow, up to the next tab or
                        ' CR/LF. The tab is then shortened by that total so the text ends at the
                        ' stop: a 150-pixel gap with 100 pixels of text gives a 50-pixel tab.
                        For i = xw + 1 To x2aWordCount - 1
                            If (x2aWords(i).wordIsTab = True) Then Exit For
                            If (x2aWords(i).wordIsCRLF = True) Then Exit For
                            k = k + x2aWords(i).wordWidth_Pixels
                            If (k > wordWidth) Then
                                k = 0 '-beyond limit
                                Exit For
                            End If
                        Next i
                        ' When the text is wider than the gap, k was reset to 0, so the tab
                        ' reaches the stop and the text starts there instead.
                        x2aWords(xw).wordWidth_Pixels = wordWidth - k

                    ElseIf (alignFlag = "C") Then
                        '-centered
                        k = 0
                        ' Centered text is allowed up to twice the gap, because only half of its
                        ' width is taken from the tab.
                        For i = xw + 1 To x2aWordCount - 1
                            If (x2aWords(i).wordIsTab = True) Then Exit For
                            If (x2aWords(i).wordIsCRLF = True) Then Exit For
                            k = k + x2aWords(i).wordWidth_Pixels
                            If (k > wordWidth * 2) Then
                                k = 0 '-beyond limit
                                Exit For
                            End If
                        Next i
                        ' Half of the following text is subtracted with integer division, e.g. a
                        ' 150-pixel gap with 120 pixels of text gives 150 - 60 = 90.
                        x2aWords(xw).wordWidth_Pixels = wordWidth - (k \ 2)

                    End If

                End If
            End If

            '-- end line if CR/LF
            If (x2aWords(xw).wordIsCRLF = True) Then
                ' A CR/LF always starts a new line, whatever the width. The CR/LF word is written
                ' into slot 0 of the new line, but the count is reset to 0 below, so it is not
                ' counted and the next word placed on the line overwrites it.
                x2aLineNum = x2aLineNum + 1
                lineWidth = 0
                ReDim Preserve x2aLines(x2aLineNum).wrapWords(x2aLines(x2aLineNum).wrapWordCount)
                With x2aLines(x2aLineNum)
                    .wrapWords(.wrapWordCount) = x2aWords(xw)
                End With

                'Clear line 2
                lineWidth = 0
                lineWidth_noSpaces = 0
                x2aLines(x2aLineNum).wrapLineWidth_Pixels = 0
                x2aLines(x2aLineNum).wrapLineWidth_Pixels_NoSpaces = 0
                x2aLines(x2aLineNum).wrapWordCount = 0

            Else
                '-- if word would overlcow line, end the line and start a new one
                If (lineWidth + x2aWords(xw).wordWidth_Pixels > x2aLineWidth) Then
                    '-use x2aLineWidth

                    x2aLineNum = x2aLineNum + 1
                    ' The break does not check whether the current line already holds words. A
                    ' word wider than the whole width therefore moves to a fresh line and is then
                    ' placed there without a second check, so it sits alone on a line wider than
                    ' the limit.
                    x2aLines(x2aLineNum).wrapWordCount = 0
                    lineWidth = 0
                    lineWidth_noSpaces = 0

                End If
                '-- on each time assign a word to a line, increase length of wrap line word
                ReDim Preserve x2aLines(x2aLineNum).wrapWords(x2aLines(x2aLineNum).wrapWordCount)
                ' The word array grows by one per word, so its upper bound equals the count before
                ' the increment below.
                With x2aLines(x2aLineNum)
                    .wrapWords(.wrapWordCount) = x2aWords(xw)
                End With

                '-- add word width to line width
                lineWidth = lineWidth + x2aWords(xw).wordWidth_Pixels
                ' Space words add to the full width but not to the no-space width.
                If (x2aWords(xw).wordIsSpace = False) Then
                    lineWidth_noSpaces = lineWidth_noSpaces + x2aWords(xw).wordWidth_Pixels
                End If
                ' The running totals are stored after every word, so a line's widths are already
                ' current when a break or CR/LF leaves it.
                x2aLines(x2aLineNum).wrapLineWidth_Pixels = lineWidth
                x2aLines(x2aLineNum).wrapLineWidth_Pixels_NoSpaces = lineWidth_noSpaces

                x2aLines(x2aLineNum).wrapWordCount = x2aLines(x2aLineNum).wrapWordCount + 1

            End If

        Next

        ' Drops the unused line slots reserved earlier; the count is the last used index plus one.
        ReDim Preserve x2aLines(x2aLineNum)
        x2aLineCount = x2aLineNum + 1

        '-- remove leading spaces and trailing spaces from each line
        For xl = 0 To x2aLineCount - 1
            '-- remove trailing words until line does not end in a space
JDXobj_ToAFPstream_JDXline_RemoveTrailingSpaces:
            ' An empty line goes straight to the recalculation, which gives it zero width, zero
            ' spaces and zero height.
            If (x2aLines(xl).wrapWordCount = 0) Then GoTo VELVODOR_Line_RemoveSpacesNext

            ' Trailing spaces are removed by lowering the count only, and the loop repeats until
            ' the last counted word is not a space. Because this runs first, a line of nothing but
            ' spaces is emptied here and the leading loop does nothing for it.
            If (x2aLines(xl).wrapWords(x2aLines(xl).wrapWordCount - 1).wordIsSpace = True) Then
                x2aLines(xl).wrapWordCount = x2aLines(xl).wrapWordCount - 1
                GoTo JDXobj_ToAFPstream_JDXline_RemoveTrailingSpaces
            End If

            '-- remove leading words until line does not begin with a space
            Do While (x2aLines(xl).wrapWordCount > 0)
                ' Leading spaces are removed by shifting every remaining word one slot left.
                If (x2aLines(xl).wrapWords(0).wordIsSpace = True) Then
                    For xw = 1 To x2aLines(xl).wrapWordCount - 1
                        x2aLines(xl).wrapWords(xw - 1) = x2aLines(xl).wrapWords(xw)
                    Next xw
                    x2aLines(xl).wrapWordCount = x2aLines(xl).wrapWordCount - 1
                Else
                    Exit Do
                End If
            Loop

            '--- recalculate line width and max height
VELVODOR_Line_RemoveSpacesNext:
            ' The full width is rebuilt from the words that are left, including the inner spaces.
            ' The no-space width is not recomputed, but trimming removes only space words, so the
            ' value stored while packing still holds.
            lineWidth = 0
            lineWidth_noSpaces = 0
            maxHeight = 0#
            lineSpaceCount = 0
            ' Counts the inner spaces and finds the tallest word in points; a line with no words
            ' gets 0 for both.
            For xw = 0 To x2aLines(xl).wrapWordCount - 1
                If (x2aLines(xl).wrapWords(xw).wordIsSpace = True) Then lineSpaceCount = lineSpaceCount + 1
                If (x2aLines(xl).wrapWords(xw).wordHeight_Points > maxHeight) Then
                    maxHeight = x2aLines(xl).wrapWords(xw).wordHeight_Points
                End If
                lineWidth = lineWidth + x2aLines(xl).wrapWords(xw).wordWidth_Pixels
            Next xw
            ' Inner spaces are the only ones left after trimming.
            x2aLines(xl).wrapLineSpaceCount = lineSpaceCount
            x2aLines(xl).wrapLineWidth_Pixels = lineWidth
            x2aLines(xl).wrapLineMaxHeight_Points = maxHeight


        Next xl



    End Sub
    ''' <summary>
    ''' Wraps a text string into retWrap by splitting it into words, measuring the words at
    ''' pageDPIx, and then packing them into lines using the given widths and tab stops.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_PresTextToJDXwrap( _
                ByVal inpString As String, _
                ByVal pageDPIx As Integer, _
                ByRef retWrap As VELVODOR_WrapBlock, _
                ByRef wrapWidths_Inches() As Double, _
                ByVal wrapWidthCount As Integer, _
                ByRef tabPositions_Inches() As Double, _
                ByRef tabAlignments() As String, _
                ByVal tabCount As Integer)

        ' The arrays are declared with one slot so each one exists before it is passed ByRef to
        ' the steps that fill and resize it.
        Dim x2aSrcWords(0) As String
        Dim x2aSrcWordCount As Integer

        Call JDXobj_ToAFPstream_PresTextToJDXwrap_SeparateWordsSTR(inpString, x2aSrcWords, x2aSrcWordCount)

        Dim x2aWords(0) As VELVODOR_WrapWord
        Dim x2aWordCount As Integer

        Call JDXobj_ToAFPstream_PresTextToJDXwrap_AssembleX2Awords(x2aSrcWords, x2aSrcWordCount, pageDPIx, x2aWords, x2aWordCount)

        Dim x2aLines(0) As VELVODOR_WrapLine
        Dim x2aLineCount As Integer

        Call JDXobj_ToAFPstream_PresTextToJDXwrap_AssembleX2Alines(x2aWords, x2aWordCount, x2aLines, x2aLineCount, pageDPIx, wrapWidths_Inches, wrapWidthCount, tabPositions_Inches, tabAlignments, tabCount)

        ' An array is a reference type, so retWrap takes the same line array that was just built.
        retWrap.wrapLines = x2aLines
        retWrap.wrapLineCount = x2aLineCount

    End Sub
    ''' <summary>
    ''' Sets the current text orientation from the first parameter. Val reads the leading number and
    ''' gives 0 when there is none; the orientation is later used by SETXY when it writes text.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_ORIENTTEXT( _
                ByVal presCodeLine As String, _
                ByRef x2aPresCode As VELVODOR_PresCodeBlock)

        Dim x2aSpacePos As Integer
        Dim x2aValue As String
        Dim x2aParams(0) As String
        Dim x2aParamCount As Integer

        ' InStr returns 0 when there is no space, so Mid then starts at character 1 and the whole
        ' line is treated as the parameter text.
        x2aSpacePos = InStr(1, presCodeLine, " ")
        x2aValue = Trim(Mid(presCodeLine, x2aSpacePos + 1))
        Call VELVODOR_String_SeparateParameters(x2aValue, x2aParams, x2aParamCount)

        '-- get value
        XMLtoAFP_CurrTextOrientationIL = Val(x2aParams(0))
    End Sub
    ''' <summary>
    ''' Chooses a medium map for the page. Only a two-parameter line whose second parameter is 'F'
    ''' or 'S' (single quotes included, any case) takes effect.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_LITREC( _
                ByVal presCodeLine As String, _
                ByRef x2aPresCode As VELVODOR_PresCodeBlock, _
                ByRef x2aPage As VELVODOR_Page)


        Dim x2aSpacePos As Integer
        Dim x2aValue As String
        Dim x2aParams(0) As String
        Dim x2aParamCount As Integer
        Dim x2aMedia1 As String
        Dim x2aMedia2 As String

        x2aSpacePos = InStr(1, presCodeLine, " ")
        x2aValue = Trim(Mid(presCodeLine, x2aSpacePos + 1))
        Call VELVODOR_String_SeparateParameters(x2aValue, x2aParams, x2aParamCount)

        ' The second parameter can match only one of the two tests, so at most one medium map is
        ' set per line.
        If (x2aParamCount = 2) Then
            '--- if entry has form <mm-to-use> 'F' then write to output
            If (UCase(Trim(x2aParams(1))) = "'F'") Then
                x2aMedia1 = x2aParams(0)
                x2aMedia1 = Replace(x2aMedia1, """", "")
                ' Double quotes are removed and the first character is replaced by N, e.g. "A5"
                ' becomes N5, before the name is set on the page.
                x2aMedia1 = "N" & Mid(x2aMedia1, 2)
                Call JDXstream_ToJDXobj_ReadDoc_Page_SetMediumMap(x2aPage, x2aMedia1)

            End If

            '--- if entry has form <mm-to-use> 'S' then write to output
            If (UCase(Trim(x2aParams(1))) = "'S'") Then
                x2aMedia2 = x2aParams(0)
                x2aMedia2 = Replace(x2aMedia2, """", "")
                x2aMedia2 = "N" & Mid(x2aMedia2, 2)
                Call JDXstream_ToJDXobj_ReadDoc_Page_SetMediumMap(x2aPage, x2aMedia2)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Assigns a value to a presentation variable, or to the current X or Y position. The text
    ''' after the name has variables substituted in, is reduced as an expression, and then stored as
    ''' a string, or as a number for the position.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_ASSIGN( _
                ByVal presCodeLine As String)

        'fixes 9301-01
        presCodeLine = Replace(presCodeLine, "=", " = ")

        Dim x2aSpacePos As Integer
        Dim x2aVariable As String
        Dim x2aValue As String
        Dim x2aParams(0) As String
        Dim x2aParamCount As Integer
        Dim x2aPresVar As Integer
        Dim x2aIndex As Integer

        ' Spaces are placed around each = so that name=value and name = value both split at the
        ' first space into the name and the rest.
        x2aSpacePos = InStr(1, presCodeLine, " ")
        x2aValue = Trim(Mid(presCodeLine, x2aSpacePos + 1))
        ' Variables are replaced before the split, so references inside the value are resolved to
        ' their current values.
        x2aValue = VELVODOR_String_ReplacePresVars(x2aValue)
        Call VELVODOR_String_SeparateParameters(x2aValue, x2aParams, x2aParamCount)

        ' A line that contains = has a space after the padding step, so the name is the text
        ' before it.
        x2aVariable = Left(presCodeLine, x2aSpacePos - 1)

        Dim x2aStrVal As String
        x2aStrVal = ""
        ' Starting at index 1 skips the first parameter, which in the usual name = value form is
        ' the = sign. The rest is rejoined with single spaces before it is reduced.
        For x2aPresVar = 1 To x2aParamCount - 1
            x2aStrVal = x2aStrVal & " " & x2aParams(x2aPresVar)
        Next x2aPresVar

        '-reduce expression
        Dim x2aRetVal As String
        x2aRetVal = ""
        x2aRetVal = VELVODOR_StringMath_ReduceExpression(x2aStrVal)

        '--- alter variable
        Select Case UCase(x2aVariable)
            ' Position names are matched in any case and set the current position in inches, which
            ' the drawing commands and SETXY read.
            Case "$XPOSITION"
                XMLtoAFP_CurrX_Inches = Val(x2aRetVal)
            Case "$YPOSITION"
                XMLtoAFP_CurrY_Inches = Val(x2aRetVal)

            Case Else
                '-locate presentation code variable or add a new one
                x2aIndex = JDXobj_ToAFPstream_FindPresCodeVariable(x2aVariable)
                ' When the lookup returns -1, nothing is stored.
                If (x2aIndex <> -1) Then
                    '-set variable
                    XMLtoAFP_FilePresVars(x2aIndex).varValue = x2aRetVal
                End If

        End Select


    End Sub
    ''' <summary>
    ''' Builds a new value for the variable named by the first parameter by joining more text onto
    ''' it, then stores it through ASSIGN.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_APPEND( _
                ByVal presCodeLine As String, _
                ByRef x2aPresCode As VELVODOR_PresCodeBlock)

        Dim x2aSpacePos As Integer
        Dim x2aValue As String
        Dim x2aParams(0) As String
        Dim x2aParamCount As Integer
        Dim x2aParam As String
        Dim x2aVariable As String
        Dim x2aAppend As String
        Dim x2aValueToAdd As String
        Dim x2aNewLine As String
        Dim x2aIndex As Integer

        x2aSpacePos = InStr(1, presCodeLine, " ")
        x2aValue = Trim(Mid(presCodeLine, x2aSpacePos + 1))
        Call VELVODOR_String_SeparateParameters(x2aValue, x2aParams, x2aParamCount)

        ' The value starts as the variable's own name, not its value. The built line reads
        ' "name=name..." and goes to ASSIGN, which passes it through VELVODOR_String_ReplacePresVars.
        x2aVariable = x2aParams(0)
        x2aAppend = ""
        x2aParam = ""
        x2aValueToAdd = ""
        Select Case (x2aParamCount)
            ' With two parameters, the second (variables replaced, outer double quotes removed) is
            ' added directly, e.g. $A "x" builds $A=$Ax.
            Case 2
                x2aParam = VELVODOR_String_ReplacePresVars(x2aParams(1))
                If (Left(x2aParam, 1) = """") Then x2aParam = Mid(x2aParam, 2)
                If (Right(x2aParam, 1) = """") Then x2aParam = Left(x2aParam, Len(x2aParam) - 1)
                x2aVariable = x2aVariable & x2aAppend & x2aParam

            ' With more than two parameters, the last one is a separator placed before each middle
            ' parameter, e.g. $A "x" "y" "-" builds $A=$A-x-y. With only one parameter, the line
            ' is just $A=$A.
            Case Is > 2
                x2aAppend = x2aParams(x2aParamCount - 1)
                If (Left(x2aAppend, 1) = """") Then x2aAppend = Mid(x2aAppend, 2)
                If (Right(x2aAppend, 1) = """") Then x2aAppend = Left(x2aAppend, Len(x2aAppend) - 1)
                For x2aIndex = 1 To x2aParamCount - 2
                    x2aParam = VELVODOR_String_ReplacePresVars(x2aParams(x2aIndex))
                    If (Left(x2aParam, 1) = """") Then x2aParam = Mid(x2aParam, 2)
                    If (Right(x2aParam, 1) = """") Then x2aParam = Left(x2aParam, Len(x2aParam) - 1)
                    x2aVariable = x2aVariable & x2aAppend & x2aParam
                Next x2aIndex

        End Select

        ' ASSIGN replaces the name on the right-hand side with the variable's current value, so
        ' the result holds the old value followed by the added text.
        x2aNewLine = x2aParams(0) & "=" & x2aVariable

        Call JDXobj_ToAFPstream_AddPage_PresCode_ASSIGN(x2aNewLine)

    End Sub

    ''' <summary>
    ''' Stores the length of the first parameter, after variable substitution, into the variable
    ''' named by the second.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_LENGTH( _
                ByVal presCodeLine As String, _
                ByRef x2aPresCode As VELVODOR_PresCodeBlock)

        Dim x2aSpacePos As Integer
        Dim x2aValue As String
        Dim x2aParams(0) As String
        Dim x2aParamCount As Integer
        Dim x2aVariable As String
        Dim x2aDestination As String
        Dim x2aNewLine As String
        Dim x2aLength As String

        x2aSpacePos = InStr(1, presCodeLine, " ")
        x2aValue = Trim(Mid(presCodeLine, x2aSpacePos + 1))
        Call VELVODOR_String_SeparateParameters(x2aValue, x2aParams, x2aParamCount)

        x2aVariable = VELVODOR_String_ReplacePresVars(x2aParams(0))
        x2aDestination = x2aParams(1)
        ' Len returns a number that is converted into the String variable, e.g. a value of HELLO
        ' gives "5".
        x2aLength = Len(x2aVariable)

        ' Only two parameters produce an assignment; a third parameter leads to no action.
        Select Case x2aParamCount
            Case 2
                x2aNewLine = x2aDestination & "=" & x2aLength
                Call JDXobj_ToAFPstream_AddPage_PresCode_ASSIGN(x2aNewLine)

            Case 3

        End Select
    End Sub

    ''' <summary>
    ''' Finds the second parameter inside the first, after variable substitution, and stores the
    ''' 1-based position into the variable named by the third.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_LOCATE( _
                ByVal presCodeLine As String, _
                ByRef x2aPresCode As VELVODOR_PresCodeBlock)

        Dim x2aSpacePos As Integer
        Dim x2aValue As String
        Dim x2aParams(0) As String
        Dim x2aParamCount As Integer
        Dim x2aVariable As String
        Dim x2aSearchFor As String
        Dim x2aStart As String
        Dim x2aDestination As String
        Dim x2aNewLine As String
        Dim x2aInStr As String

        x2aSpacePos = InStr(1, presCodeLine, " ")
        x2aValue = Trim(Mid(presCodeLine, x2aSpacePos + 1))
        Call VELVODOR_String_SeparateParameters(x2aValue, x2aParams, x2aParamCount)

        x2aVariable = VELVODOR_String_ReplacePresVars(x2aParams(0))
        x2aDestination = x2aParams(2)
        x2aSearchFor = x2aParams(1)
        ' Double quotes are removed from the search text before the search, but not from the
        ' source.
        x2aSearchFor = Replace(x2aSearchFor, """", "")
        ' InStr gives 0 when the text is not found, e.g. searching "CD" in ABCDEF gives 3.
        x2aInStr = InStr(1, x2aVariable, x2aSearchFor)

        ' The assignment happens only with exactly three parameters.
        Select Case x2aParamCount
            Case 3
                x2aNewLine = x2aDestination & "=" & x2aInStr
                Call JDXobj_ToAFPstream_AddPage_PresCode_ASSIGN(x2aNewLine)
        End Select
    End Sub

    ''' <summary>
    ''' The parameter order is the reverse of LENGTH: the destination comes first and the source
    ''' second. With two parameters, it stores the source's length.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_CONVERT( _
                ByVal presCodeLine As String, _
                ByRef x2aPresCode As VELVODOR_PresCodeBlock)

        Dim x2aSpacePos As Integer
        Dim x2aValue As String
        Dim x2aParams(0) As String
        Dim x2aParamCount As Integer
        Dim x2aVariable As String
        Dim x2aDestination As String
        Dim x2aNewLine As String
        Dim x2aLength As String

        x2aSpacePos = InStr(1, presCodeLine, " ")
        x2aValue = Trim(Mid(presCodeLine, x2aSpacePos + 1))
        Call VELVODOR_String_SeparateParameters(x2aValue, x2aParams, x2aParamCount)

        x2aVariable = VELVODOR_String_ReplacePresVars(x2aParams(1))
        x2aDestination = x2aParams(0)
        x2aLength = Len(x2aVariable)

        Select Case x2aParamCount
            Case 2
                x2aNewLine = x2aDestination & "=" & x2aLength
                Call JDXobj_ToAFPstream_AddPage_PresCode_ASSIGN(x2aNewLine)

            ' The numeric base is read with single quotes removed, but no case acts on it, so
            ' nothing is assigned with three parameters.
            Case 3
                Dim x2aNumBase As String
                x2aNumBase = Trim(UCase(Replace(x2aParams(2), "'", "")))
                Select Case x2aNumBase
                    Case Else
                End Select

        End Select
    End Sub

    ''' <summary>
    ''' Draws a horizontal line as a filled rectangle at the current position in the current draw
    ''' color. The parameters are length, thickness, then an optional repeat count and gap.
    ''' Afterwards the current position moves past what was drawn.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_DRAWHLINE( _
                ByVal presCodeLine As String, _
                ByRef x2aPresCode As VELVODOR_PresCodeBlock, _
                ByRef x2aPage As VELVODOR_Page, _
                Optional ByVal disableWrite As Boolean = False)

        Dim x2aSpacePos As Integer
        Dim x2aValue As String
        Dim x2aParams(0) As String
        Dim x2aParamCount As Integer

        Dim x2aXpos As Double
        Dim x2aYpos As Double

        Dim x2aBoxLength As Double
        Dim x2aBoxHeight As Double
        Dim x2aFillColor As String
        Dim x2aXinc As Double
        Dim x2aYinc As Double
        Dim x2aRepeatCount As Integer

        Dim x2aRect As VELVODOR_Rect

        x2aSpacePos = InStr(1, presCodeLine, " ")
        x2aValue = Trim(Mid(presCodeLine, x2aSpacePos + 1))
        Call VELVODOR_String_SeparateParameters(x2aValue, x2aParams, x2aParamCount)

        x2aXpos = XMLtoAFP_CurrX_Inches
        x2aYpos = XMLtoAFP_CurrY_Inches
        x2aFillColor = XMLtoAFP_CurrDrawColor

        ' With only two parameters, one line is drawn and X then advances by its length.
        x2aRepeatCount = 1
        x2aRect = Nothing
        With x2aRect
            ' By default each copy is placed one full length further along X, so repeats touch end
            ' to end.
            x2aBoxLength = Val(x2aParams(0))
            With x2aRect
                .rectX_Inches = x2aXpos
                .rectY_Inches = x2aYpos
                .rectWidth_Inches = Val(x2aParams(0))
                .rectHeight_Inches = Val(x2aParams(1))
                .rectFillColor = x2aFillColor
                .rectRepeatXinc_Inches = x2aBoxLength
                .rectRepeatYinc_Inches = 0
            End With

            Select Case x2aParamCount
                Case 3
                    x2aRepeatCount = Val(x2aParams(2))

                ' A positive count repeats along X with a step of length plus gap. A negative
                ' count stacks the copies along Y with the gap alone as the step.
                Case 4
                    x2aRepeatCount = Val(x2aParams(2))
                    If (x2aRepeatCount > 0) Then
                        '-if pos inc, add 
                        x2aBoxLength = .rectWidth_Inches + Val(x2aParams(3))
                        .rectRepeatXinc_Inches = x2aBoxLength
                        .rectRepeatYinc_Inches = 0
                    ElseIf (x2aRepeatCount < 0) Then
                        '-if neg inc, add positive
                        x2aBoxLength = Val(x2aParams(3))
                        .rectRepeatXinc_Inches = 0
                        .rectRepeatYinc_Inches = x2aBoxLength
                    End If

            End Select

            ' The rectangle takes the copy count without its sign; the sign only chooses the
            ' direction.
            .rectRepeatCount = Math.Abs(x2aRepeatCount)
            Call JDXobj_ToAFPstream_AddPage_Rect(x2aPage, x2aRect, False, disableWrite)

            '--- do calculations here and alter position
            If (x2aRepeatCount < 0) Then
                ' Subtracting a step times a negative count moves Y forward, e.g. a count of -3
                ' with a 0.25-inch gap adds 0.75. With three parameters and a negative count, the
                ' step is still the length.
                XMLtoAFP_CurrY_Inches = x2aYpos - (x2aBoxLength * x2aRepeatCount)
            Else
                ' E.g. a 2-inch length with a 0.5-inch gap and a count of 3 gives a 2.5-inch step,
                ' so X moves 7.5 inches.
                x2aXpos = x2aXpos + (x2aBoxLength * x2aRepeatCount)
                XMLtoAFP_CurrX_Inches = x2aXpos
            End If

        End With
    End Sub
    ''' <summary>
    ''' Draws a vertical line as a filled rectangle at the current position. The parameters are
    ''' length (height), thickness (width), then an optional repeat count and gap; the current
    ''' position then moves past what was drawn.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_DRAWVLINE( _
                ByVal presCodeLine As String, _
                ByRef x2aPresCode As VELVODOR_PresCodeBlock, _
                ByRef x2aPage As VELVODOR_Page, _
                Optional ByVal disableWrite As Boolean = False)

        Dim x2aSpacePos As Integer
        Dim x2aValue As String
        Dim x2aParams(0) As String
        Dim x2aParamCount As Integer

        Dim x2aXpos As Double
        Dim x2aYpos As Double
        Dim x2aBoxLength As Double
        Dim x2aBoxHeight As Double
        Dim x2aFillColor As String
        Dim x2aXinc As Double
        Dim x2aYinc As Double
        Dim x2aRepeatCount As Integer

        Dim x2aRect As VELVODOR_Rect

        x2aSpacePos = InStr(1, presCodeLine, " ")
        x2aValue = Trim(Mid(presCodeLine, x2aSpacePos + 1))
        Call VELVODOR_String_SeparateParameters(x2aValue, x2aParams, x2aParamCount)

        x2aXpos = XMLtoAFP_CurrX_Inches
        x2aYpos = XMLtoAFP_CurrY_Inches
        x2aFillColor = XMLtoAFP_CurrDrawColor

        ' The count starts at 0, unlike DRAWHLINE, so a two-parameter line gives a rectangle with
        ' a repeat count of 0 and leaves the position unchanged.
        x2aRepeatCount = 0
        x2aRect = Nothing
        With x2aRect
            x2aBoxLength = Val(x2aParams(0))
            With x2aRect
                .rectX_Inches = x2aXpos
                .rectY_Inches = x2aYpos
                ' The first parameter is the height and the second the width, the reverse of
                ' DRAWHLINE.
                .rectWidth_Inches = Val(x2aParams(1))
                .rectHeight_Inches = Val(x2aParams(0))
                .rectFillColor = x2aFillColor
                .rectRepeatXinc_Inches = 0
                .rectRepeatYinc_Inches = x2aBoxLength
            End With

            Select Case x2aParamCount
                Case 3
                    x2aRepeatCount = Val(x2aParams(2))

                Case 4
                    x2aRepeatCount = Val(x2aParams(2))
                    ' A positive count repeats down Y with a step of height plus gap. A negative
                    ' count places the copies side by side along X with the gap as the step.
                    If (x2aRepeatCount > 0) Then
                        '-if pos inc, add 
                        x2aBoxLength = .rectHeight_Inches + Val(x2aParams(3))
                        .rectRepeatXinc_Inches = 0
                        .rectRepeatYinc_Inches = x2aBoxLength
                    ElseIf (x2aRepeatCount < 0) Then
                        '-if neg inc, add positive
                        x2aBoxLength = Val(x2aParams(3))
                        .rectRepeatXinc_Inches = x2aBoxLength
                        .rectRepeatYinc_Inches = 0
                    End If

            End Select

            ' The count's sign only chooses the direction; the rectangle gets its absolute value.
            .rectRepeatCount = Math.Abs(x2aRepeatCount)
            Call JDXobj_ToAFPstream_AddPage_Rect(x2aPage, x2aRect, False, disableWrite)

            '--- do calculations here and alter position
            If (x2aRepeatCount < 0) Then
                ' With a negative count, X moves forward by the step times the copy count, e.g. -2
                ' copies with a 0.5-inch gap moves X by 1 inch.
                XMLtoAFP_CurrX_Inches = x2aXpos - (x2aBoxLength * x2aRepeatCount)
            Else
                ' E.g. a 1-inch height, a 0.25-inch gap and a count of 4 move Y by 5 inches.
                x2aYpos = x2aYpos + (x2aBoxLength * x2aRepeatCount)
                XMLtoAFP_CurrY_Inches = x2aYpos
            End If

        End With


    End Sub

    ''' <summary>
    ''' Draws a box at the current position. The parameters start with height, width and border
    ''' width; the fifth is the repeat count and the sixth the gap. The current position then moves
    ''' past the boxes.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_DRAWBOX( _
                ByVal presCodeLine As String, _
                ByRef x2aPresCode As VELVODOR_PresCodeBlock, _
                ByRef x2aPage As VELVODOR_Page, _
                Optional ByVal disableWrite As Boolean = False)

        Dim x2aSpacePos As Integer
        Dim x2aValue As String
        Dim x2aParams(0) As String
        Dim x2aParamCount As Integer

        Dim x2aXpos As Double
        Dim x2aYpos As Double

        Dim x2aBoxLength As Double
        Dim x2aBoxHeight As Double
        Dim x2aFillColor As String
        Dim x2aXinc As Double
        Dim x2aYinc As Double
        Dim x2aBorderWidth As Double
        Dim x2aRepeatCount As Integer

        Dim x2aRect As VELVODOR_Rect

        x2aSpacePos = InStr(1, presCodeLine, " ")
        x2aValue = Trim(Mid(presCodeLine, x2aSpacePos + 1))
        Call VELVODOR_String_SeparateParameters(x2aValue, x2aParams, x2aParamCount)

        x2aXpos = XMLtoAFP_CurrX_Inches
        x2aYpos = XMLtoAFP_CurrY_Inches
        x2aFillColor = XMLtoAFP_CurrDrawColor
        x2aRepeatCount = 1

        x2aRect = Nothing
        With x2aRect
            ' The step starts as the height, and it is the value used to move Y when no
            ' six-parameter positive repeat is given.
            x2aBoxLength = Val(x2aParams(0))
            With x2aRect
                .rectX_Inches = x2aXpos
                .rectY_Inches = x2aYpos
                .rectWidth_Inches = Val(x2aParams(1))
                .rectHeight_Inches = Val(x2aParams(0))
                .rectFillColor = x2aFillColor
                ' By default copies are placed one width apart along X, so they touch side by
                ' side.
                .rectRepeatXinc_Inches = .rectWidth_Inches
                .rectRepeatYinc_Inches = 0
                .rectBorderWidth_Inches = Val(x2aParams(2))
            End With

            ' With five parameters the copies step along X, but the position afterwards still
            ' moves down Y by height times the copy count.
            Select Case x2aParamCount
                Case 5
                    x2aRepeatCount = Val(x2aParams(4))

                Case 6
                    ' With six parameters, a positive count steps along X by width plus gap, and a
                    ' negative count steps along Y by height plus gap.
                    x2aRepeatCount = Val(x2aParams(4))
                    x2aBoxLength = Val(x2aParams(5))
                    If (x2aRepeatCount > 0) Then
                        '-if pos inc, add 
                        x2aBoxLength = .rectWidth_Inches + Val(x2aParams(5))
                        .rectRepeatXinc_Inches = x2aBoxLength
                        .rectRepeatYinc_Inches = 0
                    ElseIf (x2aRepeatCount < 0) Then
                        '-if neg inc, add positive
                        x2aBoxLength = .rectHeight_Inches + Val(x2aParams(5))
                        .rectRepeatXinc_Inches = 0
                        .rectRepeatYinc_Inches = x2aBoxLength
                    End If

            End Select

            .rectRepeatCount = Math.Abs(x2aRepeatCount)
            Call JDXobj_ToAFPstream_AddPage_Rect(x2aPage, x2aRect, False, disableWrite)

            '--- do calculations here and alter position
            If (x2aParamCount = 6) And (x2aRepeatCount > 0) Then
                ' E.g. a 1-inch width, a 0.25-inch gap and a count of 4 give a 1.25-inch step, so
                ' X moves 5 inches.
                x2aXpos = x2aXpos + (x2aBoxLength * x2aRepeatCount)
                XMLtoAFP_CurrX_Inches = x2aXpos
            Else
                ' Fewer than five parameters leave the count at 1, so Y moves down by one box
                ' height.
                x2aYpos = x2aYpos + (x2aBoxLength * Math.Abs(x2aRepeatCount))
                XMLtoAFP_CurrY_Inches = x2aYpos
            End If

        End With


    End Sub


    ''' <summary>
    ''' Sets the current position in inches. With a third parameter, it also writes that text at the
    ''' new position into the temporary AFP stream, unless writing is disabled.
    ''' </summary>
    Private Sub JDXobj_ToAFPstream_AddPage_PresCode_SETXY( _
                ByVal presCodeLine As String, _
                ByRef x2aPresCode As VELVODOR_PresCodeBlock, _
                ByRef x2aPage As VELVODOR_Page, _
                Optional ByVal disableWrite As Boolean = False)

        Dim x2aSpacePos As Integer
        Dim x2aValue As String
        Dim x2aParams(0) As String
        Dim x2aParamCount As Integer
        Dim x2aXpos As Double
        Dim x2aYpos As Double

        x2aSpacePos = InStr(1, presCodeLine, " ")
        x2aValue = Trim(Mid(presCodeLine, x2aSpacePos + 1))
        Call VELVODOR_String_SeparateParameters(x2aValue, x2aParams, x2aParamCount)

        Dim x2aString As String
        x2aString = ""
        Select Case (x2aParamCount)
            ' Two parameters only move the current position.
            Case 2
                x2aXpos = Val(x2aParams(0))
                x2aYpos = Val(x2aParams(1))

                XMLtoAFP_CurrX_Inches = x2aXpos
                XMLtoAFP_CurrY_Inches = x2aYpos


            Case 3
                x2aXpos = Val(x2aParams(0))
                x2aYpos = Val(x2aParams(1))

                XMLtoAFP_CurrX_Inches = x2aXpos
                XMLtoAFP_CurrY_Inches = x2aYpos

                '- if string not blank, clean it up
                x2aString = x2aParams(2)
                ' Only one surrounding double quote is removed from each end; quotes inside the
                ' text are kept.
                If (Left(x2aString, 1) = """") Then x2aString = Mid(x2aString, 2)
                If (Right(x2aString, 1) = """") Then x2aString = Left(x2aString, Len(x2aString) - 1)

                Dim x2aD_txtColor As String
                Dim x2aD_txtOrientationIL As Integer
                Dim x2aD_fontNum As Integer
                Dim x2aBytes() As Byte
                Dim x2aByteCount As Integer
                Dim x2aString2 As String

                x2aString2 = ""

                ReDim x2aBytes(0)
                x2aByteCount = 0

                x2aD_txtColor = XMLtoAFP_CurrDrawColor
                x2aD_txtOrientationIL = XMLtoAFP_CurrTextOrientationIL
                ' The text takes the current draw color, the current orientation and the page's
                ' number for the current font.
                x2aD_fontNum = VELVODOR_GetPageFontNum(x2aPage, XMLtoAFP_CurrFontInternalID)

                ' When writing is disabled, the position is still updated but nothing is written.
                If (disableWrite = False) Then
                    ' Each write first seeks to the tracked position and then advances it by the
                    ' bytes written, so the records follow one after another from wherever the
                    ' stream's own position was left.
                    XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos

                    ' The BPT and EPT records bracket the PTX text record written between them.
                    x2aString2 = modAFP.AFP_BuildBPTstring("")
                    Call ArrayB_FromString(x2aString2, x2aBytes, x2aByteCount)
                    XMLtoAFP_CurrTempAFPstream.Write(x2aBytes, 0, x2aByteCount)
                    XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + x2aByteCount

                    XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos

                    ' Inches are converted to page units with the page DPI on each axis, e.g. 1.5
                    ' inches at 300 DPI gives 450.
                    x2aString2 = VELVODOR_String_BuildPTX(x2aD_fontNum, x2aString, x2aXpos * x2aPage.pageDPIx, x2aYpos * x2aPage.pageDPIy, x2aD_txtOrientationIL, False, False, False, x2aD_txtColor, -1)
                    Call ArrayB_FromString(x2aString2, x2aBytes, x2aByteCount)
                    XMLtoAFP_CurrTempAFPstream.Write(x2aBytes, 0, x2aByteCount)
                    XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + x2aByteCount

                    XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos

                    x2aString2 = modAFP.AFP_BuildEPTstring("")
                    Call ArrayB_FromString(x2aString2, x2aBytes, x2aByteCount)
                    XMLtoAFP_CurrTempAFPstream.Write(x2aBytes, 0, x2aByteCount)
                    XMLtoAFP_CurrTempAFPstreamPos = XMLtoAFP_CurrTempAFPstreamPos + x2aByteCount
                End If

        End Select
    End Sub



End Class
