' Turns a data string into a list of filled rectangles, in pixels, that draw a linear barcode in
' one of five symbologies: 2 of 5 industrial, interleaved and matrix, Codabar and Code 128. Each
' GetRects routine replaces sentinel parameters with defaults and converts inch sizes to pixel
' sizes with the DPI. It then builds a text pattern of element widths from a per-character lookup
' table and walks that pattern left to right from the given position, adding a rectangle for each
' bar and returning the total width and height. Code 128 first turns the text into symbol values
' through a small mode state machine and appends a weighted checksum. Helpers at the top rotate
' points and rectangles around an origin so a caller can turn the result.
Imports System.Drawing.Imaging
Partial Module modBarcodes

    ''' <summary>
    ''' Holds 2^0 through 2^16 as Integers, 17 entries, so entry n is 2 to the power n; the
    ''' exponentiation is done in Double and converted when the array is initialized.
    ''' </summary>
    Private BarCode_TwoPowersINT() As Integer = {2 ^ 0, 2 ^ 1, 2 ^ 2, 2 ^ 3, 2 ^ 4, 2 ^ 5, 2 ^ 6, 2 ^ 7, 2 ^ 8, 2 ^ 9, 2 ^ 10, 2 ^ 11, 2 ^ 12, 2 ^ 13, 2 ^ 14, 2 ^ 15, 2 ^ 16}
#Region "Miscellaneous"


    ''' <summary>
    ''' Rotates every rectangle in the list around originPt, passing True for PositiveIsClockWise so
    ''' a positive RotateAngle turns clockwise on a Y-down surface. The list's contents are changed
    ''' in place; the ByRef would only matter if the list variable itself were replaced, which this
    ''' routine does not do.
    ''' </summary>
    Private Sub BarCode_RotateRectangles_Clockwise(ByRef theRects As List(Of RectangleF), originPt As PointF, RotateAngle As Integer)
        Dim i As Integer
        For i = 0 To theRects.Count - 1
            Dim newRect As RectangleF = New RectangleF
            Barcode_RotateRectangle_AroundPoint(theRects.Item(i), RotateAngle, newRect, originPt.X, originPt.Y, True)
            ' RectangleF is a structure, so the rotated copy has to be written back through the
            ' indexer; changing the value returned by Item(i) would only alter a temporary copy.
            theRects.Item(i) = newRect
        Next i
    End Sub

    ''' <summary>
    ''' Rotates only the top-left and bottom-right corners and rebuilds the rectangle from them, so
    ''' the result stays axis-aligned and its width and height are plain coordinate differences. For
    ''' a quarter turn the corners trade sides: rotating (0,0,10,5) by 90 clockwise about (0,0) maps
    ''' the bottom-right corner (10,5) to (-5,10), giving width -5 and height 10.
    ''' </summary>
    Public Sub Barcode_RotateRectangle_AroundPoint(inpRect As RectangleF, RotateAngle As Single, ByRef retRect As RectangleF, Optional originPoint_X As Single = 0, Optional originPoint_Y As Single = 0, Optional PositiveIsClockWise As Boolean = False)
        Dim newTopLeft_X As Double, newTopLeft_Y As Double
        BarCode_RotatePoint_AroundPoint(inpRect.Left, inpRect.Top, RotateAngle, newTopLeft_X, newTopLeft_Y, originPoint_X, originPoint_Y, PositiveIsClockWise)
        Dim newBotRight_X As Double, newBotRight_Y As Double
        BarCode_RotatePoint_AroundPoint(inpRect.Right, inpRect.Bottom, RotateAngle, newBotRight_X, newBotRight_Y, originPoint_X, originPoint_Y, PositiveIsClockWise)
        Dim newWidth As Double = newBotRight_X - newTopLeft_X
        Dim newHeight As Double = newBotRight_Y - newTopLeft_Y
        retRect = New RectangleF(newTopLeft_X, newTopLeft_Y, newWidth, newHeight)

    End Sub

    ''' <summary>
    ''' Rotates one point about an origin and returns it through newPoint_X and newPoint_Y. The
    ''' point is shifted so the origin is at zero, and its Y is negated to turn the Y-down screen
    ''' axis into a Y-up one. The counterclockwise rotation formula is then applied, Y is negated
    ''' back and the shift is undone. Both rotated coordinates are rounded to whole numbers with
    ''' CInt before the shift back, so fractional results are lost.
    ''' </summary>
    Public Sub BarCode_RotatePoint_AroundPoint(aPoint_X As Single, aPoint_Y As Single, RotateAngle As Single, ByRef newPoint_X As Double, ByRef newPoint_Y As Double, Optional originPoint_X As Single = 0, Optional originPoint_Y As Single = 0, Optional PositiveIsClockWise As Boolean = False)
        ' An angle of zero copies the point unchanged and skips the rounding that the other branch
        ' applies.
        If RotateAngle = 0 Then
            newPoint_X = aPoint_X
            newPoint_Y = aPoint_Y
        Else
            aPoint_X = aPoint_X - originPoint_X
            aPoint_Y = aPoint_Y - originPoint_Y

            ' A clockwise angle becomes its counterclockwise equivalent: 90 clockwise becomes 270,
            ' which on a Y-down surface moves (10,0) about (0,0) to (0,10).
            If PositiveIsClockWise = True Then RotateAngle = 360 - RotateAngle

            Dim ANGLE As Double = Convert_Deg2Rad(RotateAngle)
            aPoint_Y = aPoint_Y * -1
            ' CInt rounds to the nearest integer, with halves going to the even neighbour, which
            ' also absorbs tiny errors such as cos(270 degrees) not being exactly zero.
            newPoint_X = CInt(aPoint_X * Math.Cos(ANGLE) - aPoint_Y * Math.Sin(ANGLE))
            newPoint_Y = CInt(aPoint_Y * Math.Cos(ANGLE) + aPoint_X * Math.Sin(ANGLE))
            ' Undoes the earlier Y negation so the result is back in Y-down coordinates.
            newPoint_Y = newPoint_Y * -1

            newPoint_X = newPoint_X + originPoint_X
            newPoint_Y = newPoint_Y + originPoint_Y
        End If
    End Sub

    ''' <summary>
    ''' Scales degrees by pi/180; for example 180 gives about 3.14159 and 270 about 4.71239.
    ''' </summary>
    Private Function Convert_Deg2Rad(ByVal numDegrees As Double) As Double
        Return (numDegrees * 3.14159265358979 / 180)
    End Function
