''' <summary>
''' Converts pages of an AFP print file into an XML file of PAGE elements that hold TEXT and RECT
''' elements. Both public functions read structured fields in file order and act on each field type.
''' Invoke Medium Map and Begin Page gather the medium map name and its origin offsets. Page
''' Descriptor writes the PAGE start tag and records page size and resolution. Map Coded Font fills
''' a font cache and a per-page map from local font IDs to cache slots, and Begin Presentation Text
''' or Include Page Segment feed text control sequences to the PTX interpreter, which writes the
''' elements. The font cache lasts for a whole conversion call, the ID map is cleared at each Begin
''' Page, and every writer appends at a shared 1-based output position passed by reference, so fonts
''' and the page descriptor must come before the text that uses them.
''' </summary>
Friend Class clsConvert_AFP2XML

  ''' <summary>
  ''' Single parser instance shared by all methods; field reading, resource lookup, EBCDIC
  ''' conversion and coordinate mapping all go through it.
  ''' </summary>
  Private modAFP As New clsAFP

  ''' <summary>
  ''' Metrics of one loaded font, kept in the cache that DoMCF builds and that DoPTX reads through
  ''' the local font ID map.
  ''' </summary>
  Private Structure AFPfont
    ''' <summary>
    ''' Cache key: the three resource names from the font map, each followed by a bar. It stays
    ''' empty when loading failed, so such a slot never matches a later lookup.
    ''' </summary>
    Dim internalID As String
    '
    Dim fntFontName As String
    ''' <summary>
    ''' Names written into each TEXT element; they are kept even when the font's metrics could not
    ''' be loaded.
    ''' </summary>
    Dim afpCodedFont As String
    Dim afpCodePage As String
    Dim afpCharSet As String
    '
    Dim CharWidths() As Integer
    Dim CharIsValid() As Boolean
    '
    Dim CharRotation As Integer
    '
    Dim DefaultCharVal As Integer
    Dim SpaceCharVal As Integer
    ''' <summary>
    ''' Width added for each space character when no Set Variable Space Increment is in effect.
    ''' </summary>
    Dim SpaceCharInc As Integer
    Dim ULpos As Integer
    Dim ULwidth As Double
    '
    Dim dpiX As Integer
    Dim dpiY As Integer
    ''' <summary>
    ''' Maximum character height from the Font Control field, written out as the TEXT Height.
    ''' </summary>
    Dim maxHeight As Integer
    Dim fntTechnology As Byte
    '
    Dim NominalVSize As Single
    Dim outlineVSize As Integer
    Dim outlineHScale As Integer
  End Structure

  ''' <summary>
  ''' Resets a font record before its metrics are loaded, sizing both character arrays to
  ''' 0..lastCharVal and discarding any earlier contents. The three resource names and maxHeight are
  ''' not touched, so names the caller stored before this call survive.
  ''' </summary>
  Private Sub AFP2XML_GetEmptyAFPfont(ByRef theAFPfont As AFPfont, ByVal lastCharVal As Integer)

    ReDim theAFPfont.CharWidths(lastCharVal)
    ReDim theAFPfont.CharIsValid(lastCharVal)
    theAFPfont.CharRotation = 0

    theAFPfont.DefaultCharVal = 0
    theAFPfont.dpiX = 0
    theAFPfont.dpiY = 0
    theAFPfont.fntFontName = ""
    theAFPfont.fntTechnology = 0
    theAFPfont.internalID = ""
    theAFPfont.NominalVSize = 0
    theAFPfont.outlineHScale = 0
    theAFPfont.outlineVSize = 0

    theAFPfont.SpaceCharInc = 0
    theAFPfont.SpaceCharVal = 0
    theAFPfont.ULpos = 0
    theAFPfont.ULwidth = 0

  End Sub

  ''' <summary>
  ''' Reads a Begin Page field and returns the page name, the medium map name and the medium map
  ''' page number parsed from it. The names stay unconverted until DoPGD applies EBCDIC conversion.
  ''' </summary>
  Private Sub AFP2XML_DoBPG(ByVal afpFileNumber As Integer, _
                            ByVal afpFieldOffset As Long, _
                            ByVal afpFieldLength As Integer, _
                            ByRef bpgName As String, _
                            ByRef bpgMMname As String, _
                            ByRef bpgMMpageNum As Integer, _
                            ByVal bpgPGPrgIndex As Integer)

    ' Zeroed before parsing, so a value the parser leaves untouched reads as 0 instead of the
    ' previous page's number.
    bpgMMpageNum = 0
    bpgPGPrgIndex = 0

    ' Copies afpFieldLength bytes, starting at the field's offset, into a buffer sized exactly to
    ' the field.
    Dim tempBytes(0 To afpFieldLength - 1) As Byte
    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFieldOffset, -1, tempBytes)

    modAFP.AFP_GetBPGinfo_Bytes(tempBytes, afpFieldLength, bpgName, bpgMMname, bpgMMpageNum, bpgPGPrgIndex)

  End Sub
  ''' <summary>
  ''' Reads an Invoke Medium Map field and returns the map name it names. The scan loops keep that
  ''' name as the fallback for pages whose Begin Page names none, and clear it at End Page.
  ''' </summary>
  Private Sub AFP2XML_DoIMM(ByVal afpFileNumber As Integer, _
                            ByVal afpFieldOffset As Long, _
                            ByVal afpFieldLength As Integer, _
                            ByRef immMMname As String)

    Dim tempBytes(0 To afpFieldLength - 1) As Byte
    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFieldOffset, -1, tempBytes)

    modAFP.AFP_GetIMMinfo_Bytes(tempBytes, immMMname)

  End Sub
  ''' <summary>
  ''' Renders an Include Page Segment. The segment name is looked up in the AFP file or on the
  ''' resource path, and from the segment's offset each field is read until End Page Segment. Every
  ''' Begin Presentation Text block goes to DoBPT with the current page's size, origin and font map.
  ''' Segment text therefore uses the fonts mapped on the including page and lands in the same PAGE
  ''' element.
  ''' </summary>
  Private Sub AFP2XML_DoIPS(ByVal afpFileName As String, _
                            ByVal afpFileNumber As Integer, _
                            ByVal afpFieldOffset As Long, _
                            ByVal afpFieldLength As Integer, _
                            ByVal afpResourcePath As String, _
                            ByVal pgdWidth As Integer, _
                            ByVal pgdHeight As Integer, _
                            ByVal pgdDPIx As Integer, _
                            ByVal pgdDPIy As Integer, _
                            ByVal originXoffset As Integer, _
                            ByVal originYoffset As Integer, _
                            ByRef cachedAFPfonts() As AFPfont, _
                            ByVal cachedAFPfontCount As Integer, _
                            ByRef mcfToCacheIndex() As Integer, _
                            ByVal mcfHighestFontNum As Integer, _
                            ByVal xmlFNum As Integer, _
                            ByRef xmlFoffset As Long)

    Dim bptBytesRead As Long
    Dim psResourceOffset As Long
    Dim psFileNum As Integer

    Dim tempBytes(0 To afpFieldLength - 1) As Byte
    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFieldOffset, -1, tempBytes)

    Dim ipsMMname As String = ""
    Dim ipsPageSegLocatorLength As Integer
    Dim ipsPageSegLocatorTriplet As Integer
    modAFP.AFP_GetIPSinfo_Bytes(tempBytes, ipsMMname, ipsPageSegLocatorLength, ipsPageSegLocatorTriplet)

    Dim psResourceFileName As String = ""
    ' Only a found resource is rendered; when the lookup fails nothing is written for this
    ' include.
    If modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, ipsMMname, psResourceFileName, psResourceOffset, 0, afpResourcePath) = True Then
      'file is found
      If StrComp(afpFileName, psResourceFileName, CompareMethod.Text) = 0 Then
        psFileNum = afpFileNumber
      Else
        ' If opening the segment file fails, control jumps to the handler below and the whole
        ' segment is skipped.
        On Error GoTo readpsInfoFail
        modFileAPI.FileNum_OpenBINARY_ReadOnly(psResourceFileName, psFileNum)
        On Error GoTo 0
      End If
      Dim psFileLen As Long = modFileAPI.FileNum_GetFileSize(psFileNum)
      Dim psFoff As Long = psResourceOffset
      Dim psFieldLength As Integer
      Dim psFieldType As Integer

      ' Stops at End Page Segment, or when the offset passes the end of the file if none is found.
      Do While psFoff <= psFileLen
        modAFP.AFPfile_ReadField(psResourceFileName, psFoff, psFieldType, psFieldLength, -1)

        If psFieldType = 13871259 Then 'D3A89B = BPT - begin presentation text
          AFP2XML_DoBPT(psFileNum, psFoff, psFileLen, pgdWidth, pgdHeight, pgdDPIx, pgdDPIy, originXoffset, originYoffset, cachedAFPfonts, cachedAFPfontCount, mcfToCacheIndex, mcfHighestFontNum, xmlFNum, xmlFoffset, bptBytesRead)

          ' DoBPT returns the distance from the BPT field to the start of its End Presentation
          ' Text, so this lands on EPT, which the next pass reads and skips by its own length.
          ' Example: BPT at 5000 and EPT at 5600 give 600, so psFoff becomes 5600.
          psFoff = psFoff + bptBytesRead
        ElseIf psFieldType = 13871455 Then 'D3A95F = EPS - end page segment
          Exit Do
        Else
          psFoff += psFieldLength
        End If
      Loop

      ' Close only a handle opened here; the input file's handle belongs to the conversion
      ' function.
      If StrComp(afpFileName, psResourceFileName, CompareMethod.Text) <> 0 Then modFileAPI.FileNum_Close(psFileNum)
    End If

    ' Leaves before the error handler so the normal path does not run it.
    Exit Sub
readpsInfoFail:
    ' Reached only when opening the segment file failed.
    If StrComp(afpFileName, psResourceFileName, CompareMethod.Text) <> 0 Then modFileAPI.FileNum_Close(psFileNum)
  End Sub

  '******************************************************************************
  Private Sub AFP2XML_DoPTX(ByVal afpFileNumber As Integer, _
                            ByVal afpFieldOffset As Long, _
                            ByVal afpFieldLength As Integer, _
                            ByVal pgdWidth As Integer, _
                            ByVal pgdHeight As Integer, _
                            ByVal pgdDPIx As Integer, _
                            ByVal pgdDPIy As Integer, _
                            ByVal originXoffset As Integer, _
                            ByVal originYoffset As Integer, _
                            ByRef cachedAFPfonts() As AFPfont, _
                            ByVal cachedAFPfontCount As Integer, _
                            ByRef mcfToCacheIndex() As Integer, _
                            ByVal mcfHighestFontNum As Integer, _
                            ByRef ptxILpos As Integer, _
                            ByRef ptxBLpos As Integer, _
                            ByRef ptxILrotation As Integer, _
                            ByRef ptxBLrotation As Integer, _
                            ByRef ptxFontID As Integer, _
                            ByRef ptxILmargin As Integer, _
                            ByRef ptxBLinc As Integer, _
                            ByRef ptxIntercharAdjust As Integer, _
                            ByRef ptxColorR As Integer, _
                            ByRef ptxColorG As Integer, _
                            ByRef ptxColorB As Integer, _
                            ByVal xmlFileNumber As Integer, _
                            ByRef xmlFileOffset As Long, _
                            ByRef retAdvanceNumBytes As Integer)

    ' Interprets the control sequences of one Presentation Text field. The text state (position,
    ' rotations, font ID, margin, baseline increment, adjustment, colour) lives in by-reference
    ' arguments, so it carries across all PTX fields of one DoBPT call. Rules become RECT elements
    ' and transparent data becomes TEXT elements at the current position, after which the in-line
    ' position moves on by the text's measured width.
    Dim tempBytes(0 To afpFieldLength - 1) As Byte
    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFieldOffset, -1, tempBytes)

    Dim iR As Integer
    Dim iCode As Integer
    Dim iLen As Integer

    If afpFieldLength > 3 AndAlso tempBytes(3) = 211 Then
      'extended length field
      iLen = 9
    Else
      iLen = 8
    End If
    Dim textDataBytes(0 To 0) As Byte
    Dim textDataLen As Integer
    Dim textDataLen0x74 As Integer
    ' Reads the text data again through the segmented reader, which gathers the control sequences
    ' into one buffer. From here on that buffer and its length replace the raw field bytes read
    ' above, and parsing starts at index 0.
    modAFP.AFPfile_ReadFieldData_Segmented("", afpFieldOffset, textDataBytes, textDataLen, 0, textDataLen0x74, afpFileNumber)
    iLen = 0
    tempBytes = textDataBytes
    afpFieldLength = textDataLen
    ' Returned to DoBPT through its fieldLen, so DoBPT advances by the byte count the segmented
    ' reader reports rather than by this field's own length.
    retAdvanceNumBytes = textDataLen0x74

    Dim ruleLength As Integer
    Dim ruleWidth As Integer
    Dim ovsWidthEnabled As Boolean
    Dim ovsWidth As Integer
    Dim ovsEqualMono As Boolean
    Dim ovsEqualVar As Boolean
    Dim ovsColorEnabled As Boolean
    Dim charWidth As Integer
    Dim trnBytes(0 To 0) As Byte
    Dim trnLen As Integer
    Dim uscValues As Boolean 'This is read from page MCF2.
    Dim uscPosition As Boolean
    Dim uscWidth As Boolean
    Dim uscNoOverUnder As Boolean

    ' 0xFFFF marks that no Set Variable Space Increment was seen in this field; GetTextWidth_AFP
    ' then uses the font's own space increment. This value is local, so it starts afresh for each
    ' PTX field.
    Dim svi As Integer = &HFFFF '65535
    ' Cache slot of the active font, -1 while no valid font is set; like svi it is reset for each
    ' field.
    Dim ips As Integer = -1
    Dim relativeMove As Integer

    ' Each pass reads one control sequence at iLen and advances by its length iR, so codes not
    ' listed below are skipped by that length alone. The loop stops one byte before the end, so a
    ' single trailing byte is never parsed.
    Do While iLen < afpFieldLength - 1
      modAFP.AFPfield_ReadControlSequence_Bytes(tempBytes, iLen, iCode, iR)

      ' Case values are the decimal form of the hex codes named in the comments.
      Select Case iCode
        Case 198 'C6 - Absolute Move In-line <SUB FUNCTION>
          modAFP.PTOCA_GetAMIinfo_Bytes(tempBytes, iLen, ptxILpos)

        Case 210 'D2 - Absolute Move Baseline <SUB FUNCTION>
          modAFP.PTOCA_GetAMBinfo_Bytes(tempBytes, iLen, ptxBLpos)

        Case 200 'C8 - Relative Move In-line <SUB FUNCTION>
          modAFP.PTOCA_GetRMIinfo_Bytes(tempBytes, iLen, relativeMove)
          ' Relative moves add a signed offset to the current position; absolute moves replace it.
          ptxILpos += relativeMove

        Case 212 'D4 - Relative Move Baseline <SUB FUNCTION>
          modAFP.PTOCA_GetRMBinfo_Bytes(tempBytes, iLen, relativeMove)
          ptxBLpos += relativeMove

        Case 246 'F6 - Set Text Orientation <SUB FUNCTION>
          modAFP.PTOCA_GetSTOinfo_Bytes(tempBytes, iLen, ptxILrotation, ptxBLrotation)

        Case 192 'C0 - Set In-line Margin <SUB FUNCTION>
          modAFP.PTOCA_GetSIMinfo_Bytes(tempBytes, iLen, ptxILmargin)

        Case 208 'D0 - Set Baseline Increment <SUB FUNCTION>
          modAFP.PTOCA_GetSBIinfo_Bytes(tempBytes, iLen, ptxBLinc)

        Case 216 'D8 - Begin Line
          ptxILpos = ptxILmargin
          ptxBLpos += ptxBLinc

        Case 116 '74 - Set Text Color <SUB FUNCTION>
          modAFP.PTOCA_GetSTCinfo_Bytes(tempBytes, iLen, ptxColorR, ptxColorG, ptxColorB, "")

        Case 128 '80 - Set Extended Text Color <SUB FUNCTION>
          modAFP.PTOCA_GetSECinfo_Bytes(tempBytes, iLen, ptxColorR, ptxColorG, ptxColorB, 0, 0, 0, 0, 0)

        Case 240 'F0 - Set Coded Font Local <SUB FUNCTION>
          modAFP.PTOCA_GetSCFLinfo_Bytes(tempBytes, iLen, ptxFontID)

          ' An ID outside the mapped range or the map array leaves ips at -1. Later text is then
          ' written without font names and with zero width instead of failing.
          If ptxFontID >= 0 AndAlso ptxFontID <= mcfHighestFontNum AndAlso ptxFontID <= UBound(mcfToCacheIndex) Then
            ips = mcfToCacheIndex(ptxFontID)
            ' A map entry pointing outside the font cache is treated the same as an unknown ID.
            If ips < 0 OrElse ips > UBound(cachedAFPfonts) Then ips = -1
          Else
            ips = -1
          End If

        Case 194 'C2 - Set Intercharacter Adjustment <SUB FUNCTION>
          modAFP.PTOCA_GetSIAinfo_Bytes(tempBytes, iLen, ptxIntercharAdjust)

        Case 196 'C4 - Set Variable Space Increment <SUB FUNCTION>
          modAFP.PTOCA_GetSVIinfo_Bytes(tempBytes, iLen, svi)

        Case 118 '76 - Underscore <SUB FUNCTION>
          modAFP.PTOCA_GetUSCinfo_Bytes(tempBytes, iLen, uscValues, uscPosition, uscWidth, uscNoOverUnder)

        Case 114 '72 - Overstrike <SUB FUNCTION>
          modAFP.PTOCA_GetOVSinfo_Bytes(tempBytes, iLen, ovsWidth, ovsWidthEnabled, ovsEqualVar, ovsEqualMono, ovsColorEnabled)

        Case 228 'E4 - Draw I-axis Rule <SUB FUNCTION>
          modAFP.PTOCA_GetDIRinfo_Bytes(tempBytes, iLen, ruleLength, ruleWidth)
          ' Rules are drawn from the current position without moving it.
          Call AFP2XML_DoPTX_DIR(ruleLength, ruleWidth, ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, ptxColorR, ptxColorG, ptxColorB, pgdWidth, pgdHeight, originXoffset, originYoffset, xmlFileNumber, xmlFileOffset)

        Case 230 'E6 - Draw B-axis Rule <SUB FUNCTION>
          modAFP.PTOCA_GetDBRinfo_Bytes(tempBytes, iLen, ruleLength, ruleWidth)
          Call AFP2XML_DoPTX_DBR(ruleLength, ruleWidth, ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, ptxColorR, ptxColorG, ptxColorB, pgdWidth, pgdHeight, originXoffset, originYoffset, xmlFileNumber, xmlFileOffset)

        Case 218 'DA - Transparent Data <SUB FUNCTION>
          modAFP.PTOCA_GetTRNinfo_Bytes(tempBytes, iLen, trnBytes, trnLen)
          ' Width is measured on the raw bytes before any EBCDIC conversion, because the font's
          ' width table is indexed by the bytes as they appear in the data.
          If ips <> -1 Then
            charWidth = AFP2XML_GetTextWidth_AFP(trnBytes, trnLen, cachedAFPfonts(ips), ptxIntercharAdjust, svi, pgdDPIx)

            ' Conversion choice from the font's code page. If either its default or its space
            ' character is 32, the bytes are kept as they are. If either is 64, they are converted
            ' from EBCDIC unconditionally; otherwise AFP_IsTextEbcdic_Bytes decides. Example:
            ' SpaceCharVal 64 with DefaultCharVal 0 always converts.
            If cachedAFPfonts(ips).DefaultCharVal <> 32 And _
               cachedAFPfonts(ips).SpaceCharVal <> 32 Then
              If cachedAFPfonts(ips).DefaultCharVal = 64 Or _
                 cachedAFPfonts(ips).SpaceCharVal = 64 Then
                modAFP.AFP_ebcdic2ascii_Bytes(trnBytes, trnLen)
              Else
                If modAFP.AFP_IsTextEbcdic_Bytes(trnBytes, trnLen) = True Then
                  modAFP.AFP_ebcdic2ascii_Bytes(trnBytes, trnLen)
                End If
              End If
            End If
          Else
            charWidth = 0
            ' Without a font the width is 0, and AFP_IsTextEbcdic_Bytes alone decides the
            ' conversion.
            If modAFP.AFP_IsTextEbcdic_Bytes(trnBytes, trnLen) = True Then modAFP.AFP_ebcdic2ascii_Bytes(trnBytes, trnLen)
          End If
          ' With no font the TEXT element gets empty font names and Height -1.
          If ips < 0 Then
            Call AFP2XML_DoPTX_TRN(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, trnBytes, trnLen, ptxColorR, ptxColorG, ptxColorB, pgdWidth, pgdHeight, originXoffset, originYoffset, "", "", "", uscValues, ovsWidthEnabled, charWidth, -1, xmlFileNumber, xmlFileOffset)
          Else
            Call AFP2XML_DoPTX_TRN(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, trnBytes, trnLen, ptxColorR, ptxColorG, ptxColorB, pgdWidth, pgdHeight, originXoffset, originYoffset, cachedAFPfonts(ips).afpCodedFont, cachedAFPfonts(ips).afpCodePage, cachedAFPfonts(ips).afpCharSet, uscValues, ovsWidthEnabled, charWidth, cachedAFPfonts(ips).maxHeight, xmlFileNumber, xmlFileOffset)
          End If

          ' Moves the in-line position past the string so the next text starts where this one
          ' ends; with no font the position does not move.
          ptxILpos += charWidth
      End Select
      '-----------------------------------------------------------------------
      iLen += iR
    Loop

  End Sub

  ''' <summary>
  ''' Sums the width of each byte of the string in font units, adding the intercharacter adjustment
  ''' per counted character. A valid space character uses the variable space increment in place of
  ''' its table width. Bytes beyond the table, or marked invalid, add nothing, not even the
  ''' adjustment. Example: widths 30 and 25 with adjustment 2 give 59, and a space with increment 20
  ''' adds 22 more. The sum is not scaled by the page resolution.
  ''' </summary>
  Private Function AFP2XML_GetTextWidth_AFP(ByRef txtBytes() As Byte, _
                                     ByVal txtBytesLen As Integer, _
                                     ByRef txtAFPfont As AFPfont, _
                                     ByVal txtIntercharacterAdjustment As Integer, _
                                     ByVal txtVarSpaceInc As Integer, _
                                     ByVal txtAFPpageDPIx As Integer) As Integer

    Dim iByte As Integer
    Dim iPos As Integer

    Dim spaceInc As Integer
    If txtVarSpaceInc <> &HFFFF Then '65535 is an illegal value; use the font's space increment instead
      spaceInc = txtVarSpaceInc
    Else
      spaceInc = txtAFPfont.SpaceCharInc
    End If

    For iPos = 0 To txtBytesLen - 1

      iByte = txtBytes(iPos)
      ' Any runtime error inside the loop resumes at the next statement, so a bad entry cannot
      ' abort the measurement.
      On Error Resume Next
      ' A font whose metrics were never loaded has no arrays and measures 0.
      If txtAFPfont.CharIsValid IsNot Nothing Then
        ' Guards the index, so byte values above the code page's last character value are ignored.
        If txtAFPfont.CharIsValid.Length > iByte Then
          If txtAFPfont.CharIsValid(iByte) = True Then
            If iByte <> txtAFPfont.SpaceCharVal Then
              AFP2XML_GetTextWidth_AFP = AFP2XML_GetTextWidth_AFP + txtAFPfont.CharWidths(iByte) + txtIntercharacterAdjustment
            Else
              AFP2XML_GetTextWidth_AFP = AFP2XML_GetTextWidth_AFP + spaceInc + txtIntercharacterAdjustment
            End If
          End If
        End If
      End If
    Next

  End Function
  '******************************************************************************
  Private Sub AFP2XML_DoEPG(ByVal xmlFileNumber As Integer, _
                            ByRef xmlFileOffset As Long)
    ' Closes the current PAGE element and advances the shared output position by the characters
    ' written.
    Dim tmpString As String

    tmpString = "</PAGE>" & vbCrLf
    modFileAPI.FileNum_Binary_PutString(xmlFileNumber, xmlFileOffset, tmpString)
    xmlFileOffset += Len(tmpString)

  End Sub
  '******************************************************************************
  Private Sub AFP2XML_DoMCF(ByVal afpFileName As String, _
                            ByVal afpFileNumber As Integer, _
                            ByVal afpFileLength As Long, _
                            ByVal afpFieldOffset As Long, _
                            ByVal afpFieldLength As Integer, _
                            ByVal afpFieldType As Integer, _
                            ByRef mcfHighestFontNum As Integer, _
                            ByVal afpFontsPath As String, _
                            ByRef cachedAFPfonts() As AFPfont, _
                            ByRef cachedAFPfontCount As Integer, _
                            ByRef mcfToCacheArray() As Integer)

    ' Decodes a Map Coded Font, or its version 1 form, into per-ID name arrays for IDs
    ' 0..mcfHighestFontNum. For each ID it finds or loads the matching font in the cache and
    ' records the cache slot in mcfToCacheArray. The cache is shared across the pages of one
    ' conversion, so a font mapped again on a later page is found by key and not reloaded.
    Dim tempBytes(0 To afpFieldLength - 1) As Byte
    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFieldOffset, -1, tempBytes)

    Dim thisCombID As String
    Dim iFont As Integer
    Dim iFontidx As Integer
    Dim tmpNum As Integer
    Dim retCharSetArray() As String
    Dim retFontIndexArray(0 To 0) As String
    Dim retCodedFont0x8A(0 To 0) As String
    ReDim retCharSetArray(0 To 0)
    Dim retCharSetSizeArray(0 To 0) As Double

    If afpFieldType = 13872010 Then 'D3AB8A = Map Coded Font
      ' Only the first form returns character set sizes; both report the highest local font ID
      ' used.
      Call modAFP.AFP_GetMCFinfo_Bytes(tempBytes, afpFieldLength, retFontIndexArray, retCodedFont0x8A, retCharSetArray, retCharSetSizeArray, 0, mcfHighestFontNum)
    ElseIf afpFieldType = 13873546 Then 'D3B18A = Map Coded Font 1
      Call modAFP.AFP_GetMCF1info_Bytes(tempBytes, afpFieldLength, retFontIndexArray, retCodedFont0x8A, retCharSetArray, 0, mcfHighestFontNum)
    End If

    ' A negative highest ID means there is nothing to map, and the map is reset to one element.
    If mcfHighestFontNum >= 0 Then

      ' Preserve keeps slots filled by an earlier map field on the same page. New slots start at
      ' 0, and an ID whose names are all empty is never written, so it keeps that 0.
      ReDim Preserve mcfToCacheArray(0 To mcfHighestFontNum)

      For iFont = 0 To mcfHighestFontNum
        'this loop adds the AFP font to the cachedAFPfonts dynamic array (if not already there)

        'Check if font is already cached
        thisCombID = retFontIndexArray(iFont) & "|" & retCodedFont0x8A(iFont) & "|" & retCharSetArray(iFont) & "|"
        '
        If Len(thisCombID) > 3 Then
          ' The key joins the three names per ID, for example 'A|B|C|'. Three bars alone mean all
          ' names were empty, and that ID is skipped. Lookup is a linear scan of the filled cache
          ' slots.
          tmpNum = -1
          For iFontidx = 0 To cachedAFPfontCount - 1
            If cachedAFPfonts(iFontidx).internalID = thisCombID Then
              tmpNum = iFontidx
              Exit For
            End If
          Next

          If tmpNum = -1 Then
            ' The cache array starts as one empty slot with count 0, so the first font fills slot
            ' 0 and each new font grows the array by one.
            ReDim Preserve cachedAFPfonts(0 To cachedAFPfontCount)

            ' Loads the font straight into the new slot. If its resources cannot be found, the
            ' slot keeps only the names and an empty key, so the same names miss the cache and
            ' load again next time.
            AFP2XML_GetAFPfont_FromFontName(afpFileName, afpFileNumber, afpFileLength, retFontIndexArray(iFont), retCodedFont0x8A(iFont), retCharSetArray(iFont), afpFontsPath, cachedAFPfonts(cachedAFPfontCount))
            '
            mcfToCacheArray(iFont) = cachedAFPfontCount
            cachedAFPfontCount += 1
          Else
            mcfToCacheArray(iFont) = tmpNum
          End If
        End If
        '
      Next
    Else
      ReDim mcfToCacheArray(0 To 0)
    End If
  End Sub
  '******************************************************************************
  Private Sub AFP2XML_GetAFPfont_FromFontName(ByVal afpFileName As String, _
                                              ByVal openAFPfileNumber As Integer, _
                                              ByVal afpFileLength As Long, _
                                              ByVal afpCodedFontName As String, _
                                              ByVal afpCodePageName As String, _
                                              ByVal afpCharSetName As String, _
                                              ByVal afpFontsPath As String, _
                                              ByRef retAFPfont As AFPfont)

    ' Loads one font's metrics into retAFPfont. With a coded font name, the names are resolved as
    ' EBCDIC resources and the coded font supplies the code page and character set names. Without
    ' one (the Map Coded Font 1 form), the code page and character set names are resolved as ASCII
    ' resources. When both are found, the code page gives the character list and special values,
    ' and the character set fields are walked until End Font Character Set to fill resolution,
    ' height, space increment, underline and per-character widths.
    Dim tmpCPCSname As String
    ' Built from the names as passed in, before the coded font can replace them, so it matches the
    ' key DoMCF searches for.
    tmpCPCSname = afpCodedFontName & "|" & afpCodePageName & "|" & afpCharSetName & "|"

    Dim CODname As String = ""
    Dim CODpath As String = ""
    Dim CODnameOrFieldOff As Long
    Dim CODfileNum As Integer
    Dim CPGname As String = ""
    Dim CPGpath As String = ""
    Dim CPGnameOrFieldOff As Long
    Dim SCSname As String = ""
    Dim SCSpath As String = ""
    Dim SCSnameOrFieldOff As Long
    Dim retOK As Boolean

    '-------------------------------------------------------------------------
    If Len(afpCodedFontName) <> 0 Then

      retOK = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCodedFontName, CODpath, CODnameOrFieldOff, 0, afpFontsPath)
      If retOK Then
        CODname = afpCodedFontName
        ' The open input handle is reused only when the coded font lives in the input file;
        ' otherwise -1 is passed.
        If CODpath = afpFileName Then
          CODfileNum = openAFPfileNumber
        Else
          CODfileNum = -1
        End If

        retOK = modAFP.AFPread_GetCodedFontInfo(CODpath, afpCodedFontName, _
                               CPGname, SCSname, _
                               0, 0, _
                               True, _
                               CODnameOrFieldOff, CODfileNum)
        If retOK Then
          ' Names read from the coded font replace the ones passed in, so the code page and
          ' character set are looked up by these.
          afpCodePageName = CPGname
          afpCharSetName = SCSname

          retAFPfont.afpCodePage = afpCodePageName
          retAFPfont.afpCharSet = afpCharSetName
        End If
      End If

      ' retOK is overwritten by each lookup; success is judged later by whether both paths were
      ' filled.
      retOK = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, _
                                 afpCodePageName, _
                                 CPGpath, CPGnameOrFieldOff, 0, afpFontsPath)

      retOK = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, _
                                 afpCharSetName, _
                                 SCSpath, SCSnameOrFieldOff, 0, afpFontsPath)
    Else

      'used in MCF1 format
      retOK = modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, afpCodePageName, _
                                 CPGpath, CPGnameOrFieldOff, 0, afpFontsPath)

      retOK = modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, afpCharSetName, _
                                 SCSpath, SCSnameOrFieldOff, 0, afpFontsPath)
    End If

    ' Names are stored whether or not loading succeeds, so TEXT output can still name the font.
    retAFPfont.afpCodedFont = afpCodedFontName
    retAFPfont.afpCodePage = afpCodePageName
    retAFPfont.afpCharSet = afpCharSetName

    Dim cpgWholeName As String
    ' fntFontName is the coded font name, or the character set name in the Map Coded Font 1 form.
    If Len(afpCodedFontName) <> 0 Then
      cpgWholeName = afpCodedFontName
    Else
      cpgWholeName = afpCharSetName
    End If
    ' Both the code page and the character set must have been located. Otherwise the font keeps
    ' only its names, with no width arrays and an empty key.
    If Len(SCSpath) = 0 Or Len(CPGpath) = 0 Then
    Else

      CPGname = afpCodePageName
      SCSname = afpCharSetName

      Dim newAFPfont0x85_CharValues(0 To 0) As String
      Dim newAFPfont0x85_CharID As String = ""
      Dim newAFPfont0x85_CharRotation As String = ""
      Dim newAFPfont0x85_DefaultCharVal As Integer
      Dim newAFPfont0x85_SpaceCharVal As Integer
      Dim newAFPfont0x85_lastCharVal As Integer

      ' Returns the code page's list of character identifiers, used below to place widths, plus
      ' its default and space character values and the last character value that sizes the arrays.
      Call modAFP.AFPread_GetCodePageInfo(CPGpath, CPGnameOrFieldOff, _
                       newAFPfont0x85_CharValues, _
                       newAFPfont0x85_CharID, newAFPfont0x85_DefaultCharVal, 0, _
                       newAFPfont0x85_SpaceCharVal, _
                       newAFPfont0x85_CharRotation, newAFPfont0x85_lastCharVal, -1)

      ' Called after the names were stored, and it leaves them in place.
      Call AFP2XML_GetEmptyAFPfont(retAFPfont, newAFPfont0x85_lastCharVal)

      retAFPfont.internalID = tmpCPCSname
      retAFPfont.fntFontName = cpgWholeName
      retAFPfont.DefaultCharVal = newAFPfont0x85_DefaultCharVal
      retAFPfont.SpaceCharVal = newAFPfont0x85_SpaceCharVal

      Dim fiOLDF As Integer
      Dim fiOLDOS As Long
      ' Case-sensitive comparison here and at the close below, so both agree on whether this
      ' handle was opened here.
      If StrComp(afpFileName, SCSpath, CompareMethod.Binary) <> 0 Then
        modFileAPI.FileNum_OpenBINARY_ReadOnly(SCSpath, fiOLDF)
        fiOLDOS = modFileAPI.FileNum_GetFileSize(fiOLDF)
      Else
        fiOLDF = openAFPfileNumber
        fiOLDOS = afpFileLength
      End If

      Dim fniBytes() As Byte
      Dim fniFieldType As Integer
      Dim fniFieldLength As Integer

      Dim fncTexCod As Integer, fncMaxHeight As Integer, fncHorRes As Integer, fncVerRes As Integer
      Dim fncMaxWidth As Integer, fncRange As Integer
      Dim fncTech As Byte
      Dim fndNominalSize As Double
      Dim fnoSpaceCharInc As Integer, fnoFNIindex As Integer, fnoValue3 As Integer, fnoValue4 As Integer
      Dim fnpULpos As Integer
      Dim fnpULwidth As Double
      Dim fnpPatternCount As Integer
      Dim fniCharMapLength As Integer
      Dim fniCharWidth As Integer
      Dim FNCccpIndex0x84 As Integer
      Dim outCharLenEbcdic0x8D As Integer
      Dim FNIcharMapNum As Integer
      Dim currCharIndex As Integer
      Dim gcgidFieldOff As Long

      Dim fniPageOff As Long = SCSnameOrFieldOff
      Dim FNIgcgidArray0x89(0 To 0) As String
      Dim cpIndex As Integer = 0
      Dim fniIndexCount As Integer = 0
      Dim retCharIndexFromCODE(65536) As Integer
      Dim fndTypefaceName As String = ""
      ' Offsets of each Font Patterns field; the array grows by doubling as needed.
      Dim outputFOFS() As Long = {0}
      ReDim outputFOFS(0 To 200)

      Dim fniDone As Boolean = False
      Dim setDOfound As Boolean = False

      ' The outer loop advances by the field length after each inner pass. It stops at end of
      ' file, or jumps out at End Font Character Set.
      Do While fniPageOff < fiOLDOS
        ' Most cases leave through Exit Do to the shared advance below. The Font Index case does
        ' not, so the inner loop then re-reads the field at fniPageOff, which that case may have
        ' moved itself.
        Do
          Call modAFP.AFPfile_ReadField(afpFileName, fniPageOff, fniFieldType, fniFieldLength, fiOLDF)
          Select Case fniFieldType

            Case 13871497 'D3A989 - End Font Character Set
              GoTo normExit

              '---------------------------------------------------------
            Case 13870985 'D3A789 - Font Control
              ReDim fniBytes(0 To fniFieldLength - 1)
              modFileAPI.FileNum_Binary_GetBytes(fiOLDF, fniPageOff, -1, fniBytes)
              Call modAFP.AFP_GetFNCinfo_Bytes(fniBytes, fniFieldLength, fncTexCod, fncMaxHeight, fncHorRes, fncVerRes, fncMaxWidth, 0, 0, 0, fncRange, 0, 0, fncTech)

              retAFPfont.dpiX = fncHorRes
              retAFPfont.dpiY = fncVerRes

              retAFPfont.maxHeight = fncMaxHeight

              retAFPfont.fntTechnology = fncTech
              Exit Do

              '---------------------------------------------------------
            Case 13870729 'D3A689 - Font Descriptor
              ReDim fniBytes(0 To fniFieldLength - 1)
              modFileAPI.FileNum_Binary_GetBytes(fiOLDF, fniPageOff, -1, fniBytes)

              Call modAFP.AFP_GetFNDinfo_Bytes(fniBytes, fndTypefaceName, 0, 0, fndNominalSize, False, False, False, False, 0, 0)
              ' The typeface name is converted after dropping bytes of value 255 and trimming.
              fndTypefaceName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(fndTypefaceName, Chr(255), "")))
              retAFPfont.NominalVSize = CSng(fndNominalSize)
              Exit Do

              '---------------------------------------------------------
            Case 13889161 'D3EE89 - Font Patterns
              ' Doubles capacity when full. With 201 entries at indices 0..200, a 202nd pattern
              ' field grows the array to 0..402 before being stored at 201.
              If fnpPatternCount > UBound(outputFOFS) Then
                ReDim Preserve outputFOFS(0 To fnpPatternCount * 2)
              End If
              ' Records the position 9 bytes past the field's offset.
              outputFOFS(fnpPatternCount) = fniPageOff + 9
              fnpPatternCount += 1
              Exit Do

              '---------------------------------------------------------
            Case 13872777 'D3AE89 - Font Orientation
              ReDim fniBytes(0 To fniFieldLength - 1)
              modFileAPI.FileNum_Binary_GetBytes(fiOLDF, fniPageOff, -1, fniBytes)
              ' Also returns which Font Index field to use. When no Font Orientation comes first,
              ' that index is 0, and the first Font Index is used.
              Call modAFP.AFP_GetFNOinfo_Bytes(fniBytes, 0, fnoSpaceCharInc, fnoFNIindex, fnoValue3, fnoValue4, 0, 0, 0, 0)
              retAFPfont.SpaceCharInc = fnoSpaceCharInc
              Exit Do

              '---------------------------------------------------------
            Case 13872265 'D3AC89 - Font Position
              ReDim fniBytes(0 To fniFieldLength - 1)
              modFileAPI.FileNum_Binary_GetBytes(fiOLDF, fniPageOff, -1, fniBytes)
              Call modAFP.AFP_GetFNPinfo_Bytes(fniBytes, 0, 0, fnpULpos, fnpULwidth)
              retAFPfont.ULpos = fnpULpos
              retAFPfont.ULwidth = fnpULwidth
              Exit Do

              '---------------------------------------------------------
            Case 13864073 'D38C89 - Font Index
              ' Skips Font Index fields, counting from 0, until the one numbered by the Font
              ' Orientation is reached. Example: fnoFNIindex 1 skips the first and parses the
              ' second.
              If fniIndexCount <> fnoFNIindex Then
                fniIndexCount += 1
                Exit Do
              End If

              ' Once the index has been parsed, any later Font Index field is stepped over here,
              ' and the inner loop re-reads the next field directly.
              If fniDone Then
                fniPageOff += fniFieldLength
              Else
                ReDim fniBytes(0 To fniFieldLength - 1)
                modFileAPI.FileNum_Binary_GetBytes(fiOLDF, fniPageOff, -1, fniBytes)
                Call modAFP.AFP_GetFNIinfo_GCGIDarray_Bytes(fniBytes, fniFieldLength, FNIgcgidArray0x89, fniCharMapLength)

                ' Each character in the index is matched by its identifier against the code page's
                ' list. The matched position becomes the slot for its width, and identifiers the
                ' code page lacks are skipped.
                For FNIcharMapNum = 0 To fniCharMapLength - 1
                  currCharIndex = ArrayS_FindItem(newAFPfont0x85_CharValues, newAFPfont0x85_lastCharVal + 1, FNIgcgidArray0x89(FNIcharMapNum))
                  If currCharIndex <> -1 Then
                    Call modAFP.AFP_GetFNIinfo_CharProps_Bytes(fniBytes, FNIcharMapNum, fniCharWidth, 0, 0, FNCccpIndex0x84, 0, 0, 0, outCharLenEbcdic0x8D)
                    retAFPfont.CharWidths(currCharIndex) = fniCharWidth
                    retAFPfont.CharIsValid(currCharIndex) = True
                    ' Records the slot under the index value the character properties return, when
                    ' that value fits the 0..65536 table.
                    If FNCccpIndex0x84 >= 0 AndAlso FNCccpIndex0x84 <= UBound(retCharIndexFromCODE) Then
                      retCharIndexFromCODE(FNCccpIndex0x84) = currCharIndex
                    End If
                    cpIndex += 1
                  End If
                Next FNIcharMapNum

                ' When a Font Patterns Map was seen, scanning resumes from it, so fields after
                ' that point are walked again. Otherwise the re-read lands on this same Font
                ' Index, which is now stepped over.
                fniDone = True
                If setDOfound Then
                  fniPageOff = gcgidFieldOff
                End If
              End If

              '---------------------------------------------------------
            Case 13869705 'D3A289 - Font Patterns Map
              ' Remembers this field's offset so scanning can return to it after the Font Index is
              ' parsed.
              setDOfound = True
              gcgidFieldOff = fniPageOff
              Exit Do

            Case Else
              Exit Do
          End Select
        Loop
        '-----------------------------------------------------------------------
        fniPageOff += fniFieldLength
      Loop
      '-----------------------------------------------------------------------
