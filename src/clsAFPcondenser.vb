' Rewrites an AFP print file field by field into a new file, copying most structured fields
' unchanged while singling out image objects (BIM) for resampling, splitting or removal. Both
' walkers open the input and output by file number, pre-scan the input with analysis helpers to
' build offset lists, then loop from position 1. For each field they read its type and length,
' update begin/end nesting flags, and either copy the bytes or hand the image to a DoImage routine
' and skip the original image fields. The bitmap helpers decide whether a color tile or strip may
' be stored as black and white. AddWhiteGraphic emits a white rectangle graphic with an image's
' size and placement.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Imaging

Partial Class clsAFPcondenser

    ''' <summary>
    ''' Device context queried with hDC_GetDimensions after AFPresampler_LoadImage for each
    ''' processed image, and destroyed with hDC_Destroy once a walker's field loop completes, so a
    ''' later pass sees a destroyed handle unless it is replaced.
    ''' </summary>
    Public AFPopt_RenderTrueHDC As IntPtr
    ''' <summary>
    ''' Set to False by AFPcondenser_OptimizeAFPforPrint and to True by
    ''' AFPcondenser_OptimizeAFPforPDF just before the shared worker runs; this flag is the only
    ''' difference between those two entry points.
    ''' </summary>
    Public AFPopt_AllowIllegal32bitImage As Boolean

    ''' <summary>
    ''' AFP helper used by AFPcondenser_BreakImages_AddWhiteGraphic to read the image header and
    ''' build output records; the walkers create their own local clsAFP instead.
    ''' </summary>
    Private modAFP As clsAFP

    ''' <summary>
    ''' Passed as the tolerance to AFPcondenser_BreakImages_IsRGBgray, where it is compared with raw
    ''' channel differences on a 0..255 scale, so 10 lets channels differ by up to 10 steps.
    ''' </summary>
    Private Const AFPimgBrk_ColorTolerancePct As Integer = 10

    ''' <summary>
    ''' Single-pass image breaker that copies every field, except colored compression-16 images
    ''' inside a tracked group, which go to AFPcondenser_BreakImages_Smart_DoImage with
    ''' methodsToUse. Returns False when either file cannot be opened; an exception inside the loop
    ''' propagates after the Finally block has closed both files.
    ''' </summary>
    Public Function OLD_AFPcondenser_BreakImages_Smart(ByVal afpFileName As String, ByVal newAFPfileName As String, Optional ByVal methodsToUse As String = "VHT") As Boolean
        '2020-04-09(v......) : created
        Dim iFNum As Long
        Dim oFNum As Long
        Dim fld As New clsAFP
        Dim inpFileSize As Long
        Dim curPos As Long
        Dim iFieldLen As Integer
        Dim iFieldType As Integer
        Dim bytStream() As Byte
        Dim imageOffsets() As Long
        Dim imageJobNames() As String

        Dim imgCount2takeFrom As Integer
        Dim iCount As Integer

        Dim objWidth As Integer
        Dim objHeight As Integer
        Dim objResX As Integer
        Dim objResY As Integer
        Dim tmpA As Integer
        Dim tmpB As Integer
        Dim imgX As Integer
        Dim imgY As Integer
        Dim imgT As Integer
        Dim imgC As Integer
        Dim tmpCompression As Byte
        Dim imgBitsPerPixel As Integer
        Dim dpi As Integer

        Dim objIsImage As Boolean
        Dim imgIsColored As Boolean
        Dim imgIsBreakable As Boolean
        Dim bimOffset As Long

        Dim allowOldAndNotChecking As Boolean

        Dim poi_CNT As Integer
        Dim bytStream_tileAndBand() As Byte
        Dim imgBitsPerSample As Byte
        Dim imgRgbDirectMapped As Boolean
        Dim imgRgbPaletteMapped As Boolean
        Dim imgRgbFullColor As Boolean

        Dim tmpBool As Boolean
        Dim tmpBool2 As Boolean

        Dim tmpInt As Integer
        Dim tmpInt2 As Integer
        Dim tmpInt3 As Integer

        Dim hdcWidth As Integer
        Dim hdcHeight As Integer

        Dim imgSecondSet() As Long ' ObjSID
        Dim imgSecondSetJN() As String
        Dim imgSecondSetCOUNT As Integer

        Dim imgNeverUseTRANSP() As Long
        Dim imgNeverUseTRANSPjn() As String
        Dim imgNeverUseTRANSPcnt As Integer

        Dim byt1() As Byte
        Dim byt2() As Byte
        Dim byt3() As Byte
        Dim byt4() As Byte

        Dim byt5() As Byte
        Dim byt6() As Byte
        Dim byt7() As Byte
        Dim byt8() As Byte

        Dim psIsActive As Boolean
        Dim bagIsActive As Boolean
        Dim macIsActive As Boolean

        Try
            ' If the input cannot be opened nothing has been written, and both handles are closed
            ' before returning False.
            FileNum_OpenBINARY_ReadOnly(afpFileName, iFNum, 100000)
        Catch ex As Exception
            FileNum_Close(iFNum)
            FileNum_Close(oFNum)
            Return False
        End Try

        Try
            ' The output is created only after the input opened, so a failure here still closes
            ' the already open input.
            FileNum_OpenOUTPUT(newAFPfileName, oFNum)
        Catch ex As Exception
            FileNum_Close(iFNum)
            FileNum_Close(oFNum)
            Return False
        End Try

        allowOldAndNotChecking = False

        inpFileSize = FileNum_GetFileSize(iFNum)

        ReDim bytStream(0)

        curPos = 1

        ReDim imageOffsets(0)
        ReDim imageJobNames(0)

        ' Pre-scan collecting offsets of breakable images; a BIM whose offset is in this list is
        ' passed to DoImage with allowOldAndNotChecking set to True.
        AFPcondenser_AnalyzeImages_FindSafeBreakableImageOffsets(afpFileName, iFNum, imageOffsets, imageJobNames, imgCount2takeFrom)

        ReDim imgNeverUseTRANSP(0)
        ReDim imgNeverUseTRANSPjn(0)
        ' During the walk, a BIM whose header identifies it as an image but whose offset is absent
        ' from this list is treated as not colored, and is therefore copied unchanged.
        AFPcondenser_AnalyzeImages_FindSafeTransparentImageOffsets(afpFileName, iFNum, imgNeverUseTRANSP, imgNeverUseTRANSPjn, imgNeverUseTRANSPcnt)

        ReDim imgSecondSet(0)
        ReDim imgSecondSetJN(0)
        imgSecondSetCOUNT = 0

        ReDim byt1(0)
        ReDim byt2(0)
        ReDim byt3(0)
        ReDim byt4(0)

        ReDim byt5(0)
        ReDim byt6(0)
        ReDim byt7(0)
        ReDim byt8(0)

        psIsActive = False
        bagIsActive = False
        macIsActive = False

        Try
        ' With 1-based positions the loop runs only while at least 8 bytes remain, so a trailing
        ' fragment too short for a field header is neither read nor copied.
        Do Until curPos > (inpFileSize - 7)

            ' This overload returns only the type and length; the bytes are fetched separately
            ' with FileNum_Binary_GetBytes into a buffer sized to the field length just below.
            fld.AFPfile_ReadField(afpFileName, curPos, iFieldType, iFieldLen, iFNum, False)

            ReDim bytStream(iFieldLen - 1)


            ' Three flag pairs record whether the walk is inside a begin/end pair, and only images
            ' inside at least one of them are passed to DoImage. Nesting is not counted, so the
            ' first matching end field clears a flag.
            If iFieldType = 13871199 Then 'D3A89B   BPS   BEGIN PAGE SEGMENT
                psIsActive = True
            End If
            If iFieldType = 13871455 Then 'D3A8DF   EPS   End Page Segment
                psIsActive = False
            End If
            If iFieldType = 13871279 Then 'D3A8AF   BOG   BEGIN OBJECT ENVIRONMENT GROUP
                bagIsActive = True
            End If
            If iFieldType = 13871535 Then 'D3A8EF   EOG   End Object Environment Group
                bagIsActive = False
            End If
            If iFieldType = 13871327 Then 'D3A8BF   BPG   Begin Presentation Group
                macIsActive = True
            End If
            If iFieldType = 13871583 Then 'D3A8FF   EPG   End Presentation Group
                macIsActive = False
            End If


            ' curPos still points at the image begin field here, so bimOffset below is the same
            ' key that the pre-scan lists hold.
            If iFieldType = 13871355 Then 'D3A8FB   BIM   BEGIN IMAGE

                ' Lets the window message loop run during long files.
                System.Windows.Forms.Application.DoEvents()

                objIsImage = False

                fld.AFPread_GetObjectInfo_BIM(afpFileName, curPos, _
                                                  objWidth, objHeight, objResX, objResY, _
                                                  0, 0, 0, 0, 0, 0, 0, 0, _
                                                  tmpA, tmpB, imgX, imgY, _
                                                  0, tmpCompression, imgT, imgC, "", iFNum, _
                                                  imgBitsPerPixel, objIsImage)

                ' The header resolution overwrites the values returned in imgX/imgY.
                imgX = objResX
                imgY = objResY

                bimOffset = curPos

                ' Colored means more than 8 bits per pixel (24 gives True, 8 gives False); the
                ' list check below can still clear it.
                imgIsColored = imgBitsPerPixel > 8
                tmpBool2 = False
                dpi = imgX

                'check if this BIM is in the transparent-safe list:
                If objIsImage = True Then
                    ReDim bytStream_tileAndBand(0)
                    fld.AFPread_GetObjectInfo_BIM_TileAndBand(afpFileName, curPos, 1, 1, True, 0, poi_CNT, bytStream_tileAndBand, imgBitsPerSample, imgRgbDirectMapped, imgRgbPaletteMapped, imgRgbFullColor, iFNum, tmpInt, tmpInt2, True)
                    tmpBool = False
                    For tmpInt3 = 0 To imgNeverUseTRANSPcnt - 1 Step 1
                        If imgNeverUseTRANSP(tmpInt3) = bimOffset Then
                            tmpBool = True
                            Exit For
                        End If
                    Next tmpInt3
                    ' Example: a 24-bit image whose offset is not in the list ends with
                    ' imgIsColored False and is copied verbatim.
                    If tmpBool = False Then imgIsColored = False
                End If

                imgIsBreakable = False
                For iCount = 0 To imgCount2takeFrom - 1 Step 1

                    If imageOffsets(iCount) = bimOffset Then
                        imgIsBreakable = True
                        Exit For
                    End If
                Next iCount
                allowOldAndNotChecking = imgIsBreakable

                For iCount = 0 To imgSecondSetCOUNT - 1 Step 1

                    If imgSecondSet(iCount) = bimOffset Then
                        tmpBool2 = True
                        Exit For
                    End If
                Next iCount

                ' Only colored images with compression code 16 are candidates; every other BIM
                ' falls through to a plain copy of its begin field, and its remaining fields are
                ' copied on later iterations.
                If imgIsColored And tmpCompression = 16 Then

                    ' The image is loaded before any of its bytes are written, so the begin field
                    ' has not been copied when DoImage runs.
                    AFPresampler_LoadImage(afpFileName, bimOffset, 100, False)

                    hDC_GetDimensions(AFPopt_RenderTrueHDC, hdcWidth, hdcHeight)

                    If psIsActive OrElse bagIsActive OrElse macIsActive Then

                        ' On success DoImage has written the replacement, so the original image
                        ' fields are consumed without copying, up to and including the field of
                        ' type 13871611. The jump then bypasses the normal length advance.
                        If AFPcondenser_BreakImages_Smart_DoImage(afpFileName, iFNum, curPos, oFNum, allowOldAndNotChecking, methodsToUse, 0, 0, 100, True, True) = True Then

                            Do
                                fld.AFPfile_ReadField(afpFileName, curPos, iFieldType, iFieldLen, iFNum, False)
                                curPos += iFieldLen

                                If iFieldType = 13871611 Then
                                    GoTo nextINPline
                                End If

                            Loop


                        Else
                            'use the original image

                            FileNum_Binary_GetBytes(iFNum, curPos, iFieldLen, bytStream)
                            ' DoImage declined: the begin field is copied as read and the walk
                            ' continues normally.
                            FileNum_Binary_PutBytes(oFNum, -1, bytStream)
                        End If
                    Else
                        ' Images outside every tracked group are never broken, even when they are
                        ' colored.
                        FileNum_Binary_GetBytes(iFNum, curPos, iFieldLen, bytStream)
                        FileNum_Binary_PutBytes(oFNum, -1, bytStream)
                    End If

                Else
                    FileNum_Binary_GetBytes(iFNum, curPos, iFieldLen, bytStream)
                    FileNum_Binary_PutBytes(oFNum, -1, bytStream)
                End If

            Else

                FileNum_Binary_GetBytes(iFNum, curPos, iFieldLen, bytStream)
                FileNum_Binary_PutBytes(oFNum, -1, bytStream)
            End If

            ' Normal advance; the skip paths jump past it because they have already moved curPos.
            curPos = curPos + iFieldLen