#End Region
#Region "2of5 Industrial"
    ''' <summary>
    ''' Builds the bars for 2 of 5 industrial, in which only bars carry data: each digit becomes
    ''' five bars, narrow or wide, and every gap is one narrow module. A value of 65535 for the
    ''' height, height multiplier or ratio, or 255 for the module width, means use the default.
    ''' </summary>
    Public Sub BarCode_2of5ind_GetRects(ByVal bdaBCdata As String, bddDPIx As Integer, bddDPIy As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, ByRef retRectangles As List(Of RectangleF))
        retRectangles = New List(Of RectangleF)
        If bddElementHeightMult = 65535.0# Then
            bddElementHeightMult = 1.0#
        End If
        If bddElementHeight_Inches = 65535.0# Then
            bddElementHeightMult = 1.0#
            bddElementHeight_Inches = 0.24
        End If
        If bddWideToNarrowRatio = 65535.0# Then
            bddWideToNarrowRatio = 3
        End If
        If bddModuleWidth_Inches = 255.0# Then
            bddModuleWidth_Inches = 0.01
        End If
        ' CInt rounds each pixel size to a whole number: at 300 DPI the defaults give a height of
        ' 0.24 * 300 = 72, a narrow bar of 3 and a wide bar of 0.01 * 300 * 3 = 9 pixels. The wide
        ' width is rounded from the unrounded product, so it need not be an exact multiple of the
        ' rounded narrow width.
        Dim bddElementHeight_Pixels As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim bddModuleWidth_Pixels As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim bddModuleWidthWideBar_Pixels As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        ' Lookup table indexed by character code. Only the ten digits are filled, so any other
        ' character finds Nothing and adds no bars. In each entry 0 is a narrow bar and 1 is a
        ' wide bar.
        Dim BarCode_2of5ind_Barcodestrings(255) As String
        BarCode_2of5ind_Barcodestrings(Asc("0")) = "00110" 'n n w w n
        BarCode_2of5ind_Barcodestrings(Asc("1")) = "10001" 'w n n n w
        BarCode_2of5ind_Barcodestrings(Asc("2")) = "01001" 'n w n n w
        BarCode_2of5ind_Barcodestrings(Asc("3")) = "11000" 'w w n n n
        BarCode_2of5ind_Barcodestrings(Asc("4")) = "00101" 'n n w n w
        BarCode_2of5ind_Barcodestrings(Asc("5")) = "10100" 'w n w n n
        BarCode_2of5ind_Barcodestrings(Asc("6")) = "01100" 'n w w n n 
        BarCode_2of5ind_Barcodestrings(Asc("7")) = "00011" 'n n n w w 
        BarCode_2of5ind_Barcodestrings(Asc("8")) = "10010" 'w n n w n 
        BarCode_2of5ind_Barcodestrings(Asc("9")) = "01010" 'n w n w n 
        Dim i As Integer = 0
        ' Modifier 2 appends the value from BarCode_UPC_CalculateCheckDigit, as text, to the data
        ' before encoding; modifier 1 and any other value leave the data as given.
        Select Case bddModifier
            Case 1
            Case 2
                Dim chkDig As Integer = BarCode_UPC_CalculateCheckDigit(bdaBCdata)
                bdaBCdata = bdaBCdata & chkDig
        End Select
        Dim thecodestring As String = ""
        Dim thecodeN As Integer = 0
        For i = 1 To bdaBCdata.Length
            thecodeN = Asc(Mid(bdaBCdata, i, 1))
            ' Entries are joined with space separators, which the draw loop below ignores, so they
            ' add no width.
            thecodestring = thecodestring & BarCode_2of5ind_Barcodestrings(thecodeN) & " "
        Next
        thecodestring = Trim(thecodestring)
        ' Trim drops the last separator, then the start pattern 110 (wide, wide, narrow) and the
        ' stop pattern 101 (wide, narrow, wide) are wrapped around the digits.
        thecodestring = "110 " & thecodestring & " 101"
        Dim bddElementLen_Pixels As Double = 0
        Dim X As Double = bddXpos
        Dim Y As Double = bddYpos
        Dim shouldBePainting As Boolean = True

        ' Each 0 or 1 draws a bar and then advances by that bar plus one narrow module of gap, so
        ' all gaps are narrow and the spaces in the pattern are skipped.
        For i = 1 To thecodestring.Length
            Select Case Mid(thecodestring, i, 1)
                Case " " ' White
                Case "0" ' Narrow bar
                    retRectangles.Add(New RectangleF(X, Y, bddModuleWidth_Pixels, bddElementHeight_Pixels))
                    X = X + bddModuleWidth_Pixels + bddModuleWidth_Pixels
                Case "1" 'Wide bar
                    retRectangles.Add(New RectangleF(X, Y, bddModuleWidthWideBar_Pixels, bddElementHeight_Pixels))
                    X = X + bddModuleWidthWideBar_Pixels + bddModuleWidth_Pixels
            End Select

        Next

        ' The width runs to just past the trailing narrow gap of the last bar. With 3 and 9 pixel
        ' bars, data "1" gives 30 for the start, 42 for the digit and 30 for the stop, 102 in all.
        ' The Double values are converted to the Integer outputs on assignment.
        retWidthOfBC = (X - bddXpos)
        retHeightOfBC = bddElementHeight_Pixels
        Exit Sub
    End Sub
#End Region
#Region "2of5 Interleaved"
    ''' <summary>
    ''' Builds 2 of 5 interleaved bars, where digits are taken in pairs: the first digit of a pair
    ''' sets the widths of five bars and the second sets the widths of the five spaces between them.
    ''' Sentinel defaults work as in the industrial routine, with their own values.
    ''' </summary>
    Public Sub BarCode_2of5int_GetRects(ByVal bdaBCdata As String, bddDPIx As Integer, bddDPIy As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, ByRef retRectangles As List(Of RectangleF))
        retRectangles = New List(Of RectangleF)
        If bddElementHeightMult = 65535.0# Then
            bddElementHeightMult = 1.0#
        End If
        If bddElementHeight_Inches = 65535.0# Then
            bddElementHeightMult = 1.0#
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535.0# Then
            bddWideToNarrowRatio = 2.25
        End If
        If bddModuleWidth_Inches = 255.0# Then
            bddModuleWidth_Inches = 0.009
        End If
        Dim bddElementHeight_Pixels As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim bddModuleWidth_Pixels As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        ' At 300 DPI the defaults give a narrow module of CInt(2.7) = 3 pixels, a wide bar of
        ' CInt(6.075) = 6 pixels and a height of 0.3 * 300 = 90 pixels.
        Dim bddModuleWidthWideBar_Pixels As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        Dim BarCode_2of5int_Barcodestrings(255) As String
        ' In each entry 1 is narrow and 2 is wide; the same table serves for bars and for spaces.
        BarCode_2of5int_Barcodestrings(Asc("0")) = "11221"
        BarCode_2of5int_Barcodestrings(Asc("1")) = "21112"
        BarCode_2of5int_Barcodestrings(Asc("2")) = "12112"
        BarCode_2of5int_Barcodestrings(Asc("3")) = "22111"
        BarCode_2of5int_Barcodestrings(Asc("4")) = "11212"
        BarCode_2of5int_Barcodestrings(Asc("5")) = "21211"
        BarCode_2of5int_Barcodestrings(Asc("6")) = "12211"
        BarCode_2of5int_Barcodestrings(Asc("7")) = "11122"
        BarCode_2of5int_Barcodestrings(Asc("8")) = "21121"
        BarCode_2of5int_Barcodestrings(Asc("9")) = "12121"
        Dim i As Integer = 0
        ' Modifier 2 appends the check value before the length test below, so the check value
        ' counts toward the pairing.
        Select Case bddModifier
            Case 1
            Case 2
                Dim chkDig As Integer = BarCode_UPC_CalculateCheckDigit(bdaBCdata)
                bdaBCdata = bdaBCdata & chkDig
        End Select
        ' Pairing needs an even number of digits, so odd-length data gets a leading zero: "123"
        ' becomes "0123" and is encoded as the pairs 01 and 23.
        If Len(bdaBCdata) Mod 2 = 1 Then bdaBCdata = "0" & bdaBCdata
        Dim theCodeString As String = ""
        Dim theCodeN As Integer = 0
        Dim thecodeN1 As String = ""
        Dim thecodeN2 As String = ""
        Dim CodeCounter As Integer = 0
        For CodeCounter = 1 To bdaBCdata.Length Step 2
            theCodeN = Asc(Mid(bdaBCdata, CodeCounter, 1))
            thecodeN1 = BarCode_2of5int_Barcodestrings(theCodeN)
            theCodeN = Asc(Mid(bdaBCdata, CodeCounter + 1, 1))
            thecodeN2 = BarCode_2of5int_Barcodestrings(theCodeN)
            Dim i2 As Integer = 1
            ' Interleaves the two five-element entries: for the pair 01, "11221" and "21112"
            ' become "1211212112", which alternates bar and space starting with a bar.
            Do
                theCodeString = theCodeString & Mid(thecodeN1, i2, 1)
                theCodeString = theCodeString & Mid(thecodeN2, i2, 1)
                i2 += 1
            Loop While i2 <= 5
            theCodeString = theCodeString & " "
        Next
        theCodeString = Trim(theCodeString)
        ' The start 1111 is narrow bar, narrow space, narrow bar, narrow space; the stop 211 is
        ' wide bar, narrow space, narrow bar.
        theCodeString = "1111 " & theCodeString & " 211"
        Dim bddElementLen_Pixels As Double = 0
        Dim X As Double = bddXpos
        Dim Y As Double = bddYpos
        Dim shouldBePainting As Boolean = True

        ' Spaces in the string are group separators of zero width that reset the painting flag, so
        ' each ten-element group, the start and the stop each begin with a bar. Other characters
        ' alternate between a drawn bar and an undrawn space, and each element advances X by its
        ' width.
        For i = 1 To theCodeString.Length
            If Mid(theCodeString, i, 1) = " " Then ' White
                bddElementLen_Pixels = 0
                shouldBePainting = True
            Else
                ' Val turns a 1 into one narrow module; a 2 is then replaced by the separately
                ' rounded wide width rather than two modules.
                bddElementLen_Pixels = Val(Mid(theCodeString, i, 1)) * bddModuleWidth_Pixels
                If Mid(theCodeString, i, 1) = "2" Then bddElementLen_Pixels = bddModuleWidthWideBar_Pixels
                If shouldBePainting Then retRectangles.Add(New RectangleF(X, Y, bddElementLen_Pixels, bddElementHeight_Pixels))
                shouldBePainting = Not shouldBePainting
            End If
            X = X + bddElementLen_Pixels
        Next

        ' The total covers every element through the final bar of the stop pattern, with no
        ' trailing gap.
        retWidthOfBC = (X - bddXpos)
        retHeightOfBC = bddElementHeight_Pixels
        Exit Sub
    End Sub
