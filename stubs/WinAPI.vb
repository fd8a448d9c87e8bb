' Stand-in for the Windows DLL functions (gdi32, user32, kernel32, msimg32) that the program calls
' through Declare lines, which cannot run under Mono. The functions keep the names and parameter
' lists of those Declare lines and work over System.Drawing: each Integer handle (DC, bitmap, pen,
' brush, font, palette) maps to a managed object in a table. A memory DC holds the handle of the
' bitmap selected into it; a bitmap keeps its pixels in a pinned Integer array (32 bpp ARGB, rows
' top-down) with a System.Drawing.Bitmap over the same memory, so System.Drawing draws into the
' pixels that the blits and GetPixel read. A DIB section with a colour table (1, 4 or 8 bpp) keeps
' only the colours of its table, as GDI does. 16 and 24 bpp DIBs are kept as 32 bpp (libgdiplus has
' no 16 bpp bitmaps). The pixel "pointer" of a DIB section is the bitmap's handle.
' ByRef Byte buffers (the first element of a Byte array) are read and written past element 0 with
' System.Runtime.CompilerServices.Unsafe (NuGet 6.x); RtlMoveMemory maps to Unsafe.CopyBlockUnaligned.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

''' <summary>A bitmap: pixels in a pinned ARGB array, with a Bitmap over them.</summary>
Friend Class GdiBitmap
    Public Width As Integer
    Public Height As Integer
    Public Bpp As Integer
    Public Pixels() As Integer
    Public ColorTable() As Integer      ' ARGB entries, Nothing for true colour
    Public Dirty As Boolean             ' drawn by System.Drawing since the last match to the table
    Public DpiX As Integer
    Public DpiY As Integer
    Public IsStock As Boolean
    Public SelectedIn As Integer
    Private pin As GCHandle
    Private img As Bitmap
    Private gfx As Graphics
    Private nearestCache As Dictionary(Of Integer, Integer)

    Public Sub New(ByVal w As Integer, ByVal h As Integer, ByVal bitsPerPixel As Integer, ByVal table() As Integer)
        If w < 1 Then w = 1
        If h < 1 Then h = 1
        Width = w
        Height = h
        Bpp = bitsPerPixel
        ColorTable = table
        Pixels = New Integer(w * h - 1) {}
        Dim initial As Integer = &HFF000000
        If table IsNot Nothing AndAlso table.Length > 0 Then initial = table(0)
        For i As Integer = 0 To Pixels.Length - 1
            Pixels(i) = initial
        Next
        pin = GCHandle.Alloc(Pixels, GCHandleType.Pinned)
        img = New Bitmap(w, h, w * 4, PixelFormat.Format32bppPArgb, pin.AddrOfPinnedObject())
        img.SetResolution(96, 96)
    End Sub

    ''' <summary>The Bitmap over the pixels (shared; do not dispose).</summary>
    Public ReadOnly Property Image As Bitmap
        Get
            Return img
        End Get
    End Property

    ''' <summary>The Graphics that draws on the pixels; drawing with it marks a colour-table bitmap dirty.</summary>
    Public Function G() As Graphics
        If gfx Is Nothing Then
            gfx = Graphics.FromImage(img)
            gfx.SmoothingMode = SmoothingMode.None
            ' Text drawn through this Graphics is always anti-aliased. GDI follows the font's
            ' requested quality and the system's font smoothing, so it can draw aliased text where
            ' this gives blended edge colours.
            gfx.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
        End If
        If ColorTable IsNot Nothing Then Dirty = True
        Return gfx
    End Function

    ''' <summary>Brings every pixel to its nearest table colour after System.Drawing drew on it.</summary>
    Public Sub Quantize()
        If Not Dirty Then Exit Sub
        Dirty = False
        If gfx IsNot Nothing Then gfx.Flush(FlushIntention.Sync)
        For i As Integer = 0 To Pixels.Length - 1
            Pixels(i) = Nearest(Pixels(i))
        Next
    End Sub

    ''' <summary>The colour a pixel of this bitmap takes for argb: itself, or the nearest table entry.</summary>
    Public Function Nearest(ByVal argb As Integer) As Integer
        argb = argb Or &HFF000000
        If ColorTable Is Nothing Then Return argb
        If nearestCache Is Nothing Then nearestCache = New Dictionary(Of Integer, Integer)
        Dim found As Integer
        If nearestCache.TryGetValue(argb, found) Then Return found
        Dim r As Integer = (argb >> 16) And &HFF, gr As Integer = (argb >> 8) And &HFF, b As Integer = argb And &HFF
        Dim best As Integer = 0, bestDist As Integer = Integer.MaxValue
        For i As Integer = 0 To ColorTable.Length - 1
            Dim c As Integer = ColorTable(i)
            Dim dr As Integer = ((c >> 16) And &HFF) - r, dg As Integer = ((c >> 8) And &HFF) - gr, db As Integer = (c And &HFF) - b
            Dim dist As Integer = dr * dr + dg * dg + db * db
            If dist < bestDist Then bestDist = dist : best = c
        Next
        found = best Or &HFF000000
        nearestCache(argb) = found
        Return found
    End Function

    ''' <summary>A separate 32 bpp copy of the pixels at 96 DPI, as Image.FromHbitmap gives.</summary>
    Public Function CopyToBitmap() As Bitmap
        Quantize()
        If gfx IsNot Nothing Then gfx.Flush(FlushIntention.Sync)
        Dim bmp As New Bitmap(Width, Height, PixelFormat.Format32bppArgb)
        Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        For y As Integer = 0 To Height - 1
            Marshal.Copy(Pixels, y * Width, IntPtr.Add(bd.Scan0, y * bd.Stride), Width)
        Next
        bmp.UnlockBits(bd)
        bmp.SetResolution(96, 96)
        Return bmp
    End Function

    ''' <summary>Copies an image's pixels into this bitmap (sizes are clipped to the smaller).</summary>
    Public Sub CopyFromImage(ByVal source As Image)
        Using tmp As New Bitmap(Width, Height, PixelFormat.Format32bppArgb)
            Using tg As Graphics = Graphics.FromImage(tmp)
                tg.Clear(Color.White)
                tg.DrawImage(source, New Rectangle(0, 0, source.Width, source.Height), 0, 0, source.Width, source.Height, GraphicsUnit.Pixel)
            End Using
            Dim bd As BitmapData = tmp.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            For y As Integer = 0 To Height - 1
                Marshal.Copy(IntPtr.Add(bd.Scan0, y * bd.Stride), Pixels, y * Width, Width)
            Next
            tmp.UnlockBits(bd)
        End Using
        For i As Integer = 0 To Pixels.Length - 1
            Pixels(i) = Nearest(Pixels(i))
        Next
    End Sub

    Public Sub Free()
        If gfx IsNot Nothing Then gfx.Dispose() : gfx = Nothing
        If img IsNot Nothing Then img.Dispose() : img = Nothing
        If pin.IsAllocated Then pin.Free()
        Pixels = Nothing
    End Sub
End Class

''' <summary>A device context: the handles selected into it and its drawing state.</summary>
Friend Class GdiDC
    Public Bitmap As Integer
    Public Pen As Integer
    Public Brush As Integer
    Public Font As Integer
    Public Palette As Integer
    Public TextColor As Integer = 0
    Public BkColor As Integer = &HFFFFFF
    Public BkMode As Integer = 2
    Public StretchMode As Integer = 1
    Public CurX As Integer
    Public CurY As Integer
    Public BrushOrgX As Integer
    Public BrushOrgY As Integer
    Public IsScreen As Boolean
End Class

Friend Class GdiPen
    Public Style As Integer
    Public Width As Integer
    Public Color As Integer
    Public IsStock As Boolean
End Class

Friend Class GdiBrush
    Public Kind As Integer          ' 0 solid, 1 hatch, 2 pattern, 3 null
    Public Color As Integer
    Public Hatch As Integer
    Public Pattern As Bitmap
    Public IsStock As Boolean
End Class

Friend Class GdiFont
    Public Height As Integer
    Public Width As Integer
    Public Escapement As Integer
    Public Weight As Integer
    Public Italic As Boolean
    Public Underline As Boolean
    Public StrikeOut As Boolean
    Public CharSet As Integer
    Public FaceName As String
    Public IsStock As Boolean
    Public Made As Font
    Public MadeFamily As String
    Public CellHeight As Single
End Class

Friend Class GdiPalette
    Public Entries() As Integer
    Public IsStock As Boolean
End Class

