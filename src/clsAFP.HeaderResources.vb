' Reads and writes the structured fields that make up a file's header resources.
' AFPread_LoadHeaderResources walks a file one field at a time. It decodes each BR and BMM field
' through AFP_GetBRinfo_Bytes and AFP_GetBMMinfo_Bytes, and fills the shared
' AFPread_RES_Array/AFPread_RES_Count cache, which is keyed on AFPread_RES_CurrentFN.
' AFPread_FindResource and AFPread_GetOnlyPageDefName call the loader first and then query that
' cache; a name not in the cache is searched for as a file in semicolon-separated directories and,
' once found, appended to the cache. AFPfile_GetHeaderSize and AFPfile_IsFileRenderableObject scan
' fields on their own file handles and leave the cache alone. The AFP_Build*string functions
' assemble field data and prepend a prefix from AFP_CreateFieldPrefix or AFP_CreateBasicField.
Partial Friend Class clsAFP


#Region "Header resources..."

	''' <summary>
	''' Field identifiers compared against the TripletID that AFPfile_ReadField returns. AFP_BDT
	''' ends the scan in AFPfile_GetHeaderSize, AFP_BDT and AFP_EDT are passed to
	''' AFP_CreateBasicField, and AFP_BFM is matched in the loader's field switch.
	''' </summary>
	Public Const AFP_BDT As Integer = 13871272
	Public Const AFP_EDT As Integer = 13871528
	Public Const AFP_BFM As Integer = 13871309

	''' <summary>
	''' Fills brResourceName from the 8 bytes that follow the header and scans the triplets after
	''' it. Only a triplet with ID 33 sets ResourceTypeLONG/ResourceTypeStr through
	''' AFPtrip_GetROTinfo_Bytes. The two type outputs stay at -1 and "" when there is no such
	''' triplet, when the name is blank, or when the field is shorter than 20 bytes.
	''' </summary>
	Public Sub AFP_GetBRinfo_Bytes(ByRef fieldData() As Byte, ByVal fieldLength As Integer, ByRef brResourceName As String, ByRef ResourceTypeStr As String, ByRef ResourceTypeLONG As Integer)

	'Get resource name from BR field
	'Get external file name, type and length from BR field TOC

		Dim i As Integer
		Dim TripID As Integer
		Dim TripLen As Integer

		'2B: Name Type
		If fieldData(3) = 211 Then
			' The start index of the name depends on byte 3. When it equals 211 the name starts at
			' index 9, otherwise at index 8, and every later position shifts by the same amount.
			i = 9
		Else
			i = 8
		End If

		'6B-13B: Resource Name
		brResourceName = ArrayB_GetString(fieldData, i, 8)

		'16B: ROT (External  file name)
		ResourceTypeStr = ""
		ResourceTypeLONG = -1

		Dim tmpstr As String
		' The name is tested only after spaces and '@' are removed, so a name made only of padding
		' counts as empty. brResourceName itself is returned unstripped.
		tmpstr = brResourceName

		tmpstr = Replace(tmpstr, " ", "")
		tmpstr = Replace(tmpstr, "@", "")

		If fieldLength > UBound(fieldData) + 1 Then
			' Caps the scan at the real array size so that a declared length larger than the
			' buffer cannot index past it. For example, with UBound 29 and fieldLength 40 the loop
			' stops at 30.
			fieldLength = UBound(fieldData) + 1
		End If

		If Len(tmpstr) = 0 Or fieldLength < 20 Then
			' A blank name or a field under 20 bytes ends the method here, before any triplet is
			' read.
			Exit Sub
		End If

		' Triplets begin 10 bytes after the name start: the 8 name bytes plus 2 more. With i = 8
		' the first triplet is read at 18, and with i = 9 it is read at 19.
		i = i + 10
		Do While i < fieldLength

			'Read triplet
			AFPfield_ReadTriplet_Bytes(fieldData, i, TripID, TripLen)

			If TripLen <= 0 Then
				' A zero or negative triplet length would leave i unchanged and loop forever, so
				' the scan stops instead.
				Exit Do
			End If

			Select Case TripID
				Case 33
					AFPtrip_GetROTinfo_Bytes(fieldData, i, ResourceTypeLONG, ResourceTypeStr)
			End Select

			i = i + TripLen
		Loop

	End Sub

    ' Won't be used now... use AFPread_FindResource() instead
    Private Function AFPread_FindResourceOLD(ByVal afpFileName As String, ByVal afpResourceName As String, Optional ByVal ExternalResourcePaths As String = "", Optional ByVal afpResNameIsASCII As Boolean = False) As AFPResource
        ' NOTES: If ExternalResourcePaths is empty then use the AFPviewer's executable path
        Dim i As Integer
        Dim k As Integer
        Dim Paths() As String
        Dim tmpVar As String
        Dim tmpName As String
        Dim tmpPath As String
        Dim tmpResource As AFPResource

        ' Makes sure the cache reflects afpFileName before it is searched. The loader returns at
        ' once when that file is already cached.
        AFPread_LoadHeaderResources(afpFileName)

        ' Remove byte 255 and '@' if they exist
        afpResourceName = Trim(Replace(Replace(afpResourceName, Chr(&HFF), ""), "@", ""))
        If Len(afpResourceName) = 0 Then
            Return Nothing
        End If

        ' The cache is searched with the exact name first. If that misses, it is searched again
        ' with the second character replaced by "0", in EBCDIC or in ASCII to match how the name
        ' is encoded.
        If Not afpResNameIsASCII Then
            ' First, resource name as given: Text/EBCDIC order and 1st Byte flag
            k = ArrayAFPresSorted_FindItem(AFPread_RES_Array, AFPread_RES_Count, afpResourceName, CompareMethod.Binary)
            If k = -1 Then
                tmpName = afpResourceName
                Mid(tmpName, 2, 1) = AFP_ascii2ebcdic_String("0")
                k = ArrayAFPresSorted_FindItem(AFPread_RES_Array, AFPread_RES_Count, tmpName, CompareMethod.Binary)
            End If
        Else
            ' First, resource name as given: Text/ASCII order and 1st Byte flag
            k = ArrayAFPresSorted_FindItem_ASCII(AFPread_RES_Array, AFPread_RES_Count, afpResourceName, CompareMethod.Binary)

            If k = -1 Then
                tmpName = afpResourceName
                Mid(tmpName, 2, 1) = "0"
                k = ArrayAFPresSorted_FindItem_ASCII(AFPread_RES_Array, AFPread_RES_Count, tmpName, CompareMethod.Binary)
            End If
        End If

        If k <> -1 Then
            Return AFPread_RES_Array(k)
        Else
            ' The resource was not found using the method above, let's try to find it using the filesystem
            ' by the externalResourcePaths directories
            If Len(ExternalResourcePaths) = 0 Then
                ' With no directories given, only the application's own folder is searched.
                ExternalResourcePaths = My.Application.Info.DirectoryPath
            End If

            ' We sometimes see the resources names that do not comply to the naming convention.
            ' Such files use 1st Byte value '0'. In order to provide some level of compatibility
            ' we are going to search two ways finding the most compatible filename:
            '    1) searching for the file without changing the resource name's 1st Byte
            '    2) changing the 1st Byte to look for non-compliant files
            Paths = Split(ExternalResourcePaths, ";")
            For i = 0 To ArrayS_GetUBound(Paths)
                Paths(i) = Trim(Paths(i))
            Next i

            ' resOffset -1 marks a resource that was not found, and it is what the caller gets
            ' back when no directory has a matching file.
            tmpResource = Nothing
            tmpResource.resFileName = ""
            tmpResource.resName = ""
            tmpResource.resNameASCII = ""
            tmpResource.resOffset = -1
            tmpResource.resType = 0

            ' Each directory is tried in the order it appears in the list, and the first file
            ' matching "<name>.*" wins.
            tmpName = afpResourceName
            For i = 0 To ArrayS_GetUBound(Paths)
                Paths(i) = Trim(Paths(i))
                If Len(Paths(i)) <> 0 Then
                    tmpPath = Paths(i)
                    If Right(tmpPath, 1) <> "\" Then tmpPath = tmpPath & "\"

                    tmpVar = ""
                    If afpResNameIsASCII Then
                        tmpName = AFP_ascii2ebcdic_String(afpResourceName)
                        tmpVar = AFPfile_FindFirstFileInDir(tmpPath & tmpName & ".*")
                        If Len(tmpVar) = 0 Then
                            tmpVar = AFPfile_FindFirstFileInDir(tmpPath & tmpName & ".*")
                        End If
                    Else
                        tmpName = AFP_ebcdic2ascii_String(afpResourceName)
                        tmpVar = AFPfile_FindFirstFileInDir(tmpPath & tmpName & ".*")
                        If Len(tmpVar) = 0 Then
                            tmpVar = AFPfile_FindFirstFileInDir(tmpPath & tmpName & ".*")
                        End If
                    End If

                    If Len(tmpVar) <> 0 Then
                        ' To be able to find other resources (i.e. on same file)...
                        AFPread_AddResToArray(afpFileName, tmpName, tmpPath & tmpVar, 1, 0)
                        tmpResource.resFileName = tmpPath & tmpVar
                        If Not afpResNameIsASCII Then
                            tmpResource.resName = tmpName
                            tmpResource.resNameASCII = Trim(AFP_ebcdic2ascii_String(Replace(Replace(tmpName, "@", ""), Chr(&HFF), "")))
                        Else
                            tmpResource.resName = AFP_ascii2ebcdic_String(tmpName)
                            tmpResource.resNameASCII = tmpName
                        End If
                        tmpResource.resOffset = 1
                        tmpResource.resType = 0

                        Exit For
                    End If
                End If
            Next i

            ' The second pass is skipped when the name's second character is already "0", because
            ' changing it again would produce the same name.
            If tmpResource.resOffset = -1 And Not Mid(afpResourceName, 2, 1) = "0" Then
                ' 1st try didn't work, so lets toggle 1st Byte and try again...
                For i = 0 To ArrayS_GetUBound(Paths)
                    Paths(i) = Trim(Paths(i))
                    If Len(Paths(i)) <> 0 Then
                        tmpPath = Paths(i)
                        If Right(tmpPath, 1) <> "\" Then tmpPath = tmpPath & "\"

                        tmpVar = ""
                        If afpResNameIsASCII Then
                            tmpName = AFP_ascii2ebcdic_String(afpResourceName)
                            Mid(tmpName, 2, 1) = "0"
                            tmpVar = AFPfile_FindFirstFileInDir(tmpPath & tmpName & ".*")
                            If Len(tmpVar) = 0 Then
                                tmpVar = AFPfile_FindFirstFileInDir(tmpPath & tmpName & ".*")
                            End If
                        Else
                            tmpName = AFP_ebcdic2ascii_String(afpResourceName)
                            Mid(tmpName, 2, 1) = "0"
                            tmpVar = AFPfile_FindFirstFileInDir(tmpPath & tmpName & ".*")
                            If Len(tmpVar) = 0 Then
                                tmpVar = AFPfile_FindFirstFileInDir(tmpPath & tmpName & ".*")
                            End If
                        End If

                        If Len(tmpVar) <> 0 Then
                            ' To be able to find other resources (i.e. on same file)...
                            AFPread_AddResToArray(afpFileName, tmpName, tmpPath & tmpVar, 1, 0)
                            tmpResource.resFileName = tmpPath & tmpVar
                            If Not afpResNameIsASCII Then
                                tmpResource.resName = tmpName
                                tmpResource.resNameASCII = Trim(AFP_ebcdic2ascii_String(Replace(Replace(tmpName, "@", ""), Chr(&HFF), "")))
                            Else
                                tmpResource.resName = AFP_ascii2ebcdic_String(tmpName)
                                tmpResource.resNameASCII = tmpName
                            End If
                            tmpResource.resOffset = 1
                            tmpResource.resType = 0

                            Exit For
                        End If
                    End If
                Next i
            End If

            Return tmpResource
        End If
    End Function

	''' <summary>
	''' Returns the cached name of the page definition only when the file holds exactly one resource
	''' of type MODCA_OT_PD. With zero or with several, it returns "" so the caller must choose one
	''' itself.
	''' </summary>
	Public Function AFPread_GetOnlyPageDefName(ByVal afpFileName As String) As String

		Dim i As Integer
		Dim LastPD As String
		Dim totalPD As Integer

		AFPread_LoadHeaderResources(afpFileName)

		LastPD = ""
		totalPD = 0
		For i = 0 To AFPread_RES_Count - 1
			If AFPread_RES_Array(i).resType = MODCA_OT_PD Then
				LastPD = AFPread_RES_Array(i).resName
				totalPD = totalPD + 1
			End If
		Next i

		If totalPD = 1 Then
			Return LastPD
		Else
			Return ""
		End If

	End Function
	''' <summary>
	''' Looks up a resource first in the cache built from afpFileName's header, then as a file in
	''' the given directories. It returns Nothing for a name that is empty after stripping; for a
	''' name found nowhere, resOffset is -1. A file hit is appended to the cache with offset 1 and
	''' type 0 before it is returned.
	''' </summary>
	Private Function AFPread_FindResource(ByVal afpFileName As String, ByVal afpResourceName As String, Optional ByVal ExternalResourcePaths As String = "", Optional ByVal afpResNameIsASCII As Boolean = False) As AFPResource
		' NOTES: If ExternalResourcePaths is empty then use the AFPviewer's executable path
		Dim i As Integer
		Dim k As Integer
		Dim Paths() As String
		Dim tmpVar As String
		Dim tmpName As String
		Dim tmpResource As AFPResource

		Dim tmpNameAscii As String
		Dim tmpNameEbcdic As String
		Dim fileSearchFN As String

		AFPread_LoadHeaderResources(afpFileName)

		' Remove byte 255 and '@' if they exist
		afpResourceName = Trim(Replace(Replace(afpResourceName, Chr(&HFF), ""), "@", ""))
		If Len(afpResourceName) = 0 Then
			Return Nothing
		End If

		' Both encodings are converted up front because the caller may pass either form. The
		' directory search below tries each of them.
		tmpNameAscii = AFP_ebcdic2ascii_String(afpResourceName)
		tmpNameEbcdic = AFP_ascii2ebcdic_String(afpResourceName)

		tmpName = ""

		If Not afpResNameIsASCII Then

			'Find object by resourceName and flag...
			k = ArrayAFPresSorted_FindItem(AFPread_RES_Array, AFPread_RES_Count, afpResourceName, CompareMethod.Binary)

			If k = -1 Then
				'Find object by resourceName and opposite flag...
				tmpName = afpResourceName
				' Builds the name with the second character replaced by the EBCDIC form of "0" and
				' keeps the rest. For example, a six-character name keeps its characters 1 and 3
				' to 6.
				tmpName = Left(tmpName, 1) & AFP_ascii2ebcdic_String("0") & Mid(tmpName, 3)
				k = ArrayAFPresSorted_FindItem(AFPread_RES_Array, AFPread_RES_Count, tmpName, CompareMethod.Binary)
			End If
		Else
			'Find object by resourceName and flag...
			k = ArrayAFPresSorted_FindItem_ASCII(AFPread_RES_Array, AFPread_RES_Count, afpResourceName, CompareMethod.Binary)

			If k = -1 Then
				tmpName = afpResourceName
				'Find object by resourceName and opposite flag...
				tmpName = Left(tmpName, 1) & "0" & Mid(tmpName, 3)
				k = ArrayAFPresSorted_FindItem_ASCII(AFPread_RES_Array, AFPread_RES_Count, tmpName, CompareMethod.Binary)
			End If
		End If

		If k <> -1 Then
			'Found...
			AFPread_FindResource = AFPread_RES_Array(k)
		Else
			' The resource was not found using the method above, let's try to find it using the filesystem
			' by the externalResourcePaths directories
			If Len(ExternalResourcePaths) = 0 Then
				' An empty path list falls back to the application folder. Directories are
				' separated by ";" and trimmed, and blank entries are skipped.
				ExternalResourcePaths = My.Application.Info.DirectoryPath
			End If

			' We sometimes see the resources names that do not comply to the naming convention.
			' Such files use 1st Byte value '0'. In order to provide some level of compatibility
			' we are going to search two ways finding the most compatible filename:
			'    1) searching for the file without changing the resource name's 1st Byte
			'    2) changing the 1st Byte to look for non-compliant filenames

			tmpResource.resFileName = ""
			tmpResource.resName = ""
			tmpResource.resNameASCII = ""
			tmpResource.resOffset = -1
			tmpResource.resType = 0

			Paths = Split(ExternalResourcePaths, ";")
			For i = 0 To ArrayS_GetUBound(Paths)
				Paths(i) = Trim(Paths(i))
			Next i

			' Builds the "0"-flag variants of both encodings once, before the directory loop. For
			' example, the ASCII form "O1LOGO" becomes "O0LOGO".
			Mid(tmpNameAscii, 2, 1) = "0"
			Mid(tmpNameEbcdic, 2, 1) = AFP_ascii2ebcdic_String("0")

			For i = 0 To ArrayS_GetUBound(Paths)
				Paths(i) = Trim(Paths(i))
				If Len(Paths(i)) <> 0 Then
					tmpVar = Paths(i)

					If Right(tmpVar, 1) <> "\" Then tmpVar = tmpVar & "\"

					'First search as given...
					fileSearchFN = AFPfile_FindFirstFileInDir(tmpVar & afpResourceName & ".*")
					If fileSearchFN <> "" Then
						tmpName = afpResourceName
					End If

					If fileSearchFN = "" Then
						tmpName = AFP_ebcdic2ascii_String(afpResourceName)
						fileSearchFN = AFPfile_FindFirstFileInDir(tmpVar & AFP_ebcdic2ascii_String(afpResourceName) & ".*")
						If fileSearchFN <> "" Then
							tmpName = AFP_ebcdic2ascii_String(afpResourceName)
						End If
					End If

					If fileSearchFN = "" Then
						fileSearchFN = AFPfile_FindFirstFileInDir(tmpVar & AFP_ascii2ebcdic_String(afpResourceName) & ".*")
						If fileSearchFN <> "" Then
							tmpName = AFP_ascii2ebcdic_String(afpResourceName)
						End If
					End If

					If fileSearchFN = "" Then
						fileSearchFN = AFPfile_FindFirstFileInDir(tmpVar & tmpNameAscii & ".*")
						If fileSearchFN <> "" Then
							tmpName = tmpNameAscii
						End If
					End If

					If fileSearchFN = "" Then
						fileSearchFN = AFPfile_FindFirstFileInDir(tmpVar & tmpNameEbcdic & ".*")
						If fileSearchFN <> "" Then
							tmpName = tmpNameEbcdic
						End If
					End If

					If Len(fileSearchFN) <> 0 Then
						' To be able to find other resources (i.e. on same file)...
						AFPread_AddResToArray(afpFileName, tmpName, tmpVar & fileSearchFN, 1, 0)
						tmpResource.resFileName = tmpVar & fileSearchFN
						If Not afpResNameIsASCII Then
							tmpResource.resName = tmpName
							' For a name passed in EBCDIC, resNameASCII is computed from the name
							' that actually matched, with '@' and character 255 removed and then
							' trimmed.
							tmpResource.resNameASCII = Trim(AFP_ebcdic2ascii_String(Replace(Replace(tmpName, "@", ""), Chr(&HFF), "")))
						Else
							tmpResource.resName = AFP_ascii2ebcdic_String(tmpName)
							tmpResource.resNameASCII = tmpName
						End If
						tmpResource.resOffset = 1
						tmpResource.resType = 0

						Exit For
					End If

				End If
			Next i

			AFPread_FindResource = tmpResource
		End If
	End Function

	''' <summary>
	''' Reports whether Dir finds a match for afpFileName, including read-only, hidden, system and
	''' archive files. A blank name, or any error raised by Dir, gives False.
	''' </summary>
	Private Function AFPfile_FileExists(ByVal afpFileName As String) As Boolean

		Dim strTemp As String

		strTemp = ""

		On Error Resume Next
		If Trim(afpFileName) <> "" Then
			strTemp = Dir(afpFileName, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Archive)
		End If
		On Error GoTo 0

		AFPfile_FileExists = CBool(Len(strTemp) <> 0)

	End Function

	''' <summary>
	''' Fills the shared resource cache from the fields of afpFileName, starting at startOffset
	''' (1-based, raised to 1 if smaller). It returns the number of cached resources, or -1 if the
	''' file could not be read. A repeat call for the same file name, compared case-insensitively,
	''' returns the existing count at once and ignores startOffset.
	''' </summary>
	Private Function AFPread_LoadHeaderResources(ByVal afpFileName As String, Optional ByVal startOffset As Long = 1) As Integer

		' NOTE: search start from startOffset
		Dim BytesRead As Integer
		Dim TripletLen As Integer
		Dim TripletID As Integer
		Dim BR_ResourceType As Integer
		Dim fileLen As Long
		Dim curOffset As Long
		Dim regionStart As Long
		Dim BR_Content() As Byte
		Dim BR_Name As String
		Dim fileNum As Integer
		Dim tmpName As String
        Dim newFrameSet As Boolean

		If StrComp(AFPread_RES_CurrentFN, afpFileName, CompareMethod.Text) = 0 Then
			AFPread_LoadHeaderResources = AFPread_RES_Count
			Exit Function
		Else
			' A different file name discards the whole cache before scanning, so the cache only
			' ever holds entries for one file.
			ReDim AFPread_RES_Array(0)
			AFPread_RES_Count = 0
			AFPread_RES_CurrentFN = ""
		End If

		BR_Name = ""
		BytesRead = 0
        newFrameSet = False

		If startOffset < 1 Then
			startOffset = 1
		End If

		curOffset = startOffset

		On Error GoTo L1
        FileNum_OpenBINARY_ReadOnly(afpFileName, fileNum)

		fileLen = FileNum_GetFileSize(fileNum)

		' The name is recorded before the scan so that later calls hit the cache. The error path
		' clears it again so that a failed load is retried next time.
		AFPread_RES_CurrentFN = afpFileName

		Do While True

			If curOffset > fileLen Then
				Exit Do
			End If

            AFPfile_ReadField("", curOffset, TripletID, TripletLen, fileNum)

			' The scan stops on a non-positive length or on a field that runs past the end of the
			' file. For example, with fileLen 100 and curOffset 95 only 6 bytes remain, so a field
			' of length 10 ends the scan.
			If TripletLen <= 0 OrElse TripletLen > fileLen - curOffset + 1 Then
				Exit Do
			End If

			BytesRead = BytesRead + 1
			' Yields to the Windows Forms message loop once every 201 fields so long headers do
			' not freeze the window.
			If BytesRead > 200 Then
				BytesRead = 0
				System.Windows.Forms.Application.DoEvents()
			End If

			Select Case TripletID

				Case AFP_BPG

					'End of overlay resources... or is a PS
					Exit Do

				Case AFP_BR

					ReDim BR_Content(TripletLen - 1)

                    FileNum_Binary_GetBytes(fileNum, curOffset, -1, BR_Content)
					' The literal "" receives the type string, which is discarded. Only the
					' numeric type kept in BR_ResourceType is stored.
					Call AFP_GetBRinfo_Bytes(BR_Content, TripletLen, BR_Name, "", BR_ResourceType)
					tmpName = Trim(Replace(Replace(BR_Name, Chr(255), ""), "@", ""))

					Call AFPread_AddResToArray(afpFileName, tmpName, afpFileName, curOffset, BR_ResourceType)
					' newFrameSet is True from a BR field until the next ER field.
					newFrameSet = True
					regionStart = curOffset

				Case AFP_ER
					newFrameSet = False

				Case AFP_BMM   'Multiple Object Container

					ReDim BR_Content(TripletLen - 1)

                    FileNum_Binary_GetBytes(fileNum, curOffset, -1, BR_Content)
					regionStart = curOffset
					' A BMM entry is cached with the type from the most recent BR field, or 0 if
					' no BR field has been seen yet.
					Call AFP_GetBMMinfo_Bytes(BR_Content, BR_Name)
					tmpName = Trim(Replace(Replace(BR_Name, Chr(255), ""), "@", ""))
					If newFrameSet Then
						Call AFPread_AddResToArray(afpFileName, tmpName, afpFileName, regionStart, BR_ResourceType)
					Else
						Call AFPread_AddResToArray(afpFileName, tmpName, afpFileName, curOffset, BR_ResourceType)
					End If
					newFrameSet = True
					regionStart = curOffset

				Case AFP_BPM

				Case AFP_BFM

			End Select

			' Each field's length moves the offset straight to the start of the next field.
			curOffset = curOffset + TripletLen

		Loop

		On Error GoTo 0
        FileNum_Close(fileNum)

		AFPread_LoadHeaderResources = AFPread_RES_Count
		Exit Function

