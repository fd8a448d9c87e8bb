' Draws AFP page content onto an image device context: filled rule rectangles, and text runs sent
' to raster glyph drawing, outline or CID font text, or a missing-font fallback according to the
' font's technology code. The text routines read, and the raster path also writes back, the shared
' AFP2DC_CurrTextState: inline and baseline position, rotations, colour, underline, suppression
' and spacing values. Positions live in page units and are turned into image pixels by the ratio
' of page DPI to image DPI. Raster glyph bitmaps are read either from a separately opened
' character set file or from the AFP file already open in AFP2DC_CurrFileState, and are cached in
' the font's character entries after the first read.
Partial Friend Class clsConvert_AFP2DC

    ''' <summary>
    ''' Created with the instance; the coordinate conversion, coordinate move, DIR rectangle and
    ''' EBCDIC conversion calls below all go through it.
    ''' </summary>
    Dim modAFP As New clsAFP

    'RES file info...
    Dim AFPread_RES_CurrentFN As String
    Dim AFPread_RES_AFPfonts() As AFPfont
    Dim AFPread_RES_AFPfontCount As Integer

    Dim AFPread_RES_OutlinesLoaded() As String
    Dim AFPread_RES_OutlineCount As Integer = 0

    ''' <summary>
    ''' Declared with upper bound 0, so the array already holds one element before any resize.
    ''' </summary>
    Dim AFPread_PageFontMap(0) As AFPfont

    Dim AFP2DC_CurrFileState As AFP2DC_FileState
    ''' <summary>
    ''' Read by the PFB, CID and raster text routines for start position, temporary baseline offset,
    ''' rotations, colour, underline/overstrike flags, suppression and spacing; the raster path
    ''' stores the advanced position back into ILposition and BLposition.
    ''' </summary>
    Dim AFP2DC_CurrTextState As AFP2DC_PTOCAstate

    ''' <summary>
    ''' Copies the characters to an array, reverses it in place and builds a new string, so "ABC"
    ''' gives "CBA" and an empty string gives an empty string.
    ''' </summary>
    Private Function String_Reverse(ByVal targetString As String) As String
        Dim chars() As Char
        chars = targetString.ToCharArray
        Array.Reverse(chars)
        String_Reverse = New String(chars)
    End Function

