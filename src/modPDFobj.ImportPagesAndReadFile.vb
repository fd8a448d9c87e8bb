' Imports pages from another loaded PDF document into this one, either as real pages spliced into
' the page list (optionally with their bookmarks) or as Form XObjects whose stream holds the
' page's combined content. It also provides low-level readers that find an object's body and
' header, the startxref offset, the header version and single tokens in a PDF file. Both import
' paths first write inherited page attributes onto each source page dict, then copy objects with
' AddObjectsFromDoc or AddAllObjectsFromDoc and rework the copies. The readers reuse a given file
' number, or for several of them the document's own handle when the name matches, else open and
' close the file themselves. They walk the file through PDFreadFile_FindNextStopPos and
' PDFreadFile_ReadItem using 1-based positions.
Option Strict Off
Option Explicit On

Imports System.Text

Partial Public Module modPDFobj

    Partial Public Class PDFobj_Document
        Implements IDisposable

#Region "Add Pages from another PDF Doc (Import)"
        'Add pages to existing PDF document from external PDF document
        Public Function AddPagesFromDoc_AsPages(ByVal insertAfterPgIdx As Integer, ByVal impPageObjs As List(Of PDFobj_Page), _
                                                ByRef retPageObjs As List(Of PDFobj_Page), _
                                                Optional ByVal importBookmarks As Boolean = False, _
                                                Optional ByVal checkForDuplicateObjects As Boolean = False) As Boolean
            Dim ii As Integer
            Dim impObjs As List(Of PDFobj_Object)
            Dim newRootPagesObj As PDFobj_Dict
            Dim retDicts As List(Of PDFobj_Page)
            Dim numPages As Integer

            ' Must run before the copy below, because the copies get a new /Parent and the source
            ' page tree is not brought along, so inherited /Resources, /MediaBox, /CropBox and
            ' /Rotate would otherwise be lost; it writes onto the source document's page dicts
            ' themselves.
            AddPagesFromDoc_ResolveInheritedPageProps(impPageObjs)

            ' The caller's list is emptied first, so it comes back empty when there is nothing to
            ' import; further down, the ByRef parameter is pointed at a new list rather than
            ' filled.
            retPageObjs.Clear()

            If impPageObjs.Count > 0 Then
                ' numPages is the total page count of the source document, taken from the
                ' container of the first page; the code treats every page in impPageObjs as
                ' belonging to that one document.
                numPages = impPageObjs(0).objDict.objDocContainer.GetPageCount()
            Else
                ' No pages: nothing to import.
                Return True
            End If

            'Duplicate all objects, returning list of new objects
            impObjs = New List(Of PDFobj_Object)
            ' When the caller passes as many pages as the source has, the whole document's objects
            ' are copied; otherwise the copy starts from the listed page dicts. Either way, each
            ' entry of impObjs is then treated as a page dict.
            If impPageObjs.Count = numPages Then
                'Import all pages--import whole doc root
                AddAllObjectsFromDoc(impObjs, impPageObjs(0).objDict.objDocContainer, checkForDuplicateObjects)
            Else
                Dim pageDicts As List(Of PDFobj_Dict)
                pageDicts = New List(Of PDFobj_Dict)

                For ii = 0 To impPageObjs.Count - 1
                    pageDicts.Add(impPageObjs(ii).objDict)
                Next ii

                AddObjectsFromDoc(pageDicts, impObjs, checkForDuplicateObjects)
            End If

            ' The destination's root /Pages dict becomes the parent of every imported page.
            newRootPagesObj = GetPagesObject()

            'NOTE: We do not mess with parent list at all--
            '      just have current root /Pages object reference these new pages
            '      So, e.g. the orig kids-array of the imported-doc is not referenced
            '      in the new doc at all

            'Add new object pages to existing list
            retDicts = New List(Of PDFobj_Page)
            ' Each copy is wrapped as a page and its /Parent is rewritten as an indirect reference
            ' (objRefStr plus " R") to the root /Pages object.
            For ii = 0 To impObjs.Count - 1
                retDicts.Add(PDFobj_Page.FromDict(impObjs(ii)))
                retDicts(retDicts.Count - 1).objDict.SetPropValue("/Parent", newRootPagesObj.objRefStr & " R")
            Next ii

            'Add to page array after current page location
            SyncLock docPageList
                ' Insertion starts one past insertAfterPgIdx, so -1 inserts at the front; e.g.
                ' insertAfterPgIdx 2 with three imports places them at indexes 3, 4 and 5 and
                ' moves the old page 3 to 6.
                docPageList.InsertRange(insertAfterPgIdx + 1, retDicts)
            End SyncLock

            retPageObjs = retDicts

            If importBookmarks = False Then Return True

            ' Both object collections are locked here because each imported bookmark takes a new
            ' object ID and is added to InternalObjects.
            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    'Import bookmarks
                    Dim bmImpCount As Integer = 0
                    Dim bmImpNodes As List(Of PDFobj_BookmarkNode)
                    bmImpNodes = New List(Of PDFobj_BookmarkNode)
                    ' Source bookmarks come back as a list of nodes; when the list is empty,
                    ' nothing more happens.
                    impPageObjs(0).objDict.objDocContainer.GetBookmarkTree(bmImpNodes)

                    Dim impNodeObj As PDFobj_Object = Nothing

                    If bmImpNodes.Count > 0 Then
                        Dim origBmNodes As List(Of PDFobj_BookmarkNode)
                        origBmNodes = New List(Of PDFobj_BookmarkNode)
                        ' The destination's current bookmarks are gathered into this list, the
                        ' imported ones are inserted into it, and it is written back as a whole.
                        GetBookmarkTree(origBmNodes)

                        Dim lastFoundMatchIdx As Integer = 0

                        Dim foundMatchObj As PDFobj_Object = Nothing

                        'Get page index 
                        Dim targetPageIdx As Integer = -1
                        ' lastTargetPageIdx ends as the index in origBmNodes of the bookmark that
                        ' points at the highest page at or before insertAfterPgIdx, or -1 if none
                        ' does.
                        Dim lastTargetPageIdx As Integer = -1

                        ' Only pages 0 to insertAfterPgIdx are scanned, and the insertion above
                        ' left their positions unchanged. Matching is by object identity, and
                        ' because of the test jj > targetPageIdx the first of several bookmarks on
                        ' the same page wins; e.g. bookmarks pointing at pages 0, 4, 4 with
                        ' insertAfterPgIdx 5 give lastTargetPageIdx 1.
                        For ii = 0 To origBmNodes.Count - 1
                            Dim currNode As PDFobj_BookmarkNode = origBmNodes(ii)
                            Dim bookmarkText As String = ""
                            Dim bookmarkColor As Color = Nothing
                            Dim bookmarkStyle As String = ""
                            currNode.GetBookmarkInfo(bookmarkText, bookmarkColor, bookmarkStyle, foundMatchObj)

                            If foundMatchObj.prvInternalTypeEnum = PDFobjInternalType.Dict Then
                                Dim foundMatchDict As PDFobj_Dict = foundMatchObj
                                If foundMatchDict.GetPropValue("/Type") = "/Page" Then
                                    Dim jj As Integer
                                    For jj = 0 To insertAfterPgIdx
                                        If foundMatchDict Is docPageList(jj).objDict Then
                                            If jj > targetPageIdx Then
                                                targetPageIdx = jj
                                                lastTargetPageIdx = ii
                                            End If
                                        End If
                                    Next jj
                                End If
                            End If
                        Next ii

                        ' A source bookmark gets a new node in this document only if it points
                        ' directly at one of the imported source page dicts; bookmarks aimed at
                        ' other pages or at non-dict targets are skipped.
                        For ii = 0 To bmImpNodes.Count - 1
                            Dim currNode As PDFobj_BookmarkNode = bmImpNodes(ii)
                            Dim bookmarkText As String
                            Dim bookmarkColor As Color
                            Dim bookmarkStyle As String
                            bookmarkText = ""
                            bookmarkColor = Nothing
                            bookmarkStyle = ""
                            currNode.GetBookmarkInfo(bookmarkText, bookmarkColor, bookmarkStyle, impNodeObj)

                            'Find what page this node's dict goes to, using impPageObjs
                            If impNodeObj.prvInternalTypeEnum = PDFobjInternalType.Dict Then
                                Dim impNodeDict As PDFobj_Dict = impNodeObj
                                If impNodeDict.GetPropValue("/Type") = "/Page" Then
                                    Dim jj As Integer
                                    For jj = 0 To impPageObjs.Count - 1
                                        If impNodeDict Is impPageObjs(jj).objDict Then
                                            Dim insertedDict As PDFobj_Page
                                            ' The copy of impPageObjs(jj) is found at
                                            ' insertAfterPgIdx + 1 + jj, relying on the copies
                                            ' having been inserted in the same order as
                                            ' impPageObjs.
                                            insertedDict = docPageList(insertAfterPgIdx + 1 + jj)
                                            Dim bmTitle As String = ""
                                            Dim bmColor As Color = Color.FromArgb(0, 0, 0)

                                            'Need to get page-number of each imp node
                                            Dim currImpNode As PDFobj_BookmarkNode = bmImpNodes(ii)
                                            bookmarkText = ""
                                            Dim pageNum As Integer
                                            Dim pageDict As PDFobj_BookmarkNode
                                            Dim pageObj As PDFobj_Object = Nothing
                                            ' Title and color are read again into bmTitle and
                                            ' bmColor, which the new node uses.
                                            currImpNode.GetBookmarkInfo(bmTitle, bmColor, bookmarkText, pageObj)

                                            ' The new outline dict gets a freshly allocated object
                                            ' ID, targets the inserted page, takes the source
                                            ' title and is registered in the sorted
                                            ' InternalObjects list.
                                            pageNum = GetNextAvailableID()
                                            pageDict = New PDFobj_BookmarkNode(Me, pageNum, 0, "", bmColor, insertedDict)
                                            pageDict.objDict.SetPropValue("/Title", bmTitle)
                                            ArrayPDFobjSORTED_AddItem(InternalObjects, 0, pageDict.objDict, False)

                                            'Progressive addition of bookmarks following imported pages
                                            origBmNodes.Insert(lastTargetPageIdx + 1 + bmImpCount, pageDict)
                                            bmImpCount += 1
                                            ' Stops at the first matching page, so each source
                                            ' bookmark yields at most one new node.
                                            Exit For
                                        End If
                                    Next jj
                                End If
                            End If
                        Next ii

                        If bmImpCount > 0 Then
                            ' The destination's bookmark list is rewritten only when at least one
                            ' bookmark was imported.
                            SetBookmarkList(origBmNodes)
                        End If
                    End If

                End SyncLock
            End SyncLock

            Return True
        End Function

        ''' <summary>
        ''' Picks numPagesToInsert consecutive pages of srcDoc starting at srcStartPgIdx and
        ''' delegates to the list overload without duplicate checking; the range must lie within the
        ''' source page list or the List indexer throws.
        ''' </summary>
        Public Function AddPagesFromDoc_AsFormXObjects(ByVal srcDoc As PDFobj_Document, ByVal srcStartPgIdx As Integer, ByVal numPagesToInsert As Integer, _
                                                       ByRef retXobjs As List(Of PDFobj_Dict)) As Boolean
            Dim ii As Integer
            Dim currPageList As List(Of PDFobj_Page)
            Dim currNumPages As Integer

            currPageList = New List(Of PDFobj_Page)
            srcDoc.GetPageList(currPageList, currNumPages)
            Dim impPageList As List(Of PDFobj_Page)
            impPageList = New List(Of PDFobj_Page)
            For ii = 0 To numPagesToInsert - 1
                impPageList.Add(currPageList(srcStartPgIdx + ii))
            Next ii

            Return AddPagesFromDoc_AsFormXObjects(impPageList, retXobjs, False)
        End Function

        'This MUST be done prior to calling AddObjectsFromDoc--
        '   because the sub doing the adding needs pages to not perfectly match
        Private Sub AddPagesFromDoc_ResolveInheritedPageProps(ByVal externalPageObjs As List(Of PDFobj_Page))
            Dim kk As Integer
            Dim propVal As String = ""
            Dim wrDict As PDFobj_Dict = Nothing

            ' For each page, the effective value of the four inheritable attributes (resolved
            ' through parent nodes, per the True flag) is written directly onto the page dict.
            ' This way the page still carries them once it is detached from its original page
            ' tree.
            For kk = 0 To externalPageObjs.Count - 1
                wrDict = externalPageObjs(kk).objDict
                propVal = externalPageObjs(kk).objDict.GetPropValue("/Resources", , False, True) 'True=resolve inherited
                wrDict.SetPropValue("/Resources", propVal)

                propVal = externalPageObjs(kk).objDict.GetPropValue("/MediaBox", , False, True) 'True=resolve inherited
                wrDict.SetPropValue("/MediaBox", propVal)

                propVal = externalPageObjs(kk).objDict.GetPropValue("/CropBox", , False, True) 'True=resolve inherited
                wrDict.SetPropValue("/CropBox", propVal)

                propVal = externalPageObjs(kk).objDict.GetPropValue("/Rotate", , False, True) 'True=resolve inherited
                wrDict.SetPropValue("/Rotate", propVal)
            Next kk
        End Sub

        ''' <summary>
        ''' Copies the given pages into this document and rewrites each copy in place as a Form
        ''' XObject: its combined content becomes one compressed stream and its props are replaced
        ''' by XObject keys. The copies are not added to the page list; they come back in retXobjs.
        ''' </summary>
        Public Function AddPagesFromDoc_AsFormXObjects(ByVal impPageObjs As List(Of PDFobj_Page), _
                                                       ByRef retXobjs As List(Of PDFobj_Dict), _
                                                       Optional ByVal checkForDuplicateObjects As Boolean = False) As Boolean
            Dim ii As Integer
            Dim impObjs As List(Of PDFobj_Object)

            ' All copying and rewriting of the new objects happens under both object locks.
            SyncLock InternalObjects
                SyncLock ReservedObjIDs

                    ' Resolving first makes each copy carry its own /Resources and /MediaBox,
                    ' which become the XObject's /Resources and /BBox.
                    AddPagesFromDoc_ResolveInheritedPageProps(impPageObjs)

                    retXobjs.Clear()


                    'Duplicate all objects, returning list of new objects
                    impObjs = New List(Of PDFobj_Object)
                    Dim pageDicts As List(Of PDFobj_Dict)
                    pageDicts = New List(Of PDFobj_Dict)

                    For ii = 0 To impPageObjs.Count - 1
                        pageDicts.Add(impPageObjs(ii).objDict)
                    Next ii

                    AddObjectsFromDoc(pageDicts, impObjs, checkForDuplicateObjects)

                    'NOTE: We do not mess with parent list at all--
                    '      just have current root /Pages object reference these new pages
                    '      So, e.g. the orig kids-array of the imported-doc is not referenced
                    '      in the new doc at all

                    Dim Resources As String
                    Dim MediaBox As String
                    Dim pageObj As PDFobj_Page
                    Dim propName() As String
                    Dim propValue() As String

                    ' Resources and MediaBox are read before the props are replaced further down.
                    For ii = 0 To impObjs.Count - 1
                        Dim xxDict As PDFobj_Dict
                        xxDict = impObjs(ii)
                        Resources = xxDict.GetPropValue("/Resources")
                        MediaBox = xxDict.GetPropValue("/MediaBox")

                        pageObj = PDFobj_Page.FromDict(xxDict)

                        'Combine all page contents into a string
                        Dim strContent As StringBuilder
                        ' All of the page's content streams are joined into one text, which
                        ' becomes the XObject's single stream.
                        strContent = pageObj.GetAllContentsCombined

                        Dim origStreamLen As Integer
                        Dim pageBytes() As Byte
                        Dim filteredPageBytes() As Byte
                        ReDim pageBytes(0)
                        ReDim filteredPageBytes(0)
                        Dim bestFilterApplied As String = ""
                        Dim bestFilterDecodeParms As String = ""

                        origStreamLen = 0
                        Dim byteCount As Integer
                        Dim strText As String
                        strText = strContent.ToString
                        byteCount = 0
                        ' The text is turned into bytes;
                        ' PDFstream_GetBestDataCompressionFilter_Bytes then picks a filter and
                        ' returns the encoded bytes plus the filter name and decode parms to
                        ' record.
                        PDFobjFunctions.PDFstream_ArrayB_FromString(strText, pageBytes, byteCount)
                        PDFobjFunctions.PDFstream_GetBestDataCompressionFilter_Bytes(pageBytes, filteredPageBytes, 0, bestFilterApplied, bestFilterDecodeParms, False)

                        ' Despite its name, origStreamLen holds the encoded length, which is the
                        ' length /Length must state for filtered data.
                        origStreamLen = filteredPageBytes.Length

                        xxDict.SetStreamBytes_Encoded(filteredPageBytes, origStreamLen)

                        'Dict-props for new form object
                        Dim numXProps As Integer
                        ' Nine slots are allocated and the count is set to eight. /Resources takes
                        ' the ninth slot only when it is non-empty, and ReDim Preserve then trims
                        ' the arrays to the count, giving 8 or 9 entries.
                        numXProps = 9
                        ReDim propName(numXProps - 1) : ReDim propValue(numXProps - 1)
                        numXProps -= 1
                        propName(0) = "/Type" : propValue(0) = "/XObject"
                        propName(1) = "/Subtype" : propValue(1) = "/Form"
                        propName(2) = "/FormType" : propValue(2) = "1"
                        propName(3) = "/Matrix" : propValue(3) = "[1 0 0 1 0 0]"
                        ' /BBox is the page's resolved /MediaBox and /Matrix is the identity, so
                        ' the form covers the same area the page did.
                        propName(4) = "/BBox" : propValue(4) = MediaBox
                        propName(5) = "/Length" : propValue(5) = origStreamLen.ToString
                        propName(6) = "/Filter" : propValue(6) = bestFilterApplied ' data has already been encoded
                        propName(7) = "/DecodeParms" : propValue(7) = bestFilterDecodeParms
                        If Resources <> "" Then
                            propName(8) = "/Resources" : propValue(8) = Resources
                            numXProps += 1
                        End If

                        ReDim Preserve propName(numXProps - 1) : ReDim Preserve propValue(numXProps - 1)

                        xxDict.SetAllProps(propName, propValue)
                    Next ii

                    ' retXobjs is pointed at a new list; the caller's original list was only
                    ' cleared.
                    retXobjs = New List(Of PDFobj_Dict)
                    For ii = 0 To impObjs.Count - 1
                        retXobjs.Add(impObjs(ii))
                    Next ii

                End SyncLock
            End SyncLock

            Return True
        End Function
        Public Function AddPageFromDoc_AsFormXObject(ByVal impPageObj As PDFobj_Page, ByRef retXobj As PDFobj_Object) As Boolean
            Dim tmpImpList As List(Of PDFobj_Page)
            Dim tmpRetList As List(Of PDFobj_Dict)
            Dim retCode As Boolean

            tmpImpList = New List(Of PDFobj_Page)
            tmpRetList = New List(Of PDFobj_Dict)
            tmpImpList.Add(impPageObj)

            ' Single-page wrapper; the one result is taken from index 0 of the returned list.
            retCode = AddPagesFromDoc_AsFormXObjects(tmpImpList, tmpRetList, False)
            retXobj = tmpRetList(0)
            Return retCode
        End Function