L1:
        ' Reached from any runtime error after the open. The handle is closed, the cached file
        ' name is cleared and -1 is returned, but any entries added so far stay in the array.
        FileNum_Close(fileNum)
		AFPread_RES_CurrentFN = ""
		AFPread_LoadHeaderResources = -1

	End Function


	''' <summary>
	''' Returns the number of bytes before the first BDT field, or through the end of it when
	''' includeBDT is True. For example, with fields of 20 and 30 bytes followed by a BDT of 17, it
	''' returns 50, or 67 with includeBDT. Without a BDT field the count runs to where the scan
	''' stopped, and a failed open gives -1.
	''' </summary>
	Public Function AFPfile_GetHeaderSize(ByVal afpFileName As String, Optional ByVal includeBDT As Boolean = False) As Long

		Dim TripletLen As Integer
		Dim TripletID As Integer
		Dim fileNum As Integer
		Dim BytesRead As Integer
		Dim frameSize As Long
		Dim curOffset As Long
		Dim FoundIt As Boolean

		BytesRead = 0
		FoundIt = False

		curOffset = 1

		On Error GoTo L0
        FileNum_OpenBINARY_ReadOnly(afpFileName, fileNum)
		' Only the open is guarded, so an error while reading fields is raised to the caller
		' instead of returning -1.
		On Error GoTo 0

		frameSize = FileNum_GetFileSize(fileNum)

		Do While True

			If curOffset > frameSize Then
				Exit Do
			End If

            AFPfile_ReadField("", curOffset, TripletID, TripletLen, fileNum)

			If TripletLen <= 0 Then
				Exit Do
			End If

			If TripletID = AFP_BDT Then
				If includeBDT Then
					curOffset = curOffset + TripletLen
				End If
				Exit Do
			End If

			curOffset = curOffset + TripletLen

		Loop

        FileNum_Close(fileNum)

		' curOffset is 1-based and points at the first byte not counted, which is why 1 is
		' subtracted.
		AFPfile_GetHeaderSize = curOffset - 1
		Exit Function
