''' <summary>
''' Shows the color of the screen pixel under the mouse and lets the user try out colors by hand. A
''' timer reads the cursor position, scales it by the DPI of the monitor under it, reads that pixel
''' from the screen device context, and shows it as RGB values, as whole-number CMYK values and as a
''' swatch. Ctrl+L toggles a lock flag that makes the timer skip all of this work. Separately, seven
''' test boxes convert in both directions: editing an RGB box recomputes the CMYK boxes and the
''' swatch, and editing a CMYK box recomputes the RGB boxes and the swatch. Each handler acts only
''' when its own box has focus, so the values it writes into the other set of boxes do not start a
''' conversion back.
''' </summary>
Public Class frmColorInfo
    'To update live GetPixel color: exact color under mouse.
    Private pxlPrevXY As Point = New Point(-1, -1)
    Private pxlPrevHWND As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Only frmColorInfo_KeyDown changes this flag, on Ctrl+L. While it is True, the tick handler
    ''' returns at once, so the last sampled values stay on screen.
    ''' </summary>
    Private pxlUpdateLocked As Boolean = False



    Private Sub frmColorInfo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        modAFPviewer.GetAllScreensDPIs()

        ' Centering only in the Normal state leaves a minimized or maximized window as it is.
        If Me.WindowState = FormWindowState.Normal Then Me.CenterToScreen()
        Me.Icon = frmMain.Icon

        Me.BringToFront()
        ' Copies the main form's always-on-top setting so this window follows the same stacking as
        ' frmMain.
        Me.TopMost = frmMain.TopMost
    End Sub

    ''' <summary>
    ''' Samples one pixel per tick. It does nothing while pxlUpdateLocked is set.
    ''' </summary>
    Private Sub tmrColorUpdater_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrColorUpdater.Tick 'For GetPixel
        If pxlUpdateLocked Then Exit Sub    'Prevent UI interference when locked.
        Dim pxlCurXY As Point = Cursor.Position
        Dim pxlCurHWND As IntPtr = WindowAPI_GetWindowFromPoint(pxlCurXY.X, pxlCurXY.Y)
        Dim pxlScreen As Screen = Screen.FromPoint(pxlCurXY)

        If pxlCurXY = pxlPrevXY Then
            If pxlCurHWND = pxlPrevHWND Then
            End If
        End If

        Dim dpiX As UInteger, dpiY As UInteger
        Dim pScreen As IntPtr = Display_GetMonitorFromPoint(pxlCurXY)
        ' Display_GetDPI fills dpiX and dpiY through its arguments, for the monitor that contains
        ' the cursor.
        Display_GetDPI(pScreen, dpiX, dpiY)

        ' Multiplies the coordinates by DPI/96 and rounds them. At 144 DPI a cursor at (100, 50)
        ' reads the pixel at (150, 75); at 96 DPI the point is unchanged.
        pxlCurXY = New Point(pxlCurXY.X * dpiX / 96, pxlCurXY.Y * dpiY / 96) 'Correct possible scaling errors
        Dim pxlDC As IntPtr = GetDC(IntPtr.Zero)   'DC of the screen (Arg = 0, otherwise window only)
        ' GetPixel returns the color as one packed integer, which is split into channels below.
        Dim retPxlColorLong As Integer = hDC_GetPixel(pxlDC, pxlCurXY.X, pxlCurXY.Y)
        ReleaseDC(IntPtr.Zero, pxlDC)   'We need to release, else drawing of screen gets messed up. Warning: Do NOT use ReleaseDC on a dc gotten with the CreateDC or GetDCEX API call. Use DeleteDC instead.

        Dim clsAFP As New clsAFP
        Dim pxlR As Integer, pxlG As Integer, pxlB As Integer, pxlC As Double, pxlM As Double, pxlY As Double, pxlK As Double
        ' The red, green and blue values from the packed color feed both the RGB boxes and the
        ' CMYK conversion.
        Color_Long_2_RGB(retPxlColorLong, pxlR, pxlG, pxlB)
        Color_RGB_2_CMYK100(pxlR, pxlG, pxlB, pxlC, pxlM, pxlY, pxlK)
        txPxlRed.Text = CStr(pxlR)
        txPxlGreen.Text = CStr(pxlG)
        txPxlBlue.Text = CStr(pxlB)

        ' CInt rounds the Double CMYK values half to even for display, so 37.5 becomes 38 and 36.5
        ' becomes 36.
        txPxlCyan.Text = CStr(CInt(pxlC))
        txPxlMagenta.Text = CStr(CInt(pxlM))
        txPxlYellow.Text = CStr(CInt(pxlY))
        txPxlBlack.Text = CStr(CInt(pxlK))

        ' Alpha is forced to 255 so the swatch is always opaque.
        txPxlExample.BackColor = Color.FromArgb(CInt(255), Color.FromArgb(pxlR, pxlG, pxlB))
    End Sub

    Private Sub txTestRed_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txTestRed.TextChanged
        Dim txSender As Control = DirectCast(sender, Control)
        ' Text set by the CMYK handlers arrives while this box is not focused, so it returns here.
        ' Without this check, the RGB and CMYK handlers would keep rewriting each other's boxes.
        If txSender.Focused = False Then Exit Sub

        ' Val reads the leading number and gives 0 for empty or non-numeric text, and the result
        ' is clamped to 0-255. For example, "300" becomes 255 and "abc" becomes 0. Only the
        ' computed color is clamped; the typed text is left as it is.
        Dim pxlR As Integer = Math.Max(0, Math.Min(255, CInt(Val(txTestRed.Text))))
        Dim pxlG As Integer = Math.Max(0, Math.Min(255, CInt(Val(txTestGreen.Text))))
        Dim pxlB As Integer = Math.Max(0, Math.Min(255, CInt(Val(txTestBlue.Text))))
        txTestExample.BackColor = Color.FromArgb(CInt(255), Color.FromArgb(pxlR, pxlG, pxlB))

        Dim pxlC As Double, pxlM As Double, pxlY As Double, pxlK As Double
        Color_RGB_2_CMYK100(pxlR, pxlG, pxlB, pxlC, pxlM, pxlY, pxlK)
        txTestCyan.Text = CStr(CInt(pxlC))
        txTestMagenta.Text = CStr(CInt(pxlM))
        txTestYellow.Text = CStr(CInt(pxlY))
        txTestBlack.Text = CStr(CInt(pxlK))
    End Sub

    ''' <summary>
    ''' Same steps as the red handler. Editing any RGB box recomputes from all three RGB boxes.
    ''' </summary>
    Private Sub txTestGreen_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txTestGreen.TextChanged
        Dim txSender As Control = DirectCast(sender, Control)
        If txSender.Focused = False Then Exit Sub

        Dim pxlR As Integer = Math.Max(0, Math.Min(255, CInt(Val(txTestRed.Text))))
        Dim pxlG As Integer = Math.Max(0, Math.Min(255, CInt(Val(txTestGreen.Text))))
        Dim pxlB As Integer = Math.Max(0, Math.Min(255, CInt(Val(txTestBlue.Text))))
        txTestExample.BackColor = Color.FromArgb(CInt(255), Color.FromArgb(pxlR, pxlG, pxlB))

        Dim pxlC As Double, pxlM As Double, pxlY As Double, pxlK As Double
        Color_RGB_2_CMYK100(pxlR, pxlG, pxlB, pxlC, pxlM, pxlY, pxlK)
        txTestCyan.Text = CStr(CInt(pxlC))
        txTestMagenta.Text = CStr(CInt(pxlM))
        txTestYellow.Text = CStr(CInt(pxlY))
        txTestBlack.Text = CStr(CInt(pxlK))
    End Sub

    ''' <summary>
    ''' Same steps as the red handler, triggered by the blue box.
    ''' </summary>
    Private Sub txTestBlue_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txTestBlue.TextChanged
        Dim txSender As Control = DirectCast(sender, Control)
        If txSender.Focused = False Then Exit Sub

        Dim pxlR As Integer = Math.Max(0, Math.Min(255, CInt(Val(txTestRed.Text))))
        Dim pxlG As Integer = Math.Max(0, Math.Min(255, CInt(Val(txTestGreen.Text))))
        Dim pxlB As Integer = Math.Max(0, Math.Min(255, CInt(Val(txTestBlue.Text))))
        txTestExample.BackColor = Color.FromArgb(CInt(255), Color.FromArgb(pxlR, pxlG, pxlB))

        Dim pxlC As Double, pxlM As Double, pxlY As Double, pxlK As Double
        Color_RGB_2_CMYK100(pxlR, pxlG, pxlB, pxlC, pxlM, pxlY, pxlK)
        txTestCyan.Text = CStr(CInt(pxlC))
        txTestMagenta.Text = CStr(CInt(pxlM))
        txTestYellow.Text = CStr(CInt(pxlY))
        txTestBlack.Text = CStr(CInt(pxlK))
    End Sub

    ''' <summary>
    ''' Converts the four CMYK boxes back to RGB. The same code is repeated for the magenta, yellow
    ''' and black boxes.
    ''' </summary>
    Private Sub txTestCyan_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txTestCyan.TextChanged
        Dim txSender As Control = DirectCast(sender, Control)
        If txSender.Focused = False Then Exit Sub

        ' Val gives 0 for empty or non-numeric text. These inputs are not clamped before the
        ' conversion.
        Dim pxlC As Integer = CInt(Val(txTestCyan.Text))
        Dim pxlM As Integer = CInt(Val(txTestMagenta.Text))
        Dim pxlY As Integer = CInt(Val(txTestYellow.Text))
        Dim pxlK As Integer = CInt(Val(txTestBlack.Text))

        Dim pxlR As Double, pxlB As Double, pxlG As Double
        ' The sixth output argument, held in pxlB, fills the green box, and the seventh, held in
        ' pxlG, fills the blue box. The channel order therefore depends on argument position, not
        ' on the variable names.
        Color_CMYK100_2_RGB(pxlC, pxlM, pxlY, pxlK, pxlR, pxlB, pxlG)
        txTestRed.Text = CStr(CInt(pxlR))
        txTestGreen.Text = CStr(CInt(pxlB))
        txTestBlue.Text = CStr(CInt(pxlG))

        ' Each channel is clamped to 0-255 only for the swatch, so Color.FromArgb gets valid
        ' values even if the conversion goes out of range. The RGB text boxes show the unclamped
        ' results.
        txTestExample.BackColor = Color.FromArgb(CInt(255), Color.FromArgb(Math.Max(0, Math.Min(255, CInt(pxlR))), Math.Max(0, Math.Min(255, CInt(pxlB))), Math.Max(0, Math.Min(255, CInt(pxlG)))))
    End Sub

    Private Sub frmColorInfo_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Requires Control as the only modifier, so Ctrl+Shift+L does not toggle the lock.
        If e.KeyCode = Keys.L AndAlso e.Modifiers = Keys.Control Then
            pxlUpdateLocked = Not pxlUpdateLocked
        End If
    End Sub

    ''' <summary>
    ''' Same as the cyan handler, triggered by the magenta box.
    ''' </summary>
    Private Sub txTestMagenta_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txTestMagenta.TextChanged
        Dim txSender As Control = DirectCast(sender, Control)
        If txSender.Focused = False Then Exit Sub

        Dim pxlC As Integer = CInt(Val(txTestCyan.Text))
        Dim pxlM As Integer = CInt(Val(txTestMagenta.Text))
        Dim pxlY As Integer = CInt(Val(txTestYellow.Text))
        Dim pxlK As Integer = CInt(Val(txTestBlack.Text))

        Dim pxlR As Double, pxlB As Double, pxlG As Double
        Color_CMYK100_2_RGB(pxlC, pxlM, pxlY, pxlK, pxlR, pxlB, pxlG)
        txTestRed.Text = CStr(CInt(pxlR))
        txTestGreen.Text = CStr(CInt(pxlB))
        txTestBlue.Text = CStr(CInt(pxlG))

        txTestExample.BackColor = Color.FromArgb(CInt(255), Color.FromArgb(Math.Max(0, Math.Min(255, CInt(pxlR))), Math.Max(0, Math.Min(255, CInt(pxlB))), Math.Max(0, Math.Min(255, CInt(pxlG)))))
    End Sub

    ''' <summary>
    ''' Same as the cyan handler, triggered by the yellow box.
    ''' </summary>
    Private Sub txTestYellow_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txTestYellow.TextChanged
        Dim txSender As Control = DirectCast(sender, Control)
        If txSender.Focused = False Then Exit Sub

        Dim pxlC As Integer = CInt(Val(txTestCyan.Text))
        Dim pxlM As Integer = CInt(Val(txTestMagenta.Text))
        Dim pxlY As Integer = CInt(Val(txTestYellow.Text))
        Dim pxlK As Integer = CInt(Val(txTestBlack.Text))

        Dim pxlR As Double, pxlB As Double, pxlG As Double
        Color_CMYK100_2_RGB(pxlC, pxlM, pxlY, pxlK, pxlR, pxlB, pxlG)
        txTestRed.Text = CStr(CInt(pxlR))
        txTestGreen.Text = CStr(CInt(pxlB))
        txTestBlue.Text = CStr(CInt(pxlG))

        txTestExample.BackColor = Color.FromArgb(CInt(255), Color.FromArgb(Math.Max(0, Math.Min(255, CInt(pxlR))), Math.Max(0, Math.Min(255, CInt(pxlB))), Math.Max(0, Math.Min(255, CInt(pxlG)))))
    End Sub

    ''' <summary>
    ''' Same as the cyan handler, triggered by the black box.
    ''' </summary>
    Private Sub txTestBlack_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txTestBlack.TextChanged
        Dim txSender As Control = DirectCast(sender, Control)
        If txSender.Focused = False Then Exit Sub

        Dim pxlC As Integer = CInt(Val(txTestCyan.Text))
        Dim pxlM As Integer = CInt(Val(txTestMagenta.Text))
        Dim pxlY As Integer = CInt(Val(txTestYellow.Text))
        Dim pxlK As Integer = CInt(Val(txTestBlack.Text))

        Dim pxlR As Double, pxlB As Double, pxlG As Double
        Color_CMYK100_2_RGB(pxlC, pxlM, pxlY, pxlK, pxlR, pxlB, pxlG)
        txTestRed.Text = CStr(CInt(pxlR))
        txTestGreen.Text = CStr(CInt(pxlB))
        txTestBlue.Text = CStr(CInt(pxlG))

        txTestExample.BackColor = Color.FromArgb(CInt(255), Color.FromArgb(Math.Max(0, Math.Min(255, CInt(pxlR))), Math.Max(0, Math.Min(255, CInt(pxlB))), Math.Max(0, Math.Min(255, CInt(pxlG)))))
    End Sub
End Class
