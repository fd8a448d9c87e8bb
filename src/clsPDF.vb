''' <summary>
''' The project's streaming PDF writer. PDFwrite_CreateFile (or _AppendExistingFile) starts a file,
''' the caller opens it as a modFileAPI file number and passes that number to every call, and
''' PDFwrite_CloseFile writes the page tree, the cross-reference table and the trailer.
''' Resources (fonts, images, patterns, graphics states, colour spaces, forms) are written as
''' objects as soon as they are added and are listed in one resource dictionary that every page
''' shares. A page's content is gathered from BeginPage to EndPage and then written as one
''' stream. Image data begun with AddRes_BeginImageData_* goes straight into the file until
''' AddRes_EndImageData. Coordinates are PDF points with the origin at the bottom left; a y that
''' a caller passes for an image, form or rule is its top edge.
''' </summary>
Friend Class clsPDF

    'object table of the file being written: file offset of each object, by object number (0 unused)
    Private PDF_ObjOffsets As New List(Of Long)
    ''' <summary>
    ''' Set by a successful CreateFile or AppendExistingFile and cleared by CloseFile or a failure;
    ''' CloseFile refuses to run while it is False.
    ''' </summary>
    Private PDF_IsOpen As Boolean = False
    ''' <summary>
    ''' In a new file CreateFile reserves these three numbers first: PDF_Reset leaves index 0 as a
    ''' placeholder, so catalog, page tree and resources get 1, 2 and 3. In append mode the catalog
    ''' and page tree keep their numbers from the existing file.
    ''' </summary>
    Private PDF_CatalogObj As Integer
    Private PDF_PagesObj As Integer
    Private PDF_ResObj As Integer
    ''' <summary>
    ''' Page object numbers in the order EndPage wrote them; CloseFile lists them as the page tree's
    ''' /Kids after any old kids.
    ''' </summary>
    Private PDF_PageObjs As New List(Of Integer)

    'appending: the earlier cross-reference table, page tree and document information
    Private PDF_PrevXref As Long = -1
    ''' <summary>
    ''' Raw text of the existing page tree dictionary; CloseFile rewrites its /Kids and /Count and
    ''' writes it again under the old object number.
    ''' </summary>
    Private PDF_OldPagesDict As String = ""
    ''' <summary>
    ''' Contents of the old /Kids array with the brackets removed, so the new page references can be
    ''' appended behind it.
    ''' </summary>
    Private PDF_OldPagesKids As String = ""
    Private PDF_OldPageCount As Integer = 0
    ''' <summary>
    ''' Raw /Info value of the old trailer, usually a reference, carried into the new trailer
    ''' unchanged.
    ''' </summary>
    Private PDF_OldInfo As String = ""

    'named resources: resource name -> object number
    Private PDF_ResFonts As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Images, image streams, forms and transparency groups share this one map, so a form and an
    ''' image with the same name replace each other in the resource dictionary.
    ''' </summary>
    Private PDF_ResXObjects As New Dictionary(Of String, Integer)
    Private PDF_ResPatterns As New Dictionary(Of String, Integer)
    Private PDF_ResExtGStates As New Dictionary(Of String, Integer)
    Private PDF_ResColorSpaces As New Dictionary(Of String, Integer)
    'form XObjects: name -> bounding box width and height
    Private PDF_FormSizes As New Dictionary(Of String, Double())

    'page content, gathered until EndPage
    Private PDF_PageContent As IO.MemoryStream = Nothing
    Private PDF_PageWidth As Double
    Private PDF_PageHeight As Double
    ''' <summary>
    ''' True between an inline image's "ID" and its "EI"; while set, the page content is in the
    ''' middle of raw image bytes.
    ''' </summary>
    Private PDF_InlineImageOpen As Boolean = False

    'form XObject content, gathered until EndFormXObject
    Private PDF_FormContent As IO.MemoryStream = Nothing
    ''' <summary>
    ''' Resource name, bounding box and optional group colour space of the open form, kept until
    ''' EndFormXObject writes the form object.
    ''' </summary>
    Private PDF_FormName As String = ""
    Private PDF_FormWidth As Double
    Private PDF_FormHeight As Double
    Private PDF_FormColorSpace As String = ""

    'image data stream written straight to the file; 0 when none is open
    Private PDF_ResStreamLenObj As Integer = 0
    ''' <summary>
    ''' File size right after the "stream" line of the open image data stream; the stream length is
    ''' the file's growth from here.
    ''' </summary>
    Private PDF_ResStreamStart As Long

    'Type 3 font being built
    Private PDF_T3FontID As String = ""
    ''' <summary>
    ''' Width and CharProc object number per character code, indexed directly by the code (arrays
    ''' run 0..last code); a CharProc entry of 0 means no glyph was added for that code.
    ''' </summary>
    Private PDF_T3Widths() As Integer
    Private PDF_T3Procs() As Integer
    Private PDF_T3First As Integer
    Private PDF_T3Last As Integer
    ''' <summary>
    ''' FontMatrix scale factors, worked out from the dpi values in BeginType3Font.
    ''' </summary>
    Private PDF_T3ScaleX As Double
    Private PDF_T3ScaleY As Double
    ''' <summary>
    ''' Font bounding box in glyph pixels: left, bottom, right, top. It starts from the maximum size
    ''' given to BeginType3Font and only grows as glyphs are added.
    ''' </summary>
    Private PDF_T3BBox(3) As Integer

    'source PDF read for its fonts (PDFread_*, AddRes_FontFromPDFfile)
    Private PDF_SrcFileName As String = ""
    ''' <summary>
    ''' Name and length of the source PDF now cached in PDF_SrcText; -1 matches no real length, so
    ''' the first PDF_SrcLoad always reads.
    ''' </summary>
    Private PDF_SrcFileLen As Long = -1
    Private PDF_SrcText As String = ""
    ''' <summary>
    ''' Object number -&gt; character position of its "n g obj" header in PDF_SrcText. Positions
    ''' equal file offsets for objects in the file text and lie past the file's end for objects
    ''' unpacked from object streams.
    ''' </summary>
    Private PDF_SrcIndex As Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' An indirect reference "n g R"; the look-ahead keeps it from matching the start of a longer
    ''' token such as the "RG" operator.
    ''' </summary>
    Private Shared ReadOnly PDF_RefRegex As New System.Text.RegularExpressions.Regex("(\d+)\s+(\d+)\s+R(?![A-Za-z0-9])")
    ''' <summary>
    ''' The same reference pattern anchored by \G at the position passed to Match, so PDF_SkipValue
    ''' can test whether a reference begins exactly there.
    ''' </summary>
    Private Shared ReadOnly PDF_RefAtRegex As New System.Text.RegularExpressions.Regex("\G\d+\s+\d+\s+R(?![A-Za-z0-9])")
    ''' <summary>
    ''' An object header anchored at the given offset; used to check that an index entry or font
    ''' offset really points at "n g obj".
    ''' </summary>
    Private Shared ReadOnly PDF_ObjAtRegex As New System.Text.RegularExpressions.Regex("\G(\d+)\s+(\d+)\s+obj")
    ''' <summary>
    ''' Unanchored object header for indexing a whole file; the guards keep it from matching inside
    ''' a longer number or a word such as "objects".
    ''' </summary>
    Private Shared ReadOnly PDF_ObjRegex As New System.Text.RegularExpressions.Regex("(?<![0-9])(\d+)\s+(\d+)\s+obj(?![A-Za-z0-9])")

#Region "File"

    ''' <summary>
    ''' Returns False, with PDF_IsOpen cleared, if any file call raises an error.
    ''' </summary>
    Public Function PDFwrite_CreateFile(ByVal pdfFileName As String, ByVal pdfVersion As String) As Boolean

        Dim fNum As Integer

        On Error GoTo ErrCreate
        PDF_Reset()
        ' The file is opened for output and closed, then reopened for binary writing; PDF_PutBytes
        ' always appends at the current file size, so the header goes wherever the file then ends.
        modFileAPI.FileNum_OpenOUTPUT(pdfFileName, fNum)
        modFileAPI.FileNum_Close(fNum)
        modFileAPI.FileNum_OpenBINARY(pdfFileName, fNum)
        PDF_PutString(fNum, "%PDF-" & pdfVersion & vbLf)
        'a comment of bytes above 127 marks the file as binary
        PDF_PutBytes(fNum, New Byte() {37, 226, 227, 207, 211, 10})
        ' The file is closed here; each later call gets the file number from the caller, who opens
        ' the file again.
        modFileAPI.FileNum_Close(fNum)

        ' Numbers are only reserved now; all three objects are written by CloseFile once the pages
        ' and resources are known.
        PDF_CatalogObj = PDF_NewObj()
        PDF_PagesObj = PDF_NewObj()
        PDF_ResObj = PDF_NewObj()
        PDF_IsOpen = True
        Return True

ErrCreate:
        PDF_IsOpen = False
        Return False

    End Function

    ''' <summary>
    ''' New pages are added to an existing PDF as an incremental update: its page tree object is
    ''' written again with the new pages appended, and a new cross-reference section points back
    ''' at the old one.
    ''' </summary>
    Public Function PDFwrite_AppendExistingFile(ByVal pdfFileName As String) As Boolean

        Dim fNum As Integer
        Dim fileBytes() As Byte
        Dim s As String
        Dim p As Integer
        Dim trailerDict As String
        Dim rootDict As String
        Dim rootNum As Integer
        Dim pagesNum As Integer
        Dim pagesDict As String
        Dim kids As String
        Dim i As Integer

        On Error GoTo ErrAppend
        PDF_Reset()
        modFileAPI.FileNum_OpenBINARY_ReadOnly(pdfFileName, fNum)
        ' The whole file is read into memory; its size goes through CInt, so it must fit in an
        ' Integer.
        ReDim fileBytes(CInt(modFileAPI.FileNum_GetFileSize(fNum)) - 1)
        modFileAPI.FileNum_Binary_GetBytes(fNum, 1, -1, fileBytes)
        modFileAPI.FileNum_Close(fNum)
        ' Code page 28591 (ISO-8859-1) turns each byte into the character with the same code, so a
        ' position in s is the byte's offset in the file.
        s = System.Text.Encoding.GetEncoding(28591).GetString(fileBytes)

        p = s.LastIndexOf("startxref")
        If p < 0 Then GoTo ErrAppend
        ' Val reads the offset that follows the last "startxref", taken from at most 30 characters
        ' after the keyword.
        PDF_PrevXref = CLng(Val(s.Substring(p + 9, Math.Min(30, s.Length - p - 9))))
        ' The first dictionary at or after the last cross-reference section is taken as its
        ' trailer, holding /Root, /Size and /Info.
        p = s.IndexOf("<<", CInt(PDF_PrevXref))
        If p < 0 Then GoTo ErrAppend
        trailerDict = s.Substring(p, PDF_SkipValue(s, p) - p)

        PDF_SrcText = s
        ' The index maps each object number to its last "obj" header in the text, so objects
        ' replaced by earlier incremental updates resolve to their newest version.
        PDF_SrcIndex = PDF_BuildObjIndex(s)
        PDF_SrcFileName = ""
        rootNum = PDF_RefNum(PDF_DictGet(trailerDict, "Root"))
        ' The trailer's /Root must be a reference to an indexed object, and the catalog's /Pages
        ' the same; otherwise the append fails and the writer is reset.
        If rootNum < 1 OrElse Not PDF_SrcIndex.ContainsKey(rootNum) Then GoTo ErrAppend
        rootDict = PDF_SrcObjectValue(s, PDF_SrcIndex(rootNum))
        pagesNum = PDF_RefNum(PDF_DictGet(rootDict, "Pages"))
        If pagesNum < 1 OrElse Not PDF_SrcIndex.ContainsKey(pagesNum) Then GoTo ErrAppend
        pagesDict = PDF_SrcObjectValue(s, PDF_SrcIndex(pagesNum))
        kids = Trim(PDF_DictGet(pagesDict, "Kids"))
        ' "[3 0 R 9 0 R]" becomes "3 0 R 9 0 R", ready for new references to be added behind it.
        If kids.StartsWith("[") Then kids = kids.Substring(1, kids.Length - 2)

        'the new objects are numbered after the old ones
        For i = 1 To CInt(Val(PDF_DictGet(trailerDict, "Size"))) - 1
            ' Offset 0 marks an old object that this update does not write, so CloseFile leaves it
            ' out of the new cross-reference section.
            PDF_ObjOffsets.Add(0)
        Next i
        PDF_CatalogObj = rootNum
        PDF_PagesObj = pagesNum
        PDF_OldPagesDict = pagesDict
        PDF_OldPagesKids = kids
        PDF_OldPageCount = CInt(Val(PDF_DictGet(pagesDict, "Count")))
        PDF_OldInfo = Trim(PDF_DictGet(trailerDict, "Info"))
        PDF_ResObj = PDF_NewObj()
        ' The source text is dropped and PDF_SrcIndex cleared, so a later PDF_SrcLoad always reads
        ' its file again.
        PDF_SrcText = ""
        PDF_SrcIndex = Nothing
        PDF_IsOpen = True
        Return True

ErrAppend:
        PDF_Reset()
        Return False

    End Function

    Public Function PDFwrite_CloseFile(ByVal pdfFileName As String, ByVal pdfFileNum As Integer) As Boolean

        Dim sb As New System.Text.StringBuilder
        Dim kids As New System.Text.StringBuilder
        Dim xrefPos As Long
        Dim i As Integer
        Dim j As Integer

        If Not PDF_IsOpen Then Return False
        On Error GoTo ErrClose

        'anything still open is ended first
        If PDF_ResStreamLenObj <> 0 Then PDF_EndResStream(pdfFileNum)
        ' A form is ended before the page because PDF_PageOut sends content to the form whenever
        ' one is open, even while a page is also open.
        If PDF_FormContent IsNot Nothing Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfFileNum)
        If PDF_PageContent IsNot Nothing Then PDFwrite_EndPage(pdfFileName, pdfFileNum)
        ' An unfinished Type 3 font is written now so that it lands in the resource dictionary
        ' written next.
        If PDF_T3FontID <> "" Then PDFwrite_AddRes_EndType3Font(pdfFileName, PDF_T3First, PDF_T3Last, pdfFileNum)

        'shared resource dictionary
        sb.Append("<< /ProcSet [/PDF /Text /ImageB /ImageC /ImageI]")
        PDF_AppendResDict(sb, "Font", PDF_ResFonts)
        PDF_AppendResDict(sb, "XObject", PDF_ResXObjects)
        PDF_AppendResDict(sb, "Pattern", PDF_ResPatterns)
        PDF_AppendResDict(sb, "ExtGState", PDF_ResExtGStates)
        PDF_AppendResDict(sb, "ColorSpace", PDF_ResColorSpaces)
        sb.Append(" >>")
        PDF_WriteObj(pdfFileNum, PDF_ResObj, sb.ToString)

        'page tree
        If PDF_OldPagesKids <> "" Then kids.Append(PDF_OldPagesKids & " ")
        For i = 0 To PDF_PageObjs.Count - 1
            kids.Append(PDF_PageObjs(i) & " 0 R ")
        Next i
        ' A new file writes its page tree and catalog here; an update writes only the page tree
        ' again and keeps the old catalog, which already points at it.
        If PDF_PrevXref < 0 Then
            PDF_WriteObj(pdfFileNum, PDF_PagesObj, "<< /Type /Pages /Kids [" & kids.ToString & "] /Count " & PDF_PageObjs.Count & " >>")
            PDF_WriteObj(pdfFileNum, PDF_CatalogObj, "<< /Type /Catalog /Pages " & PDF_PagesObj & " 0 R >>")
        Else
            Dim newDict As String = PDF_OldPagesDict
            ' The old dictionary keeps its other entries (such as inherited MediaBox or
            ' Resources); only the /Kids array and the /Count number are replaced.
            newDict = System.Text.RegularExpressions.Regex.Replace(newDict, "/Kids\s*\[[^\]]*\]", "/Kids [" & kids.ToString & "]")
            newDict = System.Text.RegularExpressions.Regex.Replace(newDict, "/Count\s+\d+", "/Count " & (PDF_OldPageCount + PDF_PageObjs.Count))
            PDF_WriteObj(pdfFileNum, PDF_PagesObj, newDict)
        End If

        'cross-reference table: the whole table for a new file, the written objects for an update
        xrefPos = modFileAPI.FileNum_GetFileSize(pdfFileNum)
        sb = New System.Text.StringBuilder
        sb.Append("xref" & vbLf)
        If PDF_PrevXref < 0 Then
            ' A new file lists every number from 0. Entry 0 is the head of the free list with
            ' generation 65535; each entry is 20 bytes, as the trailing space plus LF make the
            ' line end two characters.
            sb.Append("0 " & PDF_ObjOffsets.Count & vbLf)
            sb.Append("0000000000 65535 f " & vbLf)
            For i = 1 To PDF_ObjOffsets.Count - 1
                If PDF_ObjOffsets(i) > 0 Then
                    sb.Append(PDF_ObjOffsets(i).ToString("0000000000") & " 00000 n " & vbLf)
                Else
                    ' A number that was reserved but never written is listed as free, so the table
                    ' still covers every number below /Size.
                    sb.Append("0000000000 00001 f " & vbLf)
                End If
            Next i
        Else
            ' An update lists entry 0 and then one subsection per run of consecutive written
            ' objects. With objects 2, 20, 21 and 22 written (2 being the rewritten page tree),
            ' the subsections are "2 1" and "20 3".
            sb.Append("0 1" & vbLf & "0000000000 65535 f " & vbLf)
            i = 1
            Do While i < PDF_ObjOffsets.Count
                If PDF_ObjOffsets(i) > 0 Then
                    j = i
                    ' j runs to the last object of the run whose offsets are all non-zero; the
                    ' run's entries follow its "first count" header.
                    Do While j + 1 < PDF_ObjOffsets.Count AndAlso PDF_ObjOffsets(j + 1) > 0
                        j = j + 1
                    Loop
                    sb.Append(i & " " & (j - i + 1) & vbLf)
                    For i = i To j
                        sb.Append(PDF_ObjOffsets(i).ToString("0000000000") & " 00000 n " & vbLf)
                    Next i
                    i = j + 1
                Else
                    i = i + 1
                End If
            Loop
        End If
        ' /Size is the count of all numbers, old and new, so a later update knows where to
        ' continue numbering.
        sb.Append("trailer" & vbLf & "<< /Size " & PDF_ObjOffsets.Count & " /Root " & PDF_CatalogObj & " 0 R")
        ' /Prev chains the new section to the old one, so readers still find all the objects this
        ' update leaves alone.
        If PDF_PrevXref >= 0 Then sb.Append(" /Prev " & PDF_PrevXref)
        If PDF_OldInfo <> "" Then sb.Append(" /Info " & PDF_OldInfo)
        sb.Append(" >>" & vbLf & "startxref" & vbLf & xrefPos & vbLf & "%%EOF" & vbLf)
        PDF_PutString(pdfFileNum, sb.ToString)

        PDF_IsOpen = False
        Return True

