Option Explicit On

Imports System.Math
Imports System.IO
Imports System.Text
Imports vb = Microsoft.VisualBasic


Partial Public Module modPDFobj

    ''' ================================================================================
    ''' A class to represent a document, for creating and editing purposes
    ''' ================================================================================
    Partial Public Class PDFobj_Document
        Implements IDisposable


        ''' <param name="pfaFileName">Name of PFA file to process</param>
        ''' <param name="retFontObj">The font object added to the pdf document, if successful</param>
        ''' <param name="embedpfainPDF">Set to True if you WANT the font embedded into the new PDF file</param>
        ''' <returns>True or False depending on success or failure</returns>
        ''' <remarks>PDF files cannot contain uncompressed or encrypted PFA files (.afm and .pfa), but will accept compressed or encrypted PFB (.pfb) font files</remarks>
        Public Function AddFont_PFA(ByVal pfaFileName As String, ByRef retFontObj As PDFobj_Dict, ByVal embedpfainPDF As Boolean) As Boolean

            Dim fontFamilyName As String = ""   'Example = "NimbusSanL-ReguItal"
            Dim intFontBBox() As Integer = New Integer() {0}   'Indexes into FontBBox array for filtered chars
            Dim dblFontMatrix() As Double = New Double() {0}
            Dim sngItalicAngle As Double
            Dim fontFlags As Integer
            Dim intCapHeight As Integer
            Dim intXheight As Integer
            Dim intAscender As Integer
            Dim intDescender As Integer
            Dim intStemV As Integer = 0   'not for T1?
            Dim intStemH As Integer
            Dim intAvgWidth As Integer
            Dim fontFullName As String = ""
            Dim intFirstChar As Integer
            Dim intLastChar As Integer
            Dim fontCharWidths() As Integer = New Integer() {0}
            Dim arrCharCodes() As String = New String(0) {}
            Dim fontCharIndexes() As Integer = New Integer() {0}
            Dim FirstCharIndex As Integer
            Dim LastCharIndex As Integer
            Dim intEncodingType As Integer

            Dim pdfBaseFontName As String = ""     'Lookup name for Font object
            Dim pdfFirstChar As String = ""        'FirstChar value for Font object
            Dim pdfLastChar As String = ""         'LastChar value for Font object
            Dim pdfCharWidths As String = ""       'Widths for Font object

            Dim blnFileReadOK As Boolean = True
            Dim blnReadEncrypted As Boolean
            Dim blnReadBinary As Boolean

            Dim objFontFile_ID As Integer
            Dim objFontFile_Gen As UInt16


            'Create file stream
            Dim myFileStream As FileStream = New FileStream(pfaFileName, FileMode.Open, FileAccess.Read)
            With myFileStream

                'Create the FontFile object
                Dim pdfFontPostScriptString As String
                Dim pdfFontFileObj As PDFobj_Dict


                'Grab the font data, the default glyph widths, the charset encoding types
                blnFileReadOK = PFAfile_GetDecryptedInfo(myFileStream, fontFamilyName, intFontBBox, arrCharCodes, fontCharWidths, _
                                    0, 0, 0, "", _
                                    sngItalicAngle, blnReadEncrypted, blnReadBinary, dblFontMatrix, fontCharIndexes, FirstCharIndex, LastCharIndex, intEncodingType, fontFlags)
                ' A failed read returns before any ID is reserved or object is added, so the
                ' document is left unchanged. The stream is closed on this path as well as at the
                ' end.
                If blnFileReadOK = False Then
                    myFileStream.Close()
                    myFileStream.Dispose()
                    Return blnFileReadOK
                End If


                'If user wish to embed the PFA font in the PDF, then do it here
                objFontFile_Gen = 0
                If embedpfainPDF Then
                    ' The font file ID is taken before the descriptor and font IDs, so the three
                    ' objects get rising IDs in that order. When embedding is off, objFontFile_ID
                    ' stays 0 and is still passed to the descriptor builder.
                    objFontFile_ID = GetNextAvailableID()

                    'Read the PFA font file
                    Dim pfaFontSegment As Byte()
                    Dim len1 As Integer
                    Dim len2 As Integer
                    Dim len3 As Integer
                    ReDim pfaFontSegment(0)
                    PFAfile_GetPDFfont(myFileStream, pfaFontSegment, len1, len2, len3)

                    'Then the PFB font file, which REALLY should be in the same directory
                    Dim pfbStream As FileStream = Nothing
                    Try
                        pfbStream = New FileStream(System.IO.Path.ChangeExtension(pfaFileName, ".pfb"), FileMode.Open, FileAccess.Read)
                        PFBfile_GetPDFont(pfbStream, pfaFontSegment, len1, len2, len3)
                    Catch
                        myFileStream.Close()
                        myFileStream.Dispose()
                        Throw
                    Finally
                        If pfbStream IsNot Nothing Then
                            pfbStream.Close()
                            pfbStream.Dispose()
                        End If
                    End Try


                    'Get the final data size 
                    Dim Length1orig As Integer = pfaFontSegment.Length

                    'The content of a PFB file must be TOTALLY BINARY
                    'Therefore, we MUST compress whatever is there
                    'Just use the flate method

                    'Default to no filter/no compression
                    Dim pfaFontSegmentFiltered As Byte()
                    ReDim pfaFontSegmentFiltered(0)
                    Dim myFilterString As String = ""
                    Dim myFilterCmd As String = ""

                    ' Compressed data is kept only if it is strictly smaller. On equal size the
                    ' raw bytes are stored with no /Filter.
                    PDFstream_GetBestDataCompressionFilter_Bytes(pfaFontSegment, pfaFontSegmentFiltered, 0, myFilterCmd, myFilterString, False)

                    'Do we need to alter the PFA data for storing?
                    If pfaFontSegmentFiltered.Length < pfaFontSegment.Length Then
                        'Yes, filtering was capable of shrinking the data here
                        'Therefore, change the source data
                        pfaFontSegment = pfaFontSegmentFiltered


                        'Create the FontFile object/dictionary first
                        pdfFontPostScriptString = PDFstr_BuildObject_FontFile_Postscript(objFontFile_ID, 0, pfaFontSegmentFiltered.Length, Length1orig, False, len1, len2, len3)
                        ' The font file object is added before the descriptor that refers to it.
                        pdfFontFileObj = New PDFobj_Dict(Me, objFontFile_ID, objFontFile_Gen, _
                                                            "", -1, -1, -1, -1, _
                                                            pdfFontPostScriptString)

                        'Add the object to our document
                        ArrayPDFobjSORTED_AddItem(InternalObjects, 0, pdfFontFileObj, False)

                        'Add the pfa data to this new font file object as a stream (flate compressed)
                        pdfFontFileObj.SetPropValue("/Filter", myFilterCmd)
                        pdfFontFileObj.SetPropValue("/DecodeParms", myFilterString)
                        pdfFontFileObj.SetStreamBytes_Encoded(pfaFontSegment, pfaFontSegment.Length)

                    Else
                        '====================================
                        'Do NOT alter the PFA font data

                        'Create the FontFile object/dictionary first
                        pdfFontPostScriptString = PDFstr_BuildObject_FontFile_Postscript(objFontFile_ID, 0, Length1orig, Length1orig, False, len1, len2, len3)
                        pdfFontFileObj = New PDFobj_Dict(Me, objFontFile_ID, objFontFile_Gen, _
                                                            "", -1, -1, -1, -1, _
                                                            pdfFontPostScriptString)

                        'Add the object to our document
                        ArrayPDFobjSORTED_AddItem(InternalObjects, 0, pdfFontFileObj, False)

                        'Set the data stream, as is
                        pdfFontFileObj.SetStreamBytes_Encoded(pfaFontSegment, pfaFontSegment.Length)

                    End If

                End If

                'Close the file stream whether successful or not
                myFileStream.Close()
                myFileStream.Dispose()

            End With  'myFileStream


            'Create the FontName object/dictionary
            Dim objFontName_ID As Integer
            Dim objFontName_Gen As UInt16
            Dim pdfFontNameString As String
            Dim pdfFontNameObj As PDFobj_Dict

            objFontName_Gen = 0
            objFontName_ID = GetNextAvailableID()

            'Build the FontName object define string (fixed width font, PS fontfile type, size zero widths (not necessary to include)
            pdfFontNameString = PDFstr_BuildObject_FontDescriptor_PSorTTF(objFontName_ID, objFontName_Gen, _
                        fontFamilyName, intFontBBox(0), intFontBBox(1), intFontBBox(2) - intFontBBox(0) + 1, intFontBBox(3) - intFontBBox(1) + 1, _
                        sngItalicAngle, intCapHeight, intXheight, intAscender, intDescender, fontFlags, intStemV, intStemH, intAvgWidth, True, objFontFile_ID, objFontFile_Gen, pdfBaseFontName, _
                        intFirstChar, intLastChar, False)

            'Create the object for the pdf
            pdfFontNameObj = New PDFobj_Dict(Me, objFontName_ID, objFontName_Gen, "", -1, -1, -1, -1, pdfFontNameString)
            'Add the object to our document
            ArrayPDFobjSORTED_AddItem(InternalObjects, 0, pdfFontNameObj, False)


            'Create a Font object, referencing the FontName object (and width array)
            Dim objFont_ID As Integer
            Dim objFont_Gen As UInt16
            Dim pdfFontString As String
            Dim pdfFontObj As PDFobj_Dict

            objFont_Gen = 0
            objFont_ID = GetNextAvailableID()

            'Build the Font object define string (include CharProcs)
            Dim lngFontLenTotal As Integer = LastCharIndex - FirstCharIndex + 1
            Dim intCharIndex() As Integer = New Integer(lngFontLenTotal - 1) {}
            'Get the character indexes in the glyph set for required glyphs (total)
            Array.Copy(fontCharWidths, FirstCharIndex, intCharIndex, 0, intCharIndex.Length)
            pdfFontString = PDFstr_BuildObject_Font_Type1_Postscript(objFont_ID, objFont_Gen, fontFamilyName, _
                FirstCharIndex, LastCharIndex, intCharIndex, objFontName_ID, objFontName_Gen, False)

            'Create the object for the pdf
            pdfFontObj = New PDFobj_Dict(Me, objFont_ID, objFont_Gen, "", -1, -1, -1, -1, pdfFontString)
            'Add the object to our document
            ArrayPDFobjSORTED_AddItem(InternalObjects, 0, pdfFontObj, False)


            'Return the actual ref to the font object
            retFontObj = pdfFontObj


            'Return success
            Return True

        End Function

        ''' <summary>
        ''' Adds a non-embedded Type1 font dictionary that names a base font. It always returns
        ''' True.
        ''' </summary>
        Public Function AddFont_BaseFont(ByVal pdfBaseFontName As String, ByRef retFontObj As PDFobj_Dict) As Boolean
            'Function adds the simplified 'Type 1' (?Type0) fonts that are compliant with the 1.4 spec for PDF
            'Instead of detailing the font here, simply place them in the library that has the same name, 
            'so as to take advantage of Adobe's *built-in* fonts (essentially, font files stored in the Acrobat binary)
            '  AvantGarde-Book            AvantGarde-BookOblique
            '  AvantGarde-Demi            AvantGarde-DemiOblique
            '  Bookman-Demi               Bookman-DemiItalic
            '  Bookman-Light              Bookman-LightItalic
            '  Courier                    Courier-Bold
            '  Courier-Oblique            Courier-BoldOblique
            '  Helvetica                  Helvetica-Bold
            '  Helvetica-Oblique          Helvetica-BoldOblique
            '  Helvetica-Narrow           Helvetica-Narrow-Bold
            '  Helvetica-Narrow-Oblique   Helvetica-Narrow-BoldOblique
            '  NewCenturySchlbk-Roman     NewCenturySchlbk-Bold
            '  NewCenturySchlbk-Italic    NewCenturySchlbk-BoldItalic
            '  Palatino-Roman             Palatino-Bold
            '  Palatino-Italic            Palatino-BoldItalic
            '  Symbol (Latin)             ZapfChancery-MediumItalic
            '  ZapfDingbats (symbolic)    ''Note: No underline available

            'First, remove a leading "/" from the passed name, if provided
            retFontObj = Nothing
            ' Only one leading "/" is removed, so "/Helvetica" and "Helvetica" give the same
            ' /BaseFont entry.
            If Left(pdfBaseFontName, 1) = "/" Then
                pdfBaseFontName = Mid(pdfBaseFontName, 2)
            End If
            Dim pdfFontAsString = "<</Type/Font/Subtype/Type1/BaseFont/" & pdfBaseFontName & "/Encoding/WinAnsiEncoding>>"

            'Create a Font object
            Dim objFont_ID As Integer
            Dim pdfFontObj As PDFobj_Dict

            objFont_ID = GetNextAvailableID()

            'Create the object for the pdf
            pdfFontObj = New PDFobj_Dict(Me, objFont_ID, 0, "", -1, -1, -1, -1, pdfFontAsString)
            'Add the object to our document
            ArrayPDFobjSORTED_AddItem(InternalObjects, InternalObjects.Count, pdfFontObj, False)

            'Grab a reference to the font object
            retFontObj = pdfFontObj

            'Return success
            Return True

        End Function

        ''' <summary>
        ''' Returns the name with its old tag replaced by a random six-letter tag that is absent
        ''' from sortedArrayOfFontNames. The array is only read here; adding the new name is left to
        ''' the caller.
        ''' </summary>
        Private Function AddObjectsFromDoc_GetNewSubsetFontName(currFontName As String _
                                                                , ByRef sortedArrayOfFontNames As String() _
                                                                , sortedArrayCount As Integer) As String
            'Font Names can be subsets, in which case it has the form:
            '<SixLetterTag>+<FontName> = ACVBDF+Helvetica

            'This function strips the prefix, creates a new six letter tag 
            ' and (solely in a NEW document) replaces the font in the area we are filtering
            Dim isFontResource As Boolean = False
            If Left(currFontName, 1) = "/" Then
                isFontResource = True
                currFontName = Mid(currFontName, 2)
            End If

            'Strip the six letter prefix
            currFontName = Mid(currFontName, 7)

            'Chars to pick from, for our new prefix
            Dim postscriptCharsUPPER = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"   'Not allowed: " ()<>[]{}/%"
            Dim numChars As Integer = 6    'Six letter 'Tags' to distinguish subsets from each other in the same PDF file

            'Now, add a new six letter 'Tag' in front, making sure to avoid names that collide
            'Therefore be sure to check against the rest of the keys, to avoid collisions (highly likely in short length)
            Dim currSubset As String = " "
            Dim newSubsetName As String = ""
            Do
                'Grow the new subset name
                newSubsetName = ""
                ' A name that arrived with a leading "/" gets it back, so the result has the same
                ' form as the input.
                If isFontResource Then newSubsetName = "/"

                Dim i As Integer
                For i = 0 To numChars - 1
                    ' Random.Next(0, 25) returns 0 to 24, so tag letters range over A to Y.
                    newSubsetName &= postscriptCharsUPPER(PDFobj_Rand.Next(0, 25))
                Next

                'Add the fontFile name tag to the end of the subset as-is
                newSubsetName &= currFontName

                'See if this key exists already..
                Dim intIdx As Integer = PDFobj_ArraySsorted_FindItem(sortedArrayOfFontNames, sortedArrayCount, newSubsetName, CompareMethod.Text)

                ' The lookup uses CompareMethod.Text, so a name that differs only in letter case
                ' counts as a collision and a new tag is drawn. The loop ends only once a free
                ' name is found.
                If intIdx = -1 Then
                    'no collision
                    Exit Do
                End If
                'Else, create again..


            Loop

            'Return the clean and new subset fontname 
            Return newSubsetName

        End Function

        ''' <summary>
        ''' Copies every source object except the catalog and /Pages. Only the copies of source page
        ''' dictionaries are handed back.
        ''' </summary>
        Public Function AddAllObjectsFromDoc(ByRef retNewPageObjs As List(Of PDFobj_Object), _
                                    ByVal srcDoc As PDFobj_Document, _
                                    Optional ByVal checkForDuplicateObjects As Boolean = False _
                                    ) As Boolean
            'Function takes all of the objects in an existing document and copies them
            ' into the current 'Me' document.  It then fills retNewPageObjs
            ' with the new /Page objects.  These new page objects can then be included via 
            ' the AddPagesFromDoc_AsPages function

            'Array for all of the imported top level objects from the document
            Dim arrImportedTopLevelObjs As List(Of PDFobj_Object) = New List(Of PDFobj_Object)

            'Grab a list of all objects from the doc array 
            Dim arrToImport As New List(Of PDFobj_Object)(srcDoc.InternalObjects.Values)
            Dim objCatalog As PDFobj_Object = Nothing

            'Get the catalog for the doc
            objCatalog = srcDoc.FindObject_ByIDandGen(srcDoc.objCatalog_ID, srcDoc.objCatalog_Gen)

            'Remove the catalog (don't want to change page assignments) from the pdf list
            arrToImport.Remove(objCatalog)

            'Remove the /Pages object from the doc array 
            ' Note: it must be re-created, since we are highjacking ALL of the pages and structures from 'srcDoc'
            arrToImport.Remove(srcDoc.GetPagesObject)

            'Pass it to the 'real' import function
            Dim myStatus As Boolean = AddObjectsFromDoc_PRV_NEW(arrToImport, arrImportedTopLevelObjs, False, False)

            'Fill the pages array with the newly formed objects from the new doc
            'Note: We removed the Catalog object directly so it won't show in this array
            ' (We cannot use the orig /Pages object, since it is MISSING in the new collection)
            ' Therefore, get the original src doc page list
            Dim arrInitialPages As New List(Of PDFobj_Page)
            Call srcDoc.GetPageList(arrInitialPages, 0)

            Dim refPageIdx As Integer = 0

            '==================================
            'Loop for each page
            Dim i As Integer
            ' retNewPageObjs is appended to, never cleared, so the caller must pass an existing
            ' list. Pages are added in source page order.
            For i = 0 To arrInitialPages.Count - 1
                'Find the init page index in the import array 
                refPageIdx = arrToImport.IndexOf(arrInitialPages.Item(i).objDict)
                ' The index found in arrToImport is reused in arrImportedTopLevelObjs, so the
                ' import must return one entry per object in arrToImport order. Duplicate checking
                ' and recursion are both off, so no object is skipped or expanded. A page
                ' dictionary missing from arrToImport gives -1, and this line then throws.
                retNewPageObjs.Add(arrImportedTopLevelObjs.Item(refPageIdx))
            Next

            'Return results of call
            Return myStatus
        End Function


        ''' <summary>
        ''' Same steps as AddObjectsFromDoc_PRV_NEW, except that old-to-new IDs are held in parallel
        ''' arrays indexed by chain position instead of a lookup table.
        ''' </summary>
        Public Function AddObjectsFromDoc_PRV(ByVal impObjects As IEnumerable(Of PDFobj_Object), _
                                            ByRef retNewTopLevelObjs As List(Of PDFobj_Object), _
                                            ByVal checkForDuplicateObjects As Boolean, _
                                            ByVal doRecursion As Boolean _
                                            ) As Boolean

            'Function to add ALL OF THE OBJECTS in a doc (that were previously created/loaded/displayed) 
            ' to the CURRENT doc
            'All object references (to highjacked objects from the external doc) will be properly referenced 
            ' to the correct unique object ID in the new document
            'Translation arrays house all of the data that translates the old IDs to new IDs

            'Clear out any previous data
            retNewTopLevelObjs.Clear()

            'STEP 1 - setup the chains being imported
            'Get the required child objects (the new top level object home, and its child objects)
            Dim collectUnduplicatedImpChainObjs As SortedList(Of String, PDFobj_Object)
            collectUnduplicatedImpChainObjs = New SortedList(Of String, PDFobj_Object)
            Dim collectUnduplicatedImpChainObjsCNT As Integer = 0

            Dim i, j, objID As Integer
            Dim objGen As UInt16
            Dim existingObj As PDFobj_Object, requiredObjs As List(Of PDFobj_Object)

            'Check all of the top level import objects for chains
            If doRecursion Then
                For i = 0 To impObjects.Count - 1
                    requiredObjs = New List(Of PDFobj_Object)

                    'Get the required objects of this top level object
                    Dim myObjCNT As Integer = 0
                    impObjects(i).GetRequiredObjects(requiredObjs, myObjCNT, True)

                    'cycle through the resulting required object array, verifying if they are in the NEW only array yet or not 
                    For j = 0 To myObjCNT - 1
                        'Retrieve the object id/generation
                        objID = requiredObjs(j).objID
                        objGen = requiredObjs(j).objGen

                        'Try to retrieve the data from the array
                        existingObj = ArrayPDFobjSORTED_FindItem(collectUnduplicatedImpChainObjs, objID, objGen)
                        If IsNothing(existingObj) Then
                            ArrayPDFobjSORTED_AddItem(collectUnduplicatedImpChainObjs, collectUnduplicatedImpChainObjsCNT, requiredObjs(j), False)
                        End If
                    Next

                Next
            Else
                'Just add all of the objects as top level objects
                For i = 0 To impObjects.Count - 1
                    ArrayPDFobjSORTED_AddItem(collectUnduplicatedImpChainObjs, collectUnduplicatedImpChainObjsCNT, impObjects(i), False)
                Next
            End If

            'Find the import objects that already exist in the current doc
            Dim impObjsNewFoundItemsDedupsOrdered As List(Of PDFobj_Object)
            impObjsNewFoundItemsDedupsOrdered = New List(Of PDFobj_Object)
            If checkForDuplicateObjects Then
                FindDuplicateImportedObjects(collectUnduplicatedImpChainObjs.Values.ToList, impObjsNewFoundItemsDedupsOrdered)
            End If


            'STEP 2 - SET UP THE TRANSLATION ARRAYS
            'Create the New Unique NEW Object ID numbers for each of the new unduplicated import objects

            'Old (original) IDs:
            Dim impObjsOldIDs() As Integer, impObjsOldGens() As UInt16
            'New (Translated) IDs:
            Dim impObjsNewIDs() As Integer                  'New translated ID associated with the array index for source objectID

            'New (possible) Duplicate Gens:
            Dim impObjsDupsCurrDocGens() As UInt16          'Stores the currdoc Gens for any objs that are already in the doc (before being imported)

            ReDim impObjsOldIDs(collectUnduplicatedImpChainObjsCNT - 1)
            ReDim impObjsOldGens(collectUnduplicatedImpChainObjsCNT - 1)

            ReDim impObjsNewIDs(0)        'This array will be sorted against impObjsOldIDs()
            ReDim impObjsDupsCurrDocGens(collectUnduplicatedImpChainObjsCNT - 1)    'This array will be sorted against impObjsOldGens()

            'Reserve the new object IDs for all of the chain objects and top level objects
            impObjsNewIDs = GetNextAvailableID(collectUnduplicatedImpChainObjsCNT + impObjects.Count)

            'Pre-allocate the DupsCurrDoc object to allow import objects to be paired
            'up to (possible) destination doc avail objs
            ReDim impObjsDupsCurrDocGens(impObjsNewIDs.Count - 1)

            'Fill the translation arrays
            For i = 0 To collectUnduplicatedImpChainObjsCNT - 1
                impObjsOldIDs(i) = collectUnduplicatedImpChainObjs.Values(i).objID
                impObjsOldGens(i) = collectUnduplicatedImpChainObjs.Values(i).objGen

                'Get the object in the current doc that COULD BE MATCHED ON THE MERGE
                Dim currObjInCurrDocIDX As Integer = impObjsNewFoundItemsDedupsOrdered.IndexOf(collectUnduplicatedImpChainObjs.Values(i))

                If currObjInCurrDocIDX >= 0 Then
                    'Free up the unused preallocated object and use the existing one
                    ArrayPDFobjSorted_UnReserveObjID(impObjsNewIDs(i))
                    impObjsNewIDs(i) = impObjsNewFoundItemsDedupsOrdered(currObjInCurrDocIDX).objID
                    impObjsDupsCurrDocGens(i) = impObjsNewFoundItemsDedupsOrdered(currObjInCurrDocIDX).objGen
                Else
                    'No duplicate, so nothing changes:
                    impObjsDupsCurrDocGens(i) = 0
                End If
            Next


            'Gather required data from dest doc (current)
            Dim tmpFontDescriptorArrayDocHW() As PDFobj_Dict
            tmpFontDescriptorArrayDocHW = New PDFobj_Dict(0) {}
            Dim tmpFontDescriptorArrayDocHWCnt As Integer = 0
            Dim currFontDescriptorObjName As String = ""
            Dim currFontDescriptorObjArray() As String
            currFontDescriptorObjArray = New String(0) {}
            Dim currFontDescriptorObjArrayCnt As Integer = 0

            'Gather all of the font descriptors from the dest doc for highjacking
            GetFontDescriptorList(tmpFontDescriptorArrayDocHW, tmpFontDescriptorArrayDocHWCnt)
            For i = 0 To tmpFontDescriptorArrayDocHWCnt - 1
                'Get its font name
                currFontDescriptorObjName = tmpFontDescriptorArrayDocHW(i).GetPropValue("/FontName", "", False, False)
                'Save it to the array here
                If currFontDescriptorObjName <> "" Then
                    'Add the object to the array in the proper sorted place
                    Call PDFobj_ArraySsorted_AddItem(currFontDescriptorObjArray, currFontDescriptorObjArrayCnt, currFontDescriptorObjName, True)
                End If
            Next

            Dim impObj_OldFontName_ArrayDocHW() As String = New String(0) {}
            Dim impObj_OldFontName_ArrayDocHWcnt As Integer = 0


            'Then, let's see if any of the font descriptor objects conflict with names in the current doc
            For i = 0 To collectUnduplicatedImpChainObjsCNT - 1
                'If this is a font descriptor object, get its font name (with prefix +<id>
                If collectUnduplicatedImpChainObjs.Values(i).prvInternalTypeEnum = PDFobjInternalType.Dict Then
                    With CType(collectUnduplicatedImpChainObjs.Values(i), PDFobj_Dict)
                        If .objType = "/FontDescriptor" Then
                            currFontDescriptorObjName = .GetPropValue("/FontName", "", False, False)
                            'If a subset object, see if it collides with the current Doc pre-highjacking
                            If PDFstr_IsFontNameAsubset(currFontDescriptorObjName) Then
                                'Look for this Name in the TargDoc list of FontDescriptor objects by searching the name list array
                                Dim intFontDescriptorObjHWidx As Integer = -1
                                Dim newfontDescriptorObjNameHW As String = ""
                                intFontDescriptorObjHWidx = PDFobj_ArraySsorted_FindItem(currFontDescriptorObjArray, currFontDescriptorObjArrayCnt, currFontDescriptorObjName, CompareMethod.Text)

                                ' Only subset names already present in the destination are
                                ' renamed. A non-subset name that collides is imported unchanged.
                                If intFontDescriptorObjHWidx <> -1 Then
                                    'Samename found - must replace this object's font name here..
                                    'Get a new (unique) subset name to be inserted as the new subset
                                    newfontDescriptorObjNameHW = AddObjectsFromDoc_GetNewSubsetFontName(currFontDescriptorObjName, currFontDescriptorObjArray, currFontDescriptorObjArrayCnt)

                                    '================================
                                    'Set the font descriptor name to the newly created unique valid tag
                                    CType(collectUnduplicatedImpChainObjs.Values(i), PDFobj_Dict).SetPropValue("/FontName", newfontDescriptorObjNameHW)
                                    CType(collectUnduplicatedImpChainObjs.Values(i), PDFobj_Dict).MarkObjectAsEdited()

                                    '================================
                                    'Change the basefont name reference for EVERY font object on the way to highjacking
                                    'Find the related font objects in the new list
                                    For j = 0 To collectUnduplicatedImpChainObjsCNT - 1
                                        'If a font object, compare the basefont to this name
                                        If collectUnduplicatedImpChainObjs.Values(j).prvInternalTypeEnum = PDFobjInternalType.Dict Then
                                            With CType(collectUnduplicatedImpChainObjs.Values(j), PDFobj_Dict)
                                                If .objType = "/Font" Then
                                                    Dim impObj_OldBaseFontName As String = .GetPropValue("/BaseFont", "", False, False)
                                                    If impObj_OldBaseFontName = currFontDescriptorObjName Then
                                                        'Note: DO NOT CHANGE THE FONT RESOURCE NAME (/F1) , NOR ANY RELATED NAMETREE REFERENCES 
                                                        CType(collectUnduplicatedImpChainObjs.Values(j), PDFobj_Dict).SetPropValue("/BaseFont", newfontDescriptorObjNameHW)
                                                        CType(collectUnduplicatedImpChainObjs.Values(j), PDFobj_Dict).MarkObjectAsEdited()
                                                    End If
                                                End If
                                            End With
                                        End If
                                    Next

                                    'Add this new name to the array, so we can check for further dups in the current doc (TARG) loop 
                                    Call PDFobj_ArraySsorted_AddItem(currFontDescriptorObjArray, currFontDescriptorObjArrayCnt, newfontDescriptorObjNameHW, True)

                                End If
                            End If
                        End If
                    End With
                End If
            Next

            '================================
            'COPY ALL OF THE NEW object data INTO the new array
            'But reference the above arrays for the new ID values..
            Dim impObjsCopy As List(Of PDFobj_Object)
            impObjsCopy = New List(Of PDFobj_Object)

            Dim collectImportLastChainObjAdded As PDFobj_Object
            For i = 0 To collectUnduplicatedImpChainObjsCNT - 1
                'If an object at this index exists in the current doc, then it is a duplicate and does not need added
                Dim currDocMatchIDX As Integer = impObjsNewFoundItemsDedupsOrdered.IndexOf(collectUnduplicatedImpChainObjs.Values(i))
                If currDocMatchIDX >= 0 Then
                    'This chain object was a dup. Free up its reserved ID
                    ArrayPDFobjSorted_UnReserveObjID(impObjsNewIDs(i))
                Else
                    'Carry this one over since it is not a duplicate of any already in the targDoc
                    collectImportLastChainObjAdded = Nothing
                    AddObjectFromDoc_ImportAndReReference(collectUnduplicatedImpChainObjs.Values(i), collectImportLastChainObjAdded, impObjsNewIDs(i), _
                                                    impObjsOldIDs, impObjsOldGens, impObjsNewIDs, impObjsDupsCurrDocGens, impObjsCopy)
                    'Only add it if this is a top level imp chain object (let the recursion do the children
                    If Not doRecursion Then
                        retNewTopLevelObjs.Add(collectImportLastChainObjAdded)
                    End If
                End If
            Next


            If doRecursion Then
                '================================
                'Check the destination doc for the top level objects before copying them
                Dim dupIDX As Integer  'Index of existing found object in current doc

                Dim impObjsNewTopLevelChainstoImport As List(Of PDFobj_Object)
                impObjsNewTopLevelChainstoImport = New List(Of PDFobj_Object)

                If checkForDuplicateObjects Then
                    'Find duplicate top level objects in the current doc on merge
                    Call FindDuplicateImportedObjects(impObjects, impObjsNewTopLevelChainstoImport)
                End If

                For i = 0 To impObjects.Count - 1
                    dupIDX = impObjsNewTopLevelChainstoImport.IndexOf(impObjects(i))
                    If dupIDX >= 0 Then
                        'Free up the reserved ID and return the existing object
                        ArrayPDFobjSorted_UnReserveObjID(impObjsNewIDs(collectUnduplicatedImpChainObjsCNT + i))
                        retNewTopLevelObjs.Add(impObjsNewTopLevelChainstoImport(dupIDX))
                    Else
                        'Imports the object chain and passes back the new top level object
                        Dim newTransObjID As Integer = impObjsNewIDs(collectUnduplicatedImpChainObjsCNT + i)
                        Dim impObjsNewObjConsolidationIDs_CNT As Integer = 0
                        Dim tmpNewFoundChainLastObject As PDFobj_Object = Nothing
                        AddObjectFromDoc_ImportAndReReference(impObjects(i), tmpNewFoundChainLastObject, newTransObjID, _
                                   impObjsOldIDs, impObjsOldGens, impObjsNewIDs, impObjsDupsCurrDocGens, impObjsCopy)
                        retNewTopLevelObjs.Add(tmpNewFoundChainLastObject)
                    End If
                Next

            End If
            '================================
            'Clean up the import source doc
            'Remove all import objects from memory (no need to retain, as they are fully copied into the targ doc)
            Call impObjects(0).objDocContainer.Memory_UnloadObjects(impObjects)

            '================================
            'Unloads all of the new objects (from memory) in the current doc
            Call Me.Memory_UnloadObjects(impObjsCopy)

            '================================
            ArrayPDFobjSORTED_AddRange(InternalObjects, 0, impObjsCopy, False)

            'We're done..Return SUCCESS
            Return True

        End Function


        ''' <summary>
        ''' Reserves IDs and fills the lookup table before anything is copied, because every copy
        ''' rewrites its references through that table. Font names are changed before copying so
        ''' that the copies carry the new names.
        ''' </summary>
        Public Function AddObjectsFromDoc_PRV_NEW(ByVal impObjects As IEnumerable(Of PDFobj_Object), _
                                        ByRef retNewTopLevelObjs As List(Of PDFobj_Object), _
                                        ByVal checkForDuplicateObjects As Boolean, _
                                        ByVal doRecursion As Boolean _
                                        ) As Boolean
            'Function to add ALL OF THE OBJECTS in a doc (that were previously created/loaded/displayed) 
            ' to the CURRENT doc
            'All object references (to highjacked objects from the external doc) will be properly referenced 
            ' to the correct unique object ID in the new document
            'A lookup table translates the old ID/Gen keys to the new references

            'Clear out any previous data
            retNewTopLevelObjs.Clear()

            'STEP 1 - setup the chains being imported
            'Get the required child objects (the new top level object home, and its child objects)
            Dim collectUnduplicatedImpChainObjs As SortedList(Of String, PDFobj_Object)
            collectUnduplicatedImpChainObjs = New SortedList(Of String, PDFobj_Object)
            Dim collectUnduplicatedImpChainObjsCNT As Integer = 0

            Dim i, j, objID As Integer
            Dim objGen As UInt16
            Dim existingObj As PDFobj_Object, requiredObjs As List(Of PDFobj_Object)
            If doRecursion Then

                For i = 0 To impObjects.Count - 1
                    requiredObjs = New List(Of PDFobj_Object)

                    'Get the required objects of this top level object
                    Dim myObjCNT As Integer = 0
                    impObjects(i).GetRequiredObjects(requiredObjs, myObjCNT, True)

                    For j = 0 To myObjCNT - 1
                        'Retrieve the object id/generation
                        objID = requiredObjs(j).objID
                        objGen = requiredObjs(j).objGen

                        'Try to retrieve the data from the array
                        existingObj = ArrayPDFobjSORTED_FindItem(collectUnduplicatedImpChainObjs, objID, objGen)
                        If IsNothing(existingObj) Then
                            ArrayPDFobjSORTED_AddItem(collectUnduplicatedImpChainObjs, collectUnduplicatedImpChainObjsCNT, requiredObjs(j), False)
                        End If
                    Next

                Next
            Else
                'Just add all of the objects as top level objects
                For i = 0 To impObjects.Count - 1
                    ArrayPDFobjSORTED_AddItem(collectUnduplicatedImpChainObjs, collectUnduplicatedImpChainObjsCNT, impObjects(i), False)
                Next
            End If

            'Find the import objects that already exist in the current doc
            Dim impObjsNewFoundItemsDedupsOrdered As List(Of PDFobj_Object)
            impObjsNewFoundItemsDedupsOrdered = New List(Of PDFobj_Object)
            If checkForDuplicateObjects Then
                ' Duplicate matching runs once over the whole chain. When checking is off the list
                ' stays empty and every object is copied.
                FindDuplicateImportedObjects(collectUnduplicatedImpChainObjs.Values.ToList, impObjsNewFoundItemsDedupsOrdered)
            End If

            'STEP 2 - SET UP THE TRANSLATION TABLE
            'Create the New Unique NEW Object ID numbers for each of the new unduplicated import objects

            '======================================
            Dim impObjsNewIDs() As Integer
            ReDim impObjsNewIDs(0)
            ' Reserves one ID per chain object, then one per top-level object. With 5 chain
            ' objects and 2 top-level objects, indexes 0 to 4 belong to the chain, and 5 and 6
            ' belong to impObjects(0) and impObjects(1).
            impObjsNewIDs = GetNextAvailableID(collectUnduplicatedImpChainObjsCNT + impObjects.Count)

            'Hash map for each object - 
            '   value = new replacement ID/Gen reference
            Dim impObjsNewObjConsolidationIDsHtable As Dictionary(Of String, String) '(Import ID/Gen, NEW ID/Gen or REF)
            impObjsNewObjConsolidationIDsHtable = New Dictionary(Of String, String)
            Dim currIDGen_Import As String = ""
            Dim doObjectIDReplacement As Integer = -1

            'Loop for each object
            For i = 0 To collectUnduplicatedImpChainObjsCNT - 1
                'Create a unique KEY from the import doc ID/Gen string number
                currIDGen_Import = ArrayPDFobjSORTED_CombineIDandGen(collectUnduplicatedImpChainObjs.Values(i).objID, collectUnduplicatedImpChainObjs.Values(i).objGen)

                '========================================
                'Map duplicate objects onto the existing objects in the current doc
                If checkForDuplicateObjects Then
                    ' i counts chain objects, so each chain object is looked up by itself among
                    ' the duplicates found over the whole chain.
                    If Not IsNothing(collectUnduplicatedImpChainObjs.Values(i)) Then
                        Dim arrayIDX = impObjsNewFoundItemsDedupsOrdered.IndexOf(collectUnduplicatedImpChainObjs.Values(i))
                        If arrayIDX >= 0 Then
                            If Not IsNothing(impObjsNewFoundItemsDedupsOrdered(arrayIDX)) Then
                                'Free up the reserved ID and reference the existing object
                                ArrayPDFobjSorted_UnReserveObjID(impObjsNewIDs(i))
                                ' A duplicate maps to the existing object's reference instead of a
                                ' new ID. objRefStr holds "ID Gen", so " R" completes it, and "8
                                ' 0" becomes "8 0 R". The reserved ID is released first so it can
                                ' be handed out again.
                                impObjsNewObjConsolidationIDsHtable.Add(currIDGen_Import, impObjsNewFoundItemsDedupsOrdered(arrayIDX).objRefStr & " R")
                                Continue For
                            End If
                        End If
                    End If
                End If
                ' Each non-duplicate source key maps to its reserved ID with generation 0. For
                ' example, source object 12 0 given new ID 57 maps to "57 0 R". Dictionary.Add
                ' throws on a repeated key, which cannot happen here because the chain list holds
                ' each ID/Gen only once.
                impObjsNewObjConsolidationIDsHtable.Add(currIDGen_Import, impObjsNewIDs(i) & " 0 R")
            Next

            '=======================================================================================
            '================================
            'Resolve complications with subset objects and duplicate basefont names
            Dim tmpFontDescriptorArrayDocHW() As PDFobj_Dict
            Dim tmpFontDescriptorArrayDocHWCnt As Integer = 0
            'Create and then fill the current doc GET all of the font descriptor objects present in the currDoc
            tmpFontDescriptorArrayDocHW = New PDFobj_Dict(0) {}
            Call GetFontDescriptorList(tmpFontDescriptorArrayDocHW, tmpFontDescriptorArrayDocHWCnt)

            'Now, convert the above array to a temp array of font descriptor object names to 
            ' be used when confronted by a new font descriptor in the XFER objects
            Dim currFontDescriptorObjName As String = ""
            Dim currFontDescriptorObjArray() As String
            currFontDescriptorObjArray = New String(0) {}
            Dim currFontDescriptorObjArrayCnt As Integer = 0
            ' Destination names are collected before any import, so collisions are judged against
            ' what the document already holds.
            For i = 0 To tmpFontDescriptorArrayDocHWCnt - 1
                'Get its font name
                currFontDescriptorObjName = tmpFontDescriptorArrayDocHW(i).GetPropValue("/FontName", "", False, False)
                'Save it to the array here
                If currFontDescriptorObjName <> "" Then
                    'Add the object to the array in the proper sorted place
                    Call PDFobj_ArraySsorted_AddItem(currFontDescriptorObjArray, currFontDescriptorObjArrayCnt, currFontDescriptorObjName, True)
                End If
            Next

            'Now loop through each newly added font descriptor object
            '  looking for duplicates 
            '  Then swap in a similar name to the highjacked objects if a collision is detected in the 
            '  master array for the original doc
            Dim impObj_OldFontName_ArrayDocHW() As String = New String(0) {}
            Dim impObj_OldFontName_ArrayDocHWcnt As Integer = 0

            'Then, let's see if any of the font descriptor objects conflict with names in the current doc
            For i = 0 To collectUnduplicatedImpChainObjsCNT - 1
                'If this is a font descriptor object, get its font name (with prefix +<id>
                If collectUnduplicatedImpChainObjs.Values(i).prvInternalTypeEnum = PDFobjInternalType.Dict Then
                    With CType(collectUnduplicatedImpChainObjs.Values(i), PDFobj_Dict)
                        If .objType = "/FontDescriptor" Then
                            currFontDescriptorObjName = .GetPropValue("/FontName", "", False, False)
                            'If a subset object, see if it collides with the current Doc pre-highjacking
                            If PDFstr_IsFontNameAsubset(currFontDescriptorObjName) Then
                                'Look for this Name in the TargDoc list of FontDescriptor objects by searching the name list array
                                Dim intFontDescriptorObjHWidx As Integer = -1
                                Dim newfontDescriptorObjNameHW As String = ""
                                intFontDescriptorObjHWidx = PDFobj_ArraySsorted_FindItem(currFontDescriptorObjArray, currFontDescriptorObjArrayCnt, currFontDescriptorObjName, CompareMethod.Text)

                                If intFontDescriptorObjHWidx <> -1 Then
                                    'Samename found - must replace this object's font name here..
                                    'Get a new (unique) subset name to be inserted as the new subset
                                    newfontDescriptorObjNameHW = AddObjectsFromDoc_GetNewSubsetFontName(currFontDescriptorObjName, currFontDescriptorObjArray, currFontDescriptorObjArrayCnt)

                                    '================================
                                    'Set the font descriptor name to the newly created unique valid tag
                                    CType(collectUnduplicatedImpChainObjs.Values(i), PDFobj_Dict).SetPropValue("/FontName", newfontDescriptorObjNameHW)
                                    CType(collectUnduplicatedImpChainObjs.Values(i), PDFobj_Dict).MarkObjectAsEdited()

                                    '================================
                                    'Change the basefont name reference for EVERY font object on the way to highjacking
                                    'Find the related font objects in the new list
                                    For j = 0 To collectUnduplicatedImpChainObjsCNT - 1
                                        'If a font object, compare the basefont to this name
                                        If collectUnduplicatedImpChainObjs.Values(j).prvInternalTypeEnum = PDFobjInternalType.Dict Then
                                            With CType(collectUnduplicatedImpChainObjs.Values(j), PDFobj_Dict)
                                                If .objType = "/Font" Then
                                                    Dim impObj_OldBaseFontName As String = .GetPropValue("/BaseFont", "", False, False)
                                                    If impObj_OldBaseFontName = currFontDescriptorObjName Then
                                                        'Note: DO NOT CHANGE THE FONT RESOURCE NAME (/F1) , NOR ANY RELATED NAMETREE REFERENCES 
                                                        CType(collectUnduplicatedImpChainObjs.Values(j), PDFobj_Dict).SetPropValue("/BaseFont", newfontDescriptorObjNameHW)
                                                        CType(collectUnduplicatedImpChainObjs.Values(j), PDFobj_Dict).MarkObjectAsEdited()
                                                    End If
                                                End If
                                            End With
                                        End If
                                    Next

                                    'Add this new name to the array, so we can check for further dups in the current doc (TARG) loop 
                                    Call PDFobj_ArraySsorted_AddItem(currFontDescriptorObjArray, currFontDescriptorObjArrayCnt, newfontDescriptorObjNameHW, True)

                                End If
                            End If
                        End If
                    End With
                End If
            Next


            '================================
            'COPY ALL OF THE NEW object data INTO the new array
            'But reference the above table for the new ID values..
            Dim impObjsCopyNEW As List(Of PDFobj_Object)
            impObjsCopyNEW = New List(Of PDFobj_Object)

            Dim collectImportLastChainObjAdded As PDFobj_Object
            For i = 0 To collectUnduplicatedImpChainObjsCNT - 1
                'If an object at this index exists in the current doc, then it is not transferred
                Dim currDocMatchIDX As Integer = impObjsNewFoundItemsDedupsOrdered.IndexOf(collectUnduplicatedImpChainObjs.Values(i))
                ' A chain object matched in the destination is not copied. References to it
                ' resolve through the table to the existing object.
                If currDocMatchIDX >= 0 Then
                    'This chain object was DupOnDestDoc
                    'Free up the newly reserved ID number (meant for it)
                    ArrayPDFobjSorted_UnReserveObjID(impObjsNewIDs(i))
                Else
                    'No duplicate - Highjack this object onto the IMP DATA
                    collectImportLastChainObjAdded = Nothing
                    'Highjack the object from Source Doc to the Destination Doc:
                    AddObjectFromDoc_ImportAndReReference(collectUnduplicatedImpChainObjs.Values(i), collectImportLastChainObjAdded _
                                                          , impObjsNewIDs(i), impObjsNewObjConsolidationIDsHtable _
                                                          , impObjsCopyNEW)

                    'Only add it if this is a top level imp chain object (let the recursion do the children
                    If Not doRecursion Then
                        '  Add this last new object to be used by a higher calling parent for constructing a doc
                        retNewTopLevelObjs.Add(collectImportLastChainObjAdded)
                    End If
                End If
            Next


            '================================
            'Import the TOP LEVEL objects, avoiding those that already exist in the current doc
            If doRecursion Then

                Dim dupIDX As Integer  'Index of existing found object in current doc

                'Initialize the top level duplicate objects
                Dim impObjsNewTopLevelChainstoImport As List(Of PDFobj_Object)
                impObjsNewTopLevelChainstoImport = New List(Of PDFobj_Object)

                If checkForDuplicateObjects Then
                    'Find duplicate objects in the current doc on merge
                    'Loop through ALL of the top level imported objects and check if any already exist in the TARG (currdoc) prior to hijacking the complete chain
                    Call FindDuplicateImportedObjects(impObjects, impObjsNewTopLevelChainstoImport)
                End If

                For i = 0 To impObjects.Count - 1
                    'Check if the object is already a member of the current doc 
                    dupIDX = impObjsNewTopLevelChainstoImport.IndexOf(impObjects(i))
                    If dupIDX >= 0 Then
                        'Free up the reserved ID
                        ArrayPDFobjSorted_UnReserveObjID(impObjsNewIDs(collectUnduplicatedImpChainObjsCNT + i))

                        'Return the existing object
                        retNewTopLevelObjs.Add(impObjsNewTopLevelChainstoImport(dupIDX))

                        '======================
                        'skip the next bit
                        Continue For

                    End If

                    'Imports the object chain and passes back the new top level object
                    Dim tmpNewFoundChainLastObject As PDFobj_Object = Nothing
                    ' Same offset as above: top-level IDs follow all chain IDs.
                    Dim newTransObjID As Integer = impObjsNewIDs(collectUnduplicatedImpChainObjsCNT + i)
                    Dim impObjsNewObjConsolidationIDs_CNT As Integer = 0
                    'Highjack the object from Source Doc to the Destination Doc:
                    AddObjectFromDoc_ImportAndReReference(impObjects(i), tmpNewFoundChainLastObject, newTransObjID _
                                                          , impObjsNewObjConsolidationIDsHtable _
                                                          , impObjsCopyNEW)

                    retNewTopLevelObjs.Add(tmpNewFoundChainLastObject)
                Next

            End If
            '=======================================================================================

            '================================
            'Clean up the import source doc
            'Remove all import objects from memory (no need to retain, as they are fully copied into the targ doc)
            Call impObjects(0).objDocContainer.Memory_UnloadObjects(impObjects)

            'Unloads all of the new objects (from memory) in the current doc
            Call Me.Memory_UnloadObjects(impObjsCopyNEW)

            '================================
            'Add the new objects to our document
            ArrayPDFobjSORTED_AddRange(InternalObjects, 0, impObjsCopyNEW, False)

            'We're done..Return SUCCESS
            Return True
        End Function


        Public Function AddObjectsFromDoc(ByVal impObjects As IEnumerable(Of PDFobj_Object), _
                                    ByRef retNewTopLevelObjs As List(Of PDFobj_Object), _
                                    Optional ByVal checkForDuplicateObjects As Boolean = False) As Boolean

            'The function adds/imports object(s)  
            ' with all their associated requirements (including references via indirect references)
            ' returning the new top level objects, renumbered so they don't conflict with existing numbers

            'Move the top level chains
            'Returns top level objects from the export chain
            Return AddObjectsFromDoc_PRV_NEW(impObjects, retNewTopLevelObjs, checkForDuplicateObjects, True)

        End Function

        Private Function AddNewObject(ByVal newObject As PDFobj_Object) As Boolean
            'Function adds a pointer to an INTERNAL object in a list to our document

            'Generates a new unique objNum/objGen pair, if objNum not provided
            'Update the object's REFERENCE name and KEY name

            'Get the next available OBJECT NUMBER
            Dim newObjID As Integer
            ' An objID below 1 marks an object that has not been numbered yet. It gets a fresh ID
            ' with generation 0, so ID 42 gives the reference "42 0". An object that already has
            ' an ID is added under its existing key.
            If newObject.objID < 1 Then
                'Reset the current ID num in the new object to an available unique ID if it is new
                newObjID = GetNextAvailableID()
                newObject.objID = newObjID
                newObject.objGen = 0
                newObject.objKeyStr = PDFobjFunctions.ArrayPDFobjSORTED_CombineIDandGen(newObjID, 0)
                newObject.objRefStr = CStr(newObjID) & " 0"
            End If

            'Add object to collection, but do not sort 
            ArrayPDFobjSORTED_AddItem(Me.InternalObjects, 0, newObject, False)

            'Return status
            Return True

        End Function

        Private Function AddObjectFromDoc(ByVal impObject As PDFobj_Object, ByRef retNewObj As PDFobj_Object) As Boolean
            'Function imports a single object (and its requirements) from another doc into our document
            Dim impObjArray As List(Of PDFobj_Object), retNewObjArray As List(Of PDFobj_Object)
            impObjArray = New List(Of PDFobj_Object)
            retNewObjArray = New List(Of PDFobj_Object)

            impObjArray.Add(impObject)
            Dim retStatus As Boolean = Me.AddObjectsFromDoc(impObjArray, retNewObjArray, False)

            ' Exactly one top-level object is imported, so the first entry is its copy.
            retNewObj = retNewObjArray(0)

            'Return status
            Return retStatus

        End Function


        Public Function AddPagesFromDoc_AsPages(ByVal insertAfterPgIdx As Integer, _
                    ByVal srcDoc As PDFobj_Document, ByVal srcStartPgIdx As Integer, ByVal numPagesToInsert As Integer) As Boolean
            'This function takes a (subset of) pages from ANOTHER doc and adds it to the current doc as another set of pages

            'Get all of the pages from the doc to insert
            Dim arrPgRefs As List(Of PDFobj_Page) = New List(Of PDFobj_Page)
            Dim docPgCnt As Integer
            srcDoc.GetPageList(arrPgRefs, docPgCnt)

            'Place the requested pages in an array to pass to the import
            Dim arrPgToImportRefs As List(Of PDFobj_Page) = New List(Of PDFobj_Page)

            Dim i As Integer
            For i = 0 To numPagesToInsert - 1
                ' srcStartPgIdx is zero-based, so a start of 2 with 3 pages takes the third to
                ' fifth source pages. The range must lie inside the source page list or this line
                ' throws. A numPagesToInsert of 0 passes an empty list.
                arrPgToImportRefs.Add(arrPgRefs(srcStartPgIdx + i))
            Next

            'Set up the RETURN NEW PAGE ARRAY 
            Dim retNewPageObjsPage As List(Of PDFobj_Page) = New List(Of PDFobj_Page)

            'Start inserting pages after a certain page
            'Note: the page array is 0 based
            Return AddPagesFromDoc_AsPages(insertAfterPgIdx, arrPgToImportRefs, retNewPageObjsPage, False, False)

        End Function


    End Class

End Module
