' Extends the page and base object classes of a PDF object model. On the page side, placement
' requests in inches become content-stream commands. Image and form XObjects all go through
' AddContent_XObjectReferenceEx, which builds the drawing entry, wraps it in q/Q pairs and
' registers the XObject in the page resources. AddContent_Rects does the same for batches of CMYK
' rectangles. On the object side, each object tracks where it lives on disk, is parsed into RAM on
' demand by PDFobj_LoadIntoRAM and PopulateByString, and has its strings decrypted when the input
' is encrypted; MarkObjectAsEdited, the constructor, PDFobj_SetStorageInfo and
' UnloadFromRAMifUnmodified keep the document's edited-object counter and the loaded flag in step
' with the disk offset.
Imports System.Text

Partial Public Module modPDFobj
	Partial Public Class PDFobj_Page

		''' <summary>
		''' Places an image XObject at the given position in inches. A width or height of zero or
		''' less falls back to the image's /Width or /Height value, used directly as an inch figure.
		''' The point size becomes the scale, so a 2 x 1 inch request passes scales of 144 and 72 to
		''' AddContent_XObjectReferenceEx.
		''' </summary>
		Public Sub AddContent_ImageXObject(ByVal xObjImage As PDFobj_Dict, ByVal posXinches As Double, ByVal posYinches As Double, ByVal outWidthInches As Double, ByVal outHeightInches As Double, ByVal refName As String, Optional ByVal addToEndOfPage As Boolean = False)
			Dim strWidth As String
			Dim strHeight As String
			Dim objWidth As Double
			Dim objHeight As Double
			Dim outWidth As Double
			Dim outHeight As Double
			Dim objScaleX As Double
			Dim objScaleY As Double

			' Both lookups default to "0", and Val also turns a missing or non-numeric entry into
			' 0.
			strWidth = xObjImage.GetPropValue("/Width", "0", True, False)
			strHeight = xObjImage.GetPropValue("/Height", "0", True, False)
			objWidth = Val(strWidth)
			objHeight = Val(strHeight)

			If outWidthInches <= 0 Then
				outWidthInches = objWidth
			End If

			If outHeightInches <= 0 Then
				outHeightInches = objHeight
			End If

			outWidth = outWidthInches * 72
			outHeight = outHeightInches * 72
			objScaleX = 1
			objScaleY = 1
			' An image is drawn into a 1 x 1 unit square, so its scale is the output size in points.
			objScaleX = outWidth
			objScaleY = outHeight

			AddContent_XObjectReferenceEx(xObjImage, posXinches, posYinches, refName, addToEndOfPage, objScaleX, objScaleY)
			'scale to 1x1
		End Sub


		Public Sub AddContent_FormXObject_AtTopLeft(ByVal xObjForm As PDFobj_Dict, Optional ByVal addToEndOfPage As Boolean = False)

			' An empty reference name makes AddContent_XObjectReferenceEx pick a free resource
			' name itself.
			AddContent_FormXObject_AtTopLeft(xObjForm, "", addToEndOfPage)
		End Sub


		''' <summary>
		''' Puts the form's box against the top of the page. PDF's y axis runs up from the bottom,
		''' so the y offset is page height minus form height, converted from points to inches. For a
		''' 792 point page and a 72 point tall /BBox, y = (792 - 72) / 72 = 10 inches, with x fixed
		''' at 0.
		''' </summary>
		Public Sub AddContent_FormXObject_AtTopLeft(ByVal xObjForm As PDFobj_Dict, ByVal refName As String, Optional ByVal addToEndOfPage As Boolean = False)
			Dim pageHeight As Double = 0
			Dim RECTstring As String
			Dim p1 As PointF
			Dim p2 As PointF
			Dim objWidth As Double
			Dim objHeight As Double
			Dim objPosX As Double
			Dim objPosY As Double


			' A literal is given for the width, so only pageHeight, in points, is read back here.
			GetSize_Pts(0, pageHeight)


			RECTstring = xObjForm.GetPropValue("/BBox", "", False, False)
			p1 = New PointF()
			p2 = New PointF()
			' Fills p1 and p2 with the box corners and objWidth/objHeight with its size in points;
			' only the height affects placement.
			Call PDFstr_RECT_GetInfo(RECTstring, p1, p2, objWidth, objHeight)

			objPosX = 0
			objPosY = ((pageHeight - objHeight) / 72)


			AddContent_FormXObject(xObjForm, refName, addToEndOfPage, objPosX, objPosY)
		End Sub


		Public Sub AddContent_FormXObject(ByVal xObjForm As PDFobj_Dict, Optional ByVal addToEndOfPage As Boolean = False, Optional ByVal posXinches As Double = 0, Optional ByVal posYinches As Double = 0)
			AddContent_FormXObject(xObjForm, "", addToEndOfPage, posXinches, posYinches)
		End Sub


		''' <summary>
		''' Form XObjects are drawn at their own size, so the scale factors keep their default of 1;
		''' images instead scale up from the unit square.
		''' </summary>
		Public Sub AddContent_FormXObject(ByVal xObjForm As PDFobj_Dict, ByVal refName As String, Optional ByVal addToEndOfPage As Boolean = False, Optional ByVal posXinches As Double = 0, Optional ByVal posYinches As Double = 0)

			AddContent_XObjectReferenceEx(xObjForm, posXinches, posYinches, refName, addToEndOfPage)
		End Sub


		Public Overloads Sub AddContent_XObjectReferenceEx(ByVal xObjForm As PDFobj_Dict, ByVal posXinches As Double, ByVal posYinches As Double, Optional ByVal addToEndOfPage As Boolean = False, Optional ByVal outScaleX As Double = 1, Optional ByVal outScaleY As Double = 1)
			Call AddContent_XObjectReferenceEx(xObjForm, posXinches, posYinches, "", addToEndOfPage, outScaleX, outScaleY)
		End Sub


		''' <summary>
		''' Shared placement routine for the image and form helpers. A blank refName is replaced by
		''' a free name from the page dictionary. The position is converted from inches to points
		''' before the stream entry is built. The XObject is recorded under /XObject with that same
		''' name, so the drawing command and the resource entry match.
		''' </summary>
		Public Overloads Sub AddContent_XObjectReferenceEx(ByVal xObjForm As PDFobj_Dict, ByVal posXinches As Double, ByVal posYinches As Double, ByVal refName As String, Optional ByVal addToEndOfPage As Boolean = False, Optional ByVal outScaleX As Double = 1, Optional ByVal outScaleY As Double = 1)
			If refName = "" Then refName = objDict.Resources_GetFreeResourceRefName(xObjForm)
			Dim cmdBegin As String = ""
			Dim cmdEnd As String = ""

			Dim strStream As String
			strStream = PDFstr_BuildStreamEntry_XObjectRef(posXinches * 72, posYinches * 72, refName, outScaleX, outScaleY)
			' Appending to the end puts the q in cmdBegin and the first Q in cmdEnd as a pair,
			' then draws inside a separate q/Q. Otherwise the drawing is self-contained in
			' cmdBegin and cmdEnd stays empty.
			If addToEndOfPage = True Then cmdBegin = "q" & vbLf
			If addToEndOfPage = True Then cmdEnd = vbLf & "Q" & vbLf & "q" & vbLf & strStream & vbLf & "Q" & vbLf
			If addToEndOfPage = False Then cmdBegin = "q" & vbLf & strStream & vbLf & "Q" & vbLf
			If addToEndOfPage = False Then cmdEnd = ""
			AddContent_Command(cmdBegin, cmdEnd, addToEndOfPage)

			objDict.Resources_AddResourceRef(xObjForm.objID, xObjForm.objGen, refName, "/XObject")
		End Sub


		''' <summary>
		''' Draws rectCount filled CMYK rectangles in one q/Q block. The four color arrays are
		''' indexed in step with the rectangle array, so each needs at least rectCount entries; a
		''' rectCount of 0 gives an empty block. A rectangle at X=1, Y=2 inches sized 0.5 x 0.25
		''' becomes 72, 144, 36 and 18 points.
		''' </summary>
		Public Sub AddContent_Rects(ByRef arrayRectsInches() As RectangleF, ByRef rectColorsC() As Integer, ByRef rectColorsM() As Integer, ByRef rectColorsY() As Integer, ByRef rectColorsK() As Integer, ByVal rectCount As Integer, Optional ByVal addToEndOfPage As Boolean = False)
			Dim cmdBegin As String = ""
			Dim cmdEnd As String = ""

			Dim sbStream As StringBuilder
			sbStream = New StringBuilder

			Dim i As Integer
			Dim posXpts As Double
			Dim posYpts As Double
			Dim sizeWidthPts As Double
			Dim sizeHeightPts As Double
			For i = 0 To rectCount - 1
				posXpts = arrayRectsInches(i).X * 72
				posYpts = arrayRectsInches(i).Y * 72
				sizeWidthPts = arrayRectsInches(i).Width * 72
				sizeHeightPts = arrayRectsInches(i).Height * 72
				sbStream.Append(PDFstr_BuildStreamEntry_Rect_CMYK((posXpts), (posYpts), (sizeWidthPts), (sizeHeightPts), rectColorsC(i), rectColorsM(i), rectColorsY(i), rectColorsK(i)))
			Next i

			' Same begin/end wrapping scheme as AddContent_XObjectReferenceEx.
			If addToEndOfPage = True Then cmdBegin = "q" & vbLf
			If addToEndOfPage = True Then cmdEnd = vbLf & "Q" & vbLf & "q" & vbLf & sbStream.ToString & vbLf & "Q" & vbLf
			If addToEndOfPage = False Then cmdBegin = "q" & vbLf & sbStream.ToString & vbLf & "Q" & vbLf
			If addToEndOfPage = False Then cmdEnd = ""

			AddContent_Command(cmdBegin, cmdEnd, addToEndOfPage)
		End Sub

	End Class