#End Region
#Region "2of5 Matrix"
    ''' <summary>
    ''' Builds 2 of 5 matrix bars from the same digit table as the industrial routine. Here,
    ''' however, the five elements of a digit alternate bar, space, bar, space, bar, and each digit
    ''' is followed by one narrow space.
    ''' </summary>
    Public Sub BarCode_2of5mat_GetRects(ByVal bdaBCdata As String, bddDPIx As Integer, bddDPIy As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, ByRef retRectangles As List(Of RectangleF))
        retRectangles = New List(Of RectangleF)
        If bddElementHeightMult = 65535.0# Then
            bddElementHeightMult = 1.0#
        End If
        If bddElementHeight_Inches = 65535.0# Then
            bddElementHeightMult = 1.0#
            bddElementHeight_Inches = 0.24
        End If
        If bddWideToNarrowRatio = 65535.0# Then
            bddWideToNarrowRatio = 3
        End If
        If bddModuleWidth_Inches = 255.0# Then
            bddModuleWidth_Inches = 0.01
        End If
        Dim bddElementHeight_Pixels As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim bddModuleWidth_Pixels As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim bddModuleWidthWideBar_Pixels As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        Dim BarCode_2of5mat_Barcodestrings(255) As String
        BarCode_2of5mat_Barcodestrings(Asc("0")) = "00110" 'n n w w n
        BarCode_2of5mat_Barcodestrings(Asc("1")) = "10001" 'w n n n w
        BarCode_2of5mat_Barcodestrings(Asc("2")) = "01001" 'n w n n w
        BarCode_2of5mat_Barcodestrings(Asc("3")) = "11000" 'w w n n n
        BarCode_2of5mat_Barcodestrings(Asc("4")) = "00101" 'n n w n w
        BarCode_2of5mat_Barcodestrings(Asc("5")) = "10100" 'w n w n n
        BarCode_2of5mat_Barcodestrings(Asc("6")) = "01100" 'n w w n n
        BarCode_2of5mat_Barcodestrings(Asc("7")) = "00011" 'n n n w w
        BarCode_2of5mat_Barcodestrings(Asc("8")) = "10010" 'w n n w n
        BarCode_2of5mat_Barcodestrings(Asc("9")) = "01010" 'n w n w n
        Dim i As Integer = 0
        Select Case bddModifier
            Case 1
            Case 2
                Dim chkDig As Integer = BarCode_UPC_CalculateCheckDigit(bdaBCdata)
                bdaBCdata = bdaBCdata & chkDig
        End Select
        Dim thecodestring As String = ""
        Dim thecodeN As Integer = 0
        For i = 1 To bdaBCdata.Length
            thecodeN = Asc(Mid(bdaBCdata, i, 1))
            thecodestring = thecodestring & BarCode_2of5mat_Barcodestrings(thecodeN) & " "
        Next
        thecodestring = Trim(thecodestring)
        ' Start and stop are both 10000: a wide bar followed by a narrow space, bar, space and
        ' bar.
        thecodestring = "10000 " & thecodestring & " 10000"
        Dim bddElementLen_Pixels As Double = 0
        Dim X As Double = bddXpos
        Dim Y As Double = bddYpos
        Dim shouldBePainting As Boolean = True

        ' A separator adds one narrow module and turns painting back on, since a five-element
        ' group ends on a bar and leaves the flag off. Inside a group, painted and unpainted
        ' elements alternate, with wide elements taking the rounded wide width.
        For i = 1 To thecodestring.Length
            Select Case Mid(thecodestring, i, 1)
                Case " " ' White
                    X = X + bddModuleWidth_Pixels
                    shouldBePainting = True
                Case "0" ' Narrow bar
                    If shouldBePainting Then retRectangles.Add(New RectangleF(X, Y, bddModuleWidth_Pixels, bddElementHeight_Pixels))
                    X = X + bddModuleWidth_Pixels
                    shouldBePainting = Not shouldBePainting
                ' For digit 3 at the 300 DPI defaults, 11000 gives a 9 pixel bar, a 9 pixel space,
                ' then a 3 pixel bar, space and bar: 27 pixels, plus 3 for the separator that
                ' follows.
                Case "1" 'Wide bar
                    If shouldBePainting Then retRectangles.Add(New RectangleF(X, Y, bddModuleWidthWideBar_Pixels, bddElementHeight_Pixels))
                    X = X + bddModuleWidthWideBar_Pixels
                    shouldBePainting = Not shouldBePainting
            End Select
        Next

        retWidthOfBC = (X - bddXpos)
        retHeightOfBC = bddElementHeight_Pixels
        Exit Sub
    End Sub
#End Region
#Region "Codabar"
    ''' <summary>
    ''' Builds Codabar bars from a seven-element pattern per character, drawn bar, space, bar and so
    ''' on, with one narrow space between characters. No start or stop is added here, so the first
    ''' and last characters of the data are drawn as given.
    ''' </summary>
    Public Sub BarCode_Codabar_GetRects(ByVal bdaBCdata As String, bddDPIx As Integer, bddDPIy As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, ByRef retRectangles As List(Of RectangleF))

        retRectangles = New List(Of RectangleF)
        If bddElementHeightMult = 65535.0# Then
            bddElementHeightMult = 1.0#
        End If
        If bddElementHeight_Inches = 65535.0# Then
            bddElementHeightMult = 1.0#
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535.0# Then
            bddWideToNarrowRatio = 2.25
        End If
        If bddModuleWidth_Inches = 255.0# Then
            bddModuleWidth_Inches = 0.007
        End If
        ' At 300 DPI the defaults give a narrow module of CInt(2.1) = 2 pixels, a wide one of
        ' CInt(4.725) = 5 pixels and a height of 90 pixels.
        Dim bddElementHeight_Pixels As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim bddModuleWidth_Pixels As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim bddModuleWidthWideBar_Pixels As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)
        ' Table indexed by character code; in each entry 1 is narrow and 2 is wide. An unlisted
        ' character finds Nothing and draws nothing, though its separator still adds a gap.
        Dim BarCode_Bookland_Barcodestrings(255) As String
        BarCode_Bookland_Barcodestrings(Asc("$")) = "1122111"
        BarCode_Bookland_Barcodestrings(Asc("*")) = "1112122"
        BarCode_Bookland_Barcodestrings(Asc("+")) = "1121212"
        BarCode_Bookland_Barcodestrings(Asc("-")) = "1112211"
        BarCode_Bookland_Barcodestrings(Asc(".")) = "2121211"
        BarCode_Bookland_Barcodestrings(Asc("/")) = "2121112"
        'num
        BarCode_Bookland_Barcodestrings(Asc("0")) = "1111122"
        BarCode_Bookland_Barcodestrings(Asc("1")) = "1111221"
        BarCode_Bookland_Barcodestrings(Asc("2")) = "1112112"
        BarCode_Bookland_Barcodestrings(Asc("3")) = "2211111"
        BarCode_Bookland_Barcodestrings(Asc("4")) = "1121121"
        BarCode_Bookland_Barcodestrings(Asc("5")) = "2111121"
        BarCode_Bookland_Barcodestrings(Asc("6")) = "1211112"
        BarCode_Bookland_Barcodestrings(Asc("7")) = "1211211"
        BarCode_Bookland_Barcodestrings(Asc("8")) = "1221111"
        BarCode_Bookland_Barcodestrings(Asc("9")) = "2112111"
        BarCode_Bookland_Barcodestrings(Asc(":")) = "2111212"
        'start stop
        BarCode_Bookland_Barcodestrings(Asc("a")) = "1122121" 'A
        BarCode_Bookland_Barcodestrings(Asc("b")) = "1212112" 'B
        BarCode_Bookland_Barcodestrings(Asc("c")) = "1112122" 'C
        BarCode_Bookland_Barcodestrings(Asc("d")) = "1112221" 'D
        BarCode_Bookland_Barcodestrings(Asc("e")) = "1112221" 'E
        BarCode_Bookland_Barcodestrings(Asc("n")) = "1212112" 'N
        BarCode_Bookland_Barcodestrings(Asc("t")) = "1122121" 'T
        'A B C D
        BarCode_Bookland_Barcodestrings(Asc("A")) = "1122121" 'A
        BarCode_Bookland_Barcodestrings(Asc("B")) = "1212112" 'B
        BarCode_Bookland_Barcodestrings(Asc("C")) = "1112122" 'C
        BarCode_Bookland_Barcodestrings(Asc("D")) = "1112221" 'D
        BarCode_Bookland_Barcodestrings(Asc("E")) = "1112221" 'E
        BarCode_Bookland_Barcodestrings(Asc("N")) = "1212112" 'N
        BarCode_Bookland_Barcodestrings(Asc("T")) = "1122121" 'T
        Select Case bddModifier
            Case 1
            Case 2
                ' The check value is inserted as its Codabar character just before the stop
                ' character.
                Dim chkVal As Integer = BarCode_Codabar_CalculateCheckDigit(bdaBCdata)
                bdaBCdata = Left(bdaBCdata, bdaBCdata.Length - 1) & Mid("0123456789-$:/.+", chkVal + 1, 1) & Right(bdaBCdata, 1)
        End Select
        Dim theCodeString As String = ""
        Dim theCodeN As Integer = 0
        Dim i As Integer = 0
        For i = 1 To bdaBCdata.Length
            theCodeN = Asc(Mid(bdaBCdata, i, 1))
            theCodeString = theCodeString & BarCode_Bookland_Barcodestrings(theCodeN) & " "
        Next
        theCodeString = Trim(theCodeString)
        Dim bddElementLen_Pixels As Double = 0
        Dim X As Double = bddXpos
        Dim Y As Double = bddYpos
        Dim shouldBePainting As Boolean = True

        For i = 1 To theCodeString.Length
            ' A separator adds one narrow module and turns painting back on. Each seven-element
            ' pattern ends on a bar and leaves the flag off until then.
            If Mid(theCodeString, i, 1) = " " Then ' White
                bddElementLen_Pixels = bddModuleWidth_Pixels
                shouldBePainting = True
            Else
                bddElementLen_Pixels = Val(Mid(theCodeString, i, 1)) * bddModuleWidth_Pixels
                If Mid(theCodeString, i, 1) = "2" Then bddElementLen_Pixels = bddModuleWidthWideBar_Pixels
                If shouldBePainting Then retRectangles.Add(New RectangleF(X, Y, bddElementLen_Pixels, bddElementHeight_Pixels))
                shouldBePainting = Not shouldBePainting
            End If
            X = X + bddElementLen_Pixels
        Next

        retWidthOfBC = (X - bddXpos)
        retHeightOfBC = bddElementHeight_Pixels
        Exit Sub
    End Sub
    ''' <summary>
    ''' Sums the Codabar values of all characters, start and stop included, and returns how much
    ''' more is needed to reach a multiple of 16, from 0 to 15. For A12B the sum is 16+1+2+17 = 36,
    ''' and 36 mod 16 is 4, so the result is 12. The caller turns that into ":" and the data becomes
    ''' A12:B.
    ''' </summary>
    Private Function BarCode_Codabar_CalculateCheckDigit(ByVal bdaBCdata As String) As Integer
        Dim i As Integer = 0
        Dim CheckWeight As Integer = 0
        Dim RollingWeight As Integer = 1
        For i = 1 To bdaBCdata.Length
            ' Each character adds its Codabar value: digits 0 to 9, "-$:/.+" 10 to 15, and the
            ' start and stop letters 16 to 19 (alternate letters give the same value mod 16).
            CheckWeight += (InStr("0123456789-$:/.+ABCDTN*E", UCase(Mid(bdaBCdata, i, 1))) - 1) Mod 20
        Next

        CheckWeight = CheckWeight Mod 16

        ' A sum that is already a multiple of 16 gives 0 rather than 16, which keeps the result
        ' within the 16 characters the caller indexes.
        If CheckWeight <> 0 Then
            CheckWeight = 16 - CheckWeight
        End If
        Return CheckWeight
    End Function
