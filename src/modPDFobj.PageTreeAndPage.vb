' Models a document's page tree and the pages in it, and edits or reads a page's dictionary and
' content streams. PDFobj_PageTreeEntry.FromRoot walks the /Pages root recursively and gives each
' leaf a 1-based page number by matching its dictionary against the document's page list.
' RotatePage and AddContent_Text build operator strings and pass them to AddContent_Command, which
' rewrites the first or last content stream. The annotation methods create a new object, register
' it with the document, and append its reference to /Annots. GetText parses the combined content
' streams once, caches the result, and replays the text operators.
Option Explicit On

Imports System.Text

Partial Public Module modPDFobj


#Region "PDF Helper Classes"
    Partial Public Class PDFobj_Matrix
        Implements IDisposable
        ''' <summary>
        ''' Forwards to the Boolean Dispose overload with True, the standard .NET pattern value for
        ''' an explicit call rather than a finalizer.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)

        End Sub

    End Class

    ''' <summary>
    ''' Holds one set of graphics and text state values. The defaults are the identity CTM, no extra
    ''' spacing, 100 percent horizontal scaling and no text, line or render matrices.
    ''' </summary>
    Public Class PDFobj_GfxState
        ''' <summary>
        ''' "1 0 0 1 0 0" is the identity matrix, so an unmodified state maps user space onto page
        ''' space unchanged.
        ''' </summary>
        Public currCTM As PDFobj_Matrix = New PDFobj_Matrix("1 0 0 1 0 0")

        Public txpropCharSpacing As Double = 0
        Public txpropWordSpacing As Double = 0
        ''' <summary>
        ''' Horizontal scaling is a percentage, so 100 leaves glyph widths unscaled.
        ''' </summary>
        Public txpropHorzScaling As Double = 100
        Public txpropLeading As Double = 0
        Public txpropRenderingMode As Integer = 0
        Public txpropRise As Double = 0
        Public txpropKnockout As Boolean = False
        Public txpropFontRefName As String = ""
        ''' <summary>
        ''' Starts at -1 because no font size has been chosen yet.
        ''' </summary>
        Public txpropFontSize As Double = -1.0
        ''' <summary>
        ''' The three matrices stay Nothing until something assigns them. Anything reading them must
        ''' handle Nothing.
        ''' </summary>
        Public txpropTextMatrix As PDFobj_Matrix = Nothing
        Public txpropLineMatrix As PDFobj_Matrix = Nothing
        Public txpropRenderMatrix As PDFobj_Matrix = Nothing

    End Class


#End Region

    '========================================================================================
    ' PDF OBJECTS
    '========================================================================================
#Region "PDF Object Classes"

    ''' <summary>
    ''' A form XObject reuses every page method through inheritance but carries its own dictionary
    ''' type.
    ''' </summary>
    Public Class PDFobj_Xobject_Form
        Inherits PDFobj_Page

        Protected Friend Sub New(ByVal containerDoc As PDFobj_Document,
                                 ByVal objID As Integer,
                                 ByVal objGen As UShort,
                                 ByVal diskFileName As String,
                                 ByVal diskFNum As Long,
                                 Optional ByVal offsetOnDisk As Long = -1,
                                 Optional ByVal containerObjID As Integer = -1,
                                 Optional ByVal idxInContainer As Short = -1,
                                 Optional ByVal dictHeaderStr As String = "")
            ' The base constructor builds a page dictionary from the same arguments and may stamp
            ' it /Page. That dictionary is then discarded by the assignment below.
            MyBase.New(containerDoc, objID, objGen, diskFileName, diskFNum, offsetOnDisk,
                       containerObjID, idxInContainer, dictHeaderStr)
            ' Replaces the dictionary made by the base constructor with a fresh one from the same
            ' arguments. This means the base constructor's /Type /Page change does not carry over.
            objDict = New PDFobj_Dict(containerDoc, objID, objGen, diskFileName, diskFNum, offsetOnDisk,
                                      containerObjID, idxInContainer, dictHeaderStr)

            ' Forces /Type /XObject and /Subtype /Form when nothing was parsed or the parsed type
            ' differs. A parsed /XObject keeps whatever /Subtype it already had.
            If dictHeaderStr = "" OrElse objDict.objType <> "/XObject" Then
                objDict.SetPropValue("/Type", "/XObject")
                objDict.SetPropValue("/Subtype", "/Form")
            End If

        End Sub

    End Class


    ''' <summary>
    ''' One node of an in-memory mirror of the page tree. It holds the node's dictionary, a parent
    ''' link (Nothing at the root), the child nodes in /Kids order, and, for leaves found in the
    ''' document page list, a 1-based page number.
    ''' </summary>
    Public Class PDFobj_PageTreeEntry
        Protected Friend objDict As PDFobj_Dict = Nothing

        Public parentEntry As PDFobj_PageTreeEntry = Nothing
        Public kidsEntries As List(Of PDFobj_PageTreeEntry) = New List(Of PDFobj_PageTreeEntry)

        ''' <summary>
        ''' Stays -1 for intermediate nodes, and for leaves whose dictionary is not in the
        ''' document's page list.
        ''' </summary>
        Public pageNumber As Integer = -1


