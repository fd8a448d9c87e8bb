Imports System.Drawing.Imaging

''' <summary>
''' The page renderer: pages built with clsAFP's builders are drawn with Convert_AFPtoDC into a DC
''' from hDC_Create, and the pixels are checked where each object must be and where nothing must be.
''' Pages are 2 x 2 inches at 1440 units per inch (2880 x 2880), drawn at 100 DPI (200 x 200 pixels),
''' so a page unit of 14.4 is one pixel.
''' </summary>
Public Class RenderTests

    Private Shared ReadOnly afp As New clsAFP

    ' one structured field: clsAFP's field prefix and the data
    Private Shared Function Fld(ByVal fieldID As Integer, ByVal data As String) As String
        Return afp.AFP_CreateFieldPrefix(fieldID, data) & data
    End Function

    Private Shared Function B2(ByVal v As Integer) As String
        Return Chr((v >> 8) And 255) & Chr(v And 255)
    End Function

    Private Shared ReadOnly Name8 As String = New String(Chr(&H40), 8)

    ' a page with its PGD, the given objects between BAG/EAG and EPG
    Private Shared Function Page(ByVal objects As String) As String
        Return Fld(clsAFP.AFP_BPG, Name8) & Fld(clsAFP.AFP_BAG, "") & afp.AFP_BuildPGDstring(2880, 2880, 1440, 1440) & Fld(clsAFP.AFP_EAG, "") &
               objects & Fld(clsAFP.AFP_EPG, Name8)
    End Function

    ' text "HELLO" (EBCDIC) in font 1, which no MCF maps, with its baseline at (288, 576)
    Private Shared Function TextObject() As String
        Dim ptx As String = "+" & Chr(&HD3) & afp.PTOCA_BuildCmdString_SetBLpos(576) & afp.PTOCA_BuildCmdString_SetILpos(288) &
                            afp.PTOCA_BuildCmdString_SetFontNum(1) &
                            afp.PTOCA_BuildCmdString_Text(Chr(&HC8) & Chr(&HC5) & Chr(&HD3) & Chr(&HD3) & Chr(&HD6))
        Return Fld(clsAFP.AFP_BPT, "") & Fld(clsAFP.AFP_PTX, ptx) & Fld(clsAFP.AFP_EPT, "")
    End Function

    ' a square rule (432 x 432) whose corner is at (x, y)
    Private Shared Function RuleObject(ByVal x As Integer, ByVal y As Integer, ByVal size As Integer) As String
        Return Fld(clsAFP.AFP_BPT, "") & afp.AFP_BuildPTXstring_HLine(x, y, size, size) & Fld(clsAFP.AFP_EPT, "")
    End Function

    ' a GOCA object, 720 x 720 at (288, 1728), filled solid by a BOX order over its whole window
    Private Shared Function GocaBoxObject(Optional ByVal moreOrders As String = "") As String
        Dim gdd As String = Chr(&HF6) & Chr(18) & Chr(0) & Chr(0) & Chr(0) & Chr(0) & B2(14400) & B2(14400) & B2(14400) &
                            B2(0) & B2(720) & B2(720) & B2(0)
        Dim orders As String = Chr(&H28) & Chr(16) &
                               Chr(&HC0) & Chr(14) & Chr(0) & Chr(0) & B2(0) & B2(0) & B2(720) & B2(720) & B2(0) & B2(0) & moreOrders
        Return Fld(clsAFP.AFP_BGR, Name8) & afp.AFP_BuildOBDstring(720, 720, 1440, 1440) & afp.AFP_BuildOBPstring(288, 1728, 0, 0, 0, 0, 1, False) &
               Fld(clsAFP.AFP_GDD, gdd) & Fld(clsAFP.AFP_GAD, orders) & Fld(clsAFP.AFP_EGR, Name8)
    End Function

    ' an IM image, 32 x 32 pixels all black at 100 DPI, at (1728, 1728)
    Private Shared Function ImImageObject() As String
        Dim iid As String = New String(Chr(0), 14) & B2(1000) & B2(1000) & B2(32) & B2(32) & New String(Chr(0), 14)
        Return Fld(clsAFP.AFP_BII, Name8) & afp.AFP_BuildIOCstring(1728, 1728, 0) & Fld(clsAFP.AFP_IID, iid) &
               afp.AFP_BuildICPstring(0, 0, 32, 32, 32, 32) & Fld(clsAFP.AFP_IRD, New String(Chr(255), 128)) & Fld(clsAFP.AFP_EII, Name8)
    End Function

    ' an IOCA image, 32 x 32 black pixels at 100 DPI, built with clsAFP's IOCA builders, at (x, y)
    Private Shared Function IocaImageObject(ByVal x As Integer, ByVal y As Integer) As String
        Dim bmp As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Black)
        End Using
        bmp.SetResolution(100, 100)
        Dim png As Stream = New MemoryStream
        bmp.Save(png, ImageFormat.Png)
        png.Position = 0
        Dim ipd As Stream = New MemoryStream
        Dim ipdPos As Long, functionSet As Integer, ipdLen As Long, w As Integer, h As Integer, dpiX As Integer, dpiY As Integer
        afp.IOCA_BuildBIM_IPD(png, 1, ipd, ipdPos, functionSet, ipdLen, w, h, dpiX, dpiY)
        Dim bim As Stream = New MemoryStream
        Dim bimPos As Long
        afp.IOCA_BuildBIM_StartImage(bim, bimPos, x, y, w, h, dpiX, dpiY, functionSet, False)
        bim.Position = bimPos
        ipd.Position = 0
        ipd.CopyTo(bim)
        bimPos = bim.Position
        afp.IOCA_BuildBIM_EndImage(bim, bimPos)
        Dim result As String = ""
        For Each b As Byte In CType(bim, MemoryStream).ToArray()
            result &= Chr(b)
        Next
        Return result
    End Function

    ' a bar code object at (x, y) with its BDD at 100 DPI: 2-pixel modules, bars 30 pixels high times
    ' the height multiplier, in black; the data in EBCDIC
    Private Shared Function BarcodeObject(ByVal x As Integer, ByVal y As Integer, ByVal codeType As Integer, ByVal modifier As Integer,
                                          ByVal heightMultiplier As Integer, ByVal digits As String) As String
        Dim bdd As String = Chr(0) & Chr(0) & B2(1000) & B2(1000) & B2(190) & B2(80) & B2(0) & Chr(codeType) & Chr(modifier) &
                            Chr(&HFF) & B2(&HFF07) & Chr(20) & B2(30) & Chr(heightMultiplier) & B2(&HFFFF)
        Dim data As String = afp.AFP_ascii2ebcdic_String(digits)
        Return Fld(clsAFP.AFP_BBC, Name8) & afp.AFP_BuildOBPstring(x, y, 0, 0, 0, 0, 1, False) & Fld(clsAFP.AFP_BDD, bdd) &
               Fld(clsAFP.AFP_BDA, Chr(0) & B2(0) & B2(0) & data) & Fld(clsAFP.AFP_EBC, Name8)
    End Function

    ' writes the AFP file, returns its name and the (1-based) offset of its first BPG
    Private Shared Function WriteFile(ByVal resources As String, ByVal pages As String, ByRef pageOffset As Long) As String
        Dim head As String = resources & Fld(clsAFP.AFP_BDT, Name8)
        Dim all As String = head & pages & Fld(clsAFP.AFP_EDT, Name8)
        Dim data(all.Length - 1) As Byte
        For i As Integer = 0 To all.Length - 1
            data(i) = CByte(Asc(all(i)))
        Next
        Dim fn As String = Path.Combine(Path.GetTempPath(), "RenderTests_" & Guid.NewGuid().ToString("N") & ".afp")
        File.WriteAllBytes(fn, data)
        pageOffset = head.Length + 1
        Return fn
    End Function

    Private Shared Function Render(ByVal afpFileName As String, ByVal pageOffset As Long, ByVal resourcePaths As String, ByRef renderer As clsConvert_AFP2DC) As Bitmap
        Dim dc As Integer = modDC.hDC_Create(200, 200, 24, RGB(255, 255, 255))
        renderer = New clsConvert_AFP2DC
        Assert.True(renderer.Convert_AFPtoDC(afpFileName, dc, pageOffset, 2880, 2880, 100, 100, 0, 0, resourcePaths, clsAFP.AFP_BPG, -1))
        Dim ms As Stream = New MemoryStream
        modDC.hDC_SaveToStream(dc, ms, ImageFormat.Png)
        modDC.hDC_Destroy(dc)
        ms.Position = 0
        Return New Bitmap(ms)
    End Function

    Private Shared Function IsInked(ByVal c As Color) As Boolean
        Return CInt(c.R) + c.G + c.B < 600
    End Function

    ' True when some pixel of the rectangle is not white
    Private Shared Function AnyInk(ByVal bmp As Bitmap, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Boolean
        For y As Integer = y1 To y2
            For x As Integer = x1 To x2
                If IsInked(bmp.GetPixel(x, y)) Then Return True
            Next
        Next
        Return False
    End Function

    <Fact>
    Public Sub PageObjectsAreDrawnWhereTheyStand()
        Dim pageOffset As Long
        Dim fn As String = WriteFile("", Page(TextObject() & RuleObject(1728, 288, 432) & GocaBoxObject() & ImImageObject()), pageOffset)
        Dim renderer As clsConvert_AFP2DC = Nothing
        Try
            Dim bmp As Bitmap = Render(fn, pageOffset, "", renderer)
            ' text, in the fallback font, just above its baseline at (20, 40)
            Assert.True(AnyInk(bmp, 18, 24, 90, 41), "text")
            ' rule: (120, 20) to (150, 50)
            Assert.True(IsInked(bmp.GetPixel(135, 35)), "rule")
            ' GOCA box: (20, 120) to (70, 170)
            Assert.True(IsInked(bmp.GetPixel(45, 145)), "GOCA box")
            ' IM image: (120, 120) to (152, 152)
            Assert.True(IsInked(bmp.GetPixel(136, 136)), "IM image")
            ' nothing stands here
            Assert.False(AnyInk(bmp, 85, 75, 105, 105), "blank middle")
            Assert.False(AnyInk(bmp, 165, 60, 195, 110), "blank right")
            Assert.False(AnyInk(bmp, 80, 175, 195, 195), "blank bottom")
        Finally
            File.Delete(fn)
        End Try
    End Sub

    <Fact>
    Public Sub GocaMarkerOrderIsRead()
        Dim pageOffset As Long
        ' a marker (MRK) order with one point, after the box
        Dim fn As String = WriteFile("", Page(GocaBoxObject(Chr(&HC2) & Chr(4) & B2(360) & B2(360))), pageOffset)
        Dim renderer As clsConvert_AFP2DC = Nothing
        Try
            Dim bmp As Bitmap = Render(fn, pageOffset, "", renderer)
            Assert.True(IsInked(bmp.GetPixel(45, 145)), "GOCA box")
            Assert.DoesNotContain("Page not drawn completely", renderer.AFP2DC_MissingResources)
        Finally
            File.Delete(fn)
        End Try
    End Sub

    <Fact>
    Public Sub GocaFullArcTakesItsArcParametersAndMultiplier()
        Dim pageOffset As Long
        ' window 0..360 over the 720-unit object; arc parameters P = 90, Q = 45, a full arc at (180, 180)
        ' with multiplier 2: an ellipse 360 x 180 window units, the whole object wide and half as high
        Dim gdd As String = Chr(&HF6) & Chr(18) & New String(Chr(0), 4) & B2(14400) & B2(14400) & B2(14400) & B2(0) & B2(360) & B2(360) & B2(0)
        Dim orders As String = Chr(&H22) & Chr(8) & B2(90) & B2(45) & B2(0) & B2(0) & Chr(&HC7) & Chr(6) & B2(180) & B2(180) & Chr(2) & Chr(0)
        Dim fn As String = WriteFile("", Page(Fld(clsAFP.AFP_BGR, Name8) & afp.AFP_BuildOBDstring(720, 720, 1440, 1440) &
                                              afp.AFP_BuildOBPstring(288, 1728, 0, 0, 0, 0, 1, False) & Fld(clsAFP.AFP_GDD, gdd) &
                                              Fld(clsAFP.AFP_GAD, orders) & Fld(clsAFP.AFP_EGR, Name8)), pageOffset)
        Dim renderer As clsConvert_AFP2DC = Nothing
        Dim fileNum As Integer, dc As Integer
        Try
            ' the object stands at (20, 120) to (70, 170)
            Dim bmp As Bitmap = Render(fn, pageOffset, "", renderer)
            Assert.True(IsInked(bmp.GetPixel(24, 145)), "near the left end of the ellipse")
            Assert.False(IsInked(bmp.GetPixel(45, 128)), "above the ellipse")
            ' the second version of the GOCA reader, on the same object (720 x 720 pixels)
            modFileAPI.FileNum_OpenBINARY_ReadOnly(fn, fileNum)
            renderer.AFP2DC_DrawBGR_2(fileNum, pageOffset, New FileInfo(fn).Length, dc)
            Assert.Equal(0, modDC.hDC_GetPixel(dc, 660, 360))
            Assert.NotEqual(0, modDC.hDC_GetPixel(dc, 360, 150))
        Finally
            modDC.hDC_Destroy(dc) : modFileAPI.FileNum_Close(fileNum) : File.Delete(fn)
        End Try
    End Sub

    <Fact>
    Public Sub IocaImageIsDrawn()
        Dim pageOffset As Long
        Dim fn As String = WriteFile("", Page(IocaImageObject(1440, 1440)), pageOffset)
        Dim renderer As clsConvert_AFP2DC = Nothing
        Try
            Dim bmp As Bitmap = Render(fn, pageOffset, "", renderer)
            ' IOCA image: (100, 100) to (132, 132)
            Assert.True(IsInked(bmp.GetPixel(116, 116)), "IOCA image")
            Assert.False(AnyInk(bmp, 10, 10, 90, 90), "blank")
        Finally
            File.Delete(fn)
        End Try
    End Sub

    <Fact>
    Public Sub OverlayIsDrawnAtItsOffset()
        Dim pageOffset As Long
        Dim overlay As String = afp.AFP_BuildBRstring("OVL1", clsAFP.MODCA_OT_OL) & Fld(clsAFP.AFP_BMO, Name8) &
                                Fld(clsAFP.AFP_BAG, "") & afp.AFP_BuildPGDstring(2880, 2880, 1440, 1440) & Fld(clsAFP.AFP_EAG, "") &
                                RuleObject(288, 2304, 288) & Fld(clsAFP.AFP_EMO, Name8) & afp.AFP_BuildERstring("OVL1")
        Dim fn As String = WriteFile(overlay, Page(afp.AFP_BuildIPOstring("OVL1", 1440, 0, 0)), pageOffset)
        Dim renderer As clsConvert_AFP2DC = Nothing
        Try
            Dim bmp As Bitmap = Render(fn, pageOffset, "", renderer)
            ' the overlay's rule (20, 160)-(40, 180) moved by the IPO offset of one inch (100 pixels)
            Assert.True(IsInked(bmp.GetPixel(130, 170)), "overlay rule")
            Assert.False(AnyInk(bmp, 10, 150, 50, 190), "overlay rule left at the page origin")
            Assert.DoesNotContain("Overlay not found", renderer.AFP2DC_MissingResources)
        Finally
            File.Delete(fn)
        End Try
    End Sub

    <Fact>
    Public Sub MissingResourceIsReportedNotThrown()
        Dim pageOffset As Long
        Dim fn As String = WriteFile("", Page(afp.AFP_BuildIPOstring("NOPE", 0, 0, 0) & RuleObject(1728, 288, 432)), pageOffset)
        Dim missingPath As String = Path.Combine(Path.GetTempPath(), "RenderTests_no_such_dir")
        Dim renderer As clsConvert_AFP2DC = Nothing
        Try
            Dim bmp As Bitmap = Render(fn, pageOffset, missingPath, renderer)
            Assert.Contains(missingPath, renderer.AFP2DC_MissingResources)
            Assert.Contains("NOPE", renderer.AFP2DC_MissingResources)
            ' the rest of the page is still drawn
            Assert.True(IsInked(bmp.GetPixel(135, 35)), "rule")
        Finally
            File.Delete(fn)
        End Try
    End Sub

    <Fact>
    Public Sub BarcodesAreDrawnToTheirDescriptor()
        Dim pageOffset As Long
        ' EAN-13 at (10, 10) with height multiplier 2; MSI "1234" with one check digit at (10, 100);
        ' Codabar "A123A" with its check character at (10, 150)
        Dim fn As String = WriteFile("", Page(BarcodeObject(144, 144, 9, 0, 2, "400638133393") & BarcodeObject(144, 1440, 2, 2, 1, "1234") &
                                              BarcodeObject(144, 2160, 13, 2, 1, "A123A")), pageOffset)
        Dim renderer As clsConvert_AFP2DC = Nothing
        Try
            Dim bmp As Bitmap = Render(fn, pageOffset, "", renderer)
            ' the EAN-13 start bar (10, 10)-(11, 70) is 60 pixels high
            Assert.True(IsInked(bmp.GetPixel(10, 60)), "EAN-13 bar height")
            Assert.False(AnyInk(bmp, 5, 75, 195, 95), "below the EAN-13")
            ' MSI: start, five digits and stop are 67 modules, (10, 100) to (143, 130)
            Assert.True(IsInked(bmp.GetPixel(10, 115)), "MSI start bar")
            Assert.False(AnyInk(bmp, 146, 100, 195, 130), "right of the MSI")
            ' Codabar: A, 1, 2, 3, check "-" (value 10) and A are (10, 150) to (131, 180)
            Assert.True(IsInked(bmp.GetPixel(131, 165)), "Codabar stop bar")
            Assert.False(AnyInk(bmp, 134, 150, 195, 180), "right of the Codabar")
        Finally
            File.Delete(fn)
        End Try
    End Sub

    <Fact>
    Public Sub Code128LeavesOutACharacterOutsideItsCodeSets()
        Dim pageOffset As Long
        ' Code 128 "A¢B" at (10, 10)
        Dim fn As String = WriteFile("", Page(BarcodeObject(144, 144, 17, 2, 1, "A" & Chr(162) & "B")), pageOffset)
        Dim renderer As clsConvert_AFP2DC = Nothing
        Try
            Dim bmp As Bitmap = Render(fn, pageOffset, "", renderer)
            Assert.DoesNotContain("Page not drawn completely", renderer.AFP2DC_MissingResources)
            ' the start bar
            Assert.True(IsInked(bmp.GetPixel(10, 25)), "Code 128 start bar")
        Finally
            File.Delete(fn)
        End Try
    End Sub

    <Fact>
    Public Sub ImageExportDrawsThePage()
        Dim pageOffset As Long
        Dim fn As String = WriteFile("", Page(RuleObject(1728, 288, 432) & ImImageObject()), pageOffset)
        Dim notImage As String = Path.GetTempFileName()
        Try
            Dim png As Stream = New clsConvert_AFP2IMG().Convert_AFPtoIMGstream(fn, "PNG", pageOffset, 1, "", "", New String() {""}, 0, 0, 100)
            Assert.NotNull(png)
            png.Position = 0
            Dim bmp As New Bitmap(png)
            Assert.Equal(200, bmp.Width)
            Assert.True(IsInked(bmp.GetPixel(135, 35)), "rule")
            Assert.True(IsInked(bmp.GetPixel(136, 136)), "IM image")
            Assert.False(AnyInk(bmp, 10, 10, 100, 100), "blank")

            ' an overlay file that is no image is left out, and the page is still exported
            png = New clsConvert_AFP2IMG().Convert_AFPtoIMGstream(fn, "PNG", pageOffset, 1, "", "", New String() {notImage}, 0, 0, 100)
            Assert.NotNull(png)
            png.Position = 0
            Assert.True(IsInked(New Bitmap(png).GetPixel(135, 35)), "rule under an unreadable overlay")
        Finally
            File.Delete(fn) : File.Delete(notImage)
        End Try
    End Sub

End Class
