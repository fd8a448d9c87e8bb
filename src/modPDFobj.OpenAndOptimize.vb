' Loads a PDF file into the document's sorted object table and runs whole-document passes over
' that table: duplicate detection for imported objects, recompression, memory release, image
' re-encoding and a font ToUnicode rewrite. Opening reads the cross-reference data first. It then
' builds lightweight objects for top-level entries, then for entries held inside object streams,
' and unloads each object from RAM right after adding it. The parallel opener splits the
' cross-reference index range across threads and fills one list per thread. It merges those lists
' into InternalObjects only after each Parallel.For has finished. Methods here that lock take
' InternalObjects first and then ReservedObjIDs, so they always acquire the two locks in the same
' order.
Imports AFPviewer.modFileAPI
Imports AFPviewer.modWPFimaging
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Imaging


Partial Public Module modPDFobj

    Partial Public Class PDFobj_Document
        Implements IDisposable

        ''' <summary>
        ''' Compares each object already in InternalObjects against the incoming objects by fully
        ''' resolved text, which must match exactly. The return value counts matches.
        ''' retMatchingObjects must already exist because one entry per input is appended to it,
        ''' holding Nothing where no match was found.
        ''' </summary>
        Private Function FindDuplicateImportedObjects(ByVal inpObjs As IEnumerable(Of PDFobj_Object), ByRef retMatchingObjects As List(Of PDFobj_Object)) As Integer
            Dim retCount As Integer = 0
            ' Pipe-delimited type list; each name is wrapped in pipes before the InStr search so
            ' that "/Font" cannot match inside "/FontDescriptor".
            Dim OBJtypes_skip As String = "|/XObject|/Pattern|/ColorSpace|/Halftone|/OutputIntent|/Font|/FontDescriptor|/Encoding|/CMap|"

            ' Both locks are held for the whole search so the table cannot change between indexing
            ' Values(I) and reading the object.
            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    ' The two arrays are indexed in parallel with inpObjs, so slot J always
                    ' describes input J.
                    Dim matchingObjects(inpObjs.Count - 1) As PDFobj_Object
                    Dim incomingObjStrings(inpObjs.Count - 1) As String
                    For X As Integer = 0 To inpObjs.Count - 1
                        ' Only inputs whose objType appears in the list get a resolved string. All
                        ' other inputs keep an empty string and are skipped by the check further
                        ' down, so they can never be counted as matches.
                        If InStr(1, OBJtypes_skip, "|" & inpObjs(X).objType & "|") Then
                            incomingObjStrings(X) = inpObjs(X).GetFullyResolvedString()
                        End If
                    Next X

                    Dim pdfObj As PDFobj_Object = Nothing
                    Dim tmpFileName As String = ""
                    Dim tmpFilePos As Int64
                    Dim tmpFileID As Int64
                    Dim tmpPageID1 As Integer
                    Dim tmpPageID2 As Short
                    Dim cmpObjStr As String = ""
                    ' The string for the internal object is built once and then compared against
                    ' every input. The cost is one resolve per internal object plus one per listed
                    ' input.
                    For I As Integer = 0 To InternalObjects.Count - 1
                        pdfObj = InternalObjects.Values(I)
                        ' Untyped objects and page objects are never candidates.
                        If pdfObj.objType = "" OrElse pdfObj.objType = "/Page" Then Continue For

                        pdfObj.GetFileInfo(tmpFileName, tmpFilePos, tmpFileID, tmpPageID1, tmpPageID2)
                        ' Objects read from this document's own open disk file are left out, so
                        ' only objects from another file or created in memory are compared. A file
                        ' ID of -1 never counts as this file.
                        If tmpFileName = docDiskFileName AndAlso tmpFileID = docDiskFileNumber AndAlso tmpFileID <> -1 Then
                            'skip
                        Else
                            cmpObjStr = pdfObj.GetFullyResolvedString()
                            For J As Integer = 0 To inpObjs.Count - 1
                                ' Both the internal storage kind (dictionary versus value) and the
                                ' /Type text must agree before the strings are compared.
                                If pdfObj.prvInternalTypeEnum <> inpObjs(J).prvInternalTypeEnum Then Continue For 'must be same object-type
                                If pdfObj.objType = inpObjs(J).objType Then
                                    ' An empty string marks an input whose type was not in the
                                    ' list, so comparing it would be pointless.
                                    If incomingObjStrings(J) = "" Then
                                        'skip
                                    Else
                                        If cmpObjStr = incomingObjStrings(J) Then
                                            matchingObjects(J) = pdfObj
                                            retCount += 1
                                            ' Leaves only the J loop, so one internal object can
                                            ' satisfy at most one input; the next internal object
                                            ' is examined afterwards.
                                            Exit For 'exit the search since potential object was found (should only be 1 match)
                                        End If
                                    End If
                                End If
                            Next J
                        End If
                        ' Stops scanning the table once the count reaches the number of inputs.
                        If retCount = inpObjs.Count Then Exit For
                    Next I

                    ' Appends in input order, so when the caller passes an empty list, index J of
                    ' the result lines up with inpObjs(J).
                    For X As Integer = 0 To inpObjs.Count - 1
                        retMatchingObjects.Add(matchingObjects(X))
                    Next X

                End SyncLock
            End SyncLock

            ' Returns the match count. Zero means every appended entry is Nothing.
            Return retCount
        End Function

        ''' <summary>
        ''' Accepts an indirect reference in text form such as "12 0 R", splits it into ID 12 and
        ''' generation 0, and then uses the numeric overload.
        ''' </summary>
        Protected Friend Function FindObject_ByIDandGen(ByVal inpRefStr As String) As PDFobj_Object

            Dim objID As Integer
            Dim objGen As UInt16
            PDFstr_ParseObjectRef(inpRefStr, objID, objGen)
            Return FindObject_ByIDandGen(objID, objGen)

        End Function

        ''' <summary>
        ''' Binary-searches the sorted InternalObjects by ID and generation. It throws
        ''' PDFobj_Exception when nothing matches, so callers get an object or an exception, not
        ''' Nothing.
        ''' </summary>
        Protected Friend Function FindObject_ByIDandGen(ByVal findID As Integer, ByVal findGen As Integer) As PDFobj_Object

            Dim pdfObj As PDFobj_Object = ArrayPDFobjSORTED_FindItem(InternalObjects, findID, findGen)
            ' The message names the requested ID and generation together with the source file to
            ' help trace broken references.
            If IsNothing(pdfObj) Then Throw New PDFobj_Exception(Me, "Unable to find object '" & findID & " " & findGen & "' in document " & docDiskFileName)
            Return pdfObj

        End Function

        ''' <summary>
        ''' Starts an empty document by running the same reset that opening a file does.
        ''' </summary>
        Public Sub Create()
            Me.Close()
        End Sub

        ''' <summary>
        ''' Runs DecryptAndCompress on every dictionary object. A failure does not stop the loop; it
        ''' only makes the final result False, so all dictionaries are still processed.
        ''' </summary>
        Public Function CompressAllObjects() As Boolean
            Dim dictObj As PDFobj_Dict = Nothing
            Dim ret As Boolean = True
            Dim ret2 As Boolean = True

            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    ' Value objects are skipped; only dictionaries can carry a stream to compress.
                    For X As Integer = 0 To InternalObjects.Count - 1
                        If InternalObjects.Values(X).prvInternalTypeEnum = PDFobjInternalType.Dict Then
                            dictObj = InternalObjects.Values(X)
                            ' ret holds the result of the current object only, while ret2 keeps
                            ' any failure seen so far.
                            ret = dictObj.DecryptAndCompress
                            If ret = False Then ret2 = False
                        End If
                    Next X
                End SyncLock
            End SyncLock

            ' True only when every dictionary reported success, and also when there were no
            ' dictionaries.
            Return ret2
        End Function

        Public Function GetPDFversion() As Double
            Return inputPDFversion
        End Function

        ''' <summary>
        ''' Lowers memory use by dropping objects from RAM that can be reloaded from their file
        ''' position.
        ''' </summary>
        Public Sub FreeMemory()
            ' Runs before the unload pass and outside the locks. The unload pass below only drops
            ' objects that report themselves as unmodified.
            SaveEditedObjectsToTempFile()
            SyncLock InternalObjects
                SyncLock ReservedObjIDs

                    Dim dictObj As PDFobj_Dict = Nothing
                    ' Null slots are skipped so that one empty entry does not stop the pass.
                    For X As Integer = 0 To InternalObjects.Count - 1
                        If IsNothing(InternalObjects.Values(X)) = False Then
                            InternalObjects.Values(X).UnloadFromRAMifUnmodified()
                        End If
                    Next X

                End SyncLock
            End SyncLock
            ' Forces a collection so the released object data is reclaimed right away instead of
            ' at the runtime's next scheduled collection.
            GC.Collect()
        End Sub

        ''' <summary>
        ''' Opens the file read-only by name and hands the open handle to OpenExistingFNum. The
        ''' handle stays open because objects are read back from it lazily.
        ''' </summary>
        Public Function OpenExistingFile(ByVal pdfFileName As String, Optional ByVal openPassword As String = "") As Boolean

            Me.Close()

            'open file
            Dim opendocFileNumber As Long = 0
            ' The last argument caps read buffering at 100 MB. A failed open returns False rather
            ' than throwing.
            Dim fileOpened As Boolean = FileNum_OpenBINARY_ReadOnly(pdfFileName, opendocFileNumber, 100000000) '100MB memory max for read buffering
            If fileOpened = False Then Return False

            'keep file open and parse
            Return Me.OpenExistingFNum(pdfFileName, opendocFileNumber, openPassword)

        End Function

        ''' <summary>
        ''' Builds the object table from a file handle the caller has already opened. This document
        ''' takes ownership of the handle: it closes the handle itself when the version check fails
        ''' and keeps it as docDiskFileNumber otherwise.
        ''' </summary>
        Public Function OpenExistingFNum(ByVal pdfFileName As String, ByVal openFileNumber As Long, Optional ByVal openPassword As String = "") As Boolean

            ' Clears any previous document first so that objects from two files never mix in
            ' InternalObjects.
            Me.Close()
            Dim opendocFileNumber As Long = 0
            opendocFileNumber = openFileNumber

            'open input file and basic info
            Me.inputPDFversion = Val(PDFreadFile_GetVersion(pdfFileName, opendocFileNumber))
            ' Val returns 0 for text that is not numeric, so an unreadable header fails here.
            ' Example: a header version "1.7" gives 1.7 and passes, while "" gives 0 and throws.
            If Me.inputPDFversion < 1.0 Then
                FileNum_Close(opendocFileNumber)
                Throw New PDFobj_Exception(Me, "Unable to determine PDF version.")
            End If
            ' These three fields identify the source file. FindDuplicateImportedObjects compares
            ' objects against them to tell this document's own objects apart.
            Me.docDiskFileNumber = opendocFileNumber
            Me.docDiskFileName = pdfFileName
            Me.docDiskFileSize = FileNum_GetFileSize(opendocFileNumber)

            'create output tempfile
            Me.tempDiskFileName = TempFile_GetTempFile()
            ' Opens a fresh temp output file for this document alongside the read-only source.
            FileNum_OpenOUTPUT(Me.tempDiskFileName, Me.tempDiskFileNumber)

            'prepare file stream object for buffering file access
            Dim fileBuffer As New PDFobj_FileBuffer(Me.docDiskFileName, Me.docDiskFileNumber, 20000, Nothing)

            ' docIsOpening stays True until the page list is built at the end, and is then reset.
            Me.docIsOpening = True
            Dim success As Boolean = True

            'get list of objects to faciliate finding them
            Dim allObjIDs(0) As Integer
            Dim allObjGens(0) As UInt16
            Dim allObjPos(0) As Int64
            Dim objStreamRefs(0) As Integer 'if non-zero, then refers to containing object-stream ID
            Dim objStreamRefs_idx(0) As Short 'if non-zero, then refers to index within parent object-stream ID
            Dim xrefCatalogID As Integer : Dim xrefCatalogGen As UInt16 'reference to catalog
            Dim xrefInfoID As Integer : Dim xrefInfoGen As UInt16 'reference to info-dict
            Dim xrefEncryptionDict As String = ""
            Dim xrefFirstFileID As String = ""
            ' Fills parallel arrays where index X describes one cross-reference entry: ID,
            ' generation, file offset, and for compressed entries the containing object-stream ID
            ' and the index inside it.
            success = PDFreadFile_GetXrefInfo(pdfFileName, allObjIDs, allObjGens, allObjPos, objStreamRefs, objStreamRefs_idx,
                                              xrefCatalogID, xrefCatalogGen, xrefInfoID, xrefInfoGen, xrefEncryptionDict, xrefFirstFileID, opendocFileNumber)
            Me.objCatalog_ID = xrefCatalogID
            Me.objCatalog_Gen = xrefCatalogGen

            'setup new encryption info object
            Me.inputDecryptioninfo = New DocEncryptionInfo(Me, openPassword, xrefEncryptionDict, pdfFileName, opendocFileNumber, xrefFirstFileID, allObjIDs, allObjGens, allObjPos, allObjIDs.Length)
            ' The output encryption info starts as a copy built from the input info.
            Me.outputEncryptionInfo = New DocEncryptionInfo(Me.inputDecryptioninfo)

            'get list of uncompressed objects to store
            Me.InternalObjects.Clear()
            ' Capacity is set to the entry count so the sorted inserts below do not keep regrowing
            ' the list.
            Me.InternalObjects.Capacity = allObjIDs.Length

            Dim idx As Integer = 0
            ' -1 cannot be a real stream ID, so the first compressed object always loads its
            ' stream.
            Dim prevStreamRefID As Integer = -1
            Dim buffObjStreamHdr As String = ""
            Dim buffObjStreamPos As Int64 = -1
            Dim buffObjStreamBytes_skipobj(0) As Byte
            Dim buffObjStreamBytes(0) As Byte 'buffer to hold decompressed bytes
            Dim buffObjStreamBytesLen As Integer
            Dim tmpbFirst As Integer
            Dim tmpbN As Integer

            ' First pass: only top-level objects stored directly in the file are created. Entries
            ' with ID 0 or less are ignored.
            For X As Integer = 0 To allObjIDs.Length - 1
                If allObjIDs(X) > 0 Then

                    ' Compressed entries are handled in the second pass because their containing
                    ' stream must be decoded first.
                    If objStreamRefs(X) > 0 Then Continue For 'skip objects embedded in object-streams
                    ' Skips an ID and generation pair that is already in the table, so repeated
                    ' cross-reference entries add one object only.
                    Dim pdfObj As PDFobj_Object = ArrayPDFobjSORTED_FindItem(InternalObjects, allObjIDs(X), allObjGens(X))
                    If IsNothing(pdfObj) = False Then Continue For 'item already found

                    'see if uncompressed object is a dictionary or a value
                    Dim isDict As Boolean = False
                    Dim DictStreamPos As Double = 0
                    ' Peeks at the object at its file offset through the 20,000-byte buffer. It
                    ' reports whether the object is a dictionary and sets DictStreamPos above 0
                    ' when a stream follows.
                    isDict = PDFreadFile_IsObjectDICT(pdfFileName, allObjPos(X), DictStreamPos, fileBuffer, opendocFileNumber)
                    If isDict = True Then
                        Dim DictVal As New PDFobj_Dict(Me, allObjIDs(X), allObjGens(X), pdfFileName, opendocFileNumber, allObjPos(X), -1, -1, "")
                        Dim hasStream As Boolean = False
                        ' A positive stream position is the only sign taken here that the
                        ' dictionary carries a stream.
                        If DictStreamPos > 0 Then hasStream = True

                        ' Dictionaries followed by a stream are not added in this pass.
                        If hasStream = False Then
                            ArrayPDFobjSORTED_AddItem(InternalObjects, idx, DictVal, True)
                            DictVal.UnloadFromRAMifUnmodified()
                        Else
                            'skip adding this object since will be added with stream below (where all streams are read sequentially)
                        End If
                    Else
                        Dim DictVal As New PDFobj_Value(Me, allObjIDs(X), allObjGens(X), pdfFileName, opendocFileNumber, allObjPos(X), -1, -1, "")
                        ArrayPDFobjSORTED_AddItem(InternalObjects, idx, DictVal, True)
                        DictVal.UnloadFromRAMifUnmodified()
                    End If
                End If
            Next

            'process objects inside object-streams
            For X As Integer = 0 To allObjIDs.Length - 1
                ' Second pass: builds the objects stored inside object streams, keeping the
                ' decoded stream bytes between consecutive entries.
                If allObjIDs(X) > 0 Then

                    If objStreamRefs(X) <= 0 Then Continue For 'this object is not compressed

                    ' The decoded bytes are reused while consecutive entries point to the same
                    ' stream. If entries from one stream are not next to each other in the
                    ' cross-reference order, that stream is decoded again.
                    If objStreamRefs(X) <> prevStreamRefID Then 'new objstream

                        buffObjStreamPos = -1
                        ' Linear search for the file offset of the containing stream. If its ID is
                        ' not listed, the offset stays -1.
                        For objIter As Integer = 0 To allObjIDs.Length - 1
                            If allObjIDs(objIter) = objStreamRefs(X) Then
                                buffObjStreamPos = allObjPos(objIter)
                                Exit For
                            End If
                        Next objIter

                        ' Reads the stream dictionary text so that /First, /N and /Length can be
                        ' taken from it.
                        buffObjStreamHdr = PDFreadFile_GetEntireObjectHeader(pdfFileName, buffObjStreamPos, False, opendocFileNumber, Nothing)

                        'get stream attributes
                        Dim tmpb_Filt As String = PDFstr_GetResourceItemValue(buffObjStreamHdr, "/Filter", "")
                        Dim tmpb_Parms As String = PDFstr_GetResourceItemValue(buffObjStreamHdr, "/DecodeParms", "")
                        Dim tmpb_DP As String = PDFstr_GetResourceItemValue(buffObjStreamHdr, "/DP", "")
                        ' /DP is used as the abbreviated form of /DecodeParms when the long key is
                        ' absent.
                        If tmpb_Parms = "" And tmpb_DP <> "" Then tmpb_Parms = tmpb_DP

                        buffObjStreamBytesLen = -1
                        ' Per the PDF object-stream format, /First is the byte offset of the first
                        ' object in the decoded data and /N is the number of objects in it.
                        tmpbFirst = CInt(Val(PDFstr_GetResourceItemValue(buffObjStreamHdr, "/First", "")))
                        tmpbN = CInt(Val(PDFstr_GetResourceItemValue(buffObjStreamHdr, "/N", "")))
                        Dim tmpbLength As String = PDFstr_GetResourceItemValue(buffObjStreamHdr, "/Length", "")
                        ' /Length may be an indirect reference such as "8 0 R". In that case the
                        ' value object it points to is looked up and its number read, so the
                        ' lookup throws if that object was not loaded in the first pass.
                        If Right(tmpbLength, 2) = " R" Then
                            Dim ref1_id As Integer : Dim ref1_Gen As UInt16
                            PDFstr_ParseObjectRef(tmpbLength, ref1_id, ref1_Gen)
                            Dim pdfObj As PDFobj_Object = FindObject_ByIDandGen(ref1_id, ref1_Gen)
                            Dim tmpbLenv As PDFobj_Value = pdfObj
                            tmpbLength = tmpbLenv.GetValue()
                            buffObjStreamBytesLen = CInt(Val(tmpbLength))
                        Else
                            buffObjStreamBytesLen = CInt(Val(tmpbLength))
                        End If
                        'get bytes in objectstream
                        Dim objStreamDict As PDFobj_Dict = Me.FindObject_ByIDandGen(objStreamRefs(X), 0)
                        ' The stream dictionary is looked up with generation 0 and decodes its own
                        ' bytes into the shared buffer, replacing the previous stream's data.
                        objStreamDict.GetStreamBytes_Decoded(buffObjStreamBytes)
                        ' Updated only after a successful decode, so a throw above leaves the old
                        ' ID in place.
                        prevStreamRefID = objStreamRefs(X)

                    End If

                    'get bytes of object in object-stream
                    Dim objSubStr As String = PDFobjStream_ReadObject(buffObjStreamBytes, tmpbFirst, tmpbN, objStreamRefs_idx(X), False)

                    'see if uncompressed object is a dictionary or a value
                    Dim isDict As Boolean = PDFstr_IsDictionary(objSubStr)
                    ' Objects inside an object stream are parsed from the substring returned by
                    ' PDFobjStream_ReadObject, using the stream's /First and /N and this entry's
                    ' index.
                    If isDict = True Then
                        Dim objSubTypev As String = PDFstr_GetResourceItemValue(objSubStr, "/Type", "")
                        ' The stored position is the containing stream's offset, together with the
                        ' stream ID and the index inside it, so the object can be located again
                        ' after being unloaded.
                        Dim DictVal As New PDFobj_Dict(Me, allObjIDs(X), allObjGens(X), pdfFileName, opendocFileNumber, buffObjStreamPos, objStreamRefs(X), objStreamRefs_idx(X), objSubStr)
                        DictVal.objType = objSubTypev
                        ' Per the PDF format, objects inside an object stream cannot themselves be
                        ' streams, so hasStream is forced off.
                        DictVal.hasStream = False

                        ArrayPDFobjSORTED_AddItem(InternalObjects, idx, DictVal, True)
                        DictVal.UnloadFromRAMifUnmodified()

                    Else
                        Dim DictVal As New PDFobj_Value(Me, allObjIDs(X), allObjGens(X), pdfFileName, opendocFileNumber, buffObjStreamPos, objStreamRefs(X), objStreamRefs_idx(X), objSubStr)
                        ArrayPDFobjSORTED_AddItem(InternalObjects, idx, DictVal, True)
                        DictVal.UnloadFromRAMifUnmodified()

                    End If

                End If
            Next X

            'get owning info-dict and decrypt
            Dim objInfoDict As PDFobj_Dict = Nothing
            Dim objInfoGen As String = ""
            ' An info ID of 0 means the cross-reference data named no info dictionary. Otherwise
            ' the lookup throws if the object is missing.
            If xrefInfoID > 0 Then
                Dim pdfObj As PDFobj_Object = FindObject_ByIDandGen(xrefInfoID, xrefInfoGen)
                If IsNothing(pdfObj) = False Then
                    objInfo = pdfObj
                End If
            End If

            'get page-object list
            GetPageList(Me.docPageList, 0)

            ' Reset only on the success path; an exception thrown earlier leaves the flag set.
            Me.docIsOpening = False
            GC.Collect()
            Return True

        End Function

        ''' <summary>
        ''' Same load as OpenExistingFNum, spread over several threads. Bad input gives False
        ''' instead of an exception, including an encrypted file opened without a password.
        ''' </summary>
        Public Function OpenExistingFNum_MultiThreaded(ByVal pdfFileName As String, ByVal openFileNumber As Long, Optional ByVal openPassword As String = "") As Boolean

            Me.Close()
            Dim opendocFileNumber As Long = 0
            opendocFileNumber = openFileNumber

            'open input file and basic info
            Me.inputPDFversion = Val(PDFreadFile_GetVersion(pdfFileName, opendocFileNumber))
            ' Unlike the single-threaded opener, a failed version check returns False after
            ' closing the handle.
            If Me.inputPDFversion < 1.0 Then
                FileNum_Close(opendocFileNumber)
                Return False
            End If
            Me.docDiskFileNumber = opendocFileNumber
            Me.docDiskFileName = pdfFileName
            Me.docDiskFileSize = FileNum_GetFileSize(opendocFileNumber)

            'create output tempfile
            Me.tempDiskFileName = TempFile_GetTempFile()
            FileNum_OpenOUTPUT(Me.tempDiskFileName, Me.tempDiskFileNumber)

            Me.docIsOpening = True
            Dim success As Boolean = True

            'get list of objects to faciliate finding them
            Dim allObjIDs(0) As Integer
            Dim allObjGens(0) As UInt16
            Dim allObjPos(0) As Int64
            Dim objStreamRefs(0) As Integer 'if non-zero, then refers to containing object-stream ID
            Dim objStreamRefs_idx(0) As Short 'if non-zero, then refers to index within parent object-stream ID
            Dim xrefCatalogID As Integer : Dim xrefCatalogGen As UInt16 'reference to catalog
            Dim xrefInfoID As Integer : Dim xrefInfoGen As UInt16 'reference to info-dict
            Dim xrefEncryptionDict As String = ""
            Dim xrefFirstFileID As String = ""
            success = PDFreadFile_GetXrefInfo(pdfFileName, allObjIDs, allObjGens, allObjPos, objStreamRefs, objStreamRefs_idx,
                                              xrefCatalogID, xrefCatalogGen, xrefInfoID, xrefInfoGen, xrefEncryptionDict, xrefFirstFileID, opendocFileNumber)

            ' Leaves before any object is created when the file names an encryption dictionary but
            ' no password was supplied, so the caller can ask for one and try again.
            If xrefEncryptionDict <> "" AndAlso openPassword = "" Then
                'need to return "success" and ask for a password to open this file
                'otherwise will have trouble since file created will look OK, but not have decrypted output
                Return False
            End If

            Me.objCatalog_ID = xrefCatalogID
            Me.objCatalog_Gen = xrefCatalogGen

            'setup new encryption info object
            Me.inputDecryptioninfo = New DocEncryptionInfo(Me, openPassword, xrefEncryptionDict, pdfFileName, opendocFileNumber, xrefFirstFileID, allObjIDs, allObjGens, allObjPos, allObjIDs.Length)

            'get list of uncompressed objects to store
            Me.InternalObjects.Clear()
            ' Capacity is set up front because the per-thread results are merged into this list in
            ' bulk.
            Me.InternalObjects.Capacity = allObjIDs.Length

            Dim idx As Integer = 0
            ' The three arguments go straight to the helper, which decides the thread count.
            Dim numThreads As Integer = Threading_GetIdealNumThreads(5, 50, 90.0)
            Dim threadOPts As New ParallelOptions

            'SPLIT into uncompressed vs object-streams
            Dim first(0) As Integer : Dim last(0) As Integer : Dim numobj(0) As Integer : Dim last_idx As Integer = 0
            Dim threadedList(0) As List(Of PDFobj_Object)
            Dim threadedOp(0) As Long
            ' Splits the index range into contiguous blocks, one per thread, with first(X) and
            ' last(X) as inclusive bounds. last_idx returns how many blocks were actually
            ' produced.
            RangeOfInts_To_Ranges(0, allObjIDs.Length, numThreads, first, last, numobj, last_idx)
            ' The block count replaces the requested thread count, so every array below has one
            ' slot per real block.
            numThreads = last_idx
            ReDim threadedOp(numThreads - 1)
            ReDim threadedList(numThreads - 1)
            ' Each thread starts on the shared handle. threadedOp(X) records any separate handle a
            ' thread's reads open so it can be closed after the merge.
            For Y As Integer = 0 To numThreads - 1
                threadedList(Y) = New List(Of PDFobj_Object)
                threadedOp(Y) = opendocFileNumber
            Next Y

            'per file, for range of objects, open file and create objects
            threadOPts.MaxDegreeOfParallelism = numThreads
            ' Each iteration writes only to its own list and handle slot, so the threads share no
            ' writable state.
            Parallel.For(0, numThreads, threadOPts, Sub(X As Integer)

                                                        ' Inclusive bounds, matching the ranges built above.
                                                        For I As Integer = first(X) To last(X)
                                                            If allObjIDs(I) > 0 Then

                                                                'if object is in an object-stream, skip it
                                                                If objStreamRefs(I) > 0 Then Continue For

                                                                'see if uncompressed object is a dictionary or a value
                                                                Dim retOp As Long = -1
                                                                Dim DictStreamPos As Double = 0
                                                                ' retOp starts at -1 and no shared buffer is passed,
                                                                ' so each call may open its own handle instead of
                                                                ' sharing the main handle's file position across
                                                                ' threads.
                                                                Dim isDict As Boolean = PDFreadFile_IsObjectDICT(pdfFileName, allObjPos(I), DictStreamPos, Nothing, retOp)
                                                                If isDict = True Then
                                                                    Dim DictVal As New PDFobj_Dict(Me, allObjIDs(I), allObjGens(I), pdfFileName, opendocFileNumber, allObjPos(I), -1, -1, "")
                                                                    Dim hasStream As Boolean = False
                                                                    If DictStreamPos > 0 Then hasStream = True

                                                                    If hasStream = False Then
                                                                        ArrayPDFobjSORTED_AddItem(threadedList(X), 0, DictVal, True)
                                                                        DictVal.UnloadFromRAMifUnmodified()
                                                                    Else
                                                                        'skip adding this object since will be added with stream below (where all streams are read sequentially)
                                                                    End If
                                                                    ' Only the last extra handle a thread receives is
                                                                    ' kept for closing later.
                                                                    If retOp <> opendocFileNumber Then threadedOp(X) = retOp

                                                                Else
                                                                    'only add the LISTs at this point, add them together outside of this STEP to avoid shared access to List-var
                                                                    Dim DictVal As New PDFobj_Value(Me, allObjIDs(I), allObjGens(I), pdfFileName, opendocFileNumber, allObjPos(I), -1, -1, "")
                                                                    ArrayPDFobjSORTED_AddItem(threadedList(X), 0, DictVal, True)
                                                                    DictVal.UnloadFromRAMifUnmodified()
                                                                    If retOp <> opendocFileNumber Then threadedOp(X) = retOp

                                                                End If
                                                            End If
                                                        Next I

                                                    End Sub)

            ' Merges the thread lists into the sorted table one after another on the calling
            ' thread. This must finish before the next pass because that pass looks objects up in
            ' InternalObjects.
            For X As Integer = 0 To numThreads - 1
                ArrayPDFobjSORTED_AddRange(InternalObjects, 0, threadedList(X), False)
                threadedList(X).Clear()
            Next X

            'process objects inside object-streams
            Parallel.For(0, numThreads, threadOPts, Sub(X As Integer)

                                                        ' Second parallel pass over the same blocks, this
                                                        ' time for entries inside object streams.
                                                        For I As Integer = first(X) To last(X)
                                                            If allObjIDs(I) > 0 Then
                                                                'only process OBJs in object-streams
                                                                If objStreamRefs(I) <= 0 Then Continue For 'this object is not compressed

                                                                'get bytes in objectstream
                                                                Dim buffObjStreamBytes_skipobj() As Byte = {}
                                                                ' These locals are declared inside the per-object
                                                                ' loop, so they start fresh for every entry handled
                                                                ' by the thread.
                                                                Dim tmpbFirst As Integer = -1
                                                                Dim tmpbN As Integer = -1
                                                                Dim prevStreamRefID As Integer = -1
                                                                Dim buffObjStreamHdr As String = ""
                                                                Dim buffObjStreamPos As Int64 = -1
                                                                Dim buffObjStreamBytes() As Byte = {}

                                                                ' Finds the file offset of the containing stream by
                                                                ' a linear scan of the cross-reference IDs.
                                                                For objIter As Integer = 0 To allObjIDs.Length - 1
                                                                    If allObjIDs(objIter) = objStreamRefs(I) Then
                                                                        buffObjStreamPos = allObjPos(objIter)
                                                                        Exit For
                                                                    End If
                                                                Next objIter

                                                                'only open a FILE and parse FOR EACH NEW OBJECT-STREAM (not each object)
                                                                If objStreamRefs(I) <> prevStreamRefID Then 'new objstream
                                                                    ' Passes the thread's current handle in; a different
                                                                    ' handle coming back replaces it so it is closed
                                                                    ' after the merge.
                                                                    Dim retOp As Long = threadedOp(X)
                                                                    buffObjStreamHdr = PDFreadFile_GetEntireObjectHeader(pdfFileName, buffObjStreamPos, False, opendocFileNumber, retOp)
                                                                    If retOp <> opendocFileNumber Then threadedOp(X) = retOp

                                                                    'get stream attributes
                                                                    Dim tmpb_Filt As String = PDFstr_GetResourceItemValue(buffObjStreamHdr, "/Filter")
                                                                    Dim tmpb_Parms As String = PDFstr_GetResourceItemValue(buffObjStreamHdr, "/DecodeParms")
                                                                    Dim tmpb_DP As String = PDFstr_GetResourceItemValue(buffObjStreamHdr, "/DP")
                                                                    If tmpb_Parms = "" And tmpb_DP <> "" Then tmpb_Parms = tmpb_DP

                                                                    Dim buffObjStreamBytesLen As Integer = -1
                                                                    tmpbFirst = CInt(Val(PDFstr_GetResourceItemValue(buffObjStreamHdr, "/First")))
                                                                    tmpbN = CInt(Val(PDFstr_GetResourceItemValue(buffObjStreamHdr, "/N")))
                                                                    Dim tmpbLength As String = PDFstr_GetResourceItemValue(buffObjStreamHdr, "/Length")
                                                                    ' An indirect /Length is resolved through the table
                                                                    ' merged after the first pass.
                                                                    If Right(tmpbLength, 2) = " R" Then
                                                                        Dim ref1_id As Integer : Dim ref1_Gen As UInt16
                                                                        PDFstr_ParseObjectRef(tmpbLength, ref1_id, ref1_Gen)
                                                                        Dim pdfObj As PDFobj_Object = FindObject_ByIDandGen(ref1_id, ref1_Gen)
                                                                        Dim tmpbLenv As PDFobj_Value = pdfObj
                                                                        tmpbLength = tmpbLenv.GetValue()
                                                                        buffObjStreamBytesLen = CInt(Val(tmpbLength))
                                                                    Else
                                                                        buffObjStreamBytesLen = CInt(Val(tmpbLength))
                                                                    End If
                                                                    'get bytes in objectstream
                                                                    Dim objStreamDict As PDFobj_Dict = Me.FindObject_ByIDandGen(objStreamRefs(I), 0)
                                                                    objStreamDict.GetStreamBytes_Decoded(buffObjStreamBytes)
                                                                    prevStreamRefID = objStreamRefs(I)

                                                                End If

                                                                'get bytes of object in object-stream
                                                                Dim objSubStr As String = PDFobjStream_ReadObject(buffObjStreamBytes, tmpbFirst, tmpbN, objStreamRefs_idx(I), False)

                                                                'see if uncompressed object is a dictionary or a value
                                                                Dim isDict As Boolean = PDFstr_IsDictionary(objSubStr)
                                                                ' As in the single-threaded opener, the object is
                                                                ' stored with the containing stream's offset, ID and
                                                                ' index, and hasStream is forced off.
                                                                If isDict = True Then
                                                                    Dim objSubTypev As String = PDFstr_GetResourceItemValue(objSubStr, "/Type", "")
                                                                    Dim DictVal As New PDFobj_Dict(Me, allObjIDs(I), allObjGens(I), pdfFileName, opendocFileNumber, buffObjStreamPos, objStreamRefs(I), objStreamRefs_idx(I), objSubStr)
                                                                    DictVal.objType = objSubTypev
                                                                    DictVal.hasStream = False

                                                                    ArrayPDFobjSORTED_AddItem(threadedList(X), 0, DictVal, True)
                                                                    DictVal.UnloadFromRAMifUnmodified()
                                                                Else
                                                                    Dim DictVal As New PDFobj_Value(Me, allObjIDs(I), allObjGens(I), pdfFileName, opendocFileNumber, buffObjStreamPos, objStreamRefs(I), objStreamRefs_idx(I), objSubStr)
                                                                    ArrayPDFobjSORTED_AddItem(threadedList(X), 0, DictVal, True)
                                                                    DictVal.UnloadFromRAMifUnmodified()
                                                                End If

                                                            End If
                                                        Next I

                                                    End Sub)

            'merge thread results and close extra file handles
            For X As Integer = 0 To numThreads - 1
                ' Sorted merge on the calling thread, after all workers have finished.
                ArrayPDFobjSORTED_AddRange(InternalObjects, 0, threadedList(X), False)
                ' Closes only the handles the workers opened themselves; the document's own handle
                ' stays open for later reads.
                If threadedOp(X) <> opendocFileNumber Then FileNum_Close(threadedOp(X))
            Next X

            'get owning info-dict and decrypt
            Dim objInfoDict As PDFobj_Dict = Nothing
            Dim objInfoGen As String = ""
            If xrefInfoID > 0 Then
                Dim pdfObj As PDFobj_Object = FindObject_ByIDandGen(xrefInfoID, xrefInfoGen)
                If IsNothing(pdfObj) = False Then
                    objInfo = pdfObj
                End If
            End If

            'get page-object list
            GetPageList(Me.docPageList, 0)

            Me.docIsOpening = False
            GC.Collect()
            Return True

        End Function

        ''' <summary>
        ''' Writes a PDF comment line: a line feed, then "%" and the text, then another line feed.
        ''' For example "abc" becomes the five bytes LF % a b c LF. A write failure surfaces as an
        ''' exception, never as False.
        ''' </summary>
        Private Function SaveAs_WriteComment(ByVal outStream As Stream, ByVal strComment As String) As Boolean
            Dim retSuccess As Boolean = True
            Dim tmps As String = vbLf + "%" + strComment + vbLf
            Dim tmpb(0) As Byte
            Dim tmpbx As Integer = 0
            PDFstr_ToBytes(tmps, tmpb, tmpbx)
            ' Writes the whole array, so the output length is whatever size PDFstr_ToBytes leaves
            ' tmpb.
            outStream.Write(tmpb, 0, tmpb.Length)
            Return retSuccess
        End Function

        ''' <summary>
        ''' Re-encodes image streams in place. For each stream dictionary it decodes the pixels,
        ''' optionally converts CMYK to RGB and rescales, then builds a JPEG candidate and a
        ''' Flate/RLE candidate. The smallest of the original and those candidates is kept, so only
        ''' images that get smaller are rewritten.
        ''' </summary>
        Public Function TEST_OptimizeImages(ByVal convertColorToJPG As Boolean, Optional ByVal convCMYKtoRGB As Boolean = True,
                                            Optional ByVal jpgQualityPct As Double = 100.0, Optional ByVal scalePct As Double = 100.0,
                                            Optional ByVal minWidth As Integer = 72, Optional ByVal minHeight As Integer = 72,
                                            Optional ByVal maxWidth As Integer = 3300, Optional ByVal maxHeight As Integer = 4400) As Boolean

            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    ' Both locks are held for the whole pass, so other locking methods in this
                    ' class wait until all images are done.
                    For I As Integer = 0 To InternalObjects.Count - 1
                        If InternalObjects.Values(I).prvInternalTypeEnum = PDFobjInternalType.Dict Then

                            Dim tmpDict As PDFobj_Dict = InternalObjects.Values(I)
                            ' Only dictionaries with a stream are examined. Image-specific keys
                            ' that are missing later drive the checks to 0 or "".
                            If tmpDict.hasStream = True Then

                                Dim imgIsUpdated As Boolean = False

                                'get image properties (if img jpeg or 1-bit or 8-bit)
                                Dim cSpace As String = tmpDict.GetPropValue("/ColorSpace", "", True, False)
                                Dim imgFilt As String = tmpDict.GetPropValue("/Filter", "", False, False)
                                Dim imgParm As String = ""
                                If imgFilt <> "" Then imgParm = tmpDict.GetPropValue("/DecodeParms", "", False, False)
                                Dim dpString As String = tmpDict.GetPropValue("/DP", "", True, False)
                                If dpString <> "" And imgParm = "" Then imgParm = dpString
                                ' A missing /BitsPerComponent gives 0, which passes the next check
                                ' just like 1 and 8 do.
                                Dim bitPixel As Integer = CInt(Val(tmpDict.GetPropValue("/BitsPerComponent", "", False, False)))
                                ' Skips depths such as 2, 4 or 16, which the decoding paths below
                                ' do not handle.
                                If bitPixel > 1 And bitPixel <> 8 Then Continue For 'skip images that are not 1,8-bit depth
                                Dim imgWidth As Integer = CInt(Val(tmpDict.GetPropValue("/Width", "", False, False)))
                                Dim imgHeight As Integer = CInt(Val(tmpDict.GetPropValue("/Height", "", False, False)))
                                ' Missing dimensions mean the stream is not a usable image.
                                If imgWidth = 0 OrElse imgHeight = 0 Then Continue For
                                ' The original encoded size is the baseline that any new encoding
                                ' must beat.
                                Dim imgLength As Integer = CInt(Val(tmpDict.GetPropValue("/Length", "", True, False)))

                                'decode image into bitmapsource object
                                Dim imgObj As BitmapSource = Nothing
                                Dim tmpImg2_Decode As String = tmpDict.GetPropValue("/Decode", "", False, False)
                                'SWITCH here between cspace/color types
                                Dim imgColorSpace As String = cSpace
                                Dim imgBitsPPix As Integer = bitPixel
                                Dim imgTrueWidth As Integer = imgWidth
                                Dim imgTrueHeight As Integer = imgHeight
                                Dim imgDecodeStr As String = tmpImg2_Decode

                                ' Without a colour space the stream is handled as 1 bit per pixel,
                                ' typically an image mask. Colour spaces other than the three
                                ' device spaces leave imgObj as Nothing, so no resize or JPEG
                                ' encoding happens for them.
                                If cSpace = "" Then
                                    imgObj = tmpDict.GetStreamBytes_AsBitmapImage()
                                    imgBitsPPix = 1
                                ElseIf cSpace = "/DeviceGray" Then
                                    imgObj = tmpDict.GetStreamBytes_AsBitmapImage()
                                    imgBitsPPix = 8
                                ElseIf cSpace = "/DeviceRGB" Then
                                    imgObj = tmpDict.GetStreamBytes_AsBitmapImage()
                                    imgBitsPPix = 24
                                ElseIf cSpace = "/DeviceCMYK" Then
                                    imgObj = tmpDict.GetStreamBytes_AsBitmapImage()
                                    ' Conversion changes the stored colour space to RGB and clears
                                    ' /Decode, which would be wrong for three components. It also
                                    ' marks the image as updated even when no resize follows.
                                    If convCMYKtoRGB = True Then
                                        imgObj = BitmapImage2BitmapImage_ChangeFormat(imgObj, PixelFormats.Rgb24)
                                        imgColorSpace = "/DeviceRGB" : imgBitsPPix = 24 : imgDecodeStr = "" : imgIsUpdated = True
                                    Else
                                        imgBitsPPix = 32
                                    End If
                                End If

                                ' Worked example with defaults and scalePct 100: a 5000x3000 image
                                ' is wider than 3300, so the height becomes CInt(3000*3300/5000) =
                                ' 1980 and the width 3300. 1980 is within 4400, and both sides
                                ' exceed 72, so the image is resampled to 3300x1980.
                                Dim newWidth As Integer = imgWidth
                                Dim newHeight As Integer = imgHeight

                                'resize image
                                If IsNothing(imgObj) = False AndAlso bitPixel >= 8 Then
                                    'new dimensions
                                    newWidth = CInt(imgWidth * (scalePct / 100.0)) : newHeight = CInt(imgHeight * (scalePct / 100.0))
                                    'check if new dimensions exceed max width/height
                                    If newWidth > maxWidth AndAlso maxWidth > 0 Then
                                        ' Height is scaled first using the old width, keeping the
                                        ' aspect ratio; the width then lands on maxWidth. A
                                        ' maximum of 0 or less turns the check off.
                                        newHeight = CInt(newHeight * (maxWidth / newWidth)) : newWidth = CInt(newWidth * (maxWidth / newWidth))
                                    End If
                                    ' Applied after the width clamp, so an image that is too tall
                                    ' is reduced further with the same ratio.
                                    If newHeight > maxHeight AndAlso maxHeight > 0 Then
                                        newWidth = CInt(newWidth * (maxHeight / newHeight)) : newHeight = CInt(newHeight * (maxHeight / newHeight))
                                    End If
                                    ' Both sides must be strictly above the minimums. Otherwise
                                    ' the image keeps its original size and the computed
                                    ' dimensions are discarded.
                                    If newWidth > minWidth AndAlso newHeight > minHeight Then
                                        Dim imgObjRecolored As BitmapSource = BitmapImage2BitmapImage_ReSample(imgObj, newWidth, newHeight)
                                        imgObj = imgObjRecolored : imgTrueWidth = newWidth : imgTrueHeight = newHeight 'reset new imgWidth and imgHeight values in stream dictionary
                                        imgIsUpdated = True 'flag image properties dictionary to be updated
                                    End If
                                End If

                                Dim imgJPEGbytes(0) As Byte : Dim imgEncdBytes(0) As Byte
                                Dim imgToJPEGLength As Integer = 0
                                Dim imgJPGStreamFilter As String = "" : Dim imgJPGDecodeParms As String = ""
                                Dim imgToJPEGObj As BitmapImage = Nothing
                                'output the imgObj to jpeg and reload as a new BitmapImage, so the original BitmapImage will be replaced with a JPEG version for the rest of this procedure
                                'this will more accurately test different sizes/qualitiesss/colors
                                If convertColorToJPG = True AndAlso imgBitsPPix >= 24 Then
                                    ' Only images of 24 bits per pixel or more get a JPEG
                                    ' candidate. The quality percentage is rounded to an integer.
                                    Dim jpegStream As MemoryStream = BitmapImage2JPEGbytes(imgObj, CInt(jpgQualityPct), 0)
                                    ReDim imgJPEGbytes(CInt(jpegStream.Length - 1))
                                    jpegStream.Position = 0 : jpegStream.Read(imgJPEGbytes, 0, imgJPEGbytes.Length) : jpegStream.Close() : jpegStream.Dispose()
                                    'get best filters and size
                                    PDFstream_GetBestImageCompressionFilter_Bytes(imgJPEGbytes, imgEncdBytes, imgObj.PixelWidth, imgObj.PixelHeight, imgBitsPPix,
                                                                                  True, False, imgJPGStreamFilter, imgJPGDecodeParms)
                                    ' The JPEG candidate is kept only when its encoded bytes are
                                    ' smaller than the original /Length. Otherwise imgToJPEGObj
                                    ' stays Nothing and JPEG is ruled out below.
                                    If imgEncdBytes.Length < imgLength Then
                                        imgToJPEGObj = BitmapImage_FromBytes(imgJPEGbytes, 0, False) : imgToJPEGLength = imgJPEGbytes.Length
                                    End If
                                End If

                                'pick which version of image setting to use
                                If imgIsUpdated = True OrElse IsNothing(imgToJPEGObj) = False Then 'try to reduce image size if sizing or recoloring were done
                                    'else, original image bytes will be used
                                    'get best image filters and size for PixelData (either Flate or RLE)
                                    Dim imgPixelBytes(0) As Byte : Dim imgPixelWidth As Integer : Dim imgPixelHeight As Integer
                                    ' Builds the raw pixel candidate from the current, possibly
                                    ' resized or recoloured, bitmap.
                                    BitmapImage2PixelBytes(imgObj, imgPixelBytes, imgPixelWidth)
                                    Dim imgPixByteCmp(0) As Byte
                                    Dim imgEncdBytesFilt As String = "" : Dim imgEncdBytesParms As String = ""
                                    ' The False flag asks for a non-JPEG filter.
                                    PDFstream_GetBestImageCompressionFilter_Bytes(imgPixelBytes, imgPixByteCmp, imgObj.PixelWidth, imgObj.PixelHeight, imgBitsPPix,
                                                                                  False, False, imgEncdBytesFilt, imgEncdBytesParms)
                                    ReDim imgPixelBytes(0) 'no longer needed

                                    'select setting that results in the smallest image
                                    Dim jpgLength As Integer = imgEncdBytes.Length : If IsNothing(imgToJPEGObj) OrElse jpgLength < 2 Then jpgLength = Int32.MaxValue
                                    ' The pixel candidate only competes when the image itself
                                    ' changed; for an unchanged image its length is set to
                                    ' MaxValue. Likewise, a missing or tiny JPEG gets MaxValue.
                                    Dim cmpLength As Integer = imgPixByteCmp.Length : If imgIsUpdated = False Then cmpLength = Int32.MaxValue
                                    ' Example: original 50000 bytes, JPEG 30000, pixel candidate
                                    ' MaxValue gives the JPEG. If the original were 20000, it is
                                    ' below both and the stream is left untouched.
                                    If imgLength < jpgLength AndAlso imgLength < cmpLength Then
                                        Continue For
                                    End If
                                    imgLength = imgLength 'NOT updated
                                    ' Strict comparison, so when both candidates have the same
                                    ' length the JPEG branch wins.
                                    If cmpLength < jpgLength Then
                                        'set values for uncompressed (PixBytes) image
                                        tmpDict.SetPropValue("/ColorSpace", imgColorSpace)
                                        tmpDict.SetPropValue("/Width", imgTrueWidth)
                                        tmpDict.SetPropValue("/Height", imgTrueHeight)
                                        tmpDict.SetPropValue("/Decode", imgDecodeStr)
                                        tmpDict.SetPropValue("/Filter", imgEncdBytesFilt)
                                        tmpDict.SetPropValue("/DecodeParms", imgEncdBytesParms)
                                        tmpDict.SetStreamBytes_Encoded(imgPixByteCmp, imgPixByteCmp.Length)
                                    Else 'set values for JPEG image
                                        ' An inverted /Decode array with one 1 0 pair for each of
                                        ' the four CMYK components is written for CMYK JPEGs.
                                        If imgColorSpace = "/DeviceCMYK" Then imgDecodeStr = "[1 0 1 0 1 0 1 0]" 'is CMYK, must invert colors
                                        tmpDict.SetPropValue("/ColorSpace", imgColorSpace)
                                        tmpDict.SetPropValue("/Width", imgTrueWidth)
                                        tmpDict.SetPropValue("/Height", imgTrueHeight)
                                        tmpDict.SetPropValue("/Decode", imgDecodeStr)
                                        tmpDict.SetPropValue("/Filter", imgJPGStreamFilter)
                                        tmpDict.SetPropValue("/DecodeParms", imgJPGDecodeParms)
                                        tmpDict.SetStreamBytes_Encoded(imgEncdBytes, imgEncdBytes.Length)
                                    End If
                                    ReDim imgEncdBytes(0) : ReDim imgPixByteCmp(0)

                                End If
                            End If
                        End If

                        ' Lets the UI message loop run between objects while the pass continues;
                        ' the locks stay held, so event handlers run while this thread owns them.
                        Application.DoEvents()

                    Next I
                End SyncLock
            End SyncLock
            ' Always True; skipped images are not reported.
            Return True
        End Function


        ''' <summary>
        ''' Creates one ToUnicode stream covering character codes &amp;H00 to &amp;HFF and points
        ''' the /ToUnicode key of every /Font object at it.
        ''' </summary>
        Public Function TEST_ApplyCharTranslation_EBCDIC() As Boolean

            ' The new object gets an unused ID with generation 0 and no backing file (name "" and
            ' handle -1), so it exists only in memory.
            Dim newObjID As Integer = GetNextAvailableID()
            Dim tstStr As String = PDFstr_BuildStream_ToUnicode_FromASCIItoEBCDIC(&H0, &HFF)
            Dim tstDictOut As String = ""
            Dim tstObj As New PDFobj_Dict(Me, newObjID, 0, "", -1, -1, -1, -1, tstDictOut)
            ' Added to the table before any font refers to it, so the references written below
            ' resolve.
            ArrayPDFobjSORTED_AddItem(Me.InternalObjects, 0, tstObj, False)
            tstObj.SetStreamBytes_Encoded(tstStr)

            'set font objects to use this new ToUnicode stream
            Dim fontObjs(0) As PDFobj_Object : Dim foundFontCnt As Integer = 0
            ' Fills fontObjs with every object of type /Font and sets foundFontCnt to how many
            ' were found.
            GetObjects_ByType("/Font", fontObjs, foundFontCnt)
            Dim fontDict As PDFobj_Dict = Nothing
            For fIDX As Integer = 0 To foundFontCnt - 1
                fontDict = fontObjs(fIDX)
                ' Writes an indirect reference such as "57 0 R", replacing any /ToUnicode the font
                ' already had.
                fontDict.SetPropValue("/ToUnicode", tstObj.objID & " " & tstObj.objGen & " R")
            Next fIDX

            Return True

        End Function


    End Class

End Module
