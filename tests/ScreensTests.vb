Imports System.Windows.Forms

''' <summary>
''' The viewer's other screens, each on a small AFP file built here: preferences saved and read
''' back, TLEs listed, in-line resources listed, a text found in a folder of files, a page's words
''' spell-checked with the Word stand-in, and a file copied and moved.
''' </summary>
Public Class ScreensTests

    ' A structured field: X'5A', length, identifier, flags and sequence number, then the data. The
    ' strings hold one byte a character as Chr makes them (Windows-1252), like clsAFP's builders.
    Private Shared Function Field(sfID As Integer, data As String) As String
        ' The length counts everything after X'5A': two length bytes, three identifier bytes, one
        ' flag byte and two sequence bytes (eight in all) plus the data, so 10 bytes of data give
        ' 18, written as Chr(0) & Chr(18).
        Dim n As Integer = data.Length + 8
        ' The length goes high byte first (n \ 256, then n Mod 256) and the identifier is split
        ' into its three bytes, highest first; flags and sequence number are always zero.
        Return Chr(&H5A) & Chr(n \ 256) & Chr(n Mod 256) & Chr((sfID >> 16) And 255) & Chr((sfID >> 8) And 255) & Chr(sfID And 255) & Chr(0) & Chr(0) & Chr(0) & data
    End Function

    ' A Tag Logical Element: the attribute's name (FQN type X'0B') and its value (ATV).
    Private Shared Function BuildTLE(afp As clsAFP, tleName As String, tleValue As String) As String
        ' Each triplet's first byte is 4 plus the text's character count, covering its four header
        ' bytes, so "AcctNum" gives Chr(11); the name and value are converted to EBCDIC before
        ' they are appended.
        Return Field(clsAFP.AFP_TLE, Chr(4 + tleName.Length) & Chr(2) & Chr(&HB) & Chr(0) & afp.AFP_ascii2ebcdic_String(tleName) &
                               Chr(4 + tleValue.Length) & Chr(&H36) & Chr(0) & Chr(0) & afp.AFP_ascii2ebcdic_String(tleValue))
    End Function

    ''' <summary>
    ''' Writes the built string to a new temp file and returns its path; the GUID in "N" form (32
    ''' hex digits) keeps each test's file apart from the others.
    ''' </summary>
    Private Shared Function WriteAFP(content As String) As String
        Dim fn As String = Path.Combine(Path.GetTempPath(), "screenstest_" & Guid.NewGuid().ToString("N") & ".afp")
        ' Code page 1252 turns each character into one byte, so the bytes on disk are the ones Chr
        ' put in the string.
        File.WriteAllBytes(fn, Text.Encoding.GetEncoding(1252).GetBytes(content))
        Return fn
    End Function

    ' Makes the file the viewer's open file, as AFPvwr_OpenAFPfile leaves it.
    Private Shared Sub OpenInViewer(fn As String)
        ' The file's page offsets and page count come from clsAFP.AFPfile_GetPageOffsetArray,
        ' given the viewer's own globals, and the page number is set to 1, so the screens under
        ' test read this file from its first page.
        Dim afp As New clsAFP
        AFPvwr_FileName = fn
        afp.AFPfile_GetPageOffsetArray(fn, AFPvwr_FilePageOffsets, AFPvwr_FilePageCount, 0, 1)
        AFPvwr_PageNum = 1
    End Sub


    <Fact>
    Public Sub SettingsSavedAndReadBack()
        RunSTA(Sub()
                   ' The user's current PageTime (or "5" if none) is kept so it can be written
                   ' back at the end, since SaveSetting stores into the real per-user VB settings.
                   Dim oldTime As String = GetSetting("AFPviewer", "SlideShow", "PageTime", "5")
                   Dim f As New frmSettings
                   ' The default tab index is set before Show, and the assertion below checks that
                   ' the form opened on that tab.
                   AFPvwr_Settings_DefIdx = 3
                   f.Show()
                   Assert.Equal(3, f.TabControl1.SelectedIndex)
                   f.txtSSPageTime.Text = "7"
                   f.cboSSPageMode.Text = "Random"
                   ' OK both saves to the settings store and updates the globals: "7" becomes the
                   ' integer 7, and the mode is kept in upper case as "RANDOM".
                   f.btnOK.PerformClick()
                   Assert.Equal("7", GetSetting("AFPviewer", "SlideShow", "PageTime", ""))
                   Assert.Equal(7, AFPvwr_SS_PageTime)
                   Assert.Equal("RANDOM", AFPvwr_SS_PageMode)

                   ' A fresh form reads the saved values back, so this checks the round trip; the
                   ' combo shows "Random" in its listed case, not the stored upper case.
                   Dim f2 As New frmSettings
                   f2.Show()
                   Assert.Equal("7", f2.txtSSPageTime.Text)
                   Assert.Equal("Random", f2.cboSSPageMode.Text)
                   f2.Close()
                   ' The PageTime saved at the start is written back.
                   SaveSetting("AFPviewer", "SlideShow", "PageTime", oldTime)
               End Sub)
    End Sub

    <Fact>
    Public Sub TLEsListed()
        RunSTA(Sub()
                   Dim afp As New clsAFP
                   ' Two pages carry the same TLE name with different values, so the by-page tree
                   ' should get two nodes and the by-value tree one name with two values.
                   Dim fn As String = WriteAFP(afp.AFP_BuildBDTstring("TLETEST") &
                                               TextPage(afp, "PAGE0001", "First", BuildTLE(afp, "AcctNum", "12345")) &
                                               TextPage(afp, "PAGE0002", "Second", BuildTLE(afp, "AcctNum", "67890")) &
                                               afp.AFP_BuildEDTstring("TLETEST"))
                   OpenInViewer(fn)
                   Dim f As New frmTLEs
                   f.Show()
                   ' One node for each page; the second page's child reads "name = value".
                   Assert.Equal(2, f.tvwByPage.Nodes.Count)
                   Assert.Equal("AcctNum = 67890", f.tvwByPage.Nodes(1).Nodes(0).Text)
                   ' Grouped by name, AcctNum is the only top node and holds the two values 12345
                   ' and 67890.
                   Assert.Equal(1, f.tvwByValue.Nodes.Count)
                   Assert.Equal(2, f.tvwByValue.Nodes(0).Nodes.Count)
                   ' Fills ListView1 from the AcctNum group node, giving one row for each of its
                   ' two values.
                   AFPvwr_FillListWithTLEs(f.tvwByValue.Nodes(0), f.ListView1, True)
                   Assert.Equal(2, f.ListView1.Items.Count)
                   Assert.Equal("2", f.ListView1.Items(1).SubItems(1).Text)
                   f.Close()
                   File.Delete(fn)
               End Sub)
    End Sub

    <Fact>
    Public Sub InlineResourceListed()
        RunSTA(Sub()
                   Dim afp As New clsAFP
                   ' A resource group before the document carries page segment S1TEST in-line, and
                   ' the page includes it with an IPS, so the resource is both present in the file
                   ' and used.
                   Dim fn As String = WriteAFP(afp.AFP_BuildBRGstring("RESGRP") &
                                               afp.AFP_BuildBRstring("S1TEST", &H5F) & afp.AFP_BuildBPSstring("S1TEST") &
                                               afp.AFP_BuildEPSstring("S1TEST") & afp.AFP_BuildERstring("S1TEST") &
                                               afp.AFP_BuildERGstring("RESGRP") &
                                               afp.AFP_BuildBDTstring("RESTEST") &
                                               TextPage(afp, "PAGE0001", "Segment page", afp.AFP_BuildIPSstring("S1TEST", 0, 0)) &
                                               afp.AFP_BuildEDTstring("RESTEST"))
                   OpenInViewer(fn)
                   ' The My.Forms default instance is used here, not a new one.
                   Dim f As frmResourceManager = Global.AFPviewer.My.MyProject.Forms.frmResourceManager
                   f.Show()
                   Dim found As ListViewItem = Nothing
                   ' Finds the row for S1TEST by its text; if several rows match, the last one is
                   ' kept.
                   For Each itm As ListViewItem In f.ListView1.Items
                       If itm.Text = "S1TEST" Then found = itm
                   Next
                   Assert.NotNull(found)
                   Assert.Equal("Yes", found.SubItems(2).Text)
                   Assert.Equal("Yes", found.SubItems(3).Text)
                   ' Val gives 0 for blank or non-numeric text, so this passes only when column 5
                   ' holds a positive number.
                   Assert.True(Val(found.SubItems(5).Text) > 0)
                   f.Close()
                   File.Delete(fn)
               End Sub)
    End Sub

    <Fact>
    Public Sub SearchFilesFindsText()
        RunSTA(Sub()
                   Dim afp As New clsAFP
                   ' Only the second file contains "Zebra", and only on its second page, so a
                   ' correct search gives exactly one hit.
                   Dim fn1 As String = WriteAFP(afp.AFP_BuildBDTstring("S1") & TextPage(afp, "P1", "Nothing here") & afp.AFP_BuildEDTstring("S1"))
                   Dim fn2 As String = WriteAFP(afp.AFP_BuildBDTstring("S2") & TextPage(afp, "P1", "Apple") &
                                                TextPage(afp, "P2", "Zebra crossing") & afp.AFP_BuildEDTstring("S2"))
                   Dim f As New frmSearchFiles
                   f.Show()
                   ' The list is cleared so only these two files are searched.
                   f.lvFilesIn.Items.Clear()
                   ' The item shows just the file name, while its Name holds the full path; the
                   ' result row's Name is compared with fn2 below.
                   f.lvFilesIn.Items.Add(Path.GetFileName(fn1)).Name = fn1
                   f.lvFilesIn.Items.Add(Path.GetFileName(fn2)).Name = fn2
                   f.tbTextToFind.Text = "Zebra"
                   CloseMessageBoxes()
                   f.Button1.PerformClick()
                   Assert.Equal(1, f.lvResults.Items.Count)
                   Assert.Equal(fn2, f.lvResults.Items(0).Name)
                   ' The expected "2" matches the page of fn2 that holds "Zebra crossing".
                   Assert.Equal("2", f.lvResults.Items(0).SubItems(1).Text)
                   f.Close()
                   File.Delete(fn1) : File.Delete(fn2)
               End Sub)
    End Sub

    <Fact>
    Public Sub SpellCheckOfPageWords()
        Dim afp As New clsAFP
        ' The page holds two words a dictionary would reject: "Thsi" and "XQZT".
        Dim fn As String = WriteAFP(afp.AFP_BuildBDTstring("SPELL") & TextPage(afp, "P1", "Thsi is the page XQZT") & afp.AFP_BuildEDTstring("SPELL"))
        OpenInViewer(fn)
        Dim errs() As String = Nothing
        Dim n As Integer
        Dim wordApp As New Microsoft.Office.Interop.Word.Application
        ' The third argument is the only thing that changes between the two calls; with False one
        ' word is reported, with True two, and errs and n are filled again on each call.
        Assert.True(AFPvwr_SpellCheckPage_NEW(1, True, False, errs, n, wordApp))
        Assert.Equal(1, n)
        Assert.Equal("Thsi", errs(0))
        Assert.True(AFPvwr_SpellCheckPage_NEW(1, True, True, errs, n, wordApp))
        Assert.Equal(2, n)
        Assert.Equal("XQZT", errs(1))
        ' The same page, spell-checked through the form with all pages and EBC format, gives one
        ' tree node whose first child is "Thsi".
        RunSTA(Sub()
                   Dim f As New frmSpellCheck
                   f.Show()
                   f.rdoPagesAll.Checked = True
                   f.rdoFormatEBC.Checked = True
                   CloseMessageBoxes()
                   f.Button1.PerformClick()
                   Assert.Equal(1, f.TreeView1.Nodes.Count)
                   Assert.Equal("Thsi", f.TreeView1.Nodes(0).Nodes(0).Text)
                   f.Close()
               End Sub)
        File.Delete(fn)
    End Sub

    <Fact>
    Public Sub CopyAndMoveFile()
        ' File > Copy To and Move To copy and move with these calls.
        Dim src As String = WriteAFP("copy me")
        ' Both target names are built from the unique source name, so they are unique too.
        Dim dst As String = src & ".copy.afp"
        Dim moved As String = src & ".moved.afp"
        File_CopyFile(src, dst, False)
        ' A copy leaves the source in place, while the move below removes its source.
        Assert.True(File.Exists(src))
        Assert.Equal("copy me", File.ReadAllText(dst))
        File_MoveFile(dst, moved, True)
        Assert.False(File.Exists(dst))
        Assert.Equal("copy me", File.ReadAllText(moved))
        File.Delete(src) : File.Delete(moved)
    End Sub

    ' Document > Extract Pages: Start (Check4) with XML chosen writes the pages' text.
    <Fact>
    Public Sub ExtractPagesToXML()
        RunSTA(Sub()
                   Dim afp As New clsAFP
                   Dim fn As String = WriteAFP(afp.AFP_BuildBDTstring("EX") & TextPage(afp, "P1", "Apple") &
                                               TextPage(afp, "P2", "Zebra crossing") & afp.AFP_BuildEDTstring("EX"))
                   ' A file name with & and ' still gives well-formed XML.
                   File.Move(fn, fn & "_R&D's.afp") : fn = fn & "_R&D's.afp"
                   OpenInViewer(fn)
                   ' The file title is set by hand because OpenInViewer sets only the name,
                   ' offsets, count and page number.
                   AFPvwr_FileTitle = "extest"
                   Dim outDir As String = Path.Combine(Path.GetTempPath(), "exout_" & Guid.NewGuid().ToString("N"))
                   Directory.CreateDirectory(outDir)
                   Dim f As frmExtractPages = Global.AFPviewer.My.MyProject.Forms.frmExtractPages
                   f.Show()
                   ' Pages 1 to 2 of the open file go to the fresh output folder.
                   f.Text1.Text = "1" : f.Text2.Text = "2" : f.Text3.Text = outDir
                   f.Combo1.SelectedIndex = 2
                   CloseMessageBoxes()
                   f.Check4.CheckState = CheckState.Checked
                   ' The files are read right after the check box changes, so the extraction must
                   ' finish inside that change; the last file listed is expected to hold page 2's
                   ' "Zebra crossing".
                   Dim files() As String = Directory.GetFiles(outDir)
                   Assert.True(files.Length > 0, "no file")
                   Assert.Contains("Zebra", File.ReadAllText(files(files.Length - 1)))
                   ' XmlDocument.Load throws on XML that is not well-formed, which fails the test;
                   ' Call allows a method call on a new object as a statement.
                   Call New System.Xml.XmlDocument().Load(files(files.Length - 1))
                   f.Close()
                   Directory.Delete(outDir, True)
                   File.Delete(fn)
               End Sub)
    End Sub

    ' One thumbnail a page; the page object inspector lists the page's text runs.
    <Fact>
    Public Sub ThumbnailsAndPageObjects()
        RunSTA(Sub()
                   Dim afp As New clsAFP
                   Dim fn As String = WriteAFP(afp.AFP_BuildBDTstring("TH") & TextPage(afp, "P1", "Apple") &
                                               TextPage(afp, "P2", "Zebra crossing") & afp.AFP_BuildEDTstring("TH"))
                   OpenInViewer(fn)
                   ' Fills the default frmThumbs instance with one list item and one image for
                   ' each page, 2 here.
                   AFPvwr_Thumbnails_Load()
                   Dim th As frmThumbs = Global.AFPviewer.My.MyProject.Forms.frmThumbs
                   Assert.Equal(2, th.ListViewThumbs.Items.Count)
                   Assert.Equal(2, th.ImgListThumbs.Images.Count)
                   ' 2550 x 3300 pixels at 300 dpi is an 8.5 x 11 inch page; page 2 is made
                   ' current so the inspector shows "Zebra crossing".
                   AFPvwr_PageW = 2550 : AFPvwr_PageH = 3300 : AFPvwr_PageDPIx = 300 : AFPvwr_PageDPIy = 300
                   AFPvwr_CurrZoom = 100
                   AFPvwr_PageNum = 2
                   Dim po As New frmPageObjects
                   po.Show()
                   Assert.Equal(1, po.tvwObjects.Nodes.Count)
                   Assert.Equal("Text: Zebra crossing", po.tvwObjects.Nodes(0).Nodes(0).Text)
                   ' Setting SelectedNode raises the tree's selection event, so that path runs
                   ' too, with no check beyond not throwing.
                   po.tvwObjects.SelectedNode = po.tvwObjects.Nodes(0).Nodes(0)
                   po.Close()
                   File.Delete(fn)
               End Sub)
    End Sub

    ' File > Thumbnails... shows all the open file's pages after a Cancel in Extract Pages, after
    ' the window was closed and another file opened, and in the open window when a file opens.
    <Fact>
    Public Sub ThumbnailsFollowTheOpenFile()
        RunSTA(Sub()
                   Dim afp As New clsAFP
                   ' Three pages against two, so the thumbnail count shows which file the window
                   ' reflects.
                   Dim fn3 As String = WriteAFP(afp.AFP_BuildBDTstring("T3") & TextPage(afp, "P1", "A") & TextPage(afp, "P2", "B") &
                                                TextPage(afp, "P3", "C") & afp.AFP_BuildEDTstring("T3"))
                   Dim fn2 As String = WriteAFP(afp.AFP_BuildBDTstring("T2") & TextPage(afp, "P1", "A") & TextPage(afp, "P2", "B") & afp.AFP_BuildEDTstring("T2"))
                   Dim f As frmMain = Global.AFPviewer.My.MyProject.Forms.frmMain
                   AFPvwr_SelPen = New Pen(Color.Red)
                   AFPvwr_OpenAFPfile(fn3, 1, False)
                   Dim ex As frmExtractPages = Global.AFPviewer.My.MyProject.Forms.frmExtractPages
                   ex.Show() : ex.Check5.CheckState = CheckState.Checked ' Cancel
                   ' After the Cancel in Extract Pages, the menu still gives all 3 pages of fn3.
                   f.ThumbnailsMenuItem.PerformClick()
                   Assert.Equal(3, Global.AFPviewer.My.MyProject.Forms.frmThumbs.ListViewThumbs.Items.Count)
                   Global.AFPviewer.My.MyProject.Forms.frmThumbs.Close()
                   ' With the thumbnails window closed, another file is opened and the menu used
                   ' again; 2 items show the window was rebuilt for fn2.
                   AFPvwr_OpenAFPfile(fn2, 1, False)
                   f.ThumbnailsMenuItem.PerformClick()
                   Assert.Equal(2, Global.AFPviewer.My.MyProject.Forms.frmThumbs.ListViewThumbs.Items.Count)
                   ' This time the window stays open while fn3 opens, and it must show fn3's 3
                   ' pages without a menu click.
                   AFPvwr_OpenAFPfile(fn3, 1, False)
                   Assert.True(Global.AFPviewer.My.MyProject.Forms.frmThumbs.Visible)
                   Assert.Equal(3, Global.AFPviewer.My.MyProject.Forms.frmThumbs.ListViewThumbs.Items.Count)
                   ' The file is closed before the thumbnails window.
                   AFPvwr_CloseFile()
                   Global.AFPviewer.My.MyProject.Forms.frmThumbs.Close()
                   File.Delete(fn3) : File.Delete(fn2)
               End Sub)
    End Sub

    ' View > Manage Overlays: an overlay for all odd pages is drawn on page 1.
    <Fact>
    Public Sub OverlayRuleApplied()
        RunSTA(Sub()
                   Dim afp As New clsAFP
                   Dim fn As String = WriteAFP(afp.AFP_BuildBDTstring("OV") & TextPage(afp, "P1", "Apple") & afp.AFP_BuildEDTstring("OV"))
                   Dim png As String = Path.Combine(Path.GetTempPath(), "ovl_" & Guid.NewGuid().ToString("N") & ".png")
                   ' A 100 x 100 all-red image at 96 dpi, so any overlay pixel near the page's
                   ' corner reads as red.
                   Using bmp As New Bitmap(100, 100)
                       Using g As Graphics = Graphics.FromImage(bmp)
                           g.Clear(Color.Red)
                       End Using
                       bmp.SetResolution(96, 96)
                       bmp.Save(png, Imaging.ImageFormat.Png)
                   End Using
                   AFPvwr_SelPen = New Pen(Color.Red)
                   AFPvwr_OpenAFPfile(fn, 1, False)
                   ' A page DC exists after opening, and pixel (5,5) is not red yet, so red found
                   ' there later comes from the overlay.
                   Assert.NotEqual(0, AFPvwr_PageDC)
                   Assert.NotEqual(RGB(255, 0, 0), hDC_GetPixel(AFPvwr_PageDC, 5, 5))
                   Dim f As New frmOverlays
                   f.Show()
                   f.txtFile.Text = png
                   ' Page 1 is odd, so an all-odd-pages rule applies to the page already shown,
                   ' and the page is redrawn on Add.
                   f.rdoAllOdd.Checked = True
                   f.btnAdd.PerformClick()
                   Assert.Equal(1, AFPvwr_PageOverlayCount)
                   Assert.Equal(1, f.lvwOverlays.Items.Count)
                   ' After Add there is one overlay rule, one list row, and the sample pixel is
                   ' red.
                   Assert.Equal(RGB(255, 0, 0), hDC_GetPixel(AFPvwr_PageDC, 5, 5))
                   f.lvwOverlays.Items(0).Selected = True
                   ' Removing the selected row takes the rule count back to 0.
                   f.btnRemove.PerformClick()
                   Assert.Equal(0, AFPvwr_PageOverlayCount)
                   f.Close()
                   AFPvwr_CloseFile()
                   File.Delete(png) : File.Delete(fn)
               End Sub)
    End Sub

    ' A 1 x 1 inch image at 300 dpi, red with a blue bottom-right quarter, stretched to fit a page
    ' in 1440 units/inch (drawn at 360 dpi, 3060 x 3960 pixels), covers the page to its far corner.
    <Fact>
    Public Sub OverlayStretchedCoversPage()
        RunSTA(Sub()
                   Dim afp As New clsAFP
                   Dim fn As String = WriteAFP(afp.AFP_BuildBDTstring("OV") & TextPage(afp, "P1", "Apple", "", 1440) & afp.AFP_BuildEDTstring("OV"))
                   Dim png As String = fn & ".png"
                   Using bmp As New Bitmap(300, 300)
                       ' Red everywhere, then blue from (150,150) with size 150, the bottom-right
                       ' quarter of the 300 x 300 image.
                       Graphics.FromImage(bmp).Clear(Color.Red)
                       Graphics.FromImage(bmp).FillRectangle(Brushes.Blue, 150, 150, 150, 150)
                       ' At 300 dpi the 300-pixel image is exactly 1 inch square.
                       bmp.SetResolution(300, 300)
                       bmp.Save(png, Imaging.ImageFormat.Png)
                   End Using
                   AFPvwr_SelPen = New Pen(Color.Red)
                   AFPvwr_OpenAFPfile(fn, 1, False)
                   Dim f As New frmOverlays
                   f.Show()
                   f.txtFile.Text = png
                   f.chkStretch.Checked = True
                   f.rdoAllOdd.Checked = True
                   f.btnAdd.PerformClick()
                   ' (5,5) lies in the red top-left quarter; (3050,3950) is 10 pixels inside the
                   ' 3060 x 3960 page's far corner, and unstretched a 1-inch image would cover
                   ' only 360 x 360 pixels there, so blue at that point shows the stretch.
                   Assert.Equal(RGB(255, 0, 0), hDC_GetPixel(AFPvwr_PageDC, 5, 5))
                   Assert.Equal(RGB(0, 0, 255), hDC_GetPixel(AFPvwr_PageDC, 3050, 3950))
                   f.lvwOverlays.Items(0).Selected = True
                   f.btnRemove.PerformClick()
                   f.Close()
                   AFPvwr_CloseFile()
                   File.Delete(png) : File.Delete(fn)
               End Sub)
    End Sub

    ' Add with a file that isn't an image (an AFP file) gives its message box and adds nothing.
    <Fact>
    Public Sub OverlayNotAnImage()
        RunSTA(Sub()
                   ' The file holds only a Begin Document field, so it cannot be read as an image.
                   Dim fn As String = WriteAFP(New clsAFP().AFP_BuildBDTstring("OV"))
                   Dim f As New frmOverlays
                   f.Show()
                   f.txtFile.Text = fn
                   ' Cleared first, so "Overlay" can only come from a box shown during this Add.
                   boxShown = ""
                   CloseMessageBoxes()
                   f.btnAdd.PerformClick()
                   Assert.Equal("Overlay", boxShown)
                   Assert.Equal(0, AFPvwr_PageOverlayCount)
                   f.Close()
                   File.Delete(fn)
               End Sub)
    End Sub

    ' The font dialog: the user picks Red in its colour list (where one shows) and presses OK.
    <Fact>
    Public Sub FontDialogGivesChosenColour()
        RunSTA(Sub()
                   ' A Windows Forms timer ticks on this thread's message loop, which keeps
                   ' running while the modal font dialog is open; 300 ms gives the dialog time to
                   ' appear.
                   Dim tmr As New Timer With {.Interval = 300}
                   ' Declared first and assigned after, so the lambda can call itself for child
                   ' controls.
                   Dim userPicks As Action(Of Control) = Nothing
                   userPicks = Sub(c)
                                   ' Only a visible colour combo is set, so a dialog with no
                                   ' colour list is left as it is.
                                   If c.Visible AndAlso c.GetType().Name = "ColorComboBox" Then CType(c, ComboBox).SelectedIndex = 9 ' Red
                                   For Each child As Control In c.Controls : userPicks(child) : Next
                               End Sub
                   AddHandler tmr.Tick, Sub()
                                            ' Stopped at once so the dialog is handled a single
                                            ' time.
                                            tmr.Stop()
                                            ' The font dialog is taken to be the most recently
                                            ' opened form.
                                            Dim dlg As Form = Application.OpenForms.Cast(Of Form).Last()
                                            userPicks(dlg)
                                            dlg.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
                                        End Sub
                   tmr.Start()
                   Dim colour As Integer
                   ' The call returns only once OK closes the dialog, with the chosen colour in
                   ' colour.
                   Assert.True(CmDlgDLL_ShowFont(Nothing, "", 0, False, False, False, False, colour))
                   ' ToArgb includes the alpha byte, so the colour must come back as opaque red.
                   Assert.Equal(Color.Red.ToArgb(), colour)
               End Sub)
    End Sub

End Class
