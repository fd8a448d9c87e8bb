''' <summary>
''' Models a tree of printed objects, each with a position in its parent's units and rotated frame,
''' a size in its own units, and text and font data. Any node can be resolved to an upright
''' rectangle in the topmost container's units. GetAbsoluteRect walks the parent chain from the root
''' down. At each level it turns the parent's offset by the rotation gathered so far and scales it
''' by the chain of dpi ratios. It then hands the node's own box to
''' AFPcondenser_XML_GetRotatedDimensions and caches the result in the protected fields.
''' GetSubObjectsBounds and ToAbsoluteObject build on that cached rectangle, and no method here
''' clears it, so parents, rectangles, rotations and dpi must be final before the first call.
''' </summary>
Public Class XMLprnObj
    Public objParent As XMLprnObj
    Public objType As XMLprn_ObjType
    Public objName As String = ""
    ''' <summary>
    ''' Key that FindSubObject matches against.
    ''' </summary>
    Public objPrnOffset As Long
    Public objXMLoffset As Long
    ''' <summary>
    ''' X and Y are in the parent's units and frame, while Width and Height are in this object's own
    ''' dpi, as GetAbsoluteRect scales them.
    ''' </summary>
    Public objRect_Pixels As RectangleF
    ''' <summary>
    ''' Degrees of the inline axis; GetAbsoluteRect places children only when the accumulated value
    ''' is 0, 90, 180 or 270.
    ''' </summary>
    Public objRotationX As Double = 0
    ''' <summary>
    ''' Kept 90 degrees ahead of objRotationX, as ToAbsoluteObject sets it; GetAbsoluteRect does not
    ''' read it.
    ''' </summary>
    Public objRotationY As Double = 90
    ''' <summary>
    ''' Ratios of a node's dpi to its parent's convert sizes between their units, so zero would
    ''' divide by zero in GetAbsoluteRect.
    ''' </summary>
    Public dpiX As Double
    Public dpiY As Double
    Public foreColor As Integer = 0
    Public txtString As String = ""
    ''' <summary>
    ''' Distance from the top of the box to its origin along the baseline direction, in own units.
    ''' </summary>
    Public txtBaselineOffset As Double
    Public fntCodedFont As String = ""
    Public fntCodePage As String = ""
    Public fntCharSet As String = ""
    Public fntFaceName As String = ""
    ''' <summary>
    ''' Filled once by GetAbsoluteRect and returned on every later call.
    ''' </summary>
    Protected StoredAbsRect As New RectangleF(0, 0, 0, 0)
    Protected IsAbsRectStored As Boolean = False
End Class

Public Class XMLprnObjectTreeNode
    Inherits XMLprnObj
    ''' <summary>
    ''' Adding a node here does not set its objParent, yet GetAbsoluteRect follows objParent only.
    ''' </summary>
    Public subObjects As New List(Of XMLprnObjectTreeNode)
    Private StoredBLoffset As Double = 0


    Public Function GetAbsoluteRect(Optional ByRef retBLoffset As Double = 0, Optional ByRef retRotationX As Double = 0) As RectangleF
        retRotationX = objRotationX
        ' The first result is cached, so later changes to this object's or any parent's fields are
        ' not reflected. A cached call sets retRotationX and returns the stored baseline offset in
        ' retBLoffset.
        If IsAbsRectStored Then
            retBLoffset = StoredBLoffset
            Return StoredAbsRect
        End If

        Dim obj As XMLprnObj = Me
        Dim objAbsRect As RectangleF = obj.objRect_Pixels

        Dim parentsList As New List(Of XMLprnObj)
        Do While True
            If IsNothing(obj.objParent) Then
                Exit Do
            Else
                Dim p As XMLprnObj = obj.objParent
                parentsList.Add(p)
                obj = p
            End If
        Loop

        ' The list was filled nearest parent first, so reversing it lets the loop run from the
        ' root down to the direct parent.
        parentsList.Reverse()

        ' startRot is the angle of the current frame's x axis and endRot of its y axis; each
        ' branch below accepts y only when it is 90 degrees clockwise of x, written as +90 or,
        ' after wrapping, -270.
        Dim startRot As Double = 0
        Dim endRot As Double = startRot + 90
        Dim OffsetX As Double = 0
        Dim OffsetY As Double = 0
        Dim dpfX As Double = 1
        Dim dpfY As Double = 1
        Dim rotMod As Double
        For n As Integer = 0 To parentsList.Count - 1
            ' For example, in a frame turned 90 degrees a parent at (30,10) moves the origin 10
            ' left and 30 down, because page y grows downward.
            If (startRot = 0) AndAlso (endRot = startRot + 90 Or endRot = startRot - 270) Then 'portrait
                OffsetX += parentsList(n).objRect_Pixels.X * dpfX
                OffsetY += parentsList(n).objRect_Pixels.Y * dpfY
            ElseIf (startRot = 90) AndAlso (endRot = startRot + 90 Or endRot = startRot - 270) Then 'landscape
                OffsetX -= parentsList(n).objRect_Pixels.Y * dpfY
                OffsetY += parentsList(n).objRect_Pixels.X * dpfX
            ElseIf (startRot = 180) AndAlso (endRot = startRot + 90 Or endRot = startRot - 270) Then 'reverse portrait
                OffsetX -= parentsList(n).objRect_Pixels.X * dpfX
                OffsetY -= parentsList(n).objRect_Pixels.Y * dpfY
            ElseIf (startRot = 270) AndAlso (endRot = startRot + 90 Or endRot = startRot - 270) Then 'reverse landscape
                OffsetX += parentsList(n).objRect_Pixels.Y * dpfY
                OffsetY -= parentsList(n).objRect_Pixels.X * dpfX
            Else
                MsgBox("Error - unknown rotation.")
            End If

            ' Adds this parent's rotation while keeping the gap between axes: startRot 270 and
            ' endRot 0 plus 90 give 360 and 90, which Mod wraps to 0 and 90.
            rotMod = endRot - startRot
            startRot += parentsList(n).objRotationX
            endRot = startRot + rotMod
            startRot = startRot Mod 360
            endRot = endRot Mod 360

            ' dpf converts parent n-1 units into root units; it is updated after the offset,
            ' because parent n's position is given in parent n-1 units. For example, a root at 240
            ' dpi and a parent at 300 give 0.8.
            If n > 0 Then
                dpfX *= parentsList(n - 1).dpiX / parentsList(n).dpiX
                dpfY *= parentsList(n - 1).dpiY / parentsList(n).dpiY
            End If
        Next

        ' Own position is in the direct parent's units, so the factor is used before it is
        ' adjusted for this node's dpi.
        OffsetX += objRect_Pixels.X * dpfX
        OffsetY += objRect_Pixels.Y * dpfY

        rotMod = endRot - startRot
        startRot += objRotationX
        endRot = startRot + rotMod
        startRot = startRot Mod 360
        endRot = endRot Mod 360

        ' Example: last parent 240 dpi and this node 300 dpi turn a width of 500 into 400; with no
        ' parents the factor stays 1.
        If parentsList.Count > 0 Then
            dpfX *= (parentsList(parentsList.Count - 1).dpiX / dpiX)
            dpfY *= (parentsList(parentsList.Count - 1).dpiY / dpiY)
        End If

        Dim fullWidth As Double = (objRect_Pixels.Width * dpfX)
        Dim fullHeight As Double = (objRect_Pixels.Height * dpfY)
        ' The baseline offset is only scaled here; AFPcondenser_XML_GetRotatedDimensions reads it
        ' but leaves it unchanged.
        retBLoffset = txtBaselineOffset * dpfY

        If objType = XMLprn_ObjType.Text Then
            AFPcondenser_XML_GetRotatedDimensions(OffsetX, OffsetY, fullWidth, fullHeight, CInt(startRot), retBLoffset)
        Else
            AFPcondenser_XML_GetRotatedDimensions(OffsetX, OffsetY, fullWidth, fullHeight, CInt(startRot), retBLoffset)
        End If

        ' Only this node's own rotation is returned; ToAbsoluteObject adds the ancestors'.
        retRotationX = retRotationX Mod 360

        Dim retAbsRect As New RectangleF(CSng(OffsetX), CSng(OffsetY), CSng(fullWidth), CSng(fullHeight))
        StoredAbsRect = New RectangleF(retAbsRect.Location, retAbsRect.Size)
        StoredBLoffset = retBLoffset
        IsAbsRectStored = True

        Return retAbsRect
    End Function

    ''' <summary>
    ''' Turns a box given at its origin in a rotated frame (width along the inline direction,
    ''' height along the baseline direction, the origin blOffset below its top) into the upright
    ''' box it covers on the page. Rotation is 0, 90, 180 or 270 degrees clockwise.
    ''' </summary>
    Private Sub AFPcondenser_XML_GetRotatedDimensions(ByRef OffsetX As Double, ByRef OffsetY As Double, ByRef fullWidth As Double, ByRef fullHeight As Double, ByVal rotation As Integer, ByRef blOffset As Double)
        ' i runs along the inline axis from the origin, and b runs along the baseline axis from
        ' the top edge to the bottom. Each case maps both ranges onto page axes, lower edge first.
        Dim i1 As Double = 0, i2 As Double = fullWidth
        Dim b1 As Double = -blOffset, b2 As Double = fullHeight - blOffset
        Dim x1 As Double, x2 As Double, y1 As Double, y2 As Double

        ' Normalises negative angles too, so -90 is treated as 270.
        Select Case ((rotation Mod 360) + 360) Mod 360
            Case 90
                ' Example: origin (100,50), width 40, height 10, blOffset 8 gives x 98 to 108 and
                ' y 50 to 90, so width and height swap.
                x1 = OffsetX - b2 : x2 = OffsetX - b1 : y1 = OffsetY + i1 : y2 = OffsetY + i2
            Case 180
                x1 = OffsetX - i2 : x2 = OffsetX - i1 : y1 = OffsetY - b2 : y2 = OffsetY - b1
            Case 270
                x1 = OffsetX + b1 : x2 = OffsetX + b2 : y1 = OffsetY - i2 : y2 = OffsetY - i1
            Case Else
                ' At 0 degrees the box is moved up by blOffset, so the origin lies on the
                ' baseline.
                x1 = OffsetX + i1 : x2 = OffsetX + i2 : y1 = OffsetY + b1 : y2 = OffsetY + b2
        End Select

        OffsetX = x1
        OffsetY = y1
        fullWidth = x2 - x1
        fullHeight = y2 - y1
    End Sub

    Private Sub SwapValues(ByRef inpVal1 As Double, ByRef inpVal2 As Double)
        Dim x As Double = inpVal1
        inpVal1 = inpVal2
        inpVal2 = x
    End Sub

    Public Sub GetSubObjectsBounds(ByRef retSubObjectsBoundsAbs As RectangleF, ByRef retSubObjectsBoundsRel As RectangleF, Optional recurseSubObjects As Boolean = False)
        Dim x_BLoffsetX As Double = 0
        Dim x_BLoffsetY As Double = 0
        ' This also fills the cache; the second argument receives this node's rotation, not an
        ' offset.
        Dim objBoundsAbs As RectangleF = GetAbsoluteRect(x_BLoffsetX, x_BLoffsetY)

        Dim Ltmp As Single = 0.0F
        Dim Ttmp As Single = 0.0F
        Dim Rtmp As Single = 0.0F
        Dim Btmp As Single = 0.0F
        retSubObjectsBoundsAbs = New RectangleF(Ltmp, Ttmp, Rtmp - Ltmp + 1, Btmp - Ttmp + 1)
        ' Seeding with the first child's rectangle keeps the page origin out of the union.
        If subObjects.Count > 0 Then retSubObjectsBoundsAbs = subObjects(0).GetAbsoluteRect()

        GetSubObjectsBounds_Prv(retSubObjectsBoundsAbs, recurseSubObjects)
        Ltmp = retSubObjectsBoundsAbs.Left
        Ttmp = retSubObjectsBoundsAbs.Top
        ' Subtracting one turns Right and Bottom back into last-pixel edges for the width formula
        ' below.
        Rtmp = retSubObjectsBoundsAbs.Right - 1
        Btmp = retSubObjectsBoundsAbs.Bottom - 1

        ' The ratio of own-unit size to page size maps page edges into this node's units. For
        ' example, 500 over 400 turns a left edge of 120 into 150; a zero page width yields
        ' infinity or NaN.
        Dim scaleX As Double = (objRect_Pixels.Width / objBoundsAbs.Width)
        Dim scaleY As Double = (objRect_Pixels.Height / objBoundsAbs.Height)

        Dim Lr As Single = 0
        Dim Tr As Single = 0
        Dim Rr As Single = 0
        Dim Br As Single = 0

        Lr = CSng(Ltmp * scaleX)
        Tr = CSng(Ttmp * scaleY)
        Rr = CSng(Rtmp * scaleX)
        Br = CSng(Btmp * scaleY)
        retSubObjectsBoundsRel = New RectangleF(Lr, Tr, Rr - Lr + 1, Br - Tr + 1)
    End Sub

    Public Sub GetSubObjectsBounds_Prv(ByRef retSubObjectsBoundsAbs As RectangleF, Optional recurseSubObjects As Boolean = False)
        ' The incoming rectangle is widened, never shrunk, by every child's absolute rectangle.
        Dim x_Lstore As Single = retSubObjectsBoundsAbs.Left
        Dim x_Tstore As Single = retSubObjectsBoundsAbs.Top
        Dim x_Rstore As Single = retSubObjectsBoundsAbs.Right
        Dim x_Bstore As Single = retSubObjectsBoundsAbs.Bottom

        Dim objImgPos, objImgOrigin As RectangleF
        Dim subObj As XMLprnObjectTreeNode = Nothing
        For n As Integer = 0 To subObjects.Count - 1
            subObj = subObjects(n)
            objImgPos = subObj.objRect_Pixels
            objImgOrigin = subObj.GetAbsoluteRect()

            If objImgOrigin.Left < x_Lstore Then x_Lstore = objImgOrigin.Left
            If objImgOrigin.Top < x_Tstore Then x_Tstore = objImgOrigin.Top
            If objImgOrigin.Right > x_Rstore Then x_Rstore = objImgOrigin.Right
            If objImgOrigin.Bottom > x_Bstore Then x_Bstore = objImgOrigin.Bottom
        Next
        retSubObjectsBoundsAbs = New RectangleF(x_Lstore, x_Tstore, x_Rstore - x_Lstore + 1, x_Bstore - x_Tstore + 1)

        ' Each child folds its own children into the same rectangle, but its call passes no flag,
        ' so only grandchildren are added.
        If recurseSubObjects Then
            For n As Integer = 0 To subObjects.Count - 1
                subObj = subObjects(n)
                subObj.GetSubObjectsBounds_Prv(retSubObjectsBoundsAbs)
            Next
        End If

    End Sub


    ''' <summary>
    ''' Returns the object at the end of the objParent chain, or Me for a root.
    ''' </summary>
    Public Function GetTopmostContainer() As XMLprnObj
        If IsNothing(objParent) Then Return Me

        Dim obj As XMLprnObj = Me
        Dim res As XMLprnObj
        Dim parentsList As New List(Of XMLprnObj)
        Do While True
            If IsNothing(obj.objParent) Then
                Exit Do
            Else
                Dim p As XMLprnObj = obj.objParent
                parentsList.Add(p)
                obj = p
            End If
        Loop

        res = obj
        Return res
    End Function

    Public Function ToAbsoluteObject() As XMLprnObj
        Dim absObj As New XMLprnObj
        Dim baselineOffs As Double
        Dim rotX As Double
        Dim absRect As RectangleF = GetAbsoluteRect(baselineOffs, rotX)
        ' Total rotation is the sum along the chain; for example, 90 under a 270 parent wraps to
        ' 0, giving rotY 90.
        Dim rotParent As XMLprnObj = objParent
        Do While Not IsNothing(rotParent)
            rotX += rotParent.objRotationX
            rotParent = rotParent.objParent
        Loop
        rotX = rotX Mod 360
        Dim rotY As Double = (rotX + 90) Mod 360
        ' The dpi is copied from this node even though the rectangle is in the topmost container's
        ' units, and objParent is left empty.
        absObj.dpiX = dpiX
        absObj.dpiY = dpiY
        absObj.fntCharSet = fntCharSet
        absObj.fntCodedFont = fntCodedFont
        absObj.fntCodePage = fntCodePage
        absObj.fntFaceName = fntFaceName
        absObj.foreColor = foreColor
        absObj.objName = objName
        absObj.objPrnOffset = objPrnOffset
        absObj.objRect_Pixels = absRect
        absObj.objRotationX = rotX
        absObj.objRotationY = rotY
        absObj.objType = objType
        absObj.objXMLoffset = objXMLoffset
        absObj.txtBaselineOffset = baselineOffs
        absObj.txtString = txtString

        Return absObj
    End Function

    ''' <summary>
    ''' Depth-first search in child order that returns this node or the first descendant with the
    ''' given offset, or Nothing if none has it.
    ''' </summary>
    Public Function FindSubObject(objPrnOffset As Long) As XMLprnObjectTreeNode
        If Me.objPrnOffset = objPrnOffset Then
            Return Me
        Else
            Dim subObj As XMLprnObjectTreeNode = Nothing
            Dim subObj_found As XMLprnObjectTreeNode = Nothing
            For Each subObj In subObjects
                subObj_found = subObj.FindSubObject(objPrnOffset)
                If Not IsNothing(subObj_found) Then Return subObj_found
            Next
            Return Nothing
        End If
    End Function

End Class