nextINPline:
        Loop

        ' Runs only when the loop completes; the Finally below closes both files on every path.
        hDC_Destroy(AFPopt_RenderTrueHDC)

        Finally
        FileNum_Close(iFNum)
        FileNum_Close(oFNum)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Print entry point: clears AFPopt_AllowIllegal32bitImage, then runs the shared worker with
    ''' the same arguments.
    ''' </summary>
    Public Function AFPcondenser_OptimizeAFPforPrint(ByVal afpFileName As String, ByVal newAFPfileName As String, Optional ByVal doImageBreaker As Boolean = False, Optional ByVal colorImageJpgQualityPct As Integer = 100, Optional ByVal colorImageJPGmaxDPI As Integer = 300, Optional ByVal colorImageAllowRGB As Boolean = True, Optional ByVal removeBlankPages As Boolean = True) As Boolean

        AFPopt_AllowIllegal32bitImage = False

        Return AFPcondenser_OptimizeAFP_PRV(afpFileName, newAFPfileName, doImageBreaker, colorImageJpgQualityPct, colorImageJPGmaxDPI, colorImageAllowRGB, removeBlankPages)

    End Function

    ''' <summary>
    ''' PDF entry point: sets AFPopt_AllowIllegal32bitImage before delegating to the same worker.
    ''' </summary>
    Public Function AFPcondenser_OptimizeAFPforPDF(ByVal afpFileName As String, ByVal newAFPfileName As String, Optional ByVal doImageBreaker As Boolean = False, Optional ByVal colorImageJpgQualityPct As Integer = 100, Optional ByVal colorImageJPGmaxDPI As Integer = 300, Optional ByVal colorImageAllowRGB As Boolean = True, Optional ByVal removeBlankPages As Boolean = True) As Boolean

        AFPopt_AllowIllegal32bitImage = True

        Return AFPcondenser_OptimizeAFP_PRV(afpFileName, newAFPfileName, doImageBreaker, colorImageJpgQualityPct, colorImageJPGmaxDPI, colorImageAllowRGB, removeBlankPages)

    End Function


    ''' <summary>
    ''' Shared optimizer. It decides once whether any image work is needed, pre-scans for unused
    ''' page segments and image lists, then walks all fields. During the walk it drops blank pages
    ''' and the images of unused page segments, and routes qualifying colored images to DoImage or
    ''' its separated variant with per-image quality and DPI limits. Returns False only when a file
    ''' cannot be opened.
    ''' </summary>
    Private Function AFPcondenser_OptimizeAFP_PRV(ByVal afpFileName As String, ByVal newAFPfileName As String, Optional ByVal doImageBreaker As Boolean = False, Optional ByVal colorImageJpgQualityPct As Integer = 100, Optional ByVal colorImageJPGmaxDPI As Integer = 300, Optional ByVal colorImageAllowRGB As Boolean = True, Optional ByVal removeBlankPages As Boolean = True) As Boolean
        '2020-04-09(v......) : created
        Dim iFNum As Long
        Dim oFNum As Long
        Dim fld As New clsAFP
        Dim inpFileSize As Long
        Dim curPos As Long
        Dim iFieldLen As Integer
        Dim iFieldType As Integer
        Dim bytStream() As Byte
        Dim imageOffsets() As Long
        Dim imageJobNames() As String

        Dim imgCount2takeFrom As Integer
        Dim iCount As Integer

        Dim objWidth As Integer
        Dim objHeight As Integer
        Dim objResX As Integer
        Dim objResY As Integer
        Dim tmpA As Integer
        Dim tmpB As Integer
        Dim imgX As Integer
        Dim imgY As Integer
        Dim imgT As Integer
        Dim imgC As Integer
        Dim tmpCompression As Byte
        Dim imgBitsPerPixel As Integer
        Dim dpi As Integer

        Dim tmpBPS As String

        Dim objIsImage As Boolean
        Dim imgIsColored As Boolean
        Dim imgIsBreakable As Boolean
        Dim bimOffset As Long

        Dim allowOldAndNotChecking As Boolean

        Dim poi_CNT As Integer
        Dim bytStream_tileAndBand() As Byte
        Dim imgBitsPerSample As Byte
        Dim imgRgbDirectMapped As Boolean
        Dim imgRgbPaletteMapped As Boolean
        Dim imgRgbFullColor As Boolean

        Dim tmpBool As Boolean
        Dim tmpBool2 As Boolean

        Dim tmpInt As Integer
        Dim tmpInt2 As Integer
        Dim tmpInt3 As Integer

        Dim eogOffset As Long

        Dim hdcWidth As Integer
        Dim hdcHeight As Integer

        Dim maximum_colorImageJPGmaxDPI As Integer
        Dim maximum_colorImageJpgQualityPct As Integer

        Dim do_RGB24 As Boolean
        Dim resampleIMAGE As Boolean

        Dim unusedPSGs() As String
        Dim psgCnt As Integer
        Dim psgIndex As Integer
        Dim resampleTHIS As Boolean

        Dim infoSET As Boolean
        Dim imgINFOoffset() As Long
        Dim imgINFObps() As String
        Dim imgINFOcnt As Integer

        Dim allImgOffset() As Long
        Dim allImgColor() As String
        Dim allImgCOLORcnt As Integer

        Dim alt_imgINFObps() As String
        Dim alt_allImgOffset() As Long
        Dim alt_allImgBpp() As Integer
        Dim alt_allImgCnt As Integer

        Dim byt1() As Byte
        Dim byt2() As Byte
        Dim byt3() As Byte
        Dim byt4() As Byte

        Dim byt5() As Byte
        Dim byt6() As Byte
        Dim byt7() As Byte
        Dim byt8() As Byte

        Dim psIsActive As Boolean
        Dim bagIsActive As Boolean
        Dim macIsActive As Boolean

        Dim pageOffsetsAFP() As Long
        Dim inpPGOcount As Integer

        Dim pgoCNT As Integer
        Dim nextPageOffset As Long

        Try
            FileNum_OpenBINARY_ReadOnly(afpFileName, iFNum, 10000000)
        Catch ex As Exception
            FileNum_Close(iFNum)
            FileNum_Close(oFNum)
            Return False
        End Try

        Try
            FileNum_OpenOUTPUT(newAFPfileName, oFNum)
        Catch ex As Exception
            FileNum_Close(iFNum)
            FileNum_Close(oFNum)
            Return False
        End Try

        allowOldAndNotChecking = False

        inpFileSize = FileNum_GetFileSize(iFNum)

        ReDim bytStream(0)

        curPos = 1

        ReDim imageOffsets(0)
        ReDim imageJobNames(0)

        imgCount2takeFrom = 0

        resampleTHIS = False

        ' resampleTHIS turns on as soon as any option asks for image work. Example: the defaults
        ' (quality 100, DPI 300) already qualify through the DPI range 1..999, while DPI 0 with
        ' quality 100, no breaker and RGB allowed leaves it False, so no pre-scans run.
        If colorImageJPGmaxDPI > 0 AndAlso colorImageJPGmaxDPI < 1000 Then
            resampleTHIS = True
        End If

        If colorImageJpgQualityPct > 0 AndAlso colorImageJpgQualityPct < 100 Then
            resampleTHIS = True
        End If

        If doImageBreaker = True Then
            resampleTHIS = True
        End If

        ' The file is scanned for RGB content only when RGB is disallowed; finding any makes
        ' resampling necessary.
        If colorImageAllowRGB = False Then
            If fld.AFPfile_ContainsRGB(iFNum, True, True, True, False, False) = True Then
                resampleTHIS = True
            End If
        End If

        ReDim unusedPSGs(0)
        tmpBPS = ""

        ' Without resampleTHIS the unused list keeps one empty slot, which never matches because
        ' the lookup runs only for a non-empty page-segment name.
        If resampleTHIS = True Then
            AFPcondenser_AnalyzeImages_FindUnusedPSGs(afpFileName, iFNum, unusedPSGs)
        End If

        ' Always True here, so the allImgOffset lookup below always runs.
        infoSET = True

        ReDim allImgOffset(0)
        ReDim allImgColor(0)
        allImgCOLORcnt = 0

        ReDim imgINFOoffset(0)
        ReDim imgINFObps(0)
        imgINFOcnt = 0

        ReDim alt_imgINFObps(0)
        ReDim alt_allImgOffset(0)
        ReDim alt_allImgBpp(0)
        alt_allImgCnt = 0

        ' Fills the lists consulted per image: imgINFOoffset decides whether an image may count as
        ' colored, and allImgOffset selects the quality/DPI floor. When this is skipped imgINFOcnt
        ' stays 0, so every BIM whose header marks it as an image is treated as not colored.
        If resampleTHIS = True Then
            AFPcondenser_AnalyzeImages_GetAllImagesInfo(afpFileName, iFNum, _
                                        imgINFOoffset, imgINFObps, imgINFOcnt, _
                                        allImgOffset, allImgColor, allImgCOLORcnt, _
                                        alt_imgINFObps, alt_allImgOffset, _
                                        alt_allImgBpp, alt_allImgCnt)
        End If

        ReDim byt1(0)
        ReDim byt2(0)
        ReDim byt3(0)
        ReDim byt4(0)

        ReDim byt5(0)
        ReDim byt6(0)
        ReDim byt7(0)
        ReDim byt8(0)

        psIsActive = False
        bagIsActive = False
        macIsActive = False

        ReDim pageOffsetsAFP(0)

        ' Page start offsets used for the blank test; without removeBlankPages the array keeps a
        ' single 0 entry, which the blank check never consults.
        If removeBlankPages = True Then
            fld.AFPfile_GetPageOffsetArray(afpFileName, pageOffsetsAFP, inpPGOcount, 0, 1, iFNum)
        End If

        pgoCNT = 0
        ' nextPageOffset holds the start of the page the walk is in or approaching; it advances
        ' when a blank page is skipped and at each field of type 13871535.
        nextPageOffset = pageOffsetsAFP(pgoCNT)

        Try
        Do Until curPos > (inpFileSize - 7)

            ' This overload also fills bytStream with the whole field, so copying later only needs
            ' FileNum_Binary_PutBytes and no second read.
            fld.AFPfile_ReadField(iFNum, curPos, iFieldType, iFieldLen, bytStream, False)

            If removeBlankPages = True Then
                ' The blank test runs only when the current field sits exactly on a recorded page
                ' offset. Example: with offsets 1000, 5000 and 9000 and the page at 5000 blank,
                ' pgoCNT becomes 2 and curPos jumps to 9000. Nothing from 5000 up to 9000 is
                ' written, and 9000 is tested on the next pass.
                If curPos = nextPageOffset Then
                    If fld.AFPfile_IsPageBlank(afpFileName, curPos, iFNum) = True Then
                        If pgoCNT < (inpPGOcount - 1) Then
                            pgoCNT = pgoCNT + 1
                            nextPageOffset = pageOffsetsAFP(pgoCNT)
                            curPos = nextPageOffset
                        Else
                            ' When the last page is blank there is no next offset, so the walk
                            ' searches forward from curPos for type 13871535 and resumes just
                            ' after it, dropping that field as well.
                            eogOffset = fld.AFPfile_FindFieldByType(afpFileName, 13871535, curPos, iFNum, 0, False)
                            fld.AFPfile_ReadField(afpFileName, eogOffset, iFieldType, iFieldLen, iFNum, False)
                            curPos = eogOffset + iFieldLen
                        End If
                        ' Skips both the write and the length advance, because curPos has already
                        ' been set.
                        GoTo nextINPline
                    End If
                End If
            End If

            If iFieldType = 13871199 Then 'D3A89B   BPS   BEGIN PAGE SEGMENT
                psIsActive = True
                ' The page-segment name is kept in ASCII for comparison with unusedPSGs; it is
                ' reset to empty at the matching end field, so only images between the two are
                ' checked.
                fld.AFP_GetBPSinfo_Bytes(bytStream, iFieldLen, tmpBPS, "", "", "")
                tmpBPS = fld.AFP_ebcdic2ascii_String(tmpBPS)
            End If
            If iFieldType = 13871455 Then 'D3A8DF   EPS   End Page Segment
                psIsActive = False
                tmpBPS = ""
            End If
            If iFieldType = 13871279 Then 'D3A8AF   BOG   BEGIN OBJECT ENVIRONMENT GROUP
                bagIsActive = True
            End If
            If iFieldType = 13871535 Then 'D3A8EF   EOG   End Object Environment Group
                bagIsActive = False

                ' Moves nextPageOffset to the following page; at the last page the counter stops,
                ' so the final offset stays in place.
                If pgoCNT < (inpPGOcount - 1) Then
                    pgoCNT = pgoCNT + 1
                    nextPageOffset = pageOffsetsAFP(pgoCNT)
                End If
            End If
            If iFieldType = 13871327 Then 'D3A8BF   BPG   Begin Presentation Group
                macIsActive = True
            End If
            If iFieldType = 13871583 Then 'D3A8FF   EPG   End Presentation Group
                macIsActive = False
            End If

            If iFieldType = 13871355 Then 'D3A8FB   BIM   BEGIN IMAGE

                'images of a page segment that is never used are skipped
                If psIsActive AndAlso tmpBPS <> "" Then
                    ' Linear search by exact name. A match means the whole image, through the
                    ' field of type 13871611, is consumed without being written, while the
                    ' surrounding page-segment fields are still copied.
                    psgIndex = -1
                    For psgCnt = 0 To unusedPSGs.Length - 1 Step 1
                        If unusedPSGs(psgCnt) = tmpBPS Then
                            psgIndex = psgCnt
                            Exit For
                        End If
                    Next psgCnt
                    If psgIndex <> -1 Then
                        Do
                            fld.AFPfile_ReadField(afpFileName, curPos, iFieldType, iFieldLen, iFNum, False)
                            curPos += iFieldLen

                            If iFieldType = 13871611 Then
                                GoTo nextINPline
                            End If
                        Loop
                    End If
                End If

                System.Windows.Forms.Application.DoEvents()

                objIsImage = False

                maximum_colorImageJpgQualityPct = colorImageJpgQualityPct
                maximum_colorImageJPGmaxDPI = colorImageJPGmaxDPI

                fld.AFPread_GetObjectInfo_BIM(afpFileName, curPos, _
                                                  objWidth, objHeight, objResX, objResY, _
                                                  0, 0, 0, 0, 0, 0, 0, 0, _
                                                  tmpA, tmpB, imgX, imgY, _
                                                  0, tmpCompression, imgT, imgC, "", iFNum, _
                                                  imgBitsPerPixel, objIsImage)

                imgX = objResX
                imgY = objResY

                bimOffset = curPos

                imgIsColored = imgBitsPerPixel > 8
                tmpBool2 = False
                dpi = imgX

                'check if this BIM is in the imgINFOoffset() array:
                If objIsImage = True Then
                    ReDim bytStream_tileAndBand(0)
                    fld.AFPread_GetObjectInfo_BIM_TileAndBand(afpFileName, curPos, 1, 1, True, 0, poi_CNT, bytStream_tileAndBand, imgBitsPerSample, imgRgbDirectMapped, imgRgbPaletteMapped, imgRgbFullColor, iFNum, tmpInt, tmpInt2, True)
                    tmpBool = False
                    ' Only images listed by GetAllImagesInfo can stay colored; any other BIM whose
                    ' header identifies it as an image is forced to not colored.
                    For tmpInt3 = 0 To imgINFOcnt - 1 Step 1
                        If imgINFOoffset(tmpInt3) = bimOffset Then
                            tmpBool = True
                            Exit For
                        End If
                    Next tmpInt3
                    If tmpBool = False Then imgIsColored = False
                End If

                imgIsBreakable = False
                For iCount = 0 To imgCount2takeFrom - 1 Step 1

                    If imageOffsets(iCount) = bimOffset Then
                        imgIsBreakable = True
                        Exit For
                    End If
                Next iCount
                allowOldAndNotChecking = imgIsBreakable

                'tmpBool2 == if BIM is in allImgOffset() or not
                tmpBool2 = False
                If infoSET = True Then
                    For iCount = 0 To allImgCOLORcnt - 1 Step 1

                        If allImgOffset(iCount) = bimOffset Then
                            tmpBool2 = True
                            Exit For
                        End If
                    Next iCount
                End If

                ' Images in allImgOffset get a quality floor of 80 and a fixed DPI limit of 300,
                ' whatever was requested. Example: requested quality 60 becomes 80, 90 stays 90,
                ' and a requested DPI of 150 becomes 300. Other images use the requested values
                ' unchanged.
                If tmpBool2 = True Then
                    maximum_colorImageJpgQualityPct = 80
                    If maximum_colorImageJpgQualityPct < colorImageJpgQualityPct Then
                        maximum_colorImageJpgQualityPct = colorImageJpgQualityPct
                    End If
                    maximum_colorImageJPGmaxDPI = 300
                Else
                    maximum_colorImageJpgQualityPct = colorImageJpgQualityPct
                    maximum_colorImageJPGmaxDPI = colorImageJPGmaxDPI
                End If

                ' do_RGB24 is False only when RGB is disallowed and the image is not 24 bits per
                ' pixel, e.g. 32 bpp with colorImageAllowRGB False.
                do_RGB24 = False
                If colorImageAllowRGB = True Then
                    do_RGB24 = True
                End If
                If colorImageAllowRGB = False And imgBitsPerPixel = 24 Then
                    do_RGB24 = True
                End If

                ' Each rule after this can only clear the flag. Example: with RGB allowed, a
                ' colored compression-16 image at 200 dpi under a 300 limit is still resampled
                ' because do_RGB24 is True. With RGB disallowed, 32 bpp and no breaker, the same
                ' image is kept because its dpi is below the limit.
                resampleIMAGE = resampleTHIS Or do_RGB24
                If imgIsColored = False Then resampleIMAGE = False
                ' Compares against the requested colorImageJPGmaxDPI, not the per-image
                ' maximum_colorImageJPGmaxDPI chosen above.
                If dpi < colorImageJPGmaxDPI AndAlso do_RGB24 = False AndAlso doImageBreaker = False Then resampleIMAGE = False
                If tmpCompression <> 16 Then resampleIMAGE = False

                If resampleIMAGE = True Then

                    AFPresampler_LoadImage(afpFileName, bimOffset, 100, False)

                    hDC_GetDimensions(AFPopt_RenderTrueHDC, hdcWidth, hdcHeight)

                    ' The separated variant is used only when the image breaker is on and the
                    ' image is inside a tracked group; every other resampled image goes through
                    ' DoImage with an empty method string.
                    If doImageBreaker = True AndAlso (psIsActive = True OrElse bagIsActive = True OrElse macIsActive = True) Then

                        ' On success the replacement has been written, so the original image
                        ' fields are consumed through type 13871611 without copying.
                        If AFPcondenser_BreakImages_Smart_DoImage_Separated(afpFileName, iFNum, curPos, oFNum, allowOldAndNotChecking, 0, maximum_colorImageJPGmaxDPI, maximum_colorImageJpgQualityPct, colorImageAllowRGB, psIsActive) = True Then

                            Do
                                fld.AFPfile_ReadField(afpFileName, curPos, iFieldType, iFieldLen, iFNum, False)
                                curPos += iFieldLen

                                If iFieldType = 13871611 Then
                                    GoTo nextINPline
                                End If

                            Loop

                        Else
                            'use the original image
                            FileNum_Binary_PutBytes(oFNum, -1, bytStream)
                        End If
                    Else
                        If AFPcondenser_BreakImages_Smart_DoImage(afpFileName, iFNum, curPos, oFNum, allowOldAndNotChecking, "", 0, maximum_colorImageJPGmaxDPI, maximum_colorImageJpgQualityPct, colorImageAllowRGB, psIsActive) = True Then

                            Do
                                fld.AFPfile_ReadField(afpFileName, curPos, iFieldType, iFieldLen, iFNum, False)
                                curPos += iFieldLen

                                If iFieldType = 13871611 Then
                                    GoTo nextINPline
                                End If

                            Loop

                        Else
                            ' DoImage declined: the begin field already held in bytStream is
                            ' written and the walk continues normally.
                            FileNum_Binary_PutBytes(oFNum, -1, bytStream)
                        End If

                    End If
                Else
                    ' Not resampled: the begin field is copied as read.
                    FileNum_Binary_PutBytes(oFNum, -1, bytStream)
                End If

            Else

                'copy stream from input file to outputfile
                FileNum_Binary_PutBytes(oFNum, -1, bytStream)
            End If

            ' Normal advance; the blank-page and image skips jump past it after setting curPos
            ' themselves.
            curPos = curPos + iFieldLen
