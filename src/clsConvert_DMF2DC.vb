Option Strict Off
Option Explicit On

''' <summary>
''' Draws one page of a DMF document onto a Windows device context as raster output.
''' DMF2DC_ConvertDMFfile stores the target DC and DPI in class fields and clears the DC to white.
''' It then loads the fonts and images named in list files beside the DMF file, reads the page
''' offsets, draws that page's images and walks the page's commands in DMF2DC_ConvertPage. Text
''' commands go through DMF2DC_Output_WrapText, which substitutes variables and wraps the text with
''' the clsVELVODOR object, and then through DMF2DC_Output_WrapText_JDXtoDC, which places each
''' character bitmap from an AFP font via DMF2DC_DrawText_Raster_DrawChar. Lines and boxes become
''' rectangles drawn by hDC_DrawRect. Positions stay in inches until drawing multiplies them by the
''' output DPI, and because the font, image and variable tables, the DC, the DPI and DMF2DC_JDXobj
''' are shared class state, DMF2DC_LoadResources_DMF must run before any text is drawn.
''' </summary>
Class clsConvert_DMF2DC

    ''' <summary>
    ''' Per-font width metrics read by DMF2DC_GetTextWidth_PDF_Inches. That function indexes
    ''' CharWidths directly by character code and divides the sum by 72, so the array must cover
    ''' every code that appears in the measured text.
    ''' </summary>
    Private Structure PDFfont
        Dim fntFontName As String
        Dim fntPointSize As Double
        Dim FirstCharVal As Integer
        Dim lastCharVal As Integer
        Dim CharWidths() As Single
        Dim fntFileName As String
        Dim fntFileLen As Long
        Dim fntFileDate As DateTime
        Dim fntOffset As Long
    End Structure

    ''' <summary>
    ''' Metrics and raster location of one code-page character. DMF2DC_GetFont_AFP_SuperNew fills
    ''' Offset first relative to the pattern data and then turns it into an absolute position in the
    ''' character-set file. A code with no matching glyph keeps an empty CharName, which the drawing
    ''' code treats as missing and replaces with the default character.
    ''' </summary>
    Private Structure AFPchar
        Dim aSpace As Integer
        Dim bSpace As Integer
        Dim cSpace As Integer
        Dim BLoffset As Integer     '- Adjusts baseline position from AFP ref point
        Dim Increment As Integer    '- Character increment
        Dim Offset As Long          '- Offset in file for font data
        Dim BitsPerRow As Integer   '- Bits or bytes per row
        Dim NumRows As Integer      '- Normally, this would be equal to Height
        Dim NumCols As Integer      '- This would be equal to Width
        Dim CharName As String      '- Name in codepage
        Dim Ascender As Integer     '- Amount above baseline
        Dim Descender As Integer    '- Amount below baseline
    End Structure

    ''' <summary>
    ''' Chars, CharWidths and CharIsValid are all indexed by code-page value from 0 to
    ''' HighestCharVal. DMF2DC_GetFont_AFP_Empty sizes the three arrays together so the same index
    ''' works in each.
    ''' </summary>
    Private Structure AFPfont   'stores one coded font's height,technology, configuration, and index of graphic data
        Dim internalID As String
        Dim fntFontName As String
        Dim CF_FileName As String
        Dim CP_FileName As String
        Dim CS_FileName As String
        Dim Chars() As AFPchar
        Dim HighestCharVal As Integer
        Dim CharWidths() As Integer
        Dim CharIsValid() As Boolean
        Dim CharRotation As Integer
        Dim DefaultCharVal As Integer
        Dim SpaceCharVal As Integer
        Dim SpaceCharInc As Integer
        Dim ULpos As Integer
        Dim ULwidth As Double
        Dim dpiX As Integer
        Dim dpiY As Integer
        Dim maxHeight As Integer
        Dim fntTechnology As Byte
        Dim NominalVSize As Single
        Dim outlineVSize As Integer
        Dim outlineHScale As Integer
        Dim pdfFontSize As Double
        Dim pdfSpaceAdd As Double
    End Structure


    ''' <summary>
    ''' One row of the font table. dmfFontName is the key that lookups compare against, and fontAFP
    ''' holds the AFP metrics loaded for it.
    ''' </summary>
    Private Structure DMF2DC_FontInfo
        Dim dmfFontName As String
        Dim pdfFontID As String
        Dim fontAFP As AFPfont
        Dim fontPDF As PDFfont
    End Structure

    ''' <summary>
    ''' One image taken from the graphics list file. imgPageNum is compared with the zero-based page
    ''' index plus one, so it counts pages from 1. imgWidth and imgHeight are pixels, and dividing
    ''' them by imgDPIx and imgDPIy gives the drawn size in inches.
    ''' </summary>
    Private Structure DMF2DC_ImageInfo
        Dim dmfImageIndex As Integer
        Dim dmfFullGfxListLine As String
        Dim pdfImageID As String
        Dim imgWidth As Integer
        Dim imgHeight As Integer
        Dim imgDPIx As Integer
        Dim imgDPIy As Integer
        Dim imgBPP As Integer
        Dim imgBPC As Integer
        Dim imgFileName As String
        Dim imgX As Double
        Dim imgY As Double
        Dim imgPageNum As Integer

    End Structure

    ''' <summary>
    ''' A name/value pair used for text substitution. Every occurrence of VarName, and of its "RD"
    ''' variant, is replaced by varValue.
    ''' </summary>
    Private Structure DMF2DC_ReplaceVar
        Dim VarName As String
        Dim varValue As String
    End Structure

    Dim DMF2DC_FileNum As Integer = 0
    ''' <summary>
    ''' Target DC for all drawing. Every inch coordinate is multiplied by DMF2DC_OutDPI to get its
    ''' pixel position on this DC.
    ''' </summary>
    Dim DMF2DC_OutDC As IntPtr = IntPtr.Zero
    Dim DMF2DC_OutDPI As Integer = 0
    ''' <summary>
    ''' Page width in inches. Set-text commands wrap to this width minus their start X, so text
    ''' starting at 1.5 inches gets 7 inches of width.
    ''' </summary>
    Dim DMF2DC_OutPgWidthIn As Double = 8.5
    Dim DMF2DC_OutPgHeightIn As Double = 11
    Dim DMF2DC_OutHideBlankVars As Boolean = True    'hides <# & #> text if variable's value is blank
    ''' <summary>
    ''' Grows one slot at a time with ReDim Preserve. DMF2DC_FontCount, not the array length, says
    ''' how many rows are valid, because the array always keeps at least one element.
    ''' </summary>
    Dim DMF2DC_Fonts(0) As DMF2DC_FontInfo
    Dim DMF2DC_FontCount As Integer = 0
    ''' <summary>
    ''' Refilled from slot 0 on each resource load because DMF2DC_ImageCount is reset before the
    ''' list is read again.
    ''' </summary>
    Dim DMF2DC_Images(0) As DMF2DC_ImageInfo
    Dim DMF2DC_ImageCount As Integer = 0
    Dim DMF2DC_ImagesPath_Local As String = ""
    ''' <summary>
    ''' Also passed to the clsVELVODOR object, so the font table built here and the fonts that
    ''' object looks up come from the same folder.
    ''' </summary>
    Public DMF2DC_FontsPath_AFP As String = ""
    ''' <summary>
    ''' Filled only by DMF2DC_LoadVariables. While DMF2DC_RepVarCount is zero the substitution loops
    ''' do nothing.
    ''' </summary>
    Dim DMF2DC_RepVars(0) As DMF2DC_ReplaceVar
    Dim DMF2DC_RepVarCount As Integer = 0
    ''' <summary>
    ''' Created fresh by DMF2DC_LoadResources_DMF. Wrapping, width measurement and font lookups
    ''' during drawing all call this object, so it must be loaded before any text output.
    ''' </summary>
    Dim DMF2DC_JDXobj As clsVELVODOR = Nothing

    ''' <summary>
    ''' AFP resource reader used only while loading fonts in DMF2DC_GetFont_AFP_SuperNew.
    ''' </summary>
    Dim modAFP As New clsAFP

    ''' <summary>
    ''' Substitutes variables into inpString in place through ByRef, then removes every
    ''' "&lt;#...#&gt;" span when DMF2DC_OutHideBlankVars is set. StringBuilder.Replace compares
    ''' case-sensitively, unlike the function version below. Because substitution runs first, any
    ''' "&lt;#...#&gt;" text carried in a variable's value is also removed.
    ''' </summary>
    Private Sub DMF2DC_Output_WrapText_ReplaceVars_SB(ByRef inpString As String)
        Dim replaceString_SB As New System.Text.StringBuilder(inpString)
        Dim tmpVar As String = ""
        Dim i, openHash, closeHash As Integer  'find all strings "<#" and "#>" now so variables between those delims will not be replaced
        Dim s, e As String

        For i = 0 To DMF2DC_RepVarCount - 1   'do regular var names first
            replaceString_SB.Replace(DMF2DC_RepVars(i).VarName, DMF2DC_RepVars(i).varValue)
            ' Builds a second spelling of the name with "RD" inserted after its first two
            ' characters (for example "XYNAME" becomes "XYRDNAME"), so both spellings receive the
            ' same value.
            tmpVar = CStr(Microsoft.VisualBasic.Left(DMF2DC_RepVars(i).VarName, 2)) & "RD" & CStr(Microsoft.VisualBasic.Mid(DMF2DC_RepVars(i).VarName, 3))
            replaceString_SB.Replace(tmpVar, DMF2DC_RepVars(i).varValue)
        Next i

        openHash = 0
        closeHash = 0
        s = ""
        e = ""

        ' Copies the substituted text back so the removal loop searches the same string the
        ' builder holds before any text is deleted.
        inpString = replaceString_SB.ToString
        'now blank out all <# text #> text (if desired)
        Dim strLen, subTrahend As Integer
        strLen = 0 : subTrahend = 0
        If DMF2DC_OutHideBlankVars = True Then
            Do
                ' The search runs on the unchanged inpString while deletions happen in the
                ' builder, so subTrahend counts the characters already removed and maps each
                ' position back. Trace for "a<#x#>b<#y#>c": the first span is at 2 to 5, so 5
                ' characters are removed at index 1; the next search finds 8 and 11, and the
                ' removal at 8-5-1=2 leaves "abc".
                openHash = InStr(closeHash + 1, inpString, "<#", CompareMethod.Binary)  'search from left of string
                ' When no "<#" remains, openHash is 0 and this search is harmless because the test
                ' below fails. An unmatched "<#" also ends the loop, so it stays in the text.
                closeHash = InStr(openHash + 2, inpString, "#>", CompareMethod.Binary)
                If openHash > 0 And closeHash > 0 Then
                    strLen = closeHash - openHash + 2
                    ' StringBuilder.Remove is zero-based while InStr is one-based, hence the extra
                    ' minus one.
                    replaceString_SB.Remove(openHash - subTrahend - 1, strLen)
                    subTrahend += strLen
                Else
                    Exit Do
                End If
            Loop
        End If
        inpString = replaceString_SB.ToString
    End Sub

    ''' <summary>
    ''' Returns a copy of inpString with variables substituted and, when DMF2DC_OutHideBlankVars is
    ''' set, every "&lt;#...#&gt;" span cut out. Names here match case-insensitively because of
    ''' CompareMethod.Text.
    ''' </summary>
    Private Function DMF2DC_Output_WrapText_ReplaceVars(ByVal inpString As String) As String
        Dim tmpVar As String = ""
        Dim i, openHash, closeHash As Integer  'find all strings "<#" and "#>" now so variables between those delims will not be replaced
        Dim s, e As String

        For i = 0 To DMF2DC_RepVarCount - 1   'do regular var names first
            inpString = Replace$(inpString, DMF2DC_RepVars(i).VarName, DMF2DC_RepVars(i).varValue, 1, -1, CompareMethod.Text)
            tmpVar = CStr(Microsoft.VisualBasic.Left(DMF2DC_RepVars(i).VarName, 2)) & "RD" & CStr(Microsoft.VisualBasic.Mid(DMF2DC_RepVars(i).VarName, 3))
            inpString = Replace$(inpString, tmpVar, DMF2DC_RepVars(i).varValue, 1, -1, CompareMethod.Text)
        Next i

        openHash = 0
        closeHash = 0
        s = ""
        e = ""

        'now blank out all <# text #> text (if desired)
        If DMF2DC_OutHideBlankVars = True Then
            Do
                ' Each pass searches again from position 1 because the string has just been
                ' rebuilt without the previous span. For example, "a<#x#>b" gives s="a" and e="b",
                ' which joins to "ab".
                openHash = InStr(1, inpString, "<#", CompareMethod.Binary)  'search from left of string
                closeHash = InStr(openHash + 2, inpString, "#>", CompareMethod.Binary)
                If openHash > 0 And closeHash > 0 Then
                    s = Microsoft.VisualBasic.Left(inpString, openHash - 1)
                    e = Microsoft.VisualBasic.Mid(inpString, closeHash + 2)
                    inpString = s & e
                Else
                    Exit Do
                End If
            Loop
        End If

        Return inpString
    End Function

    ''' <summary>
    ''' Renders page startPageIdx (zero-based) of the DMF file onto imageDC. It returns False only
    ''' when the DMF file cannot be opened; otherwise the result stays True whatever the later reads
    ''' do.
    ''' </summary>
    Public Function DMF2DC_ConvertDMFfile(ByVal dmfFileName As String, ByVal imageDC As IntPtr, ByVal startPageIdx As Integer, ByVal fontResPath_AFP As String, ByVal imageResPath As String, ByVal dcDPI As Integer, Optional ByVal hideBlankVars As Boolean = True, Optional ByVal paperHeightInches As Double = 11) As Boolean
        DMF2DC_ConvertDMFfile = True
        DMF2DC_OutDC = imageDC
        DMF2DC_OutDPI = dcDPI
        ' The whole DC is cleared to white before anything is drawn, so each call starts from a
        ' blank page.
        hDC_Clear(imageDC, RGB(255, 255, 255))
        DMF2DC_OutHideBlankVars = hideBlankVars

        ' Resources are loaded before the DMF file is opened so the font and image tables are
        ' ready for DMF2DC_BeginPage and DMF2DC_ConvertPage.
        DMF2DC_LoadResources_DMF(dmfFileName, fontResPath_AFP, imageResPath)

        Dim fNum As Long
        Dim fOpen_OK As Boolean
        fOpen_OK = FileNum_OpenBINARY_ReadOnly(dmfFileName, fNum)
        If Not fOpen_OK Then Return False
        Dim fileSize As Long = FileNum_GetFileSize(fNum)

        ' The caller's paperHeightInches is replaced here: a highest Y of 12.5 gives 14 and a
        ' highest Y of 10 gives 11.
        Dim highestY As Double = 11
        DMFfile_GetHighestYvalue(dmfFileName, highestY, fNum)
        If highestY > 11 Then
            paperHeightInches = 14
        Else
            paperHeightInches = 11
        End If

        Dim numPages, pageCount As Integer
        Dim pageOffsetArr(0) As Long
        Dim pageWidthIn As Double = 8.5
        Dim pageHeightIn As Double = 11
        Dim charsPerInchArr(0) As Integer
        ' Supplies the byte offset of each page in pageOffsetArr and the page count in numPages,
        ' both of which bound the slice converted below.
        fOpen_OK = DMFfile_ReadHeaderInfo(dmfFileName, pageCount, pageOffsetArr, charsPerInchArr, numPages, fNum)
        Dim paperWidth, paperHeight As Double
        paperWidth = 8.5
        paperHeight = paperHeightInches
        ' Images are drawn before the page's commands so that text and lines land on top of them.
        fOpen_OK = DMF2DC_BeginPage(startPageIdx)

        Dim pageEndOffset As Long
        ' The last page runs to the end of the file, and any other page ends one byte before the
        ' next page's offset. With offsets {0, 500} and page 0 of 2, the slice is bytes 0 to 499.
        If startPageIdx = (numPages - 1) Then
            pageEndOffset = fileSize - 1
        Else
            pageEndOffset = pageOffsetArr(startPageIdx + 1) - 1
        End If

        DMF2DC_ConvertPage(dmfFileName, fNum, pageOffsetArr(startPageIdx), pageEndOffset)

        FileNum_Close(fNum)
    End Function

    ''' <summary>
    ''' Draws every image whose 1-based imgPageNum matches the zero-based dmfPageIndex plus one. The
    ''' size in inches is pixels divided by DPI, so 600 pixels at 300 DPI gives 2 inches.
    ''' </summary>
    Private Function DMF2DC_BeginPage(ByVal dmfPageIndex As Integer) As Boolean
        Dim i As Integer
        For i = 0 To DMF2DC_ImageCount - 1
            If DMF2DC_Images(i).imgPageNum = dmfPageIndex + 1 Then
                Dim imgWidthInches As Double = DMF2DC_Images(i).imgWidth / DMF2DC_Images(i).imgDPIx
                Dim imgHeightInches As Double = DMF2DC_Images(i).imgHeight / DMF2DC_Images(i).imgDPIy
                DMF2DC_Output_Image(DMF2DC_Images(i).imgFileName, DMF2DC_Images(i).imgFileName, DMF2DC_Images(i).imgX, DMF2DC_Images(i).imgY, imgWidthInches, imgHeightInches, DMF2DC_Images(i).pdfImageID, DMF2DC_Images(i).imgBPP)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' The count is stored before the guard, so a count of zero or less leaves the substitution
    ''' loops empty. varNames and varVals must each hold at least varCount entries.
    ''' </summary>
    Private Sub DMF2DC_LoadVariables(ByRef varNames() As String, ByRef varVals() As String, ByVal varCount As Integer)
        DMF2DC_RepVarCount = varCount
        If varCount < 1 Then Exit Sub
        ReDim DMF2DC_RepVars(DMF2DC_RepVarCount - 1)
        Dim i As Integer
        For i = 0 To DMF2DC_RepVarCount - 1
            DMF2DC_RepVars(i).VarName = varNames(i)
            DMF2DC_RepVars(i).varValue = varVals(i)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the image and font tables for dmfFileName and creates a new clsVELVODOR object.
    ''' Images are read from the graphics list, and fonts from the font list through
    ''' DMF2DC_GetFont_AFP_SuperNew.
    ''' </summary>
    Private Function DMF2DC_LoadResources_DMF(ByVal dmfFileName As String, ByVal fontResourcesPath_AFP As String, ByVal imageResourcesPath_Local As String) As Boolean
        DMF2DC_FontCount = 0
        DMF2DC_ImageCount = 0

        DMF2DC_FontsPath_AFP = fontResourcesPath_AFP
        '-=+=- Load Page Font numbers and char widths (from filenames in VELVODOR '.LIB' resource file
        DMF2DC_JDXobj = New clsVELVODOR
        Dim fontFilesArray(0) As String
        Dim fontFilesCount As Integer = 0
        Dim gfxFilesArray(0) As String
        Dim gfxFilesCount As Integer = 0

        Dim FontListFile As String = ""
        Dim GraphicsListFile As String = ""
        ' The list file names replace the last four characters of the DMF name, so "C:\x\DOC.DMF"
        ' gives "C:\x\DOC_Fonts.LST" and "C:\x\DOC_Graphics.LST".
        FontListFile = Microsoft.VisualBasic.Left(dmfFileName, Microsoft.VisualBasic.Len(dmfFileName) - 4) & "_Fonts.LST"
        GraphicsListFile = Microsoft.VisualBasic.Left(dmfFileName, Microsoft.VisualBasic.Len(dmfFileName) - 4) & "_Graphics.LST"
        DMFfile_ReadListFile(FontListFile, fontFilesArray, fontFilesCount)
        DMFfile_ReadListFile(GraphicsListFile, gfxFilesArray, gfxFilesCount)

        ' The clsVELVODOR object receives the font list before the loop below trims and
        ' upper-cases its entries.
        DMF2DC_JDXobj.VELVODOR_SetPageFontNumArray(fontFilesArray, DMF2DC_FontsPath_AFP)

        Dim i As Integer
        Dim gTemp1$ = "", imageFileLocal As String = "", imageResPath As String = "", imageRelPath As String = ""

        '-=+=- Read Graphics List File and get info for all images referenced
        ReDim DMF2DC_Fonts(0)

        Dim graphicsPath As String = ""

        If Microsoft.VisualBasic.Right(imageFileLocal, 1) <> "\" Then imageResourcesPath_Local &= "\"
        Dim imagePos_X, imagePos_Y As Double
        Dim gfxPageNum As Integer
        Dim Img_Width, Img_Height, Img_BitsPerPixel_PixelFormat, Img_DPIx, Img_DPIy As Integer
        Dim fHandleB As Long
        Dim F_open_OK As Boolean
        Dim tiffFirstIFDpos As Integer
        Dim i1, i2 As Integer
        Dim tiffImagelocations_Offset(), tiffImageByteCounts() As Long
        Dim jpg_BitsPerComponent, i3, i4 As Integer


        ' Each graphics list line is trimmed and upper-cased, and ".IPI" names are redirected to
        ' ".TIF". Only ".JPG" and ".TIF" files that open successfully get a table entry, and every
        ' other line is skipped silently.
        For i = 0 To gfxFilesCount - 1
            gfxFilesArray(i) = UCase$(Trim$(gfxFilesArray(i)))
            If gfxFilesArray(i) <> "" Then
                gfxFilesArray(i) = Replace$(gfxFilesArray(i), ".IPI", ".TIF", 1, -1, CompareMethod.Text)

                ' Splits the list line into position, relative file path and page number. The path
                ' is appended to the image resource folder to form the file name.
                DMF_GraphicsListLine_GetInfo(gfxFilesArray(i), imagePos_X, imagePos_Y, imageRelPath, gfxPageNum)
                imageFileLocal = imageResourcesPath_Local & imageRelPath

                'get image filetype
                If UCase$(Microsoft.VisualBasic.Right(imageFileLocal, 4)) = ".JPG" Or UCase$(Microsoft.VisualBasic.Right(imageFileLocal, 4)) = ".TIF" Then
                    'get image fileInfo
                    imageResPath = imageResourcesPath_Local
                    If Microsoft.VisualBasic.Right(imageResPath, 1) <> "\" Then imageResPath &= "\"
                    imageResPath &= imageRelPath
                    F_open_OK = FileNum_OpenBINARY_ReadOnly(imageResPath, fHandleB)
                    If F_open_OK Then
                        If UCase$(Microsoft.VisualBasic.Right(imageFileLocal, 4)) = ".JPG" Then
                            JPGread_GetImageInfo(imageResPath, Img_Width, Img_Height, Img_DPIx, Img_DPIy, Img_BitsPerPixel_PixelFormat, jpg_BitsPerComponent, 0, False, 1, fHandleB)
                        ElseIf UCase$(Microsoft.VisualBasic.Right(imageFileLocal, 4)) = ".TIF" Then
                            ' For a TIFF, the offset of the first page's directory is found first,
                            ' and the width, height, DPI and bits per pixel are then read from
                            ' that directory.
                            ReDim tiffImagelocations_Offset(0)
                            ReDim tiffImageByteCounts(0)
                            Dim ttile(0) As Integer
                            '-=+=- Read TIFF metadata header info
                            TIFread_GetImageOffsetArray(imageResPath, tiffImagelocations_Offset, tiffFirstIFDpos, 1, fHandleB)  'get first page's offset
                            TIFread_GetImageInfo(imageResPath, tiffImagelocations_Offset(0), Img_Width, Img_Height, Img_DPIx, Img_DPIy, Img_BitsPerPixel_PixelFormat, "", fHandleB)
                            TIFread_GetImageDataPositions(imageResPath, tiffImagelocations_Offset(0), tiffImageByteCounts, ttile, i1, i2, fHandleB)
                            TIFread_GetImageCCITTflags(imageResPath, tiffImagelocations_Offset(0), i3, i4, fHandleB)
                        End If
                        ' The image file is closed before the entry is stored, so the table keeps
                        ' only metadata and the file name.
                        FileNum_Close(fHandleB)

                        'store image info
                        ReDim Preserve DMF2DC_Images(DMF2DC_ImageCount)
                        DMF2DC_Images(DMF2DC_ImageCount).imgFileName = imageResPath
                        DMF2DC_Images(DMF2DC_ImageCount).imgBPC = jpg_BitsPerComponent
                        DMF2DC_Images(DMF2DC_ImageCount).imgBPP = Img_BitsPerPixel_PixelFormat
                        DMF2DC_Images(DMF2DC_ImageCount).imgDPIx = Img_DPIx
                        DMF2DC_Images(DMF2DC_ImageCount).imgDPIy = Img_DPIy
                        DMF2DC_Images(DMF2DC_ImageCount).imgHeight = Img_Height
                        DMF2DC_Images(DMF2DC_ImageCount).imgWidth = Img_Width
                        DMF2DC_Images(DMF2DC_ImageCount).dmfImageIndex = i
                        DMF2DC_Images(DMF2DC_ImageCount).dmfFullGfxListLine = gfxFilesArray(i)
                        ' The ID uses the list line index i rather than DMF2DC_ImageCount, so IDs
                        ' keep their list position even when earlier lines were skipped.
                        DMF2DC_Images(DMF2DC_ImageCount).pdfImageID = "I" & i
                        DMF2DC_Images(DMF2DC_ImageCount).imgPageNum = gfxPageNum
                        DMF2DC_Images(DMF2DC_ImageCount).imgX = imagePos_X
                        DMF2DC_Images(DMF2DC_ImageCount).imgY = imagePos_Y
                        DMF2DC_ImageCount += 1
                    End If
                End If
            End If
        Next i
        gTemp1$ = ""


        '-=+=- Read Font List File and get info for all fonts referenced
        gTemp1$ = ""
        ' Loads each non-blank, upper-cased font list entry into the font table in list order.
        ' DMF2DC_ConvertPage later indexes this table by font number, so the order matters.
        For i = 0 To fontFilesCount - 1
            fontFilesArray(i) = UCase$(Trim$(fontFilesArray(i)))
            If fontFilesArray(i) <> "" Then
                ' The slot is taken before the loader runs because DMF2DC_GetFont_AFP_SuperNew
                ' appends a newly loaded font at this same index; the ReDim and assignments below
                ' then rewrite that slot. A name already in the table comes back from the cache
                ' without being appended, so it gains a second row here, and a font whose code
                ' page or character set is not found is stored with an empty AFPfont.
                Dim fontSlot As Integer = DMF2DC_FontCount
                Dim loadedAFP As AFPfont = Nothing
                DMF2DC_GetFont_AFP_SuperNew("", fontFilesArray(i), "", "", DMF2DC_FontsPath_AFP, loadedAFP, DMF2DC_FontsPath_AFP, True)
                ReDim Preserve DMF2DC_Fonts(fontSlot)
                DMF2DC_Fonts(fontSlot).dmfFontName = fontFilesArray(i)
                DMF2DC_Fonts(fontSlot).fontAFP = loadedAFP
                DMF2DC_FontCount = fontSlot + 1
            End If
        Next i

    End Function

    ''' <summary>
    ''' Draws one paragraph at (paraX, paraY + relativeY) in inches. It returns the wrapped line
    ''' count times wrapLineSpacing, so 3 lines at 0.1667 inches return about 0.5, and single-line
    ''' calls with spacing 0 return 0. paraColorOnOff and paraDMFfontName are ByRef and pass on to
    ''' the caller any colour or font change made inside the text.
    ''' </summary>
    Private Function DMF2DC_Output_WrapText(ByVal paraText As String, ByVal paraX As Double, ByVal paraY As Double, ByVal justStyle As String, ByVal justWidth As Double, ByVal wrapLineSpacing As Double, ByRef paraColorOnOff As Boolean, ByRef paraDMFfontName As String, ByVal singleLine As Boolean, ByVal paraFirstIndent As Double, ByRef retDMFfontNum As Integer, Optional ByVal relativeY As Double = 0) As Double
        'get the text width based on the number of characters after word wrapping to the line
        DMF2DC_Output_WrapText_ReplaceVars_SB(paraText)
        ' Turns escaped quotes (\") into plain quotes before wrapping, so the backslash is neither
        ' drawn nor measured.
        paraText = Replace$(paraText, "\" & Chr(34), Chr(34))
        If paraColorOnOff Then paraColorOnOff = paraColorOnOff   'nulls the yellow highlight of modual vars in VB IDE

        If singleLine = True Then
            ' The no-break bangcode pair keeps the whole text on one wrapped line.
            paraText = "!NB=ON!" & paraText & "!NB=OFF!"
        End If

        ' Prefixing the paragraph's font bangcode makes the wrapper measure the first word in that
        ' font rather than the one left by a previous call.
        paraText = "!F=" & paraDMFfontName & "!" & paraText
        paraY += relativeY

        Dim sLen As Integer
        Dim wrapLinePos(0) As Double
        Dim wrapLines(0) As String
        Dim wrapWdth(0) As Double
        Dim sLineSpace As Double
        ' Multi-line text gets 100 line slots, all justWidth wide, while single-line text gets one
        ' slot.
        If Not singleLine Then
            ReDim wrapWdth(99)
            For sLen = 0 To wrapWdth.Length - 1
                wrapWdth(sLen) = justWidth
            Next
        Else
            wrapWdth(0) = justWidth
        End If

        ' Only the first line is narrowed by the indent: a width of 6 with an indent of 0.5 leaves
        ' 5.5, and a negative indent widens the line.
        wrapWdth(0) = wrapWdth(0) - paraFirstIndent

        Dim JDXwrapStruct As clsVELVODOR.VELVODOR_WrapBlock = Nothing

        ' The 300 passed here matches PDFhRes in DMF2DC_Output_WrapText_JDXtoDC, which divides
        ' these pixel widths by 300 to get inches.
        DMF2DC_JDXobj.VELVODOR_PresTextToJDXwrap(paraText, 300, JDXwrapStruct, wrapWdth, wrapWdth.Length, wrapLinePos, wrapLines, 0)
        sLineSpace = JDXwrapStruct.wrapLineCount * wrapLineSpacing

        'Output the wrapped text
        DMF2DC_Output_WrapText_JDXtoDC(JDXwrapStruct, paraX, paraY, justStyle, justWidth, wrapLineSpacing, paraColorOnOff, paraDMFfontName, singleLine, paraFirstIndent, False)

        Return sLineSpace
    End Function

    ''' <summary>
    ''' Walks the wrap block line by line and word by word. It applies bangcodes for font, colour
    ''' and underline, draws each character of ordinary text with DMF2DC_DrawText_Raster_DrawChar,
    ''' and moves down wrapLineSpacing inches per line. The x position for characters (newX2)
    ''' advances inside DrawChar, while currX2 advances by each word's measured width.
    ''' </summary>
    Private Sub DMF2DC_Output_WrapText_JDXtoDC(ByRef x2aWrapBlock As clsVELVODOR.VELVODOR_WrapBlock, ByVal paraX As Double, ByVal paraY As Double, ByVal justStyle As String, ByVal justWidth As Double, ByVal wrapLineSpacing As Double, ByRef paraColorOnOff As Boolean, ByRef paraDMFfontName As String, ByVal singleLine As Boolean, ByVal paraFirstIndent As Double, ByVal disableWrite As Boolean)

        Dim paraStartX, paraStartY As Double
        paraStartX = paraX
        paraStartY = paraY

        Dim wordNum, LineNum, wordPartNum As Integer

        Dim PDFhRes As Integer = 300  'hUnits of AFP image. (Usually dpiX of the AFP font)
        Dim PDFvRes As Integer = 72
        Dim PDFlineSpaceInInches As Double = wrapLineSpacing
        Dim lineWidth As Double = 0
        Dim xPos_in, yPos_In As Double
        xPos_in = paraX : yPos_In = paraY


        Dim currYvj, currX1, currX2, newX2 As Double
        currYvj = yPos_In
        currX1 = xPos_in
        currX2 = xPos_in
        newX2 = xPos_in
        Dim adjWrapWidth As Double = justWidth
        Dim currString As String = ""
        Dim fontName As String = ""
        ' fontName is still empty here, so this gives 0. The real size comes from the default font
        ' bangcode resolved below.
        Dim currFontSize As Single = Val(Mid$(fontName, 5, 2))

        Dim currColorOnOff As Boolean = paraColorOnOff
        Dim currRed As Integer = 255
        Dim currGreen As Integer = 255
        Dim currBlue As Integer = 255

        If DMF2DC_OutPgHeightIn = 11 Then    'default portrait (8.5" x 11")
        End If


        'boolean for Underline
        Dim underLineOnOrOff As Boolean = False
        Dim UL_startX As Double = -1

        Dim currLineText As String = ""
        Dim lineFontSizePx As Single = 0
        Dim currLineWidth As Double = 0

        ' "!0!" takes the numeric path of DMF2DC_Output_GetBangCodeInfo_Font, which resolves font
        ' number 0 through the clsVELVODOR object. fontName is used only for measuring, while
        ' characters are drawn in paraDMFfontName.
        DMF2DC_Output_GetBangCodeInfo_Font("!0!", fontName, currFontSize)

        'get the line width 
        Dim cLW As Double = DMF2DC_JDXobj.VELVODOR_WrapSimpleText_GetPartWidth(" ", fontName, 0, -1, PDFhRes, False, 0) / PDFhRes
        Dim currWord As String
        currWord = ""

        'outputs the text
        For LineNum = 0 To x2aWrapBlock.wrapLineCount - 1
            If x2aWrapBlock.wrapLines(LineNum).wrapWordCount > 0 Then
                If x2aWrapBlock.wrapLines(LineNum).wrapLineWidth_Pixels > 0 Then
                    ' The wrapper reports widths in 300-per-inch units, so 600 becomes 2 inches.
                    lineWidth = x2aWrapBlock.wrapLines(LineNum).wrapLineWidth_Pixels / PDFhRes

                    'evaluate just direction
                    Select Case UCase$(Microsoft.VisualBasic.Left(justStyle, 1))
                        Case "L" : currX1 = xPos_in   'nothing changes
                        Case "R" : currX1 = adjWrapWidth - lineWidth + xPos_in   'changes currX
                        Case "C" : currX1 = adjWrapWidth / 2 - (lineWidth / 2) + xPos_in
                        Case "J", "F" : currX1 = paraX   'nothing changes
                    End Select

                    ' Both branches shift the first line by paraFirstIndent, so a negative indent
                    ' starts it to the left of the others.
                    If LineNum = 0 Then
                        If justStyle = "R" And paraFirstIndent < 0.0 Then
                            currX2 = currX1 + paraFirstIndent
                            adjWrapWidth = justWidth - paraFirstIndent
                        Else
                            currX2 = currX1 + paraFirstIndent
                            adjWrapWidth = justWidth - paraFirstIndent
                        End If
                    Else
                        currX2 = currX1
                        adjWrapWidth = justWidth
                    End If

                    For wordNum = 0 To x2aWrapBlock.wrapLines(LineNum).wrapWordCount - 1
                        newX2 = currX2

                        ' Tabs and spaces draw nothing. The gap they leave comes only from the
                        ' currX2 advance after the word, which also restarts newX2 for the next
                        ' word.
                        If x2aWrapBlock.wrapLines(LineNum).wrapWords(wordNum).wordIsTab Then
                        ElseIf x2aWrapBlock.wrapLines(LineNum).wrapWords(wordNum).wordIsSpace Then
                        Else
                            newX2 = currX2

                            'handle bangcodes
                            For wordPartNum = 0 To x2aWrapBlock.wrapLines(LineNum).wrapWords(wordNum).wordPartCount - 1

                                ' A non-empty result is the bangcode's letter code. Bangcode parts
                                ' draw nothing and do not move newX2.
                                currString = DMF2DC_JDXobj.VELVODOR_String_IsBangCode(x2aWrapBlock.wrapLines(LineNum).wrapWords(wordNum).wordParts(wordPartNum), 1)
                                currLineWidth = 0.0

                                If currString <> "" Then
                                    currLineWidth = 0.0
                                    Select Case currString
                                        Case "F" : DMF2DC_Output_GetBangCodeInfo_Font(x2aWrapBlock.wrapLines(LineNum).wrapWords(wordNum).wordParts(wordPartNum), fontName, currFontSize)
                                            ' paraDMFfontName is ByRef, so a font change inside
                                            ' the text also changes the caller's current font for
                                            ' later DMF commands.
                                            paraDMFfontName = fontName
                                        Case "C" : DMF2DC_Output_GetBangCodeInfo_ColorOnOff(x2aWrapBlock.wrapLines(LineNum).wrapWords(wordNum).wordParts(wordPartNum), currColorOnOff)
                                        Case "U" : DMF2DC_Output_GetBangCodeInfo_Underline(x2aWrapBlock.wrapLines(LineNum).wrapWords(wordNum).wordParts(wordPartNum), underLineOnOrOff)
                                            'If UL is turned ON, then save off the current X postion as the starting X positon for underline then continue
                                            'if UL is turned OFF, the draw the line from the saved starting x postion to the current x position then reset the UL variables
                                            If underLineOnOrOff = True Then
                                                UL_startX = newX2
                                            Else
                                                ' currRed, currGreen and currBlue stay 255
                                                ' throughout, so colour-on underlines and text are
                                                ' drawn white. DrawChar then switches its background
                                                ' to grey.
                                                If currColorOnOff = True Then
                                                    hDC_DrawRect(DMF2DC_OutDC, CInt(UL_startX * DMF2DC_OutDPI), CInt(currYvj * DMF2DC_OutDPI), CInt(newX2 * DMF2DC_OutDPI), CInt((currYvj + (currFontSize / 16)) * DMF2DC_OutDPI), RGB(currRed, currGreen, currBlue), False)
                                                Else 'default to black 
                                                    hDC_DrawRect(DMF2DC_OutDC, CInt(UL_startX * DMF2DC_OutDPI), CInt(currYvj * DMF2DC_OutDPI), CInt(newX2 * DMF2DC_OutDPI), CInt((currYvj + (currFontSize / 16)) * DMF2DC_OutDPI), RGB(0, 0, 0), False)
                                                End If
                                                UL_startX = -1
                                            End If
                                        Case "NB" : 'disable writes (gets the word width with bangcodes)
                                    End Select
                                Else
                                    currLineWidth = DMF2DC_JDXobj.VELVODOR_WrapSimpleText_GetPartWidth(x2aWrapBlock.wrapLines(LineNum).wrapWords(wordNum).wordParts(wordPartNum), fontName, 0, -1, PDFhRes, False, 0) / PDFhRes

                                    'Output character by character
                                    Dim tmpString As String = x2aWrapBlock.wrapLines(LineNum).wrapWords(wordNum).wordParts(wordPartNum)
                                    ' Each character is drawn by its Asc code. The file number of
                                    ' -1 makes DrawChar open and close the character-set file for
                                    ' every character.
                                    For currChar As Integer = 1 To tmpString.Length
                                        If Not currColorOnOff Then   'if not colored text - draw black
                                            DMF2DC_DrawText_Raster_DrawChar(paraDMFfontName, -1, Asc(Mid$(tmpString, currChar, 1)), newX2, currYvj, RGB(0, 0, 0))
                                        Else    'draw in the current color
                                            DMF2DC_DrawText_Raster_DrawChar(paraDMFfontName, -1, Asc(Mid$(tmpString, currChar, 1)), newX2, currYvj, RGB(currRed, currGreen, currBlue))
                                        End If
                                    Next currChar
                                End If
                            Next wordPartNum
                        End If
                        ' Every word, including tabs and spaces, moves currX2 by its measured
                        ' width. newX2 restarts from this value for the next word, so any gap
                        ' between drawn advances and measured widths does not carry across words.
                        currX2 += (x2aWrapBlock.wrapLines(LineNum).wrapWords(wordNum).wordWidth_Pixels / PDFhRes)
                    Next wordNum

                    currLineText = ""
                    'make sure to reset Underline to false at the end of line
                    If underLineOnOrOff = True Then
                        underLineOnOrOff = False

                        If currColorOnOff = True Then
                            hDC_DrawRect(DMF2DC_OutDC, CInt(UL_startX * DMF2DC_OutDPI), CInt(currYvj * DMF2DC_OutDPI), CInt(newX2 * DMF2DC_OutDPI), CInt((currYvj + (currFontSize / 16)) * DMF2DC_OutDPI), RGB(currRed, currGreen, currBlue), False)
                        Else 'default to black 
                            hDC_DrawRect(DMF2DC_OutDC, CInt(UL_startX * DMF2DC_OutDPI), CInt(currYvj * DMF2DC_OutDPI), CInt(newX2 * DMF2DC_OutDPI), CInt((currYvj + (currFontSize / 16)) * DMF2DC_OutDPI), RGB(0, 0, 0), False)
                        End If
                    End If
                End If
            Else
                'No content on line
            End If

            ' Empty lines also advance the position. With a spacing of 0, as single-line callers
            ' pass, every line shares the same Y.
            currYvj += wrapLineSpacing
        Next LineNum

        'restore paraColorOnOff
        paraColorOnOff = currColorOnOff
    End Sub

    ''' <summary>
    ''' Sums CharWidths from the named font's PDF metrics, indexed by each character's Asc code, and
    ''' divides by 72. A total of 144 gives 2 inches. The font name must match exactly, and an
    ''' unknown name returns 0.
    ''' </summary>
    Public Function DMF2DC_GetTextWidth_PDF_Inches(ByVal txtString As String, ByRef txtFontName As String, ByVal txtIntercharacterAdjustment As Integer, ByVal txtVarSpaceInc As Integer, ByVal txtAFPpageDPIx As Integer, Optional ByVal dropLastCharCspace As Boolean = False, Optional ByRef retLastCharCspace As Integer = 0) As Double
        'figures the width of a string in inches from the font's char width table
        Dim pdfF As New PDFfont
        Dim f As Integer
        Dim fontFound As Boolean = False
        For f = 0 To DMF2DC_FontCount - 1
            If DMF2DC_Fonts(f).dmfFontName = txtFontName Then
                pdfF = DMF2DC_Fonts(f).fontPDF
                fontFound = True
                Exit For
            End If
        Next

        If fontFound = False Then
            Return 0.0
        End If

        Dim txtWidth As Double = 0.0
        Dim sLen As Integer = Len(txtString)
        Dim charWidth As Double = 0.0
        Dim i As Integer
        Dim charval As Integer

        For i = 1 To sLen
            charval = Asc(Mid$(txtString, i, 1))
            charWidth = pdfF.CharWidths(charval)
            txtWidth += charWidth
        Next i

        Return (txtWidth / 72.0)

    End Function

    ''' <summary>
    ''' Any bangcode containing "on" in any case turns underline on, and every other bangcode turns
    ''' it off.
    ''' </summary>
    Private Sub DMF2DC_Output_GetBangCodeInfo_Underline(ByVal bangStr As String, ByRef retULstate As Boolean)
        'called by DMF2DC_Output_WrapText_JDXtoDC()   - gets Underline on or off state for bangcode string

        Dim i As Integer

        i = InStr(1, bangStr, "on", CompareMethod.Text)   'bangcode string
        If i Then
            retULstate = True
        Else
            retULstate = False
        End If

    End Sub

    ''' <summary>
    ''' Uses the same rule as the underline reader: "on" anywhere in the bangcode, in any case,
    ''' means colour on.
    ''' </summary>
    Private Sub DMF2DC_Output_GetBangCodeInfo_ColorOnOff(ByVal bangStr As String, ByRef retColorState As Boolean)
        'called by DMF2DC_Output_WrapText_JDXtoDC() - gets color highlight on/off status from input !C!...!C! bangcode string
        Dim i As Integer
        i = InStr(1, bangStr, "on", CompareMethod.Text)   'bangcode string
        If i Then
            retColorState = True
        Else
            retColorState = False
        End If
    End Sub

    ''' <summary>
    ''' Returns the font name and a size read from the name. "!F=NAME!" yields "NAME". Any other
    ''' bangcode is treated as a one-character font number: digits are read with Val ("!3!" gives 3)
    ''' and letters count from 10 ("!B!" gives 66-65+10 = 11). That number is resolved to a name by
    ''' the clsVELVODOR object.
    ''' </summary>
    Private Sub DMF2DC_Output_GetBangCodeInfo_Font(ByVal bangStr As String, ByRef retFontName As String, ByRef retFontSize As Single)
        'called by DMF2DC_Output_WrapText_JDXtoDC() - gets the font name from the input !F! bangcode string

        bangStr = UCase$(bangStr)
        If Microsoft.VisualBasic.Left(bangStr, 3) = "!F=" Then   'single bangcode
            'dmf & resource library font names are stored in the bangcodes themselves and called up here
            retFontName = Mid$(bangStr, 4)
            If Microsoft.VisualBasic.Right(retFontName, 1) = "!" Then retFontName = Microsoft.VisualBasic.Left(retFontName, Microsoft.VisualBasic.Len(retFontName) - 1)
        Else 'assumes old font name default of 0 through Z converted to numeric index 
            Dim fNum As Integer = 0
            bangStr = Replace(bangStr, "!", "")
            If Asc(bangStr) < 65 Then
                fNum = Val(bangStr)
            Else
                fNum = Asc(bangStr) - 65 + 10
            End If
            retFontName = DMF2DC_JDXobj.VELVODOR_GetFontNameFromNum(fNum)
        End If

        ' The size is the value of characters 5 and 6 of the name, so a name with "12" in those
        ' places gives 12, and non-digits give 0.
        retFontSize = Val(Mid$(retFontName, 5, 2))
    End Sub

    ''' <summary>
    ''' Copies each character's Asc code into one byte. An empty string still gets a one-element
    ''' array, but retNumBytes reports 0.
    ''' </summary>
    Private Sub ArrayB_FromString(ByRef inpString As String, ByRef retByteArray() As Byte, ByRef retNumBytes As Integer)
        retNumBytes = inpString.Length
        If retNumBytes = 0 Then
            ReDim retByteArray(0)
        Else
            ReDim retByteArray(retNumBytes - 1)
            Dim i As Integer
            For i = 1 To retNumBytes
                retByteArray(i - 1) = Asc(Mid$(inpString, i, 1))
            Next i
        End If
    End Sub


    ''' <summary>
    ''' Interprets the DMF commands from dmfPageOffset through stopOffset, keeping the current
    ''' position, font, colour and justification between commands. Each command is read and then
    ''' skipped by its fieldSize, so the loop relies on every fieldSize being positive to reach
    ''' stopOffset.
    ''' </summary>
    Private Sub DMF2DC_ConvertPage(ByVal dmfFileName As String, ByVal dmfFnum As Long, ByVal dmfPageOffset As Long, ByVal stopOffset As Long)
        Dim fieldSize, fieldType As Integer, fieldBytes(0) As Byte, fieldBytesCount As Integer

        fieldBytesCount = 0
        Dim fOffset As Long = dmfPageOffset

        Dim xPos As Double = 0.0
        Dim yPos As Double = 0.0
        Dim ySpace As Double = 0.0
        Dim xStartPos As Integer = 0
        Dim justCode As String = ""
        Dim miscType As Integer = 0
        Dim prevWidth As Double = 0.0
        Dim prevHeight As Double = 0.0
        Dim currFontName As String = ""
        Dim colorIsOn As Boolean = False
        Dim justification As String = ""
        Dim justMaxWidth As Double = 0.0
        Dim justLineSpace As Double = 0.0
        Dim fontNum As Integer = 0
        Dim textString As String = ""
        Dim firstIndent As Double = 0.0
        Dim lineRPrevY As Double = 0.0
        Dim drawingFrame As Boolean = False
        Dim reptCount As Integer = 0
        Dim xStartPos_Boxes As Double = 0.0
        Dim yPos_boxes As Double = 0.0
        Dim lastTextHeight As Double = 0.0
        Dim framePosX, framePosY As Double
        Dim wordWrapMaxLines As Integer
        Dim wordWrapWidth As Double
        Dim maxReptCount As Integer = 0

        'grab the first font from the font array loaded from the .LIB
        currFontName = DMF2DC_Fonts(0).dmfFontName

        Do While True
            If fOffset > stopOffset Then Exit Do
            DMFfile_ReadCommand(dmfFileName, fOffset, fieldSize, fieldType, fieldBytes, fieldBytesCount, dmfFnum)

            ' Type 19 carries a sub-type. Frame start and frame end both clear lineRPrevY, so
            ' overflow shifts from long wrapped text apply only up to the next frame boundary.
            If fieldType = 19 Then
                DMF_ReadCmd_Misc_GetMiscType(fieldBytes, fieldBytesCount, miscType)
                If miscType = 9 Then
                    'GRAPHIC BOX FRAME
                    DMFfile_FindFrameXY(dmfFileName, dmfFnum, fOffset + fieldSize, stopOffset, framePosX, framePosY)
                    drawingFrame = True
                    reptCount = 0
                    lineRPrevY = 0.0
                End If
                If miscType = 10 Then
                    'END GRAPHIC BOX FRAME
                    drawingFrame = False
                    reptCount = 0
                    lineRPrevY = 0.0
                    framePosX = 0
                    framePosY = 0
                End If
            End If

            Select Case fieldType
                Case 15 : DMF_ReadCmd_SetColor(fieldBytes, fieldBytesCount, colorIsOn, "")
                Case 12 : DMF_ReadCmd_SetFont(fieldBytes, fieldBytesCount, currFontName)
                ' xPos and yPos become the origin for every following text, line and box command;
                ' prevWidth holds the X and prevHeight the Y.
                Case 1  'Set Cell Position or  Set X/Y Position
                    DMF_ReadCmd_SetXY(fieldBytes, fieldBytesCount, xPos, yPos, xStartPos)
                    prevWidth = xPos
                    prevHeight = yPos
                    prevHeight = prevHeight

                Case 2, 5  'set text & set extended text
                    ' Merges the following font, colour and text commands into textString and sets
                    ' fieldSize to the total bytes merged, so the advance at the loop's end skips
                    ' past all of them.
                    DMF2DC_CombineCommands_SetText(dmfFileName, fOffset, stopOffset, fieldSize, dmfFnum, textString)

                    ' Set-text output is single-line, left-justified, with zero spacing, and wraps
                    ' to the rest of the page width from its X.
                    Dim wrapWidth As Double = DMF2DC_OutPgWidthIn - prevWidth
                    'The line below outputs the text to the page.
                    DMF2DC_Output_WrapText(textString, prevWidth, prevHeight, "L", wrapWidth, 0, colorIsOn, currFontName, True, 0, fontNum, relativeY:=lineRPrevY)
                    reptCount += 1
                    xStartPos_Boxes = prevWidth
                    yPos_boxes = prevHeight
                    lastTextHeight = justLineSpace
                Case 3, 4  'repeat justify codes
                    ' Justified and word-wrapped text always starts with colour off. The font
                    ' comes from the font table by the index in the justify code, following the
                    ' font list order.
                    colorIsOn = False
                    DMF_ReadCmd_RepJustify(fieldBytes, fieldBytesCount, justCode)
                    DMF_ReadTextStartCodes(justCode, justification, justMaxWidth, justLineSpace, fontNum, textString, firstIndent)
                    currFontName = DMF2DC_Fonts(fontNum).dmfFontName

                    DMF2DC_Output_WrapText(textString, prevWidth, prevHeight, justification, justMaxWidth, justLineSpace, colorIsOn, currFontName, True, firstIndent, fontNum, relativeY:=lineRPrevY)

                    reptCount += 1
                    xStartPos_Boxes = prevWidth
                    yPos_boxes = prevHeight
                    lastTextHeight = justLineSpace
                Case 6  'word wrap command
                    Dim wrapWidth As Double = 0.0
                    colorIsOn = False
                    DMF_ReadCmd_WordWrap(fieldBytes, fieldBytesCount, wordWrapMaxLines, wordWrapWidth, justCode)

                    DMF_ReadTextStartCodes(justCode, justification, justMaxWidth, justLineSpace, fontNum, textString, firstIndent)
                    currFontName = DMF2DC_Fonts(fontNum).dmfFontName

                    wrapWidth = DMF2DC_Output_WrapText(textString, prevWidth, prevHeight, justification, justMaxWidth, justLineSpace, colorIsOn, currFontName, False, firstIndent, fontNum, relativeY:=lineRPrevY)

                    ' Turns the returned height back into a line count. If it exceeds the
                    ' command's maximum, later text on the page moves down by the extra lines: 5
                    ' lines against a maximum of 3 at 0.15 inch spacing add 0.3 inch.
                    Dim iW As Integer = CInt(wrapWidth / justLineSpace)
                    If iW > wordWrapMaxLines Then
                        lineRPrevY += (justLineSpace * (iW - wordWrapMaxLines))
                    End If
                    reptCount += 1
                    xStartPos_Boxes = prevWidth
                    yPos_boxes = prevHeight
                    lastTextHeight = wrapWidth
                Case 9  'horizontal line repeat
                    ' The command's values are read into the shared xPos, yPos, xStartPos and
                    ' ySpace variables, which then serve as line length, width, repeat count and
                    ' repeat spacing.
                    DMF_ReadCmd_LineHRep(fieldBytes, fieldBytesCount, xPos, yPos, xStartPos, ySpace)
                    DMF2DC_Output_LineHRep(prevWidth, prevHeight, xPos, yPos, xStartPos, ySpace)
                Case 10  'vertical line repeat
                    DMF_ReadCmd_LineVRep(fieldBytes, fieldBytesCount, xPos, yPos, xStartPos, ySpace)
                    DMF2DC_Output_LineVRep(prevWidth, prevHeight, xPos, yPos, xStartPos, ySpace)

                Case 13  'draw box
                    ' The reader fills xPos, yPos, ySpace and xStartPos in this order, and
                    ' DMF2DC_Output_DrawBox reads them as box height, length, line width and fill
                    ' pattern.
                    DMF_ReadCmd_DrawBox(fieldBytes, fieldBytesCount, xPos, yPos, ySpace, xStartPos)
                    DMF2DC_Output_DrawBox(prevWidth, prevHeight, xPos, yPos, ySpace, xStartPos)
                Case 11  'draw box (with table codes, DBCS not supported)
                    DMF_ReadCmd_DrawBoxTbl(fieldBytes, fieldBytesCount, xPos, yPos, ySpace, xStartPos)
                    DMF2DC_Output_DrawBox(prevWidth, prevHeight, xPos, yPos, ySpace, xStartPos)
            End Select

            ' The advance uses fieldSize, which DMF2DC_CombineCommands_SetText may have enlarged
            ' to cover the commands it merged.
            fOffset += fieldSize
        Loop

    End Sub

    ''' <summary>
    ''' Starts with the text command at fOffset and appends following font changes as "!F=name!"
    ''' bangcodes and following text commands. On return fieldSize counts only bytes up to the last
    ''' merged text command. For [text 10][font 8][text 12][colour 6][XY], fieldSize becomes 30, and
    ''' the colour command is read again by DMF2DC_ConvertPage.
    ''' </summary>
    Private Sub DMF2DC_CombineCommands_SetText(ByVal dmfFileName As String, ByVal fOffset As Long, ByVal stopOffset As Long, ByRef fieldSize As Integer, ByVal dmfFnum As Long, ByRef paraText As String)
        'concatenate fragmented strings separated by font and color commands into a single line of text
        Dim fieldType As Integer

        Dim nextFieldSize As Integer = fieldSize
        Dim savedFieldSize As Integer = 0
        Dim fieldBytes(0) As Byte
        Dim fieldBytesCount As Integer = 0
        DMFfile_ReadCommand(dmfFileName, fOffset, fieldSize, fieldType, fieldBytes, fieldBytesCount, dmfFnum)
        DMF_ReadCmd_SetText(fieldBytes, fieldBytesCount, paraText)

        fOffset += fieldSize
        savedFieldSize += fieldSize

        'concatenate text
        Dim tmpString As String = ""
        Dim tmpFieldSizeCount As Integer = 0
        Dim tmpFontName As String = ""
        Dim tmpText As String = ""

        Do
            If fOffset > stopOffset Then Exit Do
            DMFfile_ReadCommand(dmfFileName, fOffset, fieldSize, fieldType, fieldBytes, fieldBytesCount, dmfFnum)

            'read command fields into fieldbyte arrays
            Select Case fieldType
                ' Font and colour commands are held in tmpString and tmpFieldSizeCount until a
                ' text command follows. This way a trailing font or colour command is neither
                ' merged nor skipped.
                Case 12 : DMF_ReadCmd_SetFont(fieldBytes, fieldBytesCount, tmpFontName)
                    tmpString &= "!F=" & tmpFontName & "!"
                    tmpFieldSizeCount += fieldSize
                ' A colour command between text pieces is absorbed without changing the caller's
                ' colour state.
                Case 15 : tmpFieldSizeCount += fieldSize
                Case 2 : DMF_ReadCmd_SetText(fieldBytes, fieldBytesCount, tmpText)
                    tmpString &= tmpText
                    tmpFieldSizeCount += fieldSize
                    'write existing tmpString to paraText
                    paraText &= tmpString
                    tmpString = ""
                    savedFieldSize += tmpFieldSizeCount
                    tmpFieldSizeCount = 0
                ' Any other command type ends the merge.
                Case Else : Exit Do
            End Select

            fOffset += fieldSize

        Loop
        fieldSize = savedFieldSize
        Return
    End Sub

    ''' <summary>
    ''' Draws the four edges as single lines: top and bottom lines boxLength long, left and right
    ''' lines boxHeight long, all boxLineWidth thick.
    ''' </summary>
    Private Sub DMF2DC_Output_DrawBox(ByVal paraX As Double, ByVal paraY As Double, ByVal boxHeight As Double, ByVal boxLength As Double, ByVal boxLineWidth As Double, ByVal boxFillPattern As Integer)
        Dim grayFill As Integer
        ' Fill patterns from 1 to 100 map inversely to a grey level, so 25 becomes 75 and then
        ' CInt(0.75*255) = 191.
        If boxFillPattern <= 100 And boxFillPattern > 0 Then
            boxFillPattern = 100 - boxFillPattern
            grayFill = CInt((boxFillPattern / 100) * 255)
            Dim G As Integer = grayFill
            Dim BL As Integer = grayFill

        End If

        DMF2DC_Output_LineHRep(paraX, paraY, boxLength, boxLineWidth, 1, 0) 'top
        DMF2DC_Output_LineHRep(paraX, paraY + boxHeight, boxLength, boxLineWidth, 1, 0) 'bottom
        DMF2DC_Output_LineVRep(paraX, paraY, boxHeight, boxLineWidth, 1, 0) ' left
        DMF2DC_Output_LineVRep(paraX + boxLength, paraY, boxHeight, boxLineWidth, 1, 0) 'right
    End Sub

    Private Sub DMF2DC_Output_Image(ByVal imageFileName As String, ByVal imagePDFfileName As String, ByVal paraX As Double, ByVal paraY As Double, ByVal imgWidth As Double, ByVal imgHeight As Double, ByVal pdfImageID As String, ByVal pdfImageBPP As Integer)
    End Sub


    ''' <summary>
    ''' Draws lineRepCount horizontal bars (a count of 0 is treated as 1), each lineLength by
    ''' lineWidth inches. Each copy starts lineLength plus lineRepInc to the right of the previous
    ''' one: from x=1 with length 2 and an increment of 0.5, the bars start at 1, 3.5 and 6.
    ''' </summary>
    Private Sub DMF2DC_Output_LineHRep(ByVal paraX As Double, ByVal paraY As Double, ByVal lineLength As Double, ByVal lineWidth As Double, ByVal lineRepCount As Integer, ByVal lineRepInc As Double)
        If lineRepCount = 0 Then lineRepCount = 1
        Dim reptCount As Integer
        For reptCount = 0 To lineRepCount - 1
            hDC_DrawRect(DMF2DC_OutDC, CInt(paraX * DMF2DC_OutDPI), CInt(paraY * DMF2DC_OutDPI), CInt((paraX + lineLength) * DMF2DC_OutDPI), CInt((paraY + lineWidth) * DMF2DC_OutDPI), RGB(0, 0, 0), False)

            paraX = paraX + lineRepInc + lineLength

        Next reptCount
    End Sub


    ''' <summary>
    ''' The vertical counterpart of DMF2DC_Output_LineHRep: each bar is lineWidth wide and
    ''' lineLength tall, and repeats step down by lineLength plus lineRepInc.
    ''' </summary>
    Private Sub DMF2DC_Output_LineVRep(ByVal paraX As Double, ByVal paraY As Double, ByVal lineLength As Double, ByVal lineWidth As Double, ByVal lineRepCount As Integer, ByVal lineRepInc As Double)
        If lineRepCount = 0 Then lineRepCount = 1
        Dim reptCount As Integer
        For reptCount = 0 To lineRepCount - 1
            hDC_DrawRect(DMF2DC_OutDC, CInt(paraX * DMF2DC_OutDPI), CInt(paraY * DMF2DC_OutDPI), CInt((paraX + lineWidth) * DMF2DC_OutDPI), CInt((paraY + lineLength) * DMF2DC_OutDPI), RGB(0, 0, 0), False)

            paraY = paraY + lineRepInc + lineLength

        Next
    End Sub

    Private Sub ArrayS_ShiftItemsRight(ByRef strArray() As String, ByVal strArrayItemCount As Integer, ByVal firstItemToShift As Integer)
        'strArrayItemCount' is actually the next highest # from the current (which is assumed to be empty) or what will become next the number of items in the array
        'SET AN EMPTY ELEMENT FOR THE firstItemToShift AFTER CALLING THIS PROCEDURE.  THIS CAN BE USED TO INCREASE THE ARRAY SIZE WITHOUT LOSING DATA!

        'ensures that the array has at least one element greater than the current number of stored array elements then,
        'shift all items right, from the last item to firstItemToshift.  set empty element at firstItemToShift after calling this procedure from the calling code
        Dim LB As Integer = 0  'lowerbound
        Dim UB As Integer = -1 'upperbound
        ' The error trap covers an array that was never allocated. In that case UB stays -1 below
        ' LB, which triggers the one-element ReDim.
        On Error Resume Next
        LB = LBound(strArray)
        UB = UBound(strArray)
        On Error GoTo 0

        If UB < LB Then ReDim strArray(0)

        ' The array grows by one only when the stored items already reach its upper bound. For
        ' {a,b,c} with a count of 3 and a first item of 1, the result is {a,"",b,c}.
        If strArrayItemCount - 1 + LB >= UB Then ReDim Preserve strArray(UB + 1) 'increase array's size by 1 (making room for an additional element at the top element), and preserve the existing data

        Dim i As Integer
        ' Copying from the top down moves every item before its slot is overwritten.
        For i = strArrayItemCount - 1 To firstItemToShift Step -1
            strArray(i + 1) = strArray(i)
        Next
        strArray(firstItemToShift) = ""
    End Sub

    Private Function ArrayS_FindItem(ByRef ArrayToSearch() As String, ByVal arrayItemCount As Integer, ByVal StringToFind As String) As Integer
        'Searches in an array of strings (case-sensitive) for a given string, if it is found then return the array element's index, if not return -1 
        Dim i As Integer
        Dim found As Integer = -1
        ' arrayItemCount must not exceed the array length. DMF2DC_GetFont_AFP_SuperNew passes the
        ' full length of gcgidArray.
        For i = 0 To arrayItemCount - 1
            If StrComp(ArrayToSearch(i), StringToFind, CompareMethod.Binary) = 0 Then
                found = i
                Exit For
            End If
        Next i
        Return found
    End Function

    ''' <summary>
    ''' Returns -1 when the array was never allocated, because the UBound error is ignored.
    ''' </summary>
    Private Function ArrayAFPchar_GetUBound(ByRef afpCharArray() As AFPchar) As Integer
        Dim UB As Integer = -1  'upperbound
        On Error Resume Next
        UB = UBound(afpCharArray)
        On Error GoTo 0
        Return UB
    End Function

    Private Function ArrayAFPfont_GetUBound(ByRef AFPfontArray() As AFPfont) As Integer
        Dim UB As Integer = -1  'upperbound
        ' An unallocated array is given one element but -1 is still returned, so the caller sees
        ' no items yet can assign to slot 0.
        If AFPfontArray Is Nothing Then
            ReDim AFPfontArray(0)
            Return -1
        End If
        On Error Resume Next
        UB = UBound(AFPfontArray)
        On Error GoTo 0
        Return UB
    End Function


    ''' <summary>
    ''' Returns an AFP font's metrics and raster offsets in retAFPfont and appends them to the font
    ''' table. A name already in the table, compared without regard to case, returns the stored copy
    ''' at once. The coded font resource, when found, names the code page and character set that are
    ''' used instead of the arguments. If either of those two resources cannot be found, the sub
    ''' exits, leaving retAFPfont unchanged and the table untouched.
    ''' </summary>
    Private Sub DMF2DC_GetFont_AFP_SuperNew(ByVal afpFileName As String, ByVal afpCodedFontName As String, ByVal afpCodePageName As String, ByVal afpCharSetName As String, ByVal afpFontsPath As String, ByRef retAFPfont As AFPfont, ByVal ExternalResourcePaths As String, Optional ByVal ignoreInteralResources As Boolean = False)
        'stores info about all fonts used in a document
        Dim c As Integer = 0
        For c = 0 To DMF2DC_FontCount - 1
            If UCase(DMF2DC_Fonts(c).dmfFontName) = UCase(afpCodedFontName) Then    'check if font has already been stored in array 
                retAFPfont = DMF2DC_Fonts(c).fontAFP
                Exit Sub
            End If
        Next

        Dim namePad As String
        namePad = Microsoft.VisualBasic.Space(8)
        Dim internalFontID As String
        ' The internal ID joins the three names, each followed by eight spaces.
        internalFontID = afpCodedFontName & namePad & afpCodePageName & namePad & afpCharSetName & namePad

        Dim codedFontID, cfcName, cfCodePageName, cpcName, cfCharSetName, csChandle As String
        codedFontID = ""
        cfcName = ""
        cfCodePageName = ""
        cpcName = ""
        cfCharSetName = ""
        csChandle = ""
        Dim cfcLength, cpcLength, csLength As Long
        Dim cfcFNum As Integer
        Dim fntResourceFound As Boolean

        '-=+=- Find/Open Coded Font Resource
        If Microsoft.VisualBasic.Len(afpCodedFontName) Then
            'find 0x8A resource in file (ASCII first)
            fntResourceFound = modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, afpCodedFontName, cfcName, cfcLength, 0, ExternalResourcePaths, False)

            ' The coded font is looked up in ASCII first and then in EBCDIC. Only the EBCDIC
            ' lookup honours ignoreInteralResources.
            If Not fntResourceFound Then    'ascii failed, use EBCDIC search
                fntResourceFound = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCodedFontName, cfcName, cfcLength, 0, ExternalResourcePaths, ignoreInteralResources)
            End If

            'get codepage info from 0x8A (codepage can be different than what is in the .LIB files)
            If fntResourceFound = True Then
                codedFontID = afpCodedFontName
                If cfcName = afpFileName Then   'if 0x8A resource is in the afp file (instead of a separate file)
                Else '0x8A Coded Font Resource is located in external resource file
                    cfcFNum = -1
                End If
                fntResourceFound = modAFP.AFPread_GetCodedFontInfo(cfcName, afpCodedFontName, cfCodePageName, cfCharSetName, 0, 0, True, cfcLength, cfcFNum, 0)
                If fntResourceFound Then
                    afpCodePageName = cfCodePageName
                    afpCharSetName = cfCharSetName
                End If
            End If
        End If

        '-=+=- Find/Open Code Page Resource
        fntResourceFound = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCodePageName, cpcName, cpcLength, 0, ExternalResourcePaths, ignoreInteralResources)

        '-=+=- Find/Open Character Set Resource
        fntResourceFound = modAFP.AFPread_GetResourceInfo_EBCDIC(afpFileName, afpCharSetName, csChandle, csLength, 0, ExternalResourcePaths, ignoreInteralResources)

        'last ditch search for codepage & charset info
        If Microsoft.VisualBasic.Len(afpCodedFontName) = 0 And Microsoft.VisualBasic.Len(afpCodePageName) <> 0 And Microsoft.VisualBasic.Len(afpCharSetName) <> 0 Then
            If fntResourceFound = False Then
                fntResourceFound = modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, afpCodePageName, cpcName, cpcLength, 0, ExternalResourcePaths, ignoreInteralResources)
                fntResourceFound = modAFP.AFPread_GetResourceInfo_ASCII(afpFileName, afpCharSetName, csChandle, csLength, 0, ExternalResourcePaths, ignoreInteralResources)
            End If
        End If

        Dim fontName As String
        If Microsoft.VisualBasic.Len(afpCodedFontName) Then
            fontName = afpCodedFontName
        Else
            ' Without a coded font name, the font is named "codepage:charset".
            fontName = afpCodePageName & ":" & afpCharSetName
        End If

        If Microsoft.VisualBasic.Len(cpcName) = 0 Or Microsoft.VisualBasic.Len(csChandle) = 0 Then
            Exit Sub
        End If

        'get codepage info
        cfCodePageName = afpCodePageName
        cfCharSetName = afpCharSetName
        Dim pageCharsArray(0) As String
        Dim pageCodePage As String = ""
        Dim pageCodePageName As String = ""
        Dim cpcFNum As Integer = -1
        Dim pCPonXdpi As Boolean = True
        Dim pageDefCharIDval_CP, pageSpaceCharIDval_CP, pageHighestChar_CP As Integer

        ' Supplies, by code value, the character names in pageCharsArray, plus the highest code,
        ' the default character and the space character that size and fill the font below.
        fntResourceFound = modAFP.AFPread_GetCodePageInfo(cpcName, cpcLength, pageCharsArray, pageCodePage, pageDefCharIDval_CP, pCPonXdpi, 0, pageSpaceCharIDval_CP, pageCodePageName, pageHighestChar_CP, cpcFNum)

        'initilize the font's char array
        Call DMF2DC_GetFont_AFP_Empty(retAFPfont, pageHighestChar_CP)

        Dim csFNum, csFileSize As Long
        ' The character-set file is opened only when it differs from afpFileName. Otherwise
        ' csFileSize stays 0 and the field loop below ends on its first check.
        If StrComp(afpFileName, csChandle, CompareMethod.Text) <> 0 Then
            Call modFileAPI.FileNum_OpenBINARY_ReadOnly(csChandle, csFNum)
            csFileSize = modFileAPI.FileNum_GetFileSize(csFNum)
        End If

        '-=+=- Get character metric & raster data and store in font info array
        Dim fldBytes() As Byte
        Dim fldLen, fldID As Integer
        Dim fncUnitBaseX, fncUnitBaseY, fncDpiX, fncDpiY, fncMaxWidth, fncMaxHeight As Integer
        Dim fncPatTech As Byte
        Dim fndNominalVSize As Double
        Dim fnoRotation, fnoFniIndex, fnoSpaceInc, fnoCharInc, fnoBaseline, fnoMaxDescender As Integer
        Dim fnpUnderscorePos As Integer
        Dim fnpUnderscoreWidth As Double
        Dim gcgidArrayCount, fnmCount, fngCount As Integer
        Dim charIncrement, charBLoffset, charAscender, charBspace, charAspace, charCspace, charDescender, charPatternIdx As Integer
        Dim fCharc, c3 As Integer

        ' Field scanning starts at the position returned for the character-set resource.
        Dim A8Cofs As Long = csLength
        Dim gcgidArray(0) As String
        Dim unitBase_FNI As Integer = 0
        Dim fniCount As Integer = 0
        Dim fniBytes(0) As Byte
        Dim fnmWidths(0), fnmHeights(0) As Integer
        Dim fnmOffsets(0) As Long
        Dim fndTypeface As String = ""
        Dim fngOffsets(0) As Long
        Dim fngLengths(0) As Integer
        ReDim fngOffsets(200)
        ReDim fngLengths(200)
        Dim GID_8C_metrics_Found As Boolean = False

        '-=+=- Loop until metric & raster tables found
        Do
            ' Reads structured fields until End Font, a non-positive length, or a length that runs
            ' past the end of the file. Each known field is read whole into fldBytes before
            ' parsing.
            If A8Cofs >= csFileSize Then Exit Do
            'get length & type of each structured field
            modAFP.AFPfile_ReadField(afpFileName, A8Cofs, fldID, fldLen, csFNum, False)
            If fldLen <= 0 Or fldLen > csFileSize - A8Cofs Then Exit Do

            Select Case fldID
                Case &HD3A989  'End Font
                    Exit Do
                Case &HD3A789  'Font Control
                    ReDim fldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(csFNum, A8Cofs, -1, fldBytes)
                    modAFP.AFP_GetFNCinfo_Bytes(fldBytes, fldLen, fncUnitBaseX, fncUnitBaseY, fncDpiX, fncDpiY, fncMaxWidth, 0, 0, 0, fncMaxHeight, 0, 0, fncPatTech)
                Case &HD3A689  'Font Descriptor
                    ReDim fldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(csFNum, A8Cofs, -1, fldBytes)
                    modAFP.AFP_GetFNDinfo_Bytes(fldBytes, fndTypeface, 0, 0, fndNominalVSize, False, False, False, False, 0, 0)
                Case &HD3EE89  'Font Patterns
                    ' Font Patterns fields are only recorded here. The stored offset skips the
                    ' 9-byte header, the same 9 the offset loop below adds per field. When 201
                    ' fields have been recorded the arrays double to 402.
                    If fngCount > UBound(fngOffsets) Then
                        ReDim Preserve fngOffsets(fngCount * 2)
                        ReDim Preserve fngLengths(fngCount * 2)
                    End If
                    fngOffsets(fngCount) = A8Cofs + 9
                    fngLengths(fngCount) = fldLen
                    fngCount += 1
                Case &HD3AE89  'Font Orientation
                    ReDim fldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(csFNum, A8Cofs, -1, fldBytes)
                    modAFP.AFP_GetFNOinfo_Bytes(fldBytes, 0, fnoSpaceInc, fnoFniIndex, fnoCharInc, fnoRotation, fnoBaseline, fnoMaxDescender, 0, 0)
                Case &HD3AC89  'Font Position
                    ReDim fldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(csFNum, A8Cofs, -1, fldBytes)
                    modAFP.AFP_GetFNPinfo_Bytes(fldBytes, 0, 0, fnpUnderscorePos, fnpUnderscoreWidth)
                Case &HD38C89  'Font Index
                    ' Only the Font Index whose position equals fnoFniIndex from the Font
                    ' Orientation field is parsed, and earlier ones are counted and skipped. With
                    ' an index of 1, the second Font Index is the one used, so Orientation must
                    ' come before Index in the file.
                    If fniCount <> fnoFniIndex Then
                        fniCount += 1
                    Else
                        If fnoFniIndex <> 0 Then fnoFniIndex = fnoFniIndex
                        ReDim fldBytes(fldLen - 1)
                        FileNum_Binary_GetBytes(csFNum, A8Cofs, -1, fldBytes)
                        modAFP.AFP_GetFNIinfo_GCGIDarray_Bytes(fldBytes, fldLen, gcgidArray, gcgidArrayCount)
                        fniCount += 1
                        fniBytes = fldBytes
                    End If
                Case &HD3A089  'Font Patterns Map
                    ReDim fldBytes(fldLen - 1)
                    FileNum_Binary_GetBytes(csFNum, A8Cofs, -1, fldBytes)
                    ' Gives each pattern index its raster width, height and offset relative to the
                    ' pattern data.
                    modAFP.AFP_GetFNMinfoALL_Bytes(fldBytes, fldLen, fnmCount, fnmWidths, fnmHeights, fnmOffsets)
            End Select
            A8Cofs += fldLen
        Loop

        '-=+=- Store font metric data to the retAFPfont array for the given coded font
        retAFPfont.internalID = internalFontID
        retAFPfont.fntFontName = fontName
        retAFPfont.DefaultCharVal = pageDefCharIDval_CP
        retAFPfont.SpaceCharVal = pageSpaceCharIDval_CP
        retAFPfont.CF_FileName = cfcName
        retAFPfont.CP_FileName = cpcName
        retAFPfont.CS_FileName = csChandle
        retAFPfont.HighestCharVal = pageHighestChar_CP
        retAFPfont.SpaceCharInc = fnoSpaceInc
        retAFPfont.NominalVSize = fndNominalVSize
        retAFPfont.dpiX = fncDpiX
        retAFPfont.dpiY = fncDpiY
        ReDim retAFPfont.Chars(pageHighestChar_CP)

        Dim cpCharName As String = ""
        Dim gidIndex As Integer = -1

        ' Codes whose name is empty or missing from the font's GCGID list keep zero metrics and an
        ' empty CharName. DrawChar and AFP2DC_GetCharPositioningInfo then replace them with the
        ' default character.
        For fCharc = 0 To pageHighestChar_CP   'this loop goes through the codepage array and finds the equivalent charid from the resource font array 
            cpCharName = pageCharsArray(fCharc)

            If cpCharName <> "" Then
                gidIndex = ArrayS_FindItem(gcgidArray, gcgidArray.Length, cpCharName) 'searches for the Name of the character in the font resource's gcgidArray
                If gidIndex <> -1 Then
                    'get character metric data from font resource file and store in fontchar array
                    modAFP.AFP_GetFNIinfo_CharProps_Bytes(fniBytes, gidIndex, charIncrement, charAscender, charDescender, charPatternIdx, charAspace, charBspace, charCspace, charBLoffset)
                    retAFPfont.CharWidths(fCharc) = charIncrement
                    retAFPfont.CharIsValid(fCharc) = True
                    retAFPfont.Chars(fCharc).Increment = charIncrement
                    retAFPfont.Chars(fCharc).BLoffset = charBLoffset

                    ' A non-zero character increment or baseline from the orientation field
                    ' overrides the per-character values for every glyph.
                    If fnoCharInc <> 0 Then retAFPfont.Chars(fCharc).Increment = fnoCharInc
                    If fnoBaseline <> 0 Then retAFPfont.Chars(fCharc).BLoffset = fnoBaseline
                    retAFPfont.Chars(fCharc).aSpace = charAspace
                    retAFPfont.Chars(fCharc).bSpace = charBspace + 1
                    retAFPfont.Chars(fCharc).cSpace = charCspace
                    retAFPfont.Chars(fCharc).Ascender = charAscender
                    retAFPfont.Chars(fCharc).Descender = charDescender
                    retAFPfont.Chars(fCharc).CharName = gcgidArray(gidIndex)
                    retAFPfont.Chars(fCharc).NumCols = fnmWidths(charPatternIdx)
                    retAFPfont.Chars(fCharc).NumRows = fnmHeights(charPatternIdx)
                    retAFPfont.Chars(fCharc).Offset = fnmOffsets(charPatternIdx)
                End If
            End If
        Next fCharc

        ' Converts pattern-relative offsets to file positions. Every offset gets the first pattern
        ' data start added. Once an offset reaches into a later Font Patterns field, it also gets
        ' that field's 9-byte header plus any gap before it. Example: field 0 at 1000, length 500
        ' (data 1009), field 1 data 1509: relative 495 becomes 1504, which passes 1499, so 9 is
        ' added and the result is 1513.
        For fCharc = 0 To UBound(retAFPfont.Chars)
            retAFPfont.Chars(fCharc).Offset += fngOffsets(0) 'adds each character's raster data offset to the starting offset of the font patterns data
            For c3 = 1 To fngCount - 1   'adds the header length of each following Font Patterns structured field to the offset
                If retAFPfont.Chars(fCharc).Offset > fngOffsets(c3) - 10 Then
                    retAFPfont.Chars(fCharc).Offset += 9
                    retAFPfont.Chars(fCharc).Offset += (fngOffsets(c3) - (fngOffsets(c3 - 1) + fngLengths(c3 - 1)))
                End If
            Next
        Next

        If StrComp(afpFileName, csChandle, CompareMethod.Text) <> 0 Then Call modFileAPI.FileNum_Close(csFNum)

        ReDim fngOffsets(0)

        ' The font is stored under afpCodedFontName exactly as passed, so the cache check above
        ' depends on that name.
        ReDim Preserve DMF2DC_Fonts(DMF2DC_FontCount)

        DMF2DC_Fonts(DMF2DC_FontCount).fontAFP = retAFPfont
        DMF2DC_Fonts(DMF2DC_FontCount).dmfFontName = afpCodedFontName
        DMF2DC_FontCount += 1

    End Sub

    ''' <summary>
    ''' Sizes the per-code arrays for codes 0 through lastCharVal and resets the metrics. The
    ''' default and space characters start at 32 until the code page supplies its own.
    ''' </summary>
    Private Sub DMF2DC_GetFont_AFP_Empty(ByRef theAFPfont As AFPfont, ByVal lastCharVal As Integer)
        'initialize arrays for char width, char ID
        ReDim theAFPfont.CharWidths(lastCharVal)
        ReDim theAFPfont.CharIsValid(lastCharVal)
        theAFPfont.fntFontName = "UNKNOWN"
        theAFPfont.fntTechnology = 0
        theAFPfont.dpiX = 0
        theAFPfont.dpiY = 0
        theAFPfont.CharRotation = 0
        theAFPfont.DefaultCharVal = 32
        theAFPfont.SpaceCharVal = 32
        theAFPfont.SpaceCharInc = 0
        theAFPfont.ULpos = 0
        theAFPfont.ULwidth = 0.0
        theAFPfont.outlineHScale = 0
        theAFPfont.outlineVSize = 0
        theAFPfont.pdfSpaceAdd = 0.0

        theAFPfont.HighestCharVal = lastCharVal

        ' A fresh array leaves every character with zero metrics and an empty CharName.
        theAFPfont.Chars = New AFPchar(lastCharVal) {}

    End Sub

    'loads raster char data from an AFP font
    Private Function DMF2DC_DrawText_Raster_GetCharData(ByRef currAFPfont As clsVELVODOR.VELVODOR_AFPfont, ByRef currAFPchar As clsVELVODOR.AFPchar, ByVal CurrCharVal As Integer, ByVal currAFPfontFNum As Long) As String

        ' Bytes per raster row come from the column count rounded up to a multiple of 8. The read
        ' adds 60 bytes of slack for any structured-field header inside the span. 13 columns by 20
        ' rows gives 2 bytes × 20 = 40, so 100 bytes are read and later trimmed back to 40.
        Dim fLen As Integer = currAFPchar.NumCols  'numCols not in pixels, but bits (8 bits = 1 byte)
        If fLen Mod 8 Then fLen += 8 - (fLen Mod 8)
        fLen = fLen \ 8   'pixels per line
        fLen *= currAFPchar.NumRows 'total bytes for char
        fLen += 60      'just a bit more.

        ' The space character and glyphs with an Offset of -1 have no raster, so they return an
        ' empty string.
        If currAFPchar.Offset = -1 Or CurrCharVal = currAFPfont.SpaceCharVal Then : Return "" : End If
        ' A non-zero drawByteCount means the bytes were already read, and the stored copy is
        ' returned without touching the file.
        If currAFPchar.drawByteCount Then   'then return the bytes that were previously read from the font file
            Return currAFPchar.drawBytes
        End If

        Dim AFPfontInfo As String = New String(ControlChars.NullChar, fLen)

        '-=+=- Read in font data from font file
        FileNum_Binary_GetString(currAFPfontFNum, currAFPchar.Offset, -1, AFPfontInfo)

        If currAFPchar.drawByteCount = 0 Then currAFPchar.drawByteCount = -1 'bytecount not determined yet, set to unknown (-1)

        Dim inx As Integer
        ' Removes each embedded Font Patterns header that falls inside the read span. The cut is
        ' the 3 bytes before the ID and the 6 starting at it, plus a CR LF pair directly in front
        ' when one is there. The loop repeats until the ID no longer appears.
        Do
            inx = InStr(AFPfontInfo, Chr(&HD3) & Chr(&HEE) & Chr(&H89)) 'start of raster data SF
            If inx Then
                Dim inx2 As Integer
                If inx < 4 Then 'string starts with the Start of Raster Data
                    AFPfontInfo = Mid(AFPfontInfo, inx + 6)
                ElseIf inx < 6 Then 'is second or more Start of Raster Data SF
                    AFPfontInfo = Microsoft.VisualBasic.Left(AFPfontInfo, inx - 4) & Mid(AFPfontInfo, inx + 6)
                End If
                If inx >= 6 Then
                    inx2 = InStrRev(AFPfontInfo, vbCrLf, inx - 3)
                    If inx2 = inx - 5 Then
                        If inx2 < 2 Then
                            AFPfontInfo = Mid(AFPfontInfo, inx + 6)
                        Else
                            AFPfontInfo = Microsoft.VisualBasic.Left(AFPfontInfo, inx2 - 1) & Mid(AFPfontInfo, inx + 6)
                        End If
                    Else
                        AFPfontInfo = Microsoft.VisualBasic.Left(AFPfontInfo, inx - 4) & Mid(AFPfontInfo, inx + 6)
                    End If
                End If
            End If
        Loop Until inx = 0


        '-=+=- Trim off unused data from Font
        fLen = currAFPchar.NumCols  'numCols not in pixels, but bits (8 bits = 1 byte)
        If fLen Mod 8 Then fLen += 8 - (fLen Mod 8)
        fLen = fLen \ 8   'pixels per line
        fLen *= currAFPchar.NumRows 'total bytes for char
        ' After the headers are removed, the buffer is trimmed to exactly rows times bytes per
        ' row, and that length is stored with the bytes.
        AFPfontInfo = Microsoft.VisualBasic.Left(AFPfontInfo, fLen)

        currAFPchar.drawBytes = AFPfontInfo
        currAFPchar.drawByteCount = fLen
        Return AFPfontInfo

    End Function

    ''' <summary>
    ''' Draws one character at (currXpos, currYpos) in inches and advances currXpos by its
    ''' increment. The font is fetched by name from the clsVELVODOR object on every call. The glyph
    ''' is rendered into a temporary DC of its raster size and copied onto the output DC with
    ''' scaling. A file number below 1 makes this call open and close the character-set file itself.
    ''' </summary>
    Private Sub DMF2DC_DrawText_Raster_DrawChar(ByVal dmfFontName As String, ByVal currAFPfontFileNumber As Integer, ByRef currAFPcharVal As Integer, ByRef currXpos As Double, ByRef currYpos As Double, ByVal txtRGBcolor As Integer)

        Dim currAFPfont As clsVELVODOR.VELVODOR_AFPfont = Nothing
        DMF2DC_JDXobj.VELVODOR_GetFont_AFP_SuperNew("", dmfFontName, "", "", DMF2DC_FontsPath_AFP, currAFPfont, "", False)

        Dim P_rgbIndexArry_dc As IntPtr = DMF2DC_OutDC
        Dim AFPrgbColor As Integer = RGB(255, 255, 255)

        ' The two-entry palette maps raster bit 0 to the background and bit 1 to the text colour.
        ' White text gets a grey background so it still shows on the white page.
        If txtRGBcolor = RGB(255, 255, 255) Then
            'if drawing white on a white background, protect against this imposable to read contrast
            AFPrgbColor = RGB(127, 127, 127)
        End If

        Dim AFPrgbArray(1) As Integer
        AFPrgbArray(0) = AFPrgbColor
        AFPrgbArray(1) = txtRGBcolor

        '-=+=- Open the font file - if not already open
        Dim fdLen As Long = currAFPfontFileNumber
        If currAFPfontFileNumber < 1 Then FileNum_OpenBINARY_ReadOnly(currAFPfont.CS_FileName, fdLen)

        Dim CharWidthRatio As Double = 1
        Dim CharHeightRatio As Double = 1

        '-=+=- Set the coordinates where the text will be drawn.
        If currAFPfont.dpiX <> 0 And currAFPfont.dpiY <> 0 Then
            CharWidthRatio = currAFPfont.dpiX / DMF2DC_OutDPI
            CharHeightRatio = currAFPfont.dpiY / DMF2DC_OutDPI
        Else

        End If

        Dim paraX_pel As Integer = CInt(currXpos * DMF2DC_OutDPI)
        Dim paraY_pel As Integer = CInt(currYpos * DMF2DC_OutDPI)

        ' Codes beyond the font's table, or without a glyph name or raster, fall back to the
        ' font's default character before metrics are read.
        If currAFPcharVal > UBound(currAFPfont.Chars) Then currAFPcharVal = currAFPfont.DefaultCharVal
        If Len(currAFPfont.Chars(currAFPcharVal).CharName) = 0 Or currAFPfont.Chars(currAFPcharVal).Offset = -1 Then currAFPcharVal = currAFPfont.DefaultCharVal

        Dim ulPos, charDescender, charBLoffset, charImageWidth, charBspace, charIncrement, charAspace, charCspace, charImageHeight, charAscender, ulWidth As Double
        Dim adjustedCharVal As Integer
        Dim pWidth, charHeight As Double
        ' 65535 asks for the font's own space increment instead of a page-level one. Both
        ' resolutions passed are the output DPI.
        Call AFP2DC_GetCharPositioningInfo(currAFPfont, currAFPcharVal, 65535, DMF2DC_OutDPI, DMF2DC_OutDPI, charIncrement, charAspace, charBspace, charCspace, charBLoffset, charAscender, charDescender, charImageWidth, charImageHeight, adjustedCharVal, ulPos, ulWidth, charHeight)

        pWidth = charIncrement
        currAFPcharVal = adjustedCharVal

        Dim charAFP As clsVELVODOR.AFPchar
        Dim AFPfontInfo_String As String = DMF2DC_DrawText_Raster_GetCharData(currAFPfont, currAFPfont.Chars(currAFPcharVal), currAFPcharVal, fdLen)

        charAFP = currAFPfont.Chars(currAFPcharVal)
        If currAFPcharVal <> 0 Then
            currAFPcharVal = currAFPcharVal

        End If

        If adjustedCharVal = currAFPfont.SpaceCharVal Then
        End If

        If currAFPfont.dpiX = 0 Then
            charHeight = charHeight
        End If

        Dim rect_X, rect_Y As Integer
        Dim hDC_src_char As System.IntPtr = hDC_Create(charAFP.NumCols, charAFP.NumRows, 24, AFPrgbColor)
        rect_X = charAFP.NumCols
        rect_Y = charAFP.NumRows

        Dim rect_X_mem, rect_Y_mem As Integer
        rect_X_mem = rect_X
        rect_Y_mem = rect_Y

        ' The glyph moves right by its A-space and up by its baseline offset, both converted from
        ' font units to output pixels.
        paraX_pel += CInt(charAspace / CharWidthRatio)
        paraY_pel += CInt((-charBLoffset / CharHeightRatio))

        hDC_DrawImageDataS_Raster(hDC_src_char, AFPfontInfo_String, charAFP.NumCols, charAFP.NumRows, 1, 0, 0, 0, AFPrgbArray, 8, ColorTranslator.ToOle(Color.White), False, True)

        ' The destination size is the B-space width and character height, each divided by the
        ' resolution ratio, so the glyph is scaled from its raster size to that box.
        hDC_CopySection_InTiles(hDC_src_char, P_rgbIndexArry_dc, 0, 0, -1, -1, paraX_pel, paraY_pel, CInt(charBspace / CharWidthRatio), CInt(charHeight / CharHeightRatio), False, True, &H8800C6, AFPrgbColor)
        hDC_Destroy(hDC_src_char)

        ' The advance assumes 300 units per inch, so an increment of 30 moves the pen 0.1 inch.
        currXpos += charIncrement / 300

        If currAFPfontFileNumber < 1 Then Call FileNum_Close(fdLen)

    End Sub

    ''' <summary>
    ''' Returns a character's metrics scaled by a single ratio and substitutes the default character
    ''' for a missing glyph. theCharVal must already be within the font's Chars array, because it is
    ''' used as an index before any check.
    ''' </summary>
    Private Sub AFP2DC_GetCharPositioningInfo(ByRef theAFPfont As clsVELVODOR.VELVODOR_AFPfont, ByVal theCharVal As Integer, ByVal pageVarSpaceInc As Integer, ByVal PageDPIx As Integer, ByVal PageDPIy As Integer, ByRef retCharIncrement As Double, ByRef retCharAspace As Double, ByRef retCharBspace As Double, ByRef retCharCspace As Double, ByRef retCharBaseLineOffset As Double, ByRef retCharAscender As Double, ByRef retCharDescender As Double, ByRef retCharImageWidth As Double, ByRef retCharImageHeight As Double, ByRef retAdjustedCharVal As Integer, ByRef retULpos As Double, ByRef retULwidth As Double, ByRef retCharHeight As Double)
        'gets all char positioning params: baseline offset, ascender, descender, width, A/B/C spaces

        Dim currCV As Integer = theCharVal

        If Len(theAFPfont.Chars(currCV).CharName) = 0 Or theAFPfont.Chars(currCV).Offset = -1 Then   'if character doesn't exist in the AFP font array set char to the default char.
            currCV = theAFPfont.DefaultCharVal
        End If

        retAdjustedCharVal = currCV
        Dim pointToResUnitsRatio_VRes As Double

        ' For a font without DPI, the effective ratio is 0.001 × (PageDPIx / 72) × NominalVSize:
        ' at 300 DPI and a NominalVSize of 100 this is about 0.4167. Otherwise the ratio is 1, so
        ' values stay in font units.
        If theAFPfont.dpiX = 0 Then    'the dpi for proportional fonts doesn't exist in the font resource
            pointToResUnitsRatio_VRes = (theAFPfont.NominalVSize * PageDPIx) / 72000
            pointToResUnitsRatio_VRes = 0.001 * (PageDPIx / 72) * theAFPfont.NominalVSize
        Else  'font is monospaced
            pointToResUnitsRatio_VRes = 1
        End If

        'the space increment comes from the page's variable space setting if given, otherwise from the font
        If currCV = theAFPfont.SpaceCharVal Then
            ' A page-level increment is used as given, without the ratio. Only the font's own
            ' space increment is scaled.
            If pageVarSpaceInc <> 65535 Then   'it's an advanced setting
                retCharIncrement = pageVarSpaceInc
            Else    'getting a 0x8C code
                retCharIncrement = AFP2DC_GetCharMetricValue(theAFPfont.SpaceCharInc, pointToResUnitsRatio_VRes)
                If theAFPfont.SpaceCharInc <> theAFPfont.Chars(currCV).Increment Then
                    retCharIncrement = retCharIncrement
                End If
            End If
        Else
            retCharIncrement = AFP2DC_GetCharMetricValue(theAFPfont.Chars(currCV).Increment, pointToResUnitsRatio_VRes)
        End If

        'relpos is the distance from the top of the line to it's baseline
        retCharBaseLineOffset = AFP2DC_GetCharMetricValue(theAFPfont.Chars(currCV).BLoffset, pointToResUnitsRatio_VRes)
        retULpos = AFP2DC_GetCharMetricValue(theAFPfont.ULpos, pointToResUnitsRatio_VRes)
        retULwidth = AFP2DC_GetCharMetricValue(theAFPfont.ULwidth, pointToResUnitsRatio_VRes)

        retCharAscender = AFP2DC_GetCharMetricValue(theAFPfont.Chars(currCV).Ascender, pointToResUnitsRatio_VRes)
        retCharDescender = AFP2DC_GetCharMetricValue(theAFPfont.Chars(currCV).Descender, pointToResUnitsRatio_VRes)
        retCharAspace = AFP2DC_GetCharMetricValue(theAFPfont.Chars(currCV).aSpace, pointToResUnitsRatio_VRes)
        retCharBspace = AFP2DC_GetCharMetricValue(theAFPfont.Chars(currCV).bSpace, pointToResUnitsRatio_VRes)
        retCharCspace = AFP2DC_GetCharMetricValue(theAFPfont.Chars(currCV).cSpace, pointToResUnitsRatio_VRes)

        retCharImageWidth = AFP2DC_GetCharMetricValue(theAFPfont.Chars(currCV).NumCols, pointToResUnitsRatio_VRes)
        retCharImageHeight = AFP2DC_GetCharMetricValue(theAFPfont.Chars(currCV).NumRows, pointToResUnitsRatio_VRes)

        ' The height starts as ascender plus descender, plus one when there is a descender. When
        ' the B-space is non-zero, the height becomes NumRows × bSpace / NumCols so it scales with
        ' the width: 20 rows, 10 columns and a B-space of 5 give 10. At a ratio of 1 the height is
        ' NumRows.
        retCharHeight = retCharAscender + retCharDescender
        If retCharDescender > 0 Then retCharHeight = retCharAscender + retCharDescender + 1
        If retCharBspace Then
            retCharHeight = theAFPfont.Chars(currCV).NumRows * (retCharBspace / theAFPfont.Chars(currCV).NumCols)
            If pointToResUnitsRatio_VRes = 1 Then retCharHeight = theAFPfont.Chars(currCV).NumRows
        Else
            ' A zero B-space gives a height of zero, so DrawChar copies a zero-height glyph.
            retCharHeight = 0 'live with the 1/2 pixel that may come from descenders off the bottom
        End If

    End Sub

    ''' <summary>
    ''' Multiplies by the ratio only, so a ratio of 1 leaves font units unchanged.
    ''' </summary>
    Private Function AFP2DC_GetCharMetricValue(ByVal inpVal As Double, ByVal relativeMult As Double) As Double
        'scales the AFP metric value (in pels) by the given ratio
        Return inpVal * relativeMult

    End Function

End Class
