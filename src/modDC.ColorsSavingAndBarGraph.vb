' Converts colors between packed, RGB, YCbCr, CMY and CMYK forms, measures text with GDI fonts,
' and turns device contexts into image files or streams, mostly in support of the bar-graph
' builder here. hDC_BuildGraph_BarGraph sizes its margins from label sizes it gets through
' TTF_GetTextDimensions. It draws labels, grid lines, bars and a frame into a new 24-bit device
' context and hands that context's handle back to the caller. The Stream and File wrappers run a
' builder and pass the context to hDC_SaveToStream or hDC_SaveToFile, which wrap its current
' bitmap in a System.Drawing Bitmap and encode it; the wrapper then destroys the context. Packed
' colors keep red in the lowest byte, green in the next and blue in the third, the layout RGB
' produces.
Partial Module modDC

    ''' <summary>
    ''' Reads the string right to left, giving each character the next power of two as its weight
    ''' and adding the weight only where the character is "1"; any other character counts as 0.
    ''' Example: "0110" gives 2 + 4 = 6, and an empty string gives 0.
    ''' </summary>
    Private Function Convert_Bin2Dec(ByVal inpBin As String) As Integer

        Dim tmpLen As Integer
        Dim tmpDec As Integer
        Dim X As Integer
        Dim bitPos As Integer

        tmpLen = Len(inpBin)
        tmpDec = 0
        bitPos = 0
        For X = tmpLen To 1 Step -1
            If Mid$(inpBin, X, 1) = "1" Then
                ' Holds for up to 31 places: a "1" in the 32nd place from the right makes 2 ^ 31,
                ' which CInt cannot hold, so it raises an overflow.
                tmpDec = tmpDec + CInt(2 ^ bitPos)
            End If
            bitPos = bitPos + 1
        Next X

        Convert_Bin2Dec = tmpDec

    End Function

    ''' <summary>
    ''' Returns the binary digits of lDec as a string whose length is the number of bit positions
    ''' examined, rounded up to a whole multiple of 8. Normally the most significant bit comes
    ''' first. With ReverseBits the least significant bit is written leftmost, and the string is cut
    ''' from the left instead of the right.
    ''' </summary>
    Private Function Convert_Dec2Bin(ByVal lDec As Integer, Optional ByVal ReverseBits As Boolean = False) As String

        Dim lBit As Integer
        Dim bitValue As Byte
        Dim tmpBin As String
        Dim tmpMOD As Integer

        ' Thirty-two "0" characters give one slot for each bit of an Integer; the loops only ever
        ' turn slots into "1".
        tmpBin = New String("0", 32)
        If ReverseBits Then
            lBit = 1
            bitValue = 1
            ' Each pass tests one bit, clears it from lDec and marks its slot, so the loop stops
            ' right after the highest set bit, with bitValue holding that bit's 1-based position.
            Do
                If (lDec And lBit) = lBit Then
                    lDec = lDec - lBit
                    Mid$(tmpBin, bitValue, 1) = "1"
                End If
                If lDec = 0 Then Exit Do
                bitValue = bitValue + 1
                lBit = lBit * 2
            Loop
            ' Rounds the length up to whole bytes. Example: lDec = 5 sets bits 1 and 3, so the
            ' loop stops with bitValue = 3; 3 Mod 8 = 3 makes the length 3 + 5 = 8, giving
            ' "00000101" (or "10100000" with ReverseBits). lDec = 0 stops at once with bitValue =
            ' 1 and yields eight zeros.
            tmpMOD = bitValue Mod 8
            If tmpMOD Then
                tmpMOD = bitValue + (8 - tmpMOD)
                Convert_Dec2Bin = Left$(tmpBin, tmpMOD)
            Else
                Convert_Dec2Bin = Left$(tmpBin, bitValue)
            End If
        Else
            lBit = 1
            bitValue = 1
            Do
                If (lDec And lBit) = lBit Then
                    lDec = lDec - lBit
                    ' Slot 33 - bitValue counts from the right end, so bit 1 lands in slot 32 and
                    ' the Right$ below keeps the low-order end.
                    Mid$(tmpBin, (33 - bitValue), 1) = "1"
                End If
                If lDec = 0 Then Exit Do
                bitValue = bitValue + 1
                lBit = lBit * 2
            Loop
            tmpMOD = bitValue Mod 8
            If tmpMOD Then
                tmpMOD = bitValue + (8 - tmpMOD)
                Convert_Dec2Bin = Right$(tmpBin, tmpMOD)
            Else
                Convert_Dec2Bin = Right$(tmpBin, bitValue)
            End If
        End If

    End Function

    ''' <summary>
    ''' Collapses a color to gray by computing its luma with Color_RGB_2_YCbCr and using that one
    ''' value for all three channels. Example: pure red (255, 0, 0) has Y = 76.22, which rounds to
    ''' 76 and returns RGB(76, 76, 76) = 5000268.
    ''' </summary>
    Public Function Color_RGB_2_Long_Gray(ByVal Rvalue As Integer, _
                                           ByVal Gvalue As Integer, _
                                           ByVal Bvalue As Integer) As Integer

        Dim yValue As Double
        Dim CbValue As Double
        Dim CrValue As Double

        Color_RGB_2_YCbCr(Rvalue, Gvalue, Bvalue, yValue, CbValue, CrValue)

        Color_RGB_2_Long_Gray = RGB(CInt(yValue), CInt(yValue), CInt(yValue))

    End Function

    ''' <summary>
    ''' Splits a packed color by handing it and the first element of OLECOLOR to
    ''' CopyMemory_FromINT32toBYTE with a length of 4, then reading the lowest three bytes; the
    ''' fourth byte is ignored. On a little-endian machine byte 0 is the low byte, which is red
    ''' under RGB's R + G*256 + B*65536 packing. Example: 1971210 = RGB(10, 20, 30) gives red 10,
    ''' green 20, blue 30.
    ''' </summary>
    Public Sub Color_Long_2_RGB(ByVal aColor As Integer, _
                                 ByRef redValue As Integer, _
                                 ByRef greenValue As Integer, _
                                 ByRef blueValue As Integer)


        Dim OLECOLOR(0 To 3) As Byte

        CopyMemory_FromINT32toBYTE(OLECOLOR(0), aColor, 4)

        redValue = OLECOLOR(0)
        greenValue = OLECOLOR(1)
        blueValue = OLECOLOR(2)

    End Sub

    ''' <summary>
    ''' Same byte split as Color_Long_2_RGB, returned as Bytes so callers need no narrowing; each
    ''' component already lies in 0..255.
    ''' </summary>
    Public Sub Color_Long_2_RGB_Byte(ByVal aColor As Integer, _
                                      ByRef redValue As Byte, _
                                      ByRef greenValue As Byte, _
                                      ByRef blueValue As Byte)


        Dim OLECOLOR(0 To 3) As Byte

        CopyMemory_FromINT32toBYTE(OLECOLOR(0), aColor, 4)

        redValue = OLECOLOR(0)
        greenValue = OLECOLOR(1)
        blueValue = OLECOLOR(2)

    End Sub

    ''' <summary>
    ''' Uses the luma weights 0.2989, 0.5866 and 0.1145 and offsets both chroma values by 128, so a
    ''' neutral gray has Cb and Cr near 128. All three results are then clamped to 0..255.
    ''' </summary>
    Public Sub Color_RGB_2_YCbCr(ByVal Rvalue As Integer, _
                                  ByVal Gvalue As Integer, _
                                  ByVal Bvalue As Integer, _
                                  ByRef yValue As Double, _
                                  ByRef CbValue As Double, _
                                  ByRef CrValue As Double)

        ' Example: blue (0, 0, 255) gives Y = 29.2, Cb = 255.5 and Cr = 107.27. The clamp below
        ' then lowers Cb to 255.
        yValue = (Rvalue * 0.2989) + (Gvalue * 0.5866) + (Bvalue * 0.1145)
        CbValue = (-0.1687 * Rvalue) - (0.3313 * Gvalue) + (0.5 * Bvalue) + 128
        CrValue = (0.5 * Rvalue) - (0.4187 * Gvalue) - (0.0813 * Bvalue) + 128

        If yValue > 255 Then yValue = 255
        If CbValue > 255 Then CbValue = 255
        If CrValue > 255 Then CrValue = 255


        If yValue < 0 Then yValue = 0
        If CbValue < 0 Then CbValue = 0
        If CrValue < 0 Then CrValue = 0

    End Sub

    ''' <summary>
    ''' Scales each inverted CMY channel by the share of light left after black, (255 - K) / 255.
    ''' Example: C = 0, M = 255, Y = 0, K = 51 give a factor of 0.8 and RGB 204, 0, 204; K = 255
    ''' gives black for any C, M and Y. The Double results are rounded when stored into the Integer
    ''' outputs.
    ''' </summary>
    Public Sub Color_CMYK_2_RGB(ByVal Cvalue As Integer, _
                                 ByVal Mvalue As Integer, _
                                 ByVal yValue As Integer, _
                                 ByVal Kvalue As Integer, _
                                 ByRef Rvalue As Integer, _
                                 ByRef Gvalue As Integer, _
                                 ByRef Bvalue As Integer)

        ' K = min( 255-R, 255-G, 255-B ) 
        Dim mult255 As Double

        mult255 = (255 - Kvalue) / 255
        Rvalue = (255 - Cvalue) * mult255
        Gvalue = (255 - Mvalue) * mult255
        Bvalue = (255 - yValue) * mult255

    End Sub

    ''' <summary>
    ''' Plain per-channel inversion with no clamping, so inputs must already lie in 0..255 for the
    ''' outputs to do so. Example: C = 55 gives red 200.
    ''' </summary>
    Public Sub Color_CMY_2_RGB(ByVal Cvalue As Integer, _
                                ByVal Mvalue As Integer, _
                                ByVal yValue As Integer, _
                                ByRef Rvalue As Integer, _
                                ByRef Gvalue As Integer, _
                                ByRef Bvalue As Integer)

        Rvalue = 255 - Cvalue
        Gvalue = 255 - Mvalue
        Bvalue = 255 - yValue

    End Sub

    ''' <summary>
    ''' Measures the pixel width and height a string takes in the described font. It builds the font
    ''' with CreateFont, selects it into a temporary memory DC and calls GetTextExtentPoint32.
    ''' ttfPtSize goes straight in as the CreateFont height, with no conversion from points to
    ''' device units. Both outputs are written by UDT_GetSIZE_Info from the aSize buffer that was
    ''' earlier passed to UDT_InitSIZE.
    ''' </summary>
    Public Sub TTF_GetTextDimensions(ByVal ttfText As String, _
                                       ByVal ttfFontName As String, _
                                       ByVal ttfPtSize As Integer, _
                                       ByVal ttfBold As Boolean, _
                                       ByVal ttfItalic As Boolean, _
                                       ByVal ttfULine As Boolean, _
                                       ByVal ttfStrike As Boolean, _
                                       ByRef ttfTextWidth As Integer, _
                                       ByRef ttfTextHeight As Integer)

        Dim hFont As Integer
        Dim iTmp As Integer
        Dim hDC As Integer
        Dim i As Integer
        Dim FontWeight As Integer

        If ttfBold = True Then
            FontWeight = modDC.FW_BOLD
        Else
            FontWeight = modDC.FW_NORMAL
        End If

        ' Cuts the face name to 31 characters so that, with the Chr(0) appended below, it fits the
        ' 32-character face-name field of a GDI logical font.
        If Len(ttfFontName) > 31 Then ttfFontName = Left$(ttfFontName, 31)

        hFont = CreateFont(ttfPtSize, 0, 0, 0, FontWeight, ttfItalic, ttfULine, ttfStrike, 1, 0, 0, 0, 0, ttfFontName + Chr(0))
        Dim aSize(0) As Byte

        modDC.UDT_InitSIZE(aSize)
        ' A DC compatible with the screen (argument 0) is enough for measuring; nothing is drawn
        ' into it.
        hDC = CreateCompatibleDC(0)

        iTmp = SelectObject(hDC, hFont)
        GetTextExtentPoint32_NoUDT(hDC, ttfText, Len(ttfText), aSize(0))
        ' The earlier object goes back in before deletion because a GDI object still selected into
        ' a DC must not be deleted. The handle this call returns is the font made above, so
        ' DeleteObject frees that font.
        i = SelectObject(hDC, iTmp)
        DeleteObject(i)
        DeleteDC(hDC)
        modDC.UDT_GetSIZE_Info(aSize, ttfTextWidth, ttfTextHeight)

    End Sub

   ''' <summary>
   ''' Byte-array counterpart of TTF_GetTextDimensions. It turns the first ttfTextLength bytes of
   ''' ttfTextBytes into a string with ArrayB_GetString, then measures that string with the same
   ''' font, DC and selection sequence.
   ''' </summary>
   Public Sub TTF_GetTextDimensions_Bytes(ByRef ttfTextBytes() As Byte, _
                                       ByVal ttfTextLength As Integer, _
                                       ByVal ttfFontName As String, _
                                       ByVal ttfPtSize As Integer, _
                                       ByVal ttfBold As Boolean, _
                                       ByVal ttfItalic As Boolean, _
                                       ByVal ttfULine As Boolean, _
                                       ByVal ttfStrike As Boolean, _
                                       ByRef ttfTextWidth As Integer, _
                                       ByRef ttfTextHeight As Integer)

        Dim tmpText As String
        Dim hFont As Integer
        Dim iTmp As Integer
        Dim hDC As Integer
        Dim i As Integer
        Dim FontWeight As Integer

        ' Reading always starts at index 0. If the array is shorter than ttfTextLength, only the
        ' bytes present are measured.
        tmpText = modDC.ArrayB_GetString(ttfTextBytes, 0, ttfTextLength)

        If ttfBold = True Then
            FontWeight = modDC.FW_BOLD
        Else
            FontWeight = modDC.FW_NORMAL
        End If

        If Len(ttfFontName) > 31 Then ttfFontName = Left$(ttfFontName, 31)

        hFont = CreateFont(ttfPtSize, 0, 0, 0, FontWeight, ttfItalic, ttfULine, ttfStrike, 1, 0, 0, 0, 0, ttfFontName + Chr(0))
        Dim aSize(0) As Byte

        modDC.UDT_InitSIZE(aSize)
        hDC = CreateCompatibleDC(0)

        iTmp = SelectObject(hDC, hFont)
        GetTextExtentPoint32_NoUDT(hDC, tmpText, Len(tmpText), aSize(0))
        i = SelectObject(hDC, iTmp)
        DeleteObject(i)
        DeleteDC(hDC)
        modDC.UDT_GetSIZE_Info(aSize, ttfTextWidth, ttfTextHeight)

    End Sub

    ''' <summary>
    ''' Each byte becomes one character through Chr, which maps 128..255 through the system ANSI
    ''' code page. A length below 1 returns "".
    ''' </summary>
    Private Function ArrayB_GetString(ByRef byteArray() As Byte, ByVal strStartPos As Integer, ByVal strLength As Integer) As String

        If strLength < 1 Then ArrayB_GetString = "" : Exit Function

        Dim tmpStr As String
        Dim sb As Integer

        ' The result is sized up front and filled in place with Mid$, one character per byte.
        tmpStr = New String(Chr(0), strLength)
        ' Reading past the end of byteArray raises an error that jumps to RESIZE, so a strLength
        ' that is too long gives a shorter result rather than a failure.
        On Error GoTo RESIZE
        For sb = 1 To strLength
            Mid$(tmpStr, sb, 1) = Chr(byteArray(strStartPos + sb - 1))
        Next sb

        ArrayB_GetString = tmpStr
        Exit Function

RESIZE:

        ' sb still holds the position whose byte could not be read, so sb - 1 characters were
        ' filled. Example: a 3-byte array read from position 0 with length 5 fails at sb = 4 and
        ' returns the first 3 characters. A failure on the first byte returns "".
        If sb > 1 Then
            ArrayB_GetString = Left$(tmpStr, sb - 1)
        Else
            ArrayB_GetString = ""
        End If

    End Function

    ''' <summary>
    ''' Saves the object that GetCurrentObject reports for the screen DC from GetDC(0) to
    ''' imgFileName, choosing the encoder from the file extension.
    ''' </summary>
    Public Sub ScreenShot_CaptureToFile(ByVal imgFileName As String)

        Dim hDC As Integer
        Dim hReturn As Integer
        Dim targImg As Bitmap
        Dim targFormat As System.Drawing.Imaging.ImageFormat

        hDC = GetDC(0)

        ' Kind 7 is the same object kind hDC_GetHBitMap requests; BitmapFromHbitmap wraps the
        ' handle so it can be saved.
        hReturn = GetCurrentObject(hDC, 7)
        targImg = BitmapFromHbitmap(hReturn)

        Dim tmpFormatCode As String

        ' Only the last four characters are matched after upper-casing, so ".jpg" and ".JPG" both
        ' select JPEG. "shot.jpeg" yields "JPEG", matches nothing and is written as BMP under its
        ' given name.
        tmpFormatCode = UCase$(Right$(imgFileName, 4))
        targFormat = System.Drawing.Imaging.ImageFormat.Bmp
        Select Case tmpFormatCode
            Case ".JPG"
                targFormat = System.Drawing.Imaging.ImageFormat.Jpeg
            Case ".PNG"
                targFormat = System.Drawing.Imaging.ImageFormat.Png
            Case Is = ".GIF"
                targFormat = System.Drawing.Imaging.ImageFormat.Gif
            Case Is = ".BMP"
                targFormat = System.Drawing.Imaging.ImageFormat.Bmp
        End Select

        targImg.Save(imgFileName, targFormat)
        ReleaseDC(0, hDC)

        targImg = Nothing
    End Sub

    ''' <summary>
    ''' Writes the bitmap currently in imageDC to imgFileName, picking the encoder from the
    ''' upper-cased last four characters of the name. It returns False only when that bitmap handle
    ''' is 0. ".JPG" is saved at quality 100; ".PNG", ".GIF" and ".BMP" use their default encoders;
    ''' ".TIF" is first copied to a two-color bitmap. Any other extension matches no Case, so
    ''' nothing is written and the result is still True.
    ''' </summary>
    Public Function hDC_SaveToFile(ByVal imageDC As Integer, ByVal imgFileName As String, Optional ByVal imageDPIx As Integer = 0, Optional ByVal imageDPIy As Integer = 0) As Boolean

        Dim hReturn As Integer
        Dim targImg As Bitmap
        Dim tmpImg As Bitmap
        Dim targFormat As System.Drawing.Imaging.ImageFormat

        Dim jgpEncoder As System.Drawing.Imaging.ImageCodecInfo
        Dim jgpEncoders() As System.Drawing.Imaging.ImageCodecInfo
        Dim myEncoderParameters As System.Drawing.Imaging.EncoderParameters

        hReturn = modDC.hDC_GetHBitMap(imageDC)

        If hReturn = 0 Then hDC_SaveToFile = False : Exit Function

        ' Image.Save takes the path as it stands (MONO_IOMAP does not reach it), so a "" in the
        ' name becomes the folder separator of the system the program runs on.
        imgFileName = Replace(imgFileName, "\", IO.Path.DirectorySeparatorChar)

        targImg = BitmapFromHbitmap(hReturn)

        ' Resolution changes only when both DPI values are given; a zero in either leaves the
        ' bitmap's own resolution.
        If (Not imageDPIx = 0) And (Not imageDPIy = 0) Then
            targImg.SetResolution(imageDPIx, imageDPIy)
        End If

        Dim tmpFormatCode As String
        Dim indx As Integer

        tmpFormatCode = UCase$(Right$(imgFileName, 4))
        jgpEncoders = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
        jgpEncoder = Nothing
        ' The parameterless EncoderParameters holds a single slot, enough for the JPEG quality
        ' setting; the TIFF branch swaps in a two-slot array instead.
        myEncoderParameters = New System.Drawing.Imaging.EncoderParameters()
        targFormat = System.Drawing.Imaging.ImageFormat.Bmp
        Select Case tmpFormatCode
            Case ".JPG"
                targFormat = System.Drawing.Imaging.ImageFormat.Jpeg
                ' The JPEG codec is looked up by MIME type among the installed encoders, because
                ' Save with encoder parameters takes an ImageCodecInfo rather than an ImageFormat.
                For indx = 0 To jgpEncoders.Length - 1
                    If jgpEncoders(indx).MimeType = "image/jpeg" Then
                        jgpEncoder = jgpEncoders(indx)
                        Exit For
                    End If
                Next indx
                myEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 100L)
                targImg.Save(imgFileName, jgpEncoder, myEncoderParameters)
                myEncoderParameters.Dispose()
                jgpEncoders = Nothing
                jgpEncoder = Nothing

            Case ".PNG"
                targFormat = System.Drawing.Imaging.ImageFormat.Png
                targImg.Save(imgFileName, targFormat)

            Case Is = ".GIF"
                targFormat = System.Drawing.Imaging.ImageFormat.Gif
                targImg.Save(imgFileName, targFormat)

            Case Is = ".BMP"
                targFormat = System.Drawing.Imaging.ImageFormat.Bmp
                targImg.Save(imgFileName, targFormat)

            Case Is = ".TIF"
                targFormat = System.Drawing.Imaging.ImageFormat.Tiff
                Dim newDC As Integer
                Dim hWndMem As Integer
                ' ColorS is the two-entry palette for the 1-bit copy: index 0 black, index 1
                ' white.
                Dim ColorS(0 To 1) As Integer

                ColorS(1) = RGB(255, 255, 255)
                ColorS(0) = 0
                ' Creates a 1-bit DC the size of the source bitmap with that palette, passing
                ' white as its last argument, so the TIFF can be saved with a color depth of 1.
                newDC = hDC_Create_WithColorTable(targImg.Width, targImg.Height, 1, ColorS, RGB(255, 255, 255))

                ' Copies imageDC into the new DC with the SRCAND raster operation, so each
                ' destination pixel becomes the source ANDed bitwise with what is already there.
                hDC_CopySection_InTiles(imageDC, newDC, 0, 0, -1, -1, 0, 0, -1, -1, False, False, SRCAND, -1)

                hWndMem = modDC.hDC_GetHBitMap(newDC)
                tmpImg = BitmapFromHbitmap(hWndMem)

                If (Not imageDPIx = 0) And (Not imageDPIy = 0) Then
                    tmpImg.SetResolution(imageDPIx, imageDPIy)
                End If

                For indx = 0 To jgpEncoders.Length - 1
                    If jgpEncoders(indx).MimeType = "image/tiff" Then
                        jgpEncoder = jgpEncoders(indx)
                        Exit For
                    End If
                Next indx

                ' Replaces the single default slot with a two-element array so color depth and
                ' compression can both be set.
                Dim prmOri(1) As System.Drawing.Imaging.EncoderParameter
                myEncoderParameters.Param = prmOri

                ' Color depth 1 matches the 1-bit bitmap built above; both settings go to the TIFF
                ' encoder found by MIME type below.
                myEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.ColorDepth, 1L)
                myEncoderParameters.Param(1) = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Compression, 4L)

                ' The TIFF file receives the 1-bit copy, not targImg.
                tmpImg.Save(imgFileName, jgpEncoder, myEncoderParameters)
                myEncoderParameters.Dispose()
                jgpEncoders = Nothing
                jgpEncoder = Nothing

                tmpImg.Dispose()
                tmpImg = Nothing

                ' The temporary Bitmap is disposed before the DC its handle came from is
                ' destroyed.
                modDC.hDC_Destroy(newDC)
        End Select


        ' targImg is disposed on every path that reaches here, including an unmatched extension.
        ' imageDC is never destroyed here, so the caller keeps ownership of it.
        targImg.Dispose()
        targImg = Nothing

        hDC_SaveToFile = True

    End Function

    ''' <summary>
    ''' Works like hDC_SaveToFile, but reads the bitmap handle with GetCurrentObject directly and
    ''' encodes into imgIOstream in the caller's format, with no DPI or encoder settings. False
    ''' means no bitmap handle was found. The stream is written at its current position and is
    ''' neither closed nor rewound here.
    ''' </summary>
    Public Function hDC_SaveToStream(ByVal imageDC As Integer, ByRef imgIOstream As IO.Stream, ByVal imgFormat As System.Drawing.Imaging.ImageFormat) As Boolean

        Dim hReturn As Integer
        Dim targImg As Bitmap

        hReturn = GetCurrentObject(imageDC, 7)
        If hReturn = 0 Then hDC_SaveToStream = False : Exit Function

        targImg = BitmapFromHbitmap(hReturn)

        targImg.Save(imgIOstream, imgFormat)

        targImg = Nothing

        hDC_SaveToStream = True

    End Function

    ''' <summary>
    ''' Returns the handle GetCurrentObject gives for object kind 7 on hDC, which hDC_SaveToFile
    ''' passes to BitmapFromHbitmap; 0 means none was found and makes hDC_SaveToFile return False.
    ''' </summary>
    Public Function hDC_GetHBitMap(ByVal hDC As Integer) As Integer

        Dim hReturn As Integer

        hReturn = GetCurrentObject(hDC, 7)
        hDC_GetHBitMap = hReturn

    End Function


    ''' <summary>
    ''' Draws a grouped bar chart into a new 24-bit DC and returns its handle; the caller must later
    ''' free it with hDC_Destroy. valValues holds numHorzElements groups of horzNumValsPerElement
    ''' values, one group after another, and valColors gives one color per position within a group.
    ''' Both counts must be positive and vertValMAX must differ from vertValMIN, or the slot width
    ''' and bar scale divide by zero. Drawing order: value labels with grid lines, then bars, then a
    ''' frame overlay that masks overrunning bars, then group labels.
    ''' </summary>
    Public Function hDC_BuildGraph_BarGraph(ByVal numHorzElements As Integer, _
                                              ByRef horzElementLabels() As String, _
                                            ByVal numVertLines As Integer, _
                                            ByRef vertLineLabels() As String, _
                                            ByVal vertValMAX As Integer, _
                                            ByVal vertValMIN As Integer, _
                                              ByVal horzNumValsPerElement As Integer, _
                                              ByRef valColors() As Integer, _
                                              ByRef valValues() As Double, _
                                              ByVal imgWidth_Pixels As Integer, _
                                              ByVal imgHeight_Pixels As Integer, _
                                              ByVal imgBackColor As Integer, _
                                                ByRef labelFont As Font, _
                                                  ByVal labelFontColor As Integer, _
                                                   ByVal graphBorderThickness_Pixels As Integer, _
                                                   ByVal graphBorderColor As Integer) As Integer

        Dim MaskWidth As Double

        Dim OffsetTop As Integer

        Dim GraphLeft As Integer
        Dim GraphTop As Integer
        Dim GraphHeight As Integer

        Dim BarVTop As Integer
        Dim BarVLeft As Double
        Dim BarVWidth As Integer
        Dim BarX As Double
        Dim BarY As Double

        Dim hDC As Integer

        Dim FontCaptionLeft As Integer
        Dim FontCaptionWidth As Integer
        Dim FontCaptionHeight As Integer
        Dim FontCaptionSpaceY As Double

        Dim ValIndex As Integer
        Dim ValColorIndex As Integer
        Dim ValColor As Integer
        Dim BarValue_tmp As Double
        Dim BarValue_lev As Double
        Dim BarValue_lev_top As Double
        Dim BarValue_num As Integer

        Dim MaxMarginNumLabels As Integer
        Dim headerHeight As Integer
        Dim tmpListHT As Integer
        Dim tmpListHW As Integer
        Dim tmpListVT As Integer
        Dim borderLen As Integer

        Dim dimVT1 As Integer


        hDC = modDC.hDC_Create(imgWidth_Pixels, imgHeight_Pixels, 24, imgBackColor)

        'SET GRAPH BaseS AND LABELS
        'GET LABELS

        modDC.TTF_GetTextDimensions("W", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, FontCaptionLeft, headerHeight)

        MaxMarginNumLabels = 0
        tmpListVT = 0
        tmpListHW = 0
        tmpListHT = 0
        ' Collects the widest and tallest group label; the height sets both the top margin and the
        ' bottom label row.
        For ValIndex = 0 To numHorzElements - 1
            modDC.TTF_GetTextDimensions(horzElementLabels(ValIndex), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, _
                                          FontCaptionWidth, FontCaptionHeight)
            If FontCaptionWidth > tmpListHW Then tmpListHW = FontCaptionWidth
            If FontCaptionHeight > tmpListHT Then tmpListHT = FontCaptionHeight
        Next ValIndex

        ' The widest value label sets the left margin; the tallest is kept as a fallback height.
        For ValIndex = 0 To numVertLines - 1
            modDC.TTF_GetTextDimensions(vertLineLabels(ValIndex), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, _
                                          FontCaptionWidth, FontCaptionHeight)
            If FontCaptionWidth > MaxMarginNumLabels Then MaxMarginNumLabels = FontCaptionWidth
            If FontCaptionHeight > tmpListVT Then tmpListVT = FontCaptionHeight
        Next ValIndex

        ' With no value labels supplied, the margin is sized from vertValMIN and vertValMAX as
        ' text, since those two are what the fallback below draws. The first call writes straight
        ' into the running maxima, replacing the zeros they started with.
        If numVertLines = 0 Then
            modDC.TTF_GetTextDimensions(CStr(vertValMIN), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, _
                                              MaxMarginNumLabels, tmpListVT)
            modDC.TTF_GetTextDimensions(CStr(vertValMAX), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, _
                  FontCaptionWidth, FontCaptionHeight)
            If FontCaptionWidth > MaxMarginNumLabels Then MaxMarginNumLabels = FontCaptionWidth
            If FontCaptionHeight > tmpListVT Then tmpListVT = FontCaptionHeight
        End If

        ' With no group labels, or only zero-height ones, the value-label height stands in so the
        ' margins still take a measured height.
        If tmpListHT = 0 Then tmpListHT = tmpListVT


        OffsetTop = tmpListHT

        ' dimVT1 is the frame width including its borders; the imgWidth_Pixels - dimVT1 pixels on
        ' the left hold the value labels. Example: a 400-pixel image whose widest value label is
        ' 50 pixels gives dimVT1 = 400 - 60 = 340.
        dimVT1 = imgWidth_Pixels - (MaxMarginNumLabels * 1.2)


        ' One label height is reserved above the frame and one below it for the group labels.
        ' Example: height 300 with 16-pixel labels leaves 268.
        GraphHeight = imgHeight_Pixels - (tmpListHT * 2)

        ' x of the first pixel inside the left border; with the numbers above and a 2-pixel
        ' border, 60 + 2 = 62.
        GraphLeft = imgWidth_Pixels - dimVT1 + graphBorderThickness_Pixels

        ' Despite its name, GraphTop is the y of the bottom edge inside the frame, the baseline
        ' bars rise from, since y grows downward: 268 - 2 - 1 + 16 = 281.
        GraphTop = GraphHeight - graphBorderThickness_Pixels - 1 + OffsetTop

        ' Inner plot width between the left and right borders: 340 - 4 = 336.
        BarVWidth = dimVT1 - graphBorderThickness_Pixels * 2

        ' Pixel height that the range vertValMIN..vertValMAX spans: 268 - 4 = 264.
        BarVTop = GraphHeight - graphBorderThickness_Pixels * 2

        ' Each group gets one slot per value plus one empty slot as a gap, and MaskWidth is the
        ' width of one slot. Example: 3 groups of 2 values make 9 slots, so 336 / 9 = 37.33
        ' pixels.
        MaskWidth = BarVWidth / (numHorzElements * (horzNumValsPerElement + 1))

        ' Total number of bars, so valValues needs at least this many entries and valColors at
        ' least horzNumValsPerElement.
        BarValue_num = numHorzElements * horzNumValsPerElement

        ' BarX starts at the outer left edge of the frame, which the value labels are
        ' right-aligned against; BarY starts on the baseline.
        BarX = GraphLeft - graphBorderThickness_Pixels
        BarY = GraphTop
        ' Labels are spaced so the first sits on the baseline and the last at the top of the
        ' range; 5 labels over 264 pixels are 66 apart. With no labels this value is recomputed in
        ' the fallback below.
        FontCaptionSpaceY = (BarVTop - 0) / (numVertLines - 1)

        ' Grid lines are half the border thickness wide and at least 1 pixel. Example: a 3-pixel
        ' border rounds 1.5 to 2, and a 1-pixel border rounds 0.5 to 0, which is then raised to 1.
        borderLen = CInt(graphBorderThickness_Pixels / 2)
        If borderLen < 1 Then borderLen = 1

        For ValIndex = 0 To numVertLines - 1
            ' The label is measured with an extra "z" but drawn without it, which leaves a gap
            ' about one "z" wide between the text and the frame.
            modDC.TTF_GetTextDimensions(vertLineLabels(ValIndex) + "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, _
                                          FontCaptionWidth, FontCaptionHeight)
            ' Lifting the text by half its measured height centres it vertically on its grid line.
            modDC.hDC_DrawText(hDC, vertLineLabels(ValIndex), (BarX - FontCaptionWidth), _
                                (BarY - (FontCaptionHeight / 2)), _
                               labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            ' The first and last lines coincide with the bottom and top borders, so only the inner
            ' ones get a grid line; 5 labels give 3 lines.
            If Not ValIndex = 0 And Not ValIndex = numVertLines - 1 Then
                modDC.hDC_DrawLine(hDC, GraphLeft - 1, BarY, GraphLeft + BarVWidth - 1, BarY, borderLen, graphBorderColor)
            End If
            BarY = BarY - FontCaptionSpaceY
        Next ValIndex

        ' Fallback scale: acts as if two labels were given, writing vertValMIN on the baseline and
        ' vertValMAX at the top, with no grid lines. BarY is still at the baseline here because
        ' the label loop above did not run.
        If numVertLines = 0 Then
            numVertLines = 2
            FontCaptionSpaceY = (BarVTop - 0) / (numVertLines - 1)
            modDC.TTF_GetTextDimensions(CStr(vertValMIN) + "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, _
                                              FontCaptionWidth, FontCaptionHeight)
            modDC.hDC_DrawText(hDC, CStr(vertValMIN), (BarX - FontCaptionWidth), _
                                    (BarY - (FontCaptionHeight / 2)), _
                                   labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)

            BarY = BarY - FontCaptionSpaceY
            modDC.TTF_GetTextDimensions(CStr(vertValMAX) + "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, _
                                           FontCaptionWidth, FontCaptionHeight)
            modDC.hDC_DrawText(hDC, CStr(vertValMAX), (BarX - FontCaptionWidth), _
                                (BarY - (FontCaptionHeight / 2)), _
                               labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)

            BarY = BarY - FontCaptionSpaceY
        End If

        ' BarVLeft is the y where every bar's bottom edge lies: the baseline shifted by
        ' vertValMIN's share of the range, so it equals GraphTop when vertValMIN is 0. Example:
        ' range 10..110 over 264 pixels puts it 26.4 pixels below the baseline, inside the band
        ' the frame overlay later repaints.
        BarVLeft = GraphTop + BarVTop * (vertValMIN / (vertValMAX - vertValMIN))
        ' The first bar starts half a slot inside the left border.
        BarX = GraphLeft + MaskWidth / 2

        'START BUILDING BARS

        For ValIndex = 0 To BarValue_num - 1
            ' Values are stored group after group, so the position within the group picks the
            ' color. Example: with 2 values per group, indexes 0, 2 and 4 use valColors(0), and 1,
            ' 3 and 5 use valColors(1).
            ValColorIndex = ValIndex Mod horzNumValsPerElement
            ValColor = valColors(ValColorIndex)
            BarValue_tmp = valValues(ValIndex)
            BarValue_lev = BarValue_tmp - vertValMIN
            ' Bar height in pixels is the value's share of the range. Example: range 0..100, value
            ' 50 and 264 pixels give 132, so the bar's top is at 281 - 132 = 149. Values above
            ' vertValMAX reach past the top of the frame, where the overlay repaints them.
            BarValue_lev_top = (BarValue_lev / (vertValMAX - vertValMIN)) * BarVTop
            ' A rectangle is drawn only when the value is above vertValMIN and non-zero. With
            ' vertValMIN = 0 that means positive values only. Any other value leaves its slot
            ' empty but the slot still takes its width.
            If BarValue_lev > 0 And Not valValues(ValIndex) = 0 Then
                modDC.hDC_DrawRect(hDC, BarX, _
                                  BarVLeft, _
                                  BarX + MaskWidth - 1, _
                                  GraphTop - BarValue_lev_top, _
                                  ValColor, False)
            End If


            BarX = BarX + MaskWidth
            ' After the last value of a group an extra slot is skipped as the gap. Example: with 2
            ' values per group, bars take slots 0, 1, 3, 4, 6 and 7, while slots 2, 5 and 8 stay
            ' empty.
            If ValColorIndex = horzNumValsPerElement - 1 Then BarX = BarX + MaskWidth
        Next ValIndex

        'CREATE GRAPH OVERLAY THAT WILL FRAME THE BARS
        modDC.hDC_DrawRect(hDC, imgWidth_Pixels - dimVT1, 0, _
                         imgWidth_Pixels - 1, _
                         graphBorderThickness_Pixels - 1 + OffsetTop, _
                         imgBackColor, False)

        ' The rectangle before this repaints everything from the image top to the top border's
        ' last row in the background color, hiding bars taller than the range. This one then draws
        ' the top border over the lower rows of that band.
        modDC.hDC_DrawRect(hDC, imgWidth_Pixels - dimVT1, OffsetTop, _
                          imgWidth_Pixels - 1, _
                          graphBorderThickness_Pixels - 1 + OffsetTop, _
                          graphBorderColor, False)

        ' Left border, from the top margin down to the bottom of the frame.
        modDC.hDC_DrawRect(hDC, imgWidth_Pixels - dimVT1, _
                           OffsetTop, _
                           imgWidth_Pixels - dimVT1 + graphBorderThickness_Pixels - 1, _
                           (GraphHeight - 1 + OffsetTop), _
                           graphBorderColor, False)

        ' Repaints from the bottom border down to the image bottom in the background color, hiding
        ' bar parts below the baseline when vertValMIN is above zero. It must come before the
        ' bottom border drawn next. The group labels are drawn only afterwards because they lie
        ' inside this band.
        modDC.hDC_DrawRect(hDC, imgWidth_Pixels - dimVT1, _
                           (GraphHeight - graphBorderThickness_Pixels + OffsetTop), _
                           imgWidth_Pixels - 1, _
                           imgHeight_Pixels, _
                           imgBackColor, False)

        ' Bottom border, drawn over the first rows of that band.
        modDC.hDC_DrawRect(hDC, imgWidth_Pixels - dimVT1, _
                           (GraphHeight - graphBorderThickness_Pixels + OffsetTop), _
                          imgWidth_Pixels - 1, _
                          GraphHeight + OffsetTop - 1, _
                          graphBorderColor, False)

        ' Right border, covering the last graphBorderThickness_Pixels columns of the image.
        modDC.hDC_DrawRect(hDC, imgWidth_Pixels - graphBorderThickness_Pixels, OffsetTop, _
                                imgWidth_Pixels - 1, _
                                GraphHeight + OffsetTop - 1, _
                                graphBorderColor, False)


        'PLACE IN LABELS FOR BARS
        BarX = GraphLeft + MaskWidth / 2
        ' Each group label is left-aligned at its group's first slot, not centred. Its y, BarVTop
        ' + 2 × border + OffsetTop, equals GraphHeight + OffsetTop, the first row below the frame
        ' (284 in the example).
        For ValIndex = 0 To numHorzElements - 1
            modDC.hDC_DrawText(hDC, horzElementLabels(ValIndex), (BarX), _
                               (BarVTop + (graphBorderThickness_Pixels * 2) + OffsetTop), _
                               labelFont.Name, CInt(labelFont.SizeInPoints), labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            ' One step is a whole group plus its gap: 37.33 × 3 = 112 pixels in the example.
            BarX = BarX + MaskWidth * (horzNumValsPerElement + 1)
        Next ValIndex

        ' The caller now owns this DC.
        hDC_BuildGraph_BarGraph = hDC

    End Function

    ''' <summary>
    ''' Builds the bar graph with hDC_BuildGraph_BarGraph, encodes it into imgIOstream through
    ''' hDC_SaveToStream, then destroys the DC. It returns whether the save found a bitmap.
    ''' </summary>
    Public Function hDC_BuildGraphStream_BarGraph(ByVal numHorzElements As Integer, _
                                             ByRef horzElementLabels() As String, _
                                           ByVal numVertLines As Integer, _
                                           ByRef vertLineLabels() As String, _
                                           ByVal vertValMAX As Integer, _
                                           ByVal vertValMIN As Integer, _
                                             ByVal horzNumValsPerElement As Integer, _
                                             ByRef valColors() As Integer, _
                                             ByRef valValues() As Double, _
                                             ByVal imgWidth_Pixels As Integer, _
                                             ByVal imgHeight_Pixels As Integer, _
                                             ByVal imgBackColor As Integer, _
                                               ByRef labelFont As Font, _
                                                 ByVal labelFontColor As Integer, _
                                               ByRef imgIOstream As System.IO.Stream, _
                                               ByRef imgFormat As System.Drawing.Imaging.ImageFormat, _
                                                   ByVal graphBorderThickness_Pixels As Integer, _
                                                   ByVal graphBorderColor As Integer) As Boolean

        Dim dc As Integer
        Dim success As Boolean

        dc = hDC_BuildGraph_BarGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, _
                 valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        success = hDC_SaveToStream(dc, imgIOstream, imgFormat)

        ' The DC is destroyed whatever the save returned.
        hDC_Destroy(dc)

        Return success

    End Function

    ''' <summary>
    ''' Same build, save-to-stream and destroy sequence, applied to the DC that
    ''' hDC_BuildGraph_BarGraph_3D returns.
    ''' </summary>
    Public Function hDC_BuildGraphStream_BarGraph_3D(ByVal numHorzElements As Integer, _
                                                ByRef horzElementLabels() As String, _
                                                ByVal numVertLines As Integer, _
                                                ByRef vertLineLabels() As String, _
                                                ByVal vertValMAX As Integer, _
                                                ByVal vertValMIN As Integer, _
                                                 ByVal horzNumValsPerElement As Integer, _
                                                 ByRef valColors() As Integer, _
                                                 ByRef valValues() As Double, _
                                                 ByVal imgWidth_Pixels As Integer, _
                                                 ByVal imgHeight_Pixels As Integer, _
                                                 ByVal imgBackColor As Integer, _
                                                   ByRef labelFont As Font, _
                                                     ByVal labelFontColor As Integer, _
                                                   ByRef imgIOstream As System.IO.Stream, _
                                                   ByRef imgFormat As System.Drawing.Imaging.ImageFormat, _
                                                       ByVal graphBorderThickness_Pixels As Integer, _
                                                   ByVal graphBorderColor As Integer) As Boolean

        Dim dc As Integer
        Dim success As Boolean

        dc = hDC_BuildGraph_BarGraph_3D(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, _
                 valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        success = hDC_SaveToStream(dc, imgIOstream, imgFormat)

        hDC_Destroy(dc)

        Return success

    End Function


    ''' <summary>
    ''' Same build, save-to-stream and destroy sequence, applied to the DC that
    ''' hDC_BuildGraph_BarGraph_Gradient returns.
    ''' </summary>
    Public Function hDC_BuildGraphStream_BarGraph_Gradient(ByVal numHorzElements As Integer, _
                                            ByRef horzElementLabels() As String, _
                                          ByVal numVertLines As Integer, _
                                          ByRef vertLineLabels() As String, _
                                          ByVal vertValMAX As Integer, _
                                          ByVal vertValMIN As Integer, _
                                            ByVal horzNumValsPerElement As Integer, _
                                            ByRef valColors() As Integer, _
                                            ByRef valValues() As Double, _
                                            ByVal imgWidth_Pixels As Integer, _
                                            ByVal imgHeight_Pixels As Integer, _
                                            ByVal imgBackColor As Integer, _
                                              ByRef labelFont As Font, _
                                                ByVal labelFontColor As Integer, _
                                                ByRef imgIOstream As System.IO.Stream, _
                                                ByRef imgFormat As System.Drawing.Imaging.ImageFormat, _
                                                  ByVal graphBorderThickness_Pixels As Integer, _
                                                   ByVal graphBorderColor As Integer) As Boolean

        Dim dc As Integer
        Dim success As Boolean

        dc = hDC_BuildGraph_BarGraph_Gradient(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, _
                 valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        success = hDC_SaveToStream(dc, imgIOstream, imgFormat)

        hDC_Destroy(dc)

        Return success

    End Function

    ''' <summary>
    ''' Same build, save-to-stream and destroy sequence, applied to the DC that
    ''' hDC_BuildGraph_DotGraph returns.
    ''' </summary>
    Public Function hDC_BuildGraphStream_DotGraph(ByVal numHorzElements As Integer, _
                                              ByRef horzElementLabels() As String, _
                                            ByVal numVertLines As Integer, _
                                            ByRef vertLineLabels() As String, _
                                            ByVal vertValMAX As Integer, _
                                            ByVal vertValMIN As Integer, _
                                              ByVal horzNumValsPerElement As Integer, _
                                              ByRef valColors() As Integer, _
                                              ByRef valValues() As Double, _
                                              ByVal imgWidth_Pixels As Integer, _
                                              ByVal imgHeight_Pixels As Integer, _
                                              ByVal imgBackColor As Integer, _
                                               ByRef labelFont As Font, _
                                                 ByVal labelFontColor As Integer, _
                                               ByRef imgIOstream As System.IO.Stream, _
                                               ByRef imgFormat As System.Drawing.Imaging.ImageFormat, _
                                                   ByVal graphBorderThickness_Pixels As Integer, _
                                                   ByVal graphBorderColor As Integer) As Boolean

        Dim dc As Integer
        Dim success As Boolean

        dc = hDC_BuildGraph_DotGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, _
                 valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        success = hDC_SaveToStream(dc, imgIOstream, imgFormat)

        hDC_Destroy(dc)

        Return success

    End Function

    ''' <summary>
    ''' Builds the bar graph and writes it with hDC_SaveToFile, passing no DPI, so the bitmap keeps
    ''' its own resolution. The extension of imgFileName picks the format as described there, and
    ''' the DC is destroyed afterwards.
    ''' </summary>
    Public Function hDC_BuildGraphFile_BarGraph(ByVal numHorzElements As Integer, _
                                                ByRef horzElementLabels() As String, _
                                                ByVal numVertLines As Integer, _
                                                ByRef vertLineLabels() As String, _
                                                ByVal vertValMAX As Integer, _
                                                ByVal vertValMIN As Integer, _
                                                 ByVal horzNumValsPerElement As Integer, _
                                                 ByRef valColors() As Integer, _
                                                 ByRef valValues() As Double, _
                                                 ByVal imgWidth_Pixels As Integer, _
                                                 ByVal imgHeight_Pixels As Integer, _
                                                 ByVal imgBackColor As Integer, _
                                                 ByRef labelFont As Font, _
                                                  ByVal labelFontColor As Integer, _
                                                   ByVal imgFileName As String, _
                                                   ByVal graphBorderThickness_Pixels As Integer, _
                                                   ByVal graphBorderColor As Integer) As Boolean

        Dim dc As Integer
        Dim success As Boolean

        dc = hDC_BuildGraph_BarGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, _
            valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        success = hDC_SaveToFile(dc, imgFileName)

        hDC_Destroy(dc)

        Return success

    End Function

    ''' <summary>
    ''' File counterpart for the DC that hDC_BuildGraph_BarGraph_3D returns, saved and destroyed the
    ''' same way.
    ''' </summary>
    Public Function hDC_BuildGraphFile_BarGraph_3D(ByVal numHorzElements As Integer, _
                                               ByRef horzElementLabels() As String, _
                                               ByVal numVertLines As Integer, _
                                               ByRef vertLineLabels() As String, _
                                               ByVal vertValMAX As Integer, _
                                               ByVal vertValMIN As Integer, _
                                                ByVal horzNumValsPerElement As Integer, _
                                                ByRef valColors() As Integer, _
                                                ByRef valValues() As Double, _
                                                ByVal imgWidth_Pixels As Integer, _
                                                ByVal imgHeight_Pixels As Integer, _
                                                ByVal imgBackColor As Integer, _
                                                ByRef labelFont As Font, _
                                                 ByVal labelFontColor As Integer, _
                                                  ByVal imgFileName As String, _
                                                  ByVal graphBorderThickness_Pixels As Integer, _
                                                   ByVal graphBorderColor As Integer) As Boolean

        Dim dc As Integer
        Dim success As Boolean

        dc = hDC_BuildGraph_BarGraph_3D(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, _
            valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)

        success = hDC_SaveToFile(dc, imgFileName)

        hDC_Destroy(dc)

        Return success

    End Function


End Module