nextINPline:
        Loop

        ' Runs only when the loop completes; the Finally below closes both files on every path.
        hDC_Destroy(AFPopt_RenderTrueHDC)

        Finally
        FileNum_Close(iFNum)
        FileNum_Close(oFNum)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Example with tolerance 10: 120, 125 and 128 differ by 5, 8 and 3, giving True, while 100,
    ''' 130, 100 differ by 30, giving False. Channel order does not matter because all three pairs
    ''' are checked.
    ''' </summary>
    Public Function AFPcondenser_BreakImages_IsRGBgray(ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer, ByVal intTolerance As Integer) As Boolean
        'v2.4.9211.11
        '-----------------
        'This Function assumes the given individual color values are in the range of 1...255
        'If the differences of any two values are greater than the given tolerance, then the function results in "FALSE" ... which means: "not gray" = "colored"
        'Only if these differences are WITHIN the tolerance we assume "TRUE" - meaning: "no allowed color contained" = "gray / w&b"
        '-----------------

        If Math.Abs(colorR - colorG) > intTolerance Then Return False
        If Math.Abs(colorR - colorB) > intTolerance Then Return False
        If Math.Abs(colorG - colorB) > intTolerance Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Scans the raw pixel bytes once and reports whether every pixel equals the first one and
    ''' whether any mid-brightness pixel fails the gray test. It leaves early once there is both a
    ''' mismatch and a bright color, since neither answer can change after that. Channels 0..2 of
    ''' each pixel are read, so the bitmap needs at least 24 bits per pixel; the shown callers pass
    ''' 24bpp copies.
    ''' </summary>
    Public Sub AFPcondenser_BreakImages_AnalyzeBlock(ByVal inpImage As Bitmap, ByRef retAllPixelsMatch As Boolean, ByRef retImgContainsBrightColors As Boolean)

        Dim bytStrm() As Byte
        Dim iStride As Integer
        Dim lineStride As Integer

        Dim BytesPerPixel As Integer
        Dim widthInBytes As Integer

        Dim CurLine As Integer

        Dim x As Integer
        Dim y As Integer

        Dim currentPixel() As Byte
        Dim firstPixel() As Byte

        '2020-07-16: new method ...
        'solid colors GRAY...BLACK and GRAY...WHITE are not included (= allowed)
        'any non-gray values (such as blue, yellow, violet, etc) will be considered "bright colors"
        Dim grayPCT As Double
        Dim tmpBool As Boolean

        'two things: (1) check if all Pixels match,  (2) check if there are colorPixels contained

        ReDim bytStrm(0)

        ' The stride is used as its absolute value to step from row to row, while only
        ' widthInBytes of each row is inspected, so row padding is ignored.
        modDC.Image_GetBytes(inpImage, bytStrm, inpImage.PixelFormat, iStride)

        lineStride = Math.Abs(iStride)
        ' Example: a 24bpp image 10 pixels wide gives 3 bytes per pixel and 30 inspected bytes per
        ' row, even when the stride is 32.
        BytesPerPixel = Image.GetPixelFormatSize(inpImage.PixelFormat) \ 8
        widthInBytes = inpImage.Width * BytesPerPixel

        ReDim currentPixel(BytesPerPixel - 1)

        CurLine = 0

        ReDim firstPixel(BytesPerPixel - 1)
        ' The first pixel's bytes are the reference for the all-match test.
        Array.Copy(bytStrm, 0, firstPixel, 0, BytesPerPixel)

        'clear function-specific registers:
        retImgContainsBrightColors = False
        retAllPixelsMatch = True

        tmpBool = True  'all pixels match

        grayPCT = 0

        For y = 0 To inpImage.Height - 1

            For x = 0 To widthInBytes - 1 Step BytesPerPixel
                Array.Copy(bytStrm, CurLine + x, currentPixel, 0, BytesPerPixel)
                If retAllPixelsMatch = True Then
                    tmpBool = modDC.ArrayB_Compare(currentPixel, firstPixel)
                    If tmpBool = False Then
                        retAllPixelsMatch = False
                        If retImgContainsBrightColors = True Then Exit Sub
                    End If
                End If

                ' Average of the first three bytes; only averages from 60 to 185 are tested for
                ' color, so near-black and near-white pixels never count as bright. Example: bytes
                ' 40, 200, 40 average 93.3 and differ by 160, so the block has a bright color,
                ' while 0, 0, 150 averages 50 and is ignored.
                grayPCT = CInt(currentPixel(0)) + CInt(currentPixel(1)) + CInt(currentPixel(2))
                grayPCT = grayPCT / 3

                If retImgContainsBrightColors = False Then
                    If grayPCT >= 60 Then
                        If grayPCT <= 185 Then
                            If AFPcondenser_BreakImages_IsRGBgray(currentPixel(0), currentPixel(1), currentPixel(2), AFPimgBrk_ColorTolerancePct) = False Then
                                retImgContainsBrightColors = True
                                If retAllPixelsMatch = False Then Exit Sub
                            End If

                        End If
                    End If
                End If


            Next

            ' Advances by the full stride so the next row starts at its own offset.
            CurLine = CurLine + lineStride

        Next

    End Sub

    ''' <summary>
    ''' For each tile of type 2, tests whether a 1-bit rendering is close enough to the full-color
    ''' tile to store it as black and white, and if so sets its type to 1. Only tileTypes changes;
    ''' no pixels are written back. tileRects needs an entry for every element of tileTypes. Uniform
    ''' tiles and tiles with bright colors keep their type.
    ''' </summary>
    Public Sub AFPcondenser_BreakImages_MakeMoreBlackAndWhite_Tiles(ByVal tempImage As Bitmap, _
                                                  ByRef tileTypes() As Byte, _
                                                  ByRef tileRects() As Rectangle, _
                                                  ByVal imgDPIx As Integer, ByVal imgDPIy As Integer)

        Dim tileX As Integer
        Dim tileY As Integer
        Dim tileW As Integer
        Dim tileH As Integer

        Dim cnt As Integer

        tileX = 0
        tileY = 0
        tileW = 0
        tileH = 0

        For cnt = 0 To tileTypes.Length - 1 Step 1

            tileX = tileRects(cnt).X
            tileY = tileRects(cnt).Y
            tileW = tileRects(cnt).Width
            tileH = tileRects(cnt).Height

            If tileTypes(cnt) = 2 Then
                Dim tmpRect As Rectangle

                Dim tmpTileImage As Bitmap
                Dim cmpTileImage As Bitmap

                Dim exportBitmap As Bitmap

                tmpRect = New Rectangle(tileX, tileY, tileW, tileH)
                ' A color reference copy at the image resolution; the black-and-white version
                ' below is made by cloning to 1bpp and back to 24bpp, so both are compared in the
                ' same format.
                tmpTileImage = tempImage.Clone(tmpRect, PixelFormat.Format24bppRgb)
                tmpTileImage.SetResolution(imgDPIx, imgDPIy)

                Dim tmpPage As Integer = 0


                cmpTileImage = tempImage.Clone(tmpRect, System.Drawing.Imaging.PixelFormat.Format1bppIndexed)

                exportBitmap = cmpTileImage.Clone(New Rectangle(0, 0, cmpTileImage.Width, cmpTileImage.Height), PixelFormat.Format24bppRgb)
                cmpTileImage.Dispose()

                Dim allPixelMatches As Boolean
                Dim outSTR As Boolean

                allPixelMatches = False
                outSTR = False

                AFPcondenser_BreakImages_AnalyzeBlock(exportBitmap, allPixelMatches, outSTR)

                ' A single-color block, or one with bright colors, is left unchanged; both bitmaps
                ' are freed before moving on.
                If allPixelMatches = True Then
                    exportBitmap.Dispose()
                    tmpTileImage.Dispose()
                    GoTo COL2BW_nextTile
                End If

                If outSTR = True Then
                    exportBitmap.Dispose()
                    tmpTileImage.Dispose()
                    GoTo COL2BW_nextTile
                End If

                Dim tmpRects(0) As Rectangle
                Dim tmpImage As Image = Nothing
                Dim tmpDbl As Double = 100

                ' Inside this branch the type is always 2, so minT is always 10 here.
                Dim minT As Double = 15
                If tileTypes(cnt) = 2 Then
                    minT = 10
                End If
                ' tmpDbl starts at 100 and receives the comparison result; the compared image is
                ' not needed and is disposed at once.
                modDC.Image_Compare_GetComparedImage(exportBitmap, tmpTileImage, PixelFormat.Format24bppRgb, Color.Yellow, 0, tmpImage, tmpDbl, tmpRects, 0, True, 1, minT, (tileTypes(cnt) = 2), True, True)

                If Not IsNothing(tmpImage) Then
                    tmpImage.Dispose()
                    tmpImage = Nothing
                End If

                ' And binds tighter than Or, so this reads (type 2 and at least 99) or (type 3 and
                ' at least 99). Example: 99.4 on a type 2 tile turns it into type 1, while 98.7
                ' leaves it at 2.
                If tileTypes(cnt) = 2 And tmpDbl >= 99 Or tileTypes(cnt) = 3 And tmpDbl >= 99 Then

                    tileTypes(cnt) = 1 ' BW(24bpp) base-mode
                    tmpTileImage.Dispose()
                    ' After this assignment the Dispose below releases the black-and-white bitmap,
                    ' so both bitmaps are freed on either branch.
                    tmpTileImage = exportBitmap

                Else

                    exportBitmap.Dispose()

                End If

                tmpTileImage.Dispose()


            End If

