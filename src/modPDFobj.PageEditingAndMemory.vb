Option Explicit On

Partial Public Module modPDFobj
    Partial Public Class PDFobj_Document
        Implements IDisposable



        Private docDiskFileSize As Long = 0 'initial size of doc file on disk (if opened from disk)

        Private tempDiskFileSize As Long = 0 'size in bytes of temp file on disk

        Private Mem_TargetBytes As Long = 500000000 '500mb

        Private Mem_ConsumedByStreams As Long = 0 'updated when stream is loaded/unloaded


        Public Sub New(ByVal pdfFileToOpen As String, Optional ByVal openPassword As String = "")
            Me.Close()
            Me.OpenExistingFile(pdfFileToOpen, openPassword)
        End Sub
        Public Sub New(ByVal pdfFileToOpen As String, ByVal pdfOpenFileNumber As Long, Optional ByVal openPassword As String = "")
            Me.Close()
            Me.OpenExistingFNum(pdfFileToOpen, pdfOpenFileNumber, openPassword)
        End Sub

        Public Function IsInputEncrypted() As Boolean
            ' True only when an encryption dictionary reference was recorded for the input.
            Return (inputDecryptioninfo.objEncryptDictRef <> "")
        End Function

#Region "Add/Insert/Remove/Re-order pages"

        ''' <summary>
        ''' Indices are zero-based. Returns False only when the target lies inside the block being
        ''' moved; a block running past the last page throws from the list.
        ''' </summary>
        Public Function MovePages(ByVal firstPageIdxToMove As Integer, ByVal numPagesToMove As Integer, ByVal moveAfterPageIdx As Integer) As Boolean
            'NOTE: PASS moveAfterPage = -1 to move to beginning of doc
            If numPagesToMove < 1 Then Return True
            If firstPageIdxToMove = (moveAfterPageIdx + 1) Then Return True 'already in position
            'moving pages into the range being moved is not allowed
            If (moveAfterPageIdx >= firstPageIdxToMove) AndAlso (moveAfterPageIdx < (firstPageIdxToMove + numPagesToMove)) Then Return False 'return false to signal that error occured

            ' This is the same list as docPageList, not a copy, so every move happens in place.
            Dim oldPageList As List(Of PDFobj_Page) = docPageList

            Dim tempNewtList As New List(Of PDFobj_Page)
            Dim pnum As Integer
            For pnum = 0 To (numPagesToMove - 1)
                ' Removing at the same index each pass works because RemoveAt shifts the next page
                ' to move into that slot.
                tempNewtList.Add(oldPageList(firstPageIdxToMove))
                oldPageList.RemoveAt(firstPageIdxToMove)
            Next pnum
            ' The moved pages were removed ahead of the target, so the target's index shifts down.
            ' For example, moving 3 pages from index 2 to after index 7 removes 2..4. The target
            ' becomes 4, and the pages go back in at 5, right after the page that was at 7.
            If moveAfterPageIdx > firstPageIdxToMove Then moveAfterPageIdx -= numPagesToMove 'adjust for the old ones removed in prev step
            If oldPageList.Count < 1 Then moveAfterPageIdx = -1 'list emptied, so insert at beginning
            oldPageList.InsertRange(moveAfterPageIdx + 1, tempNewtList)

            Return True
        End Function

        ''' <summary>
        ''' Only the first delObjCount entries are deleted; any later entries are ignored.
        ''' </summary>
        Protected Friend Sub DeleteObjects_Array(ByVal objsToDelete() As PDFobj_Object, ByVal delObjCount As Integer)
            Dim pnum As Integer
            For pnum = 0 To (delObjCount - 1)
                objsToDelete(pnum).DeleteObject()
            Next pnum
            ' Forces a full collection so memory released by the deleted objects is reclaimed
            ' right away.
            GC.Collect()
        End Sub

        Protected Friend Sub DeleteObjects_List(ByVal objsToDelete As List(Of PDFobj_Object), ByVal delObjCount As Integer)
            Dim pnum As Integer
            For pnum = 0 To (delObjCount - 1)
                objsToDelete(pnum).DeleteObject()
            Next pnum
            GC.Collect()
        End Sub

#End Region


        Public Function ExtractPageRanges_ToFile(ByVal pageRangeList As String, ByVal outPDFfileName As String, ByVal includeBookmarks As Boolean, ByVal outPDFversion As PDFsaveVersion) As Boolean
            ' The range parser fills pgList. pgListMaxIdx is used as the entry count, since the
            ' loop below reads indices 0 to pgListMaxIdx - 1.
            Dim pgList(0) As Integer, pgListMaxIdx As Integer = 0
            PDFobjFunctions.PDFstr_ConvertPageRangesToPageIdxArray(pageRangeList, pgList, pgListMaxIdx)

            'create new PDF to hold extracted pages
            Dim exportPDFdoc As New PDFobj_Document()


            'create a local array of all doc pages>>>
            Dim allPages As New List(Of PDFobj_Page)
            Dim numPages As Integer = 0
            Me.GetPageList(allPages, numPages)

            'import the page objects & associated data into export PDF>>>
            Dim pageList As New List(Of PDFobj_Page)
            Dim pnum As Integer
            For pnum = 0 To (pgListMaxIdx - 1)
                ' Each entry is a zero-based index into allPages; an index past the last page
                ' throws.
                pageList.Add(allPages(pgList(pnum)))
            Next pnum

            Dim mapCopiedPageRefsToNew As New List(Of PDFobj_Page)
            exportPDFdoc.AddPagesFromDoc_AsPages(-1, pageList, mapCopiedPageRefsToNew, includeBookmarks, False)


            'save file>>>
            exportPDFdoc.SaveOptions.Version = outPDFversion
            ' The result is kept in the function name so Close and Dispose still run before it is
            ' returned.
            ExtractPageRanges_ToFile = exportPDFdoc.SaveAs(outPDFfileName)


            'cleanup>>>
            exportPDFdoc.Close()
            exportPDFdoc.Dispose()

            Return ExtractPageRanges_ToFile
        End Function


        Public Function ExtractPages_ToFile(ByVal firstPageIdxToExtract As Integer, ByVal numPagesToExtract As Integer, ByVal outPDFfileName As String, ByVal includeBookmarks As Boolean, ByVal outPDFversion As PDFsaveVersion) As Boolean
            Dim exportPDFdoc As New PDFobj_Document()

            'create a local array of all doc pages>>>
            Dim allPages As New List(Of PDFobj_Page)
            Dim numPages As Integer = 0
            Me.GetPageList(allPages, numPages)

            'import the page objects & associated data into export PDF>>>
            Dim pageList As New List(Of PDFobj_Page)
            Dim pnum As Integer
            ' Indices are zero-based, starting at firstPageIdxToExtract; a range past the last
            ' page throws from the list indexer.
            For pnum = firstPageIdxToExtract To (firstPageIdxToExtract + numPagesToExtract - 1)
                pageList.Add(allPages(pnum))
            Next pnum

            Dim mapCopiedPageRefsToNew As New List(Of PDFobj_Page)
            exportPDFdoc.AddPagesFromDoc_AsPages(-1, pageList, mapCopiedPageRefsToNew, includeBookmarks, False)


            'save file>>>
            exportPDFdoc.SaveOptions.Version = outPDFversion
            ExtractPages_ToFile = exportPDFdoc.SaveAs(outPDFfileName)


            'cleanup>>>
            exportPDFdoc.Close()
            exportPDFdoc.Dispose()

            Return ExtractPages_ToFile
        End Function

        ''' <summary>
        ''' Only drops pages from the page order; their objects stay in InternalObjects.
        ''' </summary>
        Public Function DeletePages(ByVal firstPageIdxToDelete As Integer, ByVal numPagesToDelete As Integer) As Boolean
            If numPagesToDelete < 1 Then Return True
            Try
                ' RemoveRange checks the whole range before removing anything, so an out-of-range
                ' request returns False with the page list unchanged.
                docPageList.RemoveRange(firstPageIdxToDelete, numPagesToDelete)
            Catch ex As Exception
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' insertAfterPgIdx is zero-based; -1 puts the new page first. Page corners are given in
        ''' inches.
        ''' </summary>
        Public Function AddBlankPage(ByVal insertAfterPgIdx As Integer, Optional ByVal pageBottomLeftXinches As Double = 0, Optional ByVal pageBottomLeftYinches As Double = 0, Optional ByVal pageTopRightXinches As Double = 8.5, Optional ByVal pageTopRightYinches As Double = 11) As PDFobj_Page
            Dim objCatalog As PDFobj_Object = Me.FindObject_ByIDandGen(objCatalog_ID, objCatalog_Gen)
            Dim docCatalog As PDFobj_Dict = objCatalog
            Dim catalogPages As String = docCatalog.GetPropValue("/Pages", "", False, False)

            'create blank page's dict & make "edited" so it will be saved even if nothing set in it
            Dim objPageDictID As Integer = GetNextAvailableID()
            Dim pageObj As New PDFobj_Page(Me, objPageDictID, 0, "", -1, -1, -1, -1, "")
            Dim addIdx As Integer = 0
            Me.ArrayPDFobjSORTED_AddItem(InternalObjects, addIdx, pageObj.objDict, False)
            pageObj.objDict.MarkObjectAsEdited()

            'create blank contents obj
            Dim objContentID As Integer = GetNextAvailableID()
            Dim objContentDict As New PDFobj_Dict(Me, objContentID, 0, "", -1, -1, -1, -1, "")
            addIdx = 0
            Me.ArrayPDFobjSORTED_AddItem(InternalObjects, addIdx, objContentDict, False)
            objContentDict.SetPropValue("/Length", "1")
            ' The content stream holds one space byte, matching the /Length of 1 set above.
            Dim blankData(0) As Byte : blankData(0) = &H20 'single space as content
            objContentDict.SetStreamBytes_Encoded(blankData, 1)
            objContentDict.MarkObjectAsEdited()

            ' PDF user space has 72 units per inch, so the default 8.5 x 11 inch page gives a
            ' MediaBox of [0 0 612 792]. CInt rounds to the nearest whole unit.
            Dim PageBottomLeftX As Integer = CInt(pageBottomLeftXinches * 72)
            Dim PageBottomLeftY As Integer = CInt(pageBottomLeftYinches * 72)
            Dim PageTopRightX As Integer = CInt(pageTopRightXinches * 72)
            Dim PageTopRightY As Integer = CInt(pageTopRightYinches * 72)

            'populate as blank page
            pageObj.objDict.SetPropValue("/Type", "/Page")
            pageObj.objDict.SetPropValue("/Contents", objContentID & " 0 R")
            pageObj.objDict.SetPropValue("/Resources", "<</ProcSet[/PDF/Text/ImageC/ImageB/ImageI]>>")
            pageObj.objDict.SetPropValue("/MediaBox", "[" & PageBottomLeftX & " " & PageBottomLeftY & " " & PageTopRightX & " " & PageTopRightY & "]")

            'link page to the doc's pages object
            pageObj.objDict.SetPropValue("/Parent", catalogPages)

            'insert blank page after specified page
            docPageList.Insert(insertAfterPgIdx + 1, pageObj)

            Return pageObj
        End Function

        Public Sub SetBookmarkList(ByVal pdfBookMarks As List(Of PDFobj_BookmarkNode))
            Dim objCatalog As PDFobj_Object = Me.FindObject_ByIDandGen(objCatalog_ID, objCatalog_Gen)
            Dim docCatalog As PDFobj_Dict = objCatalog
            Dim objOutlinesID As Integer
            Dim objOutlinesGen As UShort
            Dim catalogOutlines As String = docCatalog.GetPropValue("/Outlines", "", False, False)

            'make sure the outlines value exists (create it if it doesn't)>>>
            If catalogOutlines = "" Then
                'create missing outline dict, mark as modified, and link to root PDFcatalog>>>
                objOutlinesID = GetNextAvailableID()
                Dim objOutline As New PDFobj_Dict(Me, objOutlinesID, objOutlinesGen, "", -1, -1, -1, -1, "")
                objOutline.MarkObjectAsEdited()

                Dim addIdx As Integer = 0
                Me.ArrayPDFobjSORTED_AddItem(InternalObjects, addIdx, objOutline, False)

                'link outlines to catalog
                catalogOutlines = objOutlinesID & " " & objOutlinesGen & " R"
                docCatalog.SetPropValue("/Outlines", catalogOutlines)
                docCatalog.MarkObjectAsEdited()
            End If


            'inspect outlines dictionary & populate as needed to match pdfBookMarks>>>
            PDFobjFunctions.PDFstr_ParseObjectRef(catalogOutlines, objOutlinesID, objOutlinesGen)

            Dim objOutlines As PDFobj_Object = Me.FindObject_ByIDandGen(objOutlinesID, objOutlinesGen)
            Dim catalogOLitem As PDFobj_Dict = objOutlines

            'make sure outline's tree was updated to include all nodes
            catalogOLitem.SetPropValue("/First", pdfBookMarks(0).objDict.objID & " " & pdfBookMarks(0).objDict.objGen & " R")
            catalogOLitem.SetPropValue("/Last", pdfBookMarks(pdfBookMarks.Count - 1).objDict.objID & " " & pdfBookMarks(pdfBookMarks.Count - 1).objDict.objGen & " R")
            ' /Count is set to the number of top-level entries in pdfBookMarks; nested nodes are
            ' not added in.
            catalogOLitem.SetPropValue("/Count", pdfBookMarks.Count)
            objOutlines.MarkObjectAsEdited()

            'now iterate through tree & update /First /Last /Next /Parent
            SetBookmarkTree_UpdateFirstLastPrevNext(pdfBookMarks, catalogOLitem)
        End Sub

        ''' <summary>
        ''' Walks one sibling list. Each node gets its /Parent, a /Prev to the previous sibling, a
        ''' /Next to the following sibling, and /First and /Last for its children, then the method
        ''' recurses into those children.
        ''' Recursion depth equals the bookmark nesting depth.
        ''' </summary>
        Private Sub SetBookmarkTree_UpdateFirstLastPrevNext(ByVal pdfBookMarks As List(Of PDFobj_BookmarkNode), ByVal parentObj As PDFobj_Dict)
            'nodes without children get empty /First and /Last
            Dim pnum As Integer
            For pnum = 0 To (pdfBookMarks.Count - 1)
                pdfBookMarks(pnum).objDict.SetPropValue("/Parent", parentObj.objID & " " & parentObj.objGen & " R")
                If pnum > 0 Then 'link back to previous sibling
                    pdfBookMarks(pnum).objDict.SetPropValue("/Prev", pdfBookMarks(pnum - 1).objDict.objID & " " & pdfBookMarks(pnum - 1).objDict.objGen & " R")
                Else 'first node
                    pdfBookMarks(pnum).objDict.SetPropValue("/Prev", "")
                End If
                If pnum < (pdfBookMarks.Count - 1) Then '1+ nodes remaining
                    pdfBookMarks(pnum).objDict.SetPropValue("/Next", pdfBookMarks(pnum + 1).objDict.objID & " " & pdfBookMarks(pnum + 1).objDict.objGen & " R")
                Else 'last node
                    pdfBookMarks(pnum).objDict.SetPropValue("/Next", "")
                End If
                If pdfBookMarks(pnum).subNodes.Count > 0 Then
                    'list child's first & last>>>
                    pdfBookMarks(pnum).objDict.SetPropValue("/First", pdfBookMarks(pnum).subNodes(0).objDict.objID & " " & pdfBookMarks(pnum).subNodes(0).objDict.objGen & " R")
                    pdfBookMarks(pnum).objDict.SetPropValue("/Last", pdfBookMarks(pnum).subNodes(pdfBookMarks(pnum).subNodes.Count - 1).objDict.objID & " " & pdfBookMarks(pnum).subNodes(pdfBookMarks(pnum).subNodes.Count - 1).objDict.objGen & " R")
                    SetBookmarkTree_UpdateFirstLastPrevNext(pdfBookMarks(pnum).subNodes, pdfBookMarks(pnum).objDict)
                Else 'no child nodes
                    pdfBookMarks(pnum).objDict.SetPropValue("/First", "")
                    pdfBookMarks(pnum).objDict.SetPropValue("/Last", "")
                End If
                ' Every visited node is marked edited, so the links rewritten on it are kept even
                ' if nothing else in it changed.
                pdfBookMarks(pnum).objDict.MarkObjectAsEdited()
            Next pnum
        End Sub

        ''' <summary>
        ''' Parses every object packed in an object stream container and fills the matching objects
        ''' already held in InternalObjects. Returns False when the header or index doesn't fit the
        ''' decoded data.
        ''' </summary>
        Public Function PDFobjStream_PreExtractAllObjs(ByVal containerObj As PDFobj_Dict) As Boolean
            Dim startLen As Long = 0
            Dim startFile As String = ""
            Dim startOffset As Long
            Dim origDataFileNum As Integer = -1
            Dim origDataFileIdx As Short = -1
            containerObj.GetFileInfo(startFile, startOffset, startLen, origDataFileNum, origDataFileIdx)
            Dim readOk As Boolean = False
            Dim dictRawData As String = Me.PDFreadFile_GetEntireObjectHeader(startFile, startOffset, readOk, startLen, Nothing)
            containerObj.hasStream = True

            'read object header. /N and /First
            Dim extractContentLength As Integer = -1
            ' Val yields 0 for a missing or non-numeric entry, so a header without /N extracts
            ' nothing and still returns True.
            Dim extractContentFirst As Integer = CInt(Val(PDFobjFunctions.PDFstr_GetResourceItemValue(dictRawData, "/First", "")))
            Dim objCount As Integer = CInt(Val(PDFobjFunctions.PDFstr_GetResourceItemValue(dictRawData, "/N", "")))
            Dim extractContentLengthStr As String = PDFobjFunctions.PDFstr_GetResourceItemValue(dictRawData, "/Length", "")
            Dim refID As Integer
            Dim refGen As UShort
            ' /Length may be an indirect reference ("n g R"); its number is then read from the
            ' referenced value object.
            If Microsoft.VisualBasic.Right(extractContentLengthStr, 2) = " R" Then
                PDFobjFunctions.PDFstr_ParseObjectRef(extractContentLengthStr, refID, refGen)
                Dim lengthObj As PDFobj_Object = Me.FindObject_ByIDandGen(refID, refGen)
                Dim lengthValObj As PDFobj_Value = lengthObj
                extractContentLengthStr = lengthValObj.GetValue
                extractContentLength = CInt(Val(extractContentLengthStr))
            Else
                extractContentLength = CInt(Val(extractContentLengthStr))
            End If


            'extract & load each object from object stream>>>
            Dim extractContentStr(0) As Byte
            Dim extractContent(0) As Byte 'read object header + its text content
            containerObj.GetStreamBytes_Decoded(extractContent)

            'each index entry takes several bytes ahead of /First, so /N can never exceed /First
            If IsNothing(extractContent) OrElse (objCount < 0) OrElse (extractContentFirst < 0) OrElse (extractContentFirst > extractContent.Length) OrElse (objCount > extractContentFirst) Then Return False

            Dim indexOffsets(0) As Integer
            PDFobjFunctions.PDFobjStream_GetObjIDs(extractContent, objCount, indexOffsets)
            ' The index must give one object number per declared object, or the loop below would
            ' read past it.
            If IsNothing(indexOffsets) OrElse (indexOffsets.Length < objCount) Then Return False

            Dim currContentIdx As Integer
            For currContentIdx = 0 To (objCount - 1)
                Dim indexContentStr As String = PDFobjFunctions.PDFobjStream_ReadObject(extractContent, extractContentFirst, objCount, currContentIdx, False)

                'now popluate newObj with data extracted (store in internal format of dict vs other obj, etc.)>>>
                Dim arrayPdfObj As PDFobj_Object = Me.ArrayPDFobjSORTED_FindItem(Me.InternalObjects, indexOffsets(currContentIdx), 0)
                If PDFobjFunctions.PDFstr_IsDictionary(indexContentStr) Then
                    Dim newPdfObjDict As PDFobj_Dict = arrayPdfObj
                    newPdfObjDict.PopulateByString(indexContentStr, False)
                    newPdfObjDict.hasStream = False 'the parent object holds any stream data if the object is brought/created from an object stream
                Else 'typecase as value otherwise
                    Dim newPdfObjValue As PDFobj_Value = arrayPdfObj
                    newPdfObjValue.PopulateByString(indexContentStr, False)
                End If
                arrayPdfObj.MarkObjectAsEdited()
            Next currContentIdx

            Return True
        End Function

#Region "Memory Mgt - Unloading objects as needed to preserve resources"

        Protected Friend Sub Memory_UnloadObjects(ByVal objsToUnload As IEnumerable(Of PDFobj_Object))
            Dim startTime As Date = Now

            Dim objCount As Integer
            For objCount = 0 To (objsToUnload.Count - 1)
                ' Each object is locked on its own, so the rest of the batch stays usable while
                ' one is written out.
                SyncLock objsToUnload(objCount)

                    'first make sure object already on disk (if not then write it to disk)>>>
                    Dim startFile As String = ""
                    Dim startOffset As Long
                    Dim startLen As Long
                    Dim OrigDataFileNum As Integer = -1
                    Dim OrigDataFileIdx As Short = -1
                    objsToUnload(objCount).GetFileInfo(startFile, startOffset, startLen, OrigDataFileNum, OrigDataFileIdx)
                    ' An offset of -1 means the object was never stored. An object stored in any
                    ' file other than the open document or the temp file can't be reloaded from
                    ' here. Both kinds are copied into the temp file before unloading.
                    If (startOffset = -1) OrElse ((startFile <> docDiskFileName) AndAlso (startFile <> tempDiskFileName)) Then
                        'not saved yet, so write it to disk now
                        Dim numBytesWritten As Integer = 0
                        Me.SaveObjectToTempFile(objsToUnload(objCount), numBytesWritten) 'numBytesWritten not used in this instance
                    End If

                    'unload the currently loaded object
                    objsToUnload(objCount).UnloadFromRAMifUnmodified()

                End SyncLock
            Next objCount
        End Sub

        Protected Friend Sub Memory_UnloadObjects(ByVal objToUnload As PDFobj_Object)
            Dim objsToUnload As New List(Of PDFobj_Object)
            objsToUnload.Add(objToUnload)
            Me.Memory_UnloadObjects(objsToUnload)
        End Sub

        Protected Friend Sub SaveObjectToTempFile(ByVal objToSave As PDFobj_Object, ByRef retNumBytesWritten As Integer)
            Dim currTempFileSize As Long
            ' The object lock is taken before the file lock, as in PDFobj_LoadIntoRAM, and the file
            ' lock lets only one thread at a time read the temp file's end and append there. Two
            ' writers would otherwise pick the same offset and overwrite each other.
            SyncLock objToSave
                SyncLock docFileSyncObj
                    retNumBytesWritten = 0

                    'if not yet saved, write object to temp file >>>
                    Dim startFile As String = ""
                    Dim startOffset As Long
                    Dim objStatedLen As Long = 0
                    Dim origDataFileNum As Integer = -1
                    Dim origDataFileIdx As Short = -1
                    objToSave.GetFileInfo(startFile, startOffset, objStatedLen, origDataFileNum, origDataFileIdx)
                    Dim tempDiskFileNum As Long = tempDiskFileNumber
                    Dim tempDiskFileStr As String = tempDiskFileName
                    Dim prevTempFileSize As Long = modFileAPI.FileNum_GetFileSize(tempDiskFileNum)

                    ' Offsets in this file API are one-based, so size + 1 is the first byte past
                    ' the end: a 1000-byte temp file gets the next object at offset 1001.
                    modFileAPI.FileNum_SetCurrentOffset(tempDiskFileNum, prevTempFileSize + 1)
                    Dim outputWriteVal As PDFobj_Value = Nothing
                    Dim outputWriteDict As PDFobj_Dict = Nothing
                    Dim outputWriteLen As Integer = 0
                    Select Case objToSave.prvInternalTypeEnum
                        Case PDFobjInternalType.Value
                            currTempFileSize = modFileAPI.FileNum_GetFileSize(tempDiskFileNum) + 1
                            outputWriteVal = objToSave
                            outputWriteVal.WriteToFileNumber(tempDiskFileNum, currTempFileSize, outputWriteLen)
                            'point the object to its new location in the temp file
                            outputWriteVal.PDFobj_SetStorageInfo(tempDiskFileNum, tempDiskFileStr, currTempFileSize, -1, -1)
                            'now unload new object from RAM
                            outputWriteVal.UnloadFromRAMifUnmodified()

                            currTempFileSize += outputWriteLen

                        Case PDFobjInternalType.Dict
                            currTempFileSize = modFileAPI.FileNum_GetFileSize(tempDiskFileNum) + 1
                            outputWriteDict = objToSave
                            ' Holding objProps stops other threads from changing properties while
                            ' they are being serialized, so the written bytes and outputWriteLen
                            ' agree.
                            SyncLock outputWriteDict.objProps
                                outputWriteDict.WriteToFileNumber(tempDiskFileNum, currTempFileSize, outputWriteLen)
                                ' Storage info is repointed to the temp file before anything is
                                ' unloaded, so the dict and its stream can be reloaded from the
                                ' copy just written.
                                outputWriteDict.PDFobj_SetStorageInfo(tempDiskFileNum, tempDiskFileStr, currTempFileSize, -1, -1)
                                outputWriteDict.UnloadStreamFromRAM(True, True)
                                'now unload new object from RAM
                                outputWriteDict.UnloadFromRAMifUnmodified()

                                currTempFileSize += outputWriteLen
                            End SyncLock
                    End Select
                    ' Interlocked keeps the 64-bit store atomic, so code reading tempDiskFileSize
                    ' without docFileSyncObj never sees a half-written Long.
                    System.Threading.Interlocked.Exchange(Me.tempDiskFileSize, currTempFileSize) 'update the size of the temp file on disk

                    retNumBytesWritten = outputWriteLen
                End SyncLock
            End SyncLock
        End Sub

#End Region 'Methods used to unload data objects/content streams as necessary to free memory

        ''' <summary>
        ''' Only swaps the in-memory page order and keeps the caller's list itself. The /Pages
        ''' dictionary is not touched, unlike SetPageList_FlatList.
        ''' </summary>
        Public Sub ReplacePageList(ByVal pgObjs As List(Of PDFobj_Page))
            docPageList = pgObjs
        End Sub

        Public Sub SetDocInfo_Language(ByVal strLanguage As String)
            Dim objDocInfo As PDFobj_Dict = Nothing
            If IsNothing(objInfo) Then
                Dim objID As Integer = GetNextAvailableID()
                objDocInfo = New PDFobj_Dict(Me, objID, 0, "", -1, -1, -1, -1, "")

                'add to pdf array for future save op
                Dim addIdx As Integer = 0
                Me.ArrayPDFobjSORTED_AddItem(InternalObjects, addIdx, objDocInfo, True)
            Else
                objDocInfo = objInfo
            End If
            ' Parentheses make this a PDF literal string. strLanguage must not be Nothing, since
            ' its Length is read.
            objDocInfo.SetPropValue("/Lang", "(" & PDFobjFunctions.PDFstr_FormatTextForOutput(strLanguage, strLanguage.Length, False) & ")")
        End Sub

        Public Sub SetDocInfo_Title(ByVal strTitle As String)
            Dim objDocInfo As PDFobj_Dict = Nothing
            If IsNothing(objInfo) Then
                Dim objID As Integer = GetNextAvailableID()
                objDocInfo = New PDFobj_Dict(Me, objID, 0, "", -1, -1, -1, -1, "")

                'add to pdf array for future save op
                Dim addIdx As Integer = 0
                Me.ArrayPDFobjSORTED_AddItem(InternalObjects, addIdx, objDocInfo, True)
            Else
                objDocInfo = objInfo
            End If
            objDocInfo.SetPropValue("/Title", "(" & PDFobjFunctions.PDFstr_FormatTextForOutput(strTitle, strTitle.Length, False) & ")")
        End Sub

        Public Sub SetDocInfo_ShowTitle(ByVal showTitle As Boolean)
            Dim objDocInfo As PDFobj_Dict = Nothing
            Dim addIdx As Integer
            If IsNothing(objInfo) Then
                Dim objID As Integer = GetNextAvailableID()
                objDocInfo = New PDFobj_Dict(Me, objID, 0, "", -1, -1, -1, -1, "") 'add to pdf array for future save op
                addIdx = 0
                Me.ArrayPDFobjSORTED_AddItem(InternalObjects, addIdx, objDocInfo, True)
            Else
                objDocInfo = objInfo
            End If

            ' /ViewerPreferences may be missing, an indirect reference or an inline dictionary.
            ' Each case below leaves objViewerPrefsDict pointing at a separate dict object.
            Dim dictRef As String = objDocInfo.GetPropValue("/ViewerPreferences", "", False, False)
            Dim dictObjID As Integer
            Dim dictObjGen As UShort
            Dim hasOBJref As Boolean = PDFobjFunctions.PDFstr_ParseObjectRef(dictRef, dictObjID, dictObjGen)
            Dim objViewerPrefs As PDFobj_Object = Nothing
            Dim objViewerPrefsDict As PDFobj_Dict = Nothing
            If dictRef = "" Then 'does not exist, so add as new dict and add object to internals and add to refList
                Dim objPreviewDictID As Integer = GetNextAvailableID()
                objViewerPrefsDict = New PDFobj_Dict(Me, objPreviewDictID, 0, "", -1, -1, -1, -1, "")

                'update the info object with the new dict
                objDocInfo.SetPropValue("/ViewerPreferences", objViewerPrefsDict.objRefStr & " R")

                'add dict to pdf array for future save op
                addIdx = 0
                Me.ArrayPDFobjSORTED_AddItem(InternalObjects, addIdx, objViewerPrefsDict, True)
            ElseIf hasOBJref Then 'dict ref exists, so process it directly
                objViewerPrefs = Me.FindObject_ByIDandGen(dictObjID, dictObjGen)
                objViewerPrefsDict = objViewerPrefs
            ElseIf PDFobjFunctions.PDFstr_IsDictionary(dictRef) Then 'inline dict, so move it to its own object
                Dim objPreviewDictID As Integer = GetNextAvailableID()
                ' The inline text becomes the new object's content, so preferences already set
                ' there are kept.
                objViewerPrefsDict = New PDFobj_Dict(Me, objPreviewDictID, 0, "", -1, -1, -1, -1, dictRef)

                'update the info object with the new dict
                objDocInfo.SetPropValue("/ViewerPreferences", objViewerPrefsDict.objRefStr & " R")

                'add dict to pdf array for future save op
                addIdx = 0
                Me.ArrayPDFobjSORTED_AddItem(InternalObjects, addIdx, objViewerPrefsDict, True)
            End If

            'set the preference
            If showTitle Then
                objViewerPrefsDict.SetPropValue("/DisplayDocTitle", "true")
            Else
                objViewerPrefsDict.SetPropValue("/DisplayDocTitle", "false")
            End If
        End Sub

        Public Sub SetDocInfo_ReadingOrder(ByVal isLeftToRight As Boolean)
            Dim objDocInfo As PDFobj_Dict = Nothing
            Dim addIdx As Integer
            If IsNothing(objInfo) Then
                Dim objID As Integer = GetNextAvailableID()
                objDocInfo = New PDFobj_Dict(Me, objID, 0, "", -1, -1, -1, -1, "") 'add to pdf array for future save op
                addIdx = 0
                Me.ArrayPDFobjSORTED_AddItem(InternalObjects, addIdx, objDocInfo, True)
            Else
                objDocInfo = objInfo
            End If

            ' Same three cases for /ViewerPreferences as in SetDocInfo_ShowTitle.
            Dim dictRef As String = objDocInfo.GetPropValue("/ViewerPreferences", "", False, False)
            Dim dictObjID As Integer
            Dim dictObjGen As UShort
            Dim hasOBJref As Boolean = PDFobjFunctions.PDFstr_ParseObjectRef(dictRef, dictObjID, dictObjGen)
            Dim objViewerPrefs As PDFobj_Object = Nothing
            Dim objViewerPrefsDict As PDFobj_Dict = Nothing
            If dictRef = "" Then 'does not exist, so add as new dict and add object to internals and add to refList
                Dim objPreviewDictID As Integer = GetNextAvailableID()
                objViewerPrefsDict = New PDFobj_Dict(Me, objPreviewDictID, 0, "", -1, -1, -1, -1, "")

                'update the info object with the new dict
                objDocInfo.SetPropValue("/ViewerPreferences", objViewerPrefsDict.objRefStr & " R")

                'add dict to pdf array for future save op
                addIdx = 0
                Me.ArrayPDFobjSORTED_AddItem(InternalObjects, addIdx, objViewerPrefsDict, True)
            ElseIf hasOBJref Then 'dict ref exists, so process it directly
                objViewerPrefs = Me.FindObject_ByIDandGen(dictObjID, dictObjGen)
                objViewerPrefsDict = objViewerPrefs
            ElseIf PDFobjFunctions.PDFstr_IsDictionary(dictRef) Then 'inline dict, so move it to its own object
                Dim objPreviewDictID As Integer = GetNextAvailableID()
                objViewerPrefsDict = New PDFobj_Dict(Me, objPreviewDictID, 0, "", -1, -1, -1, -1, dictRef)

                'update the info object with the new dict
                objDocInfo.SetPropValue("/ViewerPreferences", objViewerPrefsDict.objRefStr & " R")

                'add dict to pdf array for future save op
                addIdx = 0
                Me.ArrayPDFobjSORTED_AddItem(InternalObjects, addIdx, objViewerPrefsDict, True)
            End If

            'set the preference
            If isLeftToRight Then
                objViewerPrefsDict.SetPropValue("/Direction", "L2R")
            Else
                objViewerPrefsDict.SetPropValue("/Direction", "R2L")
            End If
        End Sub

        ''' <summary>
        ''' Rewrites the root /Pages node so every page in pgObjs is a direct kid, with no
        ''' intermediate page-tree nodes. The list order becomes the page order.
        ''' </summary>
        Public Sub SetPageList_FlatList(ByVal pgObjs As List(Of PDFobj_Page))
            'get the pages obj id from the catalog
            Dim objCatalog As PDFobj_Object = Me.FindObject_ByIDandGen(objCatalog_ID, objCatalog_Gen)
            Dim docCatalog As PDFobj_Dict = objCatalog
            Dim catalogPages As String = docCatalog.GetPropValue("/Pages", "", False, False) '(location is REQUIRED by PDF specs)
            Dim objPagesID As Integer 'for /Pages object (the root-level pages object of the doc)
            Dim objPagesGen As UShort 'for /Pages object
            PDFobjFunctions.PDFstr_ParseObjectRef(catalogPages, objPagesID, objPagesGen) 'hasOBJref ignored assumed value can be retrieved through catalog

            Dim objPages As PDFobj_Object = Me.FindObject_ByIDandGen(objPagesID, objPagesGen)
            Dim docPages As PDFobj_Dict = objPages

            'create a flat list of page objects of all pages in list
            Dim docPagesList As String
            ' A Nothing list, an empty list and a list holding a single Nothing all write an empty
            ' /Kids array.
            If Not IsNothing(pgObjs) AndAlso (pgObjs.Count <> 0) AndAlso Not ((pgObjs.Count = 1) AndAlso (IsNothing(pgObjs(0)))) Then
                Dim i As Integer
                Dim PageObjList As New List(Of PDFobj_Dict)
                For i = 0 To (pgObjs.Count - 1)
                    pgObjs(i).objDict.SetPropValue("/Parent", objPages.objRefStr & " R") '*****IMPORTANT!!!! - MUST SET EACH DIRECT PAGE OBJECT TO REF THE PAGES OBJECT!!!!
                    pgObjs(i).objDict.SetPropValue("/Kids", "") '*****IMPORTANT!!!! - MUST REMOVE KIDS ARRAY FROM ALL THE DIRECT PAGE OBJECTS
                    PageObjList.Add(pgObjs(i).objDict)
                Next i
                docPagesList = PDFobjFunctions.PDFstr_RefArray_FromObjectList(PageObjList)
            Else
                docPagesList = "[ ]"
                pgObjs = New List(Of PDFobj_Page)
            End If

            'update pages container info to be a list of pages and update the count of pages>>>
            docPageList = pgObjs

            docPages.SetPropValue("/Type", "/Pages")
            docPages.SetPropValue("/Kids", docPagesList)
            ' A Nothing list counts as 0 pages.
            docPages.SetPropValue("/Count", CStr(If(IsNothing(pgObjs), 0, pgObjs.Count)))
            objPages.MarkObjectAsEdited()
        End Sub

    End Class

End Module