ErrClose:
        PDF_IsOpen = False
        Return False

    End Function

    Public Function PDFwrite_BeginPage(ByVal pdfFileName As String, ByVal pageWidth As Double, ByVal pageHeight As Double, ByVal pdfFileNum As Integer) As Boolean

        ' Beginning a page ends the page still open, so pages cannot overlap.
        If PDF_PageContent IsNot Nothing Then PDFwrite_EndPage(pdfFileName, pdfFileNum)
        PDF_PageContent = New IO.MemoryStream
        PDF_PageWidth = pageWidth
        PDF_PageHeight = pageHeight
        ' An inline image left open belonged to the ended page; the flag starts clear for the new
        ' page.
        PDF_InlineImageOpen = False
        Return True

    End Function

    Public Function PDFwrite_EndPage(ByVal pdfFileName As String, ByVal pdfFileNum As Integer) As Boolean

        Dim contentObj As Integer
        Dim pageObj As Integer

        If PDF_PageContent Is Nothing Then Return False
        ' The inline image is closed first so the content stream does not end inside raw image
        ' bytes.
        If PDF_InlineImageOpen Then PDFwrite_AddPageObject_EndImageData(pdfFileName, pdfFileNum)

        ' The content is written as one unfiltered stream; the page object gets the next number
        ' and points to it and to the shared resource dictionary.
        contentObj = PDF_NewObj()
        PDF_WriteStreamObj(pdfFileNum, contentObj, "", PDF_PageContent.ToArray)
        PDF_PageContent = Nothing

        pageObj = PDF_NewObj()
        PDF_WriteObj(pdfFileNum, pageObj, "<< /Type /Page /Parent " & PDF_PagesObj & " 0 R /MediaBox [0 0 " & PDF_Num(PDF_PageWidth) & " " & PDF_Num(PDF_PageHeight) & "] /Resources " & PDF_ResObj & " 0 R /Contents " & contentObj & " 0 R >>")
        PDF_PageObjs.Add(pageObj)
        Return True

    End Function

    ''' <summary>
    ''' Bytes for the open image data stream, else for the open form or page content.
    ''' </summary>
    Public Function PDFwrite_WriteBytes(ByVal pdfFileName As String, ByRef dataBytes() As Byte, ByVal pdfFileNum As Integer) As Boolean

        If dataBytes Is Nothing Then Return False
        ' PDF_DataOut picks the target: the open image data stream first, then the open form, then
        ' the open page; with none open the bytes are dropped. A null array returns False.
        PDF_DataOut(pdfFileNum, dataBytes)
        Return True

    End Function

    Public Function PDFwrite_WriteString(ByVal pdfFileName As String, ByVal dataString As String, ByVal pdfFileNum As Integer) As Boolean

        PDF_DataOut(pdfFileNum, PDF_StrBytes(dataString))
        Return True

    End Function

    Public Function PDFwrite_AddComment(ByVal pdfFileName As String, ByVal commentText As String, ByVal pdfFileNum As Integer) As Boolean

        ' Line breaks become spaces because a comment ends at the end of its line; the rest of a
        ' multi-line text would otherwise be read as content operators or file syntax.
        Dim s As String = "% " & Replace(Replace(commentText, vbCr, " "), vbLf, " ") & vbLf

        ' Inside a form or page the comment goes into the buffered content stream; otherwise it is
        ' written into the file between objects.
        If PDF_FormContent IsNot Nothing Or PDF_PageContent IsNot Nothing Then
            PDF_PageOut(s)
        Else
            PDF_PutString(pdfFileNum, s)
        End If
        Return True

    End Function

#End Region

#Region "Page objects"

    ''' <summary>
    ''' Begins a 1-bit inline image painted in the given colour; its rows follow with WriteBytes
    ''' and AddPageObject_EndImageData closes it.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_BeginImageData_Raster1bit(ByVal pdfFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal posX As Double, ByVal posY As Double, ByVal sizeX As Double, ByVal sizeY As Double, ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer, ByVal pdfFileNum As Integer) As Boolean

        ' A still-open inline image is closed first, so inline images on a page never nest.
        If PDF_InlineImageOpen Then PDFwrite_AddPageObject_EndImageData(pdfFileName, pdfFileNum)
        ' Inside q, the fill colour is set and cm maps the image's unit square to sizeX by sizeY
        ' with its bottom at posY - sizeY; with posY 700 and sizeY 100 the image covers y 600 to
        ' 700. /IM true makes it a stencil painted in the fill colour.
        PDF_PageOut("q " & PDF_RGB(colorR, colorG, colorB) & " rg " & PDF_Num(sizeX) & " 0 0 " & PDF_Num(sizeY) & " " & PDF_Num(posX) & " " & PDF_Num(posY - sizeY) & " cm" & vbLf & _
                    "BI /W " & imgWidth & " /H " & imgHeight & " /IM true /BPC 1 /D [1 0] ID ")
        ' The rows the caller writes next with WriteBytes follow "ID " directly, so they must be
        ' exactly imgHeight rows of imgWidth bits, each padded to whole bytes.
        PDF_InlineImageOpen = True
        Return True

    End Function

    Public Function PDFwrite_AddPageObject_EndImageData(ByVal pdfFileName As String, ByVal pdfFileNum As Integer) As Boolean

        If Not PDF_InlineImageOpen Then Return False
        ' EI ends the image data and Q restores the colour and transformation saved by the q
        ' opened in BeginImageData.
        PDF_PageOut(vbLf & "EI Q" & vbLf)
        PDF_InlineImageOpen = False
        Return True

    End Function

    ''' <summary>
    ''' Fills a rectangle (bottom-left corner posX, posY) with a tiling pattern.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_ColoredPatternRect(ByVal pdfFileName As String, ByVal posX As Double, ByVal posY As Double, ByVal sizeX As Double, ByVal sizeY As Double, ByVal patternName As String, ByVal pdfFileNum As Integer) As Boolean

        ' "/Pattern cs" selects the pattern colour space so scn can take the pattern name as the
        ' fill; q...Q restores the previous fill afterwards.
        PDF_PageOut("q /Pattern cs " & PDF_Name(patternName) & " scn " & PDF_Num(posX) & " " & PDF_Num(posY) & " " & PDF_Num(sizeX) & " " & PDF_Num(sizeY) & " re f Q" & vbLf)
        Return True

    End Function

    Public Function PDFwrite_AddPageObject_FormXObject(ByVal pdfFileName As String, ByVal posX As Double, ByVal posY As Double, ByVal sizeX As Double, ByVal sizeY As Double, ByVal rotation As Integer, ByVal formName As String, ByVal pdfFileNum As Integer) As Boolean

        PDF_PlaceXObject(posX, posY, sizeX, sizeY, rotation, formName, "")
        Return True

    End Function

    Public Function PDFwrite_AddPageObject_ImageRef(ByVal pdfFileName As String, ByVal posX As Double, ByVal posY As Double, ByVal sizeX As Double, ByVal sizeY As Double, ByVal rotation As Integer, ByVal imgName As String, ByVal imgBitDepth As Integer, ByVal pdfFileNum As Integer) As Boolean

        'image masks paint in black
        PDF_PlaceXObject(posX, posY, sizeX, sizeY, rotation, imgName, "0 g ")
        Return True

    End Function

    Public Function PDFwrite_AddPageObject_ImageRef_1bit(ByVal pdfFileName As String, ByVal posX As Double, ByVal posY As Double, ByVal sizeX As Double, ByVal sizeY As Double, ByVal rotation As Integer, ByVal imgName As String, ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer, ByVal pdfFileNum As Integer) As Boolean

        ' The mask is painted in the given colour; colorR, colorG and colorB run 0 to 255.
        PDF_PlaceXObject(posX, posY, sizeX, sizeY, rotation, imgName, PDF_RGB(colorR, colorG, colorB) & " rg ")
        Return True

    End Function

    Public Function PDFwrite_AddPageObject_InvokeExtGState(ByVal pdfFileName As String, ByVal gsName As String, ByVal pdfFileNum As Integer) As Boolean

        ' There is no q...Q here, so the graphics state stays in force for the rest of the current
        ' content stream.
        PDF_PageOut(PDF_Name(gsName) & " gs" & vbLf)
        Return True

    End Function

    ''' <summary>
    ''' A filled rectangle hanging down from its top-left corner posX, posY.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_Rect(ByVal pdfFileName As String, ByVal posX As Double, ByVal posY As Double, ByVal sizeX As Double, ByVal sizeY As Double, ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer, ByVal pdfFileNum As Integer) As Boolean

        ' The rectangle's bottom edge is posY - sizeY: at posY 500 with sizeY 20 it covers y 480
        ' to 500.
        PDF_PageOut("q " & PDF_RGB(colorR, colorG, colorB) & " rg " & PDF_Num(posX) & " " & PDF_Num(posY - sizeY) & " " & PDF_Num(sizeX) & " " & PDF_Num(sizeY) & " re f Q" & vbLf)
        Return True

    End Function

    ''' <summary>
    ''' One run of text on its baseline at posX, posY, turned clockwise by textRotation degrees
    ''' (the AFP inline direction). A horizontal scale of 0 means 100 percent; spaceAdd is added to
    ''' each space (Tw) and charAdd to every character (Tc). An unknown font name draws in DEFAULT.
    ''' </summary>
    Public Function PDFwrite_AddPageObject_Text_Bytes(ByVal pdfFileName As String, ByRef textBytes() As Byte, ByVal textLen As Integer, ByVal posX As Double, ByVal posY As Double, ByVal fontName As String, ByVal fontSize As Double, ByVal textRotation As Integer, ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer, ByVal hScale As Double, ByVal spaceAdd As Double, ByVal charAdd As Double, ByVal pdfFileNum As Integer) As Boolean

        Dim s As New System.Text.StringBuilder
        ' The angle in radians for the text matrix below.
        Dim a As Double = textRotation * Math.PI / 180

        ' Empty text draws nothing and returns False.
        If textLen < 1 Then Return False
        If Not PDF_ResFonts.ContainsKey(fontName) Then fontName = "DEFAULT"
        If hScale = 0 Then hScale = 100

        ' Every run is wrapped in q...Q, so its font, colour, scale, word and character spacing
        ' are restored afterwards and do not carry into the next run.
        s.Append("q BT " & PDF_Name(fontName) & " " & PDF_Num(fontSize) & " Tf " & PDF_RGB(colorR, colorG, colorB) & " rg " & PDF_Num(hScale) & " Tz ")
        If spaceAdd <> 0 Then s.Append(PDF_Num(spaceAdd) & " Tw ")
        If charAdd <> 0 Then s.Append(PDF_Num(charAdd) & " Tc ")
        ' The matrix [cos -sin sin cos x y] turns the baseline clockwise: at 90 degrees it is [0
        ' -1 1 0 x y], so the text runs downwards from posX, posY.
        s.Append(PDF_Num(Math.Cos(a)) & " " & PDF_Num(-Math.Sin(a)) & " " & PDF_Num(Math.Sin(a)) & " " & PDF_Num(Math.Cos(a)) & " " & PDF_Num(posX) & " " & PDF_Num(posY) & " Tm ")
        s.Append(PDF_TextString(textBytes, textLen) & " Tj ET Q" & vbLf)
        PDF_PageOut(s.ToString)
        Return True

    End Function

#End Region

#Region "Resources"

    ''' <summary>
    ''' Starts a form XObject; page objects go into it until AddRes_EndFormXObject.
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginFormXObject(ByVal pdfFileName As String, ByVal formWidth As Double, ByVal formHeight As Double, ByVal formName As String, ByVal formColorSpace As String, ByVal pdfFileNum As Integer) As Boolean

        ' A form still open is ended first; forms do not nest.
        If PDF_FormContent IsNot Nothing Then PDFwrite_AddRes_EndFormXObject(pdfFileName, pdfFileNum)
        ' From here PDF_PageOut and PDF_DataOut fill the form's buffer instead of the page's.
        PDF_FormContent = New IO.MemoryStream
        PDF_FormName = formName
        PDF_FormWidth = formWidth
        PDF_FormHeight = formHeight
        PDF_FormColorSpace = formColorSpace
        Return True

    End Function

    Public Function PDFwrite_AddRes_EndFormXObject(ByVal pdfFileName As String, ByVal pdfFileNum As Integer) As Boolean

        Dim objNum As Integer
        Dim grp As String = ""

        If PDF_FormContent Is Nothing Then Return False
        ' With a colour space given, the form becomes a transparency group in that space; the
        ' value is inserted as PDF syntax exactly as passed.
        If PDF_FormColorSpace <> "" Then grp = " /Group << /S /Transparency /CS " & PDF_FormColorSpace & " >>"
        objNum = PDF_NewObj()
        ' The form uses the shared resource dictionary too, so it can draw any named font, image
        ' or pattern.
        PDF_WriteStreamObj(pdfFileNum, objNum, "/Type /XObject /Subtype /Form /BBox [0 0 " & PDF_Num(PDF_FormWidth) & " " & PDF_Num(PDF_FormHeight) & "]" & grp & " /Resources " & PDF_ResObj & " 0 R", PDF_FormContent.ToArray)
        PDF_FormContent = Nothing
        PDF_ResXObjects(PDF_FormName) = objNum
        ' The box size is kept so PDF_PlaceXObject can scale the form to the size asked for when
        ' it is drawn.
        PDF_FormSizes(PDF_FormName) = New Double() {PDF_FormWidth, PDF_FormHeight}
        Return True

    End Function

    ''' <summary>
    ''' A one-component JPEG band whose samples index the named colour space (AddRes_ColorSpace_IndexedCMYK).
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginImageData_Jpeg8bit(ByVal pdfFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal colorSpaceName As String, ByVal imgName As String, ByVal pdfFileNum As Integer) As Boolean

        Dim cs As String = "/DeviceGray"

        ' A known colour space name is referenced by object number; an unknown name falls back to
        ' plain DeviceGray.
        If PDF_ResColorSpaces.ContainsKey(colorSpaceName) Then cs = PDF_ResColorSpaces(colorSpaceName) & " 0 R"
        ' The object header and stream start are written to the file now; the JPEG bytes follow
        ' through WriteBytes until AddRes_EndImageData.
        PDF_BeginResStream(pdfFileNum, imgName, "/Type /XObject /Subtype /Image /Width " & imgWidth & " /Height " & imgHeight & " /ColorSpace " & cs & " /BitsPerComponent 8 /Filter /DCTDecode")
        Return True

    End Function

    Public Function PDFwrite_AddRes_BeginImageData_Raster1bit(ByVal pdfFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgName As String, ByVal pdfFileNum As Integer) As Boolean

        ' Decode [1 0] makes the 1 bits of the mask paint, the opposite of the default.
        PDF_BeginResStream(pdfFileNum, imgName, "/Type /XObject /Subtype /Image /Width " & imgWidth & " /Height " & imgHeight & " /ImageMask true /BitsPerComponent 1 /Decode [1 0]")
        Return True

    End Function

    Public Function PDFwrite_AddRes_BeginImageData_TiffGroup4(ByVal pdfFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgName As String, ByVal pdfFileNum As Integer) As Boolean

        ' K -1 selects pure two-dimensional (Group 4) coding for the stream's data.
        PDF_BeginResStream(pdfFileNum, imgName, "/Type /XObject /Subtype /Image /Width " & imgWidth & " /Height " & imgHeight & " /ImageMask true /BitsPerComponent 1 /Filter /CCITTFaxDecode /DecodeParms << /K -1 /Columns " & imgWidth & " /Rows " & imgHeight & " >>")
        Return True

    End Function

    ''' <summary>
    ''' Ends the image data begun by an AddRes_BeginImageData_* call; the stream length is taken
    ''' from the bytes that reached the file. Nothing happens when no image data is open.
    ''' </summary>
    Public Function PDFwrite_AddRes_EndImageData(ByVal pdfFileName As String, ByVal imgByteCount As Integer, ByVal pdfFileNum As Integer) As Boolean

        Return PDF_EndResStream(pdfFileNum)

    End Function

    ''' <summary>
    ''' Starts a Type 3 font drawn from 1-bit glyph rasters; AddRes_Type3char_RasterString_1bit adds
    ''' each glyph and AddRes_EndType3Font writes the font. Glyph units are pixels: at the font size
    ''' dpiX / 72 that the caller uses, one pixel is 72 / dpi points.
    ''' </summary>
    Public Function PDFwrite_AddRes_BeginType3Font(ByVal pdfFileName As String, ByVal pdfFontID As String, ByVal firstCharVal As Integer, ByVal lastCharVal As Integer, ByRef charWidths() As Integer, ByVal fontDPIx As Integer, ByVal fontDPIy As Integer, ByVal fontMaxWidth As Integer, ByVal fontMaxHeight As Integer, ByVal fontName As String, ByVal pdfFileNum As Integer) As Boolean

        Dim i As Integer

        ' A dpi below 1 becomes 72 horizontally; the vertical dpi then defaults to the horizontal
        ' one.
        If fontDPIx < 1 Then fontDPIx = 72
        If fontDPIy < 1 Then fontDPIy = fontDPIx
        PDF_T3FontID = pdfFontID
        PDF_T3First = firstCharVal
        PDF_T3Last = lastCharVal
        ' The arrays are indexed directly by character code, so they are sized to the last code;
        ' codes below firstCharVal stay unused.
        ReDim PDF_T3Widths(lastCharVal)
        ReDim PDF_T3Procs(lastCharVal)
        For i = firstCharVal To lastCharVal
            ' Widths given by the caller are taken for the range; codes beyond the caller's array
            ' keep width 0 until a glyph sets them.
            If charWidths IsNot Nothing AndAlso i <= UBound(charWidths) Then PDF_T3Widths(i) = charWidths(i)
        Next i
        ' Scale times the font size dpiX / 72 gives one pixel in points. At 300 dpi on both axes
        ' the scale is 0.0576, and 0.0576 * 300 / 72 = 0.24 = 72 / 300 points per pixel; the
        ' vertical uses dpiY for 72 / dpiY.
        PDF_T3ScaleX = (72 / fontDPIx) * (72 / fontDPIx)
        PDF_T3ScaleY = (72 / fontDPIx) * (72 / fontDPIy)
        ' The box starts from the caller's maximum glyph size; glyphs outside it widen it in
        ' AddRes_Type3char_RasterString_1bit.
        PDF_T3BBox(0) = 0 : PDF_T3BBox(1) = 0 : PDF_T3BBox(2) = fontMaxWidth : PDF_T3BBox(3) = fontMaxHeight
        Return True

    End Function

    ''' <summary>
    ''' One glyph: charData holds numRows rows of numCols bits, each row padded to whole bytes, 1
    ''' bits inked. The raster's top row sits baselineOffset pixels above the baseline and its left
    ''' edge aSpace pixels right of the origin.
    ''' </summary>
    Public Function PDFwrite_AddRes_Type3char_RasterString_1bit(ByVal pdfFileName As String, ByVal charVal As Integer, ByVal numCols As Integer, ByVal numRows As Integer, ByVal fontDPIx As Integer, ByVal fontDPIy As Integer, ByVal charData As String, ByVal charWidth As Integer, ByVal baselineOffset As Integer, ByVal aSpace As Integer, ByVal pdfFileNum As Integer) As Boolean

        Dim objNum As Integer
        Dim ms As New IO.MemoryStream
        Dim b() As Byte

        ' Nothing is added outside a font or outside the range given to BeginType3Font.
        If PDF_T3FontID = "" Or charVal < PDF_T3First Or charVal > PDF_T3Last Then Return False
        ' Without data the glyph is an empty d1 procedure that only advances by charWidth.
        If charData = "" Or numCols < 1 Or numRows < 1 Then
            b = PDF_StrBytes(charWidth & " 0 0 0 0 0 d1" & vbLf)
            ms.Write(b, 0, b.Length)
        Else
            ' d1 gives the advance and the glyph box, and declares the glyph colourless so the
            ' mask paints in the text's fill colour. With numRows 20 and baselineOffset 15 the
            ' raster spans y -5 to 15.
            b = PDF_StrBytes(charWidth & " 0 " & aSpace & " " & (baselineOffset - numRows) & " " & (aSpace + numCols) & " " & baselineOffset & " d1" & vbLf & _
                             "q " & numCols & " 0 0 " & numRows & " " & aSpace & " " & (baselineOffset - numRows) & " cm" & vbLf & _
                             "BI /W " & numCols & " /H " & numRows & " /IM true /BPC 1 /D [1 0] ID ")
            ms.Write(b, 0, b.Length)
            ' charData is turned into bytes one character each through PDF_StrBytes, so it must
            ' hold one character per raster byte.
            b = PDF_StrBytes(charData)
            ms.Write(b, 0, b.Length)
            b = PDF_StrBytes(vbLf & "EI Q" & vbLf)
            ms.Write(b, 0, b.Length)
            ' The font box grows to hold every glyph raster drawn.
            PDF_T3BBox(0) = Math.Min(PDF_T3BBox(0), aSpace)
            PDF_T3BBox(1) = Math.Min(PDF_T3BBox(1), baselineOffset - numRows)
            PDF_T3BBox(2) = Math.Max(PDF_T3BBox(2), aSpace + numCols)
            PDF_T3BBox(3) = Math.Max(PDF_T3BBox(3), baselineOffset)
        End If
        ' Each glyph's procedure is written at once as its own stream object, before the font
        ' object that refers to it.
        objNum = PDF_NewObj()
        PDF_WriteStreamObj(pdfFileNum, objNum, "", ms.ToArray)
        PDF_T3Procs(charVal) = objNum
        PDF_T3Widths(charVal) = charWidth
        Return True

    End Function

    Public Function PDFwrite_AddRes_EndType3Font(ByVal pdfFileName As String, ByVal firstCharVal As Integer, ByVal lastCharVal As Integer, ByVal pdfFileNum As Integer) As Boolean

        Dim s As New System.Text.StringBuilder
        Dim i As Integer
        Dim objNum As Integer

        If PDF_T3FontID = "" Then Return False
        ' The box, widths and glyph procedures are in glyph pixels; the FontMatrix converts them
        ' to text space.
        s.Append("<< /Type /Font /Subtype /Type3 /FontBBox [" & PDF_T3BBox(0) & " " & PDF_T3BBox(1) & " " & PDF_T3BBox(2) & " " & PDF_T3BBox(3) & "]")
        ' PDF_Num8 keeps eight decimals: at 1000 dpi the scale 0.005184 would become 0.0052 with
        ' four.
        s.Append(" /FontMatrix [" & PDF_Num8(PDF_T3ScaleX) & " 0 0 " & PDF_Num8(PDF_T3ScaleY) & " 0 0] /CharProcs <<")
        For i = PDF_T3First To PDF_T3Last
            ' Only codes that received a glyph get a procedure; the glyph is named /g plus its
            ' code, for example /g65.
            If PDF_T3Procs(i) <> 0 Then s.Append(" /g" & i & " " & PDF_T3Procs(i) & " 0 R")
        Next i
        ' Differences starting at the first code names every code of the range in order, including
        ' codes with no procedure, which then draw nothing.
        s.Append(" >> /Encoding << /Type /Encoding /Differences [" & PDF_T3First)
        For i = PDF_T3First To PDF_T3Last
            s.Append(" /g" & i)
        Next i
        s.Append("] >> /FirstChar " & PDF_T3First & " /LastChar " & PDF_T3Last & " /Widths [")
        For i = PDF_T3First To PDF_T3Last
            s.Append(PDF_T3Widths(i) & " ")
        Next i
        s.Append("] /Resources << >> >>")
        objNum = PDF_NewObj()
        PDF_WriteObj(pdfFileNum, objNum, s.ToString)
        ' The font enters the font resources under its ID; clearing PDF_T3FontID ends the font, so
        ' CloseFile will not write it again.
        PDF_ResFonts(PDF_T3FontID) = objNum
        PDF_T3FontID = ""
        Return True

    End Function

    ''' <summary>
    ''' An Indexed colour space over DeviceCMYK with 256 entries of 4 bytes.
    ''' </summary>
    Public Function PDFwrite_AddRes_ColorSpace_IndexedCMYK(ByVal pdfFileName As String, ByVal colorSpaceName As String, ByRef lookupBytes() As Byte, ByVal pdfFileNum As Integer) As Boolean

        Dim s As New System.Text.StringBuilder
        Dim i As Integer
        Dim objNum As Integer

        ' hival 255 means 256 entries of four CMYK bytes each, written as a hex string.
        s.Append("[/Indexed /DeviceCMYK 255 <")
        For i = 0 To 1023
            ' 1024 bytes are always written; entries the lookup does not cover are filled with 00.
            If i <= UBound(lookupBytes) Then s.Append(lookupBytes(i).ToString("X2")) Else s.Append("00")
        Next i
        s.Append(">]")
        objNum = PDF_NewObj()
        PDF_WriteObj(pdfFileNum, objNum, s.ToString)
        PDF_ResColorSpaces(colorSpaceName) = objNum
        Return True

    End Function

    ''' <summary>
    ''' A coloured tiling pattern whose tile is a 1-bit raster (imgWidth x imgHeight pixels, 1 bits
    ''' painted in the colour) drawn tileWidth x tileHeight points; the tile's top-left corner lies
    ''' at originX, originY on the page.
    ''' </summary>
    Public Function PDFwrite_AddRes_ColoredTilePatternBytes_1bit(ByVal pdfFileName As String, ByVal patternName As String, ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer, ByRef imgBytes() As Byte, ByVal imgByteCount As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal tileWidth As Double, ByVal tileHeight As Double, ByVal stepX As Double, ByVal stepY As Double, ByVal originX As Double, ByVal originY As Double, ByVal pdfFileNum As Integer) As Boolean

        Return PDF_TilePattern(pdfFileNum, patternName, PDF_RGB(colorR, colorG, colorB) & " rg ", "/IM true /BPC 1 /D [1 0]", imgBytes, imgByteCount, imgWidth, imgHeight, tileWidth, tileHeight, stepX, stepY, originX, originY)

    End Function

    ''' <summary>
    ''' As the 1-bit pattern, with an 8-bit grey tile.
    ''' </summary>
    Public Function PDFwrite_AddRes_ColoredTilePatternBytes_8bitGrey(ByVal pdfFileName As String, ByVal patternName As String, ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer, ByRef imgBytes() As Byte, ByVal imgByteCount As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal tileWidth As Double, ByVal tileHeight As Double, ByVal stepX As Double, ByVal stepY As Double, ByVal originX As Double, ByVal originY As Double, ByVal pdfFileNum As Integer) As Boolean

        Return PDF_TilePattern(pdfFileNum, patternName, "", "/CS /G /BPC 8", imgBytes, imgByteCount, imgWidth, imgHeight, tileWidth, tileHeight, stepX, stepY, originX, originY)

    End Function

    ''' <summary>
    ''' Graphics state: the three flags set overprint for strokes, overprint for fills and
    ''' overprint mode 1; alphas are in percent.
    ''' </summary>
    Public Function PDFwrite_AddRes_ExtGState(ByVal pdfFileName As String, ByVal gsName As String, ByVal overprintStroke As Boolean, ByVal overprintFill As Boolean, ByVal overprintMode As Boolean, ByVal blendMode As String, ByVal alphaStroke As Single, ByVal alphaFill As Single, ByVal pdfFileNum As Integer) As Boolean

        Dim objNum As Integer = PDF_NewObj()

        ' LCase(CStr(True)) gives "true", the PDF boolean. Alphas are divided by 100, so 50 gives
        ' 0.5; the blend mode goes through PDF_Name, so "Multiply" becomes /Multiply.
        PDF_WriteObj(pdfFileNum, objNum, "<< /Type /ExtGState /OP " & LCase(CStr(overprintStroke)) & " /op " & LCase(CStr(overprintFill)) & " /OPM " & IIf(overprintMode, 1, 0) & _
                     " /BM " & PDF_Name(blendMode) & " /CA " & PDF_Num(alphaStroke / 100) & " /ca " & PDF_Num(alphaFill / 100) & " >>")
        PDF_ResExtGStates(gsName) = objNum
        Return True

    End Function

    ''' <summary>
    ''' Adds a font object (with the objects it refers to) taken from another PDF file; fontOffset is
    ''' what PDFread_GetMostUsefulFontOffset returned.
    ''' </summary>
    Public Function PDFwrite_AddRes_FontFromPDFfile(ByVal pdfFileName As String, ByVal fontPDFfileName As String, ByVal fontOffset As Long, ByVal pdfFontID As String, ByVal pdfFileNum As Integer, ByVal fontPDFfileNum As Integer) As Boolean

        Dim objNum As Integer

        On Error GoTo ErrFont
        ' The source file is loaded or taken from the cache; fontOffset is a position in its
        ' cached text, as PDFread_GetMostUsefulFontOffset returns it.
        If Not PDF_SrcLoad(fontPDFfileName, fontPDFfileNum) Then Return False
        ' Each call gets a new number map, so objects shared with a font copied earlier are copied
        ' again under new numbers.
        objNum = PDF_CopySrcObject(CInt(fontOffset), New Dictionary(Of Integer, Integer), pdfFileNum)
        If objNum < 1 Then Return False
        PDF_ResFonts(pdfFontID) = objNum
        Return True

ErrFont:
        Return False

    End Function

    Public Function PDFwrite_AddRes_Jpeg(ByVal pdfFileName As String, ByVal jpgFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgByteCount As Integer, ByVal imgBitDepth As Integer, ByVal imgName As String, ByVal pdfFileNum As Integer) As Boolean

        Dim jpgBytes() As Byte

        On Error GoTo ErrJpeg
        jpgBytes = IO.File.ReadAllBytes(jpgFileName)
        ' Any error reading the file returns False.
        PDF_JpegObj(pdfFileNum, imgName, jpgBytes, imgWidth, imgHeight, imgBitDepth)
        Return True

ErrJpeg:
        Return False

    End Function

    ''' <summary>
    ''' JPEG data in a stream; pixelBits is the bitmap's bits per pixel (8 grey, else colour).
    ''' </summary>
    Public Function PDFwrite_AddRes_JpegStream(ByVal pdfFileName As String, ByVal jpgStream As IO.MemoryStream, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal bitsPerComponent As Integer, ByVal pixelBits As Integer, ByVal imgName As String, ByVal pdfFileNum As Integer) As Boolean

        ' pixelBits selects the colour space in PDF_JpegObj.
        PDF_JpegObj(pdfFileNum, imgName, jpgStream.ToArray, imgWidth, imgHeight, pixelBits)
        Return True

    End Function

    ''' <summary>
    ''' A 1-bit image mask from rows padded to whole bytes, 1 bits painted.
    ''' </summary>
    Public Function PDFwrite_AddRes_RasterBytes_1bit(ByVal pdfFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef imgBytes() As Byte, ByVal imgByteCount As Integer, ByVal imgName As String, ByVal pdfFileNum As Integer) As Boolean

        Dim objNum As Integer = PDF_NewObj()
        Dim b() As Byte

        ' Only the first imgByteCount bytes, capped at the array's length, go into the stream; a
        ' count of 0 or less gives an empty stream.
        ReDim b(Math.Max(imgByteCount, 0) - 1)
        If imgByteCount > 0 Then Array.Copy(imgBytes, b, Math.Min(imgByteCount, imgBytes.Length))
        PDF_WriteStreamObj(pdfFileNum, objNum, "/Type /XObject /Subtype /Image /Width " & imgWidth & " /Height " & imgHeight & " /ImageMask true /BitsPerComponent 1 /Decode [1 0]", b)
        PDF_ResXObjects(imgName) = objNum
        Return True

    End Function

    ''' <summary>
    ''' A CCITT image from a TIFF file: its strips (0-based offsets and lengths) are joined into one
    ''' stream. ccittType 1 = Group 3 1-D, 2 = Group 3 2-D, 4 = Group 4; whiteIsZero 1 when set bits
    ''' are black.
    ''' </summary>
    Public Function PDFwrite_AddRes_Tiff_Group3or4(ByVal pdfFileName As String, ByVal tifFileName As String, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByRef stripOffsets() As Long, ByRef stripLengths() As Integer, ByVal stripCount As Integer, ByVal totalLength As Integer, ByVal whiteIsZero As Integer, ByVal ccittType As Integer, ByVal imgName As String, ByVal pdfFileNum As Integer) As Boolean

        Dim tifBytes() As Byte
        Dim ms As New IO.MemoryStream
        Dim i As Integer
        Dim k As Integer
        Dim objNum As Integer
        Dim dec As String = ""

        On Error GoTo ErrTiff
        ' Unknown types return False before the file is read or an object number is taken.
        Select Case ccittType
            Case 4 : k = -1
            Case 2 : k = 1
            Case 1 : k = 0
            Case Else : Return False
        End Select
        tifBytes = IO.File.ReadAllBytes(tifFileName)
        For i = 0 To stripCount - 1
            ' Strips are joined in the order given; each offset is a 0-based position in the TIFF
            ' file.
            ms.Write(tifBytes, CInt(stripOffsets(i)), stripLengths(i))
        Next i
        ' Decode [1 0] is added when whiteIsZero is 0, turning round which sample value the mask
        ' paints.
        If whiteIsZero = 0 Then dec = " /Decode [1 0]"
        objNum = PDF_NewObj()
        PDF_WriteStreamObj(pdfFileNum, objNum, "/Type /XObject /Subtype /Image /Width " & imgWidth & " /Height " & imgHeight & " /ImageMask true /BitsPerComponent 1" & dec & " /Filter /CCITTFaxDecode /DecodeParms << /K " & k & " /Columns " & imgWidth & " /Rows " & imgHeight & " >>", ms.ToArray)
        PDF_ResXObjects(imgName) = objNum
        Return True

ErrTiff:
        Return False

    End Function

    ''' <summary>
    ''' A transparency group form of groupWidth x groupHeight points that draws the first
    ''' imgCount named images over its whole area with the named graphics state.
    ''' </summary>
    Public Function PDFwrite_AddRes_TransparencyGroup(ByVal pdfFileName As String, ByVal groupName As String, ByRef imgNames() As String, ByVal imgCount As Integer, ByVal groupWidth As Double, ByVal groupHeight As Double, ByVal gsName As String, ByVal pdfFileNum As Integer) As Boolean

        Dim s As New System.Text.StringBuilder
        Dim i As Integer
        Dim objNum As Integer

        ' The graphics state is set once at the start of the form, so it applies to every image
        ' the group draws.
        s.Append(PDF_Name(gsName) & " gs" & vbLf)
        For i = 0 To Math.Min(imgCount, imgNames.Length) - 1
            ' Each image's unit square is scaled to the whole group area, so all images are drawn
            ' on top of each other in list order.
            s.Append("q " & PDF_Num(groupWidth) & " 0 0 " & PDF_Num(groupHeight) & " 0 0 cm " & PDF_Name(imgNames(i)) & " Do Q" & vbLf)
        Next i
        objNum = PDF_NewObj()
        PDF_WriteStreamObj(pdfFileNum, objNum, "/Type /XObject /Subtype /Form /BBox [0 0 " & PDF_Num(groupWidth) & " " & PDF_Num(groupHeight) & "] /Group << /S /Transparency >> /Resources " & PDF_ResObj & " 0 R", PDF_StrBytes(s.ToString))
        PDF_ResXObjects(groupName) = objNum
        ' The size is recorded like a form's, so placing a 200 x 100 group at 400 x 200 draws it
        ' at scale 2.
        PDF_FormSizes(groupName) = New Double() {groupWidth, groupHeight}
        Return True

    End Function

    ''' <summary>
    ''' Embeds a TrueType font file; metrics and widths are in 1/1000 of the em.
    ''' </summary>
    Public Function PDFwrite_AddRes_TrueTypeFont(ByVal pdfFileName As String, ByVal ttfFileName As String, ByVal pdfFontID As String, ByVal ttfPSname As String, ByVal ttfIsDecorative As Integer, ByVal ttfIsSerif As Integer, ByVal ttfIsMonospace As Integer, ByVal ttfIsItalic As Integer, ByVal ttfIsBold As Integer, ByVal ttfCapHeight As Integer, ByVal ttfFontBBoxXmin As Integer, ByVal ttfFontBBoxYmin As Integer, ByVal ttfFontBBoxXmax As Integer, ByVal ttfFontBBoxYmax As Integer, ByVal ttfMissingWidth As Integer, ByVal ttfStemV As Integer, ByVal ttfCharInc As Integer, ByVal ttfFontFullName As String, ByVal ttfVersionMajor As Integer, ByVal ttfVersionMinor As Integer, ByVal ttfFirstChar As Integer, ByVal ttfLastChar As Integer, ByRef ttfCharWidths() As Integer, ByVal pdfFileNum As Integer) As Boolean

        Dim ttfBytes() As Byte
        Dim fileObj As Integer
        Dim descObj As Integer
        Dim fontObj As Integer
        Dim flags As Integer
        Dim baseName As String
        Dim s As New System.Text.StringBuilder
        Dim i As Integer

        On Error GoTo ErrTTF
        ttfBytes = IO.File.ReadAllBytes(ttfFileName)
        ' The font's name is the PostScript name, or the full name when that is empty, with spaces
        ' removed: "Arial Bold" becomes /ArialBold.
        baseName = PDF_Name(Replace(IIf(ttfPSname = "", ttfFontFullName, ttfPSname), " ", ""))
        ' The flags add up the font descriptor flag bits: 1 fixed pitch, 2 serif, 4 symbolic, 32
        ' nonsymbolic, 64 italic and 262144 force bold. Each font is marked either symbolic or
        ' nonsymbolic.
        If ttfIsMonospace <> 0 Then flags = flags + 1
        If ttfIsSerif <> 0 Then flags = flags + 2
        If ttfIsDecorative <> 0 Then flags = flags + 4 Else flags = flags + 32
        If ttfIsItalic <> 0 Then flags = flags + 64
        If ttfIsBold <> 0 Then flags = flags + 262144

        fileObj = PDF_NewObj()
        ' The font file is stored unfiltered, so /Length1, the length of the font program, equals
        ' the stream length.
        PDF_WriteStreamObj(pdfFileNum, fileObj, "/Length1 " & ttfBytes.Length, ttfBytes)
        descObj = PDF_NewObj()
        ' Ascent and descent are taken from the bounding box's top and bottom; an italic font gets
        ' a fixed italic angle of -12.
        PDF_WriteObj(pdfFileNum, descObj, "<< /Type /FontDescriptor /FontName " & baseName & " /Flags " & flags & _
                     " /FontBBox [" & ttfFontBBoxXmin & " " & ttfFontBBoxYmin & " " & ttfFontBBoxXmax & " " & ttfFontBBoxYmax & "] /ItalicAngle " & IIf(ttfIsItalic <> 0, -12, 0) & _
                     " /Ascent " & ttfFontBBoxYmax & " /Descent " & ttfFontBBoxYmin & " /CapHeight " & ttfCapHeight & " /StemV " & ttfStemV & _
                     " /MissingWidth " & ttfMissingWidth & " /FontFile2 " & fileObj & " 0 R >>")
        s.Append("<< /Type /Font /Subtype /TrueType /BaseFont " & baseName & " /FirstChar " & ttfFirstChar & " /LastChar " & ttfLastChar & " /Widths [")
        For i = ttfFirstChar To ttfLastChar
            ' A code outside the caller's width array gets the missing width.
            If ttfCharWidths IsNot Nothing AndAlso i >= 0 AndAlso i <= UBound(ttfCharWidths) Then s.Append(ttfCharWidths(i) & " ") Else s.Append(ttfMissingWidth & " ")
        Next i
        s.Append("] /FontDescriptor " & descObj & " 0 R")
        ' Only non-decorative fonts get WinAnsiEncoding; a decorative (symbolic) font keeps its
        ' own built-in encoding.
        If ttfIsDecorative = 0 Then s.Append(" /Encoding /WinAnsiEncoding")
        s.Append(" >>")
        fontObj = PDF_NewObj()
        PDF_WriteObj(pdfFileNum, fontObj, s.ToString)
        PDF_ResFonts(pdfFontID) = fontObj
        Return True

ErrTTF:
        Return False

    End Function

    ''' <summary>
    ''' One of the standard 14 fonts under a resource name.
    ''' </summary>
    Public Function PDFwrite_AddRes_Type1Font(ByVal pdfFileName As String, ByVal baseFontName As String, ByVal pdfFontID As String, ByVal pdfFileNum As Integer) As Boolean

        Dim objNum As Integer = PDF_NewObj()

        ' No font file is embedded; the font is named only, with WinAnsiEncoding.
        PDF_WriteObj(pdfFileNum, objNum, "<< /Type /Font /Subtype /Type1 /BaseFont " & PDF_Name(baseFontName) & " /Encoding /WinAnsiEncoding >>")
        PDF_ResFonts(pdfFontID) = objNum
        Return True

    End Function

#End Region

#Region "Reading fonts from a PDF file"

    ''' <summary>
    ''' The file offset of the font in a PDF file that is best to copy: a simple font with an
    ''' embedded font file and the most widths. 0 when there is none.
    ''' </summary>
    Public Function PDFread_GetMostUsefulFontOffset(ByVal pdfFileName As String, ByVal pdfFileNum As Integer) As Long

        Dim bestOffset As Long = 0
        Dim bestScore As Integer = -1
        Dim score As Integer
        Dim v As String
        Dim st As String
        Dim w As String
        Dim fd As String

        On Error GoTo ErrRead
        If Not PDF_SrcLoad(pdfFileName, pdfFileNum) Then Return 0
        ' Every indexed object, including those unpacked from object streams, is checked to see
        ' whether it is a simple font dictionary.
        For Each kv As KeyValuePair(Of Integer, Integer) In PDF_SrcIndex
            v = PDF_SrcObjectValue(PDF_SrcText, kv.Value)
            If Not v.StartsWith("<<") Then Continue For
            If Trim(PDF_DictGet(v, "Type")) <> "/Font" Then Continue For
            st = Trim(PDF_DictGet(v, "Subtype"))
            If st <> "/TrueType" And st <> "/Type1" And st <> "/MMType1" Then Continue For
            score = 0
            ' The widths array can be given directly or by reference; PDF_SrcResolve gives its
            ' value either way.
            w = PDF_SrcResolve(PDF_DictGet(v, "Widths"))
            If w <> "" Then score = score + PDF_Numbers(w).Count
            fd = PDF_SrcResolve(PDF_DictGet(v, "FontDescriptor"))
            ' "/FontFile" also matches /FontFile2 and /FontFile3. The bonus outweighs any widths
            ' count, so an embedded font with 95 widths (100095) beats an unembedded one with 224
            ' (224).
            If fd.Contains("/FontFile") Then score = score + 100000
            ' Only a strictly higher score replaces the best, so on a tie the font met first in
            ' the index's order wins.
            If score > bestScore Then
                bestScore = score
                bestOffset = kv.Value
            End If
        Next
        Return bestOffset

ErrRead:
        Return 0

    End Function

    ''' <summary>
    ''' The widths of the font at fontOffset, in points at pointSize, indexed by character code
    ''' 0 to retLastChar. Returns how many widths the font lists.
    ''' </summary>
    Public Function PDFread_GetFontInfo_TrueTypeCharWidths_Points(ByVal pdfFileName As String, ByVal fontOffset As Long, ByVal pointSize As Double, ByRef retCharWidths() As Single, ByRef retFirstChar As Integer, ByRef retLastChar As Integer, ByVal pdfFileNum As Integer) As Integer

        Dim v As String
        Dim w As List(Of Double)
        Dim i As Integer

        On Error GoTo ErrRead
        If Not PDF_SrcLoad(pdfFileName, pdfFileNum) Then Return 0
        v = PDF_SrcObjectValue(PDF_SrcText, CInt(fontOffset))
        ' FirstChar and LastChar may be references; Val of an empty value gives 0.
        retFirstChar = CInt(Val(PDF_SrcResolve(PDF_DictGet(v, "FirstChar"))))
        retLastChar = CInt(Val(PDF_SrcResolve(PDF_DictGet(v, "LastChar"))))
        w = PDF_Numbers(PDF_SrcResolve(PDF_DictGet(v, "Widths")))
        ' When the widths array is longer than LastChar says, LastChar is raised to cover every
        ' listed width.
        If retLastChar < retFirstChar + w.Count - 1 Then retLastChar = retFirstChar + w.Count - 1
        ReDim retCharWidths(Math.Max(retLastChar, 0))
        For i = 0 To w.Count - 1
            ' Widths are in 1/1000 of the text size: a width of 500 at 12 points gives 6 points.
            ' Codes below 0 are skipped.
            If retFirstChar + i >= 0 Then retCharWidths(retFirstChar + i) = CSng(w(i) * pointSize / 1000)
        Next i
        Return w.Count

ErrRead:
        Return 0

    End Function

#End Region

#Region "Text stream entries"

    Public Function PDF_BuildStreamEntryEx_Text_BeginText() As String
        Return "BT" & vbLf
    End Function

    Public Function PDF_BuildStreamEntryEx_Text_EndText() As String
        Return "ET" & vbLf
    End Function

    Public Function PDF_BuildStreamEntryEx_Text_SetFont(ByVal fontName As String, ByVal fontSize As Double) As String
        ' Like Text_Bytes, a font name that is not registered becomes DEFAULT.
        If Not PDF_ResFonts.ContainsKey(fontName) Then fontName = "DEFAULT"
        Return PDF_Name(fontName) & " " & PDF_Num(fontSize) & " Tf" & vbLf
    End Function

    ''' <summary>
    ''' Horizontal scale in percent; 0 means 100.
    ''' </summary>
    Public Function PDF_BuildStreamEntryEx_Text_SetHScale(ByVal hScale As Double) As String
        If hScale = 0 Then hScale = 100
        Return PDF_Num(hScale) & " Tz" & vbLf
    End Function

    Public Function PDF_BuildStreamEntryEx_Text_SetAdditionalSpaceWidth(ByVal spaceAdd As Double) As String
        Return PDF_Num(spaceAdd) & " Tw" & vbLf
    End Function

    Public Function PDF_BuildStreamEntryEx_Text_SetTransformOffset(ByVal posX As Double, ByVal posY As Double) As String
        ' The text matrix is set to a plain translation, so any rotation from an earlier Tm is
        ' cleared.
        Return "1 0 0 1 " & PDF_Num(posX) & " " & PDF_Num(posY) & " Tm" & vbLf
    End Function

    Public Function PDF_BuildStreamEntryEx_Text_AddText(ByRef textBytes() As Byte, ByVal textLen As Integer) As String
        Return PDF_TextString(textBytes, textLen) & " Tj" & vbLf
    End Function

    ''' <summary>
    ''' A filled rectangle (top-left corner posX, posY) placed between text entries: the text
    ''' object is ended around it and begun again, so the text state set before it stays.
    ''' </summary>
    Public Function PDF_BuildStreamEntryEx_Text_AddRect(ByVal posX As Double, ByVal posY As Double, ByVal sizeX As Double, ByVal sizeY As Double, ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer) As String
        ' BT resets the text matrix to the identity, so a new SetTransformOffset is needed before
        ' the next text after the rectangle.
        Return "ET q " & PDF_RGB(colorR, colorG, colorB) & " rg " & PDF_Num(posX) & " " & PDF_Num(posY - sizeY) & " " & PDF_Num(sizeX) & " " & PDF_Num(sizeY) & " re f Q BT" & vbLf
    End Function

#End Region

#Region "Private helpers"

    Private Sub PDF_Reset()
        ' Entry 0 is a placeholder, so object numbers equal list indexes and the first reserved
        ' object is number 1. The cached source PDF (PDF_SrcText and its index) is not cleared
        ' here.
        PDF_ObjOffsets = New List(Of Long)
        PDF_ObjOffsets.Add(0)
        PDF_PageObjs = New List(Of Integer)
        PDF_ResFonts = New Dictionary(Of String, Integer)
        PDF_ResXObjects = New Dictionary(Of String, Integer)
        PDF_ResPatterns = New Dictionary(Of String, Integer)
        PDF_ResExtGStates = New Dictionary(Of String, Integer)
        PDF_ResColorSpaces = New Dictionary(Of String, Integer)
        PDF_FormSizes = New Dictionary(Of String, Double())
        PDF_PageContent = Nothing
        PDF_FormContent = Nothing
        PDF_InlineImageOpen = False
        PDF_ResStreamLenObj = 0
        PDF_T3FontID = ""
        PDF_PrevXref = -1
        PDF_OldPagesDict = ""
        PDF_OldPagesKids = ""
        PDF_OldPageCount = 0
        PDF_OldInfo = ""
        PDF_IsOpen = False
    End Sub

    Private Function PDF_NewObj() As Integer
        ' Offset 0 means reserved but not written; PDF_BeginObj puts in the real offset when the
        ' object is written.
        PDF_ObjOffsets.Add(0)
        Return PDF_ObjOffsets.Count - 1
    End Function

    Private Sub PDF_PutBytes(ByVal pdfFileNum As Integer, ByVal dataBytes() As Byte)
        If dataBytes.Length = 0 Then Exit Sub
        ' Reads in this code start at position 1, so file positions here are 1-based and size + 1
        ' is the byte after the last one: every write appends.
        modFileAPI.FileNum_Binary_PutBytes(pdfFileNum, modFileAPI.FileNum_GetFileSize(pdfFileNum) + 1, dataBytes)
    End Sub

    Private Sub PDF_PutString(ByVal pdfFileNum As Integer, ByVal dataString As String)
        PDF_PutBytes(pdfFileNum, PDF_StrBytes(dataString))
    End Sub

    Private Sub PDF_BeginObj(ByVal pdfFileNum As Integer, ByVal objNum As Integer)
        ' The offset is taken before the header is written, so it is the 0-based byte offset of "n
        ' 0 obj", which the cross-reference table needs.
        PDF_ObjOffsets(objNum) = modFileAPI.FileNum_GetFileSize(pdfFileNum)
        PDF_PutString(pdfFileNum, objNum & " 0 obj" & vbLf)
    End Sub

    Private Sub PDF_WriteObj(ByVal pdfFileNum As Integer, ByVal objNum As Integer, ByVal objBody As String)
        PDF_BeginObj(pdfFileNum, objNum)
        PDF_PutString(pdfFileNum, objBody & vbLf & "endobj" & vbLf)
    End Sub

    ''' <summary>
    ''' dictEntries are the stream dictionary's entries other than /Length.
    ''' </summary>
    Private Sub PDF_WriteStreamObj(ByVal pdfFileNum As Integer, ByVal objNum As Integer, ByVal dictEntries As String, ByVal dataBytes() As Byte)
        PDF_BeginObj(pdfFileNum, objNum)
        ' /Length is the exact byte count of dataBytes; the LF before endstream is written after
        ' the data and not counted.
        PDF_PutString(pdfFileNum, "<< " & dictEntries & " /Length " & dataBytes.Length & " >>" & vbLf & "stream" & vbLf)
        PDF_PutBytes(pdfFileNum, dataBytes)
        PDF_PutString(pdfFileNum, vbLf & "endstream" & vbLf & "endobj" & vbLf)
    End Sub

    Private Sub PDF_BeginResStream(ByVal pdfFileNum As Integer, ByVal resName As String, ByVal dictEntries As String)
        Dim objNum As Integer
        If PDF_ResStreamLenObj <> 0 Then PDF_EndResStream(pdfFileNum)
        ' Two numbers are reserved: the image itself, then an object that will hold its length
        ' once the data is complete.
        objNum = PDF_NewObj()
        PDF_ResStreamLenObj = PDF_NewObj()
        PDF_BeginObj(pdfFileNum, objNum)
        ' The length is an indirect reference because it is not known yet. With image object 40
        ' the header reads "/Length 41 0 R"; after 5000 data bytes object 41 is written with the
        ' value 5000.
        PDF_PutString(pdfFileNum, "<< " & dictEntries & " /Length " & PDF_ResStreamLenObj & " 0 R >>" & vbLf & "stream" & vbLf)
        PDF_ResStreamStart = modFileAPI.FileNum_GetFileSize(pdfFileNum)
        ' The image is registered at once, so pages can use its name before its data is finished.
        PDF_ResXObjects(resName) = objNum
    End Sub

    Private Function PDF_EndResStream(ByVal pdfFileNum As Integer) As Boolean
        Dim streamLen As Long
        If PDF_ResStreamLenObj = 0 Then Return False
        ' The length is the file's growth since the data began, counted before the LF that goes
        ' ahead of endstream.
        streamLen = modFileAPI.FileNum_GetFileSize(pdfFileNum) - PDF_ResStreamStart
        PDF_PutString(pdfFileNum, vbLf & "endstream" & vbLf & "endobj" & vbLf)
        ' The length object is written after the image's endobj, so no object is written while the
        ' stream is open.
        PDF_WriteObj(pdfFileNum, PDF_ResStreamLenObj, CStr(streamLen))
        PDF_ResStreamLenObj = 0
        Return True
    End Function

    ''' <summary>
    ''' Content for the open form, else the open page; dropped when neither is open.
    ''' </summary>
    Private Sub PDF_PageOut(ByVal contentString As String)
        Dim b() As Byte = PDF_StrBytes(contentString)
        ' Form content wins when both a form and a page are open.
        If PDF_FormContent IsNot Nothing Then
            PDF_FormContent.Write(b, 0, b.Length)
        ElseIf PDF_PageContent IsNot Nothing Then
            PDF_PageContent.Write(b, 0, b.Length)
        End If
    End Sub

    Private Sub PDF_DataOut(ByVal pdfFileNum As Integer, ByVal dataBytes() As Byte)
        If PDF_ResStreamLenObj <> 0 Then
            PDF_PutBytes(pdfFileNum, dataBytes)
        ElseIf PDF_FormContent IsNot Nothing Then
            PDF_FormContent.Write(dataBytes, 0, dataBytes.Length)
        ElseIf PDF_PageContent IsNot Nothing Then
            PDF_PageContent.Write(dataBytes, 0, dataBytes.Length)
        End If
    End Sub

    ''' <summary>
    ''' Draws a named image or form with its top-left corner at posX, posY, turned by rotation
    ''' degrees (counter-clockwise) about that corner. A form is scaled from its bounding box.
    ''' </summary>
    Private Sub PDF_PlaceXObject(ByVal posX As Double, ByVal posY As Double, ByVal sizeX As Double, ByVal sizeY As Double, ByVal rotation As Integer, ByVal objName As String, ByVal colorOps As String)
        Dim a As Double = rotation * Math.PI / 180
        Dim sx As Double = sizeX
        Dim sy As Double = sizeY
        Dim bb() As Double
        If PDF_FormSizes.ContainsKey(objName) Then
            bb = PDF_FormSizes(objName)
            ' A form is scaled by the wanted size over its box: a 200 x 100 form drawn at 100 x 50
            ' gets 0.5 on both axes. An image has a unit box, so its scale is the size itself.
            If bb(0) <> 0 Then sx = sizeX / bb(0)
            If bb(1) <> 0 Then sy = sizeY / bb(1)
        End If
        ' The first cm turns the space counter-clockwise about posX, posY; the second scales and
        ' shifts it down by sizeY so the object hangs below that corner. At rotation 0, an image
        ' at 100, 700 sized 200 x 50 covers x 100 to 300 and y 650 to 700.
        PDF_PageOut("q " & colorOps & PDF_Num(Math.Cos(a)) & " " & PDF_Num(Math.Sin(a)) & " " & PDF_Num(-Math.Sin(a)) & " " & PDF_Num(Math.Cos(a)) & " " & PDF_Num(posX) & " " & PDF_Num(posY) & " cm " & _
                    PDF_Num(sx) & " 0 0 " & PDF_Num(sy) & " 0 " & PDF_Num(-sizeY) & " cm " & PDF_Name(objName) & " Do Q" & vbLf)
    End Sub

    Private Function PDF_TilePattern(ByVal pdfFileNum As Integer, ByVal patternName As String, ByVal colorOps As String, ByVal imgParams As String, ByRef imgBytes() As Byte, ByVal imgByteCount As Integer, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal tileWidth As Double, ByVal tileHeight As Double, ByVal stepX As Double, ByVal stepY As Double, ByVal originX As Double, ByVal originY As Double) As Boolean
        Dim ms As New IO.MemoryStream
        Dim b() As Byte
        Dim objNum As Integer
        ' A step of 0 means tiles touch: the step equals the tile size.
        If stepX = 0 Then stepX = tileWidth
        If stepY = 0 Then stepY = tileHeight
        ' The tile is one inline image stretched over tileWidth by tileHeight; the colour
        ' operators come first so a 1-bit stencil paints in the pattern's colour.
        b = PDF_StrBytes("q " & colorOps & PDF_Num(tileWidth) & " 0 0 " & PDF_Num(tileHeight) & " 0 0 cm" & vbLf & "BI /W " & imgWidth & " /H " & imgHeight & " " & imgParams & " ID ")
        ms.Write(b, 0, b.Length)
        ' At most imgByteCount bytes, capped at the array's length, go into the inline image.
        ms.Write(imgBytes, 0, Math.Min(Math.Max(imgByteCount, 0), imgBytes.Length))
        b = PDF_StrBytes(vbLf & "EI Q" & vbLf)
        ms.Write(b, 0, b.Length)
        objNum = PDF_NewObj()
        ' PaintType 1 is a coloured pattern and TilingType 1 keeps the spacing constant. The
        ' Matrix moves the tile's bottom-left corner to originX, originY - tileHeight, so originY
        ' is the tile's top edge; the empty Resources suffice because the tile uses only an inline
        ' image.
        PDF_WriteStreamObj(pdfFileNum, objNum, "/Type /Pattern /PatternType 1 /PaintType 1 /TilingType 1 /BBox [0 0 " & PDF_Num(tileWidth) & " " & PDF_Num(tileHeight) & "] /XStep " & PDF_Num(stepX) & " /YStep " & PDF_Num(stepY) & _
                           " /Matrix [1 0 0 1 " & PDF_Num(originX) & " " & PDF_Num(originY - tileHeight) & "] /Resources << >>", ms.ToArray)
        PDF_ResPatterns(patternName) = objNum
        Return True
    End Function

    Private Sub PDF_JpegObj(ByVal pdfFileNum As Integer, ByVal imgName As String, ByVal jpgBytes() As Byte, ByVal imgWidth As Integer, ByVal imgHeight As Integer, ByVal imgBitDepth As Integer)
        Dim cs As String = "/DeviceRGB"
        Dim objNum As Integer = PDF_NewObj()
        ' 8 bits or fewer per pixel give grey, 32 give CMYK, anything else (such as 24) gives RGB.
        If imgBitDepth <= 8 Then cs = "/DeviceGray"
        If imgBitDepth = 32 Then cs = "/DeviceCMYK"
        PDF_WriteStreamObj(pdfFileNum, objNum, "/Type /XObject /Subtype /Image /Width " & imgWidth & " /Height " & imgHeight & " /ColorSpace " & cs & " /BitsPerComponent 8 /Filter /DCTDecode", jpgBytes)
        PDF_ResXObjects(imgName) = objNum
    End Sub

    Private Sub PDF_AppendResDict(ByVal sb As System.Text.StringBuilder, ByVal resType As String, ByVal resList As Dictionary(Of String, Integer))
        ' An empty resource type is left out of the dictionary.
        If resList.Count = 0 Then Exit Sub
        sb.Append(" /" & resType & " <<")
        For Each kv As KeyValuePair(Of String, Integer) In resList
            sb.Append(" " & PDF_Name(kv.Key) & " " & kv.Value & " 0 R")
        Next
        sb.Append(" >>")
    End Sub

    ''' <summary>
    ''' Each character of the string is one byte; characters above 255 are mapped back through
    ''' Windows-1252.
    ''' </summary>
    Private Function PDF_StrBytes(ByVal dataString As String) As Byte()
        Dim b() As Byte
        Dim i As Integer
        Dim c As Integer
        ' An empty string gives an empty array.
        ReDim b(Len(dataString) - 1)
        For i = 0 To Len(dataString) - 1
            c = AscW(dataString.Chars(i))
            ' Characters up to 255 are stored as their own code; a higher one is converted through
            ' Windows-1252, so the euro sign U+20AC becomes byte 128.
            If c > 255 Then
                Try
                    c = System.Text.Encoding.GetEncoding(1252).GetBytes(dataString.Substring(i, 1))(0)
                Catch
                    ' If the conversion throws, the byte becomes 63, a question mark.
                    c = 63
                End Try
            End If
            b(i) = CByte(c)
        Next i
        Return b
    End Function

    Private Function PDF_Num(ByVal value As Double) As String
        ' Four decimals in the invariant culture always use a dot and drop trailing zeros: 1.23456
        ' gives "1.2346" and 100 gives "100".
        Return Math.Round(value, 4).ToString("0.####", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function PDF_Num8(ByVal value As Double) As String
        Return Math.Round(value, 8).ToString("0.########", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function PDF_RGB(ByVal colorR As Integer, ByVal colorG As Integer, ByVal colorB As Integer) As String
        ' 0..255 channels become 0..1: 255, 128, 0 gives "1 0.502 0".
        Return PDF_Num(colorR / 255) & " " & PDF_Num(colorG / 255) & " " & PDF_Num(colorB / 255)
    End Function

    ''' <summary>
    ''' A PDF name; delimiters, "#" and bytes outside 33..126 are written as #xx.
    ''' </summary>
    Private Function PDF_Name(ByVal nameText As String) As String
        Dim s As New System.Text.StringBuilder("/")
        For Each b As Byte In PDF_StrBytes(nameText)
            ' "My Font" becomes "/My#20Font", since the space is outside 33..126.
            If b < 33 OrElse b > 126 OrElse "#()<>[]{}/%".IndexOf(ChrW(b)) >= 0 Then
                s.Append("#" & b.ToString("X2"))
            Else
                s.Append(ChrW(b))
            End If
        Next
        Return s.ToString
    End Function

    Private Function PDF_TextString(ByRef textBytes() As Byte, ByVal textLen As Integer) As String
        Dim s As New System.Text.StringBuilder("(")
        Dim i As Integer
        Dim b As Byte
        ' At most textLen bytes are used, capped at the array's length.
        For i = 0 To Math.Min(textLen, textBytes.Length) - 1
            b = textBytes(i)
            ' Parentheses and backslash are escaped so they cannot end the literal string early.
            If b = 40 Or b = 41 Or b = 92 Then
                s.Append("\" & ChrW(b))
            ElseIf b < 32 Or b > 126 Then
                ' Other bytes outside the printable range become three-digit octal escapes: 10
                ' becomes \012 and 233 becomes \351.
                s.Append("\" & Convert.ToString(b, 8).PadLeft(3, "0"c))
            Else
                s.Append(ChrW(b))
            End If
        Next i
        s.Append(")")
        Return s.ToString
    End Function

    ''' <summary>
    ''' Reads a source PDF (once per file and size) and indexes its objects.
    ''' </summary>
    Private Function PDF_SrcLoad(ByVal srcFileName As String, ByVal srcFileNum As Integer) As Boolean
        Dim srcBytes() As Byte
        Dim srcLen As Long
        ' With a file number the open file is measured and read; with 0 or less the file is read
        ' by name.
        If srcFileNum > 0 Then
            srcLen = modFileAPI.FileNum_GetFileSize(srcFileNum)
        Else
            srcLen = FileLen(srcFileName)
        End If
        If srcLen < 1 Then Return False
        ' A cached source is reused when the name (compared without regard to case) and the length
        ' both match and an index exists.
        If StrComp(srcFileName, PDF_SrcFileName, CompareMethod.Text) = 0 And srcLen = PDF_SrcFileLen And PDF_SrcIndex IsNot Nothing Then Return True
        If srcFileNum > 0 Then
            ReDim srcBytes(CInt(srcLen) - 1)
            modFileAPI.FileNum_Binary_GetBytes(srcFileNum, 1, -1, srcBytes)
        Else
            srcBytes = IO.File.ReadAllBytes(srcFileName)
        End If
        PDF_SrcText = System.Text.Encoding.GetEncoding(28591).GetString(srcBytes)
        PDF_SrcIndex = PDF_BuildObjIndex(PDF_SrcText)
        ' Objects packed in object streams are added to the text and index before the cache is
        ' marked as loaded.
        PDF_SrcAddObjStreams()
        PDF_SrcFileName = srcFileName
        PDF_SrcFileLen = srcLen
        Return True
    End Function

    ''' <summary>
    ''' Objects kept in compressed object streams (PDF 1.5) are unpacked and added after the file
    ''' text as plain objects, so that they are found like the others.
    ''' </summary>
    Private Sub PDF_SrcAddObjStreams()
        Dim sb As New System.Text.StringBuilder(PDF_SrcText)
        Dim v As String
        Dim txt As String
        Dim nums As List(Of Double)
        Dim numObjs As Integer
        Dim firstPos As Integer
        Dim i As Integer
        Dim objNum As Integer
        Dim objStart As Integer
        Dim objEnd As Integer

        ' The loop runs over a copy because new entries are added to the index inside it.
        For Each kv As KeyValuePair(Of Integer, Integer) In PDF_SrcIndex.ToList()
            v = PDF_SrcObjectValue(PDF_SrcText, kv.Value)
            If Trim(PDF_DictGet(v, "Type")) <> "/ObjStm" Then Continue For
            txt = PDF_SrcStreamData(kv.Value)
            If txt Is Nothing Then Continue For
            ' Only FlateDecode is unpacked; a stream with any other filter is read as it stands.
            If PDF_DictGet(v, "Filter").Contains("/FlateDecode") Then txt = PDF_Inflate(txt)
            numObjs = CInt(Val(PDF_SrcResolve(PDF_DictGet(v, "N"))))
            firstPos = CInt(Val(PDF_SrcResolve(PDF_DictGet(v, "First"))))
            If firstPos > txt.Length Then Continue For
            ' The text before /First holds pairs of object number and offset, the offsets counted
            ' from /First.
            nums = PDF_Numbers(txt.Substring(0, firstPos))
            For i = 0 To Math.Min(numObjs, nums.Count \ 2) - 1
                objNum = CInt(nums(2 * i))
                objStart = Math.Min(firstPos + CInt(nums(2 * i + 1)), txt.Length)
                ' An object ends where the next one begins, and the last runs to the end of the
                ' data. With header "12 0 13 45" and /First 10, object 12 spans 10 to 55 and
                ' object 13 from 55 to the end.
                If 2 * i + 3 < nums.Count Then objEnd = Math.Min(firstPos + CInt(nums(2 * i + 3)), txt.Length) Else objEnd = txt.Length
                ' An object number already in the index keeps its plain definition.
                If PDF_SrcIndex.ContainsKey(objNum) Or objEnd < objStart Then Continue For
                sb.Append(vbLf)
                ' The index entry is the position where the synthetic "n 0 obj" header begins,
                ' right after the LF, so PDF_ObjAtRegex matches there like at any other object.
                PDF_SrcIndex(objNum) = sb.Length
                sb.Append(objNum & " 0 obj" & vbLf & txt.Substring(objStart, objEnd - objStart) & vbLf & "endobj" & vbLf)
            Next i
        Next
        ' Only now does PDF_SrcText contain the unpacked objects; earlier lookups in the loop used
        ' the file text alone.
        PDF_SrcText = sb.ToString
    End Sub

    Private Function PDF_Inflate(ByVal zlibData As String) As String
        Dim b() As Byte = System.Text.Encoding.GetEncoding(28591).GetBytes(zlibData)
        ' With fewer than two bytes there is no zlib data, and the result is empty.
        If b.Length < 2 Then Return ""
        'the two bytes of the zlib header come before the deflate data
        Using src As New IO.MemoryStream(b, 2, b.Length - 2), dst As New IO.MemoryStream
            Using ds As New IO.Compression.DeflateStream(src, IO.Compression.CompressionMode.Decompress)
                ds.CopyTo(dst)
            End Using
            Return System.Text.Encoding.GetEncoding(28591).GetString(dst.ToArray)
        End Using
    End Function

    ''' <summary>
    ''' The raw data (one character a byte) of the stream object at objOffset, or Nothing when the
    ''' object is no stream.
    ''' </summary>
    Private Function PDF_SrcStreamData(ByVal objOffset As Integer) As String
        Dim s As String = PDF_SrcText
        Dim m As System.Text.RegularExpressions.Match = PDF_ObjAtRegex.Match(s, objOffset)
        Dim vs As Integer
        Dim ve As Integer
        Dim p As Integer
        Dim dataLen As Integer
        If Not m.Success Then Return Nothing
        ' The value after the header is skipped to find what follows it; only "stream" makes this
        ' a stream object.
        vs = PDF_SkipWS(s, m.Index + m.Length)
        ve = PDF_SkipValue(s, vs)
        p = PDF_SkipWS(s, ve)
        If String.CompareOrdinal(s, p, "stream", 0, 6) <> 0 Then Return Nothing
        p = p + 6
        ' The stream keyword is followed by CR LF or LF; both are stepped over before the data
        ' starts.
        If p < s.Length AndAlso s.Chars(p) = vbCr Then p = p + 1
        If p < s.Length AndAlso s.Chars(p) = vbLf Then p = p + 1
        ' /Length may be an indirect reference, so it is resolved through the index.
        dataLen = CInt(Val(PDF_SrcResolve(PDF_DictGet(s.Substring(vs, ve - vs), "Length"))))
        ' When the length is missing, 0 or runs past the text, the data runs up to the next
        ' "endstream", so it may keep the line end before it; without an "endstream" the result is
        ' empty.
        If dataLen < 1 Or p + dataLen > s.Length Then dataLen = Math.Max(s.IndexOf("endstream", p) - p, 0)
        Return s.Substring(p, dataLen)
    End Function

    Private Function PDF_BuildObjIndex(ByVal s As String) As Dictionary(Of Integer, Integer)
        Dim idx As New Dictionary(Of Integer, Integer)
        For Each m As System.Text.RegularExpressions.Match In PDF_ObjRegex.Matches(s)
            ' A later header with the same number overwrites the earlier one, so the last
            ' definition in the text wins. Generation numbers are ignored.
            idx(CInt(m.Groups(1).Value)) = m.Index
        Next
        Return idx
    End Function

    ''' <summary>
    ''' The value (dictionary, array or number) of the object that starts at objOffset.
    ''' </summary>
    Private Function PDF_SrcObjectValue(ByVal s As String, ByVal objOffset As Integer) As String
        Dim m As System.Text.RegularExpressions.Match = PDF_ObjAtRegex.Match(s, objOffset)
        Dim p As Integer
        ' An offset that is not at an object header gives "".
        If Not m.Success Then Return ""
        p = PDF_SkipWS(s, m.Index + m.Length)
        Return s.Substring(p, PDF_SkipValue(s, p) - p)
    End Function

    ''' <summary>
    ''' An indirect reference is replaced by the value of the object it names.
    ''' </summary>
    Private Function PDF_SrcResolve(ByVal value As String) As String
        Dim n As Integer = PDF_RefNum(value)
        ' A value that is no reference comes back trimmed; "12 0 R" comes back as object 12's
        ' value, and an unknown object number gives "".
        If n < 1 Then Return Trim(value)
        If Not PDF_SrcIndex.ContainsKey(n) Then Return ""
        Return PDF_SrcObjectValue(PDF_SrcText, PDF_SrcIndex(n))
    End Function

    Private Function PDF_RefNum(ByVal value As String) As Integer
        Dim m As System.Text.RegularExpressions.Match = PDF_RefRegex.Match(Trim(value))
        ' Only a reference at the very start counts: "12 0 R" gives 12, but "[12 0 R]" gives 0.
        If Not m.Success OrElse m.Index <> 0 Then Return 0
        Return CInt(m.Groups(1).Value)
    End Function

    Private Function PDF_Numbers(ByVal value As String) As List(Of Double)
        Dim ret As New List(Of Double)
        ' Brackets become spaces and the text splits on whitespace: "[500 600]" gives 500 and 600;
        ' a token that is no number gives 0 through Val.
        For Each t As String In value.Replace("[", " ").Replace("]", " ").Split(New Char() {" "c, ChrW(10), ChrW(13), ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
            ret.Add(Val(t))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Copies a source object, and every object it refers to, into the output under new numbers;
    ''' returns its new number. A reference to an object that cannot be found becomes null.
    ''' </summary>
    Private Function PDF_CopySrcObject(ByVal srcOffset As Integer, ByVal numMap As Dictionary(Of Integer, Integer), ByVal pdfFileNum As Integer) As Integer
        Dim s As String = PDF_SrcText
        Dim m As System.Text.RegularExpressions.Match = PDF_ObjAtRegex.Match(s, srcOffset)
        Dim oldNum As Integer
        Dim newNum As Integer
        Dim vs As Integer
        Dim ve As Integer
        Dim value As String
        Dim dataBytes() As Byte = Nothing
        Dim dataText As String

        If Not m.Success Then Return 0
        oldNum = CInt(m.Groups(1).Value)
        ' An object already copied under this map returns its new number, so shared objects are
        ' written once per map.
        If numMap.ContainsKey(oldNum) Then Return numMap(oldNum)
        newNum = PDF_NewObj()
        ' The map entry is made before the object's references are followed, so a reference back
        ' to it, such as a loop between objects, resolves to the new number instead of recursing
        ' without end.
        numMap(oldNum) = newNum

        vs = PDF_SkipWS(s, m.Index + m.Length)
        ve = PDF_SkipValue(s, vs)
        value = s.Substring(vs, ve - vs)
        dataText = PDF_SrcStreamData(srcOffset)
        If dataText IsNot Nothing Then
            dataBytes = System.Text.Encoding.GetEncoding(28591).GetBytes(dataText)
            'the length is written anew
            value = System.Text.RegularExpressions.Regex.Replace(value, "/Length\s+(\d+\s+\d+\s+R|\d+)", "")
            ' The outer "<<" and ">>" are removed because PDF_WriteStreamObj puts them back around
            ' the entries together with the new /Length.
            If value.StartsWith("<<") Then value = value.Substring(2, value.Length - 4)
        End If

        ' Each reference is replaced by the new number of its copied object. The referenced
        ' objects are written during this replace, before this object, and an unindexed number
        ' becomes null.
        value = PDF_RefRegex.Replace(value, Function(r As System.Text.RegularExpressions.Match) As String
                                                 Dim n As Integer = CInt(r.Groups(1).Value)
                                                 If Not PDF_SrcIndex.ContainsKey(n) Then Return "null"
                                                 Return PDF_CopySrcObject(PDF_SrcIndex(n), numMap, pdfFileNum) & " 0 R"
                                             End Function)

        If dataBytes Is Nothing Then
            PDF_WriteObj(pdfFileNum, newNum, value)
        Else
            ' Stream data is copied byte for byte with its /Filter kept, so it stays encoded as in
            ' the source.
            PDF_WriteStreamObj(pdfFileNum, newNum, value, dataBytes)
        End If
        Return newNum
    End Function

    Private Function PDF_IsDelim(ByVal c As Char) As Boolean
        ' Whitespace and the PDF delimiters end a name or a bare token in PDF_SkipValue.
        Return " ()<>[]{}/%".IndexOf(c) >= 0 Or c = vbCr Or c = vbLf Or c = vbTab Or c = ChrW(12) Or c = ChrW(0)
    End Function

    Private Function PDF_SkipWS(ByVal s As String, ByVal p As Integer) As Integer
        Dim c As Char
        Do While p < s.Length
            c = s.Chars(p)
            If c = " "c Or c = vbCr Or c = vbLf Or c = vbTab Or c = ChrW(12) Or c = ChrW(0) Then
                p = p + 1
            ElseIf c = "%"c Then
                ' A % comment is skipped to the end of its line.
                Do While p < s.Length AndAlso s.Chars(p) <> vbCr AndAlso s.Chars(p) <> vbLf
                    p = p + 1
                Loop
            Else
                Exit Do
            End If
        Loop
        Return p
    End Function

    ''' <summary>
    ''' The position just after the PDF value (dictionary, array, string, name, reference, number
    ''' or keyword) that starts at p.
    ''' </summary>
    Private Function PDF_SkipValue(ByVal s As String, ByVal p As Integer) As Integer
        Dim c As Char
        Dim depth As Integer
        Dim q As Integer
        Dim m As System.Text.RegularExpressions.Match

        p = PDF_SkipWS(s, p)
        If p >= s.Length Then Return p
        c = s.Chars(p)
        ' A dictionary is read as alternating values until ">"; nested dictionaries and arrays
        ' recurse, so the end found is the matching one.
        If c = "<"c AndAlso p + 1 < s.Length AndAlso s.Chars(p + 1) = "<"c Then
            p = p + 2
            Do
                p = PDF_SkipWS(s, p)
                If p >= s.Length Then Return p
                ' Reaching ">" inside a dictionary is taken as its closing ">>", two characters.
                If s.Chars(p) = ">"c Then Return Math.Min(p + 2, s.Length)
                p = PDF_SkipValue(s, p)
            Loop
        ElseIf c = "["c Then
            p = p + 1
            Do
                p = PDF_SkipWS(s, p)
                If p >= s.Length Then Return p
                If s.Chars(p) = "]"c Then Return p + 1
                p = PDF_SkipValue(s, p)
            Loop
        ElseIf c = "("c Then
            depth = 0
            Do While p < s.Length
                c = s.Chars(p)
                ' A backslash steps over the character it escapes, so \( and \) do not change the
                ' depth.
                If c = "\"c Then
                    p = p + 2
                Else
                    ' Unescaped parentheses nest; the string ends when the depth falls back to 0.
                    If c = "("c Then depth = depth + 1
                    If c = ")"c Then
                        depth = depth - 1
                        If depth = 0 Then Return p + 1
                    End If
                    p = p + 1
                End If
            Loop
            Return s.Length
        ElseIf c = "<"c Then
            ' A hex string runs to the first ">".
            q = s.IndexOf(">"c, p)
            If q < 0 Then Return s.Length
            Return q + 1
        ElseIf c = "/"c Then
            p = p + 1
            Do While p < s.Length AndAlso Not PDF_IsDelim(s.Chars(p))
                p = p + 1
            Loop
            Return p
        Else
            ' A whole reference "12 0 R" is taken as one value, so a dictionary entry gets the
            ' whole reference instead of just "12".
            m = PDF_RefAtRegex.Match(s, p)
            If m.Success Then Return p + m.Length
            q = p
            Do While q < s.Length AndAlso Not PDF_IsDelim(s.Chars(q))
                q = q + 1
            Loop
            'a stray delimiter is stepped over
            If q = p Then q = p + 1
            Return q
        End If
    End Function

    ''' <summary>
    ''' The raw value of a top-level key of the dictionary text, or "".
    ''' </summary>
    Private Function PDF_DictGet(ByVal dictText As String, ByVal keyName As String) As String
        ' The search starts at the first "<<" of the text, so the text may begin with other
        ' characters.
        Dim p As Integer = dictText.IndexOf("<<")
        Dim ks As Integer
        Dim vs As Integer
        Dim keyText As String
        If p < 0 Then Return ""
        p = p + 2
        Do
            p = PDF_SkipWS(dictText, p)
            If p >= dictText.Length OrElse dictText.Chars(p) = ">"c Then Return ""
            ks = p
            ' Keys and values are skipped as whole values, so a key inside a nested dictionary is
            ' never matched: only top-level keys count.
            p = PDF_SkipValue(dictText, p)
            keyText = dictText.Substring(ks, p - ks)
            vs = PDF_SkipWS(dictText, p)
            p = PDF_SkipValue(dictText, vs)
            ' The raw value text is returned untrimmed: for "<< /Type /Font /Widths 15 0 R >>" and
            ' key Widths, "15 0 R".
            If keyText = "/" & keyName Then Return dictText.Substring(vs, p - vs)
        Loop
    End Function

#End Region

End Class