normExit:
      ' Close only a handle opened above; the array of pattern offsets is then released.
      If StrComp(afpFileName, SCSpath, CompareMethod.Binary) <> 0 Then modFileAPI.FileNum_Close(fiOLDF)
      ReDim outputFOFS(0 To 0)

    End If

  End Sub

  ''' <summary>
  ''' Linear, case-sensitive search of the first arrayItemCount entries. It returns the index of the
  ''' first exact match, or -1, and the array must hold at least that many entries.
  ''' </summary>
  Private Function ArrayS_FindItem(ByRef ArrayToSearch() As String, ByVal arrayItemCount As Integer, ByVal StringToFind As String) As Integer

    Dim tmpIndex As Integer = -1
    For iPos As Integer = 0 To arrayItemCount - 1
      If StrComp(ArrayToSearch(iPos), StringToFind, CompareMethod.Binary) = 0 Then
        tmpIndex = iPos
        Exit For
      End If
    Next

    Return tmpIndex

  End Function


  ''' <summary>
  ''' Parses the Page Descriptor into page width, height and resolutions for later coordinate
  ''' conversion. It then writes the PAGE start tag carrying these values together with the page and
  ''' medium map names.
  ''' </summary>
  Private Sub AFP2XML_DoPGD(ByVal afpFileNumber As Integer, _
                            ByVal afpFieldOffset As Long, _
                            ByVal afpFieldLength As Integer, _
                            ByVal xmlFileNumber As Integer, _
                            ByRef xmlFileOffset As Long, _
                            ByRef pgdWidth As Integer, _
                            ByRef pgdHeight As Integer, _
                            ByRef pgdDPIx As Integer, _
                            ByRef pgdDPIy As Integer, _
                            Optional ByVal bpgName As String = "", _
                            Optional ByVal bpgMMname As String = "")

    Dim tempBytes(0 To afpFieldLength - 1) As Byte
    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFieldOffset, -1, tempBytes)

    modAFP.AFP_GetPGDinfo_Bytes(tempBytes, pgdWidth, pgdHeight, pgdDPIx, pgdDPIy)

    ' Names arrive unconverted from DoBPG. They are turned from EBCDIC into 8-bit text and then
    ' into UTF-8 bytes to match the file's declared encoding.
    bpgName = modAFP.AFP_ebcdic2ascii_String(bpgName)
    bpgName = String_ConvertASCII256toUTF8(bpgName)

    bpgMMname = modAFP.AFP_ebcdic2ascii_String(bpgMMname)
    bpgMMname = String_ConvertASCII256toUTF8(bpgMMname)

    Dim tmpString As String
    tmpString = "<PAGE Name='" & bpgName & "' " & _
                "MediumMap='" & bpgMMname & "' " & _
                "Width='" & pgdWidth & "' " & _
                "Height='" & pgdHeight & "' " & _
                "DPIX='" & pgdDPIx & "' " & _
                "DPIY='" & pgdDPIy & "'>" & vbCrLf

    modFileAPI.FileNum_Binary_PutString(xmlFileNumber, xmlFileOffset, tmpString)
    ' Advances the shared position by the tag's character count.
    xmlFileOffset += Len(tmpString)

  End Sub

  '******************************************************************************
  '          Draw I-axis Rule <SUB FUNCTION>
  '******************************************************************************
  Private Sub AFP2XML_DoPTX_DIR(ByVal dirRuleLength As Integer, _
                                ByVal dirRuleWidth As Integer, _
                                ByVal ptxILpos As Integer, _
                                ByVal ptxBLpos As Integer, _
                                ByVal ptxILrotation As Integer, _
                                ByVal ptxBLrotation As Integer, _
                                ByVal ptxColorR As Integer, _
                                ByVal ptxColorG As Integer, _
                                ByVal ptxColorB As Integer, _
                                ByVal pgdWidth As Integer, _
                                ByVal pgdHeight As Integer, _
                                ByVal originXoffset As Integer, _
                                ByVal originYoffset As Integer, _
                                ByVal xmlFileNumber As Integer, _
                                ByRef xmlFileOffset As Long)

    Dim startB As Integer, endB As Integer
    Dim startI As Integer = ptxILpos + Math.Sign(dirRuleLength)
    startB = ptxBLpos + Math.Sign(dirRuleWidth)
    Dim endI As Integer = startI + dirRuleLength - 1
    endB = startB + dirRuleWidth - 1

    Dim x1 As Integer, x2 As Integer, y1 As Integer
    modAFP.AFPcoordinate_GetXYfromIB(startI, startB, ptxILrotation, ptxBLrotation, pgdWidth, pgdHeight, x1, y1)
    Dim y2 As Integer
    modAFP.AFPcoordinate_GetXYfromIB(endI, endB, ptxILrotation, ptxBLrotation, pgdWidth, pgdHeight, x2, y2)

    x1 += originXoffset
    y1 += originYoffset
    x2 += originXoffset
    y2 += originYoffset

    Dim tmpString As String
    ' RGB packs the colour as R + 256*G + 65536*B into one integer attribute.
    tmpString = "<RECT X1='" & x1 & "' " & _
                "Y1='" & y1 & "' " & _
                "X2='" & x2 & "' " & _
                "Y2='" & y2 & "' " & _
                "RGB='" & RGB(ptxColorR, ptxColorG, ptxColorB) & "'/>" & vbCrLf

    modFileAPI.FileNum_Binary_PutString(xmlFileNumber, xmlFileOffset, tmpString)
    xmlFileOffset += Len(tmpString)

  End Sub

  '******************************************************************************
  '          Draw B-axis Rule <SUB FUNCTION>
  '******************************************************************************
  Private Sub AFP2XML_DoPTX_DBR(ByVal dbrRuleLength As Integer, _
                                ByVal dbrRuleWidth As Integer, _
                                ByVal ptxILpos As Integer, _
                                ByVal ptxBLpos As Integer, _
                                ByVal ptxILrotation As Integer, _
                                ByVal ptxBLrotation As Integer, _
                                ByVal ptxColorR As Integer, _
                                ByVal ptxColorG As Integer, _
                                ByVal ptxColorB As Integer, _
                                ByVal pgdWidth As Integer, _
                                ByVal pgdHeight As Integer, _
                                ByVal originXoffset As Integer, _
                                ByVal originYoffset As Integer, _
                                ByVal xmlFileNumber As Integer, _
                                ByRef xmlFileOffset As Long)

    Dim startB As Integer, endB As Integer
    Dim startI As Integer = ptxILpos + Math.Sign(dbrRuleWidth)
    startB = ptxBLpos + Math.Sign(dbrRuleLength)
    Dim endI As Integer = startI + dbrRuleWidth - 1
    endB = startB + dbrRuleLength - 1

    Dim x1 As Integer, x2 As Integer, y1 As Integer
    modAFP.AFPcoordinate_GetXYfromIB(startI, startB, ptxILrotation, ptxBLrotation, pgdWidth, pgdHeight, x1, y1)
    Dim y2 As Integer
    modAFP.AFPcoordinate_GetXYfromIB(endI, endB, ptxILrotation, ptxBLrotation, pgdWidth, pgdHeight, x2, y2)

    x1 += originXoffset
    y1 += originYoffset
    x2 += originXoffset
    y2 += originYoffset

    Dim tmpString As String
    tmpString = "<RECT X1='" & x1 & "' " & _
                "Y1='" & y1 & "' " & _
                "X2='" & x2 & "' " & _
                "Y2='" & y2 & "' " & _
                "RGB='" & RGB(ptxColorR, ptxColorG, ptxColorB) & "'/>" & vbCrLf

    modFileAPI.FileNum_Binary_PutString(xmlFileNumber, xmlFileOffset, tmpString)
    xmlFileOffset += Len(tmpString)

  End Sub

  '******************************************************************************
  '          Transparent Data <SUB FUNCTION>
  '******************************************************************************
  Private Sub AFP2XML_DoPTX_TRN(ByVal ptxILpos As Integer, _
                                ByVal ptxBLpos As Integer, _
                                ByVal ptxILrotation As Integer, _
                                ByVal ptxBLrotation As Integer, _
                                ByRef ptxTRNdata() As Byte, _
                                ByVal ptxTRNdataLength As Integer, _
                                ByVal ptxColorR As Integer, _
                                ByVal ptxColorG As Integer, _
                                ByVal ptxColorB As Integer, _
                                ByVal pgdWidth As Integer, _
                                ByVal pgdHeight As Integer, _
                                ByVal originXoffset As Integer, _
                                ByVal originYoffset As Integer, _
                                ByVal ptxCodedFont As String, _
                                ByVal ptxCodePage As String, _
                                ByVal ptxCharSet As String, _
                                ByVal ptxULine As Boolean, _
                                ByVal ptxStrike As Boolean, _
                                ByVal ptxTextWidth As Integer, _
                                ByVal ptxTextHeight As Integer, _
                                ByVal xmlFileNumber As Integer, _
                                ByRef xmlFileOffset As Long)

    ' Writes one TEXT element at the given position. The in-line/baseline point is mapped to page
    ' X/Y and shifted by the origin, and font names are converted from EBCDIC to UTF-8. The data
    ' bytes become the escaped, UTF-8 encoded STRING content. Rotation reports the in-line
    ' rotation only.
    Dim needsEscape As Boolean
    Dim iPos As Integer
    Dim xmlHead As String, xmlText As String, xmlTail As String
    Dim xmlTailLen As Integer
    Dim charSetName As String, codedFontName As String, codePageName As String
    Dim textRotation As Integer, textX As Integer, textY As Integer

    modAFP.AFPcoordinate_GetXYfromIB(ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, pgdWidth, pgdHeight, textX, textY)
    textX += originXoffset
    textY += originYoffset

    codedFontName = String_ConvertASCII256toUTF8(modAFP.AFP_ebcdic2ascii_String(ptxCodedFont))
    codePageName = String_ConvertASCII256toUTF8(modAFP.AFP_ebcdic2ascii_String(ptxCodePage))
    charSetName = String_ConvertASCII256toUTF8(modAFP.AFP_ebcdic2ascii_String(ptxCharSet))

    textRotation = ptxILrotation

    xmlHead = "<TEXT X='" & textX & "' " & _
              "Y='" & textY & "' " & _
              "CodedFont='" & codedFontName & "' " & _
              "CodePage='" & codePageName & "' " & _
              "CharSet='" & charSetName & "' " & _
              "Width='" & ptxTextWidth & "' " & _
              "Height='" & ptxTextHeight & "' " & _
              "Rotation='" & textRotation & "' " & _
              "RGB='" & RGB(ptxColorR, ptxColorG, ptxColorB) & "'>" & vbCrLf & "<STRING>"

    ' One character per data byte, filled in place.
    xmlText = Space(ptxTRNdataLength)
    xmlTail = "</STRING>" & vbCrLf & "</TEXT>" & vbCrLf
    ' Length of xmlTail: 9 + 2 + 7 + 2 characters for the two tags and their line breaks.
    xmlTailLen = 20

    needsEscape = False
    For iPos = 0 To ptxTRNdataLength - 1
      ' Only checks whether any &, < or > occurs, so the Replace calls run only when needed.
      If Not needsEscape AndAlso (ptxTRNdata(iPos) = 38 Or ptxTRNdata(iPos) = 60 Or ptxTRNdata(iPos) = 62) Then
        needsEscape = True
      End If
      Mid(xmlText, iPos + 1, 1) = Chr(ptxTRNdata(iPos))
    Next

    If needsEscape Then
      ' & is replaced first so the ampersands added by the later entities are not escaped again.
      xmlText = Replace(xmlText, "&", "&amp;")
      xmlText = Replace(xmlText, "<", "&lt;")
      xmlText = Replace(xmlText, ">", "&gt;")
    End If

    ' Done after escaping; the entities are plain ASCII and pass through unchanged.
    xmlText = String_ConvertASCII256toUTF8(xmlText)

    modFileAPI.FileNum_Binary_PutString(xmlFileNumber, xmlFileOffset, xmlHead & xmlText & xmlTail)
    ' Advances by the characters written, with xmlTail counted as the fixed 20.
    xmlFileOffset += Len(xmlHead) + Len(xmlText) + xmlTailLen

  End Sub

  '******************************************************************************
  Private Sub AFP2XML_DoBPT(ByVal afpFileNumber As Integer, _
                            ByVal afpFieldOffset As Long, _
                            ByVal afpFileLength As Long, _
                            ByVal pgdWidth As Integer, _
                            ByVal pgdHeight As Integer, _
                            ByVal pgdDPIx As Integer, _
                            ByVal pgdDPIy As Integer, _
                            ByVal originXoffset As Integer, _
                            ByVal originYoffset As Integer, _
                            ByRef cachedAFPfonts() As AFPfont, _
                            ByVal cachedAFPfontCount As Integer, _
                            ByRef mcfToCacheIndex() As Integer, _
                            ByVal mcfHighestFontNum As Integer, _
                            ByVal xmlFileNumber As Integer, _
                            ByRef xmlFileOffset As Long, _
                            ByRef bptBytesRead As Long)

    ' Walks the fields of one presentation text block from its Begin field until End Presentation
    ' Text, passing each PTX field to DoPTX. The text state starts fresh for each block: origin
    ' position, in-line rotation 0, baseline rotation 90, font ID 255 and black. The baseline
    ' increment starts at one sixth of the vertical resolution, for example 240 at 1440.
    Dim fieldLen As Integer
    Dim currField As Integer

    Dim ptxILpos As Integer = 0
    Dim ptxBLpos As Integer = 0
    Dim ptxILrotation As Integer = 0
    Dim ptxBLrotation As Integer = &H5A '90
    Dim ptxILmargin As Integer = 0
    Dim ptxBLinc As Integer = pgdDPIy \ 6
    Dim ptxFontid As Integer = 255
    Dim ptxIntercharAdjust As Integer = 0
    Dim ptxColorR As Integer = 0
    Dim ptxColorG As Integer = 0
    Dim ptxColorB As Integer = 0

    Dim foff As Long = afpFieldOffset

    bptBytesRead = 0

    Do While foff <= afpFileLength

      ' Reads by the open handle; the file name is left empty.
      modAFP.AFPfile_ReadField("", foff, currField, fieldLen, afpFileNumber)

      Select Case currField

        Case 13889179 'D3EE9B = Presentation Text Data
          ' fieldLen is passed as the advance count, so DoPTX replaces it with the byte count its
          ' segmented read consumed.
          Call AFP2XML_DoPTX(afpFileNumber, foff, fieldLen, pgdWidth, pgdHeight, pgdDPIx, pgdDPIy, originXoffset, originYoffset, cachedAFPfonts, cachedAFPfontCount, mcfToCacheIndex, mcfHighestFontNum, ptxILpos, ptxBLpos, ptxILrotation, ptxBLrotation, ptxFontid, ptxILmargin, ptxBLinc, ptxIntercharAdjust, ptxColorR, ptxColorG, ptxColorB, xmlFileNumber, xmlFileOffset, fieldLen)

        Case 13871515 'D3A99B = EPT - end presentation text
          ' Leaves without adding the EPT length, so the offset stops at the start of EPT.
          Exit Do
      End Select
      '-----------------------------------------------------------------------
      foff += fieldLen
    Loop
    ' Distance from the BPT field to EPT. The scan loop sets foff to BPT + this - BPT length and
    ' then adds the BPT length back, landing on EPT, which it reads and skips. Example: BPT at
    ' 1000 with length 20 and EPT at 1600 give 1000 + 600 - 20 + 20 = 1600.
    bptBytesRead = foff - afpFieldOffset
  End Sub
  '******************************************************************************
  ' Medium Map Referencing
  Private Sub AFP2XML_GetMMinfo(ByVal afpFileName As String, _
                                ByVal afpFileNumber As Integer, _
                                ByVal mmName As String, _
                                ByVal bpgMMpageNum As Integer, _
                                ByRef mmWidth As Integer, _
                                ByRef mmHeight As Integer, _
                                ByRef mmDPIx As Integer, _
                                ByRef mmDPIy As Integer, _
                                ByRef mmXoffset As Integer, _
                                ByRef mmYoffset As Integer, _
                                ByRef mmRotation As Integer, _
                                ByRef mmCopyCount As Integer, _
                                ByRef mmJog As Boolean, _
                                ByRef mmTrayNum As Integer, _
                                ByRef mmOverlays() As String, _
                                ByRef mmOverlayCount As Integer, _
                                ByRef mmNupPartition As Integer, _
                                ByRef mmBackSide As Boolean, _
                                ByVal afpResourcePaths As String)

    ' Finds the named medium map, reusing the input file's handle when the map is stored there,
    ' and reads its settings for the given page number. Size, offsets, rotation and the rest come
    ' back by reference, and the callers use the X and Y offsets as the origin added to every
    ' coordinate. When the map is not found, the outputs are left as they were, so the previous
    ' page's values stay in effect.
    Dim mmFileHandle As Integer
    Dim retResourceOffset As Long
    Dim mmFileLen As Long

    'first, get offset where MMname is specified on afp file
    Dim psResourceFileName As String = ""
    Dim retOK As Boolean
    retOK = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, mmName, psResourceFileName, retResourceOffset, 0, afpResourcePaths)
    If retOK = True Then
      'file is found
      If StrComp(afpFileName, psResourceFileName, CompareMethod.Text) = 0 Then
        mmFileHandle = afpFileNumber
      Else
        ' An open failure jumps to the handler below, which zeroes the outputs.
        On Error GoTo readmmInfoFail
        modFileAPI.FileNum_OpenBINARY_ReadOnly(psResourceFileName, mmFileHandle)
        On Error GoTo 0
      End If
      mmFileLen = modFileAPI.FileNum_GetFileSize(mmFileHandle)

      retOK = modAFP.AFPread_GetMediumMapInfo(psResourceFileName, retResourceOffset, bpgMMpageNum, mmWidth, mmHeight _
                        , mmDPIx, mmDPIy, mmXoffset, mmYoffset, mmRotation, mmCopyCount, _
                        mmJog, mmNupPartition, mmBackSide, mmTrayNum, mmOverlays, mmOverlayCount, _
                        0, mmFileHandle)

      If StrComp(afpFileName, psResourceFileName, CompareMethod.Text) <> 0 Then modFileAPI.FileNum_Close(mmFileHandle)

    End If

    Exit Sub

readmmInfoFail:
    ' Clears the outputs, so a failed open yields zero sizes and offsets and a one-slot overlay
    ' list.
    If StrComp(afpFileName, psResourceFileName, CompareMethod.Text) <> 0 Then modFileAPI.FileNum_Close(mmFileHandle)
    mmWidth = 0
    mmHeight = 0
    mmDPIx = 0
    mmDPIy = 0
    mmXoffset = 0
    mmYoffset = 0
    mmRotation = 0
    mmCopyCount = 0
    mmJog = False
    mmTrayNum = 0
    mmOverlayCount = 0
    ReDim mmOverlays(0 To 0)

  End Sub


  Public Function Convert_AFPtoXML(ByVal afpFileName As String, _
                                   ByVal afpPageOffset As Long, _
                                   ByVal afpNumPagesToConvert As Integer, _
                                   ByVal afpResourcePath As String, _
                                   ByVal xmlFileName As String) As Boolean

    ' Converts afpNumPagesToConvert pages, starting at afpPageOffset, into a new XML file and
    ' returns True when it finishes. Fields are read in file order and handled by type. End Page
    ' closes the PAGE element, resets per-page medium map and font state, and counts the page.
    Dim fieldLen As Integer
    Dim currField As Integer
    Dim afpFilenumber As Integer
    Dim cachedAFPfontCount As Integer
    Dim mcfHighestFontNum As Integer
    Dim mmCopyCount As Integer, mmDPIx As Integer, mmDPIy As Integer, mmHeight As Integer
    Dim mmJog As Boolean
    Dim mmOverlayCount As Integer, mmRotation As Integer, mmTrayNum As Integer, mmWidth As Integer
    Dim originXoffset As Integer, originYoffset As Integer
    Dim pgdDPIx As Integer, pgdDPIy As Integer, pgdHeight As Integer, pgdWidth As Integer
    Dim outputFileNum As Integer

    On Error GoTo convertFail

    modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFileName, afpFilenumber)
    Dim foff As Long
    Dim afpFileLen As Long = modFileAPI.FileNum_GetFileSize(afpFilenumber)

    ' The output is first opened for output and closed, then reopened in binary mode for
    ' positioned writes.
    modFileAPI.FileNum_OpenOUTPUT(xmlFileName, outputFileNum)
    modFileAPI.FileNum_Close(outputFileNum)
    modFileAPI.FileNum_OpenBINARY(xmlFileName, outputFileNum)
    ' Error trapping covers only the opens, so False is returned only when opening a file fails;
    ' later errors are not caught here.
    On Error GoTo 0

    ' Positions are 1-based, so the declaration goes at byte 1.
    modFileAPI.FileNum_Binary_PutString(outputFileNum, 1, "<?xml version='1.0' encoding='UTF-8'?>" & vbCrLf)
    ' The input file name is escaped for the single-quoted attribute: &, ' and <.
    modFileAPI.FileNum_Binary_PutString(outputFileNum, -1, "<AFP InputFile='" & Replace(Replace(Replace(afpFileName, "&", "&amp;"), "'", "&apos;"), "<", "&lt;") & "'>" & vbCrLf)

    Dim bpgMMname As String = ""
    Dim bpgMMpageNum As Integer
    Dim bpgName As String = ""
    Dim bpgPGPrgIndex As Integer
    Dim bptBytesRead As Long
    ' Font cache for the whole call; fonts loaded on one page are reused on later pages.
    Dim cachedAFPfonts() As AFPfont
    Dim tmpPageNumsToConvert As Integer
    Dim immMMname As String = ""

    bpgMMpageNum = 0
    bpgPGPrgIndex = 0

    Dim retResourceName() As String, retPreferredName() As String, retOffset() As String
    Dim mcfToCacheIndex() As Integer
    Dim mmBackSide As Boolean
    Dim mmNupPartition As Integer = 0
    mmBackSide = False
    Dim mmOverlays(0 To 0) As String
    '
    ReDim retPreferredName(0 To 0)
    ReDim retOffset(0 To 0)
    ReDim retResourceName(0 To 0)
    ReDim mcfToCacheIndex(0 To 0)
    '**************************

    bptBytesRead = 0
    tmpPageNumsToConvert = 0

    ReDim cachedAFPfonts(0 To 0)

    foff = afpPageOffset
    Dim retOK As Boolean
    ' Next write position, just past the header: file size + 1 in 1-based positions. Every writer
    ' advances it.
    Dim xmlFileEnd As Long = modFileAPI.FileNum_GetFileSize(outputFileNum) + 1

    ' Stops at end of file or after the requested number of End Page fields.
    Do While foff <= afpFileLen

      retOK = modAFP.AFPfile_ReadField(afpFileName, foff, currField, fieldLen, afpFilenumber)

      Select Case currField
        Case 13872076 'D3ABCC = Invoke Medium Map
          AFP2XML_DoIMM(afpFilenumber, foff, fieldLen, immMMname)

        Case 13871279 'D3A8AF = Begin Page
          ' Clears the font ID map so IDs mapped on the previous page do not resolve on this one.
          ReDim mcfToCacheIndex(0 To 0)
          AFP2XML_DoBPG(afpFilenumber, foff, fieldLen, bpgName, bpgMMname, bpgMMpageNum, bpgPGPrgIndex)

          ' A Begin Page without its own medium map name uses the most recent Invoke Medium Map.
          If bpgMMname = "" Then bpgMMname = immMMname

          If bpgMMname <> "" Then
            'derive more information about the page from the medium map
            Call AFP2XML_GetMMinfo(afpFileName, afpFilenumber, bpgMMname, bpgMMpageNum, mmWidth, mmHeight, mmDPIx, mmDPIy, originXoffset, originYoffset, mmRotation, mmCopyCount, mmJog, mmTrayNum, mmOverlays, mmOverlayCount, mmNupPartition, mmBackSide, afpResourcePath)
          End If

        Case 13870767 'D3A6AF = Page Descriptor
          ' The PAGE start tag is written here, not at Begin Page, because it needs the
          ' descriptor's size and resolution.
          AFP2XML_DoPGD(afpFilenumber, foff, fieldLen, outputFileNum, xmlFileEnd, pgdWidth, pgdHeight, pgdDPIx, pgdDPIy, bpgName, bpgMMname)

        Case 13872010, 13873546 'D3AB8A = Map Coded Font, D3B18A = Map Coded Font 1
          Call AFP2XML_DoMCF(afpFileName, afpFilenumber, afpFileLen, foff, fieldLen, currField, mcfHighestFontNum, afpResourcePath, cachedAFPfonts, cachedAFPfontCount, mcfToCacheIndex)

        Case 13872991 'D3AF5F = Include Page Segment
          ' Segment text is placed with this page's size and origin and resolved against its font
          ' map.
          AFP2XML_DoIPS(afpFileName, afpFilenumber, foff, fieldLen, afpResourcePath, pgdWidth, pgdHeight, pgdDPIx, pgdDPIy, originXoffset, originYoffset, cachedAFPfonts, cachedAFPfontCount, mcfToCacheIndex, mcfHighestFontNum, outputFileNum, xmlFileEnd)

        Case 13871259 'D3A89B = BPT - begin presentation text
          AFP2XML_DoBPT(afpFilenumber, foff, afpFileLen, pgdWidth, pgdHeight, pgdDPIx, pgdDPIy, originXoffset, originYoffset, cachedAFPfonts, cachedAFPfontCount, mcfToCacheIndex, mcfHighestFontNum, outputFileNum, xmlFileEnd, bptBytesRead)

          ' Together with the advance at the loop bottom, this moves foff to the End Presentation
          ' Text that DoBPT stopped at.
          foff = foff + bptBytesRead - fieldLen

        Case 13871535 'D3A9AF = End Page
          AFP2XML_DoEPG(outputFileNum, xmlFileEnd)

          ' Counted after the page is closed. Because the test is >=, a count of 0 or less still
          ' converts one page.
          tmpPageNumsToConvert += 1
          '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
          'New page
          bpgMMname = ""
          immMMname = ""
          ' -1 makes every font ID out of range until the next page maps fonts.
          mcfHighestFontNum = -1
          '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

          If tmpPageNumsToConvert >= afpNumPagesToConvert Then Exit Do

      End Select

      foff += fieldLen
    Loop

    ' The root element is closed at the tracked end position.
    modFileAPI.FileNum_Binary_PutString(outputFileNum, xmlFileEnd, "</AFP>" & vbCrLf)

    modFileAPI.FileNum_Close(outputFileNum)
    modFileAPI.FileNum_Close(afpFilenumber)
    Return True

' Reached only from errors while opening the files.
convertFail:
    modFileAPI.FileNum_Close(afpFilenumber)
    modFileAPI.FileNum_Close(outputFileNum)
    Return False

  End Function
  Public Function Convert_AFPtoXML_PageArray(ByVal afpFileName As String, _
                                             ByRef afpPageOffsetArray() As Long, _
                                             ByRef afpPageCountArray() As Integer, _
                                             ByVal afpOffsetCount As Integer, _
                                             ByVal afpResourcePath As String, _
                                             ByVal xmlFileName As String) As Boolean

    ' Same conversion as Convert_AFPtoXML, but over several ranges written into one XML file, each
    ' starting at its offset and converting its page count. The font cache, medium map values and
    ' page geometry carry from one range to the next; only the page counter restarts.
    Dim fieldLen As Integer
    Dim currField As Integer
    Dim afpFilenumber As Integer
    Dim cachedAFPfontCount As Integer
    Dim mcfHighestFontNum As Integer
    Dim mmCopyCount As Integer, mmDPIx As Integer, mmDPIy As Integer, mmHeight As Integer
    Dim mmJog As Boolean
    Dim mmOverlayCount As Integer, mmRotation As Integer, mmTrayNum As Integer, mmWidth As Integer
    Dim originXoffset As Integer, originYoffset As Integer
    Dim pgdDPIx As Integer, pgdDPIy As Integer, pgdHeight As Integer, pgdWidth As Integer
    Dim outputFileNum As Integer

    On Error GoTo convertFail

    modFileAPI.FileNum_OpenBINARY_ReadOnly(afpFileName, afpFilenumber)
    Dim foff As Long
    Dim afpFileLen As Long = modFileAPI.FileNum_GetFileSize(afpFilenumber)

    modFileAPI.FileNum_OpenOUTPUT(xmlFileName, outputFileNum)
    modFileAPI.FileNum_Close(outputFileNum)
    modFileAPI.FileNum_OpenBINARY(xmlFileName, outputFileNum)
    On Error GoTo 0

    modFileAPI.FileNum_Binary_PutString(outputFileNum, 1, "<?xml version='1.0' encoding='UTF-8'?>" & vbCrLf)
    modFileAPI.FileNum_Binary_PutString(outputFileNum, -1, "<AFP InputFile='" & Replace(Replace(Replace(afpFileName, "&", "&amp;"), "'", "&apos;"), "<", "&lt;") & "'>" & vbCrLf)

    Dim pageCount As Integer
    Dim bpgMMname As String = ""
    Dim bpgMMpageNum As Integer
    Dim bpgName As String = ""
    Dim bpgPGPrgIndex As Integer
    Dim bptBytesRead As Long
    Dim cachedAFPfonts() As AFPfont
    Dim tmpPageNumsToConvert As Integer, pageNum1 As Integer
    Dim immMMname As String = ""

    bpgMMpageNum = 0
    bpgPGPrgIndex = 0

    Dim retResourceName() As String, retPreferredName() As String, retOffset() As String
    Dim mcfToCacheIndex() As Integer
    Dim mmBackSide As Boolean
    Dim mmNupPartition As Integer = 0
    mmBackSide = False
    Dim mmOverlays(0 To 0) As String
    '
    ReDim retPreferredName(0 To 0)
    ReDim retOffset(0 To 0)
    ReDim retResourceName(0 To 0)
    ReDim mcfToCacheIndex(0 To 0)
    '**************************

    bptBytesRead = 0
    tmpPageNumsToConvert = 0

    ReDim cachedAFPfonts(0 To 0)

    Dim retOK As Boolean
    Dim xmlFileEnd As Long = modFileAPI.FileNum_GetFileSize(outputFileNum) + 1

    For pageNum1 = 0 To afpOffsetCount - 1
      foff = afpPageOffsetArray(pageNum1)
      pageCount = afpPageCountArray(pageNum1)
      ' Offsets are 1-based, so anything below 1 starts at the first byte.
      If foff < 1 Then foff = 1
      ' A count below 1 becomes -1, which the >= test meets after the first page, so such a range
      ' converts one page. Example: count 0 becomes -1, giving one page.
      If pageCount < 1 Then pageCount = -1
      tmpPageNumsToConvert = 0

      Do While foff <= afpFileLen
        retOK = modAFP.AFPfile_ReadField(afpFileName, foff, currField, fieldLen, afpFilenumber)

        Select Case currField
          Case 13872076 'D3ABCC = Invoke Medium Map
            AFP2XML_DoIMM(afpFilenumber, foff, fieldLen, immMMname)

          Case 13871279 'D3A8AF = Begin Page
            ReDim mcfToCacheIndex(0 To 0)
            AFP2XML_DoBPG(afpFilenumber, foff, fieldLen, bpgName, bpgMMname, bpgMMpageNum, bpgPGPrgIndex)

            If bpgMMname = "" Then bpgMMname = immMMname

            If bpgMMname <> "" Then
              'derive more information about the page from the medium map
              Call AFP2XML_GetMMinfo(afpFileName, afpFilenumber, bpgMMname, bpgMMpageNum, mmWidth, mmHeight, mmDPIx, mmDPIy, originXoffset, originYoffset, mmRotation, mmCopyCount, mmJog, mmTrayNum, mmOverlays, mmOverlayCount, mmNupPartition, mmBackSide, afpResourcePath)
            End If

          Case 13870767 'D3A6AF = Page Descriptor
            AFP2XML_DoPGD(afpFilenumber, foff, fieldLen, outputFileNum, xmlFileEnd, pgdWidth, pgdHeight, pgdDPIx, pgdDPIy, bpgName, bpgMMname)

          Case 13872010, 13873546 'D3AB8A = Map Coded Font, D3B18A = Map Coded Font 1
            Call AFP2XML_DoMCF(afpFileName, afpFilenumber, afpFileLen, foff, fieldLen, currField, mcfHighestFontNum, afpResourcePath, cachedAFPfonts, cachedAFPfontCount, mcfToCacheIndex)

          Case 13872991 'D3AF5F = Include Page Segment
            AFP2XML_DoIPS(afpFileName, afpFilenumber, foff, fieldLen, afpResourcePath, pgdWidth, pgdHeight, pgdDPIx, pgdDPIy, originXoffset, originYoffset, cachedAFPfonts, cachedAFPfontCount, mcfToCacheIndex, mcfHighestFontNum, outputFileNum, xmlFileEnd)

          Case 13871259 'D3A89B = BPT - begin presentation text
            AFP2XML_DoBPT(afpFilenumber, foff, afpFileLen, pgdWidth, pgdHeight, pgdDPIx, pgdDPIy, originXoffset, originYoffset, cachedAFPfonts, cachedAFPfontCount, mcfToCacheIndex, mcfHighestFontNum, outputFileNum, xmlFileEnd, bptBytesRead)

            ' Lands on the EPT that DoBPT stopped at, as in the single-range scan.
            foff = foff + bptBytesRead - fieldLen

          Case 13871535 'D3A9AF = End Page
            AFP2XML_DoEPG(outputFileNum, xmlFileEnd)

            tmpPageNumsToConvert += 1
            '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<
            'New page
            bpgMMname = ""
            immMMname = ""
            mcfHighestFontNum = -1
            '<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

            If tmpPageNumsToConvert >= pageCount Then Exit Do

        End Select

        foff += fieldLen
      Loop
    Next pageNum1

    modFileAPI.FileNum_Binary_PutString(outputFileNum, xmlFileEnd, "</AFP>" & vbCrLf)

    modFileAPI.FileNum_Close(outputFileNum)
    modFileAPI.FileNum_Close(afpFilenumber)
    Return True

convertFail:
    modFileAPI.FileNum_Close(afpFilenumber)
    modFileAPI.FileNum_Close(outputFileNum)
    Return False

  End Function

  ''' <summary>
  ''' Encodes each character code as UTF-8, with one output character per byte. Codes below 128 are
  ''' copied, and all others become two characters. The buffer is sized for the worst case of two
  ''' per input character and trimmed at the end, so an empty input gives an empty string.
  ''' </summary>
  Private Function String_ConvertASCII256toUTF8(ByVal inpString As String) As String
    'for extended standard ASCII characters (values > 127), used in languages that use Latin characters

    Dim asciiValue As Integer

    Dim bytePart1 As Integer
    Dim bytePart2 As Integer

    Dim iPos As Integer
    Dim tmpLen As Integer

    Dim newLen As Integer
    Dim newString As String

    tmpLen = Len(inpString)
    newString = Space(tmpLen * 2)

    newLen = 1
    For iPos = 1 To tmpLen

      asciiValue = Asc(Mid(inpString, iPos, 1))

      If asciiValue < 128 Then
        Mid(newString, newLen, 1) = Mid(inpString, iPos, 1)
        newLen += 1
      Else
        ' The continuation byte is the low six bits with 0x80 set, and the lead byte is the top
        ' two bits moved down with 0xC0 set. Example: 233 (0xE9) gives 0xC3 then 0xA9.
        bytePart1 = asciiValue And &H3F
        bytePart1 = bytePart1 Or &H80

        bytePart2 = asciiValue And &HC0
        bytePart2 = bytePart2 \ &H40
        bytePart2 = bytePart2 Or &HC0

        Mid(newString, newLen, 2) = Chr(bytePart2) & Chr(bytePart1)
        newLen += 2
      End If

    Next iPos

    ' newLen is one past the last written position, so newLen - 1 characters are kept.
    String_ConvertASCII256toUTF8 = Left(newString, newLen - 1)

  End Function


End Class
