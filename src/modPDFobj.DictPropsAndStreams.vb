' Edits, serializes and writes a PDF object's dictionary and its optional stream, and reads that
' stream back in several forms. Properties live in objProps, keyed by names such as "/Filter".
' SetPropValue and SetAllProps change them, and BuildDictHeader_AsStringBuilder renders them as a
' "<<...>>" header, re-encrypting string values when asked. Stream data sits in
' encodedStreamBytes, which PopulateEncodedStream fills after PDFobj_LoadIntoRAM;
' DecryptAndCompress may recompress it and rewrite /Filter, /DecodeParms and /Length. Both write
' methods emit "obj", the header, the stream and "endobj" in that order, and record where the
' header and stream landed in the prvDisk fields.
Imports System.Windows.Media.Imaging

Partial Public Module modPDFobj


    Partial Public Class PDFobj_Dict
        Inherits PDFobj_Object

        ''' <summary>
        ''' Sets, replaces or removes one property: an empty newValue removes the key, or does
        ''' nothing when the key is absent, so empty values are never stored. Locks the object and
        ''' then objProps, and loads the object first so the edit lands on its loaded properties.
        ''' </summary>
        Public Sub SetPropValue(ByVal propName As String, ByVal newValue As String)
            SyncLock Me
                SyncLock objProps
                    PDFobj_LoadIntoRAM()

                    ' Keeps objType in step with "/Type", even when "/Type" is being removed
                    ' (objType becomes "").
                    If propName = "/Type" Then objType = newValue

                    If objProps.ContainsKey(propName) Then
                        If newValue = "" Then
                            objProps.Remove(propName)
                        Else
                            objProps.Item(propName) = newValue
                        End If
                    Else
                        If newValue <> "" Then objProps.Add(propName, newValue)
                    End If

                End SyncLock
            End SyncLock
        End Sub

        ''' <summary>
        ''' Replaces every property with the entries of newProps, taken by position in the
        ''' dictionary's enumeration order. Unlike the array overload, it takes no locks and leaves
        ''' objType and the loaded flag as they were.
        ''' </summary>
        Public Overloads Sub SetAllProps(ByRef newProps As Dictionary(Of String, String))
            Dim i As Integer

            objProps.Clear()
            For i = 0 To newProps.Count - 1
                objProps.Add(newProps.Keys(i), newProps.Values(i))
            Next
        End Sub


        ''' <summary>
        ''' Replaces every property with name/value pairs matched by index, so propValues must be at
        ''' least as long as propNames. The list is cleared before the checks, so Nothing, an empty
        ''' array or a single empty name leaves the object with no properties.
        ''' </summary>
        Public Overloads Sub SetAllProps(ByRef propNames As String(), ByRef propValues As String())
            SyncLock Me
                SyncLock objProps
                    Dim i As Integer

                    objProps.Clear()

                    If IsNothing(propNames) Then Exit Sub
                    If propNames.Length < 1 Then
                        Exit Sub
                    ElseIf propNames.Length = 1 AndAlso propNames(0) = "" Then
                        Exit Sub
                    End If

                    Dim tmpObjType As String = ""

                    Dim j2 As Integer = 0
                    For i = 0 To propNames.Length - 1
                        ' Pairs where either the name or the value is empty are skipped, keeping
                        ' the no-empty-values rule that SetPropValue also keeps.
                        If propNames(i) <> "" AndAlso propValues(i) <> "" Then 'leave value blank, if found empty element.
                            If propNames(i)(0) <> "/" Then
                                MsgBox("!")
                            End If
                            objProps.Add(propNames(i), propValues(i))
                            If propNames(i) = "/Type" Then tmpObjType = propValues(i)
                            j2 += 1
                        End If
                    Next

                    ' Only when at least one pair was stored is the object marked as loaded and
                    ' objType taken from "/Type" (blank when there is no "/Type").
                    If j2 > 0 Then
                        prvDataIsLoadedInObject = True
                        If tmpObjType = "" Then
                            objType = ""
                        Else
                            objType = tmpObjType
                        End If
                    End If
                End SyncLock
            End SyncLock
        End Sub

        ''' <summary>
        ''' Drops spaces that sit next to delimiters and collapses runs of spaces to one, so "[ 0 0
        ''' 612 792 ]" becomes "[0 0 612 792]" and "&lt;&lt; /A 1 &gt;&gt;" becomes "&lt;&lt;/A
        ''' 1&gt;&gt;". Literal strings starting with "(" are returned untouched so their contents
        ''' keep their spacing.
        ''' </summary>
        Private Function BuildDictHeader_GetCleanPropValue(ByVal inpPropValue As String) As String
            If inpPropValue.StartsWith("(") Then Return inpPropValue
            Dim sb1 As New Text.StringBuilder
            Dim i As Integer
            Dim tmpC As Char = "x"
            Dim tmpC2 As Char = "x"
            For i = 0 To inpPropValue.Length - 1
                ' A space is kept only if the next character is not a space or one of / < [ > ]
                ' and the previous one is not [ ] < >. A trailing space is judged only by the
                ' character before it.
                If inpPropValue(i) = " " Then
                    If i < inpPropValue.Length - 1 Then
                        tmpC = inpPropValue(i + 1)
                    Else
                        tmpC = "x"
                    End If
                    If i > 0 Then tmpC2 = inpPropValue(i - 1)
                    If (tmpC <> " ") AndAlso Not (tmpC = "/" Or tmpC = "<" Or tmpC = "[") AndAlso Not (tmpC = ">" Or tmpC = "]") Then
                        If (tmpC2 <> "[") AndAlso Not (tmpC2 = "]") AndAlso Not (tmpC2 = "<") AndAlso Not (tmpC2 = ">") Then sb1.Append(inpPropValue(i))
                    End If
                Else
                    sb1.Append(inpPropValue(i))
                End If
            Next
            Return sb1.ToString
        End Function

        ''' <summary>
        ''' Renders the properties in objProps order as "&lt;&lt;key value...&gt;&gt;" with no
        ''' spaces between pairs, inserting a line feed before a pair whenever the running line
        ''' would pass 254 characters.
        ''' </summary>
        Public Function BuildDictHeader_AsStringBuilder(Optional ByVal doEncryptStrings As Boolean = True, Optional ByVal encInfo As DocEncryptionInfo = Nothing) As Text.StringBuilder
            'Expression. Dictionary Header: <</Contents [40 0 R 41 0 R] /CropBox [0 0 612 792] /MediaBox [0 0 612 792] /Parent 3 0 R
            '                                 /Resources 39 0 R /Rotate 0 /Type/Page >>
            PDFobj_LoadIntoRAM()

            Dim sb1 As New Text.StringBuilder("<<")
            Dim i As Integer
            Dim tmps As String = ""
            Dim outLnLen As Integer = 0
            Dim tmpLen As Integer
            Dim b2 As Boolean = False
            For i = 0 To objProps.Count - 1

                ' Pairs with an empty key are left out of the header.
                If objProps.Keys(i) <> "" Then
                    tmps = BuildDictHeader_GetCleanPropValue(objProps.Values(i))

                    ' When encryption is requested, PDF string values are unescaped, encrypted
                    ' with this object's ID and generation, re-escaped and wrapped in parentheses
                    ' again. All other values are written as they are.
                    If doEncryptStrings Then
                        If PDFobjFunctions.PDFstr_IsString(tmps) Then
                            tmps = PDFobjFunctions.PDFstr_PDFstringToString(tmps)

                            tmps = objDocContainer.EncryptString(tmps, objID, objGen, encInfo)
                            tmps = PDFobjFunctions.PDFstr_FormatTextForOutput(tmps, tmps.Length, False)

                            tmps = "(" & tmps & ")"
                        End If
                    End If

                    ' The first character of the value decides whether a separating space is
                    ' needed. This requires a non-empty value, which SetPropValue and the array
                    ' overload of SetAllProps guarantee.
                    Dim tmpc As Char = tmps(0)
                    tmpLen = objProps.Keys(i).Length + tmps.Length
                    ' No space is needed after a delimiter, so "/Type" with "/Page" gives
                    ' "/Type/Page" (length 10). "/Rotate" with "0" gives "/Rotate 0": tmpLen is 7
                    ' + 1 + 1 = 9.
                    If (tmpc = "/") OrElse (tmpc = "[") OrElse (tmpc = "<") OrElse (tmpc = "]") OrElse
                      (tmpc = ">") Then
                        b2 = False
                    Else
                        b2 = True
                        tmpLen += 1
                    End If

                    ' The check runs before appending, so a single pair longer than 254 characters
                    ' still goes on one line. The counter excludes the leading "<<".
                    If outLnLen + tmpLen > 254 Then
                        sb1.Append(vbLf)
                        outLnLen = 0
                    End If

                    sb1.Append(objProps.Keys(i))
                    If b2 = True Then sb1.Append(" ")
                    sb1.Append(tmps)
                    outLnLen += tmpLen
                End If
            Next

            sb1.Append(">>")
            Return sb1
        End Function

        Public Function BuildDictHeader_AsString() As String
            'Expression. Dictionary Header: <</Contents [40 0 R 41 0 R] /CropBox [0 0 612 792] /MediaBox [0 0 612 792] /Parent 3 0 R
            '                                 /Resources 39 0 R /Rotate 0 /Type/Page >>
            PDFobj_LoadIntoRAM()
            ' Re-encrypts string values with the input document's decryption info whenever the
            ' input was encrypted.
            Return BuildDictHeader_AsStringBuilder(objDocContainer.IsInputEncrypted, objDocContainer.inputDecryptioninfo).ToString
        End Function

        Public Function BuildDictHeader_AsString(ByVal doEncryptStrings As Boolean, ByVal encInfo As DocEncryptionInfo) As String
            'Expression. Dictionary Header: <</Contents [40 0 R 41 0 R] /CropBox [0 0 612 792] /MediaBox [0 0 612 792] /Parent 3 0 R
            '                                 /Resources 39 0 R /Rotate 0 /Type/Page >>
            PDFobj_LoadIntoRAM()
            Return BuildDictHeader_AsStringBuilder(doEncryptStrings, encInfo).ToString
        End Function

        ''' <summary>
        ''' The stream bytes after filtering but unencrypted. Both write methods encrypt a copy of
        ''' them before writing when encryption applies.
        ''' </summary>
        Private encodedStreamBytes() As Byte

        ''' <summary>
        ''' Recompresses the stream where that shrinks it and updates /Filter, /DecodeParms and
        ''' /Length to match. Objects without a stream return True at once, and every path returns
        ''' True.
        ''' </summary>
        Public Function DecryptAndCompress() As Boolean
            If hasStream = False Then Return True
            PDFobj_LoadIntoRAM()
            PopulateEncodedStream()

            'Get Source
            Dim decByt As Byte()
            ReDim decByt(0)
            ' b5 reports whether the filters could be undone. On success decByt holds the raw
            ' data, while decodedStream starts out as the still-encoded bytes.
            Dim b5 As Boolean = GetStreamBytes_Decoded(decByt)
            Dim decodedStream As Byte() = encodedStreamBytes
            SetPropValue("/Length", CStr(encodedStreamBytes.Length))
            MarkObjectAsEdited()

            Dim curFilterPropVal As String = GetPropValue("/Filter", "", True, False)
            Dim curDPPropVal As String = GetPropValue("/DecodeParms", "", True, False)
            Dim curDPPropAlt As String = GetPropValue("/DP", "", True, False)
            ' Falls back to the abbreviated "/DP" key when "/DecodeParms" is absent.
            If (curDPPropAlt <> "") AndAlso (curDPPropVal = "") Then curDPPropVal = curDPPropAlt

            'Get Destination
            Dim outEncryptFilter As String = ""
            Dim outPredictor As Integer
            Dim outColors As Integer
            Dim outBPC As Integer
            Dim outColumns As Integer

            GetPropValues_ForCompression(outPredictor, outEncryptFilter, outColumns, outColors, outBPC)
            Dim outEncodedStream() As Byte
            ReDim outEncodedStream(0)
            Dim outFilterPropVal As String = curFilterPropVal
            Dim outDPPropVal As String = curDPPropVal


            ' When decoding failed, the encoded bytes cannot be re-encoded from raw data, so an
            ' extra Flate layer is wrapped around them unless Flate is already in the chain.
            If b5 = False Then
                If InStr(1, curFilterPropVal, "FlateDecode") = 0 Then
                    modFileAPI.StreamFilter_Deflate_CompressBytes(decodedStream, decodedStream.Length, outEncodedStream, 0)
                    ' Gives up when deflate grows the data or produces nothing. By then /Length
                    ' has already been set from the current bytes.
                    If outEncodedStream.Length > decodedStream.Length Or outEncodedStream.Length < 1 Then
                        'stream filter did not improve the compression.
                        Return True
                    End If
                    decodedStream = outEncodedStream

                    ' Prepends FlateDecode to the filter array and an empty "<<>>" to the
                    ' parameter array so the two stay aligned by index. For example, "/DCTDecode"
                    ' becomes "[/FlateDecode/DCTDecode]" and an empty DecodeParms becomes "[<<>>
                    ' ]".
                    curFilterPropVal = Replace(curFilterPropVal, "[", "")
                    curFilterPropVal = Replace(curFilterPropVal, "]", "")
                    outFilterPropVal = "[/FlateDecode" & curFilterPropVal & "]"

                    curDPPropVal = Replace(curDPPropVal, "[", "")
                    curDPPropVal = Replace(curDPPropVal, "]", "")
                    outDPPropVal = "[<<>> " & curDPPropVal & "]"

                    Me.encodedStreamBytes = decodedStream
                End If

                outFilterPropVal = PDFobjFunctions.PDFstr_Array_Reduce(outFilterPropVal)
                outDPPropVal = PDFobjFunctions.PDFstr_Array_Reduce(outDPPropVal)

                SetPropValue("/Filter", outFilterPropVal)
                SetPropValue("/DecodeParms", outDPPropVal)
                SetPropValue("/Length", CStr(Me.encodedStreamBytes.Length))
                MarkObjectAsEdited()

            Else
                ' With decoding successful, the best filter is chosen for the raw bytes, and the
                ' filter and parameter values are replaced outright instead of extended.
                PDFobjFunctions.PDFstream_GetBestDataCompressionFilter_Bytes(decByt, outEncodedStream, 0, outFilterPropVal, outDPPropVal, False)

                ' Without a size gain it keeps the current encoding, unless the input was
                ' encrypted; in that case the stream is rewritten from the decoded bytes anyway.
                If outEncodedStream.Length >= decodedStream.Length Or outEncodedStream.Length < 1 Then
                    If objDocContainer.IsInputEncrypted() = False Then
                        'stream filter did not improve the compression.
                        Return True
                    End If
                End If

                decodedStream = outEncodedStream
                outFilterPropVal = PDFobjFunctions.PDFstr_Array_Reduce(outFilterPropVal)
                outDPPropVal = PDFobjFunctions.PDFstr_Array_Reduce(outDPPropVal)

                SetPropValue("/Filter", outFilterPropVal)
                SetPropValue("/DecodeParms", outDPPropVal)

                Me.encodedStreamBytes = decodedStream

                SetPropValue("/Length", CStr(Me.encodedStreamBytes.Length))
                MarkObjectAsEdited()
            End If

            Return True
        End Function


        ''' <summary>
        ''' Writes the complete object to a file number at outOffset and returns the total bytes
        ''' written in retNumBytes. Strings and stream are encrypted with the input document's info
        ''' when the input was encrypted.
        ''' </summary>
        Protected Friend Function WriteToFileNumber(ByVal outFNum As Long, ByVal outOffset As Long, ByRef retNumBytes As Integer) As Boolean
            modFileAPI.FileNum_SetCurrentOffset(outFNum, outOffset)

            PDFobj_LoadIntoRAM()
            PopulateEncodedStream()
            retNumBytes = 0

            Dim sb1 As New Text.StringBuilder(Me.objRefStr & " obj" & vbLf)
            Dim tmpLen As Integer = sb1.Length

            Dim outStreamBytes() As Byte = Me.encodedStreamBytes
            ' The stream is encrypted and /Length set to the encrypted size before the header is
            ' built, so the written /Length matches the bytes that follow.
            If hasStream AndAlso encodedStreamBytes.Length > 0 AndAlso Me.objDocContainer.IsInputEncrypted() = True Then
                ReDim outStreamBytes(0)
                Me.objDocContainer.CryptBytes("", encodedStreamBytes, outStreamBytes, Me.objID, Me.objGen, Me.objDocContainer.inputDecryptioninfo, True, True)
                SetPropValue("/Length", CStr(outStreamBytes.Length))
            End If

            sb1.Append(BuildDictHeader_AsStringBuilder(Me.objDocContainer.IsInputEncrypted, Me.objDocContainer.inputDecryptioninfo))
            Dim dictLen As Integer = sb1.Length - tmpLen

            Dim sb2() As Byte
            ReDim sb2(0)
            ' The header starts after the "N G obj" line. The stream start is set only for objects
            ' with a stream, just after "stream" and its line feed.
            prvDiskHeaderStart = outOffset + tmpLen
            prvDiskHeaderSize = dictLen
            prvDiskStreamStart = -1
            Dim newTotalDefBytesWritten As Integer = 0

            If hasStream = True Then
                sb1.Append("stream" & vbLf)
                PDFobjFunctions.PDFstr_ToBytes(sb1.ToString, sb2, retNumBytes)
                modFileAPI.FileNum_Binary_PutBytes(outFNum, -1L, sb2)
                newTotalDefBytesWritten += retNumBytes

                prvDiskStreamStart = outOffset + sb1.Length


                'Write Stream

                If encodedStreamBytes.Length > 0 Then
                    ' The encrypted copy is written when the input was encrypted; otherwise the
                    ' stored bytes are written as they are.
                    If Me.objDocContainer.IsInputEncrypted() = True Then
                        modFileAPI.FileNum_Binary_PutBytes(outFNum, -1L, outStreamBytes)
                        newTotalDefBytesWritten += outStreamBytes.Length
                    Else
                        modFileAPI.FileNum_Binary_PutBytes(outFNum, -1L, Me.encodedStreamBytes)
                        newTotalDefBytesWritten += Me.encodedStreamBytes.Length
                    End If
                End If
                sb1.Clear()
                sb1.Append(vbLf & "endstream" & vbLf & "endobj" & vbLf)
                PDFobjFunctions.PDFstr_ToBytes(sb1.ToString, sb2, retNumBytes)
                modFileAPI.FileNum_Binary_PutBytes(outFNum, -1L, sb2)
                newTotalDefBytesWritten += retNumBytes

                retNumBytes = newTotalDefBytesWritten
                prvDiskTotalSize = dictLen + CInt(Val(GetPropValue("/Length", "", False, False)))
            Else
                'Write header and end object data.
                sb1.Append(vbLf & "endobj" & vbLf)
                PDFobjFunctions.PDFstr_ToBytes(sb1.ToString, sb2, retNumBytes)
                modFileAPI.FileNum_Binary_PutBytes(outFNum, -1L, sb2)
                prvDiskTotalSize = sb1.Length

                newTotalDefBytesWritten += retNumBytes
            End If

            prvDiskTotalSize = newTotalDefBytesWritten

            Return True

        End Function

        ''' <summary>
        ''' Writes the complete object to a .NET Stream, compressing first and encrypting with the
        ''' output settings unless leaveUnencrypted is set. Returns the byte count in retNumBytes.
        ''' </summary>
        Public Function WriteToStream(ByVal outStream As System.IO.Stream, ByVal outOffset As Long, ByRef retNumBytes As Integer, Optional ByVal leaveUnencrypted As Boolean = False) As Boolean
            If hasStream Then
                Dim tmps As String = ""
                Dim diskStart As Long
                Dim diskLength As Long
                Dim nBytes As Integer
                Dim diskFile As Short
                GetFileInfo(tmps, diskStart, diskLength, nBytes, diskFile)

            End If

            PDFobj_LoadIntoRAM()
            PopulateEncodedStream()
            retNumBytes = 0
            Dim sb1 As New Text.StringBuilder(objRefStr & " obj" & vbLf)

            Dim tmpLen As Integer = sb1.Length

            ' Compression runs before the header is built, so the /Filter, /DecodeParms and
            ' /Length it sets are the ones that get written.
            DecryptAndCompress()
            Dim decodedStream() As Byte = Me.encodedStreamBytes
            Dim finalStreamBytes() As Byte = {}

            If hasStream Then
                ' The stream is encrypted only when the save options ask for encryption and the
                ' caller did not request plain output. The header strings below follow the same
                ' rule so they match the stream.
                If (objDocContainer.SaveOptions.EncryptionType > 0) AndAlso (leaveUnencrypted = False) Then
                    Me.objDocContainer.CryptBytes("", decodedStream, finalStreamBytes, Me.objID, Me.objGen, Me.objDocContainer.outputEncryptionInfo, True, True)
                Else
                    finalStreamBytes = decodedStream
                End If
                ' /Length is set to the final, possibly encrypted, size before the header is
                ' rendered.
                Me.SetPropValue("/Length", finalStreamBytes.Length)
            End If

            If (objDocContainer.SaveOptions.EncryptionType > 0) AndAlso (leaveUnencrypted = False) Then
                sb1.Append(BuildDictHeader_AsStringBuilder(True, Me.objDocContainer.outputEncryptionInfo))
            Else
                sb1.Append(BuildDictHeader_AsStringBuilder(False, Nothing))
            End If
            Dim dictLen As Integer = sb1.Length - tmpLen


            ' outOffset is taken as one-based, so the stream position is one less. The recorded
            ' prvDisk offsets keep the one-based value.
            outStream.Position = outOffset - 1
            prvDiskHeaderStart = outOffset + tmpLen
            prvDiskHeaderSize = dictLen
            prvDiskStreamStart = -1
            Dim newTotalDefBytesWritten As Integer = 0
            Dim sb2() As Byte
            ReDim sb2(0)

            If hasStream = True Then
                sb1.Append("stream" & vbLf)
                PDFobjFunctions.PDFstr_ToBytes(sb1.ToString, sb2, retNumBytes)
                outStream.Write(sb2, 0, sb2.Length)
                newTotalDefBytesWritten += retNumBytes

                prvDiskStreamStart = outOffset + sb1.Length

                'Write Stream
                If finalStreamBytes.Length > 0 Then
                    If finalStreamBytes.Length < 3 Then
                        MsgBox("!")
                    End If
                    outStream.Write(finalStreamBytes, 0, finalStreamBytes.Length)
                    newTotalDefBytesWritten += finalStreamBytes.Length
                Else
                    System.Diagnostics.Debug.WriteLine("Stream Length is Zero.")
                End If

                ' Stores the unencrypted, compressed bytes back, so the object keeps a plain copy
                ' after an encrypted write.
                SetStreamBytes_Encoded(decodedStream, decodedStream.Length)

                sb1.Clear()
                sb1.Append(vbLf & "endstream" & vbLf & "endobj" & vbLf)
                PDFobjFunctions.PDFstr_ToBytes(sb1.ToString, sb2, retNumBytes)
                outStream.Write(sb2, 0, sb2.Length)
                newTotalDefBytesWritten += retNumBytes

                retNumBytes = newTotalDefBytesWritten
            Else
                'Write header and end object data.
                sb1.Append(vbLf & "endobj" & vbLf)
                PDFobjFunctions.PDFstr_ToBytes(sb1.ToString, sb2, retNumBytes)
                outStream.Write(sb2, 0, sb2.Length)

                newTotalDefBytesWritten += retNumBytes
            End If
            outStream.Flush()
            prvDiskTotalSize = newTotalDefBytesWritten

            Return True
        End Function

        'PDF objects contain properties and a stream.


        Public Function GetStreamBytes_Encoded(ByRef outBytes() As Byte) As Boolean
            ' Returns a copy, so callers cannot change the stored bytes. When no stream data is
            ' present, the stream is unloaded from RAM and False is returned.
            PDFobj_LoadIntoRAM()
            PopulateEncodedStream()
            If Not IsNothing(encodedStreamBytes) Then
                ReDim outBytes(encodedStreamBytes.Length - 1)
                Array.Copy(encodedStreamBytes, 0, outBytes, 0, outBytes.Length)
                Return True
            Else
                UnloadStreamFromRAM(True, True)
                Return False
            End If
        End Function

        ''' <summary>
        ''' Decodes the stream to text and parses it into page content for this document.
        ''' </summary>
        Public Function GetStreamBytes_Decoded_AsPageContents() As PDFobj_PageContent
            Dim tmpsb As Text.StringBuilder = GetStreamBytes_Decoded_AsUnformattedStringBuilder()
            Dim retObj As PDFobj_PageContent = PDFobj_PageContent.FromContentsString(tmpsb.ToString, Me.objDocContainer)
            Return retObj
        End Function

        ''' <summary>
        ''' Maps each decoded byte to one character through Chr, with no text decoding. Values 128
        ''' to 255 go through the system code page.
        ''' </summary>
        Public Function GetStreamBytes_Decoded_AsUnformattedStringBuilder() As Text.StringBuilder
            PDFobj_LoadIntoRAM()

            Dim decodedStream() As Byte
            ReDim decodedStream(0)
            Me.GetStreamBytes_Decoded(decodedStream)

            Dim sb As New Text.StringBuilder
            Dim i As Integer
            For i = 0 To decodedStream.Length - 1
                sb.Append(Chr(decodedStream(i)))
            Next

            Return sb
        End Function

        ''' <summary>
        ''' Like the unformatted version, except that NUL bytes become spaces and lone line ends
        ''' become CR LF: "a", LF, "b" comes out as "a", CR, LF, "b". An LF at index 0 and a CR at
        ''' the last index are left alone.
        ''' </summary>
        Public Function GetStreamBytes_Decoded_AsFormattedStringBuilder() As Text.StringBuilder
            PDFobj_LoadIntoRAM()
            Dim decodedStream() As Byte
            ReDim decodedStream(0)
            Me.GetStreamBytes_Decoded(decodedStream)

            Const c_CR As Integer = 13
            Const c_LF As Integer = 10

            Dim sb As New Text.StringBuilder
            Dim i As Integer
            For i = 0 To decodedStream.Length - 1
                If decodedStream(i) = 0 Then
                    sb.Append(" ")
                Else
                    If decodedStream(i) = c_LF Then
                        If i > 0 Then
                            If decodedStream(i - 1) <> c_CR Then sb.Append(vbCr)
                        End If
                    End If

                    sb.Append(Chr(decodedStream(i)))
                    If decodedStream(i) = c_CR Then
                        If i < decodedStream.Length - 1 Then
                            If decodedStream(i + 1) <> c_LF Then sb.Append(vbLf)
                        End If
                    End If
                End If
            Next

            Return sb
        End Function

        ''' <summary>
        ''' Decodes the stream as a WPF bitmap and converts it to a GDI+ Bitmap. Returns Nothing
        ''' when no image could be produced.
        ''' </summary>
        Public Function GetStreamBytes_AsImage() As Bitmap
            Dim tmpImage As BitmapSource = GetStreamBytes_AsBitmapImage()
            If IsNothing(tmpImage) Then Return Nothing

            Dim b1 As Bitmap = BitmapImage2Bitmap(tmpImage)
            Return b1
        End Function

    End Class

End Module
