''' <summary>
''' Shows one page's objects as on-screen controls inside a picture box, with a tree listing them
''' and a list view of properties for the selected tree node. On load, the picture box is sized from
''' the page size, the destination DPI and the viewer's current zoom. The box, tree and tooltip are
''' then handed to AFPvwr_DisplayPageObjects_AsControls to fill. Tree nodes and controls carry an
''' AFPvwr_PgObjectInfo in their Tag, linking the relative and absolute object data, its on-screen
''' control and its tree node. Ctrl+wheel rescales the box using the form's own zoom field, and
''' closing disposes what was built under pbxObjects.
''' </summary>
Public Class frmPageObjects
    ''' <summary>
    ''' Zoom in percent, separate from the global AFPvwr_CurrZoom so that wheel zooming here leaves
    ''' the viewer's zoom untouched; it is reset from the global in Load, before the picture box is
    ''' sized.
    ''' </summary>
    Public objInspector_CurrZoom As Double = AFPvwr_CurrZoom

    Private Sub frmPageObjects_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Releases the sub-objects created under pbxObjects at load, before the form goes away.
        AFPvwr_DisplayPageObjects_DisposeSubObjects(pbxObjects)
    End Sub

    Private Sub frmPageObjects_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim dpiXdest, dpiYdest As Integer
        Dim xOffset, yOffset As Integer
        Dim cImg As Integer

        ' Make sure ScrollBar is visible 
        SplitContainer1.Panel1.AutoScroll = True
        ' Both scroll positions start at the top-left before the picture box is laid out.
        SplitContainer1.Panel1.VerticalScroll.Value = 0
        SplitContainer1.Panel1.HorizontalScroll.Value = 0

        xOffset = 0
        yOffset = 0
        cImg = 0
        ' dpiXdest is read below and is not set anywhere else in this method, so the width
        ' calculation depends on this call filling it.
        Call Display_GetInfo(xOffset, yOffset, dpiXdest, dpiYdest, cImg)

        ' Reset Placement
        pbxObjects.Top = pbxObjects.Left
        pbxObjects.Scale(New SizeF(1.0, 1.0))
        SplitContainer1.AutoScrollPosition = New Point(0, 0)
        ' The wheel handler computes its scale ratios from this field, so it must match the zoom
        ' used for sizing just below.
        objInspector_CurrZoom = AFPvwr_CurrZoom

        ' Set Conversion Factor
        Dim cF As Integer = 32

        xOffset = pbxObjects.Left

        ' Convert Width_Height to pixel due to Resolution Settings of Printer Drivers
        pbxObjects.Width = AFPvwr_PageW * (dpiXdest / AFPvwr_PageDPIx) * (AFPvwr_CurrZoom / 100)
        ' Height follows the page aspect ratio rather than converting PageH separately, e.g. 816 *
        ' 2200 / 1700 = 1056.
        pbxObjects.Height = pbxObjects.Width * (AFPvwr_PageH / AFPvwr_PageW)

        ' Creates the object controls inside pbxObjects, the tree nodes and their tooltips, with
        ' the Tags that the handlers below read.
        Call AFPvwr_DisplayPageObjects_AsControls(pbxObjects, tvwObjects, ToolTip1)
    End Sub


    Private Sub frmPageObjects_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel

        Dim zoomout As New KeyEventArgs(Keys.Down)
        Dim zoomin As New KeyEventArgs(Keys.Up)
        Dim newZ As Double

        ' The False branch is empty, so the wheel does nothing here unless Ctrl is held.
        Select Case My.Computer.Keyboard.CtrlKeyDown
            Case False
            Case Else
                ' Zoom in With Control Key
                newZ = objInspector_CurrZoom
                Select Case e.Delta
                    Case Is > 0
                        ' Zooming in multiplies by 1.2 and rounds to a whole percent, e.g. 100
                        ' becomes 120.
                        newZ = CInt(objInspector_CurrZoom * 1.2)
                    Case Else
                        ' Zooming out divides by 1.2 only while zoom is at least 50, e.g. 100
                        ' becomes 83; below 50, newZ keeps the current value, so the ratio below
                        ' is 1 and nothing changes.
                        If objInspector_CurrZoom >= 50 Then newZ = CInt(objInspector_CurrZoom / 1.2)
                End Select
                ' Control.Scale scales the picture box together with its child controls, so the
                ' object controls keep their places on the page; the factor is relative, e.g. 120
                ' / 100 = 1.2.
                pbxObjects.Scale(New SizeF(newZ / objInspector_CurrZoom, newZ / objInspector_CurrZoom))
                objInspector_CurrZoom = newZ
        End Select

        zoomin = Nothing
        zoomout = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the property list for the selected node through several independent type checks,
    ''' each appending rows, so their order sets the row order; each row has the value first and its
    ''' label as sub-item. Every type then gets the file offset, and its control is flashed.
    ''' </summary>
    Private Sub tvwObjects_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvwObjects.AfterSelect
        Dim pgObjInfo As AFPvwr_PgObjectInfo
        Dim itemX As ListViewItem
        Dim wasVisible As Boolean


        lvwObjectProps.Items.Clear()
        ' With no selection the list stays empty and nothing is flashed.
        If IsNothing(tvwObjects.SelectedNode) Then Exit Sub

        pgObjInfo = tvwObjects.SelectedNode.Tag

        ' Only these types get a name row; Text, Rect and Tag get none here, and Tag shows objName
        ' later as tagKey.
        Select Case pgObjInfo.relObj.objType
            Case XMLprn_ObjType.Page, XMLprn_ObjType.Image, XMLprn_ObjType.Vector, XMLprn_ObjType.Barcode, XMLprn_ObjType.Group, XMLprn_ObjType.ObjContainer
                'Object-Name for Images, Page, Vectors
                itemX = New ListViewItem(pgObjInfo.relObj.objName)
                itemX.SubItems.Add("Name")
                lvwObjectProps.Items.Add(itemX)
            Case Else
        End Select

        Select Case pgObjInfo.relObj.objType
            ' Rect gets geometry rows, but Group and Tag get none; rows 0 to 4 come from relObj
            ' and rows 5 to 9 from absObj.
            Case XMLprn_ObjType.Page, XMLprn_ObjType.Image, XMLprn_ObjType.Rect, XMLprn_ObjType.Vector, XMLprn_ObjType.Barcode, XMLprn_ObjType.ObjContainer
                '0. X-Position - Relative
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.objRect_Pixels.X))
                itemX.SubItems.Add("rectX (relative)")
                lvwObjectProps.Items.Add(itemX)
                '1. Y-Position - Relative
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.objRect_Pixels.Y))
                itemX.SubItems.Add("rectY (relative)")
                lvwObjectProps.Items.Add(itemX)
                '2. Width - Relative
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.objRect_Pixels.Width))
                itemX.SubItems.Add("rectWidth (relative)")
                lvwObjectProps.Items.Add(itemX)
                '3. Height - Relative
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.objRect_Pixels.Height))
                itemX.SubItems.Add("rectHeight (relative)")
                lvwObjectProps.Items.Add(itemX)
                '4. Rotation - Relative
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.objRotationX))
                itemX.SubItems.Add("rectRotation (relative)")
                lvwObjectProps.Items.Add(itemX)

                '5. X-position - Absolute
                itemX = New ListViewItem(CStr(pgObjInfo.absObj.objRect_Pixels.X))
                itemX.SubItems.Add("rectX (absolute)")
                lvwObjectProps.Items.Add(itemX)
                '6. Y-Position - absolute
                itemX = New ListViewItem(CStr(pgObjInfo.absObj.objRect_Pixels.Y))
                itemX.SubItems.Add("rectY (absolute)")
                lvwObjectProps.Items.Add(itemX)
                '7. Width - absolute
                itemX = New ListViewItem(CStr(pgObjInfo.absObj.objRect_Pixels.Width))
                itemX.SubItems.Add("rectWidth (absolute)")
                lvwObjectProps.Items.Add(itemX)
                '8. Height - absolute
                itemX = New ListViewItem(CStr(pgObjInfo.absObj.objRect_Pixels.Height))
                itemX.SubItems.Add("rectHeight (absolute)")
                lvwObjectProps.Items.Add(itemX)
                '9. Rotation - absolute
                itemX = New ListViewItem(CStr(pgObjInfo.absObj.objRotationX))
                itemX.SubItems.Add("rectRotation (absolute)")
                lvwObjectProps.Items.Add(itemX)
            ' Text uses the same fields, but its relative Y is labelled as the baseline position.
            Case XMLprn_ObjType.Text
                '1. X-position - relative
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.objRect_Pixels.X))
                itemX.SubItems.Add("PosX (relative)")
                lvwObjectProps.Items.Add(itemX)
                '2. Y-Position (BaseLine) - relative
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.objRect_Pixels.Y))
                itemX.SubItems.Add("PosY BaseLine (relative)")
                lvwObjectProps.Items.Add(itemX)
                '3. Width - relative
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.objRect_Pixels.Width))
                itemX.SubItems.Add("textWidth (relative)")
                lvwObjectProps.Items.Add(itemX)
                '4. Height - relative
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.objRect_Pixels.Height))
                itemX.SubItems.Add("textHeight (relative)")
                lvwObjectProps.Items.Add(itemX)
                '5. Rotation - relative
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.objRotationX))
                itemX.SubItems.Add("textRotation (relative)")
                lvwObjectProps.Items.Add(itemX)

                '6. X-position - absolute
                itemX = New ListViewItem(CStr(pgObjInfo.absObj.objRect_Pixels.X))
                itemX.SubItems.Add("rectX (absolute)")
                lvwObjectProps.Items.Add(itemX)
                '7. Y-Position - absolute
                itemX = New ListViewItem(CStr(pgObjInfo.absObj.objRect_Pixels.Y))
                itemX.SubItems.Add("rectY (absolute)")
                lvwObjectProps.Items.Add(itemX)
                '8. Width - absolute
                itemX = New ListViewItem(CStr(pgObjInfo.absObj.objRect_Pixels.Width))
                itemX.SubItems.Add("rectWidth (absolute)")
                lvwObjectProps.Items.Add(itemX)
                '9. Height - absolute
                itemX = New ListViewItem(CStr(pgObjInfo.absObj.objRect_Pixels.Height))
                itemX.SubItems.Add("rectHeight (absolute)")
                lvwObjectProps.Items.Add(itemX)
                '10. Rotation - absolute
                itemX = New ListViewItem(CStr(pgObjInfo.absObj.objRotationX))
                itemX.SubItems.Add("rectRotation (absolute)")
                lvwObjectProps.Items.Add(itemX)
        End Select


        Select Case pgObjInfo.relObj.objType
            ' Rect and Tag get no DPI rows.
            Case XMLprn_ObjType.Page, XMLprn_ObjType.Image, XMLprn_ObjType.Text, XMLprn_ObjType.Vector, XMLprn_ObjType.Group, XMLprn_ObjType.Barcode, XMLprn_ObjType.ObjContainer
                '7. DPI - Horizontal
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.dpiX))
                itemX.SubItems.Add("dpiX (relative)")
                lvwObjectProps.Items.Add(itemX)
                '8. DPI - Vertical
                itemX = New ListViewItem(CStr(pgObjInfo.relObj.dpiY))
                itemX.SubItems.Add("dpiY (relative)")
                lvwObjectProps.Items.Add(itemX)
            Case Else
        End Select

        Select Case pgObjInfo.relObj.objType
            Case XMLprn_ObjType.Page, XMLprn_ObjType.Vector, XMLprn_ObjType.Text, XMLprn_ObjType.Barcode
                'Display color information in as Integer-Value, HexValue(RGB) and As Color
                Dim objColor As Integer = pgObjInfo.relObj.foreColor
                itemX = New ListViewItem(CStr(objColor))
                itemX.SubItems.Add("intColor")
                lvwObjectProps.Items.Add(itemX)

                ' Left-pads to six hex digits, e.g. 255 gives "FF", then "000000FF", then
                ' "0000FF"; a value with more than six hex digits keeps only the lowest six.
                Dim hexString As String = Strings.Right("000000" & Hex(objColor), 6)
                itemX = New ListViewItem(hexString)
                itemX.SubItems.Add("hexColor")
                lvwObjectProps.Items.Add(itemX)

                itemX = New ListViewItem("")
                ' Without this, the item's own style would override the back colour set on its
                ' sub-item below.
                itemX.UseItemStyleForSubItems = False

                itemX.SubItems.Add("clrColor")
                lvwObjectProps.Items.Add(itemX)
                ' SubItems(0) is the item's own blank value cell. FromArgb(Integer) reads alpha
                ' from the high byte, which is 0 for a plain RGB value like 255, giving a
                ' transparent colour.
                itemX.SubItems(0).BackColor = System.Drawing.Color.FromArgb(objColor)
                ' Forcing alpha to 255 keeps the RGB value and makes the swatch visible, e.g. 255
                ' becomes opaque blue.
                itemX.SubItems(0).BackColor = System.Drawing.Color.FromArgb(255, itemX.SubItems(0).BackColor)

            Case Else
        End Select

        ' Show TagName for Text and Variables
        Select Case pgObjInfo.relObj.objType
            ' Tag objects show their name as the key and txtString as the value.
            Case XMLprn_ObjType.Tag
                itemX = New ListViewItem(pgObjInfo.relObj.objName)
                itemX.SubItems.Add("tagKey")
                lvwObjectProps.Items.Add(itemX)
                itemX = New ListViewItem(pgObjInfo.relObj.txtString)
                itemX.SubItems.Add("tagValue")
                lvwObjectProps.Items.Add(itemX)

            Case XMLprn_ObjType.Text
                itemX = New ListViewItem(pgObjInfo.relObj.fntCodedFont)
                itemX.SubItems.Add("fntCodedFont")
                lvwObjectProps.Items.Add(itemX)

                itemX = New ListViewItem(pgObjInfo.relObj.fntCodePage)
                itemX.SubItems.Add("fntCodePage")
                lvwObjectProps.Items.Add(itemX)

                itemX = New ListViewItem(pgObjInfo.relObj.fntCharSet)
                itemX.SubItems.Add("fntCharSet")
                lvwObjectProps.Items.Add(itemX)

                itemX = New ListViewItem(pgObjInfo.relObj.fntFaceName)
                itemX.SubItems.Add("fntFaceName")
                lvwObjectProps.Items.Add(itemX)

                itemX = New ListViewItem(CStr(pgObjInfo.relObj.txtBaselineOffset))
                itemX.SubItems.Add("txtBaseLineOffset")
                lvwObjectProps.Items.Add(itemX)

                itemX = New ListViewItem(pgObjInfo.relObj.txtString)
                itemX.SubItems.Add("txtString")
                lvwObjectProps.Items.Add(itemX)
        End Select

        ' Print File-Offset
        itemX = New ListViewItem(CStr(pgObjInfo.relObj.objPrnOffset))
        itemX.SubItems.Add("fileOffset")
        lvwObjectProps.Items.Add(itemX)


        '^^^^^^^^^^^^^^^^
        ' Flash Object
        wasVisible = pgObjInfo.ctrlOnScreen.Visible
        pgObjInfo.ctrlOnScreen.Visible = True
        Call AFPvwr_FlashControl(pgObjInfo.ctrlOnScreen, System.Drawing.Color.Pink)
        pgObjInfo.ctrlOnScreen.Visible = wasVisible

        ' End of tvwObjects_AfterSelect 
    End Sub

    ''' <summary>
    ''' Brings each text control to the front of the picture box's z-order; controls whose Tag holds
    ''' no object info are skipped.
    ''' </summary>
    Private Sub BringAllTextToFrontToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BringAllTextToFrontToolStripMenuItem.Click
        Dim ctrlOnScreen As Control
        Dim pgObjInfo As AFPvwr_PgObjectInfo
        Dim tnParent As TreeNode

        For i As Integer = 0 To pbxObjects.Controls.Count - 1
            ctrlOnScreen = pbxObjects.Controls(i)
            pgObjInfo = ctrlOnScreen.Tag
            If IsNothing(pgObjInfo) Then Continue For

            Select Case pgObjInfo.relObj.objType
                Case XMLprn_ObjType.Text
                    ctrlOnScreen.BringToFront()
            End Select
            tnParent = pgObjInfo.nodeInTree

        Next
    End Sub

    Private Sub mnuPgObjects_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles mnuPgObjects.Opening

    End Sub

    ''' <summary>
    ''' Sends the control in AFPvwr_PgObjRightClicked to the back. The first root node's control is
    ''' then sent behind it so that it stays the bottom layer, and pbxObjects goes behind its own
    ''' siblings.
    ''' </summary>
    Private Sub SendToBackToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendToBackToolStripMenuItem.Click
        Dim ctrlOnScreen As Control = AFPvwr_PgObjRightClicked
        Dim pgObjInfo As AFPvwr_PgObjectInfo

        ctrlOnScreen.SendToBack()
        pgObjInfo = tvwObjects.Nodes(0).Tag
        ctrlOnScreen = pgObjInfo.ctrlOnScreen
        ctrlOnScreen.SendToBack()
        pbxObjects.SendToBack()

    End Sub

    ''' <summary>
    ''' Brings the control in AFPvwr_PgObjRightClicked to the front. The first root node's control
    ''' is still sent to the back so that it remains beneath all the others.
    ''' </summary>
    Private Sub BringToFrontToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BringToFrontToolStripMenuItem.Click
        Dim ctrlOnScreen As Control = AFPvwr_PgObjRightClicked
        Dim pgObjInfo As AFPvwr_PgObjectInfo
        ctrlOnScreen.BringToFront()
        pgObjInfo = tvwObjects.Nodes(0).Tag
        ctrlOnScreen = pgObjInfo.ctrlOnScreen
        ctrlOnScreen.SendToBack()
        pbxObjects.SendToBack()

    End Sub
End Class
