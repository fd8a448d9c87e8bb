Imports System.IO
Imports System.Text

Partial Public Module modPDFobj
    Partial Public Class PDFobj_Document
        Implements IDisposable

        Private Function SaveAs_WithObjStreams_WriteObjectsToObjStm(ByVal outStream As Stream, ByVal objStmID As Integer, ByRef objArray() As PDFobj_Object, Optional ByVal objArrayStartIdx As Integer = 0, Optional ByVal numItemsToWrite As Integer = -1, Optional ByRef retDict As String = "") As Boolean
            Dim ii As Integer
            Dim vals As New StringBuilder
            Dim N As Integer
            Dim Buff(0) As Byte
            Dim offset(objArray.Length) As Integer
            Dim linearOffset As Long
            Dim dictStr As New StringBuilder
            Dim dictLen As Integer
            Dim objContent As New StringBuilder
            Dim First As Integer
            Dim buffDict(0) As Byte
            Dim buffVals(0) As Byte
            Dim compFilter As String
            Dim buffCompressed(0) As Byte
            Dim compLen As Integer
            Dim objStr As String
            Dim objTerminatorStr As String
            Dim buffTerminator(0) As Byte
            Dim dict1 As PDFobj_Dict
            Dim val1 As PDFobj_Value

            ' A negative count takes objArray.Length items, which covers the array exactly only
            ' when objArrayStartIdx is 0.
            If numItemsToWrite < 0 Then numItemsToWrite = objArray.Length
            ' /N is taken from the whole array, so it matches the entries written only when all of
            ' objArray is written.
            N = objArray.Length

            ' Offsets are kept one greater than the byte position, so a value of 0 can never be
            ' taken for the start of the file. The xref writers subtract 1 again. For example, an
            ' object stream starting at byte 1200 is stored as 1201.
            linearOffset = outStream.Position + 1

            dictLen = 0
            For ii = objArrayStartIdx To objArrayStartIdx + numItemsToWrite - 1
                ' Each offset is relative to the start of the values part, which is the sum of the
                ' lengths of the contents before this object.
                dictStr.Append(CStr(objArray(ii).objID) & " " & CStr(dictLen) & " ")
                If objArray(ii).prvInternalTypeEnum = PDFobjInternalType.Dict Then
                    dict1 = DirectCast(objArray(ii), PDFobj_Dict)
                    objContent = dict1.BuildDictHeader_AsStringBuilder(False, Nothing)
                Else
                    val1 = DirectCast(objArray(ii), PDFobj_Value)
                    objContent = New StringBuilder(val1.GetValue)
                End If
                dictLen += objContent.Length
                vals.Append(objContent.ToString)

                ' Every packed object records the object stream's offset and ID, plus its position
                ' in this stream. That position is what the xref writes as the index.
                objArray(ii).PDFobj_SetStorageInfo(1, docDiskFileName, linearOffset, objStmID, CShort(ii - objArrayStartIdx))
            Next
            vals.Append(vbLf)

            ' At least one object must be written. With none, dictStr is empty and setting Length
            ' to -1 throws.
            dictStr.Length = dictStr.Length - 1 'remove last "space" delimiter that was added above
            dictStr.Append(vbLf)

            ' /First is the character length of the "ID offset" header. For objects 5 and 9 with
            ' contents of 8 and 12 characters, the header is "5 0 9 8" plus LF, so First is 8.
            First = dictStr.Length

            ReDim buffDict(0)
            PDFobjFunctions.PDFstr_ToBytes(dictStr.ToString, buffDict, 0)

            ReDim buffVals(0)
            PDFobjFunctions.PDFstr_ToBytes(vals.ToString, buffVals, 0)

            ReDim Buff(buffDict.Length + buffVals.Length - 1)
            Array.Copy(buffDict, 0, Buff, 0, buffDict.Length)
            Array.Copy(buffVals, 0, Buff, buffDict.Length, buffVals.Length)

            ReDim buffCompressed(0)
            compFilter = PDFobjFunctions.PDFstream_GetBestDataCompressionFilter_Bytes(Buff, buffCompressed, 0, "", "", False)

            If SaveOptions.EncryptionType > 0 Then
                Dim buffCryptResult(0) As Byte
                ' Encryption is applied after compression and keyed to the object stream's number
                ' with generation 0. objArray(0) must exist.
                objArray(0).objDocContainer.CryptBytes("", buffCompressed, buffCryptResult, objStmID, 0, objArray(0).objDocContainer.outputEncryptionInfo, True, True)
                buffCompressed = buffCryptResult
            End If

            objStr = CStr(objStmID) & " 0 obj" & vbLf & "<<" & compFilter & "/First " & CStr(First) & "/Length " & CStr(buffCompressed.Length) & "/N " & CStr(N) & "/Type/ObjStm>>" & "stream" & vbLf
            objTerminatorStr = vbLf & "endstream" & vbLf & "endobj" & vbLf
            ReDim buffTerminator(0)
            PDFobjFunctions.PDFstr_ToBytes(objStr, buffTerminator, 0)
            outStream.Write(buffTerminator, 0, buffTerminator.Length)

            outStream.Write(buffCompressed, 0, buffCompressed.Length)

            PDFobjFunctions.PDFstr_ToBytes(objTerminatorStr, buffTerminator, 0)
            outStream.Write(buffTerminator, 0, buffTerminator.Length)

            ' This drops the trailing "stream" plus LF (7 characters), leaving the header through
            ' ">>".
            retDict = Left(objStr, objStr.Length - 7)

            Return True
        End Function

        Private Function SaveAs_WithObjStreams(ByVal pdfFileName As String, ByVal timeOfSave As Date) As Boolean

            Dim i As Integer
            Dim BuffHeader() As Byte
            Dim BuffTrailer() As Byte
            Dim objID As Integer
            Dim Buff() As Byte
            Dim objTerminatorStr As String
            Dim compFilter As String
            Dim buffDecompressed() As Byte
            Dim objOffset As Long
            Dim buffCompressed() As Byte
            Dim objCompressedEncrypted() As Byte
            Dim objStr As String
            Dim binaryDetected As Boolean
            Dim removeNewlineStr As String
            Dim encryptObjStr As String
            Dim useBinary As Boolean
            Dim success As Boolean

            success = True
            useBinary = True

            Dim docFileNumber As Long
            Dim fs As FileStream = New FileStream(pdfFileName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
            Try

            ' Version is held in tenths. For example, 17 gives 1.7, and 13 gives 1.3, which is
            ' raised to 1.5.
            Dim headerVersion As Double = Me.SaveOptions.Version / 10
            If headerVersion < 1.5 Then headerVersion = 1.5
            fs.Position = 0
            fs.SetLength(0)
            Dim BuffHeader_str As String = ""
            ReDim BuffHeader(0)
            Dim BuffHeader_len As Integer = 0
            BuffHeader_str = PDFobjFunctions.PDFstr_BuildFileHeaderString(headerVersion.ToString(System.Globalization.CultureInfo.InvariantCulture), useBinary)
            PDFobjFunctions.PDFstr_ToBytes(BuffHeader_str, BuffHeader, BuffHeader_len)
            fs.Write(BuffHeader, 0, BuffHeader_len)


            ' fs was opened with FileShare.Read so this read-only handle on the same file can be
            ' opened while writing continues. Written objects are recorded against this handle.
            FileNum_OpenBINARY_ReadOnly(pdfFileName, docFileNumber, 0)
            'work out ObjID exceptions? this would allow objects inside streams on page level to be left alone
            '(without extracting to RAM) and thus would make saving faster and would also preserve original
            'compressed stream binary data exactly. NO because content streams have to be decompressed before
            'saving to remove comments.. only do this if there actually WERE cc/ccs present. pass from parse func?
            'we could also negotiate streams amongst the page's fonts (and also annots' appearance fonts).. 
            'pretty rare however to actually have individual streams there instead of proper objstms, so maybe
            'never mind for now.
            'also note that Acrobat by default may concatenate the form fields partial names.. this is why
            'we end up having so many full T dict entries

            Dim binaryVals As Boolean = True
            Dim binaryObjsCount As Integer = 0
            Dim binaryObjs As New List(Of PDFobj_Object)
            Dim obsoleteObjs As New List(Of PDFobj_Object)
            Dim obsoleteObjsCount As Integer = 0
            Dim linearOffset As Long = BuffHeader_len
            Dim current_objInternalType As PDFobjInternalType = PDFobjInternalType.Unknown

            Dim dict1 As PDFobj_Dict = Nothing
            Dim val1 As PDFobj_Value = Nothing
            Dim type1 As String = ""
            Dim objFirst As Integer
            Dim objPos As Long
            Dim objLen As Integer
            Dim linearOffsetNext As Long

            ' First pass. It writes the stream dictionaries whose /Length is an indirect reference
            ' ("... R") as top-level objects before everything else. The second pass recognises
            ' them by their new file number and skips them.
            For i = 0 To Me.InternalObjects.Count - 1
                If Not IsNothing(InternalObjects.Values(i)) Then
                    current_objInternalType = InternalObjects.Values(i).prvInternalTypeEnum

                    Select Case current_objInternalType
                        Case PDFobjInternalType.Dict
                            dict1 = DirectCast(InternalObjects.Values(i), PDFobj_Dict)
                            type1 = dict1.objType
                            If type1 <> "/ObjStm" AndAlso type1 <> "/Linearized" AndAlso type1 <> "/XRef" Then
                                Dim len1 As String = ""
                                If dict1.hasStream Then len1 = dict1.GetPropValue("/Length", "", False, False)
                                If Right(len1, 1) = "R" Then 'remainder of indirect objects that are needed as lengths
                                    linearOffset = fs.Position + 1
                                    'write previously modified objects
                                    If SaveOptions.RecompressAllObjects Then dict1.DecryptAndCompress()
                                    Dim excludeStream As Boolean = False
                                    If dict1 Is Me.outputEncryptionInfo.objEncryptDictObj Then excludeStream = True
                                    dict1.WriteToStream(fs, linearOffset, objLen, excludeStream)
                                    dict1.PDFobj_SetStorageInfo(docFileNumber, pdfFileName, linearOffset, -1, -1)
                                    dict1.UnloadStreamFromRAM(True, True)
                                    dict1.UnloadFromRAMifUnmodified()
                                End If
                            End If
                        Case Else
                            'do nothing
                    End Select
                End If
            Next

            For i = 0 To Me.InternalObjects.Count - 1
                If Not IsNothing(InternalObjects.Values(i)) AndAlso InternalObjects.Values(i).objID > 0 Then
                    current_objInternalType = InternalObjects.Values(i).prvInternalTypeEnum

                    Select Case current_objInternalType
                        Case PDFobjInternalType.Value
                            linearOffset = fs.Position + 1
                            val1 = DirectCast(InternalObjects.Values(i), PDFobj_Value)
                            If binaryVals Then
                                ' Values longer than 12 characters with generation 0 are packed into
                                ' object streams, and the others are written as top-level objects.
                                If Len(val1.GetValue) > 12 AndAlso val1.objGen = 0 Then
                                    binaryObjs.Add(InternalObjects.Values(i))
                                    binaryObjsCount += 1
                                    Continue For
                                End If
                            End If
                            val1.WriteToStream(fs, linearOffset, objLen)
                            val1.PDFobj_SetStorageInfo(docFileNumber, pdfFileName, linearOffset, -1, -1)
                            val1.UnloadFromRAMifUnmodified()
                        Case PDFobjInternalType.Dict
                            linearOffset = fs.Position + 1
                            dict1 = DirectCast(InternalObjects.Values(i), PDFobj_Dict)
                            type1 = dict1.objType
                            If type1 = "/ObjStm" OrElse type1 = "/Linearized" OrElse type1 = "/XRef" Then
                                'we dont want objstm, linearization and xref objects of an existing input file to interfere, the xref is created from scratch
                                dict1.UnloadFromRAMifUnmodified()
                                ' Deletion is deferred until after both loops, because removing
                                ' entries from the SortedList while indexing it by position would
                                ' shift the remaining items.
                                obsoleteObjs.Add(InternalObjects.Values(i))
                                obsoleteObjsCount += 1
                                Continue For
                            End If
                            If InternalObjects.Values(i).objID <> objCatalog_ID Then
                                If binaryVals Then
                                    ' The PDF format does not allow stream objects, objects with a
                                    ' nonzero generation, or the encryption dictionary inside an
                                    ' object stream, so only the remaining dictionaries are
                                    ' collected for packing. The catalog and /Page objects are
                                    ' also kept at top level.
                                    If dict1.objGen = 0 Then
                                        If Not dict1.hasStream Then
                                            If dict1.objType <> "/Page" Then
                                                If dict1 IsNot outputEncryptionInfo.objEncryptDictObj Then
                                                    binaryObjs.Add(InternalObjects.Values(i))
                                                    binaryObjsCount += 1
                                                    Continue For
                                                Else
                                                    'don't save encryption dict in binary objstm
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            Dim objOldLengthValue As String = ""
                            Dim objOldFileNum As Long = 0
                            ' objOldLengthValue starts as "R" so that anything stored in the new
                            ' file is skipped below.
                            dict1.GetFileInfo("", 0, objOldFileNum, 0, 0)
                            objOldLengthValue = "R"
                            If objOldFileNum <> docFileNumber Then
                                If Not dict1.hasStream Then
                                    objOldLengthValue = dict1.GetPropValue("/Length", "", False, False)
                                Else
                                    objOldLengthValue = ""
                                End If
                            End If

                            If dict1 Is outputEncryptionInfo.objEncryptDictObj Then objOldLengthValue = ""

                            ' Objects already written in the first pass carry docFileNumber as
                            ' their file, so they keep "R" here and are not written a second time.
                            ' The encryption dictionary is always written in this pass.
                            If Right(objOldLengthValue, 1) <> "R" Then 'remainder of indirect objects that are needed as lengths
                                'write previously modified objects
                                If SaveOptions.RecompressAllObjects Then dict1.DecryptAndCompress()
                                Dim excludeStream As Boolean = False
                                If dict1 Is outputEncryptionInfo.objEncryptDictObj Then excludeStream = True
                                dict1.WriteToStream(fs, linearOffset, objLen, excludeStream)
                                dict1.PDFobj_SetStorageInfo(docFileNumber, pdfFileName, linearOffset, -1, -1)
                            End If
                            ' Unloading happens whether or not the object was written in this
                            ' pass.
                            dict1.UnloadStreamFromRAM(True, True)
                            dict1.UnloadFromRAMifUnmodified()
                        Case Else
                            'do nothing
                    End Select
                Else
                    'what about setting the deleted object directly to "null" instead of deleting from list? this avoids shifting in list, but will also have to be removed when writing final xref.. maybe about the same..
                    'avoid dictionary and replace sorted list with regular list? but this is only to keep track of deleted objects, so there is probably no way to avoid this..

                    InternalObjects(InternalObjects.Keys(i)) = InternalObjects.Values(i)
                End If
            Next

            Dim numObjects As Integer = InternalObjects.Count

            If binaryVals AndAlso binaryObjsCount > 0 Then
                Dim linearOffset2 As Long = 0
                Dim numObjsInCurrentVals As Integer = 0
                Dim objIDArr(0) As Integer
                Dim objStmArrayIdx As Integer = 0
                Dim currentIdx As Integer = 0
                Dim dictStr As New StringBuilder
                Dim maxTotalObjBytesPerBinaryStm As Integer = 1000000
                Dim maxObjectsPerStm As Integer = 100
                Dim nextObjStmID As Integer
                numObjects = InternalObjects.Count
                Do
                    nextObjStmID = GetNextAvailableID()

                    linearOffset = fs.Position + 1
                    linearOffset2 = 0
                    numObjsInCurrentVals = 0
                    For ii As Integer = currentIdx To binaryObjsCount - 1
                        If binaryObjs(ii).prvInternalTypeEnum = PDFobjInternalType.Dict Then
                            dict1 = DirectCast(binaryObjs(ii), PDFobj_Dict)
                            dictStr = dict1.BuildDictHeader_AsStringBuilder(False, Nothing)
                        Else
                            val1 = DirectCast(binaryObjs(ii), PDFobj_Value)
                            dictStr = New StringBuilder(val1.GetValue)
                        End If
                        numObjsInCurrentVals += 1
                        linearOffset2 += dictStr.Length

                        ' Adding before checking means each batch takes at least one object, so
                        ' the Do loop always advances. This test ends a batch at 99 objects, which
                        ' keeps every object-stream index below 99 and within a 1-byte generation
                        ' field.
                        If numObjsInCurrentVals + 1 >= maxObjectsPerStm Then Exit For 'max 100 objects per objstm
                        ' The object that crosses the limit is already counted and stays in the
                        ' batch. A stream can therefore exceed 1,000,000 characters by up to one
                        ' object.
                        If linearOffset2 > maxTotalObjBytesPerBinaryStm Then Exit For 'max NN sizetotal of all objects in objstm
                    Next
                    Dim objArray(numObjsInCurrentVals - 1) As PDFobj_Object
                    For ii As Integer = currentIdx To currentIdx + numObjsInCurrentVals - 1
                        objArray(ii - currentIdx) = binaryObjs(ii)
                    Next

                    Dim objStm1 As PDFobj_Dict = New PDFobj_Dict(Me, nextObjStmID, 0, "", -1, -1, -1, -1, "")
                    objStm1.objType = "/ObjStm"
                    ' The object stream must be in InternalObjects so the xref writer finds it by
                    ' ID and gives it a type 1 entry.
                    ArrayPDFobjSORTED_AddItem(InternalObjects, numObjects, objStm1, False)
                    Dim retObjStr As String = ""
                    SaveAs_WithObjStreams_WriteObjectsToObjStm(fs, objStm1.objID, objArray, 0, -1, retObjStr)

                    ' The object stream is a top-level object, so it is stored with no containing
                    ' stream (-1, -1).
                    objStm1.PDFobj_SetStorageInfo(1, pdfFileName, linearOffset, -1, -1)

                    For ii As Integer = 0 To objArray.Length - 1
                        objArray(ii).UnloadFromRAMifUnmodified()
                    Next
                    objStm1.UnloadFromRAMifUnmodified()

                    If objStmArrayIdx < objIDArr.Length Then
                    Else
                        ReDim Preserve objIDArr(objStmArrayIdx + 100)
                    End If
                    objIDArr(objStmArrayIdx) = nextObjStmID

                    currentIdx += numObjsInCurrentVals

                    ' Stops once every collected object has been placed in some object stream.
                    If currentIdx > binaryObjsCount - 1 Then Exit Do
                Loop

                System.GC.Collect()
            End If

            ' Deleting the old /ObjStm, /Linearized and /XRef objects before the xref is built
            ' makes their IDs come out as free (type 0) entries.
            DeleteObjects_List(obsoleteObjs, obsoleteObjsCount)

            SaveAs_WithObjStreams_WriteXrefAndTrailer(fs, pdfFileName, timeOfSave, numObjects)
            Catch
                fs.Dispose()
                If docFileNumber > 0 Then FileNum_Close(docFileNumber)
                Throw
            End Try

            Dim finalFileLen As Long = fs.Length
            fs.Flush()
            fs.Close()
            fs.Dispose()
            fs = Nothing
            FileNum_Close(docFileNumber)
            FileNum_Close(Me.docDiskFileNumber)
            Me.docDiskFileNumber = 0
            ' The reopened file is encrypted with the output settings, so they become the input
            ' settings for later reads.
            inputDecryptioninfo = New DocEncryptionInfo(outputEncryptionInfo)

            FileNum_SetFileSize(Me.tempDiskFileNumber, 0)

            Dim retOpen As Boolean
            retOpen = FileNum_OpenBINARY_ReadOnly(pdfFileName, Me.docDiskFileNumber, 100000)
            Me.docDiskFileName = pdfFileName
            Me.docDiskFileSize = finalFileLen


            Dim objOffset2 As Long
            Dim objStmID2 As Integer
            Dim objStmIdx2 As Short
            ' Objects were recorded against docFileNumber (now closed) or file number 1. Each is
            ' moved to the reopened handle, keeping its offset and object-stream position.
            For ii As Integer = 0 To Me.InternalObjects.Count - 1
                InternalObjects.Values(ii).GetFileInfo("", objOffset2, 0, objStmID2, objStmIdx2)
                InternalObjects.Values(ii).PDFobj_SetStorageInfo(Me.docDiskFileNumber, pdfFileName, objOffset2, objStmID2, objStmIdx2)
            Next

            FreeMemory()

            Dim dbg As StringBuilder = Debug_GetObjectList()
            Dim str As String = dbg.ToString

            Return success
        End Function

        Public Sub Memory_AddObject(ByVal pdfObj As PDFobj_Object)
        End Sub

        Public Sub Memory_AddStream(ByVal pdfDict As PDFobj_Dict)
        End Sub

        Public Sub Memory_SetMemoryTarget(ByVal numBytes As Long)
            Mem_TargetBytes = numBytes
        End Sub

        Private Function SaveAs_WithObjStreams_WriteXrefAndTrailer(ByVal outStream As Stream, ByVal pdfFileName As String, ByVal timeOfSave As Date, Optional ByVal numObjectsInDoc As Integer = -1) As Boolean

            Dim i As Integer
            Dim numBytesForOffset_bytelen As Integer
            ' Type 2 entries store object stream IDs in the offset field, so the field must hold
            ' the larger of the file size and the highest ID. For example, a 70,000-byte file
            ' needs 3 bytes and a 50,000-byte file needs 2.
            Dim largestOffset As Long = outStream.Position
            Dim testhighestID As Integer = GetHighestID() + 2
            If testhighestID > largestOffset Then largestOffset = testhighestID
            numBytesForOffset_bytelen = 4 'default 4
            If largestOffset < 65536 Then 'If its under 64kb
                numBytesForOffset_bytelen = 2
            ElseIf largestOffset < 256.0# * 65536 Then 'If its under 16,777,216 (this is 16MB)
                numBytesForOffset_bytelen = 3
            ElseIf largestOffset < 65536.0# * 65536 Then 'If its under 4,294,967,296 (this is 4GB) - am taking this as the default for byte value of 4 (considering some padding)
                numBytesForOffset_bytelen = 4
            ElseIf largestOffset < 256.0# * 65536 * 65536 Then 'if its under 1,099,511,627,776 (1TB)
                'doubles are used in these limits because the products do not fit into an integer
                numBytesForOffset_bytelen = 5
            ElseIf largestOffset < 65536.0# * 65536 * 65536 Then 'if its under 281,474,976,710,656 (256TB, which is 2^48)
                numBytesForOffset_bytelen = 6
            ElseIf largestOffset < 256.0# * 65536 * 65536 * 65536 Then 'if its under 72,057,594,037,927,936 (65536TB/64PB), which is 2^56
                'let's hope noone has a 257pb file
                numBytesForOffset_bytelen = 7
            Else
                numBytesForOffset_bytelen = 8
                'beyond that, we need 8.... that is, max filesize of 2^64 which is 18,446,744PB (18exabytes)
            End If

            Dim numBytesForGen_bytelen As Integer
            Dim highGen As Integer = 0
            numBytesForGen_bytelen = 2
            ' The generation field also holds object-stream indexes, which stay below 99. One byte
            ' is therefore enough whenever no generation exceeds 254.
            For i = 0 To Me.InternalObjects.Count - 1
                If InternalObjects.Values(i).objGen > highGen Then
                    highGen = InternalObjects.Values(i).objGen
                    If highGen > 254 Then Exit For
                End If
            Next
            If highGen < 255 Then numBytesForGen_bytelen = 1

            Return SaveAs_WithObjStreams_WriteXrefAndTrailer_WithOffsetSizeAndGenSize(outStream, numBytesForOffset_bytelen, numBytesForGen_bytelen, pdfFileName, timeOfSave, numObjectsInDoc)
        End Function
        Private Function SaveAs_WithObjStreams_WriteXrefAndTrailer_WithOffsetSizeAndGenSize(ByVal outStream As Stream, ByVal numBytesForOffset As Integer, ByVal numBytesForGen As Integer, ByVal pdfFileName As String, ByVal timeOfSave As Date, Optional ByVal numObjectsInDoc As Integer = -1) As Boolean
            Dim align As Integer = GetLowestID()

            If numObjectsInDoc < 1 Then numObjectsInDoc = InternalObjects.Count

            Dim highestID As Integer = GetHighestID()
            Dim i As Integer
            Dim linearOffset As Long = outStream.Position
            Dim objID0Str As String = CStr(highestID + 1)

            Dim offsetAdd As Integer = 1
            ' One entry for object 0, one for each ID 1..highestID, and one for the xref stream
            ' itself, which takes ID highestID+1. For example, with W[1 2 1] and highestID 10 this
            ' is 12 entries of 4 bytes, 48 bytes in all.
            Dim xrefOffsetsArr(((highestID + 2) * (offsetAdd + numBytesForOffset + numBytesForGen)) - 1) As Byte
            Dim arrIdx As Integer = 0
            Dim tmpBytesOffset(numBytesForOffset - 1) As Byte
            Dim tmpBytesGen(1) As Byte

            xrefOffsetsArr(arrIdx) = 0 'free obj
            tmpBytesOffset = PDFobjFunctions.LONG_GetBytes(0, numBytesForOffset)
            Array.Reverse(tmpBytesOffset)
            Array.Copy(tmpBytesOffset, 0, xrefOffsetsArr, arrIdx + offsetAdd, numBytesForOffset)
            tmpBytesGen = PDFobjFunctions.USHORT_GetBytes(1, numBytesForGen)
            Array.Reverse(tmpBytesGen)
            Array.Copy(tmpBytesGen, 0, xrefOffsetsArr, arrIdx + offsetAdd + numBytesForOffset, numBytesForGen)
            arrIdx += offsetAdd + numBytesForOffset + numBytesForGen

            Dim crosstabGen As UInt16
            Dim crosstabOffset As Long
            Dim objStmID As Integer
            Dim objStmIdx As Short

            Dim pdfObj As PDFobj_Object = Nothing
            Dim objOffset As Long
            Dim objOffsetOld As Long
            For i = 1 To highestID
                pdfObj = ArrayPDFobjSORTED_FindItem(InternalObjects, i, -1)
                If Not IsNothing(pdfObj) Then
                    pdfObj.GetFileInfo("", crosstabOffset, -1, objStmID, objStmIdx)
                    crosstabGen = pdfObj.objGen
                    ' A type 2 entry puts the containing object stream's ID in the offset field
                    ' and the object's index inside that stream in the generation field.
                    If objStmID > 0 Then 'yes in objstm
                        xrefOffsetsArr(arrIdx) = 2
                        tmpBytesOffset = PDFobjFunctions.LONG_GetBytes(objStmID, numBytesForOffset)
                        Array.Reverse(tmpBytesOffset)
                        Array.Copy(tmpBytesOffset, 0, xrefOffsetsArr, arrIdx + offsetAdd, numBytesForOffset)
                        tmpBytesGen = PDFobjFunctions.USHORT_GetBytes(CUShort(objStmIdx), numBytesForGen)
                        Array.Reverse(tmpBytesGen)
                        Array.Copy(tmpBytesGen, 0, xrefOffsetsArr, arrIdx + offsetAdd + numBytesForOffset, numBytesForGen)
                    Else
                        xrefOffsetsArr(arrIdx) = 1
                        ' Subtracting 1 converts the stored one-based offset back to a byte
                        ' position.
                        tmpBytesOffset = PDFobjFunctions.LONG_GetBytes(crosstabOffset - 1, numBytesForOffset)
                        Array.Reverse(tmpBytesOffset)
                        Array.Copy(tmpBytesOffset, 0, xrefOffsetsArr, arrIdx + offsetAdd, numBytesForOffset)
                        tmpBytesGen = PDFobjFunctions.USHORT_GetBytes(crosstabGen, numBytesForGen)
                        Array.Reverse(tmpBytesGen)
                        Array.Copy(tmpBytesGen, 0, xrefOffsetsArr, arrIdx + offsetAdd + numBytesForOffset, numBytesForGen)
                    End If
                Else 'missing ID?
                    xrefOffsetsArr(arrIdx) = 0

                    tmpBytesOffset = PDFobjFunctions.LONG_GetBytes(0, numBytesForOffset)
                    Array.Reverse(tmpBytesOffset)
                    Array.Copy(tmpBytesOffset, 0, xrefOffsetsArr, arrIdx + offsetAdd, numBytesForOffset)
                    tmpBytesGen = PDFobjFunctions.USHORT_GetBytes(0, numBytesForGen)
                    Array.Reverse(tmpBytesGen)
                    Array.Copy(tmpBytesGen, 0, xrefOffsetsArr, arrIdx + offsetAdd + numBytesForOffset, numBytesForGen)
                End If
                arrIdx += offsetAdd + numBytesForOffset + numBytesForGen
            Next

            'record for the xref stream object itself, at the current stream position
            xrefOffsetsArr(arrIdx) = 1
            tmpBytesOffset = PDFobjFunctions.LONG_GetBytes(linearOffset, numBytesForOffset)
            Array.Reverse(tmpBytesOffset)
            Array.Copy(tmpBytesOffset, 0, xrefOffsetsArr, arrIdx + offsetAdd, numBytesForOffset)
            tmpBytesGen = PDFobjFunctions.USHORT_GetBytes(0, numBytesForGen)
            Array.Reverse(tmpBytesGen)
            Array.Copy(tmpBytesGen, 0, xrefOffsetsArr, arrIdx + offsetAdd + numBytesForOffset, numBytesForGen)
            arrIdx += offsetAdd + numBytesForOffset + numBytesForGen

            'flate encoding isnt really doing much for the xref stream... tested with every predictor value. no gain. maybe just use raw arr then as we avoid flate headers
            'in acrobat x, no flate, and full object numbers from 1 to N, results in less than 10kb (and a pdf grok index also confirms 9-11kb)

            'the w array is only larger than 1,1,2 when it saves 6 bytes on the offset gen bytes. our trailer is larger by
            '6bytes when we can write an incremental save trailer, and 12+ if we have to write a new one with all entries.
            'so we will always see the largest saving when able to write an incremental trailer when going via W arr
            'however, with W arr we incur deflate header overhead on each level
            'if we dont use W arr, we only incur compression on a larger trailer - and only when its going to be larger 
            'on the fat side.. in incremental saves there is NO deflate overhead. on full saves considerably less deflate overhead save Ns
            'In fact, compression should be less than 4 bytes yielding zero difference
            'the W arr surely incurs more compression costs when it working with close to even numbers in bytes, entropy sets in
            'With no W arr, there is a 6 to 12 byte compression cost on the trailer each time.. which is only saved when doing a new trailer
            'Therefore we should ask: 
            '   will the trailer be smaller, the same size, or larger. And accordingly

            'If generation numbers NEVER go above zero, then we can jump to [1 NUMBYTES1 1] in necessary cases
            'This is rare but could happen if the xref stream object is incremented only. eg. when adding digital signature

            ReDim Preserve xrefOffsetsArr(arrIdx - 1) 'delete unneded members
            Dim xDictEncr(0) As Byte
            Dim objStmFilter As String = PDFobjFunctions.PDFstream_GetBestDataCompressionFilter_Bytes(xrefOffsetsArr, xDictEncr, offsetAdd + numBytesForOffset + numBytesForGen, "", "", True)
            Dim ObjStmLen As Integer = xDictEncr.Length

            ' Size and Index cover IDs 0 through highestID+1, so they include the xref stream's
            ' own ID. For example, highestID 10 gives "11 0 obj" and /Size 12.
            Dim highestPossibleID As Integer = highestID + 2
            Dim DocID_Str1 As String = ""
            Dim DocID_Str2 As String = ""
            PDFobjFunctions.PDFstr_BuildIDstrings(pdfFileName, timeOfSave, DocID_Str1, DocID_Str2, "")
            Dim encryptTrailerStr As String = ""
            If Me.SaveOptions.EncryptionType > 0 Then
                encryptTrailerStr = "/Encrypt " & Me.outputEncryptionInfo.objEncryptDictObj.objRefStr & " R"
            End If

            Dim xrefStmObjDict1 As String = ""
            If IsNothing(Me.objInfo) Then
                ' /Info is written only when an Info dictionary exists; the two branches otherwise
                ' build the same dictionary.
                xrefStmObjDict1 = objID0Str & " 0 obj" & vbLf & "<</Type/XRef/Index[0 " & CStr(highestPossibleID) & "]/Size " & CStr(highestPossibleID) & "/Root " & CStr(Me.objCatalog_ID) & " " & CStr(CUInt(Me.objCatalog_Gen)) & " R/Length " & CStr(ObjStmLen) & "/W[" & CStr(offsetAdd) & " " & CStr(numBytesForOffset) & " " & CStr(numBytesForGen) & "]" & objStmFilter & "/ID[<" & DocID_Str1 & "><" & DocID_Str2 & ">]" & encryptTrailerStr & ">>" & "stream" & vbLf
            Else
                xrefStmObjDict1 = objID0Str & " 0 obj" & vbLf & "<</Type/XRef/Index[0 " & CStr(highestPossibleID) & "]/Size " & CStr(highestPossibleID) & "/Info " & CStr(Me.objInfo.objID) & " " & CStr(CUInt(Me.objInfo.objGen)) & " R/Root " & CStr(Me.objCatalog_ID) & " " & CStr(CUInt(Me.objCatalog_Gen)) & " R/Length " & CStr(ObjStmLen) & "/W[" & CStr(offsetAdd) & " " & CStr(numBytesForOffset) & " " & CStr(numBytesForGen) & "]" & objStmFilter & "/ID[<" & DocID_Str1 & "><" & DocID_Str2 & ">]" & encryptTrailerStr & ">>" & "stream" & vbLf
            End If
            ' startxref gives the byte position where the xref stream object starts. This is the
            ' stream position taken before anything was written here.
            Dim xrefStmObjDictTerminatorStr As String = vbLf & "endstream" & vbLf & "endobj" & vbLf & "startxref" & vbLf & CStr(linearOffset) & vbLf & "%%EOF" & vbLf

            'ok directly write the xref stream obj and trailer start:
            Dim buffBytes(0) As Byte
            Dim strLenSkip As Integer

            strLenSkip = -1
            PDFobjFunctions.PDFstr_ToBytes(xrefStmObjDict1, buffBytes, strLenSkip)
            outStream.Write(buffBytes, 0, buffBytes.Length)

            buffBytes = xDictEncr
            outStream.Write(buffBytes, 0, buffBytes.Length)

            strLenSkip = -1
            PDFobjFunctions.PDFstr_ToBytes(xrefStmObjDictTerminatorStr, buffBytes, strLenSkip)
            outStream.Write(buffBytes, 0, buffBytes.Length)

            Return True
        End Function


        Private Function SaveAs_NoObjStreams_WriteXrefAndTrailer(ByVal outStream As Stream, ByVal pdfFileName As String, ByVal timeOfSave As Date) As Boolean

            Dim i As Integer
            Dim objID As Integer = GetLowestID()
            Dim highestID As Integer = GetHighestID()
            Dim xrefLinearOffset As Long = outStream.Length + 1
            Dim lenXrefStr, objOffsetSingleLine As String
            ' The count on this line must equal the entries that follow: one for object 0 plus one
            ' for each of IDs 1..highestID.
            lenXrefStr = "xref" & vbLf & "0 " & CStr(highestID + 1) & vbLf
            Dim buffBytes(0) As Byte

            Dim strLenSkip As Integer = 0
            PDFobjFunctions.PDFstr_ToBytes(lenXrefStr, buffBytes, strLenSkip)
            outStream.Write(buffBytes, 0, buffBytes.Length)
            Dim crosstabNumEntries As Integer = 0
            Dim crosstabOffsets As New StringBuilder
            ' A classic xref entry must be exactly 20 bytes: 10 offset digits, a space, 5
            ' generation digits, a space, the type letter and CRLF.
            crosstabOffsets.Append(Format(0, "0000000000") & " " & Format(0, "00000") & " f" & vbCrLf)
            crosstabNumEntries += 1
            Dim crosstabOffsetBytes As Integer 'default raw xref stream from pdf generators default is 4
            Dim crosstabOffset As Long = 0
            Dim crosstabGen As UInt16
            Dim pdfObj As PDFobj_Object = Nothing
            For i = 1 To highestID
                'get obj
                pdfObj = ArrayPDFobjSORTED_FindItem(InternalObjects, CInt(i), -1)

                If IsNothing(pdfObj) Then
                    crosstabOffsets.Append(Format(0, "0000000000") & " " & Format(0, "00000") & " f" & vbCrLf)
                Else
                    pdfObj.GetFileInfo("", crosstabOffset, -1, -1, -1)
                    crosstabGen = pdfObj.objGen
                    ' Every object present gets an "n" entry with its top-level offset.
                    ' Object-stream membership is not read here.
                    crosstabOffsets.Append(Format(crosstabOffset - 1, "0000000000") & " " & Format(crosstabGen, "00000") & " n" & vbCrLf)
                End If
                crosstabNumEntries += 1
            Next

            objOffsetSingleLine = crosstabOffsets.ToString
            strLenSkip = 0
            PDFobjFunctions.PDFstr_ToBytes(objOffsetSingleLine, buffBytes, strLenSkip)
            outStream.Write(buffBytes, 0, buffBytes.Length)

            Dim sigObjID, rootObjID As Integer
            sigObjID = Me.InternalObjects.Count
            rootObjID = Me.objCatalog_ID
            Dim rootGen As Integer = Me.objCatalog_Gen

            sigObjID += 1
            ' After this step xrefLinearOffset is the stream length taken before "xref" was
            ' written, which is where startxref must point.
            xrefLinearOffset -= 1

            Dim DocID_Str1 As String = ""
            Dim DocID_Str2 As String = ""
            PDFobjFunctions.PDFstr_BuildIDstrings(pdfFileName, timeOfSave, DocID_Str1, DocID_Str2, "")
            Dim encryptTrailerStr As String = ""
            If Me.SaveOptions.EncryptionType > 0 Then
                encryptTrailerStr = "/Encrypt " & Me.outputEncryptionInfo.objEncryptDictObj.objRefStr & " R"
            End If

            Dim infoTrailerStr As String = ""
            If Not IsNothing(Me.objInfo) Then
                infoTrailerStr = "/Info " & CStr(Me.objInfo.objID) & " " & CStr(CUInt(Me.objInfo.objGen)) & " R"
            End If

            lenXrefStr = ""
            ' /Size equals the number of entries written, highestID+1.
            lenXrefStr &= "trailer <</Size " & CStr(crosstabNumEntries) & infoTrailerStr & "/Root " & CStr(rootObjID) & " " & CStr(rootGen) & " R /ID[<" & DocID_Str1 & "><" & DocID_Str2 & ">]" & encryptTrailerStr & " >>" & vbLf
            lenXrefStr &= vbLf
            lenXrefStr &= "startxref" & vbLf
            lenXrefStr &= CStr(xrefLinearOffset) & vbLf
            lenXrefStr &= "%%EOF" & vbLf

            strLenSkip = 0
            PDFobjFunctions.PDFstr_ToBytes(lenXrefStr, buffBytes, strLenSkip)
            outStream.Write(buffBytes, 0, buffBytes.Length)

            Return True
        End Function

        Public Sub Close()

            If Not IsNothing(docPageList) Then docPageList.Clear()

            ' Handles are closed only when one is open. The fields are reset either way, so a
            ' second Close does no further closing.
            If docDiskFileNumber > 0 Then FileNum_Close(docDiskFileNumber)
            docDiskFileNumber = 0
            docDiskFileName = ""

            If tempDiskFileNumber > 0 Then FileNum_Close(tempDiskFileNumber)
            tempDiskFileNumber = 0
            File_Delete(tempDiskFileName)
            tempDiskFileName = ""

            inputPDFversion = 1.5

            objCatalog_ID = 0
            objCatalog_Gen = 0
            objInfo = Nothing

            inputDecryptioninfo = New DocEncryptionInfo(PDFencryptionType.None)

            InternalObjects.Clear()
            numEditedObjectsInRAM = 0

        End Sub

        Private Sub GetTempFileInfo(ByRef retFName As String, ByRef retFNum As Long)
            retFName = ""
            retFNum = 0

            ' Locks are taken in the order InternalObjects, then ReservedObjIDs. Other code that
            ' holds both should use the same order.
            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    Dim i As Integer
                    Dim qFName As String = ""
                    Dim qFOff As Long
                    Dim qFNum As Long
                    For i = 0 To Me.InternalObjects.Count - 1
                        If Not IsNothing(InternalObjects.Values(i)) Then
                            InternalObjects.Values(i).GetFileInfo(qFName, qFOff, qFNum, -1, -1)
                            ' Matches the first object with an offset of -1 or stored outside the
                            ' document file, and with an open file number. If none matches, "" and
                            ' 0 are returned.
                            If qFOff = -1 OrElse qFName <> docDiskFileName Then
                                If qFNum > 0 Then
                                    retFName = qFName
                                    retFNum = qFNum
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End SyncLock
            End SyncLock
        End Sub
    End Class

End Module
