
''' <summary>
''' Document > Extract Pages to TIF, AFP and image files on a two-page file built with clsAFP's
''' builders; each file is read back by its own kind of reader. (XML: see ScreensTests.)
''' </summary>
Public Class ExtractTests

    ' A page of 850 x 1100 units at 100 units an inch (850 x 1100 pixels) with a black square of
    ' 100 at (x, 200).
    Private Shared Function BuildPage(afp As clsAFP, pageName As String, pageText As String, x As Integer, Optional pageExtra As String = "") As String
        ' The fields are concatenated in a fixed order: BPG, the BAG to EAG group with the 850 ×
        ' 1100 page descriptor, then pageExtra, then the BPT to EPT text holding the text and the
        ' line, and finally EPG; this puts page 2's IPS between EAG and BPT.
        Return afp.AFP_BuildBPGstring(pageName, "", -1, -1) & afp.AFP_BuildBAGstring("") &
               afp.AFP_BuildPGDstring(850, 1100, 100, 100) & afp.AFP_BuildEAGstring("") & pageExtra &
               afp.AFP_BuildBPTstring("") & afp.AFP_BuildPTXstring_Text_RGB(1, pageText, 100, 100, 0, True, False, False) &
               afp.AFP_BuildPTXstring_HLine(x, 200, 100, 100) & afp.AFP_BuildEPTstring("") & afp.AFP_BuildEPGstring(pageName)
    End Function

    ' Opens a two-page file (three with page3) in the viewer and returns an empty output folder.
    ' Page 2 holds an in-line page segment.
    Private Shared Function OpenTwoPageFile(ByRef fn As String, Optional page3 As Boolean = False) As String
        Dim afp As New clsAFP
        ' The name carries a GUID, so each test opens its own file, which is deleted at the end.
        fn = Path.Combine(Path.GetTempPath(), "extracttest_" & Guid.NewGuid().ToString("N") & ".afp")
        ' The resource group with page segment S1TEST comes before the document EXTEST; code page
        ' 1252 turns each character of the built fields into one byte.
        File.WriteAllBytes(fn, Text.Encoding.GetEncoding(1252).GetBytes(
                           afp.AFP_BuildBRGstring("RESGRP") & afp.AFP_BuildBRstring("S1TEST", &H5F) & afp.AFP_BuildBPSstring("S1TEST") &
                           afp.AFP_BuildEPSstring("S1TEST") & afp.AFP_BuildERstring("S1TEST") & afp.AFP_BuildERGstring("RESGRP") &
                           afp.AFP_BuildBDTstring("EXTEST") & BuildPage(afp, "PAGE0001", "Apple", 100) &
                           BuildPage(afp, "PAGE0002", "Zebra", 600, afp.AFP_BuildIPSstring("S1TEST", 0, 0)) &
                           If(page3, BuildPage(afp, "PAGE0003", "Mango", 100), "") & afp.AFP_BuildEDTstring("EXTEST")))
        AFPvwr_SelPen = New Pen(Color.Red)
        AFPvwr_OpenAFPfile(fn, 1, False)
        ' The title is set after the file is opened, and the output names the tests expect start
        ' from it, such as "extest_Pg00000001.TIF" and "Pages 1-2 from extest.AFP".
        AFPvwr_FileTitle = "extest"
        Dim outDir As String = Path.Combine(Path.GetTempPath(), "extractout_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(outDir)
        Return outDir
    End Function


    Private Shared Function PageCount(afpFile As String) As Integer
        Dim offsets() As Long = Nothing, n As Integer
        ' The page count is the number of page offsets that were found; the offsets themselves are
        ' not used.
        Call New clsAFP().AFPfile_GetPageOffsetArray(afpFile, offsets, n, 0, 1)
        Return n
    End Function

    ' Thumbnails are selected in the shown thumbnails window.
    Private Shared Sub SelectThumbnail(pageNum As Integer)
        AFPvwr_Thumbnails_Load()
        Global.AFPviewer.My.MyProject.Forms.frmThumbs.Show()
        ' ListView items count from 0, so page n is item n - 1; callers that want more pages
        ' select further items directly after this call.
        Global.AFPviewer.My.MyProject.Forms.frmThumbs.ListViewThumbs.Items(pageNum - 1).Selected = True
    End Sub

    ' Group 3 TIFs, one a page, read back with System.Drawing: each page's square is black.
    <Fact>
    Public Sub PagesToTIF()
        RunSTA(Sub()
                   Dim fn As String = Nothing
                   Dim outDir As String = OpenTwoPageFile(fn)
                   ' Output names pad the page number to eight digits, so "extest_Pg0000000" & 1
                   ' gives "extest_Pg00000001".
                   AFPvwr_ConvertPages_2_TIF(1, 2, outDir, 0, 0, False, "")
                   For pg As Integer = 1 To 2
                       Using img As New Bitmap(Path.Combine(outDir, "extest_Pg0000000" & pg & ".TIF"))
                           Assert.Equal(New Size(850, 1100), img.Size)
                           ' Page 1's square covers x 100 to 199 and y 200 to 299, so (150, 250)
                           ' is black and (650, 250) is white; on page 2 the square starts at x
                           ' 600, so the two points swap colours.
                           Assert.Equal(Color.Black.ToArgb(), img.GetPixel(If(pg = 1, 150, 650), 250).ToArgb())
                           Assert.Equal(Color.White.ToArgb(), img.GetPixel(If(pg = 1, 650, 150), 250).ToArgb())
                       End Using
                   Next
                   ' Exactly two files must exist, one for each page, with nothing else in the
                   ' folder.
                   Assert.Equal(2, Directory.GetFiles(outDir).Length)

                   ' selected thumbnail, FAX encoding: page 2 only, 1728 wide at 204 x 196 DPI
                   Directory.Delete(outDir, True) : Directory.CreateDirectory(outDir)
                   SelectThumbnail(2)
                   ' With the last argument True, the selected thumbnails choose the pages, so the
                   ' range 1 to 2 yields page 2 alone.
                   AFPvwr_ConvertPages_2_TIF_NEW(1, 2, outDir, 0, 0, True, "", True)
                   Dim files() As String = Directory.GetFiles(outDir)
                   Assert.Equal(1, files.Length)
                   Assert.EndsWith("extest_Pg00000002.TIF", files(0))
                   Using img As Image = Image.FromFile(files(0))
                       ' The height follows from the page size: 1100 pixels at 100 per inch is 11
                       ' inches, and 11 × 196 = 2156; the width is the fixed 1728.
                       Assert.Equal(New Size(1728, 2156), img.Size)
                   End Using
                   Global.AFPviewer.My.MyProject.Forms.frmThumbs.Close()
                   AFPvwr_CloseFile()
                   Directory.Delete(outDir, True) : File.Delete(fn)
               End Sub)
    End Sub

    <Fact>
    Public Sub PagesToAFP()
        RunSTA(Sub()
                   Dim fn As String = Nothing
                   Dim outDir As String = OpenTwoPageFile(fn, True)
                   ' The source has three pages, and only pages 1 and 2 go into one combined file
                   ' named after the range.
                   AFPvwr_ConvertPages_2_AFP(1, 2, outDir, True, True)
                   Assert.Equal(2, PageCount(Path.Combine(outDir, "Pages 1-2 from extest.AFP")))

                   ' selected thumbnail: page 2 only, one file
                   Directory.Delete(outDir, True) : Directory.CreateDirectory(outDir)
                   SelectThumbnail(2)
                   AFPvwr_ConvertPages_2_AFP_NEW(1, 2, outDir, True, False, 0, 0, True)
                   Dim files() As String = Directory.GetFiles(outDir)
                   Assert.Equal(1, files.Length)
                   ' Only page 2 is selected, so the single output file holds one page.
                   Assert.Equal(1, PageCount(files(0)))
                   ' with page 2's text, and its page segment in-line before the page
                   Dim afp As New clsAFP
                   ' The bytes are read as a 1252 string so that page content can be searched for
                   ' in its EBCDIC form, made by AFP_ascii2ebcdic_String.
                   Dim afpText As String = Text.Encoding.GetEncoding(1252).GetString(File.ReadAllBytes(files(0)))
                   Assert.Contains(afp.AFP_ascii2ebcdic_String("Zebra"), afpText)
                   ' A lower bound of 0 requires S1TEST to be present, since IndexOf gives -1 when
                   ' it is missing, and the upper bound requires its first occurrence to come
                   ' before the PAGE0002 name.
                   Assert.InRange(afpText.IndexOf(afp.AFP_ascii2ebcdic_String("S1TEST")), 0, afpText.IndexOf(afp.AFP_ascii2ebcdic_String("PAGE0002")))

                   ' selected thumbnails 1 and 3, one file: those two pages, not page 2
                   Directory.Delete(outDir, True) : Directory.CreateDirectory(outDir)
                   SelectThumbnail(1) : Global.AFPviewer.My.MyProject.Forms.frmThumbs.ListViewThumbs.Items(2).Selected = True
                   ' The file name still takes the requested range "1-3", while its contents hold
                   ' only the selected pages 1 and 3.
                   AFPvwr_ConvertPages_2_AFP_NEW(1, 3, outDir, True, True, 0, 0, True)
                   Assert.Equal(2, PageCount(Path.Combine(outDir, "Pages 1-3 from extest.AFP")))
                   afpText = Text.Encoding.GetEncoding(1252).GetString(File.ReadAllBytes(Path.Combine(outDir, "Pages 1-3 from extest.AFP")))
                   Assert.DoesNotContain(afp.AFP_ascii2ebcdic_String("Zebra"), afpText)
                   Assert.Contains(afp.AFP_ascii2ebcdic_String("Mango"), afpText)
                   ' one Begin Document (D3A8A8) and one End Document (D3A9A8)
                   Assert.Equal(1, afpText.Split({ChrW(&HD3) & ChrW(&HA8) & ChrW(&HA8)}, StringSplitOptions.None).Length - 1)
                   Assert.Equal(1, afpText.Split({ChrW(&HD3) & ChrW(&HA9) & ChrW(&HA8)}, StringSplitOptions.None).Length - 1)

                   ' selected thumbnails 2 and 3, a file a page (start and end both 1): each file named by its page
                   Directory.Delete(outDir, True) : Directory.CreateDirectory(outDir)
                   SelectThumbnail(2) : Global.AFPviewer.My.MyProject.Forms.frmThumbs.ListViewThumbs.Items(2).Selected = True
                   ' With start and end both 1, each selected page gets its own file, named by its
                   ' real page number (2 and 3) rather than by its position in the selection.
                   AFPvwr_ConvertPages_2_AFP_NEW(1, 1, outDir, True, False, 0, 0, True)
                   Assert.Equal(1, PageCount(Path.Combine(outDir, "extest_Pg00000002.AFP")))
                   Assert.Equal(1, PageCount(Path.Combine(outDir, "extest_Pg00000003.AFP")))
                   Global.AFPviewer.My.MyProject.Forms.frmThumbs.Close()
                   AFPvwr_CloseFile()
                   Directory.Delete(outDir, True) : File.Delete(fn)
               End Sub)
    End Sub

    <Fact>
    Public Sub PagesToImageFiles()
        RunSTA(Sub()
                   Dim fn As String = Nothing
                   Dim outDir As String = OpenTwoPageFile(fn)
                   For Each xtn As String In New String() {"PNG", "JPG", "BMP", "GIF", "TIF"}
                       ' All five formats write into the same folder without clearing it, so 5
                       ' formats × 2 pages gives the 10 files counted after the loop.
                       AFPvwr_ConvertPages_2_ImageFile(1, 2, outDir, 0, 0, xtn, "")
                       For pg As Integer = 1 To 2
                           Using img As Image = Image.FromFile(Path.Combine(outDir, "extest_Pg0000000" & pg & "." & xtn))
                               Assert.Equal(New Size(850, 1100), img.Size)
                           End Using
                       Next
                   Next
                   Assert.Equal(10, Directory.GetFiles(outDir).Length)

                   ' Extract Pages, Selected Thumbnails, PNG: page 2 only
                   Directory.Delete(outDir, True) : Directory.CreateDirectory(outDir)
                   SelectThumbnail(2)
                   Dim f As frmExtractPages = Global.AFPviewer.My.MyProject.Forms.frmExtractPages
                   f.Show()
                   ' On opening, the form's folder box holds the AFP file's folder with a trailing
                   ' separator; it is replaced by the empty output folder before the options are
                   ' set.
                   Assert.Equal(Path.GetDirectoryName(fn) & Path.DirectorySeparatorChar, f.Text3.Text)
                   f.Text3.Text = outDir
                   f.Radio2.Checked = True
                   f.Combo1.SelectedIndex = 5
                   CloseMessageBoxes()
                   f.Check4.CheckState = Windows.Forms.CheckState.Checked
                   f.Close()
                   ' Once the form's steps are done and it is closed, the folder must already hold
                   ' just the PNG of page 2.
                   Dim files() As String = Directory.GetFiles(outDir)
                   Assert.Equal(1, files.Length)
                   Assert.EndsWith("extest_Pg00000002.PNG", files(0))
                   Global.AFPviewer.My.MyProject.Forms.frmThumbs.Close()
                   AFPvwr_CloseFile()
                   Directory.Delete(outDir, True) : File.Delete(fn)
               End Sub)
    End Sub

    ' Extract Pages to XML, Selected Thumbnails 2 and 3, a file a page (start and end both 1): one
    ' file for each page, named by its page.
    <Fact>
    Public Sub SelectedPagesToXML()
        RunSTA(Sub()
                   Dim fn As String = Nothing
                   Dim outDir As String = OpenTwoPageFile(fn, True)
                   SelectThumbnail(2) : Global.AFPviewer.My.MyProject.Forms.frmThumbs.ListViewThumbs.Items(2).Selected = True
                   ' Start and end are both 1, so each selected page is written to an XML file of
                   ' its own, named by its page number.
                   AFPvwr_ConvertPages_2_XML_NEW(1, 1, outDir, False, True)
                   Assert.Contains("Zebra", File.ReadAllText(Path.Combine(outDir, "extest_Pg00000002.XML")))
                   Assert.Contains("Mango", File.ReadAllText(Path.Combine(outDir, "extest_Pg00000003.XML")))
                   Global.AFPviewer.My.MyProject.Forms.frmThumbs.Close()
                   AFPvwr_CloseFile()
                   Directory.Delete(outDir, True) : File.Delete(fn)
               End Sub)
    End Sub

    ' Extract Pages, Selected Thumbnails with none selected: after the message the viewer pages on.
    <Fact>
    Public Sub NoThumbnailSelected()
        RunSTA(Sub()
                   Dim fn As String = Nothing
                   Dim outDir As String = OpenTwoPageFile(fn)
                   Dim f As frmMain = Global.AFPviewer.My.MyProject.Forms.frmMain
                   AFPvwr_Thumbnails_Load()
                   Global.AFPviewer.My.MyProject.Forms.frmThumbs.Show()
                   ' Each of the four extractors is run with selected thumbnails asked for while
                   ' the thumbnails window is shown with nothing selected.
                   For Each extract As Action In New Action() {
                           Sub() AFPvwr_ConvertPages_2_TIF_NEW(1, 2, outDir, 0, 0, False, "", True),
                           Sub() AFPvwr_ConvertPages_2_ImageFile_NEW(1, 2, outDir, 0, 0, "PNG", "", True),
                           Sub() AFPvwr_ConvertPages_2_XML_NEW(1, 2, outDir, True, True),
                           Sub() AFPvwr_ConvertPages_2_AFP_NEW(1, 2, outDir, True, True, 0, 0, True)}
                       ' CloseMessageBoxes is called before each extractor, since each one reports
                       ' the empty selection with a message.
                       CloseMessageBoxes()
                       extract()
                       Assert.False(AFPvwr_IsProcessing)
                       f.mnuDocument_NextPage_Click(f, EventArgs.Empty)
                       ' The viewer must not be left busy: the next-page command still moves from
                       ' page 1 to 2, and the previous-page command brings it back so the next
                       ' extractor starts on page 1.
                       Assert.Equal(2, AFPvwr_PageNum)
                       f.mnuDocument_PrevPage_Click(f, EventArgs.Empty)
                   Next
                   ' None of the four extractors may write a file when nothing is selected.
                   Assert.Empty(Directory.GetFiles(outDir))
                   Global.AFPviewer.My.MyProject.Forms.frmThumbs.Close()
                   AFPvwr_CloseFile()
                   Directory.Delete(outDir, True) : File.Delete(fn)
               End Sub)
    End Sub

    ' AFP extraction with the &H5A marker left out, in the run and the offset-list variants: each
    ' header and page field is copied whole, less its marker.
    <Fact>
    Public Sub PagesToAFPwithoutMarker()
        Dim afp As New clsAFP, enc As Text.Encoding = Text.Encoding.GetEncoding(1252)
        Dim header() As String = {afp.AFP_BuildBRGstring("RESGRP"), afp.AFP_BuildERGstring("RESGRP")}
        Dim page() As String = {afp.AFP_BuildBPGstring("PAGE0001", "", -1, -1), afp.AFP_BuildBPTstring(""), afp.AFP_BuildEPTstring(""), afp.AFP_BuildEPGstring("PAGE0001")}
        Dim fn As String = Path.GetTempFileName(), outFn As String = Path.GetTempFileName()
        File.WriteAllBytes(fn, enc.GetBytes(String.Concat(header) & afp.AFP_BuildBDTstring("") & String.Concat(page) & afp.AFP_BuildEDTstring("")))
        ' This is the 1-based offset of the BPG field, the first byte after the header fields and
        ' BDT.
        Dim pgOffset As Long = Len(String.Concat(header) & afp.AFP_BuildBDTstring("")) + 1
        ' The expected output is every field with its first character, the marker, dropped by
        ' Substring(1), while BDT and EDT are appended whole.
        Dim expected As String = String.Concat(header.Select(Function(f) f.Substring(1))) & afp.AFP_BuildBDTstring("") &
                                 String.Concat(page.Select(Function(f) f.Substring(1))) & afp.AFP_BuildEDTstring("")
        ' ExtractPages2 takes one starting offset with a page count of 1, and ExtractPages3 takes
        ' an array of offsets; both must write identical bytes to the same output file.
        Assert.True(afp.AFPfile_ExtractPages2(fn, pgOffset, 1, outFn, False, "", 0, 0, False))
        Assert.Equal(enc.GetBytes(expected), File.ReadAllBytes(outFn))
        Assert.True(afp.AFPfile_ExtractPages3(fn, {pgOffset}, 1, outFn, False, "", 0, 0, False))
        Assert.Equal(enc.GetBytes(expected), File.ReadAllBytes(outFn))
        File.Delete(fn) : File.Delete(outFn)
    End Sub

    ' A Map Data Resource with two repeating groups, neither with a local ID: the first has a CCSID
    ' 500 triplet before its name (names kept as written), the second a name only. Both are returned.
    <Fact>
    Public Sub MapDataResourceNames()
        Dim names() As String = Nothing, count As Integer
        ' Code page 28591 maps each character 0 to 255 to the byte of the same value, so the
        ' field's bytes are exactly the ChrW codes as written.
        Dim fieldData() As Byte = Text.Encoding.GetEncoding(28591).GetBytes(
            ChrW(&H5A) & ChrW(0) & ChrW(42) & ChrW(&HD3) & ChrW(&HAB) & ChrW(&HC3) & New String(ChrW(0), 3) &
            ChrW(0) & ChrW(20) & ChrW(6) & ChrW(1) & ChrW(0) & ChrW(0) & ChrW(1) & ChrW(&HF4) & ChrW(12) & ChrW(2) & ChrW(&H84) & ChrW(0) & "NAME0001" &
            ChrW(0) & ChrW(14) & ChrW(12) & ChrW(2) & ChrW(&H84) & ChrW(0) & "NAME0002")
        ' The whole field, marker included, is passed along with its length, and the names come
        ' back in the order of their repeating groups.
        Call New clsAFP().AFP_GetMDRinfo_Bytes(fieldData, fieldData.Length, names, count)
        Assert.Equal(2, count)
        Assert.Equal({"NAME0001", "NAME0002"}, names)
    End Sub

End Class
