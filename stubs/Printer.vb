' Stand-in for a printer (the spooler and the printer driver, which cannot be had here). A printer DC
' is a memory DC of the Windows-DLL stand-in (stubs/WinAPI.vb: CreateCompatibleDC, CreateDIBSection_NoUDT,
' SelectObject, GetCurrentObject, BitmapFromHbitmap) holding a white 24 bpp page of the paper's size at
' the printer's resolution; everything drawn on it between StartPage and EndPage is the printed page.
' EndPage writes that page as a PNG file into the folder that the setting
' GetSetting("AFPviewer", "Print", "OutputFolder") names (default: the temp folder), named
' <document>_<job>_p<page>.png, so a print run can be seen. Printer_GetDeviceCaps answers for printer DCs
' what GetDeviceCaps answers for the screen (the stand-in's GetDeviceCaps knows only the screen).

Friend Module PrinterStandIn

    ''' <summary>The resolution of the stand-in printer, in dots per inch.</summary>
    Public Const PRINTER_DPI As Integer = 300

    Private Class PrinterPage
        Public PaperW As Integer        ' dots, as oriented
        Public PaperH As Integer
        Public Dpi As Integer
        Public DocName As String = ""
        Public JobId As Integer
        Public PageNum As Integer
    End Class

    Private printerDCs As New Dictionary(Of Integer, PrinterPage)
    Private printerJobs As Integer

    ''' <summary>The folder that printed pages go to.</summary>
    Public Function Printer_OutputFolder() As String
        Return GetSetting("AFPviewer", "Print", "OutputFolder", System.IO.Path.GetTempPath())
    End Function

    ''' <summary>Stands for CreateDC("WINSPOOL", device, ...): a DC holding a white page of paperWidth x
    ''' paperHeight hundredths of an inch (turned when landscape) at the printer's resolution.</summary>
    Public Function Printer_CreateDC(ByVal deviceName As String, ByVal paperWidth As Integer, ByVal paperHeight As Integer, ByVal landscape As Boolean) As Integer
        Dim pg As New PrinterPage With {.Dpi = PRINTER_DPI}
        pg.PaperW = CInt(paperWidth * pg.Dpi / 100)
        pg.PaperH = CInt(paperHeight * pg.Dpi / 100)
        If landscape Then
            Dim t As Integer = pg.PaperW : pg.PaperW = pg.PaperH : pg.PaperH = t
        End If
        ' BITMAPINFOHEADER: 24 bpp, top-down, resolution in pixels per metre
        Dim bmi(39) As Byte
        BitConverter.GetBytes(40).CopyTo(bmi, 0)
        BitConverter.GetBytes(pg.PaperW).CopyTo(bmi, 4)
        BitConverter.GetBytes(-pg.PaperH).CopyTo(bmi, 8)
        BitConverter.GetBytes(CShort(1)).CopyTo(bmi, 12)
        BitConverter.GetBytes(CShort(24)).CopyTo(bmi, 14)
        BitConverter.GetBytes(CInt(pg.Dpi * 39.37)).CopyTo(bmi, 24)
        BitConverter.GetBytes(CInt(pg.Dpi * 39.37)).CopyTo(bmi, 28)
        Dim bits As Integer
        Dim hdc As Integer = CreateCompatibleDC(0)
        Dim hBmp As Integer = CreateDIBSection_NoUDT(hdc, bmi(0), 0, bits, 0, 0)
        SelectObject(hdc, hBmp)
        printerDCs(hdc) = pg
        Printer_ClearPage(hdc)
        Return hdc
    End Function

    Private Sub Printer_ClearPage(ByVal hdc As Integer)
        Dim pg As PrinterPage = printerDCs(hdc)
        Dim rc(15) As Byte
        BitConverter.GetBytes(pg.PaperW).CopyTo(rc, 8)
        BitConverter.GetBytes(pg.PaperH).CopyTo(rc, 12)
        Dim br As Integer = CreateSolidBrush(&HFFFFFF)
        FillRect_NoUDT(hdc, rc(0), br)
        DeleteObject(br)
    End Sub

    ''' <summary>GetDeviceCaps for a printer DC: HORZRES/VERTRES (8/10), LOGPIXELSX/Y (88/90),
    ''' PHYSICALWIDTH/HEIGHT (110/111), PHYSICALOFFSETX/Y (112/113: the stand-in prints to the edge).</summary>
    Public Function Printer_GetDeviceCaps(ByVal hdc As Integer, ByVal nIndex As Integer) As Integer
        Dim pg As PrinterPage = Nothing
        If Not printerDCs.TryGetValue(hdc, pg) Then Return 0
        Select Case nIndex
            Case 8, 110 : Return pg.PaperW
            Case 10, 111 : Return pg.PaperH
            Case 88, 90 : Return pg.Dpi
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>Stands for StartDoc: a new print job.</summary>
    Public Function Printer_StartDoc(ByVal hdc As Integer, ByVal docName As String) As Integer
        Dim pg As PrinterPage = Nothing
        If Not printerDCs.TryGetValue(hdc, pg) Then Return 0
        printerJobs += 1
        pg.JobId = printerJobs
        pg.DocName = docName
        pg.PageNum = 0
        Return pg.JobId
    End Function

    ''' <summary>Stands for StartPage: a fresh white sheet.</summary>
    Public Function Printer_StartPage(ByVal hdc As Integer) As Integer
        If Not printerDCs.ContainsKey(hdc) Then Return 0
        Printer_ClearPage(hdc)
        Return 1
    End Function

    ''' <summary>Stands for EndPage: the sheet leaves the printer as a PNG file.</summary>
    Public Function Printer_EndPage(ByVal hdc As Integer) As Integer
        Dim pg As PrinterPage = Nothing
        If Not printerDCs.TryGetValue(hdc, pg) Then Return 0
        pg.PageNum += 1
        Dim docName As String = pg.DocName
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            docName = docName.Replace(c, "_"c)
        Next
        Dim folder As String = Printer_OutputFolder()
        System.IO.Directory.CreateDirectory(folder)
        Using page As Bitmap = BitmapFromHbitmap(GetCurrentObject(hdc, 7))
            page.SetResolution(pg.Dpi, pg.Dpi)
            page.Save(System.IO.Path.Combine(folder, docName & "_" & pg.JobId & "_p" & pg.PageNum & ".png"), System.Drawing.Imaging.ImageFormat.Png)
        End Using
        Return 1
    End Function

    ''' <summary>Stands for EndDoc.</summary>
    Public Function Printer_EndDoc(ByVal hdc As Integer) As Integer
        Return If(printerDCs.ContainsKey(hdc), 1, 0)
    End Function

    ''' <summary>Stands for DeleteDC of a printer DC: the DC and its page go.</summary>
    Public Function Printer_DeleteDC(ByVal hdc As Integer) As Integer
        If Not printerDCs.ContainsKey(hdc) Then Return 0
        printerDCs.Remove(hdc)
        Dim hBmp As Integer = GetCurrentObject(hdc, 7)
        DeleteDC(hdc)
        DeleteObject(hBmp)
        Return 1
    End Function

End Module
