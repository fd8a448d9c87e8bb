Imports System.Windows.Forms

''' <summary>
''' frmMain's jobs through its own handlers on a two-page file built with clsAFP's builders. The
''' main form is not shown: its Load would open the test runner's own command line.
''' </summary>
Public Class ViewerTests

    Private Shared Function BuildTwoPageFile() As String
        Dim afp As New clsAFP
        Dim fn As String = Path.Combine(Path.GetTempPath(), "viewertest_" & Guid.NewGuid().ToString("N") & ".afp")
        Dim s As String = afp.AFP_BuildBDTstring("VIEWTEST") &
                          TextPage(afp, "PAGE0001", "Hello first page") &
                          TextPage(afp, "PAGE0002", "Zebra second page") &
                          afp.AFP_BuildEDTstring("VIEWTEST")
        File.WriteAllBytes(fn, Text.Encoding.GetEncoding(1252).GetBytes(s))
        Return fn
    End Function


    <Fact>
    Public Sub OpenPageZoomCopyAndFind()
        RunSTA(Sub()
                   Dim fn As String = BuildTwoPageFile()
                   Dim f As frmMain = Global.AFPviewer.My.MyProject.Forms.frmMain
                   AFPvwr_SelPen = New Pen(Color.Red)

                   ' Open Recent
                   AFPvwr_MRU = New String() {fn} : AFPvwr_MRU_Size = 1
                   f.mnuMRU_Click(f._mnuMRU_0, EventArgs.Empty)
                   Assert.Equal(2, AFPvwr_FilePageCount)
                   Assert.Equal(1, AFPvwr_PageNum)
                   Assert.NotEqual(0, AFPvwr_PageDC)

                   ' next and previous page
                   f.mnuDocument_NextPage_Click(f, EventArgs.Empty)
                   Assert.Equal(2, AFPvwr_PageNum)
                   f.mnuDocument_PrevPage_Click(f, EventArgs.Empty)
                   Assert.Equal(1, AFPvwr_PageNum)

                   ' zoom in one step from 100%
                   f.mnuView_ActualSize_Click(f, EventArgs.Empty)
                   f.mnuView_ZoomIn_Click(f, EventArgs.Empty)
                   Assert.Equal(125.0, AFPvwr_CurrZoom)

                   ' select all, copy text
                   f.mnuEdit_SelectAll_Click(f, EventArgs.Empty)
                   f.mnuEdit_CopyText_Click(f, EventArgs.Empty)
                   Assert.Contains("Hello first page", Clipboard.GetText())

                   ' find a word that is on page 2 only
                   f.mnuEdit_Find_Click(f, EventArgs.Empty)
                   Dim ff As frmFind = Global.AFPviewer.My.MyProject.Forms.frmFind
                   ff.Combo1.Text = "Zebra"
                   ff.Command1_Click(ff, EventArgs.Empty)
                   Assert.Equal(2, AFPvwr_PageNum)
                   ff.Check2.Checked = True
                   ff.Command1_Click(ff, EventArgs.Empty)
                   Assert.Equal(1, ff.List1.Items.Count)
                   Assert.StartsWith("2" & vbTab, CStr(ff.List1.Items(0)))

                   ' turned a quarter clockwise, the text at the top left lies at the top right
                   f.mnuView_Rotate_CW.PerformClick()
                   Assert.Contains("Zebra", AFPvwr_GetRectText(fn, AFPvwr_FilePageOffsets(1), AFPvwr_PageW - 400, 200, AFPvwr_PageW - 200, 1500))
                   ' turned three quarters, it lies at the bottom left
                   f.mnuView_Rotate_180degs.PerformClick()
                   Assert.Contains("Zebra", AFPvwr_GetRectText(fn, AFPvwr_FilePageOffsets(1), 200, AFPvwr_PageH - 1500, 400, AFPvwr_PageH - 200))

                   ff.Close()
                   AFPvwr_CloseFile()
                   File.Delete(fn)
               End Sub)
    End Sub

    <Fact>
    Public Sub SlideshowWrapsToPageOneAndRandomFileOrderMovesOn()
        RunSTA(Sub()
                   ' three copies of the two-page file, alone in a folder
                   Dim dir As String = Path.Combine(Path.GetTempPath(), "viewertest_" & Guid.NewGuid().ToString("N"))
                   Directory.CreateDirectory(dir)
                   Dim fn As String = Path.Combine(dir, "a.afp")
                   File.Move(BuildTwoPageFile(), fn)
                   File.Copy(fn, Path.Combine(dir, "b.afp"))
                   File.Copy(fn, Path.Combine(dir, "c.afp"))
                   Dim f As frmMain = Global.AFPviewer.My.MyProject.Forms.frmMain
                   ' with no document open the slideshow does not start
                   AFPvwr_CloseFile()
                   f.mnuView_SSstart_Click(f, EventArgs.Empty)
                   Assert.False(f.mnuView_SSstart.Checked)
                   AFPvwr_OpenAFPfile(fn, 1, False)

                   ' one second a page, pages in sequence, this file only
                   AFPvwr_SS_PageTime = 1 : AFPvwr_SS_PageMode = "SEQUENTIAL" : AFPvwr_SS_NumPages = 0
                   AFPvwr_SS_AllFiles = False : AFPvwr_SS_FileMode = "RANDOM"
                   f.mnuView_SSstart_Click(f, EventArgs.Empty)
                   f.TimerSlideShow.Enabled = False ' the test gives the ticks itself
                   AFPvwr_SlideShow_DoTick()
                   Assert.Equal(2, AFPvwr_PageNum)
                   AFPvwr_SlideShow_DoTick()
                   Assert.Equal(1, AFPvwr_PageNum)

                   ' all files in random order: the show goes through all files (a count of 0 would hang),
                   ' never the same file twice in a row, and not always to the next file of the list
                   Assert.Equal(3, AFPvwr_SS_FileCount)
                   AFPvwr_SS_AllFiles = True
                   Dim shown As New List(Of String)
                   For i As Integer = 1 To 40
                       AFPvwr_SlideShow_DoTick()
                       If AFPvwr_SSincPages = 0 Then shown.Add(AFPvwr_FileName) ' a file change
                   Next
                   Assert.Equal(20, shown.Count)
                   Dim jumps As Integer = 0
                   For i As Integer = 1 To shown.Count - 1
                       Assert.NotEqual(shown(i - 1), shown(i))
                       If shown(i) <> AFPvwr_SS_FileArray((Array.IndexOf(AFPvwr_SS_FileArray, shown(i - 1)) + 1) Mod 3) Then jumps += 1
                   Next
                   Assert.NotEqual(0, jumps)
                   Assert.Equal(3, New HashSet(Of String)(shown).Count)

                   f.mnuView_SSstart_Click(f, EventArgs.Empty)
                   AFPvwr_CloseFile()
                   Directory.Delete(dir, True)
               End Sub)
    End Sub

    ' Mono's X11 clipboard gives no image back to Clipboard.GetImage, so the image set is read
    ' from where Mono keeps it.
    Private Shared Function ClipboardImage() As Bitmap
        Dim cb As Object = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11").GetField("Clipboard", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Return CType(cb.GetType().GetField("image_source", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(cb), Bitmap)
    End Function

    ' A 1440 dpi page is held at a quarter of its dpi. Scrolled to the bottom, a selection at the
    ' top of the box copies from the held page, here painted black all over.
    <Fact>
    Public Sub CopyImageOfScrolledScaledPage()
        RunSTA(Sub()
                   Dim afp As New clsAFP
                   Dim fn As String = Path.Combine(Path.GetTempPath(), "viewertest_" & Guid.NewGuid().ToString("N") & ".afp")
                   File.WriteAllBytes(fn, Text.Encoding.GetEncoding(1252).GetBytes(TextPage(afp, "PAGE0001", "Big", "", 1440)))
                   Dim f As frmMain = Global.AFPviewer.My.MyProject.Forms.frmMain
                   AFPvwr_OpenAFPfile(fn, 1, False)
                   f.mnuView_ActualSize_Click(f, EventArgs.Empty)
                   Assert.Equal(360, AFPvwr_ScaledPageDPIy)
                   hDC_Clear(AFPvwr_PageDC, RGB(0, 0, 0))
                   f.VScroll1.Value = f.VScroll1.Maximum - f.VScroll1.LargeChange + 1
                   AFPvwr_SelX1 = 10 : AFPvwr_SelY1 = 10 : AFPvwr_SelX2 = 20 : AFPvwr_SelY2 = 20
                   f.mnuEdit_CopyImage.PerformClick()
                   Assert.Equal(Color.Black.ToArgb(), ClipboardImage().GetPixel(5, 5).ToArgb())
                   AFPvwr_CloseFile()
                   File.Delete(fn)
               End Sub)
    End Sub

    <Fact>
    Public Sub NextZoomSteps()
        Assert.Equal(150.0!, AFPvwr_GetNextZoom(125, True))
        Assert.Equal(100.0!, AFPvwr_GetNextZoom(125, False))
        Assert.Equal(50.0!, AFPvwr_GetNextZoom(98.5, False))
        Assert.Equal(1600.0!, AFPvwr_GetNextZoom(1600, True))
    End Sub

End Class
