' Turns barcode data into lists of filled System.Drawing.RectangleF shapes in pixel coordinates,
' together with the overall pixel width and height, so a caller can paint the bars or modules
' itself. Data Matrix symbols are encoded by the DataMatrix.net image encoder into a Boolean grid,
' and each dark cell becomes one square. EAN-2 and EAN-5 add-ons are built as strings of width
' digits picked from two parity tables, then walked to emit bars. When bddModifier is 1, an EAN-13
' main symbol is first drawn by BarCode_EAN13_GetRects and the add-on is placed to its right.
' Parameters equal to 255 or 65535 mean "use the default value", and BarCode_Rectangles_Scale can
' resize any rectangle list these methods return.
Partial Module modBarcodes

	Public Sub BarCode_DataMatrix_GetRects_DLL(bdaBCdata As String, bddDPIx As Integer, bddDPIy As Integer,
											   bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double,
											   bddElementHeightMult As Double, bddWideToNarrowRatio As Double,
											   bddModifier As Integer, bddXpos As Integer, bddYpos As Integer,
											   ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer,
											   ByRef retRectangles As List(Of System.Drawing.RectangleF),
											   dmtxSymbolSize As System.Drawing.Size,
											   Optional dmtxNumRegions As Integer = 1,
											   Optional doSizeTestOnly As Boolean = False)

		' With this flag False, every dark module becomes its own square. If it were True, a dark
		' module that follows another dark module along x would widen the previous rectangle
		' instead, which relies on the last list entry being that neighbour.
		Dim bdbCombineAdjacentRects As Boolean = False

		' 255 is the "not set" value for module width, and it selects 0.03 inch.
		If bddModuleWidth_Inches = 255 Then
			bddModuleWidth_Inches = 0.03
		End If
		
		Dim dmtxImageEncoderOptions As New DataMatrix.net.DmtxImageEncoderOptions
		' CInt rounds to the nearest integer, and the next step bumps the result up when it fell
		' below the exact product, so the module size is effectively the ceiling. For example,
		' 0.021 in at 300 dpi is 6.3, CInt gives 6, and the bump makes it 7, while 0.013 at 300
		' dpi is 3.9 and rounds to 4 with no bump.
		dmtxImageEncoderOptions.ModuleSize = CInt(bddModuleWidth_Inches * bddDPIx)
		If dmtxImageEncoderOptions.ModuleSize < (bddModuleWidth_Inches * bddDPIx) Then
			dmtxImageEncoderOptions.ModuleSize = dmtxImageEncoderOptions.ModuleSize + 1
		End If
		
		If doSizeTestOnly Then	'just find expected width & height using input params - no rendering to class mem
		
			' Sizing needs only the module size and the requested symbol dimensions plus one extra
			' module, so nothing is encoded. For example, module size 9 with a 24x24 symbol gives
			' 9 * 25 = 225 pixels each way.
			retWidthOfBC = dmtxImageEncoderOptions.ModuleSize * 1 * (dmtxSymbolSize.Width + 1)
			retHeightOfBC = dmtxImageEncoderOptions.ModuleSize * 1 * (dmtxSymbolSize.Height + 1)
		
		Else
			
			' Without a margin, the first dark module lands exactly at bddXpos/bddYpos.
			dmtxImageEncoderOptions.MarginSize = 0
			' Square auto-selection is the fallback whenever the requested Width/Height pair
			' matches none of the pairs below.
			dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbolSquareAuto

			' Each line maps one exact (Width, Height) pair to a library size, and at most one can
			' match. For rectangular symbols the enum name lists the height first, so Width 26 and
			' Height 12 selects DmtxSymbol12x26.
			If dmtxSymbolSize.Width = 104 And dmtxSymbolSize.Height = 104 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol104x104
			If dmtxSymbolSize.Width = 10 And dmtxSymbolSize.Height = 10 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol10x10
			If dmtxSymbolSize.Width = 120 And dmtxSymbolSize.Height = 120 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol120x120
			If dmtxSymbolSize.Width = 12 And dmtxSymbolSize.Height = 12 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol12x12
			If dmtxSymbolSize.Width = 26 And dmtxSymbolSize.Height = 12 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol12x26
			If dmtxSymbolSize.Width = 36 And dmtxSymbolSize.Height = 12 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol12x36
			If dmtxSymbolSize.Width = 132 And dmtxSymbolSize.Height = 132 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol132x132
			If dmtxSymbolSize.Width = 144 And dmtxSymbolSize.Height = 144 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol144x144
			If dmtxSymbolSize.Width = 14 And dmtxSymbolSize.Height = 14 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol14x14
			If dmtxSymbolSize.Width = 16 And dmtxSymbolSize.Height = 16 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol16x16
			If dmtxSymbolSize.Width = 36 And dmtxSymbolSize.Height = 16 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol16x36
			If dmtxSymbolSize.Width = 48 And dmtxSymbolSize.Height = 16 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol16x48
			If dmtxSymbolSize.Width = 18 And dmtxSymbolSize.Height = 18 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol18x18
			If dmtxSymbolSize.Width = 20 And dmtxSymbolSize.Height = 20 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol20x20
			If dmtxSymbolSize.Width = 22 And dmtxSymbolSize.Height = 22 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol22x22
			If dmtxSymbolSize.Width = 24 And dmtxSymbolSize.Height = 24 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol24x24
			If dmtxSymbolSize.Width = 26 And dmtxSymbolSize.Height = 26 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol26x26
			If dmtxSymbolSize.Width = 32 And dmtxSymbolSize.Height = 32 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol32x32
			If dmtxSymbolSize.Width = 36 And dmtxSymbolSize.Height = 36 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol36x36
			If dmtxSymbolSize.Width = 40 And dmtxSymbolSize.Height = 40 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol40x40
			If dmtxSymbolSize.Width = 44 And dmtxSymbolSize.Height = 44 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol44x44
			If dmtxSymbolSize.Width = 48 And dmtxSymbolSize.Height = 48 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol48x48
			If dmtxSymbolSize.Width = 52 And dmtxSymbolSize.Height = 52 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol52x52
			If dmtxSymbolSize.Width = 64 And dmtxSymbolSize.Height = 64 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol64x64
			If dmtxSymbolSize.Width = 72 And dmtxSymbolSize.Height = 72 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol72x72
			If dmtxSymbolSize.Width = 80 And dmtxSymbolSize.Height = 80 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol80x80
			If dmtxSymbolSize.Width = 88 And dmtxSymbolSize.Height = 88 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol88x88
			If dmtxSymbolSize.Width = 18 And dmtxSymbolSize.Height = 8 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol8x18
			If dmtxSymbolSize.Width = 32 And dmtxSymbolSize.Height = 8 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol8x32
			If dmtxSymbolSize.Width = 96 And dmtxSymbolSize.Height = 96 Then dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbol96x96

			Dim dmtxImageEncoder As New DataMatrix.net.DmtxImageEncoder
			Dim dmtxMatrix(0, 0) As Boolean

			Try
				' The encoder returns a two-dimensional Boolean grid in which True marks a dark
				' module.
				dmtxMatrix = dmtxImageEncoder.EncodeRawData(bdaBCdata, dmtxImageEncoderOptions)
				' A Nothing result with a fixed size gets one retry with square auto-selection, so
				' data too long for the requested size is still encoded if some square size fits
				' it.
				If IsNothing(dmtxMatrix) Then
					dmtxImageEncoderOptions.SizeIdx = DataMatrix.net.DmtxSymbolSize.DmtxSymbolSquareAuto
					dmtxMatrix = dmtxImageEncoder.EncodeRawData(bdaBCdata, dmtxImageEncoderOptions)
				End If

				Dim row As Integer
				Dim col As Integer
				Dim xpos As Double
				Dim ypos As Double
				Dim hBoolLast As Boolean = False
				Dim wElementWidth As Double
				Dim hElementHeight As Double
				
				' Modules are square and use the x-derived module size for both axes, so bddDPIy
				' has no effect on Data Matrix output.
				wElementWidth = dmtxImageEncoderOptions.ModuleSize
				hElementHeight = dmtxImageEncoderOptions.ModuleSize

				xpos = bddXpos
				ypos = bddYpos

				' The outer loop walks dimension 1 of the grid and advances y, and the inner loop
				' walks dimension 0 and advances x. Dimension 0 is therefore the horizontal axis
				' of the drawing.
				For col = 0 To dmtxMatrix.GetUpperBound(1)
					xpos = bddXpos
					hBoolLast = False
					For row = 0 To dmtxMatrix.GetUpperBound(0)

						If dmtxMatrix(row, col) Then
							' hBoolLast is reset at the start of each line of x, so merging never
							' joins modules across two lines.
							If hBoolLast And bdbCombineAdjacentRects Then
								retRectangles(retRectangles.Count - 1) = New Drawing.RectangleF(retRectangles(retRectangles.Count - 1).X, retRectangles(retRectangles.Count - 1).Y, retRectangles(retRectangles.Count - 1).Width + wElementWidth, retRectangles(retRectangles.Count - 1).Height)
							Else
								' Rectangles are appended to the list the caller passed in, which
								' is neither created nor cleared here, so the caller must supply
								' an existing list.
								retRectangles.Add(New Drawing.RectangleF(xpos, ypos, wElementWidth, hElementHeight))
							End If
							hBoolLast = True
						Else
							hBoolLast = False

						End If
						' x advances for every cell, light or dark, so each rectangle's position
						' reflects its grid index.
						xpos = xpos + wElementWidth
					Next
					ypos = ypos + hElementHeight
				Next

			Catch ex As Exception
				'just in case? supply one "square" rectangle just to show something?
				retRectangles.Add(New Drawing.RectangleF(0, 0, dmtxImageEncoderOptions.ModuleSize * dmtxSymbolSize.Width, dmtxImageEncoderOptions.ModuleSize * dmtxSymbolSize.Height))
				' The early exit leaves retWidthOfBC and retHeightOfBC holding whatever the caller
				' passed in.
				Exit Sub
			End Try

			' The size comes from the requested dmtxSymbolSize plus one module, matching the
			' size-test branch, and not from the dimensions of the grid actually encoded.
			retWidthOfBC = dmtxImageEncoderOptions.ModuleSize * dmtxSymbolSize.Width + dmtxImageEncoderOptions.ModuleSize
			retHeightOfBC = dmtxImageEncoderOptions.ModuleSize * dmtxSymbolSize.Height + dmtxImageEncoderOptions.ModuleSize

			dmtxImageEncoderOptions = Nothing
			dmtxImageEncoder = Nothing
			
		End If

	End Sub
	''' <summary>
	''' Scales every rectangle about the top-left corner of the first rectangle, which stays fixed,
	''' and builds a fresh list for retRects. For example, with the first rectangle at X=10 and
	''' another at X=14 with width 4, scaleX 0.5 moves the second to X=12 with width 2.
	''' </summary>
	Public Sub BarCode_Rectangles_Scale(inpRects As List(Of Drawing.RectangleF), scaleX As Double, scaleY As Double, ByRef retRects As List(Of Drawing.RectangleF))

		Dim node As Integer

		retRects = New List(Of Drawing.RectangleF)

		' inpRects(0) is read unconditionally, so the input must hold at least one rectangle.
		Dim hX1 As Single = inpRects(0).X
		Dim hY1 As Single = inpRects(0).Y
		Dim newX As Single
		Dim newY As Single
		Dim newW As Single
		Dim newH As Single
		Dim newR As Drawing.RectangleF

		For node = 0 To inpRects.Count - 1
			' Offsets from the anchor are scaled, then the anchor is added back, which keeps the
			' anchor's own position unchanged.
			newX = ((inpRects(node).X - hX1) * scaleX) + hX1
			newY = ((inpRects(node).Y - hY1) * scaleY) + hY1
			newW = inpRects(node).Width * scaleX
			newH = inpRects(node).Height * scaleY
			newR = New Drawing.RectangleF(newX, newY, newW, newH)
			retRects.Add(newR)
		Next

	End Sub
	''' <summary>
	''' Weighted mod-10 check digit. Walking from the rightmost character, digits alternate into
	''' hEvenTotal (weight 3) and hOddTotal (weight 1). Val turns a non-digit into 0. For example,
	''' "123456789012" gives 22*3 + 26 = 92, and 92 mod 10 is 2, so the check digit is 8.
	''' </summary>
	Private Function BarCode_EAN13_CalculateCheckDigit(bdaBCdata As String) As Integer

		Dim hODD As Boolean = False
		Dim hEvenTotal As Integer
		Dim hOddTotal As Integer
		Dim hTotal As Integer
		Dim hCheckDigit As Integer

		' hODD starts False, so the rightmost character always gets weight 3, whatever the length
		' of the string.
		For hIndex = bdaBCdata.Length To 1 Step -1
			If hODD Then
				hOddTotal = hOddTotal + CInt(Val(Mid(bdaBCdata, hIndex, 1)))
			Else
				hEvenTotal = hEvenTotal + CInt(Val(Mid(bdaBCdata, hIndex, 1)))
			End If
			hODD = Not hODD
		Next

		'multiply EVEN by 3
		hEvenTotal = hEvenTotal * 3

		'multiply ODD by 1
		hOddTotal = hOddTotal * 1

		hTotal = hEvenTotal + hOddTotal
		hCheckDigit = hTotal Mod 10
		' A remainder of 0 stays 0, and any other remainder r becomes 10 - r, so the result is
		' always 0 to 9.
		If hCheckDigit <> 0 Then
			hCheckDigit = 10 - hCheckDigit
		End If
		BarCode_EAN13_CalculateCheckDigit = hCheckDigit

	End Function
	''' <summary>
	''' Builds the EAN-2 add-on bars, optionally placed after an EAN-13 main symbol. The returned
	''' list replaces retRectangles. The bars come from one width-digit string: a leading group, one
	''' 7-module pattern per digit, and a 2-module group between the digits. The parity table used
	''' for each digit is picked by the two-digit value mod 4.
	''' </summary>
	Public Sub BarCode_EAN2_GetRects(bdaBCdata As String, bddDPIx As Integer, bddDPIy As Integer,
									   bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double,
									   bddElementHeightMult As Double, bddWideToNarrowRatio As Double,
									   bddModifier As Integer, bddXpos As Integer, bddYpos As Integer,
									   ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer,
									   ByRef retRectangles As List(Of System.Drawing.RectangleF))

		' The list is created here, so anything the caller passed in retRectangles is discarded.
		retRectangles = New List(Of System.Drawing.RectangleF)

		' 65535 marks an unset height multiplier, height or ratio, and 255 marks an unset module
		' width. Defaults are applied before any pixel values are derived.
		If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
		If bddElementHeight_Inches = 65535 Then
			bddElementHeightMult = 1
			bddElementHeight_Inches = 0.6
		End If

		If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
		If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013	'default to 13 mils for 0.6 high bc

		' Plain CInt rounding to the nearest integer, with no ceiling bump. For example, the 0.013
		' in default gives 4 pixels at 300 dpi and 3 at 203 dpi.
		Dim hHeightActual As Double = CInt(bddElementHeight_Inches * bddDPIy)
		Dim hModuleWidth As Double = CInt(bddModuleWidth_Inches * bddDPIx)
		Dim hwidePixels As Double = CInt((bddModuleWidth_Inches * bddDPIx) * bddWideToNarrowRatio)

		Dim hTotalHeightInc_Main_and_Supp As Integer = 0
		Dim hSupp_Height As Integer = 0

		' Any modifier other than 1, not only 0, leaves the data whole and draws the add-on alone
		' at bddXpos/bddYpos.
		Select Case bddModifier
			Case 0
				'do nothing - no "Main" barcode
			Case 1
				' The main symbol gets the first 12 characters and writes its width into
				' hTotalHeightInc_Main_and_Supp and its height into hSupp_Height. Add-on bars are
				' then appended to whatever list that call leaves in retRectangles.
				BarCode_EAN13_GetRects(Left(bdaBCdata, 12), bddDPIx, bddDPIy, bddModuleWidth_Inches, bddElementHeight_Inches,
									   bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos,
									   hTotalHeightInc_Main_and_Supp, hSupp_Height, retRectangles)						'returns hTotalHeightInc_Main_and_Supp
				' Characters 13 and 14 become the add-on data.
				bdaBCdata = Mid(bdaBCdata, 13, 2)
				hTotalHeightInc_Main_and_Supp = CInt(hTotalHeightInc_Main_and_Supp + (hModuleWidth * 3))		' POSSIBLE ROUNDING ERROR here--assumption of having a "4module" left quiet_zone
				' Moves the add-on origin past the main symbol and the 3-module gap. For example,
				' a main width of 380 with 4-pixel modules puts the add-on at bddXpos + 392.
				bddXpos = bddXpos + hTotalHeightInc_Main_and_Supp
				' Centres the add-on vertically on the main symbol. For example, bddYpos 0, main
				' height 200 and add-on height 180 give 100 - 90 = 10.
				bddYpos = CInt((bddYpos + (hSupp_Height / 2)) - (hHeightActual / 2))
		End Select

		Const gchBarWhite As String = "0"
		Const gchBarBlack As String = "1"
		Const gchSpace As String = " "

		' The tables are indexed by character code, so only the slots for '0' through '9' (48 to
		' 57) hold patterns. Each pattern is four widths adding up to 7 modules.
		Dim daPatternsLeftHand_Odd(255) As String

		daPatternsLeftHand_Odd(48) = "3211"
		daPatternsLeftHand_Odd(49) = "2221"
		daPatternsLeftHand_Odd(50) = "2122"
		daPatternsLeftHand_Odd(51) = "1411"
		daPatternsLeftHand_Odd(52) = "1132"
		daPatternsLeftHand_Odd(53) = "1231"
		daPatternsLeftHand_Odd(54) = "1114"
		daPatternsLeftHand_Odd(55) = "1312"
		daPatternsLeftHand_Odd(56) = "1213"
		daPatternsLeftHand_Odd(57) = "3112"

		Dim daPatternsLeftHand_Even(255) As String

		daPatternsLeftHand_Even(48) = "1123"
		daPatternsLeftHand_Even(49) = "1222"
		daPatternsLeftHand_Even(50) = "2212"
		daPatternsLeftHand_Even(51) = "1141"
		daPatternsLeftHand_Even(52) = "2311"
		daPatternsLeftHand_Even(53) = "1321"
		daPatternsLeftHand_Even(54) = "4111"
		daPatternsLeftHand_Even(55) = "2131"
		daPatternsLeftHand_Even(56) = "3121"
		daPatternsLeftHand_Even(57) = "2113"

		' Width digits alternate gap, bar, gap, bar. A space in the string restarts that
		' alternation with a gap.
		Dim total_string As String = "1112 "
		Dim total_tempByteInt As Integer = 0
		Dim total_counter As Integer = 0

		' Case 0 uses Odd then Odd, case 1 Odd then Even, case 2 Even then Odd, and case 3 Even
		' then Even. For example, "34" is 34 mod 4 = 2, so the first digit uses the Even table and
		' the second the Odd table.
		Select Case CInt(Val(bdaBCdata)) Mod 4
			Case 0
				' Asc raises an error on an empty string, so the data must have at least two
				' characters.
				total_tempByteInt = Asc(Mid(bdaBCdata, 1, 1))
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				total_tempByteInt = Asc(Mid(bdaBCdata, 2, 1))
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt)
			Case 1
				total_tempByteInt = Asc(Mid(bdaBCdata, 1, 1))
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				total_tempByteInt = Asc(Mid(bdaBCdata, 2, 1))
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt)
			Case 2
				total_tempByteInt = Asc(Mid(bdaBCdata, 1, 1))
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				total_tempByteInt = Asc(Mid(bdaBCdata, 2, 1))
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt)
			Case 3
				total_tempByteInt = Asc(Mid(bdaBCdata, 1, 1))
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				total_tempByteInt = Asc(Mid(bdaBCdata, 2, 1))
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt)
		End Select

		' Trim removes only leading and trailing spaces, so the interior spaces that reset the
		' gap/bar alternation are kept.
		total_string = Trim(total_string)

		Dim hLength As Double = 0
		Dim hx1 As Double = bddXpos
		Dim hy1 As Double = bddYpos

		Dim hBoolLast As Boolean = False
		' Every digit advances x by its width times the module width, but only the second and
		' fourth widths of each group are added as bars. For example, "1112" skips 1, draws 1,
		' skips 1, then draws a 2-module bar.
		For total_counter = 1 To total_string.Length
			If Mid(total_string, total_counter, 1) = " " Then	'drew a gap
				hLength = 0
				hBoolLast = False
			Else
				' Val of one character gives a width of 0 to 9 modules.
				hLength = (Val(Mid(total_string, total_counter, 1)) * hModuleWidth)
				If hBoolLast Then
					retRectangles.Add(New Drawing.RectangleF(hx1, hy1, hLength, hHeightActual))
				End If
				hBoolLast = Not hBoolLast
				hx1 = hx1 + hLength
			End If
		Next

		' hx1 - bddXpos is the add-on's own width (21 modules: 5 + 7 + 2 + 7), and the main width
		' plus the gap is added when a main symbol was drawn. With 4-pixel modules the add-on
		' alone is 84 pixels.
		retWidthOfBC = CInt(hx1 - bddXpos) + hTotalHeightInc_Main_and_Supp
		retHeightOfBC = CInt(hHeightActual) + hSupp_Height
		' When a main symbol was drawn, its height replaces the sum, so the result is either the
		' add-on height alone or the main symbol's height.
		If hSupp_Height <> 0 Then retHeightOfBC = hSupp_Height

	End Sub
	''' <summary>
	''' Builds the EAN-5 add-on the same way as EAN-2, but with five digits.
	''' BarCode_EAN5_GetCheckDigit picks one of ten Even/Odd table sequences. The check digit itself
	''' is not drawn; it only chooses which table each digit uses.
	''' </summary>
	Public Sub BarCode_EAN5_GetRects(bdaBCdata As String, bddDPIx As Integer, bddDPIy As Integer,
									   bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double,
									   bddElementHeightMult As Double, bddWideToNarrowRatio As Double,
									   bddModifier As Integer, bddXpos As Integer, bddYpos As Integer,
									   ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer,
									   ByRef retRectangles As List(Of System.Drawing.RectangleF))

		' The list is created here, so bars the caller placed in retRectangles are dropped unless
		' the main-symbol call below adds them again.
		retRectangles = New List(Of System.Drawing.RectangleF)

		If bddElementHeightMult = 65535 Then bddElementHeightMult = 1
		If bddElementHeight_Inches = 65535 Then
			bddElementHeightMult = 1
			bddElementHeight_Inches = 0.6
		End If
		
		If bddWideToNarrowRatio = 65535 Then bddWideToNarrowRatio = 2.25
		If bddModuleWidth_Inches = 255 Then bddModuleWidth_Inches = 0.013	'default to 13 mils for 0.6 high bc

		' Heights and module width are rounded to whole pixels before being stored as Double, so
		' every bar edge falls on an integer pixel.
		Dim hHeightActual As Double = CInt(bddElementHeight_Inches * bddDPIy)
		Dim hModuleWidth As Double = CInt(bddModuleWidth_Inches * bddDPIx)
		Dim hwidePixels As Double = CInt((bddModuleWidth_Inches * bddDPIx) * bddWideToNarrowRatio)

		Dim hTotalHeightInc_Main_and_Supp As Integer = 0
		Dim hSupp_Height As Integer = 0

		' Any modifier other than 1 draws the add-on alone from the full data string.
		Select Case bddModifier
			Case 0
				'do nothing - no "Main" barcode
			Case 1
				' The main symbol's width comes back in hTotalHeightInc_Main_and_Supp and its
				' height in hSupp_Height. Both are used below for placement and for the returned
				' size.
				BarCode_EAN13_GetRects(Left(bdaBCdata, 12), bddDPIx, bddDPIy, bddModuleWidth_Inches, bddElementHeight_Inches,
									   bddElementHeightMult, bddWideToNarrowRatio, 0, bddXpos, bddYpos,
									   hTotalHeightInc_Main_and_Supp, hSupp_Height, retRectangles)						'returns hTotalHeightInc_Main_and_Supp
				' Characters 13 to 17 become the five add-on digits.
				bdaBCdata = Mid(bdaBCdata, 13, 5)
				hTotalHeightInc_Main_and_Supp = CInt(hTotalHeightInc_Main_and_Supp + (hModuleWidth * 3))		' POSSIBLE ROUNDING ERROR here--assumption of having a "4module" left quiet_zone
				' The add-on starts after the main symbol plus a 3-module gap.
				bddXpos = bddXpos + hTotalHeightInc_Main_and_Supp
				' Centres the add-on vertically on the main symbol's height.
				bddYpos = CInt((bddYpos + (hSupp_Height / 2)) - (hHeightActual / 2))
		End Select

		Const gchBarWhite As String = "0"
		Const gchBarBlack As String = "1"
		Const gchSpace As String = " "

		Dim daPatternsLeftHand_Even(255) As String

		daPatternsLeftHand_Even(48) = "1123"
		daPatternsLeftHand_Even(49) = "1222"
		daPatternsLeftHand_Even(50) = "2212"
		daPatternsLeftHand_Even(51) = "1141"
		daPatternsLeftHand_Even(52) = "2311"
		daPatternsLeftHand_Even(53) = "1321"
		daPatternsLeftHand_Even(54) = "4111"
		daPatternsLeftHand_Even(55) = "2131"
		daPatternsLeftHand_Even(56) = "3121"
		daPatternsLeftHand_Even(57) = "2113"

		Dim daPatternsLeftHand_Odd(255) As String

		daPatternsLeftHand_Odd(48) = "3211"
		daPatternsLeftHand_Odd(49) = "2221"
		daPatternsLeftHand_Odd(50) = "2122"
		daPatternsLeftHand_Odd(51) = "1411"
		daPatternsLeftHand_Odd(52) = "1132"
		daPatternsLeftHand_Odd(53) = "1231"
		daPatternsLeftHand_Odd(54) = "1114"
		daPatternsLeftHand_Odd(55) = "1312"
		daPatternsLeftHand_Odd(56) = "1213"
		daPatternsLeftHand_Odd(57) = "3112"

		' Same layout as the EAN-2 string: a leading group, then each digit's pattern, with a
		' space and a "11" group between consecutive digits.
		Dim total_string As String = "1112 "
		Dim total_tempByteInt As Integer = 0
		Dim total_counter As Integer = 0

		' The weighted sum is always 0 to 9 for digit input, so the ten cases cover every result.
		' Missing characters make Asc fail, so five characters are required.
		Select Case BarCode_EAN5_GetCheckDigit(bdaBCdata)
			Case 0	'input data is "indexed" 0-9 in order to "select" correct sequence of glyphs...
				Dim tempString2 As String
				tempString2 = Mid(bdaBCdata, 1, 1)
				total_tempByteInt = Asc(tempString2)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString3 As String
				tempString3 = Mid(bdaBCdata, 2, 1)
				total_tempByteInt = Asc(tempString3)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString4 As String
				tempString4 = Mid(bdaBCdata, 3, 1)
				total_tempByteInt = Asc(tempString4)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString5 As String
				tempString5 = Mid(bdaBCdata, 4, 1)
				total_tempByteInt = Asc(tempString5)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString6 As String
				tempString6 = Mid(bdaBCdata, 5, 1)
				total_tempByteInt = Asc(tempString6)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt)
			' Tables by position: Even, Odd, Even, Odd, Odd.
			Case 1
				Dim tempString2 As String
				tempString2 = Mid(bdaBCdata, 1, 1)
				total_tempByteInt = Asc(tempString2)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString3 As String
				tempString3 = Mid(bdaBCdata, 2, 1)
				total_tempByteInt = Asc(tempString3)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString4 As String
				tempString4 = Mid(bdaBCdata, 3, 1)
				total_tempByteInt = Asc(tempString4)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString5 As String
				tempString5 = Mid(bdaBCdata, 4, 1)
				total_tempByteInt = Asc(tempString5)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString6 As String
				tempString6 = Mid(bdaBCdata, 5, 1)
				total_tempByteInt = Asc(tempString6)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt)
			' Tables by position: Even, Odd, Odd, Even, Odd.
			Case 2
				Dim tempString2 As String
				tempString2 = Mid(bdaBCdata, 1, 1)
				total_tempByteInt = Asc(tempString2)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString3 As String
				tempString3 = Mid(bdaBCdata, 2, 1)
				total_tempByteInt = Asc(tempString3)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString4 As String
				tempString4 = Mid(bdaBCdata, 3, 1)
				total_tempByteInt = Asc(tempString4)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString5 As String
				tempString5 = Mid(bdaBCdata, 4, 1)
				total_tempByteInt = Asc(tempString5)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString6 As String
				tempString6 = Mid(bdaBCdata, 5, 1)
				total_tempByteInt = Asc(tempString6)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt)
			' Tables by position: Even, Odd, Odd, Odd, Even.
			Case 3
				Dim tempString2 As String
				tempString2 = Mid(bdaBCdata, 1, 1)
				total_tempByteInt = Asc(tempString2)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString3 As String
				tempString3 = Mid(bdaBCdata, 2, 1)
				total_tempByteInt = Asc(tempString3)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString4 As String
				tempString4 = Mid(bdaBCdata, 3, 1)
				total_tempByteInt = Asc(tempString4)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString5 As String
				tempString5 = Mid(bdaBCdata, 4, 1)
				total_tempByteInt = Asc(tempString5)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString6 As String
				tempString6 = Mid(bdaBCdata, 5, 1)
				total_tempByteInt = Asc(tempString6)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt)
			' Tables by position: Odd, Even, Even, Odd, Odd.
			Case 4
				Dim tempString2 As String
				tempString2 = Mid(bdaBCdata, 1, 1)
				total_tempByteInt = Asc(tempString2)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString3 As String
				tempString3 = Mid(bdaBCdata, 2, 1)
				total_tempByteInt = Asc(tempString3)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString4 As String
				tempString4 = Mid(bdaBCdata, 3, 1)
				total_tempByteInt = Asc(tempString4)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString5 As String
				tempString5 = Mid(bdaBCdata, 4, 1)
				total_tempByteInt = Asc(tempString5)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString6 As String
				tempString6 = Mid(bdaBCdata, 5, 1)
				total_tempByteInt = Asc(tempString6)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt)
			' Tables by position: Odd, Odd, Even, Even, Odd.
			Case 5
				Dim tempString2 As String
				tempString2 = Mid(bdaBCdata, 1, 1)
				total_tempByteInt = Asc(tempString2)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString3 As String
				tempString3 = Mid(bdaBCdata, 2, 1)
				total_tempByteInt = Asc(tempString3)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString4 As String
				tempString4 = Mid(bdaBCdata, 3, 1)
				total_tempByteInt = Asc(tempString4)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString5 As String
				tempString5 = Mid(bdaBCdata, 4, 1)
				total_tempByteInt = Asc(tempString5)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString6 As String
				tempString6 = Mid(bdaBCdata, 5, 1)
				total_tempByteInt = Asc(tempString6)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt)
			' Tables by position: Odd, Odd, Odd, Even, Even.
			Case 6
				Dim tempString2 As String
				tempString2 = Mid(bdaBCdata, 1, 1)
				total_tempByteInt = Asc(tempString2)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString3 As String
				tempString3 = Mid(bdaBCdata, 2, 1)
				total_tempByteInt = Asc(tempString3)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString4 As String
				tempString4 = Mid(bdaBCdata, 3, 1)
				total_tempByteInt = Asc(tempString4)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString5 As String
				tempString5 = Mid(bdaBCdata, 4, 1)
				total_tempByteInt = Asc(tempString5)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString6 As String
				tempString6 = Mid(bdaBCdata, 5, 1)
				total_tempByteInt = Asc(tempString6)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt)
			' Tables by position: Odd, Even, Odd, Even, Odd.
			Case 7
				Dim tempString2 As String
				tempString2 = Mid(bdaBCdata, 1, 1)
				total_tempByteInt = Asc(tempString2)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString3 As String
				tempString3 = Mid(bdaBCdata, 2, 1)
				total_tempByteInt = Asc(tempString3)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString4 As String
				tempString4 = Mid(bdaBCdata, 3, 1)
				total_tempByteInt = Asc(tempString4)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString5 As String
				tempString5 = Mid(bdaBCdata, 4, 1)
				total_tempByteInt = Asc(tempString5)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString6 As String
				tempString6 = Mid(bdaBCdata, 5, 1)
				total_tempByteInt = Asc(tempString6)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt)
			' Tables by position: Odd, Even, Odd, Odd, Even.
			Case 8
				Dim tempString2 As String
				tempString2 = Mid(bdaBCdata, 1, 1)
				total_tempByteInt = Asc(tempString2)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString3 As String
				tempString3 = Mid(bdaBCdata, 2, 1)
				total_tempByteInt = Asc(tempString3)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString4 As String
				tempString4 = Mid(bdaBCdata, 3, 1)
				total_tempByteInt = Asc(tempString4)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString5 As String
				tempString5 = Mid(bdaBCdata, 4, 1)
				total_tempByteInt = Asc(tempString5)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString6 As String
				tempString6 = Mid(bdaBCdata, 5, 1)
				total_tempByteInt = Asc(tempString6)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt)
			' Tables by position: Odd, Odd, Even, Odd, Even.
			Case 9
				Dim tempString2 As String
				tempString2 = Mid(bdaBCdata, 1, 1)
				total_tempByteInt = Asc(tempString2)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString3 As String
				tempString3 = Mid(bdaBCdata, 2, 1)
				total_tempByteInt = Asc(tempString3)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString4 As String
				tempString4 = Mid(bdaBCdata, 3, 1)
				total_tempByteInt = Asc(tempString4)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString5 As String
				tempString5 = Mid(bdaBCdata, 4, 1)
				total_tempByteInt = Asc(tempString5)
				total_string = total_string + daPatternsLeftHand_Odd(total_tempByteInt) + " "	'separator odd/even

				'delimiter (B5-B7)11
				total_string = total_string & "11"

				'encode dataglyph rightmost character
				Dim tempString6 As String
				tempString6 = Mid(bdaBCdata, 5, 1)
				total_tempByteInt = Asc(tempString6)
				total_string = total_string + daPatternsLeftHand_Even(total_tempByteInt)
		End Select

		' The last pattern has no trailing space, so Trim changes nothing here unless the data
		' produced empty patterns.
		total_string = Trim(total_string)

		Dim hLength As Double = 0
		Dim hx1 As Double = bddXpos
		Dim hy1 As Double = bddYpos

		Dim hBoolLast As Boolean = False
		' Gaps advance x without adding a rectangle. A space resets the alternation, so each group
		' starts with a gap.
		For total_counter = 1 To total_string.Length
			If Mid(total_string, total_counter, 1) = " " Then	'drew a gap
				hLength = 0
				hBoolLast = False
			Else
				hLength = (Val(Mid(total_string, total_counter, 1)) * hModuleWidth)
				If hBoolLast Then
					retRectangles.Add(New Drawing.RectangleF(hx1, hy1, hLength, hHeightActual))
				End If
				hBoolLast = Not hBoolLast
				hx1 = hx1 + hLength
			End If
		Next

		' The add-on alone is 48 modules: 5 for the leading group, 35 for the digit patterns and 8
		' for the four "11" groups. The main symbol width and gap are added when present.
		retWidthOfBC = CInt(hx1 - bddXpos) + hTotalHeightInc_Main_and_Supp
		' Unlike EAN-2, the base height is not summed with the main height. When a main symbol
		' exists, its height is returned instead.
		retHeightOfBC = CInt(hHeightActual)
		If hSupp_Height <> 0 Then retHeightOfBC = hSupp_Height

	End Sub
	''' <summary>
	''' Returns the weighted sum mod 10 with no 10 - r step. From the rightmost character, alternate
	''' digits go to hEvenTotal (weight 3) and hOddTotal (weight 9). For example, "52495" gives
	''' (5+4+5)*3 + (9+2)*9 = 42 + 99 = 141, so the result is 1.
	''' </summary>
	Private Function BarCode_EAN5_GetCheckDigit(bdaBCdata As String) As Integer

		Dim hODD As Boolean = False
		Dim hEvenTotal As Integer
		Dim hOddTotal As Integer
		Dim hTotal As Integer
		Dim hCheckDigit As Integer

		' hODD starts False, so for five digits the 1st, 3rd and 5th get weight 3 and the 2nd and
		' 4th get weight 9.
		For hIndex = bdaBCdata.Length To 1 Step -1
			If hODD Then
				hOddTotal = hOddTotal + CInt(Val(Mid(bdaBCdata, hIndex, 1)))
			Else
				hEvenTotal = hEvenTotal + CInt(Val(Mid(bdaBCdata, hIndex, 1)))
			End If
			hODD = Not hODD
		Next

		'multiply EVEN by 3
		hEvenTotal = hEvenTotal * 3

		'multiply ODD by 9
		hOddTotal = hOddTotal * 9

		hTotal = hEvenTotal + hOddTotal
		' Non-negative totals give 0 to 9, which matches the ten cases in BarCode_EAN5_GetRects.
		hCheckDigit = hTotal Mod 10
		BarCode_EAN5_GetCheckDigit = hCheckDigit

	End Function

End Module