COL2BW_nextTile:


        Next

    End Sub

    ''' <summary>
    ''' Same test as the tile variant, applied to full-height vertical strips laid side by side: a
    ''' strip of type "G" becomes "B" when its black-and-white rendering matches closely enough. The
    ''' x position is the running sum of blockWidths. Example: widths 100, 50 and 200 place the
    ''' strips at x = 0, 100 and 150.
    ''' </summary>
    Public Sub AFPcondenser_BreakImages_MakeMoreBlackAndWhite_Horizontal(ByVal tempImage As Bitmap, _
                                                  ByVal inpHeight As Integer, _
                                                  ByVal imgDPIx As Integer, ByVal imgDPIy As Integer, _
                                                  ByRef blockTypes() As String, ByRef blockWidths() As Integer)

        Dim blckX As Integer

        Dim cnt As Integer

        blckX = 0

        For cnt = 0 To blockTypes.Length - 1 Step 1

            If blockTypes(cnt) = "G" Then
                Dim tmpRect As Rectangle

                Dim tmpSMALLimage As Bitmap
                Dim cmpSMALLimage As Bitmap

                Dim exportBitmap As Bitmap

                tmpRect = New Rectangle(blckX, 0, blockWidths(cnt), inpHeight)
                tmpSMALLimage = tempImage.Clone(tmpRect, PixelFormat.Format24bppRgb)
                tmpSMALLimage.SetResolution(imgDPIx, imgDPIy)

                Dim tmpPage As Integer = 0

                cmpSMALLimage = tempImage.Clone(tmpRect, System.Drawing.Imaging.PixelFormat.Format1bppIndexed)

                exportBitmap = cmpSMALLimage.Clone(New Rectangle(0, 0, cmpSMALLimage.Width, cmpSMALLimage.Height), PixelFormat.Format24bppRgb)
                cmpSMALLimage.Dispose()

                Dim allPixelMatches As Boolean
                Dim outSTR As Boolean

                allPixelMatches = False
                outSTR = False

                AFPcondenser_BreakImages_AnalyzeBlock(exportBitmap, allPixelMatches, outSTR)

                If allPixelMatches = True Then
                    exportBitmap.Dispose()
                    tmpSMALLimage.Dispose()
                    GoTo COL2BW_nextBlck
                End If

                If outSTR = True Then
                    exportBitmap.Dispose()
                    tmpSMALLimage.Dispose()
                    GoTo COL2BW_nextBlck
                End If


                Dim tmpRects(0) As Rectangle
                Dim tmpImage As Image = Nothing
                Dim tmpDbl As Double = 100

                Dim minT As Double = 15
                ' Only "G" strips reach this point, so minT is always 10 here.
                If blockTypes(cnt) = "G" Then
                    minT = 10
                End If

                modDC.Image_Compare_GetComparedImage(exportBitmap, tmpSMALLimage, PixelFormat.Format24bppRgb, Color.Yellow, 0, tmpImage, tmpDbl, tmpRects, 0, True, 1, minT, (blockTypes(cnt) = "G"), True, True)

                If Not IsNothing(tmpImage) Then
                    tmpImage.Dispose()
                    tmpImage = Nothing
                End If

                ' Reads as ("G" and at least 99) or ("C" and at least 99), because And binds
                ' tighter than Or.
                If blockTypes(cnt) = "G" And tmpDbl >= 99 Or blockTypes(cnt) = "C" And tmpDbl >= 99 Then

                    blockTypes(cnt) = "B" ' "B" = BW(24bpp) base-mode
                    tmpSMALLimage.Dispose()
                    tmpSMALLimage = exportBitmap

                Else

                    exportBitmap.Dispose()

                End If

                tmpSMALLimage.Dispose()

            End If

