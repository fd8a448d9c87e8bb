Imports System.Text
Imports System.Web
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Partial Public Module modPDFobj


    Partial Public Class PDFobj_PageContent
        ''' <summary>
        ''' Returns operands 0 to 3 of the command as two coordinate pairs through the ByRef
        ''' arguments, in operand order x1, y1, x3, y3. Val yields 0 for an operand that does not
        ''' begin with a number. A command with fewer than four operands makes the list indexing
        ''' throw.
        ''' </summary>
        Protected Friend Shared Sub ParseCommand_CubicBezierCurveTo1(inpCmd As PageContent_BasicCommand, ByRef retX1 As Double, ByRef retY1 As Double, ByRef retX3 As Double, ByRef retY3 As Double)
            Dim prvX1 As Double
            Dim prvY1 As Double
            Dim prvX3 As Double
            Dim prvY3 As Double

            prvX1 = Val(inpCmd.cmdParams(0))
            prvY1 = Val(inpCmd.cmdParams(1))
            prvX3 = Val(inpCmd.cmdParams(2))
            prvY3 = Val(inpCmd.cmdParams(3))

            retX1 = prvX1
            retY1 = prvY1
            retX3 = prvX3
            retY3 = prvY3
        End Sub

        ''' <summary>
        ''' Reads the four rectangle operands in order x, y, width, height. Like the other
        ''' ParseCommand helpers, it converts each operand with Val, so a non-numeric operand
        ''' becomes 0 rather than raising an error.
        ''' </summary>
        Protected Friend Shared Sub ParseCommand_Rect(inpCmd As PageContent_BasicCommand, ByRef retX As Double, ByRef retY As Double, ByRef retWidth As Double, ByRef retHeight As Double)
            Dim prvX As Double
            Dim prvY As Double
            Dim prvWidth As Double
            Dim prvHeight As Double

            prvX = Val(inpCmd.cmdParams(0))
            prvY = Val(inpCmd.cmdParams(1))
            prvWidth = Val(inpCmd.cmdParams(2))
            prvHeight = Val(inpCmd.cmdParams(3))

            retX = prvX
            retY = prvY
            retWidth = prvWidth
            retHeight = prvHeight
        End Sub

        ''' <summary>
        ''' Returns the six matrix operands a to f in operand order. This is the same order the
        ''' six-value PDFobj_Matrix constructor takes, so the results can be passed straight into
        ''' it.
        ''' </summary>
        Protected Friend Shared Sub ParseCommand_ModifyMatrix(inpCmd As PageContent_BasicCommand, ByRef retA As Double, ByRef retB As Double, ByRef retC As Double, ByRef retD As Double, ByRef retE As Double, ByRef retF As Double)
            Dim prvA As Double
            Dim prvB As Double
            Dim prvC As Double
            Dim prvD As Double
            Dim prvE As Double
            Dim prvF As Double

            prvA = Val(inpCmd.cmdParams(0))
            prvB = Val(inpCmd.cmdParams(1))
            prvC = Val(inpCmd.cmdParams(2))
            prvD = Val(inpCmd.cmdParams(3))
            prvE = Val(inpCmd.cmdParams(4))
            prvF = Val(inpCmd.cmdParams(5))

            retA = prvA
            retB = prvB
            retC = prvC
            retD = prvD
            retE = prvE
            retF = prvF
        End Sub

        ''' <summary>
        ''' Walks every operand and keeps only those that PDFstr_IsString accepts. Each kept operand
        ''' is unescaped with PDFstr_PDFstringToString and appended, so numeric operands between the
        ''' strings are skipped. The collected text is wrapped in one pair of parentheses.
        ''' </summary>
        Protected Friend Shared Sub ParseCommand_ShowStringEx(inpCmd As PageContent_BasicCommand, ByRef retCharInpCodesToShow() As Integer)
            Dim i As Integer
            Dim prvCurOperand As String
            Dim prvTextB As New StringBuilder("(")

            prvCurOperand = ""
            For i = 0 To inpCmd.cmdParams.Count - 1
                If (PDFstr_IsString(inpCmd.cmdParams(i))) Then
                    prvCurOperand = PDFstr_PDFstringToString(inpCmd.cmdParams(i))
                    prvTextB.Append(prvCurOperand)
                End If
            Next
            prvTextB.Append(")")
        End Sub

        ''' <summary>
        ''' Only operand 0 is used. Each character of the unescaped string becomes one byte through
        ''' Asc, so the result holds exactly one byte per character.
        ''' </summary>
        Protected Friend Shared Sub ParseCommand_ShowString(inpCmd As PageContent_BasicCommand, ByRef retTextUnescapedBytes() As Byte)
            Dim i As Integer

            Dim prvTextS As String = ""
            prvTextS = PDFstr_PDFstringToString(inpCmd.cmdParams(0))

            ' The upper bound is Length - 1, so an empty string gives a bound of -1 and a
            ' zero-length array rather than an error.
            Dim prvUnescapedBytes(prvTextS.Length - 1) As Byte
            For i = 0 To prvTextS.Length - 1
                prvUnescapedBytes(i) = Asc(prvTextS(i))
            Next
            retTextUnescapedBytes = prvUnescapedBytes
        End Sub

        Protected Friend Shared Sub ParseCommand_NextLineAndShowString(inpCmd As PageContent_BasicCommand, ByRef retCharInpCodesToShow() As Integer)
        End Sub

        Protected Friend Shared Sub ParseCommand_NextLineAndShowStringWithSpacing(inpCmd As PageContent_BasicCommand, ByRef retCharInpCodesToShow() As Integer)
        End Sub

        ''' <summary>
        ''' Common base for parsed content-stream commands. cmdRaw keeps the command's raw source
        ''' text, which Mapping_From_ToUnicodeCMAP later re-splits into tokens. The constructor is
        ''' Protected, so only derived command types can be created.
        ''' </summary>
        Public MustInherit Class PageContent_Command
            Public cmdRaw As String
            Protected Sub New()
            End Sub
        End Class

        ''' <summary>
        ''' Holds one operator together with the operand tokens that preceded it in the content
        ''' stream. Operands stay as raw strings and are converted only by the ParseCommand helpers.
        ''' </summary>
        Public Class PageContent_BasicCommand
            Inherits PageContent_Command

            Public cmdParams As List(Of String)
            Public cmdOperator As String

            Public Sub New(ByVal cmdOperands As List(Of String), cmdOperator As String, cmdRawString As String, containerDoc As PDFobj_Document)
                MyBase.New()
                cmdParams = New List(Of String)
                ' The operands are copied into a list this object owns, so later changes to the
                ' caller's list do not reach cmdParams.
                cmdParams.AddRange(cmdOperands)
                Me.cmdOperator = cmdOperator
                cmdRaw = cmdRawString
            End Sub

        End Class

        ''' <summary>
        ''' Represents an inline image. Its parameters and data are reached through a PDFobj_Dict
        ''' supplied at construction.
        ''' </summary>
        Public Class PageContent_InlineImage
            Inherits PageContent_Command

            Private pos_ID As Integer = 0

            Private paramsAsDict As PDFobj_Dict = Nothing
            Private containerDoc As PDFobj_Document = Nothing

            Protected Friend Sub New(ByVal cmdRawString As String, containerDoc As PDFobj_Document, dictForInlineImage As PDFobj_Dict)
                MyBase.New()

                cmdRaw = cmdRawString
                Me.containerDoc = containerDoc
                Me.paramsAsDict = dictForInlineImage
            End Sub

            ''' <summary>
            ''' If no dictionary was supplied, an empty one is created on first use. Lookups then
            ''' return defaultReturnValue instead of failing on Nothing. The created dictionary
            ''' stays in the field for later calls.
            ''' </summary>
            Public Function GetImagePropValue(ByVal propName As String, Optional defaultReturnValue As String = "", Optional resolveIndirectRef As Boolean = False) As String
                Dim prvDefaultReturnValue As String

                If (IsNothing(Me.paramsAsDict)) Then
                    prvDefaultReturnValue = ""
                    Me.paramsAsDict = New PDFobj_Dict(Me.containerDoc, 0, 0, "", -1, -1, -1, -1, prvDefaultReturnValue)
                End If

                Return Me.paramsAsDict.GetPropValue(propName, defaultReturnValue, resolveIndirectRef)
            End Function

            Public Function GetImage_AsBitmapImage() As Windows.Media.Imaging.BitmapSource
                ' Unlike GetImagePropValue, this does not create a dictionary when none was
                ' supplied, so it relies on paramsAsDict having been set by the constructor.
                Return Me.paramsAsDict.GetStreamBytes_AsBitmapImage
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Font data built from a font dictionary. Mappings is the central table: FromDict fills it,
    ''' and both text decoding and width measurement go through it. Its keys are the font's
    ''' character codes and its values are the codes those characters decode to.
    ''' </summary>
    Public Class PDFobj_Font
        Public Tag As String = ""
        ''' <summary>
        ''' Key is a character code from the font; value is the decoded code (a Unicode value, or
        ''' for CharProcs fonts a number taken from the glyph name). Entries from ToUnicode are
        ''' added first and are never overwritten by the Encoding Differences.
        ''' </summary>
        Protected Friend Mappings As New SortedList(Of Integer, Integer)
        ''' <summary>
        ''' Glyph widths keyed by character code, starting at /FirstChar. GetTextWidth divides their
        ''' sum by 1000.
        ''' </summary>
        Protected Friend CharWidths As New SortedList(Of Integer, Double)
        Protected Friend CharMetrics As New SortedList(Of Integer, CharInfo)
        Protected Friend objDict As PDFobj_Dict = Nothing

        Public Structure CharInfo
            Public charName As String
            Public charCode As Integer
            Public Aspace As Double
            Public Bspace As Double
            Public Cspace As Double
            Public xIncrement As Double
            Public yIncrement As Double
            Public BaselineOffset As Double
            Public Height As Double
            Public Width As Double
            Public charObjID As Integer
            Public charObjGen As UInt16
        End Structure

        Public Structure FontInfo
            Public FaceName As String
            Public PDFfontSubType As String
            Public numChars As Integer
        End Structure

        ''' <summary>
        ''' Builds the font in three passes over the dictionary. First the ToUnicode CMap, which
        ''' replaces Mappings wholesale. Next the Encoding Differences, which only fill codes that
        ''' are still unmapped. Last the Widths array. The order matters because the Differences
        ''' pass checks for keys the ToUnicode pass already added.
        ''' </summary>
        Public Shared Function FromDict(inpDict_Font As PDFobj_Dict) As PDFobj_Font
            Dim retFont As New PDFobj_Font(Nothing, 0, 0, "", 0)
            Dim prvToUnicodeStr As String
            retFont.objDict = inpDict_Font

            'Kijk of er een ToUnicode-tabel is.
            prvToUnicodeStr = inpDict_Font.GetPropValue("/ToUnicode", "", True)
            ' /ToUnicode may be an indirect reference or inline CMap text. When it parses as a
            ' reference, the stream of the referenced object is decoded and used as the CMap text.
            ' Otherwise the value itself is parsed.
            If (prvToUnicodeStr <> "") Then
                Dim prvObjOfs As Integer
                Dim prvObjGen As UInt16
                If (PDFstr_ParseObjectRef(prvToUnicodeStr, prvObjOfs, prvObjGen) = True) Then
                    Dim prvToUniCodeRefObj As PDFobj_Object
                    prvToUniCodeRefObj = inpDict_Font.objDocContainer.FindObject_ByIDandGen(prvToUnicodeStr)
                    Dim prvToUniCodeRefDict As PDFobj_Dict = CType(prvToUniCodeRefObj, PDFobj_Dict)
                    prvToUnicodeStr = prvToUniCodeRefDict.GetStreamBytes_Decoded_AsUnformattedStringBuilder.ToString
                End If
                retFont.Mappings = Mapping_From_ToUnicodeCMAP(prvToUnicodeStr)
            End If

            Dim prvUseCharCodes As Boolean
            Dim prvCharProcs As PDFobj_Dict = Nothing
            prvUseCharCodes = False
            Dim i As Integer
            Dim prvFirstChar As Integer
            Dim prvLastChar As Integer

            ' Defaults are FirstChar 0 and LastChar -1. When neither is present, the widths loop
            ' bound becomes Math.Min(-1, count - 1), which is at most -1, so no widths are stored.
            prvFirstChar = Val(inpDict_Font.GetPropValue("/FirstChar", "0"))
            prvLastChar = Val(inpDict_Font.GetPropValue("/LastChar", "-1"))

            Dim prvCharProcsS As String
            prvCharProcsS = inpDict_Font.GetPropValue("/CharProcs", "", True)
            ' A /CharProcs entry switches how Differences glyph names are read. The name after the
            ' slash is parsed as a hexadecimal number instead of being looked up in the glyph
            ' list, so "/41" maps to &h41 = 65.
            If (prvCharProcsS <> "") Then
                prvUseCharCodes = True
                prvCharProcs = New PDFobj_Dict(Nothing, 1, 0, "", -1, -1, -1, -1, prvCharProcsS)
            End If

            Dim prvEncoding As String
            prvEncoding = inpDict_Font.GetPropValue("/Encoding", "", True)

            Dim DictEncoding As PDFobj_Dict
            Dim prvDifferences As String = ""
            Dim prvDifferencesArr(0 To 0) As String
            Dim prvDifferencesItemReadPos As Integer
            Dim prvFirstCode As Integer
            Dim prvCharCode As Integer
            If (prvEncoding <> "") Then
                prvEncoding = prvEncoding
                ' Only an Encoding value that contains /Differences is parsed. A bare encoding
                ' name adds nothing to Mappings.
                If (InStr(1, prvEncoding, "/Differences") <> 0) Then
                    DictEncoding = New PDFobj_Dict(Nothing, 1, 0, "", -1, -1, -1, -1, prvEncoding)
                    DictEncoding = DictEncoding
                    prvDifferences = DictEncoding.GetPropValue("/Differences")
                    PDFstr_SeparateArray(prvDifferences, prvDifferencesArr, prvDifferencesItemReadPos)
                    prvDifferencesArr = prvDifferencesArr
                    ' Differences is a flat token list. A number sets the starting code, and each
                    ' following name takes the next code. For [32 /space /exclam 65 /A], code 32
                    ' gets space, 33 gets exclam, and 65 gets A, because prvCharCode resets to 0
                    ' at each number.
                    For i = 0 To prvDifferencesItemReadPos - 1
                        If (prvDifferencesArr(i).StartsWith("/") = False) Then
                            prvFirstCode = Val(prvDifferencesArr(i))
                            prvCharCode = 0

                        Else
                            Dim prvPSname As String
                            prvPSname = prvDifferencesArr(i)
                            If (prvUseCharCodes = True) Then
                                ' A code that already has an entry, for example from ToUnicode,
                                ' keeps that entry. This check also prevents SortedList.Add from
                                ' throwing on a duplicate key.
                                If (retFont.Mappings.ContainsKey(prvFirstCode + prvCharCode) = True) Then Continue For
                                Dim prvCurHex As Integer
                                prvCurHex = Val("&h" + Mid(prvPSname, 2))
                                retFont.Mappings.Add(prvFirstCode + prvCharCode, prvCurHex)
                            Else
                                If (retFont.Mappings.ContainsKey(prvFirstCode + prvCharCode) = True) Then Continue For
                                Dim prvUnicodeCharCode As Integer
                                prvUnicodeCharCode = PDFstr_PScharNameToUnicode(prvPSname)
                                retFont.Mappings.Add(prvFirstCode + prvCharCode, prvUnicodeCharCode)
                            End If
                            prvCharCode += 1
                        End If
                    Next
                End If
            End If

            Dim prvWidths As String
            Dim prvWidthsArr(-1) As String
            Dim prvWidthsCount As Integer = 0
            prvWidths = inpDict_Font.GetPropValue("/Widths", "", True)
            PDFstr_SeparateArray(prvWidths, prvWidthsArr, prvWidthsCount)
            ' The count is limited by both the declared range and the array length. With FirstChar
            ' 32, LastChar 34 and Widths [250 333 408 500], the bound is Math.Min(2, 3) = 2. Codes
            ' 32, 33 and 34 get 250, 333 and 408, and the fourth width is ignored.
            For i = 0 To Math.Min(prvLastChar - prvFirstChar, prvWidthsCount - 1)
                retFont.CharWidths.Add(prvFirstChar + i, Val(prvWidthsArr(i)))
            Next

            Return retFont
        End Function

#Disable Warning BC42105
        ''' <summary>
        ''' Runs the CMap text through the content-stream parser. The tokens before an end operator
        ''' therefore arrive as that end command's operands, which is why only the end cases do any
        ''' work and the begin cases are empty. The final token of each command is its operator.
        ''' </summary>
        Private Shared Function Mapping_From_ToUnicodeCMAP(ToUnicodeCMAP As String) As SortedList(Of Integer, Integer)
            Dim retMapping As New SortedList(Of Integer, Integer)
            Dim rcvToUniCodeCmd As New PDFobj_PageContent
            rcvToUniCodeCmd = PDFobj_PageContent.FromContentsString(ToUnicodeCMAP)

            Dim prvCodeSpaceFrom As Integer = 0
            Dim prvCodeSpaceTo As Integer = 0

            Dim prvUnicodeFrom As Integer = 0
            Dim prvUnicodeTo As Integer = 0
            Dim prvUnicodeFromB(0) As Byte
            Dim prvUnicodeToB(0) As Byte

            Dim prvUnicodeRangeTo As Integer = 0
            Dim prvUnicodeRangeToB(0) As Byte

            Dim lines(rcvToUniCodeCmd.Commands.Count - 1) As String
            Dim i As Integer
            Dim j As Integer
            Dim k As Integer
            For i = 0 To rcvToUniCodeCmd.Commands.Count - 1
                ' Carriage returns are removed and the text is trimmed before re-splitting, so
                ' line breaks inside a block do not become part of a token.
                lines(i) = Trim(Replace(rcvToUniCodeCmd.Commands(i).cmdRaw, vbCr, ""))
                Dim prvParams(0) As String
                Dim prvReadPos As Integer = 0
                Call PDFstr_SeparateArray(lines(i), prvParams, prvReadPos)
                Dim cmdLiteral As String = ""
                ' The last token is treated as the operator. A command that yields no tokens
                ' leaves cmdLiteral empty and falls through to Case Else.
                If prvParams.Count > 0 Then cmdLiteral = prvParams(prvParams.Length - 1)
                Select Case cmdLiteral
                    Case "begincodespacerange"
                    Case "endcodespacerange"
                        ' Only the first codespace pair is read. Each hex token is decoded to
                        ' bytes and then converted to an integer.
                        StreamFilter_AsciiHex_DecodeString(prvParams(0), prvUnicodeFromB)
                        prvCodeSpaceFrom = PDF_ArrayB_ToULong(prvUnicodeFromB, 0, prvUnicodeFromB.Count)
                        StreamFilter_AsciiHex_DecodeString(prvParams(1), prvUnicodeToB)
                        prvCodeSpaceTo = PDF_ArrayB_ToULong(prvUnicodeToB, 0, prvUnicodeToB.Count)
                    Case "beginbfchar", "begincidchar"
                    Case "endbfchar", "endcidchar"
                        ' Entries come in pairs: a source code, then a destination. For example,
                        ' <0003> <0041> maps 3 to &h41. A destination that starts with "/" is a
                        ' glyph name resolved through PDFstr_PScharNameToUnicode. A source code
                        ' repeated in the same CMap makes SortedList.Add throw.
                        For j = 0 To prvParams.Length - 2 Step 2
                            StreamFilter_AsciiHex_DecodeString(prvParams(j), prvUnicodeFromB)
                            prvUnicodeFrom = PDF_ArrayB_ToULong(prvUnicodeFromB, 0, prvUnicodeFromB.Count)
                            If prvParams(j + 1).StartsWith("/") Then
                                prvUnicodeTo = PDFstr_PScharNameToUnicode(prvParams(j + 1))
                                retMapping.Add(prvUnicodeFrom, prvUnicodeTo)
                            Else
                                StreamFilter_AsciiHex_DecodeString(prvParams(j + 1), prvUnicodeToB)
                                prvUnicodeTo = PDF_ArrayB_ToULong(prvUnicodeToB, 0, prvUnicodeToB.Count)
                                retMapping.Add(prvUnicodeFrom, prvUnicodeTo)
                            End If
                        Next
                    Case "beginbfrange", "begincidrange"
                    Case "endbfrange", "endcidrange"
                        ' Entries come in triples: low code, high code and destination. The number
                        ' of mapped codes is high - low + 1, so <0003> <0013> covers 17 codes.
                        For j = 0 To prvParams.Length - 2 Step 3
                            StreamFilter_AsciiHex_DecodeString(prvParams(j), prvUnicodeFromB)
                            prvUnicodeFrom = PDF_ArrayB_ToULong(prvUnicodeFromB, 0, prvUnicodeFromB.Count)
                            StreamFilter_AsciiHex_DecodeString(prvParams(j + 1), prvUnicodeToB)
                            prvUnicodeTo = PDF_ArrayB_ToULong(prvUnicodeToB, 0, prvUnicodeToB.Count)
                            Dim prvCharMapCount As Integer
                            prvCharMapCount = prvUnicodeTo - prvUnicodeFrom + 1
                            ' In the array form, each name in turn takes the next code from the
                            ' low code upward. Only Math.Min(range size, names found) entries are
                            ' added, so surplus names or surplus codes are ignored.
                            If prvParams(j + 2).StartsWith("[") Then
                                'example : endbfrange
                                '< 0003 > < 0013 > [/A /B /C]
                                Dim prvPSnames(0) As String
                                prvReadPos = 0
                                Call PDFstr_SeparateArray(prvParams(j + 2), prvPSnames, prvReadPos)
                                For k = 0 To Math.Min(prvCharMapCount, prvReadPos) - 1
                                    prvUnicodeRangeTo = PDFstr_PScharNameToUnicode(prvPSnames(k))
                                    retMapping.Add(prvUnicodeFrom + k, prvUnicodeRangeTo)
                                Next
                            Else
                                'example : endbfrange
                                '< 0003 > < 0013 > < 0018 >
                                StreamFilter_AsciiHex_DecodeString(prvParams(j + 2), prvUnicodeRangeToB)
                                prvUnicodeRangeTo = PDF_ArrayB_ToULong(prvUnicodeRangeToB, 0, prvUnicodeRangeToB.Count)
                                ' The count is clamped so destinations stop at &hFFFF. For <0003>
                                ' <0013> <0018>, the count stays 17 and codes 3 to &h13 map to
                                ' &h18 to &h28. A destination of &hFFF0 with a range of 32 is cut
                                ' to 16 entries. Math.Max(1, ...) still keeps one entry when the
                                ' destination is &h10000 or more.
                                prvCharMapCount = Math.Min(prvCharMapCount, Math.Max(1, &H10000 - prvUnicodeRangeTo))
                                For k = 0 To prvCharMapCount - 1
                                    retMapping.Add(prvUnicodeFrom + k, prvUnicodeRangeTo + k)
                                Next
                            End If
                        Next
                    ' The notdef blocks are recognised but produce no mappings.
                    Case "beginnotdefchar"
                    Case "endnotdefchar"
                    Case "beginnotdefrange"
                    Case "endnotdefrange"
                    Case Else
                End Select
            Next

            Return retMapping
        End Function
#Enable Warning BC42105


        ''' <summary>
        ''' The constructor is Private, so callers get fonts through FromDict, which builds a
        ''' placeholder and then replaces objDict. /Type is forced to /Font when no header text was
        ''' given or the parsed type differs.
        ''' </summary>
        Private Sub New(containerDoc As PDFobj_Document, objID As Integer, objGen As UInt16, diskFileName As String, diskFNum As Long, Optional offsetOnDisk As Long = -1, Optional containerObjID As Integer = -1, Optional idxInContainer As Short = -1, Optional dictHeaderStr As String = "")
            objDict = New PDFobj_Dict(containerDoc, objID, objGen, diskFileName, diskFNum, offsetOnDisk, containerObjID, idxInContainer, dictHeaderStr)

            If dictHeaderStr = "" OrElse objDict.objType <> "/Font" Then objDict.SetPropValue("/Type", "/Font")
        End Sub

        ''' <summary>
        ''' Turns raw string bytes into decoded codes, and the output holds the Mappings values, not
        ''' the raw codes. Type0 fonts with an Identity encoding take two bytes per code, high byte
        ''' first. For example, bytes 0 and 65 give 65, which is replaced by Mappings(65) when that
        ''' key exists and otherwise kept as 65.
        ''' </summary>
        Public Function CharBytesToCharCodes(ByRef inpBytes() As Byte, ByRef retCharCodes() As Integer) As Boolean
            Dim i As Integer
            Dim j As Integer
            Dim prvOutPos As Integer = 0
            ' Each code consumes at least one byte, so the byte count is an upper bound on the
            ' output size. The array is trimmed to prvOutPos after the loop.
            ReDim retCharCodes(0 To inpBytes.Length - 1)

            If objDict.GetPropValue("/Subtype", "", True) = "/Type0" Then
                Select Case objDict.GetPropValue("/Encoding", "", True)
                    Case "/Identity-H", "/Identity-V"
                        For i = 0 To inpBytes.Length - 1 Step 2
                            retCharCodes(prvOutPos) = inpBytes(i) * 256 + inpBytes(i + 1)
                            If Mappings.ContainsKey(retCharCodes(prvOutPos)) Then retCharCodes(prvOutPos) = Mappings(retCharCodes(prvOutPos))
                            prvOutPos += 1
                        Next
                        ReDim Preserve retCharCodes(0 To prvOutPos - 1)
                        Return True
                End Select
            End If

            Dim prvCurValue As Integer
            Dim prvLastMapped As Integer
            ' For other fonts, each position tries the values of 1 up to 4 bytes, fewer near the
            ' end of the input. The first length whose value is a Mappings key wins, so shorter
            ' codes take priority over longer ones.
            For i = 0 To inpBytes.Length - 1
                Dim k As Integer
                k = 4
                If (inpBytes.Length - i) < k Then k = inpBytes.Length - i
                prvLastMapped = -1
                For j = 1 To k
                    prvCurValue = PDF_ArrayB_ToULong(inpBytes, i, j)
                    If (Mappings.ContainsKey(prvCurValue) = True) Then
                        retCharCodes(prvOutPos) = Mappings(prvCurValue)
                        prvLastMapped = Mappings(prvCurValue)
                        ' Together with the loop's own increment, this moves i past all j bytes
                        ' just consumed. A position where no length matches produces no output and
                        ' advances by one byte.
                        i += j - 1
                        prvOutPos += 1
                        Exit For
                    End If
                Next
                If prvLastMapped = -1 Then
                    inpBytes = inpBytes
                End If
            Next
            ReDim Preserve retCharCodes(0 To prvOutPos - 1)

            Return True
        End Function

        ''' <summary>
        ''' A leading EF BB BF byte order mark means UTF-8, and a leading FE FF means UTF-16
        ''' big-endian. In either case the mark is skipped and the rest is decoded directly. All
        ''' other input goes through the font's Mappings.
        ''' </summary>
        Public Function GetDecodedText(ByRef charBytes() As Byte) As String
            If charBytes.Length > 2 Then
                If charBytes(0) = 239 AndAlso charBytes(1) = 187 AndAlso charBytes(2) = 191 Then
                    Return System.Text.Encoding.UTF8.GetString(charBytes, 3, charBytes.Length - 3)
                End If
            End If
            If charBytes.Length > 1 Then
                If charBytes(0) = 254 AndAlso charBytes(1) = 255 Then
                    Return System.Text.Encoding.BigEndianUnicode.GetString(charBytes, 2, charBytes.Length - 2)
                End If
            End If

            Dim prvRetInt(-1) As Integer
            CharBytesToCharCodes(charBytes, prvRetInt)
            Return GetDecodedText(prvRetInt)
        End Function

        ''' <summary>
        ''' Keeps only codes that occur as some value in Mappings, so codes the font does not map to
        ''' are dropped. For example, with Mappings {1 -&gt; 65}, the input [65, 66] gives "A".
        ''' ContainsValue scans the whole list for each character.
        ''' </summary>
        Public Function GetDecodedText(ByRef charInpCodes() As Integer) As String
            Dim prvRetB As New StringBuilder
            Dim prvUseChar As Boolean = True
            Dim i As Integer

            For i = 0 To charInpCodes.Length - 1
                prvUseChar = Mappings.ContainsValue(charInpCodes(i))
                If prvUseChar = True Then
                    prvRetB.Append(ChrW(charInpCodes(i)))
                Else
                End If
            Next

            Return prvRetB.ToString
        End Function

        ''' <summary>
        ''' Works backwards from each decoded value to the first character code that maps to it,
        ''' then looks that code up in CharWidths. Values not found in Mappings are skipped. Widths
        ''' are in thousandths of the point size: widths 500 and 250 at 12 pt give 750 * 12 / 1000 =
        ''' 9 pt. The height is simply the point size.
        ''' </summary>
        Public Function GetTextWidth(inpCharVals As IEnumerable(Of Integer), inpPtSize As Double, ByRef retDimensionsPts As SizeF) As Boolean
            'EXPERIMENTAL, not correct for Type0 fonts.
            Dim i As Integer
            Dim prvCharMapIdx As Integer
            Dim prvCharCode As Integer
            Dim prvCharWidth As Double
            Dim prvWidthSum As Double = 0

            For i = 0 To inpCharVals.Count - 1
                prvCharMapIdx = Mappings.IndexOfValue(inpCharVals(i))
                If prvCharMapIdx < 0 Then Continue For
                prvCharCode = Mappings.Keys(prvCharMapIdx)
                prvCharWidth = CharWidths(prvCharCode)
                prvWidthSum += (prvCharWidth)
            Next

            retDimensionsPts.Height = inpPtSize
            retDimensionsPts.Width = prvWidthSum * inpPtSize / 1000

            Return True
        End Function

        ''' <summary>
        ''' Strips an optional leading slash and searches the CMAP_AGL resource for a line feed, the
        ''' name and a semicolon. The delimiters on both sides keep "A" from matching inside a
        ''' longer name. A name that is not found returns 0.
        ''' </summary>
        Public Shared Function PDFstr_PScharNameToUnicode(psCharName As String) As Integer
            Dim prvSearchStr As String
            If psCharName(0) = "/" Then
                prvSearchStr = vbLf & Mid(psCharName, 2) & ";"
            Else
                prvSearchStr = vbLf & psCharName & ";"
            End If

            'POC Retrieves value from char. name
            Dim prvStartPos As Integer
            Dim prvEndPos As Integer
            Dim prvCurStr As String
            Dim prvUnicode As Integer = 0

            prvStartPos = InStr(1, My.Resources.CMAP_AGL, prvSearchStr)
            If prvStartPos < 1 Then Return 0
            ' Searching from the match position finds the semicolon that ends the name. The value
            ' then runs up to the next carriage return, so each resource line is expected to be
            ' name;hex ending in CR LF.
            prvStartPos = InStr(prvStartPos, My.Resources.CMAP_AGL, ";") + 1
            prvEndPos = InStr(prvStartPos, My.Resources.CMAP_AGL, vbCr)
            prvCurStr = Trim(Mid(My.Resources.CMAP_AGL, prvStartPos, prvEndPos - prvStartPos))
            'Copy only the first hex-code, maybe there is more than one unicode value in the conversion table for each char name. -> Only one is used...
            prvEndPos = InStr(prvCurStr, " ")
            ' Only the first space-separated hex token is kept. It is parsed with the "&h" prefix
            ' as a hexadecimal number.
            If prvEndPos > 0 Then prvCurStr = Left(prvCurStr, prvEndPos - 1)
            prvUnicode = Val("&h" + prvCurStr)

            Return prvUnicode
        End Function
    End Class

    Partial Public Class PDFobj_Matrix
        Implements IDisposable

#Disable Warning BC40025 ' El tipo o el miembro utiliza un tipo genérico o multiplicador de matriz que no es compatible con este idioma
        ''' <summary>
        ''' The GDI+ matrix holds a, b, c, d, e and f as M11, M12, M21, M22, dx and dy. Every
        ''' transforming method clones it first, so existing PDFobj_Matrix instances are never
        ''' changed by those methods.
        ''' </summary>
        Private prvGDImatrix As System.Drawing.Drawing2D.Matrix = Nothing
#Enable Warning BC40025 ' El tipo o el miembro utiliza un tipo genérico o multiplicador de matriz que no es compatible con este idioma

        Public Sub New(pdfMatrixStr As String)
            Dim prvValsS(0 To 0) As String
            Dim prvValsC As Integer
            PDFstr_SeparateArray(pdfMatrixStr, prvValsS, prvValsC)
            If prvValsC <> 6 AndAlso prvValsC <> 7 Then
            End If
            Dim valA As Double
            Dim valB As Double
            Dim valC As Double
            Dim valD As Double
            Dim valE As Double
            Dim valF As Double

            ' Only the first six tokens are used, in PDF order a b c d e f.
            valA = Val(prvValsS(0))
            valB = Val(prvValsS(1))
            valC = Val(prvValsS(2))
            valD = Val(prvValsS(3))
            valE = Val(prvValsS(4))
            valF = Val(prvValsS(5))

            ' The GDI+ Matrix stores Single values, so the Double inputs are narrowed to single
            ' precision here.
            prvGDImatrix = New System.Drawing.Drawing2D.Matrix(valA, valB, valC, valD, valE, valF)
        End Sub

        Public Sub New(ByVal valA As Double, ByVal valB As Double, ByVal valC As Double, ByVal valD As Double, ByVal valE As Double, ByVal valF As Double)
            prvGDImatrix = New System.Drawing.Drawing2D.Matrix(valA, valB, valC, valD, valE, valF)
        End Sub

        Public Sub New(gdiMatrix As System.Drawing.Drawing2D.Matrix)
            ' The given matrix is stored as is, not copied, so disposing this object also disposes
            ' the caller's matrix.
            prvGDImatrix = gdiMatrix
        End Sub

        Public Shared Function GetIdentityMatrix() As PDFobj_Matrix
            Dim retMatrix As New PDFobj_Matrix(1.0, 0.0, 0.0, 1.0, 0.0, 0.0)
            Return retMatrix
        End Function

        ''' <summary>
        ''' The GDI+ Multiply overload without an order argument prepends. The result therefore
        ''' applies matrixToConcat first and this matrix second. For example, if this matrix is a
        ''' translation by (10, 0) and the argument scales by 2, the point (1, 0) goes to (2, 0) and
        ''' then to (12, 0).
        ''' </summary>
        Public Function Multiply(matrixToConcat As PDFobj_Matrix) As PDFobj_Matrix
            Dim prvNewGdiMatrix As System.Drawing.Drawing2D.Matrix
            prvNewGdiMatrix = prvGDImatrix.Clone

            prvNewGdiMatrix.Multiply(matrixToConcat.prvGDImatrix)

            Dim prvNewM As PDFobj_Matrix
            prvNewM = New PDFobj_Matrix(prvNewGdiMatrix)

            Return prvNewM
        End Function

        Public Function Translate(xTrans As Double, yTrans As Double) As PDFobj_Matrix
            Dim prvNewGdiMatrix As System.Drawing.Drawing2D.Matrix
            prvNewGdiMatrix = prvGDImatrix.Clone

            ' The translation is also prepended, so it happens in this matrix's own coordinates.
            ' After a scale by 2, Translate(5, 0) moves the origin to (10, 0).
            prvNewGdiMatrix.Translate(xTrans, yTrans)

            Dim prvNewM As PDFobj_Matrix
            prvNewM = New PDFobj_Matrix(prvNewGdiMatrix)

            Return prvNewM
        End Function

        Public Function Rotate(angleCCW As Double) As PDFobj_Matrix
            'CCW: Counter Clock Wise
            Dim prvNewGdiMatrix As System.Drawing.Drawing2D.Matrix

            'Convert from CCW to CW
            angleCCW = angleCCW Mod 360
            ' The angle is reduced before conversion. 90 becomes 270, 0 gives 360 Mod 360 = 0, and
            ' -90 stays -90 under Mod, then 450 Mod 360 gives 90.
            Dim angleCW As Double
            angleCW = 360 - angleCCW
            angleCW = angleCW Mod 360

            prvNewGdiMatrix = prvGDImatrix.Clone
            ' Like Translate and Scale, the GDI+ rotation is prepended to the existing transform.
            prvNewGdiMatrix.Rotate(angleCW)

            Dim prvNewM As PDFobj_Matrix
            prvNewM = New PDFobj_Matrix(prvNewGdiMatrix)

            Return prvNewM
        End Function

        Public Function TransformPoints(inpPoints As IEnumerable(Of PointF)) As List(Of PointF)
            ' The points are copied into an array because GDI+ transforms the array in place. The
            ' caller's sequence is left unchanged, and the results carry Single precision.
            Dim prvPointA() As PointF = inpPoints.ToArray

            prvGDImatrix.TransformPoints(prvPointA)

            Dim retList As New List(Of PointF)(prvPointA)
            Return retList
        End Function

        Public Function Scale(xScale As Double, yScale As Double) As PDFobj_Matrix
            Dim prvNewGdiMatrix As System.Drawing.Drawing2D.Matrix
            prvNewGdiMatrix = prvGDImatrix.Clone

            ' The scaling is prepended, so it acts in the matrix's own coordinates before the
            ' existing transform.
            prvNewGdiMatrix.Scale(xScale, yScale)

            Dim prvNewM As PDFobj_Matrix
            prvNewM = New PDFobj_Matrix(prvNewGdiMatrix)

            Return prvNewM
        End Function

        Public Function GetXY() As PointF
            ' Elements 4 and 5 are the e and f translation terms.
            Return New PointF(prvGDImatrix.Elements(4), prvGDImatrix.Elements(5))
        End Function

        Public Sub GetValues(ByRef valA As Double, ByRef valB As Double, ByRef valC As Double, ByRef valD As Double, ByRef valE As Double, ByRef valF As Double)
            valA = prvGDImatrix.Elements(0)
            valB = prvGDImatrix.Elements(1)
            valC = prvGDImatrix.Elements(2)
            valD = prvGDImatrix.Elements(3)
            valE = prvGDImatrix.Elements(4)
            valF = prvGDImatrix.Elements(5)
        End Sub

        Public Overrides Function ToString() As String
            Dim valA As Double
            Dim valB As Double
            Dim valC As Double
            Dim valD As Double
            Dim valE As Double
            Dim valF As Double
            Me.GetValues(valA, valB, valC, valD, valE, valF)

            Dim retStr As String
            ' The values are written space-separated in a b c d e f order, the same order the
            ' string constructor reads them back.
            retStr = PDFstr_FormatNumber(valA) & " " & PDFstr_FormatNumber(valB) & " " & PDFstr_FormatNumber(valC) & " " & PDFstr_FormatNumber(valD) & " " & PDFstr_FormatNumber(valE) & " " & PDFstr_FormatNumber(valF)

            Return retStr
        End Function

        Private disposedValue As Boolean

        Protected Overridable Sub Dispose(disposing As Boolean)
            ' disposedValue makes repeated calls do nothing. The GDI+ matrix is released only when
            ' disposing is True.
            If Not disposedValue Then
                If disposing Then
                    ' Note gdi graphics trxform matrix must be done last
                    If (Not IsNothing(prvGDImatrix)) Then prvGDImatrix.Dispose()
                End If

                disposedValue = True
            End If
        End Sub
    End Class

End Module
