' Keeps PDF objects in memory and moves them between disk and RAM: value objects hold one text
' value, and dictionary objects hold name/value pairs plus an optional encoded stream. Most
' getters call PDFobj_LoadIntoRAM before reading, so fields fill only when first used.
' GetRequiredObjects_PRV walks dictionaries, arrays and object references to collect every object
' a given object depends on, each once, in a shared sorted list. Write routines serialise values
' as "ref obj … endobj" at a 1-based offset and record where the value landed. Stream setters keep
' /Length, /Filter and /DecodeParms in step with the stored bytes.
Imports System.IO
Imports System.Text

Partial Public Module modPDFobj

#Region "   PDF Object class for handling any PDF object in a document       "

	Public MustInherit Partial Class PDFobj_Object

		''' <summary>
		''' Adds to retObjs, and counts in retReqCount, the objects this one needs: first its disk
		''' container, then the objects its properties or array items reference. Inline arrays and
		''' dictionaries are wrapped in temporary ID-0 objects and searched recursively, so nesting
		''' depth does not matter. Direct references are only collected during the scan and resolved
		''' afterwards.
		''' </summary>
		Private Sub GetRequiredObjects_PRV(retObjs As SortedList(Of String, PDFobj_Object), ByRef retReqCount As Integer, recurseRefs As Boolean)
			Dim arrIntProps As New List(Of Integer)
			Dim arrRevProps As New List(Of UShort)
			Dim tmpObjRef As PDFobj_Object = Nothing
			Dim tmpObjReqd As PDFobj_Object = Nothing
			Dim i, v As Integer
			Dim newID As Integer
			Dim gen As UShort
			Dim opIdx As Integer
			Dim propName, propVal, objStr As String
			Dim objDict As PDFobj_Dict
			Dim subDict As PDFobj_Dict
			Dim objVal As PDFobj_Value
			Dim arrObjVals() As String

			' first, add this object's container object to list of required objects
			If prvDiskContainerObjID > 0 Then
				' Container objects are looked up with generation 0 only.
				tmpObjRef = objDocContainer.FindObject_ByIDandGen(prvDiskContainerObjID, 0)
				objDocContainer.ArrayPDFobjSORTED_AddItem(retObjs, retReqCount, tmpObjRef, True)
				tmpObjRef.GetRequiredObjects_PRV(retObjs, retReqCount, recurseRefs)
			End If

			' NEXT, if any values point to OTHER values or DICTS, recurse to those objs first
			If prvInternalTypeEnum = PDFobjInternalType.Dict Then
				objDict = DirectCast(Me, PDFobj_Dict)
				Dim objProps As Dictionary(Of String, String) = objDict.GetAllProps
				propName = ""
				propVal = ""
				' GetAllProps returns a copy, so nothing this loop triggers can change the
				' collection being indexed.
				For i = 0 To objProps.Count - 1
					propName = objProps.ElementAt(i).Key
					propVal = objProps.ElementAt(i).Value
					' Back and sibling links (/Parent, /Prev, /Next, /First, /Last, and /P on
					' annotations) are skipped, so a page or outline item does not pull in its
					' parents or the whole tree around it.
					If propName = "/Parent" Then Continue For
					If propName = "/Prev" Then Continue For
					If propName = "/Next" Then Continue For
					If propName = "/First" Then Continue For
					If propName = "/Last" Then Continue For
					If propName = "/P" AndAlso objType = "/Annot" Then Continue For

					If propVal.StartsWith("[") AndAlso propVal.EndsWith("]") Then
						' The inline array text becomes a throwaway value object with ID 0, only
						' so the Value branch below can split and scan it.
						objVal = New PDFobj_Value(objDocContainer, 0, 0, "", -1, , , , objProps.ElementAt(i).Value)
						objVal.GetRequiredObjects_PRV(retObjs, retReqCount, recurseRefs)
						objVal = Nothing

					ElseIf propVal.StartsWith("<<") AndAlso propVal.EndsWith(">>") Then
						subDict = New PDFobj_Dict(objDocContainer, 0, 0, "", -1, , , , objProps.ElementAt(i).Value)
						subDict.GetRequiredObjects_PRV(retObjs, retReqCount, recurseRefs)
						subDict = Nothing

					ElseIf PDFstr_ParseObjectRef(propVal, newID, gen) Then
						arrIntProps.Add(newID)
						arrRevProps.Add(gen)

					End If

				Next i
			ElseIf prvInternalTypeEnum = PDFobjInternalType.Value Then
				objVal = DirectCast(Me, PDFobj_Value)
				objStr = objVal.GetValue
				If objStr.StartsWith("[") AndAlso objStr.EndsWith("]") Then
					' PDFstr_SeparateArray resizes arrObjVals and returns the item count in v;
					' only the first v items are read.
					ReDim arrObjVals(0)
					PDFstr_SeparateArray(objStr, arrObjVals, v)
					For i = 0 To v - 1
						If arrObjVals(i).StartsWith("<<") AndAlso arrObjVals(i).EndsWith(">>") Then
							objDict = New PDFobj_Dict(objDocContainer, 0, 0, "", -1, , , , arrObjVals(i))
							objDict.GetRequiredObjects_PRV(retObjs, retReqCount, recurseRefs)
							objDict = Nothing

						ElseIf arrObjVals(i).StartsWith("[") AndAlso arrObjVals(i).EndsWith("]") Then
							objVal = New PDFobj_Value(objDocContainer, 0, 0, "", -1, , , , arrObjVals(i))
							objVal.GetRequiredObjects_PRV(retObjs, retReqCount, recurseRefs)
							objVal = Nothing

						ElseIf PDFstr_ParseObjectRef(arrObjVals(i), newID, gen) Then
							arrIntProps.Add(newID)
							arrRevProps.Add(gen)

						End If
					Next
				Else
					'  not an array, so no objects in this
				End If
			End If

			' THEN, iterate objects that this already-loaded object requires (NOTE: the 'retObjs' collection adds to itself during iterations)
			For opIdx = 0 To arrIntProps.Count - 1
				newID = arrIntProps(opIdx)
				gen = arrRevProps(opIdx)
				' An object already in retObjs is skipped, which also ends recursion when
				' references form a cycle.
				tmpObjReqd = objDocContainer.ArrayPDFobjSORTED_FindItem(retObjs, newID, gen)
				If IsNothing(tmpObjReqd) Then
					tmpObjRef = objDocContainer.FindObject_ByIDandGen(newID, gen)
					' The object is added before it is searched, so any path that reaches it again
					' finds it in the list and stops.
					objDocContainer.ArrayPDFobjSORTED_AddItem(retObjs, retReqCount, tmpObjRef, True)
					' With recurseRefs False, only the direct references of this object (and of
					' its containers) are added, not the references of those objects.
					If recurseRefs Then tmpObjRef.GetRequiredObjects_PRV(retObjs, retReqCount, recurseRefs)
				End If
			Next opIdx

		End Sub

	End Class

#End Region

#Region "   PDF Object subclasses for handling VALUE and DICT objects            "

	Public Class PDFobj_Value
		Inherits PDFobj_Object

		''' <summary>
		''' Raw PDF text of the value, with trailing whitespace removed, such as "[1 0 R 2 0 R]" or
		''' "/Name".
		''' </summary>
		Protected Friend theValue As String

		''' <summary>
		''' Rough estimate of 64 bytes of object overhead, plus one per character, plus one pointer;
		''' a 10-character value on a 64-bit process gives 64 + 10 + 8 = 82.
		''' </summary>
		Protected Friend Function GetMemoryUsage_Bytes() As Long
			Dim ret As Long
			Const SIZE_OF_OBJ_CLASS As Integer = 64

			ret = SIZE_OF_OBJ_CLASS
			ret += Len(theValue)
			ret += (1 * (System.IntPtr.Size)) ' ptr to theValue string in class

			Return ret
		End Function

		''' <summary>
		''' Classifies the value by its opening characters; for example "-3.5" gives Number, "true"
		''' gives Bool, and "(abc)" gives LiteralStr.
		''' </summary>
		Public Function GetPDFvalueType() As PDFvalType
			Dim charOne, charTwo As String

			PDFobj_LoadIntoRAM()
			charOne = Left(theValue, 1)
			charTwo = Left(theValue, 2)

			' The two-character "<<" test must come before the single "<" case, or a dictionary
			' would be taken for a hex string.
			If charTwo = "<<" Then Return PDFvalType.Dict
			Select Case charOne
				Case "("
					Return PDFvalType.LiteralStr

				Case "<"
					Return PDFvalType.HexStr

				Case "["
					Return PDFvalType.Array

				Case "/"
					Return PDFvalType.Name

				Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "+", "-", "."
					Return PDFvalType.Number

				Case Else
					If theValue = "true" OrElse theValue = "false" Then
						Return PDFvalType.Bool
					ElseIf theValue = "null" Then
						Return PDFvalType.Null
					Else
						Return PDFvalType.Unknown
					End If

			End Select
		End Function

		Public Function GetValue() As String
			SyncLock Me
				PDFobj_LoadIntoRAM()
				Return theValue
			End SyncLock
		End Function
		''' <summary>
		''' Stores a value string after removing trailing characters that PDFread_SpaceChars marks
		''' as whitespace. An empty result leaves the object marked as not loaded.
		''' </summary>
		Protected Friend Sub xPopulateByString(theValue As String)
			Dim i As Integer
			Dim origLen As Integer = theValue.Length

			' first, trim any trailing whitespace
			For i = theValue.Length To 1 Step -1
				If PDFread_SpaceChars(Asc(Right(theValue, 1))) Then
					theValue = Left(theValue, theValue.Length - 1)
				Else
					Exit For
				End If
			Next i

			Me.theValue = theValue
			If theValue <> "" Then
				prvDataIsLoadedInObject = True
			Else
				prvDataIsLoadedInObject = False
			End If
			' Clearing the cached type string makes the type be worked out again from the new
			' contents.
			prvObjTypeStr = ""

		End Sub

		''' <summary>
		''' Builds a value object with an optional initial value. Inline values made during
		''' dependency scans pass ID 0 and file number -1 with the text in theValue.
		''' </summary>
		Public Sub New(containerDoc As PDFobj_Document, objID As Integer, objGen As UShort, diskFileName As String, diskFNum As Long,
		 Optional offsetOnDisk As Long = -1, Optional containerObjID As Integer = -1, Optional idxInContainer As Short = -1, Optional theValue As String = "")
			MyBase.New(PDFobjInternalType.Value, containerDoc, objID, objGen, diskFileName, diskFNum, offsetOnDisk, containerObjID, idxInContainer)

			Me.theValue = ""
			Me.theValue = PDFstr_TrimSpacesAndEOLs(theValue)
			If theValue <> "" Then
				prvDataIsLoadedInObject = True
			Else
				prvDataIsLoadedInObject = False
			End If
			prvObjTypeStr = ""

		End Sub
		''' <summary>
		''' Writes the object as "ref obj", LF, value, LF, "endobj", CRLF at a 1-based outOffset in
		''' outStream, and returns the byte count in retNumBytes. Afterwards the disk fields point
		''' at the newly written copy.
		''' </summary>
		Protected Friend Function WriteToStream(outStream As Stream, ByVal outOffset As Long, ByRef retNumBytes As Integer) As Boolean
			Dim hdrStr As String
			Dim hdrLen As Integer
			Dim valStr As String
			Dim valLen As Integer
			Dim objStr As String
			Dim byteBuf() As Byte

			PDFobj_LoadIntoRAM()
			retNumBytes = 0

			hdrStr = objRefStr & " obj" & vbLf
			hdrLen = hdrStr.Length

			valStr = GetValue()
			valLen = valStr.Length

			objStr = hdrStr & valStr & vbLf & "endobj" & vbCrLf

			ReDim byteBuf(0)
			PDFstr_ToBytes(objStr, byteBuf, retNumBytes)

			' outOffset is 1-based, so the 0-based stream position is one less.
			outStream.Position = outOffset - 1
			outStream.Write(byteBuf, 0, retNumBytes)
			outStream.Flush()

			prvDiskTotalSize = byteBuf.Length
			' The value starts right after the header line, so its 1-based offset is outOffset
			' plus the header length; value objects carry no stream, hence the -1 stream start.
			prvDiskHeaderStart = outOffset + hdrLen
			prvDiskHeaderSize = valLen
			prvDiskStreamStart = -1

			Return True

		End Function
		''' <summary>
		''' Writes the same byte layout as WriteToStream through a numbered file handle. Both
		''' routines must stay identical so the recorded offsets match whichever one was used.
		''' </summary>
		Protected Friend Function WriteToFileNumber(outFNum As Long, ByVal outOffset As Long, ByRef retNumBytes As Integer) As Boolean
			Dim hdrStr As String
			Dim hdrLen As Integer
			Dim valStr As String
			Dim valLen As Integer
			Dim objStr As String
			Dim byteBuf() As Byte

			PDFobj_LoadIntoRAM()
			retNumBytes = 0


			hdrStr = objRefStr & " obj" & vbLf
			hdrLen = hdrStr.Length

			valStr = GetValue()
			valLen = valStr.Length

			objStr = hdrStr & valStr & vbLf & "endobj" & vbCrLf

			ReDim byteBuf(0)
			PDFstr_ToBytes(objStr, byteBuf, retNumBytes)

			FileNum_Binary_PutBytes(outFNum, outOffset, byteBuf)

			prvDiskTotalSize = byteBuf.Length
			prvDiskHeaderStart = outOffset + hdrLen
			prvDiskHeaderSize = valLen
			prvDiskStreamStart = -1

			Return True

		End Function

	End Class


	Public Partial Class PDFobj_Dict
		Inherits PDFobj_Object

		''' <summary>
		''' Property names (with leading slash) map to raw value text. Index-based access relies on
		''' the dictionary's enumeration order.
		''' </summary>
		Protected Friend objProps As New Dictionary(Of String, String)
		''' <summary>
		''' Three-state flag: Abort means not yet known and triggers a load on first read; Yes and
		''' No are the loaded answers.
		''' </summary>
		Private prvDictHasStream As MsgBoxResult = MsgBoxResult.Abort

		Public Property hasStream As Boolean
			Get
				If prvDictHasStream = MsgBoxResult.Abort Then PDFobj_LoadIntoRAM()
				If prvDictHasStream = MsgBoxResult.Yes Then Return True Else Return False
			End Get

			Set(value As Boolean)
				If value = True Then
					prvDictHasStream = MsgBoxResult.Yes
				Else
					prvDictHasStream = MsgBoxResult.No
				End If
			End Set
		End Property

		''' <summary>
		''' Estimates memory as 32 pointers of overhead plus, when the dictionary has a stream, the
		''' encoded byte count, the characters of every key and value, and one pointer per property.
		''' Reading hasStream may load the object first.
		''' </summary>
		Protected Friend Function GetMemoryUsage_Bytes() As Long
			Dim ret As Long
			Dim tmpOverhead As Integer = 32 * (System.IntPtr.Size)
			Dim i As Integer

			ret = tmpOverhead
			If hasStream = True Then
				If Not IsNothing(encodedStreamBytes) Then ret += encodedStreamBytes.Length
				For i = 0 To objProps.Count - 1
					ret += objProps.ElementAt(i).Key.Length + objProps.ElementAt(i).Value.Length
				Next i
				ret += objProps.Count * (System.IntPtr.Size)
			End If

			Return ret
		End Function

		Public Sub New(containerDoc As PDFobj_Document, objID As Integer, objGen As UShort, diskFileName As String, diskFNum As Long,
		Optional offsetOnDisk As Long = -1, Optional containerObjID As Integer = -1, Optional idxInContainer As Short = -1, Optional dictHeaderStr As String = "")
			MyBase.New(PDFobjInternalType.Dict, containerDoc, objID, objGen, diskFileName, diskFNum, offsetOnDisk, containerObjID, idxInContainer)

			' With no header text the dictionary stays unloaded until a later PDFobj_LoadIntoRAM
			' fills it from disk.
			If dictHeaderStr <> "" Then
				PopulateByString(dictHeaderStr, False)
			Else
				prvDataIsLoadedInObject = False
			End If

		End Sub

		''' <summary>
		''' Turns page content into its content-stream text, then compresses and stores it through
		''' the String overload.
		''' </summary>
		Public Sub SetStreamBytes_Decoded(decodedContents As PDFobj_PageContent)
			Dim contsSB As StringBuilder = modPDFobj.PDFobj_PageContent.ToContentsString(decodedContents, objDocContainer)

			SetStreamBytes_Decoded(contsSB.ToString)

		End Sub
		Public Sub SetStreamBytes_Decoded(decodedStr As StringBuilder)
			SetStreamBytes_Decoded(decodedStr.ToString)
		End Sub
		''' <summary>
		''' Picks a compression filter for the text, stores the encoded bytes, then records the
		''' filter. The encoded setter below already writes /Length and sets hasStream, so only
		''' /Filter and /DecodeParms are set here.
		''' </summary>
		Public Sub SetStreamBytes_Decoded(decodedStr As String)
			' first, we SET stream data
			' then, we set the /Length, /Filter & /DecodeParms props of this dict 
			Dim filterStr, decodeParmsStr, encodedStr As String

			filterStr = ""
			decodeParmsStr = ""
			encodedStr = ""
			PDFstream_GetBestDataCompressionFilter_String(decodedStr, encodedStr, 0, filterStr, decodeParmsStr)

			SetStreamBytes_Encoded(encodedStr)
			SetPropValue("/Filter", filterStr)
			SetPropValue("/DecodeParms", decodeParmsStr)

		End Sub
		''' <summary>
		''' Converts the encoded text to bytes with PDFstream_ArrayB_FromString, which returns the
		''' used length separately; only that many bytes are stored.
		''' </summary>
		Public Sub SetStreamBytes_Encoded(encodedStr As String)
			Dim encodedBytes() As Byte
			Dim tmpLength As Integer = 0

			ReDim encodedBytes(0)
			PDFstream_ArrayB_FromString(encodedStr, encodedBytes, tmpLength)
			SetStreamBytes_Encoded(encodedBytes, tmpLength)

		End Sub
		Public Sub SetStreamBytes_Encoded(encodedSB As StringBuilder)
			Dim encodedStr As String = encodedSB.ToString
			Dim encodedBytes() As Byte
			Dim tmpLength As Integer = 0

			ReDim encodedBytes(0)
			PDFstream_ArrayB_FromString(encodedStr, encodedBytes, tmpLength)
			SetStreamBytes_Encoded(encodedBytes, tmpLength)

		End Sub
		''' <summary>
		''' Copies only the first numBytes bytes, so the caller's buffer may be larger. numBytes 0
		''' stores an empty array and sets /Length to 0.
		''' </summary>
		Public Sub SetStreamBytes_Encoded(ByRef encodedBytes() As Byte, numBytes As Integer)

			ReDim encodedStreamBytes(numBytes - 1)
			Array.Copy(encodedBytes, 0, encodedStreamBytes, 0, numBytes)

			SetPropValue("/Length", CStr(numBytes))
			' Marking the object as edited and setting hasStream to Yes together make the stored
			' bytes count as the object's stream.
			MarkObjectAsEdited()
			hasStream = True
		End Sub

		''' <summary>
		''' Dropping the encoded bytes makes IsEncodedStreamLoaded return False, so the next
		''' PopulateEncodedStream reads them again from disk.
		''' </summary>
		Public Sub UnloadStreamFromRAM(Optional unloadEncodedBytes As Boolean = True, Optional unloadDecodedBytes As Boolean = True)
			If unloadEncodedBytes = True Then
				If Not IsNothing(encodedStreamBytes) Then
					ReDim encodedStreamBytes(-1)
					encodedStreamBytes = Nothing
				End If
			End If
		End Sub

		''' <summary>
		''' Reads this dictionary's encoded stream from the input file into encodedStreamBytes,
		''' decrypting when the input is encrypted. It then rewrites /Length to the number of bytes
		''' actually held.
		''' </summary>
		Public Sub PopulateEncodedStream()
			Dim tmpFileName As String
			Dim fNum As Long, fOff As Long
			Dim lenOfBytes As Integer
			Dim tmpBytes_InputStream() As Byte
			Dim decodeParmStr, origObjHeadStr As String
			Dim lockObj As Object

			If Not IsNothing(objDocContainer) AndAlso objDocContainer.docIsSaving AndAlso Me.hasStream = True Then
				If objID = 2 Then
					objID = objID
				End If
				objDocContainer.docIsSaving = objDocContainer.docIsSaving
			End If

			' Objects with ID below 1, such as the temporary inline objects built during
			' dependency scans, have no stream on disk to read.
			If objID < 1 Then Exit Sub

			lockObj = objDocContainer
			' Locks this object and then the document, so no two threads read stream data at once.
			' Without a document, a fresh lock object stands in so the SyncLock still has a
			' target.
			If IsNothing(lockObj) Then lockObj = New Object

			SyncLock Me
				SyncLock lockObj
					If hasStream = False OrElse IsEncodedStreamLoaded() = True Then Exit Sub

					tmpFileName = ""
					' Val reads the leading number of /Length (resolving an indirect length) and
					' the result is clamped to 0 through Integer.MaxValue before conversion.
					Dim lenVal As Double = Val(GetPropValue("/Length", "0", True))
					If Double.IsNaN(lenVal) OrElse lenVal < 0 Then lenVal = 0
					If lenVal > Integer.MaxValue Then lenVal = Integer.MaxValue
					lenOfBytes = CInt(lenVal)

					GetFileInfo(tmpFileName, fOff, fNum, -1, -1)
					If tmpFileName <> "" AndAlso File.Exists(tmpFileName) Then
						Dim readStart As Long = If(prvDiskStreamStart > 0, prvDiskStreamStart, fOff)
						If readStart < 1 Then readStart = 1
						' Limits the read to the bytes left in the file from the 1-based start: a
						' 1000-byte file with start 901 has 100 bytes left, so a /Length of 500
						' becomes 100.
						Dim availBytes As Long = New FileInfo(tmpFileName).Length - readStart + 1
						If availBytes < 0 Then availBytes = 0
						If lenOfBytes > availBytes Then lenOfBytes = CInt(availBytes)
					End If
					ReDim tmpBytes_InputStream(-1)

					' A known stream start is read directly through the file number. Otherwise the
					' document's resource reader locates the stream starting from the object's
					' file offset.
					If prvDiskStreamStart > 0 Then
						ReDim encodedStreamBytes(lenOfBytes - 1)
						FileNum_Binary_GetBytes(fNum, prvDiskStreamStart, lenOfBytes, tmpBytes_InputStream)
					Else
						objDocContainer.PDFreadFile_GetResourceStreamBytes(tmpFileName, fOff, lenOfBytes, tmpBytes_InputStream, fNum)
					End If
					' A short read only shows a message; processing goes on with whatever bytes
					' were returned.
					If tmpBytes_InputStream.Length <> lenOfBytes Then MsgBox("Failed to read all bytes from file")

					If objDocContainer.IsInputEncrypted = True Then
						Dim tmpBytes_Out() As Byte

						ReDim tmpBytes_Out(-1)
						decodeParmStr = GetPropValue("/DecodeParms", , True)
						If decodeParmStr = "" Then decodeParmStr = GetPropValue("/DP", , True)
						origObjHeadStr = BuildDictHeader_AsStringBuilder(False, Nothing).ToString


						' Decryption is keyed by this object's ID and generation, using the
						' document's input decryption settings.
						objDocContainer.CryptBytes("", tmpBytes_InputStream, tmpBytes_Out, objID, objGen,
						objDocContainer.inputDecryptioninfo, False, True)
						tmpBytes_InputStream = tmpBytes_Out
					End If

					encodedStreamBytes = tmpBytes_InputStream
					' /Length is set from the bytes held, so it matches even after clamping or
					' decryption changed the count.
					SetPropValue("/Length", CStr(encodedStreamBytes.Length))
				End SyncLock
			End SyncLock
		End Sub

		Public Function GetNumProps() As Integer
			Return objProps.Count
		End Function
		''' <summary>
		''' True only for a stream dictionary whose encoded bytes are present in memory.
		''' </summary>
		Public Function IsEncodedStreamLoaded() As Boolean
			If Not hasStream Then Return False
			If IsNothing(encodedStreamBytes) = True Then Return False
			If encodedStreamBytes.Length < 0 Then Return False

			Return True
		End Function
		''' <summary>
		''' Reads the image properties needed to choose a compression. Val turns a missing or
		''' non-numeric property into 0.
		''' </summary>
		Public Sub GetPropValues_ForCompression(ByRef retBitsPerComponent As Integer, ByRef retColorSpace As String,
		 ByRef retWidth As Integer, ByRef retHeight As Integer, ByRef retColors As Integer)
			Dim tmpVal As String = ""

			tmpVal = GetPropValue("/BitsPerComponent", , True)
			retBitsPerComponent = Val(tmpVal)

			tmpVal = GetPropValue("/Width", , True)
			retWidth = Val(tmpVal)
			tmpVal = GetPropValue("/Height", , True)
			retHeight = Val(tmpVal)

			tmpVal = GetPropValue("/ColorSpace", , True)
			retColorSpace = tmpVal
			' Only the three device color spaces set retColors; any other color space leaves the
			' caller's value as it was.
			Select Case retColorSpace
				Case "/DeviceRGB"
					retColors = 3
				Case "/DeviceCMYK"
					retColors = 4
				Case "/DeviceGray"
					retColors = 1
			End Select

		End Sub
		''' <summary>
		''' Returns a copy, so callers may iterate it or change it without touching objProps.
		''' </summary>
		Public Function GetAllProps() As Dictionary(Of String, String)
			Dim ret As Dictionary(Of String, String)

			PDFobj_LoadIntoRAM()
			ret = New Dictionary(Of String, String)(Me.objProps)

			Return ret
		End Function
		''' <summary>
		''' Fills two parallel arrays with the property names and values in the same order; an empty
		''' dictionary gives two zero-length arrays.
		''' </summary>
		Public Sub GetAllProps(ByRef retPropNames() As String, ByRef retPropValues() As String)
			Dim i, ii As Integer

			PDFobj_LoadIntoRAM()
			If objProps.Count = 0 Then
				ReDim retPropNames(-1)
				ReDim retPropValues(-1)
			Else
				ReDim retPropNames(objProps.Count - 1)
				ReDim retPropValues(objProps.Count - 1)
				ii = 0
				For i = 0 To objProps.Count - 1

					retPropNames(ii) = objProps.Keys(i)
					retPropValues(ii) = objProps.Values(i)
					ii += 1
				Next i
				ReDim Preserve retPropNames(ii - 1)
				ReDim Preserve retPropValues(ii - 1)
			End If

		End Sub

		Public Function GetPropName_ByIndex(ByVal propIdx As Integer) As String
			SyncLock Me
				PDFobj_LoadIntoRAM()
				If objProps.Count = 0 Then Return ""
				If propIdx < 0 OrElse propIdx >= GetNumProps() Then Return ""

				Dim tmpIdx As Integer = propIdx
				Return (objProps.Keys(tmpIdx))
			End SyncLock
		End Function
		''' <summary>
		''' Returns the raw value at the index, or defaultReturnValue when the index is out of
		''' range. With resolveIndirectRef, a reference is replaced by the referenced value's text,
		''' or by the dictionary text if the target has no stream. A stream dictionary target keeps
		''' the reference text.
		''' </summary>
		Public Function GetPropValue_ByIndex(ByVal propIdx As Integer, Optional defaultReturnValue As String = "", Optional resolveIndirectRef As Boolean = False) As String
			Dim ret As String
			Dim i As Integer
			Dim tmpPropVal As String
			Dim newID As Integer
			Dim gen As UShort

			SyncLock Me
				PDFobj_LoadIntoRAM()
				If objProps.Count = 0 Then Return defaultReturnValue
				If propIdx < 0 OrElse propIdx >= GetNumProps() Then Return defaultReturnValue

				ret = objProps.Values(propIdx)

				i = propIdx

				If resolveIndirectRef = True Then
					tmpPropVal = objProps.Values(i)

					If PDFstr_ParseObjectRef(tmpPropVal, newID, gen) Then
						Dim tmpRefObj As PDFobj_Object
						tmpRefObj = objDocContainer.FindObject_ByIDandGen(newID, gen)
						tmpRefObj.PDFobj_LoadIntoRAM()


						If tmpRefObj.prvInternalTypeEnum = PDFobjInternalType.Value Then
							Dim tmpVal As PDFobj_Value = DirectCast(tmpRefObj, PDFobj_Value)
							tmpPropVal = tmpVal.GetValue
							ret = tmpPropVal
						ElseIf tmpRefObj.prvInternalTypeEnum = PDFobjInternalType.Dict Then
							Dim tmpDict As PDFobj_Dict = DirectCast(tmpRefObj, PDFobj_Dict)
							If tmpDict.hasStream = False Then
								tmpPropVal = tmpDict.BuildDictHeader_AsString
								ret = tmpPropVal
							End If
						End If
					End If
				End If

				Return ret
			End SyncLock
		End Function
		''' <summary>
		''' Finds the first property with the given name and returns its value through
		''' GetPropValue_ByIndex. /Type is answered from the cached type unless that is "UNKNOWN".
		''' </summary>
		Public Function GetPropValue(ByVal propName As String, Optional defaultReturnValue As String = "",
		 Optional resolveIndirectRef As Boolean = False, Optional propIsInheritable As Boolean = False) As String
			Dim ret As String = defaultReturnValue
			Dim i As Integer
			Dim tmpPropVal As String
			Dim newID As Integer
			Dim gen As UShort

			SyncLock Me
				If propName = "/Type" Then If prvObjTypeStr <> "UNKNOWN" Then Return objType
				PDFobj_LoadIntoRAM()
				If objProps.Count = 0 Then Return defaultReturnValue

				For i = 0 To objProps.Count - 1
					If objProps.Keys(i) = propName Then
						ret = GetPropValue_ByIndex(i, defaultReturnValue, resolveIndirectRef)

						Exit For
					End If
				Next i

				' An inheritable property missing here (empty result) is looked up in the /Parent
				' dictionary, and so on up the chain until a value is found or there is no parent.
				If propIsInheritable = True Then
					If ret = "" Then
						tmpPropVal = GetPropValue("/Parent", , False)
						If tmpPropVal <> "" Then
							PDFstr_ParseObjectRef(tmpPropVal, newID, gen)

							Dim tmpRefObj As PDFobj_Object
							tmpRefObj = objDocContainer.FindObject_ByIDandGen(newID, CInt(gen))
							Dim tmpDict As PDFobj_Dict = DirectCast(tmpRefObj, PDFobj_Dict)
							ret = tmpDict.GetPropValue(propName, defaultReturnValue, resolveIndirectRef, propIsInheritable)
						End If
					End If
				End If
			End SyncLock

			Return ret
		End Function

		Public Sub SetPropValue(propName As String, newValue As StringBuilder)
			SetPropValue(propName, newValue.ToString)
		End Sub
		Public Sub SetPropValue(propName As String, newValue As Integer)
			SetPropValue(propName, CStr(newValue))
		End Sub
		Public Sub SetPropValue(propName As String, newValue As Double)
			SetPropValue(propName, PDFstr_FormatNumber(newValue))
		End Sub
		''' <summary>
		''' Stores an indirect reference to the object, its reference text followed by " R".
		''' </summary>
		Public Sub SetPropValue(propName As String, newValue As PDFobj_Object)
			Dim newVal As String = newValue.objRefStr & " R"
			SetPropValue(propName, newVal)
		End Sub
		''' <summary>
		''' Builds an array of references with a space after each R; two objects give "[&lt;ref1&gt;
		''' R &lt;ref2&gt; R ]", and an empty list gives "[]".
		''' </summary>
		Public Sub SetPropValue(propName As String, newValue As List(Of PDFobj_Object))
			Dim i As Integer
			Dim sb As New StringBuilder

			sb.Append("[")
			For i = 0 To newValue.Count - 1
				sb.Append(newValue(i).objRefStr & " R ")
			Next i
			sb.Append("]")
			SetPropValue(propName, sb)
		End Sub

	End Class

#End Region

End Module