Friend Module WinAPI

    Private gdiObjects As New Dictionary(Of Integer, Object)
    Private gdiNextHandle As Integer = &H1000
    Private stockBitmap As Integer, stockPen As Integer, stockBrush As Integer, stockFont As Integer, stockPalette As Integer
    Private screenDC As Integer
    ''' <summary>Fonts added by AddFontResourceEx; CreateFont looks here before the installed fonts.</summary>
    Friend privateFonts As New PrivateFontCollection()

    '------------------------ handle table -----------------------

    Private Function Gdi_Add(ByVal obj As Object) As Integer
        SyncLock gdiObjects
            gdiNextHandle += 4
            If gdiNextHandle > &H7FFFFF00 Then gdiNextHandle = &H1000
            gdiObjects(gdiNextHandle) = obj
            Return gdiNextHandle
        End SyncLock
    End Function

    Friend Function Gdi_Get(ByVal handle As Integer) As Object
        Dim obj As Object = Nothing
        SyncLock gdiObjects
            Gdi_InitStock()
            gdiObjects.TryGetValue(handle, obj)
        End SyncLock
        Return obj
    End Function

    Private Sub Gdi_InitStock()
        If stockBitmap <> 0 Then Exit Sub
        Dim b As New GdiBitmap(1, 1, 1, New Integer() {&HFF000000, &HFFFFFFFF})
        b.IsStock = True
        stockBitmap = Gdi_Add(b)
        stockPen = Gdi_Add(New GdiPen With {.Style = 0, .Width = 1, .Color = 0, .IsStock = True})
        stockBrush = Gdi_Add(New GdiBrush With {.Kind = 0, .Color = &HFFFFFF, .IsStock = True})
        stockFont = Gdi_Add(New GdiFont With {.Height = 16, .Weight = 700, .FaceName = "System", .IsStock = True})
        ' The default palette here has two entries, black and white, so RealizePalette on a new DC
        ' returns 2 and DIB_PAL_COLORS indexes above 1 give black. GDI's default palette holds 20
        ' static colours.
        stockPalette = Gdi_Add(New GdiPalette With {.Entries = New Integer() {&HFF000000, &HFFFFFFFF}, .IsStock = True})
    End Sub

    Friend Function Gdi_DC(ByVal hdc As Integer) As GdiDC
        Return TryCast(Gdi_Get(hdc), GdiDC)
    End Function

    ''' <summary>The bitmap selected into a DC (Nothing for a screen DC or a bad handle).</summary>
    Friend Function Gdi_DCBitmap(ByVal hdc As Integer) As GdiBitmap
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing OrElse dc.IsScreen Then Return Nothing
        Return TryCast(Gdi_Get(dc.Bitmap), GdiBitmap)
    End Function

    Private Function Gdi_NewDC(ByVal isScreen As Boolean) As Integer
        Gdi_InitStock()
        Dim dc As New GdiDC With {.Bitmap = stockBitmap, .Pen = stockPen, .Brush = stockBrush, .Font = stockFont, .Palette = stockPalette, .IsScreen = isScreen}
        Return Gdi_Add(dc)
    End Function

    '------------------------ colours -----------------------

    ''' <summary>COLORREF (&amp;H00BBGGRR) to opaque ARGB.</summary>
    Friend Function Gdi_ToArgb(ByVal colorRef As Integer) As Integer
        Return &HFF000000 Or ((colorRef And &HFF) << 16) Or (colorRef And &HFF00) Or ((colorRef >> 16) And &HFF)
    End Function

    ''' <summary>ARGB to COLORREF.</summary>
    Friend Function Gdi_ToColorRef(ByVal argb As Integer) As Integer
        Return ((argb >> 16) And &HFF) Or (argb And &HFF00) Or ((argb And &HFF) << 16)
    End Function

    Private Function Gdi_Color(ByVal colorRef As Integer) As Color
        Return Color.FromArgb(Gdi_ToArgb(colorRef))
    End Function

    '------------------------ kernel32 -----------------------

    Private Sub Gdi_Move(ByRef dest As Byte, ByRef source As Byte, ByVal count As Integer)
        If count <= 0 Then Exit Sub
        Dim offset As Long = Unsafe.ByteOffset(source, dest).ToInt64()
        If offset > 0 AndAlso offset < count Then
            ' Overlapping with the destination after the source: copy from the end, as RtlMoveMemory does.
            For i As Integer = count - 1 To 0 Step -1
                Unsafe.WriteUnaligned(Of Byte)(Unsafe.Add(dest, i), Unsafe.ReadUnaligned(Of Byte)(Unsafe.Add(source, i)))
            Next
        Else
            Unsafe.CopyBlockUnaligned(dest, source, CUInt(count))
        End If
    End Sub

    Public Sub CopyMemory_FromBYTEtoINT32(ByRef lpvDest As Int32, ByRef lpvSource As Byte, ByVal cbCopy As Int32)
        Gdi_Move(Unsafe.As(Of Int32, Byte)(lpvDest), lpvSource, cbCopy)
    End Sub

    Public Sub CopyMemory_FromINT32toBYTE(ByRef lpvDest As Byte, ByRef lpvSource As Int32, ByVal cbCopy As Int32)
        Gdi_Move(lpvDest, Unsafe.As(Of Int32, Byte)(lpvSource), cbCopy)
    End Sub

    Public Sub CopyMemory_FromINT16toBYTE(ByRef lpvDest As Byte, ByRef lpvSource As Int16, ByVal cbCopy As Int32)
        Gdi_Move(lpvDest, Unsafe.As(Of Int16, Byte)(lpvSource), cbCopy)
    End Sub

    Public Sub CopyMemory_FromBYTEtoBYTE(ByRef lpvDest As Byte, ByRef lpvSource As Byte, ByVal cbCopy As Int32)
        Gdi_Move(lpvDest, lpvSource, cbCopy)
    End Sub

    Private Function Gdi_ReadInt32(ByRef buf As Byte, ByVal offset As Integer) As Integer
        Return Unsafe.ReadUnaligned(Of Integer)(Unsafe.Add(buf, offset))
    End Function

    Private Function Gdi_ReadInt16(ByRef buf As Byte, ByVal offset As Integer) As Short
        Return Unsafe.ReadUnaligned(Of Short)(Unsafe.Add(buf, offset))
    End Function

    Private Sub Gdi_WriteInt32(ByRef buf As Byte, ByVal offset As Integer, ByVal value As Integer)
        Unsafe.WriteUnaligned(Of Integer)(Unsafe.Add(buf, offset), value)
    End Sub

    Private Function Gdi_ReadPoints(ByRef buf As Byte, ByVal count As Integer) As Point()
        Dim pts(Math.Max(count, 0) - 1) As Point
        For i As Integer = 0 To count - 1
            pts(i) = New Point(Gdi_ReadInt32(buf, i * 8), Gdi_ReadInt32(buf, i * 8 + 4))
        Next
        Return pts
    End Function

    '------------------------ user32: screen and system -----------------------

    Private Function Gdi_ScreenBounds() As Rectangle
        Try
            Return Screen.PrimaryScreen.Bounds
        Catch
            Return New Rectangle(0, 0, 1024, 768)
        End Try
    End Function

    ''' <summary>
    ''' The DC is not tied to the window. Drawing calls on a screen DC find no bitmap and return 0,
    ''' and GetPixel reads screen coordinates. GDI's GetDC gives a DC that draws on the window's
    ''' client area in client coordinates.
    ''' </summary>
    Public Function GetDC(ByVal hWnd As Int32) As Int32
        ' Any window gets a DC of the screen's size and format.
        Return Gdi_NewDC(True)
    End Function

    Public Function GetDC(ByVal hWnd As IntPtr) As IntPtr
        Return New IntPtr(GetDC(0))
    End Function

    Public Function ReleaseDC(ByVal hWnd As Int32, ByVal hdc As Int32) As Int32
        Return DeleteDC(hdc)
    End Function

    Public Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hdc As IntPtr) As Integer
        Return DeleteDC(hdc.ToInt32())
    End Function

    Public Function GetSysColor(ByVal nIndex As Int32) As Int32
        Dim c As Color
        Select Case nIndex
            Case 0 : c = SystemColors.ScrollBar
            Case 1 : c = SystemColors.Desktop
            Case 2 : c = SystemColors.ActiveCaption
            Case 3 : c = SystemColors.InactiveCaption
            Case 4 : c = SystemColors.Menu
            Case 5 : c = SystemColors.Window
            Case 6 : c = SystemColors.WindowFrame
            Case 7 : c = SystemColors.MenuText
            Case 8 : c = SystemColors.WindowText
            Case 9 : c = SystemColors.ActiveCaptionText
            Case 10 : c = SystemColors.ActiveBorder
            Case 11 : c = SystemColors.InactiveBorder
            Case 12 : c = SystemColors.AppWorkspace
            Case 13 : c = SystemColors.Highlight
            Case 14 : c = SystemColors.HighlightText
            Case 15 : c = SystemColors.Control
            Case 16 : c = SystemColors.ControlDark
            Case 17 : c = SystemColors.GrayText
            Case 18 : c = SystemColors.ControlText
            Case 19 : c = SystemColors.InactiveCaptionText
            Case 20 : c = SystemColors.ControlLightLight
            Case 21 : c = SystemColors.ControlDarkDark
            Case 22 : c = SystemColors.ControlLight
            Case 23 : c = SystemColors.InfoText
            Case 24 : c = SystemColors.Info
            ' Indexes above 24 give 0 here, while Windows also returns colours for 26 to 30
            ' (COLOR_HOTLIGHT to COLOR_MENUBAR).
            Case Else : Return 0
        End Select
        Return ColorTranslator.ToWin32(c)
    End Function

    '------------------------ DCs -----------------------

    Public Function CreateDC_NoUDT(ByVal lpDriverName As String, ByVal lpDeviceName As String, ByVal lpOutput As String, ByRef lpInitData As Byte) As Int32
        ' Only the display driver is handled, and any other driver name, such as a printer's,
        ' gives 0. GDI creates a DC for that device.
        If lpDriverName IsNot Nothing AndAlso UCase(lpDriverName) = "DISPLAY" Then Return Gdi_NewDC(True)
        Return 0
    End Function

    Public Function CreateCompatibleDC(ByVal hdc As Int32) As Int32
        Return Gdi_NewDC(False)
    End Function

    Public Function DeleteDC(ByVal hdc As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return 0
        Dim bmp As GdiBitmap = TryCast(Gdi_Get(dc.Bitmap), GdiBitmap)
        If bmp IsNot Nothing AndAlso bmp.SelectedIn = hdc Then bmp.SelectedIn = 0
        SyncLock gdiObjects
            gdiObjects.Remove(hdc)
        End SyncLock
        Return 1
    End Function

    ''' <summary>
    ''' Every DC gets the same answers, built from the primary screen's bounds and fixed numbers.
    ''' BITSPIXEL is always 32 and SIZEPALETTE 0, where Windows reports the device's actual mode,
    ''' and the millimetre sizes assume 96 DPI rather than the monitor's physical size.
    ''' </summary>
    Public Function GetDeviceCaps(ByVal hdc As Int32, ByVal nIndex As Int32) As Int32
        Dim scr As Rectangle = Gdi_ScreenBounds()
        Select Case nIndex
            Case 0 : Return &H400               ' DRIVERVERSION
            Case 2 : Return 1                   ' TECHNOLOGY: DT_RASDISPLAY
            Case 4 : Return CInt(scr.Width * 25.4 / 96)    ' HORZSIZE (mm)
            Case 6 : Return CInt(scr.Height * 25.4 / 96)   ' VERTSIZE (mm)
            Case 8 : Return scr.Width           ' HORZRES
            Case 10 : Return scr.Height         ' VERTRES
            Case 12 : Return 32                 ' BITSPIXEL
            Case 14 : Return 1                  ' PLANES
            Case 24 : Return -1                 ' NUMCOLORS
            Case 38 : Return &H7E99             ' RASTERCAPS
            Case 40, 42 : Return 36             ' ASPECTX, ASPECTY
            Case 44 : Return 51                 ' ASPECTXY
            Case 88, 90 : Return 96             ' LOGPIXELSX, LOGPIXELSY
            Case 104 : Return 0                 ' SIZEPALETTE
            Case 108 : Return 24                ' COLORRES
            Case Else : Return 0
        End Select
    End Function

    Public Function GetClipBox_NoUDT(ByVal hdc As Int32, ByRef lpRect As Byte) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return 0
        Dim w As Integer, h As Integer
        If dc.IsScreen Then
            w = Gdi_ScreenBounds().Width : h = Gdi_ScreenBounds().Height
        Else
            Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
            w = bmp.Width : h = bmp.Height
        End If
        Gdi_WriteInt32(lpRect, 0, 0)
        Gdi_WriteInt32(lpRect, 4, 0)
        Gdi_WriteInt32(lpRect, 8, w)
        Gdi_WriteInt32(lpRect, 12, h)
        Return 2 ' SIMPLEREGION
    End Function

    Public Function SelectObject(ByVal hdc As Int32, ByVal hObject As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        Dim obj As Object = Gdi_Get(hObject)
        If dc Is Nothing OrElse obj Is Nothing Then Return 0
        Dim old As Integer
        ' A bitmap is taken even when it is still selected into another DC, or when this DC is a
        ' screen DC. GDI refuses both and returns NULL. Here the earlier DC keeps the handle, and
        ' only SelectedIn moves to the new DC.
        If TypeOf obj Is GdiBitmap Then
            old = dc.Bitmap
            Dim oldBmp As GdiBitmap = TryCast(Gdi_Get(old), GdiBitmap)
            If oldBmp IsNot Nothing AndAlso oldBmp.SelectedIn = hdc Then oldBmp.SelectedIn = 0
            dc.Bitmap = hObject
            If Not DirectCast(obj, GdiBitmap).IsStock Then DirectCast(obj, GdiBitmap).SelectedIn = hdc
        ElseIf TypeOf obj Is GdiPen Then
            old = dc.Pen : dc.Pen = hObject
        ElseIf TypeOf obj Is GdiBrush Then
            old = dc.Brush : dc.Brush = hObject
        ElseIf TypeOf obj Is GdiFont Then
            old = dc.Font : dc.Font = hObject
        Else
            Return 0
        End If
        Return old
    End Function

    Public Function GetCurrentObject(ByVal hdc As Int32, ByVal uObjectType As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return 0
        Select Case uObjectType
            Case 1 : Return dc.Pen
            Case 2 : Return dc.Brush
            Case 5 : Return dc.Palette
            Case 6 : Return dc.Font
            Case 7 : Return dc.Bitmap
            Case Else : Return 0
        End Select
    End Function

    Public Function DeleteObject(ByVal hObject As Int32) As Int32
        Dim obj As Object = Gdi_Get(hObject)
        If obj Is Nothing Then Return 0
        Dim bmp As GdiBitmap = TryCast(obj, GdiBitmap)
        If bmp IsNot Nothing Then
            If bmp.IsStock Then Return 1
            ' A bitmap still selected into a DC is not deleted, as in GDI.
            If bmp.SelectedIn <> 0 AndAlso Gdi_DC(bmp.SelectedIn) IsNot Nothing Then Return 0
            bmp.Free()
        ElseIf TypeOf obj Is GdiPen Then
            If DirectCast(obj, GdiPen).IsStock Then Return 1
        ElseIf TypeOf obj Is GdiBrush Then
            If DirectCast(obj, GdiBrush).IsStock Then Return 1
            If DirectCast(obj, GdiBrush).Pattern IsNot Nothing Then DirectCast(obj, GdiBrush).Pattern.Dispose()
        ElseIf TypeOf obj Is GdiFont Then
            If DirectCast(obj, GdiFont).IsStock Then Return 1
            If DirectCast(obj, GdiFont).Made IsNot Nothing Then DirectCast(obj, GdiFont).Made.Dispose()
        ElseIf TypeOf obj Is GdiPalette Then
            If DirectCast(obj, GdiPalette).IsStock Then Return 1
        ElseIf TypeOf obj Is GdiDC Then
            Return 0
        End If
        SyncLock gdiObjects
            gdiObjects.Remove(hObject)
        End SyncLock
        Return 1
    End Function

    Public Function GetObject_NoUDT(ByVal hObject As Int32, ByVal nCount As Int32, ByRef lpObject As Byte) As Int32
        Dim obj As Object = Gdi_Get(hObject)
        If TypeOf obj Is GdiFont Then
            ' LOGFONT; the face name is that of the font the name resolves to.
            Dim f As GdiFont = DirectCast(obj, GdiFont)
            Gdi_MakeFont(f)
            If nCount < 60 Then Return 0
            Gdi_WriteInt32(lpObject, 0, f.Height)
            Gdi_WriteInt32(lpObject, 4, f.Width)
            Gdi_WriteInt32(lpObject, 8, f.Escapement)
            ' lfOrientation gets the escapement, because CreateFont drops nOrientation, while GDI
            ' returns the orientation given at creation. Bytes 24 to 27 (the two precisions,
            ' quality, and pitch and family) are left unwritten, where GDI fills them.
            Gdi_WriteInt32(lpObject, 12, f.Escapement)
            Gdi_WriteInt32(lpObject, 16, f.Weight)
            Unsafe.WriteUnaligned(Of Byte)(Unsafe.Add(lpObject, 20), CByte(If(f.Italic, 1, 0)))
            Unsafe.WriteUnaligned(Of Byte)(Unsafe.Add(lpObject, 21), CByte(If(f.Underline, 1, 0)))
            Unsafe.WriteUnaligned(Of Byte)(Unsafe.Add(lpObject, 22), CByte(If(f.StrikeOut, 1, 0)))
            Unsafe.WriteUnaligned(Of Byte)(Unsafe.Add(lpObject, 23), CByte(f.CharSet And &HFF))
            Dim nm As String = f.MadeFamily
            For i As Integer = 0 To 31
                If i < Len(nm) AndAlso i < 31 Then
                    Unsafe.WriteUnaligned(Of Byte)(Unsafe.Add(lpObject, 28 + i), CByte(AscW(nm.Chars(i)) And &HFF))
                Else
                    Unsafe.WriteUnaligned(Of Byte)(Unsafe.Add(lpObject, 28 + i), CByte(0))
                End If
            Next
            Return 60
        ElseIf TypeOf obj Is GdiBitmap Then
            ' BITMAP
            Dim b As GdiBitmap = DirectCast(obj, GdiBitmap)
            If nCount < 24 Then Return 0
            Gdi_WriteInt32(lpObject, 0, 0)
            Gdi_WriteInt32(lpObject, 4, b.Width)
            Gdi_WriteInt32(lpObject, 8, b.Height)
            Gdi_WriteInt32(lpObject, 12, ((b.Width * b.Bpp + 31) \ 32) * 4)
            Unsafe.WriteUnaligned(Of Short)(Unsafe.Add(lpObject, 16), CShort(1))
            Unsafe.WriteUnaligned(Of Short)(Unsafe.Add(lpObject, 18), CShort(b.Bpp))
            Gdi_WriteInt32(lpObject, 20, hObject)
            Return 24
        ElseIf TypeOf obj Is GdiPen Then
            Dim p As GdiPen = DirectCast(obj, GdiPen)
            If nCount < 16 Then Return 0
            Gdi_WriteInt32(lpObject, 0, p.Style)
            Gdi_WriteInt32(lpObject, 4, p.Width)
            Gdi_WriteInt32(lpObject, 8, 0)
            Gdi_WriteInt32(lpObject, 12, p.Color)
            Return 16
        ElseIf TypeOf obj Is GdiBrush Then
            Dim br As GdiBrush = DirectCast(obj, GdiBrush)
            If nCount < 12 Then Return 0
            Gdi_WriteInt32(lpObject, 0, If(br.Kind = 0, 0, If(br.Kind = 1, 2, 3)))
            Gdi_WriteInt32(lpObject, 4, br.Color)
            Gdi_WriteInt32(lpObject, 8, br.Hatch)
            Return 12
        End If
        ' Palettes fall through to 0 here. GDI's GetObject writes a WORD holding the palette's
        ' entry count.
        Return 0
    End Function

    '------------------------ bitmaps and palettes -----------------------

    Public Function CreateDIBSection_NoUDT(ByVal hdc As Int32, ByRef pBitmapInfo As Byte, ByVal un As Int32, ByRef lplpVoid As Int32, ByVal Handle As Int32, ByVal dw As Int32) As Int32
        Dim w As Integer = Gdi_ReadInt32(pBitmapInfo, 4)
        Dim h As Integer = Math.Abs(Gdi_ReadInt32(pBitmapInfo, 8))
        Dim bpp As Integer = Gdi_ReadInt16(pBitmapInfo, 14)
        Dim table() As Integer = Nothing
        If w <= 0 OrElse h <= 0 Then lplpVoid = 0 : Return 0
        If bpp <= 8 Then
            Dim n As Integer = Gdi_ReadInt32(pBitmapInfo, 32)
            If n <= 0 OrElse n > (1 << bpp) Then n = 1 << bpp
            ReDim table(n - 1)
            For i As Integer = 0 To n - 1
                If un = 1 Then
                    ' DIB_PAL_COLORS: 16-bit indexes into the DC's palette.
                    Dim idx As Integer = Gdi_ReadInt16(pBitmapInfo, 40 + i * 2)
                    Dim dc As GdiDC = Gdi_DC(hdc)
                    Dim pal As GdiPalette = If(dc Is Nothing, Nothing, TryCast(Gdi_Get(dc.Palette), GdiPalette))
                    If pal IsNot Nothing AndAlso idx >= 0 AndAlso idx < pal.Entries.Length Then table(i) = pal.Entries(idx) Else table(i) = &HFF000000
                Else
                    ' RGBQUAD: blue, green, red, reserved.
                    Dim q As Integer = Gdi_ReadInt32(pBitmapInfo, 40 + i * 4)
                    table(i) = &HFF000000 Or (q And &HFFFFFF)
                End If
            Next
        End If
        Dim bmp As New GdiBitmap(w, h, bpp, table)
        Dim ppm As Integer = Gdi_ReadInt32(pBitmapInfo, 24)
        If ppm > 0 Then bmp.DpiX = CInt(ppm / 39.37)
        ppm = Gdi_ReadInt32(pBitmapInfo, 28)
        If ppm > 0 Then bmp.DpiY = CInt(ppm / 39.37)
        Dim hBmp As Integer = Gdi_Add(bmp)
        ' The pixel pointer is the bitmap's handle: StretchDIBits takes it back.
        lplpVoid = hBmp
        Return hBmp
    End Function

    Public Function CreatePalette_NoUDT(ByRef lpLogPalette As Byte) As Int32
        Dim n As Integer = Gdi_ReadInt16(lpLogPalette, 2) And &HFFFF
        Dim entries(Math.Max(n, 1) - 1) As Integer
        For i As Integer = 0 To n - 1
            Dim r As Integer = Unsafe.ReadUnaligned(Of Byte)(Unsafe.Add(lpLogPalette, 4 + i * 4))
            Dim g As Integer = Unsafe.ReadUnaligned(Of Byte)(Unsafe.Add(lpLogPalette, 5 + i * 4))
            Dim b As Integer = Unsafe.ReadUnaligned(Of Byte)(Unsafe.Add(lpLogPalette, 6 + i * 4))
            entries(i) = &HFF000000 Or (r << 16) Or (g << 8) Or b
        Next
        Return Gdi_Add(New GdiPalette With {.Entries = entries})
    End Function

    Public Function SelectPalette(ByVal hdc As Int32, ByVal hPalette As Int32, ByVal bForceBackground As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing OrElse TypeOf Gdi_Get(hPalette) IsNot GdiPalette Then Return 0
        Dim old As Integer = dc.Palette
        dc.Palette = hPalette
        Return old
    End Function

    Public Function RealizePalette(ByVal hdc As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return -1
        Dim pal As GdiPalette = TryCast(Gdi_Get(dc.Palette), GdiPalette)
        If pal Is Nothing Then Return 0
        Return pal.Entries.Length
    End Function

    '------------------------ pens, brushes, fonts -----------------------

    Public Function CreatePen(ByVal nPenStyle As Int32, ByVal nWidth As Int32, ByVal crColor As Int32) As Int32
        Return Gdi_Add(New GdiPen With {.Style = nPenStyle, .Width = nWidth, .Color = crColor And &HFFFFFF})
    End Function

    Public Function CreateSolidBrush(ByVal crColor As Int32) As Int32
        Return Gdi_Add(New GdiBrush With {.Kind = 0, .Color = crColor And &HFFFFFF})
    End Function

    Public Function CreateHatchBrush(ByVal nIndex As Int32, ByVal crColor As Int32) As Int32
        If nIndex < 0 OrElse nIndex > 5 Then Return 0
        Return Gdi_Add(New GdiBrush With {.Kind = 1, .Hatch = nIndex, .Color = crColor And &HFFFFFF})
    End Function

    ''' <summary>
    ''' The copy keeps the bitmap's own colours, so a 1 bpp pattern paints the colours of its table.
    ''' GDI paints a monochrome pattern's 0 bits in the DC's text colour and its 1 bits in the
    ''' background colour.
    ''' </summary>
    Public Function CreatePatternBrush(ByVal hBitmap As Int32) As Int32
        Dim bmp As GdiBitmap = TryCast(Gdi_Get(hBitmap), GdiBitmap)
        If bmp Is Nothing Then Return 0
        ' The brush keeps its own copy of the pattern, as GDI does.
        Return Gdi_Add(New GdiBrush With {.Kind = 2, .Pattern = bmp.CopyToBitmap()})
    End Function

    ''' <summary>
    ''' nOrientation, the two precisions, quality and pitch-and-family are ignored. GDI uses
    ''' pitch-and-family to choose a substitute when the face is missing, but here any missing face
    ''' becomes the generic sans-serif family (see Gdi_MakeFont).
    ''' </summary>
    Public Function CreateFont(ByVal nHeight As Int32, ByVal nWidth As Int32, ByVal nEscapement As Int32, ByVal nOrientation As Int32, ByVal fnWeight As Int32, ByVal fdwItalic As Boolean, ByVal fdwUnderline As Boolean, ByVal fdwStrikeOut As Boolean, ByVal fdwCharSet As Int32, ByVal fdwOutputPrecision As Int32, ByVal fdwClipPrecision As Int32, ByVal fdwQuality As Int32, ByVal fdwPitchAndFamily As Int32, ByVal lpszFace As String) As Int32
        Dim face As String = If(lpszFace, "")
        If face.IndexOf(Chr(0)) >= 0 Then face = face.Substring(0, face.IndexOf(Chr(0)))
        Return Gdi_Add(New GdiFont With {.Height = nHeight, .Width = nWidth, .Escapement = nEscapement, .Weight = fnWeight, .Italic = fdwItalic, .Underline = fdwUnderline, .StrikeOut = fdwStrikeOut, .CharSet = fdwCharSet, .FaceName = face})
    End Function

    Private Function Gdi_FindFamily(ByVal name As String) As FontFamily
        For Each ff As FontFamily In privateFonts.Families
            If String.Compare(ff.Name, name, True) = 0 Then Return ff
        Next
        If name <> "" Then
            Try
                Dim ff As New FontFamily(name)
                If String.Compare(ff.Name, name, True) = 0 Then Return ff
            Catch
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>Builds the System.Drawing font of a font handle: a positive height is the cell
    ''' height, a negative one the em height, in pixels.</summary>
    Private Sub Gdi_MakeFont(ByVal f As GdiFont)
        If f.Made IsNot Nothing Then Exit Sub
        Dim style As FontStyle = FontStyle.Regular
        If f.Weight >= 600 Then style = style Or FontStyle.Bold
        If f.Italic Then style = style Or FontStyle.Italic
        If f.Underline Then style = style Or FontStyle.Underline
        If f.StrikeOut Then style = style Or FontStyle.Strikeout
        Dim fam As FontFamily = Gdi_FindFamily(f.FaceName)
        If fam Is Nothing Then fam = FontFamily.GenericSansSerif
        ' A style the family lacks is dropped (to Regular, else Bold) rather than simulated,
        ' whereas GDI synthesizes bold and italic for faces without such a variant. nWidth is
        ' ignored too, where GDI narrows or widens glyphs to a non-zero average width.
        If Not fam.IsStyleAvailable(style) Then
            If fam.IsStyleAvailable(FontStyle.Regular) Then style = FontStyle.Regular Else style = FontStyle.Bold
        End If
        Dim em As Single = fam.GetEmHeight(style)
        Dim cell As Single = fam.GetCellAscent(style) + fam.GetCellDescent(style)
        If cell <= 0 Then cell = em
        Dim h As Integer = f.Height
        If h = 0 Then h = 16
        Dim emPx As Single
        If h > 0 Then emPx = h * em / cell Else emPx = -h
        If emPx < 1 Then emPx = 1
        f.Made = New Font(fam, emPx, style, GraphicsUnit.Pixel)
        f.MadeFamily = fam.Name
        f.CellHeight = emPx * cell / em
    End Sub

    Private Function Gdi_DCFont(ByVal dc As GdiDC) As GdiFont
        Dim f As GdiFont = TryCast(Gdi_Get(dc.Font), GdiFont)
        If f Is Nothing Then f = TryCast(Gdi_Get(stockFont), GdiFont)
        Gdi_MakeFont(f)
        Return f
    End Function

    Private Function Gdi_TextFormat() As StringFormat
        Dim sf As StringFormat = CType(StringFormat.GenericTypographic.Clone(), StringFormat)
        sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces Or StringFormatFlags.NoWrap
        Return sf
    End Function

    '------------------------ DC state -----------------------

    Public Function SetTextColor(ByVal hdc As Int32, ByVal crColor As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return -1
        Dim old As Integer = dc.TextColor
        dc.TextColor = crColor And &HFFFFFF
        Return old
    End Function

    Public Function SetBkMode(ByVal hdc As Int32, ByVal nBkMode As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return 0
        Dim old As Integer = dc.BkMode
        dc.BkMode = nBkMode
        Return old
    End Function

    Public Function SetStretchBltMode(ByVal hdc As Int32, ByVal nStretchMode As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return 0
        Dim old As Integer = dc.StretchMode
        dc.StretchMode = nStretchMode
        Return old
    End Function

    Public Function SetBrushOrgEx_NoUDT(ByVal hdc As Int32, ByVal nXOrg As Int32, ByVal nYOrg As Int32, ByRef lppt As Byte) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return 0
        Gdi_WriteInt32(lppt, 0, dc.BrushOrgX)
        Gdi_WriteInt32(lppt, 4, dc.BrushOrgY)
        dc.BrushOrgX = nXOrg
        dc.BrushOrgY = nYOrg
        Return 1
    End Function

    Public Function MoveToEx_NoUDT(ByVal hdc As Int32, ByVal X As Int32, ByVal Y As Int32, ByRef lpPoint As Byte) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return 0
        Gdi_WriteInt32(lpPoint, 0, dc.CurX)
        Gdi_WriteInt32(lpPoint, 4, dc.CurY)
        dc.CurX = X
        dc.CurY = Y
        Return 1
    End Function

    '------------------------ drawing helpers -----------------------

    Private Sub Gdi_PutPixel(ByVal bmp As GdiBitmap, ByVal x As Integer, ByVal y As Integer, ByVal argb As Integer)
        If x < 0 OrElse y < 0 OrElse x >= bmp.Width OrElse y >= bmp.Height Then Exit Sub
        bmp.Pixels(y * bmp.Width + x) = argb
    End Sub

    ''' <summary>A one-pixel line from (x1,y1) up to but not including (x2,y2), as GDI's LineTo draws it.</summary>
    Private Sub Gdi_ThinLine(ByVal bmp As GdiBitmap, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal argb As Integer, ByVal style As Integer)
        Dim dx As Integer = Math.Abs(x2 - x1), dy As Integer = Math.Abs(y2 - y1)
        Dim sx As Integer = If(x1 < x2, 1, -1), sy As Integer = If(y1 < y2, 1, -1)
        Dim err As Integer = dx - dy
        Dim x As Integer = x1, y As Integer = y1, n As Integer = 0
        argb = bmp.Nearest(argb)
        While Not (x = x2 AndAlso y = y2)
            Dim draw As Boolean = True
            ' Gaps between dashes are left untouched even when the DC's background mode is opaque.
            ' In that mode, GDI fills the gaps of styled pens with the background colour.
            Select Case style
                Case 1 : draw = (n Mod 24) < 18                 ' dash
                Case 2 : draw = (n Mod 6) < 3                   ' dot
                Case 3 : draw = (n Mod 30) < 18 OrElse ((n Mod 30) >= 24 AndAlso (n Mod 30) < 27)
                Case 4 : draw = (n Mod 36) < 18 OrElse ((n Mod 36) >= 24 AndAlso (n Mod 36) < 27) OrElse ((n Mod 36) >= 30 AndAlso (n Mod 36) < 33)
                Case 8 : draw = (n Mod 2) = 0                   ' alternate
            End Select
            If draw Then Gdi_PutPixel(bmp, x, y, argb)
            n += 1
            Dim e2 As Integer = 2 * err
            If e2 > -dy Then err -= dy : x += sx
            If e2 < dx Then err += dx : y += sy
        End While
    End Sub

    ''' <summary>The System.Drawing pen of a pen handle, or Nothing for a null pen.</summary>
    Private Function Gdi_MakePen(ByVal dc As GdiDC) As Pen
        Dim p As GdiPen = TryCast(Gdi_Get(dc.Pen), GdiPen)
        If p Is Nothing Then p = TryCast(Gdi_Get(stockPen), GdiPen)
        If (p.Style And &HF) = 5 Then Return Nothing
        Dim pen As New Pen(Gdi_Color(p.Color), Math.Max(1, p.Width))
        pen.StartCap = LineCap.Round
        pen.EndCap = LineCap.Round
        pen.LineJoin = LineJoin.Round
        ' Dash styles are applied at any width here. With CreatePen, GDI draws the dashed styles
        ' as solid when the width is greater than one.
        Select Case p.Style And &HF
            Case 1 : pen.DashStyle = DashStyle.Dash
            Case 2 : pen.DashStyle = DashStyle.Dot
            Case 3 : pen.DashStyle = DashStyle.DashDot
            Case 4 : pen.DashStyle = DashStyle.DashDotDot
        End Select
        If p.Width <= 1 Then pen.StartCap = LineCap.Flat : pen.EndCap = LineCap.Flat
        Return pen
    End Function

    ''' <summary>The System.Drawing brush of a brush handle, or Nothing for a null brush.</summary>
    Private Function Gdi_MakeBrush(ByVal dc As GdiDC, ByVal hBrush As Integer) As Brush
        Dim b As GdiBrush = TryCast(Gdi_Get(hBrush), GdiBrush)
        If b Is Nothing Then Return Nothing
        Select Case b.Kind
            Case 0
                Return New SolidBrush(Gdi_Color(b.Color))
            Case 1
                Dim hs As HatchStyle
                Select Case b.Hatch
                    Case 0 : hs = HatchStyle.Horizontal
                    Case 1 : hs = HatchStyle.Vertical
                    Case 2 : hs = HatchStyle.ForwardDiagonal
                    Case 3 : hs = HatchStyle.BackwardDiagonal
                    Case 4 : hs = HatchStyle.Cross
                    Case Else : hs = HatchStyle.DiagonalCross
                End Select
                Dim back As Color = If(dc.BkMode = 1, Color.Transparent, Gdi_Color(dc.BkColor))
                Return New HatchBrush(hs, Gdi_Color(b.Color), back)
            Case 2
                Dim tb As New TextureBrush(b.Pattern, WrapMode.Tile)
                If dc.BrushOrgX <> 0 OrElse dc.BrushOrgY <> 0 Then tb.TranslateTransform(dc.BrushOrgX, dc.BrushOrgY)
                Return tb
        End Select
        Return Nothing
    End Function

    '------------------------ drawing -----------------------

    Public Function SetPixelV(ByVal hdc As Int32, ByVal X As Int32, ByVal Y As Int32, ByVal crColor As Int32) As Int32
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        If bmp Is Nothing OrElse X < 0 OrElse Y < 0 OrElse X >= bmp.Width OrElse Y >= bmp.Height Then Return 0
        bmp.Pixels(Y * bmp.Width + X) = bmp.Nearest(Gdi_ToArgb(crColor))
        Return 1
    End Function

    Public Function GetPixel(ByVal hdc As Int32, ByVal X As Int32, ByVal Y As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return -1
        If dc.IsScreen Then
            Try
                Using one As New Bitmap(1, 1)
                    Using g As Graphics = Graphics.FromImage(one)
                        g.CopyFromScreen(X, Y, 0, 0, New Size(1, 1))
                    End Using
                    Return Gdi_ToColorRef(one.GetPixel(0, 0).ToArgb())
                End Using
            Catch
                Return -1
            End Try
        End If
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        If bmp Is Nothing OrElse X < 0 OrElse Y < 0 OrElse X >= bmp.Width OrElse Y >= bmp.Height Then Return -1 ' CLR_INVALID
        bmp.Quantize()
        Return Gdi_ToColorRef(bmp.Pixels(Y * bmp.Width + X))
    End Function

    Public Function FillRect_NoUDT(ByVal hdc As Int32, ByRef lpRect As Byte, ByVal hBrush As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        ' Only brush handles are accepted. GDI's FillRect also takes a system colour index plus
        ' one (such as COLOR_WINDOW + 1) in place of a brush, which here finds no object and
        ' returns 0.
        Dim b As GdiBrush = TryCast(Gdi_Get(hBrush), GdiBrush)
        If bmp Is Nothing OrElse b Is Nothing Then Return 0
        Dim l As Integer = Gdi_ReadInt32(lpRect, 0), t As Integer = Gdi_ReadInt32(lpRect, 4)
        Dim r As Integer = Gdi_ReadInt32(lpRect, 8), btm As Integer = Gdi_ReadInt32(lpRect, 12)
        If b.Kind = 0 Then
            ' Right and bottom edges are left out.
            Dim argb As Integer = bmp.Nearest(Gdi_ToArgb(b.Color))
            Dim x1 As Integer = Math.Max(l, 0), x2 As Integer = Math.Min(r, bmp.Width)
            Dim y1 As Integer = Math.Max(t, 0), y2 As Integer = Math.Min(btm, bmp.Height)
            For y As Integer = y1 To y2 - 1
                Dim row As Integer = y * bmp.Width
                For x As Integer = x1 To x2 - 1
                    bmp.Pixels(row + x) = argb
                Next
            Next
        ElseIf b.Kind <> 3 Then
            If r <= l OrElse btm <= t Then Return 1
            Using br As Brush = Gdi_MakeBrush(dc, hBrush)
                bmp.G().FillRectangle(br, l, t, r - l, btm - t)
            End Using
        End If
        Return 1
    End Function

    Public Function LineTo(ByVal hdc As Int32, ByVal X As Int32, ByVal Y As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        If bmp Is Nothing Then Return 0
        Gdi_StrokeLine(dc, bmp, dc.CurX, dc.CurY, X, Y)
        dc.CurX = X
        dc.CurY = Y
        Return 1
    End Function

    Private Sub Gdi_StrokeLine(ByVal dc As GdiDC, ByVal bmp As GdiBitmap, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)
        Dim p As GdiPen = TryCast(Gdi_Get(dc.Pen), GdiPen)
        If p Is Nothing Then p = TryCast(Gdi_Get(stockPen), GdiPen)
        If (p.Style And &HF) = 5 Then Exit Sub
        If p.Width <= 1 Then
            Gdi_ThinLine(bmp, x1, y1, x2, y2, Gdi_ToArgb(p.Color), p.Style And &HF)
        Else
            Using pen As Pen = Gdi_MakePen(dc)
                bmp.G().DrawLine(pen, x1, y1, x2, y2)
            End Using
        End If
    End Sub

    Private Sub Gdi_StrokePath(ByVal dc As GdiDC, ByVal bmp As GdiBitmap, ByVal pts() As Point, ByVal closeIt As Boolean)
        If pts.Length < 2 Then Exit Sub
        Dim p As GdiPen = TryCast(Gdi_Get(dc.Pen), GdiPen)
        If p Is Nothing Then p = TryCast(Gdi_Get(stockPen), GdiPen)
        If (p.Style And &HF) = 5 Then Exit Sub
        If p.Width <= 1 Then
            For i As Integer = 0 To pts.Length - 2
                Gdi_ThinLine(bmp, pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y, Gdi_ToArgb(p.Color), p.Style And &HF)
            Next
            If closeIt Then
                Gdi_ThinLine(bmp, pts(pts.Length - 1).X, pts(pts.Length - 1).Y, pts(0).X, pts(0).Y, Gdi_ToArgb(p.Color), p.Style And &HF)
            End If
        Else
            Using pen As Pen = Gdi_MakePen(dc)
                If closeIt Then bmp.G().DrawPolygon(pen, pts) Else bmp.G().DrawLines(pen, pts)
            End Using
        End If
    End Sub

    Public Function Polyline_NoUDT(ByVal hdc As Int32, ByRef lpPointArray As Byte, ByVal nCount As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        If bmp Is Nothing OrElse nCount < 2 Then Return 0
        Gdi_StrokePath(dc, bmp, Gdi_ReadPoints(lpPointArray, nCount), False)
        Return 1
    End Function

    Private Sub Gdi_FillPath(ByVal dc As GdiDC, ByVal bmp As GdiBitmap, ByVal path As GraphicsPath)
        Using br As Brush = Gdi_MakeBrush(dc, dc.Brush)
            If br IsNot Nothing Then bmp.G().FillPath(br, path)
        End Using
    End Sub

    Public Function Polygon_NoUDT(ByVal hdc As Int32, ByRef lpPointArray As Byte, ByVal nCount As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        If bmp Is Nothing OrElse nCount < 2 Then Return 0
        Dim pts() As Point = Gdi_ReadPoints(lpPointArray, nCount)
        Using path As New GraphicsPath(FillMode.Alternate)
            path.AddPolygon(pts)
            Gdi_FillPath(dc, bmp, path)
        End Using
        Gdi_StrokePath(dc, bmp, pts, True)
        Return 1
    End Function

    Public Function PolyPolygon_NoUDT(ByVal hdc As Int32, ByRef lpPointArray As Byte, ByRef lpPolyCountsArray As Int32, ByVal nCount As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        If bmp Is Nothing OrElse nCount < 1 Then Return 0
        Dim counts(nCount - 1) As Integer
        Dim total As Integer = 0
        For i As Integer = 0 To nCount - 1
            counts(i) = Unsafe.ReadUnaligned(Of Integer)(Unsafe.As(Of Integer, Byte)(Unsafe.Add(lpPolyCountsArray, i)))
            total += counts(i)
        Next
        Dim all() As Point = Gdi_ReadPoints(lpPointArray, total)
        Dim polys As New List(Of Point())
        Dim pos As Integer = 0
        For i As Integer = 0 To nCount - 1
            If counts(i) >= 2 Then
                Dim one(counts(i) - 1) As Point
                Array.Copy(all, pos, one, 0, counts(i))
                polys.Add(one)
            End If
            pos += counts(i)
        Next
        Using path As New GraphicsPath(FillMode.Alternate)
            For Each one As Point() In polys
                path.AddPolygon(one)
            Next
            Gdi_FillPath(dc, bmp, path)
        End Using
        For Each one As Point() In polys
            Gdi_StrokePath(dc, bmp, one, True)
        Next
        Return 1
    End Function

    Public Function PolyBezier_NoUDT(ByVal hdc As Int32, ByRef lpPointArray As Byte, ByVal cPoints As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        If bmp Is Nothing OrElse cPoints < 4 OrElse (cPoints - 1) Mod 3 <> 0 Then Return 0
        Dim pts() As Point = Gdi_ReadPoints(lpPointArray, cPoints)
        Using pen As Pen = Gdi_MakePen(dc)
            If pen IsNot Nothing Then bmp.G().DrawBeziers(pen, pts)
        End Using
        Return 1
    End Function

    Public Function Ellipse(ByVal hdc As Int32, ByVal X1 As Int32, ByVal Y1 As Int32, ByVal X2 As Int32, ByVal Y2 As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        If bmp Is Nothing Then Return 0
        Dim l As Integer = Math.Min(X1, X2), t As Integer = Math.Min(Y1, Y2)
        Dim w As Integer = Math.Abs(X2 - X1) - 1, h As Integer = Math.Abs(Y2 - Y1) - 1
        If w < 0 OrElse h < 0 Then Return 1
        Using br As Brush = Gdi_MakeBrush(dc, dc.Brush)
            If br IsNot Nothing Then bmp.G().FillEllipse(br, l, t, w, h)
        End Using
        Using pen As Pen = Gdi_MakePen(dc)
            If pen IsNot Nothing Then bmp.G().DrawEllipse(pen, l, t, w, h)
        End Using
        Return 1
    End Function

    Public Function AngleArc(ByVal hdc As Int32, ByVal x As Int32, ByVal y As Int32, ByVal dwRadius As Int32, ByVal eStartAngle As Double, ByVal eSweepAngle As Double) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        If bmp Is Nothing Then Return 0
        ' A line from the current position to the arc's start, then the arc (angles counterclockwise).
        Dim a1 As Double = eStartAngle * Math.PI / 180, a2 As Double = (eStartAngle + eSweepAngle) * Math.PI / 180
        Dim sx As Integer = CInt(x + dwRadius * Math.Cos(a1)), sy As Integer = CInt(y - dwRadius * Math.Sin(a1))
        Dim ex As Integer = CInt(x + dwRadius * Math.Cos(a2)), ey As Integer = CInt(y - dwRadius * Math.Sin(a2))
        Gdi_StrokeLine(dc, bmp, dc.CurX, dc.CurY, sx, sy)
        If dwRadius > 0 AndAlso eSweepAngle <> 0 Then
            Using pen As Pen = Gdi_MakePen(dc)
                If pen IsNot Nothing Then bmp.G().DrawArc(pen, x - dwRadius, y - dwRadius, dwRadius * 2, dwRadius * 2, CSng(-eStartAngle), CSng(-eSweepAngle))
            End Using
        End If
        dc.CurX = ex
        dc.CurY = ey
        Return 1
    End Function

    Public Function TextOut(ByVal hdc As Int32, ByVal X As Int32, ByVal Y As Int32, ByVal lpString As String, ByVal nCount As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        If bmp Is Nothing Then Return 0
        If lpString Is Nothing Then lpString = ""
        If nCount < Len(lpString) Then lpString = Left(lpString, Math.Max(nCount, 0))
        If lpString = "" Then Return 1
        Dim f As GdiFont = Gdi_DCFont(dc)
        Dim g As Graphics = bmp.G()
        Dim state As GraphicsState = g.Save()
        Try
            g.TranslateTransform(X, Y)
            If f.Escapement <> 0 Then g.RotateTransform(CSng(-f.Escapement / 10))
            Using sf As StringFormat = Gdi_TextFormat()
                If dc.BkMode <> 1 Then
                    Dim sz As SizeF = g.MeasureString(lpString, f.Made, New PointF(0, 0), sf)
                    Using bk As New SolidBrush(Gdi_Color(dc.BkColor))
                        g.FillRectangle(bk, 0, 0, sz.Width, f.CellHeight)
                    End Using
                End If
                Using tb As New SolidBrush(Gdi_Color(dc.TextColor))
                    g.DrawString(lpString, f.Made, tb, 0, 0, sf)
                End Using
            End Using
        Finally
            g.Restore(state)
        End Try
        Return 1
    End Function

    Public Function GetTextExtentPoint32_NoUDT(ByVal hdc As Int32, ByVal lpsz As String, ByVal cbString As Int32, ByRef lpSize As Byte) As Int32
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return 0
        If lpsz Is Nothing Then lpsz = ""
        If cbString < Len(lpsz) Then lpsz = Left(lpsz, Math.Max(cbString, 0))
        Dim f As GdiFont = Gdi_DCFont(dc)
        Dim w As Single = 0
        If lpsz <> "" Then
            Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
            If bmp Is Nothing Then bmp = TryCast(Gdi_Get(stockBitmap), GdiBitmap)
            Using sf As StringFormat = Gdi_TextFormat()
                w = bmp.G().MeasureString(lpsz, f.Made, New PointF(0, 0), sf).Width
            End Using
            If bmp.IsStock Then bmp.Dirty = False
        End If
        Gdi_WriteInt32(lpSize, 0, CInt(Math.Ceiling(w)))
        Gdi_WriteInt32(lpSize, 4, CInt(Math.Ceiling(f.CellHeight)))
        Return 1
    End Function

    '------------------------ blits -----------------------

    Private Function Gdi_Rop(ByVal s As Integer, ByVal d As Integer, ByVal pat As Integer, ByVal rop As Integer) As Integer
        Select Case rop
            Case &HCC0020 : Return s                        ' SRCCOPY
            Case &H8800C6 : Return s And d                  ' SRCAND
            Case &HEE0086 : Return s Or d                   ' SRCPAINT
            Case &H660046 : Return s Xor d                  ' SRCINVERT
            Case &H440328 : Return s And Not d              ' SRCERASE
            Case &H330008 : Return Not s                    ' NOTSRCCOPY
            Case &H1100A6 : Return Not (s Or d)             ' NOTSRCERASE
            Case &HC000CA : Return s And pat                ' MERGECOPY
            Case &HBB0226 : Return (Not s) Or d             ' MERGEPAINT
            Case &HF00021 : Return pat                      ' PATCOPY
            Case &H5A0049 : Return pat Xor d                ' PATINVERT
            Case &H550009 : Return Not d                    ' DSTINVERT
            Case &H42 : Return 0                            ' BLACKNESS
            Case &HFF0062 : Return &HFFFFFF                 ' WHITENESS
            ' Raster operations not listed act as SRCCOPY, whereas GDI carries out all 256 ternary
            ' raster operations.
            Case Else : Return s
        End Select
    End Function

    ''' <summary>StretchBlt, BitBlt and TransparentBlt: nearest pixel, or the average of the source
    ''' box when HALFTONE shrinks; a negative width or height mirrors.</summary>
    Private Function Gdi_Blt(ByVal hdcDest As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal hdcSrc As Integer, ByVal sx As Integer, ByVal sy As Integer, ByVal sw As Integer, ByVal sh As Integer, ByVal rop As Integer, ByVal useKey As Boolean, ByVal keyColorRef As Integer) As Integer
        Dim dc As GdiDC = Gdi_DC(hdcDest)
        Dim dst As GdiBitmap = Gdi_DCBitmap(hdcDest)
        If dst Is Nothing Then Return 0
        Dim needsSrc As Boolean = Not (rop = &HF00021 OrElse rop = &H5A0049 OrElse rop = &H550009 OrElse rop = &H42 OrElse rop = &HFF0062)
        Dim src As GdiBitmap = Nothing
        If needsSrc Then
            src = Gdi_DCBitmap(hdcSrc)
            If src Is Nothing Then Return 0
            src.Quantize()
        Else
            sw = w : sh = h
        End If
        If w = 0 OrElse h = 0 OrElse sw = 0 OrElse sh = 0 Then Return 1
        Dim pat As Integer = 0
        Dim pb As GdiBrush = TryCast(Gdi_Get(dc.Brush), GdiBrush)
        ' Only a solid brush gives a pattern colour. With a hatch or pattern brush, pat stays 0
        ' (black), where GDI uses the brush's pattern in PATCOPY, PATINVERT and MERGECOPY.
        If pb IsNot Nothing AndAlso pb.Kind = 0 Then pat = Gdi_ToArgb(pb.Color)
        Dim mirrorX As Boolean = (w < 0) Xor (sw < 0), mirrorY As Boolean = (h < 0) Xor (sh < 0)
        Dim dl As Integer = Math.Min(x, x + w), dt As Integer = Math.Min(y, y + h)
        Dim aw As Integer = Math.Abs(w), ah As Integer = Math.Abs(h)
        Dim sl As Integer = Math.Min(sx, sx + sw), st As Integer = Math.Min(sy, sy + sh)
        Dim asw As Integer = Math.Abs(sw), ash As Integer = Math.Abs(sh)
        ' Stretch modes other than HALFTONE all pick the nearest pixel. GDI's default BLACKONWHITE
        ' (1) ANDs the pixels it drops and WHITEONBLACK (2) ORs them, so thin black or white lines
        ' survive shrinking there but may vanish here.
        Dim average As Boolean = needsSrc AndAlso dc.StretchMode = 4 AndAlso (aw < asw OrElse ah < ash)
        ' Source column and row ranges for each destination column and row.
        Dim c0(aw - 1) As Integer, c1(aw - 1) As Integer, r0(ah - 1) As Integer, r1(ah - 1) As Integer
        For i As Integer = 0 To aw - 1
            Dim k As Integer = If(mirrorX, aw - 1 - i, i)
            If average Then
                c0(i) = CInt(Math.Floor(CDbl(k) * asw / aw)) : c1(i) = Math.Max(c0(i) + 1, CInt(Math.Floor(CDbl(k + 1) * asw / aw)))
            Else
                c0(i) = CInt(Math.Floor((k + 0.5) * asw / aw)) : c1(i) = c0(i) + 1
            End If
        Next
        For j As Integer = 0 To ah - 1
            Dim k As Integer = If(mirrorY, ah - 1 - j, j)
            If average Then
                r0(j) = CInt(Math.Floor(CDbl(k) * ash / ah)) : r1(j) = Math.Max(r0(j) + 1, CInt(Math.Floor(CDbl(k + 1) * ash / ah)))
            Else
                r0(j) = CInt(Math.Floor((k + 0.5) * ash / ah)) : r1(j) = r0(j) + 1
            End If
        Next
        ' The source area is read before anything is written, so a DC can blit onto itself.
        Dim sPix() As Integer = Nothing
        Dim srcStride As Integer = 0
        If needsSrc Then
            srcStride = src.Width
            sPix = src.Pixels
            If src Is dst Then sPix = CType(src.Pixels.Clone(), Integer())
        End If
        Dim keyArgb As Integer = Gdi_ToArgb(keyColorRef) And &HFFFFFF
        For j As Integer = 0 To ah - 1
            Dim ty As Integer = dt + j
            If ty < 0 OrElse ty >= dst.Height Then Continue For
            For i As Integer = 0 To aw - 1
                Dim tx As Integer = dl + i
                If tx < 0 OrElse tx >= dst.Width Then Continue For
                Dim s As Integer = 0
                ' Source colours are used as stored, with no monochrome conversion. GDI turns a 1
                ' bpp source's 0 bits into the destination DC's text colour and its 1 bits into
                ' the background colour. When the destination is monochrome, GDI makes a colour
                ' source 1 where it matches the source DC's background colour.
                If needsSrc Then
                    Dim ya As Integer = st + r0(j), yb As Integer = st + r1(j)
                    Dim xa As Integer = sl + c0(i), xb As Integer = sl + c1(i)
                    If ya < 0 Then ya = 0
                    If xa < 0 Then xa = 0
                    If yb > src.Height Then yb = src.Height
                    If xb > srcStride Then xb = srcStride
                    If ya >= yb OrElse xa >= xb Then Continue For
                    If xb - xa = 1 AndAlso yb - ya = 1 Then
                        s = sPix(ya * srcStride + xa)
                    Else
                        Dim sr As Integer = 0, sg As Integer = 0, sb As Integer = 0, n As Integer = 0
                        For yy As Integer = ya To yb - 1
                            Dim row As Integer = yy * srcStride
                            For xx As Integer = xa To xb - 1
                                Dim c As Integer = sPix(row + xx)
                                sr += (c >> 16) And &HFF : sg += (c >> 8) And &HFF : sb += c And &HFF
                                n += 1
                            Next
                        Next
                        s = ((sr \ n) << 16) Or ((sg \ n) << 8) Or (sb \ n)
                    End If
                    If useKey AndAlso (s And &HFFFFFF) = keyArgb Then Continue For
                End If
                Dim idx As Integer = ty * dst.Width + tx
                ' The raster operation combines RGB values, and the result is then matched to the
                ' destination's table. For colour-table bitmaps of the same format, GDI combines
                ' the stored index bits instead, so operations such as SRCINVERT can give other
                ' colours there.
                dst.Pixels(idx) = dst.Nearest(Gdi_Rop(s, dst.Pixels(idx), pat, rop))
            Next
        Next
        Return 1
    End Function

    Public Function StretchBlt(ByVal hdc As Int32, ByVal X As Int32, ByVal Y As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32, ByVal hSrcDC As Int32, ByVal XSrc As Int32, ByVal YSrc As Int32, ByVal nSrcWidth As Int32, ByVal nSrcHeight As Int32, ByVal dwRop As Int32) As Int32
        Return Gdi_Blt(hdc, X, Y, nWidth, nHeight, hSrcDC, XSrc, YSrc, nSrcWidth, nSrcHeight, dwRop, False, 0)
    End Function

    Public Function BitBlt(ByVal hDestDC As Int32, ByVal X As Int32, ByVal Y As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32, ByVal hSrcDC As Int32, ByVal XSrc As Int32, ByVal YSrc As Int32, ByVal dwRop As Int32) As Int32
        Dim dc As GdiDC = Gdi_DC(hDestDC)
        If dc Is Nothing Then Return 0
        ' BitBlt never stretches, so the stretch mode does not matter.
        Dim mode As Integer = dc.StretchMode
        dc.StretchMode = 3
        BitBlt = Gdi_Blt(hDestDC, X, Y, nWidth, nHeight, hSrcDC, XSrc, YSrc, nWidth, nHeight, dwRop, False, 0)
        dc.StretchMode = mode
    End Function

    Public Function TransparentBlt(ByVal hdc As Int32, ByVal x As Int32, ByVal y As Int32, ByVal nWidth As Int32, ByVal nHeight As Int32, ByVal hSrcDC As Int32, ByVal xSrc As Int32, ByVal ySrc As Int32, ByVal nSrcWidth As Int32, ByVal nSrcHeight As Int32, ByVal crTransparent As Int32) As Boolean
        If nWidth < 0 OrElse nHeight < 0 OrElse nSrcWidth < 0 OrElse nSrcHeight < 0 Then Return False
        Dim dc As GdiDC = Gdi_DC(hdc)
        If dc Is Nothing Then Return False
        Dim mode As Integer = dc.StretchMode
        dc.StretchMode = 3
        TransparentBlt = Gdi_Blt(hdc, x, y, nWidth, nHeight, hSrcDC, xSrc, ySrc, nSrcWidth, nSrcHeight, &HCC0020, True, crTransparent) <> 0
        dc.StretchMode = mode
    End Function

    Public Function StretchDIBits_NoUDT_ByVal(ByVal hdc As Int32, ByVal X As Int32, ByVal Y As Int32, ByVal dx As Int32, ByVal dy As Int32, ByVal SrcX As Int32, ByVal SrcY As Int32, ByVal wSrcWidth As Int32, ByVal wSrcHeight As Int32, ByVal lpBits As Int32, ByRef lpBitsInfo As Byte, ByVal wUsage As Int32, ByVal dwRop As Int32) As Int32
        ' lpBits is the pixel pointer CreateDIBSection gave: the bitmap's handle.
        Dim bmp As GdiBitmap = TryCast(Gdi_Get(lpBits), GdiBitmap)
        If bmp Is Nothing Then Return 0
        ' A bottom-up DIB (positive height) counts SrcY from its bottom row, as GDI does.
        If Gdi_ReadInt32(lpBitsInfo, 8) > 0 Then SrcY = bmp.Height - SrcY - wSrcHeight
        ' Only the sign of the header's height is read. The bitmap's own size, depth and colours
        ' are used and wUsage is ignored, where GDI interprets the pixels through the BITMAPINFO
        ' and wUsage passed in.
        Dim tmpDC As Integer = CreateCompatibleDC(0)
        Dim old As Integer = SelectObject(tmpDC, lpBits)
        Dim dc As GdiDC = Gdi_DC(hdc)
        Dim r As Integer = Gdi_Blt(hdc, X, Y, dx, dy, tmpDC, SrcX, SrcY, wSrcWidth, wSrcHeight, dwRop, False, 0)
        SelectObject(tmpDC, old)
        DeleteDC(tmpDC)
        If r = 0 Then Return 0
        Return Math.Abs(dy)
    End Function

    '------------------------ where System.Drawing takes a handle -----------------------

    ''' <summary>Stands for Image.FromHbitmap: a separate 32 bpp copy of the bitmap.</summary>
    Public Function BitmapFromHbitmap(ByVal hBitmap As Integer) As Bitmap
        Dim bmp As GdiBitmap = TryCast(Gdi_Get(hBitmap), GdiBitmap)
        If bmp Is Nothing Then Throw New ArgumentException("Invalid bitmap handle " & hBitmap)
        Return bmp.CopyToBitmap()
    End Function

    ''' <summary>Stands for Graphics.FromHdc: a Graphics drawing on the bitmap selected into hdc.
    ''' The caller disposes it.</summary>
    Public Function GraphicsFromHdc(ByVal hdc As Integer) As Graphics
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        ' A screen DC throws here, while Graphics.FromHdc accepts it and draws on the screen.
        If bmp Is Nothing Then Throw New ArgumentException("Invalid DC handle " & hdc)
        If bmp.ColorTable IsNot Nothing Then bmp.Dirty = True
        Return Graphics.FromImage(bmp.Image)
    End Function

    ''' <summary>Stands for Graphics.GetHdc on a Graphics of img: a memory DC holding a copy of img.
    ''' ReleaseHdcOfImage writes it back into img and deletes it.</summary>
    Public Function GetHdcOfImage(ByVal img As Image) As Integer
        Dim bmp As New GdiBitmap(img.Width, img.Height, 32, Nothing)
        bmp.CopyFromImage(img)
        Dim hdc As Integer = CreateCompatibleDC(0)
        SelectObject(hdc, Gdi_Add(bmp))
        Return hdc
    End Function

    ''' <summary>Stands for Graphics.ReleaseHdc: copies the DC's pixels back into img and deletes
    ''' the DC and its bitmap.</summary>
    Public Sub ReleaseHdcOfImage(ByVal img As Image, ByVal hdc As Integer)
        Dim bmp As GdiBitmap = Gdi_DCBitmap(hdc)
        If bmp Is Nothing Then Exit Sub
        Using copy As Bitmap = bmp.CopyToBitmap()
            Using g As Graphics = Graphics.FromImage(img)
                g.CompositingMode = CompositingMode.SourceCopy
                g.DrawImage(copy, New Rectangle(0, 0, bmp.Width, bmp.Height), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel)
            End Using
        End Using
        Dim hBmp As Integer = GetCurrentObject(hdc, 7)
        DeleteDC(hdc)
        DeleteObject(hBmp)
    End Sub

End Module
