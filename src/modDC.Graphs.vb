' Draws grouped values as a gradient bar graph, a stepped 3D bar graph or a dot graph onto a new
' 24-bit hDC surface, and can save a graph straight to an image file. Each builder follows the
' same steps: it measures the labels to size the margins, computes the plot box, draws the axis
' labels and gridlines, then the values, then repaints the margins and border over any overflow,
' and last writes the element labels under the box. Values arrive in one flat array, element by
' element, with horzNumValsPerElement values each, and valColors is indexed by position within an
' element. The builders return the live surface, so whoever calls them must pass it to
' hDC_Destroy, as the file wrappers do. The Double-to-Integer assignments throughout rely on
' Option Strict Off.
Option Strict Off
Option Explicit On

Partial Module modDC
#Region "graphing"
#Region "General Graph Members"
    ''' <summary>
    ''' Builds the dot graph on a fresh surface, saves it under imgFileName and returns what
    ''' hDC_SaveToFile reports. hDC_Destroy runs after the save whatever its result, so the surface
    ''' does not outlive the call unless an exception escapes.
    ''' </summary>
    Public Function hDC_BuildGraphFile_DotGraph(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As Font, ByVal labelFontColor As Integer, ByVal imgFileName As String, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Boolean
        Dim hDC As Integer
        hDC = hDC_BuildGraph_DotGraph(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)
        hDC_BuildGraphFile_DotGraph = hDC_SaveToFile(hDC, imgFileName, 0, 0)
        Call hDC_Destroy(hDC)
    End Function
    ''' <summary>
    ''' Gradient bar counterpart of the dot-graph file wrapper: build, save, destroy, and return the
    ''' save result.
    ''' </summary>
    Public Function hDC_BuildGraphFile_BarGraph_Gradient(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As Font, ByVal labelFontColor As Integer, ByVal imgFileName As String, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Boolean
        Dim hDC As Integer
        hDC = hDC_BuildGraph_BarGraph_Gradient(numHorzElements, horzElementLabels, numVertLines, vertLineLabels, vertValMAX, vertValMIN, horzNumValsPerElement, valColors, valValues, imgWidth_Pixels, imgHeight_Pixels, imgBackColor, labelFont, labelFontColor, graphBorderThickness_Pixels, graphBorderColor)
        hDC_BuildGraphFile_BarGraph_Gradient = hDC_SaveToFile(hDC, imgFileName, 0, 0)
        Call hDC_Destroy(hDC)
    End Function
    ''' <summary>
    ''' Expects horzElementLabels to hold numHorzElements entries, vertLineLabels numVertLines
    ''' entries, valColors horzNumValsPerElement entries and valValues numHorzElements *
    ''' horzNumValsPerElement entries, and needs vertValMAX to differ from vertValMIN because the
    ''' value scale divides by their difference.
    ''' </summary>
    Public Function hDC_BuildGraph_BarGraph_Gradient(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As Font, ByVal labelFontColor As Integer, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Integer
        Dim hDC As Integer
        Dim horzPerElemSpacing As Double
        Dim i As Integer
        Dim horzNumVals As Integer
        Dim vertLine1 As Integer
        Dim horzLine1 As Integer
        Dim horzLineSpacing As Integer
        Dim vertLineSpacing As Integer
        Dim valIndex As Integer
        Dim graphHorzThickness As Integer
        Dim graphVertThickness As Integer
        Dim gridLineThickness As Integer
        Dim doDegugClr As Boolean = False
        Dim tmpClr As Integer
        Dim valHeight As Double
        Dim vertTextWidth As Integer
        Dim vertTextHeight As Integer
        Dim horzTextWidth As Integer
        Dim horzTextHeight As Integer
        Dim horzMaxTextWidth As Integer
        Dim horzMaxTextHeight As Integer
        Dim vertMaxTextWidth As Integer
        Dim vertMaxTextHeight As Integer
        Dim valueColor As Integer
        Dim valueNumber As Integer
        Dim valueHeight As Double
        Dim vertLineCounter As Integer
        Dim tmpVertLineValueSpacing As Double
        Dim tmpVertBottom As Double
        Dim tmpHorzLine As Double


        ' Every later draw call paints onto this surface, which is returned to the caller still
        ' open.
        hDC = hDC_Create(imgWidth_Pixels, imgHeight_Pixels, 24, imgBackColor)
        ' The parentheses around vertTextWidth pass a copy, so only the height of "W" is written
        ' back, into horzTextHeight.
        Call TTF_GetTextDimensions("W", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, (vertTextWidth), horzTextHeight)
        horzMaxTextWidth = 0
        horzMaxTextHeight = 0
        vertMaxTextWidth = 0
        vertMaxTextHeight = 0
        ' The tallest element label sets the height of both the top margin and the label row under
        ' the box.
        For i = 0 To numHorzElements - 1
            Call TTF_GetTextDimensions(horzElementLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, horzTextWidth, horzTextHeight)
            If horzTextWidth > horzMaxTextWidth Then horzMaxTextWidth = horzTextWidth
            If horzTextHeight > horzMaxTextHeight Then horzMaxTextHeight = horzTextHeight
        Next i
        ' The widest axis label sets the left margin.
        For i = 0 To numVertLines - 1
            Call TTF_GetTextDimensions(vertLineLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            If vertTextWidth > vertMaxTextWidth Then vertMaxTextWidth = vertTextWidth
            If vertTextHeight > vertMaxTextHeight Then vertMaxTextHeight = vertTextHeight
        Next i

        ' With no axis labels, the margin is sized from the min and max numbers instead, because
        ' those two are the only labels drawn below. The first call writes straight into the max
        ' variables, which are still 0 here since the loop above did not run.
        If numVertLines = 0 Then
            Call TTF_GetTextDimensions(vertValMIN, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertMaxTextWidth, vertMaxTextHeight)
            Call TTF_GetTextDimensions(vertValMAX, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            If vertTextWidth > vertMaxTextWidth Then vertMaxTextWidth = vertTextWidth
            If vertTextHeight > vertMaxTextHeight Then vertMaxTextHeight = vertTextHeight
        End If
        ' When there are no element labels, the axis label height is used so the top and bottom
        ' margins still leave room for text.
        If horzMaxTextHeight = 0 Then horzMaxTextHeight = vertMaxTextHeight
        horzTextHeight = horzMaxTextHeight
        ' Worked layout for a 400x300 image, 20 px text, a 50 px widest axis label and a 2 px
        ' border: the box is 300 - 40 = 260 high and 400 - 60 = 340 wide, so it spans x 60..399
        ' and y 20..279.
        graphVertThickness = imgHeight_Pixels - horzMaxTextHeight * 2
        graphHorzThickness = imgWidth_Pixels - vertMaxTextWidth * 1.2
        ' Continuing the example: the plot interior starts at x 62, and its bottom row is
        ' horzLine1 = 260 - 2 - 1 + 20 = 277.
        vertLine1 = imgWidth_Pixels - graphHorzThickness + graphBorderThickness_Pixels
        horzLine1 = graphVertThickness - graphBorderThickness_Pixels - 1 + horzTextHeight
        ' The interior is 340 - 4 = 336 px wide and 260 - 4 = 256 px high, the box less a border
        ' on each side.
        horzLineSpacing = graphHorzThickness - (graphBorderThickness_Pixels * 2)
        vertLineSpacing = graphVertThickness - (graphBorderThickness_Pixels * 2)
        ' Each element gets one slot per value plus one gap slot. With 3 elements of 2 values, 336
        ' / 9 = 37.33 px per slot, kept as a Double so positions don't drift from rounding.
        horzPerElemSpacing = horzLineSpacing / ((horzNumValsPerElement + 1) * numHorzElements)
        horzNumVals = numHorzElements * horzNumValsPerElement
        ' At this point tmpVertBottom is the left edge of the box (x 60 in the example), the right
        ' edge that axis labels are aligned against. It is reused later as the x of each bar.
        tmpVertBottom = vertLine1 - graphBorderThickness_Pixels
        tmpHorzLine = horzLine1
        ' Vertical gap between labelled lines. For example, 256 px over 5 lines gives 64, placing
        ' them at y 277, 213, 149, 85 and 21. With numVertLines of 0 the negative result is never
        ' used, because the loop does not run and the fallback below recomputes it.
        tmpVertLineValueSpacing = (vertLineSpacing - 0) / (numVertLines - 1)
        ' Assigning to Integer rounds half to even: a 3 px border gives 2, a 5 px border gives 2,
        ' and a 1 px border gives 0, which the next line raises to 1.
        gridLineThickness = graphBorderThickness_Pixels / 2
        If gridLineThickness < 1 Then gridLineThickness = 1

        ' Labels go from the bottom up, so vertLineLabels(0) sits at the baseline and the last one
        ' at the top of the interior.
        For vertLineCounter = 0 To numVertLines - 1
            ' Measuring the label with an extra "z" makes the right-aligned text end one "z" width
            ' short of the box edge, leaving a gap.
            Call TTF_GetTextDimensions(vertLineLabels(vertLineCounter) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            ' Subtracting half the text height centres the label vertically on its line.
            Call hDC_DrawText(hDC, vertLineLabels(vertLineCounter), tmpVertBottom - vertTextWidth, tmpHorzLine - (vertTextHeight / 2), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            ' The first and last lines coincide with the bottom and top borders that are painted
            ' later, so only the inner lines get a gridline.
            If (vertLineCounter <> 0) And (vertLineCounter <> numVertLines - 1) Then
                Call hDC_DrawLine(hDC, vertLine1 - 1, tmpHorzLine, vertLine1 + horzLineSpacing - 1, tmpHorzLine, gridLineThickness, graphBorderColor)
            End If
            tmpHorzLine = tmpHorzLine - tmpVertLineValueSpacing
        Next vertLineCounter

        ' Without axis labels, only vertValMIN at the baseline and vertValMAX at the top of the
        ' interior are written, one full interior height apart, and no gridlines are drawn.
        If numVertLines = 0 Then
            numVertLines = 2
            tmpVertLineValueSpacing = (vertLineSpacing - 0) / (numVertLines - 1)
            Call TTF_GetTextDimensions(vertValMIN & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            Call hDC_DrawText(hDC, vertValMIN, tmpVertBottom - vertTextWidth, tmpHorzLine - (vertTextHeight / 2), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            tmpHorzLine = tmpHorzLine - tmpVertLineValueSpacing
            Call TTF_GetTextDimensions(vertValMAX & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            Call hDC_DrawText(hDC, vertValMAX, tmpVertBottom - vertTextWidth, tmpHorzLine - (vertTextHeight / 2), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            tmpHorzLine = tmpHorzLine - tmpVertLineValueSpacing
        End If


        'start drawing values ********************************
        'get the 0 value
        valHeight = horzLine1 + (vertLineSpacing * (vertValMIN / (vertValMAX - vertValMIN)))

        ' valHeight, computed just above, is the y of value 0. With min -50, max 150 and a 256 px
        ' interior it is 277 + 256 * (-50 / 200) = 213. The first bar starts half a slot inside
        ' the interior.
        tmpVertBottom = vertLine1 + horzPerElemSpacing / 2
        ' valValues is read element-major: value k of element e is at index e *
        ' horzNumValsPerElement + k.
        For valueNumber = 0 To horzNumVals - 1
            '**************************************
            'draw each of the vertical lines
            '**************************************
            'get the color for the line
            valIndex = valueNumber Mod horzNumValsPerElement
            ' The same colour is used for a given position in every element, so each series keeps
            ' one colour across the graph.
            valueColor = valColors(valIndex)
            'get the height for the value
            valueHeight = valValues(valueNumber) - vertValMIN
            ' Bar height in pixels above the baseline. With a value of 100 in the example, 150 /
            ' 200 * 256 = 192, so the top lands at y 277 - 192 = 85.
            tmpHorzLine = CInt(valueHeight / (vertValMAX - vertValMIN) * vertLineSpacing)
            ' Values at or below vertValMIN, and values of exactly 0, draw nothing. Other bars run
            ' from the zero line to their own height, so a negative value above the minimum spans
            ' downward from y 213.
            If (valueHeight > 0) And (valValues(valueNumber) <> 0) Then
                ' Adds 70 percent of 255 to each channel. Pure blue becomes 178, 178, 255, because
                ' 178.5 rounds to even and the blue channel is clamped, so most colours start the
                ' gradient near white.
                tmpClr = Color_Long_MakeLighter(valueColor, 70)
                ' The bar is one pixel narrower than its slot, which leaves a one-pixel gap
                ' between neighbouring bars of the same element.
                Call hDC_DrawGradientRect(hDC, tmpClr, valueColor, False, True, tmpVertBottom, valHeight, tmpVertBottom + horzPerElemSpacing - 1, horzLine1 - tmpHorzLine)
            End If


            '**************************************
            'increment the increment
            '**************************************
            tmpVertBottom = tmpVertBottom + horzPerElemSpacing
            ' After the last value of an element, one more slot is skipped to form the gap between
            ' elements. With the half-slot start, this leaves half a slot of margin at both ends
            ' of the interior.
            If valIndex = horzNumValsPerElement - 1 Then
                tmpVertBottom = tmpVertBottom + horzPerElemSpacing
            End If
        Next valueNumber
        ' The frame is painted after the values on purpose. This band repaints the top margin in
        ' the background colour down to the bottom of the top border, erasing any bar that reached
        ' above the box.
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, 0, imgWidth_Pixels - 1, graphBorderThickness_Pixels - 1 + horzTextHeight, imgBackColor, False)
        ' Top border band, starting where the top margin ends.
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, horzTextHeight, imgWidth_Pixels - 1, graphBorderThickness_Pixels - 1 + horzTextHeight, graphBorderColor, False)
        ' Left border, running the full height of the box.
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, horzTextHeight, imgWidth_Pixels - graphHorzThickness + graphBorderThickness_Pixels - 1, graphVertThickness - 1 + horzTextHeight, graphBorderColor, False)
        ' Repaints everything from the bottom border to the bottom of the image in the background
        ' colour. This hides bar parts below the baseline, for example when vertValMIN is above 0
        ' and the zero line falls under the box. It also clears the label row, so the element
        ' labels must be drawn after it.
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, graphVertThickness - graphBorderThickness_Pixels + horzTextHeight, imgWidth_Pixels - 1, imgHeight_Pixels, imgBackColor, False)
        ' Bottom border band, painted over the area that was just cleared.
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, graphVertThickness - graphBorderThickness_Pixels + horzTextHeight, imgWidth_Pixels - 1, graphVertThickness - 1 + horzTextHeight, graphBorderColor, False)
        ' Right border, the width of the border at the right edge of the image.
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphBorderThickness_Pixels, horzTextHeight, imgWidth_Pixels - 1, graphVertThickness - 1 + horzTextHeight, graphBorderColor, False)

        ' Each element label starts at the left edge of its element's first bar and then steps one
        ' whole element, values plus gap, to the right.
        tmpVertBottom = vertLine1 + horzPerElemSpacing / 2
        For valueNumber = 0 To numHorzElements - 1
            ' vertLineSpacing + 2 * border + horzTextHeight equals graphVertThickness +
            ' horzTextHeight, the first row below the box (y 280 in the example).
            Call hDC_DrawText(hDC, horzElementLabels(valueNumber), tmpVertBottom, vertLineSpacing + graphBorderThickness_Pixels * 2 + horzTextHeight, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            tmpVertBottom = tmpVertBottom + horzPerElemSpacing * (horzNumValsPerElement + 1)
        Next valueNumber
        ' The surface is returned open, and the caller is responsible for destroying it.
        hDC_BuildGraph_BarGraph_Gradient = hDC
    End Function

    ''' <summary>
    ''' Uses the same margins, gridlines, frame and labels as the gradient builder, but draws each
    ''' bar as a flat front face with a stack of shifted copies behind it that suggests depth.
    ''' </summary>
    Public Function hDC_BuildGraph_BarGraph_3D(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As Font, ByVal labelFontColor As Integer, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Integer
        Dim hDC As Integer
        Dim horzPerElemSpacing As Double
        Dim i As Integer
        Dim horzNumVals As Integer
        Dim vertLine1 As Integer
        Dim horzLine1 As Integer
        Dim horzLineSpacing As Integer
        Dim vertLineSpacing As Integer
        Dim valIndex As Integer
        Dim graphHorzThickness As Integer
        Dim graphVertThickness As Integer
        Dim gridLineThickness As Integer
        Dim doDegugClr As Boolean = False
        Dim valHeight As Double
        Dim vertTextWidth As Integer
        Dim vertTextHeight As Integer
        Dim horzTextWidth As Integer
        Dim horzTextHeight As Integer
        Dim horzMaxTextWidth As Integer
        Dim horzMaxTextHeight As Integer
        Dim vertMaxTextWidth As Integer
        Dim vertMaxTextHeight As Integer
        Dim valueColor As Integer
        Dim valueNumber As Integer
        Dim valueHeight As Double
        Dim vertLineCounter As Integer
        Dim tmpVertLineValueSpacing As Double
        Dim tmpVertBottom As Double
        Dim tmpHorzLine As Double


        hDC = hDC_Create(imgWidth_Pixels, imgHeight_Pixels, 24, imgBackColor)
        Call TTF_GetTextDimensions("W", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, (vertTextWidth), horzTextHeight)
        horzMaxTextWidth = 0
        horzMaxTextHeight = 0
        vertMaxTextWidth = 0
        vertMaxTextHeight = 0
        For i = 0 To numHorzElements - 1
            Call TTF_GetTextDimensions(horzElementLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, horzTextWidth, horzTextHeight)
            If horzTextWidth > horzMaxTextWidth Then horzMaxTextWidth = horzTextWidth
            If horzTextHeight > horzMaxTextHeight Then horzMaxTextHeight = horzTextHeight
        Next i
        For i = 0 To numVertLines - 1
            Call TTF_GetTextDimensions(vertLineLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            If vertTextWidth > vertMaxTextWidth Then vertMaxTextWidth = vertTextWidth
            If vertTextHeight > vertMaxTextHeight Then vertMaxTextHeight = vertTextHeight
        Next i
        If numVertLines = 0 Then
            Call TTF_GetTextDimensions(vertValMIN, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertMaxTextWidth, vertMaxTextHeight)
            Call TTF_GetTextDimensions(vertValMAX, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            If vertTextWidth > vertMaxTextWidth Then vertMaxTextWidth = vertTextWidth
            If vertTextHeight > vertMaxTextHeight Then vertMaxTextHeight = vertTextHeight
        End If
        If horzMaxTextHeight = 0 Then horzMaxTextHeight = vertMaxTextHeight
        horzTextHeight = horzMaxTextHeight
        graphVertThickness = imgHeight_Pixels - horzMaxTextHeight * 2
        ' A second example: in a 200 px wide image with a 30 px widest axis label, 30 * 1.2 = 36
        ' px goes to the left margin and the box is 164 px wide.
        graphHorzThickness = imgWidth_Pixels - vertMaxTextWidth * 1.2
        vertLine1 = imgWidth_Pixels - graphHorzThickness + graphBorderThickness_Pixels
        horzLine1 = graphVertThickness - graphBorderThickness_Pixels - 1 + horzTextHeight
        horzLineSpacing = graphHorzThickness - (graphBorderThickness_Pixels * 2)
        vertLineSpacing = graphVertThickness - (graphBorderThickness_Pixels * 2)
        horzPerElemSpacing = horzLineSpacing / ((horzNumValsPerElement + 1) * numHorzElements)
        horzNumVals = numHorzElements * horzNumValsPerElement
        tmpVertBottom = vertLine1 - graphBorderThickness_Pixels
        tmpHorzLine = horzLine1
        ' With a single labelled line the divisor is 0, and Double division gives infinity. That
        ' only feeds the step taken after the one label is drawn.
        tmpVertLineValueSpacing = (vertLineSpacing - 0) / (numVertLines - 1)
        gridLineThickness = graphBorderThickness_Pixels / 2
        If gridLineThickness < 1 Then gridLineThickness = 1

        'start drawing lines **********************************
        For vertLineCounter = 0 To numVertLines - 1
            ' As in the gradient builder, labels run bottom-up and end one "z" width left of the
            ' box.
            Call TTF_GetTextDimensions(vertLineLabels(vertLineCounter) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            Call hDC_DrawText(hDC, vertLineLabels(vertLineCounter), tmpVertBottom - vertTextWidth, tmpHorzLine - (vertTextHeight / 2), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            If (vertLineCounter <> 0) And (vertLineCounter <> numVertLines - 1) Then
                Call hDC_DrawLine(hDC, vertLine1 - 1, tmpHorzLine, vertLine1 + horzLineSpacing - 1, tmpHorzLine, gridLineThickness, graphBorderColor)
            End If
            tmpHorzLine = tmpHorzLine - tmpVertLineValueSpacing
        Next vertLineCounter

        ' Fallback with min and max as the only labels, placed one full interior height apart.
        If numVertLines = 0 Then
            numVertLines = 2
            tmpVertLineValueSpacing = (vertLineSpacing - 0) / (numVertLines - 1)
            Call TTF_GetTextDimensions(vertValMIN & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            Call hDC_DrawText(hDC, vertValMIN, tmpVertBottom - vertTextWidth, tmpHorzLine - (vertTextHeight / 2), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            tmpHorzLine = tmpHorzLine - tmpVertLineValueSpacing
            Call TTF_GetTextDimensions(vertValMAX & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            Call hDC_DrawText(hDC, vertValMAX, tmpVertBottom - vertTextWidth, tmpHorzLine - (vertTextHeight / 2), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            tmpHorzLine = tmpHorzLine - tmpVertLineValueSpacing
        End If

        'start drawing values ********************************
        'get the 0 value
        valHeight = horzLine1 + (vertLineSpacing * (vertValMIN / (vertValMAX - vertValMIN)))

        'get to work on the 3d look
        Dim tmpClrString As String
        ' Colour of the receding side, derived from the bar colour below.
        Dim zClr As Integer
        ' Offset of the copy being drawn, in pixels both right and up.
        Dim zCount As Integer
        Dim zCount_Half As Integer

        ' Depth is half a slot, rounded when stored. With 37.33 px slots that gives 19, so copies
        ' are drawn at offsets 18 down to 0. Because the largest offset is at most half a slot,
        ' the last bar's depth fits in the half-slot right margin left by the layout.
        zCount_Half = horzPerElemSpacing / 2
        If zCount_Half < 1 Then zCount_Half = 1

        ' The first bar again starts half a slot inside the interior, matching the gradient
        ' layout.
        tmpVertBottom = vertLine1 + horzPerElemSpacing / 2
        For valueNumber = 0 To horzNumVals - 1
            '**************************************
            'draw each of the vertical lines
            '**************************************
            'get the color for the line
            valIndex = valueNumber Mod horzNumValsPerElement
            ' The colour comes from the value's position within its element, as in the other
            ' graphs.
            valueColor = valColors(valIndex)
            'get the height for the value
            valueHeight = valValues(valueNumber) - vertValMIN
            ' Pixel height above the baseline, on the same scale as the gradient bars.
            tmpHorzLine = CInt(valueHeight / (vertValMAX - vertValMIN) * vertLineSpacing)
            ' The skip rule is the same as for the gradient bars: nothing is drawn for values at
            ' or below the minimum or equal to 0.
            If (valueHeight > 0) And (valValues(valueNumber) <> 0) Then
                ' The side is lightened by 25 percent of 255 when Color_Long_2_1bit returns True
                ' for the colour at 20, and darkened by the same amount otherwise.
                If Color_Long_2_1bit(valueColor, 20) = True Then
                    zClr = Color_Long_MakeLighter(valueColor, 25)
                Else
                    zClr = Color_Long_MakeLighter(valueColor, -25)
                End If
                tmpClrString = Hex(zClr)
                ' Copies are drawn from the farthest offset to the nearest, so each nearer copy
                ' covers part of the one behind it, forming a diagonal extrusion toward the upper
                ' right.
                For zCount = zCount_Half - 1 To 0 Step -1
                    ' A copy is skipped when its top edge would reach the top edge of the box at
                    ' horzTextHeight, so the depth never climbs into the top margin.
                    If (horzLine1 - tmpHorzLine - zCount) > horzTextHeight Then
                        ' Both y values shift up by zCount and both x values shift right by it, so
                        ' each copy is the bar moved diagonally rather than stretched.
                        Call hDC_DrawRect(hDC, CInt(tmpVertBottom) + zCount, CInt(valHeight - zCount), CInt(tmpVertBottom + horzPerElemSpacing - 1) + zCount, CInt(horzLine1 - tmpHorzLine - zCount), zClr, False)
                    End If
                Next zCount
                ' The front face is painted last in the bar's own colour. It exactly covers the
                ' offset-0 copy and hides the inner edges of the others.
                Call hDC_DrawRect(hDC, CInt(tmpVertBottom), CInt(valHeight), CInt(tmpVertBottom + horzPerElemSpacing - 1), CInt(horzLine1 - tmpHorzLine), valueColor, False)
            End If


            '**************************************
            'increment the increment
            '**************************************
            tmpVertBottom = tmpVertBottom + horzPerElemSpacing
            ' Gap slot between elements, as in the gradient layout.
            If valIndex = horzNumValsPerElement - 1 Then
                tmpVertBottom = tmpVertBottom + horzPerElemSpacing
            End If
        Next valueNumber
        ' The frame repaint after the values clips anything that overflowed into the top margin,
        ' as in the gradient builder.
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, 0, imgWidth_Pixels - 1, graphBorderThickness_Pixels - 1 + horzTextHeight, imgBackColor, False)
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, horzTextHeight, imgWidth_Pixels - 1, graphBorderThickness_Pixels - 1 + horzTextHeight, graphBorderColor, False)
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, horzTextHeight, imgWidth_Pixels - graphHorzThickness + graphBorderThickness_Pixels - 1, graphVertThickness - 1 + horzTextHeight, graphBorderColor, False)
        ' Clears everything below the bottom border, so the element labels have to follow it.
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, graphVertThickness - graphBorderThickness_Pixels + horzTextHeight, imgWidth_Pixels - 1, imgHeight_Pixels, imgBackColor, False)
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, graphVertThickness - graphBorderThickness_Pixels + horzTextHeight, imgWidth_Pixels - 1, graphVertThickness - 1 + horzTextHeight, graphBorderColor, False)
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphBorderThickness_Pixels, horzTextHeight, imgWidth_Pixels - 1, graphVertThickness - 1 + horzTextHeight, graphBorderColor, False)

        ' Element labels are aligned with each element's first bar.
        tmpVertBottom = vertLine1 + horzPerElemSpacing / 2
        For valueNumber = 0 To numHorzElements - 1
            Call hDC_DrawText(hDC, horzElementLabels(valueNumber), tmpVertBottom, vertLineSpacing + graphBorderThickness_Pixels * 2 + horzTextHeight, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            tmpVertBottom = tmpVertBottom + horzPerElemSpacing * (horzNumValsPerElement + 1)
        Next valueNumber
        ' Returns the open surface for the caller to save or destroy.
        hDC_BuildGraph_BarGraph_3D = hDC
    End Function
    ''' <summary>
    ''' Uses the same layout as hDC_BuildGraph_BarGraph_3D, but each value is a dot at the height of
    ''' its bar top, in the middle of its slot, and the dots of one value position are joined by a
    ''' line from element to element.
    ''' </summary>
    Public Function hDC_BuildGraph_DotGraph(ByVal numHorzElements As Integer, ByRef horzElementLabels() As String, ByVal numVertLines As Integer, ByRef vertLineLabels() As String, ByVal vertValMAX As Integer, ByVal vertValMIN As Integer, ByVal horzNumValsPerElement As Integer, ByRef valColors() As Integer, ByRef valValues() As Double, ByVal imgWidth_Pixels As Integer, ByVal imgHeight_Pixels As Integer, ByVal imgBackColor As Integer, ByRef labelFont As Font, ByVal labelFontColor As Integer, ByVal graphBorderThickness_Pixels As Integer, ByVal graphBorderColor As Integer) As Integer
        Dim hDC As Integer
        Dim horzPerElemSpacing As Double
        Dim i As Integer
        Dim horzNumVals As Integer
        Dim vertLine1 As Integer
        Dim horzLine1 As Integer
        Dim horzLineSpacing As Integer
        Dim vertLineSpacing As Integer
        Dim valIndex As Integer
        Dim graphHorzThickness As Integer
        Dim graphVertThickness As Integer
        Dim gridLineThickness As Integer
        Dim doDegugClr As Boolean = False
        Dim valHeight As Double
        Dim vertTextWidth As Integer
        Dim vertTextHeight As Integer
        Dim horzTextWidth As Integer
        Dim horzTextHeight As Integer
        Dim horzMaxTextWidth As Integer
        Dim horzMaxTextHeight As Integer
        Dim vertMaxTextWidth As Integer
        Dim vertMaxTextHeight As Integer
        Dim valueColor As Integer
        Dim valueNumber As Integer
        Dim valueHeight As Double
        Dim vertLineCounter As Integer
        Dim tmpVertLineValueSpacing As Double
        Dim tmpVertBottom As Double
        Dim tmpHorzLine As Double


        ' The surface, margins, gridlines and axis labels are built exactly as for the bar graphs.
        hDC = hDC_Create(imgWidth_Pixels, imgHeight_Pixels, 24, imgBackColor)
        Call TTF_GetTextDimensions("W", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, (vertTextWidth), horzTextHeight)
        horzMaxTextWidth = 0
        horzMaxTextHeight = 0
        vertMaxTextWidth = 0
        vertMaxTextHeight = 0
        For i = 0 To numHorzElements - 1
            Call TTF_GetTextDimensions(horzElementLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, horzTextWidth, horzTextHeight)
            If horzTextWidth > horzMaxTextWidth Then horzMaxTextWidth = horzTextWidth
            If horzTextHeight > horzMaxTextHeight Then horzMaxTextHeight = horzTextHeight
        Next i
        For i = 0 To numVertLines - 1
            Call TTF_GetTextDimensions(vertLineLabels(i), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            If vertTextWidth > vertMaxTextWidth Then vertMaxTextWidth = vertTextWidth
            If vertTextHeight > vertMaxTextHeight Then vertMaxTextHeight = vertTextHeight
        Next i
        If numVertLines = 0 Then
            Call TTF_GetTextDimensions(vertValMIN, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertMaxTextWidth, vertMaxTextHeight)
            Call TTF_GetTextDimensions(vertValMAX, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            If vertTextWidth > vertMaxTextWidth Then vertMaxTextWidth = vertTextWidth
            If vertTextHeight > vertMaxTextHeight Then vertMaxTextHeight = vertTextHeight
        End If
        If horzMaxTextHeight = 0 Then horzMaxTextHeight = vertMaxTextHeight
        horzTextHeight = horzMaxTextHeight
        graphVertThickness = imgHeight_Pixels - horzMaxTextHeight * 2
        graphHorzThickness = imgWidth_Pixels - vertMaxTextWidth * 1.2
        vertLine1 = imgWidth_Pixels - graphHorzThickness + graphBorderThickness_Pixels
        horzLine1 = graphVertThickness - graphBorderThickness_Pixels - 1 + horzTextHeight
        horzLineSpacing = graphHorzThickness - (graphBorderThickness_Pixels * 2)
        vertLineSpacing = graphVertThickness - (graphBorderThickness_Pixels * 2)
        horzPerElemSpacing = horzLineSpacing / ((horzNumValsPerElement + 1) * numHorzElements)
        horzNumVals = numHorzElements * horzNumValsPerElement
        tmpVertBottom = vertLine1 - graphBorderThickness_Pixels
        tmpHorzLine = horzLine1
        ' With numVertLines of 0 this value goes unused, because the fallback block recomputes the
        ' spacing for its two labels.
        tmpVertLineValueSpacing = (vertLineSpacing - 0) / (numVertLines - 1)
        gridLineThickness = graphBorderThickness_Pixels / 2
        If gridLineThickness < 1 Then gridLineThickness = 1

        'start drawing lines **********************************
        For vertLineCounter = 0 To numVertLines - 1
            Call TTF_GetTextDimensions(vertLineLabels(vertLineCounter) & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            Call hDC_DrawText(hDC, vertLineLabels(vertLineCounter), tmpVertBottom - vertTextWidth, tmpHorzLine - (vertTextHeight / 2), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            If (vertLineCounter <> 0) And (vertLineCounter <> numVertLines - 1) Then
                Call hDC_DrawLine(hDC, vertLine1 - 1, tmpHorzLine, vertLine1 + horzLineSpacing - 1, tmpHorzLine, gridLineThickness, graphBorderColor)
            End If
            tmpHorzLine = tmpHorzLine - tmpVertLineValueSpacing
        Next vertLineCounter

        If numVertLines = 0 Then
            numVertLines = 2
            tmpVertLineValueSpacing = (vertLineSpacing - 0) / (numVertLines - 1)
            Call TTF_GetTextDimensions(vertValMIN & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            Call hDC_DrawText(hDC, vertValMIN, tmpVertBottom - vertTextWidth, tmpHorzLine - (vertTextHeight / 2), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            tmpHorzLine = tmpHorzLine - tmpVertLineValueSpacing
            Call TTF_GetTextDimensions(vertValMAX & "z", labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, vertTextWidth, vertTextHeight)
            Call hDC_DrawText(hDC, vertValMAX, tmpVertBottom - vertTextWidth, tmpHorzLine - (vertTextHeight / 2), labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            tmpHorzLine = tmpHorzLine - tmpVertLineValueSpacing
        End If

        'start drawing values ********************************
        Dim dotRadius As Integer
        Dim dotX As Integer
        Dim dotY As Integer
        ' Holds one entry per value position: the dot drawn for that position in the previous
        ' element, which the next element's dot is joined to.
        Dim prevDotX() As Integer
        Dim prevDotY() As Integer
        ' Sized to horzNumValsPerElement so that valIndex can be used directly as the index.
        ReDim prevDotX(horzNumValsPerElement - 1)
        ReDim prevDotY(horzNumValsPerElement - 1)

        ' The dot is a quarter of a slot across, at least 1 pixel.
        dotRadius = horzPerElemSpacing / 8
        If dotRadius < 1 Then dotRadius = 1

        tmpVertBottom = vertLine1 + horzPerElemSpacing / 2
        ' Walks the flat value array element by element, as in the bar graphs.
        For valueNumber = 0 To horzNumVals - 1
            valIndex = valueNumber Mod horzNumValsPerElement
            valueColor = valColors(valIndex)
            valueHeight = valValues(valueNumber) - vertValMIN
            ' Unlike the bar graphs, every value gets a dot, including 0 and values below the
            ' minimum. Those that fall below the baseline are painted over by the frame repaint
            ' after the loop.
            tmpHorzLine = CInt(valueHeight / (vertValMAX - vertValMIN) * vertLineSpacing)
            ' The dot sits at the centre of its slot. In the example the first slot starts at 62 +
            ' 18.67 = 80.67, so dotX = CInt(99.33) = 99.
            dotX = CInt(tmpVertBottom + horzPerElemSpacing / 2)
            ' Same top-of-bar y as the bar graphs, measured down from the baseline row.
            dotY = CInt(horzLine1 - tmpHorzLine)
            ' From the second element on, the dot is joined to the one of the same position in the
            ' element before.
            If valueNumber >= horzNumValsPerElement Then
                ' The connecting line uses the gridline thickness and the current value's colour,
                ' and is drawn before the circle so the dot covers the line's end.
                Call hDC_DrawLine(hDC, prevDotX(valIndex), prevDotY(valIndex), dotX, dotY, gridLineThickness, valueColor)
            End If
            Call hDC_DrawCircle(hDC, dotX, dotY, dotRadius, valueColor, False)
            ' Saved after drawing, so the next element's dot of this position connects back here.
            prevDotX(valIndex) = dotX
            prevDotY(valIndex) = dotY

            ' Advances one slot, and after an element's last value skips the gap slot as well.
            tmpVertBottom = tmpVertBottom + horzPerElemSpacing
            If valIndex = horzNumValsPerElement - 1 Then
                tmpVertBottom = tmpVertBottom + horzPerElemSpacing
            End If
        Next valueNumber
        ' The frame repaint follows the dots, so lines or dots that overflowed into the margins
        ' are painted over.
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, 0, imgWidth_Pixels - 1, graphBorderThickness_Pixels - 1 + horzTextHeight, imgBackColor, False)
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, horzTextHeight, imgWidth_Pixels - 1, graphBorderThickness_Pixels - 1 + horzTextHeight, graphBorderColor, False)
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, horzTextHeight, imgWidth_Pixels - graphHorzThickness + graphBorderThickness_Pixels - 1, graphVertThickness - 1 + horzTextHeight, graphBorderColor, False)
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, graphVertThickness - graphBorderThickness_Pixels + horzTextHeight, imgWidth_Pixels - 1, imgHeight_Pixels, imgBackColor, False)
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphHorzThickness, graphVertThickness - graphBorderThickness_Pixels + horzTextHeight, imgWidth_Pixels - 1, graphVertThickness - 1 + horzTextHeight, graphBorderColor, False)
        Call hDC_DrawRect(hDC, imgWidth_Pixels - graphBorderThickness_Pixels, horzTextHeight, imgWidth_Pixels - 1, graphVertThickness - 1 + horzTextHeight, graphBorderColor, False)

        ' Element labels go under the first slot of each element, as in the bar graphs.
        tmpVertBottom = vertLine1 + horzPerElemSpacing / 2
        For valueNumber = 0 To numHorzElements - 1
            Call hDC_DrawText(hDC, horzElementLabels(valueNumber), tmpVertBottom, vertLineSpacing + graphBorderThickness_Pixels * 2 + horzTextHeight, labelFont.Name, labelFont.SizeInPoints, labelFont.Bold, labelFont.Italic, labelFont.Underline, labelFont.Strikeout, 0, labelFontColor)
            tmpVertBottom = tmpVertBottom + horzPerElemSpacing * (horzNumValsPerElement + 1)
        Next valueNumber
        ' Returns the open surface, which hDC_BuildGraphFile_DotGraph saves and destroys.
        hDC_BuildGraph_DotGraph = hDC
    End Function
    ''' <summary>
    ''' Shifts all three channels of a colour by the same amount, changePercent percent of 255,
    ''' clamped to 0..255. A negative percentage darkens the colour. Because the same amount is
    ''' added to each channel rather than each being scaled, strong shifts push colours toward
    ''' grey-white or black.
    ''' </summary>
    Public Function Color_Long_MakeLighter(ByVal inpColor As Integer, ByVal changePercent As Double) As Integer

        Dim outColor As Integer
        Dim R As Integer
        Dim G As Integer
        Dim b As Integer

        ' Splits the colour into channels so that each can be offset and clamped on its own.
        Call Color_Long_2_RGB(inpColor, R, G, b)
        ' The Double sum is rounded when stored in the Integer. With 25 percent the offset is
        ' 63.75, so a channel of 100 becomes 164, and 200 becomes 264, which is then clamped to
        ' 255.
        R = R + (changePercent / 100.0 * 255)
        If R > 255 Then R = 255
        ' Negative percentages can push a channel below 0, for example 30 - 63.75 rounds to -34,
        ' so it is clamped at 0.
        If R < 0 Then R = 0
        G = G + (changePercent / 100.0 * 255)
        If G > 255 Then G = 255
        If G < 0 Then G = 0
        b = b + (changePercent / 100.0 * 255)
        If b > 255 Then b = 255
        If b < 0 Then b = 0
        ' Recombines the clamped channels with the Visual Basic RGB function into the same Integer
        ' colour form that the drawing calls take.
        outColor = RGB(R, G, b)
        Color_Long_MakeLighter = outColor
    End Function
#End Region
#End Region
End Module
