' Adds new objects to a PDF document: objects copied from another document with their references
' renumbered, image XObjects built from image files or in-memory bitmaps, an outline (bookmark)
' node, and font objects for standard Type 1 names, TrueType files and PFB files. Each builder
' reserves an ID with GetNextAvailableID, composes the dictionary header as a PDF string, wraps it
' in a PDFobj_Dict, attaches stream bytes that are already encoded, and registers the object in
' InternalObjects with ArrayPDFobjSORTED_AddItem. The import functions instead hand the new object
' back in the caller's list. Most image entry points funnel into AddImage_BitmapImage, while
' unmodified JPEG and JPEG 2000 files are stored as they are. Font objects are built as a chain:
' font file stream, then a descriptor that points at it, then the font dictionary that points at
' the descriptor, so the IDs must be reserved in that order.
Partial Public Module modPDFobj
    Partial Public Class PDFobj_Document
        Implements IDisposable

        ''' <summary>
        ''' Forces every object of the document into memory; dictionaries also get their encoded
        ''' stream filled by PopulateEncodedStream. Both collections are locked, InternalObjects
        ''' first, so no other code synchronizing on either one can add or reserve objects while the
        ''' loop walks the list by index.
        ''' </summary>
        Protected Friend Sub LoadAllObjectsToRAM()
            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    For i As Integer = 0 To InternalObjects.Count - 1
                        InternalObjects.Values(i).PDFobj_LoadIntoRAM()

                        ' Only dictionary objects can carry a stream, so only they need the
                        ' encoded stream bytes populated after loading.
                        If InternalObjects.Values(i).prvInternalTypeEnum = PDFobjInternalType.Dict Then
                            Dim oDict As PDFobj_Dict = InternalObjects.Values(i)
                            oDict.PopulateEncodedStream()
                        End If
                    Next
                End SyncLock
            End SyncLock
        End Sub