L0:
        FileNum_Close(fileNum)
		AFPfile_GetHeaderSize = -1

	End Function

	''' <summary>
	''' Scans the fields from the start of the file until it meets BIM, BII, BPG, BPS or BMO. It
	''' stores that field's 1-based offset in objFieldOffset and returns True. If none is found
	''' before the end of the file or an invalid length, objFieldOffset stays -1 and the result is
	''' False.
	''' </summary>
	Public Function AFPfile_IsFileRenderableObject(ByVal afpFileName As String, ByRef objFieldOffset As Integer) As Boolean

		Dim TripletLen As Integer
		Dim TripletID As Integer
		Dim fileNum As Integer
		Dim FieldsRead As Integer
		Dim BytesRead As Integer
		Dim frameSize As Double
		Dim curOffset As Integer
		Dim FoundIt As Boolean
		Dim tmpBOOL As Boolean

		objFieldOffset = -1
		FieldsRead = 0
		BytesRead = 0
		FoundIt = False

		curOffset = 1

		On Error GoTo L0
        FileNum_OpenBINARY_ReadOnly(afpFileName, fileNum)
		frameSize = FileNum_GetFileSize(fileNum)
		On Error GoTo 0

		Do While True

			If curOffset > frameSize Then
				Exit Do
			End If

			If FieldsRead > 4 Then
				Exit Do
			End If

            AFPfile_ReadField("", curOffset, TripletID, TripletLen, fileNum)

			If TripletLen <= 0 Then
				Exit Do
			End If

			Select Case TripletID

				Case AFP_BIM   'Begin Image
					objFieldOffset = curOffset
					Exit Do

				Case AFP_BII   'Begin Image Input
					objFieldOffset = curOffset
					Exit Do

				Case AFP_BPG   'Begin Page
					objFieldOffset = curOffset
					Exit Do

				Case AFP_BPS   'Begin Page Segment
					objFieldOffset = curOffset
					Exit Do

				Case AFP_BMO   'Begin Medium Overlay
					objFieldOffset = curOffset
					Exit Do

			End Select

			curOffset = curOffset + TripletLen

		Loop

        FileNum_Close(fileNum)

		' The offsets are 1-based, so any field that was found gives a value of at least 1, while
		' the initial -1 gives False.
		tmpBOOL = objFieldOffset > 0

		AFPfile_IsFileRenderableObject = tmpBOOL
		Exit Function