#End Region


#Region "PDF Read File Methods"
        'RETURN: position (0 if not found) where front of object header (N0 N1 obj) exists;
        '           Returns position of object-start without the object header
        Private Function PDFreadFile_SkipObjectHeader(ByVal pdfFileName As String, ByVal pdfResourceOffset As Long, _
                                                      ByVal fileBuffer As PDFobj_FileBuffer, ByVal fNum As Long) As Long
            ' Reads the three header tokens (object number, generation and obj keyword) only to
            ' move past them; their values are never checked. Any '%' comment lines that follow
            ' are skipped, and the position of the first real token of the body is returned.
            Dim nextStop As Long
            Dim prevNextStop As Long = pdfResourceOffset
            Dim objNumD1 As String
            Dim obj As String
            Dim eolPos As Long
            Dim objEndPos As Long
            Dim objGEN As String

            'I belive the ObjectNumber can be anything (not necessarily the size of the XREF, or anything indicative)

            objNumD1 = PDFreadFile_ReadItem(pdfFileName, prevNextStop, fileBuffer, fNum)
            nextStop = PDFreadFile_FindNextStopPos(pdfFileName, prevNextStop, fileBuffer, fNum, -1)
            obj = PDFreadFile_ReadItem(pdfFileName, nextStop, fileBuffer, fNum)
            eolPos = PDFreadFile_FindNextStopPos(pdfFileName, nextStop, fileBuffer, fNum, -1)
            objGEN = PDFreadFile_ReadItem(pdfFileName, eolPos, fileBuffer, fNum)
            objEndPos = PDFreadFile_FindNextStopPos(pdfFileName, eolPos, fileBuffer, fNum, -1)
            Dim objT As String = PDFreadFile_ReadItem(pdfFileName, objEndPos, fileBuffer, fNum)
            ' A token starting with '%' is a comment: jump to the end of the line, then to the
            ' next stop, and repeat while more comments follow.
            If objT(0) = "%" Then
                'Read until next EOL (i.e. skip a comment)
                Do
                    objEndPos = PDFreadFile_FindNextEOLpos(pdfFileName, objEndPos, fileBuffer, fNum)
                    objEndPos = PDFreadFile_FindNextStopPos(pdfFileName, objEndPos, fileBuffer, fNum, -1)
                    objT = PDFreadFile_ReadItem(pdfFileName, objEndPos, fileBuffer, fNum)
                Loop While objT(0) = "%"
            End If
            Return objEndPos
        End Function

        'MODIFIED 090322 To read <<>> dict from RES data
        'RETURN: TRUE if <<>> (i.e. a dict) detected (FALSE if '[' or anything else detected)
        Private Function PDFreadFile_IsObjectDICT(ByVal pdfFileName As String, ByVal pdfResourceOffset As Long, _
                                                  ByRef retLinearizationVal As Double, _
                                                  ByVal fileBuffer As PDFobj_FileBuffer, _
                                                  Optional ByVal openFileNumber As Long = -1) As Boolean
            Dim fNum As Long
            Dim objDataStartPos As Long
            Dim objT As String
            Dim nextStop As Long
            Dim objEndPos As Long
            Dim retVal As Boolean

            ' Reset first so the output stays 0 whenever the /Linearized check below does not run.
            retLinearizationVal = 0
            'Get file number
            If openFileNumber < 1 Then
                ' Without a caller-supplied file number the file is opened here and closed before
                ' returning.
                FileNum_OpenBINARY_ReadOnly(pdfFileName, fNum, 100000)
            Else
                fNum = openFileNumber
            End If

            objDataStartPos = PDFreadFile_SkipObjectHeader(pdfFileName, pdfResourceOffset, fileBuffer, fNum)

            objT = PDFreadFile_ReadItem(pdfFileName, objDataStartPos, fileBuffer, fNum)
            nextStop = objDataStartPos
            retVal = False
            ' A body whose first token begins with '<<' is a dictionary; '[' or anything else
            ' gives False.
            If Left(objT, 2) = "<<" Then
                retVal = True
            End If


            'Check for linearization value
            If objDataStartPos < 1024 Then
                'Not likely to find key if the object's data starts beyond first xxxx bytes of file

                Dim isStream As Boolean = False
                ' Only objects whose body starts within the first 1024 bytes are searched for
                ' /Linearized. The value is taken from the full header and parsed with Val; a
                ' missing key yields the default "0", so 0.
                Dim objHdr As String = ""
                objHdr = PDFreadFile_GetEntireObjectHeader(pdfFileName, pdfResourceOffset, isStream, fNum, Nothing)
                Dim sVal As String
                Dim dVal As Double
                sVal = PDFobjFunctions.PDFstr_GetResourceItemValue(objHdr, "/Linearized", "0")
                dVal = Val(sVal)
                retLinearizationVal = dVal
            End If

            If openFileNumber < 1 Then
                FileNum_Close(fNum)
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Returns the text of an object's body from its first token through the end of that item,
        ''' and reports through retStreamPresent whether the keyword stream follows it.
        ''' </summary>
        Protected Friend Function PDFreadFile_GetEntireObjectHeader(ByVal pdfFileName As String, ByVal pdfResourceOffset As Long, _
                                                        ByRef retStreamPresent As Boolean, _
                                                        Optional ByVal openFileNumber As Long = -1, _
                                                        Optional ByVal existingObj As PDFobj_Object = Nothing) As String
            Dim fNum As Long
            Dim objDataStartPos As Long
            Dim objT As String
            Dim objPos As Long
            Dim objEndPos As Long
            Dim retHdr As String = ""

            'File i/o
            If openFileNumber < 1 Then
                FileNum_OpenBINARY_ReadOnly(pdfFileName, fNum, 100000)
            Else
                fNum = openFileNumber
            End If

            SyncLock (docFileSyncObj)

                ' When the object already records where its header lies on disk and no save is in
                ' progress, the header is read straight from those stored offsets. The Return
                ' inside SyncLock still releases the lock.
                If Not IsNothing(existingObj) Then
                    If existingObj.prvDiskTotalSize > 0 AndAlso docIsSaving = False Then
                        Dim hdr As String = ""
                        FileNum_Binary_GetString(fNum, existingObj.prvDiskHeaderStart, existingObj.prvDiskHeaderSize, hdr)
                        If openFileNumber < 1 Then
                            FileNum_Close(fNum)
                        End If
                        retStreamPresent = existingObj.prvDiskStreamStart > 0
                        Return hdr
                    End If
                End If

                Dim fBuffer As PDFobj_FileBuffer
                fBuffer = New PDFobj_FileBuffer(pdfFileName, fNum, 20000, Nothing)

                'Locate object within file if not at specified position
                objDataStartPos = PDFreadFile_SkipObjectHeader(pdfFileName, pdfResourceOffset, fBuffer, fNum)
                ' The first body token decides dict versus other; for a non-dict, retStreamPresent
                ' is set False right away because only dicts can precede a stream.
                objT = PDFreadFile_ReadItem(pdfFileName, objDataStartPos, fBuffer, fNum)
                objPos = objDataStartPos
                Dim isDict As Boolean = False
                If Left(objT, 2) = "<<" Then
                    isDict = True
                Else
                    'Reset for next time (since we may have changed this initial parm)
                    retStreamPresent = False
                End If

                'Deferral for "stream" (after <<>>) not found in binary level read...must keep reading until >> first
                objEndPos = PDFreadFile_FindEndOfItem(pdfFileName, objDataStartPos, fBuffer, fNum, True)
                Dim strT As String
                strT = ""
                ' Ten characters after the item's end are read; for a dict, finding "stream" there
                ' means a stream follows the closing >>, with room for a line break or spaces in
                ' between.
                FileNum_Binary_GetString(fNum, objEndPos + 1, 10, strT)
                If isDict Then
                    Dim nn As Long = InStr(1, strT, "stream", CompareMethod.Binary)
                    If nn <> 0 Then
                        retStreamPresent = True
                    Else
                        'This check is done again AFTER all objects are loaded to see
                        '   if we should invoke stream-decoding
                        retStreamPresent = False
                    End If
                End If
                ' Reads the body from objPos to objEndPos inclusive: e.g. a body at 100 ending at
                ' 150 gives 51 characters.
                FileNum_Binary_GetString(fNum, objPos, CInt(objEndPos - objPos + 1), retHdr)

                If openFileNumber < 1 Then
                    FileNum_Close(fNum)
                End If
            End SyncLock

            Return retHdr
        End Function

        ''' <summary>
        ''' Returns the position of the next CR or LF after currPos, -1 if currPos is already at or
        ''' past the end of the file, or 0 if none is found before the end.
        ''' </summary>
        Private Function PDFreadFile_FindNextEOLpos(ByVal pdfFileName As String, ByVal currPos As Long, _
                                                    ByVal fileBuffer As PDFobj_FileBuffer, ByVal openFileNumber As Long) As Long
            Dim outPos As Long
            Dim fLen As Long
            ' With no file number given and the name being this document's own file, the
            ' document's open handle is used.
            If openFileNumber < 1 Then
                If pdfFileName = docDiskFileName Then
                    openFileNumber = docDiskFileNumber
                End If
            End If
            Dim fNum As Long = openFileNumber

            ' The file length is cached in fileBuffer by file name (compared case-insensitively),
            ' so repeated scans of the same file skip the size query.
            If StrComp(fileBuffer.PDFread_RES_CurrentFN, pdfFileName, CompareMethod.Text) = 0 Then
                fLen = fileBuffer.PDFread_RES_CurrentFLen
            Else
                fLen = FileNum_GetFileSize(fNum)
                fileBuffer.PDFread_RES_CurrentFN = pdfFileName
                fileBuffer.PDFread_RES_CurrentFLen = fLen
            End If

            outPos = currPos + 1
            If outPos > fLen Then Return -1

            Dim bufLenMinus As Integer
            Dim bufBytes() As Byte
            Dim bufAsc As Integer
            Dim gg As Integer, hh As Integer
            ' The file is scanned in 4000-byte chunks starting just after currPos; e.g. currPos
            ' 500 with a CR at 503 reads from 501 and returns 501 + 2 = 503.
            bufLenMinus = 4000
            gg = 0
            ReDim bufBytes(bufLenMinus - 1)
            Do
                FileNum_Binary_GetBytes(fNum, outPos, -1, bufBytes)
                For hh = 0 To bufLenMinus - 1
                    bufAsc = bufBytes(hh)
                    If bufAsc = 10 Or bufAsc = 13 Then
                        'We have a valid stopPos
                        Return outPos + hh
                    End If
                Next hh
                gg += 1
                outPos += bufLenMinus
            Loop Until outPos > fLen

            Return 0
        End Function

        ''' <summary>
        ''' Finds the offset that follows the last startxref keyword and returns it as a 1-based
        ''' file position, or -1 on failure.
        ''' </summary>
        Private Function PDFreadFile_GetXrefOffset(ByVal pdfFileName As String, Optional ByVal openFileNumber As Long = -1) As Integer
            Dim objStop As Long
            Dim fNum As Long
            Dim tmpStr As String
            Dim fLen As Long

            If openFileNumber < 1 Then
                If pdfFileName = docDiskFileName Then
                    openFileNumber = docDiskFileNumber
                End If
            End If

            ' Errors while opening or sizing the file jump to parseError and give -1; On Error
            ' GoTo 0 below turns the handler off again, so later errors propagate to the caller.
            On Error GoTo parseError
            'Get file number
            If openFileNumber < 1 Then
                FileNum_OpenBINARY_ReadOnly(pdfFileName, fNum, 100000)
            Else
                fNum = openFileNumber
            End If

            fLen = FileNum_GetFileSize(fNum)


            On Error GoTo 0

            Dim strVal As String
            Dim bytesToRead As Integer
            Dim bytesOffset As Long
            Dim fBuffer As PDFobj_FileBuffer
            fBuffer = New PDFobj_FileBuffer(pdfFileName, fNum, 20000, Nothing)

            ' Only the last 2048 bytes, or the whole file if it is smaller, are searched: e.g.
            ' fLen 10000 gives bytesOffset 7953.
            If fLen > 2048 Then
                bytesToRead = 2048
                bytesOffset = fLen - bytesToRead + 1
            Else
                bytesToRead = CInt(fLen)
                bytesOffset = 1
            End If
            strVal = Space(bytesToRead)
            FileNum_Binary_GetString(fNum, bytesOffset, -1, strVal)

            ' InStrRev finds the last occurrence, case-insensitively, so a file with several
            ' trailers uses its final one.
            Dim nPos As Long = InStrRev(strVal, "startxref", , CompareMethod.Text)
            If nPos = 0 Then
                If openFileNumber < 1 Then
                    FileNum_Close(fNum)
                End If
                Return -1
            End If

            'Fully updated position
            nPos = nPos + bytesOffset - 1

            ' nPos has been turned from a position in the window into a file position: a match at
            ' 100 with bytesOffset 7953 is file position 8052. objStop is the next stop after the
            ' keyword, and a result of 0 gives -1.
            objStop = PDFreadFile_FindNextStopPos(pdfFileName, nPos, fBuffer, fNum, -1)
            tmpStr = PDFreadFile_ReadItem(pdfFileName, nPos, fBuffer, fNum)

            If objStop = 0 Then
                If openFileNumber < 1 Then
                    FileNum_Close(fNum)
                End If
                Return -1
            End If

            'Originally, this was nextStop, which was technically a mistake because
            '   that corresponded to the position AFTER the END of the item
            'Now for val-offset reading, start of item in backward search is used instead
            Dim tmpStr2 As String
            tmpStr2 = PDFreadFile_ReadItem(pdfFileName, objStop, fBuffer, fNum)
            ' The number after startxref is a 0-based byte offset; adding 1 turns it into the
            ' 1-based positions these readers use, e.g. 1234 becomes 1235. Val reads only the
            ' leading numeric part.
            Dim yVal As Long = CInt(Val(tmpStr2)) + 1
            If openFileNumber < 1 Then
                FileNum_Close(fNum)
            End If

            Return CInt(yVal)
parseError:
            If openFileNumber < 1 Then
                FileNum_Close(fNum)
            End If
            Return -1
        End Function

        ''' <summary>
        ''' Returns the token right after the first "%PDF-" marker within the first 1024 bytes, or
        ''' an empty string if the marker is absent or opening fails.
        ''' </summary>
        Private Function PDFreadFile_GetVersion(ByVal pdfFileName As String, Optional ByVal openFileNumber As Long = -1) As String
            Dim fNum As Long
            Dim fLen As Long
            Dim fBuffer As PDFobj_FileBuffer


            If openFileNumber < 1 Then
                If pdfFileName = docDiskFileName Then
                    openFileNumber = docDiskFileNumber
                End If
            End If

            'Get file number
            On Error GoTo parseError
            If openFileNumber < 1 Then
                FileNum_OpenBINARY_ReadOnly(pdfFileName, fNum, 100000)
            Else
                fNum = openFileNumber
            End If

            fLen = FileNum_GetFileSize(fNum)

            On Error GoTo 0

            fBuffer = New PDFobj_FileBuffer(pdfFileName, fNum, 20000, Nothing)

            Dim x As Integer
            Dim strItem As String
            ' The 1024 NUL characters set the read size; a position in strT equals the file
            ' position because the read starts at 1.
            Dim strT As String = New String(ChrW(0), 1024)
            Dim pdfX As String = ""
            FileNum_Binary_GetString(fNum, 1, -1, strT)
            x = InStr(1, strT, "%PDF-", CompareMethod.Binary)
            If x > 0 Then
                ' Adding five skips the characters of "%PDF-", so x lands on the version token,
                ' which ReadItem reads up to the next stop.
                x = x + 5
                strItem = PDFreadFile_ReadItem(pdfFileName, x, fBuffer, fNum)
                pdfX = strItem
            Else
                pdfX = ""
            End If

            If openFileNumber < 1 Then
                FileNum_Close(fNum)
            End If
            Return pdfX

parseError:
            If openFileNumber < 1 Then
                FileNum_Close(fNum)
            End If
            Return ""
        End Function

        ''' <summary>
        ''' Returns the token at itemPos: leading stop characters are skipped, the text up to the
        ''' next stop position is read, and trailing space characters are trimmed.
        ''' </summary>
        Private Function PDFreadFile_ReadItem(ByVal pdfFileName As String, ByVal itemPos As Long, _
                                              ByVal fileBuffer As PDFobj_FileBuffer, Optional ByVal openFileNumber As Long = -1) As String
            'Returns the data item found at the given position
            Dim fNum As Long

            Dim nextStop As Long
            Dim prevStop As Long

            If openFileNumber < 1 Then
                If pdfFileName = docDiskFileName Then
                    openFileNumber = docDiskFileNumber
                End If
            End If

            prevStop = itemPos
            If openFileNumber < 1 Then
                'Get file number
                On Error GoTo parseError
                FileNum_OpenBINARY_ReadOnly(pdfFileName, fNum, 100000)
                On Error GoTo 0
            Else
                fNum = openFileNumber
            End If

            ' A result equal to the current position means itemPos sits on a stop character, so
            ' the start moves forward one byte at a time until a token begins.
            Do
                nextStop = PDFreadFile_FindNextStopPos(pdfFileName, prevStop, fileBuffer, fNum, -1)
                If nextStop <> prevStop Then Exit Do
                prevStop += 1
            Loop

            'ERROR
            If nextStop < prevStop Then
                ' A stop before the start, such as a 0 or -1 failure result, yields an empty
                ' string after closing any file opened here.
                If openFileNumber < 1 Then
                    FileNum_Close(fNum)
                End If
                Return ""
            End If


            Dim strT As String
            ' The string's length sets how many characters are read: positions prevStop to
            ' nextStop - 1, e.g. start 20 and stop 25 read 5 characters.
            strT = Space(CInt(nextStop - 1 - prevStop + 1))
            FileNum_Binary_GetString(fNum, prevStop, -1, strT)

            If openFileNumber < 1 Then
                FileNum_Close(fNum)
            End If

            Dim chrt As Integer
            Dim ii As Integer

            Dim srcLen As Integer = Len(strT)

            ' Trailing characters accepted by PDFread_SpaceChars are cut from the end; if every
            ' character is a space character, the string is returned unchanged.
            For ii = srcLen To 1 Step -1
                chrt = Asc(Mid(strT, ii, 1))
                If PDFobjFunctions.PDFread_SpaceChars(chrt) = False Then
                    'Dont trim off stop-char
                    strT = Left(strT, ii)
                    Exit For
                End If
            Next ii

            Return strT


' Reached only when opening the file here fails.
parseError:
            If openFileNumber < 1 Then
                FileNum_Close(fNum)
            End If
            Return ""
        End Function

#End Region

    End Class

End Module
