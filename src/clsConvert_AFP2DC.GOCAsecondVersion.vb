Option Strict Off
Option Explicit On

Imports System.Math
Partial Friend Class clsConvert_AFP2DC

    ''' <summary>
    ''' Walks the structured fields of one graphics object starting at afpFileOffset and renders the
    ''' GOCA orders found in GAD fields onto a device context returned in retImgDC. It stops at the
    ''' EGR field or when the offset passes afpFileSize. The descriptor fields (OBP, OBD, MGO, GDD)
    ''' only fill local variables: OBD supplies the output size and GDD the window range that every
    ''' drawing order maps from. On return afpFileOffset lies past the last field read, and the
    ''' result is always True.
    ''' </summary>
    Public Function AFP2DC_DrawBGR_2(ByVal afpFileNumber As Integer, ByRef afpFileOffset As Long, ByVal afpFileSize As Long, ByRef retImgDC As Integer) As Boolean
        'Purpose: This function interprets the GOCA instructions of a graphics object until it ends (EGR - hex D3A9BB).

        Dim currFieldOffset As Long
        ' Byte index into the current GAD buffer where the next GOCA order starts; it advances by
        ' each order's reported length.
        Dim nextFieldOffset As Integer

        ' Zero means no output DC exists yet; the first GAD field creates it, so an object with no
        ' GAD field returns 0 here.
        retImgDC = 0

        ' Carries drawing state between orders and across GAD fields: current position and window
        ' range in GDD units, colour, line and pattern settings, arc parameters, and whether an
        ' area or an image is open.
        Dim gocaOBJECT As AFP2DC_GOCAstate

        ' Receives the field identifier from AFPfile_ReadField, which the Select below compares
        ' against the three-byte field codes; lenOBJECT receives the field length.
        Dim lenMAX As Integer
        Dim lenOBJECT As Integer       'length of record sequence
        Dim fieldBYTES() As Byte

        Dim hPen As Integer
        Dim hBrush As Integer
        Dim retGOCA_OrderCODE As Integer
        Dim currGOCAfieldLength As Integer   'current GOCA field length
        Dim fieldDESC As String

        Dim drawBORDER As Boolean
        Dim extendedFLdef As Boolean
        Dim segmentOFFSET As Boolean

        Dim writeGOCAorder As Boolean
        Dim objCOUNT As Integer
        Dim ctr As Integer

        Dim hImgDC As Integer                    'current in-memory image area

        ' Boundary points of the open area, already translated to output pixels; allArrLen counts
        ' the valid entries, which can be fewer than the array size after BAR or EAR resets the
        ' count.
        Dim allX() As Integer                    'array of area boundary points (x-coordinate)
        Dim allY() As Integer                    'array of area boundary points (y-coordinate)
        Dim allArrLen As Integer
        ' Counts LINE and CLINE orders across the whole object; once it reaches 5999, further
        ' lines are read but skipped.
        Dim allNumAbreviations As Integer   'for performance improvement, to track how many lines were drawn.

        Dim nextIND As Integer
        Dim LineStyle As Integer

        Dim numPoints As Integer             'number of points that will be drawn
        Dim iStartX As Integer
        Dim iStartY As Integer
        Dim DX As Integer
        Dim DY As Integer

        Dim imgX As Integer      '  img pos in window coordinates
        Dim imgY As Integer      '
        Dim objWidth As Integer
        Dim objHeight As Integer
        Dim auxA As Integer
        Dim auxB As Integer

        Dim charWIDTH As Double
        Dim charHEIGHT As Double
        Dim arcWIDTH As Double

        Dim rowBUFFER() As Byte

        'object area descriptor values
        Dim areaSizeX As Integer
        Dim areaSizeY As Integer
        Dim objResX As Integer
        Dim objResY As Integer

        'object area position values
        Dim obpXlen As Integer
        Dim obpYlen As Integer
        Dim obpXorgOffset As Integer
        Dim obpYorgOffset As Integer
        Dim obpXorgBase As Integer
        Dim obpYorgBase As Integer
        Dim obpXorgScale As Integer
        Dim obpYorgScale As Integer

        Dim mgoCTRL As Byte

        'graphics data descriptor values
        Dim gddResX As Integer
        Dim gddResY As Integer
        Dim gddLeft As Integer
        Dim gddRight As Integer
        Dim gddBottom As Integer
        Dim gddTop As Integer

        'initialize all variables to defaults
        'offset at start of the graphics object
        currFieldOffset = afpFileOffset
        ' Drawing starts with a 1-pixel black solid pen and a black solid brush, so orders before
        ' any colour order come out black. Every later replacement destroys the old handle first,
        ' and both handles are destroyed after the loop.
        hPen = hPen_CreateSolidPen(1, RGB(&H0, &H0, &H0))
        hBrush = hBrush_CreateSolidBrush(RGB(&H0, &H0, &H0))

        hImgDC = 0
        objCOUNT = 0
        ctr = 0
        fieldDESC = ""

        ' These arrays are reused by every point order as the parser's output and are then
        ' translated in place, so their contents change meaning within one order.
        Dim imgPointX(0) As Integer
        Dim imgPointY(0) As Integer
        rowBUFFER = New Byte(0) {}
        Dim textBUFFER As String = ""

        LineStyle = 0
        allX = New Integer(0) {}
        allY = New Integer(0) {}
        allArrLen = 0
        allNumAbreviations = 0

        ' Pattern symbol 0 and its hatch style are the starting pattern; currAreaFillInside keeps
        ' its default until an SPT order sets it.
        gocaOBJECT.patSymbol = 0
        gocaOBJECT.patHatch = modAFP.AFP_GetGOCApatternTypeAsHatchStyle((gocaOBJECT.patSymbol))

        ' Each pass reads one field header and, for the identifiers handled below, the whole
        ' field; other identifiers are skipped. The offset then advances by lenOBJECT, so each
        ' field is taken to start at afpFileOffset and to be lenOBJECT bytes long.
        Do While afpFileOffset <= afpFileSize
            Call modAFP.AFPfile_ReadField("", afpFileOffset, lenMAX, lenOBJECT, afpFileNumber) 'reads a field from the file.
            Select Case lenMAX
                Case &HD3A9BB 'EGR - End Graphics Object
                    ' Exit Do bypasses the offset step at the bottom of the loop; the step after
                    ' the loop moves past the EGR field instead.
                    Exit Do 'out of the 'While-Do' structure when the end of the graphics object is reached. 19 Dec 1998
                Case &HD3AC6B
                    'OBP - Object Area Position
                    ReDim fieldBYTES(lenOBJECT - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, fieldBYTES)
                    Call modAFP.AFP_GetOBPinfo_Bytes(fieldBYTES, obpXlen, obpYlen, obpXorgOffset, obpYorgOffset, obpXorgBase, obpYorgBase, obpXorgScale, obpYorgScale, 0)
                Case &HD3A66B
                    'OBD - Object Area Descriptor
                    ReDim fieldBYTES(lenOBJECT - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, fieldBYTES)
                    ' areaSizeX and areaSizeY size the output DC and are the pixel range every
                    ' coordinate maps onto, so an OBD field has to come before the first GAD for
                    ' the output to have a size.
                    Call modAFP.AFP_GetOBDinfo_Bytes(fieldBYTES, lenOBJECT, areaSizeX, areaSizeY, objResX, objResY, 0)
                Case &HD3ABBB
                    'MGO - Map Graphics Object
                    ReDim fieldBYTES(lenOBJECT - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, fieldBYTES)
                    Call modAFP.AFP_GetMGOinfo_Bytes(fieldBYTES, lenOBJECT, mgoCTRL)
                Case &HD3A6BB
                    'GDD - Graphics Data Descriptor
                    ReDim fieldBYTES(lenOBJECT - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, fieldBYTES)
                    Call modAFP.AFP_GetGDDinfo_Bytes(fieldBYTES, lenOBJECT, gddResX, gddResY, gddLeft, gddRight, gddBottom, gddTop)
                    ' These bounds become the source range of every Coordinate_Translate call
                    ' below: X values are translated with winLeft/winRight against 0/areaSizeX,
                    ' and Y values with winTop/winBottom against 0/areaSizeY.
                    gocaOBJECT.winLeft = gddLeft
                    gocaOBJECT.winRight = gddRight
                    gocaOBJECT.winTop = gddTop
                    gocaOBJECT.winBottom = gddBottom
                    ' winDPIx also scales line widths in SLW and SFLW, so a GDD must come before
                    ' those orders for widths to be non-zero.
                    gocaOBJECT.winDPIx = gddResX   'resolution
                    gocaOBJECT.winDPIy = gddResY   '
                Case &HD3EEBB
                    'GAD - Graphics Data, holds the GOCA instructions of the graphics object.

                    ReDim fieldBYTES(lenOBJECT - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, fieldBYTES)

                    ' Only the first GAD creates the output DC, white-filled at the OBD size.
                    ' Later GAD fields of the same object draw onto the same DC and keep the state
                    ' from earlier ones, such as current position and colour.
                    If retImgDC = 0 Then
                        'create image destination DC
                        retImgDC = hDC_Create(areaSizeX, areaSizeY, 16, ColorTranslator.ToOle(Color.White))
                    End If

                    ' GOCA orders start at offset 8 of the buffer, or at 9 when the fourth byte is
                    ' 211. The lenOBJECT > 3 test keeps that read inside the buffer for very short
                    ' fields.
                    If lenOBJECT > 3 AndAlso fieldBYTES(3) = 211 Then
                        nextFieldOffset = 9
                    Else
                        nextFieldOffset = 8
                    End If


                    ' Each pass decodes one order. The reader returns the order code and its total
                    ' length, the Select handles the order, and the offset moves on by that
                    ' length. A misreported length therefore throws every later order in the field
                    ' out of step.
                    Do While nextFieldOffset < lenOBJECT


                        Call modAFP.AFPfield_ReadGOCAorder_Bytes(fieldBYTES, nextFieldOffset, retGOCA_OrderCODE, currGOCAfieldLength)

                        writeGOCAorder = modAFP.GOCA_GetOrderExplanation((retGOCA_OrderCODE), "", fieldDESC)

                        Select Case retGOCA_OrderCODE
                            Case &H70 'BSG - Begin Segment
                                ' BSG fills the border and segment flags, but areas take their
                                ' border flag only from BAR below.
                                modAFP.GOCA_GetBSGinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, textBUFFER, drawBORDER, extendedFLdef, segmentOFFSET)
                            Case &H68 'BAR - Begin Area
                                modAFP.GOCA_GetBARinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, drawBORDER)
                                ' Opening an area switches the line, fillet and relative-line
                                ' orders from drawing at once to collecting points into allX/allY.
                                ' EAR draws those points as one polygon, using the border flag
                                ' read here.
                                gocaOBJECT.currAreaActive = True
                                gocaOBJECT.currAreaDrawBorder = drawBORDER
                                nextIND = gocaOBJECT.currColor

                                ' Resetting the count discards points from any earlier area; the
                                ' arrays are resized on the next append.
                                allArrLen = 0

                            Case &HD1 'BIMG - Begin Image
                                ' BIMG gives the image position and size. The position becomes the
                                ' current position, which EIMG later uses as the place to paste
                                ' the image.
                                modAFP.GOCA_GetBIMGinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY, objWidth, objHeight)
                                gocaOBJECT.winCurrPosX = imgX
                                gocaOBJECT.winCurrPosY = imgY
                                gocaOBJECT.imgOriginX = imgX        'used by IMD commands to calculate new scan line positions
                                gocaOBJECT.imgOriginY = imgY        '
                                gocaOBJECT.imgWidth = objWidth
                                gocaOBJECT.imgHeight = objHeight
                                gocaOBJECT.imgCurrPosY = 0          'current distance from the original position down the bitmap

                                gocaOBJECT.currImageActive = True   'all drawing to go into the image design space
                                ' Rows from IMD orders go into this separate DC, sized to the
                                ' image itself, until EIMG copies it onto retImgDC.
                                hImgDC = hDC_Create(gocaOBJECT.imgWidth, gocaOBJECT.imgHeight, 1, RGB(255, 255, 255))

                            Case &H91 'CBIMG - Begin Image at current position
                                ' Here imgX and imgY come back as the image width and height. The
                                ' current position is left unchanged, so EIMG pastes the image
                                ' where it began.
                                modAFP.GOCA_GetCBIMGinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY)
                                gocaOBJECT.imgOriginX = gocaOBJECT.winCurrPosX
                                gocaOBJECT.imgOriginY = gocaOBJECT.winCurrPosY
                                gocaOBJECT.imgWidth = imgX
                                gocaOBJECT.imgHeight = imgY
                                gocaOBJECT.imgCurrPosY = 0             'current distance from the original position down the bitmap
                                gocaOBJECT.currImageActive = True      'all drawing to go into the image design space
                                hImgDC = hDC_Create(gocaOBJECT.imgWidth, gocaOBJECT.imgHeight, 1, RGB(255, 255, 255))

                            Case &HC0 'BOX - Box
                                ' imgX/imgY are one corner and objWidth/objHeight the opposite
                                ' corner, both in window units; they are corners, not a size.
                                modAFP.GOCA_GetBOXinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY, objWidth, objHeight, auxA, auxB)
                                'set to 4 'area corners
                                numPoints = 4

                                ReDim imgPointX(numPoints - 1)
                                ReDim imgPointY(numPoints - 1)
                                imgPointX(0) = Coordinate_Translate(imgX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgPointY(0) = Coordinate_Translate(objHeight, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                imgPointX(1) = Coordinate_Translate(objWidth, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgPointY(1) = Coordinate_Translate(objHeight, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                imgPointX(2) = Coordinate_Translate(objWidth, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgPointY(2) = Coordinate_Translate(imgY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                imgPointX(3) = Coordinate_Translate(imgX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgPointY(3) = Coordinate_Translate(imgY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)

                                ' The translated first corner is passed as the polygon's start
                                ' point alongside the four corner arrays.
                                imgX = Coordinate_Translate(imgX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(imgY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                ' The current position stays in window units and becomes the
                                ' second corner of the box.
                                gocaOBJECT.winCurrPosX = objWidth       'new position - not necessarily where box stops
                                gocaOBJECT.winCurrPosY = objHeight      '               "
                                Call hDC_DrawPolygon(retImgDC, imgX, imgY, imgPointX, imgPointY, numPoints, hPen, hBrush, gocaOBJECT.currAreaDrawBorder, gocaOBJECT.currAreaFillInside)

                            Case &H80 'CBOX - Box at current position
                                modAFP.GOCA_GetCBOXinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, objWidth, objHeight, auxA, auxB)
                                ' CBOX uses the current position as its first corner and otherwise
                                ' matches BOX.
                                imgX = gocaOBJECT.winCurrPosX
                                imgY = gocaOBJECT.winCurrPosY

                                numPoints = 4

                                ReDim imgPointX(numPoints - 1)
                                ReDim imgPointY(numPoints - 1)
                                imgPointX(0) = Coordinate_Translate(imgX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgPointY(0) = Coordinate_Translate(objHeight, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                imgPointX(1) = Coordinate_Translate(objWidth, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgPointY(1) = Coordinate_Translate(objHeight, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                imgPointX(2) = Coordinate_Translate(objWidth, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgPointY(2) = Coordinate_Translate(imgY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                imgPointX(3) = Coordinate_Translate(imgX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgPointY(3) = Coordinate_Translate(imgY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)

                                imgX = Coordinate_Translate(imgX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(imgY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                gocaOBJECT.winCurrPosX = objWidth    'new position - not necessarily where box stops
                                gocaOBJECT.winCurrPosY = objHeight   '               "

                                Call hDC_DrawPolygon(retImgDC, imgX, imgY, imgPointX, imgPointY, numPoints, hPen, hBrush, gocaOBJECT.currAreaDrawBorder, gocaOBJECT.currAreaFillInside)

                            Case &HC3 'CHST - Character String
                                ' CHST, CCHST and COMT only parse their order and overwrite
                                ' textBUFFER; no text is drawn.
                                Call modAFP.GOCA_GetCHSTinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY, textBUFFER)

                            Case &H83  'CCHST - Character String at current position
                                Call modAFP.GOCA_GetCCHSTinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, textBUFFER)

                            Case &H1 'COMT - Comment
                                Call modAFP.GOCA_GetCOMTinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, textBUFFER)

                            Case &H60 'EAR - End Area
                                ' The collected boundary is drawn as one polygon from its first
                                ' point, with the area's border flag and the fill flag set by SPT.
                                ' Colour orders inside an area change currColor without touching
                                ' the brush, so the brush is rebuilt from currColor here and the
                                ' new colour reaches it only after the area closes.
                                Call hDC_DrawPolygon(retImgDC, allX(0), allY(0), allX, allY, allArrLen, hPen, hBrush, gocaOBJECT.currAreaDrawBorder, gocaOBJECT.currAreaFillInside)
                                gocaOBJECT.currAreaActive = False
                                gocaOBJECT.currAreaDrawBorder = False
                                allArrLen = 0
                                hBrush_Destroy((hBrush))
                                hBrush = hBrush_CreateSolidBrush((gocaOBJECT.currColor))

                            Case &H93 'EIMG - End Image
                                gocaOBJECT.currImageActive = False

                                imgX = Coordinate_Translate(gocaOBJECT.winCurrPosX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(gocaOBJECT.winCurrPosY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                objWidth = gocaOBJECT.imgWidth
                                objHeight = gocaOBJECT.imgHeight
                                ' The whole image DC is copied into retImgDC at its own width and
                                ' height, with its top-left corner at the translated current
                                ' position. The image DC is then destroyed and hImgDC is set back
                                ' to 0.
                                Call hDC_CopySection_InTiles(hImgDC, retImgDC, 0, 0, gocaOBJECT.imgWidth - 1, gocaOBJECT.imgHeight - 1, imgX, imgY, objWidth, objHeight, True, True, &H8800C6, -1)
                                Call hDC_Destroy((hImgDC))
                                hImgDC = 0

                            ' ESG and EPROL need no action; their length still advances the
                            ' offset.
                            Case &H71 'ESG - End Segment

                            Case &H3E 'EPROL - End Prolog

                            Case &HC5 'FLT - Fillet
                                ' FLT returns a start point and objWidth further points, all in
                                ' window units.
                                modAFP.GOCA_GetFLTinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY, imgPointX, imgPointY, objWidth)

                                imgX = Coordinate_Translate(imgX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(imgY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                ' The last point is saved untranslated in objHeight/auxA before
                                ' the loop overwrites the arrays with pixel values. That saved
                                ' point becomes the new current position, so the current position
                                ' stays in window units.
                                If objWidth > 0 Then
                                    objHeight = imgPointX(objWidth - 1)
                                    auxA = imgPointY(objWidth - 1)

                                    For ctr = 0 To objWidth - 1
                                        imgPointX(ctr) = Coordinate_Translate(imgPointX(ctr), gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                        imgPointY(ctr) = Coordinate_Translate(imgPointY(ctr), gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                    Next ctr

                                    gocaOBJECT.winCurrPosX = objHeight
                                    gocaOBJECT.winCurrPosY = auxA

                                    'Adds the points to the boundary of the current area
                                    If gocaOBJECT.currAreaActive Then
                                        'fix Jun 1999
                                        ReDim Preserve allX(allArrLen - 1 + objWidth + 1)
                                        ReDim Preserve allY(allArrLen - 1 + objWidth + 1)
                                        ' The upper bound allArrLen + objWidth makes room for the
                                        ' start point plus objWidth points. For example, with
                                        ' allArrLen 4 and 3 points, the arrays grow to 8 entries.
                                        ' The start point goes to index 4, the points to 5..7, and
                                        ' allArrLen becomes 8.
                                        allX(allArrLen) = imgX
                                        allY(allArrLen) = imgY
                                        Array.Copy(imgPointX, 0, allX, allArrLen + 1, objWidth)
                                        Array.Copy(imgPointY, 0, allY, allArrLen + 1, objWidth)
                                        allArrLen = allArrLen + objWidth + 1
                                    Else
                                        ' Outside an area the fillet is drawn at once as a Bézier
                                        ' curve from the start point. currAreaActive is False in
                                        ' this branch, so the fill argument is always False.
                                        Call hDC_DrawPolyBezier(retImgDC, imgX, imgY, imgPointX, imgPointY, objWidth, hPen, hBrush, gocaOBJECT.currAreaDrawBorder, gocaOBJECT.currAreaFillInside And gocaOBJECT.currAreaActive)
                                    End If
                                Else
                                    ' With no further points only the current position moves,
                                    ' taking imgX/imgY as they stand after the translation above.
                                    objHeight = imgX
                                    auxA = imgY

                                    gocaOBJECT.winCurrPosX = objHeight
                                    gocaOBJECT.winCurrPosY = auxA
                                End If
                            Case &H85 'CFLT - Fillet at current position
                                modAFP.GOCA_GetCFLTinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgPointX, imgPointY, objWidth)

                                ' CFLT starts from the translated current position and otherwise
                                ' follows the same steps as FLT.
                                imgX = Coordinate_Translate(gocaOBJECT.winCurrPosX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(gocaOBJECT.winCurrPosY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                objHeight = imgPointX(objWidth - 1)
                                auxA = imgPointY(objWidth - 1)

                                For ctr = 0 To objWidth - 1
                                    imgPointX(ctr) = Coordinate_Translate(imgPointX(ctr), gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                    imgPointY(ctr) = Coordinate_Translate(imgPointY(ctr), gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                Next ctr

                                gocaOBJECT.winCurrPosX = objHeight
                                gocaOBJECT.winCurrPosY = auxA

                                'Adds the points to the boundary of the current area
                                If gocaOBJECT.currAreaActive Then
                                    'fix Jun 1999
                                    ReDim Preserve allX(allArrLen - 1 + objWidth + 1)
                                    ReDim Preserve allY(allArrLen - 1 + objWidth + 1)
                                    allX(allArrLen) = imgX
                                    allY(allArrLen) = imgY
                                    Array.Copy(imgPointX, 0, allX, allArrLen + 1, objWidth)
                                    Array.Copy(imgPointY, 0, allY, allArrLen + 1, objWidth)
                                    allArrLen = allArrLen + objWidth + 1
                                Else
                                    ' currAreaActive is False in this branch, so the fill argument
                                    ' is always False.
                                    Call hDC_DrawPolyBezier(retImgDC, imgX, imgY, imgPointX, imgPointY, objWidth, hPen, hBrush, gocaOBJECT.currAreaDrawBorder,
                                                            gocaOBJECT.currAreaFillInside And gocaOBJECT.currAreaActive)
                                End If
                            Case &HC7 'FARC - Full Arc
                                ' FARC returns a centre point and a multiplier split into a whole
                                ' part in objWidth and a fraction in 256ths in objHeight.
                                modAFP.GOCA_GetFARCinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY, objWidth, objHeight)

                                auxA = imgX
                                auxB = imgY

                                imgX = Coordinate_Translate(imgX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(imgY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)

                                ' The half-axes in pixels come from translating the centre plus
                                ' arcEndMajorX (or arcEndMinorY) times the multiplier, then
                                ' subtracting the translated centre. For example, parts 2 and 128
                                ' give 2 + 128/256 = 2.5, so with arcEndMajorX 40 the X reach is
                                ' 100 window units before translation. The ellipse spans from
                                ' centre minus to centre plus these offsets.
                                DX = Coordinate_Translate(auxA + gocaOBJECT.arcEndMajorX * (objWidth + objHeight / 256), gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX) - imgX
                                DY = Coordinate_Translate(auxB + gocaOBJECT.arcEndMinorY * (objWidth + objHeight / 256), gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY) - imgY
                                Call hDC_DrawEllipseEX(retImgDC, imgX - DX, imgY - DY, imgX + DX, imgY + DY, hPen, hBrush)
                                ' The untranslated centre becomes the current position.
                                gocaOBJECT.winCurrPosX = auxA
                                gocaOBJECT.winCurrPosY = auxB

                            Case &H87 'CFARC - Full Arc at current position
                                modAFP.GOCA_GetCFARCinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, objWidth, objHeight)

                                ' CFARC centres the ellipse on the current position and leaves
                                ' that position unchanged.
                                imgX = gocaOBJECT.winCurrPosX
                                imgY = gocaOBJECT.winCurrPosY
                                imgX = Coordinate_Translate(imgX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(imgY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                DX = Coordinate_Translate(gocaOBJECT.winCurrPosX + gocaOBJECT.arcEndMajorX * (objWidth + objHeight / 256), gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX) - imgX
                                DY = Coordinate_Translate(gocaOBJECT.winCurrPosY + gocaOBJECT.arcEndMinorY * (objWidth + objHeight / 256), gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY) - imgY
                                Call hDC_DrawEllipseEX(retImgDC, imgX - DX, imgY - DY, imgX + DX, imgY + DY, hPen, hBrush)

                            Case &H92 'IMD - Image Data
                                ' IMD returns one scan line's bytes in rowBUFFER and its byte
                                ' count in imgX.
                                modAFP.GOCA_GetIMDinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, rowBUFFER, imgX)

                                'use the object's size if the image has none
                                If gocaOBJECT.imgWidth = 0 Then
                                    gocaOBJECT.imgWidth = areaSizeX
                                End If
                                If gocaOBJECT.imgHeight = 0 Then
                                    gocaOBJECT.imgHeight = areaSizeY
                                End If

                                'copy the scan line bytes into a string buffer
                                If imgX < 0 Then
                                    imgX = 0
                                End If
                                If imgX > rowBUFFER.Length Then
                                    imgX = rowBUFFER.Length
                                End If
                                ' The count is clamped to 0..rowBUFFER.Length, so a count of 10
                                ' with a 6-byte buffer yields a 6-character string. Each byte
                                ' becomes one character through Chr.
                                textBUFFER = Space(imgX)

                                For ctr = 0 To imgX - 1
                                    Mid(textBUFFER, ctr + 1, 1) = Chr(rowBUFFER(ctr))
                                Next ctr

                                imgX = Coordinate_Translate(gocaOBJECT.winCurrPosX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(gocaOBJECT.winCurrPosY + gocaOBJECT.imgCurrPosY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)

                                'colours of the 1 bit pixels
                                ReDim imgPointX(1)
                                ' This is the palette for the 1-bit row: index 0 is white and
                                ' index 1 is colour value 0.
                                imgPointX(0) = RGB(255, 255, 255)
                                imgPointX(1) = 0

                                ' The row is written into the image DC, not retImgDC, at row
                                ' Abs(imgCurrPosY) of an imgWidth by imgHeight bitmap. imgCurrPosY
                                ' then steps by Sign(winBottom - winTop): +1 when winBottom is
                                ' larger, -1 when it is smaller, and 0 when they are equal, in
                                ' which case every row lands on row 0.
                                Call hDC_DrawImageDataS_Raster(hImgDC, textBUFFER, gocaOBJECT.imgWidth, gocaOBJECT.imgHeight, 1, 0, 0 + Abs(gocaOBJECT.imgCurrPosY), 0, imgPointX, 0, ColorTranslator.ToOle(Color.White), False, False)

                                'next scan line to draw
                                gocaOBJECT.imgCurrPosY = gocaOBJECT.imgCurrPosY + (1 * Sign((gocaOBJECT.winBottom - gocaOBJECT.winTop)))

                            Case &HC1 'LINE - Draw line
                                ' LINE returns a start point and objWidth further points, all in
                                ' window units.
                                modAFP.GOCA_GetLINEinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY, imgPointX, imgPointY, objWidth)

                                imgX = Coordinate_Translate(imgX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(imgY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                ' Only the first 5999 LINE/CLINE orders are drawn or collected.
                                ' The counter below counts every order, so later ones are read and
                                ' skipped without moving the current position.
                                If allNumAbreviations < 5999 Then
                                    If objWidth > 0 Then
                                        objHeight = imgPointX(objWidth - 1)
                                        auxA = imgPointY(objWidth - 1)

                                        For ctr = 0 To objWidth - 1
                                            imgPointX(ctr) = Coordinate_Translate(imgPointX(ctr), gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                            imgPointY(ctr) = Coordinate_Translate(imgPointY(ctr), gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                        Next ctr

                                        gocaOBJECT.winCurrPosX = objHeight
                                        gocaOBJECT.winCurrPosY = auxA

                                        'Adds the points to the boundary of the current area
                                        If gocaOBJECT.currAreaActive Then
                                            'fix Jun 1999
                                            ReDim Preserve allX(allArrLen - 1 + objWidth + 1)
                                            ReDim Preserve allY(allArrLen - 1 + objWidth + 1)
                                            allX(allArrLen) = imgX
                                            allY(allArrLen) = imgY
                                            Array.Copy(imgPointX, 0, allX, allArrLen + 1, objWidth)
                                            Array.Copy(imgPointY, 0, allY, allArrLen + 1, objWidth)
                                            allArrLen = allArrLen + objWidth + 1
                                        Else
                                            ' Outside an area the polyline goes through
                                            ' hDC_DrawPolygon from the start point. currAreaActive
                                            ' is False here, so the fill argument is always False.
                                            Call hDC_DrawPolygon(retImgDC, imgX, imgY, imgPointX, imgPointY, objWidth, hPen, hBrush, gocaOBJECT.currAreaDrawBorder, gocaOBJECT.currAreaFillInside And gocaOBJECT.currAreaActive)
                                        End If
                                    Else
                                        objHeight = imgX
                                        auxA = imgY

                                        gocaOBJECT.winCurrPosX = objHeight
                                        gocaOBJECT.winCurrPosY = auxA
                                    End If
                                End If

                                allNumAbreviations = allNumAbreviations + 1

                            Case &H81 'CLINE - Draw line at current position
                                modAFP.GOCA_GetCLINEinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgPointX, imgPointY, objWidth)
                                ' CLINE starts at the translated current position. Its last point
                                ' is read before the cap check, but it becomes the current
                                ' position only while the cap allows drawing.
                                imgX = Coordinate_Translate(gocaOBJECT.winCurrPosX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(gocaOBJECT.winCurrPosY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)

                                objHeight = imgPointX(objWidth - 1)
                                auxA = imgPointY(objWidth - 1)

                                If allNumAbreviations < 5999 Then
                                    For ctr = 0 To objWidth - 1
                                        imgPointX(ctr) = Coordinate_Translate(imgPointX(ctr), gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                        imgPointY(ctr) = Coordinate_Translate(imgPointY(ctr), gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                    Next ctr

                                    gocaOBJECT.winCurrPosX = objHeight
                                    gocaOBJECT.winCurrPosY = auxA

                                    'Adds the points to the boundary of the current area
                                    If gocaOBJECT.currAreaActive Then
                                        'fix Jun 1999
                                        ReDim Preserve allX(allArrLen - 1 + objWidth + 1)
                                        ReDim Preserve allY(allArrLen - 1 + objWidth + 1)
                                        allX(allArrLen) = imgX
                                        allY(allArrLen) = imgY
                                        Array.Copy(imgPointX, 0, allX, allArrLen + 1, objWidth)
                                        Array.Copy(imgPointY, 0, allY, allArrLen + 1, objWidth)
                                        allArrLen = allArrLen + objWidth + 1
                                    Else
                                        Call hDC_DrawPolygon(retImgDC, imgX, imgY, imgPointX, imgPointY, objWidth, hPen, hBrush, gocaOBJECT.currAreaDrawBorder, gocaOBJECT.currAreaFillInside And gocaOBJECT.currAreaActive)
                                    End If
                                End If

                                allNumAbreviations = allNumAbreviations + 1

                            Case &HC2 'MRK - Marker
                                modAFP.GOCA_GetMRKinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgPointX, imgPointY, imgX)

                            Case &H82 'CMRK - Marker at current position
                                modAFP.GOCA_GetCMRKinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgPointX, imgPointY, imgX)

                            Case &H0
                                'NOP - no operation, do nothing
                            Case &HE3 'PARC - Partial Arc
                                modAFP.GOCA_GetPARCinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY, objWidth, objHeight, charWIDTH, charHEIGHT, arcWIDTH)

                            Case &HA3 'CPARC - Partial Arc at current position
                                modAFP.GOCA_GetCPARCinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY, charWIDTH, charHEIGHT, arcWIDTH)

                            Case &HE1 'RLINE - Relative Line
                                ' RLINE returns a start point and objWidth offsets, each relative
                                ' to the point before it.
                                modAFP.GOCA_GetRLINEinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY, imgPointX, imgPointY, objWidth)
                                iStartX = imgX
                                iStartY = imgY
                                imgX = Coordinate_Translate(imgX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(imgY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                objHeight = imgPointX(objWidth - 1)
                                auxA = imgPointY(objWidth - 1)

                                ' Running sums turn the offsets into absolute points. With start
                                ' (100,200) and offsets (10,0) and (0,5), the points are (110,200)
                                ' and (110,205) before translation. The final sum, in window
                                ' units, becomes the current position.
                                For ctr = 0 To objWidth - 1
                                    DX = imgPointX(ctr)
                                    DY = imgPointY(ctr)

                                    imgPointX(ctr) = Coordinate_Translate(imgPointX(ctr) + iStartX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                    imgPointY(ctr) = Coordinate_Translate(imgPointY(ctr) + iStartY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)

                                    iStartX = iStartX + DX
                                    iStartY = iStartY + DY
                                Next ctr
                                gocaOBJECT.winCurrPosX = iStartX
                                gocaOBJECT.winCurrPosY = iStartY

                                'Adds the points to the boundary of the current area
                                If gocaOBJECT.currAreaActive Then
                                    'fix Jun 1999
                                    ReDim Preserve allX(allArrLen - 1 + objWidth + 1)
                                    ReDim Preserve allY(allArrLen - 1 + objWidth + 1)
                                    allX(allArrLen) = imgX
                                    allY(allArrLen) = imgY
                                    Array.Copy(imgPointX, 0, allX, allArrLen + 1, objWidth)
                                    Array.Copy(imgPointY, 0, allY, allArrLen + 1, objWidth)
                                    allArrLen = allArrLen + objWidth + 1
                                Else
                                    Call hDC_DrawPolygon(retImgDC, imgX, imgY, imgPointX, imgPointY, objWidth, hPen, hBrush, gocaOBJECT.currAreaDrawBorder, gocaOBJECT.currAreaFillInside)
                                End If

                            Case &HA1
                                'CRLINE - Relative Line at current position
                                Call modAFP.GOCA_GetCRLINEinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgPointX, imgPointY, objWidth)

                                ' CRLINE works like RLINE but starts from the current position,
                                ' adding each offset to the running sum before translating.
                                imgX = gocaOBJECT.winCurrPosX
                                imgY = gocaOBJECT.winCurrPosY
                                objHeight = imgPointX(objWidth - 1)
                                auxA = imgPointY(objWidth - 1)
                                iStartX = imgX
                                iStartY = imgY
                                imgX = Coordinate_Translate(gocaOBJECT.winCurrPosX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                imgY = Coordinate_Translate(gocaOBJECT.winCurrPosY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)

                                For ctr = 0 To objWidth - 1
                                    iStartX = iStartX + imgPointX(ctr)
                                    iStartY = iStartY + imgPointY(ctr)
                                    imgPointX(ctr) = Coordinate_Translate(iStartX, gocaOBJECT.winLeft, gocaOBJECT.winRight, 0, areaSizeX)
                                    imgPointY(ctr) = Coordinate_Translate(iStartY, gocaOBJECT.winTop, gocaOBJECT.winBottom, 0, areaSizeY)
                                Next ctr
                                gocaOBJECT.winCurrPosX = iStartX
                                gocaOBJECT.winCurrPosY = iStartY

                                'Adds the points to the boundary of the current area
                                If gocaOBJECT.currAreaActive Then
                                    'fix Jun 1999
                                    ReDim Preserve allX(allArrLen - 1 + objWidth + 1)
                                    ReDim Preserve allY(allArrLen - 1 + objWidth + 1)
                                    allX(allArrLen) = imgX
                                    allY(allArrLen) = imgY
                                    Array.Copy(imgPointX, 0, allX, allArrLen + 1, objWidth)
                                    Array.Copy(imgPointY, 0, allY, allArrLen + 1, objWidth)
                                    allArrLen = allArrLen + objWidth + 1
                                Else
                                    Call hDC_DrawPolygon(retImgDC, imgX, imgY, imgPointX, imgPointY, objWidth, hPen, hBrush, gocaOBJECT.currAreaDrawBorder, gocaOBJECT.currAreaFillInside)
                                End If

                            ' Order 4 is accepted without action; its length still advances the
                            ' offset.
                            Case &H4

                            Case &H22 'SAP - Set Arc Parameters
                                ' The four values are stored as arc parameters; FARC and CFARC
                                ' read back only arcEndMajorX and arcEndMinorY.
                                modAFP.GOCA_GetSAPinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY, objWidth, objHeight)
                                gocaOBJECT.arcEndMajorX = imgX
                                gocaOBJECT.arcEndMajorY = objHeight
                                gocaOBJECT.arcEndMinorX = objWidth
                                gocaOBJECT.arcEndMinorY = imgY

                            Case &HD 'SBMX - Set Background Mix
                                ' One mix value from SBMX is applied to all four background mixes;
                                ' SMX below does the same for the foreground mixes.
                                modAFP.GOCA_GetBMXinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)
                                gocaOBJECT.MixTypeCharBG = imgX
                                gocaOBJECT.MixTypeImageBG = imgX
                                gocaOBJECT.MixTypeMarkerBG = imgX
                                gocaOBJECT.MixTypePatternBG = imgX

                            Case &H34 'SCA - Set Character Angle
                                ' The character settings from SCA through SCH are only stored in
                                ' gocaOBJECT; this method draws no text.
                                modAFP.GOCA_GetSCAinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY)
                                gocaOBJECT.charAngleX = imgX
                                gocaOBJECT.charAngleY = imgY

                            Case &H33 'SCC - Set Character Cell
                                modAFP.GOCA_GetSCCinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, charWIDTH, charHEIGHT)
                                gocaOBJECT.charCellWidth = charWIDTH
                                gocaOBJECT.charCellHeight = charHEIGHT

                            Case &H3A 'SCD - Set Character Direction
                                modAFP.GOCA_GetSCDinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)
                                gocaOBJECT.charDirection = imgX

                            Case &H39 'SCR - Set Character Precision
                                modAFP.GOCA_GetSCRinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)
                                gocaOBJECT.charPrecision = imgX

                            Case &H38 'SCS - Set Character Set
                                modAFP.GOCA_GetSCSinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)
                                gocaOBJECT.charCharacterSet = imgX

                            Case &H35 'SCH - Set Character Shear
                                modAFP.GOCA_GetSCHinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY)
                                gocaOBJECT.charShearDivisor = imgX
                                gocaOBJECT.charShearDividend = imgY

                            Case &HA 'SCOL - Set Color
                                modAFP.GOCA_GetSCOLinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, textBUFFER)
                                ' The colour code is converted to RGB. The pen is always rebuilt
                                ' with the current lineType and lineWidth. The brush is rebuilt
                                ' only when no area is open, so an area keeps its brush until EAR
                                ' or SPT.
                                gocaOBJECT.currColor = modAFP.GOCA_ColorCode2ColorRGB(imgX, 0, 0, 0)

                                'Set the object's properties
                                If Not gocaOBJECT.currAreaActive Then
                                    hBrush_Destroy((hBrush))
                                    hBrush = hBrush_CreateSolidBrush((gocaOBJECT.currColor))
                                End If

                                ' The pen takes CInt(lineWidth), so a width set by SLW or SFLW
                                ' reaches the pen only when a colour order or SLT next rebuilds
                                ' it.
                                hPen_Destroy((hPen))
                                LineStyle = modAFP.AFP_GetGOCALineTypeAsGDILineType((gocaOBJECT.lineType)) '0 = Solid line
                                hPen = hPen_Create(CInt(gocaOBJECT.lineWidth), (gocaOBJECT.currColor), LineStyle)

                            Case &H21 'SCP - Set Current Position
                                modAFP.GOCA_GetSCPinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY)
                                ' SCP sets the current position in window units, which all the
                                ' current-position orders start from.
                                gocaOBJECT.winCurrPosX = imgX    'current position
                                gocaOBJECT.winCurrPosY = imgY    '

                            Case &H26 'SECOL - Set Extended Color
                                modAFP.GOCA_GetSECOLinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)

                                ' SECOL goes through the extended colour conversion but otherwise
                                ' follows the same pen and brush rules as SCOL.
                                gocaOBJECT.currColor = modAFP.GOCA_ExtendedColorCode2ColorRGB(imgX, 0, 0, 0)

                                'Set the object's properties
                                If Not gocaOBJECT.currAreaActive Then
                                    hBrush_Destroy((hBrush))
                                    hBrush = hBrush_CreateSolidBrush((gocaOBJECT.currColor))
                                End If

                                hPen_Destroy((hPen))
                                LineStyle = modAFP.AFP_GetGOCALineTypeAsGDILineType((gocaOBJECT.lineType)) '0 = Solid line
                                hPen = hPen_Create(CInt(gocaOBJECT.lineWidth), (gocaOBJECT.currColor), LineStyle)

                            Case &H11 'SFLW - Set Fractional Line Width
                                modAFP.GOCA_GetSFLWinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, charWIDTH)
                                ' Widths convert as 0.01 × winDPIx × value. With winDPIx 1440 and
                                ' a value of 2 the width is 28.8, which CInt rounds to 29 when the
                                ' pen is next rebuilt; the pen is not rebuilt here.
                                gocaOBJECT.lineWidth = (0.01 * gocaOBJECT.winDPIx) * charWIDTH

                            Case &H18 'SLT - Set Line Type
                                modAFP.GOCA_GetSLTinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)
                                ' SLT rebuilds the pen at once with the new style, which also
                                ' picks up any pending width change.
                                gocaOBJECT.lineType = imgX
                                hPen_Destroy((hPen))
                                LineStyle = modAFP.AFP_GetGOCALineTypeAsGDILineType((gocaOBJECT.lineType)) '0 = Solid line
                                hPen = hPen_Create(CInt(gocaOBJECT.lineWidth), (gocaOBJECT.currColor), LineStyle)


                            Case &H19 'SLW - Set Line Width
                                modAFP.GOCA_GetSLWinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)
                                gocaOBJECT.lineWidth = (0.01 * gocaOBJECT.winDPIx) * imgX

                            Case &H37 'SMC - Set Marker Cell
                                modAFP.GOCA_GetSMCinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY)
                                ' Marker cell and precision are only stored; SMS, SMT and SPS
                                ' below only parse their order, and no markers are drawn.
                                gocaOBJECT.markCellWidth = imgX
                                gocaOBJECT.markCellHeight = imgY
                            Case &H3B 'SMP - Set Marker Precision
                                modAFP.GOCA_GetSMPinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)
                                gocaOBJECT.markPrecision = imgX

                            Case &H3C 'SMS - Set Marker Set
                                modAFP.GOCA_GetSMSinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)

                            Case &H29 'SMT - Set Marker Symbol
                                modAFP.GOCA_GetSMTinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)

                            Case &HC 'SMX - Set Mix
                                modAFP.GOCA_GetSMXinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)
                                gocaOBJECT.MixTypeCharFG = imgX
                                gocaOBJECT.MixTypeImageFG = imgX
                                gocaOBJECT.MixTypeMarkerFG = imgX
                                gocaOBJECT.MixTypePatternFG = imgX

                            ' Order &H43 is accepted without action; its length still advances the
                            ' offset.
                            Case &H43

                            Case &H8 'SPS - Set Pattern Set
                                modAFP.GOCA_GetSPSinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)
                            Case &H28 'SPT - Set Pattern Symbol
                                'map the fill style to GDI/Windows Hatch Styles
                                modAFP.GOCA_GetSPTinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX)
                                ' The hatch style is stored, but the brush below is rebuilt as a
                                ' solid brush in currColor whether or not an area is open, so a
                                ' colour set inside an area takes effect here.
                                imgY = modAFP.AFP_GetGOCApatternTypeAsHatchStyle((imgX))
                                gocaOBJECT.patSymbol = imgX
                                gocaOBJECT.patHatch = imgY
                                hBrush_Destroy((hBrush))
                                hBrush = hBrush_CreateSolidBrush((gocaOBJECT.currColor))
                                ' Symbols 15 and 64 turn area filling off, and every other symbol,
                                ' including 16, turns it on. hDC_DrawPolygon receives this flag at
                                ' BOX, CBOX, EAR, RLINE and CRLINE.
                                Select Case (imgX)
                                    Case 15, 64
                                        gocaOBJECT.currAreaFillInside = False
                                    Case 16
                                        gocaOBJECT.currAreaFillInside = True
                                    Case Else
                                        gocaOBJECT.currAreaFillInside = True
                                End Select

                            Case &HB2 'SPCOL - Set Process Color
                                modAFP.GOCA_GetSPCOLinfo_Bytes(fieldBYTES, nextFieldOffset, currGOCAfieldLength, imgX, imgY, objWidth)
                                ' The three components are passed straight to RGB; the pen and
                                ' brush rules match SCOL.
                                gocaOBJECT.currColor = RGB(imgX, imgY, objWidth)


                                'Set the object's properties
                                If Not gocaOBJECT.currAreaActive Then
                                    hBrush_Destroy((hBrush))
                                    hBrush = hBrush_CreateSolidBrush((gocaOBJECT.currColor))
                                End If

                                hPen_Destroy((hPen))
                                LineStyle = modAFP.AFP_GetGOCALineTypeAsGDILineType((gocaOBJECT.lineType)) '0 = Solid line
                                hPen = hPen_Create(CInt(gocaOBJECT.lineWidth), (gocaOBJECT.currColor), LineStyle)

                            Case Else
                                ' An unknown order raises a message box, and processing continues
                                ' past it by its reported length.
                                MsgBox("Unknown GOCA command - " & retGOCA_OrderCODE)

                        End Select

                        nextFieldOffset = nextFieldOffset + currGOCAfieldLength
                    Loop

                    ' objCOUNT counts the GAD fields processed for this object.
                    objCOUNT = objCOUNT + 1

            End Select

            afpFileOffset = afpFileOffset + lenOBJECT
        Loop

        ' After the loop the image DC, brush and pen are destroyed; retImgDC is left for the
        ' caller to use and release.
        Call hDC_Destroy((hImgDC))

        Call hBrush_Destroy((hBrush))

        Call hPen_Destroy((hPen))

        ' Advances the offset past the last field read, which after an EGR is the EGR field
        ' itself.
        afpFileOffset = afpFileOffset + lenOBJECT

        ' The function reports True on every path that reaches here.
        AFP2DC_DrawBGR_2 = True
    End Function


End Class
