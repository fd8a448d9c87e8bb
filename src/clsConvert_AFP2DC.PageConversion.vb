Option Strict Off
Option Explicit On

Partial Friend Class clsConvert_AFP2DC

    ''' <summary>
    ''' What the last Convert_AFPtoDC could not find (resource paths, medium maps, overlays, page
    ''' segments, fonts) or could not draw, one line each. Empty when everything was there.
    ''' </summary>
    Public AFP2DC_MissingResources As String = ""

    ''' <summary>
    ''' Draws one page of an AFP file onto imageDC. The structured fields are walked from
    ''' afpPageOffset up to the end field of stopFieldID (clsAFP.AFP_BPG ends at its EPG), or up
    ''' to a second stopFieldID. Positions are in the units of the page's PGD and are scaled to
    ''' imageDPIx/imageDPIy; pgWidth/pgHeight hold until a PGD gives the page size. Fonts, overlays
    ''' and page segments are found inline or in the ";"-separated resource paths; what is not found
    ''' is listed in AFP2DC_MissingResources and skipped. spotColor (an ARGB value, -1 = none)
    ''' replaces the spot colour brown in text. Returns False only when the file cannot be read.
    ''' </summary>
    Public Function Convert_AFPtoDC(ByVal afpFileName As String, ByVal imageDC As Integer, ByVal afpPageOffset As Long, _
                                    ByVal pgWidth As Integer, ByVal pgHeight As Integer, _
                                    ByVal imageDPIx As Integer, ByVal imageDPIy As Integer, _
                                    ByVal lndOffsetX As Integer, ByVal lndOffsetY As Integer, _
                                    ByVal ExternalResourcePaths As String, ByVal stopFieldID As Integer, _
                                    Optional ByVal spotColor As Integer = -1) As Boolean
        Dim pageState As AFP2DC_PageState
        Dim resPaths() As String
        Dim i As Integer

        AFP2DC_MissingResources = ""
        If imageDC = 0 Or imageDPIx < 1 Or imageDPIy < 1 Then Return False

        ' a resource path that does not exist is reported; the search goes on in the others
        resPaths = Split(ExternalResourcePaths & "", ";")
        For i = 0 To UBound(resPaths)
            If Trim(resPaths(i)) <> "" AndAlso Not System.IO.Directory.Exists(Trim(resPaths(i))) Then
                AFP2DC_MissingResources = AFP2DC_MissingResources & "Resource path not found: " & Trim(resPaths(i)) & vbCrLf
            End If
        Next i

        AFP2DC_CurrFileState.afpFileName = afpFileName
        AFP2DC_CurrFileState.lndOffsetX = lndOffsetX
        AFP2DC_CurrFileState.lndOffsetY = lndOffsetY
        AFP2DC_CurrFileState.spotBrown = Nothing
        If spotColor <> -1 Then AFP2DC_CurrFileState.spotBrown = System.Drawing.Color.FromArgb(spotColor)

        Try
            FileNum_OpenBINARY_ReadOnly(afpFileName, AFP2DC_CurrFileState.afpFileNumber)
            AFP2DC_CurrFileState.afpFileSize = FileNum_GetFileSize(AFP2DC_CurrFileState.afpFileNumber)
        Catch ex As Exception
            AFP2DC_MissingResources = AFP2DC_MissingResources & "File not read: " & afpFileName & vbCrLf
            Return False
        End Try

        ' until the PGD is read, a page unit is an image pixel
        pageState.pageWidth = pgWidth
        pageState.pageHeight = pgHeight
        pageState.PageDPIx = imageDPIx
        pageState.PageDPIy = imageDPIy

        ReDim AFPread_PageFontMap(0)
        If afpPageOffset < 1 Then afpPageOffset = 1
        Try
            Convert_AFPtoDC = AFP2DC_DoFields(afpFileName, AFP2DC_CurrFileState.afpFileNumber, AFP2DC_CurrFileState.afpFileSize, afpPageOffset, stopFieldID, _
                                              imageDC, pageState, AFPread_PageFontMap, imageDPIx, imageDPIy, ExternalResourcePaths, 0)
        Catch ex As Exception
            AFP2DC_MissingResources = AFP2DC_MissingResources & "Page not drawn completely: " & ex.Message & vbCrLf
            Convert_AFPtoDC = True
        End Try

        FileNum_Close(AFP2DC_CurrFileState.afpFileNumber)
    End Function

    ''' <summary>
    ''' Walks the structured fields from afpFileOffset and hands each object to its drawer. Overlays
    ''' (IPO, and those the medium map names) and page segments (IPS) are drawn by AFP2DC_DrawResource.
    ''' </summary>
    Private Function AFP2DC_DoFields(ByVal afpFileName As String, ByVal afpFileNumber As Integer, ByVal afpFileSize As Long, ByVal afpFileOffset As Long, _
                                     ByVal stopFieldID As Integer, ByVal imageDC As Integer, ByRef pageState As AFP2DC_PageState, ByRef pageFonts() As AFPfont, _
                                     ByVal imageDPIx As Integer, ByVal imageDPIy As Integer, ByVal ExternalResourcePaths As String, ByVal nestLevel As Integer) As Boolean
        Dim fieldID As Integer, fieldLen As Integer
        Dim fieldData() As Byte
        Dim stopFieldSeen As Boolean
        Dim objDC As Integer, objW As Integer, objH As Integer, objDPIx As Integer, objDPIy As Integer
        Dim objX As Integer, objY As Integer, objRot As Integer, objBytes As Integer, objTransparent As Integer
        Dim resName As String = ""
        Dim mmName As String = "", mmFileName As String = "", mmOffset As Long, mmPageNum As Integer, mmPGPindex As Integer
        Dim mmOverlays(0) As String, mmOverlayCount As Integer, mmSupressionID As Integer
        Dim i As Integer
        Dim loopNum As Integer

        Do While afpFileOffset <= afpFileSize
            modAFP.AFPfile_ReadField("", afpFileOffset, fieldID, fieldLen, afpFileNumber)
            If fieldLen < 1 Then Exit Do

            ' the end field of a begin field has X'A9' where the begin field has X'A8'
            If fieldID = (stopFieldID Or &H100) Then Exit Do
            If fieldID = stopFieldID Then
                If stopFieldSeen Then Exit Do
                stopFieldSeen = True
            End If

            objDC = 0
            Select Case fieldID
                Case clsAFP.AFP_IMM
                    ReDim fieldData(fieldLen - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, fieldData)
                    modAFP.AFP_GetIMMinfo_Bytes(fieldData, mmName)

                Case clsAFP.AFP_BPG
                    ReDim fieldData(fieldLen - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, fieldData)
                    resName = ""
                    modAFP.AFP_GetBPGinfo_Bytes(fieldData, fieldLen, "", resName, mmPageNum, mmPGPindex)
                    If resName <> "" Then mmName = resName

                    ' the medium map gives the overlays drawn with the page and the text suppression
                    If Trim(Replace(Replace(mmName, Chr(&HFF), ""), "@", "")) <> "" Then
                        If modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, mmName, mmFileName, mmOffset, 0, ExternalResourcePaths) Then
                            modAFP.AFPread_GetMediumMapInfo(mmFileName, mmOffset, mmPageNum, 0, 0, 0, 0, 0, 0, 0, 0, False, 0, False, 0, mmOverlays, mmOverlayCount, mmSupressionID, -1)
                        Else
                            AFP2DC_MissingResources = AFP2DC_MissingResources & "Medium map not found: " & AFP2DC_ResourceName(mmName) & vbCrLf
                        End If
                    End If

                Case clsAFP.AFP_PGD
                    ReDim fieldData(fieldLen - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, fieldData)
                    modAFP.AFP_GetPGDinfo_Bytes(fieldData, pageState.pageWidth, pageState.pageHeight, pageState.PageDPIx, pageState.PageDPIy)
                    If pageState.PageDPIx < 1 Then pageState.PageDPIx = imageDPIx
                    If pageState.PageDPIy < 1 Then pageState.PageDPIy = imageDPIy

                Case clsAFP.AFP_MCF, clsAFP.AFP_MCF1
                    ReDim fieldData(fieldLen - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, fieldData)
                    AFP2DC_DoMCF(fieldData, fieldLen, pageFonts, afpFileName, afpFileNumber, ExternalResourcePaths)
                    For i = 0 To ArrayAFPfont_GetUBound(pageFonts)
                        If Len(pageFonts(i).fntFontName) <> 0 AndAlso Len(pageFonts(i).CS_FileName) = 0 Then
                            AFP2DC_MissingResources = AFP2DC_MissingResources & "Font not found: " & pageFonts(i).fntFontName & vbCrLf
                        End If
                    Next i

                Case clsAFP.AFP_BPT
                    AFP2DC_DoBPT(imageDC, CInt(pageState.pageWidth * imageDPIx / pageState.PageDPIx), CInt(pageState.pageHeight * imageDPIy / pageState.PageDPIy), _
                                 afpFileNumber, afpFileOffset, afpFileSize, pageFonts, pageState.PageDPIx, pageState.PageDPIy, imageDPIx, imageDPIy, _
                                 mmSupressionID, AFP2DC_CurrFileState.lndOffsetX, AFP2DC_CurrFileState.lndOffsetY, 0, 90)
                    Continue Do

                Case clsAFP.AFP_BIM 'IOCA image
                    objBytes = 0
                    objTransparent = -1
                    AFP2DC_DrawBIM(afpFileNumber, afpFileOffset, afpFileSize, objDC, objW, objH, objDPIx, objDPIy, objX, objY, objRot, objBytes, objTransparent)
                    AFP2DC_PutObject(imageDC, objDC, objW, objH, objDPIx, objDPIy, objX, objY, pageState, imageDPIx, imageDPIy, objTransparent)
                    If objBytes > 0 Then
                        afpFileOffset = afpFileOffset + objBytes
                        Continue Do
                    End If

                Case clsAFP.AFP_BII 'IM image
                    modAFP.AFPread_GetObjectExtents_BII("", afpFileOffset, objW, objH, objDPIx, objDPIy, objX, objY, objBytes, resName, 0, afpFileNumber)
                    AFP2DC_DrawBII(afpFileNumber, afpFileOffset, afpFileSize, objDC)
                    AFP2DC_PutObject(imageDC, objDC, objW, objH, objDPIx, objDPIy, objX, objY, pageState, imageDPIx, imageDPIy, -1)
                    Continue Do

                Case clsAFP.AFP_BGR 'GOCA graphics
                    modAFP.AFPread_GetObjectExtents_BGR("", afpFileOffset, objW, objH, objDPIx, objDPIy, objX, objY, objBytes, resName, 0, 0, 0, 0, 0, 0, 0, afpFileNumber)
                    AFP2DC_DrawBGR(afpFileNumber, afpFileOffset, afpFileSize, objDC)
                    AFP2DC_PutObject(imageDC, objDC, objW, objH, objDPIx, objDPIy, objX, objY, pageState, imageDPIx, imageDPIy, -1)
                    Continue Do

                Case clsAFP.AFP_BBC 'bar code
                    AFP2DC_DrawBBC(afpFileNumber, afpFileOffset, afpFileSize, objDC, objW, objH, objDPIx, objDPIy, objX, objY, objRot, objBytes)
                    AFP2DC_PutObject(imageDC, objDC, objW, objH, objDPIx, objDPIy, objX, objY, pageState, imageDPIx, imageDPIy, -1)
                    Continue Do

                Case clsAFP.AFP_BOC 'object container
                    AFP2DC_DrawBOC(afpFileNumber, afpFileOffset, afpFileSize, objDC, objW, objH, objDPIx, objDPIy, objX, objY, objRot)
                    AFP2DC_PutObject(imageDC, objDC, objW, objH, objDPIx, objDPIy, objX, objY, pageState, imageDPIx, imageDPIy, -1)
                    Continue Do

                Case clsAFP.AFP_IPO
                    ReDim fieldData(fieldLen - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, fieldData)
                    modAFP.AFP_GetIPOinfo_Bytes(fieldData, fieldLen, resName, objX, objY, objRot)
                    AFP2DC_DrawResource(resName, clsAFP.AFP_BMO, imageDC, objX, objY, pageState, pageFonts, imageDPIx, imageDPIy, ExternalResourcePaths, nestLevel)

                Case clsAFP.AFP_IPS
                    ReDim fieldData(fieldLen - 1)
                    FileNum_Binary_GetBytes(afpFileNumber, afpFileOffset, -1, fieldData)
                    modAFP.AFP_GetIPSinfo_Bytes(fieldData, resName, objX, objY)
                    AFP2DC_DrawResource(resName, clsAFP.AFP_BPS, imageDC, objX, objY, pageState, pageFonts, imageDPIx, imageDPIy, ExternalResourcePaths, nestLevel)

            End Select

            afpFileOffset = afpFileOffset + fieldLen

            loopNum = loopNum + 1
            If loopNum > 250 Then
                loopNum = 0
                System.Windows.Forms.Application.DoEvents()
            End If
        Loop

        ' the medium map's overlays go on top of the page, at its origin
        For i = 0 To mmOverlayCount - 1
            AFP2DC_DrawResource(mmOverlays(i), clsAFP.AFP_BMO, imageDC, 0, 0, pageState, pageFonts, imageDPIx, imageDPIy, ExternalResourcePaths, nestLevel)
        Next i

        Return True
    End Function

    ''' <summary>
    ''' Draws an overlay (resBeginFieldID BMO) or a page segment (BPS) found by its name at resX/resY
    ''' (page units of the including page). It is drawn onto a white DC of its own and laid onto
    ''' imageDC with SRCAND, so white stays transparent. An overlay brings its own PGD and fonts; a
    ''' page segment keeps the page's units and fonts.
    ''' </summary>
    Private Function AFP2DC_DrawResource(ByVal resName As String, ByVal resBeginFieldID As Integer, ByVal imageDC As Integer, ByVal resX As Integer, ByVal resY As Integer, _
                                         ByRef pageState As AFP2DC_PageState, ByRef pageFonts() As AFPfont, _
                                         ByVal imageDPIx As Integer, ByVal imageDPIy As Integer, ByVal ExternalResourcePaths As String, ByVal nestLevel As Integer) As Boolean
        Dim resFileName As String = ""
        Dim resOffset As Long
        Dim resFileNumber As Integer
        Dim resDC As Integer, dcW As Integer, dcH As Integer, posX As Integer, posY As Integer
        Dim resState As AFP2DC_PageState
        Dim resFonts(0) As AFPfont

        If nestLevel > 8 Then Return False

        If Not modAFP.AFPread_GetResourceInfo_EBCDIC(AFP2DC_CurrFileState.afpFileName, resName, resFileName, resOffset, 0, ExternalResourcePaths) Then
            If resBeginFieldID = clsAFP.AFP_BMO Then
                AFP2DC_MissingResources = AFP2DC_MissingResources & "Overlay not found: " & AFP2DC_ResourceName(resName) & vbCrLf
            Else
                AFP2DC_MissingResources = AFP2DC_MissingResources & "Page segment not found: " & AFP2DC_ResourceName(resName) & vbCrLf
            End If
            Return False
        End If

        posX = CInt(resX * imageDPIx / pageState.PageDPIx)
        posY = CInt(resY * imageDPIy / pageState.PageDPIy)
        modDC.hDC_GetDimensions(imageDC, dcW, dcH)
        If dcW - posX < 1 Or dcH - posY < 1 Then Return True

        If StrComp(resFileName, AFP2DC_CurrFileState.afpFileName, CompareMethod.Text) = 0 Then
            resFileNumber = AFP2DC_CurrFileState.afpFileNumber
        Else
            FileNum_OpenBINARY_ReadOnly(resFileName, resFileNumber)
        End If

        resState = pageState
        resState.pageWidth = CInt((dcW - posX) * pageState.PageDPIx / imageDPIx)
        resState.pageHeight = CInt((dcH - posY) * pageState.PageDPIy / imageDPIy)

        resDC = modDC.hDC_Create(dcW - posX, dcH - posY, 24, RGB(255, 255, 255))
        If resBeginFieldID = clsAFP.AFP_BMO Then
            AFP2DC_DoFields(resFileName, resFileNumber, FileNum_GetFileSize(resFileNumber), resOffset, resBeginFieldID, resDC, resState, resFonts, imageDPIx, imageDPIy, ExternalResourcePaths, nestLevel + 1)
        Else
            AFP2DC_DoFields(resFileName, resFileNumber, FileNum_GetFileSize(resFileNumber), resOffset, resBeginFieldID, resDC, resState, pageFonts, imageDPIx, imageDPIy, ExternalResourcePaths, nestLevel + 1)
        End If
        modDC.hDC_CopySection_InTiles(resDC, imageDC, 0, 0, -1, -1, posX, posY, -1, -1, True, True, &H8800C6, -1)
        modDC.hDC_Destroy(resDC)

        If resFileNumber <> AFP2DC_CurrFileState.afpFileNumber Then FileNum_Close(resFileNumber)
        Return True
    End Function

    ''' <summary>
    ''' Lays an object's DC (objW x objH pixels at objDPIx/objDPIy, placed at objX/objY page units)
    ''' onto imageDC with SRCAND, then destroys it.
    ''' </summary>
    Private Sub AFP2DC_PutObject(ByVal imageDC As Integer, ByVal objDC As Integer, ByVal objW As Integer, ByVal objH As Integer, ByVal objDPIx As Integer, ByVal objDPIy As Integer, _
                                 ByVal objX As Integer, ByVal objY As Integer, ByRef pageState As AFP2DC_PageState, ByVal imageDPIx As Integer, ByVal imageDPIy As Integer, ByVal transparentColor As Integer)
        If objDC = 0 Then Exit Sub
        If objW > 0 And objH > 0 And objDPIx > 0 And objDPIy > 0 Then
            modDC.hDC_CopySection_InTiles(objDC, imageDC, 0, 0, -1, -1, _
                                          CInt(objX * imageDPIx / pageState.PageDPIx), CInt(objY * imageDPIy / pageState.PageDPIy), _
                                          CInt(objW * imageDPIx / objDPIx), CInt(objH * imageDPIy / objDPIy), _
                                          True, True, &H8800C6, transparentColor)
        End If
        modDC.hDC_Destroy(objDC)
    End Sub

    ''' <summary>
    ''' Turns one band of a CMYK image into its ink colour. In the band's bitmap the ink is light
    ''' and the paper dark; each pixel becomes white blended toward (inkR, inkG, inkB) by its
    ''' lightness, with alpha inkA, so the bands laid over each other with SRCAND mix as inks do.
    ''' </summary>
    Private Sub AFP2DC_DrawBIM_ApplyColorComponent(ByRef bandImage As System.Drawing.Image, ByVal inkR As Integer, ByVal inkG As Integer, ByVal inkB As Integer, ByVal inkA As Integer)
        Dim bandBitmap As New System.Drawing.Bitmap(bandImage.Width, bandImage.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim bandData As System.Drawing.Imaging.BitmapData
        Dim pixels() As Integer
        Dim i As Integer, ink As Double, pxl As Integer

        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bandBitmap)
            g.DrawImage(bandImage, 0, 0, bandImage.Width, bandImage.Height)
        End Using
        bandData = bandBitmap.LockBits(New System.Drawing.Rectangle(0, 0, bandBitmap.Width, bandBitmap.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        ReDim pixels(bandBitmap.Width * bandBitmap.Height - 1)
        For i = 0 To bandBitmap.Height - 1
            System.Runtime.InteropServices.Marshal.Copy(IntPtr.Add(bandData.Scan0, i * bandData.Stride), pixels, i * bandBitmap.Width, bandBitmap.Width)
        Next i
        For i = 0 To pixels.Length - 1
            pxl = pixels(i)
            ink = (((pxl >> 16) And &HFF) + ((pxl >> 8) And &HFF) + (pxl And &HFF)) / 765.0
            pixels(i) = (inkA << 24) Or (CInt(255 - ink * (255 - inkR)) << 16) Or (CInt(255 - ink * (255 - inkG)) << 8) Or CInt(255 - ink * (255 - inkB))
        Next i
        For i = 0 To bandBitmap.Height - 1
            System.Runtime.InteropServices.Marshal.Copy(pixels, i * bandBitmap.Width, IntPtr.Add(bandData.Scan0, i * bandData.Stride), bandBitmap.Width)
        Next i
        bandBitmap.UnlockBits(bandData)

        bandImage.Dispose()
        bandImage = bandBitmap
    End Sub

    Private Function AFP2DC_ResourceName(ByVal resName As String) As String
        AFP2DC_ResourceName = Trim(modAFP.AFP_ebcdic2ascii_String(Replace(Replace(resName, "@", ""), Chr(&HFF), "")))
    End Function

End Class
