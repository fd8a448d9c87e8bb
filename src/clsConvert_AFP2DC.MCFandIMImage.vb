' Converts AFP page resources into in-memory font tables and bitmap drawing contexts. DoMCF parses
' a font-map field and fills the caller's page font array with one loaded font per mapping.
' DrawBII starts at a BII image object in an open AFP file, creates a white 24-bit device context
' and walks the following structured fields until EII. It collects colour, size and position data
' from IID, IOC and ICP fields and paints each raster field as a tile. The two UBound helpers
' return -1 instead of raising an error when the array has no bounds.
Imports VB = Microsoft.VisualBasic

Partial Friend Class clsConvert_AFP2DC
	
Private Sub AFP2DC_DoMCF(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef AFPpageFontArray() As AFPfont, ByVal afpFileName As String, ByVal openAFPfileNumber As Integer, Optional ByVal ExternalResourcePaths As String = "")


	Dim iMCF As Integer
	Dim afpFontID(0) As String
	Dim afpFngFQN(0) As String
	Dim afpVxT(0) As String
	Dim afpUBound As Integer
	Dim afpFontHeight(0) As Double
	Dim i As Integer

	' Byte 4 selects the parser. The MCF1 form carries no heights, so the height array is resized
	' to all zeros to match the other arrays.
	If fieldData(4) = &HB1 And fieldLength > 16 Then
		modAFP.AFP_GetMCF1info_Bytes(fieldData, fieldLength, afpFontID, afpFngFQN, afpVxT, iMCF, afpUBound)

		ReDim afpFontHeight(afpUBound)
	Else
		modAFP.AFP_GetMCFinfo_Bytes(fieldData, fieldLength, afpFontID, afpFngFQN, afpVxT, afpFontHeight, iMCF, afpUBound)

	End If

	' Only mappings with a font ID, or with both an FQN and a VxT name, are loaded. Other slots
	' keep whatever the preserving ReDim left in them.
	If iMCF > 0 Then
		ReDim Preserve AFPpageFontArray(afpUBound)
		For i = 0 To afpUBound
			If Len(afpFontID(i)) <> 0 Or (Len(afpFngFQN(i)) <> 0 And Len(afpVxT(i)) <> 0) Then
				With AFPpageFontArray(i)
					AFPpageFontArray(i) = AFP2DC_GetAFPfont_FromFontName_SuperNew(afpFileName, openAFPfileNumber, afpFontID(i), afpFngFQN(i), afpVxT(i), afpFontHeight(i), ExternalResourcePaths)

					If afpFontHeight(i) <> 0 Then afpFontHeight(i) = afpFontHeight(i)
				End With

			End If

		Next i
	Else
		' When no mappings are found, the array is reset to a single default element.
		ReDim AFPpageFontArray(0)
	End If


End Sub


	
'/// 20100820: This function assumes that the caller previously set the on-error state to be handled by them!
Private Function ArrayAFPchar_GetUBound(ByRef afpCharArray() As AFPchar) As Integer
	Dim arrUbound As Integer
	arrUbound = - 1
	' UBound raises an error on an array with no bounds, so -1 stays as the result in that case.
	On Error Resume Next
	arrUbound = UBound(afpCharArray)
	On Error GoTo 0 'the default
	ArrayAFPchar_GetUBound = arrUbound
	
End Function

'/// 20100820: This function assumes that the caller previously set the on-error state to be handled by them!
Private Function ArrayAFPfont_GetUBound(ByRef AFPfontArray() As AFPfont) As Integer
	Dim arrUbound As Integer
	
	arrUbound = - 1
	On Error Resume Next
	arrUbound = UBound(AFPfontArray)
	On Error GoTo 0 'the default
	ArrayAFPfont_GetUBound = arrUbound
	
End Function



