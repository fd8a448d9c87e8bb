Imports System.Security.Cryptography
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports Microsoft.Office.Interop.Word

Partial Public Module modPDFobj

#Region "PDF Read Entire Doc Into Objects"

    Partial Public Class PDFobj_Document

        ''' <summary>
        ''' Fills the five arrays with only type 1 and type 2 records, with objCount equal to their
        ''' number. Returns False when /W has fewer than three widths, a negative width, or a total
        ''' width of zero.
        ''' </summary>
        Private Function PDFreadFile_GetXrefInfo_FromStreamBytes(ByRef xrefStreamBytes() As Byte, paramSize As String, paramIndex As String, paramW As String,
                                                                 ByRef objIDarray() As Integer,
                                                                 ByRef objGenArray() As UShort,
                                                                 ByRef objOffsetArray() As Long,
                                                                 ByRef streamContainerObjID() As Integer,
                                                                 ByRef streamContainerObjIndex() As Short,
                                                                 ByRef objCount As Integer) As Boolean
            'here we want to get a list of all offsets that are > 0
            ' from the xref we need to decode 3 values for each record
            ' they are: type, offset, gennum.
            '   But entries in the Xref Stream are compressed with PNG, therefore the offset needs to be
            '   computed from two prior values from the prior record in the xref stream plus the 'Predictor'
            ' instead of delim of 'F' or 'N' for non-null or null records
            '        these come from the /W /Index and /Size properites of the xref stream dictionary
            'The types indicate whether the record is to an offset in the file or an offset inside another stream
            'if type=0, this is a free record. Ignore it since starting from latest trailers and Xrefs,
            '           but keep in mind to ignore older objects that are now marked as free.
            'if type=1, offset is a byte offset in the file, and gennum is for the object
            'if type=2, then the objID is stored in another stream(shortform), offset is the objID of the
            '           stream that will contain the object, and the gennum is the objIndex to use (in full form)
            '           these items will need to be parsed out when loading objects in the array after everything
            '           has been loaded.
            'other types need to be ignored for now since may not be publically documented for use and may change
            '   in the future.  Maybe later scan for stream objects
            'NOTE: lots of validation is not done here for simplicity, so assume file is formatted correctly
            'W gives a sequence of numbers, the first n0 is the width(in bytes) of the type field,
            '   n1 is the width of the offset field, and n2 is the width of the generation field

            Dim i As Integer
            '   parse out all the W values, the Size, the Index, etc.
            paramW = Replace(paramW, "[", "")
            paramW = Replace(paramW, "]", "")
            Dim paramWarr() As String = Split(Trim(paramW), " ")
            If paramWarr.Length < 3 Then Return False
            Dim typeW As Integer = Val(paramWarr(0))
            Dim typeOffset As Integer = Val(paramWarr(1))
            Dim typeGen As Integer = Val(paramWarr(2))
            If typeW < 0 OrElse typeOffset < 0 OrElse typeGen < 0 Then Return False
            ' Summed as Long, so adding three widths cannot overflow before the zero check.
            Dim totalWidthL As Long = CLng(typeW) + typeOffset + typeGen
            If totalWidthL <= 0 Then Return False
            'a record wider than the stream itself cannot be read, so no larger buffer is needed
            Dim totalWidth As Integer = CInt(Math.Min(totalWidthL, CLng(xrefStreamBytes.Length) + 1))

            paramIndex = Replace(paramIndex, "[", "")
            paramIndex = Replace(paramIndex, "]", "")
            Dim paramIndexArr() As String = Split(Trim(paramIndex), " ")

            Dim Size As Integer = Val(Trim(paramSize))
            Dim idxNum As Integer = 0   'next index number to use
            If paramIndex <> "" Then
                idxNum = Val(paramIndexArr(0))
            End If
            'read the byte array into the objects(start at index and proceed forward each 'totalWidth'
            '   as specified in the W parameters

            'Read each cross reference line to get object type, offset and generation.

            Dim wPartVal As ULong
            Dim ofPartVal As ULong
            Dim gnPartVal As ULong

            Dim oneLineBytes() As Byte
            ReDim oneLineBytes(totalWidth - 1)
            Dim objCtr As Integer
            Dim objLoaded As Integer

            ' /Index holds start/count pairs. For example, [0 5 10 3] gives two pairs.
            Dim numObjPairs As Integer = paramIndexArr.Count \ 2
            Dim idxPair As Integer = 0

            ' Without /Index, the records cover IDs from idxNum up to Size - 1.
            Dim nextNumElems As Integer = Size - idxNum
            If paramIndexArr.Count > 1 Then
                nextNumElems = Val(paramIndexArr(idxPair * 2 + 1))
                idxNum = Val(paramIndexArr(0))
            Else
                'if can't find the /Index use beginning as idNum and /Size as the number of elements
            End If
            'if 'index' is present, then array is certain series of pairs
            'validate that the entire array was accounted for
            Dim totElems As Double = 0
            Dim wtH As Integer
            Dim totcopyOffset As Integer
            ' Adds up the count of every pair. For example, [0 5 10 3] gives 8 records.
            If paramIndexArr.Length > 1 Then
                For wtH = 0 To paramIndexArr.Length - 2 Step 2
                    totElems += Val(paramIndexArr(wtH + 1))
                Next
            Else
                totElems = CDbl(Size) - idxNum
            End If
            'only as many records as the stream actually holds can be read
            Dim availableRecords As Integer = xrefStreamBytes.Length \ totalWidth
            ' Example: with W [1 2 1] each record is 4 bytes, so a 20 byte stream can hold at most
            ' 5 records, whatever /Index or /Size claim.
            If totElems > availableRecords Then totElems = availableRecords
            If totElems < 0 Then totElems = 0
            Dim recordCount As Integer = CInt(Math.Floor(totElems))

            ' Sized for the worst case. The arrays are trimmed to the loaded count after the loop.
            ReDim objIDarray(recordCount - 1)
            ReDim objGenArray(recordCount - 1)
            ReDim objOffsetArray(recordCount - 1)
            ReDim streamContainerObjID(recordCount - 1)
            ReDim streamContainerObjIndex(recordCount - 1)

            objCtr = 0
            totcopyOffset = idxNum
            objLoaded = 0
            For i = 0 To recordCount - 1
                ' When the current /Index pair's count is used up, move to the next pair and
                ' restart object IDs at that pair's first ID. For example, with /Index [0 5 10 3],
                ' the sixth record gets ID 10.
                If objCtr >= nextNumElems AndAlso paramIndexArr.Count > 1 Then
                    idxPair += 1
                    ' Stop when every /Index pair has been used, even if records remain.
                    If idxPair >= numObjPairs Then Exit For
                    nextNumElems = Val(paramIndexArr(idxPair * 2 + 1))
                    objCtr = 0

                    totcopyOffset = Val(paramIndexArr(idxPair * 2 + 0))
                End If
                ' Record i starts at i * totalWidth.
                Array.Copy(xrefStreamBytes, (i * totalWidth), oneLineBytes, 0, oneLineBytes.Length)


                'get each of the 3 entries from the record
                wPartVal = PDF_ArrayB_ToULong(oneLineBytes, 0, typeW, True)
                ' The fields are consecutive. With W [1 2 1], the type is at byte 0, the offset at
                ' byte 1 and the generation at byte 3.
                ofPartVal = PDF_ArrayB_ToULong(oneLineBytes, 0 + typeW, typeOffset, True)
                gnPartVal = PDF_ArrayB_ToULong(oneLineBytes, 0 + typeW + typeOffset, typeGen, True)
                Select Case wPartVal    'type
                    Case 0  'free object
                        'don't include free in the search
                    Case 1  'object byte offset, and generation num
                        objIDarray(objLoaded) = totcopyOffset
                        objGenArray(objLoaded) = gnPartVal
                        ' The stored offset is one higher than the value in the xref record, so
                        ' every entry in objOffsetArray is a one-based file position.
                        objOffsetArray(objLoaded) = ofPartVal + 1
                        streamContainerObjID(objLoaded) = 0
                        streamContainerObjIndex(objLoaded) = 0
                        objLoaded += 1
                    Case 2  'object is stored inside a stream container
                        objIDarray(objLoaded) = totcopyOffset
                        objGenArray(objLoaded) = 0
                        ' -1 marks an object that has no direct file offset. It is found through
                        ' its container stream ID and index instead.
                        objOffsetArray(objLoaded) = -1
                        streamContainerObjID(objLoaded) = ofPartVal
                        streamContainerObjIndex(objLoaded) = gnPartVal
                        objLoaded += 1
                    Case Else
                        'don't include other types
                End Select
                objCtr += 1
                ' The ID advances for every record, free or unknown types included, so IDs stay
                ' matched to record positions even though those records are not loaded.
                totcopyOffset += 1
            Next

            objCount = objLoaded
            ' If no record was loaded, this leaves zero-length arrays and objCount 0.
            ReDim Preserve objIDarray(objLoaded - 1)
            ReDim Preserve objGenArray(objLoaded - 1)
            ReDim Preserve objOffsetArray(objLoaded - 1)
            ReDim Preserve streamContainerObjID(objLoaded - 1)
            ReDim Preserve streamContainerObjIndex(objLoaded - 1)

            Return True
        End Function


        ''' <summary>
        ''' Returns the position of the last byte of the value that starts at, or after,
        ''' itemStartPos. Returns the file size if the file ends first.
        ''' </summary>
        Private Function PDFreadFile_FindEndOfItem(pdfFileName As String, itemStartPos As Long,
                                                   fileBuffer As PDFobj_FileBuffer, openFileNumber As Long,
                                                   Optional donotParsePropName As Boolean = False) As Long
            Dim chFile As Long = FileNum_GetFileSize(openFileNumber)
            Dim restartPos As Long
            Dim thisItemPos As Long
            Dim thisValName As String
            Dim thisValue As String
            Dim thisSecondValue As String 'given  "7  0 R", this is the "7" ; thisValue is the "R"
            'Rules to determine the end of a property.
            'From section 7.3.1 Introduction page 28
            '- Whitespace is ignored
            '- Comments are ignored, begin with a '%' character, at end of line
            '- Objects may contain other objects (dictionary, array) if the end-char matches the start char:
            '       , to ] ; < to > ; ( to ) ; << to >>; [ to ]
            '- data may have Hexadecimal characters. If it has a #, remove it and convert next two chars from hex

            'get the name of the property
            '   if the next item is also a name value then it belongs to this property (since has to have something
            '   at the end of each name/value)

            'Given "<<" , "not "/" , or after a ">>" then start there for existing values as object properties
            'Given a " /", then read each pair of name/values following until return back to ">>" or ">>" is found
            'Given a "/" at the end then this is the end.
            restartPos = PDFreadFile_FindNextStopPos(pdfFileName, itemStartPos, fileBuffer, openFileNumber, chFile)
            ' With donotParsePropName set, the value is read right at itemStartPos instead of one
            ' stop further on.
            If donotParsePropName Then restartPos = itemStartPos
            thisItemPos = restartPos
            thisValName = PDFreadFile_ReadItem(pdfFileName, thisItemPos, fileBuffer, openFileNumber)

            thisItemPos = PDFreadFile_FindNextStopPos(pdfFileName, thisItemPos, fileBuffer, openFileNumber, chFile)
            thisValue = PDFreadFile_ReadItem(pdfFileName, thisItemPos, fileBuffer, openFileNumber)

            ' Reading two items past the value lets "7 0 R" be recognized as one reference.
            Dim secondItemPos As Long = PDFreadFile_FindNextStopPos(pdfFileName, thisItemPos, fileBuffer, openFileNumber, chFile)
            thisSecondValue = PDFreadFile_ReadItem(pdfFileName, secondItemPos, fileBuffer, openFileNumber)

            Dim tNum As Long
            Dim tVal As Long = -1
            Dim tName As String = ""
            Dim tEndCharTest As String = ""
            Dim tChr As Byte
            Dim tChr2 As Byte
            Dim isStringValue As Boolean = thisValName.StartsWith("(")
            ' A single "<" starts a hex string, while "<<" starts a dictionary.
            If Not isStringValue Then isStringValue = thisValName.StartsWith("<") And Not thisValName.StartsWith("<<")
            If isStringValue Then     'string value
                tName = thisValName(0) 'starts with this
                tEndCharTest = PDFstr_GetStringEndChar(tName)
                ' Scan byte by byte for the closing character. A closing character preceded by a
                ' backslash is escaped and does not end the string.
                For tNum = restartPos To chFile
                    FileNum_Binary_GetByte(openFileNumber, tNum, tChr)
                    If Chr(tChr) = tEndCharTest Then    'found the ending char of the string
                        'need to check if not a slash in front of the endChar
                        FileNum_Binary_GetByte(openFileNumber, tNum - 1, tChr2)
                        If Chr(tChr2) <> "\" Then
                            tVal = tNum                     'can save a carat (^^,^^v,>>, etc)
                            Return tVal
                        End If
                    End If
                Next
            Else   'is a dictionary or array, determine the end
                'simple values end with a space or EOL
                Dim dictCount As Integer = 0
                Dim arrayCount As Integer = 0
                Dim stringCount As Integer = 0
                If thisValName.StartsWith("<<") Then
                    ' With donotParsePropName set, the loop's first FindNextStopPos starts at
                    ' itemStartPos and steps past this opener, so it is counted here. Otherwise
                    ' restartPos already lies one stop past itemStartPos, and the loop reads and
                    ' counts the opener itself.
                    If donotParsePropName Then dictCount += 1
                ElseIf thisValName.StartsWith("[") Then
                    If donotParsePropName Then arrayCount += 1
                ElseIf thisValName.StartsWith("(") OrElse thisValName.StartsWith("<") Then
                    If donotParsePropName Then
                        stringCount += 1
                        tName = thisValName(0)
                        tEndCharTest = PDFstr_GetStringEndChar(tName)
                    End If
                Else    'not a LT<, [, or ( sign, 99.9% is a integer, realnnm, time value, boolean
                    ' A reference ends at its "R" byte.
                    If thisSecondValue = "R" AndAlso IsNumeric(thisValue) AndAlso IsNumeric(thisValName) Then 'is an object reference
                        tVal = secondItemPos + Len(thisSecondValue) - 1
                        Return tVal
                    Else
                        ' Other simple values end at their own last byte. For example, "true" at
                        ' 100 ends at 103.
                        tVal = restartPos + Len(thisValName) - 1
                        Return tVal
                    End If
                End If
                Dim fCurPos As Long = itemStartPos
                Dim tValName As String = ""
                Dim tValNamePrior As String = ""
                Dim tValNamePos As Long = 0
                Do
                    fCurPos = PDFreadFile_FindNextStopPos(pdfFileName, fCurPos, fileBuffer, openFileNumber, chFile)
                    ' Running off the end of the file returns the file size as the end position.
                    If fCurPos > chFile OrElse fCurPos = -1 Then
                        tVal = chFile
                        Return tVal
                    End If
                    tValName = PDFreadFile_ReadItem(pdfFileName, fCurPos, fileBuffer, openFileNumber)

                    ' Inside a string, brackets and "<<" do not count. Only the string's closing
                    ' character is watched.
                    If stringCount = 0 Then
                        If tValName.StartsWith("[") Then
                            arrayCount += 1
                        ElseIf tValName.StartsWith("<<") Then
                            dictCount += 1
                        ElseIf tValName.StartsWith("(") OrElse tValName.StartsWith("<") Then
                            stringCount += 1
                            tName = tValName(0)
                            tEndCharTest = PDFstr_GetStringEndChar(tName)
                        End If
                        If tValName.StartsWith("]") Or tValName.StartsWith("]") Then
                            arrayCount -= 1
                        ElseIf tValName.StartsWith(">>") Or tValName.StartsWith(">>") Then
                            dictCount -= 1
                        End If
                    Else    'in a string
                        If tEndCharTest = ")" Then
                            If tValName.StartsWith(")") Then
                                ' A ")" closes the string unless it follows a single backslash. A
                                ' double backslash is an escaped backslash, so the ")" still
                                ' closes it. It also closes when a gap separates the prior token
                                ' from the ")".
                                If Not tValNamePrior.EndsWith("\") Or tValNamePrior.EndsWith("\\") _
                            Or (tValNamePrior.EndsWith("\") And tValNamePos + tValNamePrior.Length < fCurPos) Then
                                    stringCount -= 1
                                End If
                            End If
                        ElseIf tEndCharTest = ">" Then
                            If tValName.StartsWith(">") Then
                                stringCount -= 1
                            End If
                        End If
                    End If

                    If dictCount >= 0 AndAlso arrayCount >= 0 AndAlso stringCount >= 0 Then
                        'do nothing
                    Else
                        dictCount = dictCount
                    End If
                    ' The item ends once all three counts are back to zero. The result is the last
                    ' byte of the closing token.
                    If dictCount = 0 AndAlso arrayCount = 0 AndAlso stringCount = 0 Then
                        tVal = fCurPos + Len(tValName) - 1
                        Return tVal
                    Else
                        tValNamePrior = tValName
                        tValNamePos = fCurPos
                    End If
                Loop
            End If
            Return -1
        End Function

        ''' <summary>
        ''' Returns the byte count from pdfResourceOffset through one byte past "endobj". Stream
        ''' data is counted by streamLength.
        ''' </summary>
        Private Function PDFreadFile_GetObjectSizeOnDisk(pdfFileName As String, pdfResourceOffset As Long,
                                                         fileBuffer As PDFobj_FileBuffer, streamLength As Integer, Optional openFileNumber As Long = -1) As Integer
            'starting with pdfResourceOffset, find the object's size
            '   - start position must be at the start 'object' item
            Dim fNum As Long
            ' Opens its own handle when none is given. That handle is closed before returning.
            If openFileNumber < 1 Then
                FileNum_OpenBINARY_ReadOnly(pdfFileName, fNum, 100000)
            Else
                fNum = openFileNumber
            End If
            Dim objectStartPos As Long
            Dim nextItemPos As Long
            Dim lastItemPos As Long
            Dim priorItemPos As Long
            Dim nextName As String = ""
            Dim priorName As String = ""
            Dim nextItem As String = ""
            Dim priorItem As String = ""
            objectStartPos = PDFreadFile_SkipObjectHeader(pdfFileName, pdfResourceOffset, fileBuffer, fNum)
            nextItem = PDFreadFile_ReadItem(pdfFileName, objectStartPos, fileBuffer, fNum)

            Dim inStr As Boolean = False
            Dim isStream As Boolean = False
            Dim notInStream As Boolean = False
            Dim objDef As String = ""
            Dim count As Integer = 0
            Do
                priorItemPos = nextItemPos
                nextItemPos = lastItemPos
                lastItemPos = objectStartPos
                priorName = nextName
                nextName = priorItem
                priorItem = nextItem
                objectStartPos = PDFreadFile_FindNextStopPos(pdfFileName, objectStartPos, fileBuffer, fNum, -1)
                nextItem = PDFreadFile_ReadItem(pdfFileName, objectStartPos, fileBuffer, fNum)
                If notInStream Then
                    If nextItem = "]" Then

                    End If
                    objDef = objDef & nextItem & " "
                End If
                ' "endobj" ends the object only outside a literal string.
                If StrComp(nextItem, "endobj") = 0 Then
                    If Not inStr Then
                        Exit Do
                    End If
                End If
                ' Stream data is skipped by streamLength instead of being read as items, because
                ' binary bytes could contain "endobj", "(" or "%".
                If StrComp(nextItem, "stream", CompareMethod.Text) = 0 AndAlso Not inStr Then
                    objectStartPos += 7
                    Dim nlChars As String = ""
                    FileNum_Binary_GetString(fNum, objectStartPos - 1, 2, nlChars)
                    ' A CR LF end of line after the keyword takes one more byte before the stream
                    ' data starts.
                    If nlChars = vbCrLf Then
                        objectStartPos += 1
                    Else
                        ' For any other end of line, one byte is added only when "endstream" is
                        ' not found where it would follow the data.
                        FileNum_Binary_GetString(fNum, objectStartPos + streamLength + 1, 9, nlChars)
                        If nlChars <> "endstream" Then
                            objectStartPos += 1
                        End If
                    End If
                    isStream = True
                    objectStartPos += streamLength
                Else
                    ' inStr tracks literal strings so that "endobj" or "%" inside them are not
                    ' treated as structure.
                    If nextItem = "(" Then
                        inStr = True
                    ElseIf nextItem = ")" Then
                        inStr = False
                    ElseIf nextItem = "%" Then
                        ' A comment outside a string is skipped to the end of its line.
                        If Not inStr Then
                            objectStartPos = PDFreadFile_FindNextEOLpos(pdfFileName, objectStartPos, fileBuffer, fNum)
                            objectStartPos = PDFreadFile_FindNextStopPos(pdfFileName, objectStartPos, fileBuffer, fNum, -1)
                        End If

                    ElseIf StrComp(nextItem, "endobj", CompareMethod.Text) = 0 Then
                        If Not inStr Then
                            Exit Do
                        End If
                    End If
                End If
            Loop
            ' Worked example: an object at 1000 whose "endobj" is read at 1200 gives 1200 - 1000 +
            ' 6 + 1 = 207.
            count = objectStartPos - pdfResourceOffset + Len(nextItem) + 1 'need the first byte after the "endobj"
            If openFileNumber < 1 Then
                FileNum_Close(fNum) 'close it since not used as server
            End If
            Return count
        End Function

        '---------------------------------------------------------------------------------------------
        'EncryptionInfo Structure contains info used to decrypt the document file
        '   one type is calculated by the key of a document's 'Encrypt' dictionary
        '       inputDecryptionInfo is used when reading an encrypted file
        '       outputEncryptionInfo to determine if the doc contains an 'Encrypt' dictionary (and if so, with which docKey),
        '           if a a string or stream is found to NOT already be encrypted, use this to encrypt it using the DocKey
        Protected Friend Function DecryptString(inpEncodedString As String, objID As Integer, objGen As UShort) As String
            ' Uses the document's input decryption info.
            Return DecryptString(inpEncodedString, objID, objGen, inputDecryptioninfo)
        End Function
        ''' <summary>
        ''' The string is converted to bytes, run through CryptBytes, and converted back to a
        ''' string.
        ''' </summary>
        Protected Friend Function DecryptString(inpEncodedString As String, objID As Integer, objGen As UShort, encInfo As DocEncryptionInfo) As String
            Dim inpUnencryptedBytes() As Byte
            ReDim inpUnencryptedBytes(0)
            Dim tmpPos As Integer = 0
            PDFstream_ArrayB_FromString(inpEncodedString, inpUnencryptedBytes, tmpPos)
            Dim outEncryptedBytes() As Byte
            ReDim outEncryptedBytes(0)
            CryptBytes("", inpUnencryptedBytes, outEncryptedBytes, objID, objGen, encInfo)
            Dim outEncodedString As String = ArrayB_GetString(outEncryptedBytes, 0, outEncryptedBytes.Length)
            Return outEncodedString
        End Function
        Protected Friend Function EncryptStreamBytes(ByRef inpUnencryptedBytes() As Byte, objID As Integer, objGen As UShort, encInfo As DocEncryptionInfo) As Byte()
            Dim outEncryptedBytes() As Byte
            ReDim outEncryptedBytes(0)
            ' doEncrypt only matters for AES. RC4 uses the same operation both ways.
            CryptBytes("", inpUnencryptedBytes, outEncryptedBytes, objID, objGen, encInfo, True)
            Return outEncryptedBytes
        End Function
        Protected Friend Function EncryptString(inpEncodedString As String, objID As Integer, objGen As UShort) As String
            ' Uses the output encryption info.
            Return EncryptString(inpEncodedString, objID, objGen, outputEncryptionInfo)
        End Function
        Protected Friend Function EncryptString(inpEncodedString As String, objID As Integer, objGen As UShort, encInfo As DocEncryptionInfo) As String
            Dim inpUnencryptedBytes() As Byte
            ReDim inpUnencryptedBytes(0)
            Dim tmpPos As Integer
            tmpPos = 0
            PDFstream_ArrayB_FromString(inpEncodedString, inpUnencryptedBytes, tmpPos)
            Dim outEncryptedBytes() As Byte
            ReDim outEncryptedBytes(0)
            CryptBytes("", inpUnencryptedBytes, outEncryptedBytes, objID, objGen, encInfo, True)
            Dim outEncodedString As String = ArrayB_GetString(outEncryptedBytes, 0, outEncryptedBytes.Length)
            Return outEncodedString
        End Function
        ''' <summary>
        ''' Returns True on every path. The crypt filter is taken from DecodeParms /Name when given,
        ''' otherwise from the StmF or StrF default.
        ''' </summary>
        Protected Friend Function CryptBytes(streamDecodeParmsStr As String, ByRef inpEncodedBytes() As Byte, ByRef outBytes() As Byte,
                                              objID As Integer, objGen As UShort, encInfoToUse As DocEncryptionInfo,
                                              Optional doEncrypt As Boolean = False, Optional isStream As Boolean = True) As Boolean
            'output is the same size as the input, since encryption either does not change the size, or 'padds' which affects
            '   only the last block in the stream.  (RC4 is symmetric so doesn't matter, AES adds a block and this is handled somewhere else

            If IsNothing(encInfoToUse) Then
                ' No encryption info means the document is not encrypted, so the bytes are copied
                ' unchanged.
                ReDim outBytes(inpEncodedBytes.Length - 1)
                Array.Copy(inpEncodedBytes, 0, outBytes, 0, outBytes.Length)
                Return True
            End If
            'if instream take from startream, otherwise take from strings
            Dim useDefaultCryptFilterIdx As Integer
            useDefaultCryptFilterIdx = encInfoToUse.docCryptFilterIdx_StmF   'else if not... if isStream
            ' Strings use the StrF default filter and streams use the StmF default.
            If isStream = False Then useDefaultCryptFilterIdx = encInfoToUse.docCryptFilterIdx_StrF

            Dim useCryptFilterIdx As Integer
            useCryptFilterIdx = -1

            'Get crypt filters from Encrypt dictionary, specifically the 'CF' dictionary 
            If streamDecodeParmsStr <> "" Then
                'turn string into a Dictionary Object and get /Name property
                Dim cryptFilterName As String
                'special case, sometimes the DecodeParms can just be a reference to the object
                Dim inCryptFilterRefID As Integer
                Dim inCryptFilterRefGen As UShort
                ' DecodeParms may be an indirect reference such as "12 0 R" or an inline
                ' dictionary.
                Dim decodeParms As Boolean = PDFstr_ParseObjectRef((streamDecodeParmsStr), inCryptFilterRefID, inCryptFilterRefGen)
                Dim decodeParmsObj As PDFobj_Object = Nothing
                If decodeParms Then
                    decodeParmsObj = FindObject_ByIDandGen(inCryptFilterRefID, inCryptFilterRefGen)
                Else

                    decodeParmsObj = New PDFobj_Dict(Me, 0, 0, "", -1, -1, -1, -1, streamDecodeParmsStr)
                End If
                'turn string into a Dictionary Object and get /Name property
                Dim decodeParmsDict As PDFobj_Dict = decodeParmsObj
                ' A missing /Name counts as /Identity, which passes the data through unchanged.
                cryptFilterName = decodeParmsDict.GetPropValue("/Name", "/Identity", True, False)
                If cryptFilterName = "/Identity" Then
                    ReDim outBytes(inpEncodedBytes.Length - 1)
                    Array.Copy(inpEncodedBytes, 0, outBytes, 0, outBytes.Length)
                    Return True
                Else
                    ' An unmatched name leaves useCryptFilterIdx at -1.
                    For jj As Integer = 0 To encInfoToUse.docCryptFilterCount - 1
                        If encInfoToUse.docCryptFilters(jj).Name = cryptFilterName Then
                            useCryptFilterIdx = jj
                            Exit For
                        End If
                    Next
                End If
            Else
                useCryptFilterIdx = useDefaultCryptFilterIdx
            End If
            ' When filters are defined but none was selected, the bytes pass through unchanged.
            ' When there are no filters at all, the code falls through to RC4 with the document
            ' key.
            If useCryptFilterIdx = -1 Then
                If encInfoToUse.docCryptFilterCount > 0 Then
                    ReDim outBytes(inpEncodedBytes.Length - 1)
                    Array.Copy(inpEncodedBytes, 0, outBytes, 0, outBytes.Length)
                    Return True
                End If
            End If

            'Read Document's 'Encrypt' dictionary to get version numbers.... V, Length, R, O, U
            '   - three properties can be dependent on the useCryptFilter, all other come from encInfoToUse (from 'Encrypt' dict)
            Dim encryptDictHeaderStr As String = ""
            Dim encDictRef As String = encInfoToUse.objEncryptDictRef
            ' /Encrypt may be a reference. It is resolved to its dictionary text before being
            ' parsed below.
            If PDFstr_IsReference(encDictRef) Then
                Dim encryptDictObj As PDFobj_Object
                encryptDictObj = FindObject_ByIDandGen(encDictRef)

                Dim encryptDictDict As PDFobj_Dict = encryptDictObj
                encDictRef = encryptDictDict.BuildDictHeader_AsStringBuilder(False, Nothing).ToString
            End If
            Dim encryptDictionary As PDFobj_Dict = New PDFobj_Dict(Nothing, 0, 0, "", -1, -1, -1, -1, encDictRef)
            'CryptFilter CF Dictionary
            Dim useCryptFilter As CryptFilter = Nothing
            If useCryptFilterIdx = -1 Then
                'stream not encrypted
            Else
                useCryptFilter = encInfoToUse.docCryptFilters(useCryptFilterIdx)
            End If
            'ordinary Encrypt dictionary
            Dim useV As Integer
            ' Defaults used here are /V 0, /Length 40 and /EncryptMetadata true.
            useV = Val(encryptDictionary.GetPropValue("/V", "0", True, False))
            Dim useLength As Integer = Val(encryptDictionary.GetPropValue("/Length", "40", True, False))
            Dim useO As String = encryptDictionary.GetPropValue("/O", "", True, False)
            Dim useU As String = encryptDictionary.GetPropValue("/U", "", True, False)
            Dim useP As Integer = Val(encryptDictionary.GetPropValue("/P", "", True, False))
            Dim useR As Integer = Val(encryptDictionary.GetPropValue("/R", "", True, False))
            Dim useEncryptMetadataIsTrueStr As String = encryptDictionary.GetPropValue("/EncryptMetadata", "true", True, False)
            ' Only the exact lowercase text "true" counts as true.
            Dim useEncryptMetadataIsTrue As Boolean = CBool(useEncryptMetadataIsTrueStr = "true")
            Dim useOE As String = encryptDictionary.GetPropValue("/OE", "", True, False)
            Dim useUE As String = encryptDictionary.GetPropValue("/UE", "", True, False)

            ' Converts O, U, OE and UE from PDF string syntax before use.
            useO = PDFstr_PDFstringToString(useO)
            useU = PDFstr_PDFstringToString(useU)
            useOE = PDFstr_PDFstringToString(useOE)
            useUE = PDFstr_PDFstringToString(useUE)
            Dim useDocKey As String = encInfoToUse.objEncryptDocKey

            If useCryptFilterIdx = -1 Then
                'since stream is not encrypted, don't need to check if filter options are set as default or specific
                'For RC4 encryption, use V2 style with the overall docKey
                'as long as RC4 is still used (rather then the new AESV2 and AESV3 methods) then
                Dim tmpkey As String = PDFstr_Crypt_GetKeyForObject(useDocKey, objID, objGen,
                                                                    "/V2", useV, useLength, useR)
                ' The per-object key comes from the document key, objID and objGen. RC4 is
                ' symmetric, so the same call both encrypts and decrypts.
                StreamFilter_RC4_EncryptOrDecryptBytes(tmpkey, inpEncodedBytes, outBytes)
                Dim tST111 As String = ArrayB_GetString(outBytes, 0, outBytes.Length)
                outBytes = outBytes

            Else
                ' The filter's CFM selects the algorithm.
                If useCryptFilter.CFM = "/V2" Then   'RC4 encryption - PDF uses string form
                    'RC4 encrypt/dencrypt is a symmetric operation( encrupt twice to get the original)
                    Dim objKey2 As String = PDFstr_Crypt_GetKeyForObject(useDocKey, objID, objGen,
                                                                                         useCryptFilter.CFM, useV, useLength, useR)
                    StreamFilter_RC4_EncryptOrDecryptBytes(objKey2, inpEncodedBytes, outBytes)
                    Dim tST111 As String = ArrayB_GetString(outBytes, 0, outBytes.Length)

                    outBytes = outBytes

                ElseIf useCryptFilter.CFM = "/AESV2" Then 'AES encryption 
                    ' AESV2 has separate encrypt and decrypt paths, chosen by doEncrypt.
                    Dim objKey2 As String = PDFstr_Crypt_GetKeyForObject(useDocKey, objID, objGen, useCryptFilter.CFM, useV, useLength, useR)
                    If doEncrypt Then
                        StreamFilter_PDFAESV2_EncryptBytes(objKey2, inpEncodedBytes, outBytes)
                    Else
                        StreamFilter_PDFAESV2_DecryptBytes(objKey2, inpEncodedBytes, outBytes)
                    End If

                    outBytes = outBytes

                ElseIf useCryptFilter.CFM = "/AESV3" Then 'AES encryption 

                    ' The key is derived through the same helper using the /AESV3 CFM. Direction
                    ' is chosen by doEncrypt.
                    Dim objKey2 As String = PDFstr_Crypt_GetKeyForObject(useDocKey, objID, objGen, useCryptFilter.CFM, useV, useLength, useR)
                    If doEncrypt Then
                        'CONFIRMED THAT AESV3 HAS NO PER OBJECT EXTRA BYTES ADDED, JUST BLOCK PADDING
                        StreamFilter_PDFAESV3_EncryptBytes(objKey2, inpEncodedBytes, outBytes)
                    Else
                        StreamFilter_PDFAESV3_DecryptBytes(objKey2, inpEncodedBytes, outBytes)
                    End If

                    outBytes = outBytes

                Else
                    ' Any other CFM leaves outBytes as it was passed in and still returns True.
                    useCryptFilter = useCryptFilter
                    '.V = 0  = None
                    '.V = 4 support 'crypt filters'

                End If
            End If


            Return True
        End Function
    End Class
#End Region

End Module