#Region "Color Name Functions"
    ''' <summary>
    ''' The two corners are the start point and the start plus width along the inline axis and
    ''' length along the baseline axis, each turned into XY for the rotation; Fix truncates toward
    ''' zero after scaling, so with posScaleX 2.0 both 300 and 301 map to 150.
    ''' </summary>
    Private Sub AFP2DC_DoBPT_DrawDBR(ByVal imageDC As Integer, ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal ilPos As Integer, ByVal blPos As Integer, ByVal ilRotation As Integer, ByVal blRotation As Integer, ByVal txRuleLen As Integer, ByVal txRuleWid As Integer, ByVal txColor As Integer, ByVal posScaleX As Double, ByVal posScaleY As Double, ByVal lndOffsetIL As Integer, ByVal lndOffsetBL As Integer)
        Dim x1 As Integer, x2 As Integer, y1 As Integer, y2 As Integer
        modAFP.AFPcoordinate_GetXYfromIB(ilPos + lndOffsetIL, blPos + lndOffsetBL, ilRotation, blRotation, pgWidth, pgHeight, x1, y1)
        modAFP.AFPcoordinate_GetXYfromIB(ilPos + lndOffsetIL + txRuleWid, blPos + lndOffsetBL + txRuleLen, ilRotation, blRotation, pgWidth, pgHeight, x2, y2)
        modDC.hDC_DrawRect(imageDC, Fix(x1 / posScaleX), Fix(y1 / posScaleY), Fix(x2 / posScaleX), Fix(y2 / posScaleY), txColor, True)
    End Sub
    ''' <summary>
    ''' Same as the DBR routine except the axes are swapped: the length is added along the inline
    ''' axis and the width along the baseline axis.
    ''' </summary>
    Private Sub AFP2DC_DoBPT_DrawDIR(ByVal imageDC As Integer, ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal ilPos As Integer, ByVal blPos As Integer, ByVal ilRotation As Integer, ByVal blRotation As Integer, ByVal txRuleLen As Integer, ByVal txRuleWid As Integer, ByVal txColor As Integer, ByVal posScaleX As Double, ByVal posScaleY As Double, ByVal lndOffsetIL As Integer, ByVal lndOffsetBL As Integer)
        Dim x1 As Integer, x2 As Integer, y1 As Integer, y2 As Integer
        modAFP.AFPcoordinate_GetXYfromIB(ilPos + lndOffsetIL, blPos + lndOffsetBL, ilRotation, blRotation, pgWidth, pgHeight, x1, y1)
        modAFP.AFPcoordinate_GetXYfromIB(ilPos + lndOffsetIL + txRuleLen, blPos + lndOffsetBL + txRuleWid, ilRotation, blRotation, pgWidth, pgHeight, x2, y2)
        modDC.hDC_DrawRect(imageDC, Fix(x1 / posScaleX), Fix(y1 / posScaleY), Fix(x2 / posScaleX), Fix(y2 / posScaleY), txColor, True)
    End Sub
    Private Sub AFP2DC_DoBPT_DrawText(ByVal imageDC As Integer, ByRef ptxTRNtextBytes() As Byte, ByVal ptxTRNtextLength As Integer, ByRef currAFPfont As AFPfont, ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer, ByVal repeatLength As Integer)
        ' An empty run returns before any drawing, so the text position is left untouched.
        If ptxTRNtextLength < 1 Then Exit Sub
        ' A font with no character set file name always takes the missing-font path, whatever its
        ' technology code.
        If currAFPfont.CS_FileName = "" Then
            AFP2DC_DoBPT_DrawText_MissingFont(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy)
            Exit Sub
        End If
        ' Only codes 5, 31 and 30 are handled; any other technology value draws nothing and leaves
        ' the position unchanged.
        Select Case currAFPfont.fntTechnology
            Case 5 'Raster_Or_Bitstream
                AFP2DC_DoBPT_DrawText_Raster(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, repeatLength)
            Case 31 'Outline-Type1
                Dim isTTFavail As Boolean
                Dim staPFBfile As String
                Dim tmpAFPfont As Font

                isTTFavail = False
                isTTFavail = modDC.hDC_FontExists(imageDC, "AFPvwr_" & Process.GetCurrentProcess.Id & "_" & currAFPfont.TypeFaceName)
                isTTFavail = False
                If isTTFavail Then
                    AFP2DC_DoBPT_DrawText_PFB(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, repeatLength, "AFPvwr_" & Process.GetCurrentProcess.Id & "_" & currAFPfont.TypeFaceName, False)
                Else
                    AFP2DC_DoBPT_DrawText_MissingFont(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy)
                End If
            Case 30 'Outline-CID Font
                Dim tmpAFPfont As Font

                tmpAFPfont = Nothing
                ' System.Drawing substitutes a fallback family when the requested one is not
                ' installed, so comparing Name with the requested typeface tells whether the CID
                ' font is really available.
                tmpAFPfont = New Font(currAFPfont.TypeFaceName, currAFPfont.mcfOutlinePointSize)
                If tmpAFPfont.Name = currAFPfont.TypeFaceName Then
                    AFP2DC_DoBPT_DrawText_CID(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy, repeatLength)
                Else
                    AFP2DC_DoBPT_DrawText_MissingFont(imageDC, ptxTRNtextBytes, ptxTRNtextLength, currAFPfont, pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy)
                End If
                ' Disposed after either branch so the GDI+ font handle is released for every CID
                ' run.
                tmpAFPfont.Dispose()
                tmpAFPfont = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Draws a run with a named TrueType font: finds the baseline start point, builds the display
    ''' string, measures it, shifts the start back by the text height, draws unless suppressed, then
    ''' advances by the measured width.
    ''' </summary>
    Private Sub AFP2DC_DoBPT_DrawText_PFB(ByVal imageDC As Integer, ByRef ptxTRNtextBytes() As Byte, ByVal ptxTRNtextLength As Integer, ByRef currAFPfont As AFPfont, ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer, ByVal repeatLength As Integer, ByVal ttfFontName As String, Optional ByVal forceToASCII As Boolean = False)
        Dim currXpos As Double, currYpos As Double
        Dim c As Integer, currCharVal As Integer
        Dim tmpX As Double, tmpY As Double
        Dim wRatio As Double, HRatio As Double
        Dim tmpString As String

        AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.tempBLoffset, _
                                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                pgWidth, pgHeight, currXpos, currYpos)

        ' Page units per image pixel on each axis; with PageDPIx 1440 and imageDPIx 300 the ratio
        ' is 4.8, so page coordinate 4800 becomes pixel 1000.
        wRatio = PageDPIx / imageDPIx
        HRatio = PageDPIy / imageDPIy

        'check if ebcdic...
        tmpString = ""
        For c = 0 To ptxTRNtextLength - 1
            ' Each byte indexes the font's Chars table and its cpIndex is taken as the character
            ' code, so a byte with no entry in Chars raises an index error; the string is built
            ' before the byte conversion below, which therefore only matters when forceToASCII
            ' rebuilds it.
            tmpString = tmpString & Microsoft.VisualBasic.ChrW(currAFPfont.Chars(ptxTRNtextBytes(c)).cpIndex)
        Next c

        ' With a code page file, the bytes are converted only when the default or space character
        ' value is &H40; without one, AFP_IsTextEbcdic_Bytes decides. The conversion is done in
        ' place on the ByRef array, so the caller's buffer changes too.
        If currAFPfont.CP_FileName <> "" Then
            If currAFPfont.DefaultCharVal = &H40 Or currAFPfont.SpaceCharVal = &H40 Then
                modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
            End If
        Else
            If modAFP.AFP_IsTextEbcdic_Bytes(ptxTRNtextBytes, ptxTRNtextLength) = True Then
                modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
            End If
        End If

        Dim tmpOSpointSize As Double, tmpTextHeight As Integer, millimetersPerPoint As Single
        Dim numOfCharsToDraw As Integer, tmpTextWidth As Integer
        Dim tmpILcurrent As Integer
        tmpOSpointSize = currAFPfont.mcfOutlinePointSize
        ' Holds imageDPIy / 72, the image pixels per point; at 300 dpi this is about 4.17, so a 12
        ' point font is requested at 50 pixels.
        millimetersPerPoint = (imageDPIy / 72)

        If forceToASCII Then
            tmpString = ArrayB_GetString(ptxTRNtextBytes, 0, ptxTRNtextLength)
        End If
        TTF_GetTextDimensions(tmpString, ttfFontName, (tmpOSpointSize * millimetersPerPoint), False, False, False, False, tmpTextWidth, tmpTextHeight)
        ' Steps back along the baseline axis by the measured height, converted to page units with
        ' HRatio, so the point handed to hDC_DrawText lies one text height before the baseline
        ' point in the current rotation.
        AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, _
                              AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                              0, (-tmpTextHeight) * HRatio, _
                              tmpX, tmpY)

        ' Suppressed text is not drawn, but the position still advances by the text width below.
        If AFP2DC_CurrTextState.SupressionEnabled = False Then
            ' Divides the page-unit point by the ratios to get pixels, and passes the inline
            ' rotation negated as the drawing angle.
            hDC_DrawText(imageDC, tmpString, _
                         CInt(tmpX / wRatio), CInt(tmpY / HRatio), _
                         ttfFontName, CInt(tmpOSpointSize * millimetersPerPoint), _
                         False, False, AFP2DC_CurrTextState.UL_Enabled, AFP2DC_CurrTextState.OS_Enabled, _
                         -AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.ColorRGB)
        End If
        AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, _
                              AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                              tmpTextWidth, 0, _
                              currXpos, currYpos)

        Exit Sub
    End Sub

    ''' <summary>
    ''' Same flow as the PFB routine, but the font name is the font's TypeFaceName and the string is
    ''' always built from the bytes after any EBCDIC conversion.
    ''' </summary>
    Private Sub AFP2DC_DoBPT_DrawText_CID(ByVal imageDC As Integer, ByRef ptxTRNtextBytes() As Byte, ByVal ptxTRNtextLength As Integer, ByRef currAFPfont As AFPfont, ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer, ByVal repeatLength As Integer)
        Dim currXpos As Double, currYpos As Double
        Dim c As Integer, currCharVal As Integer
        Dim tmpX As Double, tmpY As Double
        Dim wRatio As Double, HRatio As Double
        Dim tmpString As String

        AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.tempBLoffset, _
                                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                pgWidth, pgHeight, currXpos, currYpos)

        wRatio = PageDPIx / imageDPIx
        HRatio = PageDPIy / imageDPIy

        If currAFPfont.CP_FileName <> "" Then
            If currAFPfont.DefaultCharVal = &H40 Or currAFPfont.SpaceCharVal = &H40 Then
                modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
            End If
        Else
            If modAFP.AFP_IsTextEbcdic_Bytes(ptxTRNtextBytes, ptxTRNtextLength) = True Then
                modAFP.AFP_ebcdic2ascii_Bytes(ptxTRNtextBytes, ptxTRNtextLength)
            End If
        End If

        Dim currFontname As String, tmpOSpointSize As Double, tmpTextHeight As Integer, millimetersPerPoint As Single
        Dim numOfCharsToDraw As Integer, tmpTextWidth As Integer
        Dim tmpILcurrent As Integer
        currFontname = currAFPfont.TypeFaceName
        tmpOSpointSize = currAFPfont.mcfOutlinePointSize
        millimetersPerPoint = (imageDPIy / 72)

        ' Built here, after the conversion above, so the measured and drawn text reflects the
        ' converted bytes.
        tmpString = ArrayB_GetString(ptxTRNtextBytes, 0, ptxTRNtextLength)
        TTF_GetTextDimensions(tmpString, currFontname, (tmpOSpointSize * millimetersPerPoint), False, False, False, False, tmpTextWidth, tmpTextHeight)
        AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, _
                              AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                              0, (-tmpTextHeight) * HRatio, _
                              tmpX, tmpY)

        If AFP2DC_CurrTextState.SupressionEnabled = False Then
            hDC_DrawText(imageDC, tmpString, _
                         CInt(tmpX / wRatio), CInt(tmpY / HRatio), _
                         currFontname, CInt(tmpOSpointSize * millimetersPerPoint), _
                         False, False, AFP2DC_CurrTextState.UL_Enabled, AFP2DC_CurrTextState.OS_Enabled, _
                         -AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.ColorRGB)
        End If

        AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, _
                              AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                              tmpTextWidth, 0, _
                              currXpos, currYpos)
    End Sub

    ''' <summary>
    ''' Draws a run glyph by glyph from a raster character set, repeating the bytes to reach
    ''' repeatLength characters, and stores the final position back into the text state.
    ''' </summary>
    Private Sub AFP2DC_DoBPT_DrawText_Raster(ByVal imageDC As Integer, ByRef ptxTRNtextBytes() As Byte, ByVal ptxTRNtextLength As Integer, ByRef currAFPfont As AFPfont, ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer, ByVal repeatLength As Integer)
        Dim currXpos As Double, currYpos As Double
        Dim c As Integer, currCharVal As Integer
        Dim currAFPfontFileNumber As Integer
        Dim loopCount As Integer
        Dim tmpLine As String
        Dim repeatCount As Integer

        AFP2DC_GetXYfromIB(AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition + AFP2DC_CurrTextState.tempBLoffset, _
                                AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                pgWidth, pgHeight, currXpos, currYpos)

        ' The comparison ignores case. When the character set is a different file it is opened
        ' here and closed after the loop; when it is the AFP file already open, that file number
        ' is reused and left open.
        If StrComp(AFP2DC_CurrFileState.afpFileName, currAFPfont.CS_FileName, CompareMethod.Text) <> 0 Then
            'Open Font Binary file
            FileNum_OpenBINARY_ReadOnly(currAFPfont.CS_FileName, currAFPfontFileNumber)
        Else
            currAFPfontFileNumber = AFP2DC_CurrFileState.afpFileNumber
        End If

        repeatCount = 0
        ' Cycles through the bytes until repeatLength glyphs are drawn; text "AB" with
        ' repeatLength 5 draws A B A B A. When repeatLength is 1 or less, exactly one glyph is
        ' drawn.
        Do
            For c = 0 To ptxTRNtextLength - 1
                currCharVal = ptxTRNtextBytes(c)
                ' currXpos and currYpos are passed ByRef, so each glyph starts where the previous
                ' one advanced to.
                AFP2DC_DoBPT_DrawText_Raster_DrawChar(imageDC, currAFPfont, currAFPfontFileNumber, _
                                                      currCharVal, _
                                                      currXpos, currYpos, _
                                                      pgWidth, pgHeight, PageDPIx, PageDPIy, imageDPIx, imageDPIy)
                repeatCount = repeatCount + 1
                If repeatCount >= repeatLength Then Exit For
            Next c
            If repeatCount >= repeatLength Then Exit Do
        Loop
        'Close Eback Font Binary file
        If StrComp(AFP2DC_CurrFileState.afpFileName, currAFPfont.CS_FileName, CompareMethod.Text) <> 0 Then
            FileNum_Close(currAFPfontFileNumber)
        End If

        ' Converting the pen back to inline/baseline values lets the next run continue from where
        ' this one ended.
        AFP2DC_GetIBfromXY(currXpos, currYpos, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, pgWidth, pgHeight, AFP2DC_CurrTextState.ILposition, AFP2DC_CurrTextState.BLposition)
    End Sub
    ''' <summary>
    ''' Resolves one character code to a drawable glyph, renders its bitmap into a temporary device
    ''' context sized for the rotation, copies it onto the image at offsets from the glyph metrics,
    ''' draws an underline if enabled, and advances the pen in page units.
    ''' </summary>
    Private Sub AFP2DC_DoBPT_DrawText_Raster_DrawChar(ByVal imageDC As Integer, ByRef currAFPfont As AFPfont, ByVal currAFPfontFileNumber As Integer, ByRef currAFPcharVal As Integer, ByRef currXpos As Double, ByRef currYpos As Double, ByVal pgWidth As Integer, ByVal pgHeight As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer)
        Dim RGB_White As Integer, rects(1) As Integer
        Dim strData As String
        Dim cX1 As Double, cY1 As Double, cX2 As Double, cY2 As Double
        Dim ErrX1 As Double, ErrY1 As Double, ErrY2 As Double
        Dim oldXpos As Double, oldYpos As Double
        Dim ULposition As Double, ULthickness As Double
        Dim imageDPIx_req As Double, imageDPIy_req As Double, tmpX1 As Double
        Dim bcXpos As Integer, bcYpos As Integer
        Dim chartDC As AFPchar, chartDC2 As Integer, bcXpos2 As Integer, bcYpos2 As Integer
        Dim currCharXwide As Integer, currCharYwide As Integer, endULstartX As Integer, endULstartY As Integer
        Dim ULstartX As Integer, ULstartY As Integer, ULendX As Integer, ULendY As Integer
        Dim rectX1 As Integer, rectY1 As Integer, rectX2 As Integer, rectY2 As Integer
        Dim currCharWIDTH As Integer, currCharHEIGHT As Integer
        Dim origCharVal As Integer, cXposInc As Double

        ' The glyph palette is background then text colour; when the text colour is white the
        ' background becomes grey so the two entries stay distinct.
        RGB_White = RGB(255, 255, 255)
        If AFP2DC_CurrTextState.ColorRGB = RGB(255, 255, 255) Then
            RGB_White = RGB(127, 127, 127)
        End If
        rects(0) = RGB_White
        rects(1) = AFP2DC_CurrTextState.ColorRGB

        ' Font-to-image resolution ratio that scales glyph metrics; a 240 dpi font on a 300 dpi
        ' image gives 0.8, so metrics divided by it grow by 1.25. It stays 1 unless both font
        ' resolutions are nonzero.
        imageDPIx_req = 1
        imageDPIy_req = 1
        If currAFPfont.dpiX <> 0 And currAFPfont.dpiY <> 0 Then
            imageDPIx_req = currAFPfont.dpiX / imageDPIx
            imageDPIy_req = currAFPfont.dpiY / imageDPIy
        End If

        ' Pen position in image pixels; 2880 page units at 1440 page dpi and 300 image dpi give
        ' 600. The page size below uses integer division, so it truncates.
        currCharXwide = ((currXpos) * imageDPIx) / PageDPIx
        currCharYwide = ((currYpos) * imageDPIy) / PageDPIy
        endULstartX = ((pgWidth * imageDPIx) \ PageDPIx)
        endULstartY = ((pgHeight * imageDPIy) \ PageDPIy)
        currCharWIDTH = imageDPIx
        currCharHEIGHT = imageDPIy

        ' Codes beyond the Chars table, and entries with no name or the &HFFFFFFFF offset, are
        ' replaced by the font's default character before metrics are read.
        If currAFPcharVal > UBound(currAFPfont.Chars) Then currAFPcharVal = currAFPfont.DefaultCharVal
        If Len(currAFPfont.Chars(currAFPcharVal).CharName) = 0 Or currAFPfont.Chars(currAFPcharVal).Offset = &HFFFFFFFF Then currAFPcharVal = currAFPfont.DefaultCharVal
        Call AFP2DC_GetCharPositioningInfo(currAFPfont, currAFPcharVal, AFP2DC_CurrTextState.VarSpaceInc, currCharWIDTH, currCharHEIGHT, cXposInc, cX1, cX2, ErrX1, cY1, ErrY1, ErrY2, oldXpos, oldYpos, origCharVal, ULposition, ULthickness, cY2)
        tmpX1 = cXposInc
        ' Because currAFPcharVal is ByRef, the code reported as origCharVal here also replaces the
        ' caller's value.
        currAFPcharVal = origCharVal

        ' Suppression skips the bitmap and underline, but the pen advance at the end still runs.
        If Not AFP2DC_CurrTextState.SupressionEnabled Then
            strData = AFP2DC_DoBPT_DrawText_Raster_GetCharData(currAFPfont, currAFPfont.Chars(currAFPcharVal), currAFPcharVal, currAFPfontFileNumber)
            chartDC = currAFPfont.Chars(currAFPcharVal)
            ' For the space character with a variable space increment other than 65535, the
            ' increment is turned into scaled image pixels; 240 page units at 1440 page dpi, 300
            ' image dpi and ratio 1 give 50. tmpX1 keeps the unrounded value and cXposInc is
            ' rounded by CInt.
            If origCharVal = currAFPfont.SpaceCharVal AndAlso AFP2DC_CurrTextState.VarSpaceInc <> 65535 Then
                tmpX1 = ((((cXposInc * imageDPIx) / PageDPIx)) * imageDPIx_req)
                cXposInc = CInt(cXposInc * ((imageDPIx / PageDPIx) * imageDPIx_req))
            End If

            ' Each rotation moves the pen to the glyph's corner by a baseline-axis offset and then
            ' an inline-axis offset taken from the metrics; the 90 and 270 cases create the
            ' temporary surface with rows and columns swapped.
            Select Case AFP2DC_CurrTextState.ILRotation
                Case 0
                    chartDC2 = hDC_Create(chartDC.NumCols, chartDC.NumRows, 24, RGB_White)
                    bcXpos2 = chartDC.NumCols
                    bcYpos2 = chartDC.NumRows
                    ' With no font resolution both ratios are 1, so the copy size is cX2 wide and
                    ' ErrY1 + ErrY2 tall in unscaled units.
                    If currAFPfont.dpiX = 0 Then
                        bcYpos = ((cX2 / imageDPIx_req))
                        bcXpos = ((cY2 / imageDPIy_req))
                        bcXpos = ((ErrY1 + ErrY2) / imageDPIy_req)
                        modAFP.AFP_CoordinateMove(currCharXwide, currCharYwide, _
                                                  endULstartX, endULstartY, _
                                                  AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                                  0, -cY1 / imageDPIy_req, _
                                                  currCharXwide, currCharYwide)
                        modAFP.AFP_CoordinateMove(currCharXwide, currCharYwide, _
                                                  endULstartX, endULstartY, _
                                                  AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                                  cX1 / imageDPIx_req, 0, _
                                                  currCharXwide, currCharYwide)
                        ' Decodes the raster bytes into the temporary surface using the two-colour
                        ' palette, then copies it onto the image at the adjusted pen point with
                        ' raster operation &H8800C6.
                        hDC_DrawImageDataS_Raster(chartDC2, strData, chartDC.NumCols, chartDC.NumRows, 1, 0, 0, AFP2DC_CurrTextState.ILRotation, rects, 8, ColorTranslator.ToOle(Color.White), False, True)

                        hDC_CopySection_InTiles(chartDC2, imageDC, 0, 0, -1, -1, currCharXwide, currCharYwide, bcYpos, bcXpos, False, True, &H8800C6, RGB_White)
                    Else
                        bcYpos = bcXpos2
                        bcXpos = bcYpos2
                        modAFP.AFP_CoordinateMove(currCharXwide, currCharYwide, _
                                                  endULstartX, endULstartY, _
                                                  AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                                  0, -cY1 / imageDPIy_req, _
                                                  currCharXwide, currCharYwide)
                        modAFP.AFP_CoordinateMove(currCharXwide, currCharYwide, _
                                                      endULstartX, endULstartY, _
                                                      AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                                      cX1 / imageDPIx_req, 0, _
                                                      currCharXwide, currCharYwide)
                        hDC_DrawImageDataS_Raster(chartDC2, strData, chartDC.NumCols, chartDC.NumRows, 1, 0, 0, AFP2DC_CurrTextState.ILRotation, rects, 8, ColorTranslator.ToOle(Color.White), False, True)
                        hDC_CopySection_InTiles(chartDC2, imageDC, 0, 0, -1, -1, currCharXwide, currCharYwide, cX2 / imageDPIx_req, cY2 / imageDPIy_req, False, True, &H8800C6, RGB_White)
                    End If
                Case 90
                    chartDC2 = hDC_Create(chartDC.NumRows, chartDC.NumCols, 1, RGB_White)
                    bcXpos2 = chartDC.NumRows
                    bcYpos2 = chartDC.NumCols
                    modAFP.AFP_CoordinateMove(currCharXwide, currCharYwide, _
                                              endULstartX, endULstartY, _
                                              AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                              0, -(ErrY1 - cY2) / imageDPIy_req, _
                                              currCharXwide, currCharYwide)
                    modAFP.AFP_CoordinateMove(currCharXwide, currCharYwide, _
                                              endULstartX, endULstartY, _
                                              AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                              cX1 / imageDPIx_req, 0, _
                                              currCharXwide, currCharYwide)
                    ULstartX = currCharXwide + CInt(cY2 / imageDPIx_req) - 1
                    ULstartY = currCharYwide + CInt(cX2 / imageDPIy_req) - 1
                    ULendX = bcYpos2
                    ULendY = bcXpos2
                    hDC_DrawImageDataS_Raster(chartDC2, strData, chartDC.NumCols, chartDC.NumRows, 1, 0, 0, AFP2DC_CurrTextState.ILRotation, rects, 8, ColorTranslator.ToOle(Color.White), False, True)
                    hDC_CopySection_InTiles(chartDC2, imageDC, 0, 0, -1, -1, currCharXwide, currCharYwide, cY2 / imageDPIx_req, cX2 / imageDPIy_req, False, True, &H8800C6, RGB_White)
                Case 180
                    chartDC2 = hDC_Create(chartDC.NumCols, chartDC.NumRows, 1, RGB_White)
                    bcXpos2 = chartDC.NumCols
                    bcYpos2 = chartDC.NumRows
                    modAFP.AFP_CoordinateMove(currCharXwide, currCharYwide, _
                                              endULstartX, endULstartY, _
                                              AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                              0, ErrY2 / imageDPIy_req, _
                                              currCharXwide, currCharYwide)
                    modAFP.AFP_CoordinateMove(currCharXwide, currCharYwide, _
                                              endULstartX, endULstartY, _
                                              AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                              (cX1 + cX2) / imageDPIx_req, 0, _
                                              currCharXwide, currCharYwide)
                    ULstartX = currCharXwide + CInt(cX2 / imageDPIx_req) - 1
                    ULstartY = currCharYwide + CInt(cY2 / imageDPIy_req) - 1
                    ULendX = bcYpos2
                    ULendY = bcXpos2
                    hDC_DrawImageDataS_Raster(chartDC2, strData, chartDC.NumCols, chartDC.NumRows, 1, 0, 0, AFP2DC_CurrTextState.ILRotation, rects, 8, ColorTranslator.ToOle(Color.White), False, True)
                    hDC_CopySection_InTiles(chartDC2, imageDC, 0, 0, -1, -1, currCharXwide, currCharYwide, cX2 / imageDPIx_req, cY2 / imageDPIy_req, False, True, &H8800C6, RGB_White)
                Case 270
                    chartDC2 = hDC_Create(chartDC.NumRows, chartDC.NumCols, 1, RGB_White)
                    bcXpos2 = chartDC.NumRows
                    bcYpos2 = chartDC.NumCols
                    modAFP.AFP_CoordinateMove(currCharXwide, currCharYwide, _
                                              endULstartX, endULstartY, _
                                              AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                              0, -cY1 / imageDPIy_req, _
                                              currCharXwide, currCharYwide)
                    modAFP.AFP_CoordinateMove(currCharXwide, currCharYwide, _
                                              endULstartX, endULstartY, _
                                              AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                              (cX1 + cX2) / imageDPIx_req, 0, _
                                              currCharXwide, currCharYwide)
                    ULstartX = currCharXwide + CInt(cY2 / imageDPIx_req) - 1
                    ULstartY = currCharYwide + CInt(cX2 / imageDPIy_req) - 1
                    ULendX = bcYpos2
                    ULendY = bcXpos2
                    hDC_DrawImageDataS_Raster(chartDC2, strData, chartDC.NumCols, chartDC.NumRows, 1, 0, 0, AFP2DC_CurrTextState.ILRotation, rects, 8, ColorTranslator.ToOle(Color.White), False, True)
                    hDC_CopySection_InTiles(chartDC2, imageDC, 0, 0, -1, -1, currCharXwide, currCharYwide, cY2 / imageDPIx_req, cX2 / imageDPIy_req, False, True, &H8800C6, RGB_White)
            End Select
            ' The temporary surface is released for every glyph, so none outlives the call.
            hDC_Destroy(chartDC2)

            ' The underline starts again from the unshifted pen position, is moved by ULposition
            ' along the baseline axis, and covers cXposInc by ULthickness, both scaled, filled in
            ' the text colour.
            If AFP2DC_CurrTextState.UL_Enabled = True Then
                currCharXwide = ((currXpos) * imageDPIx) / PageDPIx
                currCharYwide = ((currYpos) * imageDPIy) / PageDPIy

                modAFP.AFP_CoordinateMove(currCharXwide, currCharYwide, _
                                          endULstartX, endULstartY, _
                                          AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                          0, ULposition / imageDPIy_req, _
                                          currCharXwide, currCharYwide)
                modAFP.AFP_GetDIRrect(currCharXwide, currCharYwide, endULstartX, endULstartY, _
                                                         AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, _
                                                         cXposInc / imageDPIx_req, ULthickness / imageDPIy_req, rectX1, rectY1, rectX2, rectY2)

                hDC_DrawRect(imageDC, rectX1, rectY1, rectX2, rectY2, AFP2DC_CurrTextState.ColorRGB, True)
            End If
        End If
        ' Converts tmpX1 back to page units, so the space example's 50 pixels times 4.8 divided by
        ' ratio 1 gives 240 again; for other characters tmpX1 is cXposInc as returned by the
        ' positioning call.
        AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, ((tmpX1 * (PageDPIx / imageDPIx)) / imageDPIx_req), 0, currXpos, currYpos)
        ' The extra per-character adjustment is added in page units only when it is neither 0 nor
        ' 65535.
        If Not AFP2DC_CurrTextState.CharIncAdjust = 65535 And Not AFP2DC_CurrTextState.CharIncAdjust = 0 Then
            AFP2DC_CoordinateMove(currXpos, currYpos, pgWidth, pgHeight, AFP2DC_CurrTextState.ILRotation, AFP2DC_CurrTextState.BLrotation, AFP2DC_CurrTextState.CharIncAdjust, 0, currXpos, currYpos)
        End If
    End Sub
    ''' <summary>
    ''' Returns a glyph's raster bytes: nothing for the space character or an &amp;HFFFFFFFF offset,
    ''' the cached bytes when drawByteCount is nonzero, otherwise bytes read from the file, stripped
    ''' of embedded marker sequences, cut to bitmap size and cached.
    ''' </summary>
    Private Function AFP2DC_DoBPT_DrawText_Raster_GetCharData(ByRef currAFPfont As AFPfont, ByRef currAFPchar As AFPchar, ByVal CurrCharVal As Integer, ByVal currAFPfontFNum As Integer) As String
        Dim baselen As Integer
        Dim oneLine As String, c As Integer

        baselen = currAFPchar.NumCols
        ' Each row is padded to whole bytes; 10 columns round up to 16 bits, or 2 bytes, so 12
        ' rows give 24 bytes, and the 60 extra make an 84-character read buffer.
        If baselen Mod 8 <> 0 Then baselen = baselen + (8 - (baselen Mod 8))
        baselen = baselen \ 8
        baselen = baselen * currAFPchar.NumRows
        'add 60-byte char prolog...
        baselen = baselen + 60

        If currAFPchar.Offset = &HFFFFFFFF Or CurrCharVal = currAFPfont.SpaceCharVal Then
            Return ""
        End If
        If currAFPchar.drawByteCount <> 0 Then Return currAFPchar.drawBytes

        'Get from file...
        oneLine = New String(Chr(0), baselen)
        FileNum_Binary_GetString(currAFPfontFNum, _
                                 currAFPchar.Offset, _
                                 -1, _
                                 oneLine)
        If currAFPchar.drawByteCount = 0 Then currAFPchar.drawByteCount = -1

        Dim loc As Integer
        ' Each pass finds the first marker and removes the 3 characters before it, the marker and
        ' the 3 after it; marker at position 10 keeps 1 to 6 and resumes at 16. Near the start,
        ' everything up to 5 past the marker is dropped instead.
        Do
            loc = InStr(oneLine, Chr(&HD3) & Chr(&HEE) & Chr(&H89))
            If loc < 1 Then Exit Do
            If loc < 4 Then
                oneLine = Mid(oneLine, loc + 6)
            ElseIf loc < 6 Then
                oneLine = Left(oneLine, loc - 4) & Mid(oneLine, loc + 6)
            End If
            ' When the 3 characters before the marker are preceded directly by a CRLF, that CRLF
            ' is removed as well, or the whole prefix when it starts the string.
            If loc >= 6 Then 'Check to see if previous line is long enough...
                c = InStrRev(oneLine, vbCrLf, loc - 3)
                If c = (loc - 5) Then
                    If c < 2 Then
                        oneLine = Mid(oneLine, loc + 6)
                    Else
                        oneLine = Left(oneLine, c - 1) & Mid(oneLine, loc + 6)
                    End If
                Else
                    oneLine = Left(oneLine, loc - 4) & Mid(oneLine, loc + 6)
                End If
            End If
        Loop While loc
        ' Recomputed without the 60 extra, so the result is exactly the padded bitmap size.
        baselen = currAFPchar.NumCols
        If baselen Mod 8 <> 0 Then baselen = baselen + (8 - (baselen Mod 8))
        baselen = baselen \ 8
        baselen = baselen * currAFPchar.NumRows

        oneLine = Left(oneLine, baselen)
        ' currAFPchar is ByRef, so the cached bytes and count are stored in the font's character
        ' entry and later calls return them without reading the file.
        currAFPchar.drawBytes = oneLine
        currAFPchar.drawByteCount = baselen
        Return oneLine
    End Function
#End Region


End Class