#Region "DocObj_Functions.vb"

        ''' <summary>
        ''' Copies one object from another document into this one under newObjID with generation 0.
        ''' References in the copied text are rewritten through four parallel arrays: the old ID and
        ''' generation at index k become the new ID and generation at index k. The new object is not
        ''' put into InternalObjects; it is appended to retNewObjs for the caller to register. Both
        ''' the source and the copy are unloaded afterwards. Only dictionaries and plain values are
        ''' handled. The function returns True whenever it completes.
        ''' </summary>
        Private Function AddObjectFromDoc_ImportAndReReference(ByVal impObject As PDFobj_Object, ByRef retObject As PDFobj_Object, ByVal newObjID As Integer, ByRef rerefIDs() As Integer, ByRef rerefGens() As UShort, ByRef rerefNewIDs() As Integer, ByRef rerefNewGens() As UShort, ByRef retNewObjs As List(Of PDFobj_Object)) As Boolean
            retObject = Nothing

            'Create the new dictionary or stream object
            Dim retNewObj As PDFobj_Object = Nothing

            If TypeOf (impObject) Is PDFobj_Dict Then
                Dim impDict As PDFobj_Dict = impObject
                Dim hdrStr As String = impDict.BuildDictHeader_AsString()
                ' The rebuilt header text is renumbered before the new dictionary is constructed,
                ' so the copy never points at object numbers of the source document.
                hdrStr = PDFobjFunctions.PDFstr_ChangeReferences(hdrStr, rerefIDs, rerefGens, rerefNewIDs, rerefNewGens, True)

                Dim retDict As PDFobj_Dict = Nothing
                retDict = New PDFobj_Dict(Me, newObjID, 0, "", -1, -1, -1, -1, hdrStr)

                ' Stream bytes are moved in their encoded form, so the copy needs no decoding or
                ' re-encoding.
                If impDict.hasStream Then
                    Dim imgLen As Integer = Val(impDict.GetPropValue("/Length", "0"))
                    Dim imgBytes(0) As Byte
                    ' For encrypted input the stream is passed through DecryptAndCompress first,
                    ' and /Length is read again afterwards so that imgLen matches the bytes
                    ' actually copied.
                    If impDict.objDocContainer.IsInputEncrypted Then impDict.DecryptAndCompress()

                    imgLen = Val(impDict.GetPropValue("/Length", "0"))
                    impDict.GetStreamBytes_Encoded(imgBytes)
                    retDict.SetStreamBytes_Encoded(imgBytes, imgLen)
                    ' Because the bytes stay encoded, /Filter and /DecodeParms are read from the
                    ' source after any decryption step, so the copy's header describes the bytes
                    ' it now holds.
                    retDict.SetPropValue("/Filter", impDict.GetPropValue("/Filter", "", False))
                    retDict.SetPropValue("/DecodeParms", impDict.GetPropValue("/DecodeParms", "", False))
                End If

                retNewObj = retDict
            ElseIf TypeOf (impObject) Is PDFobj_Value Then
                Dim impValue As PDFobj_Value = impObject

                Dim valStr As String = impValue.GetValue
                ' A plain value has no stream; only its text needs its references renumbered.
                valStr = PDFobjFunctions.PDFstr_ChangeReferences(valStr, rerefIDs, rerefGens, rerefNewIDs, rerefNewGens, True)
                Dim newPageObj As New PDFobj_Value(Me, newObjID, 0, "", -1, -1, -1, -1, valStr)

                retNewObj = newPageObj
            End If

            'Set storage method to system RAM and register in the extraction list
            Dim origInc As Integer = InternalObjects.Count
            retNewObj.PDFobj_SetStorageInfo(-1, "", -1, -1, -1)
            ' The object goes into the caller's list rather than InternalObjects, so registering
            ' it in the document is left to the caller.
            retNewObjs.Add(retNewObj)
            retObject = retNewObj

            'Copy the "tag" or original object reference (for informational/debugging purposes)
            retObject.Tag = "orig " & impObject.objRefStr

            'Unload object from the imported doc to save RAM
            impObject.objDocContainer.Memory_UnloadObjects(impObject)

            'Make sure that the newly created object is also unloaded if it has any extraneous content loaded.
            Memory_UnloadObjects(retObject)

            'Return
            Return True
        End Function

        ''' <summary>
        ''' Does the same work as the overload above, except that references are mapped through a
        ''' string-keyed dictionary instead of parallel ID and generation arrays. The key and value
        ''' formats are whatever PDFstr_ChangeReferences_NEW and the dictionary overload of
        ''' PDFstr_ChangeReferences expect. The rest matches: stream copying, return through
        ''' retNewObjs, the tag, unloading and the True result.
        ''' </summary>
        Private Function AddObjectFromDoc_ImportAndReReference(ByVal impObject As PDFobj_Object, ByRef retObject As PDFobj_Object, ByVal newObjID As Integer, ByVal rerefKeysToIDs As Dictionary(Of String, String), ByRef retNewObjs As List(Of PDFobj_Object)) As Boolean
            retObject = Nothing

            'Create the new dictionary or stream object
            Dim retNewObj As PDFobj_Object = Nothing

            If TypeOf (impObject) Is PDFobj_Dict Then
                Dim impDict As PDFobj_Dict = impObject
                Dim hdrStr As String = impDict.BuildDictHeader_AsString
                Dim hdrStr_orig As String = hdrStr 'used for debugging only
                ' Dictionary headers go through PDFstr_ChangeReferences_NEW, while plain values
                ' further down use the dictionary overload of PDFstr_ChangeReferences. Both take
                ' the same map.
                hdrStr = PDFobjFunctions.PDFstr_ChangeReferences_NEW(hdrStr, rerefKeysToIDs, True)

                Dim retDict As PDFobj_Dict = Nothing
                retDict = New PDFobj_Dict(Me, newObjID, 0, "", -1, -1, -1, -1, hdrStr)

                If impDict.hasStream Then
                    Dim imgLen As Integer = Val(impDict.GetPropValue("/Length", "0"))
                    Dim imgBytes(0) As Byte
                    ' As in the other overload, an encrypted source is decrypted first and /Length
                    ' is re-read so it matches the copied bytes.
                    If impDict.objDocContainer.IsInputEncrypted Then impDict.DecryptAndCompress()

                    imgLen = Val(impDict.GetPropValue("/Length", "0"))
                    impDict.GetStreamBytes_Encoded(imgBytes)
                    retDict.SetStreamBytes_Encoded(imgBytes, imgLen)
                    retDict.SetPropValue("/Filter", impDict.GetPropValue("/Filter", "", False))
                    retDict.SetPropValue("/DecodeParms", impDict.GetPropValue("/DecodeParms", "", False))
                End If

                retNewObj = retDict
            ElseIf TypeOf (impObject) Is PDFobj_Value Then
                Dim impValue As PDFobj_Value = impObject

                Dim valStr As String = impValue.GetValue
                valStr = PDFobjFunctions.PDFstr_ChangeReferences(valStr, rerefKeysToIDs, True)
                Dim newPageObj As New PDFobj_Value(Me, newObjID, 0, "", -1, -1, -1, -1, valStr)

                retNewObj = newPageObj
            End If

            'Set storage method to system RAM and register in the extraction list
            Dim origInc As Integer = InternalObjects.Count
            retNewObj.PDFobj_SetStorageInfo(-1, "", -1, -1, -1)
            retNewObjs.Add(retNewObj)
            retObject = retNewObj

            'Copy the "tag" or original object reference (for informational/debugging purposes)
            retObject.Tag = "orig " & impObject.objRefStr

            'Unload object from the imported doc to save RAM
            impObject.objDocContainer.Memory_UnloadObjects(impObject)

            'Make sure that the newly created object is also unloaded if it has any extraneous content loaded.
            Memory_UnloadObjects(retObject)

            'Return
            Return True
        End Function

        ''' <summary>
        ''' Adds an image file as an image XObject. A JPEG at quality 100 is embedded unchanged
        ''' through AddImage_JPEGfile, which ignores encodeAsJpeg and convertToCMYK. Any other file,
        ''' or a JPEG being re-encoded at a lower quality, is decoded to a WPF BitmapImage and
        ''' handled by AddImage_BitmapImage.
        ''' </summary>
        Public Function AddImage_ImageFile(ByVal imgFileName As String, ByRef retImageXObj As PDFobj_Dict, Optional ByVal encodeAsJpeg As Boolean = False, Optional ByVal jpgQualityPct As Integer = 100, Optional ByVal maskObject As PDFobj_Dict = Nothing, Optional ByVal convertToCMYK As Boolean = False) As Boolean
            ' A quality below 1 is treated as 100. For example, "photo.jpg" passed with the
            ' default quality or with 0 takes the unchanged-JPEG path.
            If jpgQualityPct < 1 Then jpgQualityPct = 100

            Dim imgBytes() As Byte = IO.File.ReadAllBytes(imgFileName)
            ' The extension is upper-cased before the match, so ".jpg", ".JPG" and ".Jpeg" all
            ' qualify.
            Select Case UCase(IO.Path.GetExtension(imgFileName))
                Case ".JPG", ".JPEG"
                    If jpgQualityPct >= 100 Then
                        Return AddImage_JPEGfile(imgFileName, retImageXObj, maskObject)
                    End If
            End Select

            Dim imgBitmapImage As Windows.Media.Imaging.BitmapImage = modWPFimaging.BitmapImage_FromBytes(imgBytes, 0, False)
            ' CMYK conversion applies only to formats above 8 bits per pixel that are not already
            ' Cmyk32. A 24-bit RGB image is converted; an 8-bit greyscale or 1-bit image is left
            ' as it is.
            If convertToCMYK AndAlso imgBitmapImage.Format.BitsPerPixel > 8 AndAlso imgBitmapImage.Format <> Windows.Media.PixelFormats.Cmyk32 Then
                Dim newBitmapImage As New Windows.Media.Imaging.BitmapImage
                newBitmapImage = modWPFimaging.BitmapImage2BitmapImage_ChangeFormat(imgBitmapImage, System.Windows.Media.PixelFormats.Cmyk32)
                Return AddImage_BitmapImage(newBitmapImage, retImageXObj, encodeAsJpeg, jpgQualityPct, maskObject)
            Else
                Return AddImage_BitmapImage(imgBitmapImage, retImageXObj, encodeAsJpeg, jpgQualityPct, maskObject)
            End If
        End Function

        ''' <summary>
        ''' Wraps a JPEG file's bytes in an image XObject. Width, height and the bits value come
        ''' from JPGread_GetImageInfo, and the stream bytes and filter entry come from
        ''' PDFstream_GetBestImageCompressionFilter_Bytes. The result is returned through
        ''' retImageXObj.
        ''' </summary>
        Public Function AddImage_JPEGfile(ByVal jpgFileName As String, ByRef retImageXObj As PDFobj_Dict, Optional ByVal maskObject As PDFobj_Dict = Nothing) As Boolean
            Dim imgWidth As Integer, imgHeight As Integer, jpgDPIx As Integer, jpgDPIy As Integer, imgBPP As Integer, JpgImgType As Integer, JpgComponents As Integer
            Dim JpgIsCorrupt As Boolean = False
            Dim JpgHasGreyscaleJdif As Boolean = False
            JPGread_GetImageInfo(jpgFileName, imgWidth, imgHeight, jpgDPIx, jpgDPIy, imgBPP, JpgImgType, JpgComponents, JpgIsCorrupt, JpgHasGreyscaleJdif, 1, -1)

            Dim imgBytes() As Byte = IO.File.ReadAllBytes(jpgFileName)
            Dim imgFilterStr As String = ""
            Dim imgBytesNew(0) As Byte
            ' The returned filter text is appended directly after the /Length number, and /Length
            ' is taken from imgBytesNew, the bytes actually stored.
            imgFilterStr = PDFobjFunctions.PDFstream_GetBestImageCompressionFilter_Bytes(imgBytes, imgBytesNew, imgWidth, imgHeight, imgBPP, True, False, "", "")

            Dim imgDrawCmd As String
            ' BitsPerComponent is filled from JpgImgType as returned by the header reader.
            imgDrawCmd = "<</Type/XObject/Subtype/Image/BitsPerComponent " & JpgImgType & "/Width " & imgWidth & "/Height " & imgHeight & "/Length " & imgBytesNew.Length & imgFilterStr

            ' The mask is written as an indirect reference "ID generation R"; for a mask object 12
            ' with generation 0 this appends "/Mask 12 0 R".
            If Not IsNothing(maskObject) Then imgDrawCmd &= "/Mask " & maskObject.objID & " " & maskObject.objGen & " R"
            imgDrawCmd &= ">>"

            Dim newID As Integer = GetNextAvailableID()
            Dim newPageObj As New PDFobj_Dict(Me, newID, 0, "", -1, -1, -1, -1, imgDrawCmd)
            newPageObj.SetStreamBytes_Encoded(imgBytesNew, imgBytesNew.Length)
            ' Registering the object in InternalObjects is what makes the image part of the
            ' document; retImageXObj is the caller's handle for referring to it from page
            ' resources.
            ArrayPDFobjSORTED_AddItem(InternalObjects, 0, newPageObj, False)
            retImageXObj = newPageObj
            Return True
        End Function

        ''' <summary>
        ''' Stores a JPEG 2000 file byte for byte with /Filter/JPXDecode, taking width, height and
        ''' bits per component from J2Kread_GetImageInfo. Because the bytes are not changed, /Length
        ''' is the file size.
        ''' </summary>
        Public Function AddImage_JPXfile(ByVal jpxFileName As String, ByRef retImageXObj As PDFobj_Dict, Optional ByVal maskObject As PDFobj_Dict = Nothing) As Boolean
            Dim imgWidth As Integer, imgHeight As Integer, jpgDPIx As Integer, jpgDPIy As Integer, imgBPP As Integer, imgBitsPerComp As Integer
            J2Kread_GetImageInfo(jpxFileName, imgWidth, imgHeight, jpgDPIx, jpgDPIy, imgBPP, imgBitsPerComp, 1)

            Dim imgBytes() As Byte = IO.File.ReadAllBytes(jpxFileName)
            Dim imgFilterStr As String = "/Filter/JPXDecode"
            Dim imgBytesNew() As Byte = imgBytes

            Dim imgDrawCmd As String = "<</Type/XObject/Subtype/Image/BitsPerComponent " & imgBitsPerComp & "/Width " & imgWidth & "/Height " & imgHeight & "/Length " & imgBytesNew.Length & imgFilterStr

            If Not IsNothing(maskObject) Then imgDrawCmd &= "/Mask " & maskObject.objID & " " & maskObject.objGen & " R"
            imgDrawCmd &= ">>"

            Dim newID As Integer = GetNextAvailableID()
            Dim newPageObj As New PDFobj_Dict(Me, newID, 0, "", -1, -1, -1, -1, imgDrawCmd)
            newPageObj.SetStreamBytes_Encoded(imgBytesNew, imgBytesNew.Length)
            ArrayPDFobjSORTED_AddItem(InternalObjects, 0, newPageObj, False)
            retImageXObj = newPageObj
            Return True
        End Function

        ''' <summary>
        ''' Converts a GDI+ Bitmap to a WPF BitmapImage and then follows the same CMYK rule and
        ''' hand-off to AddImage_BitmapImage as AddImage_ImageFile.
        ''' </summary>
        Public Function AddImage_ImageObject(ByVal inpBitmap As Bitmap, ByRef retImageXObj As PDFobj_Dict, Optional ByVal encodeAsJpeg As Boolean = False, Optional ByVal jpgQualityPct As Integer = 100, Optional ByVal maskObject As PDFobj_Dict = Nothing, Optional ByVal convertToCMYK As Boolean = False) As Boolean
            Dim imgBitmapImage As Windows.Media.Imaging.BitmapImage = Nothing
            imgBitmapImage = modWPFimaging.BitmapImage_FromBitmap(inpBitmap)

            If convertToCMYK AndAlso imgBitmapImage.Format.BitsPerPixel > 8 AndAlso imgBitmapImage.Format <> Windows.Media.PixelFormats.Cmyk32 Then
                Dim newBitmapImage As New Windows.Media.Imaging.BitmapImage
                newBitmapImage = modWPFimaging.BitmapImage2BitmapImage_ChangeFormat(imgBitmapImage, System.Windows.Media.PixelFormats.Cmyk32)
                Return AddImage_BitmapImage(newBitmapImage, retImageXObj, encodeAsJpeg, jpgQualityPct, maskObject)
            Else
                Return AddImage_BitmapImage(imgBitmapImage, retImageXObj, encodeAsJpeg, jpgQualityPct, maskObject)
            End If
        End Function

        ''' <summary>
        ''' Builds an image XObject from a WPF bitmap, choosing the colour space from bits per
        ''' pixel: 1 gives a stencil mask, 8 gives DeviceGray, 24 gives DeviceRGB, and 32 gives
        ''' DeviceRGB plus a separate mask for Bgra32, or DeviceCMYK for Cmyk32. Other depths get no
        ''' /ColorSpace entry. BitsPerComponent is 8 except for 1-bit images.
        ''' </summary>
        Public Function AddImage_BitmapImage(ByVal inpBitmap As Windows.Media.Imaging.BitmapImage, ByRef retImageXObj As PDFobj_Dict, Optional ByVal encodeAsJpeg As Boolean = False, Optional ByVal jpgQualityPct As Integer = 100, Optional ByVal maskObject As PDFobj_Dict = Nothing) As Boolean
            'Need to test this function for sure

            Dim imgWidth As Integer = inpBitmap.PixelWidth
            Dim imgHeight As Integer = inpBitmap.PixelHeight
            Dim imgBytes(0) As Byte
            Dim imgFilterStr As String = ""
            Dim imgBitsComp As Integer = 8
            Dim bitsPerPixel As Integer = inpBitmap.Format.BitsPerPixel
            Dim imgColorSpace As String = ""

            Select Case bitsPerPixel
                Case 1
                    imgColorSpace = ""
                Case 8
                    imgColorSpace = "/ColorSpace/DeviceGray"
                Case 24
                    imgColorSpace = "/ColorSpace/DeviceRGB"
                Case 32
                    If inpBitmap.Format = Windows.Media.PixelFormats.Bgra32 Then
                        Dim bgrBitmap As Windows.Media.Imaging.BitmapSource = Nothing
                        Dim bwBitmap As Windows.Media.Imaging.BitmapSource = Nothing
                        Dim newBwMaskObject As PDFobj_Dict = Nothing
                        ' A Bgra32 bitmap is split into a colour bitmap and a separate
                        ' black-and-white bitmap.
                        modWPFimaging.BitmapImage_BGRA32_GetBGRandBW(inpBitmap, bgrBitmap, bwBitmap)

                        ' The black-and-white part is added as its own image object through this
                        ' same method and used as /Mask, but only when the caller supplied no
                        ' mask; a caller's mask takes precedence.
                        If IsNothing(maskObject) Then
                            AddImage_BitmapImage(bwBitmap, newBwMaskObject, False, 0, Nothing)
                            maskObject = newBwMaskObject
                        End If

                        inpBitmap = bgrBitmap
                        ' From here on the image is treated as 24-bit RGB, so row-padding removal
                        ' and the BGR-to-RGB swap below apply to it.
                        bitsPerPixel = 24
                        imgColorSpace = "/ColorSpace/DeviceRGB"
                    ElseIf inpBitmap.Format = Windows.Media.PixelFormats.Cmyk32 Then
                        imgColorSpace = "/ColorSpace/DeviceCMYK"
                    End If
            End Select

            ' 1-bit images are never JPEG encoded, even when encodeAsJpeg is set.
            If encodeAsJpeg AndAlso bitsPerPixel <> 1 Then
                Dim jpgStream As IO.MemoryStream = modWPFimaging.BitmapImage2JPEGbytes(inpBitmap, jpgQualityPct, 0)
                ' The buffer is sized to the stream length, and the position is reset to 0 so the
                ' read starts at the first byte.
                Dim jpgBytes(jpgStream.Length - 1) As Byte
                jpgStream.Position = 0
                jpgStream.Read(jpgBytes, 0, jpgBytes.Length)
                ' The True argument marks the input as JPEG data, as in AddImage_JPEGfile; the
                ' raw-pixel path below passes False.
                imgFilterStr = PDFobjFunctions.PDFstream_GetBestImageCompressionFilter_Bytes(jpgBytes, imgBytes, imgWidth, imgHeight, bitsPerPixel, True, False, "", "")
            Else
                If bitsPerPixel = 1 Then imgBitsComp = 1

                Dim pxBytes(0) As Byte
                Dim rowStride As Integer
                ' Pixel rows come back padded to rowStride bytes. PDF image data has no row
                ' padding, so the padding is removed; for example, if a 3-pixel-wide 24-bit row
                ' has a stride of 12, each row keeps 9 bytes and drops 3.
                BitmapImage2PixelBytes(inpBitmap, pxBytes, rowStride)
                ArrayB_RemoveImageRowPadding(pxBytes, bitsPerPixel, imgWidth, rowStride)
                ' The bytes are swapped from BGR to RGB order because DeviceRGB samples are read
                ' as red, green, blue.
                If bitsPerPixel = 24 Then ArrayB_BGRtoRGB(pxBytes)
                imgFilterStr = PDFobjFunctions.PDFstream_GetBestImageCompressionFilter_Bytes(pxBytes, imgBytes, imgWidth, imgHeight, bitsPerPixel, False, False, "", "")
            End If


            Dim imgDrawCmd As String
            ' /Length is the size of the bytes after filtering, which are the bytes stored in the
            ' stream.
            imgDrawCmd = "<</Type/XObject/Subtype/Image/BitsPerComponent " & imgBitsComp & "/Width " & imgWidth & "/Height " & imgHeight & "/Length " & imgBytes.Length & imgFilterStr

            ' A 1-bit image becomes a stencil mask, which fits the missing /ColorSpace and the
            ' BitsPerComponent of 1 set above.
            If bitsPerPixel = 1 Then imgDrawCmd &= "/ImageMask true"
            If Not IsNothing(maskObject) Then imgDrawCmd &= "/Mask " & maskObject.objID & " " & maskObject.objGen & " R"
            imgDrawCmd &= ">>"

            Dim newID As Integer = GetNextAvailableID()
            Dim newImgObj As New PDFobj_Dict(Me, newID, 0, "", -1, -1, -1, -1, imgDrawCmd)
            newImgObj.SetStreamBytes_Encoded(imgBytes, imgBytes.Length)
            Dim origInc As Integer = InternalObjects.Count
            ' This call passes the current object count as its second argument, where the other
            ' builders in this file pass 0.
            ArrayPDFobjSORTED_AddItem(InternalObjects, origInc, newImgObj, False)

            retImageXObj = newImgObj
            Return True
        End Function


        Public Function AddBookmarkNode(ByVal bkmkText As String, ByVal bkmkTextColor As System.Drawing.Color, ByVal bkmkLinkToPage As PDFobj_Page, ByRef retBkmkItem As PDFobj_BookmarkNode) As Boolean
            ' The ID is reserved before the dictionary is built because the dictionary carries it.
            ' This only creates and registers the node's object; it sets no /Parent, /Prev or
            ' /Next and attaches the node to no outline.
            Dim bkmkID As Integer = GetNextAvailableID()
            Dim bkmkTxtStr As String = ""
            ' Builds the outline item dictionary: a GoTo action to the page with /Fit, the escaped
            ' title, and /C as three RGB components scaled to 0–1. For example, the colour (255,
            ' 128, 0) becomes components 1, about 0.502 and 0, as formatted by
            ' PDFstr_FormatNumber.
            bkmkTxtStr = "<</A<</S/GoTo/D[" & bkmkLinkToPage.objDict.objRefStr & " R/Fit]>>/Title(" & PDFobjFunctions.PDFstr_FormatTextForOutput(bkmkText, bkmkText.Length, False) & ")/C[" & PDFobjFunctions.PDFstr_FormatNumber(bkmkTextColor.R / 255) & " " & PDFobjFunctions.PDFstr_FormatNumber(bkmkTextColor.G / 255) & " " & PDFobjFunctions.PDFstr_FormatNumber(bkmkTextColor.B / 255) & "]" & ">>"
            Dim newPageTextobj As New PDFobj_Dict(Me, bkmkID, 0, "", -1, -1, -1, 1, bkmkTxtStr)
            ' The dictionary is wrapped as a bookmark node, and the node's objDict is what gets
            ' registered, so the wrapper and the document share the same object.
            retBkmkItem = PDFobj_BookmarkNode.FromDict(newPageTextobj, False)
            ArrayPDFobjSORTED_AddItem(InternalObjects, 0, retBkmkItem.objDict, False)

            Return True
        End Function


        ''' <summary>
        ''' Turns the base-font enum into its Type 1 font name and passes it to the AddFont_BaseFont
        ''' overload that takes the name as a string.
        ''' </summary>
        Public Function AddFont_BaseFont(ByVal pdfBaseFont As PDFbaseFontNameEnum, ByRef retFontObj As PDFobj_Dict) As Boolean
            'Base fonts:  /Times-Roman, /Times-Bold, /Times-Italic, /Times-BoldItalic, /Helvetica, /Helvetica-Bold, /Helvetica-Oblique, /Helvetica-BoldOblique, /Courier,  /Courier-Bold,  /Courier-Oblique, /Courier-BoldOblique
            'PDF BaseEncodings:  /WinAnsiEncoding, /MacRomanEncoding, /MacExpertEncoding, or a PDF dictionary

            Dim bkmkBaseFontText As String = PDFobjFunctions.PDFstr_GetType1FontNameFromEnum(pdfBaseFont)
            Return AddFont_BaseFont(bkmkBaseFontText, retFontObj)
        End Function

        ''' <summary>
        ''' Adds a TrueType font from a file. Its metrics and widths are read with
        ''' TTFread_GetInfoForPDF; if that fails, the function returns False before any ID is
        ''' reserved. It then creates an optional embedded font file stream, a font descriptor
        ''' pointing at it, and a font dictionary pointing at the descriptor, registering each one.
        ''' The font dictionary is returned through retFontObj.
        ''' </summary>
        Public Function AddFont_TTF(ByVal ttfFileName As String, ByRef retFontObj As PDFobj_Dict, ByVal embedTTFinPDF As Boolean) As Boolean
            Dim fnt_FontName As String = ""
            Dim fnt_Xmin As Integer, fnt_Xmax As Integer, fnt_Ymin As Integer, fnt_Ymax As Integer, fnt_Flags As Integer, fnt_ItalicAngle As Integer, fnt_StemV As Integer, fnt_CapHeight As Integer, fnt_XHeight As Integer, fnt_Ascent As Integer, fnt_Descent As Integer, fnt_AvgWidth As Integer, fnt_MaxWidth As Integer
            Dim fnt_FontFamily As String = ""
            Dim fnt_FontWeight As Integer, fnt_FontStretch As Integer, fnt_FirstCharCode As Integer, fnt_LastCharCode As Integer
            Dim fnt_UnicodeWidths(0) As Integer
            Dim fnt_TrueTypeTag As String = ""
            Dim fnt_PostScriptName As String = ""
            Dim fnt_ManufacturerID As String = ""
            Dim fnt_LicenceDescription As String = ""

            Dim fontInfoOK As Boolean = True
            fontInfoOK = TTFread_GetInfoForPDF(ttfFileName, fnt_FontName,
                                           fnt_Xmin, fnt_Xmax, fnt_Ymin, fnt_Ymax,
                                           fnt_Flags, fnt_ItalicAngle, fnt_StemV,
                                           fnt_CapHeight, fnt_XHeight, fnt_Ascent,
                                           fnt_Descent, fnt_AvgWidth, fnt_MaxWidth,
                                           fnt_FontFamily,
                                           fnt_FontWeight, fnt_FontStretch,
                                           fnt_FirstCharCode, fnt_LastCharCode, fnt_UnicodeWidths,
                                           fnt_TrueTypeTag, fnt_PostScriptName, fnt_ManufacturerID, fnt_LicenceDescription)

            Dim newFontObjID_FontEmbed As Integer
            ' A failed metrics read returns here, so no objects or IDs are created for a bad file.
            If fontInfoOK = False Then Return fontInfoOK
            Dim ttfIndRefID As UShort = 0
            Dim newFontObjID_FontDescriptor As Integer
            Dim ttfIndDescID As UShort
            Dim newFontObjDescPDFstr As String
            Dim newFontObjDescriptor As PDFobj_Dict
            Dim newFontObjID_Font As Integer
            Dim ttfIndDictID As UShort
            Dim newFontObjFontPDFstr As String
            Dim newFontObjFont As PDFobj_Dict

            'Create and append font file dict
            If embedTTFinPDF = True Then
                newFontObjID_FontEmbed = GetNextAvailableID()
                Dim ttfFileBytes() As Byte = IO.File.ReadAllBytes(ttfFileName)
                Dim ttfFontLength As Integer = ttfFileBytes.Length
                Dim ttfCompressedBytes(0) As Byte
                Dim ttfUsedFilter As String = "", ttfDecodeParms As String = ""
                ' The compressed copy is kept only when it is strictly smaller than the file. A
                ' result of equal size takes the uncompressed branch, whose header gets the
                ' original length for both length values.
                PDFobjFunctions.PDFstream_GetBestDataCompressionFilter_Bytes(ttfFileBytes, ttfCompressedBytes, 0, ttfUsedFilter, ttfDecodeParms, False)
                If ttfCompressedBytes.Length < ttfFileBytes.Length Then
                    ' The builder gets the stored length and the original file length separately,
                    ' because once the data is compressed they differ.
                    Dim newFontObjEmbedPDFstr As String = PDFobjFunctions.PDFstr_BuildObject_FontFile_TrueType(newFontObjID_FontEmbed, 0, ttfCompressedBytes.Length, ttfFontLength, False)
                    Dim newFontObjEmbed As New PDFobj_Dict(Me, newFontObjID_FontEmbed, ttfIndRefID, "", -1, -1, -1, -1, newFontObjEmbedPDFstr)
                    ArrayPDFobjSORTED_AddItem(InternalObjects, 0, newFontObjEmbed, False)

                    ttfFileBytes = ttfCompressedBytes
                    ' The filter and decode parameters reported by the compressor are written to
                    ' the header so the stored bytes can be decoded back to the original font
                    ' file.
                    newFontObjEmbed.SetPropValue("/Filter", ttfUsedFilter)
                    newFontObjEmbed.SetPropValue("/DecodeParms", ttfDecodeParms)
                    newFontObjEmbed.SetStreamBytes_Encoded(ttfFileBytes, ttfFileBytes.Length)
                Else
                    Dim newFontObjEmbedPDFstr As String = PDFobjFunctions.PDFstr_BuildObject_FontFile_TrueType(newFontObjID_FontEmbed, 0, ttfFontLength, ttfFontLength, False)
                    Dim newFontObjEmbed As New PDFobj_Dict(Me, newFontObjID_FontEmbed, ttfIndRefID, "", -1, -1, -1, -1, newFontObjEmbedPDFstr)
                    ArrayPDFobjSORTED_AddItem(InternalObjects, 0, newFontObjEmbed, False)
                    newFontObjEmbed.SetStreamBytes_Encoded(ttfFileBytes, ttfFileBytes.Length)
                End If
            End If

            'Create and add font descriptor
            ttfIndDescID = 0
            ' The descriptor's ID is reserved after the font file's ID and before the font
            ' dictionary's, because the descriptor has to name the font file and the font
            ' dictionary has to name the descriptor.
            newFontObjID_FontDescriptor = GetNextAvailableID()
            newFontObjDescPDFstr = PDFobjFunctions.PDFstr_BuildObject_FontDescriptor(newFontObjID_FontDescriptor, ttfIndDescID, fnt_FontName, fnt_Xmin, fnt_Xmax, fnt_Ymin, fnt_Ymax, fnt_Flags, fnt_ItalicAngle, fnt_StemV, fnt_CapHeight, fnt_XHeight, fnt_Ascent, fnt_Descent, fnt_AvgWidth, fnt_MaxWidth, newFontObjID_FontEmbed, ttfIndRefID, fnt_TrueTypeTag, fnt_FontWeight, fnt_FontStretch, False)
            newFontObjDescriptor = New PDFobj_Dict(Me, newFontObjID_FontDescriptor, ttfIndDescID, "", -1, -1, -1, -1, newFontObjDescPDFstr)
            ArrayPDFobjSORTED_AddItem(InternalObjects, 0, newFontObjDescriptor, False)

            'Create and add font object
            ttfIndDictID = 0
            newFontObjID_Font = GetNextAvailableID()
            ' The font dictionary carries the first and last character codes and the width array
            ' from the TrueType reader, and refers to the descriptor by ID and generation.
            newFontObjFontPDFstr = PDFobjFunctions.PDFstr_BuildObject_Font_TrueType(newFontObjID_Font, ttfIndDictID, fnt_FontName, fnt_FirstCharCode, fnt_LastCharCode, fnt_UnicodeWidths, newFontObjID_FontDescriptor, ttfIndDescID, False)

            newFontObjFont = New PDFobj_Dict(Me, newFontObjID_Font, ttfIndDictID, "", -1, -1, -1, -1, newFontObjFontPDFstr)
            ArrayPDFobjSORTED_AddItem(InternalObjects, 0, newFontObjFont, False)
            retFontObj = newFontObjFont

            Return True
        End Function

        ''' <summary>
        ''' Adds a Type 1 font from a PFB file. The same open stream is used first to read metrics
        ''' and the encoding and then to extract the font program for embedding, so it stays open
        ''' until the embedding step is done. It is closed on the failure path and after embedding.
        ''' The objects are built in the same file, descriptor, font order as in AddFont_TTF.
        ''' </summary>
        Public Function AddFont_PFB(ByVal pfbFileName As String, ByRef retFontObj As PDFobj_Dict, ByVal embedpfainPDF As Boolean) As Boolean
            Dim fnt_FontName As String = ""
            Dim fnt_Ascents(0) As Integer
            Dim fnt_Descents(0) As Double
            Dim pfb_ItalicAngle As Double
            ' The ts_ metrics StemV, CapHeight, XHeight, Leading, AvgWidth, MaxWidth and
            ' MissingWidth, and the weight and stretch values, are not assigned in this function,
            ' so they reach the descriptor as 0. f_FontType reaches it as an empty string.
            Dim ts_StemV As Integer, ts_CapHeight As Integer, ts_XHeight As Integer, ts_Leading As Integer, ts_AvgWidth As Integer, ts_MaxWidth As Integer, ts_MissingWidth As Integer
            Dim ts_FontWeight As Integer, ts_FontStretch As Integer, ts_FirstCharCode As Integer, ts_LastCharCode As Integer, ts_DefaultCharCode As Integer
            Dim f_Encoding(0) As String
            Dim ts_FontWidthsArray(0) As Integer
            Dim unicodeCharCodes(0) As Integer
            Dim f_FontType As String = ""

            Dim fontInfoOK As Boolean = True
            Dim pfb_IsFixedPitch As Boolean, pfb_HasSerif As Boolean
            Dim pfb_Flags As Integer

            Dim tsStream As IO.Stream = New IO.FileStream(pfbFileName, IO.FileMode.Open, IO.FileAccess.Read)
            Dim s_FontFile_Length1 As Integer, s_FontFile_Length2 As Integer, s_FontFile_Length3 As Integer
            Dim newFontObjID_FontEmbed As Integer
            Dim ttfIndRefID As UShort
            Dim newFontObjID_FontDescriptor As Integer
            Dim ttfIndDescID As UShort
            Dim newFontObjDescPDFstr As String
            Dim newFontObjDescriptor As PDFobj_Dict
            Dim newFontObjID_Font As Integer
            Dim ttfIndDictID As UShort
            Dim newFontObjFontPDFstr As String
            Dim newFontObjFont As PDFobj_Dict


            Dim pfbStmErrorMsg As String = ""
            ' The reader fills fnt_Ascents, which must hold at least four entries for the
            ' descriptor call below, and fills ts_FontWidthsArray indexed by character code.
            fontInfoOK = modPFB.PFBfile_GetDecryptedInfo(tsStream, fnt_FontName, fnt_Ascents, f_Encoding, ts_FontWidthsArray, 0, 0, 0, pfbStmErrorMsg, pfb_ItalicAngle, pfb_IsFixedPitch, pfb_HasSerif, fnt_Descents, unicodeCharCodes, ts_FirstCharCode, ts_LastCharCode, ts_DefaultCharCode, pfb_Flags)

            If fontInfoOK = False Then
                tsStream.Close()
                tsStream.Dispose()
                Return fontInfoOK
            End If


            'Create and append font file dict
            ttfIndRefID = 0
            If embedpfainPDF = True Then
                newFontObjID_FontEmbed = GetNextAvailableID()

                Dim ttfFileBytes(0) As Byte
                ' PFBfile_GetPDFont returns the font program together with the three segment
                ' lengths, which are written into the font file header by both branches below.
                modPFB.PFBfile_GetPDFont(tsStream, ttfFileBytes, s_FontFile_Length1, s_FontFile_Length2, s_FontFile_Length3)
                Dim ttfFontLength As Integer = ttfFileBytes.Length
                Dim ttfCompressedBytes(0) As Byte
                Dim ttfUsedFilter As String = "", ttfDecodeParms As String = ""
                PDFobjFunctions.PDFstream_GetBestDataCompressionFilter_Bytes(ttfFileBytes, ttfCompressedBytes, 0, ttfUsedFilter, ttfDecodeParms, False)
                ' As with TrueType, the compressed form is kept only if it is strictly smaller
                ' than the extracted font program.
                If ttfCompressedBytes.Length < ttfFileBytes.Length Then
                    Dim newFontObjEmbedPDFstr As String = PDFobjFunctions.PDFstr_BuildObject_FontFile_Postscript(newFontObjID_FontEmbed, 0, ttfCompressedBytes.Length, ttfFontLength, False, s_FontFile_Length1, s_FontFile_Length2, s_FontFile_Length3)
                    Dim newFontObjEmbed As New PDFobj_Dict(Me, newFontObjID_FontEmbed, ttfIndRefID, "", -1, -1, -1, -1, newFontObjEmbedPDFstr)
                    ArrayPDFobjSORTED_AddItem(InternalObjects, 0, newFontObjEmbed, False)

                    ttfFileBytes = ttfCompressedBytes
                    newFontObjEmbed.SetPropValue("/Filter", ttfUsedFilter)
                    newFontObjEmbed.SetPropValue("/DecodeParms", ttfDecodeParms)
                    newFontObjEmbed.SetStreamBytes_Encoded(ttfFileBytes, ttfFileBytes.Length)
                Else
                    Dim newFontObjEmbedPDFstr As String = PDFobjFunctions.PDFstr_BuildObject_FontFile_Postscript(newFontObjID_FontEmbed, 0, ttfFontLength, ttfFontLength, False, s_FontFile_Length1, s_FontFile_Length2, s_FontFile_Length3)
                    Dim newFontObjEmbed As New PDFobj_Dict(Me, newFontObjID_FontEmbed, ttfIndRefID, "", -1, -1, -1, -1, newFontObjEmbedPDFstr)
                    ArrayPDFobjSORTED_AddItem(InternalObjects, 0, newFontObjEmbed, False)
                    newFontObjEmbed.SetStreamBytes_Encoded(ttfFileBytes, ttfFileBytes.Length)
                End If
            End If

            tsStream.Close()
            tsStream.Dispose()


            'Create and add font descriptor
            ttfIndDescID = 0
            newFontObjID_FontDescriptor = GetNextAvailableID()
            ' The third and fourth values are computed as inclusive spans from the fnt_Ascents
            ' entries. For example, entries (-50, -200, 1000, 900) pass -50, -200, 1051 and 1101.
            newFontObjDescPDFstr = PDFobjFunctions.PDFstr_BuildObject_FontDescriptor_PSorTTF(newFontObjID_FontDescriptor, ttfIndDescID, fnt_FontName, fnt_Ascents(0), fnt_Ascents(1), fnt_Ascents(2) - fnt_Ascents(0) + 1, fnt_Ascents(3) - fnt_Ascents(1) + 1, pfb_ItalicAngle, ts_StemV, ts_CapHeight, ts_XHeight, ts_Leading, pfb_Flags, ts_AvgWidth, ts_MaxWidth, ts_MissingWidth, True, newFontObjID_FontEmbed, ttfIndRefID, f_FontType, ts_FontWeight, ts_FontStretch, False)
            newFontObjDescriptor = New PDFobj_Dict(Me, newFontObjID_FontDescriptor, ttfIndDescID, "", -1, -1, -1, -1, newFontObjDescPDFstr)
            ArrayPDFobjSORTED_AddItem(InternalObjects, 0, newFontObjDescriptor, False)

            'Create and add font object
            ttfIndDictID = 0
            newFontObjID_Font = GetNextAvailableID()
            ' Only the widths from the first to the last character code are kept, since the widths
            ' array is indexed by character code. For example, codes 32 to 126 copy 95 widths
            ' starting at index 32.
            Dim trimmedUnicodeWidths_count As Integer = ts_LastCharCode - ts_FirstCharCode + 1
            Dim trimmedUnicodeWidths(trimmedUnicodeWidths_count - 1) As Integer
            Array.Copy(ts_FontWidthsArray, ts_FirstCharCode, trimmedUnicodeWidths, 0, trimmedUnicodeWidths.Length)
            newFontObjFontPDFstr = PDFobjFunctions.PDFstr_BuildObject_Font_Type1_Postscript(newFontObjID_Font, ttfIndDictID, fnt_FontName, ts_FirstCharCode, ts_LastCharCode, trimmedUnicodeWidths, newFontObjID_FontDescriptor, ttfIndDescID, False)

            newFontObjFont = New PDFobj_Dict(Me, newFontObjID_Font, ttfIndDictID, "", -1, -1, -1, -1, newFontObjFontPDFstr)
            ArrayPDFobjSORTED_AddItem(InternalObjects, 0, newFontObjFont, False)
            retFontObj = newFontObjFont

            Return True
        End Function

#End Region

    End Class


End Module
