Option Strict Off
Option Explicit On

''' <summary>
''' Printing: the print and page setup dialogs (Windows Forms), the printer and its device context.
''' The printer DC is the printer stand-in's (stubs/Printer.vb); pages are drawn on it with the hDC_*
''' calls as on any DC.
''' </summary>
Module modPrint

    ' The printer, paper and orientation that Page Setup or the print dialog chose last. The next print
    ' takes them, as Windows keeps them in the printer's DEVMODE. Paper sizes are in hundredths of an
    ' inch, as Windows Forms gives them; no paper name yet means the printer's own paper (the printer
    ' stand-in's is letter).
    Friend prnSet_PrinterName As String = ""
    Friend prnSet_PaperName As String = ""
    Friend prnSet_PaperWidth As Integer = 850
    Friend prnSet_PaperHeight As Integer = 1100
    Friend prnSet_Landscape As Boolean

    ' open printers: handle -> printer name
    Private prnHandles As New Dictionary(Of Integer, String)
    Private prnLastHandle As Integer

    Private Const HORZRES As Integer = 8
    Private Const VERTRES As Integer = 10
    Private Const LOGPIXELSX As Integer = 88
    Private Const LOGPIXELSY As Integer = 90
    Private Const PHYSICALWIDTH As Integer = 110
    Private Const PHYSICALHEIGHT As Integer = 111
    Private Const PHYSICALOFFSETX As Integer = 112
    Private Const PHYSICALOFFSETY As Integer = 113

    ''' <summary>The settings of printerName if it is installed, else of the default printer.</summary>
    Private Function Prn_Settings(ByVal printerName As String) As System.Drawing.Printing.PrinterSettings
        Dim ps As New System.Drawing.Printing.PrinterSettings
        Dim p As String
        For Each p In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            If p = printerName Then ps.PrinterName = p
        Next
        Return ps
    End Function

    ''' <summary>Gives page settings of an installed printer the paper and orientation chosen last.</summary>
    Private Sub Prn_ApplySettings(ByVal pg As System.Drawing.Printing.PageSettings)
        Dim sz As System.Drawing.Printing.PaperSize
        pg.Landscape = prnSet_Landscape
        For Each sz In pg.PrinterSettings.PaperSizes
            If sz.PaperName = prnSet_PaperName Then pg.PaperSize = sz
        Next
    End Sub

    ''' <summary>The name of the system's default printer ("" when none is installed).</summary>
    Public Function Prn_GetDefaultDeviceName() As String
        Return New System.Drawing.Printing.PrinterSettings().PrinterName
    End Function

    ''' <summary>
    ''' Shows the print dialog for pages pageMin to pageMax (pageFrom to pageTo offered) on the printer that
    ''' was chosen last (defPrinterName at first). Returns False when cancelled; otherwise the printer, its
    ''' paper, the orientation (name, and 1 portrait / 2 landscape), the pages to print, the trays (names
    ''' ending with Chr(0)) and whether to print to a file.
    ''' </summary>
    Public Function PrnDlg_ShowPrint(ByVal hWndOwner As Integer, ByVal pageMin As Integer, ByVal pageMax As Integer, ByVal pageFrom As Integer, ByVal pageTo As Integer, ByVal numCopies As Integer, _
                                     ByRef retTrayNames() As Byte, ByRef retPrinterName As String, ByRef retPaperName As String, ByRef retOrientation As String, _
                                     ByRef retPage1 As Short, ByRef retPage2 As Short, ByRef retOrientationNum As Short, ByRef retNoUI As Short, _
                                     ByRef retTray As Short, ByRef retCurTray As Short, ByRef retPrintToFile As Boolean, _
                                     ByVal allowSelection As Boolean, ByVal allowSomePages As Boolean, ByVal allowPrintToFile As Boolean, ByVal defPrinterName As String) As Boolean
        Dim dlg As New PrintDialog
        Dim trays As String = ""

        If Len(prnSet_PrinterName) = 0 Then prnSet_PrinterName = defPrinterName
        dlg.PrinterSettings = Prn_Settings(prnSet_PrinterName)
        dlg.AllowSelection = allowSelection
        dlg.AllowSomePages = allowSomePages
        dlg.AllowPrintToFile = allowPrintToFile
        dlg.UseEXDialog = True
        With dlg.PrinterSettings
            .MinimumPage = pageMin
            .MaximumPage = pageMax
            .FromPage = pageFrom
            .ToPage = pageTo
            .Copies = numCopies
            If .IsValid Then Prn_ApplySettings(.DefaultPageSettings)
        End With

        If dlg.ShowDialog(Control.FromHandle(New IntPtr(hWndOwner))) <> DialogResult.OK Then Return False

        With dlg.PrinterSettings
            Select Case .PrintRange
                Case System.Drawing.Printing.PrintRange.SomePages
                    retPage1 = .FromPage
                    retPage2 = .ToPage
                Case System.Drawing.Printing.PrintRange.Selection, System.Drawing.Printing.PrintRange.CurrentPage
                    retPage1 = pageFrom
                    retPage2 = pageTo
                Case Else
                    retPage1 = pageMin
                    retPage2 = pageMax
            End Select
            prnSet_PrinterName = .PrinterName
            If .IsValid Then
                ' the preferences of the dialog may have changed paper and orientation
                prnSet_Landscape = .DefaultPageSettings.Landscape
                prnSet_PaperName = .DefaultPageSettings.PaperSize.PaperName
                prnSet_PaperWidth = .DefaultPageSettings.PaperSize.Width
                prnSet_PaperHeight = .DefaultPageSettings.PaperSize.Height
                Dim src As System.Drawing.Printing.PaperSource
                For Each src In .PaperSources
                    trays = trays & src.SourceName & Chr(0)
                Next
            Else
                ' the printer stand-in has one tray
                trays = "Automatic" & Chr(0)
            End If
            retPrintToFile = .PrintToFile
        End With

        retTrayNames = System.Text.Encoding.Default.GetBytes(trays)
        retTray = 0
        retCurTray = 0
        retNoUI = 0
        retPrinterName = prnSet_PrinterName
        retPaperName = prnSet_PaperName
        retOrientation = IIf(prnSet_Landscape, "Landscape", "Portrait")
        retOrientationNum = IIf(prnSet_Landscape, 2, 1)
        Return True
    End Function

    ''' <summary>
    ''' Shows the page setup dialog for the printer that was chosen last (printerName at first), with the
    ''' margins given in inches (top, left, right, bottom) and the least margins minMargin* (inches).
    ''' The no* flags take a part of the dialog away. Returns False when cancelled; otherwise the printer
    ''' and its port (the printer stand-in's output folder), the page size and margins in dots at the
    ''' printer's resolution, which retPageDPI gives. The next print takes the paper and orientation.
    ''' </summary>
    Public Function PrnDlg_ShowPageSetup(ByVal hWndOwner As Integer, ByVal printerName As String, ByRef retPrinterName As String, ByRef retPortName As String, _
                                         ByRef retPageWidth As Integer, ByRef retPageHeight As Integer, ByRef retPageDPI As Integer, ByRef retDevMode() As Byte, _
                                         ByRef retMarginTop As Integer, ByRef retMarginLeft As Integer, ByRef retMarginBottom As Integer, ByRef retMarginRight As Integer, _
                                         ByVal minMarginTop As Double, ByVal minMarginLeft As Double, ByVal minMarginBottom As Double, ByVal minMarginRight As Double, _
                                         ByVal noMargins As Boolean, ByVal noOrientation As Boolean, ByVal noPaper As Boolean, ByVal noPrinter As Boolean, _
                                         ByVal defPrinterName As String, _
                                         ByVal marginTop As Double, ByVal marginLeft As Double, ByVal marginRight As Double, ByVal marginBottom As Double) As Boolean
        Dim dlg As New PageSetupDialog
        Dim ps As System.Drawing.Printing.PrinterSettings

        If Len(prnSet_PrinterName) = 0 Then prnSet_PrinterName = printerName
        If Len(prnSet_PrinterName) = 0 Then prnSet_PrinterName = defPrinterName
        ps = Prn_Settings(prnSet_PrinterName)
        dlg.PageSettings = New System.Drawing.Printing.PageSettings(ps)
        dlg.AllowMargins = Not noMargins
        dlg.AllowOrientation = Not noOrientation
        dlg.AllowPaper = Not noPaper
        dlg.AllowPrinter = Not noPrinter
        dlg.MinMargins = New System.Drawing.Printing.Margins(minMarginLeft * 100, minMarginRight * 100, minMarginTop * 100, minMarginBottom * 100)
        ' without an installed printer the page settings have nothing to hold: the dialog says so
        If ps.IsValid Then
            Prn_ApplySettings(dlg.PageSettings)
            dlg.PageSettings.Margins = New System.Drawing.Printing.Margins(marginLeft * 100, marginRight * 100, marginTop * 100, marginBottom * 100)
        End If

        If dlg.ShowDialog(Control.FromHandle(New IntPtr(hWndOwner))) <> DialogResult.OK Then Return False

        With dlg.PageSettings
            prnSet_PrinterName = .PrinterSettings.PrinterName
            prnSet_Landscape = .Landscape
            prnSet_PaperName = .PaperSize.PaperName
            prnSet_PaperWidth = .PaperSize.Width
            prnSet_PaperHeight = .PaperSize.Height
            retPageDPI = PRINTER_DPI
            retPageWidth = IIf(.Landscape, .PaperSize.Height, .PaperSize.Width) * retPageDPI / 100
            retPageHeight = IIf(.Landscape, .PaperSize.Width, .PaperSize.Height) * retPageDPI / 100
            retMarginTop = .Margins.Top * retPageDPI / 100
            retMarginLeft = .Margins.Left * retPageDPI / 100
            retMarginBottom = .Margins.Bottom * retPageDPI / 100
            retMarginRight = .Margins.Right * retPageDPI / 100
        End With
        retPrinterName = prnSet_PrinterName
        retPortName = Printer_OutputFolder()
        Return True
    End Function

    ''' <summary>Opens a printer: returns its handle.</summary>
    Public Function hPrn_Create(ByVal printerName As String) As Integer
        prnLastHandle = prnLastHandle + 1
        prnHandles(prnLastHandle) = printerName
        Return prnLastHandle
    End Function

    ''' <summary>Closes a printer that hPrn_Create opened.</summary>
    Public Function hPrn_Destroy(ByVal prnHandle As Integer) As Boolean
        Return prnHandles.Remove(prnHandle)
    End Function

    ''' <summary>
    ''' A device context for an open printer, on the paper and in the orientation that the dialogs chose
    ''' last (the printer stand-in has one tray, so trayNames does not choose).
    ''' </summary>
    Public Function hPrnDC_Create(ByVal prnHandle As Integer, ByRef trayNames() As Byte, ByVal printerName As String, ByVal paperName As String) As Integer
        Return Printer_CreateDC(prnHandles(prnHandle), prnSet_PaperWidth, prnSet_PaperHeight, prnSet_Landscape)
    End Function

    ''' <summary>
    ''' The printer DC's paper size, its unprintable edges (left, top, right, bottom), its resolution and
    ''' the size of its printable area, all in printer dots.
    ''' </summary>
    Public Function hPrnDC_GetDimensions(ByVal prnDC As Integer, ByRef pageWidth As Integer, ByRef pageHeight As Integer, _
                                         ByRef offsetLeft As Integer, ByRef offsetTop As Integer, ByRef offsetRight As Integer, ByRef offsetBottom As Integer, _
                                         ByRef dpiX As Integer, ByRef dpiY As Integer, ByRef printableWidth As Integer, ByRef printableHeight As Integer) As Boolean
        pageWidth = Printer_GetDeviceCaps(prnDC, PHYSICALWIDTH)
        pageHeight = Printer_GetDeviceCaps(prnDC, PHYSICALHEIGHT)
        offsetLeft = Printer_GetDeviceCaps(prnDC, PHYSICALOFFSETX)
        offsetTop = Printer_GetDeviceCaps(prnDC, PHYSICALOFFSETY)
        printableWidth = Printer_GetDeviceCaps(prnDC, HORZRES)
        printableHeight = Printer_GetDeviceCaps(prnDC, VERTRES)
        offsetRight = pageWidth - printableWidth - offsetLeft
        offsetBottom = pageHeight - printableHeight - offsetTop
        dpiX = Printer_GetDeviceCaps(prnDC, LOGPIXELSX)
        dpiY = Printer_GetDeviceCaps(prnDC, LOGPIXELSY)
        Return pageWidth > 0
    End Function

    ''' <summary>
    ''' Starts a print job named docName. The DC already has the orientation (hPrnDC_Create took it from
    ''' the same choice of the dialogs that orientation names).
    ''' </summary>
    Public Function hPrnDC_StartDoc(ByVal prnDC As Integer, ByVal docName As String, ByVal orientation As String) As Boolean
        Return Printer_StartDoc(prnDC, docName) > 0
    End Function

    Public Function hPrnDC_StartPage(ByVal prnDC As Integer) As Boolean
        Return Printer_StartPage(prnDC) > 0
    End Function

    Public Function hPrnDC_EndPage(ByVal prnDC As Integer) As Boolean
        Return Printer_EndPage(prnDC) > 0
    End Function

    Public Function hPrnDC_EndDoc(ByVal prnDC As Integer) As Boolean
        Return Printer_EndDoc(prnDC) > 0
    End Function

    Public Function hPrnDC_Destroy(ByVal prnDC As Integer) As Boolean
        Return Printer_DeleteDC(prnDC) > 0
    End Function

    ''' <summary>
    ''' The size an image of imgWidth x imgHeight takes when it is fitted, with its aspect kept, into
    ''' maxWidth x maxHeight (made larger or smaller).
    ''' </summary>
    Public Sub DC_GetImageDisplaySize(ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef dispWidth As Integer, ByRef dispHeight As Integer, ByVal maxWidth As Integer, ByVal maxHeight As Integer)
        Dim scale As Double

        scale = maxWidth / imgWidth
        If imgHeight * scale > maxHeight Then scale = maxHeight / imgHeight
        dispWidth = Fix(imgWidth * scale)
        dispHeight = Fix(imgHeight * scale)
    End Sub

End Module