Public Function AFP2DC_DrawBII(ByVal afpFileNumber As Integer, ByRef afpFileOffset As Long, ByVal afpFileSize As Long, ByRef retImgDC As Integer) As Boolean

	Dim modColors(1) As Integer
	
	retImgDC = 0 'default
	
	' Slot 0 is the white background and slot 1 the foreground. The foreground comes from the BII
	' colour, and a later IID colour replaces it.
	modColors(0) = VB.RGB(255, 255, 255)
	modColors(1) = RGB(0, 0, 0)
	
	Dim afpBIIsubFieldData() As Byte
	
	Dim XUPS As Integer
	Dim YUPS As Integer
	Dim imageWIDTH As Integer
	Dim imageHEIGHT As Integer
	
	
	'//Find the BIG and get info
	Dim bigWIDTH As Integer 'int16
	Dim bigHEIGHT As Integer 'int16
	Dim bigRESOLUX As Integer
	Dim bigRESOLUY As Integer
	Dim bigResolutx As Integer
	Dim bigResoluty As Integer
	Dim bigXUNITBASE As Integer
	Dim bigYUNITBASE As Integer
	Dim bigColor As Integer
	
	Dim ioColor As Integer
	
	Dim iImaxX As Integer 'int16
	Dim iImaxY As Integer 'int16
	
	Dim ioX As Integer 'int16
	Dim ioY As Integer 'int16
	
	Call modAFP.AFPread_GetObjectExtents_BII("", afpFileOffset, bigXUNITBASE, bigYUNITBASE, bigRESOLUX, bigRESOLUY, 0, 0, 0, "", bigColor, afpFileNumber)
	
	modColors(1) = bigColor
	
	' The canvas is sized in the object's unit-base values, not in pixels from the raster.
	retImgDC = hDC_Create(bigXUNITBASE, bigYUNITBASE, 24, VB.RGB(255, 255, 255))
	
		
	Dim fieldLen As Integer
	Dim fieldCode As Integer
	
	Do 
		
		If afpFileOffset > afpFileSize Then Exit Do

		Call modAFP.AFPfile_ReadField("", afpFileOffset, fieldCode, fieldLen, afpFileNumber)

		' A length of zero or less would stop the offset from advancing, so the loop ends there.
		If fieldLen <= 0 Then Exit Do

		Select Case fieldCode

		Case &HD3A97B 'EII [BII ends here]
			Exit Do

		Case &HD3A67B 'IID
			ReDim afpBIIsubFieldData(fieldLen - 1)
			Call FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, afpBIIsubFieldData)
			Call modAFP.AFP_GetIIDinfo_Bytes(afpBIIsubFieldData, 0, 0, bigRESOLUX, bigRESOLUY, bigWIDTH, bigHEIGHT, ioColor)
			bigColor = modAFP.AFP_ColorCode2ColorRGB(ioColor, 0, 0, 0)
			modColors(1) = bigColor

		Case &HD3A77B 'IOC
			ReDim afpBIIsubFieldData(fieldLen - 1)
			Call FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, afpBIIsubFieldData)
			Call modAFP.AFP_GetIOCinfo_Bytes(afpBIIsubFieldData, iImaxX, iImaxY, 0, 0)

		Case &HD3AC7B 'ICP
			ReDim afpBIIsubFieldData(fieldLen - 1)
			Call FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, afpBIIsubFieldData)
			Call modAFP.AFP_GetICPinfo_Bytes(afpBIIsubFieldData, fieldLen, XUPS, YUPS, imageWIDTH, imageHEIGHT, bigResolutx, bigResoluty)

			' The ICP position becomes the tile origin used by later IRD fields.
			ioX = XUPS
			ioY = YUPS

		Case &HD3EE7B 'Image Raster Data [IRD]

			' &HFFFF falls back to the IID size if one is known. Otherwise it, like 0, falls back
			' to the unit base. For example, with &HFFFF and an IID width of 0, the width becomes
			' bigXUNITBASE.
			If imageWIDTH = &HFFFF Then
				If bigWIDTH <> 0 Then
					imageWIDTH = bigWIDTH
				Else
					imageWIDTH = bigXUNITBASE
				End If
			ElseIf imageWIDTH = 0 Then
				imageWIDTH = bigXUNITBASE
			End If

			If imageHEIGHT = &HFFFF Then
				If bigHEIGHT <> 0 Then
					imageHEIGHT = bigHEIGHT
				Else
					imageHEIGHT = bigYUNITBASE
				End If
			ElseIf imageHEIGHT = 0 Then
				imageHEIGHT = bigYUNITBASE
			End If

			If bigResolutx = &HFFFF Or bigResolutx = 0 Then bigResolutx = imageWIDTH
			If bigResoluty = &HFFFF Or bigResoluty = 0 Then bigResoluty = imageHEIGHT

			' The raster bytes start 9 bytes into the field. A field of 100 bytes therefore yields
			' 91 raster bytes, read from afpFileOffset + 9.
			If fieldLen > 9 Then
				ReDim afpBIIsubFieldData(fieldLen - 1 - 9)
				Call FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset + 9, -1, afpBIIsubFieldData)

				Call AFP2DC_DrawTiledImage(afpBIIsubFieldData, fieldLen - 9, imageWIDTH, imageHEIGHT, bigResolutx, bigResoluty, retImgDC, ioX, ioY, modColors, False)
			End If
		End Select
		
		afpFileOffset += fieldLen
		
	Loop 

	' When the loop ends on EII, this moves the offset past that field. The result is True
	' whenever the function returns.
	afpFileOffset += fieldLen
	
	AFP2DC_DrawBII = True
	
End Function
End Class
