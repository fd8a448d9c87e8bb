Imports System.Text

Partial Public Module modPDFobj

	Private Const PDFobj_MaxEditedObjectsInRAM As Integer = 40000000 'Max number of bytes total of all new and updated objects that can be held in RAM within the PDFobj_Document. This should be < 2G (int32.MaxValue) 
	''' <summary>
	''' One Random is shared by the whole module, so values drawn in quick succession do not come
	''' from repeated time-based seeds.
	''' </summary>
	Private PDFobj_Rand As New System.Random

	''' <summary>
	''' Performs the very first check on a PDF file as specified in Par 7.5.4 Bullet 1 of the Reference 1 v1.7 standard document for validating PDF files. Actually, 7.5.4 was silent in Adobe Reference versions 1.0-1.6 documentation on the need to confirm the 'startxref' and 'xref' tags in the file, but in practice, all real-world PDF files seem to have these confirmations as standard.
	''' For specific Acrobat applications, this first check may require that the string '%PDF-1.x' be located at position 0 instead of merely somewhere early in the file.
	''' EOF lines are not strictly checked by this function because some older versions of older commercial software (ie: Adobe, Illustrator, etc), failed to insert them. So the absence or presence of this string should not be used to declare "not a PDF file".
	''' </summary>
	''' <param name="pdfFileName">File Name (or path + File Name) of the file to check.</param>
	''' <returns>True if these 2 tags were found, False if not.</returns>
	Public Function PDF_Check1_ConfirmXref(ByVal pdfFileName As String) As Boolean
		'Implements item #1 of Chapter 7.5.4 "File Structure-Cross-Reference Table" of "Reference-1-v1.7.pdf" posted at:  http://www.adobe.com/devnet/pdf/pdf_reference.html
		'Reads in a PDFdocument, gets its last Xref Table, and confirms first that a startxref/xref exists.
		'If it does not exist, the file is almost definitely not a valid PDF file.
		Dim LoadedDoc As New PDFobj_Document()
		Dim didSucceed As Boolean = True
		Dim xrefObjID(0) As Integer
		Dim xrefObjGen(0) As UShort
		Dim xrefObjOffset(0) As Long
		Dim xrefStmStmID(0) As Integer
		Dim xrefStmInxInsideStm(0) As Short
		Dim xrefTrailerRootID As Integer = Nothing
		Dim xrefTrailerRootGen As UShort = Nothing
		Dim xrefTrailerSizeID As Integer = Nothing
		Dim xrefTrailerSizeGen As UShort = Nothing
		Dim xrefTrailerEncrypt As String = ""
		Dim streamEntryFilterNames As String = ""
		' Only the returned Boolean matters here. The one-element arrays and scalars just give the
		' call its ByRef targets and are discarded.
		didSucceed = LoadedDoc.PDFreadFile_GetXrefInfo(pdfFileName, xrefObjID, xrefObjGen, xrefObjOffset, xrefStmStmID, xrefStmInxInsideStm, xrefTrailerRootID, xrefTrailerRootGen, xrefTrailerSizeID, xrefTrailerSizeGen, xrefTrailerEncrypt, streamEntryFilterNames, -1)
		' The document is used only for the xref read and is disposed before the result is
		' returned.
		LoadedDoc.Dispose()
		Return didSucceed
	End Function
	''' <summary>
	''' Checks if a specified file can be loaded by PDFview without specifying a password. If the file can be loaded without specifying a password, these strings are returned as False.
	''' If it cannot be loaded without specifying a password, this string is returned as True and the file can be loaded by specifying a password.
	''' If reading the cross-reference info has an error, retErrorOccurred is set to True.
	''' NOTE: Even files that are fully encrypted but have an empty User Password can be opened by PDFview without knowing any password, but you must specify an empty string "" as a password to get into the file.
	''' </summary>
	''' <param name="pdfFileName">Name or path and name of the PDF file to check.  If only a filename (with no path) is specified, the file must be located in the same folder as the app.exe file. </param>
	''' <param name="retNeedsPassword">Returns True if password is required to open the file, False if not.</param>
	''' <param name="retErrorOccurred">Returns True if an error occurs, False if not.</param>
	Public Sub PDF_Check2_NeedsPassword(ByVal pdfFileName As String, ByRef retNeedsPassword As Boolean, ByRef retErrorOccurred As Boolean)
		'Implements item #2 of Chapter 7.5.4 "File Structure-Cross-Reference Table" of "Reference-1-v1.7.pdf" posted at:  http://www.adobe.com/devnet/pdf/pdf_reference.html
		'Reads in a PDFdocument, gets its last Xref Table, and checks the Trailer Dictionary for an ENCRYPT dictionary.
		'If it exists, the file will most likely require a password to open it, or it is possible to open it with the BLANK password.
		retErrorOccurred = False
		' Both outputs are set at the start so that every path leaves them defined.
		retNeedsPassword = False
		Dim xrefObjID(0) As Integer
		Dim xrefObjGen(0) As UShort
		Dim xrefObjOffset(0) As Long
		Dim xrefStmStmID(0) As Integer
		Dim xrefStmInxInsideStm(0) As Short
		Dim xrefTrailerRootID As Integer = Nothing
		Dim xrefTrailerRootGen As UShort = Nothing
		Dim xrefTrailerSizeID As Integer = Nothing
		Dim xrefTrailerSizeGen As UShort = Nothing
		Dim xrefTrailerEncrypt As String = ""
		Dim streamEntryFilterNames As String = ""
		Dim PDFdoc As New PDFobj_Document()
		Dim didSucceed As Boolean = PDFdoc.PDFreadFile_GetXrefInfo(pdfFileName, xrefObjID, xrefObjGen, xrefObjOffset, xrefStmStmID, xrefStmInxInsideStm, xrefTrailerRootID, xrefTrailerRootGen, xrefTrailerSizeID, xrefTrailerSizeGen, xrefTrailerEncrypt, streamEntryFilterNames, -1)
		' The first document is closed and disposed before the file may be opened a second time,
		' so the two documents never exist together.
		PDFdoc.Close() : PDFdoc.Dispose()
		PDFdoc = Nothing
		' The error flag reflects only the xref read. The password test below still runs when that
		' read failed.
		retErrorOccurred = Not didSucceed
		' Trim makes an Encrypt entry of only white space count as absent.
		If Trim(xrefTrailerEncrypt) = "" Then
			retNeedsPassword = False
		Else
			Try
				' Only PDFobj_PasswordException is caught here. Any other exception reaches the
				' caller, and retErrorOccurred keeps the value set from the xref read.
				PDFdoc = New PDFobj_Document(pdfFileName, "") 'This will throw an exception only if cannot open the file without a password, OR the password is incorrect. It will only succeed if the password is correctly as the EMPTY string.
				PDFdoc.Dispose()
				retNeedsPassword = False
			Catch ex As PDFobj_PasswordException
				retNeedsPassword = True
			End Try
		End If
	End Sub
	Public Sub GetBaseFontNames(ByRef retBaseFontNames() As String)
		Dim numBaseFonts As Integer = 14
		' ReDim replaces whatever array the caller passed in.
		ReDim retBaseFontNames(numBaseFonts - 1)
		Dim i As Integer
		For i = 0 To numBaseFonts - 1
			' The 14 standard Type 1 fonts are read through enum indexes 0 to 13, so those values
			' must stay contiguous.
			retBaseFontNames(i) = PDFobjFunctions.PDFstr_GetType1FontNameFromEnum(i)
		Next
	End Sub

	Public Class CryptFilter
		Public ReadOnly Name As String
		Public ReadOnly CFM As String
		Public ReadOnly AuthEvent As String
		Public ReadOnly Length As String
		''' <summary>
		''' All fields keep the raw strings given. Length is not converted to a number here.
		''' </summary>
		Public Sub New(ByVal inpName As String, ByVal inpCFM As String, ByVal inpAuthEvent As String, _
					   ByVal inpLength As String)
			Name = inpName : CFM = inpCFM : AuthEvent = inpAuthEvent
			Length = inpLength
		End Sub
	End Class

	'##################################################################################################
	'PDFobj Exceptions
	'##################################################################################################
	Public Class PDFobj_Exception : Inherits ApplicationException
		''' <summary>
		''' Building this exception closes and disposes errorDoc right away, even before it is
		''' thrown. The caller must not use that document afterwards.
		''' </summary>
		Public Sub New(ByVal errorDoc As PDFobj_Document, ByVal message As String)
			MyBase.New(message)
			'CleanUp
			DoCleanUp(errorDoc)
		End Sub
		Public Sub New(ByVal errorDoc As PDFobj_Document, ByVal message As String, ByVal prevException As Exception)
			' prevException must not be Nothing. Only its message is kept, appended on a new line,
			' and it is not set as InnerException.
			MyBase.New(message & vbCrLf & prevException.Message)
			'CleanUp
			DoCleanUp(errorDoc)
		End Sub
		Private Sub DoCleanUp(ByVal errorDoc As PDFobj_Document)
			' A Nothing document is allowed, so the exception can be raised without any document.
			If IsNothing(errorDoc) Then Exit Sub
			errorDoc.Close() : errorDoc.Dispose()
		End Sub
	End Class
	''' <summary>
	''' This subtype lets callers tell a password failure apart from other load errors, as
	''' PDF_Check2_NeedsPassword does.
	''' </summary>
	Public Class PDFobj_PasswordException : Inherits PDFobj_Exception
		Public Sub New(ByVal errorDoc As PDFobj_Document, ByVal message As String)
			MyBase.New(errorDoc, message)
		End Sub
		Public Sub New(ByVal errorDoc As PDFobj_Document, ByVal message As String, ByVal prevException As Exception)
			MyBase.New(errorDoc, message, prevException)
		End Sub
	End Class
	'##################################################################################################

	Public Class PDFobj_Rect
		Public ReadOnly Dimensions As SizeF
		Public ReadOnly lowerleftXY As PointF
		Public ReadOnly upperrightXY As PointF
		Public Sub New(ByVal pdfStr_Box As String)
			Dim OutWidth As Double, OutHeight As Double
			' The box string is parsed once here, and all three fields are fixed after
			' construction.
			PDFobjFunctions.PDFstr_RECT_GetInfo(pdfStr_Box, lowerleftXY, upperrightXY, OutWidth, OutHeight)
			' CSng narrows width and height to Single, which keeps about seven significant digits.
			Dimensions = New SizeF(CSng(OutWidth), CSng(OutHeight))
		End Sub
	End Class

	Public Class PDFobj_TransformationMatrix
		Public valA As Double 'correlates to matrix position Rowcol = 11
		Public valB As Double 'correlates to matrix position Rowcol = 12
		Public valC As Double 'correlates to matrix position Rowcol = 21 
		Public valD As Double 'correlates to matrix position Rowcol = 22
		Public valE As Double 'correlates to matrix position Rowcol = vertPos
		Public valF As Double 'correlates to matrix position Rowcol = horzPos
		'Constructor with ability to set True value defaults
		Public Sub New(Optional ByVal inpA As Double = 1.0#, Optional ByVal inpB As Double = 0.0#, Optional ByVal inpC As Double = 0.0#, Optional ByVal inpD As Double = 1.0#, Optional ByVal inpE As Double = 0.0#, Optional ByVal inpF As Double = 0.0#) '"Matrix = {{1, 0, 0}, {0, 1, 0}, {0, 0, 1}}"
			' The defaults give the identity matrix [1 0 0 1 0 0], so New() with no arguments
			' leaves coordinates unchanged.
			valA = inpA : valB = inpB : valC = inpC : valD = inpD : valE = inpE : valF = inpF
		End Sub
	End Class

	'A class to handle the creation and modification of Bookmarks.
	Public Class PDFobj_BookmarkNode
		Protected Friend objDict As PDFobj_Dict = Nothing
		Public subNodes As New List(Of PDFobj_BookmarkNode)
		''' <summary>
		''' The constructor is private, so nodes come only from FromDict or the Protected Friend
		''' constructor below.
		''' </summary>
		Private Sub New() 'Makes this class non-Creatable as a New Bookmark Node object except from directly within this class, as only the overloaded New function below is Public and makes New instances of this class.
		End Sub
		''' <summary>
		''' Wraps an existing outline dictionary. When recurseSubNodes is False, the node is
		''' returned without reading /First or /Next.
		''' </summary>
		Public Shared Function FromDict(ByVal existingDict As PDFobj_Dict, Optional ByVal recurseSubNodes As Boolean = False) As PDFobj_BookmarkNode
			Dim OutObj As New PDFobj_BookmarkNode
			OutObj.objDict = existingDict
			If Not recurseSubNodes Then Return OutObj
			'If requested, will get entire tree of subnodes
			Dim firstIDgen As String = OutObj.objDict.GetPropValue("/First", "", False, False), firstID As Integer, firstGen As UShort
			' A dictionary without /First has no children, so the node comes back with an empty
			' subNodes list.
			If firstIDgen = "" Then Return OutObj
			Dim parsedObj As PDFobj_Object = Nothing
			Dim currentNode As PDFobj_Dict = Nothing, currentNodeFirstIDgen As String, currentNodeNextIDgen As String
			Dim decID As Integer, decGen As UShort
			Dim parsedDict As PDFobj_Dict = Nothing 'used only for parsing each individual object being retrieved before pushing its value into the above variable
			PDFobjFunctions.PDFstr_ParseObjectRef(firstIDgen, firstID, firstGen)
			parsedObj = OutObj.objDict.objDocContainer.FindObject_ByIDandGen(firstID, firstGen)
			' The object found is used as a dictionary, and the conversion from PDFobj_Object
			' happens at run time.
			currentNode = parsedObj
			Do
				'Make subnode, then add its own subnodes recursively
				OutObj.subNodes.Add(PDFobj_BookmarkNode.FromDict(currentNode, False))
				currentNodeFirstIDgen = currentNode.GetPropValue("/First", "", False, False)
				' A node that has its own /First is rebuilt recursively, so its children are
				' placed under it.
				If currentNodeFirstIDgen <> "" Then
					PDFobjFunctions.PDFstr_ParseObjectRef(currentNodeFirstIDgen, decID, decGen)
					parsedObj = OutObj.objDict.objDocContainer.FindObject_ByIDandGen(decID, decGen)
					parsedDict = parsedObj
					OutObj.subNodes(OutObj.subNodes.Count - 1) = PDFobj_BookmarkNode.FromDict(currentNode, True)
				End If
				'Now move to "next" node
				currentNodeNextIDgen = currentNode.GetPropValue("/Next", "", False, False)
				' The walk along the /Next chain ends only at a node with no /Next entry.
				If currentNodeNextIDgen = "" Then
					Exit Do
				Else
					PDFobjFunctions.PDFstr_ParseObjectRef(currentNodeNextIDgen, decID, decGen)
					parsedObj = OutObj.objDict.objDocContainer.FindObject_ByIDandGen(decID, decGen)
					currentNode = parsedObj
				End If
			Loop
			Return OutObj
		End Function
		Protected Friend Sub New(ByVal containerDoc As PDFobj_Document, ByVal objID As Integer, ByVal objGen As UShort, ByVal bookmarkText As String, ByVal bookmarkTextColor As Color, ByVal bookmarkLinkToPageObj As PDFobj_Page)
			objDict = New PDFobj_Dict(containerDoc, objID, objGen, "", -1, -1, -1, -1, "") 'Creates new object as empty
			' PDF colors use 0 to 1 per component, so each byte is divided by 255. Example: R =
			' 255 gives 1, and R = 128 gives about 0.50196.
			Dim clrR As Double = bookmarkTextColor.R / 255, clrG As Double = bookmarkTextColor.G / 255, clrB As Double = bookmarkTextColor.B / 255
			' bookmarkLinkToPageObj and bookmarkText must not be Nothing. /Fit shows the whole
			' target page in the window.
			objDict.SetPropValue("/A", "<</S/GoTo/D[" & bookmarkLinkToPageObj.objDict.objRefStr & " R/Fit]>>")
			' The title is escaped for output before it is wrapped in parentheses as a PDF string.
			objDict.SetPropValue("/Title", "(" & PDFobjFunctions.PDFstr_FormatTextForOutput(bookmarkText, bookmarkText.Length, False) & ")")
			objDict.SetPropValue("/C", "[" & PDFobjFunctions.PDFstr_FormatNumber(clrR) & " " & PDFobjFunctions.PDFstr_FormatNumber(clrG) & " " & PDFobjFunctions.PDFstr_FormatNumber(clrB) & "]")
		End Sub
		Public Sub GetBookmarkInfo(ByRef retTitle As String, ByRef retColor As Color, ByRef retAction As String, ByRef retDestObj As PDFobj_Object)
			retTitle = objDict.GetPropValue("/Title", "", True, False)
			' The color stays black when /C is missing or holds fewer than three values.
			retColor = Color.FromArgb(0, 0, 0)
			Dim destID As Integer, destGen As UShort
			' "[0 0 0]" is the default when /C is absent, which gives black.
			Dim rawClr As String = objDict.GetPropValue("/C", "[0 0 0]", False, False)
			Dim clrVals(0) As String : Dim clrValct As Integer = 0 : PDFobjFunctions.PDFstr_SeparateArray(rawClr, clrVals, clrValct)
			If clrValct >= 3 Then
				Dim clrR As Integer = CInt(Val(clrVals(0)) * 255), clrG As Integer = CInt(Val(clrVals(1)) * 255), clrB As Integer = CInt(Val(clrVals(2)) * 255)
				retColor = Color.FromArgb(clrR, clrG, clrB)
			End If
			'Destination of this bookmark
			Dim rawDest As String = objDict.GetPropValue("/Dest", "", False, False)
			' /Dest takes precedence, and /A is read only when /Dest is absent.
			If rawDest = "" Then
				Dim rawAction As String = objDict.GetPropValue("/A", "", True, False)
				' The action is an inline dictionary, not a numbered object, so it is parsed from
				' its text with no container document.
				Dim actionObj As New PDFobj_Dict(Nothing, 0, 0, "", -1, -1, -1, -1, rawAction) : rawAction = actionObj.GetPropValue("/S", "", False, False)
				' Only /GoTo yields a destination. For any other action, destID and destGen stay 0
				' when the object lookup below runs.
				If rawAction = "/GoTo" Then
					' The first element of the /D array is the page reference. The view parameters
					' after it are ignored.
					Dim rawGoto As String = actionObj.GetPropValue("/D", "", False, False) : Dim gotoVals(0) As String : Dim gotovalct As Integer = 0 : PDFobjFunctions.PDFstr_SeparateArray(rawGoto, gotoVals, gotovalct) : PDFobjFunctions.PDFstr_ParseObjectRef(gotoVals(0), destID, destGen)
				Else 'Action is of some type we do not process, such as /URI, /Launch, /GoToR, /GoToE
					'returns empty destID/Gen object
				End If
			Else 'Direct destination
				' As with /GoTo, only the first array element, the page reference, is used.
				Dim destVals(0) As String : Dim destvalct As Integer = 0 : PDFobjFunctions.PDFstr_SeparateArray(rawDest, destVals, destvalct) : PDFobjFunctions.PDFstr_ParseObjectRef(destVals(0), destID, destGen)
			End If
			'Create object from an object in the container document
			retDestObj = objDict.objDocContainer.FindObject_ByIDandGen(destID, destGen) 'make new dummy object reference to destination. You can derive the object type from this if needed.
		End Sub
	End Class

	''' <summary>
	''' Sequence of blank separated PDF objects to draw on a canvas. These objects are read in and drawn left to right just like a set of words in a sentence might be. Objects include varios operators, operands, or draw-to surfaces.
	''' </summary>
	''' <remarks>
	''' For PDF Reference specs, see:  PDF Reference 1.7 from Adobe System Inc, pages 330-419
	''' </remarks>
	Partial Public Class PDFobj_PageContent
		''' <summary>
		''' Some operators differ only by case (q and Q, s and S, k and K, w and W), so these names
		''' must be matched exactly.
		''' </summary>
		Public Const CmdOps_Gstate_Save As String = "q" 'Saves current Gstate on to stack
		Public Const CmdOps_Gstate_Restore As String = "Q" 'Restores Gstate from stack
		Public Const CmdOps_Gstate_ModMatrix As String = "cm" 'Modifies current CTM (current transformation matrix) via a 3x2 matrix
		Public Const CmdOps_Gstate_LineWidth As String = "w" 'Makes the stroke "thickness" of lines
		Public Const CmdOps_Gstate_LineCap As String = "J" 'Makes the ends of  "thickness" lines starting to ending slant inward, outward, or squared on end, as octal "0 1 2"
		Public Const CmdOps_Gstate_LineJoin As String = "j" 'Makes the joints of line segments intersect in a "miter" style (like ledges, pointed), "rounded", "beveled" (slant-cut corners), or in other ways, as octal 0, 1, 2
		Public Const CmdOps_Gstate_MiterLimit As String = "M" 'If the intersect is mitered (not rounded or beveled), the maximum difference (in units) that the outer line can extend past the inner line without the lines being "beveled" into a square-clipped end
		Public Const CmdOps_Gstate_DashPattern As String = "d" 'Sets dash pattern of the line (to none, or spaces of "3 2 1 0" (on 3, off 2, on 1, off 0)
		Public Const CmdOps_Gstate_RenderIntent As String = "ri" 'Sets the intent of the 'accuracy-speed' trade-off on curves, vs gradients or other color blends.  Values include: Absolute_colorimetric, Relative_colorimetric, Saturation, Perceptual 
		Public Const CmdOps_Gstate_Flatness As String = "i" 'Sets the tolerance of the difference of where a curve "should go to" vs "where it is currently at", in whole units having valid range of 0 to 1oo (which equals whole device pixels). 0 = use system default (which is usually 1), potentially very slow. Greater number results in faster rendering of curves (although curves may become a bit more "polygonal-looking" if set higher.)
		Public Const CmdOps_Gstate_SetExtGState As String = "gs" 'Sets an object containing a extended graphic state dictionary, which can be used in lieu of setting these options one-by-one.
		Public Const CmdOps_Path_MoveTo As String = "m" 'Begins a new subpath (a continuous, positioned non-breaking "move area").
		Public Const CmdOps_Path_LineTo As String = "l" 'Appends a straight line segment from the current point to a point you specify.
		Public Const CmdOps_Path_CuBez_x1y1x2y2x3y3 As String = "c" 'Appends a cubic Bezier curve to the current path. The curve extends from the current point to the point 3, using 1 & 2 as the Bezier control points. The new current point is point 3.
		Public Const CmdOps_Path_CuBez_x2y2x3y3 As String = "v" 'Appends a cubic Bezier curve to the current path. The curve extends from the current point to the point 3, using 2 as the Bezier control point. The new current point is point 3.
		Public Const CmdOps_Path_CuBez_x1y1x3y3 As String = "y" 'Appends a cubic Bezier curve to the current path. The curve extends from the current point to the point 3, using 1 as the Bezier control point. The new current point is point 3.
		Public Const CmdOps_Path_Close As String = "h" 'Closes the current subpath by appending a straight line segment from the current point to the starting point of the subpath
		Public Const CmdOps_Path_Rect As String = "re" 'Appends a rectangle to the current path as a complete subpath, with the current point at the lower left corner.
		Public Const CmdOps_Path_Stroke As String = "S" 'Strokes the path which has been created with the above commands. That means that the lines simply are visible, but not filled with anything but plain paper.
		Public Const CmdOps_Path_CloseAndStroke As String = "s" 'Closes and then strokes the path.
		Public Const CmdOps_Path_Fill_NonZero As String = "f" 'Fills the path (your area created with above commands) with the current color. Any un-closed subpaths are implicitly closed for you without needing an "h" before this. Uses the 'Non-Zero Winding Number Rule' for its calculations to fill all parts within the largeset single outer-most border.
		Public Const CmdOps_Path_Fill_Old As String = "F"
		Public Const CmdOps_Path_Fill_EvenOdd As String = "f*" 'Uses eo (even-odd) calculations to fill path after every line passed through crossing another line. (An easy example is, if the figure crosses a line through the entire width of the outer-most border, it alternates filled and non-filled and filled areas.  The 'nonzero winding' rule on the other hand fills all from the widest-most border width, and only open areas where a line does not exist crossing it insides has a chance to have anything non-filled.)
		Public Const CmdOps_Path_FillAndStroke_NonZero As String = "B" 'Fills and then strokes the path using the 'Non-Zero Winding Number Rule'. Some programs leave the path open for the last couple segments in the circle after a fill operation, to allow hand-editing of part of the circle without redrawing it all. Intent: Clockwise creates Outer figure which knocks out an otherwise filled object to become a "hole", Counterclockwise creates a "filled in" object such as an extra appendage, and a "hole".
		Public Const CmdOps_Path_FillAndStroke_EvenOdd As String = "B*" 'Fills and then strokes the path using the 'Even-Odd Rule'.
		Public Const CmdOps_Path_CloseFillAndStroke_NonZero As String = "b" 'Closes, fills, and then strokes the path using the Non-Zero Winding Number Rule
		Public Const CmdOps_Path_CloseFillAndStroke_EvenOdd As String = "b*" 'Closes, fills, and then strokes the path using the 'Even-Odd Rule'.
		Public Const CmdOps_Path_End_NoFillNoStroke As String = "n" 'Ends the path without filling or stroking it. Effectively nulls any clipping path operator that was on the path.
		Public Const CmdOps_Clip_Intersect_NonZero As String = "W" 'Is a clipping operator modifies your clipping path to the intersection of the current clipping path and the current path, as defined by the nonzero winding number rule (ie 2 coincident lines in opposite directions likely cancel each other out). Pages seem to redefine their own outer clipping paths to fit within the paper by using this command.
		Public Const CmdOps_Clip_Intersect_EvenOdd As String = "W*" 'Is a clipping operator modifies your clipping path to the intersection of the current clipping path and the current path, as defined by the even-odd rule (2 coincident lines in opposite directions remain as separate lines and clip each other). Pages seem to redefine their own outer clipping paths to fit within the paper by using this command.
		'Text Objects include a Text Object Part and a Text State  part, and are begun by a Begin Text (BT to ET) command pair.  See Ch. 5 of the PDF Reference (Name: "Graphics - Text"), pg 233 thru 244.
		Public Const CmdOps_TextObj_Begin As String = "BT" 'Begins the text object. Only certain operators can go in the Text Object Part.  See the link above for "Table 5.4 Text object operators".
		Public Const CmdOps_TextObj_End As String = "ET" 'Ends the text object part. In the Text Object state, Only certain Text-State specific related operators can go in here. See the link above Table 5.5 "text state operators" above.
		Public Const CmdOps_TextState_CharSpace As String = "Tc" 'Sets  the amount of extra character spacing length to add to text based on a number amount (in text space units) until after first rendered char.
		Public Const CmdOps_TextState_WordSpace As String = "Tw" 'Sets the amount of extra character spacing length to add to text, based on a number amount whenever a single-byte space char appears. In a simple font that is the ASCII char of 32 ascii char code. In a composite font, it is when a 1-byte character of code 32 appears as the 1st parsed byte code, NOT the second in a multi-byte character.
		Public Const CmdOps_TextState_HorzScale As String = "Tz" 'This factor stretches out or squeezes fonts in the horizontal with this percent amount.
		Public Const CmdOps_TextState_Leading As String = "TL" 'Tells where the baseline of the next line is (for use with text object operators that move to next line).
		Public Const CmdOps_TextState_FontRefNameAndSize As String = "Tf" 'Tells the  text font object  name reference to use when displaying text and its default font size (in txt space units).
		Public Const CmdOps_TextState_RenderMode As String = "Tr" 'Tells how to draw the text and whether or not you want to use the text glyphs as a clipping area to fill in the next set of paths with an image.
		Public Const CmdOps_TextState_Rise As String = "Ts" 'Tells how high above the baseline text will be rendered.
		Public Const CmdOps_TextPos_NextLineAndOffset As String = "Td" 'Move to the next line, optionally adjusting the left-hand position. Parameters are: Number amounts that give horz and vert point offsets by which to move to next line, based on a text space unit that is corrected for this text object using an internal (hidden) ''Text Matrix' and/or a graphic-state specific ''Current Transformation Matrix (CTM)''.
		Public Const CmdOps_TextPos_NextLineAndOffsetLeading As String = "TD" 'Move to the next line (using the given leading) - AND - set the "Leading Param" to have the negative value of the 2nd parameter (as the adjustment to the 'left hand position amount HORIZONTALLY in text space' parameter).
		Public Const CmdOps_TextPos_SetTextMatrix As String = "Tm" 'Sets the internal Text Matrix (NOT the Graphics State CTM) after first point and units are adjusted using the CTM.
		Public Const CmdOps_TextPos_NextLine As String = "T*" 'Jumps to the next line by applying the Text Matrix equal to [0 Leading Param 0 0 0]T to the current line, using the +Tm- CUSTOM value of Leading parameter's negative value as the next line TOP amount (positive value).
		Public Const CmdOps_TextShow_ShowString As String = "Tj" 'Draws text based on the current TextMoveSet
		Public Const CmdOps_TextShow_ShowStringEx As String = "TJ" 'Draws text based on the current TextMoveSet, except the . Kerning shifts by horizontal negative shifts in certain spots. Kerning or 'tightening' probably is only ever neg number. But Justification seems to be selectively applied to only certain co-ordinates, and can be positive or negative.
		Public Const CmdOps_TextShow_NextLineAndShowString As String = "'" 'Moves to next line and draws text based on the current TextMoveSet, just like T*Tj operator combination.
		Public Const CmdOps_TextShow_NextLineAndShowStringWithSpacing As String = """" 'Sets the extra spacing for the word and character, shows the text after the word and character params on a next line, just like aw Tw ac Tc string '.
		Public Const CmdOps_Type3_SpecsWidthAndColor As String = "d0" 'Inline. Specifies width, height, kerning adjustments
		Public Const CmdOps_Type3_SpecsWidthAndBBox As String = "d1" 'Inline. Specifies width, height, kerning adjustments, and bounding box (allowing it to be stuck together like puzzle pieces).
		Public Const CmdOps_Color_SetStrokingColorSpace As String = "CS" 'Type of colorspace you are going to make a "stroke around" line in
		Public Const CmdOps_Color_SetNonStrokingColorSpace As String = "cs" 'Type of colorspace you are going to make your filled area in
		Public Const CmdOps_Color_SetStrokingColor_DvcOrCIEorIdx As String = "SC" 'Sets the actual stroke color in DeviceGray, DeviceNColorSpaces, or ICCecolorspaces
		Public Const CmdOps_Color_SetStrokingColor_PatOrSepOrDevNorICC As String = "SCN" 'Sets the actual stroke color in a SeparationColorSpace, DeviceNColorSpace, or ICCBasedColorSpace
		Public Const CmdOps_Color_SetNonStrokingColor_DvcOrCIEorIdx As String = "sc" 'Sets the non-stroking (filling in) color in DeviceGray, DeviceNColorSpaces, or ICCecolorspaces
		Public Const CmdOps_Color_SetNonStrokingColor_PatOrSepOrDevNorICC As String = "scn" 'Sets the actual filling color in a SeparationColorSpace, DeviceNColorSpace, or ICCBasedColorSpace
		Public Const CmdOps_Color_SetStrokingColorAndSpace_Gray As String = "G"
		Public Const CmdOps_Color_SetNonStrokingColorAndSpace_Gray As String = "g"
		Public Const CmdOps_Color_SetStrokingColorAndSpace_RGB As String = "RG"
		Public Const CmdOps_Color_SetNonStrokingColorAndSpace_RGB As String = "rg"
		Public Const CmdOps_Color_SetStrokingColorAndSpace_CMYK As String = "K"
		Public Const CmdOps_Color_SetNonStrokingColorAndSpace_CMYK As String = "k"
		Public Const CmdOps_ShadingPattern_PaintToClipPath As String = "sh" 'Paints a shading to fill a clipping path, if one is given.
		Public Const CmdOps_InlineImg_BeginImage As String = "BI" 'Inline Image. Defines image keys below: width, height, colorspace, bits/collor component, decode array, etc.
		Public Const CmdOps_InlineImg_ImageData As String = "ID" 'Inline Image. Conceals actual image graphics data for use in the image.
		Public Const CmdOps_InlineImg_EndImage As String = "EI" 'Inline Image. Marks the end of the image definition to follow.
		Public Const CmdOps_XObject_Do As String = "Do" 'XObject: Draws object identified by the hash key name specified by the parameter. Must be based on either a CTM or resource hashtable entry that was in place before this draw occured. Useful if you need to distort the CTM to draw something then reset it, while still retaining the actual size of the object that is drawn on your canvas normally. XObject should always be begun by either Q or a reset of the original CTM entered.
		Public Const CmdOps_MarkedContent_MarkPoint As String = "MP" 'MarkedContent: Marks a POINT in a marked content block.
		Public Const CmdOps_MarkedContent_MarkPointWithProps As String = "DP" 'MarkedContent: Marks a POINT in a marked content block, with option of specifying/not specifying marking attributes.
		Public Const CmdOps_MarkedContent_BeginSequence As String = "BMC" 'MarkedContent: Marks the BEGINNING of a markedcontent marked content SEQUENCE (not a single point)
		Public Const CmdOps_MarkedContent_BeginSequenceWithProps As String = "BDC" 'MarkedContent: Marks the BEGINNING of a markedcontent marked content SEQUENCE (not a single point), with the option of giving it marking attributes.
		Public Const CmdOps_MarkedContent_EndSequence As String = "EMC" 'MarkedContent: Marks the END of the marking SEQUENCE started by a BMC or BDC operator (not a single point). 
		Public Const CmdOps_Compatibility_Begin As String = "BX" 'Compatibility: Begins a compatiblity section
		Public Const CmdOps_Compatibility_End As String = "EX" 'Compatibility: Ends a compatiblity section

		Public Tag As String = ""
		Public Commands As New List(Of PageContent_Command)

		''' <summary>
		''' Returns the text shown by the page's content, in content-stream order.
		''' objContainerObject supplies the /MediaBox and the font resources.
		''' </summary>
		Public Function GetText(ByVal objContainerObject As PDFobj_Dict, Optional ByVal inpRect As PDFobj_Rect = Nothing) As String
			Dim textSize As SizeF
			Dim pgMediaBoxStr As String = objContainerObject.GetPropValue("/MediaBox", "", False, True), pgRect As New PDFobj_Rect(pgMediaBoxStr)
			If IsNothing(inpRect) Then inpRect = pgRect
			' The starting graphics state holds the identity CTM [1 0 0 1 0 0]. gStk holds the
			' states saved by q.
			Dim gStk As New List(Of PDFobj_Dict) : Dim gState As New PDFobj_Dict(objContainerObject.objDocContainer, 0, 0, "", -1, -1, -1, -1, "<< /CTM [1 0 0 1 0 0] >>")
			Dim currFontName As String = "", currFontSize As Double = -1
			Dim outStr As New System.Text.StringBuilder()
			Dim CmdNum As Integer
			Dim currcmd As PageContent_BasicCommand = Nothing
			Dim currFontParsedObj As PDFobj_Object = Nothing, currFontDict As PDFobj_Dict = Nothing, currFont As PDFobj_Font = Nothing
			Dim CurrText As String = ""
			Dim currbyteVals(0) As Byte, currpos(0) As Integer
			For CmdNum = 0 To Commands.Count - 1
				' Only PageContent_BasicCommand entries are examined, so inline images add no
				' text.
				If TypeOf (Commands.Item(CmdNum)) Is PageContent_BasicCommand Then
					currcmd = Commands.Item(CmdNum) : Select Case CType(currcmd, PageContent_BasicCommand).cmdOperator
						' Q makes the most recently pushed state current again and removes it from
						' the stack, so q and Q must be balanced in the stream.
						Case PDFobj_PageContent.CmdOps_Gstate_Restore : gState = gStk(gStk.Count - 1) : gStk.RemoveAt(gStk.Count - 1)
						' q pushes a fresh dictionary rebuilt from the current state's header
						' text. Later changes to gState therefore do not alter the saved entry.
						Case PDFobj_PageContent.CmdOps_Gstate_Save : Dim newGstateDict As New PDFobj_Dict(objContainerObject.objDocContainer, 0, 0, "", -1, -1, -1, -1, gState.BuildDictHeader_AsString()) : gStk.Add(newGstateDict)
						' The font is looked up by its resource name in the container's /Font
						' resources on every Tf. Later Tj commands use the font from the most
						' recent Tf.
						Case PDFobj_PageContent.CmdOps_TextState_FontRefNameAndSize : PDFobj_PageContent.ParseCommand_FontRefNameAndSize(currcmd, currFontName, currFontSize) : currFontParsedObj = objContainerObject.Resources_GetObjectFromRefName("/Font", currFontName) : currFontDict = currFontParsedObj : currFont = PDFobj_Font.FromDict(currFontDict)
						' Each Tj adds its decoded string as a separate line of the result. A Tf
						' must come before the first Tj, because currFont starts as Nothing.
						Case PDFobj_PageContent.CmdOps_TextShow_ShowString : PDFobj_PageContent.ParseCommand_ShowString(currcmd, currbyteVals) : CurrText = currFont.GetDecodedText(currbyteVals) : outStr.AppendLine(CurrText) : currFont.CharBytesToCharCodes(currbyteVals, currpos) : Dim gotWidth As Boolean = currFont.GetTextWidth(currpos, currFontSize, textSize)
						Case PDFobj_PageContent.CmdOps_TextShow_ShowStringEx
						Case PDFobj_PageContent.CmdOps_TextShow_NextLineAndShowString
						Case PDFobj_PageContent.CmdOps_TextShow_NextLineAndShowStringWithSpacing
						Case PDFobj_PageContent.CmdOps_Gstate_ModMatrix
						Case PDFobj_PageContent.CmdOps_TextPos_SetTextMatrix
					End Select
				End If
			Next
			Return outStr.ToString
		End Function
		Public Shared Function BuildCommand_ShowString(ByVal inpStr As String) As String
			Dim RetStr As String = PDFobj_PageContent.CmdOps_TextShow_ShowString
			' The text is escaped first, then wrapped in parentheses and followed by Tj. Text that
			' escapes to Hello becomes "(Hello) Tj".
			inpStr = PDFobjFunctions.PDFstr_FormatTextForOutput(inpStr, inpStr.Length, False)
			Return "(" & inpStr & ") " & RetStr
		End Function
		Protected Friend Shared Function ToContentsString(ByVal inpPDFcontent As PDFobj_PageContent, ByVal containerDoc As PDFobj_Document) As System.Text.StringBuilder
			'Purpose: Given a PDFobj_Page object holding the contents of a Page object as a list of commands, returns the raw contents to write to the .pdf file for the begining of this object "stream" to "endstream" command pair. It does not prefix anything before the stream keyword, and does not capture anything after the "endstream" keyword.
			Dim OutStr As New StringBuilder
			Dim i As Integer
			For i = 0 To inpPDFcontent.Commands.Count - 1
				' Each command's raw text goes on its own line. The original spacing between
				' commands is not kept.
				OutStr.AppendLine(inpPDFcontent.Commands.Item(i).cmdRaw)
			Next
			Return OutStr
		End Function
		Protected Friend Shared Function FromContentsString(ByVal inpPDFcontent As String, ByVal containerDoc As PDFobj_Document) As PDFobj_PageContent
			'Purpose: Given the raw contents string of a Page object, returns a PDFobj_PageContent object holding the contents of that Page object as a list of commands.
			Dim PrevPos As Integer = 1, EndPos As Integer = inpPDFcontent.Length, Pos As Integer = 1 : Dim NewStr As String = ""
			Dim NextStopPos As Integer = 0  '1st position after any type of stop char, set to begining of string. Not after any white space.
			Dim currChar As Char = Nothing, currCharAsc As Integer = 0
			Dim CurrentString As String = "" : Dim CurrentParams As New List(Of String)
			Dim CurrentCommandSize As Integer = 0 : Dim CurrentCommandRaw As String = ""
			Dim OutCommands As New List(Of PageContent_Command)
			' Positions are 1-based because Mid is. Leading white space is skipped so the first
			' token starts on a non-space character.
			Do While Pos <= EndPos AndAlso PDFobjFunctions.PDFread_SpaceChars(Asc(Mid(inpPDFcontent, Pos, 1))) = True : Pos += 1 : Loop 'Skips initial white space chars (if any)
			' The walk ends once the next position falls outside 1 to Length of the content
			' string.
			Do Until Pos < 1 OrElse Pos > EndPos
				NewStr = PDFobjFunctions.PDFstr_ReadItem(inpPDFcontent, Pos)
				Dim currEndPos As Integer = PDFobjFunctions.PDFstr_FindEndOfItem(inpPDFcontent, Pos, True)
				' The token is the slice from Pos through currEndPos inclusive, using the 1-based
				' positions of Mid.
				NewStr = Mid(inpPDFcontent, Pos, currEndPos - Pos + 1)
				' The first character sorts the token. A letter, a single quote or a double quote
				' marks an operator (' and " are operators in PDF). Anything else is an operand
				' kept for the next operator, such as numbers, /names, (strings), [arrays] and
				' <<dicts>>. Example: "0 0 1 rg" yields the operands "0", "0", "1" and then the
				' operator rg.
				currChar = NewStr.Chars(0) : currCharAsc = Asc(currChar)
				Dim currType As Integer = 0
				If (currCharAsc >= 65 AndAlso currCharAsc <= 90) OrElse (currCharAsc >= 97 AndAlso currCharAsc <= 122) OrElse (currCharAsc = Asc(""""c)) OrElse (currCharAsc = Asc("'"c)) Then
					CurrentString = NewStr
					If CurrentString = PDFobj_PageContent.CmdOps_InlineImg_BeginImage Then 'Found beginning of InlineImage. The whole inline image from BI to EI is kept as one command.
						Dim ImageDict As PDFobj_Dict = Nothing, imgDataStartPos As Integer, ID_Pos As Integer
						PDFobjFunctions.PDFstr_InlineImage_ReadFromBItoEI(inpPDFcontent, containerDoc, Pos, ID_Pos, imgDataStartPos, ImageDict) 'gets dictionary in inline format
						' The raw text runs from the BI token through position imgDataStartPos + 1
						' of the stream, so the image is stored unparsed. Example: BI at Pos 10
						' and imgDataStartPos 50 give a size of 42, covering characters 10 to 51.
						CurrentCommandSize = imgDataStartPos + 2 - Pos : CurrentCommandRaw = Mid(inpPDFcontent, Pos, CurrentCommandSize) 'reconstructs complete non-parsed raw InlineImageObject code by adding together beginning + dictionary + data
						Dim newCmd As New PageContent_InlineImage(CurrentCommandRaw, containerDoc, ImageDict) : OutCommands.Add(newCmd)
						' Operands gathered before BI are dropped, and the next stop search starts
						' at imgDataStartPos, so image bytes are never read as tokens.
						CurrentParams.Clear() : currEndPos = imgDataStartPos 'jump past the inlineimage data in the inpPDFcontent content string
					Else
						' Raw text for a basic command runs from PrevPos, the first operand after
						' the previous operator, to the end of this operator, trimmed. Example:
						' PrevPos 3 and "cm" at Pos 15 give 15 + 2 - 3 = 14 characters, positions
						' 3 to 16.
						CurrentCommandSize = Pos + NewStr.Length - PrevPos : CurrentCommandRaw = Trim(Mid(inpPDFcontent, PrevPos, CurrentCommandSize))
						Dim newCmd As New PageContent_BasicCommand(CurrentParams, CurrentString, CurrentCommandRaw, containerDoc) : OutCommands.Add(newCmd)
						CurrentParams.Clear()
					End If
					' PrevPos moves past this operator so that the next command's raw text starts
					' at its own first operand.
					NextStopPos = PDFobjFunctions.PDFstr_FindNextStopPos(inpPDFcontent, currEndPos) : PrevPos = NextStopPos
				Else
					CurrentParams.Add(NewStr)
					NextStopPos = PDFobjFunctions.PDFstr_FindNextStopPos(inpPDFcontent, currEndPos)
				End If : Pos = NextStopPos
			Loop
			Dim RetPageContent As New PDFobj_PageContent
			' The parsed list replaces the empty Commands list of the new object.
			RetPageContent.Commands = OutCommands
			Return RetPageContent
		End Function
		Protected Friend Shared Sub ParseCommand_CharSpace(ByVal inpCmd As PageContent_BasicCommand, ByRef retCharSpace As Double) 'Sets the amount of extra character spacing length to add to text, based on a number amount, after each character position has been found or inpOperator is applied.
			' Val always reads "." as the decimal point, whatever the current culture, which
			' matches PDF number syntax. Text that is not a number yields 0, and reading stops at
			' the first invalid character: Val("12abc") is 12. Each ParseCommand routine needs at
			' least as many operands as the indexes it reads.
			retCharSpace = Val(inpCmd.cmdParams.Item(0))
		End Sub
		Protected Friend Shared Sub ParseCommand_WordSpace(ByVal inpCmd As PageContent_BasicCommand, ByRef retWordSpace As Double)	'Sets the amount of extra character spacing length to add to text, based on a number amount whenever a single-byte space char appears. In a simple font that is the ASCII char of 32 ascii char code. In a composite font, it is when a 1-byte character of code 32 appears as the 1st parsed byte code, NOT the second in a multi-byte character.
			retWordSpace = Val(inpCmd.cmdParams.Item(0))
		End Sub
		Protected Friend Shared Sub ParseCommand_HorzScale(ByVal inpCmd As PageContent_BasicCommand, ByRef retHorzScale As Double)
			retHorzScale = Val(inpCmd.cmdParams.Item(0)) 'This factor stretches out or squeezes fonts in the horizontal with this percent amount.
		End Sub
		Protected Friend Shared Sub ParseCommand_Leading(ByVal inpCmd As PageContent_BasicCommand, ByRef retLeading As Double) 'Sets the Leading (a customized field value used in operators T* TD " ' below) which is defined to a number amount to indicate how many text units (points) to push text down after ' ""  TD or T* commands cause a move to next line.
			retLeading = Val(inpCmd.cmdParams.Item(0)) 'Tells where the baseline of the next line is (for use with text object operators that move to next line).
		End Sub
		Protected Friend Shared Sub ParseCommand_FontRefNameAndSize(ByVal inpCmd As PageContent_BasicCommand, ByRef retFontRefName As String, ByRef retFontSize As Double) 'Reads the font reference name and the font size of a Tf operator.
			' For "/F1 12 Tf" this returns "/F1", with the slash kept as read from the stream, and
			' 12.
			retFontRefName = inpCmd.cmdParams.Item(0) : retFontSize = Val(inpCmd.cmdParams.Item(1))
		End Sub
		Protected Friend Shared Sub ParseCommand_Render(ByVal inpCmd As PageContent_BasicCommand, ByRef retRender As Integer) 'Tr operator: Tells how to draw the text and whether or not you want to use the text glyphs as a clipping area to fill in the next set of paths with an image.
			' CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
			retRender = CInt(Val(inpCmd.cmdParams.Item(0))) 'Rendering mode result is given as a number from 0 to 7 for normal ops to AddTextTo_ClipAreaSoFarSet_ButIncludeAllFollNextSets 
		End Sub
		Protected Friend Shared Sub ParseCommand_Rise(ByVal inpCmd As PageContent_BasicCommand, ByRef retRise As Double)
			retRise = Val(inpCmd.cmdParams.Item(0)) 'Tells how high above the baseline text will be rendered.
		End Sub
		Protected Friend Shared Sub ParseCommand_TextMatrix(ByVal inpCmd As PageContent_BasicCommand, ByRef retA As Double, ByRef retB As Double, ByRef retC As Double,
															ByRef retD As Double, ByRef retE As Double, ByRef retF As Double)	'Reads the 6 values of the Text Matrix set by a Tm operator.
			' The six Tm operands come in the order a b c d e f.
			retA = Val(inpCmd.cmdParams.Item(0)) 'correlates to matrix position Rowcol = 11
			retB = Val(inpCmd.cmdParams.Item(1)) 'correlates to matrix position Rowcol = 12
			retC = Val(inpCmd.cmdParams.Item(2)) 'correlates to matrix position Rowcol = 21
			retD = Val(inpCmd.cmdParams.Item(3)) 'correlates to matrix position Rowcol = 22
			retE = Val(inpCmd.cmdParams.Item(4)) 'correlates to matrix position Rowcol = vertPos relative to cursor position
			retF = Val(inpCmd.cmdParams.Item(5)) 'correlates to matrix position Rowcol = horzPos relative to cursor position
		End Sub
		Protected Friend Shared Sub ParseCommand_MoveTo(ByVal inpCmd As PageContent_BasicCommand, ByRef retX As Double, ByRef retY As Double)
			retX = Val(inpCmd.cmdParams.Item(0))
			retY = Val(inpCmd.cmdParams.Item(1))
		End Sub
		Protected Friend Shared Sub ParseCommand_LineTo(ByVal inpCmd As PageContent_BasicCommand, ByRef retX As Double, ByRef retY As Double)
			retX = Val(inpCmd.cmdParams.Item(0))
			retY = Val(inpCmd.cmdParams.Item(1))
		End Sub
		Protected Friend Shared Sub ParseCommand_CubicBezierCurveTo3(ByVal inpCmd As PageContent_BasicCommand, ByRef retX1 As Double, ByRef retY1 As Double, ByRef retX2 As Double, ByRef retY2 As Double, ByRef retX3 As Double, ByRef retY3 As Double)
			' The c operator takes six operands: control point 1, control point 2, then the end
			' point.
			retX1 = Val(inpCmd.cmdParams.Item(0)) : retY1 = Val(inpCmd.cmdParams.Item(1)) : retX2 = Val(inpCmd.cmdParams.Item(2)) : retY2 = Val(inpCmd.cmdParams.Item(3)) : retX3 = Val(inpCmd.cmdParams.Item(4)) : retY3 = Val(inpCmd.cmdParams.Item(5))
		End Sub
		Protected Friend Shared Sub ParseCommand_CubicBezierCurveTo2(ByVal inpCmd As PageContent_BasicCommand, ByRef retX2 As Double, ByRef retY2 As Double, ByRef retX3 As Double, ByRef retY3 As Double)		'Just like c, except the 1st xy vector arg is Current Point (Point B), not control point 1.
			' The v operator takes four operands: control point 2, then the end point.
			retX2 = Val(inpCmd.cmdParams.Item(0)) : retY2 = Val(inpCmd.cmdParams.Item(1)) : retX3 = Val(inpCmd.cmdParams.Item(2)) : retY3 = Val(inpCmd.cmdParams.Item(3))
		End Sub
	End Class
End Module
