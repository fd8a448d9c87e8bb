' Evaluates flat expression strings, copies a string or a file into a MemoryStream, and declares
' the structures that describe documents, pages, fonts, images, rectangles, text boxes and text
' wrapping. The evaluator rewrites its input as it goes. Each pass finds an operator, takes the
' operand text on each side, computes a value and splices the result back in as text, repeating
' until no operator of that pass is left. The fixed order of the passes sets precedence: ^, then *
' / % \, then + -, then < > = ~, then &, then |. Both stream loaders write their source into the
' given stream from position 0 in blocks of up to 32000.
Imports System.IO

Partial Public Class clsConvert_XML2AFP
	''' <summary>
	''' Returns the reduced string, which is a single number or TRUE/FALSE when every part reduced,
	''' and otherwise whatever text is left after the last pass. The ^, + -, &amp; and | passes
	''' search from the left, so equal operators apply left to right.
	''' </summary>
	Private Function VELVODOR_StringMath_ReduceExpression_InsideParenthesis(inpStr As String) As String
		Dim tempStr As String = ""
		Dim tempResult As Double = 0
		Dim delimPtr As Integer
		Dim charPtr As Integer
		Dim tempAtPtr As Integer
		Dim tempCharPtr As Integer
		Dim tempChar As String = ""
		Dim tempMathsChars As String
		Dim tempVal1, tempVal2 As Double

		' Every character in this set ends an operand during the boundary scans, so digits, the
		' decimal point, letters and spaces all count as operand text.
		tempMathsChars = "^*/%\+-=~<>&|"

		Do
			' For example, 2^3^2 takes the ^ at 2 first, giving 8. The string becomes 8^2, and the
			' next iteration gives 64.
			delimPtr = InStr(1, inpStr, "^")
			If delimPtr <> 0 Then
				' An operand runs from the operator outward to the next character found in
				' tempMathsChars. Spaces and letters therefore become part of it. Val then reads
				' only its leading number, which is why the left slice may include the operator
				' itself. In the + - and comparison passes a - in the first place is taken into the
				' left operand as its sign.
				For charPtr = delimPtr - 1 To 1 Step -1
					tempChar = Mid(inpStr, charPtr, 1)
					If InStr(1, tempMathsChars, tempChar) = 0 Then
						tempAtPtr = charPtr
					Else
						Exit For
					End If
				Next
				For charPtr = delimPtr + 1 To inpStr.Length
					tempChar = Mid(inpStr, charPtr, 1)
					If InStr(1, tempMathsChars, tempChar) = 0 Then
						tempCharPtr = charPtr
					Else
						Exit For
					End If
				Next
				tempVal1 = Val(Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr + 1))
				tempVal2 = Val(Mid(inpStr, delimPtr + 1, tempCharPtr - delimPtr))
				tempResult = tempVal1 ^ tempVal2
				' Left and Mid replace left operand, operator and right operand with the result
				' text, so the next InStr sees the shortened string.
				inpStr = Left(inpStr, tempAtPtr - 1) & CStr(tempResult) & Mid(inpStr, tempCharPtr + 1)
			Else
				Exit Do
			End If
		Loop

		Do
			Dim delimPtr1 As Integer = InStr(1, inpStr, "*")
			Dim delimPtr2 As Integer = InStr(1, inpStr, "/")
			Dim delimPtr3 As Integer = InStr(1, inpStr, "%")
			Dim delimPtr4 As Integer = InStr(1, inpStr, "\")
			' The pass ends only when none of the four operators remains. Otherwise
			' VELVODOR_StringMath_GetLowestValue picks one position from the comma-separated list.
			If delimPtr1 = 0 And delimPtr2 = 0 And delimPtr3 = 0 And delimPtr4 = 0 Then
				Exit Do
			Else
				delimPtr = VELVODOR_StringMath_GetLowestValue(CStr(delimPtr1) & "," & CStr(delimPtr2) & "," & CStr(delimPtr3) & "," & CStr(delimPtr4), 1)
			End If

			If delimPtr <> 0 Then
				For charPtr = delimPtr - 1 To 1 Step -1
					tempChar = Mid(inpStr, charPtr, 1)
					If InStr(1, tempMathsChars, tempChar) = 0 Then
						tempAtPtr = charPtr
					Else
						Exit For
					End If
				Next
				For charPtr = delimPtr + 1 To inpStr.Length
					tempChar = Mid(inpStr, charPtr, 1)
					If InStr(1, tempMathsChars, tempChar) = 0 Then
						tempCharPtr = charPtr
					Else
						Exit For
					End If
				Next
				tempVal1 = Val(Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr + 1))
				tempVal2 = Val(Mid(inpStr, delimPtr + 1, tempCharPtr - delimPtr))
				' The chosen position is matched against each operator's own position to pick the
				' operation. Two operators cannot share a position, so at most one branch matches.
				If delimPtr = delimPtr2 Then
					tempResult = tempVal1 / tempVal2
				ElseIf delimPtr = delimPtr1 Then
					tempResult = tempVal1 * tempVal2
				ElseIf delimPtr = delimPtr3 Then
					' Mod on Doubles keeps fractions, so 7.5%2 gives 1.5.
					tempResult = tempVal1 Mod tempVal2
				ElseIf delimPtr = delimPtr4 Then
					' \ divides and then converts with CLng, which rounds to the nearest whole
					' number with halves going to the even one. So 7\2 gives 4 and 5\2 gives 2.
					tempResult = CLng(tempVal1 / tempVal2)
				End If
				' For example, in 2+3*4 the * is at position 4. The left scan stops at +, so the
				' operand starts at 3. Val("3*") is 3 and the right operand is 4, giving 12, and
				' the string becomes 2+12.
				inpStr = Left(inpStr, tempAtPtr - 1) & CStr(tempResult) & Mid(inpStr, tempCharPtr + 1)
			Else
				Exit Do
			End If
		Loop

		Do
			Dim delimPtr5 As Integer = InStr(1, inpStr, "+")
			' A - in the first place is the sign of a negative first number, not an operator.
			Dim delimPtr6 As Integer = InStr(2, inpStr, "-")
			If delimPtr5 = 0 And delimPtr6 = 0 Then
				Exit Do
			End If
			' The nearer of + and - is applied first, so these operations run left to right. For
			' example, 1-5-2 first becomes -4-2.
			If (delimPtr5 < delimPtr6 And delimPtr5 <> 0) Or (delimPtr5 <> 0 And delimPtr6 = 0) Then
				delimPtr = delimPtr5
			End If
			If (delimPtr6 < delimPtr5 And delimPtr6 <> 0) Or (delimPtr6 <> 0 And delimPtr5 = 0) Then
				delimPtr = delimPtr6
			End If
			If delimPtr <> 0 Then
				For charPtr = delimPtr - 1 To 1 Step -1
					tempChar = Mid(inpStr, charPtr, 1)
					' For example, in -4-2 the - at 3 is chosen. The scan accepts 4 and then the -
					' at position 1, so Val("-4-") is -4 and the pass gives -6.
					If InStr(1, tempMathsChars, tempChar) = 0 Or (charPtr = 1 And tempChar = "-") Then
						tempAtPtr = charPtr
					Else
						Exit For
					End If
				Next
				For charPtr = delimPtr + 1 To inpStr.Length
					tempChar = Mid(inpStr, charPtr, 1)
					If InStr(1, tempMathsChars, tempChar) = 0 Then
						tempCharPtr = charPtr
					Else
						Exit For
					End If
				Next
				tempVal1 = Val(Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr + 1))
				tempVal2 = Val(Mid(inpStr, delimPtr + 1, tempCharPtr - delimPtr))
				If delimPtr = delimPtr5 Then
					tempResult = tempVal1 + tempVal2
				ElseIf delimPtr = delimPtr6 Then
					tempResult = tempVal1 - tempVal2
				End If
				inpStr = Left(inpStr, tempAtPtr - 1) & CStr(tempResult) & Mid(inpStr, tempCharPtr + 1)
			Else
				Exit Do
			End If
		Loop

		Dim delimPtr7, delimPtr8, delimPtr9, delimPtr10 As Integer
		Dim tempStr1, tempStr2 As String
		tempStr1 = ""
		tempStr2 = ""
		Do
			delimPtr7 = InStr(1, inpStr, "<")
			delimPtr8 = InStr(1, inpStr, ">")
			delimPtr9 = InStr(1, inpStr, "=")
			delimPtr10 = InStr(1, inpStr, "~")
			' As in the * pass, VELVODOR_StringMath_GetLowestValue picks the operator position. A
			' result of -1 is mapped to 0 so that it ends the loop.
			delimPtr = VELVODOR_StringMath_GetLowestValue(CStr(delimPtr7) & "," & CStr(delimPtr8) & "," & CStr(delimPtr9) & "," & CStr(delimPtr10), 1)
			If delimPtr = -1 Then delimPtr = 0
			If delimPtr <> 0 Then
				For charPtr = delimPtr - 1 To 1 Step -1
					tempChar = Mid(inpStr, charPtr, 1)
					If InStr(1, tempMathsChars, tempChar) = 0 Or (charPtr = 1 And tempChar = "-") Then
						tempAtPtr = charPtr
					Else
						Exit For
					End If
				Next
				For charPtr = delimPtr + 1 To inpStr.Length
					tempChar = Mid(inpStr, charPtr, 1)
					If InStr(1, tempMathsChars, tempChar) = 0 Then
						tempCharPtr = charPtr
					Else
						Exit For
					End If
				Next
				' Here the left text excludes the operator, because = and ~ compare the operand
				' texts as strings and not only through Val.
				tempStr1 = Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr)
				tempStr2 = Mid(inpStr, delimPtr + 1, tempCharPtr - delimPtr)
				tempVal1 = Val(tempStr1)
				tempVal2 = Val(tempStr2)
				' < and > compare Val results. Every comparison is replaced by the literal TRUE or
				' FALSE, which the & and | passes later read as operand text.
				If delimPtr = delimPtr7 Then
					If tempVal1 < tempVal2 Then
						inpStr = Left(inpStr, tempAtPtr - 1) & "TRUE" & Mid(inpStr, tempCharPtr + 1)
					Else
						inpStr = Left(inpStr, tempAtPtr - 1) & "FALSE" & Mid(inpStr, tempCharPtr + 1)
					End If
				ElseIf delimPtr = delimPtr8 Then
					If tempVal1 > tempVal2 Then
						inpStr = Left(inpStr, tempAtPtr - 1) & "TRUE" & Mid(inpStr, tempCharPtr + 1)
					Else
						inpStr = Left(inpStr, tempAtPtr - 1) & "FALSE" & Mid(inpStr, tempCharPtr + 1)
					End If
				ElseIf delimPtr = delimPtr9 Then
					' = is TRUE when the texts match ignoring case, as in abc=ABC. When they
					' differ, it compares numbers only if VELVODOR_StringMath_IsNumericValue
					' accepts both, so abc=abd is FALSE.
					If UCase(tempStr1) = UCase(tempStr2) Then
						inpStr = Left(inpStr, tempAtPtr - 1) & "TRUE" & Mid(inpStr, tempCharPtr + 1)
					Else
						If VELVODOR_StringMath_IsNumericValue(tempStr1) And VELVODOR_StringMath_IsNumericValue(tempStr2) Then
							If tempVal1 = tempVal2 Then
								inpStr = Left(inpStr, tempAtPtr - 1) & "TRUE" & Mid(inpStr, tempCharPtr + 1)
							Else
								inpStr = Left(inpStr, tempAtPtr - 1) & "FALSE" & Mid(inpStr, tempCharPtr + 1)
							End If
						Else
							inpStr = Left(inpStr, tempAtPtr - 1) & "FALSE" & Mid(inpStr, tempCharPtr + 1)
						End If
					End If
				ElseIf delimPtr = delimPtr10 Then
					' ~ is the negation of =. Equal texts give FALSE. Differing texts give TRUE
					' unless both are accepted as numeric and their values are equal.
					If UCase(tempStr1) <> UCase(tempStr2) Then
						If VELVODOR_StringMath_IsNumericValue(tempStr1) And VELVODOR_StringMath_IsNumericValue(tempStr2) Then
							If tempVal1 = tempVal2 Then
								inpStr = Left(inpStr, tempAtPtr - 1) & "FALSE" & Mid(inpStr, tempCharPtr + 1)
							Else
								inpStr = Left(inpStr, tempAtPtr - 1) & "TRUE" & Mid(inpStr, tempCharPtr + 1)
							End If
						Else
							inpStr = Left(inpStr, tempAtPtr - 1) & "TRUE" & Mid(inpStr, tempCharPtr + 1)
						End If
					Else
						inpStr = Left(inpStr, tempAtPtr - 1) & "FALSE" & Mid(inpStr, tempCharPtr + 1)
					End If
				End If
			Else
				Exit Do
			End If
		Loop

		' Bitwise AND
		Do
			Dim tempVal3 As Int64
			delimPtr = InStr(1, inpStr, "&")
			If delimPtr <> 0 Then
				For charPtr = delimPtr - 1 To 1 Step -1
					tempChar = Mid(inpStr, charPtr, 1)
					If InStr(1, tempMathsChars, tempChar) = 0 Then
						tempAtPtr = charPtr
					Else
						Exit For
					End If
				Next
				For charPtr = delimPtr + 1 To inpStr.Length
					tempChar = Mid(inpStr, charPtr, 1)
					If InStr(1, tempMathsChars, tempChar) = 0 Then
						tempCharPtr = charPtr
					Else
						Exit For
					End If
				Next
				tempVal1 = Val(Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr + 1))
				tempVal2 = Val(Mid(inpStr, delimPtr + 1, tempCharPtr - delimPtr))
				' The logical branch is chosen by the left operand's text alone being TRUE or
				' FALSE in any letter case. The right operand's text is not tested before
				' VELVODOR_String_Str2Bool reads it.
				If UCase(Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr)) = "TRUE" Or UCase(Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr)) = "FALSE" Then
					If VELVODOR_String_Str2Bool(Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr + 1)) And VELVODOR_String_Str2Bool(Mid(inpStr, delimPtr + 1, tempCharPtr - delimPtr)) Then
						inpStr = Left(inpStr, tempAtPtr - 1) & "TRUE" & Mid(inpStr, tempCharPtr + 1)
					Else
						inpStr = Left(inpStr, tempAtPtr - 1) & "FALSE" & Mid(inpStr, tempCharPtr + 1)
					End If
				Else
					' Otherwise both values are rounded to Long by CLng and combined bitwise. For
					' example, 6&3 gives 2.
					tempVal3 = CLng(tempVal1) And CLng(tempVal2)
					inpStr = Left(inpStr, tempAtPtr - 1) & CStr(tempVal3) & Mid(inpStr, tempCharPtr + 1)
				End If
			Else
				Exit Do
			End If
		Loop

		' Bitwise OR
		Do
			Dim tempVal3 As Int64
			delimPtr = InStr(1, inpStr, "|")
			If delimPtr <> 0 Then
				For charPtr = delimPtr - 1 To 1 Step -1
					tempChar = Mid(inpStr, charPtr, 1)
					If InStr(1, tempMathsChars, tempChar) = 0 Then
						tempAtPtr = charPtr
					Else
						Exit For
					End If
				Next
				For charPtr = delimPtr + 1 To inpStr.Length
					tempChar = Mid(inpStr, charPtr, 1)
					If InStr(1, tempMathsChars, tempChar) = 0 Then
						tempCharPtr = charPtr
					Else
						Exit For
					End If
				Next
				tempVal1 = Val(Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr + 1))
				tempVal2 = Val(Mid(inpStr, delimPtr + 1, tempCharPtr - delimPtr))
				' This is the same TRUE/FALSE test as in the & pass, here joining the two sides
				' with Or.
				If UCase(Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr)) = "TRUE" Or UCase(Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr)) = "FALSE" Then
					If VELVODOR_String_Str2Bool(Mid(inpStr, tempAtPtr, delimPtr - tempAtPtr + 1)) Or VELVODOR_String_Str2Bool(Mid(inpStr, delimPtr + 1, tempCharPtr - delimPtr)) Then
						inpStr = Left(inpStr, tempAtPtr - 1) & "TRUE" & Mid(inpStr, tempCharPtr + 1)
					Else
						inpStr = Left(inpStr, tempAtPtr - 1) & "FALSE" & Mid(inpStr, tempCharPtr + 1)
					End If
				Else
					' For example, 6|3 gives 7. Because & runs first, 1|6&3 becomes 1|2 and then
					' 3.
					tempVal3 = CLng(tempVal1) Or CLng(tempVal2)
					inpStr = Left(inpStr, tempAtPtr - 1) & CStr(tempVal3) & Mid(inpStr, tempCharPtr + 1)
				End If
			Else
				Exit Do
			End If
		Loop
		tempStr = inpStr
		VELVODOR_StringMath_ReduceExpression_InsideParenthesis = tempStr
	End Function

	''' <summary>
	''' Copies inpString into memStream from position 0 and returns True. No path sets the result to
	''' False, so failures can only surface as exceptions.
	''' </summary>
	Private Function VELVODOR_Stream_LoadStringToMemStream(inpString As String, ByRef memStream As System.IO.MemoryStream) As Boolean
		Dim result As Boolean = True
		Dim numBytes As Long
		Dim tempStr As String = ""
		Dim tempVal() As Byte = {0}
		Dim bufLen As Integer = 0
		Dim blockSize As Integer
		Dim fileLen As Long
		Dim tempPos As Long

		tempPos = 0
		memStream.Position = tempPos

		numBytes = 0
		fileLen = inpString.Length
		blockSize = 32000
		' For example, a 70000-character string is written as blocks of 32000, 32000 and 6000. An
		' empty string skips the loop and writes nothing.
		Do While numBytes <= fileLen - 1
			memStream.Position = tempPos
			If fileLen - numBytes - 1 >= blockSize Then
				bufLen = blockSize
			Else
				bufLen = fileLen - numBytes
			End If
			' The buffer gets one byte per character of the slice, and ArrayB_FromString is given
			' bufLen as the count to fill.
			ReDim tempVal(bufLen - 1)
			ArrayB_FromString(Mid(inpString, numBytes + 1, bufLen), tempVal, bufLen)
			memStream.Write(tempVal, 0, bufLen)
			tempPos += bufLen
			numBytes += bufLen
		Loop

		VELVODOR_Stream_LoadStringToMemStream = result
	End Function

	''' <summary>
	''' Copies the whole file into memStream from position 0 in blocks of up to 32000 bytes,
	''' returning True whenever nothing throws.
	''' </summary>
	Private Function VELVODOR_Stream_LoadFileToMemStream(inpFileName As String, ByRef memStream As System.IO.MemoryStream) As Boolean
		Dim result As Boolean = True
		Dim numBytes As Long
		Dim tempStr As String = ""
		Dim tempVal() As Byte = {0}
		Dim bufLen As Integer = 0
		Dim strmFile As System.IO.FileStream
		Dim blockSize As Integer
		Dim fileLen As Long
		Dim tempPos As Long

		' FileShare.None makes other attempts to open the file fail until it is closed after the
		' loop.
		strmFile = New System.IO.FileStream(inpFileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
		tempPos = 0
		memStream.Position = tempPos

		numBytes = 0
		fileLen = strmFile.Length
		blockSize = 32000
		Do While numBytes <= strmFile.Length - 1
			memStream.Position = tempPos
			' Both positions are set on every block, and numBytes and tempPos advance by the same
			' bufLen, so byte n of the file lands at byte n of the stream.
			strmFile.Position = numBytes
			If strmFile.Length - numBytes - 1 >= blockSize Then
				bufLen = blockSize
			Else
				bufLen = strmFile.Length - numBytes
			End If
			ReDim tempVal(bufLen - 1)
			strmFile.Read(tempVal, 0, bufLen)
			memStream.Write(tempVal, 0, bufLen)
			tempPos += bufLen
			numBytes += bufLen
		Loop
		strmFile.Close()
		strmFile.Dispose()

		VELVODOR_Stream_LoadFileToMemStream = result
	End Function

	''' <summary>
	''' Holds the values for one character of a VELVODOR_AFPfont. Offset is a Long, while every
	''' other numeric field is an Integer.
	''' </summary>
	Public Structure VELVODOR_AFPchar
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
		Public cpIndex As Integer
	End Structure

	''' <summary>
	''' VELVODOR_Page keeps an array of these in pageFonts, and each VELVODOR_Paragraph carries one
	''' in textFont.
	''' </summary>
	Public Structure VELVODOR_AFPfont
		Public internalID As String
		Public fntFontName As String
		Public TypeFaceName As String
		Public CF_FileName As String
		Public CP_FileName As String
		Public CS_FileName As String
		Public Chars() As VELVODOR_AFPchar
		Public CharIsValid() As Boolean
		Public CharRotation As Integer
		Public DefaultCharVal As Integer
		Public SpaceCharVal As Integer
		Public SpaceCharInc As Integer
		Public ULpos As Integer
		Public ULwidth As Double
		Public dpiX As Integer
		Public dpiY As Integer
		Public MaxW As Integer
		Public MaxH As Integer
		Public fntTechnology As Byte
		Public NominalVSize As Single
		Public outlineVSize As Integer
		Public outlineHScale As Integer
		Public FNGoffsets() As Integer
		Public FNGoffsetCount As Integer
		Public mcfOutlinePointSize As Double
	End Structure

	''' <summary>
	''' Holds an array of pages with docPageCount beside it. The same array-plus-count pairing
	''' recurs in the page, text box, paragraph and wrap structures.
	''' </summary>
	Public Structure VELVODOR_Document
		Public docName As String
		Public docPages() As VELVODOR_Page
		Public docPageCount As Integer
	End Structure

	''' <summary>
	''' Positions are Strings while the stretch sizes are Doubles, so positions need converting
	''' before arithmetic. imgStream_Original is a MemoryStream of the kind the loaders above fill.
	''' </summary>
	Public Structure VELVODOR_Image
		Public imgFileName As String
		Public imgXpos_Inches As String
		Public imgYpos_Inches As String
		Public imgRotation As Integer
		Public imgStream_Original As System.IO.MemoryStream
		Public imgRefName As String
		Public imgRefIdx As Integer
		Public imgStretchWidth_Inches As Double
		Public imgStretchHeight_Inches As Double
	End Structure

	''' <summary>
	''' Shares imgRefName and the stretch sizes with VELVODOR_Image. It adds offset and length pairs
	''' for the _Original and _IPD data, plus a use count.
	''' </summary>
	Private Structure VELVODOR_ImageRef
		Public imgTempOffset_Original As Long
		Public imgTempLength_Original As Long
		Public imgRefName As String
		Public imgTimesUsed As Integer
		Public imgWidth, imgHeight As Integer
		Public imgDPIx, imgDPIy As Integer
		Public imgStretchWidth_Inches As Double
		Public imgStretchHeight_Inches As Double
		Public imgIOCAfunctionSet As Integer
		Public imgTempOffset_IPD As Long
		Public imgTempLength_IPD As Long
	End Structure

	''' <summary>
	''' Pairs a type string with an integer. VELVODOR_Page keeps an array of these in
	''' pageOrderedObjectArray.
	''' </summary>
	Public Structure VELVODOR_OrderItem
		Public objType As String
		Public objIdxInTypeArray As Integer
	End Structure

	''' <summary>
	''' Each kind of object on a page has its own array and count, and pageOrderedObjectArray with
	''' its count sits alongside them.
	''' </summary>
	Public Structure VELVODOR_Page
		Public pageWidth_Inches As Double
		Public pageHeight_Inches As Double
		Public pageDPIx As Integer
		Public pageDPIy As Integer
		Public pageName As String
		Public pageMediumMap As String
		Public pageNOPs() As String
		Public pageNOPcount As Integer
		Public pageFonts() As VELVODOR_AFPfont
		Public pageFontCount As Integer
		Public pageImages() As VELVODOR_Image
		Public pageImageCount As Integer
		Public pageTextboxes() As VELVODOR_Textbox
		Public pageTextboxCount As Integer
		Public pagePresCodeBlocks() As VELVODOR_PresCodeBlock
		Public pagePresCodeBlockCount As Integer
		Public pageRects() As VELVODOR_Rect
		Public pageRectCount As Integer
		Public pageOrderedObjectArray() As VELVODOR_OrderItem
		Public pageOrderedObjectCount As Integer
	End Structure

	''' <summary>
	''' The spacing and indent values are Strings here, while VELVODOR_Tab keeps tabPos_Inches as a
	''' Double.
	''' </summary>
	Public Structure VELVODOR_Paragraph
		Public textString As String
		Public presText As String
		Public textCodedFontName As String
		Public textColor As String
		Public textUnderline As Boolean
		Public textFont As VELVODOR_AFPfont
		Public paraAlignment As String
		Public paraLineSpacing_Inches As String
		Public paraSpacingA_Inches As String
		Public paraSpacingB_Inches As String
		Public paraIndentL_Inches As String
		Public paraIndentR_Inches As String
		Public paraIndentFL_Inches As String
		Public paraIndentH_Inches As String
		Public paraTabs() As VELVODOR_Tab
		Public paraTabCount As Integer
	End Structure

	Public Structure VELVODOR_PresCodeBlock
		Public codeString As String
		Public fontNames() As String
		Public fontCount As Integer
	End Structure

	Public Structure VELVODOR_PresVariable
		Public varName As String
		Public varType As String
		Public varMaxLen As Integer
		Public varValue As String
	End Structure

	''' <summary>
	''' Like the other structures, this keeps its position as Strings and its sizes, repeat
	''' increments and border width as Doubles.
	''' </summary>
	Public Structure VELVODOR_Rect
		Public rectX_Inches As String
		Public rectY_Inches As String
		Public rectWidth_Inches As Double
		Public rectHeight_Inches As Double
		Public rectRepeatCount As Integer
		Public rectRepeatXinc_Inches As Double
		Public rectRepeatYinc_Inches As Double
		Public rectBorderWidth_Inches As Double
		Public rectBorderColor As String
		Public rectFillColor As String
		Public rectFillEnabled As Boolean
	End Structure

	Public Structure VELVODOR_Tab
		Public tabPos_Inches As Double
		Public tabAlignment As String
	End Structure

	''' <summary>
	''' Holds its paragraphs in tboxParagraphs with tboxParagraphCount. Position and wrap width are
	''' Strings, while height and border width are Doubles.
	''' </summary>
	Public Structure VELVODOR_Textbox
		Public tboxX_Inches As String
		Public tboxY_Inches As String
		Public tboxWrapWidth_Inches As String
		Public tboxRotation As Integer
		Public tboxParagraphs() As VELVODOR_Paragraph
		Public tboxParagraphCount As Integer
		Public tboxHeight_Inches As Double
		Public tboxBorderWidth_Inches As Double
		Public tboxBorderColor As String
		Public tboxFillColor As String
	End Structure

	''' <summary>
	''' Wrap data nests block, line, word and word part, and each level is an array with its own
	''' count.
	''' </summary>
	Private Structure VELVODOR_WrapBlock
		Public wrapLines() As VELVODOR_WrapLine
		Public wrapLineCount As Integer
	End Structure

	''' <summary>
	''' Each line keeps two widths, with and without spaces, and wrapLineSpaceCount beside them.
	''' Widths are named in pixels and the height in points.
	''' </summary>
	Private Structure VELVODOR_WrapLine
		Public wrapWords() As VELVODOR_WrapWord
		Public wrapWordCount As Integer
		Public wrapLineWidth_Pixels As Integer
		Public wrapLineSpaceCount As Integer
		Public wrapLineMaxHeight_Points As Double
		Public wrapLineWidth_Pixels_NoSpaces As Integer
	End Structure

	Private Structure VELVODOR_WrapWord
		Public wordParts() As String
		Public wordPartCount As Integer
		Public wordWidth_Pixels As Integer
		Public wordLastCharCspace_Pixels As Integer
		Public wordHeight_Points As Double
		Public wordIsSpace As Boolean
		Public wordIsTab As Boolean
		Public wordIsCRLF As Boolean
	End Structure

End Class
