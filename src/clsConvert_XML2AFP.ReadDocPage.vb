' Reads one page element of an XML document into an in-memory page record, and registers the
' page's images in a file-wide image table backed by a temporary image file. The page reader walks
' the child elements in order. It cleans and upper-cases most values, substitutes variables, and
' hands rectangles, images, text boxes and presentation-code blocks to their own readers,
' recording each object's type and index so document order is kept. Images are deduplicated by
' comparing their bytes with copies already appended to the temporary image stream. So the start
' routine, which opens that stream and the temporary output stream and stores the resource paths,
' must run before any page is read.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Xml
Imports System.Text


Partial Public Class clsConvert_XML2AFP

#Region "Structure - related to this library only."



#End Region


#Region "Temp Object"

    ''' <summary>
    ''' Fills x2aPage from the children of pageXMLnode, one child element at a time, in document
    ''' order. Unknown element names fall through the Select and are ignored. DPI, WIDTH and HEIGHT
    ''' are also copied into the shared current-page fields, so later readers in the same pass see
    ''' this page's values.
    ''' </summary>
    Private Sub JDXstream_ToJDXobj_ReadDoc_Page(ByRef pageXMLnode As XmlNode, ByRef x2aPage As VELVODOR_Page, ByRef replaceVarNames() As String, ByRef replaceVarValues() As String, replaceVarCount As Integer)


        Dim xmlChildNode As XmlNode
        Dim xmlPropName As String
        Dim xmlPropValue As String

        'PAGE can hold several object-types, some of which appear only once.
        '   Currently being read-in include: 
        '       - Name of Page
        '       - NOPs
        '       - Bin Number
        '       - Size of Page
        '       - Objects Total Count and Entry/Object-IDs  (Typed Objects, meaning X2AXber "Text", DJDE "Line", etc...)
        '           - Page-Level Objects
        '           - Page-Level Resources (Fonts, Graphics, etc...)


        Dim tmpImage As New VELVODOR_Image
        Dim tmpPresCodeBlock As New VELVODOR_PresCodeBlock

        Dim tmpRect As New VELVODOR_Rect
        Dim tmpTextbox As New VELVODOR_Textbox

        ' Only the ordered-object list is reset here. The per-type counts (NOPs, rects, images,
        ' text boxes, pres-code blocks) carry on from whatever values x2aPage already holds when
        ' it is passed in.
        x2aPage.pageOrderedObjectCount = 0
        ' After this ReDim the array has one empty slot while the count is 0, so the first object
        ' overwrites slot 0 rather than adding a second slot.
        ReDim x2aPage.pageOrderedObjectArray(0)

        If pageXMLnode.HasChildNodes Then
            xmlPropName = ""
            xmlPropValue = ""
            For Each xmlChildNode In pageXMLnode.ChildNodes
                xmlPropName = xmlChildNode.Name
                ' Element names are cleaned and upper-cased, so "Rect" and "RECT" select the same
                ' case below.
                xmlPropName = UCase(VELVODOR_String_CleanSimpleXMLtext(xmlPropName))
                xmlPropValue = xmlChildNode.InnerText
                ' STRING and PRESCODE keep their raw inner text. A pres-code block is later split
                ' on CR-LF pairs and its font names are matched exactly, so it must not be cleaned
                ' or upper-cased.
                If xmlPropName <> "STRING" AndAlso xmlPropName <> "PRESCODE" Then
                    xmlPropValue = UCase(VELVODOR_String_CleanSimpleXMLtext(xmlPropValue))
                End If
                ' Variable substitution runs on every value, including PRESCODE, after any
                ' upper-casing. Names in the replacement arrays therefore meet upper-cased text
                ' for every element except STRING and PRESCODE.
                xmlPropValue = VELVODOR_String_ReplaceVars(xmlPropValue, replaceVarNames, replaceVarValues, replaceVarCount)
                Select Case xmlPropName
                    Case "NAME"
                        x2aPage.pageName = xmlPropValue
                    Case "NOP"
                        ' ReDim Preserve with the current count as the upper bound grows the array
                        ' by exactly one slot, and the new value goes into that slot.
                        ReDim Preserve x2aPage.pageNOPs(x2aPage.pageNOPcount)
                        x2aPage.pageNOPs(x2aPage.pageNOPcount) = xmlPropValue
                        x2aPage.pageNOPcount = x2aPage.pageNOPcount + 1
                    Case "MEDIUMMAP"
                        JDXstream_ToJDXobj_ReadDoc_Page_SetMediumMap(x2aPage, xmlPropValue)
                    Case "DPI"
                        ' Val reads the leading number and yields 0 for non-numeric text. One DPI
                        ' value is applied to both axes.
                        x2aPage.pageDPIx = CInt(Val(xmlPropValue))
                        x2aPage.pageDPIy = x2aPage.pageDPIx
                        XMLtoAFP_CurrPageDPI = x2aPage.pageDPIx
                    Case "WIDTH"
                        x2aPage.pageWidth_Inches = Val(xmlPropValue)
                        XMLtoAFP_CurrPageWidth_Inches = x2aPage.pageWidth_Inches
                    Case "HEIGHT"
                        x2aPage.pageHeight_Inches = Val(xmlPropValue)
                        XMLtoAFP_CurrPageHeight_Inches = x2aPage.pageHeight_Inches
                    Case "RECT"
                        ' A fresh object is created for each element, so nothing from the previous
                        ' rectangle leaks into the next one.
                        tmpRect = New VELVODOR_Rect
                        JDXstream_ToJDXobj_ReadDoc_Page_Rect(xmlChildNode, tmpRect, replaceVarNames, replaceVarValues, replaceVarCount)
                        ReDim Preserve x2aPage.pageRects(x2aPage.pageRectCount)
                        x2aPage.pageRects(x2aPage.pageRectCount) = tmpRect
                        ReDim Preserve x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount)
                        ' Each ordered entry stores the object's index in its own type array plus
                        ' a type tag. For example, children RECT, TEXTBOX, RECT give the entries
                        ' (RECT,0), (TEXT,0), (RECT,1).
                        x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount).objIdxInTypeArray = x2aPage.pageRectCount
                        x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount).objType = "RECT"
                        x2aPage.pageOrderedObjectCount = x2aPage.pageOrderedObjectCount + 1
                        x2aPage.pageRectCount = x2aPage.pageRectCount + 1
                    Case "IMAGE"
                        tmpImage = New VELVODOR_Image
                        JDXstream_ToJDXobj_ReadDoc_Page_Image(xmlChildNode, tmpImage, replaceVarNames, replaceVarValues, replaceVarCount)
                        ReDim Preserve x2aPage.pageImages(x2aPage.pageImageCount)
                        x2aPage.pageImages(x2aPage.pageImageCount) = tmpImage
                        ReDim Preserve x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount)
                        x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount).objIdxInTypeArray = x2aPage.pageImageCount
                        x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount).objType = "IMAGE"
                        x2aPage.pageOrderedObjectCount = x2aPage.pageOrderedObjectCount + 1
                        x2aPage.pageImageCount = x2aPage.pageImageCount + 1
                    Case "TEXTBOX"
                        tmpTextbox = New VELVODOR_Textbox
                        ' The text box reader also receives the page itself, which the other
                        ' object readers do not.
                        JDXstream_ToJDXobj_ReadDoc_Page_TextBox(xmlChildNode, tmpTextbox, replaceVarNames, replaceVarValues, replaceVarCount, x2aPage)
                        ReDim Preserve x2aPage.pageTextboxes(x2aPage.pageTextboxCount)
                        x2aPage.pageTextboxes(x2aPage.pageTextboxCount) = tmpTextbox
                        ReDim Preserve x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount)
                        x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount).objIdxInTypeArray = x2aPage.pageTextboxCount
                        ' The tag written for text boxes is "TEXT", not the element name
                        ' "TEXTBOX". Code that reads the ordered array must match on this tag.
                        x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount).objType = "TEXT"
                        x2aPage.pageOrderedObjectCount = x2aPage.pageOrderedObjectCount + 1
                        x2aPage.pageTextboxCount = x2aPage.pageTextboxCount + 1

                    Case "PRESCODE"
                        tmpPresCodeBlock = New VELVODOR_PresCodeBlock
                        ' The already substituted text of the block is passed, not the XML node,
                        ' so the block is parsed from a plain string.
                        JDXstream_ToJDXobj_ReadDoc_Page_PresCode(xmlPropValue, tmpPresCodeBlock, x2aPage)
                        ReDim Preserve x2aPage.pagePresCodeBlocks(x2aPage.pagePresCodeBlockCount)
                        x2aPage.pagePresCodeBlocks(x2aPage.pagePresCodeBlockCount) = tmpPresCodeBlock
                        ReDim Preserve x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount)
                        x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount).objIdxInTypeArray = x2aPage.pagePresCodeBlockCount
                        x2aPage.pageOrderedObjectArray(x2aPage.pageOrderedObjectCount).objType = "PRESCODE"
                        x2aPage.pageOrderedObjectCount = x2aPage.pageOrderedObjectCount + 1
                        x2aPage.pagePresCodeBlockCount = x2aPage.pagePresCodeBlockCount + 1
                End Select
            Next
        End If


    End Sub
    ''' <summary>
    ''' Parses a pres-code block line by line. The first space-delimited word, upper-cased, is the
    ''' keyword. FONT lines add a distinct font name to the block's font list, and LITREC lines
    ''' ending in 'F' are passed on with the page. All other keywords are ignored. The full original
    ''' text is kept in codeString.
    ''' </summary>
    Private Sub JDXstream_ToJDXobj_ReadDoc_Page_PresCode(presCodeBlock As String, ByRef x2aPresCode As VELVODOR_PresCodeBlock, ByRef x2aPage As VELVODOR_Page)

        Dim presCodeLines() As String
        ReDim presCodeLines(0)
        ' Only CR-LF pairs split lines. A block whose lines are separated by bare LF characters
        ' stays one single line.
        presCodeLines = Split(presCodeBlock, vbCrLf)

        x2aPresCode.codeString = presCodeBlock

        Dim tmpString As String : tmpString = ""
        Dim tmpString2 As String : tmpString2 = ""
        Dim iCtr, jCtr As Integer
        Dim tmpFontName As String = ""
        Dim tmpIdx As Integer
        For iCtr = 0 To presCodeLines.Length - 1
            presCodeLines(iCtr) = Trim(presCodeLines(iCtr))
            If presCodeLines(iCtr) = "" Then

            Else
                tmpString = presCodeLines(iCtr)
                tmpIdx = InStr(1, presCodeLines(iCtr), " ")
                ' With no space, the whole line is the keyword, so the boundary is treated as
                ' lying just past the end.
                If tmpIdx = 0 Then tmpIdx = Len(presCodeLines(iCtr)) + 1
                tmpString2 = UCase(Left(presCodeLines(iCtr), tmpIdx - 1))
                ' A first word starting with ";" marks a comment line. Clearing the keyword sends
                ' it to the empty case, which does nothing.
                If Left(tmpString2, 1) = ";" Then
                    tmpString2 = ""
                End If
                Select Case tmpString2
                    Case "FONT"
                        tmpFontName = Trim(Mid(presCodeLines(iCtr), tmpIdx + 1))
                        ' One surrounding double quote is stripped from each end. For example,
                        ' FONT "ABC" gives the name ABC, and FONT ABC gives the same name.
                        If Left(tmpFontName, 1) = """" Then tmpFontName = Mid(tmpFontName, 2)
                        If Right(tmpFontName, 1) = """" Then tmpFontName = Left(tmpFontName, Len(tmpFontName) - 1)
                        tmpIdx = -1
                        ' The font list is kept free of duplicates by an exact, case-sensitive
                        ' match against the names collected so far.
                        For jCtr = 0 To x2aPresCode.fontCount - 1
                            If x2aPresCode.fontNames(jCtr) = tmpFontName Then
                                tmpIdx = jCtr
                                Exit For
                            End If
                        Next
                        If tmpIdx = -1 Then
                            ReDim Preserve x2aPresCode.fontNames(x2aPresCode.fontCount)
                            x2aPresCode.fontNames(x2aPresCode.fontCount) = tmpFontName
                            tmpIdx = x2aPresCode.fontCount
                            x2aPresCode.fontCount = x2aPresCode.fontCount + 1
                        End If

                    Case "LITREC"
                        ' The 'F' test is made on the trimmed, upper-cased line, so a line ending
                        ' in 'f' also qualifies. Any other LITREC line is skipped.
                        If Right(UCase(Trim(presCodeLines(iCtr))), 3) = "'F'" Then
                            JDXobj_ToAFPstream_AddPage_PresCode_LITREC(presCodeLines(iCtr), x2aPresCode, x2aPage)
                        End If
                    Case "" 'LINE IS A COMMENT
                        ' Do nothing
                End Select

            End If
        Next

    End Sub
    ''' <summary>
    ''' Reads an image's position, stretch size and source, either a resource file or base64 bytes,
    ''' into x2aImage. It then links the image to an entry in the shared file image table, adding a
    ''' new entry and its temporary-stream copies only when no identical image is stored yet.
    ''' </summary>
    Private Sub JDXstream_ToJDXobj_ReadDoc_Page_Image(ByRef imageXMLnode As XmlNode, ByRef x2aImage As VELVODOR_Image, ByRef replaceVarNames() As String, ByRef replaceVarValues() As String, replaceVarCount As Integer)

        Dim xmlChildNode As XmlNode
        Dim xmlPropName As String
        Dim xmlPropValue As String
        Dim xmlDataBytes() As Byte


        If imageXMLnode.HasChildNodes Then
            ' The byte buffer starts with one element, so a length of 1 means no usable inline
            ' data. Later tests therefore require more than one byte, and a one-byte decoded
            ' payload is treated as absent.
            ReDim xmlDataBytes(0)
            xmlPropName = ""
            xmlPropValue = ""
            Dim tmpImgFilename As String = ""
            For Each xmlChildNode In imageXMLnode.ChildNodes
                xmlPropName = xmlChildNode.Name
                xmlPropName = UCase(VELVODOR_String_CleanSimpleXMLtext(xmlPropName))
                xmlPropValue = xmlChildNode.InnerText
                ' Base64 text is kept exactly as given and is skipped by variable substitution,
                ' because any change to it would corrupt the decoded bytes.
                If xmlPropName <> "STRING" And xmlPropName <> "IMAGEBYTES_BASE64" Then
                    xmlPropValue = UCase(VELVODOR_String_CleanSimpleXMLtext(xmlPropValue))
                End If
                If xmlPropName <> "IMAGEBYTES_BASE64" Then
                    xmlPropValue = VELVODOR_String_ReplaceVars(xmlPropValue, replaceVarNames, replaceVarValues, replaceVarCount)
                End If
                Select Case xmlPropName
                    Case "POSX"
                        x2aImage.imgXpos_Inches = xmlPropValue
                    Case "POSY"
                        x2aImage.imgYpos_Inches = xmlPropValue
                    Case "STRETCHWIDTH"
                        x2aImage.imgStretchWidth_Inches = Val(xmlPropValue)
                    Case "STRETCHHEIGHT"
                        x2aImage.imgStretchHeight_Inches = Val(xmlPropValue)
                    Case "FILENAME"
                        x2aImage.imgFileName = xmlPropValue
                        ' The stored name is the result of looking the value up in the image
                        ' resource path, which replaces the raw value assigned just before.
                        x2aImage.imgFileName = VELVODOR_FindResourceFile(xmlPropValue, XMLtoAFP_CurrResPath_Images)
                    Case "IMAGEBYTES_BASE64"
                        xmlDataBytes = System.Convert.FromBase64String(xmlPropValue)
                End Select
            Next

            ' The image is registered only if a file name or inline bytes are present. Otherwise
            ' x2aImage keeps no stream and no table reference.
            If x2aImage.imgFileName <> "" Or xmlDataBytes.Length > 1 Then
                'just continue

                x2aImage.imgStream_Original = New IO.MemoryStream

                ' When both sources are given, the file wins and the inline bytes are ignored.
                If x2aImage.imgFileName <> "" Then
                    VELVODOR_Stream_LoadFileToMemStream(x2aImage.imgFileName, x2aImage.imgStream_Original)
                Else
                    If xmlDataBytes.Length > 1 Then
                        x2aImage.imgStream_Original.Position = 0 'move to beginning
                        x2aImage.imgStream_Original.Write(xmlDataBytes, 0, xmlDataBytes.Length)
                    End If
                End If


                Dim foundMatch As Integer = -1
                Dim breakLoop As Boolean = False

                ' A cheap length check runs first. Only table entries with the same byte length as
                ' this image are compared byte by byte against their stored copy in the temporary
                ' image stream. The first match is taken.
                For iCtr As Integer = 0 To XMLtoAFP_FileImageCount - 1
                    If (XMLtoAFP_FileImages(iCtr).imgTempLength_Original = x2aImage.imgStream_Original.Length) Then
                        breakLoop = VELVODOR_Stream_Compare(XMLtoAFP_CurrTempIMGstream, XMLtoAFP_FileImages(iCtr).imgTempOffset_Original, x2aImage.imgStream_Original, 0, x2aImage.imgStream_Original.Length)
                        If breakLoop Then
                            foundMatch = iCtr
                            Exit For
                        End If
                    End If
                Next
                If foundMatch = -1 Then
                    ReDim Preserve XMLtoAFP_FileImages(XMLtoAFP_FileImageCount)
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgTempLength_Original = x2aImage.imgStream_Original.Length
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgTempOffset_Original = XMLtoAFP_CurrTempIMGstreamPos
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgTimesUsed = 1
                    ' Reference names are numbered from 1 with six digits. For example, the entry
                    ' at index 2 gets "S1000003".
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgRefName = "S1" & Format(XMLtoAFP_FileImageCount + 1, "000000")


                    ' VELVODOR_Stream_Compare moves the temp stream's Position, so it must be set back
                    ' to the append point before writing.
                    XMLtoAFP_CurrTempIMGstream.Position = XMLtoAFP_CurrTempIMGstreamPos
                    x2aImage.imgStream_Original.Position = 0
                    ' The original image bytes are appended at the shared append position, which
                    ' then advances by their length. The offset recorded just above points at the
                    ' start of this copy.
                    x2aImage.imgStream_Original.WriteTo(XMLtoAFP_CurrTempIMGstream)
                    XMLtoAFP_CurrTempIMGstreamPos = XMLtoAFP_CurrTempIMGstreamPos + x2aImage.imgStream_Original.Length


                    ' The second form of the image starts right after the original copy, at the
                    ' advanced append position.
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgTempOffset_IPD = XMLtoAFP_CurrTempIMGstreamPos
                    Dim ipd_iocaFunctionSet As Integer
                    Dim ipd_imageLen As Long
                    Dim ipd_height, ipd_width As Integer
                    Dim ipd_dpiX, ipd_dpiY As Integer
                    ' Builds the second form of the image into the temporary image stream and
                    ' returns its length, function set, pixel size and DPI, which are stored in
                    ' the new table entry together with the stretch sizes.
                    IOCA_BuildBIM_IPD(x2aImage.imgStream_Original, 24, XMLtoAFP_CurrTempIMGstream, XMLtoAFP_CurrTempIMGstreamPos,
                                      ipd_iocaFunctionSet, ipd_imageLen, ipd_width, ipd_height, ipd_dpiX, ipd_dpiY)
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgTempLength_IPD = ipd_imageLen
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgIOCAfunctionSet = ipd_iocaFunctionSet
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgWidth = ipd_width
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgHeight = ipd_height
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgDPIx = ipd_dpiX
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgDPIy = ipd_dpiY
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgStretchWidth_Inches = x2aImage.imgStretchWidth_Inches
                    XMLtoAFP_FileImages(XMLtoAFP_FileImageCount).imgStretchHeight_Inches = x2aImage.imgStretchHeight_Inches

                    ' The reference index must be read before the count is incremented, since the
                    ' new entry sits at the old count.
                    x2aImage.imgRefIdx = XMLtoAFP_FileImageCount
                    x2aImage.imgRefName = XMLtoAFP_FileImages(x2aImage.imgRefIdx).imgRefName

                    XMLtoAFP_FileImageCount = XMLtoAFP_FileImageCount + 1
                Else

                    x2aImage.imgRefIdx = foundMatch
                    x2aImage.imgRefName = XMLtoAFP_FileImages(foundMatch).imgRefName

                    ' A matching image reuses the stored entry and only raises its use count. No
                    ' bytes are written for it.
                    XMLtoAFP_FileImages(foundMatch).imgTimesUsed = XMLtoAFP_FileImages(foundMatch).imgTimesUsed + 1

                End If


            End If
        End If


    End Sub
    ''' <summary>
    ''' Returns True when compareLen bytes of inpStream1 starting at inpStream1Pos equal the same
    ''' number of bytes of inpStream2 starting at inpStream2Pos. Both streams' Position values are
    ''' left moved, so callers must reposition before writing.
    ''' </summary>
    Private Function VELVODOR_Stream_Compare(ByRef inpStream1 As System.IO.Stream, inpStream1Pos As Long, ByRef inpStream2 As System.IO.MemoryStream, inpStream2Pos As Long, compareLen As Long) As Boolean


        'Compares inpStream1 with inpStream2.


        inpStream1.Position = inpStream1Pos
        inpStream2.Position = inpStream2Pos


        Dim iCtr As Integer
        Dim FinOK As Boolean
        ' inpLen is the absolute end position in stream 1. Both positions advance together, so
        ' stream 2 is read over the same span.
        Dim inpLen As Long : inpLen = inpStream1Pos + compareLen


        Dim tmpBytes1(0) As Byte
        Dim tmpBytes2(0) As Byte
        Dim BlockReadLen As Integer
        BlockReadLen = 32000
        FinOK = True
        Do Until inpStream1Pos >= inpLen
            inpStream1.Position = inpStream1Pos
            inpStream2.Position = inpStream2Pos
            ' A full block is read only while more than BlockReadLen bytes remain. For example,
            ' 70000 bytes are read as 32000, 32000, then a 6000-byte tail, and exactly 32000 bytes
            ' go straight to the tail branch.
            If ((inpLen - inpStream1Pos) - 1) >= BlockReadLen Then
                ReDim tmpBytes1(BlockReadLen - 1)
                ReDim tmpBytes2(BlockReadLen - 1)
                inpStream1.Read(tmpBytes1, 0, BlockReadLen)
                inpStream2.Read(tmpBytes2, 0, BlockReadLen)
                For iCtr = 0 To BlockReadLen - 1
                    If tmpBytes1(iCtr) <> tmpBytes2(iCtr) Then
                        ' FinOK is never set back to True, so a mismatch in any block makes the
                        ' result False.
                        FinOK = False
                        Exit For
                    End If
                Next
                inpStream2Pos = inpStream2Pos + BlockReadLen
                inpStream1Pos = inpStream1Pos + BlockReadLen
            Else
                ReDim tmpBytes1(CInt((inpLen - inpStream1Pos) - 1))
                ReDim tmpBytes2(CInt((inpLen - inpStream1Pos) - 1))
                inpStream1.Read(tmpBytes1, 0, CInt(inpLen - inpStream1Pos))
                inpStream2.Read(tmpBytes2, 0, CInt(inpLen - inpStream1Pos))
                For iCtr = 0 To CInt(inpLen - inpStream1Pos) - 1
                    If tmpBytes1(iCtr) <> tmpBytes2(iCtr) Then
                        FinOK = False
                        Exit For
                    End If
                Next
                ' Stream 2 must be advanced before stream 1, because both steps use the
                ' not-yet-updated distance inpLen - inpStream1Pos.
                inpStream2Pos = inpStream2Pos + (inpLen - inpStream1Pos)
                inpStream1Pos = inpStream1Pos + (inpLen - inpStream1Pos)
            End If
        Loop

        VELVODOR_Stream_Compare = FinOK


    End Function
    ''' <summary>
    ''' Copies copyLen bytes of inpStream, starting at inpStreamPos, to outStream starting at
    ''' outStreamPos. It uses the same block-and-tail scheme as the compare routine, for example
    ''' 70000 bytes as 32000, 32000, then 6000.
    ''' </summary>
    Private Sub VELVODOR_Stream_CopyToStream(ByRef inpStream As System.IO.Stream, inpStreamPos As Long, ByRef outStream As System.IO.Stream, outStreamPos As Long, copyLen As Long)

        'Copies inpStream to outStream.

        inpStream.Position = inpStreamPos
        outStream.Position = outStreamPos

        Dim FinOK As Boolean
        Dim inpLen As Long : inpLen = inpStreamPos + copyLen
        Dim tmpBytes(0) As Byte
        Dim BlockReadLen As Integer
        BlockReadLen = 32000
        FinOK = True
        Do Until inpStreamPos >= inpLen
            inpStream.Position = inpStreamPos
            outStream.Position = outStreamPos
            If ((inpLen - inpStreamPos) - 1) >= BlockReadLen Then
                ReDim tmpBytes(BlockReadLen - 1)
                inpStream.Read(tmpBytes, 0, BlockReadLen)
                outStream.Write(tmpBytes, 0, BlockReadLen)
                outStreamPos = outStreamPos + BlockReadLen
                inpStreamPos = inpStreamPos + BlockReadLen
            Else
                ReDim tmpBytes(CInt((inpLen - inpStreamPos) - 1))
                inpStream.Read(tmpBytes, 0, CInt(inpLen - inpStreamPos))
                outStream.Write(tmpBytes, 0, CInt(inpLen - inpStreamPos))
                ' The output position is advanced before the input position, because both use the
                ' remaining distance computed from the old inpStreamPos.
                outStreamPos = outStreamPos + (inpLen - inpStreamPos)
                inpStreamPos = inpStreamPos + (inpLen - inpStreamPos)
            End If
        Loop

    End Sub

#End Region

#Region "Temp Rects"

    ''' <summary>
    ''' Fills x2aRect from the rectangle element's children. Unlike the page and image readers, it
    ''' applies no variable substitution, so values are only cleaned and upper-cased (STRING is kept
    ''' raw). Unknown child names are ignored.
    ''' </summary>
    Private Sub JDXstream_ToJDXobj_ReadDoc_Page_Rect(ByRef rectXMLnode As XmlNode, ByRef x2aRect As VELVODOR_Rect, ByRef replaceVarNames() As String, ByRef replaceVarValues() As String, replaceVarCount As Integer)

        Dim xmlNode As XmlNode
        Dim xmlPropName As String
        Dim xmlPropValue As String

        If rectXMLnode.HasChildNodes Then
            xmlPropName = ""
            xmlPropValue = ""
            For Each xmlNode In rectXMLnode.ChildNodes
                xmlPropName = xmlNode.Name
                xmlPropName = UCase(VELVODOR_String_CleanSimpleXMLtext(xmlPropName))
                xmlPropValue = xmlNode.InnerText
                If xmlPropName <> "STRING" Then
                    xmlPropValue = UCase(VELVODOR_String_CleanSimpleXMLtext(xmlPropValue))
                End If
                Select Case xmlPropName
                    Case "POSX"
                        x2aRect.rectX_Inches = xmlPropValue
                    Case "POSY"
                        x2aRect.rectY_Inches = xmlPropValue
                    Case "WIDTH"
                        x2aRect.rectWidth_Inches = Val(xmlPropValue)
                    Case "HEIGHT"
                        x2aRect.rectHeight_Inches = Val(xmlPropValue)
                    Case "FILLCOLOR"
                        x2aRect.rectFillColor = xmlPropValue
                        ' A non-empty fill color turns fill on. An empty one leaves the fill flag
                        ' as it was.
                        If x2aRect.rectFillColor <> "" Then x2aRect.rectFillEnabled = True
                    Case "FRAMECOLOR"
                        x2aRect.rectBorderColor = xmlPropValue
                    Case "FRAMEWIDTH"
                        x2aRect.rectBorderWidth_Inches = Val(xmlPropValue)
                    Case "REPEATCOUNT"
                        ' Val then CInt turns text such as "3" into 3, and non-numeric text into
                        ' 0.
                        x2aRect.rectRepeatCount = CInt(Val(xmlPropValue))
                    Case "REPEATXINC"
                        x2aRect.rectRepeatXinc_Inches = Val(xmlPropValue)
                    Case "REPEATYINC"
                        x2aRect.rectRepeatYinc_Inches = Val(xmlPropValue)
                End Select
            Next
        End If

    End Sub

#End Region

#Region "AFP Stream Start/End..."

    ''' <summary>
    ''' Must run before any page is read. It stores the resource paths in shared fields that later
    ''' readers use, such as the image path for file lookups. It also opens the two temporary
    ''' streams that image registration and output rely on, with both append positions set to 0.
    ''' </summary>
    Public Sub JDXstream_ToAFPstream_StartAFPfile(ByRef outAFPstream As Stream, pathImages As String, pathCodedFonts As String, pathCodePages As String, pathCharSets As String, formdefFileName As String, Optional tempAFPfileName As String = "", Optional tempIMGfileName As String = "")

        XMLtoAFP_CurrResPath_FormDefFileName = formdefFileName
        XMLtoAFP_CurrResPath_CodedFonts = pathCodedFonts
        XMLtoAFP_CurrResPath_CodePages = pathCodePages
        XMLtoAFP_CurrResPath_CharSets = pathCharSets
        XMLtoAFP_CurrResPath_Images = pathImages

        'TEMP-OBJECT
        If tempAFPfileName = "" Then tempAFPfileName = System.IO.Path.GetTempFileName()
        XMLtoAFP_CurrTempAFPfileName = tempAFPfileName
        XMLtoAFP_CurrTempAFPstreamPos = 0
        ' FileMode.Create truncates an existing file of the same name, and FileShare.None keeps
        ' other openers out while the stream is open.
        XMLtoAFP_CurrTempAFPstream = New IO.FileStream(XMLtoAFP_CurrTempAFPfileName, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)
        XMLtoAFP_CurrTempAFPstream.Position = XMLtoAFP_CurrTempAFPstreamPos


        'TEMP-OBJECT
        If tempIMGfileName = "" Then tempIMGfileName = System.IO.Path.GetTempFileName()
        XMLtoAFP_CurrTempIMGfileName = tempIMGfileName
        XMLtoAFP_CurrTempIMGstreamPos = 0
        ' The image stream is opened read-write because new images are appended to it and existing
        ' copies are read back for comparison.
        XMLtoAFP_CurrTempIMGstream = New IO.FileStream(XMLtoAFP_CurrTempIMGfileName, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)
        XMLtoAFP_CurrTempIMGstream.Position = XMLtoAFP_CurrTempIMGstreamPos

    End Sub

#End Region

End Class