#End Region
#Region "Code 128"
    ''' <summary>
    ''' Builds Code 128 bars. The text is converted to symbol values with switching between code
    ''' sets A, B and C. A modulo 103 check value and the stop value 106 are appended, and each
    ''' value's pattern is drawn with every element a whole multiple of the module width.
    ''' </summary>
    Public Sub BarCode_Code128_GetRects(ByVal bdaBCdata As String, bddDPIx As Integer, bddDPIy As Integer, bddModuleWidth_Inches As Double, bddElementHeight_Inches As Double, bddElementHeightMult As Double, bddWideToNarrowRatio As Double, bddModifier As Integer, bddXpos As Integer, bddYpos As Integer, ByRef retWidthOfBC As Integer, ByRef retHeightOfBC As Integer, ByRef retRectangles As List(Of RectangleF))

        retRectangles = New List(Of RectangleF)
        If bddElementHeightMult = 65535.0# Then
            bddElementHeightMult = 1.0#
        End If
        If bddElementHeight_Inches = 65535.0# Then
            bddElementHeightMult = 1.0#
            bddElementHeight_Inches = 0.3
        End If
        If bddWideToNarrowRatio = 65535.0# Then
            bddWideToNarrowRatio = 2.25
        End If
        If bddModuleWidth_Inches = 255.0# Then
            ' The default module is six device pixels wide: 1 / DPIx * 6 inches, multiplied by
            ' DPIx below, gives 6 whatever the DPI.
            bddModuleWidth_Inches = 1 / bddDPIx * 6
        End If
        Dim bddElementHeight_Pixels As Double = CInt(bddElementHeight_Inches * bddDPIy)
        Dim bddModuleWidth_Pixels As Double = CInt(bddModuleWidth_Inches * bddDPIx)
        Dim bddModuleWidthWideBar_Pixels As Double = CInt(bddModuleWidth_Inches * bddDPIx * bddWideToNarrowRatio)

        ' Patterns indexed by symbol value 0 to 106; each digit is an element width in modules,
        ' starting with a bar and alternating. For example value 0, 212222, spans 11 modules, and
        ' the stop at 106, 2331112, has seven elements spanning 13.
        Dim BarCode_Code128_Barcodestrings(106) As String
        BarCode_Code128_Barcodestrings(0) = "212222"
        BarCode_Code128_Barcodestrings(1) = "222122"
        BarCode_Code128_Barcodestrings(2) = "222221"
        BarCode_Code128_Barcodestrings(3) = "121223"
        BarCode_Code128_Barcodestrings(4) = "121322"
        BarCode_Code128_Barcodestrings(5) = "131222"
        BarCode_Code128_Barcodestrings(6) = "122213"
        BarCode_Code128_Barcodestrings(7) = "122312"
        BarCode_Code128_Barcodestrings(8) = "132212"
        BarCode_Code128_Barcodestrings(9) = "221213"
        BarCode_Code128_Barcodestrings(10) = "221312"
        BarCode_Code128_Barcodestrings(11) = "231212"
        BarCode_Code128_Barcodestrings(12) = "112232"
        BarCode_Code128_Barcodestrings(13) = "122132"
        BarCode_Code128_Barcodestrings(14) = "122231"
        BarCode_Code128_Barcodestrings(15) = "113222"
        BarCode_Code128_Barcodestrings(16) = "123122"
        BarCode_Code128_Barcodestrings(17) = "123221"
        BarCode_Code128_Barcodestrings(18) = "223211"
        BarCode_Code128_Barcodestrings(19) = "221132"
        BarCode_Code128_Barcodestrings(20) = "221231"
        BarCode_Code128_Barcodestrings(21) = "213212"
        BarCode_Code128_Barcodestrings(22) = "223112"
        BarCode_Code128_Barcodestrings(23) = "312131"
        BarCode_Code128_Barcodestrings(24) = "311222"
        BarCode_Code128_Barcodestrings(25) = "321122"
        BarCode_Code128_Barcodestrings(26) = "321221"
        BarCode_Code128_Barcodestrings(27) = "312212"
        BarCode_Code128_Barcodestrings(28) = "322112"
        BarCode_Code128_Barcodestrings(29) = "322211"
        BarCode_Code128_Barcodestrings(30) = "212123"
        BarCode_Code128_Barcodestrings(31) = "212321"
        BarCode_Code128_Barcodestrings(32) = "232121"
        BarCode_Code128_Barcodestrings(33) = "111323"
        BarCode_Code128_Barcodestrings(34) = "131123"
        BarCode_Code128_Barcodestrings(35) = "131321"
        BarCode_Code128_Barcodestrings(36) = "112313"
        BarCode_Code128_Barcodestrings(37) = "132113"
        BarCode_Code128_Barcodestrings(38) = "132311"
        BarCode_Code128_Barcodestrings(39) = "211313"
        BarCode_Code128_Barcodestrings(40) = "231113"
        BarCode_Code128_Barcodestrings(41) = "231311"
        BarCode_Code128_Barcodestrings(42) = "112133"
        BarCode_Code128_Barcodestrings(43) = "112331"
        BarCode_Code128_Barcodestrings(44) = "132131"
        BarCode_Code128_Barcodestrings(45) = "113123"
        BarCode_Code128_Barcodestrings(46) = "113321"
        BarCode_Code128_Barcodestrings(47) = "133121"
        BarCode_Code128_Barcodestrings(48) = "313121"
        BarCode_Code128_Barcodestrings(49) = "211331"
        BarCode_Code128_Barcodestrings(50) = "231131"
        BarCode_Code128_Barcodestrings(51) = "213113"
        BarCode_Code128_Barcodestrings(52) = "213311"
        BarCode_Code128_Barcodestrings(53) = "213131"
        BarCode_Code128_Barcodestrings(54) = "311123"
        BarCode_Code128_Barcodestrings(55) = "311321"
        BarCode_Code128_Barcodestrings(56) = "331121"
        BarCode_Code128_Barcodestrings(57) = "312113"
        BarCode_Code128_Barcodestrings(58) = "312311"
        BarCode_Code128_Barcodestrings(59) = "332111"
        BarCode_Code128_Barcodestrings(60) = "314111"
        BarCode_Code128_Barcodestrings(61) = "221411"
        BarCode_Code128_Barcodestrings(62) = "431111"
        BarCode_Code128_Barcodestrings(63) = "111224"
        BarCode_Code128_Barcodestrings(64) = "111422"
        BarCode_Code128_Barcodestrings(65) = "121124"
        BarCode_Code128_Barcodestrings(66) = "121421"
        BarCode_Code128_Barcodestrings(67) = "141122"
        BarCode_Code128_Barcodestrings(68) = "141221"
        BarCode_Code128_Barcodestrings(69) = "112214"
        BarCode_Code128_Barcodestrings(70) = "112412"
        BarCode_Code128_Barcodestrings(71) = "122114"
        BarCode_Code128_Barcodestrings(72) = "122411"
        BarCode_Code128_Barcodestrings(73) = "142112"
        BarCode_Code128_Barcodestrings(74) = "142211"
        BarCode_Code128_Barcodestrings(75) = "241211"
        BarCode_Code128_Barcodestrings(76) = "221114"
        BarCode_Code128_Barcodestrings(77) = "413111"
        BarCode_Code128_Barcodestrings(78) = "241112"
        BarCode_Code128_Barcodestrings(79) = "134111"
        BarCode_Code128_Barcodestrings(80) = "111242"
        BarCode_Code128_Barcodestrings(81) = "121142"
        BarCode_Code128_Barcodestrings(82) = "121241"
        BarCode_Code128_Barcodestrings(83) = "114212"
        BarCode_Code128_Barcodestrings(84) = "124112"
        BarCode_Code128_Barcodestrings(85) = "124211"
        BarCode_Code128_Barcodestrings(86) = "411212"
        BarCode_Code128_Barcodestrings(87) = "421112"
        BarCode_Code128_Barcodestrings(88) = "421211"
        BarCode_Code128_Barcodestrings(89) = "212141"
        BarCode_Code128_Barcodestrings(90) = "214121"
        BarCode_Code128_Barcodestrings(91) = "412121"
        BarCode_Code128_Barcodestrings(92) = "111143"
        BarCode_Code128_Barcodestrings(93) = "111341"
        BarCode_Code128_Barcodestrings(94) = "131141"
        BarCode_Code128_Barcodestrings(95) = "114113"
        BarCode_Code128_Barcodestrings(96) = "114311"
        BarCode_Code128_Barcodestrings(97) = "411113"
        BarCode_Code128_Barcodestrings(98) = "411311"
        BarCode_Code128_Barcodestrings(99) = "113141"
        BarCode_Code128_Barcodestrings(100) = "114131"
        BarCode_Code128_Barcodestrings(101) = "311141"
        BarCode_Code128_Barcodestrings(102) = "411131"
        BarCode_Code128_Barcodestrings(103) = "211412"
        BarCode_Code128_Barcodestrings(104) = "211214"
        BarCode_Code128_Barcodestrings(105) = "211232"
        BarCode_Code128_Barcodestrings(106) = "2331112"
        ' Only a modifier of 5 clears this flag; Select Case runs just the matching branch, so 2,
        ' 3 and 4 leave it True. The converter uses the flag when deciding whether to switch into
        ' code set A.
        Dim bFirstCharCanBeModeA As Boolean = True
        Select Case bddModifier
            Case 2
            Case 3
            Case 4
            Case 5
                bFirstCharCanBeModeA = False
        End Select

        ' bcCodes starts with one slot; the converter reallocates it and reports in bcCodesLength
        ' how many entries are used.
        Dim bcCodes(0) As Integer, bcCodesLength As Integer
        BarCode_Code128_ConvertAsciiToCodes(bdaBCdata, bcCodes, bcCodesLength, bFirstCharCanBeModeA)

        ' The check value is computed from the start code and data values only, before it and the
        ' stop are appended.
        Dim chkDig As Integer = BarCode_Code128_CalculateCheckDigit(bcCodes, bcCodesLength)

        ' Each append uses ReDim Preserve to size the array to exactly bcCodesLength + 1 slots,
        ' keeping the earlier values, and writes the new value in the last slot.
        ReDim Preserve bcCodes(bcCodesLength)
        bcCodes(bcCodesLength) = chkDig
        bcCodesLength += 1

        ReDim Preserve bcCodes(bcCodesLength)
        ' 106 selects the stop pattern, the seven-element entry.
        bcCodes(bcCodesLength) = 106
        bcCodesLength += 1

        Dim theCodeString As String = ""
        Dim theCodeN As Integer = 0
        Dim i As Integer = 0
        For i = 0 To bcCodesLength - 1
            theCodeN = bcCodes(i)
            theCodeString = theCodeString & BarCode_Code128_Barcodestrings(theCodeN) & " "
        Next
        theCodeString = Trim(theCodeString)
        Dim bddElementLen_Pixels As Double = 0
        Dim X As Double = bddXpos
        Dim Y As Double = bddYpos
        Dim shouldBePainting As Boolean = True

        ' Each digit of the joined patterns advances X by that many modules. Painting alternates
        ' without resetting at the zero-width separators, which works because the entries up to
        ' 105 each have six digits, so every symbol starts with a bar.
        For i = 1 To theCodeString.Length
            If Mid(theCodeString, i, 1) = " " Then ' White
                bddElementLen_Pixels = 0
            Else
                ' At the six pixel default, a 3 becomes an 18 pixel element.
                bddElementLen_Pixels = Val(Mid(theCodeString, i, 1)) * bddModuleWidth_Pixels
                If shouldBePainting Then retRectangles.Add(New RectangleF(X, Y, bddElementLen_Pixels, bddElementHeight_Pixels))
                shouldBePainting = Not shouldBePainting
            End If
            X = X + bddElementLen_Pixels
        Next

        ' For data "12" the values are 105, 12, check 14 and 106. Three 11-module symbols plus the
        ' 13-module stop give 46 modules, which is 276 pixels at the default.
        retWidthOfBC = (X - bddXpos)
        retHeightOfBC = bddElementHeight_Pixels
        Exit Sub
    End Sub

    ''' <summary>
    ''' Weights the first two values by 1 and each later one by its position, then takes the sum mod
    ''' 103. For 104, 33, 34, 99, 12 (start B, "AB", switch to C, "12") the sum is 104 + 33 + 34*2 +
    ''' 99*3 + 12*4 = 550, and 550 mod 103 = 35.
    ''' </summary>
    Private Function BarCode_Code128_CalculateCheckDigit(ByRef bcCodes() As Integer, bcCodesLength As Integer) As Integer
        Dim i As Integer = 0
        Dim CheckWeight As Integer = 0
        Dim RollingWeight As Integer = 1
        For i = 0 To bcCodesLength - 1
            CheckWeight = CheckWeight + (bcCodes(i) * RollingWeight)
            ' The weight stays 1 after the start value so the first data value is also weighted 1;
            ' from there it rises by one per value.
            If i > 0 Then RollingWeight += 1
        Next

        CheckWeight = CheckWeight Mod 103

        Return CheckWeight
    End Function

    ''' <summary>
    ''' Fills bcCodes with the start code, the data values and any switch or shift codes. It calls
    ''' the step routine repeatedly until the 1-based read position passes the end of the data. Each
    ''' step consumes one character, or two digits in code set C, so the loop always advances.
    ''' </summary>
    Private Sub BarCode_Code128_ConvertAsciiToCodes(bdaBCdata As String, ByRef bcCodes() As Integer, ByRef bcCodesLength As Integer, allowModeA As Boolean)

        'return array bcCodes containing the codes that we can use for the barcode
        bcCodesLength = 0
        ' Code sets A and B hold ASCII 0-127 only: a character above has no code and is left out.
        bdaBCdata = New String(bdaBCdata.Where(Function(c) Asc(c) < 128).ToArray())
        Dim data_length = bdaBCdata.Length()
        Dim data_currpos As Integer = 1
        ' The working buffer has 10,001 slots; the caller later resizes it to the used length with
        ' ReDim Preserve.
        ReDim bcCodes(10000)
        Dim modeCurr As String = ""
        ' modeCurr persists across calls and starts empty, which makes the first step emit a start
        ' code.
        Do
            BarCode_Code128_ConvertAsciiToCodes_DoNextChars(modeCurr, bdaBCdata, data_currpos, bcCodes, bcCodesLength, allowModeA)

        Loop Until data_currpos > data_length

    End Sub

    ''' <summary>
    ''' Maps a character code to a symbol value for code set A or, for any other mode string, set B.
    ''' In A, carriage return 13 becomes 77 and "A" (65) becomes 33; in B, "A" is also 33 and "a"
    ''' (97) becomes 65.
    ''' </summary>
    Private Function BarCode_Code128_ConvertAsciiToCodes_GetCodeFromAsciiValue(inpAsc As Integer, currMode As String) As Integer
        Dim retCode As Integer = -1
        If currMode = "A" Then
            ' In set A, control characters 0 to 31 map to values 64 to 95, and characters from 32
            ' up map to their ASCII value minus 32.
            If inpAsc >= 32 Then retCode = inpAsc - 32 Else retCode = inpAsc + 64
        Else
            retCode = inpAsc - 32
        End If
        Return retCode
    End Function

    ''' <summary>
    ''' Performs one encoding step. The mode blocks run in the order C, A, B, empty, and a block
    ''' that changes currMode lets a later block in the same call check the new mode, so a switch
    ''' out of C into B or A goes through those checks too. Any switch code (99 to C, 100 to B, 101
    ''' to A) or shift code 98 is written first, then one value for the current character or digit
    ''' pair. A shift sets thisMode for this step only and leaves currMode unchanged.
    ''' </summary>
    Private Sub BarCode_Code128_ConvertAsciiToCodes_DoNextChars(ByRef currMode As String, bdaBCdata As String, ByRef currPos As Integer, ByRef bcCodes() As Integer, ByRef bcCodesLength As Integer, allowModeA As Boolean)
        Dim thisMode As String = ""

        If currMode = "C" Then
            ' Staying in C needs the next two characters both to be digits; a single digit at the
            ' end fails the test.
            If BarCode_Code128_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) Then
                'We are in C and it looks like we can carry on in C ... do nothing (YET)
            Else
                'not BarCode_Code128_AreBytesWithinRange(48, 57) so we have to go into another mode...
                If Not Asc(Mid$(bdaBCdata, currPos, 1)) < 32 Then
                    ' A non-control character leaves C for B; a control character leaves for A
                    ' only when allowModeA is set.
                    bcCodes(bcCodesLength) = 100
                    bcCodesLength += 1
                    currMode = "B"
                Else
                    If allowModeA Then
                        bcCodes(bcCodesLength) = 101
                        bcCodesLength += 1
                        currMode = "A"
                    End If
                End If
            End If
        End If

        If currMode = "A" Then
            ' Two digits ahead always cause a latch from A to C.
            If BarCode_Code128_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) Then
                'We are in A and it looks like we should swap to C ... do so now
                bcCodes(bcCodesLength) = 99
                bcCodesLength += 1
                currMode = "C"
            Else
                ' Codes up to 95 exist in set A, so they are emitted without a switch.
                If Not Asc(Mid$(bdaBCdata, currPos, 1)) > 95 Then
                    'We are in A and it looks like we can carry on in A ... do nothing (YET)
                Else
                    ' Two lower-range characters ahead justify a latch to B. A single one gets
                    ' shift 98 instead, so only this value is coded in B while the mode stays A.
                    If BarCode_Code128_AreBytesWithinRange(bdaBCdata, currPos, 2, 96, 127) Then
                        bcCodes(bcCodesLength) = 100
                        bcCodesLength += 1
                        currMode = "B"
                    Else
                        bcCodes(bcCodesLength) = 98
                        bcCodesLength += 1
                        thisMode = "B"
                    End If
                End If
            End If
        End If

        If currMode = "B" Then
            If BarCode_Code128_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) Then
                'We are in B and it looks like we should swap to C ... do so now
                bcCodes(bcCodesLength) = 99
                bcCodesLength += 1
                currMode = "C"
            Else
                If Asc(Mid$(bdaBCdata, currPos, 1)) < 32 Then
                    'We are in B and it looks like we should swap to A ... do so now
                    If allowModeA Then
                        ' From B, a latch to A needs two characters in 0 to 32; otherwise a shift
                        ' covers just this control character.
                        If BarCode_Code128_AreBytesWithinRange(bdaBCdata, currPos, 2, 0, 32) Then
                            bcCodes(bcCodesLength) = 101
                            bcCodesLength += 1
                            currMode = "A"
                        Else
                            bcCodes(bcCodesLength) = 98
                            bcCodesLength += 1
                            thisMode = "A"
                        End If
                    End If
                Else
                    'We are in B and it looks like we can carry on in B ... do nothing
                End If
            End If
        End If

        ' This block handles the first step only. A digit pair starts in C (105), a printable
        ' character in B (104) and a control character in A (103). For example "AB12" gives 104,
        ' 33, 34, 99, 12.
        If currMode = "" Then
            If BarCode_Code128_AreBytesWithinRange(bdaBCdata, currPos, 2, 48, 57) Then
                bcCodes(bcCodesLength) = 105
                bcCodesLength += 1
                currMode = "C"
            Else
                If Asc(Mid$(bdaBCdata, currPos, 1)) >= 32 Then
                    bcCodes(bcCodesLength) = 104
                    bcCodesLength += 1
                    currMode = "B"
                Else
                    bcCodes(bcCodesLength) = 103
                    bcCodesLength += 1
                    currMode = "A"
                End If
            End If
        End If

        ' Without a shift, the value is coded in the current mode.
        If thisMode = "" Then thisMode = currMode

        Select Case thisMode
            Case "A"
                bcCodes(bcCodesLength) = BarCode_Code128_ConvertAsciiToCodes_GetCodeFromAsciiValue(Asc(Mid(bdaBCdata, currPos, 1)), thisMode)
                bcCodesLength += 1
                currPos += 1
            Case "B"
                bcCodes(bcCodesLength) = BarCode_Code128_ConvertAsciiToCodes_GetCodeFromAsciiValue(Asc(Mid(bdaBCdata, currPos, 1)), thisMode)
                bcCodesLength += 1
                currPos += 1
            Case "C"
                ' In C the two digits become one value, with "07" giving 7, and the position moves
                ' on by two.
                bcCodes(bcCodesLength) = Val(Mid(bdaBCdata, currPos, 2))
                bcCodesLength += 1
                currPos += 2
        End Select

    End Sub

    ''' <summary>
    ''' Checks whether numBytesToRead characters from the 1-based startPos all have codes in valMin
    ''' to valMax inclusive. Running past the end returns False, so a lone trailing digit never
    ''' counts as a pair for code set C.
    ''' </summary>
    Private Function BarCode_Code128_AreBytesWithinRange(inpString As String, startPos As Integer, numBytesToRead As Integer, valMin As Integer, valMax As Integer) As Boolean
        Dim lenInpString As Integer = inpString.Length()
        Dim i As Integer

        For i = startPos To startPos + numBytesToRead - 1
            If i > lenInpString Then
                Return False
            End If
            If Asc(Mid(inpString, i, 1)) < valMin Or Asc(Mid(inpString, i, 1)) > valMax Then
                Return False
            End If
        Next i

        Return True
    End Function


#End Region
End Module
