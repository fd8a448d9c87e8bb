' Splits a GL2 command stream into separate command strings, then decodes each command's
' parameters into typed values for the caller. GL2_SeparateCommands works on the raw text. Each
' entry it produces matches what the GL2_GetCmdInfo_ routines expect: they call GL2_GetCmdParams
' to drop the two-letter mnemonic and split the rest on commas, spaces and signs. Optional values
' come through GL2_GetOptionalParam with a fallback string for each command, and repeated groups
' (point pairs, kind/value pairs, Bezier sets) are sized by integer division, so a partial
' trailing group is dropped. Scaling is read in two steps: GL2_GetCmdInfo_Scale returns the raw
' parameter array, which is then handed to the Anisotropic, Isotropic or PointFactor reader.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Partial Module modPCL

    ''' <summary>
    ''' GL2_SeparateCommands compares these mnemonics against the uppercased first two characters of
    ''' each command to pick its terminator rule; any other mnemonic is treated as running up to the
    ''' next uppercase letter.
    ''' </summary>
    Public Const GL2_Config_Comment As String = "CO"
    Public Const GL2_Vector_PolyLineEnc As String = "PE"
    Public Const GL2_Char_Label As String = "LB"


    ''' <summary>
    ''' Walks inpStr with a 1-based cursor iStartPos, skips anything that isn't a letter, then reads
    ''' the two-character mnemonic to decide where the command ends. PE runs to a semicolon, LB to
    ''' the character whose code is lblTerminatorChar, and CO to the second double quote. Anything
    ''' else runs up to the next uppercase letter, searching from its third character. The
    ''' terminator is left out of the entry and the cursor is placed on it, so the next pass skips
    ''' it. Example: "PA10,20PD30,40;" gives "PA10 20" and "PD30 40".
    ''' </summary>
    Public Sub GL2_SeparateCommands(ByVal inpStr As String, ByRef retCmds() As String, Optional ByVal lblTerminatorChar As Integer = 3)
        '--------------------------------------------------------------------------------
        ' Separates each of the commands in the input string.
        ' Note: spaces between the command and parameters are retained.
        ' Note: no assumptions can be made about what a string contains.
        '--------------------------------------------------------------------------------

        ' Find the end of each command.
        Dim i As Integer 'loop variable
        Dim j As Integer
        Dim iStartPos As Integer = 1
        Dim strCmd As String = ""
        Dim inpStrLen As Integer = inpStr.Length
        ' Each command except a final lone letter spans at least two characters, because every
        ' terminator search starts past the mnemonic's first letter. So len\2+1 slots are enough,
        ' and the array is trimmed at the end. Empty input never enters the loop and leaves iCmd
        ' at 0.
        ReDim retCmds(inpStrLen \ 2)

        Dim paramLen As Integer
        Dim iCmd As Integer = 0
        Do
            If iStartPos = 0 OrElse iStartPos > inpStrLen Then Exit Do

            Do
                ' Uppercasing makes mnemonic matching case-insensitive, but the stored entries
                ' keep the input's own case. Mid returns a single character when the cursor sits
                ' on the last character, which is why only Chars(0) is tested.
                strCmd = VB.UCase(Mid(inpStr, iStartPos, 2))
                ' Anything that is not A–Z after uppercasing is skipped one character at a time:
                ' digits, spaces, separators, and the terminator left by the previous command.
                If Asc(strCmd.Chars(0)) < Asc("A"c) OrElse Asc(strCmd.Chars(0)) > Asc("Z"c) Then
                    iStartPos = iStartPos + 1
                Else
                    Exit Do
                End If
            Loop While iStartPos <= inpStrLen

            ' Only non-letters remained, so no further command starts here.
            If iStartPos > inpStrLen Then Exit Do

            ' Compared against the uppercased text, so a lowercase "pe" takes this branch too.
            If strCmd = GL2_Vector_PolyLineEnc Then
                ' Variable length command that terminates with a semi-colon.
                For i = iStartPos + 1 - 1 To inpStrLen - 1
                    If Asc(inpStr.Chars(i)) = Asc(";"c) Then
                        ' Turns the 0-based hit into its 1-based position, so Mid below takes
                        ' iStartPos..i-1 and the semicolon stays out of the entry.
                        i = i + 1
                        paramLen = i - iStartPos
                        retCmds(iCmd) = Mid(inpStr, iStartPos, paramLen)

                        ' PE parameters are normalised from commas to spaces and trimmed, as
                        ' fixed-length commands are; LB and CO text is kept as it stands.
                        retCmds(iCmd) = Trim(Replace(retCmds(iCmd), ",", " "))

                        ' The cursor lands on the semicolon, which the skip loop passes over on
                        ' the next pass.
                        iStartPos = i
                        Exit For
                    End If
                Next
                ' Reached when no semicolon was found: the For loop leaves i at inpStrLen, past
                ' the last index, and the rest of the string becomes the command. When the
                ' semicolon was the last character, i and iStartPos are equal after the Exit For,
                ' so the iStartPos < i test keeps that entry from being overwritten.
                If i > inpStrLen - 1 AndAlso iStartPos < i Then
                    retCmds(iCmd) = Trim(Replace(Mid(inpStr, iStartPos), ",", " "))
                    ' Moves the cursor past the end so the outer loop stops.
                    iStartPos = inpStrLen + 1
                End If

            ElseIf strCmd = GL2_Char_Label Then
                ' Variable length command that terminates at the given byte value
                For i = iStartPos + 1 - 1 To inpStrLen - 1
                    ' The terminator is compared by character code; the default 3 applies when the
                    ' caller omits the argument.
                    If Asc(inpStr.Chars(i)) = lblTerminatorChar Then
                        i = i + 1
                        paramLen = i - iStartPos
                        ' Label text is stored without comma replacement or trimming, so its
                        ' spacing and punctuation survive.
                        retCmds(iCmd) = Mid(inpStr, iStartPos, paramLen)
                        iStartPos = i
                        Exit For
                    End If
                Next
                ' Same end-of-input fallback as PE: an unterminated label takes the rest of the
                ' string.
                If i > inpStrLen - 1 AndAlso iStartPos < i Then
                    retCmds(iCmd) = Mid(inpStr, iStartPos)
                    iStartPos = inpStrLen + 1
                End If

            ElseIf strCmd = GL2_Config_Comment Then
                ' Variable length command that terminates at the closing quotes.
                Dim foundQuotes As Integer = 0
                ' Counts double quotes from the character after the mnemonic's first letter on;
                ' the second one found closes the comment.
                For i = iStartPos + 1 - 1 To inpStrLen - 1
                    If Asc(inpStr.Chars(i)) = Asc(""""c) Then
                        foundQuotes = foundQuotes + 1
                        If foundQuotes = 2 Then
                            ' As with PE, i becomes the 1-based position of the closing quote, so
                            ' the entry stops just before it and includes only the opening quote.
                            i = i + 1
                            paramLen = i - iStartPos
                            retCmds(iCmd) = Mid(inpStr, iStartPos, paramLen)
                            iStartPos = i
                            Exit For
                        End If
                    End If
                Next
                ' With fewer than two quotes, the rest of the input is taken as the comment.
                If i > inpStrLen - 1 AndAlso iStartPos < i Then
                    retCmds(iCmd) = Mid(inpStr, iStartPos)
                    iStartPos = inpStrLen + 1
                End If

            Else
                ' Fixed length command that has to end with two alphabetic characters.
                For i = iStartPos + 2 - 1 To inpStrLen - 1
                    If Asc(inpStr.Chars(i)) >= Asc("A"c) AndAlso Asc(inpStr.Chars(i)) <= Asc("Z"c) Then
                        i = i + 1
                        paramLen = i - iStartPos
                        ' The entry runs from the mnemonic up to, but not including, the next
                        ' uppercase letter, which becomes the next iStartPos.
                        retCmds(iCmd) = Mid(inpStr, iStartPos, paramLen)

                        retCmds(iCmd) = Trim(Replace(retCmds(iCmd), ",", " "))

                        iStartPos = i
                        Exit For
                    End If
                Next

                ' No later uppercase letter was found, so everything to the end belongs to this
                ' command, including any trailing semicolon, which the cleanup pass removes. A
                ' single letter at the very end also lands here: the For loop runs zero times and
                ' leaves i at iStartPos+1.
                If i > inpStrLen - 1 AndAlso iStartPos < i Then
                    ' Counts from iStartPos through the last character; for example, iStartPos 8
                    ' in a 15-character string gives 8.
                    paramLen = inpStrLen - iStartPos + 1
                    retCmds(iCmd) = Mid(inpStr, iStartPos, paramLen)

                    retCmds(iCmd) = Trim(Replace(retCmds(iCmd), ",", " "))
                    iStartPos = inpStrLen + 1
                End If
            End If

            ' Each branch either fills retCmds(iCmd) and moves the cursor to its terminator, or
            ' fills it and moves past the end, so each pass yields one entry.
            iCmd = iCmd + 1
        Loop

        If iCmd > 0 Then
            ' Shrinks the array to the commands actually found.
            ReDim Preserve retCmds(iCmd - 1)

            ' Strips one trailing semicolon from every entry, LB and CO text included; this
            ' catches the terminators kept by the end-of-input fallbacks.
            For j = 0 To iCmd - 1
                If retCmds(j).EndsWith(";") Then
                    retCmds(j) = VB.Left(retCmds(j), retCmds(j).Length - 1)
                End If
            Next
        Else
            ' With no commands, the caller gets a one-element array whose only entry is Nothing,
            ' not an empty array.
            ReDim retCmds(0)
        End If


    End Sub

    ''' <summary>
    ''' Builds the square around ptCenter with side 2*arcRadius by passing opposite corners to
    ''' GL2_GetRectFromTwoPoints. For example, center (10,20) and radius 5 give
    ''' Rectangle(5,15,10,10). A negative radius swaps the corners, and the normaliser turns them
    ''' back into the same square.
    ''' </summary>
    Public Function GL2_GetRectForARCTO(ByVal ptCenter As System.Drawing.Point, ByVal arcRadius As Integer) As System.Drawing.Rectangle
        '--------------------------------------------------------------------------------
        ' For GL2's ARCTO command, given a center and a radius, gets the surrounding rectangle
        ' that forms the bounding box of the arc.
        '--------------------------------------------------------------------------------
        GL2_GetRectForARCTO = GL2_GetRectFromTwoPoints(
            New System.Drawing.Point(ptCenter.X - arcRadius, ptCenter.Y - arcRadius),
            New System.Drawing.Point(ptCenter.X + arcRadius, ptCenter.Y + arcRadius)
        )
    End Function

    ''' <summary>
    ''' Normalises two arbitrary corners into a Rectangle with non-negative width and height: a
    ''' negative difference moves the origin back by that amount and keeps its magnitude. Example:
    ''' pt1 (10,10) and pt2 (4,20) give width -6, so X becomes 4 and width 6; height 10 stays,
    ''' giving Rectangle(4,10,6,10).
    ''' </summary>
    Public Function GL2_GetRectFromTwoPoints(ByVal pt1 As System.Drawing.Point, ByVal pt2 As System.Drawing.Point) As System.Drawing.Rectangle
        '--------------------------------------------------------------------------------
        ' For GL2's RECTANGLE command, given two points, gets the rectangle.
        '--------------------------------------------------------------------------------
        Dim tmpRetVal As System.Drawing.Rectangle

        Dim rectX As Integer = pt1.X
        Dim rectW As Integer = pt2.X - pt1.X
        If rectW < 0 Then
            rectX = rectX + rectW
            rectW = Math.Abs(rectW)
        End If

        Dim rectY As Integer = pt1.Y
        Dim rectH As Integer = pt2.Y - pt1.Y
        If rectH < 0 Then
            rectY = rectY + rectH
            rectH = Math.Abs(rectH)
        End If
        tmpRetVal = New System.Drawing.Rectangle(rectX, rectY, rectW, rectH)

        GL2_GetRectFromTwoPoints = tmpRetVal
    End Function

    ''' <summary>
    ''' Shared tokenizer for the GetCmdInfo routines. It turns commas into spaces, puts a space
    ''' before every + and -, drops the first two characters as the mnemonic, and splits on spaces,
    ''' so signs also act as separators. Example: "PA10,-20+5" becomes "10  -20 +5" and yields "10",
    ''' "-20", "+5" with retParamCount 3.
    ''' </summary>
    Private Sub GL2_GetCmdParams(ByVal inpStr As String, ByRef retParams() As String, ByRef retParamCount As Integer)
        '--------------------------------------------------------------------------------
        ' Given a text string of commas or spaces seperated parameters,
        ' gets the individual parameters and puts them in a return array.
        '--------------------------------------------------------------------------------

        ' Turn all commas into spaces.
        inpStr = Replace(inpStr, ",", " ")

        ' Turn all individual plus and minus signs into space-plus and space-minus.
        inpStr = Replace(inpStr, "+", " +")
        inpStr = Replace(inpStr, "-", " -")

        ' Remove command characters from the string
        inpStr = Trim(Mid(inpStr, 3))

        ' Remove leading and trailing spaces.
        inpStr = Trim(inpStr)

        ' Separate parameters
        Dim arrParams() As String = Split(inpStr, " ")
        ' Each kept token has at least one character, so the trimmed length bounds the token
        ' count; an empty string makes this a zero-length array.
        ReDim retParams(inpStr.Length - 1)
        retParamCount = 0

        Dim i As Integer 'loop variable
        Dim tmpParam As String = ""
        For i = 0 To arrParams.Length - 1
            ' Consecutive spaces from the replacements produce empty Split entries; skipping them
            ' means only real values are counted.
            If arrParams(i) <> "" Then
                retParams(retParamCount) = arrParams(i)
                retParamCount = retParamCount + 1
            End If
        Next

        ' With no parameters, callers still get one element holding Nothing, so reading params(0)
        ' stays in range while any higher index does not.
        If retParamCount = 0 Then
            ReDim retParams(0)
        Else
            ReDim Preserve retParams(retParamCount - 1)
        End If

    End Sub


    ''' <summary>
    ''' Expects at least four parameters, read by fixed index in the order intermediate x,
    ''' intermediate y, end x, end y. The fifth, chordAngle, is read through GL2_GetOptionalParam
    ''' with fallback "5".
    ''' </summary>
    Public Sub GL2_GetCmdInfo_AbsArc3pt(ByVal inpStr As String, ByRef xInter As Double, ByRef yInter As Double, ByRef xEnd As Double, ByRef yEnd As Double, ByRef chordAngle As Double)
        '--------------------------------------------------------------------------------
        ' Given the Absolute Arc 3 point command, gets the points in the command.
        ' The Absolute arc 3 points command has 2 points in this order: intermediate, end
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        xInter = Val(params(0))
        yInter = Val(params(1))
        xEnd = Val(params(2))
        yEnd = Val(params(3))

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 4, tmpStr, "5")
        chordAngle = Val(tmpStr)

    End Sub
    ''' <summary>
    ''' Width and height come from the first two parameters by fixed index. Each is passed to
    ''' GL2_ClampNumber with the signed 16-bit bounds -32768 and 32767.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_AbsCharSize(ByVal inpStr As String, ByRef retWidth As Double, ByRef retHeight As Double)
        '--------------------------------------------------------------------------------
        ' Given the Absolute Character Size command, gets the width and height.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        retWidth = Val(params(0))
        GL2_ClampNumber(retWidth, -32768, 32767)
        retHeight = Val(params(1))
        GL2_ClampNumber(retHeight, -32768, 32767)

    End Sub
    ''' <summary>
    ''' Both values are read through GL2_GetOptionalParam, with fallback "1" for the run and "0" for
    ''' the rise.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_AbsDirection(ByVal inpStr As String, ByRef retRun As Double, ByRef retRise As Double)
        '--------------------------------------------------------------------------------
        ' Given the AD command, gets the run and rise.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "1")
        ' The run and rise keep their fractional parts.
        retRun = Val(tmpStr)

        GL2_GetOptionalParam(params, 1, tmpStr, "0")
        retRise = Val(tmpStr)

    End Sub
    ''' <summary>
    ''' N is returned as raw text with an empty fallback, so the caller can tell an omitted value
    ''' from a given one without converting it.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_AdvFullPage(ByVal inpStr As String, ByRef retN As String)
        '--------------------------------------------------------------------------------
        ' Given the AdvFullPage command, gets the N.
        '--------------------------------------------------------------------------------
        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "")
        retN = tmpStr

    End Sub
    ''' <summary>
    ''' Parameters come as kind/value pairs. pairCount is paramCount \ 2, so an odd trailing value
    ''' is dropped; five parameters give two pairs. With no parameters, both arrays are ReDim'd to
    ''' -1, giving zero length. Kinds go into an Integer array, so the Double from Val is rounded
    ''' (ties to even) by the implicit conversion allowed under Option Strict Off.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_AltFontDef(ByVal inpStr As String, ByRef retKinds() As Integer, ByRef retValues() As Double)
        '--------------------------------------------------------------------------------
        ' Given the Alt Font command, gets all of the kind/values.
        '--------------------------------------------------------------------------------
        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim iPair As Integer 'pair loop variable
        Dim paramsPerPair As Integer = 2
        Dim pairCount As Integer = paramCount \ paramsPerPair

        ReDim retKinds(pairCount - 1)
        ReDim retValues(pairCount - 1)
        For iPair = 0 To pairCount - 1
            retKinds(iPair) = Val(params(iPair * paramsPerPair + 0))
            retValues(iPair) = Val(params(iPair * paramsPerPair + 1))
        Next

    End Sub
    ''' <summary>
    ''' Both coordinates are optional, with fallback "0".
    ''' </summary>
    Public Sub GL2_GetCmdInfo_AnchorCorner(ByVal inpStr As String, ByRef retX As Double, ByRef retY As Double)
        '--------------------------------------------------------------------------------
        ' Given the anchor corner command, gets the coordinates.
        '--------------------------------------------------------------------------------
        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "0")
        retX = Val(tmpStr)

        GL2_GetOptionalParam(params, 1, tmpStr, "0")
        retY = Val(tmpStr)

    End Sub
    ''' <summary>
    ''' Center x, center y and sweep angle are read by fixed index, so three parameters are needed;
    ''' the fourth, chord angle, is optional with fallback "5".
    ''' </summary>
    Public Sub GL2_GetCmdInfo_ArcAbs(ByVal inpStr As String, ByRef xCenter As Double, ByRef yCenter As Double, ByRef sweepAngle As Double, ByRef chordAngle As Double)
        '--------------------------------------------------------------------------------
        ' Given an ArcAbs command, gets the properties.
        '--------------------------------------------------------------------------------
        chordAngle = 5

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        xCenter = Val(params(0))
        yCenter = Val(params(1))
        sweepAngle = Val(params(2))

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 3, tmpStr, "5")
        chordAngle = Val(tmpStr)

    End Sub
    ''' <summary>
    ''' Same layout as ArcAbs, but the first two values are increments rather than an absolute
    ''' center.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_ArcRel(ByVal inpStr As String, ByRef xIncr As Double, ByRef yIncr As Double, ByRef sweepAngle As Double, ByRef chordAngle As Double)
        '--------------------------------------------------------------------------------
        ' Given an ArcRel command, gets the properties.
        '--------------------------------------------------------------------------------
        chordAngle = 5

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        xIncr = Val(params(0))
        yIncr = Val(params(1))
        sweepAngle = Val(params(2))

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 3, tmpStr, "5")
        chordAngle = Val(tmpStr)

    End Sub

    ''' <summary>
    ''' Decoded exactly like AltFontDef: kind/value pairs, an odd trailing value dropped, and kinds
    ''' rounded to Integer.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_BeginPlot(ByVal inpStr As String, ByRef retKinds() As Integer, ByRef retValues() As Double)
        '--------------------------------------------------------------------------------
        ' Given the Begin plot command(BG), gets all of the kind/values.
        '--------------------------------------------------------------------------------
        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim iPair As Integer 'pair loop variable
        Dim paramsPerPair As Integer = 2
        Dim pairCount As Integer = paramCount \ paramsPerPair

        ReDim retKinds(pairCount - 1)
        ReDim retValues(pairCount - 1)
        For iPair = 0 To pairCount - 1
            retKinds(iPair) = Val(params(iPair * paramsPerPair + 0))
            retValues(iPair) = Val(params(iPair * paramsPerPair + 1))
        Next

    End Sub

    ''' <summary>
    ''' Parameters are consumed in sets of six, filling x1, y1, x2, y2, x3, y3 in that order. The
    ''' set count is paramCount \ 6, so an incomplete set is dropped; 14 values give two sets and
    ''' the last two are ignored. All six arrays share one length, which is zero when fewer than six
    ''' values are given.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_BezierAbs(ByVal inpStr As String, ByRef x1s() As Double, ByRef y1s() As Double, ByRef x2s() As Double, ByRef y2s() As Double, ByRef x3s() As Double, ByRef y3s() As Double)
        '--------------------------------------------------------------------------------
        ' Given the Absolute Bezier command, gets the 3 coordinates multiple times.
        '--------------------------------------------------------------------------------
        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim iSet As Integer 'loop variable
        Dim paramsPerPair As Integer = 6
        Dim pairCount As Integer = paramCount \ paramsPerPair

        ReDim x1s(pairCount - 1)
        ReDim y1s(pairCount - 1)
        ReDim x2s(pairCount - 1)
        ReDim y2s(pairCount - 1)
        ReDim x3s(pairCount - 1)
        ReDim y3s(pairCount - 1)
        For iSet = 0 To pairCount - 1
            x1s(iSet) = Val(params(iSet * paramsPerPair + 0))
            y1s(iSet) = Val(params(iSet * paramsPerPair + 1))
            x2s(iSet) = Val(params(iSet * paramsPerPair + 2))
            y2s(iSet) = Val(params(iSet * paramsPerPair + 3))
            x3s(iSet) = Val(params(iSet * paramsPerPair + 4))
            y3s(iSet) = Val(params(iSet * paramsPerPair + 5))
        Next

    End Sub
    ''' <summary>
    ''' Same six-value grouping as BezierAbs; the values are passed through as given, with no
    ''' conversion to absolute coordinates here.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_BezierRel(ByVal inpStr As String, ByRef x1s() As Double, ByRef y1s() As Double, ByRef x2s() As Double, ByRef y2s() As Double, ByRef x3s() As Double, ByRef y3s() As Double)
        '--------------------------------------------------------------------------------
        ' Given the Relative Bezier command, gets the 3 coordinates multiple times.
        '--------------------------------------------------------------------------------
        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim iSet As Integer 'loop variable
        Dim paramsPerPair As Integer = 6
        Dim pairCount As Integer = paramCount \ paramsPerPair

        ReDim x1s(pairCount - 1)
        ReDim y1s(pairCount - 1)
        ReDim x2s(pairCount - 1)
        ReDim y2s(pairCount - 1)
        ReDim x3s(pairCount - 1)
        ReDim y3s(pairCount - 1)
        For iSet = 0 To pairCount - 1
            x1s(iSet) = Val(params(iSet * paramsPerPair + 0))
            y1s(iSet) = Val(params(iSet * paramsPerPair + 1))
            x2s(iSet) = Val(params(iSet * paramsPerPair + 2))
            y2s(iSet) = Val(params(iSet * paramsPerPair + 3))
            x3s(iSet) = Val(params(iSet * paramsPerPair + 4))
            y3s(iSet) = Val(params(iSet * paramsPerPair + 5))
        Next

    End Sub

    ''' <summary>
    ''' retFillMode is cleared first, then set from the first parameter with fallback "0". The edge
    ''' pen comes back as raw text with an empty fallback, so the caller can see whether it was
    ''' given.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_CharFillMode(ByVal inpStr As String, ByRef retFillMode As Integer, ByRef retEdgePenINT As String)
        retFillMode = 0
        '--------------------------------------------------------------------------------
        ' Get the Char Fill Mode command.
        '--------------------------------------------------------------------------------
        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "0")
        retFillMode = Val(tmpStr)

        GL2_GetOptionalParam(params, 1, tmpStr, "")
        retEdgePenINT = tmpStr

    End Sub
    ''' <summary>
    ''' An empty CP command becomes a CR/LF request with zero spaces and lines. Otherwise retDoCRLF
    ''' is False and both counts are read with an empty fallback, which Val turns into 0 if it comes
    ''' back empty.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_CharPlot(ByVal inpStr As String, ByRef retSpaces As Double, ByRef retLines As Double, ByRef retDoCRLF As Boolean)
        '--------------------------------------------------------------------------------
        ' Gets the CharPlot command.
        '--------------------------------------------------------------------------------
        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        ' paramCount decides this, not the array length, because an empty command still yields a
        ' one-element params array.
        If paramCount = 0 Then
            retDoCRLF = True
            retSpaces = 0
            retLines = 0
        Else
            retDoCRLF = False
            Dim tmpStr As String = ""
            GL2_GetOptionalParam(params, 0, tmpStr, "")
            retSpaces = Val(tmpStr)
            GL2_GetOptionalParam(params, 1, tmpStr, "")
            retLines = Val(tmpStr)
        End If


    End Sub
    ''' <summary>
    ''' The single value is read as given, with an empty fallback; Val yields 0 for an empty string.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_CharSlant(ByVal inpStr As String, ByRef retTangentOfAngle As Double)
        '--------------------------------------------------------------------------------
        ' Get the Char Slant command.
        '--------------------------------------------------------------------------------
        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "")
        retTangentOfAngle = Val(tmpStr)

    End Sub
    ''' <summary>
    ''' Radius falls back to "0" and chord angle to "5".
    ''' </summary>
    Public Sub GL2_GetCmdInfo_Circle(ByVal inpStr As String, ByRef retRadius As Double, ByRef retChordAngle As Double)
        '--------------------------------------------------------------------------------
        ' Get the Circle command.
        '--------------------------------------------------------------------------------
        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "0")
        retRadius = Val(tmpStr)

        GL2_GetOptionalParam(params, 1, tmpStr, "5")
        retChordAngle = Val(tmpStr)

    End Sub
    ''' <summary>
    ''' Both values use an empty fallback, which Val turns into 0 if it comes back empty.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_EdgeRectRel(ByVal inpStr As String, ByRef retX As Double, ByRef retY As Double)
        '--------------------------------------------------------------------------------
        ' Get the  EdgeRectRel command.
        '--------------------------------------------------------------------------------
        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "")
        retX = Val(tmpStr)
        GL2_GetOptionalParam(params, 1, tmpStr, "")
        retY = Val(tmpStr)
    End Sub


    ''' <summary>
    ''' Takes the array already produced by GL2_GetCmdInfo_Scale rather than raw text. Indexes 0–3
    ''' are read in the order xMin, xMax, yMin, yMax, each with fallback "0".
    ''' </summary>
    Public Sub GL2_GetCmdInfo_Scale_Anisotropic(ByRef scaleParams() As String, ByRef xMin As Double, ByRef xMax As Double, ByRef yMin As Double, ByRef yMax As Double)
        '--------------------------------------------------------------------------------
        ' Given the ScalingType = Anisotropic command, gets all 4 values.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim tmpStr As String = ""
        GL2_GetOptionalParam(scaleParams, 0, tmpStr, "0")
        xMin = Val(tmpStr)
        GL2_GetOptionalParam(scaleParams, 1, tmpStr, "0")
        xMax = Val(tmpStr)
        GL2_GetOptionalParam(scaleParams, 2, tmpStr, "0")
        yMin = Val(tmpStr)
        GL2_GetOptionalParam(scaleParams, 3, tmpStr, "0")
        yMax = Val(tmpStr)

    End Sub

    ''' <summary>
    ''' Reads the same four bounds as the anisotropic case, then the left and bottom percentages
    ''' from indexes 5 and 6 with fallback "50". Index 4 is skipped because GL2_GetCmdInfo_Scale
    ''' leaves the scaling type there.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_Scale_Isotropic(ByRef scaleParams() As String, ByRef xMin As Double, ByRef xMax As Double, ByRef yMin As Double, ByRef yMax As Double, ByRef retLeftPct As Double, ByRef retBottomPct As Double)
        '--------------------------------------------------------------------------------
        ' Given the ScalingType = Isotropic command, gets all 6 values.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim tmpStr As String = ""
        GL2_GetOptionalParam(scaleParams, 0, tmpStr, "0")
        xMin = Val(tmpStr)
        GL2_GetOptionalParam(scaleParams, 1, tmpStr, "0")
        xMax = Val(tmpStr)
        GL2_GetOptionalParam(scaleParams, 2, tmpStr, "0")
        yMin = Val(tmpStr)
        GL2_GetOptionalParam(scaleParams, 3, tmpStr, "0")
        yMax = Val(tmpStr)

        GL2_GetOptionalParam(scaleParams, 5, tmpStr, "50")
        retLeftPct = Val(tmpStr)
        GL2_GetOptionalParam(scaleParams, 6, tmpStr, "50")
        retBottomPct = Val(tmpStr)

    End Sub

    ''' <summary>
    ''' Reads indexes 0–3 as xMin, xFactor, yMin, yFactor, each with fallback "0".
    ''' </summary>
    Public Sub GL2_GetCmdInfo_Scale_PointFactor(ByRef scaleParams() As String, ByRef xMin As Double, ByRef xFactor As Double, ByRef yMin As Double, ByRef yFactor As Double)
        '--------------------------------------------------------------------------------
        ' Given the ScalingType = PointFactor command, gets all 4 values.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim tmpStr As String = ""
        GL2_GetOptionalParam(scaleParams, 0, tmpStr, "0")
        xMin = Val(tmpStr)
        GL2_GetOptionalParam(scaleParams, 1, tmpStr, "0")
        xFactor = Val(tmpStr)
        GL2_GetOptionalParam(scaleParams, 2, tmpStr, "0")
        yMin = Val(tmpStr)
        GL2_GetOptionalParam(scaleParams, 3, tmpStr, "0")
        yFactor = Val(tmpStr)

    End Sub

    ''' <summary>
    ''' Splits the command once and hands the whole parameter array back, so the type-specific
    ''' readers can index into it; the scaling type is the fifth value.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_Scale(ByVal inpStr As String, ByRef retScalingType As Integer, ByRef retScaleParams() As String)
        '--------------------------------------------------------------------------------
        ' Given a Scale command, gets the scalingType and any scale params.
        ' If the ScalingType is PaperWMM, then retScaleParams() has zero length.
        ' If ScalingType is Isotropic, anisotropic, or pointFactor, retScaleParams has the values necessary
        ' to determine the range of the respective coordinate system.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        ' With four or fewer values, retScalingType keeps whatever the caller passed in, so the
        ' caller must set it before the call. The string is converted to Integer implicitly, which
        ' Option Strict Off permits.
        If paramCount > 4 Then
            retScalingType = params(4)
        Else
            'Default to PaperWMM
            'Leave scalingType unchanged.
        End If

        Dim tmpStr As String = ""
        If paramCount = 0 Then
            ' With no parameters, the caller gets one element holding Nothing.
            ReDim retScaleParams(0)
        Else
            ' The array is returned whole, with the scaling type at index 4.
            retScaleParams = params
        End If

    End Sub

    ''' <summary>
    ''' The pen number falls back to "0" and is rounded to Integer by the implicit conversion.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_SelectPen(ByVal inpStr As String, ByRef retPenNumber As Integer)
        '--------------------------------------------------------------------------------
        ' Given a SelectPen command, gets the Pen Number (0 to 7).
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "0")
        retPenNumber = Val(tmpStr)

    End Sub
    ''' <summary>
    ''' The unit code falls back to "0" and is rounded to Integer.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_PenWidthUnitSel(ByVal inpStr As String, ByRef retPenWidthUnit As Integer)
        '--------------------------------------------------------------------------------
        ' Given a PenWidthUnitSel command, gets the inches or mm unit code.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "0")
        retPenWidthUnit = Val(tmpStr)

    End Sub
    ''' <summary>
    ''' The angle falls back to "0"; Val's Double is rounded to Integer by the implicit conversion.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_RotateCoordSystem(ByVal inpStr As String, ByRef retRotateAngle As Integer)
        '--------------------------------------------------------------------------------
        ' Given a RotateCoordSystem command, gets the angle.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "0")
        retRotateAngle = Val(tmpStr)

    End Sub
    ''' <summary>
    ''' Reads a new P1 from the first two values, with fallback "0". P2 comes from values three and
    ''' four. When the third value is absent, P2 is instead placed so that the P1-to-P2 offset stays
    ''' as it currently is: current P1 (0,0) and P2 (100,50) with new P1 (10,20) give P2 (110,70).
    ''' Point coordinates are Integer, so fractional values are rounded.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_InputP1andP2(ByVal inpStr As String, ByVal currP1 As System.Drawing.Point, ByVal currP2 As System.Drawing.Point, ByVal currRotateAngle As Integer, ByRef retP1 As System.Drawing.Point, ByRef retP2 As System.Drawing.Point)
        '--------------------------------------------------------------------------------
        ' Gets the InputP1andP2 command.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim currP1x As Integer = currP1.X
        Dim currP1y As Integer = currP1.Y
        Dim currP2x As Integer = currP2.X
        Dim currP2y As Integer = currP2.Y

        Dim tmpStr As String = ""
        Dim p2Specified As Boolean = False
        GL2_GetOptionalParam(params, 0, tmpStr, "0")
        retP1.X = Val(tmpStr)
        GL2_GetOptionalParam(params, 1, tmpStr, "0")
        retP1.Y = Val(tmpStr)

        ' The Boolean from reading index 2 decides both coordinates of P2; the result for index 3
        ' is not checked.
        p2Specified = GL2_GetOptionalParam(params, 2, tmpStr, "0")
        retP2.X = Val(tmpStr)
        If p2Specified = False Then
            ' Shifts the old P2 by the amount P1 moved, keeping the horizontal span between them.
            retP2.X = retP1.X + (currP2x - currP1x)
        End If

        GL2_GetOptionalParam(params, 3, tmpStr, "0")
        retP2.Y = Val(tmpStr)
        If p2Specified = False Then
            retP2.Y = retP1.Y + (currP2y - currP1y)
        End If


    End Sub
    ''' <summary>
    ''' Returns four percentages with fallbacks 0, 0, 100, 100, so an empty command gives P1 at 0,0
    ''' and P2 at 100,100.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_InputRelP1andP2(ByVal inpStr As String, ByRef retP1xPct As Double, ByRef retP1yPct As Double, ByRef retP2xPct As Double, ByRef retP2yPct As Double)
        '--------------------------------------------------------------------------------
        ' Gets the InputRelP1andP2 command.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "0")
        retP1xPct = Val(tmpStr)

        GL2_GetOptionalParam(params, 1, tmpStr, "0")
        retP1yPct = Val(tmpStr)

        GL2_GetOptionalParam(params, 2, tmpStr, "100")
        retP2xPct = Val(tmpStr)

        GL2_GetOptionalParam(params, 3, tmpStr, "100")
        retP2yPct = Val(tmpStr)

    End Sub
    ''' <summary>
    ''' The first value is the width and the second the pen number; each uses an empty fallback so
    ''' its absence can be detected.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_PenWidth(ByVal inpStr As String, ByVal currPenWidthUnit As Integer, ByRef retPenWidth As Double, ByRef retPenNumber As Integer, ByRef retApplyToAllPens As Boolean)
        '--------------------------------------------------------------------------------
        ' Gets the PenWidth command.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "")
        ' No width given: unit code 0 sets 0.35, while unit 1 and any other code leave retPenWidth
        ' at the caller's value.
        If tmpStr = "" Then
            ' Use default pen width
            Select Case currPenWidthUnit
                Case 0
                    retPenWidth = 0.35
                Case 1
            End Select
        Else
            retPenWidth = Val(tmpStr)
        End If

        GL2_GetOptionalParam(params, 1, tmpStr, "")
        ' Val of an empty string is 0, so retPenNumber is 0 when no pen is named;
        ' retApplyToAllPens below is what marks that case.
        retPenNumber = Val(tmpStr)

        If tmpStr = "" Then
            retApplyToAllPens = True
        Else
            retApplyToAllPens = False
        End If

    End Sub
    ''' <summary>
    ''' Decoded as kind/value pairs, like AltFontDef; an odd trailing value is dropped.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_LineAttribs(ByVal inpStr As String, ByRef retKinds() As Integer, ByRef retValues() As Double)
        '--------------------------------------------------------------------------------
        ' Given the variable length LA command, gets all of the kind/values.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim iPair As Integer 'pair loop variable
        Dim paramsPerPair As Integer = 2
        Dim pairCount As Integer = paramCount \ paramsPerPair
        ' Fewer than two parameters give three default pairs: kind 1 value 1, kind 2 value 1, kind
        ' 3 value 5.
        If pairCount = 0 Then
            ' Use the default attribs.
            ReDim retKinds(2)
            ReDim retValues(2)
            retKinds(0) = 1
            retValues(0) = 1
            retKinds(1) = 2
            retValues(1) = 1
            retKinds(2) = 3
            retValues(2) = 5
        Else
            ReDim retKinds(pairCount - 1)
            ReDim retValues(pairCount - 1)
            For iPair = 0 To pairCount - 1
                retKinds(iPair) = Val(params(iPair * paramsPerPair + 0))
                retValues(iPair) = Val(params(iPair * paramsPerPair + 1))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Values are taken as x/y pairs. retPtCount equals the array length, paramCount \ 2, so five
    ''' values give two points and the odd last value is ignored. No values give zero-length arrays
    ''' and a count of 0.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_PenUp(ByVal inpStr As String, ByRef xArray() As Double, ByRef yArray() As Double, ByRef retPtCount As Integer)
        '--------------------------------------------------------------------------------
        ' Given the PenUp command, gets all of the point pairs.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim iPair As Integer 'pair loop variable
        Dim paramsPerPair As Integer = 2
        Dim pairCount As Integer = paramCount \ paramsPerPair

        ReDim xArray(pairCount - 1)
        ReDim yArray(pairCount - 1)
        For iPair = 0 To pairCount - 1
            xArray(iPair) = Val(params(iPair * paramsPerPair + 0))
            yArray(iPair) = Val(params(iPair * paramsPerPair + 1))
        Next

        retPtCount = pairCount

    End Sub
    ''' <summary>
    ''' A single value, with fallback "0", rounded to Integer.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_PolygonMode(ByVal inpStr As String, ByRef retPolygonMode As Integer)
        '--------------------------------------------------------------------------------
        ' Given the polygon mode, return it
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)


        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "0")
        retPolygonMode = Val(tmpStr)

    End Sub
    ''' <summary>
    ''' Same pairing as PenUp: retPtCount is paramCount \ 2 and both arrays have that length.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_PlotAbs(ByVal inpStr As String, ByRef xArray() As Double, ByRef yArray() As Double, ByRef retPtCount As Integer)
        '--------------------------------------------------------------------------------
        ' Given the PlotAbs command, gets all of the point pairs.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim iPair As Integer 'pair loop variable
        Dim paramsPerPair As Integer = 2
        ' Parameters divided by their length should give the number of pairs.
        Dim pairCount As Integer = paramCount \ paramsPerPair

        ReDim xArray(pairCount - 1)
        ReDim yArray(pairCount - 1)
        For iPair = 0 To pairCount - 1
            xArray(iPair) = Val(params(iPair * paramsPerPair + 0))
            yArray(iPair) = Val(params(iPair * paramsPerPair + 1))
        Next

        retPtCount = pairCount

    End Sub
    ''' <summary>
    ''' Same pairing, but each pair is an increment; this routine only returns the increments and
    ''' adds them to no position.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_PlotRel(ByVal inpStr As String, ByRef xIncArray() As Double, ByRef yIncArray() As Double, ByRef retIncCount As Integer)
        '--------------------------------------------------------------------------------
        ' Given the PLotRel command, gets all increments.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim iPair As Integer 'pair loop variable
        Dim paramsPerPair As Integer = 2
        Dim pairCount As Integer = paramCount \ paramsPerPair

        ReDim xIncArray(pairCount - 1)
        ReDim yIncArray(pairCount - 1)
        For iPair = 0 To pairCount - 1
            xIncArray(iPair) = Val(params(iPair * paramsPerPair + 0))
            yIncArray(iPair) = Val(params(iPair * paramsPerPair + 1))
        Next

        retIncCount = pairCount

    End Sub

    ''' <summary>
    ''' Same pairing as PenUp and PlotAbs.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_PenDown(ByVal inpStr As String, ByRef xArray() As Double, ByRef yArray() As Double, ByRef retPtCount As Integer)
        '--------------------------------------------------------------------------------
        ' Given the PenDown command, gets all of the point pairs.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim iPair As Integer 'pair loop variable
        Dim paramsPerPair As Integer = 2
        Dim pairCount As Integer = paramCount \ paramsPerPair

        ReDim xArray(pairCount - 1)
        ReDim yArray(pairCount - 1)
        For iPair = 0 To pairCount - 1
            xArray(iPair) = Val(params(iPair * paramsPerPair + 0))
            yArray(iPair) = Val(params(iPair * paramsPerPair + 1))
        Next

        retPtCount = pairCount

    End Sub

    ''' <summary>
    ''' The fill method falls back to "0" and is rounded to Integer.
    ''' </summary>
    Public Sub GL2_GetCmdInfo_FillPolygon(ByVal inpStr As String, ByRef retFillMethod As Integer)
        '--------------------------------------------------------------------------------
        ' Given a FillPolygon command, gets the fill method as an integer.
        '--------------------------------------------------------------------------------

        ' Get all parameters.
        Dim params(0) As String
        Dim paramCount As Integer = 0
        GL2_GetCmdParams(inpStr, params, paramCount)

        Dim tmpStr As String = ""
        GL2_GetOptionalParam(params, 0, tmpStr, "0")
        retFillMethod = Val(tmpStr)

    End Sub
End Module