L0:
		Call FileNum_Close(fileNum)
		AFPfile_IsFileRenderableObject = False

	End Function

#End Region
	''' <summary>
	''' Wraps AFP_CreateBasicField for the EDT field, with an optional name that defaults to "".
	''' </summary>
	Public Function AFP_BuildEDTstring(Optional ByVal edtName As String = "") As String

		Dim tmpVar As String

		tmpVar = AFP_CreateBasicField(AFP_EDT, edtName, True)

		AFP_BuildEDTstring = tmpVar

	End Function

	''' <summary>
	''' Wraps AFP_CreateBasicField for the BDT field, the field whose position AFPfile_GetHeaderSize
	''' measures.
	''' </summary>
	Public Function AFP_BuildBDTstring(Optional ByVal bdtName As String = "") As String

		Dim tmpVar As String

		tmpVar = AFP_CreateBasicField(AFP_BDT, bdtName, True)

		AFP_BuildBDTstring = tmpVar

	End Function

	''' <summary>
	''' Builds a BR field that AFP_GetBRinfo_Bytes can read back. The data is the 8-character name
	''' in EBCDIC, two zero bytes, and a 10-byte triplet made of the length byte &amp;HA, ID 33, the
	''' type byte and 7 zero bytes, 20 bytes in all.
	''' </summary>
	Public Function AFP_BuildBRstring(ByVal brName As String, ByVal afpResourceType As Integer) As String

		Dim tmpVar As String
		Dim dataPrefix As String
		Dim outResult As String

		'Validate BR name
		brName = AFP_FixStrLen(brName, 8)

		tmpVar = AFP_ascii2ebcdic_String(brName) & New String(Chr(0), 2)
		tmpVar = tmpVar & Chr(&HA) & Chr(33) & Chr(afpResourceType) & New String(Chr(0), 7)

        dataPrefix = AFP_CreateFieldPrefix(AFP_BR, tmpVar)

        outResult = dataPrefix & tmpVar

		AFP_BuildBRstring = outResult

	End Function

	''' <summary>
	''' Wraps AFP_CreateBasicField for the ER field, the field that clears newFrameSet while headers
	''' are loaded.
	''' </summary>
	Public Function AFP_BuildERstring(Optional ByVal erName As String = "") As String

		Dim tmpVar As String

		tmpVar = AFP_CreateBasicField(AFP_ER, erName, True)

		AFP_BuildERstring = tmpVar

	End Function

	''' <summary>
	''' Encodes the X and Y offsets as three bytes each, written in the order Lb0, Lb2, Lb1 as
	''' AFP_4BytesFromLONG returns them. Then come two rotation pairs and the fixed trailing bytes,
	''' and the field prefix is added last.
	''' </summary>
	Public Function AFP_BuildIOCstring(ByVal iocXoffset As Integer, ByVal iocYoffset As Integer, ByVal iocRotation As Integer) As String

		Dim tmpVar As String
		Dim dataPrefix As String
		Dim rotIncr As Integer
		Dim rotTotal As Integer
		Dim outResult As String

		Dim Lb0 As Byte
		Dim Lb1 As Byte
		Dim Lb2 As Byte

		tmpVar = ""

		AFP_4BytesFromLONG(iocXoffset, 0, Lb0, Lb2, Lb1)
		tmpVar = tmpVar & Chr(Lb0) & Chr(Lb2) & Chr(Lb1)
		AFP_4BytesFromLONG(iocYoffset, 0, Lb0, Lb2, Lb1)
		tmpVar = tmpVar & Chr(Lb0) & Chr(Lb2) & Chr(Lb1)

		rotIncr = iocRotation
		' The second rotation is the first plus 90, with 360 wrapped to 0. Both are halved so they
		' fit in one byte. For example, 90 gives 45 and 90, and 270 gives 135 and 0.
		rotTotal = rotIncr + 90
		If rotTotal = 360 Then
			rotTotal = 0
		End If
		rotIncr = rotIncr \ 2
		rotTotal = rotTotal \ 2

		tmpVar = tmpVar & Chr(rotIncr) & Chr(0)
		tmpVar = tmpVar & Chr(rotTotal) & Chr(0)
		tmpVar = tmpVar & New String(Chr(0), 8)
		tmpVar = tmpVar & Chr(&H3) & Chr(&HE8)
		tmpVar = tmpVar & Chr(&H3) & Chr(&HE8)
		tmpVar = tmpVar & Chr(&HFF) & Chr(&HFF)

        dataPrefix = AFP_CreateFieldPrefix(AFP_IOC, tmpVar)

		outResult = dataPrefix & tmpVar

		AFP_BuildIOCstring = outResult

	End Function

	''' <summary>
	''' Builds the OBP data in this order: the area position ID, the byte &amp;H17, the area X/Y
	''' offsets (3 bytes each), the area rotation pair, a zero byte, the content X/Y offsets, and
	''' the content rotation pair. It ends with a byte that is 1 for an object outside a page
	''' segment and 0 for one inside.
	''' </summary>
	Public Function AFP_BuildOBPstring(ByVal obpAreaXoffset As Integer, ByVal obpAreaYoffset As Integer, _
				ByVal obpAreaRotation As Integer, ByVal obpContentXoffset As Integer, ByVal obpContentYoffset As Integer, _
				ByVal obpContentRotation As Integer, ByVal obpAreaPosID As Byte, ByVal objectIsInPSEG As Boolean) As String

		Dim tmpVar As String
		Dim dataPrefix As String
		Dim rotIncr As Integer
		Dim rotTotal As Integer
		Dim rotIncr2 As Integer
		Dim rotTotal2 As Integer
		Dim outResult As String
		Dim AB0 As Byte
		Dim AB1 As Byte
		Dim AB2 As Byte

		tmpVar = ""

		tmpVar = tmpVar & Chr(obpAreaPosID)
		tmpVar = tmpVar & Chr(&H17)
		AFP_4BytesFromLONG(obpAreaXoffset, 0, AB0, AB2, AB1)
		tmpVar = tmpVar & Chr(AB0) & Chr(AB2) & Chr(AB1)
		AFP_4BytesFromLONG(obpAreaYoffset, 0, AB0, AB2, AB1)
		tmpVar = tmpVar & Chr(AB0) & Chr(AB2) & Chr(AB1)

		rotIncr = obpAreaRotation
		' Same halved rotation pair as in the IOC builder. For example, an area rotation of 0
		' writes 0,0 and 45,0.
		rotTotal = rotIncr + 90
		If rotTotal = 360 Then
			rotTotal = 0
		End If
		rotIncr = rotIncr \ 2
		rotTotal = rotTotal \ 2

		tmpVar = tmpVar & Chr(rotIncr) & Chr(0)
		tmpVar = tmpVar & Chr(rotTotal) & Chr(0)
		tmpVar = tmpVar & Chr(0)
		AFP_4BytesFromLONG(obpContentXoffset, 0, AB0, AB2, AB1)
		tmpVar = tmpVar & Chr(AB0) & Chr(AB2) & Chr(AB1)
		AFP_4BytesFromLONG(obpContentYoffset, 0, AB0, AB2, AB1)
		tmpVar = tmpVar & Chr(AB0) & Chr(AB2) & Chr(AB1)

		rotIncr2 = obpContentRotation
		' The content rotation is encoded separately from the area rotation, so the two can
		' differ. For example, 180 writes 90,0 and 135,0.
		rotTotal2 = rotIncr2 + 90
		If rotTotal2 = 360 Then
			rotTotal2 = 0
		End If
		rotIncr2 = rotIncr2 \ 2
		rotTotal2 = rotTotal2 \ 2

		tmpVar = tmpVar & Chr(rotIncr2) & Chr(0)
		tmpVar = tmpVar & Chr(rotTotal2) & Chr(0)
		If Not objectIsInPSEG Then
			tmpVar = tmpVar & Chr(1)
		Else
			tmpVar = tmpVar & Chr(0)
		End If

        dataPrefix = AFP_CreateFieldPrefix(AFP_OBP, tmpVar)

		outResult = dataPrefix & tmpVar

		AFP_BuildOBPstring = outResult

	End Function
End Class