#Region "Page Tree Methods"
        ''' <summary>
        ''' Fills retList with every entry reachable from inpTreeRoot, each exactly once, after
        ''' clearing the list. The root comes first, then its children, then each child's subtree in
        ''' turn. For R with kids A and B, where A has kids A1 and A2, A1 has kid X, and B has kid
        ''' B1, the result is R, A, B, A1, A2, X, B1.
        ''' </summary>
        Public Shared Sub FlattenList(ByVal inpTreeRoot As PDFobj_PageTreeEntry,
                                      ByRef retList As List(Of PDFobj_PageTreeEntry))
            retList.Clear()
            retList.Add(inpTreeRoot)
            FlattenList_PRV(inpTreeRoot, retList)

        End Sub


        ''' <summary>
        ''' Appends all children of a node before descending into any of them. This is why siblings
        ''' sit together ahead of their descendants.
        ''' </summary>
        Private Shared Sub FlattenList_PRV(ByVal inpTreeRoot As PDFobj_PageTreeEntry,
                                           ByRef retList As List(Of PDFobj_PageTreeEntry))
            retList.AddRange(inpTreeRoot.kidsEntries)
            For i = 0 To inpTreeRoot.kidsEntries.Count - 1
                FlattenList_PRV(inpTreeRoot.kidsEntries(i), retList)

            Next i

        End Sub


        ''' <summary>
        ''' Counts leaves under this node by recursion. Any entry with no children counts as one
        ''' page, including an intermediate node whose /Kids was empty. For a node with kids [leaf,
        ''' node with 2 leaves] the result is 1 + 2 = 3.
        ''' </summary>
        Public Function GetNumberOfChildPages() As Integer
            Dim numOfChildPages As Integer = 0

            'IMPORTANT -- this MUST count from the current node (not from top of tree)
            If kidsEntries.Count = 0 Then numOfChildPages = 1

            For i = 0 To kidsEntries.Count - 1
                numOfChildPages += kidsEntries(i).GetNumberOfChildPages()

            Next i

            ' A node with children never adds 1 for itself, so only leaves contribute to the
            ' total.
            Return numOfChildPages
        End Function


        ''' <summary>
        ''' Returns this node's depth by walking parent links upward. The root gives 0, a child of
        ''' the root gives 1, and a grandchild gives 2.
        ''' </summary>
        Public Function GetNumberOfParentLevels() As Integer
            Dim numOfParentLevels As Integer = 0

            'IMPORTANT -- this MUST count from the current node (not from top of tree)
            If IsNothing(parentEntry) = False Then
                numOfParentLevels = 1
                numOfParentLevels += parentEntry.GetNumberOfParentLevels()

            End If
            Return numOfParentLevels
        End Function

        ''' <summary>
        ''' Rebuilds the control's nodes from this entry downward. Descendants are labelled with
        ''' object ID plus either a page number or a kid count, while the top node shows only the
        ''' object ID.
        ''' </summary>
        Public Sub ToTreeView(ByVal tvwControl As TreeView)
            tvwControl.Nodes.Clear()
            ' BeginUpdate suppresses redrawing while the whole tree is built. It is paired with
            ' EndUpdate below.
            tvwControl.BeginUpdate()

            'add a starting node for the root
            Dim rootNode As New TreeNode(CStr(objDict.objID))
            'process kids for root node
            For i = 0 To kidsEntries.Count - 1
                kidsEntries(i).AddToTreeNode(rootNode)

            Next i

            ' The top node is attached only after all descendants are attached to it, so the
            ' control receives the finished subtree in one Add.
            tvwControl.Nodes.Add(rootNode)

            tvwControl.EndUpdate()
        End Sub

        ''' <summary>
        ''' Recursively adds this entry and its subtree beneath tvwParentNode. A leaf reads like
        ''' "Obj 12   Pg 3", and a leaf not matched to the page list shows "Pg -1".
        ''' </summary>
        Private Sub AddToTreeNode(ByVal tvwParentNode As TreeNode)
            Dim newNode As TreeNode = New TreeNode("Obj " & objDict.objID)
            'add page number info for end node...
            If kidsEntries.Count = 0 Then
                newNode.Text &= "   Pg " & pageNumber

            Else
                newNode.Text &= "   NumKids=" & kidsEntries.Count

            End If

            tvwParentNode.Nodes.Add(newNode)

            For i = 0 To kidsEntries.Count - 1
                kidsEntries(i).AddToTreeNode(newNode)

            Next i

        End Sub

#End Region

