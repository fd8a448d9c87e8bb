Imports System.Text
Imports System.Security.Cryptography


Partial Public Module modPDFobj

    Partial Public Class PDFobj_Document
        Implements IDisposable

        Public Sub SetPageList_BalancedTree(pgObjs As List(Of PDFobj_Page))
            ' The limit is a field of the document and is halved while the tree is built, so it
            ' has to start from the maximum on every rebuild.
            PDFwrite_PageTreeBalancer_CurrLeafsPerBranch = PDFwrite_PageTreeBalancer_MaxLeafsPerBranch

            'find the catalog, that contains the pages
            Dim objCatalog As PDFobj_Object = Me.FindObject_ByIDandGen(Me.objCatalog_ID, Me.objCatalog_Gen)
            Dim dictCatalog As PDFobj_Dict = objCatalog

            'find the first Pages object and reset it 
            Dim objPagesRootStr As String = dictCatalog.GetPropValue("/Pages", "", False, False)
            Dim objPagesRootID As Integer, objPagesGen As UShort
            PDFstr_ParseObjectRef(objPagesRootStr, objPagesRootID, objPagesGen)
            Dim objPagesRoot As PDFobj_Object = Me.FindObject_ByIDandGen(objPagesRootID, objPagesGen)
            Dim dictPages As PDFobj_Dict = objPagesRoot

            ' There are three outcomes: an empty Pages root, one flat /Kids array below 30 pages,
            ' or a balanced tree from 30 pages upward. A list whose only entry is Nothing counts
            ' as empty.
            If IsNothing(pgObjs) OrElse pgObjs.Count = 0 OrElse (pgObjs.Count = 1 AndAlso IsNothing(pgObjs(0))) Then
                'no pages - reset the Pages object
                Dim newKids As String = "[ ]"
                dictPages.SetPropValue("/Type", "/Pages")
                dictPages.SetPropValue("/Kids", newKids)
                dictPages.SetPropValue("/Count", 0)
                objPagesRoot.MarkObjectAsEdited()
                pgObjs = New List(Of PDFobj_Page)

            ElseIf pgObjs.Count < 30 Then
                'make a flat list of pages
                'this actually works, but may not be efficient

                SetPageList_FlatList(pgObjs)

            Else
                'make a tree so not all pages are children of one object
                'it seems that each page entry must contain a reference to the parent
                'and that removing these will result in "waffly" docs where pages are randomly dissapearing

                Dim rootNode As New PDFobj_PageTreeEntry
                rootNode.objDict = dictPages

                'repackage the pages in new objects and assign to the tree
                Dim newPageList As New List(Of PDFobj_PageTreeEntry)
                For pgIdx As Integer = 0 To pgObjs.Count - 1
                    Dim newPGtree As New PDFobj_PageTreeEntry
                    newPGtree.objDict = pgObjs(pgIdx).objDict
                    ' pageNumber is 1-based.
                    newPGtree.pageNumber = pgIdx + 1
                    newPageList.Add(newPGtree)
                Next pgIdx

                SetPageList_BalancedTree_Prv(newPageList, rootNode)
                dictPages.SetPropValue("/Count", pgObjs.Count)
                objPagesRoot.MarkObjectAsEdited()

            End If

            ' The list is cached, and GetPageList hands back this same list instead of walking the
            ' tree, unless it is empty.
            docPageList = pgObjs

        End Sub
        Private Function SetPageList_BalancedTree_Prv(currLevelTreeEntries As List(Of PDFobj_PageTreeEntry),
                                                      rootPageTreeEntry As PDFobj_PageTreeEntry) As Boolean


            'temporary hard code - should be a parameter set by user somwhere
            'going higher than 50 uses up too many resources for some reason
            If currLevelTreeEntries.Count <= PDFwrite_PageTreeBalancer_CurrLeafsPerBranch Then
                ' The limit is halved only from 3 upward, so halving never takes it below 1. It
                ' shrinks level by level as the levels get smaller.
                If PDFwrite_PageTreeBalancer_CurrLeafsPerBranch >= 3 Then
                    'reduce the leafs per branch 
                    PDFwrite_PageTreeBalancer_CurrLeafsPerBranch = PDFwrite_PageTreeBalancer_CurrLeafsPerBranch \ 2
                End If
            End If
            Dim numBranches As Integer
            ' CInt rounds half to even, so CInt(0.5) is 0 and CInt(2.5) is 2. The check below adds
            ' one whenever the result was rounded down, so the pair works as a ceiling. For 5
            ' entries and a limit of 10 this gives 1 branch, not 0.
            numBranches = CInt(currLevelTreeEntries.Count / PDFwrite_PageTreeBalancer_CurrLeafsPerBranch)
            If (currLevelTreeEntries.Count / PDFwrite_PageTreeBalancer_CurrLeafsPerBranch) > numBranches Then numBranches += 1

            Dim numLeafsPerBranch As Integer
            numLeafsPerBranch = CInt(currLevelTreeEntries.Count / numBranches)
            If (currLevelTreeEntries.Count / numBranches) > numLeafsPerBranch Then numLeafsPerBranch += 1

            ' This shrinks the limit to an even spread. For example, 45 entries give 3 branches of
            ' 15, so the limit becomes 15.
            If numLeafsPerBranch < PDFwrite_PageTreeBalancer_CurrLeafsPerBranch Then PDFwrite_PageTreeBalancer_CurrLeafsPerBranch = numLeafsPerBranch

            Dim leafIdx As Integer = 0
            ' The recursion stops only once the current limit has dropped below 3. A level of 5
            ' entries with a limit of 5 still gets another intermediate Pages object.
            If currLevelTreeEntries.Count <= PDFwrite_PageTreeBalancer_CurrLeafsPerBranch AndAlso
                PDFwrite_PageTreeBalancer_CurrLeafsPerBranch < 3 Then
                '*************************************************************************
                'the list is short enough to fit in a single Pages object, so just do that
                '
                'assign the parent to all pages
                leafIdx = 0
                Do While leafIdx < currLevelTreeEntries.Count
                    currLevelTreeEntries(leafIdx).parentEntry = rootPageTreeEntry
                    ' objRefStr followed by " R" forms the indirect reference written to /Parent,
                    ' pointing each kid back at the Pages object that lists it.
                    currLevelTreeEntries(leafIdx).objDict.SetPropValue("/Parent", rootPageTreeEntry.objDict.objRefStr & " R")
                    leafIdx += 1
                Loop

                rootPageTreeEntry.kidsEntries.AddRange(currLevelTreeEntries)
                'set the kids property
                Dim newKids As New StringBuilder
                newKids.Append("[")
                For pgIdx As Integer = 0 To currLevelTreeEntries.Count - 1
                    ' Kids are separated by line feeds inside the array.
                    newKids.Append(currLevelTreeEntries(pgIdx).objDict.objRefStr & " R" + ControlChars.Lf)
                Next pgIdx
                newKids.Append("]")
                rootPageTreeEntry.objDict.SetPropValue("/Kids", newKids.ToString)
                ' This restores the limit for the next call, since the field outlives this tree.
                PDFwrite_PageTreeBalancer_CurrLeafsPerBranch = PDFwrite_PageTreeBalancer_MaxLeafsPerBranch
                Return True
            End If

            'if reached this point:
            'the list of pages is long enough that it needs to be broken up into more than a single Pages object
            'so create an intermediate layer of Pages objects and assign 
            'maximum number of Page objects that can be in a single intermediate layer Pages object

            'create a list to feed to this same function to create the next (higher) level of the tree structure
            Dim nextLevelList As New List(Of PDFobj_PageTreeEntry)

            Do While leafIdx <= currLevelTreeEntries.Count - 1
                'make another Pages object
                Dim objID As Integer = Me.GetNextAvailableID
                ' GetNextAvailableID has already recorded this ID in ReservedObjIDs, so two new
                ' Pages objects never get the same number.
                Dim newPgsDict As New PDFobj_Dict(Me, objID, 0)

                Dim dummy As Integer = Me.InternalObjects.Count
                ' The new Pages object goes into InternalObjects so that later lookups and the
                ' next ID search see it.
                ArrayPDFobjSORTED_AddItem(Me.InternalObjects, dummy, newPgsDict)

                Dim newPGtree As New PDFobj_PageTreeEntry
                newPGtree.kidsEntries.Clear()
                newPGtree.objDict = newPgsDict

                'go through the current level list to find either
                '  (1) a series of pages at the end of the list that have no parent, 
                '  (2) a series of pages at the end of the list that all have the same parent, 
                '  (3) at the small end of the current list, a series of pages that all have the same parent
                '      which has an index of already dealt with pages - none of these should be considered so
                '      advance the starting index in case (2) 

                Dim listLeafCount As Integer = 0
                For kidIdx As Integer = leafIdx To currLevelTreeEntries.Count - 1
                    ' A run ends early only when an entry already points to a different parent
                    ' than the run's first entry. Entries without a parent join the current run.
                    If IsNothing(currLevelTreeEntries(kidIdx).parentEntry) AndAlso IsNothing(currLevelTreeEntries(leafIdx).parentEntry) Then
                        'case (1) - set the parent
                        currLevelTreeEntries(kidIdx).parentEntry = newPGtree
                    End If
                    If Not IsNothing(currLevelTreeEntries(kidIdx).parentEntry) AndAlso Not IsNothing(currLevelTreeEntries(leafIdx).parentEntry) Then
                        If currLevelTreeEntries(kidIdx).parentEntry.objDict.objID <> currLevelTreeEntries(leafIdx).parentEntry.objDict.objID Then
                            'different parents - stop here
                            Exit For
                        End If
                    End If

                    'make a tree structure for this page, 
                    Dim newKidTree As New PDFobj_PageTreeEntry
                    newKidTree.kidsEntries.Clear()
                    newKidTree.objDict = currLevelTreeEntries(kidIdx).objDict

                    'set the parent of this page to the new Pages object 
                    newKidTree.parentEntry = newPGtree
                    ' The entry from the current level replaces the one built above, so the
                    ' kidsEntries it already holds stay attached for GetNumberOfChildPages below.
                    newKidTree = currLevelTreeEntries(kidIdx)
                    newKidTree.parentEntry = newPGtree

                    'add the page to the Kids list
                    newPGtree.kidsEntries.Add(newKidTree)

                    'set the parent ref in the page object
                    newKidTree.objDict.SetPropValue("/Parent", newPGtree.objDict.objRefStr & " R")

                    'increment to extend the new Pages entries child count
                    listLeafCount += 1

                    ' A branch is capped by the constant maximum, not by the reduced current
                    ' limit, so every level can still take up to 20 kids.
                    If listLeafCount >= PDFwrite_PageTreeBalancer_MaxLeafsPerBranch Then Exit For
                Next kidIdx

                'set the type of the new Pages object
                newPgsDict.SetPropValue("/Type", "/Pages")

                'set the kids property
                Dim newKids As New StringBuilder
                newKids.Append("[")
                For pgIdx As Integer = 0 To listLeafCount - 1
                    newKids.Append($"{newPGtree.kidsEntries(pgIdx).objDict.objRefStr} R" + ControlChars.Lf)
                Next pgIdx
                newKids.Append("]")
                newPgsDict.SetPropValue("/Kids", newKids.ToString)

                'set the count property
                newPgsDict.SetPropValue("/Count", newPGtree.GetNumberOfChildPages())

                'add the new Pages object to the next level list
                nextLevelList.Add(newPGtree)

                ' listLeafCount is always at least 1, because the first entry of a run is compared
                ' with itself, so this loop always moves forward.
                leafIdx += listLeafCount
            Loop

            ' Each call builds one level above the current one and recurses until a level fits
            ' under the root. For 100 pages this makes 5 Pages objects of 20 kids each, then one
            ' Pages object holding those 5, and that single object becomes the root's only kid.
            Return SetPageList_BalancedTree_Prv(nextLevelList, rootPageTreeEntry)

        End Function

        'determine all objects of a given data type
        Protected Friend Function GetObjects_ByType(objType As String, ByRef retObjects() As PDFobj_Object, ByRef retObjCount As Integer) As Boolean
            Dim maxListElements As Integer = 200
            ' ReDim takes the upper bound, so this array holds 201 slots, indexes 0 to 200.
            ReDim retObjects(maxListElements)
            retObjCount = 0
            ' In this file both lists are always locked in this order, InternalObjects then
            ' ReservedObjIDs, so these nested locks cannot deadlock against each other.
            SyncLock Me.InternalObjects
                SyncLock Me.ReservedObjIDs
                    For idx As Integer = 0 To Me.InternalObjects.Count - 1
                        If Me.InternalObjects.Values(idx).objType = objType Then
                            ' The array grows by 200 slots once the next index would pass the
                            ' upper bound.
                            If retObjCount > maxListElements Then
                                maxListElements += 200
                                ReDim Preserve retObjects(maxListElements)
                            End If
                            ' Every object of the requested type must be a PDFobj_Dict, or CType
                            ' throws InvalidCastException.
                            retObjects(retObjCount) = CType(Me.InternalObjects.Values(idx), PDFobj_Dict)
                            retObjCount += 1
                        End If
                    Next idx
                End SyncLock
            End SyncLock
            If retObjCount > 0 Then
                ReDim Preserve retObjects(retObjCount - 1)
            Else
                ' With no match, the array still has one slot holding Nothing. Callers must go by
                ' retObjCount, not by the array length.
                ReDim Preserve retObjects(0)
            End If
            Return True
        End Function

        Protected Friend Function GetFontList(ByRef retFontObjects() As PDFobj_Dict, ByRef retFontCount As Integer) As Boolean
            ReDim retFontObjects(0)
            retFontCount = 0

            'get the page entries
            Dim objFontList(0) As PDFobj_Object
            Dim fontCnt As Integer = 0
            Dim retVal As Boolean = Me.GetObjects_ByType("/Font", objFontList, fontCnt)
            ' An empty result leaves a one-slot array holding Nothing and a count of 0.
            If fontCnt = 0 Then Return retVal

            'get the page objects
            ReDim retFontObjects(fontCnt - 1)
            For idx As Integer = 0 To fontCnt - 1
                retFontObjects(idx) = objFontList(idx)
            Next
            retFontCount = fontCnt

            Return retVal

        End Function

        Protected Friend Function GetFontDescriptorList(ByRef retFontObjects() As PDFobj_Dict, ByRef retFontCount As Integer) As Boolean
            ReDim retFontObjects(0)
            retFontCount = 0

            'get the page entries
            Dim objFontList(0) As PDFobj_Object
            Dim fontCnt As Integer = 0
            Dim retVal As Boolean = Me.GetObjects_ByType("/FontDescriptor", objFontList, fontCnt)
            If fontCnt = 0 Then Return retVal

            'get the page objects
            ReDim retFontObjects(fontCnt - 1)
            For idx As Integer = 0 To fontCnt - 1
                retFontObjects(idx) = objFontList(idx)
            Next
            retFontCount = fontCnt

            Return retVal

        End Function

        ''' <summary>
        ''' The result holds one descriptor per font reference on each page, with no removal of
        ''' duplicates, so a font shared by several pages adds its descriptor once per page. Entries
        ''' are appended to the caller's list without clearing it.
        ''' </summary>
        Protected Friend Function GetFontDescriptorList_NEW(retFontDescriptors As List(Of PDFobj_Object), ByRef retFontCount As Integer) As Boolean

            Dim pgList As New List(Of PDFobj_Page)
            Dim numPgs As Integer = 0
            ' This may be the cached list from the last SetPageList_BalancedTree rather than a
            ' fresh walk.
            Me.GetPageList(pgList, numPgs)

            Dim pgFontList As New List(Of PDFobj_Object)
            Dim fontNames(0) As String
            Dim fontIDs(0) As Integer
            Dim fontGens(0) As UShort
            Dim pgFontCount As Integer = 0
            For pgIdx As Integer = 0 To pgList.Count - 1
                ' The arrays and pgFontCount are reused for each page; only the first pgFontCount
                ' entries belong to this page.
                pgList(pgIdx).objDict.Resources_GetReferences("/Font", fontNames, fontIDs, fontGens, pgFontCount)
                For fntIdx As Integer = 0 To pgFontCount - 1
                    Dim fontObj As PDFobj_Object = Me.FindObject_ByIDandGen(fontIDs(fntIdx), fontGens(fntIdx))
                    pgFontList.Add(fontObj)
                Next

            Next pgIdx

            Dim fontDict As PDFobj_Dict = Nothing
            Dim fontDescriptorLnks As New List(Of PDFobj_Object)
            For fntIdx = 0 To pgFontList.Count - 1
                fontDict = pgFontList(fntIdx)
                Dim fontDescripterStr As String = fontDict.GetPropValue("/FontDescriptor", "", False, False)
                Dim fontDescripterID As Integer, fontDescripterGen As UShort
                PDFstr_ParseObjectRef(fontDescripterStr, fontDescripterID, fontDescripterGen)
                Dim fontDescriptorObj As PDFobj_Object = Me.FindObject_ByIDandGen(fontDescripterID, fontDescripterGen)
                fontDescriptorLnks.Add(fontDescriptorObj)
            Next

            For fntIdx = 0 To fontDescriptorLnks.Count - 1
                retFontDescriptors.Add(fontDescriptorLnks(fntIdx))
            Next
            retFontCount = retFontDescriptors.Count

            Return True
        End Function

        Protected Friend Function GetNextAvailableID(numIDs As Integer) As Integer()
            ' A numIDs of 0 gives an empty array and reserves nothing.
            Dim retIDs(numIDs - 1) As Integer
            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    Dim lowestID As Integer = GetLowestID()
                    Dim highestID As Integer = GetHighestID()
                    If InternalObjects.Count < 1 AndAlso ReservedObjIDs.Count < 1 Then
                        'master list is empty 
                        'reserve all available indices
                        For idIdx As Integer = 0 To numIDs - 1
                            retIDs(idIdx) = idIdx + 1
                            ' Every ID handed out is recorded so that the next call counts it in
                            ' the lowest and highest search. SortedList.Add throws if the ID is
                            ' already there.
                            Me.ReservedObjIDs.Add(retIDs(idIdx), retIDs(idIdx))
                        Next
                    ElseIf lowestID - numIDs > 1 Then
                        'objID 1 is free and there are enough open indices above 1
                        'reserve all available indices down to 1
                        For idIdx As Integer = 0 To numIDs - 1
                            ' IDs are handed out downward from just below the lowest one; for
                            ' example, lowest 10 with 3 IDs gives 9, 8, 7. The check above keeps
                            ' the smallest at 2 or more, so lowest 4 with 3 IDs goes above the
                            ' highest instead.
                            retIDs(idIdx) = lowestID - 1 - idIdx
                            Me.ReservedObjIDs.Add(retIDs(idIdx), retIDs(idIdx))
                        Next
                    Else
                        'reserve all available indices above the highest one
                        For idIdx As Integer = 0 To numIDs - 1
                            retIDs(idIdx) = highestID + 1 + idIdx
                            Me.ReservedObjIDs.Add(retIDs(idIdx), retIDs(idIdx))
                        Next
                    End If
                End SyncLock
            End SyncLock
            Return retIDs
        End Function
        Protected Friend Function GetNextAvailableID() As Integer
            'Not the most efficient way possible - grabs single indeices from the lower ranges
            'this was intentional to make sure the lower object indices were not overwrite by newly created ones
            'for future versions updates, this may be reconsidered - keep this notiec here for now
            Dim newID As Integer = -1
            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    Dim lowestID As Integer = GetLowestID()
                    Dim highestID As Integer = GetHighestID()
                    If InternalObjects.Count < 1 AndAlso ReservedObjIDs.Count < 1 Then
                        'master list is empty
                        newID = 1
                    ElseIf lowestID > 1 Then
                        'objID 1 is free
                        newID = lowestID - 1
                    Else
                        newID = highestID + 1
                    End If
                    Me.ReservedObjIDs.Add(newID, newID)
                End SyncLock
            End SyncLock
            Return newID
        End Function
        ''' <summary>
        ''' This returns 0 only when both lists are empty; otherwise it returns the smaller of the
        ''' two candidates below.
        ''' </summary>
        Private Function GetLowestID() As Integer
            If InternalObjects.Count < 1 Then
                If ReservedObjIDs.Count < 1 Then Return 0
            End If
            Dim retID As Integer = Integer.MaxValue
            If InternalObjects.Count > 0 Then
                ' InternalObjects is keyed by String, so this takes the first object in key order.
                ' It is the lowest ID only if the keys sort the same way as the IDs.
                retID = InternalObjects.Values(0).objID
            End If
            If ReservedObjIDs.Count > 0 Then
                If ReservedObjIDs.Values(0) < retID Then retID = ReservedObjIDs.Values(0)
            End If
            Return retID
        End Function
        ''' <summary>
        ''' This returns 0 only when both lists are empty; otherwise it returns the larger of the
        ''' last object's ID and the largest reserved ID.
        ''' </summary>
        Private Function GetHighestID() As Integer
            If InternalObjects.Count < 1 Then
                If ReservedObjIDs.Count < 1 Then Return 0
            End If
            Dim retID As Integer = 0
            If InternalObjects.Count > 0 Then
                retID = InternalObjects.Values(InternalObjects.Count - 1).objID
            End If
            If ReservedObjIDs.Count > 0 Then
                If ReservedObjIDs.Values(ReservedObjIDs.Count - 1) > retID Then retID = ReservedObjIDs.Values(ReservedObjIDs.Count - 1)
            End If
            Return retID
        End Function

        Private Function GetPageCount_ParsePagesObject(pagesDict As PDFobj_Dict, ByRef retPgCount As Integer) As Boolean
            Return GetPageCount_ParsePagesObject(pagesDict, retPgCount, New HashSet(Of String))
        End Function
        Private Function GetPageCount_ParsePagesObject(pagesDict As PDFobj_Dict, ByRef retPgCount As Integer, pathKeys As HashSet(Of String)) As Boolean
            'objects on the current path from the root - a repeated one would loop forever
            Dim objKey As String = pagesDict.objID & " " & pagesDict.objGen
            ' The key is removed again on the way out, so an object reached along two separate
            ' paths is counted each time; only a loop back into the current path is cut off.
            If Not pathKeys.Add(objKey) Then Return True

            Dim objType As String = pagesDict.objType
            ' Only nodes of type /Page add to the count; /Pages nodes just pass the walk on to
            ' their kids.
            If objType = "/Page" Then
                retPgCount += 1
            End If

            Dim kidsList As String = pagesDict.GetPropValue("/Kids", "", False, False)
            If kidsList = "" Then
                'nothing more to do here
            Else
                'There is a kids list, so this object is a node
                'Make a new collection for the children of this node
                Dim cntStr As String = pagesDict.GetPropValue("/Count", "", False, False)
                ' Val of an empty or non-numeric /Count gives 0.
                Dim childCount As Integer = CInt(Val(cntStr))
                Dim IDs(0) As Integer, Gens(0) As Integer
                PDFstr_SeparateArray_OfReferences(kidsList, IDs, Gens, childCount)
                Dim idIdx As Integer
                Dim pgObj As PDFobj_Object = Nothing
                Dim pgDict As PDFobj_Dict = Nothing

                For idIdx = 0 To IDs.Length - 1
                    pgObj = Me.FindObject_ByIDandGen(IDs(idIdx), Gens(idIdx))
                    'If this part of the page is also a PDFdict (as it should be)
                    'then check it for pages too
                    pgDict = pgObj
                    GetPageCount_ParsePagesObject(pgDict, retPgCount, pathKeys)
                    ' Each kid is released right after its subtree is walked, unless it was
                    ' edited.
                    pgObj.UnloadFromRAMifUnmodified()
                Next idIdx
            End If             'If kidsList = ""

            pathKeys.Remove(objKey)
            pagesDict.UnloadFromRAMifUnmodified()
            Return True
        End Function

        Public Function GetEncryptionType_Streams() As PDFencryptionType
            ' inputDecryptioninfo must be set before either encryption query; if it is Nothing,
            ' this throws NullReferenceException.
            Return Me.inputDecryptioninfo.docEncryptionType_Streams
        End Function
        Public Function GetEncryptionType_Strings() As PDFencryptionType
            Return Me.inputDecryptioninfo.docEncryptionType_Strings
        End Function

        Public Function GetBookmarkTree(ByRef retBkmkList As List(Of PDFobj_BookmarkNode)) As Boolean
            ' The caller's list is reused and cleared; if it is Nothing, a new list is made.
            If IsNothing(retBkmkList) Then retBkmkList = New List(Of PDFobj_BookmarkNode)
            retBkmkList.Clear()
            'find the catalog object - there should always be a catalog
            Dim objCatalog As PDFobj_Object = Me.FindObject_ByIDandGen(Me.objCatalog_ID, Me.objCatalog_Gen)
            Dim dictCatalog As PDFobj_Dict = objCatalog

            'get the outlines 
            Dim objOutlinesStr As String = dictCatalog.GetPropValue("/Outlines")
            ' A catalog without /Outlines yields an empty list and still returns True.
            If objOutlinesStr <> "" Then
                Dim objOutlinesID As Integer, objOutlinesGen As UShort
                PDFstr_ParseObjectRef(objOutlinesStr, objOutlinesID, objOutlinesGen)
                Dim oObj As PDFobj_Object = Me.FindObject_ByIDandGen(objOutlinesID, objOutlinesGen)
                Dim oDict As PDFobj_Dict = oObj
                Dim objOutlineFirstStr As String = oDict.GetPropValue("/First")

                'if there is a Name object, there should always be an array object
                'convert the name object to a regular string
                'the dests array should have a reference to a page object somewhere in it
                If objOutlineFirstStr <> "" Then
                    Dim objID As Integer, objGen As UShort
                    PDFstr_ParseObjectRef(objOutlineFirstStr, objID, objGen)
                    Dim pobj As PDFobj_Object = Me.FindObject_ByIDandGen(objID, objGen)
                    Dim pdict As PDFobj_Dict = pobj
                    If Not IsNothing(pdict) Then GetBookmarkTree_ParseOutlineItemObject(pdict, retBkmkList)
                End If
                FreeMemory()
            End If
            Return True
        End Function

        Private Function GetBookmarkTree_ParseOutlineItemObject(objThisItem As PDFobj_Dict, ByVal parentBkmkList As List(Of PDFobj_BookmarkNode)) As Boolean
            Return GetBookmarkTree_ParseOutlineItemObject(objThisItem, parentBkmkList, New HashSet(Of String))
        End Function
        Private Function GetBookmarkTree_ParseOutlineItemObject(objThisItem As PDFobj_Dict, ByVal parentBkmkList As List(Of PDFobj_BookmarkNode), pathKeys As HashSet(Of String)) As Boolean
            'objects on the current path - a repeated one would loop forever
            Dim objKey As String = objThisItem.objID & " " & objThisItem.objGen
            ' An outline item already on the current /Next or /First chain is skipped, which stops
            ' a looping chain.
            If Not pathKeys.Add(objKey) Then Return True

            Dim newBkmk As PDFobj_BookmarkNode = PDFobj_BookmarkNode.FromDict(objThisItem, False)
            parentBkmkList.Add(newBkmk)

            'descend into the "Next" object for further siblings of this one
            Dim objOutlineNextStr As String = newBkmk.objDict.GetPropValue("/Next", "", False, False)
            If objOutlineNextStr <> "" Then
                Dim objID As Integer, objGen As UShort
                Dim pobj As PDFobj_Object = Nothing
                Dim pdict As PDFobj_Dict = Nothing
                PDFstr_ParseObjectRef(objOutlineNextStr, objID, objGen)
                pobj = newBkmk.objDict.objDocContainer.FindObject_ByIDandGen(objID, objGen)
                pdict = pobj
                ' Later siblings are added to the same list before this item's children are
                ' parsed. Children go into newBkmk.subNodes, so each list still follows the /Next
                ' chain.
                GetBookmarkTree_ParseOutlineItemObject(pdict, parentBkmkList, pathKeys)
                pdict.UnloadFromRAMifUnmodified()
            End If

            'descend into the "First" object for children of this one
            Dim objOutlineFirstStr As String = newBkmk.objDict.GetPropValue("/First", "", False, False)
            If objOutlineFirstStr <> "" Then
                Dim objID As Integer, objGen As UShort
                Dim pobj As PDFobj_Object = Nothing
                Dim pdict As PDFobj_Dict = Nothing
                PDFstr_ParseObjectRef(objOutlineFirstStr, objID, objGen)
                pobj = newBkmk.objDict.objDocContainer.FindObject_ByIDandGen(objID, objGen)
                pdict = pobj
                GetBookmarkTree_ParseOutlineItemObject(pdict, newBkmk.subNodes, pathKeys)
                pdict.UnloadFromRAMifUnmodified()
            End If

            pathKeys.Remove(objKey)

            'make sure to release the memory of this page dictionary
            newBkmk.objDict.UnloadFromRAMifUnmodified()
            Return True

        End Function

        Public Function GetPage(pgIdx As Integer) As PDFobj_Page
            Dim ttlPages As Integer
            Dim pgList As New List(Of PDFobj_Page)
            GetPageList(pgList, ttlPages)
            If pgIdx >= ttlPages Then
                'incorrect number
            End If
            ' pgIdx is 0-based, and an index outside 0 to ttlPages - 1 throws from the List
            ' indexer.
            Return pgList(pgIdx)
        End Function

        Private Function GetPagesObject() As PDFobj_Dict
            'find the catalog, that contains the pages
            Dim objCatalog As PDFobj_Object = Me.FindObject_ByIDandGen(Me.objCatalog_ID, Me.objCatalog_Gen)
            Dim dictCatalog As PDFobj_Dict = objCatalog

            'find the first Pages object and reset it 
            Dim objPagesRootStr As String = dictCatalog.GetPropValue("/Pages", "", False, False)
            Dim objPagesRootID As Integer, objPagesGen As UShort
            PDFstr_ParseObjectRef(objPagesRootStr, objPagesRootID, objPagesGen)
            Dim objPagesRoot As PDFobj_Object = Me.FindObject_ByIDandGen(objPagesRootID, objPagesGen)
            Dim dictPages As PDFobj_Dict = objPagesRoot
            Return dictPages
        End Function

        Public Function GetPageCount() As Integer
            Dim pgList As New List(Of PDFobj_Page)
            Dim ttlPages As Integer
            GetPageList(pgList, ttlPages)
            Return ttlPages
        End Function

        Public Function GetPageTreeStruct(ByRef retPTentry As PDFobj_PageTreeEntry) As Boolean
            retPTentry = PDFobj_PageTreeEntry.FromRoot(Me)
            ' This returns True when a tree entry was built; retPTentry carries the result.
            Return Not IsNothing(retPTentry)
        End Function

        Public Function GetObject_Catalog() As PDFobj_Dict
            Dim objCatalog As PDFobj_Object = Me.FindObject_ByIDandGen(Me.objCatalog_ID, Me.objCatalog_Gen)
            Dim dictCatalog As PDFobj_Dict = objCatalog
            Return dictCatalog
        End Function

        Public Function GetObject_PagesRoot() As PDFobj_Dict
            Dim dictCatalog As PDFobj_Dict = GetObject_Catalog()
            Dim objPagesRootStr As String = dictCatalog.GetPropValue("/Pages")
            Dim objPagesRoot As PDFobj_Object = FindObject_ByIDandGen(objPagesRootStr)
            Dim dictPages As PDFobj_Dict = objPagesRoot
            Return dictPages
        End Function

        Public Function GetPageList(ByRef retPgList As List(Of PDFobj_Page), ByRef retNumPages As Integer) As Boolean
            If Not IsNothing(docPageList) Then
                If docPageList.Count > 0 Then
                    ' The cached list is returned as the same instance, so changes made by the
                    ' caller also change the cache.
                    retPgList = docPageList
                    retNumPages = retPgList.Count
                    Dim pgsObj As PDFobj_Dict = Me.GetPagesObject
                    ' Every call that hits the cache flags the Pages root as edited, even when
                    ' nothing changes.
                    pgsObj.MarkObjectAsEdited()
                    Return True
                End If
            End If

            ' The count stays at -1 if the walk throws before it finishes.
            retNumPages = -1
            If IsNothing(retPgList) Then retPgList = New List(Of PDFobj_Page)
            retPgList.Clear()

            'find the catalog, that contains the pages
            Dim objCatalog As PDFobj_Object = Me.FindObject_ByIDandGen(Me.objCatalog_ID, Me.objCatalog_Gen)
            Dim dictCatalog As PDFobj_Dict = objCatalog

            'find the first Pages object and reset it 
            Dim objPagesRootStr As String = dictCatalog.GetPropValue("/Pages", "", False, False)
            Dim objPagesRootID As Integer, objPagesGen As UShort
            PDFstr_ParseObjectRef(objPagesRootStr, objPagesRootID, objPagesGen)
            Dim objPagesRoot As PDFobj_Object = Me.FindObject_ByIDandGen(objPagesRootID, objPagesGen)
            Dim dictPages As PDFobj_Dict = objPagesRoot

            Dim numPgs As Integer = 0

            ' Pages are collected depth-first in /Kids order, which is the page order of the
            ' document.
            GetPageList_ParsePagesObject(dictPages, retPgList)
            retNumPages = retPgList.Count

            ' The page dictionaries were already released one by one during the walk; this runs
            ' once after it.
            FreeMemory()

            Return True
        End Function
        Private Function GetPageList_ParsePagesObject(pagesDict As PDFobj_Dict, retPgObjects As List(Of PDFobj_Page)) As Boolean
            Return GetPageList_ParsePagesObject(pagesDict, retPgObjects, New HashSet(Of String))
        End Function
        Private Function GetPageList_ParsePagesObject(pagesDict As PDFobj_Dict, retPgObjects As List(Of PDFobj_Page), pathKeys As HashSet(Of String)) As Boolean
            'objects on the current path from the root - a repeated one would loop forever
            Dim objKey As String = pagesDict.objID & " " & pagesDict.objGen
            If Not pathKeys.Add(objKey) Then Return True

            Dim objType As String = pagesDict.objType
            If objType = "/Page" Then

                ' A node of type /Page is added before its own /Kids are checked.
                retPgObjects.Add(PDFobj_Page.FromDict(pagesDict))

            End If

            Dim kidsList As String = pagesDict.GetPropValue("/Kids", "", False, False)
            If kidsList = "" Then
                'nothing more to do here
                'it is just a lonely page node
            Else
                'There is a kids list, so this object is a node
                'Make a new collection for the children of this node
                Dim cntStr As String = pagesDict.GetPropValue("/Count", "", False, False)
                Dim childCount As Integer = CInt(Val(cntStr))

                Dim IDs(0) As Integer, Gens(0) As Integer
                ' childCount from /Count is passed along, but the loop below runs over every
                ' reference actually parsed into IDs.
                PDFstr_SeparateArray_OfReferences(kidsList, IDs, Gens, childCount)

                kidsList = ""

                Dim idIdx As Integer
                Dim pgObj As PDFobj_Object = Nothing
                Dim pgDict As PDFobj_Dict = Nothing
                For idIdx = 0 To IDs.Length - 1
                    Try
                        pgObj = Me.FindObject_ByIDandGen(IDs(idIdx), Gens(idIdx))
                    Catch pgEx As Exception
                        ' The page number in the message is the next page that would have been
                        ' added, counting from 1.
                        Throw New PDFobj_Exception(Me, "Failed to get page object for page number " & retPgObjects.Count + 1 & ".", pgEx)
                    End Try

                    'use the PDFdict part of the PDFobject
                    pgObj = Me.FindObject_ByIDandGen(IDs(idIdx), Gens(idIdx))
                    pgDict = pgObj
                    If IsNothing(pgObj) Then
                    End If
                    GetPageList_ParsePagesObject(pgDict, retPgObjects, pathKeys)
                    pgObj.UnloadFromRAMifUnmodified()

                Next idIdx

                IDs = Nothing
                Gens = Nothing

            End If             'If kidsList = ""

            pathKeys.Remove(objKey)
            pagesDict.UnloadFromRAMifUnmodified()
            Return True
        End Function

        Public Function Debug_GetObjectList() As StringBuilder
            Dim sb As New StringBuilder
            SyncLock InternalObjects
                SyncLock ReservedObjIDs
                    Dim objRevision As String = ""
                    For idx = 0 To Me.InternalObjects.Count - 1
                        Dim offset As Long
                        Dim objLen As Integer
                        Dim isReencoded As Short
                        Dim streamLen As Long
                        Me.InternalObjects.Values(idx).GetFileInfo(objRevision, streamLen, offset, objLen, isReencoded)

                        ' There is one comma-separated line per object: index, objID, objGen,
                        ' stream length, object length, re-encoded flag and type. The offset is
                        ' read but not written.
                        sb.AppendLine(idx & "," & Me.InternalObjects.Values(idx).objID & "," & Me.InternalObjects.Values(idx).objGen & "," &
                                      streamLen & "," & objLen & "," & isReencoded & "," & Me.InternalObjects.Values(idx).objType)
                    Next idx
                End SyncLock
            End SyncLock
            Return sb
        End Function


    End Class



End Module
