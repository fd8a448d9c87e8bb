Option Strict Off
Option Explicit On

Partial Module modDC

    ''' <summary>
    ''' RGB (0 to 255) to CMYK in percent (0 to 100): K is what the brightest channel lacks of white,
    ''' and C, M and Y are the rest of each channel's lack, scaled to what K leaves. 255,0,0 gives
    ''' 0,100,100,0; 0,0,0 gives 0,0,0,100.
    ''' </summary>
    Public Sub Color_RGB_2_CMYK100(ByVal Rvalue As Integer, ByVal Gvalue As Integer, ByVal Bvalue As Integer, _
                                   ByRef Cvalue As Double, ByRef Mvalue As Double, ByRef Yvalue As Double, ByRef Kvalue As Double)
        Dim k As Double = 1 - Math.Max(Rvalue, Math.Max(Gvalue, Bvalue)) / 255
        Kvalue = k * 100
        If k >= 1 Then
            Cvalue = 0 : Mvalue = 0 : Yvalue = 0
            Exit Sub
        End If
        Cvalue = (1 - Rvalue / 255 - k) / (1 - k) * 100
        Mvalue = (1 - Gvalue / 255 - k) / (1 - k) * 100
        Yvalue = (1 - Bvalue / 255 - k) / (1 - k) * 100
    End Sub

    ''' <summary>
    ''' CMYK in percent (0 to 100) to RGB (0 to 255): each channel is white less its ink and less the
    ''' black. 0,100,100,0 gives 255,0,0; K 50 halves every channel.
    ''' </summary>
    Public Sub Color_CMYK100_2_RGB(ByVal Cvalue As Double, ByVal Mvalue As Double, ByVal Yvalue As Double, ByVal Kvalue As Double, _
                                   ByRef Rvalue As Double, ByRef Gvalue As Double, ByRef Bvalue As Double)
        Rvalue = 255 * (1 - Cvalue / 100) * (1 - Kvalue / 100)
        Gvalue = 255 * (1 - Mvalue / 100) * (1 - Kvalue / 100)
        Bvalue = 255 * (1 - Yvalue / 100) * (1 - Kvalue / 100)
    End Sub

    ''' <summary>
    ''' A handle for the screen that holds the point: its place in Screen.AllScreens plus 1.
    ''' </summary>
    Public Function Display_GetMonitorFromPoint(ByVal pt As Point) As IntPtr
        Return New IntPtr(Array.IndexOf(Screen.AllScreens, Screen.FromPoint(pt)) + 1)
    End Function

    ''' <summary>
    ''' The DPI of the screen; every screen has the display's DPI from Display_GetInfo.
    ''' </summary>
    Public Sub Display_GetDPI(ByVal hMonitor As IntPtr, ByRef dpiX As UInteger, ByRef dpiY As UInteger)
        Dim dispW As Integer, dispH As Integer, dX As Integer, dY As Integer, dispBits As Integer
        Call Display_GetInfo(dispW, dispH, dX, dY, dispBits)
        dpiX = dX
        dpiY = dY
    End Sub

End Module
