Partial Friend Class clsConvert_AFP2DC

    ''' <summary>
    ''' Reads AFP structured fields from the open file, starting at afpFileOffset. Each field's
    ''' length drives how far the offset moves. The drawing orders inside the data fields are
    ''' rendered onto a device context that is created here and handed back in retImgDC. The loop
    ''' runs while the offset is at most afpFileSize, or until the field with identifier
    ''' &amp;HD3A9BB is met. afpFileOffset is left past the consumed fields, and the function
    ''' returns True on every path.
    ''' </summary>
    Function AFP2DC_DrawBGR(ByVal afpFileNumber As Integer, ByRef afpFileOffset As Long, ByVal afpFileSize As Long, ByRef retImgDC As Integer) As Boolean


        ' Zeroing the output handle lets the first data field create the canvas. If no &HD3EEBB
        ' field is read, the caller gets 0 back together with True.
        retImgDC = 0
        ' Declared once outside the field loop, so window bounds, current position, color, line
        ' settings, pattern and the area/image flags carry over from one data field to the next.
        Dim gocaState As AFP2DC_GOCAstate

        Dim BlockType As Integer
        Dim StructType As Integer
        Dim Position As Integer
        Dim parTriplet() As Byte

        Dim parDPIx As Integer
        Dim parDPIy As Integer
        Dim parLeft As Integer
        Dim parRight As Integer
        Dim parTop As Integer
        Dim parBottom As Integer

        Dim parReserved As Integer
        Dim parUnitBase As Integer
        Dim parXscaleSize As Integer
        Dim parYscaleSize As Integer

        ' Holds the off-screen canvas for one image block, between the order that opens it (&HD1
        ' or &H91) and the order that closes it (&H93). Zero otherwise.
        Dim ImgDC As Integer

        Dim ObpVres As Integer
        Dim ObpHres As Integer
        Dim ObpUbase As Integer
        Dim ObpUnits As Integer
        Dim ObdWidth As Integer
        Dim ObdHeight As Integer
        Dim ObdXunits As Integer
        Dim ObdYunits As Integer
        Dim jpcount As Integer

        Dim parobCodingSchemeID As Byte

        Dim svar As Integer

        Dim gocaLen As Integer
        Dim gocaOrder As Integer
        Dim justExit As Boolean

        'tmp vars needed for calc
        Dim tmpX2 As Integer
        Dim tmpY2 As Integer
        Dim tmpX3 As Integer
        Dim tmpY3 As Integer
        Dim fx As Integer
        Dim tmpStr As String = ""
        Dim tmpDbl1, tmpDbl2, tmpDbl3 As Double
        Dim i As Integer

        '-----current areadraw state
        Dim currPen As Integer
        ' currPen and currBrushEx are the pen and brush handles passed to every polygon, Bezier
        ' and ellipse call. Each rebuild destroys the old handle before creating the new one, so
        ' only one of each is alive at a time.
        Dim currBrushEx As Integer

        Dim py As Integer
        Dim px As Integer

        ' The pattern bit string and its colors come from GOCA_GetPatternBitString and are
        ' replayed into every later hatch brush. patBrushBC receives a DC handle from
        ' hBrush_CreateHatchBrush and is released with hDC_Destroy before each rebuild.
        Dim patBrushBits As String
        Dim patBrushBG As Integer
        Dim patBrushFG As Integer
        Dim patBrushBC As Integer

        Dim tmpArrayX(0) As Integer
        Dim tmpArrayY(0) As Integer

        Dim verticesCount As Integer
        ' Vertices collected while an area is open. Line and curve orders append to them, and the
        ' area-end order &H60 draws them as one polygon. verticesCount, not the array length,
        ' tells how many entries are valid.
        Dim verticesArrayX(), verticesArrayY() As Integer
        Dim pointsCount As Integer
        Dim gdiLineType As Integer
        Dim tmpImage() As Byte
        Dim tmpString As String
        ' Counts line orders (&HC1 and &H81). Once it reaches 5999, further line orders are still
        ' counted but nothing more is drawn or collected for them.
        Dim lineDrawPoints As Integer

        Dim parXoffset As Integer
        Dim parYoffset As Integer
        Dim parWidth As Integer
        Dim parHeight As Integer
        Dim parDrawBorder As Boolean
        Dim parSegFlag1 As Boolean
        Dim parSegFlag2 As Boolean

        '----------------------

        Dim afpStartOffset As Long
        afpStartOffset = afpFileOffset
        '
        currPen = modDC.hPen_CreateSolidPen(1, RGB(0, 0, 0))
        currBrushEx = modDC.hBrush_CreateSolidBrush(RGB(0, 0, 0))
        '
        ImgDC = 0
        patBrushBC = 0
        patBrushBits = ""
        jpcount = 0
        i = 0
        tmpString = ""

        ' One-element placeholders keep these arrays non-Nothing before any order fills them.
        tmpImage = New Byte(0) {}

        gdiLineType = 0

        verticesArrayX = New Integer(0) {}
        verticesArrayY = New Integer(0) {}

        verticesCount = 0

        lineDrawPoints = 0

        ' Pattern symbol 0 is the starting pattern. Its hatch style is looked up once here so
        ' brush rebuilds made before any pattern order still have a value to use.
        gocaState.patSymbol = 0
        gocaState.patHatch = modAFP.AFP_GetGOCApatternTypeAsHatchStyle(gocaState.patSymbol)

        ' Outer loop over structured fields. The offset is compared inclusively against
        ' afpFileSize.
        While afpFileOffset <= afpFileSize
            ' Reads the field header. BlockType receives the three-byte identifier tested below,
            ' and StructType the data length used both to size parTriplet and to advance
            ' afpFileOffset at the bottom of the loop.
            modAFP.AFPfile_ReadField("", afpFileOffset, BlockType, StructType, afpFileNumber)
            Select Case BlockType
                Case &HD3A9BB
                    ' Leaving here skips the in-loop advance at the bottom. The addition after the
                    ' loop then steps over this field's data instead.
                    Exit While
                ' Field data is read into a buffer of exactly StructType bytes and decoded by
                ' AFP_GetOBPinfo_Bytes into resolution, scale and unit values.
                Case &HD3AC6B
                    ReDim parTriplet(StructType - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, parTriplet)
                    modAFP.AFP_GetOBPinfo_Bytes(parTriplet, ObpVres, ObpHres, parXscaleSize, parYscaleSize, parReserved, parUnitBase, ObpUbase, ObpUnits, 0)

                ' ObdWidth and ObdHeight from this field size the output canvas. They are also the
                ' pixel range for every Coordinate_Translate call, so this field has to be read
                ' before the first data field.
                Case &HD3A66B

                    ReDim parTriplet(StructType - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, parTriplet)
                    modAFP.AFP_GetOBDinfo_Bytes(parTriplet, StructType, ObdWidth, ObdHeight, ObdXunits, ObdYunits, 0)

                ' Only the coding scheme byte is taken from this field.
                Case &HD3ABBB
                    ReDim parTriplet(StructType - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, parTriplet)
                    modAFP.AFP_GetMGOinfo_Bytes(parTriplet, StructType, parobCodingSchemeID)
                ' The four bounds from this field become the window range that every order
                ' coordinate is mapped from. winDPIx also scales line widths in &H11 and &H19.
                Case &HD3A6BB
                    ReDim parTriplet(StructType - 1)
                    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, parTriplet)
                    modAFP.AFP_GetGDDinfo_Bytes(parTriplet, StructType, parDPIx, parDPIy, parLeft, parRight, parBottom, parTop)

                    gocaState.winLeft = parLeft
                    gocaState.winRight = parRight
                    gocaState.winTop = parTop
                    gocaState.winBottom = parBottom

                    gocaState.winDPIx = parDPIx
                    gocaState.winDPIy = parDPIy
                Case &HD3EEBB
                    'Begin Image Content

                    ReDim parTriplet(StructType - 1)
                    ' The whole data field is buffered; the drawing orders are then walked inside
                    ' the buffer by byte position.
                    modFileAPI.FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, parTriplet)

                    ' The canvas is created only once per call, sized ObdWidth by ObdHeight with a
                    ' white background. Later data fields keep drawing onto the same canvas.
                    If retImgDC = 0 Then
                        retImgDC = modDC.hDC_Create(ObdWidth, ObdHeight, 16, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White))
                    End If

                    ' Sets where the orders start in the buffer. It is 9 when the buffer has more
                    ' than 3 bytes and its fourth byte is &HD3, and 8 in every other case.
                    If parTriplet.Length > 3 AndAlso parTriplet(3) = &HD3 Then
                        fx = 9
                    Else
                        fx = 8
                    End If

                    Position = fx
                    ' Walks the orders until Position reaches the field length. Each pass parses
                    ' one order at Position and then moves ahead by that order's gocaLen.
                    Do While Position < StructType
                        ' Returns the order code and its total byte length, measured from
                        ' Position. Each Get…info_Bytes call below parses at that same Position.
                        modAFP.AFPfield_ReadGOCAorder_Bytes(parTriplet, Position, gocaOrder, gocaLen)
                        justExit = modAFP.GOCA_GetOrderExplanation(gocaOrder, "", tmpString)


                        Select Case gocaOrder

                            ' Parsed into tmpStr and the border/segment flags; nothing is drawn
                            ' and no state changes.
                            Case &H70
                                '0070
                                modAFP.GOCA_GetBSGinfo_Bytes(parTriplet, Position, gocaLen, tmpStr, parDrawBorder, parSegFlag1, parSegFlag2)

                            ' Opens an area. From here until &H60, line, curve and relative-line
                            ' orders add vertices instead of drawing, and the area's border flag
                            ' is saved for the final polygon.
                            Case &H68
                                '0068
                                modAFP.GOCA_GetBARinfo_Bytes(parTriplet, Position, gocaLen, parDrawBorder)

                                gocaState.currAreaActive = True
                                gocaState.currAreaDrawBorder = parDrawBorder
                                svar = gocaState.currColor
                                verticesCount = 0


                            ' Starts an image block at an explicit window position. The current
                            ' position and the image origin are both set there, and the row cursor
                            ' resets to 0 so &H92 rows fill from the top.
                            Case &HD1
                                '00d1
                                modAFP.GOCA_GetBIMGinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset, parWidth, parHeight)
                                gocaState.winCurrPosX = parXoffset : gocaState.winCurrPosY = parYoffset

                                gocaState.imgOriginX = parXoffset : gocaState.imgOriginY = parYoffset
                                gocaState.imgWidth = parWidth : gocaState.imgHeight = parHeight
                                gocaState.imgCurrPosY = 0

                                gocaState.currImageActive = True

                                ' The image canvas is exactly imgWidth by imgHeight with a white
                                ' background. It passes 1 where the page canvas passes 16.
                                ImgDC = modDC.hDC_Create(gocaState.imgWidth, gocaState.imgHeight, 1, RGB(&HFF, &HFF, &HFF))

                            ' Same as &HD1, but the block is anchored at the current position. The
                            ' two values parsed into parXoffset and parYoffset are used as the
                            ' image width and height.
                            Case &H91
                                modAFP.GOCA_GetCBIMGinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset)
                                gocaState.imgOriginX = gocaState.winCurrPosX : gocaState.imgOriginY = gocaState.winCurrPosY
                                gocaState.imgWidth = parXoffset : gocaState.imgHeight = parYoffset

                                gocaState.imgCurrPosY = 0
                                gocaState.currImageActive = True

                                ImgDC = modDC.hDC_Create(gocaState.imgWidth, gocaState.imgHeight, 1, RGB(&HFF, &HFF, &HFF))

                            ' Builds a four-corner polygon. Corner 0 is (parXoffset, parHeight),
                            ' corner 1 is (parWidth, parHeight), corner 2 is (parWidth,
                            ' parYoffset) and corner 3 is (parXoffset, parYoffset). Every
                            ' coordinate is translated from the window range to canvas pixels.
                            Case &HC0
                                '00c0
                                modAFP.GOCA_GetBOXinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset, parWidth, parHeight, tmpX3, tmpY3)

                                pointsCount = 4
                                tmpArrayX = New Integer(pointsCount - 1) {}
                                tmpArrayY = New Integer(pointsCount - 1) {}
                                tmpArrayX(0) = modDC.Coordinate_Translate(parXoffset, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                tmpArrayY(0) = modDC.Coordinate_Translate(parHeight, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                tmpArrayX(1) = modDC.Coordinate_Translate(parWidth, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                tmpArrayY(1) = modDC.Coordinate_Translate(parHeight, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                tmpArrayX(2) = modDC.Coordinate_Translate(parWidth, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                tmpArrayY(2) = modDC.Coordinate_Translate(parYoffset, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                tmpArrayX(3) = modDC.Coordinate_Translate(parXoffset, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                tmpArrayY(3) = modDC.Coordinate_Translate(parYoffset, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)


                                ' The translated (parXoffset, parYoffset) is passed separately as
                                ' the polygon start point. It is the same point as corner 3.
                                parXoffset = modDC.Coordinate_Translate(parXoffset, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(parYoffset, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)


                                ' The current position is kept in untranslated window units at the
                                ' (parWidth, parHeight) corner. Later current-position orders
                                ' translate it themselves.
                                gocaState.winCurrPosX = parWidth : gocaState.winCurrPosY = parHeight
                                modDC.hDC_DrawPolygon(retImgDC, parXoffset, parYoffset, tmpArrayX, tmpArrayY, pointsCount, currPen, currBrushEx, gocaState.currAreaDrawBorder, gocaState.currAreaFillInside)


                            ' Same polygon as &HC0, but the (parXoffset, parYoffset) corner comes
                            ' from the current position, so only the opposite corner is read from
                            ' the order.
                            Case &H80

                                modAFP.GOCA_GetCBOXinfo_Bytes(parTriplet, Position, gocaLen, parWidth, parHeight, tmpX3, tmpY3)

                                parXoffset = gocaState.winCurrPosX
                                parYoffset = gocaState.winCurrPosY

                                pointsCount = 4
                                tmpArrayX = New Integer(pointsCount - 1) {}
                                tmpArrayY = New Integer(pointsCount - 1) {}
                                tmpArrayX(0) = modDC.Coordinate_Translate(parXoffset, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                tmpArrayY(0) = modDC.Coordinate_Translate(parHeight, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                tmpArrayX(1) = modDC.Coordinate_Translate(parWidth, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                tmpArrayY(1) = modDC.Coordinate_Translate(parHeight, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                tmpArrayX(2) = modDC.Coordinate_Translate(parWidth, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                tmpArrayY(2) = modDC.Coordinate_Translate(parYoffset, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                tmpArrayX(3) = modDC.Coordinate_Translate(parXoffset, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                tmpArrayY(3) = modDC.Coordinate_Translate(parYoffset, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)


                                parXoffset = modDC.Coordinate_Translate(parXoffset, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(parYoffset, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)


                                gocaState.winCurrPosX = parWidth : gocaState.winCurrPosY = parHeight
                                modDC.hDC_DrawPolygon(retImgDC, parXoffset, parYoffset, tmpArrayX, tmpArrayY, pointsCount, currPen, currBrushEx, gocaState.currAreaDrawBorder, gocaState.currAreaFillInside)

                            ' The three character-string orders (&HC3, &H83, &H1) are parsed into
                            ' tmpStr only. The gocaLen step below skips them without drawing.
                            Case &HC3
                                modAFP.GOCA_GetCHSTinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset, tmpStr)
                            Case &H83
                                modAFP.GOCA_GetCCHSTinfo_Bytes(parTriplet, Position, gocaLen, tmpStr)
                            Case &H1
                                modAFP.GOCA_GetCOMTinfo_Bytes(parTriplet, Position, gocaLen, tmpStr)

                            ' Closes the area. The collected vertices are drawn as one polygon,
                            ' starting at vertex 0, with the border and fill flags in effect now.
                            Case &H60
                                '0060
                                modDC.hDC_DrawPolygon(retImgDC, verticesArrayX(0), verticesArrayY(0), verticesArrayX, verticesArrayY, verticesCount, currPen, currBrushEx, gocaState.currAreaDrawBorder, gocaState.currAreaFillInside)

                                gocaState.currAreaActive = False
                                gocaState.currAreaDrawBorder = False
                                verticesCount = 0

                                ' Color orders do not rebuild the brush while an area is open.
                                ' Rebuilding it here applies a color chosen inside the area to
                                ' shapes drawn after it.
                                modDC.hDC_Destroy(patBrushBC)
                                modDC.hBrush_Destroy(currBrushEx)

                                currBrushEx = modDC.hBrush_CreateHatchBrush(gocaState.currColor, gocaState.patHatch, patBrushBits, patBrushBG, patBrushFG, patBrushBC)

                            ' Closes the image block. The image canvas is copied onto the page
                            ' canvas at the translated current position, at its own width and
                            ' height, using raster op &HCC0020 (SRCCOPY).
                            Case &H93
                                gocaState.currImageActive = False
                                parXoffset = modDC.Coordinate_Translate(gocaState.winCurrPosX, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(gocaState.winCurrPosY, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)
                                parWidth = gocaState.imgWidth : parHeight = gocaState.imgHeight

                                modDC.hDC_CopySection_InTiles(ImgDC, retImgDC, _
                                                           0, 0, gocaState.imgWidth - 1, gocaState.imgHeight - 1, _
                                                           parXoffset, parYoffset, parWidth, parHeight, True, True, &HCC0020, -1) 'SRCCOPY

                                ' Zeroing the handle after destroying it means the next image
                                ' block starts with a fresh canvas.
                                modDC.hDC_Destroy(ImgDC)
                                ImgDC = 0
                            ' &H71 and &H3E have no case body. Only the gocaLen step below moves
                            ' past them.
                            Case &H71
                            Case &H3E
                            ' The parsed curve has a start point and parWidth control points. The
                            ' last control point becomes the new current position, kept in window
                            ' units.
                            Case &HC5
                                '00c5
                                modAFP.GOCA_GetFLTinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset, tmpArrayX, tmpArrayY, parWidth)
                                parXoffset = modDC.Coordinate_Translate(parXoffset, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(parYoffset, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                ' With zero points, nothing is drawn or stored, and only the
                                ' current position moves to the start point.
                                If parWidth > 0 Then

                                    parHeight = tmpArrayX(parWidth - 1)
                                    tmpX3 = tmpArrayY(parWidth - 1)
                                    For i = 0 To parWidth - 1
                                        tmpArrayX(i) = modDC.Coordinate_Translate(tmpArrayX(i), gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                        tmpArrayY(i) = modDC.Coordinate_Translate(tmpArrayY(i), gocaState.winTop, gocaState.winBottom, 0, ObdHeight)
                                    Next

                                    gocaState.winCurrPosX = parHeight : gocaState.winCurrPosY = tmpX3

                                    If (gocaState.currAreaActive) Then
                                        ' This grows the arrays to verticesCount + parWidth + 1
                                        ' entries: the start point plus every point. For example,
                                        ' with 4 stored vertices and 3 points, the upper bound
                                        ' becomes 7 and verticesCount ends at 8.
                                        ReDim Preserve verticesArrayX(verticesCount - 1 + parWidth + 1) 'below we skip first point
                                        ReDim Preserve verticesArrayY(verticesCount - 1 + parWidth + 1)

                                        verticesArrayX(verticesCount) = parXoffset
                                        verticesArrayY(verticesCount) = parYoffset
                                        Array.Copy(tmpArrayX, 0, verticesArrayX, verticesCount + 1, parWidth)
                                        Array.Copy(tmpArrayY, 0, verticesArrayY, verticesCount + 1, parWidth)
                                        verticesCount = verticesCount + parWidth + 1
                                    Else
                                        ' This branch runs only when no area is open, so the fill
                                        ' argument (FillInside And currAreaActive) is False here.
                                        ' The Bezier is drawn unfilled.
                                        modDC.hDC_DrawPolyBezier(retImgDC, parXoffset, parYoffset, tmpArrayX, tmpArrayY, parWidth, currPen, currBrushEx, gocaState.currAreaDrawBorder, gocaState.currAreaFillInside And gocaState.currAreaActive)
                                    End If

                                Else
                                    parHeight = parXoffset : tmpX3 = parYoffset
                                    gocaState.winCurrPosX = parHeight : gocaState.winCurrPosY = tmpX3
                                End If

                            ' Same as &HC5, but it starts at the current position. The count check
                            ' leaves the order without effect when parWidth is not 1 through the
                            ' array lengths.
                            Case &H85
                                modAFP.GOCA_GetCFLTinfo_Bytes(parTriplet, Position, gocaLen, tmpArrayX, tmpArrayY, parWidth)
                                If parWidth <= 0 OrElse parWidth > tmpArrayX.Length OrElse parWidth > tmpArrayY.Length Then Exit Select

                                parXoffset = modDC.Coordinate_Translate(gocaState.winCurrPosX, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(gocaState.winCurrPosY, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                parHeight = tmpArrayX(parWidth - 1)
                                tmpX3 = tmpArrayY(parWidth - 1)
                                For i = 0 To parWidth - 1
                                    tmpArrayX(i) = modDC.Coordinate_Translate(tmpArrayX(i), gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                    tmpArrayY(i) = modDC.Coordinate_Translate(tmpArrayY(i), gocaState.winTop, gocaState.winBottom, 0, ObdHeight)
                                Next
                                gocaState.winCurrPosX = parHeight : gocaState.winCurrPosY = tmpX3

                                If (gocaState.currAreaActive) Then
                                    ReDim Preserve verticesArrayX(verticesCount - 1 + parWidth + 1)
                                    ReDim Preserve verticesArrayY(verticesCount - 1 + parWidth + 1)
                                    verticesArrayX(verticesCount) = parXoffset
                                    verticesArrayY(verticesCount) = parYoffset
                                    Array.Copy(tmpArrayX, 0, verticesArrayX, verticesCount + 1, parWidth)
                                    Array.Copy(tmpArrayY, 0, verticesArrayY, verticesCount + 1, parWidth)
                                    verticesCount = verticesCount + parWidth + 1
                                Else
                                    modDC.hDC_DrawPolyBezier(retImgDC, parXoffset, parYoffset, tmpArrayX, tmpArrayY, parWidth, currPen, currBrushEx, gocaState.currAreaDrawBorder, gocaState.currAreaFillInside And gocaState.currAreaActive)
                                End If

                            ' Draws an ellipse centred on the parsed point. Its radii are the
                            ' center shifted by arcEndMajorX (for x) and arcEndMinorY (for y)
                            ' times (parWidth + parHeight / 256), then translated and measured
                            ' back from the translated center.
                            Case &HC7

                                modAFP.GOCA_GetFARCinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset, parWidth, parHeight)

                                tmpX3 = parXoffset
                                tmpY3 = parYoffset


                                parXoffset = modDC.Coordinate_Translate(parXoffset, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(parYoffset, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                ' For example, with parWidth 10, parHeight 128 and arcEndMajorX 2,
                                ' the multiplier is 10.5 and the x edge sits 21 window units from
                                ' the center. tmpX2 is that distance in pixels.
                                tmpX2 = modDC.Coordinate_Translate(tmpX3 + gocaState.arcEndMajorX * (parWidth + parHeight / 256), gocaState.winLeft, gocaState.winRight, 0, ObdWidth) - parXoffset
                                tmpY2 = modDC.Coordinate_Translate(tmpY3 + gocaState.arcEndMinorY * (parWidth + parHeight / 256), gocaState.winTop, gocaState.winBottom, 0, ObdHeight) - parYoffset
                                modDC.hDC_DrawEllipseEX(retImgDC, (parXoffset - tmpX2), (parYoffset - tmpY2), (parXoffset + tmpX2), (parYoffset + tmpY2), currPen, currBrushEx)

                                ' Once the ellipse is drawn, the current position is the
                                ' untranslated center.
                                gocaState.winCurrPosX = tmpX3 : gocaState.winCurrPosY = tmpY3

                            ' Same ellipse as &HC7, centred on the current position. The current
                            ' position is not changed afterwards.
                            Case &H87

                                modAFP.GOCA_GetCFARCinfo_Bytes(parTriplet, Position, gocaLen, parWidth, parHeight)

                                parXoffset = gocaState.winCurrPosX
                                parYoffset = gocaState.winCurrPosY


                                parXoffset = modDC.Coordinate_Translate(parXoffset, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(parYoffset, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)


                                tmpX2 = modDC.Coordinate_Translate(gocaState.winCurrPosX + gocaState.arcEndMajorX * (parWidth + parHeight / 256), gocaState.winLeft, gocaState.winRight, 0, ObdWidth) - parXoffset
                                tmpY2 = modDC.Coordinate_Translate(gocaState.winCurrPosY + gocaState.arcEndMinorY * (parWidth + parHeight / 256), gocaState.winTop, gocaState.winBottom, 0, ObdHeight) - parYoffset
                                modDC.hDC_DrawEllipseEX(retImgDC, (parXoffset - tmpX2), (parYoffset - tmpY2), (parXoffset + tmpX2), (parYoffset + tmpY2), currPen, currBrushEx)

                            ' Supplies one row of image data to the open image canvas. parXoffset
                            ' receives the byte count of the row.
                            Case &H92

                                modAFP.GOCA_GetIMDinfo_Bytes(parTriplet, Position, gocaLen, tmpImage, parXoffset)

                                ' When no image size was set, the object area size is used so the
                                ' raster call still has dimensions.
                                If gocaState.imgWidth = 0 Then
                                    gocaState.imgWidth = ObdWidth
                                End If
                                If gocaState.imgHeight = 0 Then
                                    gocaState.imgHeight = ObdHeight
                                End If

                                ' Clamps the byte count to 0 through the buffer length. A count of
                                ' 10 with a 6-byte buffer copies 6 bytes, and a negative count
                                ' copies none.
                                parXoffset = Math.Max(0, Math.Min(parXoffset, tmpImage.Length))
                                tmpStr = Space(parXoffset)
                                For i = 0 To parXoffset - 1
                                    Mid(tmpStr, i + 1, 1) = Chr(tmpImage(i))
                                Next
                                parXoffset = modDC.Coordinate_Translate(gocaState.winCurrPosX, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(gocaState.winCurrPosY + gocaState.imgCurrPosY, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)
                                ' Two-entry color table for the raster call: white first, then 0.
                                ReDim tmpArrayX(1)
                                tmpArrayX(0) = RGB(&HFF, &HFF, &HFF)
                                tmpArrayX(1) = 0

                                ' The row is written at row index Abs(imgCurrPosY) inside the
                                ' image canvas. The page canvas is untouched until &H93 copies the
                                ' block over.
                                modDC.hDC_DrawImageDataS_Raster(ImgDC, tmpStr, gocaState.imgWidth, gocaState.imgHeight, _
                                                      1, 0, 0 + Math.Abs(gocaState.imgCurrPosY), 0, tmpArrayX, 0, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.White), False, False)

                                ' The row cursor moves by the sign of winBottom - winTop. With
                                ' winTop 1000 and winBottom 0 it goes 0, -1, -2, and Abs above
                                ' still yields rows 0, 1, 2.
                                gocaState.imgCurrPosY = gocaState.imgCurrPosY + (1 * Math.Sign(gocaState.winBottom - gocaState.winTop))

                            ' Polyline from an explicit start point through parWidth points. The
                            ' last point becomes the current position in window units.
                            Case &HC1

                                modAFP.GOCA_GetLINEinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset, tmpArrayX, tmpArrayY, parWidth)

                                parXoffset = modDC.Coordinate_Translate(parXoffset, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(parYoffset, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                ' After 5999 line orders, this one is only counted. The current
                                ' position is left where it was.
                                If lineDrawPoints < 5999 Then

                                    If parWidth > 0 Then

                                        parHeight = tmpArrayX(parWidth - 1)
                                        tmpX3 = tmpArrayY(parWidth - 1)
                                        For i = 0 To parWidth - 1
                                            tmpArrayX(i) = modDC.Coordinate_Translate(tmpArrayX(i), gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                            tmpArrayY(i) = modDC.Coordinate_Translate(tmpArrayY(i), gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                        Next

                                        gocaState.winCurrPosX = parHeight : gocaState.winCurrPosY = tmpX3

                                        ' Inside an area, the start point and every point are
                                        ' appended, so consecutive segments form one outline for
                                        ' &H60.
                                        If (gocaState.currAreaActive) Then

                                            ReDim Preserve verticesArrayX(verticesCount - 1 + parWidth + 1)
                                            ReDim Preserve verticesArrayY(verticesCount - 1 + parWidth + 1)
                                            verticesArrayX(verticesCount) = parXoffset
                                            verticesArrayY(verticesCount) = parYoffset
                                            Array.Copy(tmpArrayX, 0, verticesArrayX, verticesCount + 1, parWidth)
                                            Array.Copy(tmpArrayY, 0, verticesArrayY, verticesCount + 1, parWidth)
                                            verticesCount = verticesCount + parWidth + 1
                                        Else

                                            modDC.hDC_DrawPolygon(retImgDC, parXoffset, parYoffset, tmpArrayX, tmpArrayY, parWidth, currPen, currBrushEx, gocaState.currAreaDrawBorder, gocaState.currAreaFillInside And gocaState.currAreaActive)
                                        End If


                                    Else
                                        ' With zero points, only the current position moves, to
                                        ' the start point. The start point has already been
                                        ' translated at this stage.
                                        parHeight = parXoffset : tmpX3 = parYoffset
                                        gocaState.winCurrPosX = parHeight : gocaState.winCurrPosY = tmpX3
                                    End If

                                End If
                                lineDrawPoints = lineDrawPoints + 1

                            ' Polyline from the current position. Orders whose count is outside 1
                            ' through the array lengths are skipped entirely, including the
                            ' counter increment below.
                            Case &H81

                                modAFP.GOCA_GetCLINEinfo_Bytes(parTriplet, Position, gocaLen, tmpArrayX, tmpArrayY, parWidth)
                                If parWidth <= 0 OrElse parWidth > tmpArrayX.Length OrElse parWidth > tmpArrayY.Length Then Exit Select

                                parXoffset = modDC.Coordinate_Translate(gocaState.winCurrPosX, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(gocaState.winCurrPosY, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                parHeight = tmpArrayX(parWidth - 1)
                                tmpX3 = tmpArrayY(parWidth - 1)

                                ' With the cap reached, the last point is still read but the
                                ' current position is not updated.
                                If lineDrawPoints < 5999 Then

                                    For i = 0 To parWidth - 1
                                        tmpArrayX(i) = modDC.Coordinate_Translate(tmpArrayX(i), gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                        tmpArrayY(i) = modDC.Coordinate_Translate(tmpArrayY(i), gocaState.winTop, gocaState.winBottom, 0, ObdHeight)
                                    Next

                                    gocaState.winCurrPosX = parHeight : gocaState.winCurrPosY = tmpX3
                                    If gocaState.currAreaActive Then
                                        ReDim Preserve verticesArrayX(verticesCount - 1 + parWidth + 1)
                                        ReDim Preserve verticesArrayY(verticesCount - 1 + parWidth + 1)
                                        verticesArrayX(verticesCount) = parXoffset
                                        verticesArrayY(verticesCount) = parYoffset
                                        Array.Copy(tmpArrayX, 0, verticesArrayX, verticesCount + 1, parWidth)
                                        Array.Copy(tmpArrayY, 0, verticesArrayY, verticesCount + 1, parWidth)
                                        verticesCount = verticesCount + parWidth + 1
                                    Else
                                        modDC.hDC_DrawPolygon(retImgDC, parXoffset, parYoffset, tmpArrayX, tmpArrayY, parWidth, currPen, currBrushEx, gocaState.currAreaDrawBorder, gocaState.currAreaFillInside And gocaState.currAreaActive)
                                    End If

                                End If
                                lineDrawPoints = lineDrawPoints + 1

                            ' Marker orders (&HC2, &H82) are parsed into the temporary arrays
                            ' only; no marker is drawn.
                            Case &HC2

                                modAFP.GOCA_GetMRKinfo_Bytes(parTriplet, Position, gocaLen, tmpArrayX, tmpArrayY, parXoffset)

                            Case &H82
                                modAFP.GOCA_GetCMRKinfo_Bytes(parTriplet, Position, gocaLen, tmpArrayX, tmpArrayY, parXoffset)


                            ' &H0 has no case body. &HE3 and &HA3 are parsed into their values,
                            ' but nothing is drawn and no state changes.
                            Case &H0
                            Case &HE3


                                modAFP.GOCA_GetPARCinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset, parWidth, parHeight, tmpDbl1, tmpDbl2, tmpDbl3)
                            Case &HA3

                                modAFP.GOCA_GetCPARCinfo_Bytes(parTriplet, Position, gocaLen, parWidth, parHeight, tmpDbl1, tmpDbl2, tmpDbl3)

                            ' Each parsed pair is a step relative to the previous point, beginning
                            ' at the explicit start point. Each point is the running total,
                            ' translated.
                            Case &HE1

                                modAFP.GOCA_GetRLINEinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset, tmpArrayX, tmpArrayY, parWidth)
                                If parWidth <= 0 OrElse parWidth > tmpArrayX.Length OrElse parWidth > tmpArrayY.Length Then Exit Select

                                tmpX2 = parXoffset : tmpY2 = parYoffset

                                parXoffset = modDC.Coordinate_Translate(parXoffset, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(parYoffset, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                parHeight = tmpArrayX(parWidth - 1)
                                tmpX3 = tmpArrayY(parWidth - 1)

                                ' For example, with start (100, 50) and steps (10, 0) and (0, 20),
                                ' the points are (110, 50) and (110, 70). The current position
                                ' ends at (110, 70).
                                For i = 0 To parWidth - 1
                                    px = tmpArrayX(i) : py = tmpArrayY(i)
                                    tmpArrayX(i) = modDC.Coordinate_Translate(tmpArrayX(i) + tmpX2, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                    tmpArrayY(i) = modDC.Coordinate_Translate(tmpArrayY(i) + tmpY2, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)
                                    tmpX2 = tmpX2 + px : tmpY2 = tmpY2 + py
                                Next

                                ' The current position becomes the running total in window units.
                                ' parHeight and tmpX3 are not used for it here.
                                gocaState.winCurrPosX = tmpX2 : gocaState.winCurrPosY = tmpY2

                                If gocaState.currAreaActive Then

                                    ReDim Preserve verticesArrayX(verticesCount - 1 + parWidth + 1)
                                    ReDim Preserve verticesArrayY(verticesCount - 1 + parWidth + 1)
                                    verticesArrayX(verticesCount) = parXoffset
                                    verticesArrayY(verticesCount) = parYoffset
                                    Array.Copy(tmpArrayX, 0, verticesArrayX, verticesCount + 1, parWidth)
                                    Array.Copy(tmpArrayY, 0, verticesArrayY, verticesCount + 1, parWidth)
                                    verticesCount = verticesCount + parWidth + 1
                                Else
                                    modDC.hDC_DrawPolygon(retImgDC, parXoffset, parYoffset, tmpArrayX, tmpArrayY, parWidth, currPen, currBrushEx, gocaState.currAreaDrawBorder, gocaState.currAreaFillInside)
                                End If
                            ' Relative polyline from the current position. The steps are added
                            ' before each point is translated, which gives the same running-total
                            ' points as &HE1.
                            Case &HA1

                                modAFP.GOCA_GetCRLINEinfo_Bytes(parTriplet, Position, gocaLen, tmpArrayX, tmpArrayY, parWidth)
                                If parWidth <= 0 OrElse parWidth > tmpArrayX.Length OrElse parWidth > tmpArrayY.Length Then Exit Select

                                parXoffset = gocaState.winCurrPosX
                                parYoffset = gocaState.winCurrPosY

                                parHeight = tmpArrayX(parWidth - 1)
                                tmpX3 = tmpArrayY(parWidth - 1)


                                tmpX2 = parXoffset : tmpY2 = parYoffset
                                parXoffset = modDC.Coordinate_Translate(gocaState.winCurrPosX, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                parYoffset = modDC.Coordinate_Translate(gocaState.winCurrPosY, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)

                                For i = 0 To parWidth - 1
                                    tmpX2 = tmpX2 + tmpArrayX(i) : tmpY2 = tmpY2 + tmpArrayY(i)
                                    tmpArrayX(i) = modDC.Coordinate_Translate(tmpX2, gocaState.winLeft, gocaState.winRight, 0, ObdWidth)
                                    tmpArrayY(i) = modDC.Coordinate_Translate(tmpY2, gocaState.winTop, gocaState.winBottom, 0, ObdHeight)
                                Next

                                gocaState.winCurrPosX = tmpX2
                                gocaState.winCurrPosY = tmpY2

                                If (gocaState.currAreaActive) Then
                                    ReDim Preserve verticesArrayX(verticesCount - 1 + parWidth + 1)
                                    ReDim Preserve verticesArrayY(verticesCount - 1 + parWidth + 1)
                                    verticesArrayX(verticesCount) = parXoffset
                                    verticesArrayY(verticesCount) = parYoffset
                                    Array.Copy(tmpArrayX, 0, verticesArrayX, verticesCount + 1, parWidth)
                                    Array.Copy(tmpArrayY, 0, verticesArrayY, verticesCount + 1, parWidth)
                                    verticesCount = verticesCount + parWidth + 1
                                Else
                                    modDC.hDC_DrawPolygon(retImgDC, parXoffset, parYoffset, tmpArrayX, tmpArrayY, parWidth, currPen, currBrushEx, gocaState.currAreaDrawBorder, gocaState.currAreaFillInside)
                                End If

                            ' &H4 has no case body. Only the gocaLen step below moves past it.
                            Case &H4

                            ' Stores four arc values in gocaState. Of these, only arcEndMajorX and
                            ' arcEndMinorY feed the ellipse radii in &HC7 and &H87.
                            Case &H22
                                modAFP.GOCA_GetSAPinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset, parWidth, parHeight)

                                gocaState.arcEndMajorX = parXoffset
                                gocaState.arcEndMajorY = parHeight
                                gocaState.arcEndMinorX = parWidth
                                gocaState.arcEndMinorY = parYoffset

                            ' The single parsed mix value is copied to all four background mix
                            ' fields.
                            Case &HD
                                modAFP.GOCA_GetBMXinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                                gocaState.MixTypeCharBG = parXoffset
                                gocaState.MixTypeImageBG = parXoffset
                                gocaState.MixTypeMarkerBG = parXoffset
                                gocaState.MixTypePatternBG = parXoffset


                            ' The character orders (&H34, &H33, &H3A, &H39, &H38, &H35) only
                            ' record their values in gocaState for later orders.
                            Case &H34
                                modAFP.GOCA_GetSCAinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset)
                                gocaState.charAngleX = parXoffset
                                gocaState.charAngleY = parYoffset


                            Case &H33
                                modAFP.GOCA_GetSCCinfo_Bytes(parTriplet, Position, gocaLen, tmpDbl1, tmpDbl2)
                                gocaState.charCellWidth = tmpDbl1
                                gocaState.charCellHeight = tmpDbl2

                            Case &H3A
                                modAFP.GOCA_GetSCDinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                                gocaState.charDirection = parXoffset


                            Case &H39
                                modAFP.GOCA_GetSCRinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                                gocaState.charPrecision = parXoffset

                            Case &H38
                                modAFP.GOCA_GetSCSinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                                gocaState.charCharacterSet = parXoffset

                            Case &H35
                                modAFP.GOCA_GetSCHinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset)
                                gocaState.charShearDivisor = parXoffset
                                gocaState.charShearDividend = parYoffset


                            ' Sets the current color from a color code. Both the brush and the pen
                            ' then follow it, each under its own rule below.
                            Case &HA
                                modAFP.GOCA_GetSCOLinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, tmpStr)
                                gocaState.currColor = modAFP.GOCA_ColorCode2ColorRGB(parXoffset, 0, 0, 0)
                                ' While an area is open, the brush keeps the color it had when the
                                ' area began. &H60 rebuilds it afterwards with whatever color is
                                ' current then.
                                If (gocaState.currAreaActive = False) Then
                                    'delete currently active pen/brush and loads new
                                    modDC.hDC_Destroy(patBrushBC)
                                    modDC.hBrush_Destroy(currBrushEx)

                                    currBrushEx = modDC.hBrush_CreateHatchBrush(gocaState.currColor, gocaState.patHatch, patBrushBits, patBrushBG, patBrushFG, patBrushBC)
                                End If

                                'delete currently active pen/brush and loads new
                                modDC.hPen_Destroy(currPen)
                                ' The pen is rebuilt on every color change, even inside an area.
                                ' Line width is rounded by CInt, and the stored line type is
                                ' mapped to a GDI style.
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(gocaState.lineType)
                                currPen = modDC.hPen_Create(CInt(gocaState.lineWidth), gocaState.currColor, gdiLineType)

                            ' Moves the current position, in window units, for the
                            ' current-position orders that follow.
                            Case &H21
                                modAFP.GOCA_GetSCPinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset)
                                gocaState.winCurrPosX = parXoffset
                                gocaState.winCurrPosY = parYoffset

                            ' Same pen and brush handling as &HA, but the color is decoded with
                            ' GOCA_ExtendedColorCode2ColorRGB.
                            Case &H26
                                modAFP.GOCA_GetSECOLinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                                gocaState.currColor = modAFP.GOCA_ExtendedColorCode2ColorRGB(parXoffset, 0, 0, 0)
                                If (gocaState.currAreaActive = False) Then
                                    'delete currently active pen/brush and loads new
                                    modDC.hDC_Destroy(patBrushBC)
                                    modDC.hBrush_Destroy(currBrushEx)
                                    currBrushEx = modDC.hBrush_CreateHatchBrush(gocaState.currColor, gocaState.patHatch, patBrushBits, patBrushBG, patBrushFG, patBrushBC)
                                End If

                                'delete currently active pen/brush and loads new
                                modDC.hPen_Destroy(currPen)
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(gocaState.lineType)
                                currPen = modDC.hPen_Create(CInt(gocaState.lineWidth), gocaState.currColor, gdiLineType)

                            ' Width is 0.01 × winDPIx × value. With winDPIx 240 and value 2, that
                            ' gives 4.8, which CInt rounds to 5 at the next pen rebuild. The pen
                            ' is not rebuilt here; only a later color or line type order applies
                            ' the new width.
                            Case &H11
                                modAFP.GOCA_GetSFLWinfo_Bytes(parTriplet, Position, gocaLen, tmpDbl1)
                                gocaState.lineWidth = 0.01 * gocaState.winDPIx * tmpDbl1

                            ' Stores the line type and rebuilds the pen right away with the
                            ' current width and color.
                            Case &H18
                                modAFP.GOCA_GetSLTinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                                gocaState.lineType = parXoffset

                                'delete currently active pen/brush and loads new
                                modDC.hPen_Destroy(currPen)
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(gocaState.lineType)
                                currPen = modDC.hPen_Create(CInt(gocaState.lineWidth), gocaState.currColor, gdiLineType)
                            ' Same width formula as &H11, but the value is an integer. The pen is
                            ' again left unchanged until the next rebuild.
                            Case &H19
                                modAFP.GOCA_GetSLWinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                                gocaState.lineWidth = 0.01 * gocaState.winDPIx * parXoffset

                            ' The marker settings are stored (&H37, &H3B) or only parsed (&H3C,
                            ' &H29). No marker drawing reads them here.
                            Case &H37
                                modAFP.GOCA_GetSMCinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset)
                                gocaState.markCellWidth = parXoffset
                                gocaState.markCellHeight = parYoffset

                            Case &H3B
                                modAFP.GOCA_GetSMPinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                                gocaState.markPrecision = parXoffset

                            Case &H3C
                                modAFP.GOCA_GetSMSinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                            Case &H29
                                modAFP.GOCA_GetSMTinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                            ' The single parsed mix value is copied to all four foreground mix
                            ' fields.
                            Case &HC
                                modAFP.GOCA_GetSMXinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                                gocaState.MixTypeCharFG = parXoffset
                                gocaState.MixTypeImageFG = parXoffset
                                gocaState.MixTypeMarkerFG = parXoffset
                                gocaState.MixTypePatternFG = parXoffset


                            ' &H43 has no case body. &H8 is parsed and its value is not used.
                            Case &H43

                            Case &H8
                                modAFP.GOCA_GetSPSinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)

                            ' Changes the fill pattern. The hatch style and bit string are both
                            ' taken from the pattern symbol, the symbol and hatch are saved, and
                            ' the brush is rebuilt at once, even inside an area.
                            Case &H28

                                modAFP.GOCA_GetSPTinfo_Bytes(parTriplet, Position, gocaLen, parXoffset)
                                parYoffset = modAFP.AFP_GetGOCApatternTypeAsHatchStyle(parXoffset)
                                patBrushBits = modAFP.GOCA_GetPatternBitString(parXoffset, patBrushBG, patBrushFG)

                                'save state
                                gocaState.patSymbol = parXoffset
                                gocaState.patHatch = parYoffset

                                modDC.hDC_Destroy(patBrushBC)
                                modDC.hBrush_Destroy(currBrushEx)

                                ' Symbols 15 and 64 turn filling off and store -1 as the symbol,
                                ' but patHatch keeps the style looked up from the parsed value.
                                ' For example, symbol 64 gives FillInside False, so polygons are
                                ' outlined only.
                                If (gocaState.patSymbol = 15 Or gocaState.patSymbol = 64) Then
                                    gocaState.patSymbol = -1
                                    gocaState.currAreaFillInside = False
                                Else
                                    gocaState.currAreaFillInside = True
                                End If

                                currBrushEx = modDC.hBrush_CreateHatchBrush(gocaState.currColor, gocaState.patHatch, patBrushBits, patBrushBG, patBrushFG, patBrushBC)

                            ' Sets the current color from three parsed components passed to RGB.
                            ' The brush and pen are then handled as for &HA.
                            Case &HB2
                                modAFP.GOCA_GetSPCOLinfo_Bytes(parTriplet, Position, gocaLen, parXoffset, parYoffset, parWidth)
                                gocaState.currColor = RGB(parXoffset, parYoffset, parWidth)

                                If (gocaState.currAreaActive = False) Then
                                    'delete currently active pen/brush and loads new
                                    modDC.hDC_Destroy(patBrushBC)
                                    modDC.hBrush_Destroy(currBrushEx)

                                    currBrushEx = modDC.hBrush_CreateHatchBrush(gocaState.currColor, gocaState.patHatch, patBrushBits, patBrushBG, patBrushFG, patBrushBC)
                                End If

                                'delete currently active pen/brush and loads new
                                modDC.hPen_Destroy(currPen)
                                gdiLineType = modAFP.AFP_GetGOCALineTypeAsGDILineType(gocaState.lineType)
                                currPen = modDC.hPen_Create(CInt(gocaState.lineWidth), gocaState.currColor, gdiLineType)


                            Case Else
                                ' An unlisted order code shows a message box naming it. Parsing
                                ' then continues at the next order, using the length already read.
                                MsgBox("Unknown GOCA command - " & gocaOrder)

                        End Select
                        ' A zero or negative length would leave Position unchanged and loop
                        ' forever, so the rest of this field's orders are abandoned instead.
                        If gocaLen <= 0 Then Exit Do
                        Position = Position + gocaLen
                    Loop

                    'End Image Content
                    jpcount = jpcount + 1
            End Select

            ' Moves past the field data just handled. Fields with identifiers not listed above are
            ' skipped the same way.
            afpFileOffset = afpFileOffset + StructType

        End While

        ' Releases the leftover image canvas, pattern DC, brush and pen. retImgDC is not released,
        ' because the caller receives it.
        modDC.hDC_Destroy(ImgDC)
        modDC.hDC_Destroy(patBrushBC)
        modDC.hBrush_Destroy(currBrushEx)

        modDC.hPen_Destroy(currPen)


        ' This second advance steps past the data of the last field read. When the loop ended
        ' through Exit While, that field is the end field.
        afpFileOffset = afpFileOffset + StructType

        Return True

    End Function


End Class