'--------------------------
	Partial Public MustInherit Class PDFobj_Object
		''' <summary>
		''' Fixed at construction and may be Nothing; the disk and counter code checks it before
		''' use.
		''' </summary>
		Protected Friend ReadOnly objDocContainer As PDFobj_Document = Nothing
		Protected Friend objID As Integer = 0
		Protected Friend objGen As UShort = 0
		''' <summary>
		''' Key into the document's InternalObjects, built by ArrayPDFobjSORTED_CombineIDandGen.
		''' DeleteObject resets it and objRefStr to these defaults.
		''' </summary>
		Protected Friend objKeyStr As String = "0000000000|00000"
		Protected Friend objRefStr As String = "0 0"

		Protected Friend objEncKey As String = ""
		''' <summary>
		''' Selects the Value or Dict handling in every method below; set only by the constructor.
		''' </summary>
		Protected Friend ReadOnly prvInternalTypeEnum As PDFobjInternalType = PDFobjInternalType.Unknown
		''' <summary>
		''' PDFobj_LoadIntoRAM returns early while this is True, and UnloadFromRAMifUnmodified
		''' clears it.
		''' </summary>
		Protected Friend prvDataIsLoadedInObject As Boolean = False


		''' <summary>
		''' Disk location. A prvDiskContainerObjID above 0 with prvDiskIdxInContainer above -1 means
		''' the object sits at that index inside an object stream, not directly in the file.
		''' </summary>
		Private prvDiskFN As String = ""
		Private prvDiskFNum As Long = -1
		Private prvDiskOffset As Long = -1
		Private prvDiskIdxInContainer As Short = -1
		Private prvDiskContainerObjID As Integer = -1

		''' <summary>
		''' UNKNOWN tells the objType getter that the dictionary has not been parsed yet.
		''' </summary>
		Protected Friend prvObjTypeStr As String = "UNKNOWN"

		Protected Friend prvDiskTotalSize As Integer = -1 'how many bytes the entire object takes up on disk
		Protected Friend prvDiskHeaderStart As Long = -1  'the FilePos where the object header starts (or has started)
		Protected Friend prvDiskHeaderSize As Integer = -1 'how many bytes the object's header takes up on disk
		Protected Friend prvDiskStreamStart As Long = -1 'the FilePos where the object's stream starts (or has started), if there is no stream, this absolutely MUST be set to -1
		Public Tag As String = ""

		''' <summary>
		''' Non-dictionaries always report an empty type. For a dictionary still on UNKNOWN, the
		''' loaded flag is cleared first, because PDFobj_LoadIntoRAM returns at once while it is
		''' set. This forces a fresh parse before returning whatever prvObjTypeStr then holds.
		''' </summary>
		Protected Friend Property objType As String
			Get
				If Not (prvInternalTypeEnum = PDFobjInternalType.Dict) Then
					prvObjTypeStr = ""
					Return ""
				Else
					If (prvObjTypeStr = "UNKNOWN") Then
						prvDataIsLoadedInObject = False
						Call PDFobj_LoadIntoRAM()
					End If
					Return prvObjTypeStr
				End If
			End Get
			Set(ByVal value As String)
				prvObjTypeStr = value
			End Set
		End Property

		'DO NOT STORE this object in a DIFFERENT container from where it is stored (not even deeper in O(1) - nope)

		Protected Friend Function GetFullyResolvedString() As String
			' Collects this object and the objects it references, then renders each one as text: a
			' dictionary as its header, plus its decoded stream between stream and endstream; a
			' value as its raw value. Each text is passed through PDFstr_ChangeReferences with the
			' full ID, generation and text tables, and the results are joined one per line.
			Dim objList As New List(Of PDFobj_Object)
			Dim ObjReqCount As Integer = 0
			Call GetRequiredObjects(objList, ObjReqCount, True)

			Dim DictFoo As PDFobj_Dict = Nothing
			Dim ValueFoo As PDFobj_Value = Nothing
			' With no required objects these arrays have upper bound -1, both loops are skipped
			' and the result is an empty string.
			Dim retObjReqIDs(ObjReqCount - 1) As Integer
			Dim retObjReqGens(ObjReqCount - 1) As UShort
			Dim retObjReqStrings(ObjReqCount - 1) As String
			Dim StreamData As New StringBuilder

			Dim i As Integer
			' objList comes from a SortedList, so objects are handled in key order, not discovery
			' order.
			For i = 0 To (ObjReqCount - 1)
				If (objList(i).prvInternalTypeEnum = PDFobjInternalType.Dict) Then
					DictFoo = objList(i)
					If (DictFoo.hasStream = True) Then
						StreamData = DictFoo.GetStreamBytes_Decoded_AsUnformattedStringBuilder()
					End If

					retObjReqStrings(i) = DictFoo.BuildDictHeader_AsString()
					If (DictFoo.hasStream = True) Then
						retObjReqStrings(i) &= vbLf & "stream" & vbLf & StreamData.ToString & vbLf & "endstream" & vbLf
					End If
				ElseIf (objList(i).prvInternalTypeEnum = PDFobjInternalType.Value) Then
					ValueFoo = objList(i)
					retObjReqStrings(i) = ValueFoo.GetValue()
				End If

				retObjReqIDs(i) = objList(i).objID
				retObjReqGens(i) = objList(i).objGen
			Next

			Dim retValSB As New StringBuilder
			Dim retVal As String = ""
			For i = 0 To (ObjReqCount - 1)
				retVal = PDFstr_ChangeReferences(retObjReqStrings(i), retObjReqIDs, retObjReqGens, retObjReqStrings, False)
				retValSB.AppendLine(retVal)
			Next

			Return retValSB.ToString
		End Function


		''' <summary>
		''' Replaces the object's content from text. Setting prvDiskFNum to -1 first makes
		''' PopulateByString skip its decryption branches. Dictionaries get the loaded flag set
		''' here, because PopulateByString sets it only for values. The object is then marked edited
		''' so it stays in RAM and is counted.
		''' </summary>
		Protected Friend Sub ModifyByString(ByVal theString As String, Optional ByVal dictResolveReferences As Boolean = False)
			prvDiskFNum = -1
			Call PopulateByString(theString, dictResolveReferences)
			If (Me.prvInternalTypeEnum = PDFobjInternalType.Dict) Then Me.prvDataIsLoadedInObject = True

			Call MarkObjectAsEdited()
		End Sub

		''' <summary>
		''' Parses text into this object while holding a lock on the instance. A value has trailing
		''' whitespace trimmed and may have a string literal decrypted. A dictionary is split into
		''' property/value pairs, can have indirect references inlined, and has its string values
		''' decrypted unless an exclusion applies.
		''' </summary>
		Protected Friend Sub PopulateByString(ByVal theString As String, Optional ByVal dictResolveReferences As Boolean = False)
			Dim theStrLen As Integer
			Dim cpos As Integer
			Dim cLen As Integer
			Dim cAsc As Integer

			SyncLock Me 'only allow ONE thread access to this object instance AT A TIME (we're editing values)
				Dim didEncStr As Boolean = False
				If (Me.prvInternalTypeEnum = PDFobjInternalType.Value) Then 'this should probably be abstracted into the PDFobj_Value class...
					cLen = theString.Length
					theStrLen = (theString.Length)
					' Removes trailing PDF whitespace one character at a time and stops at the
					' first other character; it runs at most the original length times.
					For cpos = theStrLen To 1 Step -1
						cAsc = Asc(Right(theString, 1))
						If (PDFread_SpaceChars(cAsc) = True) Then
							theString = Left(theString, theString.Length - 1)
						Else
							Exit For
						End If
					Next

					If (IsNothing(objDocContainer) = False) Then
						If (objDocContainer.IsInputEncrypted() = True) Then
							If (prvDiskFNum > -1) Then 'not necessary to edit the encryption dictionary (that needs to be kept in plaintext), also skips newly inserted objects
								If (PDFstr_IsString(theString) = True) Then 'only modify strings, modifiy nothing else (objects, numbers, dictionaries, etc, aren't modified)
									' The encryption dictionary is never decrypted; it is matched
									' by its "ID Gen R" reference text.
									If (CStr(objID) & " " & CStr(objGen) & " R") <> objDocContainer.inputDecryptioninfo.objEncryptDictRef Then
										Dim origStr As String = theString
										Dim theStringUNESC As String = PDFstr_PDFstringToString(origStr)
										Dim decStr As String = objDocContainer.DecryptString(theStringUNESC, objID, objGen)

										' The third argument tells the formatter whether the
										' original was written in hex form.
										Dim fmtStr As String = PDFstr_FormatTextForOutput(decStr, decStr.Length, origStr.StartsWith("<"))
										' Keeps the original first and last characters as
										' delimiters around the reformatted plaintext.
										theString = origStr(0) & fmtStr & origStr(origStr.Length - 1)
									End If
								End If
							End If
						End If
					End If

					CType(Me, AFPviewer.modPDFobj.PDFobj_Value).theValue = theString

					' An empty value counts as not loaded, so a later PDFobj_LoadIntoRAM reads it
					' from disk again.
					If (theString <> "") Then
						Me.prvDataIsLoadedInObject = True
					Else
						Me.prvDataIsLoadedInObject = False
					End If

					' Values carry no type, matching the empty result of the objType getter.
					Me.prvObjTypeStr = ""
				ElseIf (Me.prvInternalTypeEnum = PDFobjInternalType.Dict) Then
					Dim retIsArray As Boolean = False
					Dim stopAtStream As Boolean = True
					Dim retProps(0) As String
					Dim retVals(0) As String

					Dim resetIdx As Integer = 0
					Call PDFstr_GetPropsAndValuesFromDict(theString, retProps, retVals, resetIdx, stopAtStream)
					' When asked, each value that parses as an indirect reference is inlined: a
					' value object by its value, a dictionary without a stream by its header text.
					' Stream dictionaries keep the reference, since a PDF stream cannot be written
					' inline.
					If (dictResolveReferences = True) Then

						Dim tmpObj As PDFobj_Object = Nothing
						Dim tmpVal As PDFobj_Value = Nothing
						Dim tmpDict As PDFobj_Dict = Nothing
						Dim i As Integer
						Dim objRefID As Integer
						Dim objRefGen As UShort
						For i = 0 To (retProps.Length - 1)
							If (PDFstr_ParseObjectRef(retVals(i), objRefID, objRefGen) = True) Then
								tmpObj = Me.objDocContainer.FindObject_ByIDandGen(objRefID, objRefGen)
								tmpObj.PDFobj_LoadIntoRAM()


								Select Case (tmpObj.prvInternalTypeEnum)
									Case PDFobjInternalType.Value
										tmpVal = tmpObj
										retVals(i) = tmpVal.GetValue()
									Case PDFobjInternalType.Dict
										tmpDict = tmpObj
										If (tmpDict.hasStream = False) Then
											retVals(i) = tmpDict.BuildDictHeader_AsString()
										End If
								End Select
							End If
						Next
					End If
					If (IsNothing(objDocContainer) = False) Then
						If (objDocContainer.IsInputEncrypted() = True) Then
							' Only objects read from a file are decrypted. ModifyByString sets
							' this number to -1, so replacement text is not decrypted.
							If (prvDiskFNum > -1) Then 'not necessary to edit the encryption dictionary (that needs to be kept in plaintext), also skips newly inserted objects
								Dim i As Integer
								For i = 0 To (retProps.Length - 1)
									If (PDFstr_IsString(retVals(i)) = True) Then 'only modify strings, modifiy nothing else (objects, numbers, dictionaries, etc, aren't modified)
										Dim doNotDecryptStr As Boolean = False

										' No decryption for objects inside an object stream, whose
										' strings PDF does not encrypt separately. The same holds
										' for the encryption dictionary (by identity or by
										' reference), objects with objID below 1, and the object
										' the document holds as objInfo.
										If (prvDiskContainerObjID > 0) Then
											doNotDecryptStr = True
										End If
										If (Me Is objDocContainer.inputDecryptioninfo.objEncryptDictObj) Then
											doNotDecryptStr = True
										End If

										If (CStr(objID) & " " & CStr(objGen) & " R") = objDocContainer.inputDecryptioninfo.objEncryptDictRef Then
											doNotDecryptStr = True
										End If
										If (objID < 1) Then
											doNotDecryptStr = True
										End If
										If (objDocContainer.objInfo Is Me) Then
											doNotDecryptStr = True
										End If

										If (doNotDecryptStr = False) Then
											Dim origStr As String = retVals(i)

											Dim theStringUNESC As String = PDFstr_PDFstringToString(origStr)
											Dim decStr As String = objDocContainer.DecryptString(theStringUNESC, objID, objGen)

											Dim fmtStr As String = PDFstr_FormatTextForOutput(decStr, decStr.Length, origStr.StartsWith("<"))
											retVals(i) = origStr(0) & fmtStr & origStr(origStr.Length - 1)
											' Makes the method call MarkObjectAsEdited at the end,
											' so the decrypted text is kept in RAM.
											didEncStr = True
										End If
									ElseIf (PDFstr_IsDictionary(retVals(i)) = True) Then 'dicts will contain strings, if we want to edit them, start editing here... and set didEncStr = true to generate a new obj stream for them. (this should be recursive)
										' Nested dictionaries are passed through a temporary
										' PDFobj_Dict and rebuilt with BuildDictHeader_AsString;
										' didEncStr is not set for them.
										Dim encDict As New PDFobj_Dict(objDocContainer, 0, 0, "", 0, -1, -2, -1, retVals(i))
										Dim encDictStr As String = encDict.BuildDictHeader_AsString(False, Nothing)
										retVals(i) = encDictStr
									End If
								Next
							End If
						End If
					End If

					CType(Me, AFPviewer.modPDFobj.PDFobj_Dict).SetAllProps(retProps, retVals)
				End If


				If (didEncStr = True) Then
					Call MarkObjectAsEdited()
				End If

			End SyncLock
		End Sub

		''' <summary>
		''' Detaches the object from its disk copy. Loading must happen before the offset is
		''' cleared, because PDFobj_LoadIntoRAM reads nothing once the offset is -1. The counter is
		''' raised only on the step from a real offset to -1, so a second call on an edited object
		''' does not count it twice.
		''' </summary>
		Protected Friend Sub MarkObjectAsEdited()
			'clears all "unmodified" memory from this object and marks it as edited so that it will "NOT" be unloaded from RAM!
			If (Me.prvDataIsLoadedInObject = False) Then Call PDFobj_LoadIntoRAM()

			If (Me.prvInternalTypeEnum = PDFobjInternalType.Dict) Then
				Dim DictFoo As PDFobj_Dict = Me
				If (DictFoo.IsEncodedStreamLoaded() = False) Then
					Call DictFoo.PopulateEncodedStream()
				End If
			End If

			If (Me.prvDiskOffset <> -1) Then
				If Not (IsNothing(objDocContainer)) Then
					objDocContainer.IncrementNumEditedObjsInRAM()
				End If
			End If

			Me.prvDiskOffset = -1
		End Sub

		Protected Friend Sub UnloadFromRAMifUnmodified()
			'DO NOT let this be overriden or used by base-classes, bring this method itself down as-is into derived classes and modify it there
			'so I can keep the code synchronized in this method for avoiding memory leaks
			SyncLock Me 'only allow ONE thread access to this object instance AT A TIME (we're editing values)
				Dim noLoad_FN As String = ""
				Dim noLoad_Offset As Long
				Dim noLoad_FNum As Long
				Dim noLoad_ConID As Integer
				Dim noLoad_IdxInCon As Short

				Me.GetFileInfo(noLoad_FN, noLoad_Offset, noLoad_FNum, noLoad_ConID, noLoad_IdxInCon)

				' An object with a positive offset but no open file number has nothing to reload
				' from, so it stays loaded; leaving the SyncLock with Exit Sub releases the lock.
				If (noLoad_FNum < 1) Then
					If (noLoad_Offset > 0) Then
						Exit Sub
					End If
				End If


				If (noLoad_FN <> "" AndAlso noLoad_FNum > 0 AndAlso noLoad_Offset > 0) OrElse (objID < 1) Then 'we either unload (do something) if we have file-stream information (objID=0 for non-toplevel), otherwise, fall thru to the rest of the code and set the "Me.prvDataIsLoadedInObject = False" (the object is new/changed in RAM, but we need to allow it to be marked as unloaded on disk - but NOT here... )  So we check the objID for the edge-condition.

					If (prvInternalTypeEnum = PDFobjInternalType.Dict) Then
						Dim tmpDICTobj As PDFobj_Dict = Me
						'clear headers ONLY if loaded from disk
						Dim noLoad_propsList(0) As String
						Dim noLoad_valuesList(0) As String

						' Dictionaries drop their parsed data only when read from disk. Values are
						' cleared whenever the outer test passes, including objects with objID
						' below 1 and offset -1. Such a Dict keeps its props but is still flagged
						' not loaded.
						If (tmpDICTobj.prvDiskOffset > 0) Then
							SyncLock (tmpDICTobj.objProps) 'make sure no thread has this dict-object locked (modifying its content)

								'If its not modified, unload the stream's decoded data
								Call tmpDICTobj.UnloadStreamFromRAM(True, True)
								Call tmpDICTobj.SetAllProps(noLoad_propsList, noLoad_valuesList)
							End SyncLock
						End If
					ElseIf (prvInternalTypeEnum = PDFobjInternalType.Value) Then
						Dim tmpVALUEobj As PDFobj_Value = Me
						'if unmodified but loaded from disk - unload it always! (all adjustments should always be done in memory)

						tmpVALUEobj.theValue = ""
					Else
						'can't happen
					End If
					Me.prvDataIsLoadedInObject = False
				End If
			End SyncLock
		End Sub


		''' <summary>
		''' Copies the stored disk location out unchanged; it always returns True.
		''' </summary>
		Public Function GetFileInfo(ByRef retFileName As String, ByRef retFileOffset As Long, ByRef retOpenFileNumber As Long, ByRef retContainerID As Integer, ByRef retIdxInContainer As Short) As Boolean
			retFileName = Me.prvDiskFN
			retFileOffset = Me.prvDiskOffset

			retContainerID = Me.prvDiskContainerObjID
			retIdxInContainer = Me.prvDiskIdxInContainer

			retOpenFileNumber = Me.prvDiskFNum
			Return True
		End Function


		''' <summary>
		''' Parses the object from disk on demand. It does nothing for objects with objID below 1,
		''' objects already loaded, and edited ones with offset -1. Objects inside an object stream
		''' are taken by index from the container's decoded stream; other objects are read at their
		''' own offset and parsed by type.
		''' </summary>
		Protected Friend Sub PDFobj_LoadIntoRAM()
			Dim containerOffset As Long
			Dim containerFN As String
			Dim containerFNum As Long
			Dim containerHeader As String
			Dim containerObj As PDFobj_Object
			Dim containerDict As PDFobj_Dict
			Dim headerHasStream As Boolean
			Dim streamOffset As Long
			Dim streamFN As String
			Dim streamFNum As Long
			Dim streamHeader As String
			Dim streamObj As PDFobj_Object
			Dim streamDict As PDFobj_Dict
			Dim strFilter As String
			Dim strDecodeParms As String
			Dim strDP As String
			Dim streamLength As Integer
			Dim firstOffset As Integer
			Dim numObjs As Integer
			Dim strLength As String
			Dim decodedBytes() As Byte
			Dim objString As String
			Dim lenRefID As Integer
			Dim lenRefGen As UShort

			SyncLock Me 'only allow ONE thread access to this object instance AT A TIME
				If (objID < 1) Then Exit Sub
				If (prvDataIsLoadedInObject = True) Then Exit Sub
				If (prvDiskOffset = -1) Then Exit Sub

				' For an object inside an object stream, prvDiskOffset and prvDiskFN locate the
				' container stream's header, not this object, and the container is found by ID
				' with generation 0.
				If (prvDiskContainerObjID > 0 AndAlso prvDiskIdxInContainer > -1) Then
					containerOffset = prvDiskOffset
					containerFN = prvDiskFN
					containerFNum = prvDiskFNum
					headerHasStream = False
					containerHeader = objDocContainer.PDFreadFile_GetEntireObjectHeader(containerFN, containerOffset, headerHasStream, containerFNum, Nothing)
					containerObj = objDocContainer.FindObject_ByIDandGen(prvDiskContainerObjID, 0)
					containerDict = containerObj
					containerDict.hasStream = True
				End If

				If (prvDiskContainerObjID > 0 AndAlso prvDiskIdxInContainer > -1) Then
					streamOffset = prvDiskOffset
					streamFN = prvDiskFN
					streamFNum = prvDiskFNum
					headerHasStream = False
					streamHeader = objDocContainer.PDFreadFile_GetEntireObjectHeader(streamFN, streamOffset, headerHasStream, streamFNum, Nothing)
					streamObj = objDocContainer.FindObject_ByIDandGen(prvDiskContainerObjID, 0)
					streamDict = streamObj
					streamDict.hasStream = True
					strFilter = PDFstr_GetResourceItemValue(streamHeader, "/Filter", "")
					strDecodeParms = PDFstr_GetResourceItemValue(streamHeader, "/DecodeParms", "")
					strDP = PDFstr_GetResourceItemValue(streamHeader, "/DP", "")
					' /DP is the short form of /DecodeParms and is used only when the full key is
					' absent.
					If (strDecodeParms = "" And strDP <> "") Then strDecodeParms = strDP
					streamLength = -1
					' In an object stream, /First is the byte offset of the first object in the
					' decoded data and /N is the object count; Val gives 0 when either key is
					' missing.
					firstOffset = CInt(Val(PDFstr_GetResourceItemValue(streamHeader, "/First", "")))
					numObjs = CInt(Val(PDFstr_GetResourceItemValue(streamHeader, "/N", "")))
					strLength = PDFstr_GetResourceItemValue(streamHeader, "/Length", "")
					' /Length may itself be an indirect reference ending in " R", in which case
					' the number is read from that value object.
					If (Right(strLength, 2) = " R") Then
						PDFstr_ParseObjectRef(strLength, lenRefID, lenRefGen)
						Dim lenObj As PDFobj_Object = objDocContainer.FindObject_ByIDandGen(lenRefID, lenRefGen)
						Dim lenVal As PDFobj_Value = lenObj
						strLength = lenVal.GetValue()
						streamLength = CInt(Val(strLength))
					Else
						streamLength = CInt(Val(strLength))
					End If

					ReDim decodedBytes(0)
					streamDict.GetStreamBytes_Decoded(decodedBytes)
					' The object's text is picked from the decoded data by prvDiskIdxInContainer.
					' A dictionary found here gets hasStream = False, because stream objects
					' cannot be stored inside an object stream.
					objString = PDFobjStream_ReadObject(decodedBytes, firstOffset, numObjs, prvDiskIdxInContainer, False)
					If (PDFstr_IsDictionary(objString) = True) Then
						Dim thisDict As PDFobj_Dict = Me
						thisDict.PopulateByString(objString, False)
						thisDict.hasStream = False
					Else
						Dim thisValue As PDFobj_Value = Me
						thisValue.PopulateByString(objString, False)
					End If
					' Leaves before the shared flag update at the end, so on this path only
					' PopulateByString affects the loaded flag.
					Exit Sub
				End If

				Select Case (prvInternalTypeEnum)
					Case PDFobjInternalType.Value
						Dim valObj As PDFobj_Value = Me
						' Skips rereading when the value already holds text and is flagged loaded.
						If Not (valObj.theValue <> "" AndAlso valObj.prvDataIsLoadedInObject = True) Then
							headerHasStream = False
							valObj.PopulateByString(objDocContainer.PDFreadFile_GetEntireObjectHeader(prvDiskFN, prvDiskOffset, headerHasStream, prvDiskFNum, Me), False)
						End If
					Case PDFobjInternalType.Dict
						Dim dictObj As PDFobj_Dict = Me
						If Not (dictObj.GetNumProps() > 0 AndAlso dictObj.prvDataIsLoadedInObject = True) Then
							Dim dictHasStream As Boolean = False
							Dim dictHeader As String = objDocContainer.PDFreadFile_GetEntireObjectHeader(prvDiskFN, prvDiskOffset, dictHasStream, prvDiskFNum, Me)
							' A header not starting with "<" is reported in a message box showing
							' objKeyStr, and parsing still goes on.
							If (CStr(dictHeader(0)) <> "<") Then
								MsgBox(objKeyStr, MsgBoxStyle.OkOnly, Nothing)
							End If
							dictObj.PopulateByString(dictHeader, False)
							' hasStream follows the reader's report of whether a stream follows
							' the header.
							dictObj.hasStream = dictHasStream
						End If
				End Select

				prvDataIsLoadedInObject = True
			End SyncLock
		End Sub

		''' <summary>
		''' Clears the outputs and gathers objects through GetRequiredObjects_PRV into a
		''' string-keyed SortedList, so the list comes back in key order.
		''' </summary>
		Public Sub GetRequiredObjects(ByRef retObjs As List(Of PDFobj_Object), ByRef retReqCount As Integer, ByVal recurseRefs As Boolean)
			retObjs.Clear()
			retReqCount = 0

			Dim foundObjs As New SortedList(Of String, PDFobj_Object)
			Call GetRequiredObjects_PRV(foundObjs, retReqCount, recurseRefs)

			retObjs.AddRange(foundObjs.Values)
		End Sub

		''' <summary>
		''' Removes the object from the document's table under a lock on that table, then unloads
		''' it. Its ID, generation, reference and key are then reset to defaults, so later code
		''' treats it as an object with objID 0. The key is copied first because objKeyStr is
		''' overwritten at the end.
		''' </summary>
		Protected Friend Sub DeleteObject() 'this is mostly just for marking documents that are to be updated as deleted... (we must remove it from the disk-writing operations)
			Dim tmpObjKey As String = Me.objKeyStr
			SyncLock Me.objDocContainer.InternalObjects
				Me.objDocContainer.InternalObjects.Remove(tmpObjKey)
			End SyncLock

			Me.UnloadFromRAMifUnmodified()
			Me.objID = 0
			Me.objGen = 0
			Me.objRefStr = "0 0"
			Me.objKeyStr = "0000000000|00000"
		End Sub

		''' <summary>
		''' Records identity and disk location. An offsetOnDisk of -1 marks the object as new, so it
		''' is marked edited right away.
		''' </summary>
		Public Sub New(ByVal objInternalType As PDFobjInternalType, ByVal containerDoc As PDFobj_Document, ByVal objID As Integer, ByVal objGen As UShort, ByVal diskFileName As String, ByVal diskFNum As Long, Optional ByVal offsetOnDisk As Long = -1, Optional ByVal containerObjID As Integer = -1, Optional ByVal idxInContainer As Short = -1)
			Me.objDocContainer = containerDoc
			Me.objID = objID
			Me.objGen = objGen
			Me.objRefStr = CStr(objID) & " " & CStr(objGen)
			Me.objKeyStr = ArrayPDFobjSORTED_CombineIDandGen(objID, objGen)

			Me.prvDiskFN = diskFileName
			Me.prvDiskFNum = diskFNum
			Me.prvDiskOffset = offsetOnDisk
			Me.prvDiskContainerObjID = containerObjID
			Me.prvDiskIdxInContainer = idxInContainer
			Me.prvInternalTypeEnum = objInternalType

			' MarkObjectAsEdited counts only a step away from a real offset, and this offset is
			' already -1. So the constructor counts new objects itself, once each and only when
			' objID is above 0.
			If (offsetOnDisk = -1) Then
				Call Me.MarkObjectAsEdited()
				If Not (IsNothing(objDocContainer)) AndAlso objID > 0 Then

					objDocContainer.IncrementNumEditedObjsInRAM()
				End If
			End If
		End Sub


		''' <summary>
		''' Moves the object between edited and on-disk states and adjusts the counter to match.
		''' Going from -1 to a positive offset lowers it atomically; going from a positive offset to
		''' -1 raises it; other changes leave it alone. An edited object saved at offset 1500 lowers
		''' the count by one.
		''' </summary>
		Protected Friend Sub PDFobj_SetStorageInfo(ByVal diskFNum As Long, ByVal diskFileName As String, ByVal diskObjectOffset As Long, Optional ByVal containerObjID As Integer = -1, Optional ByVal idxInContainer As Short = -1)

			If Not (IsNothing(objDocContainer)) Then
				If (Me.prvDiskOffset = -1 AndAlso diskObjectOffset > 0) Then
					System.Threading.Interlocked.Decrement(objDocContainer.numEditedObjectsInRAM)
				End If
				If (Me.prvDiskOffset > 0 AndAlso diskObjectOffset = -1) Then
					objDocContainer.IncrementNumEditedObjsInRAM()
				End If
			End If

			prvDiskOffset = diskObjectOffset
			prvDiskFN = diskFileName
			prvDiskIdxInContainer = idxInContainer
			prvDiskContainerObjID = containerObjID
			prvDiskFNum = diskFNum
		End Sub

	End Class

End Module
