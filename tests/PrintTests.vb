Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' File>Printing>Print (AFPvwr_PrintPages) on a two-page file built with clsAFP's builders, to the
''' printer stand-in: the print dialog is answered with its own OK button, and the printed pages come
''' back as PNG files from the folder that the Print/OutputFolder setting names. Page 1 holds a black
''' square near its top left corner, page 2 one near its bottom right (pages of 2550 x 3300 at 300 DPI,
''' letter size, which the stand-in printer prints at 300 DPI).
''' </summary>
Public Class PrintTests

    Private Shared Function BuildPage(ByVal afp As clsAFP, ByVal pageName As String, ByVal x As Integer, ByVal y As Integer) As String
        Return afp.AFP_BuildBPGstring(pageName, "", -1, -1) & afp.AFP_BuildBAGstring("") &
               afp.AFP_BuildPGDstring(2550, 3300, 300, 300) & afp.AFP_BuildEAGstring("") &
               afp.AFP_BuildBPTstring("") & afp.AFP_BuildPTXstring_HLine(x, y, 450, 450) &
               afp.AFP_BuildEPTstring("") & afp.AFP_BuildEPGstring(pageName)
    End Function

    Private Shared Function BuildTwoPageFile() As String
        Dim afp As New clsAFP
        Dim fn As String = Path.Combine(Path.GetTempPath(), "printtest_" & Guid.NewGuid().ToString("N") & ".afp")
        Dim s As String = afp.AFP_BuildBDTstring("PRNTEST") &
                          BuildPage(afp, "PAGE0001", 300, 300) &
                          BuildPage(afp, "PAGE0002", 1800, 2550) &
                          afp.AFP_BuildEDTstring("PRNTEST")
        ' one byte a character, as Chr made them
        File.WriteAllBytes(fn, s.Select(Function(c) CByte(Asc(c))).ToArray())
        Return fn
    End Function

    ' Prints the whole file through the print dialog, in the given orientation as Page Setup leaves it;
    ' returns the printed pages in order.
    Private Shared Function PrintFile(ByVal landscape As Boolean) As Bitmap()
        Dim fn As String = BuildTwoPageFile()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "printtest_" & Guid.NewGuid().ToString("N"))
        Dim oldFolder As String = GetSetting("AFPviewer", "Print", "OutputFolder", "")
        Dim err As Exception = Nothing
        SaveSetting("AFPviewer", "Print", "OutputFolder", folder)
        Dim t As New Thread(Sub()
                                Try
                                    Assert.True(AFPvwr_OpenAFPfile(fn, 1, False))
                                    Assert.Equal(2, AFPvwr_FilePageCount)
                                    prnSet_PaperName = "Letter"
                                    prnSet_Landscape = landscape
                                    Dim okTimer As New System.Windows.Forms.Timer With {.Interval = 300}
                                    AddHandler okTimer.Tick, Sub()
                                                                 Dim dlg As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) TypeOf f.AcceptButton Is Button)
                                                                 If dlg IsNot Nothing Then
                                                                     okTimer.Stop()
                                                                     CType(dlg.AcceptButton, Button).PerformClick()
                                                                 End If
                                                             End Sub
                                    okTimer.Start()
                                    AFPvwr_PrintPages()
                                    okTimer.Dispose()
                                Catch ex As Exception
                                    err = ex
                                Finally
                                    prnSet_PaperName = ""
                                    prnSet_Landscape = False
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        If oldFolder = "" Then DeleteSetting("AFPviewer", "Print", "OutputFolder") Else SaveSetting("AFPviewer", "Print", "OutputFolder", oldFolder)
        File.Delete(fn)
        If err IsNot Nothing Then Throw New Exception("print run failed", err)
        Dim pages As Bitmap() = Directory.GetFiles(folder, "*.png").OrderBy(Function(f) f).Select(Function(f) New Bitmap(New MemoryStream(File.ReadAllBytes(f)))).ToArray()
        Directory.Delete(folder, True)
        Return pages
    End Function

    Private Shared Function IsDark(ByVal page As Bitmap, ByVal x As Integer, ByVal y As Integer) As Boolean
        Return page.GetPixel(x, y).GetBrightness() < 0.5
    End Function

    <Fact>
    Public Sub PrintsEachPageAtThePrintersResolution()
        Dim pages As Bitmap() = PrintFile(False)
        Assert.Equal(2, pages.Length)
        For Each pg As Bitmap In pages
            Assert.Equal(New Size(2550, 3300), pg.Size)
        Next
        ' page 1: the square at (300, 300) to (749, 749) and nothing where page 2 has its square
        Assert.True(IsDark(pages(0), 525, 525))
        Assert.False(IsDark(pages(0), 2025, 2775))
        Assert.False(IsDark(pages(0), 1275, 1650))
        ' page 2: the square at (1800, 2550) to (2249, 2999)
        Assert.True(IsDark(pages(1), 2025, 2775))
        Assert.False(IsDark(pages(1), 525, 525))
    End Sub

    <Fact>
    Public Sub PageSetupLandscapeReachesThePrintedPage()
        Dim pages As Bitmap() = PrintFile(True)
        Assert.Equal(2, pages.Length)
        ' a landscape sheet; the portrait page is fitted to its height (scale 2550 / 3300)
        Assert.Equal(New Size(3300, 2550), pages(0).Size)
        Assert.True(IsDark(pages(0), 405, 405))
        Assert.False(IsDark(pages(0), 1565, 2145))
        Assert.True(IsDark(pages(1), 1565, 2145))
        Assert.False(IsDark(pages(1), 405, 405))
    End Sub

End Class
