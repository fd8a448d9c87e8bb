' Extract Pages to PDF: a two-page file built with clsAFP's builders (text and a rule on both
' pages, an image on the first) goes through clsConvert_AFP2PDF, and the PDF that clsPDF writes is
' read back: its cross-reference table, page count, text, rule and image.
Public Class PdfTests

    Private Shared Function BuildPage(ByVal afp As clsAFP, ByVal pageName As String, ByVal pageText As String, ByVal withImage As Boolean) As String
        Dim s As String = afp.AFP_BuildBPGstring(pageName, "", -1, -1) & afp.AFP_BuildBAGstring("") &
            afp.AFP_BuildPGDstring(2550, 3300, 300, 300) & afp.AFP_BuildEAGstring("") &
            afp.AFP_BuildBPTstring("") & afp.AFP_BuildPTXstring_Text_RGB(1, pageText, 300, 300, 0, True, False, False) &
            afp.AFP_BuildPTXstring_HLine(300, 400, 1500, 12) & afp.AFP_BuildEPTstring("")
        If withImage Then
            ' 16 x 2 pixels, 1 bit each
            Dim img() As Byte = {&HFF, &H0, &HF0, &HF}
            s &= afp.AFP_BuildBIMstring("IMG1") & afp.AFP_BuildBOGstring("") &
                afp.AFP_BuildOBDstring(16, 2, 300, 300, 1) & afp.AFP_BuildOBPstring(600, 900, 0, 0, 0, 0, 1, False) &
                afp.AFP_BuildMIOstring(True, False, False, False, False) &
                afp.AFP_BuildIDDstring(16, 2, 300, 300, 10, 8) & afp.AFP_BuildEOGstring("") &
                afp.AFP_BuildIPDstring_BMP(16, 2, 300, 300, 1, img, img.Length) & afp.AFP_BuildEIMstring("IMG1")
        End If
        Return s & afp.AFP_BuildEPGstring(pageName)
    End Function

    ' Writes the AFP file and returns its name and page offsets.
    Private Shared Function BuildTwoPageFile(ByRef pageOffsets() As Long) As String
        Dim afp As New clsAFP
        Dim fn As String = Path.Combine(Path.GetTempPath(), "pdftest_" & Guid.NewGuid().ToString("N") & ".afp")
        Dim s As String = afp.AFP_BuildBDTstring("PDFTEST") &
            BuildPage(afp, "PAGE0001", "Hello first page", True) &
            BuildPage(afp, "PAGE0002", "Zebra second page", False) &
            afp.AFP_BuildEDTstring("PDFTEST")
        File.WriteAllBytes(fn, Text.Encoding.GetEncoding(1252).GetBytes(s))
        Dim pgCount As Integer
        Assert.True(afp.AFPfile_GetPageOffsetArray(fn, pageOffsets, pgCount))
        Assert.Equal(2, pgCount)
        Return fn
    End Function

    ' one structured field: clsAFP's field prefix and the data
    Private Shared Function Fld(ByVal afp As clsAFP, ByVal fieldID As Integer, ByVal data As String) As String
        Return afp.AFP_CreateFieldPrefix(fieldID, data) & data
    End Function

    ' An IM image of one black cell, 32 x 32 pixels at 100 dpi across and dpiY10 / 10 dpi down,
    ' its origin at (0, y) image units and the cell repeated over fill x fill pixels.
    Private Shared Function ImImage(ByVal afp As clsAFP, ByVal y As Integer, ByVal dpiY10 As Integer, ByVal fill As Integer) As String
        Dim iid As String = New String(Chr(0), 14) & Chr(3) & Chr(&HE8) & Chr(dpiY10 \ 256) & Chr(dpiY10 Mod 256) & Chr(0) & Chr(32) & Chr(0) & Chr(32) & New String(Chr(0), 14)
        Return Fld(afp, clsAFP.AFP_BII, "IMG1") & afp.AFP_BuildIOCstring(0, y, 0) & Fld(afp, clsAFP.AFP_IID, iid) &
            afp.AFP_BuildICPstring(0, 0, 32, 32, fill, fill) & Fld(afp, clsAFP.AFP_IRD, New String(Chr(255), 128)) & Fld(afp, clsAFP.AFP_EII, "IMG1")
    End Function

    ' Writes the resources and a one-page file (2550 x 3300 at 300 dpi) holding the objects, and
    ' returns its name and the page offset.
    Private Shared Function BuildOnePageFile(ByVal afp As clsAFP, ByVal resources As String, ByVal objects As String, ByRef pageOffset As Long) As String
        Dim fn As String = Path.Combine(Path.GetTempPath(), "pdftest_" & Guid.NewGuid().ToString("N") & ".afp")
        File.WriteAllBytes(fn, Text.Encoding.GetEncoding(1252).GetBytes(resources & afp.AFP_BuildBDTstring("PDFTEST") &
            afp.AFP_BuildBPGstring("PAGE0001", "", -1, -1) & afp.AFP_BuildBAGstring("") & afp.AFP_BuildPGDstring(2550, 3300, 300, 300) &
            afp.AFP_BuildEAGstring("") & objects & afp.AFP_BuildEPGstring("PAGE0001") & afp.AFP_BuildEDTstring("PDFTEST")))
        Dim offsets() As Long = Nothing, pgCount As Integer
        Assert.True(afp.AFPfile_GetPageOffsetArray(fn, offsets, pgCount))
        pageOffset = offsets(0)
        Return fn
    End Function

    ' Converts with the arguments Extract Pages passes when no font is mapped.
    Private Shared Function Convert(ByVal afpFile As String, ByVal pdfFile As String, ByVal pageOffset As Long, ByVal numPages As Integer, ByVal append As Boolean, Optional ByVal overlayImage As String = "") As Boolean
        Dim fonts() As String = {""}, pdfFonts() As String = {""}, sizes() As Double = {0}
        Dim psegs() As String = {""}, overlays() As String = {overlayImage}, cropX() As Integer = {0}, cropY() As Integer = {0}
        Return New clsConvert_AFP2PDF().Convert_AFPtoPDF(afpFile, pdfFile, pageOffset, numPages, "", fonts, "", pdfFonts, sizes, "", psegs, overlays, cropX, cropY, append)
    End Function

    ' The file as text (one character a byte), checked to end with a cross-reference table whose
    ' entries point at their objects.
    Private Shared Function ReadPdf(ByVal pdfFile As String) As String
        Dim s As String = Text.Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(pdfFile))
        Assert.StartsWith("%PDF-", s)
        Assert.EndsWith("%%EOF" & vbLf, s)
        Dim p As Integer = s.LastIndexOf("startxref")
        Dim xref As Integer = CInt(s.Substring(p + 10).Split(ChrW(10))(0))
        Assert.Equal("xref", s.Substring(xref, 4))
        Dim lines() As String = s.Substring(xref).Split(ChrW(10))
        Dim first As Integer = CInt(lines(1).Split(" "c)(0))
        Dim count As Integer = CInt(lines(1).Split(" "c)(1))
        For i As Integer = 0 To count - 1
            If lines(2 + i).EndsWith(" n ") Then
                Assert.StartsWith((first + i) & " 0 obj", s.Substring(CInt(lines(2 + i).Substring(0, 10))))
            End If
        Next
        Return s
    End Function

    Private Shared Function PdfToText(ByVal pdfFile As String) As String
        If Not File.Exists("/usr/bin/pdftotext") Then Return Nothing
        Dim psi As New Diagnostics.ProcessStartInfo("/usr/bin/pdftotext", """" & pdfFile & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using pr As Diagnostics.Process = Diagnostics.Process.Start(psi)
            Dim txt As String = pr.StandardOutput.ReadToEnd()
            pr.WaitForExit()
            Return txt
        End Using
    End Function

    <Fact>
    Public Sub TwoPagesWithTextAndImage()
        Dim offsets() As Long = Nothing
        Dim fn As String = BuildTwoPageFile(offsets)
        Dim pdf As String = Path.ChangeExtension(fn, ".pdf")
        ' an overlay image for page 1, as Extract Pages passes it
        Dim jpg As String = Path.ChangeExtension(fn, ".jpg")
        Using bm As New Bitmap(100, 50)
            bm.Save(jpg, Imaging.ImageFormat.Jpeg)
        End Using
        Try
            Assert.True(Convert(fn, pdf, offsets(0), 2, False, jpg))
            Dim s As String = ReadPdf(pdf)
            Assert.Contains("/Width 100 /Height 50 /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode", s)
            Assert.Contains("/Type /Pages /Kids [", s)
            Assert.Contains("/Count 2 >>", s)
            Assert.True(s.IndexOf("(Hello first page) Tj") < s.IndexOf("(Zebra second page) Tj"))
            Assert.Contains("/Subtype /Image /Width 16 /Height 2", s)
            Assert.Contains(" Do Q", s)
            ' the rule: 1500 x 12 pels at 300 dpi, its top 400 pels down the 792 pt page
            Assert.Contains(" 692.88 360 2.88 re f", s)
            Dim txt As String = PdfToText(pdf)
            If txt IsNot Nothing Then
                Assert.Contains("Hello first page", txt)
                Assert.Contains("Zebra second page", txt)
            End If
        Finally
            File.Delete(fn)
            File.Delete(pdf)
            File.Delete(jpg)
        End Try
    End Sub

    <Fact>
    Public Sub OnePagePerFileSelectedPagesAndAppend()
        Dim offsets() As Long = Nothing
        Dim fn As String = BuildTwoPageFile(offsets)
        Dim pdf As String = Path.ChangeExtension(fn, ".pdf")
        Dim sel As String = Path.ChangeExtension(fn, ".sel.pdf")
        Try
            ' page 2 alone
            Assert.True(Convert(fn, pdf, offsets(1), 1, False))
            Dim s As String = ReadPdf(pdf)
            Assert.Contains("/Count 1 >>", s)
            Assert.Contains("(Zebra second page) Tj", s)
            Assert.DoesNotContain("Hello first page", s)

            ' page 1 appended to that file as an incremental update
            Assert.True(Convert(fn, pdf, offsets(0), 1, True))
            s = ReadPdf(pdf)
            Assert.Contains("/Count 2 >>", s)
            Assert.Contains("/Prev ", s)
            Assert.Contains("(Hello first page) Tj", s)

            ' selected pages, in selection order, into one file
            Dim pageOffsets() As Long = {offsets(1), offsets(0)}, pageCounts() As Integer = {1, 1}
            Dim fonts() As String = {""}, pdfFonts() As String = {""}, sizes() As Double = {0}
            Dim psegs() As String = {""}, overlays() As String = {""}, cropX() As Integer = {0}, cropY() As Integer = {0}
            Assert.True(New clsConvert_AFP2PDF().Convert_AFPtoPDF_PageArray(fn, sel, pageOffsets, pageCounts, 2, "", fonts, "", pdfFonts, sizes, "", psegs, overlays, cropX, cropY, False))
            s = ReadPdf(sel)
            Assert.Contains("/Count 2 >>", s)
            Assert.True(s.IndexOf("(Zebra second page) Tj") < s.IndexOf("(Hello first page) Tj"))
        Finally
            File.Delete(fn)
            File.Delete(pdf)
            File.Delete(sel)
        End Try
    End Sub

    ' Extract Pages to PDF from the program: the open file's two pages into one file, one file a
    ' page, and the selected thumbnail (the program joins folder and name with a backslash).
    <Fact>
    Public Sub ExtractPagesJob()
        Dim offsets() As Long = Nothing
        Dim fn As String = BuildTwoPageFile(offsets)
        Dim outDir As String = Path.Combine(Path.GetTempPath(), "pdfjob_" & Guid.NewGuid().ToString("N"))
        Dim outBase As String = outDir & "\" & Path.GetFileNameWithoutExtension(fn)
        Dim err As Exception = Nothing
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Directory.CreateDirectory(outDir)
                                              Assert.True(AFPvwr_OpenAFPfile(fn, 1, False))
                                              AFPvwr_ConvertPages_2_PDF(1, 2, outDir, 0, 0, True, "")
                                              AFPvwr_ConvertPages_2_PDF(1, 2, outDir, 0, 0, False, "")
                                              ' Selected Thumbnails: page 2 only
                                              Directory.CreateDirectory(outDir & "/sel")
                                              Dim thumbs As frmThumbs = Global.AFPviewer.My.MyProject.Forms.frmThumbs
                                              thumbs.ListViewThumbs.Items.Clear()
                                              thumbs.ListViewThumbs.Items.Add("Page 1")
                                              thumbs.ListViewThumbs.Items.Add("Page 2")
                                              ' the selection counts only once the list has its window handle (Mono)
                                              Assert.NotEqual(IntPtr.Zero, thumbs.ListViewThumbs.Handle)
                                              thumbs.ListViewThumbs.Items(1).Selected = True
                                              Assert.Equal(1, thumbs.ListViewThumbs.SelectedIndices.Count)
                                              AFPvwr_ConvertPages_2_PDF_NEW(1, 2, outDir & "/sel", 0, 0, True, "", True)
                                              thumbs.ListViewThumbs.Items.Clear()
                                              AFPvwr_CloseFile()
                                          Catch ex As Exception
                                              err = ex
                                          End Try
                                      End Sub)
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        t.Join()
        Try
            If err IsNot Nothing Then Throw New Exception("extract pages failed", err)
            Dim s As String = ReadPdf(outBase & ".PDF")
            Assert.Contains("/Count 2 >>", s)
            Assert.Contains("(Zebra second page) Tj", s)
            s = ReadPdf(outBase & "_Pg00000002.PDF")
            Assert.Contains("/Count 1 >>", s)
            Assert.Contains("(Zebra second page) Tj", s)
            Assert.True(File.Exists(outBase & "_Pg00000001.PDF"))
            s = ReadPdf(outDir & "/sel\" & Path.GetFileNameWithoutExtension(fn) & ".PDF")
            Assert.Contains("/Count 1 >>", s)
            Assert.Contains("(Zebra second page) Tj", s)
        Finally
            File.Delete(fn)
            For Each suffix As String In {".PDF", "_Pg00000001.PDF", "_Pg00000002.PDF"}
                File.Delete(outBase & suffix)
            Next
            File.Delete(outDir & "/sel\" & Path.GetFileNameWithoutExtension(fn) & ".PDF")
            Directory.Delete(outDir, True)
        End Try
    End Sub

    ' An IM image cell smaller than its fill area becomes a tiling pattern; the cell is 32 x 32
    ' pixels at 100 x 50 dpi (23.04 x 46.08 pt), its top 100 rows of 50 dpi (144 pt) down the page.
    <Fact>
    Public Sub ImImageTileIsPlacedAtItsOwnScale()
        Dim afp As New clsAFP, pageOffset As Long
        Dim fn As String = BuildOnePageFile(afp, "", ImImage(afp, 100, 500, 64), pageOffset)
        Dim pdf As String = Path.ChangeExtension(fn, ".pdf")
        Try
            Assert.True(Convert(fn, pdf, pageOffset, 1, False))
            Assert.Contains("/BBox [0 0 23.04 46.08] /XStep 23.04 /YStep 46.08 /Matrix [1 0 0 1 0 601.92]", ReadPdf(pdf))
        Finally
            File.Delete(fn)
            File.Delete(pdf)
        End Try
    End Sub

    ' A page segment included by an overlay lies at the overlay's offset plus its own: IPO at
    ' (600, 300) and IPS at (150, 60) put the 23.04 pt image's top left corner at (180, 705.6) pt.
    <Fact>
    Public Sub OverlayPageSegmentIsPlacedAtTheOverlayOffset()
        Dim afp As New clsAFP, pageOffset As Long
        Dim name8 As String = New String(Chr(&H40), 8)
        Dim resources As String = afp.AFP_BuildBRGstring("RESGRP") & afp.AFP_BuildBRstring("OVL1", clsAFP.MODCA_OT_OL) & Fld(afp, clsAFP.AFP_BMO, name8) &
            Fld(afp, clsAFP.AFP_BAG, "") & afp.AFP_BuildPGDstring(2550, 3300, 300, 300) & Fld(afp, clsAFP.AFP_EAG, "") & afp.AFP_BuildIPSstring("S1", 150, 60) &
            Fld(afp, clsAFP.AFP_EMO, name8) & afp.AFP_BuildERstring("OVL1") & afp.AFP_BuildBRstring("S1", &H5F) & afp.AFP_BuildBPSstring("S1") &
            ImImage(afp, 0, 1000, 32) & afp.AFP_BuildEPSstring("S1") & afp.AFP_BuildERstring("S1") & afp.AFP_BuildERGstring("RESGRP")
        Dim fn As String = BuildOnePageFile(afp, resources, afp.AFP_BuildIPOstring("OVL1", 600, 300, 0), pageOffset)
        Dim pdf As String = Path.ChangeExtension(fn, ".pdf")
        Try
            Assert.True(Convert(fn, pdf, pageOffset, 1, False))
            Assert.Contains("23.04 0 0 23.04 180 682.56 cm" & vbLf & "BI /W 32 /H 32 ", ReadPdf(pdf))
        Finally
            File.Delete(fn)
            File.Delete(pdf)
        End Try
    End Sub

End Class
