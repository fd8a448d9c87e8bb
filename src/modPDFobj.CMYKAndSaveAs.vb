' Converts a document's colors to CMYK, prunes unreachable objects, moves edited objects to the
' temporary disk file, and writes the whole document to a new PDF file. TEST_RGBtoCMYK rewrites
' DeviceRGB image streams as Cmyk32 pixels and turns RGB color operators in Form XObject content
' into k and K. RemoveUnusedObjects keeps only what the catalog or info dictionary reaches. SaveAs
' builds the file ID and encryption setup, then passes the write to a routine picked by the save
' version; SaveAs_NoObjStreams writes every object and then points the object table at the new
' file. Each method that takes both locks takes InternalObjects first and ReservedObjIDs second.
Partial Public Module modPDFobj
    Partial Public Class PDFobj_Document
        Implements IDisposable

        '--- options for saving

        '--- cross-reference table (stores locations in file of objects)

        '--- dictionary of all active object ids in the file. ID are added when written to file and freed when deleted

        '--- "root" object of document, used for determining objects useful to important document contents

        '--- page list

        '--- document's source file

        '--- temporary file for storing objects 

        '--- is the document saving objects to a file, or no?
        '....this is important so that it doesn't unload objects from RAM unexpectedly
        '....................stupid one-threaded system


        Public Function TEST_RGBtoCMYK() As Boolean
            ' Both locks are held for the whole conversion, in the same order as the other methods
            ' here, so the object table can't change while it is walked by index.
            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    Dim p As Integer

                    '----------------------------------------------------------------
                    '----------------------------------------------------------------
                    '--- turn RGB color spaces into CMYK
                    For p = 0 To InternalObjects.Count - 1
                        ' Only dictionary objects can carry a stream, so value objects are
                        ' skipped.
                        If InternalObjects.Values(p).prvInternalTypeEnum = PDFobjInternalType.Dict Then
                            Dim objx As PDFobj_Dict
                            objx = InternalObjects.Values(p)
                            '
                            If objx.hasStream Then
                                Dim cs As String
                                ' Passing True is the same form RemoveUnusedObjects uses to turn
                                ' an indirect /Length into its target value, so an indirect
                                ' /ColorSpace is compared by the value it points to. The
                                ' comparison is exact, so indexed, ICC-based and other spaces are
                                ' left alone.
                                cs = objx.GetPropValue("/ColorSpace", "", True)
                                If cs = "/DeviceRGB" Then
                                    Dim bmpsrc As System.Windows.Media.Imaging.BitmapSource
                                    ' A stream that can't be decoded into a bitmap comes back as
                                    ' Nothing, and that object is left unchanged.
                                    bmpsrc = objx.GetStreamBytes_AsBitmapImage()
                                    If Not IsNothing(bmpsrc) Then
                                        Dim bmp As System.Windows.Media.Imaging.BitmapSource
                                        Dim RGBbytes() As Byte
                                        Dim w As Integer
                                        '
                                        bmp = BitmapImage2BitmapImage_ChangeFormat(bmpsrc, System.Windows.Media.PixelFormats.Cmyk32)
                                        '
                                        ReDim RGBbytes(0)
                                        ' Despite its name, RGBbytes receives the Cmyk32 pixels,
                                        ' which take four bytes per pixel with one byte per ink.
                                        BitmapImage2PixelBytes(bmp, RGBbytes, w)
                                        '
                                        '--- deflate the resulting stream
                                        Dim sfilter As String
                                        Dim sParms As String
                                        Dim CompressedBytes() As Byte
                                        '
                                        ReDim CompressedBytes(0)
                                        sfilter = ""
                                        sParms = ""
                                        ' The 32 is the bits per pixel of Cmyk32. sfilter and
                                        ' sParms come back holding the chosen filter and its
                                        ' parameters, which are written into the dictionary just
                                        ' below so that they match the compressed bytes.
                                        PDFstream_GetBestImageCompressionFilter_Bytes(RGBbytes, CompressedBytes, bmp.PixelWidth, bmp.PixelHeight, 32, False, False, sfilter, sParms)
                                        '
                                        objx.SetPropValue("/ColorSpace", "/DeviceCMYK")
                                        objx.SetPropValue("/Filter", sfilter)
                                        objx.SetPropValue("/DecodeParms", sParms)
                                        ' Cmyk32 holds 4 channels of 8 bits each, hence 8 bits per
                                        ' component whatever the source depth was.
                                        objx.SetPropValue("/BitsPerComponent", "8")
                                        ' The bytes are already compressed with sfilter, so they
                                        ' are stored as encoded data instead of being run through
                                        ' a filter again.
                                        objx.SetStreamBytes_Encoded(CompressedBytes, CompressedBytes.Length)
                                    End If
                                End If

                            End If
                        End If

                    Next


                    '--------------------------------------------------------------
                    '--------------------------------------------------------------
                    '----- change RGB page content to CMYK
                    Dim XOBJ As Generic.List(Of PDFobj_Page)
                    Dim XObjPgCount As Integer
                    Dim r As Integer
                    Dim objp As PDFobj_Page
                    ' One converter serves every color operand in every form.
                    Dim cv As New ColorConverter_RGBxCMYK


                    ' A second pass over the same objects handles Form XObjects, whose content
                    ' streams hold drawing operators instead of pixels.
                    For p = 0 To InternalObjects.Count - 1
                        If InternalObjects.Values(p).prvInternalTypeEnum = PDFobjInternalType.Dict Then
                            Dim objx As PDFobj_Dict
                            objx = InternalObjects.Values(p)
                            '
                            If objx.hasStream Then
                                If objx.objType = "/XObject" Then
                                    If objx.GetPropValue("/Subtype") = "/Form" Then
                                        Dim c As PDFobj_PageContent
                                        Dim RGBcs As String
                                        Dim CMYKcs As String
                                        Dim bChanged As Boolean
                                        '
                                        c = objx.GetStreamBytes_Decoded_AsPageContents
                                        '
                                        RGBcs = ""
                                        ' CMYKcs holds the current nonstroking color space, set by
                                        ' the lowercase operators, and RGBcs holds the stroking
                                        ' one, set by the uppercase operators. Both start empty,
                                        ' so an sc or SC met before any space is set is not
                                        ' converted.
                                        CMYKcs = ""
                                        bChanged = False
                                        For r = 0 To c.Commands.Count - 1
                                            Dim cc As PDFobj_PageContent.PageContent_BasicCommand
                                            cc = Nothing
                                            '
                                            If TypeOf c.Commands(r) Is PDFobj_PageContent.PageContent_BasicCommand Then
                                                cc = c.Commands(r)
                                                '
                                                Select Case cc.cmdOperator
                                                    Case "cs"
                                                        ' The single operand of cs and CS is the color space
                                                        ' name, for example /DeviceRGB.
                                                        CMYKcs = cc.cmdParams(0)
                                                    Case "CS"
                                                        RGBcs = cc.cmdParams(0)
                                                    ' g, G, k and K set their color space implicitly, so
                                                    ' the tracked space is updated even though no name
                                                    ' appears in the command.
                                                    Case "g" : CMYKcs = "/DeviceGray"
                                                    Case "G" : RGBcs = "/DeviceGray"
                                                    Case "k" : CMYKcs = "/DeviceCMYK"
                                                    Case "K" : RGBcs = "/DeviceCMYK"
                                                    ' After scn or SCN the space is recorded as
                                                    ' /DeviceN, so a later sc or SC in this stream is
                                                    ' not treated as RGB.
                                                    Case "scn" : CMYKcs = "/DeviceN"
                                                    Case "SCN" : RGBcs = "/DeviceN"
                                                    Case "sc", "SC"
                                                        ' sc and SC are converted only when the matching
                                                        ' tracked space is DeviceRGB. UCase makes the test
                                                        ' accept any letter case of the name.
                                                        If (cc.cmdOperator = "sc" AndAlso UCase(CMYKcs) = "/DEVICERGB") _
                                                        OrElse (cc.cmdOperator = "SC" AndAlso UCase(RGBcs) = "/DEVICERGB") Then
                                                            Dim r1 As Double
                                                            Dim g1 As Double
                                                            Dim b1 As Double
                                                            Dim c1 As Integer
                                                            Dim m1 As Integer
                                                            Dim y1 As Integer
                                                            Dim k1 As Integer
                                                            ' Val reads the leading number of the operand, so
                                                            ' "0.5" gives 0.5 and an operand that isn't numeric
                                                            ' gives 0.
                                                            r1 = Val(cc.cmdParams(0))
                                                            g1 = Val(cc.cmdParams(1))
                                                            b1 = Val(cc.cmdParams(2))
                                                            '
                                                            cv.RGB_GetCMYK(r1, g1, b1, c1, m1, y1, k1)
                                                            ' The three RGB operands are replaced by the four
                                                            ' CMYK values, which are Integers and so are written
                                                            ' without a decimal point.
                                                            cc.cmdParams.Clear()
                                                            cc.cmdParams.Add(c1)
                                                            cc.cmdParams.Add(m1)
                                                            cc.cmdParams.Add(y1)
                                                            cc.cmdParams.Add(k1)
                                                            '
                                                            ' Four operands need a CMYK space, so sc becomes k and SC becomes K, as for rg and RG.
                                                            cc.cmdOperator = If(cc.cmdOperator = "sc", "k", "K")
                                                            ' cmdRaw is rebuilt to match the new operator and
                                                            ' operands. For values 0, 100, 100 and 0 on an sc,
                                                            ' it becomes "0 100 100 0 k".
                                                            cc.cmdRaw = CStr(c1) + " " + CStr(m1) + " " + CStr(y1) + " " + CStr(k1) + " " + cc.cmdOperator
                                                        End If
                                                    ' rg and RG always take three DeviceRGB operands, so
                                                    ' they are converted with no check on the tracked
                                                    ' space.
                                                    Case "rg", "RG"
                                                        Dim src As String
                                                        Dim dest As String
                                                        Dim r1 As Double
                                                        Dim g1 As Double
                                                        Dim b1 As Double
                                                        Dim c1 As Integer
                                                        Dim m As Integer
                                                        Dim y1 As Integer
                                                        Dim k1 As Integer
                                                        dest = ""
                                                        If cc.cmdOperator = "rg" Then
                                                            dest = "k"
                                                            ' Recording /DeviceRGB here means that a later sc in
                                                            ' the same stream is also converted to k.
                                                            CMYKcs = "/DeviceRGB"
                                                        ElseIf cc.cmdOperator = "RG" Then
                                                            dest = "K"
                                                            RGBcs = "/DeviceRGB"
                                                        End If
                                                        r1 = Val(cc.cmdParams(0))
                                                        g1 = Val(cc.cmdParams(1))
                                                        b1 = Val(cc.cmdParams(2))
                                                        '
                                                        cv.RGB_GetCMYK(r1, g1, b1, c1, m, y1, k1)
                                                        cc.cmdParams.Clear()
                                                        cc.cmdParams.Add(c1)
                                                        cc.cmdParams.Add(m)
                                                        cc.cmdParams.Add(y1)
                                                        cc.cmdParams.Add(k1)
                                                        '
                                                        cc.cmdRaw = CStr(c1) + " " + CStr(m) + " " + CStr(y1) + " " + CStr(k1) + " " + dest
                                                        cc.cmdOperator = dest
                                                        '
                                                        bChanged = True
                                                    Case Else
                                                End Select
                                            End If
                                        Next r

                                        '-------------------------------
                                        '--- save page contents
                                        If bChanged Then
                                            ' The parsed command list is stored back as the
                                            ' stream's decoded content, and only when bChanged is
                                            ' set.
                                            objx.SetStreamBytes_Decoded(c)
                                        End If
                                    End If
                                End If
                            End If
                            '
                        End If
                    Next p
                    '--- set the page contents for each page
                    Dim tmpPageList As New Generic.List(Of PDFobj_Page)
                    Dim tmppagecount As Integer
                    Dim ptmp As PDFobj_Page
                    ptmp = Nothing
                    ' GetPageList fills tmpPageList with the document's pages and returns their
                    ' number in tmppagecount, which bounds the loop below.
                    GetPageList(tmpPageList, tmppagecount)
                    For p = 0 To tmppagecount - 1
                        ptmp = tmpPageList(p)
                        Dim sb As Text.StringBuilder

                        ' The page's content streams are joined into one text so they can be
                        ' parsed as a single command list.
                        sb = ptmp.GetAllContentsCombined()
                        Dim c As PDFobj_PageContent
                        Dim q As Integer
                        '
                        c = PDFobj_PageContent.FromContentsString(sb.ToString, Me)
                        For q = 0 To c.Commands.Count - 1
                            If TypeOf c.Commands(q) Is PDFobj_PageContent.PageContent_BasicCommand Then
                            ElseIf TypeOf c.Commands(q) Is PDFobj_PageContent.PageContent_InlineImage Then
                            End If
                        Next q
                    Next p

                End SyncLock
            End SyncLock
            ' True is returned on every path that reaches this line.
            Return True
        End Function

        ''' <summary>
        ''' Deletes every object that can't be reached from the catalog or the document info
        ''' dictionary, and returns how many were deleted across all passes.
        ''' </summary>
        Public Function RemoveUnusedObjects() As Integer
            ' cnt starts at 0 and gains each pass's deletion count.
            Dim cnt As Integer
            Dim i As Integer
            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    '-------------------------------------
                    '--- Step one: clear references to all non-existant objects
                    Dim o As PDFobj_Dict
                    Dim v As String
                    For i = 0 To InternalObjects.Count - 1
                        If InternalObjects.Values(i).prvInternalTypeEnum = PDFobjInternalType.Dict Then
                            o = CType(InternalObjects.Values(i), PDFobj_Dict)
                            If o.hasStream = True Then
                                ' A stream whose /Length is indirect, such as "12 0 R", has it
                                ' replaced by the resolved number. The length object is then no
                                ' longer referenced, so the sweep below can delete it without
                                ' leaving the stream pointing at a missing object.
                                v = o.GetPropValue("/Length", "0")
                                If Right(v, 2) = " R" Then
                                    v = o.GetPropValue("/Length", "0", True)
                                    o.SetPropValue("/Length", v)
                                    ' The dictionary is flagged as edited so the direct /Length is
                                    ' written out on the next save.
                                    o.MarkObjectAsEdited()
                                End If
                            End If
                        End If
                    Next i


                    '------------------------------
                    '--- look for objects which are not referenced (directly or indirectly) by the catalog or the document info dict
                    Dim ListOfUsedObjects As SortedList(Of String, PDFobj_Object)
                    Dim numOfUsedObjects As Integer
                    Dim fojcount As Integer

                    ' The list is kept sorted so that ArrayPDFobjSORTED_FindItem can look up each
                    ' object by ID and generation during the sweep.
                    ListOfUsedObjects = New SortedList(Of String, PDFobj_Object)
                    numOfUsedObjects = 0
                    ' Passes repeat until one deletes nothing, so any deletion costs at least one
                    ' extra pass. For example, a first pass that deletes 5 objects and a second
                    ' that deletes 0 give a result of 5.
                    Do
                        '--- reset the list of used objects
                        ListOfUsedObjects.Clear()
                        numOfUsedObjects = 0
                        '
                        '--- get catalog object and add it to the list
                        If objCatalog_ID <> 0 Then
                            Dim objCat As PDFobj_Object
                            objCat = FindObject_ByIDandGen(objCatalog_ID, objCatalog_Gen)
                            ArrayPDFobjSORTED_AddItem(ListOfUsedObjects, numOfUsedObjects, objCat)
                            '
                            '--- get list of all objects referenced by the catalog (directly and indirectly) and add each to the list
                            Dim CatReqObjs As New generic.List(Of PDFobj_Object)
                            Dim catReqObjCount As Integer
                            objCat.GetRequiredObjects(CatReqObjs, catReqObjCount, True)
                            For i = 0 To CatReqObjs.Count - 1
                                ArrayPDFobjSORTED_AddItem(ListOfUsedObjects, numOfUsedObjects, CatReqObjs(i))
                            Next i
                        End If
                        '
                        '--- get document info dictionary and add to list
                        If IsNothing(objInfo) = False Then
                            ArrayPDFobjSORTED_AddItem(ListOfUsedObjects, numOfUsedObjects, objInfo)
                            '
                            '--- get list of all objects referenced by the docinfo (directly and indirectly) and add each to the list
                            Dim InfoReqObjs As New generic.List(Of PDFobj_Object)
                            Dim infoReqObjCount As Integer
                            objInfo.GetRequiredObjects(InfoReqObjs, infoReqObjCount, True)
                            For i = 0 To InfoReqObjs.Count - 1
                                ArrayPDFobjSORTED_AddItem(ListOfUsedObjects, numOfUsedObjects, InfoReqObjs(i))
                            Next i
                        End If
                        '
                        '--- iterate through the list of all objects
                        fojcount = 0
                        ' Counting down keeps the indexes not yet visited valid if a deletion
                        ' removes entries from InternalObjects.
                        For i = InternalObjects.Count - 1 To 0 Step -1
                            '
                            '--- attempt find of object
                            Dim f As PDFobj_Object
                            f = ArrayPDFobjSORTED_FindItem(ListOfUsedObjects, InternalObjects.Values(i).objID, InternalObjects.Values(i).objGen)
                            '
                            '--- delete object if not needed
                            If IsNothing(f) Then
                                ' Object streams are not reached from the catalog, but other
                                ' objects can be stored inside them (see the object stream ID in
                                ' each object's storage info), so they are never deleted here.
                                If InternalObjects.Values(i).objType <> "/ObjStm" Then
                                    InternalObjects.Values(i).DeleteObject()
                                    fojcount += 1
                                End If
                            End If
                        Next i
                        '
                        cnt += fojcount
                        '--- if no objects were removed, then finished
                        If fojcount = 0 Then Exit Do
                    Loop
                End SyncLock
            End SyncLock
            '
            Return cnt
        End Function


        ''' <summary>
        ''' Writes the objects that have no stored location to the temporary disk file so they can
        ''' be reloaded from there, and always returns True.
        ''' </summary>
        Protected friend Function SaveEditedObjectsToTempFile() As Boolean
            Dim tmpFileNum As Long
            Dim tmpFileName As String
            Dim tmpFileSize As Long
            Dim tmpFileDeleteName As String
            Dim tmpFileDeleteNumber As Long
            '
            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    '------------------------------------------------------
                    '--- get current size of temp file
                    tmpFileNum = tempDiskFileNumber
                    tmpFileName = tempDiskFileName
                    tmpFileSize = FileNum_GetFileSize(tmpFileNum)
                    tmpFileDeleteName = ""
                    tmpFileDeleteNumber = -1
                    ' The limit is 9,000,000,000 bytes, which is why the size is a Long. Past it,
                    ' a new temporary file becomes current before anything is written, and the old
                    ' one is kept open until the objects that still live in it have been copied
                    ' out.
                    If tmpFileSize > 9000000000 Then
                        '----- if over 9 gigabytes, then create a new temp file and delete (do after writing objects to a new temp file)
                        tmpFileDeleteName = tempDiskFileName
                        tmpFileDeleteNumber = tempDiskFileNumber
                        '
                        Dim tmpFileName2 As String
                        Dim tmpFileNum2 As Long
                        tmpFileName2 = TempFile_GetTempFile()
                        FileNum_OpenBINARY(tmpFileName2, tmpFileNum2)
                        '
                        tempDiskFileNumber = tmpFileNum2
                        tempDiskFileName = tmpFileName2
                        tmpFileNum = tmpFileNum2
                        tmpFileName = tmpFileName2
                    End If


                    '------------------------------------------------------
                    '--- get file path of source document
                    Dim oFileName As String
                    Dim oStartOffset As Long
                    Dim oLength As Long
                    Dim oType As PDFobjInternalType
                    Dim dictTmp As PDFobj_Dict
                    Dim valTmp As PDFobj_Value
                    oFileName = ""
                    oStartOffset = 0
                    oLength = 0
                    oType = PDFobjInternalType.Unknown
                    dictTmp = Nothing
                    valTmp = Nothing

                    Dim i As Integer
                    Dim oStartOffsetInDestFile As Integer
                    Dim tmpFileOffset As Long

                    ''--- start getting saved offsets near the end of file
                    tmpFileOffset = FileNum_GetFileSize(tmpFileNum) + 1
                    FileNum_SetCurrentOffset(tmpFileNum, tmpFileOffset)
                    '
                    '--- go through list of objects and write
                    For i = InternalObjects.Count - 1 To 0 Step -1
                        If IsNothing(InternalObjects.Values(i)) = False Then
                            '
                            '--- if object's current location is the temp file, then rewrite in case it was modified
                            Dim obx As PDFobj_Object
                            Dim y1 As Integer
                            Dim y2 As Short
                            obx = InternalObjects.Values(i)
                            y1 = -1
                            y2 = -1
                            obx.GetFileInfo(oFileName, oStartOffset, oLength, y1, y2)
                            ' And binds tighter than Or here. An offset of -1 marks an object with
                            ' no stored location. During a rollover, every object not stored in
                            ' the source document, which means every object in the old temporary
                            ' file, is copied as well.
                            If oStartOffset = -1 _
                            Or (oFileName <> docDiskFileName _
                            And tmpFileDeleteName <> "") Then
                                '
                                '--- write to temp file
                                SaveObjectToTempFile(InternalObjects.Values(i), oStartOffsetInDestFile)
                                '
                                '--- if all objects saved, and user canceled paging, then exit for
                                If numEditedObjectsInRAM < 1 AndAlso tmpFileDeleteName = "" Then
                                    Exit For
                                End If
                            End If
                        End If
                    Next i
                    '
                    If numEditedObjectsInRAM > 0 Then
                        Dim x As PDFobj_Object
                        Dim df As Integer
                        Dim ob As Long
                        df = 0
                        For i = InternalObjects.Count - 1 To 0 Step -1
                            x = InternalObjects.Values(i)
                            Dim fn As String
                            Dim [of] As Long
                            Dim y1 As Integer
                            Dim y2 As Short
                            fn = ""
                            [of] = -1
                            y1 = -1
                            y2 = -1
                            x.GetFileInfo(fn, ob, [of], y1, y2)
                            If ob = -1 Then df += 1
                        Next i
                    End If
                    '
                    '--- delete the old temp file
                    If tmpFileDeleteName <> "" Then
                        ' The old temporary file is closed and deleted only after all of its
                        ' objects have been copied to the new one.
                        FileNum_Close(tmpFileDeleteNumber)
                        File_Delete(tmpFileDeleteName)
                    End If

                End SyncLock
            End SyncLock

            GC.Collect()

            Return True
        End Function


        ''' <summary>
        ''' Writes the whole document to pdfFileName. On success, the document afterwards reads its
        ''' objects from that file.
        ''' </summary>
        Public Function SaveAs(ByVal pdfFileName As String) As Boolean
            '------------------------------------------------
            '--- if the source file name and dest file name are the same, then save as a terrporary name and then rename
            If UCase(pdfFileName) = UCase(docDiskFileName) Then
                Dim newFileName As String
                Dim r As Boolean
                '
                newFileName = pdfFileName + "." + CStr(Now.Ticks()) + ".tmp"
                ' The recursive call has a different target name, so it takes the normal path
                ' below and does not recurse again.
                r = SaveAs(newFileName)
                If r = False Then
                    Return False
                Else
                    ' Any exception returns False and leaves the .tmp file on disk. The document
                    ' reads from the .tmp file now, so that handle is closed before the move and
                    ' the file that holds the document is reopened and named afterwards.
                    Try
                        FileNum_Close(Me.docDiskFileNumber)
                        ' File.Move throws when the destination exists, so the old file is deleted
                        ' first.
                        System.IO.File.Delete(pdfFileName)
                        System.IO.File.Move(newFileName, pdfFileName)
                        ' The Finally block runs after the Return. It reopens newFileName, which
                        ' is the final name when the move succeeded and still the .tmp name when
                        ' it failed.
                        newFileName = pdfFileName
                        Return True
                    Catch ex As Exception
                        Return False
                    Finally
                        FileNum_OpenBINARY_ReadOnly(newFileName, Me.docDiskFileNumber, 100000)
                        Me.docDiskFileName = newFileName
                        Dim objOffset As Long, objStmID As Integer, objStmIdx As Short
                        For ii As Integer = 0 To Me.InternalObjects.Count - 1
                            ' Each object keeps its offset and its place in an object stream; only
                            ' the file handle and the file name are changed.
                            InternalObjects.Values(ii).GetFileInfo("", objOffset, 0, objStmID, objStmIdx)
                            InternalObjects.Values(ii).PDFobj_SetStorageInfo(Me.docDiskFileNumber, newFileName, objOffset, objStmID, objStmIdx)
                        Next
                    End Try
                End If
            End If

            Dim bResult As Boolean
            bResult = False
            '
            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    Dim strFileID As String
                    Dim tsNow As Date
                    Dim strEncDict As String

                    '------------------------------------------------------------
                    '------------------------------------------------------------
                    '------------------------------------------------------------
                    '--- get document's ID
                    tsNow = Now
                    strFileID = ""
                    ' The file ID is built from the target name and the time of the save. Both the
                    ' encryption setup and the written file receive this same timestamp.
                    PDFstr_BuildIDstrings(pdfFileName, tsNow, "", "", strFileID)
                    '
                    '--- set up the document's encryption options
                    '   (get save options, get password, get dictionary (don't save to dictionary object until just before saving) )
                    Me.outputEncryptionInfo = New DocEncryptionInfo(Me, Me.SaveOptions.EncryptionType, Me.SaveOptions.EncryptionPassword, strFileID)
                    If Me.IsInputEncrypted() _
                    OrElse Me.SaveOptions.EncryptionPassword <> "" Then
                        ' With an encrypted input or a password on the output, every stream is
                        ' decrypted and recompressed during the write instead of having its stored
                        ' bytes copied. The flag remains set in SaveOptions after this save.
                        SaveOptions.RecompressAllObjects = True
                    End If

                    '--- create an ecrypted object ID for the encrypt dictionary
                    strEncDict = ""
                    ' A positive EncryptionType adds a new encrypt dictionary object, with a fresh
                    ' ID and generation 0, to the object table. The writers recognize it by
                    ' reference and pass True for bIsEncDict.
                    If Me.SaveOptions.EncryptionType > 0 Then
                        Dim newID As Integer
                        Dim objTmp As PDFobj_Dict
                        newID = Me.GetNextAvailableID()
                        strEncDict = outputEncryptionInfo.GetEncryptionObjDictStr(newID, 0, False)
                        objTmp = New PDFobj_Dict(Me, newID, 0, "", -1, -1, -1, -1, strEncDict)
                        ArrayPDFobjSORTED_AddItem(Me.InternalObjects, 0, objTmp)
                        Me.outputEncryptionInfo.objEncryptDictObj = objTmp
                    End If

                    '------------------------------------------------------------
                    '------------------------------------------------------------
                    '------------------------------------------------------------
                    '--- re-balance the page list just before saving
                    SetPageList_BalancedTree(docPageList)

                    '
                    Dim ver As Boolean
                    Dim saveVersion As Double
                    ver = True
                    ' Version is stored as ten times the version number, so 15 gives 1.5. Object
                    ' streams first appear in PDF 1.5, so 1.5 and above use the writer with object
                    ' streams.
                    saveVersion = CInt(Me.SaveOptions.Version) / 10
                    '
                    Me.docIsSaving = True
                    If saveVersion >= 1.5 Then
                        bResult = SaveAs_WithObjStreams(pdfFileName, tsNow)
                    Else
                        bResult = SaveAs_NoObjStreams(pdfFileName, tsNow)
                    End If
                    Me.docIsSaving = False
                End SyncLock
            End SyncLock
            Return bResult
        End Function

        ''' <summary>
        ''' Writes the document without object streams: a header, then every object, then the xref
        ''' table and trailer. Afterwards every object is pointed at the new file.
        ''' </summary>
        Private Function SaveAs_NoObjStreams(ByVal pdfFileName As String, ByVal timeOfSave As Date) As Boolean
            Dim saveAsCopy As Boolean
            Dim bWriteSuccess As Boolean
            Dim fs As IO.FileStream
            Dim outputVersionNumAsDouble As Double
            '
            saveAsCopy = True
            bWriteSuccess = True
            '
            Dim oldStreamNum As Long
            Dim p As Integer
            Dim endLength As Long
            ' FileMode.Create creates the file or truncates an existing one. FileShare.Read allows
            ' the same file to be opened read-only below while it is being written.
            fs = New IO.FileStream(pdfFileName, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.Read)
            Try

            '--- get version
            outputVersionNumAsDouble = CInt(Me.SaveOptions.Version) / 10
            ' Versions below 1.4 are raised to 1.4; for example, a Version of 12 is written as
            ' 1.4.
            If outputVersionNumAsDouble < 1.4 Then outputVersionNumAsDouble = 1.4
            '
            fs.Position = 0
            fs.SetLength(0)


            '--- write header
            Dim strHeader As String = ""
            Dim headerBytes(0) As Byte
            Dim headerSize As Integer
            headerSize = 0
            '
            strHeader = PDFstr_BuildFileHeaderString(outputVersionNumAsDouble.ToString(System.Globalization.CultureInfo.InvariantCulture), saveAsCopy)
            PDFstr_ToBytes(strHeader, headerBytes, headerSize)
            fs.Write(headerBytes, 0, headerSize)


            '--- set up the input file as a stream
            oldStreamNum = 0
            ' The output file is opened read-only so that objects written below can be pointed at
            ' it and dropped from RAM, then reloaded from it when needed.
            FileNum_OpenBINARY_ReadOnly(pdfFileName, oldStreamNum, 0)


            '--- write out all objects and page nodes
            Dim tmpListObjstm As New Generic.List(Of PDFobj_Object)
            Dim tmpListObjstmCount As Integer
            tmpListObjstmCount = 0
            Dim pp As Long  'dummy: current position in fs
            pp = headerSize
            Dim [cType] As PDFobjInternalType = PDFobjInternalType.Unknown
            Dim cObjDict As PDFobj_Dict = Nothing
            Dim cType2 As String = ""
            Dim cObjVal As PDFobj_Value = Nothing
            Dim bx As Integer 'dummy index to use when siaving objects
            '
            Dim startLength As Long
            '
            For p = 0 To InternalObjects.Count - 1
                If IsNothing(InternalObjects.Values(p)) = False Then
                    [cType] = InternalObjects.Values(p).prvInternalTypeEnum
                    If [cType] = PDFobjInternalType.Dict Then
                        '
                        cObjDict = InternalObjects.Values(p)
                        cType2 = cObjDict.objType
                        If cType2 = "/ObjStm" Then
                            '
                        ElseIf cType2 = "/XRef" Then
                            '
                        ElseIf cType2 = "/Linearized" Then
                            '
                            '--- ignore object (will be re-saved when table is rewritten
                            '... it will be removed from InternalDocument.Values table when the table is rewritten
                        Else
                            '
                            '--- save objects whose stream length is an indirect object now
                            Dim lenObjNum As String
                            lenObjNum = ""
                            If cObjDict.hasStream Then
                                lenObjNum = cObjDict.GetPropValue("/Length")
                            End If
                            ' An indirect length looks like "12 0 R", so its last character is
                            ' "R".
                            If Right(lenObjNum, 1) = "R" Then
                                '
                                startLength = fs.Position + 1
                                '
                                If SaveOptions.RecompressAllObjects Then
                                    cObjDict.DecryptAndCompress()
                                End If
                                Dim bIsEncDict As Boolean
                                bIsEncDict = False
                                ' The test compares references, so only the encrypt dictionary
                                ' added in SaveAs is flagged.
                                If cObjDict Is outputEncryptionInfo.objEncryptDictObj Then
                                    bIsEncDict = True
                                End If
                                cObjDict.WriteToStream(fs, startLength, bx, bIsEncDict)
                                ' Once the object is written, it is re-pointed at its offset in
                                ' the new file, so the two unload calls can drop its RAM copy. The
                                ' temporary handle set here is replaced after the file is
                                ' reopened.
                                cObjDict.PDFobj_SetStorageInfo(oldStreamNum, pdfFileName, startLength, -1, -1)
                                cObjDict.UnloadStreamFromRAM(True, True)
                                cObjDict.UnloadFromRAMifUnmodified()
                            End If
                        End If
                        '
                    End If
                End If
            Next p
            '
            For p = 0 To InternalObjects.Count - 1
                If IsNothing(InternalObjects.Values(p)) = False Then
                    [cType] = InternalObjects.Values(p).prvInternalTypeEnum
                    Select Case [cType]
                        Case PDFobjInternalType.Value
                            startLength = fs.Position + 1
                            cObjVal = InternalObjects.Values(p)
                            cObjVal.WriteToStream(fs, startLength, bx)
                            cObjVal.PDFobj_SetStorageInfo(oldStreamNum, pdfFileName, startLength, -1, -1)
                            cObjVal.UnloadFromRAMifUnmodified()
                        Case PDFobjInternalType.Dict
                            startLength = fs.Position + 1
                            cObjDict = InternalObjects.Values(p)
                            cType2 = cObjDict.objType
                            ' Object streams, cross-reference streams and linearization
                            ' dictionaries are not written. They are collected here and deleted
                            ' once both passes are finished.
                            If cType2 = "/ObjStm" _
                            OrElse cType2 = "/XRef" _
                            OrElse cType2 = "/Linearized" Then
                                cObjDict.UnloadFromRAMifUnmodified()
                                tmpListObjstm.Add(InternalObjects.Values(p))
                                tmpListObjstmCount += 1
                            Else
                                '
                                '--- if stream length is in indirect object, then skip objects for later
                                Dim lenObjNum As String
                                lenObjNum = ""
                                If cObjDict.hasStream Then
                                    lenObjNum = cObjDict.GetPropValue("/Length")
                                End If
                                If Right(lenObjNum, 1) = "R" Then
                                    '--- don't get or save objects that contain an indirect reference to the length object
                                Else
                                    If cObjDict.hasStream Then
                                        If SaveOptions.RecompressAllObjects Then
                                            cObjDict.DecryptAndCompress()
                                        End If
                                    End If
                                    Dim bIsEncDict As Boolean
                                    bIsEncDict = False
                                    If cObjDict Is outputEncryptionInfo.objEncryptDictObj Then
                                        bIsEncDict = True
                                    End If
                                    cObjDict.WriteToStream(fs, startLength, bx, bIsEncDict)
                                    cObjDict.PDFobj_SetStorageInfo(oldStreamNum, pdfFileName, startLength, -1, -1)
                                    cObjDict.UnloadStreamFromRAM(True, True)
                                    cObjDict.UnloadFromRAMifUnmodified()
                                End If
                            End If
                    End Select
                End If
            Next p

            '--- remove the object streams, cross-reference streams and linearization dictionaries
            DeleteObjects_List(tmpListObjstm, tmpListObjstmCount)
            ' endLength is taken before the xref table and trailer are appended, and it later
            ' becomes docDiskFileSize.
            endLength = fs.Length
            SaveAs_NoObjStreams_WriteXrefAndTrailer(fs, pdfFileName, timeOfSave)
            Catch
                fs.Dispose()
                If oldStreamNum > 0 Then FileNum_Close(oldStreamNum)
                Throw
            End Try


            '======================================================
            '======================================================
            '--- close streams
            fs.Flush()
            fs.Close()
            fs.Dispose()
            fs = Nothing
            FileNum_Close(oldStreamNum)
            '
            '--- unload document from RAM
            FileNum_Close(Me.docDiskFileNumber)
            Me.docDiskFileNumber = Nothing
            Me.inputDecryptioninfo = New DocEncryptionInfo(PDFencryptionType.None)
            ' The temporary file is emptied because the objects written above now have offsets in
            ' the new file instead.
            FileNum_SetFileSize(Me.tempDiskFileNumber, 0)
            Dim bOpenResult As Boolean
            ' The saved file becomes the document's source, opened read-only.
            bOpenResult = FileNum_OpenBINARY_ReadOnly(pdfFileName, Me.docDiskFileNumber, 100000)
            Me.docDiskFileName = pdfFileName
            Me.docDiskFileSize = endLength
            '
            '--------------------------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------------------------
            '--- re-assign file to newly saved file
            Dim nObjOffset As Long
            '
            For p = 0 To InternalObjects.Count - 1
                '
                '--- get object info
                Dim x As PDFobj_Object
                Dim rsx As String
                Dim rx As Long
                Dim szx As Integer
                Dim cgx As Short
                x = InternalObjects.Values(p)
                rsx = ""
                rx = 0
                ' The argument order is name, offset, length, object stream ID, then index within
                ' the stream.
                x.GetFileInfo(rsx, nObjOffset, rx, szx, cgx)
                '
                InternalObjects.Values(p).PDFobj_SetStorageInfo(docDiskFileNumber, pdfFileName, nObjOffset, szx, cgx)
            Next p
            '
            '--- unload edited objects and streams
            FreeMemory()

            ' bWriteSuccess is never cleared, so this returns True whenever no exception was
            ' thrown.
            Return bWriteSuccess

        End Function

    End Class

End Module