#Region "Page Tree Initialization Methods"
        ''' <summary>
        ''' Builds the tree from the document's /Pages root. The page list is fetched first because
        ''' FromDict needs it to number the leaves.
        ''' </summary>
        Public Shared Function FromRoot(ByVal inpDoc As PDFobj_Document) As PDFobj_PageTreeEntry
            Dim docPgList As List(Of PDFobj_Page) = Nothing
            Dim numOfPgs As Integer = 0
            inpDoc.GetPageList(docPgList, numOfPgs)

            Dim pgRootDict As PDFobj_Dict = inpDoc.GetObject_PagesRoot()
            ' Passes Nothing as the parent, which marks the returned entry as the root (depth 0).
            Dim retEntry As PDFobj_PageTreeEntry = FromDict(pgRootDict, docPgList, Nothing, True)

            Return retEntry
        End Function

        ''' <summary>
        ''' Creates an entry for inpDict, recursively creates entries for every reference in its
        ''' /Kids, and numbers it if it is a leaf. The recursion goes depth-first, so a whole
        ''' subtree is finished before the next sibling starts.
        ''' </summary>
        Private Shared Function FromDict(ByVal inpDict As PDFobj_Dict,
                                         ByVal docPgList As List(Of PDFobj_Page),
                                         ByVal parentObj As PDFobj_PageTreeEntry,
                                         ByVal doKids As Boolean) As PDFobj_PageTreeEntry
            'create new object and initialize dictionary link
            Dim newTreeEntry As PDFobj_PageTreeEntry = New PDFobj_PageTreeEntry()
            newTreeEntry.objDict = inpDict


            'get kidsStr from page object -- separate into IDs and GenIDs
            Dim kidsStr As String = newTreeEntry.objDict.GetPropValue("/Kids", "", False, False)
            ' Start with one element each. The loop below uses kidIDList.Length, so it relies on
            ' the separating helper sizing these arrays to the references it found, up to the 1000
            ' passed in.
            Dim kidIDList(0) As Integer
            Dim kidGenList(0) As Integer
            PDFstr_SeparateArray_OfReferences(kidsStr, kidIDList, kidGenList, 1000)

            'get parent link
            newTreeEntry.parentEntry = parentObj

            ' locate kids from the document
            ' create kids based on contents
            ' add kids to kidsList
            Dim kidObj As PDFobj_Object = Nothing
            Dim kidPgDict As PDFobj_Dict = Nothing
            For i = 0 To kidIDList.Length - 1
                ' Each kid reference is resolved through the document that owns inpDict. A
                ' resolved object that is not a PDFobj_Dict makes the CType below throw
                ' InvalidCastException.
                kidObj = inpDict.objDocContainer.FindObject_ByIDandGen(kidIDList(i), kidGenList(i))
                kidPgDict = CType(kidObj, PDFobj_Dict)

                ' The new entry is passed as the parent, so each child's parentEntry links back to
                ' this node before the child's own kids are built.
                Dim nextEntry As PDFobj_PageTreeEntry = FromDict(kidPgDict, docPgList, newTreeEntry, True)
                newTreeEntry.kidsEntries.Add(nextEntry)

            Next i

            ' if there are no kids then
            ' compare current dict to get pgNumIdx from docPgList (may not be present in list)
            ' compares dict handle -- doesn't have to use ID or gen...
            If newTreeEntry.kidsEntries.Count = 0 Then
                ' The search compares dictionary references with Is, not object IDs, so a leaf
                ' matches only if the page list holds the very same PDFobj_Dict instance.
                Dim foundPgIdx As Integer = -1
                For i = 0 To docPgList.Count - 1
                    If docPgList(i).objDict Is newTreeEntry.objDict Then
                        foundPgIdx = i
                        Exit For

                    End If

                Next i

                ' Converts the 0-based list index to a 1-based page number. A dictionary at index
                ' 2 becomes page 3.
                If foundPgIdx <> -1 Then newTreeEntry.pageNumber = foundPgIdx + 1

            End If

            'return new object
            Return newTreeEntry
        End Function

        Private Function PageTree_GetPageNumberFromPageObject(ByVal pgObj As PDFobj_Page,
                                                              ByVal pgtreeTop As PDFobj_PageTreeEntry) As Integer

        End Function


        Private Function PageTree_GetPageNumberFromPageObject_PRV(ByVal pgObj As PDFobj_Page,
                                                                  ByVal pgtreeCurrNode As PDFobj_PageTreeEntry,
                                                                  ByVal pgtreeCurrPgCount As Integer) As Integer

        End Function

#End Region

    End Class

    Partial Public Class PDFobj_Page
        ''' <summary>
        ''' Holds the parsed result of GetAllContentsCombined after the first GetText call, and
        ''' later GetText calls reuse it. The AddContent methods do not reset it, so edits made
        ''' after the first GetText are not seen by later GetText calls.
        ''' </summary>
        Private CachedCombinedContent As PDFobj_PageContent = Nothing

        ''' <summary>
        ''' Wraps an existing page dictionary. The constructor builds a throwaway dictionary with no
        ''' container document, and it is immediately replaced by inpDict.
        ''' </summary>
        Public Shared Function FromDict(ByVal inpDict_Page As PDFobj_Dict) As PDFobj_Page
            Dim newPgObj As PDFobj_Page = New PDFobj_Page(Nothing, 0, 0, "", 0, -1)
            newPgObj.objDict = inpDict_Page

            Return newPgObj

        End Function

        Public Tag As String = ""

        Public objDict As PDFobj_Dict = Nothing
        ''' <summary>
        ''' Builds the page's dictionary from the given location arguments. /Type is forced to /Page
        ''' when no header was supplied or the parsed type differs.
        ''' </summary>
        Protected Friend Sub New(ByVal containerDoc As PDFobj_Document,
                                 ByVal objID As Integer,
                                 ByVal objGen As UShort,
                                 ByVal diskFileName As String,
                                 ByVal diskFNum As Long,
                                 Optional ByVal offsetOnDisk As Long = -1,
                                 Optional ByVal containerObjID As Integer = -1,
                                 Optional ByVal idxInContainer As Short = -1,
                                 Optional ByVal dictHeaderStr As String = "")
            objDict = New PDFobj_Dict(containerDoc, objID, objGen, diskFileName, diskFNum, offsetOnDisk,
                                      containerObjID, idxInContainer, dictHeaderStr)

            If dictHeaderStr = "" OrElse objDict.objType <> "/Page" Then objDict.SetPropValue("/Type", "/Page")

        End Sub

        ''' <summary>
        ''' Reads /MediaBox and lets the rectangle helper turn it into a width and height in points.
        ''' The corner points it also returns are not kept.
        ''' </summary>
        Public Sub GetSize_Pts(ByRef retPgWidthPts As Double, ByRef retPgHeightPts As Double)
            Dim pgMediaBox As String = objDict.GetPropValue("/MediaBox", "", True, True)
            Dim retLowerLeft As PointF = New PointF()
            Dim retUpperRight As PointF = New PointF()

            PDFstr_RECT_GetInfo(pgMediaBox, retLowerLeft, retUpperRight, retPgWidthPts, retPgHeightPts)

        End Sub


        ''' <summary>
        ''' Prepends a rotation plus a translation to the first content stream, and swaps the
        ''' MediaBox dimensions for quarter turns. The size is read before any change, so the
        ''' offsets use the original width and height.
        ''' </summary>
        Public Sub RotatePage(ByVal degreesCounterClockwise As Integer)
            Dim pgWidthPts As Double = 0
            Dim pgHeightPts As Double = 0
            Me.GetSize_Pts(pgWidthPts, pgHeightPts)

            'correct rotation (negative numbers will fail here -- must be normalized)
            degreesCounterClockwise = (degreesCounterClockwise + 360) Mod 360

            'start populate string depending on rotation value
            Dim rotateStr As String = ""
            ' The rotation operator is always written, whatever the angle. Angles outside 0, 90,
            ' 180 and 270, such as 45, get only this rotation, with no offset and no size change.
            rotateStr &= PDFstr_BuildStreamEntryEx_SetTransformRotation(degreesCounterClockwise) & vbLf

            'based on the rotation, also adjust page offset
            Select Case degreesCounterClockwise
                ' Normalising maps -90 to 270 and 450 to 90. An input below -360 stays negative,
                ' because VB Mod keeps the sign of the dividend. For example, -450 gives -90,
                ' which matches no case.
                Case 0
                    'No offset needed

                Case 90
                    'add a move down by page height to adjust the origin
                    rotateStr &= PDFstr_BuildStreamEntryEx_SetTransformOffset(0, pgHeightPts) & vbLf

                    'swap pg height/width
                    Call Me.SetPageSize(pgHeightPts, pgWidthPts)

                ' A half turn keeps the page's proportions, so only the origin is shifted by both
                ' dimensions, for example (612, 792) on a 612 x 792 page, and the MediaBox is
                ' unchanged.
                Case 180
                    'move the origin inwards by width/height
                    rotateStr &= PDFstr_BuildStreamEntryEx_SetTransformOffset(pgWidthPts, pgHeightPts)

                ' For 270 on a 612 x 792 page the offset is (612, 0), and the MediaBox becomes "[0
                ' 0 792 612]".
                Case 270
                    'add a move over by a page width to adjust the origin
                    rotateStr &= PDFstr_BuildStreamEntryEx_SetTransformOffset(pgWidthPts, 0) & vbLf

                    'swap pg height/width
                    Call Me.SetPageSize(pgHeightPts, pgWidthPts)

            End Select

            'write the transform ahead of the existing page content
            AddContent_Command(rotateStr & vbLf, "", False)

        End Sub


        ''' <summary>
        ''' Always writes a MediaBox anchored at 0 0. SetPageSize(792, 612) stores "[0 0 792 612]",
        ''' replacing any earlier box including one with a nonzero origin.
        ''' </summary>
        Public Sub SetPageSize(ByVal pgWidth As Double, ByVal pgHeight As Double)
            Dim newMediaBox As String = "[0 0 " & pgWidth & " " & pgHeight & "]"
            objDict.SetPropValue("/MediaBox", newMediaBox)

        End Sub

        ''' <summary>
        ''' Returns the text of every Tj operator in the page's combined content, one per line,
        ''' decoded through the font chosen by the most recent Tf. It also tracks q/Q nesting and
        ''' several text-state values while walking the commands.
        ''' </summary>
        Public Function GetText(ByVal inpRect As PDFobj_Rect) As String
            If IsNothing(CachedCombinedContent) Then
                Dim contentsBuf As System.Text.StringBuilder
                contentsBuf = GetAllContentsCombined()

                Dim pgContent As PDFobj_PageContent
                ' Parsing needs the document container so that later lookups, such as font
                ' resources, resolve against the right document.
                pgContent = PDFobj_PageContent.FromContentsString(contentsBuf.ToString(), objDict.objDocContainer)
                CachedCombinedContent = pgContent

            End If

            Dim pgMediaBox As String = objDict.GetPropValue("/MediaBox", "", False, False)
            Dim pgMediaPgRect As New PDFobj_Rect(pgMediaBox)

            ' A missing rectangle defaults to the full MediaBox.
            If IsNothing(inpRect) Then inpRect = pgMediaPgRect

            ' The line matrix starts as identity, so the first Tm composes to exactly the operands
            ' of that Tm.
            Dim txtLineMtx = New PDFobj_Matrix("1 0 0 1 0 0")
            Dim txtCharSpacing As Double = 0
            Dim txtWordSpacing As Double = 0
            Dim txtHorzScale As Double = 100
            Dim txtLeading As Double = 0
            Dim txtRenderMode As Integer = 0
            Dim txtRise As Double = 0
            Dim txtKnockout As Boolean = False
            Dim currFontRefName As String = ""
            Dim currFontSize As Double = -1.0
            Dim txtTextMtx As PDFobj_Matrix = Nothing
            Dim txtLineMtx2 As PDFobj_Matrix = Nothing
            Dim txtRenderMtx As PDFobj_Matrix = Nothing

            Dim gfxStateStack As New List(Of PDFobj_Dict)
            ' The initial graphics state is a standalone dictionary with only an identity /CTM
            ' entry. ID 0 and the -1 location arguments mean it is not tied to any object on disk.
            Dim gfxStateBlank As New PDFobj_Dict(objDict.objDocContainer, 0, 0, "", -1, -1, -1, -1, "/CTM [1 0 0 1 0 0]")
            Dim currGfxState As PDFobj_Dict = gfxStateBlank

            Dim rslt As New System.Text.StringBuilder
            Dim currCmd As PDFobj_PageContent.PageContent_BasicCommand = Nothing
            Dim currCmdObj As PDFobj_Object = Nothing
            Dim currCmdDict As PDFobj_Dict = Nothing
            Dim currFontObj As PDFobj_Font = Nothing
            Dim foundText = ""
            Dim txtBytes(0) As Byte
            Dim txtBytesC(0) As Integer
            ' Commands are handled strictly in stream order, because each text operator depends on
            ' state set by earlier ones.
            For cmdIdx As Integer = 0 To CachedCombinedContent.Commands.Count - 1
                ' Commands that are not PageContent_BasicCommand instances are skipped entirely.
                If TypeOf CachedCombinedContent.Commands(cmdIdx) Is PDFobj_PageContent.PageContent_BasicCommand Then
                    currCmd = CType(CachedCombinedContent.Commands(cmdIdx), PDFobj_PageContent.PageContent_BasicCommand)
                    Select Case currCmd.cmdOperator
                        Case "Q" 'pop gfx state
                            ' Restores the most recently pushed state and removes it from the
                            ' stack. A Q with no matching earlier q indexes position -1 and throws
                            ' ArgumentOutOfRangeException.
                            currGfxState = gfxStateStack(gfxStateStack.Count - 1)
                            gfxStateStack.RemoveAt(gfxStateStack.Count - 1)

                        Case "q" 'push gfx state
                            ' The copy is made by rebuilding a new dictionary from the current
                            ' state's header string. The pushed entry is therefore a separate
                            ' object that later changes to currGfxState cannot alter.
                            Dim copiedState As New PDFobj_Dict(objDict.objDocContainer, 0, 0, "", -1, -1, -1, -1,
                                                               currGfxState.BuildDictHeader_AsString())

                            gfxStateStack.Add(copiedState)

                        Case "Do"


                        Case "Tf" 'SetFont
                            Call PDFobj_PageContent.ParseCommand_FontRefNameAndSize(currCmd, currFontRefName, currFontSize)
                            ' The font operand is a resource name, resolved through the page's
                            ' /Resources /Font entries to the font dictionary, from which a font
                            ' object is built for decoding.
                            currCmdObj = objDict.Resources_GetObjectFromRefName("/Font", currFontRefName)
                            currCmdDict = CType(currCmdObj, PDFobj_Dict)
                            currFontObj = PDFobj_Font.FromDict(currCmdDict)

                        Case "Tj"
                            Call PDFobj_PageContent.ParseCommand_ShowString(currCmd, txtBytes)
                            ' Uses the font set by the most recent Tf. A Tj before any Tf leaves
                            ' currFontObj as Nothing, and this call then throws
                            ' NullReferenceException.
                            foundText = currFontObj.GetDecodedText(txtBytes)
                            rslt.AppendLine(foundText)

                            'OMIT -- test for font WIDTH analysis
                            Dim txtWdthOk As Boolean
                            Dim txtWdthSize As SizeF
                            txtWdthOk = currFontObj.GetTextWidth(txtBytesC, currFontSize, txtWdthSize)

                        Case "'"
                        Case """"
                        Case "TJ"

                        Case "Tc" 'SetCharSpacing
                            Call PDFobj_PageContent.ParseCommand_CharSpace(currCmd, txtCharSpacing)
                        Case "Tw" 'SetWordSpacing
                            Call PDFobj_PageContent.ParseCommand_CharSpace(currCmd, txtWordSpacing)
                        Case "Tz" 'SetHorzScaling
                            Call PDFobj_PageContent.ParseCommand_HorzScale(currCmd, txtHorzScale)
                        Case "TL" 'SetLeading
                            Call PDFobj_PageContent.ParseCommand_Leading(currCmd, txtLeading)
                        Case "Tr" 'SetTextRender
                            Call PDFobj_PageContent.ParseCommand_Render(currCmd, txtRenderMode)
                        Case "Ts" 'SetTextRise
                            Call PDFobj_PageContent.ParseCommand_HorzScale(currCmd, txtRise)

                        Case "Tm" 'Set Text Matrix
                            Dim val_a As Double
                            Dim val_b As Double
                            Dim val_c As Double
                            Dim val_d As Double
                            Dim val_e As Double
                            Dim val_f As Double
                            Call PDFobj_PageContent.ParseCommand_TextMatrix(currCmd,
                                                                            val_a, val_b, val_c, val_d, val_e, val_f)
                            ' The six Tm operands a to f form the matrix that is composed onto the
                            ' running line matrix.
                            Dim newMtx = New PDFobj_Matrix(val_a, val_b, val_c, val_d, val_e, val_f)
                            ' Multiplying onto txtLineMtx means successive Tm operators build on
                            ' each other. Starting from identity, the first Tm leaves txtLineMtx
                            ' equal to its own operands.
                            Dim cMtx = txtLineMtx.Multiply(newMtx)
                            txtLineMtx = cMtx

                        Case "cm" 'coordinate Modification
                            Dim val_a As Double
                            Dim val_b As Double
                            Dim val_c As Double
                            Dim val_d As Double
                            Dim val_e As Double
                            Dim val_f As Double
                            Call PDFobj_PageContent.ParseCommand_ModifyMatrix(currCmd,
                                                                              val_a, val_b, val_c, val_d, val_e, val_f)

                    End Select

                End If

            Next cmdIdx

            Return rslt.ToString()
        End Function

        ''' <summary>
        ''' Converts the point size at 72 points per inch. A 612 x 792 point page gives 8.5 x 11
        ''' inches.
        ''' </summary>
        Public Sub GetSize_Inches(ByRef retPgWidthInches As Double, ByRef retPgHeightInches As Double)
            Dim retPgWidthPts As Double = Nothing
            Dim retPgHeightPts As Double = Nothing
            GetSize_Pts(retPgWidthPts, retPgHeightPts)

            retPgWidthInches = retPgWidthPts / 72
            retPgHeightInches = retPgHeightPts / 72

        End Sub


        ''' <summary>
        ''' Resolves every /Contents reference to its dictionary and returns them in /Contents
        ''' order. A resolved object that is not a PDFobj_Dict makes DirectCast throw
        ''' InvalidCastException.
        ''' </summary>
        Public Function GetAllContentsObjects() As List(Of PDFobj_Dict)
            Dim contentsObjs As New List(Of PDFobj_Dict)

            'GetRaw dict entry value for Contents
            Dim contentsVal As String = ""
            contentsVal = objDict.GetPropValue("/Contents", "", False, False)

            '   if IS entry, Extract array into separate sub entries
            If PDFstr_IsArray(contentsVal) = False Then contentsVal = contentsVal
            '   else - only ONE content -- create temp/fake ARRAY of 1 value, and extract the values...
            Dim contentsArray(0) As String
            Dim contentsArrayCount As Integer = 0
            ' The count returned here, not the array's length, bounds the loop below.
            PDFstr_SeparateArray(contentsVal, contentsArray, contentsArrayCount)

            'process ALL contents objects
            Dim rslt As New System.Text.StringBuilder()
            For contentIdx As Integer = 0 To contentsArrayCount - 1
                Dim contentsIDnum As Integer
                Dim contentsGenNum As UShort
                ' Each element is expected to be an indirect reference such as "12 0 R", split
                ' into its ID and generation.
                PDFstr_ParseObjectRef(contentsArray(contentIdx), contentsIDnum, contentsGenNum)

                Dim foundContentsObj As PDFobj_Object = objDict.objDocContainer.FindObject_ByIDandGen(contentsIDnum, contentsGenNum)
                Dim foundContentsDict As PDFobj_Dict = DirectCast(foundContentsObj, PDFobj_Dict)

                contentsObjs.Add(foundContentsDict)
            Next contentIdx

            'return list of contents objs
            Return contentsObjs

        End Function

        ''' <summary>
        ''' Concatenates the decoded data of every content stream in /Contents order into one
        ''' buffer. This gives GetText a single command sequence even when the page splits its
        ''' drawing across several streams.
        ''' </summary>
        Public Function GetAllContentsCombined() As System.Text.StringBuilder
            'GetRaw dict entry value for Contents
            Dim contentsVal As String = ""
            contentsVal = objDict.GetPropValue("/Contents", "", False, False)

            '   if IS entry, Extract array into separate sub entries
            If PDFstr_IsArray(contentsVal) = False Then contentsVal = contentsVal      'Check to  see if contents val is an ARRAY of references or a STREAM obj...
            '   else - only ONE content -- create temp/fake ARRAY of 1 value, and extract the values...
            Dim contentsArray(0) As String
            Dim contentsArrayCount As Integer = 0
            PDFstr_SeparateArray(contentsVal, contentsArray, contentsArrayCount)

            'process ALL contents objects -- use rslt to concatenate them into a complete list
            Dim rslt As New System.Text.StringBuilder()
            For contentIdx As Integer = 0 To contentsArrayCount - 1
                Dim contentsIDnum As Integer
                Dim contentsGenNum As UShort
                PDFstr_ParseObjectRef(contentsArray(contentIdx), contentsIDnum, contentsGenNum)

                Dim foundContentsObj As PDFobj_Object = objDict.objDocContainer.FindObject_ByIDandGen(contentsIDnum, contentsGenNum)
                Dim foundContentsDict As PDFobj_Dict = DirectCast(foundContentsObj, PDFobj_Dict)

                'get STRING decoded contents
                'This fails on any obj w/o stream data
                Dim foundContentsBuf As System.Text.StringBuilder = foundContentsDict.GetStreamBytes_Decoded_AsUnformattedStringBuilder()  'decoded stream gets entry
                ' A line feed goes in front of every stream, so the last token of one stream
                ' cannot run into the first token of the next. Streams "BT" and "ET" become LF BT
                ' LF ET.
                rslt.Append(vbLf)
                rslt.Append(foundContentsBuf)


            Next contentIdx

            'return combined contents
            Return rslt
        End Function

        ''' <summary>
        ''' Adds a link annotation as a new document object and appends its reference to the page's
        ''' /Annots. The corner points are converted from inches to points, so (1, 2) becomes (72,
        ''' 144).
        ''' </summary>
        Public Sub AddContent_Annotation_WebLink(ByVal annotatinoText As String,
                                                ByVal linkURL As String,
                                                ByVal annotLowerLeftXYinches As PointF,
                                                ByVal annotUpperRightXYinches As PointF)

            'Create NEW page link annotation...
            '(Use embedded object code)...
            Dim newObjID As Integer = objDict.objDocContainer.GetNextAvailableID()
            Dim newPgAnnotationStr As String = PDFstr_BuildObject_Annotation_WebLink(newObjID, 0,
                                                                                     annotLowerLeftXYinches.X * 72, annotLowerLeftXYinches.Y * 72,
                                                                                     annotUpperRightXYinches.X * 72, annotUpperRightXYinches.Y * 72,
                                                                                     annotatinoText,
                                                                                     linkURL,
                                                                                     False)
            Dim newAnnotObj As PDFobj_Dict = New PDFobj_Dict(objDict.objDocContainer, newObjID, 0, "", -1, -1, -1, -1, newPgAnnotationStr)
            ' Registers the new dictionary in the owning document's InternalObjects collection.
            ' The page refers to it only by ID and generation 0, so it must be present there.
            objDict.objDocContainer.ArrayPDFobjSORTED_AddItem(objDict.objDocContainer.InternalObjects, 0, newAnnotObj, False)

            'Add new annot object string to page annots list
            Dim pgAnnotsStr As String = objDict.GetPropValue("/Annots", "[]", True, False)
            ' Appends the new reference by replacing "]". With a new ID of 40, "[5 0 R]" becomes
            ' "[5 0 R 40 0 R]" and "[]" becomes "[ 40 0 R]".
            pgAnnotsStr = Replace(pgAnnotsStr, "]", " " & newAnnotObj.objID & " 0 R]")

            'set updated annots list string for page 
            objDict.SetPropValue("/Annots", pgAnnotsStr)


        End Sub

        ''' <summary>
        ''' Same steps as the link annotation, producing a text note. The corners are converted from
        ''' inches to points before the object string is built.
        ''' </summary>
        Public Sub AddContent_Annotation_TextNote(ByVal annotationText As String,
                                               ByVal annotLowerLeftXYinches As PointF,
                                               ByVal annotUpperRightXYinches As PointF)

            'Create NEW page text note annotation...
            '(Use embedded object code)...
            Dim newObjID As Integer = objDict.objDocContainer.GetNextAvailableID()
            Dim newPgAnnotationStr As String = PDFstr_BuildObject_Annotation_TextNote(newObjID, 0,
                                                                                      annotLowerLeftXYinches.X * 72, annotLowerLeftXYinches.Y * 72,
                                                                                      annotUpperRightXYinches.X * 72, annotUpperRightXYinches.Y * 72,
                                                                                      annotationText,
                                                                                      False)
            Dim newAnnotObj As PDFobj_Dict = New PDFobj_Dict(objDict.objDocContainer, newObjID, 0, "", -1, -1, -1, -1, newPgAnnotationStr)
            objDict.objDocContainer.ArrayPDFobjSORTED_AddItem(objDict.objDocContainer.InternalObjects, 0, newAnnotObj, False)

            'Add new annot object string to page annots list
            Dim pgAnnotsStr As String = objDict.GetPropValue("/Annots", "[]", True, False)
            pgAnnotsStr = Replace(pgAnnotsStr, "]", " " & newAnnotObj.objID & " 0 R]")

            'set updated annots list string for page 
            objDict.SetPropValue("/Annots", pgAnnotsStr)


        End Sub

        ''' <summary>
        ''' Same steps again, producing a line annotation whose two endpoints are converted from
        ''' inches to points.
        ''' </summary>
        Public Sub AddContent_Annotation_Line(ByVal annotationText As String,
                                              ByVal lineXY1inches As PointF,
                                              ByVal lineXY2inches As PointF)

            'Create NEW page line annotation...
            '(Use embedded object code)...
            Dim newObjID As Integer = objDict.objDocContainer.GetNextAvailableID()
            Dim newPgAnnotationStr As String = PDFstr_BuildObject_Annotation_Line(newObjID, 0,
                                                                                  lineXY1inches.X * 72, lineXY1inches.Y * 72,
                                                                                  lineXY2inches.X * 72, lineXY2inches.Y * 72,
                                                                                  annotationText, False)
            ' The annotation object is created with generation 0, which matches the "0 R" written
            ' into /Annots below.
            Dim newAnnotObj As PDFobj_Dict = New PDFobj_Dict(objDict.objDocContainer, newObjID, 0, "", -1, -1, -1, -1, newPgAnnotationStr)
            objDict.objDocContainer.ArrayPDFobjSORTED_AddItem(objDict.objDocContainer.InternalObjects, 0, newAnnotObj, False)

            'Add new annot object string to page annots list
            Dim pgAnnotsStr As String = objDict.GetPropValue("/Annots", "[]", True, False)
            pgAnnotsStr = Replace(pgAnnotsStr, "]", " " & newAnnotObj.objID & " 0 R]")

            'set updated annots list string for page 
            objDict.SetPropValue("/Annots", pgAnnotsStr)


        End Sub


        ''' <summary>
        ''' Rewrites exactly one content stream, the first by default or the last when
        ''' addToLastContentStream is True, as before + existing decoded data + after. Other streams
        ''' are untouched. With before "q" LF and after LF "Q" LF, an existing "BT ... ET" becomes
        ''' "q LF BT ... ET LF Q LF".
        ''' </summary>
        Public Sub AddContent_Command(ByVal contentToAddBefore As String,
                                      ByVal contentToAddAfter As String,
                                      ByVal addToLastContentStream As Boolean)
            'GetRaw dict entry value for Contents
            Dim contentsVal As String = ""
            contentsVal = objDict.GetPropValue("/Contents", "", False, False)

            '   if IS entry, Extract array into separate sub entries
            Dim contentsArray(0) As String
            Dim contentsArrayCount As Integer = 0
            PDFstr_SeparateArray(contentsVal, contentsArray, contentsArrayCount)

            'get the reference of the first or last contents object
            Dim contentIDnum As Integer
            Dim contentGenNum As UShort
            If addToLastContentStream = True Then
                ' Choosing the last stream places appended content after everything the page
                ' draws. The first stream lets prepended content run before all of it.
                PDFstr_ParseObjectRef(contentsArray(contentsArrayCount - 1), contentIDnum, contentGenNum)
            Else
                PDFstr_ParseObjectRef(contentsArray(0), contentIDnum, contentGenNum)
            End If

            Dim foundContentsObj As PDFobj_Object = objDict.objDocContainer.FindObject_ByIDandGen(contentIDnum, contentGenNum)
            Dim foundContentsDict As PDFobj_Dict = DirectCast(foundContentsObj, PDFobj_Dict)

            'get the base stream string (decoded)...
            Dim foundContentsBuf As System.Text.StringBuilder = foundContentsDict.GetStreamBytes_Decoded_AsUnformattedStringBuilder()  'to make this work, must be all on 1 line!!
            Dim newContentsBuf As New StringBuilder(contentToAddBefore)
            newContentsBuf.Append(foundContentsBuf)
            newContentsBuf.Append(contentToAddAfter)

            'set the new stream string into the found content object
            Dim newContentBufAuto(0) As Byte
            Dim tmpBuffer(0) As Byte
            ' The combined text is converted to bytes starting at offset 0 before compression.
            ArrayB_FromStringBuilder(newContentsBuf, newContentBufAuto, 0)
            Dim filterName As String = ""
            Dim decodeParams As String = ""
            Dim newShortContentFilter As String = ""
            ' Picks a compression for the new bytes and returns the encoded data with the filter
            ' name and decode parameters that match it.
            PDFstream_GetBestDataCompressionFilter_Bytes(newContentBufAuto, tmpBuffer, 0, filterName, decodeParams, False)
            foundContentsDict.SetStreamBytes_Encoded(tmpBuffer, tmpBuffer.Length)
            ' /Filter and /DecodeParms are replaced together with the stream bytes, so readers
            ' decode the new data with the method that actually produced it.
            foundContentsDict.SetPropValue("/Filter", filterName)
            foundContentsDict.SetPropValue("/DecodeParms", decodeParams)

            ' Flags the stream object as changed, so the document treats it as modified and not as
            ' its on-disk original.
            foundContentsDict.MarkObjectAsEdited()
        End Sub


        ''' <summary>
        ''' Convenience overload that passes an empty resource name, so the full overload allocates
        ''' a free one for the font.
        ''' </summary>
        Public Sub AddContent_Text(ByVal objFont As PDFobj_Dict,
                           ByVal txtToAdd As String,
                           ByVal txtPointSize As Double,
                           ByVal txtXYinches As PointF,
                           ByVal colorC As Integer, ByVal colorM As Integer, ByVal colorY As Integer, ByVal colorK As Integer,
                           Optional ByVal txtRotationDegsCCW As Integer = 0,
                           Optional ByVal addToEndOfPage As Boolean = False)

            Me.AddContent_Text(objFont, "", txtToAdd, txtPointSize, txtXYinches, colorC, colorM, colorY, colorK, txtRotationDegsCCW, addToEndOfPage)

        End Sub
        ''' <summary>
        ''' Writes text in CMYK color at a position given in inches, optionally rotated, into the
        ''' first or last content stream, and registers the font in the page's /Resources. A
        ''' position of (1, 2) inches becomes (72, 144) points.
        ''' </summary>
        Public Sub AddContent_Text(ByVal objFont As PDFobj_Dict,
                           ByVal fontRefName As String,
                           ByVal txtToAdd As String,
                           ByVal txtPointSize As Double,
                           ByVal txtXYinches As PointF,
                           ByVal colorC As Integer, ByVal colorM As Integer, ByVal colorY As Integer, ByVal colorK As Integer,
                           Optional ByVal txtRotationDegsCCW As Integer = 0,
                           Optional ByVal addToEndOfPage As Boolean = False)

            'Adds text to an existing page

            'add font obj to page resources as an option...
            '1) get a free unique font ref name (eg "/Fo1") (2-byte)
            '2) add font to /Resources dict with unique ref name
            If fontRefName = "" Then fontRefName = objDict.Resources_GetFreeResourceRefName(objFont)


            'build the command string...
            Dim contentBefore As String = ""
            Dim contentAfter As String = ""
            Dim contentCmdStr As String = ""

            'Add font command string
            '======================================================
            'Add content command to write text to the page.
            'add begin text
            'add set font
            'add set font size
            'add set transform
            'add send text (set text pos)
            'add end text
            'add restore default tranform (or unset transform) is done here with separate Q and q commands...}

            'Convert XY inches to points for position
            contentCmdStr = PDFstr_BuildStreamEntry_Text_CMYK(txtToAdd,
                                                             txtXYinches.X * 72,
                                                             txtXYinches.Y * 72,
                                                             fontRefName,
                                                             txtPointSize,
                                                             txtRotationDegsCCW,
                                                             colorC, colorM, colorY, colorK,
                                                             100, 0)


            'build final contents command string to add text to that page
            If addToEndOfPage Then
                'build command string to add to END of page commands                
                'save state (q) --> existing content --> restore state (Q) --> draw text in its own q/Q
                contentBefore = "q" & vbLf
                ' When appending, the last stream's existing content is wrapped in q ... Q. State
                ' changes left behind by that content are undone before the text draws in its own
                ' q ... Q block.
                contentAfter = vbLf & "Q" & vbLf & "q" & vbLf & contentCmdStr & vbLf & "Q" & vbLf

            Else
                'insert text at beginning of contents...
                contentBefore = "q" & vbLf & contentCmdStr & vbLf & "Q" & vbLf
                contentAfter = ""

            End If

            ' addToEndOfPage also picks the stream: the last stream for appending, the first for
            ' inserting.
            AddContent_Command(contentBefore, contentAfter, addToEndOfPage)
            ' The font is added to /Resources under the same name the text command uses. Otherwise
            ' the Tf in the new content would name a resource the page does not have.
            objDict.Resources_AddResourceRef(objFont.objID, objFont.objGen, fontRefName, "/Font")

        End Sub

        ''' <summary>
        ''' Delegates to the overload that takes an extra string, passing an empty one, with the
        ''' other arguments unchanged.
        ''' </summary>
        Public Sub AddContent_ImageXObject(ByVal xObjImage As PDFobj_Dict,
                                           ByVal posXinches As Double,
                                           ByVal posYinches As Double,
                                           ByVal outWidthInches As Double,
                                           ByVal outHeightInches As Double,
                                           Optional ByVal addToEndOfPage As Boolean = False)
            AddContent_ImageXObject(xObjImage, posXinches, posYinches, outWidthInches, outHeightInches, "", addToEndOfPage)


        End Sub

    End Class

#End Region

End Module