COL2BW_nextBlck:

            ' Advances for every block, including skipped ones, so positions stay aligned with
            ' blockWidths.
            blckX = blckX + blockWidths(cnt)

        Next

    End Sub

    ''' <summary>
    ''' Writes a graphics object in place of an image. It reads the image's size, resolution and
    ''' placement from its BIM header, then appends BGR, BOG, OBD, OBP, MGO, GDD, EOG, GAD and EGR
    ''' in that order, filling the object area with one rectangle of RGB 255,255,255. The
    ''' environment records sit between BOG and EOG ahead of the drawing record, and EGR closes the
    ''' object.
    ''' </summary>
    Private Function AFPcondenser_BreakImages_AddWhiteGraphic(ByVal afpFileName As String, ByVal inpFNum As Long, ByVal bimOffset As Long, ByVal outFNum As Long) As Boolean
        Dim objW As Integer
        Dim objH As Integer
        Dim objResX As Integer
        Dim objResY As Integer
        Dim dtOrX As Integer
        Dim dtOrY As Integer
        Dim tmp_imgX As Integer
        Dim tmp_imgY As Integer

        Dim tmpAFP As String

        Dim tmp_imgA As Integer = 0
        Dim tmp_imgB As Integer = 0
        Dim tmp_imgC As Integer = 0
        Dim tmp_imgD As Integer = 0
        Dim tmp_imgE As Integer = 0
        Dim tmp_imgF As Integer = 0
        Dim tmp_imgG As Integer = 0
        Dim tmp_imgH As Integer = 0
        Dim tmp_imgI As Integer = 0
        Dim tmp_imgCompr As Byte = 0
        Dim tmp_imgJ As Integer = 0
        Dim tmp_imgK As Integer = 0
        Dim tmp_imgStr1 As String = ""
        Dim tmp_imgPID As Integer = 0
        Dim tmp_boolVAR As Boolean = False

        ' Only the size, the resolution and the placement pair dtOrX/dtOrY are used afterwards;
        ' the other outputs are discarded.
        modAFP.AFPread_GetObjectInfo_BIM(afpFileName, bimOffset, _
                                         objW, objH, objResX, objResY, _
                                         dtOrX, dtOrY, _
                                         tmp_imgA, tmp_imgB, tmp_imgC, tmp_imgD, _
                                         tmp_imgE, tmp_imgF, tmp_imgG, tmp_imgH, _
                                         tmp_imgX, tmp_imgY, _
                                         tmp_imgI, tmp_imgCompr, tmp_imgJ, tmp_imgK, tmp_imgStr1, _
                                         inpFNum, tmp_imgPID, tmp_boolVAR)


        tmpAFP = ""

        tmpAFP = modAFP.AFP_BuildBGRstring("")
        FileNum_Binary_PutString(outFNum, -1, tmpAFP)

        tmpAFP = modAFP.AFP_BuildBOGstring("")
        FileNum_Binary_PutString(outFNum, -1, tmpAFP)

        ' The object area takes the image's own size and resolution, so the graphic occupies the
        ' same area the image did.
        tmpAFP = modAFP.AFP_BuildOBDstring(objW, objH, objResX, objResY, 1)
        FileNum_Binary_PutString(outFNum, -1, tmpAFP)

        tmpAFP = modAFP.AFP_BuildOBPstring(dtOrX, dtOrY, 0, 0, 0, 0, 0, True)
        FileNum_Binary_PutString(outFNum, -1, tmpAFP)

        tmpAFP = modAFP.AFP_BuildMGOstring(True, False, False, False, False)
        FileNum_Binary_PutString(outFNum, -1, tmpAFP)

        tmpAFP = modAFP.AFP_BuildGDDstring(objW, objH, objResX, objResY)
        FileNum_Binary_PutString(outFNum, -1, tmpAFP)

        tmpAFP = modAFP.AFP_BuildEOGstring("")
        FileNum_Binary_PutString(outFNum, -1, tmpAFP)

        ' The rectangle spans objW by objH in white (255, 255, 255).
        tmpAFP = modAFP.AFP_BuildGADstring_Rect(0, objH, objW, objH, 255, 255, 255)
        FileNum_Binary_PutString(outFNum, -1, tmpAFP)

        tmpAFP = modAFP.AFP_BuildEGRstring("")
        FileNum_Binary_PutString(outFNum, -1, tmpAFP)

    End Function

End Class
