Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging


Friend Class clsConvert_AFP2IMG

    ''' <summary>
    ''' Both helpers are created in the constructor, so each instance has its own reader and
    ''' renderer.
    ''' </summary>
    Private modAFP As clsAFP
    Private modAFP2DC As clsConvert_AFP2DC

    ' maximum number of pixels allowed to be rendered at a time on a
    '    single bitmap. If the page size exceeds this limit,
    '    then reduce the resolution (by half) until it is within the MaxPagePixels.
    Private Const AFP2IMG_MaxPagePixels As Integer = 25624000    '(25,624,000 pixels)

    Public Sub New()

        modAFP = New clsAFP
        modAFP2DC = New clsConvert_AFP2DC

    End Sub


    ''' <summary>
    ''' Returns False when the page info can't be read, the bitmap can't be created, or rendering
    ''' fails.
    ''' </summary>
    Public Function Convert_AFPtoIMGfile(ByVal afpFileName As String, ByVal imgFileName As String, ByVal afpPageOffset As Long, ByVal numPagesToConvert As Integer, ByVal afpFontPath As String, ByVal psegImagePath As String, ByRef imgOverlayFileNames() As String, ByVal pageCropWidth_Inches As Double, ByVal pageCropHeight_Inches As Double, Optional ByVal forceDPI As Integer = 0, Optional ByVal forceSpotColor As Integer = -1) As Boolean
        ' Renders the AFP page onto a bitmap, places any overlays on top, and saves it to the image file
        '   (NOTE: if the page size exceeds the MaxPagePixels setting, then the render resolution
        '          is halved until the image fits)
        ' The "pageCropWidth" and "pageCropHeight" dimensions are passed as
        '  inches, and then the number of inches is multiplied by the page DPI

        Dim Tmp1 As Integer
        Dim BMPhDC As Integer
        Dim ImgOverlayHandle As Integer, ImgOverlayWidth As Integer, ImgOverlayHeight As Integer, ImgOverlayDPIx As Integer, ImgOverlayDPIy As Integer
        Dim ImgOverlayOutWidth As Integer, ImgOverlayOutHeight As Integer
        Dim pageWidth As Integer, pageHeight As Integer, PageDPIx As Integer, PageDPIy As Integer
        Dim pageName As String = ""
        Dim ImgPageDPIx As Integer, ImgPageDPIy As Integer
        Dim ImgPageWidth_Pixels As Integer, ImgPageHeight_Pixels As Integer
        Dim Success As Boolean

        ' get the page size and resolution
        Success = modAFP.AFPread_GetPageInfo(afpFileName, afpPageOffset, pageWidth, pageHeight, PageDPIx, PageDPIy, pageName, "")
        If Success = False Then
            Return False
        End If

        ' convert the crop dimensions to pixels at the page resolution
        If pageCropWidth_Inches > 0 Then pageWidth = CInt(pageCropWidth_Inches * PageDPIx)
        If pageCropHeight_Inches > 0 Then pageHeight = CInt(pageCropHeight_Inches * PageDPIy)

        ImgPageDPIx = PageDPIx
        ImgPageDPIy = PageDPIy

        ' if the rendered image would exceed the MaxPagePixels, then reduce the render DPI by half, and check again
        Do While pageWidth * ImgPageDPIx / PageDPIx * (pageHeight * ImgPageDPIy / PageDPIy) > AFP2IMG_MaxPagePixels
            ImgPageDPIx = ImgPageDPIx \ 2
            ImgPageDPIy = ImgPageDPIy \ 2
        Loop

        If PageDPIx < ImgPageDPIx Then ImgPageDPIx = PageDPIx
        If PageDPIy < ImgPageDPIy Then ImgPageDPIy = PageDPIy

        ' a forced DPI overrides the render DPI
        If forceDPI Then
            ImgPageDPIx = forceDPI
            ImgPageDPIy = forceDPI
        End If

        ImgPageWidth_Pixels = CInt(pageWidth * ImgPageDPIx / PageDPIx)
        ImgPageHeight_Pixels = CInt(pageHeight * ImgPageDPIy / PageDPIy)

        ' Create a BMP to render the AFP onto
        BMPhDC = modDC.hDC_Create(CInt(pageWidth * (ImgPageDPIx / PageDPIx)), CInt(pageHeight * (ImgPageDPIy / PageDPIy)), 16, RGB(255, 255, 255))
        ' A zero handle means nothing was created, so there is nothing to destroy.
        If BMPhDC = 0 Then Return False

        ' render the page
        Success = modAFP2DC.Convert_AFPtoDC(afpFileName, BMPhDC, afpPageOffset, ImgPageWidth_Pixels, ImgPageHeight_Pixels, ImgPageDPIx, ImgPageDPIy, 0, 0, afpFontPath & ";" & psegImagePath, &HD3A8AF, forceSpotColor)
        ' The bitmap is destroyed before returning so a failed render does not leave it allocated.
        If Success = False Then
            modDC.hDC_Destroy(BMPhDC)
            Return False
        End If

        ' place any user-defined overlays over the page before saving it
        For Tmp1 = 0 To imgOverlayFileNames.Length - 1
            If VB.Trim(imgOverlayFileNames(Tmp1)) <> "" Then
                Success = modDC.hDC_CreateFromImageFile(imgOverlayFileNames(Tmp1), ImgOverlayHandle, ImgOverlayWidth, ImgOverlayHeight, ImgOverlayDPIx, ImgOverlayDPIy)
                If Success = False Then Continue For
                ' Overlays are scaled from their own DPI to the render DPI. Example: a
                ' 2400-pixel-wide overlay at 300 DPI on a 150 DPI render is drawn 1200 pixels
                ' wide.
                ImgOverlayOutWidth = CInt(ImgOverlayWidth * ImgPageDPIx / ImgOverlayDPIx)
                ' The copy below uses &H8800C6, the GDI SRCAND raster operation. White overlay
                ' pixels leave the page as it is, and darker pixels darken it.
                ImgOverlayOutHeight = CInt(ImgOverlayHeight * ImgPageDPIy / ImgOverlayDPIy)
                ' copy the overlay onto the converted image
                modDC.hDC_CopySection_InTiles(ImgOverlayHandle, BMPhDC, 0, 0, -1, -1, 0, 0, ImgOverlayOutWidth, ImgOverlayOutHeight, True, True, &H8800C6, -1)
                ' dispose of the temp overlay
                modDC.hDC_Destroy(ImgOverlayHandle)
            End If
        Next

        ' save the bitmap to the file on-disk
        Success = modDC.hDC_SaveToFile(BMPhDC, imgFileName, ImgPageDPIx, ImgPageDPIy)

        ' unload the page layer
        modDC.hDC_Destroy(BMPhDC)

        ' The save result is returned. The bitmap is destroyed whether or not the save worked.
        Convert_AFPtoIMGfile = Success
    End Function
    ''' <summary>
    ''' Uses the same steps as Convert_AFPtoIMGfile but returns Nothing on failure. It always
    ''' renders with spot color -1, since there is no forceSpotColor parameter here.
    ''' </summary>
    Public Function Convert_AFPtoIMGstream(ByVal afpFileName As String, ByVal imgFileType As String, ByVal afpPageOffset As Long, ByVal numPagesToConvert As Integer, ByVal afpFontPath As String, ByVal psegImagePath As String, ByRef imgOverlayFileNames() As String, ByVal pageCropWidth_Inches As Double, ByVal pageCropHeight_Inches As Double, Optional ByVal forceDPI As Integer = 0) As Stream
        ' Renders the AFP page onto a bitmap, places any overlays on top, and returns it as an image stream
        '   (NOTE: if the page size exceeds the MaxPagePixels setting, then the render resolution
        '          is halved until the image fits)
        ' The "pageCropWidth" and "pageCropHeight" dimensions are passed as
        '  inches, and then the number of inches is multiplied by the page DPI

        Dim Tmp1 As Integer
        Dim BMPhDC As Integer
        Dim ImgOverlayHandle As Integer, ImgOverlayWidth As Integer, ImgOverlayHeight As Integer, ImgOverlayDPIx As Integer, ImgOverlayDPIy As Integer
        Dim ImgOverlayOutWidth As Integer, ImgOverlayOutHeight As Integer
        Dim pageWidth As Integer, pageHeight As Integer, PageDPIx As Integer, PageDPIy As Integer
        Dim pageName As String = ""
        Dim ImgPageDPIx As Integer, ImgPageDPIy As Integer
        Dim ImgPageWidth_Pixels As Integer, ImgPageHeight_Pixels As Integer
        Dim imageReturn As Stream
        Dim imgFormat As ImageFormat
        Dim Success As Boolean

        ' get the page size and resolution
        Success = modAFP.AFPread_GetPageInfo(afpFileName, afpPageOffset, pageWidth, pageHeight, PageDPIx, PageDPIy, pageName, "")
        If Success = False Then
            Return Nothing
        End If

        ' convert the crop dimensions to pixels at the page resolution
        If pageCropWidth_Inches > 0 Then pageWidth = CInt(pageCropWidth_Inches * PageDPIx)
        If pageCropHeight_Inches > 0 Then pageHeight = CInt(pageCropHeight_Inches * PageDPIy)

        ImgPageDPIx = PageDPIx
        ImgPageDPIy = PageDPIy

        ' if the rendered image would exceed the MaxPagePixels, then reduce the render DPI by half, and check again
        Do While pageWidth * ImgPageDPIx / PageDPIx * (pageHeight * ImgPageDPIy / PageDPIy) > AFP2IMG_MaxPagePixels
            ImgPageDPIx = ImgPageDPIx \ 2
            ImgPageDPIy = ImgPageDPIy \ 2
        Loop

        If PageDPIx < ImgPageDPIx Then ImgPageDPIx = PageDPIx
        If PageDPIy < ImgPageDPIy Then ImgPageDPIy = PageDPIy

        ' a forced DPI overrides the render DPI
        If forceDPI Then
            ImgPageDPIx = forceDPI
            ImgPageDPIy = forceDPI
        End If

        ImgPageWidth_Pixels = CInt(pageWidth * ImgPageDPIx / PageDPIx)
        ImgPageHeight_Pixels = CInt(pageHeight * ImgPageDPIy / PageDPIy)

        ' Create a BMP to render the AFP onto
        BMPhDC = modDC.hDC_Create(CInt(pageWidth * (ImgPageDPIx / PageDPIx)), CInt(pageHeight * (ImgPageDPIy / PageDPIy)), 16, RGB(255, 255, 255))
        If BMPhDC = 0 Then Return Nothing

        ' render the page
        Success = modAFP2DC.Convert_AFPtoDC(afpFileName, BMPhDC, afpPageOffset, ImgPageWidth_Pixels, ImgPageHeight_Pixels, ImgPageDPIx, ImgPageDPIy, 0, 0, afpFontPath & ";" & psegImagePath, &HD3A8AF, -1)
        If Success = False Then
            modDC.hDC_Destroy(BMPhDC)
            Return Nothing
        End If

        ' place any user-defined overlays over the page before saving it
        For Tmp1 = 0 To imgOverlayFileNames.Length - 1
            If VB.Trim(imgOverlayFileNames(Tmp1)) <> "" Then
                Success = modDC.hDC_CreateFromImageFile(imgOverlayFileNames(Tmp1), ImgOverlayHandle, ImgOverlayWidth, ImgOverlayHeight, ImgOverlayDPIx, ImgOverlayDPIy)
                If Success = False Then Continue For
                ImgOverlayOutWidth = CInt(ImgOverlayWidth * ImgPageDPIx / ImgOverlayDPIx)
                ImgOverlayOutHeight = CInt(ImgOverlayHeight * ImgPageDPIy / ImgOverlayDPIy)
                ' copy the overlay onto the converted image
                modDC.hDC_CopySection_InTiles(ImgOverlayHandle, BMPhDC, 0, 0, -1, -1, 0, 0, ImgOverlayOutWidth, ImgOverlayOutHeight, True, True, &H8800C6, -1)
                ' dispose of the temp overlay
                modDC.hDC_Destroy(ImgOverlayHandle)
            End If
        Next

        ' pick the image format by the file type (PNG by default)
        imgFileType = VB.Trim(VB.UCase(imgFileType))
        ' The type is matched without case and without dots, so ".jpg" selects JPEG. Any other
        ' type, including "JPEG" or "TIFF", falls back to PNG.
        imgFileType = VB.Replace(imgFileType, ".", "")
        ' The caller receives this stream and is responsible for disposing it.
        imageReturn = New MemoryStream
        imgFormat = ImageFormat.Png
        Select Case imgFileType
            Case "PNG"
                imgFormat = ImageFormat.Png
            Case "JPG"
                imgFormat = ImageFormat.Jpeg
            Case "GIF"
                imgFormat = ImageFormat.Gif
            Case "BMP"
                imgFormat = ImageFormat.Bmp
            Case "TIF"
                imgFormat = ImageFormat.Tiff
        End Select

        ' send the image data to the stream, instead of to a file
        Success = modDC.hDC_SaveToStream(BMPhDC, imageReturn, imgFormat)

        'dispose BMPhDC
        modDC.hDC_Destroy(BMPhDC)

        If Success = False Then
            imageReturn.Dispose()
            Return Nothing
        End If

        Convert_AFPtoIMGstream = imageReturn
    End Function

End Class
